' Provides an ArcMap dockable window whose tree view lists GeODin projects, a database node and a
' map node. OnCreate stores the framework hook in GeODinApp, and AddGeODinProject and
' GetDefaultPathAliasAndBasePath do nothing until then. Initialize then subscribes to extension
' and application events, creates the TreeViewMgr that owns node content, loads default aliases
' and base path, and either adds the last saved project or rebuilds the tree. After a rebuild,
' sibling nodes with equal text are merged and branches expanded. Option Compare Text makes every
' "=" string comparison here case-insensitive.
Option Compare Text

Imports ESRI.ArcGIS.Framework
Imports System.Drawing
Imports System.Collections
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports GeODinMapTools
Imports GeODinReportTools
Imports log4net
Imports Drametix.GeODinXtn
Imports Drametix.GeODinXtn.Utility
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data.SqlClient


''' <summary>
''' Summary description for GeODinDockableWindow.
''' </summary>
<System.Runtime.InteropServices.ProgId("ArcMapClassGeODin.GeODinDockableWindow"),
System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.None),
System.Runtime.InteropServices.Guid("0dddcd61-3690-4517-a197-7511b3d61ac5"),
ComClass("0dddcd61-3690-4517-a197-7511b3d61ac5", "0df51258-4820-4331-a356-8954d88d2640", "f7ae1526-c7af-4ad7-8778-9decd13d13a9")>
Partial Public Class GeODinDockableWindow
    Inherits UserControl
    Implements IDockableWindowDef, IDockableWindowImageDef, IXtnExplorer

    ''' <summary>
    ''' Orders tree nodes by their Tag. Untagged nodes go last. Tags of one type are ordered by enum
    ''' value, query rank or LabelOrder. Among mixed types the DatabaseAdd image tag comes first,
    ''' then projects, with FurtherInfoFiles last.
    ''' </summary>
    Public Class NodeSorter
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim tx As TreeNode = CType(x, TreeNode)
            Dim ty As TreeNode = CType(y, TreeNode)

            ' Comparing a node with itself, or two untagged nodes, yields 0, so equal elements
            ' stay consistent for the sort.
            If tx Is ty OrElse (tx.Tag Is Nothing AndAlso ty.Tag Is Nothing) Then
                Return 0
            ElseIf tx.Tag Is Nothing Or ty.Tag Is Nothing Then
                ' Exactly one side lacks a Tag here, and the untagged node sorts after the tagged
                ' one.
                Return If(tx.Tag Is Nothing, 1, -1)
            ElseIf tx.Tag.GetType Is ty.Tag.GetType Then
                If TypeOf tx.Tag Is GeODinQuery.EnumDesc Then
                    ' Subtracts the underlying enum values. For values 3 and 1 the result is 2, so
                    ' x sorts after y.
                    Return CType(tx.Tag, GeODinQuery.EnumDesc) - CType(ty.Tag, GeODinQuery.EnumDesc)
                ElseIf TypeOf tx.Tag Is GeODinQuery Then
                    ' A location-type query with an empty Desc is placed ahead of every other
                    ' query. Two such queries compare equal.
                    If (CType(tx.Tag, GeODinQuery).QryDesc = GeODinQuery.EnumDesc.LocGType) AndAlso (CType(tx.Tag, GeODinQuery).Desc = "") Then
                        Return If((CType(ty.Tag, GeODinQuery).QryDesc = GeODinQuery.EnumDesc.LocGType) AndAlso (CType(ty.Tag, GeODinQuery).Desc = ""), 0, -1)
                    ElseIf (CType(ty.Tag, GeODinQuery).QryDesc = GeODinQuery.EnumDesc.LocGType) AndAlso (CType(ty.Tag, GeODinQuery).Desc = "") Then
                        Return 1
                    ElseIf (CType(tx.Tag, GeODinQuery).QryDesc <> CType(ty.Tag, GeODinQuery).QryDesc) Then
                        ' Different query kinds are ranked by their QryDesc enum values, as with
                        ' the plain enum tags.
                        Return CType(tx.Tag, GeODinQuery).QryDesc - CType(ty.Tag, GeODinQuery).QryDesc
                    Else
                        ' String.Compare is a .NET call, so it stays case-sensitive and
                        ' culture-based regardless of Option Compare Text.
                        Return String.Compare(CType(tx.Tag, IGeODinTreeNode).LabelOrder, CType(ty.Tag, IGeODinTreeNode).LabelOrder)
                    End If
                Else
                    ' Any other shared Tag type must implement IGeODinTreeNode, otherwise CType
                    ' throws InvalidCastException.
                    Return String.Compare(CType(tx.Tag, IGeODinTreeNode).LabelOrder, CType(ty.Tag, IGeODinTreeNode).LabelOrder)
                End If

            ElseIf (TypeOf tx.Tag Is ImgGeODin_16) AndAlso (CType(tx.Tag, ImgGeODin_16) = ImgGeODin_16.DatabaseAdd) Then
                ' The "add database" entry precedes every node whose Tag has a different type.
                Return -1
            ElseIf (TypeOf ty.Tag Is ImgGeODin_16) AndAlso (CType(ty.Tag, ImgGeODin_16) = ImgGeODin_16.DatabaseAdd) Then
                Return 1
            ElseIf (TypeOf tx.Tag Is GeODinProject) Then
                ' Project nodes come next, ahead of remaining mixed-type tags.
                Return -1
            ElseIf (TypeOf ty.Tag Is GeODinProject) Then
                Return 1
            ElseIf (TypeOf tx.Tag Is GeODinQuery.EnumDesc) AndAlso (CType(tx.Tag, GeODinQuery.EnumDesc) = GeODinQuery.EnumDesc.FurtherInfoFiles) Then
                ' The further-info-files category is pushed behind other mixed-type tags.
                Return 1
            ElseIf (TypeOf ty.Tag Is GeODinQuery.EnumDesc) AndAlso (CType(ty.Tag, GeODinQuery.EnumDesc) = GeODinQuery.EnumDesc.FurtherInfoFiles) Then
                Return -1
            Else
                ' Falls back to LabelOrder, so both tags must implement IGeODinTreeNode here.
                Return String.Compare(CType(tx.Tag, IGeODinTreeNode).LabelOrder, CType(ty.Tag, IGeODinTreeNode).LabelOrder)
            End If
        End Function
    End Class
