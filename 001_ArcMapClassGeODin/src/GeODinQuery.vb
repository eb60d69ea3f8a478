Option Compare Text

Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Windows.Forms

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI

Imports TELVIRIX = ArcMapClassGeODin.TELVIRIX
Imports Drametix.GeODinXtn
Imports Drametix.GeODinXtn.Tools

Imports ArcMapClassGeODin.TELVIRIX.ArcGIS

Imports log4net

''' <summary>
''' Equality through IEquatable uses the project, the kind, and Name or Desc; the tree node contract
''' of IGeODinTreeNode is implemented in the region near the end.
''' </summary>
Public Class GeODinQuery
    Implements IEquatable(Of GeODinQuery)
    Implements IGeODinTreeNode

#Region "Fields"

    ''' <summary>
    ''' A fresh GUID for each new instance, restored from the stream on load; it names the tree
    ''' node, is matched against layer extension properties and forms the tail of QryName.
    ''' </summary>
    Private _GUID As String
    ''' <summary>
    ''' -1 means no ID. SetQryID assigns a value in 0..4095 only while the query carries atMXD;
    ''' Settings shows the value as hexadecimal.
    ''' </summary>
    Private _QryID As Integer = -1
    Private _PrjID As String
    Private _PrjName As String
    ''' <summary>
    ''' Kind of query; its high bits (ClsMask) give the class, and most branches in this type select
    ''' on this field.
    ''' </summary>
    Private _QryDesc As EnumDesc
    ''' <summary>
    ''' Extent mode; a zero value means unset, and the QryExtent getter then falls back to the
    ''' extension setting.
    ''' </summary>
    Private _QryExtentType As oxModul.geodinQueryExtentType
    ''' <summary>
    ''' The four bounds are in the query's spatial reference: zeros for FullExtent until
    ''' FClassUpdateViaSQL writes the class extent back, the map view envelope for other modes.
    ''' </summary>
    Private _QryExtentXmin As Double
    Private _QryExtentXmax As Double
    Private _QryExtentYmin As Double
    Private _QryExtentYmax As Double
    Private _ID As Integer
    ''' <summary>
    ''' Meaning depends on the kind: a type description (split at '@' for MesGType and GlqGType),
    ''' '%' for all LocGType entries, or a marker that GetNode compares; it is saved under the key
    ''' 'Type'.
    ''' </summary>
    Private _Desc As String
    Private _Name As String
    Private _Owner As String
    ''' <summary>
    ''' SQL text for non-node kinds; FClassUpdateViaSQL wraps it as a subquery, so it must be a
    ''' single select statement usable inside parentheses.
    ''' </summary>
    Private _SQL As String
    ''' <summary>
    ''' Last result code recorded through except; 0 means no error, and ExMess is derived from it.
    ''' </summary>
    Private _ExCode As Integer
    Private _ExMess As String
    Private _UpdDate As DateTime
    ''' <summary>
    ''' -1 until a SQL update finishes; afterwards the number of rows stored with an empty point.
    ''' Reset to -1 when the update fails.
    ''' </summary>
    Private _UpdPntErrors As Integer
    ''' <summary>
    ''' This query's own copy of the database's field name map, filled once by InitializeFieldNames;
    ''' coordinate and project column names for SQL filters and the required-field check come from
    ''' it.
    ''' </summary>
    Friend FieldNames As New Dictionary(Of GeODinDatabase.EnumFieldName, String)
    ''' <summary>
    ''' Maps reader column names to the names of fields in the feature class after field validation;
    ''' rebuilt by each FClassAlter and cleared whenever the class is recreated or deleted.
    ''' </summary>
    Private _ValidatedFldNames As New Dictionary(Of String, String)
    ''' <summary>
    ''' Bit set of EnumState values; only the toSet bits are changed through SetState/ResetState,
    ''' the rest are recomputed by Refresh, OnGeODinCnnToggeld and the update methods.
    ''' </summary>
    Private _State As EnumState
    ''' <summary>
    ''' Tree node created lazily by GetNode and reused on every redraw.
    ''' </summary>
    Private _TNode As TreeNode
    ''' <summary>
    ''' Shared by all queries: the normal colour is taken from the first node ever built, and the
    ''' disabled colour is gray.
    ''' </summary>
    Private Shared ForeColor, ForeColor_Disabled As Color
    Private _Database As GeODinDatabase
    Private _GeoJSON As String
    ''' <summary>
    ''' The feature class currently held; Nothing when none exists or after FClassDrop/FClassDelete.
    ''' Most FClass methods test this field rather than the FClassExists bit.
    ''' </summary>
    Private _aoFClass As IFeatureClass
    ''' <summary>
    ''' Nothing means the database's reference applies; see the SpatialReference property.
    ''' </summary>
    Private _SpatialReference As ISpatialReference
    ''' <summary>
    ''' Logger named after this type, used for debug traces; user-visible entries go through
    ''' gGeODin.Log.
    ''' </summary>
    Private Log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

#End Region

#Region "'Konstruktoren"

    ''' <summary>
    ''' Two queries match when project and kind agree; node kinds then compare Name, and every other
    ''' kind compares Desc, so ID and GUID play no part. List.IndexOf in Collection.update relies on
    ''' this rule.
    ''' </summary>
    Public Overloads Function Equals(other As GeODinQuery) As Boolean Implements IEquatable(Of GeODinQuery).Equals
        If _PrjID = other._PrjID And _QryDesc = other._QryDesc Then
            Select Case _QryDesc
                Case GeODinQuery.EnumDesc.LocNode, GeODinQuery.EnumDesc.MesNode
                    Return _Name = other._Name
                Case Else
                    Return _Desc = other._Desc
            End Select
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Nothing yields the base reference comparison, which is False for a live instance; an object
    ''' of any other type raises InvalidCastException instead of returning False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then
            Return MyBase.Equals(obj)
        End If

        If Not TypeOf obj Is GeODinQuery Then
            Throw New InvalidCastException("The 'obj' argument is not a GeODinQuery object.")
        Else
            Return Equals(DirectCast(obj, GeODinQuery))
        End If
    End Function

    ''' <summary>
    ''' Example: project 'P1', kind LocNode (&amp;H104 = 260) and ID 7 hash the string 'P1::260::7'.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return (_PrjID & "::" & CInt(_QryDesc) & "::" & _ID.ToString).GetHashCode()
    End Function

    ''' <summary>
    ''' The left operand must not be Nothing, because the comparison calls its Equals; the same
    ''' holds for the inequality operator below.
    ''' </summary>
    Public Shared Operator =(ByVal GenType1 As GeODinQuery, ByVal GenType2 As GeODinQuery) As Boolean
        Return GenType1.Equals(GenType2)
    End Operator

    Public Shared Operator <>(ByVal GenType1 As GeODinQuery, ByVal GenType2 As GeODinQuery) As Boolean
        Return Not GenType1.Equals(GenType2)
    End Operator

    ''' <summary>
    ''' Builds a query from a stored row. aDesc is a kind name such as 'LOCQUERY', mapped by
    ''' convertStringToDesc; Desc stays empty, and the ID is taken as given. Initialize has no atMXD
    ''' bit, so SetQryID leaves QryID at -1. The instance is not added to any collection here;
    ''' Collection.update decides that.
    ''' </summary>
    Public Sub New(ByRef aDatabase As GeODinDatabase, aPrjID As String, aPrjName As String,
                   aDesc As String, aID As Long, aName As String, Optional aOwner As String = "", Optional aCount As Integer = -1)

        _GUID = System.Guid.NewGuid.ToString

        _PrjID = aPrjID
        _PrjName = aPrjName
        _QryDesc = convertStringToDesc(aDesc)
        _ID = CInt(aID)
        _Name = aName
        _Desc = ""
        _Owner = aOwner
        _UpdPntErrors = -1
        _State = GeODinQuery.EnumState.Initialize
        _Database = aDatabase
        ' Each query keeps its own copy of the field names, filled before any SQL filter is built.
        Call InitializeFieldNames(_Database.FieldNames)
        Call SetQryID(_State)

        ' Node kinds check their availability at once; a known aCount avoids the count SQL that
        ' Refresh would otherwise run.
        If _QryDesc = EnumDesc.LocNode Or _QryDesc = EnumDesc.MesNode Then
            Refresh(aCount)
        End If
    End Sub
    ''' <summary>
    ''' Creates a new query of the given kind with the next XtnQuery ID and a default name such as
    ''' '&lt;term&gt; 6', adds it to the database's collection and marks the database dirty.
    ''' </summary>
    Public Sub New(ByRef aDatabase As GeODinDatabase, aPrjID As String, aPrjName As String, aQryDesc As EnumDesc)
        _GUID = System.Guid.NewGuid.ToString

        _PrjID = aPrjID
        _PrjName = aPrjName
        _QryDesc = aQryDesc
        ' Example: existing XtnQuery IDs 2 and 5 give ID 6 here.
        _ID = aDatabase.Queries.newXtnQeryID()
        _Name = GeODinModule.gGeODin.GetResTerm("qryPropertyDefaultName") + " " + CStr(Me._ID)
        _Owner = ""
        _UpdPntErrors = -1
        _State = GeODinQuery.EnumState.Initialize
        _Database = aDatabase
        Call InitializeFieldNames(_Database.FieldNames)

        ' Project clause passed to the SQL template; the boolean tells getSqlClause whether the
        ' project is the database's own.
        Dim prjwhere = _Database.getSqlClause(_PrjID = _Database.PrjID, GeODinDatabase.EnumDbSql.LOC_LOCREG_WHERE_PrjID_AND, New String() {_PrjID})

        If (_QryDesc = EnumDesc.XtnQuery) Then
            ' Setting atMXD first assigns a QryID through SetQryID, so the new query belongs to
            ' the document from the start.
            SetState(GeODinQuery.EnumState.atMXD)
            ' Initial SQL for a new XtnQuery comes from the LocGType/LOCREG template restricted to
            ' this project.
            _SQL = _Database.getDbSql(GeODinDatabase.EnumDbSql.Qry_LocGType_LOCREG_New, New String() {prjwhere})
        End If
        If _QryDesc = EnumDesc.LocNode Or _QryDesc = EnumDesc.MesNode Then
            Call Refresh()
        End If

        ' The query must be in the list before SetDirty runs, and SetDirty only reaches the
        ' database because atMXD was set above.
        _Database.Queries.Add(Me)

        SetDirty()
    End Sub
    ''' <summary>
    ''' Copies an existing query's project and SQL into a new XtnQuery with its own GUID, ID and
    ''' default name; the source query keeps its feature class and layers.
    ''' </summary>
    Public Sub New(ByVal aFromQry As GeODinQuery)
        _GUID = System.Guid.NewGuid.ToString
        _PrjID = aFromQry.PrjID
        _PrjName = aFromQry.PrjName
        _QryDesc = GeODinQuery.EnumDesc.XtnQuery
        _ID = aFromQry.Database.Queries.newXtnQeryID()
        _Name = GeODinModule.gGeODin.GetResTerm("qryPropertyDefaultName") + " " + CStr(Me._ID)
        _Owner = ""
        _UpdPntErrors = -1
        _State = GeODinQuery.EnumState.Initialize
        _Database = aFromQry.Database
        Call InitializeFieldNames(_Database.FieldNames)

        Dim prjwhere = _Database.getSqlClause(_PrjID = _Database.PrjID, GeODinDatabase.EnumDbSql.LOC_LOCREG_WHERE_PrjID_AND, New String() {_PrjID})

        If (_QryDesc = EnumDesc.XtnQuery) Then
            SetState(GeODinQuery.EnumState.atMXD)
            ' The SQL text is copied as is, so the new query starts from exactly the source's
            ' result set.
            _SQL = aFromQry.SQL
        End If
        If _QryDesc = EnumDesc.LocNode Or _QryDesc = EnumDesc.MesNode Then
            Call Refresh()
        End If
        Call _Database.Queries.Add(Me)
        SetDirty()
    End Sub

    ''' <summary>
    ''' Creates a query for a type description and derives its SQL from a template chosen by kind.
    ''' The ID comes from newXtnQeryID and the query is not added to any collection.
    ''' </summary>
    Public Sub New(ByRef aDatabase As GeODinDatabase, aPrjID As String, aQryDesc As EnumDesc, aDesc As String, aName As String, Optional aCount As Integer = -1)
        _GUID = System.Guid.NewGuid.ToString

        Dim SqlDesc As String

        _PrjID = aPrjID
        ' aPrjID must be the database's own project or be present in Projects; otherwise Find
        ' yields Nothing and reading Name fails.
        If aPrjID = aDatabase.PrjID Then
            _PrjName = aDatabase.Name
        Else
            _PrjName = aDatabase.Projects.Find(Function(prj) prj.ID = aPrjID).Name
        End If
        _QryDesc = aQryDesc
        _ID = aDatabase.Queries.newXtnQeryID() 'find next available number
        _Desc = aDesc
        _Name = aName
        _Owner = ""
        _UpdPntErrors = -1
        _State = GeODinQuery.EnumState.Initialize
        _Database = aDatabase
        Call InitializeFieldNames(_Database.FieldNames)

        Dim prjwhere = _Database.getSqlClause(_PrjID = _Database.PrjID, GeODinDatabase.EnumDbSql.LOC_LOCREG_WHERE_PrjID_AND, New String() {_PrjID})
        Select Case _QryDesc
            Case EnumDesc.LocGType
                ' An empty or '%' description selects every entry through the LOCREG template, and
                ' an empty string is turned into the '%' pattern.
                If aDesc = "" Or aDesc = "%" Then
                    SqlDesc = Database.getDbSql(String.Format("Qry_{0}_{1}", _QryDesc.ToString(), "LOCREG"),
                                                            New String() {prjwhere, IIf(aDesc = "", "%", aDesc)})
                Else
                    ' For a named type the SQL reads its basic table; when that table has no INVID
                    ' column, an extra select fragment (with placeholders for getDbSql) takes
                    ' INVID from the LOCREG table instead.
                    Dim BasicTable = Database.ReadDbLocBasTab(aDesc)
                    Dim DB_INVID As String = If(Database.DbFldExtists(BasicTable, "INVID"),
                                                                "",
                                                                "{2}{1}_LOC_LOCREG.INVID, ")
                    SqlDesc = Database.getDbSql("Qry_LocGType_BASTAB",
                                                            New String() {prjwhere, IIf(aDesc = "", "%", aDesc),
                                                                          BasicTable, DB_INVID})
                End If
            Case EnumDesc.MesGType
                ' aDesc must contain '@': the part after it picks the template and the part before
                ' it is the argument. Example: 'ABC@XY' uses template 'Qry_MesGType_XY' with
                ' argument 'ABC'.
                SqlDesc = Database.getDbSql(String.Format("Qry_{0}_{1}", _QryDesc.ToString(), aDesc.Split("@"c)(1)), New String() {prjwhere, aDesc.Split("@"c)(0)})
            Case EnumDesc.GlqGType
                ' GLQ queries filter the project through the layer table clause, which replaces
                ' the LOCREG clause computed above.
                prjwhere = _Database.getSqlClause(_PrjID = _Database.PrjID, GeODinDatabase.EnumDbSql.GLQ_LAYER_WHERE_PrjID_AND, New String() {_PrjID})
                SqlDesc = Database.getDbSql(String.Format("Qry_{0}", _QryDesc.ToString()), New String() {prjwhere, aDesc.Split("@"c)(0)})
            ' Node kinds have no SQL; their state comes from Refresh and their data later from
            ' FClassUpdateViaCOM.
            Case EnumDesc.LocNode, EnumDesc.MesNode
                Call Refresh(aCount)
                SqlDesc = ""
        End Select
        ' Kinds not listed above leave SqlDesc unassigned, so SQL becomes Nothing.
        _SQL = SqlDesc
    End Sub

    ''' <summary>
    ''' Restores a query written by Save. Each property is read in its own Try, so a value that
    ''' fails to convert leaves its field at the default and the rest still load. QryID and State
    ''' are kept as stored rather than recomputed.
    ''' </summary>
    Public Sub New(ByRef aDatabase As GeODinDatabase, pstm As IStream)

        ' Preset so that a stream without 'ExtentType' can be recognized after the loop.
        _QryExtentType = oxModul.geodinQueryExtentType.NotSpecified

        Dim props As New PropertySetClass
        Dim vNames, vVals As Object

        props.Load(pstm)
        props.GetAllProperties(vNames, vVals)
        Dim lnames = DirectCast(vNames, String())
        Dim lVals = DirectCast(vVals, Object())

        For n = 0 To lnames.Length - 1
            Try
                Select Case lnames(n)
                    Case "GUID" : _GUID = lVals(n)
                    Case "QryID" : _QryID = lVals(n)
                    Case "PrjID" : _PrjID = lVals(n)
                    Case "PrjName" : _PrjName = lVals(n)
                    ' 'Type' holds Desc and 'Desc' holds the kind name: the same crossed keys that
                    ' Save writes.
                    Case "Type" : _Desc = lVals(n)
                    Case "Desc" : _QryDesc = convertStringToDesc(lVals(n))
                    Case "ID" : _ID = CInt(CStr(lVals(n)))
                    Case "Name" : _Name = lVals(n)
                    Case "Owner" : _Owner = lVals(n)
                    Case "SQL" : _SQL = lVals(n)
                    Case "State" : _State = lVals(n)
                    Case "ExtentType" : _QryExtentType = lVals(n)
                    Case "ExtentXmax" : _QryExtentXmax = lVals(n)
                    Case "ExtentXmin" : _QryExtentXmin = lVals(n)
                    Case "ExtentYmax" : _QryExtentYmax = lVals(n)
                    Case "ExtentYmin" : _QryExtentYmin = lVals(n)
                    Case "SRef"
                        ' The reference is read as an object straight from the property set rather
                        ' than from the value array.
                        _SpatialReference = TryCast(props.GetProperty("SRef"), ISpatialReference)
                    Case Else : 'nothing to do
                End Select
                ' Checked after every property, so once kind and Desc are both known, the stored
                ' Name of a LocGType '%' query is replaced by the resource term for all types.
                If QryDesc = EnumDesc.LocGType AndAlso Desc = "%" Then _Name = GeODinModule.gGeODin.GetResTerm("dbsTNodeLocGTypeAll")
            Catch ex As Exception
            End Try
        Next
        ' Streams without an extent type get FullExtent when a feature class existed and
        ' ParentExtent otherwise.
        If _QryExtentType = oxModul.geodinQueryExtentType.NotSpecified Then
            If _State = GeODinQuery.EnumState.FClassExists Then
                _QryExtentType = oxModul.geodinQueryExtentType.FullExtent
            Else
                _QryExtentType = oxModul.geodinQueryExtentType.ParentExtent
            End If
        End If
        ' The database and field map are attached only after the loop, so nothing inside the loop
        ' may use _Database.
        _Database = aDatabase
        Call InitializeFieldNames(_Database.FieldNames)
        _UpdPntErrors = -1
        ' Node kinds are assumed to deliver GeoJSON until an update shows otherwise.
        If _QryDesc = EnumDesc.LocNode Or _QryDesc = EnumDesc.MesNode Then
            _State = _State Or GeODinQuery.EnumState.GeoJSON
        End If
    End Sub

    ''' <summary>
    ''' Writes every persisted field to a property set and saves it to the stream; the key names
    ''' must stay in step with the IStream constructor. The feature class, field maps, error count
    ''' and tree node are not stored and are rebuilt after loading.
    ''' </summary>
    Public Sub Save(ByVal pstm As IStream, ByVal fClearDirty As Integer)

        Dim props As New PropertySetClass

        props.SetProperty("GUID", _GUID)
        props.SetProperty("QryID", _QryID)
        props.SetProperty("PrjID", _PrjID)
        props.SetProperty("PrjName", _PrjName)
        props.SetProperty("Type", _Desc)
        props.SetProperty("Desc", _QryDesc.ToString)
        props.SetProperty("ID", _ID)
        props.SetProperty("Name", _Name)
        props.SetProperty("Owner", _Owner)
        props.SetProperty("SQL", _SQL)
        props.SetProperty("State", _State)
        props.SetProperty("ExtentType", _QryExtentType)
        props.SetProperty("ExtentXmax", _QryExtentXmax)
        props.SetProperty("ExtentXmin", _QryExtentXmin)
        props.SetProperty("ExtentYmax", _QryExtentYmax)
        props.SetProperty("ExtentYmin", _QryExtentYmin)
        props.SetProperty("SRef", _SpatialReference)

        ' fClearDirty is passed unchanged to the property set's own stream save.
        CType(props, IPersistStream).Save(pstm, fClearDirty)
    End Sub

    ''' <summary>
    ''' Copies the entries into this query's own map. Each constructor calls it once on an empty
    ''' map, so keys cannot collide.
    ''' </summary>
    Private Sub InitializeFieldNames(ByRef aFieldNames As Dictionary(Of GeODinDatabase.EnumFieldName, String))
        For Each kv As KeyValuePair(Of GeODinDatabase.EnumFieldName, String) In aFieldNames
            FieldNames.Add(kv.Key, kv.Value)
        Next kv

    End Sub
#End Region

#Region "Properties"

    Public ReadOnly Property CanEdit As Boolean
        Get
            ' Only the Xtn class counts. XtnQuery (&H404) masked with &HF00 gives &H400, so the
            ' result is True; LocGType (&H102) masks to &H100 and gives False.
            Return (QryDesc And EnumDesc.ClsMask) = EnumDesc.XtnClass
        End Get
    End Property


    Public ReadOnly Property GUID As String
        Get
            Return _GUID
        End Get
    End Property

    ''' <summary>
    ''' ID Intern
    ''' </summary>
    ''' <returns>ID Intern / anderenfalls -1</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property QryID As Integer
        Get
            Return _QryID
        End Get
    End Property

    ''' <summary>
    ''' Query Name (FeatureClass Name) 
    ''' </summary>
    Public ReadOnly Property QryName As String
        Get
            ' Example: XtnID 10 gives 'an00A' followed by the GUID's 32 hex digits without dashes,
            ' so each GUID yields its own dataset name in the workspace.
            Return "an" + Database.XtnID.ToString("X3") + GUID.Replace("-", "")
        End Get
    End Property

    Public Property text As String

    ''' <summary>
    ''' The PrjName or Locality Name ()
    ''' </summary>
    Public Property PrjName() As String
        Get
            Return _PrjName
        End Get
        Friend Set(value As String)
            _PrjName = value
        End Set
    End Property

    ''' <summary>
    ''' Query Description
    ''' </summary>
    Public ReadOnly Property QryDesc() As EnumDesc
        Get
            Return _QryDesc
        End Get
    End Property

    ''' <summary>
    ''' Boolean Property (True = Description is LocNode or MesNode)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsComBased As Boolean
        Get
            ' Node kinds are filled through FClassUpdateViaCOM; all other kinds go through SQL.
            Return _QryDesc = EnumDesc.LocNode Or _QryDesc = EnumDesc.MesNode
        End Get
    End Property

    ''' <summary>
    ''' ID (Configuration Table)
    ''' </summary>
    Public ReadOnly Property ID() As String
        Get
            Return _ID
        End Get
    End Property

    ''' <summary>
    ''' Property Name / Locality or Gtype Name
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            ' Only XtnQuery names can be changed; node kinds and every other kind ignore the
            ' value. value must not be Nothing, an empty string or the same name changes nothing,
            ' and only a real change marks the database dirty.
            Select Case _QryDesc
                Case EnumDesc.LocNode, EnumDesc.MesNode
                    'do nothing
                Case EnumDesc.XtnQuery
                    If value.Length > 0 And _Name <> value Then
                        _Name = value
                        SetDirty()
                    End If
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Description, depens on the QueryClass
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Desc() As String
        Get
            Return _Desc
        End Get
    End Property

    ''' <summary>
    ''' Sql-String
    ''' </summary>
    Public Property SQL() As String
        Get
            Return _SQL
        End Get
        Set(ByVal value As String)
            ' Same rule as Name: only XtnQuery accepts new, different, non-empty SQL.
            Select Case _QryDesc
                Case EnumDesc.LocNode, EnumDesc.MesNode
                    'do nothing
                Case EnumDesc.XtnQuery
                    If value.Length > 0 And _SQL <> value Then
                        _SQL = value
                        Call SetDirty()
                        ' With a feature class present, the class is rebuilt at once, so errors
                        ' from FClassUpdate, including GoQueryUpdateException, surface from this
                        ' setter.
                        If (_State And GeODinQuery.EnumState.FClassExists) Then
                            Call FClassUpdate()
                        End If
                    End If
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Returns Query-SpatialReferenc or if not available the GeODiBase.SpatialRef
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SpatialReference As ISpatialReference
        Get
            'Return Query Sref if is set or Database Sref
            If _SpatialReference Is Nothing Then
                ' Without its own reference, the query follows whatever the database currently
                ' uses.
                Return _Database.SpatialReference
            Else
                Return _SpatialReference
            End If
        End Get
        Set(value As ISpatialReference)
            Dim Document = DirectCast(gGeODin.Application.Document, IMxDocument)
            ' Acts only when the reference really changes, compared by content, or when an
            ' existing reference is cleared.
            If (value Is Nothing AndAlso _SpatialReference IsNot Nothing) OrElse
               Not TELVIRIX.telvirixCommon.CompareSpatialReferences(value, _SpatialReference) Then

                Dim bakSpatialReference = _SpatialReference
                ' A clone is stored, so later edits to the caller's object do not leak into the
                ' query.
                _SpatialReference = TELVIRIX.telvirixCommon.CloneMe(value)

                Try
                    Call Me.SpatialReferenceUpdate()
                Catch ex As Exception
                    ' If rebuilding with the new reference fails, the previous reference is
                    ' restored before the error is rethrown.
                    _SpatialReference = bakSpatialReference
                    Throw ex
                End Try
                ' Only a query with a feature class has something on screen to redraw.
                If _aoFClass IsNot Nothing Then
                    Document.ActiveView.Refresh()
                End If
            End If
        End Set
    End Property


    Public ReadOnly Property GeometryErrors As Long
        Get
            ' -1 before any SQL update and after a failed one; see _UpdPntErrors.
            Return _UpdPntErrors
        End Get
    End Property


    ''' <summary>
    ''' Alt: QueryExtentEnvelope-Class ...
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property QryExtent As oxModul.geodinQueryExtentType
        Get
            ' Comparing an enum with Nothing tests for its zero value, so an unset extent type
            ' falls back to the extension-wide setting.
            If _QryExtentType = Nothing Then
                Return CType(GeODinXtn.ocSettings.GetSelf.QryExtentType, oxModul.geodinQueryExtentType)
            Else
                Return _QryExtentType
            End If
        End Get
        Set(ByVal value As oxModul.geodinQueryExtentType)
            ' Undefined numeric values raise ArgumentException, and setting the same value is a
            ' no-op. The new mode reaches an existing feature class only when SetQueryExtent or
            ' FClassUpdate runs.
            If [Enum].IsDefined(GetType(oxModul.geodinQueryExtentType), value) Then
                If _QryExtentType <> value Then
                    Try
                        _QryExtentType = value
                    Catch ex As Exception
                    End Try
                End If
            Else
                Throw New ArgumentException("geodinQueryExtent " + CStr(CInt(value)) + " is not defined!")
            End If
        End Set
    End Property

    Public ReadOnly Property HasSpatialReference As Boolean
        Get
            Return _SpatialReference IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Walks every map of the current document, enumerates its layers filtered by the UID below,
    ''' and keeps those with an extension property set whose XtnID and GUID equal this query's.
    ''' Extensions that are not property sets or lack the keys throw and are skipped. A layer is
    ''' listed once per matching extension, and the list is rebuilt on every access.
    ''' </summary>
    Public ReadOnly Property MapLyrRefCollection() As List(Of MapLyrReference)
        Get
            Dim Coll As New List(Of MapLyrReference)
            Dim Document As IMxDocument
            Dim FToolLyr As IEnumLayer
            Dim TmpLyr As ILayer2
            Dim GeodinXE As ILayerExtensions
            Dim XPropertys As IPropertySet2

            Dim LyrUID As New UID
            ' Layer filter passed to Layers; the True argument also descends into group layers.
            LyrUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"

            Document = DirectCast(GeODinModule.gGeODin.Application.Document, IMxDocument)
            For i = 0 To Document.Maps.Count - 1
                If Document.Maps.Item(i).LayerCount > 0 Then
                    FToolLyr = Document.Maps.Item(i).Layers(LyrUID, True)
                    ' The enumerator returns Nothing after the last layer, which ends the While
                    ' loop below.
                    TmpLyr = CType(FToolLyr.Next, ILayer2)
                    While TmpLyr IsNot Nothing
                        GeodinXE = CType(TmpLyr, ILayerExtensions)

                        ' Look for Fwd properties in layer extensions
                        For XtnIdx = 0 To GeodinXE.ExtensionCount - 1
                            Try
                                XPropertys = CType(GeodinXE.Extension(XtnIdx), IPropertySet2)

                                If XPropertys.GetProperty("XtnID") = XtnID And XPropertys.GetProperty("GUID") = GUID Then
                                    Coll.Add(New MapLyrReference(Document.Maps.Item(i), TmpLyr))
                                End If
                            Catch

                            End Try
                        Next
                        TmpLyr = CType(FToolLyr.Next, ILayer2)
                    End While
                End If
            Next

            Return Coll

        End Get
    End Property

    ''' <summary>
    ''' Identifier of the extension, compared with the 'XtnID' property of layer extensions.
    ''' </summary>
    Private ReadOnly Property XtnID As String
        Get
            Return GeODinBase.Item.ExtensionUID.Value.ToString
        End Get
    End Property

    Public ReadOnly Property ExCode As Integer
        Get
            Return _ExCode
        End Get
    End Property
    Public ReadOnly Property ExMess As String
        Get
            Return _ExMess
        End Get
    End Property
    Private Sub set_ExMess()
        ' Code 0 clears the message; any other code gives text such as 'Error 5'.
        If _ExCode = 0 Then
            _ExMess = ""
        Else
            _ExMess = String.Format("Error {0}", _ExCode.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Resets the error code to 0.
    ''' </summary>
    Public Sub except()
        except(0)
    End Sub
    Public Sub except(ByVal Code As Integer)
        ' The tree node is redrawn only when the code actually changes, so repeated calls with the
        ' same code do not touch the UI.
        Dim lReCheck As Boolean = ExCode <> Code
        _ExCode = Code
        Call set_ExMess()
        If lReCheck Then
            Call GetNode()
        End If
    End Sub

