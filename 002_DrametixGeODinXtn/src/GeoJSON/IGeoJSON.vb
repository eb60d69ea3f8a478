' Lists the GeoJSON object kinds, geometries plus Feature and FeatureCollection, which
' IGeoJSONObject implementers report through Type.
Namespace GeoJSON
	Public Enum GeoJSONObjectType
		Point
		Multipoint
		LineString
		MultiLineString
		Polygon
		MultiPolygon
		GeometryCollection
		Feature
		FeatureCollection
	End Enum
	Public Interface IGeoJSONObject
		ReadOnly Property Type() As GeoJSONObjectType
	End Interface
End Namespace
