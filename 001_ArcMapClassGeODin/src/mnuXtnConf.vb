' ArcMap menu that lists the configuration commands in three groups: one command first, then open,
' save and save-as, then reset. The constructor adds the items by ProgID. Caption takes its text
' from the extension's resource terms under the key mnuXtnConf_Name, while Name returns a fixed
' identifier. The register functions add or remove the class in the ArcMap command-bars category
' so the menu can be placed on toolbars.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI

<ComClass(mnuXtnConf.ClassId, mnuXtnConf.InterfaceId, mnuXtnConf.EventsId)> _
<ProgId("ArcMapClassGeODin.mnuXtnConf")> _
Public NotInheritable Class mnuXtnConf
    Inherits BaseMenu

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub
#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces become literal braces around the type's GUID, matching the CLSID key
        ' layout.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        CATIDs.MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        CATIDs.MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region


    ''' <summary>
    ''' ClassId must match the ComClass attribute on the class.
    ''' </summary>
    Public Const ClassId As String = "b7797e53-809f-4944-accb-60a269ee05e9"
    ''' <summary>
    ''' These ids are COM identities referenced by the ComClass attribute, so changing them changes
    ''' the identity the menu is registered under.
    ''' </summary>
    Public Const InterfaceId As String = "1468b2f8-2bff-4738-ae1b-d8486ac40fb9"
    Public Const EventsId As String = "cdcb6819-2bcd-47a5-a4b6-4f2f97ee4581"

    Sub New()
        MyBase.New()
        AddItem("ArcMapClassGeODin.cmdXtnConf")
        ' Each BeginGroup inserts a separator before the following item.
        BeginGroup()
        AddItem("ArcMapClassGeODin.cmdXtnConfOpen")
        AddItem("ArcMapClassGeODin.cmdXtnConfSave")
        AddItem("ArcMapClassGeODin.cmdXtnConfSaveAs")
        BeginGroup()
        AddItem("ArcMapClassGeODin.cmdXtnConfReset")
    End Sub

    Public Overrides ReadOnly Property Caption As String
        Get
            ' The extension is looked up on every read rather than cached, so the caption reflects
            ' the resource terms the extension holds at that moment.
            Return GeODinExtension.GetGeODinExtension.GetResTerm("mnuXtnConf_Name")
        End Get
    End Property
    Public Overrides ReadOnly Property Name As String
        Get
            Return "GeODin_mnuXtnConf"
        End Get
    End Property

End Class
