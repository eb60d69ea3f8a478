' A GeoJSON FeatureCollection wrapping a list of Feature objects; the list is required when
' serializing, and the type is fixed to FeatureCollection.
Imports Drametix.GeODinXtn.GeoJSON
Imports Newtonsoft.Json
Imports System
Imports System.Collections.Generic

Namespace GeoJSON.Feature

  Public Class FeatureCollection
    Inherits GeoJSONObject

    Private m_Features As List(Of Feature)

    Public Sub New()
      Me.New(New List(Of Feature)())
    End Sub

    Public Sub New(ByVal features As List(Of Feature))
      ' Nothing is rejected so that Features is never Nothing.
      If features Is Nothing Then
        Throw New ArgumentNullException("features")
      End If
      ' Stores the caller's list itself, so later changes to that list show up in Features.
      m_Features = features
      Type = GeoJSONObjectType.FeatureCollection
    End Sub

    ''' <summary>
    ''' Gets or sets feature collection internal collection
    ''' </summary>

    <JsonProperty(PropertyName:="features", Required:=Required.Always)>
    Public Property Features As List(Of Feature)
      Get
        Return m_Features
      End Get
      Private Set(ByVal value As List(Of Feature))
        m_Features = value
      End Set
    End Property
  End Class
End Namespace
