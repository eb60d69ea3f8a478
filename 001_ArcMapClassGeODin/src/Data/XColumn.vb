' Turns a GeoJSON column description into an ArcObjects field, copying length and name and mapping
' the .NET type name to a geodatabase field type; Option Compare Text makes that mapping ignore
' case, so "system.string" matches like "System.String".
Option Compare Text
Namespace Data
  Public Class XColumn
    Inherits Drametix.GeODinXtn.Data.GeoJSONColumn

    Public Sub New(ByVal Key As String, ByVal Typ As String, ByVal Len As Integer)
      MyBase.New(Key, Typ, Len)
    End Sub

    Public Function Field() As ESRI.ArcGIS.Geodatabase.IField
      Dim Result As New ESRI.ArcGIS.Geodatabase.Field
      With CType(Result, ESRI.ArcGIS.Geodatabase.IFieldEdit)
        .Length_2 = Me.Length
        .Name_2 = Me.Name
        ' The alias swaps dots for underscores, e.g. "site.depth" becomes "site_depth", while Name
        ' keeps the dots.
        .AliasName_2 = Replace(Me.Name, ".", "_")

        ' Int64 is mapped to the Integer field type, Decimal shares Double, and any unlisted type
        ' name falls back to Integer.
        Select Case Me.Type
          Case "System.Int32", "System.Int64"
            .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
          Case "System.String"
            .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
          Case "System.Double"
            .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
          Case "System.Decimal"
            .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
          Case "System.DateTime"
            .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDate
          Case Else
            .Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End Select

      End With

      Return DirectCast(Result, ESRI.ArcGIS.Geodatabase.IField)
    End Function
  End Class
End Namespace
