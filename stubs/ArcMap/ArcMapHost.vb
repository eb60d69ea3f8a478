' Stands in for ArcMap (ArcMap.exe): the main window with the extension's root menus and
' toolbars, Full Extent and the Select Features tool, a table of contents, a plain map view, the
' docked windows stacked beside it (all that show are in view) and a Customize menu; it loads the
' extension's dll and starts its extensions.
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Public NotInheritable Class ArcMapHost

    Private Sub New()
    End Sub

    ''' <summary>The extension, built beside the host.</summary>
    Public Shared ReadOnly Property DefaultExtensionPath As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ArcMapClassGeODin.dll")
        End Get
    End Property

    ''' <summary>ArcMap.exe [extension.dll] [document]</summary>
    <STAThread>
    Public Shared Sub Main(args As String())
        Application.EnableVisualStyles()
        GeODin.GeODinInstall.Run()
        ' ArcMap.exe takes a document path but no extension dll. Here the first argument ending in
        ' .dll names the extension assembly, and the first other argument, if any, is opened as
        ' the document.
        Dim dll As String = Array.Find(args, Function(a) a.EndsWith(".dll", StringComparison.OrdinalIgnoreCase))
        Start(If(dll, DefaultExtensionPath), True, Array.Find(args, Function(a) a IsNot dll))
        Application.Run(HostApplication.Window)
    End Sub

    ''' <summary>Creates the application, document, map and main window, loads the extension dll,
    ''' starts each extension class in it (Startup, then State enabled), builds the bars, fires
    ''' NewDocument (or opens the document), then Initialized. The window shows when showWindow.</summary>
    Public Shared Function Start(dllPath As String, showWindow As Boolean, Optional document As String = Nothing) As HostApplication
        HostApplication.Current = New HostApplication()
        HostApplication.Doc = New HostDocument()
        HostApplication.Bars = New HostCommandBars()
        HostApplication.Extensions.Clear()
        HostApplication.DockWindows.Clear()
        HostApplication.Tool = Nothing
        HostApplication.IsInitialized = False
        HostApplication.Window = New MainForm()
        ' Extensions here are every concrete IExtension class in this one assembly, each created
        ' at startup. ArcMap instead starts the extensions registered in its component category,
        ' whichever dlls they are in.
        HostApplication.ExtensionAssembly = Assembly.LoadFrom(dllPath)
        ClassRegistry.Types.Clear()
        For Each t As Type In ClassRegistry.LoadableTypes(HostApplication.ExtensionAssembly)
            If Not t.IsClass OrElse t.IsAbstract OrElse Not GetType(IExtension).IsAssignableFrom(t) Then Continue For
            Dim extension As Object = Activator.CreateInstance(t)
            HostApplication.Extensions.Add(extension)
            Dim initializationData As Object = HostApplication.Current
            CType(extension, IExtension).Startup(initializationData)
            ' Every configurable extension is switched to enabled here, whereas ArcMap restores
            ' the state chosen in its Extensions dialog.
            If TypeOf extension Is IExtensionConfig Then CType(extension, IExtensionConfig).State = esriExtensionState.esriESEnabled
        Next
        HostApplication.Window.BuildBars()
        If String.IsNullOrEmpty(document) Then HostApplication.Current.NewDocument(False) Else HostApplication.Current.OpenDocument(document)
        HostApplication.Current.RaiseInitialized()
        If showWindow Then HostApplication.Window.Show()
        Return HostApplication.Current
    End Function

    ''' <summary>Closes the document and shuts the extensions down, as ArcMap does on exit.</summary>
    Public Shared Sub Shutdown()
        If HostApplication.Extensions.Count = 0 Then Return
        HostApplication.Doc.Close()
        For Each extension As IExtension In HostApplication.Extensions
            extension.Shutdown()
        Next
        HostApplication.Extensions.Clear()
    End Sub
End Class

