' Keeps the dockable window's database tree in step with the GeODin database list. A root node
' holds one node per database, keyed by GUID, and project nodes and query subtree nodes are added
' or dropped under it according to each database's state flags. Refresh walks the global database
' list and sends each entry to the update path or the drop path. The update path chooses between
' collapsing, syncing projects and queries, or removing the node, while the drop path clears the
' used flag and also feeds the add-database menu. Clicks come from mouse-down, a timer and flags
' shared with the expand and collapse handlers, which together decide whether a node's click or
' double-click hook runs. The rest renames nodes by label editing, adds databases from dropped
' files, selects items for the explorer interface and drives the root context menu.
Option Compare Text

#Region "Imports"
Imports System.Drawing
Imports System.Windows.Forms

Imports log4net

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Imports Drametix.GeODinXtn
Imports Drametix.GeODinXtn_Utility
Imports ArcMapClassGeODin.TELVIRIX
Imports ArcMapClassGeODin.UI

#End Region

Partial Public Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef
    Implements ESRI.ArcGIS.Framework.IDockableWindowImageDef
    Implements IXtnExplorer

#Region "TVwDatabases"

    ''' <summary>
    ''' Owner-drawn text makes the DrawNode handler run for every node. The root node must be added
    ''' before the refresh, since Refresh indexes TVwDatabases.Nodes(dbsTNodeRoot). Passing 1 also
    ''' runs the pruning and auto-expand pass.
    ''' </summary>
    Private Sub TVwDatabases_Initialize()
        TVwDatabases.DrawMode = TreeViewDrawMode.OwnerDrawText
        TVwDatabases.HideSelection = False
        TVwDatabases.ShowNodeToolTips = True
        TVwDatabases.ImageList = dbsTImgList

        TVwDatabases.Nodes.Clear()
        TVwDatabases.Nodes.Add(GeODinModule.gGeODin.GetNode)
        TVwDatabases_Refresh(1)
        TVwDatabases.Nodes(dbsTNodeRoot).Expand()
    End Sub

    ''' <summary>
    ''' OptAutoOpen is only compared with 1. Any other value, such as the 0 from the drag-and-drop
    ''' path, just syncs each database's node and skips the pruning and auto-expand pass.
    ''' SuspendLayout and ResumeLayout bracket the whole run so the tree is laid out once.
    ''' </summary>
    Public Sub TVwDatabases_Refresh(Optional ByRef OptAutoOpen As Object = 0)
        TVwDatabases.SuspendLayout()

        For Each db As GeODinDatabase In GeODinModule.gGeODin.Databases
            ' Only a database that is used and configured as hidden, or that carries the
            ' used-failure flag, goes through the update path. Every other database is dropped,
            ' which clears its DbsUsed flag, removes its node and passes it to the add-database
            ' menu.
            If ((db.State And GeODinDatabase.EnumState.DbsUsed) <> 0 AndAlso db.ConfigXtnHideDatabase) OrElse
               ((db.State And GeODinDatabase.EnumState.DbsUsedFailure) <> 0) Then
                TVwDatabases_UpdateNode(db)

            Else
                TVwDatabases_DropNode(db)
            End If
        Next

        If OptAutoOpen = 1 Then
            With TVwDatabases.Nodes(dbsTNodeRoot)
                ' Counting down lets Remove take a node out without shifting the indices still to
                ' be visited.
                For iNode As Integer = .Nodes.Count - 1 To 0 Step -1
                    Try
                        With .Nodes.Item(iNode)
                            ' The tag is cast to GeODinDatabase; a tag of another type throws
                            ' here, and the catch leaves that node in place.
                            Dim d As GeODinDatabase = .Tag

                            ' ReferenceEquals compares identity, so a node stays only while its
                            ' very database object is still in the list; an equal but separately
                            ' built object does not count.
                            If GeODinModule.gGeODin.Databases.FindIndex(Function(Database) (ReferenceEquals(d, Database))) = -1 Then .Remove()
                        End With

                    Catch tEx As Exception
                        'do nothing
                    End Try
                Next

                ' The filter takes databases marked AutoOpen = 1 whose state carries DbsOpen. A
                ' database without a node under the root makes the lookup throw, and it is
                ' skipped.
                For Each aDatabase As GeODinDatabase In GeODinModule.gGeODin.Databases.FindAll(Function(db) ((db.AutoOpen = 1) And (db.State And GeODinDatabase.EnumState.DbsOpen)) <> 0)
                    Try
                        .Nodes(aDatabase.GUID).Expand()
                    Catch ex As Exception
                    End Try
                Next
            End With
        End If

        TVwDatabases.ResumeLayout()
    End Sub

    ''' <summary>
    ''' UpdateNode and UpdateNode_01 compare UniqueLocationID with this value. On a match they leave
    ''' the project nodes untouched and go straight to the query subtrees.
    ''' </summary>
    Const PRJNODE_OracleUser As Integer = 1

    ''' <summary>
    ''' Unlike UpdateNode, this variant also sets the database node's icon. The image index is the
    ''' DAC or ADO base plus 2 for a failed database, plus 3 for an open one and plus 0 for a used
    ''' one, so an open DAC database shows GoDBCnnDAC + 3. A database with none of these flags has
    ''' its children cleared and its node removed.
    ''' </summary>
    Friend Sub TVwDatabases_UpdateNode_01(ByVal Database As GeODinDatabase)
        Dim dbRoot As TreeNode
        Dim dbNode As TreeNode

        Dim AryKey() As String

        Dim headerIndex As ImgGeODin_16

        If Database.IsDACCnn Then
            headerIndex = ImgGeODin_16.GoDBCnnDAC
        Else
            headerIndex = ImgGeODin_16.GoDBCnnADO
        End If

        dbRoot = TVwDatabases.Nodes(dbsTNodeRoot)

        ' The lookup below expects the node returned by GetNode to carry the database's GUID as
        ' its key, so this check also prevents a second node for the same database.
        If Not dbRoot.Nodes.ContainsKey(Database.GUID) Then
            dbRoot.Nodes.Add(Database.GetNode)
        End If

        dbNode = dbRoot.Nodes(Database.GUID)

        If (Database.State And GeODinDatabase.EnumState.DbsFailure) <> 0 Then
            dbNode.ImageIndex = headerIndex + 2
            dbNode.SelectedImageIndex = dbNode.ImageIndex

            dbNode.Collapse()
        Else
            If (Database.State And GeODinDatabase.EnumState.DbsOpen) <> 0 Then
                dbNode.ImageIndex = headerIndex + 3
                dbNode.SelectedImageIndex = dbNode.ImageIndex

                'alle einträge der PRJ-Knoten löschen
                AryKey = New String() {}
                If Database.UniqueLocationID <> PRJNODE_OracleUser Then
                    'noch vorhandene aufdatieren oder wegwerfen
                    AryKey = New String() {Database.PrjID & "::" & LTYPE_QUERY,
                                     Database.PrjID & "::" & LTYPE_FEATURECLASS}
                    AryKey = New String() {}

                    'Projekt-Knoten aktualisieren bzw. anlegen
                    For Each prj As GeODinProject In Database.Projects
                        If Not dbNode.Nodes.ContainsKey(prj.ID) Then
                            dbNode.Nodes.Add(prj.GetNode)
                        End If
                    Next

                    'Projekt-Knoten die nicht geöffnet sind wegwerfen
                    Dim aList As New List(Of TreeNode)

                    For Each prjNode As TreeNode In dbNode.Nodes
                        ' Only nodes tagged with a project are checked, so query subtree nodes
                        ' directly under the database stay.
                        If TypeOf (prjNode.Tag) Is GeODinProject AndAlso Database.Projects.FindIndex(Function(Project) (ReferenceEquals(prjNode.Tag, Project))) = -1 Then
                            aList.Add(prjNode)
                        End If
                    Next

                    For Each prjNode As TreeNode In aList
                        dbNode.Nodes.Remove(prjNode)
                    Next
                End If

                TVwDatabases_UpdateQryTree(dbNode)

                'leere Projektknoten löschen
                For Each qryKey As String In AryKey
                    Try
                        If dbNode.Nodes.Item(qryKey).GetNodeCount(False) = 0 Then
                            dbNode.Nodes.Item(qryKey).Remove()
                        End If
                    Catch ex As Exception
                    End Try
                Next

            ElseIf (Database.State And GeODinDatabase.EnumState.DbsUsed) <> 0 Then
                dbNode.ImageIndex = headerIndex
                dbNode.SelectedImageIndex = dbNode.ImageIndex

                dbNode.Collapse()

            Else
                dbNode.Nodes.Clear()
                dbNode.Remove()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Project subtree keys are built as PrjID &amp; "::" &amp; value; for a PrjID of P1 the query
    ''' key is "P1::256" and the feature-class key is "P1::512".
    ''' </summary>
    Private Const LTYPE_QUERY As Integer = 256
    Private Const LTYPE_FEATURECLASS As Integer = 512

    ''' <summary>
    ''' The branches are tested in order. A hidden or failed database is only collapsed, even when
    ''' it is also open, and a disabled used database is collapsed before the open test is reached.
    ''' Only the open branch builds children: project nodes are synced with Database.Projects and
    ''' the query subtrees are refilled.
    ''' </summary>
    Friend Sub TVwDatabases_UpdateNode(ByVal Database As GeODinDatabase)
        Dim dbRoot As TreeNode
        Dim dbNode As TreeNode

        Dim AryKey() As String

        dbRoot = TVwDatabases.Nodes(dbsTNodeRoot)
        If dbRoot.Nodes.ContainsKey(Database.GUID) Then
            ' When the node already exists, GetNode is still called but its return value is not
            ' used; only a missing node is added.
            Database.GetNode()

        Else
            dbRoot.Nodes.Add(Database.GetNode)
        End If

        dbNode = dbRoot.Nodes(Database.GUID)

        If Database.ConfigXtnHideDatabase OrElse (Database.State And GeODinDatabase.EnumState.DbsFailure) <> 0 Then
            dbNode.Collapse()

        ElseIf Not Database.Enable AndAlso (Database.State And GeODinDatabase.EnumState.DbsUsed) = GeODinDatabase.EnumState.DbsUsed Then
            dbNode.Collapse()

        ElseIf (Database.State And GeODinDatabase.EnumState.DbsOpen) <> 0 Then
            'alle einträge der PRJ-Knoten löschen
            AryKey = New String() {}
            If Database.UniqueLocationID <> PRJNODE_OracleUser Then
                'noch vorhandene aufdatieren oder wegwerfen
                AryKey = New String() {Database.PrjID & "::" & LTYPE_QUERY,
                                 Database.PrjID & "::" & LTYPE_FEATURECLASS}
                AryKey = New String() {}

                'Projekt-Knoten aktualisieren bzw. anlegen
                For Each prj As GeODinProject In Database.Projects
                    ' Project nodes are matched by their ID as key, so an existing node is kept,
                    ' children included, rather than rebuilt.
                    If Not dbNode.Nodes.ContainsKey(prj.ID) Then
                        dbNode.Nodes.Add(prj.GetNode)
                    End If
                Next

                'Projekt-Knoten die nicht geöffnet sind wegwerfen
                Dim aList As New List(Of TreeNode)

                ' Stale project nodes are collected first and removed in a second loop, because
                ' removing from dbNode.Nodes inside its own For Each breaks the enumeration.
                For Each prjNode As TreeNode In dbNode.Nodes
                    If TypeOf (prjNode.Tag) Is GeODinProject AndAlso Database.Projects.FindIndex(Function(Project) (ReferenceEquals(prjNode.Tag, Project))) = -1 Then
                        aList.Add(prjNode)
                    End If
                Next

                For Each prjNode As TreeNode In aList
                    dbNode.Nodes.Remove(prjNode)
                Next
            End If

            ' Runs with the default None, so every query subtree type listed by the database
            ' node's tag is cleared and refilled.
            TVwDatabases_UpdateQryTree(dbNode)

            'leere Projektknoten löschen
            For Each qryKey As String In AryKey
                Try
                    If dbNode.Nodes.Item(qryKey).GetNodeCount(False) = 0 Then
                        dbNode.Nodes.Item(qryKey).Remove()
                    End If
                Catch ex As Exception
                End Try
            Next

        ElseIf (Database.State And GeODinDatabase.EnumState.DbsUsed) <> 0 Then
            dbNode.Collapse()

        Else
            ' A database that is neither failed, open nor used loses its node; the node keeps its
            ' class nodes, so that it opens again on expanding when the database is added again.
            dbNode.Remove()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the root has no node keyed by the database's GUID.
    ''' </summary>
    Friend Sub TVwDatabases_RemoveNode(ByVal Database As GeODinDatabase)
        Dim treeNodes As TreeNodeCollection

        treeNodes = TVwDatabases.Nodes(dbsTNodeRoot).Nodes

        If treeNodes.ContainsKey(Database.GUID) Then
            treeNodes.Item(Database.GUID).Remove()
        End If
    End Sub

    Friend Sub TVwDatabases_UpdatePrjNode(Optional ByRef aNode As TreeNode = Nothing)
    End Sub

    ''' <summary>
    ''' The node's tag must implement IGeODinTreeNode and supply QrySubTrees, or nothing happens.
    ''' With aQryDesc None every listed subtree type is refreshed; otherwise only aQryDesc is, and
    ''' only if QrySubTrees contains it.
    ''' </summary>
    Friend Sub TVwDatabases_UpdateQryTree(ByRef aNode As TreeNode, Optional ByVal aQryDesc As GeODinQuery.EnumDesc = GeODinQuery.EnumDesc.None)
        If TypeOf (aNode.Tag) Is IGeODinTreeNode Then
            With DirectCast(aNode.Tag, IGeODinTreeNode)
                If .QrySubTrees IsNot Nothing Then
                    Dim keylist As IList(Of GeODinQuery.EnumDesc)
                    If aQryDesc = GeODinQuery.EnumDesc.None Then
                        keylist = .QrySubTrees

                    Else
                        Dim subTreeType As GeODinQuery.EnumDesc

                        keylist = New List(Of GeODinQuery.EnumDesc)
                        ' FirstOrDefault returns the enum's default value when aQryDesc is not in
                        ' the list, and the check below adds a type only when the result is not
                        ' None.
                        subTreeType = .QrySubTrees.FirstOrDefault(Function(testType) testType = aQryDesc)
                        If Not subTreeType = GeODinQuery.EnumDesc.None Then
                            keylist.Add(subTreeType)
                        End If
                    End If

                    For Each type In keylist
                        ' TreeNodeCollection's string indexer returns Nothing for an absent key,
                        ' so subtree types without a child keyed PrjID::type are skipped instead
                        ' of failing.
                        If Not aNode.Nodes.Item(.PrjID & "::" & type) Is Nothing Then
                            ' Clearing first means repeated calls rebuild the list rather than
                            ' append duplicates.
                            aNode.Nodes.Item(.PrjID & "::" & type).Nodes.Clear()

                            Dim qryList As List(Of GeODinQuery)
                            ' A query lands under the subtree when its QryDesc, masked with
                            ' ClsMask, equals the subtree type and its PrjID equals the node's
                            ' PrjID. For PrjID P1 and type T, such queries go under the child
                            ' keyed "P1::T".
                            qryList = .Database.Queries.FindAll(Function(qry) ((qry.QryDesc And GeODinQuery.EnumDesc.ClsMask) = type AndAlso qry.PrjID = .PrjID))
                            For Each qry As IGeODinTreeNode In qryList
                                aNode.Nodes.Item(.PrjID & "::" & type).Nodes.Add(qry.GetNode)
                            Next
                        End If
                    Next
                End If
            End With
        End If
    End Sub

    Friend Sub TVwDatabases_UpdateQryTree_01(ByRef aNode As TreeNode, Optional ByVal aQryDesc As GeODinQuery.EnumDesc = GeODinQuery.EnumDesc.None)
        Dim dbase As GeODinDatabase
        Dim prjID As String

        Dim aKeyList As New List(Of GeODinQuery.EnumDesc)

        If TypeOf (aNode.Tag) Is GeODinDatabase Then
            'queries mit aQryDesc NONE im database root
            dbase = aNode.Tag
            prjID = dbase.PrjID

        ElseIf TypeOf (aNode.Tag) Is GeODinProject Then
            With DirectCast(aNode.Tag, GeODinProject)
                dbase = .Database
                prjID = .ID
            End With

        Else
            dbase = Nothing
            prjID = ""
        End If
    End Sub

    ''' <summary>
    ''' DbsUsed must be set before UpdateNode runs, because UpdateNode removes the node of a
    ''' database that is neither failed, open nor used. Without the flag, the node just added would
    ''' be removed again. The menu call runs even when a node already existed.
    ''' </summary>
    Private Sub TVwDatabases_AddNode(ByVal Database As GeODinDatabase)
        Dim treeNodes As TreeNodeCollection

        treeNodes = TVwDatabases.Nodes(dbsTNodeRoot).Nodes

        If Not treeNodes.ContainsKey(Database.GUID) Then
            Database.setState(GeODinDatabase.EnumState.DbsUsed)

            treeNodes.Add(Database.GetNode)
            TVwDatabases_UpdateNode(Database)
        End If

        ConMenDatabaseAdd_AddItem(Database, False)
    End Sub

    ''' <summary>
    ''' Reverses AddNode: it clears DbsUsed, passes True instead of False to
    ''' ConMenDatabaseAdd_AddItem, and removes the node if one exists.
    ''' </summary>
    Private Sub TVwDatabases_DropNode(ByVal Database As GeODinDatabase)
        Database.resetState(GeODinDatabase.EnumState.DbsUsed)

        ConMenDatabaseAdd_AddItem(Database, True)

        TVwDatabases_RemoveNode(Database)
    End Sub

#Region "Drag & Drop"
    'add database by drag and drop    
    Private Sub TVwDatabases_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TVwDatabases.DragDrop
        ' Only file drops are handled; the data holds the dropped paths as a string array.
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
            Dim aFileList() As String
            Dim aFileName As String
            Dim aCount As Integer

            aFileList = e.Data.GetData(DataFormats.FileDrop)

            ' Comparing the count before and after shows whether anything was added; when no file
            ' added a database, the tree is left as it is. Refresh runs with 0, so the pruning and
            ' auto-expand pass is skipped.
            aCount = gGeODin.Databases.Count

            For Each aFileName In aFileList
                gGeODin.Databases.AddFromFile(aFileName, GeODinDatabase.EnumState.DbsUsed)
            Next

            If aCount <> gGeODin.Databases.Count Then
                TVwDatabases_Refresh(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Link is the only effect offered, and only for file drops; other data leaves the effect
    ''' unchanged.
    ''' </summary>
    Private Sub TVwDatabases_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles TVwDatabases.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
            e.Effect = DragDropEffects.Link
        End If
    End Sub
#End Region

#Region "TreeView Events"
    ''' <summary>
    ''' The Before handlers clear isClickEvent and the After handlers set it again. If BeforeExpand
    ''' cancels, AfterExpand never runs and the flag stays False. The pending timer tick then runs
    ''' neither OnClick nor OnDoubleClick before resetting it.
    ''' </summary>
    Private Sub TVwDatabases_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TVwDatabases.AfterCollapse
        isClickEvent = True
    End Sub

    Private Sub TVwDatabases_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TVwDatabases.AfterExpand
        isClickEvent = True
    End Sub

    Private Sub TVwDatabases_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) Handles TVwDatabases.AfterLabelEdit
        ' A Nothing label means the edit ended without new text; editing is then cancelled and
        ' switched off.
        If e.Label IsNot Nothing Then
            Try
                ' name starts as a marker. Unless a branch below stores the new name, name stays
                ' unequal to the typed label and the edit is reopened (the exception is a typed
                ' label equal to the marker itself).
                Dim name As String = "¿?"

                If TypeOf e.Node.Tag Is GeODinQuery Then
                    Dim qry As GeODinQuery = e.Node.Tag

                    ' The name is read back after assignment, so a setter that refuses or alters
                    ' the value leads to the edit being reopened.
                    qry.Name = e.Label
                    name = qry.Name

                ElseIf TypeOf e.Node.Tag Is GeODinDatabase Then
                    ' Option Compare Text makes this test case-insensitive, so a label that
                    ' differs from another database's label only in case counts as a duplicate.
                    ' The marker name then reopens the edit.
                    If m_extension.Databases.Exists(Function(db) db.Label = e.Label) Then
                        MsgBox(String.Format(m_extension.GetResTerm("ocxXtnExplorer_e001"), vbNewLine, e.Label), MsgBoxStyle.Exclamation, Caption)

                    Else
                        Dim db As GeODinDatabase = e.Node.Tag

                        db.Name = e.Label
                        name = db.Name
                    End If
                End If

                ' This is also compared without regard to case, so a name stored with different
                ' casing still counts as accepted.
                If name = e.Label Then
                    e.Node.EndEdit(False)
                    ' LabelEdit is switched off after every finished or failed edit, so each
                    ' rename needs it set on again.
                    TVwDatabases.LabelEdit = False

                Else
                    e.CancelEdit = True
                    e.Node.BeginEdit()
                End If

            Catch ex As Exception
                e.CancelEdit = True
                TVwDatabases.LabelEdit = False
            End Try

        Else
            e.CancelEdit = True
            TVwDatabases.LabelEdit = False
        End If
    End Sub

    Private Sub TVwDatabases_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TVwDatabases.AfterSelect
        ' The property form is refreshed for the new selection only while it is visible.
        If frmProperty.IsVisible Then
            ShowFrmProperty()
        End If
    End Sub

    Friend Sub TVwDatabases_DrawNode(ByVal sender As Object, ByVal e As DrawTreeNodeEventArgs) Handles TVwDatabases.DrawNode
        ' DrawDefault lets the TreeView draw the node itself once the handler returns; the handler
        ' only prepares the highlight and the colours.
        e.DrawDefault = True
        ' Mono's TreeView fills no highlight behind an owner-drawn label, yet writes a selected
        ' label in the highlight text colour: the highlight is filled here.
        If (e.State And TreeNodeStates.Selected) <> 0 Then e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Node.Bounds)

        ' A colour is set only when it changes: under Mono every set repaints the node, which
        ' would draw it again without end.
        If e.State = TreeNodeStates.Selected Then
            If e.Node.BackColor <> SystemColors.Highlight Then e.Node.BackColor = SystemColors.Highlight
            If e.Node.ForeColor <> SystemColors.HighlightText Then e.Node.ForeColor = SystemColors.HighlightText

        Else
            If e.Node.BackColor <> CType(sender, TreeView).BackColor Then e.Node.BackColor = CType(sender, TreeView).BackColor
            If e.Node.ForeColor <> CType(sender, TreeView).ForeColor Then e.Node.ForeColor = CType(sender, TreeView).ForeColor
        End If
    End Sub

    Private Sub TVwDatabases_BeforeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TVwDatabases.BeforeCollapse
        isClickEvent = False
    End Sub

    Private Sub TVwDatabases_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TVwDatabases.BeforeExpand
        isClickEvent = False

        Dim gNode = TryCast(e.Node.Tag, IGeODinTreeNode)

        If gNode Is Nothing Then
            Return
        End If

        ' OnBeforeExpand returns a number, and any non-zero value cancels the expansion;
        ' SelectItem relies on the same zero-means-go rule.
        e.Cancel = CBool(gNode.OnBeforeExpand(e.Node))

        If e.Cancel Then
            Return
        End If

        'check if TreeNode Tag Is GeODinDatabase
        If TypeOf gNode Is GeODinDatabase Then
            Dim tNode As TreeNode
            Dim eNode As IGeODinTreeNode

            'when expanding update the labels of all database childs
            For Each tNode In e.Node.Nodes
                eNode = TryCast(tNode.Tag, IGeODinTreeNode)

                If eNode IsNot Nothing Then
                    tNode.Text = eNode.Label
                End If
            Next
        End If
    End Sub
