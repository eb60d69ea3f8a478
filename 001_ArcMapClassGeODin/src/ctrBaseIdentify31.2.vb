' Base code: ESRI Icon Add-in Demo 
'
Option Explicit On
Option Strict On
Option Infer Off

Imports Drametix.GeODinXtn_Utility

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI

Imports GeODinObject

<Microsoft.VisualBasic.ComClass("5e0d1658-c7f0-4290-b789-1b9f8e7f818e", "ed5dc88a-2203-49cd-b596-0a2d858f0e4d", "312ce082-7435-4062-adf2-4744351811bd")> _
<System.Runtime.InteropServices.ProgId("ArcMapClassGeODin.ctrBaseIdentify31")> _
Partial Public Class ctrBaseIdentify31
	Inherits System.Windows.Forms.UserControl
    Implements IDockableWindowDef
    Implements IBaseIdentifyUI

#Region "Component Category Registrations"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and hands the type to the category helper
    ''' below, so ArcMap lists this control among its dockable windows.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub
    ''' <summary>
    ''' Runs at COM unregistration and removes the same category entry again.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False), System.Runtime.InteropServices.ComUnregisterFunction()> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces around the GUID, giving a
        ' key of the form HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxDockableWindows.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxDockableWindows.Unregister(regKey)
    End Sub
#End Region
	''' <summary>
	''' Must match the first GUID in the ComClass attribute, because DockableWindow looks up the
	''' hosting window by this value.
	''' </summary>
	Public Shared ReadOnly Property GUID() As String
		Get
            Return "{5e0d1658-c7f0-4290-b789-1b9f8e7f818e}"
		End Get
	End Property

    ''' <summary>
    ''' Finds the ArcMap window that hosts this control by asking the application's dockable window
    ''' manager for the window registered under GUID. Returns Nothing when the application does not
    ''' expose that manager. It needs m_application, which is set in OnCreate.
    ''' </summary>
    Private ReadOnly Property DockableWindow() As IDockableWindow
        Get
            Dim pDockMgr As IDockableWindowManager
            Dim pID As UID

            pDockMgr = CType(m_application, IDockableWindowManager)
            If (IsNothing(pDockMgr)) Then Return Nothing

            pID = New UID()
            pID.Value = ctrBaseIdentify31.GUID
            Return pDockMgr.GetDockableWindow(pID)
        End Get
    End Property
    'GeODin extension

    'ESRI application for accessing mapdocument etc

    'Holds the options and supplies the office.

    Public Sub New()
		'
		' The Me.InitializeComponent call is required for Windows Forms designer support.
		'
		Me.InitializeComponent()
        '
        m_extension = GeODinExtension.GetGeODinExtension
		
	End Sub

    ''' <summary>
    ''' Reads the focus map of the current document afresh on each access, so flash, pan and zoom
    ''' act on whichever map has focus at that moment.
    ''' </summary>
    Private ReadOnly Property ActiveView() As IActiveView
        Get
            Dim pMxdoc As IMxDocument
            Dim pMap As IMap
            Dim pActiveView As IActiveView

            pMxdoc = CType(m_application.Document, IMxDocument)
            pMap = pMxdoc.FocusMap
            pActiveView = CType(pMap, IActiveView)
            Return pActiveView

        End Get
    End Property

    '''''
    'begin IBaseIdentifyUI Disable and Enable
    '''''
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            ' The caption is taken from the extension's resource lookup under the key shown.
            Return m_extension.GetResTitle("ctrBaseIdentify_Caption", "")
        End Get
    End Property
    Public ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            ' Reading Handle creates the control's window handle if there is none yet; ArcMap uses
            ' this handle to place the control inside the dockable window.
            ChildHWND = Me.Handle.ToInt32
        End Get
    End Property
    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
        Get
            Name1 = Me.Name
        End Get
    End Property

    ''' <summary>
    ''' ArcMap calls this once, with the application as hook. m_application must be set before the
    ''' setup calls, because tvwIdentified_Setup casts it and later properties read it. m_options
    ''' created here is the object that showFrmBaseIdentifyOptions later passes to the dialog. The
    ''' window ends up disabled until a tool enables it.
    ''' </summary>
    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate

        m_application = CType(hook, IApplication)

        'Create options
        Me.m_options = New BaseIdentifyOptions

        cboIdentifyFrom_Setup()
        tvwIdentified_Setup()
        cmnIdebtified_Setup()
        lvwIDNode_Setup()

        'Set the right visibility of the IdentifyNode options
        Dim Item As Control
        ' At start only panIDNode stays visible in the right panel. picIDNode_Update and
        ' lvwIDNode_update later switch the panel to the picture or the list in the same way.
        For Each Item In cntIdentified.Panel2.Controls
            Item.Visible = Item.Equals(panIDNode)
        Next

        'UI interface like ctrBaseIdentify should not be enabled before a 
        'operation Enabled by a tool which is not always the case during 
        'dockable window startup!
        Me.Disable()

    End Sub
    Public Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy

    End Sub
    Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            ' Returning the control itself lets callers reach this instance, and its
            ' IBaseIdentifyUI methods, through the dockable window's user data.
            Return Me
        End Get
    End Property
    ''' <summary>
    ''' The selection is read live, so every check against ComToolShowImage in this class reflects
    ''' the tool chosen at that moment.
    ''' </summary>
    Public ReadOnly Property ComTool() As GeODinObject.ComToolBase Implements IBaseIdentifyUI.ComTool
        Get
            'Return the tool that is selected in cboComtools
            Return cboComTools.GetCboComTools.SelectedTool
        End Get
    End Property
    ''' <summary>
    ''' Disabling the UserControl also disables all of its child controls.
    ''' </summary>
    Public Sub Disable() Implements IBaseIdentifyUI.Disable
        Me.Enabled = False
    End Sub
    Public Sub Enable() Implements IBaseIdentifyUI.Enable
        Me.Enabled = True
    End Sub
    ''' <summary>
    ''' Maps the combo box selection to layers. The first _cboIdentifyFrom_Offset entries (four,
    ''' from cboIdentifyFrom_Setup) are generic choices with no layer, and every entry after them
    ''' wraps one real layer. Example: with offset 4 and layers A, B, C at indices 4 to 6, index 0
    ''' returns [A] and index 5 returns [B]. With no selection (-1) the result is an empty list.
    ''' </summary>
    Public Function IdentifyFrom() As List(Of ILayer2) Implements IBaseIdentifyUI.IdentifyFrom
        Dim XTo_cboIdentifyFrom_Layers As New List(Of clsCboLayer)
        Dim XIdentiyFrom_ILayer2 As New List(Of ILayer2)

        Select Case cboIdentifyFrom.SelectedIndex
            Case -1
            ' Topmost means the first real layer, which sits right after the generic entries; if
            ' no layers are loaded, the list stays empty.
            Case 0
                'Topmost layer
                If _cboIdentifyFrom_Layers.Count > _cboIdentifyFrom_Offset Then XTo_cboIdentifyFrom_Layers.Add(_cboIdentifyFrom_Layers(_cboIdentifyFrom_Offset))
            ' The generic entries hold no layer, so IsVisibleLayer, IsSelectableLayer and IsLayer
            ' are all false for them, and these filters drop them automatically.
            Case 1
                'Visible
                XTo_cboIdentifyFrom_Layers = _cboIdentifyFrom_Layers.FindAll(Function(lyr As clsCboLayer) lyr.IsVisibleLayer)
            Case 2
                'Selectable
                XTo_cboIdentifyFrom_Layers = _cboIdentifyFrom_Layers.FindAll(Function(lyr As clsCboLayer) lyr.IsSelectableLayer)
            Case 3
                'All
                XTo_cboIdentifyFrom_Layers = _cboIdentifyFrom_Layers.FindAll(Function(lyr As clsCboLayer) lyr.IsLayer)
            ' Any index above 3 is a specific layer entry and is taken directly by its absolute
            ' index.
            Case Else
                XTo_cboIdentifyFrom_Layers.Add(_cboIdentifyFrom_Layers(cboIdentifyFrom.SelectedIndex))
        End Select

        'Generate the Ilayers
        For Each lyr As clsCboLayer In XTo_cboIdentifyFrom_Layers
            ' Unwraps each entry back to the layer object it was built from.
            XIdentiyFrom_ILayer2.Add(lyr.ILayer2)
        Next

        Return XIdentiyFrom_ILayer2
    End Function
    Public Sub UpdateIDLayers(ByRef XLayers As System.Collections.Generic.List(Of ESRI.ArcGIS.Carto.ILayer2)) Implements IBaseIdentifyUI.UpdateIDLayers
        cboIdentifyFrom_Refresh(XLayers)
    End Sub
    ''' <summary>
    ''' Refills the result tree with one group node per array. When exactly one group comes back and
    ''' it holds exactly one element, the selected tool runs on it at once. The image tool is the
    ''' exception and waits for the user to pick a node.
    ''' </summary>
    Public Sub UpdateIDArrays(ByRef IDArrays As System.Collections.Generic.List(Of ESRI.ArcGIS.esriSystem.IArray)) Implements IBaseIdentifyUI.UpdateIDArrays
        tvwIdentified_UpdateTreeView(IDArrays)

        'One node executes immedately.
        If IDArrays.Count = 1 Then
            If IDArrays(0).Count = 1 Then

                'In case of showimage let the system wait until the user clicks
                'on a node otherwise it would quickly dive in the lowest node 
                'possible, could well be wrong choice! Especially in ReportIT
                'this was very annoing!
                If TypeOf Me.ComTool Is GeODinObject.ComToolShowImage Then
                Else
                    ' Runs against the node that tvwIdentified_UpdateTreeView has just selected,
                    ' which is the first child of the only group.
                    mitIdentifiedExecute_Click(Nothing, Nothing)
                End If
            End If
        End If
    End Sub
    '''''
    'end IBaseIdentifyUI Disable and Enable
    '''''

    Public Sub showFrmBaseIdentifyOptions() Implements IBaseIdentifyUI.ShowOptions
        'Create FrmBaseIdentifyOptions

        ''Create a new instance
        Dim frm As New frmBaseIdentifyOptions
        ' The dialog receives the m_options instance created in OnCreate, so both work on the same
        ' options object.
        frm.Show(m_options)

    End Sub

