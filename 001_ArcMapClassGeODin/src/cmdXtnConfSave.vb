' Writes the current user properties of the shared ocSettings instance back to the configuration
' file that it currently names. The settings reference is fetched in OnCreate, and both Enabled
' and Tooltip depend on it through ConfFile. With no file named, the command is disabled and the
' tooltip shows a fixed notice instead of a path. Captions are resource terms that replace literal
' defaults.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
<ComClass(cmdXtnConfSave.ClassId, cmdXtnConfSave.InterfaceId, cmdXtnConfSave.EventsId), _
 ProgId("ArcMapClassGeODin.cmdXtnConfSave")> _
Public NotInheritable Class cmdXtnConfSave
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "d5f82940-128a-4de1-8a03-69f54bf37ac2"
    Public Const InterfaceId As String = "49b0cc07-0383-4036-9c71-bea7263e1786"
    Public Const EventsId As String = "bc793e9c-b8cd-4b5b-9a04-9598087e5145"
#End Region

    Private mSettings As GeODinXtn.ocSettings

    Public Sub New()
        Dim gxtn As GeODinExtension = GeODinExtension.GetGeODinExtension
        m_category = "GeODin"
        m_caption = "Config-File save"
        m_message = "to save the current Config-File"
        m_toolTip = "Config-File save"
        m_caption = gxtn.GetResTerm("cmdXtnConfSave_Caption")
        m_message = gxtn.GetResTerm("cmdXtnConfSave_Message")
        m_toolTip = gxtn.GetResTerm("cmdXtnConfSave_ToolTip")
        m_name = "GeODin_cmdXtnConfSave"

        Try
            m_bitmap = My.Resources.Resources.GenericSave_16
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' A ConfFile that is Nothing or empty counts as no file loaded and disables the
            ' button.
            Return GeODinExtension.IsEnabled AndAlso Not String.IsNullOrEmpty(mSettings.ConfFile)
        End Get
    End Property

    Public Overrides ReadOnly Property Tooltip() As String
        Get
            If String.IsNullOrEmpty(mSettings.ConfFile) Then
                Return "Keine Config-Datei geladen!"
            Else
                Return mSettings.ConfFile
            End If
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        mSettings = GeODinXtn.ocSettings.GetSelf
    End Sub

    Public Overrides Sub OnClick()
        ' Saves to the path already held in ConfFile without any confirmation prompt.
        mSettings.Save(mSettings.ConfFile, mSettings.UserProperties)
    End Sub

End Class
