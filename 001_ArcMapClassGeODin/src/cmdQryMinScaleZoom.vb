' Sets the active map's scale to the stored minimum scale for current-extent queries, returning
' the view to the scale captured by the set command. The value comes from the ocSettings instance
' obtained in OnCreate. The command is enabled only while the GeODin extension is enabled, a
' positive scale is stored and the active view is a map. Any failure during the zoom is reported
' in a single message box.
Imports Drametix.GeODinXtn
Imports Drametix.GeODinXtn.Utility
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Zooms the map to the QueryMinScale used by Querys with CurrentExtent.
''' </summary>
<ComClass(cmdQryMinScaleZoom.ClassId, cmdQryMinScaleZoom.InterfaceId, cmdQryMinScaleZoom.EventsId), ProgId("ArcMapClassGeODin.cmdQryMinScaleZoom")>
Public NotInheritable Class cmdQryMinScaleZoom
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
    ''' These GUIDs give the class its COM identity, and registration keys the ArcMap category entry
    ''' on the class GUID, so a change needs registering again.
    ''' </summary>
    Public Const ClassId As String = "fcd663ea-0c4d-11e2-892e-0800200c9a66"
    Public Const InterfaceId As String = "fcd663eb-0c4d-11e2-892e-0800200c9a66"
    Public Const EventsId As String = "fcd663ec-0c4d-11e2-892e-0800200c9a66"
    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Private m_settings As ArcMapClassGeODin.GeODinXtn.ocSettings

    Public Sub New()
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim varExtension As GeODinExtension = GeODinExtension.GetGeODinExtension

        m_category = "GeODin"
        m_caption = "Zoom To Query MinScale"
        m_message = "Zoom to the MinScale for Querys with MapView-Extent."
        m_toolTip = "Zoom To Query MinScale."
        m_caption = varExtension.GetResTerm("cmdQryMinScaleZoom_Caption")
        m_message = varExtension.GetResTerm("cmdQryMinScaleZoom_Message")
        m_toolTip = varExtension.GetResTerm("cmdQryMinScaleZoom_ToolTip")
        m_name = "GeODin_cmdQryMinScaleZoom"

        Try
            m_bitmap = My.Resources.QueryMinScaleZoom_16
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)
            ' The settings reference is taken only when a hook is given. Without it, later reads
            ' of QryMinScale throw and are caught.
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
                ' A positive stored scale is required. GetMapScale is then called only so that a
                ' missing document or a non-map active view throws and the Catch returns False.
                If m_settings.QryMinScale > 0 Then
                    Dim CD As Double = GetMapScale()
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
            ' Repeats the Enabled guard inside the Try, so a missing scale ends in the same
            ' message box as any other failure.
            If m_settings.QryMinScale <= 0 Then
                Throw New System.ApplicationException("Extension MinScale is not yte set!")
            End If

            Dim doc As ESRI.ArcGIS.ArcMapUI.IMxDocument = TryCast(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            Dim map As ESRI.ArcGIS.Carto.IMap = TryCast(doc.ActivatedView, ESRI.ArcGIS.Carto.IMap)
            Dim OldMinScale = map.MapScale
            ' For example, a map at 1:200000 with 25000 stored is set to 1:25000, while a stored
            ' number larger than the current scale zooms out instead.
            map.MapScale = m_settings.QryMinScale
            ' Redraws the active view so the display shows the map at the new scale.
            doc.ActivatedView.Refresh()
        Catch ex As Exception
            MsgBox("Zoom To Query MinScale konnte nicht ausgeführt werden!", MsgBoxStyle.Critical, "GeODinXtn - " & Caption)
        End Try
    End Sub
    ''' <summary>
    ''' Same lookup as in the set command. It throws rather than returns when the document or a map
    ''' view is absent, and Enabled relies on that.
    ''' </summary>
    Private Function GetMapScale()
        Dim varDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument = TryCast(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        Dim varMap As ESRI.ArcGIS.Carto.IMap = TryCast(varDocument.ActivatedView, ESRI.ArcGIS.Carto.IMap)

        Return varMap.MapScale
    End Function
End Class
