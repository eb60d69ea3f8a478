' Reads geodin.ini from an application folder and keeps its raw text. From that text it derives
' the ProgramData folder and the user-database switch, and together with the current user's
' registry it builds the list of databases with their FireDAC and OLE DB connection strings.
' Setting GeODinAFolder is the entry point: it reads the file, decides whether anything changed,
' reruns UpdateConfig and passes the folder on to the extension settings, so every lookup below
' depends on that setter having run. GetDbSource classifies each database name as registry,
' ini-listed or unknown; GetDbConfig and GetDbConnection then take the connection text from the
' matching place, and TryConvertDACCnn builds an OLE DB string when only a FireDAC string exists.
' A shared field holds the last constructed instance, which getGeODinConfiguration hands out.
' Option Compare Text makes every = and Select Case on strings in this file case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Text.RegularExpressions

Public Class GeODinConfiguration
#Region " basic stuff "
    ''' <summary>
    ''' Holds the instance returned by getGeODinConfiguration; every call to New overwrites it, so
    ''' the most recently constructed object becomes the shared one.
    ''' </summary>
    Private Shared sGeODinConf As GeODinConfiguration
    Public Sub New(Optional ByVal aAppFolder As String = Nothing)
        ' The instance is registered before the folder is assigned, so the setter's side effects
        ' (UpdateConfig, settings update) already run on the shared instance.
        GeODinConfiguration.sGeODinConf = Me
        ' Without an explicit folder, the registry root is used; if that is empty, the setter
        ' takes its empty branch and the configuration text stays empty.
        If aAppFolder Is Nothing Then
            GeODinAFolder = GetGeODinRootDir()
        Else
            GeODinAFolder = aAppFolder
        End If
    End Sub
    Public Shared Function getGeODinConfiguration() As GeODinConfiguration
        ' Lazy creation uses the registry root folder, because New receives Nothing.
        If GeODinConfiguration.sGeODinConf Is Nothing Then GeODinConfiguration.sGeODinConf = New GeODinConfiguration(Nothing)
        Return GeODinConfiguration.sGeODinConf
    End Function
