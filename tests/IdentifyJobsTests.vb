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

    ''' <summary>As a user: Demo added in the Explorer and "Borehole" double-clicked, which adds
    ''' its layer (3 features) to the map.</summary>
    Public Sub New(Host As HostFixture)
        Me.Host = Host
        Demo = New DemoBorehole(Host)
        Layer = Demo.AddLayer()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.App.CurrentTool = Nothing
        Host.Extension.App.ComObjectReset(True)
        Demo.Dispose()
    End Sub

    Private ReadOnly Property Map As IMap
        Get
            Return CType(Host.App.Document, IMxDocument).FocusMap
        End Get
    End Property

    ''' <summary>The map view's pixel of a map point.</summary>
    Private Function PixelOf(X As Double, Y As Double) As tagRECT
        Dim Pixel As New tagRECT, At As New Envelope
        At.PutCoords(X, Y, X, Y)
        CType(Map, IActiveView).ScreenDisplay.DisplayTransformation.TransformRect(At, Pixel, 0)
        Return Pixel
    End Function

    Private Shared Sub ConnectBehindLicenceCheck()
        GetType(ocGeODinApplication).GetField("Prog", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Activator.CreateInstance(ocGeODinApplication.getProgType()))
        XtnBase.State.Activate(DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected)
    End Sub

    Private Shared Function ComboHook() As ArcMap.HostComboBoxHook
        Return CType(GetType(cboComTools).GetField("m_CboHook", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(cboComTools.GetCboComTools()), ArcMap.HostComboBoxHook)
    End Function

    <Fact>
    Public Sub ClickOnABoreholeIdentifiesItAndRunsTheChosenTool()
        Dim Selected = ComboHook().Selected
        Try
            ConnectBehindLicenceCheck()
            Dim Item = Host.App.Document.CommandBars.Find("ArcMapClassGeODin.cmdBaseIdentify")
            Dim Tool = CType(CType(Item, ArcMap.HostCommandItem).Command, ITool)
            ' The first tool of the toolbar combo, "Select Object in GeODin", a hotlink.
            ' The toolbar asks the combo whether it is enabled; that fills its list.
            cboComTools.GetCboComTools().Enabled.ToString()
            ComboHook().UserSelect(0)

            Item.Execute()
            Dim Feature = Layer.FeatureClass.Search(Nothing, False).NextFeature()
            Dim P As IPoint = Feature.Shape
            Dim Pixel = PixelOf(P.X, P.Y)
            Tool.OnMouseDown(1, 0, Pixel.left, Pixel.top)
            Tool.OnMouseUp(1, 0, Pixel.left, Pixel.top)

            Dim Window = CType(Host.App, IDockableWindowManager).GetDockableWindow(New UID With {.Value = "{5e0d1658-c7f0-4290-b789-1b9f8e7f818e}"})
            Dim Tree = CType(Window.UserData, ctrBaseIdentify31).tvwIdentified
            Assert.Equal("Borehole (Harbour extension)", Tree.Nodes.Cast(Of TreeNode).Single().Text)
            Assert.Equal(Feature.OID, CType(CType(Tree.Nodes(0).Nodes.Cast(Of TreeNode).Single().Tag, IRowIdentifyObject).Row, ESRI.ArcGIS.Geodatabase.IFeature).OID)
            Assert.True(CType(Window.UserData, Control).Enabled)
        Finally
            If Selected <> -1 Then ComboHook().Select(Selected)
        End Try
    End Sub
    Private Function Feature(OID As Integer) As ESRI.ArcGIS.Geodatabase.IFeature
        Return Layer.FeatureClass.GetFeature(OID)
    End Function

    Private Function SelectedIDs() As Integer()
        Return CType(CType(Layer, IFeatureSelection).SelectionSet, ESRI.ArcGIS.Geodatabase.SelectionSet).IDs.ToArray()
    End Function

    ''' <summary>A click of the left button (Shift 1: with the shift key) at the feature.</summary>
    Private Sub ClickAt(Tool As ITool, Feature As ESRI.ArcGIS.Geodatabase.IFeature, Optional Shift As Integer = 0)
        Dim P As IPoint = Feature.Shape
        Dim Pixel = PixelOf(P.X, P.Y)
        Tool.OnMouseDown(1, Shift, Pixel.left, Pixel.top)
        Tool.OnMouseUp(1, Shift, Pixel.left, Pixel.top)
    End Sub

    ''' <summary>What the GeODin server stand-in has selected (its SQL).</summary>
    Private Shared Function ServerSelection() As String
        Dim Prog = GetType(ocGeODinApplication).GetField("Prog", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Return CStr(Prog.GetType().GetField("m_Selection", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Prog))
    End Function

    ''' <summary>J30: the hotlink tool is off while GeODin is not connected; connected, a click on B1
    ''' selects it and jumps to it in GeODin; a shift-click adding B2 asks which one to jump to.</summary>
    <Fact>
    Public Sub HotlinkClickJumpsToTheFeatureAndSeveralHitsAskWhichOne()
        Dim Selected = ComboHook().Selected
        Dim Item = Host.App.Document.CommandBars.Find("ArcMapClassGeODin.cmdComToolHotlink")
        Dim Tool = CType(CType(Item, ArcMap.HostCommandItem).Command, ITool)
        Try
            Assert.False(CType(Tool, ICommand).Enabled)
            ConnectBehindLicenceCheck()
            cboComTools.GetCboComTools().Enabled.ToString()
            ComboHook().UserSelect(0)
            Assert.True(CType(Tool, ICommand).Enabled)
            Item.Execute()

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
        Finally
            If Selected <> -1 Then ComboHook().Select(Selected)
        End Try
    End Sub
End Class
