Namespace GeoJSON.Geometry
  ''' <summary>
  ''' Marker of a position; callers cast it to GeographicPosition.
  ''' </summary>
  Public Interface IPosition
  End Interface
End Namespace
