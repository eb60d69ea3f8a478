' The ArcMap extension object. ArcMap loads it as a COM extension, starts and stops it through
' IExtension, and switches it on and off through the State setter. It holds the state that shared
' members and the module global reach: the application reference, workspace, database collection,
' culture and document state. Save writes a property set and then one record per used database
' into the same stream, and Load reads them back in that order. Load leaves _DocState at Loaded so
' that OnOpenDoc, which the State setter calls on enabling, can rebuild the workspace, databases
' and layer data sources. The nested Settings class edits copies of these values in a property
' grid and writes them back through Apply.
Option Compare Text

Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Text
Imports System.Threading
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Math
Imports System.Reflection
Imports System.Resources
Imports Microsoft.Win32

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SystemUI

Imports Drametix.GeODinXtn

<System.Runtime.InteropServices.GuidAttribute("ac660986-ea87-491d-a777-5a5aa3000ad4")> _
<Microsoft.VisualBasic.ComClass("ac660986-ea87-491d-a777-5a5aa3000ad4", "b16a161c-a1a3-4c7e-b62c-b7697d76fb01", "f54532d8-3824-4f35-9c75-a26e31c1e7eb")> _
<ProgId("ArcMapClassGeODin.GeODinExtension")> _
Partial Public Class GeODinExtension
    Implements IExtension, IExtensionConfig, IPersistStream, IGeODinTreeNode

    ''' <summary>
    ''' Logger that the instance methods use for information, warning and critical entries.
    ''' </summary>
    Friend Log As New Logging()
    ''' <summary>
    ''' Help provider whose HelpNamespace the constructor sets to the file that GetResHelp resolves.
    ''' </summary>
    Public WithEvents Hlp As New System.Windows.Forms.HelpProvider()
    Private _Language As String = "en"

    ''' <summary>
    ''' COM registration hook. It adds the class to ArcMap's extension component category so that
    ''' ArcMap can load it.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Counterpart of RegisterFunction. It removes the category entry when the assembly is
    ''' unregistered.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid} for the class GUID.
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxExtension.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxExtension.Unregister(sKey)
    End Sub

#Region " Öffentliche Eigenschaften und Methoden der Erweiterungsklasse "

    ''' <summary>
    ''' Returns the instance that the constructor cached. Only when there is none yet does it ask
    ''' the running application, through an AppRef, for the extension registered under ExtensionUID,
    ''' and that result is not cached here.
    ''' </summary>
    Friend Shared Function GetGeODinExtension() As GeODinExtension
        If sGeODinExtension IsNot Nothing Then
            Return sGeODinExtension

        Else
            Dim aoApp As IApplication = GetApplication()
            Return CType(CType(aoApp.FindExtensionByCLSID(GeODinBase.Item.ExtensionUID), Object), GeODinExtension)

        End If
    End Function

    ''' <summary>
    ''' True only during the part of OnOpenDoc between setting goxtnDSOnOpen and setting
    ''' goxtbDSOpened. It reads the shared instance, so that instance must already exist.
    ''' </summary>
    Friend Shared ReadOnly Property OpenDoc() As Boolean
        Get
            Return sGeODinExtension._DocState = goxtnDocState.goxtnDSOnOpen
        End Get
    End Property

    ''' <summary>
    ''' Fills the shared instance on first use, then reports whether it exists and is in
    ''' esriESEnabled. A missing extension counts as disabled.
    ''' </summary>
    Friend Shared Function IsEnabled() As Boolean
        If sGeODinExtension Is Nothing Then
            sGeODinExtension = GetGeODinExtension()
        End If

        Return Not ((sGeODinExtension Is Nothing) OrElse (sGeODinExtension.State <> esriExtensionState.esriESEnabled))
    End Function

    ''' <summary>
    ''' Text used at the start of Description: the assembly description with the settings'
    ''' AppVersion as the build, in the form "Description (Build x)".
    ''' </summary>
    Public Shared Function GetLicenceInfo() As String
        Return String.Format("{0} (Build {1})", My.Application.Info.Description, GeODinXtn.ocSettings.AppVersion)
    End Function

    ''' <summary>
    ''' String form of the UID value held in ExtensionUID.
    ''' </summary>
    Friend ReadOnly Property UID() As String
        Get
            Return DirectCast(GeODinBase.Item.ExtensionUID, IUID).Value.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Startup puts the running AppVersion into the property set, and Load replaces it with what
    ''' the document saved. Any failure, such as a property set not yet created, returns the fixed
    ''' fallback string instead.
    ''' </summary>
    Public ReadOnly Property SavedVersion() As String
        Get
            Try
                Return _PropSet.GetProperty("Version")

            Catch ex As Exception
                Return "3.0.1339.0"

            End Try
        End Get
    End Property

    Public ReadOnly Property CurrentCulture() As System.Globalization.CultureInfo
        Get
            Return _CurrentCulture
        End Get
    End Property

    ''' <summary>
    ''' Looks up the window registered under DockWindowUID through the application's dockable window
    ''' manager. Nothing comes back when no manager is obtained.
    ''' </summary>
    Public ReadOnly Property IDockableWindow() As IDockableWindow
        Get
            Dim lDwManager As IDockableWindowManager = CType(_aoApplication, IDockableWindowManager)

            If lDwManager IsNot Nothing Then
                Return lDwManager.GetDockableWindow(GeODinBase.Item.DockWindowUID)

            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the per-session folder lazily as &lt;temp&gt;\GeODinXtn4TELVIRIX\&lt;random name&gt;. The
    ''' temp base is the user's TEMP, then the user's TMP, then the system temp directory. Example:
    ''' with TEMP = C:\Temp and random name "k3x9q1ab.2fz", the folder is
    ''' C:\Temp\GeODinXtn4TELVIRIX\k3x9q1ab.2fz.
    ''' </summary>
    Public ReadOnly Property TempPath() As String
        Get
            Dim _TmpPath As String = Nothing
            Dim _TmpName As String = Nothing

            ' Only the first call, or the first call after CleanTempPath has cleared the field,
            ' picks a new random folder name. Later calls reuse the cached path.
            If String.IsNullOrEmpty(_TempPath) Then
                _TmpName = Path.GetRandomFileName()

                If String.IsNullOrEmpty(_TmpPath) Then
                    _TmpPath = Environment.GetEnvironmentVariable("TEMP", EnvironmentVariableTarget.User)
                End If
                If String.IsNullOrEmpty(_TmpPath) Then
                    _TmpPath = Environment.GetEnvironmentVariable("TMP", EnvironmentVariableTarget.User)
                End If
                If String.IsNullOrEmpty(_TmpPath) Then
                    _TmpPath = Path.GetTempPath()
                    _TmpPath = My.Computer.FileSystem.SpecialDirectories.Temp
                End If

                _TmpPath = Path.Combine(_TmpPath, "GeODinXtn4TELVIRIX")
                _TempPath = Path.Combine(_TmpPath, _TmpName)
            End If

            ' The folder is recreated whenever it is missing, and every creation writes the
            ' ProcessID marker. A session folder therefore carries the id of the process that owns
            ' it.
            If Not (Directory.Exists(_TempPath)) Then
                Directory.CreateDirectory(_TempPath)
                SaveProcessID()
            End If
            Return _TempPath
        End Get
    End Property

    ''' <summary>
    ''' Row limit for query results. The setter stores the absolute value, so -500 becomes 500, and
    ''' writes it at once to the QueryMaxRows value under the extension's HKEY_CURRENT_USER key. Abs
    ''' of Integer.MinValue throws OverflowException before anything is stored.
    ''' </summary>
    Public Property QryMaxRows() As Integer
        Get
            Return _QryMaxRows
        End Get
        Set(ByVal value As Integer)
            _QryMaxRows = Abs(value)
            Registry.SetValue("HKEY_CURRENT_USER\Software\GeODin-System\Extension\ArcGeODin", "QueryMaxRows", _QryMaxRows)
        End Set
    End Property

    Private Sub SaveProcessID()
        ' Creates an empty file named ProcessID-<pid>, for example ProcessID-4711, and closes it
        ' at once. CleanTempPath reads the number back from the file name to decide whether a
        ' folder still belongs to a running process.
        Dim sw As IO.StreamWriter = IO.File.CreateText(IO.Path.Combine(_TempPath, "ProcessID-" & Process.GetCurrentProcess.Id.ToString))
        sw.Close()

    End Sub

#End Region

