Imports Drametix.GeODinXtn.Data
Imports Newtonsoft.Json
Imports Xunit

''' <summary>
''' The helper library's job as the extension uses it: a GeoJSON text from GeODin becomes rows.
''' </summary>
Public Class GeoJSONDataTests

    ''' <summary>
    ''' Two point features. The first has three coordinates and a numeric DEPTH; the second has two
    ''' coordinates and DEPTH "n/a".
    ''' </summary>
    Private Const Collection As String = "{""type"":""FeatureCollection"",""features"":[" &
        "{""type"":""Feature"",""id"":""1"",""geometry"":{""type"":""Point"",""coordinates"":[3500100.5,5700200.25,12.5]},""properties"":{""SHORTNAME"":""B1"",""DEPTH"":12.5}}," &
        "{""type"":""Feature"",""id"":""2"",""geometry"":{""type"":""Point"",""coordinates"":[3500300,5700400]},""properties"":{""SHORTNAME"":""B12"",""DEPTH"":""n/a""}}]}"

    ''' <summary>
    ''' Parses the text and returns its point rows as a list of GeoJSONRow.
    ''' </summary>
    Private Function RowsOf(json As String) As List(Of GeoJSONRow)
        Dim Data As New GeoJSONData(json)
        Return Data.Rows(GeoJSONGeometryType.Point).IRows().Cast(Of GeoJSONRow).ToList
    End Function

    <Fact>
    Public Sub FeatureCollectionBecomesPointRowsWithValuesAndColumns()
        Dim Data As New GeoJSONData(Collection)
        ' GeometryCount returns a Long, so the expected values are written as Long literals.
        Assert.Equal(2L, Data.GeometryCount(GeoJSONGeometryType.Point))
        Assert.Equal(0L, Data.GeometryCount(GeoJSONGeometryType.Polygon))
        Dim Rows = Data.Rows(GeoJSONGeometryType.Point)
        Assert.Equal(2, Rows.Count)
        Dim First As GeoJSONRow = Rows.IRows().First()
        Assert.Equal("1", First.Id)
        Assert.Equal("B1", First.Value("SHORTNAME"))
        ' An unknown column returns DBNull.Value instead of throwing.
        Assert.Equal(DBNull.Value, First.Value("NOSUCHCOLUMN"))
        Dim Columns = First.Columns()
        ' Columns come in the order of the first feature's properties.
        Assert.Equal({"SHORTNAME", "DEPTH"}, Columns.Select(Function(C) C.Name).ToArray)
        Assert.Equal(2, Columns(0).Length)
        Assert.Equal(8, Columns(1).Length)
        Assert.Equal(0, Data.Rows(GeoJSONGeometryType.Polygon).Count)
    End Sub

    <Fact>
    Public Sub ParseDoubleReadsShapeAliasesAndFallsBackByItsRules()
        Dim Rows = RowsOf(Collection)
        Dim ParseError As Boolean = False
        ' The Shape aliases read the coordinates: X, Y and Z in turn.
        Assert.Equal(3500100.5, Rows(0).ParseDouble(ColumnAlias.Shape_X, Double.NaN, ParseError))
        Assert.Equal(5700200.25, Rows(0).ParseDouble(ColumnAlias.Shape_Y, Double.NaN, ParseError))
        Assert.Equal(12.5, Rows(0).ParseDouble(ColumnAlias.Shape_Z, Double.NaN, ParseError))
        Assert.Equal(12.5, Rows(0).ParseDouble("DEPTH", Double.NaN, ParseError))
        Assert.False(ParseError)
        ' A default is returned without flagging; NaN as default flags the error and keeps it set.
        Assert.Equal(-1.0, Rows(1).ParseDouble("DEPTH", -1.0, ParseError))
        Assert.False(ParseError)
        ' With NaN as default, a missing column sets ParseError.
        Assert.True(Double.IsNaN(Rows(1).ParseDouble("MISSING", Double.NaN, ParseError)))
        Assert.True(ParseError)
        ' A later successful parse does not clear the flag; it stays True.
        Assert.Equal(5700400.0, Rows(1).ParseDouble(ColumnAlias.Shape_Y, Double.NaN, ParseError))
        Assert.True(ParseError)
        ' An empty column name throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() Rows(0).ParseDouble("", 0, ParseError))
    End Sub

    <Fact>
    Public Sub PointIntersectIsInclusiveOnItsBounds()
        Dim Row = RowsOf(Collection)(1)
        ' A box shrunk to the point itself still contains it, because the bounds are inclusive.
        Assert.True(Row.Point_Intersect(3500300, 5700400, 3500300, 5700400))
        Assert.True(Row.Point_Intersect(3500000, 5700000, 3500300, 5700500))
        ' Max X 3500299.9 lies just below the point's X of 3500300, so the point is outside.
        Assert.False(Row.Point_Intersect(3500000, 5700000, 3500299.9, 5700500))
        ' Min Y 5700400.1 lies above the point's Y of 5700400.
        Assert.False(Row.Point_Intersect(3500000, 5700400.1, 3500400, 5700500))
    End Sub

    <Fact>
    Public Sub BadTextsAreRefusedWithTheCodesOwnErrors()
        ' An empty text throws ArgumentException. Text without a type, or with an unknown type,
        ' throws JsonReaderException.
        Assert.Throws(Of ArgumentException)(Function() New GeoJSONData(""))
        Assert.Throws(Of JsonReaderException)(Function() New GeoJSONData("{""features"":[]}"))
        Assert.Throws(Of JsonReaderException)(Function() New GeoJSONData("{""type"":""Circle""}"))
        ' Each geometry type other than Point is refused, whether it stands alone or, as below,
        ' inside a Feature.
        For Each Unsupported In {"MultiPoint", "LineString", "MultiLineString", "Polygon", "GeometryCollection", "MultiPolygon"}
            Assert.Throws(Of NotSupportedException)(Function() New GeoJSONData("{""type"":""" & Unsupported & """,""coordinates"":[]}"))
        Next
        Dim Line = "{""type"":""Feature"",""geometry"":{""type"":""LineString"",""coordinates"":[[1,2],[3,4]]},""properties"":{}}"
        Assert.Throws(Of NotSupportedException)(Function() New GeoJSONData(Line))
        ' A Point with a single coordinate is rejected.
        Assert.Throws(Of JsonReaderException)(Function() New GeoJSONData("{""type"":""Point"",""coordinates"":[1]}"))
    End Sub

    <Fact>
    Public Sub BarePointIsOneRowWithoutProperties()
        ' The type name is accepted in lower case.
        Dim Data As New GeoJSONData("{""type"":""point"",""coordinates"":[7.25,51.5]}")
        Assert.Equal(1L, Data.GeometryCount(GeoJSONGeometryType.Point))
        Dim Row As GeoJSONRow = Data.Rows(GeoJSONGeometryType.Point).Rows().Single()
        Dim ParseError As Boolean
        Assert.Equal(7.25, Row.ParseDouble(ColumnAlias.Shape_X, Double.NaN, ParseError))
        ' A bare geometry has no properties, so its row has no columns.
        Assert.Empty(Row.Columns())
    End Sub

End Class
