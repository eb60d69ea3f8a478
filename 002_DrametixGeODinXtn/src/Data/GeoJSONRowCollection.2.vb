' Lazily yields each entry of GJRowList as an IRow to callers.
Namespace Data

	Partial Public Class GeoJSONRowCollection
		Implements IRowCollection

		Public Iterator Function Rows() As IEnumerable(Of IRow)
			For Each Row In GJRowList
				Yield Row
			Next
		End Function
	End Class
End Namespace
