' Reads project, query-definition and geotype metadata from a GeODin database and turns the
' results into project rows, query entries and key/description pairs. Every read builds its SQL
' through getDbSql or an inline template and runs it through createDBCommand. Results flow into
' the shared Projects and Queries collections through ReadDBProjects, ReadDBQueries and
' ReadDBQueries_01. ReadDbGTypes dispatches to the geotype readers that ReadDBQueries relies on.
' Option Compare Text makes the string comparisons of project IDs below, such as PrjID <> pPrjID,
' case-insensitive.
Option Compare Text

Imports System.Data
Imports System.Data.OleDb
Imports log4net
Imports System.Linq
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Drametix.GeODin.Interop.Interop

Partial Public Class GeODinDatabase
    Implements IGeODinTreeNode 'To Provide Update of Connection State and Project Treenode Text

    ' Collection for project management

    #Region "read project / query details from the database"
    ''' <summary>
    ''' Erzeugt eine Liste der Projekte, die die im Configurationsdialog definierte Projekt-Abfrage erfüllen.
    ''' </summary>
    ''' <param name="aPrjID">Wildcard-Project-ID</param>
    ''' <returns>Liste der Projekt-Attribute. Kann kein Element enthalten aber keinen NULL-Wert.</returns>
    ''' <remarks></remarks>
    Friend Function ReadDBPrjRows(Optional ByVal aPrjID As String = "%") As List(Of PrjRow)
        '
        Dim retList As New List(Of PrjRow)

        ' The project list is only read when ConfigUniqueLocationID is 0; for any other value the
        ' caller receives the empty list, never Nothing.
        If ConfigUniqueLocationID = 0 Then
            Dim sqlstr As String
            Dim dbCmd As System.Data.IDbCommand

            'Alle Projekte eintragen
            sqlstr = getDbSql(EnumDbSql.SYS_PROJECTS, ConfigProjectListDataSource, aPrjID)
            ' This call sits outside the Try, so a failure while creating the command propagates
            ' to the caller instead of being logged here.
            dbCmd = createDBCommand(sqlstr)
            Try
                Using dbReader As IDataReader = dbCmd.ExecuteReader
                    Try
                        Dim dt As New DataTable
                        dt.Load(dbReader)
                        ' Null names and aliases fall back to Chr(191), the PRJ_ID and a question
                        ' mark; for PRJ_ID "P7" this gives Chr(191) & "P7?". A null user becomes
                        ' "" and a null date becomes Nothing. IIf evaluates both branches, so the
                        ' fallback text is built for every row.
                        retList = (From row In dt.AsEnumerable Select New PrjRow With {.PRJ_ID = row("PRJ_ID"), .PRJ_NAME = IIf(IsDBNull(row("PRJ_NAME")),
                                                                                                    Chr(191) + row("PRJ_ID") + "?",
                                                                                                    row("PRJ_NAME")),
                                .PRJ_ALIAS = IIf(IsDBNull(row("PRJ_ALIAS")),
                                                 Chr(191) + row("PRJ_ID") + "?",
                                                 row("PRJ_ALIAS")),
                                .PRJ_USER = IIf(IsDBNull(row("PRJ_USER")),
                                                 "",
                                                 row("PRJ_USER")),
                                .PRJ_DATE = IIf(IsDBNull(row("PRJ_DATE")),
                                                 Nothing,
                                                 row("PRJ_DATE"))}).ToList()
                    Catch ex As Exception
                        ' A failure while loading or mapping rows is only logged, so retList stays
                        ' empty rather than partly filled.
                        Log.Warn(String.Format("{0}:: ProjectListDataSource '{1}' could not be used", LogID, ConfigProjectListDataSource), ex)
                    End Try
                End Using

            Catch ex As Exception
                ' Failures of ExecuteReader itself land here; the log text depends on whether
                ' DbTblExists reports the configured data source.
                If DbTblExists(ConfigProjectListDataSource) Then
                    Log.Warn(String.Format("{0}:: ProjectListDataSource '{1}' could not be found", LogID, ConfigProjectListDataSource), ex)
                Else
                    Log.Warn(String.Format("{0}:: ProjectListDataSource '{1}' could not be used", LogID, ConfigProjectListDataSource), ex)
                End If
            Finally
                ' The command is disposed on every path, including after either catch.
                dbCmd.Dispose()
            End Try
        End If
        '
        Return retList
        '
    End Function

    ''' <summary>
    ''' Trägt alle gefundenen Projekte unter Berücksichtigung der definierten Projekt-Abfrage in die Projektliste ein.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ReadDBProjects(Optional ByVal aPrjID As String = "%")
        '
        For Each prjRow In ReadDBPrjRows(aPrjID)
            ' Each row is handed to Projects.update; when the list is empty, nothing changes.
            Projects.update(Me, prjRow)
        Next
        '
    End Sub

    ''' <summary>
    ''' Adds to Queries one entry per query kind and geotype found for the project. ReadDbGTypes is
    ''' not guarded here, so exceptions from the readers it calls reach the caller.
    ''' </summary>
    Friend Sub ReadDBQueries(ByVal aPrjID As String)
        '
        Dim pPrjID As String = aPrjID
        '
        Dim qryArr() As GeODinQuery.EnumDesc = {GeODinQuery.EnumDesc.LocNode, _
                                                GeODinQuery.EnumDesc.GlqGType, _
                                                GeODinQuery.EnumDesc.MesNode}


        ' When the requested project is not the current one (compared case-insensitively), or
        ' _UniqueLocID is 1, the LOC and MES geotype kinds are read as well. The node and GLQ
        ' kinds are read in every case.
        If PrjID <> pPrjID OrElse _UniqueLocID = 1 Then qryArr = {GeODinQuery.EnumDesc.LocGType, _
                                                                  GeODinQuery.EnumDesc.LocNode, _
                                                                  GeODinQuery.EnumDesc.GlqGType, _
                                                                  GeODinQuery.EnumDesc.MesGType, _
                                                                  GeODinQuery.EnumDesc.MesNode}
        ' The kinds are processed in array order, so the entries for a project are added grouped
        ' by kind.
        For Each qryType In qryArr
            For Each gtype In ReadDbGTypes(pPrjID, qryType)
                ' An entry counts as a duplicate when it has the same project, kind and
                ' description key, so calling this repeatedly adds no duplicate queries.
                If Not Queries.Exists(Function(qry) qry.PrjID = pPrjID AndAlso qry.QryDesc = qryType AndAlso qry.Desc = gtype.Key) Then
                    Queries.Add(New GeODinQuery(Me,
                                                pPrjID,
                                                qryType,
                                                gtype.Key, gtype.Value))
                End If
            Next
        Next
        '
    End Sub
    ''' <summary>
    ''' Erzeugt eine Liste der Projektstandard-Queries, die die im Configurationsdialog definierte Projekt10-Abfrage erfüllen.
    ''' </summary>
    ''' <param name="aPrjID">Wildcard-Project-ID</param>
    ''' <remarks></remarks>
    Friend Sub ReadDBQueries_01(ByVal aPrjID As String, Optional ByVal aDescString As String = "%")
        '
        Dim sqlstr As String
        '
        Try
            ' For the current project the name column is returned as an empty literal without a
            ' join; for other projects it comes from LOCPRMGR through a LEFT JOIN, which keeps
            ' definitions that have no LOCPRMGR row with a null name.
            If aPrjID = PrjID Then
                sqlstr = "SELECT '' AS PRJ_NAME, GEODIN_SYS_PRJDEFS.PRJ_ID, GEODIN_SYS_PRJDEFS.OBJ_DESC, GEODIN_SYS_PRJDEFS.OBJ_ID, GEODIN_SYS_PRJDEFS.OBJ_NAME, " & _
                         "GEODIN_SYS_PRJDEFS.OBJ_OWNER " & _
                         "FROM GEODIN_SYS_PRJDEFS " & _
                         "WHERE ( GEODIN_SYS_PRJDEFS.PRJ_ID = '{0}' ) " & _
                         "AND ( GEODIN_SYS_PRJDEFS.OBJ_DESC LIKE '{1}' ) " & _
                         "ORDER BY GEODIN_SYS_PRJDEFS.PRJ_ID DESC , GEODIN_SYS_PRJDEFS.OBJ_DESC, GEODIN_SYS_PRJDEFS.OBJ_ID, GEODIN_SYS_PRJDEFS.OBJ_NAME DESC"
            Else
                sqlstr = "SELECT " & _
                         "LOCPRMGR.PRJ_NAME, " & _
                         "GEODIN_SYS_PRJDEFS.PRJ_ID, " & _
                         "GEODIN_SYS_PRJDEFS.OBJ_DESC, " & _
                         "GEODIN_SYS_PRJDEFS.OBJ_ID, " & _
                         "GEODIN_SYS_PRJDEFS.OBJ_NAME, " & _
                         "GEODIN_SYS_PRJDEFS.OBJ_OWNER " & _
                         "FROM GEODIN_SYS_PRJDEFS LEFT JOIN " & _
                         "LOCPRMGR ON GEODIN_SYS_PRJDEFS.PRJ_ID = LOCPRMGR.PRJ_ID " & _
                         "WHERE ( GEODIN_SYS_PRJDEFS.PRJ_ID = '{0}' ) " & _
                         "AND ( GEODIN_SYS_PRJDEFS.OBJ_DESC LIKE '{1}' ) " & _
                         "ORDER BY GEODIN_SYS_PRJDEFS.PRJ_ID DESC , GEODIN_SYS_PRJDEFS.OBJ_DESC, GEODIN_SYS_PRJDEFS.OBJ_ID, GEODIN_SYS_PRJDEFS.OBJ_NAME DESC"
            End If

            ' Single quotes are doubled so both values fit inside the quoted SQL literals. The
            ' description is uppercased before the LIKE; with the default "%" every OBJ_DESC
            ' matches, and "loc%" becomes LIKE 'LOC%'.
            sqlstr = String.Format(sqlstr, Replace(aPrjID, "'", "''"), Replace(aDescString.ToUpper, "'", "''"))
            ' The Using disposes the command even when the reader or the row loop throws.
            Using dbCmd As System.Data.IDbCommand = createDBCommand(sqlstr)
                '
                Try
                    Using dqReader As IDataReader = dbCmd.ExecuteReader
                        Try
                            While dqReader.Read
                                ' Each row goes to Queries.update, with null PRJ_NAME and
                                ' OBJ_OWNER turned into empty strings.
                                Queries.update(Me,
                                               dqReader("PRJ_ID"),
                                               IIf(IsDBNull(dqReader("PRJ_NAME")), "", dqReader("PRJ_NAME")),
                                               dqReader("OBJ_DESC"),
                                               dqReader("OBJ_ID"),
                                               dqReader("OBJ_NAME"),
                                               IIf(IsDBNull(dqReader("OBJ_OWNER")), "", dqReader("OBJ_OWNER")))
                            End While
                        Catch x As Exception
                            ' A failure in the middle of the read loop keeps the rows already
                            ' passed to Queries.update and is logged as critical.
                            gGeODin.Log.Critical(String.Format("GeODinDatabase.ReadDBQueries:: {0}-Liste konnte nicht erstellt werden!", aDescString), sqlstr, x.Message, x.StackTrace)
                        End Try
                    End Using
                Catch ex As Exception
                    ' Execution failures are logged as a warning only, so the caller sees no
                    ' exception.
                    gGeODin.Log.Warning("GeODinDatabase.ReadDBQueries:: SQL-Abfrage konnte nicht ausgeführt werden!", sqlstr, ex.Message, ex.StackTrace)
                End Try
            End Using
            '
        Catch ex As Exception
            ' This outer handler catches failures while building the SQL or creating the command.
            gGeODin.Log.Critical("GeODinDatabase.ReadDBQueries:: DB-Kommando konnte nicht erstellt werden!", ex.Message, ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Gibt eine Liste der GeODin-Geotypen, die in dem Projekt vorkommen.
    ''' </summary>
    ''' <param name="aPrjID">die zu untersuchende Projekt-Id</param>
    ''' <param name="aQryDesc">ein GeODinQuery.Description Element um den Objekttyp einzugrenzen</param>
    ''' <returns>Liste der GeODin-Geotypen</returns>
    ''' <remarks></remarks>
    Friend Function ReadDbGTypes(ByVal aPrjID As String, ByVal aQryDesc As GeODinQuery.EnumDesc) As List(Of KeyValuePair(Of String, String))
        '
        Dim sqlstr As String
        ' This initial list is always replaced by one of the branches below, or the method throws.
        Dim gtypes As New List(Of KeyValuePair(Of String, String))
        '
        Select Case aQryDesc
            ' LocGType uses the location geotypes, the node kinds use the query or group reader,
            ' MesGType uses the inventory types, and GlqGType uses the stored GLQ queries.
            Case GeODinQuery.EnumDesc.LocGType
                gtypes = ReadDbGTypesLoc(aPrjID)
            Case GeODinQuery.EnumDesc.LocNode, GeODinQuery.EnumDesc.MesNode
                gtypes = ReadDbQryOrGrp(aPrjID, aQryDesc)
            Case GeODinQuery.EnumDesc.MesGType
                gtypes = ReadDbInvTypes(aPrjID)
            Case GeODinQuery.EnumDesc.GlqGType
                gtypes = ReadDbGlqQueries(aPrjID)
            Case Else
                gtypes = Nothing
                ' Any other kind is logged as critical and raises an ApplicationException, so the
                ' caller never receives Nothing.
                sqlstr = String.Format("Function GeODinDatabase.ReadDbGTypes does not support GeODinQuery.Desc »{0}«!", aQryDesc.ToString)
                gGeODin.Log.Critical(sqlstr)
                Throw New ApplicationException(sqlstr)
        End Select
        '
        Return gtypes
        '
    End Function
    ''' <summary>
    ''' Ermittelt die zu lesende Baustein-Tabelle zu einer LOC-ID aus der ABSCNFLOC-Tabelle.
    ''' </summary>
    ''' <param name="aLOCID">LOC-ID</param>
    ''' <returns>Name der Baustein-Tabelle</returns>
    ''' <remarks> 
    ''' Wenn nicht die Baustein-Tabelle der LOC-Eigenschaften in der ABSCNFLOC-Tabelle 
    ''' angegeben ist, so wird die Baustein-Tabelle aus der GEODIN_SYS_LOC0xx-Tabelle benutzt. 
    ''' </remarks>
    Friend Function ReadDbLocBasTab(ByVal aLOCID As Object) As String
        ' Stays unassigned when the catch runs, so the method then returns Nothing.
        Dim pLocBasTab As String
        Dim sqlstr As String
        ' Declared before the Try so that the Finally can dispose whichever command was last
        ' created.
        Dim dbCmd As System.Data.IDbCommand = Nothing
        Dim pScalar As Object
        '
        Try
            ' The optional base-table entry is tried first; only when it yields no value is the
            ' default entry read.
            sqlstr = getDbSql(EnumDbSql.SYS_LOC_BASTAB_OPT, aLOCID)
            dbCmd = createDBCommand(sqlstr)
            pScalar = dbCmd.ExecuteScalar
            ' ExecuteScalar yields Nothing when there is no row and DBNull when the column is
            ' null; both count as missing. A value of "XYZ" gives the table name "LOC_XYZ".
            If Not pScalar Is Nothing AndAlso Not IsDBNull(pScalar) Then
                pLocBasTab = "LOC_" & CStr(pScalar)
            Else
                'Read the default baustein-table default
                dbCmd.Dispose()
                ' The first command was disposed just above, so the variable can safely be reused
                ' for the fallback query.
                sqlstr = getDbSql(EnumDbSql.SYS_LOC_BASTAB, aLOCID)
                dbCmd = createDBCommand(sqlstr)
                pScalar = dbCmd.ExecuteScalar
                If Not pScalar Is Nothing AndAlso Not IsDBNull(pScalar) Then
                    pLocBasTab = "LOC_" & CStr(pScalar)
                Else
                    ' Neither source named a table, so callers must expect Nothing.
                    pLocBasTab = Nothing
                End If
            End If
        Catch ex As Exception
            gGeODin.Log.Critical(String.Format("GeODinDatabase.ReadDbLocBasTab(""{0}"")", aLOCID), ex.Message, ex.StackTrace)
        Finally
            ' This disposes the command that is current at that point, which is the fallback
            ' command if one was created.
            If dbCmd IsNot Nothing Then dbCmd.Dispose()
        End Try
        '
        Return pLocBasTab
        '
    End Function
    ''' <summary>
    ''' Ermittelt die INVIDs zu der INVID-Input-Liste aus der LOCREG-Tabelle.
    ''' </summary>
    ''' <param name="aINVIDs">Array von INV-ID</param>
    ''' <returns>Array von INV-ID</returns>
    ''' <remarks></remarks>
    Friend Function ReadDbLocINVID(ByVal ParamArray aINVIDs() As String) As String()
        '
        Dim sqlstr As String
        ' The accumulator ends up as "" when no row has a value and as Nothing after an error;
        ' these two cases give different results at the end.
        Dim nodekey As String
        ' Builds a comma-separated list of quoted and escaped IDs, for example "A" and "B'C" give
        ' 'A','B''C'. With no arguments the list stays empty.
        Dim sqlclause As String = ""
        For Each anINVID In aINVIDs
            sqlclause = String.Format("{0}{1}'{2}'", sqlclause, ",", Replace(anINVID, "'", "''"))
        Next
        sqlclause = sqlclause.TrimStart(",")
        Try
            ' The quoted list is inserted into the LOC_LOCREG_INVID statement.
            sqlstr = getDbSql(EnumDbSql.LOC_LOCREG_INVID, sqlclause)
            Dim dbCmd As System.Data.IDbCommand = createDBCommand(sqlstr)
            Dim dbReader As IDataReader = dbCmd.ExecuteReader
            '
            nodekey = ""
            Try
                ' Non-null INVIDs are joined with commas. The TrimStart drops the comma added
                ' before the first value.
                While dbReader.Read
                    If Not IsDBNull(dbReader("INVID")) Then
                        nodekey = String.Format("{0}{1}{2}", nodekey, ",", dbReader("INVID"))
                    End If
                    nodekey = nodekey.TrimStart(",")
                End While
            Catch x As Exception
                ' A read error discards the values collected so far, so the method returns an
                ' empty array.
                gGeODin.Log.Critical(String.Format("GeODinDatabase.ReadDbObjectKeys:: {0}-Liste konnte nicht erstellt werden!", "????"), sqlstr, x.Message, x.StackTrace)
                nodekey = Nothing
            Finally
                dbReader.Dispose()
                dbCmd.Dispose()
            End Try
        Catch ex As Exception
            ' Failures while building or executing the command also lead to an empty array.
            gGeODin.Log.Critical(String.Format("GeODinDatabase.ReadDbLocBasTab(""{0}"")", "xxxx"), ex.Message, ex.StackTrace)
            nodekey = Nothing
        End Try
        '
        If nodekey Is Nothing Then Return New String() {}
        ' When the query ran but produced no values, nodekey is "", and Split returns a
        ' one-element array holding "" rather than an empty array.
        Return nodekey.Split(",")
        '
    End Function
    ''' <summary>
    ''' Works like ReadDbLocINVID and runs the same LOC_LOCREG_INVID statement, but collects the
    ''' LOCID column of the matching rows.
    ''' </summary>
    Friend Function ReadDbLocLOCID(ByVal ParamArray aINVIDs() As String) As String()
        '
        Dim sqlstr As String
        Dim nodekey As String
        Dim sqlclause As String = ""
        For Each anINVID In aINVIDs
            sqlclause = String.Format("{0}{1}'{2}'", sqlclause, ",", Replace(anINVID, "'", "''"))
        Next
        sqlclause = sqlclause.TrimStart(",")
        Try
            sqlstr = getDbSql(EnumDbSql.LOC_LOCREG_INVID, sqlclause)
            Dim dbCmd As System.Data.IDbCommand = createDBCommand(sqlstr)
            Dim dbReader As IDataReader = dbCmd.ExecuteReader
            '
            nodekey = ""
            Try
                While dbReader.Read
                    ' Null LOCIDs are skipped; the remaining ones are joined with commas, as in
                    ' ReadDbLocINVID.
                    If Not IsDBNull(dbReader("LOCID")) Then
                        nodekey = String.Format("{0}{1}{2}", nodekey, ",", dbReader("LOCID"))
                    End If
                    nodekey = nodekey.TrimStart(",")
                End While
            Catch x As Exception
                gGeODin.Log.Critical(String.Format("GeODinDatabase.ReadDbObjectKeys:: {0}-Liste konnte nicht erstellt werden!", "????"), sqlstr, x.Message, x.StackTrace)
                nodekey = Nothing
            Finally
                dbReader.Dispose()
                dbCmd.Dispose()
            End Try
        Catch ex As Exception
            gGeODin.Log.Critical(String.Format("GeODinDatabase.ReadDbLocBasTab(""{0}"")", "xxxx"), ex.Message, ex.StackTrace)
            nodekey = Nothing
        End Try
        '
        If nodekey Is Nothing Then Return New String() {}
        ' As in ReadDbLocINVID, no matching values give a one-element array containing "", while
        ' an error gives an empty array.
        Return nodekey.Split(",")
        '
    End Function
    ''' <summary>
    ''' Ermittelt ob innerhalb der LOCREG-Tabelle sind nur Eintraege mit INVID aufzufinden.
    ''' </summary>
    ''' <param name="aINVIDs">Array von INV-ID</param>
    ''' <returns>1 nur Objekte, 0 alemente Objekttypen</returns>
    ''' <remarks></remarks>
    Friend Function ReadDbObjectType(ByVal ParamArray aINVIDs() As String) As Integer
        '
        Dim sqlstr As String
        ' The scalar result is converted to a Long implicitly, so a count of 3 becomes 3.
        Dim pu As Long
        Dim sqlclause As String = ""
        '
        For Each anINVID In aINVIDs
            ' The ID list is built and escaped in the same way as in ReadDbLocINVID.
            sqlclause = String.Format("{0}{1}'{2}'", sqlclause, ",", Replace(anINVID, "'", "''"))
        Next
        sqlclause = sqlclause.TrimStart(",")
        '
        Try
            ' The LOC_LOCREG_COUNT statement receives the quoted ID list.
            sqlstr = getDbSql(EnumDbSql.LOC_LOCREG_COUNT, sqlclause)
            Using dbCmd As System.Data.IDbCommand = createDBCommand(sqlstr)
                pu = dbCmd.ExecuteScalar
            End Using
            ' A positive count returns 0 and a count of 0 returns 1, so the return value is the
            ' reverse of "rows found".
            If pu > 0 Then
                Return 0
            Else
                Return 1
            End If
        Catch ex As Exception
            gGeODin.Log.Critical(String.Format("GeODinDatabase.ReadDbObjectTypes:: {0}-Liste konnte nicht erstellt werden!", "????"), sqlstr, ex.Message, ex.StackTrace)
            ' Any failure, including a scalar that cannot be converted, falls back to 1, the same
            ' value as a zero count.
            Return 1
        End Try
        '
    End Function
    ''' <summary>
    ''' Erzeugt eine DB-GeoTypes-Liste für die MES- bzw. LOC- Kategorie des angegebenen Projekts.
    ''' </summary>
    ''' <param name="aPrjID">Projekt-Id</param>
    ''' <returns>DB-GeoTypes-Liste</returns>
    ''' <remarks></remarks>
    Private Function ReadDbGTypesMes_01(ByVal aPrjID As String) As List(Of KeyValuePair(Of String, String))
        '
        ' Create empty list
        '
        Dim pSourceTab As String
        ' The description is the object key plus "-MPoint", for example "FIL-MPoint".
        Dim pSourceTabDesc As String
        Dim pSourceCnt As Long
        Dim pSqlStr As String
        '
        Dim pList As New List(Of KeyValuePair(Of String, String))
        '
        For Each Objkey In New String() {"BRG", "FIL", "PRB"}
            ' Each key maps to its own register table: BRG to LOCREG, FIL to FILREG and PRB to
            ' PRBREG.
            Select Case Objkey
                Case "BRG" : pSourceTab = "GEODIN_LOC_LOCREG" : pSourceTabDesc = Objkey & "-MPoint"
                Case "FIL" : pSourceTab = "GEODIN_LOC_FILREG" : pSourceTabDesc = Objkey & "-MPoint"
                Case "PRB" : pSourceTab = "GEODIN_LOC_PRBREG" : pSourceTabDesc = Objkey & "-MPoint"
            End Select
            ' For the current project only the existence of the table is checked and stands for a
            ' count of 1; for other projects the rows are counted.
            If PrjID = aPrjID Then
                If DbTblExists(pSourceTab) Then
                    pSourceCnt = 1
                Else
                    pSourceCnt = -1
                End If
            Else
                pSqlStr = "SELECT Count(*) AS qCnt FROM {1} WHERE ({1}.PRJ_ID)=""{2}"") AND ({1}.INVID<>"""")"""
                ' The second and third arguments fill the table name and project ID placeholders
                ' in the template.
                pSqlStr = String.Format(pSqlStr, mSqlSettings, pSourceTab, aPrjID)
                Try
                    Using dbCmd As System.Data.IDbCommand = createDBCommand(pSqlStr)
                        pSourceCnt = CInt(dbCmd.ExecuteScalar)
                    End Using
                Catch ex As Exception
                    ' An error while counting counts as "no rows", so the key is skipped rather
                    ' than raising an exception.
                    pSourceCnt = -1
                End Try
            End If
            ' Only keys with a positive count are returned, in the order BRG, FIL, PRB.
            If pSourceCnt > 0 Then pList.Add(New KeyValuePair(Of String, String)(Objkey, pSourceTabDesc))
        Next
        '
        Return pList
        '
    End Function
    ''' <summary>
    ''' Reads all inventory types, then keeps only those with at least one matching row for the
    ''' project. No exception is caught here; they reach ReadDbGTypes and its caller.
    ''' </summary>
    Private Function ReadDbInvTypes(ByVal aPrjID As String) As List(Of KeyValuePair(Of String, String))
        '
        Dim pList As New List(Of KeyValuePair(Of String, String))
        ' The first pass collects every type's qDESC and qNAME pair before any counting, so the
        ' first reader is closed before the count commands run.
        Dim qList As New List(Of KeyValuePair(Of String, String))
        '
        Dim sqlStr As String
        '
        sqlStr = getDbSql(EnumDbSql.SYS_INVTYPES)
        Using dbCmd As System.Data.IDbCommand = createDBCommand(sqlStr)
            Using dbReader As IDataReader = dbCmd.ExecuteReader
                While dbReader.Read
                    qList.Add(New KeyValuePair(Of String, String)(dbReader("qDESC"), dbReader("qNAME")))
                End While
            End Using
        End Using
        '
        Dim pSqlClause As String = getSqlClause(PrjID = aPrjID, EnumDbSql.LOC_LOCREG_WHERE_PrjID_AND, aPrjID)
        For Each qZeile In qList
            sqlStr = getDbSql(EnumDbSql.Cnt_MesGType, pSqlClause, qZeile.Key, qZeile.Value)
            Using dbCmd As System.Data.IDbCommand = createDBCommand(sqlStr)
                Using dbReader As IDataReader = dbCmd.ExecuteReader
                    ' Only the first row of each count query is read, and the pair added comes
                    ' from that row's qDESC and qNAME columns.
                    dbReader.Read()
                    If dbReader("qCNT") > 0 Then
                        pList.Add(New KeyValuePair(Of String, String)(dbReader("qDESC"), dbReader("qNAME")))
                    End If
                End Using
            End Using
        Next
        Return pList
    End Function

    ''' <summary>
    ''' Erzeugt ein DB-GeoTyp-KeyValuePair-Element mit den Werten aus dem geladenen DB-Object-Reader.
    ''' </summary>
    ''' <param name="dbQry">DB-IDataReaderective</param>
    ''' <returns>DB-GeoTyp-KeyValuePair-Element</returns>
    ''' <remarks>Background: Reduce the size of the function ReadDbGlqQueries</remarks>
    Private Function DbGlqKeyValuePair(ByRef dbQry As IDataReader) As KeyValuePair(Of String, String)
        ' The key adds "@GLQEXEC" to the GLQ_ID and the value adds the ID in brackets to the
        ' comment; GLQ_ID 17 with comment "Depth" gives "17@GLQEXEC" and "Depth [17]".
        Dim pKey As String = CStr(dbQry("GLQ_ID")) & "@GLQEXEC"
        Dim pValue As String = dbQry("OP_COMMENT") & " [" & CStr(dbQry("GLQ_ID")) & "]"
        Return New KeyValuePair(Of String, String)(pKey, pValue)
    End Function
    ''' <summary>
    ''' Ermittelt eine Liste der definierte GEODIN-Abfragen unter Segregierung in Projektbezogene und Standart-GEODIN-Abfragen.
    ''' </summary>
    ''' <param name="aPrjID">Projekt-Id</param>
    ''' <returns>DB-GeoTypes-Liste</returns>
    ''' <remarks></remarks>
    Private Function ReadDbGlqQueries(ByVal aPrjID As String) As List(Of KeyValuePair(Of String, String))
        '
        ' Read by project definitions
        '
        Dim OBJ_NAMElist As New List(Of String)
        '
        Dim sqlstr As String = getDbSql(EnumDbSql.SYS_PRJDEFS_GLQEXEC, aPrjID)
        ' First collects the GLQEXEC object names that are defined for the project.
        Using dbCmd As System.Data.IDbCommand = createDBCommand(sqlstr)
            Using dbReader As IDataReader = dbCmd.ExecuteReader
                While dbReader.Read
                    OBJ_NAMElist.Add(dbReader("OBJ_NAME"))
                End While
            End Using
        End Using
        '
        Dim pList_01 As New List(Of KeyValuePair(Of String, String))
        ' The second query runs only when the project has definitions and the GLQ_EXECUTE table
        ' exists; otherwise the result is an empty list.
        If OBJ_NAMElist.Count > 0 AndAlso DbTblExists("GLQ_EXECUTE") Then
            ' The names are joined with commas without quotes, for example 3 and 7 become "3,7",
            ' and SYS_GLQEXEC uses that text as its ID list.
            Dim OBJ_NAMEStr As String = Join(OBJ_NAMElist.ToArray, ",")
            sqlstr = getDbSql(EnumDbSql.SYS_GLQEXEC, OBJ_NAMEStr)
            Using dbCmd As System.Data.IDbCommand = createDBCommand(sqlstr)
                Using dbReader As IDataReader = dbCmd.ExecuteReader
                    While dbReader.Read
                        ' Each row is turned into a pair by DbGlqKeyValuePair while the reader is
                        ' positioned on that row.
                        pList_01.Add(DbGlqKeyValuePair(dbReader))
                    End While
                End Using
            End Using
        End If
        '
        Return pList_01
    End Function
#End Region

End Class
