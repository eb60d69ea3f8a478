' Contract for an explorer that selects items, shows or hides, and tries to return a selected
' query.
Option Explicit On
Option Strict On

Public Interface IXtnExplorer
    Sub SelectItem(ByVal Item As Object)
    Function TrySelectedQuery(ByRef Query As GeODinQuery) As Boolean
    Sub Show(ByVal Show As Boolean)
End Interface
