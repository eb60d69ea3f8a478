' Describes one property column of a GeoJSON feature: its key, the .NET type name of its value and
' a length, as filled in by GeoJSONRow.Columns.
Namespace Data
''' <summary>
''' Container for a GeoJSONColumn definition
''' </summary>
''' <remarks></remarks>
Public Class GeoJSONColumn

#Region "Public Accessors"
    Public Name As String
    Public Type As String
    Public Length As Integer
#End Region
#Region "Constructors"
    Public Sub New(Key As String, Typ As String, Len As Integer)
        Name = Key
        Type = Typ
        Length = Len
    End Sub
#End Region

End Class
End Namespace
