Imports System.Collections.Generic

Namespace GeoJSON
  Public Class NullableDoubleTenDecimalPlaceComparer
    Implements IEqualityComparer(Of Double?)
    Public Function Equals(ByVal x As Double?, ByVal y As Double?) As Boolean Implements IEqualityComparer(Of Double?).Equals
      ' Nothing compares as 0, so Nothing equals 0.0. Other values are equal when within 1e-10.
      Return Math.Abs(x.GetValueOrDefault - y.GetValueOrDefault) < 0.0000000001
    End Function
    Public Function GetHashCode(ByVal obj As Double?) As Integer Implements IEqualityComparer(Of Double?).GetHashCode
      ' Tolerance-based equality is not transitive, so no value-derived hash can agree with Equals.
      Return 0
    End Function
  End Class
End Namespace
