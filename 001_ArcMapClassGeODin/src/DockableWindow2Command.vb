' Provides an ArcMap command that toggles a second dockable window, found by its own GUID. Its
' logic matches the first window command. COM registration adds the class to the MxCommands
' category so ArcMap lists it. OnCreate stores the application hook, looks up the window once
' through the dockable window manager, and enables the command only when a window was found.
' OnClick switches visibility. Checked is recomputed from the window on every read.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' COM identity of the command. The ComClass class id and ClassId must hold the
''' same value, because registration writes the category under the CLSID key built from
''' registerType.GUID.
''' </summary>
<ComClass("5b45bda6-d6b1-410a-8b5d-02cf39950778", "2221bb53-9369-4c62-a1b9-2fe66b99e47f", _
"5f62c2f6-41a9-43c8-8566-27c898865025"), _
System.Runtime.InteropServices.ProgId("ArcMapClassGeODin.DockableWindow2Command")> _
Public NotInheritable Class DockableWindow2Command
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "5b45bda6-d6b1-410a-8b5d-02cf39950778"
    Public Const InterfaceId As String = "2221bb53-9369-4c62-a1b9-2fe66b99e47f"
    Public Const EventsId As String = "5f62c2f6-41a9-43c8-8566-27c898865025"
#End Region

#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escapes, so a type GUID g produces HKEY_CLASSES_ROOT\CLSID\{g}.
        ' Guid's default text form has no braces, so the format string supplies them.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Private m_application As IApplication
    Private m_dockableWindow As IDockableWindow
    ''' <summary>
    ''' Lookup key for the dockable window. It has to equal the GUID the target window is registered
    ''' under, or no window is found.
    ''' </summary>
    Private Const DockableWindowGuid As String = "{1b203ec9-cd06-4951-98d4-bf08ddfc4740}"

    Public Sub New()
        MyBase.New()

        m_category = "DeveloperTemplate" 'localizable text
        m_caption = "Show/Hide Window"  'localizable text
        m_message = "Command toggles dockable window visibility (VB.Net)" 'localizable text
        m_toolTip = "Toggle Dockable Window (VB.Net)"  'localizable text
        ' m_name must differ from the other window command's name so ArcMap can tell the two
        ' commands apart.
        m_name = "DeveloperTemplate_DockableWindow2Command" 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

        ' The icon is an embedded resource named after the class. A missing or invalid resource is
        ' only traced, and construction still succeeds without a bitmap.
        Try
            'Bitmap resources must have a namespace that at least includes the file as in:
            '<DefaultNamespace>.<FileName>.bmp
            Dim bitmapResourceName As String = Me.GetType().Name + ".bmp"
            m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' CType throws InvalidCastException if the hook is not an IApplication. A null hook
            ' leaves m_application unset.
            m_application = CType(hook, IApplication)
        End If

        If Not m_application Is Nothing Then
            SetupDockableWindow()
            ' A failed window lookup leaves the command disabled, so OnClick cannot be triggered
            ' through the UI.
            m_enabled = Not (m_dockableWindow Is Nothing)
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        If Not m_dockableWindow Is Nothing Then
            If m_dockableWindow.IsVisible Then
                m_dockableWindow.Show(False)
            Else
                m_dockableWindow.Show(True)
            End If

            ' Read back after Show, so m_checked holds the resulting visibility.
            m_checked = m_dockableWindow.IsVisible()
        End If
    End Sub

    Public Overrides ReadOnly Property Checked() As Boolean
        Get
            ' Reads the live visibility rather than m_checked, so the button also follows a window
            ' closed from its own frame.
            Return Not m_dockableWindow Is Nothing AndAlso m_dockableWindow.IsVisible()
        End Get
    End Property

    Private Sub SetupDockableWindow()
        ' The window is looked up only on first use and cached for later calls.
        If m_dockableWindow Is Nothing Then
            ' The ArcMap application object also implements IDockableWindowManager, which is used
            ' to find registered dockable windows.
            Dim pDockWinMgr As IDockableWindowManager = CType(m_application, IDockableWindowManager)

            If pDockWinMgr IsNot Nothing Then
                Dim pUID As UID = New UIDClass()
                pUID.Value = DockableWindowGuid
                m_dockableWindow = pDockWinMgr.GetDockableWindow(pUID)
            End If
        End If
    End Sub
End Class
