''' <summary>
''' Context-menu command that passes the layer chosen when the menu opened to
''' FW.XtnQueryLayer.DisconnetQuery. OnPopup asks FW.XtnQueryLayer.TrySelectedItem for that layer
''' and stores it in m_Lyr. Enabled requires both an ArcMap hook and the stored layer. OnClick
''' refreshes the map after the call and reports any exception through the shared message box.
''' </summary>
<ComClass(cmdXtnLayer_QryDisconnect.ClassId, cmdXtnLayer_QryDisconnect.InterfaceId, cmdXtnLayer_QryDisconnect.EventsId), _
 System.Runtime.InteropServices.ProgId("ArcMapClassGeODin.cmdXtnLayer_QryDisconnect")> _
Public NotInheritable Class cmdXtnLayer_QryDisconnect
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    Implements ESRI.ArcGIS.Framework.IMenuItem
    ''' <summary>
    ''' These identifiers and the ProgId are what registration and the menu's AddItem calls resolve,
    ''' so changing them requires registering the class again.
    ''' </summary>
    Public Const ClassId As String = "6c615be8-a66a-4212-94ee-6dd1c3ece096"
    Public Const InterfaceId As String = "6b323213-20ee-432d-8b49-68a0a06a8783"
    Public Const EventsId As String = "d1a96ead-8622-49f2-a8ba-969a7f1aeb1c"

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
        ' Uses the same key pattern as the other commands: the type GUID in literal braces under
        ' CLSID, added to the ArcMap commands category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Removes the category entry that registration wrote for the same key.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Private m_Cls As String = Me.GetType().Name
    Private ReadOnly m_Xtn As GeODinExtension = GeODinExtension.GetGeODinExtension
    Private m_Lyr As ESRI.ArcGIS.Carto.ILayer2 = Nothing

    Public Sub New()
        m_category = XtnControls.Category
        ' Resource keys follow the class name plus a suffix, such as
        ' cmdXtnLayer_QryDisconnect_ToolTip.
        m_caption = m_Xtn.GetResTerm(m_Cls & "_Caption")
        m_message = m_Xtn.GetResTerm(m_Cls & "_Message")
        m_toolTip = m_Xtn.GetResTerm(m_Cls & "_ToolTip")
        m_name = String.Format("{0}_{1}", m_category, m_Cls)
        Try
            m_bitmap = My.Resources.cmdXtnLayer_QryDisconnect_16
        Catch ex As Exception
            ' A bitmap failure goes to the trace listeners, not to the log4net logger, and the
            ' command is still built.
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            ' Enabled only inside ArcMap, and only while OnPopup has stored a layer.
            Return m_enabled AndAlso m_Lyr IsNot Nothing
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
        Else
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)
            m_enabled = TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            XtnControls.Log.Debug(String.Format("{0}.{1}", m_Cls, System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' m_Lyr is whatever TrySelectedItem returned at the last popup.
            FW.XtnQueryLayer.DisconnetQuery(m_Lyr)

            XtnControls.AppRefresh()
        Catch ex As Exception
            XtnControls.MsgBox.Except(Me, ex)
        End Try
    End Sub

    Public Sub OnPopup(ByVal pParentMenu As ESRI.ArcGIS.Framework.ICommandBar) Implements ESRI.ArcGIS.Framework.IMenuItem.OnPopup
        XtnControls.Log.Debug(String.Format("{0}.{1}", m_Cls, System.Reflection.MethodBase.GetCurrentMethod().Name))
        ' Refreshed on every popup, so the command acts on the current selection and not on an
        ' earlier one.
        m_Lyr = FW.XtnQueryLayer.TrySelectedItem()
    End Sub
    Public Sub OnClose() Implements ESRI.ArcGIS.Framework.IMenuItem.OnClose
    End Sub
End Class
