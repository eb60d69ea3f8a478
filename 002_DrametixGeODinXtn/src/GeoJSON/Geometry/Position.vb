' Empty base class implementing IPosition, from which GeographicPosition derives.
Namespace GeoJSON.Geometry
  Public Class Position
    Implements IPosition

    Public Sub New()

    End Sub

  End Class
End Namespace