#Region "Component Category Registration"
    ''' <summary>
    ''' Called by COM registration with a key such as "HKEY_CLASSES_ROOT\CLSID\{guid}". The prefix
    ''' is stripped because ClassesRoot is opened directly, leaving "CLSID\{guid}" plus the
    ''' MapControl category subkey.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)>
    Shared Sub Reg(ByVal regKey As String)

        'Register the component in the component category
        Dim regKeyAo As String = regKey.Replace("HKEY_CLASSES_ROOT\", "")
        ' Creating the category subkey is what registers the class in that component category. The
        ' handle is closed at once since nothing is written to it.
        Dim regSubKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(regKeyAo & "\" & MapControlCATID.RegKey)
        regSubKey.Close()

    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)>
    Shared Sub Unreg(ByVal regKey As String)

        'Unregister the component from the component category
        Dim regKeyAo As String = regKey.Replace("HKEY_CLASSES_ROOT\", "")
        ' The single-argument DeleteSubKey throws if the category subkey does not exist.
        Microsoft.Win32.Registry.ClassesRoot.DeleteSubKey(regKeyAo & "\" & MapControlCATID.RegKey)

    End Sub
#End Region

#Region "Member Variables"
    ''' <summary>
    ''' Extension helper set by Initialize and used for logging.
    ''' </summary>
    Private _ehb As GeODinExtension
    ''' <summary>
    ''' GDI bitmap handle for the window icon. Zero means not created yet. OnDestroy frees it.
    ''' </summary>
    Private _bitmap_handle As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' GetHbitmap returns an unmanaged GDI handle that the garbage collector never frees, so it
    ''' must be released through this call.
    ''' </summary>
    <DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The hook argument is ignored here; the framework passes the hook again through OnCreate.
    ''' </summary>
    Public Sub New(ByVal hook As Object)
        Me.New()
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
#End Region

    Private _view_mgr As TreeViewMgr
    Private _sorter As NodeSorter
    Private _project_added As Boolean = False
    ''' <summary>
    ''' Alias name to path map loaded once from the application's property set and applied to each
    ''' newly added project.
    ''' </summary>
    Private _def_aliases As Generic.Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Directory assigned as TopLevelDir of new projects when non-empty.
    ''' </summary>
    Private _def_base_path As String = Nothing
    Private _cmd_buttons As New List(Of Control)
    Private _view_context_menu As Boolean = False

    Public Property ExtensionHelper As GeODinExtension Implements IXtnExplorer.ExtensionHelper
        Get
            Return Me._ehb
        End Get
        Set(ByVal h As GeODinExtension)
            Me._ehb = h
        End Set
    End Property
    ''' <summary>
    ''' Returns False and wires nothing when the helper or its GeODinApp is missing.
    ''' </summary>
    Public Overloads Function Initialize(ByVal b As GeODinExtension) As Boolean Implements IXtnExplorer.Initialize
        Initialize = False

        If (b Is Nothing) OrElse (b.GeODinApp Is Nothing) Then
            Return Initialize
        Else
            Me.ExtensionHelper = b
            AddHandler b.EventPublisher.ConnectionChanged, AddressOf OnConnectionChanged
            AddHandler b.EventPublisher.ProjectCreated, AddressOf OnProjectCreated
            AddHandler b.EventPublisher.ProjectRemoved, AddressOf OnProjectRemoved
            Me._view_mgr = New TreeViewMgr(b)
            Me._sorter = New NodeSorter

            ' Expand and collapse events are handled by the tree manager, which owns the node
            ' content.
            AddHandler Me.treeView1.AfterCollapse, AddressOf Me._view_mgr.OnNodeWillCollapse
            AddHandler Me.treeView1.AfterExpand, AddressOf Me._view_mgr.OnNodeWillExpand
            AddHandler b.AuxiliaryDisplay.AuxDisplayChanged, AddressOf OnAuxDisplayChanged

            AddHandler Me._view_mgr.AuxDisplayClearRequested, AddressOf OnAuxDisplayClearRequested

            ' Defaults are fetched only while the map is empty. The fields are filled through
            ' ByRef, so a later call keeps the first values found.
            If _def_aliases Is Nothing OrElse _def_aliases.Count = 0 Then
                GetDefaultPathAliasAndBasePath(_def_aliases, _def_base_path)
            End If

            ' When the application already has projects and no id was saved, the active project's
            ' id is adopted and persisted.
            If (b.GeODinApp.Projects IsNot Nothing) AndAlso (b.GeODinApp.Projects.Count > 0) Then
                If (LastOpenProject Is Nothing) OrElse (LastOpenProject.Length = 0) Then
                    LastOpenProject = b.GeODinApp.ActiveProject.ID
                End If
            End If

            ' A saved id leads to adding that project. Otherwise the tree is rebuilt from scratch.
            If LastOpenProject IsNot Nothing Then
                Me.AddGeODinProject(LastOpenProject)
            Else
                ReInitTreeView()
            End If

            Initialize = True
            ' Active-project changes are only followed after initialization has succeeded.
            AddHandler b.GeODinApp.ActiveProjectChanged, AddressOf OnActiveProjectChanged
        End If

    End Function

    ''' <summary>
    ''' Last opened project id stored in user settings. The setter saves at once so the value
    ''' survives restarts. VB names are case-insensitive, so both spellings reach the same setting.
    ''' </summary>
    Public Property LastOpenProject() As String
        Get
            Return My.Settings.GeoDinLastOpenProject
        End Get
        Set(ByVal val As String)
            My.Settings.GeODinLastOpenProject = val
            My.Settings.Save()
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the tree through the manager. Only the separator and Remove entries are shown, and
    ''' only when an active object exists. Then the map node is added, equal-text siblings are
    ''' merged and branches expanded.
    ''' </summary>
    Private Sub ReInitTreeView()
        If (Me._view_mgr Is Nothing) Then Exit Sub
        _view_context_menu = False

        Me._view_mgr.Init()

        mnuAppend.Visible = False
        mnuReplace.Visible = False
        mnuAdd.Visible = False
        mnuSep1.Visible = ((_view_mgr.ActiveObj Is Nothing) = False)
        mnuRemove.Visible = ((_view_mgr.ActiveObj Is Nothing) = False)

        Me.treeView1.ContextMenuStrip = Me.CntxMenu_DataView

        Me._view_mgr.AddMapNode()
        ' Merging runs before expanding so merged children are expanded under their surviving
        ' parent.
        CollapseTreeViewSafe(treeView1.Nodes)
        Expand(Me.treeView1.Nodes)
    End Sub


#Region "General Treeview Own implementation"
    ''' <summary>
    ''' Expands depth-first, children before their parent. It iterates over a snapshot list because
    ''' merging removes nodes from the live collection.
    ''' </summary>
    Private Sub Expand(nodes As TreeNodeCollection)
        For Each node As TreeNode In nodes.Cast(Of TreeNode)().ToList()
            If node.Nodes.Count > 0 Then
                Expand(node.Nodes)
                node.Expand()
            End If
            ' Re-runs the top-level merge after each root node is visited.
            CollapseTreeViewSafe(Me.treeView1.Nodes)

        Next
    End Sub

#Region "Avoiding label duplication"
    ''' <summary>
    ''' Walks the root nodes keeping the first node of each text. A later root with the same text,
    ''' compared case-insensitively, gives its children to the kept node and is removed. Example:
    ''' roots "Map", "Data", "map" leave "Map" holding the children of both.
    ''' </summary>
    Private Sub CollapseTreeViewSafe(ByVal nodes As TreeNodeCollection)
        Dim list = New List(Of TreeNode)()
        ' The snapshot prevents enumerating a collection that MoveSafe changes during the loop.
        For Each node As TreeNode In nodes.Cast(Of TreeNode)().ToList()

            If list.Count = 0 Then
                list.Add(node)
                CollapseTreeViewSafeRecursively(node.Nodes)
            Else
                If ContainedSafe(list, node) = False Then
                    list.Add(node)
                    CollapseTreeViewSafeRecursively(node.Nodes)
                Else
                    Dim lEqualNode As TreeNode =
                            FindEqual(list, node)
                    ' Children moved here are appended after the kept node's subtree was already
                    ' merged, so they are only merged on a later pass.
                    MoveSafe(lEqualNode, node)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same merge as CollapseTreeViewSafe but for child collections. Duplicates are removed from
    ''' their own parent via MoveSafeRecursively.
    ''' </summary>
    Private Sub CollapseTreeViewSafeRecursively(ByVal nodes As TreeNodeCollection)
        Dim list = New List(Of TreeNode)()

        For Each node As TreeNode In nodes.Cast(Of TreeNode)().ToList()
            If list.Count = 0 Then
                list.Add(node)
                CollapseTreeViewSafeRecursively(node.Nodes)
            Else
                If ContainedSafe(list, node) = False Then
                    list.Add(node)
                    If node.Nodes.Count > 0 Then
                        CollapseTreeViewSafeRecursively(node.Nodes)
                    End If
                Else
                    Dim lEqualNode As TreeNode = FindEqual(list, node)
                    MoveSafeRecursively(lEqualNode, node)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first listed node with the same text, or Nothing. Callers only use it after
    ''' ContainedSafe returned True.
    ''' </summary>
    Private Function FindEqual(ByVal list As List(Of TreeNode),
                        ByVal node As TreeNode) As TreeNode
        For Each n As TreeNode In list
            If n.Text = node.Text Then
                Return n
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Linear text search, so merging a collection of n siblings costs up to n squared comparisons.
    ''' </summary>
    Private Function ContainedSafe(ByVal list As List(Of TreeNode),
                                   ByVal node As TreeNode) As Boolean
        For Each x In list
            If (x.Text = node.Text) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Each child is detached before being added to the kept node, because a TreeNode already in a
    ''' tree cannot be added elsewhere. The emptied duplicate is then removed from its own parent.
    ''' </summary>
    Private Sub MoveSafeRecursively(ByVal parent As TreeNode, ByVal child As TreeNode)
        While child.Nodes.Count > 0
            Dim n As TreeNode = child.Nodes(0)
            n.Remove()
            parent.Nodes.Add(n)
        End While
        child.Remove()
    End Sub

    Private Sub MoveSafe(ByVal parent As TreeNode, ByVal child As TreeNode)
        While child.Nodes.Count > 0
            Dim n As TreeNode = child.Nodes(0)
            n.Remove()
            parent.Nodes.Add(n)
        End While
        ' Removes the duplicate from the root collection, so this variant suits only top-level
        ' nodes.
        Me.treeView1.Nodes.Remove(child)
    End Sub

#End Region


#End Region
#Region "System functions (current Geodin source)"
    ''' <summary>
    ''' Creates a project for the given name and makes it CurrentProject. If the name is already
    ''' listed, it stops with the new object current. Otherwise it adds the project, applies default
    ''' aliases and base path, activates it, adds its tree node and saves the session.
    ''' </summary>
    Private Sub AddGeODinProject(ByVal name As String, Optional ByVal store_path As String = Nothing)
        Dim prj As GeODinProject = Nothing

        Try
            If Me.GeODinApp Is Nothing Then Exit Sub

            prj = New GeODinProject(Me.GeODinApp, name)
            Dim prev_prj = Me.GeODinApp.CurrentProject
            Me.GeODinApp.CurrentProject = prj

            If GeODinApp.Projects.Contains(name) Then
                Exit Sub
            End If
            If (Me._def_aliases IsNot Nothing) AndAlso (Me._def_aliases.Count > 0) Then
                For Each kvp As KeyValuePair(Of String, String) In Me._def_aliases

                    ' Aliases whose path equals their own name are skipped. For entries
                    ' "Data"→"C:\Geo" and "TMP"→"tmp", only Data is applied, since the comparison
                    ' ignores case.
                    If kvp.Value = kvp.Key Then Continue For

                    If prj.GeODinAliases.Contains(kvp.Key) = False Then
                        prj.GeODinAliases.Add(kvp.Key)
                    End If
                    ' Existing aliases of that name are overwritten with the default path.
                    prj.GeODinAliases(kvp.Key).Path = kvp.Value

                Next
            End If

            If (Me._def_base_path IsNot Nothing) AndAlso (Me._def_base_path.Length > 0) Then
                prj.TopLevelDir = Me._def_base_path
            End If

            Me.GeODinApp.Projects.Add(prj)

            ' A project left without any alias is taken back out, the previous current project is
            ' restored and the failure is logged.
            If prj Is Nothing OrElse prj.GeODinAliases Is Nothing OrElse prj.GeODinAliases.Count = 0 Then
                If (prj IsNot Nothing) Then
                    Me.GeODinApp.Projects.Remove(prj)
                    Me.GeODinApp.CurrentProject = prev_prj
                    Me.ExtensionHelper.Log_Info("Das Projekt konnte nicht angelegt werden", Reflection.MethodBase.GetCurrentMethod, _BatchMode, , LOG_GEODIN_APPLICATIONEXTENSION_MASK)
                End If
                Exit Sub
            End If

            ' Activation, node creation and session save happen only for a project that kept its
            ' aliases.
            Me.GeODinApp.Projects.SetActiveID(name)
            Me._view_mgr.AddProjectNode(prj.ID)

            Me.GeODinApp.SaveSession(GeODinApplication.EXTR_MASK)   'Session speichern!
            Exit Sub
        Catch
        End Try
        ' Reached only after an exception, since the success path exits earlier. Errors inside the
        ' Try are swallowed and turned into this log entry.
        Me.ExtensionHelper.Log_Info("Das Projekt konnte nicht angelegt werden", Reflection.MethodBase.GetCurrentMethod, _BatchMode, , LOG_GEODIN_APPLICATIONEXTENSION_MASK)

    End Sub

    ''' <summary>
    ''' Reads the EXTR_ALII dictionary and the EXTR_BASEPATH string from the application's property
    ''' set. Outputs are left unchanged when a property is missing or empty, and the base path is
    ''' read only if aliases exist. Cast failures are swallowed.
    ''' </summary>
    Private Sub GetDefaultPathAliasAndBasePath(ByRef out_alii As Generic.Dictionary(Of String, String), ByRef out_basepath As String)
        Try
            Dim super_obj As ESRI.ArcGIS.esriSystem.IPropertySet = Nothing
            If Not Me.GeODinApp Is Nothing Then
                super_obj = Me.GeODinApp.SuperObject
            End If
            If super_obj Is Nothing Then Exit Sub

            If Not super_obj.HasProperty("EXTR_ALII") Then Exit Sub
            Dim alii As Generic.Dictionary(Of String, String) = CType(super_obj.GetProperty("EXTR_ALII"), Generic.Dictionary(Of String, String))
            If alii Is Nothing OrElse alii.Count = 0 Then Exit Sub

            out_alii = alii

            If (Not super_obj.HasProperty("EXTR_BASEPATH")) Then Exit Sub
            Dim b_path As String = CType(super_obj.GetProperty("EXTR_BASEPATH"), String)
            If b_path Is Nothing OrElse b_path.Length = 0 Then Exit Sub

            out_basepath = b_path
        Catch
        End Try
    End Sub


#Region "Event Handlers"
    Private Sub OnConnectionChanged(ByVal sender As Object, ByVal index As Integer)
        If Me._view_mgr Is Nothing Then Exit Sub

        '-1: Connection Closed
        ' 0: Connection Opened
        ' 1: Connection Changed
        Select Case index
            Case -1
                Me._view_mgr.DatabaseNode = Nothing
            Case 0
                ' For an opened connection the sender must be the GeODinApplication, whose
                ' CurrentDatabase becomes the database node. Code 1 leaves the node as it is.
                Me._view_mgr.DatabaseNode = CType(sender, GeODinApplication).CurrentDatabase
            Case 1

        End Select
    End Sub


    Private Sub OnProjectCreated(ByVal sender As Object, ByVal index As Int32)
        RemoveHandler CType(fileManager, GeODinFileManager).ProjectCreated, AddressOf OnProjectCreated
        AddHandler CType(fileManager, GeODinFileManager).ProjectCreated, AddressOf OnProjectCreated
    End Sub

    Private Sub OnProjectRemoved(ByVal sender As Object, ByVal prj_id As String)
        If Me._view_mgr Is Nothing Then Exit Sub

        ' Removes the tree node of the project with this id.
        Me._view_mgr.RemoveProjectNode(prj_id)
    End Sub

    Private Sub OnActiveProjectChanged(ByVal sender As GeODinApplication)
        ' Reads the active project from GeODinApp rather than from the sender argument.
        Dim prj_id As String = GeODinApp.ActiveProject.ID
        Me._view_mgr.ActiveProject = prj_id
    End Sub

    Private Sub OnAuxDisplayChanged(ByVal aux As IAuxDisplay)
        ' Passes the new auxiliary display to the tree manager.
        Me._view_mgr.SetAuxDisplay(aux)
    End Sub

    Private Sub OnAuxDisplayClearRequested(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub OnClickExpandCollapseTreeBtn(sender As Object, e As EventArgs) Handles btn_expand_collapse.Click

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Frees the icon handle once and resets it to zero, so a repeated call does nothing.
    ''' </summary>
    Private Sub IDockableWindowDef_OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy
        If _bitmap_handle <> IntPtr.Zero Then
            DeleteObject(_bitmap_handle)
            _bitmap_handle = IntPtr.Zero
        End If

    End Sub

    ''' <summary>
    ''' Identifier of the window definition, equal to the class ProgId.
    ''' </summary>
    Private ReadOnly Property IDockableWindowDef_Name() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
        Get
            Return "ArcMapClassGeODin.GeODinDockableWindow"
        End Get
    End Property

    ''' <summary>
    ''' Window handle of this control, which the framework hosts inside the dockable frame.
    ''' </summary>
    Private ReadOnly Property IDockableWindowDef_ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            Return Me.Handle.ToInt32()
        End Get
    End Property

    Private ReadOnly Property IDockableWindowDef_UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            ' Returns the control itself so hosting code can reach it through the window's user
            ' data.
            Return Me
        End Get
    End Property

    Private ReadOnly Property IDockableWindowImageDef_Bitmap() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowImageDef.Bitmap
        Get
            If _bitmap_handle = IntPtr.Zero Then
                Dim img As Bitmap
                ' The file name is resolved against the folder of this assembly.
                img = New Bitmap(Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "image16x16.ico"))

                ' The GDI bitmap handle is created once and kept until the window is destroyed.
                _bitmap_handle = img.GetHbitmap()
                ' GetHbitmap made an independent GDI copy, so the managed bitmap can be disposed
                ' while the handle stays valid.
                img.Dispose()
            End If
            Return _bitmap_handle.ToInt32()
        End Get
    End Property

    Private Sub IDockableWindowDef_OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
        ' The hook from the framework becomes GeODinApp, which project creation and the defaults
        ' loader require.
        Me.GeODinApp = hook
    End Sub

    Private ReadOnly Property IDockableWindowDef_Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            Return "GeODin Data Explorer"
        End Get
    End Property

#Region "Refit zoom to Site"

    Private Sub DockableWindow_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' With OwnerDrawAll the TreeView raises DrawNode for every node and paints nothing itself.
        treeView1.DrawMode = TreeViewDrawMode.OwnerDrawAll
    End Sub

#End Region


End Class
