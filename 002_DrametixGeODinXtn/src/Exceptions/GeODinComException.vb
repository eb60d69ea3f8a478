Namespace Exceptions

  ''' <summary>
  ''' GeODinComException associates a real exception
  ''' object with the application exception
  ''' </summary>
  Public Class GeODinComException
    Inherits ApplicationException

    ''' <summary>
    ''' constructors
    ''' </summary>
    Public Sub New()
      ' Chains to the message constructor, so ExceptionValue is -1.
      Me.New("GeODinComException")
    End Sub

    Public Sub New(ByVal message As String)
      MyBase.New(message)
      ' -1 marks that no value was supplied. The overloads taking a value store it unchanged.
      Me.ExceptionValue = -1
    End Sub

    Public Sub New(ByVal value As Integer, ByVal message As String)
      MyBase.New(message)
      Me.ExceptionValue = value
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
      MyBase.New(message, inner)
      Me.ExceptionValue = -1
    End Sub

    Public Sub New(ByVal value As Integer, ByVal message As String, ByVal inner As Exception)
      MyBase.New(message, inner)
      Me.ExceptionValue = value
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo,
                   ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
      ' Key must match the one written by GetObjectData. A missing entry makes GetInt32 throw.
      Me.ExceptionValue = info.GetInt32("ExceptionValue")
    End Sub

    ''' <param name="info"></param>
    ''' <param name="context"></param>
    ''' CA2229
    ''' <remarks>Derived classes must implement this method.</remarks>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo,
                                       ByVal context As System.Runtime.Serialization.StreamingContext)
      ' these lines are required only the class defines additional members.
      ' This sample defines the ExceptionValue member, which can be set
      ' in the constructor and must be retrieved here.
      MyBase.GetObjectData(info, context)
      info.AddValue("ExceptionValue", Me.ExceptionValue)
    End Sub

    ''' <summary>
    ''' ReadOnly, so it is set only in a constructor and stays fixed afterwards.
    ''' </summary>
    Public ReadOnly ExceptionValue As Integer

  End Class

End Namespace
