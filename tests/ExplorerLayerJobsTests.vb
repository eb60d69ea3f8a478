Imports System.IO
Imports System.Windows.Forms
Imports ArcMapClassGeODin
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Xunit

''' <summary>
''' The Explorer's layer jobs on the demo database's query PRJ001 > Locations > Borehole (B1, B2,
''' B3): run into a map layer, refresh its layers, its extent, select its layers in the contents.
''' </summary>
<Collection("Host")>
Public Class ExplorerLayerJobsTests
    Implements IDisposable

    Private ReadOnly Host As HostFixture
    Private Demo As DemoBorehole

    Public Sub New(Host As HostFixture)
        Me.Host = Host
        Demo = New DemoBorehole(Host)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Demo.Dispose()
    End Sub

#Region "Helpers"

    Private ReadOnly Property QNode As TreeNode
        Get
            Return Demo.QNode
        End Get
    End Property

    Private ReadOnly Property Query As GeODinQuery
        Get
            Return Demo.Query
        End Get
    End Property

    Private ReadOnly Property DW As GeODinDockableWindow
        Get
            Return Host.Extension.DockWin
        End Get
    End Property

    Private ReadOnly Property Doc As IMxDocument
        Get
            Return CType(Host.App.Document, IMxDocument)
        End Get
    End Property

    Private ReadOnly Property Map As IMap
        Get
            Return Doc.FocusMap
        End Get
    End Property

    ''' <summary>The LOCIDs of the query's features (B1 is 1).</summary>
    Private Function LocIDs() As String()
        Return DemoBorehole.FieldValues(Query, "LOCID")
    End Function

    ''' <summary>Right-click on the node and a click on the menu's item (checked enabled).</summary>
    Private Sub Run(Node As TreeNode, Menu As String, Item As ToolStripItem)
        ExplorerMenus.RightClick(Node, Menu)
        Assert.True(Item.Enabled, Item.Name)
        Item.PerformClick()
    End Sub

    ''' <summary>Shows the map around the point.</summary>
    Private Sub ViewAround(X As Double, Y As Double, Size As Double)
        Dim Env As New Envelope()
        Env.PutCoords(X - Size, Y - Size, X + Size, Y + Size)
        CType(Map, IActiveView).Extent = Env
    End Sub

#End Region

    ''' <summary>A double-click, the "Default" and a layer file from the "with layer file"
    ''' drop-down each add a layer of the query's 3 points; a second run after the layer and the
    ''' database were let go gives the points again.</summary>
    <Fact>
    Public Sub QueryRunsIntoALayerByDoubleClickAndFromTheLayerFileList()
        Dim Layer = Demo.AddLayer()
        Assert.Equal("Borehole (Harbour extension)", Layer.Name)
        Assert.Same(Layer, Map.Layers().Next())
        Assert.Equal({"1", "2", "3"}, LocIDs())

        Dim Cfg = ArcMapClassGeODin.GeODinXtn.ocSettings.GetSelf()
        Dim ConfBefore = Cfg.ConfFile
        Cfg.ConfFile = Path.Combine(Path.GetTempPath(), "ExplorerLayerJobsTests", "test.config")
        Dim Template = Path.Combine(Cfg.UserLyrDir, "Boreholes.lyr")
        Try
            Directory.CreateDirectory(Cfg.UserLyrDir)
            Dim LyrFile As New LayerFile()
            LyrFile.[New](Template)
            LyrFile.ReplaceContents(Layer)
            LyrFile.Save()
            For Each Entry In {"Default", "Boreholes"}
                ExplorerMenus.RightClick(QNode, "ConMenQuery")
                Dim Texts = ModalDialogs.Answer(DialogResult.OK)
                DW.TSItemQueryLyrWith.DropDownItems.Cast(Of ToolStripItem).First(Function(I) I.Text = Entry).PerformClick()
                Assert.Equal({"GeODin - Add FeatureLayer", "UnknownCoordinateSystem"}, Texts.Take(2))
            Next
            Assert.Equal(3, Query.MapLyrRefCollection.Count)
            Assert.Equal(3, Map.LayerCount)
        Finally
            Cfg.ConfFile = ConfBefore
            File.Delete(Template)
        End Try

        Demo.Dispose()
        Demo = New DemoBorehole(Host)
        Dim Again = Demo.AddLayer()
        Assert.Equal(3, Again.FeatureClass.FeatureCount(Nothing))
    End Sub

    ''' <summary>The layers' rows are refreshed from the database by the query's, the class's,
    ''' the project's, the database's and the root's item.</summary>
    <Fact>
    Public Sub LayersAreRefreshedFromQueryClassProjectDatabaseAndRoot()
        Demo.AddLayer()
        Dim Refreshes = {Tuple.Create(QNode, "ConMenQuery", CType(DW.TSItemQueryLyrUpdate, ToolStripItem)),
                         Tuple.Create(QNode.Parent, "ConMenQuery", CType(DW.TSItemQueryLyrUpdateAll, ToolStripItem)),
                         Tuple.Create(QNode.Parent.Parent, "ConMenProject", CType(DW.TSItemProjectLyrUpdate, ToolStripItem)),
                         Tuple.Create(Query.Database.GetNode(), "ConMenDatabase", CType(DW.TSItemDatabaseLyrUpdate, ToolStripItem)),
                         Tuple.Create(DW.TVwDatabases.Nodes(0), "ConMenDatabaseRoot", CType(DW.TSItemDatabaseRootLyrUpdate, ToolStripItem))}
        For Each Refresh In Refreshes
            CType(Query.TryFClass(), ITable).DeleteSearchedRows(Nothing)
            Run(Refresh.Item1, Refresh.Item2, Refresh.Item3)
            Assert.Equal({"1", "2", "3"}, LocIDs())
        Next
    End Sub

    ''' <summary>The current extent keeps the points in the map's view, an update follows the
    ''' view (query's class, project, database, root and the toolbar command), the fixed extent
    ''' stays, the full extent brings all back; with a minimum scale the zoomed-out view is
    ''' refused with the code's message.</summary>
    <Fact>
    Public Sub QueryExtentFollowsTheViewUntilFixedOrFull()
        Demo.AddLayer()
        ViewAround(3565120.5, 5932410.2, 10)
        ' The first extent takes the database's spatial reference as the query's own, which
        ' rebuilds the class with the code's note again.
        ModalDialogs.Answer(DialogResult.OK)
        Run(QNode, "ConMenQuery", DW.TSItemQueryExtentCurrent)
        Assert.Equal(oxModul.geodinQueryExtentType.CurrentExtent, Query.QryExtent)
        Assert.Equal({"1"}, LocIDs())

        Dim Updates = {Tuple.Create(QNode.Parent, "ConMenQuery", CType(DW.TSItemQueryExtentUpdate, ToolStripItem), "3"),
                       Tuple.Create(QNode.Parent.Parent, "ConMenProject", CType(DW.TSItemProjectExtentUpdate, ToolStripItem), "1"),
                       Tuple.Create(Query.Database.GetNode(), "ConMenDatabase", CType(DW.TSItemDatabaseExtentUpdate, ToolStripItem), "2"),
                       Tuple.Create(DW.TVwDatabases.Nodes(0), "ConMenDatabaseRoot", CType(DW.TSItemDatabaseRootExtentUpdate, ToolStripItem), "3")}
        Dim At = New Dictionary(Of String, Double()) From {{"1", {3565120.5, 5932410.2}}, {"2", {3565180.0, 5932355.7}}, {"3", {3565242.3, 5932301.1}}}
        For Each Update In Updates
            ViewAround(At(Update.Item4)(0), At(Update.Item4)(1), 10)
            Run(Update.Item1, Update.Item2, Update.Item3)
            Assert.Equal({Update.Item4}, LocIDs())
        Next
        ViewAround(3565120.5, 5932410.2, 10)
        Host.App.Document.CommandBars.Find("ArcMapClassGeODin.cmdQryExtentUpdate").Execute()
        Assert.Equal({"1"}, LocIDs())

        Dim MinScale = Host.App.Document.CommandBars.Find("ArcMapClassGeODin.cmdQryMinScale")
        MinScale.Execute()
        Try
            ViewAround(3565180.0, 5932355.7, 1000)
            Dim Texts = ModalDialogs.Answer(DialogResult.OK)
            Host.App.Document.CommandBars.Find("ArcMapClassGeODin.cmdQryExtentUpdate").Execute()
            Assert.StartsWith("MapScale greater then QueryMinScale", Texts(1))
            Assert.Equal({"1"}, LocIDs())
        Finally
            Host.App.Document.CommandBars.Find("ArcMapClassGeODin.cmdQryMinScaleClear").Execute()
        End Try

        ViewAround(3565211.0, 5932328.0, 40)
        Run(QNode, "ConMenQuery", DW.TSItemQueryExtentFixed)
        Assert.Equal(oxModul.geodinQueryExtentType.FixedExtent, Query.QryExtent)
        Assert.Equal({"2", "3"}, LocIDs())
        ViewAround(3565120.5, 5932410.2, 10)
        Host.App.Document.CommandBars.Find("ArcMapClassGeODin.cmdQryExtentUpdate").Execute()
        Assert.Equal({"2", "3"}, LocIDs())
        Run(QNode, "ConMenQuery", DW.TSItemQueryExtentFull)
        Assert.Equal({"1", "2", "3"}, LocIDs())
    End Sub

    ''' <summary>The query's layer becomes the contents' selected item.</summary>
    <Fact>
    Public Sub QueryLayersAreSelectedInTheContents()
        Dim Layer = Demo.AddLayer()
        Doc.CurrentContentsView.SelectedItem = Nothing
        Run(QNode, "ConMenQuery", DW.TSItemQueryLyrSelect)
        Assert.Same(Layer, Doc.SelectedItem)
    End Sub

End Class
