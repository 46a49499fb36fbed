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
    Assert.Equal(New String() {"fr.seek.fr", "fr.trouve.fr", "uk.lookup.uk", "uk.seek.uk"}, hs2DT_Engine.Keys.Cast(Of String).OrderBy(Function(s) s).ToArray())
    Assert.Equal("United Kingdom", hs2DT_Engine("uk.seek.uk").GetCountry())
    For Each s_Button As String In {"Key", "Lang", "Help", "About", "Close"}
      Assert.True(Ctl(O_Main, "OPB_" & s_Button).Enabled, s_Button)
    Next
    For Each s_Button As String In {"Audit", "Start", "Stop"}
      Assert.False(Ctl(O_Main, "OPB_" & s_Button).Enabled, s_Button)
    Next
    Assert.Equal(GetIESubscriptionUrl(), Browser(O_Main).LocationURL)
    O_Main.Dispose()
  End Sub

End Class
