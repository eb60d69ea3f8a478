' Geometry objects report their GeoJSON kind through a read-only Type property.
Namespace GeoJSON.Geometry
	Public Interface IGeometryObject
		ReadOnly Property Type() As GeoJSONObjectType
	End Interface
End Namespace
