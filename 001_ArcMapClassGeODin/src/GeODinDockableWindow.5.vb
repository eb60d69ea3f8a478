' Context-menu handlers for the database tree in the dockable window: root actions that update the
' query extent of every database or remove all used databases, an "add" menu listing databases not
' yet in use, new connections made through the OLE DB Data Link dialog, databases added from
' files, and per-database open, close, edit, rename and remove. Each tree node's Tag holds its
' GeODinDatabase, and the State flags DbsUsed, DbsOpen and DbsFailure decide which menu items are
' offered. ConMenDatabase_Opening copies the clicked node's database into ConMenDatabase.Tag,
' which the Open and Close handlers read, while the other per-database handlers read
' TVwDatabases.SelectedNode.Tag. After a change, the handlers call TVwDatabases_UpdateNode or
' TVwDatabases_Refresh. A GoQueryUpdateException from validation is held and shown only once the
' tree or map has been refreshed.
Option Compare Text

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI.IExtensionConfig
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports MSDASC
Imports System.Diagnostics
Imports log4net
Imports ESRI.ArcGIS.SystemUI
Imports System.Collections.ObjectModel
Imports ADODB
Imports ESRI.ArcGIS.Controls
Imports ActiveDatabaseSoftware.ActiveQueryBuilder
Imports ArcMapClassGeODin.TELVIRIX


Partial Public Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef
    Implements ESRI.ArcGIS.Framework.IDockableWindowImageDef
    Implements IXtnExplorer


#Region "Datenbank ***************************************************************************************************************************"

