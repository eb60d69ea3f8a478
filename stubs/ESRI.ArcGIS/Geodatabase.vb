' Stands in for ArcObjects' namespace ESRI.ArcGIS.Geodatabase, written from this project's calls:
' fields and geometry definitions, the field checker, and an in-memory workspace whose feature
' classes store the features inserted and give them back to searches and selections.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

#Region "Enums"

    Public Enum esriDatasetType
        esriDTAny = 1
        esriDTFeatureDataset = 4
        esriDTFeatureClass = 5
        esriDTTable = 10
    End Enum

    Public Enum esriFeatureType
        esriFTSimple = 1
    End Enum

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeBlob = 8
    End Enum

    Public Enum esriFieldNameErrorType
        esriNoFieldError = 0
        esriSQLReservedWord = 1
        esriDuplicatedFieldName = 2
        esriInvalidCharacter = 3
        esriInvalidFieldNameLength = 4
    End Enum

#End Region

#Region "Fields"

    Public Interface IGeometryDef
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property HasZ As Boolean
        ReadOnly Property HasM As Boolean
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property GridCount As Integer
        ReadOnly Property GridSize(Index As Integer) As Double
    End Interface

    Public Interface IGeometryDefEdit
        Inherits IGeometryDef
        WriteOnly Property GeometryType_2 As esriGeometryType
        WriteOnly Property HasZ_2 As Boolean
        WriteOnly Property HasM_2 As Boolean
        WriteOnly Property SpatialReference_2 As ISpatialReference
        WriteOnly Property GridCount_2 As Integer
        WriteOnly Property GridSize_2(Index As Integer) As Double
    End Interface

    Public Class GeometryDef
        Implements IGeometryDefEdit

        Private m_geometryType As esriGeometryType = esriGeometryType.esriGeometryPoint
        Private m_hasZ As Boolean
        Private m_hasM As Boolean
        Private m_spatialReference As ISpatialReference
        Private m_gridSizes As New List(Of Double)

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometryDef.GeometryType
            Get
                Return m_geometryType
            End Get
        End Property

        Public ReadOnly Property HasZ As Boolean Implements IGeometryDef.HasZ
            Get
                Return m_hasZ
            End Get
        End Property

        Public ReadOnly Property HasM As Boolean Implements IGeometryDef.HasM
            Get
                Return m_hasM
            End Get
        End Property

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeometryDef.SpatialReference
            Get
                Return m_spatialReference
            End Get
        End Property

        Public ReadOnly Property GridCount As Integer Implements IGeometryDef.GridCount
            Get
                Return m_gridSizes.Count
            End Get
        End Property

        Public ReadOnly Property GridSize(Index As Integer) As Double Implements IGeometryDef.GridSize
            Get
                Return m_gridSizes(Index)
            End Get
        End Property

        Public WriteOnly Property GeometryType_2 As esriGeometryType Implements IGeometryDefEdit.GeometryType_2
            Set(value As esriGeometryType)
                m_geometryType = value
            End Set
        End Property

        Public WriteOnly Property HasZ_2 As Boolean Implements IGeometryDefEdit.HasZ_2
            Set(value As Boolean)
                m_hasZ = value
            End Set
        End Property

        Public WriteOnly Property HasM_2 As Boolean Implements IGeometryDefEdit.HasM_2
            Set(value As Boolean)
                m_hasM = value
            End Set
        End Property

        Public WriteOnly Property SpatialReference_2 As ISpatialReference Implements IGeometryDefEdit.SpatialReference_2
            Set(value As ISpatialReference)
                m_spatialReference = value
            End Set
        End Property

        Public WriteOnly Property GridCount_2 As Integer Implements IGeometryDefEdit.GridCount_2
            Set(value As Integer)
                While m_gridSizes.Count < value
                    m_gridSizes.Add(0)
                End While
                While m_gridSizes.Count > value
                    m_gridSizes.RemoveAt(m_gridSizes.Count - 1)
                End While
            End Set
        End Property

        Public WriteOnly Property GridSize_2(Index As Integer) As Double Implements IGeometryDefEdit.GridSize_2
            Set(value As Double)
                m_gridSizes(Index) = value
            End Set
        End Property
    End Class

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property AliasName As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property GeometryDef As IGeometryDef
    End Interface

    Public Interface IField2
        Inherits IField
    End Interface

    Public Interface IFieldEdit
        Inherits IField
        WriteOnly Property Name_2 As String
        WriteOnly Property AliasName_2 As String
        WriteOnly Property Type_2 As esriFieldType
        WriteOnly Property Length_2 As Integer
        WriteOnly Property GeometryDef_2 As IGeometryDef
    End Interface

    Public Class Field
        Implements IFieldEdit, IField2, IClone

        Private m_name As String = ""
        Private m_aliasName As String
        Private m_type As esriFieldType = esriFieldType.esriFieldTypeString
        Private m_length As Integer
        Private m_geometryDef As IGeometryDef

        Public ReadOnly Property Name As String Implements IField.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property AliasName As String Implements IField.AliasName
            Get
                Return If(m_aliasName, m_name)
            End Get
        End Property

        Public ReadOnly Property Type As esriFieldType Implements IField.Type
            Get
                Return m_type
            End Get
        End Property

        Public ReadOnly Property Length As Integer Implements IField.Length
            Get
                Return m_length
            End Get
        End Property

        Public ReadOnly Property GeometryDef As IGeometryDef Implements IField.GeometryDef
            Get
                Return m_geometryDef
            End Get
        End Property

        Public WriteOnly Property Name_2 As String Implements IFieldEdit.Name_2
            Set(value As String)
                m_name = value
            End Set
        End Property

        Public WriteOnly Property AliasName_2 As String Implements IFieldEdit.AliasName_2
            Set(value As String)
                m_aliasName = value
            End Set
        End Property

        Public WriteOnly Property Type_2 As esriFieldType Implements IFieldEdit.Type_2
            Set(value As esriFieldType)
                m_type = value
            End Set
        End Property

        Public WriteOnly Property Length_2 As Integer Implements IFieldEdit.Length_2
            Set(value As Integer)
                m_length = value
            End Set
        End Property

        Public WriteOnly Property GeometryDef_2 As IGeometryDef Implements IFieldEdit.GeometryDef_2
            Set(value As IGeometryDef)
                m_geometryDef = value
            End Set
        End Property

        Public Function Clone() As IClone Implements IClone.Clone
            Dim copy As New Field()
            copy.m_name = m_name : copy.m_aliasName = m_aliasName : copy.m_type = m_type
            copy.m_length = m_length : copy.m_geometryDef = m_geometryDef
            Return copy
        End Function

        Public Sub Assign(src As IClone) Implements IClone.Assign
            Dim other As Field = CType(src, Field)
            m_name = other.m_name : m_aliasName = other.m_aliasName : m_type = other.m_type
            m_length = other.m_length : m_geometryDef = other.m_geometryDef
        End Sub

        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim f As IField = TryCast(other, IField)
            Return f IsNot Nothing AndAlso String.Equals(f.Name, m_name, StringComparison.OrdinalIgnoreCase) AndAlso f.Type = m_type
        End Function

        Public Function IsIdentical(other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function
    End Class

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(Index As Integer) As IField
        Function FindField(Name As String) As Integer
    End Interface

    Public Interface IFields2
        Inherits IFields
    End Interface

    Public Interface IFieldsEdit
        Inherits IFields
        Sub AddField(Field As IField)
        Sub DeleteField(Field As IField)
    End Interface

    Public Class Fields
        Implements IFieldsEdit, IFields2

        Private ReadOnly m_fields As New List(Of IField)

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return m_fields.Count
            End Get
        End Property

        Public ReadOnly Property Field(Index As Integer) As IField Implements IFields.Field
            Get
                Return m_fields(Index)
            End Get
        End Property

        Public Function FindField(Name As String) As Integer Implements IFields.FindField
            For i As Integer = 0 To m_fields.Count - 1
                If String.Equals(m_fields(i).Name, Name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Public Sub AddField(Field As IField) Implements IFieldsEdit.AddField
            m_fields.Add(Field)
        End Sub

        Public Sub DeleteField(Field As IField) Implements IFieldsEdit.DeleteField
            Dim i As Integer = FindField(Field.Name)
            If i >= 0 Then m_fields.RemoveAt(i)
        End Sub
    End Class

    Public Interface IFieldError
        ReadOnly Property FieldError As esriFieldNameErrorType
        ReadOnly Property FieldIndex As Integer
    End Interface

    Public Interface IEnumFieldError
        Function [Next]() As IFieldError
        Sub Reset()
    End Interface

    Public Class FieldError
        Implements IFieldError

        Private ReadOnly m_error As esriFieldNameErrorType
        Private ReadOnly m_index As Integer

        Public Sub New(fieldError As esriFieldNameErrorType, fieldIndex As Integer)
            m_error = fieldError
            m_index = fieldIndex
        End Sub

        Public ReadOnly Property FieldError As esriFieldNameErrorType Implements IFieldError.FieldError
            Get
                Return m_error
            End Get
        End Property

        Public ReadOnly Property FieldIndex As Integer Implements IFieldError.FieldIndex
            Get
                Return m_index
            End Get
        End Property
    End Class

    Public Class EnumFieldError
        Implements IEnumFieldError

        Private ReadOnly m_errors As New List(Of IFieldError)
        Private m_position As Integer

        Public Sub Add(item As IFieldError)
            m_errors.Add(item)
        End Sub

        Public Function [Next]() As IFieldError Implements IEnumFieldError.Next
            If m_position >= m_errors.Count Then Return Nothing
            m_position += 1
            Return m_errors(m_position - 1)
        End Function

        Public Sub Reset() Implements IEnumFieldError.Reset
            m_position = 0
        End Sub
    End Class

    Public Interface IFieldChecker
        Property ValidateWorkspace As IWorkspace
        Sub Validate(Fields As IFields, ByRef [Error] As IEnumFieldError, ByRef FixedFields As IFields)
    End Interface

    ''' <summary>Checks field names: characters other than letters, digits and underscore become
    ''' underscores, a leading digit gets an underscore before it, names longer than 64 are cut,
    ''' and duplicates get a number. Each change is reported as a field error (Nothing if none).</summary>
    Public Class FieldChecker
        Implements IFieldChecker

        Private Const MaxNameLength As Integer = 64

        Public Property ValidateWorkspace As IWorkspace Implements IFieldChecker.ValidateWorkspace

        ''' <summary>
        ''' ValidateWorkspace is never read here, so every workspace gets the same rules: a fixed
        ''' 64-character limit, and no check against SQL reserved words, so esriSQLReservedWord is
        ''' never reported. In ArcObjects the checker takes its reserved words, invalid characters
        ''' and name length limit from the validate workspace.
        ''' </summary>
        Public Sub Validate(Fields As IFields, ByRef [Error] As IEnumFieldError, ByRef FixedFields As IFields) Implements IFieldChecker.Validate
            Dim errors As New EnumFieldError()
            Dim hasErrors As Boolean = False
            Dim result As New Fields()
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To Fields.FieldCount - 1
                Dim original As IField = Fields.Field(i)
                Dim name As String = original.Name
                Dim kind As esriFieldNameErrorType = esriFieldNameErrorType.esriNoFieldError
                Dim cleaned As New System.Text.StringBuilder()
                For Each c As Char In name
                    cleaned.Append(If(Char.IsLetterOrDigit(c) OrElse c = "_"c, c, "_"c))
                Next
                If cleaned.ToString() <> name Then kind = esriFieldNameErrorType.esriInvalidCharacter
                If cleaned.Length > 0 AndAlso Char.IsDigit(cleaned(0)) Then
                    cleaned.Insert(0, "_"c)
                    kind = esriFieldNameErrorType.esriInvalidCharacter
                End If
                If cleaned.Length > MaxNameLength Then
                    cleaned.Length = MaxNameLength
                    kind = esriFieldNameErrorType.esriInvalidFieldNameLength
                End If
                Dim candidate As String = cleaned.ToString()
                Dim n As Integer = 1
                While used.Contains(candidate)
                    candidate = cleaned.ToString() & "_" & n
                    n += 1
                    kind = esriFieldNameErrorType.esriDuplicatedFieldName
                End While
                used.Add(candidate)
                If kind = esriFieldNameErrorType.esriNoFieldError Then
                    result.AddField(original)
                Else
                    hasErrors = True
                    errors.Add(New FieldError(kind, i))
                    Dim copy As Field = CType(CType(original, IClone).Clone(), Field)
                    copy.Name_2 = candidate
                    result.AddField(copy)
                End If
            Next
            [Error] = If(hasErrors, errors, Nothing)
            FixedFields = result
        End Sub
    End Class

    Public Interface IObjectClassDescription
        ReadOnly Property RequiredFields As IFields
    End Interface

    Public Interface IFeatureClassDescription
        ReadOnly Property ShapeFieldName As String
    End Interface

    ''' <summary>The fields every feature class needs: OBJECTID and Shape (polygon, no spatial
    ''' reference), as ArcObjects gives them.</summary>
    Public Class FeatureClassDescription
        Implements IObjectClassDescription, IFeatureClassDescription

        Public ReadOnly Property RequiredFields As IFields Implements IObjectClassDescription.RequiredFields
            Get
                Dim result As New Fields()
                Dim oid As New Field()
                oid.Name_2 = "OBJECTID"
                oid.Type_2 = esriFieldType.esriFieldTypeOID
                result.AddField(oid)
                Dim geometryDef As New GeometryDef()
                geometryDef.GeometryType_2 = esriGeometryType.esriGeometryPolygon
                Dim shape As New Field()
                shape.Name_2 = ShapeFieldName
                shape.Type_2 = esriFieldType.esriFieldTypeGeometry
                shape.GeometryDef_2 = geometryDef
                result.AddField(shape)
                Return result
            End Get
        End Property

        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClassDescription.ShapeFieldName
            Get
                Return "Shape"
            End Get
        End Property
    End Class

#End Region

#Region "Rows and features"

    Public Interface IRowBuffer
        Property Value(Index As Integer) As Object
        ReadOnly Property Fields As IFields
    End Interface

    Public Interface IRow
        Inherits IRowBuffer
        ReadOnly Property OID As Integer
        ReadOnly Property HasOID As Boolean
        ReadOnly Property Table As ITable
        Sub Store()
        Sub Delete()
    End Interface

    Public Interface IObject
        Inherits IRow
    End Interface

    Public Interface IFeature
        Inherits IObject
        Property Shape As IGeometry
        ReadOnly Property Extent As IEnvelope
    End Interface

    Public Interface IFeatureBuffer
        Inherits IRowBuffer
        Property Shape As IGeometry
    End Interface

    ''' <summary>A row of a feature class: its values by field index; the shape is the value of
    ''' the shape field. Made unbound by CreateFeatureBuffer, bound when stored.</summary>
    Public Class Feature
        Implements IFeature, IFeatureBuffer

        Private ReadOnly m_class As FeatureClass
        Friend m_values As Object()
        Friend m_oid As Integer = -1

        Friend Sub New(featureClass As FeatureClass)
            m_class = featureClass
            m_values = New Object(featureClass.Fields.FieldCount - 1) {}
            For i As Integer = 0 To m_values.Length - 1
                m_values(i) = DBNull.Value
            Next
        End Sub

        Friend Sub EnsureFieldCount()
            If m_values.Length < m_class.Fields.FieldCount Then
                Dim old As Integer = m_values.Length
                ReDim Preserve m_values(m_class.Fields.FieldCount - 1)
                For i As Integer = old To m_values.Length - 1
                    m_values(i) = DBNull.Value
                Next
            End If
        End Sub

        Public Property Value(Index As Integer) As Object Implements IRowBuffer.Value
            Get
                If Index = m_class.OIDFieldIndex Then Return m_oid
                Return m_values(Index)
            End Get
            Set(value As Object)
                If Index = m_class.OIDFieldIndex Then Return
                m_values(Index) = If(value, DBNull.Value)
            End Set
        End Property

        Public ReadOnly Property Fields As IFields Implements IRowBuffer.Fields
            Get
                Return m_class.Fields
            End Get
        End Property

        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return m_oid
            End Get
        End Property

        Public ReadOnly Property HasOID As Boolean Implements IRow.HasOID
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Table As ITable Implements IRow.Table
            Get
                Return m_class
            End Get
        End Property

        Public Sub Store() Implements IRow.Store
            m_class.StoreFeature(Me)
        End Sub

        Public Sub Delete() Implements IRow.Delete
            m_class.DeleteFeature(m_oid)
        End Sub

        Public Property Shape As IGeometry Implements IFeature.Shape, IFeatureBuffer.Shape
            Get
                Dim i As Integer = m_class.ShapeFieldIndex
                If i < 0 Then Return Nothing
                Return TryCast(m_values(i), IGeometry)
            End Get
            Set(value As IGeometry)
                m_values(m_class.ShapeFieldIndex) = value
            End Set
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IFeature.Extent
            Get
                Return If(Shape Is Nothing, New Envelope(), Shape.Envelope)
            End Get
        End Property

        Friend Function Copy() As Feature
            Dim result As New Feature(m_class)
            result.m_values = CType(m_values.Clone(), Object())
            result.m_oid = m_oid
            Return result
        End Function
    End Class

    Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
        Function InsertFeature(buffer As IFeatureBuffer) As Object
        Sub Flush()
        ReadOnly Property Fields As IFields
        Function FindField(Name As String) As Integer
    End Interface

    ''' <summary>A search cursor walks a snapshot of features; an insert cursor adds copies of the
    ''' buffers it is given, on Flush when buffered.</summary>
    Public Class FeatureCursor
        Implements IFeatureCursor, ICursor

        Private ReadOnly m_class As FeatureClass
        Private ReadOnly m_features As List(Of Feature)
        Private ReadOnly m_buffered As Boolean
        Private ReadOnly m_pending As New List(Of Feature)
        Private m_position As Integer

        Friend Sub New(featureClass As FeatureClass, features As List(Of Feature), buffered As Boolean)
            m_class = featureClass
            m_features = features
            m_buffered = buffered
        End Sub

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            If m_features Is Nothing OrElse m_position >= m_features.Count Then Return Nothing
            m_position += 1
            Return m_features(m_position - 1)
        End Function

        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return NextFeature()
        End Function

        Public Function InsertFeature(buffer As IFeatureBuffer) As Object Implements IFeatureCursor.InsertFeature
            Dim row As Feature = CType(buffer, Feature).Copy()
            row.m_oid = m_class.NextOID()
            If m_buffered Then
                m_pending.Add(row)
            Else
                m_class.AddStored(row)
            End If
            Return row.m_oid
        End Function

        ''' <summary>
        ''' Buffered rows reach the feature class only through this call. If Flush is never called,
        ''' they stay in m_pending and are lost with the cursor. An ArcObjects insert cursor also
        ''' flushes what is left when it is released.
        ''' </summary>
        Public Sub Flush() Implements IFeatureCursor.Flush
            For Each row As Feature In m_pending
                m_class.AddStored(row)
            Next
            m_pending.Clear()
        End Sub

        Public ReadOnly Property Fields As IFields Implements IFeatureCursor.Fields
            Get
                Return m_class.Fields
            End Get
        End Property

        Public Function FindField(Name As String) As Integer Implements IFeatureCursor.FindField
            Return m_class.FindField(Name)
        End Function
    End Class

#End Region

#Region "Query filter"

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    ''' <summary>Holds a where clause; Matches evaluates it on a feature. The clause may join
    ''' comparisons (=, &lt;&gt;, &lt;, &gt;, &lt;=, &gt;=, LIKE, IS [NOT] NULL) of a field with a
    ''' number or a quoted string by AND and OR.</summary>
    Public Class QueryFilter
        Implements IQueryFilter

        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause

        Public Function Matches(row As IRow) As Boolean
            If String.IsNullOrWhiteSpace(WhereClause) Then Return True
            Return WhereEvaluator.Evaluate(WhereClause, row)
        End Function
    End Class

    Friend NotInheritable Class WhereEvaluator
        Private Sub New()
        End Sub

        Private Shared ReadOnly TokenPattern As New System.Text.RegularExpressions.Regex(
            "\s*(?:(?<str>'(?:[^']|'')*')|(?<num>-?\d+(?:\.\d+)?)|(?<op><>|<=|>=|=|<|>)|(?<par>[()])|(?<word>[A-Za-z_][A-Za-z0-9_.]*|""[^""]+""|\[[^\]]+\]))")

        ''' <summary>
        ''' Only the grammar in the class summary is understood: IN, BETWEEN, SQL functions and
        ''' arithmetic make this throw a COMException. An ArcObjects where clause goes to the data
        ''' source, which accepts all of these.
        ''' </summary>
        Public Shared Function Evaluate(clause As String, row As IRow) As Boolean
            Dim tokens As New List(Of String)
            Dim pos As Integer = 0
            While pos < clause.Length
                Dim m As System.Text.RegularExpressions.Match = TokenPattern.Match(clause, pos)
                If Not m.Success OrElse m.Index <> pos Then
                    If clause.Substring(pos).Trim() = "" Then Exit While
                    Throw New COMException("Unsupported where clause: " & clause)
                End If
                tokens.Add(m.Value.Trim())
                pos = m.Index + m.Length
            End While
            Dim index As Integer = 0
            Dim result As Boolean = ParseOr(tokens, index, row)
            If index <> tokens.Count Then Throw New COMException("Unsupported where clause: " & clause)
            Return result
        End Function

        Private Shared Function ParseOr(tokens As List(Of String), ByRef index As Integer, row As IRow) As Boolean
            Dim result As Boolean = ParseAnd(tokens, index, row)
            While index < tokens.Count AndAlso tokens(index).Equals("OR", StringComparison.OrdinalIgnoreCase)
                index += 1
                Dim right As Boolean = ParseAnd(tokens, index, row)
                result = result OrElse right
            End While
            Return result
        End Function

        Private Shared Function ParseAnd(tokens As List(Of String), ByRef index As Integer, row As IRow) As Boolean
            Dim result As Boolean = ParseTerm(tokens, index, row)
            While index < tokens.Count AndAlso tokens(index).Equals("AND", StringComparison.OrdinalIgnoreCase)
                index += 1
                Dim right As Boolean = ParseTerm(tokens, index, row)
                result = result AndAlso right
            End While
            Return result
        End Function

        Private Shared Function ParseTerm(tokens As List(Of String), ByRef index As Integer, row As IRow) As Boolean
            If tokens(index).Equals("NOT", StringComparison.OrdinalIgnoreCase) Then
                index += 1
                Return Not ParseTerm(tokens, index, row)
            End If
            If tokens(index) = "(" Then
                index += 1
                Dim inner As Boolean = ParseOr(tokens, index, row)
                index += 1 ' ")"
                Return inner
            End If
            Dim fieldName As String = tokens(index).Trim(""""c, "["c, "]"c)
            index += 1
            Dim fieldIndex As Integer = row.Fields.FindField(fieldName)
            If fieldIndex < 0 Then Throw New COMException("Field not found: " & fieldName)
            Dim value As Object = row.Value(fieldIndex)
            Dim op As String = tokens(index).ToUpperInvariant()
            index += 1
            If op = "IS" Then
                Dim negate As Boolean = tokens(index).Equals("NOT", StringComparison.OrdinalIgnoreCase)
                If negate Then index += 1
                index += 1 ' NULL
                Dim isNull As Boolean = value Is Nothing OrElse TypeOf value Is DBNull
                Return If(negate, Not isNull, isNull)
            End If
            Dim literal As String = tokens(index)
            index += 1
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return False
            If literal.StartsWith("'") Then
                Dim literalText As String = literal.Substring(1, literal.Length - 2).Replace("''", "'")
                Dim actual As String = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                If op = "LIKE" Then
                    Dim pattern As String = "^" & System.Text.RegularExpressions.Regex.Escape(literalText).Replace("%", ".*").Replace("_", ".") & "$"
                    Return System.Text.RegularExpressions.Regex.IsMatch(actual, pattern)
                End If
                Return Compare(String.CompareOrdinal(actual, literalText), op)
            End If
            Dim number As Double = Double.Parse(literal, Globalization.CultureInfo.InvariantCulture)
            Return Compare(Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture).CompareTo(number), op)
        End Function

        Private Shared Function Compare(order As Integer, op As String) As Boolean
            Select Case op
                Case "=" : Return order = 0
                Case "<>" : Return order <> 0
                Case "<" : Return order < 0
                Case ">" : Return order > 0
                Case "<=" : Return order <= 0
                Case ">=" : Return order >= 0
                Case Else : Throw New COMException("Unsupported operator: " & op)
            End Select
        End Function
    End Class

#End Region

#Region "Selection set"

    Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        Sub Add(OID As Integer)
        Sub Search(QueryFilter As IQueryFilter, Recycling As Boolean, ByRef Cursor As ICursor)
    End Interface

    ''' <summary>The ids of selected features of one feature class.</summary>
    Public Class SelectionSet
        Implements ISelectionSet

        Private ReadOnly m_class As IFeatureClass
        Private ReadOnly m_ids As New List(Of Integer)

        Public Sub New(featureClass As IFeatureClass)
            m_class = featureClass
        End Sub

        Public ReadOnly Property IDs As IList(Of Integer)
            Get
                Return m_ids.AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Return m_ids.Count
            End Get
        End Property

        Public Sub Add(OID As Integer) Implements ISelectionSet.Add
            If Not m_ids.Contains(OID) Then m_ids.Add(OID)
        End Sub

        Public Sub Remove(OID As Integer)
            m_ids.Remove(OID)
        End Sub

        ''' <summary>
        ''' Recycling is ignored here as in Search below, and the cursor hands out the stored
        ''' Feature objects themselves, not copies.
        ''' </summary>
        Public Sub Search(QueryFilter As IQueryFilter, Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            Dim fc As FeatureClass = CType(m_class, FeatureClass)
            Dim found As New List(Of Feature)
            For Each id As Integer In m_ids
                Dim f As Feature = fc.FindStored(id)
                If f IsNot Nothing AndAlso FeatureClass.FilterMatches(QueryFilter, f) Then found.Add(f)
            Next
            Cursor = New FeatureCursor(fc, found, False)
        End Sub
    End Class

#End Region

#Region "Datasets and workspaces"

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Workspace As IWorkspace
        Function CanDelete() As Boolean
        Sub Delete()
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property Extent As IEnvelope
    End Interface

    Public Interface IClass
        ReadOnly Property Fields As IFields
        ReadOnly Property OIDFieldName As String
        Function FindField(Name As String) As Integer
        Sub AddField(Field As IField)
        Sub DeleteField(Field As IField)
    End Interface

    Public Interface ITable
        Inherits IClass
        Sub DeleteSearchedRows(QueryFilter As IQueryFilter)
        Function RowCount(QueryFilter As IQueryFilter) As Integer
    End Interface

    Public Interface IObjectClass
        Inherits IClass
        ReadOnly Property AliasName As String
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property FeatureType As esriFeatureType
        Function CreateFeatureBuffer() As IFeatureBuffer
        Function Insert(useBuffering As Boolean) As IFeatureCursor
        Function Search(filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor
        Function FeatureCount(QueryFilter As IQueryFilter) As Integer
        Function GetFeature(ID As Integer) As IFeature
    End Interface

    Public Interface IFeatureClassManage
        Sub UpdateExtent()
    End Interface

    ''' <summary>A feature class kept in memory by its workspace.</summary>
    Public Class FeatureClass
        Implements IFeatureClass, ITable, IDataset, IGeoDataset, IFeatureClassManage

        Private ReadOnly m_workspace As Workspace
        Private ReadOnly m_name As String
        Private ReadOnly m_fields As Fields
        Private ReadOnly m_shapeFieldName As String
        Private ReadOnly m_featureType As esriFeatureType
        Private ReadOnly m_stored As New List(Of Feature)
        Private m_nextOID As Integer = 1
        Private m_extent As IEnvelope

        Friend Sub New(workspace As Workspace, name As String, fields As IFields, featureType As esriFeatureType, shapeFieldName As String)
            m_workspace = workspace
            m_name = name
            m_fields = New Fields()
            For i As Integer = 0 To fields.FieldCount - 1
                m_fields.AddField(fields.Field(i))
            Next
            m_featureType = featureType
            m_shapeFieldName = shapeFieldName
            UpdateExtent()
        End Sub

        Friend ReadOnly Property OIDFieldIndex As Integer
            Get
                For i As Integer = 0 To m_fields.FieldCount - 1
                    If m_fields.Field(i).Type = esriFieldType.esriFieldTypeOID Then Return i
                Next
                Return -1
            End Get
        End Property

        Friend ReadOnly Property ShapeFieldIndex As Integer
            Get
                Return m_fields.FindField(m_shapeFieldName)
            End Get
        End Property

        Friend Function NextOID() As Integer
            m_nextOID += 1
            Return m_nextOID - 1
        End Function

        Friend Sub AddStored(row As Feature)
            m_stored.Add(row)
        End Sub

        Friend Function FindStored(oid As Integer) As Feature
            Return m_stored.Find(Function(f) f.m_oid = oid)
        End Function

        ''' <summary>
        ''' Only an unbound buffer (m_oid still -1) is added and given an id. Storing a feature that
        ''' is already stored does nothing, because searches return the stored objects and every
        ''' change to their values already shows. In ArcObjects, edits to a searched feature persist
        ''' only when Store is called.
        ''' </summary>
        Friend Sub StoreFeature(row As Feature)
            If row.m_oid < 0 Then
                row.m_oid = NextOID()
                m_stored.Add(row)
            End If
        End Sub

        Friend Sub DeleteFeature(oid As Integer)
            m_stored.RemoveAll(Function(f) f.m_oid = oid)
        End Sub

        Friend Shared Function FilterMatches(filter As IQueryFilter, row As IRow) As Boolean
            If filter Is Nothing OrElse String.IsNullOrWhiteSpace(filter.WhereClause) Then Return True
            Return WhereEvaluator.Evaluate(filter.WhereClause, row)
        End Function

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return m_workspace
            End Get
        End Property

        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return m_workspace.HasFeatureClass(m_name)
        End Function

        Public Sub Delete() Implements IDataset.Delete
            m_workspace.RemoveFeatureClass(m_name)
        End Sub

        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return m_fields
            End Get
        End Property

        Public ReadOnly Property OIDFieldName As String Implements IClass.OIDFieldName
            Get
                Dim i As Integer = OIDFieldIndex
                Return If(i < 0, "", m_fields.Field(i).Name)
            End Get
        End Property

        Public Function FindField(Name As String) As Integer Implements IClass.FindField
            Return m_fields.FindField(Name)
        End Function

        Public Sub AddField(Field As IField) Implements IClass.AddField
            If m_fields.FindField(Field.Name) >= 0 Then Throw New COMException("Field " & Field.Name & " already exists.")
            m_fields.AddField(Field)
            For Each row As Feature In m_stored
                row.EnsureFieldCount()
            Next
        End Sub

        Public Sub DeleteField(Field As IField) Implements IClass.DeleteField
            Dim index As Integer = m_fields.FindField(Field.Name)
            If index < 0 Then Return
            m_fields.DeleteField(Field)
            For Each row As Feature In m_stored
                Dim values As New List(Of Object)(row.m_values)
                values.RemoveAt(index)
                row.m_values = values.ToArray()
            Next
        End Sub

        Public ReadOnly Property AliasName As String Implements IObjectClass.AliasName
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Return m_shapeFieldName
            End Get
        End Property

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Dim i As Integer = ShapeFieldIndex
                If i < 0 OrElse m_fields.Field(i).GeometryDef Is Nothing Then Return esriGeometryType.esriGeometryNull
                Return m_fields.Field(i).GeometryDef.GeometryType
            End Get
        End Property

        Public ReadOnly Property FeatureType As esriFeatureType Implements IFeatureClass.FeatureType
            Get
                Return m_featureType
            End Get
        End Property

        Public Function CreateFeatureBuffer() As IFeatureBuffer Implements IFeatureClass.CreateFeatureBuffer
            Return New Feature(Me)
        End Function

        Public Function Insert(useBuffering As Boolean) As IFeatureCursor Implements IFeatureClass.Insert
            Return New FeatureCursor(Me, Nothing, useBuffering)
        End Function

        ''' <summary>
        ''' Recycling is ignored: each NextFeature returns a separate object, namely the stored
        ''' feature itself. With recycling set to True, ArcObjects reuses one feature object for
        ''' every row, so a caller that keeps references behaves differently there.
        ''' </summary>
        Public Function Search(filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New FeatureCursor(Me, m_stored.FindAll(Function(f) FilterMatches(filter, f)), False)
        End Function

        Public Function FeatureCount(QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return m_stored.FindAll(Function(f) FilterMatches(QueryFilter, f)).Count
        End Function

        Public Function RowCount(QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return FeatureCount(QueryFilter)
        End Function

        Public Function GetFeature(ID As Integer) As IFeature Implements IFeatureClass.GetFeature
            Dim f As Feature = FindStored(ID)
            If f Is Nothing Then Throw New COMException("A feature with id " & ID & " does not exist.")
            Return f
        End Function

        Public Sub DeleteSearchedRows(QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            m_stored.RemoveAll(Function(f) FilterMatches(QueryFilter, f))
        End Sub

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Dim i As Integer = ShapeFieldIndex
                If i < 0 OrElse m_fields.Field(i).GeometryDef Is Nothing Then Return Nothing
                Return m_fields.Field(i).GeometryDef.SpatialReference
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return m_extent
            End Get
        End Property

        ''' <summary>Makes the extent the union of the stored shapes.</summary>
        Public Sub UpdateExtent() Implements IFeatureClassManage.UpdateExtent
            Dim env As New Envelope()
            env.SpatialReference = SpatialReference
            For Each row As Feature In m_stored
                Dim shape As IGeometry = row.Shape
                If shape IsNot Nothing AndAlso Not shape.IsEmpty Then env.Union(shape.Envelope)
            Next
            m_extent = env
        End Sub
    End Class

    Public Interface IWorkspace
        ReadOnly Property PathName As String
    End Interface

    Public Interface IWorkspace2
        Function NameExists(Type As esriDatasetType, Name As String) As Boolean
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenFeatureClass(Name As String) As IFeatureClass
        Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass
    End Interface

    Public Interface IFeatureDataset
        Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass
    End Interface

    ''' <summary>A workspace that keeps its feature classes in memory, by name (without case).</summary>
    Public Class Workspace
        Implements IWorkspace, IWorkspace2, IFeatureWorkspace

        Private ReadOnly m_pathName As String
        Private ReadOnly m_classes As New Dictionary(Of String, FeatureClass)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(pathName As String)
            m_pathName = pathName
        End Sub

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return m_pathName
            End Get
        End Property

        Friend Function HasFeatureClass(name As String) As Boolean
            Return m_classes.ContainsKey(name)
        End Function

        Friend Sub RemoveFeatureClass(name As String)
            m_classes.Remove(name)
        End Sub

        ''' <summary>
        ''' Type is ignored, so any name held by a feature class counts as existing for every
        ''' esriDatasetType asked about. ArcObjects checks the name only among datasets of the
        ''' requested type.
        ''' </summary>
        Public Function NameExists(Type As esriDatasetType, Name As String) As Boolean Implements IWorkspace2.NameExists
            Return m_classes.ContainsKey(Name)
        End Function

        Public Function OpenFeatureClass(Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim result As FeatureClass = Nothing
            If Not m_classes.TryGetValue(Name, result) Then Throw New COMException("Feature class " & Name & " not found in " & m_pathName & ".")
            Return result
        End Function

        ''' <summary>
        ''' CLSID, EXTCLSID and ConfigKeyword are accepted but not used. The only checks are for a
        ''' duplicate name and for a shape field that is missing from Fields. ArcObjects uses the
        ''' class ids to pick the behavior class and the keyword to pick storage settings.
        ''' </summary>
        Public Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            If m_classes.ContainsKey(Name) Then Throw New COMException("Feature class " & Name & " already exists in " & m_pathName & ".")
            If Fields.FindField(ShapeFieldName) < 0 Then Throw New COMException("Shape field " & ShapeFieldName & " is not among the fields.")
            Dim result As New FeatureClass(Me, Name, Fields, FeatureType, ShapeFieldName)
            m_classes.Add(Name, result)
            Return result
        End Function
    End Class

    Public Interface IWorkspaceFactory
        Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace
    End Interface

    Public Interface IWorkspaceFactory2
        Inherits IWorkspaceFactory
    End Interface

    Public Interface IScratchWorkspaceFactory
        Function CreateNewScratchWorkspace() As IWorkspace
        ReadOnly Property DefaultScratchWorkspace As IWorkspace
    End Interface

    Public Interface IScratchWorkspaceFactory2
        Inherits IScratchWorkspaceFactory
    End Interface

#End Region

End Namespace
