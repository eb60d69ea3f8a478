' Stand-in for the GeODin installer: writes what an installed GeODin leaves behind and the extension
' reads. The root folder with geodin.ini; an ODBC data source (odbc.ini, named by the ODBCINI
' variable, driver SQLite3) and behind it the demo GeODin database, an SQLite file loaded from
' geodin_demo.sql through the ODBC driver; the keys under HKCU\Software\GeODin-System; and the HKCR
' registration of the COM server geodin.GeODinApplication (ProgID, CLSID, LocalServer32).

Imports System.Data.Odbc
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Public NotInheritable Class GeODinInstall

    ''' <summary>The demo database's name in geodin.ini and under HKCU\...\Database.</summary>
    Public Const DatabaseName As String = "Demo"
    ''' <summary>The ODBC data source of the demo database.</summary>
    Public Const Dsn As String = "GeODinDemo"
    Public Const ProgId As String = "geodin.GeODinApplication"
    Public Const RegistryKeyGeODin As String = "Software\GeODin-System"

    ' Tests may install from several threads at once.
    Private Shared ReadOnly m_Lock As New Object

    Private Sub New()
    End Sub

    ''' <summary>The root folder Run() uses: GeODin under the user's local application data.</summary>
    Public Shared ReadOnly Property DefaultRootFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GeODin")
        End Get
    End Property

    Public Shared Function Run() As String
        Return Run(DefaultRootFolder)
    End Function

    ''' <summary>
    ''' Installs into rootFolder and returns it, ending in a separator. Running it again leaves the
    ''' same state; the database file is loaded again only when it is older than this assembly.
    ''' ODBCINI is set for this process.
    ''' </summary>
    Public Shared Function Run(rootFolder As String) As String
        Dim root As String = Path.GetFullPath(rootFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim dbFile As String = Path.Combine(root, "geodin_demo.db")
        Dim odbcIni As String = Path.Combine(root, "odbc.ini")
        SyncLock m_Lock
            Directory.CreateDirectory(root)
            ' geodin.ini is parsed by CRLF line ends.
            WriteText(Path.Combine(root, "geodin.ini"), Regex.Replace(Template("geodin.ini", dbFile), "\r?\n", vbCrLf))
            WriteText(odbcIni, Template("odbc.ini", dbFile))
            Environment.SetEnvironmentVariable("ODBCINI", odbcIni)
            LoadDatabase(dbFile)
            WriteRegistry(root)
        End SyncLock
        Return root
    End Function

    Private Shared Function Resource(name As String) As String
        Using s As Stream = GetType(GeODinInstall).Assembly.GetManifestResourceStream(name), r As New StreamReader(s)
            Return r.ReadToEnd()
        End Using
    End Function

    Private Shared Function Template(name As String, dbFile As String) As String
        Return Resource(name).Replace("%DATABASE%", DatabaseName).Replace("%DSN%", Dsn).Replace("%DBFILE%", dbFile)
    End Function

    Private Shared Sub WriteText(file As String, text As String)
        If Not IO.File.Exists(file) OrElse IO.File.ReadAllText(file) <> text Then IO.File.WriteAllText(file, text)
    End Sub

    ''' <summary>
    ''' The SQLite3 ODBC driver creates the file on connect. The script is loaded into a new file that
    ''' then replaces the old one, so a reader never sees a half-loaded database.
    ''' </summary>
    Private Shared Sub LoadDatabase(dbFile As String)
        If File.Exists(dbFile) AndAlso File.GetLastWriteTimeUtc(dbFile) >= File.GetLastWriteTimeUtc(GetType(GeODinInstall).Assembly.Location) Then Return
        Dim newFile As String = dbFile & ".new"
        If File.Exists(newFile) Then File.Delete(newFile)
        Dim script As String = Regex.Replace(Resource("geodin_demo.sql"), "^\s*--.*$", "", RegexOptions.Multiline)
        Using cnn As New OdbcConnection("Driver=SQLite3;Database=" & newFile)
            cnn.Open()
            For Each stm As String In Regex.Split(script, ";\s*$", RegexOptions.Multiline)
                If stm.Trim() = "" Then Continue For
                Using cmd As New OdbcCommand(stm, cnn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        If File.Exists(dbFile) Then File.Delete(dbFile)
        File.Move(newFile, dbFile)
    End Sub

    Private Shared Sub WriteRegistry(root As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryKeyGeODin & "\System")
            key.SetValue("RootDir", root)
            key.SetValue("Build", "G1000101")
            key.SetValue("UserLId", 9, RegistryValueKind.DWord)
            ' Handle is the running application's window; 0: installed, not running.
            key.SetValue("Handle", 0, RegistryValueKind.DWord)
        End Using
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryKeyGeODin & "\ComServer")
            key.SetValue("ApplicationFolder", root)
        End Using
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryKeyGeODin & "\Database\" & DatabaseName)
            key.SetValue("ADOConnection", "Provider=MSDASQL;Data Source=" & Dsn)
            key.SetValue("VisualDefinition", "Kennung - Name")
        End Using
        Dim clsid As String = "{" & GeODinApplication.ClassId & "}"
        For Each view As RegistryView In {RegistryView.Registry32, RegistryView.Registry64}
            Using hkcr As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.ClassesRoot, view)
                Using key As RegistryKey = hkcr.CreateSubKey(ProgId & "\CLSID")
                    key.SetValue("", clsid)
                End Using
                ' The extension reads the server's file version and date from this path.
                Using key As RegistryKey = hkcr.CreateSubKey("CLSID\" & clsid & "\LocalServer32")
                    key.SetValue("", GetType(GeODinApplication).Assembly.Location)
                End Using
            End Using
        Next
    End Sub

End Class
