Imports Drametix.GeODinXtn
Imports Drametix.GeODinXtn.Exceptions
Imports Xunit

''' <summary>
''' The state registry and the application exception levels the extension relies on.
''' </summary>
Public Class LibraryRulesTests

    <Fact>
    Public Sub StateClassActivatesOnceAndDeactivates()
        ' XtnBase.State is the shared registry; the last assertion shows that it is the same
        ' instance StateClass.Istance() returns.
        Dim State = XtnBase.State
        Dim Key = DCL.State.Veltavel_GeODinXtn_GeODin_SupportsGeoJSON
        ' Activating the same key twice, and activating an empty key, must not throw; the key
        ' stays active.
        State.Activate(Key)
        State.Activate(Key)
        State.Activate("")
        Assert.True(State.Contains(Key))
        ' Lookups are case-sensitive.
        Assert.False(State.Contains(Key.ToUpper))
        State.Deactivate(Key)
        Assert.False(State.Contains(Key))
        ' Deactivating a key that is no longer active is harmless.
        State.Deactivate(Key)
        Assert.Same(State, StateClass.Istance())
    End Sub

    <Fact>
    Public Sub AppExceptionLevels()
        ' The extension's loggers create the repository whose level map is read.
        log4net.LogManager.GetLogger(GetType(LibraryRulesTests))
        Dim Inner As New InvalidOperationException("inner")
        ' BuildERROR sets the level "ERROR", the help link and the inner exception together.
        Dim E = AppException.BuildERROR("failed", "help.chm", Inner)
        Assert.Equal("ERROR", E.ExcLevel)
        Assert.Equal("help.chm", E.HelpLink)
        Assert.Same(Inner, E.InnerException)
        Assert.Equal(log4net.Core.Level.Error, E.LogLevel())
        Assert.Equal(log4net.Core.Level.Warn, AppException.BuildWARN("careful", Nothing).LogLevel())
        ' An exception with no level, or with an unknown level name, maps to Fatal.
        Assert.Equal(log4net.Core.Level.Fatal, New AppException("plain").LogLevel())
        Dim Unknown = New AppException("x") With {.ExcLevel = "NOSUCHLEVEL"}
        Assert.Equal(log4net.Core.Level.Fatal, Unknown.LogLevel())
    End Sub

End Class
