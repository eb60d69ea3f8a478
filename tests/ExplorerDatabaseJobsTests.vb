Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ArcMapClassGeODin
Imports Xunit

''' <summary>
''' The GeODin Explorer's database jobs: showing the window, adding connections (configured list,
''' file drop, new connection string), editing, renaming and removing them, opening, closing and
''' refreshing databases and projects, run through the window's menus and tree events as the
''' host joins them, against the demo database of the installation stand-in.
''' </summary>
<Collection("Host")>
Public Class ExplorerDatabaseJobsTests

    Private ReadOnly Host As HostFixture

    Public Sub New(Host As HostFixture)
        Me.Host = Host
    End Sub

#Region "Helpers"

    Private Const DemoDsn As String = "Provider=MSDASQL;Data Source=GeODinDemo"

    ''' <summary>Sets the GeODin folder (as the configuration window does) and shows the Explorer from
    ''' the toolbar; returns the folder that was set before.</summary>
    Private Function ShowExplorer() As String
        Dim Settings As New GeODinExtension.Settings(Host.Extension)
        Dim Before = Settings.MxdFullAF
        ' Without a folder first, so that the databases are read afresh from geodin.ini.
        Settings.MxdFullAF = ""
        Settings.Apply()
        Settings.MxdFullAF = Host.GeODinRoot
        Settings.Apply()
        Host.App.Document.CommandBars.Find("ArcMapClassGeODin.GeODinCommand").Execute()
        Return Before
    End Function

    ''' <summary>Removes every connection in use (answering the question) and the ones added here;
    ''' hides the Explorer and restores the GeODin folder.</summary>
    Private Sub Restore(Folder As String)
        Dim DW = Host.Extension.DockWin
        ModalDialogs.Answer(DialogResult.OK)
        DW.TSItemDatabaseRootRmAll.PerformClick()
        For Each Db In Host.Extension.Databases.FindAll(Function(D) (D.Source And oxModul.geodinDBSource.USR) <> 0)
            Db.Clear()
            Host.Extension.Databases.Remove(Db)
        Next
        Host.Extension.IDockableWindow.Show(False)
        Dim Settings As New GeODinExtension.Settings(Host.Extension)
        Settings.MxdFullAF = Folder
        Settings.Apply()
    End Sub

    Private Shared Function Host_DW() As GeODinDockableWindow
        Return GeODinModule.gGeODin.DockWin
    End Function

    ''' <summary>Raises a tree event (DragEnter, DragDrop, AfterLabelEdit, ...) as the tree does.</summary>
    Private Shared Sub TreeEvent(Name As String, Args As EventArgs)
        GetType(TreeView).GetMethod("On" & Name, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {Args.GetType()}, Nothing).Invoke(Host_DW().TVwDatabases, {Args})
    End Sub

    Private Shared Function Drop(Files() As String) As DragEventArgs
        Return New DragEventArgs(New DataObject(DataFormats.FileDrop, Files), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
    End Function

    Private Shared Function DbNodes() As TreeNodeCollection
        Return Host_DW().TVwDatabases.Nodes("dbsTNodeRoot").Nodes
    End Function

    ''' <summary>Adds the configured demo database from the add menu, as the user clicks it.</summary>
    Private Shared Function AddDemo() As TreeNode
        Opening("ConMenDatabaseAdd")
        Host_DW().ConMenDatabaseAdd.Items.Cast(Of ToolStripItem).First(Function(I) I.Text = GeODin.GeODinInstall.DatabaseName).PerformClick()
        Return Host_DW().TVwDatabases.SelectedNode
    End Function

    ''' <summary>Answers the connection dialog stand-in with a typed connection string.</summary>
    Private Shared Sub TypeConnection(Text As String)
        ModalDialogs.AnswerNext(Sub(F)
                                    F.Controls.OfType(Of TextBox).First().Text = Text
                                    F.Controls.OfType(Of Button).First(Function(B) B.DialogResult = DialogResult.OK).PerformClick()
                                End Sub)
    End Sub

#End Region

    <Fact>
    Public Sub ExplorerShowsFromTheToolbarAndTogglesFromCustomize()
        Dim Folder = ShowExplorer()
        Try
            Dim Window = Host.Extension.IDockableWindow
            Assert.True(Window.IsVisible())
            Assert.Equal({"Databases", "Add Database"}, {Host.Extension.DockWin.TVwDatabases.Nodes(0).Text, Host.Extension.DockWin.TVwDatabases.Nodes(0).Nodes(0).Text})
            Dim Toggle = Host.App.Document.CommandBars.Find("ArcMapClassGeODin.GeODinDockableWindowCommand")
            Toggle.Execute()
            Assert.False(Window.IsVisible())
            Toggle.Execute()
            Assert.True(Window.IsVisible())
        Finally
            Restore(Folder)
        End Try
    End Sub

    <Fact>
    Public Sub AddsConfiguredDroppedAndNewConnections()
        Dim Folder = ShowExplorer()
        Dim Udl = Path.Combine(Path.GetTempPath(), "Boreholes.udl")
        Try
            ' From the configured list: added and opened, its projects and class nodes listed.
            Dim Demo = AddDemo()
            Assert.Equal({"Extension Queries", "Locations", "Measurement Points", "PRJ001 - Harbour extension", "PRJ002 - Bypass road"},
                         Demo.Nodes.Cast(Of TreeNode).Select(Function(N) N.Text).OrderBy(Function(T) T).ToArray())
            Assert.NotEqual(0, CType(Demo.Tag, GeODinDatabase).State And GeODinDatabase.EnumState.DbsOpen)

            ' A data link file dropped on the tree: its ODBC connection string opens the demo database.
            File.WriteAllText(Udl, "[oledb]" & vbCrLf & "; Everything after this line is an OLE DB initstring" & vbCrLf & DemoDsn & vbCrLf, Text.Encoding.Unicode)
            Dim Args = Drop({Udl})
            TreeEvent("DragEnter", Args)
            Assert.Equal(DragDropEffects.Link, Args.Effect)
            TreeEvent("DragDrop", Args)
            Dim UdlNode = DbNodes().Cast(Of TreeNode).Single(Function(N) N.Text = "Boreholes (udl)")
            RightClick(UdlNode, "ConMenDatabase")
            Host.Extension.DockWin.TSItemDatabaseOpen.PerformClick()
            Assert.Equal(2, UdlNode.Nodes.Cast(Of TreeNode).Count(Function(N) TypeOf N.Tag Is GeODinProject))

            ' A new connection string typed in the connection dialog.
            TypeConnection(DemoDsn)
            Host.Extension.DockWin.TSItemDatabaseNew.PerformClick()
            Assert.Single(Host.Extension.Databases.FindAll(Function(D) D.ADOConnection = DemoDsn AndAlso (D.Source And oxModul.geodinDBSource.USR) <> 0))
            Assert.Equal(3, DbNodes().Cast(Of TreeNode).Count(Function(N) TypeOf N.Tag Is GeODinDatabase))

            ' Saved with a query in the document and opened again, the new connection is still the user's own.
            Dim Cnn = Host.Extension.Databases.Find(Function(D) D.Name = "New Connection")
            Dim Query As New GeODinQuery(Cnn, Cnn.PrjID, Cnn.Name, GeODinQuery.EnumDesc.XtnQuery)
            Dim Doc = Path.Combine(Path.GetTempPath(), "j16.mxd")
            Host.App.SaveDocument(Doc)
            Host.App.OpenDocument(Doc)
            Assert.Equal(oxModul.geodinDBSource.USR, CType(Host.Extension.Databases.Find(Function(D) D.GUID = Cnn.GUID).Source, oxModul.geodinDBSource))
        Finally
            Restore(Folder)
            File.Delete(Udl)
        End Try
    End Sub

    <Fact>
    Public Sub EditsRenamesRemovesConnectionsAndAsksForALogin()
        Dim Folder = ShowExplorer()
        Dim DW = Host.Extension.DockWin
        Try
            TypeConnection("Provider=MSDASQL;Data Source=NoSuchDsn")
            DW.TSItemDatabaseNew.PerformClick()
            Dim Db = Host.Extension.Databases.Find(Function(D) D.ADOConnection.EndsWith("NoSuchDsn"))
            Dim Node = DbNodes()(Db.GUID)

            ' Edit: the connection dialog shows the string, the new one is kept.
            RightClick(Node, "ConMenDatabase")
            Assert.True(DW.TSItemDatabaseCnnEdit.Enabled)
            TypeConnection(DemoDsn)
            DW.TSItemDatabaseCnnEdit.PerformClick()
            Assert.Equal(DemoDsn, Db.ADOConnection)

            ' Rename: the label edit starts from the menu and is committed by the tree.
            RightClick(Node, "ConMenDatabase")
            Assert.True(DW.TSItemDatabaseCnnRename.Enabled)
            DW.TSItemDatabaseCnnRename.PerformClick()
            TreeEvent("AfterLabelEdit", New NodeLabelEditEventArgs(Node, "Boreholes"))
            Assert.Equal("Boreholes", Db.Name)
            Assert.False(DW.TVwDatabases.LabelEdit)

            ' Remove one: asked first, then gone from the tree and no longer in use.
            RightClick(Node, "ConMenDatabase")
            Dim Texts = ModalDialogs.Answer(DialogResult.OK)
            DW.TSItemDatabaseCnnRm.PerformClick()
            Assert.Contains("Remove the database connection »Boreholes«?", Texts)
            Assert.False(DbNodes().ContainsKey(Db.GUID))
            Assert.Equal(0, Db.State And GeODinDatabase.EnumState.DbsUsed)

            ' A connection without a password that does not open asks for a login; Cancel ends it.
            Db.ADOConnection = "Provider=MSDASQL;Data Source=NoSuchDsn"
            Dim Login As Form = Nothing
            Texts = ModalDialogs.AnswerInTurn(Sub(F)
                                                  Login = F
                                                  ModalDialogs.Press(DialogResult.Cancel)(F)
                                              End Sub, ModalDialogs.Press(DialogResult.OK))
            Db.setState(GeODinDatabase.EnumState.DbsOpen)
            Assert.IsType(Of GeODinDatabaseLogin)(Login)
            Assert.Contains(Texts, Function(T) T.Contains("The login to the database Boreholes was cancelled."))

            ' Remove all: every connection in use goes.
            AddDemo()
            Texts = ModalDialogs.Answer(DialogResult.OK)
            DW.TSItemDatabaseRootRmAll.PerformClick()
            Assert.Contains(Texts, Function(T) T.Contains("»Demo«"))
            Assert.Empty(DbNodes().Cast(Of TreeNode).Where(Function(N) TypeOf N.Tag Is GeODinDatabase))
        Finally
            Restore(Folder)
        End Try
    End Sub

    <Fact>
    Public Sub OpensClosesRefreshesDatabasesAndProjects()
        Dim Folder = ShowExplorer()
        Dim DW = Host.Extension.DockWin
        Try
            Dim Node = AddDemo()
            Dim Db = CType(Node.Tag, GeODinDatabase)

            RightClick(Node, "ConMenDatabase")
            Assert.True(DW.TSItemDatabaseClose.Available)
            DW.TSItemDatabaseClose.PerformClick()
            Assert.Equal(0, Db.State And GeODinDatabase.EnumState.DbsOpen)
            RightClick(Node, "ConMenDatabase")
            Assert.True(DW.TSItemDatabaseOpen.Available)
            DW.TSItemDatabaseOpen.PerformClick()
            Assert.NotEqual(0, Db.State And GeODinDatabase.EnumState.DbsOpen)
            DW.TSItemDatabaseUpdate.PerformClick()
            Assert.Equal(5, Node.Nodes.Count)

            ' Expanding a project opens it and fills its class nodes with queries.
            Dim Prj = Node.Nodes("PRJ001")
            Prj.Expand()
            Assert.Equal(GeODinProject.StateEnum.PrjOpen, CType(Prj.Tag, GeODinProject).State And GeODinProject.StateEnum.PrjOpen)
            Assert.Contains("Borehole", Prj.Nodes("PRJ001::256").Nodes.Cast(Of TreeNode).Select(Function(N) N.Text))
            DW.TVwDatabases.SelectedNode = Prj
            Opening("ConMenProject")
            Assert.True(DW.TSItemProjectUpdate.Enabled)
            Assert.False(DW.TSItemProjectRemove.Enabled)
            Prj.Nodes("PRJ001::256").Nodes.Clear()
            DW.TSItemProjectUpdate.PerformClick()
            Assert.Contains("Borehole", Prj.Nodes("PRJ001::256").Nodes.Cast(Of TreeNode).Select(Function(N) N.Text))
        Finally
            Restore(Folder)
        End Try
    End Sub

    <Fact>
    Public Sub HarmlessMistakesShowTheCodesMessageAndChangeNothing()
        Dim Folder = ShowExplorer()
        Dim DW = Host.Extension.DockWin
        Dim Txt = Path.Combine(Path.GetTempPath(), "Boreholes.txt")
        Try
            Dim Count = Host.Extension.Databases.Count
            ' A file that is no database.
            File.WriteAllText(Txt, "")
            Dim Texts = ModalDialogs.Answer(DialogResult.OK)
            TreeEvent("DragDrop", Drop({Txt}))
            Assert.Contains("Files of the type .txt cannot be added as a database.", Texts)
            ' The connection dialog cancelled.
            ModalDialogs.Answer(DialogResult.Cancel)
            DW.TSItemDatabaseNew.PerformClick()
            Assert.Equal(Count, Host.Extension.Databases.Count)

            ' A connection renamed to the name of another: the code's message, the edit stays open.
            TypeConnection(DemoDsn)
            DW.TSItemDatabaseNew.PerformClick()
            Dim Node = DbNodes().Cast(Of TreeNode).Single(Function(N) TypeOf N.Tag Is GeODinDatabase)
            Texts = ModalDialogs.Answer(DialogResult.OK)
            RightClick(Node, "ConMenDatabase")
            DW.TSItemDatabaseCnnRename.PerformClick()
            Dim Args As New NodeLabelEditEventArgs(Node, GeODin.GeODinInstall.DatabaseName)
            TreeEvent("AfterLabelEdit", Args)
            Assert.Contains("A database named »Demo« already exists.", Texts)
            Assert.True(Args.CancelEdit)
            Assert.Equal("New Connection", CType(Node.Tag, GeODinDatabase).Name)
        Finally
            Restore(Folder)
            File.Delete(Txt)
        End Try
    End Sub

End Class