#End Region

#Region "TreeView Internal Events Handlers"
    ''' <summary>
    ''' Only presses on a node count; a press on empty space ends here. Both buttons select the node
    ''' under the pointer, so the context menu acts on that node.
    ''' </summary>
    Private Sub TVwDatabases_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TVwDatabases.MouseDown
        'Check for left click.
        Dim aPoint = New System.Drawing.Point(e.X, e.Y)
        Dim aNode = TVwDatabases.GetNodeAt(aPoint)

        If aNode Is Nothing Then
            Return
        End If

        Select Case e.Button
            Case System.Windows.Forms.MouseButtons.Left

                TVwDatabases.SelectedNode = aNode

                ' The first press starts the timer and records a rectangle of
                ' SystemInformation.DoubleClickSize centred on the pointer; a 4×4 size and a press
                ' at (100, 50) give Rectangle(98, 48, 4, 4). A second press inside it, before
                ' milliseconds reaches DoubleClickTime, marks a double click for the tick handler
                ' to act on.
                If isFirstClick Then
                    isFirstClick = False
                    doubleClickRectangle = New Rectangle(CInt(e.X - (SystemInformation.DoubleClickSize.Width / 2)), CInt(e.Y - (SystemInformation.DoubleClickSize.Height / 2)),
                                                         SystemInformation.DoubleClickSize.Width, SystemInformation.DoubleClickSize.Height)
                    Invalidate()
                    doubleClickTimer.Start()

                Else
                    If doubleClickRectangle.Contains(e.Location) And milliseconds < SystemInformation.DoubleClickTime Then
                        isDoubleClick = True
                    End If
                End If

                ' Check for right click.
            Case System.Windows.Forms.MouseButtons.Right
                TVwDatabases.SelectedNode = aNode
        End Select
    End Sub

    ''' <summary>
    ''' Each tick adds 100 to milliseconds, whatever the timer's Interval. Once the sum reaches
    ''' DoubleClickTime (the fifth tick for 500), the gesture is judged. A double click calls
    ''' OnDoubleClick and anything else calls OnClick, but only while isClickEvent is still True and
    ''' the selected node's tag implements IGeODinTreeNode.
    ''' </summary>
    Public Sub doubleClickTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles doubleClickTimer.Tick
        milliseconds += 100

        If milliseconds >= SystemInformation.DoubleClickTime Then
            doubleClickTimer.Stop()

            Dim gNode = TryCast(TVwDatabases.SelectedNode.Tag, IGeODinTreeNode)

            If isClickEvent And isDoubleClick And gNode IsNot Nothing Then
                telvirixCommon.SetMouseCursor(Nothing)
                gNode.OnDoubleClick(TVwDatabases.SelectedNode)

            ElseIf isClickEvent And gNode IsNot Nothing Then
                gNode.OnClick(TVwDatabases.SelectedNode)
            End If

            ' Resetting all four fields lets the next press start a fresh gesture.
            isFirstClick = True
            isClickEvent = True
            isDoubleClick = False
            milliseconds = 0
        End If
    End Sub
