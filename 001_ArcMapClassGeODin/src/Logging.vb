''' <summary>
''' Formats messages tagged with a level and a timestamp, then writes them line by line to the debug
''' output. log drops any call whose level is below _Level and builds a header line. When extra
''' strings are passed, it frames them between a dash rule and an equals rule. The four public
''' wrappers fix the level and pass their arguments on.
''' </summary>
Public Class Logging
    Public Enum EnumHandler
        Debuggging
        FileHandler
    End Enum
    ''' <summary>
    ''' log compares the values as numbers. A threshold of None (50) would drop every wrapper call,
    ''' since the highest level the wrappers pass is Critical (40).
    ''' </summary>
    Public Enum EnumLevel
        Message = 00
        Information = 10
        Warning = 20
        Exlamation = 30
        Critical = 40
        None = 50
    End Enum
    Private _Handler As EnumHandler = EnumHandler.Debuggging
    Private _Level As EnumLevel = EnumLevel.Message
    Private _Format As String

    Friend Message As String

    Sub log(ByVal aLevel As EnumLevel, ByVal aMessage As String, ByVal ParamArray args() As String)
        If aLevel < _Level Then
            Exit Sub
        End If
        Dim Mes As New List(Of String)
        ' In the Debuggging handler the stamp has the time only, e.g. "14:03:07.250" (12
        ' characters); any other handler puts the date first. The rules are 99 minus that length,
        ' so 87 characters here, and argument lines are indented by the same width.
        Dim tstmp As String = DateTime.Now.ToString(IIf(_Handler = EnumHandler.Debuggging, "", "yyyy'-'MM'-'dd' '") & "HH':'mm':'ss'.'fff")
        Mes.Add(String.Format("{0} {1,-12} {2}", tstmp, aLevel.ToString, aMessage))
        If args.Count > 0 Then
            Dim Spaces As String = Space(tstmp.Length)
            Mes.Add(StrDup(99 - tstmp.Length, "-"))
            For Ind = 0 To args.GetUpperBound(0)
                Mes.Add(String.Format("{0} {1}", Spaces, args(Ind)))
            Next
            Mes.Add(StrDup(99 - tstmp.Length, "="))
        End If
        Select Case _Handler
            Case EnumHandler.FileHandler
            Case Else
                For Each itm In Mes
                    Debug.Print(itm)
                Next
        End Select

    End Sub
    Public Sub Information(ByVal aMessage As String, ByVal ParamArray args() As String)
        log(EnumLevel.Information, aMessage, args)
    End Sub
    Public Sub Warning(ByVal aMessage As String, ByVal ParamArray args() As String)
        log(EnumLevel.Warning, aMessage, args)
    End Sub
    Public Sub Exlamation(ByVal aMessage As String, ByVal ParamArray args() As String)
        log(EnumLevel.Exlamation, aMessage, args)
    End Sub
    Public Sub Critical(ByVal aMessage As String, ByVal ParamArray args() As String)
        log(EnumLevel.Critical, aMessage, args)
    End Sub

End Class
