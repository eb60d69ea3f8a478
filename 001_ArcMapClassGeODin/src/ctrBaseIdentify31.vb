' Provides an ArcMap dockable window that shows identify results and lets the user act on them.
' ArcMap calls OnCreate with the application hook, and most members depend on that call having
' happened first. OnCreate stores the application, builds the layer combo, tree, context menu and
' field list, and leaves the control disabled. An outside caller then works through
' IBaseIdentifyUI: UpdateIDLayers refills the layer combo, IdentifyFrom returns the layers the
' user picked, and UpdateIDArrays rebuilds the result tree. Tree clicks go through a timer-based
' helper that tells single from double clicks. Selecting a node fills either a field/value list or
' a picture in the right-hand panel, depending on the tool chosen in cboComTools.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ArcMapClassGeODin.GeODinObject

<ComClass("5e0d1658-c7f0-4290-b789-1b9f8e7f818e", "ed5dc88a-2203-49cd-b596-0a2d858f0e4d", "312ce082-7435-4062-adf2-4744351811bd"), ProgId("ArcMapClassGeODin.ctrBaseIdentify31")> _
Partial Public Class ctrBaseIdentify31
    Inherits UserControl
    Implements IDockableWindowDef
    Implements IBaseIdentifyUI
    '=========================================================================
    ' Declarations
    '-------------------------------------------------------------------------
    Private m_application As IApplication
    ''' <summary>
    ''' Fetched once in the constructor and used for localized captions and labels, so Caption works
    ''' even before OnCreate.
    ''' </summary>
    Private m_extension As GeODinExtension
    ''' <summary>
    ''' Recreated on each OnCreate and handed to the options form, so option changes last only as
    ''' long as this window instance.
    ''' </summary>
    Private m_options As BaseIdentifyOptions

#Region "COM registration handling"
    ' ===================================================
    ' COM registration functions
    ' enable the dockable window to be shown in ArcMap
    ' ===================================================
    <ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Dockable windows register under the Miscellaneous category since
        ' they are generic tools and can be shared between applications.
        ' Calling the overload of Register with a category allows you to
        ' specify your own category or a subcategory.
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Unregisters the dockable window from the Miscellaneous category.
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' The doubled braces in the format string produce literal braces, so a type GUID g yields the
    ''' key HKEY_CLASSES_ROOT\CLSID\{g}, the form ArcMap's category registration expects.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxDockableWindows.Register(sKey) ' Miscellaneous category
    End Sub

    ''' <summary>
    ''' Builds the same key as the registration routine so the entry that was added is the one
    ''' removed.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxDockableWindows.Unregister(sKey) ' Miscellaneous category
    End Sub
#End Region
    ''' <summary>
    ''' Holds the same value as the class id in the ComClass attribute, wrapped in braces;
    ''' DockableWindow uses it to find this control's host window in ArcMap.
    ''' </summary>
    Public Shared ReadOnly Property GUID() As String
        Get
            Return "{5e0d1658-c7f0-4290-b789-1b9f8e7f818e}"
        End Get
    End Property

    ''' <summary>
    ''' Looks up the ArcMap window that hosts this control by its GUID; returns Nothing while
    ''' m_application is still Nothing, that is, before OnCreate.
    ''' </summary>
    Private Function DockableWindow() As IDockableWindow
        Dim pDockableWindowManager As IDockableWindowManager = m_application
        If (IsNothing(pDockableWindowManager)) Then Return Nothing

        Dim pID As New UID
        pID.Value = GUID
        DockableWindow = pDockableWindowManager.GetDockableWindow(pID)
    End Function


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        m_extension = GeODinExtension.GetGeODinExtension
    End Sub
    ''' <summary>
    ''' Flash, pan and zoom draw into the focus map of the current MxDocument; this needs
    ''' m_application, so OnCreate must already have run.
    ''' </summary>
    Private Function ActiveView() As IActiveView
        ActiveView = CType(m_application.Document, IMxDocument).FocusMap
    End Function
