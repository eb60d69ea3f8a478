Namespace Data
	Public Enum EnumFieldType
		Coord = 8198
		''' <summary>
		''' The integer to GUID flags 2 to 64 all lie inside this mask.
		''' </summary>
		FiledType = &HFE ' Basistype-Mask
		FieldTypeInteger = 2    ' integer  int
		FieldTypeDouble = 4    ' floating float,double
		FieldTypeString = 8    ' String   char*
		FieldTypeDate = 16    ' DateTime 
		FieldTypeBlob = 32   ' 1Level  binary large objects (data>header)
		FieldTypeGUID = 64   ' 2Level
	End Enum

	''' <summary>
	''' Same names and values 0 to 5 as GeoJSONObjectType's first six.
	''' </summary>
	Public Enum GeoJSONGeometryType
		Point
		Multipoint
		LineString
		MultiLineString
		Polygon
		MultiPolygon
	End Enum

	Public Enum EnumFieldName
		PrjID = 19976
		LocID = 19458
		InvID = 18952
		CoordX1 = 11782
		CoordY1 = 11270
		CoordZ1 = 10758
	End Enum
End Namespace