''' <summary>The map view: draws the map and hands mouse and keys to the current tool.</summary>
Public Class MapView
    Inherits Panel

    Public Sub New()
        DoubleBuffered = True
        SetStyle(ControlStyles.Selectable, True)
        BackColor = Color.White
    End Sub

    Private Shared Function Tool() As ITool
        Return If(HostApplication.Tool Is Nothing, Nothing, TryCast(CType(HostApplication.Tool, HostCommandItem).Command, ITool))
    End Function

    Private Shared Function ShiftOf(keys As Keys) As Integer
        Return If((keys And Keys.Shift) <> 0, 1, 0) Or If((keys And Keys.Control) <> 0, 2, 0) Or If((keys And Keys.Alt) <> 0, 4, 0)
    End Function

    Private Shared Function ButtonOf(b As MouseButtons) As Integer
        Return If((b And MouseButtons.Left) <> 0, 1, 0) Or If((b And MouseButtons.Right) <> 0, 2, 0) Or If((b And MouseButtons.Middle) <> 0, 4, 0)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        HostApplication.Doc.Map.Draw(e.Graphics)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        Focus()
        If Tool() IsNot Nothing Then Tool().OnMouseDown(ButtonOf(e.Button), ShiftOf(ModifierKeys), e.X, e.Y)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        Dim p As ESRI.ArcGIS.Geometry.IPoint = HostApplication.Doc.Map.ToMapPoint(e.X, e.Y)
        HostApplication.Window.Status.Text = String.Format("{0:0.###}  {1:0.###}", p.X, p.Y)
        If Tool() IsNot Nothing Then Tool().OnMouseMove(ButtonOf(e.Button), ShiftOf(ModifierKeys), e.X, e.Y)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        If Tool() IsNot Nothing Then Tool().OnMouseUp(ButtonOf(e.Button), ShiftOf(ModifierKeys), e.X, e.Y)
    End Sub

    Protected Overrides Sub OnDoubleClick(e As EventArgs)
        If Tool() IsNot Nothing Then Tool().OnDblClick()
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If Tool() IsNot Nothing Then Tool().OnKeyDown(e.KeyCode, ShiftOf(e.Modifiers))
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        If Tool() IsNot Nothing Then Tool().OnKeyUp(e.KeyCode, ShiftOf(e.Modifiers))
    End Sub
End Class

''' <summary>ArcMap's main window.</summary>
Public Class MainForm
    Inherits Form

    Friend ReadOnly Toc As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False, .CheckBoxes = True}
    Friend ReadOnly MapView As New MapView With {.Dock = DockStyle.Fill}
    Friend ReadOnly Status As New ToolStripStatusLabel()
    Private ReadOnly m_menu As New MenuStrip()
    Private ReadOnly m_dock As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1}
    Private ReadOnly m_split As New SplitContainer With {.Dock = DockStyle.Fill, .FixedPanel = FixedPanel.Panel1}
    Private ReadOnly m_viewSplit As New SplitContainer With {.Dock = DockStyle.Fill, .Panel2Collapsed = True, .FixedPanel = FixedPanel.Panel2}
    Private ReadOnly m_panes As New Dictionary(Of HostDockableWindow, Panel)
    Private ReadOnly m_roots As New List(Of HostCommandItem)
    Private ReadOnly m_buttons As New List(Of ToolStripItem)
    Private WithEvents m_timer As New Timer With {.Interval = 500}
    Private WithEvents m_context As New ContextMenuStrip()
    Private m_refreshing As Boolean

    Public Sub New()
        Text = "ArcMap"
        Size = New Size(1200, 800)
        m_viewSplit.Panel1.Controls.Add(MapView)
        m_viewSplit.Panel2.Controls.Add(m_dock)
        m_split.Panel1.Controls.Add(Toc)
        m_split.Panel2.Controls.Add(m_viewSplit)
        Controls.Add(m_split)
        m_split.SplitterDistance = 220
        Dim statusBar As New StatusStrip()
        statusBar.Items.Add(Status)
        Controls.Add(statusBar)
        Dim file As New ToolStripMenuItem("&File")
        file.DropDownItems.Add("&New", Nothing, Sub() HostApplication.Current.NewDocument(False))
        file.DropDownItems.Add("&Open...", Nothing, Sub() HostApplication.Current.OpenDocument(""))
        file.DropDownItems.Add("&Save", Nothing, Sub() SaveAs(HostApplication.Doc.Path))
        file.DropDownItems.Add("Save &As...", Nothing, Sub() SaveAs(""))
        file.DropDownItems.Add("E&xit", Nothing, Sub() Close())
        m_menu.Items.Add(file)
        Dim customize As New ToolStripMenuItem("&Customize")
        customize.DropDownItems.Add("")
        AddHandler customize.DropDownOpening, Sub() FillCustomize(customize)
        m_menu.Items.Add(customize)
        AddHandler Toc.AfterSelect, AddressOf Toc_AfterSelect
        AddHandler Toc.AfterCheck, AddressOf Toc_AfterCheck
        AddHandler Toc.NodeMouseClick, AddressOf Toc_NodeMouseClick
    End Sub

    ''' <summary>The root menus (IRootLevelMenu) go on the menu bar, each toolbar on its own strip,
    ''' beside the host's Full Extent button and Select Features tool.</summary>
    Friend Sub BuildBars()
        Dim host As New ToolStrip()
        host.Items.Add("Full Extent", Nothing, Sub() HostApplication.Doc.Map.ZoomToFull())
        host.Items.Add(ToolItemFor(CType(HostApplication.Bars.Find(HostCommandBars.SelectFeaturesTool), HostCommandItem)))
        Controls.Add(host)
        For Each t As Type In ClassRegistry.LoadableTypes(HostApplication.ExtensionAssembly)
            Dim id As String = ClassRegistry.ProgIdOf(t)
            If id Is Nothing OrElse t.IsAbstract Then Continue For
            If GetType(IRootLevelMenu).IsAssignableFrom(t) AndAlso GetType(IMenuDef).IsAssignableFrom(t) Then
                Dim root As HostCommandItem = CType(HostApplication.Bars.Find(id), HostCommandItem)
                m_roots.Add(root)
                ' Root-level menus go straight onto the menu bar, just before Customize. In
                ' ArcMap, IRootLevelMenu only lists the menu under the Customize dialog's Menus
                ' category, and the user has to place it.
                m_menu.Items.Insert(m_menu.Items.Count - 1, MenuItemFor(root))
            ElseIf GetType(IToolBarDef).IsAssignableFrom(t) Then
                Dim bar As HostCommandItem = CType(HostApplication.Bars.Find(id), HostCommandItem)
                m_roots.Add(bar)
                Dim strip As New ToolStrip()
                strip.Items.Add(New ToolStripLabel(bar.Caption) With {.ForeColor = Color.Gray})
                For Each item As HostCommandItem In bar.Items
                    If item.Group Then strip.Items.Add(New ToolStripSeparator())
                    strip.Items.Add(ToolItemFor(item))
                Next
                Controls.Add(strip)
            End If
        Next
        Controls.Add(m_menu)
        MainMenuStrip = m_menu
        m_timer.Start()
    End Sub

