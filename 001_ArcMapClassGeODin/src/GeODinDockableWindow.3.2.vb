' Manages the database tree view and its context menus in a dockable window. Domain objects
' (databases, projects, queries) travel in each TreeNode's Tag, and the add-database menu items
' are keyed by the database GUID. Drag and drop, the file dialog and the connection prompt all add
' databases to the shared collection, then rebuild the tree. Expand and collapse events set a
' flag, and a timer uses it to tell single clicks from double clicks. Option Compare Text makes
' every `=` between strings here case-insensitive, including the rename and duplicate-name checks.
Option Compare Text

Imports ArcMapClassGeODin.TELVIRIX
Imports ArcMapClassGeODin.UI

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports Drametix.GeODinXtn

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
<ComClass("0dddcd61-3690-4517-a197-7511b3d61ac5", "0df51258-4820-4331-a356-8954d88d2640", "f7ae1526-c7af-4ad7-8778-9decd13d13a9")>
<System.Runtime.InteropServices.ProgId("ArcMapClassGeODin.GeODinDockableWindow")>
Partial Public Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl
    Implements IDockableWindowDef, IDockableWindowImageDef, IXtnExplorer


#Region "Treeview Local"
    ''' <summary>
    ''' Rebuilds the query folders below a project or database node. Each folder is found by the key
    ''' PrjID &amp; "::" &amp; description, and its children are refilled from the database's query
    ''' list. With None every entry in QrySubTrees is refreshed; otherwise only the requested one
    ''' is. Nothing happens when the tag is not an IGeODinTreeNode or has no QrySubTrees.
    ''' </summary>
    Friend Sub TVwDatabases_UpdateQryTree(ByRef aNode As TreeNode, Optional aQryDesc As GeODinQuery.EnumDesc = GeODinQuery.EnumDesc.None)
        Dim aQrys As List(Of GeODinQuery)
        Dim aQryDscs As IList(Of GeODinQuery.EnumDesc)
        Dim aQryDsc As GeODinQuery.EnumDesc
        Dim aNode1 As TreeNode
        Dim aQryTNode As IGeODinTreeNode
        Dim aQryNode As IGeODinTreeNode

        If TypeOf aNode.Tag Is IGeODinTreeNode Then
            aQryTNode = TryCast(aNode.Tag, IGeODinTreeNode)
            ' Bestimmen der anzuzeigenden Knoten:
            If aQryTNode.QrySubTrees Is Nothing = False Then
                If aQryDesc = GeODinQuery.EnumDesc.None Then
                    ' Es sollen alle Kindknoten aktualisiert werden...
                    aQryDscs = aQryTNode.QrySubTrees
                Else
                    ' Es soll nur ein best. Knoten aktualisiert werden...
                    aQryDscs = New List(Of GeODinQuery.EnumDesc)
                    ' A description that is not listed in QrySubTrees yields the enum default
                    ' here, so the test below can leave the list empty and nothing is refreshed.
                    aQryDsc = aQryTNode.QrySubTrees.FirstOrDefault(Function(x) x = aQryDesc)
                    If aQryDsc <> GeODinQuery.EnumDesc.None Then
                        aQryDscs.Add(aQryDsc)
                    End If
                End If
                ' Anzuzeigenden Nodes aktualisieren
                For Each aQryDsc In aQryDscs
                    ' Betreffenden Knoten finden...
                    aNode1 = aNode.Nodes(aQryTNode.PrjID & "::" & aQryDsc)
                    ' A folder node missing under that key is skipped rather than created, so this
                    ' only refreshes folders that already exist.
                    If aNode1 Is Nothing = False Then
                        ' ... löschen...
                        aNode.Nodes(aQryTNode.PrjID & "::" & aQryDsc).Nodes.Clear()
                        ' ... aktualisieren...
                        aQrys = aQryTNode.Database.Queries.FindAll(Function(aQry) aQry.Desc = aQryDsc And aQry.PrjID = aQryTNode.PrjID)
                        For Each aQryNode In aQrys
                            ' Each query supplies its own TreeNode through GetNode, so the node's
                            ' key and text come from the query object.
                            aNode.Nodes(aQryTNode.PrjID & "::" & aQryDsc).Nodes.Add(aQryNode.GetNode)
                        Next
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves the database and project ID behind a node. A database tag uses the database's own
    ''' PrjID; a project tag uses the project ID and its owning database. Any other tag gives
    ''' Nothing and an empty string.
    ''' </summary>
    Friend Sub TVwDatabases_UpdateQryTree_01(ByRef aNode As TreeNode, Optional aQryDesc As GeODinQuery.EnumDesc = GeODinQuery.EnumDesc.None)
        Dim aDbs As GeODinDatabase
        Dim aGuid As String
        Dim aQryDscs As List(Of GeODinQuery.EnumDesc) = New List(Of GeODinQuery.EnumDesc)
        Dim aPrj As GeODinProject

        If TypeOf aNode.Tag Is GeODinDatabase Then
            aDbs = CType(aNode.Tag, GeODinDatabase)
            aGuid = aDbs.PrjID
        ElseIf TypeOf aNode.Tag Is GeODinProject Then
            aPrj = CType(aNode.Tag, GeODinProject)
            aDbs = aPrj.Database
            aGuid = aPrj.ID
        Else
            aDbs = Nothing
            aGuid = ""
        End If
    End Sub

#End Region

#Region "Treeview Databases - Handler"

#Region "Drag&Drop "
    ''' <summary>
    ''' Adds a database node under the root only when no child with that GUID key exists, so
    ''' repeated calls do not duplicate it. Before the node is inserted, the database is marked as
    ''' used and then refreshed.
    ''' </summary>
    Private Sub TVwDatabases_AddNode(ByVal Database As GeODinDatabase)
        With TVwDatabases
            Dim aNodeRoot As TreeNode

            aNodeRoot = .Nodes(dbsTNodeRoot)
            ' Database => TreeNode hinzufügen:
            If aNodeRoot.Nodes.ContainsKey(Database.GUID) = False Then
                ' Database verwenden
                Database.setState(GeODinDatabase.EnumState.DbsUsed)
                aNodeRoot.Nodes.Add(Database.GetNode)
                ' Datenbanknode aktualisieren
                TVwDatabases_UpdateNode(Database)
            End If

            ' Contextmenu aktualisieren..
            ConMenDatabaseAdd_AddItem(Database, False)
        End With
    End Sub

    ''' <summary>
    ''' Reverses TVwDatabases_AddNode in the opposite order: clear the used state, show the menu
    ''' entry again, then remove the tree node.
    ''' </summary>
    Private Sub TVwDatabases_DropNode(ByVal Database As GeODinDatabase)
        ' Database nicht mehr verwenden
        Database.resetState(GeODinDatabase.EnumState.DbsUsed)
        ' Contextmenu aktualisieren
        ConMenDatabaseAdd_AddItem(Database, True)
        ' Treeviewupdating
        TVwDatabases_RemoveNode(Database)
    End Sub

    ''' <summary>
    ''' Counts the databases before and after loading every dropped path. If no file added a
    ''' database the count is unchanged and the tree is not rebuilt; if one of three files adds one,
    ''' the count grows and TVwDatabases_Refresh(0) runs once.
    ''' </summary>
    Private Sub TVwDatabases_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs)

        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            ' Extrahiert alle Datenbankfile Pfade
            Dim aFiles As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            Dim aFile As String

            Dim iCount As Integer = gGeODin.Databases.Count
            For Each aFile In aFiles
                gGeODin.Databases.AddFromFile(aFile, GeODinDatabase.EnumState.DbsUsed)
            Next
            If iCount <> gGeODin.Databases.Count Then TVwDatabases_Refresh(0)
        End If

    End Sub

    Private Sub TVwDatabases_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs)

        ' Allows drop of files from outside the App.
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then e.Effect = DragDropEffects.Link

    End Sub

#End Region

    Private Sub TVwDatabases_AfterCollapse(sender As Object, e As System.Windows.Forms.TreeViewEventArgs)
        ' Set back to True after collapse or expand, so the click still pending in the timer is
        ' honoured only when no expand or collapse stepped in between.
        isClickEvent = True
    End Sub

    Private Sub TVwDatabases_AfterExpand(sender As Object, e As System.Windows.Forms.TreeViewEventArgs)
        isClickEvent = True
    End Sub

    ''' <summary>
    ''' Applies a label edit. A Nothing label means the user left the text unchanged, so the edit is
    ''' cancelled. A query is renamed through its Name property, and a database only when no
    ''' database in the extension has that name. The name is read back afterwards so a setter that
    ''' rejects or changes the value sends the user back into editing.
    ''' </summary>
    Private Sub TVwDatabases_AfterLabelEdit(sender As Object, e As System.Windows.Forms.NodeLabelEditEventArgs)
        If e.Label Is Nothing = False Then
            ' Name and Check uniqueness...:
            Try
                ' The placeholder stays when the database name is a duplicate or the tag is
                ' neither type, so the comparison below fails and editing restarts.
                Dim aName As String = "¿?"
                If TypeOf e.Node.Tag Is GeODinQuery Then
                    Dim aQry As GeODinQuery = CType(e.Node.Tag, GeODinQuery)
                    aQry.Name = e.Label
                    aName = aQry.Name
                ElseIf TypeOf e.Node.Tag Is GeODinDatabase Then
                    ' Es wird geprüft, ob die Datenbank bereit in der Datenbankliste vorhanden ist...
                    If m_extension.Databases.Exists(Function(aDbs) aDbs.Name = e.Label) Then
                        ' ...ja, umbenennvorgang abbrechen!
                        MsgBox(String.Format(m_extension.GetResTerm("ocxXtnExplorer_e001"), ControlChars.NewLine, e.Label), MsgBoxStyle.Exclamation, Caption)
                    Else
                        ' ...nein, ist unique
                        Dim aDbs As GeODinDatabase = CType(e.Node.Tag, GeODinDatabase)
                        aDbs.Name = e.Label
                        aName = aDbs.Name
                    End If

                End If
                ' With Option Compare Text, a label that differs from the stored name only in
                ' letter case still counts as accepted.
                If aName = e.Label Then
                    e.Node.EndEdit(False)
                    ' Label editing is switched off after every outcome except a retry, so a later
                    ' click does not open the editor until editing is enabled again.
                    TVwDatabases.LabelEdit = False
                Else
                    ' Cancelling keeps the old text, and BeginEdit reopens the editor so the user
                    ' can type another name.
                    e.CancelEdit = True
                    e.Node.BeginEdit()
                End If
            Catch ex As Exception
                e.CancelEdit = True
                TVwDatabases.LabelEdit = False
            End Try
        Else
            e.CancelEdit = True
            TVwDatabases.LabelEdit = False
        End If

    End Sub

    ''' <summary>
    ''' Keeps the property form in step with the selection, but only while that form is visible.
    ''' </summary>
    Private Sub TVwDatabases_AfterSelect(sender As Object, e As System.Windows.Forms.TreeViewEventArgs)

        If frmProperty.IsVisible Then
            ShowFrmProperty()
        End If

    End Sub

    ''' <summary>
    ''' Leaves drawing to the system (DrawDefault) and only sets the node's own colours. The test is
    ''' an equality on State, so only the plain Selected state gets highlight colours; other states
    ''' get the tree's colours.
    ''' </summary>
    Friend Sub TVwDatabases_DrawNode(ByVal sender As Object, e As System.Windows.Forms.DrawTreeNodeEventArgs)

        e.DrawDefault = True

        ' Draw the background and node text for a selected node.
        If e.State = TreeNodeStates.Selected Then
            e.Node.BackColor = SystemColors.Highlight
            e.Node.ForeColor = SystemColors.HighlightText
        Else
            e.Node.BackColor = CType(sender, TreeView).BackColor
            e.Node.ForeColor = CType(sender, TreeView).ForeColor
        End If

    End Sub

    ''' <summary>
    ''' Cleared before an expand or collapse so a click that only toggled a node does not also run
    ''' the node's click action in the timer.
    ''' </summary>
    Private Sub TVwDatabases_BeforeCollapse(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs)
        isClickEvent = False
    End Sub

    ''' <summary>
    ''' Lets the node object prepare its children. Any non-zero result from OnBeforeExpand cancels
    ''' the expansion.
    ''' </summary>
    Private Sub TVwDatabases_BeforeExpand(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs)
        isClickEvent = False
        Dim aNode2 As TreeNode
        Dim aTNode As IGeODinTreeNode = TryCast(e.Node.Tag, IGeODinTreeNode)
        If aTNode Is Nothing = False Then
            e.Cancel = 0 <> aTNode.OnBeforeExpand(e.Node)
            ' Remove 'invalid' Suffix due added DbsState...
            If e.Cancel = False AndAlso (TypeOf aTNode Is GeODinDatabase) Then
                For Each aNode2 In e.Node.Nodes
                    Dim aTNode2 As IGeODinTreeNode = TryCast(aNode2.Tag, IGeODinTreeNode)
                    If aTNode2 Is Nothing = False Then
                        aNode2.Text = aTNode2.Label
                    End If
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Tells single from double clicks. Each tick adds 100 to the counter until it reaches the
    ''' system double-click time; with 500 the fifth tick ends the wait. Then the selected node gets
    ''' OnDoubleClick or OnClick, but only while isClickEvent is True. All click flags are reset
    ''' afterwards for the next click.
    ''' </summary>
    Public Sub doubleClickTimer_Tick(sender As Object, e As System.EventArgs)
        milliseconds += 100
        If milliseconds >= SystemInformation.DoubleClickTime Then

            doubleClickTimer.Stop()

            ' Needs a selected node when the wait ends; the node's tag may be of any type, and
            ' with no IGeODinTreeNode tag neither action runs.
            Dim aTNode As IGeODinTreeNode = TryCast(TVwDatabases.SelectedNode.Tag, IGeODinTreeNode)
            If isClickEvent And isDoubleClick And (aTNode Is Nothing = False) Then
                ' Cursor is set through SetMouseCursor before the double-click action, which may
                ' take time.
                SetMouseCursor(Nothing)
                aTNode.OnDoubleClick(TVwDatabases.SelectedNode)
            ElseIf isClickEvent And (aTNode Is Nothing = False) Then
                aTNode.OnClick(TVwDatabases.SelectedNode)
            End If

            isFirstClick = True
            isClickEvent = True
            isDoubleClick = False
            milliseconds = 0
        End If

    End Sub

#End Region

#Region "Treeview Databases - PropertyGets/Methods"
    ''' <summary>
    ''' Accepts a TreeNode or a key. A key is turned into text with Str, the whole tree is searched,
    ''' and the first match is used. A key that is not found clears the selection and returns.
    ''' </summary>
    Private Sub TVwDatabases_SelectNode(ByVal Item As Object)

        Dim aNode As TreeNode
        If TypeOf Item Is TreeNode Then
            aNode = CType(Item, TreeNode)
        Else
            Dim aNodes() As TreeNode = TVwDatabases.Nodes.Find(Str(Item), True)
            If aNodes.Count = 0 Then
                aNode = Nothing
            Else
                aNode = aNodes(0)
            End If
        End If
        ' Focus and Select come before the assignment so the tree is active when the node becomes
        ' selected.
        TVwDatabases.Focus()
        TVwDatabases.Select()
        TVwDatabases.SelectedNode = aNode
        If aNode Is Nothing Then Exit Sub

        ' Parent expandieren!
        TVwDatabases.SelectedNode.Parent.Expand()
    End Sub

    ''' <summary>
    ''' Walks down to an item. The database node is always prepared with OnBeforeExpand. If the item
    ''' belongs to a project other than the database's own, the project node is prepared too. The
    ''' item's own node is selected only when every step returned 0; otherwise the deepest node
    ''' reached is selected, e.g. the database node if its expansion was refused.
    ''' </summary>
    Public Sub SelectItem(Item As Object) Implements IXtnExplorer.SelectItem
        If TypeOf Item Is IGeODinTreeNode Then
            Dim iState As Integer
            Dim aTNodes() As TreeNode
            Dim aNode As TreeNode

            Dim aTNode As IGeODinTreeNode = CType(Item, IGeODinTreeNode)

            ' DB to the root node
            aNode = aTNode.Database.GetNode
            ' Database immer updaten
            iState = CType(aNode.Tag, IGeODinTreeNode).OnBeforeExpand(aNode)
            If iState = 0 AndAlso aTNode.PrjID <> aTNode.Database.PrjID Then
                ' Project to the databse node
                aTNodes = aNode.Nodes.Find(aTNode.PrjID, False)
                If aTNodes.Count > 0 Then
                    aNode = aTNodes(0)
                    iState = CType(aNode.Tag, IGeODinTreeNode).OnBeforeExpand(aNode)
                End If

            End If
            ' current node, if all nodes going expanded
            If iState = 0 Then aNode = aTNode.GetNode
            TVwDatabases_SelectNode(aNode)
        End If
    End Sub

    ''' <summary>
    ''' Reports whether the selected node carries a query and hands it back through Query, which is
    ''' set to Nothing in every other case, including no selection.
    ''' </summary>
    Public Function TrySelectedQuery(ByRef Query As GeODinQuery) As Boolean Implements IXtnExplorer.TrySelectedQuery
        Dim aNode As TreeNode
        aNode = TVwDatabases.SelectedNode
        If aNode IsNot Nothing AndAlso TypeOf aNode.Tag Is GeODinQuery Then
            Query = CType(aNode.Tag, GeODinQuery)
        Else
            Query = Nothing
        End If
        Return Query IsNot Nothing
    End Function

    Public Sub XtnShow(ByVal Show As Boolean) Implements IXtnExplorer.Show
        CType(Me, IDockableWindow).Show(Show)
    End Sub

#End Region

#Region "Menü - Datenbank (Root)"
    ''' <summary>
    ''' Menu icons are positions in dbsTImgList, so changing the order of that image list changes
    ''' these icons.
    ''' </summary>
    Private Sub ConMenDatabaseRoot_Initialize()
        With ConMenDatabaseRoot
            .ImageList = dbsTImgList
            .Items("TSItemDatabaseRootLyrUpdate").ImageIndex = 43
            .Items("TSItemDatabaseRootRmAll").ImageIndex = 4
            .Items("TSItemDatabaseRootAppSelLoc").ImageIndex = 16
            TSItemDatabaseRootExtentUpdate.ImageIndex = 45
        End With
    End Sub

    ' Menü Datenbanken
    Private Sub ConMenDatabaseRoot_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Layer update needs at least one feature class. Extent update also needs a map from
        ' GetQueryExtentMap(False) and a query using the current extent; AndAlso skips those calls
        ' when there are no feature classes. Remove-all is enabled when the collection holds any
        ' database.
        TSItemDatabaseRootLyrUpdate.Enabled = gGeODin.Databases.CountFClasses > 0
        TSItemDatabaseRootExtentUpdate.Enabled = TSItemDatabaseRootLyrUpdate.Enabled AndAlso Not m_extension.GetQueryExtentMap(False) Is Nothing AndAlso gGeODin.Databases.ExistsQryWihtCurrentExtent
        ConMenDatabaseRoot.Items("TSItemDatabaseRootRmAll").Enabled = gGeODin.Databases.FindAll(Function(aDbs) True).Count > 0
    End Sub

    ''' <summary>
    ''' Refreshes all feature classes. If IsComQueryUpdatable answers OK, the current foreground
    ''' window is stored and GeODin is brought to the top; Abort skips the refresh. The Finally
    ''' block restores the stored window (IntPtr.Zero if none was stored) and refreshes the map on
    ''' every path.
    ''' </summary>
    Private Sub TSItemDatabaseRootLyrUpdate_Click(sender As Object, e As System.EventArgs)

        Dim aHWnd As IntPtr
        Dim aDbs As GeODinDatabase
        Dim aNoAsk As DialogResult
        Dim aCursor As Object
        Dim ex As GoQueryUpdateException = Nothing

        Try

            aDbs = gGeODin.Databases.Find_WithComQryWithFClass
            ' Question, if Chart in Database, the ComQuery update...
            aNoAsk = DialogResult.None
            aHWnd = IntPtr.Zero
            aNoAsk = IsComQueryUpdatable(aDbs, gGeODin.getResCaption(sender))
            If aNoAsk = DialogResult.OK Then
                aHWnd = Drametix.GeODinXtn.GeODinClass.GetForegroundWindow()
                Drametix.GeODinXtn.GeODinClass.GeODinToTop()
            End If

            If aNoAsk <> DialogResult.Abort Then
                aCursor = SetMouseCursor(Nothing)
                gGeODin.Databases.RefreschFClasses()
            End If

        Catch ex
        Finally
            Drametix.GeODinXtn.GeODinClass.SetForegroundWindow(aHWnd)
            aCursor = Nothing
            MxRefresh()
        End Try

        If ex Is Nothing = False Then
            ' Geometry of one or more queries are invalid.
            showExceptionMsgBox(ex.Message, gGeODin.getResCaption(sender))
        End If

    End Sub

    ''' <summary>
    ''' Updates the query extent from the map returned by GetQueryExtentMap(True). The inner Try
    ''' keeps the map refresh running before any geometry error is shown. The outer Try discards
    ''' every other exception.
    ''' </summary>
    Private Sub TSItemDatabaseRootExtentUpdate_Click(sender As Object, e As System.EventArgs)
        Dim aMap As ESRI.ArcGIS.Carto.IMap
        Dim aCursor As Object
        Dim ex As GoQueryUpdateException = Nothing

        Try
            ' Request active mapControl, which hold the current mapExtentView...
            aMap = m_extension.GetQueryExtentMap(True)
            If aMap Is Nothing = False Then
                ' ...QueryExtent anpassen!
                aCursor = SetMouseCursor(Nothing)
                Try
                    gGeODin.Databases.QueryExtentUpdate(aMap)
                Catch ex
                End Try
                MxRefresh()
                ' geometry at least one of the queries is invalid, report the error...
                If ex Is Nothing = False Then MsgBox(ex.Message, 16432 + vbOKOnly, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
            End If
        Catch exAll As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Removes every database in the tree's collection that its setup allows to be removed. A
    ''' warning lists the databases, and Cancel is the default button. On OK each database is
    ''' removed and its node updated. The map contents are updated once at the end, and only if any
    ''' removed query had a layer in the map.
    ''' </summary>
    Private Sub TSItemDatabaseRootRmAll_Click(sender As Object, e As System.EventArgs)
        Dim aMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim aMsg As String = ""
        Dim aTitle As String
        Dim aBtn As MessageBoxButtons
        Dim aDlgRes As DialogResult


        aMxDoc = CType(gGeODin.Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        aTitle = TSItemQueryRmAll.Text
        aBtn = MessageBoxButtons.OKCancel

        Try
            Dim aDatabases As GeODinDatabase.Collection = TVwDatabases.Tag
            Dim aList As List(Of GeODinDatabase) = aDatabases.FindAll(Function(aDbs) aDbs.Setup.maybeRemovedForAny)
            Dim aDatabase As GeODinDatabase

            ' The message is built outward. The singular or plural text starts it, one bullet line
            ' per database is appended, and then the query and layer texts each wrap the message,
            ' with {0} as a line break and {1} as the message so far.
            aMsg = String.Format(gGeODin.GetResTerm(IIf(aList.Count = 1, "dlgMessRemove_DBCnn_1", "dlgMessRemove_DBCnn_N")), "", aMsg)
            For Each aDatabase In aList
                aMsg = String.Format("{1}{0} •  »{2}«", ControlChars.NewLine, aMsg, aDatabase.Name)
            Next
            aMsg = String.Format(gGeODin.GetResTerm("dlgMessRemove_Queries"), ControlChars.NewLine, aMsg)
            aMsg = String.Format(gGeODin.GetResTerm("dlgMessRemove_Layers"), ControlChars.NewLine, aMsg)
            aDlgRes = MessageBox.Show(CType(Me, IWin32Window), aMsg, aTitle, aBtn, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
            If aDlgRes = DialogResult.OK Then
                Dim aBolMapUpdate As Boolean = False
                For Each aDatabase In aList
                    ' OrElse stops the layer search once one database has been found with a layer
                    ' in the map.
                    aBolMapUpdate = aBolMapUpdate OrElse aDatabase.Queries.FindAll(Function(aQry) aQry.LayerAddedInMap Is Nothing = False).Count > 0
                    ' remove the database (and the layer and invokes the geodinItemRemoved action of the trees and layers in the map)
                    aDatabase.Remove()
                    TVwDatabases_UpdateNode(aDatabase)
                Next
                If aBolMapUpdate Then aMxDoc.UpdateContents()
            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Menü - Neue Datenbank Hinzufügen"

    ''' <summary>
    ''' Tag = Me lets the Shared click handler of each menu item find this window through the menu.
    ''' </summary>
    Private Sub ConMenDatabaseAdd_Initialize(ByVal Databases As GeODinDatabase.Collection)
        With ConMenDatabaseAdd
            .ImageList = dbsTImgList
            .Items("TSItemDatabaseAdd").ImageIndex = 2
            .Items("TSItemDatabaseNew").ImageIndex = 0
            .Tag = Me
        End With

        ' Add the datasources as subitems for selector
        For Each aDatabase As GeODinDatabase In Databases
            ConMenDatabaseAdd_AddItem(aDatabase)
        Next
    End Sub

    ''' <summary>
    ''' Removes the menu entry keyed by the database GUID; an unknown GUID is ignored.
    ''' </summary>
    Friend Sub ConMenDatabaseAdd_RemoveItem(ByRef Database As GeODinDatabase)
        If ConMenDatabaseAdd.Items.ContainsKey(Database.GUID) Then
            ConMenDatabaseAdd.Items.RemoveByKey(Database.GUID)
        End If
    End Sub

    ''' <summary>
    ''' Menu items are keyed by the database GUID, so an existing item only has its visibility
    ''' changed. A new item carries the database in Tag and uses the shared click handler, and it is
    ''' disabled when ConfigXtnHideDatabase is set.
    ''' </summary>
    Friend Sub ConMenDatabaseAdd_AddItem(ByRef Database As GeODinDatabase, Optional Visible As Boolean = True)
        ' Die Datenbank Db hinzufügen
        If ConMenDatabaseAdd.Items.ContainsKey(Database.GUID) Then
            ConMenDatabaseAdd.Items(Database.GUID).Visible = Visible
        Else
            Dim aMenuItem As ToolStripItem
            aMenuItem = ConMenDatabaseAdd.Items.Add(Database.Name, Nothing, AddressOf TSMenDatabaseAdd_Click)
            aMenuItem.Name = Database.GUID
            aMenuItem.Tag = Database
            aMenuItem.Visible = Visible
            aMenuItem.Enabled = Not Database.ConfigXtnHideDatabase
            aMenuItem.ToolTipText = Database.UI_ToolTipText
            aMenuItem.ImageIndex = 7
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the database entries each time the menu opens. Items tagged with a database are
    ''' collected first and removed afterwards, since removing them while enumerating the Items
    ''' collection would break the loop. Every database whose setup may be used is then added back
    ''' as a visible item. The separator shows only when at least one such database exists.
    ''' </summary>
    Private Sub ConMenDatabaseAdd_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Alle Datasourceitems aus dem Datasourceselektor löschen 
        ' und diesen aktualisieren...
        Dim aMenu As ContextMenuStrip = CType(sender, ContextMenuStrip)
        aMenu.SuspendLayout()
        ' Herausfinden, wie viele Nodes schon vorhanden sind und diese auch...
        Dim aItems2Remove As List(Of ToolStripItem) = New List(Of ToolStripItem)
        Dim aItem As ToolStripItem
        Dim aDatasource As GeODinDatabase
        Dim x As GeODinExtension

        ' Alle Querymenuitems aus dem Datasourceselektor löschen...
        For Each aItem In aMenu.Items
            If TypeOf aItem.Tag Is GeODinDatabase Then
                ' Querynodes direkt löschen kostet einiges an Zeit, deshalb erstmal nur die Querynodes in eine Liste ein und dann auf die Suche nach Datasource Nodes gehen und diese Löschen...
                aItems2Remove.Add(aItem)
            End If
        Next
        ' ...löschen!
        For Each aItem In aItems2Remove
            aMenu.Items.Remove(aItem)
        Next
        aItems2Remove = Nothing
        ' Datasourceselektor aktualisieren!
        x = GeODinExtension.GetGeODinExtension

        ' Add the datasources as subitems for selector
        Dim aDatabases As List(Of GeODinDatabase)
        ' Neue hozufügen...
        aDatabases = x.Databases.FindAll(Function(aDb) aDb.Setup.maybeUsed)
        For Each aDatasource In aDatabases
            ConMenDatabaseAdd_AddItem(aDatasource)
        Next
        aMenu.Items("TSItemDatabaseSep").Visible = aDatabases.Count > 0
        ' Helpitem reaktivieren!
        HelpProvider1.SetHelpNavigator(ConMenDatabaseAdd, HelpNavigator.TopicId)
        HelpProvider1.SetHelpKeyword(ConMenDatabaseAdd, "200")
        aMenu.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Creates a database from a connection string. An empty string from the prompt ends here
    ''' without changes. Otherwise the new database is added and marked used. Validation errors of
    ''' type GoQueryUpdateException are held until the tree has been rebuilt and then shown.
    ''' </summary>
    Private Sub TSMenDatabaseNew_Click(sender As Object, e As System.EventArgs)

        Dim aConStr As String
        Dim aDbs As GeODinDatabase
        Dim ex As GoQueryUpdateException = Nothing

        aDbs = Nothing

        ' PromptADOConnection is a wrapper for ADODB.Connection! But ODBC and ADO provider components are automaticly loaded.
        aConStr = promptADOConnection("")
        If aConStr <> String.Empty Then
            ' Create a new datasource named from user inputs...
            aDbs = New GeODinDatabase("", aConStr, oxModul.geodinDBSource.USR)
            If aDbs Is Nothing = False Then
                m_extension.Databases.Add(aDbs)
                aDbs.setState(GeODinDatabase.EnumState.DbsUsed)
                ' Verbdinungsdaten überprüfen...
                Try
                    aDbs.Validate()
                Catch ex
                End Try
                TVwDatabases_Refresh(0)
                ' geometry at least one of the queries is invalid, report the error...
                If ex Is Nothing = False Then MsgBox(ex.Message, 16432 + vbOKOnly, gGeODin.GetResTitle("dlgTitel_Qry_GeomError", ""))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds databases from the chosen files. The dialog title uses the selected node's text, so a
    ''' node must be selected. As with drag and drop, the tree is rebuilt only when the database
    ''' count changed.
    ''' </summary>
    Private Sub TSItemDatabaseAdd_Click(sender As Object, e As System.EventArgs)
        Dim openFileDialog1 As New OpenFileDialog()
        Dim aTemplates As ITemplates
        Dim aDbsFiles As String
        Dim aCount As Integer

        aTemplates = gGeODin.Application.Templates

        openFileDialog1.Title = String.Format("{0} - {1}", TVwDatabases.SelectedNode.Text, TSItemDatabaseAdd.Text)
        openFileDialog1.RestoreDirectory = True
        openFileDialog1.Filter = gGeODin.GetResTerm("dlgOpenFile_DBFilter")
        openFileDialog1.FilterIndex = 1

        If openFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            aCount = gGeODin.Databases.Count
            For Each aDbsFiles In openFileDialog1.FileNames
                gGeODin.Databases.AddFromFile(aDbsFiles, GeODinDatabase.EnumState.DbsUsed)
            Next
            If aCount <> gGeODin.Databases.Count Then TVwDatabases_Refresh(0)
        End If

    End Sub

    ''' <summary>
    ''' Shared, so it reaches the window through the Tag of the item's parent menu, which
    ''' ConMenDatabaseAdd_Initialize sets. It marks the database used and adds its node, which also
    ''' hides this menu entry. It then expands the root and selects and expands the new database
    ''' node.
    ''' </summary>
    Public Shared Sub TSMenDatabaseAdd_Click(sender As Object, e As System.EventArgs)
        Dim aTSItem As ToolStripItem
        Dim aDbs As GeODinDatabase
        Dim aTVDatabases As GeODinDockableWindow
        Dim aRootNode As TreeNode
        Dim NodeEnum As IEnumerator
        Dim aDbNode As TreeNode

        aTSItem = CType(sender, ToolStripItem)
        If TypeOf aTSItem.Tag Is GeODinDatabase Then
            aDbs = CType(aTSItem.Tag, GeODinDatabase)
            ' As used markieren....
            aDbs.setState(GeODinDatabase.EnumState.DbsUsed)
            ' Add the database Node
            aTVDatabases = CType(aTSItem.GetCurrentParent.Tag, GeODinDockableWindow)
            aTVDatabases.TVwDatabases_AddNode(CType(aTSItem.Tag, GeODinDatabase))
            ' Baum aufklappen und Root- sowie Datenbankknoten selektieren
            With aTVDatabases.TVwDatabases
                aRootNode = .Nodes(dbsTNodeRoot)
                aRootNode.Expand()
                NodeEnum = aRootNode.Nodes.GetEnumerator
                While NodeEnum.MoveNext
                    aDbNode = CType(NodeEnum.Current, TreeNode)
                End While
                .Select()
                ' The database node is found by its GUID, the same key TVwDatabases_AddNode checks
                ' before adding the node.
                .SelectedNode = aRootNode.Nodes(aDbs.GUID)
                .SelectedNode.Expand()
            End With
        End If
    End Sub


#End Region


End Class
