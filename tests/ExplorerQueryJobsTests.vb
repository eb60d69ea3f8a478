Imports System.ComponentModel
Imports System.Windows.Forms
Imports ArcMapClassGeODin
Imports Xunit

''' <summary>
''' The user queries of the GeODin Explorer: the query menu ConMenQuery on a class node
''' ("Extension Queries", "Locations") and on a query node, its items New, Copy, Edit SQL (the SQL
''' query editor), Rename, Remove, Remove All, Update All, Reload and Reload All, run as a user
''' does: the node selected, the menu's Opening handler run, the item clicked, dialogs answered.
''' </summary>
<Collection("Host")>
Public Class ExplorerQueryJobsTests

    ''' <summary>
    ''' The fixture comes from the "Host" xUnit collection, so every test class in that collection
    ''' shares one instance. Open databases, tree nodes and settings left by one test are seen by
    ''' the next, which is why each test ends by calling CloseDemo in Finally.
    ''' </summary>
    Private ReadOnly Host As HostFixture
    Public Sub New(Host As HostFixture)
        Me.Host = Host
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Read from the extension on every use, so it always returns whichever dockable window the
    ''' extension holds at that moment.
    ''' </summary>
    Private ReadOnly Property DW As GeODinDockableWindow
        Get
            Return Host.Extension.DockWin
        End Get
    End Property

    ''' <summary>
    ''' Found by the database name the installation declares. List.Find returns Nothing when no
    ''' entry matches, and every caller dereferences the result at once. The lookup is repeated
    ''' instead of cached so each call sees the current list entry.
    ''' </summary>
    Private Function Demo() As GeODinDatabase
        Return Host.Extension.Databases.Find(Function(Db) Db.Name = GeODin.GeODinInstall.DatabaseName)
    End Function

    ''' <summary>
    ''' As a user: the GeODin folder set, the Explorer shown, "Demo" clicked in the add-database
    ''' menu, project PRJ001 expanded; returns the project node.
    ''' </summary>
    Private Function OpenDemoProject() As TreeNode
        ' The root folder is applied before the command runs, so the extension reads its database
        ' list from the folder the fixture prepared.
        Dim Settings As New GeODinExtension.Settings(Host.Extension)
        Settings.MxdFullAF = Host.GeODinRoot
        Settings.Apply()
        Host.App.Document.CommandBars.Find("ArcMapClassGeODin.GeODinCommand").Execute()
        ' The add-database menu is filled by its Opening handler, so that handler must run before
        ' an item can be looked up by its text. First throws if no item carries the demo
        ' database's name.
        Opening("ConMenDatabaseAdd")
        DW.ConMenDatabaseAdd.Items.Cast(Of ToolStripItem).First(Function(I) I.Text = GeODin.GeODinInstall.DatabaseName).PerformClick()
        ' A database closed by an earlier test keeps its node: it is opened again, as "Open" does.
        If (Demo().State And GeODinDatabase.EnumState.DbsOpen) = 0 Then Demo().setState(GeODinDatabase.EnumState.DbsOpen)
        ' Nodes("PRJ001") looks a child up by key, not by text. It returns Nothing when the
        ' project has no node with that key, and the Expand call that follows would then throw.
        Dim Project = Demo().GetNode().Nodes("PRJ001")
        Project.Expand()
        Return Project
    End Function

    ''' <summary>Takes the queries this test made out again and closes the database.</summary>
    Private Sub CloseDemo()
        Dim Db = Demo()
        ' Removes every extension query of the database, not only the ones this test made, so the
        ' next test starts with no extension queries at all.
        Db.Queries.RemoveAll(Function(Q) Q.QryDesc = GeODinQuery.EnumDesc.XtnQuery)
        ' Drops the open flag that OpenDemoProject may have set, leaving only DbsUsed.
        Db.resetState(GeODinDatabase.EnumState.DbsUsed)
        ' The database's node is taken out of the Explorer tree after its state is reset.
        Host.Extension.DockWin.TVwDatabases_RemoveNode(Db)
    End Sub

    ''' <summary>Right-click on a node: it is selected and the query menu opens.</summary>
    Private Sub QueryMenuOn(Node As TreeNode)
        ' The node is selected first so that the Opening handler sees the node being
        ' right-clicked, as it would when the tree opens the menu.
        DW.TVwDatabases.SelectedNode = Node
        Opening("ConMenQuery")
    End Sub

    ''' <summary>
    ''' Relies on the New item selecting the node it creates. SelectedNode.Tag is then the new
    ''' query, and CType throws if the tag holds another type.
    ''' </summary>
    Private Function NewQueryIn(ExtensionQueries As TreeNode) As GeODinQuery
        QueryMenuOn(ExtensionQueries)
        DW.TSItemQueryNew.PerformClick()
        Return CType(DW.TVwDatabases.SelectedNode.Tag, GeODinQuery)
    End Function

    ''' <summary>
    ''' Accepted edit used by several tests. It selects PRJ001 locations whose SHORTNAME is "B" plus
    ''' exactly one character, because LIKE's underscore matches a single character. "B1" matches,
    ''' while "BK1" (three characters) does not. The row count of 3 checked later rests on this
    ''' pattern.
    ''' </summary>
    Private Const BoreholesSql As String = "SELECT GEODIN_LOC_LOCREG.INVID, GEODIN_LOC_LOCREG.LONGNAME, GEODIN_LOC_LOCREG.XCOORD AS SQL_X1, GEODIN_LOC_LOCREG.YCOORD AS SQL_Y1, GEODIN_LOC_LOCREG.ZCOORDB AS SQL_Z1, (GEODIN_LOC_LOCREG.ZCOORDB - GEODIN_LOC_LOCREG.ZCOORDE) AS SQL_Z2, GEODIN_LOC_LOCREG.SHORTNAME, GEODIN_LOC_LOCREG.ZCOORDB, GEODIN_LOC_LOCREG.ZCOORDE, GEODIN_LOC_LOCREG.PRJ_ID, GEODIN_LOC_LOCREG.LOCID, GEODIN_LOC_LOCREG.LOCTYPE FROM GEODIN_LOC_LOCREG WHERE (GEODIN_LOC_LOCREG.PRJ_ID = 'PRJ001') AND (GEODIN_LOC_LOCREG.SHORTNAME LIKE 'B_')"

