Imports Drametix.GeODinXtn
Imports Drametix.GeODinXtn.Utility
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry


''' <summary>
''' This class implements an ArcGIS command by extending the BaseCommand ArcGIS base class.
''' BaseCommand implements many standard commands to allow easy maintenance of enabling and
''' disabling. For Toolbar and Menu frameworks, these classes also implement the basic
''' ICommand interface. For Toolbar command items and buttons to work in ArcGIS, the Command
''' must be a Toolbar command item and implement the ICommand interface.
''' </summary>
<ComClass(cmdQryExtentUpdate.ClassId, cmdQryExtentUpdate.InterfaceId, cmdQryExtentUpdate.EventsId), ProgId("ArcMapClassGeODin.cmdQryExtentUpdate")>
Partial Public NotInheritable Class cmdQryExtentUpdate
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal, which gives
        ' HKEY_CLASSES_ROOT\CLSID\{654d0ada-64a8-4149-a269-7a3197518592} as the key for the ArcMap
        ' command category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub
    <ComRegisterFunction()> _
    <ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registration 
        ArcGISCategoryRegistration(registerType)

    End Sub
    <ComUnregisterFunction()> _
    <ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Unregistration 
        ArcGISCategoryUnregistration(registerType)

    End Sub
#End Region


    Public Const ClassId As String = "654d0ada-64a8-4149-a269-7a3197518592"
    Public Const InterfaceId As String = "d276e911-8209-43b8-9719-c5316fe5ef3b"
    Public Const EventsId As String = "51e57b26-28c9-43e1-b1c1-ed2b0dfde93f"
    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Private m_extension As GeODinExtension
    Public Sub New()
        ' The extension must be fetched before any text is set, because caption, message and
        ' tooltip are resource terms read through it.
        m_extension = GeODinExtension.GetGeODinExtension
        m_category = "GeODin"
        m_caption = m_extension.GetResTerm("cmdQryExtentUpdate_Caption")
        m_message = m_extension.GetResTerm("cmdQryExtentUpdate_Message")
        m_toolTip = m_extension.GetResTerm("cmdQryExtentUpdate_ToolTip")
        m_name = "GeODin_cmdQryExtentUpdate"

        Try
            'Query current
            m_bitmap = My.Resources.QueryExtentCurrent_16
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'set to run only if GeODin Extension is enabled
            Try
                If GeODinExtension.IsEnabled Then
                    ' The command needs both a map for extent queries and at least one query that
                    ' uses the current extent. Any exception disables the command instead of
                    ' reaching ArcMap.
                    Return m_extension.GetQueryExtentMap(False) IsNot Nothing AndAlso
                            gGeODin.Databases.ExistsQryWihtCurrentExtent
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub


    Public Overrides Sub OnClick()
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim GoQueryUpdException As GoQueryUpdateException = Nothing
        ' Any exception other than GoQueryUpdateException, including one from the update, skips
        ' the refresh and is reported by the outer Catch.
        Try
            pMap = m_extension.GetQueryExtentMap(True)

            ' With no map for extent queries, the click does nothing.
            If Not pMap Is Nothing Then
                ArcMapClassGeODin.TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)
                ' Only a GoQueryUpdateException is held back here. The map is still refreshed
                ' after a failed update, and the message appears after the redraw.
                Try
                    gGeODin.Databases.QueryExtentUpdate(pMap)
                Catch ex As GoQueryUpdateException
                    GoQueryUpdException = ex
                End Try
                CType(pMap, ESRI.ArcGIS.Carto.IActiveView).Refresh()
                If GoQueryUpdException IsNot Nothing Then
                    ' The dialog offers a Help button next to OK.
                    MsgBox(GoQueryUpdException.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly + MsgBoxStyle.MsgBoxHelp, _
                        gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
        End Try
    End Sub

End Class
