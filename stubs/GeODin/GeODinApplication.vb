' Stand-in for the GeODin application's COM server geodin.GeODinApplication: the members the
' extension invokes late bound (Type.InvokeMember). It works on the GeODin database named in a call,
' found through the geodin.ini of its application folder (HKCU\Software\GeODin-System\ComServer
' ApplicationFolder, else System\RootDir) or under HKCU\...\Database, and reached over ODBC. A
' selection of locations or investigations is remembered as SQL over that database; method 60 writes
' it as a GeoJSON FeatureCollection; ProduceData draws an object's picture. Stored queries are
' GEODIN_SYS_PRJDEFS rows whose OBJ_SQL selects locations or investigations (see geodin_demo.sql).
' Its licence answers always refuse: LicenceInfo is empty, HasLicence is False.

Imports System.Data
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq

<ComVisible(True), ProgId("geodin.GeODinApplication"), Guid(GeODinApplication.ClassId), ClassInterface(ClassInterfaceType.AutoDispatch)>
Public Class GeODinApplication

    Public Const ClassId As String = "72084941-7594-4f82-97ec-09c46dfb0f72"

#Region "Fields"

    ' Locations (L); investigations (I) of the filed, sample and location registers with their
    ' location's coordinates. {0} is the condition, {1} the register.
    Private Const LocSql As String = "SELECT L.* FROM GEODIN_LOC_LOCREG L WHERE {0}"
    Private Const InvSql As String = "SELECT I.INVID, I.INVNAME, I.INVZBEG, I.INVZEND, L.PRJ_ID, L.LOCID, L.SHORTNAME, L.LONGNAME, L.LOCTYPE, L.XCOORD, L.YCOORD, L.ZCOORDB - I.INVZBEG AS ZCOORDB FROM {1} I INNER JOIN GEODIN_LOC_LOCREG L ON L.PRJ_ID = I.PRJ_ID AND L.LOCID = I.LOCID WHERE {0}"
    Private Shared ReadOnly InvRegisters As String() = {"GEODIN_LOC_FILREG", "GEODIN_LOC_PRBREG",
        "(SELECT PRJ_ID, LOCID, INVID, LONGNAME AS INVNAME, 0 AS INVZBEG, ZCOORDB - ZCOORDE AS INVZEND FROM GEODIN_LOC_LOCREG)"}
    ' The project id under which the database's own queries are stored.
    Private Const DbQueries As String = "DBDEF"
    Private Const Methods As String = "1,Data sheet" & vbCr & "2,Print layout" & vbCr & "3,Object manager" & vbCr &
        "4,Layout export" & vbCr & "5,Object comparison" & vbCr & "23,Object list" & vbCr & "60,FeatureCollection"

    Private m_ExceptionValue As Integer
    Private m_ExceptionMsg As String = ""
    Private m_ObjectManagerVisible As Boolean
    ' ODBC connection string of the database of the last call.
    Private m_Connection As String
    ' SQL of the selected objects; Nothing while nothing is selected.
    Private m_Selection As String

#End Region

