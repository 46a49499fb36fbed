Partial Class IhmMain
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not (OC_Components Is Nothing) Then
        OC_Components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private OC_Components As System.ComponentModel.IContainer

  Friend WithEvents OTT_BubbleInfo As System.Windows.Forms.ToolTip
  Friend WithEvents OPB_LogoSoft As System.Windows.Forms.PictureBox
  Friend WithEvents OPB_Audit As System.Windows.Forms.PictureBox
  Friend WithEvents OBt_Audit As System.Windows.Forms.Button
  Friend WithEvents OPB_Start As System.Windows.Forms.PictureBox
  Friend WithEvents OBt_Start As System.Windows.Forms.Button
  Friend WithEvents OPB_Stop As System.Windows.Forms.PictureBox
  Friend WithEvents OBt_Stop As System.Windows.Forms.Button
  Friend WithEvents OPB_Close As System.Windows.Forms.PictureBox
  Friend WithEvents OBt_Close As System.Windows.Forms.Button
  Friend WithEvents OPB_Key As System.Windows.Forms.PictureBox
  Friend WithEvents OBt_Key As System.Windows.Forms.Button
  Friend WithEvents OPB_Help As System.Windows.Forms.PictureBox
  Friend WithEvents OBt_Help As System.Windows.Forms.Button
  Friend WithEvents OPB_Lang As System.Windows.Forms.PictureBox
  Friend WithEvents OBt_Lang As System.Windows.Forms.Button
  Friend WithEvents OBt_About As System.Windows.Forms.Button
  Friend WithEvents OPB_About As System.Windows.Forms.PictureBox
  Friend WithEvents O_IEWebBrowser As AxSHDocVw.AxWebBrowser
  '''''''''''''''''''''''''
  ' NOTE: The following procedure is required by the Windows Form Designer
  ' It can be modified using the Windows Form Designer.  
  ' Do not modify it using the code editor.
  '''''''''''''''''''''''''
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log("Initializing Ihm Main component ...")

    ' ERROR default : no error
    OL_Error.SetErrorFlag(False)

    ' CONFIG FILE
    If Not Init() Then
      ' ERROR true
      OL_Error.SetErrorFlag(True)
    End If

    '
    Dim OResources As New System.Resources.ResourceManager(GetType(IhmMain))
    Me.OC_Components = New System.ComponentModel.Container
    Me.OTT_BubbleInfo = New System.Windows.Forms.ToolTip(OC_Components)
    Me.OPB_LogoSoft = New System.Windows.Forms.PictureBox
    Me.OPB_Audit = New System.Windows.Forms.PictureBox
    Me.OBt_Audit = New System.Windows.Forms.Button
    Me.OPB_Start = New System.Windows.Forms.PictureBox
    Me.OBt_Start = New System.Windows.Forms.Button
    Me.OPB_Stop = New System.Windows.Forms.PictureBox
    Me.OBt_Stop = New System.Windows.Forms.Button
    Me.OPB_Close = New System.Windows.Forms.PictureBox
    Me.OBt_Close = New System.Windows.Forms.Button
    Me.OPB_Key = New System.Windows.Forms.PictureBox
    Me.OBt_Key = New System.Windows.Forms.Button
    Me.OPB_Lang = New System.Windows.Forms.PictureBox
    Me.OBt_Lang = New System.Windows.Forms.Button
    Me.OPB_Help = New System.Windows.Forms.PictureBox
    Me.OBt_Help = New System.Windows.Forms.Button
    Me.OPB_About = New System.Windows.Forms.PictureBox
    Me.OBt_About = New System.Windows.Forms.Button
    Me.O_IEWebBrowser = New AxSHDocVw.AxWebBrowser
    CType(Me.O_IEWebBrowser, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'OPB_LogoSoft
    '
    Me.OPB_LogoSoft.Name = "OPB_LogoSoft"
    Me.OPB_LogoSoft.BackgroundImage = System.Drawing.Image.FromFile("img/logo_Soft.gif")
    Me.OPB_LogoSoft.Location = New System.Drawing.Point(0, i_LgAnchorTop)
    Me.OPB_LogoSoft.Size = New System.Drawing.Size(i_LgWidth, i_LgHeight)
    '
    'OPB_Key
    '
    Me.OPB_Key.Name = "OPB_Key"
    Me.OPB_Key.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 9.5 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_Key.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Key, GetString(Me, "BubbleInfo.Key"))
    '
    'Key
    '
    Me.OBt_Key.Name = "OBt_Key"
    Me.OBt_Key.FlatStyle = System.Windows.Forms.FlatStyle.Popup
    Me.OBt_Key.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 9.5 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Key.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Key, GetString(Me, "BubbleInfo.Key"))
    '
    'OPB_Audit
    '
    Me.OPB_Audit.Name = "OPB_Audit"
    Me.OPB_Audit.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 8 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_Audit.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Audit, GetString(Me, "BubbleInfo.Audit"))
    '
    'Audit
    '
    Me.OBt_Audit.Name = "OBt_Audit"
    Me.OBt_Audit.FlatStyle = System.Windows.Forms.FlatStyle.Popup
    Me.OBt_Audit.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 8 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Audit.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Audit, GetString(Me, "BubbleInfo.Audit"))
    '
    'OPB_Start
    '
    Me.OPB_Start.Name = "OPB_Start"
    Me.OPB_Start.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 7 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_Start.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Start, GetString(Me, "BubbleInfo.Start"))
    '
    'OBt_Start
    '
    Me.OBt_Start.Name = "OBt_Start"
    Me.OBt_Start.FlatStyle = System.Windows.Forms.FlatStyle.Popup
    Me.OBt_Start.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 7 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Start.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Start, GetString(Me, "BubbleInfo.Start"))
    '
    'OPB_Stop
    '
    Me.OPB_Stop.Name = "OPB_Stop"
    Me.OPB_Stop.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 6 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_Stop.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Stop, GetString(Me, "BubbleInfo.Stop"))
    '
    'OBt_Stop
    '
    Me.OBt_Stop.Name = "OBt_Stop"
    Me.OBt_Stop.FlatStyle = System.Windows.Forms.FlatStyle.Popup
    Me.OBt_Stop.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 6 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Stop.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Stop, GetString(Me, "BubbleInfo.Stop"))
    '
    'Lang
    '
    Me.OPB_Lang.Name = "OPB_Lang"
    Me.OPB_Lang.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 4.5 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_Lang.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Lang, GetString(Me, "BubbleInfo.Lang"))
    '
    'OBt_Lang
    '
    Me.OBt_Lang.Name = "OBt_Lang"
    Me.OBt_Lang.FlatStyle = System.Windows.Forms.FlatStyle.Popup
    Me.OBt_Lang.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 4.5 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Lang.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Lang, GetString(Me, "BubbleInfo.Lang"))
    '
    'OPB_Help
    '
    Me.OPB_Help.Name = "OPB_Help"
    Me.OPB_Help.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 3.5 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_Help.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Help, GetString(Me, "BubbleInfo.Help"))
    '
    'OBt_Help
    '
    Me.OBt_Help.Name = "OBt_Help"
    Me.OBt_Help.FlatStyle = System.Windows.Forms.FlatStyle.Popup
    Me.OBt_Help.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 3.5 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Help.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Help, GetString(Me, "BubbleInfo.Help"))
    '
    'OPB_About
    '
    Me.OPB_About.Name = "OPB_About"
    Me.OPB_About.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 2.5 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_About.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_About, GetString(Me, "BubbleInfo.About"))
    '
    'OBt_About
    '
    Me.OBt_About.Name = "OBt_About"
    Me.OBt_About.FlatStyle = System.Windows.Forms.FlatStyle.Popup
    Me.OBt_About.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 2.5 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_About.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_About, GetString(Me, "BubbleInfo.About"))
    '
    'OPB_Close
    '
    Me.OPB_Close.Name = "OPB_Close"
    Me.OPB_Close.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 1.5 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_Close.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Close, GetString(Me, "BubbleInfo.Quit"))
    '
    'OBt_Close
    '
    Me.OBt_Close.Name = "OBt_Close"
    Me.OBt_Close.FlatStyle = System.Windows.Forms.FlatStyle.Popup
    Me.OBt_Close.Location = New System.Drawing.Point(i_FormWidth - i_LgWidthSpace - 1.5 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Close.Size = New System.Drawing.Size(i_BtWidth, i_BtHeight)
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Close, GetString(Me, "BubbleInfo.Quit"))
    '
    'O_IEWebBrowser
    '
    Me.O_IEWebBrowser.OcxState = CType(OResources.GetObject("O_IEWebBrowser.OcxState"), System.Windows.Forms.AxHost.State)
    Me.O_IEWebBrowser.Location = New System.Drawing.Point(0, i_BtAnchorTop + i_BtHeight + i_BtHeightSpace)
    Me.O_IEWebBrowser.Size = New System.Drawing.Size(Me.Width - 7, Me.Height - (25 + i_BtAnchorTop + i_BtHeight + i_BtHeightSpace))
    Me.O_IEWebBrowser.Enabled = True
    '
    'IhmMain
    '
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.AutoScaleMode = AutoScaleMode.None
    Me.BackColor = System.Drawing.Color.FromArgb(55, 120, 204)
    Me.ClientSize = New System.Drawing.Size(i_FormWidth, i_FormHeight)
    Me.Icon = New System.Drawing.Icon("img/icon_16x16.ico")
    '
    'AdControls
    '
    Me.Controls.Add(Me.OPB_LogoSoft)

    Me.Controls.Add(Me.OPB_Audit)
    Me.Controls.Add(Me.OBt_Audit)
    Me.Controls.Add(Me.OPB_Start)
    Me.Controls.Add(Me.OBt_Start)
    Me.Controls.Add(Me.OPB_Stop)
    Me.Controls.Add(Me.OBt_Stop)
    Me.Controls.Add(Me.OPB_Close)
    Me.Controls.Add(Me.OBt_Close)
    Me.Controls.Add(Me.OPB_Key)
    Me.Controls.Add(Me.OBt_Key)
    Me.Controls.Add(Me.OPB_Lang)
    Me.Controls.Add(Me.OBt_Lang)
    Me.Controls.Add(Me.OPB_Help)
    Me.Controls.Add(Me.OBt_Help)
    Me.Controls.Add(Me.OPB_About)
    Me.Controls.Add(Me.OBt_About)

    Me.Controls.Add(Me.O_IEWebBrowser)
    Me.Name = GetString(Me, "Title")
    Me.Text = GetString(Me, "Title")
    CType(Me.O_IEWebBrowser, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +++ Initializing Ihm Main component done")

    SoftInit()
    SoftUpdate()

  End Sub

End Class
