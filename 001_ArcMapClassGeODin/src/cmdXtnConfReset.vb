' Reloads the last saved user settings file into the shared ocSettings instance, passing only the
' usrConfFile key. The settings reference is taken in OnCreate so that Enabled and Tooltip can
' read it, and it is fetched again on each click. The tooltip shows the user file path. Captions
' replace their literal defaults with resource terms from the extension.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
<ComClass(cmdXtnConfReset.ClassId, cmdXtnConfReset.InterfaceId, cmdXtnConfReset.EventsId), _
 ProgId("ArcMapClassGeODin.cmdXtnConfReset")> _
Public NotInheritable Class cmdXtnConfReset
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "3aba364a-73ef-483c-845b-c24a9a216f79"
    Public Const InterfaceId As String = "eb5e7011-9f8a-48e9-b3f2-bf4a8b686baa"
    Public Const EventsId As String = "f1deae63-c2e7-4777-9f43-ded3e77a956f"
#End Region

    Private mSettings As GeODinXtn.ocSettings

    Public Sub New()
        Dim gxtn As GeODinExtension = GeODinExtension.GetGeODinExtension
        m_category = "GeODin"
        m_caption = "Config-File reset"
        m_message = "to reset the last saved user settings"
        m_toolTip = "Config-File reset"
        m_caption = gxtn.GetResTerm("cmdXtnConfReset_Caption")
        m_message = gxtn.GetResTerm("cmdXtnConfReset_Message")
        m_toolTip = gxtn.GetResTerm("cmdXtnConfReset_ToolTip")
        m_name = "GeODin_cmdXtnConfReset"
    End Sub

    Public Overrides ReadOnly Property Tooltip() As String
        Get
            Return mSettings.UserFile
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The command is disabled while the extension is off or no configuration file name is
            ' set, and an empty string counts as unset.
            Return GeODinExtension.IsEnabled AndAlso Not String.IsNullOrEmpty(mSettings.ConfFile)
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        mSettings = GeODinXtn.ocSettings.GetSelf
    End Sub

    Public Overrides Sub OnClick()
        mSettings = GeODinXtn.ocSettings.GetSelf
        ' Load receives the user file path and a one-element key array naming usrConfFile.
        mSettings.Load(mSettings.UserFile, New String() {"usrConfFile"})
    End Sub

End Class
