' Models one database entry of the add-in: its name, source flags, connection strings,
' configuration string, SQL settings, project-list display format and a state bitmask with an
' extension ID. The named constructor picks a name, made unique among the extension's databases
' for user-added entries, and then calls Initialize. Initialize reads the connection strings and
' configuration for that name, fills FieldNames, derives mSqlSettings and the database type from
' the provider and config, and reads project-list formats from the registry. setState and
' resetState move the state bits: DbsUsed marks the document dirty and assigns an XtnID, DbsOpen
' connects and reloads properties, and DbsFailure drops the connection. Option Compare Text makes
' every =, <> and Like on strings here case-insensitive.
Option Compare Text

Imports System.Data.Common
Imports System.Linq
Imports System.Windows.Forms

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry

Imports ArcMapClassGeODin.TELVIRIX

Partial Public Class GeODinDatabase
    Implements IGeODinTreeNode

    ''' <summary>
    ''' The logger is named after the declaring type found through reflection, so the line needs no
    ''' class name.
    ''' </summary>
    Private Shared Log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

#Region "Class Level Declarations"

    ''' <summary>
    ''' Current or default text color
    ''' </summary>
    Private Shared ForeColor As System.Drawing.Color


    ''' <summary>
    ''' CatID font color for disabled items
    ''' </summary>
    Private Shared ForeColor_Disabled As System.Drawing.Color

    ''' <summary>
    ''' ProjectsList of Database
    ''' </summary>
    ''' <remarks></remarks>
    Public Projects As New GeODinProject.Collection

    ''' <summary>
    ''' Queries of this database; the SpatialReference setter, resetState and CanDrop all work
    ''' through this collection.
    ''' </summary>
    Public Queries As New GeODinQuery.Collection

    ''' <summary>
    ''' Maps each logical field kind to its column name; InitializeFieldNames clears it before
    ''' adding, so repeated initialization never hits Dictionary.Add's duplicate-key exception.
    ''' </summary>
    Friend FieldNames As New Dictionary(Of EnumFieldName, String)

#End Region

#Region "Class Level Auto-implemented Properties"

    ''' <summary>
    ''' Assigned only in the named constructor; the parameterless constructor leaves it Nothing.
    ''' </summary>
    Private _GUID As String

    Private _Name As String
    Private _DbID As Integer
    ''' <summary>
    ''' Bitmask of EnumState flags, changed only by setState, resetState and the DbCnn setter.
    ''' </summary>
    Private _State As EnumState
    ''' <summary>
    ''' Flags of oxModul.geodinDBSource (USR, REG, SYS, Lost), combined with Or and tested with And
    ''' masks.
    ''' </summary>
    Private _Source As Integer = 0
    ''' <summary>
    ''' Enable is True only while this ADO string is non-empty.
    ''' </summary>
    Private _ADOCnn As String
    Private _DACCnn As String
    ''' <summary>
    ''' Raw configuration text; GetConfigParameter reads OneTableSetPrefix, OWNER, AutoOpen,
    ''' UniqueLocationID and ProjectListDataSource from it.
    ''' </summary>
    Private _Config As String
    Private _TNode As System.Windows.Forms.TreeNode

    ''' <summary>
    ''' the DBConnection Object
    ''' </summary>
    ''' <remarks></remarks>
    Private _DbCnn As System.Data.IDbConnection

    ''' <summary>
    ''' Datasource package name of the already existing connectionstring
    ''' </summary>
    ''' <remarks></remarks>
    Private _DbPro As String

    ''' <summary>
    ''' User of the database (only read/write-credential if no database user authentication is definied)
    ''' </summary>
    ''' <remarks></remarks>
    Private _DbUsr As String

    ''' <summary>
    ''' Password of the database (only read/write-credential if no database user authentication is definied)
    ''' </summary>
    ''' <remarks></remarks>
    Private _DbPwd As String

    ''' <summary>
    ''' Set only in InitializeSqlSettings from the connection-string provider, whereas the DbTyp
    ''' property is derived from _DbPro, so the two can differ.
    ''' </summary>
    Private _DbTyp As EnumDbTyp

    ''' <summary>
    ''' Defines the objects mask for populate the objectlist
    ''' </summary>
    ''' <remarks></remarks>
    Private _DbObjectMask As String
    ''' <summary>
    ''' Initialize sets both masks to "%", the SQL LIKE wildcard that matches every name.
    ''' </summary>
    Private _DbSchemaMask As String

#End Region

