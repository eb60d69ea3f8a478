' A GeoJSON Feature made of a geometry, an optional string id and a properties dictionary, with
' type handling inherited from GeoJSONObject. One constructor takes the dictionary directly and is
' the one Json.NET uses; the other copies the public instance properties of any object into a new
' dictionary. Both substitute an empty dictionary for Nothing, so Properties is never Nothing
' after construction, and its setter is private.
Imports Drametix.GeODinXtn.GeoJSON
Imports Drametix.GeODinXtn.GeoJSON.Geometry
Imports Newtonsoft.Json
Imports System
Imports System.Collections.Generic
Imports System.Linq

Namespace GeoJSON.Feature
  Public Class Feature
    Inherits GeoJSONObject

    Private m_Geometry As IGeometryObject
    Private m_Id As String
    Private m_Properties As Dictionary(Of String, Object)

    ''' <summary>
    ''' IGeoJSONObject Constructor
    ''' </summary>
    ''' <param name="geometry"></param>
    ''' <param name="properties"></param>
    ''' <param name="id"></param>
    <JsonConstructor>
    Public Sub New(ByVal geometry As IGeometryObject, Optional ByVal properties As Dictionary(Of String, Object) = Nothing, Optional ByVal id As String = Nothing)
      m_Geometry = geometry
      m_Properties = If(properties, New Dictionary(Of String, Object)())
      m_Id = id
      ' Type must be set because the base class marks it Required.Always for serialization.
      Type = GeoJSONObjectType.Feature
    End Sub

    ''' <summary>
    ''' Dynamic Constructor
    ''' </summary>
    ''' <param name="geometry"></param>
    ''' <param name="properties"></param>
    ''' <param name="id"></param>
    Public Sub New(ByVal geometry As IGeometryObject, ByVal properties As Object, Optional ByVal id As String = Nothing)
      m_Geometry = geometry
      m_Id = id
      If properties Is Nothing Then
        m_Properties = New Dictionary(Of String, Object)()
      Else
        ' Example: New With {.Name = "B1", .Depth = 12} yields the keys "Name" and "Depth" with
        ' the values "B1" and 12.
        m_Properties = properties.GetType().GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.[Public]).ToDictionary(Function(prop) prop.Name, Function(prop) prop.GetValue(properties, Nothing))
      End If

      Type = GeoJSONObjectType.Feature
    End Sub

    '''<summary>
    '''Gets or sets the geometry object
    '''</summary>

    <JsonProperty(PropertyName:="geometry", Required:=Required.AllowNull)>
    <JsonConverter(GetType(Converters.GeometryConverter))>
    Public Property Geometry As IGeometryObject
      Get
        Return m_Geometry
      End Get
      Set(ByVal value As IGeometryObject)
        m_Geometry = value
      End Set
    End Property

    '''<summary>
    '''Gets or sets the id
    '''</summary>

    <JsonProperty(PropertyName:="id", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Id As String
      Get
        ' Id is left out of the JSON when Nothing, per NullValueHandling.Ignore on the property.
        Return m_Id
      End Get
      Set(ByVal value As String)
        m_Id = value
      End Set
    End Property

    '''<summary>
    '''Gets or sets the property object
    '''</summary>

    <JsonProperty(PropertyName:="properties", Required:=Required.AllowNull)>
    Public Property Properties As Dictionary(Of String, Object)
      Get
        Return m_Properties
      End Get
      Private Set(ByVal value As Dictionary(Of String, Object))
        m_Properties = value
      End Set
    End Property
  End Class
End Namespace
