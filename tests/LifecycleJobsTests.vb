Imports System.IO
Imports System.Windows.Forms
Imports ArcMapClassGeODin
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports Xunit

''' <summary>
''' The extension's life in the host: start, enable, disable, shut down; its state saved with the
''' document and read back; the document events; the query minimum scale; the property window.
''' </summary>
<Collection("Host")>
Public Class LifecycleJobsTests

    Private ReadOnly Host As HostFixture

    Public Sub New(Host As HostFixture)
        Me.Host = Host
    End Sub

    Private Function Item(id As String) As ArcMap.HostCommandItem
        Return CType(Host.App.Document.CommandBars.Find(id), ArcMap.HostCommandItem)
    End Function

    ''' <summary>
    ''' The command behind a toolbar item; the host polls its Enabled and Checked state.
    ''' </summary>
    Private Function Command(id As String) As ICommand
        Return CType(Item(id).Command, ICommand)
    End Function

    ''' <summary>
    ''' True while the extension's menu sits inside the host's feature layer context menu; Find
    ''' returns Nothing once it has been removed.
    ''' </summary>
    Private Function LayerMenuShown() As Boolean
        Return CType(Item("esriArcMapUI.FeatureLayerContextMenu"), ICommandBar).Find("ArcMapClassGeODin.mnuXtnLayer") IsNot Nothing
    End Function

    <Fact>
    Public Sub DisableEnableAndShutdownSaveSettingsAndCleanTheTempFolder()
        Dim Xtn = Host.Extension
        Assert.True(GeODinExtension.IsEnabled())
        Assert.True(LayerMenuShown())
        Assert.True(Command("ArcMapClassGeODin.cmdQryMinScale").Enabled)

        ' Sets the state the way the extension manager does. When disabled, the layer menu leaves
        ' the context menu and the query commands report disabled.
        CType(Xtn, IExtensionConfig).State = esriExtensionState.esriESDisabled
        Assert.False(GeODinExtension.IsEnabled())
        Assert.False(LayerMenuShown())
        Assert.False(Command("ArcMapClassGeODin.cmdQryMinScale").Enabled)
        Assert.False(Command("ArcMapClassGeODin.cmdQryExtentUpdate").Enabled)

        ' Re-enabling puts the layer menu back and makes the commands available again.
        CType(Xtn, IExtensionConfig).State = esriExtensionState.esriESEnabled
        Assert.True(LayerMenuShown())
        Assert.True(Command("ArcMapClassGeODin.cmdQryMinScale").Enabled)

        ' Shutdown saves the user settings and removes this session's temp folder and those of
        ' sessions that are gone, keeping those of running ones.
        Dim Settings = ArcMapClassGeODin.GeODinXtn.ocSettings.GetSelf()
        ' Kept so the end of the test can restore the user's value after the saved one has been
        ' checked.
        Dim OldMinScale = Settings.QryMinScale
        Settings.QryMinScale = 12345
        ' With the user file gone, reading 12345 after the restart shows that shutdown wrote the
        ' file anew.
        File.Delete(Settings.UserFile)
        Dim Session = Xtn.TempPath
        ' Sibling folders of this session's temp folder. "i4a-gone" has no process marker, so it
        ' counts as a finished session. "i4a-running" gets a ProcessID marker naming this live
        ' process, so it must survive.
        Dim Gone = Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(Session), "i4a-gone")).FullName
        Dim Running = Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(Session), "i4a-running")).FullName
        File.WriteAllText(Path.Combine(Running, "ProcessID-" & Process.GetCurrentProcess().Id), "")
        ' Shuts the host down directly, not through the fixture, so the effects can be checked
        ' while the test is still running.
        ArcMap.ArcMapHost.Shutdown()
        Assert.False(Directory.Exists(Session))
        Assert.False(Directory.Exists(Gone))
        Assert.True(Directory.Exists(Running))
        Directory.Delete(Running, True)

        ' The next start reads them back.
        Assert.Equal(12345, New ArcMapClassGeODin.GeODinXtn.ocSettings().QryMinScale)
        ' Restarts the host so the shared fixture stays usable for later tests; Host.Extension
        ' reads the module's global, which now points to a new extension instance.
        ArcMap.ArcMapHost.Start(ArcMap.ArcMapHost.DefaultExtensionPath, False)
        Assert.NotSame(Xtn, Host.Extension)
        Assert.True(GeODinExtension.IsEnabled())
        Assert.True(LayerMenuShown())
        ArcMapClassGeODin.GeODinXtn.ocSettings.GetSelf().QryMinScale = OldMinScale
    End Sub

    <Fact>
    Public Sub DocumentKeepsUsedDatabasesWithTheirQueriesAndAnEmptyList()
        Dim Xtn = Host.Extension
        ' The databases of the GeODin folder, as the configuration window applies it.
        Dim Settings As New GeODinExtension.Settings(Xtn)
        ' The current folder is kept so the test can restore it at the end.
        Dim Folder = Settings.MxdFullAF
        Settings.MxdFullAF = Host.GeODinRoot
        ' Apply reads the databases of the installed GeODin folder into Xtn.Databases, so "Demo"
        ' can be found.
        Settings.Apply()
        Dim Demo = Xtn.Databases.Find(Function(d) d.Name = "Demo")
        ' Only databases marked used are stored with the document; the query built on Demo goes
        ' with it.
        Demo.setState(GeODinDatabase.EnumState.DbsUsed Or GeODinDatabase.EnumState.DbsOpen)
        Dim Query As New GeODinQuery(Demo, Demo.PrjID, Demo.Name, GeODinQuery.EnumDesc.XtnQuery)
        Dim WithDemo = Path.Combine(Path.GetTempPath(), "i4a-with-demo.mxd")
        Host.App.SaveDocument(WithDemo)
        ' Clearing the used flag makes the second document store an empty list.
        Demo.resetState(GeODinDatabase.EnumState.DbsUsed)
        Dim Empty = Path.Combine(Path.GetTempPath(), "i4a-empty.mxd")
        Host.App.SaveDocument(Empty)

        ' Opening the document rebuilds the database list from it: "Demo" comes back as a new
        ' object, and its query is matched by GUID.
        Host.App.OpenDocument(WithDemo)
        Dim Used = Xtn.Databases.FindAll(Function(d) (d.State And GeODinDatabase.EnumState.DbsUsed) <> 0)
        Assert.Equal("Demo", Assert.Single(Used).Name)
        Assert.NotSame(Demo, Used(0))
        Dim Restored = Used(0).Queries.Find(Function(q) q.GUID = Query.GUID)
        Assert.Equal(Query.Name, Restored.Name)
        Assert.Equal(Query.SQL, Restored.SQL)
        Assert.Equal(GeODinQuery.EnumDesc.XtnQuery, Restored.QryDesc)
        ' What the property window shows of the document.
        Dim Shown As New GeODinExtension.Settings(Xtn)
        Assert.Equal(ArcMapClassGeODin.GeODinXtn.ocSettings.AppVersion, Shown.MxdSavedVersion)
        Assert.Equal(Host.GeODinRoot.TrimEnd(Path.DirectorySeparatorChar), Shown.MxdFullAF.TrimEnd(Path.DirectorySeparatorChar))
        Assert.Equal(GeODinExtension.EnumWorkspaceType.ScratchGDB, Shown.MxdWsTyp)
        Assert.Equal(Xtn.Workspace.PathName, Shown.MxdWsPath)

        ' The empty document leaves no used databases; the settings are then put back to the
        ' earlier folder.
        Host.App.OpenDocument(Empty)
        Assert.Equal(0, Xtn.Databases.CountUsed)
        Settings = New GeODinExtension.Settings(Xtn)
        Settings.MxdFullAF = Folder
        Settings.Apply()
    End Sub

    <Fact>
    Public Sub NewOpenAndCloseReachTheExtension()
        Dim Xtn = Host.Extension
        Dim Doc = Path.Combine(Path.GetTempPath(), "i4a-events.mxd")
        Host.App.SaveDocument(Doc)
        Dim Workspace = Xtn.Workspace.PathName
        ' The menu is removed first, so that finding it again shows the document event added it
        ' back.
        Item("ArcMapClassGeODin.mnuXtnLayer").Delete()

        ' Closing the document gives the extension a new scratch workspace; the new document gets
        ' the layer menu.
        Host.App.NewDocument(False)
        Assert.NotEqual(Workspace, Xtn.Workspace.PathName)
        Assert.True(LayerMenuShown())

        Item("ArcMapClassGeODin.mnuXtnLayer").Delete()
        Workspace = Xtn.Workspace.PathName
        Host.App.OpenDocument(Doc)
        Assert.NotEqual(Workspace, Xtn.Workspace.PathName)
        Assert.True(LayerMenuShown())
        ' Once the open has completed, the OpenDoc flag no longer reports an open in progress.
        Assert.False(GeODinExtension.OpenDoc)
        ' After an open, the toolbar's poll of the GeODin button renews its face.
        Dim App = Item("ArcMapClassGeODin.GeODinCommandApp")
        ' The face is captured before the Enabled poll, which replaces it with a new object.
        Dim Face = App.FaceID
        Assert.True(CType(App.Command, ICommand).Enabled)
        Assert.NotSame(Face, App.FaceID)
    End Sub

    <Fact>
    Public Sub MinimumScaleIsSetZoomedToAndCleared()
        Dim Settings = ArcMapClassGeODin.GeODinXtn.ocSettings.GetSelf()
        Dim OldMinScale = Settings.QryMinScale
        Dim Map = CType(Host.App.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        Try
            ' Takes the map's current scale as the query minimum scale, which enables the zoom
            ' command.
            Item("ArcMapClassGeODin.cmdQryMinScale").Execute()
            Dim Scale = Map.MapScale
            Assert.Equal(Scale, Settings.QryMinScale)
            Assert.True(Command("ArcMapClassGeODin.cmdQryMinScaleZoom").Enabled)

            ' Quadrupling the scale means the zoom must change it back; the comparison is made to
            ' 6 decimal places.
            Map.MapScale = Scale * 4
            Item("ArcMapClassGeODin.cmdQryMinScaleZoom").Execute()
            Assert.Equal(Scale, Map.MapScale, 6)

            ' Clearing sets the scale to 0, which disables both Clear and Zoom.
            Item("ArcMapClassGeODin.cmdQryMinScaleClear").Execute()
            Assert.Equal(0, Settings.QryMinScale)
            Assert.False(Command("ArcMapClassGeODin.cmdQryMinScaleClear").Enabled)
            Assert.False(Command("ArcMapClassGeODin.cmdQryMinScaleZoom").Enabled)

            ' Run without a minimum scale (from another menu), the zoom says so and leaves the map.
            Dim Shown = ModalDialogs.Answer(DialogResult.OK)
            ' Executed directly even though it is disabled, which is how another menu could still
            ' reach it.
            Item("ArcMapClassGeODin.cmdQryMinScaleZoom").Execute()
            Assert.Contains("Zoom To Query MinScale konnte nicht ausgeführt werden!", Shown)
            Assert.Equal(Scale, Map.MapScale, 6)
        Finally
            Settings.QryMinScale = OldMinScale
        End Try
    End Sub

    <Fact>
    Public Sub PropertyWindowIsShownAndHiddenBesideTheMap()
        Dim Toggle = Item("ArcMapClassGeODin.GeODinFrmPropertyCommand")
        Dim Window = Host.Extension.FrmProp
        Assert.True(CType(Toggle.Command, ICommand).Enabled)

        ' Showing the window places its page in a TableLayoutPanel beside the map; the second
        ' toggle takes the page out again.
        Toggle.Execute()
        Assert.True(CType(Toggle.Command, ICommand).Checked)
        Dim Page = Window.Parent
        Assert.IsType(Of TableLayoutPanel)(Page.Parent)

        Toggle.Execute()
        Assert.False(CType(Toggle.Command, ICommand).Checked)
        Assert.Null(Page.Parent)
    End Sub

End Class