#Region "IDockableWindowDef Members"

    Public ReadOnly Property Caption() As String Implements IDockableWindowDef.Caption
        Get
            Caption = m_extension.GetResTitle("ctrBaseIdentify_Caption")
        End Get
    End Property

    ''' <summary>
    ''' ArcMap embeds the control through this handle, cut to 32 bits as the interface requires.
    ''' </summary>
    Public ReadOnly Property ChildHWND() As Integer Implements IDockableWindowDef.ChildHWND
        Get
            ChildHWND = Me.Handle.ToInt32
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements IDockableWindowDef.Name
        Get
            Name1 = Me.Name
        End Get
    End Property

    ''' <summary>
    ''' The setup calls must run after m_application is set. The combo setup also relies on
    ''' m_extension from the constructor, and it adds the four mode entries whose order IdentifyFrom
    ''' depends on.
    ''' </summary>
    Public Sub OnCreate(ByVal hook As Object) Implements IDockableWindowDef.OnCreate
        m_application = CType(hook, IApplication)

        m_options = New BaseIdentifyOptions

        cboIdentifyFrom_Setup()
        tvwIdentified_Setup()
        cmnIdebtified_Setup()
        lvwIDNode_Setup()

        ' Starts with only panIDNode visible in the right pane; the picture and list update
        ' routines later switch which child is shown.
        For Each ctrl As Control In cntIdentified.Panel2.Controls
            ctrl.Visible = ctrl.Equals(panIDNode)
        Next

        ' Stays disabled until the identify workflow calls Enable.
        Disable()
    End Sub
    Public Sub OnDestroy() Implements IDockableWindowDef.OnDestroy

    End Sub
#End Region

    ''' <summary>
    ''' Returns the control itself, so code that gets this window from ArcMap can cast its UserData
    ''' to IBaseIdentifyUI.
    ''' </summary>
    Public ReadOnly Property UserData() As Object Implements IDockableWindowDef.UserData
        Get
            UserData = Me
        End Get
    End Property

