' Shows a GeODin database's connection and project data in a property grid through the nested
' Settings class, and manages the list of known databases through the nested Collection class.
' Settings loads working copies of the spatial reference and query extent in Refresh, tracks edits
' in OnPropertyValueChanged, and writes them back only in Apply. Collection is filled from the
' GeODin configuration when constructed and can gain entries from database files. Most of its bulk
' operations act only on databases whose State carries the DbsUsed bit. Several of them gather
' error text per database and throw one combined GoQueryUpdateException at the end, so one failing
' database does not stop the rest.
Option Compare Text

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports System.ComponentModel
Imports System.Windows.Forms

Partial Public Class GeODinDatabase
    Implements IGeODinTreeNode

    Partial Public Class Settings
        Implements TELVIRIX.CPropertyUI.ICPropertySet

        <DisplayName("DB Connection"),
          Category("GeODin Database"),
          Description("Database Connection String")>
        Public ReadOnly Property ADOConnection() As String
            Get
                ' The And is a bitwise flag test, so any source value that carries the Lost bit,
                ' such as Lost Or REG, gives a nonzero result and the grid shows an empty
                ' connection string.
                If (_ObjTag._Source And oxModul.geodinDBSource.Lost) Then Return ""
                Return _ObjTag.ADOConnection
            End Get
        End Property
        <DisplayName("DB FireDAC Connection"),
          Category("GeODin Database"),
          Description("Database FireDAC Connection is only used by GeODin and not by GeODin Extension")>
        Public ReadOnly Property DACConnection() As String
            Get
                If (_ObjTag._Source And oxModul.geodinDBSource.Lost) Then Return ""
                Return _ObjTag.DACConnection
            End Get
        End Property
        <DisplayName("DB User"),
          Category("GeODin Database"),
          Description("Database User")>
        Public ReadOnly Property DbUsr() As String
            Get
                Return _ObjTag._DbUsr
            End Get
        End Property
        <DisplayName("DB Source"),
          Category("GeODin Database"),
          Description("Database Configuration Source")>
        Public ReadOnly Property DbSrc() As String
            Get
                ' Select Case matches exact values, so each Lost combination needs its own Case.
                ' Lost combined with USR, or any other mix, falls through to the unknown text.
                Select Case _ObjTag._Source
                    Case oxModul.geodinDBSource.REG : Return "GeODin-Configuration (Registry)"
                    Case oxModul.geodinDBSource.SYS : Return "GeODin-Configuration (GeODin.INI)"
                    Case oxModul.geodinDBSource.USR : Return "user"
                    Case oxModul.geodinDBSource.Lost Or oxModul.geodinDBSource.REG : Return "lost GeODin-Configuration (Registry)"
                    Case oxModul.geodinDBSource.Lost Or oxModul.geodinDBSource.SYS : Return "lost GeODin-Configuration (GeODin.INI)"
                    Case Else : Return "unkown"
                End Select
            End Get
        End Property

        ''' <summary>
        ''' This holds the working value edited in the grid. The database's own spatial reference
        ''' changes only when Apply runs.
        ''' </summary>
        <DisplayName("Spatial Reference"),
         Category("GeODin Database"),
         Description("Default ESRI Spatial Reference for Queries"),
         TypeConverterAttribute(GetType(FgSpatialReferenceConverter)),
         Editor(GetType(FgSpatialReferenceEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property SpatialReference As ISpatialReference Implements TELVIRIX.CPropertyUI.ICPropertySet.SpatialReference
            Get
                Return _SpatialReference
            End Get
            Set(value As ISpatialReference)
                _SpatialReference = value
            End Set
        End Property

        ''' <summary>
        ''' Hidden from the grid. Refresh sets it to True each time it runs.
        ''' </summary>
        <Browsable(False)>
        Public Property HasSpatialReference As Boolean Implements TELVIRIX.CPropertyUI.ICPropertySet.HasSpatialReference
            Get
                Return _HasSpatialReference
            End Get
            Set(value As Boolean)
                _HasSpatialReference = value
            End Set
        End Property

        <DisplayName("Project ID"),
          Category("GeODin Project"),
          Description("Project ID")>
        Public ReadOnly Property PrjID() As String
            Get
                Return _ObjTag.PrjID
            End Get
        End Property
        <DisplayName("Project Name"),
          Category("GeODin Project"),
          Description("Project Name")>
        Public ReadOnly Property PrjName() As String
            Get
                Return ""
            End Get
        End Property
        <DisplayName("Xtn ID"),
          Category("GeODin Database"),
          Description("internal Database ID")>
        Public ReadOnly Property DbID() As String
            Get
                ' Formats the id as uppercase hex padded to at least three digits; for example, 26
                ' becomes "01A".
                Return _ObjTag.XtnID.ToString("X3")
            End Get
        End Property

        ''' <summary>
        ''' Browsable(False) keeps this out of the grid despite its category. It is still loaded by
        ''' Refresh and written back by Apply.
        ''' </summary>
        <DisplayName("Query Extent Type"),
         Category("Extension"),
         Description("Default Extent Type for Queries"),
         Browsable(False)>
        Property QryExtent() As oxModul.geodinQueryExtentType4DB
            Get
                Return _QryExtent
            End Get
            Set(value As oxModul.geodinQueryExtentType4DB)
                _QryExtent = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps the owning database for every other member and loads the working values at once,
        ''' so a new Settings starts unchanged.
        ''' </summary>
        Public Sub New(ByRef aFromObjcet As GeODinDatabase)
            Me._ObjTag = aFromObjcet
            Refresh()
        End Sub

        <Browsable(True)>
        Public ReadOnly Property IsChanged As Boolean Implements TELVIRIX.CPropertyUI.ICPropertySet.IsChanged
            Get
                Return Me._IsChanged
            End Get
        End Property
        <Browsable(False)>
        Public ReadOnly Property ObjTag() As Object Implements TELVIRIX.CPropertyUI.ICPropertySet.ObjTag
            Get
                Return _ObjTag
            End Get
        End Property
        <Browsable(False)>
        Public ReadOnly Property ObjTitle() As String Implements TELVIRIX.CPropertyUI.ICPropertySet.ObjTitle
            Get
                Return gGeODin.GetResTitle("dbsPropTitle")
            End Get
        End Property
        <Browsable(False)>
        Public ReadOnly Property HlpKeyword() As String Implements TELVIRIX.CPropertyUI.ICPropertySet.HlpKeyword
            Get
                Return CStr(4000)
            End Get
        End Property

        Public Sub Refresh() Implements TELVIRIX.CPropertyUI.ICPropertySet.Refresh
            ' Refresh discards pending edits. It reloads both working values from the database and
            ' clears the changed flag, so calling it between an edit and Apply loses that edit.
            Me.SpatialReference = TELVIRIX.telvirixCommon.CloneMe(_ObjTag.SpatialReference)
            HasSpatialReference = True

            Me.QryExtent = _ObjTag._QryExtent

            Me._IsChanged = False
        End Sub
        Public Sub Apply() Implements TELVIRIX.CPropertyUI.ICPropertySet.Apply
            ' Writes through the database's public SpatialReference and QryExtent properties.
            ' Refresh, by contrast, reads the QryExtent value from the _QryExtent field.
            _ObjTag.SpatialReference = Me.SpatialReference
            _ObjTag.QryExtent = Me.QryExtent
            Me._IsChanged = False
        End Sub

        ''' <summary>
        ''' The changed flag only accumulates through Or, so once set it stays True until Refresh or
        ''' Apply clears it. Spatial references are compared by content through
        ''' CompareSpatialReferences. Other values use a late-bound &lt;&gt;, and Option Compare
        ''' Text makes strings that differ only in case count as equal. Any exception, for example
        ''' from comparing incompatible values, is swallowed and leaves the flag as it was.
        ''' </summary>
        Public Sub OnPropertyValueChanged(ByVal s As Object, ByVal e As PropertyValueChangedEventArgs) Implements TELVIRIX.CPropertyUI.ICPropertySet.OnPropertyValueChanged
            Try
                If e.ChangedItem.Label = "Spatial Reference" Then
                    Me._IsChanged = Me._IsChanged Or Not TELVIRIX.telvirixCommon.CompareSpatialReferences(e.OldValue, e.ChangedItem.Value)
                Else
                    Me._IsChanged = Me._IsChanged Or e.OldValue <> e.ChangedItem.Value
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Class

    Partial Public Class Collection
        Inherits List(Of GeODinDatabase)

        ''' <summary>
        ''' Creates one GeODinDatabase per configured database definition, in the order the
        ''' configuration lists them.
        ''' </summary>
        Public Sub New()
            For Each dbDef As oxModul.geodinDBShortDef In GeODinConfiguration.getGeODinConfiguration.Databases
                Add(New GeODinDatabase(dbDef.Name, dbDef.ADOConnection, dbDef.Source))
            Next
        End Sub

        Public ReadOnly Property CountUsed As Integer
            Get
                CountUsed = 0
                For Each db As GeODinDatabase In Me
                    If (db.State And EnumState.DbsUsed) Then CountUsed = CountUsed + 1
                Next
            End Get
        End Property
        ''' <summary>
        ''' Sums, over used databases only, how many queries findQryWihtFClasses returns for each.
        ''' </summary>
        Public ReadOnly Property CountFClasses As Integer
            Get
                CountFClasses = 0
                For Each db As GeODinDatabase In FindAll(Function(d As GeODinDatabase) (d.State And EnumState.DbsUsed))
                    CountFClasses = CountFClasses + db.Queries.findQryWihtFClasses.Count
                Next
            End Get
        End Property
        ''' <summary>
        ''' Stops at the first used database that has a current-extent query. It stays False when no
        ''' database is used.
        ''' </summary>
        Public ReadOnly Property ExistsQryWihtCurrentExtent() As Boolean
            Get
                ExistsQryWihtCurrentExtent = False
                For Each db As GeODinDatabase In FindAll(Function(d As GeODinDatabase) (d.State And EnumState.DbsUsed))
                    ExistsQryWihtCurrentExtent = db.Queries.findQryWihtCurrentExtent.Count > 0
                    If ExistsQryWihtCurrentExtent Then Exit For
                Next
            End Get
        End Property

        Public ReadOnly Property ExistsComQryWithFClass() As Boolean
            Get
                ExistsComQryWithFClass = False
                For Each db As GeODinDatabase In FindAll(Function(d As GeODinDatabase) (d.State And EnumState.DbsUsed))
                    ExistsComQryWithFClass = db.ExistsComQryWithFClass
                    If ExistsComQryWithFClass Then Exit For
                Next
            End Get
        End Property
        ''' <summary>
        ''' The separate exists flag is needed because foundDb, being the loop variable, still
        ''' refers to the last database when the loop ends without a match. The function returns
        ''' Nothing in that case.
        ''' </summary>
        Public Function Find_WithComQryWithFClass() As GeODinDatabase
            Dim foundDb As GeODinDatabase = Nothing
            Dim exists As Boolean = False
            For Each foundDb In FindAll(Function(db As GeODinDatabase) (db.State And EnumState.DbsUsed))
                exists = foundDb.ExistsComQryWithFClass
                If exists Then Exit For
            Next
            If exists Then
                Return foundDb
            End If
            Return Nothing
        End Function
        '###############################################################
        Friend Sub DropAll()
            For Each db As GeODinDatabase In Me
                ' Clears both the used and open bits on every database, then refreshes the
                ' database tree only if the dock window exists.
                db.resetState(GeODinDatabase.EnumState.DbsUsed Or EnumState.DbsOpen)
            Next
            If gGeODin.DockWin IsNot Nothing Then gGeODin.DockWin.TVwDatabases_Refresh(0)
        End Sub
        '###############################################################
        Friend Sub Compress()
            Dim rslt As GeODinDatabaseComparison

            ' List.Remove drops only the first Nothing entry, if there is one.
            Remove(Nothing)
            ' Pairs are compared from the end backwards, so RemoveAt(j) shifts only items the
            ' inner loop has already visited. With three items the pairs run (1,2), (0,2), (0,1).
            ' The results are handled as follows. SameObjects drops j without Clear. A duplicate
            ' keeps the favourite and clears and removes the other. Plain Duplicates keeps the
            ' earlier item i.
            For i As Integer = Count - 2 To 0 Step -1
                For j As Integer = Count - 1 To i + 1 Step -1
                    rslt = GeODinDatabase.Compare(Me.Item(i), Me.Item(j))
                    Select Case rslt
                        Case GeODinDatabaseComparison.Different
                        Case GeODinDatabaseComparison.SameObjects
                            RemoveAt(j)
                        Case GeODinDatabaseComparison.ObjA_DuplicateFavorit
                            Item(i).Clear()
                            RemoveAt(i)
                        Case GeODinDatabaseComparison.ObjB_DuplicateFavorit, _
                             GeODinDatabaseComparison.Duplicates
                            Item(j).Clear()
                            RemoveAt(j)
                    End Select
                Next
            Next
        End Sub
        '###############################################################
        Friend Sub AddFromFile(ByVal aFileName As String, _
                               Optional ByVal aDbState As EnumState = EnumState.DbsUsed)

            Dim db As GeODinDatabase = Nothing
            Dim cnn As System.Data.OleDb.OleDbConnectionStringBuilder

            ' The provider is chosen by extension, and both sides are lowercased. For example,
            ' C:\data\Bore.MDB gets the Jet provider, the name "Bore", and a connection string
            ' with Provider and Data Source keys built by OleDbConnectionStringBuilder.
            Select Case IO.Path.GetExtension(aFileName).ToLower
                Case ".mdb".ToLower
                    cnn = New System.Data.OleDb.OleDbConnectionStringBuilder

                    cnn("Provider") = "Microsoft.Jet.OLEDB.4.0"
                    cnn("Data Source") = aFileName
                    db = New GeODinDatabase(IO.Path.GetFileNameWithoutExtension(aFileName), cnn.ConnectionString, oxModul.geodinDBSource.USR)
                Case ".accdb".ToLower
                    cnn = New System.Data.OleDb.OleDbConnectionStringBuilder
                    cnn("Provider") = "Microsoft.ACE.OLEDB.12.0"
                    cnn("Data Source") = aFileName
                    db = New GeODinDatabase(IO.Path.GetFileNameWithoutExtension(aFileName), cnn.ConnectionString, oxModul.geodinDBSource.USR)
                Case ".sdf".ToLower
                    cnn = New System.Data.OleDb.OleDbConnectionStringBuilder
                    cnn("Provider") = "Microsoft.SQLSERVER.CE.OLEDB.3.5"
                    cnn("Data Source") = aFileName
                    db = New GeODinDatabase(IO.Path.GetFileNameWithoutExtension(aFileName), cnn.ConnectionString, oxModul.geodinDBSource.USR)
                Case ".udl".ToLower
                    ' A .udl file is referenced as-is through the File Name key. Its display name
                    ' gets a " (udl)" suffix so it can be told apart from a direct file
                    ' connection.
                    db = New GeODinDatabase(String.Format("{0} (udl)", IO.Path.GetFileNameWithoutExtension(aFileName)), _
                                            String.Format("File Name={0}", aFileName), oxModul.geodinDBSource.USR)
                Case Else
                    ' For an unsupported extension the warning is logged and shown. db stays
                    ' Nothing, so nothing is added.
                    Dim Msg As String = String.Format(gGeODin.GetResTerm("errMsg_DdbCnn_FileType"), vbCrLf, IO.Path.GetExtension(aFileName))
                    gGeODin.Log.Warning(Msg, aFileName)
                    MsgBox(Msg, _
                           vbOKOnly + vbExclamation, _
                           gGeODin.GetResTitle("dbsTNodeAdd"))

            End Select
            ' The database is added before its state is set and before validation. A
            ' GoQueryUpdateException from Validate therefore leaves it in the list and is ignored.
            ' Any other exception reaches the caller after the add.
            If db IsNot Nothing Then
                Me.Add(db)
                db.setState(aDbState)
                Try
                    db.Validate()
                Catch ex As GoQueryUpdateException
                    'without 'throw'
                End Try
            End If
        End Sub
        '###############################################################
        Friend Sub AutoOpen()
            ' Every database whose AutoOpen equals 1 is marked both used and open, regardless of
            ' its current state.
            For Each db As GeODinDatabase In FindAll(Function(d As GeODinDatabase) d.AutoOpen = 1)
                db.setState(EnumState.DbsUsed Or EnumState.DbsOpen)
            Next
        End Sub
        '###############################################################
        Friend Sub Validate()
            ' Each used database has its connection initialized and is then validated. A
            ' GoQueryUpdateException only adds to the message. An ApplicationException also hides
            ' that database's feature classes. The map contents and view are refreshed before the
            ' combined error is thrown. Other exception types escape at once and skip that
            ' refresh.
            Dim doc As IMxDocument = gGeODin.Application.Document

            Dim errMsg As String = ""
            For Each db As GeODinDatabase In FindAll(Function(d As GeODinDatabase) (d.State And EnumState.DbsUsed))
                Try
                    db.ConnectionInitialize()
                    db.Validate()
                Catch ex As GoQueryUpdateException
                    ' Each entry starts with a blank line, then the name in guillemets, then the
                    ' message. For example, database Wells with message X appends vbCrLf, vbCrLf,
                    ' «Wells», vbCrLf and X.
                    errMsg = String.Format("{0}{1}{1}«{2}»{1}{3}", errMsg, vbCrLf, db.Name, ex.Message)
                Catch ex As ApplicationException
                    db.FClassesHide()
                    'without 'throw'
                    errMsg = String.Format("{0}{1}{1}«{2}»{1}{3}", errMsg, vbCrLf, db.Name, ex.Message)
                End Try
            Next
            doc.UpdateContents()
            doc.ActiveView.Refresh()

            If Not String.IsNullOrEmpty(errMsg) Then
                Throw New GoQueryUpdateException(errMsg)
            End If
        End Sub
        '##########################################################################
        Friend Sub FClassesDrop()
            ' Unlike most members here, this acts on every database, used or not.
            For Each db As GeODinDatabase In Me
                db.Queries.FClassesDrop()
            Next
        End Sub
        '###############################################################
        Friend Sub ReplaceFClasses()
            ' Follows the same collect-then-throw pattern as Validate. Here names are written
            ' without guillemets, and no database-level cleanup happens on failure.
            Dim errMsg As String = ""

            For Each db As GeODinDatabase In FindAll(Function(d As GeODinDatabase) (d.State And EnumState.DbsUsed))
                Try
                    db.Queries.ReplaceFClasses()
                Catch ex As GoQueryUpdateException
                    errMsg = String.Format("{0}{1}{1}{2}{1}{3}", errMsg, vbCrLf, db.Name, ex.Message)
                End Try
            Next

            If Not String.IsNullOrEmpty(errMsg) Then
                Throw New GoQueryUpdateException(errMsg)
            End If

        End Sub
        '###############################################################
        Friend Sub RefreschFClasses()
            ' Errors are gathered per query inside each used database. A database block is added
            ' only if at least one of its queries failed, headed by the database name.
            ' Carriage-return characters are trimmed from the ends of the text before it is
            ' thrown.
            Dim qryErrMsg As String
            Dim dbErrMsg As String = ""
            For Each db As GeODinDatabase In FindAll(Function(d As GeODinDatabase) (d.State And EnumState.DbsUsed))
                qryErrMsg = ""
                For Each qry As GeODinQuery In db.Queries.findQryWihtFClasses
                    Try
                        ' Passes False for each query that has a feature class. One query's
                        ' GoQueryUpdateException does not stop the remaining queries or databases.
                        qry.FClassUpdate(False)
                    Catch ex As GoQueryUpdateException
                        qryErrMsg = String.Format("{0}{1}{2}", qryErrMsg, vbCrLf, ex.Message)
                    End Try
                Next
                If Not String.IsNullOrEmpty(qryErrMsg) Then
                    dbErrMsg = String.Format("{0}{1}{1}{2}{1}{3}", dbErrMsg, vbCrLf, db.Name, qryErrMsg)
                End If
            Next

            If Not String.IsNullOrEmpty(dbErrMsg) Then
                Throw New GoQueryUpdateException(dbErrMsg.Trim(vbCr))
            End If

        End Sub
        '###############################################################
        Friend Sub QueryExtentUpdate(ByRef aMap As IMap)
            ' Only queries returned by findQryWihtCurrentExtent in used databases get their extent
            ' reset from aMap, with type NotSpecified. Errors are grouped per database in the same
            ' way as RefreschFClasses.
            Dim qryErrMsg As String
            Dim dbErrMsg As String = ""
            For Each db As GeODinDatabase In FindAll(Function(d As GeODinDatabase) (d.State And EnumState.DbsUsed))
                qryErrMsg = ""
                For Each qry As GeODinQuery In db.Queries.findQryWihtCurrentExtent
                    Try
                        qry.SetQueryExtent(aMap, oxModul.geodinQueryExtentType.NotSpecified)
                    Catch ex As GoQueryUpdateException
                        qryErrMsg = String.Format("{0}{1}{2}", qryErrMsg, vbCrLf, ex.Message)
                    End Try
                Next
                If Not String.IsNullOrEmpty(qryErrMsg) Then
                    dbErrMsg = String.Format("{0}{1}{1}{2}{1}{3}", dbErrMsg, vbCrLf, db.Name, qryErrMsg)
                End If
            Next

            If Not String.IsNullOrEmpty(dbErrMsg) Then
                Throw New GoQueryUpdateException(dbErrMsg.Trim(vbCr))
            End If

        End Sub
        '*********************************************************
        Friend Function FindQuery(ByVal aGUID As String) As GeODinQuery
            ' Searches every database, used or not, and returns the first query with a matching
            ' GUID. It returns Nothing when no database holds one, because Query takes each Find
            ' result in turn.
            Dim Query As GeODinQuery = Nothing
            For Each Db As GeODinDatabase In Me
                Query = Db.Queries.Find(Function(qry As GeODinQuery) qry.GUID = aGUID)
                If Query IsNot Nothing Then Exit For
            Next
            Return Query
        End Function
        '*********************************************************
        Friend Function FindDatabase(ByVal aDB_ID As String) As GeODinDatabase
            ' A null or empty id returns Nothing without searching, so it never matches a
            ' database.
            If String.IsNullOrEmpty(aDB_ID) Then
                Return Nothing
            End If
            Return Me.Find(Function(db As GeODinDatabase) (db.GUID = aDB_ID))
        End Function

        ''' <summary>
        ''' The connection state change is forwarded to the queries of every database, regardless of
        ''' whether the database is used.
        ''' </summary>
        Friend Sub OnGeODinCnnToggeld(ByVal ProgState As GeODin.enumProgState)
            For Each Db As GeODinDatabase In Me
                Db.Queries.OnGeODinCnnToggeld(ProgState)
            Next
        End Sub
    End Class
End Class
