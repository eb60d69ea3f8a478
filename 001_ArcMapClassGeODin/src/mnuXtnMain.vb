''' <summary>
''' Defines the extension's top-level ArcMap menu, marked by IRootLevelMenu, which lists command and
''' menu ProgIDs in four groups divided by separators. Its caption comes from the extension's
''' resources once the extension can be obtained, and is a fixed text otherwise.
''' </summary>
<ComClass(mnuXtnMain.ClassId, mnuXtnMain.InterfaceId, mnuXtnMain.EventsId), _
 System.Runtime.InteropServices.ProgId("ArcMapClassGeODin.mnuXtnMain")> _
Public NotInheritable Class mnuXtnMain
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseMenu
    Implements ESRI.ArcGIS.Framework.IRootLevelMenu

    ''' <summary>
    ''' Fixed COM identifiers passed to ComClass; keep them stable so registration and the ProgId
    ''' continue to resolve to this class.
    ''' </summary>
    Public Const ClassId As String = "44dead92-45af-46bc-a663-b12bdeeaa19d"
    Public Const InterfaceId As String = "06e65e74-5506-4c20-ad55-d9c098962a7d"
    Public Const EventsId As String = "1c3826cf-dd83-4870-9d10-313be6aca0db"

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
        ' Registered in the command bars category, like the layer submenu.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' May be Nothing if the extension cannot be obtained when the menu is built; Caption retries
    ''' the lookup.
    ''' </summary>
    Private m_extension As GeODinExtension = GeODinExtension.GetGeODinExtension
    Public Sub New()
        ' Each entry is a ProgID that must match the ProgId attribute of a registered class;
        ' BeginGroup separates the four groups.
        Call MyBase.AddItem("ArcMapClassGeODin.cmdQryMinScale")
        Call MyBase.AddItem("ArcMapClassGeODin.cmdQryMinScaleClear")
        Call MyBase.AddItem("ArcMapClassGeODin.cmdQryMinScaleZoom")
        MyBase.BeginGroup()

        Call MyBase.AddItem("ArcMapClassGeODin.mnuXtnConf")
        MyBase.BeginGroup()

        Call MyBase.AddItem("ArcMapClassGeODin.cmdXtnHelp")
        Call MyBase.AddItem("ArcMapClassGeODin.cmdXtnSupport")
        MyBase.BeginGroup()

        Call MyBase.AddItem("ArcMapClassGeODin.cmdXtnInfo")
    End Sub

    Public Overrides ReadOnly Property Caption As String
        Get
            ' Retries the lookup on each read, so the caption switches to the resource text once
            ' the extension exists and shows GeODinXtn until then.
            If m_extension Is Nothing Then m_extension = GeODinExtension.GetGeODinExtension
            If m_extension IsNot Nothing Then
                Return m_extension.GetResTerm("mnuXtnMain_Caption")
            Else
                Return "GeODinXtn"
            End If
        End Get
    End Property


End Class
