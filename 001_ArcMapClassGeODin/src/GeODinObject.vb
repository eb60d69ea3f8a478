' Connects an ArcMap extension to an external COM program. It checks paths, registry values and
' licences before opening the program. It then turns layer selections into [Params] blocks that
' make the program select or group objects, and places images the program renders back onto the
' map. The shared instance stored by the constructor wraps the COM object in _ComObject, and every
' call to the program goes through it. Initialization runs ComObjectInitialize, then ComObjectGet,
' then ComObjectLicence; failures there end in ComObjectReset, which closes the program and raises
' CloseConnection. The nested tool classes read selected features into FKey lists, call
' SelectObject or CreateObjectSelection on the shared instance, and then run a numbered COM
' method; Option Compare Text makes string = and <> in this file ignore case.
Option Compare Text

Imports Drametix.GeODinXtn

Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Partial Public Class GeODinObject
#Region " Properties "
#Region " Properties extern "
    ''' <summary>
    ''' Read from the shared extension settings on every access rather than cached in this instance.
    ''' </summary>
    Public ReadOnly Property ComTimeOut() As Integer
        Get
            Return GeODinXtn.ocSettings.GetSelf.ComTimeOut
        End Get
    End Property

    ''' <summary>
    ''' Text of the last error the COM wrapper recorded; the selection methods copy it into
    ''' mComExcMsg and throw it as an exception message.
    ''' </summary>
    Public ReadOnly Property ExceptionMsg() As String
        Get
            Return _ComObject.ExceptionMsg
        End Get
    End Property

    Public ReadOnly Property ExceptionValue() As Integer
        Get
            Return _ComObject.ExceptionValue
        End Get
    End Property
    ''' <summary>
    ''' Returns the same integer as ExceptionValue, converted to the exception-code enum without any
    ''' mapping.
    ''' </summary>
    Public ReadOnly Property ExceptionCode() As Drametix.GeODinXtn.DCL.ExcCode
        Get
            Return _ComObject.ExceptionValue
        End Get
    End Property

    ''' <summary>
    ''' Queried from the wrapper class itself, not from this instance. Startup, TryConnect and the
    ''' selection methods branch on it.
    ''' </summary>
    Public ReadOnly Property ComState() As ArcMapClassGeODin.GeODin.enumProgState
        Get
            Return GeODin.ocGeODinApplication.getProgState
        End Get
    End Property

    ''' <summary>
    ''' Converts the raw licence text of the COM object into a module list string through the
    ''' licence helper.
    ''' </summary>
    Public ReadOnly Property ComModule() As String
        Get
            Return GeODin.ocLicence.extractModulesToString(_ComObject.LicenceInfo)
        End Get
    End Property

    ''' <summary>
    ''' Throughout this file, a value above zero is treated as the sign that the program is
    ''' registered. RegRootDir and ComObjectInitialize branch on it.
    ''' </summary>
    Public ReadOnly Property RegHandle() As Long
        Get
            Return GeODin.Registry.getHandle
        End Get
    End Property

    Public ReadOnly Property RegBuild() As String
        Get
            Return GeODin.Registry.getBuild
        End Get
    End Property

    ''' <summary>
    ''' When registered, it refreshes the program info and prefers the COM object's AppFolder,
    ''' falling back to the registry root only when that is Nothing. When not registered it returns
    ''' an empty string rather than Nothing, so callers can call ToLower on it.
    ''' </summary>
    Public ReadOnly Property RegRootDir() As String
        Get
            Dim lRes As String
            If RegHandle > 0 Then
                Me._ComObject.getProgInfo()
                lRes = Me._ComObject.AppFolder
                If lRes Is Nothing Then lRes = GeODin.Registry.getRootDir
            Else
                lRes = ""
            End If
            Return lRes
        End Get
    End Property

    Public ReadOnly Property ComAppFolder() As String
        Get
        End Get
    End Property

    ''' <summary>
    ''' Builds a new licence wrapper from the current licence text on each read, so it reflects
    ''' licence updates made by ComObjectGet.
    ''' </summary>
    Public ReadOnly Property ComLicInf() As ArcMapClassGeODin.GeODin.ocLicence
        Get
            Return New ArcMapClassGeODin.GeODin.ocLicence(Me._ComObject.LicenceInfo)
        End Get
    End Property

    ''' <summary>
    ''' Only stored here; the constructor starts it at Keine.
    ''' </summary>
    Public Property Method() As enumMethod
        Get
            Return _Method
        End Get
        Set(ByVal value As enumMethod)
            _Method = value
        End Set
    End Property

    ''' <summary>
    ''' Each read builds nine new tool objects, and each one subscribes to the settings-loaded event
    ''' in its constructor. The first argument is the tool number that names the tool's resources
    ''' and settings key; for example, 17 gives comToolName_0011. The third argument is the COM
    ''' method run after the selection step, and the two image tools use their own subclasses.
    ''' </summary>
    Public ReadOnly Property Tools() As List(Of IComTool)
        Get
            Return New List(Of IComTool) From {
                New ComToolBase(17, enumComToolType.JumpHotlink, 0, 0),
                New ComToolBase(18, enumComToolType.JumpHotlink, 1, 0),
                New ComToolBase(19, enumComToolType.JumpHotlink, 3, 0),
                New ComToolBase(20, enumComToolType.JumpHotlink, 2, 0),
                New ComToolBase(21, 7, 2, 0),
                New ComToolShowImage(22, 2),
                New ComToolGetImage(37, -1),
                New ComToolBase(35, enumComToolType.ToolSelection, 0, 0),
                New ComToolBase(36, enumComToolType.ToolSelection, 5, 0)}
        End Get
    End Property
#End Region
#End Region

#Region " Members "
#Region " Copies from Extension "
    ''' <summary>
    ''' Raised by ComObjectReset after the program has been closed, with this instance as the
    ''' argument.
    ''' </summary>
    Public Event CloseConnection As GeODinCnn_Delegate
#End Region

    ''' <summary>
    ''' Holds the most recently constructed instance. GetGeODinObject and ReleaseGeODinObject use
    ''' it, and ComToolBase takes mGdObject from it, so an instance must exist before any tool is
    ''' built.
    ''' </summary>
    Private Shared sGeODinObject As GeODinObject

    ''' <summary>
    ''' The wrapper that every COM call goes through. It is created once in the constructor and kept
    ''' for the instance's lifetime.
    ''' </summary>
    Dim _ComObject As ArcMapClassGeODin.GeODin.ocGeODinApplication
    Dim _ComLicDNo As String
    Dim _Method As enumMethod
    Dim mAppHWnd As IntPtr
    ''' <summary>
    ''' Result code of the last COM selection call. Several catch blocks overwrite it with 999.
    ''' </summary>
    Dim mComExcVal As Integer
    Dim mComExcMsg As String
    ''' <summary>
    ''' Taken from the application document in the constructor; the layer-scanning methods read its
    ''' FocusMap on each call.
    ''' </summary>
    Dim mMxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Dim mExtension As GeODinExtension

    ''' <summary>
    ''' Property name and value that mark a layer extension as belonging to this extension.
    ''' SelectableGeODinLayers and TryXtnLayer compare against them.
    ''' </summary>
    Dim mGeODinLyrProp As String = "XtnID"
    Dim mGeODinLyrGUID As String = "{ac660986-ea87-491d-a777-5a5aa3000ad4}"

#End Region
    ''' <summary>
    ''' The shared reference is stored before the COM wrapper exists, so tools created later find
    ''' this instance. The closing ComObjectReset(True) closes any program left open, so a new
    ''' instance always starts disconnected.
    ''' </summary>
    Sub New()
        Dim lApplication As IApplication = GeODinExtension.GetApplication()
        ' Add a reference to the app settings
        GeODinXtn.ocSettings.GetSelf()

        sGeODinObject = Me
        Me.mExtension = GeODinExtension.GetGeODinExtension
        ' TryCast leaves mMxDocument Nothing when the application document is not a map document;
        ' the layer methods then fail when they read FocusMap.
        Me.mMxDocument = TryCast(lApplication.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        Me._Method = GeODinObject.enumMethod.Keine
        Me._ComObject = New ArcMapClassGeODin.GeODin.ocGeODinApplication
        Me.ComObjectReset(True)
    End Sub

#Region " Support-Functions "
    ''' <summary>
    ''' Despite the Win32 name, this looks only at the active Windows Forms form of this process. It
    ''' returns IntPtr.Zero when none of this process's forms is active.
    ''' </summary>
    Private Shared Function GetForegroundWindow() As IntPtr
        Return If(Form.ActiveForm Is Nothing, IntPtr.Zero, Form.ActiveForm.Handle)
    End Function

    ''' <summary>
    ''' Only handles that belong to a Windows Forms form of this process are activated. For any
    ''' other handle nothing happens and False is returned.
    ''' </summary>
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
        Dim aForm As Form = TryCast(Control.FromHandle(hWnd), Form)
        If aForm IsNot Nothing Then aForm.Activate()
        Return aForm IsNot Nothing
    End Function

    ''' <summary>
    ''' Native call that ComObjectToTop uses to change the show state of the program's main window.
    ''' </summary>
    Private Declare Function ShowWindow Lib "User32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean

#End Region
#Region " Shared-Functions "
    Friend Shared Function GetGeODinObject() As GeODinObject
        Return sGeODinObject
    End Function

    ''' <summary>
    ''' Returns 0 when connected, either already or after ComObjectInitialize, and -1 otherwise.
    ''' Only a fresh connection runs the command sync and notifies the databases; an existing
    ''' connection returns at once without them.
    ''' </summary>
    Friend Shared Function Startup() As Integer
        If GeODinModule.gGeODin.App.ComState = ArcMapClassGeODin.GeODin.enumProgState.Connected Then Return 0

        ' ComObjectInitialize catches its own errors and resets, so the state check below is the
        ' only way to tell whether it worked.
        GeODinModule.gGeODin.App.ComObjectInitialize()

        If GeODinModule.gGeODin.App.ComState = ArcMapClassGeODin.GeODin.enumProgState.Connected Then
            GeODinCommandApp.Sync()
            GeODinModule.gGeODin.Databases.OnGeODinCnnToggeld(GeODinModule.gGeODin.App.ComState)
            Return 0
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Does nothing when no instance has been built; otherwise it closes the program and raises
    ''' CloseConnection.
    ''' </summary>
    Friend Shared Sub ReleaseGeODinObject()
        If sGeODinObject Is Nothing Then Exit Sub
        sGeODinObject.ComObjectReset()
    End Sub
#End Region

#Region " Methods "

    ''' <summary>
    ''' With aRequirement False nothing happens. With the default True the program is closed first
    ''' and listeners are notified afterwards, so they observe the closed state.
    ''' </summary>
    Friend Sub ComObjectReset(Optional ByVal aRequirement As Boolean = True)
        If Not aRequirement Then Exit Sub

        Me._ComObject.closeProg()
        RaiseEvent CloseConnection(Me)
    End Sub

    ''' <summary>
    ''' Parses INI-style text from the COM object into one dictionary per section, each holding a
    ''' Section entry with the section name. For example, the lines [Params] and Database=X give one
    ''' dictionary {Section: Params, Database: X}. Key lines that come before any header go into a
    ''' section named ¿Unknown?. A key repeated within one section makes Dictionary.Add throw.
    ''' </summary>
    Private Function ConvertComResToList(ByVal aComRes As String) As List(Of Dictionary(Of String, String))
        Dim mResList As New List(Of Dictionary(Of String, String))
        Dim mResDict As Dictionary(Of String, String)

        ' A section header is a bracketed name without whitespace. A value line is a word key, an
        ' equals sign and the rest of the line, so the value keeps any trailing spaces because .+
        ' is greedy.
        Dim mExpSec As New Regex("(\s*)\[(?<sec>\S+)\](\s*)")
        Dim mExpVal As New Regex("(\s*)(?<key>\w+)(\s*)=(\s*)(?<val>.+)(\s*)")
        Dim mExpMAt As Match

        ' Lines are split only on CR LF pairs, so text that uses bare LF stays on one line.
        For Each mLine As String In Split(aComRes, Chr(13) & Chr(10))
            mExpMAt = mExpSec.Match(mLine)
            If mExpMAt.Success = True Then
                ' erkennen einer Section
                mResDict = New Dictionary(Of String, String)
                mResList.Add(mResDict)
                mResDict.Add("Section", mExpMAt.Groups("sec").Value)
                GoTo nxLine
            End If
            '
            mExpMAt = mExpVal.Match(mLine)
            ' The header pattern is tried first, so a line such as [A=B] is read as a section and
            ' not as a key.
            If mExpMAt.Success = True Then
                If mResDict Is Nothing Then
                    mResDict = New Dictionary(Of String, String)
                    mResList.Add(mResDict)
                    mResDict.Add("Section", "¿Unknown?")
                End If
                mResDict.Add(mExpMAt.Groups("key").Value, mExpMAt.Groups("val").Value)
                GoTo nxLine
            End If
            Select Case mLine
                Case ""
                Case Else
            End Select
nxLine:
        Next

        For Each mResDict In mResList
            For Each kvp In mResDict
            Next
        Next

        Return mResList
    End Function

    ''' <summary>
    ''' Returns True only when the licence covers the extension module. Otherwise it searches the
    ''' licence text for an edition word to choose between two warnings, logs and shows the warning,
    ''' and resets. A False result therefore leaves the program closed.
    ''' </summary>
    Private Function ComObjectLicence() As Boolean
        Dim aLicName As String = "- ArcGIS Extension"
        Dim aProduct As String

        ComObjectLicence = _ComObject.IsLicenced(DCL.GeODinModul.ArcGISExtension)
        If Not ComObjectLicence Then
            ' The edition word found, if any, is quoted in the warning; without a match the
            ' generic module-not-licensed text is used.
            Dim aMA As Match = Regex.Match(Me._ComObject.LicenceInfo, "^Essentials|Essentiel|Professional|Portal|Portail$", RegexOptions.Compiled Or RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            If aMA.Success Then
                aProduct = "GeODin license " & aMA.Value & " does not support ArcGIS Extension!" & vbCrLf & vbCrLf & aProduct
            Else
                aProduct = "GeODin-Modul " & aLicName & " is not licenced!" & vbCrLf & vbCrLf & aProduct
            End If
            GeODinModule.gGeODin.Log.Exlamation(aProduct)
            MsgBox(aProduct, MsgBoxStyle.Exclamation, "GeODin")
        End If
        If Not ComObjectLicence Then
            ComObjectReset()
        End If
    End Function

    Friend Sub ComObjectGet()
        Dim aCPU As String = ""
        Dim aCurCsr As IMouseCursor
        Try
            ' The wait cursor is set again after each retry dialog, because the message box can
            ' replace the cursor.
            aCurCsr = New MouseCursor

            aCurCsr.SetCursor(2)

            ' The active form is remembered before the program opens, so focus can be handed back
            ' to it afterwards and again at the end.
            Dim lAppHWnd As IntPtr = GetForegroundWindow()
            _ComObject.openProg(False)
            SetForegroundWindow(lAppHWnd)

            ' Loops as long as the base module is unlicensed and the user picks Retry. Each retry
            ' reloads the licence from the COM object. Cancel leaves the loop, and processing goes
            ' on to the extension check.
            While Not Me._ComObject.IsLicenced(DCL.GeODinModul.Basis) AndAlso MsgBoxResult.Retry = MsgBox("GeODin - Module/Licence could not be found!" & vbCrLf & vbCrLf & aCPU,
                                                                                           MsgBoxStyle.RetryCancel Or MsgBoxStyle.Exclamation, "GeODin")
                aCurCsr.SetCursor(2)
                _ComObject.updateLicence()
            End While
            ' The object manager window is shown only when the extension licence check passes.
            If ComObjectLicence() Then
                _ComObject.ObjectManagerVisible = True
            End If
            SetForegroundWindow(lAppHWnd)

        Catch bExp As Exception
            GeODinModule.gGeODin.Log.Critical(bExp.Message)
            MsgBox(bExp.Message, MsgBoxStyle.Critical, "GeODin")
            Throw bExp
        Finally
            aCurCsr = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs a chain of checks before connecting. A program path must be registered, the configured
    ''' folder must be set, and its INI file must exist. If the program is registered, its root must
    ''' equal the configured folder, ignoring case; if not, the folder is written to the current
    ''' user's ComServer key instead. Each failed check logs, shows a message and throws. The catch
    ''' turns every error, including those from ComObjectGet, into a reset, so nothing reaches the
    ''' caller.
    ''' </summary>
    Friend Sub ComObjectInitialize()
        Dim aEM As String
        Dim aNo As String
        Try

            ' Nothing and empty are told apart. Nothing is reported with the not-available text
            ' and the NotAvailable state name; an empty path gets the registry-error text and
            ' RegistrationError.
            If String.IsNullOrEmpty(GeODin.ocGeODinApplication.getProgPath) Then
                If GeODin.ocGeODinApplication.getProgPath Is Nothing Then
                    aEM = String.Format(GeODinModule.gGeODin.GetResTerm("ComObj_NotAvailable"), vbCrLf, GeODin.Registry.getBuild())
                    aNo = GeODin.enumProgState.NotAvailable.ToString
                Else
                    aEM = String.Format(GeODinModule.gGeODin.GetResTerm("ComObj_RegistryError"), vbCrLf, GeODin.Registry.getBuild())
                    aNo = "RegistrationError"
                End If

                GeODinModule.gGeODin.Log.Exlamation(aEM)
                MsgBox(aEM, MsgBoxStyle.Exclamation, GeODinModule.gGeODin.GetResTitle("ComOpen_dlgTitel"))
                Throw New ApplicationException(aNo)
            End If

            Dim aGC As GeODinConfiguration = GeODinConfiguration.getGeODinConfiguration

            ' The exception messages are resource keys or state names. Since the catch below
            ' swallows them, they only matter to code that inspects the exception before the
            ' reset.
            If aGC.GeODinAFolder = "" Then
                aEM = String.Format(GeODinModule.gGeODin.GetResTerm("ComObj_GeODinRootNotSet"), vbCrLf, GeODin.Registry.getBuild())
                GeODinModule.gGeODin.Log.Exlamation(aEM)
                MsgBox(aEM, MsgBoxStyle.Exclamation, GeODinModule.gGeODin.GetResTitle("ComOpen_dlgTitel"))
                Throw New ApplicationException("ComObj_GeODinRootNotSet")
            ElseIf Not File.Exists(aGC.GeODinIniFile) Then
                aEM = String.Format(GeODinModule.gGeODin.GetResTerm("ComObj_GeODinIniNotFound"), vbCrLf, aGC.GeODinIniFile)
                GeODinModule.gGeODin.Log.Exlamation(aEM)
                MsgBox(aEM, MsgBoxStyle.Exclamation, GeODinModule.gGeODin.GetResTitle("ComOpen_dlgTitel"))
                Throw New ApplicationException("ComObj_GeODinIniNotFound")
            ElseIf RegHandle > 0 Then
                If aGC.GeODinAFolder.ToLower <> RegRootDir.ToLower Then
                    aEM = String.Format(GeODinModule.gGeODin.GetResTerm("ComObj_GeODinRootDifferent"), vbCrLf, aGC.GeODinAFolder, RegRootDir)
                    GeODinModule.gGeODin.Log.Warning(aEM)
                    MsgBox(aEM, MsgBoxStyle.Exclamation, GeODinModule.gGeODin.GetResTitle("ComOpen_dlgTitel"))
                    Throw New ApplicationException("ComObj_GeODinRootDifferent")
                End If
            Else
                ' Performs the same registry write as SetRegRootDir: the key is opened writable,
                ' created when missing, and ApplicationFolder is set.
                Dim aRegKey As Microsoft.Win32.RegistryKey

                aRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\GeODin-System\ComServer", True)
                If aRegKey Is Nothing Then
                    GeODinModule.gGeODin.Log.Warning("LoadSettings:: RegistryKey Software\GeODin-System\Extension\ArcGeODin nicht gefunden!")
                    aRegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\GeODin-System\ComServer")
                End If
                aRegKey.SetValue("ApplicationFolder", aGC.GeODinAFolder)
                aRegKey.Close()

            End If

            ' Runs only after every check above has passed.
            Me.ComObjectGet()

        Catch ex As Exception
            Me.ComObjectReset()
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when already connected. Returns 1 when no folder is configured, the program is not
    ''' available, or it runs from a different root. When the program is available, the folder is
    ''' written to the registry first and openProg decides the result. Any other state gives -1.
    ''' </summary>
    Friend Function TryConnect() As Integer
        Dim aAppFolder As String = GeODinConfiguration.getGeODinConfiguration.GeODinAFolder
        If String.IsNullOrEmpty(aAppFolder) Then Return 1

        Select Case ComState
            Case Is = GeODin.enumProgState.NotAvailable : Return 1
            Case Is = GeODin.enumProgState.Available : SetRegRootDir(aAppFolder) : Return _ComObject.openProg(True)
            Case Is = GeODin.enumProgState.Running
                ' A running program is attached only when its root equals the configured folder,
                ' ignoring case, so a second installation is never taken over.
                If RegRootDir.ToLower = aAppFolder.ToLower Then
                    Return _ComObject.openProg(True)
                Else
                    Return 1
                End If
            Case Is = GeODin.enumProgState.Connected : Return 0
        End Select
        Return -1
    End Function
    ''' <summary>
    ''' When TryConnect gives 0 and no database is passed, the first database whose Source has the
    ''' RegSys bit is used; if there is none, the result is -1. Every other result, including 1 from
    ''' TryConnect, goes on to SelectObject with object type 0, and that call's code is returned.
    ''' </summary>
    Friend Function CanSelectObject(ByVal aDatabase As GeODinDatabase) As Integer

        Dim mToConnect As Integer = Me.TryConnect

        If mToConnect = 0 AndAlso aDatabase Is Nothing Then
            aDatabase = GeODinModule.gGeODin.Databases.FirstOrDefault(Function(db) (CLng(db.Source) And geodinDBSource.RegSys) > 0)
            If aDatabase Is Nothing Then mToConnect = -1
        End If

        If Not mToConnect = -1 Then
            mToConnect = GeODinModule.gGeODin.App.SelectObject(aDatabase, 0)
        End If
        Return mToConnect
    End Function

    ''' <summary>
    ''' Opens the current user's ComServer key for writing, creating it if absent, and stores the
    ''' folder as ApplicationFolder. Returns 0 whenever it completes.
    ''' </summary>
    Private Function SetRegRootDir(ByVal value As String) As Integer
        Dim aRegKey As Microsoft.Win32.RegistryKey
        aRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\GeODin-System\ComServer", True)
        If aRegKey Is Nothing Then
            GeODinModule.gGeODin.Log.Warning("LoadSettings:: RegistryKey Software\GeODin-System\Extension\ArcGeODin nicht gefunden!")
            aRegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\GeODin-System\ComServer")
        End If
        aRegKey.SetValue("ApplicationFolder", value)
        aRegKey.Close()
        Return 0
    End Function

    ''' <summary>
    ''' Returns the handle of this process's active form, captured before switching, so callers can
    ''' give focus back. The program's process is looked up by name. If none is found the index
    ''' throws, and the empty catch keeps the captured handle as the result.
    ''' </summary>
    Friend Function ComObjectToTop() As IntPtr
        ComObjectToTop = IntPtr.Zero
        Try
            ComObjectToTop = GetForegroundWindow()
            Dim aProcess As Process = Process.GetProcessesByName("geodin")(0)
            ShowWindow(aProcess.MainWindowHandle, 9)
            SetForegroundWindow(aProcess.MainWindowHandle)
        Catch

        End Try
    End Function

    ''' <summary>
    ''' Errors are only logged. If the call fails or the program is not connected, 999 is
    ''' returned.
    ''' </summary>
    Friend Function SelectLocation(ByRef aDatabase As GeODinDatabase,
                    ByVal aPrjID As String,
                    ByVal aLocID As Integer) As Integer
        Try
            If Not Me.ComState = GeODin.enumProgState.Connected Then Throw New ApplicationException("GeODin ist nicht verbunden!")

            Me._ComObject.ObjectManagerVisible = True
            ' On success the wrapper's code is returned unchanged, so a non-zero code reaches the
            ' caller without being logged.
            mComExcVal = _ComObject.SelectLocation(aDatabase, aPrjID, aLocID)

        Catch ex As Exception
            GeODinModule.gGeODin.Log.Critical("GeODin-Error: " & ex.Message)
            mComExcVal = 999
        End Try

        Return mComExcVal
    End Function
    ''' <summary>
    ''' Resolves the database from the layer before checking the connection, so a failed layer
    ''' lookup is logged like a COM error. Whatever happens the function returns 0. Failures,
    ''' including a non-zero COM code whose text is kept in mComExcMsg, appear only in the log.
    ''' </summary>
    Friend Function SelectLocation(ByRef aFLayer As ESRI.ArcGIS.Carto.IFeatureLayer,
                            ByVal aPRJID As String,
                            ByVal aLOCID As Integer) As Integer
        Try

            Dim aXDB As GeODinDatabase = GeODinQuery.GetDbFromFLayer(aFLayer)

            If Not Me.ComState = GeODin.enumProgState.Connected Then Throw New ApplicationException("GeODin ist nicht verbunden!")

            Me._ComObject.ObjectManagerVisible = True
            mComExcVal = _ComObject.SelectLocation(aXDB, aPRJID, aLOCID)
            If mComExcVal <> 0 Then
                mComExcMsg = _ComObject.ExceptionMsg
                Throw New ApplicationException(mComExcMsg)
            End If
        Catch ex As Exception
            GeODinModule.gGeODin.Log.Critical("GeODin-Error: " & ex.Message)
        End Try

        SelectLocation = 0
    End Function

    ''' <summary>
    ''' Builds the [Params] block for the object manager from a database, an object type, an
    ''' optional project and an optional query name. Types 1 and 2 take the query branch, and any
    ''' other type selects a database or project node. Without a database, the root node Database is
    ''' opened and expanded with empty credentials.
    ''' </summary>
    Friend Function SelectObject(ByRef aDatabase As GeODinDatabase,
                                 ByVal aOBJ_Type As Integer,
                                 Optional aPRJID As String = "",
                                 Optional aName As String = "") As Integer

        'GeODin.SelectObject doesn't provide a second query parameter!
        '* just loc-id from fLayer/locations...

        Dim mParams As String
        Dim AppName As String
        Dim AppUsr As String
        Dim AppPwd As String
        Dim mObjTyp As Integer
        Dim ParentNode As String
        Dim mObjID As String
        Dim mQuery As String
        Dim mExpand As Boolean
        Dim mDBNM As GeODinQuery

        If aDatabase Is Nothing Then
            AppName = ""
            AppUsr = ""
            AppPwd = ""

            mObjTyp = 0
            ParentNode = "Database"
            mObjID = ""
            mQuery = ""
            mExpand = True

        Else
            AppName = aDatabase.AppName
            AppUsr = aDatabase.AppUsr
            AppPwd = aDatabase.AppPwd

            ' aLP is True when no project is given or the project equals the database's own
            ' project. Database-level nodes are then used; any other project selects project-level
            ' nodes with the project as ObjectID.
            Dim aLP = String.IsNullOrEmpty(aPRJID) OrElse aDatabase.PrjID = aPRJID

            If aOBJ_Type = 1 Or aOBJ_Type = 2 Then
                'Abfragenbezogene Aufrufe
                If aLP Then
                    mObjTyp = aOBJ_Type
                    ParentNode = "DatabaseQueries"
                    mObjID = ""
                    mQuery = aName
                    mExpand = String.IsNullOrEmpty(mQuery)
                Else
                    mObjTyp = aOBJ_Type
                    ParentNode = "ProjectQueries"
                    mObjID = aPRJID
                    mQuery = aName
                    ' For type 2 without a name, the alphabetically first query of that project
                    ' whose description is MesGType is used. If there is none, the query stays
                    ' empty.
                    If String.IsNullOrEmpty(aName) AndAlso aOBJ_Type = 2 Then
                        mDBNM = aDatabase.Queries.Where(Function(qry) qry.PrjID = aPRJID And qry.QryDesc = GeODinQuery.EnumDesc.MesGType).OrderBy(Function(qry) qry.Name).FirstOrDefault()
                        If mDBNM IsNot Nothing Then mQuery = mDBNM.Name
                    End If
                    ' Expand becomes True only when the query name is still empty and the type is
                    ' not 1.
                    mExpand = String.IsNullOrEmpty(mQuery) And Not (mObjTyp = 1)
                End If
            Else
                If aLP Then
                    mObjTyp = 0
                    ParentNode = "Database"
                    mObjID = ""
                Else
                    mObjTyp = 0
                    ParentNode = "Project"
                    mObjID = aPRJID
                End If
                mQuery = ""
                mExpand = True
            End If
        End If

        ' Example with database D, user U, password P, type 0 and no project: the lines are
        ' [Params], Database=D, UserName=U, Password=P, ObjectType=0, ParentNode=Database, Query=,
        ' ObjectID= and Expand=True, joined by CR LF. The Boolean is written as True or False.
        mParams = "[Params]"
        mParams = String.Format("{1}{0}Database={2}{0}UserName={3}{0}Password={4}",
                                vbCrLf, mParams,
                                AppName,
                                AppUsr,
                                AppPwd)
        mParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbCrLf, mParams, mObjTyp, ParentNode)
        mParams = String.Format("{1}{0}Query={2}{0}ObjectID={3}", vbCrLf, mParams, mQuery, mObjID)
        mParams = String.Format("{1}{0}Expand={2}", vbCrLf, mParams, mExpand)

        ' The raw COM code is stored and returned without any exception check. Callers such as
        ' ComToolBase.Execute compare it with 0 and read ExceptionMsg themselves.
        mComExcVal = _ComObject.SelectObject(mParams)
        Return mComExcVal
    End Function

    ''' <summary>
    ''' Maps a query's description to a SelectObject call. LocGType, LocNode and GlqGType use type
    ''' 1; MesGType and MesNode use type 2; anything else uses type 0. The query's own project is
    ''' passed each time.
    ''' </summary>
    Friend Function SelectObject(ByRef aQry As GeODinQuery) As Integer
        Select Case aQry.QryDesc
            Case GeODinQuery.EnumDesc.LocGType
                ' A LocGType query whose Desc is %, or which belongs to the database's own
                ' project, is passed without its name, so the queries node is selected rather than
                ' that query.
                If aQry.Desc = "%" Then
                    Return SelectObject(aQry.Database, 1, aQry.PrjID)
                ElseIf aQry.PrjID = aQry.Database.PrjID Then
                    Return SelectObject(aQry.Database, 1, aQry.PrjID)
                Else
                    Return SelectObject(aQry.Database, 1, aQry.PrjID, aQry.Name)
                End If

            Case GeODinQuery.EnumDesc.LocNode
                Return SelectObject(aQry.Database, 1, aQry.PrjID, aQry.Name)

            Case GeODinQuery.EnumDesc.MesGType,
                 GeODinQuery.EnumDesc.MesNode
                Return SelectObject(aQry.Database, 2, aQry.PrjID, aQry.Name)

            Case GeODinQuery.EnumDesc.GlqGType
                Return SelectObject(aQry.Database, 1, aQry.PrjID)
            Case Else
                Return SelectObject(aQry.Database, 0, aQry.PrjID)
        End Select
    End Function

    '** die jetzige Form: .2.alpha 170831
    Friend Function SelectObject(ByRef aQry As GeODinQuery,
                                 ByVal aPRJID As String,
                                 ByVal aLOCID As Integer,
                                 ByVal aINVID As String) As Integer
        ' Selects one feature's object in the object manager by one of two paths. The copy path is
        ' chosen when the query's project equals the database's or ConfigUniqueLocationID is 1,
        ' and it calls CreateObjectSelection directly. Otherwise a [Params] block selects the
        ' object under a queries node, and a non-zero result falls back to the copy path. On error
        ' it logs, sets 999 and rethrows, so callers see an exception rather than 999.
        Dim aParams As String
        Dim aObjIDs As String
        Dim aObjTyp As Integer
        Dim aParents As String
        Try
            If Not Me.ComState = GeODin.enumProgState.Connected Then Throw New ApplicationException("GeODin ist nicht verbunden!")

            Me._ComObject.ObjectManagerVisible = True

            Dim aCopy As Boolean

            aCopy = aQry.PrjID = aQry.Database.PrjID OrElse aQry.Database.ConfigUniqueLocationID = 1

            Select Case aQry.QryDesc
                Case GeODinQuery.EnumDesc.LocGType
                    aObjTyp = 1
                    aParents = "ProjectQueries"
                    ' Object ID of a location: the project ID followed by the location number
                    ' padded to four digits. For example, project P01 and location 12 give
                    ' P010012.
                    aObjIDs = aPRJID & aLOCID.ToString("0000")

                Case GeODinQuery.EnumDesc.MesGType
                    aObjTyp = 2
                    aParents = "ProjectQueries"
                    aObjIDs = aINVID

                ' Node queries never start on the copy path; they may still reach it if the
                ' selection below fails.
                Case GeODinQuery.EnumDesc.LocNode,
                         GeODinQuery.EnumDesc.MesNode
                    aCopy = False
                    If aQry.PrjID = aQry.Database.PrjID Then
                        aParents = "DatabaseQueries"
                    Else
                        aParents = "ProjectQueries"
                    End If
                    ' The query name is appended to the parent node after its own line break, so
                    ' the block later reads ParentNode=… followed by a separate Query=… line.
                    aParents = String.Format("{1}{0}Query={2}", vbCrLf, aParents, aQry.Name)
                    If aQry.QryDesc = GeODinQuery.EnumDesc.LocNode Then
                        aObjTyp = 1
                        ' Keeps only the first ten characters of the InvID, which is the length of
                        ' the pattern 00-000-000. An InvID shorter than that makes Substring
                        ' throw.
                        aObjIDs = aINVID.Substring(0, "00-000-000".Length)
                    Else
                        aObjTyp = 2
                        aObjIDs = aINVID
                    End If

                Case Else
                    aObjTyp = 1
                    aObjIDs = aPRJID & aLOCID.ToString("0000")
            End Select

            If Not aCopy Then
                aParams = "[Params]"
                aParams = String.Format("{1}{0}Database={2}{0}UserName={3}{0}Password={4}",
                                        vbCrLf, aParams,
                                        aQry.Database.AppName,
                                        aQry.Database.AppUsr,
                                        aQry.Database.AppPwd)
                ' Expand is sent as the literal text false here, not as a formatted Boolean.
                aParams = String.Format("{1}{0}Expand={2}", vbCrLf, aParams, "false")

                Select Case aQry.QryDesc
                    Case GeODinQuery.EnumDesc.LocGType
                        aParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbCrLf, aParams, 1, aParents)
                        ' With Desc % no Query line is added, so the object is looked up under the
                        ' queries node without naming a query.
                        aParams = IIf(aQry.Desc = "%", aParams, String.Format("{1}{0}Query={2}", vbCrLf, aParams, aQry.Name))
                        aParams = String.Format("{1}{0}ObjectID={2}", vbCrLf, aParams, aObjIDs)

                    Case GeODinQuery.EnumDesc.MesGType
                        aParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbCrLf, aParams, 2, aParents)
                        aParams = String.Format("{1}{0}ObjectID={2}", vbCrLf, aParams, aObjIDs)

                    Case GeODinQuery.EnumDesc.MesNode
                        aParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbCrLf, aParams, 2, aParents)
                        aParams = String.Format("{1}{0}ObjectID={2}", vbCrLf, aParams, aObjIDs)

                    Case Else
                        aParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbCrLf, aParams, 1, aParents)
                        aParams = String.Format("{1}{0}ObjectID={2}", vbCrLf, aParams, aObjIDs)
                End Select

                mComExcVal = _ComObject.SelectObject(aParams)

                ' A failed selection does not throw here; it switches to the copy path below.
                aCopy = mComExcVal <> 0
            End If

            If aCopy Then
                ' CreateObjectSelection counts object types one lower than SelectObject, so 1
                ' becomes 0 and 2 becomes 1. This matches the types used by the
                ' CreateObjectSelection method further down.
                aObjTyp = aObjTyp - 1
                mComExcVal = _ComObject.CreateObjectSelection(aQry.Database.Name, aQry.Database.AppUsr, aQry.Database.AppPwd, aObjIDs, aObjTyp)
            End If
            SelectObject = mComExcVal

            ' Any code left non-zero after either path is thrown with the wrapper's message, which
            ' the catch logs before rethrowing.
            If Not mComExcVal = 0 Then
                mComExcMsg = _ComObject.ExceptionMsg
                Throw New ApplicationException(mComExcMsg)
            End If

        Catch ex As Exception
            GeODinModule.gGeODin.Log.Critical("GeODin-Error: " & ex.Message)

            SelectObject = 999

            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Variant of the method above. The copy condition is tested once and there is no fallback: the
    ''' copy path calls CreateObjectSelection with the type lowered by one, and the other path
    ''' always uses the ProjectQueries node. On failure it shows a message box before logging,
    ''' setting 999 and rethrowing.
    ''' </summary>
    Friend Function SelectObject_02(ByRef aQry As GeODinQuery, ByVal aPRJID As String, ByVal aLOCID As Integer, ByVal aINVID As String) As Integer
        '2017-01-21: Combination of project queries
        Try
            If Not Me.ComState = GeODin.enumProgState.Connected Then Throw New ApplicationException("GeODin ist nicht verbunden!")

            Me._ComObject.ObjectManagerVisible = True
            Dim aParams As String
            Dim aObjIDs As String
            Dim aObjTyp As Integer
            Dim aQryName As String

            Select Case aQry.QryDesc
                Case GeODinQuery.EnumDesc.LocGType
                    aObjTyp = 1
                    aObjIDs = aPRJID & aLOCID.ToString("0000")

                Case GeODinQuery.EnumDesc.MesGType
                    aObjTyp = 2
                    aObjIDs = aINVID

                Case Else
                    aObjTyp = 1
                    aObjIDs = aPRJID & aLOCID.ToString("0000")
            End Select

            ' The same copy condition as in SelectObject: the project equals the database's, or
            ' ConfigUniqueLocationID is 1.
            If aQry.PrjID = aQry.Database.PrjID OrElse aQry.Database.ConfigUniqueLocationID = 1 Then
                'Verwendung von Anwendungs-Abfragen in einem 'sauberen' Projekt
                '2017-02-01: die forcierte Verwendung von Kontext-Abfragen (sub|proj)...
                aObjTyp = aObjTyp - 1
                mComExcVal = _ComObject.CreateObjectSelection(aQry.Database.Name, aQry.Database.AppUsr, aQry.Database.AppPwd, aObjIDs, aObjTyp)

            Else
                aQryName = "ProjectQueries"

                aParams = "[Params]"
                aParams = String.Format("{1}{0}Database={2}{0}UserName={3}{0}Password={4}",
                                        vbCrLf, aParams,
                                        aQry.Database.AppName,
                                        aQry.Database.AppUsr,
                                        aQry.Database.AppPwd)
                aParams = String.Format("{1}{0}Expand={2}", vbCrLf, aParams, "false")

                Select Case aQry.QryDesc
                    Case GeODinQuery.EnumDesc.LocGType
                        aParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbCrLf, aParams, 1, aQryName)
                        aParams = IIf(aQry.Desc = "%", aParams, String.Format("{1}{0}Query={2}", vbCrLf, aParams, aQry.Name))
                        aParams = String.Format("{1}{0}ObjectID={2}", vbCrLf, aParams, aObjIDs)

                    Case GeODinQuery.EnumDesc.MesGType
                        aParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbCrLf, aParams, 2, aQryName)
                        aParams = String.Format("{1}{0}ObjectID={2}", vbCrLf, aParams, aObjIDs)

                    Case Else
                        aParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbCrLf, aParams, 1, aQryName)
                        aParams = String.Format("{1}{0}ObjectID={2}", vbCrLf, aParams, aObjIDs)
                End Select

                mComExcVal = _ComObject.SelectObject(aParams)
            End If

            SelectObject_02 = mComExcVal

            If Not mComExcVal = 0 Then
                mComExcMsg = _ComObject.ExceptionMsg
                Throw New ApplicationException(mComExcMsg)
            End If

        Catch ex As Exception
            MsgBox("GeODin-Error: " & ex.Message, 16, GeODinModule.gGeODin.GetResTitle(, "COM-Server"))
            GeODinModule.gGeODin.Log.Critical("GeODin-Error: " & ex.Message)

            SelectObject_02 = 999

            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Variant that never calls CreateObjectSelection. With ConfigUniqueLocationID 1, the
    ''' DatabaseQueries node is used and the object ID prefix is the settings' AppPrefix plus the
    ''' current time stamp. Otherwise ProjectQueries is used with the given project as the prefix.
    ''' </summary>
    Friend Function SelectObject_01(ByRef aQry As GeODinQuery, ByVal aPRJID As String, ByVal aLOCID As Integer, ByVal aINVID As String) As Integer
        Try
            If Not Me.ComState = GeODin.enumProgState.Connected Then Throw New ApplicationException("GeODin ist nicht verbunden!")

            Me._ComObject.ObjectManagerVisible = True
            Dim aParams As String
            Dim aObjIDs As String
            Dim aQryName As String

            If aQry.Database.ConfigUniqueLocationID = 1 Then
                aQryName = "DatabaseQueries"
                aObjIDs = GeODinXtn.ocSettings.AppPrefix & Now.ToString("yyyyMMddhhmmss")

            Else
                aQryName = "ProjectQueries"
                aObjIDs = aPRJID

            End If

            aParams = "[Params]"
            aParams = String.Format("{1}{0}Database={2}{0}UserName={3}{0}Password={4}",
                                    vbCrLf, aParams,
                                    aQry.Database.AppName,
                                    aQry.Database.AppUsr,
                                    aQry.Database.AppPwd)
            aParams = String.Format("{1}{0}Expand={2}", vbCrLf, aParams, "false")

            Select Case aQry.QryDesc
                Case GeODinQuery.EnumDesc.LocGType
                    aParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbCrLf, aParams, 1, aQryName)
                    aParams = IIf(aQry.Desc = "%", aParams, String.Format("{1}{0}Query={2}", vbCrLf, aParams, aQry.Name))
                    ' Location IDs get the four-digit padded number appended to the prefix chosen
                    ' above, while MesGType passes the InvID unchanged.
                    aParams = String.Format("{1}{0}ObjectID={2}", vbCrLf, aParams, aObjIDs & aLOCID.ToString("0000"))

                Case GeODinQuery.EnumDesc.MesGType
                    aParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbCrLf, aParams, 2, aQryName)
                    aParams = String.Format("{1}{0}ObjectID={2}", vbCrLf, aParams, aINVID)

                Case Else
                    aParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbCrLf, aParams, 1, aQryName)
                    aParams = String.Format("{1}{0}ObjectID={2}", vbCrLf, aParams, aObjIDs & aLOCID.ToString("0000"))
            End Select

            mComExcVal = _ComObject.SelectObject(aParams)

            SelectObject_01 = mComExcVal

            If Not mComExcVal = 0 Then
                mComExcMsg = _ComObject.ExceptionMsg
                Throw New ApplicationException(mComExcMsg)
            End If

        Catch ex As Exception
            MsgBox("GeODin-Error: " & ex.Message, 16, GeODinModule.gGeODin.GetResTitle(, "COM-Server"))
            GeODinModule.gGeODin.Log.Critical("GeODin-Error: " & ex.Message)

            SelectObject_01 = 999

            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Creates a group of objects in the object manager from the selected keys. The group caption
    ''' is a prefix chosen by the query description (LocGrp_, InvGrp_ or XtnGrp_) followed by the
    ''' query name. IDs are sent one per line. Errors are logged, the result is set to 999, and the
    ''' exception is rethrown.
    ''' </summary>
    Friend Function CreateObjectSelection(ByRef aQry As GeODinQuery,
                                          ByRef aKeyList As List(Of FKey),
                                          Optional ByRef aAsObjects As Boolean = False) As Integer
        Dim PrjIDLocIDInvIDList As String = ""
        Dim ObjectType As Integer = 1
        Dim GroupCaption As String = ""
        Dim GroupLifeTime As Integer = -1
        Dim GroupDescription As String = ""

        Dim aInvIDList As String()
        Dim aObjIDList As String()
        Dim aInvIDs As String
        Dim aMsg As String
        Dim aStl As MsgBoxStyle

        Try
            If Not Me.ComState = GeODin.enumProgState.Connected Then Throw New ApplicationException("GeODin ist nicht verbunden!")
            Me._ComObject.ObjectManagerVisible = True

            Select Case aQry.QryDesc
                Case GeODinQuery.EnumDesc.LocGType
                    ObjectType = 0
                    GroupCaption = "LocGrp_" & aQry.Name

                Case GeODinQuery.EnumDesc.MesGType
                    ObjectType = 1
                    GroupCaption = "InvGrp_" & aQry.Name

                Case Else
                    ObjectType = 1
                    GroupCaption = "XtnGrp_" & aQry.Name
            End Select

            ' InvIDs are joined with commas and then split again. For example, keys A and B give
            ' ,A,B, which after TrimStart splits into A and B; a key without an InvID becomes an
            ' empty entry.
            For Each mKey As FKey In aKeyList
                aInvIDs = String.Format("{0}{1}{2}", aInvIDs, ",", mKey.InvID)
            Next
            aInvIDList = aInvIDs.TrimStart(",").Split(",")

            ' With aAsObjects, the database maps the InvIDs to object IDs and object type 0 is
            ' used. Otherwise the database reports the object type for the InvIDs, which are sent
            ' as they are.
            If aAsObjects Then
                ObjectType = 0
                aObjIDList = aQry.Database.ReadDbLocINVID(aInvIDList)

                ' A count mismatch only produces a warning, and the group is still created from
                ' the IDs that were found. The message becomes critical when no IDs were found.
                If aInvIDList.Count <> aObjIDList.Count Then
                    aMsg = String.Format(gGeODin.GetResTerm("comObj_INVIDsDoNotMatch"),
                                         vbCrLf,
                                         aInvIDList.Count,
                                         aObjIDList.Count)
                    aStl = If(aObjIDList.Count = 0, MsgBoxStyle.Critical, MsgBoxStyle.Exclamation)
                    MsgBox(aMsg, aStl, gGeODin.GetResTitle(, "GeODin - Client"))
                End If
                PrjIDLocIDInvIDList = String.Join(vbCrLf, aObjIDList)
            Else
                ' Ermitteln der Object-Typen
                ObjectType = aQry.Database.ReadDbObjectType(aInvIDList)
                PrjIDLocIDInvIDList = String.Join(vbCrLf, aInvIDList)
            End If
            mComExcVal = _ComObject.CreateObjectSelection(aQry.Database.Name, aQry.Database.AppUsr, aQry.Database.AppPwd, PrjIDLocIDInvIDList, ObjectType, GroupCaption, GroupLifeTime, GroupDescription)
            CreateObjectSelection = mComExcVal

            If Not mComExcVal = 0 Then
                mComExcMsg = _ComObject.ExceptionMsg
                Throw New ApplicationException(mComExcMsg)
            End If

        Catch ex As Exception
            GeODinModule.gGeODin.Log.Critical("GeODin-Error: " & ex.Message)

            CreateObjectSelection = 999

            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Passes straight through to the COM wrapper without a connection check.
    ''' </summary>
    Friend Function IsMethodeSupported(ByRef Qry As GeODinQuery, MethID As Integer) As Boolean
        IsMethodeSupported = Me._ComObject.IsMethodeSupported(Qry, MethID)
    End Function

    ''' <summary>
    ''' OutExceptionValue is passed on by reference, so the caller reads whatever the wrapper writes
    ''' into it.
    ''' </summary>
    Friend Function GetGeoJSON(ByRef aQry As GeODinQuery, ByRef OutExceptionValue As Integer) As String
        GetGeoJSON = Me._ComObject.ProduceGeoJSON(aQry, OutExceptionValue)
    End Function

