Imports System.IO

Public Class KeyLangTests

  Public Sub New()
    Prepare()
  End Sub

  ' A refused key keeps the same dialog open with what was typed; Cancel then ends the loop. Each
  ' answer is queued by the one before it, so it can only meet the dialog that is open after it.
  <Fact>
  Public Sub KeyIsRefusedByTheKeyServerAndSavedBehindTheCheck()
    Dim O_Main As IhmMain = NewMain()
    Dim s_Again As String = Nothing
    Dim b_ShownAgain As Boolean = False
    OnDialog(Of DbKey)(Sub(O_First)
                         Ctl(O_First, "OTb_Login").Text = "user"
                         Ctl(O_First, "OTb_Password").Text = "secret"
                         Click(O_First, "OBt_Ok")
                         OnDialog(Of DbKey)(Sub(O_Open)
                                              ' "True" at the end shows the refused key reopens
                                              ' the very same dialog instance, not a new one.
                                              s_Again = Ctl(O_Open, "OTb_Login").Text & "/" & Ctl(O_Open, "OTb_Password").Text & "/" & (O_Open Is O_First)
                                              ' Cancel ends the loop, so the third queued answer
                                              ' never runs and b_ShownAgain stays False.
                                              Click(O_Open, "OBt_Cancel")
                                              OnDialog(Of DbKey)(Sub(O_Again)
                                                                   b_ShownAgain = True
                                                                   Click(O_Again, "OBt_Cancel")
                                                                 End Sub)
                                            End Sub)
                       End Sub)
    O_Main.OBt_Key_Over()
    Click(O_Main, "OBt_Key")

    Assert.Equal("user/secret/True", s_Again)
    Assert.False(b_ShownAgain)
    Assert.Equal({"Key error 40150"}, ls_BoxTitle)
    ' A refused key is not saved, and the Audit picture button stays disabled.
    Assert.False(File.Exists(GetAccountFile()))
    Assert.False(Ctl(O_Main, "OPB_Audit").Enabled)

    ' Key2Xml is checked on its own: the login must not appear as plain text, and a "&" in the
    ' password survives the round trip.
    Assert.True(New LocKey("user", "s&cret").Key2Xml(GetAccountFile()))
    Assert.DoesNotContain("user", File.ReadAllText(GetAccountFile()))
    Dim O_Read As New LocKey(GetAccountFile())
    Assert.Equal({"user", "s&cret"}, {O_Read.GetLogin(), O_Read.GetPassword()})
    O_Main.Dispose()
  End Sub

  ''' <summary>
  ''' Queues the choice of is_Lang in the language dialog, then opens that dialog through the Lang
  ''' button.
  ''' </summary>
  Private Sub ChooseLang(ByVal iO_Main As IhmMain, ByVal is_Lang As String)
    OnDialog(Of DbLang)(Sub(O_Dialog)
                          Ctl(O_Dialog, "OCB_Select").Text = is_Lang
                          Click(O_Dialog, "OBt_Ok")
                        End Sub)
    iO_Main.OBt_Lang_Over()
    Click(iO_Main, "OBt_Lang")
  End Sub

  <Fact>
  Public Sub LanguageChangeReloadsTheTextsOrRollsBack()
    ' Builds a French file from the English text with one string changed, encrypted with OL_Crypt,
    ' so the reload shows in the Key tooltip.
    Dim s_English As String = OL_Crypt.DecryptData(File.ReadAllText("lang/English.dat"))
    File.WriteAllText("lang/Francais.dat", OL_Crypt.EncryptData(s_English.Replace(">Enter your account key<", ">Entrez votre clef<")))
    Try
      Dim O_Main As IhmMain = NewMain()
      Dim s_Before As String = Browser(O_Main).LocationURL
      ChooseLang(O_Main, "Francais")
      Assert.Equal("Francais", File.ReadAllText(GetLangFile()))
      Assert.Equal("Entrez votre clef", CType(Ctl(O_Main, "OTT_BubbleInfo"), ToolTip).GetToolTip(Ctl(O_Main, "OPB_Key")))
      ' The browser is sent to the change-lang page with "Fr" and the previous address escaped as
      ' ref.
      Assert.Equal(s_UrlBase & "/browse/tool/change-lang.php?lang=Fr&ref=" & Uri.EscapeDataString(s_Before), Browser(O_Main).LocationURL)

      ' An unknown language gives a language error and keeps both the saved choice and the loaded
      ' texts.
      ChooseLang(O_Main, "Nowhere")
      Assert.Equal({"Language error 140210"}, ls_BoxTitle)
      Assert.Equal("Francais", File.ReadAllText(GetLangFile()))
      Assert.Equal("Entrez votre clef", GetString(O_Main, "BubbleInfo.Key"))
      O_Main.Dispose()
    Finally
      ' Restores English and rebuilds the text table so later tests see English texts.
      File.WriteAllText(GetLangFile(), "English")
      File.Delete("lang/Francais.dat")
      LangHashBuild()
    End Try
  End Sub

End Class
