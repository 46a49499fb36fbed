' Main window of the program: a top row of eight control pairs above an embedded web browser,
' driven by objects shared with the rest of the program such as OL_Log, OL_Error, OL_Key, OL_Audit
' and OL_ClassMain. Each pair is a picture box showing the normal or off image and a button shown
' only while the mouse is over it, and the Enable, Over and Disable methods swap them. SoftInit
' chooses which pairs are live from the key and audit files. The Start handler runs its checks in
' a fixed order before asking OL_ClassMain to start its thread, and failures go into OL_Error and
' out through MbError. The Closing handler cancels every close, and the Close button detaches it
' before exiting.
Imports System.Threading
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Reflection


''' <summary>
''' Form whose controls come from InitializeComponent; the layout fields below hold pixel values
''' that are set once in New and read by SoftResize.
''' </summary>
Public Class IhmMain

  ''' <summary>
  ''' Also used as the width of the form's MinimumSize, so the window cannot be narrowed below 930
  ''' pixels.
  ''' </summary>
  Private i_FormWidth As Integer  '*< Windows form width
  ''' <summary>
  ''' Also used as the height of the form's MinimumSize, 600 pixels.
  ''' </summary>
  Private i_FormHeight As Integer  '*< Windows form height

  ''' <summary>
  ''' Together with i_BtSpace this gives the 54-pixel step (53 + 1) that SoftResize multiplies to
  ''' place each pair.
  ''' </summary>
  Private i_BtWidth As Integer  '*<  Button width
  ''' <summary>
  ''' Part of the strip height that SoftResize subtracts from the form height when sizing the
  ''' browser.
  ''' </summary>
  Private i_BtHeight As Integer  '*< Button height
  Private i_BtSpace As Integer  '*<  Button space
  ''' <summary>
  ''' Also counted in the strip height subtracted from the browser height.
  ''' </summary>
  Private i_BtHeightSpace As Integer  '*<  Button height space
  ''' <summary>
  ''' Y coordinate shared by every picture box and button in the top row, and also part of the strip
  ''' subtracted from the browser height.
  ''' </summary>
  Private i_BtAnchorTop As Integer  '*<  Button Anchor to the top
  Private i_LgWidth As Integer  '*<  Logo width
  Private i_LgHeight As Integer  '*<  Logo height
  Private i_LgAnchorTop As Integer  '*<  Logo Anchor to the top
  ''' <summary>
  ''' Right-hand margin: every x position in SoftResize starts from Me.Width minus this value.
  ''' </summary>
  Private i_LgWidthSpace As Integer  '*<  Logo width space
  Private i_LgHeightSpace As Integer  '*<  Logo height space

  ''' <summary>
  ''' The layout fields are filled before InitializeComponent, so any Resize raised while the
  ''' designer code runs finds them set.
  ''' </summary>
  Public Sub New()
    MyBase.New()

    i_FormWidth = 930
    i_FormHeight = 600
    i_BtWidth = 53
    i_BtHeight = 41
    i_BtSpace = 1
    i_BtHeightSpace = 3
    i_BtAnchorTop = 3
    i_LgWidth = 410
    i_LgHeight = 41
    i_LgAnchorTop = 0
    i_LgWidthSpace = 5
    i_LgHeightSpace = 0

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log("building Ihm Main ... ")

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    ' This is a shared setting. For every control in the process, it turns off the check that
    ' throws when a control is used from a thread other than the one that created it. Code on
    ' another thread that calls this form's public button methods therefore gets no exception.
    System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
    'Add any initialization after the InitializeComponent() call
    MinimumSize = New System.Drawing.Size(i_FormWidth, i_FormHeight)
    ' The form opens centred on the screen and can be resized, but never below 930 x 600.
    StartPosition = FormStartPosition.CenterScreen


    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +++ building Ihm Main done")

  End Sub

#Region " Methods "


#Region " Init "
  '
  ' SoftInit
  ' initialize soft
  '
  Private Sub SoftInit()
    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log("initializing soft ...")

    'activate the object refloc
    'corresponding to the main Ihm
    OL_IhmMain = Me

    ' OL_IhmMain is assigned before this test, so it is set even on the early exit. An error
    ' raised before this point leaves only Close, Lang, Help and About live, through SoftNullInit,
    ' and skips every file check below.
    If (OL_Error.GetErrorFlag() = True) Then
      ' init soft
      SoftNullInit()
      Exit Sub
    End If

    ' Initialization disable all buttons

    OBt_Audit_Disable()
    ' All eight pairs start off, and each branch below turns on its own set. A missing or rejected
    ' key gives SoftKeyInit, and a missing or rejected audit file gives SoftAuditInit. Only a good
    ' key together with a good audit file turns on everything except Stop.
    OBt_Start_Disable()
    OBt_Stop_Disable()
    OBt_Close_Disable()
    OBt_Key_Disable()
    OBt_Help_Disable()
    OBt_Lang_Disable()
    OBt_About_Disable()


    ' ensure soft initialization is correct
    If Not ArchiBuild() Then
      ' A failed ArchiBuild is reported, but it does not stop the key and audit checks that
      ' follow.
      MbError(OL_None, "ArchiBuild", Nothing, OL_Error, OL_Log)
    End If


    ' key file
    If Not (System.IO.File.Exists(GetAccountFile())) Then
      '''''''''''''''''''''''''
      ' LOG
      '''''''''''''''''''''''''
      OL_Log.Log(" ... missing key file " & GetAccountFile() & " ... go to user subscription" & GetIESubscriptionUrl())

      ' Without a key file, only Close, Key, Lang, Help and About work, and the browser is sent to
      ' the subscription page.
      SoftKeyInit()

      ' ERROR control the navigation
      If Not IeNavigate(GetIESubscriptionUrl()) Then
        ' A navigation failure is only reported, and the button states set by SoftKeyInit stay as
        ' they are.
        MbError(Me, "IeNavigate", s_UrlBase, OL_Error, OL_Log)
      End If

    Else
      ' building key object
      OL_Key = New LocKey(GetAccountFile())

      ' control the key object
      If OL_Error.GetErrorFlag = True Or Not OL_Key.Control() Then
        ' Or evaluates both sides, so Control() runs even when building LocKey already set the
        ' error flag. Either failure gives the same fallback as a missing key file.
        SoftKeyInit()

        ' ERROR control the navigation
        If Not IeNavigate(GetIESubscriptionUrl()) Then
          MbError(Me, "IeNavigate", s_UrlBase, OL_Error, OL_Log)
        End If

      Else

        'audit file
        If Not (System.IO.File.Exists(GetAuditFile())) Then
          '''''''''''''''''''''''''
          ' LOG
          '''''''''''''''''''''''''
          OL_Log.Log(" ... missing audit file " & GetAuditFile())

          ' The key is good but there is no audit file, so Audit stays on and Start stays off.
          SoftAuditInit()

        Else
          ' building audit object
          OL_Audit = New LocAudit(GetAuditFile())

          ' control the audit object
          If OL_Error.GetErrorFlag = True Or Not OL_Audit.Control() Then
            ' ERROR
            MbError(OL_Audit, "Control", GetAuditFile(), OL_Error, OL_Log)
            ' Same fallback as a missing audit file, reached after the error has been shown; as
            ' above, Or calls Control() even when the flag is already set.
            SoftAuditInit()
          Else
            ' Key and audit both passed, so every pair goes live except Stop.
            OBt_Audit_Enable()
            OBt_Start_Enable()

            OBt_Stop_Disable()
            OBt_Close_Enable()
            OBt_Key_Enable()
            OBt_Lang_Enable()
            OBt_Help_Enable()
            OBt_About_Enable()
          End If
        End If


        ' ERROR control the navigation
        If Not IeAuthenticate(Nothing) Then
          ' Authentication runs whenever the key passed, whatever the audit outcome. It posts the
          ' stored login to the browser, and a failure is only reported.
          MbError(Me, "IeAuthenticate", Nothing, OL_Error, OL_Log)
        End If
      End If
    End If


    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +++ initializing soft")

  End Sub

  '
  ' SoftKeyInit
  '
  Private Sub SoftKeyInit()
    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log("SoftKeyInit ...")

    ' State used when there is no valid key. Everything that needs the key is off, while Key stays
    ' on, and its click opens the key dialog.
    OBt_Audit_Disable()
    OBt_Start_Disable()
    OBt_Stop_Disable()
    OBt_Close_Enable()
    OBt_Key_Enable()
    OBt_Lang_Enable()
    OBt_Help_Enable()
    OBt_About_Enable()

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +++ SoftKeyInit done")

  End Sub

  '
  ' SoftAuditInit
  '
  Private Sub SoftAuditInit()
    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log("SoftAuditInit ...")

    ' State used when the key is valid but the audit settings are not. Start and Stop are off, and
    ' Audit is on, so its click can open the audit dialog.
    OBt_Start_Disable()
    OBt_Stop_Disable()
    OBt_Audit_Enable()
    OBt_Close_Enable()
    OBt_Key_Enable()
    OBt_Lang_Enable()
    OBt_Help_Enable()
    OBt_About_Enable()

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +++ SoftAuditInit done")

  End Sub

  '
  '  SoftNullInit
  '
  Private Sub SoftNullInit()
    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log("SoftNullInit ...")

    ' State used after an earlier error or when SoftUpdate finds a newer version. Key is also off,
    ' leaving only Close, Lang, Help and About.
    OBt_Start_Disable()
    OBt_Stop_Disable()
    OBt_Audit_Disable()
    OBt_Key_Disable()
    OBt_Close_Enable()
    OBt_Lang_Enable()
    OBt_Help_Enable()
    OBt_About_Enable()

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +++ SoftNullInit done")

  End Sub

  '
  '  SoftResize
  ' resize the buttons on the top of the form
  Private Sub SoftResize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
    ' Each pair's picture box and button get the same point, so whichever one is visible sits in
    ' the same place. The x position is Me.Width - 5 - k * 54, where k counts slots from the right
    ' edge. At the minimum width of 930, Key (k = 9.25) gets 930 - 5 - 499.5 = 425.5, which the
    ' conversion to Integer rounds to 426.
    Me.OPB_Key.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 9.25 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Key.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 9.25 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    ' k steps by 1.5 from Key to Audit and from Stop to Lang, but by 1 inside a group. This leaves
    ' an extra half slot (27 px) between the groups Key, Audit-Start-Stop and
    ' Lang-Help-About-Close.
    Me.OPB_Audit.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 7.75 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Audit.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 7.75 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_Start.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 6.75 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Start.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 6.75 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_Stop.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 5.75 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Stop.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 5.75 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_Lang.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 4.25 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Lang.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 4.25 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_Help.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 3.25 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Help.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 3.25 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OPB_About.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 2.25 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_About.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 2.25 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    ' Close uses k = 1.25. At width 930 it gets 930 - 5 - 67.5 = 857.5, which rounds to 858, so
    ' its 53-pixel control ends at 911.
    Me.OPB_Close.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 1.25 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    Me.OBt_Close.Location = New System.Drawing.Point(Me.Width - i_LgWidthSpace - 1.25 * (i_BtSpace + i_BtWidth), i_BtAnchorTop)
    ' The browser fills the area under the strip. Its height is Me.Height - 74 with the current
    ' fields (27 + 3 + 41 + 3), which gives 526 at the minimum height of 600. Its width is the
    ' form width less 7, which gives 923 at 930.
    Me.O_IEWebBrowser.Height = Me.Height - (27 + i_BtAnchorTop + i_BtHeight + i_BtHeightSpace)
    Me.O_IEWebBrowser.Width = Me.Width - 7
  End Sub

#End Region


#Region " Update "
  '
  ' SoftUpdate
  '
  Private Function SoftUpdate() As Boolean
    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log("SoftUpdate ...")
    ' Returns True when a newer version is required, which ends the checks in OBt_Start_Click;
    ' False lets them go on.
    OL_Log.Log(" ... Soft version = " & CStr(s_Version))

    ' Only a strictly greater s_CurrentVersion takes the update path; equal values fall through to
    ' False.
    If s_CurrentVersion > s_Version Then
      '''''''''''''''''''''''''
      ' LOG
      '''''''''''''''''''''''''
      OL_Log.Log(" ... Current version = " & CStr(s_CurrentVersion) & " ... must be updated")

      ' Code 30500 is stored before SoftNullInit and MbError, so MbError receives it through
      ' OL_Error.
      OL_Error.SetErrorCode(30500)
      SoftNullInit()
      MbError(Me, "SoftUpdate.NewVersion", Nothing, OL_Error, OL_Log)

      ' The browser is then sent to the new-version page, and True is returned even if that
      ' navigation fails.
      If Not IeNavigate(GetIENewVersionUrl()) Then
        MbError(Me, "IeNavigate", GetIENewVersionUrl(), OL_Error, OL_Log)
      End If

      '''''''''''''''''''''''''
      ' LOG
      '''''''''''''''''''''''''
      OL_Log.Log(" +++ SoftUpdate done")

      Return True
    Else
      '''''''''''''''''''''''''
      ' LOG
      '''''''''''''''''''''''''
      OL_Log.Log(" +++ SoftUpdate")
      Return False
    End If

  End Function
#End Region


#Region " Lang "
  '
  ' SoftLangInit
  '   modify the screen's content after a lang change
  '
  Public Sub SoftLangInit()
    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log("SoftLangInit ...")

    ' Each tooltip is set on both the picture box and the button of a pair, because only one of
    ' the two is visible at a time. The texts are fetched from GetString again on every call, so
    ' calling this after a language change refreshes all of them.
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Key, GetString(Me, "BubbleInfo.Key"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Key, GetString(Me, "BubbleInfo.Key"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Audit, GetString(Me, "BubbleInfo.Audit"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Audit, GetString(Me, "BubbleInfo.Audit"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Start, GetString(Me, "BubbleInfo.Start"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Start, GetString(Me, "BubbleInfo.Start"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Stop, GetString(Me, "BubbleInfo.Stop"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Stop, GetString(Me, "BubbleInfo.Stop"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Lang, GetString(Me, "BubbleInfo.Lang"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Lang, GetString(Me, "BubbleInfo.Lang"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Help, GetString(Me, "BubbleInfo.Help"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Help, GetString(Me, "BubbleInfo.Help"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_About, GetString(Me, "BubbleInfo.About"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_About, GetString(Me, "BubbleInfo.About"))
    ' The Close pair reads the text key "BubbleInfo.Quit", not a Close key.
    Me.OTT_BubbleInfo.SetToolTip(Me.OPB_Close, GetString(Me, "BubbleInfo.Quit"))
    Me.OTT_BubbleInfo.SetToolTip(Me.OBt_Close, GetString(Me, "BubbleInfo.Quit"))

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +++ SoftLangInit done")

  End Sub
#End Region

#Region " IE Navigation "

  ' 
  ' IeNavigate
  '  navigate in the embedded IE web browser 
  ' \in is_Url : the adress
  ' \return true if successfull, false else
  ' 
  Public Function IeNavigate(ByVal is_Url As String) As Boolean
    ' Holds the error code for lb_Error; only the Catch block sets it before jumping there.
    Dim OI_Error As Integer

    ' LOG
    OL_Log.Log("navigating IE web browser to '" & is_Url & "'")

    ' no error
    OL_Error.SetErrorFlag(False)

    Try
      ' Navigate2 starts the navigation and returns, so True means the request was handed to the
      ' browser, not that the page loaded.
      Me.O_IEWebBrowser.Navigate2(is_Url)
    Catch t_Exception As Exception
      ' 40100 is both the stored error code and, turned into a string, the key that GetString uses
      ' to look up the message.
      OI_Error = 40100

      ' LOG
      OL_Log.Log(" ... *** WARNING *** Exception : " & t_Exception.ToString())

      GoTo lb_Error
    End Try

    ' LOG
    OL_Log.Log(" +++ navigating IE web browser to '" & is_Url & "' success")
    Return True

lb_Error:
    ' This label is reached only through the GoTo, because the success path returns first.
    Dim OS_Message As String = GetString(Me, CStr(OI_Error))

    ' ERROR
    OL_Error.SetError(True, OI_Error, OS_Message)

    ' LOG
    OL_Log.Log(" ... *** ERROR *** " & OS_Message)
    OL_Log.Log(" +++ navigating IE web browser to '" & is_Url & "' error")
    Return False

  End Function

  '
  ' IeAuthenticate
  '  
  ' \in is_Domain : engine domain name
  ' \return true if successfull, false else
  '  SUCCESS
  '  ERROR setted in case of failings
  '
  Public Function IeAuthenticate(ByVal is_Domain As String) As Boolean
    ' Posts the key's login and password to the authentication URL inside the browser. When a
    ' domain is given, it also sends that domain, the engine TLD and out_letter=last. It returns
    ' False and sets OL_Error with code 40200 only when Navigate2 throws.
    Dim OI_Error As Integer
    Dim OI_FormData As Object
    Dim OI_Headers As Object
    Dim OS_PostData As String
    Dim OS_Message As String

    ' no error
    OL_Error.SetErrorFlag(False)

    ' LOG
    If Not (is_Domain = Nothing) Then
      ' Comparing a String to Nothing with = also matches "", so an empty domain counts as no
      ' domain here and in the test below.
      OL_Log.Log("authenticating IE web browser to '" & is_Domain & "' ...")
    Else
      OL_Log.Log("authenticating IE web browser ...")
    End If

    ' building post data
    OS_PostData = "out_login=" & Uri.EscapeDataString(OL_Key.GetLogin())
    ' OL_Key must already be built here. SoftInit calls this only after OL_Key was created and
    ' passed Control(). Login and password are URL-encoded, as a form post needs.
    OS_PostData &= "&out_password=" & Uri.EscapeDataString(OL_Key.GetPassword())
    ' Example: for login "a b", password "x&y" and no domain, the body is
    ' out_login=a%20b&out_password=x%26y. With a domain, OL_Audit must already be built, because
    ' the TLD is read from it.
    If Not (is_Domain = Nothing) Then
      OS_PostData &= "&out_domain=" & is_Domain
      OS_PostData &= "&out_tld=" & OL_Audit.GetEngineTld()
      OS_PostData &= "&out_letter=last"
    End If

    ' LOG (password masked)
    OL_Log.Log(" ... post data : " & Replace(OS_PostData, "&out_password=" & Uri.EscapeDataString(OL_Key.GetPassword()), "&out_password=****"))

    ' Encode the string into a byte array. 
    OI_FormData = System.Text.Encoding.ASCII.GetBytes(OS_PostData)
    ' The body is sent as ASCII bytes with a form-encoded Content-Type header ending in CRLF.
    ' Passing post data to Navigate2 makes the browser send a POST.
    OI_Headers = "Content-Type: application/x-www-form-urlencoded" & vbCrLf

    ' redirection the web browser
    Try
      OL_Log.Log(" ... url : " & GetIEAuthenticateUrl())
      ' The target frame and flags are Nothing. As with IeNavigate, True means the request was
      ' started, not that the server accepted the login.
      Me.O_IEWebBrowser.Navigate2(GetIEAuthenticateUrl(), Nothing, Nothing, OI_FormData, OI_Headers)
    Catch t_Exception As Exception
      ' The message for 40200 is looked up the same way as 40100 in IeNavigate.
      OI_Error = 40200
      ' LOG
      OL_Log.Log(" ... *** WARNING *** Exception : " & t_Exception.ToString())

      GoTo lb_Error
    End Try

    ' LOG
    OL_Log.Log(" +++ authenticating IE web browser success")

    Return True

lb_Error:

    OS_Message = GetString(Me, CStr(OI_Error))

    ' ERROR
    OL_Error.SetError(True, OI_Error, OS_Message)

    ' LOG
    OL_Log.Log(" ... *** ERROR *** " & OS_Message)
    OL_Log.Log(" +++ authenticating IE web browser error")

    Return False
  End Function

#End Region


#Region " Audit button "
  ' 
  ' OPB_Audit_MouseMove
  ' 
  Private Sub OPB_Audit_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OPB_Audit.MouseMove
    ' Hovering over the idle picture box swaps in the button. The Enabled test keeps a disabled
    ' pair from lighting up, because the Disable method leaves both controls off.
    If Me.OPB_Audit.Enabled = True Or Me.OBt_Audit.Enabled = True Then
      OBt_Audit_Over()
    End If
  End Sub
  '
  ' OBt_Audit_MouseLeave
  '
  Private Sub OBt_Audit_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Audit.MouseLeave
    ' Leaving the button swaps the picture box back with its normal image; for a disabled pair
    ' nothing changes.
    If Me.OPB_Audit.Enabled = True Or Me.OBt_Audit.Enabled = True Then
      OBt_Audit_Enable()
    End If
  End Sub
  '
  ' OBt_Audit_Click
  '
  Private Sub OBt_Audit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Audit.Click

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Audit Button Click Beginning ----------+")

    ' control object's initialization
    If Not EngineListControl() Then
      ' ERROR set
      MbError(OL_None, "EngineListControl", Nothing, OL_Error, OL_Log)
    End If

    '
    ' loop on the audit query dialog box
    '

    Dim OS_Query As String
    ' A failed EngineListControl is reported, but the audit dialog still opens below.
    Dim OS_DefaultUrl As String
    Dim OI_MaxMatchPosition As Integer
    Dim OHT_Engine As Hashtable
    Dim ODB_Audit As DbAudit
    ' The loop test reads OL_Audit, not the dialog, so what the dialog leaves in OL_Audit decides
    ' whether it opens again.
    OS_Query = OL_Audit.GetQuery()
    OS_DefaultUrl = OL_Audit.GetDefaultUrl()
    OI_MaxMatchPosition = OL_Audit.GetMaxMatchPosition()
    OHT_Engine = OL_Audit.GetEngineHash()
    ' The dialog comes back until OL_Audit.IsOk() holds, whatever button closed it. The query,
    ' URL, max match position and engines are reloaded between tries.
    Do
      ' A new dialog is built on every pass, filled with the latest values.
      ODB_Audit = New DbAudit(OS_Query, OS_DefaultUrl, OI_MaxMatchPosition, OHT_Engine)
      ODB_Audit.ShowDialog(Me)

      ' if parameters are correct
      If OL_Audit.IsOk() Then
        Exit Do
      Else
        OS_Query = OL_Audit.GetQuery()
        OS_DefaultUrl = OL_Audit.GetDefaultUrl()
        OI_MaxMatchPosition = OL_Audit.GetMaxMatchPosition()
        OHT_Engine = OL_Audit.GetEngineHash()

        ' LOG
        OL_Log.Log(" ... try again")

        ' Start stays off while the audit settings are not OK.
        OBt_Start_Disable()
      End If
    Loop

    '
    ' start audit button 
    '
    If ODB_Audit.DialogResult = DialogResult.OK Then
      ' After OK, the Start handler is called directly with the same sender and arguments, so a
      ' confirmed audit goes straight into the start checks. Any other result returns to the form.
      OBt_Start_Click(sender, e)
    End If

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Audit Button Click End ----------------+")
  End Sub

  '
  ' OBt_Audit_Enable
  '
  Public Sub OBt_Audit_Enable()
    OBt_Audit.Visible = False
    OBt_Audit.Enabled = False
    ' The img paths are relative, so they resolve against the process's current directory, and
    ' Image.FromFile throws if the file is missing.
    OPB_Audit.BackgroundImage = System.Drawing.Image.FromFile("img/bt_audit.gif")
    OPB_Audit.Visible = True
    OPB_Audit.Enabled = True
  End Sub
  '
  ' OBt_Audit_Over
  '
  Public Sub OBt_Audit_Over()
    ' actif control
    If Me.OPB_Audit.Enabled = True Or Me.OBt_Audit.Enabled = True Then
      OPB_Audit.Visible = False
      OPB_Audit.Enabled = False
      OBt_Audit.BackgroundImage = System.Drawing.Image.FromFile("img/bt_audit_over.gif")
      OBt_Audit.Visible = True
      OBt_Audit.Enabled = True
    End If
  End Sub
  '
  ' OBt_Audit_Disable
  '
  Public Sub OBt_Audit_Disable()
    ' Off state: the picture box stays visible but disabled with the off image, so the mouse
    ' handlers see both controls off and ignore hovering.
    OBt_Audit.Visible = False
    OBt_Audit.Enabled = False
    OPB_Audit.BackgroundImage = System.Drawing.Image.FromFile("img/bt_audit_off.gif")
    OPB_Audit.Visible = True
    OPB_Audit.Enabled = False
  End Sub

#End Region

#Region " Start button "

  '
  ' OPB_Start_MouseMove
  '
  Private Sub OPB_Start_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OPB_Start.MouseMove
    ' Same hover swap as the Audit pair, for Start.
    If OPB_Start.Enabled = True Or OBt_Start.Enabled = True Then
      OBt_Start_Over()
    End If
  End Sub
  '
  ' OBt_Start_MouseLeave
  '
  Private Sub OBt_Start_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Start.MouseLeave
    If OPB_Start.Enabled = True Or OBt_Start.Enabled = True Then
      OBt_Start_Enable()
    End If
  End Sub
  '
  ' OBt_Start_Click
  '
  Private Sub OBt_Start_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Start.Click

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Start Button Click Beginning ----------+")

    ' Clearing the flag first means a flag left by an earlier action does not carry into these
    ' checks. The checks form one ElseIf chain: the first one that fails is reported and ends the
    ' handler. A True from SoftUpdate ends it without a further message, because SoftUpdate has
    ' already reported.
    OL_Error.SetErrorFlag(False)

    ' versioning control
    If SoftUpdate() Then

      '
      ' archi config
      '
    ElseIf Not ArchiBuild() Then
      MbError(OL_None, "ArchiBuild", Nothing, OL_Error, OL_Log)

      '
      ' global control
      '
    ElseIf Not [Global].Control() Then
      MbError(OL_None, "Control", Nothing, OL_Error, OL_Log)

      ' login key object control 
    ElseIf Not OL_Key.Control() Then
      ' ERROR set
      MbError(OL_Key, "Control", Nothing, OL_Error, OL_Log)
      ' A rejected key also puts the buttons back into the key state.
      SoftKeyInit()

    ElseIf Not IeAuthenticate(Nothing) Then
      MbError(Me, "IeAuthenticate", Nothing, OL_Error, OL_Log)

    Else
      '
      ' audit config
      '

      ' delete unavailable engine from the audit config
      Dim OHT_Unavailable As New Hashtable
      ' Every key of the audit engine table that is missing from hs2O_Engine is gathered into
      ' OHT_Unavailable first. Writing to OL_Audit's table inside the For Each over it would make
      ' its enumerator throw.
      Dim OHE_Audit As DictionaryEntry
      OHE_Audit = Nothing
      For Each OHE_Audit In OL_Audit.GetEngineHash()
        If Not hs2O_Engine.ContainsKey(OHE_Audit.Key) Then
          OHT_Unavailable(OHE_Audit.Key) = True
          '''''''''''''''''''''''''
          ' LOG
          '''''''''''''''''''''''''
          OL_Log.Log(" ... '" & OHE_Audit.Key & "' exists in '" & F_Audit & "' but doesn't in '" & F_EngineList & "' ... so no audit")
        End If
      Next

      For Each OHE_Audit In OHT_Unavailable
        ' The entry is set to False rather than removed, so the key stays in the audit table. Each
        ' such engine raises its own 40310 warning through MbError.
        OL_Audit.GetEngineHash()(OHE_Audit.Key) = False
        '''''''''''''''''''''''''
        ' LOG
        '''''''''''''''''''''''''
        OL_Log.Log(" ... remove '" & OHE_Audit.Key & "' from audit config")
        ' warning
        OL_Error.SetErrorCode(40310)
        MbError(Me, "OBt_Start_Click.Unavailable", CStr(OHE_Audit.Key), OL_Error, OL_Log)
      Next

      'control the audit object
      If Not OL_Audit.Control() Then
        ' Control runs after the unavailable engines were switched off, so it judges the reduced
        ' set. A failure puts the buttons back into the audit state.
        MbError(OL_Audit, "Control", Nothing, OL_Error, OL_Log)
        SoftAuditInit()

        '
        'launch browsing
        '
      ElseIf Not OL_ClassMain.ThreadStart() Then
        ' OL_ClassMain starts its thread only after every check passed; this handler does not
        ' itself turn Stop on.
        MbError(OL_ClassMain, "ThreadStart", Nothing, OL_Error, OL_Log)
      End If
    End If

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Start Button Click End ----------------+")
  End Sub

  '
  ' OBt_Start_Enable
  '
  Public Sub OBt_Start_Enable()
    OBt_Start.Enabled = False
    OBt_Start.Visible = False
    ' Start sets the Image property, while the other pairs set BackgroundImage.
    OPB_Start.Image = System.Drawing.Image.FromFile("img/bt_start.gif")
    OPB_Start.Visible = True
    OPB_Start.Enabled = True
  End Sub
  '
  '  OBt_Start_Over
  '
  Public Sub OBt_Start_Over()
    ' actif control
    If Me.OPB_Start.Enabled = True Or Me.OBt_Start.Enabled = True Then
      OPB_Start.Visible = False
      OPB_Start.Enabled = False
      OBt_Start.Image = System.Drawing.Image.FromFile("img/bt_start_over.gif")
      OBt_Start.Visible = True
      OBt_Start.Enabled = True
    End If
  End Sub
  '
  '  OBt_Start_Disable
  '
  Public Sub OBt_Start_Disable()
    OBt_Start.Enabled = False
    OBt_Start.Visible = False
    OPB_Start.Image = System.Drawing.Image.FromFile("img/bt_start_off.gif")
    OPB_Start.Visible = True
    OPB_Start.Enabled = False
  End Sub

#End Region

#Region " Stop Button "

  '
  ' OPB_Stop_MouseMove
  '
  Private Sub OPB_Stop_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OPB_Stop.MouseMove
    ' Same hover swap as the other pairs, for Stop.
    If OPB_Stop.Enabled = True Or OBt_Stop.Enabled = True Then
      OBt_Stop_Over()
    End If
  End Sub
  '
  ' OBt_Stop_MouseLeave
  '
  Private Sub OBt_Stop_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Stop.MouseLeave
    If OPB_Stop.Enabled = True Or OBt_Stop.Enabled = True Then
      OBt_Stop_Enable()
    End If
  End Sub
  '
  ' OBt_Stop_Click
  '
  Private Sub OBt_Stop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Stop.Click

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Stop Button Click Beginning ----------+")

    ' OBt_Stop is enabled only while OBt_Stop_Over shows it, so the body runs only for a click on
    ' a live Stop pair.
    If OBt_Stop.Enabled Then
      ' The buttons are reset before ThreadStop is called, so they return to the ready state even
      ' when stopping fails.
      OBt_Audit_Enable()
      OBt_Start_Enable()


      OBt_Stop_Disable()
      OBt_Close_Enable()
      OBt_Key_Enable()

      If Not OL_ClassMain.ThreadStop() Then
        MbError(OL_ClassMain, "ThreadStop", Nothing, OL_Error, OL_Log)
      End If

    End If

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Stop Button Click End ----------------+")
  End Sub
  '
  ' OBt_Stop_Enable
  '
  Public Sub OBt_Stop_Enable()
    OBt_Stop.Visible = False
    OBt_Stop.Enabled = False
    OPB_Stop.BackgroundImage = System.Drawing.Image.FromFile("img/bt_stop.gif")
    OPB_Stop.Visible = True
    OPB_Stop.Enabled = True
  End Sub
  '
  ' OBt_Stop_Over
  '
  Public Sub OBt_Stop_Over()
    ' actif control
    If Me.OPB_Stop.Enabled = True Or Me.OBt_Stop.Enabled = True Then
      OPB_Stop.Visible = False
      OPB_Stop.Enabled = False
      OBt_Stop.BackgroundImage = System.Drawing.Image.FromFile("img/bt_stop_over.gif")
      OBt_Stop.Visible = True
      OBt_Stop.Enabled = True
    End If
  End Sub
  '
  ' OBt_Stop_Disable
  '
  Public Sub OBt_Stop_Disable()
    OBt_Stop.Visible = False
    OBt_Stop.Enabled = False
    OPB_Stop.BackgroundImage = System.Drawing.Image.FromFile("img/bt_stop_off.gif")
    OPB_Stop.Visible = True
    OPB_Stop.Enabled = False
  End Sub

#End Region

#Region " Close button and quit command "
  '
  ' IhmMain_Close
  ' when event closing occur
  '
  Private Sub IhmMain_Close(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IhmMain Close Beginning ----------+")

    ' cancel the exit command (@see Closing function help)
    e.Cancel = True

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" ... trying to exit")

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IhmMain Close End ----------------+")

  End Sub

  '
  ' OPB_Close_MouseMove
  '
  Private Sub OPB_Close_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OPB_Close.MouseMove
    ' Same hover swap, for Close.
    If OPB_Close.Enabled = True Or OBt_Close.Enabled = True Then
      OBt_Close_Over()
    End If
  End Sub
  '
  ' OBt_Close_MouseLeave
  '
  Private Sub OBt_Close_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Close.MouseLeave
    If OPB_Close.Enabled = True Or OBt_Close.Enabled = True Then
      OBt_Close_Enable()
    End If

  End Sub
  '
  ' OBt_Close_Click
  ' click on the close button starts the quit function
  '
  Private Sub OBt_Close_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Close.Click

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Close Button Click Beginning ----------+")

    ' As with Stop, the body runs only when the hover button is live, and when it runs the handler
    ' ends inside this block.
    If OBt_Close.Enabled Then
      ' IhmMain_Close always sets e.Cancel, so this Close() call does not close the form.
      Me.Close()

      ' remove the current log file
      ' created during the current execution
      OL_Log.Log(" ... delete main log file '" & OL_Log.GetLogFile & "'")

      OL_Log.Remove()

      ' Application.Exit raises Closing on every open form and gives up when one sets Cancel, so
      ' IhmMain_Close is detached first: the forms close and the program ends. Exit Sub follows at
      ' once, so no code after Application.Exit runs in this handler.
      RemoveHandler MyBase.Closing, AddressOf IhmMain_Close
      Application.Exit()
      Exit Sub
    End If

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Close Button Click End ----------------+")
  End Sub

  '
  ' OBt_Close_Enable
  '
  Public Sub OBt_Close_Enable()
    OBt_Close.Visible = False
    OBt_Close.Enabled = False
    OPB_Close.BackgroundImage = System.Drawing.Image.FromFile("img/bt_close.gif")
    OPB_Close.Visible = True
    OPB_Close.Enabled = True
  End Sub
  '
  ' OBt_Close_Over
  '
  Public Sub OBt_Close_Over()
    ' actif control
    If Me.OPB_Close.Enabled = True Or Me.OBt_Close.Enabled = True Then
      OPB_Close.Visible = False
      OPB_Close.Enabled = False
      OBt_Close.BackgroundImage = System.Drawing.Image.FromFile("img/bt_close_over.gif")
      OBt_Close.Visible = True
      OBt_Close.Enabled = True
    End If
  End Sub
  '
  ' OBt_Close_Disable
  '
  Public Sub OBt_Close_Disable()
    OBt_Close.Visible = False
    OBt_Close.Enabled = False
    OPB_Close.BackgroundImage = System.Drawing.Image.FromFile("img/bt_close_off.gif")
    OPB_Close.Visible = True
    OPB_Close.Enabled = False
  End Sub

#End Region

#Region " Key "
  '
  ' OPB_Key_MouseMove
  '
  Private Sub OPB_Key_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OPB_Key.MouseMove
    If OPB_Key.Enabled = True Or OBt_Key.Enabled = True Then
      OBt_Key_Over()
    End If
  End Sub
  '
  ' OBt_Key_MouseLeave
  '
  Private Sub OBt_Key_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Key.MouseLeave
    If OPB_Key.Enabled = True Or OBt_Key.Enabled = True Then
      OBt_Key_Enable()
    End If
  End Sub
  '
  ' OBt_Key_Click
  '
  Private Sub OBt_Key_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Key.Click

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Key Button Click Beginning ----------+")

    ' Both start empty. In the retry branch they are refilled from the dialog's key, so the next
    ' dialog would open with the previous entry.
    Dim OS_Login As String = ""
    Dim OS_Password As String = ""

    Dim ODB_Key As DbKey
    '
    ' Loop on the key dialog box
    '
    Do
      ' The dialog itself stays open until the key passes and is saved, so it comes back here
      ' with a passed key (OK) or from Cancel or the close box, whatever key was typed: both end
      ' the loop, and the "try again" branch below is no longer reached.
      ODB_Key = New DbKey(OS_Login, OS_Password)
      ODB_Key.ShowDialog(Me)
      ' if parameters are correct
      If ODB_Key.GetKey.IsOk() Or ODB_Key.DialogResult <> DialogResult.OK Then
        Exit Do
      Else
        OS_Login = ODB_Key.GetKey.GetLogin()
        OS_Password = ODB_Key.GetKey.GetPassword()
        '''''''''''''''''''''''''
        ' LOG
        '''''''''''''''''''''''''
        OL_Log.Log(" ... try again")
      End If
    Loop

    ' ERROR control
    If ODB_Key.DialogResult = DialogResult.OK Then
      ' An accepted key turns Audit on but leaves Start as it was, so a run still needs valid
      ' audit settings.
      OBt_Audit_Enable()
    End If

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Key Button Click End ----------------+")
  End Sub
  '
  ' OBt_Key_Enable
  '
  Public Sub OBt_Key_Enable()
    OBt_Key.Visible = False
    OBt_Key.Enabled = False
    OPB_Key.BackgroundImage = System.Drawing.Image.FromFile("img/bt_key.gif")
    OPB_Key.Visible = True
    OPB_Key.Enabled = True
  End Sub
  '
  ' OBt_Key_Over
  '
  Public Sub OBt_Key_Over()
    ' actif control
    If Me.OPB_Key.Enabled = True Or Me.OBt_Key.Enabled = True Then
      OPB_Key.Visible = False
      OPB_Key.Enabled = False
      OBt_Key.BackgroundImage = System.Drawing.Image.FromFile("img/bt_key_over.gif")
      OBt_Key.Visible = True
      OBt_Key.Enabled = True
    End If
  End Sub
  '
  ' OBt_Key_Disable
  '
  Public Sub OBt_Key_Disable()
    OBt_Key.Visible = False
    OBt_Key.Enabled = False
    OPB_Key.BackgroundImage = System.Drawing.Image.FromFile("img/bt_key_off.gif")
    OPB_Key.Visible = True
    OPB_Key.Enabled = False
  End Sub


#End Region

#Region " Lang "
  '
  ' OPB_Lang_MouseMove
  '
  Private Sub OPB_Lang_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OPB_Lang.MouseMove
    ' Same hover swap, for Lang.
    If OPB_Lang.Enabled = True Or OBt_Lang.Enabled = True Then
      OBt_Lang_Over()
    End If
  End Sub
  '
  ' OBt_Lang_MouseLeave
  '
  Private Sub OBt_Lang_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Lang.MouseLeave
    If OPB_Lang.Enabled = True Or OBt_Lang.Enabled = True Then
      OBt_Lang_Enable()
    End If
  End Sub
  '
  ' OBt_Lang_Click
  '
  Private Sub OBt_Lang_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Lang.Click

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Lang Button Click Beginning ----------+")

    Dim ODb_Lang As New DbLang()

    ' The language dialog is modal, and this handler does not call SoftLangInit itself.
    ODb_Lang.ShowDialog(Me)

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Lang Button Click End ----------------+")
  End Sub
  '
  ' OBt_Lang_Enable
  '
  Public Sub OBt_Lang_Enable()
    OBt_Lang.Visible = False
    OBt_Lang.Enabled = False
    OPB_Lang.BackgroundImage = System.Drawing.Image.FromFile("img/bt_lang.gif")
    OPB_Lang.Visible = True
    OPB_Lang.Enabled = True
  End Sub
  '
  ' OBt_Lang_Over
  '
  Public Sub OBt_Lang_Over()
    ' actif control
    If Me.OPB_Lang.Enabled = True Or Me.OBt_Lang.Enabled = True Then
      OPB_Lang.Visible = False
      OPB_Lang.Enabled = False
      OBt_Lang.BackgroundImage = System.Drawing.Image.FromFile("img/bt_lang_over.gif")
      OBt_Lang.Visible = True
      OBt_Lang.Enabled = True
    End If
  End Sub
  '
  ' OBt_Lang_Disable
  '
  Public Sub OBt_Lang_Disable()
    OBt_Lang.Visible = False
    OBt_Lang.Enabled = False
    OPB_Lang.BackgroundImage = System.Drawing.Image.FromFile("img/bt_lang_off.gif")
    OPB_Lang.Visible = True
    OPB_Lang.Enabled = False
  End Sub
#End Region

#Region " Help "
  '
  ' OPB_Help_MouseMove
  '
  Private Sub OPB_Help_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OPB_Help.MouseMove
    ' Same hover swap, for Help.
    If OPB_Help.Enabled = True Or OBt_Help.Enabled = True Then
      OBt_Help_Over()
    End If
  End Sub
  '
  ' OBt_Help_MouseLeave
  '
  Private Sub OBt_Help_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Help.MouseLeave
    If OPB_Help.Enabled = True Or OBt_Help.Enabled = True Then
      OBt_Help_Enable()
    End If
  End Sub
  '
  ' OBt_Help_Click
  '
  Private Sub OBt_Help_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Help.Click

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Help Button Click Beginning ----------+")

    ' The Boolean result is dropped; a failure is still logged and left in OL_Error by IeNavigate.
    IeNavigate(GetHelpUrl())


    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM Help Button Click End ----------------+")
  End Sub
  '
  ' OBt_Help_Enable
  '
  Public Sub OBt_Help_Enable()
    OBt_Help.Visible = False
    OBt_Help.Enabled = False
    OPB_Help.BackgroundImage = System.Drawing.Image.FromFile("img/bt_help.gif")
    OPB_Help.Visible = True
    OPB_Help.Enabled = True
  End Sub
  '
  ' OBt_Help_Over
  '
  Public Sub OBt_Help_Over()
    ' actif control
    If Me.OPB_Help.Enabled = True Or Me.OBt_Help.Enabled = True Then
      OPB_Help.Visible = False
      OPB_Help.Enabled = False
      OBt_Help.BackgroundImage = System.Drawing.Image.FromFile("img/bt_help_over.gif")
      OBt_Help.Visible = True
      OBt_Help.Enabled = True
    End If
  End Sub
  '
  ' OBt_Help_Disable
  '
  Public Sub OBt_Help_Disable()
    OBt_Help.Visible = False
    OBt_Help.Enabled = False
    OPB_Help.BackgroundImage = System.Drawing.Image.FromFile("img/bt_help_off.gif")
    OPB_Help.Visible = True
    OPB_Help.Enabled = False
  End Sub
#End Region

#Region " About "
  '
  ' OPB_About_MouseMove
  '
  Private Sub OPB_About_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles OPB_About.MouseMove
    ' Same hover swap, for About.
    If OPB_About.Enabled = True Or OBt_About.Enabled = True Then
      OBt_About_Over()
    End If
  End Sub
  '
  ' OBt_About_MouseLeave
  '
  Private Sub OBt_About_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_About.MouseLeave
    If OPB_About.Enabled = True Or OBt_About.Enabled = True Then
      OBt_About_Enable()
    End If
  End Sub
  '
  ' OBt_About_Click
  '
  Private Sub OBt_About_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_About.Click
    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM About Button Click Beginning ----------+")

    ' Same as Help, but with the about page URL.
    IeNavigate(GetAboutUrl())

    '''''''''''''''''''''''''
    ' LOG
    '''''''''''''''''''''''''
    OL_Log.Log(" +---------- IHM About Button Click End ----------------+")
  End Sub
  '
  ' OBt_About_Enable
  '
  Public Sub OBt_About_Enable()
    OBt_About.Visible = False
    OBt_About.Enabled = False
    OPB_About.BackgroundImage = System.Drawing.Image.FromFile("img/bt_about.gif")
    OPB_About.Visible = True
    OPB_About.Enabled = True
  End Sub
  '
  ' OBt_About_Over
  '
  Public Sub OBt_About_Over()
    ' actif control
    If Me.OPB_About.Enabled = True Or Me.OBt_About.Enabled = True Then
      OPB_About.Visible = False
      OPB_About.Enabled = False
      OBt_About.BackgroundImage = System.Drawing.Image.FromFile("img/bt_about_over.gif")
      OBt_About.Visible = True
      OBt_About.Enabled = True
    End If
  End Sub
  '
  ' OBt_About_Disable
  '
  Public Sub OBt_About_Disable()
    ' Off image with both controls disabled. SoftInit turns About off at the start, and each of
    ' its paths ends with About turned back on.
    OBt_About.Visible = False
    OBt_About.Enabled = False
    OPB_About.BackgroundImage = System.Drawing.Image.FromFile("img/bt_about_off.gif")
    OPB_About.Visible = True
    OPB_About.Enabled = False
  End Sub
#End Region

#End Region

End Class
