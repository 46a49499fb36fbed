Imports System.IO

Public Class RunTests

  ''' <summary>
  ''' xUnit builds a new instance for each test, so Prepare resets the key, audit, history, open
  ''' forms and pending dialog actions before every test.
  ''' </summary>
  Public Sub New()
    Prepare()
  End Sub

  ' Behind the key check: a key built from a login and password, and an audit of two engines of
  ' one country.
  Private Function StartRun(ByVal is_Query As String) As IhmMain
    Dim O_Main As IhmMain = NewMain()
    OL_Key = New LocKey("user", "s&cret")
    ' The 50 bounds the positions reported: each engine's report below holds position 50 but no
    ' position 51.
    OL_Audit = New LocAudit(is_Query, "www.rankme.fr", 50, New Hashtable From {{"fr.seek.fr", True}, {"fr.trouve.fr", True}})
    ' The run must start at once; every later check waits on what it does in the background.
    Assert.True(OL_ClassMain.ThreadStart())
    Return O_Main
  End Function

  <Fact>
  Public Sub RunReportsEveryEngineThenEndsTheAudit()
    Dim O_Main As IhmMain = StartRun("seo tools")
    ' While the run goes on, only Stop and the utility buttons are on.
    AssertButtons(O_Main, "Stop Lang Help About")

    ' Start coming back on marks the end of the run, which may take up to WaitFor's default 60
    ' seconds.
    Assert.True(WaitFor(Function() Ctl(O_Main, "OPB_Start").Enabled))
    Dim s_Audit As String = "stub/store/audit-" & OL_Audit.GetAuditId()
    Assert.True(File.Exists(s_Audit & ".request.xml"))
    Assert.True(File.Exists(s_Audit & ".end"))
    For Each s_Engine As String In {"fr.seek.fr", "fr.trouve.fr"}
      Dim s_Report As String = File.ReadAllText(s_Audit & "-" & s_Engine & ".xml")
      ' The totals differ per engine, 63 for fr.seek.fr and 70 for fr.trouve.fr, so each report is
      ' tied to its own engine's pages.
      Assert.Contains("<TotalResult>" & If(s_Engine = "fr.seek.fr", 63, 70) & "</TotalResult>", s_Report)
      Assert.Matches("<Position>4</Position>\s*<Url>http://www.rankme.fr</Url>", s_Report)
      Assert.Matches("<Position>17</Position>\s*<Url>http://www.rankme.fr/tools</Url>", s_Report)
      Assert.Contains("<Position>50</Position>", s_Report)
      Assert.DoesNotContain("<Position>51</Position>", s_Report)
    Next
    AssertButtons(O_Main, "Key Audit Start Lang Help About Close")
    Assert.Equal(GetIEAuthenticateUrl(), Browser(O_Main).LocationURL)
    Assert.Contains("out_password=s%26cret&out_domain=rankme.fr&out_tld=fr", Browser(O_Main).Text)
    ' The run leaves no temporary file of this audit behind.
    Assert.Empty(Directory.GetFiles("tmp", OL_Audit.GetAuditId() & "___*"))
    O_Main.Dispose()
  End Sub

  <Fact>
  Public Sub StopDuringARunResetsTheButtonsAndSendsTheCancelReport()
    Dim O_Main As IhmMain = StartRun("seo tools")
    ' Waiting for a log to show the first chart page request makes Stop land in the middle of the
    ' run rather than before or after it.
    Assert.True(WaitFor(Function() Directory.GetFiles("log", OL_Audit.GetAuditId() & "___*.log").Any(Function(s) File.ReadAllText(s).Contains("http get chart page 1"))))
    O_Main.OBt_Stop_Over()
    Click(O_Main, "OBt_Stop")

    AssertButtons(O_Main, "Key Audit Start Lang Help About Close")
    Dim s_Audit As String = "stub/store/audit-" & OL_Audit.GetAuditId()
    ' Single fails unless exactly one engine wrote a cancel report.
    Dim s_Cancel As String = Directory.GetFiles("stub/store", Path.GetFileName(s_Audit) & "-*.cancel.xml").Single()
    Assert.Contains("<Message>User Abort</Message>", File.ReadAllText(s_Cancel))
    Assert.False(File.Exists(s_Cancel.Replace(".cancel", "")))
    Assert.False(File.Exists(s_Audit & ".end"))
    O_Main.Dispose()
  End Sub

  ' One engine run against the stand-in with engine settings changed from the stand-in's own, kept
  ' in data/ so that the parser reads them from there.
  Private Function ParserRun(ByVal is_Query As String, ByVal is_From As String, ByVal is_Old As String, ByVal is_New As String) As Integer
    OL_Key = New LocKey("user", "secret")
    OL_Audit = New LocAudit(is_Query, "www.rankme.fr", 50, New Hashtable From {{"fr.case.fr", True}})
    ' The id grows with the store, so with 3 files in stub/store it is 903.
    OL_Audit.SetAuditId(900 + Directory.GetFiles("stub/store").Length)
    File.WriteAllText(GetEngineFile("fr.case.fr"), OL_Crypt.EncryptData(OL_Crypt.DecryptData(File.ReadAllText("stub/" & is_From & ".dat")).Replace(is_Old, is_New)))
    Dim O_Parser As New LocParser("fr.case.fr", New Hashtable From {{"EngineUpdate", False}})
    Assert.True(O_Parser.ThreadStart())
    ' Join makes the error code final before it is read.
    O_Parser.GetThread().Join()
    Return O_Parser.GetErrorCode()
  End Function

  <Fact>
  Public Sub ChartIntegrityDecidesTheReport()
    ' Replacing "<Engine>" with itself gives an unchanged copy of fr.seek.fr, the control case,
    ' which succeeds and writes its report.
    Assert.Equal(0, ParserRun("seo tools", "fr.seek.fr", "<Engine>", "<Engine>"))
    Assert.True(File.Exists("stub/store/audit-" & OL_Audit.GetAuditId() & "-fr.case.fr.xml"))
    Assert.Equal(30400, ParserRun("seo tools", "fr.seek.fr", "About (", "Total (")) ' no total
    Assert.Equal(30410, ParserRun("keyword density", "fr.trouve.fr", "<TotalPageFlag>1", "<TotalPageFlag>0")) ' 2 pages read as 2 results
    Assert.Equal(30420, ParserRun("seo tools", "fr.seek.fr", "class=""next""", "class=""nxt""")) ' stops after page 1
    Assert.Equal(30430, ParserRun("keyword density", "fr.seek.fr", "class=""r""", "class=""x""")) ' no result read
    ' A failing run leaves an error log named after its code.
    Assert.True(File.Exists("stub/store/audit-" & OL_Audit.GetAuditId() & "-fr.case.fr.error-30430.log"))
  End Sub

End Class
