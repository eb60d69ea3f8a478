' Keeps the extension's settings in two ArcObjects property sets. One holds application defaults
' built from My.Settings and the GeODin installation lookup. The other holds user values loaded
' from a user.config file under the roaming AppData folder, optionally chained to a separate
' configuration file named inside it. A single shared instance, reached through GetSelf, serves
' the shared accessors. Its constructor builds the defaults, creates user.config on first run
' (migrating legacy registry values and copying layer templates), and then reloads. Getters read
' the user set first and fall back to the defaults. Option Compare Text makes every "=" and "<>"
' string comparison below case-insensitive, including the file-path and GUID checks.
Option Compare Text

Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports AO = ESRI.ArcGIS
Imports ArcMapClassGeODin.TELVIRIX

Imports oxModul = ArcMapClassGeODin.oxModul

Namespace GeODinXtn
''' <summary>
''' The shared Self field keeps one live instance. The instance's property sets are serialized to
''' files through ArcObjects blob streams.
''' </summary>
<System.Serializable()>
Public Class ocSettings

    ''' <summary>
    ''' This is assigned by every constructor call, so the most recently constructed instance wins.
    ''' GetSelf creates one only when it is still Nothing.
    ''' </summary>
    Private Shared Self As ocSettings

#Region " Declarations "

    '<see cref="mAppPropSet">PropertySet holds Application Settings (*My.Settings*)</see>
    Private mAppPropSet As AO.esriSystem.PropertySetClass
    '<see cref="mUsrPropSet">PropertySet holds User Settings (user.config und <see cref="ConfFile"></see>)</see>
    Private mUsrPropSet As AO.esriSystem.PropertySetClass

    '<see cref="_UserPath">Path to read/save Application Settings (user.config)</see>
    Private _UserPath As String
    '<see cref="_ConfFile">Filename of Configuration File</see>
    Private _ConfFile As String
    '<see cref="XtnGeODinAF">Holds GeODin Installation Path</see>
    Private _XtnGeODinAF As String

    '<see cref="_QryMinScale">holds Scale Denominator for GeODin-Query</see>
    Private _QryMinScale As Double
    '<see cref="_QryExtentType">holds GeODin Query Extent Name</see>
    Private _QryExtentType As oxModul.geodinQueryExtentType4Xtn

    '<see cref="_TelvirixSpatialReference">holds used Coordinatesystem of the loaded Project</see>
    Private _TelvirixSpatialReference As AO.Geometry.ISpatialReference
    ''' <exclude></exclude>
    Public Event SettingsLoaded(ByVal Obj As Object, ByVal Names As Object)
#End Region

#Region " Constructor "

    ''' <exclude></exclude>
    Public Sub New()
        ' Self must be set before the remaining steps, because OnAfterLoad (reached through Reload
        ' and Load) and the SpatialReference fallback go through Self.mAppPropSet. Initialize must
        ' run before SetUserPath, because OnMissingUserFile copies the defaults. _UserPath must be
        ' set before Reload, because Reload reads UserFile.
        Self = Me
        Initialize()
        SetUserPath()
        Reload()
    End Sub

#End Region

