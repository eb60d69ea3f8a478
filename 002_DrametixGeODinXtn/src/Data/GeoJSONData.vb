' Parses a GeoJSON text into a typed object and tallies how many geometries of each type it
' contains. The constructor reads the "type" member and deserializes Point, Feature and
' FeatureCollection with Newtonsoft.Json, rejecting every other type. It stores the result in
' m_GeoJSONObject and the per-type counts in m_GeoJSONGeomCounts. GeometryCount reads that tally.
' Rows hands the parsed object to GeoJSONRowCollection, which reaches it through the friend
' IGeoJSONObject property and filters it into rows of one geometry type.
Imports Drametix.GeODinXtn.GeoJSON
Imports Drametix.GeODinXtn.GeoJSON.Geometry
Imports Drametix.GeODinXtn.GeoJSON.Feature
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Collections.ObjectModel

Namespace Data
''' <summary>
''' Implementation of GeoJSON used by GeoDin.Inc
''' </summary>
Public Class GeoJSONData
    Inherits GeoJSONObject
    ''' <summary>
    ''' Deserialized Point, Feature or FeatureCollection; set once in the constructor and read by
    ''' GeoJSONRowCollection.
    ''' </summary>
    Private m_GeoJSONObject As IGeoJSONObject
    ''' <summary>
    ''' Maps each geometry type found to the number of features carrying it; types not present have
    ''' no key at all.
    ''' </summary>
    Private m_GeoJSONGeomCounts As Dictionary(Of GeoJSONGeometryType, Long) ' Geometry counts


#Region "LoadJsonS"

''' <summary>
''' Creates instance of Geometry Object
''' </summary>
''' <param name="value">GeoJSON string</param>
''' <remarks></remarks>
    Public Sub New(ByVal value As String)
        MyBase.New()
        ' Empty input is rejected before parsing; malformed JSON makes JObject.Parse throw.
        If String.IsNullOrEmpty(value) Then Throw New ArgumentException("GeoJSON string can not be null or empty ", "value")
        Dim Obj As JObject = JObject.Parse(value)
        Dim OType As JToken = Nothing

        ' The type member is matched case-insensitively, so "type" and "TYPE" are both accepted.
        If Not Obj.TryGetValue("type", StringComparison.OrdinalIgnoreCase, OType) Then
            Throw New JsonReaderException("json must contain a ""type"" property")
        Else
            Try
                ' Enum parsing ignores case, so "featurecollection" maps to FeatureCollection; an
                ' unknown name is rethrown as JsonReaderException.
                Type = [Enum].Parse(GetType(GeoJSONObjectType), OType.Value(Of String)(), True)
            Catch ex As Exception
                Throw New JsonReaderException("type must be a valid geojson geometry object type")
            End Try
        End If
        ' Starts empty; the Point and Feature branches add one entry and the FeatureCollection
        ' branch replaces the whole dictionary.
        m_GeoJSONGeomCounts = New Dictionary(Of GeoJSONGeometryType, Long)
        Select Case Type

            Case GeoJSONObjectType.Point
                Dim P As Point = JsonConvert.DeserializeObject(Of GeoJSON.Geometry.Point)(value)
                m_GeoJSONObject = P
                m_GeoJSONGeomCounts(GeoJSONGeometryType.Point) = 1
            Case GeoJSONObjectType.Multipoint
                Throw New NotSupportedException("MultiPoint type is not currently supported.")
            Case GeoJSONObjectType.LineString
                Throw New NotSupportedException("LineString type is not currently supported.")
            Case GeoJSONObjectType.MultiLineString
                Throw New NotSupportedException("MultiLineString type is not currently supported.")
            Case GeoJSONObjectType.Polygon
                Throw New NotSupportedException("Polygon type is not currently supported.")
            Case GeoJSONObjectType.GeometryCollection
                Throw New NotSupportedException("GeometryCollection type is not currently supported.")
            Case GeoJSONObjectType.Feature
                Dim F As Feature = JsonConvert.DeserializeObject(Of GeoJSON.Feature.Feature)(value)
                m_GeoJSONObject = F
                ' A single feature counts as one geometry of its own geometry's type.
                m_GeoJSONGeomCounts(F.Geometry.Type) = 1
            Case GeoJSONObjectType.FeatureCollection
                ' Features are then grouped by geometry type and each group's size stored, e.g.
                ' three Point features and two Polygon features give {Point: 3, Polygon: 2}, and
                ' an empty collection gives an empty tally.
                Dim FC As FeatureCollection = JsonConvert.DeserializeObject(Of FeatureCollection)(value) ' Deserialize GeoJSON string
                m_GeoJSONObject = FC ' Global IGeoJSON Object Container
                ' Geometry count for each type defined in FeatureCollection
                m_GeoJSONGeomCounts = (From F In FC.Features _
                                       Group F By Type = F.Geometry.Type Into FGrp = Group _
                                       Select key = Type, val = FGrp.Count()).ToDictionary(Function(R) CType(R.key, GeoJSONGeometryType), Function(R) CLng(R.val))

            ' MultiPolygon and any other type not listed above also end here.
            Case Else
                Throw New NotSupportedException("Error in GeoJSON Type")
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Exposes the parsed object inside the assembly so GeoJSONRowCollection can cast it to its
    ''' concrete type.
    ''' </summary>
    Friend ReadOnly Property IGeoJSONObject As IGeoJSONObject
        Get
            Return m_GeoJSONObject
        End Get
    End Property
    ''' <summary>
    ''' Returns number of geometries of GeometryType from FeatureData
    ''' </summary>
    ''' <param name="GeometryType">
    '''  The geometry type 
    ''' </param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GeometryCount() As Dictionary(Of GeoJSONGeometryType, Long)
        Return m_GeoJSONGeomCounts
    End Function
    ''' <summary>
    ''' Looks the type up in the tally and returns 0 when no feature of that type was parsed.
    ''' </summary>
    Public Function GeometryCount(GeometryType As GeoJSONGeometryType) As Long
        If m_GeoJSONGeomCounts.Keys.Contains(GeometryType) = True Then
            Return m_GeoJSONGeomCounts(GeometryType)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Returns a collection of FeatureData model rows
    ''' </summary>
    ''' <param name="GeometryType">
    ''' The geometry type
    '''
    ''' </param>
    ''' <returns>
    ''' Feature Data Rows Collection
    ''' </returns>
    ''' <remarks>
    ''' </remarks>

    Public Function Rows(GeometryType As GeoJSONGeometryType) As GeoJSONRowCollection
        ' Builds a fresh collection on each call, so the parsed object is filtered again every
        ' time.
        Return New GeoJSONRowCollection(Me, GeometryType)
    End Function

    ''' <summary>
    ''' Accepts only the geometry object types, returning True; Feature, FeatureCollection and
    ''' unknown values raise ArgumentException instead of returning False.
    ''' </summary>
    Private Function IsGeoJSONGeometryType(value As GeoJSONObjectType) As Boolean

        Select Case value

            Case GeoJSONObjectType.Feature,
                 GeoJSONObjectType.FeatureCollection
                IsGeoJSONGeometryType = False
                Throw New ArgumentException(value.ToString & " is not a geometry type", "GeometryType")

            Case GeoJSONObjectType.Point,
                    GeoJSONObjectType.Multipoint,
                    GeoJSONObjectType.LineString,
                    GeoJSONObjectType.MultiLineString,
                    GeoJSONObjectType.Polygon,
                    GeoJSONObjectType.MultiPolygon,
                    GeoJSONObjectType.GeometryCollection
                Return True
            Case Else
                IsGeoJSONGeometryType = False
                Throw New ArgumentException(value.ToString & " geometry type is not defined", "GeometryType")
        End Select
    End Function


End Class
End Namespace
