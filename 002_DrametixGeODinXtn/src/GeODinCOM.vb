' Holds one eagerly created instance returned by Instance; the private constructor prevents
' creating others.
Imports log4net
Public NotInheritable Class GeODinCOM

#Region "Instance"
  Private Shared TheInstance As GeODinCOM = New GeODinCOM()
  Public Shared Function Instance() As GeODinCOM
    Return TheInstance
  End Function
  Private Sub New()
  End Sub

#End Region '"Instance"
End Class
