Imports System.IO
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

''' <summary>
''' The GeODin tools of the toolbar (combo box cboComTools, layout, selection), on a GeODin layer
''' made from the demo database through the Explorer. Jobs behind the licence check start behind it.
''' </summary>
<Collection("Host")>
Public Class ComToolJobsTests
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
        Host.Extension.App.ComObjectReset(True)
        Demo.Dispose()
    End Sub

#Region "Helpers"

    Private Function Item(Name As String) As ArcMap.HostCommandItem
        Return CType(Host.App.Document.CommandBars.Find("ArcMapClassGeODin." & Name), ArcMap.HostCommandItem)
    End Function

    Private ReadOnly Property Map As IMap
        Get
            Return CType(Host.App.Document, IMxDocument).FocusMap
        End Get
    End Property

    ''' <summary>As a user selects: the host's Select Features tool dragged over the map, across a
    ''' box around B1 and B2 (or only B1).</summary>
    Private Sub SelectBoreholes(Optional Both As Boolean = True)
        Dim Tool = CType(Host.App.Document.CommandBars.Find("esriArcMapUI.SelectFeaturesTool"), ArcMap.HostCommandItem)
        Dim From = Demo.PixelOf(3565100, 5932420), [To] = Demo.PixelOf(3565200, If(Both, 5932340, 5932400))
        Tool.Execute()
        CType(Tool.Command, ITool).OnMouseDown(1, 0, From.left, From.top)
        CType(Tool.Command, ITool).OnMouseUp(1, 0, [To].left, [To].top)
    End Sub

    ''' <summary>Chooses a tool in the toolbar combo by its text; returns the choice before.</summary>
    Private Function Choose(Text As String) As Object
        Dim Before = ArcMapClassGeODin.GeODinXtn.ocSettings.GetProperty("comToolDescSelected")
        Dim Combo = Item("cboComTools")
        CType(Combo.Command, cboComTools).Enabled.ToString()
        Combo.ComboHook.UserSelect(Combo.ComboHook.Texts.IndexOf(Text))
        Return Before
    End Function

#End Region

    ''' <summary>The combo box lists the GeODin tools and keeps the choice; the layout button
    ''' picks a .glo file for it. Without a connection both are disabled.</summary>
    <Fact>
    Public Sub ToolComboListsTheToolsKeepsTheChoiceAndTheLayoutButtonPicksALayout()
        Dim Combo = Item("cboComTools")
        Dim Tools = CType(Combo.Command, cboComTools)
        Dim Layout = Item("cmdComToolLayout")
        Dim Glo = Path.Combine(Path.GetTempPath(), "ComToolJobsTests_" & Path.GetRandomFileName() & ".glo")
        File.WriteAllText(Glo, "")
        Dim Before = ArcMapClassGeODin.GeODinXtn.ocSettings.GetProperty("comToolDescSelected")
        Try
            Assert.False(Tools.Enabled)
            Assert.False(CType(Layout.Command, cmdComToolLayout).Enabled)

            BehindLicenceCheck.Connect()
            Assert.True(Tools.Enabled)
            Assert.Equal(9, Combo.ComboHook.Texts.Count)
            Assert.Contains("Show Graphic as Picture", Combo.ComboHook.Texts)
            Combo.ComboHook.UserSelect(Combo.ComboHook.Texts.IndexOf("Show Graphic as Picture"))
            Assert.Equal(22, CInt(ArcMapClassGeODin.GeODinXtn.ocSettings.GetProperty("comToolDescSelected")))
            Assert.True(CType(Layout.Command, cmdComToolLayout).Enabled)

            ModalDialogs.AnswerNext(ModalDialogs.FileName(Glo))
            Layout.Execute()
            Assert.Equal(Glo, Tools.SelectedTool.Layout)
            Assert.Equal(0S, Tools.SelectedTool.GloExclamation)
        Finally
            Tools.SelectedTool.Layout = ""
            ArcMapClassGeODin.GeODinXtn.ocSettings.SetProperty("comToolDescSelected", Before)
            File.Delete(Glo)
        End Try
    End Sub

    ''' <summary>"Place Graphic on Map" on B1 and B2 selected with the Select Features tool:
    ''' after the tool's dialog, the pictures GeODin drew for them are placed in a graphics layer of
    ''' the map, and the map view draws them.
    ''' Without a connection the selection tool is disabled.</summary>
    <Fact>
    Public Sub SelectionToolPlacesGeODinPicturesOfTheSelectedFeaturesOnTheMap()
        Dim Selection = Item("cmdComToolSelection")
        ' The toolbar asks the combo first, then the button.
        Assert.False(CType(Item("cboComTools").Command, cboComTools).Enabled)
        Assert.False(CType(Selection.Command, ICommand).Enabled)
        BehindLicenceCheck.Connect()
        Dim Before = Choose("Place Graphic on Map")
        Dim Graphics = CType(Map.BasicGraphicsLayer, ICompositeGraphicsLayer2)
        Dim Glo = Path.Combine(Path.GetTempPath(), "ComToolJobsTests_" & Path.GetRandomFileName() & ".glo")
        File.WriteAllText(Glo, "")
        Try
            Assert.True(CType(Selection.Command, ICommand).Enabled)
            SelectBoreholes()
            ' The user types a layer name and a layout file, leaving each field.
            ModalDialogs.AnswerNext(Sub(Dialog)
                                        Dim Type = Sub(Name As String, Text As String)
                                                       Dim Box = Dialog.Controls.Find(Name, True)(0)
                                                       Box.Focus()
                                                       Box.Text = Text
                                                   End Sub
                                        Type("txtLyrName", "Boreholes")
                                        Type("txtGloFile", Glo)
                                        Type("txtGlxScale", "0")
                                        CType(Dialog.Controls.Find("btnAccept", True)(0), Button).PerformClick()
                                        Dialog.Close()
                                    End Sub)
            Selection.Execute()
            Dim Pictures = CType(Graphics.FindLayer("Boreholes"), CompositeGraphicsLayer).Elements.Cast(Of EmfPictureElement).ToList()
            Assert.Equal(2, Pictures.Count)
            Assert.All(Pictures, Sub(P) Assert.True(File.Exists(P.PicturePath)))
            Assert.Contains(3565120.5, Pictures.Select(Function(P) P.Geometry.Envelope.XMin))
            ' Zoomed to them, the map view draws each picture in its place: GeODin's brown bar at its right.
            CType(Map, IActiveView).Extent = CType(Graphics.FindLayer("Boreholes"), ESRI.ArcGIS.Geodatabase.IGeoDataset).Extent
            Dim Size = ArcMap.HostApplication.Doc.Map.DeviceSize()
            Using View As New Drawing.Bitmap(Size.Width, Size.Height), Canvas = Drawing.Graphics.FromImage(View)
                ArcMap.HostApplication.Doc.Map.Draw(Canvas)
                For Each P In Pictures
                    Dim Box = P.Geometry.Envelope
                    Dim Bar = Demo.PixelOf(Box.XMin + Box.Width * 275 / 320, Box.YMax - Box.Height * 120 / 240)
                    Assert.Equal(Drawing.Color.SaddleBrown.ToArgb(), View.GetPixel(Bar.left, Bar.top).ToArgb())
                Next
            End Using
        Finally
            Graphics.DeleteLayer("Boreholes")
            File.Delete(Glo)
            ArcMapClassGeODin.GeODinXtn.ocSettings.SetProperty("comToolDescSelected", Before)
        End Try
    End Sub

    ''' <summary>With "Show Graphic as Picture" chosen, a hotlink click on B1 shows the picture
    ''' window with B1 listed and GeODin's picture of it; its command hides and shows the window.</summary>
    <Fact>
    Public Sub PictureWindowShowsGeODinsPictureOfTheClickedFeatureAndItsCommandTogglesIt()
        Dim Toggle = Item("OxFrmComToolPictureCommand")
        Dim Window = CType(CType(Host.App, IDockableWindowManager).GetDockableWindow(New UID With {.Value = "{622bb91c-b846-4577-b4de-dd41e45fae8c}"}), ArcMap.HostDockableWindow)
        BehindLicenceCheck.Connect()
        Dim Before = Choose("Show Graphic as Picture")
        Dim Tool = cboComTools.GetCboComTools().SelectedTool
        Dim Glo = Path.Combine(Path.GetTempPath(), "ComToolJobsTests_" & Path.GetRandomFileName() & ".glo")
        File.WriteAllText(Glo, "")
        Try
            Tool.Layout = Glo
            Assert.True(CType(Toggle.Command, ICommand).Enabled)
            ' A click at B1 with the hotlink tool, as a user shows a feature's picture.
            Dim Hotlink = Item("cmdComToolHotlink")
            Hotlink.Execute()
            Dim B1 As IPoint = Layer.FeatureClass.GetFeature(1).Shape
            Dim Pixel = Demo.PixelOf(B1.X, B1.Y)
            CType(Hotlink.Command, ITool).OnMouseDown(1, 0, Pixel.left, Pixel.top)
            CType(Hotlink.Command, ITool).OnMouseUp(1, 0, Pixel.left, Pixel.top)

            Assert.True(Window.IsVisible())
            Dim Picture = CType(Window.Content, OxComToolFrmPicture)
            Assert.Equal(1, Picture.lstBox.Items.Count)
            Assert.Equal(320, Picture.picBox.Image.Width)
            Toggle.Execute()
            Assert.False(Window.IsVisible())
            Toggle.Execute()
            Assert.True(Window.IsVisible())
        Finally
            Window.Show(False)
            Host.App.CurrentTool = Nothing
            Tool.Layout = ""
            ArcMapClassGeODin.GeODinXtn.ocSettings.SetProperty("comToolDescSelected", Before)
            File.Delete(Glo)
        End Try
    End Sub

    ''' <summary>The selection tool's messages for harmless mistakes: nothing selected on the
    ''' GeODin layer, a cross section of one feature; with no GeODin layer in the map it is disabled.</summary>
    <Fact>
    Public Sub SelectionToolTellsOfMissingSelectionAndIsDisabledWithoutAGeODinLayer()
        Dim Selection = Item("cmdComToolSelection")
        BehindLicenceCheck.Connect()
        Dim Before = Choose("Select Objects in GeODin")
        Try
            Dim Texts = ModalDialogs.Answer(DialogResult.OK)
            Selection.Execute()
            Assert.Contains("No GeODin objects are selected on the map.", Texts)

            Choose("Cross Section")
            SelectBoreholes(False)
            Texts = ModalDialogs.Answer(DialogResult.OK)
            Selection.Execute()
            Assert.Contains("A cross section needs at least two selected objects.", Texts)

            ' The toolbar asks the combo first, then the button.
            Map.DeleteLayer(Layer)
            Assert.False(CType(Item("cboComTools").Command, cboComTools).Enabled)
            Assert.False(CType(Selection.Command, ICommand).Enabled)
        Finally
            ArcMapClassGeODin.GeODinXtn.ocSettings.SetProperty("comToolDescSelected", Before)
        End Try
    End Sub

End Class
