Imports Xunit

''' <summary>
''' Starts the ArcMap stand-in with the extension once, as the README's start does, for the tests
''' that run through the program as the host joins it.
''' </summary>
Public Class HostFixture
    Implements IDisposable

    Public ReadOnly App As ArcMap.HostApplication
    ''' <summary>The GeODin folder the installation stand-in laid out (with geodin.ini).</summary>
    Public ReadOnly GeODinRoot As String

    Public Sub New()
        GeODinRoot = GeODin.GeODinInstall.Run()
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
