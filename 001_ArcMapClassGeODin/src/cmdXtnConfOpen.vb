' Lets the user pick a configuration file through the catalog dialog held by the shared ocSettings
' instance, then loads that file into the instance's user properties. The caption, message and
' tooltip come from resource terms fetched through the extension in the constructor, and these
' replace the literal defaults assigned just before. Enablement tracks the extension's IsEnabled
' flag.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports System.IO
<ComClass(cmdXtnConfOpen.ClassId, cmdXtnConfOpen.InterfaceId, cmdXtnConfOpen.EventsId), _
 ProgId("ArcMapClassGeODin.cmdXtnConfOpen")> _
Public NotInheritable Class cmdXtnConfOpen
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "e233a29f-3af5-4797-8d6a-40661e2d8e24"
    Public Const InterfaceId As String = "315bc7e4-eaf2-448a-8b5e-1399f3c1f264"
    Public Const EventsId As String = "137c5aef-0e9e-4970-ab5c-1ce9a6ab5e52"
#End Region

    Public Sub New()
        Dim gxtn As GeODinExtension = GeODinExtension.GetGeODinExtension
        m_category = "GeODin"
        m_caption = "Config-File load"
        m_message = "to select and load a Config-File"
        m_toolTip = "Config-File load"
        m_caption = gxtn.GetResTerm("cmdXtnConfOpen_Caption")
        m_message = gxtn.GetResTerm("cmdXtnConfOpen_Message")
        m_toolTip = gxtn.GetResTerm("cmdXtnConfOpen_ToolTip")
        m_name = "GeODin_cmdXtnConfOpen"

        Try
            m_bitmap = My.Resources.Resources.GenericOpen_16
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return GeODinExtension.IsEnabled
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)

    End Sub

    Public Overrides Sub OnClick()
        Dim td As GeODinXtn.ocSettings
        td = GeODinXtn.ocSettings.GetSelf

        Dim gxdlg As ESRI.ArcGIS.CatalogUI.IGxDialog = td.ConfFileGxDialog
        Dim items As ESRI.ArcGIS.Catalog.IEnumGxObject = Nothing
        ' DoModalOpen returns False when the dialog is cancelled, and then nothing is loaded. Only
        ' the first selected item is read from the enumeration.
        If gxdlg.DoModalOpen(0, items) Then
            Dim item As ESRI.ArcGIS.Catalog.IGxObject = items.Next
            ' Passing the path through FileInfo gives its absolute form, which Load receives
            ' together with the current UserProperties.
            Dim ifo As New FileInfo(item.FullName)
            td.Load(ifo.FullName, td.UserProperties)
        End If
    End Sub

End Class