#Region "IBaseIdentifyUI"
    ''' <summary>
    ''' Reads the tool selected in the shared cboComTools combo. This choice decides whether a
    ''' selection shows an image or a field list, and what Execute does.
    ''' </summary>
    Public ReadOnly Property ComTool() As GeODinObject.ComToolBase
        Get
            Return cboComTools.GetCboComTools.SelectedTool
        End Get
    End Property

    Public Sub Disable() Implements IBaseIdentifyUI.Disable
        Me.Enabled = False
    End Sub

    Public Sub Enable() Implements IBaseIdentifyUI.Enable
        Me.Enabled = True
    End Sub

    ''' <summary>
    ''' Turns the combo choice into layers. Index 0 (top-most) takes the first real layer entry, at
    ''' _cboIdentifyFrom_Offset, if one exists. Indexes 1, 2 and 3 filter all entries by visible,
    ''' selectable or any layer. No selection (-1) yields an empty list, and a higher index picks
    ''' that one layer. For example, with four mode entries and layers A and B, index 5 returns [B].
    ''' </summary>
    Public Function IdentifyFrom() As System.Collections.Generic.List(Of ILayer2) Implements IBaseIdentifyUI.IdentifyFrom
        Dim pClayers As New List(Of clsCboLayer)
        Dim pLayers As New List(Of ILayer2)

        Select Case cboIdentifyFrom.SelectedIndex
            Case 0
                If _cboIdentifyFrom_Offset < _cboIdentifyFrom_Layers.Count Then pClayers.Add(_cboIdentifyFrom_Layers(_cboIdentifyFrom_Offset))
            Case 1
                ' The four mode entries carry no layer, so every filter rejects them and only real
                ' layers remain.
                pClayers = _cboIdentifyFrom_Layers.FindAll(Function(e) e.IsVisibleLayer)
            Case 2
                pClayers = _cboIdentifyFrom_Layers.FindAll(Function(e) e.IsSelectableLayer)
            Case 3
                pClayers = _cboIdentifyFrom_Layers.FindAll(Function(e) e.IsLayer)
            Case -1

            Case Else
                pClayers.Add(_cboIdentifyFrom_Layers(cboIdentifyFrom.SelectedIndex))
        End Select
        For Each pClayer As clsCboLayer In pClayers
            pLayers.Add(pClayer.ILayer2)
        Next

        IdentifyFrom = pLayers
    End Function

    Public Sub UpdateIDLayers(ByRef XLayers As System.Collections.Generic.List(Of ILayer2)) Implements IBaseIdentifyUI.UpdateIDLayers
        cboIdentifyFrom_Refresh(XLayers)
    End Sub

    ''' <summary>
    ''' Rebuilding the tree selects its first result. When there is exactly one group holding
    ''' exactly one entry, that result is executed at once. The image tool is the exception, because
    ''' its result is already shown when the node is selected.
    ''' </summary>
    Public Sub UpdateIDArrays(ByRef IDArrays As System.Collections.Generic.List(Of ESRI.ArcGIS.esriSystem.IArray)) Implements IBaseIdentifyUI.UpdateIDArrays
        tvwIdentified_UpdateTreeView(IDArrays)

        If IDArrays.Count = 1 AndAlso IDArrays(0).Count = 1 Then
            If TypeOf ComTool IsNot GeODinObject.ComToolShowImage Then
                mitIdentifiedExecute_Click(Nothing, Nothing)
            End If
        End If
    End Sub

    Public Sub showFrmBaseIdentifyOptions() Implements IBaseIdentifyUI.ShowOptions
        Dim pFrm As New frmBaseIdentifyOptions

        pFrm.Show(m_options)
    End Sub
#End Region
#Region "EVENT LISTENERS"
#Region "cboIdentifyFrom"
    ''' <summary>
    ''' Represents one combo entry: either a real layer or a text-only mode entry. Each entry gets a
    ''' new GUID that serves as the combo's value member, so entries with the same name stay
    ''' distinct.
    ''' </summary>
    Private Class clsCboLayer
        Public Sub New(ByRef Layer As ILayer2)
            _Layer = Layer
            _Name = Layer.Name
            _GUID = System.Guid.NewGuid.ToString
        End Sub
        Public Sub New(ByRef Text As String)
            _Layer = Nothing
            _Name = Text
            _GUID = System.Guid.NewGuid.ToString
        End Sub
        Private _Layer As ILayer2
        Private _Name As String
        Private _GUID As String
        Friend ReadOnly Property ILayer2() As ILayer2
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
                IsLayer = _Layer IsNot Nothing
            End Get
        End Property
        Friend ReadOnly Property IsVisibleLayer() As Boolean
            Get
                IsVisibleLayer = If(_Layer Is Nothing, False, _Layer.Visible)
            End Get
        End Property
        Friend ReadOnly Property IsSelectableLayer() As Boolean
            Get
                ' Reads Selectable through the layer's IFeatureLayer2 interface; text-only entries
                ' count as not selectable.
                IsSelectableLayer = If(_Layer Is Nothing, False, CType(_Layer, IFeatureLayer2).Selectable)
            End Get
        End Property
        Public Overrides Function ToString() As String
            ToString = _Name
        End Function
        ''' <summary>
        ''' A layer entry compares its wrapped layer with obj, so it counts as equal to the raw
        ''' ILayer2. cboIdentifyFrom_Refresh relies on this to find the old selection in a new layer
        ''' list. Text entries fall back to reference equality.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If _Layer Is Nothing Then
                Equals = MyBase.Equals(obj)
            Else
                Equals = _Layer.Equals(obj)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Counts the fixed mode entries at the start of the list (4 after setup); real layers start at
    ''' this index.
    ''' </summary>
    Private _cboIdentifyFrom_Offset As Integer
    Private _cboIdentifyFrom_Layers As New List(Of clsCboLayer)

    ''' <summary>
    ''' Clearing the selection and the DataSource, then assigning the list again, makes the combo
    ''' rebuild its items from the list as it is now.
    ''' </summary>
    Private Sub cboIdentifyFrom__UpdateDataSource(Optional ByVal SelIndex As Integer = 0)
        cboIdentifyFrom.SelectedIndex = -1
        cboIdentifyFrom.DataSource = Nothing

        cboIdentifyFrom.ValueMember = "GUID"
        cboIdentifyFrom.DisplayMember = "Label"

        cboIdentifyFrom.DataSource = _cboIdentifyFrom_Layers
        ' An index outside the list falls back to entry 0 (top-most). For example, SelIndex 7 with
        ' 6 entries selects 0.
        If (-1 < SelIndex And SelIndex < _cboIdentifyFrom_Layers.Count) Then
            cboIdentifyFrom.SelectedIndex = SelIndex
        Else
            cboIdentifyFrom.SelectedIndex = 0
        End If
        ' Turns the combo on only once at least one real layer entry follows the mode entries.
        If _cboIdentifyFrom_Offset < _cboIdentifyFrom_Layers.Count Then cboIdentifyFrom.Enabled = True
    End Sub
    ''' <summary>
    ''' The four mode entries are added in the order that the IdentifyFrom cases 0 to 3 expect, so
    ''' this order and those cases must stay in step.
    ''' </summary>
    Private Sub cboIdentifyFrom_Setup()
        lblIdentifyFrom.Text = m_extension.GetResTerm("ctrBaseIdentify_IDFrom_LabelText")
        _cboIdentifyFrom_Layers.Clear()
        _cboIdentifyFrom_Layers.Add(New clsCboLayer(m_extension.GetResTerm("ctrBaseIdentify_IDFrom_TopMost")))
        _cboIdentifyFrom_Layers.Add(New clsCboLayer(m_extension.GetResTerm("ctrBaseIdentify_IDFrom_Visible")))
        _cboIdentifyFrom_Layers.Add(New clsCboLayer(m_extension.GetResTerm("ctrBaseIdentify_IDFrom_Selectable")))
        _cboIdentifyFrom_Layers.Add(New clsCboLayer(m_extension.GetResTerm("ctrBaseIdentify_IDFrom_All")))

        _cboIdentifyFrom_Offset = _cboIdentifyFrom_Layers.Count

        cboIdentifyFrom__UpdateDataSource()
    End Sub
    ''' <summary>
    ''' Keeps the user's choice across a refresh. A mode selection keeps its index. A selected layer
    ''' is looked up in XLayers and moved to its new position, or the choice falls back to 0 if the
    ''' layer is gone. For example, offset 4, old index 5 (layer B) and new XLayers [B, C] give 0 +
    ''' 4 = 4.
    ''' </summary>
    Private Sub cboIdentifyFrom_Refresh(ByRef XLayers As List(Of ILayer2))
        'Save the index of the last selected layerName
        Dim pIndex As Integer = cboIdentifyFrom.SelectedIndex

        If _cboIdentifyFrom_Offset <= pIndex Then
            Dim pSelLayer As clsCboLayer = _cboIdentifyFrom_Layers(pIndex)

            pIndex = XLayers.FindIndex(Function(lyr) pSelLayer.Equals(lyr))

            If 0 <= pIndex Then
                pIndex += _cboIdentifyFrom_Offset
            Else
                pIndex = 0
            End If
        End If

        'Removing layerObjects from the collection automatically removes them from the drop down list
        Do Until _cboIdentifyFrom_Layers.Count <= _cboIdentifyFrom_Offset
            _cboIdentifyFrom_Layers.RemoveAt(_cboIdentifyFrom_Layers.Count - 1)
        Loop
        ' Rebuilds the layer entries after the mode entries in the order XLayers gives, which also
        ' sets which layer counts as top-most.
        For Each pLayer As ILayer2 In XLayers
            _cboIdentifyFrom_Layers.Add(New clsCboLayer(pLayer))
        Next

        cboIdentifyFrom__UpdateDataSource(pIndex)
    End Sub