#End Region

#Region " Products "
    ''' <summary>
    ''' Hashes the current day in yyyyMMdd form, a hyphen and _ComLicDNo, so the result changes from
    ''' day to day.
    ''' </summary>
    Friend Function GetArcGeODin() As String
        Return TELVIRIX.modCommon.GetMd5Hash(String.Format("{0}-{1}", Date.Now.ToString("yyyyMMdd"), _ComLicDNo))
    End Function
#End Region

#Region " Extension "
    ''' <summary>
    ''' Scans the focus map's layers matching the given UID, including layers nested in group
    ''' layers. A layer counts when any of its extensions has an XtnID property equal to the
    ''' extension GUID, ignoring case. Extensions without that property throw and are skipped. Only
    ''' selectable layers are kept, and an empty result is returned as Nothing rather than an empty
    ''' list.
    ''' </summary>
    Friend ReadOnly Property SelectableGeODinLayers() As List(Of IFeatureLayer)
        Get
            Dim pTmpLayerCol As New List(Of IFeatureLayer)
            Dim pMap As IMap = Me.mMxDocument.FocusMap
            Dim pLayerUID As New UID
            pLayerUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
            Dim pEnumLayer As IEnumLayer = pMap.Layers(pLayerUID, True)
            Dim pFLayer As IFeatureLayer = pEnumLayer.Next
            While pFLayer IsNot Nothing
                Dim mIsGeODinLayer As Boolean = False
                Dim pLayerExtensions As ILayerExtensions = pFLayer
                For aExt As Integer = 0 To pLayerExtensions.ExtensionCount - 1
                    Try
                        Dim pExtension As IPropertySet2 = pLayerExtensions.Extension(aExt)
                        If UCase(pExtension.GetProperty(mGeODinLyrProp)) = mGeODinLyrGUID.ToUpper Then
                            mIsGeODinLayer = True
                        End If
                    Catch ex As Exception

                    End Try

                Next
                ' Selectable is tested after all extensions are checked, so a matching but
                ' non-selectable layer is dropped here.
                If pFLayer.Selectable And mIsGeODinLayer Then pTmpLayerCol.Add(pFLayer)
                pFLayer = pEnumLayer.Next
            End While
            If pTmpLayerCol.Count > 0 Then Return pTmpLayerCol
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Stops at the first valid layer that TryXtnLayer accepts; invalid layers are skipped without
    ''' checking their extensions.
    ''' </summary>
    Friend Function ExistsGeODinLayer() As Boolean
        Dim mFound As Boolean = False
        Dim pMap As IMap = Me.mMxDocument.FocusMap
        Dim pLayerUID As New UID
        pLayerUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
        Dim pLayer As ILayer2
        Dim pEnumLayer As IEnumLayer = pMap.Layers(pLayerUID, True)
        pLayer = pEnumLayer.Next
        While pLayer IsNot Nothing And Not mFound
            mFound = pLayer.Valid AndAlso TryXtnLayer(pLayer)
            pLayer = pEnumLayer.Next
        End While
        Return mFound
    End Function

    ''' <summary>
    ''' Compares each extension's XtnID property with the GUID; under Option Compare Text the
    ''' comparison ignores case. An extension that is not a property set, or lacks the property,
    ''' counts as no match, and the loop ends at the first match.
    ''' </summary>
    Friend Function TryXtnLayer(ByRef XLayer As ILayer2) As Boolean
        Dim mFound As Boolean = False
        Dim pLayerExtensions As ILayerExtensions = XLayer
        For aExt As Integer = 0 To pLayerExtensions.ExtensionCount - 1
            Try
                mFound = CType(pLayerExtensions.Extension(aExt), IPropertySet2).GetProperty("XtnID") = mGeODinLyrGUID
            Catch ex As Exception
                mFound = False
            End Try
            If mFound Then Exit For
        Next
        Return mFound
    End Function

    ''' <summary>
    ''' Performs the same scan as SelectableGeODinLayers, but the caller supplies the property name
    ''' and expected value. It also returns Nothing when no layer matches.
    ''' </summary>
    Friend Function funcGetSelectableGeODinLayers(ByRef pGeODinProperty As String, ByRef pGeODinIdentificator As String) As List(Of IFeatureLayer)
        Dim pTmpLayerCol As New List(Of IFeatureLayer)
        Dim pMap As IMap = Me.mMxDocument.FocusMap
        Dim pLayerUID As New UID
        pLayerUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
        Dim pEnumLayer As IEnumLayer = pMap.Layers(pLayerUID, True)
        Dim pFLayer As IFeatureLayer = pEnumLayer.Next
        While pFLayer IsNot Nothing
            Dim mIsGeODinLayer As Boolean = False
            Dim pLayerExtensions As ILayerExtensions = pFLayer
            For aExt As Integer = 0 To pLayerExtensions.ExtensionCount - 1
                Try
                    Dim pExtension As IPropertySet2 = pLayerExtensions.Extension(aExt)
                    If UCase(pExtension.GetProperty(pGeODinProperty)) = pGeODinIdentificator.ToUpper Then
                        mIsGeODinLayer = True
                    End If
                Catch ex As Exception

                End Try

            Next
            If pFLayer.Selectable And mIsGeODinLayer Then pTmpLayerCol.Add(pFLayer)
            pFLayer = pEnumLayer.Next
        End While
        If pTmpLayerCol.Count > 0 Then Return pTmpLayerCol
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first layer that is in the selectable list and has at least one selected
    ''' feature. Layers are checked in the order pMap enumerates them. The list itself comes from
    ''' the focus map, so a layer matches only when it is the same object in both.
    ''' </summary>
    Friend Function GetTopMostGeODinLayerWithSelection(ByRef pMap As IMap) As IFeatureLayer
        Dim pLayerCol As List(Of IFeatureLayer) = SelectableGeODinLayers
        If pLayerCol Is Nothing Then Return Nothing
        Dim pLayerUID As New UID
        pLayerUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
        Dim pEnumLayer As IEnumLayer = pMap.Layers(pLayerUID, True)
        Dim pFLayer As IFeatureLayer = pEnumLayer.Next
        While pFLayer IsNot Nothing
            For aIdx As Integer = 0 To pLayerCol.Count - 1
                Dim pSelLayer As IFeatureLayer = pLayerCol(aIdx)
                If pFLayer Is pSelLayer AndAlso CType(pSelLayer, IFeatureSelection).SelectionSet.Count > 0 Then
                    Return pSelLayer
                End If
            Next
            pFLayer = pEnumLayer.Next
        End While
        Return Nothing
    End Function

#End Region

#Region " COM-Tools "
    ''' <summary>
    ''' Base for tools that act on a layer's selected features. Execute reads the selection into
    ''' FKey entries, has the object manager select the query and then group or locate the objects,
    ''' and finally runs COM method MethID. The type flags decide which selection path is taken.
    ''' Layout holds a per-tool setting stored under comToolSettings_ plus the tool number in hex.
    ''' </summary>
    Public Class ComToolBase
        Implements IComTool

        Private _Type As enumComToolType
        Private _Desc As Integer
        Private _Name As String
        Private _Text As String
        Private _Layout As String
        Private _MethID As Integer
        Private _MethSubID As Integer

        Protected mPropName As String
        Protected mGdObject As GeODinObject
        Protected mQry As GeODinQuery
        Protected mKeyList As List(Of FKey)

        ''' <summary>
        ''' Names come from the number in four hex digits: 17 gives comToolName_0011, text key
        ''' comToolText_0011 and settings key comToolSettings_0011. A missing text resource gives
        ''' GeODin Tool 0011, and a failed settings lookup leaves Layout empty. The shared
        ''' GeODinObject is fetched here, so it must exist first.
        ''' </summary>
        Public Sub New(ByVal aDesc As Integer, ByVal aType As enumComToolType, ByVal aMethID As Integer, ByVal aMethSubID As Integer)
            _Desc = aDesc
            _Name = "comToolName_" & _Desc.ToString("X4")
            _Type = aType
            _MethID = aMethID
            _MethSubID = aMethSubID
            Me._Text = GeODinModule.gGeODin.GetResTerm("comToolText_" & _Desc.ToString("X4"))
            _Text = IIf(_Text IsNot Nothing, _Text, "GeODin Tool " & _Desc.ToString("X4"))
            Try
                _Layout = CStr(GeODinXtn.ocSettings.GetProperty(PropName))
            Catch ex As Exception
                _Layout = String.Empty
            End Try
            ' Keeps Layout in step with the settings whenever they are reloaded.
            AddHandler GeODinXtn.ocSettings.GetSelf().SettingsLoaded, AddressOf OnSettingsChanged
            mGdObject = GeODinObject.GetGeODinObject()
        End Sub

        Protected Friend ReadOnly Property XtnID() As String
            Get
                Return GeODinBase.Item.ExtensionUID.Value.ToString
            End Get
        End Property

        Protected Friend ReadOnly Property PropName() As String
            Get
                Return "comToolSettings_" & _Desc.ToString("X4")
            End Get
        End Property

        Friend Overridable ReadOnly Property IsAvailable() As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Property [Type]() As enumComToolType Implements IComTool.Type
            Get
                Return _Type
            End Get
            Set(ByVal value As enumComToolType)
                _Type = value
            End Set
        End Property

        Friend ReadOnly Property Group() As String Implements IComTool.Group
            Get
                ' The Hotlink bit is tested before the selection bit, so a type with both bits set
                ' is grouped as Hotlink Tool.
                If (_Type And enumComToolType.JumpHotlink) <> 0 Then
                    Return "Hotlink Tool"
                ElseIf (_Type And enumComToolType.ToolSelection) <> 0 Then
                    Return "Selection Tool"
                Else
                    Return "COM-Tool"
                End If
            End Get
        End Property

        Friend ReadOnly Property Desc() As Integer
            Get
                Return _Desc
            End Get
        End Property

        Friend Property Name() As String Implements IComTool.Name
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        Friend ReadOnly Property Text() As String Implements IComTool.Text
            Get
                Return _Text
            End Get
        End Property

        ''' <summary>
        ''' Setting Layout also stores it in the extension settings under PropName. If storing
        ''' fails, the error is ignored and only the in-memory value changes.
        ''' </summary>
        Friend Property Layout() As String Implements IComTool.Layout
            Get
                Return _Layout
            End Get
            Set(ByVal value As String)
                _Layout = value
                Try
                    GeODinXtn.ocSettings.SetProperty(PropName, _Layout)
                Catch ex As Exception
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Reports the state of the required layout file: -1 when the type lacks the GloRequired
        ''' bit, 1 when Layout is empty, 0 when the file exists and 2 when it does not.
        ''' </summary>
        Friend ReadOnly Property GloExclamation() As Short Implements IComTool.GloExclamation
            Get
                If ([Type] And enumComToolType.GloRequired) = 0 Then
                    Return -1
                ElseIf Layout = "" Then
                    Return 1
                ElseIf New FileInfo(Layout).Exists Then
                    Return 0
                Else
                    Return 2
                End If
            End Get
        End Property

        Friend Property MethID() As Integer Implements IComTool.MethID
            Get
                Return _MethID
            End Get
            Set(ByVal value As Integer)
                _MethID = value
            End Set
        End Property

        Friend Property MethSubID() As Integer Implements IComTool.MethSubID
            Get
                Return _MethSubID
            End Get
            Set(ByVal value As Integer)
                _MethSubID = value
            End Set
        End Property

        ''' <summary>
        ''' mQry must be set before SetKeyList runs, because the key list looks up fields by the
        ''' query's field names.
        ''' </summary>
        Friend Overridable Function Execute(ByRef aFLayer As IFeatureLayer) As Integer
            mQry = GeODinQuery.GetQryFromFLayer(aFLayer)
            mKeyList = SetKeyList(aFLayer)
            Return Execute(mQry, mKeyList)
        End Function

        ''' <summary>
        ''' Selects the query or creates a selection, brings the program window forward, then runs
        ''' method MethID. Methods 1, 3 and 5 get an empty parameter, 2 and 4 get Layout, and 0 and
        ''' -1 make no call. Errors end in a message box after focus returns to the remembered form,
        ''' and 0 is returned in every case.
        ''' </summary>
        Friend Overridable Function Execute(ByRef aXtnQuery As GeODinQuery, ByRef aXtnFKeys As List(Of FKey)) As Integer
            Dim lRes As Integer = 0
            Dim lComRes As Integer
            Dim lAppHWnd As IntPtr
            Try
                mQry = aXtnQuery
                mKeyList = aXtnFKeys
                If (_Type And enumComToolType.ToolHotlink) <> 0 Then
                    ' Queries from another project, and node queries, select the first key's
                    ' object. Otherwise exactly one key is allowed and is grouped with
                    ' CreateObjectSelection; more keys throw.
                    If mQry.PrjID <> mQry.Database.PrjID OrElse mQry.QryDesc = GeODinQuery.EnumDesc.LocNode OrElse mQry.QryDesc = GeODinQuery.EnumDesc.MesNode Then
                        lComRes = mGdObject.SelectObject(mQry, mKeyList(0).PrjID, CInt(mKeyList(0).LocID), mKeyList(0).InvID)
                    ElseIf mKeyList.Count = 1 Then
                        lComRes = mGdObject.CreateObjectSelection(mQry, mKeyList, False)
                    Else
                        Throw New ApplicationException(String.Format("Unerwarteter Fehler im Hotlink-Tool{0}(Desc, MethID: {2},{3}){0}{0}{1} Elemente sind in der Liste enthalten!{0}(Genau ein Element muss die Liste enthalten.)",
                                                                     vbCrLf, mKeyList.Count.ToString, Desc, MethID))
                    End If
                ElseIf (_Type And enumComToolType.ToolSelection) <> 0 Then
                    Select Case _MethID
                        ' Method 5 needs at least two keys and groups them as objects (aAsObjects
                        ' True). Every other method groups the keys by their InvIDs as they are.
                        Case 5
                            If mKeyList.Count < 2 Then
                                Throw New ApplicationException(GeODinModule.gGeODin.GetResTerm("comToolMsg_0024001"))
                            End If
                            If mGdObject.SelectObject(mQry) <> 0 Then
                                Throw New Drametix.GeODinXtn.Exceptions.GeODinComException(mGdObject.ExceptionValue, mGdObject.ExceptionMsg)
                            End If
                            lComRes = mGdObject.CreateObjectSelection(mQry, mKeyList, True)
                        Case Else
                            If mGdObject.SelectObject(mQry) <> 0 Then
                                Throw New Drametix.GeODinXtn.Exceptions.GeODinComException(mGdObject.ExceptionValue, mGdObject.ExceptionMsg)
                            End If
                            lComRes = mGdObject.CreateObjectSelection(mQry, mKeyList, False)
                    End Select
                End If

                ' The handle returned is this process's active form, which the catch block
                ' reactivates after an error.
                lAppHWnd = mGdObject.ComObjectToTop()

                Select Case _MethID
                    Case 1, 3, 5
                        lComRes = mGdObject._ComObject.ExecuteMethodParams(_MethID, "")
                    Case 2, 4
                        lComRes = mGdObject._ComObject.ExecuteMethodParams(_MethID, _Layout)
                    Case -1
                    Case 0
                End Select

                ' For method 5, a COM result of 1 gets its own message. Otherwise any non-zero
                ' result of a method above 0 raises the wrapper's exception text.
                If MethID = 5 AndAlso 1 = lComRes Then
                    Throw New ApplicationException(String.Format(GeODinModule.gGeODin.GetResTerm("comToolMsg_0024002"), vbCrLf, Text))
                End If
                If MethID > 0 AndAlso lComRes <> 0 Then
                    Throw New ApplicationException(mGdObject._ComObject.ExceptionMsg)
                End If

            Catch ex As Exception
                If lAppHWnd <> IntPtr.Zero Then GeODinObject.SetForegroundWindow(lAppHWnd)
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, GeODinModule.gGeODin.GetResTitle(, Text))
            End Try
            Return lRes
        End Function

        ''' <summary>
        ''' Reads every selected feature of the layer into an FKey. Each key gets the object ID, the
        ''' shape passed through CloneMe and the display string. Project, location and InvID are
        ''' filled only when the query's field names exist in the class; FindField gives -1
        ''' otherwise and the property stays unset.
        ''' </summary>
        Protected Function SetKeyList(ByVal pTopGeODinLayerWithSelection As IFeatureLayer) As List(Of FKey)
            Dim lOIDIdx As Integer
            Dim lPrjIdx As Integer
            Dim lLocIdx As Integer
            Dim lInvIdx As Integer
            Dim lKey As FKey
            Dim lKeyList As New List(Of FKey)
            Dim pFClass As IFeatureClass = pTopGeODinLayerWithSelection.FeatureClass
            Dim pFLayer2 As IFeatureLayer2 = pTopGeODinLayerWithSelection
            Dim pDisplayString As IDisplayString = pTopGeODinLayerWithSelection
            Dim lDisplayField As String = pFLayer2.DisplayField

            lOIDIdx = pFClass.FindField(pFClass.OIDFieldName)
            pFClass.FindField(pFClass.ShapeFieldName)
            lPrjIdx = pFClass.FindField(mQry.FieldNames(GeODinDatabase.EnumFieldName.PrjID))
            lLocIdx = pFClass.FindField(mQry.FieldNames(GeODinDatabase.EnumFieldName.LocID))
            lInvIdx = pFClass.FindField(mQry.FieldNames(GeODinDatabase.EnumFieldName.InvID))

            Dim pSelSet As ISelectionSet = CType(pTopGeODinLayerWithSelection, IFeatureSelection).SelectionSet
            Dim lRecycling As Boolean = False
            Dim pFCursor As IFeatureCursor
            Dim pFeature As IFeature
            ' The cursor is non-recycling, so each feature returned stays valid while its key is
            ' built. The cursor is released after the loop.
            pSelSet.Search(Nothing, lRecycling, pFCursor)
            pFeature = pFCursor.NextFeature
            While pFeature IsNot Nothing
                lKey = New FKey(CStr(pFeature.Value(lOIDIdx)), pFeature.Shape)
                lKey.DName = pDisplayString.FindDisplayString(pFeature)
                If lPrjIdx > -1 Then lKey.PrjID = CStr(pFeature.Value(lPrjIdx))
                If lLocIdx > -1 Then lKey.LocID = CStr(pFeature.Value(lLocIdx))
                If lInvIdx > -1 Then lKey.InvID = CStr(pFeature.Value(lInvIdx))
                lKeyList.Add(lKey)
                pFeature = pFCursor.NextFeature
            End While
            TELVIRIX.telvirixCommon.Release(pFCursor)
            Return lKeyList
        End Function

        ''' <summary>
        ''' Names must be a string array; anything else throws and is ignored. Only a reload that
        ''' lists this tool's settings key refreshes Layout.
        ''' </summary>
        Public Overridable Sub OnSettingsChanged(ByVal Sender As Object, ByVal Names As Object)
            Try
                If CType(Names, String()).Contains(PropName) Then
                    _Layout = CStr(GeODinXtn.ocSettings.GetProperty(PropName))
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Partial Public Class ComToolGetImage
        Inherits ComToolBase

        ''' <summary>
        ''' Renders one image per selected key through the COM program and places each image as a
        ''' graphic element at its feature, on a new graphics sublayer. The Friend Param fields hold
        ''' the settings that ComParamsBuild and GetParams read. The options dialog receives this
        ''' tool through its Tag.
        ''' </summary>
        Private mCnt As Integer
        Private mMap As IMap
        Private mParamDelimiter As Char = ";"c
        ''' <summary>
        ''' The marker # only means that a temp folder should be used. Execute replaces it with a
        ''' new folder on every run, while an empty string would make GetImage return the data
        ''' itself.
        ''' </summary>
        Private mTmpDir As String = "#"
        ' The dialog's icon is made once, so its native icon handle is not made anew for each dialog.
        Private Shared ReadOnly mIcoGetImage As Icon = Icon.FromHandle(My.Resources.cmdComToolSelection_16.GetHicon())

        Friend LyrName As String
        Friend OutPageCount As Integer
        Friend ParamGlxVersion As String = ""
        Friend ParamGlxScale As String = CStr(0)
        Friend ParamGlxPageNo As Integer = 1
        Friend ParamImgType As Integer = 21
        Friend ParamImgResolution As Integer = 0
        Friend ParamImgCompression As Integer = 50
        Friend ParamGraSize As Double = 100
        Friend ParamGraAnchorPnt As esriAnchorPointEnum = esriAnchorPointEnum.esriTopLeftCorner
        Friend ParamGraXOffset As Double = 0
        Friend ParamGraYOffset As Double = 0

        Friend ReadOnly Property Map() As IMap
            Get
                Return mMap
            End Get
        End Property

        Public Sub New(ByVal aDesc As Integer, ByVal aMethID As Integer)
            MyBase.New(aDesc, enumComToolType.ToolSelection, aMethID, 0)
        End Sub

        Friend ReadOnly Property QryName() As Object
            Get
                Return mQry.Name
            End Get
        End Property

        ''' <summary>
        ''' Reads the query and keys, requires at least one key, selects the query, looks up a
        ''' geographic transformation and shows the options dialog at the active view's corner.
        ''' After OK it fetches one image per key, adds a graphics layer, aligns coordinates and
        ''' inserts the images. Cancel returns 0 without changes. Errors are shown in a message box,
        ''' and 0 is returned either way.
        ''' </summary>
        Friend Overrides Function Execute(ByRef aFLayer As IFeatureLayer) As Integer
            Dim pGeoTrans As IGeoTransformation
            Dim lDirection As esriTransformDirection
            Dim pFromSR As ISpatialReference3
            Dim pToSR As ISpatialReference3
            Dim pMapDoc As IMapDocument = GeODinModule.gGeODin.Application.Document
            mMap = pMapDoc.ActiveView.FocusMap
            mQry = GeODinQuery.GetQryFromFLayer(aFLayer)
            mKeyList = SetKeyList(aFLayer)

            Dim pSR As ISpatialReference
            Dim lRect As Rectangle
            Dim lFrm As frmComToolGetImage
            Dim lParams As String
            Dim pGLayer As IGraphicsLayer
            Try
                If mKeyList.Count = 0 Then
                    Throw New ApplicationException(GeODinModule.gGeODin.GetResTerm("comToolMsg_0020001"))
                End If
                If mGdObject.SelectObject(mQry) <> 0 Then
                    Throw New Drametix.GeODinXtn.Exceptions.GeODinComException(mGdObject.ExceptionValue, mGdObject.ExceptionMsg)
                End If
                ' pGeoTrans and lDirection are filled by reference. The branch further down treats
                ' a Nothing transformation as none being available.
                TELVIRIX.ArcGIS.modArcGIS.FindGeoTransformation(mMap, aFLayer, lDirection, pGeoTrans)

                lRect = GeODinModule.gGeODin.GetActiveViewRectangle()
                lFrm = New frmComToolGetImage
                lFrm.Help.HelpNamespace = GeODinModule.gGeODin.GetResHelp()
                lFrm.Text = GeODinModule.gGeODin.GetResTitle(, Text)
                lFrm.Icon = mIcoGetImage
                lFrm.ShowIcon = True
                ' The dialog gets this tool through Tag and opens at the active view's top-left
                ' corner.
                lFrm.Tag = Me
                lFrm.StartPosition = FormStartPosition.Manual
                lFrm.Left = lRect.Left
                lFrm.Top = lRect.Top
                Dim lDlgRes As DialogResult = lFrm.ShowDialog()
                lFrm.Dispose()
                If lDlgRes <> DialogResult.OK Then Return 0

                ' Because mTmpDir is never empty after the first run, each run creates another
                ' folder, for example anGetImage_ plus a random file name, under the extension's
                ' temp path.
                If mTmpDir <> "" Then
                    mTmpDir = "anGetImage_" & Path.GetRandomFileName()
                    mTmpDir = Path.Combine(GeODinModule.gGeODin.TempPath, mTmpDir)
                    Directory.CreateDirectory(mTmpDir)
                End If
                mCnt = 0
                ' The template is built once and filled per key. Each key's Tag then holds the
                ' returned file path, or the raw data when no temp folder is used.
                lParams = ComParamsBuild()
                For Each lKey As FKey In mKeyList
                    lKey.Tag = GetImage(lKey.InvID, lParams)
                Next

                ' The sublayer is named LyrName and tied to the feature layer, and GetParams
                ' records the tool settings in its description.
                pGLayer = CType(mMap.BasicGraphicsLayer, ICompositeGraphicsLayer2).AddLayer(LyrName, aFLayer)
                CType(pGLayer, ILayerGeneralProperties).LayerDescription = GetParams()

                ' There are three cases. With equal spatial references, shapes stay as they are.
                ' With different references and no transformation, each non-empty shape is
                ' projected and pSR ends as the reference of the last shape projected. Otherwise
                ' every shape is projected with the transformation and pSR is the map's reference.
                If TELVIRIX.telvirixCommon.CompareSpatialReferences(mQry.SpatialReference, mMap.SpatialReference) Then
                    pSR = mQry.SpatialReference
                ElseIf pGeoTrans Is Nothing Then
                    pSR = mQry.SpatialReference
                    For Each lKey As FKey In mKeyList.FindAll(Function(aFKey) Not aFKey.ShapeIsEmpty)
                        pSR = lKey.Project(mQry.SpatialReference, mMap.SpatialReference)
                    Next
                Else
                    Dim pMapPCS As IProjectedCoordinateSystem5 = mMap.SpatialReference
                    Dim pQryPCS As IProjectedCoordinateSystem5 = mQry.SpatialReference
                    pGeoTrans.GetSpatialReferences(pFromSR, pToSR)
                    pSR = mMap.SpatialReference
                    For Each lKey As FKey In mKeyList
                        lKey.ProjectEx(mQry.SpatialReference, pSR, lDirection, pGeoTrans)
                    Next
                End If

                ' InsertImage skips keys whose shape is empty, so features without geometry get no
                ' picture.
                For Each lKey As FKey In mKeyList
                    lKey.InsertImage(pSR, pGLayer, ParamGraSize, ParamGraAnchorPnt, ParamGraXOffset, ParamGraYOffset)
                Next
                pMapDoc.ActiveView.Refresh()

            Catch ex As Drametix.GeODinXtn.Exceptions.GeODinComException
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "GeODin Error")
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, GeODinModule.gGeODin.GetResTitle(, Text))
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Builds a format template rather than final text. The literal {0}, {1} and {2} are
        ''' inserted as values so they survive this step, and GetImage later fills them with the
        ''' InvID, the output file and the hash. The OutFileName line is present only when a temp
        ''' folder is in use.
        ''' </summary>
        Private Function ComParamsBuild() As Object
            Dim lExecute As String = "ProducePortalImage"
            Dim lParams As String
            lParams = "[Params]" & String.Format("{0}EXECUTE={1}{0}LAYOUT={2}{0}PageNumber={3}{0}Scale={4}{0}VersionName={5}", vbCrLf, lExecute, Layout, ParamGlxPageNo, ParamGlxScale, ParamGlxVersion, "{1}")
            lParams = lParams + IIf(mTmpDir = "", "", String.Format("{0}OutFileName={1}", vbCrLf, "{1}"))
            lParams = lParams & String.Format("{0}ArcGeODin={1}", vbCrLf, "{2}")
            lParams = lParams & String.Format("{0}[Database]{0}Name={1}{0}Username={2}{0}Password={3}", vbCrLf, mQry.Database.Name, mQry.Database.AppUsr, mQry.Database.AppPwd)
            lParams = lParams & String.Format("{0}[Objects]{0}ObjectID1={1}", vbCrLf, "{0}")
            lParams = lParams & String.Format("{0}[Image]{0}ImageType={1}{0}Resolution={2}{0}Compression={3}", vbCrLf, ParamImgType, ParamImgResolution, ParamImgCompression)
            Return lParams
        End Function

        ''' <summary>
        ''' Builds the layer description as CR LF separated key=value lines with semicolons between
        ''' parts: INF=ArcGeODin.&lt;tool name&gt;;&lt;time in sortable format&gt;, QRY=&lt;query
        ''' name&gt;;&lt;GUID&gt;, SRN=&lt;spatial reference name&gt;, GLO=&lt;layout&gt; and
        ''' GRA=&lt;size&gt;;&lt;anchor&gt;;&lt;x offset&gt;;&lt;y offset&gt;. The first line has no
        ''' leading break because its {0} is empty.
        ''' </summary>
        Private Function GetParams() As String
            Dim lParams As String = ""
            lParams = lParams & String.Format("{0}{2}={3}.{4}{1}{5:s}", "", mParamDelimiter, "INF", "ArcGeODin", Name, Date.Now)
            lParams = lParams & String.Format("{0}{2}={3}{1}{4}", vbCrLf, mParamDelimiter, "QRY", mQry.Name, mQry.GUID)
            lParams = lParams & String.Format("{0}{2}={3}", vbCrLf, mParamDelimiter, "SRN", mQry.SpatialReference.Name)
            lParams = lParams & String.Format("{0}{2}={3}", vbCrLf, mParamDelimiter, "GLO", Layout)
            lParams = lParams & String.Format("{0}{2}={3}{1}{4}{1}{5}{1}{6}", vbCrLf, mParamDelimiter, "GRA", ParamGraSize, ParamGraAnchorPnt, ParamGraXOffset, ParamGraYOffset)
            Return lParams
        End Function

        Private Sub SetParams(ByVal aParamString As String)
            Dim mExpSec As New Regex("(\s*)\[(?<sec>\S+)\](\s*)")
            Dim mExpVal As New Regex("(\s*)(?<key>\w+)(\s*)=(\s*)(?<val>.+)(\s*)")
            Dim mExpMAt As Match

            For Each mLine As String In Split(aParamString, vbCrLf)
                mExpMAt = mExpVal.Match(mLine)
                If mExpMAt.Success Then
                    Select Case mExpMAt.Groups("key").Value.ToUpper
                        Case "GDB"
                        Case "QRY"
                        Case "GLO"
                        Case "GRA"
                    End Select
                End If
            Next
        End Sub

        ''' <summary>
        ''' The output file is an&lt;InvID&gt;.emf inside the temp folder, or empty when no folder
        ''' is used. lRes starts at 9, so only a value of 0 after ProduceData counts as success. On
        ''' success the file path is returned, or the data when there is no file. On failure the
        ''' data's text becomes the exception message.
        ''' </summary>
        Private Function GetImage(ByRef aInvID As String, ByVal aParams As String) As Object
            Dim lParams As String
            Dim lRes As Integer
            Dim lData As Object
            Dim lFile As String

            If mTmpDir = "" Then
                lFile = ""
            Else
                lFile = Path.Combine(mTmpDir, String.Format("an{0}.emf", aInvID))
            End If
            ' Fills the template built by ComParamsBuild: {0} gets the InvID, {1} the file and {2}
            ' the hash; the registration handle is passed as a fourth argument.
            lParams = String.Format(aParams, aInvID, lFile, GetHash(), mGdObject.RegHandle)
            lRes = 9
            lData = mGdObject._ComObject.ProduceData(lParams, lRes)
            If lRes = 0 Then
                GetImage = IIf(lFile = "", lData, lFile)
            Else
                GetImage = Nothing
                Throw New ApplicationException(lData.ToString)
            End If
        End Function

        ''' <summary>
        ''' The value is the MD5 of yyyyMMdd, a hyphen and the reversed licence key, so it changes
        ''' from day to day. GetImage puts it into the template's ArcGeODin line.
        ''' </summary>
        Private Function GetHash() As String
            Dim lKey As String = StrReverse(mGdObject._ComObject.LicenceKey)
            Return TELVIRIX.modCommon.GetMd5Hash(String.Format("{0}-{1}", Date.Now.ToString("yyyyMMdd"), lKey))
        End Function

        Public Overrides Sub OnSettingsChanged(ByVal Sender As Object, ByVal Names As Object)
            Try
                If CType(Names, String()).Contains(PropName) Then
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Opens a picture window for a layer and renders images on demand per InvID through GetImage.
    ''' Images can be cached as ox&lt;InvID&gt;.emf files in a temp folder that Execute creates on
    ''' each run.
    ''' </summary>
    Public Class ComToolShowImage
        Inherits ComToolBase

        Private mParamDelimiter As Char = ";"c
        Private mTmpDir As String = "#"
        Private mParams As String

        Friend LyrName As String
        Friend OutPageCount As Integer
        Friend ParamGlxVersion As String = ""
        Friend ParamGlxScale As String = CStr(0)
        Friend ParamGlxPageNo As Integer = 1
        Friend ParamImgType As Integer = 21
        Friend ParamImgResolution As Integer = 0
        Friend ParamImgCompression As Integer = 50
        Friend ParamGraSize As Double = 100
        Friend ParamGraAnchorPnt As esriAnchorPointEnum = esriAnchorPointEnum.esriTopLeftCorner
        Friend ParamGraXOffset As Double = 0
        Friend ParamGraYOffset As Double = 0

        Public Sub New(ByVal aDesc As Integer, ByVal aMethID As Integer)
            MyBase.New(aDesc, 6, aMethID, 0)
        End Sub

        Friend ReadOnly Property QryName() As Object
            Get
                Return mQry.Name
            End Get
        End Property

        ''' <summary>
        ''' Creates the temp folder and builds the template before the picture window opens.
        ''' ComParamsBuild throws when the query cannot be selected, and since there is no catch
        ''' here, that exception reaches the caller.
        ''' </summary>
        Friend Overrides Function Execute(ByRef aFLayer As IFeatureLayer) As Integer
            mQry = GeODinQuery.GetQryFromFLayer(aFLayer)
            If mTmpDir <> "" Then
                mTmpDir = "oxGetImage_" & Path.GetRandomFileName()
                mTmpDir = Path.Combine(GeODinModule.gGeODin.TempPath, mTmpDir)
                Directory.CreateDirectory(mTmpDir)
            End If
            mParams = ComParamsBuild()
            OxComToolFrmPicture.ShowPicture(aFLayer, Me)
            Return 0
        End Function

        ''' <summary>
        ''' The query is selected before the template is built. A non-zero code becomes a COM
        ''' exception carrying the wrapper's code and message.
        ''' </summary>
        Private Function ComParamsBuild() As Object
            If mGdObject.SelectObject(mQry) <> 0 Then
                Throw New Drametix.GeODinXtn.Exceptions.GeODinComException(mGdObject.ExceptionValue, mGdObject.ExceptionMsg)
            End If
            Return ComParamsBuild(mQry)
        End Function

        Private Function ComParamsBuild(ByRef aQuery As GeODinQuery) As Object
            Dim lExecute As String = "ProducePortalImage"
            Dim lParams As String
            lParams = "[Params]" & String.Format("{0}EXECUTE={1}{0}LAYOUT={2}{0}PageNumber={3}{0}Scale={4}{0}VersionName={5}", vbCrLf, lExecute, Layout, ParamGlxPageNo, ParamGlxScale, ParamGlxVersion, "{1}")
            lParams = lParams + IIf(mTmpDir = "", "", String.Format("{0}OutFileName={1}", vbCrLf, "{1}"))
            lParams = lParams & String.Format("{0}ArcGeODin={1}", vbCrLf, "{2}")
            lParams = lParams & String.Format("{0}[Database]{0}Name={1}{0}Username={2}{0}Password={3}", vbCrLf, aQuery.Database.Name, aQuery.Database.AppUsr, aQuery.Database.AppPwd)
            lParams = lParams & String.Format("{0}[Objects]{0}ObjectID1={1}", vbCrLf, "{0}")
            lParams = lParams & String.Format("{0}[Image]{0}ImageType={1}{0}Resolution={2}{0}Compression={3}", vbCrLf, ParamImgType, ParamImgResolution, ParamImgCompression)
            Return lParams
        End Function

        ''' <summary>
        ''' With aKeepIfExists and a temp folder, an existing file is reused without a COM call.
        ''' Otherwise the data is produced and converted to an Image, and the method returns either
        ''' that Image or the file path, depending on whether a file name was used.
        ''' </summary>
        Private Function GetImage(ByRef aInvID As String, ByVal aParams As String, Optional ByVal aKeepIfExists As Boolean = False) As Object
            Dim lParams As String
            Dim lRes As Integer
            Dim lData As Object
            Dim lImage As Image
            Dim lFile As String
            Dim lKeep As Boolean

            If mTmpDir = "" Then
                lFile = ""
                lKeep = False
            Else
                lFile = Path.Combine(mTmpDir, String.Format("ox{0}.emf", aInvID))
                lKeep = aKeepIfExists
            End If

            If lKeep AndAlso File.Exists(lFile) Then
                GetImage = lFile
            Else
                lParams = String.Format(aParams, aInvID, lFile, GetHash(), mGdObject.RegHandle)
                lRes = 9
                lData = mGdObject._ComObject.ProduceData(lParams, lRes)
                If lRes = 0 Then
                    lImage = GeODin.ocGeODinApplication.convertToImage(lData)
                    GetImage = IIf(lFile = "", lImage, lFile)
                Else
                    GetImage = Nothing
                    Throw New ApplicationException(lData.ToString)
                End If
            End If
        End Function

        ''' <summary>
        ''' Clears mTmpDir for the duration of the call, so the template has no OutFileName line and
        ''' GetImage returns the Image itself. The Finally block restores the folder even when an
        ''' error is thrown.
        ''' </summary>
        Public Function GetDrawingImage(ByVal aInvID As String) As Image
            Dim lParams As String
            Dim lTmpDir As String = mTmpDir
            mTmpDir = ""
            Try
                lParams = ComParamsBuild()
                GetDrawingImage = GetImage(aInvID, lParams, False)
            Finally
                mTmpDir = lTmpDir
            End Try
        End Function

        ''' <summary>
        ''' Works like the other overload but for a given query, which is selected first. mQry is
        ''' not changed, so the tool's own query stays as Execute set it.
        ''' </summary>
        Public Function GetDrawingImage(ByVal aQuery As GeODinQuery, ByRef aInvID As String) As Image
            Dim lParams As String
            Dim lTmpDir As String = mTmpDir
            mTmpDir = ""
            Try
                If mGdObject.SelectObject(aQuery) <> 0 Then
                    Throw New Drametix.GeODinXtn.Exceptions.GeODinComException(mGdObject.ExceptionValue, mGdObject.ExceptionMsg)
                End If
                lParams = ComParamsBuild(aQuery)
                GetDrawingImage = GetImage(aInvID, lParams, False)
            Catch ex As Exception
                Throw ex
            Finally
                mTmpDir = lTmpDir
            End Try
        End Function

        Private Function GetHash() As String
            Dim lKey As String = StrReverse(mGdObject._ComObject.LicenceKey)
            Return TELVIRIX.modCommon.GetMd5Hash(String.Format("{0}-{1}", Date.Now.ToString("yyyyMMdd"), lKey))
        End Function
    End Class
