' Provides one eagerly created shared instance through Instance; its error-handling and utility
' regions hold no members.
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports log4net

Public NotInheritable Class GeODinDBI
#Region "Instance"
  Private Shared TheInstance As GeODinDBI = New GeODinDBI()
  Public Shared Function Instance() As GeODinDBI
    Return TheInstance
  End Function
  Private Sub New()
  End Sub
#End Region

#Region "ErrorHandling"

#End Region '"ErrorHandling"

#Region "Common utilities"

#End Region '"Common utilities"
End Class