#End Region

#Region "Methoden"

    'replace values
    Friend Sub update(ByRef aUpdateQuery As GeODinQuery)
        _PrjID = aUpdateQuery._PrjID 'Not empty
        _PrjName = aUpdateQuery._PrjName
        _QryDesc = aUpdateQuery._QryDesc
        _ID = aUpdateQuery._ID
        _Name = aUpdateQuery._Name 'Not empty
        _Owner = aUpdateQuery._Owner

        _State = _State Or GeODinQuery.EnumState.FClassUpdate

    End Sub

    ''' <summary>
    ''' Returns True only when the query was removed from Database.Queries. Queries with a feature
    ''' class, and XtnGroup or XtnQuery kinds, stay in the list; Refresh(0) marks them unavailable
    ''' instead, which clears AvailableAndUnique and hides their feature class if the state changed.
    ''' </summary>
    Friend Function TryRemove() As Boolean
        Dim Result As Integer

        Select Case True
            ' Select Case True takes the first branch whose condition holds, so the feature class
            ' test wins over the kind test.
            Case State(GeODinQuery.EnumState.FClassExists)
                Call Refresh(0)
                Result = -1
            Case (QryDesc = EnumDesc.XtnGroup) Or (QryDesc = EnumDesc.XtnQuery)
                Call Refresh(0)
                Result = -1
            Case Else
                Database.Queries.Remove(Me)
                Result = 0
        End Select
        Return Result = 0
    End Function

    ''' <summary>
    ''' Löscht die FeatureKasse
    ''' </summary>
    ''' <remarks>
    ''' Error 262 bedeutet *Keine Eindeutige Quelle* -> DropFeatureClassLayer
    ''' </remarks>
    Public Sub Remove()

        Call Me.RemoveFLayers()
        Call Me.FClassDelete()

        Select Case True
            Case Me.QryDesc = EnumDesc.XtnGroup Or
                 Me.QryDesc = EnumDesc.XtnQuery    ' löschen 
                Database.Queries.Remove(Me)
            Case Not Me.State(GeODinQuery.EnumState.Available) ' löschen
                Database.Queries.Remove(Me)
            Case Else           'Query vorhanden
                ' Clearing atMXD also resets QryID; the query stays listed because its source
                ' still exists.
                Call Me.ResetState(GeODinQuery.EnumState.atMXD)
        End Select
        Database.SetDirty()
    End Sub

    ''' <summary>
    ''' SetState Funktion
    ''' </summary>
    Public Sub SetState(ByVal aState As EnumState)
        ' Only the persisted bits in toSet (&HF) are taken, so SetState(Executable) changes
        ' nothing.
        Dim lState = aState And EnumState.toSet
        ' Adding atMXD for the first time assigns a QryID before the bit is set.
        If (lState And EnumState.atMXD) AndAlso (_State And EnumState.atMXD) = 0 Then
            Call SetQryID(EnumState.atMXD)
            SetDirty()
        End If

        _State = _State Or lState

    End Sub

    ''' <summary>
    ''' Chooses the extent mode, stores the matching bounds and reloads the feature class rows
    ''' without rebuilding fields. NotSpecified uses the query's own QryExtent, and a zero value
    ''' takes the database default. FullExtent clears the bounds; other modes copy the envelope of
    ''' aMap or, when aMap is Nothing, of the extension's query extent map. If no map is found
    ''' nothing changes.
    ''' </summary>
    Friend Sub SetQueryExtent(ByRef aMap As IMap, Optional aExtentType As oxModul.geodinQueryExtentType = oxModul.geodinQueryExtentType.NotSpecified)
        Dim lExtentType As oxModul.geodinQueryExtentType
        Dim QueryUpdateException As GoQueryUpdateException = Nothing

        ' Undefined numeric values are rejected before any state changes.
        If Not [Enum].IsDefined(GetType(oxModul.geodinQueryExtentType), aExtentType) Then
            Throw New ArgumentException("aExtentType ist not defined")
        End If

        If aExtentType = oxModul.geodinQueryExtentType.NotSpecified Then
            lExtentType = QryExtent
        ElseIf aExtentType = Nothing Then
            lExtentType = CType(Database.QryExtent, oxModul.geodinQueryExtentType)
        Else
            lExtentType = aExtentType
        End If

        If lExtentType = oxModul.geodinQueryExtentType.FullExtent Then
            _QryExtentType = lExtentType
            _QryExtentXmax = 0
            _QryExtentXmin = 0
            _QryExtentYmax = 0
            _QryExtentYmin = 0

            ' Only an existing class is reloaded; without one the new bounds apply when the class
            ' is next built.
            If _aoFClass IsNot Nothing Then
                Try
                    Call FClassUpdate(False)
                Catch ex As GoQueryUpdateException
                    ' A geometry warning is held back and rethrown after the bounds are stored, so
                    ' the new extent persists even when rows lacked geometry.
                    QueryUpdateException = ex
                End Try
            End If
        Else
            Dim This As GeODinExtension = GeODinExtension.GetGeODinExtension
            Dim lMap As IMap
            If Not aMap Is Nothing Then
                lMap = aMap
            Else
                ' True asks the extension for its query extent map; the result may be Nothing,
                ' which skips the whole update.
                lMap = This.GetQueryExtentMap(True)
            End If
            If lMap IsNot Nothing Then
                ' The envelope is projected into the query's spatial reference, so the bounds
                ' compare directly with the stored coordinates in the SQL filter.
                Dim aEnv = TransformEnvelope(lMap)
                Dim aActiveView = CType(lMap, IActiveView)

                _QryExtentType = lExtentType

                _QryExtentXmax = aEnv.XMax
                _QryExtentXmin = aEnv.XMin
                _QryExtentYmax = aEnv.YMax
                _QryExtentYmin = aEnv.YMin

                If _aoFClass IsNot Nothing Then
                    Try
                        Call FClassUpdate(False)
                    Catch ex As GoQueryUpdateException
                        QueryUpdateException = ex
                    End Try
                End If
            End If
        End If

        If QueryUpdateException IsNot Nothing Then
            Throw QueryUpdateException
        End If

    End Sub

    ''' <summary>
    ''' Returns the map view's visible envelope in the query's spatial reference. The map's
    ''' reference is stamped on the extent first. When map and query references differ, the envelope
    ''' is projected, through a geographic transformation when FindGeoTransformation supplies one.
    ''' </summary>
    Private Function TransformEnvelope(ByRef aMap As IMap) As IEnvelope
        Dim aActiveView = CType(aMap, IActiveView)
        Dim aClone As IGeometry2
        Try
            aClone = aActiveView.Extent.Envelope
            aClone.SpatialReference = aMap.SpatialReference
            Dim GeoTransformation As IGeoTransformation = Nothing
            Dim GeoTransformationDirection As esriTransformDirection
            FindGeoTransformation(aMap, aClone.SpatialReference, Me.SpatialReference, GeoTransformationDirection, GeoTransformation)

            ' Equal references need no projection; the envelope already matches the query.
            If Not TELVIRIX.telvirixCommon.CompareSpatialReferences(Me.SpatialReference, aMap.SpatialReference) Then
                If GeoTransformation Is Nothing Then
                    aClone.Project(Me.SpatialReference)
                Else
                    Dim SpatialReference1 As ISpatialReference3 = Nothing
                    Dim SpatialReference0 As ISpatialReference3 = Nothing

                    GeoTransformation.GetSpatialReferences(SpatialReference1, SpatialReference0)
                    aClone.ProjectEx(Me.SpatialReference, GeoTransformationDirection, GeoTransformation, False, 0, 0)
                End If
            End If

        Catch
            ' Any failure falls back to the untransformed view extent, so the bounds may then be
            ' in map units.
            aClone = aActiveView.Extent
        End Try
        Return aClone.Envelope
    End Function

    ''' <summary>
    ''' Clears bits within toSet. Clearing atMXD while it is set deletes the feature class and sets
    ''' QryID to -1. SetDirty runs before the bit is cleared, so the database is still marked dirty.
    ''' </summary>
    Public Sub ResetState(ByVal aState As EnumState)
        Dim lState = aState And EnumState.toSet
        If (lState And EnumState.atMXD) AndAlso (_State And EnumState.atMXD) Then
            Call FClassDelete()
            Call SetQryID(Not EnumState.atMXD)
            SetDirty()
        End If
        _State = CType(_State And Not lState, EnumState)
    End Sub

    Public Sub SetDirty()
        ' Only queries kept with the document (atMXD) make the database dirty; other queries
        ' change without marking it.
        If _State And EnumState.atMXD Then Call _Database.SetDirty()
    End Sub


