''' <summary>
''' Value type with public fields for an ID, name, alias, user and date.
''' </summary>
Public Structure PrjRow
    Public PRJ_ID As String
    Public PRJ_NAME As String
    Public PRJ_ALIAS As String
    Public PRJ_USER As String
    Public PRJ_DATE As DateTime
End Structure
