Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ArcMapClassGeODin
Imports ArcMapClassGeODin.GeODin
Imports Drametix.GeODinXtn
Imports Xunit

''' <summary>
''' The GeODin application link (toolbar button GeODinCommandApp, Customize command
''' GeODinCommandAny) and the GeODin database connection, against the installation stand-in:
''' geodin.ini, the ODBC data source of the demo database, the registry and the COM server whose
''' licence answers refuse. Jobs behind the licence check start behind it: the stand-in server is
''' put where openProg puts it after a passed check.
''' </summary>
<Collection("Host")>
Public Class GeODinJobsTests

    ''' <summary>
    ''' Shared fixture of the "Host" collection. Settings changed here are put back in Finally,
    ''' because later tests see them.
    ''' </summary>
    Private ReadOnly Host As HostFixture

    Public Sub New(Host As HostFixture)
        Me.Host = Host
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Sets the GeODin folder and the COM timeout through the extension's own settings (as the
    ''' configuration window applies them); returns the settings that were in force.
    ''' </summary>
    Private Function ApplySettings(Folder As String, TimeOut As Integer) As Tuple(Of String, Integer)
        Dim Settings As New GeODinExtension.Settings(Host.Extension)
        ' Read before the new values are set, so the tuple holds what was in force and can be
        ' passed back to restore it.
        Dim Before = Tuple.Create(Settings.MxdFullAF, Settings.TimeOut)
        Settings.MxdFullAF = Folder
        Settings.TimeOut = TimeOut
        ' Apply makes the values take effect, as the configuration window does. Without it, the
        ' extension would keep its previous folder and timeout.
        Settings.Apply()
        Return Before
    End Function

    Private Function Demo() As GeODinDatabase
        Return Host.Extension.Databases.Find(Function(Db) Db.Name = GeODin.GeODinInstall.DatabaseName)
    End Function

#End Region

    <Fact>
    Public Sub ConnectFindsTheServerAndIsRefusedAtTheLicenceCheck()
        Dim Before = ApplySettings("", 1)
        Try
            Dim Button = Host.App.Document.CommandBars.Find("ArcMapClassGeODin.GeODinCommandApp")
            ' Without a GeODin folder the attempt stops before the server is started.
            Dim Texts = AnswerInTurn(Press(DialogResult.OK))
            Button.Execute()
            ' Reason and build line are joined by CrLf in one message.
            Assert.Contains("The GeODin folder is not set." & vbCrLf & "GeODin build: G1000101", Texts)

            ApplySettings(Host.GeODinRoot, 1)
            ' Answers given in order: Cancel for the first box (Retry/Cancel), then OK for the
            ' second.
            Texts = AnswerInTurn(Press(DialogResult.Cancel), Press(DialogResult.OK))
            Button.Execute()
            ' The server is the class registered for the ProgID; its folder goes to the registry
            ' (no GeODin window runs: Handle 0).
            Assert.Equal(GetType(GeODin.GeODinApplication).Assembly.Location, ocGeODinApplication.getProgPath())
            ' Registry.GetValue returns the "" default when the value is missing, so equality
            ' shows the folder was written.
            Assert.Equal(Host.GeODinRoot, Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\GeODin-System\ComServer", "ApplicationFolder", ""))
            ' Texts holds, for each box in turn, its title, its message and its button labels:
            ' first the Retry/Cancel box, then the box with only OK.
            Assert.Equal({"GeODin", "GeODin - Module/Licence could not be found!" & vbCrLf & vbCrLf, "Retry", "Cancel",
                          "GeODin", "GeODin-Modul - ArcGIS Extension is not licenced!" & vbCrLf & vbCrLf, "OK"}, Texts)
            ' Available rather than Connected: the server was found, but the licence check refused
            ' the connection.
            Assert.Equal(enumProgState.Available, Host.Extension.App.ComState)
            Assert.False(XtnBase.State.Contains(DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected))
        Finally
            ApplySettings(Before.Item1, Before.Item2)
        End Try
    End Sub

    <Fact>
    Public Sub DisconnectResetsTheLinkTheStateNamesTheQueriesAndTheButton()
        Dim Before = ApplySettings(Host.GeODinRoot, 1)
        ' Taken before Try, so Finally can reset the database's state even if a step inside fails.
        Dim Db = Demo()
        Try
            Db.setState(GeODinDatabase.EnumState.DbsOpen)
            Dim Query = Db.Queries.Find(Function(Q) Q.Name = "All boreholes")
            Dim Item = Host.App.Document.CommandBars.Find("ArcMapClassGeODin.GeODinCommandApp")

            ' Connect puts the server where a passed licence check would put it, so the link
            ' counts as established.
            BehindLicenceCheck.Connect()
            ' Sync sets the button face for the connected state. It is kept to compare after the
            ' disconnect.
            GeODinCommandApp.Sync()
            Dim ConnectedFace = Item.FaceID
            ' Refreshed after connecting, so the Executable flag reflects the live link.
            Query.Refresh()
            Assert.Equal(enumProgState.Connected, Host.Extension.App.ComState)
            Assert.True(Query.State(GeODinQuery.EnumState.Executable))

            ' Clicking the application button while connected disconnects. The assertions that
            ' follow check each part of the reset.
            Item.Execute()
            Assert.Null(BehindLicenceCheck.Server())
            Assert.Equal(enumProgState.Available, Host.Extension.App.ComState)
            Assert.False(XtnBase.State.Contains(DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected))
            Assert.False(XtnBase.State.Contains(DCL.State.Veltavel_GeODinXtn_GeODin_SupportsGeoJSON))
            Assert.False(Query.State(GeODinQuery.EnumState.Enable))
            Assert.False(Query.State(GeODinQuery.EnumState.Supported))
            ' NotSame shows the face was replaced by another object when the link dropped.
            Assert.NotSame(ConnectedFace, Item.FaceID)
        Finally
            Db.resetState(GeODinDatabase.EnumState.DbsUsed)
            ApplySettings(Before.Item1, Before.Item2)
        End Try
    End Sub

    <Fact>
    Public Sub DevelopmentCommandRunsWithoutAGeODinWindow()
        ' The form count is taken before the command, so the assertion shows the command opened no
        ' window.
        Dim OpenForms = Application.OpenForms.Count
        Host.App.Document.CommandBars.Find("ArcMapClassGeODin.GeODinCommandAny").Execute()
        Assert.Equal(OpenForms, Application.OpenForms.Count)
        ' No process "geodin": nothing is raised, the window in front (none here) is returned.
        Assert.Equal(IntPtr.Zero, GeODinObject.GetGeODinObject().ComObjectToTop())
    End Sub

    <Fact>
    Public Sub DatabaseFromGeodinIniOpensWithItsTypesProjectsAndQueries()
        Dim Before = ApplySettings(Host.GeODinRoot, 1)
        Dim Db = Demo()
        Try
            ' Single throws unless the configuration lists exactly one database named Demo.
            Dim Def = GeODinConfiguration.getGeODinConfiguration().Databases().Single(Function(D) D.Name = "Demo")
            Assert.Equal("Provider=MSDASQL;Data Source=GeODinDemo", Def.ADOConnection)
            Assert.Equal(oxModul.geodinDBSource.SYS, CType(Db.Source, oxModul.geodinDBSource))

            ' As the Explorer's "Open": open, then validate (which refreshes).
            Db.setState(GeODinDatabase.EnumState.DbsOpen)
            ' Validate follows the open, the same order the Explorer's Open uses.
            Db.Validate()
            ' Exactly DbsUsed and DbsOpen: no failure flag is set.
            Assert.Equal(GeODinDatabase.EnumState.DbsUsed Or GeODinDatabase.EnumState.DbsOpen, Db.State)
            Assert.Equal(GeODinDatabase.EnumDbTyp.ODBC, Db.DbTyp)
            ' The private _GenTypes field is read by reflection, since the test asserts on its
            ' size.
            Dim GenTypes = CType(GetType(GeODinDatabase).GetField("_GenTypes", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Db), IList)
            Assert.Equal(4 + 6, GenTypes.Count)
            Assert.Equal({"PRJ001", "PRJ002"}, Db.Projects.Select(Function(P) P.ID))
            ' Ordinal ordering sorts uppercase "DBDEF" before "PRJ001" ('D' before 'P'), and
            ' "GlqGType" before "LocNode" before "MesNode", whatever the culture.
            Assert.Equal({"DBDEF LocNode All boreholes", "DBDEF LocNode Shallow locations",
                          "PRJ001 GlqGType Top of sand [1]", "PRJ001 LocNode Deep boreholes", "PRJ001 LocNode Quay wall", "PRJ001 MesNode Samples",
                          "PRJ002 GlqGType Base of fill [2]", "PRJ002 LocNode Wells", "PRJ002 MesNode Groundwater levels"},
                         Db.Queries.Select(Function(Q) Q.PrjID & " " & Q.QryDesc.ToString() & " " & Q.Name).OrderBy(Function(S) S, StringComparer.Ordinal))
            ' Every query, whether database-wide or per project, must end up both available and
            ' unique.
            Assert.True(Db.Queries.All(Function(Q) Q.State(GeODinQuery.EnumState.AvailableAndUnique)))
        Finally
            Db.resetState(GeODinDatabase.EnumState.DbsUsed)
            ApplySettings(Before.Item1, Before.Item2)
        End Try
    End Sub

    <Fact>
    Public Sub GeoJSONQueryThroughTheServerBecomesFeatures()
        Dim Before = ApplySettings(Host.GeODinRoot, 1)
        Dim Db = Demo()
        Try
            Db.setState(GeODinDatabase.EnumState.DbsOpen)
            Dim Query = Db.Queries.Find(Function(Q) Q.Name = "All boreholes")
            BehindLicenceCheck.Connect()
            Query.Refresh()
            ' FClassUpdate builds the feature class from the query's result. TryFClass can return
            ' Nothing, which the next assertion rules out.
            Query.FClassUpdate()
            Dim Features = Query.TryFClass()
            Assert.NotNull(Features)
            Dim Names As New List(Of String)
            ' Search(Nothing, False) returns all features through a non-recycling cursor, so each
            ' NextFeature is a separate object.
            Dim Cursor = Features.Search(Nothing, False)
            Dim Feature = Cursor.NextFeature()
            While Feature IsNot Nothing
                ' Concatenating X with a string formats it with the current culture. The expected
                ' texts below assume a period as the decimal separator.
                Names.Add(Feature.Value(Features.FindField("SHORTNAME")) & " " & CType(Feature.Shape, ESRI.ArcGIS.Geometry.IPoint).X)
                Feature = Cursor.NextFeature()
            End While
            ' Names are sorted so the cursor's order does not matter: three B locations and three
            ' BK locations.
            Assert.Equal({"B1 3565120.5", "B2 3565180", "B3 3565242.3", "BK1 3571010.4", "BK2 3571090.9", "BK3 3571650"}, Names.OrderBy(Function(N) N))
            ' No temporary file whose name starts with anGetGeoJSON_ may be left in the
            ' extension's TempPath after the query.
            Assert.Empty(Directory.GetFiles(Host.Extension.TempPath, "anGetGeoJSON_*"))
        Finally
            ' Drops the server link, so later tests start disconnected.
            Host.Extension.App.ComObjectReset(True)
            Db.resetState(GeODinDatabase.EnumState.DbsUsed)
            ApplySettings(Before.Item1, Before.Item2)
        End Try
    End Sub

    ''' <summary>
    ''' Another GeODin folder whose geodin.ini lists other databases and not Demo: one behind a data
    ''' source that is not there (no password: login form), one with a user and an encrypted
    ''' password, one whose tables (prefix NOGEODIN) are not a GeODin database's.
    ''' </summary>
    <Fact>
    Public Sub DatabaseLoginEncryptedPasswordAndErrorPaths()
        ' A random folder name keeps runs from colliding. The folder is deleted at the end of
        ' Finally.
        Dim Folder = Path.Combine(Path.GetTempPath(), "GeODinJobsTests_" & Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        ' Encrypt is a private instance method, invoked on a fresh database to produce the text
        ' the ini stores after "CryptPwd:".
        Dim Encrypt = GetType(GeODinDatabase).GetMethod("Encrypt", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim Crypted = CStr(Encrypt.Invoke(New GeODinDatabase(), New Object() {"geheim", 666}))
        ' Three system databases, A, B and C, each pointing to its own section with the connection
        ' settings.
        File.WriteAllText(Path.Combine(Folder, "geodin.ini"), String.Join(vbCrLf,
            "[Database]", "UserADODataBases=false", "[Systemdatabases]", "A=NoDsn", "B=Secured", "C=NotGeODin",
            "[NoDsn]", "ADOConnection=Provider=MSDASQL;Data Source=GeODinJobsTestsNoSuchDsn",
            "[Secured]", "ADOConnection=Provider=MSDASQL;Data Source=GeODinDemo;User ID=demo;Password=CryptPwd:" & Crypted,
            "[NotGeODin]", "ADOConnection=Provider=MSDASQL;Data Source=GeODinDemo", "OneTableSetPrefix=NOGEODIN"))
        Dim Before = ApplySettings(Host.GeODinRoot, 1)
        Dim Db = Demo()
        Try
            ' Demo in use with a query a document keeps: it stays when the folder changes, but
            ' the new configuration no longer has it.
            Db.setState(GeODinDatabase.EnumState.DbsOpen)
            ' atMXD marks the query as kept by a document. Demo therefore stays in the list when
            ' the folder changes.
            Db.Queries(0).SetState(GeODinQuery.EnumState.atMXD)
            Dim Texts = AnswerInTurn(Press(DialogResult.OK))
            ' Applying the new folder raises a message about Demo, answered with OK.
            ApplySettings(Folder, 1)
            ' Single: exactly one collected message mentions «Demo».
            Assert.Contains("«Demo»", Texts.Single(Function(T) T.Contains("«Demo»")))
            Assert.Contains(Host.Extension.GetResTerm("excMsg_ConfigDatabaseNotFound"), Texts.Single(Function(T) T.Contains("«Demo»")))
            ' Demo's source becomes LostSYS, since the new configuration no longer lists it.
            Assert.Equal(oxModul.geodinDBSource.LostSYS, CType(Db.Source, oxModul.geodinDBSource))

            Dim Secured = Host.Extension.Databases.Single(Function(D) D.Name = "Secured")
            Secured.setState(GeODinDatabase.EnumState.DbsOpen)
            Assert.True((Secured.State And GeODinDatabase.EnumState.DbsOpen) <> 0)
            ' The user comes from the connection string, and the password is the decrypted
            ' "CryptPwd:" value.
            Assert.Equal({"demo", "geheim"}, {Secured.AppUsr, Secured.AppPwd})

            Dim NotGeODin = Host.Extension.Databases.Single(Function(D) D.Name = "NotGeODin")
            NotGeODin.setState(GeODinDatabase.EnumState.DbsOpen)
            ' Opening ends with DbsUsed plus DbsFailure; the database is not left open.
            Assert.Equal(GeODinDatabase.EnumState.DbsUsed Or GeODinDatabase.EnumState.DbsFailure, NotGeODin.State)

            ' No password in the connection string: the failed open asks for a login.
            Dim NoDsn = Host.Extension.Databases.Single(Function(D) D.Name = "NoDsn")
            ' Cancel answers the login window, then OK answers the error message.
            Texts = AnswerInTurn(Press(DialogResult.Cancel), Press(DialogResult.OK))
            NoDsn.setState(GeODinDatabase.EnumState.DbsOpen)
            ' Texts(0) is the title of the login window, the first text collected.
            Assert.Equal("Database Login", Texts(0))
            Assert.Contains("NoDsn", Texts)
            ' Both sentences arrive as one text, with no separator between them.
            Assert.Contains("The database NoDsn could not be opened.The login to the database NoDsn was cancelled.", Texts)
            ' The second attempt types a user and password and confirms. The open still fails
            ' because the data source does not exist, but the credentials typed are kept.
            Texts = AnswerInTurn(Sub(Login)
                                     CType(Login, GeODinDatabaseLogin).txtUsr.Text = "someone"
                                     CType(Login, GeODinDatabaseLogin).txtPwd.Text = "secret"
                                     CType(Login, GeODinDatabaseLogin).OK_Button.PerformClick()
                                 End Sub, Press(DialogResult.OK))
            NoDsn.setState(GeODinDatabase.EnumState.DbsOpen)
            Assert.Contains(Texts, Function(T) T.StartsWith("The database NoDsn could not be opened." & vbCrLf) AndAlso T.Contains("Data source name not found"))
            Assert.Equal({"someone", "secret"}, {NoDsn.AppUsr, NoDsn.AppPwd})
            ' After this failure only DbsUsed is left, unlike NotGeODin, which keeps DbsFailure.
            Assert.Equal(GeODinDatabase.EnumState.DbsUsed, NoDsn.State)
        Finally
            ' Cleanup order matters. The atMXD mark is cleared, and the host folder is restored so
            ' Demo is listed again. The database state is then reset, the settings in force before
            ' are applied, and the temp folder is deleted last.
            Db.Queries(0).ResetState(GeODinQuery.EnumState.atMXD)
            ApplySettings(Host.GeODinRoot, 1)
            Db.resetState(GeODinDatabase.EnumState.DbsUsed)
            ApplySettings(Before.Item1, Before.Item2)
            Directory.Delete(Folder, True)
        End Try
    End Sub

End Class
