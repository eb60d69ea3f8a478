' Base class for GeoJSON objects, holding the optional bounding box and the required type, which
' StringEnumConverter writes as the enum member's name. The Type setter is Friend, so only code in
' this assembly, such as subclass constructors, assigns it.
Imports Drametix.GeODinXtn.GeoJSON.Converters
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Namespace GeoJSON
  ''' <summary>
  ''' With OptIn, only members carrying JsonProperty take part in serialization.
  ''' </summary>
  <JsonObject(MemberSerialization.OptIn)>
  Public Class GeoJSONObject
    Implements IGeoJSONObject
    Friend Shared ReadOnly DoubleComparer As DoubleTenDecimalPlaceComparer = New DoubleTenDecimalPlaceComparer

#Region " PRIVATE "
    Private _BoundingBoxes As Double()
    Private m_Type As GeoJSONObjectType

#End Region

#Region " PROPERTIES "

    ''' <summary>
    ''' GeoJSONObject
    ''' </summary>
    ''' <remarks></remarks>
    <JsonProperty(PropertyName:="bbox", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public Property BoundingBoxes As Double()
      Set(ByVal value As Double())
        ' If left Nothing, bbox is omitted from the JSON.
        _BoundingBoxes = value
      End Set
      Get
        Return _BoundingBoxes
      End Get
    End Property

    '''<summary>
    '''Gets the type.
    '''</summary>

    <JsonConverter(GetType(StringEnumConverter))>
    <JsonProperty(PropertyName:="type", Required:=Required.Always)>
    Public Property Type As GeoJSONObjectType Implements IGeoJSONObject.[Type]
      Get
        Return m_Type
      End Get
      Friend Set(ByVal value As GeoJSONObjectType)
        m_Type = value
      End Set
    End Property

#End Region
  End Class
End Namespace
