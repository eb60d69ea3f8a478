Imports System.Reflection
Imports ArcMapClassGeODin
Imports ArcMapClassGeODin.GeODin
Imports Drametix.GeODinXtn

''' <summary>
''' Starts a test behind the extension's licence check, which the GeODin stand-in always refuses:
''' the server object and the connection state where openProg leaves them after a passed check.
''' The host's ComObjectReset(True) ends it.
''' </summary>
Public Module BehindLicenceCheck

    Private ReadOnly ProgField As FieldInfo = GetType(ocGeODinApplication).GetField("Prog", BindingFlags.NonPublic Or BindingFlags.Static)

    Public Function Connect() As GeODin.GeODinApplication
        ProgField.SetValue(Nothing, Activator.CreateInstance(ocGeODinApplication.getProgType()))
        XtnBase.State.Activate(DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected)
        XtnBase.State.Activate(DCL.State.Veltavel_GeODinXtn_GeODin_SupportsGeoJSON)
        Return Server()
    End Function

    ''' <summary>The server object the extension holds, Nothing when it holds none.</summary>
    Public Function Server() As GeODin.GeODinApplication
        Return CType(ProgField.GetValue(Nothing), GeODin.GeODinApplication)
    End Function

End Module