#End Region

#Region "Private Methoden"

    ''' <summary>
    ''' Picks an ID in 0..4095 for a query with atMXD, and -1 otherwise. It tries max existing + 1
    ''' first; past 4095 it tries min existing - 1; below 0 it takes the first unused value from 1
    ''' to 4094. Queries holding -1 are ignored by max and min. Example: IDs {-1, 3, 7} give 8; IDs
    ''' {5, 4095} overflow the max step and give 4. If every value is taken, QryID stays -1.
    ''' </summary>
    Private Sub SetQryID(ByVal aState As GeODinQuery.EnumState)
        Dim QryId_Min = 0
        Dim QryIdMax = 4095
        Dim QryIdNoValue As Integer = QryId_Min - 1
        Dim QryId = QryIdNoValue

        If aState And EnumState.atMXD Then
            'Return Max(QryID) + 1
            If QryId = QryIdNoValue Then
                ' -1 entries are mapped to -1 so they never win the maximum.
                QryId = _Database.Queries.Max(Function(qry) IIf(qry.QryID = QryIdNoValue, (QryId_Min - 1), qry.QryID)) + 1
                QryId = CInt(IIf(QryId > QryIdMax, QryIdNoValue, QryId))
            End If
            If QryId = QryIdNoValue Then
                'Return Min(QryId) - 1
                QryId = _Database.Queries.Min(Function(qry) IIf(qry.QryID = QryIdNoValue, (QryIdMax + 1), qry.QryID)) - 1
                QryId = CInt(IIf(QryId < QryId_Min, QryIdNoValue, QryId))
            End If
            If QryId = QryIdNoValue Then
                'Return erste freie Stelle ...
                For FreeID As Integer = QryId_Min + 1 To QryIdMax - 1
                    If _Database.Queries.FindIndex(Function(qry) qry.QryID = FreeID) = -1 Then
                        QryId = FreeID
                        Exit For
                    End If
                Next
            End If
        Else
            QryId = QryIdNoValue
        End If
        _QryID = QryId

    End Sub


    ''' <summary>
    ''' Stores a new Desc before refreshing the state with the given count.
    ''' </summary>
    Public Function Refresh(aID As Integer, ByRef aDesc As String, aCount As Integer) As Integer
        _Desc = aDesc
        Return Refresh(aCount)
    End Function
    ''' <summary>
    ''' Recomputes availability bits from a count and returns an ExcCode as Integer: Zero when
    ''' available, Query_NotAvailable for count 0, Query_NotUnique for more than one node. aCount -1
    ''' means the count is looked up, and a known count skips the lookup.
    ''' </summary>
    Public Function Refresh(Optional aCount As Integer = -1) As Integer
        Dim lResult As Drametix.GeODinXtn.DCL.ExcCode = Drametix.GeODinXtn.DCL.ExcCode.Failed
        ' Snapshot to detect whether anything changed, so the node is redrawn only when needed.
        Dim qState = State()
        Select Case _QryDesc
            Case EnumDesc.LocNode, EnumDesc.MesNode
                _State = _State Or GeODinQuery.EnumState.GeoJSON

                'update _State
                If aCount = -1 Then
                    Dim getCNT As String
                    If _QryDesc = EnumDesc.LocNode Then
                        ' Counts project definition entries for this node name in the query and
                        ' group sections; the MesNode branch does the same for the measurement
                        ' sections.
                        getCNT = _Database.getDbSql(GeODinDatabase.EnumDbSql.SYS_PRJDEFS_CNT, New String() {Me.PrjID, "LOCQUERY", "LOCGROUP", Me.Name})
                    Else ' == EnumDesc.MesNode Then
                        getCNT = _Database.getDbSql(GeODinDatabase.EnumDbSql.SYS_PRJDEFS_CNT, New String() {Me.PrjID, "MESQUERY", "MESGROUP", Me.Name})
                    End If
                    aCount = _Database.DbExecuteInteger(getCNT)
                End If

                ' Example: a count of 2 sets Available, clears Unique and returns Query_NotUnique,
                ' so the query is not Executable.
                Select Case aCount
                    Case 0
                        _State = _State And Not EnumState.AvailableAndUnique
                        lResult = Drametix.GeODinXtn.DCL.ExcCode.Query_NotAvailable
                    Case 1
                        _State = _State Or EnumState.AvailableAndUnique
                        lResult = Drametix.GeODinXtn.DCL.ExcCode.Zero
                    Case Else
                        _State = _State Or EnumState.Available
                        _State = _State And Not EnumState.Unique
                        lResult = Drametix.GeODinXtn.DCL.ExcCode.Query_NotUnique
                End Select

                ' Enable and Supported reflect the connection at the time of the call;
                ' OnGeODinCnnToggeld keeps them current later.
                If Drametix.GeODinXtn.XtnBase.State.Contains(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected) Then
                    _State = _State Or EnumState.Enable
                Else
                    _State = _State And Not EnumState.Enable
                End If

                If Drametix.GeODinXtn.XtnBase.State.Contains(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_SupportsGeoJSON) Then
                    _State = _State Or EnumState.Supported
                Else
                    _State = _State And Not EnumState.Supported
                End If

            Case EnumDesc.GlqGType
                If aCount = -1 Then
                    ' DbGlqExists returns 0 when the layer entry exists, which is counted as one
                    ' entry here.
                    If _Database.DbGlqExists(PrjID, _Desc.Split("@"c)(0), Name) = 0 Then
                        aCount = 1
                    Else
                        aCount = 0
                    End If

                End If
                If aCount = 0 Then
                    _State = _State And Not EnumState.AvailableAndUnique 'Query is not available
                    lResult = Drametix.GeODinXtn.DCL.ExcCode.Query_NotAvailable
                Else
                    _State = _State Or EnumState.AvailableAndUnique
                    lResult = Drametix.GeODinXtn.DCL.ExcCode.Zero
                End If

            Case Else
                ' Queries of the database's own project count as present; others need a known
                ' project without the PrjUnknown flag.
                If aCount = -1 Then
                    If PrjID = Database.PrjID Then
                        aCount = 1
                    Else
                        Dim ThisPrj = Database.Projects.FirstOrDefault(Function(prj) prj.ID = PrjID)
                        If ThisPrj Is Nothing OrElse
                                (ThisPrj.State And GeODinProject.StateEnum.PrjUnknown) = GeODinProject.StateEnum.PrjUnknown Then
                            aCount = 0
                        Else
                            aCount = 1
                        End If
                    End If
                End If
                If aCount = 0 Then
                    _State = _State And Not EnumState.AvailableAndUnique
                    lResult = Drametix.GeODinXtn.DCL.ExcCode.Query_NotAvailable
                Else
                    _State = _State Or EnumState.AvailableAndUnique
                    lResult = Drametix.GeODinXtn.DCL.ExcCode.Zero
                End If
        End Select
        ' A changed state redraws the node. FClassHide can throw ApplicationException when the
        ' dataset cannot be deleted, and that reaches the caller of Refresh.
        If State() <> qState Then
            Call GetNode()
            If Not State(EnumState.AvailableAndUnique) Then
                Call Me.FClassHide()
            End If
        End If
        Return CInt(lResult)
    End Function

    Public Function State() As EnumState
        Return _State
    End Function
    ''' <summary>
    ''' True when every bit of the pattern is set. Example: State(AvailableAndUnique) needs both
    ''' &amp;H40 and &amp;H20; a pattern of 0 is always met.
    ''' </summary>
    Public Function State(ByVal StatePattern As EnumState) As Boolean
        Return (_State And StatePattern) = StatePattern
    End Function
    ''' <summary>
    ''' True when any one pattern is fully met; an empty array gives False.
    ''' </summary>
    Public Function State(ByVal StatePatterns As EnumState()) As Boolean
        Dim IsTrue As Boolean = False
        For Each StatePattern In StatePatterns
            IsTrue = (_State And StatePattern) = StatePattern
            If IsTrue Then
                Exit For
            End If
        Next
        Return IsTrue
    End Function

    Public Function TryUpdate() As Boolean
        ' True when Refresh reports any code other than 0, that is when the query is not available
        ' and unique.
        Dim result = Me.Refresh() <> 0
        Return result
    End Function


    ''' <summary>
    ''' Runs for node queries when the connection toggles. Enable follows the connection, and
    ''' Supported follows GeoJSON support but is cleared whenever the connection is lost. The node
    ''' is redrawn only if a bit changed; the feature class is left as it is.
    ''' </summary>
    Friend Sub OnGeODinCnnToggeld(ProgState As GeODin.enumProgState)
        Dim OldState = _State

        If Drametix.GeODinXtn.XtnBase.State.Contains(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected) Then
            _State = _State Or EnumState.Enable
            If Drametix.GeODinXtn.XtnBase.State.Contains(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_SupportsGeoJSON) Then
                _State = _State Or EnumState.Supported
            Else
                _State = _State And Not EnumState.Supported
            End If
        Else
            _State = _State And Not EnumState.Enable
            _State = _State And Not EnumState.Supported
        End If

        If _State <> OldState Then
            Call GetNode()
        End If
    End Sub

    ''' <summary>
    ''' Case-insensitive mapping from stored kind names to EnumDesc: 'LOCQUERY' and 'LOCNODE' both
    ''' give LocNode, and likewise for MES. Unrecognized text yields Unknown (1), and a Nothing
    ''' string fails on ToUpper.
    ''' </summary>
    Private Function convertStringToDesc(ByVal aDescString As String) As EnumDesc
        Dim Result As EnumDesc
        Select Case aDescString.ToUpper
            Case "LOCGROUP"
                Result = EnumDesc.LocGroup
            Case "LOCGTYPE"
                Result = EnumDesc.LocGType
            Case "LOCQUERY", "LOCNODE"
                Result = EnumDesc.LocNode
            Case "MESGROUP"
                Result = EnumDesc.MesGroup
            Case "MESGTYPE"
                Result = EnumDesc.MesGType
            Case "MESQUERY", "MESNODE"
                Result = EnumDesc.MesNode
            Case "XTNGROUP"
                Result = EnumDesc.XtnGroup
            Case "XTNQUERY"
                Result = EnumDesc.XtnQuery
            Case "GLQGTYPE"
                Result = EnumDesc.GlqGType
            Case Else
                Result = EnumDesc.Unknown
        End Select
        Return Result
    End Function

#End Region

#Region "SQL Checker"

    ''' <summary>
    ''' Checks whether a column's CLR type fits the field-type flags carried in the required field's
    ''' EnumFieldName value; aSqlType must be a System.Type. Example: an Int32 column passes only if
    ''' FieldTypeInteger is set; Decimal passes for integer or double fields. Any other type,
    ''' including Empty, fails.
    ''' </summary>
    Private Function SqlRequiredFieldType(ByVal aFieldDesc As GeODinDatabase.EnumFieldName, ByVal aSqlType As Object) As Boolean
        Dim IsValid As Boolean = False
        Select Case System.Type.GetTypeCode(CType(aSqlType, System.Type))
            Case TypeCode.Object
                IsValid = (aFieldDesc And GeODinDatabase.EnumFieldType.FieldTypeBlob) <> 0
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16,
                 TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                IsValid = (aFieldDesc And GeODinDatabase.EnumFieldType.FieldTypeInteger) <> 0
            Case TypeCode.Single, TypeCode.Double
                IsValid = (aFieldDesc And GeODinDatabase.EnumFieldType.FieldTypeDouble) <> 0
            Case TypeCode.Decimal
                IsValid = (aFieldDesc And GeODinDatabase.EnumFieldType.FieldTypeDouble) <> 0 OrElse
                          (aFieldDesc And GeODinDatabase.EnumFieldType.FieldTypeInteger) <> 0
            Case TypeCode.DateTime
                IsValid = (aFieldDesc And GeODinDatabase.EnumFieldType.FieldTypeDate) <> 0
            Case TypeCode.Char, TypeCode.String
                IsValid = (aFieldDesc And GeODinDatabase.EnumFieldType.FieldTypeString) <> 0
            Case TypeCode.Empty
        End Select
        Return IsValid
    End Function

    ''' <summary>
    ''' Counts rows by wrapping the SQL as a subquery; without an argument the query's own SQL is
    ''' used. Example: 'select * from T' runs as 'Select Count(*) As qCNT from (select * from T)
    ''' XQR'.
    ''' </summary>
    Friend Function SqlRowCount(Optional ByRef aSql As String = "") As Integer
        Dim lSql As String
        If String.IsNullOrEmpty(aSql) Then
            lSql = SQL
        Else
            lSql = aSql
        End If
        Dim RowCount As Integer
        Try
            lSql = String.Format("Select Count(*) As qCNT from ({0}) XQR", lSql)
            Using iComd As IDbCommand = _Database.createDBCommand(lSql)
                RowCount = CInt(iComd.ExecuteScalar())
            End Using
        Catch ex As Exception
            ' Any failure, including SQL that does not run, returns -1, which SqlRowCountChecker
            ' treats as critical.
            RowCount = -1
        End Try
        Return RowCount
    End Function

    ''' <summary>
    ''' Maps the row count to a dialog result. Rows found give OK. No rows ask the user with
    ''' Abort/Retry/Ignore and return that answer. A failed count is logged as critical, shown, and
    ''' returns Cancel.
    ''' </summary>
    Friend Function SqlRowCountChecker(Optional aSql As String = "") As DialogResult
        Dim RowCount = SqlRowCount(aSql)
        Dim Result As DialogResult
        If RowCount > 0 Then
            Result = DialogResult.OK
        ElseIf RowCount = 0 Then
            Result = System.Windows.Forms.MessageBox.Show(gGeODin.GetResTerm("qryRowCountChecker_Err010"), gGeODin.GetResTitle("qryDlgTitle_SqlError", ""),
                                     MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Exclamation)
        Else
            gGeODin.Log.Message = String.Format(gGeODin.GetResTerm("dlgMsg_Com_CriticalError"), vbCrLf, System.Reflection.MethodBase.GetCurrentMethod.Name)
            gGeODin.Log.Message = String.Format(gGeODin.GetResTerm("dlgMsg_Qry_CriticalError"), vbCrLf, gGeODin.Log.Message, _QryDesc.ToString, Name)
            gGeODin.Log.Critical(gGeODin.Log.Message)
            System.Windows.Forms.MessageBox.Show(gGeODin.Log.Message, gGeODin.GetResTitle("qryDlgTitle_SqlError", ""), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Result = DialogResult.Cancel
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Checks that the SQL yields every column in FieldNames with a fitting type, running it for
    ''' its schema only. For each required field the schema rows are scanned by column name, then
    ''' the type is checked, and each outcome is appended to a running message. Any failure,
    ''' including SQL that does not run, shows the message and returns Retry; full success returns
    ''' OK.
    ''' </summary>
    Friend Function SqlRequiredFieldChecker(ByVal aSql As String) As DialogResult
        Dim SchemaTable As DataTable
        Dim SchemaRow As DataRow
        Dim Message As String
        Dim Result As DialogResult = DialogResult.None

        Using iComd As IDbCommand = _Database.createDBCommand(aSql)
            Try
                ' SchemaOnly reads the column layout without fetching rows.
                Using dbReader As IDataReader = iComd.ExecuteReader(CommandBehavior.SchemaOnly)
                    SchemaTable = dbReader.GetSchemaTable()
                    Result = DialogResult.OK
                End Using
            Catch ex As Exception
                Message = gGeODin.GetResTerm("qryRequiredFieldChecker_ErrSQL")
                Result = DialogResult.None
            End Try
        End Using

        If Result = DialogResult.OK Then
            For Each kv As KeyValuePair(Of GeODinDatabase.EnumFieldName, String) In FieldNames
                For Each SchemaRow In SchemaTable.Rows
                    Call System.Type.GetTypeCode(CType(SchemaRow("DataType"), System.Type))
                    If kv.Value = SchemaRow("ColumnName") Then
                        Exit For
                    End If
                Next
                If kv.Value <> SchemaRow("ColumnName") Then
                    ' Each resource term is formatted with the previous text, so all field results
                    ' end up in one message box.
                    Message = String.Format(gGeODin.GetResTerm("qryRequiredFieldChecker_ErrName"), vbCrLf, Message, kv.Value)
                    Result = DialogResult.None
                ElseIf Not SqlRequiredFieldType(kv.Key, SchemaRow("DataType")) Then
                    Message = String.Format(gGeODin.GetResTerm("qryRequiredFieldChecker_ErrType"), vbCrLf, Message, kv.Value, SchemaRow("DataType"))
                    Result = DialogResult.None
                Else
                    Message = String.Format(gGeODin.GetResTerm("qryRequiredFieldChecker_Ok"), vbCrLf, Message, kv.Value)
                End If
            Next
            If Result <> DialogResult.OK Then
                ' A final heading term wraps the collected lines when at least one field failed.
                Message = String.Format(gGeODin.GetResTerm("qryRequiredFieldChecker_Err"), vbCrLf, Message)
            End If
        End If

        If Result <> DialogResult.OK Then
            MsgBox(Message, MsgBoxStyle.Exclamation, gGeODin.GetResTitle("qryDlgTitle_SqlError", ""))
            Result = DialogResult.Retry
        End If
        Return Result
    End Function

    Private Function GetLayerExtension() As IPropertySet2
        Return FW.XtnQueryLayer.BuildLayerProperties(Me)
    End Function

