Option Compare Text

Imports log4net
Imports ArcMapClassGeODin.GeODin
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ODMD = ActiveDatabaseSoftware.ODBCMetadataProvider
Imports OLEDMD = ActiveDatabaseSoftware.OLEDBMetadataProvider

Partial Public Class GeODinDatabase

    Implements IGeODinTreeNode

    ''' <summary>
    ''' Holds the persistence, comparison, validation and tree-refresh logic of a database entry,
    ''' with small helpers for connection strings and stored passwords. Save writes a property set
    ''' and then one record per query to the same stream, and Load reads them back in that order, so
    ''' the query count written first tells Load how many query records follow. Refresh reloads the
    ''' entry's properties and then reconciles its project list against the project rows read from
    ''' the database. Compare and ADOConnectionEquals treat two entries with the same connection
    ''' string, ignoring case, as duplicates. Password helpers reverse a byte-wise XOR cipher or a
    ''' character substitution.
    ''' </summary>
    Private Function getNameFromADOConnection() As Object
        Dim aConnectionString As New System.Data.Common.DbConnectionStringBuilder
        Dim Res As String = Nothing
        Dim aEnum As System.Collections.IEnumerator = Nothing

        aConnectionString.ConnectionString = _ADOCnn
        Try
            aEnum = aConnectionString.Keys.GetEnumerator
            While aEnum.MoveNext()
                Dim Key As String = CStr(aEnum.Current)

                Select Case Key.ToLower
                    Case "data source"
                        Res = System.IO.Path.GetFileNameWithoutExtension(CStr(aConnectionString(Key)))
                        Exit While
                End Select
            End While
        Finally
            If TypeOf aEnum Is IDisposable Then Call CType(aEnum, IDisposable).Dispose()
        End Try

        Return Res
    End Function

    Private Function getSchemaMaskFromADOConnection() As Object
        Dim aConnectionString As New System.Data.Common.DbConnectionStringBuilder
        Dim Res As String = Nothing
        Dim aEnum As System.Collections.IEnumerator = Nothing

        aConnectionString.ConnectionString = _ADOCnn
        Try
            aEnum = aConnectionString.Keys.GetEnumerator
            While aEnum.MoveNext()
                Dim Key As String = CStr(aEnum.Current)

                Select Case Key.ToLower
                    Case "user id"
                        Dim Value As String = System.IO.Path.GetFileNameWithoutExtension(CStr(aConnectionString(Key)))

                        Exit While
                End Select
            End While
        Finally
            If TypeOf aEnum Is IDisposable Then Call CType(aEnum, IDisposable).Dispose()
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Both strings are lowered before comparing, so connection strings that differ only in case
    ''' count as the same database.
    ''' </summary>
    Friend Shared Function ADOConnectionEquals(ByRef ObjA As GeODinDatabase, ByRef ObjB As GeODinDatabase) As Boolean

        Return ObjA._ADOCnn.ToLower = ObjB._ADOCnn.ToLower

    End Function

    ''' <summary>
    ''' Returns SameObjects for equal references and Different when the connection strings differ.
    ''' With equal connection strings it reports the first side whose FavoritesDuplicate flag is
    ''' clear, checking ObjA first, and Duplicates only when both sides already carry the flag.
    ''' </summary>
    Friend Shared Function Compare(ByRef ObjA As GeODinDatabase, ByRef ObjB As GeODinDatabase) As GeODinDatabaseComparison

        Dim rv As GeODinDatabaseComparison

        rv = GeODinDatabaseComparison.Different

        If Object.Equals(ObjA, ObjB) Then
            rv = GeODinDatabaseComparison.SameObjects

        ElseIf ADOConnectionEquals(ObjA, ObjB) Then
            If (ObjA.State And EnumState.FavoritesDuplicate) = 0 Then
                rv = GeODinDatabaseComparison.ObjA_DuplicateFavorit

            ElseIf (ObjB.State And EnumState.FavoritesDuplicate) = 0 Then
                rv = GeODinDatabaseComparison.ObjB_DuplicateFavorit

            Else
                rv = GeODinDatabaseComparison.Duplicates
            End If
        End If

        Return rv

    End Function

    Public ReadOnly Property ExistsComQryWithFClass As Boolean
        Get
            ' True as soon as at least one COM-based query reports that its feature class exists.
            Return Me.Queries.FindAll(Function(qry As GeODinQuery) qry.IsComBased _
                                          AndAlso qry.State(GeODinQuery.EnumState.FClassExists)).Count > 0
        End Get
    End Property

    Friend Sub FClassesHide()
        ' Works on the same query set that Save persists.
        For Each Query As GeODinQuery In Me.Queries.atMXD_SaveLoad
            Query.FClassHide()
        Next
    End Sub

    Friend Sub Validate()
        Dim es As String = ""

        Try
            ' A hidden or failed database is not queried; its feature classes are only hidden.
            If Me.ConfigXtnHideDatabase _
            OrElse (Me.State And EnumState.DbsFailure) = EnumState.DbsFailure Then
                FClassesHide()
            Else
                Me.Refresh()

                For Each Query As GeODinQuery In Me.Queries.atMXD_SaveLoad
                    Try
                        ' Each query is validated separately, so one failing query does not stop
                        ' the rest. Its message is appended on a new line, and all collected
                        ' messages are thrown together as one GoQueryUpdateException at the end.
                        ' Exceptions of other types end up in the outer handler.
                        Query.validate()
                    Catch ex As GoQueryUpdateException
                        es = String.Format("{0}{1}{2}",
                                           es,
                                           vbNewLine,
                                           ex.Message)
                    End Try
                Next
            End If

        Catch ex As System.Exception
        End Try

        If Not String.IsNullOrEmpty(es) Then Throw New GoQueryUpdateException(es)
    End Sub

    Friend Sub OnGeODinCnnToggled(ProgState As GeODin.enumProgState)
    End Sub

    Public Sub Save(pstm As IStream, fClearDirty As Integer)

        ' The query count written as QCnt comes from this same list, so it matches the number of
        ' query records written after the property set.
        Dim aPrjQry As List(Of GeODinQuery) = Me.Queries.atMXD_SaveLoad
        Dim aPropSet As IPropertySet2 = New PropertySetClass

        aPropSet.SetProperty("GUID", Me._GUID)
        aPropSet.SetProperty("DbID", _DbID)
        aPropSet.SetProperty("Name", _Name)
        ' Masking with &HE keeps only bits 1 to 3 of the source value, so 0x1F is stored as 0x0E.
        aPropSet.SetProperty("CSrc", _Source And &HE)
        aPropSet.SetProperty("CStr", _ADOCnn)  '_ADOCnn
        aPropSet.SetProperty("Conf", Me.SaveDBConfig())
        aPropSet.SetProperty("ExtentType", _QryExtent)
        aPropSet.SetProperty("SRef", _SpatialReference) 'ISpatialReference
        aPropSet.SetProperty("QCnt", aPrjQry.Count)

        ' The property set must be written before the queries, because Load reads it first and
        ' uses its QCnt to read the query records that follow.
        With DirectCast(aPropSet, IPersistStream)
            Call .Save(pstm, fClearDirty)
        End With

        For Each Query As GeODinQuery In aPrjQry
            Call Query.Save(pstm, fClearDirty)
        Next Query
    End Sub

    Public Shared Function Load(pstm As IStream) As GeODinDatabase
        Dim Res As New GeODinDatabase
        Dim vBND As Object = Nothing, vBNV As Object = Nothing
        Dim aPropSet As IPropertySet2 = New PropertySetClass
        Dim dbConfig As String = Nothing

        Call DirectCast(aPropSet, IPersistStream).Load(pstm)
        'Match Properties
        aPropSet.GetAllProperties(vBND, vBNV)
        ' Each property is read in its own Try, so a value that fails to convert leaves that field
        ' at its default and the remaining properties still load.
        For i As Integer = 0 To DirectCast(vBND, String()).Length - 1
            Try
                Select Case DirectCast(vBND, String())(i)
                    Case "GUID"
                        Res._GUID = CStr(aPropSet.GetProperty("GUID"))

                    Case "DbID"
                        Res._DbID = CInt(aPropSet.GetProperty("DbID"))

                    Case "Name"
                        Res._Name = CStr(aPropSet.GetProperty("Name"))

                    Case "CSrc"
                        Res._Source = CInt(aPropSet.GetProperty("CSrc"))

                    Case "CStr"
                        Res._ADOCnn = CStr(aPropSet.GetProperty("CStr"))

                    ' Conf and QCnt are skipped here and read after the loop.
                    Case "Conf"

                    Case "ExtentType"
                        Res._QryExtent = CType(CInt(aPropSet.GetProperty("ExtentType")), oxModul.geodinQueryExtentType4DB)

                    Case "SRef"
                        Res._SpatialReference = TryCast(aPropSet.GetProperty("SRef"), ISpatialReference)

                    Case "QCnt"

                End Select
            Catch ex As Exception

            End Try
        Next i

        ' The Finally block runs InitializeSqlSettings even when Conf is absent or unreadable. In
        ' that case it receives Nothing.
        Try
            dbConfig = CStr(aPropSet.GetProperty("Conf"))
        Catch ex As Exception
            dbConfig = Nothing
        Finally
            Res.InitializeSqlSettings(dbConfig)
        End Try

        Res.LoadPorperties()

        'Load Queries
        Try
            ' Reads exactly QCnt query records from the current stream position, directly after
            ' the property set.
            For i As Integer = 1 To CInt(aPropSet.GetProperty("QCnt"))
                Res.Queries.Add(New GeODinQuery(Res, pstm))
            Next
        Catch ex As System.Exception

        End Try

        'add unknown projects configured for a particular query
        For Each qry As GeODinQuery In Res.Queries.DistinctProjects
            ' A query may point to a project other than the database's own. That project is added
            ' with the PrjUnknown state so the query has a parent.
            If qry.PrjID <> qry.Database.PrjID Then
                Res.Projects.Add(New GeODinProject(Res, qry.PrjID, qry.PrjName, "", "", Date.MinValue, GeODinProject.StateEnum.PrjUnknown))
            End If
        Next

        Call Res.setState(GeODinDatabase.EnumState.DbsUsed)

        Load = Res

    End Function

    Private Function DecryptPwd(ByVal aPassword As String) As String
        Dim Res As String

        'Decrypt

        If aPassword.StartsWith("CryptPwd:") Then
            ' Only values that start with the CryptPwd: prefix are decrypted, after the prefix is
            ' stripped. Any other value is returned unchanged.
            Res = Decrypt(aPassword.Substring("CryptPwd:".Length), PwdKey)
        Else
            Res = aPassword
        End If

        Return Res
    End Function

    Private Function Encrypt(ByVal pwd As String, ByVal key As Integer) As String
        Dim bEncryptText() As Byte

        ' The key changes after each byte. For example, key &H1234 shifted right by 8 gives &H12,
        ' the byte &H41 becomes &H53, and the next key is &H1234 + &H53 = &H1287.
        ReDim bEncryptText(pwd.Length - 1)
        For i As Integer = 0 To pwd.Length - 1
            bEncryptText(i) = CByte(System.Text.Encoding.UTF8.GetBytes(pwd)(i) Xor DelphiShr(key, 8))
            key = bEncryptText(i) + key
        Next

        ' The cipher bytes are Base64-encoded so the result can be stored as text.
        Encrypt = Convert.ToBase64String(bEncryptText)

    End Function

    Private Function Decrypt(ByVal pwd As String, ByVal key As Integer) As String
        Dim bClearText() As Byte
        Dim bEncryptText() As Byte

        bEncryptText = Convert.FromBase64String(pwd)
        ReDim bClearText(bEncryptText.Length - 1)
        For i As Integer = 0 To bEncryptText.Length - 1
            bClearText(i) = CByte(bEncryptText(i) Xor DelphiShr(key, 8))
            ' As in Encrypt, the key advances by the cipher byte rather than the clear byte, so
            ' both directions produce the same key sequence.
            key = bEncryptText(i) + key
        Next

        Decrypt = System.Text.Encoding.UTF8.GetString(bClearText)
    End Function

    ''' <summary>
    ''' Performs a logical right shift by moving every bit down by offset places and zero-filling
    ''' the top bits. For a negative value this differs from VB's arithmetic &gt;&gt;, which keeps
    ''' the sign: -256 shifted by 8 gives 16777215 here, but -1 with &gt;&gt;.
    ''' </summary>
    Friend Function DelphiShr(ByVal value As Integer, ByVal offset As Integer) As Integer
        Dim tmpBits As New System.Collections.BitArray(New Integer() {value})

        ' The offset wraps at 32, so an offset of 32 leaves the value unchanged.
        offset = offset Mod tmpBits.Count
        For i As Integer = 0 To tmpBits.Count - 1
            tmpBits(i) = If(i < tmpBits.Count - offset, tmpBits(i + offset), False)
        Next

        Dim aRes As Int32() = New Integer(0) {}
        tmpBits.CopyTo(aRes, 0)
        DelphiShr = aRes(0)

    End Function

    Private Function ESO_DecodePassword(ByVal aPassword As String) As String
        Dim Result As String

        Result = ES_Chrtran(aPassword, pass2, pass1)
        ESO_DecodePassword = Result

    End Function

    Private Function ESO_EncodePassword(ByVal aPassword As String) As String
        Dim Result As String

        Result = ES_Chrtran(aPassword, pass1, pass2)
        ESO_EncodePassword = Result

    End Function

    ''' <summary>
    ''' Replaces each character found in SearchStr with the character at the same index in RepStr
    ''' and copies all other characters unchanged. With SearchStr "abc" and RepStr "xyz", "cab!"
    ''' becomes "zxy!". Encode and decode call it with the two tables swapped.
    ''' </summary>
    Private Function ES_Chrtran(ByVal InpStr As String, ByVal SearchStr As String, ByVal RepStr As String) As String
        Dim Result As String = ""
        Dim ChPos As Integer

        For i As Integer = 0 To InpStr.Length - 1
            'get pos of element in 1. pass
            ChPos = SearchStr.IndexOf(InpStr.Chars(i))
            If ChPos = -1 Then
                'If not found copy char to result
                Result = Result & InpStr.Chars(i)
            Else
                'If found copy char from 2.pass (should be at same ChPos) to result
                Result = Result & RepStr.Chars(ChPos)
            End If
        Next

        ES_Chrtran = Result
    End Function

    Public Function Remove() As Integer
        ' Clears the used and failure flags before the children are removed.
        Me.resetState(GeODinDatabase.EnumState.DbsUsedFailure)

        'remove subordinate projects 
        'remove subordinate queries 
        For Each aProject As GeODinProject In Me.Projects.FindAll(Function(prj As GeODinProject) True)
            Call aProject.Remove()
        Next

        Me.Projects.Clear()

        ' Only queries whose PrjID matches the database's PrjID get an individual Remove. The
        ' Clear that follows drops every query, including the others.
        For Each Query As GeODinQuery In Me.Queries.FindAll(Function(qry As GeODinQuery) qry.PrjID = Me.PrjID)
            Call Query.Remove()
        Next

        Me.Queries.Clear()

        Remove = 0
    End Function

    Public Function Refresh() As Integer
        Call Me.LoadPorperties()

        Call Me.Refresh_Projects()
        Call Me.Refresh_Queries(Me.PrjID)
    End Function

    Public Function Refresh_Projects() As Integer
        Dim Res As Integer

        ' The "%" pattern requests the project rows. A result of Nothing is reported as -1 and
        ' leaves the project list untouched.
        Dim MagPrjRows As List(Of PrjRow) = Me.ReadDBPrjRows("%")

        If MagPrjRows Is Nothing Then

            Res = -1             'Connection failure

        Else
            'Refresh Projects
            Dim Objs = (From Prj In Me.Projects
                        Join Row In MagPrjRows
                        On Prj.PrjID Equals Row.PRJ_ID
                        Select Prj, Row).ToList

            For Each Obj In Objs
                Call Obj.Prj.Refresh(Obj.Row)
            Next

            '(b) add outer join for unknown projects (not having PrjObjID)
            Dim SingleObjs = (From Prj In Me.Projects
                              Group Join Row In MagPrjRows
                              On Prj.PrjID Equals Row.PRJ_ID
                              Into Group
                              From Row In Group.DefaultIfEmpty(New PrjRow With {.PRJ_ID = ""})
                              Select Prj, Row).Where(Function(Q) Q.Row.PRJ_ID = "").Select(Function(Q) Q.Prj).ToList

            For Each aPrj As GeODinProject In SingleObjs
                Call aPrj.TryRemove()
            Next

            'Add Projects if the do not exist in Projects
            Dim Objs2 = (From Row In MagPrjRows
                         Group Join Prj In Me.Projects
                         On Row.PRJ_ID Equals Prj.PrjID
                         Into Group
                         From Prj In Group.DefaultIfEmpty
                         Select Prj, Row).Where(Function(Q) Q.Prj Is Nothing).Select(Function(Q) Q.Row).ToList

            For Each aPrjRow As PrjRow In Objs2
                Me.Projects.Add(New GeODinProject(Me, aPrjRow.PRJ_ID, aPrjRow.PRJ_NAME, aPrjRow.PRJ_ALIAS, aPrjRow.PRJ_USER, aPrjRow.PRJ_DATE, Nothing))
            Next

            Res = 0
        End If

        Refresh_Projects = Res

    End Function

    Public Function Refresh_GoClassNodes(ByVal GoNode As System.Windows.Forms.TreeNode,
                                         Optional ByVal Disabled As Boolean = False) As Integer

        ' Maps the node tags 256, 512 and 1024 to image indexes. The disabled indexes are one
        ' higher than the enabled ones, for example 22 instead of 21.
        Dim imgDefault As New Dictionary(Of Integer, Integer)
        Dim imgNr As Integer
        Dim ttText As String
        Dim ttColor As System.Drawing.Color
        Dim ttLayer As System.Windows.Forms.TreeNode

        If Disabled Then

            Call imgDefault.Add(256, 22)
            Call imgDefault.Add(512, 26)
            Call imgDefault.Add(1024, 30)
            ttColor = System.Drawing.Color.Gray
            ttText = GeODinModule.gGeODin.GetResTerm("qryCLS_NotAvailable")
        Else
            Call imgDefault.Add(256, 21)
            Call imgDefault.Add(512, 25)
            Call imgDefault.Add(1024, 29)
            ttColor = System.Drawing.Color.Empty
            ttText = ""
        End If

        For Each ttLayer In GoNode.Nodes
            Try
                ' A tag that is not one of the three keys makes the lookup throw. The exception is
                ' caught, and that node keeps its current image, color and tooltip.
                imgNr = CInt(ttLayer.Tag)
                ttLayer.ImageIndex = imgDefault(imgNr)
                ttLayer.SelectedImageIndex = imgDefault(imgNr)
                ttLayer.ForeColor = ttColor
                ttLayer.ToolTipText = ttText
            Catch ex As Exception

            End Try
        Next

        Return 0

    End Function

End Class
