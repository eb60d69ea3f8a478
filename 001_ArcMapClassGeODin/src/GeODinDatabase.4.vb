' Connects this GeODin database object to its store and keeps its query list in step with it.
' ConnectionInitialize parses the configured connection string and picks ODBC or OLE DB. It
' test-opens the connection, asking for a login if needed, then checks for the GeODin system
' tables and loads general types, projects and queries. Reload_GLQEXEC merges stored GLQ query
' definitions into Queries. The helpers need DbCnn set by a successful ConnectionInitialize first;
' they open it lazily. Option Compare Text makes the VB string operators (=, <>, Like) here
' case-insensitive.
Option Compare Text

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports Drametix.GeODinXtn
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystemUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Text.RegularExpressions

Partial Public Class GeODinDatabase
    Implements IGeODinTreeNode

#Region "Public DataMembers - Instance Members"

    ' Object Geodin

#End Region

#Region "Public Routines - Instance Members"

    ''' <summary>
    ''' Reconciles the in-memory GLQ queries of one project with the definitions read by
    ''' ReadDbGlqQueries, where each pair's Key is the description and Value the name. It always
    ''' returns -1, which is VB's True.
    ''' </summary>
    Public Function Reload_GLQEXEC(aPrjID As String) As Integer

        Dim xDef As List(Of KeyValuePair(Of String, String)) = ReadDbGlqQueries(aPrjID)
        Dim xDefLst = (From glq In xDef Select Desc = glq.Key, Name = glq.Value).ToList
        ' Only queries of the given project with description type GlqGType take part, so other
        ' queries in Queries are never touched.
        Dim xQryLst As List(Of GeODinQuery) = (From Qry In Queries Where (Qry.PrjID = aPrjID AndAlso Qry.QryDesc = GeODinQuery.EnumDesc.GlqGType) Select Qry).ToList

        ' Left outer join that keeps the queries with no matching definition. With queries {A, B}
        ' and definitions {B, C}, this list is {A}.
        Dim xQryUnch As List(Of GeODinQuery) = (From Qry In xQryLst Group Join Def In xDefLst On Qry.Desc Equals Def.Desc And Qry.Name Equals Def.Name Into Group).SelectMany(Function(e) e.Group.DefaultIfEmpty(Nothing), Function(e, Def) New With {.XQry = e.Qry, .XDef = Def}).Where(Function(Q) Q.XDef Is Nothing).Select(Function(Q) Q.XQry).ToList

        For Each Qry As GeODinQuery In xQryUnch
            ' Unmatched queries whose feature class still exists stay and are refreshed; the rest
            ' are dropped. Removing is possible inside the loop because it runs over the separate
            ' list from ToList, not over Queries.
            If (Qry.State(GeODinQuery.EnumState.FClassExists)) Then
                Qry.Refresh(0)
            Else
                Queries.Remove(Qry)
            End If
        Next

        ' Reverse join that keeps the definitions with no existing query; in the example above C
        ' becomes a new GeODinQuery added to Queries.
        For Each xNew In (From Def In xDefLst Group Join Qry In xQryLst On Def.Desc Equals Qry.Desc And Def.Name Equals Qry.Name Into Group).SelectMany(Function(e) e.Group.DefaultIfEmpty(), Function(e, Qry) New With {.XQry = Qry, .XDef = e.Def}).Where(Function(Q) Q.XQry Is Nothing).Select(Function(Q) Q.XDef).ToList
            Dim xDbGlq As New GeODinQuery(Me, aPrjID, GeODinQuery.EnumDesc.GlqGType, xNew.Desc, xNew.Name, 1)
            Queries.Add(xDbGlq)
        Next

        Reload_GLQEXEC = -1

    End Function

#End Region

    ' Object Connection

#Region "Private DataMembers - Instance Members - Load General Types"

#End Region

#Region "Private Routines - Instance Members - Connection"

    ''' <summary>
    ''' Only drops the connection reference and clears the DbsOpen flag; it does not close the
    ''' connection itself.
    ''' </summary>
    Private Sub ConnectionDispose()

        If (_DbCnn IsNot Nothing) Then
            _DbCnn = Nothing
        End If
        _State = _State And (Not EnumState.DbsOpen)

    End Sub

    ''' <summary>
    ''' Does nothing if a connection already exists. The three configuration checks throw to the
    ''' caller. Every failure inside the following Try is caught at its end, which leaves DbCnn as
    ''' Nothing, so the caller must test DbCnn or the DbsOpen flag.
    ''' </summary>
    Private Sub ConnectionInitialize()

        Dim xMsg As String
        Dim xMsgDesc As String
        Dim xMsgTitle As String
        Dim xDbCnn As System.Data.IDbConnection
        Dim xStc As OdbcConnectionStringBuilder = New OdbcConnectionStringBuilder

        If (_DbCnn Is Nothing) Then
            If (ConfigXtnHideDatabase) Then
                Throw New ApplicationException(gGeODin.GetResTerm("excMsg_ConifgXtnHideDatabase"))
            ElseIf Not (Enable) Then
                Throw New ApplicationException(gGeODin.GetResTerm("excMsg_ConfigXtnADOConnection"))
            ElseIf CBool(Source And oxModul.geodinDBSource.Lost) Then
                Throw New ApplicationException(gGeODin.GetResTerm("excMsg_ConfigDatabaseNotFound"))
            Else
                Try
                    ' Marks the database as used and clears any earlier failure, so a retry starts
                    ' clean.
                    _State = _State Or EnumState.DbsUsed
                    _State = _State And (Not EnumState.DbsFailure)

                    Dim xCsb As New System.Data.Common.DbConnectionStringBuilder()
                    ' Default key names, used when the login dialog supplies credentials the
                    ' string lacked; they are replaced by the key spelling actually found, such as
                    ' "pwd".
                    Dim xUsr As String = "user id"
                    Dim xPwd As String = "password"
                    Dim xKey As String = Nothing
                    Dim xPro As String = Nothing
                    Dim xDsr As String = Nothing
                    Dim xUid As String = Nothing
                    Dim xPwdDecrypted As String = Nothing
                    Dim xDsn As Boolean = False
                    Dim xUsrIn As Boolean = False
                    Dim xPwdIn As Boolean = False

                    Try
                        ' A malformed connection string sets DbsFailure and ends the attempt.
                        xCsb.ConnectionString = _ADOCnn
                    Catch xEx As Exception
                        xMsg = String.Format(gGeODin.GetResTerm("dlgMsg_DbCnn_Incorrect"), vbCrLf, _Name)
                        gGeODin.Log.Exlamation(xMsg)
                        _State = _State Or EnumState.DbsFailure
                        Throw New ApplicationException(xMsg)
                    End Try
                    ' A data link file holds the connection string that OLE DB reads for "File Name"
                    ' (its last line); Mono has no OLE DB to read it, so it is read here.
                    If xCsb.ContainsKey("file name") Then xCsb.ConnectionString = IO.File.ReadAllLines(CStr(xCsb("file name"))).Last()
                    ' Keys are matched lowercased, so differently cased keys in the configuration
                    ' are still recognised.
                    For Each xKey In xCsb.Keys
                        Select Case xKey.ToLower
                            Case "provider"
                                xPro = xCsb(xKey)
                                _DbPro = xPro
                                ' An MSDASQL provider means OLE DB over ODBC; in that case a
                                ' direct OdbcConnection is opened below, with Data Source used as
                                ' the DSN.
                                xDsn = (xPro Like "MSDASQL*")
                            Case "data source"
                                xDsr = xCsb(xKey)
                            Case "user id"
                                xUsrIn = True
                                xUsr = xKey
                                xUid = xCsb(xKey)
                                _DbUsr = xUid
                            Case "password", "pwd"
                                xPwdIn = True
                                xPwd = xKey
                                xPwdDecrypted = xCsb(xKey)
                                ' The stored password is decrypted here; _DbPwd and the connection
                                ' string built below hold the decrypted value.
                                xPwdDecrypted = DecryptPwd(xPwdDecrypted)
                                _DbPwd = xPwdDecrypted
                        End Select
                    Next
                    Try
                        If (xDsn) Then
                            ' Only DSN, Uid and Pwd reach the ODBC string; other keys of the
                            ' configured string are not carried over.
                            xStc.Dsn = xDsr
                            If ((xUid IsNot Nothing)) Then
                                xStc.Item("Uid") = xUid
                            End If
                            If (xPwdDecrypted IsNot Nothing) Then
                                xStc.Item("Pwd") = xPwdDecrypted
                            End If
                            xDbCnn = New OdbcConnection(xStc.ConnectionString)
                        Else
                            If (xPwdDecrypted IsNot Nothing) Then
                                ' Puts the decrypted password back under the key name it was found
                                ' with, replacing the stored form.
                                xCsb(xPwd) = xPwdDecrypted
                            End If
                            xDbCnn = New OleDbConnection(xCsb.ConnectionString)
                        End If
                        ' Opening and at once closing only verifies the settings; the connection
                        ' is kept closed and opened on demand by createDBCommand.
                        xDbCnn.Open()
                        xDbCnn.Close()
                        DbCnn = xDbCnn
                        xDbCnn = Nothing
                    Catch xEx As Exception
                        xDbCnn = Nothing
                        ' When the string already had a password, a failed open is final. Without
                        ' one, the login dialog is shown, and the retry uses _DbUsr and _DbPwd.
                        If (xPwdIn) Then
                            xMsgDesc = String.Format(gGeODin.GetResTerm("dlgMsg_DbCnn_ErrorOnOpen"), vbCrLf, Name)
                            gGeODin.Log.Exlamation(xMsgDesc, xEx.Message)
                            xMsg = xMsgDesc & vbCrLf & xEx.Message
                            xMsgTitle = gGeODin.GetResTitle("dlgTitel_DbCnn_Open", "")
                            MsgBox(xMsg, vbOKOnly Or vbExclamation, xMsgTitle)
                            Throw New ApplicationException(xEx.Message)
                        Else
                            Dim xDbLogin As New GeODinDatabaseLogin()
                            ' The user field is locked when the connection string already named a
                            ' user, so only the password can be entered.
                            xDbLogin.txtUsr.Enabled = Not xUsrIn
                            xDbLogin.Tag = Me
                            Dim xDlgRes As System.Windows.Forms.DialogResult = xDbLogin.ShowDialog()
                            xDbLogin.Dispose()
                            If (xDlgRes = System.Windows.Forms.DialogResult.OK) Then
                                Try
                                    If (xDsn) Then
                                        xStc.Item("Uid") = _DbUsr
                                        xStc.Item("Pwd") = _DbPwd
                                        xDbCnn = New OdbcConnection(xStc.ConnectionString)
                                    Else
                                        xCsb.Add(xUsr, _DbUsr)
                                        xCsb.Add(xPwd, _DbPwd)
                                        xDbCnn = New OleDbConnection(xCsb.ConnectionString)
                                    End If
                                    xDbCnn.Open()
                                    xDbCnn.Close()
                                    DbCnn = xDbCnn
                                    xDbCnn = Nothing
                                Catch xExLogin As Exception
                                    xDbCnn = Nothing
                                    xMsgDesc = String.Format(gGeODin.GetResTerm("dlgMsg_DbCnn_ErrorOnOpen"), vbCrLf, Name)
                                    gGeODin.Log.Exlamation(xMsgDesc, xExLogin.Message)
                                    xMsg = xMsgDesc & vbCrLf & xExLogin.Message
                                    xMsgTitle = gGeODin.GetResTitle("dlgTitel_DbCnn_Open", "")
                                    MsgBox(xMsg, vbOKOnly Or vbExclamation, xMsgTitle)
                                    ' The login error is rethrown to the outer catch, which
                                    ' discards the connection.
                                    Throw xExLogin
                                End Try
                            Else
                                xMsgDesc = String.Format(gGeODin.GetResTerm("dlgMsg_DbCnn_ErrorOnOpen"), vbCrLf, Name)
                                xMsg = String.Format(gGeODin.GetResTerm("dlgMsg_DbCnn_LoginCanceled"), vbCrLf, Name)
                                gGeODin.Log.Exlamation(xMsgDesc, xMsg)
                                xMsgDesc &= xMsg
                                xMsgTitle = gGeODin.GetResTitle("dlgTitel_DbCnn_Open", "")
                                MsgBox(xMsgDesc, vbOKOnly Or vbExclamation, xMsgTitle)
                                Throw New ApplicationException(xMsg)
                            End If
                        End If
                    End Try

                    ' Both system tables must answer before the database counts as a GeODin
                    ' database. Loading then runs in order: location types, investigation types,
                    ' all projects ("%"), and the queries of PrjID.
                    If (DbTblExists("SYS_LOCTYPES") And DbTblExists("SYS_INVTYPES")) Then
                        readDBGenTypes(GeODinGenTypeEnum.LocType)
                        readDBGenTypes(GeODinGenTypeEnum.InvType)
                        ReadDBProjects("%")
                        ReadDBQueries(PrjID)
                    Else
                        xMsg = String.Format(gGeODin.GetResTerm("dlgMsg_DbCnn_NoGeODin"), vbCrLf, _Name)
                        gGeODin.Log.Exlamation(xMsg)
                        _State = _State Or EnumState.DbsFailure
                        Throw New ApplicationException(xMsg)
                    End If

                    ' Reached only when the connection test and every load step succeeded.
                    _State = _State Or EnumState.DbsOpen
                Catch xEx As Exception
                    ' Swallows every failure from the steps above; DbsFailure stays set where it
                    ' was set, and DbsUsed stays set too.
                    DbCnn = Nothing
                End Try
            End If
        End If

    End Sub

    Private Sub ConnectionOpen()

        ' Needs a non-null DbCnn, that is, a successful ConnectionInitialize.
        If (DbCnn.State = System.Data.ConnectionState.Closed) Then
            DbCnn.Open()
        End If

    End Sub

    Private Sub ConnectionClose()

        If (DbCnn IsNot Nothing) Then
            DbCnn.Close()
        End If

    End Sub

    ''' <summary>
    ''' Opens the shared connection if it is closed and leaves it open, so later commands reuse it.
    ''' An empty CommandText leaves the command text for the caller to set.
    ''' </summary>
    Friend Function createDBCommand(Optional CommandText As String = "") As System.Data.IDbCommand

        If (DbCnn.State = System.Data.ConnectionState.Closed) Then
            DbCnn.Open()
        End If
        Dim xCmd As System.Data.IDbCommand = DbCnn.CreateCommand()
        If (CommandText <> String.Empty) Then
            xCmd.CommandText = CommandText
        End If

        createDBCommand = xCmd

    End Function

    ''' <summary>
    ''' A table counts as present when its existence query runs without error; the reader is
    ''' disposed unread. Failures while building the SQL or command are logged as critical and give
    ''' False.
    ''' </summary>
    Private Function DbTblExists(aTblName As String) As Boolean

        Dim xOK As Boolean

        xOK = False
        Try
            Dim xSql As String

            xSql = getDbSql(GeODinDatabase.EnumDbSql.APP_TableExists, aTblName)

            Dim xCmd As IDbCommand = createDBCommand(xSql)

            Try
                ' Any execution error, whatever its cause, is logged and read as a missing table.
                xCmd.ExecuteReader().Dispose()
                gGeODin.Log.Information(String.Format(gGeODin.GetResTerm("dbTblExists_LogInformation"), Name, aTblName))
                xOK = True
            Catch xEx As Exception
                gGeODin.Log.Exlamation(String.Format(gGeODin.GetResTerm("dbTblEixsts_LogExlamation"), Name, aTblName))
            End Try
            xCmd.Dispose()
        Catch xEx As Exception
            gGeODin.Log.Critical(String.Format("GeODinDatabase.DbTblExists(""{0}"")", aTblName), xEx.Message, xEx.StackTrace)
        End Try

        DbTblExists = xOK

    End Function

    ''' <summary>
    ''' A field counts as present when the query returns any value other than Nothing, so a DBNull
    ''' result also counts. An execution error counts as missing, and any other failure is logged
    ''' and gives False.
    ''' </summary>
    Friend Function DbFldExtists(aTblName As String, aFldName As String) As Boolean

        Try
            Dim xSql As String = getDbSql(GeODinDatabase.EnumDbSql.APP_FieldExists, aTblName, aFldName)

            Dim xCmd As IDbCommand = createDBCommand(xSql)

            Dim xFld As Object
            Try
                xFld = xCmd.ExecuteScalar()
            Catch xEx As Exception
                xFld = Nothing
            End Try
            xCmd.Dispose()

            DbFldExtists = (xFld IsNot Nothing)
        Catch xEx As Exception
            gGeODin.Log.Critical(String.Format("GeODinDatabase.DbFldExtists(""{0}"", ""{1}"")", aTblName, aFldName), xEx.Message, xEx.StackTrace)
            DbFldExtists = False
        End Try

    End Function

    ''' <summary>
    ''' Loads the general types of one kind, with the SQL chosen by kind. Each row must supply
    ''' qDESC, qNAME and qOPT.
    ''' </summary>
    Private Sub readDBGenTypes(aKind As GeODinGenTypeEnum)

        Dim xCmd As IDbCommand = Nothing
        Dim xReader As IDataReader = Nothing
        Dim xSql As String
        Dim xItem As GeODinGenType
        Dim xPos As Long

        Select Case aKind
            Case GeODinGenTypeEnum.LocType
                xSql = getDbSql(GeODinDatabase.EnumDbSql.SYS_GenTypes_LocType)
            Case GeODinGenTypeEnum.InvType
                xSql = getDbSql(GeODinDatabase.EnumDbSql.SYS_GenTypes_InvType)
            Case Else
                xSql = getDbSql(GeODinDatabase.EnumDbSql.SYS_GenTypes_Else)
        End Select
        Try
            xCmd = createDBCommand(xSql)
            xReader = xCmd.ExecuteReader()
            While (xReader.Read())
                xItem = New GeODinGenType(aKind, xReader("qDESC"), xReader("qNAME"), xReader("qOPT"))
                ' Rows are merged into _GenTypes by the type's own equality. A match is
                ' overwritten in place and anything else is appended, so reloading updates entries
                ' instead of adding another copy of each.
                xPos = _GenTypes.IndexOf(xItem)
                If (xPos = -1) Then
                    Call _GenTypes.Add(xItem)
                Else
                    Call _GenTypes(xPos).overwrite(xItem)
                End If
            End While
        Catch
        Finally
            ' Reader and command are disposed on every path, including after a swallowed error.
            If (xReader IsNot Nothing) Then xReader.Dispose()
            If (xCmd IsNot Nothing) Then xCmd.Dispose()
        End Try

    End Sub

#End Region

End Class
