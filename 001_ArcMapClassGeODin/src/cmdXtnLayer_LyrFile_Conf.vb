' Adds an ArcMap menu command that saves the currently selected point layer as a .lyr file into
' the configured layer directory. OnPopup runs when the menu opens. It reads that directory from
' the settings and looks up the selected point layer, which fills m_Dir and m_Lyr, and Enabled
' depends on both. OnClick then proposes the directory plus the layer name and lets
' ShowSaveLyrFileDialog confirm or change it. It saves through FW.XtnQueryLayer and logs one of
' three localized outcomes. Option Compare Text makes the = and <> string tests case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Drametix.GeODinXtn
Imports Drametix.GeODinXtn_Utility

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI

Imports ActiveQueryBuilder.View.DatabaseSchemaView


<ComClass(cmdXtnLayer_LyrFile_Conf.ClassId, cmdXtnLayer_LyrFile_Conf.InterfaceId, cmdXtnLayer_LyrFile_Conf.EventsId)>
<ProgId("ArcMapClassGeODin.cmdXtnLayer_LyrFile_Conf")>
Public NotInheritable Class cmdXtnLayer_LyrFile_Conf : Inherits BaseCommand : Implements IMenuItem
#Region "COM GUIDs"
    ''' <summary>
    ''' The ComClass attribute above uses these as the COM class, interface and events identifiers.
    ''' Registered ArcMap menus refer to the command through them, so changing them breaks existing
    ''' registrations.
    ''' </summary>
    Public Const ClassId As String = "43cd8669-5ea6-4f3f-ae12-004650aed296"
    Public Const InterfaceId As String = "107abb49-60dc-44fb-8691-8ea1e2b3c69d"
    Public Const EventsId As String = "828696d2-0345-48b2-802f-a015f16a68b6"
#End Region

    Private m_application As IApplication
    Private m_Dir As String
    Private m_Xtn As GeODinExtension
    Private m_Lyr As ESRI.ArcGIS.Carto.ILayer2
    ''' <summary>
    ''' The runtime type name is used as the prefix for resource keys and log headers, e.g.
    ''' "cmdXtnLayer_LyrFile_Conf_Caption".
    ''' </summary>
    Private m_Cls As String = Me.GetType.Name

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by .NET COM registration when the assembly is registered. ComVisible(False) keeps
    ''' this helper off the COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)>
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)>
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces escape literal braces in String.Format, so the key ends in
        ' "\CLSID\{guid}". MxCommands puts the class under that key in the ArcMap commands
        ' category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Caption, message and tooltip come from the extension's localized resources, keyed by class
    ''' name. If the bitmap fails to load, the error is only logged, so the command is still
    ''' created, just without an icon.
    ''' </summary>
    Public Sub New()

        m_Xtn = GeODinExtension.GetGeODinExtension
        m_Lyr = Nothing

        m_category = XtnControls.Category

        m_caption = m_Xtn.GetResTerm(m_Cls & "_Caption")
        m_message = m_Xtn.GetResTerm(m_Cls & "_Message")
        m_toolTip = m_Xtn.GetResTerm(m_Cls & "_ToolTip")
        m_name = String.Format("{0}_{1}", m_category, m_Cls)
        Try
            m_bitmap = Global.ArcMapClassGeODin.My.Resources.Resources.QueryLyrFile_Conf_16
        Catch ex As Exception
            XtnControls.Log.Error($"{m_Cls}.{MethodBase.GetCurrentMethod.Name}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The command is active only when OnCreate found ArcMap and the last OnPopup found a layer.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return m_enabled AndAlso m_Lyr IsNot Nothing
        End Get
    End Property

    Public Overrides Sub OnCreate(hook As Object)
        If hook Is Nothing Then Exit Sub
        ' The cast throws if the hook is not an IApplication. A Nothing hook leaves every field as
        ' it was.
        m_application = CType(hook, IApplication)
        'Disable if it is not ArcMap
        m_enabled = TypeOf hook Is IMxApplication
    End Sub

    ''' <summary>
    ''' OnClick needs OnPopup to have set m_Dir and m_Lyr. With m_Dir "C:\Conf" and layer "Wells",
    ''' the proposal is "C:\Conf\Wells". The dialog turns this into "C:\Conf\Wells.lyr" and writes
    ''' the final choice back through the ByRef argument. Any exception is shown through
    ''' XtnControls.MsgBox.Except.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            Dim Hdr As String = $"{m_Cls}.{MethodBase.GetCurrentMethod.Name}"
            XtnControls.Log.Debug(Hdr)
            Dim file As String = Path.Combine(m_Dir, m_Lyr.Name)

            Dim Res = ShowSaveLyrFileDialog(file)

            Dim MsgMttInst As String
            If Res = DialogResult.OK Then
                FW.XtnQueryLayer.SaveLayerFile(m_Lyr, file)
                ' Log000 reports a save into the configured directory, and Log001 a save
                ' elsewhere, naming both directories. Log002 reports that nothing was saved.
                If m_Dir.ToLower = Path.GetDirectoryName(file).ToLower Then
                    MsgMttInst = m_Xtn.GetResTerm("cmdXtnLayer_LyrFile_Save_Log000", New String() {m_Lyr.Name, file})
                Else
                    MsgMttInst = m_Xtn.GetResTerm("cmdXtnLayer_LyrFile_Save_Log001", New String() {m_Lyr.Name, file, m_Dir})
                End If
            Else
                MsgMttInst = m_Xtn.GetResTerm("cmdXtnLayer_LyrFile_Save_Log002", New String() {m_Lyr.Name})
            End If
            XtnControls.Log.Info($"{Hdr}{Environment.NewLine}{MsgMttInst}")
        Catch exc As Exception
            XtnControls.MsgBox.Except(Me, exc)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the dialog open until it ends in OK or Abort. Cancel becomes Abort. If the user picks
    ''' a folder other than the proposed one, a warning follows: Abort ends, Retry reopens, Ignore
    ''' accepts. The chosen path is written back to InitialFileName even on Abort.
    ''' </summary>
    Friend Function ShowSaveLyrFileDialog(ByRef InitialFileName As String) As DialogResult
        Using saveFile As New SaveFileDialog
        Dim Extension As String = ".lyr"
        With saveFile
            .Title = m_Xtn.GetResTerm("cmdXtnLayer_LyrFile_Save_Title") ' Save ArcMap files...
            .Filter = $"Layer File|*{Extension}"
            .FileName = Path.ChangeExtension(InitialFileName, Extension)
            .InitialDirectory = Path.GetDirectoryName(InitialFileName)

            .AddExtension = True
            .ValidateNames = True
            ' RestoreDirectory makes the dialog put the process's current directory back after it
            ' closes.
            .RestoreDirectory = True
            Dim resDlg As DialogResult = DialogResult.Retry
            While resDlg = DialogResult.Retry
                ' The folder from the previous pass is dropped, so only the name is prefilled and
                ' the folder comes from InitialDirectory.
                .FileName = Path.GetFileName(.FileName)
                If .ShowDialog <> DialogResult.OK Then
                    resDlg = DialogResult.Abort
                Else
                    Dim FileDir As String = Path.GetDirectoryName(.FileName)
                    If FileDir.ToLower <> .InitialDirectory.ToLower Then
                        'The selected directory does not fit the selected type of files or is not an arcGIS project home ...
                        'Please select a valid directory
                        Dim msgquest As String = m_Xtn.GetResTerm("cmdXtnLayer_LyrFile_Save_Exc001", New String() {.InitialDirectory, FileDir})
                        resDlg = XtnControls.MsgBox.Show(msgquest, .Title, MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Warning)
                        If resDlg = DialogResult.Ignore Then resDlg = DialogResult.OK
                    Else
                        resDlg = DialogResult.OK
                    End If
                    ' A name typed without .lyr gets it appended: "Wells.txt" becomes
                    ' "Wells.txt.lyr". That new name was never seen by the dialog, so an existing
                    ' file is confirmed here, and declining reopens the dialog.
                    If Path.GetExtension(.FileName).ToLower <> Extension.ToLower Then
                        .FileName = .FileName & Extension
                        If resDlg = DialogResult.OK AndAlso File.Exists(.FileName) Then
                            'The file  %1% already exists. continue ?
                            Dim msgform As String = m_Xtn.GetResTerm("cmdXtnLayer_LyrFile_Save_Exc002", New String() {Path.GetFileName(.FileName)})
                            resDlg = XtnControls.MsgBox.Show(msgform, .Title, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning)
                            If resDlg <> DialogResult.OK Then resDlg = DialogResult.Retry
                        End If
                    End If
                End If
            End While
            InitialFileName = .FileName
            Return resDlg
        End With
        End Using
    End Function

    Public Sub OnPopup(ByVal pParentMenu As ESRI.ArcGIS.Framework.ICommandBar)
        XtnControls.Log.Debug($"{m_Cls}.{MethodBase.GetCurrentMethod.Name}")
        ' Settings are read on every popup, so a changed directory takes effect the next time the
        ' menu opens.
        m_Dir = GeODinXtn.ocSettings.GetSelf.ConfLyrDir
        If String.IsNullOrEmpty(m_Dir) Then
            ' With no configured directory the layer is cleared, which keeps Enabled False so
            ' OnClick never builds a path from an empty directory.
            m_Lyr = Nothing
            Exit Sub
        End If
        m_Lyr = FW.XtnQueryLayer.FindSelectedPonitLayer()
    End Sub

    ' It seems that you have to implement both methods - otherwise the popup handler will not be called
    Private Sub IMenuItem_OnPopup(pParentMenu As ICommandBar) Implements IMenuItem.OnPopup
        OnPopup(pParentMenu)
    End Sub

    Private Sub _cmdXtnLayer_LyrFile_Conf_OnPopup(pParentMenu As ICommandBar)
        OnPopup(pParentMenu)
    End Sub

    ''' <summary>
    ''' Nothing is released when the menu closes. m_Dir and m_Lyr keep their values until the next
    ''' popup.
    ''' </summary>
    Public Sub OnClose()
    End Sub

    Private Sub IMenuItem_OnClose() Implements IMenuItem.OnClose
        OnClose()
    End Sub

    Private Sub _cmdXtnLayer_LyrFile_Conf_OnClose()
        OnClose()
    End Sub

End Class
