' Re-synchronises the database's in-memory query list with the project definitions stored in the
' database. The one-argument Refresh_Queries stamps each query of a project with the project's
' name, then refreshes the location, measurement and extension classes in that order. Each class
' is passed to its reload routines: Reload_PRJTYPES, Reload_PRJDEFS, Reload_GLQEXEC or
' Reload_XtnClass. Reload_PRJDEFS reads definition rows by SQL and matches them to queries by
' name: matched queries are updated, unmatched queries are refreshed or dropped, and unmatched
' definitions become new queries. All of these routines read and change the shared Queries list.
Option Compare Text
Option Explicit On

Imports System.Data.Common


Partial Public Class GeODinDatabase
    Implements IGeODinTreeNode

    '****************************************************************************************************
    '*** Section: Declaration ***************************************************************************
    '****************************************************************************************************

#Region "Declaration"

#End Region

    '****************************************************************************************************
    '*** Section: Methods *******************************************************************************
    '****************************************************************************************************

#Region "Methods"

    Public Function Refresh_Queries(ByVal aPrjID As String) As Integer

        Dim _PrjName As String

        ' The database's own project takes the database Name; any other ID is looked up in
        ' Projects, and an ID not found there is labelled "unknown Project".
        If aPrjID = PrjID Then
            _PrjName = Name
        Else
            Dim _Prj As GeODinProject = Projects.Find(Function(e) e.ID = aPrjID)

            If _Prj Is Nothing _
                Then _PrjName = "unknown Project" _
            Else _PrjName = _Prj.Name
        End If

        For Each _Qry In Database.Queries.FindAll(Function(e) e.PrjID = aPrjID)

            _Qry.PrjName = _PrjName

        Next

        ' The three classes are reloaded one after another, and the results of the first two calls
        ' are discarded.
        Call Refresh_Queries(aPrjID, GeODinQuery.EnumDesc.LocClass)
        Call Refresh_Queries(aPrjID, GeODinQuery.EnumDesc.MesClass)

        ' The result comes from the two-argument overload, which returns -1 for every class it
        ' accepts, so this call also yields -1.
        Return Refresh_Queries(aPrjID, GeODinQuery.EnumDesc.XtnClass)

    End Function

    '******************************************************************
    Public Function Refresh_Queries(ByVal aPrjID As String,
                                    ByVal aDesc As GeODinQuery.EnumDesc) As Integer
        '******************************************************************

        Select Case aDesc

            ' Location queries need three reloads: their group types, their node definitions from
            ' the database, and Reload_GLQEXEC.
            Case GeODinQuery.EnumDesc.LocClass

                Call Reload_PRJTYPES(aPrjID, GeODinQuery.EnumDesc.LocGType)
                Call Reload_PRJDEFS(aPrjID, GeODinQuery.EnumDesc.LocNode)
                Call Reload_GLQEXEC(aPrjID)

            Case GeODinQuery.EnumDesc.MesClass

                Call Reload_PRJTYPES(aPrjID, GeODinQuery.EnumDesc.MesGType)
                Call Reload_PRJDEFS(aPrjID, GeODinQuery.EnumDesc.MesNode)

            Case GeODinQuery.EnumDesc.XtnClass

                Call Reload_XtnClass(aPrjID)

            Case Else

                ' Any description other than the three classes raises an exception, so nodes and
                ' group types cannot be passed here directly.
                Throw New ArgumentException("Argument aDesc ind GeODinDatabase.Reload_PRJDEFS()")

        End Select

        ' The value is the same whatever the reload calls return.
        Return -1

    End Function

    '******************************************************************
    Public Function Reload_XtnClass(ByVal aPrjID As String) As Integer
        '******************************************************************

        Dim _sleep As Integer

        ' The value later passed to each query's Refresh is chosen here. For the database's own
        ' project it is 0 when the DbsFailure bit is set in _State and -1 otherwise. For another
        ' project it is 0 when the project is missing or flagged PrjUnknown. For example, an ID
        ' absent from Projects gives 0.
        If PrjID = aPrjID Then

            If (_State And GeODinDatabase.EnumState.DbsFailure) <> 0 _
                Then _sleep = 0 _
            Else _sleep = -1

        Else

            Dim _Prj = Projects.Find(Function(e) e.ID = aPrjID)

            If _Prj Is Nothing OrElse (_Prj.State And GeODinProject.StateEnum.PrjUnknown) = GeODinProject.StateEnum.PrjUnknown _
                Then _sleep = 0 _
            Else _sleep = -1

        End If

        ' Every query of the project is refreshed, whatever its description.
        For Each _qry In Queries.FindAll(Function(e) e.PrjID = aPrjID)

            _qry.Refresh(_sleep)

        Next

        Return 0

    End Function

    '******************************************************************
    Public Function Reload_PRJTYPES(ByVal aPrjID As String,
                                    ByVal aDesc As GeODinQuery.EnumDesc) As Integer
        '******************************************************************

        Dim mDefs = Queries.FindAll(Function(e) e.PrjID = aPrjID AndAlso e.QryDesc = aDesc)

        '******************************************************************

        For Each _qry In mDefs

            ' Only queries already in the list are refreshed with -1; no definitions are read from
            ' the database here.
            _qry.Refresh(-1)

        Next

        '******************************************************************

    End Function

    '******************************************************************
    Public Function Reload_PRJDEFS(ByVal aPrjID As String,
                                   ByVal aDesc As GeODinQuery.EnumDesc) As Integer
        '******************************************************************

        Dim _stm As String

        ' The two column names passed to getDbSql depend on the node kind. For example, LocNode
        ' uses LOCQUERY and LOCGROUP, and MesNode uses MESQUERY and MESGROUP.
        Select Case aDesc

            Case GeODinQuery.EnumDesc.LocNode

                _stm = getDbSql(EnumDbSql.SYS_PRJDEFS_Nodes,
                                aPrjID, "LOCQUERY", "LOCGROUP")

            Case GeODinQuery.EnumDesc.MesNode

                _stm = getDbSql(EnumDbSql.SYS_PRJDEFS_Nodes,
                                aPrjID, "MESQUERY", "MESGROUP")

            Case Else

                Throw New ArgumentException("Argument aDesc ind GeODinDatabase.Reload_PRJDEFS()")

        End Select

        ' Each row becomes an anonymous record of four untyped fields, and the rows are read once
        ' into a list.
        Dim mDefs = (From row In Me.DbReadDataTable(_stm)
                     Select OBJ_ID = row("OBJ_ID"),
                            OBJ_DESC = row("OBJ_DESC"),
                            OBJ_NAME = row("OBJ_NAME"),
                            OBJ_COUNT = row("OBJ_COUNT")).ToList

        For Each o In mDefs

            With o

            End With

        Next

        '******************************************************************
        '** looking for NEW and REMAINING *********************************
        '******************************************************************

        Dim mNewQrys = (From Qry In Queries Where Qry.PrjID = aPrjID And Qry.QryDesc = aDesc Select Qry).ToList

        For Each o In mNewQrys

            With o

            End With

        Next

        ' mNewQrys holds the existing queries for this project and description. The inner join
        ' pairs each query with every definition of the same name and updates it with that
        ' definition's ID, description and count.
        Dim mRemaining = (From Qry In mNewQrys
                          Join Def In mDefs
                          On Qry.Name Equals Def.OBJ_NAME
                          Select XQry = Qry, XDef = Def).ToList

        For Each o In mRemaining

            With o

                .XQry.Refresh(.XDef.OBJ_ID, .XDef.OBJ_DESC, .XDef.OBJ_COUNT)

            End With

        Next

        '******************************************************************
        '** looking for UNMATCHED QUERIES *********************************
        '******************************************************************

        Dim mOld = From Qry In mNewQrys
                   Group Join Def In mDefs
                   On Qry.Name Equals Def.OBJ_NAME
                   Into Group
                   From Def In Group.DefaultIfEmpty
                   Where Def Is Nothing
                   Select Qry

        ' Queries with no matching definition are kept and refreshed with 0 only when FClassExists
        ' is set; otherwise they are taken out of Queries. mOld enumerates the separate mNewQrys
        ' list, so removing items from Queries does not disturb the loop.
        For Each _Qry In mOld.ToList

            If _Qry.State(GeODinQuery.EnumState.FClassExists) _
                Then _Qry.Refresh(0) _
            Else Queries.Remove(_Qry)

        Next

        '******************************************************************
        '** looking for UNMATCHED DEFINITIONS *****************************
        '******************************************************************

        Dim mNew = From Def In mDefs
                   Group Join Qry In mNewQrys
                   On Def.OBJ_NAME Equals Qry.Name
                   Into Group
                   From Qry In Group.DefaultIfEmpty
                   Where Qry Is Nothing
                   Select Def

        ' Definitions whose name matches no existing query become new GeODinQuery objects. The
        ' match is made against mNewQrys, captured before this loop, so the queries added here
        ' cannot match later definitions.
        For Each o In mNew.ToList

            With o

                Me.Queries.Add(New GeODinQuery(Me, aPrjID, aDesc, .OBJ_DESC, .OBJ_NAME, .OBJ_COUNT))

            End With

        Next

        ' -1 is returned after every pass, whether or not anything was changed.
        Return -1

    End Function

#End Region

End Class
