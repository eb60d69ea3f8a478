''' <summary>
''' Enumerations and a definition structure for updates, query extents and database sources. The
''' three extent enums share the values 2, 4 and 8, so casting between them keeps CurrentExtent,
''' FixedExtent and FullExtent aligned. geodinDBSource composites are bit unions: RegSys &amp;HC is
''' REG (4) plus SYS (8), UsrRegSys &amp;HE adds USR (2), LostReg is Lost (&amp;H10) plus REG, and
''' DropLost is Drop (&amp;H20) plus Lost. geodinDBShortDef's constructor casts any Integer to
''' geodinDBSource without checking it and sets Parameter to an empty string when none is given.
''' </summary>
Public Module oxModul
    Public Enum geodinUpdateType
        UseDefault = 1
        Normal = 2
        [Extent_Active] = 8
        [Extent_Fixed] = 12
    End Enum

    Public Enum geodinQueryExtentType
        ParentExtent = 0
        NotSpecified = 1
        CurrentExtent = 2
        FixedExtent = 4
        FullExtent = 8
    End Enum
    Public Enum geodinQueryExtentType4DB
        ParentExtent = 0
        CurrentExtent = 2
        FixedExtent = 4
        FullExtent = 8
    End Enum
    Public Enum geodinQueryExtentType4Xtn
        CurrentExtent = 2
        FixedExtent = 4
        FullExtent = 8
    End Enum
    Public Enum geodinDBSource
        None = 0
        USR = &H2
        REG = &H4
        SYS = &H8
        [RegSys] = &HC
        [UsrRegSys] = &HE

        [Lost] = &H10
        [LostReg] = &H14
        [LostSYS] = &H18

        [Drop] = &H20
        [DropLost] = &H30

    End Enum
    Public Enum geodinRegDBProjectList
        Kennung = 0
        Name = 1
        Name2 = 2
        Autor = 5
        Datum = 6
    End Enum

    Public Structure geodinDBShortDef
        Property Name As String
        Property DACConnection As String
        Property ADOConnection As String
        Property Source As geodinDBSource
        Property Parameter As String

        Public Sub New(ByVal aName As String, aDACConnection As String, aADOConnection As String, aSource As Integer, Optional aParameter As String = "")
            Me.Name = aName
            Me.DACConnection = aDACConnection
            Me.ADOConnection = aADOConnection
            Me.Source = CType(aSource, geodinDBSource)
            Me.Parameter = aParameter
        End Sub
    End Structure

End Module
