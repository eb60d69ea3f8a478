' Builds the extension's submenu of layer commands and inserts it into, or removes it from,
' ArcMap's feature layer context menu. The constructor lists command ProgIDs in four groups
' divided by separators. The Shared add and remove routines find the built-in context menu by its
' ProgID, then look for this submenu by its own ProgID before acting. Option Compare Text makes
' string comparisons in this file case-insensitive.
Option Compare Text

<ComClass(mnuXtnLayer.ClassId, mnuXtnLayer.InterfaceId, mnuXtnLayer.EventsId), _
 System.Runtime.InteropServices.ProgId("ArcMapClassGeODin.mnuXtnLayer")> _
Public NotInheritable Class mnuXtnLayer
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseMenu
    ''' <summary>
    ''' ComClass and the ProgId identify this menu, and GeODinLayerMenuUID refers to it by that
    ''' ProgId, so the two must match.
    ''' </summary>
    Public Const ClassId As String = "1f8a5ec3-e38f-48b7-9c73-b15c41a7005f"
    Public Const InterfaceId As String = "68952d7f-ab1f-4fc5-9be4-f2736268284d"
    Public Const EventsId As String = "9913288f-0c49-4b69-8bd7-88b79ad0b304"

#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Menus are registered in the command bars category, while the commands go into the
        ' commands category.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Yields GeODinXtn_mnuXtnLayer, the name that the Name property returns.
    ''' </summary>
    Private ReadOnly m_Name As String = String.Format("{0}_{1}", XtnControls.Category, Me.GetType().Name)
    Public Sub New()
        ' Entries are ProgIDs that must match the ProgId attributes of the command classes, such
        ' as ArcMapClassGeODin.cmdXtnLayer_QryConnect; BeginGroup puts a separator before the next
        ' item.
        Call MyBase.AddItem("ArcMapClassGeODin.cmdXtnLayer_Explorer")
        MyBase.BeginGroup()

        Call MyBase.AddItem("ArcMapClassGeODin.cmdXtnLayer_QryConnect")
        Call MyBase.AddItem("ArcMapClassGeODin.cmdXtnLayer_QryDisconnect")
        MyBase.BeginGroup()

        Call MyBase.AddItem("ArcMapClassGeODin.cmdXtnLayer_LyrFile_Conf")
        Call MyBase.AddItem("ArcMapClassGeODin.cmdXtnLayer_LyrFile_User")
        MyBase.BeginGroup()

        Call MyBase.AddItem("ArcMapClassGeODin.cmdXtnLayer_GeODin")
    End Sub

    Public Overrides ReadOnly Property Caption As String
        Get
            Return "GeODinXtn"
        End Get
    End Property
    Public Overrides ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the context menu was found; any failure is logged and reported as not
    ''' found, with CmdBar set to Nothing.
    ''' </summary>
    Private Shared Function TryFindFeatureLayerContextMenu(ByRef App As ESRI.ArcGIS.Framework.IApplication, ByRef CmdBar As ESRI.ArcGIS.Framework.ICommandBar) As Boolean
        Try
            Dim UID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass
            CType(UID, ESRI.ArcGIS.esriSystem.IUID).Value = "esriArcMapUI.FeatureLayerContextMenu"
            CmdBar = App.Document.CommandBars.Find(UID)

        Catch ex As Exception
            CmdBar = Nothing
            XtnControls.Log.Error(String.Format("{0}.{1}", "mnuXtnLayer", System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        End Try

        Return CmdBar IsNot Nothing
    End Function
    Private Shared Function GeODinLayerMenuUID() As ESRI.ArcGIS.esriSystem.UID
        ' Builds a new UID on each call, set to this class's ProgId.
        Dim MenuUID As New ESRI.ArcGIS.esriSystem.UIDClass
        CType(MenuUID, ESRI.ArcGIS.esriSystem.IUID).Value = "ArcMapClassGeODin.mnuXtnLayer"
        Return MenuUID
    End Function

    Shared Sub AddToLayerContextMenu(ByRef App As ESRI.ArcGIS.Framework.IApplication)
        Try
            Dim CmdBar As ESRI.ArcGIS.Framework.ICommandBar = Nothing
            If TryFindFeatureLayerContextMenu(App, CmdBar) Then
                Dim GeODinLayerMenuUID As ESRI.ArcGIS.esriSystem.UID = mnuXtnLayer.GeODinLayerMenuUID()
                ' Checked first, so repeated calls do not add a second copy of the submenu.
                If CmdBar.Find(GeODinLayerMenuUID, False) Is Nothing Then
                    ' Inserts three positions before the end: with 10 items the index is 7, and
                    ' with 2 items it would be -1, so Type.Missing lets Add pick its default
                    ' position.
                    Dim Index As Object = CmdBar.Count - 3
                    If Index < 0 Then Index = System.Type.Missing
                    ' Group = True starts a separator group at the inserted submenu.
                    CmdBar.Add(GeODinLayerMenuUID, Index).Group = True
                End If
            End If

        Catch ex As Exception
            XtnControls.Log.Error(String.Format("{0}.{1}", "mnuXtnLayer", System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        End Try
    End Sub
    ''' <summary>
    ''' Counterpart of AddToLayerContextMenu: it deletes the submenu if it is present, and failures
    ''' are only logged.
    ''' </summary>
    Shared Sub RemoveFromLayerContextMenu(ByRef App As ESRI.ArcGIS.Framework.IApplication)
        Try
            Dim CmdBar As ESRI.ArcGIS.Framework.ICommandBar = Nothing
            If TryFindFeatureLayerContextMenu(App, CmdBar) Then
                Dim GeODinLayerMenu As ESRI.ArcGIS.Framework.ICommandItem = CmdBar.Find(mnuXtnLayer.GeODinLayerMenuUID())
                If GeODinLayerMenu IsNot Nothing Then GeODinLayerMenu.Delete()
            End If

        Catch ex As Exception
            XtnControls.Log.Error(String.Format("{0}.{1}", "mnuXtnLayer", System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
        End Try
    End Sub
End Class
