' ArcMap command that shows or hides one dockable window identified by a fixed GUID. OnCreate
' keeps the application hook, looks the window up through the application's dockable-window
' manager, and enables the command only when that lookup yields a window. Each click flips the
' window's visibility. Checked reads the window's current visibility, so the button state also
' follows the window when it is closed some other way. The shared register functions add or remove
' the class in the ArcMap commands component category during COM registration.
Imports System.Drawing
Imports System.Windows.Forms

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' A command that shows, hides or toggles the visibility of a dockable window.  Because
''' the command performs a toggle action it implements the Checked property.
''' 
''' A reference is required to ESRI.ArcGIS.Framework.
''' </summary>
<ComClass(GeODinFrmPropertyCommand.ClassId, GeODinFrmPropertyCommand.InterfaceId, GeODinFrmPropertyCommand.EventsId), _
 ProgId("ArcMapClassGeODin.GeODinFrmPropertyCommand")> _
Public NotInheritable Class GeODinFrmPropertyCommand
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub
#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces in String.Format, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid-of-type}, the layout the category registrar expects.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Must match the ComClass attribute on the class.
    ''' </summary>
    Public Const ClassId As String = "059dcabc-ac25-4936-9f00-df2693427f31"
    ''' <summary>
    ''' InterfaceId and EventsId, like ClassId, are fixed COM identities referenced by the ComClass
    ''' attribute, so changing them changes the registered identity of the command.
    ''' </summary>
    Public Const InterfaceId As String = "2a66f078-2a9a-4333-ae07-c4a1fd0b7943"
    Public Const EventsId As String = "f86f09a3-dcfb-417b-bb89-4ef7d490b6f0"

    Private m_application As IApplication
    Private m_dockableWindow As IDockableWindow
    ''' <summary>
    ''' This must equal the id the target window is registered under, because SetupDockableWindow
    ''' passes it to GetDockableWindow to find the window.
    ''' </summary>
    Private Const DockableWindowGuid As String = "{6303e05e-f3eb-4e03-a5ac-b9bdcff9e38f}"

    Public Sub New()
        MyBase.New()

        MyBase.m_category = "DeveloperTemplate" 'localizable text 
        MyBase.m_caption = "Show/Hide Window" 'localizable text
        MyBase.m_message = "Command toggles dockable window visibility (VB.Net)"   'localizable text 
        MyBase.m_toolTip = "Toggle Dockable Window (VB.Net)"  'localizable text 
        MyBase.m_name = "DeveloperTemplate_GeODinFrmPropertyCommand"   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

        Try
            ' The icon is loaded from an embedded resource named after the class, here
            ' GeODinFrmPropertyCommand.bmp; if that fails, the error is only traced and m_bitmap
            ' stays unset.
            Dim bitmapResourceName As String = Me.GetType().Name & ".bmp"
            MyBase.m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)
        End If

        If Not m_application Is Nothing Then
            SetupDockableWindow()
            ' The lookup runs only here, so if no window is found the command stays disabled,
            ' because OnClick does not retry it.
            m_enabled = (Not m_dockableWindow Is Nothing)
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        If Not m_dockableWindow Is Nothing Then
            If m_dockableWindow.IsVisible() Then
                m_dockableWindow.Show(False)
            Else
                m_dockableWindow.Show(True)
            End If
            ' m_checked records the state after the toggle, but the Checked override below queries
            ' the window directly each time.
            m_checked = m_dockableWindow.IsVisible()
        End If
    End Sub

    Public Overrides ReadOnly Property Checked As Boolean
        Get
            Return (Not m_dockableWindow Is Nothing) AndAlso (m_dockableWindow.IsVisible())
        End Get
    End Property

    Private Sub SetupDockableWindow()
        ' The window is looked up once and then cached in m_dockableWindow for later calls.
        If Me.m_dockableWindow Is Nothing Then
            ' The window manager is reached by casting the application object itself, which
            ' requires m_application to be set by OnCreate first.
            Dim windowManager As IDockableWindowManager = DirectCast(Me.m_application, IDockableWindowManager)
            If Not windowManager Is Nothing Then
                Dim windowID As UID = New UIDClass()
                windowID.Value = DockableWindowGuid
                Me.m_dockableWindow = windowManager.GetDockableWindow(windowID)
            End If
        End If
    End Sub

End Class