#Region "ControlsOnThisForm"
    '''''
    ' cboIdentifyFrom
    ''' <summary>
    ''' The data source is set to Nothing before it is assigned again because giving a ComboBox the
    ''' same list instance it already holds does not rebind, and the rebuilt entries would not show.
    ''' A selection outside the list falls back to 0, the topmost-layer entry. The box is only ever
    ''' enabled here, once at least one real layer follows the generic entries.
    ''' </summary>
    Private Sub cboIdentifyFrom__UpdateDataSource(Optional ByVal SelIndex As Integer = 0)
        'Set datasourcel
        cboIdentifyFrom.SelectedIndex = -1
        cboIdentifyFrom.DataSource = Nothing
        ' ValueMember and DisplayMember are set before DataSource, so the binding uses the
        ' clsCboLayer GUID and Label properties from the start.
        cboIdentifyFrom.ValueMember = "GUID"
        cboIdentifyFrom.DisplayMember = "Label"
        cboIdentifyFrom.DataSource = _cboIdentifyFrom_Layers
        If SelIndex > -1 And SelIndex < _cboIdentifyFrom_Layers.Count Then
            cboIdentifyFrom.SelectedIndex = SelIndex
        Else
            cboIdentifyFrom.SelectedIndex = 0
        End If

        'Se enabled
        If _cboIdentifyFrom_Offset < _cboIdentifyFrom_Layers.Count Then
            cboIdentifyFrom.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Adds four generic entries in a fixed order: topmost, visible, selectable, all. Their
    ''' positions 0 to 3 must match the Select Case in IdentifyFrom. Real layers are only added
    ''' later, by cboIdentifyFrom_Refresh.
    ''' </summary>
    Private Sub cboIdentifyFrom_Setup()
        'Set label
        lblIdentifyFrom.Text = m_extension.GetResTerm("ctrBaseIdentify_IDFrom_LabelText")

        'Clear control
        _cboIdentifyFrom_Layers.Clear()

        'Generic items
        _cboIdentifyFrom_Layers.Add(New clsCboLayer(m_extension.GetResTerm("ctrBaseIdentify_IDFrom_TopMost")))
        _cboIdentifyFrom_Layers.Add(New clsCboLayer(m_extension.GetResTerm("ctrBaseIdentify_IDFrom_Visible")))
        _cboIdentifyFrom_Layers.Add(New clsCboLayer(m_extension.GetResTerm("ctrBaseIdentify_IDFrom_Selectable")))
        _cboIdentifyFrom_Layers.Add(New clsCboLayer(m_extension.GetResTerm("ctrBaseIdentify_IDFrom_All")))
        ' The offset records how many generic entries there are. Every index test elsewhere uses
        ' it to tell generic entries from real layers.
        _cboIdentifyFrom_Offset = _cboIdentifyFrom_Layers.Count

        'Update datasource
        cboIdentifyFrom__UpdateDataSource()
    End Sub
    ''' <summary>
    ''' Keeps the user's choice across a refresh. A generic choice (index below the offset) keeps
    ''' its index unchanged. A specific layer is searched for in the new list; for example, if the
    ''' selected layer was at index 6 and is now at position 1 of XLayers, the new index is 1 + 4 =
    ''' 5. If the layer is gone, the selection falls back to 0, the topmost entry.
    ''' </summary>
    Private Sub cboIdentifyFrom_Refresh(ByRef XLayers As List(Of ILayer2))

        ' The index must be captured before the list is trimmed, because afterwards it would point
        ' to a different entry or to none.
        Dim SelIndex As Integer = cboIdentifyFrom.SelectedIndex

        If SelIndex >= _cboIdentifyFrom_Offset Then
            'Search the current content in new content
            Dim SelString As clsCboLayer = _cboIdentifyFrom_Layers(SelIndex)
            ' Equals is called on the old entry with each new ILayer2, so a match depends on the
            ' entry's wrapped layer being equal to that layer object.
            SelIndex = XLayers.FindIndex(Function(lyr As ILayer2) SelString.Equals(lyr))

            'SelIndex is the index relative the XLayers
            If SelIndex >= 0 Then
                'Absolute index is needed
                SelIndex += _cboIdentifyFrom_Offset
            Else
                'Select first entry 
                SelIndex = 0
            End If
        End If

        'Delete existing layers
        Do While _cboIdentifyFrom_Layers.Count > _cboIdentifyFrom_Offset
            ' Removes entries from the end, so only the real-layer entries go and the generic
            ' entries at the front stay.
            _cboIdentifyFrom_Layers.RemoveAt(_cboIdentifyFrom_Layers.Count - 1)
        Loop

        'Refresh items
        For Each lyr As ILayer2 In XLayers
            ' Each new entry gets a fresh GUID, so entries cannot be matched across refreshes by
            ' GUID; they are matched only through the layer comparison above.
            _cboIdentifyFrom_Layers.Add(New clsCboLayer(lyr))
        Next

        'Update
        cboIdentifyFrom__UpdateDataSource(SelIndex)

    End Sub

    '''''
    ' lblIdentifyFrom
    '''''

    '''''
    ' cntIdentified
    '''''

    '''''
    ' tvwIdentified
    Private Sub tvwIdentified_Setup()
        tvwIdentified_MxApp = CType(m_application, IMxApplication)

        'Set ClickTimer
        tvwIdentified_ClickTimer = New clsTreeNodeMouseClickTimer(Me.tvwIdentified)
        ' Node clicks reach this control only through the timer helper. It waits out the system
        ' double-click time and then calls at most one of these two handlers, so a double click
        ' does not also trigger the single-click flash.
        Me.tvwIdentified_ClickTimer.HandlerOnNodeMouseClick = AddressOf tvwIdentified_NodeMouseClick
        Me.tvwIdentified_ClickTimer.HandlerOnNodeMouseDoubleClick = AddressOf tvwIdentified_NodeMouseDoubleClick

    End Sub
    ''' <summary>
    ''' Rebuilds the tree in a fixed order. It clears the selection and collapses, rebuilds inside
    ''' BeginUpdate and EndUpdate so the tree is redrawn once, expands, then selects a node so that
    ''' AfterSelect refreshes the detail panel. With no groups, AfterSelect is called by hand so the
    ''' panel is emptied. Otherwise the first child of the first group is selected, which requires
    ''' that group to have at least one child.
    ''' </summary>
    Private Sub tvwIdentified_UpdateTreeView(ByRef IDArrays As List(Of IArray))
        'UI
        Me.tvwIdentified.SelectedNode = Nothing

        'collapse all nodes for inital
        Me.tvwIdentified.CollapseAll()

        'Update treeview
        Me.tvwIdentified.BeginUpdate()
        Me.tvwIdentified.Nodes.Clear()
        For Each IDArray As IArray In IDArrays
            ' Each IArray becomes one TreeNodeIDGrp, and all of them share the cmnIdentified
            ' context menu.
            Me.tvwIdentified.Nodes.Add(New TreeNodeIDGrp(IDArray, cmnIdentified))
        Next
        Me.tvwIdentified.EndUpdate()

        'expand all nodes
        Me.tvwIdentified.ExpandAll()

        'Trace back who has initiated this method
        'nescessary in case of GetILayer
        Me.tvwIdentified.Focus()

        'Control
        If IDArrays.Count = 0 Then
            'Change the Selected Node
            tvwIdentified_AfterSelect(Me.tvwIdentified, Nothing)
        Else
            'Select first Identified node
            Me.tvwIdentified.SelectedNode = Me.tvwIdentified.Nodes(0).Nodes(0)
        End If

        Me.tvwIdentified.Select()

    End Sub
    ''' <summary>
    ''' Picks the detail view by the current tool. The image tool shows the picture for the node and
    ''' makes sure the hosting window is visible; every other tool lists the node's field values.
    ''' </summary>
    Private Sub tvwIdentified_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwIdentified.AfterSelect
        Dim tni As ITreeNodeIdentified = DirectCast(Me.tvwIdentified.SelectedNode, ITreeNodeIdentified)

        If TypeOf Me.ComTool Is GeODinObject.ComToolShowImage Then
            Me.picIDNode_Update()
            ' DockableWindow queries the window manager each time, and Show(True) reopens the dock
            ' if the user had closed it.
            If Me.DockableWindow.IsVisible = False Then
                Me.DockableWindow.Show(True)
            End If
        Else
            Me.lvwIDNode_update()
        End If

    End Sub
    ''' <summary>
    ''' Called by the click timer once the double-click time has passed. A left click flashes the
    ''' selected node's feature on the map, and other buttons do nothing.
    ''' </summary>
    Private Sub tvwIdentified_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                Me.mitIdentifiedFlash_Click(Nothing, Nothing)
            Case Windows.Forms.MouseButtons.Right
            Case Else

        End Select
    End Sub
    ''' <summary>
    ''' A left double click runs the selected tool on the selected node, the same as the context
    ''' menu's Execute item.
    ''' </summary>
    Private Sub tvwIdentified_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                Me.mitIdentifiedExecute_Click(Nothing, Nothing)
            Case Windows.Forms.MouseButtons.Right
            Case Else

        End Select
    End Sub

    '''''
    ' panIDNode
    '''''

    '''''
    ' picIDNode
    '''''

    '''''
    ' lvwIDNode
    '''''

    '''''
    ' cmnIdentified
    '''''
    Private Sub cmnIdentified_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmnIdentified.Opening
        Dim tni As ITreeNodeIdentified = DirectCast(Me.tvwIdentified.SelectedNode, ITreeNodeIdentified)
        ' Execute is enabled only for nodes that represent a feature; other nodes leave it
        ' disabled.
        Me.mitIdentifiedExecute.Enabled = tni.IsFeature
    End Sub

    '''''
    ' mitIdentifiedExecute
    '''''

    '''''
    ' mitIdentifiedSeparator1
    '''''

    '''''
    ' mitIdentifiedFlash
    '''''

    '''''
    ' mitIdentifiedZoomTo
    '''''

    '''''
    ' mitIdentifiedPanTo
    '''''
