Partial Public Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef
    Implements ESRI.ArcGIS.Framework.IDockableWindowImageDef
    Implements IXtnExplorer

    ''' <summary>
    ''' Label at top of GeODinDockableWindow
    ''' </summary>
    Friend WithEvents labTools As System.Windows.Forms.Label


    ''' <summary>
    ''' Panel containing database listing
    ''' </summary>
    Friend WithEvents panDatabase As System.Windows.Forms.Panel

    ''' <summary>
    ''' Panel containing system listing
    ''' </summary>
    Friend WithEvents panSystem As System.Windows.Forms.Panel


    ''' <summary>
    ''' Label above system list
    ''' </summary>
    Friend WithEvents labSystem As System.Windows.Forms.Label


    ''' <summary>
    ''' Treeview containing list of databases. Each db is a tree node
    ''' </summary>
    Friend WithEvents TVwDatabases As System.Windows.Forms.TreeView


    ''' <summary>
    ''' Contextmenu item in databases treeview, for creating new database definition
    ''' </summary>
    Friend WithEvents TSItemDatabaseNew As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Separator beneath new database definition item in context menu
    ''' </summary>
    Friend WithEvents TSItemDatabaseSep As System.Windows.Forms.ToolStripSeparator

    ''' <summary>
    ''' Contextmenu shown when rightclicking in databases treeview, but only on blank rows
    ''' </summary>
    Friend WithEvents ConMenDatabaseAdd As System.Windows.Forms.ContextMenuStrip

    ''' <summary>
    ''' Contextmenu shown when rightclicking on database in databases treeview
    ''' </summary>
    Friend WithEvents ConMenDatabase As System.Windows.Forms.ContextMenuStrip


    ''' <summary>
    ''' Delete database from database treeview menu item in context menu
    ''' </summary>
    Friend WithEvents TSItemDatabaseCnnRm As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Contextmenu shown when right-clicking on databases container root in databases treeview
    ''' </summary>
    Friend WithEvents ConMenDatabaseRoot As System.Windows.Forms.ContextMenuStrip


    ''' <summary>
    ''' Delete all databases item in databases root container contextmenu
    ''' </summary>
    Friend WithEvents TSItemDatabaseRootRmAll As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Edit database connectionstring in database treeview context menu
    ''' </summary>
    Friend WithEvents TSItemDatabaseCnnEdit As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Open database in database treeview context menu
    ''' </summary>
    Friend WithEvents TSItemDatabaseOpen As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Close database in database treeview context menu
    ''' </summary>
    Friend WithEvents TSItemDatabaseClose As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Contextmenu shown when rightclicking on projects container
    ''' </summary>
    Friend WithEvents ConMenProject As System.Windows.Forms.ContextMenuStrip

    ''' <summary>
    ''' Opens project
    ''' </summary>
    Friend WithEvents TSItemProjectOpen As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Update project item in project context menu
    ''' </summary>
    Friend WithEvents TSItemProjectUpdate As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Closes project in project treeview
    ''' </summary>
    Friend WithEvents TSItemProjectClose As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Removes project from project treeview
    ''' </summary>
    Friend WithEvents TSItemProjectRemove As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Queries in project menu
    ''' </summary>
    Friend WithEvents ConMenQuery As System.Windows.Forms.ContextMenuStrip


    ''' <summary>
    ''' New item in querymenu
    ''' </summary>
    Friend WithEvents TSItemQueryNew As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Removes query from project treeview
    ''' </summary>
    Friend WithEvents TSItemQueryRm As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Remove all querys from project treeview
    ''' </summary>
    Friend WithEvents TSItemQueryRmAll As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Update all querys in project menu
    ''' </summary>
    Friend WithEvents TSItemQueryUpdAll As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Edit query definition
    ''' </summary>
    Friend WithEvents TSItemQueryEdt As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Rename query query menu
    ''' </summary>
    Friend WithEvents TSItemQueryRename As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Adds query as layer to the ArcMap layers list
    ''' </summary>
    Friend WithEvents TSItemQueryLyr As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Updates layername property definition in database context menu
    ''' </summary>
    Friend WithEvents TSItemDatabaseLyrUpdate As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Separator above layername update in database context menu
    ''' </summary>
    Friend WithEvents TSItemDatabaseLyrSeparator As System.Windows.Forms.ToolStripSeparator

    ''' <summary>
    ''' Updates layername property definitions for as many recordsources as possible from a selected project (in database context menu)
    ''' </summary>
    Friend WithEvents TSItemProjectLyrUpdate As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Separator above project menu item in database context menu
    ''' </summary>
    Friend WithEvents TSItemProjectLyrSeparator As System.Windows.Forms.ToolStripSeparator

    ''' <summary>
    ''' Updates layername for querydefinitions
    ''' </summary>
    Friend WithEvents TSItemQueryLyrUpdate As System.Windows.Forms.ToolStripMenuItem


    ''' <summary>
    ''' Updates layername in all querydefs for a project
    ''' </summary>
    Friend WithEvents TSItemQueryLyrUpdateAll As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Separtor above query-updating menu items in querymenu
    ''' </summary>
    Friend WithEvents TSItemQueryLyrSeparator As System.Windows.Forms.ToolStripSeparator

    ''' <summary>
    ''' Updates layername property definition in database root context menu
    ''' </summary>
    Friend WithEvents TSItemDatabaseRootLyrUpdate As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Separator above layername update in database context menu
    ''' </summary>
    Friend WithEvents TSItemDatabaseRootLyrSeparator As System.Windows.Forms.ToolStripSeparator

    ''' <summary>
    ''' Menu item for adding database definition from database treeview context menu
    ''' </summary>
    Friend WithEvents TSItemDatabaseAdd As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Menu item for selecting project for import from project menu
    ''' </summary>
    Friend WithEvents TSItemProjectComSelLoc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
End Class
