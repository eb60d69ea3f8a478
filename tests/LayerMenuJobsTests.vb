Imports System.IO
Imports System.Windows.Forms
Imports ArcMapClassGeODin
Imports ArcMapClassGeODin.GeODin
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI
Imports Drametix.GeODinXtn
Imports Xunit

''' <summary>
''' The extension's menu in the host's feature layer context menu (mnuXtnLayer): the layer's query
''' in the Explorer, connect/disconnect a layer to a query, save a layer file, show in GeODin. The
''' input layer is made from the demo database through the Explorer (PRJ001 > Locations > Borehole).
''' </summary>
<Collection("Host")>
Public Class LayerMenuJobsTests
    Implements IDisposable

    Private ReadOnly Host As HostFixture
    Private ReadOnly Demo As DemoBorehole
    Private ReadOnly QNode As TreeNode
    Private ReadOnly Query As GeODinQuery
    Private ReadOnly Layer As ILayer

    ''' <summary>As a user: Demo added in the Explorer and "Borehole" double-clicked, which adds
    ''' its layer to the map.</summary>
    Public Sub New(Host As HostFixture)
        Me.Host = Host
        Demo = New DemoBorehole(Host)
        QNode = Demo.QNode
        Query = Demo.Query
        Layer = Demo.AddLayer()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Demo.Dispose()
    End Sub

#Region "Helpers"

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

    Private Function Item(Id As String) As ArcMap.HostCommandItem
        Return CType(Host.App.Document.CommandBars.Find(Id), ArcMap.HostCommandItem)
    End Function

    ''' <summary>A right-click on the layer in the contents: it is selected, the host's feature
    ''' layer context menu carries the extension's menu, whose items get OnPopup as it opens.
    ''' Returns the states of the items, by name.</summary>
    Private Function RightClick(Lyr As ILayer) As Dictionary(Of String, Boolean)
        Doc.CurrentContentsView.SelectedItem = Lyr
        Dim Menu = CType(CType(Item("esriArcMapUI.FeatureLayerContextMenu"), ICommandBar).Find("ArcMapClassGeODin.mnuXtnLayer"), ArcMap.HostCommandItem)
        Dim States As New Dictionary(Of String, Boolean)
        For Each C In Menu.Items
            CType(C.Command, IMenuItem).OnPopup(Menu)
            States(C.Id.Replace("ArcMapClassGeODin.cmdXtnLayer_", "")) = CType(C.Command, ICommand).Enabled
        Next
        Return States
    End Function

    Private Sub Run(Name As String)
        Item("ArcMapClassGeODin.cmdXtnLayer_" & Name).Execute()
    End Sub

    ''' <summary>A plain layer (no GeODin link) over a feature class of its own with the fields of
    ''' the query's class, named as the class.</summary>
    Private Function PlainLayer() As IFeatureLayer
        Dim FClass = Query.TryFClass()
        Dim Ws As New Workspace(Path.GetTempPath())
        Dim Lyr As IFeatureLayer = New FeatureLayer()
        Lyr.FeatureClass = Ws.CreateFeatureClass("Wells", FClass.Fields, Nothing, Nothing, esriFeatureType.esriFTSimple, FClass.ShapeFieldName, "")
        Lyr.Name = "Wells"
        Map.AddLayer(Lyr)
        Return Lyr
    End Function

