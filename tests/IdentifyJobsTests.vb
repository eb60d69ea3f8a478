Imports System.Reflection
Imports System.Windows.Forms
Imports ArcMapClassGeODin
Imports ArcMapClassGeODin.GeODin
Imports Drametix.GeODinXtn
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports Xunit

<Collection("Host")>
Public Class IdentifyJobsTests
    Implements IDisposable

    Private ReadOnly Host As HostFixture
    Private ReadOnly Demo As DemoBorehole
    Private ReadOnly Layer As IFeatureLayer
    Private ReadOnly Before As Tuple(Of Integer, Object, IEnvelope)

    ''' <summary>As a user: Demo added in the Explorer and "Borehole" double-clicked, which adds
    ''' its layer (3 features) to the map.</summary>
    Public Sub New(Host As HostFixture)
        Me.Host = Host
        Demo = New DemoBorehole(Host)
        Layer = Demo.AddLayer()
        Before = Tuple.Create(ComboHook().Selected, ArcMapClassGeODin.GeODinXtn.ocSettings.GetProperty("comToolDescSelected"), CType(Map, IActiveView).Extent)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.App.CurrentTool = Nothing
        ComboHook().Select(Before.Item1)
        ArcMapClassGeODin.GeODinXtn.ocSettings.SetProperty("comToolDescSelected", Before.Item2)
        CType(Map, IActiveView).Extent = Before.Item3
        Host.Extension.App.ComObjectReset(True)
        Demo.Dispose()
    End Sub

    Private ReadOnly Property Map As IMap
        Get
            Return CType(Host.App.Document, IMxDocument).FocusMap
        End Get
    End Property

    Private Shared Function ComboHook() As ArcMap.HostComboBoxHook
        Return CType(GetType(cboComTools).GetField("m_CboHook", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(cboComTools.GetCboComTools()), ArcMap.HostComboBoxHook)
    End Function

    ''' <summary>The GeODin tool first in the toolbar combo, "Select Object in GeODin" (a hotlink),
    ''' chosen as a user does (the toolbar asks the combo whether it is enabled; that fills its list).</summary>
    Private Shared Sub ChooseFirstTool()
        cboComTools.GetCboComTools().Enabled.ToString()
        ComboHook().UserSelect(0)
    End Sub

    Private Function Item(Name As String) As ArcMap.HostCommandItem
        Return CType(Host.App.Document.CommandBars.Find("ArcMapClassGeODin." & Name), ArcMap.HostCommandItem)
    End Function

    Private Function IdentifyWindow() As ctrBaseIdentify31
        Return CType(CType(Host.App, IDockableWindowManager).GetDockableWindow(New UID With {.Value = "{5e0d1658-c7f0-4290-b789-1b9f8e7f818e}"}).UserData, ctrBaseIdentify31)
    End Function

    Private Function Feature(OID As Integer) As ESRI.ArcGIS.Geodatabase.IFeature
        Return Layer.FeatureClass.GetFeature(OID)
    End Function

    Private Function SelectedIDs() As Integer()
        Return CType(CType(Layer, IFeatureSelection).SelectionSet, ESRI.ArcGIS.Geodatabase.SelectionSet).IDs.ToArray()
    End Function

    ''' <summary>A click of the left button (Shift 1: with the shift key) at a pixel of the map view.</summary>
    Private Shared Sub ClickAt(Tool As ArcMap.HostCommandItem, Pixel As tagRECT, Optional Shift As Integer = 0)
        CType(Tool.Command, ITool).OnMouseDown(1, Shift, Pixel.left, Pixel.top)
        CType(Tool.Command, ITool).OnMouseUp(1, Shift, Pixel.left, Pixel.top)
    End Sub

    Private Sub ClickAt(Tool As ArcMap.HostCommandItem, Feature As ESRI.ArcGIS.Geodatabase.IFeature, Optional Shift As Integer = 0)
        Dim P As IPoint = Feature.Shape
        ClickAt(Tool, Demo.PixelOf(P.X, P.Y), Shift)
    End Sub

    ''' <summary>A pixel of the map view with no borehole near: its bottom-left corner.</summary>
    Private Function EmptyPixel() As tagRECT
        Return New tagRECT With {.left = 2, .top = CType(Map, IActiveView).ScreenDisplay.DisplayTransformation.DeviceFrame.bottom - 2}
    End Function

    ''' <summary>What the GeODin server stand-in has selected (its SQL), Nothing before any jump.</summary>
    Private Shared Function ServerSelection() As String
        Dim Prog = BehindLicenceCheck.Server()
        Return CStr(Prog.GetType().GetField("m_Selection", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Prog))
    End Function

    ''' <summary>The identify window's menu, opened on the selected node: is Jump offered?</summary>
    Private Function JumpOffered() As Boolean
        Dim Window = IdentifyWindow()
        GetType(ctrBaseIdentify31).GetMethod("cmnIdentified_Opening", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Window, {Window.cmnIdentified, New System.ComponentModel.CancelEventArgs()})
        Return Window.mitIdentifiedExecute.Enabled
    End Function

    Private Function Center() As Double()
        Dim E = CType(Map, IActiveView).Extent
        Return {Math.Round((E.XMin + E.XMax) / 2, 2), Math.Round((E.YMin + E.YMax) / 2, 2)}
    End Function

    <Fact>
    Public Sub ClickOnABoreholeIdentifiesItAndRunsTheChosenTool()
        BehindLicenceCheck.Connect()
        ChooseFirstTool()
        Dim Tool = Item("cmdBaseIdentify")
        Tool.Execute()
        ClickAt(Tool, Feature(1))

        Dim Tree = IdentifyWindow().tvwIdentified
        Assert.Equal("Borehole (Harbour extension)", Tree.Nodes.Cast(Of TreeNode).Single().Text)
        Assert.Equal(1, CType(CType(Tree.Nodes(0).Nodes.Cast(Of TreeNode).Single().Tag, IRowIdentifyObject).Row, ESRI.ArcGIS.Geodatabase.IFeature).OID)
        Assert.True(IdentifyWindow().Enabled)
        Assert.EndsWith("Q.PRJ_ID = 'PRJ001' AND Q.LOCID = 1", ServerSelection())
    End Sub

    ''' <summary>Zoomed out so that one click meets all three boreholes, the identify window
    ''' lists them under their layer and jumps nowhere yet; its menu zooms to the layer's hits, pans
    ''' and zooms to a borehole, flashes it and jumps to it in GeODin.</summary>
    <Fact>
    Public Sub IdentifyWindowMenuZoomsPansFlashesAndJumps()
        BehindLicenceCheck.Connect()
        ChooseFirstTool()
        Dim Tool = Item("cmdBaseIdentify")
        Tool.Execute()
        Map.MapScale = 1000000
        ClickAt(Tool, Feature(2))

        Dim Window = IdentifyWindow()
        Dim Group = Window.tvwIdentified.Nodes.Cast(Of TreeNode).Single()
        Assert.Equal({"1", "2", "3"}, Group.Nodes.Cast(Of TreeNode).Select(Function(N) N.Text))
        Assert.Null(ServerSelection())

        Window.tvwIdentified.SelectedNode = Group
        Window.mitIdentifiedFlash.PerformClick()
        Window.mitIdentifiedeZoomTo.PerformClick()
        Assert.Equal({3565181.4, 5932355.65}, Center())
        Assert.InRange(Map.MapScale, 100, 1000)

        Window.tvwIdentified.SelectedNode = Group.Nodes(2)
        Assert.True(JumpOffered())
        Window.mitidentifiedPanTo.PerformClick()
        Assert.Equal({3565242.3, 5932301.1}, Center())
        Map.MapScale = 1000000
        Window.mitIdentifiedeZoomTo.PerformClick()
        Assert.Equal({3565242.3, 5932301.1}, Center())
        Assert.Equal(500, Math.Round(Map.MapScale))
        Window.mitIdentifiedFlash.PerformClick()
        Window.mitIdentifiedExecute.PerformClick()
        Assert.EndsWith("Q.PRJ_ID = 'PRJ001' AND Q.LOCID = 3", ServerSelection())
    End Sub

    ''' <summary>With a box: a drag from beside B1 to beside B2 identifies both, not B3.</summary>
    <Fact>
    Public Sub BoxOverTwoBoreholesIdentifiesThem()
        BehindLicenceCheck.Connect()
        ChooseFirstTool()
        Dim Tool = Item("cmdBaseIdentify")
        Tool.Execute()
        Dim View = Control.FromHandle(New IntPtr(CType(Map, IActiveView).ScreenDisplay.hWnd))
        Dim From = Demo.PixelOf(3565110, 5932420), [To] = Demo.PixelOf(3565190, 5932340)
        ' Mono keeps the pressed buttons in its X11 driver: held there while the mouse moves.
        Dim Buttons = Type.GetType("System.Windows.Forms.XplatUIX11, System.Windows.Forms").GetField("MouseState", BindingFlags.NonPublic Or BindingFlags.Static)
        Cursor.Position = View.PointToScreen(New Drawing.Point(From.left, From.top))
        Buttons.SetValue(Nothing, MouseButtons.Left)
        Dim Release As New Timer With {.Interval = 50}
        AddHandler Release.Tick, Sub()
                                     Release.Stop()
                                     Cursor.Position = View.PointToScreen(New Drawing.Point([To].left, [To].top))
                                     Buttons.SetValue(Nothing, MouseButtons.None)
                                 End Sub
        Release.Start()
        ClickAt(Tool, From)
        Dim Group = IdentifyWindow().tvwIdentified.Nodes.Cast(Of TreeNode).Single()
        Assert.Equal({"1", "2"}, Group.Nodes.Cast(Of TreeNode).Select(Function(N) N.Text))
    End Sub

    ''' <summary>The hotlink tool is off while GeODin is not connected; connected, a click on B1
    ''' selects it and jumps to it in GeODin; a shift-click adding B2 asks which one to jump to.</summary>
    <Fact>
    Public Sub HotlinkClickJumpsToTheFeatureAndSeveralHitsAskWhichOne()
        Dim Tool = Item("cmdComToolHotlink")
        ' The toolbar asks the combo first; the tools follow its state.
        Assert.False(cboComTools.GetCboComTools().Enabled)
        Assert.False(CType(Tool.Command, ICommand).Enabled)
        BehindLicenceCheck.Connect()
        ChooseFirstTool()
        Assert.True(CType(Tool.Command, ICommand).Enabled)
        Tool.Execute()

        ClickAt(Tool, Feature(1))
        Assert.Equal({1}, SelectedIDs())
        Assert.EndsWith("Q.PRJ_ID = 'PRJ001' AND Q.LOCID = 1", ServerSelection())

        Dim Listed As List(Of String) = Nothing
        ModalDialogs.AnswerNext(Sub(Dialog)
                                    Dim List = CType(Dialog.Controls("lstBox"), ListBox)
                                    Listed = List.Items.Cast(Of Object).Select(Function(I) List.GetItemText(I)).ToList()
                                    List.SelectedIndex = 1
                                    CType(Dialog.Controls("btnAccept"), Button).PerformClick()
                                End Sub)
        ClickAt(Tool, Feature(2), 1)
        Assert.Equal({"1", "2"}, Listed)
        Assert.Equal({2}, SelectedIDs())
        Assert.EndsWith("Q.PRJ_ID = 'PRJ001' AND Q.LOCID = 2", ServerSelection())
    End Sub

    ''' <summary>Harmless mistakes on these paths, which the code meets without a message: a hotlink
    ''' click beside the boreholes selects and jumps to nothing; Cancel in the choice of several hits
    ''' drops them; an identify click beside them lists nothing; Jump is not offered on a layer's
    ''' node, and a double-click there jumps nowhere.</summary>
    <Fact>
    Public Sub MistakesOnHotlinkAndIdentifyJumpNowhere()
        BehindLicenceCheck.Connect()
        ChooseFirstTool()
        Dim Hotlink = Item("cmdComToolHotlink")
        Hotlink.Execute()
        ClickAt(Hotlink, EmptyPixel())
        Assert.Empty(SelectedIDs())
        Assert.Null(ServerSelection())

        ClickAt(Hotlink, Feature(1))
        ModalDialogs.Answer(DialogResult.Cancel)
        ClickAt(Hotlink, Feature(2), 1)
        Assert.Empty(SelectedIDs())
        Assert.EndsWith("Q.LOCID = 1", ServerSelection())

        Dim Identify = Item("cmdBaseIdentify")
        Identify.Execute()
        ClickAt(Identify, EmptyPixel())
        Dim Window = IdentifyWindow()
        Assert.Empty(Window.tvwIdentified.Nodes)
        Assert.Empty(Window.lvwIDNode.Items)

        Map.MapScale = 1000000
        ClickAt(Identify, Feature(2))
        Window.tvwIdentified.SelectedNode = Window.tvwIdentified.Nodes(0)
        Assert.False(JumpOffered())
        GetType(ctrBaseIdentify31).GetMethod("tvwIdentified_NodeMouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Window, {Window.tvwIdentified, New TreeNodeMouseClickEventArgs(Window.tvwIdentified.Nodes(0), MouseButtons.Left, 2, 0, 0)})
        Assert.EndsWith("Q.LOCID = 1", ServerSelection())
    End Sub
End Class