#Region " Member und Eigenschaften der Erweiterungsklasse "


    ''' <summary>
    ''' Collection created in Startup. It is Nothing until Startup has run with an ArcMap
    ''' application.
    ''' </summary>
    Public ReadOnly Property Databases() As GeODinDatabase.Collection
        Get
            Return _Databases
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Referenz auf die ArcMap-Anwendung zurück
    ''' </summary>
    Public ReadOnly Property Application() As IApplication
        Get
            Return _aoApplication
        End Get
    End Property

    Public ReadOnly Property Workspace() As IWorkspace
        Get
            ' The workspace is opened on first access. OpenWorkspace logs its own failures, so the
            ' value returned can still be Nothing.
            If (_aoWorkspace Is Nothing) Then
                Try
                    OpenWorkspace()
                Catch ex As Exception
                    GeODinModule.gGeODin.Log.Critical("xxx")
                End Try
            End If

            Return _aoWorkspace
        End Get
    End Property

    ''' <summary>
    ''' Creates an AppRef COM object, which stands for the ArcGIS application running in this
    ''' process, and returns it as IApplication. Shared members use it when they have no instance
    ''' reference yet.
    ''' </summary>
    Friend Shared Function GetApplication() As IApplication
        Dim lAppRef As Object
        Dim lType As Type = Type.GetTypeFromProgID("esriFramework.AppRef")

        lAppRef = Activator.CreateInstance(lType)
        Return CType(lAppRef, IApplication)
    End Function

    ''' <summary>
    ''' Deletes this session's temp folder, then sweeps the sibling folders under the same parent
    ''' that other sessions left behind.
    ''' </summary>
    Private Sub CleanTempPath()
        Dim lProcessID As Integer

        If Not String.IsNullOrEmpty(_TempPath) Then
            Dim lFile As FileInfo
            Dim lFound As Boolean
            Dim lDir As DirectoryInfo
            Dim lProcess As Process
            ' The parent is taken before the field is cleared, because the sweep below needs it.
            Dim lParentDir As DirectoryInfo = Directory.GetParent(_TempPath)

            Try
                ' Recursive delete. If it fails part way, for example on a locked file, the marker
                ' is written again. The remaining folder then stays attributed to this process, so
                ' another session's sweep keeps it only while this process still runs.
                Directory.Delete(_TempPath, True)
            Catch ex As Exception
                SaveProcessID()
            Finally
                ' The field is cleared in every case, so a later TempPath call picks a fresh
                ' random folder.
                _TempPath = Nothing
            End Try

            ' A sibling folder survives only if it holds a ProcessID-<n> file whose number names a
            ' running process. A missing marker raises an exception, and GetProcessById throws for
            ' an id with no running process; both end in the catch that deletes the folder.
            ' Example: a folder holding ProcessID-4711 while no process 4711 runs is removed.
            For Each lDir In lParentDir.GetDirectories("*")
                Try
                    lFound = False
                    For Each lFile In lDir.GetFiles("ProcessID-*")
                        Try
                            ' A name whose remainder is not an integer fails CInt and is skipped.
                            ' The first marker that parses decides.
                            lProcessID = CInt(lFile.Name.Replace("ProcessID-", ""))
                            lFound = True
                            Exit For
                        Catch ex As Exception
                        End Try
                    Next

                    If lFound Then
                        lProcess = Process.GetProcessById(lProcessID)
                        ' The Process object serves only as an existence check and is released at
                        ' once.
                        lProcess.Dispose()
                        lProcess = Nothing
                    Else
                        Throw New ApplicationException("Missing ProcessID-File")
                    End If

                Catch ex As Exception
                    Try
                        ' Deletion errors are ignored, so a folder still in use is left for a
                        ' later sweep.
                        lDir.Delete(True)
                    Catch ex2 As Exception
                    End Try
                End Try
            Next
        End If
    End Sub

#End Region

#Region "Object Overrides"

    Public Sub New()
        ' The order matters here. Logging is configured first, and the resource manager and
        ' culture are set before GetResHelp, because GetResHelp reads the help file name through
        ' GetResTerm.
        XtnClass.ConfigureLog()
        NLog = log4net.LogManager.GetLogger(Reflection.MethodBase.GetCurrentMethod().DeclaringType)
        NLog.Info("GeODinXtn initialisiert")

        _ResourceManager = New ResourceManager("ArcMapClassGeODin.GeODinBaseTerms", GetType(GeODinBase).Assembly)
        _CurrentCulture = Thread.CurrentThread.CurrentCulture
        ' The default workspace is a scratch geodatabase. The path under the system temp folder is
        ' only opened once the type is switched to FileGDB.
        _aoWorkspaceType = EnumWorkspaceType.ScratchGDB
        _aoWorkspacePath = IO.Path.Combine(IO.Path.GetTempPath(), "GeODinXtn")
        _aoWorkspace = Nothing

        Hlp.HelpNamespace = GetResHelp()
        ' The document state starts at goxtnDSNull. Only Load moves it to Loaded, and OnOpenDoc
        ' requires Loaded.
        _DocState = goxtnDocState.goxtnDSNull
        _OpenDoc = False
        INI = GeODinConfiguration.GetGeODinConfiguration()

        ' The module global and the shared field both point at this instance, so shared members
        ' and other modules reach it without a lookup.
        GeODinModule.gGeODin = Me
        GeODinExtension.sGeODinExtension = Me
    End Sub

#End Region

#Region " Member und Eigenschaften der Klasse XtnClass "

#Region " Öffentliche Schnittstelle von GeODinXtnClass "

    ''' <summary>
    ''' Lädt Einstellungen in Abhängigkeit von der Installation 
    ''' </summary>
    Private Sub LoadSettings()
        Dim SettingValueName As String = Nothing
        Dim Value As Object = Nothing
        Dim SubKeyList() As String = {}

        ' Reads the values under the extension's key in HKEY_CURRENT_USER. "sCulture" or
        ' "Language" sets the culture when it is not empty, "Build" is accepted silently, and any
        ' other name is only logged.
        Dim SubKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\GeODin-System\Extension\ArcGeODin")

        If SubKey Is Nothing Then
            Log.Warning("LoadSettings:: RegistryKey Software\GeODin-System\Extension\ArcGeODin nicht gefunden!")

        Else
            Log.Information("LoadSettings:: RegistryKey Software\GeODin-System\Extension\ArcGeODin wird geladen...")
            SubKeyList = SubKey.GetValueNames()


            Try
            For Each SettingValueName In SubKey.GetValueNames()
                Value = SubKey.GetValue(SettingValueName)
                ' Names are compared upper-cased. With Option Compare Text the Case match is
                ' case-insensitive anyway, so "language" and "LANGUAGE" both match.
                Select Case SettingValueName.ToUpper()
                    Case "sCulture".ToUpper, "Language".ToUpper
                        Log.Information("LoadSettings:: RegistryKey " & SettingValueName & " = " & CStr(Value))
                        If CStr(Value) <> "" Then
                            ' An unknown culture name throws here. The Finally still closes the
                            ' key, and the exception leaves the method.
                            _CurrentCulture = New System.Globalization.CultureInfo(CStr(Value))
                        End If
                    Case "Build".ToUpper

                    Case Else
                        Log.Information("LoadSettings:: RegistryKey " & SettingValueName & " wird ignoriert!")
                End Select
            Next SettingValueName
            Finally
            SubKey.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Speichert Einstellungen in Abhängigkeit von der Installation 
    ''' </summary>
    Private Sub SaveSettings()
        Dim ProgKey As RegistryKey = Nothing
        Dim SubKeyList() As String = {}
        Try
            ' Opens the key for writing, creating it when missing. It then writes the two-letter
            ' language of the current culture, for example "de", and a TimeOut of 100. Any
            ' registry error is swallowed, and the key is closed in every case.
            ProgKey = Registry.CurrentUser.OpenSubKey("Software\GeODin-System\Extension\ArcGeODin", True)
            If ProgKey Is Nothing Then
                Log.Information("SaveSettings:: RegistryKey Software\GeODin-System\Extension\ArcGeODin wird erstellt!")
                ProgKey = Registry.CurrentUser.CreateSubKey("Software\GeODin-System\Extension\ArcGeODin")
            End If

            ProgKey.SetValue("Language", _CurrentCulture.TwoLetterISOLanguageName)
            ProgKey.SetValue("TimeOut", 100)

        Catch ex As Exception
        Finally
            If ProgKey IsNot Nothing Then
                ProgKey.Close()
            End If
        End Try

    End Sub

#End Region

