' An application exception the SQL builder dialog catches when it writes new SQL back to its
' query, showing the message after closing. Its serialization members defer to the base class.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class GoQueryUpdateException
   Inherits ApplicationException

   Public Sub New()
      ' Without an argument, the type name becomes the message.
      Me.New("GoQueryUpdateException")
   End Sub

   Public Sub New(ByVal message As String)
      MyBase.New(message)
   End Sub

   Public Sub New(ByVal message As String, ByVal inner As Exception)
      MyBase.New(message, inner)
   End Sub

   Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.New(info, context)
   End Sub

   Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.GetObjectData(info, context)
   End Sub

End Class