#End Region
    ''' <summary>
    ''' Returns the root folder from the registry only when a geodin.ini exists in it; otherwise, or
    ''' when the registry access throws, the result is an empty string, never Nothing.
    ''' </summary>
    Friend Shared Function GetGeODinRootDir() As String
        Dim tGeODinRoot As String
        Try
            tGeODinRoot = GeODin.Registry.getRootDir()
            If Not String.IsNullOrEmpty(tGeODinRoot) AndAlso Not File.Exists(Path.Combine(tGeODinRoot, "geodin.ini")) Then tGeODinRoot = ""
        Catch ex As Exception
            tGeODinRoot = ""
        End Try
        Return tGeODinRoot
    End Function

    Private _GeODinAFolder As String
    ''' <summary>
    ''' Raw text of geodin.ini as last read; empty when no folder is set or reading failed, and the
    ''' source of every section and parameter lookup below.
    ''' </summary>
    Private _GeODinIniText As String
    ''' <summary>
    ''' True when the last assignment of GeODinAFolder changed the folder or the file text, or when
    ''' a read failed; it decides whether UpdateConfig runs.
    ''' </summary>
    Private _GeODinIniAltered As Boolean
    ''' <summary>
    ''' True after a failed read, so the next assignment is always treated as a change, even with
    ''' the same folder.
    ''' </summary>
    Private _GeODinIniFailure As Boolean = False
    Private _ProgramData As String
    Private _UserADODataBases As Boolean

    ''' <summary>analysiert und merkt sich von GeODin verwendete Dateien, ...</summary>
    ''' <remarks>muss bei Änderungen aktualisiert werden</remarks>
    Public Property GeODinAFolder() As String
        Get
            Return _GeODinAFolder
        End Get
        Set(ByVal Value As String)
            ' Starting from the previous failure flag means a folder that could not be read last
            ' time forces UpdateConfig again, even if it fails again.
            _GeODinIniAltered = _GeODinIniFailure
            Dim tGeODinAFolder As String
            Dim tGeODinIni As String
            ' An empty value clears the folder and text and resets the failure flag, since no file
            ' was attempted.
            If String.IsNullOrEmpty(Value) Then
                Value = ""
                tGeODinAFolder = ""
                tGeODinIni = ""
                _GeODinIniFailure = False
            Else
                'Verzeichnis mit \?
                Value = Value.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
                ' Despite its name, this holds the ini file path, e.g. "C:\Data/" becomes
                ' "C:\Data\" and then "C:\Data\geodin.ini".
                tGeODinAFolder = Path.Combine(Value, "geodin.ini")
                Try
                    ' A read error is caught here: the user sees a message, the text becomes empty
                    ' and the failure flag forces the change detection below.
                    tGeODinIni = ReadAllText(tGeODinAFolder)
                    _GeODinIniFailure = False
                Catch ex As Exception
                    tGeODinIni = ""
                    _GeODinIniFailure = True
                    MsgBox(tGeODinAFolder & " nicht gefunden!", MsgBoxStyle.Exclamation)
                End Try
            End If
            ' Counts as changed on an earlier failure, a current failure, a different folder
            ' (case-insensitive) or different file text (ordinal). On the first assignment
            ' _GeODinIniText is still Nothing, and String.Equals(Nothing, "") is False, so
            ' UpdateConfig always runs once.
            _GeODinIniAltered = _GeODinIniAltered OrElse
                                _GeODinIniFailure OrElse
                                Not _GeODinAFolder = Value OrElse
                                Not String.Equals(_GeODinIniText, tGeODinIni)
            _GeODinAFolder = Value
            ' The new text must be stored before UpdateConfig, which reads _GeODinIniText rather
            ' than the local copy.
            _GeODinIniText = tGeODinIni
            If _GeODinIniAltered Then UpdateConfig()
            ' The settings receive the folder on every assignment, including unchanged ones.
            ArcMapClassGeODin.GeODinXtn.ocSettings.GetSelf.XtnGeODinAF = GeODinAFolder
        End Set
    End Property
    Public ReadOnly Property GeODinIniFile() As String
        Get
            ' No folder means no ini path, rather than a bare "geodin.ini" relative to the working
            ' directory.
            If String.IsNullOrEmpty(GeODinAFolder) Then
                Return ""
            Else
                Return Path.Combine(GeODinAFolder, "geodin.ini")
            End If
        End Get
    End Property
    Public ReadOnly Property GeODinIniAltered() As Boolean
        Get
            Return _GeODinIniAltered
        End Get
    End Property

    ''' <summary>
    ''' Set only by UpdateConfig; it carries a trailing separator when not empty and replaces the
    ''' $%GEODINROOT$ placeholder in connection strings.
    ''' </summary>
    Public ReadOnly Property ProgramData() As String
        Get
            Return _ProgramData
        End Get
    End Property
    Public ReadOnly Property UserDataBasesEnabled() As Boolean
        Get
            ' Reflects UserADODataBases from the [Database] section, defaulting to True when
            ' missing or unparsable.
            Return _UserADODataBases
        End Get
    End Property

    ''' <summary>
    ''' Lists databases from the [Systemdatabases] section first (kind 8 with alias), then, if
    ''' enabled, registry databases (kind 4). A registry entry is skipped when a listed one has the
    ''' same name ignoring case, so the ini entry wins.
    ''' </summary>
    Public Function Databases() As List(Of oxModul.geodinDBShortDef)
        Dim DBs As List(Of oxModul.geodinDBShortDef) = SystemDatabases()
        If UserDataBasesEnabled Then
            Dim uDBs As List(Of oxModul.geodinDBShortDef) = UserDatabases()

            For Each uDB As oxModul.geodinDBShortDef In uDBs
                If DBs.FindIndex(Function(db) db.Name.ToUpper = uDB.Name.ToUpper) = -1 Then
                    DBs.Add(uDB)
                End If
            Next
        End If
        Return DBs
    End Function
    ''' <summary>
    ''' Builds the same kind of list without the helper methods. Listed entries are added even when
    ''' no connection string was found, and the comment-line filter used in SystemDatabases is
    ''' absent.
    ''' </summary>
    Public Function Databases_01() As List(Of oxModul.geodinDBShortDef)
        Dim DBs As New List(Of oxModul.geodinDBShortDef)
        Dim dbSysNames As New List(Of String)

        Dim tSec As String
        Dim tSecErr As Integer
        Dim tSecText As String = GetConfigSection(_GeODinIniText, "Systemdatabases", tSecErr)
        If tSecErr = 0 Then
            ' Each match is one "key = value" line: the key is the alias and the value the
            ' database name, e.g. "A1 = SampleDb" gives key "A1" and value "SampleDb".
            Dim tParsePattern As String = "(^|\n)(?<key>\S*?)[ \t]*?=[ \t]*?(?<val>\S[ \S]*?)[ \t]*?(\r|$)"
            Dim tSecM As Match
            tSecM = Regex.Match(tSecText, tParsePattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            Do While tSecM.Success
                Dim tDbSysName As String = tSecM.Groups("key").Value
                Dim tGeoDinDBName As String = tSecM.Groups("val").Value

                Dim DACCnn As String = GetDbDACConnection(tGeoDinDBName)
                Dim ADOCnn As String = GetDbADOConnection(tGeoDinDBName, DACCnn)
                DBs.Add(New oxModul.geodinDBShortDef(tGeoDinDBName, DACCnn, ADOCnn, 8, tDbSysName))
                tSecM = tSecM.NextMatch
            Loop
        End If

        If UserDataBasesEnabled Then
            ' The stored registry path starts with the HKEY_CURRENT_USER prefix, which is removed
            ' because OpenSubKey is called on the CurrentUser root.
            Dim GeODinRegPath As String = GeODin.Registry.Key.Database
            Dim regkey As Microsoft.Win32.RegistryKey =
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey(GeODinRegPath.Replace("HKEY_CURRENT_USER\", ""))
            If regkey Is Nothing Then
                gGeODin.Log.Warning("insertRegSubKeys:: RegistryKey " & GeODinRegPath & " nicht gefunden!")
            Else
                gGeODin.Log.Information("insertRegSubKeys:: RegistryKey " & GeODinRegPath & " wird geladen...")
                Dim tKey As String
                Dim tmpDACCnn As String
                Dim tmpADOCnn As String
                For Each tKey In regkey.GetSubKeyNames
                    'verknüpfte oder aktive Datenbankdefinitionen sollen wenigstens ein FireDACConnection oder ADOConnection im Registry haben

                    '####################################################################################
                    ' korrekt wäre zu prüfen, ob dbName in der Liste der Datenquellen steht,  
                    ' was aber aufwendiger wäre
                    ' dbName wird versuchsweise als Datenquelle eingebunden
                    ' 1. ist eine DB dauerhaft entfernt, löscht GeODin den Key nicht und belässt "Extension Active"=0
                    '    der Key bleibt unsichtbar für den User, lässt sich aber manuell wieder aktivieren.
                    ' 2. ist die DB aktiv, so hat der Key "Extension Active"=1
                    ' 3. ist eine DB verknüpft, hat der Key "Extension Active"=0
                    '    der Key wird vom User als verknüpfte DB geführt und kann wieder entfernt aber auch wie in 1. umgangen werden.
                    '####################################################################################
                    'entfernte DBs dürfen zwar nicht gecached, sollen aber eingebunden werden

                    tmpDACCnn = Microsoft.Win32.Registry.GetValue(
                        GeODin.Registry.Key.Database(tKey),
                        GeODinConfigParameter.FireDACConnection.ToString,
                        Nothing)
                    Dim isDataBaseDef1 As Boolean = tmpDACCnn IsNot Nothing
                    ' Only the non-empty test counts, so an empty FireDAC value falls through to
                    ' the plain ADOConnection lookup below.
                    isDataBaseDef1 = Not String.IsNullOrEmpty(tmpDACCnn)
                    If isDataBaseDef1 Then
                        ' When a FireDAC string exists, an explicit XtnADOConnection value is
                        ' preferred; a missing or empty one is replaced by a conversion of the
                        ' FireDAC string.
                        tmpADOCnn = GetDbConnection(tKey, GeODinConfigParameter.XtnADOConnection)
                        If String.IsNullOrEmpty(tmpADOCnn) Then tmpADOCnn = TryConvertDACCnn(tmpDACCnn)
                    Else
                        tmpADOCnn = Microsoft.Win32.Registry.GetValue(
                            GeODin.Registry.Key.Database(tKey),
                            GeODinConfigParameter.ADOConnection.ToString,
                            Nothing)
                        ' In this branch an empty ADOConnection value still counts as a
                        ' definition; only a missing value rejects the key.
                        isDataBaseDef1 = tmpADOCnn IsNot Nothing
                    End If

                    If isDataBaseDef1 Then
                        ' Registry entries never replace a database already taken from the ini
                        ' section; names are compared ignoring case.
                        If DBs.FindIndex(Function(db) db.Name.ToUpper = tKey.ToUpper) = -1 Then
                            DBs.Add(New oxModul.geodinDBShortDef(tKey, tmpDACCnn, tmpADOCnn, 4, ""))
                        End If
                    End If
                Next
                ' The key is closed only on the path where it was opened.
                regkey.Close()
            End If
        End If
        Return DBs
    End Function
    ''' <summary>
    ''' Parses the [Systemdatabases] section into alias/name pairs and keeps an entry only when at
    ''' least one of its connection strings is non-empty. A missing section yields an empty list.
    ''' </summary>
    Private Function SystemDatabases() As List(Of oxModul.geodinDBShortDef)
        Dim DBs As New List(Of oxModul.geodinDBShortDef)
        Dim tSec As String
        Dim tSecErr As Integer
        Dim tSecText As String = GetConfigSection(_GeODinIniText, "Systemdatabases", tSecErr)
        If tSecErr = 0 Then
            Dim tParsePattern As String = "(^|\n)(?<key>\S*?)[ \t]*?=[ \t]*?(?<val>\S[ \S]*?)[ \t]*?(\r|$)"
            ' This pattern replaces the one above: it allows leading whitespace and skips lines
            ' whose key starts with ';', so commented-out entries are ignored.
            tParsePattern = "(^|\n)\s*(?<key>[^;\s]\S*)[ \t]*?=[ \t]*?(?<val>\S[ \S]*?)[ \t]*?(\r|$)"
            Dim tSecM As Match
            tSecM = Regex.Match(tSecText, tParsePattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            Do While tSecM.Success
                Dim tDbAlias As String = tSecM.Groups("key").Value
                Dim tDbName As String = tSecM.Groups("val").Value
                Dim DACCnn As String = GetDbDACConnection(tDbName)
                ' The OLE DB string depends on the FireDAC result, see GetDbADOConnection.
                Dim ADOCnn As String = GetDbADOConnection(tDbName, DACCnn)
                If Not String.IsNullOrEmpty(ADOCnn) OrElse Not String.IsNullOrEmpty(DACCnn) Then
                    DBs.Add(New oxModul.geodinDBShortDef(tDbName, DACCnn, ADOCnn, 8, tDbAlias))
                End If
                tSecM = tSecM.NextMatch
            Loop
        End If
        Return DBs
    End Function

    ''' <summary>
    ''' Every subkey under the database registry key is a candidate; an entry is kept when either
    ''' connection string is non-empty. For a name that is also listed in the ini, GetDbSource
    ''' reports it as listed, so its strings come from the ini side.
    ''' </summary>
    Private Function UserDatabases() As List(Of oxModul.geodinDBShortDef)
        Dim DBs As New List(Of oxModul.geodinDBShortDef)
        Dim GeODinRegPath As String = GeODin.Registry.Key.Database
        Dim regkey As Microsoft.Win32.RegistryKey =
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey(GeODinRegPath.Replace("HKEY_CURRENT_USER\", ""))
        If regkey Is Nothing Then
            gGeODin.Log.Warning("insertRegSubKeys:: RegistryKey " & GeODinRegPath & " nicht gefunden!")
        Else
            gGeODin.Log.Information("insertRegSubKeys:: RegistryKey " & GeODinRegPath & " wird geladen...")
            Dim DBName As String
            Dim DACCnn As String
            Dim ADOCnn As String
            ' Registry subkey names are unique ignoring case, so no duplicate check is needed
            ' within this list.
            For Each DBName In regkey.GetSubKeyNames
                DACCnn = GetDbDACConnection(DBName)
                ADOCnn = GetDbADOConnection(DBName, DACCnn)
                If Not String.IsNullOrEmpty(DACCnn) Or Not String.IsNullOrEmpty(ADOCnn) Then
                    DBs.Add(New oxModul.geodinDBShortDef(DBName, DACCnn, ADOCnn, 4, ""))
                End If
            Next
            regkey.Close()
        End If
        Return DBs
    End Function

    ''' <summary>
    ''' Compares the first bytes of the file with known byte-order marks; without a match, the
    ''' system default ANSI code page is used. A file shorter than four bytes leaves the remaining
    ''' array slots at zero.
    ''' </summary>
    Private Function DetectFileEncoding(ByVal FileName As String) As System.Text.Encoding
        Dim tRet As System.Text.Encoding = Text.Encoding.Default
        Dim FileContentStart(4) As Byte
        Dim TestFS As New FileStream(FileName, FileMode.Open, FileAccess.Read)
        TestFS.Read(FileContentStart, 0, 4)
        TestFS.Close()
        TestFS.Dispose()
        If FileContentStart(0) = 239 AndAlso FileContentStart(1) = 187 AndAlso FileContentStart(2) = 191 Then
            '239,187,191 - EF BB BF
            tRet = System.Text.Encoding.UTF8
        ElseIf FileContentStart(0) = 254 AndAlso FileContentStart(1) = 255 Then
            '254,255 - FE FF
            tRet = System.Text.Encoding.Unicode
        ElseIf FileContentStart(0) = 0 AndAlso FileContentStart(1) = 0 AndAlso FileContentStart(2) = 254 AndAlso FileContentStart(3) = 255 Then
            '0,0,254,255 - 00 00 FE FF
            tRet = System.Text.Encoding.UTF32
        ElseIf FileContentStart(0) = 43 AndAlso FileContentStart(1) = 47 AndAlso FileContentStart(2) = 118 Then
            '43,47,118 - 2B 2F 76
            tRet = System.Text.Encoding.UTF7
        End If
        Return tRet
    End Function

    ''' <summary>
    ''' Reruns whenever the folder or file text changed. ProgramData defaults to the application
    ''' folder and is normalised to end with one separator.
    ''' </summary>
    Private Sub UpdateConfig()
        _ProgramData = UpdateConfigParamater("System", "ProgramData", GeODinAFolder)

        If Not String.IsNullOrEmpty(_ProgramData) Then
            _ProgramData = _ProgramData.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        End If
        Try
            ' CBool accepts "true"/"false" and numeric text; any other value throws and is treated
            ' as True.
            _UserADODataBases = CBool(UpdateConfigParamater("Database", "UserADODataBases", "true"))
        Catch ex As Exception
            _UserADODataBases = True
        End Try
    End Sub
    ''' <summary>
    ''' Returns the default when there is no ini text; a missing section yields empty text, so the
    ''' parameter lookup also falls back to the default.
    ''' </summary>
    Private Function UpdateConfigParamater(ByVal aSecName As String, ByRef aParamName As String, Optional ByVal aDefaultValue As String = Nothing) As String
        If String.IsNullOrEmpty(aSecName) Then Throw New ApplicationException("Parameter aSecName nicht definiert")
        If String.IsNullOrEmpty(aParamName) Then Throw New ApplicationException("Parameter aParamName nicht definiert")
        Dim tRet, tText, tSec As String
        If String.IsNullOrEmpty(_GeODinIniText) Then
            tRet = aDefaultValue
        Else
            Dim tSecErr As Integer
            tSec = GetConfigSection(_GeODinIniText, aSecName, tSecErr)
            tRet = GetConfigParameter(tSec, aParamName, aDefaultValue)
        End If
        Return tRet
    End Function
#Region " ini-File handling"
    ''' <summary>
    ''' Reads the whole file with the detected encoding; errors reach the caller, which the
    ''' GeODinAFolder setter catches and reports.
    ''' </summary>
    Friend Function ReadAllText(ByVal FileName As String) As String
        Try
            Dim tEncoding As System.Text.Encoding = DetectFileEncoding(FileName)
            Return My.Computer.FileSystem.ReadAllText(FileName, tEncoding)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Existence is tested by opening the file for reading, so a locked or unreadable file also
    ''' counts as missing.
    ''' </summary>
    Friend Function FileExists(ByVal FullFileName As String) As Boolean
        Try
            Dim strm As StreamReader = New StreamReader(FullFileName)
            strm.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <param name="outSecError">0 for ok;1 for key not found; 2 spare key; 3 invalid/missing Parameter</param>
    Friend Function GetConfigSection(ByVal aText As String, ByVal aSecName As String, ByRef outSecError As Integer) As String
        ' Only 0 or 1 ever reach outSecError; an empty section name throws before the out value is
        ' assigned.
        Dim tSecErr As Integer = -1
        If aSecName = "" Then
            tSecErr = 3
            Throw New ApplicationException("Parameter aSecName nicht definiert")
        End If
        Dim tSec As String
        If aText Is Nothing Then
            tSecErr = 1
            tSec = ""
        Else
            ' A header counts only at the very start of the text or after CR LF, and the section
            ' body runs lazily to the next CR LF "[" or the end. For "[A]\r\nx=1\r\n[B]" the
            ' section A is "\r\nx=1".
            Dim tParsePattern As String = "(^|\r\n)\[" & Regex.Escape(aSecName) & "\](?<sec>[\s\S]*?)(\r\n\[|$)"
            Dim tSecM As Match = Regex.Match(aText, tParsePattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            If tSecM.Success Then
                tSecErr = 0
                tSec = tSecM.Groups("sec").Value
            Else
                tSecErr = 1
                tSec = ""
            End If
        End If
        outSecError = tSecErr
        Return tSec
    End Function

    ''' <summary>
    ''' Returns the value of the first line that starts with aParamName followed by "="; the name is
    ''' inserted into the pattern as is. Nothing as text, or no match, gives the default.
    ''' </summary>
    Friend Shared Function GetConfigParameter(ByVal aText As String, ByVal aParamName As String, Optional ByVal aDefaultValue As String = Nothing) As String
        If aParamName Is Nothing OrElse aParamName = "" Then Throw New ArgumentException("Parameter aParamName nicht definiert", "aParamName")
        Dim tPText As Match
        Dim tVal As String
        If aText Is Nothing Then
            tVal = aDefaultValue
        Else
            ' The name must sit at the start of a line with no leading blanks; the value starts at
            ' its first non-blank character and runs to CR or the end, so "ProgramData =
            ' D:\Pd\r\n" yields "D:\Pd".
            Dim tParsePattern As String = "(^|\n)" & aParamName & "[ \t]*?=[ \t]*?(?<val>\S[ \S]*?)(\r|$)"
            tPText = Regex.Match(aText, tParsePattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            If tPText.Success Then
                tVal = tPText.Groups("val").Value
            Else
                tVal = aDefaultValue
            End If
        End If
        Return tVal
    End Function
    ''' <summary>
    ''' A present value is True only for "1" or "true" in any case; every other present value is
    ''' False, and only a missing one uses the default lookup.
    ''' </summary>
    Friend Shared Function GetConfigBlnParamValue(ByVal aText As String, ByVal aParamName As String) As Boolean
        If String.IsNullOrEmpty(aParamName) Then Throw New ArgumentException("Parameter aParamName nicht definiert", "aParamName")
        Dim tVal As String = GetConfigParameter(aText, aParamName)
        If tVal Is Nothing Then Return GetDefaultBlnParamValue(aParamName)
        Return {"1", "true"}.Contains(tVal.ToLower)
    End Function
    Friend Shared Function GetDefaultBlnParamValue(ByVal aParamName As String) As Boolean
        If String.IsNullOrEmpty(aParamName) Then Throw New ArgumentException("Parameter aParamName nicht definiert", "aParamName")
        Dim tLst As New List(Of String)
        Return tLst.FindIndex(Function(item) aParamName.Equals(item, StringComparison.OrdinalIgnoreCase)) <> -1
    End Function
#End Region
    ''' <summary>
    ''' Classifies a database name: REG when its registry key has a FireDACConnection or
    ''' ADOConnection value, SYS when the name is a value in [Systemdatabases] (this overrides REG),
    ''' otherwise None.
    ''' </summary>
    Friend Function GetDbSource(ByVal aName As String) As oxModul.geodinDBSource
        Dim dbType As oxModul.geodinDBSource

        'ist die db ein Eintrag in GeODin registry?
        Dim tDbConfigFile As String = Microsoft.Win32.Registry.GetValue(GeODin.Registry.Key.Database(aName), "FireDACConnection", Nothing)
        If tDbConfigFile Is Nothing Then tDbConfigFile = Microsoft.Win32.Registry.GetValue(GeODin.Registry.Key.Database(aName), "ADOConnection", Nothing)
        If tDbConfigFile Is Nothing Then
            dbType = oxModul.geodinDBSource.None
        Else
            dbType = oxModul.geodinDBSource.REG
        End If

        ' ist die db einer geodinDBConfig zugeordnet -> SYS
        Dim tSecErr As Integer
        Dim tSecText As String = GetConfigSection(_GeODinIniText, "Systemdatabases", tSecErr)
        If tSecErr = 0 Then
            ' The escaped name must be the whole value of a line, so a name that only starts the
            ' same way does not match.
            Dim tParsePattern As String = "(^|\n)(?<key>\S*?)[ \t]*?=[ \t]*?" & Regex.Escape(aName) & "[ \t]*?(\r|$)"
            Dim tSecM As Match = Regex.Match(tSecText, tParsePattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            If tSecErr = 0 AndAlso tSecM.Success Then dbType = oxModul.geodinDBSource.SYS
        End If
        Return dbType
    End Function
    ''' <summary>
    ''' Returns the configuration text for a database. For REG it is the [Database] section of the
    ''' file named in DBConfigFile ("" when unset or missing). For SYS it is the ini section named
    ''' after the database, and for None it is Nothing.
    ''' </summary>
    Friend Function GetDbConfig(ByVal aName As String) As String
        Dim tSecErr As Integer
        Dim tSec As String
        Dim tDbConifg As String
        Dim tDbType As oxModul.geodinDBSource = GetDbSource(aName)
        Select Case tDbType
            Case oxModul.geodinDBSource.REG
                ' The key exists for REG, and the "" default covers a missing value; Nothing also
                ' compares equal to "" in VB.
                tDbConifg = Microsoft.Win32.Registry.GetValue(GeODin.Registry.Key.Database(aName), "DBConfigFile", "")
                If tDbConifg = "" Then
                    tSec = ""
                ElseIf FileExists(tDbConifg) Then
                    Dim tText As String = ReadAllText(tDbConifg)
                    tText = GetConfigSection(tText, "Database", tSecErr)
                    tSec = tText
                Else
                    tSec = ""
                End If
            Case oxModul.geodinDBSource.SYS
                tSec = GetConfigSection(_GeODinIniText, aName, tSecErr)

                ' The companion file sits in the application folder under the database name with
                ' an "ini" extension, e.g. "SampleDb" gives "<folder>SampleDb.ini".
                Dim tDbConfigFile As String = Path.Combine(GeODinAFolder, Path.ChangeExtension(aName, "ini"))
                If FileExists(tDbConfigFile) Then
                    Dim tDbConifgText As String = ReadAllText(tDbConfigFile)
                    tDbConifgText = GetConfigSection(tDbConifgText, "Database", tSecErr)
                    ' The companion file's section comes first, so GetConfigParameter, which takes
                    ' the first match, prefers its values over those of the ini section.
                    tSec = tDbConifgText & vbCrLf & tSec
                End If
            Case Else
                tSec = Nothing
        End Select
        Return tSec
    End Function
    ''' <summary>
    ''' Looks up one named connection value: directly in the registry for REG, or in the text from
    ''' GetDbConfig for SYS. A $%GEODINROOT$ placeholder in Data Source is then replaced by
    ''' ProgramData.
    ''' </summary>
    Private Function GetDbConnection(ByVal aName As String, ByVal aConfigParam As GeODinConfigParameter) As String
        Dim ConfPar As String = aConfigParam.ToString
        Dim tDbType As oxModul.geodinDBSource = GetDbSource(aName)
        Dim tDACCnnStr As String
        Select Case tDbType
            Case oxModul.geodinDBSource.REG
                tDACCnnStr = Microsoft.Win32.Registry.GetValue(GeODin.Registry.Key.Database(aName), ConfPar, Nothing)
            Case oxModul.geodinDBSource.SYS
                Dim tDbConfig As String = GetDbConfig(aName)
                If tDbConfig Is Nothing Then
                    tDACCnnStr = Nothing
                Else
                    tDACCnnStr = GetConfigParameter(tDbConfig, ConfPar, Nothing)
                    If Not tDACCnnStr Is Nothing Then
                        ' Matches "Data Source=" followed by "$%", exactly ten letters and an
                        ' optional "$"; only the root placeholder is replaced.
                        Dim tParsePattern As String = "Data Source=[ ]*(?<val>\$%[A-Z]{10,10}\$?)"
                        Dim tPText As Match = Regex.Match(tDACCnnStr, tParsePattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
                        If tPText.Success AndAlso tPText.Groups("val").Value = "$%GEODINROOT$" Then
                            ' Escapes the "$" signs of the matched text to use it as a literal
                            ' pattern. With ProgramData "C:\Pd\", "Data Source=$%GEODINROOT$x.mdb"
                            ' becomes "Data Source=C:\Pd\x.mdb".
                            tParsePattern = tDACCnnStr.Substring(tPText.Index, tPText.Length).Replace("$", "\$")
                            tDACCnnStr = Regex.Replace(tDACCnnStr, tParsePattern, tParsePattern.Replace("\$%GEODINROOT\$", _ProgramData))
                        End If
                    End If
                End If
            Case Else
                tDACCnnStr = Nothing
        End Select
        Return tDACCnnStr
    End Function
    Friend Function GetDbDACConnection(ByVal aName As String) As String
        Dim tDACCnnStr As String = GetDbConnection(aName, GeODinConfigParameter.FireDACConnection)
        Return tDACCnnStr
    End Function
    ''' <summary>
    ''' Without a FireDAC string, the plain ADOConnection value is used. With one, XtnADOConnection
    ''' takes precedence, and only when it is Nothing is the FireDAC string converted.
    ''' </summary>
    Friend Function GetDbADOConnection(ByVal aName As String, ByVal aDACCnn As String) As String
        Dim tADOCnn As String
        If String.IsNullOrEmpty(aDACCnn) Then
            tADOCnn = GetDbConnection(aName, GeODinConfigParameter.ADOConnection)
        Else
            tADOCnn = GetDbConnection(aName, GeODinConfigParameter.XtnADOConnection)
            If tADOCnn Is Nothing Then tADOCnn = TryConvertDACCnn(aDACCnn)
        End If
        Return tADOCnn
    End Function
    ''' <summary>
    ''' Splits "Key=Value;Key=Value" into a dictionary with upper-cased keys, e.g.
    ''' "DriverID=MSAcc;Database=C:\d\x.mdb" gives DRIVERID and DATABASE. The converter is then
    ''' chosen by driver; an unknown or absent driver gives Nothing.
    ''' </summary>
    Private Function TryConvertDACCnn(ByVal aDACCnn As String) As String
        Dim DACParams As New Dictionary(Of String, String)
        If Not String.IsNullOrWhiteSpace(aDACCnn) Then

            ' \G chains each pair directly onto the previous match, so a blank after a ";" ends
            ' parsing; values stop at the first ";" and lose trailing blanks.
            Dim aDACCnnPattern As String = "(^|\G)(?<key>\S*?)[ \t]*?=[ \t]*?(?<val>\S[ \S]*?)[ \t]*?(;|$)"
            Dim aDACCnnM As Match = Regex.Match(aDACCnn, aDACCnnPattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            Do While aDACCnnM.Success
                Dim key As String = aDACCnnM.Groups("key").Value.ToUpper
                Dim val As String = aDACCnnM.Groups("val").Value
                ' Add throws on a repeated key, and the exception propagates to the caller.
                DACParams.Add(key, val)
                aDACCnnM = aDACCnnM.NextMatch
            Loop
        End If
        Dim ConvertedDACCnn As String = Nothing
        If DACParams.ContainsKey("DRIVERID") Then
            Dim DACDriver As String = DACParams.Item("DRIVERID")
            ' Under Option Compare Text these cases match the driver name regardless of case.
            Select Case DACDriver
                Case "MSAcc" : ConvertedDACCnn = TryConvertDACCnn_MSAcc(DACParams)
                Case "MSSQL" : ConvertedDACCnn = TryConvertDACCnn_MSSQL(DACParams)
                Case "Ora" : ConvertedDACCnn = TryConvertDACCnn_Ora(DACParams)
            End Select
        End If
        Return ConvertedDACCnn
    End Function
    ''' <summary>
    ''' Picks the OLE DB provider from the database file extension (.mdb or .accdb); any other
    ''' extension yields Nothing. User and password are copied when present, and the builder quotes
    ''' values as needed.
    ''' </summary>
    Private Function TryConvertDACCnn_MSAcc(ByVal DACParams As Dictionary(Of String, String)) As String
        Dim ConvertedDACCnn As String = Nothing
        If DACParams IsNot Nothing AndAlso
            DACParams.ContainsKey("DRIVERID") AndAlso DACParams.Item("DRIVERID") = "MSAcc" AndAlso
            DACParams.ContainsKey("DATABASE") Then

            Dim DBExt As String = Path.GetExtension(DACParams.Item("DATABASE")).ToLower
            Dim cnnBuilder As System.Data.OleDb.OleDbConnectionStringBuilder
            Select Case DBExt
                Case ".mdb"
                    cnnBuilder = New System.Data.OleDb.OleDbConnectionStringBuilder
                    cnnBuilder.Item("Provider") = "Microsoft.Jet.OLEDB.4.0"
                Case ".accdb"
                    cnnBuilder = New System.Data.OleDb.OleDbConnectionStringBuilder
                    cnnBuilder.Item("Provider") = "Microsoft.ACE.OLEDB.12.0"
                Case Else
                    cnnBuilder = Nothing
            End Select
            If cnnBuilder IsNot Nothing Then
                cnnBuilder.Item("Data Source") = DACParams.Item("DATABASE")
                If DACParams.ContainsKey("USER_NAME") Then cnnBuilder.Item("User ID") = DACParams.Item("USER_NAME")
                If DACParams.ContainsKey("PASSWORD") Then cnnBuilder.Item("Password") = DACParams.Item("PASSWORD")
                ConvertedDACCnn = cnnBuilder.ConnectionString
            End If
        End If
        Return ConvertedDACCnn
    End Function
    ''' <summary>
    ''' Requires SERVER; it maps SERVER to Data Source and DATABASE to Initial Catalog, with
    ''' optional user and password.
    ''' </summary>
    Private Function TryConvertDACCnn_MSSQL(ByVal DACParams As Dictionary(Of String, String)) As String
        Dim ConvertedDACCnn As String = Nothing
        If DACParams IsNot Nothing AndAlso
            DACParams.ContainsKey("DRIVERID") AndAlso DACParams.Item("DRIVERID") = "MSSQL" AndAlso
            DACParams.ContainsKey("SERVER") Then

            Dim cnnBuilder As New System.Data.OleDb.OleDbConnectionStringBuilder
            cnnBuilder.Item("Provider") = "SQLOLEDB.1"
            cnnBuilder.Item("Data Source") = DACParams.Item("SERVER")
            If DACParams.ContainsKey("DATABASE") Then cnnBuilder.Item("Initial Catalog") = DACParams.Item("DATABASE")
            If DACParams.ContainsKey("USER_NAME") Then cnnBuilder.Item("User ID") = DACParams.Item("USER_NAME")
            If DACParams.ContainsKey("PASSWORD") Then cnnBuilder.Item("Password") = DACParams.Item("PASSWORD")
            ConvertedDACCnn = cnnBuilder.ConnectionString
        End If
        Return ConvertedDACCnn
    End Function
    ''' <summary>
    ''' Requires DATABASE, which becomes the Data Source of the Oracle provider; user and password
    ''' are optional.
    ''' </summary>
    Private Function TryConvertDACCnn_Ora(ByVal DACParams As Dictionary(Of String, String)) As String
        Dim ConvertedDACCnn As String = Nothing
        ConvertedDACCnn = Nothing
        If DACParams IsNot Nothing AndAlso
            DACParams.ContainsKey("DRIVERID") AndAlso DACParams.Item("DRIVERID") = "Ora" AndAlso
            DACParams.ContainsKey("DATABASE") Then

            Dim cnnBuilder As New System.Data.OleDb.OleDbConnectionStringBuilder
            cnnBuilder.Item("Provider") = "MSDAORA.1"
            cnnBuilder.Item("Data Source") = DACParams.Item("DATABASE")
            If DACParams.ContainsKey("USER_NAME") Then cnnBuilder.Item("User ID") = DACParams.Item("USER_NAME")
            If DACParams.ContainsKey("PASSWORD") Then cnnBuilder.Item("Password") = DACParams.Item("PASSWORD")
            ConvertedDACCnn = cnnBuilder.ConnectionString
        End If
        Return ConvertedDACCnn
    End Function

    ''' <summary>trimms and checks, if aFile is an existing geodin.ini or GeODin folder name</summary>
    ''' <param name="aFile">a file or directory</param>
    Friend Shared Function IsGeODinRoot(ByRef aFile As String) As Boolean
        ' On success, aFile is rewritten to the folder with a trailing separator. An empty input
        ' also succeeds and leaves aFile empty. On failure, a message is shown, False is returned
        ' and aFile is unchanged.
        Dim tRet As Boolean = False
        Dim xtn As GeODinExtension
        Dim key As String = "geodin.ini"
        Dim tPath As String = Nothing
        Try
            tPath = aFile
            If aFile Is Nothing OrElse aFile = "" Then
                tPath = ""
            ElseIf My.Computer.FileSystem.FileExists(aFile) Then
                ' Any existing file is accepted, and geodin.ini is looked for next to it.
                tPath = Path.Combine(My.Computer.FileSystem.GetParentPath(aFile), key)
            ElseIf My.Computer.FileSystem.DirectoryExists(aFile) Then
                tPath = Path.Combine(aFile, key)
            Else
                tPath = aFile
                Throw New IO.FileNotFoundException("File or Directory not found", tPath)
            End If
            Dim tDir As String
            If tPath = "" Then
                tDir = ""
            ElseIf My.Computer.FileSystem.FileExists(tPath) Then
                tDir = My.Computer.FileSystem.GetParentPath(tPath)
                tDir = tDir.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Else
                ' A folder without geodin.ini ends up here, as does a path that does not exist.
                Throw New IO.FileNotFoundException("File or Directory not found", tPath)
            End If
            tRet = True
            aFile = tDir
        Catch ex As IO.FileNotFoundException
            xtn = GeODinExtension.GetGeODinExtension
            ' The specific message is formatted first and then embedded in the general one, both
            ' taken from the extension's resource terms.
            Dim ermsg As String = String.Format(xtn.GetResTerm("xtnProp_GeODinRoot_Err012"), vbCrLf, tPath)
            ermsg = String.Format(xtn.GetResTerm("xtnProp_GeODinRoot_Err010"), vbCrLf, ermsg)
            MsgBox(ermsg, MsgBoxStyle.Exclamation, xtn.GetResTitle("xtnPropTitle", ""))
        Catch ex As Exception
            xtn = GeODinExtension.GetGeODinExtension
            Dim ermsg As String = String.Format(xtn.GetResTerm("xtnProp_GeODinRoot_Err013"), vbCrLf, ex.Message)
            ermsg = String.Format(xtn.GetResTerm("xtnProp_GeODinRoot_Err010"), vbCrLf, ermsg)
            MsgBox(ermsg, MsgBoxStyle.Exclamation, xtn.GetResTitle("xtnPropTitle", ""))
        End Try
        Return tRet
    End Function
End Class