#Region " Öffentliche Eigenschaften und Methoden der Erweiterungsklasse "


    ''' <summary>
    ''' Setzt einen Status Änderungen anzuzeigen
    ''' </summary>
    Public Sub SetDirty()
        ' Marks the ArcMap document as changed through the IDocumentDirty2 obtained in Startup, so
        ' the document is offered for saving and Save runs.
        _DocDirty2.SetDirty()
    End Sub

    ''' <summary>
    ''' Liedert einen Text zurück
    ''' </summary>
    Public Function GetResTerm(ByRef Name As String) As String
        ' Plain lookup in the current culture, with no formatting. The resource manager returns
        ' Nothing for an unknown name.
        Return _ResourceManager.GetString(Name, _CurrentCulture)
    End Function

    ''' <summary>
    ''' Liefert einen Text mit Platzhaltern zurück
    ''' </summary>
    Public Function GetResTerm(Name As String, ParamArray Params() As String) As String
        ' {0} is always a line break, and the caller's Params fill {1} onward.
        Dim sTerm As String = _ResourceManager.GetString(Name, _CurrentCulture)

        ' A missing or empty term comes back as "!!! Name !!!", so the gap shows in the interface
        ' instead of raising an error.
        If String.IsNullOrEmpty(sTerm) Then
            sTerm = "!!! " & Name & " !!!"

        Else
            Dim _PlaceholderParameters As New List(Of String)

            _PlaceholderParameters.Add(vbNewLine)
            _PlaceholderParameters.AddRange(Params)

            ' Pads the argument list up to index 12 with the literal text of each unused
            ' placeholder. A term that refers to more values than were passed then keeps those
            ' placeholders visible instead of throwing FormatException. Example: Params = {"A"}
            ' gives {line break, "A", "{2}" … "{12}"}, and "x{0}{1} {3}" becomes "x", a line
            ' break, then "A {3}". Placeholders above {12} still throw.
            For Ind As Integer = _PlaceholderParameters.Count To 12
                _PlaceholderParameters.Add("{" & Ind.ToString() & "}")
            Next
            sTerm = String.Format(sTerm, _PlaceholderParameters.ToArray())

        End If

        Return sTerm
    End Function

    Public Function GetResTerm(ExcVal As DCL.ExcCode, ParamArray Params() As String) As String

        ' Ok maps to an empty string. Any other code becomes the term "exc_" plus the enum member
        ' name, so member X reads term exc_X, with Params formatted as in the overload above.
        Select Case ExcVal
            Case DCL.ExcCode.Ok
                Return ""
            Case Else
                Dim sTermName As String = "exc_" & ExcVal.ToString
                Return GetResTerm(sTermName, Params)

        End Select

    End Function

    ''' <summary>
    ''' Liefert den Text für Fenstertitel 
    ''' </summary>
    Public Function GetResTitle(ByRef Name As String, Optional Wert As String = "") As String
        ' Fills {0} of the dlgTitle_Template term with Wert when it is not empty, otherwise with
        ' the term for Name. IIf evaluates both branches, so the Name term is looked up even when
        ' Wert is used.
        Return String.Format(GetResTerm(CStr("dlgTitle_Template")), IIf(Wert <> "", Wert, GetResTerm(Name)))
    End Function

    ''' <summary>
    ''' Same template, filled with the text of a ToolStripMenuItem sender, or with "???" for any
    ''' other sender.
    ''' </summary>
    Public Function getResCaption(ByRef sender As Object) As Object

        Dim tooltip_text As String
        If TypeOf sender Is ToolStripMenuItem Then
            Dim toolstripmenuitem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            tooltip_text = toolstripmenuitem.Text
        Else
            tooltip_text = "???"
        End If

        Return String.Format(GetResTerm(CStr("dlgTitle_Template")), tooltip_text)
    End Function

    ''' <summary>
    ''' Walks up from the assembly folder to the nearest ancestor named "bin", in any case, and
    ''' resolves the help file from the "sysHelpFile" resource there, or from the assembly's own
    ''' folder if there is no such folder.
    ''' </summary>
    Public Function GetResHelp() As String
        Dim aoExtensionFile As New FileInfo(Reflection.Assembly.GetExecutingAssembly().Location)
        Dim sDirName As String = aoExtensionFile.DirectoryName

        ' The comparison ignores case, so "Bin" matches too. At the drive root GetDirectoryName
        ' returns Nothing and the loop ends. Example: for C:\App\bin\x64\ext.dll the walk stops at
        ' C:\App\bin.
        While sDirName IsNot Nothing AndAlso Path.GetFileName(sDirName).ToLower() <> "bin".ToLower()
            sDirName = Path.GetDirectoryName(sDirName)
        End While
        If sDirName Is Nothing Then sDirName = aoExtensionFile.DirectoryName

        ' GetFullPath lets the sysHelpFile term hold a path relative to the folder found above.
        Return Path.GetFullPath(Path.Combine(sDirName, GetResTerm("sysHelpFile")))
    End Function

    ''' <summary>
    ''' Gibt das aktuelle Workspace zurück
    ''' </summary>
    Public Function GetWorkspace() As IWorkspace
        ' Same lazy open as the Workspace property, but without that property's extra catch.
        If _aoWorkspace Is Nothing Then
            OpenWorkspace()
        End If

        Return _aoWorkspace
    End Function

    ''' <summary>
    ''' Opens the temporary workspace 
    ''' </summary>
    Private Sub OpenWorkspace()
        Dim sFileName As String
        Dim sFilePath As String

        ' Does nothing while a workspace is held. Callers that want a new one must call
        ' CloseWorkspace first, as ReplaceWorkspace and OnOpenDoc do.
        If _aoWorkspace Is Nothing Then
            Try
                Select Case _aoWorkspaceType
                    Case EnumWorkspaceType.ScratchGDB
                        Const WorkspaceFactoryGUID As String = "D9652A31-6B85-480D-8637-91A7DBA2FE28"
                        Dim oScratchWorkspaceFactory As IScratchWorkspaceFactory2
                        ' The scratch factory is created from a fixed CLSID and makes a fresh
                        ' scratch workspace. _aoWorkspacePath is not read in this case.
                        oScratchWorkspaceFactory = CType(Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid(WorkspaceFactoryGUID))), FileGDBScratchWorkspaceFactory)

                        _aoWorkspace = oScratchWorkspaceFactory.CreateNewScratchWorkspace()

                    Case EnumWorkspaceType.FileGDB
                        Dim oWorkspaceFactory As IWorkspaceFactory2
                        Dim oType As Type

                        sFilePath = Path.GetDirectoryName(_aoWorkspacePath)
                        sFileName = Path.GetFileName(_aoWorkspacePath)

                        oType = Type.GetTypeFromProgID("esriDataSourcesGDB.FileGDBWorkspaceFactory")
                        oWorkspaceFactory = CType(Activator.CreateInstance(oType), IWorkspaceFactory2)

                        ' Opens an existing file geodatabase at _aoWorkspacePath. If opening
                        ' fails, control goes to the catch and the workspace stays Nothing.
                        _aoWorkspace = oWorkspaceFactory.OpenFromFile(_aoWorkspacePath, 0)
                End Select

                ' The path is replaced by the workspace's own PathName, so Save stores where the
                ' workspace really lives, in the scratch case too. Any other workspace type leaves
                ' _aoWorkspace at Nothing, and this line then throws into the catch.
                _aoWorkspacePath = _aoWorkspace.PathName

                Log.Information(String.Format("Using Workspace  {0}", _aoWorkspacePath))

            Catch ex As Exception
                ' Failures are only logged and never rethrown, so callers have to check the result
                ' for Nothing.
                Log.Critical("GeODinExtension.Workspace",
                             String.Format("{0,-15} {1}", "Fehlermeldung:", ex.Message),
                             String.Format("{0,-15} {1}", "Fehlerort:", ex.StackTrace))
            End Try
        Else
            Log.Information("GeODinExtension.OpenWorkspace:: Workspace existiert bereits/ist bereits geöffnet")

        End If
    End Sub

    ''' <summary>
    ''' Gibt das Workspace wieder frei
    ''' </summary>
    Private Sub CloseWorkspace()
        ' Only drops the reference. No COM release is made here.
        _aoWorkspace = Nothing
    End Sub

    ''' <summary>
    ''' Replaces the workspace of GeODinXtn
    ''' </summary>
    Private Sub ReplaceWorkspace()

        ' The old reference must be cleared first, or OpenWorkspace keeps it. The feature classes
        ' are rebound only after the new workspace is open.
        CloseWorkspace()
        OpenWorkspace()
        Try
            Databases.ReplaceFClasses()
        Catch ex As GoQueryUpdateException
            ' Query update errors from rebinding are shown to the user and not passed on. Other
            ' exceptions reach the caller.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxHelp, GeODinModule.gGeODin.GetResTitle(CStr("dlgTitel_Qry_GeomError")))
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new document and opens the most recent template document
    ''' </summary>
    Private Sub ReopenDocument(Optional ByVal aGeODinRoot As String = Nothing)
        ' Takes the last entry of the application's Templates list before NewDocument changes the
        ' document, then opens that entry. aGeODinRoot is not read.
        Dim lApplication As IApplication = GetApplication()
        Dim lTemlatesFile As ITemplates = lApplication.Templates
        Dim lNewDocument As String = lTemlatesFile.Item(lTemlatesFile.Count - 1)

        IsDirty()
        lApplication.NewDocument(False, Nothing)
        lApplication.OpenDocument(lNewDocument)
    End Sub

    ''' <summary>
    ''' Initializes the list of databases
    ''' </summary>
    Private Function InitializeDatabases(Optional aGeODinRoot As String = Nothing) As Integer
        Dim lDbs As GeODinDatabase.Collection = New GeODinDatabase.Collection
        Dim lDb As GeODinDatabase
        Dim lList As List(Of GeODinDatabase)

        '    creates a list of not-used databases
        lList = Databases.FindAll(Function(db As GeODinDatabase) _
                                    Not (db.State And GeODinDatabase.EnumState.DbsUsed) = GeODinDatabase.EnumState.DbsUsed)
        ' The first pass removes every database without the DbsUsed flag, and the second removes
        ' every database whose CanDrop is true. FindAll builds separate lists, so the collection
        ' is not changed while it is being enumerated.
        For Each lDb In lList
            '        drop them
            Databases.Remove(lDb)
        Next
        lList = Nothing
        lList = Databases.FindAll(Function(db As GeODinDatabase) db.CanDrop)
        For Each lDb In lList
            Databases.Remove(lDb)
        Next
        lList = Nothing

        '    recreate them
        For Each lTempDb As GeODinDatabase In Databases
            ' Each remaining database is matched by name in lDbs and overloaded with the match, or
            ' with Nothing when there is none. Matched entries leave lDbs, so the following loop
            ' adds only names not yet present.
            lDb = lDbs.Find(Function(db As GeODinDatabase) db.Name = lTempDb.Name)

            lTempDb.Overload(lDb)

            If (lDb IsNot Nothing) Then
                lDbs.Remove(lDb)
            End If
        Next

        '    add new known databases
        For Each lDb In lDbs
            Databases.Add(lDb)
        Next
        ' AutoOpen runs over the rebuilt collection, and the tree in the dockable window is
        ' redrawn when that window exists.
        Databases.AutoOpen()

        If Me.DockWin IsNot Nothing Then
            GeODinModule.gGeODin.DockWin.TVwDatabases_Refresh(1)
        End If
    End Function

    Friend Function GetMapView() As IActiveView
        ' Returns the activated view only when it is a map, that is a data view. For any other
        ' view the result is Nothing.
        Dim lMxDocument As IMxDocument = CType(Me.Application.Document, IMxDocument)
        Dim lActivView As IActiveView = lMxDocument.ActivatedView

        If TypeOf lActivView Is IMap Then

        Else
            lActivView = Nothing
        End If

        Return lActivView

    End Function

    ''' <summary>
    ''' Scale of the active map. It returns -1 when reading the scale fails and -2 when the active
    ''' view is not a map, so callers can tell both cases from a real scale.
    ''' </summary>
    Friend Function GetMapScale() As Double
        Dim lMxDocument As IMxDocument = CType(Me.Application.Document, IMxDocument)
        Dim lActivView As IActiveView = lMxDocument.ActivatedView
        Dim lScale As Double

        If TypeOf lActivView Is IMap Then
            Try
                Dim lMap As IMap = CType(lActivView, IMap)

                lScale = lMap.MapScale
            Catch ex As Exception
                lScale = -1D
            End Try

        Else
            lScale = -2D
        End If

        Return lScale

    End Function

    Friend Function GetQueryExtentMap(Optional aMessagesEnabled As Boolean = True) As IMap
        ' Returns the map for extent-based queries, or Nothing. A QryMinScale of zero or below
        ' turns the scale check off; otherwise the map is refused when its scale denominator
        ' exceeds QryMinScale. Example: with QryMinScale 50000, a map at 100000 gives a warning
        ' (when aMessagesEnabled) and Nothing, while a map at 25000 is returned.
        Dim mSettings As GeODinXtn.ocSettings = GeODinXtn.ocSettings.GetSelf
        Dim lMap As IMap

        lMap = GetMapView()

        If lMap Is Nothing Then
            lMap = Nothing
        Else
            If (0 < mSettings.QryMinScale) Then
                Try
                    Dim lScale As Double

                    lScale = lMap.MapScale

                    If (mSettings.QryMinScale < lMap.MapScale) Then

                        If aMessagesEnabled Then
                            MsgBox("MapScale greater then QueryMinScale" & vbNewLine &
                                   lMap.MapScale & " (MapScale) > (QueryMinScale) " & mSettings.QryMinScale,
                               MsgBoxStyle.Exclamation, "GeODin")
                        End If
                        lMap = Nothing
                    End If

                Catch ex As Exception

                    ' A failing MapScale read also yields Nothing, with its own message.
                    If aMessagesEnabled Then
                        MsgBox("MapScale is not available" & vbNewLine & " (QueryMinScale is 1 : " & mSettings.QryMinScale & ")",
                               MsgBoxStyle.Exclamation, "GeODin")
                    End If

                    lMap = Nothing

                End Try
            End If
        End If

        Return lMap

    End Function

#End Region

#Region " Member und Eigenschaften der Klasse GeODinXtnClass "

#Region " Ereignisse vom Typ 'goxtxReason' - EnumRaisedBy "

    ''' <summary>
    ''' Event raised by ArcMap application 
    ''' ExecuteCloseCmd via Shutdown(). 
    ''' </summary>
    Private Sub OnCloseDoc()
        ' The feature classes are dropped only while the extension is enabled. The workspace then
        ' always returns to a fresh scratch one, whatever type the closed document used. DoEvents
        ' lets pending window messages run before the close continues.
        If State = esriExtensionState.esriESEnabled Then
            Databases.FClassesDrop()

            CloseWorkspace()
            _aoWorkspaceType = EnumWorkspaceType.ScratchGDB
            OpenWorkspace()
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    '''  Class is initialized and event is activated
    ''' </summary>
    Private Sub OnInitialized()
        ' LoadCustomizations checks the application status itself, so nothing is added before
        ' initialization.
        LoadCustomizations()
    End Sub

    ''' <summary>
    '''  Event raised by ArcMap application
    ''' </summary>
    Private Sub OnOpenDoc()
        Dim oqme As GoQueryUpdateException = Nothing

        ' _OpenDoc stays True for the whole method and is cleared at the end. The main block runs
        ' only when the extension is enabled and Load has left the state at goxtnDSLoaded; when
        ' Load has not run, the block is skipped.
        _OpenDoc = True
        If (State = esriExtensionState.esriESEnabled) AndAlso (_DocState = goxtnDocState.goxtnDSLoaded) Then
            XtnBase.State.Activate("Furgo_GeODinXtn_OnOpenDocument")
            ' While the state is goxtnDSOnOpen, the shared OpenDoc property reads True.
            _DocState = goxtnDocState.goxtnDSOnOpen

            ' Reopens the workspace from the type and path that Load read from the document.
            CloseWorkspace()
            OpenWorkspace()

            GeODinModule.gGeODin.InitializeDatabases()
            Dim aoCursor As Object = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

            '     QueryExtent setpoint
            For Each lMapLyrRef As GeODinQuery.MapLyrReference In GeODinQuery.MapLyrReference.Collection()
                ' A layer reference whose DB_ID names no loaded database loses its layer
                ' extension. The others get their data source set again.
                Dim lDb As GeODinDatabase = Me._Databases.FindDatabase(lMapLyrRef.DB_ID)

                If lDb Is Nothing Then
                    lMapLyrRef.RemoveLayerExtension()
                Else
                    lMapLyrRef.SetDataSource()
                End If
            Next

            '     Datenstruktur updaten:
            '       Abschnitt ist notwendig, um die bestehenden Optionen zu akualisieren
            '       neue Optionen anzugleichen oder veraltete Optionen zu loeschen
            Dim lProcess As Process = Nothing
            Dim lHndActiveForm As IntPtr = IntPtr.Zero

            ' The external program is contacted only if some query with a feature class exists.
            ' The foreground window is saved first and restored below, because GeODinToTop brings
            ' the other program forward. Only on a 0 result from TryConnect is the collection told
            ' the connection state.
            If GeODinModule.gGeODin.Databases.ExistsComQryWithFClass Then
                lHndActiveForm = GeODinClass.GetForegroundWindow()

                If GeODinModule.gGeODin.App.TryConnect() = 0 Then
                    GeODinClass.GeODinToTop()
                    GeODinModule.gGeODin.Databases.OnGeODinCnnToggeld(GeODinModule.gGeODin.App.ComState)
                End If

            End If

            Try
                ' A query update error is kept and shown only after the state is final and the
                ' customizations are loaded, so the message box does not interrupt the opening.
                GeODinModule.gGeODin.Databases.Validate()

            Catch ex As GoQueryUpdateException
                oqme = ex

            End Try

            GeODinClass.SetForegroundWindow(lHndActiveForm)
            _DocState = goxtnDocState.goxtbDSOpened


            If Me.DockWin IsNot Nothing Then
                GeODinModule.gGeODin.DockWin.TVwDatabases_Refresh(1)
            End If
        End If
        _OpenDoc = False
        ' The customizations load on every call, even when the main block was skipped.
        LoadCustomizations()

        If oqme IsNot Nothing Then
            MsgBox(oqme.Message.Trim,
                   MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxHelp,
                   GeODinModule.gGeODin.GetResTitle(CStr("dlgTitel_Qry_GeomError")))
        End If

    End Sub

    ''' <summary>
    '''  Event raised by ArcMap application
    ''' </summary>
    Private Sub OnNewDoc()
        LoadCustomizations()
    End Sub

    ''' <summary>
    '''  Event raised by ArcMap application
    ''' </summary>
    Private Function OnBeforeCloseDoc() As Boolean
        ' Always returns False, so closing is never refused here.
        Dim lNotAccept As Boolean = False

        Return lNotAccept
    End Function

    ''' <summary>
    ''' ArcMap application event that is raised by certain
    ''' view drawing operations. 
    ''' </summary>
    Public Shared Sub OnViewRefreshed(ByVal aView As IActiveView,
                                      ByVal aPhase As esriViewDrawPhase,
                                      ByVal aData As Object,
                                      ByVal aEnvelope As ESRI.ArcGIS.Geometry.IEnvelope)
        ' The view is cast implicitly to IMap, and the method only writes a log entry.
        Dim lMap As IMap = aView

        GeODinModule.gGeODin.Log.Information("Running GeODinExtension.OnViewRefreshed()...", lMap.Name, aPhase.ToString())
    End Sub

    ''' <summary>
    ''' Called by OnBindingManagerEvent
    ''' </summary>
    Public Shared Sub OnItemAdded(aItem As Object)
        ' Writes the added item to the log.
        GeODinModule.gGeODin.Log.Information("Running GeODinExtension.OnItemAdded()...", aItem.ToString)

        Dim lMxd As IMxDocument = CType(GeODinModule.gGeODin.Application.Document, IMxDocument)
        Dim lMap As IMap = lMxd.FocusMap
    End Sub

    Private Sub LoadCustomizations()
        ' Runs only once the application reports itself initialized and the extension is enabled,
        ' so calls from early events do nothing.
        If (_AppStatus.Initialized) AndAlso (State = esriExtensionState.esriESEnabled) Then
            mnuXtnLayer.AddToLayerContextMenu(_aoApplication)
            GeODinCommandApp.Sync()
        End If
    End Sub

    Private Sub UnloadCustomizations()
        ' Unconditional. The State setter calls it whenever the result of a disable request is not
        ' enabled.
        mnuXtnLayer.RemoveFromLayerContextMenu(_aoApplication)
    End Sub

#End Region


#End Region

#End Region

#Region " Explizite Schnittstellenimplementierungen von Erweiterungskomponenten "

#Region " Schnittstellenimplementierungen von IExtension "

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.esriSystem.IExtension.Name
        Get
            ' Name by which ArcMap identifies the extension.
            Return "GeODinExtension"
        End Get
    End Property

    Public Sub Shutdown() Implements ESRI.ArcGIS.esriSystem.IExtension.Shutdown

        ' The order matters here. User settings are saved and the connection object is released
        ' before the temp folders are cleared, and the document-event and application references
        ' are dropped before the final XtnClass shutdown.
        ArcMapClassGeODin.GeODinXtn.ocSettings.SaveUserFile()

        GeODinObject.ReleaseGeODinObject()
        CleanTempPath()

        _DocEvents = Nothing
        _aoApplication = Nothing

        XtnClass.Shutdown()

    End Sub

#End Region

#Region " Schnittstellenimplementierungen von IExtension1 "

    Public Sub Startup(ByRef initializationData As Object) Implements ESRI.ArcGIS.esriSystem.IExtension.Startup
        Dim SetGes As GeODinXtn.ocSettings

        ' XtnClass startup and logging always run. Everything else needs an ArcMap application;
        ' otherwise fields such as _Databases stay Nothing.
        XtnClass.Startup()
        NLog.Info("GeODinXtn Startup")

        '  Konstruktor gibt Einstellungen zurück
        SetGes = GeODinXtn.ocSettings.GetSelf

        Log.Information("Extension startup")

        '  Link between extension class and application
        If TypeOf initializationData Is IMxApplication Then

            ' The application reference is set first, because the status, document events and
            ' dirty flag are all taken from it.
            INI.GeODinAFolder = SetGes.XtnGeODinAF
            _aoApplication = CType(initializationData, IApplication)
            _AppStatus = TryCast(_aoApplication, IApplicationStatus)
            _DocEvents = CType(_aoApplication.Document, MxDocument)
            _DocDirty2 = CType(_aoApplication.Document, IDocumentDirty2)

            '   Persistance Stream (Open/Save document)
            _PropSet = New PropertySetClass()
            ' A fresh property set holding the running version and zero used databases. Load
            ' replaces its contents when a document brings stored data.
            _PropSet.SetProperty("Version", GeODinXtn.ocSettings.AppVersion)
            _PropSet.SetProperty("DBsUsed", 0)
            _Persist = CType(_PropSet, IPersistStream)

            '   Document Events
            SinkEvents()

            ' real current values
            _Databases = New GeODinDatabase.Collection
            ' The collection exists before any Load, which drops and refills it.
            _Databases.AutoOpen()

            ' Spracheinstellungen ausführen
            _CurrentCulture = New Globalization.CultureInfo(SetGes.XtnLanguage)

            Call GeODinFrmProperty.GetDockableWindow(_aoApplication)

            ' App must exist before Load meets a "RootDir" entry, because that entry calls
            ' App.ComObjectReset.
            App = New ArcMapClassGeODin.GeODinObject

        End If

    End Sub

    Public ReadOnly Property Description() As String Implements ESRI.ArcGIS.esriSystem.IExtensionConfig.Description
        Get
            Dim lDesc As String = ""

            ' {0} marks each line break, and String.Format replaces the markers with vbNewLine
            ' after the pieces are joined.
            lDesc &= GetLicenceInfo() & "{0}{0}"
            lDesc &= "Copyright ©2012-2018 Example Geodata Services{0}{0}"
            lDesc &= "Provides tools for access to GeODin database and{0}functions of GeODin"
            Return String.Format(lDesc, vbNewLine, My.Application.Info.Version.ToString)

        End Get
    End Property


    Public ReadOnly Property ProductName() As String Implements ESRI.ArcGIS.esriSystem.IExtensionConfig.ProductName
        Get
            Return "GeODin Extension"
        End Get
    End Property

#End Region

#Region " Schnittstellenimplementierungen von IExtensionConfig "

    Public Property State() As esriExtensionState Implements ESRI.ArcGIS.esriSystem.IExtensionConfig.State
        Get
            Return _EnableState
        End Get

        Set(ByVal value As esriExtensionState)
            ' Assigning the current value again returns at once, except while _EnableState still
            ' holds 0, its value before any assignment. The first assignment therefore always
            ' runs.
            If ((_EnableState <> 0) And (value = _EnableState)) Then Return

            Select Case value
                Case esriExtensionState.esriESEnabled

                    ' Enabling from esriESUnavailable throws a COMException instead of changing
                    ' the state.
                    If _EnableState = esriExtensionState.esriESUnavailable Then
                        Throw (New COMException("Cannot enable extension"))

                    End If

                    ' StateCheck returns the requested state, so enabling always succeeds here and
                    ' runs OnOpenDoc. That call finishes a document that was loaded while the
                    ' extension was disabled.
                    _EnableState = StateCheck(True)

                    If _EnableState = esriExtensionState.esriESEnabled Then
                        OnOpenDoc()
                    End If

                Case esriExtensionState.esriESDisabled

                    ' The layer context menu is removed whenever the resulting state is not
                    ' enabled.
                    Dim lState As esriExtensionState = StateCheck(False)

                    If _EnableState <> lState Then _EnableState = lState
                    If _EnableState <> esriExtensionState.esriESEnabled Then
                        UnloadCustomizations()

                    End If

            End Select

        End Set

    End Property

#End Region
#Region " Schnittstellenimplementierungen von IPersistStream "

    ''' <summary>
    ''' Holds Version, DBsUsed, WSType, WSName and RootDir. Its own IPersistStream, _Persist, writes
    ''' and reads it at the head of the extension's stream data.
    ''' </summary>
    Dim _PropSet As IPropertySet

    ''' <summary>
    ''' Maps the request directly to Enabled or Disabled. No further check is made.
    ''' </summary>
    Private Function StateCheck(ByVal requestEnable As Boolean) As esriExtensionState
        If requestEnable Then
            Return esriExtensionState.esriESEnabled
        Else
            Return esriExtensionState.esriESDisabled
        End If
    End Function

    Public Sub GetSizeMax(ByRef pcbSize As _ULARGE_INTEGER) Implements ESRI.ArcGIS.esriSystem.IPersistStream.GetSizeMax
        ' Delegates to the property set's size.
        _Persist.GetSizeMax(pcbSize)
    End Sub

    Public Sub GetClassID(ByRef pClassID As System.Guid) Implements ESRI.ArcGIS.esriSystem.IPersistStream.GetClassID
        ' Reports the GUID from the class attributes, so ArcMap creates this class again to read
        ' the stream.
        pClassID = Me.GetType.GUID
    End Sub

