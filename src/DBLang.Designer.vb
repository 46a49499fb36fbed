Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class DbLang
  Inherits System.Windows.Forms.Form

  ' This method overrides Dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso Not OC_Components Is Nothing Then OC_Components.Dispose()
    MyBase.Dispose(disposing)
  End Sub

#Region " Windows Form Designer generated code "

  Private OC_Components As System.ComponentModel.IContainer

  Friend WithEvents OLb_Select As System.Windows.Forms.Label
  Friend WithEvents OCB_Select As System.Windows.Forms.ComboBox
  Friend WithEvents OBt_Ok As System.Windows.Forms.Button
  Friend WithEvents OBt_Cancel As System.Windows.Forms.Button
  <DebuggerStepThrough()> Private Sub InitializeComponent()
    Dim L_Files() As String
    Dim Ls_File As String
    Dim Ls_LangName As String

    OL_Log.Log("Initializing Ihm Db Lang component ...")
    Me.OLb_Select = New System.Windows.Forms.Label
    Me.OCB_Select = New System.Windows.Forms.ComboBox
    Me.OBt_Ok = New System.Windows.Forms.Button
    Me.OBt_Cancel = New System.Windows.Forms.Button
    Me.SuspendLayout()

    '
    'OLb_Select
    '
    Me.OLb_Select.Name = "OLb_Select"
    Me.OLb_Select.Size = New System.Drawing.Size(136, 16)
    Me.OLb_Select.Location = New System.Drawing.Point(16, 8)
    Me.OLb_Select.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.OLb_Select.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    Me.OLb_Select.Text = "Select your language"
    Me.OLb_Select.Text = GetString(Me, "Lb.Select")
    '
    'OCB_Select
    '
    Me.OCB_Select.Name = "OCB_Select"
    Me.OCB_Select.Size = New System.Drawing.Size(136, 21)
    Me.OCB_Select.Location = New System.Drawing.Point(16, 32)
    Me.OCB_Select.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))

    Try
      L_Files = Directory.GetFiles(D_Lang)
      For Each Ls_File In L_Files
        If Regex.Match(Ls_File, "\.dat$").Success Then
          Ls_LangName = Regex.Replace(Ls_File, ".*?[\\/](.+)\.dat$", "$1")
          Me.OCB_Select.Items.Add(Ls_LangName)
        End If
      Next

    Catch ex As Exception
      OL_Log.Log(" ... *** WARNING *** Exception : " & ex.ToString())
    End Try

    Me.OCB_Select.Sorted = True
    Me.OCB_Select.Text = "English"

    '
    'OBt_Ok
    '
    Me.OBt_Ok.Name = "OBt_Ok"
    Me.OBt_Ok.Size = New System.Drawing.Size(72, 24)
    Me.OBt_Ok.Location = New System.Drawing.Point(8, 64)
    Me.OBt_Ok.Text = GetString(Me, "Bt.Ok")
    '
    'OBt_Cancel
    '
    Me.OBt_Cancel.Name = "OBt_Cancel"
    Me.OBt_Cancel.Size = New System.Drawing.Size(72, 24)
    Me.OBt_Cancel.Location = New System.Drawing.Point(88, 64)
    Me.OBt_Cancel.Text = GetString(Me, "Bt.Cancel")
    '
    'DbLang
    '
    Me.Name = "DBLang"
    Me.AutoScaleBaseSize = New System.Drawing.Size(6, 14)
    Me.ClientSize = New System.Drawing.Size(168, 93)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Text = GetString(Me, "Title")
    Me.ControlBox = True
    Me.Controls.Add(Me.OLb_Select)
    Me.Controls.Add(Me.OCB_Select)
    Me.Controls.Add(Me.OBt_Cancel)
    Me.Controls.Add(Me.OBt_Ok)
    Me.StartPosition = FormStartPosition.CenterParent
    Me.FormBorderStyle = FormBorderStyle.FixedDialog
    Me.ResumeLayout(False)
    OL_Log.Log(" +++ Initializing Ihm Db Lang component done")
  End Sub

#End Region

End Class
