Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Forms

<ComClass(cmdXtnInfo.ClassId, cmdXtnInfo.InterfaceId, cmdXtnInfo.EventsId), _
 ProgId("ArcMapClassGeODin.cmdXtnInfo")> _
Partial Public NotInheritable Class cmdXtnInfo
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These values identify the command to COM and to the ArcMap command category. Changing them
    ''' breaks existing registrations and any toolbar that references this command.
    ''' </summary>
    Public Const ClassId As String = "3048bfc2-8c27-4582-b26b-0e1fafa7f5e1"
    Public Const InterfaceId As String = "d76cb651-c13d-4bbc-a1da-9067c8faa0f4"
    Public Const EventsId As String = "71494f1a-15d4-46f1-abcd-914ef7bb9f4d"
#End Region

    Private mApplication As IApplication
    Private mGdExtension As GeODinExtension

    ''' <summary>
    ''' The extension must exist at construction time, because all three texts come from its
    ''' resource terms.
    ''' </summary>
    Public Sub New()
        mGdExtension = GeODinExtension.GetGeODinExtension
        m_category = "GeODin"
        m_caption = mGdExtension.GetResTerm("cmdXtnInfo_Caption")
        m_message = mGdExtension.GetResTerm("cmdXtnInfo_Message")
        m_toolTip = mGdExtension.GetResTerm("cmdXtnInfo_ToolTip")
        m_name = "GeODin_cmdXtnInfo"

        Try
            ' Resolves to the embedded resource "cmdXtnInfo.bmp" next to this type's namespace.
            ' Renaming the class changes the name that is looked up.
            Dim bitmapResourceName As String = Me.GetType().Name & ".bmp"

            Dim bmp As New Bitmap(Me.GetType(), bitmapResourceName)

            m_bitmap = bmp
        Catch ex As Exception
            ' A missing bitmap is only traced, and the command stays usable without an icon.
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
        ' The doubled braces produce literal braces around the GUID in the registry key path.
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
#End Region

    ''' <summary>
    ''' With a Nothing hook, neither the application nor the enabled flag is touched.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The cast precedes the ArcMap check, so a hook without IApplication throws here.
            mApplication = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim Info As New frmXtnInfo
        ' Strips leading and trailing dots from the caption, e.g. "About..." becomes "About".
        Info.Text = Caption.Trim("."c)
        Info.StartPosition = FormStartPosition.CenterParent
        ' Modal: the click blocks until the info form is closed.
        Info.ShowDialog()
        Info.Dispose()
    End Sub
End Class
