' Shows drawing images for the features of a layer in an ArcMap dockable window, with a list of
' the layer's objects and a picture box for the selected one. ShowPicture is the shared entry
' point: it reaches the single form instance stored by the constructor, rebinds the list through
' Initialize and shows the window found by GetDockableWindow. Selecting a list entry asks the
' ComToolShowImage tool for the image of that entry's key, disposing the previous image first. The
' form, application, object list and tool are shared fields, so only one picture window's state
' exists at a time.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Carto

<ComClass("622bb91c-b846-4577-b4de-dd41e45fae8c", "f33447f0-7f2b-4ecc-a7df-25d94e5b1bcc", "ee47ef22-435b-4009-b28a-fed4032efefe"), _
 ProgId("ArcMapClassGeODin.OxFrmComToolPicture")> _
Public Class OxComToolFrmPicture
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef
  ''' <summary>
  ''' Set by the constructor, so ArcMap must have created the form before ShowPicture is called.
  ''' </summary>
  Private Shared sOxFrmComToolPicture As OxComToolFrmPicture
  Private Shared mApplication As ESRI.ArcGIS.Framework.IApplication
  Private Shared mObjList As ArrayList
  ''' <summary>
  ''' Initialize resets this to -1, and any real index differs from -1, so the first selection after
  ''' rebinding always loads an image.
  ''' </summary>
  Private Shared mOldIndex As Integer
  Private Shared mImgTool As GeODinObject.ComToolShowImage
  ''' <summary>
  ''' Cached after the first successful lookup so later calls skip the dock manager.
  ''' </summary>
  Public Shared sDockableWindow As ESRI.ArcGIS.Framework.IDockableWindow

#Region "Category Registration"
  <ComRegisterFunction(), ComVisibleAttribute(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)
  End Sub

  <ComUnregisterFunction(), ComVisibleAttribute(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)
  End Sub

#Region "ArcGIS Component Category Registrar generated code"
  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxDockableWindows.Register(regKey)

  End Sub

  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxDockableWindows.Unregister(regKey)

  End Sub

#End Region
#End Region

  Public Sub New()
    MyBase.New()
    InitializeComponent()
    sOxFrmComToolPicture = Me
  End Sub

#Region "Implementation of IDockableWindowDef"
  Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
    Get
      Return "GeODin Extension"
    End Get
  End Property

  Public ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
    Get
      Return Me.Handle.ToInt32
    End Get
  End Property

  Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
    Get
      Return Me.Name
    End Get
  End Property

  Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
    mApplication = hook
  End Sub

  ''' <summary>
  ''' Frees the displayed image when ArcMap destroys the window.
  ''' </summary>
  Public Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy
    If Not Me.picBox.Image Is Nothing Then
      Me.picBox.Image.Dispose()
      Me.picBox.Image = Nothing
    End If

  End Sub

  Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
    Get
      Return Nothing
    End Get
  End Property
#End Region
  Public Shared Sub ShowPicture(ByRef aFLayer As IFeatureLayer, ByRef aImgTool As GeODinObject.ComToolShowImage)
    Dim lDockableWindow As ESRI.ArcGIS.Framework.IDockableWindow = OxComToolFrmPicture.GetDockableWindow(XtnClass.Application())

    With sOxFrmComToolPicture
      .Initialize(aFLayer, aImgTool)
    End With
    lDockableWindow.Show(True)
  End Sub

  Public Shared Function GetDockableWindow(ByVal hook As Object) As ESRI.ArcGIS.Framework.DockableWindow
    Dim mxDockWindowMgr As ESRI.ArcGIS.Framework.IDockableWindowManager
    Dim lUID As New ESRI.ArcGIS.esriSystem.UID
    ' While nothing is cached, a Nothing hook leaves the cache empty, and a later call tries
    ' again.
    If sDockableWindow Is Nothing Then
      mxDockWindowMgr = CType(hook, ESRI.ArcGIS.Framework.IDockableWindowManager)
      If mxDockWindowMgr IsNot Nothing Then
        lUID = New ESRI.ArcGIS.esriSystem.UIDClass
        lUID.Value = "{622bb91c-b846-4577-b4de-dd41e45fae8c}"
        sDockableWindow = mxDockWindowMgr.GetDockableWindow(lUID)
      Else
        sDockableWindow = Nothing
      End If
    End If
    Return CType(sDockableWindow, ESRI.ArcGIS.Framework.DockableWindow)
  End Function

  Friend Sub Initialize(ByRef aFLayer As IFeatureLayer, ByRef aImgTool As GeODinObject.ComToolShowImage)
    lstBox.ClearSelected()
    mImgTool = aImgTool
    lstBox.BeginUpdate()
    ' The handler is detached while DataSource and the member names change, because rebinding can
    ' raise SelectedIndexChanged before ValueMember is set, when SelectedValue would not yet be
    ' the key.
    RemoveHandler lstBox.SelectedIndexChanged, AddressOf lstBox_SelectedIndexChanged
    ' Builds the list from the layer by passing the field name INVID to OxComToolModul.GetObjList.
    mObjList = OxComToolModul.GetObjList(aFLayer, "INVID")
    mOldIndex = -1
    lstBox.DataSource = mObjList
    lstBox.DisplayMember = "Val"
    ' The Key of each ObjRecord becomes SelectedValue, the id passed to GetDrawingImage; Val is
    ' what the list shows.
    lstBox.ValueMember = "Key"
    AddHandler lstBox.SelectedIndexChanged, AddressOf lstBox_SelectedIndexChanged
    lstBox.EndUpdate()

    ' Selecting the first entry with the handler attached again raises SelectedIndexChanged, so
    ' the first object's image is shown at once.
    If mObjList.Count > 0 Then
      lstBox.SetSelected(0, True)
    End If
  End Sub


  ''' <summary>
  ''' The old image is disposed before any replacement so that repeated selections do not pile up
  ''' bitmaps. Index -1 means nothing is selected, and the picture is cleared.
  ''' </summary>
  Private Sub lstBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstBox.SelectedIndexChanged
    If Not Me.picBox.Image Is Nothing Then
      Me.picBox.Image.Dispose()
    End If
    If lstBox.SelectedIndex = -1 Then
      Me.picBox.Image = Nothing
    ElseIf lstBox.SelectedIndex <> mOldIndex Then
      ' From here the box owns the returned image until the next selection or OnDestroy disposes
      ' it.
      Me.picBox.Image = mImgTool.GetDrawingImage(lstBox.SelectedValue.ToString)
    End If

  End Sub

End Class