#Region "Menus and toolbars"

    Private Function MenuItemFor(item As HostCommandItem) As ToolStripMenuItem
        Dim mi As New ToolStripMenuItem(item.Caption) With {.Tag = item}
        If TypeOf item.Command Is ICommand Then
            AddHandler mi.Click, Sub() Run(item)
        Else
            mi.DropDownItems.Add("")
            AddHandler mi.DropDownOpening, Sub() FillMenu(mi.DropDownItems, item)
            AddHandler mi.DropDownClosed, Sub() CloseMenu(item)
        End If
        Return mi
    End Function

    ''' <summary>Lists a menu's items with fresh states; IMenuItem commands get OnPopup first.</summary>
    Private Sub FillMenu(items As ToolStripItemCollection, bar As HostCommandItem)
        items.Clear()
        For Each item As HostCommandItem In bar.Items
            If TypeOf item.Command Is IMenuItem Then CType(item.Command, IMenuItem).OnPopup(bar)
            If item.Group AndAlso items.Count > 0 Then items.Add(New ToolStripSeparator())
            Dim mi As ToolStripMenuItem = MenuItemFor(item)
            UpdateState(mi, item)
            items.Add(mi)
        Next
    End Sub

    Private Sub CloseMenu(bar As HostCommandItem)
        For Each item As HostCommandItem In bar.Items
            If TypeOf item.Command Is IMenuItem Then CType(item.Command, IMenuItem).OnClose()
        Next
    End Sub

    ''' <summary>A button, a combo box (IComboBox) or a drop-down menu on a toolbar.</summary>
    Private Function ToolItemFor(item As HostCommandItem) As ToolStripItem
        Dim ti As ToolStripItem
        If item.ComboHook IsNot Nothing Then
            Dim hook As HostComboBoxHook = item.ComboHook
            Dim combo As New ToolStripComboBox() With {.DropDownStyle = If(hook.Combo.Editable, ComboBoxStyle.DropDown, ComboBoxStyle.DropDownList)}
            combo.Width = TextRenderer.MeasureText(If(hook.Combo.Width, "WWWWWWWWWW"), combo.Font).Width
            AddHandler hook.Changed, Sub() SyncCombo(combo, hook)
            AddHandler combo.SelectedIndexChanged, Sub() If Not m_refreshing Then hook.UserSelect(combo.SelectedIndex)
            AddHandler combo.TextUpdate, Sub() hook.Combo.OnEditChange(combo.Text)
            AddHandler combo.GotFocus, Sub() hook.Combo.OnFocus(True)
            AddHandler combo.LostFocus, Sub() hook.Combo.OnFocus(False)
            AddHandler combo.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then hook.Combo.OnEnter()
            SyncCombo(combo, hook)
            ti = combo
        ElseIf TypeOf item.Command Is ICommand Then
            ti = New ToolStripButton(item.Caption)
            AddHandler ti.Click, Sub() Run(item)
        Else
            Dim dd As New ToolStripDropDownButton(item.Caption)
            dd.DropDownItems.Add("")
            AddHandler dd.DropDownOpening, Sub() FillMenu(dd.DropDownItems, item)
            AddHandler dd.DropDownClosed, Sub() CloseMenu(item)
            ti = dd
        End If
        ti.Tag = item
        UpdateState(ti, item)
        m_buttons.Add(ti)
        Return ti
    End Function

    Private Sub SyncCombo(combo As ToolStripComboBox, hook As HostComboBoxHook)
        m_refreshing = True
        combo.Items.Clear()
        combo.Items.AddRange(hook.Texts.ToArray())
        combo.SelectedIndex = hook.Cookies.IndexOf(hook.Selected)
        m_refreshing = False
    End Sub

    ''' <summary>Caption, tooltip, enabled, checked (a tool while it is current) and face.</summary>
    Private Sub UpdateState(ti As ToolStripItem, item As HostCommandItem)
        Dim cmd As ICommand = TryCast(item.Command, ICommand)
        If cmd Is Nothing Then Return
        Try
            ti.Enabled = cmd.Enabled
            ti.ToolTipText = cmd.Tooltip
            If TypeOf ti Is ToolStripComboBox Then Return
            ti.Text = cmd.Caption
            Dim isChecked As Boolean = cmd.Checked OrElse item Is HostApplication.Tool
            If TypeOf ti Is ToolStripMenuItem Then CType(ti, ToolStripMenuItem).Checked = isChecked
            If TypeOf ti Is ToolStripButton Then CType(ti, ToolStripButton).Checked = isChecked
            ti.Image = FaceOf(item, cmd)
            If TypeOf ti Is ToolStripButton Then ti.DisplayStyle = If(ti.Image Is Nothing, ToolStripItemDisplayStyle.Text, ToolStripItemDisplayStyle.Image)
        Catch ex As Exception
            ti.Enabled = False
            Trace.WriteLine(item.Id & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>The FaceID picture when one is set, else the command's bitmap (read once). A
    ''' base command's bitmap is taken from its m_bitmap: under 64-bit Mono the Integer handle of
    ''' ICommand.Bitmap cannot carry the GDI+ pointer.</summary>
    Private Shared Function FaceOf(item As HostCommandItem, cmd As ICommand) As Image
        If item.FaceID IsNot Nothing AndAlso item.FaceID IsNot item.FaceSource Then
            item.FaceSource = item.FaceID
            item.Face = CType(item.FaceID, stdole.StdPicture).Bitmap
        ElseIf item.FaceSource Is Nothing Then
            item.FaceSource = cmd
            ' Only commands derived from BaseCommand get a picture here, and any other command
            ' shows text only. ArcMap draws the ICommand.Bitmap of any command.
            item.Face = CType(BaseField(cmd, GetType(BaseCommand), "m_bitmap"), Image)
        End If
        Return item.Face
    End Function

    ''' <summary>A protected field of an ADF base class; Nothing for other commands.</summary>
    Private Shared Function BaseField(cmd As Object, baseClass As Type, name As String) As Object
        If Not baseClass.IsInstanceOfType(cmd) Then Return Nothing
        Return baseClass.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(cmd)
    End Function

    ''' <summary>Runs a command; a tool becomes the current tool and its cursor shows on the map.</summary>
    Private Sub Run(item As HostCommandItem)
        Try
            item.Execute()
            If TypeOf item.Command Is ITool AndAlso item Is HostApplication.Tool Then
                ' The map cursor comes from BaseTool's m_cursor, or falls back to a cross. ArcMap
                ' uses the handle from ITool.Cursor, so a tool not derived from BaseTool would
                ' show its own cursor there.
                MapView.Cursor = If(CType(BaseField(item.Command, GetType(BaseTool), "m_cursor"), Cursor), Cursors.Cross)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, ex.ToString(), item.Caption)
        End Try
        m_timer_Tick(Nothing, Nothing)
    End Sub

    Private Sub m_timer_Tick(sender As Object, e As EventArgs) Handles m_timer.Tick
        For Each ti As ToolStripItem In m_buttons
            UpdateState(ti, CType(ti.Tag, HostCommandItem))
        Next
    End Sub

    ''' <summary>Every command and menu of the extension that sits on no bar, by category.</summary>
    Private Sub FillCustomize(customize As ToolStripMenuItem)
        customize.DropDownItems.Clear()
        For Each t As Type In ClassRegistry.LoadableTypes(HostApplication.ExtensionAssembly)
            Dim id As String = ClassRegistry.ProgIdOf(t)
            If id Is Nothing OrElse t.IsAbstract OrElse Not (GetType(ICommand).IsAssignableFrom(t) OrElse GetType(IMenuDef).IsAssignableFrom(t)) Then Continue For
            Dim item As HostCommandItem = CType(HostApplication.Bars.Find(id), HostCommandItem)
            If item.Parent IsNot Nothing OrElse m_roots.Contains(item) Then Continue For
            Dim category As String = If(TypeOf item.Command Is ICommand, CType(item.Command, ICommand).Category, "Menus")
            Dim group As ToolStripMenuItem = customize.DropDownItems.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(g) g.Text = category)
            If group Is Nothing Then
                group = New ToolStripMenuItem(category)
                customize.DropDownItems.Add(group)
            End If
            ' Clicking a command in this Customize menu runs it at once. ArcMap's Customize dialog
            ' instead lets the user drag commands onto menus and toolbars.
            Dim mi As ToolStripMenuItem = MenuItemFor(item)
            UpdateState(mi, item)
            group.DropDownItems.Add(mi)
        Next
    End Sub

