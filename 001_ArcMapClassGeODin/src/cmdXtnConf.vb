' Adds an ArcMap command that opens the GeODin property form on a new settings object built from
' the shared gGeODin instance. The constructor fetches the extension first because the caption,
' message and tooltip are looked up as localized resource terms. A missing bitmap is only traced,
' not raised.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
<ComClass(cmdXtnConf.ClassId, cmdXtnConf.InterfaceId, cmdXtnConf.EventsId), _
 ProgId("ArcMapClassGeODin.cmdXtnConf")> _
Public NotInheritable Class cmdXtnConf
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "3bab9216-f0f2-48e1-8fd8-67dbf9a94d25"
    Public Const InterfaceId As String = "fccff043-33e0-4105-9445-7c5e0a75d8a7"
    Public Const EventsId As String = "c8e1db47-c30b-431c-9ae9-a363c74f9452"
#End Region

    Public Sub New()
        Dim gxtn As GeODinExtension = GeODinExtension.GetGeODinExtension
        m_category = "GeODin"
        m_caption = gxtn.GetResTerm("cmdXtnConf_Caption")
        m_message = gxtn.GetResTerm("cmdXtnConf_Message")
        m_toolTip = gxtn.GetResTerm("cmdXtnConf_ToolTip")
        m_name = "GeODin_cmdXtnConf"

        Try
            m_bitmap = My.Resources.Resources.cmdXtnConf_16
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
    End Sub

    Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Enablement follows the extension's shared IsEnabled flag, and OnCreate keeps no hook
            ' state.
            Return GeODinExtension.IsEnabled
        End Get
    End Property

    Public Overrides Sub OnClick()
        ' Each click wraps gGeODin in a new Settings object before the form shows it.
        gGeODin.FrmProp.ShowPropSet(New GeODinExtension.Settings(gGeODin))
    End Sub

End Class
