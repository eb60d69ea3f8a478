' Implements a COM-registered ArcMap dockable window that lists the objects of a feature layer and
' shows an image for the one selected. Registration adds the class to ArcMap's dockable-window
' category, and the constructor records the instance in sOxFrmComToolPicture. ShowPicture looks up
' the window through the cached GetDockableWindow, fills the recorded instance through Initialize,
' then shows it. Initialize binds the list to key/value pairs from the layer. The selection
' handler asks the image tool passed in for the picture of the selected key and disposes the
' previous image each time.
Option Explicit On
Option Strict On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices.Marshal
Imports ArcMapClassGeODin.TELVIRIX

<System.Runtime.InteropServices.Guid("622bb91c-b846-4577-b4de-dd41e45fae8c")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<ComClass("622bb91c-b846-4577-b4de-dd41e45fae8c", "f33447f0-7f2b-4ecc-a7df-25d94e5b1bcc", "ee47ef22-435b-4009-b28a-fed4032efefe")> _
<System.Runtime.InteropServices.ProgId("ArcMapClassGeODin.OxFrmComToolPicture")> _
Partial Public Class OxComToolFrmPicture
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef

#Region "COM Registration"
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so the key reads
        ' CLSID\{guid} for this class's GUID.
        ESRI.ArcGIS.ADF.CATIDs.MxDockableWindows.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ESRI.ArcGIS.ADF.CATIDs.MxDockableWindows.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
#End Region

#Region "Windows Form Designer generated code "
    'This call is required by the Windows Form Designer.
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Stores this instance in a shared field so the shared ShowPicture can reach the
        ' constructed window.
        sOxFrmComToolPicture = Me
    End Sub

#End Region

#Region "Public properties "
    ''' <summary>A description of the window, used as the window's title.</summary>
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            Return "GeODin Extension"
        End Get
    End Property
    '''<summary>Handle of the dockable window.</summary>
    Public ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            ' ArcMap hosts the control through this window handle.
            Return Handle.ToInt32
        End Get
    End Property
    ''' <summary>An identifier for the window.</summary>
    ''' <returns>The name of this control.</returns>
    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
        Get
            Return Name
        End Get
    End Property
#End Region

#Region "Public methods "
    ''' <summary>Called when the dockable window is created.</summary>
    ''' <param name="hook">The application hook (an <see cref="T:IApplication" /> reference).</param>
    Public Overloads Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
        mApplication = CType(hook, IApplication)
    End Sub

    ''' <summary>Called when the window is being destroyed</summary>
    ''' <remarks>Frees the displayed image.</remarks>
    Public Overloads Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy
        ' Disposes the current image so its resources go with the window, and clears the reference
        ' so nothing draws a disposed image.
        If picBox.Image IsNot Nothing Then
            picBox.Image.Dispose()
            picBox.Image = Nothing
        End If
    End Sub

    '''<summary>Returns the UserData (always Nothing).</summary>
    Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            Return Nothing
        End Get
    End Property

#End Region

    Public Shared Sub ShowPicture(ByRef aFLayer As IFeatureLayer, ByRef aImgTool As GeODinObject.ComToolShowImage)
        ' Initialize runs on the instance recorded by the constructor, not on the object returned
        ' here, which is only used to show the window.
        Dim aDockableWindow As DockableWindow = GetDockableWindow(ArcGisModul.GetApplication)
        sOxFrmComToolPicture.Initialize(aFLayer, aImgTool)
        aDockableWindow.Show(True)
    End Sub

    Public Shared Function GetDockableWindow(ByVal hook As Object) As DockableWindow
        Dim aDockWinManager As IDockableWindowManager
        Dim aUID As UID = New UIDClass
        'was DockWin Object created already?
        If sDockableWindow Is Nothing Then
            aDockWinManager = CType(hook, IDockableWindowManager)
            If aDockWinManager IsNot Nothing Then
                aUID = New UIDClass
                ' The UID must match the class GUID registered above, or the manager won't return
                ' this window.
                aUID.Value = "{622bb91c-b846-4577-b4de-dd41e45fae8c}"
                sDockableWindow = aDockWinManager.GetDockableWindow(aUID)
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
        ' The handler is detached while the data source changes, because binding raises
        ' SelectedIndexChanged and would load images for intermediate selections.
        RemoveHandler lstBox.SelectedIndexChanged, AddressOf lstBox_SelectedIndexChanged
        mObjList = GetObjList(aFLayer, "INVID")
        ' With mOldIndex reset to -1, any selected index differs from it, so the first selection
        ' loads an image.
        mOldIndex = -1
        lstBox.DataSource = mObjList
        ' Items display their Val, and SelectedValue returns their Key, which is the text later
        ' passed to GetDrawingImage.
        lstBox.DisplayMember = "Val"
        lstBox.ValueMember = "Key"
        AddHandler lstBox.SelectedIndexChanged, AddressOf lstBox_SelectedIndexChanged
        lstBox.EndUpdate()
        If mObjList.Count > 0 Then
            ' Selecting the first item after the handler is reattached loads its image; an empty
            ' list stays without a selection.
            lstBox.SetSelected(0, True)
        End If
    End Sub

    Private Sub lstBox_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles lstBox.SelectedIndexChanged
        If picBox.Image IsNot Nothing Then
            picBox.Image.Dispose()
        End If
        ' With no selection, the disposed image is replaced by no image.
        If lstBox.SelectedIndex = -1 Then
            picBox.Image = Nothing
        Else
            If lstBox.SelectedIndex <> mOldIndex Then
                ' The image comes from the tool given to Initialize, looked up by the selected
                ' item's key.
                picBox.Image = mImgTool.GetDrawingImage(lstBox.SelectedValue.ToString)
            End If
        End If
    End Sub
End Class
