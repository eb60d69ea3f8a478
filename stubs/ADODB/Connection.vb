' Stands in for ADO (ADODB.Connection): the connection whose string the Data Link dialog edits.
Namespace ADODB

    ''' <summary>An ADO connection: here only its connection string.</summary>
    Public Class Connection
        Public Property ConnectionString As String = ""
    End Class

End Namespace