#Region "Properties"

    ''' <summary>The error code of the last call: 0, or 1 to 255 with ExceptionMsg.</summary>
    Public ReadOnly Property ExceptionValue As Integer
        Get
            Return m_ExceptionValue
        End Get
    End Property

    Public ReadOnly Property ExceptionMsg As String
        Get
            Return m_ExceptionMsg
        End Get
    End Property

    ''' <summary>No licence: always empty.</summary>
    Public ReadOnly Property LicenceInfo As String
        Get
            Done()
            Return ""
        End Get
    End Property

    Public Property ObjectManagerVisible As Boolean
        Get
            Return m_ObjectManagerVisible
        End Get
        Set(value As Boolean)
            m_ObjectManagerVisible = value
        End Set
    End Property

    ''' <summary>The methods the current selection offers, "id,name" lines split by CR.</summary>
    Public ReadOnly Property MethodListAsString As String
        Get
            If m_Selection Is Nothing Then
                Done(5, "No objects are selected.")
                Return ""
            End If
            Done()
            Return Methods
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>GeODinINIFileName: the geodin.ini of the application folder; other names: -1.</summary>
    Public Function SysInfo(Param As String) As Object
        If Not String.Equals(Param, "GeODinINIFileName", StringComparison.OrdinalIgnoreCase) Then
            Done(7, String.Format("SysInfo {0} is not known.", Param))
            Return -1
        End If
        Done()
        Return IniFile()
    End Function

    ''' <summary>No licence: always False.</summary>
    Public Function HasLicence(ModulID As Object) As Boolean
        Done()
        Return False
    End Function

    ''' <summary>
    ''' Selects a node of the object manager from a [Params] block: the database (ObjectType 0,
    ''' ParentNode Database), a project (ParentNode Project), or a query (ObjectType 1 locations, 2
    ''' investigations; ParentNode DatabaseQueries or ProjectQueries, Query = stored query, location or
    ''' investigation type). ObjectID names the project, or an object ("PrjID" &amp; LocID:0000, or an
    ''' INVID or its first characters) to which the selection is narrowed.
    ''' </summary>
    Public Function SelectObject(Params As String) As Integer
        Dim p = ReadIni(Params)
        m_Selection = Nothing
        If Item(p, "Params.Database") = "" Then Return Done()
        If Connect(Item(p, "Params.Database"), Item(p, "Params.UserName"), Item(p, "Params.Password")) <> 0 Then Return m_ExceptionValue

        Dim objType As Integer = CInt(Val(Item(p, "Params.ObjectType")))
        Dim parent As String = Item(p, "Params.ParentNode")
        Dim objID As String = Item(p, "Params.ObjectID")
        Dim query As String = Item(p, "Params.Query")
        Dim prj As String = If(parent Like "Database*", "", ProjectOf(objID))
        Dim sql As String

        If objType = 0 Then
            If parent <> "Project" Then
                sql = String.Format(LocSql, "1 = 1")
            ElseIf prj = "" Then
                Return Done(3, String.Format("Project {0} was not found.", objID))
            Else
                sql = String.Format(LocSql, "L.PRJ_ID = " & Q(prj))
            End If
        ElseIf objType = 1 OrElse objType = 2 Then
            If query <> "" Then
                sql = QuerySql(prj, query, objType)
                If sql Is Nothing Then Return Done(4, String.Format("Query {0} was not found.", query))
            ElseIf objType = 1 Then
                sql = String.Format(LocSql, If(prj = "", "1 = 1", "L.PRJ_ID = " & Q(prj)))
            Else
                sql = Invs(If(prj = "", "1 = 1", "I.PRJ_ID = " & Q(prj)))
            End If
            If objID <> "" AndAlso objID <> prj Then
                sql = String.Format("SELECT * FROM ({0}) Q WHERE {1}", sql, ObjectCondition(objID, prj))
                If Count(sql) = 0 Then Return Done(3, String.Format("Object {0} was not found.", objID))
            End If
        Else
            Return Done(7, String.Format("ObjectType {0} is not supported.", objType))
        End If
        m_Selection = sql
        Return Done()
    End Function

    ''' <summary>Selects a location, or with LocationID -1 all locations of the project.</summary>
    Public Function SelectLocation(Database As String, UserName As String, Password As String, ProjectID As String, LocationID As Integer) As Integer
        m_Selection = Nothing
        If Connect(Database, UserName, Password) <> 0 Then Return m_ExceptionValue
        Dim sql As String = String.Format(LocSql, "L.PRJ_ID = " & Q(ProjectID) & If(LocationID < 0, "", " AND L.LOCID = " & LocationID))
        If Count(sql) = 0 Then Return Done(3, String.Format("Location {0}/{1} was not found.", ProjectID, LocationID))
        m_Selection = sql
        Return Done()
    End Function

    ''' <summary>
    ''' Selects the objects listed one a line: ObjectTyp 0 locations (INVID, or PrjID &amp; LocID:0000),
    ''' 1 investigations (INVID). RefName, MethodID and MethodParams name the group GeODin would make.
    ''' </summary>
    Public Function CreateObjectSelection(Database As String, UserName As String, Password As String, ObjectIDs As String,
                                          ObjectTyp As Integer, RefName As String, MethodID As Integer, MethodParams As String) As Integer
        m_Selection = Nothing
        If Connect(Database, UserName, Password) <> 0 Then Return m_ExceptionValue
        Dim ids As String = String.Join(",", (From id In Regex.Split(If(ObjectIDs, ""), "\r?\n") Where id.Trim() <> "" Select Q(id.Trim())).ToArray())
        If ids = "" Then Return Done(3, "No objects were given.")
        Dim sql As String
        If ObjectTyp = 0 Then
            sql = String.Format(LocSql, String.Format("L.INVID IN ({0}) OR L.PRJ_ID || printf('%04d', L.LOCID) IN ({0})", ids))
        Else
            sql = Invs(String.Format("I.INVID IN ({0})", ids))
        End If
        If Count(sql) = 0 Then Return Done(3, "None of the objects was found.")
        m_Selection = sql
        Return Done()
    End Function

    ''' <summary>
    ''' Runs a method on the selection. 60 (Method=FeatureCollection, Filename=...) writes the selected
    ''' objects as a GeoJSON FeatureCollection of points [X, Y, Z] with their columns as properties;
    ''' 2 and 4 need an existing layout file; 5 needs two objects and returns 1 otherwise.
    ''' </summary>
    Public Function ExecuteMethodParams(MethodID As Integer, MethodParams As String) As Integer
        If m_Selection Is Nothing Then Return Done(5, "No objects are selected.")
        Select Case MethodID
            Case 60
                Dim p = ReadIni(MethodParams)
                If Not String.Equals(Item(p, "Params.Method"), "FeatureCollection", StringComparison.OrdinalIgnoreCase) OrElse Item(p, "Params.Filename") = "" Then
                    Return Done(7, "Method 60 needs Method=FeatureCollection and a Filename.")
                End If
                File.WriteAllText(Item(p, "Params.Filename"), FeatureCollection(Table(m_Selection)).ToString())
            Case 1, 3, 23
            Case 2, 4
                If Not File.Exists(MethodParams) Then Return Done(8, String.Format("Layout file {0} was not found.", MethodParams))
            Case 5
                If Count(m_Selection) < 2 Then Return Done(1, "At least two objects must be selected.")
            Case Else
                Return Done(6, String.Format("Method {0} is not supported.", MethodID))
        End Select
        Return Done()
    End Function

    ''' <summary>
    ''' EXECUTE=ProducePortalImage: draws [Objects] ObjectID1 (an INVID) of [Database] Name as a PNG
    ''' picture, writes it to OutFileName when one is given and returns its bytes; ResultType 0. On a
    ''' failure ResultType is the error code and the message is returned.
    ''' </summary>
    Public Function ProduceData(Params As String, ByRef ResultType As Integer) As Object
        Dim p = ReadIni(Params)
        If Not String.Equals(Item(p, "Params.EXECUTE"), "ProducePortalImage", StringComparison.OrdinalIgnoreCase) Then
            ResultType = Done(7, String.Format("EXECUTE {0} is not supported.", Item(p, "Params.EXECUTE")))
        ElseIf Connect(Item(p, "Database.Name"), Item(p, "Database.Username"), Item(p, "Database.Password")) <> 0 Then
            ResultType = m_ExceptionValue
        Else
            Dim t As DataTable = Table(Invs("I.INVID = " & Q(Item(p, "Objects.ObjectID1"))))
            If t.Rows.Count = 0 Then
                ResultType = Done(3, String.Format("Object {0} was not found.", Item(p, "Objects.ObjectID1")))
            Else
                Dim png As Byte() = Picture(t.Rows(0))
                If Item(p, "Params.OutFileName") <> "" Then File.WriteAllBytes(Item(p, "Params.OutFileName"), png)
                ResultType = Done()
                Return png
            End If
        End If
        Return m_ExceptionMsg
    End Function

