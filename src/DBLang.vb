Imports System.IO

Partial Public Class DbLang

  Public Sub New()
    MyBase.New()

    ' This call is required by the Windows Form Designer.
    OL_Log.Log("building Ihm Db Lang ... ")
    InitializeComponent()
    OL_Log.Log(" +++ building Ihm Db Lang done")
  End Sub

  Private Sub OBt_Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Cancel.Click
    OL_Log.Log(" +---------- Db Lang Cancel Button Click Beginning ----------+")
    Close()
    OL_Log.Log(" +---------- Db Lang Cancel Button Click End ----------------+")
  End Sub

  Private Sub OBt_Ok_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OBt_Ok.Click
    Dim Ls_CurrentLanguage As String
    Dim Ls_CurrentBrowserUrl As String
    Dim Ls_RefreshBrowserUrl As String

    OL_Log.Log(" +---------- Db Lang Ok Button Click Beginning ----------+")

    ' memorize old language
    Ls_CurrentLanguage = "English"
    ' Read the saved language so it can be written back if the new one fails to load.
    LocString.File2String(GetLangFile(), Ls_CurrentLanguage)

    ' set language file to new language
    If Not LocString.String2File(OCB_Select.Text, GetLangFile()) Then
      ' If the new choice cannot be saved, the texts stay unchanged and the dialog closes.
      GoTo L_Close
    End If
    OL_Log.Log(" ... new language : " + OCB_Select.Text)

    ' build the new language hash
    If Not LangHashBuild() Then

      ' set language file to previous language
      If Not LocString.String2File(Ls_CurrentLanguage, GetLangFile()) Then
        OCB_Select.Text = Ls_CurrentLanguage
        GoTo L_Close
      End If

      ' Reload the restored language; if this also fails, close without refreshing anything.
      If Not LangHashBuild() Then
        GoTo L_Close
      End If
      ' The page is refreshed in the restored language.
      OCB_Select.Text = Ls_CurrentLanguage
    End If

    ' refresh text
    OL_IhmMain.SoftLangInit()

    ' reload the new message translated web page
    Ls_CurrentBrowserUrl = OL_IhmMain.O_IEWebBrowser.LocationURL
    OL_Log.Log(" ... current browser url : " + Ls_CurrentBrowserUrl)
    ' The lang code is the first two characters of the name, so English gives En; shorter names
    ' throw here.
    Ls_RefreshBrowserUrl = s_UrlBase + "/browse/tool/change-lang.php?lang=" + OCB_Select.Text.Substring(0, 2) + "&ref=" + Uri.EscapeDataString(Ls_CurrentBrowserUrl)
    If Not OL_IhmMain.IeNavigate(Ls_RefreshBrowserUrl) Then
      OL_Log.Log(" ... unable to refresh current browser url " + Ls_RefreshBrowserUrl)
    End If

L_Close:
    Close()
    OL_Log.Log(" +---------- Db Lang Ok Button Click End ----------------+")
  End Sub
End Class
