Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing

Partial Class DbKey
  Inherits System.Windows.Forms.Form

  Private WithEvents OLb_Login As Label
  Private WithEvents OTb_Login As TextBox
  Private WithEvents OLb_Password As Label
  Private WithEvents OTb_Password As TextBox
  Private WithEvents OBt_Ok As Button
  Private WithEvents OBt_Cancel As Button

  Private OC_Components As System.ComponentModel.Container

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not (OC_Components Is Nothing) Then
        OC_Components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    [Global].OL_Log.Log("Initializing Ihm Db Key component ...")
    OLb_Login = New Label
    OTb_Login = New TextBox
    OLb_Password = New Label
    OTb_Password = New TextBox
    OBt_Ok = New Button
    OBt_Cancel = New Button

    Me.SuspendLayout()

    OLb_Login.Name = "OLb_Login"
    OLb_Login.Text = [Global].GetString(Me, "Lb.Login")
    OLb_Login.Font = New Font("Tahoma", 8, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
    OLb_Login.TextAlign = ContentAlignment.MiddleLeft
    OLb_Login.Location = New Point(i_AnchorLeft, i_AnchorTop)
    OLb_Login.Width = i_LbWidth
    OLb_Login.Height = i_LbHeight

    OTb_Login.Name = "OTb_Login"
    OTb_Login.Text = ""
    OTb_Login.Font = New Font("Tahoma", 8, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
    OTb_Login.Location = New Point(i_AnchorLeft + i_LbWidth + i_LbWidthSpace + i_TbWidthSpace, i_AnchorTop)
    OTb_Login.Width = i_TbWidth
    OTb_Login.Height = i_TbHeight

    OLb_Password.Name = "OLb_Password"
    OLb_Password.Text = [Global].GetString(Me, "Lb.Password")
    OLb_Password.Font = New Font("Tahoma", 8, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
    OLb_Password.TextAlign = ContentAlignment.MiddleLeft
    OLb_Password.Location = New Point(i_AnchorLeft, i_AnchorTop + i_LbHeight + i_LbHeightSpace)
    OLb_Password.Width = i_LbWidth
    OLb_Password.Height = i_LbHeight

    OTb_Password.Name = "OTb_Password"
    OTb_Password.Text = ""
    OTb_Password.PasswordChar = "*"c
    OTb_Password.Location = New Point(i_AnchorLeft + i_LbWidth + i_LbWidthSpace + i_TbWidthSpace, i_AnchorTop + i_TbHeight + i_TbHeightSpace)
    OTb_Password.Width = i_TbWidth
    OTb_Password.Height = i_TbHeight

    OBt_Ok.Name = "OBt_Ok"
    OBt_Ok.Text = [Global].GetString(Me, "Bt.Ok")
    OBt_Ok.Font = New Font("Tahoma", 8, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
    OBt_Ok.Location = New Point(CType((i_AnchorLeft + i_LbWidth + i_LbWidthSpace + i_TbWidthSpace + i_TbWidth + i_AnchorRight) / 2 - i_BtWidth - i_BtWidthSpace, Integer), i_AnchorTop + i_LbHeight + i_LbHeightSpace + i_LbHeight + i_LbHeightSpace + i_BtHeightSpace)
    OBt_Ok.Size = New Size(i_BtWidth, i_BtHeight)
    ' OBt_Ok_Click sets the dialog's result once the key is checked and saved.
    OBt_Ok.DialogResult = DialogResult.None

    OBt_Cancel.Name = "OBt_Cancel"
    OBt_Cancel.Text = [Global].GetString(Me, "Bt.Cancel")
    OBt_Cancel.Font = New Font("Tahoma", 8, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
    OBt_Cancel.Location = New Point(CType((i_AnchorLeft + i_LbWidth + i_LbWidthSpace + i_TbWidthSpace + i_TbWidth + i_AnchorRight) / 2 + i_BtWidthSpace, Integer), i_AnchorTop + i_LbHeight + i_LbHeightSpace + i_LbHeight + i_LbHeightSpace + i_BtHeightSpace)
    OBt_Cancel.Size = New Size(i_BtWidth, i_BtHeight)
    OBt_Cancel.DialogResult = DialogResult.Cancel

    Me.AutoScaleBaseSize = New Size(5, 13)
    Me.ClientSize = New Size(i_AnchorLeft + i_LbWidth + i_LbWidthSpace + i_TbWidthSpace + i_TbWidth + i_AnchorRight, i_AnchorTop + i_LbHeight + i_LbHeightSpace + i_LbHeight + i_LbHeightSpace + i_BtHeightSpace + i_BtHeight + i_AnchorBottom)

    Me.BackColor = SystemColors.ControlLight
    Me.ControlBox = True
    Me.Controls.Add(OLb_Login)
    Me.Controls.Add(OTb_Login)
    Me.Controls.Add(OTb_Password)
    Me.Controls.Add(OLb_Password)
    Me.Controls.Add(OBt_Ok)
    Me.Controls.Add(OBt_Cancel)
    Me.StartPosition = FormStartPosition.CenterParent
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "DbKey"
    Me.Text = [Global].GetString(Me, "Title")

    Me.ResumeLayout(False)
    [Global].OL_Log.Log(" +++ Initializing Ihm Db Key component done")
  End Sub

End Class