#Region " Properties "

    '''     <exclude>
    Friend ReadOnly Property UserProperties() As String()
        Get
            ' These keys are excluded when Load follows usrConfFile into a configuration file, so
            ' the per-user values from user.config are not overwritten by that file.
            Return New String() {"usrTimeOut", "usrLanguage", "usrConfFile", "usrGeODinAF"}
        End Get
    End Property

    Friend Shared ReadOnly Property AppGUID() As String
        Get
            ' This UID is written as savGUID on every save, and OnAfterLoad compares against it to
            ' reject files written for another extension.
            Return CType(GeODinBase.Item.ExtensionUID, AO.esriSystem.IUID).Value.ToString
        End Get
    End Property
    Friend Shared ReadOnly Property AppName() As String
        Get
            Return My.Application.Info.ProductName
        End Get
    End Property
    Friend Shared ReadOnly Property AppVersion() As String
        Get
            Dim str As String = My.Application.Info.Version.ToString
            If str.EndsWith(".0") Then str = str.Substring(0, str.LastIndexOf("."))
            Return str
        End Get
    End Property
    Friend Shared ReadOnly Property AppPrefix() As String
        Get
            Return My.MySettings.Default.appPrefix
        End Get
    End Property

    ''' <summary>
    ''' Current used GeODin-Language
    ''' </summary>
    Friend Property XtnLanguage() As String
        Get
            Dim str As String
            ' The getter reads the user set first and falls back to the defaults when that read
            ' throws. An empty or Nothing result becomes "en". The setter writes only to the user
            ' set.
            Try
                str = mUsrPropSet.GetProperty("usrLanguage")
            Catch ex As Exception
                str = mAppPropSet.GetProperty("usrLanguage")
            End Try
            If String.IsNullOrEmpty(str) Then str = "en"
            Return str
        End Get
        Set(ByVal Value As String)
            mUsrPropSet.SetProperty("usrLanguage", Value)
        End Set
    End Property

    ''' <summary>
    ''' GeODin-InstallationPath
    ''' </summary>
    Friend Property XtnGeODinAF() As String
        Get
            ' The getter returns the value cached by Reload, while the setter writes only the
            ' property set. A newly set path is therefore seen here only after the next Reload.
            Return _XtnGeODinAF
        End Get
        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                Value = ""
            Else
                ' A non-empty path is accepted only if it contains geodin.ini. Otherwise the
                ' previously stored value is written back unchanged. An empty or Nothing value
                ' clears the setting to "".
                Dim iniFile As String = Path.Combine(Value, "geodin.ini")
                If Not File.Exists(iniFile) Then
                    Value = CType(mUsrPropSet.GetProperty("usrGeODinAF"), String)    'save old value
                End If
            End If
            mUsrPropSet.SetProperty("usrGeODinAF", Value)
        End Set
    End Property

    ''' <summary>
    ''' GeODin-ConfigrationFile
    ''' </summary>
    Friend Property ConfFile() As String
        Get
            Return _ConfFile
        End Get
        Set(ByVal aConfFile As String)
            _ConfFile = aConfFile
        End Set
    End Property

    ''' <summary>
    ''' LayerTemplate-Directory for Config-Files
    ''' <para>.\<ConfFileName>\<lyr-SubDir></para>
    ''' </summary>
    Friend ReadOnly Property ConfLyrDir() As String
        Get
            ' The path is derived from the configuration file's folder, and the folder is created
            ' on demand. The result is "" when no configuration file is set.
            Return GetFullLyrDir(ConfFile)
        End Get
    End Property
    ''' <summary>
    ''' LayerTemplate-Directory for the User
    ''' <para>.\..\<applicationfolder>\lyr</para>
    ''' </summary>
    Friend ReadOnly Property UserLyrDir() As String
        Get
            Return GetFullLyrDir(UserFile)
        End Get
    End Property
    ''' <summary>
    ''' GeODin-TimeOut
    ''' </summary>
    Friend Property ComTimeOut() As Integer
        Get
            Dim intValue As Integer
            Try
                ' The value falls back to the default when the user set has no usable entry. Both
                ' the getter and the setter apply Math.Abs, so a stored -30 is returned as 30.
                ' Math.Abs throws OverflowException for Integer.MinValue.
                intValue = mUsrPropSet.GetProperty("usrTimeOut")
            Catch ex As Exception
                intValue = mAppPropSet.GetProperty("usrTimeOut")
            End Try
            Return Math.Abs(intValue)
        End Get
        Set(ByVal Value As Integer)
            mUsrPropSet.SetProperty("usrTimeOut", Math.Abs(Value))
        End Set
    End Property
    ''' <summary>
    ''' GeODin-QueryUseDtmExtent
    ''' </summary>
    Friend Property QryExtentType() As oxModul.geodinQueryExtentType4Xtn
        Get
            Return _QryExtentType
        End Get
        Set(ByVal aValue As oxModul.geodinQueryExtentType4Xtn)
            ' Undefined enum values throw before anything is cached or stored, so the field and
            ' the user set stay unchanged.
            If System.Enum.IsDefined(GetType(oxModul.geodinQueryExtentType4Xtn), aValue) Then
                _QryExtentType = aValue
                mUsrPropSet.SetProperty("qryExtentType", _QryExtentType)
            Else
                Throw New ArgumentException("geodinQueryExtentType4Xtn " & aValue & "is not defined!")
            End If
        End Set
    End Property

    ''' <summary>
    ''' GeODin-Query min Scale Denominator
    ''' </summary>
    ''' <exception cref="System.ArgumentException">aValue as Double is Less than 0 or eqals 0!</exception>
    Friend Property QryMinScale() As Double
        Get
            Return _QryMinScale
        End Get
        Set(ByVal aValue As Double)
            ' The absolute value is cached and stored, so -5000 becomes 5000. Zero is stored as 0.
            _QryMinScale = Math.Abs(aValue)
            mUsrPropSet.SetProperty("qryMinScale", _QryMinScale)
        End Set
    End Property

    ''' <summary>
    ''' PointCoordSystem Antwerpen_Merges_Bel_L72 or UTM_WGS84_32N or something else
    ''' <para><See cref="mUsrPropSet">A clone of this settings</See> holds the Spatial Reference of the loaded Project</para>
    ''' </summary>
    Friend Property SpatialReference() As AO.Geometry.ISpatialReference
        Get
            ' The reference is loaded lazily on first access. If the user set has no entry, the
            ' unknown coordinate system is used and recorded in the shared instance's default set,
            ' not in the user set.
            If _TelvirixSpatialReference Is Nothing Then
                Try
                    _TelvirixSpatialReference = mUsrPropSet.GetProperty("telvirixSpatialReference")
                Catch ex As Exception
                    _TelvirixSpatialReference = telvirixCommon.UnknownCoordinateSystem()
                    mAppPropSet.SetProperty("telvirixSpatialReference", Self._TelvirixSpatialReference)
                End Try
            End If
            ' A clone is returned so that callers cannot modify the cached reference.
            Return CType(_TelvirixSpatialReference, AO.esriSystem.IClone).Clone
        End Get
        Set(ByVal value As AO.Geometry.ISpatialReference)
            ' The setter rejects Nothing. It stores the given object itself, not a copy, in both
            ' the field and the user set.
            If value Is Nothing Then Throw New ArgumentNullException("Argument value as ISpatialReference was not defined!")
            _TelvirixSpatialReference = value
            mUsrPropSet.SetProperty("telvirixSpatialReference", _TelvirixSpatialReference)
        End Set
    End Property

    Friend ReadOnly Property UserFile() As String
        Get
            ' This only builds the path and does not create the folder. UserPath, below, creates
            ' the folder on every read.
            Return Path.Combine(_UserPath, "user.config")
        End Get
    End Property
    Friend ReadOnly Property UserPath() As String
        Get
            My.Computer.FileSystem.CreateDirectory(_UserPath)
            Return _UserPath
        End Get
    End Property

    Friend Shared Function getUserPath() As String
        Dim strPath As String
        Dim sCompany As String = My.Application.Info.CompanyName
        Dim sApplName As String = My.Application.Info.ProductName
        ' Only major.minor is used, so builds 1.2.3 and 1.2.7 share the folder "1.2". If the
        ' company name's first word matches "Drametix" in any case, the company part is reduced to
        ' exactly "Drametix".
        Dim sVersion As String = String.Format("{0}.{1}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor)

        'only first string
        If sCompany.Split(" "c)(0).ToUpper = "Drametix".ToUpper Then sCompany = "Drametix"

        ' For example, this gives ApplicationData\Drametix\<product>\1.2.
        strPath = Path.Combine(Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), sCompany), sApplName), sVersion)
        Return strPath
    End Function

