' ArcMap tool that identifies features on layers carrying this extension and shows the results in
' a dockable window. OnClick calls Startup, which finds the window, subscribes to the focus map's
' layer events and fills the window with the extension layers; Deactivate calls Shutdown, which
' undoes this. A mouse press tracks a rectangle, or falls back to a search-tolerance square, and
' identifies on each layer the window reports. It then hands the arrays back to the window and
' shows it unless a single layer returned at most one hit. Enabled follows the shared combo box's
' selected tool, and a closed GeODin connection drops this tool if it is current.
Option Compare Text

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry

Imports Drametix
Imports Drametix.GeODinXtn
Imports ArcMapClassGeODin.UI

<ComClass(cmdBaseIdentify.ClassId, cmdBaseIdentify.InterfaceId, cmdBaseIdentify.EventsId),
 ProgId("ArcMapClassGeODin.cmdBaseIdentify")>
Partial Public NotInheritable Class cmdBaseIdentify
  Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
  Public Const ClassId As String = "79ae2451-4f77-441e-b477-0be03592aff6"
  Public Const InterfaceId As String = "d6eafdb6-0d25-4372-a655-73f9930368cf"
  Public Const EventsId As String = "d3487e58-3b30-415a-a7b9-0e267656aafa"
#End Region

  Private m_application As IApplication
  Private mCboTools As cboComTools

  ''' <summary>
  ''' Key used to look up the identify window from the application's dockable window manager.
  ''' </summary>
  Private Const DockableWindowGuid As String = "{5e0d1658-c7f0-4290-b789-1b9f8e7f818e}"
  Private m_DockWindow As IDockableWindow
  ''' <summary>
  ''' Focus map captured in Startup and cleared in Shutdown; while it is Nothing, the tool is not
  ''' joined to map events.
  ''' </summary>
  Private ActiveMap As IMap


#Region "ArcGetCategorySubKey"
  ' Diese Prozeduren werden aufgerufen um Werkzeuge
  ' bei ArcGIS zu Registrieren oder auszutragen.
  ' Ggf. wird das Werkzeug in einem COM Ordner eingeordnet (z.B. Steuerelemente)
  ' Mit [ComVisible(false)] wird ein Werkzeug innerhalb des COM ausgeblendet.

  <ComRegisterFunctionAttribute(), ComVisibleAttribute(False)>
  Public Shared Sub RegisterFunction(registerType As Type)
    ArcGISCategoryRegistration(registerType)
  End Sub

  <ComUnregisterFunctionAttribute(), ComVisibleAttribute(False)>
  Public Shared Sub UnregisterFunction(registerType As Type)
    ArcGISCategoryUnregistration(registerType)
  End Sub

  Private Shared Sub ArcGISCategoryRegistration(registerType As Type)
    ' Registers the class's CLSID in ArcMap's commands component category, so the tool can be
    ' found among ArcMap commands.
    ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
  End Sub

  Private Shared Sub ArcGISCategoryUnregistration(registerType As Type)
    ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
  End Sub

#End Region

  Sub New()
    MyBase.m_category = "GeODin"  'localizable text
    MyBase.m_caption = "Hotlink Tool" 'localizable text
    MyBase.m_message = "Exceute GeODin Hotlink Tool" 'localizable text 
    MyBase.m_toolTip = "Exceute GeODin Hotlink Tool" 'localizable text 
    MyBase.m_name = "GeODin_cmdBaseIdentify" 'unique id, non-localizable (e.g. "MyCategory_ArcMapTool1")

    Try
      MyBase.m_bitmap = New Bitmap(My.Resources.cmdComToolHotlink_16)
      ' The cursor is read from an embedded resource named after the class plus ".cur". A missing
      ' bitmap or cursor is only traced, and the tool goes without it.
      MyBase.m_cursor = New System.Windows.Forms.Cursor(Me.GetType(), Me.GetType().Name + ".cur")
    Catch ex As Exception
      System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
    End Try
  End Sub

  Public Overrides Sub OnCreate(hook As Object)
    If Not hook Is Nothing Then
      m_application = CType(hook, IApplication)

      'Disable if it is not ArcMap
      If TypeOf hook Is IMxApplication Then
        MyBase.m_enabled = True
      Else
        MyBase.m_enabled = False
      End If
    End If

    mCboTools = cboComTools.GetCboComTools
    ' OnCloseCnn runs whenever the GeODin connection closes.
    AddHandler GeODinModule.gGeODin.App.CloseConnection, AddressOf OnCloseCnn
  End Sub


  Public Overrides Function Deactivate() As Boolean
    ' Unhooks the map events before the base class deactivates; Shutdown returns at once if
    ' Startup never ran.
    Shutdown()

    Return MyBase.Deactivate()
  End Function

  Public Overrides ReadOnly Property Enabled As Boolean
    Get
      ' The combo box may not exist yet at creation, so it is looked up again on each query until
      ' found.
      If mCboTools Is Nothing Then mCboTools = cboComTools.GetCboComTools

      If mCboTools Is Nothing Then Return False
      If mCboTools.ToolsEnabled = False Then Return False

      Dim aComTool As GeODinObject.ComToolBase = mCboTools.SelectedTool
      ' Enabled only if the selected tool has the JumpHotlink bit set in its Type and its
      ' GloExclamation is not positive.
      Return aComTool IsNot Nothing AndAlso
             (aComTool.Type And enumComToolType.JumpHotlink) <> 0 AndAlso
             Not (aComTool.GloExclamation > 0)
    End Get
  End Property

  Public Overrides Sub OnClick()
    Startup()
  End Sub

  Overrides Sub OnKeyDown(keyCode As Integer, Shift As Integer)
    MyBase.OnKeyDown(keyCode, Shift)

    Select Case keyCode
      ' Key code 32 is the space bar; it shows the results window without a new identify.
      Case 32 'SPACE
        DockableWindow_Show()
    End Select
  End Sub

  Public Overrides Sub OnMouseDown(Button As Integer, Shift As Integer, X As Integer, Y As Integer)
    Dim IDArrays As List(Of IArray) = New List(Of IArray)
    ' Layers come from the window, which RefreshXtnLayers keeps in step with the map. Each ILayer2
    ' is used as IIdentify, so a layer without that interface throws.
    Dim XtnLayers As List(Of ILayer2) = IdentifyControl.IdentifyFrom

    If XtnLayers.Count > 0 Then
      ' The rectangle is built once and reused for every layer.
      Dim IDRectangle As IGeometry = IdentifyeGeometry(X, Y)
      Dim IDArray As IArray

      For Each XtnLayer As IIdentify In XtnLayers
        IDArray = XtnLayer.Identify(IDRectangle)
        If IDArray IsNot Nothing Then IDArrays.Add(IDArray)
      Next
    End If
    ' Called even with an empty list, so the window replaces its old results.
    IdentifyControl.UpdateIDArrays(IDArrays)

    ' One layer with one hit skips the window; two layers, one layer with three hits, or no hits
    ' at all open it.
    If IDArrays.Count <> 1 OrElse IDArrays(0).Count > 1 Then DockableWindow_Show()
  End Sub

  Public Overrides Sub OnMouseMove(Button As Integer, Shift As Integer, X As Integer, Y As Integer)

  End Sub

  Public Overrides Sub OnMouseUp(Button As Integer, Shift As Integer, X As Integer, Y As Integer)
  End Sub

  Public Sub OnCloseCnn(ByVal obj As Object)
    ' Compares by Name, so only this tool is released and any other active tool stays.
    If m_application.CurrentTool IsNot Nothing AndAlso m_application.CurrentTool.Name = Me.Name Then
      m_application.CurrentTool = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Joins the tool to the focus map's layer events and to the identify window; Shutdown
  ''' undoes this.
  ''' </summary>
  Private Sub Startup()
    SetupDockableWindow()
    ActiveMap = CType(m_application.Document, IMxDocument).FocusMap
    Dim aEvents As IActiveViewEvents_Event = ActiveMap
    AddHandler aEvents.ItemAdded, AddressOf OnItemAdded
    AddHandler aEvents.ItemDeleted, AddressOf OnItemDeleted
    AddHandler aEvents.ItemReordered, AddressOf OnItemReordered
    AddHandler aEvents.ContentsChanged, AddressOf OnContentsChanged
    DockableWindow_Enable()
    RefreshXtnLayers()
  End Sub

  Private Sub Shutdown()
    ' This guard makes a repeated Shutdown, or one without a Startup, do nothing.
    If ActiveMap Is Nothing Then Exit Sub
    Dim aEvents As IActiveViewEvents_Event = ActiveMap
    RemoveHandler aEvents.ItemAdded, AddressOf OnItemAdded
    RemoveHandler aEvents.ItemDeleted, AddressOf OnItemDeleted
    RemoveHandler aEvents.ItemReordered, AddressOf OnItemReordered
    RemoveHandler aEvents.ContentsChanged, AddressOf OnContentsChanged
    DockableWindow_Disable()
    ActiveMap = Nothing
  End Sub

  Friend ReadOnly Property XtnID As String
    Get
      Return CType(GeODinBase.Item.ExtensionUID, IUID).Value.ToString
    End Get
  End Property

  Friend ReadOnly Property IdentifyControl As IBaseIdentifyUI
    Get
      ' The window's UserData is used as the identify UI, so m_DockWindow must already be set by
      ' SetupDockableWindow.
      Return m_DockWindow.UserData
    End Get
  End Property

  Private Sub SetupDockableWindow()
    ' Lookup is performed every time so that the application 
    ' framework will not be dependent on the dockable window.
    If m_DockWindow Is Nothing Then
      ' If the application yields no manager, m_DockWindow stays Nothing, and Show, Enable and
      ' Disable then do nothing.
      Dim pDockWinMgr As IDockableWindowManager = m_application
      If Not pDockWinMgr Is Nothing Then
        Dim pDockID As New UID
        pDockID.Value = DockableWindowGuid
        m_DockWindow = pDockWinMgr.GetDockableWindow(pDockID)
      End If
    End If
  End Sub

  Private Sub DockableWindow_Show()
    If m_DockWindow IsNot Nothing Then
      m_DockWindow.Show(True)
    End If
  End Sub

  Private Sub DockableWindow_Enable()
    If m_DockWindow IsNot Nothing Then IdentifyControl.Enable()
  End Sub

  Private Sub DockableWindow_Disable()
    If m_DockWindow IsNot Nothing Then IdentifyControl.Disable()
  End Sub

  Friend Sub OnItemAdded(Item As Object)
    ' Layer events refresh only when the changed item is a valid extension layer; ContentsChanged
    ' always refreshes.
    If TryXtnLayer(Item, True) Then RefreshXtnLayers()
  End Sub

  Friend Sub OnItemDeleted(Item As Object)
    If TryXtnLayer(Item, True) Then RefreshXtnLayers()
  End Sub

  Friend Sub OnItemReordered(Item As Object, toIndex As Integer)
    If TryXtnLayer(Item, True) Then RefreshXtnLayers()
  End Sub

  Friend Sub OnContentsChanged()
    RefreshXtnLayers()
  End Sub

  Friend Function TryXtnLayer(ByRef Item As Object, Optional OnlyValidLayer As Boolean = False) As Boolean
    Try
      ' A non-layer item makes this implicit cast throw, which is caught and reported as False.
      Dim XLayer As ILayer2 = Item
      If OnlyValidLayer = False OrElse XLayer.Valid Then
        TryXtnLayer = TryXtnLayer(XLayer)
      Else
        TryXtnLayer = False
      End If
    Catch ex As Exception
      TryXtnLayer = False
    End Try
  End Function

  ''' <summary>
  ''' True as soon as any layer extension is a property set whose "XtnID" property equals this
  ''' extension's UID string. Extensions that are not property sets or lack the property count as no
  ''' match.
  ''' </summary>
  Friend Function TryXtnLayer(ByRef XLayer As ILayer2) As Boolean
    TryXtnLayer = False

    'Prüfen, ob XLayer Erweiterung vorhanden ist
    Dim XLayerXtn As ILayerExtensions = XLayer
    For n As Integer = 0 To XLayerXtn.ExtensionCount - 1
      Try
        ' Option Compare Text makes this string comparison case-insensitive.
        TryXtnLayer = CType(XLayerXtn.Extension(n), IPropertySet2).GetProperty("XtnID") = XtnID
      Catch ex As Exception
        TryXtnLayer = False
      End Try
      If TryXtnLayer Then Exit For
    Next
  End Function

  Friend Function FindAllXtnLayer() As List(Of ILayer2)
    ' Returns an empty list when no map is active or the map has no layers.
    FindAllXtnLayer = New List(Of ILayer2)

    'Prüfen, ob ArcMap-Layer vorhanden sind
    If ActiveMap IsNot Nothing AndAlso ActiveMap.LayerCount > 0 Then
      ' Alle Layer durchlaufen
      Dim pEnumLayer As IEnumLayer = ActiveMap.Layers(New UID() With {.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"}, True)
      ' The enumeration passes True for recursive, so it descends into group layers; only valid
      ' extension layers are kept.
      Dim l2 As ILayer2 = pEnumLayer.Next
      Do Until l2 Is Nothing
        If l2.Valid AndAlso TryXtnLayer(l2) Then FindAllXtnLayer.Add(l2)
        l2 = pEnumLayer.Next
      Loop
    End If
  End Function

  Friend Sub RefreshXtnLayers()
    IdentifyControl.UpdateIDLayers(FindAllXtnLayer)
  End Sub


  Private Function IdentifyeGeometry(X As Integer, Y As Integer) As IGeometry
    Dim aActiveView As IActiveView = ActiveMap
    ' Redraws geography and selection before tracking, so the rubber rectangle is drawn over a
    ' fresh display.
    aActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography Or esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

    IdentifyeGeometry = New RubberRectangularPolygon().TrackNew(aActiveView.ScreenDisplay, Nothing)
    ' A plain click yields an empty or zero-size rectangle, so a small square around the click
    ' point is used instead.
    If IdentifyeGeometry.IsEmpty OrElse (IdentifyeGeometry.Envelope.Width = 0.0 And IdentifyeGeometry.Envelope.Height = 0.0) Then
      IdentifyeGeometry = RectangleOnPosition(X, Y)
    End If
  End Function

  Private Function RectangleOnPosition(X As Integer, Y As Integer) As IGeometry
    ' The tolerance is in screen pixels. For example, tolerance 3 at (100, 50) gives the screen
    ' rectangle 97–103 by 47–53, which is then converted to map units.
    Dim SearchToler As Long = CType(m_application, IMxApplication).SelectionEnvironment.SearchTolerance

    Dim SR As tagRECT
    SR.left = X - SearchToler
    SR.top = Y - SearchToler
    SR.right = X + SearchToler
    SR.bottom = Y + SearchToler

    Dim IDRectangle As IEnvelope = New Envelope
    ' Position and to-map flags convert the screen rectangle into map coordinates inside the
    ' envelope.
    CType(ActiveMap, IActiveView).ScreenDisplay.DisplayTransformation.TransformRect(IDRectangle, SR, esriScreenTransformationEnum.esriTransformPosition Or esriScreenTransformationEnum.esriTransformToMap)
    IDRectangle.SpatialReference = ActiveMap.SpatialReference

    Return IDRectangle
  End Function
End Class
