Imports System.IO
Imports System.Windows.Forms
Imports ArcMapClassGeODin
Imports ArcMapClassGeODin.GeODinXtn
Imports ESRI.ArcGIS.Framework
Imports Xunit

''' <summary>
''' The configuration jobs of the menu GeODin > Configuration: the settings in the property window
''' and the configuration files opened, saved, saved under a new name and reset.
''' Each test gives back the user's user.config and the settings read from it.
''' </summary>
<Collection("Host")>
Public Class ConfigurationJobsTests
    Implements IDisposable

    Private ReadOnly Host As HostFixture
    Private ReadOnly Cfg As ocSettings
    Private ReadOnly UserFileBefore As Byte()
    Private ReadOnly Folder As String

    Public Sub New(Host As HostFixture)
        Me.Host = Host
        Cfg = ocSettings.GetSelf
        UserFileBefore = File.ReadAllBytes(Cfg.UserFile)
        ' One folder kept across runs: Mono's file dialog remembers the last folder and, when that
        ' is gone, stops at a notice before it shows.
        Folder = Path.Combine(Path.GetTempPath(), "GeODinXtn.ConfigurationJobsTests")
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllBytes(Cfg.UserFile, UserFileBefore)
        Cfg.Reload()
        For Each Leftover As String In Directory.GetFiles(Folder)
            File.Delete(Leftover)
        Next
    End Sub

    Private Function Command(Name As String) As ICommandItem
        Return Host.App.Document.CommandBars.Find("ArcMapClassGeODin." & Name)
    End Function

    ''' <summary>Answers the next file dialog (under Mono a form): types the path into its file
    ''' name box and presses Open/Save, or presses Cancel for Nothing. AndThen, while the dialog
    ''' still shows, sets up the answer to the dialog that follows.</summary>
    Private Shared Sub AnswerFileDialog(FileName As String, Optional AndThen As Action = Nothing)
        ModalDialogs.AnswerNext(Sub(Dialog)
                                    If AndThen IsNot Nothing Then AndThen()
                                    ModalDialogs.FileName(FileName)(Dialog)
                                End Sub)
    End Sub

    ''' <summary>Presses a button of the property window, which docks in the host's window
    ''' (not shown in tests, so PerformClick would not click).</summary>
    Private Shared Sub Press(Button As Button)
        GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Button, {EventArgs.Empty})
    End Sub

    ''' <summary>Sets a value in the property window's grid as the grid does when the user enters
    ''' it (Mono's grid entry SetValue, which raises PropertyValueChanged).</summary>
    Private Shared Sub SetGridValue(Frm As GeODinFrmProperty, Label As String, Value As Object)
        Dim Root As GridItem = Frm.PropGrid.SelectedGridItem
        While Root.Parent IsNot Nothing
            Root = Root.Parent
        End While
        Dim Item = GridItems(Root).First(Function(I) I.Label = Label)
        Frm.PropGrid.SelectedGridItem = Item
        Item.GetType().GetMethod("SetValue", {GetType(Object), GetType(String).MakeByRefType()}).Invoke(Item, {Value, Nothing})
    End Sub

    Private Shared Iterator Function GridItems(Parent As GridItem) As IEnumerable(Of GridItem)
        For Each Child As GridItem In Parent.GridItems
            Yield Child
            For Each Grandchild In GridItems(Child)
                Yield Grandchild
            Next
        Next
    End Function

    <Fact>
    Public Sub ConfigurationPicksTheInstalledGeODinFolderAndAppliesIt()
        Dim Xtn = Host.Extension
        Dim FolderBefore = Xtn.INI.GeODinAFolder
        Command("cmdXtnConf").Execute()
        Dim Frm = Xtn.FrmProp
        Assert.True(CType(GeODinFrmProperty.GetDockableWindow(Host.App), IDockableWindow).IsVisible())
        Assert.Equal("GeODin - Extension Properties", Frm.LabTitle.Text)

        ' The folder editor's catalog dialog: the user chooses geodin.ini of the installed GeODin.
        AnswerFileDialog(Path.Combine(Host.GeODinRoot, "geodin.ini"))
        Dim Chosen As Object = Nothing
        Call New OcGeODinRootEditor().Execute(Chosen)
        SetGridValue(Frm, "GeODin-AF", Chosen)
        SetGridValue(Frm, "Query MinScale", "2500")
        Assert.True(Frm.BtnApply.Enabled)
        Press(Frm.BtnApply)

        Assert.False(Frm.BtnApply.Enabled)
        Assert.Equal(Path.GetFullPath(Host.GeODinRoot).TrimEnd("/"c) & "/", Xtn.INI.GeODinAFolder)
        Assert.Contains(Xtn.Databases, Function(Db) Db.Name = "Demo")
        Assert.Equal(2500.0, Cfg.QryMinScale)

        Dim Back As New GeODinExtension.Settings(Xtn) With {.MxdFullAF = FolderBefore}
        Back.Apply()
    End Sub

    <Fact>
    Public Sub CancelShowsTheSettingsAgainAndAFolderWithoutGeODinIniIsRefused()
        Command("cmdXtnConf").Execute()
        Dim Frm = Host.Extension.FrmProp
        Dim Shown = CType(Frm.PropGrid.SelectedObject, GeODinExtension.Settings)
        Dim TimeOut = Shown.TimeOut
        SetGridValue(Frm, "TimeOut", CStr(TimeOut + 5))
        Assert.True(Frm.BtnApply.Enabled)
        Press(Frm.BtnCancel)
        Assert.Equal(TimeOut, Shown.TimeOut)
        Assert.False(Frm.BtnApply.Enabled)

        ' A folder without geodin.ini: the message says so and the grid keeps the folder it showed.
        Dim FolderShown = Shown.MxdFullAF
        Dim Message = ModalDialogs.Answer(DialogResult.OK)
        SetGridValue(Frm, "GeODin-AF", Folder)
        Assert.Equal(Host.Extension.GetResTitle("xtnPropTitle", ""), Message.First())
        Assert.Equal(FolderShown, Shown.MxdFullAF)
        Assert.False(Frm.BtnApply.Enabled)
    End Sub

    <Fact>
    Public Sub OpenLoadsTheChosenConfigurationFileAndRefusesAnotherFile()
        Dim Shared1 = Path.Combine(Folder, "shared.config")
        Cfg.QryMinScale = 1234
        Cfg.Save(Shared1, Cfg.UserProperties)
        Cfg.ConfFile = ""
        Cfg.QryMinScale = 0

        AnswerFileDialog(Shared1)
        Command("cmdXtnConfOpen").Execute()
        Assert.Equal(Shared1, Cfg.ConfFile)
        Assert.Equal(1234.0, Cfg.QryMinScale)

        Dim NoSettings = Path.Combine(Folder, "other.config")
        File.WriteAllText(NoSettings, "no settings")
        Dim Message As List(Of String) = Nothing
        AnswerFileDialog(NoSettings, Sub() Message = ModalDialogs.Answer(DialogResult.OK))
        Command("cmdXtnConfOpen").Execute()
        Assert.Equal("GeODinXtn - Load Settings", Message.First())
        Assert.Equal(Shared1, Cfg.ConfFile)
    End Sub

    <Fact>
    Public Sub SaveWritesTheConfigurationFileAgainOnlyWhileOneIsLoaded()
        Dim Team = Path.Combine(Folder, "team.config")
        Cfg.Save(Team, Cfg.UserProperties)
        Dim Save As New cmdXtnConfSave()
        Save.OnCreate(Host.App)
        Assert.True(Save.Enabled)
        Assert.Equal(Team, Save.Tooltip)

        Cfg.QryMinScale = 4321
        Command("cmdXtnConfSave").Execute()
        Cfg.QryMinScale = 0
        Cfg.Load(Team, Cfg.UserProperties)
        Assert.Equal(4321.0, Cfg.QryMinScale)

        Cfg.ConfFile = ""
        Assert.False(Save.Enabled)
    End Sub

    <Fact>
    Public Sub SaveAsForcesTheConfigEndingAndAsksBeforeOverwriting()
        Cfg.QryMinScale = 111
        AnswerFileDialog(Path.Combine(Folder, "a.xml"))
        Command("cmdXtnConfSaveAs").Execute()
        Dim Saved = Path.Combine(Folder, "a.config")
        Assert.True(File.Exists(Saved))
        Assert.False(File.Exists(Path.Combine(Folder, "a.xml")))
        Assert.Equal(Saved, Cfg.ConfFile)

        ' Under the same name without ending: the overwrite question answered No shows the dialog
        ' again, which the user cancels; the file keeps what it had.
        Cfg.QryMinScale = 222
        Dim Question As String = Nothing
        AnswerFileDialog(Path.Combine(Folder, "a"),
                         Sub() ModalDialogs.AnswerNext(Sub(Box)
                                                           Question = Box.Text
                                                           AnswerFileDialog(Nothing)
                                                           Box.DialogResult = DialogResult.No
                                                           Box.Close()
                                                       End Sub))
        Command("cmdXtnConfSaveAs").Execute()
        Assert.Equal("GeODin - Configuration", Question)
        Cfg.Load(Saved, Cfg.UserProperties)
        Assert.Equal(111.0, Cfg.QryMinScale)
    End Sub

    <Fact>
    Public Sub ResetDropsTheConfigurationFileAndReadsThePersonalSettings()
        Dim Personal = Cfg.QryMinScale
        Cfg.QryMinScale = 777
        Cfg.Save(Path.Combine(Folder, "b.config"), Cfg.UserProperties)
        Command("cmdXtnConfReset").Execute()
        Assert.Equal("", Cfg.ConfFile)
        Assert.Equal(Personal, Cfg.QryMinScale)
    End Sub

End Class
