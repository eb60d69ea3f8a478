' Handles the two context menus of the databases tree in an ArcMap dockable window: one for
' database connection nodes and one for project nodes. Each Opening handler reads the
' GeODinDatabase or GeODinProject stored in a node's Tag and shows or enables menu items from that
' object's state flags and source bits. The Click handlers take the same object, either from the
' menu's Tag or from the tree's selected node. They open, close, edit, validate, refresh or remove
' it, then redraw the tree through TVwDatabases_UpdateNode or TVwDatabases_UpdateQryTree and
' refresh the map. Errors from query updates are collected and shown only after the view has been
' refreshed. Option Compare Text makes the string comparisons in this file case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.ComponentModel

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.DataSourcesFile
Imports ACSDBW = ActiveDatabaseSoftware.ActiveQueryBuilder.View.DatabaseSchemaView
Imports oXModul=Drametix.GeODinXtn_Utility.Strings

Imports MSDASC = MSDASC
Imports ADODB  = ADODB

<Guid("0dddcd61-3690-4517-a197-7511b3d61ac5"), _
ClassInterface(ClassInterfaceType.None), ComClass("0dddcd61-3690-4517-a197-7511b3d61ac5", "0df51258-4820-4331-a356-8954d88d2640", "f7ae1526-c7af-4ad7-8778-9decd13d13a9"), _
ProgId("ArcMapClassGeODin.GeODinDockableWindow")> _
Partial Public Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl
    Implements IDockableWindowDef
    Implements IDockableWindowImageDef
    Implements IXtnExplorer

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Aufruf des Dialogs zur Bearbeitung einer ADO Datenbankverbindung
    ''' </summary>
    ''' <param name="aConnString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function promptADOConnection(Optional ByVal aConnString As String = "") As String
        ' Returns the new or edited ADO connection string. It returns an empty string when the
        ' user cancels, when the dialog yields no connection, or when an error occurs inside the
        ' Try.
        Dim connClass As System.Guid
        Dim objADOConn As ADODB.Connection
        Dim objMsDaSc As MSDASC.DataLinks
        '
        connClass = New System.Guid("2206CDB2-19C1-11D1-89E0-00C04FD7A829")
        ' Creates the COM class for this CLSID and casts it to MSDASC.DataLinks. This runs before
        ' the Try, so a failure here reaches the caller instead of the message box below.
        objMsDaSc = CType(System.Activator.CreateInstance(Marshal.GetTypeFromCLSID(connClass)), MSDASC.DataLinks)
        ' The result is preset to empty, so every early exit and every cancelled dialog returns an
        ' empty string.
        promptADOConnection = ""
        Try
            ' Makes this control the owner window of the data link dialog. The handle is narrowed
            ' to 32 bits for the COM property.
            objMsDaSc.hWnd = Me.Handle.ToInt32
            ' An empty argument opens a blank dialog for a new connection. Any other value opens
            ' the editor prefilled with that string.
            If aConnString = String.Empty Then
                objADOConn = objMsDaSc.PromptNew
                ' PromptNew returns Nothing when the user cancels. The function then leaves with
                ' the empty result.
                If objADOConn Is Nothing Then Exit Function
                promptADOConnection = objADOConn.ConnectionString
            Else
                connClass = New System.Guid("00000514-0000-0010-8000-00AA006D2EA4")
                ' A separate COM object, cast to ADODB.Connection, carries the current string so
                ' PromptEdit can show and change it.
                objADOConn = CType(System.Activator.CreateInstance(Marshal.GetTypeFromCLSID(connClass)), ADODB.Connection)
                objADOConn.ConnectionString = aConnString
                ' PromptEdit returns True only when the user confirms. Otherwise the result stays
                ' empty and the caller keeps the old string.
                If objMsDaSc.PromptEdit(objADOConn) Then
                    promptADOConnection = objADOConn.ConnectionString
                End If
            End If
        Catch ex As Exception
            ' Shows the full exception text, including the stack trace, and returns the empty
            ' result.
            MsgBox(ex.ToString, vbOKOnly + vbCritical, "GeODin - promptADOConnection")
        End Try
    End Function 'promptADOConnection()

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Initialisierung Kontextmenü Datenbankverbindung
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ConMenDatabase_Initialize()

        'Imags von die Kontextmenü
        Me.ConMenDatabase.ImageList = dbsTImgList
        ' Each item is looked up by its designer name and given a picture from dbsTImgList by
        ' index. Renaming an item makes Items(...) return Nothing, and this line then throws.
        Me.ConMenDatabase.Items("TSItemDatabaseLyrUpdate").ImageIndex = 43
        Me.ConMenDatabase.Items("TSItemDatabaseOpen").ImageIndex = 11
        Me.ConMenDatabase.Items("TSItemDatabaseClose").ImageIndex = 8
        Me.ConMenDatabase.Items("TSItemDatabaseCnnEdit").ImageIndex = 0
        Me.ConMenDatabase.Items("TSItemDatabaseCnnRename").ImageIndex = 5
        Me.ConMenDatabase.Items("TSItemDatabaseCnnRm").ImageIndex = 4
        Me.ConMenDatabase.Items("TSItemDatabaseAppSelLoc").ImageIndex = 16
        Me.ConMenDatabase.Items("TSItemDatabaseUpdate").ImageIndex = 3
        ' This item is reached through its field rather than through the Items collection.
        Me.TSItemDatabaseExtentUpdate.ImageIndex = 45

    End Sub 'ConMenDatabase_Initialize

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Initialisierung Kontextmenü Datenbankverbindung
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ConMenDatabase_Opening(ByVal sender As Object, _
                                       ByVal e As System.ComponentModel.CancelEventArgs)
        Dim aDbs As GeODinDatabase
        Dim aNode As TreeNode

        ' Takes the node under the mouse pointer, converted to tree client coordinates, so the
        ' menu acts on the clicked node even if another node is selected.
        aNode = Me.TVwDatabases.GetNodeAt(Me.TVwDatabases.PointToClient(Control.MousePosition))
        ' The node's name and Tag are copied onto the menu. The Open, Close, CnnEdit and CnnRm
        ' handlers read the database from ConMenDatabase.Tag, not from the selected node.
        ConMenDatabase.Name = aNode.Name
        ConMenDatabase.Tag = aNode.Tag
        ' Assumes that every node which opens this menu carries a GeODinDatabase in its Tag.
        aDbs = CType(ConMenDatabase.Tag, GeODinDatabase)

        '  Teile des Menüs auf sichtbar setzen
        TSItemDatabaseLyrUpdate.Available = True
        ' The separator is shown or hidden together with the layer update item.
        TSItemDatabaseLyrSeparator.Available = TSItemDatabaseLyrUpdate.Available
        ' This item is made available again on every opening, because the last branch below hides
        ' it.
        TSItemDatabaseCnnEdit.Available = True

        ' Verbindung editierbaar
        TSItemDatabaseCnnRename.Enabled = ((CLng(aDbs.Source) And geodinDBSource.USR) <> 0)

        ' Update Verbindung
        TSItemDatabaseUpdate.Enabled = True

        ' The properties item is disabled for databases flagged ConfigXtnHideDatabase.
        TSItemDatabaseProps.Enabled = Not aDbs.ConfigXtnHideDatabase

        ' The branches are checked in priority order: hidden or failed first, then DbsOpen, then
        ' DbsUsed. A database with both DbsFailure and DbsOpen set therefore takes this first
        ' branch.
        If (aDbs.ConfigXtnHideDatabase OrElse _
            ((aDbs.State And GeODinDatabase.EnumState.DbsFailure) <> 0)) Then

            ' Layer abaktualisieren
            TSItemDatabaseLyrUpdate.Enabled = False

            'Datenbank kann nicht verwandt werden.
            TSItemDatabaseExtentUpdate.Enabled = False

            ' In a failed or hidden state, Open is always offered and Close is always hidden.
            TSItemDatabaseOpen.Available = True
            ' Open is enabled unless the database is not hidden and its Source has all Lost bits
            ' set. For example, a hidden database gives Not (False AndAlso ...), which is True, so
            ' Open stays enabled.
            TSItemDatabaseOpen.Enabled = _
                Not (Not aDbs.ConfigXtnHideDatabase AndAlso ((CLng(aDbs.Source) And geodinDBSource.Lost) = geodinDBSource.Lost))

            ' Open is available here, so Close ends up both hidden and disabled.
            TSItemDatabaseClose.Available = Not TSItemDatabaseOpen.Available
            TSItemDatabaseClose.Enabled = TSItemDatabaseClose.Available

            ' Editing and renaming the connection require the USR bit in Source.
            TSItemDatabaseCnnEdit.Enabled = ((CLng(aDbs.Source) And geodinDBSource.USR) <> 0)
            TSItemDatabaseCnnRename.Enabled = ((CLng(aDbs.Source) And geodinDBSource.USR) <> 0)

            ' Selecting the location through the application is never offered for a failed or
            ' hidden database.
            TSItemDatabaseAppSelLoc.Enabled = False

        ElseIf (aDbs.State And GeODinDatabase.EnumState.DbsOpen) <> 0 Then

            ' Enablen des Layers abaktualisieren
            TSItemDatabaseLyrUpdate.Enabled = (aDbs.Queries.findQryWihtFClasses.Count > 0)

            ' Ausdehnung des Layers abaktualisieren
            TSItemDatabaseExtentUpdate.Enabled = (TSItemDatabaseLyrUpdate.Enabled AndAlso _
                                                  (Not m_extension.GetQueryExtentMap(False) Is Nothing) AndAlso _
                                                  (aDbs.Queries.findQryWihtCurrentExtent.Count > 0))

            ' An open database offers Close instead of Open. Layer update needs at least one query
            ' with a feature class. Extent update also needs an existing query extent map (looked
            ' up with False here, while the click handler passes True) and a query that uses the
            ' current extent.
            TSItemDatabaseOpen.Available = False
            TSItemDatabaseOpen.Enabled = TSItemDatabaseOpen.Available

            TSItemDatabaseClose.Available = Not TSItemDatabaseOpen.Available
            TSItemDatabaseClose.Enabled = TSItemDatabaseClose.Available

            ' The connection cannot be edited or renamed while the database is open.
            TSItemDatabaseCnnEdit.Enabled = False
            TSItemDatabaseCnnRename.Enabled = False

            ' The application location item is enabled only when Source does not have all USR bits
            ' set, so user-defined connections never get it.
            TSItemDatabaseAppSelLoc.Enabled = Not ((CLng(aDbs.Source) And geodinDBSource.USR) = geodinDBSource.USR)
        ElseIf (aDbs.State And GeODinDatabase.EnumState.DbsUsed) <> 0 Then

            ' Enablen des Layers abaktualisieren
            TSItemDatabaseLyrUpdate.Enabled = (aDbs.Queries.findQryWihtFClasses.Count > 0)

            ' Ausdehnung des Layers abaktualisieren
            TSItemDatabaseExtentUpdate.Enabled = (TSItemDatabaseLyrUpdate.Enabled AndAlso _
                                                  (Not m_extension.GetQueryExtentMap(False) Is Nothing) AndAlso _
                                                  (aDbs.Queries.findQryWihtCurrentExtent.Count > 0))

            ' A used but not open database offers Open. Close is hidden, and its Enabled value is
            ' left as it was.
            TSItemDatabaseOpen.Available = True
            TSItemDatabaseOpen.Enabled = TSItemDatabaseOpen.Available

            TSItemDatabaseClose.Available = Not TSItemDatabaseOpen.Available

            ' Edit and rename again depend on the USR bit, as in the failure branch.
            TSItemDatabaseCnnEdit.Enabled = ((CLng(aDbs.Source) And geodinDBSource.USR) <> 0)

            TSItemDatabaseCnnRename.Enabled = ((CLng(aDbs.Source) And geodinDBSource.USR) <> 0)

            ' Only in this branch does the refresh item follow aDbs.Enable. In the other branches
            ' it stays enabled from the start of the handler.
            TSItemDatabaseUpdate.Enabled = aDbs.Enable

            TSItemDatabaseAppSelLoc.Enabled = Not ((CLng(aDbs.Source) And geodinDBSource.USR) = geodinDBSource.USR)
        Else
            ' With none of the handled flags set, both layer items are disabled and the edit, open
            ' and close items are hidden.
            TSItemDatabaseLyrUpdate.Enabled = False
            TSItemDatabaseExtentUpdate.Enabled = False
            ' Available set to False hides the item for this opening only. It is made
            ' available again at the start of each opening of this menu.
            TSItemDatabaseCnnEdit.Available = False
            TSItemDatabaseOpen.Available = False
            TSItemDatabaseClose.Available = False
            ' This item stays visible but disabled.
            TSItemDatabaseAppSelLoc.Enabled = False
        End If

    End Sub 'ConMenDatabase_Opening
    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Handler für TSItemDatabaseCnnRm
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub TSItemDatabaseCnnRm_Click(ByVal sender As System.Object, _
                                             ByVal e As System.EventArgs)
        ' Taken outside the Try. It is used after removal to update the table of contents when
        ' layers were removed.
        Dim mxDoc As IMxDocument = GeODinModule.gGeODin.Application.Document
        Dim aDbs As GeODinDatabase
        Dim blnIndex As Boolean
        Dim aqry As GeODinQuery
        Dim lstrNodetext As String = ""
        ' The dialog caption comes from the text of the query "remove all" item, not from this
        ' item.
        Dim lstrCaption As String = TSItemQueryRmAll.Text
        ' Together with Button2 as the default button below, pressing Enter cancels the removal.
        Dim btn As MessageBoxButtons = MessageBoxButtons.OKCancel

        Try
            ' The database comes from the menu Tag that ConMenDatabase_Opening set.
            aDbs = CType(ConMenDatabase.Tag, GeODinDatabase)

            'Datenbank "{0}" löschen
            lstrNodetext = String.Format(GeODinModule.gGeODin.GetResTerm("dlgMessRemove_DBCnn"), _
                                         vbCrLf, lstrNodetext, aDbs.Name)

            ' Collects the queries that own a feature class, so their names can be listed in the
            ' warning.
            Dim qryCol As List(Of GeODinQuery)
            qryCol = aDbs.Queries.FindAll(Function(qry) qry.hasFClass = True)

            'Die Datenbank enthält {0} mit GeODin Layer.
            If qryCol.Count > 0 Then
                ' Picks the singular or plural resource text by count. Each template receives
                ' vbCrLf as {0} and the text so far as {1}.
                lstrNodetext = String.Format( _
                                        GeODinModule.gGeODin.GetResTerm(IIf(qryCol.Count = 1, "dlgMessRemove_Query_1", "dlgMessRemove_Query_N")), _
                                        vbCrLf, lstrNodetext)
                For Each aqry In qryCol
                    ' Appends one bullet line per query after the existing text. For queries "A"
                    ' and "B" this adds a line break, " •  »A«", a line break and " •  »B«".
                    lstrNodetext = String.Format("{1}{0} •  »{2}«", vbCrLf, lstrNodetext, aqry.Name)
                Next

            End If

            ' Uses the same filter as qryCol, so blnIndex is True exactly when that list is
            ' non-empty. It adds the warning that the layers will be deleted.
            blnIndex = (0 < aDbs.Queries.FindAll(Function(qry) qry.hasFClass = True).Count)
            If blnIndex Then
                'Alle darin enthaltenen Datenebenen werden gelöscht.
                lstrNodetext = String.Format(GeODinModule.gGeODin.GetResTerm("dlgMessRemove_Layers"), _
                                         vbCrLf, lstrNodetext)
            End If
            ' Nothing is removed unless the user explicitly presses OK.
            If MessageBox.Show(Me, lstrNodetext, lstrCaption, btn, _
                               MessageBoxIcon.Exclamation, _
                               MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.OK Then
                ' The document contents are updated only when layers existed. The tree node is
                ' redrawn in every case after removal.
                aDbs.Remove()
                If blnIndex Then mxDoc.UpdateContents()
                ' TUpdate
                TVwDatabases_UpdateNode(aDbs)
            End If

        Catch ex As System.Exception
            ' Only the message is shown, not the stack trace.
            MsgBox(ex.Message, vbOKOnly + vbCritical, "GeODin - TSItemDatabaseCnnRm_Click")
        End Try

    End Sub 'TSItemDatabaseCnnRm_Click

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Handler für TSItemDatabaseCnnEdit
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TSItemDatabaseCnnEdit_Click(ByVal sender As System.Object, _
                                            ByVal e As System.EventArgs)
        Dim aDbs As GeODinDatabase
        Dim aOSCnn As String = ""
        ' Holds a validation error so it can be shown after the view has been refreshed.
        Dim QueryError As GoQueryUpdateException = Nothing

        Try
            ' Datbasennode
            aDbs = CType(ConMenDatabase.Tag, GeODinDatabase)

            ' The dialog opens with the database's current connection string. An empty result
            ' means cancel or failure, and nothing is changed.
            aOSCnn = promptADOConnection(aDbs.ADOConnection)

            ' Enablen des Layers abaktualisieren
            If (aOSCnn <> "") Then
                ' The new string is assigned before Validate, so validation runs against the
                ' edited connection.
                aDbs.ADOConnection = aOSCnn
                Try
                    ' Only GoQueryUpdateException is caught here. The tree node is still redrawn,
                    ' and the message is kept for later.
                    aDbs.Validate()
                Catch ex As GoQueryUpdateException
                    QueryError = ex
                End Try

                ' TUpdate
                TVwDatabases_UpdateNode(aDbs)
            End If
        Catch ex As System.Exception
            ' Any other error is written to the log as critical, with its message and stack trace.
            ' No dialog is shown.
            GeODinModule.gGeODin.Log.Critical("Unerwarteter Fehler in TSItemDatabaseCnnEdit_Click", {ex.Message, ex.StackTrace})
        Finally
            ' In Finally, the contents and the active view are refreshed whenever a new string was
            ' chosen, even if validation or the tree update threw.
            If aOSCnn <> "" Then
                CType(GeODinModule.gGeODin.Application.Document, IMxDocument).UpdateContents()
                ' Anzeigeschichten Refresh
                CType(GeODinModule.gGeODin.Application.Document, IMxDocument).ActiveView.Refresh()
            End If
        End Try

        If QueryError IsNot Nothing Then 'Zeige Meldung erst nach dem Aktualisieren der Ansicht
            ' vbMsgBoxHelp adds a Help button. The title is read from the resource key.
            MsgBox(QueryError.Message, vbExclamation + vbMsgBoxHelp, GeODinModule.gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        End If
    End Sub 'TSItemDatabaseCnnEdit_Click

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Ändert die DatenbankNamen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TSItemDatabaseCnnRename_Click(ByVal sender As System.Object, _
                                            ByVal e As System.EventArgs)
        Dim aDbs As GeODinDatabase

        Try
            ' Reads the database from the selected node, not from the menu Tag. Any failure goes
            ' to the Catch, which leaves label editing switched off.
            aDbs = CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase)
            ' TreeView requires LabelEdit to be True before TreeNode.BeginEdit, otherwise
            ' BeginEdit throws.
            Me.TVwDatabases.LabelEdit = True
            Me.TVwDatabases.SelectedNode.BeginEdit()
        Catch ex As System.Exception
            Me.TVwDatabases.LabelEdit = False
        End Try
    End Sub 'TSItemDatabaseCnnRename_Click

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Handler für TsItemDatabaseOpen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TSItemDatabaseOpen_Click(ByVal sender As System.Object, _
                                    ByVal e As System.EventArgs)
        Dim aDbs As GeODinDatabase
        Dim aNode, aRoot As TreeNode
        Dim CursorState As Object
        Dim QueryError As GoQueryUpdateException = Nothing

        ' Access the database
        aDbs = CType(ConMenDatabase.Tag, GeODinDatabase)

        ' A database without a connection gets a message and leaves its state untouched.
        If Not (aDbs.Enable) Then
            GeODinModule.gGeODin.DockWin.showMsgBox(aDbs.Name & " hat keine Datenbankverbindung", "GeODinXtn - Test")
            Exit Sub
        End If

        ' Cursorstaus für Sanduhr merken
        CursorState = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

        ' Enablen des Layers aktualisieren
        aDbs.setState(GeODinDatabase.EnumState.DbsOpen)

        ' TUpdate
        Try
            ' Validate runs after DbsOpen is set. A GoQueryUpdateException is kept, and any other
            ' exception leaves the handler.
            aDbs.Validate()
        Catch ex As GoQueryUpdateException
            QueryError = ex
        End Try

        ' The node is redrawn whether or not validation failed.
        TVwDatabases_UpdateNode(aDbs)

        ' Treeview
        If aDbs.State And GeODinDatabase.EnumState.DbsOpen Then
            ' Finds the node by the root key and then by the database GUID. The flag is checked
            ' again after Validate, so the node is expanded only if DbsOpen is still set.
            aRoot = TVwDatabases.Nodes(dbsTNodeRoot)
            aNode = aRoot.Nodes(aDbs.GUID)
            ' Be sure node is visible.
            aNode.Expand()
        End If

        ' Drops the reference returned by SetMouseCursor.
        CursorState = Nothing


        If QueryError IsNot Nothing Then 'Zeige Meldung erst nach dem Refresh des Layers
            MsgBox(QueryError.Message, vbExclamation + vbMsgBoxHelp, GeODinModule.gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
        End If

    End Sub 'TsItemDatabaseOpen_Click

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Handler für TSItemDatabaseClose
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TSItemDatabaseClose_Click(ByVal sender As System.Object, _
                                          ByVal e As System.EventArgs)
        Dim aDbs As GeODinDatabase

        ' Uses the database stored by ConMenDatabase_Opening.
        aDbs = CType(ConMenDatabase.Tag, GeODinDatabase)
        ' Clears only DbsOpen. If DbsUsed is still set, the next menu opening takes the "used"
        ' branch.
        aDbs.resetState(GeODinDatabase.EnumState.DbsOpen)
        '
        TVwDatabases_UpdateNode(aDbs)
    End Sub 'TSItemDatabaseClose_Click

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Aktallisierung aller Feature Layer einer Datenbankverbindung auf Grund Ihrer Abfrage.
    ''' 
    ''' 1. Action Key Value != "GeODinQryFC" und 2. es muss ein Class handle vorliegen.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TSItemDatabaseLyrUpdate_Click(ByVal sender As System.Object, _
                                              ByVal e As System.EventArgs)
        ' Works on the selected node's database. Any exception in this handler is caught and
        ' discarded without a message.
        Dim aDbs As GeODinDatabase
        Dim aQuery As GeODinQuery
        ' Starts as None, so the update runs without asking when no COM query owns a feature
        ' class.
        Dim dlgResult As DialogResult = DialogResult.None
        Dim FGProcessHwnd As IntPtr = IntPtr.Zero

        Try
            ' Datbasennode
            aDbs = CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase)

            ' Asks for confirmation only when a COM query with a feature class exists.
            If aDbs.ExistsComQryWithFClass Then
                'Aktualisierung durchführen?
                dlgResult = UI.Common.IsComQueryUpdatable(aDbs, GeODinModule.gGeODin.getResCaption(sender))
                ' On OK, the current foreground window is saved and GeODin is brought to the
                ' front. The saved window is restored after the loop.
                If (dlgResult = DialogResult.OK) Then
                    FGProcessHwnd = Drametix.GeODinXtn.GeODinClass.GetForegroundWindow()
                    Drametix.GeODinXtn.GeODinClass.GeODinToTop() 'Bring GeODin to Top (Lizenzdialog on Top of GeODin)
                End If
            End If

            ' Only Abort skips the update. None, OK and any other result let it run.
            If (dlgResult <> DialogResult.Abort) Then

                Dim CursorState = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)
                Dim Exceptions As String = ""

                ' Enablen des Layers aktualisieren
                For Each aQuery In aDbs.Queries.findQryWihtFClasses
                    ' Each query is updated in its own Try, so a failing query does not stop
                    ' the rest. The messages of all failures are collected.
                    Try
                        ' Every query that owns a feature class is updated, with the argument
                        ' False.
                        aQuery.FClassUpdate(False)
                    Catch ex As GoQueryUpdateException
                        ' Both catch branches append the same way. Failures "E1" and "E2" give a
                        ' line break, "E1", a line break and "E2", so the text begins with a line
                        ' break.
                        Exceptions = String.Format("{0}{1}{2}", Exceptions, vbCrLf, ex.Message)
                    Catch ex As System.Exception
                        Exceptions = String.Format("{0}{1}{2}", Exceptions, vbCrLf, ex.Message)
                    End Try
                Next

                ' If the dialog did not return OK, the handle is still IntPtr.Zero and is passed
                ' on unchanged.
                Drametix.GeODinXtn.GeODinClass.SetForegroundWindow(FGProcessHwnd)
                CursorState = Nothing

                ' The map is refreshed before the collected errors are shown.
                MxRefresh()

                ' The collected text is passed on even when no query failed, in which case it is
                ' empty.
                UI.Common.showExceptionMsgBox(Exceptions, GeODinModule.gGeODin.getResCaption(sender))

            End If
        Catch ex As System.Exception

        End Try
    End Sub 'TSItemDatabaseLyrUpdate_Click

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Aktallisierung aller Feature Layer einer Datenbankverbindung auf Grund Ihrer Abfrage.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TSItemDatabaseExtentUpdate_Click(ByVal sender As System.Object, _
                                                 ByVal e As System.EventArgs)
        ' Declared outside the Try so the loop can keep adding to it.
        Dim Exceptions As String = ""

        Try
            Dim aDbs As GeODinDatabase
            Dim aQuery As GeODinQuery
            Dim aMap As IMap

            aMap = m_extension.GetQueryExtentMap(True) 'Get or Create a map with current View-Extent
            ' When no extent map is returned, the click does nothing.
            If (Not aMap Is Nothing) Then
                ' Reads the database from the selected node, not from the menu Tag.
                aDbs = CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase)

                Dim CursorState = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)

                ' Enablen des Layers aktualisieren
                For Each aQuery In aDbs.Queries.findQryWihtCurrentExtent
                    Try
                        ' Sets each query that uses the current extent to the extent of aMap, with
                        ' extent type NotSpecified.
                        aQuery.SetQueryExtent(aMap, oXModul.geodinQueryExtentType.NotSpecified)
                    Catch ex As GoQueryUpdateException
                        Exceptions = String.Format("{0}{1}{2}", Exceptions, vbCrLf, ex.Message)
                    Catch ex As System.Exception
                        Exceptions = String.Format("{0}{1}{2}", Exceptions, vbCrLf, ex.Message)
                    End Try
                Next
                ' The map is refreshed before any errors are shown.
                MxRefresh()

                If Not String.IsNullOrEmpty(Exceptions) Then 'Zeige die kumulierten Meldungen erst nach dem Aktualisieren der Ansicht
                    MsgBox(Exceptions, vbExclamation + vbMsgBoxHelp, GeODinModule.gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
                End If

            End If
        Catch ex As System.Exception

        End Try
    End Sub 'TSItemDatabaseExtentUpdate_Click


    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Handler für TSItemDatabaseUpdate
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TSItemDatabaseUpdate_Click(ByVal sender As System.Object, _
                                           ByVal e As System.EventArgs)
        Dim aDbs As GeODinDatabase
        Dim aNode As TreeNode

        Try
            ' Suspends tree redrawing. The Finally below always calls EndUpdate, even after an
            ' error.
            TVwDatabases.BeginUpdate()

            ' The database comes from the selected node.
            aDbs = CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase)

            ' Enablen des Layers aktualisieren
            aDbs.Refresh()

            ' TUpdate
            TVwDatabases_UpdateNode(aDbs)
            ' Rebuilds the query tree of the database node. The loop then collapses each child
            ' node and rebuilds its tree too.
            TVwDatabases_UpdateQryTree(TVwDatabases.SelectedNode, GeODinQuery.EnumDesc.None)

            For Each aNode In TVwDatabases.SelectedNode.Nodes
                aNode.Collapse()
                TVwDatabases_UpdateQryTree(aNode, GeODinQuery.EnumDesc.None)
            Next

            ' The map is refreshed only after every node has been rebuilt.
            MxRefresh()
        Catch ex As System.Exception
            ' Errors are shown after redrawing has been resumed.
            MsgBox(ex.Message, vbOKOnly + vbCritical, "GeODin - TSItemDatabaseUpdate_Click")
        Finally
            TVwDatabases.EndUpdate()
        End Try
    End Sub 'TSItemDatabaseUpdate_Click


    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Aufrufen der AppSelectLocation der DatenbankVerbindung
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub TSItemDatabaseAppSelLoc_Click(ByVal sender As System.Object, _
                                                    ByVal e As System.EventArgs)
        Dim aDbs As GeODinDatabase

        ' Acts only while GeODinObject.Startup is 0. Otherwise the click does nothing.
        If GeODinObject.Startup = 0 Then
            aDbs = CType(TVwDatabases.SelectedNode.Tag, GeODinDatabase)
            aDbs.OnAppSelectLocation()
        End If

    End Sub 'TSItemDatabaseAppSelLoc_Click

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Initialisierung Kontextmenü Project
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ConMenProject_Initialize()

        'Imags von die Kontextmenü
        Me.ConMenProject.ImageList = dbsTImgList

        ' As in the database menu, each item is looked up by name and given a picture by index. A
        ' renamed item makes Items(...) return Nothing, and the line throws.
        Me.ConMenProject.Items("TSItemProjectLyrUpdate").ImageIndex = 43

        Me.ConMenProject.Items("TSItemProjectOpen").ImageIndex = 18
        Me.ConMenProject.Items("TSItemProjectClose").ImageIndex = 17

        Me.ConMenProject.Items("TSItemProjectUpdate").ImageIndex = 3
        Me.ConMenProject.Items("TSItemProjectRemove").ImageIndex = 4
        Me.ConMenProject.Items("TSItemProjectComSelLoc").ImageIndex = 16

        TSItemProjectExtentUpdate.ImageIndex = 45

    End Sub 'ConMenProject_Initialize

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Öffnen des Kontextmenüs Project
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ConMenProject_Opening(ByVal sender As Object, _
                                        ByVal e As System.ComponentModel.CancelEventArgs)
        Dim aProject As GeODinProject
        Dim blnEnable As Boolean

        ' Unlike the database menu, this menu uses the selected node, not the node under the mouse
        ' pointer.
        ConMenProject.Name = TVwDatabases.SelectedNode.Name
        ConMenProject.Tag = TVwDatabases.SelectedNode.Tag

        ' Assumes that the selected node carries a GeODinProject.
        aProject = CType(TVwDatabases.SelectedNode.Tag, GeODinProject)

        ' Is Query complete ?
        blnEnable = Not ((aProject.State And GeODinProject.StateEnum.PrjUnknown) = GeODinProject.StateEnum.PrjUnknown)

        ' Teile des Menüs auf sichtbar setzen
        TSItemProjectLyrUpdate.Available = True
        ' Extent update and the separator are shown or hidden together with the layer update item.
        TSItemProjectExtentUpdate.Available = TSItemProjectLyrUpdate.Available
        TSItemProjectLyrSeparator.Available = TSItemProjectLyrUpdate.Available

        ' In the open state, the layer lookups are filtered by aProject.ID. Both layer items also
        ' require blnEnable, which is False when all PrjUnknown bits are set.
        If ((aProject.State And GeODinProject.StateEnum.PrjOpen) <> 0) Then

            ' Layer aktualisieren
            TSItemProjectLyrUpdate.Enabled = (blnEnable AndAlso (aProject.Database.Queries.findQryWihtFClasses(aProject.ID).Count > 0))

            ' Ausdehnung des Layers abaktualisieren
            TSItemProjectExtentUpdate.Enabled = (blnEnable AndAlso TSItemProjectLyrUpdate.Enabled AndAlso
                                                 Not (m_extension.GetQueryExtentMap(False) Is Nothing) AndAlso
                                                 (aProject.Database.Queries.findQryWihtCurrentExtent(aProject.ID).Count > 0))

            ' deaktivieren
            TSItemProjectOpen.Available = False

            ' deaktivieren
            TSItemProjectClose.Available = False

            ' Open and Close are hidden in both branches. Refresh is always shown and is enabled
            ' here.
            TSItemProjectUpdate.Available = True
            TSItemProjectUpdate.Enabled = True
        Else
            ' A project that is not open disables both layer items.
            TSItemProjectLyrUpdate.Enabled = False
            TSItemProjectExtentUpdate.Enabled = False
            TSItemProjectOpen.Available = False

            'Deaktivieren
            TSItemProjectClose.Available = False

            ' Refresh is shown here, but its Enabled value is left as it was.
            TSItemProjectUpdate.Available = True
        End If


        ' These two items always have opposite enabled states. For a State with PrjUnknown set,
        ' blnEnable is False, so Remove is enabled and location selection is disabled.
        TSItemProjectComSelLoc.Enabled = blnEnable
        TSItemProjectRemove.Enabled = Not blnEnable

    End Sub 'ConMenProject_Opening

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Handler für TSItemProjectOpen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TSItemProjectOpen_Click(ByVal sender As System.Object, _
                                    ByVal e As System.EventArgs)
        ' Only expands the selected node. The project state is not changed.
        Dim aNode As TreeNode
        ' Treeview
        aNode = TVwDatabases.SelectedNode
        ' Be sure node is visible.
        aNode.Expand()
    End Sub 'TSItemProjectOpen_Click



    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Aktallisierung aller Feature Layer einer Datenbankverbindung auf Grund Ihrer Abfrage.
    ''' Update Databases Queries Layers
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TSItemProjectUpdate_Click(ByVal sender As System.Object, _
                                          ByVal e As System.EventArgs)
        ' The project comes from the selected node.
        Dim aProject As GeODinProject
        Dim aNode As TreeNode

        Try
            ' Projektnode
            aProject = CType(TVwDatabases.SelectedNode.Tag, GeODinProject)

            ' Refresh
            aProject.Refresh(-1)


            'Task : 1450 6.5 Projekt refresh samt allen Dependents
            aProject.OnReload()

            ' Marks the project open after the refresh and reload, so its next menu opening takes
            ' the open branch.
            aProject.setState(GeODinProject.StateEnum.PrjOpen)

            ' Rebuilds the query tree of the project node and of each child. Unlike the database
            ' refresh, the children are not collapsed.
            TVwDatabases_UpdateQryTree(TVwDatabases.SelectedNode, GeODinQuery.EnumDesc.None)

            For Each aNode In TVwDatabases.SelectedNode.Nodes
                TVwDatabases_UpdateQryTree(aNode, GeODinQuery.EnumDesc.None)
            Next

            ' The map is refreshed after the tree has been rebuilt.
            MxRefresh()

        Catch ex As System.Exception
            ' Fehler aufgetreten
            MsgBox(ex.Message, vbOKOnly + vbCritical, "GeODin - TSItemProjectUpdate_Click")
        End Try
    End Sub 'TSItemProjectUpdate_Click


    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Handler für TSItemProjectClose
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TSItemProjectClose_Click(ByVal sender As System.Object, _
                                     ByVal e As System.EventArgs)
        ' Errors in this handler are caught and not reported.
        Dim aProject As GeODinProject

        Try
            ' Projektnode
            aProject = CType(TVwDatabases.SelectedNode.Tag, GeODinProject)

            ' Enablen des Layers aktualisieren
            aProject.resetState(GeODinProject.StateEnum.PrjOpen)

            ' Passes Nothing rather than the project being closed.
            TVwDatabases_UpdatePrjNode(Nothing)

        Catch ex As System.Exception
            ' Fehler aufgetreten
        End Try

    End Sub 'TSItemProjectClose_Click


    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Handler für TSItemProjectRemove
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub TSItemProjectRemove_Click(ByVal sender As System.Object, _
                                          ByVal e As System.EventArgs)
        Dim mxDoc As IMxDocument = GeODinModule.gGeODin.Application.Document
        Dim aPrj As GeODinProject

        Try
            ' Reads the project from the selected node.
            aPrj = CType(TVwDatabases.SelectedNode.Tag, GeODinProject)

            'Projekt Lösche Remove
            aPrj.Remove()

            ' Entfernen des Knoten aus dem dbs-NodeTree
            TVwDatabases.SelectedNode.Remove()
            ' The tree node is removed only after aPrj.Remove returns. If Remove throws, the node
            ' stays and the error is shown.
            MxRefresh()

        Catch ex As System.Exception
            MsgBox(ex.Message, vbOKOnly + vbCritical, "GeODin - TSItemProjectRemove_Click")
        End Try

    End Sub 'TSItemProjectRemove_Click

    '''------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Aktallisierung aller Feature Layer einer Datenbankverbindung auf Grund Ihrer Abfrage.
    ''' 
    ''' 1. Action Key Value != "GeODinQryFC" und 2. es muss ein Class handle vorliegen.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TSItemProjectLyrUpdate_Click(ByVal sender As System.Object, _
                                              ByVal e As System.EventArgs)
        ' This repeats the database layer update but is limited to queries with this project's ID.
        ' Confirmation is asked for the project's database.
        Dim aProject As GeODinProject
        Dim aQuery As GeODinQuery
        Dim dlgResult As DialogResult = DialogResult.None
        ' Remains IntPtr.Zero unless the user confirms with OK.
        Dim FGProcessHwnd As IntPtr = IntPtr.Zero

        Try
            ' Datbasennode
            aProject = CType(TVwDatabases.SelectedNode.Tag, GeODinProject)

            'Bestimmen ob eine Aktualisierung nötig ist
            If aProject.ExistsComQryWithFClass Then
                'Aktualisierung durchführen?
                dlgResult = UI.Common.IsComQueryUpdatable(aProject.Database, GeODinModule.gGeODin.getResCaption(sender))
                If (dlgResult = DialogResult.OK) Then
                    FGProcessHwnd = Drametix.GeODinXtn.GeODinClass.GetForegroundWindow()
                    Drametix.GeODinXtn.GeODinClass.GeODinToTop() 'Bring GeODin to Top (Lizenzdialog on Top of GeODin)
                End If
            End If

            ' Only Abort skips the update. Every other dialog result lets it run.
            If (dlgResult <> DialogResult.Abort) Then

                Dim CursorState = TELVIRIX.telvirixCommon.SetMouseCursor(Nothing)
                Dim Exceptions As String = ""

                ' Enablen des Layers aktualisieren
                For Each aQuery In aProject.Database.Queries.findQryWihtFClasses(aProject.ID)
                    Try
                        ' Each query is updated in its own Try, so one failure does not stop the
                        ' others. Messages are joined with line breaks.
                        aQuery.FClassUpdate(False)
                    Catch ex As GoQueryUpdateException
                        Exceptions = String.Format("{0}{1}{2}", Exceptions, vbCrLf, ex.Message)
                    Catch ex As System.Exception
                        Exceptions = String.Format("{0}{1}{2}", Exceptions, vbCrLf, ex.Message)
                    End Try
                Next

                ' Restores the window that was in front before GeODin was raised.
                Drametix.GeODinXtn.GeODinClass.SetForegroundWindow(FGProcessHwnd)
                CursorState = Nothing

                MxRefresh()

                ' The errors are shown after the map refresh.
                UI.Common.showExceptionMsgBox(Exceptions, GeODinModule.gGeODin.getResCaption(sender))

            End If
        Catch ex As System.Exception

        End Try

    End Sub 'TSItemProjectLyrUpdate_Click

End Class 'GeODinDockableWindow