#End Region

#Region "FClass"

    ''' <summary>
    ''' Re-checks availability and brings the feature class into line. An available query with a
    ''' class is rebuilt; an unavailable one drops its reference and the dataset stays. All layers
    ''' are then pointed at the current class, or emptied when it is Nothing.
    ''' </summary>
    Public Sub validate()
        Dim QueryUpdateException As GoQueryUpdateException = Nothing
        Dim lErrCode = Refresh()
        Try
            If Me.State(EnumState.FClassExists) Then
                If lErrCode = 0 Then 'ok
                    Try
                        Me.FClassUpdate()
                    Catch ex As GoQueryUpdateException
                        QueryUpdateException = ex
                    End Try
                Else
                    _aoFClass = Nothing
                End If
            End If
            For Each lyr In Me.MapLyrRefCollection
                Call lyr.SetDataSource(_aoFClass)
            Next
        Catch ex As Exception
            lErrCode = CInt(Drametix.GeODinXtn.DCL.ExcCode.Failed)
        Finally
            ' The final code is recorded through except whether or not the steps above failed.
            Call Me.except(lErrCode)
        End Try
        ' A geometry warning from the rebuild is rethrown wrapped, after the layers were rebound
        ' and the code recorded.
        If QueryUpdateException IsNot Nothing Then
            Throw New GoQueryUpdateException(QueryUpdateException.Message, QueryUpdateException)
        End If

    End Sub

    ''' <summary>
    ''' Bei aktiver Query existiert FClass
    ''' </summary>
    Friend ReadOnly Property FClass() As IFeatureClass
        Get
            Return _aoFClass
        End Get
    End Property

    ''' <summary>
    ''' Returns the feature class, building it through FClassUpdate if needed. A plain Exception is
    ''' raised when none exists afterwards, and update errors pass through.
    ''' </summary>
    Public Function TryFClass() As IFeatureClass
        If Me.FClass Is Nothing Then
            Call Me.FClassUpdate()
            If FClass Is Nothing Then
                Throw New Exception("TryFClass()")
            End If
        End If
        Return FClass
    End Function
    ''' <summary>
    ''' Forgets the feature class without deleting the dataset and clears FClassExists;
    ''' Collection.FClassesDrop calls this for every query.
    ''' </summary>
    Public Sub FClassDrop()
        _aoFClass = Nothing
        Call Me.ResetState(GeODinQuery.EnumState.FClassExists)
    End Sub

    ''' <summary>
    ''' True when the held class, or a dataset already named QryName in the workspace, can be
    ''' deleted, and also True when no such dataset opens. SpatialReferenceCanUpdate and FClassHide
    ''' check it before removing the dataset.
    ''' </summary>
    Public Function FClassCanCreate() As Boolean

        Dim lWorkspace As IFeatureWorkspace = gGeODin.Workspace
        If _aoFClass IsNot Nothing Then
            Return CType(_aoFClass, IDataset).CanDelete
        Else
            Try
                ' Opening fails when no dataset of that name exists; the catch then leads to True
                ' below.
                Return CType(lWorkspace.OpenFeatureClass(Me.QryName), IDataset).CanDelete
            Catch ex1 As Exception

            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Methode um die Feature Class einer Query zu löschen
    ''' </summary>
    Public Sub FClassDelete()

        If Not _aoFClass Is Nothing Then
            Try
                Dim dataset As IDataset = CType(_aoFClass, IDataset)
                dataset.Delete()
                _aoFClass = Nothing
                _ValidatedFldNames.Clear()

                Call Me.ResetState(GeODinQuery.EnumState.FClassExists)
                Call Me.SetQryID(Not GeODinQuery.EnumState.atMXD)
            Catch ex As Exception
                GeODinModule.gGeODin.Log.Critical(String.Format("GeODinQuery.DeleteFClass:: Unable to delete dataset {0}", Me.QryName),
                                    ex.Message, ex.StackTrace)
            End Try
        Else
            'in Verbindung mit Fehler bei DB-Verbindung können die Daten nur temporär sein!

            'open workspace
            Try
                Dim workspace As IFeatureWorkspace = gGeODin.Workspace
                'open feature dataset
                Try
                    ' An open failure means no leftover dataset and is ignored silently.
                    Dim dataset As IDataset = workspace.OpenFeatureClass(Me.QryName)

                    'delete dataset
                    Try
                        If dataset.CanDelete Then
                            dataset.Delete()
                            GeODinModule.gGeODin.Log.Warning(String.Format("GeODinQuery.DeleteFClass:: Dataset {0} was deleted", Me.QryName))
                        Else
                            GeODinModule.gGeODin.Log.Critical(String.Format("GeODinQuery.DeleteFClass:: Dataset {0} exists, but can't be deleted", Me.QryName))
                        End If
                    Catch ex As Exception
                        GeODinModule.gGeODin.Log.Critical(String.Format("GeODinQuery.DeleteFClass:: Error on deleting dataset {0}", Me.QryName),
                                    ex.Message, ex.StackTrace)
                    End Try
                Catch ex As Exception
                End Try
            Catch ex As Exception
                GeODinModule.gGeODin.Log.Critical(String.Format("GeODinQuery.DeleteFClass:: Error on deleting dataset {0}", Me.QryName),
                    ex.Message, ex.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Prepares an empty point feature class for SQL rows. It creates the class when none is held,
    ''' or empties and strips an existing one so FClassAlter can add fresh fields. A LocNode query
    ''' that is not Executable returns without changes. Failures are logged and rethrown.
    ''' </summary>
    Public Sub FClassCreate()

        If (_QryDesc = EnumDesc.LocNode Or _QryDesc = EnumDesc.LocNode) AndAlso
           Not Me.State(EnumState.Executable) Then Exit Sub

        If _aoFClass Is Nothing Then

            'feature class erstellen
            Try
                ' Clears any dataset left under QryName first, because funcCreateGDBFeatureClass
                ' would otherwise reopen it with its old schema.
                Call FClassDelete()
                _ValidatedFldNames.Clear()

                ' While a document is opening, the stored extent is kept. Otherwise an unset or
                ' CurrentExtent mode takes the current map extent; no class is held yet, so no
                ' rows are reloaded there.
                If Not GeODinExtension.OpenDoc Then
                    If _QryExtentType = Nothing OrElse _QryExtentType = oxModul.geodinQueryExtentType.CurrentExtent Then
                        Try
                            Call SetQueryExtent(Nothing, _QryExtentType)
                        Catch ex As GoQueryUpdateException
                        End Try
                    End If
                End If

                Dim Workspace = gGeODin.GetWorkspace
                Dim pGeometryDef As IGeometryDef = New GeometryDef
                ' Points carry Z values and use the query's spatial reference, with one spatial
                ' index grid of size 1000.
                With CType(pGeometryDef, IGeometryDefEdit)
                    .HasZ_2 = True
                    .GeometryType_2 = esriGeometryType.esriGeometryPoint
                    .SpatialReference_2 = Me.SpatialReference
                    .GridCount_2 = 1
                    .GridSize_2(0) = 1000
                End With

                Dim pField As IField = New Field
                With CType(pField, IFieldEdit)
                    .Name_2 = "SHAPE"
                    .Type_2 = esriFieldType.esriFieldTypeGeometry
                    .GeometryDef_2 = pGeometryDef
                End With
                ' Only the shape field is passed; the required fields come from
                ' funcCreateGDBFeatureClass and the attribute fields from FClassAlter.
                _aoFClass = funcCreateGDBFeatureClass(Workspace, Nothing, Me.QryName, pField, Nothing, Nothing, Nothing, "")

                ' Marks the class as present; for a query with atMXD this bit is also saved.
                Call Me.SetState(GeODinQuery.EnumState.FClassExists)


            Catch ex As Exception
                gGeODin.Log.Critical(String.Format("FeatureClass {0} der Query {1} konnte nicht erstellt werden", Me.QryName, Me.Name),
                    ex.Message, ex.StackTrace)

                Throw ex
            End Try
        Else
            Try
                ' Existing class: all rows are deleted, then the fields from the last index down,
                ' so deleting does not shift fields still to be visited.
                CType(Me._aoFClass, ITable).DeleteSearchedRows(Nothing)

                Dim lClass As IClass = _aoFClass
                Dim lFields = lClass.Fields
                For i = lFields.FieldCount - 1 To 0 Step -1
                    Dim lField = CType(lFields.Field(i), IField2)
                    Try
                        lClass.DeleteField(lField)
                    Catch ex As Runtime.InteropServices.COMException
                        ' A field the workspace refuses with this COM code is logged and kept; any
                        ' other COM error aborts the rebuild.
                        If ex.ErrorCode = -2147219877 Then
                            'field is mandatory and couldn't be deleted
                            GeODinModule.gGeODin.Log.Information(String.Format("GeODinQuery.CreateDClass:: Required Field {0} of FClass {1} was not deleted!", lField.Name, QryName))

                        Else
                            Throw
                        End If
                    End Try

                Next
            Catch ex As Exception
                gGeODin.Log.Critical(String.Format("FeatureClass {0} der Query {1} konnte nicht geändert werden", Me.QryName, Me.Name),
                 ex.Message, ex.StackTrace)

                Throw ex
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Builds the attribute fields from the query's SQL. After FClassCreate leaves an empty class,
    ''' each result column becomes a field; the set is validated against the workspace, and the
    ''' validated fields are added. The SQL is executed to read its schema, so it must run on the
    ''' database.
    ''' </summary>
    Public Sub FClassAlter()
        FClassCreate()

        _ValidatedFldNames.Clear()

        Dim iFields As IFields = New Fields
        Dim iFields_E As IFieldsEdit = CType(iFields, IFieldsEdit)

        ' The full SQL runs here, not only its schema, so a slow query costs time here too.
        Using iComd As IDbCommand = _Database.createDBCommand(_SQL)
            Using dbReader As IDataReader = iComd.ExecuteReader
                Dim sch_table As DataTable = dbReader.GetSchemaTable()
                For Each r As DataRow In sch_table.Rows

                    Dim newField As IFieldEdit = New Field
                    With newField
                        ' Field length follows the column size reported by the reader.
                        .Length_2 = CInt(r("ColumnSize"))
                        .Name_2 = CStr(r("ColumnName"))
                        ' Dots are not accepted in names everywhere, so the alias replaces them:
                        ' 'LOC.X' becomes 'LOC_X'.
                        .AliasName_2 = Replace(CStr(r("ColumnName")), ".", "_")
                        ' Int32 becomes Integer, String stays String, Double and Decimal become
                        ' Double, DateTime becomes Date; any other type, such as Int64 or Boolean,
                        ' falls back to Integer.
                        Select Case r("DataType").ToString()
                            Case "System.Int32"
                                .Type_2 = esriFieldType.esriFieldTypeInteger
                            Case "System.String"
                                .Type_2 = esriFieldType.esriFieldTypeString
                            Case "System.Double"
                                .Type_2 = esriFieldType.esriFieldTypeDouble
                            Case "System.Decimal"
                                .Type_2 = esriFieldType.esriFieldTypeDouble
                            Case "System.DateTime"
                                .Type_2 = esriFieldType.esriFieldTypeDate
                            Case Else 'Dflt: Integer
                                .Type_2 = esriFieldType.esriFieldTypeInteger
                        End Select
                    End With
                    iFields_E.AddField(newField)

                    Dim newField_E As IField = newField
                    ' Maps each reader column to its field name, updated after validation below;
                    ' FClassUpdateViaSQL copies values by this map. Two columns with the same name
                    ' make Add throw.
                    _ValidatedFldNames.Add(CStr(r("ColumnName")), newField_E.Name)
                Next
            End Using
        End Using
        Dim field1 As IEnumFieldError = Nothing
        Dim ValidatedFields1 As IFields = Nothing
        Dim FieldChecker1 As FieldChecker = New FieldChecker
        FieldChecker1.ValidateWorkspace = gGeODin.GetWorkspace
        FieldChecker1.Validate(iFields, field1, ValidatedFields1)
        ' Validated fields are matched to input fields by index.
        For i1 As Integer = 0 To ValidatedFields1.FieldCount - 1
            ' The checker may rename a field; the map follows the name the class will get.
            _ValidatedFldNames(iFields.Field(i1).Name) = ValidatedFields1.Field(i1).Name
        Next

        Dim lClass As IClass = _aoFClass
        Try
            For i1 As Integer = 0 To ValidatedFields1.FieldCount - 1
                ' An add that fails is logged as critical and rethrown, so the class may keep the
                ' fields added before it.
                lClass.AddField(ValidatedFields1.Field(i1))
            Next
        Catch ex As Exception
            gGeODin.Log.Critical(String.Format("Struktur der FeatureClass {0} (Query {1}) konnte nicht erstellt werden", Me.QryName, Me.Name), ex.Message, ex.StackTrace)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Row-collection variant: the fields and the column-to-field map come from the collection's
    ''' FieldsForWorkspace, which receives the cleared _ValidatedFldNames.
    ''' </summary>
    Public Sub FClassAlter(ByRef aRowCollection As Drametix.GeODinXtn.Data.IRowCollection)
        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod.Name & "()...")
        Dim fcRowCollection As ArcMapClassGeODin.Data.IXRowCollection = aRowCollection

        Call FClassCreate(aRowCollection)
        _ValidatedFldNames.Clear()

        Dim Workspace = gGeODin.GetWorkspace
        Dim iFields As IFields2 = fcRowCollection.FieldsForWorkspace(Workspace, _ValidatedFldNames)

        Dim lClass As IClass = _aoFClass
        Try
            For i1 As Integer = 0 To iFields.FieldCount - 1
                lClass.AddField(iFields.Field(i1))
            Next
        Catch ex As Exception
            Log.Fatal(System.Reflection.MethodBase.GetCurrentMethod.Name & "().AddField()", ex)
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Row-collection variant of FClassCreate: the shape field comes from the collection for the
    ''' query's spatial reference. It has no Executable check and no extent refresh.
    ''' </summary>
    Public Sub FClassCreate(ByRef aRowCollection As Drametix.GeODinXtn.Data.IRowCollection)
        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod.Name & "()...")
        Dim fcRowCollection As ArcMapClassGeODin.Data.IXRowCollection = aRowCollection

        _ValidatedFldNames.Clear()

        If _aoFClass Is Nothing Then
            'feature class erstellen
            Try
                Call FClassDelete()

                Dim Workspace = gGeODin.GetWorkspace
                Dim aGdbField As IField = fcRowCollection.ShapeField(SpatialReference)
                _aoFClass = funcCreateGDBFeatureClass(Workspace, Nothing, Me.QryName, aGdbField, Nothing, Nothing, Nothing, "")

                Call Me.SetState(GeODinQuery.EnumState.FClassExists)

            Catch ex As Exception
                gGeODin.Log.Critical(String.Format("FeatureClass {0} der Query {1} konnte nicht erstellt werden", Me.QryName, Me.Name),
                    ex.Message, ex.StackTrace)
                Throw ex
            End Try
        Else
            Try
                ' Same emptying as the SQL variant: rows first, then fields from the last index
                ' down, keeping the fields the workspace refuses to delete.
                CType(Me._aoFClass, ITable).DeleteSearchedRows(Nothing)

                Dim lClass As IClass = _aoFClass
                Dim lFields = lClass.Fields
                For i = lFields.FieldCount - 1 To 0 Step -1
                    Dim lField = CType(lFields.Field(i), IField2)
                    Try
                        lClass.DeleteField(lField)
                    Catch ex As Runtime.InteropServices.COMException
                        If ex.ErrorCode = -2147219877 Then
                            'field is mandatory and couldn't be deleted
                            GeODinModule.gGeODin.Log.Information(String.Format("GeODinQuery.CreateDClass:: Required Field {0} of FClass {1} was not deleted!", lField.Name, QryName))

                        Else
                            Throw
                        End If
                    End Try

                Next

            Catch ex As Exception
                gGeODin.Log.Critical(String.Format("FeatureClass {0} der Query {1} konnte nicht geändert werden", Me.QryName, Me.Name),
                    ex.Message, ex.StackTrace)
                Throw ex
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Detaches all layers from the feature class and deletes the dataset, keeping the query itself
    ''' and its state bits. For non-node queries it returns at once when exactly one of Enable and
    ''' Supported is set. It throws ApplicationException when FClassCanCreate reports that the
    ''' dataset cannot be deleted.
    ''' </summary>
    Public Sub FClassHide()
        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod.Name & "()...")

        'Test FClass is Hidden
        If Not IsComBased AndAlso Me.State(0) AndAlso
           If(Me.State(EnumState.Enable), Not Me.State(EnumState.Supported), Me.State(EnumState.Supported)) Then
            Exit Sub 'FClass is Executable, ComQuery OK 
        End If
        If Not Me.FClassCanCreate Then
            'is executable or ComQuery isn't OK
            Throw New ApplicationException(String.Format("GeODinQuery.FClassHide:: Unable to hide FClass {0} of Query {1}", QryName, Name))
        End If


        'abteilen der featureclass
        For Each lyr In Me.MapLyrRefCollection
            Dim NoDS As IFeatureClass = Nothing
            ' A typed Nothing is passed; SetDataSource empties only layers that still have a
            ' class.
            lyr.SetDataSource(NoDS)
        Next

        If Not _aoFClass Is Nothing Then
            Try
                Dim dataset As IDataset = CType(_aoFClass, IDataset)
                dataset.Delete()
                ' The reference is cleared only after a successful delete; on failure the class
                ' stays held and the error is logged.
                _aoFClass = Nothing
            Catch ex As Exception
                gGeODin.Log.Critical(String.Format("GeODinQuery.DeleteFClass:: Unable to delete dataset {0}", Me.QryName),
                                    ex.Message, ex.StackTrace)

            End Try
        Else
            'in Verbindung mit Fehler bei DB-Verbindung können die Daten nur temporär sein!
            'open workspace
            Try
                Dim workspace As IFeatureWorkspace = gGeODin.Workspace
                'open feature dataset
                Try
                    Dim dataset As IDataset = workspace.OpenFeatureClass(Me.QryName)

                    'delete dataset
                    Try
                        If dataset.CanDelete Then
                            dataset.Delete()
                            GeODinModule.gGeODin.Log.Warning(String.Format("GeODinQuery.HideFClass:: Dataset {0} was deleted", Me.QryName))
                        Else
                            GeODinModule.gGeODin.Log.Critical(String.Format("GeODinQuery.HideFClass:: Dataset {0} exists, but can't be deleted", Me.QryName))
                        End If
                    Catch ex As Exception
                        GeODinModule.gGeODin.Log.Critical(String.Format("GeODinQuery.HideFClass:: Error on deleting dataset {0}", Me.QryName),
                                    ex.Message, ex.StackTrace)
                    End Try
                Catch ex As Exception
                End Try
            Catch ex As Exception
                GeODinModule.gGeODin.Log.Critical(String.Format("GeODinQuery.HideFClass:: Error on deleting dataset {0}", Me.QryName),
                                    ex.Message, ex.StackTrace)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Reconnects every layer of this query to the held class and returns 0, or returns -9 when no
    ''' class is held.
    ''' </summary>
    Public Function FClassPresent() As Integer
        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod.Name + "()...")

        Dim result = -1

        If _aoFClass Is Nothing Then
            result = -9
        Else
            'Verbindung Query <--> FeatureClass herstellen
            For Each lyr In Me.MapLyrRefCollection
                Call lyr.SetDataSource(_aoFClass)
            Next
            result = 0
        End If

        Return result

    End Function

    Public Sub FClassClearSelection()
        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod.Name + "()...")

        ' Both the bit and the reference are checked, because a dropped class can leave the bit
        ' set.
        If Me.State(EnumState.FClassExists) Then
            If Not _aoFClass Is Nothing Then
                For Each lyr In Me.MapLyrRefCollection
                    lyr.ClearSelection()
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Erstellen, Ändern und Bereitstellen der Feature Class: QryName
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub FClassUpdate(Optional aOptionFClassAlter As Boolean = True)
        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod.Name + "()...")

        If Me.IsComBased Then
            Call FClassUpdateViaCOM(aOptionFClassAlter)
        Else
            Call FClassUpdateViaSQL(aOptionFClassAlter)
        End If

    End Sub

    ''' <summary>
    ''' Inserts one feature per row through a single reused buffer and an insert cursor. The shape
    ''' is built in the class's own spatial reference, and attributes are copied by FieldsMapping
    ''' (feature field name to row field). Rows whose shape comes back empty are counted, and the
    ''' class must exist before the call.
    ''' </summary>
    Public Sub FClassInsert(ByRef aRowCollection As Drametix.GeODinXtn.Data.IRowCollection, Optional aOptionFClassAlter As Boolean = True)
        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod.Name & "()...")

        Dim fcRowCollection As ArcMapClassGeODin.Data.IXRowCollection
        Dim fcRow As ArcMapClassGeODin.Data.IXRow
        Dim ErrCnt As Long


        'feature class ändern
        Dim pFeatureBuffer As IFeatureBuffer
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature

        Dim ShapeIdx = _aoFClass.FindField(_aoFClass.ShapeFieldName)
        Dim SpatialReference = _aoFClass.Fields.Field(ShapeIdx).GeometryDef.SpatialReference

        pFeatureBuffer = _aoFClass.CreateFeatureBuffer
        pFeatureCursor = _aoFClass.Insert(True)
        pFeature = pFeatureBuffer
        fcRowCollection = aRowCollection

        ErrCnt = 0
        Try
            For Each fcRow In fcRowCollection.XRows
                ' Each row builds its geometry for the class's own spatial reference, read from
                ' the shape field above.
                pFeature.Shape = fcRow.Shape(SpatialReference, -9999, Nothing)
                If pFeature.Shape.IsEmpty Then ErrCnt = ErrCnt + 1
                For Each kv In fcRowCollection.FieldsMapping
                    pFeature.Value(pFeature.Fields.FindField(kv.Key)) = fcRow.Value(kv.Value)
                Next kv
                pFeatureCursor.InsertFeature(pFeatureBuffer)
            Next fcRow


            ' Flushing writes the buffered inserts; the cursor is released in Finally even when a
            ' row fails.
            pFeatureCursor.Flush()
        Finally
            Call Me.Release(pFeatureCursor)
        End Try

        ' The exception comes after all rows are stored. Example: 3 empty shapes with
        ' aOptionFClassAlter True give the 'excMsg_QueryUpdate_N' message; False stays silent.
        If ErrCnt > 0 And aOptionFClassAlter Then
            gGeODin.Log.Message = String.Format(gGeODin.GetResTerm(IIf(ErrCnt = 1, "excMsg_QueryUpdate_1", "excMsg_QueryUpdate_N")), vbCrLf, ErrCnt, Me.PrjName, Me.Name)
            gGeODin.Log.Warning(gGeODin.Log.Message)
            Dim e1 As New GoQueryUpdateException(gGeODin.Log.Message)
            Log.Warn(System.Reflection.MethodBase.GetCurrentMethod.Name & "().Throw", e1)
            Throw e1
        End If

    End Sub

    ''' <summary>
    ''' Fills the feature class from the query's SQL. It rebuilds or empties the class, wraps the
    ''' SQL with extent and project filters, reads each row into a Z point and copies attributes
    ''' through _ValidatedFldNames. Example: 10 rows, 2 of them with a NULL Z, store 10 features and
    ''' report 2 in a GoQueryUpdateException. Other failures are shown, logged and rethrown wrapped,
    ''' with GeometryErrors set to -1.
    ''' </summary>
    Private Sub FClassUpdateViaSQL(Optional aOptionFClassAlter As Boolean = True)
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim aSql, Sql_Prj, Sql_Pnt As String
        Dim ni1, ni2 As Long

        ni1 = 0
        ni2 = 0

        If Me.IsComBased Then
            Throw New NotSupportedException(String.Format("Sub GeODinQuery.FClassUpdateViaSQL() does not support {0} queries", Me._QryDesc.ToString))
        End If

        Dim UpdPntErr As GoQueryUpdateException = Nothing

        Try

            ' Old selections refer to rows about to be deleted.
            Call FClassClearSelection()

            If Not (_QryDesc = EnumDesc.LocNode Or _QryDesc = EnumDesc.MesNode) Then

                'feature class erstellen
                aOptionFClassAlter = aOptionFClassAlter Or _aoFClass Is Nothing
                If aOptionFClassAlter Then
                    Call FClassAlter()
                Else
                    Call CType(_aoFClass, ITable).DeleteSearchedRows(Nothing)
                End If

                If QryExtent = oxModul.geodinQueryExtentType.FullExtent Then
                    Sql_Prj = String.Empty
                Else
                    ' A fixed culture writes '.' as the decimal separator, so 3500000.5 stays
                    ' '3500000.5' in the SQL text whatever the user's locale is.
                    Dim cInfoEn = System.Globalization.CultureInfo.CreateSpecificCulture("en-GB")
                    Sql_Prj = FieldNames(GeODinDatabase.EnumFieldName.CoordX1) & " >= " & _QryExtentXmin.ToString(cInfoEn) & " and " &
                              FieldNames(GeODinDatabase.EnumFieldName.CoordX1) & " <= " & _QryExtentXmax.ToString(cInfoEn) & " and " &
                              FieldNames(GeODinDatabase.EnumFieldName.CoordY1) & " >= " & _QryExtentYmin.ToString(cInfoEn) & " and " &
                              FieldNames(GeODinDatabase.EnumFieldName.CoordY1) & " <= " & _QryExtentYmax.ToString(cInfoEn)
                End If

                ' Own-project queries and non-Xtn kinds are used as is. An Xtn query of another
                ' project is limited to rows whose project column equals PrjID, with quotes
                ' doubled: O'K becomes 'O''K'.
                If PrjID = Database.PrjID OrElse Not CanEdit Then
                    If String.IsNullOrEmpty(Sql_Prj) Then
                        aSql = _SQL
                    Else
                        ' The wrapped SQL is aliased XQR, so the filter columns must be names the
                        ' inner SQL returns.
                        aSql = "select * from (" & _SQL & ") XQR where " & Sql_Prj
                    End If
                Else
                    Sql_Pnt = FieldNames(GeODinDatabase.EnumFieldName.PrjID) & " = '" & PrjID.Replace("'", "''") & "'"
                    If String.IsNullOrEmpty(Sql_Prj) Then
                        aSql = "select * from (" & _SQL & ") XQR where " & Sql_Pnt
                    Else
                        aSql = "select * from (" & _SQL & ") XQR where " & Sql_Pnt & " and " & Sql_Prj
                    End If
                End If


                Using iComd As IDbCommand = _Database.createDBCommand(aSql)
                    Using dbReader As IDataReader = iComd.ExecuteReader

                        'featureprop einsetzen 

                        Dim ShapeIdx = _aoFClass.FindField(_aoFClass.ShapeFieldName)
                        Dim SpatialReference = _aoFClass.Fields.Field(ShapeIdx).GeometryDef.SpatialReference

                        Dim pFeatureBuffer As IFeatureBuffer = _aoFClass.CreateFeatureBuffer
                        ' True asks for a buffered insert cursor; rows reach the class at Flush
                        ' below.
                        pFeatureCursor = _aoFClass.Insert(True)
                        'feature class ändern
                        Dim pFeature As IFeature = pFeatureBuffer

                        Dim pointA As IPoint
                        Dim vX, vY, vZ As Double
                        Dim pX, pY, pZmin, pZMax, pXnd, pYnd As Double

                        ' GetDomain returns xmin, xmax, ymin and ymax in that order; points
                        ' outside these ranges cannot be stored in the class.
                        SpatialReference.GetDomain(pX, pXnd, pY, pYnd)
                        SpatialReference.GetZDomain(pZmin, pZMax)

                        ' GetOrdinal throws when a coordinate column is missing, which ends the
                        ' update in the Catch below.
                        Dim XAxisColumn = dbReader.GetOrdinal(FieldNames(GeODinDatabase.EnumFieldName.CoordX1))
                        Dim YAxisColumn = dbReader.GetOrdinal(FieldNames(GeODinDatabase.EnumFieldName.CoordY1))
                        Dim ZAxisColumn = dbReader.GetOrdinal(FieldNames(GeODinDatabase.EnumFieldName.CoordZ1))

                        While dbReader.Read()

                            ni1 = ni1 + 1

                            pointA = New ESRI.ArcGIS.Geometry.Point
                            CType(pointA, IZAware).ZAware = True

                            ' A NULL in any of X, Y or Z counts as a geometry error; the row is
                            ' still stored with an empty point.
                            If dbReader.IsDBNull(XAxisColumn) Or dbReader.IsDBNull(YAxisColumn) Or dbReader.IsDBNull(ZAxisColumn) Then
                                ni2 = ni2 + 1
                                pointA.SetEmpty()
                            Else
                                vX = CDbl(dbReader.Item(FieldNames(GeODinDatabase.EnumFieldName.CoordX1)))
                                vY = CDbl(dbReader.Item(FieldNames(GeODinDatabase.EnumFieldName.CoordY1)))
                                vZ = CDbl(dbReader.Item(FieldNames(GeODinDatabase.EnumFieldName.CoordZ1)))

                                ' Example: with an X domain of 0..1,000,000, a row with X = -5
                                ' gets an empty point and raises the error count by one.
                                If vX < pX Or vX > pXnd Or vY < pY Or vY > pYnd Then
                                    ni2 = ni2 + 1
                                    pointA.SetEmpty()
                                ElseIf vZ < pZmin Or vZ > pZMax Then
                                    ni2 = ni2 + 1
                                    pointA.SetEmpty()
                                Else
                                    pointA.X = vX
                                    pointA.Y = vY
                                    pointA.Z = vZ
                                End If
                            End If


                            pFeature.Shape = pointA

                            ' Each value is copied separately and failures are ignored, so the
                            ' feature is still inserted.
                            For Each kv In _ValidatedFldNames
                                Try
                                    If IsDBNull(dbReader.Item(kv.Key)) Then
                                        pFeature.Value(pFeature.Fields.FindField(kv.Value)) = DBNull.Value
                                    Else
                                        pFeature.Value(pFeature.Fields.FindField(kv.Value)) = dbReader.Item(kv.Key)
                                    End If
                                Catch ex As Exception

                                End Try
                            Next kv

                            pFeatureCursor.InsertFeature(pFeatureBuffer)

                        End While
                        pFeatureCursor.Flush()
                    End Using
                End Using

            End If
            ' With FullExtent the stored bounds become the class's own extent after the reload, or
            ' zeros when the class holds no located points.
            If Me.QryExtent = oxModul.geodinQueryExtentType.FullExtent Then
                CType(_aoFClass, IFeatureClassManage).UpdateExtent()
                Dim gdataset As IGeoDataset = CType(_aoFClass, IGeoDataset)
                If gdataset.Extent.IsEmpty Then
                    _QryExtentXmax = 0
                    _QryExtentXmin = 0
                    _QryExtentYmax = 0
                    _QryExtentYmin = 0
                Else
                    _QryExtentXmax = gdataset.Extent.XMax
                    _QryExtentXmin = gdataset.Extent.XMin
                    _QryExtentYmax = gdataset.Extent.YMax
                    _QryExtentYmin = gdataset.Extent.YMin
                End If
            End If
            ' A warning is raised only when rows were read and aOptionFClassAlter is True; the
            ' rows stay stored either way.
            If ni1 <> 0 AndAlso (ni2 > 0) And aOptionFClassAlter Then
                gGeODin.Log.Message = String.Format(gGeODin.GetResTerm(IIf(ni2 = 1, "excMsg_QueryUpdate_1", "excMsg_QueryUpdate_N")), vbCrLf, ni2, Me.PrjName, Me.Name)
                gGeODin.Log.Warning(gGeODin.Log.Message)
                UpdPntErr = New GoQueryUpdateException(gGeODin.Log.Message)
            End If

            _UpdPntErrors = CInt(ni2)

        Catch ex As Exception
            Dim myname = System.Reflection.MethodBase.GetCurrentMethod.Name
            gGeODin.Log.Message = String.Format(gGeODin.GetResTerm("dlgMsg_Com_CriticalError"), vbCrLf, System.Reflection.MethodBase.GetCurrentMethod.Name)
            gGeODin.Log.Message = String.Format(gGeODin.GetResTerm("dlgMsg_Qry_CriticalError"), vbCrLf, gGeODin.Log.Message, Me._QryDesc.ToString, Me.Name)
            gGeODin.Log.Critical(gGeODin.Log.Message, ex.Message, ex.StackTrace)
            MsgBox(gGeODin.Log.Message, MsgBoxStyle.Critical, gGeODin.GetResTitle("dlgTitel_Com_CriticalError", ""))
            _UpdPntErrors = -1
            UpdPntErr = New GoQueryUpdateException(gGeODin.Log.Message, ex)
        Finally
            ' The insert cursor is released whether or not the update failed, and the update time
            ' is recorded.
            Call Me.Release(pFeatureCursor)
            _UpdDate = Now

        End Try

        If UpdPntErr IsNot Nothing Then
            Throw UpdPntErr
        End If
    End Sub

    ''' <summary>
    ''' Fills the class of a node query from GeoJSON fetched through GeODinObject. A query that is
    ''' not Executable only raises GoQueryUpdateException. Otherwise the status returned in
    ''' numPoints decides: 0 sets GeoJSON and Updatable, rebuilds fields and rows from the parsed
    ''' collection and reconnects the layers. 264 clears Updatable; any other value clears GeoJSON.
    ''' In those two cases the class is hidden and the exception names the query.
    ''' </summary>
    Private Sub FClassUpdateViaCOM(Optional aOptionFClassAlter As Boolean = True)
        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod.Name & "() ...")

        If Not Me.IsComBased Then
            Throw New NotSupportedException(String.Format("Sub GeODinQuery.FClassUpdateViaCOM() does not support {0} queries", Me._QryDesc.ToString))
        End If

        Dim QueryUpdateException As GoQueryUpdateException = Nothing
        Dim Fehler As String
        Dim numPoints As Int32

        If Not Me.State(EnumState.Executable) Then
            Fehler = String.Format(gGeODin.GetResTerm("excMsg_ComQueryUpdate_001"), vbCrLf, PrjName, Name)
            QueryUpdateException = New GoQueryUpdateException(Fehler)
        Else

            Call FClassClearSelection()
            _GeoJSON = GeODinObject.GetGeODinObject.GetGeoJSON(Me, numPoints)
            If numPoints = 0 Then
                _State = _State Or EnumState.GeoJSON
                _State = _State Or EnumState.Updatable

                ' The GeoJSON text is parsed as point features into a row collection shared by the
                ' field and row steps.
                Dim icolln As Drametix.GeODinXtn.Data.IRowCollection = New ArcMapClassGeODin.Data.GeoJSONXRowCollection(_GeoJSON, Drametix.GeODinXtn.Data.GeoJSONGeometryType.Point)

                ' Fields are rebuilt on every COM update; aOptionFClassAlter only controls the
                ' geometry warning in FClassInsert.
                Call FClassAlter(icolln)
                Call FClassInsert(icolln, aOptionFClassAlter)
                Call FClassPresent()
            Else
                Dim Message As String
                If numPoints = 264 Then
                    _State = _State And (Not EnumState.Updatable)
                    Message = gGeODin.GetResTerm("qryCOM_NotUpdatable")
                Else
                    _State = _State And (Not EnumState.GeoJSON)
                    Message = gGeODin.GetResTerm("qryCOM_NotGeoJSON")
                End If
                Call FClassHide()
                QueryUpdateException = New GoQueryUpdateException(String.Format("{0}: {1}", Name, Message))
            End If
            ' The node is redrawn after each attempt, so icon and tooltip reflect the new GeoJSON
            ' and Updatable bits.
            Call Me.GetNode()
        End If


        If QueryUpdateException IsNot Nothing Then
            Log.Debug("FClassUpdateViaCOM() throw GoQueryUpdateException", QueryUpdateException)
            Throw QueryUpdateException
        End If
    End Sub

    Public Function SpatialReferenceCanUpdate() As Boolean
        Return Me.FClassCanCreate
    End Function

    ''' <summary>
    ''' Applies a changed spatial reference, throwing ApplicationException when the dataset cannot
    ''' be deleted. With a class held, it hides the class and rebuilds it in the new reference,
    ''' ignoring geometry warnings. Without a class nothing happens here, and the reference is used
    ''' when the class is next created.
    ''' </summary>
    Public Sub SpatialReferenceUpdate()
        If Not SpatialReferenceCanUpdate() Then
            'disposing autodelete FClass... (Geodatabase in Use)
            Throw New ApplicationException(String.Format("Spatial Reference of Query {0} could not be altered", Name))
        ElseIf _aoFClass IsNot Nothing Then
            Try
                Call FClassHide()
                Call FClassUpdate()
            Catch ex As GoQueryUpdateException

            Finally
                If TypeOf SpatialReference Is IUnknownCoordinateSystem Then
                    MsgBox("UnknownCoordinateSystem", MsgBoxStyle.Information, gGeODin.GetResTitle("", "Add FeatureLayer"))
                End If

                Dim cMap As IMap
                For Each Lyr In MapLyrRefCollection
                    ' Every layer gets the rebuilt class and the new reference, even when the
                    ' rebuild above failed with a warning.
                    Lyr.FeatureLayer.FeatureClass = _aoFClass
                    Lyr.Layer.SpatialReference = Me.SpatialReference
                    ' Geographic transformations are checked once per run of consecutive layers in
                    ' the same map rather than once per layer.
                    If cMap Is Nothing OrElse cMap IsNot Lyr.Map Then
                        TELVIRIX.ArcGIS.CheckGeoTransformation(Lyr.Map, Lyr.Layer)
                        cMap = Lyr.Map
                    End If

                Next
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the table of contents of the help file whose path gGeODin.GetResHelp returns.
    ''' </summary>
    Private Sub DlgHelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs)
        Call Help.ShowHelp(Nothing, String.Format("file://{0}", gGeODin.GetResHelp), HelpNavigator.TableOfContents)

    End Sub

    ''' <summary>
    ''' Adds a new feature layer for the existing class to the focus map and selects it in the table
    ''' of contents. An optional layer file supplies the renderer; it must hold a feature layer
    ''' whose shape type is the class's or the point/multipoint counterpart. Errors are shown in a
    ''' message box and logged, not thrown.
    ''' </summary>
    Public Sub CreateFLayer(Optional aLyrFileName As String = "")
        Dim Document As IMxDocument
        Dim Map As IMap
        Dim FeatureLayer As IFeatureLayer
        Dim GxLayer As IGxLayer
        Dim SpatialReference As ISpatialReference
        Dim pLayer As ILayer
        Dim Extensions As ILayerExtensions
        Dim Properties As IPropertySet2
        Dim i As Integer
        Dim FwXtnIdx As Integer
        Dim RenderLayer As IFeatureRenderer
        Dim gotCex As GoQueryUpdateException = Nothing

        Try
            ' A layer needs the class; call FClassUpdate first.
            If Not State(EnumState.FClassExists) Then Throw New Exception(String.Format("FeatureClass existiert nicht für Query {1}", vbCrLf, Name))

            If String.IsNullOrEmpty(aLyrFileName) Then
                RenderLayer = Nothing
            Else
                Dim NewLayerFile As ILayerFile = New LayerFile()

                If Not NewLayerFile.IsLayerFile(aLyrFileName) Then Throw New Exception(String.Format("{2} ist kein Layer-File{0}{1}", vbCrLf, aLyrFileName, System.IO.Path.GetFileName(aLyrFileName)))

                ' The layer file is opened through a catalog layer object pointed at its path.
                GxLayer = New GxLayer()
                CType(GxLayer, IGxFile).Path = aLyrFileName

                'Then I use this interface to open the layer.
                If GxLayer.Layer Is Nothing Then Throw New Exception(String.Format("Fehler beim Laden des Layer-Files{0}{1}", vbCrLf, aLyrFileName))

                Try
                    FeatureLayer = CType(GxLayer.Layer, IFeatureLayer)
                Catch ex As Exception
                    Throw New Exception(String.Format("Kein Feature Layer definiert im Layer-File{0}{1}", vbCrLf, aLyrFileName))
                End Try

                With CType(FeatureLayer, IFeatureLayer2)
                    If (.ShapeType <> _aoFClass.ShapeType) Then
                        ' Point and multipoint are accepted in either direction; any other
                        ' mismatch is rejected.
                        If (.ShapeType <> esriGeometryType.esriGeometryMultipoint OrElse _aoFClass.ShapeType <> esriGeometryType.esriGeometryPoint) Then
                            If (.ShapeType <> esriGeometryType.esriGeometryPoint OrElse _aoFClass.ShapeType <> esriGeometryType.esriGeometryMultipoint) Then
                                Throw New Exception(String.Format("Feature Layer unterstützt keine Point-Feature{0}{1}", vbCrLf, aLyrFileName))
                            End If
                        End If
                    End If

                End With

                ' An extension with the XtnID below is removed from the template layer; only the
                ' template's renderer is used for the new layer.
                FwXtnIdx = -1
                Extensions = CType(FeatureLayer, ILayerExtensions)
                For i = 0 To Extensions.ExtensionCount - 1
                    Try
                        Properties = CType(Extensions.Extension(i), IPropertySet2)
                        If UCase(Properties.GetProperty("XtnID")) = "{ac660986-ea87-491d-a777-5a5aa3000ad4}".ToUpper Then
                            FwXtnIdx = i
                        End If
                    Catch ex As Exception
                    End Try
                Next i
                If FwXtnIdx > -1 Then
                    Extensions.RemoveExtension(FwXtnIdx)
                End If

                RenderLayer = CType(FeatureLayer, IGeoFeatureLayer).Renderer
            End If

            Document = CType(gGeODin.Application.Document, IMxDocument)
            Map = Document.FocusMap

            FeatureLayer = New FeatureLayer

            ' The layer takes the spatial reference stored in the class's shape field, which can
            ' differ from the current SpatialReference property until the class is rebuilt.
            Dim ShapeIdx = _aoFClass.FindField(_aoFClass.ShapeFieldName)
            SpatialReference = _aoFClass.Fields.Field(ShapeIdx).GeometryDef.SpatialReference

            FeatureLayer.FeatureClass = _aoFClass
            FeatureLayer.SpatialReference = SpatialReference

            pLayer = FeatureLayer
            pLayer.Name = FW.XtnQueryLayer.BuildLayerName(Me)

            Extensions = CType(FeatureLayer, ILayerExtensions)
            ' Attaches the extension properties built for this query; the layer lookups in this
            ' type find query layers through such properties.
            Extensions.AddExtension(FW.XtnQueryLayer.BuildLayerProperties(Me))

            If RenderLayer IsNot Nothing Then
                CType(FeatureLayer, IGeoFeatureLayer).Renderer = RenderLayer
            End If

            ' An unknown coordinate system cannot be transformed, so the user is told and the
            ' check is skipped.
            If TypeOf SpatialReference Is IUnknownCoordinateSystem Then
                MsgBox("UnknownCoordinateSystem", MsgBoxStyle.Information, gGeODin.GetResTitle("", "Add FeatureLayer"))
            Else
                TELVIRIX.ArcGIS.CheckGeoTransformation(Map, pLayer)
            End If

            Map.AddLayer(pLayer)

            Document.UpdateContents()
            Document.CurrentContentsView.SelectedItem = FeatureLayer
        Catch ex As Exception
            MsgBox(String.Format("Fehler beim Erstellen des GeODin-Layers{0}{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Exclamation, "GeODinXtn - create GeODin-Layer")
            GeODinModule.gGeODin.Log.Critical("Fehler beim erstellen des FLayers", ex.Message, ex.StackTrace)
        End Try
        If gotCex IsNot Nothing Then
            Throw New GoQueryUpdateException(gotCex.Message, gotCex)
        End If
    End Sub

    ''' <summary>
    ''' Deletes every layer found by MapLyrRefCollection; the feature class itself stays.
    ''' </summary>
    Public Sub RemoveFLayers()
        For Each Lyr In Me.MapLyrRefCollection
            Call Lyr.DeleteLayer()
        Next
    End Sub

    ''' <summary>
    ''' Scans the layer's extensions for this extension's XtnID, reads 'DBID' and looks up the
    ''' database with that GUID. The first match wins, and ApplicationException is raised when none
    ''' is found.
    ''' </summary>
    Public Shared Function GetDbFromFLayer(ByRef aFLayer As IFeatureLayer) As GeODinDatabase
        Dim DbXtnProperty As IPropertySet2
        Dim DbXtnGUID As String
        Dim TmpDb As GeODinDatabase = Nothing
        With CType(aFLayer, ILayerExtensions)
            For i = 0 To .ExtensionCount - 1
                Try
                    DbXtnProperty = CType(.Extension(i), IPropertySet2)
                    If DbXtnProperty.GetProperty("XtnID") = GeODinBase.Item.ExtensionUID.Value.ToString Then
                        DbXtnGUID = CType(DbXtnProperty.GetProperty("DBID"), String)
                        TmpDb = GeODinModule.gGeODin.Databases.Find(Function(db As GeODinDatabase) db.GUID = DbXtnGUID)
                    End If
                Catch
                End Try
                If TmpDb IsNot Nothing Then Exit For
            Next
        End With

        If TmpDb Is Nothing Then
            Throw New ApplicationException("Kein GeODinLayer")
        Else
            Return TmpDb
        End If
    End Function

    ''' <summary>
    ''' tries to find the GeoDinQuery in GeODinBase.Databases
    ''' </summary>
    ''' <param name="aFLayer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetQryFromFLayer(ByRef aFLayer As IFeatureLayer) As GeODinQuery
        Dim Xtn As IPropertySet2
        Dim XtnGUID As String
        Dim Qry As GeODinQuery = Nothing
        With CType(aFLayer, ILayerExtensions)
            For i = 0 To .ExtensionCount - 1
                Try
                    Xtn = CType(.Extension(i), IPropertySet2)
                    If Xtn.GetProperty("XtnID") = GeODinBase.Item.ExtensionUID.Value.ToString Then
                        XtnGUID = CType(Xtn.GetProperty("GUID"), String)
                        Qry = GeODinModule.gGeODin.Databases.FindQuery(XtnGUID)
                    End If
                Catch
                End Try
                If Qry IsNot Nothing Then Exit For
            Next
        End With
        If Qry IsNot Nothing Then
            Return Qry
        Else
            Throw New ApplicationException("Kein GeODinLayer")
        End If


    End Function
#End Region

#Region " Workspace Methods (1020 Befehle)"

    ''' <summary>
    ''' Returns the workspace's feature class of that name unchanged if one exists, so callers
    ''' delete first when they need a fresh schema. Otherwise it starts from the required fields of
    ''' a feature class description, gives the geometry field the shape field's name and definition,
    ''' and adds extra fields except OID and geometry ones. The set is validated for the workspace
    ''' and created as a simple feature class in the workspace or the given dataset. An empty name
    ''' returns Nothing.
    ''' </summary>
    Private Function funcCreateGDBFeatureClass(ByVal pWorkspace As IWorkspace, ByVal featureDataset As IFeatureDataset, ByVal featureClassName As String, ByVal pShapeField As IField, ByVal extrafields As IFields, ByVal CLSID As UID, ByVal CLSEXT As UID, ByVal strConfigKeyword As String) As IFeatureClass
        Dim pWorkspace2 As IWorkspace2 = TryCast(pWorkspace, IWorkspace2)

        If featureClassName = "" Then
            funcCreateGDBFeatureClass = Nothing
        Else
            Dim fClass As IFeatureClass
            Dim pFeatureWorkspace As IFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)
            'If the feature class exists, return that.
            If pWorkspace2 IsNot Nothing Then
                If pWorkspace2.NameExists(esriDatasetType.esriDTFeatureClass, featureClassName) Then
                    fClass = pFeatureWorkspace.OpenFeatureClass(featureClassName)
                    funcCreateGDBFeatureClass = fClass
                    Exit Function
                End If
            End If

            'Assign the class ID for feature and optional extension CLSID
            If CLSID Is Nothing Then
                CLSID = New UID
                ' Without a class ID, plain features are used.
                CLSID.Value = "esriGeoDatabase.Feature"
            End If

            'Create a field collections for the objectclass
            Dim fields As IFields = New FeatureClassDescription().RequiredFields
            Dim shapeFieldName As String = ""
            Dim fieldEdit As IFieldEdit
            Dim fieldsEdit As IFieldsEdit
            Dim i As Integer
            Dim validatedFields As IFields
            For i = 0 To fields.FieldCount - 1
                ' Find the shape field in the required fields
                If fields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then
                    ' Modify the GeometryDef
                    fieldEdit = CType(fields.Field(i), IFieldEdit)
                    fieldEdit.GeometryDef_2 = pShapeField.GeometryDef
                    ' The shape field name passed to CreateFeatureClass is read after this rename,
                    ' so it is pShapeField's name.
                    fieldEdit.Name_2 = pShapeField.Name
                    shapeFieldName = fields.Field(i).Name
                End If
            Next

            'add extra Fields
            If Not extrafields Is Nothing Then
                fieldsEdit = CType(fields, IFieldsEdit)
                For i = 0 To extrafields.FieldCount - 1
                    ' OID and geometry fields are already part of the required fields, so extra
                    ' copies are skipped.
                    If Not (extrafields.Field(i).Type = esriFieldType.esriFieldTypeOID Or _
                        extrafields.Field(i).Type = esriFieldType.esriFieldTypeGeometry) Then
                        fieldsEdit.AddField(extrafields.Field(i))
                    End If
                Next
            End If

            'Use IFieldChecker to create a validated fields collection.
            Dim enumFieldError As IEnumFieldError = Nothing
            validatedFields = Nothing
            Dim fieldChecker As FieldChecker = New FieldChecker
            fieldChecker.ValidateWorkspace = pWorkspace
            ' Validation may rename fields for the target workspace; only the validated set is
            ' used below.
            fieldChecker.Validate(fields, enumFieldError, validatedFields)

            If featureDataset Is Nothing Then
                'Create the object class
                fClass = pFeatureWorkspace.CreateFeatureClass(featureClassName, validatedFields, CLSID, CLSEXT, esriFeatureType.esriFTSimple, shapeFieldName, strConfigKeyword)
            Else
                fClass = featureDataset.CreateFeatureClass(featureClassName, validatedFields, CLSID, CLSEXT, esriFeatureType.esriFTSimple, shapeFieldName, strConfigKeyword)
            End If

            funcCreateGDBFeatureClass = fClass
        End If
    End Function

    ''' <summary>
    ''' Releases a COM wrapper until its reference count reaches zero, so the object must not be
    ''' used afterwards. Nothing and non-COM objects are ignored.
    ''' </summary>
    Public Sub Release(ByVal comObj As Object)

        If Not IsNothing(comObj) AndAlso System.Runtime.InteropServices.Marshal.IsComObject(comObj) Then
            Dim refcount As Integer = 0

            Do
                refcount = System.Runtime.InteropServices.Marshal.ReleaseComObject(comObj)
            Loop While refcount > 0
        End If
    End Sub
#End Region

#Region "IGeODinTreeNode, DLL-Calls from GeOdinDlls, Property Settings"

    Public ReadOnly Property PrjID As String Implements IGeODinTreeNode.PrjID
        Get
            Return _PrjID
        End Get
    End Property

    ''' <summary>
    ''' The query name serves both as the label and as the sort key in the tree.
    ''' </summary>
    Public ReadOnly Property Label As String Implements IGeODinTreeNode.Label, IGeODinTreeNode.LabelOrder
        Get
            Return Name
        End Get
    End Property

    Public ReadOnly Property Database As GeODinDatabase Implements IGeODinTreeNode.Database
        Get
            Return _Database
        End Get
    End Property

    ''' <summary>
    ''' Queries are leaves in the tree and have no sub-trees.
    ''' </summary>
    Public ReadOnly Property QrySubTrees As IList(Of EnumDesc) Implements IGeODinTreeNode.QrySubTrees
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shows a fresh Settings view of this query in the shared property window.
    ''' </summary>
    Public Sub ShowFrmProperty() Implements IGeODinTreeNode.ShowFrmProperty
        With GeODinModule.gGeODin.FrmProp
            .ShowPropSet(New Settings(Me))
        End With
        GeODinModule.gGeODin.FrmProp.PropGrid.Refresh()
    End Sub

#Region "TNode"

    ''' <summary>
    ''' Creates the tree node on first use while the dock window exists, then sets image, colour and
    ''' tooltip from kind and state. Without a dock window nothing is built or changed, and the node
    ''' built earlier (or Nothing) is returned.
    ''' </summary>
    Public Function GetNode() As TreeNode Implements IGeODinTreeNode.GetNode

        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod.Name & "()...")

        If gGeODin.DockWin Is Nothing Then
            'do nothing
        ElseIf _TNode Is Nothing Then

            _TNode = New TreeNode(Me.Label)
            ' The node is keyed by GUID, and its Tag points back to this query for the tree's
            ' event handlers.
            _TNode.Name = GUID
            _TNode.Tag = Me
            _TNode.ContextMenuStrip = gGeODin.DockWin.ConMenQuery

            ' The normal colour is captured once from the first node built; the disabled colour is
            ' fixed to gray.
            If ForeColor_Disabled.IsEmpty Then
                ForeColor = _TNode.ForeColor
                ForeColor_Disabled = Color.Gray
            End If
        End If

        If gGeODin.DockWin Is Nothing Then
            'do nothing
        Else
            Dim aImageidx As Integer
            Dim aImageidx_Avb4Upd As Integer
            Dim aImageidx_UpdFailed As Integer
            Dim gotToolTip As String = ""
            Select Case QryDesc
                Case EnumDesc.LocGType, EnumDesc.MesGType
                    ' The keys are numeric EnumDesc values: 258 = LocGType (&H102), 272 = GlqGType
                    ' (&H110), 514 = MesGType (&H202). An unavailable query uses the image after
                    ' its normal one.
                    Dim aIndices = New Dictionary(Of Integer, Integer)
                    aIndices.Add(258, 23) 'enumNodetype.nodeLocGtype = 258, Eierkasten (offen) TnodeCls_LocGTypeOK
                    aIndices.Add(272, 38) 'enumNodetype.nodeGlqGtype = 272, Leere Tabelle (offen) TnodeCls_GlqGTypeOK
                    aIndices.Add(514, 27) 'enumNodetype.nodeMesGtype = 514, Meßkasten (offen) TnodeCls_MesGTypeOK

                    If State(EnumState.Available) Then
                        aImageidx = aIndices(QryDesc)
                        gotToolTip = ""
                    Else
                        aImageidx = aIndices(QryDesc) + 1
                        gotToolTip = gGeODin.GetResTerm("qryXTN_NotAvailable")
                    End If

                Case EnumDesc.LocNode, EnumDesc.MesNode
                    ' Descs 'LOCQUERY' and 'MESQUERY' select one image set, and all other descs
                    ' the other.
                    If _Desc = "LOCQUERY" OrElse _Desc = "MESQUERY" Then
                        aImageidx = 31 'nodeClass_COMq 
                        aImageidx_Avb4Upd = 33 'nodeClass_COMq_Avb4Upd
                        aImageidx_UpdFailed = 32 'nodeClass_COMq_UpdFailed
                    Else
                        aImageidx = 34 'nodeClass_XTNq 
                        aImageidx_Avb4Upd = 36 'nodeClass_XTNq_Avb4Upd
                        aImageidx_UpdFailed = 35 'nodeClass_XTNq_UpdFailed
                    End If
                    ' Normal only when all Executable and Updatable bits (&H7E0) are set.
                    ' Otherwise the image shows whether a class is still present, and the tooltip
                    ' names the first missing bit in the order checked below.
                    If State(EnumState.Executable Or EnumState.Updatable) Then
                        _TNode.ForeColor = ForeColor
                        gotToolTip = ""
                    Else
                        If State(EnumState.FClassExists) Then
                            _TNode.ForeColor = ForeColor
                            aImageidx = aImageidx_Avb4Upd
                        Else
                            _TNode.ForeColor = ForeColor_Disabled
                            aImageidx = aImageidx_UpdFailed
                        End If

                        If Not State(EnumState.Available) Then
                            gotToolTip = gGeODin.GetResTerm("qryCOM_NotAvailable")
                        ElseIf Not State(EnumState.Unique) Then
                            gotToolTip = gGeODin.GetResTerm("qryCOM_NotUnique")
                        ElseIf Not State(EnumState.Enable) Then
                            gotToolTip = gGeODin.GetResTerm("qryCOM_NotEnable")
                        ElseIf Not State(EnumState.Supported) Then
                            gotToolTip = gGeODin.GetResTerm("qryCOM_NotSupported")
                        ElseIf Not State(EnumState.GeoJSON) Then
                            gotToolTip = gGeODin.GetResTerm("qryCOM_NotGeoJSON")
                        ElseIf Not State(EnumState.Updatable) Then
                            gotToolTip = gGeODin.GetResTerm("qryCOM_NotUpdatable")
                        Else
                            gotToolTip = "Unbekannter Fehler"
                        End If

                    End If
                Case EnumDesc.GlqGType
                    ' GLQ nodes: available shows the normal image; otherwise the image depends on
                    ' whether a class is still present, and the tooltip term receives the name.
                    If State(EnumState.Available) Then
                        aImageidx = 38 'node GLQ 
                        _TNode.ForeColor = ForeColor
                        gotToolTip = ""
                    Else
                        If State(EnumState.FClassExists) Then
                            aImageidx = 40 'nodeGLQ_Avb4Upd
                            _TNode.ForeColor = ForeColor
                        Else
                            aImageidx = 39 'nodeGLQ_UpdFailed
                            _TNode.ForeColor = ForeColor_Disabled
                        End If
                        gotToolTip = gGeODin.GetResTerm("qryGLQ_NotAvailable", _Name)
                    End If
                Case EnumDesc.XtnQuery
                    ' Xtn queries reuse the COM query image set, with the tooltip naming
                    ' unavailability.
                    If State(EnumState.Available) Then
                        _TNode.ForeColor = ForeColor
                        aImageidx = 31 'nodeClass_COMq 

                        gotToolTip = ""
                    Else
                        If State(EnumState.FClassExists) Then
                            _TNode.ForeColor = ForeColor
                            aImageidx = 33 'nodeClass_COMq_Avb4Upd
                        Else
                            _TNode.ForeColor = ForeColor_Disabled
                            aImageidx = 32 'nodeClass_COMq_UpdFailed
                        End If
                        If Not State(EnumState.Available) Then
                            gotToolTip = gGeODin.GetResTerm("qryXTN_NotAvailable")
                        Else
                            gotToolTip = "Unbekannter Fehler"
                        End If
                    End If
                ' Other kinds keep image index 0 and an empty tooltip.
                Case Else
            End Select
            _TNode.ToolTipText = gotToolTip
            _TNode.ImageIndex = aImageidx
            _TNode.SelectedImageIndex = aImageidx
        End If

        Return _TNode
    End Function

    ''' <summary>
    ''' Asks the connected application to select the objects behind this node. A '%' LocGType, or
    ''' one of the database's own project, selects locations without a name, while other LocGType
    ''' and LocNode pass Name. MesGType and MesNode use OttResult.LOCD_MP with Name. GlqGType
    ''' selects locations without a name, and any other kind selects the project.
    ''' </summary>
    Public Sub OnAppSelectLocation() Implements IGeODinTreeNode.OnAppSelectLocation
        Dim ComErr As Integer
        Select Case _QryDesc
            Case EnumDesc.LocGType
                If _Desc = "%" Then
                    ComErr = gGeODin.App.SelectObject(_Database, OttResult.LOCATION,
                                                      _PrjID, "")
                ElseIf PrjID = Database.PrjID Then
                    ComErr = gGeODin.App.SelectObject(_Database, OttResult.LOCATION, _PrjID, "")
                Else
                    ComErr = gGeODin.App.SelectObject(_Database, OttResult.LOCATION, _PrjID, _Name)
                End If
            Case EnumDesc.LocNode
                ComErr = gGeODin.App.SelectObject(_Database, OttResult.LOCATION, _PrjID, _Name)
            Case EnumDesc.MesGType, EnumDesc.MesNode
                ComErr = gGeODin.App.SelectObject(_Database, OttResult.LOCD_MP, _PrjID, _Name)
            Case EnumDesc.GlqGType
                ComErr = gGeODin.App.SelectObject(_Database, OttResult.LOCATION, _PrjID, "")
            Case Else
                ComErr = gGeODin.App.SelectObject(_Database, OttResult.PROJECT, _PrjID, "")
        End Select
        ' A zero result brings the application window to the front; anything else shows its error
        ' text.
        If ComErr = 0 Then
            gGeODin.App.ComObjectToTop()
        Else
            MsgBox(gGeODin.App.ExceptionMsg, MsgBoxStyle.Exclamation, "GeODin Error")
        End If
    End Sub


    Public Function OnBeforeExpand(ByRef Node As TreeNode) As Integer Implements IGeODinTreeNode.OnBeforeExpand
        Dim Err = 0
        Return Err
    End Function
    Public Sub OnClick(ByRef Node As TreeNode) Implements IGeODinTreeNode.OnClick
    End Sub

    ''' <summary>
    ''' Builds the feature class if it does not exist yet and adds a layer for it. Node queries
    ''' without a class qualify only when Executable, and node kinds also need the GeoJSON bit. A
    ''' query that already has a class gets one more layer without reloading.
    ''' </summary>
    Public Sub OnDoubleClick(ByRef Node As TreeNode) Implements IGeODinTreeNode.OnDoubleClick
        Log.Debug(System.Reflection.MethodBase.GetCurrentMethod.Name & "()...")
        Dim gotError As GoQueryUpdateException = Nothing
        Dim hwndLastForegroundWindow As IntPtr = IntPtr.Zero

        If Me.State(EnumState.FClassExists) OrElse (Not IsComBased) OrElse Me.State(EnumState.Executable) Then
            Try
                'FClassUpdate in OnDoubleClick ()
                If _QryDesc = EnumDesc.LocGType Or
                        (_QryDesc = EnumDesc.LocNode And Me.State(EnumState.GeoJSON)) Or
                        _QryDesc = EnumDesc.GlqGType Or
                        _QryDesc = EnumDesc.MesGType Or
                        (_QryDesc = EnumDesc.MesNode And Me.State(EnumState.GeoJSON)) Or
                        _QryDesc = EnumDesc.XtnQuery Then

                    If (_State And EnumState.FClassExists) = 0 Then 'do not update already updatet Querys

                        ' For node queries the application window is brought forward during the
                        ' update, and the window that was in front before is restored afterwards.
                        If (IsComBased) Then 'To remember possible ComWindow behind enabled ArcGis Surface
                            hwndLastForegroundWindow = GeODinClass.GeODinToTop() 'Set GeoDin to Top ...
                        End If

                        Try
                            Call Me.FClassUpdate()
                        Catch ex As GoQueryUpdateException
                            ' A geometry warning does not stop layer creation; it is shown after
                            ' the layer is added.
                            gotError = ex
                        End Try

                        GeODinClass.SetForegroundWindow(hwndLastForegroundWindow)
                    End If


                    If Me.State(EnumState.FClassExists) Then
                        Call CreateFLayer("")
                    End If
                    If gotError IsNot Nothing Then
                        MsgBox(gotError.Message, CType(MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxHelp, MsgBoxStyle), gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
                    End If
                End If


            Catch ex As Drametix.GeODinXtn.Exceptions.GeODinComException
                ' COM errors are shown to the user, while all other errors are only logged.
                MsgBox("GeODin-Error: " & ex.Message, MsgBoxStyle.Critical, gGeODin.GetResTitle("", "COM-Server"))
            Catch ex As Exception
                Log.Fatal(System.Reflection.MethodBase.GetCurrentMethod.Name & "()...", ex)
                gGeODin.Log.Critical("GeODinQuery.OnDoubleClick ....", ex.Message, ex.StackTrace)
            End Try
        End If
    End Sub

#End Region ' TNode

#End Region

#Region "Classes ..."

    ''' <summary>
    ''' Property grid view of one query. SpatialReference is an editable clone, and Apply writes it
    ''' back through the query's setter, which rebuilds the feature class. The other properties are
    ''' read-only views of the query, its database or the settings singleton.
    ''' </summary>
    Public Class Settings
        Implements TELVIRIX.CPropertyUI.ICPropertySet

        ''' <summary>
        ''' Settings singleton, read on each access so the grid shows current extension defaults.
        ''' </summary>
        Private mCfg As ArcMapClassGeODin.GeODinXtn.ocSettings

        <Category("Extension")>
        <Description("Current Min Scale for updating the query")>
        <DisplayName("Query Min Scale")>
        Public ReadOnly Property XtnQryMinScale As Double
            Get
                Return mCfg.QryMinScale
            End Get
        End Property

        Private _ObjTag As GeODinQuery
        <Category("Extension")>
        <Description("Default Extent Type for Queries")>
        <DisplayName("Query Extent Type")>
        Public ReadOnly Property XtnQryExtentType As oxModul.geodinQueryExtentType4Xtn
            Get
                Return mCfg.QryExtentType
            End Get
        End Property

        <Category("GeODin Database")>
        <Description("Database Connection Name")>
        <DisplayName("Name")>
        Public ReadOnly Property Name() As String
            Get
                Return _ObjTag.Database.Name
            End Get
        End Property
        <Category("GeODin Database")>
        <Description("Database User")>
        <Browsable(False)>
        <DisplayName("User")>
        Public ReadOnly Property DbUsr() As String
            Get
                Return _ObjTag.Database.DbUsr
            End Get
        End Property
        <Category("GeODin Database")>
        <Description("Default ESRI Spatial Reference for Queries")>
        <DisplayName("Spatial Reference")>
        Public ReadOnly Property DbSpatialReference() As String
            Get
                Return _ObjTag._Database.SpatialReference.Name
            End Get
        End Property

        <Category("GeODin Project")>
        <Description("Project ID")>
        <DisplayName("Project ID")>
        Public ReadOnly Property PrjID() As String
            Get
                Return _ObjTag.PrjID
            End Get
        End Property
        <Category("GeODin Project")>
        <Description("Project Name")>
        <DisplayName("Project Name")>
        Public ReadOnly Property PrjName() As String
            Get
                Return _ObjTag.PrjName
            End Get
        End Property

        <Category("Query")>
        <Description("internal Query ID")>
        <DisplayName("Query ID")>
        <Browsable(False)>
        Public ReadOnly Property QryID As String
            Get
                ' Hexadecimal with at least three digits: 10 shows '00A', and -1 shows 'FFFFFFFF'.
                Return _ObjTag.QryID.ToString("X3")
            End Get
        End Property

        <Category("Query")>
        <Description("internal Query/FeatureClass Name")>
        <DisplayName("FClass Name")>
        Public ReadOnly Property QryName As String
            Get
                Return _ObjTag.QryName
            End Get
        End Property

        <Category("Query")>
        <Description("internal Query Typ")>
        <DisplayName("Typ")>
        Public ReadOnly Property DbTyp() As String
            Get
                Return _ObjTag.QryDesc.ToString
            End Get
        End Property

        ''' <summary>
        ''' Edited copy; it reaches the query only through Apply.
        ''' </summary>
        Private _SpatialReference As ISpatialReference
        <Category("Query")>
        <Description("ESRI Spatial Reference")>
        <DisplayName("Spatial Reference")>
        <Editor(GetType(FgSpatialReferenceEditor), GetType(System.Drawing.Design.UITypeEditor))>
        <TypeConverterAttribute(GetType(FgSpatialReferenceConverter))>
        Public Property SpatialReference As ISpatialReference Implements TELVIRIX.CPropertyUI.ICPropertySet.SpatialReference
            Get
                Return _SpatialReference
            End Get
            Set(value As ISpatialReference)
                _SpatialReference = value
            End Set
        End Property

        <Category("Query")>
        <Description("number of features without geometry (-1 if feature class of this query does not exists)")>
        <DisplayName("Geometry Errors")>
        Public ReadOnly Property GeometryErrors As Long
            Get
                ' -1 before any SQL update or after a failed one.
                Return _ObjTag.GeometryErrors
            End Get
        End Property


        <Category("Query")>
        <Description("...")>
        <DisplayName("Query Extent Type")>
        Public ReadOnly Property QryExtentType As oxModul.geodinQueryExtentType
            Get
                Return _ObjTag.QryExtent
            End Get
        End Property


        ''' <summary>
        ''' limits if QueryExtent (coordinates lower left and upper right)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Category("Query")>
        <Description("limits if QueryExtent (coordinates lower left and upper right)")>
        <DisplayName("Query Extent")>
        Public ReadOnly Property QryExtent As ocQueryExtent
            Get
                ' Snapshot of the bounds taken in Refresh; later changes of the query are not
                ' reflected until the next Refresh.
                Return _QryExtent
            End Get
        End Property
        Private _QryExtent As ocQueryExtent

        Sub New(ByRef aFromObjcet As GeODinQuery)
            MyBase.New()
            ' The settings and the query are bound before Refresh, which reads from both.
            mCfg = ArcMapClassGeODin.GeODinXtn.ocSettings.GetSelf()
            _ObjTag = aFromObjcet
            Refresh()
        End Sub

        Private _IsChanged As Boolean
        <Browsable(True)>
        Public ReadOnly Property IsChanged As Boolean Implements TELVIRIX.CPropertyUI.ICPropertySet.IsChanged
            Get
                Return _IsChanged
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property ObjTag As Object Implements TELVIRIX.CPropertyUI.ICPropertySet.ObjTag
            Get
                Return _ObjTag
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property ObjTitle As String Implements TELVIRIX.CPropertyUI.ICPropertySet.ObjTitle
            Get
                Return gGeODin.GetResTitle("qryPropTitle", "")
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property HlpKeyword As String Implements TELVIRIX.CPropertyUI.ICPropertySet.HlpKeyword
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Reloads the clone and the extent snapshot from the query and clears IsChanged,
        ''' discarding unapplied edits.
        ''' </summary>
        Public Sub Refresh() Implements TELVIRIX.CPropertyUI.ICPropertySet.Refresh
            SpatialReference = CType(TELVIRIX.telvirixCommon.CloneMe(_ObjTag.SpatialReference), ISpatialReference)
            Me.HasSpatialReference = _ObjTag.HasSpatialReference
            ' The extent is passed as lower left and upper right corner.
            _QryExtent = New ocQueryExtent(_ObjTag._QryExtentXmin, _ObjTag._QryExtentYmin, _ObjTag._QryExtentXmax, _ObjTag._QryExtentYmax)
            _IsChanged = False
        End Sub

        <Browsable(False)>
        Public Property HasSpatialReference As Boolean Implements TELVIRIX.CPropertyUI.ICPropertySet.HasSpatialReference

        ''' <summary>
        ''' For node queries, makes SpatialReference read-only while disconnected by setting the
        ''' ReadOnlyAttribute's private field through reflection. The attribute comes from the
        ''' type's descriptor, so the flag is shared by every Settings instance. When connected, the
        ''' editor is also registered for ISpatialReference as a type.
        ''' </summary>
        Public Sub RefreshProperties()
            If _ObjTag._QryDesc = EnumDesc.LocNode Or _ObjTag._QryDesc = EnumDesc.MesNode Then
                Dim IsReadOnly As Boolean = Not Drametix.GeODinXtn.StateClass.Istance().Contains(Drametix.GeODinXtn.DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected)

                Dim IsReadOnlyAttr = CType(TypeDescriptor.GetProperties(Me.GetType())("SpatialReference").Attributes(GetType(ReadOnlyAttribute)), ReadOnlyAttribute)
                IsReadOnlyAttr.GetType.GetField("isReadOnly", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).SetValue(IsReadOnlyAttr, IsReadOnly)
                If Not IsReadOnly Then
                    Call TypeDescriptor.AddAttributes(GetType(ISpatialReference),
                                                New Attribute() {New EditorAttribute(GetType(FgSpatialReferenceEditor), GetType(System.Drawing.Design.UITypeEditor))})
                End If
            End If
        End Sub

        ''' <summary>
        ''' Errors from the query's setter propagate, and IsChanged then stays set.
        ''' </summary>
        Public Sub Apply() Implements TELVIRIX.CPropertyUI.ICPropertySet.Apply
            _ObjTag.SpatialReference = SpatialReference
            _IsChanged = False
        End Sub

        ''' <summary>
        ''' Spatial references are compared by content and other values with '&lt;&gt;'. Once set,
        ''' IsChanged stays True until Refresh or Apply; errors during the comparison are ignored.
        ''' </summary>
        Public Sub OnPropertyValueChanged(s As Object, e As System.Windows.Forms.PropertyValueChangedEventArgs) Implements TELVIRIX.CPropertyUI.ICPropertySet.OnPropertyValueChanged
            Try
                Dim ValueChanged As Boolean
                If e.ChangedItem.Label = "Spatial Reference" Then
                    ValueChanged = Not TELVIRIX.telvirixCommon.CompareSpatialReferences(DirectCast(e.OldValue, ISpatialReference), DirectCast(e.ChangedItem.Value, ISpatialReference))
                Else
                    ValueChanged = e.OldValue <> e.ChangedItem.Value
                End If
                _IsChanged = _IsChanged Or ValueChanged
            Catch ex As Exception
            End Try
        End Sub

        Private Function CloneProperty(aClone As IClone) As IClone
            Return aClone.Clone
        End Function
    End Class

#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Bits &amp;H100, &amp;H200 and &amp;H400 give the class (Loc, Mes, Xtn), and the low byte
    ''' gives the kind within it; ClsMask extracts the class. Unknown (1) has no class bit.
    ''' </summary>
    Public Enum EnumDesc
        None = 0
        LocClass = &H100 'Flag
        LocGType = &H102 'GruppenObjekt
        LocNode = &H104 'COM-Query
        LocGroup = &H108 'GruppenQuery 'in GeODinMenu as FilterString
        GlqGType = &H110 'GLQ_NAME (=XLOCATIONQUERTY(i,"Group",Result_Name,Count))
        MesClass = &H200
        MesGType = &H202
        MesNode = &H204
        MesGroup = &H208

        XtnClass = &H400
        XtnQuery = &H404
        XtnGroup = &H408

        ClsMask = &HF00

        Unknown = 1
    End Enum

    Public Enum EnumState As UInteger
        ''' <summary>
        ''' &amp;HF: the only bits SetState and ResetState change.
        ''' </summary>
        toSet = atXtn Or atMXD Or FClassUpdate Or FClassExists
        ''' <summary>
        ''' &amp;H660: a new query starts as available, unique, GeoJSON and updatable until Refresh
        ''' or an update says otherwise.
        ''' </summary>
        Initialize = Unique Or Available Or GeoJSON Or Updatable
        atXtn = &H1 'Appearance in GeODinMenu - optional ...
        atMXD = &H2 'GeODinQuery is loaded from mxd (stif. in QrySelect (BrushGrey) Create new Layers with Rightclick)
        FClassUpdate = &H4 'Check if the User invoke FClassUpdate()
        FClassExists = &H8 'FeatureClass is created (ComQueries: QueryExecuted)

        Empty = &H10 'XLOCATION COUNT(i) = 0
        Unique = &H20 'XLOCATION COUNT(i) = 1

        Available = &H40
        AvailableAndUnique = Available Or Unique

        Enable = &H80 '<----- Xtn-States: StateClass
        Supported = &H100 'nur für Com-Queries (GeoJSON) ... XYZ behaviors...
        GeoJSON = &H200
        Updatable = &H400

        ''' <summary>
        ''' &amp;H3E0: all of these must be set before FClassUpdateViaCOM fetches data.
        ''' </summary>
        Executable = AvailableAndUnique Or Enable Or Supported Or GeoJSON

    End Enum

#End Region

#Region "Subclasses"

    ''' <summary>
    ''' All queries of one database. Lookups filter by project, kind and state bits, and bulk
    ''' methods rebuild or drop every feature class.
    ''' </summary>
    Public Class Collection
        Inherits List(Of GeODinQuery)

#Region "Elements"
        Public Sub New()
            MyBase.New()
        End Sub
        Public ReadOnly Property AtMXDCount As Long
            Get
                ' Counts by building the filtered list each time.
                Return atMXD.Count
            End Get
        End Property
        Public ReadOnly Property atMXD As List(Of GeODinQuery)
            Get
                Return FindAll(Function(qry) qry.State(EnumState.atMXD))
            End Get
        End Property
        Public ReadOnly Property atMXD_SaveLoad As List(Of GeODinQuery)
            Get
                ' For saving and loading, queries with a feature class count too, even without
                ' atMXD.
                Return FindAll(Function(qry) qry.State(EnumState.atMXD) Or qry.State(EnumState.FClassExists))
            End Get
        End Property

        Public ReadOnly Property DistinctProjects As IEnumerable(Of GeODinQuery)
            Get
                ' One query per project: Distinct keeps the first query of each PrjID.
                Return Me.Distinct(New PrjEqualityComparer)
            End Get
        End Property

#End Region

#Region "Methoden"

        Public Function ExistsComQryWithFClass(ByVal PrjID As String) As Boolean
            Return FindIndex(Function(qry) qry.PrjID = PrjID AndAlso qry.IsComBased AndAlso qry.State(EnumState.FClassExists)) > -1
        End Function
        Public Function ExistsComQryWithFClass(ByVal PrjID As String, ByVal QryClass As GeODinQuery.EnumDesc) As Boolean
            ' Only the class bits of QryClass are used: MesNode (&H204) becomes &H200 and matches
            ' any Mes kind with a class.
            QryClass = (QryClass And EnumDesc.ClsMask)
            Return FindIndex(Function(qry) qry.PrjID = PrjID AndAlso qry.IsComBased AndAlso qry.State(EnumState.FClassExists) AndAlso ((qry.QryDesc And QryClass) > 0)) > -1
        End Function

        ''' <summary>
        ''' Add or Replace (for now)
        ''' </summary>
        ''' <param name="aPrjID"></param>
        ''' <param name="aDesc"></param>
        ''' <param name="aID"></param>
        ''' <param name="aName"></param>
        ''' <param name="aOwner"></param>
        ''' <remarks></remarks>
        Public Sub update(ByRef aDatabase As GeODinDatabase, aPrjID As String, aPrjName As String, aDesc As String, aID As Long, aName As String, Optional aOwner As String = "")
            'Does the query exist?
            Dim NewQuery As New GeODinQuery(aDatabase, aPrjID, aPrjName, aDesc, aID, aName, aOwner)
            ' IndexOf compares through IEquatable.Equals, so a match means the same project, kind
            ' and Name or Desc, not the same ID.
            Dim index As Long = IndexOf(NewQuery)
            If index = -1 Then
                Add(NewQuery)
            Else
                ' An existing query keeps its GUID, class and layers and only takes over the
                ' identity fields.
                Item(CInt(index)).update(NewQuery)
            End If
        End Sub

        Public Function findQry(ByVal aPrjID As String, ByVal aDesc As EnumDesc) As List(Of GeODinQuery)
            Return FindAll(Function(p) p._PrjID = aPrjID And p._QryDesc = aDesc)
        End Function

        Public Function findQryWihtFClasses() As List(Of GeODinQuery)
            ' A non-zero masked state counts as True.
            Return FindAll(Function(qry) qry._State And EnumState.FClassExists)
        End Function

        Public Function findSqlQryWihtFClasses() As List(Of GeODinQuery)
            Return FindAll(Function(qry) qry.State(EnumState.FClassExists) And Not qry.IsComBased)
        End Function

        Public Function findComQryWihtFClasses() As List(Of GeODinQuery)
            Return FindAll(Function(qry) qry.State(EnumState.FClassExists) And qry.IsComBased)
        End Function

        Public Function findComQryWihtFClasses(ByVal aPrjID As String) As List(Of GeODinQuery)
            Return FindAll(Function(qry) (qry._PrjID = aPrjID) AndAlso qry.IsComBased AndAlso qry.State(EnumState.FClassExists))
        End Function
        ''' <summary>
        ''' Alle Qry mit gültiger FeatureClass und aPrjID
        ''' </summary>
        Public Function findQryWihtFClasses(ByVal aPrjID As String) As List(Of GeODinQuery)
            Return FindAll(Function(qry) (qry._State And EnumState.FClassExists) And (qry._PrjID = aPrjID))
        End Function

        ''' <summary>
        ''' Alle Qry mit gültiger FeatureClass und aPrjID
        ''' </summary>
        Public Function findQryWihtFClasses(ByVal aPrjID As String, ByVal aQryDesc As EnumDesc) As List(Of GeODinQuery)
            ' As in ExistsComQryWithFClass, only the class bits of the kind are compared.
            aQryDesc = (aQryDesc And EnumDesc.ClsMask)
            Return FindAll(Function(qry) qry.PrjID = aPrjID AndAlso qry.State(EnumState.FClassExists) AndAlso ((qry.QryDesc And aQryDesc) > 0))
        End Function

        Public Function findQryWihtCurrentExtent() As List(Of GeODinQuery)
            Return FindAll(Function(qry) (qry._State And EnumState.FClassExists) AndAlso qry.QryExtent = oxModul.geodinQueryExtentType.CurrentExtent)
        End Function

        Public Function findQryWihtCurrentExtent(ByVal aPrjID As String) As List(Of GeODinQuery)
            Return FindAll(Function(qry) (qry._PrjID = aPrjID) AndAlso
                                   (qry._State And EnumState.FClassExists) AndAlso
                                    qry.QryExtent = oxModul.geodinQueryExtentType.CurrentExtent)
        End Function
        Public Function findQryWihtCurrentExtent(ByVal aPrjID As String, ByVal aDesc As EnumDesc) As List(Of GeODinQuery)
            ' A pure class value such as LocClass (&H100) matches every kind of that class, while
            ' a full kind such as LocNode (&H104) must match exactly.
            If (aDesc And EnumDesc.ClsMask) = aDesc Then
                Return FindAll(Function(qry) (qry._PrjID = aPrjID) AndAlso
                                       ((qry._QryDesc And aDesc) = aDesc) AndAlso
                                       (qry._State And EnumState.FClassExists) AndAlso
                                        qry.QryExtent = oxModul.geodinQueryExtentType.CurrentExtent)
            Else
                Return FindAll(Function(qry) (qry._PrjID = aPrjID) AndAlso
                                            qry._QryDesc = aDesc AndAlso
                                            (qry._State And EnumState.FClassExists) AndAlso
                                            qry.QryExtent = oxModul.geodinQueryExtentType.CurrentExtent)

            End If

        End Function


        Public Function newXtnQeryID() As Integer
            ' Example: XtnQuery IDs 2 and 5 give 6; other kinds count as 0, so a list without
            ' XtnQuery gives 1.
            Return CInt(1 + Me.Max(Function(qry) IIf(qry._QryDesc = EnumDesc.XtnQuery, qry._ID, 0)))
        End Function
        ''' <summary>
        ''' Forwards the toggle only to node queries, the only ones whose state depends on the
        ''' connection.
        ''' </summary>
        Friend Sub OnGeODinCnnToggeld(ProgState As GeODin.enumProgState)
            For Each Qry In FindAll(Function(q) q.IsComBased)
                Qry.OnGeODinCnnToggeld(ProgState)
            Next
        End Sub
        Public Sub RemoveQryAtMXD()
            ' FindAll takes a snapshot first, because Remove deletes queries from this list during
            ' the loop.
            For Each Qry In FindAll(Function(q) q._State And EnumState.atMXD)
                Qry.Remove()
            Next
        End Sub

        ''' <summary>
        ''' Only references are dropped; the datasets stay in the workspace.
        ''' </summary>
        Public Sub FClassesDrop()
            For Each Qry In Me
                Call Qry.FClassDrop()
            Next
        End Sub

        ''' <summary>
        ''' ACHTUNG! Bisher Empfehlung: FClassViews bei Projelt-Offline schalten
        ''' (Nutzt gespeicherte Daten - andernfalls Null !!!
        ''' </summary>
        Public Sub ReplaceFClasses()
            Dim ErrMessages = ""

            For Each Qry In FindAll(Function(q) q._State And EnumState.FClassExists)
                Dim rm = Qry._aoFClass
                Qry._aoFClass = Nothing
                Try
                    Qry.FClassUpdate()
                Catch ex As GoQueryUpdateException
                    ' Geometry warnings are collected and thrown as one exception after all
                    ' queries are done; exceptions of other types end the loop.
                    ErrMessages = String.Format("{0}{1}{2}", ErrMessages, vbCrLf, ex.Message)
                End Try
                For Each lyr In Qry.MapLyrRefCollection
                    Call lyr.SetDataSource(Qry._aoFClass)
                Next

            Next

            If Not String.IsNullOrEmpty(ErrMessages) Then Throw New GoQueryUpdateException(ErrMessages.Trim(New Char() {vbCr}))
        End Sub

        ''' <summary>
        ''' Fehlende Feldnamen (werden aus Eigenschaften abgeleitet) FSAR (msg!!!)
        ''' </summary>
        Public Sub RefreshFClasses()
            ' Reloads the rows of every query with a class without rebuilding fields for SQL
            ' queries (False), which also suppresses the geometry warnings there; update
            ' exceptions are collected into one.
            Dim ExistingFClasses = FindAll(Function(qry) qry._State And EnumState.FClassExists)

            Dim ErrMessages = ""
            For Each Qry In ExistingFClasses
                Try
                    Qry.FClassUpdate(False)
                Catch ex As GoQueryUpdateException
                    ErrMessages = String.Format("{0}{1}{2}", ErrMessages, vbCrLf, ex.Message)
                End Try
            Next
            If Not String.IsNullOrEmpty(ErrMessages) Then Throw New GoQueryUpdateException(ErrMessages.Trim(New Char() {vbCr}))
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Compares queries by PrjID only, for DistinctProjects.
    ''' </summary>
    Private Class PrjEqualityComparer
        Implements IEqualityComparer(Of GeODinQuery)

        Public Overloads Function Equals(x As GeODinQuery, y As GeODinQuery) As Boolean Implements IEqualityComparer(Of GeODinQuery).Equals
            If x.PrjID = y.PrjID Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overloads Function GetHashCode(obj As GeODinQuery) As Integer Implements IEqualityComparer(Of GeODinQuery).GetHashCode
            Return obj.PrjID.GetHashCode
        End Function
    End Class

    ''' <summary>
    ''' One layer in one map, tied to a query either by the query's own lookup or by the GUID read
    ''' from its extension properties.
    ''' </summary>
    Public Class MapLyrReference
        Private _QryUID As String
        Private _Map As IMap
        Private _Lyr As ILayer2

        Public ReadOnly Property Map As IMap
            Get
                Return _Map
            End Get
        End Property

        Public ReadOnly Property Layer As ILayer2
            Get
                Return _Lyr
            End Get
        End Property
        Public ReadOnly Property QryUID As String
            Get
                Return _QryUID
            End Get
        End Property

        Public ReadOnly Property FeatureLayer As IFeatureLayer2
            Get
                Return CType(_Lyr, IFeatureLayer2)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                ' Example: 'Layers::Wells', with placeholders when map or layer is missing.
                Return String.Format("{0}::{1}", IIf(_Map Is Nothing, "<¿Map?>", _Map.Name),
                           IIf(_Lyr Is Nothing, "<¿Layer?>", _Lyr.Name))
            End Get
        End Property

        ''' <summary>
        ''' Returns the 'DBID' of the first extension carrying this extension's XtnID, or an empty
        ''' string when none has one.
        ''' </summary>
        Public Function DB_ID() As String
            Dim DbId = ""
            Dim XtnID As String = GeODinBase.Item.ExtensionUID.Value.ToString
            Dim XPropertys As IPropertySet2
            With CType(_Lyr, ILayerExtensions)
                For XtnIdx = 0 To .ExtensionCount - 1
                    Try
                        XPropertys = CType(.Extension(XtnIdx), IPropertySet2)

                        If XPropertys.GetProperty("XtnID") = XtnID Then
                            Try
                                DbId = CType(XPropertys.GetProperty("DBID"), String)
                            Catch ex1 As Exception
                                DbId = ""
                            End Try
                            Exit For
                        End If
                    Catch

                    End Try
                Next
            End With
            Return DbId
        End Function
        Public Sub New(ByRef aMap As IMap, ByRef aLayer As ILayer2)
            _Map = aMap
            _Lyr = aLayer
            _QryUID = ""
        End Sub
        Public Sub New(ByRef aMap As IMap, ByRef aLayer As ILayer2, ByVal QryUID As String)
            _Map = aMap
            _Lyr = aLayer
            _QryUID = QryUID
        End Sub
        ''' <summary>
        ''' After deletion, map and layer are cleared, so a second call only logs.
        ''' </summary>
        Public Sub DeleteLayer()
            Dim LyrName = Name
            If Not Map Is Nothing Then
                Call Map.DeleteLayer(Layer)
                _Map = Nothing
                _Lyr = Nothing

                GeODinModule.gGeODin.Log.Information(String.Format("{0} wurde gelöscht", LyrName))
            Else
                GeODinModule.gGeODin.Log.Information(String.Format("{0} konnte nicht gelöscht werden", LyrName))
            End If
        End Sub
        ''' <summary>
        ''' A new class replaces the layer's source and fires the map's change event. Nothing
        ''' empties a layer that has a class, without an event. Without a map nothing happens.
        ''' </summary>
        Public Sub SetDataSource(Optional ByRef newFeatureClass As IFeatureClass = Nothing)
            If Map IsNot Nothing Then
                With CType(_Map, IMapAdmin2)
                    Dim FeatureLayer = CType(_Lyr, IFeatureLayer)
                    Dim OldFeatureClass = FeatureLayer.FeatureClass

                    ' Replace the data source and locate later...
                    If newFeatureClass IsNot Nothing Then
                        FeatureLayer.FeatureClass = newFeatureClass
                        .FireChangeFeatureClass(OldFeatureClass, newFeatureClass)
                    Else
                        If FeatureLayer.FeatureClass IsNot Nothing Then
                            FeatureLayer.FeatureClass = newFeatureClass
                        End If
                    End If
                End With
            End If
        End Sub

        Public Sub ClearSelection()
            CType(_Lyr, IFeatureSelection).Clear()
        End Sub
        ''' <summary>
        ''' Removes only the first extension whose XtnID and GUID match this reference.
        ''' </summary>
        Public Sub RemoveLayerExtension()
            Dim XtnID As String = GeODinBase.Item.ExtensionUID.Value.ToString
            Dim XPropertys As IPropertySet2
            With CType(_Lyr, ILayerExtensions)
                For XtnIdx = 0 To .ExtensionCount - 1
                    Try
                        XPropertys = CType(.Extension(XtnIdx), IPropertySet2)

                        If XPropertys.GetProperty("XtnID") = XtnID And
                               XPropertys.GetProperty("GUID") = QryUID Then
                            .RemoveExtension(XtnIdx)
                            Exit For
                        End If
                    Catch

                    End Try
                Next
            End With
        End Sub

        ''' <summary>
        ''' Lists every layer in every map of the document that carries an extension with this
        ''' extension's XtnID, tagging each with the GUID read from that extension.
        ''' </summary>
        Public Shared Function [Collection]() As List(Of MapLyrReference)
            Dim Coll As List(Of MapLyrReference) = New List(Of MapLyrReference)

            Dim GUID As String
            Dim XtnID As String
            Dim Document As IMxDocument
            Dim FeatureToolLyr As IEnumLayer
            Dim Lyr2 As ILayer2
            Dim GeodinXE As ILayerExtensions
            Dim XPropertys As IPropertySet2

            Dim LyrUID As New UID
            LyrUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"

            XtnID = GeODinBase.Item.ExtensionUID.Value.ToString
            Document = DirectCast(GeODinModule.gGeODin.Application.Document, IMxDocument)
            For i = 0 To Document.Maps.Count - 1
                If Document.Maps.Item(i).LayerCount > 0 Then
                    FeatureToolLyr = Document.Maps.Item(i).Layers(LyrUID, True)
                    Lyr2 = CType(FeatureToolLyr.Next, ILayer2)
                    While Lyr2 IsNot Nothing
                        GeodinXE = CType(Lyr2, ILayerExtensions)

                        ' Look for Fwd properties in layer extensions
                        For XtnIdx = 0 To GeodinXE.ExtensionCount - 1
                            Try
                                XPropertys = CType(GeodinXE.Extension(XtnIdx), IPropertySet2)

                                If XPropertys.GetProperty("XtnID") = XtnID Then
                                    GUID = CStr(XPropertys.GetProperty("GUID"))
                                    Coll.Add(New MapLyrReference(Document.Maps.Item(i), Lyr2, GUID))
                                End If
                            Catch

                            End Try
                        Next
                        Lyr2 = CType(FeatureToolLyr.Next, ILayer2)
                    End While
                End If
            Next
            Return Coll
        End Function

        Public Shared Function [Collection](ByVal QryUID As String) As List(Of MapLyrReference)
            ' Filters the full list down to one query's layers.
            Return [Collection]().FindAll(Function(MLR) MLR.QryUID = QryUID)
        End Function
    End Class
#End Region

End Class