#End Region

    ''' <summary>
    ''' Adapts a handler typed for the query editor to the Action(Of Form) that AnswerInTurn takes.
    ''' The cast throws InvalidCastException if the form handed over is not a GeODinSqlQueryBuilder.
    ''' </summary>
    Private Function Editor(Action As Action(Of GeODinSqlQueryBuilder)) As Action(Of Form)
        Return Sub(F) Action(CType(F, GeODinSqlQueryBuilder))
    End Function

    ''' <summary>The label edit the Rename item begins, typed and committed with Enter.</summary>
    Private Sub TypeLabel(Node As TreeNode, Text As String)
        ' The label editor is found by its type name. Single throws when no label edit is in
        ' progress, so this may only follow a click on Rename.
        Dim Box = DW.TVwDatabases.Controls.Cast(Of Control).Single(Function(C) C.GetType().Name = "LabelEditTextBox")
        Box.Text = Text
        ' EndEdit(False) means "not cancelled": it commits the text typed into the box, just as
        ' Enter does.
        Node.EndEdit(False)
    End Sub

    <Fact>
    Public Sub NewQueryUnderExtensionQueries()
        Dim Project = OpenDemoProject()
        Try
            ' PRJ001::1024 is the node the helpers call ExtensionQueries. Queries made under it
            ' carry EnumDesc.XtnQuery.
            QueryMenuOn(Project.Nodes("PRJ001::1024"))
            ' Both flags are checked because a menu item can be enabled yet hidden.
            Assert.True(DW.TSItemQueryNew.Available AndAlso DW.TSItemQueryNew.Enabled)
            DW.TSItemQueryNew.PerformClick()
            Dim Query = CType(DW.TVwDatabases.SelectedNode.Tag, GeODinQuery)
            Assert.Same(Project.Nodes("PRJ001::1024"), DW.TVwDatabases.SelectedNode.Parent)
            Assert.Equal({"XtnQuery", "PRJ001"}, {Query.QryDesc.ToString(), Query.PrjID})
            ' The default label is the resource term, a space, then the query's ID. For ID 7 it
            ' reads "<term> 7".
            Assert.Equal(Host.Extension.GetResTerm("qryPropertyDefaultName") & " " & Query.ID, DW.TVwDatabases.SelectedNode.Text)
            ' The new query's SQL is already restricted to the project under which it was created.
            Assert.Contains("WHERE (GEODIN_LOC_LOCREG.PRJ_ID = 'PRJ001')", Query.SQL)
            Assert.Contains(Query, Demo().Queries)
        Finally
            CloseDemo()
        End Try
    End Sub

    <Fact>
    Public Sub CopyOfALocationTypeBecomesAnExtensionQuery()
        Dim Project = OpenDemoProject()
        Try
            ' Single throws if the Locations node has no child labelled "Borehole", or several.
            Dim Borehole = Project.Nodes("PRJ001::256").Nodes.Cast(Of TreeNode).Single(Function(N) N.Text = "Borehole")
            QueryMenuOn(Borehole)
            Assert.True(DW.TSItemQueryCopy.Enabled)
            DW.TSItemQueryCopy.PerformClick()
            Dim Copy = CType(DW.TVwDatabases.SelectedNode.Tag, GeODinQuery)
            ' The copy is placed under the extension queries node, not beside the original under
            ' PRJ001::256.
            Assert.Same(Project.Nodes("PRJ001::1024"), DW.TVwDatabases.SelectedNode.Parent)
            Assert.Equal(GeODinQuery.EnumDesc.XtnQuery, Copy.QryDesc)
            Assert.Equal(CType(Borehole.Tag, GeODinQuery).SQL, Copy.SQL)
        Finally
            CloseDemo()
        End Try
    End Sub

    <Fact>
    Public Sub EditSqlInTheQueryEditorAcceptedAndCancelled()
        Dim Project = OpenDemoProject()
        Try
            Dim Query = NewQueryIn(Project.Nodes("PRJ001::1024"))
            ' Captured before any edit, so both the cancelled and the accepted round compare
            ' against the query's original SQL.
            Dim Before = Query.SQL
            QueryMenuOn(Query.GetNode())
            Assert.True(DW.TSItemQueryEdt.Enabled)
            ' Cancel: the query keeps its SQL.
            Dim Shown As String = Nothing
            ' The answer is queued before the click that shows the editor. Shown records what the
            ' editor displays on opening, which proves it starts from the query's current SQL. The
            ' SQL is then changed and thrown away by Cancel.
            AnswerInTurn(Editor(Sub(F)
                                    Shown = F.RtfSQL.Text
                                    F.CtrQueryBuilder.SQL = BoreholesSql
                                    F.FrmBtnCancel.PerformClick()
                                End Sub))
            DW.TSItemQueryEdt.PerformClick()
            Assert.Equal(Before, Shown)
            Assert.Equal(Before, Query.SQL)
            ' Accept: the edited SQL (boreholes B1..B3) is checked and kept; the editor closes with OK.
            Dim Result As DialogResult
            AnswerInTurn(Editor(Sub(F)
                                    F.CtrQueryBuilder.SQL = BoreholesSql
                                    F.FrmBtnAccept.PerformClick()
                                    ' DialogResult is read inside the handler, right after Accept,
                                    ' while the form is still at hand.
                                    Result = F.DialogResult
                                End Sub))
            DW.TSItemQueryEdt.PerformClick()
            Assert.Equal(BoreholesSql, Query.SQL)
            Assert.Equal(DialogResult.OK, Result)
            ' Three rows: B1, B2 and B3, the only short names that match the LIKE 'B_' pattern of
            ' BoreholesSql.
            Assert.Equal(3, Query.SqlRowCount())
            ' A column that the workspace renames (SHORT NAME becomes SHORT_NAME) keeps its values in the layer.
            AnswerInTurn(Editor(Sub(F)
                                    ' The alias with a space is accepted by the editor. The
                                    ' assertion below expects the layer's field to be named
                                    ' SHORT_NAME, with its values kept.
                                    F.CtrQueryBuilder.SQL = BoreholesSql.Replace(".SHORTNAME,", ".SHORTNAME AS [SHORT NAME],")
                                    F.FrmBtnAccept.PerformClick()
                                End Sub))
            DW.TSItemQueryEdt.PerformClick()
            ' FClassUpdate rebuilds the feature class from the current SQL. Without it, the layer
            ' would not yet reflect the last accepted edit.
            Query.FClassUpdate()
            Assert.Equal({"B1", "B2", "B3"}, DemoBorehole.FieldValues(Query, "SHORT_NAME"))
        Finally
            CloseDemo()
        End Try
    End Sub

    <Fact>
    Public Sub RenameCommitsTheLabel()
        Dim Project = OpenDemoProject()
        Try
            Dim Query = NewQueryIn(Project.Nodes("PRJ001::1024"))
            QueryMenuOn(Query.GetNode())
            Assert.True(DW.TSItemQueryRename.Enabled)
            ' Rename starts the tree's label edit on the query's node. TypeLabel then fills the
            ' edit box and commits it.
            DW.TSItemQueryRename.PerformClick()
            TypeLabel(Query.GetNode(), "Boreholes B")
            Assert.Equal("Boreholes B", Query.Name)
            Assert.Equal("Boreholes B", Query.GetNode().Text)
            ' After the commit, LabelEdit is off again, so a plain click on a node cannot start an
            ' edit.
            Assert.False(DW.TVwDatabases.LabelEdit)
        Finally
            CloseDemo()
        End Try
    End Sub

    <Fact>
    Public Sub RemoveQueryAnsweredOk()
        Dim Project = OpenDemoProject()
        Try
            Dim Query = NewQueryIn(Project.Nodes("PRJ001::1024"))
            QueryMenuOn(Query.GetNode())
            ' Texts gathers the text of the confirmation box that is answered with OK. It is
            ' filled while the click runs, so it is read only afterwards.
            Dim Texts = AnswerInTurn(Press(DialogResult.OK))
            DW.TSItemQueryRm.PerformClick()
            Assert.Contains(Texts, Function(T) T.Contains(Query.Name))
            Assert.DoesNotContain(Query, Demo().Queries)
            ' The extension queries node held only this query, so removing it leaves the node with
            ' no children.
            Assert.Equal(0, Project.Nodes("PRJ001::1024").Nodes.Count)
        Finally
            CloseDemo()
        End Try
    End Sub

    <Fact>
    Public Sub RemoveAllQueriesOfExtensionQueries()
        Dim Project = OpenDemoProject()
        Try
            Dim Xtn = Project.Nodes("PRJ001::1024")
            ' Two queries are made, so the single confirmation must name more than one query.
            Dim Queries = {NewQueryIn(Xtn), NewQueryIn(Xtn)}
            QueryMenuOn(Xtn)
            Assert.True(DW.TSItemQueryRmAll.Enabled)
            Dim Texts = AnswerInTurn(Press(DialogResult.OK))
            DW.TSItemQueryRmAll.PerformClick()
            ' Both names appear in one message, each set in »…« marks.
            Assert.Contains(Texts, Function(T) T.Contains("»" & Queries(0).Name & "«") AndAlso T.Contains("»" & Queries(1).Name & "«"))
            ' Checks the database's query list, not only the tree, for PRJ001 extension queries.
            Assert.False(Demo().Queries.Exists(Function(Q) Q.QryDesc = GeODinQuery.EnumDesc.XtnQuery AndAlso Q.PrjID = "PRJ001"))
            Assert.Equal(0, Xtn.Nodes.Count)
        Finally
            CloseDemo()
        End Try
    End Sub

    <Fact>
    Public Sub ReloadAQueryFindsItAgain()
        Dim Project = OpenDemoProject()
        Try
            Dim Node = Project.Nodes("PRJ001::256").Nodes.Cast(Of TreeNode).Single(Function(N) N.Text = "Top of sand [1]")
            Dim Query = CType(Node.Tag, GeODinQuery)
            ' After Refresh(0) the query no longer reports itself available, which gives Reload a
            ' state to restore.
            Query.Refresh(0)
            Assert.False(Query.State(GeODinQuery.EnumState.Available))
            QueryMenuOn(Node)
            Assert.True(DW.TSItemQueryReload.Enabled)
            DW.TSItemQueryReload.PerformClick()
            ' Reload has to restore both flags: available and unique.
            Assert.True(Query.State(GeODinQuery.EnumState.AvailableAndUnique))
        Finally
            CloseDemo()
        End Try
    End Sub

    <Fact>
    Public Sub ReloadAllListsTheClassQueriesAgain()
        Dim Project = OpenDemoProject()
        Try
            Dim Locations = Project.Nodes("PRJ001::256")
            ' The labels are sorted before the change and again after the reload. The comparison
            ' therefore ignores the order in which the nodes are rebuilt.
            Dim Names = Locations.Nodes.Cast(Of TreeNode).Select(Function(N) N.Text).OrderBy(Function(N) N).ToList()
            ' The query is removed from the database's list and from the tree. Reload All must
            ' read it back from the database; redrawing the existing list would not bring it back.
            Demo().Queries.RemoveAll(Function(Q) Q.PrjID = "PRJ001" AndAlso Q.Name = "Deep boreholes")
            Locations.Nodes.Remove(Locations.Nodes.Cast(Of TreeNode).Single(Function(N) N.Text = "Deep boreholes"))
            QueryMenuOn(Locations)
            Assert.True(DW.TSItemQueryReloadAll.Enabled)
            DW.TSItemQueryReloadAll.PerformClick()
            Assert.Equal(Names, Locations.Nodes.Cast(Of TreeNode).Select(Function(N) N.Text).OrderBy(Function(N) N))
            Assert.True(Demo().Queries.Exists(Function(Q) Q.PrjID = "PRJ001" AndAlso Q.Name = "Deep boreholes"))
        Finally
            CloseDemo()
        End Try
    End Sub

    ''' <summary>
    ''' Mistakes the code checks for: an empty name reopens the label edit and keeps the name; in
    ''' the editor an empty SQL (not executable), SQL without the required fields (Retry: the
    ''' editor stays) and SQL without rows (Abort: the editor closes) each show the code's
    ''' message and leave the query's SQL as it was.
    ''' </summary>
    <Fact>
    Public Sub MistakesShowTheCodesMessagesAndChangeNothing()
        Dim Project = OpenDemoProject()
        Try
            Dim Query = NewQueryIn(Project.Nodes("PRJ001::1024"))
            Dim Name = Query.Name
            QueryMenuOn(Query.GetNode())
            DW.TSItemQueryRename.PerformClick()
            ' An empty label is refused. The name stays as it was, and the node is put back into
            ' edit mode.
            TypeLabel(Query.GetNode(), "")
            Assert.Equal(Name, Query.Name)
            Assert.True(Query.GetNode().IsEditing)
            ' EndEdit(True) cancels the reopened edit, so the next menu click starts from a tree
            ' that is not editing.
            Query.GetNode().EndEdit(True)

            Dim Before = Query.SQL
            QueryMenuOn(Query.GetNode())
            ' One editor handler makes three attempts in turn. The message each Accept raises is
            ' answered by the next Press in order: OK, OK, then Abort, which closes the editor
            ' with the query's SQL untouched.
            Dim Texts = AnswerInTurn(Editor(Sub(F)
                                                F.CtrQueryBuilder.SQL = ""
                                                F.FrmBtnAccept.PerformClick()
                                                ' Selects only LOCID, so the required-field check
                                                ' reports the missing fields. SHORTNAME among them
                                                ' is asserted below.
                                                F.CtrQueryBuilder.SQL = "SELECT LOCID FROM GEODIN_LOC_LOCREG"
                                                F.FrmBtnAccept.PerformClick()
                                                ' Same SQL as BoreholesSql, but pattern 'X_' matches
                                                ' none of the project's short names, so the
                                                ' row-count check fails.
                                                F.CtrQueryBuilder.SQL = BoreholesSql.Replace("'B_'", "'X_'")
                                                F.FrmBtnAccept.PerformClick()
                                            End Sub), Press(DialogResult.OK), Press(DialogResult.OK), Press(DialogResult.Abort))
            DW.TSItemQueryEdt.PerformClick()
            Assert.Contains(Texts, Function(T) T.Contains(Host.Extension.GetResTerm("qryRequiredFieldChecker_ErrSQL")))
            Assert.Contains(Texts, Function(T) T.Contains("SHORTNAME"))
            ' The row-count message must be one whole collected text; the other two checks only
            ' look for contained parts.
            Assert.Contains(Host.Extension.GetResTerm("qryRowCountChecker_Err010"), Texts)
            Assert.Equal(Before, Query.SQL)
            ' After Abort no query editor form is left open.
            Assert.False(Application.OpenForms.OfType(Of GeODinSqlQueryBuilder).Any())
        Finally
            CloseDemo()
        End Try
    End Sub

End Class
