' Turns a parsed GeoJSON object into a list of IRow objects holding only the features of one
' geometry type. Both constructors end in InitializeGeoJSONRowList, and the string constructor
' parses through GeoJSONData first. Rows are made through the overridable CreateIRow factory, so
' derived collections can supply their own row class. IRows then yields the rows in the order they
' were built.
Imports Drametix.GeODinXtn.GeoJSON
Imports Drametix.GeODinXtn.GeoJSON.Geometry
Imports Drametix.GeODinXtn.GeoJSON.Feature
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Namespace Data
''' <summary>
''' Implementation of GeoJSON used by GeoDin.Inc
''' </summary>
Public Class GeoJSONRowCollection : Implements IRowCollection
    ''' <summary>
    ''' Filled once by InitializeGeoJSONRowList; an unmatched type leaves it empty rather than
    ''' Nothing.
    ''' </summary>
    Protected GJRowList As List(Of IRow)
    Private _GeometryType As GeoJSONGeometryType
    Public Sub New(Value As String, GeometryType As GeoJSONGeometryType)
        MyBase.New()
        _GeometryType = GeometryType
        Dim v As New GeoJSONData(Value)
        InitializeGeoJSONRowList(v, GeometryType)
    End Sub

    Public Sub New(ByRef value As GeoJSONData, GeometryType As GeoJSONGeometryType)
        MyBase.New()
        _GeometryType = GeometryType
        InitializeGeoJSONRowList(value, GeometryType)

    End Sub
    Public ReadOnly Property Count As Integer

        Get
            ' -1 marks a list that was never built, distinct from 0 for no matching features.
            If GJRowList Is Nothing Then Return -1
            Return GJRowList.Count
        End Get

    End Property
    Public ReadOnly Property GeometryType As GeoJSONGeometryType
        Get
            Return _GeometryType
        End Get
    End Property
    Private Sub InitializeGeoJSONRowList(ByRef value As GeoJSONData, GeometryType As GeoJSONGeometryType)
        GJRowList = New List(Of IRow)
        Dim GeoJSON As GeoJSONObject = value
        Select Case value.Type
            Case GeoJSONObjectType.Point,
             GeoJSONObjectType.Multipoint,
             GeoJSONObjectType.LineString,
             GeoJSONObjectType.MultiLineString,
             GeoJSONObjectType.Polygon,
             GeoJSONObjectType.MultiPolygon
                ' A bare geometry gives at most one row, with no properties or id, and only when
                ' its type equals the requested one.
                If value.Type = GeometryType Then
                    Dim IGeoJSON As IGeometryObject = value.IGeoJSONObject
                    GJRowList.Add(CreateIRow(IGeoJSON))

                End If
            Case GeoJSONObjectType.GeometryCollection
                Throw New NotSupportedException("GeometryCollection type is not currently supported.")
            Case GeoJSONObjectType.Feature
                Dim Feature As Feature = value.IGeoJSONObject
                ' A single feature yields one row when its geometry type matches, otherwise none.
                If Feature.Geometry.Type = GeometryType Then
                    GJRowList.Add(CreateIRow(Feature.Geometry, Feature.Properties, Feature.Id))

                End If
            Case GeoJSONObjectType.FeatureCollection
                Dim FeatureCollection As FeatureCollection = value.IGeoJSONObject
                ' Keeps collection order and replaces the empty list with only the matching
                ' features, e.g. asking for Point from three points and two polygons yields three
                ' rows.
                GJRowList = (From F As Feature In FeatureCollection.Features
                             Where F.Geometry.Type = GeometryType
                             Select CreateIRow(F.Geometry, F.Properties, F.Id)
                             ).ToList


        End Select

    End Sub
    ''' <summary>
    ''' Overridable factory; derived classes can return their own IRow subtype for each matching
    ''' feature.
    ''' </summary>
    Protected Overridable Function CreateIRow(geometry As Geometry.IGeometryObject,
                                               Optional properties As Dictionary(Of String, Object) = Nothing,
                                               Optional id As String = Nothing) As IRow
        Return New GeoJSONRow(geometry, properties, id)

    End Function
    Protected Overridable Function CreateIRow(geometry As Geometry.IGeometryObject,
                                               properties As Object,
                                               Optional id As String = Nothing) As IRow
        Return New GeoJSONRow(geometry, properties, id)

    End Function
    ''' <summary>
    ''' Lazy iterator over the built list; each enumeration walks it from the start.
    ''' </summary>
    Public Iterator Function IRows() As IEnumerable(Of IRow) Implements IRowCollection.IRows

        For Each P As IRow In GJRowList
            Yield P
        Next

    End Function
    Function NewFunction() As Boolean
        Dim GJ As GeoJSONRow
        For Each P As IRow In GJRowList
            GJ = P

        Next

        Return False
    End Function

End Class
End Namespace
