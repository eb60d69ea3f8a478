' Captures the active map's current scale as the minimum scale shared by queries that use the
' current map extent, storing it in the shared ocSettings object. The captions come from the
' GeODin extension's resource terms. The command is enabled only while that extension is enabled
' and the document's active view is a map. Both the enabled check and the click read the scale
' through GetMapScale, so any failure there either disables the button or shows an error box.
Imports Drametix.GeODinXtn
Imports Drametix.GeODinXtn.Utility
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The QueryMinScal "Set" will take the current MapScale for settings to be Used by Querys with CurrentExtent!
''' </summary>
<ComClass(cmdQryMinScale.ClassId, cmdQryMinScale.InterfaceId, cmdQryMinScale.EventsId), ProgId("ArcMapClassGeODin.cmdQryMinScale")>
Public NotInheritable Class cmdQryMinScale
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs at COM registration and files the class GUID under the ArcMap commands category, so
    ''' ArcMap can list this command.
    ''' </summary>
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
    ''' These GUIDs fix the COM identity of the class, and registration keys the category entry on
    ''' the class GUID, so changing them means registering the command again.
    ''' </summary>
    Public Const ClassId As String = "fcd663e4-0c4d-11e2-892e-0800200c9a66"
    Public Const InterfaceId As String = "fcd663e5-0c4d-11e2-892e-0800200c9a66"
    Public Const EventsId As String = "fcd663e6-0c4d-11e2-892e-0800200c9a66"
    Private m_application As ESRI.ArcGIS.Framework.IApplication


    Public Sub New()
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim varExtension As GeODinExtension = GeODinExtension.GetGeODinExtension

        m_category = "GeODin" 'localizable text 
        m_caption = varExtension.GetResTerm("cmdQryMinScale_Caption") 'localizable text 
        m_message = varExtension.GetResTerm("cmdQryMinScale_Message") 'localizable text 
        m_toolTip = varExtension.GetResTerm("cmdQryMinScale_ToolTip") 'localizable text 
        m_name = "GeODin_cmdQryMinScale"

        Try
            m_bitmap = My.Resources.QueryMinScale_16
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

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


    ''' <summary>
    ''' GetMapScale is called here only to see whether it fails. When the active view is not a map,
    ''' such as a page layout, the cast yields Nothing and reading MapScale throws, which the Catch
    ''' turns into False.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Try
                If Not GeODinExtension.IsEnabled Then Return False
                Dim CD As Double = GetMapScale()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Overrides Sub OnClick()
        Dim varSettings As ArcMapClassGeODin.GeODinXtn.ocSettings = ArcMapClassGeODin.GeODinXtn.ocSettings.GetSelf

        Try
            ' Overwrites any earlier value. For example, a map at 1:50000 stores 50000, which the
            ' clear and zoom commands then treat as set because it is above zero.
            varSettings.QryMinScale = GetMapScale()
        Catch ex As Exception
            MsgBox("Query MinScale konnte nicht gesetzt werde!", MsgBoxStyle.Critical, "GeODinXtn - " & Caption)
        End Try
    End Sub
    ''' <summary>
    ''' Throws instead of returning when the document or a map view is missing, and Enabled relies
    ''' on that.
    ''' </summary>
    Private Function GetMapScale()
        Dim varDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument = TryCast(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        Dim varMap As ESRI.ArcGIS.Carto.IMap = TryCast(varDocument.ActivatedView, ESRI.ArcGIS.Carto.IMap)

        Return varMap.MapScale
    End Function
End Class