#End Region

#Region " Internal interface implementation of class 'GeODinXtnApplication' "

    Public Sub GetClassID1(ByRef pClassID As System.Guid)
        pClassID = Me.GetType.GUID
    End Sub

    ''' <summary>
    ''' Reads what Save wrote, in the same order: the property set first, then one database record
    ''' per used database.
    ''' </summary>
    Public Sub Load(ByVal pstm As IStream) Implements ESRI.ArcGIS.esriSystem.IPersistStream.Load

        Dim lWsName As String = "", lRootDir As String = ""
        Dim lIdx As Integer
        Dim lCount As Integer
        Dim laFields As Object = Nothing
        Dim laValues As Object = Nothing
        Dim lNames() As String
        Dim lValues() As Object

        ' The state moves to OnLoad now and to Loaded at the end. OnOpenDoc acts only on Loaded.
        _OpenDoc = True
        _DocState = goxtnDocState.goxtnDSOnLoad

        ' Existing databases are dropped, so only those read from the stream remain.
        _Databases.DropAll()
        _Persist.Load(pstm)
        _PropSet.GetAllProperties(laFields, laValues)

        lNames = DirectCast(laFields, String())
        lValues = DirectCast(laValues, Object())

        ' Each known property is applied in its own Try, so a bad value skips only that entry.
        ' Unknown names are ignored.
        For lIdx = 0 To lNames.Length - 1
            Try
                Select Case lNames(lIdx)
                    Case "WSType" : _aoWorkspaceType = CType(_PropSet.GetProperty("WSType"), EnumWorkspaceType)
                    Case "WSName"
                        lWsName = _PropSet.GetProperty("WSName")
                        ' A stored path may be relative to the template folder, and
                        ' CreateAbsolutePath resolves it. Example: "..\ws.gdb" with the template
                        ' in C:\Maps gives C:\ws.gdb.
                        _aoWorkspacePath = CreateAbsolutePath(lWsName)

                    Case "RootDir"
                        lRootDir = _PropSet.GetProperty("RootDir")
                        INI.GeODinAFolder = CreateAbsolutePath(lRootDir)
                        ' A changed application folder resets the connection object with the
                        ' altered configuration.
                        App.ComObjectReset(INI.GeODinIniAltered)

                    Case "DBsUsed" : lCount = _PropSet.GetProperty("DBsUsed")
                End Select
            Catch ex As Exception

            End Try
        Next

        ' lCount stays 0 when DBsUsed is missing, and then no database records are read. The count
        ' has to equal what Save wrote, or the later reads start at the wrong stream position.
        For lIdx = 1 To lCount
            _Databases.Add(GeODinDatabase.Load(pstm))
        Next

        _DocState = goxtnDocState.goxtnDSLoaded

    End Sub

