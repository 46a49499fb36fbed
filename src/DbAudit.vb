Imports System.Text.RegularExpressions

Public Class DbAudit

	' Form Constructors
	'------------------	
	Public Sub New()
		MyBase.New()

		' Logging
		OL_Log.Log( "initializing IHM Db audit base ... ")

		' This call is required by the Windows Form Designer.
		InitializeComponent()

		' Set form display
		Me.StartPosition = FormStartPosition.CenterParent
		
		' Add any initialization after the InitializeComponent() call
		' Logging
		OL_Log.Log( " +++ initializing IHM Db audit base done")
	End Sub

    ''' <summary>
    ''' InitializeComponent fills the trees from the OL_Audit held before this constructor replaces
    ''' it. Setting OCB_DefaultUrl.Text below raises its TextChanged handler, so a url found in
    ''' history overwrites the query, OL_Audit and both trees. The max match position set afterwards
    ''' keeps the argument, and a value of 500 or more shows the warning while the dialog is being
    ''' built.
    ''' </summary>
    Public Sub New(ByVal is_Query As String, ByVal is_DefaultUrl As String, ByVal ii_MaxMatchPosition As Integer, ByRef ihs2b_Engine As Hashtable)
        MyBase.New()

        ' Logging
        OL_Log.Log("initializing IHM Db audit ... ")

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Create a new synchro audit
        OL_Audit = New LocAudit(is_Query, is_DefaultUrl, ii_MaxMatchPosition, ihs2b_Engine)

        ' query
        OTb_Query.Text = OL_Audit.GetQuery

        ' default url
        OCB_DefaultUrl.Text = OL_Audit.GetDefaultUrl

        ' max match position
        OCB_MaxMatchPosition.Text = OL_Audit.GetMaxMatchPosition

        ' Set form display
        Me.StartPosition = FormStartPosition.CenterParent

        ' Add any initialization after the InitializeComponent() call
        ' Logging
        OL_Log.Log(" +++ initializing IHM Db audit done")
    End Sub

    Private Sub FillTreeView()
        ' This function shall :
        ' -1- Clean both tree views of possible nodes
        Dim ioqTv As New Queue
        ' Nodes are queued first and removed afterwards, because removing from a collection while
        ' For Each walks it breaks the enumeration.
        Dim iotn As New TreeNode
        For Each iotn In Me.OTV_Src.Nodes
            ioqTv.Enqueue(iotn)
        Next
        Do Until ioqTv.Count <= 0
            Me.OTV_Src.Nodes.Remove(CType(ioqTv.Dequeue, TreeNode))
        Loop

        Dim iotnDst As New TreeNode
        For Each iotnDst In Me.OTV_Dst.Nodes
            ioqTv.Enqueue(iotnDst)
        Next
        Do Until ioqTv.Count <= 0
            Me.OTV_Dst.Nodes.Remove(CType(ioqTv.Dequeue, TreeNode))
        Loop


        ' -2- Initialize a hash table with all scanned engine found in the current audit
        ' key   : Scanned engine internal dot notation (www.google.com, we.the.people.gov.au ...)
        ' value : Scanned engine's country
        Dim iohsScannedEngine As Hashtable
        iohsScannedEngine = New Hashtable
        Dim iodeScannedEngine As New DictionaryEntry
        For Each iodeScannedEngine In hs2O_Engine
            ' The "EngineUpdate" entry never becomes a node.
            If CType(iodeScannedEngine.Key, String) <> "EngineUpdate" Then
                ' Hashtable.Add throws ArgumentException if two engines return the same GetName.
                iohsScannedEngine.Add(hs2O_Engine.Item(iodeScannedEngine.Key).GetName, hs2O_Engine.Item(iodeScannedEngine.Key).GetCountry)
            End If
        Next

        ' -3- Browse all available countries to be displayed in tree view
        Dim iodeCountry As New DictionaryEntry
        For Each iodeCountry In hs2O_Tld

            ' -4- Get the related country image index and ident
            Dim ii_CountryImageIndex As Integer
            ii_CountryImageIndex = hs2O_Tld.Item(iodeCountry.Key).GetImageIndex
            Dim is_CountryIdent As String
            ' Country nodes carry the ident as text. Engines are matched to it through GetCountry,
            ' and OBt_Ok_Click looks it up in hs2s_Country2Tld.
            is_CountryIdent = hs2O_Tld.Item(iodeCountry.Key).GetIdent

            ' -5- initialize a boolean indicating whether a search engine is found for the source / destination tree
            ' for the current country
            Dim ib_SrcHasNode As Boolean
            Dim ib_DstHasNode As Boolean
            ib_SrcHasNode = False
            ib_DstHasNode = False

            ' -6- Initialize the engines list
            ' -- <Available src node>
            ' -- <Available dst node> 
            Dim iotnSrcCountryNode As New TreeNode( _
                is_CountryIdent, _
                ii_CountryImageIndex, _
                ii_CountryImageIndex)

            ' A TreeNode can belong to only one tree, so each side gets its own country node.
            Dim iotnDstCountryNode As New TreeNode( _
                is_CountryIdent, _
                ii_CountryImageIndex, _
                ii_CountryImageIndex)

            ' check
            iotnSrcCountryNode.Checked = True

            ' -7- Search each engine that is found in the current search 
            ' that have the same country as the current country
            Dim iodeMatchingEngine As New DictionaryEntry
            For Each iodeMatchingEngine In iohsScannedEngine

                ' -8- Test if it's the engine we are searching for 
                ' i.e the scanned engine in the current country
                If CStr(iodeMatchingEngine.Value) = is_CountryIdent Then

                    ' create a node with the current search engine
                    Dim iotnEngine As New TreeNode( _
                        CStr(iodeMatchingEngine.Key), _
                        ii_CountryImageIndex, _
                        ii_CountryImageIndex)

                    ' An engine missing from the audit's hash gives Nothing, which converts to
                    ' False, so it goes to the source tree.
                    iotnEngine.Checked = CType(OL_Audit.GetEngineHash().Item(iodeMatchingEngine.Key), Boolean)

                    iotnEngine.Text = Regex.Replace(iotnEngine.Text, "^.+?\.", "")

                    If Not iotnEngine.Checked Then
                        ' Specify that current country has a search engine node to be displayed in source tree
                        ib_SrcHasNode = True

                        ' Uncheck search engine parent in source
                        iotnSrcCountryNode.Checked = False

                        ' Add search engine node to its source country tree node
                        iotnSrcCountryNode.Nodes.Add(iotnEngine)

                    Else
                        ' Specify that current country has a search engine node to be displayed  in destination tree 
                        ib_DstHasNode = True

                        ' Uncheck search engine
                        iotnEngine.Checked = False
                        ' Destination checkboxes start cleared, so nothing moves back until the
                        ' user checks it.
                        iotnDstCountryNode.Checked = False

                        ' Add search engine node to its destination country tree node
                        iotnDstCountryNode.Nodes.Add(iotnEngine)
                    End If
                End If
            Next

            ' A country with no engine on one side is left out of that tree.
            If ib_SrcHasNode Then
                OTV_Src.Nodes.Add(iotnSrcCountryNode)
            End If
            If ib_DstHasNode Then
                iotnDstCountryNode.Expand()

                ' Add the dst country node
                OTV_Dst.Nodes.Add(iotnDstCountryNode)
            End If

        Next

    End Sub

	' Form Ok button event handlers
	'-----------------------------
    Private Sub OBt_Ok_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) _
        Handles OBt_Ok.Click

        OL_Log.Log(" +---------- Db Audit Ok Button Click Beginning ----------+")

        ' Get all targeted engine in an hastable
        Dim iohsEngine As Hashtable = New Hashtable
        Dim iotrvnCountry As TreeNode
        For Each iotrvnCountry In OTV_Dst.Nodes
            Dim iotrvnEngine As TreeNode
            For Each iotrvnEngine In iotrvnCountry.Nodes
                ' Keys are rebuilt from the country and the shown name, so two nodes giving the
                ' same key make Hashtable.Add throw. An empty destination tree gives an empty
                ' hash.
                iohsEngine.Add( _
                    hs2s_Country2Tld(iotrvnEngine.Parent.Text) & "." & iotrvnEngine.Text, _
                    True)
                OL_Log.Log(" ... Engine : " & iotrvnEngine.Text)
            Next
        Next


        ' Set max match position
        If Not Regex.Match(OCB_MaxMatchPosition.Text, "^\d+$").Success Then
            ' Text that is not a plain number falls back to i_MaxMatchPosition before the CInt below.
            OCB_MaxMatchPosition.Text = CStr(i_MaxMatchPosition)
        End If


        ' Set a new audit file
        OL_Audit = New LocAudit(OTb_Query.Text, OCB_DefaultUrl.Text, CInt(OCB_MaxMatchPosition.Text), iohsEngine)

        ' A failed write is reported, but Control and the history update still run.
        If Not OL_Audit.Audit2Xml(GetAuditFile) Then MbError(OL_Audit, "Audit2Xml", GetAuditFile, OL_Error, OL_Log)

        ' Control new added audit
        If Not OL_Audit.Control() Then

            ' History is left untouched here, yet the OK button's DialogResult still closes the
            ' dialog.
            MbError(OL_Audit, "Control", Nothing, OL_Error, OL_Log)

        Else
            ' Replace history entry
            ' if there is already a stored audit for the current url
            If OL_History.GetHistoryHash().ContainsKey(OCB_DefaultUrl.Text) Then
                ' Hashtable.Add throws on an existing key, so the old entry is removed first.
                OL_History.GetHistoryHash.Remove(OCB_DefaultUrl.Text)
            End If

            ' Then, add the new audit to the history table 
            OL_History.GetHistoryHash.Add(OCB_DefaultUrl.Text, OL_Audit)

            ' Update the history file
            OL_History.History2Xml(GetHistoryFile())

            ' Reload history, to update its content
            OL_History = New LocHistory(GetHistoryFile)

        End If

        OL_Log.Log(" +---------- Db Audit Ok Button Click End ----------------+")

    End Sub


    ' Default url changed event handler
    '----------------------------------
    Private Sub OCB_DefaultUrl_TextChanged( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) _
        Handles OCB_DefaultUrl.TextChanged

        OL_Log.Log(" +---------- Db Audit DefaultUrl Combo Text Changed Beginning ----------+")

        ' Browse all history entry
        Dim iodeHistoryEntry As DictionaryEntry
        ' This runs on every keystroke and selection. A url not in history leaves the fields and
        ' trees as they are.
        For Each iodeHistoryEntry In OL_History.GetHistoryHash
            If iodeHistoryEntry.Key = OCB_DefaultUrl.Text Then
                OTb_Query.Text = iodeHistoryEntry.Value.GetQuery
                ' Setting this text raises OCB_MaxMatchPosition_TextChanged, so a stored value of
                ' 500 or more shows the warning.
                OCB_MaxMatchPosition.Text = iodeHistoryEntry.Value.GetMaxMatchPosition
                OL_Audit = DirectCast(iodeHistoryEntry.Value, LocAudit)
                ' FillTreeView does not touch the history hash, so calling it inside this loop
                ' keeps the enumeration intact.
                FillTreeView()
            End If
        Next

        OL_Log.Log(" +---------- Db Audit DefaultUrl Combo Text Changed End ----------------+")

    End Sub


    ' Max match position changed event handler
    '-----------------------------------------
    Private Sub OCB_MaxMatchPosition_TextChanged( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) _
        Handles OCB_MaxMatchPosition.TextChanged

        OL_Log.Log(" +---------- Db Audit MaxMatchPosition Combo Text Changed Beginning ----------+")

        ' Make sure than max match position is safe
        If IsNumeric(OCB_MaxMatchPosition.Text) AndAlso OCB_MaxMatchPosition.Text >= 500 Then
            ' IsNumeric guards the numeric comparison. The preset values 500 and 1000 trigger
            ' this, as do values set in code.
            MessageBox.Show(GetString(Me, "MbWarning.Blacklist.Message"), GetString(Me, "MbWarning.Blacklist.Title"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        OL_Log.Log(" +---------- Db Audit MaxMatchPosition Combo Text Changed End ----------------+")
    End Sub

    
	' Form move buttons event handlers
	'---------------------------------
	Private Sub OBt_Src2Dst_Click( _
		ByVal sender As System.Object, _
		ByVal e As System.EventArgs) _
        Handles OBt_Src2Dst.Click

        BtMove_Click(OTV_Src, OTV_Dst)
    End Sub

	Private Sub OBt_Dst2Src_Click( _
		ByVal sender As System.Object, _
		ByVal e As System.EventArgs) _
        Handles OBt_Dst2Src.Click

        BtMove_Click(OTV_Dst, OTV_Src)
    End Sub

	Private Sub OBt_AllSrc2Dst_Click(	_
		ByVal sender As System.Object, _
        ByVal e As System.EventArgs) _
        Handles OBt_AllSrc2Dst.Click

        ' OTV_Src_AfterCheck is detached while every root is checked, so its ControlTreeView call
        ' does not uncheck the other roots and every country moves.
        Dim iotn As New TreeNode
        RemoveHandler OTV_Src.AfterCheck, AddressOf OTV_Src_AfterCheck
        For Each iotn In OTV_Src.Nodes
            iotn.Checked = True
            CheckAllChildNodes(iotn, iotn.Checked)
        Next
        AddHandler OTV_Src.AfterCheck, AddressOf OTV_Src_AfterCheck
        BtMove_Click(OTV_Src, OTV_Dst)
    End Sub


    Private Sub OBt_AllDst2Src_Click( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs) _
        Handles OBt_AllDst2Src.Click

        ' OTV_Dst has no ControlTreeView, so every root stays checked and moves whole.
        Dim iotn As New TreeNode
        For Each iotn In OTV_Dst.Nodes
            iotn.Checked = True
            CheckAllChildNodes(iotn, iotn.Checked)
        Next
        BtMove_Click(OTV_Dst, OTV_Src)
    End Sub


    ' Sub and function for buttons form move
    '---------------------------------------
    Private Sub BtMove_Click(ByRef iOTV_Src As TreeView, ByRef iOTV_Dst As TreeView)

        ' *** Goal ***
        ' *************
        ' Move each checked node (country node or engine node) from Src to Dst :
        ' - a checked country node is moved as a whole; if Dst already has
        '   a country node with the same name, its children are appended to it
        ' - checked engine nodes of an unchecked country node are moved into the
        '   Dst country node with the same name, or into a clone of their country node
        ' Finally all nodes of both tree views are unchecked

        Dim iohsTn2Remove_Src As New Hashtable
        ' Key: a checked Src root with no Dst root of the same text. Value: the Dst count when it
        ' was found.
        Dim iohsTn2Add_Dst As New Hashtable


        Dim iotnSrc As New TreeNode
        Dim ib_DstHasNode As Boolean


        ' Src roots are only collected here and removed after the loop, because changing a
        ' collection under For Each breaks the enumeration. Inside the loop only child lists and
        ' the Dst roots change.
        For Each iotnSrc In iOTV_Src.Nodes

            ib_DstHasNode = False
            Dim iotnDst As New TreeNode

            ' After Exit For, iotnDst is the first Dst root with the same text. It is used only
            ' when ib_DstHasNode is True.
            For Each iotnDst In iOTV_Dst.Nodes

                If iotnDst.Text = iotnSrc.Text Then

                    ib_DstHasNode = True
                    Exit For

                End If
            Next

            ' Get the node Checked property
            If iotnSrc.Checked Then

                ' *** Add checked node to Dst *** 
                ' ********************************
                ' Keep the node to remove it from Src
                iohsTn2Remove_Src.Add(iotnSrc, True)

                ' Does the Dst tree have an identic node ? 
                If ib_DstHasNode Then

                    ' *** Destination node does exist ***
                    ' ***********************************

                    ' Get all child from iotnSrc and save their references
                    Dim iohsTn2Add_SrcChildChecked As New Hashtable
                    Dim iohsTn2Remove_SrcChildChecked As New Hashtable

                    Dim iotnSrcChildChecked As TreeNode
                    For Each iotnSrcChildChecked In iotnSrc.Nodes
                        iohsTn2Add_SrcChildChecked.Add(iotnSrcChildChecked, True)
                        ' Both tables hold the same children. One drives the removal, the other
                        ' the insertion.
                        iohsTn2Remove_SrcChildChecked.Add(iotnSrcChildChecked, True)
                    Next

                    ' Remove child from src
                    Dim iodeTn2Remove_SrcChildChecked As New DictionaryEntry
                    For Each iodeTn2Remove_SrcChildChecked In iohsTn2Remove_SrcChildChecked
                        ' A node must leave its Src parent before it is inserted elsewhere,
                        ' because inserting a node that is still in a tree throws.
                        iotnSrc.Nodes.Remove(CType(iodeTn2Remove_SrcChildChecked.Key, TreeNode))
                    Next

                    Dim iodeTn2Add_SrcChildChecked As New DictionaryEntry
                    For Each iodeTn2Add_SrcChildChecked In iohsTn2Add_SrcChildChecked

                        ' Add Src child to Dst
                        iotnDst.Nodes.Insert(iotnDst.Nodes.Count, iodeTn2Add_SrcChildChecked.Key)

                        ' Expand destination
                        iodeTn2Add_SrcChildChecked.Key.Parent.Expand()

                    Next

                Else
                    ' *** Destination node does not exist ***
                    ' ****************************************

                    ' Store them to put them to the destination nodes
                    iohsTn2Add_Dst.Add(iotnSrc, iOTV_Dst.Nodes.Count)

                End If


            Else
                ' *** /!\ the src node is not checked
                ' ***

                Dim ib_SrcHasCheckedChildNodes As Boolean
                ib_SrcHasCheckedChildNodes = False

                ' Search if there are some checked child
                Dim iohsSrcChildChecked As New Hashtable
                Dim iohsTn2Remove_DstChildUnChecked As New Hashtable
                Dim iotnSrcChildChecked As TreeNode
                For Each iotnSrcChildChecked In iotnSrc.Nodes
                    If iotnSrcChildChecked.Checked Then
                        ib_SrcHasCheckedChildNodes = True
                        iohsSrcChildChecked.Add(iotnSrcChildChecked, True)
                    End If
                Next

                ' Are there some checked child in src ?
                If ib_SrcHasCheckedChildNodes Then
                    ' Yes, moving is possible for all checked child

                    ' destination container
                    Dim iotnDstRootContainer As TreeNode

                    ' The Dst country already exists, so checked children are detached from Src
                    ' and appended to it.
                    If ib_DstHasNode Then
                        ' yes
                        Dim iohsTn2Remove_SrcChildChecked As New Hashtable
                        Dim iohsTn2Add_SrcChildChecked As New Hashtable

                        iotnDstRootContainer = iotnDst

                        Dim iotnSrcChild As TreeNode
                        For Each iotnSrcChild In iotnSrc.Nodes
                            If iotnSrcChild.Checked Then
                                iohsTn2Remove_SrcChildChecked.Add(iotnSrcChild, True)
                                iohsTn2Add_SrcChildChecked.Add(iotnSrcChild, True)
                            End If
                        Next

                        ' Remove child node
                        Dim iodeTn2Remove_SrcChildChecked As DictionaryEntry
                        Dim iodeTn2Add_SrcChildChecked As DictionaryEntry
                        For Each iodeTn2Remove_SrcChildChecked In iohsTn2Remove_SrcChildChecked
                            iotnSrc.Nodes.Remove(CType(iodeTn2Remove_SrcChildChecked.Key, TreeNode))
                        Next

                        For Each iodeTn2Add_SrcChildChecked In iohsTn2Add_SrcChildChecked

                            ' Insert new node
                            iotnDstRootContainer.Nodes.Insert(iotnDstRootContainer.Nodes.Count, _
                                iodeTn2Add_SrcChildChecked.Key)

                        Next

                    Else
                        ' No, Dst hasn't a Src node

                        ' Clone it
                        iotnDstRootContainer = CType(iotnSrc.Clone(), TreeNode)


                        Dim iotnDstChildUnChecked As TreeNode
                        ' The clone copies all children with their check state. Unchecked copies
                        ' are dropped from the clone and checked originals are removed from Src,
                        ' so each engine ends up on one side only.
                        For Each iotnDstChildUnChecked In iotnDstRootContainer.Nodes
                            If Not iotnDstChildUnChecked.Checked Then
                                iohsTn2Remove_DstChildUnChecked.Add(iotnDstChildUnChecked, True)
                            End If
                        Next

                        Dim iodeSrcChildChecked As DictionaryEntry
                        For Each iodeSrcChildChecked In iohsSrcChildChecked

                            ' Remove child node from the current tree view
                            ' So that user can see it as "already moved" from Src > Dst
                            iotnSrc.Nodes.Remove(CType(iodeSrcChildChecked.Key, TreeNode))
                        Next

                        Dim iodeTn2Remove_DstChildUnChecked As DictionaryEntry
                        For Each iodeTn2Remove_DstChildUnChecked In iohsTn2Remove_DstChildUnChecked

                            ' Do not let Dst cloned src leaf to be freshly copied from Src
                            ' they'll be kept ENTIRELY in source 
                            iotnDstRootContainer.Nodes.Remove(CType(iodeTn2Remove_DstChildUnChecked.Key, TreeNode))

                        Next

                        ' Add clone to Dst container
                        iOTV_Dst.Nodes.Insert(iOTV_Dst.Nodes.Count, iotnDstRootContainer)
                    End If

                    ' Expand destination container
                    iotnDstRootContainer.Expand()

                End If

            End If ' end else

        Next

        ' Remove nodes from source
        Dim iodeTn2Remove_Src As New DictionaryEntry
        ' Checked roots leave Src only now, after their children have been moved or they have been
        ' queued whole for Dst.
        For Each iodeTn2Remove_Src In iohsTn2Remove_Src
            iOTV_Src.Nodes.Remove(CType(iodeTn2Remove_Src.Key, TreeNode))
        Next

        ' Add nodes to destination
        Dim iodeTn2Add_Dst As New DictionaryEntry
        For Each iodeTn2Add_Dst In iohsTn2Add_Dst
            ' Hashtable order is unspecified, so these roots go in no set order. Each stored index
            ' is at most the current Dst count, since Dst only grows after it is recorded, so
            ' Insert always gets an index in range.
            iOTV_Dst.Nodes.Insert(iodeTn2Add_Dst.Value, iodeTn2Add_Dst.Key)
        Next


        ' Uncheck  all node from src
        Dim iotnUnCheck_Src As TreeNode
        ' Only two levels are unchecked, matching the country/engine depth FillTreeView builds.
        ' These changes raise AfterCheck with Action Unknown, so they do not cascade.
        For Each iotnUnCheck_Src In iOTV_Src.Nodes
            Dim iotnUnCheckSubNode_Src As TreeNode
            For Each iotnUnCheckSubNode_Src In iotnUnCheck_Src.Nodes
                iotnUnCheckSubNode_Src.Checked = False
            Next
            iotnUnCheck_Src.Checked = False
        Next
        ' Uncheck  all node from dst
        Dim iotnUnCheck_Dst As TreeNode
        For Each iotnUnCheck_Dst In iOTV_Dst.Nodes
            Dim iotnUnCheckSubNode_Dst As TreeNode
            For Each iotnUnCheckSubNode_Dst In iotnUnCheck_Dst.Nodes
                iotnUnCheckSubNode_Dst.Checked = False
            Next
            iotnUnCheck_Dst.Checked = False
        Next

    End Sub

    ' Form Tree View event handlers
    '------------------------------
    Private Sub OTV_Src_AfterCheck( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.TreeViewEventArgs) _
        Handles OTV_Src.AfterCheck

        ' AfterCheck first spreads a root click to its children, then ControlTreeView limits
        ' checks to one source country.
        AfterCheck(e)
        ControlTreeView(e)

    End Sub

    ''' <summary>
    ''' The destination tree allows checks in several countries at once.
    ''' </summary>
    Private Sub OTV_Dst_AfterCheck( _
        ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.TreeViewEventArgs) _
        Handles OTV_Dst.AfterCheck


        AfterCheck(e)


    End Sub

    ' Control that only one root node of the tree view is checked
    '------------------------------------------------------------
    Private Sub ControlTreeView(ByVal e As System.Windows.Forms.TreeViewEventArgs)

        ' Source tree only. This runs for checks made in code too, since it ignores e.Action.
        ' Roots are told apart by text alone.
        Dim ils_ParentNodeText As String

        If e.Node.Checked Then
            ils_ParentNodeText = e.Node.Text
            ' Get the parent root node
            If Not (e.Node.Parent Is Nothing) Then
                ils_ParentNodeText = e.Node.Parent.Text
            End If


            Dim iot_CheckedRootNode As New TreeNode
            ' Uncheck every other root node 
            For Each iot_CheckedRootNode In OTV_Src.Nodes
                If iot_CheckedRootNode.Text <> ils_ParentNodeText Then

                    iot_CheckedRootNode.Checked = False
                    CheckAllChildNodes(iot_CheckedRootNode, iot_CheckedRootNode.Checked)

                End If
            Next
        End If

    End Sub

    Private Sub AfterCheck(ByVal e As System.Windows.Forms.TreeViewEventArgs)


        ' Checked changes made in code raise AfterCheck with Action Unknown. Skipping them keeps
        ' the cascades below from re-entering.
        If (e.Action <> TreeViewAction.Unknown) Then
            If (e.Node.Parent Is Nothing) Then
                ' If node is a parent node : click in this node, should act like
                ' check/unckeck all his child node
                If (e.Node.Nodes.Count > 0) Then
                    e.Node.Expand()
                    CheckAllChildNodes(e.Node, e.Node.Checked)
                End If
            Else
                ' If node is not a parent node
                If e.Node.Checked Then
                    Dim iotnChildNode As TreeNode
                    For Each iotnChildNode In e.Node.Parent.Nodes
                        If Not iotnChildNode.Checked Then
                            ' The parent is checked only once every sibling is checked.
                            Exit Sub
                        End If
                    Next
                    e.Node.Parent.Checked = True

                Else
                    ' Unchecking one engine unchecks its country, and because that change is made
                    ' in code, the other engines keep their state.
                    e.Node.Parent.Checked = e.Node.Checked
                End If
            End If
        End If

    End Sub


    ' Parent and child node control
    '------------------------------
    Private Sub CheckAllChildNodes(ByVal iO_TNRoot As TreeNode, ByVal ib_Checked As Boolean)
        ' Recursive over any depth. Each assignment raises AfterCheck with Action Unknown, and in
        ' OTV_Src it also runs ControlTreeView.
        Dim iot_TN As TreeNode
        For Each iot_TN In iO_TNRoot.Nodes
            iot_TN.Checked = ib_Checked
            If iot_TN.Nodes.Count > 0 Then
                CheckAllChildNodes(iot_TN, ib_Checked)
            End If
        Next
    End Sub


End Class
