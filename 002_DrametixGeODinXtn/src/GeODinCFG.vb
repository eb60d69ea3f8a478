' Eagerly creates its only instance, reachable through Instance; the private constructor blocks
' others.
Imports log4net

Public NotInheritable Class GeODinCFG


#Region "Instance"
  Private Shared TheInstance As GeODinCFG = New GeODinCFG
  Public Shared Function Instance() As GeODinCFG
    Return TheInstance
  End Function
  Private Sub New()
  End Sub

#End Region
End Class
