' Wraps a GeoJSON row so it meets the IXRow contract. Value passes field lookups straight to the
' base row, and Shape turns the row into an ArcObjects point. Shape chooses by the GeoJSON object
' type, then Point_Geometry reads X, Y and Z through the base ParseDouble and checks them against
' the spatial reference's domain. A row that fails those checks yields an empty Z-aware point
' instead of an error; only unsupported object types throw.
Namespace Data
  Public Class GeoJSONXRow
    Inherits Drametix.GeODinXtn.Data.GeoJSONRow
    Implements IXRow

    Public Sub New(ByVal geometry As Drametix.GeODinXtn.GeoJSON.Geometry.IGeometryObject, Optional ByVal properties As Generic.Dictionary(Of String, Object) = Nothing, Optional ByVal id As String = Nothing)
      MyBase.New(geometry, properties, id)
    End Sub

    Public Sub New(ByVal geometry As Drametix.GeODinXtn.GeoJSON.Geometry.IGeometryObject, ByVal properties As Object, Optional ByVal id As String = Nothing)
      MyBase.New(geometry, properties, id)
    End Sub

    Public Function Shape(ByRef SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference) As ESRI.ArcGIS.Geometry.IGeometry
      ' Without a caller value, Z defaults to -9999 and no coordinate field names are passed on.
      Return Shape(SpatialReference, -9999, Nothing)
    End Function

    Public Function Shape(ByRef SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference, ByVal DefaultZValue As Double) As ESRI.ArcGIS.Geometry.IGeometry
      Return Shape(SpatialReference, DefaultZValue, Nothing)
    End Function

    Public Function Shape(ByRef SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference, ByVal DefaultZValue As Double, ByRef CoordinateFieldNames As Generic.Dictionary(Of Integer, String)) As ESRI.ArcGIS.Geometry.IGeometry Implements IXRow.Shape
      ' A bare Point ignores the caller's field names while a Feature passes them on; every other
      ' object type raises NotSupportedException.
      Select Case MyBase.Type
        Case Drametix.GeODinXtn.GeoJSON.GeoJSONObjectType.Point
          Return Point_Geometry(SpatialReference, DefaultZValue, Nothing)
        Case Drametix.GeODinXtn.GeoJSON.GeoJSONObjectType.Feature
          Return Point_Geometry(SpatialReference, DefaultZValue, CoordinateFieldNames)
        Case Else
          Throw New NotSupportedException(String.Format("{0} type is not currently supported.", MyBase.Type.ToString))
      End Select
    End Function

    Public Overrides Function Value(ByVal Name As String) As Object Implements IXRow.Value
      Return MyBase.Value(Name)
    End Function

    Private Function Point_Geometry(ByRef SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference, ByVal DefaultZValue As Double, ByRef CoordinateFieldNames As Generic.Dictionary(Of Integer, String)) As ESRI.ArcGIS.Geometry.IGeometry
      ' AllOk is passed ByRef through all three parses and then ORed with the domain tests; when
      ' it ends True the point is emptied instead of filled.
      Dim AllOk As Boolean = False

      Dim ShapeFieldNames As New Drametix.GeODinXtn.Data.GeoJSONRow.ShapePoint(CoordinateFieldNames)
      Dim X As Double = MyBase.ParseDouble(ShapeFieldNames.ColumnX1, Double.NaN, AllOk)
      Dim Y As Double = MyBase.ParseDouble(ShapeFieldNames.ColumnY1, Double.NaN, AllOk)
      Dim Z As Double = MyBase.ParseDouble(ShapeFieldNames.ColumnZ1, DefaultZValue, AllOk)

      Dim minX As Double
      Dim maxX As Double

      Dim minY As Double
      Dim maxY As Double

      Dim minZ As Double
      Dim maxZ As Double

      ' With no spatial reference the domain tests are skipped, so only the parse results decide.
      ' Example: an X domain of 0 to 1000 and X = 1200 makes maxX < X True, so AllOk becomes True
      ' and the point is set empty. A NaN coordinate compares False both ways and so never trips
      ' these tests.
      If SpatialReference IsNot Nothing Then

        SpatialReference.GetDomain(minX, maxX, minY, maxY)
        SpatialReference.GetZDomain(minZ, maxZ)

        AllOk = AllOk Or (X < minX Or maxX < X)
        AllOk = AllOk Or (Y < minY Or maxY < Y)
        AllOk = AllOk Or (Z < minZ Or maxZ < Z)

      End If
      Dim Result As New ESRI.ArcGIS.Geometry.Point
      With Result
        ' Z awareness is switched on before the coordinates are written, in both branches, so the
        ' Z assigned below is kept as part of the point.
        DirectCast(Result, ESRI.ArcGIS.Geometry.IZAware).ZAware = True
        If Not AllOk Then
          .X = X
          .Y = Y
          .Z = Z
        Else
          .SetEmpty()
        End If
      End With

      Return Result
    End Function

  End Class
End Namespace
