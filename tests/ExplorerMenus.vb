Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Forms
Imports ArcMapClassGeODin

''' <summary>
''' Opens the Explorer's context menus as the tree does before it shows one: its Opening handler
''' runs (Mono's menus cannot be opened from a test).
''' </summary>
Public Module ExplorerMenus

    ''' <summary>Runs the Opening handler of a menu of the Explorer, named as its field (ConMenQuery).</summary>
    Public Sub Opening(Menu As String)
        Dim DW = GeODinModule.gGeODin.DockWin
        Dim Handler = GetType(GeODinDockableWindow).GetMethod(Menu & "_Opening", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim Sender = GetType(GeODinDockableWindow).GetProperty(Menu, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(DW)
        Handler.Invoke(DW, {Sender, New CancelEventArgs()})
    End Sub

    ''' <summary>Right-click on a node: it is selected, the mouse is over it and the menu opens.</summary>
    Public Sub RightClick(Node As TreeNode, Menu As String)
        Dim Tree = GeODinModule.gGeODin.DockWin.TVwDatabases
        Tree.SelectedNode = Node
        Cursor.Position = Tree.PointToScreen(New Drawing.Point(Node.Bounds.X + 2, Node.Bounds.Y + Node.Bounds.Height \ 2))
        Opening(Menu)
    End Sub

End Module
