' Shared helpers for an ArcObjects active view: highlighting a geometry, zooming or panning to it,
' and listing a feature's fields. Flash draws the geometry together with a crosshair built by
' CrosshairLines, all with the NotXOr raster op. Each cycle therefore draws every shape twice,
' once to show it and once to erase it, pausing in between. Sizes move between map units and
' points through the display transformation, ToPoints in Flash and FromPoints in CrosshairLines.
' ZoomTo and PanTo reset the view extent and refresh it. FieldValueList returns name/value pairs,
' with geometry fields shown as their geometry type.
Imports AO = ESRI.ArcGIS
Imports Drametix.GeODinXtn
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

Public Class aoFeature
    ''' <summary>
    ''' Rejects a Nothing feature and passes its Shape to the geometry overload.
    ''' </summary>
    Public Shared Sub Flash(ByVal aFeature As AO.Geodatabase.IFeature,
                            ByVal aActiveView As IActiveView,
                            Optional ByVal color As IRgbColor = Nothing,
                            Optional ByVal delay As Integer = 250,
                            Optional ByVal times As Integer = 3)

        If aFeature Is Nothing Then
            Throw New ArgumentException("Argument «aFeature» is Nothing", "aFeature")
        End If

        Flash(aFeature.Shape, aActiveView, color, delay, times)

    End Sub
    Public Shared Sub Flash(ByVal aGeometry As IGeometry, ByVal aActiveView As IActiveView, Optional ByVal color As IRgbColor = Nothing, Optional ByVal delay As Integer = 250, Optional ByVal times As Integer = 3)

        If aGeometry Is Nothing Then
            Throw New ArgumentException("Argument «aGeometry» is Nothing", "aGeometry")
        End If
        If aActiveView Is Nothing Then
            Throw New ArgumentException("Argument «aActiveView» is Nothing", "aActiveView")
        End If

        If color Is Nothing Then
            color = New RgbColor
            ' When no color is given, the default comes from VB's RGB function, which packs R +
            ' G*256 + B*65536.
            color.RGB = RGB(215, 160, 140)
        End If

        Dim aDisplay As IDisplay = aActiveView.ScreenDisplay

        'scale factor in pixel resolution (just in case)
        Dim fwidth, fheight, dScaleFactor As Double
        ' With no reference scale, symbols keep their nominal size. Otherwise they scale by
        ' ScaleRatio/ReferenceScale: at a scale of 5000 with a reference of 10000 the factor is
        ' 0.5, so the crosshair is 0.5 wide and point markers are 6.
        If aDisplay.DisplayTransformation.ReferenceScale = 0 Then
            dScaleFactor = 1
        Else
            dScaleFactor = aDisplay.DisplayTransformation.ScaleRatio / aDisplay.DisplayTransformation.ReferenceScale
        End If

        'start drawing
        aDisplay.StartDrawing(aDisplay.hDC, -1)

        'symbol for the crosshair lines
        Dim csl As New SimpleLineSymbol
        csl.Width = dScaleFactor * 1
        csl.Color = color
        Dim csym As ISymbol = TryCast(csl, ISymbol)
        ' NotXOr inverts the pixels under the pen, so drawing the same shape a second time
        ' restores the screen. This is why every loop below draws each shape exactly twice per
        ' cycle.
        csym.ROP2 = esriRasterOpCode.esriROPNotXOrPen

        Dim pLineHorizontal1 As IPolyline,
            pLineHorizontal2 As IPolyline, pLineVertical1 As IPolyline,
            pLineVertical2 As IPolyline

        pLineHorizontal1 = New Polyline()
        pLineHorizontal2 = New Polyline()
        pLineVertical1 = New Polyline()
        pLineVertical2 = New Polyline()

        ' These give the envelope center, the point the crosshair crosses. XMin 100 and XMax 300
        ' give X 200.
        Dim crossMidpointX As Double = aGeometry.Envelope.XMin + (aGeometry.Envelope.XMax - aGeometry.Envelope.XMin) / 2
        Dim crossMidpointY As Double = aGeometry.Envelope.YMin + (aGeometry.Envelope.YMax - aGeometry.Envelope.YMin) / 2
        ' The envelope size in points becomes the gap that CrosshairLines leaves open around the
        ' midpoint. For polygons, polylines and multipoints, the crosshair therefore stops at the
        ' envelope edges.
        fwidth = aActiveView.ScreenDisplay.DisplayTransformation.ToPoints(aGeometry.Envelope.Width)
        fheight = aActiveView.ScreenDisplay.DisplayTransformation.ToPoints(aGeometry.Envelope.Height)


        ' Any other geometry type draws nothing, but drawing is still started and finished.
        Select Case aGeometry.GeometryType

            Case esriGeometryType.esriGeometryPolygon
                CrosshairLines(pLineHorizontal1, pLineHorizontal2, pLineVertical1,
                               pLineVertical2, crossMidpointX, crossMidpointY,
                               fwidth, fheight, aActiveView)


                Dim sfs As ISimpleFillSymbol = New SimpleFillSymbol()
                sfs.Color = color
                Dim polysym As ISymbol = TryCast(sfs, ISymbol)
                polysym.ROP2 = esriRasterOpCode.esriROPNotXOrPen

                ' Each cycle shows the shapes, sleeps, erases them by redrawing, and sleeps again.
                ' With the defaults of times 3 and delay 250 ms, this blocks the calling thread
                ' for about 1.5 s. A times value of 0 or less draws nothing.
                For i As Integer = 1 To times
                    'Set symboe to backuplie symbol and clean selected feature
                    aDisplay.SetSymbol(csym)
                    aDisplay.DrawPolyline(pLineHorizontal1)
                    aDisplay.DrawPolyline(pLineHorizontal2)
                    aDisplay.DrawPolyline(pLineVertical1)
                    aDisplay.DrawPolyline(pLineVertical2)

                    aDisplay.SetSymbol(polysym)
                    aDisplay.DrawPolygon(aGeometry)

                    System.Threading.Thread.Sleep(delay)
                    'Set symboe to background symbol to draw selection
                    aDisplay.SetSymbol(csym)
                    aDisplay.DrawPolyline(pLineHorizontal1)
                    aDisplay.DrawPolyline(pLineHorizontal2)
                    aDisplay.DrawPolyline(pLineVertical1)
                    aDisplay.DrawPolyline(pLineVertical2)

                    aDisplay.SetSymbol(polysym)
                    aDisplay.DrawPolygon(aGeometry)

                    System.Threading.Thread.Sleep(delay)
                Next


            Case esriGeometryType.esriGeometryPolyline
                CrosshairLines(pLineHorizontal1, pLineHorizontal2, pLineVertical1,
                               pLineVertical2, crossMidpointX, crossMidpointY,
                               fwidth, fheight, aActiveView)
                Dim psbs As New SimpleLineSymbol()
                ' Polylines are drawn four times thicker than the crosshair so they stand out from
                ' it.
                psbs.Width = dScaleFactor * 4
                psbs.Color = color
                Dim linesym As ISymbol = TryCast(psbs, ISymbol)
                linesym.ROP2 = esriRasterOpCode.esriROPNotXOrPen
                For i As Integer = 1 To times
                    'Set symboe to backuplie symbol and clean selected feature
                    aDisplay.SetSymbol(csym)
                    aDisplay.DrawPolyline(pLineHorizontal1)
                    aDisplay.DrawPolyline(pLineHorizontal2)
                    aDisplay.DrawPolyline(pLineVertical1)
                    aDisplay.DrawPolyline(pLineVertical2)
                    aDisplay.SetSymbol(linesym)
                    aDisplay.DrawPolyline(aGeometry)

                    System.Threading.Thread.Sleep(delay)
                    'Set symboe to background symbol to draw selection
                    aDisplay.SetSymbol(csym)
                    aDisplay.DrawPolyline(pLineHorizontal1)
                    aDisplay.DrawPolyline(pLineHorizontal2)
                    aDisplay.DrawPolyline(pLineVertical1)
                    aDisplay.DrawPolyline(pLineVertical2)
                    aDisplay.SetSymbol(linesym)
                    aDisplay.DrawPolyline(aGeometry)

                    System.Threading.Thread.Sleep(delay)
                Next

            Case esriGeometryType.esriGeometryPoint
                Dim ptsym As New SimpleMarkerSymbol
                ptsym.Style = esriSimpleMarkerStyle.esriSMSCircle
                ptsym.Size = dScaleFactor * 12
                ptsym.Color = color
                Dim pntsym As ISymbol = TryCast(ptsym, ISymbol)
                pntsym.ROP2 = esriRasterOpCode.esriROPNotXOrPen
                ' A point's envelope has zero width and height, so the gap is set from the marker
                ' instead: size 12 at factor 1 gives 18 points, or 9 points on each side of the
                ' point.
                fwidth = 1.5 * ptsym.Size
                fheight = 1.5 * ptsym.Size
                CrosshairLines(pLineHorizontal1, pLineHorizontal2, pLineVertical1,
                               pLineVertical2, crossMidpointX, crossMidpointY,
                               fwidth, fheight, aActiveView)

                aDisplay.SetSymbol(pntsym)
                aDisplay.SetSymbol(csym)
                For i As Integer = 1 To times
                    aDisplay.SetSymbol(csym)
                    aDisplay.DrawPolyline(pLineHorizontal1)
                    aDisplay.DrawPolyline(pLineHorizontal2)
                    aDisplay.DrawPolyline(pLineVertical1)
                    aDisplay.DrawPolyline(pLineVertical2)
                    aDisplay.SetSymbol(pntsym)
                    aDisplay.DrawPoint(aGeometry)

                    System.Threading.Thread.Sleep(delay)
                    aDisplay.SetSymbol(csym)
                    aDisplay.DrawPolyline(pLineHorizontal1)
                    aDisplay.DrawPolyline(pLineHorizontal2)
                    aDisplay.DrawPolyline(pLineVertical1)
                    aDisplay.DrawPolyline(pLineVertical2)

                    aDisplay.SetSymbol(pntsym)
                    aDisplay.DrawPoint(aGeometry)
                    System.Threading.Thread.Sleep(delay)
                Next

            Case esriGeometryType.esriGeometryMultipoint
                ' A multipoint keeps the envelope-based gap, as polygons do, but uses the same
                ' circle marker as a single point.
                CrosshairLines(pLineHorizontal1, pLineHorizontal2, pLineVertical1,
                               pLineVertical2, crossMidpointX, crossMidpointY,
                               fwidth, fheight, aActiveView)
                Dim ptsym As New SimpleMarkerSymbol
                ptsym.Style = esriSimpleMarkerStyle.esriSMSCircle
                ptsym.Size = dScaleFactor * 12
                ptsym.Color = color

                Dim pntsym As ISymbol = TryCast(ptsym, ISymbol)
                pntsym.ROP2 = esriRasterOpCode.esriROPNotXOrPen
                For i As Integer = 1 To times

                    'Set symboe to backuplie symbol and clean selected feature
                    aDisplay.SetSymbol(csym)
                    aDisplay.DrawPolyline(pLineHorizontal1)
                    aDisplay.DrawPolyline(pLineHorizontal2)
                    aDisplay.DrawPolyline(pLineVertical1)
                    aDisplay.DrawPolyline(pLineVertical2)

                    aDisplay.SetSymbol(pntsym)
                    aDisplay.DrawMultipoint(aGeometry)
                    System.Threading.Thread.Sleep(delay)

                    'Set symboe to background symbol to draw selection
                    aDisplay.SetSymbol(csym)
                    aDisplay.DrawPolyline(pLineHorizontal1)
                    aDisplay.DrawPolyline(pLineHorizontal2)
                    aDisplay.DrawPolyline(pLineVertical1)
                    aDisplay.DrawPolyline(pLineVertical2)
                    aDisplay.SetSymbol(pntsym)
                    aDisplay.DrawMultipoint(aGeometry)
                    System.Threading.Thread.Sleep(delay)
                Next
        End Select

        ' Pairs with StartDrawing and must run after all the drawing above.
        aDisplay.FinishDrawing()
    End Sub
    ''' <summary>
    ''' The four ByRef polylines are replaced by new ones, so whatever the caller passed in is
    ''' discarded. The rectangle size arrives in points and is halved into a map-unit gap on each
    ''' side of the midpoint.
    ''' </summary>
    Private Shared Sub CrosshairLines(ByRef pLineHorizontal1 As IPolyline,
                                      ByRef pLineHorizontal2 As IPolyline,
                                      ByRef pLineVertical1 As IPolyline,
                                      ByRef pLineVertical2 As IPolyline,
                                      ByVal pCrossMidpointX As Double,
                                      ByVal pCrossMidpointY As Double,
                                      ByVal pRectW As Double, ByVal pRectH As Double,
                                      ByVal pActiveView As IActiveView)

        'Get the mapextant and size
        Dim pVisibleBounds As IEnvelope = pActiveView.Extent
        Dim pDeltaXRect As Double = pActiveView.ScreenDisplay.DisplayTransformation.FromPoints(pRectW) / 2
        Dim pDeltaYRect As Double = pActiveView.ScreenDisplay.DisplayTransformation.FromPoints(pRectH) / 2

        ' Drawing moving cross hair
        Dim pDeltaX1, pDeltaX2, pDeltaY1, pDeltaY2 As Double
        ' These are the distances from the midpoint to each edge of the visible extent. A negative
        ' distance means the midpoint lies outside the view, and it is clamped to 1 map unit. With
        ' midpoint X 50 and XMin 100, for example, the left arm starts at 49.
        pDeltaX1 = pCrossMidpointX - pVisibleBounds.XMin
        If pDeltaX1 < 0 Then
            pDeltaX1 = 1
        End If
        pDeltaX2 = pVisibleBounds.XMax - pCrossMidpointX
        If pDeltaX2 < 0 Then
            pDeltaX2 = 1
        End If

        pDeltaY1 = pCrossMidpointY - pVisibleBounds.YMin
        If pDeltaY1 < 0 Then
            pDeltaY1 = 1
        End If
        pDeltaY2 = pVisibleBounds.YMax - pCrossMidpointY
        If pDeltaY2 < 0 Then
            pDeltaY2 = 1
        End If

        ' Line 1
        Dim X1L1, X2L1, Y1L1, Y2L1 As IPoint
        X1L1 = New Point()
        X2L1 = New Point()
        Y1L1 = New Point()
        Y2L1 = New Point()

        ' Line 2
        Dim X1L2, X2L2, Y1L2, Y2L2 As IPoint
        X1L2 = New Point()
        X2L2 = New Point()
        Y1L2 = New Point()
        Y2L2 = New Point()

        ' Each horizontal arm runs from a view edge to the gap edge, and the vertical arms do the
        ' same in Y. If the gap is wider than the distance to an edge, that arm runs past the gap
        ' toward the midpoint instead.
        X1L1.PutCoords(pCrossMidpointX - pDeltaX1, pCrossMidpointY)
        X2L1.PutCoords(pCrossMidpointX - pDeltaXRect, pCrossMidpointY)
        X1L2.PutCoords(pCrossMidpointX + pDeltaXRect, pCrossMidpointY)
        X2L2.PutCoords(pCrossMidpointX + pDeltaX2, pCrossMidpointY)

        Y1L1.PutCoords(pCrossMidpointX, pCrossMidpointY - pDeltaY1)
        Y2L1.PutCoords(pCrossMidpointX, pCrossMidpointY - pDeltaYRect)
        Y1L2.PutCoords(pCrossMidpointX, pCrossMidpointY + pDeltaYRect)
        Y2L2.PutCoords(pCrossMidpointX, pCrossMidpointY + pDeltaY2)

        ' Line 1
        Dim LineHorizn1 As IPointCollection = New Polyline()
        Dim LineHorizn2 As IPointCollection = New Polyline()
        Dim LineVertic1 As IPointCollection = New Polyline()
        Dim LineVertic2 As IPointCollection = New Polyline()
        LineHorizn1.AddPoint(X1L1)
        LineHorizn1.AddPoint(X2L1)
        LineHorizn2.AddPoint(X1L2)
        LineHorizn2.AddPoint(X2L2)

        LineVertic1.AddPoint(Y1L1)
        LineVertic1.AddPoint(Y2L1)
        LineVertic2.AddPoint(Y1L2)
        LineVertic2.AddPoint(Y2L2)
        pLineHorizontal1 = TryCast(LineHorizn1, IPolyline)
        pLineHorizontal2 = TryCast(LineHorizn2, IPolyline)
        pLineVertical1 = TryCast(LineVertic1, IPolyline)
        pLineVertical2 = TryCast(LineVertic2, IPolyline)
    End Sub

    ''' <summary>
    ''' For a point, the current extent is re-centered and the scale is fixed at 500. The DirectCast
    ''' requires the active view to be a map. Other geometries get their envelope grown by 10% about
    ''' its center, so 100x50 becomes 110x55.
    ''' </summary>
    Public Shared Sub ZoomTo(ByVal aGeometry As AO.Geometry.IGeometry, ByVal aActiveView As IActiveView)
        If TypeOf aGeometry Is AO.Geometry.IPoint Then
            Dim pEnv As AO.Geometry.IEnvelope = aActiveView.Extent
            pEnv.CenterAt(aGeometry)
            aActiveView.Extent = pEnv
            DirectCast(aActiveView, IMap).MapScale = 500
        Else
            Dim pEnv As AO.Geometry.IEnvelope = aGeometry.Envelope
            pEnv.Expand(1.1, 1.1, True)
            aActiveView.Extent = pEnv
        End If
        aActiveView.Refresh()
    End Sub
    ''' <summary>
    ''' Keeps the current scale and only re-centers it. A point is used as is; any other geometry
    ''' uses its envelope center, so XMin 0 and XMax 10 give X 5, with the envelope's spatial
    ''' reference.
    ''' </summary>
    Public Shared Sub PanTo(ByVal aGeometry As AO.Geometry.IGeometry, ByVal aActiveView As IActiveView)
        Dim pPointCenter As AO.Geometry.IPoint
        If TypeOf aGeometry Is AO.Geometry.IPoint Then
            pPointCenter = DirectCast(aGeometry, AO.Geometry.IPoint)
        Else
            pPointCenter = New AO.Geometry.Point
            pPointCenter.X = (aGeometry.Envelope.XMin + aGeometry.Envelope.XMax) / 2
            pPointCenter.Y = (aGeometry.Envelope.YMin + aGeometry.Envelope.YMax) / 2
            pPointCenter.SpatialReference = aGeometry.Envelope.SpatialReference
        End If
        'clone envelope on xtent using point center
        Dim pEnv As AO.Geometry.IEnvelope = aActiveView.Extent
        pEnv.CenterAt(pPointCenter)
        aActiveView.Extent = pEnv
        aActiveView.Refresh()
    End Sub
    ''' <summary>
    ''' Build a List of Array of String containing all fields names and values (Name, Value)
    ''' If the value is a geometry then, the return value is the geometry type
    ''' </summary>
    Public Shared Function FieldValueList(ByVal aFeature As AO.Geodatabase.IFeature) As List(Of String())

        ' A Nothing feature yields an empty list rather than an error.
        Dim retValue As New List(Of String())
        If Not IsNothing(aFeature) Then
            For fldIndex As Long = 0 To aFeature.Fields.FieldCount - 1
                Dim tLine(1) As String
                tLine(0) = aFeature.Fields.Field(fldIndex).Name
                tLine(1) = aFeature.Value(fldIndex).ToString
                If aFeature.Fields.Field(fldIndex).Type = AO.Geodatabase.esriFieldType.esriFieldTypeGeometry Then
                    ' The geometry value is replaced by a type label: a polygon field with Z and M
                    ' gives "Polygon ZM", and without either, Trim removes the trailing space to
                    ' leave "Polygon".
                    Dim geomText As String = aFeature.Fields.Field(fldIndex).GeometryDef.GeometryType.ToString.Replace("esriGeometry", "") & " "
                    If aFeature.Fields.Field(fldIndex).GeometryDef.HasZ Then geomText &= "Z"
                    If aFeature.Fields.Field(fldIndex).GeometryDef.HasM Then geomText &= "M"
                    tLine(1) = geomText.Trim

                End If
                retValue.Add(tLine)
            Next
        End If
        Return retValue
    End Function
End Class
