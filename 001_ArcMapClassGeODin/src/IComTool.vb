''' <summary>
''' A GeODin COM tool as GeODinObject.Tools lists it; ComToolBase implements it.
''' </summary>
Public Interface IComTool
    Property [Type] As enumComToolType
    ReadOnly Property Group As String
    Property Name As String
    ReadOnly Property Text As String
    Property Layout As String
    ReadOnly Property GloExclamation As Short
    Property MethID As Integer
    Property MethSubID As Integer
End Interface
