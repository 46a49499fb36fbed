Imports System.IO

Public Class StartTests

  Public Sub New()
    Prepare()
  End Sub

  <Fact>
  Public Sub StartLoadsEverythingAndOpensWithoutKey()
    Dim O_Main As IhmMain = NewMain()

    Assert.False(OL_Error.GetErrorFlag())
    Assert.Equal("SEO Web Ranking", O_Main.Text)
    Assert.Equal("fr", hs2s_Country2Tld("France"))
    ' The keys are sorted because a Hashtable keeps no fixed order.
    Assert.Equal({"fr.seek.fr", "fr.trouve.fr", "uk.lookup.uk", "uk.seek.uk"}, hs2O_Engine.Keys.Cast(Of String).OrderBy(Function(s) s))
    Assert.Equal("United Kingdom", hs2O_Engine("uk.seek.uk").GetCountry())
    AssertButtons(O_Main, "Key Lang Help About Close")
    Assert.Equal(GetIESubscriptionUrl(), Browser(O_Main).LocationURL)
    ' Laid out in pixels as designed, each button inside the window and apart from the others.
    Assert.Equal(930, O_Main.ClientSize.Width)
    Dim lO_Button As List(Of Control) = as_Button.Select(Function(s) CType(Ctl(O_Main, "OBt_" & s), Control)).ToList()
    For Each O_Button As Control In lO_Button
      Assert.True(O_Main.ClientRectangle.Contains(O_Button.Bounds), O_Button.Name)
      ' No two buttons overlap.
      Assert.False(lO_Button.Any(Function(O) O IsNot O_Button AndAlso O.Bounds.IntersectsWith(O_Button.Bounds)), O_Button.Name)
    Next
    O_Main.Dispose()
  End Sub

  <Fact>
  Public Sub NewVersionLeavesOnlyTheUtilityButtons()
    Dim s_List As String = File.ReadAllText("stub/engine.dat")
    ' Raising CurrentVersion from 100 to 101 in the served list makes the program see a newer
    ' version, and the Finally block restores the file for the other tests.
    File.WriteAllText("stub/engine.dat", OL_Crypt.EncryptData(OL_Crypt.DecryptData(s_List).Replace(">100</CurrentVersion>", ">101</CurrentVersion>")))
    Try
      Dim O_Main As IhmMain = NewMain()
      ' The timer closed exactly one message box, and this is its title.
      Assert.Equal({"New version 30500"}, ls_BoxTitle)
      AssertButtons(O_Main, "Lang Help About Close")
      Assert.Equal(GetIENewVersionUrl(), Browser(O_Main).LocationURL)
      O_Main.Dispose()
    Finally
      File.WriteAllText("stub/engine.dat", s_List)
    End Try
  End Sub

  ' The old version is the program's own (s_Version), the new one is the engine list's (s_CurrentVersion).
  <Fact>
  Public Sub UpdateDialogShowsTheOldVersionThenTheNewOne()
    s_Version = 100
    s_CurrentVersion = 200
    Using O_Dialog As New IhmDbUpdate("A new version of the program is available")
      ' The three labels are joined with spaces to read as one line.
      Assert.Equal("100 => 200", Ctl(O_Dialog, "OLb_OldVersionVal").Text & " " & Ctl(O_Dialog, "OLb_Seperator").Text & " " & Ctl(O_Dialog, "OLb_NewVersionVal").Text)
    End Using
  End Sub

  <Fact>
  Public Sub HelpAndAboutShowTheirPages()
    Dim O_Main As IhmMain = NewMain()
    For Each s_Button As String In {"Help", "About"}
      CallByName(O_Main, "OBt_" & s_Button & "_Over", CallType.Method)
      Click(O_Main, "OBt_" & s_Button)
      Assert.Equal(If(s_Button = "Help", GetHelpUrl(), GetAboutUrl()), Browser(O_Main).LocationURL)
    Next
    O_Main.Dispose()
  End Sub

  <Fact>
  Public Sub ResizeKeepsTheButtonsFromTheRightEdge()
    Dim O_Main As IhmMain = NewMain()
    O_Main.Size = New Drawing.Size(1200, 700)
    ' Worked numbers: 1200 - 5 - 499.5 = 695.5, which CInt rounds to the even 696, and Close gives
    ' 1127.5, which rounds to 1128.
    Assert.Equal(CInt(1200 - 5 - 9.25 * 54), Ctl(O_Main, "OBt_Key").Left)
    Assert.Equal(CInt(1200 - 5 - 1.25 * 54), Ctl(O_Main, "OPB_Close").Left)
    ' The browser takes the width less 7 and the height less 74.
    Assert.Equal(New Drawing.Size(1193, 700 - 74), Browser(O_Main).Size)
    O_Main.Dispose()
  End Sub

  ' Application.Exit ends every window message loop of the process after it, so this test runs in
  ' a process of its own (run-tests.sh).
  <Fact, Trait("Run", "Alone")>
  Public Sub CloseEndsTheProgramAndRemovesItsLog()
    Dim O_Main As IhmMain = NewMain()
    Try
      O_Main.Close()
      ' Closing the window by itself leaves it open.
      Assert.True(O_Main.Visible)
      O_Main.OBt_Close_Over()
      Click(O_Main, "OBt_Close")
      Application.DoEvents()
      Assert.True(O_Main.IsDisposed)
      Assert.False(File.Exists(GetLogFile()))
    Finally
      ' A new log is put in place so that code run later in this process still has one.
      OL_Log = New LocLog(GetLogFile())
    End Try
  End Sub

End Class