#End Region

#Region "Database"

    ''' <summary>geodin.ini in the folder the application was started from.</summary>
    Private Shared Function IniFile() As String
        Dim folder = Registry.GetValue("HKEY_CURRENT_USER\" & GeODinInstall.RegistryKeyGeODin & "\ComServer", "ApplicationFolder", Nothing)
        If String.IsNullOrEmpty(CStr(folder)) Then folder = Registry.GetValue("HKEY_CURRENT_USER\" & GeODinInstall.RegistryKeyGeODin & "\System", "RootDir", "")
        Return Path.Combine(If(CStr(folder), ""), "geodin.ini")
    End Function

    ''' <summary>Finds the database's ADOConnection; an ODBC one (Provider MSDASQL) is opened by its DSN.</summary>
    Private Function Connect(Database As String, UserName As String, Password As String) As Integer
        Dim ado As String = ""
        If File.Exists(IniFile()) Then ado = Item(ReadIni(File.ReadAllText(IniFile())), Database & ".ADOConnection")
        If ado = "" Then ado = CStr(Registry.GetValue("HKEY_CURRENT_USER\" & GeODinInstall.RegistryKeyGeODin & "\Database\" & Database, "ADOConnection", ""))
        If ado = "" Then Return Done(1, String.Format("Database {0} is not defined.", Database))
        Dim ado1 As New Common.DbConnectionStringBuilder With {.ConnectionString = ado}
        If Not ado1.ContainsKey("Provider") OrElse Not CStr(ado1("Provider")) Like "MSDASQL*" OrElse Not ado1.ContainsKey("Data Source") Then
            Return Done(2, String.Format("Database {0} is no ODBC data source.", Database))
        End If
        Dim odbc As New OdbcConnectionStringBuilder With {.Dsn = CStr(ado1("Data Source"))}
        If Trim(UserName) <> "" Then odbc("Uid") = UserName
        If Trim(Password) <> "" Then odbc("Pwd") = Password
        Try
            Using cnn As New OdbcConnection(odbc.ConnectionString)
                cnn.Open()
            End Using
        Catch ex As Exception
            Return Done(2, String.Format("Database {0} cannot be opened: {1}", Database, ex.Message))
        End Try
        m_Connection = odbc.ConnectionString
        Return Done()
    End Function

    Private Function Table(sql As String) As DataTable
        Dim t As New DataTable
        Using cnn As New OdbcConnection(m_Connection), cmd As New OdbcCommand(sql, cnn)
            cnn.Open()
            Using reader = cmd.ExecuteReader()
                t.Load(reader)
            End Using
        End Using
        Return t
    End Function

    Private Function Count(sql As String) As Integer
        Return CInt(Table("SELECT COUNT(*) FROM (" & sql & ") C").Rows(0)(0))
    End Function

    Private Function Invs(condition As String) As String
        Return String.Join(" UNION ALL ", (From reg In InvRegisters Select String.Format(InvSql, condition, reg)).ToArray())
    End Function

    ''' <summary>The project an ObjectID names: a project id, PrjID &amp; LocID:0000, or an INVID (prefix).</summary>
    Private Function ProjectOf(objID As String) As String
        If objID = "" Then Return ""
        Dim t As DataTable = Table(String.Format("SELECT PRJ_ID FROM LOCPRMGR WHERE PRJ_ID IN ({0}, {1})", Q(objID), Q(If(objID.Length > 4, objID.Substring(0, objID.Length - 4), ""))))
        If t.Rows.Count > 0 Then Return CStr(t.Rows(0)(0))
        t = Table(String.Format("SELECT PRJ_ID FROM ({0}) Q", Invs("I.INVID LIKE " & Q(objID & "%"))))
        Return If(t.Rows.Count > 0, CStr(t.Rows(0)(0)), "")
    End Function

    ''' <summary>A condition on a selection's rows (Q) for one object: PrjID &amp; LocID:0000, or an INVID (prefix).</summary>
    Private Function ObjectCondition(objID As String, prj As String) As String
        Dim loc As String = If(prj <> "" AndAlso objID.StartsWith(prj), objID.Substring(prj.Length), "")
        If loc Like "####" Then Return String.Format("Q.PRJ_ID = {0} AND Q.LOCID = {1}", Q(prj), CInt(loc))
        Return "Q.INVID LIKE " & Q(objID & "%")
    End Function

    ''' <summary>
    ''' The SQL of a stored query (GEODIN_SYS_PRJDEFS of the project, or of the database without a
    ''' project), else of all objects of a location type (ObjectType 1) or an investigation type (2).
    ''' </summary>
    Private Function QuerySql(prj As String, name As String, objType As Integer) As String
        Dim kind As String = If(objType = 1, "'LOCQUERY', 'LOCGROUP'", "'MESQUERY', 'MESGROUP'")
        Dim t As DataTable = Table(String.Format("SELECT OBJ_SQL FROM GEODIN_SYS_PRJDEFS WHERE PRJ_ID = {0} AND OBJ_NAME = {1} AND OBJ_DESC IN ({2})",
                                                 Q(If(prj = "", DbQueries, prj)), Q(name), kind))
        If t.Rows.Count > 0 Then Return CStr(t.Rows(0)(0))
        If objType = 1 Then
            t = Table(String.Format("SELECT GEN_DESC FROM GEODIN_SYS_LOCTYPES WHERE GEN_NAME = {0} OR GEN_DESC = {0}", Q(name)))
            If t.Rows.Count > 0 Then Return String.Format(LocSql, "L.LOCTYPE = " & Q(CStr(t.Rows(0)(0))) & If(prj = "", "", " AND L.PRJ_ID = " & Q(prj)))
        Else
            t = Table(String.Format("SELECT INV_TYPE FROM GEODIN_SYS_INVTYPES WHERE INV_NAME = {0} OR INV_TYPE = {0}", Q(name)))
            If t.Rows.Count > 0 Then Return Invs("I.INVID LIKE " & Q("__________" & CStr(t.Rows(0)(0)) & "___") & If(prj = "", "", " AND I.PRJ_ID = " & Q(prj)))
        End If
        Return Nothing
    End Function

#End Region

#Region "Products"

    ''' <summary>Rows with coordinates as Point features [XCOORD, YCOORD, ZCOORDB], all columns as properties.</summary>
    Private Shared Function FeatureCollection(t As DataTable) As JObject
        Dim features As New JArray
        For Each row As DataRow In t.Rows
            If IsDBNull(row("XCOORD")) OrElse IsDBNull(row("YCOORD")) Then Continue For
            Dim coordinates As New JArray(CDbl(row("XCOORD")), CDbl(row("YCOORD")))
            If t.Columns.Contains("ZCOORDB") AndAlso Not IsDBNull(row("ZCOORDB")) Then coordinates.Add(CDbl(row("ZCOORDB")))
            Dim properties As New JObject
            For Each col As DataColumn In t.Columns
                properties.Add(col.ColumnName, If(IsDBNull(row(col)), JValue.CreateNull(), New JValue(row(col))))
            Next
            features.Add(New JObject(New JProperty("type", "Feature"),
                                     New JProperty("id", CStr(row("PRJ_ID")) & CInt(row("LOCID")).ToString("0000") & If(IsDBNull(row("INVID")), "", ":" & CStr(row("INVID")))),
                                     New JProperty("geometry", New JObject(New JProperty("type", "Point"), New JProperty("coordinates", coordinates))),
                                     New JProperty("properties", properties)))
        Next
        Return New JObject(New JProperty("type", "FeatureCollection"), New JProperty("features", features))
    End Function

    ''' <summary>A plain picture of an investigation: its ids and names, and its depth interval as a bar.</summary>
    Private Shared Function Picture(row As DataRow) As Byte()
        Using bmp As New Bitmap(320, 240), g As Graphics = Graphics.FromImage(bmp), font As New Font(FontFamily.GenericSansSerif, 10), ms As New MemoryStream
            g.Clear(Color.White)
            g.DrawRectangle(Pens.Black, 0, 0, 319, 239)
            g.DrawString(String.Format("{0}{1}{2} {3}{1}{4} ({5}){1}{6}{1}{7:0.00} - {8:0.00} m", row("INVID"), vbLf, row("SHORTNAME"), row("LONGNAME"),
                                       row("LOCTYPE"), row("PRJ_ID"), row("INVNAME"), row("INVZBEG"), row("INVZEND")), font, Brushes.Black, 8, 8)
            g.FillRectangle(Brushes.SaddleBrown, 260, 20, 30, 200)
            bmp.Save(ms, ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

#End Region

#Region "Helpers"

    Private Function Done(Optional value As Integer = 0, Optional message As String = "") As Integer
        m_ExceptionValue = value
        m_ExceptionMsg = message
        Return value
    End Function

    ''' <summary>INI text as "Section.Key" -> value, ignoring case.</summary>
    Private Shared Function ReadIni(text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim section As String = ""
        For Each line As String In Regex.Split(If(text, ""), "\r\n|\n|\r")
            Dim m As Match = Regex.Match(line, "^\s*\[(.+)\]\s*$")
            If m.Success Then
                section = m.Groups(1).Value
            ElseIf line.IndexOf("="c) > 0 AndAlso Not line.TrimStart().StartsWith(";") Then
                result(section & "." & line.Substring(0, line.IndexOf("="c)).Trim()) = line.Substring(line.IndexOf("="c) + 1).Trim()
            End If
        Next
        Return result
    End Function

    Private Shared Function Item(values As Dictionary(Of String, String), key As String) As String
        Dim value As String = Nothing
        Return If(values.TryGetValue(key, value), value, "")
    End Function

    Private Shared Function Q(value As String) As String
        Return "'" & value.Replace("'", "''") & "'"
    End Function

#End Region

End Class