#End Region

#Region "Methods"


    ''' <summary>
    ''' Assigns icons from the project resources to the four context menu items.
    ''' </summary>
    Private Sub cmnIdebtified_Setup()
        Me.mitIdentifiedExecute.Image = My.Resources.GenericExecute_16
        Me.mitIdentifiedFlash.Image = My.Resources.GenericFlash_16
        Me.mitIdentifiedeZoomTo.Image = My.Resources.GenericZoomIn_16
        Me.mitidentifiedPanTo.Image = My.Resources.GenericPan_16
    End Sub

   

    Private Sub mitIdentifiedExecute_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles mitIdentifiedExecute.Click
        ' The tool is read from cboComTools at click time. This handler is also called directly,
        ' with Nothing arguments, from UpdateIDArrays and from the double-click handler.
        Dim t As ComToolBase = cboComTools.GetCboComTools.SelectedTool
        Dim tni As ITreeNodeIdentified = DirectCast(Me.tvwIdentified.SelectedNode, ITreeNodeIdentified)

        If tni.IsFeature Then
            ' Passes the node's query and foreign keys to the tool; nodes that are not features
            ' are ignored.
            t.Execute(tni.XtnQuery, tni.XtnFKeys)
        Else
            'do nothing
        End If
    End Sub

    Private Sub mitIdentifiedFlash_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles mitIdentifiedFlash.Click
        Dim tni As ITreeNodeIdentified = DirectCast(Me.tvwIdentified.SelectedNode, ITreeNodeIdentified)
        ' Flash, pan and zoom all delegate to the selected node and pass the current focus map's
        ' active view.
        tni.Flash(ActiveView)
    End Sub

    Private Sub mitidentifiedPanTo_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles mitidentifiedPanTo.Click
        Dim tni As ITreeNodeIdentified = DirectCast(Me.tvwIdentified.SelectedNode, ITreeNodeIdentified)
        tni.PanTo(ActiveView)

    End Sub

    Private Sub mitIdentifiedeZoomTo_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles mitIdentifiedeZoomTo.Click
        Dim tni As ITreeNodeIdentified = DirectCast(Me.tvwIdentified.SelectedNode, ITreeNodeIdentified)
        tni.ZoomTo(ActiveView)
    End Sub

    ''' <summary>
    ''' The cast requires the selected tool to be ComToolShowImage, which tvwIdentified_AfterSelect
    ''' checks before calling this.
    ''' </summary>
    Private Sub picIDNode_Update()
        Dim currComTool As GeODinObject.ComToolShowImage = DirectCast(cboComTools.GetCboComTools.SelectedTool, GeODinObject.ComToolShowImage)
        Dim tni As ITreeNodeIdentified = DirectCast(Me.tvwIdentified.SelectedNode, ITreeNodeIdentified)
        Dim x As Control

        'Show picture
        If IsNothing(tni) Then
            picIDNode.Image = Nothing
        ElseIf tni.IsFeature = True Then
            ' The image is requested with the node's query and the InvID of its first foreign key;
            ' any node that is not a feature, or no node at all, clears the picture.
            picIDNode.Image = currComTool.GetDrawingImage(tni.XtnQuery, tni.XtnFKeys(0).InvID)
        Else
            picIDNode.Image = Nothing
        End If

        'Display only the picIDNode
        If picIDNode.Visible = False Then
            ' The panel is switched only when the picture is hidden, and then only the picture
            ' stays visible.
            For Each x In cntIdentified.Panel2.Controls
                x.Visible = x.Equals(picIDNode)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Two fixed columns. Each row from FieldValueList is a string array: its first element fills
    ''' Field and the next fills Value as a subitem.
    ''' </summary>
    Private Sub lvwIDNode_Setup()
        Me.lvwIDNode.Columns.Clear()
        Me.lvwIDNode.Columns.Add("Field", 100)
        Me.lvwIDNode.Columns.Add("Value", 200)
    End Sub
    Private Sub lvwIDNode_update()
        'Create lvwIDNode content
        Dim tni As ITreeNodeIdentified = DirectCast(Me.tvwIdentified.SelectedNode, ITreeNodeIdentified)
        Dim x As Control

        ' The list is cleared and refilled between BeginUpdate and EndUpdate so it is drawn once.
        ' With no node, or a node that is not a feature, the list stays empty.
        Me.lvwIDNode.BeginUpdate()
        Me.lvwIDNode.Items.Clear()
        If IsNothing(tni) Then
            'do nothing
        ElseIf tni.IsFeature = True Then
            For Each Row As String() In tni.FieldValueList
                Me.lvwIDNode.Items.Add(New System.Windows.Forms.ListViewItem(Row))
            Next
        Else
            'do nothing
        End If
        Me.lvwIDNode.EndUpdate()

        'Display only the lvwIDNode
        If lvwIDNode.Visible = False Then
            For Each x In cntIdentified.Panel2.Controls
                x.Visible = x.Equals(lvwIDNode)
            Next
        End If
    End Sub
#End Region

#Region "Classes"
  
#Region "clsCboLayer"
    ''' <summary>
    ''' Entry type for the Identify From combo box. Each entry is either a generic text entry with
    ''' no layer or a wrapper around one layer. Label is what the box displays, and GUID is its
    ''' value member. GUID is generated anew for each instance, so it is unique per entry.
    ''' </summary>
    Private Class clsCboLayer
        Public Sub New(ByRef Layer As ESRI.ArcGIS.Carto.ILayer2)
            _Layer = Layer
            ' The name is captured at construction, so a later rename of the layer shows only
            ' after the list is refreshed.
            _Name = Layer.Name
            _GUID = System.Guid.NewGuid.ToString
        End Sub
        Public Sub New(ByRef Text As String)
            _Layer = Nothing
            _Name = Text
            _GUID = System.Guid.NewGuid.ToString
        End Sub

        Friend ReadOnly Property ILayer2() As ESRI.ArcGIS.Carto.ILayer2
            Get
                Return _Layer
            End Get
        End Property
        Friend ReadOnly Property Label() As String
            Get
                Return _Name
            End Get
        End Property
        Friend ReadOnly Property GUID() As String
            Get
                Return _GUID
            End Get
        End Property
        Friend ReadOnly Property IsLayer() As Boolean
            Get
                ' True only for entries that wrap a layer, which is what makes the generic entries
                ' drop out of every filter in IdentifyFrom.
                Return Not _Layer Is Nothing
            End Get
        End Property
        Friend ReadOnly Property IsVisibleLayer() As Boolean
            Get
                If _Layer Is Nothing Then Return False

                Return _Layer.Visible
            End Get
        End Property
        Friend ReadOnly Property IsSelectableLayer() As Boolean
            Get
                If _Layer Is Nothing Then Return False

                Dim FL As ESRI.ArcGIS.Carto.IFeatureLayer2 = DirectCast(_Layer, ESRI.ArcGIS.Carto.IFeatureLayer2)
                Return FL.Selectable
            End Get
        End Property

        Private _Name As String
        Private _Layer As ESRI.ArcGIS.Carto.ILayer2
        Private _GUID As String

        Public Overrides Function ToString() As String
            Return _Name
        End Function
        ''' <summary>
        ''' For layer entries, equality is delegated to the wrapped layer, so an entry equals the
        ''' ILayer2 it wraps; cboIdentifyFrom_Refresh relies on this. Generic entries use Object's
        ''' default reference comparison.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If _Layer Is Nothing Then
                'Compare the name
                Return MyBase.Equals(obj)
            Else
                'Compare the layer
                Return _Layer.Equals(obj)
            End If
        End Function
    End Class
