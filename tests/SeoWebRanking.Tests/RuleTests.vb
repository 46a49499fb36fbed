Imports System.IO

Public Class RuleTests

  Public Sub New()
    Prepare()
    ' The TLD table is empty until a main window has been built; building and disposing one fills
    ' it for these tests.
    If hs2O_Tld.Count = 0 Then NewMain().Dispose()
  End Sub

  Private Function Audit(ByVal is_Query As String, ByVal is_Url As String, ByVal ParamArray ias_Engine As String()) As LocAudit
    ' Max position 50, with every given engine selected (True).
    Return New LocAudit(is_Query, is_Url, 50, New Hashtable(ias_Engine.ToDictionary(Function(s) s, Function(s) True)))
  End Function

  <Fact>
  Public Sub AuditControlRefusesInItsOrder()
    Dim i_Max As Integer = i_MaxMatchPosition
    ' O_BadMax is built while the global max is 30, then the max is restored before Control checks
    ' it.
    i_MaxMatchPosition = 30
    Dim O_BadMax As New LocAudit("seo", "www.rankme.fr", 30, New Hashtable From {{"fr.seek.fr", True}})
    i_MaxMatchPosition = i_Max
    File.WriteAllText(GetAuditFile(), "<Audit><Url>http://www.rankme.fr</Url><Engine>fr.seek.fr</Engine></Audit>")
    For Each O_Case In {New With {.Audit = Audit(" ", "", "fr.seek.fr", "uk.seek.uk"), .Code = 40100},
                        New With {.Audit = New LocAudit(GetAuditFile()), .Code = 40100},
                        New With {.Audit = Audit("seo", "", "fr.seek.fr"), .Code = 40110},
                        New With {.Audit = Audit("seo", "www.rankme.xyz", "fr.seek.fr"), .Code = 40120},
                        New With {.Audit = O_BadMax, .Code = 40150},
                        New With {.Audit = Audit("seo", "www.rankme.fr", "fr.seek.fr", "uk.seek.uk"), .Code = 40130},
                        New With {.Audit = Audit("seo", "www.rankme.fr"), .Code = 40140}}
      Assert.False(O_Case.Audit.Control())
      ' After a refused Control, IsOk is False and OL_Error holds that case's code.
      Assert.Equal({O_Case.Code, 0}, {OL_Error.GetErrorCode(), If(O_Case.Audit.IsOk(), 1, 0)})
    Next
    Dim O_Audit As New LocAudit("  seo   tools " & New String("x"c, 300), "www.rankme.fr", 30, New Hashtable From {{"fr.seek.fr", False}})
    Assert.True(O_Audit.Control())
    Assert.Equal({"seo tools x", "http://www.rankme.fr", "rankme.fr", "50", "fr"}, {O_Audit.GetQuery().Substring(0, 11), O_Audit.GetDefaultUrl(), O_Audit.GetDomain(), CStr(O_Audit.GetMaxMatchPosition()), O_Audit.GetEngineTld()})
    Assert.Equal(200, O_Audit.GetQuery().Length)
    ' An "https" address keeps its scheme.
    O_Audit = Audit("seo", "https://www.rankme.fr", "fr.seek.fr")
    Assert.Equal({"https://www.rankme.fr", "rankme.fr"}, {O_Audit.GetDefaultUrl(), O_Audit.GetDomain()})
  End Sub

  <Fact>
  Public Sub HistoryKeepsTheFirstEntryOfAnAddressAndTheCurrentAuditsSettings()
    OL_History.GetHistoryHash().Add("http://www.a.fr", Audit("first", "www.a.fr", "fr.seek.fr"))
    Assert.True(OL_History.History2Xml(GetHistoryFile()))
    Assert.Equal("first", New LocHistory(GetHistoryFile()).GetHistoryHash()("http://www.a.fr").GetQuery())

    OL_Audit = New LocAudit("current", "www.b.fr", 200, New Hashtable From {{"fr.trouve.fr", True}})
    ' Two items share the first address: the first ("one") is kept. The item without Url is keyed
    ' by its DefaultUrl, and because that is the current audit's address, it takes the current
    ' audit's query, max and engines instead of "old".
    File.WriteAllText(GetHistoryFile(), "<History><Item><Url>http://www.a.fr</Url><Keywords>one</Keywords><Engine>fr.seek.fr</Engine></Item>" &
                      "<Item><Url>http://www.a.fr</Url><Keywords>two</Keywords></Item>" &
                      "<Item><Keywords>old</Keywords><DefaultUrl>http://www.b.fr</DefaultUrl></Item></History>")
    Dim hs_History As Hashtable = New LocHistory(GetHistoryFile()).GetHistoryHash()
    Assert.Equal({"one", "current"}, {hs_History("http://www.a.fr").GetQuery(), hs_History("http://www.b.fr").GetQuery()})
    Assert.Equal(200, hs_History("http://www.b.fr").GetMaxMatchPosition())
    Assert.True(hs_History("http://www.b.fr").GetEngineHash().ContainsKey("fr.trouve.fr"))
  End Sub

  <Fact>
  Public Sub EngineBuildsRequestsAndReadsResultPages()
    Dim O_Seek As LocEngine = LocEngine.EncryptedFile2Engine("stub/fr.seek.fr.dat")
    Dim O_Find As LocEngine = LocEngine.EncryptedFile2Engine("stub/fr.trouve.fr.dat")
    ' The two engine files encode queries differently: "/seek/" uses %20 with start=0, while
    ' "find" uses "+", keeps "'" and "-", and starts at page=1.
    Assert.Equal("http://localhost:18931/seek/fr?q=seo%20tools&start=0", O_Seek.GetRequest("seo tools"))
    Assert.Equal("http://localhost:18931/trouve/find?q=l'audit+web-seo&page=1", O_Find.GetRequest("l'audit web-seo"))

    Assert.Equal(1234, O_Seek.GetTotal("<p>About 1,234 results</p>"))
    Assert.Equal(-1, O_Seek.GetTotal("<p>Many results</p>"))
    ' The "find" total is the page count times 10: "Page 1 of 7" gives 70. A missing total gives
    ' -1.
    Assert.Equal(70, O_Find.GetTotal("<p>Page 1 of 7</p>"))
    Assert.True(O_Find.IsNoResult("<p>Nothing found for <b>x</b></p>"))
    Assert.False(O_Find.IsNoResult("<p>Page 1 of 7</p>"))

    ' A relative "find?..." link is resolved against the engine's request path and "&amp;" is
    ' decoded; absolute http and https links are kept, and no link gives Nothing.
    Assert.Equal("http://localhost:18931/trouve/find?q=x&page=2", O_Find.GetUrlNext("<a href=""find?q=x&amp;page=2"">Next page</a>"))
    Assert.Equal("http://localhost:18931/seek/fr?q=x&start=10", O_Seek.GetUrlNext("<a class=""next"" href=""/seek/fr?q=x&amp;start=10"">"))
    Assert.Equal("http://other.fr/p?n=2", O_Seek.GetUrlNext("<a class=""next"" href=""http://other.fr/p?n=2"">"))
    Assert.Equal("https://other.fr/p?n=2", O_Seek.GetUrlNext("<a class=""next"" href=""https://other.fr/p?n=2"">"))
    Assert.Null(O_Seek.GetUrlNext("<p>last page</p>"))

    ' The redirect's u parameter is decoded; the direct link is cut at "&amp;".
    Dim s_Page As String = "<h3><a href=""/url?u=http%3A%2F%2Fwww.rankme.fr%2Ftools%2F&amp;sig=1""></a></h3><h3><a href=""http://www.b.fr/page&amp;ref=x""></a></h3>"
    Dim hs_Result As Hashtable = O_Find.GetUrlListByPosition(s_Page)
    Assert.Equal({"http://www.rankme.fr/tools/", "http://www.b.fr/page"}, {hs_Result(1), hs_Result(2)})
    ' The engine keeps counting positions across calls: the second read of the same page gives 3
    ' and 4.
    Assert.Equal({3, 4}, O_Find.GetUrlListByPosition(s_Page).Keys.Cast(Of Integer).OrderBy(Function(i) i))

    ' An engine file with neither TotalPageFlag nor Special block: no page count, no special characters
    Dim s_Plain As String = Text.RegularExpressions.Regex.Replace(OL_Crypt.DecryptData(File.ReadAllText("stub/fr.trouve.fr.dat")), "<TotalPageFlag>.*?</TotalPageFlag>|<Special>.*</Special>", "", Text.RegularExpressions.RegexOptions.Singleline)
    File.WriteAllText("tmp/plain.dat", OL_Crypt.EncryptData(s_Plain))
    Dim O_Plain As LocEngine = LocEngine.EncryptedFile2Engine("tmp/plain.dat")
    Assert.Equal(7, O_Plain.GetTotal("<p>Page 1 of 7</p>"))
    Assert.Equal("http://localhost:18931/trouve/find?q=l%27audit+web%2Dseo&page=1", O_Plain.GetRequest("l'audit web-seo"))
    O_Plain.Log()
  End Sub

  <Fact>
  Public Sub DomainNamesAndAddressesAreNormalised()
    Assert.Equal("rankme.fr", LocHttp.ExtractDomainName("http://www.rankme.fr/tools/"))
    Assert.Equal("rankme.co.uk", LocHttp.ExtractDomainName("www.rankme.co.uk"))
    Assert.Equal("", LocHttp.ExtractDomainName("http://www.rankme.xyz"))
    ' Percent escapes are decoded and the trailing slash is removed.
    Assert.Equal("http://a.fr/x-y?z=1&w", LocHttp.RewriteUrl("http://a.fr/x%2Dy%3Fz%3D1%26w/"))
  End Sub

  <Fact>
  Public Sub FilesAreReadWholeLineByLine()
    ' Commas, quotes and CRLF must come back unchanged.
    File.WriteAllText("tmp/lines.txt", "a, ""b"" c" & vbCrLf & "d")
    Dim s_Content As String = Nothing
    Assert.True(LocString.File2String("tmp/lines.txt", s_Content))
    Assert.Equal("a, ""b"" c" & vbCrLf & "d", s_Content)
  End Sub

  <Fact>
  Public Sub ControlClampsTheMaxPositionAndNamesTheFirstMissingFolder()
    Dim i_Max As Integer = i_MaxMatchPosition
    Try
      ' Control clamps the global max into 10..1000: 5 becomes 10, 5000 becomes 1000.
      i_MaxMatchPosition = 5
      Assert.True([Global].Control())
      Assert.Equal(10, i_MaxMatchPosition)
      i_MaxMatchPosition = 5000
      Assert.True([Global].Control())
      Assert.Equal(1000, i_MaxMatchPosition)
      D_Tmp = "missing_tmp"
      Assert.False([Global].Control())
      Assert.Equal(140430, OL_Error.GetErrorCode())
      ' With both folders missing, the data folder is reported, so it is checked before the
      ' temporary one.
      D_Data = "missing_data"
      Assert.False([Global].Control())
      Assert.Equal(140410, OL_Error.GetErrorCode())
    Finally
      D_Tmp = "tmp"
      D_Data = "data"
      i_MaxMatchPosition = i_Max
    End Try
  End Sub

  <Fact>
  Public Sub EngineListSplitsNamesAndKeepsTheFirstOfAnEngine()
    Dim s_List As String = File.ReadAllText("stub/engine.dat")
    Try
      ' The names lose ".dat", the entry whose prefix is "xx" is not kept, a repeated engine keeps
      ' its first date, and Bomb is read.
      File.WriteAllText("stub/engine.dat", OL_Crypt.EncryptData("<EngineList><CurrentVersion>100</CurrentVersion><Bomb>7</Bomb>" &
        "<Engine><Name>xx.other.xx.dat</Name><Date>2026-11-01</Date></Engine>" &
        "<Engine><Name>uk.new.co.uk.dat</Name><Date>2026-11-02</Date></Engine><Engine><Name>uk.new.co.uk.dat</Name><Date>2026-12-03</Date></Engine>" &
        "<Engine><Name>fr.seek.fr.dat</Name><Date>2026-12-01</Date></Engine></EngineList>"))
      Assert.True(EngineListControl())
      Assert.Equal({"fr.seek.fr", "uk.new.co.uk"}, hs2O_Engine.Keys.Cast(Of String).OrderBy(Function(s) s))
      Assert.Equal("United Kingdom", hs2O_Engine("uk.new.co.uk").GetCountry())
      Assert.Equal(New DateTime(2026, 11, 2), hs2O_Engine("uk.new.co.uk").GetLastUpdate())
      Assert.Equal(7, i_Bomb)
      ' A negative Bomb is stored as 0.
      File.WriteAllText("stub/engine.dat", OL_Crypt.EncryptData("<EngineList><Bomb>-3</Bomb></EngineList>"))
      Assert.True(EngineListControl())
      Assert.Equal(0, i_Bomb)
    Finally
      File.WriteAllText("stub/engine.dat", s_List)
      ' Restores the real list and reloads it for the other tests.
      EngineListControl()
    End Try
  End Sub

  <Fact>
  Public Sub EngineListKeepsTheErrorOfAFailedDownload()
    Dim s_Url As String = s_UrlBase
    Try
      ' Nothing listens on port 1, so the download fails and OL_Error must hold that code with its
      ' looked-up, non-empty message.
      s_UrlBase = "http://localhost:1/"
      Assert.False(EngineListControl())
      Assert.Equal(130600, OL_Error.GetErrorCode())
      Assert.Equal(GetString(OL_None, 130600), OL_Error.GetErrorMessage())
      Assert.NotEmpty(OL_Error.GetErrorMessage())
    Finally
      s_UrlBase = s_Url
    End Try
  End Sub

End Class
