' An ApplicationException that carries a log level name in ExcLevel next to the message and inner
' exception, so whoever catches it can log it at a matching log4net level. Every constructor sets
' the name to "FATAL". The shared BuildERROR and BuildWARN factories construct with that default,
' then overwrite it with "ERROR" or "WARN" and set HelpLink. The name survives serialization
' because GetObjectData and the serialization constructor use the same "ExcLevel" key, and
' LogLevel turns the name into a log4net Level.
Imports log4net
Imports log4net.Core

Namespace Exceptions

  ''' <summary>
  ''' AppException associates a real exception
  ''' object with the application exception
  ''' </summary>
  Public Class AppException
    Inherits ApplicationException

    ''' <summary>
    ''' Level name that LogLevel looks up in a log4net LevelMap; it is a public field, so callers
    ''' may still change it after construction.
    ''' </summary>
    Public ExcLevel As String

    ''' <summary>
    ''' constructors
    ''' </summary>
    Public Sub New()
      Me.New("GeODinXtnException")
      ExcLevel = "FATAL"
    End Sub

    Public Sub New(ByVal message As String)
      MyBase.New(message)
      ExcLevel = "FATAL"
    End Sub

    Public Sub New(ByVal value As Integer, ByVal message As String)
      MyBase.New(message)
      ExcLevel = "FATAL"
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
      MyBase.New(message, inner)
      ExcLevel = "FATAL"
    End Sub

    Public Sub New(ByVal value As Integer, ByVal message As String, ByVal inner As Exception)
      MyBase.New(message, inner)
      ExcLevel = "FATAL"
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo,
                   ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
      ' Reads the key written by GetObjectData; renaming either side breaks the round trip.
      ExcLevel = info.GetString("ExcLevel")
    End Sub

    ''' <param name="info"></param>
    ''' <param name="context"></param>
    ''' CA2229
    ''' <remarks>Derived classes must implement this method.</remarks>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo,
                                       ByVal context As System.Runtime.Serialization.StreamingContext)
      ' these lines are required only the class defines additional members.
      ' This class defines the ExcLevel member, which is set
      ' in the constructor and must be stored here.
      MyBase.GetObjectData(info, context)
      info.AddValue("ExcLevel", ExcLevel)
    End Sub

    Public Function LogLevel() As Level
      ' Uses the first log4net repository's LevelMap; with no repository, or a lookup that yields
      ' Nothing, the outer If falls back to Level.Fatal. Example: ExcLevel "WARN" with a default
      ' repository gives Level.Warn.
      Return If(If(LogManager.GetAllRepositories.Any, LogManager.GetAllRepositories.FirstOrDefault.LevelMap(Me.ExcLevel), Nothing), Level.Fatal)
    End Function

    Public ReadOnly Property HelpFilePath As String
      Get
        Return Nothing
      End Get
    End Property
    Public ReadOnly Property HelpKeyword As String
      Get
        Return Nothing
      End Get
    End Property

    Public Shared Function BuildERROR(ByVal message As String, ByVal helplink As String, Optional ByVal inner As Exception = Nothing) As AppException
      Dim _Exception As AppException = New AppException(message, inner)
      _Exception.ExcLevel = "ERROR"
      _Exception.HelpLink = helplink
      Return _Exception
    End Function

    Public Shared Function BuildWARN(ByVal message As String, ByVal helplink As String, Optional ByVal inner As Exception = Nothing) As AppException
      Dim _Exception As AppException = New AppException(message, inner)
      _Exception.ExcLevel = "WARN"
      _Exception.HelpLink = helplink
      Return _Exception
    End Function

  End Class

End Namespace
