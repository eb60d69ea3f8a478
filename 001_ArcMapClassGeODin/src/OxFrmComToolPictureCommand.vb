' ArcMap command that shows or hides one dockable window, identified by a fixed GUID. COM
' registration places the command in the ArcMap commands category. OnCreate receives the
' application hook, looks the window up once through the dockable window manager, and enables the
' command only if the window was found. OnClick flips the window's visibility, and Checked reads
' the live visibility, so the button state follows the window even when it is shown or hidden
' elsewhere.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' A sample command that toggles a dockable window's visibility.
''' </summary>
<ComClass(OxFrmComToolPictureCommand.ClassId, OxFrmComToolPictureCommand.InterfaceId, OxFrmComToolPictureCommand.EventsId), _
 ProgId("ArcMapClassGeODin.OxFrmComToolPictureCommand")> _
Public NotInheritable Class OxFrmComToolPictureCommand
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

  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    ' The registry key is built from the type's GUID, the one given by ClassId through the
    ' ComClass attribute.
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    MxCommands.Register(regKey)
  End Sub

  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    MxCommands.Unregister(regKey)
  End Sub
#End Region

#Region "Class Members"
  ''' <summary>
  ''' These COM identifiers fix the command's identity in the registry. Changing them makes it a
  ''' different COM class to ArcMap.
  ''' </summary>
  Public Const ClassId As String = "050ab994-445f-42df-ba27-4f45822f3385"
  Public Const InterfaceId As String = "d301e381-bc17-453c-8e14-01f65ad8d156"
  Public Const EventsId As String = "54916ddc-8d38-4a9c-b4c5-4c79bf97848d"

  Private m_application As IApplication
  Private m_dockableWindow As IDockableWindow
  ''' <summary>
  ''' ID of the dockable window this command toggles. GetDockableWindow returns the window
  ''' registered under it.
  ''' </summary>
  Const DockableWindowGuid As String = "{622bb91c-b846-4577-b4de-dd41e45fae8c}"
#End Region

  Public Sub New()
    MyBase.m_category = "DeveloperTemplate"
    MyBase.m_caption = "Show/Hide Window"
    MyBase.m_message = "Command toggles dockable window visibility (VB.Net)"
    MyBase.m_toolTip = "Toggle Dockable Window (VB.Net)"
    MyBase.m_name = "DeveloperTemplate_OxFrmComToolPictureCommand" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

    Try
      ' The bitmap is read from an embedded resource named after the class,
      ' OxFrmComToolPictureCommand.bmp. If it cannot be loaded, the failure is only traced and the
      ' command has no image.
      Dim resourceName As String = GetType(OxFrmComToolPictureCommand).Name & ".bmp"
      MyBase.m_bitmap = New Bitmap(GetType(OxFrmComToolPictureCommand), resourceName)
    Catch ex As Exception
      System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
    End Try
  End Sub

#Region "Overridden Class Methods"
  ''' <summary>
  ''' Occurs when this command is created
  ''' </summary>
  ''' <param name="hook">Instance of the application</param>
  Public Overrides Sub OnCreate(ByVal hook As Object)
    If hook IsNot Nothing Then
      ' CType throws if the hook is not an IApplication.
      m_application = CType(hook, IApplication)
    End If

    If m_application IsNot Nothing Then
      SetupDockableWindow()
      ' The command stays disabled when no window is registered under that ID.
      m_enabled = m_dockableWindow IsNot Nothing
    Else
      m_enabled = False
    End If
  End Sub

  ''' <summary>
  ''' Occurs when this command is clicked
  ''' </summary>
  Public Overrides Sub OnClick()
    If m_dockableWindow IsNot Nothing Then
      If m_dockableWindow.IsVisible() Then
        m_dockableWindow.Show(False)
      Else
        m_dockableWindow.Show(True)
      End If

      m_checked = m_dockableWindow.IsVisible()
    End If
  End Sub

  Public Overrides ReadOnly Property Checked() As Boolean
    Get
      ' Visibility is queried on every read rather than taken from m_checked, so the state also
      ' follows a window closed by other means.
      Return m_dockableWindow IsNot Nothing AndAlso m_dockableWindow.IsVisible()
    End Get
  End Property
#End Region

#Region "Class Implementation"
  Private Sub SetupDockableWindow()
    ' The window is looked up only once, and later calls keep the stored reference.
    If m_dockableWindow Is Nothing Then
      Dim windowManager As IDockableWindowManager = CType(m_application, IDockableWindowManager)
      If windowManager IsNot Nothing Then
        Dim winID As UID = New UIDClass()
        winID.Value = DockableWindowGuid
        m_dockableWindow = windowManager.GetDockableWindow(winID)
      End If
    End If
  End Sub
#End Region
End Class
