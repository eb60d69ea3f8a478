' Json.NET converter between a GeoJSON coordinate array, ordered longitude, latitude, optional
' altitude, and a GeographicPosition, whose constructor takes latitude first, so both directions
' swap the first two values.
Imports Drametix.GeODinXtn.GeoJSON.Geometry
Imports Newtonsoft.Json

Namespace GeoJSON.Converters
  Public Class PointConverter
    Inherits JsonConverter

    ''' <summary>
    ''' We only handle GeoJSON Point
    ''' </summary>
    ''' <param name="objectType"></param>
    ''' <returns></returns>
    Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
      ' True for GeographicPosition and any type derived from it.
      Return GetType(GeographicPosition).IsAssignableFrom(objectType)
    End Function

    Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
      Dim coordinates As Double() = Nothing

      Try
        'Deserialized using the serializer
        coordinates = serializer.Deserialize(Of Double())(reader)
      Catch e As Exception
        ' Any deserialization failure, such as a non-numeric element, is rethrown as a
        ' JsonReaderException with the cause kept as inner exception.
        Throw New JsonReaderException("error parsing coordinates", e)
      End Try

      If coordinates Is Nothing Then
        Throw New JsonReaderException("coordinates cannot be null")
      End If
      ' Example: [7.1, 50.7] gives longitude 7.1, latitude 50.7 and no altitude; [7.1] is
      ' rejected, and values after the third are ignored.
      If coordinates.Length < 2 Then
        Throw New JsonReaderException(String.Format("Expected 2 or more coordinates but received {0}", coordinates.Length))
      End If

      Dim lon = coordinates(0)
      Dim lat = coordinates(1)
      Dim alt As Double? = Nothing
      If coordinates.Length > 2 Then
        alt = coordinates(2)
      End If

      Return New GeographicPosition(lat, lon, alt)
    End Function

    Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
      'Check if the value is a geographic position
      Dim pos = TryCast(value, GeographicPosition)
      If pos IsNot Nothing Then
        writer.WriteStartArray()
        writer.WriteValue(pos.Longitude)
        writer.WriteValue(pos.Latitude)
        If pos.Altitude.HasValue Then
          writer.WriteValue(pos.Altitude.Value)
        End If
        writer.WriteEndArray()
      Else
        ' Other values, such as IPosition implementations that are not GeographicPosition, fall
        ' back to the serializer's default output.
        serializer.Serialize(writer, value)
      End If
    End Sub
  End Class
End Namespace
