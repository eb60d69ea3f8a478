Imports System

Namespace GeoJSON.Exceptions
  ''' <summary>
  ''' Exception type for GeoJSON parsing failures, created with a fixed default message, a caller's
  ''' message, or a message plus the exception that caused it.
  ''' </summary>
  <Serializable> _
  Public Class ParsingException
    Inherits Exception

    #Region "Constructors"

    ''' <summary>
    ''' Default message, used when the caller gives none.
    ''' </summary>
    Public Sub New()
      MyBase.New("Could not parse GeoJSON Response.")
    End Sub

    Public Sub New(ByVal message As String)
      MyBase.New(message)
    End Sub

    ''' <summary>
    ''' The message is taken ByRef but only read here, and the inner exception becomes
    ''' InnerException.
    ''' </summary>
    Public Sub New(ByRef message As String, ByVal inner As Exception)
      MyBase.New(message, inner)
    End Sub

    #End Region
  End Class
End Namespace
