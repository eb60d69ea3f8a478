' Provides an ArcMap dockable window whose tree lists GeODin databases with their projects and
' queries, drawing its state from the shared gGeODin object. The shared register and unregister
' functions add or remove the class's CLSID in ArcMap's dockable-window category. The constructor
' wires up the extension, settings, property window and panels and then publishes the instance as
' gGeODin.DockWin. ArcMap later calls OnCreate, which builds the image list, the context menus and
' the tree, in that order. TVwDatabases_Refresh walks gGeODin.Databases and passes each database
' to TVwDatabases_UpdateNode or TVwDatabases_DropNode, then optionally prunes and expands the
' database nodes.
Option Compare Text

Imports Drametix.GeODinXtn
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Reflection
Imports System.Threading.Thread


<Microsoft.VisualBasic.ComClass("0dddcd61-3690-4517-a197-7511b3d61ac5", "0df51258-4820-4331-a356-8954d88d2640", "f7ae1526-c7af-4ad7-8778-9decd13d13a9"), _
 System.Runtime.InteropServices.ProgId("ArcMapClassGeODin.GeODinDockableWindow"), _
 Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class GeODinDockableWindow
    Inherits UserControl
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef
    Implements ESRI.ArcGIS.Framework.IDockableWindowImageDef

    Implements Drametix.GeODinXtn.IXtnExplorer

    '-------