#End Region

#Region "Table of contents, document and docked windows"

    ''' <summary>Lists the map's layers, selects the document's selected item, shows the title.</summary>
    Friend Sub RefreshAll()
        m_refreshing = True
        Dim map As HostMap = HostApplication.Doc.Map
        Toc.Nodes.Clear()
        Dim root As TreeNode = Toc.Nodes.Add(map.Name)
        root.Checked = True
        For Each layer As ILayer In map.LayerList
            Dim node As TreeNode = root.Nodes.Add(layer.Name)
            node.Tag = layer
            node.Checked = layer.Visible
            If layer Is HostApplication.Doc.SelectedItem Then Toc.SelectedNode = node
        Next
        root.Expand()
        m_refreshing = False
        Dim name As String = If(HostApplication.Doc.Path = "", "Untitled", Path.GetFileName(HostApplication.Doc.Path))
        Text = name & If(HostApplication.Doc.Dirty, "*", "") & " - ArcMap"
        map.Refresh()
    End Sub

    Private Sub Toc_AfterSelect(sender As Object, e As TreeViewEventArgs)
        If Not m_refreshing Then CType(HostApplication.Doc, ESRI.ArcGIS.ArcMapUI.IMxDocument).CurrentContentsView.SelectedItem = e.Node.Tag
    End Sub

    Private Sub Toc_AfterCheck(sender As Object, e As TreeViewEventArgs)
        If m_refreshing OrElse e.Node.Tag Is Nothing Then Return
        CType(e.Node.Tag, ILayer).Visible = e.Node.Checked
        HostApplication.Doc.Map.Refresh()
    End Sub

    ''' <summary>Right-click on a feature layer: it is selected and its context menu shows.</summary>
    Private Sub Toc_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs)
        ' Only feature layers get a context menu here, while ArcMap also shows context menus for
        ' other layers and for the data frame.
        If e.Button <> MouseButtons.Right OrElse Not TypeOf e.Node.Tag Is IFeatureLayer Then Return
        Toc.SelectedNode = e.Node
        FillMenu(m_context.Items, ContextBar())
        m_context.Show(Toc, e.Location)
    End Sub

    Private Shared Function ContextBar() As HostCommandItem
        Return CType(HostApplication.Bars.Find(HostCommandBars.FeatureLayerContextMenu), HostCommandItem)
    End Function

    Private Sub m_context_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles m_context.Closed
        CloseMenu(ContextBar())
    End Sub

    Private Sub SaveAs(file As String)
        If file = "" Then
            Using dialog As New SaveFileDialog() With {.Filter = "ArcMap documents (*.mxd)|*.mxd|All files|*.*"}
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                file = dialog.FileName
            End Using
        End If
        HostApplication.Current.SaveDocument(file)
    End Sub

    ''' <summary>A docked window shows beside the map under its caption; the windows that show are
    ''' stacked there, each in an equal share of the height (the TOC always shows).</summary>
    Friend Sub ShowDocked(window As HostDockableWindow, show As Boolean)
        If window.Content Is Nothing OrElse window.Content Is Toc Then Return
        Dim pane As Panel = Nothing
        If Not m_panes.TryGetValue(window, pane) Then
            If Not show Then Return
            pane = New Panel With {.Dock = DockStyle.Fill}
            window.Content.Dock = DockStyle.Fill
            pane.Controls.Add(window.Content)
            pane.Controls.Add(New Label With {.Text = window.Caption, .Dock = DockStyle.Top, .BackColor = SystemColors.ActiveCaption, .ForeColor = SystemColors.ActiveCaptionText})
            m_panes(window) = pane
        End If
        ' Showing a window that shows (as each property refresh does) changes nothing.
        If m_dock.Controls.Contains(pane) = show Then Return
        If show Then m_dock.Controls.Add(pane) Else m_dock.Controls.Remove(pane)
        m_dock.RowStyles.Clear()
        m_dock.RowCount = Math.Max(m_dock.Controls.Count, 1)
        For row As Integer = 1 To m_dock.Controls.Count
            m_dock.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F / m_dock.Controls.Count))
        Next
        m_viewSplit.Panel2Collapsed = m_dock.Controls.Count = 0
        If Not m_viewSplit.Panel2Collapsed Then m_viewSplit.SplitterDistance = Math.Max(100, m_viewSplit.Width - 380)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        m_timer.Stop()
        ArcMapHost.Shutdown()
        MyBase.OnFormClosed(e)
    End Sub

#End Region

End Class