#End Region

#Region " Private Methods "

    Private Sub SetUserPath()
        _UserPath = getUserPath()
        ' On first run, user.config is created from defaults here, so that Reload, which loads
        ' UserFile next, has a file to read.
        If Not File.Exists(UserFile) Then OnMissingUserFile()
    End Sub

    Private Function GetFullLyrDir(ByRef aConfigFile As String) As String
        ':Hole oder erstelle die .lyr-Dateien tragende Untermappe relativ zur angegebenen Konfigurationsdatei
        ': Ist keine Konfigurationsdatei angegeben (String.Empty), so wird ein leerer String zurückgegeben (String.Empty)
        Dim strFolder As String
        If String.IsNullOrEmpty(aConfigFile) Then
            strFolder = ""
        Else
            Try
                ' The subfolder name comes from My.Settings. Creating an existing folder is
                ' harmless. Any failure, such as a path with no parent, yields "" instead of an
                ' exception, so GetLyrFiles then returns an empty array.
                strFolder = Path.Combine(My.Computer.FileSystem.GetParentPath(aConfigFile), My.Settings.xtnConfSubDirLyr)
                My.Computer.FileSystem.CreateDirectory(strFolder)
            Catch ex As Exception
                strFolder = ""
            End Try
        End If
        Return strFolder
    End Function

    ''' <summary>
    ''' Holt alle *.lyr Dateien aus dem angegebenen Ordnerpfad 
    ''' </summary>
    Private Function GetLyrFiles(ByVal aLyrDir As String) As FileInfo()
        If String.IsNullOrEmpty(aLyrDir) Then
            Return New FileInfo() {}
        End If

        Dim objFolder As New DirectoryInfo(aLyrDir)
        Dim aLyrs As FileInfo() = objFolder.GetFiles("*.lyr")
        ' A three-character pattern such as "*.lyr" also matches longer extensions like ".lyrx" in
        ' GetFiles, so only exact ".lyr" files are kept.
        aLyrs = Array.FindAll(aLyrs, Function(pFile As FileInfo) pFile.Extension.ToLower = ".lyr")
        ' Files are sorted by name only, without their folders.
        Array.Sort(aLyrs, New FileComparer())
        Return aLyrs
    End Function

    Public Class FileComparer
        Implements IComparer(Of FileInfo)
        Public Function Compare(ByVal aFile1 As System.IO.FileInfo, ByVal aFile2 As System.IO.FileInfo) As Integer Implements System.Collections.Generic.IComparer(Of System.IO.FileInfo).Compare
            ' String.Compare is culture-sensitive and not affected by Option Compare. For example,
            ' "a.lyr" sorts before "B.lyr", whereas an ordinal comparison would put "B.lyr" first.
            Return String.Compare(aFile1.Name, aFile2.Name)
        End Function
    End Class
    Friend Shared Function GetUserLyrFiles() As FileInfo()
        GetSelf()
        Return Self.GetLyrFiles(Self.UserLyrDir)
    End Function

    Friend Shared Function GetConfLyrFiles() As FileInfo()
        GetSelf()
        Return Self.GetLyrFiles(Self.ConfLyrDir)
    End Function

    Friend Shared Function GetSelf() As ocSettings
        ' Creating the instance runs the full constructor, which includes file I/O and possibly
        ' the registry migration.
        If Self Is Nothing Then Self = New ocSettings
        Return Self
    End Function

    Friend Shared Function GetGeODinRootDir() As String
        Return GeODinConfiguration.GetGeODinRootDir()
    End Function

#Region " 2. Init-Methods "

    ''' <summary>
    ''' The keys set here are the only defaults that fallbacks in GetProperty and the getters can
    ''' reach. Whatever user.config lacks is answered from them.
    ''' </summary>
    Private Sub Initialize()
        mAppPropSet = New AO.esriSystem.PropertySetClass
        mAppPropSet.SetProperty("xtnVersion", AppVersion)
        mAppPropSet.SetProperty("usrLanguage", My.MySettings.Default.Item("xtnLanguage"))
        mAppPropSet.SetProperty("usrGeODinAF", GeODinConfiguration.GetGeODinRootDir())
        mAppPropSet.SetProperty("usrTimeOut", My.MySettings.Default.Item("comTimeOut"))
        mAppPropSet.SetProperty("qryMinScale", My.MySettings.Default.Item("qryMinScale"))
        mAppPropSet.SetProperty("qryExtentType", My.MySettings.Default.Item("qryExtentType"))

        mAppPropSet.SetProperty("comToolDescSelected", My.MySettings.Default.Item("comToolDescSelected"))

        ' These tool-settings keys start as empty strings, so GetProperty finds them even before
        ' any user value exists.
        mAppPropSet.SetProperty("comToolSettings_0014", String.Empty)
        mAppPropSet.SetProperty("comToolSettings_0015", String.Empty)
        mAppPropSet.SetProperty("comToolSettings_0016", String.Empty)
        mAppPropSet.SetProperty("comToolSettings_0025", String.Empty)
    End Sub

    Private Sub InitializeTELVIRIX()
        mAppPropSet.SetProperty("telvirixSpatialReference", telvirixCommon.UnknownCoordinateSystem())
    End Sub

#End Region

#Region " 3. Debug-Methods "

    Private Sub DebugSettings(Optional ByVal aPropSet As AO.esriSystem.IPropertySet2 = Nothing, Optional ByVal aNames As String() = Nothing)
    End Sub

#End Region

#Region " 4. Read/Write1-Methods "

    ''' <summary>
    ''' A fresh user set replaces the old one before loading, so keys from a previously loaded file
    ''' do not survive. If Load fails, it only shows a message, the set stays empty, and the getters
    ''' fall back to the defaults.
    ''' </summary>
    Friend Sub Reload()
        'Liest die Anwendungseinstellungen (user.config) und startet das Lesen der Konfigurationseinstellungen
        mUsrPropSet = New AO.esriSystem.PropertySetClass
        Load(UserFile)
        DebugSettings(mUsrPropSet)

        Dim strPath As String
        Try
            ' The stored GeODin path is re-validated. A path without geodin.ini, or a missing
            ' entry, falls back to the default. An explicitly empty entry stays "".
            strPath = mUsrPropSet.GetProperty("usrGeODinAF")
            If String.IsNullOrEmpty(strPath) Then
                strPath = ""
            Else
                Dim iniFile As String = Path.Combine(strPath, "geodin.ini")
                If Not File.Exists(iniFile) Then Throw New Exception(iniFile & " was not found!")
            End If
        Catch ex As Exception
            strPath = mAppPropSet.GetProperty("usrGeODinAF")
        End Try

        ' This is the only place where the cached installation path used by the XtnGeODinAF getter
        ' is refreshed.
        _XtnGeODinAF = strPath
    End Sub

    Private Sub OnMissingUserFile()
        Dim iniGeODin As RegistryKey
        Dim intTimeOut As Integer, Language As String
        Dim names, values As Object
        ' The user set is seeded with a copy of every default, so the first user.config contains
        ' complete values.
        mAppPropSet.GetAllProperties(names, values)
        mUsrPropSet = New AO.esriSystem.PropertySetClass
        mUsrPropSet.SetProperties(names, values)

        'Include User-Settings
        iniGeODin = Registry.CurrentUser.OpenSubKey("Software\GeODin-System\Extension\ArcGeODin")
        If iniGeODin IsNot Nothing Then
            iniGeODin.Close()
            intTimeOut = mAppPropSet.GetProperty("usrTimeOut")
            ' Registry.GetValue returns the passed default when the value is absent, so each read
            ' keeps the earlier value when nothing is stored.
            intTimeOut = Registry.GetValue("HKEY_CURRENT_USER\Software\GeODin-System\Extension\ArcGeODin", "TimeOut", intTimeOut)
            mUsrPropSet.SetProperty("usrTimeOut", intTimeOut)

            Language = mAppPropSet.GetProperty("usrLanguage")
            Language = Registry.GetValue("HKEY_CURRENT_USER\Software\GeODin-System\Extension\ArcGeODin", "sCulture", Language)
            ' "Language" is read after "sCulture", so it wins when both exist.
            Language = Registry.GetValue("HKEY_CURRENT_USER\Software\GeODin-System\Extension\ArcGeODin", "Language", Language)
            mUsrPropSet.SetProperty("usrLanguage", Language)
        End If

        ' The folder must exist before Save writes user.config into it.
        My.Computer.FileSystem.CreateDirectory(Me.UserPath)
        Save(UserFile)
        ' This runs after Save. UserLyrDir derives its folder from UserFile and creates it, so the
        ' templates land next to the new user.config.
        InstallUserLyrs()

        Try
            ' Deleting the legacy key makes the migration happen only once. A failure, for example
            ' when the key does not exist, is ignored.
            Registry.CurrentUser.DeleteSubKeyTree("Software\GeODin-System\Extension\ArcGeODin")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub InstallUserLyrs()
        Dim f1 As FileInfo = New FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim dir0 As String = f1.DirectoryName
        Dim dirUserLyr As String = UserLyrDir

        ' The template folder is the sibling of the nearest folder named "bin" (or of the
        ' assembly's folder if there is none), so ...\App\bin\x86\x.dll leads to ...\App\lyr.
        While dir0 IsNot Nothing AndAlso Not Path.GetFileName(dir0).ToLower = "bin".ToLower
            dir0 = Path.GetDirectoryName(dir0)
        End While
        ' If no ancestor folder is named "bin", the loop ends with Nothing, and the search
        ' restarts from the assembly's own folder.
        If dir0 Is Nothing Then dir0 = f1.DirectoryName

        Dim dirLyr As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(dir0), "lyr"))
        If Directory.Exists(dirLyr) Then
            ' The For Each loop reuses f1, which no longer refers to the assembly from here on.
            For Each f1 In GetLyrFiles(dirLyr)
                Try
                    ' CopyTo without overwrite throws when the target already exists, and that
                    ' exception is swallowed. Templates the user already has are therefore kept
                    ' unchanged.
                    f1.CopyTo(Path.Combine(dirUserLyr, f1.Name))
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub
#End Region

    Private Sub OnBeforSave(ByRef aPropSet As AO.esriSystem.IPropertySet2, ByVal ParamArray aWithoutProperties() As String)
        ' usrConfFile is blanked when the target is user.config itself, so the file can never
        ' point at itself. Otherwise it records the current configuration file.
        If Me.ConfFile = UserFile Then aPropSet.SetProperty("usrConfFile", "") Else aPropSet.SetProperty("usrConfFile", ConfFile)

        Dim strProperty As String
        For Each strProperty In aWithoutProperties
            Try
                aPropSet.RemoveProperty(strProperty)
            Catch ex As Exception
            End Try
        Next
        ' The sav* entries are added after exclusions, so they are always written. savInfo reads,
        ' for example, "Product (Build 1.2.3)".
        aPropSet.SetProperty("savDate", Now)
        aPropSet.SetProperty("savUser", Environment.UserName)
        aPropSet.SetProperty("savGUID", AppGUID)
        aPropSet.SetProperty("savInfo", String.Format("{0} (Build {1})", AppName, AppVersion))
    End Sub

    Private Sub OnAfterLoad(ByRef aPropSet As AO.esriSystem.IPropertySet2, ByVal ParamArray aWithoutProperties() As String)
        ' Each of these throws ends up in Load's handler, which shows a message, so a rejected
        ' file is never merged into the user set.
        If aPropSet.Count = 0 Then Throw New ArgumentException("Wrong Config-File (No entries found)")

        Dim strGeODinGUID As String
        Try
            strGeODinGUID = aPropSet.GetProperty("savGUID")
        Catch ex As Exception
            Throw New ArgumentException("Wrong Config-File (GUID was not found)")
        End Try
        ' Under Option Compare Text, this GUID comparison ignores case.
        If strGeODinGUID <> AppGUID Then Throw New ArgumentException("Wrong Config-File (GUID is wrong)")

        Dim strProperty As String
        With aPropSet
            ' Excluded keys are removed from the loaded set before Load merges it. Errors for keys
            ' that are not present are ignored.
            For Each strProperty In aWithoutProperties
                Try
                    .RemoveProperty(strProperty)
                Catch ex As Exception
                End Try
            Next

            Try
                ' The cached extent type and minimum scale are refreshed from every loaded file.
                ' An invalid or missing value falls back to the default rather than to the
                ' previous cache.
                _QryExtentType = CType(.GetProperty("qryExtentType"), oxModul.geodinQueryExtentType4Xtn)
                If Not System.Enum.IsDefined(GetType(oxModul.geodinQueryExtentType4Xtn), _QryExtentType) Then
                    Throw New ArgumentException("geodinQueryExtentType4Xtn " & _QryExtentType & "is not defined!")
                End If
            Catch ex As Exception
                _QryExtentType = Self.mAppPropSet.GetProperty("qryExtentType")
            End Try

            Try
                ' A negative scale in the file is made positive, so -2500 becomes 2500.
                _QryMinScale = CType(.GetProperty("qryMinScale"), Double)
                _QryMinScale = Math.Abs(_QryMinScale)
            Catch ex As Exception
                _QryMinScale = Self.mAppPropSet.GetProperty("qryMinScale")
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Liest die Anwendungseinstellungen für GeODinXtn und die Standardeinstellungen 
    ''' der Konfigurationseinstellungen für GeODin-Abfragen.
    ''' <para>Dann wird das Speichern der Konfigurationseinstellungen von GeODinXtn angestoßen.</para>
    ''' </summary>
    Friend Shared Sub SaveUserFile()
        GetSelf()
        My.Computer.FileSystem.CreateDirectory(Self.UserPath)

        'Hier erst mal die Anwendungseinstellungen speichern (user.config)
        Dim tmpUserFile As String = Path.ChangeExtension("tmp_" & Path.GetRandomFileName(), "config")
        ' The temporary name has the form "tmp_<random>.config" and is placed in the user folder,
        ' so the final move stays within one folder.
        tmpUserFile = Path.Combine(Self.UserPath, tmpUserFile)

        Dim strConfFile As String = Self.ConfFile
        Try
            ' Because the temporary path differs from UserFile, OnBeforSave records the real
            ' ConfFile as usrConfFile. A successful Save then sets ConfFile to the temporary path.
            Self.Save(tmpUserFile)
            ' Save catches its own write errors and changes ConfFile only on success, so this
            ' comparison detects whether the write worked. ConfFile is then restored.
            Dim blnSaved As Boolean = (Self.ConfFile = tmpUserFile)
            Self.ConfFile = strConfFile
            If blnSaved Then
                File.Delete(Self.UserFile)
                ' user.config is replaced only after a complete temporary file exists. If the
                ' write failed, the old user.config stays untouched.
                File.Move(tmpUserFile, Self.UserFile)
            Else
                File.Delete(tmpUserFile)
            End If
        Catch ex As Exception
            File.Delete(tmpUserFile)
        End Try
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Liest einen Attributwert aus den Anwendungseinstellungen
    ''' </summary>
    ''' <param name="aName">Eigenschaftsbezeichnung</param>
    ''' <exception cref="System.ArgumentNullException">aName is null or empty!</exception>
    ''' <exception cref="System.ArgumentException">Property aName is not defined!</exception>
    ''' <returns>Attributwert</returns>
    Friend Shared Function GetProperty(ByVal aName As String) As Object
        ' The user value wins. If the user set lacks the name, the default is used. If both lack
        ' it, an ArgumentException is thrown.
        If String.IsNullOrEmpty(aName) Then Throw New ArgumentNullException("Argument aName is null or empty!")
        GetSelf()
        Try
            Try
                Return Self.mUsrPropSet.GetProperty(aName)
            Catch ex As Exception
                Return Self.mAppPropSet.GetProperty(aName)
            End Try
        Catch
            Throw New ArgumentException("Property " & aName & "is not defined!")
        End Try
    End Function

    ''' <summary>Setzt einen Attributwert in den Anwendungseinstellungen</summary>
    ''' <param name="aName">Eigenschaftsbezeichnung</param>
    ''' <param name="aValue">Eigenschaftswert</param>
    ''' <exception cref="System.ArgumentNullException">aName is null or empty!</exception>
    Friend Shared Sub SetProperty(ByVal aName As String, ByVal aValue As Object)
        If String.IsNullOrEmpty(aName) Then Throw New ArgumentNullException("Argument aName is null or empty!")
        GetSelf()
        ' The value is written only to the user set. It reaches disk only through Save or
        ' SaveUserFile.
        Self.mUsrPropSet.SetProperty(aName, aValue)
    End Sub

    ''' <summary>
    ''' Gibt die Kopie des Esri.Geometry.ISpatialReference Objects zurück
    ''' <para>(<See cref="mUsrPropSet">Kopie aus mUsrPropSet bzw. ocSettings.SpatialReference</See>)</para>
    ''' </summary>
    ''' <returns>ISpatialReference</returns>
    Friend Shared Function GetSpatialReference() As AO.Geometry.ISpatialReference
        GetSelf()
        ' SpatialReference already returns a clone, so the result is independent of the cached
        ' reference.
        GetSpatialReference = CType(Self.SpatialReference, AO.esriSystem.IClone).Clone
    End Function

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Öffnet eine Settingsdatei
    ''' </summary>
    ''' <param name="aFileName">Die komplette Dateiangabe</param>
    ''' <remarks>
    ''' <para>Liest alle für eine Speicherung vorgesehenen Einstellungen aus der Datei</para>
    ''' <para>Entfernt alle Einstellungen, die für anwendungsspezifisch gelten</para>
    ''' <para>Check wer der Eigentümer der Datei ist über Property GeODin-QueryGUID</para>
    ''' </remarks>
    Friend Sub Load(ByVal aFileName As String, ByVal ParamArray aWithoutProperties() As String)
        ' The method loads a saved property set from a file. It validates it, merges it into the
        ' user set, and, for user.config, follows usrConfFile one level further. Every failure is
        ' reported by a message box and is not rethrown.
        Dim mLoadPropSet As AO.esriSystem.PropertySetClass
        Dim Names, Values As Object
        Try
            mLoadPropSet = New AO.esriSystem.PropertySetClass
            Dim BlobStream As New AO.esriSystem.MemoryBlobStreamClass
            ' The whole file is read into memory before parsing, so a missing or unreadable file
            ' fails here and is caught by the outer handler.
            BlobStream.LoadFromFile(aFileName)
            Dim iStream As AO.esriSystem.IStream = BlobStream

            Try
                ' A parse failure is turned into a uniform message for the outer handler.
                mLoadPropSet.Load(iStream)
            Catch ex As Exception
                Throw New ArgumentException("Wrong Config-File (File is wrong)")
            End Try

            ' Validation and the exclusion of keys happen on the loaded copy before the merge.
            OnAfterLoad(mLoadPropSet, aWithoutProperties)

            mLoadPropSet.GetAllProperties(Names, Values)

            ' The merge overwrites keys with the same names and keeps all others already in the
            ' user set.
            mUsrPropSet.SetProperties(Names, Values)

            ' The comparison is case-insensitive. Only user.config takes part in chaining. Any
            ' other file becomes the current ConfFile.
            If aFileName = UserFile Then
                If aWithoutProperties.Contains("usrConfFile") Then
                    'Nach der Übergabe von aWithoutProperties wäre es wohl nicht korrekt an dieser
                    'Stelle die notwendigen Übergabeparameter zu überprüfen

                    mUsrPropSet.SetProperty("usrConfFile", "")
                    _ConfFile = ""
                    RaiseEvent SettingsLoaded(Me, Names)
                    Exit Sub
                Else
                    Try
                        ' A missing usrConfFile entry throws and lands in the inner Catch, which
                        ' clears the configuration file and still raises the event.
                        _ConfFile = mUsrPropSet.GetProperty("usrConfFile")
                        If _ConfFile = UserFile Then
                            _ConfFile = ""
                            RaiseEvent SettingsLoaded(Me, Names)
                            Exit Sub
                        ElseIf Not String.IsNullOrEmpty(_ConfFile) Then
                            ' The recursive call passes UserProperties as exclusions, so
                            ' user.config's own values win. That call takes the non-user branch,
                            ' sets _ConfFile, and raises the event with its own names. If it
                            ' fails, _ConfFile keeps the path read at the previous step.
                            Load(_ConfFile, UserProperties)
                        Else
                            RaiseEvent SettingsLoaded(Me, Names)
                        End If
                    Catch
                        _ConfFile = ""
                        RaiseEvent SettingsLoaded(Me, Names)
                    End Try
                End If
            Else
                ' SettingsLoaded reports the names read from this file, which is the last file
                ' loaded.
                _ConfFile = aFileName
                RaiseEvent SettingsLoaded(Me, Names)
            End If
        Catch ex As Exception
            ' Errors are only shown, not rethrown. If the failure happens after the merge, the
            ' user set already contains the merged values.
            MsgBox(String.Format("Settings could not be load from file{0}{1}{0}{0}{2}", vbCrLf, aFileName, ex.Message), MsgBoxStyle.Critical, "GeODinXtn - Load Settings")
        End Try
    End Sub

    ''' <summary>
    ''' Speichert die GeODinXtn-Anwendungseinstellungen in einer <See cref="mUsrPropSet"></See>-Datei
    ''' </summary>
    ''' <param name="aFileName">Die komplette Dateiangabe</param>
    ''' <remarks>
    ''' Die Benutzereinstellungen aus der user.config entweder in die Benutzereinstellungsdatei
    ''' bzw. in die Konfigurationseinstellungsdatei.
    ''' Dabei werden alle nicht relevanten Einstellungen ausgefiltert.
    ''' </remarks>
    Friend Sub Save(ByVal aFileName As String, ByVal ParamArray aWithoutProperties() As String)
        Dim Names, Values As Object
        Dim mSavePropSet As AO.esriSystem.PropertySetClass
        Dim BlobStream As AO.esriSystem.IBlobStream
        Dim Stream As AO.esriSystem.IStream

        ' The save works on a copy, so the sav* stamps and the removed keys never alter the live
        ' user set.
        mUsrPropSet.GetAllProperties(Names, Values)
        mSavePropSet = New AO.esriSystem.PropertySetClass
        mSavePropSet.SetProperties(Names, Values)

        OnBeforSave(mSavePropSet, aWithoutProperties)
        BlobStream = New AO.esriSystem.MemoryBlobStreamClass
        Stream = BlobStream
        ' Serialization happens outside the Try, so exceptions up to this point, such as from
        ' AppGUID, propagate to the caller.
        mSavePropSet.Save(Stream, 0)

        Try
            BlobStream.SaveToFile(aFileName)
            ' On success, ConfFile reflects the target: "" for user.config, otherwise the file
            ' name. On failure, ConfFile is left unchanged, which SaveUserFile relies on.
            If aFileName = UserFile Then
                _ConfFile = ""
            Else
                _ConfFile = aFileName
            End If
        Catch ex As Exception
            MsgBox(String.Format("Settings could not be saved into file{0}{1}{0}{0}{2}", vbCrLf, aFileName, ex.Message), MsgBoxStyle.Critical, "GeODinXtn - Save Settings")
        End Try
    End Sub

#End Region

#Region " ProFormaMethods "

    ''' <summary>
    ''' The dialog is only configured and returned. The caller shows it and reads the chosen file
    ''' name.
    ''' </summary>
    Friend Function ConfFileWinDialog() As SaveFileDialog
        ConfFileWinDialog = New SaveFileDialog
        With ConfFileWinDialog
            .Title = "GeODin - Configuration"
            .Filter = "Configuration File|*.config"
            .DefaultExt = ".config"
            .AddExtension = True
            .CheckFileExists = False
            .RestoreDirectory = True
            .SupportMultiDottedExtensions = False

            ' When a configuration file is set, the dialog opens in that file's folder with its
            ' name filled in. Otherwise the dialog's defaults apply.
            If Not String.IsNullOrEmpty(Me.ConfFile) Then
                .InitialDirectory = Path.GetDirectoryName(Me.ConfFile)
                .FileName = Path.GetFileName(Me.ConfFile)
            End If
        End With
    End Function

    ''' <summary>
    ''' The catalog counterpart of ConfFileWinDialog, starting at the current config file.
    ''' </summary>
    Friend Function ConfFileGxDialog() As AO.CatalogUI.IGxDialog
        ConfFileGxDialog = New AO.CatalogUI.GxDialog
        With ConfFileGxDialog
            .Title = "GeODin - Configuration"
            ' The same prefill as the Windows dialog applies when a configuration file is set.
            If Not String.IsNullOrEmpty(Me.ConfFile) Then
                .StartingLocation = Path.GetDirectoryName(Me.ConfFile)
                .Name = Path.GetFileName(Me.ConfFile)
            End If
        End With
    End Function

#End Region

End Class
End Namespace