#Region "ArcGIS Component Category Registrar generated code"
    'Register the class as a control under ArcMap's Dockable Window category
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Overloads Shared Sub RegisterFunction(ByVal registerType As Type)
        '
        ' Required for ArcGIS Component Category Registration
        '
        ArcGISCategoryRegistration(registerType)

    End Sub

    'Unregister the class 
    <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Overloads Shared Sub UnregisterFunction(ByVal registerType As Type)
        '
        ' Required for ArcGIS Component Category Unregistration
        '
        ArcGISCategoryUnregistration(registerType)

    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid} for the registered type.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxDockableWindows.Register(regKey)

    End Sub

    ''' <summary>
    ''' Builds the same CLSID key as registration, so unregistering removes exactly the entry that
    ''' registration added.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxDockableWindows.Unregister(regKey)

    End Sub

#End Region

    Private doubleClickRectangle As New Rectangle
    Private WithEvents doubleClickTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Stays IntPtr.Zero until the Bitmap property is first read, and then holds that GDI handle
    ''' for the rest of the window's life.
    ''' </summary>
    Private mBitmapHandle As IntPtr = IntPtr.Zero

    Sub New()
        ' The UI culture is set before InitializeComponent, so localized resources loaded by the
        ' designer code use gGeODin's culture.
        System.Threading.Thread.CurrentThread.CurrentUICulture = gGeODin.CurrentCulture

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Caption reads m_extension, so it is only valid after this constructor has run.
        m_extension = GeODinExtension.GetGeODinExtension
        m_settings = GeODinXtn.ocSettings.GetSelf()

        ' Add any initialization after the InitializeComponent() call.
        mBitmap = New Bitmap(My.Resources.cmdXtnExplorer_16)
        frmProperty = GeODinFrmProperty.GetDockableWindow(gGeODin.Application)

        ' All three panels fill the control, so the visible one alone decides which view shows;
        ' the database view is the starting one.
        panTools.Visible = False
        panDatabase.Visible = True
        panSystem.Visible = False

        panTools.Dock = DockStyle.Fill
        panDatabase.Dock = DockStyle.Fill
        panSystem.Dock = DockStyle.Fill

        ' The tree's Tag holds the same database collection that the refresh code iterates.
        TVwDatabases.Tag = gGeODin.Databases

        ' UserData hands ArcMap this control itself.
        m_UserData = Me

        gGeODin.DockWin = Me

    End Sub

    Public Function showMsgBox(ByVal Text As String, ByVal Caption As String) As System.Windows.Forms.DialogResult

        Dim Helpfile As String
        Helpfile = gGeODin.GetResHelp

        ' The context menu is the owner, so the box is modal to it. The help button always opens
        ' the same fixed topic, whatever text is shown.
        Dim MsgBoxResult As System.Windows.Forms.DialogResult = MessageBox.Show(Me.ConMenDatabaseAdd, Text, Caption, _
                                    MessageBoxButtons.OK, _
                                    MessageBoxIcon.Warning, _
                                    MessageBoxDefaultButton.Button1, _
                                    CType(0, MessageBoxOptions), Helpfile, HelpNavigator.Topic, "/Help/res.de/top008002.htm#cmdComToolSelection")

        showMsgBox = MsgBoxResult

    End Function

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            ' The caption is a resource term, so it follows the extension's language rather than a
            ' fixed string.
            Return m_extension.GetResTerm("ocxXtnExplorer_Caption")
        End Get
    End Property

    Public ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            ' ArcMap's interface takes the window handle as a 32-bit integer.
            Return Me.Handle.ToInt32
        End Get
    End Property

    ''' <summary>
    ''' Named Name1 because Name is already taken by Control.Name; it returns the control's own
    ''' name.
    ''' </summary>
    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
        Get
            Return Me.Name
        End Get
    End Property

    ''' <summary>
    ''' The image list must be built before TVwDatabases_Initialize, which assigns dbsTImgList to
    ''' the tree; the context menus are also set up before any node exists.
    ''' </summary>
    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
        dbsTImgList = makeImageList()

        ConMenDatabaseRoot_Initialize()
        ConMenDatabaseAdd_Initialize(gGeODin.Databases)
        ConMenDatabase_Initialize()
        ConMenProject_Initialize()
        ConMenQuery_Initialize()

        TVwDatabases_Initialize()

        ' The sorter is attached after the first fill, so nodes are reordered by NodeSorter from
        ' then on.
        TVwDatabases.TreeViewNodeSorter = New NodeSorter()

        Me.HelpProvider1.HelpNamespace = gGeODin.GetResHelp
        ' The default value from New is overwritten on the next line; only HelpNavigator.Topic
        ' takes effect.
        Dim helpNavigator1 As HelpNavigator
        helpNavigator1 = New HelpNavigator()
        helpNavigator1 = HelpNavigator.Topic
        Me.HelpProvider1.SetHelpNavigator(Me, helpNavigator1)
        Me.HelpProvider1.SetShowHelp(Me, True)

    End Sub
    Public Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy
    End Sub

    Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            Return Me.m_UserData
        End Get
    End Property


    ''' <summary>
    ''' Returns a new bitmap that the caller owns. Image1 forms the bottom layer, an optional white
    ''' veil sits on top of it, and Image2 is drawn over both.
    ''' </summary>
    Private Function combine_Images(ByVal Image1 As Bitmap, ByVal Transparency As Integer, ByVal Image2 As Bitmap) As System.Drawing.Bitmap
        'overlay Image2 over Image1 (same size) (Image 2 transparent color = Magenta)
        'in a bitmap with the size of the largest image
        'reference: http://www.anthemion.co.uk/guibaker/info.php?id=42

        Dim x, y, wd, ht As Integer
        ' The canvas takes the larger width and the larger height, so neither image is clipped.
        Dim bmTarget As New System.Drawing.Bitmap(Math.Max(Image1.Width, Image2.Width), Math.Max(Image1.Height, Image2.Height)) 'create a new bitmap calld bmTarget
        Dim grTarget As Graphics = Graphics.FromImage(bmTarget) 'Create a graphics object for this bitmap

        Image1.MakeTransparent() 'make color of pixel(0,0)  (by default) the transparent color
        grTarget.DrawImage(Image1, New RectangleF(0, 0, Image1.Width, Image1.Height)) 'draw Image 1 on bmtTarget

        ' if required make image 1 transparent by replacing all pixels by the same color (as the one in the left upper corner)
        If Transparency < 100 Then
            wd = Image1.Width : ht = Image1.Height
            Dim Dummy1 As Bitmap = New Bitmap(wd, ht)
            ' Alpha is Transparency*255/100; for makeImageList's 30 that gives 76.5, which CInt
            ' rounds to 76, a light white wash. At 100 or above, no veil is drawn.
            Dim ColorTemp As Color = Color.FromArgb(CInt(Transparency * 255 / 100), 255, 255, 255)
            For x = 0 To wd - 1
                For y = 0 To ht - 1
                    ' Fills every pixel with the same translucent white; a 16 by 16 icon takes 256
                    ' SetPixel calls.
                    Dummy1.SetPixel(x, y, ColorTemp) 'copy a pixel with the selected color at the x/y position of Image 1 into a temporary bitmap
                Next
            Next
            'copy transparent image in bitmap file using a temporary bitmap (transparency 255 to 0)
            grTarget.DrawImage(Dummy1, New RectangleF(0, 0, wd, ht))
            Dummy1.Dispose()
        End If

        Image2.MakeTransparent() 'make color of pixel(0,0) the transparent color
        ' Drawn last, so Image2's opaque pixels cover both the base image and the veil.
        grTarget.DrawImage(Image2, New RectangleF(0, 0, Image2.Width, Image2.Height)) 'draw Image 2 on bmTarget

        grTarget.Dispose() 'Throw grTarget away
        grTarget = Nothing

        Return bmTarget 'return the bitmap
    End Function

    ''' <summary>
    ''' Each image's key is the enum member's name, and images are added in enum order. An
    ''' ImageIndex taken from an enum value matches the list only when the enum counts up from
    ''' CommonNew without gaps.
    ''' </summary>
    Private Function makeImageList() As System.Windows.Forms.ImageList
        Dim iW As Integer = 16
        Dim iH As Integer = 16
        Dim imgTrans As Integer = 30
        Dim tImgList As System.Windows.Forms.ImageList

        tImgList = New ImageList
        tImgList.ColorDepth = ColorDepth.Depth24Bit
        tImgList.ImageSize = New System.Drawing.Size(iW, iH)

        Dim bm As Bitmap
        Dim bm1 As Bitmap
        Dim bm2 As Bitmap

        Dim imgElement As ImgGeODin_16
        For imgElement = ImgGeODin_16.CommonNew To ImgGeODin_16.DbsPrjQrySubTotal
            ' A composite member such as A_B is first looked up whole, as A_B_16.
            bm = CType(My.Resources.ResourceManager.GetObject(imgElement.ToString() & "_16"), System.Drawing.Bitmap)
            If (bm Is Nothing) Then
                Try
                    ' When the whole name is missing, the part before the first underscore is the
                    ' base image and the part after it is the overlay, so A_B combines A_16 with
                    ' B_16.
                    bm1 = CType(My.Resources.ResourceManager.GetObject(imgElement.ToString.Split(CChar("_"))(0) & "_16"), System.Drawing.Bitmap)
                    bm2 = CType(My.Resources.ResourceManager.GetObject(imgElement.ToString.Split(CChar("_"))(1) & "_16"), System.Drawing.Bitmap)
                    ' A missing part throws into the Catch below. A name with no underscore fails
                    ' at index 1 and lands there too, as does a number string produced by a gap in
                    ' the enum.
                    If (bm1 Is Nothing Or bm2 Is Nothing) Then
                        Throw New ApplicationException(String.Format("Missing image {0}", imgElement.ToString()))
                    Else
                        bm = combine_Images(bm1, imgTrans, bm2)
                    End If
                Catch ex As Exception
                    ' Every failure ends in the placeholder image, so the list always receives one
                    ' entry for each enum value.
                    bm = My.Resources.Missing_16
                End Try
            End If
            tImgList.Images.Add(CStr(imgElement.ToString()), bm)
        Next

        '--Return image list
        Return tImgList
    End Function
    ''' <summary>
    ''' Builds the same keyed list but takes each resource exactly as found, with no composite
    ''' fallback and no placeholder.
    ''' </summary>
    Private Function makeImageList_01() As System.Windows.Forms.ImageList
        Dim tImgList As System.Windows.Forms.ImageList

        tImgList = New ImageList
        tImgList.ColorDepth = ColorDepth.Depth24Bit
        tImgList.ImageSize = New System.Drawing.Size(16, 16)

        Dim imgElement As ImgGeODin_16

        For imgElement = ImgGeODin_16.CommonNew To ImgGeODin_16.DbsPrjQrySubTotal
            tImgList.Images.Add(CStr(imgElement.ToString()), CType(My.Resources.ResourceManager.GetObject(imgElement.ToString() & "_16"), System.Drawing.Bitmap))
        Next

        Return tImgList
    End Function

    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowImageDef.Bitmap
        Get
            ' The GDI bitmap handle is made on the first read and kept for the window.
            If mBitmapHandle = IntPtr.Zero Then
                Dim bmp As New Bitmap(My.Resources.cmdXtnExplorer_16)

                bmp.MakeTransparent()
                ' GetHbitmap creates a separate GDI object, so the managed Bitmap can be disposed
                ' right after it while the handle stays valid.
                mBitmapHandle = bmp.GetHbitmap
                bmp.Dispose()
            End If

            Return mBitmapHandle.ToInt32
        End Get

    End Property


    ''' <summary>
    ''' UpdateContents refreshes ArcMap's table of contents, and ActiveView.Refresh redraws the map.
    ''' </summary>
    Private Sub MxRefresh()
        Dim pDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        pDoc = gGeODin.Application.Document

        pDoc.UpdateContents()
        pDoc.ActiveView.Refresh()
    End Sub

#Region "MY functions"

    Private Sub TVwDatabases_Initialize()

        '--- Set up database tree view
        TVwDatabases.DrawMode = TreeViewDrawMode.OwnerDrawText
        ' Keeps the selected node highlighted after the tree loses focus.
        TVwDatabases.HideSelection = False
        TVwDatabases.ShowNodeToolTips = True

        '--- set up associated image list
        TVwDatabases.ImageList = dbsTImgList

        '--- define nodes
        TVwDatabases.Nodes.Clear()
        ' The root node has to exist before the refresh, which looks it up by the key
        ' dbsTNodeRoot.
        TVwDatabases.Nodes.Add(gGeODin.GetNode)
        ' Passing 1 makes this first fill also prune and expand the database nodes.
        TVwDatabases_Refresh(1)
        TVwDatabases.Nodes(dbsTNodeRoot).Expand()

    End Sub

    ''' <summary>
    ''' OptAutoOpen is an Object compared with 1 at run time; the default 0 only syncs the nodes and
    ''' skips the pruning and expanding.
    ''' </summary>
    Public Sub TVwDatabases_Refresh(Optional ByRef OptAutoOpen As Object = 0)

        '--- update node list
        Dim ScanDatabase As GeODinDatabase
        Dim Node As TreeNode

        TVwDatabases.SuspendLayout()

        For Each ScanDatabase In gGeODin.Databases
            ' State equals State Or DbsUsed only when the DbsUsed bit is already set, so used
            ' databases that are configured as hidden get no update at all.
            If (ScanDatabase.State = (ScanDatabase.State Or GeODinDatabase.EnumState.DbsUsed)) Then
                If ScanDatabase.ConfigXtnHideDatabase = True Then
                    GoTo NextScanDatabase
                End If
            End If
            ' The inequality holds when the DbsUsedFailure bit is clear. If the bit is set, Or
            ' changes nothing, the two sides match, and the node is dropped instead.
            If (ScanDatabase.State <> (ScanDatabase.State Or _
                                        GeODinDatabase.EnumState.DbsUsedFailure)) Then
                TVwDatabases_UpdateNode(ScanDatabase)
            Else
                TVwDatabases_DropNode(ScanDatabase)
            End If
NextScanDatabase:
        Next

        '--- expand node if a database has just opened
        If (OptAutoOpen = 1) Then
            Me.Cursor = Cursors.WaitCursor
            '--- remove all databases ---
            With TVwDatabases.Nodes(dbsTNodeRoot)
                ' Runs backwards so that removing a node does not shift the indexes still to be
                ' visited.
                For intIdx As Integer = .Nodes.Count - 1 To 0 Step -1
                    Try
                        ' m_DB holds this node's database during the FindIndex call. A Tag that is
                        ' not a GeODinDatabase throws, the exception is swallowed, and that node
                        ' is kept.
                        m_DB = CType(.Nodes(intIdx).Tag, GeODinDatabase)
                        If gGeODin.Databases.FindIndex(AddressOf IndexOfDatabaseToRemove) = -1 Then
                            .Nodes(intIdx).Remove()
                        End If
                    Catch ex As Exception

                    Finally
                        m_DB = Nothing
                    End Try
                Next

                '--- add all databases ---
                For Each m_DB In gGeODin.Databases.FindAll(Function(x As GeODinDatabase) (((x.State And GeODinDatabase.EnumState.DbsUsed) = GeODinDatabase.EnumState.DbsUsed) = True Or x.DbsProjectCount > 0) And x.ConfigXtnHideDatabase = False)
                    Try
                        ' A missing key yields Nothing, so Expand throws and the Catch skips that
                        ' database.
                        Node = .Nodes(m_DB.GUID)
                        Node.Expand()
                    Catch ex As Exception
                        '--- new database
                    End Try
                Next

            End With

            Me.Cursor = Cursors.Default
        End If

        TVwDatabases.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Chooses a base image by connection type and then offsets it by state: +2 for failure, +3 for
    ''' open, +0 for merely used. The order of the checks means failure wins over open.
    ''' </summary>
    Friend Sub TVwDatabases_UpdateNode_01(ByVal Database As GeODinDatabase)
        Dim DbsNode As TreeNode
        Dim RootNode As TreeNode
        Dim ImgIdx As ImgGeODin_16

        If Database.IsDACCnn Then
            ImgIdx = ImgGeODin_16.GoDBCnnDAC
        Else
            ImgIdx = ImgGeODin_16.GoDBCnnADO
        End If

        RootNode = TVwDatabases.Nodes(dbsTNodeRoot)
        If Not RootNode.Nodes.ContainsKey(Database.GUID) Then
            RootNode.Nodes.Add(Database.GetNode)
        End If
        DbsNode = RootNode.Nodes(Database.GUID)

        Dim EmptyKeys() As String
        Dim RemoveNodes As List(Of TreeNode)

        If (Database.State And GeODinDatabase.EnumState.DbsFailure) <> 0 Then
            DbsNode.ImageIndex = ImgIdx + 2
            DbsNode.SelectedImageIndex = DbsNode.ImageIndex
            DbsNode.Collapse()
        ElseIf (Database.State And GeODinDatabase.EnumState.DbsOpen) <> 0 Then
            DbsNode.ImageIndex = ImgIdx + 3
            DbsNode.SelectedImageIndex = DbsNode.ImageIndex
            EmptyKeys = New String() {}
            If Database.UniqueLocationID <> 1 Then
                ' The second assignment wins, so EmptyKeys stays empty and the cleanup loop
                ' further down visits no keys.
                EmptyKeys = New String() {Database.PrjID & "::" & CStr(256), Database.PrjID & "::" & CStr(512)}
                EmptyKeys = New String() {}

                '--- add new projects
                For Each Project As GeODinProject In Database.Projects
                    If Not DbsNode.Nodes.ContainsKey(Project.ID) Then
                        DbsNode.Nodes.Add(Project.GetNode)
                    End If
                Next

                '--- remove projects that no longer exist
                RemoveNodes = New List(Of TreeNode)
                For Each PrjNode As TreeNode In DbsNode.Nodes
                    ' Matches each node's key (its Name) against the project IDs; nodes tagged
                    ' with anything other than a project, such as query nodes, are left alone.
                    If TypeOf PrjNode.Tag Is GeODinProject AndAlso -1 = Database.Projects.FindIndex(Function(Prj As GeODinProject) Prj.ID = PrjNode.Name) Then
                        RemoveNodes.Add(PrjNode)
                    End If
                Next
                ' Removal happens after the scan, because changing DbsNode.Nodes inside the For
                ' Each above would break the enumeration.
                For Each PrjNode As TreeNode In RemoveNodes
                    DbsNode.Nodes.Remove(PrjNode)
                Next
            End If

            TVwDatabases_UpdateQryTree(DbsNode, GeODinQuery.EnumDesc.None)

            For Each Key As String In EmptyKeys
                Try
                    ' A missing key gives Nothing, and the resulting exception is swallowed.
                    If DbsNode.Nodes(Key).GetNodeCount(False) = 0 Then
                        DbsNode.Nodes(Key).Remove()
                    End If
                Catch ex As Exception
                End Try
            Next
        ElseIf (Database.State And GeODinDatabase.EnumState.DbsUsed) <> 0 Then
            DbsNode.ImageIndex = CInt(ImgIdx)
            DbsNode.SelectedImageIndex = DbsNode.ImageIndex
            DbsNode.Collapse()
        Else
            ' A database that is neither failed, open nor used loses its node together with all
            ' its children.
            DbsNode.Nodes.Clear()
            DbsNode.Remove()
        End If
    End Sub

    ''' <summary>
    ''' Same sync as TVwDatabases_UpdateNode_01, but it never changes the images. Hidden, failed, or
    ''' disabled-but-used databases keep their node and are only collapsed.
    ''' </summary>
    Friend Sub TVwDatabases_UpdateNode(ByVal Database As GeODinDatabase)
        Dim DbsNode As TreeNode
        Dim RootNode As TreeNode = TVwDatabases.Nodes(dbsTNodeRoot)

        If RootNode.Nodes.ContainsKey(Database.GUID) Then
            ' The return value is discarded; the existing node is fetched by its GUID key below.
            Database.GetNode()
        Else
            RootNode.Nodes.Add(Database.GetNode)
        End If
        DbsNode = RootNode.Nodes(Database.GUID)

        Dim EmptyKeys() As String
        Dim RemoveNodes As List(Of TreeNode)

        ' Hidden and failure are checked first, so a database that is failed and open at once is
        ' only collapsed, and its projects are not synced.
        If Database.ConfigXtnHideDatabase OrElse (Database.State And GeODinDatabase.EnumState.DbsFailure) <> 0 Then
            DbsNode.Collapse()
        ElseIf Not Database.Enable AndAlso (Database.State And GeODinDatabase.EnumState.DbsUsed) = GeODinDatabase.EnumState.DbsUsed Then
            DbsNode.Collapse()
        ElseIf (Database.State And GeODinDatabase.EnumState.DbsOpen) <> 0 Then
            EmptyKeys = New String() {}
            If Database.UniqueLocationID <> 1 Then
                EmptyKeys = New String() {Database.PrjID & "::" & CStr(256), Database.PrjID & "::" & CStr(512)}
                ' EmptyKeys ends up empty here too, so the key cleanup below does nothing.
                EmptyKeys = New String() {}

                '--- add new projects
                For Each Project As GeODinProject In Database.Projects
                    If Not DbsNode.Nodes.ContainsKey(Project.ID) Then
                        DbsNode.Nodes.Add(Project.GetNode)
                    End If
                Next

                '--- remove projects that no longer exist
                RemoveNodes = New List(Of TreeNode)
                For Each PrjNode As TreeNode In DbsNode.Nodes
                    If TypeOf PrjNode.Tag Is GeODinProject AndAlso -1 = Database.Projects.FindIndex(Function(Prj As GeODinProject) Prj.ID = PrjNode.Name) Then
                        RemoveNodes.Add(PrjNode)
                    End If
                Next
                For Each PrjNode As TreeNode In RemoveNodes
                    DbsNode.Nodes.Remove(PrjNode)
                Next
            End If

            TVwDatabases_UpdateQryTree(DbsNode, GeODinQuery.EnumDesc.None)

            For Each Key As String In EmptyKeys
                Try
                    If DbsNode.Nodes(Key).GetNodeCount(False) = 0 Then
                        DbsNode.Nodes(Key).Remove()
                    End If
                Catch ex As Exception
                End Try
            Next
        ElseIf (Database.State And GeODinDatabase.EnumState.DbsUsed) <> 0 Then
            DbsNode.Collapse()
        Else
            DbsNode.Nodes.Clear()
            DbsNode.Remove()
        End If
    End Sub

    ''' <summary>
    ''' Looks up the node by the database's GUID key and does nothing when it is absent.
    ''' </summary>
    Friend Sub TVwDatabases_RemoveNode(ByVal Database As GeODinDatabase)
        Dim RootNode As TreeNode = TVwDatabases.Nodes(dbsTNodeRoot)

        If RootNode.Nodes.ContainsKey(Database.GUID) Then
            RootNode.Nodes(Database.GUID).Remove()
        End If
    End Sub

    ''' <summary>
    ''' The body is empty, so calling it has no effect.
    ''' </summary>
    Friend Sub TVwDatabases_UpdatePrjNode(Optional ByRef aNode As TreeNode = Nothing)
    End Sub
#End Region

End Class
