Imports System.Reflection
Imports System.Windows.Forms
Imports ArcMapClassGeODin
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The input of the layer tests, made as a user makes it: the GeODin folder set, the Explorer
''' shown, Demo added from its menu and PRJ001 expanded; the query PRJ001 > Locations > Borehole
''' (B1, B2, B3). Dispose removes the map's layers and the Demo node and sets the settings back.
''' </summary>
Public Class DemoBorehole
    Implements IDisposable

    Private ReadOnly Host As HostFixture
    Private ReadOnly Before As Tuple(Of String, Integer)
    Public ReadOnly QNode As TreeNode
    Public ReadOnly Query As GeODinQuery

    Public Sub New(Host As HostFixture)
        Me.Host = Host
        Dim Settings As New GeODinExtension.Settings(Host.Extension)
        Before = Tuple.Create(Settings.MxdFullAF, Settings.TimeOut)
        ' Without a folder first, so that the databases are read afresh from geodin.ini.
        Settings.MxdFullAF = ""
        Settings.Apply()
        Settings.MxdFullAF = Host.GeODinRoot
        Settings.TimeOut = 1
        Settings.Apply()
        Host.App.Document.CommandBars.Find("ArcMapClassGeODin.GeODinCommand").Execute()
        ExplorerMenus.Opening("ConMenDatabaseAdd")
        DW.ConMenDatabaseAdd.Items.Cast(Of ToolStripItem).First(Function(I) I.Text = "Demo").PerformClick()
        Dim Prj = DW.TVwDatabases.SelectedNode.Nodes("PRJ001")
        Prj.Expand()
        QNode = Prj.Nodes("PRJ001::256").Nodes.Cast(Of TreeNode).First(Function(N) N.Text = "Borehole")
        Query = CType(QNode.Tag, GeODinQuery)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim Map = CType(Host.App.Document, IMxDocument).FocusMap
        CType(Host.App.Document, IMxDocument).CurrentContentsView.SelectedItem = Nothing
        While Map.LayerCount > 0
            Map.DeleteLayer(Map.Layers().Next())
        End While
        Query.Database.resetState(GeODinDatabase.EnumState.DbsUsed)
        DW.TVwDatabases_RemoveNode(Query.Database)
        Dim Settings As New GeODinExtension.Settings(Host.Extension)
        Settings.MxdFullAF = Before.Item1
        Settings.TimeOut = Before.Item2
        Settings.Apply()
    End Sub

    Private ReadOnly Property DW As GeODinDockableWindow
        Get
            Return Host.Extension.DockWin
        End Get
    End Property

    ''' <summary>A double-click on the node: two mouse-downs, then the double-click timer's ticks
    ''' until the double-click time is up.</summary>
    Public Sub DoubleClick(Node As TreeNode)
        Node.EnsureVisible()
        Dim MouseDown = GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim At As New MouseEventArgs(MouseButtons.Left, 1, Node.Bounds.X + 2, Node.Bounds.Y + Node.Bounds.Height \ 2, 0)
        MouseDown.Invoke(DW.TVwDatabases, {At})
        MouseDown.Invoke(DW.TVwDatabases, {At})
        For Tick = 1 To CInt(Math.Ceiling(SystemInformation.DoubleClickTime / 100))
            DW.doubleClickTimer_Tick(Nothing, EventArgs.Empty)
        Next
    End Sub

    ''' <summary>One field's values of the query's features, sorted.</summary>
    Public Shared Function FieldValues(Query As GeODinQuery, Field As String) As String()
        Dim FClass = Query.TryFClass()
        Dim Cursor = FClass.Search(Nothing, False)
        Dim Result As New List(Of String)
        Dim Feature = Cursor.NextFeature()
        While Feature IsNot Nothing
            Result.Add(CStr(Feature.Value(FClass.FindField(Field))))
            Feature = Cursor.NextFeature()
        End While
        Result.Sort()
        Return Result.ToArray()
    End Function

    ''' <summary>The query's layer, added by a double-click on its node (the code's note on the
    ''' unknown coordinate system answered).</summary>
    Public Function AddLayer() As IFeatureLayer
        ModalDialogs.Answer(DialogResult.OK)
        DoubleClick(QNode)
        Return CType(Query.MapLyrRefCollection.Last().Layer, IFeatureLayer)
    End Function

    ''' <summary>The map view's pixel of a map point.</summary>
    Public Function PixelOf(X As Double, Y As Double) As tagRECT
        Dim Pixel As New tagRECT, At As New Envelope
        At.PutCoords(X, Y, X, Y)
        CType(CType(Host.App.Document, IMxDocument).FocusMap, IActiveView).ScreenDisplay.DisplayTransformation.TransformRect(At, Pixel, 0)
        Return Pixel
    End Function

End Class