#End Region

#Region "SelectItem"
    ''' <summary>
    ''' Item is either a TreeNode or a key. The key form searches the whole tree and takes the first
    ''' match; with no match the selection is cleared.
    ''' </summary>
    Private Sub TVwDatabases_SelectNode(ByVal Item As Object)
        Dim TmpNode As TreeNode

        If TypeOf Item Is TreeNode Then
            TmpNode = CType(Item, TreeNode)
        Else
            Dim treeNodes() As TreeNode

            ' Str writes a positive number with a leading space, so an Item of 5 is looked up as
            ' the key " 5".
            treeNodes = TVwDatabases.Nodes.Find(Str(Item), True)

            If treeNodes.Count = 0 Then
                TmpNode = Nothing
            Else
                TmpNode = treeNodes(0)
            End If
        End If

        TVwDatabases.Focus()
        TVwDatabases.Select()

        TVwDatabases.SelectedNode = TmpNode

        If TmpNode IsNot Nothing Then
            TVwDatabases.SelectedNode.Parent.Expand()
        End If
    End Sub

    ''' <summary>
    ''' The item's own node is selected only if the database node's OnBeforeExpand returns 0, and
    ''' also the project node's, when the item belongs to a project other than the database's own
    ''' PrjID. Otherwise the node that refused is selected instead. A project node that Find does
    ''' not locate among the database node's direct children leaves the database result in force.
    ''' </summary>
    Public Sub SelectItem(ByVal Item As Object) Implements IXtnExplorer.SelectItem
        If TypeOf Item Is IGeODinTreeNode Then
            Dim gNode = CType(Item, IGeODinTreeNode)
            Dim tNode As TreeNode
            Dim treeNodes() As TreeNode
            Dim aReault As Integer

            'check database
            tNode = gNode.Database.GetNode
            aReault = DirectCast(tNode.Tag, IGeODinTreeNode).OnBeforeExpand(tNode)
            If aReault = 0 AndAlso CStr(gNode.PrjID) <> gNode.Database.PrjID Then
                'check project
                treeNodes = tNode.Nodes.Find(gNode.PrjID, False)
                If treeNodes.Count > 0 Then
                    tNode = treeNodes(0)
                    aReault = DirectCast(tNode.Tag, IGeODinTreeNode).OnBeforeExpand(tNode)
                End If
            End If

            If aReault = 0 Then
                tNode = gNode.GetNode
            End If

            TVwDatabases_SelectNode(tNode)
        End If
    End Sub
