' Connects the events of the TVwDatabases tree view and its context menus to worker routines in
' the GeODinDockableWindow class, which ArcMap hosts as a COM-registered dockable window. Tree
' events detach their own handler, call a worker, and then reattach it, so any matching event
' raised while the worker changes the tree is not routed back into the same handler. Menu Opening
' events copy a worker's Boolean result into e.Cancel, which decides whether the menu appears.
' Click handlers pass sender and e through unchanged, so each worker can tell which item started
' it.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

Imports System.ComponentModel

<ComClass("0dddcd61-3690-4517-a197-7511b3d61ac5", "0df51258-4820-4331-a356-8954d88d2640", "f7ae1526-c7af-4ad7-8778-9decd13d13a9")> _
<ProgId("ArcMapClassGeODin.GeODinDockableWindow")> _
Partial Public Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef, ESRI.ArcGIS.Framework.IDockableWindowImageDef, IXtnExplorer

    ''' <summary>
    ''' Captures the collapsed node, then runs TVwDatabases_Collapse with AfterCollapse detached.
    ''' Any collapse the worker performs on other nodes therefore raises no nested call here, and
    ''' the handler is reattached afterwards so the next user collapse is handled again.
    ''' </summary>
    Private Sub TVwDatabases_AfterCollapse(sender As Object, e As System.Windows.Forms.TreeViewEventArgs) Handles TVwDatabases.AfterCollapse
        Dim TNodeCollapsed As TreeNode = e.Node
        RemoveHandler TVwDatabases.AfterCollapse, AddressOf TVwDatabases_AfterCollapse
        TVwDatabases_Collapse(TNodeCollapsed)
        AddHandler TVwDatabases.AfterCollapse, AddressOf TVwDatabases_AfterCollapse
    End Sub

    ''' <summary>
    ''' Same detach, work, reattach order as for collapse. Without it, expanding child nodes inside
    ''' TVwDatabases_Expand would re-enter this handler once for each node expanded.
    ''' </summary>
    Private Sub TVwDatabases_AfterExpand(sender As Object, e As System.Windows.Forms.TreeViewEventArgs) Handles TVwDatabases.AfterExpand
        Dim TNodeExpanded As TreeNode = e.Node
        RemoveHandler TVwDatabases.AfterExpand, AddressOf TVwDatabases_AfterExpand
        TVwDatabases_Expand(TNodeExpanded)
        AddHandler TVwDatabases.AfterExpand, AddressOf TVwDatabases_AfterExpand
    End Sub

    ''' <summary>
    ''' Passes the whole DragEventArgs, so the worker can read the dragged data and the drop
    ''' position. DragDrop stays detached until the worker returns.
    ''' </summary>
    Private Sub TVwDatabases_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles TVwDatabases.DragDrop
        RemoveHandler TVwDatabases.DragDrop, AddressOf TVwDatabases_DragDrop
        TVwDatabases_Drop(e)
        AddHandler TVwDatabases.DragDrop, AddressOf TVwDatabases_DragDrop
    End Sub

    ''' <summary>
    ''' The worker gets the DragEventArgs on entry, where e.Effect decides whether the tree accepts
    ''' a later drop.
    ''' </summary>
    Private Sub TVwDatabases_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles TVwDatabases.DragEnter
        RemoveHandler TVwDatabases.DragEnter, AddressOf TVwDatabases_DragEnter
        TVwDatabases_Enter(e)
        AddHandler TVwDatabases.DragEnter, AddressOf TVwDatabases_DragEnter
    End Sub

    ''' <summary>
    ''' Hands the label-edit arguments to TVwDatabases_Edit, which can read e.Label and set
    ''' e.CancelEdit to reject the new text.
    ''' </summary>
    Private Sub TVwDatabases_AfterLabelEdit(sender As Object, e As System.Windows.Forms.NodeLabelEditEventArgs) Handles TVwDatabases.AfterLabelEdit
        RemoveHandler TVwDatabases.AfterLabelEdit, AddressOf TVwDatabases_AfterLabelEdit
        TVwDatabases_Edit(e)
        AddHandler TVwDatabases.AfterLabelEdit, AddressOf TVwDatabases_AfterLabelEdit
    End Sub

    Private Sub TVwDatabases_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles TVwDatabases.MouseDown
    End Sub

    ''' <summary>
    ''' The worker's Boolean replaces the initial False. For example, if
    ''' TVwDatabases_BeforeExpand_Update returns True, the node stays closed and AfterExpand is not
    ''' raised for it.
    ''' </summary>
    Private Sub TVwDatabases_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TVwDatabases.BeforeExpand
        e.Cancel = False

        Dim TNodeBeforeExpand As TreeNode = e.Node
        ' BeforeExpand is detached while the node is prepared, so expansions caused by that
        ' preparation do not recurse into this handler.
        RemoveHandler TVwDatabases.BeforeExpand, AddressOf TVwDatabases_BeforeExpand
        e.Cancel = TVwDatabases_BeforeExpand_Update(TNodeBeforeExpand)
        AddHandler TVwDatabases.BeforeExpand, AddressOf TVwDatabases_BeforeExpand
    End Sub

    ''' <summary>
    ''' Mirrors BeforeExpand: a True result from TVwDatabases_BeforeCollapse_Update keeps the node
    ''' open, with BeforeCollapse detached while the worker runs.
    ''' </summary>
    Private Sub TVwDatabases_BeforeCollapse(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TVwDatabases.BeforeCollapse

        Dim TNodeBeforeCollapse As TreeNode = e.Node
        RemoveHandler TVwDatabases.BeforeCollapse, AddressOf TVwDatabases_BeforeCollapse
        e.Cancel = TVwDatabases_BeforeCollapse_Update(TNodeBeforeCollapse)
        AddHandler TVwDatabases.BeforeCollapse, AddressOf TVwDatabases_BeforeCollapse

    End Sub

    Private Sub TVwDatabases_AfterSelect(sender As Object, e As System.Windows.Forms.TreeViewEventArgs) Handles TVwDatabases.AfterSelect


    End Sub

    ''' <summary>
    ''' Drawing is delegated with DrawNode detached, so redraws the worker triggers do not re-enter
    ''' this handler while a node is being painted.
    ''' </summary>
    Private Sub TVwDatabases_DrawNode(sender As Object, e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles TVwDatabases.DrawNode
        RemoveHandler TVwDatabases.DrawNode, AddressOf TVwDatabases_DrawNode
        TVwDatabases_Draw(e)
        AddHandler TVwDatabases.DrawNode, AddressOf TVwDatabases_DrawNode
    End Sub
    ''' <summary>
    ''' Help requests on the tree go to TVwDatabases_Help, which gets the HelpEventArgs and can set
    ''' e.Handled.
    ''' </summary>
    Private Sub TVwDatabases_HelpRequested(sender As Object, e As System.Windows.Forms.HelpEventArgs) Handles TVwDatabases.HelpRequested
        RemoveHandler TVwDatabases.HelpRequested, AddressOf TVwDatabases_HelpRequested
        TVwDatabases_Help(e)
        AddHandler TVwDatabases.HelpRequested, AddressOf TVwDatabases_HelpRequested
    End Sub

    ''' <summary>
    ''' Toolbar entry for a new database. TSItemDatabaseAdd in the context menu calls the same
    ''' TSDatabaseNew_Click, so both entry points behave alike.
    ''' </summary>
    Private Sub TSMenDatabaseNew_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseNew.Click
        TSDatabaseNew_Click(sender, e)
    End Sub


    ''' <summary>
    ''' The worker gets the same CancelEventArgs and returns the value assigned to e.Cancel. True
    ''' suppresses the menu, for example when the clicked node does not fit this menu. The other
    ''' Opening handlers below follow this pattern.
    ''' </summary>
    Private Sub ConMenDatabaseAdd_Opening(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles ConMenDatabaseAdd.Opening
        e.Cancel = CMDatabaseAdd_Opening(sender, e)
    End Sub

    ''' <summary>
    ''' Opening of the menu for a single database. Its result decides whether the menu is shown.
    ''' </summary>
    Private Sub ConMenDatabase_Opening(ByVal sender As System.Object, _
                                   ByVal e As System.ComponentModel.CancelEventArgs) _
                               Handles ConMenDatabase.Opening
        e.Cancel = CMDatabase_Opening(sender, e)
    End Sub

    ''' <summary>
    ''' Removes a database connection through TSDatabase_Remove, with sender identifying the menu
    ''' item.
    ''' </summary>
    Private Sub TSItemDatabaseCnnRm_Click(ByVal sender As System.Object, _
                                      ByVal e As System.EventArgs) _
                                  Handles TSItemDatabaseCnnRm.Click
        TSDatabase_Remove(sender, e)
    End Sub

    ''' <summary>
    ''' Opening of the menu on the root node. Items such as remove-all and root layer update live on
    ''' this menu.
    ''' </summary>
    Private Sub ConMenDatabaseRoot_Opening(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles ConMenDatabaseRoot.Opening
        e.Cancel = CMDatabaseRoot_Opening(sender, e)
    End Sub

    ''' <summary>
    ''' Removes all database entries from the root through TSDatabaseRootRmAll_Click.
    ''' </summary>
    Private Sub TSItemDatabaseRootRmAll_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseRootRmAll.Click
        TSDatabaseRootRmAll_Click(sender, e)
    End Sub

    Private Sub TSItemDatabaseCnnEdit_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseCnnEdit.Click
        TSDatabase_Edit(sender, e)
    End Sub

    Private Sub TSItemDatabaseOpen_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseOpen.Click
        TSDatabase_Open(sender, e)
    End Sub

    Private Sub TSItemDatabaseClose_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseClose.Click
        TSDatabase_Close(sender, e)
    End Sub

    ''' <summary>
    ''' Opening of the project menu, whose items follow down to the project properties entry.
    ''' </summary>
    Private Sub ConMenProject_Opening(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles ConMenProject.Opening
        e.Cancel = CMProject_Opening(sender, e)
    End Sub

    Private Sub TSItemProjectOpen_Click(sender As System.Object, e As System.EventArgs) Handles TSItemProjectOpen.Click
        TSProject_Open(sender, e)
    End Sub

    ''' <summary>
    ''' Call has no effect on the result here. The handler only forwards to TSProject_Update.
    ''' </summary>
    Private Sub TSItemProjectUpdate_Click(sender As System.Object, e As System.EventArgs) Handles TSItemProjectUpdate.Click
        Call TSProject_Update(sender, e)
    End Sub

    Private Sub TSItemProjectClose_Click(sender As System.Object, e As System.EventArgs) Handles TSItemProjectClose.Click
        TSProject_Close(sender, e)
    End Sub

    Private Sub TSItemProjectRemove_Click(sender As System.Object, e As System.EventArgs) Handles TSItemProjectRemove.Click
        Call TSProject_Remove(sender, e)
    End Sub

    ''' <summary>
    ''' Opening of the query menu. Its result decides whether the query items below can be reached.
    ''' </summary>
    Private Sub ConMenQuery_Opening(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles ConMenQuery.Opening
        e.Cancel = CMQuery_Opening(sender, e)
    End Sub

    Private Sub TSItemQueryNew_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryNew.Click
        TSQuery_New(sender, e)
    End Sub

    Private Sub TSItemQueryRm_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryRm.Click
        TSQuery_Remove(sender, e)
    End Sub

    Private Sub TSItemQueryRmAll_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryRmAll.Click
        TSQuery_RemoveAll(sender, e)
    End Sub

    ''' <summary>
    ''' Refreshes all queries through TSQuery_UpdA, named as it stands.
    ''' </summary>
    Private Sub TSItemQueryUpdAll_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryUpdAll.Click
        TSQuery_UpdA(sender, e)
    End Sub

    Private Sub TSItemQueryEdt_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryEdt.Click
        TSQuery_Edit(sender, e)
    End Sub

    Private Sub TSItemQueryRename_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryRename.Click
        TSQuery_Rename(sender, e)
    End Sub

    ''' <summary>
    ''' Forwards to TSQuery_Layer. The refresh items for database, project, query, all queries and
    ''' root each call their own worker below.
    ''' </summary>
    Private Sub TSItemQueryLyr_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryLyr.Click
        TSQuery_Layer(sender, e)
    End Sub

    ''' <summary>
    ''' Layer refresh started from the database level.
    ''' </summary>
    Private Sub TSItemDatabaseLyrUpdate_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseLyrUpdate.Click
        TSDatabaseLayer_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Layer refresh started from the project level.
    ''' </summary>
    Private Sub TSItemProjectLyrUpdate_Click(sender As System.Object, e As System.EventArgs) Handles TSItemProjectLyrUpdate.Click
        TSProjectLayer_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Layer refresh for one query.
    ''' </summary>
    Private Sub TSItemQueryLyrUpdate_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryLyrUpdate.Click
        TSQueryLayer_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Layer refresh for all queries at once.
    ''' </summary>
    Private Sub TSItemQueryLyrUpdateAll_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryLyrUpdateAll.Click
        TSQueryLayerAll_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Layer refresh started from the root node.
    ''' </summary>
    Private Sub TSItemDatabaseRootLyrUpdate_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseRootLyrUpdate.Click
        TSDatabaseRootLyr_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Context-menu counterpart of TSItemDatabaseNew and sharing its worker, so changes to
    ''' TSDatabaseNew_Click affect both.
    ''' </summary>
    Private Sub TSItemDatabaseAdd_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseAdd.Click
        TSDatabaseNew_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Forwards the composite action for selected project locations to its worker.
    ''' </summary>
    Private Sub TSItemProjectComSelLoc_Click(sender As System.Object, e As System.EventArgs) Handles TSItemProjectComSelLoc.Click
        TSProjectCompositeSelectedLocations_Click(sender, e)
    End Sub

    ''' <summary>
    ''' General properties entry. Database, query and project properties each have their own worker
    ''' below.
    ''' </summary>
    Private Sub TSItemProps_Click(sender As System.Object, e As System.EventArgs) Handles TSItemProps.Click
        TSProps_Click(sender, e)
    End Sub

    Private Sub TSItemDatabaseProps_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseProps.Click
        TSDatabaseProps(sender, e)
    End Sub

    Private Sub TSItemQueryProps_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryProps.Click
        TSQueryProps(sender, e)
    End Sub

    Private Sub TSItemProjectProps_Click(sender As System.Object, e As System.EventArgs) Handles TSItemProjectProps.Click
        TSProjectProps(sender, e)
    End Sub

    ''' <summary>
    ''' Renames a database connection through TSDatabase_Rename.
    ''' </summary>
    Private Sub TSItemDatabaseCnnRename_Click(sender As System.Object, e As System.EventArgs) Handles TSItemDatabaseCnnRename.Click
        TSDatabase_Rename(sender, e)
    End Sub

    ''' <summary>
    ''' The four extent items choose current, fixed, full or an update of the query extent, each
    ''' through its own worker.
    ''' </summary>
    Private Sub TSItemQueryExtentCurrent_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryExtentCurrent.Click
        TSQueryExtent_Current(sender, e)
    End Sub

    Private Sub TSItemQueryExtentFixed_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryExtentFixed.Click
        TSQueryExtent_Fixed(sender, e)
    End Sub

    Private Sub TSItemQueryExtentFull_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryExtentFull.Click
        TSQueryExtent_Full(sender, e)
    End Sub

    ''' <summary>
    ''' Extent update item, the last of the four extent workers.
    ''' </summary>
    Private Sub TSItemQueryExtentUpdate_Click(sender As System.Object, e As System.EventArgs) Handles TSItemQueryExtentUpdate.Click
        TSQueryExtent_Update(sender, e)
    End Sub
End Class