#End Region

    <Fact>
    Public Sub ExplorerSelectsTheLayersQuery()
        Assert.Equal("Borehole (Harbour extension)", Layer.Name)
        DW.TVwDatabases.SelectedNode = Query.Database.GetNode()
        Assert.True(RightClick(Layer)("Explorer"))
        Run("Explorer")
        Assert.Same(QNode, DW.TVwDatabases.SelectedNode)
    End Sub

    <Fact>
    Public Sub ConnectAPlainLayerToTheSelectedQueryAndDisconnectIt()
        Dim Lyr = PlainLayer()
        DW.TVwDatabases.SelectedNode = QNode
        Dim States = RightClick(Lyr)
        Assert.True(States("QryConnect"))
        Assert.False(States("QryDisconnect"))
        Run("QryConnect")
        Assert.Same(Query.TryFClass(), Lyr.FeatureClass)
        Assert.Equal("Borehole (Harbour extension)", Lyr.Name)
        Assert.Same(Query, FW.XtnQueryLayer.TryExtractQuery(Lyr))

        Assert.True(RightClick(Lyr)("QryDisconnect"))
        Run("QryDisconnect")
        Assert.Null(Lyr.FeatureClass)
        Assert.Null(FW.XtnQueryLayer.TryExtractQuery(Lyr))
        Assert.Equal(0, CType(Lyr, ILayerExtensions).ExtensionCount)
        Assert.False(RightClick(Lyr)("QryDisconnect"))
    End Sub

    ''' <summary>From the start the licence check refuses and nothing reaches the server; behind
    ''' it the server selects the query's locations (read back as the server's export).</summary>
    <Fact>
    Public Sub GeODinShowsTheLayersObjects()
        Assert.True(RightClick(Layer)("GeODin"))
        Dim Texts = ModalDialogs.AnswerInTurn(ModalDialogs.Press(DialogResult.Cancel), ModalDialogs.Press(DialogResult.OK))
        Run("GeODin")
        Assert.Contains("GeODin-Modul - ArcGIS Extension is not licenced!" & vbCrLf & vbCrLf, Texts)
        Assert.NotEqual(enumProgState.Connected, Host.Extension.App.ComState)

        Dim Server = BehindLicenceCheck.Connect()
        Dim Export = Path.Combine(Path.GetTempPath(), "LayerMenuJobsTests.geojson")
        Try
            Run("GeODin")
            Assert.Equal(0, Server.ExecuteMethodParams(60, "[Params]" & vbCrLf & "Method=FeatureCollection" & vbCrLf & "Filename=" & Export))
            Dim Names = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Export))("features").Select(Function(F) CStr(F("properties")("SHORTNAME")))
            Assert.Equal({"B1", "B2", "B3"}, Names.OrderBy(Function(N) N))
        Finally
            File.Delete(Export)
            Host.Extension.App.ComObjectReset(True)
        End Try
    End Sub

    ''' <summary>The layer saved as a template into the configuration's and the user's layer
    ''' folders; the Explorer's "with layer file" list offers both.</summary>
    <Fact>
    Public Sub LayerFilesSavedToTheConfAndUserFoldersAreOfferedAgain()
        Dim Cfg = ArcMapClassGeODin.GeODinXtn.ocSettings.GetSelf()
        Dim ConfBefore = Cfg.ConfFile
        Cfg.ConfFile = Path.Combine(Path.GetTempPath(), "LayerMenuJobsTests", "test.config")
        Dim Saved = {Path.Combine(Cfg.ConfLyrDir, Layer.Name & ".lyr"), Path.Combine(Cfg.UserLyrDir, Layer.Name & ".lyr")}
        Try
            Dim States = RightClick(Layer)
            Assert.True(States("LyrFile_Conf"))
            Assert.True(States("LyrFile_User"))
            ModalDialogs.AnswerNext(ModalDialogs.FileName(Saved(0)))
            Run("LyrFile_Conf")
            ModalDialogs.AnswerNext(ModalDialogs.FileName(Saved(1)))
            Run("LyrFile_User")
            Dim Template As New LayerFile()
            Template.Open(Saved(0))
            Assert.Equal(Layer.Name, Template.Layer.Name)
            Assert.True(Template.IsLayerFile(Saved(1)))

            DW.TVwDatabases.SelectedNode = QNode
            DW.ConMenQuery.Show()
            Dim Offered = DW.TSItemQueryLyrWith.DropDownItems.OfType(Of ToolStripMenuItem).Select(Function(I) CStr(I.Tag)).ToList()
            DW.ConMenQuery.Close()
            Assert.Equal({Nothing, Saved(0), Saved(1)}, Offered)
        Finally
            Cfg.ConfFile = ConfBefore
            For Each F In Saved
                File.Delete(F)
            Next
        End Try
    End Sub

    ''' <summary>What the menu checks: nothing selected, a layer that is not a GeODin layer, no
    ''' query selected in the Explorer (the code's message), a folder other than the layer folder
    ''' (the code's warning, Abort saves nothing).</summary>
    <Fact>
    Public Sub RulesNoLayerPlainLayerNoQueryOtherFolder()
        Assert.True(RightClick(Nothing).Values.All(Function(Enabled) Not Enabled))
        Dim Lyr = PlainLayer()
        Dim States = RightClick(Lyr)
        Assert.False(States("Explorer") OrElse States("QryDisconnect") OrElse States("GeODin"))
        Assert.True(States("QryConnect"))

        DW.TVwDatabases.SelectedNode = Query.Database.GetNode()
        Dim Texts = ModalDialogs.Answer(DialogResult.OK)
        Run("QryConnect")
        Assert.Contains("No query is selected in the GeODin Explorer.", String.Join(vbLf, Texts))
        Assert.Equal("Wells", Lyr.Name)

        Dim Cfg = ArcMapClassGeODin.GeODinXtn.ocSettings.GetSelf()
        Dim Other = Path.Combine(Path.GetTempPath(), "Wells.lyr")
        Texts = ModalDialogs.AnswerInTurn(ModalDialogs.FileName(Other), ModalDialogs.Press(DialogResult.Abort))
        Run("LyrFile_User")
        Assert.Contains("is not the layer file folder" & vbCrLf & Cfg.UserLyrDir, String.Join(vbLf, Texts))
        Assert.False(File.Exists(Other))
    End Sub

End Class
