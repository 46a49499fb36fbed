Imports System
Imports System.Resources
Imports System.Windows.Forms

Public Class DbKey

  Private i_AnchorTop As Integer = 10
  Private i_AnchorBottom As Integer = 10
  Private i_AnchorRight As Integer = 10
  Private i_AnchorLeft As Integer = 10
  Private i_LbWidth As Integer = 90
  Private i_LbHeight As Integer = 30
  Private i_LbWidthSpace As Integer = 5
  Private i_LbHeightSpace As Integer = 5
  Private i_TbWidth As Integer = 120
  Private i_TbHeight As Integer = 35
  Private i_TbWidthSpace As Integer = 5
  Private i_TbHeightSpace As Integer = 5
  Private i_BtWidth As Integer = 75
  Private i_BtHeight As Integer = 25
  Private i_BtWidthSpace As Integer = 5
  Private i_BtHeightSpace As Integer = 5

  Private OL_Key As LocKey

  Public Function GetKey() As LocKey
    Return OL_Key
  End Function

  Public Sub New()
    [Global].OL_Log.Log("building Ihm Db Key base ... ")
    InitializeComponent()
    ' Only this constructor centers the dialog on its parent; the two-argument one keeps whatever
    ' StartPosition InitializeComponent sets.
    StartPosition = FormStartPosition.CenterParent
    [Global].OL_Log.Log(" +++ building Ihm Db Key base done")
  End Sub
  Public Sub New(is_Login As String, is_Password As String)
    [Global].OL_Log.Log("building Ihm Db Key from login '" & is_Login & "' and password 'XXXXX' ... ")
    InitializeComponent()
    ' The text boxes are filled from the new key, so the user starts editing from the given login
    ' and password, and OL_Key is already set if GetKey is called before any click.
    OL_Key = New LocKey(is_Login, is_Password)
    OTb_Login.Text = OL_Key.GetLogin()
    OTb_Password.Text = OL_Key.GetPassword()
    [Global].OL_Log.Log(" +++ building Ihm Db Key from login '" & is_Login & "' and password 'XXXXX' done")
  End Sub

  Private Sub OBt_Ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OBt_Ok.Click
    [Global].OL_Log.Log(" +---------- Db Key Ok Button Click Beginning ----------+")
    ' The key is rebuilt from the current text box contents on every click. It replaces OL_Key
    ' before the checks, so GetKey also returns a key that failed them.
    OL_Key = New LocKey(OTb_Login.Text, OTb_Password.Text)
    ' Only a key that passes and is saved closes the dialog with OK; a refused or unsaved one
    ' keeps it open, so the user can correct it or cancel.
    If (Not OL_Key.Control()) Then
      [Global].MbError(OL_Key, "Control", Nothing, [Global].OL_Error, [Global].OL_Log)
    ElseIf (Not OL_Key.Key2Xml([Global].GetAccountFile())) Then
      [Global].MbError(OL_Key, "Key2Xml", [Global].GetAccountFile(), [Global].OL_Error, [Global].OL_Log)
    Else
      ' The key becomes the application-wide key only after it passed Control and was written to
      ' the account file. This happens before IeAuthenticate is called and the dialog closes.
      [Global].OL_Key = OL_Key
      [Global].OL_IhmMain.IeAuthenticate(Nothing)
      ' Setting DialogResult closes the modal dialog with OK.
      Me.DialogResult = DialogResult.OK
    End If
    [Global].OL_Log.Log(" +---------- Db Key Ok Button Click End ----------------+")
  End Sub

End Class