#End Region

#Region "IXtnExplorer"
    ''' <summary>
    ''' Returns True and the query when the selected node's tag is a GeODinQuery. In every other
    ''' case, including no selection, Query is set to Nothing and False is returned.
    ''' </summary>
    Public Function TrySelectedQuery(ByRef Query As GeODinQuery) As Boolean Implements IXtnExplorer.TrySelectedQuery
        Dim tNode = TVwDatabases.SelectedNode

        If tNode IsNot Nothing AndAlso TypeOf tNode.Tag Is GeODinQuery Then
            Query = CType(tNode.Tag, GeODinQuery)
        Else
            Query = Nothing
        End If

        TrySelectedQuery = (Not Query Is Nothing)
    End Function

    Public Sub XtnShow(ByVal Show As Boolean) Implements IXtnExplorer.Show
        CType(Me, ESRI.ArcGIS.Framework.IDockableWindow).Show(Show)
    End Sub
#End Region

#End Region

#Region "Database Context Menu"
    ''' <summary>
    ''' The menu shares the tree's image list, so ImgGeODin_16 values index the same images in both.
    ''' </summary>
    Private Sub ConMenDatabaseRoot_Initialize()
        ConMenDatabaseRoot.ImageList = dbsTImgList

        ConMenDatabaseRoot.Items.Item("TSItemDatabaseRootLyrUpdate").ImageIndex = ImgGeODin_16.QueryLyrUpdate

        ConMenDatabaseRoot.Items.Item("TSItemDatabaseRootRmAll").ImageIndex = ImgGeODin_16.CommonRemove

        ConMenDatabaseRoot.Items.Item("TSItemDatabaseRootAppSelLoc").ImageIndex = ImgGeODin_16.GeODin

        TSItemDatabaseRootExtentUpdate.ImageIndex = ImgGeODin_16.QueryExtentCurrent
    End Sub

    ''' <summary>
    ''' LyrUpdate's Enabled is set first because the extent item reads it: the extent update is
    ''' offered only when layer update is, a query extent map exists, and some query uses the
    ''' current extent. Remove-all needs at least one database with DbsUsed set.
    ''' </summary>
    Private Sub ConMenDatabaseRoot_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ConMenDatabaseRoot.Opening
        Dim tsItem As ToolStripItem

        TSItemDatabaseRootLyrUpdate.Enabled = (GeODinModule.gGeODin.Databases.CountFClasses > 0)
        TSItemDatabaseRootExtentUpdate.Enabled = (TSItemDatabaseRootLyrUpdate.Enabled AndAlso (m_extension.GetQueryExtentMap(False) IsNot Nothing) AndAlso GeODinModule.gGeODin.Databases.ExistsQryWihtCurrentExtent)

        tsItem = ConMenDatabaseRoot.Items("TSItemDatabaseRootRmAll")
        tsItem.Enabled = (GeODinModule.gGeODin.Databases.FindAll(Function(Database) (Database.State And GeODinDatabase.EnumState.DbsUsed) <> 0).Count > 0)
    End Sub