#End Region
#Region "TreeView"
    Private tvwIdentified_MxApp As IMxApplication
    Private tvwIdentified_ClickTimer As clsTreeNodeMouseClickTimer

    ''' <summary>
    ''' Stands in for the TreeView's own click events. MouseDown records the node and starts a
    ''' Timer. Each tick counts as 100 ms, the Windows Forms Timer's default Interval, which is not
    ''' changed here. Once the system double-click time has passed, one click or double-click event
    ''' is raised, so even a single click arrives after that delay.
    ''' </summary>
    Private Class clsTreeNodeMouseClickTimer
        Public Sub New(ByRef aTreeView As TreeView)
            eTreeView = aTreeView
            AddHandler eTreeView.BeforeCollapse, AddressOf BeforeCollapse
            AddHandler eTreeView.BeforeExpand, AddressOf BeforeExpand
            AddHandler eTreeView.MouseDown, AddressOf MouseDown
        End Sub
        ''' <summary>
        ''' The default handlers do nothing, so events are dropped until tvwIdentified_Setup
        ''' replaces both.
        ''' </summary>
        Public Property HandlerOnNodeMouseClick As New Windows.Forms.TreeNodeMouseClickEventHandler(AddressOf own_NodeMouseClick)
        Public Property HandlerOnNodeMouseDoubleClick As New Windows.Forms.TreeNodeMouseClickEventHandler(AddressOf own_NodeMouseDoubleClick)

        Private WithEvents ClickTimer As New Windows.Forms.Timer
        ''' <summary>
        ''' Cleared by expand or collapse, so clicks that only open or close a branch raise no
        ''' handler.
        ''' </summary>
        Private _IsClickEvent As Boolean = False
        Private _IsFirstClick As Boolean = True
        Private _IsDoubleClick As Boolean = False
        Private _Milliseconds As Integer = 0
        Private _ClickRectangle As System.Drawing.Rectangle
        Private eTreeView As TreeView
        Private eTreeNode As TreeNode
        Private emArgsBtn As MouseButtons
        Private emArgsX As Integer
        Private emArgsY As Integer

        Private Sub BeforeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
            Me._IsClickEvent = False
        End Sub

        Private Sub BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
            Me._IsClickEvent = False
        End Sub

        ''' <summary>
        ''' Only presses that land on a node count. The node is selected at once, so AfterSelect
        ''' updates the panel before any click handler runs. Button and position are overwritten on
        ''' each press, so the handler sees the last press.
        ''' </summary>
        Private Sub MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
            Me.eTreeNode = Me.eTreeView.GetNodeAt(e.Location)

            If Me.eTreeNode Is Nothing = False Then
                Me._IsClickEvent = True
                Me.eTreeView.SelectedNode = Me.eTreeNode
                Me.emArgsBtn = e.Button
                Me.emArgsX = e.X
                Me.emArgsY = e.Y
                If Me._IsFirstClick Then
                    Me._IsFirstClick = False
                    Me._IsDoubleClick = False
                    ' Centres a box of DoubleClickSize on the first press. For example, a 4x4 size
                    ' and a press at (50,20) give the box (48,18,4,4).
                    Me._ClickRectangle = New Rectangle(CInt(e.X - Windows.Forms.SystemInformation.DoubleClickSize.Width / 2), CInt(e.Y - System.Windows.Forms.SystemInformation.DoubleClickSize.Height / 2), System.Windows.Forms.SystemInformation.DoubleClickSize.Width, System.Windows.Forms.SystemInformation.DoubleClickSize.Height)
                    Me._Milliseconds = 0
                    Me.ClickTimer.Start()
                Else
                    ' A later press counts as a double click only if it comes within the
                    ' double-click time and inside that box.
                    Me._IsDoubleClick = Me._Milliseconds < System.Windows.Forms.SystemInformation.DoubleClickTime AndAlso Me._ClickRectangle.Contains(e.Location)
                End If
            End If
        End Sub

        ''' <summary>
        ''' With a double-click time of 500 ms, the fifth tick reaches the limit and the result is
        ''' reported.
        ''' </summary>
        Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs) Handles ClickTimer.Tick
            Me._Milliseconds += 100

            If Me._Milliseconds >= System.Windows.Forms.SystemInformation.DoubleClickTime Then
                Dim me_TreeNodeMouseClickEventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs
                Me.ClickTimer.Stop()
                ' If an expand or collapse happened after the press, the sequence ends without
                ' raising an event.
                If Me._IsClickEvent Then
                    If Me._IsDoubleClick Then
                        me_TreeNodeMouseClickEventArgs = New  _
                            System.Windows.Forms.TreeNodeMouseClickEventArgs(Me.eTreeNode, Me.emArgsBtn, 2, Me.emArgsX,  _
                            Me.emArgsY)
                        'call event handler
                        Me.HandlerOnNodeMouseDoubleClick.Invoke(Me.eTreeView, me_TreeNodeMouseClickEventArgs)
                    Else
                        me_TreeNodeMouseClickEventArgs = New  _
                            System.Windows.Forms.TreeNodeMouseClickEventArgs(Me.eTreeNode, Me.emArgsBtn, 1, Me.emArgsX,  _
                            Me.emArgsY)

                        'call event handler
                        Me.HandlerOnNodeMouseClick.Invoke(Me.eTreeView, me_TreeNodeMouseClickEventArgs)
                    End If
                End If
                ' Resets the state so the next press starts a new sequence.
                Me._IsClickEvent = False
                Me._IsFirstClick = True
                Me._IsDoubleClick = False
                Me._Milliseconds = 0
            End If
        End Sub

        Private Sub own_NodeMouseClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs)
        End Sub
        Private Sub own_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs)
        End Sub
    End Class

    ''' <summary>
    ''' A single left click flashes the node and a double left click executes the selected tool on
    ''' it.
    ''' </summary>
    Private Sub tvwIdentified_Setup()
        tvwIdentified_MxApp = m_application
        tvwIdentified_ClickTimer = New clsTreeNodeMouseClickTimer(tvwIdentified)
        tvwIdentified_ClickTimer.HandlerOnNodeMouseClick = New TreeNodeMouseClickEventHandler(AddressOf tvwIdentified_NodeMouseClick)
        tvwIdentified_ClickTimer.HandlerOnNodeMouseDoubleClick = New TreeNodeMouseClickEventHandler(AddressOf tvwIdentified_NodeMouseDoubleClick)
    End Sub
    ''' <summary>
    ''' Adds one TreeNodeIDGrp per array, each with the context menu, and expands them all.
    ''' Selecting the first child of the first group raises AfterSelect, which refills the panel;
    ''' this assumes that group has at least one child. With no arrays, AfterSelect is called
    ''' directly so the panel is cleared.
    ''' </summary>
    Private Sub tvwIdentified_UpdateTreeView(ByRef IDArrays As List(Of ESRI.ArcGIS.esriSystem.IArray))
        tvwIdentified.SelectedNode = Nothing
        tvwIdentified.CollapseAll()
        tvwIdentified.BeginUpdate()
        tvwIdentified.Nodes.Clear()
        Dim pArray As ESRI.ArcGIS.esriSystem.IArray
        For Each pArray In IDArrays
            tvwIdentified.Nodes.Add(New TreeNodeIDGrp(pArray, cmnIdentified))
        Next
        tvwIdentified.EndUpdate()
        tvwIdentified.ExpandAll()
        tvwIdentified.Focus()
        If IDArrays.Count = 0 Then
            tvwIdentified_AfterSelect(tvwIdentified, Nothing)
        Else
            tvwIdentified.SelectedNode = tvwIdentified.Nodes(0).Nodes(0)
        End If
        tvwIdentified.Select()
    End Sub
    ''' <summary>
    ''' With the image tool, the picture is shown and the host window is made visible if hidden;
    ''' otherwise the field list is refreshed.
    ''' </summary>
    Private Sub tvwIdentified_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwIdentified.AfterSelect
        Dim pNode As ITreeNodeIdentified = tvwIdentified.SelectedNode

        If TypeOf ComTool Is GeODinObject.ComToolShowImage Then
            picIDNode_Update()
            If Not DockableWindow.IsVisible() Then DockableWindow.Show(True)
        Else
            lvwIDNode_update()
        End If
    End Sub
    Private Sub tvwIdentified_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                mitIdentifiedFlash_Click(Nothing, Nothing)
        End Select
    End Sub
    Private Sub tvwIdentified_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                mitIdentifiedExecute_Click(Nothing, Nothing)
        End Select
    End Sub
#End Region
#Region "cmnIdebtified"
    ''' <summary>
    ''' Loads the menu icons by resource name; a missing name leaves that item without an image.
    ''' </summary>
    Private Sub cmnIdebtified_Setup()
        mitIdentifiedExecute.Image = My.Resources.ResourceManager.GetObject("GenericExecute_16")
        mitIdentifiedFlash.Image = My.Resources.ResourceManager.GetObject("GenericFlash_16")
        mitIdentifiedeZoomTo.Image = My.Resources.ResourceManager.GetObject("GenericZoomIn_16")
        mitidentifiedPanTo.Image = My.Resources.ResourceManager.GetObject("GenericPan_16")
    End Sub
    ''' <summary>
    ''' Execute is offered only for feature nodes.
    ''' </summary>
    Private Sub cmnIdentified_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmnIdentified.Opening
        Dim pNode As ITreeNodeIdentified = tvwIdentified.SelectedNode
        mitIdentifiedExecute.Enabled = pNode.IsFeature
    End Sub
    ''' <summary>
    ''' Runs the selected tool on the node's query and keys. The double-click handler and the
    ''' single-result case in UpdateIDArrays also call this, passing Nothing for sender and e.
    ''' </summary>
    Private Sub mitIdentifiedExecute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mitIdentifiedExecute.Click
        Dim pComTool As GeODinObject.ComToolBase = cboComTools.GetCboComTools.SelectedTool
        Dim pNode As ITreeNodeIdentified = tvwIdentified.SelectedNode

        If pNode.IsFeature Then pComTool.Execute(pNode.XtnQuery, pNode.XtnFKeys)
    End Sub
    ''' <summary>
    ''' Flashes the selected node in the focus map.
    ''' </summary>
    Private Sub mitIdentifiedFlash_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mitIdentifiedFlash.Click
        Dim pNode As ITreeNodeIdentified = tvwIdentified.SelectedNode
        pNode.Flash(ActiveView)
    End Sub

    Private Sub mitidentifiedPanTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mitidentifiedPanTo.Click
        Dim pNode As ITreeNodeIdentified = tvwIdentified.SelectedNode
        pNode.PanTo(ActiveView)
    End Sub
    Private Sub mitIdentifiedeZoomTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mitIdentifiedeZoomTo.Click
        Dim pNode As ITreeNodeIdentified = tvwIdentified.SelectedNode
        pNode.ZoomTo(ActiveView)
    End Sub
