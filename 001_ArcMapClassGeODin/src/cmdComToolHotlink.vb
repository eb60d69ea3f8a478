Option Compare Text

Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display

''' <summary>
''' ArcMap finds this tool through the COM identity below: the class GUID, the ProgId and the
''' category registration done in RegisterFunction.
''' </summary>
<ComClass(cmdComToolHotlink.ClassId, cmdComToolHotlink.InterfaceId, cmdComToolHotlink.EventsId)> _
<ProgId("ArcMapClassGeODin.cmdComToolHotlink")> _
Public NotInheritable Class cmdComToolHotlink
    Inherits BaseTool

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces, so the key reads
        ' "HKEY_CLASSES_ROOT\CLSID\{f415823a-82c9-4516-b3d2-4405e1510968}" for this class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' The registry key and any saved ArcMap toolbar customization refer to these GUIDs.
    ''' </summary>
    Public Const ClassId As String = "f415823a-82c9-4516-b3d2-4405e1510968" 'Do NOT change this
    Public Const InterfaceId As String = "0a2ed008-0c71-4ce7-9c74-4cb6e3831579" 'Do NOT change this
    Public Const EventsId As String = "62e4ea63-a073-424a-a08d-2d773684d922" 'Do NOT change this

    Private m_application As IApplication
    Private mCboTools As cboComTools
    Private mGdObject As GeODinObject
    Private pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument

    ''' <summary>
    ''' A feature layer counts as a GeODin layer when one of its layer extensions is a property set
    ''' whose XtnID property equals this GUID, ignoring case.
    ''' </summary>
    Private Const cXtnID As String = "XtnID"
    Private Const cXtnID_GUID As String = "{ac660986-ea87-491d-a777-5a5aa3000ad4}"
    ''' <summary>
    ''' These field names are looked up in procGetPRJID_LOCID_INVID. A missing field leaves the
    ''' matching ByRef argument unchanged.
    ''' </summary>
    Private Const cFieldnamePRJID As String = "PRJ_ID"
    Private Const cFieldnameLOCID As String = "LOCID"
    Private Const cFieldnameINVID As String = "INVID"

    ' The dialog's icon is made once, so its native icon handle is not made anew for each dialog.
    Private Shared ReadOnly mIcoHotlink As System.Drawing.Icon = System.Drawing.Icon.FromHandle(My.Resources.cmdComToolHotlink_16.GetHicon())

    Public Sub New()
        MyBase.m_category = "GeODin"
        MyBase.m_caption = "Hotlink Tool"
        MyBase.m_message = "Exceute GeODin Hotlink Tool"
        MyBase.m_toolTip = "Exceute GeODin Hotlink Tool"
        MyBase.m_name = "GeODin_cmdComToolHotlink"

        Try
            MyBase.m_bitmap = New System.Drawing.Bitmap(My.Resources.cmdComToolHotlink_16)
            ' The cursor is loaded from an embedded resource named after the type plus ".cur". If
            ' the bitmap fails first, the cursor is skipped too and the base defaults stay.
            MyBase.m_cursor = New System.Windows.Forms.Cursor(Me.GetType(), Me.GetType().Name + ".cur")
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If

        ' Either singleton may still be Nothing here. Enabled looks up mCboTools again when it is
        ' Nothing.
        mCboTools = cboComTools.GetCboComTools
        mGdObject = GeODinObject.GetGeODinObject
        pMxDoc = CType(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
    End Sub

    ''' <summary>
    ''' ArcMap polls this often. The tool is active only while a tool is selected, its JumpHotlink
    ''' bit is set and GloExclamation is zero or less.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            '
            ' Test on mCboTools
            ' - be sure the latest ComTools are always available
            '
            If mCboTools Is Nothing Then
                mCboTools = cboComTools.GetCboComTools
            End If
            If mCboTools Is Nothing Then Return False

            '
            ' Test on mCboTools.ToolsEnabled
            ' - this test is necessary to disable this command during the processing of next & previous commands
            '
            If mCboTools.ToolsEnabled = False Then Return False

            '
            ' Enable only if the enumComToolType.JumpHotlink is set and if there is no exclamation
            '
            Return ((mCboTools.SelectedTool IsNot Nothing) AndAlso _
                    ((mCboTools.SelectedTool.Type And enumComToolType.JumpHotlink) AndAlso Not (mCboTools.SelectedTool.GloExclamation > 0)))
        End Get
    End Property

    Public Overrides Sub OnClick()

    End Sub

    ''' <summary>
    ''' All the work happens here. TrackNew blocks until the button is released, so OnMouseUp has
    ''' nothing to do.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' o This will respond to the left mouse button only
        ' o This will take effect on MouseDown 
        '
        If Button = 1 Then

            '
            ' First refresh the Screen, is important to avoid keep drawing of the GeODin marker(s)
            '
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography Or esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

            '
            ' Check the current Focus Mmap to be sure that there is a selectable feature in the first layer below
            '
            Dim pFocusMap As IMap = Nothing

            '
            ' Use the tolerance from the Application
            '
            Dim pSelectionEnv As ISelectionEnvironment = CType(m_application, IMxApplication2).SelectionEnvironment
            ' The selection environment belongs to the whole application. The combination method
            ' is saved so that it can be put back after this selection.
            Dim pOrgCombinationMethod As esriSelectionResultEnum = pSelectionEnv.CombinationMethod
            Dim pOrgTolerance As Double = pSelectionEnv.SearchTolerance
            ' The search tolerance is in pixels and is turned into map units. For example, 3 px on
            ' a view 1000 px wide that shows 5000 map units gives 15 map units.
            pOrgTolerance = funcConvertPixelsToMapUnits(pMxDoc.ActiveView, CInt(pOrgTolerance))

            '
            ' Determine the CombinationMethod
            '
            If Shift = 1 Then
                pSelectionEnv.CombinationMethod = esriSelectionResultEnum.esriSelectionResultAdd
            End If
            If Shift = 2 Then
                pSelectionEnv.CombinationMethod = esriSelectionResultEnum.esriSelectionResultSubtract
            End If

            '
            ' Create the Rubber Polygone
            '
            Dim pRubberBand As IRubberBand2 = New RubberRectangularPolygon
            ' A plain click without a drag returns an empty geometry, which is handled as a point
            ' selection below.
            Dim pGeom As IGeometry = pRubberBand.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing)

            '
            ' Check if the User did a point selection, because the user only clicks on the location
            '
            Dim PointSelection As Boolean
            Dim pSearchPolygon As IPolygon = New Polygon
            ' For a click, the search area is a circle around the clicked point whose radius is
            ' the tolerance in map units.
            If pGeom.IsEmpty Then
                '
                ' Generate a temp Polygon to make a Selection
                '
                '
                ' Determine the Location where the User clicked
                '
                Dim pPoint As ESRI.ArcGIS.Geometry.Point = New ESRI.ArcGIS.Geometry.Point
                ' This turns the device pixel coordinates of the click into map coordinates.
                pPoint = CType(pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y), ESRI.ArcGIS.Geometry.Point)

                Dim pCircularArc As IConstructCircularArc = New CircularArc
                pCircularArc.ConstructCircle(pPoint, pOrgTolerance, False)

                Dim pPolygonCollection As ISegmentCollection
                Dim pPolygon As ISegmentCollection
                pPolygonCollection = New Polygon
                pPolygon = pPolygonCollection
                ' A single closed circular arc is enough to form the polygon's only ring.
                pPolygon.AddSegment(pCircularArc, Missing.Value, Missing.Value)
                pSearchPolygon = CType(pPolygonCollection, IPolygon)
                pSearchPolygon.Close()

                Dim pFlashColor As IRgbColor = New RgbColor
                pFlashColor.Red = 160
                pFlashColor.Green = 160
                pFlashColor.Blue = 160

                ' The circle is flashed in grey for 500 ms so the user can see the area that was
                ' searched.
                procFlashGeometry(pSearchPolygon, pFlashColor, pMxDoc.ActiveView.ScreenDisplay, 500)

                PointSelection = True

            Else
                pSearchPolygon = New Polygon
                pSearchPolygon = CType(pGeom, IPolygon)
                PointSelection = False

            End If

            pFocusMap = pMxDoc.FocusMap
            ' The third argument is True only for a click, so a click asks for just one feature
            ' while a drag selects everything inside the rectangle.
            pFocusMap.SelectByShape(pSearchPolygon, pSelectionEnv, PointSelection)

            '
            ' Fresh Screen to remove generated marker
            '
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography Or esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

            '
            ' Reset the CombinationMethod
            '
            pSelectionEnv.CombinationMethod = pOrgCombinationMethod

            '
            ' Find the Top most GeODin layer with a selection
            '
            If mGdObject Is Nothing Then
                mGdObject = GeODinObject.GetGeODinObject
            End If
            Dim pTopGeODinLayerWithSelection As IFeatureLayer = mGdObject.GetTopMostGeODinLayerWithSelection(pFocusMap)
            ' This runs only after the selection is made. Only the topmost GeODin layer with a
            ' selection keeps it; all other feature layers are cleared.
            If pTopGeODinLayerWithSelection IsNot Nothing Then
                pMxDoc.CurrentContentsView.SelectedItem = pTopGeODinLayerWithSelection
                procKeepOnlyOneSelectionOfLayer(pTopGeODinLayerWithSelection, pFocusMap)
            End If

        End If

    End Sub
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    ''' <summary>
    ''' Returns Nothing, not an empty list, when no selectable layer matches. Layers(..., True) also
    ''' walks into group layers.
    ''' </summary>
    Private Function funcGetSelectableGeODinLayers(ByRef pGeODinProperty As String, ByRef pGeODinIdentificator As String) As List(Of IFeatureLayer)
        '
        ' Function Process will create a List of all GeODin Layers
        ' After this the SelectableGeODin Layers will be processed
        '
        Dim pFlayer As IFeatureLayer
        Dim pList As New List(Of IFeatureLayer)

        Dim pFocusMap As IMap = pMxDoc.FocusMap

        Dim pBGefunden As Boolean
        Dim pLayerExtensions As ILayerExtensions
        Dim pPropertyset As IPropertySet2
        Dim i As Integer

        '
        ' Obtain a list of all selectable GeODin-layers ...
        '
        Dim pUID As New UID
        pUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}" ' Feature Layer
        Dim pEnumLayer As IEnumLayer = pFocusMap.Layers(pUID, True)
        pFlayer = CType(pEnumLayer.Next, IFeatureLayer)

        Do While (Not pFlayer Is Nothing)
            pBGefunden = False
            pLayerExtensions = CType(pFlayer, ILayerExtensions)
            With pLayerExtensions
                For i = 0 To .ExtensionCount - 1
                    ' Extensions that are not property sets, or that lack the property, throw
                    ' here. They are skipped, and the layer does not count for that extension.
                    Try
                        pPropertyset = CType(pLayerExtensions.Extension(i), IPropertySet2)
                        If UCase(pPropertyset.GetProperty(pGeODinProperty)) = pGeODinIdentificator.ToUpper Then
                            pBGefunden = True
                        End If
                    Catch ex As Exception

                    End Try
                Next i
            End With

            If pFlayer.Selectable And pBGefunden = True Then
                pList.Add(pFlayer)
            End If

            pFlayer = CType(pEnumLayer.Next, IFeatureLayer)
        Loop

        If pList.Count > 0 Then
            Return pList
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns -1 when there is no view or the device frame has zero width.
    ''' </summary>
    Private Function funcConvertPixelsToMapUnits(ByVal activeView As IActiveView, ByVal pixelUnits As Integer) As Double
        ' Purpose: This function will convert screen pixels to map units.

        ' Check that we have a valid IActiveView.
        If activeView Is Nothing Then Return -1

        ' Dimension variables.
        Dim realWorldDisplayExtent As Double
        Dim pixelExtent As Integer
        Dim sizeOfOnePixel As Double

        ' Calculate the real world extent of a single pixel in the display. 
        With activeView.ScreenDisplay.DisplayTransformation
            pixelExtent = .DeviceFrame.right - .DeviceFrame.left
            realWorldDisplayExtent = .VisibleBounds.Width
        End With

        If pixelExtent = 0 Then Return -1

        sizeOfOnePixel = realWorldDisplayExtent / pixelExtent

        ' Convert the requested number of pixels into map units.
        Return CDbl(pixelUnits) * sizeOfOnePixel
    End Function

    ''' <summary>
    ''' Only polygons are drawn. Any other geometry, or a missing color or display, returns without
    ''' drawing.
    ''' </summary>
    Private Sub procFlashGeometry(ByVal geometry As IGeometry, ByVal color As IRgbColor, ByVal display As IDisplay, ByVal delay As Integer)
        If geometry Is Nothing Then Return
        If color Is Nothing Then Return
        If display Is Nothing Then Return
        If geometry.GeometryType <> esriGeometryType.esriGeometryPolygon Then Return

        ' Call Start Drawing + pass the Device Handle to signal that you want to draw to the specified device context.
        display.StartDrawing(display.hDC, CShort(esriScreenCache.esriNoScreenCache))

        ' Explicitly define a polygon symbol.
        Dim pFillSymbol As ISimpleFillSymbol = New SimpleFillSymbol
        Dim pNoLineColor As IRgbColor = New RgbColor
        pNoLineColor.NullColor = True
        pFillSymbol.Color = pNoLineColor
        Dim pLineSymbol As ILineSymbol = New SimpleLineSymbol
        pLineSymbol.Color = color
        pLineSymbol.Width = 1
        pFillSymbol.Outline = pLineSymbol
        Dim pSymbol As ISymbol = TryCast(pFillSymbol, ISymbol)
        ' With NotXOrPen, drawing the same shape a second time restores the pixels underneath.
        pSymbol.ROP2 = esriRasterOpCode.esriROPNotXOrPen ' Set the Raster Operation (ROP) Mode, so that you can undraw the marker later.

        ' Call SetSymbol + pass the symbol you want to use.
        display.SetSymbol(pSymbol)

        ' Call the DrawPolygon, DrawPoint, DrawPolyline or DrawMultiPoint method.
        display.DrawPolygon(geometry)

        ' Delay execution of the function
        System.Threading.Thread.Sleep(delay)

        ' Call FinishDrawing.
        display.FinishDrawing()

        ' Call invalidate window rectangle -. for fixing rubber band rectangle drawing issue 
        CType(display, IScreenDisplay).Invalidate(geometry.Envelope, True, CShort(esriScreenCache.esriNoScreenCache))
    End Sub

    ''' <summary>
    ''' Layers are matched by reference. A GeODin layer that is not selectable is missing from the
    ''' list, so its selection is cleared as well.
    ''' </summary>
    Private Sub procUnselectAllNotGeODinLayerFeatures()

        '
        ' This procedure Unselect all features for NOT GeODin layers (enumGeODinLayers.pGDLayerUndefined)
        ' Check that Layer is within the list of GeODin layers
        '
        Dim pGeODinLayer As IFeatureLayer
        Dim pBGefunden As Boolean
        Dim i As Integer

        '
        ' get a list of GeODin layers
        '
        Dim pGeODinLayerList As List(Of IFeatureLayer) = funcGetSelectableGeODinLayers(cXtnID, cXtnID_GUID)

        '
        ' Obtain a list of all selectable GeODin-layers ...
        '
        Dim pFocusMap As IMap = pMxDoc.FocusMap
        Dim pUID As New UID
        pUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}" ' Feature Layer
        Dim pEnumLayer As IEnumLayer = pFocusMap.Layers(pUID, True)
        Dim pFlayer As IFeatureLayer = CType(pEnumLayer.Next, IFeatureLayer)

        Do While (Not pFlayer Is Nothing)
            pBGefunden = False
            For i = 0 To pGeODinLayerList.Count - 1
                pGeODinLayer = pGeODinLayerList(i)
                If pFlayer Is pGeODinLayer Then
                    pBGefunden = True
                End If
            Next i

            If Not pBGefunden Then

                '
                ' Unselect all features
                '
                CType(pFlayer, IFeatureSelection).Clear()

            End If
            pFlayer = CType(pEnumLayer.Next, IFeatureLayer)
        Loop

    End Sub

    ''' <summary>
    ''' Every feature layer except pGeODinLayer loses its selection. The target layer keeps its
    ''' selection only when the selected tool's flags allow it.
    ''' </summary>
    Private Sub procKeepOnlyOneSelectionOfLayer(ByVal pGeODinLayer As IFeatureLayer, ByRef pMap As IMap)
        '
        ' This procedure keep the selection of the one GeODin layers
        '
        Dim pUID As New UID
        pUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}" ' Feature Layer

        '
        ' Now Iterate through all GeODin layers and clear the selection of the others
        '
        Dim pEnumLayer As IEnumLayer = pMap.Layers(pUID, True)
        Dim pFLayer As IFeatureLayer = CType(pEnumLayer.Next, IFeatureLayer)
        While Not pFLayer Is Nothing
            '
            ' Get selection from Layer (IFeatureSelection)
            '
            Dim pFeatureSelection As IFeatureSelection = CType(pFLayer, IFeatureSelection)

            If pFLayer Is pGeODinLayer Then
                '
                ' If previous there was more then 1 Selection we need A Dialog to Choose
                '
                If pFeatureSelection.SelectionSet.Count > 1 AndAlso (mCboTools.SelectedTool.Type And enumComToolType.JumpRequired) Then

                    Dim pActiveViewRectangle As System.Drawing.Rectangle = GeODinModule.gGeODin.GetActiveViewRectangle

                    ' Initialize Dialog
                    Dim mFrmComToolHotlink As frmComToolHotlink = New frmComToolHotlink
                    With mFrmComToolHotlink
                        .Text = GeODinModule.gGeODin.GetResTitle("", Me.Caption)
                        .Icon = mIcoHotlink
                        .ShowIcon = True
                        .Tag = pFLayer
                        .StartPosition = Windows.Forms.FormStartPosition.Manual
                        .Left = pActiveViewRectangle.Left
                        .Top = pActiveViewRectangle.Top
                        .ShowDialog()
                        .Dispose()

                    End With

                End If

                '
                ' Keep the selection in case of a previous selection had ToolType enumComToolType.SelectAlways
                '
                If ((pFeatureSelection.SelectionSet.Count = 1) And (mCboTools.SelectedTool.Type And enumComToolType.ToolHotlink)) OrElse _
                   ((pFeatureSelection.SelectionSet.Count > 1) And (mCboTools.SelectedTool.Type And enumComToolType.JumpRequired)) _
                   Then
                    mCboTools.SelectedTool.Execute(pFLayer)
                Else
                    pFeatureSelection.Clear()
                End If

            Else
                pFeatureSelection.Clear()
            End If

            pFLayer = CType(pEnumLayer.Next, IFeatureLayer)
        End While

    End Sub

    ''' <summary>
    ''' Only the first feature returned from the selection is read, even when several are selected.
    ''' </summary>
    Private Sub procGetPRJID_LOCID_INVID(ByVal pTopGeODinLayerWithSelection As IFeatureLayer, ByRef pPRJID As String, ByRef pLOCID As String, ByRef pINVID As String)
        '
        ' Get the PRJID, LOCID and INV ID and Return this
        '
        Dim pFeatureClass As IFeatureClass = pTopGeODinLayerWithSelection.FeatureClass
        Dim pPrjIdIndex As Integer = pFeatureClass.FindField(cFieldnamePRJID)
        Dim pLocIdIndex As Integer = pFeatureClass.FindField(cFieldnameLOCID)
        Dim pInvIdIndex As Integer = pFeatureClass.FindField(cFieldnameINVID)

        Dim pSelectionSet As ISelectionSet = CType(pTopGeODinLayerWithSelection, IFeatureSelection).SelectionSet
        Dim pFeatureCursor As IFeatureCursor = Nothing
        pSelectionSet.Search(Nothing, False, pFeatureCursor)
        Dim pFeature As IFeature = pFeatureCursor.NextFeature()

        If pPrjIdIndex > -1 Then
            pPRJID = CStr(pFeature.Value(pPrjIdIndex))
        End If
        If pLocIdIndex > -1 Then
            pLOCID = CStr(pFeature.Value(pLocIdIndex))
        End If
        If pInvIdIndex > -1 Then
            pINVID = CStr(pFeature.Value(pInvIdIndex))
        End If
        TELVIRIX.telvirixCommon.Release(pFeatureCursor)
    End Sub
End Class
