Namespace My.Resources

    '''<summary>
    '''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class GeODinBaseTerms

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
        End Sub

        '''<summary>
        '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ArcMapClassGeODin.GeODinBaseTerms", GetType(GeODinBaseTerms).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
        '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property cmdComToolLayout_0000() As String
            Get
                Return ResourceManager.GetString("cmdComToolLayout_0000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdComToolLayout_0001() As String
            Get
                Return ResourceManager.GetString("cmdComToolLayout_0001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdComToolLayout_0002() As String
            Get
                Return ResourceManager.GetString("cmdComToolLayout_0002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdComToolLayout_FFFF() As String
            Get
                Return ResourceManager.GetString("cmdComToolLayout_FFFF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdComToolSelection_8000() As String
            Get
                Return ResourceManager.GetString("cmdComToolSelection_8000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryExtentUpdate_Caption() As String
            Get
                Return ResourceManager.GetString("cmdQryExtentUpdate_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryExtentUpdate_Message() As String
            Get
                Return ResourceManager.GetString("cmdQryExtentUpdate_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryExtentUpdate_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdQryExtentUpdate_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryMinScale_Caption() As String
            Get
                Return ResourceManager.GetString("cmdQryMinScale_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryMinScale_Message() As String
            Get
                Return ResourceManager.GetString("cmdQryMinScale_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryMinScale_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdQryMinScale_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryMinScaleClear_Caption() As String
            Get
                Return ResourceManager.GetString("cmdQryMinScaleClear_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryMinScaleClear_Message() As String
            Get
                Return ResourceManager.GetString("cmdQryMinScaleClear_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryMinScaleClear_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdQryMinScaleClear_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryMinScaleZoom_Caption() As String
            Get
                Return ResourceManager.GetString("cmdQryMinScaleZoom_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryMinScaleZoom_Message() As String
            Get
                Return ResourceManager.GetString("cmdQryMinScaleZoom_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdQryMinScaleZoom_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdQryMinScaleZoom_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConf_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnConf_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConf_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnConf_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConf_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnConf_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfOpen_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfOpen_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfOpen_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfOpen_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfOpen_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfOpen_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfReset_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfReset_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfReset_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfReset_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfReset_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfReset_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfSave_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfSave_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfSave_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfSave_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfSave_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfSave_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfSaveAs_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfSaveAs_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfSaveAs_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfSaveAs_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnConfSaveAs_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnConfSaveAs_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnExplorer_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnExplorer_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnExplorer_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnExplorer_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnExplorer_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnExplorer_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnHelp_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnHelp_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnHelp_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnHelp_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnHelp_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnHelp_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnInfo_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnInfo_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnInfo_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnInfo_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnInfo_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnInfo_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_Explorer_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_Explorer_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_Explorer_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_Explorer_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_Explorer_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_Explorer_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_GeODin_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_GeODin_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_GeODin_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_GeODin_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_GeODin_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_GeODin_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_Conf_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_Conf_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_Conf_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_Conf_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_Conf_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_Conf_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_Save_Exc001() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_Save_Exc001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_Save_Exc002() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_Save_Exc002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_Save_Log000() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_Save_Log000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_Save_Log001() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_Save_Log001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_Save_Log002() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_Save_Log002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_Save_Title() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_Save_Title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_User_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_User_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_User_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_User_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_LyrFile_User_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_LyrFile_User_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_QryConnect_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_QryConnect_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_QryConnect_Exc000() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_QryConnect_Exc000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_QryConnect_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_QryConnect_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_QryConnect_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_QryConnect_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_QryDisconnect_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_QryDisconnect_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_QryDisconnect_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_QryDisconnect_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnLayer_QryDisconnect_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnLayer_QryDisconnect_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnSupport_Caption() As String
            Get
                Return ResourceManager.GetString("cmdXtnSupport_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnSupport_MailTo() As String
            Get
                Return ResourceManager.GetString("cmdXtnSupport_MailTo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnSupport_Message() As String
            Get
                Return ResourceManager.GetString("cmdXtnSupport_Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnSupport_Prompt() As String
            Get
                Return ResourceManager.GetString("cmdXtnSupport_Prompt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnSupport_Subject() As String
            Get
                Return ResourceManager.GetString("cmdXtnSupport_Subject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cmdXtnSupport_ToolTip() As String
            Get
                Return ResourceManager.GetString("cmdXtnSupport_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ComObj_GeODinIniNotFound() As String
            Get
                Return ResourceManager.GetString("ComObj_GeODinIniNotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ComObj_GeODinRootDifferent() As String
            Get
                Return ResourceManager.GetString("ComObj_GeODinRootDifferent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ComObj_GeODinRootNotSet() As String
            Get
                Return ResourceManager.GetString("ComObj_GeODinRootNotSet", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comObj_INVIDsDoNotMatch() As String
            Get
                Return ResourceManager.GetString("comObj_INVIDsDoNotMatch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ComObj_NotAvailable() As String
            Get
                Return ResourceManager.GetString("ComObj_NotAvailable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ComObj_RegistryError() As String
            Get
                Return ResourceManager.GetString("ComObj_RegistryError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolMsg_0020001() As String
            Get
                Return ResourceManager.GetString("comToolMsg_0020001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolMsg_0024001() As String
            Get
                Return ResourceManager.GetString("comToolMsg_0024001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolMsg_0024002() As String
            Get
                Return ResourceManager.GetString("comToolMsg_0024002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolMsg_0025001() As String
            Get
                Return ResourceManager.GetString("comToolMsg_0025001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolMsg_0025002() As String
            Get
                Return ResourceManager.GetString("comToolMsg_0025002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolMsg_0025003() As String
            Get
                Return ResourceManager.GetString("comToolMsg_0025003", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolMsg_0030001() As String
            Get
                Return ResourceManager.GetString("comToolMsg_0030001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolText_0000() As String
            Get
                Return ResourceManager.GetString("comToolText_0000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolText_0011() As String
            Get
                Return ResourceManager.GetString("comToolText_0011", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolText_0012() As String
            Get
                Return ResourceManager.GetString("comToolText_0012", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolText_0013() As String
            Get
                Return ResourceManager.GetString("comToolText_0013", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolText_0014() As String
            Get
                Return ResourceManager.GetString("comToolText_0014", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolText_0015() As String
            Get
                Return ResourceManager.GetString("comToolText_0015", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolText_0016() As String
            Get
                Return ResourceManager.GetString("comToolText_0016", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolText_0023() As String
            Get
                Return ResourceManager.GetString("comToolText_0023", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolText_0024() As String
            Get
                Return ResourceManager.GetString("comToolText_0024", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property comToolText_0025() As String
            Get
                Return ResourceManager.GetString("comToolText_0025", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ctrBaseIdentify_Caption() As String
            Get
                Return ResourceManager.GetString("ctrBaseIdentify_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ctrBaseIdentify_IDFrom_All() As String
            Get
                Return ResourceManager.GetString("ctrBaseIdentify_IDFrom_All", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ctrBaseIdentify_IDFrom_LabelText() As String
            Get
                Return ResourceManager.GetString("ctrBaseIdentify_IDFrom_LabelText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ctrBaseIdentify_IDFrom_Selectable() As String
            Get
                Return ResourceManager.GetString("ctrBaseIdentify_IDFrom_Selectable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ctrBaseIdentify_IDFrom_TopMost() As String
            Get
                Return ResourceManager.GetString("ctrBaseIdentify_IDFrom_TopMost", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ctrBaseIdentify_IDFrom_Visible() As String
            Get
                Return ResourceManager.GetString("ctrBaseIdentify_IDFrom_Visible", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbsPropTitle() As String
            Get
                Return ResourceManager.GetString("dbsPropTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbsTNodeAdd() As String
            Get
                Return ResourceManager.GetString("dbsTNodeAdd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbsTNodeFav() As String
            Get
                Return ResourceManager.GetString("dbsTNodeFav", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbsTNodeLocClass() As String
            Get
                Return ResourceManager.GetString("dbsTNodeLocClass", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbsTNodeLocGTypeAll() As String
            Get
                Return ResourceManager.GetString("dbsTNodeLocGTypeAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbsTNodeMesClass() As String
            Get
                Return ResourceManager.GetString("dbsTNodeMesClass", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbsTNodeMesGTypeAll() As String
            Get
                Return ResourceManager.GetString("dbsTNodeMesGTypeAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbsTNodeRoot() As String
            Get
                Return ResourceManager.GetString("dbsTNodeRoot", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbsTNodeXtnClass() As String
            Get
                Return ResourceManager.GetString("dbsTNodeXtnClass", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbsWindowTitel() As String
            Get
                Return ResourceManager.GetString("dbsWindowTitel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbTblEixsts_LogExlamation() As String
            Get
                Return ResourceManager.GetString("dbTblEixsts_LogExlamation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbTblExists_LogInformation() As String
            Get
                Return ResourceManager.GetString("dbTblExists_LogInformation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dbText_XtnHideDatabase() As String
            Get
                Return ResourceManager.GetString("dbText_XtnHideDatabase", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMessRemove_DBCnn() As String
            Get
                Return ResourceManager.GetString("dlgMessRemove_DBCnn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMessRemove_DBCnn_1() As String
            Get
                Return ResourceManager.GetString("dlgMessRemove_DBCnn_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMessRemove_DBCnn_N() As String
            Get
                Return ResourceManager.GetString("dlgMessRemove_DBCnn_N", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMessRemove_Layer_1() As String
            Get
                Return ResourceManager.GetString("dlgMessRemove_Layer_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMessRemove_Layer_N() As String
            Get
                Return ResourceManager.GetString("dlgMessRemove_Layer_N", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMessRemove_Layers() As String
            Get
                Return ResourceManager.GetString("dlgMessRemove_Layers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMessRemove_Queries() As String
            Get
                Return ResourceManager.GetString("dlgMessRemove_Queries", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMessRemove_Query() As String
            Get
                Return ResourceManager.GetString("dlgMessRemove_Query", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMessRemove_Query_1() As String
            Get
                Return ResourceManager.GetString("dlgMessRemove_Query_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMessRemove_Query_N() As String
            Get
                Return ResourceManager.GetString("dlgMessRemove_Query_N", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_Com_CriticalError() As String
            Get
                Return ResourceManager.GetString("dlgMsg_Com_CriticalError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_Conifg_SaveAs_e001() As String
            Get
                Return ResourceManager.GetString("dlgMsg_Conifg_SaveAs_e001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_DbCnn_Disabled() As String
            Get
                Return ResourceManager.GetString("dlgMsg_DbCnn_Disabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_DbCnn_ErrorLost() As String
            Get
                Return ResourceManager.GetString("dlgMsg_DbCnn_ErrorLost", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_DbCnn_ErrorOnOpen() As String
            Get
                Return ResourceManager.GetString("dlgMsg_DbCnn_ErrorOnOpen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_DbCnn_Incorrect() As String
            Get
                Return ResourceManager.GetString("dlgMsg_DbCnn_Incorrect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_DbCnn_LoginCanceled() As String
            Get
                Return ResourceManager.GetString("dlgMsg_DbCnn_LoginCanceled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_DbCnn_NoGeODin() As String
            Get
                Return ResourceManager.GetString("dlgMsg_DbCnn_NoGeODin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_DbCnn_ProviderCanceled() As String
            Get
                Return ResourceManager.GetString("dlgMsg_DbCnn_ProviderCanceled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_DbCnn_ProviderQuestion() As String
            Get
                Return ResourceManager.GetString("dlgMsg_DbCnn_ProviderQuestion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_DbCnn_ProviderUnknown() As String
            Get
                Return ResourceManager.GetString("dlgMsg_DbCnn_ProviderUnknown", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_Qry_CriticalError() As String
            Get
                Return ResourceManager.GetString("dlgMsg_Qry_CriticalError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_Qry_GeomError_1() As String
            Get
                Return ResourceManager.GetString("dlgMsg_Qry_GeomError_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgMsg_Qry_GeomError_N() As String
            Get
                Return ResourceManager.GetString("dlgMsg_Qry_GeomError_N", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgOpenFile_DBFilter() As String
            Get
                Return ResourceManager.GetString("dlgOpenFile_DBFilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgTitel_Com_CriticalError() As String
            Get
                Return ResourceManager.GetString("dlgTitel_Com_CriticalError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgTitel_DbCnn_Open() As String
            Get
                Return ResourceManager.GetString("dlgTitel_DbCnn_Open", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgTitel_Qry_GeomError() As String
            Get
                Return ResourceManager.GetString("dlgTitel_Qry_GeomError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgTitle_Config() As String
            Get
                Return ResourceManager.GetString("dlgTitle_Config", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property dlgTitle_Template() As String
            Get
                Return ResourceManager.GetString("dlgTitle_Template", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property errMsg_DdbCnn_FileType() As String
            Get
                Return ResourceManager.GetString("errMsg_DdbCnn_FileType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exc_COM_GeoJSON_FileNotFound() As String
            Get
                Return ResourceManager.GetString("exc_COM_GeoJSON_FileNotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property exc_UI_Layer_COM_NotUpdatable() As String
            Get
                Return ResourceManager.GetString("exc_UI_Layer_COM_NotUpdatable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property excMsg_ComQueryUpdate_001() As String
            Get
                Return ResourceManager.GetString("excMsg_ComQueryUpdate_001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property excMsg_ComQueryUpdate_002() As String
            Get
                Return ResourceManager.GetString("excMsg_ComQueryUpdate_002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property excMsg_ConfigDatabaseNotFound() As String
            Get
                Return ResourceManager.GetString("excMsg_ConfigDatabaseNotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property excMsg_ConfigXtnADOConnection() As String
            Get
                Return ResourceManager.GetString("excMsg_ConfigXtnADOConnection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property excMsg_ConifgXtnHideDatabase() As String
            Get
                Return ResourceManager.GetString("excMsg_ConifgXtnHideDatabase", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property excMsg_QueryUpdate_1() As String
            Get
                Return ResourceManager.GetString("excMsg_QueryUpdate_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property excMsg_QueryUpdate_N() As String
            Get
                Return ResourceManager.GetString("excMsg_QueryUpdate_N", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GeODinObject_e001() As String
            Get
                Return ResourceManager.GetString("GeODinObject_e001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GeODinObject_e002() As String
            Get
                Return ResourceManager.GetString("GeODinObject_e002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GeODinObject_e003() As String
            Get
                Return ResourceManager.GetString("GeODinObject_e003", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mitQryLayerSelect_ToolTip() As String
            Get
                Return ResourceManager.GetString("mitQryLayerSelect_ToolTip", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mnuXtnConf_Name() As String
            Get
                Return ResourceManager.GetString("mnuXtnConf_Name", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mnuXtnHelp_Caption() As String
            Get
                Return ResourceManager.GetString("mnuXtnHelp_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property mnuXtnMain_Caption() As String
            Get
                Return ResourceManager.GetString("mnuXtnMain_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ocxXtnExplorer_Caption() As String
            Get
                Return ResourceManager.GetString("ocxXtnExplorer_Caption", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ocxXtnExplorer_e001() As String
            Get
                Return ResourceManager.GetString("ocxXtnExplorer_e001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property prjPropTitle() As String
            Get
                Return ResourceManager.GetString("prjPropTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryCLS_NotAvailable() As String
            Get
                Return ResourceManager.GetString("qryCLS_NotAvailable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryCOM_NotAvailable() As String
            Get
                Return ResourceManager.GetString("qryCOM_NotAvailable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryCOM_NotEnable() As String
            Get
                Return ResourceManager.GetString("qryCOM_NotEnable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryCOM_NotGeoJSON() As String
            Get
                Return ResourceManager.GetString("qryCOM_NotGeoJSON", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryCOM_NotSupported() As String
            Get
                Return ResourceManager.GetString("qryCOM_NotSupported", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryCOM_NotUnique() As String
            Get
                Return ResourceManager.GetString("qryCOM_NotUnique", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryCOM_NotUpdatable() As String
            Get
                Return ResourceManager.GetString("qryCOM_NotUpdatable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryDlgTitle_SqlError() As String
            Get
                Return ResourceManager.GetString("qryDlgTitle_SqlError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryGLQ_NotAvailable() As String
            Get
                Return ResourceManager.GetString("qryGLQ_NotAvailable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryPropertyDefaultName() As String
            Get
                Return ResourceManager.GetString("qryPropertyDefaultName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryPropTitle() As String
            Get
                Return ResourceManager.GetString("qryPropTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryRequiredFieldChecker_Err() As String
            Get
                Return ResourceManager.GetString("qryRequiredFieldChecker_Err", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryRequiredFieldChecker_ErrName() As String
            Get
                Return ResourceManager.GetString("qryRequiredFieldChecker_ErrName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryRequiredFieldChecker_ErrSQL() As String
            Get
                Return ResourceManager.GetString("qryRequiredFieldChecker_ErrSQL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryRequiredFieldChecker_ErrType() As String
            Get
                Return ResourceManager.GetString("qryRequiredFieldChecker_ErrType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryRequiredFieldChecker_Ok() As String
            Get
                Return ResourceManager.GetString("qryRequiredFieldChecker_Ok", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryRowCountChecker_Err010() As String
            Get
                Return ResourceManager.GetString("qryRowCountChecker_Err010", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property qryXTN_NotAvailable() As String
            Get
                Return ResourceManager.GetString("qryXTN_NotAvailable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sysHelpFile() As String
            Get
                Return ResourceManager.GetString("sysHelpFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnInfoCopyright() As String
            Get
                Return ResourceManager.GetString("xtnInfoCopyright", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnInfoDescription() As String
            Get
                Return ResourceManager.GetString("xtnInfoDescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnInfoTeam() As String
            Get
                Return ResourceManager.GetString("xtnInfoTeam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnProp_GeODinRoot_Err010() As String
            Get
                Return ResourceManager.GetString("xtnProp_GeODinRoot_Err010", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnProp_GeODinRoot_Err011() As String
            Get
                Return ResourceManager.GetString("xtnProp_GeODinRoot_Err011", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnProp_GeODinRoot_Err012() As String
            Get
                Return ResourceManager.GetString("xtnProp_GeODinRoot_Err012", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnProp_GeODinRoot_Err013() As String
            Get
                Return ResourceManager.GetString("xtnProp_GeODinRoot_Err013", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnProp_GeODinRoot_Err020() As String
            Get
                Return ResourceManager.GetString("xtnProp_GeODinRoot_Err020", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnProp_GeODinRoot_Err021() As String
            Get
                Return ResourceManager.GetString("xtnProp_GeODinRoot_Err021", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnProp_GeODinRoot_Err022() As String
            Get
                Return ResourceManager.GetString("xtnProp_GeODinRoot_Err022", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnPropTitle() As String
            Get
                Return ResourceManager.GetString("xtnPropTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property xtnTitle_Template() As String
            Get
                Return ResourceManager.GetString("xtnTitle_Template", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
