' Wraps a COM automation server, found through its ProgID, with late-bound reflection calls and
' keeps one shared server instance in shared fields. openProg creates that instance, polls the
' server for licence text and then for licensed modules until a configurable timeout, and switches
' extension-wide connection and GeoJSON state flags; closeProg releases the instance and clears
' the same flags. Each wrapper checks the shared instance and logs the call to an optional log
' file with passwords masked. It then invokes the server member by name and routes the result code
' through ReturnValue, which sets the error code and message that callers read back. Registry
' helpers find the server executable from ProgID to CLSID to LocalServer32 and compare the 32-bit
' and 64-bit registry views. GeoJSON export chains query selection, method execution and the
' reading of a temporary file.
Option Compare Text

Imports ArcMapClassGeODin.GeODinXtn
Imports System.Text.RegularExpressions
Imports Drametix.GeODinXtn.DCL
Imports Drametix.GeODinXtn.Utility
Imports Microsoft.Win32
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Drawing


Namespace GeODin

Public Class ocGeODinApplication
    ''' <summary>
    ''' Module name searched for, prefixed with "- ", in the licence text by
    ''' ModuleArcGisExtensionAvailable.
    ''' </summary>
    Private Const ModuleArcGisExtension As String = "ArcGIS Extension"
    ''' <summary>
    ''' Default timeout and divisor for the polling interval: a timeout of T seconds gives a pause
    ''' of T \ 100 seconds between polls, and 1 second when T is below 100.
    ''' </summary>
    Private Const mcTimeOut As Integer = 100

    <DllImport("User32", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function
    <DllImport("User32", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("User32", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Returns the LocalServer32 default value only when the two registry views do not conflict.
    ''' Both views equal, ignoring case, gives the 32-bit value. Only one view set gives that view's
    ''' value. Two different non-empty values, or none at all, give an empty string.
    ''' </summary>
    Friend Shared Function GetSrvPathFromClassID(ByVal classID As String) As String
        Dim result As String = String.Empty
        If Not String.IsNullOrEmpty(classID) Then
            Const rootKey As RegistryHive = RegistryHive.ClassesRoot
            Dim regKey As String = "CLSID\" & classID & "\LocalServer32\"

            Dim val32 As String = ocGeODinApplication.GetDefaultRegistryValue(rootKey, regKey, RegistryView.Registry32)
            Dim val64 As String = ocGeODinApplication.GetDefaultRegistryValue(rootKey, regKey, RegistryView.Registry64)

            If Not String.IsNullOrEmpty(val32) And val32.ToLower = val64.ToLower Then
                result = val32
            ElseIf Not String.IsNullOrEmpty(val32) And String.IsNullOrEmpty(val64) Then
                result = val32
            ElseIf String.IsNullOrEmpty(val32) And Not String.IsNullOrEmpty(val64) Then
                result = val64
            End If
        End If

        Return result
    End Function
    ''' <summary>
    ''' Resolves a ProgID to its CLSID string using the same two-view rule as GetSrvPathFromClassID.
    ''' getProgPath feeds the result straight into that method.
    ''' </summary>
    Friend Shared Function GetClassIDFromProgID(ByVal progID As String) As String
        Dim result As String = String.Empty
        If Not String.IsNullOrEmpty(progID) Then
            Const rootKey As RegistryHive = RegistryHive.ClassesRoot
            Dim regKey As String = progID & "\CLSID\"

            Dim val32 As String = ocGeODinApplication.GetDefaultRegistryValue(rootKey, regKey, RegistryView.Registry32)
            Dim val64 As String = ocGeODinApplication.GetDefaultRegistryValue(rootKey, regKey, RegistryView.Registry64)

            If Not String.IsNullOrEmpty(val32) And val32.ToLower = val64.ToLower Then
                result = val32
            ElseIf Not String.IsNullOrEmpty(val32) And String.IsNullOrEmpty(val64) Then
                result = val32
            ElseIf String.IsNullOrEmpty(val32) And Not String.IsNullOrEmpty(val64) Then
                result = val64
            End If

        End If

        Return result
    End Function
    ''' <summary>
    ''' Reads the unnamed default value of a subkey below an already opened key. It returns "" when
    ''' the subkey is missing or any exception is raised, and Nothing when the subkey exists without
    ''' a default value.
    ''' </summary>
    Friend Shared Function GetDefaultRegistryValue(ByVal rootKey As RegistryKey, _
                                                   ByVal regPath As String) As String
        Dim regValueS As String
        Try
            regValueS = ""
            Dim perm As New System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Read, "HKEY_CLASSES_ROOT\" & regPath)
            perm.Demand()

            ' Using disposes the subkey handle even when GetValue or the String cast throws.
            Using xKey As RegistryKey = rootKey.OpenSubKey(regPath)
                If Not xKey Is Nothing Then regValueS = CType(xKey.GetValue(""), String)
            End Using
        Catch e As System.Exception

        End Try

        Return regValueS

    End Function
    ''' <summary>
    ''' Same default-value read, but it opens the base hive in the registry view the caller passes.
    ''' The two lookup methods use this to read the 32-bit and 64-bit view of the same path
    ''' separately.
    ''' </summary>
    Friend Shared Function GetDefaultRegistryValue(ByVal regHive As RegistryHive, _
                                                   ByVal regPath As String, _
                                                   ByVal regView As RegistryHive) As String
        Dim result As String
        Try
            result = ""
            Dim perm As New System.Security.Permissions.RegistryPermission(System.Security.Permissions.RegistryPermissionAccess.Read, "HKEY_CLASSES_ROOT\" & regPath)
            perm.Demand()

            ' Both the base key and the subkey are disposed in reverse order. A missing subkey
            ' leaves result at "".
            Using xBase As RegistryKey = RegistryKey.OpenBaseKey(regHive, regView)
                Using xKey As RegistryKey = xBase.OpenSubKey(regPath)
                    If Not xKey Is Nothing Then result = CType(xKey.GetValue(""), String)
                End Using
            End Using
        Catch e As System.Exception

        End Try
        Return result

    End Function

    ''' <summary>
    ''' Last constructed or lazily created instance returned by getSelf; the constructor overwrites
    ''' it on every New.
    ''' </summary>
    Private Shared Self As ocGeODinApplication
    ''' <summary>
    ''' Cached late-bound type of the COM server, used for every InvokeMember call. closeProg clears
    ''' it, so the next getProgType call rebuilds it.
    ''' </summary>
    Private Shared ProgType As Type
    ''' <summary>
    ''' Cached server executable path. It is recomputed on each getProgPath call for as long as it
    ''' is empty.
    ''' </summary>
    Private Shared ProgPath As String
    Private Shared ProgDate As String
    Private Shared ProgVersion As String
    Private Shared ProgRegView As RegistryView

    ''' <summary>
    ''' The single connected COM server instance, shared by all instances of this class. Nothing
    ''' means not connected, and every wrapper checks this before invoking.
    ''' </summary>
    Private Shared Prog As Object


    ''' <summary>
    ''' Last result code and message, written by Exception and the ReturnValue setter and exposed
    ''' through ExceptionValue and ExceptionMsg.
    ''' </summary>
    Private _ExceptionVal As Integer = 0
    Private _ExceptionMsg As String = ""
    Private _LicenceInfo As String
    Private _LanguageID As Long
    Private _AppFolder As String
    '
    Private _TimeOut As Integer = mcTimeOut
    Private _Logging As Integer
    Private _LogFile As String


    ''' <summary>
    ''' The "#" sentinel makes the LogFile setter build a timestamped file name in the temp folder.
    ''' logCOM writes there until openProg calls setLogFile and replaces it.
    ''' </summary>
    Public Sub New()
        LogFile = "#"
        Self = Me
    End Sub

    ''' <summary>
    ''' Sets the stored code and message without logging. Codes 1 to 255 take their text from the
    ''' server's own ExceptionMsg. Any other non-zero code is looked up as a resource term, with
    ''' Params filled into it.
    ''' </summary>
    Private Sub Exception(ByRef ExcVal As ExcCode, ByVal ParamArray Params() As String)
        _ExceptionVal = ExcVal
        Select Case ExcVal
            Case ExcCode.Zero
                _ExceptionMsg = ""
            Case 1 To 255
                _ExceptionMsg = getExceptionMsg()
            Case Else
                _ExceptionMsg = GeODinModule.gGeODin.GetResTerm(ExcVal, Params)
        End Select
    End Sub

    ''' <summary>
    ''' The setter maps a result code to a message and logs every assignment, including success.
    ''' Codes 1 to 255 query the server for its message; 258, 260 and 261 use fixed local texts;
    ''' everything else gets a generic text.
    ''' </summary>
    Private Property ReturnValue As Integer
        Get
            Return _ExceptionVal
        End Get
        Set(value As Integer)
            Dim strDesc As String = "Return"

            _ExceptionVal = value
            Select Case value
                Case 0
                    _ExceptionMsg = ""
                Case 1 To 255
                    _ExceptionMsg = getExceptionMsg()
                Case 258
                    strDesc = "Error"
                    _ExceptionMsg = Me.ProgID & " is not connected!"
                Case 261
                    strDesc = "Error"
                    _ExceptionMsg = "Query does not exist in the GeODin database!"
                Case 260
                    strDesc = "Error"
                    _ExceptionMsg = "Query definition is not supported for GIS!"
                Case Else
                    strDesc = "Error"
                    _ExceptionMsg = "Unkown exception value!"
            End Select
            ' The line is logged with an empty aText, so logCOM writes it raw, without the
            ' timestamp header or password masking.
            logCOM("", String.Format("{0}{1} <<{2}>> {3}", vbNewLine, strDesc, _ExceptionVal, _ExceptionMsg))
        End Set
    End Property


    Friend ReadOnly Property Licence As ocLicence
        Get
            Return New ocLicence(_LicenceInfo)
        End Get
    End Property
    Friend ReadOnly Property LicenceKey As String
        Get
            Return ocLicence.Casual(_LicenceInfo, vbNewLine)
        End Get
    End Property
    ''' <summary>
    ''' Maps a module enum value to its name in the licence text for the current _LanguageID, so
    ''' IsLicenced can search the extracted module list. The name depends on the language read
    ''' together with the licence info.
    ''' </summary>
    Private Function ModuleName(ByVal aModulID As GeODinModul) As String
        If Not [Enum].IsDefined(aModulID.GetType(), aModulID) Then
            Throw New ArgumentException("xxx", "aModulID")
        End If

        Dim result As String = ""
        Dim strName As String
        Dim strModuleNames As List(Of String)
        Dim idx As Integer

        ' Each case selects a localized comma list; unknown language IDs fall back to the default
        ' list.
        Select Case _LanguageID
            Case 7, 9
                strName = "ArcGIS Extension, , Premium, Maps, Basis, Logs, Site, Labs, Client/Server, ImageServer, Portal"
            Case 12
                strName = "Extension pour ArcGIS, , Premium, Cartes, Base, Logs, Site, Labs, Client/Serveur, Serveur d, Portail"
            Case 25
                strName = "расширение для ГИС, , Премия, Maps, Базис, Logs, Site, Labs, Client/Server, Image Server, Portal"
            Case 16
                strName = "estensione per ArcGIS, , Premium, Maps, Base, Log GeODin, GeODin - Sections, GeODin - Analysis, Geotecnica Professional GeODin, Base geotecnica GeODin, portale"
            Case 31
                strName = "ArcGIS uzantısı, , Haritalar, Ücretli, Temel, Loglar, Mevki, Lablar, Müşteri/Sunucu, İmaj sunucusu, Portal"
            Case 10
                strName = "Extensión ArcGIS, , Premium, Mapas, Base, Logs, Site, Labs, Client/Server, ImageServer, Portal"
            Case 22
                strName = "Extensão ArcGIS, , Premium, Mapas, Base, Logs, Sítio, Labs, Cliente/Servidor, Servidor de imagem, Portal"
            Case Else
                strName = "ArcGIS Extension, , Premium, Maps, Basis, Logs, Site, Labs, Client/Server, ImageServer, Portal"
        End Select

        If Not String.IsNullOrEmpty(strName) Then
            ' The index is the offset from ArcGISExtension into the comma list below. For
            ' example, ArcGISExtension + 2 gives "Premium" in the English list.
            idx = CType(aModulID - GeODinModul.ArcGISExtension, Integer)
            ' The second entry of every list is blank. An offset of 1 therefore trims to "" and
            ' falls through to the enum name below.
            strModuleNames = strName.Split(","c).ToList
            ' Offsets below zero or past the list end leave result empty, which also falls back to
            ' the enum name.
            If (-1 < idx) And (idx < strModuleNames.Count()) Then
                result = strModuleNames(idx).Trim
            End If
        End If
        If String.IsNullOrEmpty(result) Then
            result = aModulID.ToString
        End If
        Return result
    End Function
    ''' <summary>
    ''' Without an argument the enum is 0 (Nothing), and the method tests whether any module is
    ''' licensed at all. With an argument it tests that one module.
    ''' </summary>
    Friend Function IsLicenced(Optional aModulID As GeODinModul = Nothing) As Boolean
        ' Only non-zero values must be defined enum members. Zero skips the check.
        If (aModulID <> Nothing) AndAlso (Not [Enum].IsDefined(aModulID.GetType(), aModulID)) Then
            Throw New ArgumentException("xxx", "aModulID")
        End If

        Dim result As Boolean
        Dim modules As List(Of String) = ocLicence.extractModules(_LicenceInfo)
        Dim modName As String

        ' Passes when the extracted module list is non-empty or an edition keyword appears in the
        ' licence text.
        If aModulID = Nothing Then
            ' Alternation binds more loosely than the anchors: only "Essentials" must start a line
            ' and only "Portail" must end one. The other keywords match anywhere, with Multiline
            ' making ^ and $ work per line.
            Dim matches As Match = Regex.Match(_LicenceInfo, "^Essentials|Essentiel|Professional|Portal|Portail$", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Multiline)
            result = ((0 < modules.Count) Or matches.Success)
        Else
            ' Build at or past this threshold: ask the server's HasLicence directly. Older builds:
            ' compare the localized name against the licence text.
            If IsBuildEG("G2470000") Then
                result = HasLicence(aModulID)
            Else
                modName = ModuleName(aModulID)
                result = modules.Contains(modName)
            End If
        End If

        Return result

    End Function
    ''' <summary>
    ''' Default indexed property, so the instance can be indexed with a build string. It reads true
    ''' when ocLicence.BuildComp(aBuild, installed build) returns zero or less.
    ''' </summary>
    Default Friend ReadOnly Property IsBuildEG(ByVal aBuild) As Boolean
        Get
            Dim strBuild As String = ocLicence.extractBuild(_LicenceInfo)
            Dim comp As Integer
            ' No build in the licence text forces 9, so every build comparison then reads false.
            If String.IsNullOrEmpty(strBuild) Then
                comp = 9
            Else
                comp = ocLicence.BuildComp(aBuild, strBuild)
            End If
            Return comp < 1
        End Get
    End Property

    Friend ReadOnly Property ModuleArcGisExtensionAvailable As Boolean
        Get
            Dim modName As String = "- " & ModuleArcGisExtension

            If (Not String.IsNullOrEmpty(_LicenceInfo)) Then
                _LicenceInfo.Contains(modName)
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Read from the shared settings on every access, so a changed setting takes effect on the next
    ''' polling loop.
    ''' </summary>
    Friend ReadOnly Property TimeOut As Integer
        Get
            Return ocSettings.GetSelf().ComTimeOut
        End Get
    End Property

    ''' <summary>
    ''' Empty turns logging off ("" makes logCOM return early). "#" becomes a temp-folder file named
    ''' GeODinXtn_&lt;yyyyMMdd_HHmmss&gt;_COM.log. Any other value is used as given.
    ''' </summary>
    Friend Property LogFile As String
        Get
            Return _LogFile
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                _LogFile = ""
            ElseIf value = "#" Then
                Dim aPath As String = System.IO.Path.GetTempPath()
                Dim aFile As String = "GeODinXtn_" & System.DateTime.Now.ToString("yyyyMMdd_HHmmss") & "_COM.log"
                _LogFile = System.IO.Path.Combine(aPath, aFile)
            Else
                _LogFile = value
            End If
        End Set
    End Property
    Friend Shadows ReadOnly Property ProgID As String
        Get
            Return getProgID()
        End Get
    End Property
    Friend ReadOnly Property ProgState As Long
        Get
            Return getProgState()
        End Get
    End Property
    Friend ReadOnly Property ExceptionValue As Integer
        Get
            Return _ExceptionVal
        End Get
    End Property
    Friend ReadOnly Property ExceptionMsg As String
        Get
            Return _ExceptionMsg
        End Get
    End Property
    Friend ReadOnly Property AppFolder As String
        Get
            Return _AppFolder
        End Get
    End Property
    ''' <summary>
    ''' Fetches the licence text from the server lazily on first empty read, and refreshes
    ''' _LanguageID with it so that ModuleName stays consistent.
    ''' </summary>
    Friend ReadOnly Property LicenceInfo As String
        Get
            If (String.IsNullOrEmpty(_LicenceInfo)) Then
                Me._LicenceInfo = getLicenceInfo()
                Me._LanguageID = Registry.getUserLId()
            End If
            Return Me._LicenceInfo
        End Get
    End Property

    ''' <summary>
    ''' Expands one "*%KEY%" or "*%KEY:format%" token. Mid strips the leading "*%" and the trailing
    ''' "%": "*%TEMP%" (7 characters) yields Mid(…, 3, 4) = "TEMP".
    ''' </summary>
    Private Function LogFileEvaluator(ByVal aMatch As Match) As String
        Dim aKey As String = aMatch.ToString
        Dim aStr As String = Mid(aKey, 3, Len(aKey) - 3)
        Dim result As String
        If (aStr.ToUpper = "TEMP") Then
            result = System.IO.Path.GetTempPath()
        ElseIf (aStr.ToUpper.StartsWith("DATE")) Then
            Dim aFormat As String
            Dim aList As String()
            aList = aStr.Split(":"c)
            ' "DATE" or "DATE:" alone uses yyyyMMdd_HHmmss. "DATE:a:b" uses only "a", because only
            ' the second split part is read.
            If (aList.Length < 2) OrElse String.IsNullOrEmpty(aList(1)) Then
                aFormat = "yyyyMMdd_HHmmss"
            Else
                aFormat = aList(1)
            End If
            result = System.DateTime.Now.ToString(aFormat)
        Else
            result = aKey
        End If
        Return result
    End Function
    ''' <summary>
    ''' Logging is enabled only when a file GeODinXtn_COM.log exists in the user settings folder.
    ''' Otherwise _LogFile becomes "" and logCOM writes nothing.
    ''' </summary>
    Private Sub setLogFile(Optional ByVal aFile As String = "#")
        If String.IsNullOrEmpty(aFile) Then
            Me._LogFile = ""
            Exit Sub
        End If

        Dim aPath As String = System.IO.Path.Combine(ocSettings.getUserPath(), "GeODinXtn_COM.log")
        If System.IO.File.Exists(aPath) = False Then
            Me._LogFile = ""
            Exit Sub
        End If

        Dim aText, aDir, aFile_ As String
        Dim mixFormat As System.Text.RegularExpressions.Regex
        '
        If aFile = "#" Then aText = "*%TEMP%\GeODinXtn_*%DATE:yyyyMMdd_HHmss%_COM.log" Else aText = aFile
        '
        mixFormat = New System.Text.RegularExpressions.Regex("\*%(\w+(:[-\w]+)*)%")
        ' Tokens that are neither TEMP nor DATE are put back unchanged, because the evaluator
        ' returns the whole match.
        Me._LogFile = mixFormat.Replace(aText, New MatchEvaluator(AddressOf Me.LogFileEvaluator))
        Try
            ' Creates the target folder. If the path cannot be resolved or created, the file name
            ' is moved into the temp folder instead.
            aDir = System.IO.Path.GetDirectoryName(Me._LogFile)
            aDir = System.IO.Path.GetFullPath(aDir)
            My.Computer.FileSystem.CreateDirectory(aDir)
        Catch ex As System.Exception
            aDir = System.IO.Path.GetTempPath()
        End Try
        '
        aText = String.Format("[{0}]", Replace(New String(System.IO.Path.GetInvalidFileNameChars()), "\", "\\"))
        Dim mixDirSep() As Char = {System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar}
        mixFormat = New System.Text.RegularExpressions.Regex(aText)
        ' Only the last path segment is cleaned. Characters that are invalid in file names become
        ' "_", so a date format containing such characters still yields a usable name.
        aFile_ = (Me._LogFile.Split(mixDirSep)).Last
        aFile_ = mixFormat.Replace(aFile_, "_")
        Me._LogFile = System.IO.Path.Combine(aDir, aFile_)
    End Sub
    ''' <summary>
    ''' Appends to the log file and returns at once when LogFile is empty. A non-empty aText writes
    ''' a block: blank line, a rule of "=", the timestamped text, then aDesc.
    ''' </summary>
    Private Sub logCOM(ByVal aText As String, Optional ByVal aDesc As String = "")
        Dim aStr, aTime As String
        '
        aTime = System.DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss:fff")
        '
        If String.IsNullOrEmpty(Me.LogFile) Then Exit Sub
        If String.IsNullOrEmpty(aText) Then
            If String.IsNullOrEmpty(aDesc) Then
                aStr = ""
            Else
                aStr = aDesc
            End If
        Else
            '
            aStr = String.Format("{0} {1}", aTime, aText)
            '
            Dim sw As New System.IO.StringWriter()
            sw.WriteLine("")
            ' The rule matches the header length: the 23-character timestamp, a space and
            ' "openProg" give 32 "=" characters.
            sw.WriteLine(StrDup(aStr.Length, "="))
            sw.WriteLine(aStr)
            If Not String.IsNullOrEmpty(aDesc) Then
                ' Masking happens only in this branch. ArcGeODin=… tokens are dropped, and each
                ' "Password=" line from the [Params] blocks has its value replaced by ***.
                Dim mix As Regex = New Regex("ArcGeODin\s*=\s*\S+\s*")
                aDesc = mix.Replace(aDesc, "")
                aDesc = Regex.Replace(aDesc, "(Password[ \t]*=[ \t]*)[^\r\n]*", "$1***", RegexOptions.IgnoreCase)
                sw.WriteLine("")
                sw.WriteLine(aDesc)
            End If
            '
            aStr = sw.ToString()
            sw.Dispose()
        End If
        ' The final True appends. WriteAllText creates the file when it is missing.
        My.Computer.FileSystem.WriteAllText(Me.LogFile, aStr, True)
    End Sub

    ''' <summary>
    ''' Connects to the server if no shared instance exists, then waits for licence text and
    ''' licensed modules. The result is 0 on success and 1 when the server is not installed, times
    ''' out, or (with Silent) lacks the extension module licence.
    ''' </summary>
    Friend Function openProg(Optional Silent As Boolean = False) As Integer
        setLogFile()
        logCOM(System.Reflection.MethodBase.GetCurrentMethod().Name)
        '
        Dim rtnVal As Integer

        '
        If (Prog IsNot Nothing) Then
            ' An existing connection is reused without re-checking the licence, but the state
            ' flags and module wait below still run.
            rtnVal = ExcCode.Zero
        ElseIf String.IsNullOrEmpty(getProgPath()) Then
            rtnVal = 1
        Else
            ' Creating the instance alone is not enough: the server may return an empty or
            ' temporary licence text at first, so waitForGeODinLicence polls until it settles.
            Prog = Activator.CreateInstance(getProgType())
            rtnVal = waitForGeODinLicence()
        End If
        '
        If (rtnVal = ExcCode.Zero) Then
            ' Connected state is raised before the module wait. GeoJSON support is flagged only
            ' for builds at or past the threshold.
            Drametix.GeODinXtn.XtnBase.State.Activate(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected)
            If IsBuildEG("G2460000") Then
                Drametix.GeODinXtn.XtnBase.State.Activate(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_SupportsGeoJSON)
            Else
                Drametix.GeODinXtn.XtnBase.State.Deactivate(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_SupportsGeoJSON)
            End If
            ' Overwrites the licence result. A timeout while waiting for modules turns a
            ' successful connection into 1, while the connected flag stays set.
            rtnVal = waitForGeODinModules()
        Else
            ' Any failure clears both flags, so commands that depend on them are disabled.
            Drametix.GeODinXtn.XtnBase.State.Deactivate(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected)
            Drametix.GeODinXtn.XtnBase.State.Deactivate(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_SupportsGeoJSON)
        End If
        ' Silent mode drops the connection entirely when the extension module is not licensed.
        If (Silent = True) Then
            If (IsLicenced(GeODinModul.ArcGISExtension) = False) Then
                rtnVal = 1
                closeProg()
            End If
        End If
        '
        openProg = rtnVal
    End Function

    ''' <summary>
    ''' Polls the server's LicenceInfo until it returns code 0 with a non-empty text that does not
    ''' contain "shuttle", ignoring case. It then stores the text and the user language. On timeout
    ''' it clears both and returns 1.
    ''' </summary>
    Private Function waitForGeODinLicence() As Integer
        Dim result As Integer
        Dim startTime As Date = Date.Now
        Dim value As String

        If (Prog Is Nothing) Then
            _LicenceInfo = ""
            _LanguageID = -1
            result = 1
            Return result
        Else
            result = -1
        End If

        ' result stays -1 while polling; 0 or 1 ends the loop.
        Do While (result < 0)

            value = getLicenceInfo()

            If (Me.ReturnValue = ExcCode.Zero) AndAlso (Not String.IsNullOrEmpty(value)) Then

                If (Not Regex.Match(value, "[\n]*shuttle[\n]*", RegexOptions.IgnoreCase Or RegexOptions.Compiled).Success) Then
                    _LicenceInfo = value
                    _LanguageID = Registry.getUserLId()
                    result = ExcCode.Zero
                End If

            End If

            If (result <> ExcCode.Zero) Then
                ' The timeout is measured from the start of the method. Example: TimeOut 250 gives
                ' 2-second pauses and gives up after just over 250 seconds.
                If (Me.TimeOut < Date.Now.Subtract(startTime).TotalSeconds) Then
                    _LicenceInfo = ""
                    _LanguageID = -1
                    result = 1
                Else
                    ' Delay blocks the calling thread for the whole pause.
                    Delay(CInt(IIf(Me.TimeOut < mcTimeOut, 1, Me.TimeOut \ mcTimeOut)))
                End If
            End If

        Loop

        Return result
    End Function
    ''' <summary>
    ''' Polls IsLicenced() with no module until some module or edition keyword shows up in the
    ''' licence text. Between polls it re-reads the licence and language. The result is 0 on success
    ''' and 1 on timeout or with no instance.
    ''' </summary>
    Private Function waitForGeODinModules() As Integer
        '   Prüfen diese GeODin-Module zur Verfügung stehen. Dazu ist ModulID Undefined als Input-Wert 
        '   für die Funktion IsLicenced zu verwenden.

        Dim result As Integer
        Dim startTime As Date = Date.Now

        If (Prog Is Nothing) Then
            _LicenceInfo = ""
            _LanguageID = -1
            result = 1
            Return result
        Else
            result = -1
        End If

        Do While (result < 0)

            If (IsLicenced() = True) Then
                result = 0
            ElseIf (Me.TimeOut < Date.Now.Subtract(startTime).TotalSeconds) Then
                result = 1
            Else
                Delay(CInt(IIf(Me.TimeOut < mcTimeOut, 1, Me.TimeOut \ mcTimeOut)))
                ' Refreshed after the pause, so the next IsLicenced test sees the newest server
                ' text.
                _LicenceInfo = getLicenceInfo()
                _LanguageID = Registry.getUserLId()
            End If

        Loop
        Return result
    End Function

    ''' <summary>
    ''' Used by getProgInfo for a temporary instance that must be released by the caller. It returns
    ''' Nothing when the server path cannot be resolved.
    ''' </summary>
    Private Shared Function createComObject() As Object
        '   Does not set Prog.
        '
        If String.IsNullOrEmpty(getProgPath()) Then
            Return Nothing
        Else
            Return Activator.CreateInstance(getProgType())
        End If
    End Function
    ''' <summary>
    ''' Calls ReleaseComObject until the reference count is no longer positive, then clears the
    ''' caller's variable through ByRef. It always returns 0.
    ''' </summary>
    Private Shared Function releaseComObject(ByRef ComObject As Object) As Integer
        Dim result As Integer = 0
        If ComObject IsNot Nothing Then
            Do
                result = Marshal.ReleaseComObject(ComObject)
                If (Not result > 0) Then
                    Exit Do
                End If

            Loop

        End If
        ComObject = Nothing
        Return 0
    End Function

    ''' <summary>
    ''' Fully releases the shared instance and resets every connection-dependent field, so the next
    ''' openProg starts from scratch. The state flags are cleared and command availability is
    ''' re-synced before the call is logged.
    ''' </summary>
    Friend Function closeProg() As Integer
        Dim I As Integer = 0

        ' Loops because the runtime wrapper may hold several references; a single release can
        ' leave the server alive.
        If (Prog IsNot Nothing) AndAlso Marshal.IsComObject(Prog) Then
            Do
                I = Marshal.ReleaseComObject(Prog)
                If (I <= 0) Then Exit Do
            Loop
        End If
        '
        Prog = Nothing
        ' Clearing the cached type makes getProgType rebuild it via CreateObject on the next use.
        ProgType = Nothing
        _LicenceInfo = ""
        _LanguageID = -1
        Drametix.GeODinXtn.XtnBase.State.Deactivate(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected)
        Drametix.GeODinXtn.XtnBase.State.Deactivate(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_SupportsGeoJSON)
        GeODinCommandApp.Sync()
        logCOM(System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Function
    ''' <summary>
    ''' Re-reads the licence text and language from the server. On a non-zero server code it leaves
    ''' both unchanged and throws.
    ''' </summary>
    Friend Function updateLicence() As Integer
        Dim lic As String = getLicenceInfo()
        If (Me.ReturnValue = ExcCode.Zero) Then
            _LicenceInfo = lic
            _LanguageID = Registry.getUserLId()
        Else
            Throw New ApplicationException("renewLicence()")
        End If
    End Function
    ''' <summary>
    ''' Lazy access to the shared instance. Creating it through New also stores it in Self.
    ''' </summary>
    Friend Shared Function getSelf() As ocGeODinApplication
        If Self Is Nothing Then Self = New ocGeODinApplication
        Return Self
    End Function
    ''' <summary>
    ''' Checks in order: an open instance gives Connected; an unresolvable server path gives
    ''' NotAvailable; a positive Registry.getHandle() gives Running; otherwise Available.
    ''' </summary>
    Friend Shared Function getProgState() As enumProgState
        Dim result As enumProgState
        If Prog IsNot Nothing Then
            result = enumProgState.Connected
        ElseIf String.IsNullOrEmpty(getProgPath()) Then
            result = enumProgState.NotAvailable
        ElseIf Registry.getHandle() > 0 Then
            result = enumProgState.Running
        Else
            result = enumProgState.Available
        End If
        Return result
    End Function
    Friend Shared Function getProgID() As String
        getProgID = "geodin.GeODinApplication"
    End Function

    Friend Shared Function getProgType() As Type
        If ProgType Is Nothing Then
            ' Creates a COM instance only to learn its runtime type. That instance is not stored,
            ' so only the type is cached.
            ProgType = CreateObject(getProgID()).GetType()
        End If
        Return ProgType
    End Function
    ''' <summary>
    ''' Resolves and caches the server executable path from the registry via ProgID and CLSID. The
    ''' result stays empty when the two registry views disagree.
    ''' </summary>
    Friend Shared Function getProgPath() As String
        If String.IsNullOrEmpty(ProgPath) Then
            If getProgType() Is Nothing Then
                ProgPath = Nothing
            Else
                ProgPath = ocGeODinApplication.GetSrvPathFromClassID(ocGeODinApplication.GetClassIDFromProgID(getProgID()))
            End If
        End If
        Return ProgPath
    End Function
    ''' <summary>
    ''' Refreshes ProgDate and ProgVersion from the server executable file, and _AppFolder from the
    ''' server itself when it is running. It always returns 0.
    ''' </summary>
    Friend Function getProgInfo() As Integer
        '   Erweitert um Info über installierte GeODin Programm-Version.
        '
        If String.IsNullOrEmpty(getProgPath()) Then

            ProgDate = ""
            ProgVersion = ""
            requestProgInfo(Nothing)

        Else
            '   inspect version
            Dim FI As System.IO.FileInfo = New System.IO.FileInfo(ProgPath)
            ' ProgPath was filled by the getProgPath call just above, so the file can be inspected
            ' here.
            ProgDate = FI.LastWriteTime.ToString
            ProgVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(ProgPath).FileVersion

            ' A server that is not running is not started just to read its folder, so _AppFolder
            ' becomes "".
            If (Registry.getHandle() <= 0) Then

                requestProgInfo(Nothing)

            Else

                '   inspect application folder
                If (Prog IsNot Nothing) Then
                    requestProgInfo(Prog)
                Else
                    ' With no shared instance, a temporary one is created and always released in
                    ' Finally, so the shared Prog is left untouched.
                    Dim ComObj As Object = createComObject()
                    Try
                        requestProgInfo(ComObj)
                    Finally
                        releaseComObject(ComObj)
                    End Try
                End If

            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Sets _AppFolder from the given object. Nothing yields "".
    ''' </summary>
    Private Function requestProgInfo(ByRef ComObj As Object) As Integer
        '   synchronizes 
        '       _AppFolder
        '
        _AppFolder = requestAppFolder(ComObj)

        Return 0
    End Function
    Private Function requestAppFolder() As String
        Return requestAppFolder(Prog)
    End Function
    ''' <summary>
    ''' Derives the application folder from the server's INI file path: a path of D:\A\B.ini gives
    ''' D:\A\ with a trailing separator. An integer reply, such as the -9 from requestSysInfo, gives
    ''' Nothing.
    ''' </summary>
    Private Function requestAppFolder(ByRef ComObj As Object) As String
        '
        Dim aFile As Object
        Dim result As String
        '
        If ComObj Is Nothing Then
            result = ""
        Else

            '   inspect application folder
            aFile = requestSysInfo(ComObj, "GeODinINIFileName")
            If TypeOf aFile Is Integer Then
                result = Nothing
            Else
                '   strip filename
                result = CStr(aFile)
                If Not String.IsNullOrEmpty(result) Then
                    result = My.Computer.FileSystem.GetParentPath(result) & System.IO.Path.DirectorySeparatorChar
                End If
            End If

        End If
        '
        Return result
    End Function
    ''' <summary>
    ''' Looks up a member by name in the type information exposed through IDispatch. It throws when
    ''' the object has no IDispatch and returns an empty array when no type information is
    ''' available.
    ''' </summary>
    Private Function getProgMember(ByRef ComObj As Object, ByRef Name As String) As MemberInfo()

        '   requested prooerty must support IDispachatch
        If Not DispatchUtility.ImplementsIDispatch(ComObj) Then
            Throw New ArgumentException("Object <ComObj>  doesn't implement IDispatch.")
        End If

        '   get members object from property
        Dim aType As Type = DispatchUtility.GetType(ComObj, False)
        If aType Is Nothing Then
            getProgMember = New MemberInfo(-1) {}
        Else
            getProgMember = aType.GetMember(Name)
        End If

    End Function
    Private Function requestSysInfo(ByVal Param As String) As Object
        Return requestSysInfo(Prog, Param)
    End Function
    ''' <summary>
    ''' Calls the server's SysInfo with one string parameter. It returns -9 when the object exposes
    ''' no SysInfo member, and callers treat an Integer reply as failure.
    ''' </summary>
    Private Function requestSysInfo(ByRef ComObj As Object, ByVal Param As String) As Object
        '
        ' request: system information
        If getProgMember(ComObj, "SysInfo").Length = 0 Then
            Return -9
        Else
            Dim args() As Object = New Object() {Param}
            ' ProgType must already be set; createComObject guarantees this by going through
            ' getProgType.
            Return ProgType.InvokeMember("SysInfo", BindingFlags.InvokeMethod, Nothing, ComObj, args)
        End If

    End Function
    Private Function requestSysSpec(ByRef ComObj As Object) As Integer
    End Function
    ''' <summary>
    ''' Builds a one-line status text from getProgState. Only a connected server contributes build
    ''' and module details from its licence text; a running one contributes the build from
    ''' Registry.getBuild().
    ''' </summary>
    Public Shared Function getLicenceText() As String
        Dim result As String
        Dim ProgState As enumProgState = ocGeODinApplication.getProgState()
        Dim licInfo As String

        If ProgState = enumProgState.Connected Then
            licInfo = ocGeODinApplication.getSelf.LicenceInfo
            result = String.Format("GeODin (Build: {0}; Modules: {1})", _
                                   ocLicence.extractBuild(licInfo), _
                                   ocLicence.extractModulesToString(licInfo))
        ElseIf ProgState = enumProgState.Running Then
            result = String.Format("GeODin (Build {0})", Registry.getBuild())
        ElseIf ProgState = enumProgState.Available Then
            result = "GeODin (Software is installed)"
        Else
            result = "GeODin (Software not installed)"
        End If
        Return result
    End Function
    ''' <summary>
    ''' Treats the object as a byte array holding an encoded image. A failed cast or unreadable data
    ''' returns Nothing instead of throwing.
    ''' </summary>
    Friend Shared Function convertToImage(ByRef aByteArray As Object) As System.Drawing.Image

        Try
            Dim imageInBytes() As Byte = aByteArray
            Return Image.FromStream(New System.IO.MemoryStream(imageInBytes))
        Catch ex As System.Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Records NotConnected, or clears the code, and returns the resulting code so callers can
    ''' chain steps on a zero result.
    ''' </summary>
    Private Function Connected() As Integer
        If (Prog Is Nothing) Then
            Exception(ExcCode.COM_GeODin_NotConnected, Me.ProgID)
        Else
            Exception(ExcCode.Zero)
        End If
        Return Me.ExceptionValue
    End Function

    ''' <summary>
    ''' Reads the server's own ExceptionValue after a call. The wrappers pass it into ReturnValue.
    ''' </summary>
    Private Function getExceptionValue() As Integer
        Return Int(ProgType.InvokeMember("ExceptionValue", BindingFlags.GetProperty, Nothing, Prog, Nothing))
    End Function
    ''' <summary>
    ''' The default of -1 always queries the server. Only an explicit 0 skips the call and returns
    ''' "".
    ''' </summary>
    Private Function getExceptionMsg(Optional ByVal aExceptionValue As Integer = -1) As String
        Dim result As String
        If (aExceptionValue = 0) Then
            result = ""
        Else
            result = Convert.ToString(ProgType.InvokeMember("ExceptionMsg", BindingFlags.GetProperty, Nothing, Prog, Nothing))
        End If
        Return result
    End Function
    ''' <summary>
    ''' Logs the call, reads the server's LicenceInfo property and sets ReturnValue from the
    ''' server's code. With no instance it returns "" with the not-connected code.
    ''' </summary>
    Private Function getLicenceInfo() As String
        logCOM(Me.ProgID & ".LicenceInfo")
        Dim result As Object
        If (Prog Is Nothing) Then
            result = ""
            Me.ReturnValue = ExcCode.COM_GeODin_NotConnected
        Else
            result = ProgType.InvokeMember("LicenceInfo", BindingFlags.GetProperty, Nothing, Prog, Nothing)
            Me.ReturnValue = getExceptionValue()
        End If
        Return Convert.ToString(result)
    End Function
    ''' <summary>
    ''' Asks the server whether one module is licensed. A missing instance returns False and sets
    ''' the not-connected code.
    ''' </summary>
    Private Function HasLicence(ByVal ModulID As GeODinModul) As Boolean
        logCOM(Me.ProgID & ".HasLicence")
        Dim result As Object
        If (Prog Is Nothing) Then
            result = False
            Me.ReturnValue = ExcCode.COM_GeODin_NotConnected
        Else
            Dim args As Object() = New Object() {ModulID}
            result = ProgType.InvokeMember("HasLicence", BindingFlags.InvokeMethod, Nothing, Prog, args)
            Me.ReturnValue = getExceptionValue()
        End If
        Return Convert.ToBoolean(result)
    End Function
    ''' <summary>
    ''' On success ReturnValue is not touched, so the previous code stays in place.
    ''' </summary>
    Friend WriteOnly Property ObjectManagerVisible() As Boolean
        Set(value As Boolean)
            logCOM(Me.ProgID & ".ObjectManagerVisible")
            If (Prog Is Nothing) Then
                Me.ReturnValue = ExcCode.COM_GeODin_NotConnected
            Else
                ProgType.InvokeMember("ObjectManagerVisible", BindingFlags.SetProperty, Nothing, Prog, New Object() {value})
            End If
        End Set
    End Property
    ''' <summary>
    ''' Params is a [Params] block of key=value lines such as the one Params_SelectObject builds.
    ''' The server's return value becomes the result code.
    ''' </summary>
    Friend Function SelectObject(ByVal Params As String) As Integer
        If (Prog Is Nothing) Then
            Me.ReturnValue = ExcCode.COM_GeODin_NotConnected
        Else
            ' Logged as the description, so the Password line is masked by logCOM.
            logCOM(Me.ProgID & ".SelectObject", Params)
            ReturnValue = Int(ProgType.InvokeMember("SelectObject", BindingFlags.InvokeMethod, Nothing, Prog, New Object() {Params}))
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Overload that takes the connection name, user and password from the database object.
    ''' </summary>
    Friend Function SelectLocation(ByRef Database As GeODinDatabase, ByVal ProjectID As String, ByVal LocationID As Integer) As Integer
        Return SelectLocation(Database.AppName, Database.AppUsr, Database.AppPwd, ProjectID, LocationID)
    End Function

    Friend Function SelectLocation(ByVal Database As String, ByVal UserName As String, ByVal Password As String, ByVal ProjectID As String, ByVal LocationID As Integer) As Integer
        '
        Dim args As Object() = {Database, UserName, Password, ProjectID, LocationID}
        If (Prog Is Nothing) Then
            Me.ReturnValue = ExcCode.COM_GeODin_NotConnected
        Else
            ' A cloned copy with the password slot (index 2) replaced by *** is logged; the real
            ' args go to the server.
            Dim logArgs As Object() = CType(args.Clone(), Object())
            logArgs(2) = "***"
            logCOM(Me.ProgID & ".SelectLocation", Join(logArgs, ", "))
            ReturnValue = Int(ProgType.InvokeMember("SelectLocation", BindingFlags.InvokeMethod, Nothing, Prog, args))
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Same masking and result handling as SelectLocation, with eight positional arguments passed
    ''' to the server unchanged.
    ''' </summary>
    Friend Function CreateObjectSelection(ByVal Database As String, ByVal UserName As String, ByVal Password As String, _
                                          ByVal ObjectIDs As String, ByVal ObjectTyp As Integer, Optional ByVal RefName As String = "", _
                                          Optional ByVal MethodID As Integer = 0, Optional ByVal MethodParams As String = "") As Integer
        '
        Dim args As Object() = {Database, UserName, Password, ObjectIDs, ObjectTyp, RefName, MethodID, MethodParams}
        If (Prog Is Nothing) Then
            Me.ReturnValue = ExcCode.COM_GeODin_NotConnected
        Else
            Dim logArgs As Object() = CType(args.Clone(), Object())
            logArgs(2) = "***"
            logCOM(Me.ProgID & ".CreateObjectSelection", Join(logArgs, ", "))
            ReturnValue = Int(ProgType.InvokeMember("CreateObjectSelection", BindingFlags.InvokeMethod, Nothing, Prog, args))
        End If
        Return ReturnValue
    End Function
    Friend Function MethodListAsString() As String
        '
        Dim args As Object()
        Dim result As Object
        '
        If (Prog Is Nothing) Then
            result = ""
            Me.ReturnValue = ExcCode.COM_GeODin_NotConnected
        Else
            logCOM(Me.ProgID & ".MethodListAsString")
            ' args is never assigned, so the property is read without arguments. The reply is
            ' later split on carriage returns by IsMethodeSupported.
            result = ProgType.InvokeMember("MethodListAsString", BindingFlags.GetProperty, Nothing, Prog, args)
            Me.ReturnValue = getExceptionValue()
        End If
        Return CType(result, String)
    End Function
    ''' <summary>
    ''' Runs a server method by numeric ID with a [Params] block. The server's return value is used
    ''' as the result code.
    ''' </summary>
    Friend Function ExecuteMethodParams(ByVal MethodID As Integer, ByVal MethodParams As String) As Integer
        '
        Dim args As Object() = {MethodID, MethodParams}
        If (Prog Is Nothing) Then
            Me.ReturnValue = ExcCode.COM_GeODin_NotConnected
        Else
            ' MethodParams is logged in plain form. Only a line starting with "Password=" would be
            ' masked.
            logCOM(Me.ProgID & ".ExecuteMethodParams", Join(args, ", "))
            Dim result = Int(ProgType.InvokeMember("ExecuteMethodParams", BindingFlags.InvokeMethod, Nothing, Prog, args))
            Me.ReturnValue = Convert.ToInt32(result)
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Passes 14 positional arguments to the server. PageCount is the only one the server writes
    ''' back. The function returns the result code, not image data.
    ''' </summary>
    Friend Function GetImage(ByVal Database As String, ByVal UserName As String, ByVal Password As String, _
                             ByVal ProjectID As String, ByVal LocationID As Integer, ByVal VersionName As String, _
                             ByVal LayoutFileName As String, ByVal OutFileName As String, ByVal ImageType As Integer, ByVal MaxResolution As Integer, ByVal Scale As Integer, _
                             ByVal Compression As Integer, ByVal PageNumber As Integer, ByRef PageCount As Integer) As Object
        '
        Dim args As Object() = {Database, UserName, Password, ProjectID, LocationID, _
                                VersionName, LayoutFileName, OutFileName, ImageType, MaxResolution, Scale, Compression, _
                                PageNumber, PageCount}
        If (Prog Is Nothing) Then
            Me.ReturnValue = ExcCode.COM_GeODin_NotConnected
        Else
            Dim logArgs As Object() = CType(args.Clone(), Object())
            logArgs(2) = "***"
            logCOM(Me.ProgID & ".GetImage", Join(logArgs, ", "))
            ' Marks argument 13 (PageCount) as by-reference, so the server can write into
            ' args(13), which is read back below.
            Dim byRefArgs As New ParameterModifier(14)
            byRefArgs(13) = True
            Dim byRefModifiers As ParameterModifier() = {byRefArgs}
            ReturnValue = Int(ProgType.InvokeMember("GetImage", BindingFlags.InvokeMethod, Nothing, Prog, args, byRefModifiers, Nothing, Nothing))
            PageCount = Convert.ToInt32(args(13))
        End If
        Return ReturnValue

    End Function
    '
    Friend Function IsMethodeSupported(ByRef Qry As GeODinQuery, ByVal MethID As Integer) As Boolean
        '
        Dim MethList As String = ""
        Dim Result As Boolean
        '
        Dim GDErr As Integer = Connected()
        ' Selects the query node in the server with the same [Params] layout Params_SelectObject
        ' builds, then reads the method list offered for that selection.
        If GDErr = ExcCode.Zero Then
            Dim parentNode As String
            Dim objectID As String

            If Qry.PrjID = Qry.Database.PrjID Then
                parentNode = "DatabaseQueries"
                objectID = ""
            Else
                parentNode = "ProjectQueries"
                objectID = Qry.PrjID
            End If
            Dim Params As String = "[Params]"
            Params = String.Format("{1}{0}Database={2}{0}UserName={3}{0}Password={4}", vbNewLine, Params, Qry.Database.AppName, Qry.Database.AppUsr, Qry.Database.AppPwd)
            Params = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}{0}ObjectID={4}", vbNewLine, Params, IIf(Qry.QryDesc = GeODinQuery.EnumDesc.MesNode, 2, 1), parentNode, objectID)
            Params = String.Format("{1}{0}Query={2}{0}Expand={3}", vbNewLine, Params, Qry.Name, "false")

            GDErr = SelectObject(Params)
        End If
        '
        If GDErr = ExcCode.Zero Then
            MethList = MethodListAsString()
            GDErr = ReturnValue
        End If
        '
        If (GDErr <> ExcCode.Zero) OrElse String.IsNullOrEmpty(MethList) Then
            Result = False
        Else
            ' Each line starts with a numeric method ID followed by a comma. A line "60,…" matches
            ' MethID 60, and the loop stops at the first match.
            Dim MA() As String = MethList.Split(vbCr)
            For I As Integer = 0 To MA.Length - 1
                Result = (Int(MA(I).Split(","c)(0)) = MethID)
                If Result Then
                    Exit For
                End If
            Next
        End If
        '
        IsMethodeSupported = Result
        '
    End Function
    ''' <summary>
    ''' Exports a query as GeoJSON text by having the server write a temporary file. It returns the
    ''' file contents, or Nothing on any failure, and reports the final code through ResultType.
    ''' </summary>
    Friend Function ProduceGeoJSON(ByRef Qry As GeODinQuery, ByRef ResultType As Integer) As String
        '
        Dim Result As String = Nothing
        ' A random name makes each call's output file unique. Its extension is replaced with
        ' .json, and it is placed in the shared temp path.
        Dim FileName As String = "anGetGeoJSON_" & System.IO.Path.GetRandomFileName()
        '
        FileName = System.IO.Path.ChangeExtension(FileName, ".json")
        FileName = System.IO.Path.Combine(GeODinModule.gGeODin.TempPath, FileName)
        '
        Dim rtnCode As ExcCode = Connected()
        Dim Params As String
        '
        If rtnCode = ExcCode.Zero Then
            Params = Me.Params_SelectObject(Qry)
            rtnCode = Me.SelectObject(Params)
            If rtnCode <> ExcCode.Zero Then
                Me.Exception(rtnCode)
                ' When selection fails the query is refreshed. If the refresh succeeds, the query
                ' exists but cannot be selected, which is reported as Query_NotSelectable.
                ' Otherwise the refresh error is reported.
                rtnCode = Qry.Refresh(-1)
                If (rtnCode = ExcCode.Zero) Then
                    rtnCode = ExcCode.Query_NotSelectable
                    Me.Exception(rtnCode, Qry.Name)
                Else
                    Me.Exception(rtnCode, Qry.Name)
                End If
            End If
        End If

        If (rtnCode = ExcCode.Zero) Then
            Params = "[Params]"
            Params = String.Format("{1}{0}Method={2}{0}Filename={3}", vbNewLine, Params, "FeatureCollection", FileName)
            ' The server writes a FeatureCollection to the given file; whether the export worked
            ' is judged by the returned code and then by the file existing.
            rtnCode = ExecuteMethodParams(60, Params)    'Method = 60
            Me.Exception(rtnCode)
        End If

        If (rtnCode = ExcCode.Zero) Then
            If System.IO.File.Exists(FileName) Then
                Result = IO.File.ReadAllText(FileName)
                rtnCode = ExcCode.Zero
                Me.Exception(rtnCode)
                IO.File.Delete(FileName)
                ' Both the output file and a sibling with the .~json extension are removed once
                ' the text is read.
                System.IO.File.Delete(System.IO.Path.ChangeExtension(FileName, ".~json"))
            Else
                ' A zero server code without the expected file is still a failure; the query name
                ' and path go into the message.
                rtnCode = ExcCode.COM_GeoJSON_FileNotFound
                Me.Exception(rtnCode, Qry.Name, FileName)
            End If
        End If
        '
        ResultType = Me.ExceptionValue

        ProduceGeoJSON = Result
        '
    End Function
    ''' <summary>
    ''' Passes a [Params] text and ResultType to the server's ProduceData and returns its raw
    ''' result. The code the server writes into ResultType becomes ReturnValue.
    ''' </summary>
    Friend Function ProduceData(ByVal Params As String, ByRef ResultType As Integer) As Object
        '
        Dim Result As Object
        '
        If (Prog Is Nothing) Then
            Result = Nothing
            Me.ReturnValue = ExcCode.COM_GeODin_NotConnected
        Else
            Dim args As Object() = {Params, ResultType}
            ' Only the second argument is by-reference, so args(1) holds the server's result type
            ' after the call.
            Dim byRefArgs As New ParameterModifier(2)

            byRefArgs(0) = False
            byRefArgs(1) = True

            Dim byRefModifiers As ParameterModifier() = {byRefArgs}
            logCOM(Me.ProgID & ".ProduceData", Join(args, ", "))
            Result = ProgType.InvokeMember("ProduceData", BindingFlags.InvokeMethod, Nothing, Prog, args, byRefModifiers, Nothing, Nothing)
            ' The code comes from the written-back argument, not from the server's ExceptionValue.
            Me.ReturnValue = Convert.ToInt32(args(1))
        End If
        '
        ResultType = Me.ReturnValue
        Return Result
        '
    End Function
    Friend Function SetForegroundWindowToGeODin() As IntPtr
        Return GeODinObject.GetGeODinObject().ComObjectToTop()
    End Function


    ''' <summary>
    ''' Builds the INI-style block that selects a query node. Example for a database-level,
    ''' non-MesNode query Q: [Params], Database=…, UserName=…, Password=…, ObjectType=1,
    ''' ParentNode=DatabaseQueries, ObjectID=, Query=Q, Expand=false, each on its own line.
    ''' </summary>
    Private Function Params_SelectObject(ByRef Qry As GeODinQuery) As String
        '
        If Qry Is Nothing Then Throw New ArgumentNullException
        '
        Dim ObjectID As String
        Dim ObjectTyp As Integer
        '
        If Qry.QryDesc = GeODinQuery.EnumDesc.MesNode Then
            ' MesNode queries are sent as object type 2; every other description is sent as 1.
            ObjectTyp = 2
        Else
            ObjectTyp = 1
        End If
        '
        Dim PP As String
        '
        If Qry.PrjID = Qry.Database.PrjID Then
            ' A query whose project ID equals the database's project ID hangs under
            ' DatabaseQueries with an empty ObjectID. Otherwise it hangs under ProjectQueries,
            ' identified by its project ID.
            PP = "DatabaseQueries"
            ObjectID = ""
        Else
            PP = "ProjectQueries"
            ObjectID = Qry.PrjID
        End If
        '
        Params_SelectObject = "[Params]"
        Params_SelectObject = String.Format("{1}{0}Database={2}{0}UserName={3}{0}Password={4}", vbNewLine, Params_SelectObject, Qry.Database.AppName, Qry.Database.AppUsr, Qry.Database.AppPwd)
        Params_SelectObject = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}{0}ObjectID={4}", vbNewLine, Params_SelectObject, ObjectTyp, PP, ObjectID)
        Params_SelectObject = String.Format("{1}{0}Query={2}{0}Expand={3}", vbNewLine, Params_SelectObject, Qry.Name, "false")
        '
    End Function

    ''' <summary>
    ''' Spins on the clock without sleeping or pumping messages until the given number of seconds
    ''' has passed. It returns the elapsed time rounded to whole seconds; 0 or a negative value
    ''' returns after one pass.
    ''' </summary>
    Private Function Delay(ByVal aSeconds As Integer) As Integer
        Dim randtime As DateTime = DateTime.Now
        Dim curTime As DateTime
        Dim elapsed As TimeSpan
        Do
            curTime = DateTime.Now()
            elapsed = curTime.Subtract(randtime)
        Loop Until elapsed.TotalSeconds >= aSeconds

        curTime = DateTime.Now()
        elapsed = curTime.Subtract(randtime)
        Delay = CInt(elapsed.TotalSeconds)
    End Function


End Class
End Namespace
