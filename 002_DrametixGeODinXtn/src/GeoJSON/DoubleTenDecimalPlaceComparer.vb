Imports System.Collections.Generic

Namespace GeoJSON
  Public Class DoubleTenDecimalPlaceComparer
    Implements IEqualityComparer(Of Double)
    Public Function Equals(ByVal x As Double, ByVal y As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
      ' Values closer than 1e-10 count as equal, e.g. 1.00000000001 and 1.0.
      Return Math.Abs(x - y) < 0.0000000001
    End Function

    Public Function GetHashCode(ByVal obj As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
      ' Tolerance-based equality is not transitive, so no value-derived hash can agree with Equals.
      Return 0
    End Function
  End Class
End Namespace
