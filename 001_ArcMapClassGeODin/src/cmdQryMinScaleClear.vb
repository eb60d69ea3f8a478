' Resets the shared minimum scale for current-extent queries to zero, the value the other
' query-scale commands read as not set. The ocSettings instance is fetched once in OnCreate and
' kept, so Enabled and OnClick both depend on OnCreate having received a hook. The button is
' offered only while the GeODin extension is enabled, a minimum scale is stored and the active
' view is a map. Errors during that check disable the button, and errors on click show a message
' box.
Imports System.Runtime.InteropServices
Imports Drametix.GeODinXtn
Imports Drametix.GeODinXtn.Utility

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework


''' <summary>
''' Clears the QueryMinScale used by Querys with CurrentExtent.
''' </summary>
<ComClass(cmdQryMinScaleClear.ClassId, cmdQryMinScaleClear.InterfaceId, cmdQryMinScaleClear.EventsId), ProgId("ArcMapClassGeODin.cmdQryMinScaleClear")>
Public NotInheritable Class cmdQryMinScaleClear
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registration 
        ArcGISCategoryRegistration(registerType)

    End Sub
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Unregistration 
        ArcGISCategoryUnregistration(registerType)

    End Sub
#End Region

    ''' <summary>
    ''' These GUIDs follow the set command's identifiers in the same sequence and must stay distinct
    ''' from them and from the zoom command's.
    ''' </summary>
    Public Const ClassId As String = "fcd663e7-0c4d-11e2-892e-0800200c9a66"
    Public Const InterfaceId As String = "fcd663e8-0c4d-11e2-892e-0800200c9a66"
    Public Const EventsId As String = "fcd663e9-0c4d-11e2-892e-0800200c9a66"
    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Private m_settings As ArcMapClassGeODin.GeODinXtn.ocSettings

    ''' <summary>
    ''' The extension is fetched here only to look up the localized caption, message and tooltip by
    ''' resource key.
    ''' </summary>
    Public Sub New()
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim varExtension As GeODinExtension = GeODinExtension.GetGeODinExtension

        m_category = "GeODin" 'localizable text 
        m_caption = "Clear Query MinScale" 'localizable text 
        m_message = "Clear the MinScale for Querys with MapView-Extent." 'localizable text 
        m_toolTip = "Clear Query MinScale" 'localizable text 
        m_caption = varExtension.GetResTerm("cmdQryMinScaleClear_Caption") 'localizable text 
        m_message = varExtension.GetResTerm("cmdQryMinScaleClear_Message") 'localizable text 
        m_toolTip = varExtension.GetResTerm("cmdQryMinScaleClear_ToolTip") 'localizable text 
        m_name = "GeODin_cmdQryMinScaleClear"

        Try
            m_bitmap = My.Resources.QueryMinScaleClear_16
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)
            ' The settings reference stays Nothing when OnCreate gets no hook. Enabled then throws
            ' on it and reports False.
            m_settings = ArcMapClassGeODin.GeODinXtn.ocSettings.GetSelf

            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub


    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Try
                If Not GeODinExtension.IsEnabled Then Return False
                ' Zero or a negative value means no minimum scale is stored, so there is nothing
                ' to clear.
                If m_settings.QryMinScale > 0 Then
                    Dim varDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument = TryCast(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                    ' TryCast yields Nothing when the active view is not a map, such as a page
                    ' layout, and the next line then disables the command.
                    Dim varMap As ESRI.ArcGIS.Carto.IMap = TryCast(varDocument.ActivatedView, ESRI.ArcGIS.Carto.IMap)
                    If varMap Is Nothing Then Return False
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Overrides Sub OnClick()
        Try
            ' Zero makes the Enabled checks of this command and the zoom command return False
            ' until a scale is set again.
            m_settings.QryMinScale = 0
        Catch ex As Exception
            MsgBox("Clear Query MinScale konnte nicht ausgeführt werden!", MsgBoxStyle.Critical, "GeODinXtn - " & Caption)
        End Try
    End Sub
End Class