#End Region

    ''' <summary>
    ''' Represents one selected feature: its object ID, a shape passed through CloneMe, the project,
    ''' location and InvID values, and a display name that starts as the object ID. Tag is set by
    ''' the image tools to a file path or to image data.
    ''' </summary>
    Public Class FKey
        Private _ObjID As String
        Private _Shape As IGeometry
        Private _PrjID As String
        Private _LocID As String
        Private _InvID As String
        Private _DName As String
        Private _Tag As Object

        Public Sub New(ByVal aObjID As String, ByVal aShape As IGeometry)
            _ObjID = aObjID
            _Shape = TELVIRIX.telvirixCommon.CloneMe(aShape)
            DName = aObjID
            Tag = Nothing
        End Sub
        ''' <summary>
        ''' Field positions come from the query's field names. A field missing from the feature's
        ''' table gives index -1 and leaves the matching property Nothing.
        ''' </summary>
        Public Sub New(ByVal aXQuery As GeODinQuery, ByVal aFeature As IFeature)
            Dim mSDI As Integer
            Dim mLOC As Integer
            Dim mINV As Integer
            _ObjID = aFeature.OID
            _Shape = TELVIRIX.telvirixCommon.CloneMe(aFeature.Shape)
            DName = _ObjID
            Tag = Nothing

            With aFeature.Fields
                mSDI = .FindField(aXQuery.FieldNames.Item(GeODinDatabase.EnumFieldName.PrjID))
                mLOC = .FindField(aXQuery.FieldNames.Item(GeODinDatabase.EnumFieldName.LocID))
                mINV = .FindField(aXQuery.FieldNames.Item(GeODinDatabase.EnumFieldName.InvID))
            End With
            If mSDI > -1 Then PrjID = aFeature.Value(mSDI)
            If mLOC > -1 Then LocID = aFeature.Value(mLOC)
            If mINV > -1 Then InvID = aFeature.Value(mINV)
        End Sub

        Public ReadOnly Property ObjID() As String
            Get
                Return _ObjID
            End Get
        End Property
        Public ReadOnly Property ShapeIsEmpty() As Boolean
            Get
                Return _Shape.IsEmpty
            End Get
        End Property
        Public Property PrjID() As String
            Get
                Return _PrjID
            End Get
            Set(ByVal value As String)
                _PrjID = value
            End Set
        End Property
        Public Property LocID() As String
            Get
                Return _LocID
            End Get
            Set(ByVal value As String)
                _LocID = value
            End Set
        End Property
        Public Property InvID() As String
            Get
                Return _InvID
            End Get
            Set(ByVal value As String)
                _InvID = value
            End Set
        End Property
        Public Property DName() As String
            Get
                Return _DName
            End Get
            Set(ByVal value As String)
                _DName = value
            End Set
        End Property
        Public Property Tag() As Object
            Get
                Return _Tag
            End Get
            Set(ByVal value As Object)
                _Tag = value
            End Set
        End Property

        ''' <summary>
        ''' Assigns the source reference to the shape and then projects it in place. The returned
        ''' reference is the shape's after projection, which ComToolGetImage keeps as pSR.
        ''' </summary>
        Public Function Project(ByRef aFromSR As ISpatialReference, ByVal aToSR As ISpatialReference) As Object
            With CType(_Shape, IGeometry2)
                .SpatialReference = aFromSR
                .Project(aToSR)
                Return .SpatialReference
            End With
        End Function

        ''' <summary>
        ''' Empty shapes are left unchanged. Otherwise the shape is projected in place with the
        ''' given transformation and direction.
        ''' </summary>
        Public Sub ProjectEx(ByRef aFromSR As ISpatialReference,
                             ByVal aToSR As ISpatialReference,
                             ByVal aDirection As esriTransformDirection,
                             ByRef aGeoTrans As IGeoTransformation)
            If _Shape.IsEmpty Then Exit Sub

            With CType(_Shape, IGeometry2)
                .SpatialReference = aFromSR
                .ProjectEx(aToSR, aDirection, aGeoTrans, False, 0, 0)
            End With
        End Sub

        ''' <summary>
        ''' Places the picture like InsertImage, but sets no spatial reference or name and does not
        ''' keep the aspect ratio.
        ''' </summary>
        Public Sub GraphicAddToLayer(ByRef aGLayer As IGraphicsLayer,
                                     ByVal aSize As Double,
                                     Optional ByVal aAnchorPnt As esriAnchorPointEnum = esriAnchorPointEnum.esriTopLeftCorner,
                                     Optional ByVal aXOffset As Double = 0,
                                     Optional ByVal aYOffest As Double = 0)
            Dim mMCX As Double
            Dim mMCY As Double
            Dim mIMGW As Double
            Dim mIMGH As Double
            Dim mEL_W As Double
            Dim mEL_H As Double

            If _Shape.IsEmpty Then Exit Sub

            Dim mGC As IGraphicsContainer = aGLayer

            Dim mGDS As IGeoDataset = aGLayer

            Dim mPE As IPictureElement3 = New EmfPictureElement

            Dim mElement As IElement
            Dim mShape As IGeometry = New Envelope

            mPE.SavePictureInDocument = True
            mPE.MaintainAspectRatio = False
            If TypeOf Me.Tag Is String Then mPE.ImportPictureFromFile(Me.Tag)
            mPE.QueryIntrinsicSize(mIMGW, mIMGH)

            If mIMGW < mIMGH Then
                mEL_W = (aSize * mIMGW) / mIMGH
                mEL_H = aSize

            Else
                mEL_W = aSize
                mEL_H = (aSize * mIMGH) / mIMGW

            End If
            mMCX = (_Shape.Envelope.XMin + _Shape.Envelope.XMax) / 2 + aXOffset
            mMCY = (_Shape.Envelope.YMin + _Shape.Envelope.YMax) / 2 + aYOffest

            Select Case aAnchorPnt
                Case esriAnchorPointEnum.esriTopLeftCorner : CType(mShape, IEnvelope).PutCoords(mMCX, mMCY - mEL_H, mMCX + mEL_W, mMCY)
                Case esriAnchorPointEnum.esriTopMidPoint : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W / 2, mMCY - mEL_H, mMCX + mEL_W / 2, mMCY)
                Case esriAnchorPointEnum.esriTopRightCorner : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W, mMCY - mEL_H, mMCX, mMCY)

                Case esriAnchorPointEnum.esriLeftMidPoint : CType(mShape, IEnvelope).PutCoords(mMCX, mMCY - mEL_H / 2, mMCX + mEL_W, mMCY + mEL_H / 2)
                Case esriAnchorPointEnum.esriCenterPoint : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W / 2, mMCY - mEL_H / 2, mMCX + mEL_W / 2, mMCY + mEL_H / 2)
                Case esriAnchorPointEnum.esriRightMidPoint : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W, mMCY - mEL_H / 2, mMCX, mMCY + mEL_H / 2)

                Case esriAnchorPointEnum.esriBottomLeftCorner : CType(mShape, IEnvelope).PutCoords(mMCX, mMCY, mMCX + mEL_W, mMCY + mEL_H)
                Case esriAnchorPointEnum.esriBottomMidPoint : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W / 2, mMCY, mMCX + mEL_W / 2, mMCY + mEL_H)
                Case esriAnchorPointEnum.esriBottomRightCorner : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W, mMCY, mMCX, mMCY + mEL_H)

                Case Else : CType(mShape, IEnvelope).PutCoords(mMCX, mMCY - mEL_H, mMCX + mEL_W, mMCY)
            End Select

            mElement = mPE
            mElement.Geometry = mShape
            mGC.AddElement(mElement, 0)
            TELVIRIX.telvirixCommon.Release(mPE)
        End Sub

        ''' <summary>
        ''' Places the picture from Tag as an element near the shape. The picture's longer side gets
        ''' aSize map units and the other side keeps its proportion, so a 200 by 100 picture with
        ''' aSize 100 becomes 100 by 50. The reference point is the centre of the shape's envelope
        ''' plus the offsets.
        ''' </summary>
        Public Sub InsertImage(ByRef aSR As ISpatialReference,
                               ByRef aGLayer As IGraphicsLayer,
                               ByVal aSize As Double,
                               Optional ByVal aAnchorPnt As esriAnchorPointEnum = esriAnchorPointEnum.esriTopLeftCorner,
                               Optional ByVal aXOffset As Double = 0,
                               Optional ByVal aYOffest As Double = 0)
            Dim mMCX As Double
            Dim mMCY As Double
            Dim mIMGW As Double
            Dim mIMGH As Double
            Dim mEL_W As Double
            Dim mEL_H As Double

            If _Shape.IsEmpty Then Exit Sub

            Dim mGC As IGraphicsContainer = aGLayer
            Dim mPE As IPictureElement4 = New EmfPictureElement
            Dim mElement As IElement
            Dim mShape As IGeometry = New Envelope

            mPE.SavePictureInDocument = True
            mPE.MaintainAspectRatio = True

            ' Only a string Tag is imported, as a file path; any other Tag leaves the element
            ' without a picture.
            If TypeOf Me.Tag Is String Then mPE.ImportPictureFromFile(Me.Tag)
            mPE.QueryIntrinsicSize(mIMGW, mIMGH)

            If mIMGW < mIMGH Then
                mEL_W = (aSize * mIMGW) / mIMGH
                mEL_H = aSize

            Else
                mEL_W = aSize
                mEL_H = (aSize * mIMGH) / mIMGW

            End If
            mMCX = (_Shape.Envelope.XMin + _Shape.Envelope.XMax) / 2 + aXOffset
            mMCY = (_Shape.Envelope.YMin + _Shape.Envelope.YMax) / 2 + aYOffest

            ' The anchor names which point of the element sits on the reference point. For
            ' example, with reference point (500, 300) and an element of 100 by 50, top-left gives
            ' the envelope 500,250 to 600,300 and centre gives 450,275 to 550,325. Unknown anchors
            ' behave like top-left.
            Select Case aAnchorPnt
                Case esriAnchorPointEnum.esriTopLeftCorner : CType(mShape, IEnvelope).PutCoords(mMCX, mMCY - mEL_H, mMCX + mEL_W, mMCY)
                Case esriAnchorPointEnum.esriTopMidPoint : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W / 2, mMCY - mEL_H, mMCX + mEL_W / 2, mMCY)
                Case esriAnchorPointEnum.esriTopRightCorner : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W, mMCY - mEL_H, mMCX, mMCY)

                Case esriAnchorPointEnum.esriLeftMidPoint : CType(mShape, IEnvelope).PutCoords(mMCX, mMCY - mEL_H / 2, mMCX + mEL_W, mMCY + mEL_H / 2)
                Case esriAnchorPointEnum.esriCenterPoint : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W / 2, mMCY - mEL_H / 2, mMCX + mEL_W / 2, mMCY + mEL_H / 2)
                Case esriAnchorPointEnum.esriRightMidPoint : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W, mMCY - mEL_H / 2, mMCX, mMCY + mEL_H / 2)

                Case esriAnchorPointEnum.esriBottomLeftCorner : CType(mShape, IEnvelope).PutCoords(mMCX, mMCY, mMCX + mEL_W, mMCY + mEL_H)
                Case esriAnchorPointEnum.esriBottomMidPoint : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W / 2, mMCY, mMCX + mEL_W / 2, mMCY + mEL_H)
                Case esriAnchorPointEnum.esriBottomRightCorner : CType(mShape, IEnvelope).PutCoords(mMCX - mEL_W, mMCY, mMCX, mMCY + mEL_H)

                Case Else : CType(mShape, IEnvelope).PutCoords(mMCX, mMCY - mEL_H, mMCX + mEL_W, mMCY)
            End Select

            mElement = mPE
            mElement.Geometry = mShape
            ' The element is given the caller's spatial reference, and AutoTransform is turned on.
            ' Its name is the key's display name.
            With CType(mElement, IElementProperties3)
                .SpatialReference = aSR
                .AutoTransform = True
                .Name = Me.DName
            End With
            mElement.Locked = False 'soll das Image weiterhin verschiebbar bleiben!!!
            mGC.AddElement(mElement, 0)
            TELVIRIX.telvirixCommon.Release(mPE)
        End Sub
    End Class

    ''' <summary>
    ''' Keine, the value 0, is what the constructor sets for Method. The numbers 9 to 11 have no
    ''' member.
    ''' </summary>
    Public Enum enumMethod As Integer
        Keine = 0
        Datenerfassung = 1
        GrafikBearbeiten = 2
        MesswerteBearbeiten = 3
        GrafikdateOeffnen = 4
        ProfilschnittStarten = 5
        LageplanStarten = 6
        DokumentVoransicht = 7
        DokumentOeffnen = 8
        MesswerteImportieren = 12
        GrafikBerichtDrucken = 13
        PluginStarten = 14
    End Enum

End Class
