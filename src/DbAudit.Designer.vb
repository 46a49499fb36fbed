Partial Class DbAudit
    Inherits System.Windows.Forms.Form

	' Form Components
	'----------------
	' Components
    Private WithEvents OTT_BubbleInfo As ToolTip

    ' Query block components
    Private WithEvents OLb_Query As Label
    Private WithEvents OTb_Query As TextBox
    Private WithEvents OLb_DefaultUrl As Label
    Private WithEvents OCB_DefaultUrl As ComboBox
    Private WithEvents OLb_MaxMatchPosition As Label
    Private WithEvents OCB_MaxMatchPosition As ComboBox

    ' Search engine block components
    Private WithEvents OLb_SearchEngine As Label
    Private WithEvents OTV_Src As TreeView
    Private WithEvents OTV_Dst As TreeView
    Private WithEvents OIL_CountryFlag As ImageList

    ' Buttons block components
    Private WithEvents OBt_AllSrc2Dst As Button
    Private WithEvents OBt_Src2Dst As Button
    Private WithEvents OBt_Dst2Src As Button
    Private WithEvents OBt_AllDst2Src As Button
    Private WithEvents OBt_Ok As Button
    Private WithEvents OBt_Cancel As Button

    ' Required by the Windows Form Designer
    Private OC_Components As System.ComponentModel.Container


	' Form dispose 
	'-------------
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		' CODEGEN: This procedure is required by the Windows Form Designer
		' Do not modify it using the code editor.
		If disposing Then
			If Not OC_Components Is Nothing Then
				OC_Components.Dispose
			End If
		End If
		
		MyBase.Dispose(disposing)
	End Sub
	
	
	' Form Components Initialization
	'------------------------------	
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		' Logging
		OL_Log.Log("Initializing Ihm Db Audit component ...")

        ' Resource file
        Dim or_Resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(DbAudit))

		' Create Components
        Me.OC_Components = New System.ComponentModel.Container()
        Me.OTT_BubbleInfo = New System.Windows.Forms.ToolTip(Me.OC_Components)

		' Query components
        Me.OLb_Query = New System.Windows.Forms.Label()
        Me.OTb_Query = New System.Windows.Forms.TextBox()
        Me.OLb_DefaultUrl = New System.Windows.Forms.Label()
        Me.OCB_DefaultUrl = New System.Windows.Forms.ComboBox()
        Me.OLb_MaxMatchPosition = New System.Windows.Forms.Label()
        Me.OCB_MaxMatchPosition = New System.Windows.Forms.ComboBox()

        ' Search engine components
        Me.OLb_SearchEngine = New System.Windows.Forms.Label()
        Me.OTV_Src = New System.Windows.Forms.TreeView()
        Me.OTV_Dst = New System.Windows.Forms.TreeView()
        Me.OIL_CountryFlag = New System.Windows.Forms.ImageList(Me.OC_Components)

        ' Buttons components
		Me.OBt_AllSrc2Dst = New System.Windows.Forms.Button()
        Me.OBt_Src2Dst = New System.Windows.Forms.Button()
        Me.OBt_AllDst2Src = New System.Windows.Forms.Button()
        Me.OBt_Dst2Src = New System.Windows.Forms.Button()
        Me.OBt_Ok = New System.Windows.Forms.Button()
		Me.OBt_Cancel = New System.Windows.Forms.Button()
		
		' Init marge
		Me.SuspendLayout()

		' Init contants
        Dim li_MarginTop As Integer = 10
        Dim li_MarginBottom As Integer = 10
        Dim li_MarginRight As Integer = 20
        Dim li_MarginLeft As Integer = 20

        Dim li_LbDefaultUrlWidth As Integer = 90
        Dim li_LbDefaultUrlHeight As Integer = 30
        Dim li_LbDefaultUrlMarginBottom As Integer = 5
        Dim li_LbDefaultUrlMarginRight As Integer = 5

        Dim li_CBDefaultUrlWidth As Integer = 400
        Dim li_CBDefaultUrlHeight As Integer = 30
        Dim li_CBDefaultUrlMarginBottom As Integer = 5
        Dim li_CBDefaultUrlMarginRight As Integer = 5

        Dim li_TVEngineHeight As Integer = 288
        Dim li_TVEngineWidth As Integer = 168
        Dim li_TVEngineMargin As Integer = 45
        Dim li_TVEngineMarginLeft As Integer = 5

        Dim li_ButtonArrowMarginLeft As Integer = 5
        Dim li_ButtonArrowMarginBottom As Integer = 5
        Dim li_ButtonArrowWidth As Integer = 40
        Dim li_ButtonArrowHeight As Integer = 32

        Dim li_ButtonWidth As Integer = 95
        Dim li_ButtonHeight As Integer = 25
        Dim li_ButtonMarginBottom As Integer = 5
        Dim li_ButtonMarginRight As Integer = 5

		' Init dimension according to contants
		Dim li_FormWidth  As Integer = li_MarginLeft + li_LbDefaultUrlWidth + li_LbDefaultUrlMarginRight + li_CBDefaultUrlMarginRight + li_CBDefaultUrlWidth + li_MarginRight
        Dim li_FormHeight As Integer = li_MarginTop + 5 * li_LbDefaultUrlHeight + li_LbDefaultUrlMarginBottom + 1 * (li_TVEngineHeight + li_TVEngineMarginLeft + li_TVEngineMarginLeft) + li_ButtonHeight + 2 * li_ButtonMarginBottom + li_MarginBottom

        ' Default url combo label
		Me.OLb_DefaultUrl.Name = "OLb_DefaultUrl"
		Me.OLb_DefaultUrl.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.OLb_DefaultUrl.Location = New System.Drawing.Point(li_MarginLeft, li_MarginTop)
		Me.OLb_DefaultUrl.Size = New System.Drawing.Size(li_LbDefaultUrlWidth, li_LbDefaultUrlHeight)
		Me.OLb_DefaultUrl.TextAlign = System.Drawing.ContentAlignment.TopLeft
		Me.OLb_DefaultUrl.Text = GetString(Me, "Lb.DefaultUrl")
		Me.OTT_BubbleInfo.SetToolTip(Me.OLb_DefaultUrl, GetString(Me, "BubbleInfo.DefaultUrl"))

        ' Default url combo
        Me.OCB_DefaultUrl.Name = "OCB_DefaultUrl"
        Me.OCB_DefaultUrl.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OCB_DefaultUrl.Location = New System.Drawing.Point(li_FormWidth - li_CBDefaultUrlWidth - li_CBDefaultUrlMarginRight - li_MarginRight, li_MarginTop)
        Me.OCB_DefaultUrl.Size = New System.Drawing.Size(li_CBDefaultUrlWidth, li_CBDefaultUrlHeight)
        ' Fill url combo
        Dim ils_DefaultUrl As ArrayList = New ArrayList(OL_History.GetHistoryHash.Keys) 'Sort
        Dim ios_DefaultUrl As Object
        ils_DefaultUrl.Sort()
        For Each ios_DefaultUrl In ils_DefaultUrl
            Me.OCB_DefaultUrl.Items.Add(ios_DefaultUrl)
        Next
        Me.OTT_BubbleInfo.SetToolTip(Me.OCB_DefaultUrl, GetString(Me, "BubbleInfo.DefaultUrl"))

        ' Query combo label
        Me.OLb_Query.Name = "OLb_Query"
        Me.OLb_Query.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OLb_Query.Location = New System.Drawing.Point(li_MarginLeft, li_MarginTop + li_LbDefaultUrlHeight + li_LbDefaultUrlMarginBottom)
        Me.OLb_Query.Size = New System.Drawing.Size(li_LbDefaultUrlWidth, 2 * li_LbDefaultUrlHeight)
        Me.OLb_Query.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.OLb_Query.Text = GetString(Me, "Lb.Query")
        Me.OTT_BubbleInfo.SetToolTip(Me.OLb_Query, GetString(Me, "BubbleInfo.Query"))

        ' Query combo
        Me.OTb_Query.Name = "OTb_Query"
        Me.OTb_Query.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OTb_Query.Location = New System.Drawing.Point(li_FormWidth - li_CBDefaultUrlWidth - li_CBDefaultUrlMarginRight - li_MarginRight, li_MarginTop + li_CBDefaultUrlHeight + li_CBDefaultUrlMarginBottom)
        Me.OTb_Query.Multiline = True
        Me.OTb_Query.ScrollBars = ScrollBars.Vertical
        Me.OTb_Query.Size = New System.Drawing.Size(li_CBDefaultUrlWidth, 2 * li_CBDefaultUrlHeight)
        Me.OTT_BubbleInfo.SetToolTip(Me.OTb_Query, GetString(Me, "BubbleInfo.Query"))

        ' Max match position label
        Me.OLb_MaxMatchPosition.Name = "OLb_MaxMatchPosition"
        Me.OLb_MaxMatchPosition.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OLb_MaxMatchPosition.Location = New System.Drawing.Point(li_MarginLeft, li_MarginTop + 3 * li_LbDefaultUrlHeight + li_LbDefaultUrlMarginBottom)
        Me.OLb_MaxMatchPosition.Size = New System.Drawing.Size(li_LbDefaultUrlWidth, li_LbDefaultUrlHeight)
        Me.OLb_MaxMatchPosition.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.OLb_MaxMatchPosition.Text = GetString(Me, "Lb.MaxMatchPosition")
        Me.OTT_BubbleInfo.SetToolTip(Me.OLb_MaxMatchPosition, GetString(Me, "BubbleInfo.MaxMatchPosition"))

        ' Max match position combo
        Me.OCB_MaxMatchPosition.Name = "OCB_MaxMatchPosition"
        Me.OCB_MaxMatchPosition.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OCB_MaxMatchPosition.Location = New System.Drawing.Point(li_FormWidth - li_CBDefaultUrlWidth - li_CBDefaultUrlMarginRight - li_MarginRight, li_MarginTop + 3 * li_CBDefaultUrlHeight + li_CBDefaultUrlMarginBottom)
        Me.OCB_MaxMatchPosition.Size = New System.Drawing.Size(80, 21)
		Me.OCB_MaxMatchPosition.Items.AddRange(New Object() {"20", "50", "100", "200", "500", "1000"})
		Me.OTT_BubbleInfo.SetToolTip(Me.OCB_MaxMatchPosition, GetString(Me, "BubbleInfo.MaxMatchPosition"))

		' Search engine label
        Me.OLb_SearchEngine.Name = "OLb_SearchEngine"
        Me.OLb_SearchEngine.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OLb_SearchEngine.Location = New System.Drawing.Point(li_MarginLeft, li_MarginTop + 4 * li_LbDefaultUrlHeight + li_LbDefaultUrlMarginBottom)
        Me.OLb_SearchEngine.Size = New System.Drawing.Size(2 * li_LbDefaultUrlWidth, li_LbDefaultUrlHeight)
        Me.OLb_SearchEngine.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.OLb_SearchEngine.Text = GetString(Me, "Lb.SearchEngine")
        Me.OTT_BubbleInfo.SetToolTip(Me.OLb_SearchEngine, GetString(Me, "BubbleInfo.SearchEngine"))

        'OIL_SearchEngine Image
        Me.OIL_CountryFlag.ImageSize = New Size(16, 16)
        Me.OIL_CountryFlag.ImageStream = CType(or_Resources.GetObject("OIL_CountryFlag.ImageStream"), System.Windows.Forms.ImageListStreamer)
		Me.OIL_CountryFlag.TransparentColor = System.Drawing.Color.Transparent

		' OTV source search engine
		Me.OTV_Src.Name = "OTV_Src"
		Me.OTV_Src.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OTV_Src.Location = New System.Drawing.Point((li_FormWidth / 2) - li_TVEngineMargin - li_TVEngineWidth, li_MarginTop + 5 * li_LbDefaultUrlHeight + li_LbDefaultUrlMarginBottom + li_TVEngineMarginLeft)
		Me.OTV_Src.Size = New System.Drawing.Size(li_TVEngineWidth, li_TVEngineHeight)
		Me.OTV_Src.ImageList = Me.OIL_CountryFlag
		Me.OTV_Src.CheckBoxes = True
		Me.OTV_Src.Indent = 15
		Me.OTV_Src.Sorted = True
		Me.OTT_BubbleInfo.SetToolTip(Me.OTV_Src, GetString(Me, "BubbleInfo.SearchEngine"))

		' OTV destination search engine
		Me.OTV_Dst.Name = "OTV_Dst"
		Me.OTV_Dst.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OTV_Dst.Location = New System.Drawing.Point((li_FormWidth / 2) + li_TVEngineMargin, li_MarginTop + 5 * li_LbDefaultUrlHeight + li_LbDefaultUrlMarginBottom + li_TVEngineMarginLeft)
        Me.OTV_Dst.Size = New System.Drawing.Size(li_TVEngineWidth, li_TVEngineHeight)
		Me.OTV_Dst.ImageList = Me.OIL_CountryFlag
		Me.OTV_Dst.CheckBoxes = True
		Me.OTV_Dst.Indent = 15
		Me.OTV_Dst.Sorted = True
		Me.OTT_BubbleInfo.SetToolTip(Me.OTV_Dst, GetString(Me, "BubbleInfo.SearchEngine"))

		' AllSrc2Dst Button
		Me.OBt_AllSrc2Dst.Name = "OBt_AllSrc2Dst"
        Me.OBt_AllSrc2Dst.Location = New System.Drawing.Point((li_FormWidth / 2) - (li_ButtonArrowWidth / 2), (li_MarginTop + 5 * li_LbDefaultUrlHeight + li_LbDefaultUrlMarginBottom + li_TVEngineMarginLeft + (li_TVEngineHeight / 2) - (2 * (li_ButtonArrowHeight + li_ButtonArrowMarginBottom))))
		Me.OBt_AllSrc2Dst.Size = New System.Drawing.Size(li_ButtonArrowWidth, li_ButtonArrowHeight)
		Me.OBt_AllSrc2Dst.Text = ">>"

        ' Src2Dst Button
		Me.OBt_Src2Dst.Name = "OBt_Src2Dst"
        Me.OBt_Src2Dst.Location = New System.Drawing.Point((li_FormWidth / 2) - (li_ButtonArrowWidth / 2), (li_MarginTop + 5 * li_LbDefaultUrlHeight + li_LbDefaultUrlMarginBottom + li_TVEngineMarginLeft + (li_TVEngineHeight / 2) - (1 * (li_ButtonArrowHeight + li_ButtonArrowMarginBottom))))
		Me.OBt_Src2Dst.Size = New System.Drawing.Size(li_ButtonArrowWidth, li_ButtonArrowHeight)
		Me.OBt_Src2Dst.Text = ">"

		' Dst2Src Button
		Me.OBt_Dst2Src.Name = "OBt_Dst2Src"
        Me.OBt_Dst2Src.Location = New System.Drawing.Point((li_FormWidth / 2) - (li_ButtonArrowWidth / 2), (li_MarginTop + 5 * li_LbDefaultUrlHeight + li_LbDefaultUrlMarginBottom + li_TVEngineMarginLeft + (li_TVEngineHeight / 2) + (1 * (li_ButtonArrowHeight + li_ButtonArrowMarginBottom))))
        Me.OBt_Dst2Src.Size = New System.Drawing.Size(li_ButtonArrowWidth, li_ButtonArrowHeight)
		Me.OBt_Dst2Src.Text = "<"

        ' AllDst2Src Button
		Me.OBt_AllDst2Src.Name = "OBt_AllDst2Src"
        Me.OBt_AllDst2Src.Location = New System.Drawing.Point((li_FormWidth / 2) - (li_ButtonArrowWidth / 2), (li_MarginTop + 5 * li_LbDefaultUrlHeight + li_LbDefaultUrlMarginBottom + li_TVEngineMarginLeft + (li_TVEngineHeight / 2) + (2 * (li_ButtonArrowHeight + li_ButtonArrowMarginBottom))))
        Me.OBt_AllDst2Src.Size = New System.Drawing.Size(li_ButtonArrowWidth, li_ButtonArrowHeight)
		Me.OBt_AllDst2Src.Text = "<<"

		' OK Button
		Me.OBt_Ok.Name = "OBt_Ok"
		Me.OBt_Ok.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OBt_Ok.Location = New System.Drawing.Point((li_FormWidth / 2) - li_ButtonWidth - li_ButtonMarginRight, li_MarginTop + 5 * (li_CBDefaultUrlHeight + li_CBDefaultUrlMarginBottom) + 1 * (li_TVEngineHeight + li_TVEngineMarginLeft))
		Me.OBt_Ok.Size = New System.Drawing.Size(li_ButtonWidth, li_ButtonHeight)
		Me.OBt_Ok.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.OBt_Ok.Text = GetString(Me, "Bt.Ok")

		' Cancel Button
		Me.OBt_Cancel.Name = "OBt_Cancel"
		Me.OBt_Cancel.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OBt_Cancel.Location = New System.Drawing.Point((li_FormWidth / 2) + li_ButtonMarginRight, li_MarginTop + 5 * (li_CBDefaultUrlHeight + li_CBDefaultUrlMarginBottom) + 1 * (li_TVEngineHeight + li_TVEngineMarginLeft))
		Me.OBt_Cancel.Size = New System.Drawing.Size(li_ButtonWidth, li_ButtonHeight)
		Me.OBt_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.OBt_Cancel.Text = GetString(Me, "Bt.Cancel")
		
		' Init dialog form
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(li_FormWidth, li_FormHeight)
        Me.BackColor = System.Drawing.SystemColors.ControlLight
		Me.ControlBox = True
		Me.Controls.Add(Me.OLb_Query)
		Me.Controls.Add(Me.OTb_Query)
		Me.Controls.Add(Me.OLb_DefaultUrl)
		Me.Controls.Add(Me.OCB_DefaultUrl)
		Me.Controls.Add(Me.OLb_MaxMatchPosition)
		Me.Controls.Add(Me.OCB_MaxMatchPosition)
		Me.Controls.Add(Me.OLb_SearchEngine)
		Me.Controls.Add(Me.OTV_Src)
		Me.Controls.Add(Me.OTV_Dst)
        ' Fill OTV_Src with search engines
        ' filling must be done after adding source and/or targeted tree view
        ' in function, otherwise dbl-click event will stop triggering
		Me.FillTreeView
		Me.Controls.Add(Me.OBt_AllSrc2Dst)
		Me.Controls.Add(Me.OBt_Src2Dst)
		Me.Controls.Add(Me.OBt_Dst2Src)
		Me.Controls.Add(Me.OBt_AllDst2Src)
		Me.Controls.Add(Me.OBt_Ok)
		Me.Controls.Add(Me.OBt_Cancel)
		
		' Init dialog
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "DBAudit"
		Me.Text = GetString(Me, "Title")
		
		' Replace marge
		Me.ResumeLayout(False)
		
		' Logging
		OL_Log.Log(" +++ Initializing Ihm Db Audit component done")
	End Sub

End Class
