Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
''' <summary>
''' ArcMap command that brings the GeODin database application to the front. It is registered under
''' the ArcMap command category by its ClassId, so changing the GUIDs below orphans existing
''' registrations and toolbar placements.
''' </summary>
<ComClass(GeODinCommandAny.ClassId, GeODinCommandAny.InterfaceId, GeODinCommandAny.EventsId), _
 ProgId("ArcMapClassGeODin.GeODinCommandAny")> _
Public NotInheritable Class GeODinCommandAny
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "749fb4f3-6a0d-470c-be7c-1eb530bf667c"
    Public Const InterfaceId As String = "7078135e-c318-4475-bc58-0139a05c87c8"
    Public Const EventsId As String = "21a15c41-09c0-4894-af2b-dbc234fd58af"
#End Region

    Private m_application As IApplication

    Public Sub New()
        m_category = "GeODin"
        m_caption = "GeODin Development"
        m_message = "Any Command"
        m_toolTip = "GeODin Development"
        m_name = "cmdGeODinAny"

        Try
            Dim bitmapResourceName As String = Me.GetType().Name & ".bmp"
            bitmapResourceName = "cmdXtnAny.bmp"

            ' Loads an embedded resource resolved against this type's assembly and namespace.
            Dim bmp As New Bitmap(Me.GetType(), bitmapResourceName)

            m_bitmap = bmp
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Overloads Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Overloads Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces, e.g.
        ' HKEY_CLASSES_ROOT\CLSID\{749fb4f3-6a0d-470c-be7c-1eb530bf667c}.
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The cast runs before the ArcMap check, so a hook without IApplication throws instead
            ' of disabling the command.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        ' When no GeODin object is available, the click does nothing.
        Dim GeODin As GeODinObject = GeODinObject.GetGeODinObject
        If GeODin IsNot Nothing Then
            GeODin.ComObjectToTop()
        End If
    End Sub
End Class
