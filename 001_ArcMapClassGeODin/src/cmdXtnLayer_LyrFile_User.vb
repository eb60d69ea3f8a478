' Adds an ArcMap menu command that saves the currently selected point layer as a .lyr file into
' the user's layer directory. Each time the menu opens, OnPopup stores that directory from the
' settings and the selected point layer in m_Dir and m_Lyr. Enabled needs a layer and an ArcMap
' host. OnClick proposes the directory plus the layer name, lets ShowSaveLyrFileDialog confirm or
' change the path, saves the layer through FW.XtnQueryLayer and logs one of three localized
' outcomes. Unlike the configured-directory variant, OnPopup here does not clear the layer when
' the directory setting is empty. Option Compare Text makes = and <> on strings case-insensitive.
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


<ComClass(cmdXtnLayer_LyrFile_User.ClassId, cmdXtnLayer_LyrFile_User.InterfaceId, cmdXtnLayer_LyrFile_User.EventsId)>
<ProgId("ArcMapClassGeODin.cmdXtnLayer_LyrFile_User")>
Public NotInheritable Class cmdXtnLayer_LyrFile_User : Inherits BaseCommand : Implements IMenuItem
#Region "COM GUIDs"
    ''' <summary>
    ''' The ComClass attribute above uses these as the COM class, interface and events identifiers,
    ''' and ArcMap menus that contain the command refer to it through them.
    ''' </summary>
    Public Const ClassId As String = "db8ab10c-176a-48e5-bf17-61b0320bd7e0"
    Public Const InterfaceId As String = "f5b3a535-524d-4ab3-8d12-ab72241ce9bb"
    Public Const EventsId As String = "4c2c8c21-69cc-4d71-8c82-bddeec884077"
#End Region

    Private m_application As IApplication
    Private m_Dir As String
    Private m_Xtn As GeODinExtension
    Private m_Lyr As ESRI.ArcGIS.Carto.ILayer2

    ''' <summary>
    ''' The runtime type name is the prefix for resource keys and log headers, e.g.
    ''' "cmdXtnLayer_LyrFile_User_ToolTip".
    ''' </summary>
    Private m_Cls As String = Me.GetType.Name

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during .NET COM registration of the assembly. ComVisible(False) keeps it off the COM
    ''' interface.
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
        ' The doubled braces produce literal braces, giving a key like
        ' "HKEY_CLASSES_ROOT\CLSID\{guid}". MxCommands adds the class to the ArcMap commands
        ' category under that key and removes it again on unregistration.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Texts are looked up in the extension's localized resources by class name, and m_name
    ''' combines the category with the class name. A bitmap that fails to load is only logged, so
    ''' construction still succeeds.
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
            m_bitmap = Global.ArcMapClassGeODin.My.Resources.Resources.QueryLyrFile_User_16
        Catch ex As Exception
            XtnControls.Log.Error($"{m_Cls}.{MethodBase.GetCurrentMethod.Name}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' m_enabled records whether the host is ArcMap, and m_Lyr is refreshed by each OnPopup. Both
    ''' must hold.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return m_enabled AndAlso m_Lyr IsNot Nothing
        End Get
    End Property

    Public Overrides Sub OnCreate(hook As Object)
        If hook Is Nothing Then Exit Sub
        ' A hook that is not an IApplication makes the cast throw. A Nothing hook changes nothing.
        m_application = CType(hook, IApplication)
        'Disable if it is not ArcMap
        m_enabled = TypeOf hook Is IMxApplication
    End Sub

    ''' <summary>
    ''' OnClick uses the m_Dir and m_Lyr from the last popup. With m_Dir "D:\User" and layer
    ''' "Wells", the proposal is "D:\User\Wells". If the setting is an empty string, Path.Combine
    ''' returns just "Wells" and the dialog gets an empty InitialDirectory. Failures are shown
    ''' through XtnControls.MsgBox.Except.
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
                ' The outcome is compared with m_Dir after the dialog. Log000 reports a save into
                ' the user directory, Log001 a save into another folder, and Log002 a cancelled
                ' save.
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
    ''' Loops until the result is OK or Abort, and Cancel in the dialog counts as Abort. A folder
    ''' other than the proposed one raises an Abort/Retry/Ignore warning, where Ignore is taken as
    ''' OK and Retry reopens the dialog. The last chosen path is returned through InitialFileName
    ''' whatever the result.
    ''' </summary>
    Friend Function ShowSaveLyrFileDialog(ByRef InitialFileName As String) As DialogResult
        Using saveFile As New SaveFileDialog
        Dim Extension As String = ".lyr"
        With saveFile
            .Title = m_Xtn.GetResTerm("cmdXtnLayer_LyrFile_Save_Title") ' Save ArcMap files...
            .Filter = $"Layer File|*{Extension}"
            ' ChangeExtension turns "D:\User\Wells" into "D:\User\Wells.lyr", and the folder part
            ' becomes the directory that later choices are checked against.
            .FileName = Path.ChangeExtension(InitialFileName, Extension)
            .InitialDirectory = Path.GetDirectoryName(InitialFileName)

            .AddExtension = True
            .ValidateNames = True
            .RestoreDirectory = True
            Dim resDlg As DialogResult = DialogResult.Retry
            While resDlg = DialogResult.Retry
                ' Only the file name is kept, so each reopened dialog starts in InitialDirectory,
                ' not in the folder picked on the previous pass.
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
                    ' A name without .lyr, e.g. "Wells.txt", becomes "Wells.txt.lyr". The dialog
                    ' never checked that name, so an existing file is confirmed here, and anything
                    ' but OK sends the user back to the dialog.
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

    Public Sub OnPopup(pParentMenu As ICommandBar)
        XtnControls.Log.Debug($"{m_Cls}.{MethodBase.GetCurrentMethod.Name}")
        ' This reads the user directory without an emptiness check, so the command can be enabled
        ' with an empty m_Dir.
        m_Dir = GeODinXtn.ocSettings.GetSelf.UserLyrDir
        m_Lyr = FW.XtnQueryLayer.FindSelectedPonitLayer()
    End Sub

    ' It seems that you have to implement both methods - otherwise the popup handler will not be called
    ' Warning: Adding a popup handler to an existing popup menu or toolbar adds the tool to every instance of that menu or toolbar in the application. 
    'Added popup code will not run when you right-click the popup menu in the TOC, but will run the next time you click on the popup menu from the toolbar.
    Private Sub IMenuItem_OnPopup(pParentMenu As ICommandBar) Implements IMenuItem.OnPopup
        ' Forwards to the public OnPopup so the interface call and direct calls run the same
        ' refresh.
        OnPopup(pParentMenu)
    End Sub

    Private Sub _cmdXtnLayer_LyrFile_User_OnPopup(pParentMenu As ICommandBar)
        OnPopup(pParentMenu)
    End Sub

    ''' <summary>
    ''' Nothing is released on close. The stored layer and directory stay until the next popup
    ''' replaces them.
    ''' </summary>
    Public Sub OnClose()
    End Sub

    Private Sub IMenuItem_OnClose() Implements IMenuItem.OnClose
        OnClose()
    End Sub

    Private Sub _cmdXtnLayer_LyrFile_User_OnClose()
        OnClose()
    End Sub


End Class
