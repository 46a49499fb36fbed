Imports System.IO

Public Class AuditTests

  Public Sub New()
    Prepare()
  End Sub

  ''' <summary>
  ''' Finds a top-level node (a country) of the named tree by exact text; it returns Nothing if the
  ''' country is absent.
  ''' </summary>
  Private Function Node(ByVal iO_Dialog As DbAudit, ByVal is_Tree As String, ByVal is_Country As String) As TreeNode
    Return CType(Ctl(iO_Dialog, is_Tree), TreeView).Nodes.Cast(Of TreeNode).FirstOrDefault(Function(O_Node) O_Node.Text = is_Country)
  End Function

  ' Behind the key check: the Audit button on, as an accepted key leaves it. A refused audit
  ' brings the dialog back with what was entered; an accepted one is saved and started.
  <Fact>
  Public Sub AuditDialogSavesTheAuditAndComesBackWhenRefused()
    Dim O_Main As IhmMain = NewMain()
    ' The key is set directly, so the accepted audit goes on to the key check, which the test
    ' expects to fail with a key error.
    OL_Key = New LocKey("user", "secret")
    O_Main.OBt_Audit_Enable()
    Dim s_Second As String = Nothing
    ' Two answers are queued: the first fills the dialog with no query, the second meets the
    ' dialog shown again after the refusal.
    OnDialog(Of DbAudit)(
      Sub(O_Dialog)
        Ctl(O_Dialog, "OCB_DefaultUrl").Text = "www.rankme.fr"
        Ctl(O_Dialog, "OCB_MaxMatchPosition").Text = "100"
        Node(O_Dialog, "OTV_Src", "France").Checked = True
        Click(O_Dialog, "OBt_Src2Dst")
        Click(O_Dialog, "OBt_Ok")
      End Sub)
    OnDialog(Of DbAudit)(
      Sub(O_Dialog)
        ' Records the reopened dialog's state: the query, the normalised address, the max position
        ' and how many France engines sit in the destination tree.
        s_Second = Ctl(O_Dialog, "OTb_Query").Text & "|" & Ctl(O_Dialog, "OCB_DefaultUrl").Text & "|" & Ctl(O_Dialog, "OCB_MaxMatchPosition").Text & "|" & Node(O_Dialog, "OTV_Dst", "France").Nodes.Count
        Ctl(O_Dialog, "OTb_Query").Text = "seo tools"
        Click(O_Dialog, "OBt_Ok")
      End Sub)
    O_Main.OBt_Audit_Over()
    Click(O_Main, "OBt_Audit")

    ' The leading empty field is the query left blank; 2 means both France engines were moved.
    Assert.Equal("|http://www.rankme.fr|100|2", s_Second)
    ' Boxes in order: the audit refused for its blank query, then the key refused after the second
    ' OK.
    Assert.Equal({"Audit error 40100", "Key error 40150"}, ls_BoxTitle)
    Dim O_Saved As New LocAudit(GetAuditFile())
    ' The saved file holds the second, accepted entry, with the address normalised and the engine
    ' TLD "fr".
    Assert.Equal({"seo tools", "http://www.rankme.fr", "100", "fr"}, {O_Saved.GetQuery(), O_Saved.GetDefaultUrl(), CStr(O_Saved.GetMaxMatchPosition()), O_Saved.GetEngineTld()})
    Assert.Equal({"fr.seek.fr", "fr.trouve.fr"}, O_Saved.GetEngineHash().Keys.Cast(Of String).OrderBy(Function(s) s))
    Assert.Contains("<Url>http://www.rankme.fr</Url>", File.ReadAllText(GetHistoryFile()))
    O_Main.Dispose()
  End Sub

  <Fact>
  Public Sub ChoosingAnAddressFillsTheDialogFromHistory()
    NewMain()
    ' The history key is the normalised address, while the stored audit was given it without a
    ' scheme.
    OL_History.GetHistoryHash().Add("http://www.rankme.fr", New LocAudit("seo tools", "www.rankme.fr", 200, New Hashtable From {{"uk.seek.uk", True}}))
    Dim O_Dialog As New DbAudit("", "", 50, New Hashtable)
    Dim O_Url As ComboBox = Ctl(O_Dialog, "OCB_DefaultUrl")
    ' Setting SelectedIndex raises the selection change that fills the dialog from the history
    ' entry.
    O_Url.SelectedIndex = O_Url.Items.IndexOf("http://www.rankme.fr")

    Assert.Equal({"seo tools", "200"}, {Ctl(O_Dialog, "OTb_Query").Text, Ctl(O_Dialog, "OCB_MaxMatchPosition").Text})
    Assert.Equal("seek.uk", Node(O_Dialog, "OTV_Dst", "United Kingdom").Nodes.Cast(Of TreeNode).Single().Text)
    ' One of the two United Kingdom engines went to the destination tree, so one stays in the
    ' source.
    Assert.Equal(1, Node(O_Dialog, "OTV_Src", "United Kingdom").Nodes.Count)
    O_Dialog.Dispose()
  End Sub

  <Fact>
  Public Sub ArrowsMoveCountriesAndEngines()
    NewMain()
    Dim O_Dialog As New DbAudit("seo tools", "www.rankme.fr", 50, New Hashtable)
    O_Dialog.Show()
    ' Both "all" buttons must be direct children of the dialog for the clicks below to reach them.
    Assert.True(O_Dialog.Controls.Contains(Ctl(O_Dialog, "OBt_AllSrc2Dst")) And O_Dialog.Controls.Contains(Ctl(O_Dialog, "OBt_AllDst2Src")))

    ' ">>" moves every source country, "<<" moves them all back
    Click(O_Dialog, "OBt_AllSrc2Dst")
    ' Each country has two engines, and moving everything leaves the source tree with no country
    ' node.
    Assert.Equal({2, 2}, {Node(O_Dialog, "OTV_Dst", "France").Nodes.Count, Node(O_Dialog, "OTV_Dst", "United Kingdom").Nodes.Count})
    Assert.Equal(0, CType(Ctl(O_Dialog, "OTV_Src"), TreeView).Nodes.Count)
    Click(O_Dialog, "OBt_AllDst2Src")
    Assert.Equal(0, CType(Ctl(O_Dialog, "OTV_Dst"), TreeView).Nodes.Count)

    ' a whole country, then one engine into a clone of its country, then one into that country
    Node(O_Dialog, "OTV_Src", "United Kingdom").Checked = True
    Click(O_Dialog, "OBt_Src2Dst")
    Assert.Equal(2, Node(O_Dialog, "OTV_Dst", "United Kingdom").Nodes.Count)
    ' Checking one engine moves only that engine, into a new France node in the destination tree.
    Node(O_Dialog, "OTV_Src", "France").Nodes(0).Checked = True
    Click(O_Dialog, "OBt_Src2Dst")
    Assert.Equal(1, Node(O_Dialog, "OTV_Dst", "France").Nodes.Count)
    Assert.Equal(1, Node(O_Dialog, "OTV_Src", "France").Nodes.Count)
    Node(O_Dialog, "OTV_Src", "France").Nodes(0).Checked = True
    ' The second engine joins the existing France node, and the source France node is kept with no
    ' engines.
    Click(O_Dialog, "OBt_Src2Dst")
    Assert.Equal({"seek.fr", "trouve.fr"}, Node(O_Dialog, "OTV_Dst", "France").Nodes.Cast(Of TreeNode).Select(Function(O_Node) O_Node.Text).OrderBy(Function(s) s))
    Assert.Equal(0, Node(O_Dialog, "OTV_Src", "France").Nodes.Count)

    ' OK with a max position that is not a plain number takes the default one
    Ctl(O_Dialog, "OCB_MaxMatchPosition").Text = "100x"
    Click(O_Dialog, "OBt_Ok")
    Assert.Equal(i_MaxMatchPosition, OL_Audit.GetMaxMatchPosition())
    O_Dialog.Dispose()
  End Sub

End Class
