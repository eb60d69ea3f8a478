''' <summary>
''' Holds the running GeODinExtension; its constructor sets gGeODin.
''' </summary>
Public Module GeODinModule
    Public gGeODin As GeODinExtension
End Module