#End Region
#Region "panIDNode"
    ''' <summary>
    ''' Assumes the selected tool is a ComToolShowImage, as it is whenever AfterSelect calls this.
    ''' The image is requested with the node's query and the InvID of its first key. With no node,
    ''' or a node that is not a feature, the picture is cleared.
    ''' </summary>
    Private Sub picIDNode_Update()
        Dim pComTool As GeODinObject.ComToolShowImage = cboComTools.GetCboComTools.SelectedTool
        Dim pNode As ITreeNodeIdentified = tvwIdentified.SelectedNode

        If IsNothing(pNode) Then
            picIDNode.Image = Nothing
        ElseIf pNode.IsFeature Then
            'Set the image for id_node here
            picIDNode.Image = pComTool.GetDrawingImage(pNode.XtnQuery, pNode.XtnFKeys.Item(0).InvID)
        Else
            picIDNode.Image = Nothing
        End If
        ' Switches the right pane so only the picture is visible, and does so only when it is
        ' hidden.
        If Not picIDNode.Visible Then
            For Each ctrl As Control In cntIdentified.Panel2.Controls
                ctrl.Visible = ctrl.Equals(picIDNode)
            Next
        End If
    End Sub
#End Region
#Region "lvwIDNode"
    ''' <summary>
    ''' Each row comes from one string array in FieldValueList: the first element fills Field and
    ''' the second fills Value.
    ''' </summary>
    Private Sub lvwIDNode_Setup()
        lvwIDNode.Columns.Clear()
        lvwIDNode.Columns.Add("Field", 100)
        lvwIDNode.Columns.Add("Value", 200)
    End Sub
    ''' <summary>
    ''' BeginUpdate and EndUpdate wrap the refill so the list redraws once. Rows are added only for
    ''' feature nodes, so any other selection leaves the list empty, and the pane switches to the
    ''' list if it was hidden.
    ''' </summary>
    Private Sub lvwIDNode_update()
        Dim pNode As ITreeNodeIdentified = tvwIdentified.SelectedNode

        lvwIDNode.BeginUpdate()

        lvwIDNode.Items.Clear()

        If Not IsNothing(pNode) AndAlso pNode.IsFeature Then
            For Each pValues As String() In pNode.FieldValueList
                lvwIDNode.Items.Add(New ListViewItem(pValues))
            Next
        End If

        lvwIDNode.EndUpdate()
        If Not lvwIDNode.Visible Then
            For Each ctrl As Control In cntIdentified.Panel2.Controls
                ctrl.Visible = ctrl.Equals(lvwIDNode)
            Next
        End If
    End Sub
#End Region
#End Region

End Class
