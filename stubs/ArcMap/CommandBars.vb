' Stands in for ArcMap's command bars (esriFramework.CommandBars, CommandItem, ComboBoxHook): each
' command, menu and toolbar is created once by its ProgID or class GUID, gets OnCreate with the
' application, and is found again by its ID. ArcMap's own commands here: a few of the feature
' layer context menu's and the Select Features tool.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Public Class HostCommandBars
    Implements ICommandBars

    Friend Const FeatureLayerContextMenu As String = "esriArcMapUI.FeatureLayerContextMenu"
    Friend Const SelectFeaturesTool As String = "esriArcMapUI.SelectFeaturesTool"
    Friend ReadOnly Items As New Dictionary(Of String, HostCommandItem)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>ArcMap's own feature layer context menu with a few of its commands, and its
    ''' Select Features tool.</summary>
    Public Sub New()
        Items(SelectFeaturesTool) = New HostCommandItem(SelectFeaturesTool, New HostSelectTool())
        Dim context As New HostCommandItem(FeatureLayerContextMenu, Nothing)
        Items(FeatureLayerContextMenu) = context
        AddHostCommand(context, "esriArcMapUI.ZoomToLayerCommand", "Zoom To Layer", Sub(layer) HostApplication.Doc.Map.ZoomToFull())
        AddHostCommand(context, "esriArcMapUI.ClearSelectionCommand", "Clear Selected Features", Sub(layer) TryCast(layer, ESRI.ArcGIS.Carto.IFeatureSelection)?.Clear())
        AddHostCommand(context, "esriArcMapUI.RemoveLayerCommand", "Remove", Sub(layer) HostApplication.Doc.Map.DeleteLayer(CType(layer, ESRI.ArcGIS.Carto.ILayer)))
    End Sub

    Private Sub AddHostCommand(bar As HostCommandItem, id As String, caption As String, action As Action(Of Object))
        Items(id) = New HostCommandItem(id, New HostCommand(caption, action))
        bar.Place(Items(id))
    End Sub

    ''' <summary>The item of a command, menu or toolbar; created (once) unless noCreate.</summary>
    Public Function Find(identifier As Object, Optional noRecurse As Boolean = False, Optional noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
        Dim id As String = HostApplication.IdOf(identifier)
        Dim item As HostCommandItem = Nothing
        If Items.TryGetValue(id, item) Then Return item
        Dim t As Type = ClassRegistry.FindClass(id)
        If t Is Nothing Then Return Nothing
        id = If(ClassRegistry.ProgIdOf(t), id)
        If Items.TryGetValue(id, item) OrElse noCreate Then Return item
        item = New HostCommandItem(id, Activator.CreateInstance(t))
        Items(id) = item
        item.Create()
        Return item
    End Function
End Class

''' <summary>A command, menu or toolbar as placed by the host; a menu or toolbar is also a bar of
''' items.</summary>
Public Class HostCommandItem
    Implements ICommandItem, ICommandBar

    Friend ReadOnly Id As String
    Friend ReadOnly Command As Object
    Friend ReadOnly Items As New List(Of HostCommandItem)
    Friend ComboHook As HostComboBoxHook
    Friend Face As Drawing.Image
    Friend FaceSource As Object
    Private m_parent As HostCommandItem

    Friend Sub New(id As String, command As Object)
        Me.Id = id
        Me.Command = command
    End Sub

    Public Property FaceID As Object Implements ICommandItem.FaceID
    Public Property Group As Boolean Implements ICommandItem.Group

    ''' <summary>Calls OnCreate (a combo box gets its hook) and lists a menu's or toolbar's items.</summary>
    Friend Sub Create()
        If TypeOf Command Is IComboBox Then ComboHook = New HostComboBoxHook(CType(Command, IComboBox))
        Try
            If TypeOf Command Is ICommand Then CType(Command, ICommand).OnCreate(If(ComboHook, CObj(HostApplication.Current)))
        Catch ex As Exception
            Trace.WriteLine(Id & ".OnCreate: " & ex.ToString())
        End Try
        Dim def As New HostItemDef()
        Dim count As Integer = If(TypeOf Command Is IMenuDef, CType(Command, IMenuDef).ItemCount, If(TypeOf Command Is IToolBarDef, CType(Command, IToolBarDef).ItemCount, 0))
        For pos As Integer = 0 To count - 1
            If TypeOf Command Is IMenuDef Then CType(Command, IMenuDef).GetItemInfo(pos, def) Else CType(Command, IToolBarDef).GetItemInfo(pos, def)
            Dim child As HostCommandItem = CType(Add(def.ID), HostCommandItem)
            If child IsNot Nothing Then child.Group = def.Group
        Next
    End Sub

    Public ReadOnly Property Name As String Implements ICommandItem.Name
        Get
            Return Id
        End Get
    End Property

    Public ReadOnly Property Caption As String
        Get
            If TypeOf Command Is ICommand Then Return CType(Command, ICommand).Caption
            If TypeOf Command Is IMenuDef Then Return CType(Command, IMenuDef).Caption
            If TypeOf Command Is IToolBarDef Then Return CType(Command, IToolBarDef).Caption
            Return Id
        End Get
    End Property

    Public ReadOnly Property Parent As ICommandBar Implements ICommandItem.Parent
        Get
            Return m_parent
        End Get
    End Property

    Public Sub Delete() Implements ICommandItem.Delete
        If m_parent IsNot Nothing Then m_parent.Items.Remove(Me)
        m_parent = Nothing
    End Sub

    ''' <summary>Runs the command: a tool becomes the current tool first.</summary>
    Public Sub Execute() Implements ICommandItem.Execute
        If TypeOf Command Is ITool Then HostApplication.Current.CurrentTool = Me
        If TypeOf Command Is ICommand Then CType(Command, ICommand).OnClick()
    End Sub

    Public ReadOnly Property Count As Integer Implements ICommandBar.Count
        Get
            Return Items.Count
        End Get
    End Property

    ''' <summary>The item with this ProgID or class GUID on this bar or (unless noRecurse) its menus.</summary>
    Public Function Find(identifier As Object, Optional noRecurse As Boolean = False) As ICommandItem Implements ICommandBar.Find
        Dim id As String = HostApplication.IdOf(identifier)
        Dim t As Type = If(ClassRegistry.IsGuid(id), ClassRegistry.FindClass(id), Nothing)
        If t IsNot Nothing Then id = ClassRegistry.ProgIdOf(t)
        For Each item As HostCommandItem In Items
            If String.Equals(item.Id, id, StringComparison.OrdinalIgnoreCase) Then Return item
            Dim inner As ICommandItem = If(noRecurse, Nothing, item.Find(id))
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>Places the command with this ID at index (the end when index is missing).</summary>
    Public Function Add(identifier As Object, Optional index As Object = Nothing) As ICommandItem Implements ICommandBar.Add
        Return Place(CType(HostApplication.Bars.Find(identifier), HostCommandItem), index)
    End Function

    Friend Function Place(item As HostCommandItem, Optional index As Object = Nothing) As HostCommandItem
        If item Is Nothing Then Return Nothing
        If index Is Nothing OrElse TypeOf index Is Reflection.Missing Then Items.Add(item) Else Items.Insert(CInt(index), item)
        If item.m_parent Is Nothing Then item.m_parent = Me
        Return item
    End Function
End Class

Public Class HostItemDef
    Implements IItemDef

    Public Property ID As String Implements IItemDef.ID
    Public Property Group As Boolean Implements IItemDef.Group
End Class

''' <summary>The list of a combo box on a toolbar: items with their cookies, the selected cookie.</summary>
Public Class HostComboBoxHook
    Implements IComboBoxHook

    Friend ReadOnly Combo As IComboBox
    Friend ReadOnly Texts As New List(Of String)
    Friend ReadOnly Cookies As New List(Of Integer)
    Private m_selected As Integer = -1
    Friend Event Changed()

    Friend Sub New(combo As IComboBox)
        Me.Combo = combo
    End Sub

    Public ReadOnly Property Hook As Object Implements IComboBoxHook.Hook
        Get
            Return HostApplication.Current
        End Get
    End Property

    Public Function Add(item As String, Optional cookie As Object = Nothing) As Integer Implements IComboBoxHook.Add
        Dim c As Integer = If(cookie Is Nothing OrElse TypeOf cookie Is Reflection.Missing, If(Cookies.Count = 0, 0, Cookies.Max() + 1), CInt(cookie))
        Texts.Add(item)
        Cookies.Add(c)
        RaiseEvent Changed()
        Return c
    End Function

    Public Sub Clear() Implements IComboBoxHook.Clear
        Texts.Clear()
        Cookies.Clear()
        m_selected = -1
        RaiseEvent Changed()
    End Sub

    Public Sub [Select](cookie As Integer) Implements IComboBoxHook.Select
        m_selected = cookie
        RaiseEvent Changed()
    End Sub

    Public ReadOnly Property Selected As Integer Implements IComboBoxHook.Selected
        Get
            Return m_selected
        End Get
    End Property

    ''' <summary>The user picked the item at index: it is selected and the combo box is told.</summary>
    Friend Sub UserSelect(index As Integer)
        If index < 0 OrElse Cookies(index) = m_selected Then Return
        m_selected = Cookies(index)
        Combo.OnSelChange(m_selected)
    End Sub
End Class

''' <summary>One of ArcMap's own commands on the layer context menu; it acts on the selected layer.</summary>
Public Class HostCommand
    Implements ICommand

    Private ReadOnly m_caption As String
    Private ReadOnly m_action As Action(Of Object)

    Public Sub New(caption As String, action As Action(Of Object))
        m_caption = caption
        m_action = action
    End Sub

    Public ReadOnly Property Bitmap As Integer Implements ICommand.Bitmap
    Public ReadOnly Property Category As String = "ArcMap" Implements ICommand.Category
    Public ReadOnly Property Checked As Boolean Implements ICommand.Checked
    Public ReadOnly Property Enabled As Boolean = True Implements ICommand.Enabled
    Public ReadOnly Property HelpContextID As Integer Implements ICommand.HelpContextID
    Public ReadOnly Property HelpFile As String = "" Implements ICommand.HelpFile

    Public ReadOnly Property Caption As String Implements ICommand.Caption, ICommand.Message, ICommand.Name, ICommand.Tooltip
        Get
            Return m_caption
        End Get
    End Property

    Public Sub OnClick() Implements ICommand.OnClick
        m_action?.Invoke(HostApplication.Doc.SelectedItem)
    End Sub

    Public Sub OnCreate(hook As Object) Implements ICommand.OnCreate
    End Sub
End Class

''' <summary>ArcMap's Select Features tool: a click or a box dragged on the map selects the features
''' of the visible feature layers under it, anew (a click beside them all clears the selection).</summary>
Public Class HostSelectTool
    Inherits HostCommand
    Implements ITool

    Private m_start As Drawing.Point

    Public Sub New()
        MyBase.New("Select Features", Nothing)
    End Sub

    Public ReadOnly Property Cursor As Integer Implements ITool.Cursor

    Public Function Deactivate() As Boolean Implements ITool.Deactivate
        Return True
    End Function

    Public Sub OnMouseDown(button As Integer, shift As Integer, x As Integer, y As Integer) Implements ITool.OnMouseDown
        m_start = New Drawing.Point(x, y)
    End Sub

    ''' <summary>The box from the press to here selects through the map (which widens it by the
    ''' search tolerance, so a click selects what is under the pointer).</summary>
    Public Sub OnMouseUp(button As Integer, shift As Integer, x As Integer, y As Integer) Implements ITool.OnMouseUp
        Dim map As HostMap = HostApplication.Doc.Map
        Dim p1 As ESRI.ArcGIS.Geometry.IPoint = map.ToMapPoint(m_start.X, m_start.Y), p2 As ESRI.ArcGIS.Geometry.IPoint = map.ToMapPoint(x, y)
        Dim box As New ESRI.ArcGIS.Geometry.Envelope()
        box.PutCoords(p1.X, p1.Y, p2.X, p2.Y)
        map.SelectByShape(box, HostApplication.Current.SelectionEnvironment, False)
    End Sub

    Public Sub OnMouseMove(button As Integer, shift As Integer, x As Integer, y As Integer) Implements ITool.OnMouseMove
    End Sub

    Public Sub OnDblClick() Implements ITool.OnDblClick
    End Sub

    Public Sub OnKeyDown(keyCode As Integer, shift As Integer) Implements ITool.OnKeyDown
    End Sub

    Public Sub OnKeyUp(keyCode As Integer, shift As Integer) Implements ITool.OnKeyUp
    End Sub
End Class