#End Region

#Region " Schnittstellenimplementierungen von _GeODinExtension "

    Public Sub IsDirty() Implements ESRI.ArcGIS.esriSystem.IPersistStream.IsDirty

        ' Delegates to the property set's IsDirty.
        Call _Persist.IsDirty()
    End Sub

    Public Sub Save(ByVal pstm As IStream, ByVal fClearDirty As Integer) Implements ESRI.ArcGIS.esriSystem.IPersistStream.Save
        ' The used-database count, workspace type and both paths go into the property set first.
        ' The paths are relative when the document uses relative paths. The property set is
        ' written next, then each database flagged DbsUsed. CountUsed has to agree with the number
        ' of records this loop writes, because Load reads exactly that many.
        _PropSet.SetProperty("DBsUsed", _Databases.CountUsed)
        _PropSet.SetProperty("WSType", _aoWorkspaceType)
        _PropSet.SetProperty("WSName", Me.CreateRelativePath(_aoWorkspacePath, _aoWorkspacePath))
        _PropSet.SetProperty("RootDir", Me.CreateRelativePath(INI.GeODinAFolder, INI.GeODinAFolder))

        Call _Persist.Save(pstm, fClearDirty)

        For Each lDb As GeODinDatabase In _Databases
            If (lDb.State And GeODinDatabase.EnumState.DbsUsed) = GeODinDatabase.EnumState.DbsUsed Then
                lDb.Save(pstm, fClearDirty)
            End If
        Next

    End Sub

