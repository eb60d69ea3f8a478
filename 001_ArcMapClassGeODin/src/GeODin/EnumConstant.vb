' Enumerations of program states, tool kinds, configuration parameters, comparison results,
' generator types and document states. The enumProgState values other than zero are distinct bits:
' 1, 2, 4 and 8.
Namespace GeODin
    Public Enum enumProgState
        NotAvailable = 0
        Available = 1
        Running = 2
        Connected = 4
        Undefined = 8
    End Enum
End Namespace

Public Enum enumComToolType
    Unkown = 0

    JumpRequired = 1
    GloRequired = 2

    ''' <summary>
    ''' JumpHotlink is 5, the bits of JumpRequired (1) and ToolHotlink (4) together. ToolHotlink (4)
    ''' is declared after it, although it is the smaller value.
    ''' </summary>
    JumpHotlink = 5
    ToolHotlink = 4

    ToolSelection = 8

End Enum

Friend Enum GeODinConfigParameter
    FireDACConnection = 0
    ADOConnection = 1
    XtnADOConnection = 2
End Enum

Friend Enum GeODinDatabaseComparison
    Different = 0
    SameObjects = 1
    ObjA_DuplicateFavorit = 2
    ObjB_DuplicateFavorit = 3
    Duplicates = 4
End Enum

Friend Enum GeODinGenTypeEnum
    InvType = 0
    LocType = 1
    DatType = 2
End Enum

Friend Enum goxtnDocState
    goxtnDSNull = 0
    goxtnDSOnLoad = 1
    goxtnDSLoaded = 2
    goxtnDSOnOpen = 3
    goxtbDSOpened = 4
End Enum
