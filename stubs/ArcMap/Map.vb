' Stands in for ArcMap's map and its view (esriCarto.Map with its screen display and display
' transformation): a list of layers, an extent, a spatial reference, a graphics layer, and the
' conversion between the map view's pixels (96 per inch) and map units (taken as meters). The view
' draws point layers and the pictures placed in the graphics layer and its sub layers.
Imports System.Drawing
Imports Point = System.Drawing.Point
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Class HostMap
    Implements IMap, IActiveView, IActiveViewEvents_Event, IMapAdmin2, IMapGeographicTransformations, IScreenDisplay, IDisplayTransformation

    ''' <summary>
    ''' Map units are always taken as meters, whatever the spatial reference, so scales and pixel
    ''' sizes here do not match ArcObjects for maps in degrees or feet, where ArcObjects converts
    ''' through the map's units.
    ''' </summary>
    Private Const MetersPerPixel As Double = 0.0254 / 96
    Friend ReadOnly LayerList As New List(Of ILayer)
    Private ReadOnly m_extent As New Envelope()
    Private ReadOnly m_graphics As New CompositeGraphicsLayer()
    Private ReadOnly m_transformations As New GeoTransformationOperationSet()
    Private m_symbol As ISymbol

    Public Event ViewRefreshed As IActiveViewEvents_ViewRefreshedEventHandler Implements IActiveViewEvents_Event.ViewRefreshed
    Public Event ItemAdded As IActiveViewEvents_ItemAddedEventHandler Implements IActiveViewEvents_Event.ItemAdded
    Public Event ItemDeleted As IActiveViewEvents_ItemDeletedEventHandler Implements IActiveViewEvents_Event.ItemDeleted
    Public Event ItemReordered As IActiveViewEvents_ItemReorderedEventHandler Implements IActiveViewEvents_Event.ItemReordered
    Public Event ContentsChanged As IActiveViewEvents_ContentsChangedEventHandler Implements IActiveViewEvents_Event.ContentsChanged

    Public Sub New()
        m_extent.PutCoords(0, 0, 1000, 1000)
    End Sub

    Public Property Name As String = "Layers" Implements IMap.Name
    Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference
    ''' <summary>
    ''' Only stored: nothing in this class reads it, unlike ArcObjects, where a reference scale
    ''' makes symbols grow and shrink with the map scale.
    ''' </summary>
    Public Property ReferenceScale As Double Implements IDisplayTransformation.ReferenceScale

#Region "Layers"

    Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
        Get
            Return LayerList.Count
        End Get
    End Property

    ''' <summary>All layers, or with a uid (the code asks only for IGeoFeatureLayer) the feature layers.</summary>
    Public ReadOnly Property Layers(Optional uid As UID = Nothing, Optional recursive As Boolean = False) As IEnumLayer Implements IMap.Layers
        Get
            ' The uid's value and recursive are both ignored: any uid gives every feature layer
            ' and group layers are never entered, whereas ArcObjects filters by the interface the
            ' uid names and, with recursive, also lists layers inside group layers.
            Return New HostEnumLayer(LayerList.FindAll(Function(l) uid Is Nothing OrElse TypeOf l Is IFeatureLayer))
        End Get
    End Property

    ''' <summary>Adds a layer on top; the first layer with an extent gives the map its extent and
    ''' spatial reference.</summary>
    Public Sub AddLayer(Layer As ILayer) Implements IMap.AddLayer
        LayerList.Insert(0, Layer)
        If SpatialReference Is Nothing Then SpatialReference = Layer.SpatialReference
        If LayerList.Count = 1 Then ZoomToFull()
        RaiseEvent ItemAdded(Layer)
        Refresh()
    End Sub

    Public Sub DeleteLayer(Layer As ILayer) Implements IMap.DeleteLayer
        LayerList.Remove(Layer)
        RaiseEvent ItemDeleted(Layer)
        Refresh()
    End Sub

    Public ReadOnly Property BasicGraphicsLayer As IGraphicsLayer Implements IMap.BasicGraphicsLayer
        Get
            Return m_graphics
        End Get
    End Property

    ''' <summary>Selects, in each selectable feature layer, the features whose envelope meets the
    ''' shape's envelope widened by the search tolerance; a new selection replaces the old.</summary>
    Public Sub SelectByShape(Shape As IGeometry, env As ISelectionEnvironment, justOne As Boolean) Implements IMap.SelectByShape
        ' Features are matched by envelope only, not by the shape itself as in ArcObjects, so a
        ' feature inside a polygon's bounding box but outside the polygon is still selected.
        Dim area As IEnvelope = Shape.Envelope
        Dim tolerance As Double = If(env Is Nothing, 0, env.SearchTolerance * PixelSize())
        area.PutCoords(area.XMin - tolerance, area.YMin - tolerance, area.XMax + tolerance, area.YMax + tolerance)
        For Each layer As ILayer In LayerList
            Dim fl As IFeatureLayer = TryCast(layer, IFeatureLayer)
            If fl Is Nothing OrElse Not fl.Selectable OrElse Not layer.Visible Then Continue For
            Dim selection As IFeatureSelection = CType(fl, IFeatureSelection)
            ' Only a new selection clears the old one; every other combination method just adds
            ' the found features, whereas ArcObjects removes them for subtract and keeps only the
            ' overlap for and.
            If env Is Nothing OrElse env.CombinationMethod = esriSelectionResultEnum.esriSelectionResultNew Then selection.Clear()
            Dim found As IArray = CType(fl, IIdentify).Identify(area)
            For i As Integer = 0 To If(found Is Nothing, 0, If(justOne, 1, found.Count)) - 1
                selection.Add(CType(CType(found.Element(i), IRowIdentifyObject).Row, IFeature))
            Next
        Next
        Refresh()
    End Sub

    ''' <summary>Layers that used the old feature class now use the new one.</summary>
    Public Sub FireChangeFeatureClass(oldClass As IFeatureClass, newClass As IFeatureClass) Implements IMapAdmin2.FireChangeFeatureClass
        For Each layer As IFeatureLayer In LayerList.FindAll(Function(l) TypeOf l Is IFeatureLayer AndAlso CType(l, IFeatureLayer).FeatureClass Is oldClass)
            layer.FeatureClass = newClass
        Next
    End Sub

    Public ReadOnly Property GeographicTransformations As IGeoTransformationOperationSet Implements IMapGeographicTransformations.GeographicTransformations
        Get
            Return m_transformations
        End Get
    End Property

#End Region

#Region "View"

    ''' <summary>Shows all feature layers' features.</summary>
    Public Sub ZoomToFull()
        Dim full As New Envelope()
        For Each fl As IFeatureLayer In LayerList.FindAll(Function(l) TypeOf l Is IFeatureLayer AndAlso CType(l, IFeatureLayer).FeatureClass IsNot Nothing)
            Dim cursor As IFeatureCursor = fl.FeatureClass.Search(Nothing, False)
            Dim f As IFeature = cursor.NextFeature()
            While f IsNot Nothing
                If f.Shape IsNot Nothing AndAlso Not f.Shape.IsEmpty Then full.Union(f.Shape.Envelope)
                f = cursor.NextFeature()
            End While
        Next
        If full.IsEmpty Then Return
        Dim margin As Double = Math.Max(Math.Max(full.Width, full.Height) * 0.05, 1)
        m_extent.PutCoords(full.XMin - margin, full.YMin - margin, full.XMax + margin, full.YMax + margin)
        Refresh()
    End Sub

    Friend Function DeviceSize() As Size
        If HostApplication.Window Is Nothing Then Return New Size(800, 600)
        Dim s As Size = HostApplication.Window.MapView.ClientSize
        Return New Size(Math.Max(s.Width, 1), Math.Max(s.Height, 1))
    End Function

    ''' <summary>Map units per pixel: the extent fits the view, keeping its center.</summary>
    Friend Function PixelSize() As Double
        Dim s As Size = DeviceSize()
        Return Math.Max(m_extent.Width / s.Width, m_extent.Height / s.Height)
    End Function

    ''' <summary>The extent as the view shows it (the set extent widened to the view's shape).</summary>
    Public Property Extent As IEnvelope Implements IActiveView.Extent
        Get
            Dim s As Size = DeviceSize(), r As Double = PixelSize()
            Dim cx As Double = (m_extent.XMin + m_extent.XMax) / 2, cy As Double = (m_extent.YMin + m_extent.YMax) / 2
            Dim visible As New Envelope()
            visible.PutCoords(cx - r * s.Width / 2, cy - r * s.Height / 2, cx + r * s.Width / 2, cy + r * s.Height / 2)
            visible.SpatialReference = SpatialReference
            Return visible
        End Get
        Set(value As IEnvelope)
            m_extent.PutCoords(value.XMin, value.YMin, value.XMax, value.YMax)
        End Set
    End Property

    Public ReadOnly Property VisibleBounds As IEnvelope Implements IDisplayTransformation.VisibleBounds
        Get
            Return Extent
        End Get
    End Property

    ''' <summary>The scale of the view: map units (meters) per pixel over a pixel's size; setting it
    ''' zooms about the center.</summary>
    Public Property MapScale As Double Implements IMap.MapScale
        Get
            Return PixelSize() / MetersPerPixel
        End Get
        Set(value As Double)
            Dim s As Size = DeviceSize(), r As Double = value * MetersPerPixel
            Dim cx As Double = (m_extent.XMin + m_extent.XMax) / 2, cy As Double = (m_extent.YMin + m_extent.YMax) / 2
            m_extent.PutCoords(cx - r * s.Width / 2, cy - r * s.Height / 2, cx + r * s.Width / 2, cy + r * s.Height / 2)
        End Set
    End Property

    Public ReadOnly Property FocusMap As IMap Implements IActiveView.FocusMap
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
        Get
            Return Me
        End Get
    End Property

    Public Sub Refresh() Implements IActiveView.Refresh
        If HostApplication.Window IsNot Nothing Then HostApplication.Window.MapView.Invalidate()
        RaiseEvent ViewRefreshed(Me, esriViewDrawPhase.esriViewGeography, Nothing, Nothing)
    End Sub

    Public Sub PartialRefresh(phase As esriViewDrawPhase, data As Object, envelope As IEnvelope) Implements IActiveView.PartialRefresh
        If HostApplication.Window IsNot Nothing Then HostApplication.Window.MapView.Invalidate()
        RaiseEvent ViewRefreshed(Me, phase, data, envelope)
    End Sub

    ''' <summary>Draws the visible graphics layers' pictures, each in its envelope, and over them the
    ''' visible point layers as small circles, selected features in red.</summary>
    Friend Sub Draw(g As Graphics)
        For Each layer As CompositeGraphicsLayer In m_graphics.SubLayers.Concat({m_graphics}).Where(Function(l) l.Visible)
            For Each picture As EmfPictureElement In layer.Elements.OfType(Of EmfPictureElement)().Where(Function(p) p.PicturePath IsNot Nothing AndAlso p.Geometry IsNot Nothing)
                Dim box As IEnvelope = picture.Geometry.Envelope
                Dim topLeft As Point = FromMapPoint(New ESRI.ArcGIS.Geometry.Point With {.X = box.XMin, .Y = box.YMax})
                Dim bottomRight As Point = FromMapPoint(New ESRI.ArcGIS.Geometry.Point With {.X = box.XMax, .Y = box.YMin})
                Using image As Image = Image.FromFile(picture.PicturePath)
                    g.DrawImage(image, Rectangle.FromLTRB(topLeft.X, topLeft.Y, bottomRight.X, bottomRight.Y))
                End Using
            Next
        Next
        For i As Integer = LayerList.Count - 1 To 0 Step -1
            Dim fl As IFeatureLayer = TryCast(LayerList(i), IFeatureLayer)
            If fl Is Nothing OrElse fl.FeatureClass Is Nothing OrElse Not fl.Visible Then Continue For
            Dim selected As SelectionSet = TryCast(CType(fl, IFeatureSelection).SelectionSet, SelectionSet)
            Dim cursor As IFeatureCursor = fl.FeatureClass.Search(Nothing, False)
            Dim f As IFeature = cursor.NextFeature()
            While f IsNot Nothing
                Dim p As IPoint = TryCast(f.Shape, IPoint)
                Dim marked As Boolean = selected IsNot Nothing AndAlso selected.IDs.Contains(f.OID)
                If p IsNot Nothing AndAlso Not p.IsEmpty Then DrawCircle(g, p, If(marked, Brushes.Red, Brushes.SeaGreen))
                f = cursor.NextFeature()
            End While
        Next
        Dim e As IEnvelope = Extent
        g.DrawString(String.Format("Extent {0:0.##} {1:0.##} - {2:0.##} {3:0.##}   1:{4:0}", e.XMin, e.YMin, e.XMax, e.YMax, MapScale), SystemFonts.DefaultFont, Brushes.DimGray, 2, 2)
    End Sub

    Private Sub DrawCircle(g As Graphics, p As IPoint, brush As Brush)
        Dim d As Point = FromMapPoint(p)
        g.FillEllipse(brush, d.X - 4, d.Y - 4, 8, 8)
        g.DrawEllipse(Pens.Black, d.X - 4, d.Y - 4, 8, 8)
    End Sub

#End Region

#Region "Screen display and transformation"

    Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IDisplay.DisplayTransformation
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property hDC As Integer Implements IDisplay.hDC
        Get
            ' Always 0: this stub never draws through a device context, unlike ArcObjects, where
            ' this is the display's device context while drawing.
            Return 0
        End Get
    End Property

    Public ReadOnly Property hWnd As Integer Implements IScreenDisplay.hWnd
        Get
            Return If(HostApplication.Window Is Nothing, 0, HostApplication.Window.MapView.Handle.ToInt32())
        End Get
    End Property

    ''' <summary>
    ''' Empty here, as is FinishDrawing: the Draw methods paint straight onto the map view at once,
    ''' whereas in ArcObjects drawing must happen between StartDrawing and FinishDrawing on the
    ''' given device context.
    ''' </summary>
    Public Sub StartDrawing(hDC As Integer, cacheID As Short) Implements IDisplay.StartDrawing
    End Sub

    Public Sub FinishDrawing() Implements IDisplay.FinishDrawing
    End Sub

    Public Sub SetSymbol(sym As ISymbol) Implements IDisplay.SetSymbol
        m_symbol = sym
    End Sub

    Public Sub DrawPoint(Geometry As IGeometry) Implements IDisplay.DrawPoint
        DrawShape(Geometry, False)
    End Sub

    Public Sub DrawMultipoint(Geometry As IGeometry) Implements IDisplay.DrawMultipoint
        DrawShape(Geometry, False)
    End Sub

    Public Sub DrawPolyline(Geometry As IGeometry) Implements IDisplay.DrawPolyline
        DrawShape(Geometry, True)
    End Sub

    ''' <summary>
    ''' Polygons are drawn only as lines through their vertices and never filled, unlike ArcObjects,
    ''' which fills them with the current fill symbol.
    ''' </summary>
    Public Sub DrawPolygon(Geometry As IGeometry) Implements IDisplay.DrawPolygon
        DrawShape(Geometry, True)
    End Sub

    ''' <summary>Draws straight onto the map view in the symbol's color: points as circles, lines
    ''' and polygons through their vertices.</summary>
    Private Sub DrawShape(shape As IGeometry, connect As Boolean)
        ' Only the symbol's color is used: marker size and style, line width and fill patterns are
        ' ignored, and points are always plain circles, unlike ArcObjects, which draws with the
        ' whole symbol.
        If HostApplication.Window Is Nothing OrElse shape Is Nothing Then Return
        Dim color As IColor = Nothing
        If TypeOf m_symbol Is IMarkerSymbol Then color = CType(m_symbol, IMarkerSymbol).Color
        If TypeOf m_symbol Is ILineSymbol Then color = CType(m_symbol, ILineSymbol).Color
        If TypeOf m_symbol Is IFillSymbol Then color = CType(m_symbol, IFillSymbol).Color
        Dim c As Color = If(color Is Nothing, Drawing.Color.Cyan, ColorTranslator.FromOle(color.RGB))
        Using g As Graphics = HostApplication.Window.MapView.CreateGraphics(), brush As New SolidBrush(c), pen As New Pen(c, 2)
            Dim points As New List(Of Point)
            If TypeOf shape Is IPoint Then points.Add(FromMapPoint(CType(shape, IPoint)))
            If TypeOf shape Is IPointCollection Then
                Dim pc As IPointCollection = CType(shape, IPointCollection)
                For i As Integer = 0 To pc.PointCount - 1
                    points.Add(FromMapPoint(pc.Point(i)))
                Next
            End If
            If connect AndAlso points.Count > 1 Then
                g.DrawLines(pen, points.ToArray())
            Else
                points.ForEach(Sub(d) g.FillEllipse(brush, d.X - 5, d.Y - 5, 10, 10))
            End If
        End Using
    End Sub

    Public Sub Invalidate(rect As IEnvelope, [erase] As Boolean, cacheIndex As Short) Implements IScreenDisplay.Invalidate
        If HostApplication.Window IsNot Nothing Then HostApplication.Window.MapView.Invalidate()
    End Sub

    Public ReadOnly Property DeviceFrame As tagRECT Implements IDisplayTransformation.DeviceFrame
        Get
            Dim s As Size = DeviceSize()
            Return New tagRECT With {.right = s.Width, .bottom = s.Height}
        End Get
    End Property

    Public ReadOnly Property ScaleRatio As Double Implements IDisplayTransformation.ScaleRatio
        Get
            Return MapScale
        End Get
    End Property

    ''' <summary>Points (1/72 inch on screen) to map units at the current scale.</summary>
    Public Function FromPoints(pointDistance As Double) As Double Implements IDisplayTransformation.FromPoints
        Return pointDistance / 72 * 0.0254 * MapScale
    End Function

    Public Function ToPoints(mapDistance As Double) As Double Implements IDisplayTransformation.ToPoints
        Return mapDistance / (0.0254 * MapScale) * 72
    End Function

    Public Function ToMapPoint(X As Integer, Y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
        Dim e As IEnvelope = Extent, r As Double = PixelSize()
        Dim p As New ESRI.ArcGIS.Geometry.Point()
        p.PutCoords(e.XMin + X * r, e.YMax - Y * r)
        p.SpatialReference = SpatialReference
        Return p
    End Function

    Friend Function FromMapPoint(p As IPoint) As Point
        Dim e As IEnvelope = Extent, r As Double = PixelSize()
        Return New Point(CInt((p.X - e.XMin) / r), CInt((e.YMax - p.Y) / r))
    End Function

    ''' <summary>Device rectangle to map envelope (with esriTransformToMap), else map to device.</summary>
    Public Sub TransformRect(mapRect As IEnvelope, ByRef deviceRect As tagRECT, transformFlags As Integer) Implements IDisplayTransformation.TransformRect
        If (transformFlags And esriScreenTransformationEnum.esriTransformToMap) <> 0 Then
            Dim p1 As IPoint = ToMapPoint(deviceRect.left, deviceRect.bottom), p2 As IPoint = ToMapPoint(deviceRect.right, deviceRect.top)
            mapRect.PutCoords(p1.X, p1.Y, p2.X, p2.Y)
        Else
            Dim p1 As New ESRI.ArcGIS.Geometry.Point(), p2 As New ESRI.ArcGIS.Geometry.Point()
            p1.PutCoords(mapRect.XMin, mapRect.YMax)
            p2.PutCoords(mapRect.XMax, mapRect.YMin)
            Dim d1 As Point = FromMapPoint(p1), d2 As Point = FromMapPoint(p2)
            deviceRect = New tagRECT With {.left = d1.X, .top = d1.Y, .right = d2.X, .bottom = d2.Y}
        End If
    End Sub

#End Region

End Class

Public Class HostEnumLayer
    Implements IEnumLayer

    Private ReadOnly m_layers As List(Of ILayer)
    Private m_next As Integer

    Public Sub New(layers As List(Of ILayer))
        m_layers = layers
    End Sub

    Public Function [Next]() As ILayer Implements IEnumLayer.Next
        If m_next >= m_layers.Count Then Return Nothing
        m_next += 1
        Return m_layers(m_next - 1)
    End Function

    Public Sub Reset() Implements IEnumLayer.Reset
        m_next = 0
    End Sub
End Class