#End Region

    ''' <summary>
    ''' obj holds the window to bring back to the front, and it stays IntPtr.Zero unless the dialog
    ''' returns OK. On OK the current foreground window is stored before GeODin is raised. Abort
    ''' leaves the Try without refreshing, though Finally still runs; other results refresh without
    ''' switching windows.
    ''' </summary>
    Private Sub TSItemDatabaseRootLyrUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSItemDatabaseRootLyrUpdate.Click
        Dim obj As IntPtr
        Dim msgEx As GoQueryUpdateException = Nothing

        Try
            Dim db As GeODinDatabase

            db = GeODinModule.gGeODin.Databases.Find_WithComQryWithFClass()
            obj = IntPtr.Zero

            Select Case UI.Common.IsComQueryUpdatable(db, GeODinModule.gGeODin.getResCaption(sender))
                Case System.Windows.Forms.DialogResult.OK
                    obj = Drametix.GeODinXtn.GeODinClass.GetForegroundWindow()
                    Drametix.GeODinXtn.GeODinClass.GeODinToTop()

                Case System.Windows.Forms.DialogResult.Abort
                    Exit Try
            End Select

            TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)
            GeODinModule.gGeODin.Databases.RefreschFClasses()

        Catch ex As GoQueryUpdateException
            msgEx = ex

        Finally
            Drametix.GeODinXtn.GeODinClass.SetForegroundWindow(obj)
            MxRefresh()
        End Try

        If msgEx IsNot Nothing Then
            UI.Common.showExceptionMsgBox(msgEx.Message, GeODinModule.gGeODin.getResCaption(sender))
        End If
    End Sub
End Class
