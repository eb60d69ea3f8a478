Imports Drametix.GeODinXtn
Imports Drametix.GeODinXtn.Utility
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework

''' <summary>
''' This class implements an ArcGIS command by extending the BaseCommand ArcGIS base class.
''' BaseCommand implements many standard commands to allow easy maintenance of enabling and
''' disabling. For Toolbar and Menu frameworks, these classes also implement the basic
''' ICommand interface. For Toolbar command items and buttons to work in ArcGIS, the Command
''' must be a Toolbar command item and implement the ICommand interface.
''' </summary>
<ComClass(cmdComToolSelection.ClassId, cmdComToolSelection.InterfaceId, cmdComToolSelection.EventsId), ProgId("ArcMapClassGeODin.cmdComToolSelection")>
Public NotInheritable Class cmdComToolSelection
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{f7420a09-60b8-456f-9e18-89d7f14fd282}. The ArcMap command
        ' category is registered under that key.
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

    Public Const ClassId As String = "f7420a09-60b8-456f-9e18-89d7f14fd282"
    Public Const InterfaceId As String = "0584e2f6-52cd-4582-b445-8daa5eaead86"
    Public Const EventsId As String = "72abab37-30c1-463b-a90c-6e8e714e1b76"
    Private mApplication As ESRI.ArcGIS.Framework.IApplication
    Private mCboTools As cboComTools
    Private mGdObject As GeODinObject
    Public Sub New()
        MyBase.New()
        With Me
            m_category = "GeODin"
            m_caption = "Selection Tool"
            m_message = "Exceute GeODin Selection Tool"
            m_toolTip = "Exceute GeODin Selection Tool"
            m_name = "GeODin_cmdComToolSelection"
        End With

        Try
            ' A missing or invalid resource only leaves the button without an image. The error is
            ' traced and construction goes on.
            m_bitmap = New System.Drawing.Bitmap(My.Resources.cmdComToolSelection_16)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The combo may not have existed yet when OnCreate ran, so it is looked up again here.
            ' While it is Nothing the command stays disabled.
            If mCboTools Is Nothing Then mCboTools = cboComTools.GetCboComTools
            If mCboTools Is Nothing Then Return False
            If Not mCboTools.ToolsEnabled Then Return False

            Dim VarComTool As GeODinObject.ComToolBase = mCboTools.SelectedTool
            If VarComTool Is Nothing Then Return False
            ' Type is a bit set. The tool qualifies when the ToolSelection bit is set, whatever
            ' other bits it also carries.
            If (VarComTool.Type And enumComToolType.ToolSelection) = 0 Then Return False
            ' A GloExclamation above zero disables the command, even for a selection tool.
            If VarComTool.GloExclamation > 0 Then Return False

            Return True
        End Get
    End Property


    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then

            ' The cast is done for any host, but only an IMxApplication leaves m_enabled True.
            mApplication = CType(hook, ESRI.ArcGIS.Framework.IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
        'only in desktop!
        mCboTools = cboComTools.GetCboComTools
        mGdObject = GeODinObject.GetGeODinObject()
    End Sub

    Public Overrides Sub OnClick()

        Dim cDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = TryCast(mApplication.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

        Dim cMap As ESRI.ArcGIS.Carto.IMap
        cMap = cDoc.FocusMap

        'check if any GeODinLayer with selection is "selected" in the ContentTable:
        If mGdObject Is Nothing Then mGdObject = GeODinObject.GetGeODinObject()
        Dim lyrFclp As ESRI.ArcGIS.Carto.IFeatureLayer = mGdObject.GetTopMostGeODinLayerWithSelection(cMap)
        ' With no GeODin layer holding a selection, the tool never runs and the user only gets the
        ' warning.
        If lyrFclp Is Nothing Then
            MsgBox(gGeODin.GetResTerm("comToolMsg_0020001"), MsgBoxStyle.Exclamation, _
                        gGeODin.GetResTitle("", Caption))
            Exit Sub
        End If

        ' The found layer becomes the selected item in the contents view before the tool runs on
        ' it.
        cDoc.CurrentContentsView.SelectedItem = lyrFclp

        ' The tool is read from the combo at click time, so the one selected now runs, not the one
        ' seen by Enabled.
        mCboTools.SelectedTool.Execute(lyrFclp)

    End Sub

End Class
