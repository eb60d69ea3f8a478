' Keeps latitude, longitude and an optional altitude in a three-slot nullable array, indexed 0, 1
' and 2. One public constructor takes doubles and stores them unchecked; the other parses
' invariant-culture strings and enforces the latitude and longitude ranges. Equality compares all
' three slots within a tolerance of 1e-10 through NullableDoubleTenDecimalPlaceComparer, and the
' hash code is built to stay consistent with that.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq

Namespace GeoJSON.Geometry
  Public Class GeographicPosition
    Inherits Position

    Private m_Coordinates As Double?()
    Private Shared ReadOnly DoubleComparer As NullableDoubleTenDecimalPlaceComparer = New NullableDoubleTenDecimalPlaceComparer()

    ''' <summary>
    ''' No range check here: a value such as latitude 120 is stored as given.
    ''' </summary>
    Public Sub New(latitude As Double, longitude As Double, Optional altitude As Double? = Nothing)
      Me.New()
      Me.Latitude = latitude
      Me.Longitude = longitude
      Me.Altitude = altitude
    End Sub

    Public Sub New(latitude As String, longitude As String, Optional altitude As String = Nothing)
      ' The private constructor must run first, because the property setters below write into the
      ' array it allocates.
      Me.New()

      If latitude Is Nothing Then
        Throw New ArgumentNullException("latitude")
      End If

      If longitude Is Nothing Then
        Throw New ArgumentNullException("longitude")
      End If

      ' Only the empty string can reach this check, since Nothing was rejected above.
      If String.IsNullOrEmpty(latitude) Then
        Throw New ArgumentOutOfRangeException("latitude", "May not be empty.")
      End If

      If String.IsNullOrEmpty(longitude) Then
        Throw New ArgumentOutOfRangeException("longitude", "May not be empty.")
      End If

      Dim lat As Double
      ' Example: "50.5" passes, "-90" passes as the boundary, "91" fails the range check, and
      ' "50,5" fails to parse because the invariant culture uses a point as decimal separator and
      ' Float does not allow thousands separators.
      If Not Double.TryParse(latitude, NumberStyles.Float, CultureInfo.InvariantCulture, lat) OrElse Math.Abs(lat) > 90 Then
        Throw New ArgumentOutOfRangeException("latitude", "Latitude must be a proper lat (+/- double) value between -90 and 90.")
      End If

      Dim lon As Double
      If Not Double.TryParse(longitude, NumberStyles.Float, CultureInfo.InvariantCulture, lon) OrElse Math.Abs(lon) > 180 Then
        Throw New ArgumentOutOfRangeException("longitude", "Longitude must be a proper lon (+/- double) value between -180 and 180.")
      End If

      Me.Latitude = lat
      Me.Longitude = lon

      ' Nothing leaves slot 2 empty, but an empty string fails to parse and throws.
      If altitude IsNot Nothing Then
        Dim alt As Double
        If Not Double.TryParse(altitude, NumberStyles.Float, CultureInfo.InvariantCulture, alt) Then
          Throw New ArgumentOutOfRangeException("altitude", "Altitude must be a proper altitude (m(eter) as double) value, e.g. '6500'.")
        End If
        Me.Altitude = alt
      End If
    End Sub

    Private Sub New()
      ' An upper bound of 2 gives three elements, all initially Nothing.
      Coordinates = New Double?(2) {}
    End Sub

    Public Property Altitude As Double?
      Get
        Return Coordinates(2)
      End Get
      Private Set(value As Double?)
        Coordinates(2) = value
      End Set
    End Property

    '''<summary>
    '''Gets the latitude
    '''</summary>
    '''<remarks>
    '''Latitude: +/- decimal Must be between -90 and 90, where the equator is 0, -90 is the south pole, and +90 is the north pole.
    '''</remarks>
    Public Property Latitude As Double
      Get
        Return Coordinates(0).GetValueOrDefault()
      End Get
      Private Set(value As Double)
        Coordinates(0) = value
      End Set
    End Property

    '''<summary>
    '''Gets the longitude
    '''</summary>
    '''<remarks>
    '''Longitude: Numeric (decimal allowed) +/- Must be between -180 and 180, where the 180 meridian is 0, -180 to 0 is west, and 0 to +180 is east. This is 
    '''loosely based on the NMEA (GPS) specification.
    '''</remarks>
    Public Property Longitude As Double
      Get
        Return Coordinates(1).GetValueOrDefault()
      End Get
      Private Set(value As Double)
        Coordinates(1) = value
      End Set
    End Property

    Private Property Coordinates As Double?()
      Get
        Return Me.m_Coordinates
      End Get
      Set(value As Double?())
        Me.m_Coordinates = value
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
      ' base one.
      If Not obj.[GetType]() Is [GetType]() Then
        Return False
      End If
      Return Equals(CType(obj, GeographicPosition))
    End Function

    Public Overrides Function GetHashCode() As Integer
      If Coordinates Is Nothing Then
        Return 0
      End If
      ' This comparer returns 0 for every value, so the hash depends only on the slot count: 17,
      ' then 527, 16337 and 506447 for three slots, which keeps it consistent with the
      ' tolerance-based Equals.
      Dim elementComparer As IEqualityComparer(Of Double?) = DoubleComparer
      Dim hash As Long = 17
      For Each coordinate As Double? In Coordinates
        ' The mask keeps the running value non-negative and within Integer range, so CInt cannot
        ' overflow.
        hash = (hash * 31 + elementComparer.GetHashCode(coordinate)) And &H7FFFFFFFL
      Next
      Return CInt(hash)
    End Function

    Public Shared Operator =(left As GeographicPosition, right As GeographicPosition) As Boolean
      Return [Object].Equals(left, right)
    End Operator

    Public Shared Operator <>(left As GeographicPosition, right As GeographicPosition) As Boolean
      Return Not [Object].Equals(left, right)
    End Operator

    Public Overrides Function ToString() As String
      If Altitude.HasValue Then
        Return String.Format(CultureInfo.InvariantCulture, "Latitude: {0}, Longitude: {1}, Altitude: {2}", Latitude, Longitude, Altitude)
      End If
      Return String.Format(CultureInfo.InvariantCulture, "Latitude: {0}, Longitude: {1}", Latitude, Longitude)
    End Function

    Protected Overloads Function Equals(other As GeographicPosition) As Boolean
      ' The comparer reads Nothing as 0, so a missing altitude equals an altitude of 0.
      Return Coordinates.SequenceEqual(other.Coordinates, DoubleComparer)
    End Function
  End Class
End Namespace
