Namespace Data
''' <summary>
''' One row of a row collection: its values are read by column name.
''' </summary>
Public Interface IRow
    Function Value(Name As String) As Object
End Interface
End Namespace