#Region "Datenbank - Start der Kontextmenus"
    ''' <summary>
    ''' Updates the query extent of all databases against the map from GetQueryExtentMap(True); if
    ''' no map is returned, nothing happens. Any exception other than a GoQueryUpdateException is
    ''' logged as critical and shown in a message box.
    ''' </summary>
    Private Sub TSItemDatabaseRootExtentUpdate_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseRootExtentUpdate.Click
        Dim tMap As IMap
        Dim occuredEx As GoQueryUpdateException = Nothing

        Try
            ' --- check ---
            tMap = m_extension.GetQueryExtentMap(True)
            If tMap Is Nothing Then Exit Sub

            ' --- Update the extent of all Databases of GeODin ---
            telvirixCommon.SetMouseCursor(Nothing)

            ' This inner Try catches only GoQueryUpdateException, so MxRefresh still runs and the
            ' warning appears over the redrawn map; any other exception jumps to the outer Catch
            ' and skips the refresh.
            Try
                gGeODin.Databases.QueryExtentUpdate(tMap)
            Catch exception As GoQueryUpdateException
                occuredEx = exception
            End Try
            MxRefresh()

            If Not occuredEx Is Nothing Then
                MsgBox(occuredEx.Message, vbOKOnly + vbExclamation + vbMsgBoxHelp, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
            End If


        Catch ex As Exception
            gGeODin.Log.Critical("Unerwarteter Fehler in TSItemDatabaseRootExtentUpdate_Click", ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "GeODin - TSItemDatabaseRootExtentUpdate_Click")
        End Try

    End Sub



    ''' <summary>
    ''' Removes every database flagged DbsUsed, after an OK/Cancel question whose default button is
    ''' Cancel, so pressing Enter keeps the databases.
    ''' </summary>
    Private Sub TSItemDatabaseRootRmAll_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseRootRmAll.Click
        Dim mxDoc As IMxDocument = gGeODin.Application.Document

        Try
            Dim myDbs As GeODinDatabase
            Dim dbList As List(Of GeODinDatabase)

            ' --- Check ---
            Dim queryList As String = ""

            Dim caption As String = TSItemQueryRmAll.Text
            Dim buttons As MessageBoxButtons = MessageBoxButtons.OKCancel

            ' A bit test: a database counts as used when DbsUsed is among its flags, whatever
            ' other flags it also carries.
            dbList = CType(TVwDatabases.Tag, GeODinDatabase.Collection).FindAll(Function(db As GeODinDatabase) (db.State And GeODinDatabase.EnumState.DbsUsed) <> 0)
            ' The resource key is chosen for one database or several; the template gets an empty
            ' string as {0} and the still empty list as {1}.
            queryList = String.Format(gGeODin.GetResTerm(IIf(dbList.Count = 1, "dlgMessRemove_DBCnn_1", "dlgMessRemove_DBCnn_N")), "", queryList)

            ' --- Aufbau der Queries, die gelöscht werden ---
            For Each myDbs In dbList
                ' Each pass appends a line break, a bullet and the quoted name after the text so
                ' far; for databases A and B the list grows by " •  »A«" and then " •  »B«" on new
                ' lines.
                queryList = String.Format("{1}{0} •  »{2}«", vbCrLf, queryList, myDbs.Name)
            Next

            ' Both templates receive the line break as {0} and the text built so far as {1}.
            ' Unlike TSItemDatabaseCnnRm_Click, the layer notice is added whether or not any layer
            ' exists.
            queryList = String.Format(gGeODin.GetResTerm("dlgMessRemove_Queries"), vbCrLf, queryList)
            queryList = String.Format(gGeODin.GetResTerm("dlgMessRemove_Layers"), vbCrLf, queryList)

            ' --- Frage beantworten lassen ---
            If (MessageBox.Show(Me, queryList, caption, buttons, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.OK) Then
                Dim lyr_deleted As Boolean = False

                ' --- Löschen ---
                For Each myDbs In dbList
                    ' Checked before Remove is called for this database. Because of OrElse, once
                    ' one database has a query with an existing feature class, the later ones are
                    ' not searched.
                    lyr_deleted = lyr_deleted OrElse myDbs.Queries.FindAll(Function(qry As GeODinQuery) qry.State(GeODinQuery.EnumState.FClassExists)).Count > 0
                    myDbs.Remove()
                    TVwDatabases_UpdateNode(myDbs)
                Next


                ' The table of contents is refreshed once, after all removals, and only when at
                ' least one removed database had such a query.
                If lyr_deleted = True Then mxDoc.UpdateContents()
            End If


        Catch ex As Exception
            gGeODin.Log.Critical("Unerwarteter Fehler in TSItemDatabaseRootRmAll_Click", ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "GeODin - TSItemDatabaseRootRmAll_Click")
        End Try
    End Sub


    ''' <summary>
    ''' Sets the add menu's icons and puts this window into the strip's Tag, which the Shared
    ''' TSMenDatabaseAdd_Click reads back through GetCurrentParent to find the window; then one item
    ''' is created per database.
    ''' </summary>
    Private Sub ConMenDatabaseAdd_Initialize(Databases As GeODinDatabase.Collection)
        ConMenDatabaseAdd.ImageList = dbsTImgList
        ConMenDatabaseAdd.Items("TSItemDatabaseAdd").ImageIndex = ImgGeODin_16.CommonOpen
        ConMenDatabaseAdd.Items("TSItemDatabaseNew").ImageIndex = ImgGeODin_16.CommonNew
        ConMenDatabaseAdd.Tag = Me

        For Each DB As GeODinDatabase In Databases
            ConMenDatabaseAdd_AddItem(DB)
        Next DB
    End Sub

    ''' <summary>
    ''' Menu items are keyed by database GUID, so a database without an item is ignored.
    ''' </summary>
    Friend Sub ConMenDatabaseAdd_RemoveItem(ByRef Database As GeODinDatabase)
        If ConMenDatabaseAdd.Items.ContainsKey(Database.GUID) Then
            ConMenDatabaseAdd.Items.RemoveByKey(Database.GUID)
        End If
    End Sub

    'Fügt im AddToMap Kontextmenu einen Eintrag für eine Datenbank hinzu oder aktualisert seine sichtbarkeit
    Friend Sub ConMenDatabaseAdd_AddItem(ByRef Database As GeODinDatabase, Optional ByVal Visible As Boolean = True)
        ' An existing item, found by GUID, only has its visibility changed; its caption, tooltip
        ' and enabled state stay as first created.
        If ConMenDatabaseAdd.Items.ContainsKey(Database.GUID) Then
            ConMenDatabaseAdd.Items(Database.GUID).Visible = Visible
        Else
            ' The item's Tag carries the database for the Shared click handler; it is disabled
            ' when the database is hidden by configuration.
            With ConMenDatabaseAdd.Items.Add(Database.Name, Nothing, AddressOf TSMenDatabaseAdd_Click)
                .Name = Database.GUID
                .Tag = Database
                .Visible = Visible
                .Enabled = Not Database.ConfigXtnHideDatabase
                .ToolTipText = Database.UI_ToolTipText
                .ImageIndex = ImgGeODin_16.DatabaseAdd
            End With
        End If
    End Sub

    '''<summary>Bestimmt, was als Datenbank hinzugefügt werden kann</summary>
    Private Sub ConMenDatabaseAdd_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ConMenDatabaseAdd.Opening
        ' The database entries are rebuilt every time the menu opens, so the list reflects the
        ' current DbsUsed flags.
        Dim ContextMenu As ContextMenuStrip = CType(sender, ContextMenuStrip)
        Dim tDatabases As List(Of GeODinDatabase)

        ContextMenu.SuspendLayout()
        '  ---------------------------------------------------------------------------------------------------------------------------------------------
        '   Aufbau der Datenbanken, die in die Karte eingefügt werden können. Als Kriterium gilt, dass die Datenbank noch nicht in der Karte ist!
        '  ---------------------------------------------------------------------------------------------------------------------------------------------

        '' --- Alle ToolStrip item mit Tag Database raus ---
        Dim ToRemove = New List(Of ToolStripItem)

        ' Items are gathered first and removed afterwards, because removing from Items while
        ' enumerating it would break the For Each. Only items tagged with a database go; the fixed
        ' entries stay.
        For Each item As ToolStripItem In ContextMenu.Items
            If TypeOf (item.Tag) Is GeODinDatabase Then
                ToRemove.Add(item)
            End If
        Next

        For Each item As ToolStripItem In ToRemove
            ContextMenu.Items.Remove(item)
        Next
        ToRemove = Nothing
        '' ---

        tDatabases = GeODinExtension.GetGeODinExtension().Databases.FindAll(Function(db As GeODinDatabase) (db.State And GeODinDatabase.EnumState.DbsUsed) <> GeODinDatabase.EnumState.DbsUsed)
        For Each Database As GeODinDatabase In tDatabases
            ConMenDatabaseAdd_AddItem(Database)
        Next Database

        ' The separator is shown only when at least one database entry follows it.
        ContextMenu.Items("TSItemDatabaseSep").Visible = (tDatabases.Count > 0)

        HelpProvider1.SetHelpNavigator(ConMenDatabaseAdd, HelpNavigator.TopicId)
        HelpProvider1.SetHelpKeyword(ConMenDatabaseAdd, "200")

        '  ---------------------------------------------------------------------------------------------------------------------------------------------
        ContextMenu.ResumeLayout()

    End Sub

    ''' <summary>
    ''' An empty string from the prompt means the dialog was cancelled or failed, and nothing is
    ''' added. Otherwise the new database, with an empty name and USR source, is added, marked used
    ''' and validated; the tree is rebuilt from the root before any validation warning is shown.
    ''' </summary>
    Private Sub TSMenDatabaseNew_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseNew.Click
        Dim sConnString As String
        Dim occuredEx As GoQueryUpdateException = Nothing
        Dim myDatabase As GeODinDatabase = Nothing

        sConnString = promptADOConnection()

        If sConnString <> String.Empty Then
            myDatabase = New GeODinDatabase("", sConnString, geodinDBSource.USR)

            If Not myDatabase Is Nothing Then
                m_extension.Databases.Add(myDatabase)
                myDatabase.setState(GeODinDatabase.EnumState.DbsUsed)
                Try
                    myDatabase.Validate()
                Catch exception As GoQueryUpdateException
                    occuredEx = exception
                End Try

                TVwDatabases_Refresh(0)
                If Not occuredEx Is Nothing Then
                    MsgBox(occuredEx.Message, vbOKOnly + vbExclamation + vbMsgBoxHelp, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' TVwDatabases.SelectedNode must be set here, since its text forms the dialog title.
    ''' </summary>
    Private Sub TSItemDatabaseAdd_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseAdd.Click
        Dim ofd As New Windows.Forms.OpenFileDialog
        Dim templats As ESRI.ArcGIS.Framework.ITemplates = gGeODin.Application.Templates
        Dim file As String
        Dim countNewDatabase As Integer

        ofd.Title = String.Format("{0} - {1}", TVwDatabases.SelectedNode.Text, TSItemDatabaseAdd.Text)
        ofd.RestoreDirectory = True
        ofd.Filter = gGeODin.GetResTerm("dlgOpenFile_DBFilter")
        ofd.FilterIndex = 1

        If (ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            ' The count is taken before the files are added, and the tree is rebuilt only when the
            ' collection size has changed afterwards.
            countNewDatabase = gGeODin.Databases.Count
            For Each file In ofd.FileNames
                gGeODin.Databases.AddFromFile(file, GeODinDatabase.EnumState.DbsUsed)
            Next
            If countNewDatabase <> gGeODin.Databases.Count Then
                TVwDatabases_Refresh(0)
            End If
        End If
        ofd.Dispose()

    End Sub

    ''' <summary>
    ''' Shared because it is attached with AddressOf in ConMenDatabaseAdd_AddItem. It finds its
    ''' window through the parent strip's Tag, marks the database used, adds its node, expands the
    ''' root, then selects and expands the new node.
    ''' </summary>
    Public Shared Sub TSMenDatabaseAdd_Click(sender As Object, e As EventArgs)
        Dim TSItem As System.Windows.Forms.ToolStripItem = CType(sender, System.Windows.Forms.ToolStripItem)
        Dim Database As GeODinDatabase
        Dim DW As GeODinDockableWindow
        Dim DBNode As System.Windows.Forms.TreeNode


        If TypeOf TSItem.Tag Is GeODinDatabase Then
            Database = CType(TSItem.Tag, GeODinDatabase)
            Database.setState(GeODinDatabase.EnumState.DbsUsed)
            DW = DirectCast(TSItem.GetCurrentParent.Tag, GeODinDockableWindow)
            DW.TVwDatabases_AddNode(CType(TSItem.Tag, GeODinDatabase))
            DBNode = DW.TVwDatabases.Nodes(dbsTNodeRoot)
            DBNode.Expand()
            For Each child As System.Windows.Forms.TreeNode In DBNode.Nodes
            Next
            DW.TVwDatabases.Select()
            ' Looks the node up by the database GUID, so it relies on TVwDatabases_AddNode keying
            ' the node that way.
            DW.TVwDatabases.SelectedNode = DBNode.Nodes.Item(Database.GUID)
            DW.TVwDatabases.SelectedNode.Expand()
        End If
    End Sub

    ''' <summary>
    ''' Shows the OLE DB Data Link dialog. An empty argument opens PromptNew; otherwise PromptEdit
    ''' is seeded with a connection holding the given string. Returns the resulting connection
    ''' string, or "" when the user cancels or an error is shown.
    ''' </summary>
    Private Function promptADOConnection(Optional ByVal aConnString As String = "") As String
        Dim DataLinks As New MSDASC.DataLinks
        Dim conObject As ADODB.Connection

        promptADOConnection = ""

        Try
            ' Setting hWnd makes the Data Link dialog owned by this control's window.
            DataLinks.hWnd = Me.Handle.ToInt32

            If aConnString = String.Empty Then
                conObject = DataLinks.PromptNew

                'Verbindungsobjekt erstellen und holen
                If Not conObject Is Nothing Then
                    promptADOConnection = conObject.ConnectionString
                End If
            Else
                ' kann neue Connection Info einsetzen
                Dim oldcon As New ADODB.Connection
                oldcon.ConnectionString = aConnString
                ' PromptEdit returns True only when the user confirms, and the edited string is
                ' then read back from the same connection object.
                If DataLinks.PromptEdit(CObj(oldcon)) Then
                    promptADOConnection = oldcon.ConnectionString
                End If
            End If

        Catch EX As Exception
            MsgBox(EX.ToString, MsgBoxStyle.Critical, "GeODin - promptADOConnection")
        End Try
    End Function

    Private Sub ConMenDatabase_Initialize()
        ConMenDatabase.ImageList = dbsTImgList
        ConMenDatabase.Items("TSItemDatabaseLyrUpdate").ImageIndex = ImgGeODin_16.QueryLyrUpdate
        ConMenDatabase.Items("TSItemDatabaseOpen").ImageIndex = ImgGeODin_16.GoDBCnnADO_Opened
        ConMenDatabase.Items("TSItemDatabaseClose").ImageIndex = ImgGeODin_16.GoDBCnnADO
        ConMenDatabase.Items("TSItemDatabaseCnnEdit").ImageIndex = ImgGeODin_16.CommonNew
        ConMenDatabase.Items("TSItemDatabaseCnnRename").ImageIndex = ImgGeODin_16.CommonRename
        ConMenDatabase.Items("TSItemDatabaseCnnRm").ImageIndex = ImgGeODin_16.CommonRemove
        ConMenDatabase.Items("TSItemDatabaseAppSelLoc").ImageIndex = ImgGeODin_16.GeODin
        ConMenDatabase.Items("TSItemDatabaseUpdate").ImageIndex = ImgGeODin_16.CommonUpdate
        TSItemDatabaseExtentUpdate.ImageIndex = ImgGeODin_16.QueryExtentCurrent
    End Sub

    ''' <summary>
    ''' Uses the node under the mouse pointer rather than the selected node, and stores its Name and
    ''' Tag on the menu for the Open and Close handlers.
    ''' </summary>
    Private Sub ConMenDatabase_Opening(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles ConMenDatabase.Opening
        Dim DBNode As TreeNode = TVwDatabases.GetNodeAt(TVwDatabases.PointToClient(Control.MousePosition))
        Dim myDatabase As GeODinDatabase

        ConMenDatabase.Name = DBNode.Name
        ConMenDatabase.Tag = DBNode.Tag
        myDatabase = CType(ConMenDatabase.Tag, GeODinDatabase)

        TSItemDatabaseLyrUpdate.Available = True
        TSItemDatabaseLyrSeparator.Available = TSItemDatabaseLyrUpdate.Available

        ' Rename starts enabled only when the source has the USR bit; the branches below may
        ' override this.
        TSItemDatabaseCnnRename.Enabled = (myDatabase.Source And geodinDBSource.USR) <> 0

        TSItemDatabaseUpdate.Enabled = True
        TSItemDatabaseProps.Enabled = Not myDatabase.ConfigXtnHideDatabase
        TSItemDatabaseCnnEdit.Available = True

        ' The first matching branch wins: hidden or failed, then open, then used, then none. For a
        ' hidden or failed database, the layer and extent updates are off and Open is offered
        ' instead of Close.
        If myDatabase.ConfigXtnHideDatabase OrElse (myDatabase.State And GeODinDatabase.EnumState.DbsFailure) Then
            TSItemDatabaseLyrUpdate.Enabled = False
            TSItemDatabaseExtentUpdate.Enabled = False

            TSItemDatabaseOpen.Available = True
            ' Open stays enabled when the database is hidden, or when its source lacks at least
            ' one bit of Lost.
            TSItemDatabaseOpen.Enabled = myDatabase.ConfigXtnHideDatabase OrElse ((myDatabase.Source And geodinDBSource.Lost) <> geodinDBSource.Lost)
            TSItemDatabaseClose.Available = Not TSItemDatabaseOpen.Available
            TSItemDatabaseClose.Enabled = TSItemDatabaseClose.Available

            TSItemDatabaseCnnEdit.Enabled = (myDatabase.Source And geodinDBSource.USR) <> 0
            TSItemDatabaseCnnRename.Enabled = (myDatabase.Source And geodinDBSource.USR) <> 0

            TSItemDatabaseAppSelLoc.Enabled = False

        ElseIf (myDatabase.State And GeODinDatabase.EnumState.DbsOpen) Then
            ' --- Beachten ob die Datenbank vom GeODin Administrator freigeschaltet ist
            TSItemDatabaseLyrUpdate.Enabled = myDatabase.Queries.findQryWihtFClasses.Count > 0
            ' The extent update needs the layer update enabled, a query-extent map and at least
            ' one query on the current extent; AndAlso skips GetQueryExtentMap when the first test
            ' already fails.
            TSItemDatabaseExtentUpdate.Enabled = TSItemDatabaseLyrUpdate.Enabled AndAlso m_extension.GetQueryExtentMap(False) IsNot Nothing AndAlso
                    myDatabase.Queries.findQryWihtCurrentExtent.Count > 0

            ' An open database offers Close instead of Open, and its connection can be neither
            ' edited nor renamed while open.
            TSItemDatabaseOpen.Available = False
            TSItemDatabaseOpen.Enabled = TSItemDatabaseOpen.Available
            TSItemDatabaseClose.Available = Not TSItemDatabaseOpen.Available
            TSItemDatabaseClose.Enabled = TSItemDatabaseClose.Available

            TSItemDatabaseCnnEdit.Enabled = False
            TSItemDatabaseCnnRename.Enabled = False

            ' Enabled only when the source lacks at least one USR bit, so it is off for
            ' user-created connections.
            TSItemDatabaseAppSelLoc.Enabled = (myDatabase.Source And geodinDBSource.USR) <> geodinDBSource.USR

        ElseIf (myDatabase.State And GeODinDatabase.EnumState.DbsUsed) Then

            ' --- Beachten ob die Datenbank vom GeODin Administrator freigeschaltet ist
            TSItemDatabaseLyrUpdate.Enabled = myDatabase.Queries.findQryWihtFClasses.Count > 0
            TSItemDatabaseExtentUpdate.Enabled = TSItemDatabaseLyrUpdate.Enabled AndAlso m_extension.GetQueryExtentMap(False) IsNot Nothing AndAlso
                    myDatabase.Queries.findQryWihtCurrentExtent.Count > 0
            ' A used but not open database offers Open; its connection stays editable for USR
            ' sources, and Update depends on Enable.
            TSItemDatabaseOpen.Available = True
            TSItemDatabaseOpen.Enabled = TSItemDatabaseOpen.Available
            TSItemDatabaseClose.Available = Not TSItemDatabaseOpen.Available

            TSItemDatabaseCnnEdit.Enabled = (myDatabase.Source And geodinDBSource.USR) <> 0
            TSItemDatabaseCnnRename.Enabled = (myDatabase.Source And geodinDBSource.USR) <> 0

            TSItemDatabaseUpdate.Enabled = myDatabase.Enable

            TSItemDatabaseAppSelLoc.Enabled = (myDatabase.Source And geodinDBSource.USR) <> geodinDBSource.USR

        Else
            ' For a database that is neither failed, open nor used, the update, connection edit
            ' and open/close entries are all withdrawn.
            TSItemDatabaseLyrUpdate.Enabled = False
            TSItemDatabaseExtentUpdate.Enabled = False

            TSItemDatabaseCnnEdit.Available = False

            TSItemDatabaseOpen.Available = False
            TSItemDatabaseClose.Available = False

            TSItemDatabaseAppSelLoc.Enabled = False

        End If
    End Sub


    ''' <summary>
    ''' Removes the selected database after confirmation. The message lists its queries flagged
    ''' atMXD, and adds the layer notice only when a query's feature class exists.
    ''' </summary>
    Private Sub TSItemDatabaseCnnRm_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseCnnRm.Click
        Dim mxDoc As IMxDocument = gGeODin.Application.Document

        Try
            Dim myDatabase As GeODinDatabase
            Dim lyr_deleted As Boolean
            myDatabase = CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase)

            ' --- Check ---
            Dim queryList As String = ""

            Dim caption As String = TSItemQueryRmAll.Text
            Dim buttons As MessageBoxButtons = MessageBoxButtons.OKCancel

            ' {0} is the line break, {1} the still empty list and {2} the database name.
            queryList = String.Format(gGeODin.GetResTerm("dlgMessRemove_DBCnn"), vbCrLf, queryList, myDatabase.Name)

            Dim qrys As List(Of GeODinQuery) = myDatabase.Queries.FindAll(Function(qry As GeODinQuery) qry.State(GeODinQuery.EnumState.atMXD))

            If qrys.Count > 0 Then
                ' The singular or plural template wraps the text so far, with the line break as
                ' {0}.
                queryList = String.Format(gGeODin.GetResTerm(IIf(qrys.Count = 1, "dlgMessRemove_Query_1", "dlgMessRemove_Query_N")), vbCrLf, queryList)

                ' --- Aufbau der Queries, die gelöscht werden ---
                For Each qry As GeODinQuery In qrys
                    queryList = String.Format("{1}{0} •  »{2}«", vbCrLf, queryList, qry.Name)
                Next
            End If

            ' --- Neue Abfrage um zu entscheiden ob das "Frage" aufgerufen wird ---
            lyr_deleted = myDatabase.Queries.FindAll(Function(qry As GeODinQuery) qry.State(GeODinQuery.EnumState.FClassExists)).Count > 0
            If lyr_deleted Then queryList = String.Format(gGeODin.GetResTerm("dlgMessRemove_Layers"), vbCrLf, queryList)

            ' --- Frage beantworten lassen ---
            If (MessageBox.Show(Me, queryList, caption, buttons, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.OK) Then
                myDatabase.Remove()

                ' Wenn eine Abfrage gelöscht wurde
                If lyr_deleted Then
                    mxDoc.UpdateContents()
                End If


                TVwDatabases_UpdateNode(myDatabase)
            End If
        Catch ex As Exception
            gGeODin.Log.Critical("Unerwarteter Fehler in TSItemDatabaseCnnRm_Click", ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "GeODin - TSItemDatabaseCnnRm_Click")
        End Try

    End Sub

    ''' <summary>
    ''' Opens the Data Link dialog on the selected database's current connection. An empty result
    ''' means nothing changed; otherwise the new string is stored and validated, and the node is
    ''' updated.
    ''' </summary>
    Private Sub TSItemDatabaseCnnEdit_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseCnnEdit.Click
        Dim myDatabase As GeODinDatabase
        Dim sConnString As String = ""
        Dim occuredEx As GoQueryUpdateException = Nothing

        Try
            myDatabase = CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase)

            sConnString = promptADOConnection(myDatabase.ADOConnection)

            If sConnString <> "" Then
                myDatabase.ADOConnection = sConnString
                Try
                    myDatabase.Validate()
                Catch exception As GoQueryUpdateException
                    occuredEx = exception
                End Try

                TVwDatabases_UpdateNode(myDatabase)
            End If
        Catch ex As Exception
            gGeODin.Log.Critical("Unerwarteter Fehler in TSItemDatabaseCnnEdit_Click", ex.Message, ex.StackTrace)
        Finally
            ' Runs even when an unexpected exception was logged, so the table of contents and
            ' active view are refreshed whenever a new connection string was accepted.
            If sConnString <> "" Then
                CType(gGeODin.Application.Document, IMxDocument).UpdateContents()
                CType(gGeODin.Application.Document, IMxDocument).ActiveView.Refresh()
            End If
        End Try

        ' Shown only after the Finally block, so the warning appears over the refreshed map.
        If Not occuredEx Is Nothing Then
            MsgBox(occuredEx.Message, vbOKOnly + vbExclamation + vbMsgBoxHelp, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        End If

    End Sub

    Private Sub TSItemDatabaseCnnRename_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseCnnRename.Click
        Dim myDatabase As GeODinDatabase
        'Aktivieren des Editmodus im Baum


        Try
            ' CType throws when the Tag is not a GeODinDatabase, and the Catch then leaves
            ' LabelEdit off, so only database nodes enter edit mode.
            myDatabase = CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase)

            'Bring den Node auf den Editmodus
            TVwDatabases.LabelEdit = True
            TVwDatabases.SelectedNode.BeginEdit()

        Catch ex As Exception
            TVwDatabases.LabelEdit = False
        End Try

    End Sub

    Private Sub TSItemDatabaseOpen_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseOpen.Click
        Dim myDatabase As GeODinDatabase
        Dim occuredEx As GoQueryUpdateException = Nothing

        ' Reads the database stored by ConMenDatabase_Opening, i.e. the node under the pointer
        ' when the menu opened.
        myDatabase = CType(ConMenDatabase.Tag, GeODinDatabase)

        If Not myDatabase.Enable Then
            gGeODin.DockWin.showMsgBox(myDatabase.Name & " hat keine Datenbankverbindung", "GeODinXtn - Test")
            Return
        End If

        telvirixCommon.SetMouseCursor(Nothing)

        ' DbsOpen is set before validation, and the node is expanded below only if the flag is
        ' still set afterwards.
        myDatabase.setState(GeODinDatabase.EnumState.DbsOpen)
        Try
            myDatabase.Validate()
        Catch exception As GoQueryUpdateException
            occuredEx = exception
        End Try

        TVwDatabases_UpdateNode(myDatabase)

        If (myDatabase.State And GeODinDatabase.EnumState.DbsOpen) <> 0 Then
            TVwDatabases.Nodes(dbsTNodeRoot).Nodes(myDatabase.GUID).Expand()
        End If

        If Not occuredEx Is Nothing Then
            MsgBox(occuredEx.Message, vbOKOnly + vbExclamation + vbMsgBoxHelp, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        End If

    End Sub

    ''' <summary>
    ''' Clears only DbsOpen; DbsUsed remains, so unless DbsFailure is set, the next menu opening
    ''' takes the used branch and offers Open again.
    ''' </summary>
    Private Sub TSItemDatabaseClose_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseClose.Click
        Dim myDatabase As GeODinDatabase
        myDatabase = CType(ConMenDatabase.Tag, GeODinDatabase)
        myDatabase.resetState(GeODinDatabase.EnumState.DbsOpen)
        TVwDatabases_UpdateNode(myDatabase)

    End Sub
#End Region

#End Region
End Class
