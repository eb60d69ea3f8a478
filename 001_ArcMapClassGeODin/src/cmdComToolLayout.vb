' Provides an ArcMap command that lets the user choose a layout file for the tool currently
' selected in the shared cboComTools combo, and swaps its toolbar face to a warning image while
' that tool reports an exclamation. OnCreate fetches the combo and sets the remembered face to
' undefined, so the first ChangeCmdBitmap call always pushes a face. Enabled, which ArcMap polls
' repeatedly, also refreshes the face and enables the command only when the selected tool's type
' carries the GloRequired flag. OnClick opens a catalog dialog limited to "glo" files and writes
' the chosen path into the selected tool's Layout. The constructor stores the newest instance in a
' shared field that GetCmdComToolLayout returns.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.COMSupport
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports System.IO

<ComClass(cmdComToolLayout.ClassId, cmdComToolLayout.InterfaceId, cmdComToolLayout.EventsId)> _
<ProgId("ArcMapClassGeODin.cmdComToolLayout")> _
Public NotInheritable Class cmdComToolLayout
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string become literal braces, so the GUID lands inside
        ' {} as the CLSID key expects.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Const ClassId As String = "b025b660-70da-44f3-a1de-05e49686e0ec" 'Do NOT change this
    Public Const InterfaceId As String = "03c87e3e-bbf7-494d-adbc-350903300fe4" 'Do NOT change this
    Public Const EventsId As String = "645f48ec-23ee-4008-8397-0d2e8e759534" 'Do NOT change this

    ''' <summary>
    ''' Holds the most recently constructed instance; it stays Nothing until the constructor has run
    ''' once.
    ''' </summary>
    Private Shared sCmdComToolLayout As cmdComToolLayout
    Private m_application As IApplication
    ''' <summary>
    ''' Remembers which face is on the command bar, so ChangeCmdBitmap touches the bar only when the
    ''' face must change.
    ''' </summary>
    Private m_BmpName As EnumBmpName
    ''' <summary>
    ''' Both faces are built once per instance and reused by ChangeCmdBitmap.
    ''' </summary>
    Private m_BmpDefault As Bitmap = New Bitmap(My.Resources.cmdComToolLayout_16)
    Private m_BmpExclamation As Bitmap = New Bitmap(My.Resources.cmdComToolLayoutExclamation_16)
    Private m_CboTools As cboComTools

    Public Enum EnumBmpName
        BmpUndefined
        BmpDefault
        BmpExclamation
    End Enum

    Public Sub New()
        sCmdComToolLayout = Me  ' To be consumed in GetCmdComToolLayout

        MyBase.m_category = "GeODin"
        MyBase.m_caption = "GeODin Layout"
        MyBase.m_message = "Select a GeODin Layout"
        MyBase.m_toolTip = "Select a GeODin Layout"
        MyBase.m_name = "GeODin_cmdComToolLayout"

        Try
            MyBase.m_bitmap = m_BmpDefault
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            '
            ' Test on m_CboTools
            ' - be sure the latest ComTools are always available
            '
            If m_CboTools Is Nothing Then
                ' The lookup is retried on each poll until the combo exists, because OnCreate may
                ' have run before it was available.
                m_CboTools = cboComTools.GetCboComTools
            End If
            If m_CboTools Is Nothing Then Return False

            '
            ' Test on m_CboTools.ToolsEnabled
            ' - this test is necessary to disable this command during the processing of next & previous commands
            '
            If m_CboTools.ToolsEnabled = False Then Return False

            '
            ' ChangeCmdBitmap
            ' - change the Bitmap according to the Exclamation
            '
            ChangeCmdBitmap()

            '
            ' Enable only if the enumComToolType.GloRequired is set
            '
            Return ((m_CboTools.SelectedTool IsNot Nothing) AndAlso (m_CboTools.SelectedTool.Type And enumComToolType.GloRequired))
        End Get
    End Property

    Public Overrides ReadOnly Property ToolTip() As String
        Get
            If m_CboTools Is Nothing OrElse _
               m_CboTools.SelectedTool Is Nothing Then Return "GeODin Layout"

            With m_CboTools.SelectedTool
                ' The resource key ends in GloExclamation as four uppercase hex digits (10 gives
                ' "cmdComToolLayout_000A"), and the looked-up text is a format string that
                ' receives Layout as {0}.
                Return String.Format(GeODinModule.gGeODin.GetResTerm("cmdComToolLayout_" & .GloExclamation.ToString("X4")), .Layout)
            End With
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If

        ' BmpUndefined never equals a computed face, so the first ChangeCmdBitmap call always sets
        ' the bitmap.
        m_BmpName = EnumBmpName.BmpUndefined
        m_CboTools = cboComTools.GetCboComTools
    End Sub

    Public Overrides Sub OnClick()
        Dim pGxDialog As GxDialog = New GxDialog
        Dim filter As IGxObjectFilter = New GxFilterFileGeODinLayouts

        Dim GxFF As IGxFileFilter = CType(pGxDialog.InternalCatalog.FileFilter, IGxFileFilter)
        Dim pos As Integer
        ' Any existing GLO entry is deleted and pos is reset to -1, so the entry is always
        ' re-added once and repeated clicks do not stack duplicates.
        pos = GxFF.FindFileType("GLO")
        If pos <> -1 Then
            GxFF.DeleteFileType(pos)
            pos = -1
        End If
        If pos < 0 Then
            ' AddFileType takes an image file path, so the resource icon is written to the temp
            ' folder and overwritten on each click.
            Dim strFile1 As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "GxFilterFileGeODinLayouts.bmp")
            Using bmpLayout As System.Drawing.Bitmap = My.Resources.cmdComToolLayout_16
                bmpLayout.Save(strFile1)
            End Using
            GxFF.AddFileType("glo", filter.Name, strFile1)
        End If
        pGxDialog.ObjectFilter = filter
        pGxDialog.RememberLocation = True
        pGxDialog.AllowMultiSelect = False
        pGxDialog.Title = "GeODin - Layout"
        Dim pEnumGxObject As IEnumGxObject = Nothing


        ' On cancel nothing is read and Layout keeps its old value; with single selection, only
        ' the first returned object matters.
        If pGxDialog.DoModalOpen(0, pEnumGxObject) = True Then
            Dim pGxObject As IGxObject = pEnumGxObject.Next
            Dim pFI As New FileInfo(pGxObject.FullName)
            Dim tmpLayerPath As String = pFI.FullName
            m_CboTools.SelectedTool.Layout = pGxObject.FullName
        End If

        ' This runs on both confirm and cancel, so the face reflects the tool's current
        ' exclamation state.
        ChangeCmdBitmap()
    End Sub

    Friend Shared Function GetCmdComToolLayout() As cmdComToolLayout
        Return sCmdComToolLayout
    End Function

    Friend Sub ChangeCmdBitmap()
        Dim pNewBmpName As EnumBmpName
        If m_CboTools Is Nothing OrElse _
           m_CboTools.SelectedTool Is Nothing Then
            ' With no combo or no selected tool, the default face is shown.
            pNewBmpName = EnumBmpName.BmpDefault
        ElseIf m_CboTools.SelectedTool.GloExclamation > 0 Then
            pNewBmpName = EnumBmpName.BmpExclamation
        Else
            pNewBmpName = EnumBmpName.BmpDefault
        End If

        ' Converting the bitmap to a COM picture on every Enabled poll is avoided by updating only
        ' on change.
        If m_BmpName <> pNewBmpName Then
            Dim pBmp As Bitmap = CType(IIf(pNewBmpName = EnumBmpName.BmpDefault, m_BmpDefault, m_BmpExclamation), Bitmap)
            Dim pGuid As UID = New UID
            ' The command is found on the document's command bars by its ProgId, and its FaceID
            ' receives the bitmap converted to an IPictureDisp.
            pGuid.Value = "ArcMapClassGeODin.cmdComToolLayout"
            m_application.Document.CommandBars.Find(pGuid, False, False).FaceID = OLE.GetIPictureDispFromBitmap(pBmp)
            m_BmpName = pNewBmpName
        End If
    End Sub

End Class
