' Holds a rectangular query extent and converts it to and from the text "(Xmin, Ymin), (Xmax,
' Ymax)". The string constructor and ToString form a round trip used by
' ocQueryExtentTypeConverter, with values rounded to three decimals on output.
Imports System.Globalization
Imports System.ComponentModel

<TypeConverterAttribute(GetType(ocQueryExtentTypeConverter))>
Public Class ocQueryExtent

  Public _Xmax As Double
  Public _Xmin As Double
  Public _Ymax As Double
  Public _Ymin As Double

  ''' <summary>
  ''' The bounds are stored as given, with no ordering check between minimum and maximum. The ByRef
  ''' arguments are only read.
  ''' </summary>
  Public Sub New(ByRef aXmin As Double, ByRef aYmin As Double, ByRef aXmax As Double, ByRef aYmax As Double)
    _Xmax = aXmax
    _Xmin = aXmin
    _Ymax = aYmax
    _Ymin = aYmin
  End Sub

  Public Sub New(value As String)
    Try
      ' Parentheses are dropped and the rest is split on commas, so "(0.5, 1),(2, 3)" gives "0.5",
      ' " 1", "2" and " 3". The order must be Xmin, Ymin, Xmax, Ymax, and Double.Parse accepts the
      ' surrounding spaces.
      Dim parts As String() = value.Replace("(", "").Replace(")", "").Split(New Char() {","c})
      If parts.Length <> 4 Then
        Throw New System.ApplicationException("Exception Occured")
      End If
      ' Each part is converted to Double using the invariant culture.
      _Xmin = Double.Parse(parts(0), CultureInfo.InvariantCulture)
      _Ymin = Double.Parse(parts(1), CultureInfo.InvariantCulture)
      _Xmax = Double.Parse(parts(2), CultureInfo.InvariantCulture)
      _Ymax = Double.Parse(parts(3), CultureInfo.InvariantCulture)
    Catch ex As Exception
      ' Null input, a wrong number of parts and an unparsable number all end here with the same
      ' format message.
      Throw New System.ArgumentException("Format-Error ""(Xmin, Ymin),(Xmax, Ymax)""!")
    End Try
  End Sub

  <Description("Right limit of QueryExtent")>
  Public ReadOnly Property Xmax As Double
    Get
      Return _Xmax
    End Get
  End Property

  <Description("Left limit of QueryExtent")>
  Public ReadOnly Property Xmin As Double
    Get
      Return _Xmin
    End Get
  End Property

  <Description("Top limit of QueryExtent")>
  Public ReadOnly Property Ymax As Double
    Get
      Return _Ymax
    End Get
  End Property

 <Description("Bottom limit of QueryExtent")>
  Public ReadOnly Property Ymin As Double
    Get
      Return _Ymin
    End Get
  End Property

  Public Overrides Function ToString() As String
    Dim lFormat = "F3"
    ' en-GB gives a dot as the decimal separator, and F3 adds no group separators. So (1.5, 2, 10,
    ' 20) prints as "(1.500, 2.000), (10.000, 20.000)", which the string constructor reads back.
    Dim lCulture = New CultureInfo("en-GB")
    ToString = String.Format("({0}, {1}), ({2}, {3})", _Xmin.ToString(lFormat, lCulture), _Ymin.ToString(lFormat, lCulture), _Xmax.ToString(lFormat, lCulture), _Ymax.ToString(lFormat, lCulture))
  End Function

End Class
