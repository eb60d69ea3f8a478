Imports Drametix.GeODinXtn.GeoJSON.Geometry
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace GeoJSON.Converters
  ''' <summary>
  ''' Reads the geometry object of a Feature by its "type". Only Point is supported, as in
  ''' GeoJSONData; a null geometry stays Nothing.
  ''' </summary>
  Public Class GeometryConverter
    Inherits JsonConverter

    ''' <summary>
    ''' Claims IGeometryObject and every type that implements it, so properties typed by that
    ''' interface come through ReadJson.
    ''' </summary>
    Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
      Return GetType(IGeometryObject).IsAssignableFrom(objectType)
    End Function

    Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
      ' A null geometry is checked before JObject.Load, which needs an object token, and comes
      ' back as Nothing.
      If reader.TokenType = JsonToken.Null Then Return Nothing
      Dim Obj As JObject = JObject.Load(reader)
      Dim OType As JToken = Nothing
      ' The key is matched ignoring case, so "Type" or "TYPE" also works; a missing key throws.
      If Not Obj.TryGetValue("type", StringComparison.OrdinalIgnoreCase, OType) Then
        Throw New JsonReaderException("json must contain a ""type"" property")
      End If
      Dim GeoType As GeoJSONObjectType
      If Not [Enum].TryParse(OType.Value(Of String)(), True, GeoType) Then
        Throw New JsonReaderException("type must be a valid geojson geometry object type")
      End If
      ' Any other valid type name passes TryParse but throws NotSupportedException here.
      If GeoType <> GeoJSONObjectType.Point Then
        Throw New NotSupportedException(String.Format("{0} type is not currently supported.", GeoType))
      End If
      ' Passing the serializer keeps its settings and converters for the Point's own members.
      Return Obj.ToObject(Of Point)(serializer)
    End Function

    Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
      serializer.Serialize(writer, value)
    End Sub
  End Class
End Namespace
