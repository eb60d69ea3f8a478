' A GeoJSON Point holding one IPosition, whose JSON form goes through PointConverter as a
' coordinate array. The public constructor requires coordinates and fixes the type to Point. The
' private constructor is there for Json.NET, which then fills Coordinates through its public
' setter.
Imports Drametix.GeODinXtn.GeoJSON.Converters
Imports Newtonsoft.Json
Imports System
Imports System.Runtime.CompilerServices

Namespace GeoJSON.Geometry
  Public Class Point
    Inherits GeoJSONObject
    Implements IGeometryObject

    Private m_Coordinates As IPosition

    <JsonConstructor>
    Private Sub New()

    End Sub

    Public Sub New(ByVal coordinates As IPosition)
      If coordinates Is Nothing Then
        Throw New ArgumentNullException("coordinates")
      End If

      m_Coordinates = coordinates
      MyBase.Type = GeoJSONObjectType.Point
    End Sub
    ''' <summary>
    ''' Gets the type
    ''' </summary>
    Public Shadows ReadOnly Property Type As GeoJSONObjectType Implements IGeometryObject.Type
      Get
        ' Shadows the base Type as read-only to satisfy IGeometryObject while returning the same
        ' stored value.
        Return MyBase.Type
      End Get
    End Property

    ''' <summary>
    ''' Gets the coordinates
    ''' </summary>
    <JsonProperty(PropertyName:="coordinates", Required:=Required.Always)>
    <JsonConverter(GetType(PointConverter))>
    Public Property Coordinates As IPosition
      Get
        Return m_Coordinates
      End Get
      Set(value As IPosition)
        m_Coordinates = value
      End Set
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
      If [Object].ReferenceEquals(Nothing, obj) Then
        Return False
      End If
      If [Object].ReferenceEquals(Me, obj) Then
        Return True
      End If
      ' Requires an exact runtime type match, so an instance of a derived class never equals a
      ' Point.
      If Not obj.[GetType]() Is [GetType]() Then
        Return False
      End If
      Return Equals(CType(obj, Point))
    End Function

    Public Overrides Function GetHashCode() As Integer
      ' Delegates to the position; for a GeographicPosition that hash is the same constant for
      ' every value.
      Return Coordinates.GetHashCode()
    End Function

    Public Shared Operator =(left As Point, right As Point) As Boolean
      ' Object.Equals returns True for two Nothing operands and False for exactly one, before
      ' reaching the Equals override.
      Return [Object].Equals(left, right)
    End Operator

    Public Shared Operator <>(left As Point, right As Point) As Boolean
      Return Not [Object].Equals(left, right)
    End Operator

    Protected Overloads Function Equals(other As Point) As Boolean
      If Not MyBase.Equals(other) OrElse Not Coordinates.Equals(other.Coordinates) Then
        Return False
      End If
      Return True
    End Function
  End Class
End Namespace
