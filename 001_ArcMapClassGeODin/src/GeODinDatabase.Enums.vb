' Declares the integer-backed enumerations used by the partial database class: kinds of SQL
' statement, database provider types, field names, field types and database states. The class also
' implements IGeODinTreeNode.
Partial Public Class GeODinDatabase
    Implements IGeODinTreeNode

    ''' <summary>
    ''' Unknown is 0, so a field of this type that is never assigned reads as Unknown.
    ''' </summary>
    Public Enum EnumDbSql As Integer
        Unknown = 0
        Cnt_LocGType = 1
        Cnt_MesGType = 2
        Cnt_MesGType_LOCREG = 3
        Cnt_MesGType_FILREG = 4
        Cnt_MesGType_PRBREG = 5
        Qry_LocGType_BASTAB = 6
        Qry_LocGType_LOCREG = 7
        Qry_LocGType_LOCREG_New = 8
        Qry_MesGType_LOCREG = 9
        Qry_MesGType_FILREG = 10
        Qry_MesGType_PRBREG = 11
        Qry_GlqGType = 12
        SYS_PROJECTS = 13
        SYS_GLQEXEC = 14
        SYS_PRJDEFS_QryOrGrp = 15
        SYS_PRJDEFS_Nodes = 16
        SYS_PRJDEFS_GLQEXEC = 17
        SYS_PRJDEFS_ROW = 18
        SYS_PRJDEFS_CNT = 19
        GLQ_EXECUTE_ROW = 20
        GLQ_EXECUTE_CNT = 21
        SYS_LOCTYPES = 22
        SYS_LOCTYPES_Cnt = 23
        SYS_LOC_BASTAB = 24
        SYS_LOC_BASTAB_OPT = 25
        SYS_INVTYPES = 26
        SYS_GenTypes_LocType = 27
        SYS_GenTypes_InvType = 28
        SYS_GenTypes_Else = 29
        APP_FieldExists = 30
        APP_TableExists = 31
        LOC_LOCREG_COUNT = 32
        LOC_LOCREG_INVID = 33
        LOC_LOCREG_WHERE_PrjID_AND = 34
        GLQ_LAYER_WHERE_PrjID_AND = 35
    End Enum

    ''' <summary>
    ''' NoValue (0) is the default for an unassigned value and is kept apart from Unknown (1).
    ''' </summary>
    Public Enum EnumDbTyp As Integer
        NoValue = 0
        Unknown = 1
        MsAccess = 2
        MsSdf = 3
        MSDAORA = 4
        ODBC = 5
        OraOLEDB = 6
        Oracle = 7
        SQLOLEDB = 8
    End Enum

    Public Enum EnumFieldName As Integer
        PrjID = 19976
        LocID = 19458
        InvID = 18952
        CoordX1 = 11782
        CoordY1 = 11270
        CoordZ1 = 10758
    End Enum

    ''' <summary>
    ''' Integer through GUID are single bits (2, 4, 8, 16, 32, 64), so they can be combined with Or
    ''' and tested with And.
    ''' </summary>
    Public Enum EnumFieldType As Integer
        Coord = 8198
        FiledType = 254
        FieldTypeInteger = 2
        FieldTypeDouble = 4
        FieldTypeString = 8
        FieldTypeDate = 16
        FieldTypeBlob = 32
        FieldTypeGUID = 64
    End Enum

    Public Enum EnumState As Integer
        DbsFailure = 1
        DbsInit = 2
        DbsOpen = 4
        DbsUsed = 8
        ''' <summary>
        ''' The combined states are bit sums: 9 is DbsUsed (8) Or DbsFailure (1), and 10 is DbsUsed
        ''' (8) Or DbsInit (2).
        ''' </summary>
        DbsUsedFailure = 9
        DbsUsedInit = 10
        FavoritesDuplicate = 16
        DbsErrorTarget = 32
        Unknown = 0
    End Enum

End Class
