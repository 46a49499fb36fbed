' Stand-in for the embedded Internet Explorer control (AxSHDocVw.AxWebBrowser), which Mono cannot
' host. It fetches and renders nothing: it remembers the address it was last sent to, and the post
' data, and shows them as text.
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class AxWebBrowser
  Inherits Label
  Implements ISupportInitialize

  Private s_LocationURL As String = ""

  ' The post data's "&" are shown as they are, not taken as mnemonic markers.
  Public Sub New()
    UseMnemonic = False
  End Sub

  Public Property OcxState As AxHost.State

  Public ReadOnly Property LocationURL As String
    Get
      Return s_LocationURL
    End Get
  End Property

  Public Sub Navigate2(ByRef URL As Object, Optional ByRef Flags As Object = Nothing, Optional ByRef TargetFrameName As Object = Nothing, Optional ByRef PostData As Object = Nothing, Optional ByRef Headers As Object = Nothing)
    s_LocationURL = CStr(URL)
    Text = s_LocationURL
    If TypeOf PostData Is Byte() Then
      Text &= vbCrLf & "POST " & System.Text.Encoding.ASCII.GetString(CType(PostData, Byte()))
    End If
  End Sub

  Public Sub BeginInit() Implements ISupportInitialize.BeginInit
  End Sub

  Public Sub EndInit() Implements ISupportInitialize.EndInit
  End Sub

End Class
