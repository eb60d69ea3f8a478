Option Compare Text
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports ActiveDatabaseSoftware.ActiveQueryBuilder
Imports ActiveDatabaseSoftware.ActiveQueryBuilder.Core
Imports ActiveDatabaseSoftware.ActiveQueryBuilder.Design
Imports Drametix.GeODinXtn.DCL
Imports Drametix.GeODinXtn.My.Resources

Partial Public Class GeODinDatabase
    Implements IGeODinTreeNode

#Region "GeODinQuery"

    ''' <summary>
    ''' Abfrage der eindeutigen Namen vom Typ der GQ nach qDesc der GQ
    ''' </summary>
    ''' <param name="aDesc">GeODinQuery.EnumDesc von dem Gruppen bzw. Abfragen abgefragt werden.</param>
    ''' <param name="aPrjID">ProjektId in der als EpsgId die vom Projekt abgerufen werden.</param>
    ''' <returns>List(Of ) mit einem Eintrag qDesc,qName</returns>
    Private Function ReadDbQryOrGrp(ByVal aPrjID As String, ByVal aDesc As GeODinQuery.EnumDesc) As List(Of KeyValuePair(Of String, String))

        Dim lQryOrGrp As New List(Of KeyValuePair(Of String, String))

        Dim lCmdText As String
        Select Case aDesc
            Case GeODinQuery.EnumDesc.LocNode
                lCmdText = getDbSql(EnumDbSql.SYS_PRJDEFS_QryOrGrp, aPrjID, "LOCQUERY", "LOCGROUP")
            Case GeODinQuery.EnumDesc.MesNode
                lCmdText = getDbSql(EnumDbSql.SYS_PRJDEFS_QryOrGrp, aPrjID, "MESQUERY", "MESGROUP")
            Case Else
                Throw New NotSupportedException(String.Format("GeODin Abfrage {0} is not supported!", aDesc.ToString))
        End Select

        Using lDbCommand As IDbCommand = createDBCommand(lCmdText)

            Using lDataReader As IDataReader = lDbCommand.ExecuteReader()
                While lDataReader.Read()
                    lQryOrGrp.Add(New KeyValuePair(Of String, String)(lDataReader.Item("qDESC"), lDataReader.Item("qNAME")))
                End While
            End Using

        End Using

        Return lQryOrGrp

    End Function

    ''' <summary>
    ''' Abfrage der eindeutigen Namen vom Typ der eindeutigen Namen des Typs der Ortsangaben qDesc des LOCNODEs (redundant zu ReadGeoObjectTypes)
    ''' </summary>
    ''' <param name="aPrjID">ProjektId in der als EpsgId die vom Projekt abgerufen werden.</param>
    ''' <returns>List(Of ) mit einem Eintrag qDesc,qName oder Nothing bei Fehler</returns>
    Private Function ReadDbGTypesLoc(ByVal aPrjID As String) As List(Of KeyValuePair(Of String, String))

        Dim lqTNode As New List(Of KeyValuePair(Of String, String))

        Dim lQ As String
        Dim lCmdText As String

        Dim lDesc = GeODinQuery.EnumDesc.LocGType.ToString

        Try
            'SQL-Kommando erstellen
            lQ = getSqlClause(PrjID = aPrjID, EnumDbSql.LOC_LOCREG_WHERE_PrjID_AND, aPrjID)
            lCmdText = getDbSql(EnumDbSql.SYS_LOCTYPES_Cnt, lQ)

            Using lDbCommand As IDbCommand = createDBCommand(lCmdText)

                Try
                    Using lDataReader As IDataReader = lDbCommand.ExecuteReader()
                        Try
                            'GeoType hinzufügen
                            While lDataReader.Read()
                                lqTNode.Add(New KeyValuePair(Of String, String)(lDataReader.Item("qDESC"), lDataReader.Item("qNAME")))
                            End While
                            'Selektion aller erstellen 
                            If PrjID <> aPrjID And lqTNode.Count > 0 Then lqTNode.Insert(0, New KeyValuePair(Of String, String)("%", gGeODin.GetResTerm(String.Format("dbsTNode{0}All", lDesc))))

                        Catch ex As Exception
                            lqTNode = Nothing
                            gGeODin.Log.Critical(String.Format("GeODinDatabase.ReadGTypes:: {0}-Liste konnte nicht erstellt werden!", lDesc), lCmdText, ex.Message, ex.StackTrace)
                        End Try
                    End Using

                Catch ex As Exception
                    lqTNode = Nothing
                    gGeODin.Log.Warning("GeODinDatabase.ReadGTypes:: SQL-Abfrage konnte nicht ausgeführt werden!", lCmdText, ex.Message, ex.StackTrace)
                End Try

            End Using

        Catch ex As Exception
            lqTNode = Nothing
            gGeODin.Log.Critical("GeODinDatabase.ReadGTypes:: DB-Kommando konnte nicht erstellt werden!", ex.Message, ex.StackTrace)
        End Try

        Return lqTNode

    End Function
#End Region  

#Region "Datenbankinteraktionen"

    ''' <summary>
    ''' Execute SQL-Query provided as aCommandText and return result as DataTable
    ''' </summary>
    ''' <param name="aCommandText">a SQL-query string </param>
    ''' <returns>a DataTable containing the result of the SQL-query </returns>
    Friend Function DbReadDataTable(ByVal aCommandText As String) As DataTable

        Dim lDataTable As New DataTable

        Using lDbCommand As IDbCommand = createDBCommand(aCommandText)

            Using lDataReader As IDataReader = lDbCommand.ExecuteReader()
                lDataTable.Load(lDataReader)
            End Using

        End Using

        Return lDataTable

    End Function

    ''' <summary>
    ''' Execute SQL-Query provided as aCommandText and return result, a scalar value, as Object
    ''' </summary>
    ''' <param name="aCommandText">a SQL-query string </param>
    ''' <returns>value of first column in first row of the result of the SQL-query</returns>
    Friend Function DbExecuteScalar(ByVal aCommandText As String) As Object

        Dim lResult As Object

        Using lDbCommand As IDbCommand = createDBCommand(aCommandText)
            lResult = lDbCommand.ExecuteScalar()
        End Using

        Return lResult

    End Function

    ''' <summary>
    ''' Execute SQL-Query provided as aCommandText and return result, a scalar value, as Integer
    ''' </summary>
    ''' <param name="aCommandText">a SQL-query string </param>
    ''' <returns>integer value of first column in first row of the result of the SQL-query</returns>
    Friend Function DbExecuteInteger(ByVal aCommandText As String) As Integer

        Dim lResult As Object

        Using lDbCommand As IDbCommand = createDBCommand(aCommandText)
            lResult = lDbCommand.ExecuteScalar()
        End Using

        Return CInt(lResult)

    End Function

    ''' <summary>
    ''' Execute SQL-Query provided as aCommandText and return result count as Integer
    ''' </summary>
    ''' <param name="aCommandText">a SQL-query string </param>
    ''' <returns>integer value of the result of the SQL-query</returns>
    Friend Function DbExecuteCount(ByVal aCommandText As String) As Integer

        Dim lResult As Object

        Using lDbCommand As IDbCommand = createDBCommand(String.Format("SELECT COUNT(*) FROM ({0})", aCommandText))
            lResult = lDbCommand.ExecuteScalar()
        End Using

        If lResult Is Nothing Then lResult = 0

        Return CInt(lResult)

    End Function

    ''' <summary>
    ''' Check if GLQ_ID is existing in table SysPrjDef and GlqExecute
    ''' </summary>
    ''' <param name="PRJ_ID">Project-ID as EpsgID</param>
    ''' <param name="GLQ_ID">GLQ-ID in GlqID format</param>
    ''' <param name="GLQ_Name">CustomerID of GLQ </param>
    ''' <returns>ExcCode</returns>
    Friend Function DbGlqExists(ByVal PRJ_ID As String, ByVal GLQ_ID As String, ByVal GLQ_Name As String) As Integer
        Dim lReturn As KeyValuePair(Of String, String) = New KeyValuePair(Of String, String)("", "")

        Dim lcmdText As String
        Dim lExcCode As Integer = 0  'interner Shortcut des Errorhandlings

        If lExcCode = 0 Then
            'Ckeck if GLQ is existing in SysPrjDef
            Try
                lcmdText = getDbSql(EnumDbSql.SYS_PRJDEFS_ROW, PRJ_ID, "GLQEXEC", GLQ_ID)

                Using lDbCommand As IDbCommand = createDBCommand(lcmdText)
                    If lDbCommand.ExecuteScalar() Is Nothing Then lExcCode = ExcCode.Query_NotAvailable
                End Using
            Catch ex As Exception
                lExcCode = ExcCode.Query_NotAvailable
            End Try
        End If

        If lExcCode = 0 Then
            'Abfrage der GLQ-Daten
            Try
                lcmdText = getDbSql(EnumDbSql.GLQ_EXECUTE_ROW, GLQ_ID)

                Using lDbCommand As IDbCommand = createDBCommand(lcmdText)
                    Using lDataReader As IDataReader = lDbCommand.ExecuteReader()
                        If lDataReader.Read() Then lReturn = DbGlqKeyValuePair(lDataReader)
                    End Using
                End Using
            Catch ex As Exception
                lExcCode = ExcCode.Query_NotAvailable
            End Try
        End If

        'check if Names of GLQ are identical
        If lExcCode = 0 AndAlso lReturn.Value <> GLQ_Name Then lExcCode = ExcCode.Query_NotAvailable

        Return lExcCode

    End Function

    ''' <summary>
    ''' Try to get SchemaTable for provided SQL-Query 
    ''' </summary>
    ''' <param name="SQL">sql-query string</param>
    ''' <param name="SchemaTable">schema table without columns (rows)</param>
    ''' <returns>ExcCode</returns>
    Friend Function try_GetSchemaTable(ByVal SQL As String, ByRef SchemaTable As DataTable) As Integer
        Dim lExcCode As ExcCode
        Try
            Using lDbCommand As IDbCommand = createDBCommand(SQL)
                Using lDataReader As IDataReader = lDbCommand.ExecuteReader(CommandBehavior.SchemaOnly)
                    SchemaTable = lDataReader.GetSchemaTable()
                    lExcCode = ExcCode.Zero
                End Using
            End Using
        Catch ex As Exception
            SchemaTable = Nothing
            lExcCode = ExcCode.Query_SQL_SchemaError
        End Try

        Return lExcCode
    End Function

    ''' <summary>
    ''' Try to get SchemaTable for provided SQL-Query 
    ''' </summary>
    ''' <param name="SQL">sql-query string</param>
    ''' <returns>ExcCode</returns>
    Friend Function try_GetSchemaTable(ByVal SQL As String) As Integer
        Dim lSchemaTable As DataTable = Nothing
        Return try_GetSchemaTable(SQL, lSchemaTable)
    End Function

#End Region

#Region "sql-Strings"

    ''' <summary>
    ''' Create SQL-Subclause from SQLkey, SQL-Statement raw and SQL-Parameters provided from calling program 
    ''' </summary>
    ''' <param name="aExpression">result of qcondition</param>
    ''' <param name="aSqlKey">SQL-Statement or -Key (formatted as ENUM in GeODinDatabase)</param>
    ''' <param name="aSqlTags">array of params for extension SQL</param>
    ''' <returns>SQL-Clause</returns>
    Friend Function getSqlClause(aExpression As Boolean, aSqlKey As GeODinDatabase.EnumDbSql, ParamArray aSqlTags() As String) As String
        Dim lSqlTag As String
        If aExpression Then
            'Expression true -> Clause is NOT provided
            lSqlTag = ""
        Else
            'Expression false -> Clause provided
            lSqlTag = getDbSql(aSqlKey, aSqlTags)
        End If
        Return lSqlTag
    End Function
    Friend Function getDbSql(ByVal aSqlKey As String, ParamArray aSqlTags() As String) As String

        Dim lSqlKey As GeODinDatabase.EnumDbSql = System.Enum.Parse(GetType(GeODinDatabase.EnumDbSql), aSqlKey)

        Return getDbSql(lSqlKey, aSqlTags)

    End Function
#End Region

End Class
