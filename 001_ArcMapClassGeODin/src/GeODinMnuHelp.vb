' ArcMap menu that holds four commands added by ProgID and split into three groups by separators.
' The constructor fetches the extension object. Caption asks that extension for a localized term
' and falls back to the literal "Help" when no extension is available. Name stays a fixed
' identifier. The register functions add or remove the class in the ArcMap command-bars category.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI

<ComClass(GeODinMnuHelp.ClassId, GeODinMnuHelp.InterfaceId, GeODinMnuHelp.EventsId)> _
<ProgId("ArcMapClassGeODin.mnuXtnHelp")> _
Partial Public NotInheritable Class GeODinMnuHelp
    Inherits BaseMenu
    Private mGdExtension As GeODinExtension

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
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        CATIDs.MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        CATIDs.MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Const ClassId As String = "e0a30dfe-eb45-4e95-8827-e03d73addea5"
    Public Const InterfaceId As String = "201c22da-a27c-4f9a-9de8-18a323998502"
    Public Const EventsId As String = "1b7ac279-e82a-4cea-bbb7-d167f3267b16"

    Sub New()

        MyBase.New()
        ' The result can be Nothing, which is why Caption repeats the lookup before using it.
        mGdExtension = GeODinExtension.GetGeODinExtension()

        AddItem("ArcMapClassGeODin.cmdQryMinScaleSet")
        ' BeginGroup places a separator before the next item, giving the groups: first command,
        ' help and support, then info.
        BeginGroup()
        AddItem("ArcMapClassGeODin.cmdXtnHelp")
        AddItem("ArcMapClassGeODin.cmdXtnSupport")
        BeginGroup()
        AddItem("ArcMapClassGeODin.cmdXtnInfo")

    End Sub

    Public Overrides ReadOnly Property Caption As String
        Get
            ' The lookup is retried lazily so the caption becomes localized once the extension
            ' exists, even if the constructor ran before it did.
            If mGdExtension Is Nothing Then
                mGdExtension = GeODinExtension.GetGeODinExtension()
            End If
            If Not mGdExtension Is Nothing Then
                Return mGdExtension.GetResTerm("mnuXtnHelp_Caption")
            End If
            Return "Help"
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            ' This is a fixed, non-localized identifier, unlike Caption.
            Return "GeODin_mnuXtnHelp"
        End Get
    End Property

End Class