#End Region

#Region " Pfadfunktionen "
    ''' <summary>
    ''' Relative Path aPath refering from aExceptionPath?
    ''' </summary>
    Private Function CreateRelativePath(ByVal aPath As String, Optional ByVal aExceptionPath As String = Nothing) As String
        ' Returns aPath without its trailing separator, made relative through
        ' WinFunction.GetRelativePath to the folder of the last Templates entry when the document
        ' uses relative paths. Any failure, including GetAttr on a path that does not exist,
        ' returns aExceptionPath instead; Save passes the same path there.
        Dim lMxdRelativPath As Boolean
        Dim lRootDir As String
        Dim lAttr As FileAttribute
        Dim lTemlatesFile As ITemplates, lMxdDocument As String

        Try
            lAttr = FileSystem.GetAttr(aPath)
            lRootDir = aPath.TrimEnd(Path.DirectorySeparatorChar)
            lMxdRelativPath = TryCast(Application.Document, IMxDocument).RelativePaths
            lTemlatesFile = Application.Templates
            lMxdDocument = lTemlatesFile.Item(lTemlatesFile.Count - 1)
            lMxdDocument = Path.GetDirectoryName(lMxdDocument)

            If lMxdRelativPath And (Not String.IsNullOrEmpty(aPath)) Then
                lRootDir = WinFunction.GetRelativePath(lMxdDocument, lRootDir, lRootDir)

            End If

        Catch ex As Exception
            lRootDir = aExceptionPath

        End Try

        Return lRootDir

    End Function

    Private Function CreateAbsolutePath(ByVal aPath As String) As String
        Dim AbsolutePath As String, CurrentDir As String

        ' The path is resolved against the folder of the last Templates entry by switching the
        ' process's current directory around GetFullPath. The original directory is restored after
        ' the Try, on failure as well. An empty path or any error returns aPath unchanged.
        ' Example: "..\data\ws.gdb" with template C:\Maps\base.mxt gives C:\data\ws.gdb, and an
        ' absolute path comes back as it is.
        CurrentDir = Environment.CurrentDirectory
        Try
            Dim lMxdName As String
            Dim lTemlatesFile As ITemplates

            If String.IsNullOrEmpty(aPath) Then
                Throw (New ArgumentNullException("aPath"))
            End If

            lTemlatesFile = Application.Templates
            lMxdName = lTemlatesFile.Item(lTemlatesFile.Count - 1)
            lMxdName = Path.GetDirectoryName(lMxdName)
            Environment.CurrentDirectory = lMxdName
            AbsolutePath = Path.GetFullPath(aPath)

        Catch ex As Exception
            AbsolutePath = aPath

        End Try
        Environment.CurrentDirectory = CurrentDir

        Return AbsolutePath

    End Function
#End Region

#Region " Member der Schnittstelle von IGeODinPresentable "

    ''' <summary>
    ''' Gibt die PrjID des aktuellen Kontexts der Objektinstanz zurück
    ''' </summary>
    Public ReadOnly Property PrjID() As String Implements IGeODinTreeNode.PrjID
        Get
            ' As a tree node the extension stands for the databases root, not a project. PrjID is
            ' therefore empty, and Database and QrySubTrees are Nothing.
            Return ""
        End Get

    End Property

    Public ReadOnly Property Label() As String Implements IGeODinTreeNode.Label
        Get
            ' Label text is the resource term dbsTNodeAdd in the current culture.
            Return GeODinModule.gGeODin.GetResTerm("dbsTNodeAdd")
        End Get

    End Property

    Public ReadOnly Property Database() As GeODinDatabase Implements IGeODinTreeNode.Database
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property QrySubTrees() As System.Collections.Generic.IList(Of GeODinQuery.EnumDesc) Implements IGeODinTreeNode.QrySubTrees
        Get
            Return Nothing
        End Get
    End Property

    Public Sub ShowFrmProperty() Implements IGeODinTreeNode.ShowFrmProperty
        ' Opens the property form on a new Settings snapshot of this instance.
        Call GeODinModule.gGeODin.FrmProp.ShowPropSet(New GeODinExtension.Settings(GeODinModule.gGeODin))

    End Sub

    Public Sub OnAppSelectLocation() Implements IGeODinTreeNode.OnAppSelectLocation


    End Sub

    Public Function GetNode() As TreeNode Implements IGeODinTreeNode.GetNode

        ' Builds the root node (image 6) with one child for adding a database (image 7). Name
        ' holds each node's resource key and Tag its image enum value. Both nodes take their
        ' context menus from the dockable window, which must already exist.
        Dim lImage As Integer = 7
        Dim lNewNode As New TreeNode(Me.Label, lImage, lImage)
        Dim lRootNode As TreeNode

        lNewNode.Name = "dbsTNodeAdd"
        lNewNode.Tag = ImgGeODin_16.DatabaseAdd
        lNewNode.ContextMenuStrip = GeODinModule.gGeODin.DockWin.ConMenDatabaseAdd

        lImage = 6
        lRootNode = New TreeNode(GeODinModule.gGeODin.GetResTerm("dbsTNodeRoot"), lImage, lImage)
        lRootNode.Name = "dbsTNodeRoot"
        lRootNode.Tag = ImgGeODin_16.Databases
        lRootNode.ContextMenuStrip = GeODinModule.gGeODin.DockWin.ConMenDatabaseRoot
        lRootNode.Nodes.Add(lNewNode)

        Return lRootNode

    End Function

    Public Function OnExpand(ByRef Node As System.Windows.Forms.TreeNode) As Integer Implements IGeODinTreeNode.OnBeforeExpand

        ' Returns 0 and adds no children.
        Return 0
    End Function

    Public Sub OnClick(ByRef Node As System.Windows.Forms.TreeNode) Implements IGeODinTreeNode.OnClick

    End Sub

    Public Sub OnDoubleClick(ByRef Node As System.Windows.Forms.TreeNode) Implements IGeODinTreeNode.OnDoubleClick


    End Sub


#End Region

#Region " Member der Schnittstelle von IGeODinDockableWindow "

    ''' <summary>
    ''' Win32 GetWindowRect fills four integers in the order left, top, right, bottom, here into a
    ''' System.Drawing.Rectangle.
    ''' </summary>
    Private Declare Function GetWindowRect Lib "user32" (ByVal hWnd As IntPtr, ByRef lWndRect As Rectangle) As Integer


#End Region

#Region " Member der Schnittstelle von IGeODinDockableWindow "

    ''' <summary>
    ''' Screen rectangle of the active view's window. Given the field order, X and Y hold left and
    ''' top, and Width and Height hold the right and bottom coordinates, not the size.
    ''' </summary>
    Public Function GetActiveViewRectangle() As Rectangle


        Dim lMxDocument As IMxDocument

        lMxDocument = CType(_aoApplication.Document, IMxDocument)

        Dim lActivView As IActiveView = lMxDocument.ActiveView
        Dim lWndRect As Rectangle

        GetWindowRect(CType(lActivView.ScreenDisplay.hWnd, IntPtr), lWndRect)

        Return lWndRect
    End Function

#End Region

#End Region


#Region " PropertySet für die Eigenschaften "
    Public Class PropName

        Public Sub New()

        End Sub
    End Class


    Partial Public Class Settings
        Implements TELVIRIX.CPropertyUI.ICPropertySet

#Region "UserSettings"

        ''' <summary>
        ''' Settings works on copies, the Obj fields, of extension and user settings for a property
        ''' grid. Edits change only these copies until Apply writes them back. Language is a
        ''' two-letter code that Apply turns into a new CultureInfo.
        ''' </summary>
        <CategoryAttribute("Current User"), _
       DescriptionAttribute("Language of GeODin-Extension user interface")> _
        Public Property Language As String
            Get
                Return ObjLanguage
            End Get

            Set(ByVal value As String)
                ObjLanguage = value
            End Set
        End Property

        ''' <summary>
        ''' Specifies timeout for connecting the extention to the main program GeODin
        ''' </summary>
        <CategoryAttribute("Current User"),
         DisplayName("TimeOut"),
         DescriptionAttribute("TimeOut for GeODin Connecting")>
        Public Property TimeOut As Integer
            Get
                ' Refresh copies this value from App.ComTimeOut, and Apply writes it to the
                ' settings' ComTimeOut.
                Return ObjTimeOut
            End Get
            Set(ByVal value As Integer)
                ObjTimeOut = value
            End Set
        End Property
