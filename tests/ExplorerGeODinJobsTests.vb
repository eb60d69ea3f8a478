Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms
Imports ArcMapClassGeODin
Imports ArcMapClassGeODin.GeODin
Imports Drametix.GeODinXtn
Imports Xunit

''' <summary>
''' The Explorer's GeODin jobs: show a query, a class node, a project, the database or the root in
''' GeODin, and the property window of a tree item, clicked in the items' context
''' menus after their Opening handler ran, on the demo database.
''' </summary>
<Collection("Host")>
Public Class ExplorerGeODinJobsTests
    Implements IDisposable

    Private ReadOnly Host As HostFixture
    Private ReadOnly Demo As DemoBorehole

    Public Sub New(Host As HostFixture)
        Me.Host = Host
        Demo = New DemoBorehole(Host)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Demo.Dispose()
    End Sub

#Region "Helpers"

    ''' <summary>How many objects the GeODin server has selected (its FeatureCollection export), or its message.</summary>
    Private Shared Function Selected() As Object
        Dim Server = BehindLicenceCheck.Server()
        Dim FileName = Path.GetTempFileName()
        If Server.ExecuteMethodParams(60, "[Params]" & vbCrLf & "Method=FeatureCollection" & vbCrLf & "Filename=" & FileName) <> 0 Then Return Server.ExceptionMsg
        Return Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(FileName))("features").Count()
    End Function

#End Region

    <Fact>
    Public Sub ShowInGeODinStopsAtTheLicenceCheckAndBehindItSelectsOnTheServer()
        Dim DW = Host.Extension.DockWin
        Dim QryNode = Demo.QNode, ClsNode = QryNode.Parent, PrjNode = ClsNode.Parent, DbNode = PrjNode.Parent
        Try

            RightClick(QryNode, "ConMenQuery")
            Dim Texts = ModalDialogs.AnswerInTurn(ModalDialogs.Press(DialogResult.Cancel), ModalDialogs.Press(DialogResult.OK))
            DW.TSItemQueryAppSelLoc.PerformClick()
            Assert.Equal({"GeODin", "GeODin - Module/Licence could not be found!" & vbCrLf & vbCrLf, "Retry", "Cancel",
                          "GeODin", "GeODin-Modul - ArcGIS Extension is not licenced!" & vbCrLf & vbCrLf, "OK"}, Texts)
            Assert.Equal(enumProgState.Available, Host.Extension.App.ComState)

            ' Behind the check: the server object where openProg leaves it after a passed check.
            BehindLicenceCheck.Connect()
            ' The query's objects (3 boreholes of PRJ001), the class node's (all 7 locations of
            ' PRJ001), the project's (SelectLocation -1), the database's (all 12), the root's (the
            ' database node only, nothing selected).
            For Each Click In {Tuple.Create(QryNode, "ConMenQuery", CType(DW.TSItemQueryAppSelLoc, ToolStripItem), CObj(3)),
                               Tuple.Create(ClsNode, "ConMenQuery", CType(DW.TSItemQueryAppSelLocAll, ToolStripItem), CObj(7)),
                               Tuple.Create(PrjNode, "ConMenProject", CType(DW.TSItemProjectComSelLoc, ToolStripItem), CObj(7)),
                               Tuple.Create(DbNode, "ConMenDatabase", CType(DW.TSItemDatabaseAppSelLoc, ToolStripItem), CObj(12)),
                               Tuple.Create(DbNode.Parent, "ConMenDatabaseRoot", CType(DW.TSItemDatabaseRootAppSelLoc, ToolStripItem), CObj("No objects are selected."))}
                RightClick(Click.Item1, Click.Item2)
                Assert.True(Click.Item3.Available AndAlso Click.Item3.Enabled, Click.Item3.Name)
                Click.Item3.PerformClick()
                Assert.Equal(Click.Item4, Selected())
            Next
        Finally
            Host.Extension.App.ComObjectReset(True)
        End Try
    End Sub

    <Fact>
    Public Sub PropertiesShowTheItemAndFollowTheSelection()
        Dim DW = Host.Extension.DockWin
        Dim QryNode = Demo.QNode, PrjNode = QryNode.Parent.Parent, DbNode = PrjNode.Parent
        Dim Window = GeODinFrmProperty.GetDockableWindow(Host.App)
        Try
            Dim Grid = Host.Extension.FrmProp.PropGrid

            RightClick(QryNode, "ConMenQuery")
            DW.TSItemQueryProps.PerformClick()
            Assert.True(Window.IsVisible())
            Dim Query = Assert.IsType(Of GeODinQuery.Settings)(Grid.SelectedObject)
            Assert.Equal({"GeODin - Query Properties", "PRJ001", "Borehole"}, {Host.Extension.FrmProp.LabTitle.Text, Query.PrjID, CType(QryNode.Tag, GeODinQuery).Name})
            Assert.Equal(CType(QryNode.Tag, GeODinQuery).QryExtent, Query.QryExtentType)
            Assert.Matches("^\(-?\d+\.\d{3}, -?\d+\.\d{3}\), \(-?\d+\.\d{3}, -?\d+\.\d{3}\)$", TypeDescriptor.GetConverter(Query.QryExtent).ConvertToString(Query.QryExtent))

            ' While the window is visible, selecting another node shows that node's properties.
            DW.TVwDatabases.SelectedNode = PrjNode
            Assert.Equal("PRJ001", Assert.IsType(Of GeODinProject.Settings)(Grid.SelectedObject).PrjID)
            DW.TVwDatabases.SelectedNode = DbNode
            Assert.IsType(Of GeODinDatabase.Settings)(Grid.SelectedObject)
            DW.TVwDatabases.SelectedNode = DbNode.Parent
            Assert.IsType(Of GeODinExtension.Settings)(Grid.SelectedObject)
        Finally
            Window.Show(False)
        End Try
    End Sub

End Class
