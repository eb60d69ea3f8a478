''' <summary>
''' Context-menu command that passes the query selected in the extension's explorer, together with
''' the feature layer selected when the menu opened, to FW.XtnQueryLayer.ConnectQuery. OnCreate
''' records the ArcMap application and OnPopup captures the selected layer into m_Lyr. Enabled reads
''' that field, and OnClick uses it, then refreshes the map. Exceptions during a click are shown
''' through the shared message box and do not reach the host.
''' </summary>
<ComClass(cmdXtnLayer_QryConnect.ClassId, cmdXtnLayer_QryConnect.InterfaceId, cmdXtnLayer_QryConnect.EventsId), _
 System.Runtime.InteropServices.ProgId("ArcMapClassGeODin.cmdXtnLayer_QryConnect")> _
Public NotInheritable Class cmdXtnLayer_QryConnect
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    Implements ESRI.ArcGIS.Framework.IMenuItem
    ''' <summary>
    ''' ComClass uses these values as the COM class, interface and events identifiers, and menus add
    ''' this command through the ProgId above, so all of them must stay stable.
    ''' </summary>
    Public Const ClassId As String = "8dd736b0-2196-4fdb-8efa-a1ff30ac6ddf"
    Public Const InterfaceId As String = "450c4192-3e66-4e61-94cd-1d3590d35364"
    Public Const EventsId As String = "ab023efc-8488-4d18-ba1e-e5d5f424308a"

#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction()>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub
    <System.Runtime.InteropServices.ComUnregisterFunction()>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces escape to literal braces, so a GUID g yields
        ' HKEY_CLASSES_ROOT\CLSID\{g}, which is the key placed in the ArcMap commands category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Private m_Cls As String = Me.GetType().Name
    ''' <summary>
    ''' The extension is fetched once per command instance at construction, and it supplies the
    ''' resource strings for caption, message, tooltip and warnings.
    ''' </summary>
    Private ReadOnly m_Xtn As GeODinExtension = GeODinExtension.GetGeODinExtension
    Private m_Lyr As ESRI.ArcGIS.Carto.ILayer2 = Nothing

    Public Sub New()
        m_category = XtnControls.Category
        ' Resource keys are the class name plus a suffix, such as cmdXtnLayer_QryConnect_Caption;
        ' the name becomes GeODinXtn_cmdXtnLayer_QryConnect.
        m_caption = m_Xtn.GetResTerm(m_Cls & "_Caption")
        m_message = m_Xtn.GetResTerm(m_Cls & "_Message")
        m_toolTip = m_Xtn.GetResTerm(m_Cls & "_ToolTip")
        m_name = String.Format("{0}_{1}", m_category, m_Cls)
        Try
            m_bitmap = My.Resources.cmdXtnLayer_QryConnect_16
        Catch ex As Exception
            ' A missing bitmap is only logged, and the command is still created.
            XtnControls.Log.Error(String.Format("{0}.{1}", m_Cls, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            ' Both conditions are needed: the hook must be ArcMap, and OnPopup must have found a
            ' feature layer when the menu last opened.
            Return m_enabled AndAlso m_Lyr IsNot Nothing
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' A Nothing hook leaves m_application and m_enabled untouched.
        If hook Is Nothing Then
        Else
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)
            m_enabled = TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            XtnControls.Log.Debug(String.Format("{0}.{1}", m_Cls, System.Reflection.MethodBase.GetCurrentMethod().Name))

            Dim Query As GeODinQuery
            ' When no query is selected, a warning with a localized message is thrown and caught
            ' by the handler below, so nothing is connected.
            If XtnControls.XtnExplorer.TrySelectedQuery(Query) Then
                Query.TryFClass()
            Else
                Throw Drametix.GeODinXtn.Exceptions.AppException.BuildWARN(m_Xtn.GetResTerm(m_Cls & "_Exc000"), Nothing, Nothing)
            End If

            ' Runs only with a query that went through TryFClass, and uses the layer captured at
            ' popup time.
            FW.XtnQueryLayer.ConnectQuery(m_Lyr, Query)
            XtnControls.AppRefresh()
        Catch ex As Exception
            XtnControls.MsgBox.Except(Me, ex)
        End Try
    End Sub

    Public Sub OnPopup(ByVal pParentMenu As ESRI.ArcGIS.Framework.ICommandBar) Implements ESRI.ArcGIS.Framework.IMenuItem.OnPopup
        Dim Lyr As ESRI.ArcGIS.Carto.IFeatureLayer2 = Nothing
        Dim SelectedItem As Object = Nothing
        Try
            XtnControls.Log.Debug(String.Format("{0}.{1}", m_Cls, System.Reflection.MethodBase.GetCurrentMethod().Name))
            If TypeOf m_application Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then _
                SelectedItem = CType(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).SelectedItem
            If SelectedItem IsNot Nothing AndAlso TypeOf SelectedItem Is ESRI.ArcGIS.Carto.IFeatureLayer Then _
                Lyr = CType(SelectedItem, ESRI.ArcGIS.Carto.IFeatureLayer2)
        Catch ex As Exception
            XtnControls.Log.Fatal(m_Cls, ex)
        Finally
            ' Assigned in Finally, so a selection that is not a feature layer, or a failure, sets
            ' m_Lyr to Nothing and disables the command instead of leaving an earlier layer.
            m_Lyr = Lyr
        End Try
    End Sub
    Public Sub OnClose() Implements ESRI.ArcGIS.Framework.IMenuItem.OnClose
    End Sub
End Class
