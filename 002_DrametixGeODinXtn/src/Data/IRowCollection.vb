Namespace Data
''' <summary>
''' A collection of rows, as handed to the feature class builders.
''' </summary>
Public Interface IRowCollection
    Function IRows() As IEnumerable(Of IRow)
End Interface
End Namespace
