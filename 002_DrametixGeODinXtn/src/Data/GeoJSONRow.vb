' Wraps a GeoJSON feature as a table row whose properties act as columns. Columns derives a column
' schema from the property values. Value and ParseDouble read single cells, and ParseDouble also
' reads the reserved X/Y/Z shape aliases from a Point geometry's coordinates. Point_Intersect
' builds on ParseDouble to test a point against a rectangle. The ShapePoint structure resolves
' which column names hold the shape coordinates, falling back to those aliases.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Drametix.GeODinXtn.GeoJSON.Geometry
Imports Drametix.GeODinXtn.GeoJSON.Feature
Imports Drametix.GeODinXtn.GeoJSON


Namespace Data
''' <summary>
''' Rows are built by GeoJSONRowCollection.CreateIRow, one per feature that matches the requested
''' geometry type.
''' </summary>
Public Class GeoJSONRow : Inherits Feature : Implements IRow

    ''' <summary>
    ''' A very general new Feature
    ''' </summary>
    ''' <param name="geometry"></param>
    ''' <param name="properties"></param>
    ''' <param name="id"></param>
    Public Sub New(geometry As IGeometryObject, Optional properties As Dictionary(Of String, Object) = Nothing, Optional id As String = Nothing)
        MyBase.New(geometry, properties, id)

    End Sub

    ''' <summary>
    ''' Overload for properties given as an arbitrary object rather than a dictionary; both
    ''' overloads pass straight to the Feature constructor.
    ''' </summary>
    Public Sub New(geometry As IGeometryObject, properties As Object, Optional id As String = Nothing)
        MyBase.New(geometry, properties, id)

    End Sub

    ''' <summary>
    ''' Creates a Collection of GeoJSONColumns
    ''' </summary>
    ''' <returns>
    ''' A collection of GeoJSON Columns
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function Columns() As List(Of GeoJSONColumn)
        Dim GeoColumns = New List(Of GeoJSONColumn)
        Dim Len As Integer
        Dim Key As String
        Dim Typ As String

        ' One column per property key, in the dictionary's enumeration order.
        For Each Key In Properties.Keys
            ' The type name is the runtime type of the current value, e.g. "System.Double" for
            ' 4.5.
            Typ = Properties(Key).GetType.ToString
            Select Case Typ
                Case "System.String"
                    ' The length is that of this row's value, e.g. "abc" gives 3, so other rows
                    ' can report different lengths for the same key.
                    Len = CType(Properties(Key), String).Length
                Case Else
                    ' Non-string values get a fixed length of 8.
                    Len = 8
            End Select
            GeoColumns.Add(New GeoJSONColumn(Key, Typ, Len))
        Next
        Return GeoColumns

    End Function
    ''' <summary>
    ''' Gets the value of a column in the Feature Data
    ''' </summary>
    ''' <param name="Name">
    '''  The name of the column
    ''' </param>
    ''' <returns>
    ''' The column value
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Function Value(Name As String) As Object Implements IRow.Value

        ' Missing columns yield DBNull.Value rather than Nothing, matching database-style row
        ' access.
        If Properties.Keys.Contains(Name) = True Then
            Return Properties(Name)
        Else
            Return DBNull.Value
        End If

    End Function

    ''' <summary>
    ''' Returns a column as Double: the shape aliases come from the geometry, other names from the
    ''' properties. On any failure inside the Try it returns DefaultValue, or returns NaN and sets
    ''' ParseError when DefaultValue is NaN. ParseError is only ever set, never cleared, so one flag
    ''' can collect failures across several calls.
    ''' </summary>
    Public Function ParseDouble(ColumnName As String, DefaultValue As Double, ByRef ParseError As Boolean) As Double
        ParseDouble = Double.NaN
        ' This check sits outside the Try, so a null or empty name throws to the caller instead of
        ' falling back to DefaultValue.
        If String.IsNullOrEmpty(ColumnName) Then Throw New ArgumentException("Column name can not be null or empty ", "ColumnName")
        Try
            Select Case ColumnName
                Case ColumnAlias.Shape_X, ColumnAlias.Shape_Y, ColumnAlias.Shape_Z ' return lat/lon/alt from GeoJSON geometry
                    Select Case Geometry.Type
                        Case GeoJSONObjectType.Point
                            Dim P As Point = CType(Geometry, Point)
                            ' X is longitude, Y latitude and Z altitude, following GeoJSON
                            ' coordinate order.
                            Dim Pos As GeographicPosition = CType(P.Coordinates, GeographicPosition)
                            If ColumnName = ColumnAlias.Shape_X Then Return Pos.Longitude
                            If ColumnName = ColumnAlias.Shape_Y Then Return Pos.Latitude
                            If ColumnName = ColumnAlias.Shape_Z Then Return CType(Pos.Altitude, Double)

                        Case Else
                            ' Non-point geometries throw here, and the Catch turns that into the
                            ' default-value path.
                            Throw New NotSupportedException(String.Format("{0} type is not currently supported.", Geometry.Type.ToString))
                    End Select
                Case Else ' return a value from the properties
                    ' A missing key or a value CDbl cannot convert lands in the Catch below.
                    Return CDbl(Properties.Item(ColumnName))
            End Select
        Catch ex As Exception
            If Double.IsNaN(DefaultValue) Then
                ParseDouble = Double.NaN
                ParseError = ParseError Or True
            Else
                ParseDouble = DefaultValue
            End If
        End Try

    End Function
    Public Function Point_Intersect(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double) As Boolean
        Dim ParseError As Boolean = False
        ' Both reads share one ParseError flag, so a failure on either coordinate rejects the
        ' point.
        Dim X = ParseDouble(ColumnAlias.Shape_X, Double.NaN, ParseError)
        Dim Y = ParseDouble(ColumnAlias.Shape_Y, Double.NaN, ParseError)
        If ParseError = True Then
            Return False
        Else
            ' Bounds are inclusive: with XMin 0, XMax 10, YMin 0 and YMax 10, a point at (10, 0)
            ' counts as inside.
            Return XMin <= X And X <= XMax And YMin <= Y And Y <= YMax
        End If
    End Function

#Region " Feature Geometry Mapping to GeoDin Shape Columns"
    ''' <summary>
    ''' Translates Geometry Properties into a Table Properties Definition Schema 
    ''' </summary>
    ''' <remarks></remarks>
    Protected Structure ShapePoint
        Public ColumnX1, ColumnY1, ColumnZ1 As String

        ''' <summary>
        ''' Starts from the alias names and overrides X, Y and Z with the entries under keys 11782,
        ''' 11270 and 10758 when present; a Nothing dictionary keeps all defaults.
        ''' </summary>
        Sub New(ByRef ShapeColumns As Dictionary(Of Integer, String))
            ColumnX1 = ColumnAlias.Shape_X : ColumnY1 = ColumnAlias.Shape_Y : ColumnZ1 = ColumnAlias.Shape_Z ' default values
            If ShapeColumns IsNot Nothing Then
                If ShapeColumns.ContainsKey(11782) = True Then ColumnX1 = ShapeColumns(11782)
                If ShapeColumns.ContainsKey(11270) = True Then ColumnY1 = ShapeColumns(11270)
                If ShapeColumns.ContainsKey(10758) = True Then ColumnZ1 = ShapeColumns(10758)
            End If
        End Sub
    End Structure

#End Region

End Class
End Namespace