#End Region
#Region "XtnSetting"

        <CategoryAttribute("Presettings for queries"),
         DescriptionAttribute("Default Type of Query Extent"),
         DisplayName("Query Extent Type")>
        Public Property QryExtent As oxModul.geodinQueryExtentType4Xtn
            Get
                ' Extent type taken from the settings' QryExtentType and written back there by
                ' Apply.
                Return ObjQryExtent
            End Get

            Set(ByVal value As oxModul.geodinQueryExtentType4Xtn)
                ObjQryExtent = value
            End Set
        End Property

        ''' <summary>
        ''' Current Min Scale for updating queries
        ''' </summary>
        <DescriptionAttribute("Current Min Scale for updating queries"),
         DisplayName("Query MinScale"),
         CategoryAttribute("Presettings for queries")>
        Public Property QryMinScale As Double
            Get
                Return ObjQryMinScale
            End Get
            Set(ByVal value As Double)
                ' Stored as an absolute value, so -25000 becomes 25000. A value of 0 turns the
                ' scale check in GetQueryExtentMap off.
                ObjQryMinScale = Abs(value)
            End Set
        End Property

        ''' <summary>
        ''' If the result of a query contains more than MaxRows, a warning is shown. (If MaxRows is  0, a warning is never shown.)
        ''' </summary>
        <DescriptionAttribute("If the result of a query contains more than MaxRows, a warning is shown. (If MaxRows is  0, a warning is never shown.)"),
         DisplayName("Query MaxRows"),
         CategoryAttribute("Presettings for queries"),
         BrowsableAttribute(False)>
        Public Property QryMaxRows As Double
            Get
                Return ObjQryMaxRows
            End Get
            Set(ByVal value As Double)
                ' Hidden from the grid. CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes
                ' 4, and negative input changes sign first.
                ObjQryMaxRows = CInt(Abs(value))
            End Set
        End Property

        <CategoryAttribute("Presettings"),
         DescriptionAttribute("The user who saved the current presettings"),
         DisplayName("User")>
        ReadOnly Property SavUser() As String
            Get
                ' Read live from the settings each time; these preset properties are not
                ' snapshotted.
                Return GeODinXtn.ocSettings.GetProperty("savUser")
            End Get
        End Property
        <CategoryAttribute("Presettings"),
         DescriptionAttribute("The date on which the current presettings were  saved"),
         DisplayName("Date")>
        ReadOnly Property SavDate() As Date
            Get
                Return GeODinXtn.ocSettings.GetProperty("savDate")
            End Get
        End Property
        <CategoryAttribute("Presettings"),
         DescriptionAttribute("The apllication from which the current presettings were saved"),
         DisplayName("Info")>
        ReadOnly Property SavInfo() As String
            Get
                Return GeODinXtn.ocSettings.GetProperty("savInfo")
            End Get
        End Property
        <CategoryAttribute("Presettings"),
         DescriptionAttribute("The file from which the current presettings were loaded"),
         DisplayName("File")>
        ReadOnly Property SavFile() As String
            Get
                ' No configuration file means the values came from the user's own settings.
                If String.IsNullOrEmpty(mCfg.ConfFile) Then
                    Return "<User Settings>"
                Else
                    Return mCfg.ConfFile
                End If
            End Get
        End Property

        <CategoryAttribute("Presettings for databases"),
         DescriptionAttribute("Default ESRI Spatial Reference for Queries"),
         DisplayName("Spatial Reference"),
         TypeConverterAttribute(GetType(FgSpatialReferenceConverter)),
         EditorAttribute(GetType(FgSpatialReferenceEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
            Get
                ' Edited through its own converter and editor. OnPropertyValueChanged compares old
                ' and new by content.
                Return _SpatialReference
            End Get
            Set(ByVal value As ESRI.ArcGIS.Geometry.ISpatialReference)
                _SpatialReference = value
            End Set
        End Property

        <BrowsableAttribute(False)>
        Public Property HasSpatialReference As Boolean
            Get
                ' Always True; assignments are ignored.
                Return True
            End Get
            Set(ByVal value As Boolean)

            End Set
        End Property

#End Region

#Region "Document-Settings"

        <CategoryAttribute("MxDocument"),
         DescriptionAttribute("Typ of temporary GeODin-Extension Workspace"),
         DisplayName("ArcGIS Workspace")>
        Public Property MxdWsTyp As EnumWorkspaceType
            Get
                ' Changing it in the grid runs OnPropertyValueChanged, which sets the matching
                ' workspace path.
                Return ObjWsTyp
            End Get
            Set(value As EnumWorkspaceType)
                ObjWsTyp = value
            End Set
        End Property

        <CategoryAttribute("MxDocument"),
         DisplayName("ArcGIS Workspace Path"),
         DescriptionAttribute("Full Path of temporary GeODin-Extension Workspace")>
        ReadOnly Property MxdWsPath As String
            Get
                ' Read-only in the grid. Only OnPropertyValueChanged and Apply change ObjWsPath.
                Return ObjWsPath
            End Get
        End Property

        <CategoryAttribute("MxDocument"),
         DisplayName("GeODin-AF"),
         TypeConverterAttribute(),
         EditorAttribute(GetType(OcGeODinRootEditor), GetType(System.Drawing.Design.UITypeEditor)),
         DescriptionAttribute("Full Path of GeODin Application Folder")>
        Public Property MxdFullAF As String
            Get
                ' Set through its editor. OnPropertyValueChanged checks it with AcceptGeODinRoot
                ' before it is stored.
                Return ObjFullAF
            End Get
            Set(ByVal value As String)
                ObjFullAF = value
            End Set
        End Property


        <CategoryAttribute("MxDocument"),
         DescriptionAttribute("MX Document was saved by this GeODin GIS Extension version"),
         TypeConverterAttribute(),
         DisplayName("Saved by version")>
        ReadOnly Property MxdSavedVersion() As String
            Get
                ' Version text that the document was saved with, from SavedVersion.
                Return _ObjTag.SavedVersion
            End Get
        End Property

        <CategoryAttribute("GeODin"),
         DescriptionAttribute("State of GeODin-Software")>
        ReadOnly Property State As String
            Get
                ' Read live from App on each access, unlike the Obj copies.
                Return _ObjTag.App.ComState.ToString
            End Get
        End Property

        <CategoryAttribute("GeODin"),
         BrowsableAttribute(False),
         DescriptionAttribute("Current Build of GeODin-Software")>
        ReadOnly Property Build As String
            Get
                Return _ObjTag.App.RegBuild
            End Get
        End Property


        <CategoryAttribute("GeODin"),
         DescriptionAttribute("Current Application Folder of running GeODin-Software")>
        ReadOnly Property RootDir() As String
            Get
                Return _ObjTag.App.RegRootDir
            End Get
        End Property


        <CategoryAttribute("GeODin"),
         DescriptionAttribute("Current Licence Info of running GeODin-Software")>
        ReadOnly Property Licence() As GeODin.ocLicence
            Get
                Return _ObjTag.App.ComLicInf
            End Get
        End Property
#End Region

        Public Sub New(ByRef aFromObjcet As GeODinExtension)
            ' mXtn and _ObjTag both refer to the given extension. Refresh fills the copies at
            ' once, so a new snapshot starts unchanged.
            mXtn = aFromObjcet
            mCfg = GeODinXtn.ocSettings.GetSelf()
            _ObjTag = aFromObjcet
            Refresh()
        End Sub

        <BrowsableAttribute(True)>
        Public ReadOnly Property IsChanged As Boolean Implements TELVIRIX.CPropertyUI.ICPropertySet.IsChanged
            Get
                ' Set by OnPropertyValueChanged and cleared by Refresh and Apply.
                Return _IsChanged
            End Get
        End Property

        <BrowsableAttribute(False)>
        Public ReadOnly Property ObjTag As Object Implements TELVIRIX.CPropertyUI.ICPropertySet.ObjTag
            Get
                Return _ObjTag
            End Get
        End Property

        <BrowsableAttribute(False)>
        Public ReadOnly Property ObjTitle As String Implements TELVIRIX.CPropertyUI.ICPropertySet.ObjTitle
            Get
                ' Title built from dlgTitle_Template and the term xtnPropTitle.
                Return GeODinModule.gGeODin.GetResTitle("xtnPropTitle")
            End Get
        End Property

        <BrowsableAttribute(False)>
        Public ReadOnly Property HlpKeyword As String Implements TELVIRIX.CPropertyUI.ICPropertySet.HlpKeyword
            Get
                Return ""
            End Get
        End Property

        Public Sub Refresh() Implements TELVIRIX.CPropertyUI.ICPropertySet.Refresh
            ' Copies the current values from the extension, the settings and App into the Obj
            ' fields and clears _IsChanged. Grid edits made since the last Refresh are lost.
            ObjLanguage = _ObjTag.CurrentCulture.TwoLetterISOLanguageName
            ObjTimeOut = _ObjTag.App.ComTimeOut
            ObjQryMinScale = mCfg.QryMinScale
            ObjQryExtent = mCfg.QryExtentType
            SpatialReference = mCfg.SpatialReference
            ObjQryMaxRows = _ObjTag._QryMaxRows
            ObjWsTyp = _ObjTag._aoWorkspaceType
            ObjWsPath = _ObjTag._aoWorkspacePath
            ObjFullAF = _ObjTag.INI.GeODinAFolder
            _IsChanged = False
        End Sub

        Public Sub Apply() Implements TELVIRIX.CPropertyUI.ICPropertySet.Apply
            Dim lMxDocument As IMxDocument
            Dim oqme As GoQueryUpdateException = Nothing

            ' Only values that differ from the current ones are written back, so an unchanged grid
            ' writes nothing apart from the spatial reference.
            If ObjLanguage <> _ObjTag.CurrentCulture.TwoLetterISOLanguageName Then
                _ObjTag._CurrentCulture = New System.Globalization.CultureInfo(ObjLanguage)
                mCfg.XtnLanguage = ObjLanguage
            End If
            If ObjTimeOut <> mCfg.ComTimeOut Then
                mCfg.ComTimeOut = ObjTimeOut
            End If
            If ObjQryMinScale <> mCfg.QryMinScale Then
                mCfg.QryMinScale = ObjQryMinScale
            End If
            If ObjQryExtent <> mCfg.QryExtentType Then
                mCfg.QryExtentType = ObjQryExtent
            End If
            mCfg.SpatialReference = SpatialReference

            ' The path is compared without regard to case. Any change marks the document dirty and
            ' swaps the workspace, and ObjWsPath then takes the path of the workspace actually
            ' opened, for example a new scratch location.
            If Not (ObjWsTyp = _ObjTag._aoWorkspaceType) Or Not (ObjWsPath.ToLower() = _ObjTag._aoWorkspacePath.ToLower()) Then
                _ObjTag._aoWorkspaceType = ObjWsTyp
                _ObjTag._aoWorkspacePath = ObjWsPath
                _ObjTag.SetDirty()
                Try
                    _ObjTag.ReplaceWorkspace()
                Catch ex As GoQueryUpdateException
                    oqme = ex
                End Try
                ObjWsPath = _ObjTag._aoWorkspacePath
            End If

            ' A new application folder marks the document dirty, rebuilds and validates the
            ' databases, and redraws the table of contents and the active view.
            If ObjFullAF.ToLower() <> _ObjTag.INI.GeODinAFolder.ToLower() Then
                _ObjTag.INI.GeODinAFolder = ObjFullAF
                _ObjTag.SetDirty()
                _ObjTag.InitializeDatabases()
                Try
                    _ObjTag.Databases.Validate()
                Catch ex As GoQueryUpdateException
                    oqme = ex
                End Try
                lMxDocument = CType(_ObjTag.Application.Document, IMxDocument)
                lMxDocument.UpdateContents()
                lMxDocument.ActiveView.Refresh()
            End If

            _IsChanged = False

            ' Only the last caught query update error is shown, and only after everything has been
            ' applied.
            If oqme IsNot Nothing Then
                MsgBox(oqme.Message.Trim,
                       MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxHelp,
                       GeODinModule.gGeODin.GetResTitle(CStr("dlgTitel_Qry_GeomError")))
            End If
        End Sub

        Public Sub OnPropertyValueChanged(s As Object, e As System.Windows.Forms.PropertyValueChangedEventArgs) Implements TELVIRIX.CPropertyUI.ICPropertySet.OnPropertyValueChanged
            Dim lChanged As Boolean
            Dim lValue As String

            Try
                ' Grid edits are matched by their DisplayName label. Each case decides lChanged
                ' and may replace the stored value. Any exception is swallowed, which leaves
                ' _IsChanged as it was.
                Select Case e.ChangedItem.Label
                    Case "Spatial Reference"
                        lChanged = Not TELVIRIX.telvirixCommon.CompareSpatialReferences(CType(e.OldValue, ESRI.ArcGIS.Geometry.ISpatialReference),
                                                                            CType(e.ChangedItem.Value, ESRI.ArcGIS.Geometry.ISpatialReference))

                    Case "ArcGIS Workspace"
                        ' Value 0 asks Execute for a path, and a Nothing result restores the old
                        ' path and type. Value 1 stores the text "<temp WorkspacePath>", and any
                        ' other value an empty path. lChanged is True only when the path text
                        ' differs.
                        Select Case CInt(e.ChangedItem.Value)
                            Case 0
                                lValue = Execute(ObjWsPath)
                                If lValue Is Nothing Then
                                    lValue = ObjWsPath
                                    ObjWsTyp = CType(e.OldValue, EnumWorkspaceType)
                                End If
                            Case 1
                                lValue = "<temp WorkspacePath>"
                            Case Else
                                lValue = ""
                        End Select
                        lChanged = Not (ObjWsPath = lValue)
                        ObjWsPath = lValue

                    Case "GeODin-AF"
                        lValue = CStr(e.ChangedItem.Value)
                        ' The tokens "?RootDir" and "?RegSZ", in any case, are replaced by App's
                        ' root directory and by GetGeODinRootDir before the folder is checked.
                        If lValue.ToUpper() = "?RootDir".ToUpper() Then
                            lValue = RootDir
                        ElseIf lValue.ToUpper() = "?RegSZ".ToUpper() Then
                            lValue = GeODinXtn.ocSettings.GetGeODinRootDir()
                        End If

                        ' A rejected folder falls back to the old value, and lChanged then stays
                        ' False.
                        If Not AcceptGeODinRoot(lValue) Then
                            lValue = CStr(e.OldValue)
                        End If
                        lChanged = Not (lValue = CStr(e.OldValue))
                        MxdFullAF = lValue

                    Case Else
                        lChanged = Not (CStr(e.OldValue) = CStr(e.ChangedItem.Value))
                End Select

                ' The OR keeps earlier changes flagged.
                _IsChanged = _IsChanged Or lChanged

            Catch ex As Exception
            End Try
        End Sub

        Private Function AcceptGeODinRoot(ByRef aFile As String) As Boolean
            Dim lDbs As List(Of GeODinDatabase)
            Dim lMsg As String
            Dim lFile As String = aFile

            lMsg = ""

            ' A folder is refused, with a message, while App is connected. A folder that
            ' IsGeODinRoot accepts is taken, after a Yes/No question whenever a warning was
            ' collected; without a warning no question is asked. Anything else is rejected
            ' silently.
            If _ObjTag.App.ComState = GeODin.enumProgState.Connected Then
                lMsg = String.Format(mXtn.GetResTerm("xtnProp_GeODinRoot_Err010"), vbNewLine, mXtn.GetResTerm("xtnProp_GeODinRoot_Err011"))
                MsgBox(lMsg, MsgBoxStyle.Exclamation, mXtn.GetResTitle("xtnPropTitle"))
                Return False

            ElseIf GeODinConfiguration.IsGeODinRoot(lFile) Then
                lDbs = mXtn.Databases.FindAll(Function(db As GeODinDatabase) _
                                                ((db.State And GeODinDatabase.EnumState.DbsUsed) = GeODinDatabase.EnumState.DbsUsed) AndAlso Not db.CanDrop)

                If lDbs.Count > 0 Then
                    For Each lDb As GeODinDatabase In lDbs
                        ' Appends one line per used, non-droppable database. For databases A and B
                        ' the list reads "  - A", a line break, "  - B", a line break.
                        lMsg = String.Format("{2}  - {1}{0}", vbNewLine, lDb.Name, lMsg)
                    Next
                    lMsg = String.Format(mXtn.GetResTerm("xtnProp_GeODinRoot_Err021"), vbNewLine, lMsg)
                End If

                ' A differing root adds a warning only when App holds a registration handle.
                If _ObjTag.App.RegHandle > 0 AndAlso lFile <> _ObjTag.App.RegRootDir Then
                    lMsg = lMsg & String.Format(mXtn.GetResTerm("xtnProp_GeODinRoot_Err022"), vbNewLine, lFile)
                End If

                If lMsg <> "" Then
                    lMsg = String.Format(mXtn.GetResTerm("xtnProp_GeODinRoot_Err020"), vbNewLine, lMsg)
                End If

                If lMsg <> "" Then
                    If MsgBox(lMsg, MsgBoxStyle.YesNo + MsgBoxStyle.Question, mXtn.GetResTitle("xtnPropTitle")) <> MsgBoxResult.Yes Then
                        Return False
                    End If
                End If

                aFile = lFile
                Return True

            Else
                Return False
            End If
        End Function

    End Class

    Public Class PropCultuerTypeConverter
        Inherits StringConverter
#Region " Propertygrid Delegate "

        ''' <summary>
        ''' The drop-down offers only "en" and "de", and GetStandardValuesExclusive returns True, so
        ''' no other text can be entered.
        ''' </summary>
        Private _Cultures() As String = New String() {"en", "de"}

        ''' <summary>
        ''' Gets a value indicating whether this converter
        ''' can provide standard values that can be picked
        ''' from a list.
        ''' </summary>
        ''' <param name="context">Format context.</param>
        ''' <returns></returns>
        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As _
          ITypeDescriptorContext) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Gets a collection of standard names.
        ''' </summary>
        ''' <param name="context">Format context.</param>
        ''' <returns></returns>
        Public Overloads Overrides Function GetStandardValues(ByVal context As _
          ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
            Return New StandardValuesCollection(_Cultures)
        End Function
        ''' <summary>
        ''' Gets a value indicating whether this converter
        ''' prevents the user from selecting a value not in the
        ''' list of standard values.
        ''' </summary>
        ''' <param name="context">Format context.</param>
        ''' <returns></returns>
        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As _
          ITypeDescriptorContext) As Boolean
            Return True
        End Function

#End Region
    End Class


#End Region

End Class
