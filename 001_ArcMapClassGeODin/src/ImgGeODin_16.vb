' Image indexes numbered consecutively. CommonNew is 0 and each following member is one higher, so
' inserting, removing or reordering a member shifts every later value and any image list ordered
' to match.
Option Explicit On
Option Strict On

Friend Enum ImgGeODin_16
    CommonNew = 0
    CommonEdit
    CommonOpen
    CommonUpdate

    CommonRemove
    CommonRename

    Databases

    DatabaseAdd

    ''' <summary>
    ''' Each connection kind has four adjacent entries: base, Disabled, Exception and Opened. The
    ''' same kind of grouping applies to the project, query and group entries below.
    ''' </summary>
    GoDBCnnADO
    GoDBCnnADO_Disabled
    GoDBCnnADO_Exception
    GoDBCnnADO_Opened

    GoDBCnnDAC
    GoDBCnnDAC_Disabled
    GoDBCnnDAC_Exception
    GoDBCnnDAC_Opened

    GeODin
    GoProject
    ProjectOpen
    GoProject_Disabled
    GoProject_Exception

    ObjectClass
    GoClassLOC_Disabled
    
    Objects
    GoQueryLOC_Exception

    MPointClass
    GoClassINV_Disabled

    MPoints
    GoQueryINV_Exception

    MXDFile
    GoClassXTN_Disabled

    GoQuery
    GoQuery_Disabled
    GoQuery_Exception

    GoGroup
    GoGroup_Disabled
    GoGroup_Exception

    QueryTwice

    GoQueryGLQ
    GoQueryGLQ_Disabled
    GoQueryGLQ_Exception

    QuerySQL

    QueryLyr
    QueryLyrUpdate
    QueryLyrSelect

    QueryExtentCurrent
    QueryExtentFixed
    QueryExtentFull

    QueryMinScale
    QueryMinScaleClear
    QueryMinScaleZoom
    QueryLock
    Group
    GroupLock

    ''' <summary>
    ''' Being last, xCount equals the number of members before it, 54 here. It can therefore serve
    ''' as the image count, provided it stays last.
    ''' </summary>
    xCount
End Enum
