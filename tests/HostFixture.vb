Imports Xunit

''' <summary>
''' Starts the ArcMap stand-in with the extension once, as the README's start does, for the tests
''' that run through the program as the host joins it.
''' </summary>
Public Class HostFixture
    Implements IDisposable

    Public ReadOnly App As ArcMap.HostApplication

    Public Sub New()
        App = ArcMap.ArcMapHost.Start(ArcMap.ArcMapHost.DefaultExtensionPath, False)
    End Sub

    Public ReadOnly Property Extension As ArcMapClassGeODin.GeODinExtension
        Get
            Return ArcMapClassGeODin.GeODinModule.gGeODin
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ArcMap.ArcMapHost.Shutdown()
    End Sub
End Class

<CollectionDefinition("Host")>
Public Class HostCollection
    Implements ICollectionFixture(Of HostFixture)
End Class