#Region "Class Level Declarations"

    Private _GenTypes As New List(Of GeODinGenType)
    Private _DS As System.Data.DataSet
    ''' <summary>
    ''' Holds a format pattern with placeholders such as "{0}" and "{1}", built in LoadPorperties.
    ''' </summary>
    Private _PrjListVisual As String
    Private _PrjListOrder As String

    ''' <summary>
    ''' flag for unique locationIDs over all projects in the Database (geoapp)
    ''' </summary>
    ''' <remarks>
    ''' false and not asigned - no restriction respectively nov checked
    ''' true - locationID must be anambigous in the database
    ''' </remarks>
    Private _UniqueLocID As Integer

    ''' <summary>
    ''' Filled lazily by the SpatialReference getter and reset to Nothing by resetState.
    ''' </summary>
    Private _SpatialReference As ISpatialReference
    ''' <summary>
    ''' The getter treats 0 as "use the global setting"; this starting value is not 0, so a new
    ''' instance uses ParentExtent.
    ''' </summary>
    Private _QryExtent As oxModul.geodinQueryExtentType4DB = oxModul.geodinQueryExtentType4DB.ParentExtent

    ''' <summary>
    ''' Ten slots: 0 database type, 1 table-set prefix, 2 and 3 owner prefixes with a trailing ".",
    ''' 8 and 9 masks; slots 4 to 7 are only ever set to empty strings here.
    ''' </summary>
    Private mSqlSettings() As String

    Private Const PwdKey As Integer = 666
    Private Const pass1 As String = "ZYXWVUTSRQPONMLKJIHGFEDCBA9876543210abcdefghijklmnopqrstuvwxyz"
    Private Const pass2 As String = "áâãäåæçèéêàëìíûüýùúø*&%$#@!^-+:\<>,/ÁÂÃÄÅÆÇÈÉÊËÌÍÎÏÐÑÒÓÔÕÖ×ØÙÚ"
#End Region

#Region "Methods : IGeODinTreeNode"

    ''' <summary>
    '''Initializes a new instance of the database class.
    ''' </summary>
    Sub New()
        MyBase.New()
        ' Only the field-name map is filled; no GUID, configuration or SQL settings are set up.
        InitializeFieldNames()
    End Sub

    ''' Create a new DB instance in an AddinTreeview
    Sub New(ByRef Name As String, ByRef ADOConnection As Object, ByRef Source As oxModul.geodinDBSource)
        MyBase.New()
        ' Each instance made this way gets a fresh GUID, so two entries with the same name still
        ' differ by GUID.
        Me._GUID = System.Guid.NewGuid.ToString

        _Name = Name
        _DACCnn = Nothing
        _ADOCnn = Nothing
        _Source = Source
        ' IIf evaluates both arguments, so getNameFromADOConnection runs even when a name was
        ' passed; an empty result leads to "New Connection" below.
        _Name = IIf(_Name <> "", _Name, getNameFromADOConnection())
        _Name = IIf(_Name <> "", _Name, "New Connection")

        Dim gex = GeODinExtension.GetGeODinExtension()
        Dim _baseName As String
        Dim _cnt As Integer

        ' Only user-added databases are renamed: the counter starts at 2, so with "Wells" and
        ' "Wells (2)" present the new entry becomes "Wells (3)"; the name test is
        ' case-insensitive.
        If gex IsNot Nothing AndAlso _Source = oxModul.geodinDBSource.USR Then
            _baseName = _Name
            _cnt = 1
            Do While gex.Databases.Exists(Function(qdb As GeODinDatabase) As Boolean
                                              Return qdb.Name = _Name
                                          End Function)
                _cnt += 1
                _Name = String.Format("{0} ({1})", _baseName, _cnt)
            Loop
        End If

        ' Any non-string connection object is ignored and _ADOCnn stays Nothing until Initialize
        ' perhaps finds a configured one.
        If TypeOf ADOConnection Is String Then
            _ADOCnn = ADOConnection
        End If

        ' Initialize may replace the ADO string and source with the values configured under the
        ' final name.
        Initialize()
    End Sub

    Private ReadOnly Property LogID As String
        Get
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Called with the result of a lookup; Nothing means the database was not found. A non-user
    ''' database is then flagged Lost and failed while a user database is left as it is; a found
    ''' database drops its connection and rereads its settings.
    ''' </summary>
    Friend Sub Overload(ByRef aDatabase As GeODinDatabase)
        ' Parameter is Empty

        If (aDatabase Is Nothing) Then
            ' Suche fehlgeschlagen

            If (_Source And oxModul.geodinDBSource.USR) <> oxModul.geodinDBSource.USR Then

                ' Lost is added to the existing flags; the other source bits remain set.
                _Source = _Source Or oxModul.geodinDBSource.Lost

                ConnectionDispose()

                ' setState with DbsFailure also assigns Nothing to DbCnn, which disposes the
                ' connection again.
                setState(EnumState.DbsFailure)
            End If
        Else
            ConnectionDispose()

            Initialize()
        End If
    End Sub

    ''' <summary>
    ''' Initialize a database in the treeview, after populating the chash
    ''' </summary>
    Private Sub Initialize()

        Dim ocSettings As GeODinConfiguration = GeODinConfiguration.getGeODinConfiguration
        ' These locals hide the fields of the same names; the fields are only overwritten below
        ' when at least one configured connection string exists, so an unconfigured database keeps
        ' its constructor values.
        Dim _DACCnn As String = ocSettings.GetDbDACConnection(Name)
        Dim _ADOCnn As String = ocSettings.GetDbADOConnection(Name, _DACCnn)

        If Not String.IsNullOrEmpty(_DACCnn) Or Not String.IsNullOrEmpty(_ADOCnn) Then
            Me._Source = ocSettings.GetDbSource(Name)
            Me._Config = ocSettings.GetDbConfig(Name)
            Me._DACCnn = _DACCnn
            Me._ADOCnn = _ADOCnn
        End If

        ' Both masks return to "%" on every Initialize, including the one triggered by Overload.
        Me._DbObjectMask = "%"
        Me._DbSchemaMask = "%"

        InitializeFieldNames()

        ' Must come after the copy above so the configured _Config and _ADOCnn are the ones
        ' parsed.
        InitializeSqlSettings(_Config)

        ' Reads the registry under the database's Name, so the name has to be final by now.
        LoadPorperties()

    End Sub

    Private Sub InitializeFieldNames()

        ' Clearing first lets Initialize run this again after the constructor already filled the
        ' map.
        FieldNames.Clear()
        FieldNames.Add(EnumFieldName.PrjID, "PRJ_ID")
        FieldNames.Add(EnumFieldName.LocID, "LOCID")
        FieldNames.Add(EnumFieldName.InvID, "INVID")
        FieldNames.Add(EnumFieldName.CoordX1, "SQL_X1")
        FieldNames.Add(EnumFieldName.CoordY1, "SQL_Y1")
        FieldNames.Add(EnumFieldName.CoordZ1, "SQL_Z1")

    End Sub

    Private Sub InitializeSqlSettings(Optional ByRef aDbConfig As String = Nothing)

        ' Defaults: type "Unknown", prefix "GEODIN", no owners, masks "%"; without an ADO string
        ' nothing else changes and _DbTyp keeps its previous value.
        mSqlSettings = {"Unknown",
                        "GEODIN",
                        "",
                        "",
                        "",
                        "",
                        "",
                        "",
                        "%",
                        "%"}

        If Not String.IsNullOrEmpty(_ADOCnn) Then

            Dim _TblSetPrefix As String
            ' Staging array: 0 provider, 1 table-set prefix, 2 and 3 the two owners.
            Dim _PosDefine() As String = {mSqlSettings(0), mSqlSettings(1), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}
            Dim _CnBldr As New DbConnectionStringBuilder

            Try
                ' One pair of enclosing double quotes is stripped and the result written back to
                ' the field, so the stored ADO string loses the quotes too.
                If _ADOCnn.StartsWith("""") AndAlso _ADOCnn.EndsWith("""") Then
                    _ADOCnn = _ADOCnn.Substring(1, Len(_ADOCnn) - 2)
                End If
                _CnBldr.ConnectionString = _ADOCnn

                ' Provider
                For Each _Key As String In _CnBldr.Keys
                    ' Keys are compared in lower case, so "Provider" and "PROVIDER" both match;
                    ' with no provider key the slot stays "Unknown".
                    If _Key.ToLower = "provider" Then
                        _PosDefine(0) = _CnBldr(_Key)
                        Exit For
                    End If
                Next

            Catch ex As Exception
                ' A malformed string marks the database failed but the method goes on; the
                ' provider stays "Unknown", so the type ends up Unknown.
                setState(GeODinDatabase.EnumState.DbsFailure)
            End Try

            If aDbConfig IsNot Nothing AndAlso aDbConfig <> "" Then

                ' Die Konfigurationen TblSetPrefix und Owner sind in der neuen Version 10.xxx nicht mehr über den Kundenbuilder
                ' einstellbar. für die Bestandskunden können wir sie allerdings aus dem Config_String auslesen...
                GeODinConfiguration.getGeODinConfiguration()

                ' Falls back to "GEODIN" when the config has no OneTableSetPrefix.
                _PosDefine(1) = GeODinConfiguration.GetConfigParameter(aDbConfig, "OneTableSetPrefix", mSqlSettings(1))
                ' OWNER holds one name or two separated by a comma: "GEO, GEO2" gives GEO and
                ' GEO2, while "GEO" gives GEO for both slots.
                _TblSetPrefix = GeODinConfiguration.GetConfigParameter(aDbConfig, "OWNER", Nothing)
                If Not (_TblSetPrefix Is Nothing) Then
                    _PosDefine(2) = _TblSetPrefix.Split(","c)(0).Trim
                    If _TblSetPrefix.Split(","c).Count = 1 Then
                        _PosDefine(3) = _PosDefine(2)
                    Else
                        _PosDefine(3) = _TblSetPrefix.Split(","c)(1).Trim
                    End If
                End If

            End If

            ' Owners are kept with a trailing dot, e.g. GEO becomes "GEO."; SaveDBConfig cuts that
            ' dot off again.
            mSqlSettings(1) = _PosDefine(1)
            If Not (_PosDefine(2) Is Nothing) Then
                mSqlSettings(2) = _PosDefine(2) & "."
            End If
            If Not (_PosDefine(3) Is Nothing) Then
                mSqlSettings(3) = _PosDefine(3) & "."
            End If

            ' Like with "*" accepts any suffix after the provider stem and, under Option Compare
            ' Text, any letter case.
            If _PosDefine(0) Like "Microsoft.Jet.OLEDB*" Or _PosDefine(0) Like "Microsoft.ACE.OLEDB*" Then

                _DbTyp = EnumDbTyp.MsAccess
                ' The enum is stored in a String array, so the slot holds the enum's numeric text.
                mSqlSettings(0) = EnumDbTyp.MsAccess

            ElseIf _PosDefine(0) Like "Microsoft.SQLSERVER.CE.OLEDB*" Then

                _DbTyp = EnumDbTyp.MsSdf
                mSqlSettings(0) = EnumDbTyp.MsSdf

            ElseIf _PosDefine(0) Like "MSDAORA*" Or _PosDefine(0) Like "OraOLEDB.Oracle*" Then

                _DbTyp = EnumDbTyp.Oracle
                mSqlSettings(0) = EnumDbTyp.Oracle
                ' For Oracle the object mask in slot 8 becomes the owner plus "%", e.g. "GEO%",
                ' using the owner without the dot.
                If Not (_PosDefine(2) Is Nothing) Then mSqlSettings(8) = _PosDefine(2) & "%"

            ElseIf _PosDefine(0) Like "SQLOLEDB*" Then

                _DbTyp = EnumDbTyp.SQLOLEDB
                mSqlSettings(0) = EnumDbTyp.SQLOLEDB

            ElseIf _PosDefine(0) Like "MSDASQL*" Then

                _DbTyp = EnumDbTyp.ODBC
                mSqlSettings(0) = EnumDbTyp.ODBC

            Else
                _DbTyp = EnumDbTyp.Unknown
                mSqlSettings(0) = EnumDbTyp.Unknown
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Database configuration as string
    ''' </summary>
    Private Function SaveDBConfig() As String

        ' Each setting is written as a new line prefixed with vbNewLine, so the result starts with
        ' a line break whenever anything is written.
        Dim _Config As String = ""

        ' A prefix equal to "GEODIN" in any case is omitted, matching the default that
        ' InitializeSqlSettings assumes.
        If mSqlSettings(1) <> "GEODIN" Then
            _Config = String.Format("{1}{0}OneTableSetPrefix={2}", vbNewLine, _Config, mSqlSettings(1))
        End If

        ' Number of trailing characters cut from each owner; each branch of the Select yields 1.
        Dim _CoArg As Integer
        Select Case DbTyp
            Case EnumDbTyp.MSDAORA, EnumDbTyp.Oracle, EnumDbTyp.OraOLEDB
                _CoArg = 1
            Case Else
                _CoArg = 1
        End Select

        ' Equal owners are written once and the different pair as "A,B", the two forms
        ' InitializeSqlSettings parses back.
        If mSqlSettings(2) = mSqlSettings(3) Then

            If mSqlSettings(2) <> "" Then
                ' One character, the "." appended at load, is cut: "GEO." is
                ' written as "GEO".
                _Config = String.Format("{1}{0}OWNER={2}", vbNewLine, _Config, mSqlSettings(2).Substring(0, mSqlSettings(2).Length - _CoArg))
            End If

        Else
            ' "mSqlSettings(2)" kann durchaus ein "," beinhalten.
            _Config = String.Format("{1}{0}OWNER={2},{3}", vbNewLine, _Config, mSqlSettings(2).Substring(0, mSqlSettings(2).Length - _CoArg), mSqlSettings(3).Substring(0, mSqlSettings(3).Length - _CoArg))

        End If

        Return _Config

    End Function

    Private Sub LoadPorperties()

        ' Aufruf oine Logeinträge
        Dim _RegDatabaseNode As String = ArcMapClassGeODin.GeODin.Registry.Key.Database(Name)
        Dim _VisualDefDefault As Integer = 1
        Dim _ListOrderDefault As Integer = 1

        ' Registry.GetValue returns Nothing when the key does not exist and the default "" when
        ' only the value is missing.
        Dim _ProjectListVisual As String = CStr(Microsoft.Win32.Registry.GetValue(_RegDatabaseNode, "VisualDefinition", ""))
        Dim _ProjectListOrder As String

        ' With no key both formats fall back to "{1}".
        If (_ProjectListVisual Is Nothing) Then

            _ProjectListVisual = "{" & Convert.ToString(_VisualDefDefault) & "}"
            _ProjectListOrder = "{" & Convert.ToString(_ListOrderDefault) & "}"

        Else
            ' Erlaubt sind {Kennung} {Name} {Alias}

            _ProjectListOrder = "{" & System.Convert.ToString(Microsoft.Win32.Registry.GetValue(_RegDatabaseNode, "ProjectListOrder", _ListOrderDefault)) & "}"

            If _ProjectListVisual = "" Then

                ' An empty VisualDefinition falls back to the ProjectListVisual value wrapped in
                ' braces, e.g. 2 becomes "{2}".
                _ProjectListVisual = "{" & System.Convert.ToString(Microsoft.Win32.Registry.GetValue(_RegDatabaseNode, "ProjectListVisual", _VisualDefDefault)) & "}"

            Else
                ' String.Replace is case-sensitive regardless of Option Compare Text: "Kennung
                ' (Alias)" becomes "{0} ({2})".
                _ProjectListVisual = _ProjectListVisual.Replace("Kennung", "{0}")
                _ProjectListVisual = _ProjectListVisual.Replace("Name", "{1}")
                _ProjectListVisual = _ProjectListVisual.Replace("Alias", "{2}")
                _ProjectListVisual = _ProjectListVisual.Replace("Autor", "{5}")
                _ProjectListVisual = _ProjectListVisual.Replace("Datum", "{6}")
            End If

        End If

        _PrjListVisual = _ProjectListVisual
        _PrjListOrder = _ProjectListOrder

    End Sub

    Public ReadOnly Property GUID As String
        Get
            Return Me._GUID
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the name assigned to this node.
    ''' </summary>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            ' Renaming only takes effect for user-added databases; for other sources the
            ' assignment is silently ignored.
            If (Source And oxModul.geodinDBSource.USR) <> 0 Then
                _Name = Value
            End If
        End Set
    End Property

    Public ReadOnly Property [Source] As String
        Get
            ' The Integer flags are returned as their numeric text; callers using And on Source
            ' convert them back.
            Return _Source
        End Get
    End Property

    Public ReadOnly Property AutoOpen As Integer
        Get
            ' Only system databases can auto-open, and only when their config has AutoOpen=1.
            If (_Source And oxModul.geodinDBSource.SYS) = oxModul.geodinDBSource.SYS Then

                GeODinConfiguration.getGeODinConfiguration()
                If GeODinConfiguration.GetConfigParameter(_Config, "AutoOpen", "0") = "1" Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    '''  contains the one on the database cached ConfigString cared by an XtnShortCutting
    ''' </summary>
    Public ReadOnly Property ConfigXtnHideDatabase As Boolean
        Get
            ' ab Version 10.2 als einstellung in der Database Registry
            ' liefert einstellung aus der DatabaseRegistry und wenn dort nicht konfiguriert aus der GeODinConfig (Datenbank swiched System!)
            Return GeODinConfiguration.GetConfigBlnParamValue(_Config, "XtnHideDatabase")

        End Get
    End Property

    ''' <summary>
    ''' contains the one on the database cached ConfigString values
    ''' </summary>
    Public ReadOnly Property ConfigUniqueLocationID As Integer
        Get

            ' 1 Entrprechend obligatorischer "entity"
            ' 0 Entrprechend obligatorischer "coParent"

            Try
                ' A non-numeric setting makes CInt throw, which is caught and reported as 0.
                Return CInt(GeODinConfiguration.GetConfigParameter(_Config, "UniqueLocationID", CStr(0)))
            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property

    Public ReadOnly Property ConfigProjectListDataSource As String
        Get
            Try
                ' "LOCPRMGR" is the result both when the parameter is missing and when reading it
                ' fails.
                Return GeODinConfiguration.GetConfigParameter(_Config, "ProjectListDataSource", "LOCPRMGR")
            Catch ex As Exception
                Return "LOCPRMGR"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' contains the one on the database cashed ConfigString cashed by an XtnShortCutting
    ''' </summary>
    Public Function UI_ToolTipText() As String
        ' Tooltip text appears only while the config sets XtnHideDatabase; otherwise the result is
        ' an empty string.
        If Me.ConfigXtnHideDatabase Then
            Return GeODinModule.gGeODin.GetResTerm("dbText_XtnHideDatabase")
        Else
            Return ""
        End If
    End Function

    Public ReadOnly Property UniqueLocationID As Integer
        Get
            ' Either source of the flag is enough; every other value, including -1, yields 0.
            If _UniqueLocID = 1 OrElse ConfigUniqueLocationID = 1 Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property

    Public Property DbPro As String
        Private Set(ByVal Value As String)
            _DbPro = Value
        End Set
        Get
            Return _DbPro
        End Get
    End Property

    Public Property DbUsr As String
        Friend Set(ByVal value As String)
            _DbUsr = value
        End Set
        Get
            Return _DbUsr
        End Get
    End Property

    Public Property DbPwd As String
        Friend Set(ByVal value As String)
            _DbPwd = value
        End Set
        Get
            Return _DbPwd
        End Get
    End Property


    Public Property DbCnn As System.Data.IDbConnection
        Set(ByVal Value As System.Data.IDbConnection)
            Dim BUILDER As DbConnectionStringBuilder = New DbConnectionStringBuilder

            ' Replacing the connection disposes the old one and clears provider, user and the
            ' DbsOpen bit. The password is kept. Assigning Nothing closes the connection.
            If Not _DbCnn Is Nothing Then
                _DbCnn.Dispose()
                _DbCnn = Nothing
                _DbPro = Nothing
                _DbUsr = Nothing
                _State = _State And Not EnumState.DbsOpen
            End If

            _DbCnn = Value

        End Set

        Get
            If Not _DbCnn Is Nothing Then
                Return _DbCnn
            Else
                ' Callers must open the connection first; reading it while unset throws an
                ' ApplicationException naming the database.
                Throw (New System.ApplicationException(Me.Name + " DBConnection is not initialized!"))
            End If
        End Get
    End Property

    Public ReadOnly Property DbTyp As EnumDbTyp
        Get
            ' NoValue is returned whenever no provider is recorded, such as after the DbCnn setter
            ' cleared it.
            If _DbPro Is Nothing = True Then
                Return EnumDbTyp.NoValue
            ElseIf _DbPro Like "Microsoft.Jet.OLEDB*" Or _DbPro Like "Microsoft.ACE.OLEDB*" Then
                Return EnumDbTyp.MsAccess
            ElseIf _DbPro Like "Microsoft.SQLSERVER.CE.OLEDB*" Then
                Return EnumDbTyp.MsSdf
            ElseIf _DbPro Like "MSDAORA*" Or _DbPro Like "OraOLEDB.Oracle*" Then
                Return EnumDbTyp.Oracle
            ElseIf _DbPro Like "SQLOLEDB*" Then
                Return EnumDbTyp.SQLOLEDB
            ElseIf _DbPro Like "MSDASQL**" Then
                Return EnumDbTyp.ODBC
            Else
                Return EnumDbTyp.Unknown
            End If
        End Get
    End Property

    Friend ReadOnly Property AppName As String
        Get
            Return Me._Name
        End Get
    End Property

    Friend ReadOnly Property AppUsr As String
        Get
            ' For Access, empty credentials become a single space; VB string comparison treats
            ' Nothing as "", so Nothing becomes a space too.
            If _DbTyp = EnumDbTyp.MsAccess Then
                Return IIf(_DbUsr = "", " ", _DbUsr)
            Else
                Return _DbUsr
            End If
        End Get
    End Property

    Friend ReadOnly Property AppPwd As String
        Get
            If _DbTyp = EnumDbTyp.MsAccess Then
                Return IIf(_DbPwd = "", " ", _DbPwd)
            Else
                Return _DbPwd
            End If
        End Get
    End Property

    Public ReadOnly Property XtnID As Integer
        Get
            Return _DbID
        End Get
    End Property

    Public ReadOnly Property State As EnumState
        Get
            Return _State
        End Get
    End Property

    Public ReadOnly Property PrjListVisual As String
        Get
            Return _PrjListVisual
        End Get
    End Property

    Public ReadOnly Property PrjListOrder As String
        Get

            Return _PrjListOrder

        End Get
    End Property

    ''' <summary>
    ''' ConnectionString can be defined for the first time - after beending the oledbdatabase or rmDlgOpenDataSource must be set as nothing
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ADOConnection() As String
        Get
            Return _ADOCnn
        End Get
        Set(ByVal value As String)

            _ADOCnn = value

            ' Disposing after storing the string makes the next open use the new connection
            ' string.
            ConnectionDispose()

        End Set
    End Property

    Public Property DACConnection As String
        Get
            Return _DACCnn
        End Get
        Set(ByVal value As String)
            _DACCnn = value
        End Set
    End Property

    Public ReadOnly Property ObjectMask As String
        Get
            Return Me._DbObjectMask
        End Get
    End Property

    Public ReadOnly Property SchemaMask As String
        Get
            Return Me._DbSchemaMask
        End Get
    End Property

#End Region

#Region "Business Properties"

    ''' <summary>
    ''' Get the SpatialReference which is valid in the Database
    ''' </summary>
    ''' <remarks>
    ''' if not configured (no project with spatial reference within the database) GeODin-Default is back</remarks>
    Public Property SpatialReference As ISpatialReference

        Get
            ' Falls back to the default spatial reference from the settings and caches it.
            If Me._SpatialReference Is Nothing Then
                Me._SpatialReference = GeODinXtn.ocSettings.GetSpatialReference()
            End If
            Return Me._SpatialReference
        End Get

        Set(ByVal value As ISpatialReference)

            Dim _mxd As IMxDocument = DirectCast(GeODinModule.gGeODin.Application.Document, IMxDocument)
            Dim _sNewSp As ISpatialReference = Nothing
            Dim _Queries As List(Of GeODinQuery) = New List(Of GeODinQuery)

            ' Changes are applied only when the new value differs from the cached one, including
            ' going from a value to Nothing.
            If (value Is Nothing AndAlso Me._SpatialReference IsNot Nothing) OrElse
                    Not telvirixCommon.CompareSpatialReferences(value, Me._SpatialReference) Then

                ' Despite its name, this local keeps the previous reference so it can be restored
                ' on failure.
                _sNewSp = Me._SpatialReference
                Me._SpatialReference = CType(telvirixCommon.CloneMe(value), ISpatialReference)

                Try

                    ' Es werden nur Queries in die Liste aufgenommen, die über kein Text, dh kein Coordinatenloses Projekt verfügen
                    _Queries = Me.Queries.findQryWihtFClasses().FindAll(Function(qry As GeODinQuery) Not qry.HasSpatialReference)

                    ' Every query is checked before any is updated, so a refusal leaves all
                    ' queries untouched.
                    For Each _Query As GeODinQuery In _Queries
                        If Not _Query.SpatialReferenceCanUpdate() Then
                            Throw New System.ApplicationException(String.Format("Spatial Reference of Database {0} could not be altered", Me.Name))
                        End If
                    Next

                    For Each _Query As GeODinQuery In _Queries
                        _Query.SpatialReferenceUpdate()
                    Next

                Catch ex As System.ApplicationException

                    ' On any failure the previous reference is restored and the exception is
                    ' passed on to the caller.
                    Me._SpatialReference = _sNewSp

                    Throw ex

                Catch ex As System.Exception

                    Me._SpatialReference = _sNewSp

                    Throw ex

                End Try

                ' The map is redrawn only when at least one query was updated.
                If _Queries.Count > 0 Then
                    _mxd.ActiveView.Refresh()

                End If

            End If

        End Set

    End Property

    Public Property QryExtent As oxModul.geodinQueryExtentType4DB
        Get
            ' An unset extent falls back to the global QryExtentType setting.
            If _QryExtent = 0 Then
                Return CType(GeODinXtn.ocSettings.GetSelf().QryExtentType, oxModul.geodinQueryExtentType4DB)
            Else
                Return _QryExtent
            End If
        End Get
        Set(ByVal value As oxModul.geodinQueryExtentType4DB)

            ' An undefined enum value raises an ArgumentException with its number and leaves the
            ' current extent unchanged.
            If System.Enum.IsDefined(GetType(oxModul.geodinQueryExtentType4DB), value) Then

                If _QryExtent <> value Then
                    Try
                        _QryExtent = value
                    Catch ex As Exception

                    End Try
                End If
            Else
                Throw New ArgumentException("geodinQueryExtent " & CStr(CInt(value)) & " is not defined!")
            End If
        End Set
    End Property

    Public ReadOnly Property IsDACCnn() As Boolean
        Get
            Return Not String.IsNullOrEmpty(_DACCnn)
        End Get
    End Property

    Public ReadOnly Property Enable As Boolean
        Get
            Return Not String.IsNullOrEmpty(_ADOCnn)
        End Get
    End Property

    Public ReadOnly Property CanDrop As Boolean
        Get
            ' True only when no query is in the atMXD_SaveLoad set.
            Return (0 Or If(Me.Queries.atMXD_SaveLoad.Count > 0, 1, 0)) = 0
        End Get
    End Property

    Public Function CanEditCnn() As Boolean

        ' The order of the tests sets precedence: SYS (auto-open) over REG over USR.
        If (_Source And oxModul.geodinDBSource.SYS) = oxModul.geodinDBSource.SYS Then
            ' The tests run in order, so a source with both SYS and USR set cannot be edited.
            Return False
        ElseIf (_Source And oxModul.geodinDBSource.REG) = oxModul.geodinDBSource.REG Then
            Return Me.IsDACCnn
        ElseIf (_Source And oxModul.geodinDBSource.USR) = oxModul.geodinDBSource.USR Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Set the DirtyFlag of the PlaceholderNode
    ''' </summary>
    ''' <remarks>Each changed is respected as Dirty</remarks>
    Public Sub SetDirty()
        GeODinModule.gGeODin.SetDirty()
    End Sub

    ''' <summary>
    ''' Returns by use of the state the unique and changed ID of the database
    ''' </summary>
    ''' <param name="aState"></param>
    ''' <remarks></remarks>
    Private Sub SetXtnID(ByVal aState As EnumState)

        ' IDs range from 0 to 0xFFF (4095); -1 means no ID.
        Dim MaxXtnID As Integer = &HFFF  ' 0xFFF
        Dim MinXtnID As Integer = &H0
        Dim defXtnID As Integer = MinXtnID - 1


        Dim _NewID As Integer = defXtnID

        If (aState And EnumState.DbsUsed) <> 0 Then

            ' den ersten freien XtnID finden.
            ' newID calculate als letzten besetzten XTNID + 1 falls freigegeben
            ' danach vom ersten besetzten XtnID - 1
            ' dann zwischen dem ersten und dem letzten

            If _NewID = defXtnID Then
                ' First try: one above the highest ID in use, e.g. IDs 0 and 3 give 4; over 4095
                ' falls through.
                _NewID = GeODinModule.gGeODin.Databases.Max(Function(Db As GeODinDatabase) CInt(Db.XtnID)) + 1
                _NewID = CInt(IIf(_NewID > MaxXtnID, defXtnID, _NewID))
            End If

            If _NewID = defXtnID Then
                ' Second try: one below the lowest ID, e.g. highest 4095 and lowest 5 give 4;
                ' below 0 falls through.
                _NewID = GeODinModule.gGeODin.Databases.Min(Function(Db As GeODinDatabase) CInt(Db.XtnID)) - 1
                _NewID = CInt(IIf(_NewID < MinXtnID, defXtnID, _NewID))
            End If

            If _NewID = defXtnID Then
                ' Last try: the first unused ID from 1 to 4094; if none is free, the ID stays -1.
                For i = MinXtnID + 1 To MaxXtnID - 1
                    If -1 = GeODinModule.gGeODin.Databases.FindIndex(Function(Db As GeODinDatabase) i = Db.XtnID) Then
                        _NewID = i
                        Exit For
                    End If
                Next
            End If

        Else
            ' Any state without DbsUsed clears the ID to -1; resetState relies on this.
            _NewID = defXtnID
        End If

        _DbID = _NewID

    End Sub

    Public Sub setState(ByVal aState As EnumState)

        Dim StateInc As EnumState
        Dim _ErrMsg As String = ""

        StateInc = aState
        ' The DbsErrorTarget bit is stripped from the request before any test.
        StateInc = StateInc And Not EnumState.DbsErrorTarget

        ' Set Dirty 
        If (StateInc And EnumState.DbsUsed) <> 0 AndAlso (Me._State And &H8) = 0 Then

            ' Used is handled before Open and Failure, so a single call can mark the database
            ' used, connect it and then fail it, with failure deciding the final connection state.
            SetDirty()

            SetXtnID(EnumState.DbsUsed)

            Me._State = Me._State Or EnumState.DbsUsed
        End If

        ' (re)load connection (read properties and connect)
        If (StateInc And EnumState.DbsOpen) <> 0 Then
            Try
                ' Connection errors are shown to the user in a message box and not rethrown, so
                ' the caller goes on.
                ConnectionInitialize()

                LoadPorperties()

            Catch ex As Exception

                ' Builds two line breaks, the name in «», a line break and the error text; Trim
                ' removes the leading breaks.
                _ErrMsg = String.Format("{0}{1}{1}«{2}»{1}{3}", _
                                        _ErrMsg, _
                                        vbNewLine, _
                                        Name, _
                                        ex.Message)

                MsgBox(_ErrMsg.Trim, MsgBoxStyle.Exclamation, GeODinModule.gGeODin.GetResTitle("dlgTitel_DbCnn_Open", ""))

            End Try
        End If

        ' Set Failure
        If (StateInc And EnumState.DbsFailure) <> 0 Then
            ' Setting DbCnn to Nothing disposes the connection and clears the DbsOpen bit.
            Me.DbCnn = Nothing
            ' Failure is added to the state; the DbsOpen bit has already been cleared by the DbCnn
            ' setter.
            Me._State = Me._State Or EnumState.DbsFailure
        End If

    End Sub

    Public Sub resetState(ByVal aState As EnumState)
        Dim StateDecr As EnumState

        StateDecr = aState
        ' As in setState, DbsErrorTarget is ignored.
        StateDecr = StateDecr And Not EnumState.DbsErrorTarget

        ' Set UnDirty
        If (StateDecr And EnumState.DbsUsed) <> 0 Then

            ' Releasing DbsUsed also releases DbsOpen, drops the query feature classes and clears
            ' the cached spatial reference, so the next read loads the default.
            SetDirty()

            ' all includes lower DataBaseStates to release!
            StateDecr = StateDecr Or EnumState.DbsOpen

            ' Feature classes are dropped before the connection is closed below.
            Me.Queries.FClassesDrop()

            Me._SpatialReference = Nothing

            ' set ID to -1
            SetXtnID(Not EnumState.DbsUsed)

        End If

        If (StateDecr And EnumState.DbsOpen) <> 0 Then
            ' Assigning Nothing disposes the connection through the DbCnn setter.
            Me.DbCnn = Nothing
        End If
        ' Only the requested bits, widened by DbsOpen when DbsUsed is released, are cleared.
        Me._State = Me._State And (Not StateDecr)

    End Sub

    ''' <summary>
    ''' remove Projects Objects and Nodes and reset _PlaceHolder
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Clear()

        ' When the dock window is absent, nothing is removed.
        If (Not GeODinModule.gGeODin.DockWin Is Nothing) Then
            GeODinModule.gGeODin.DockWin.TVwDatabases_RemoveNode(Me)
            GeODinModule.gGeODin.DockWin.ConMenDatabaseAdd_RemoveItem(Me)
        End If

    End Sub

#End Region

End Class