#End Region

#Region "clsTreeNodeMouseClickTimer"
    'necessary to distingues MouseClick and MouseDblClick
    Private Class clsTreeNodeMouseClickTimer
        ''' <summary>
        ''' Hooks the tree's expand, collapse and mouse-down events. Expanding or collapsing a node
        ''' clears the pending click, so toggling a node does not fire the click handlers.
        ''' </summary>
        Public Sub New(ByRef aTreeView As TreeView)
            eTreeView = aTreeView

            AddHandler eTreeView.BeforeCollapse, AddressOf BeforeCollapse
            AddHandler eTreeView.BeforeExpand, AddressOf BeforeExpand
            AddHandler eTreeView.MouseDown, AddressOf MouseDown
        End Sub

        ''' <summary>
        ''' WithEvents is what lets OnTick handle the timer's Tick event.
        ''' </summary>
        Private WithEvents ClickTimer As New Timer
        Private _IsClickEvent As Boolean = False
        Private _IsFirstClick As Boolean = True
        Private _IsDoubleClick As Boolean = False
        ''' <summary>
        ''' Elapsed time of the pending click, raised by 100 on each tick and compared with the
        ''' system double-click time.
        ''' </summary>
        Private _Milliseconds As Integer = 0

        Private eTreeView As TreeView
        Private eTreeNode As TreeNode

        ''' <summary>
        ''' Button, click count and position kept for the pending click and reused in the event
        ''' arguments built when the timer fires.
        ''' </summary>
        Private emArgsBtn As MouseButtons
        Private emArgsClicks As Integer
        Private emArgsX As Integer
        Private emArgsY As Integer

        Public Property HandlerOnNodeMouseClick() As TreeNodeMouseClickEventHandler
            Set(ByVal value As TreeNodeMouseClickEventHandler)
                _HandlerOnNodeMouseClick = value
            End Set
            Get
                Return _HandlerOnNodeMouseClick
            End Get
        End Property
        ''' <summary>
        ''' Both handler fields default to empty methods, so the Invoke calls in OnTick always have
        ''' a delegate even if the owner never assigns one.
        ''' </summary>
        Private _HandlerOnNodeMouseClick As _
        New TreeNodeMouseClickEventHandler(AddressOf own_NodeMouseClick)

        Public Property HandlerOnNodeMouseDoubleClick() As TreeNodeMouseClickEventHandler
            Set(ByVal value As TreeNodeMouseClickEventHandler)
                _HandlerOnNodeMouseDoubleClick = value
            End Set
            Get
                Return _HandlerOnNodeMouseDoubleClick
            End Get
        End Property
        Private _HandlerOnNodeMouseDoubleClick As _
        New TreeNodeMouseClickEventHandler(AddressOf own_NodeMouseDoubleClick)

        Private Sub BeforeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
            _IsClickEvent = False
        End Sub
        Private Sub BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
            _IsClickEvent = False
        End Sub

        ''' <summary>
        ''' Each tick adds 100 to the counter. Once the counter reaches the system double-click
        ''' time, the timer stops and a decision is made; with a 500 ms setting, that happens on the
        ''' fifth tick. The double-click handler fires, with Clicks set to 2, if a second click was
        ''' recorded; otherwise the single-click handler fires, with Clicks set to 1.
        ''' </summary>
        Private Sub OnTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClickTimer.Tick
            _Milliseconds += 100
            If _Milliseconds >= SystemInformation.DoubleClickTime Then
                ClickTimer.Stop()
                ' If an expand or collapse cleared _IsClickEvent in the meantime, neither handler
                ' is called.
                If _IsClickEvent Then
                    Dim tmcea As TreeNodeMouseClickEventArgs
                    If _IsDoubleClick Then
                        tmcea = New TreeNodeMouseClickEventArgs _
                        (eTreeNode, emArgsBtn, 2, emArgsX, emArgsY)
                        HandlerOnNodeMouseDoubleClick.Invoke(eTreeView, tmcea)
                    Else
                        tmcea = New TreeNodeMouseClickEventArgs _
                        (eTreeNode, emArgsBtn, 1, emArgsX, emArgsY)
                        HandlerOnNodeMouseClick.Invoke(eTreeView, tmcea)
                    End If
                End If
                ' All flags and the counter are reset so the next mouse press starts a new cycle.
                _IsClickEvent = False
                _IsFirstClick = True
                _IsDoubleClick = False
                _Milliseconds = 0
            End If
        End Sub

        Private Sub own_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
            'do nothing but is necissary
        End Sub
        Private Sub own_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
            'do nothing but is necissary
        End Sub


    End Class
#End Region

#End Region

End Class
