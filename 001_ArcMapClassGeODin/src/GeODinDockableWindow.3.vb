' Provides an ArcMap dockable window that hosts a database explorer for the GeODin extension, and
' registers it with ArcGIS through the MxDockableWindows component category when the assembly is
' registered for COM. The constructor sets the UI culture, gets the extension and settings
' singletons, shows the database panel, and publishes the instance through gGeODin.DockWin. When
' ArcMap creates the window, OnCreate builds a keyed 16x16 image list and then initializes the
' context menus and the database tree. The image list uses a resource bitmap for each ImgGeODin_16
' value, or a composite of two bitmaps when no single bitmap exists. The Bitmap property gives
' ArcMap a GDI handle for the window icon.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports System.Windows.Forms
Imports System.Data.Odbc
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports System.ComponentModel
Imports ESRI.ArcGIS.DataSourcesGDB
Imports Drametix.GeODinXtn
Imports System.Linq

Partial Public Class GeODinDockableWindow
    Inherits UserControl
    Implements IDockableWindowDef
    Implements IDockableWindowImageDef
    Implements IXtnExplorer

#Region "Windows Form Designer generated code "
    ''' <summary>
    ''' WithEvents lets Handles clauses attach menu-click handlers to these designer-created items
    ''' and separators.
    ''' </summary>
    Friend WithEvents TSItemProps As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSItemDatabaseProps As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemQuerySeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSItemQueryProps As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSItemProjectProps As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemDatabaseCnnRename As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemQueryExtentCurrent As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemQueryExtentSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSItemQueryExtentFixed As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemQueryExtentFull As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemQueryExtentUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemProjectExtentUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemDatabaseExtentUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemDatabaseRootExtentUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemQueryLyrWith As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemQueryCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemQueryReload As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemQueryReloadAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemDatabaseAppSelLoc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemQueryAppSelLoc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemQueryAppSelLocAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemDatabaseRootAppSelLoc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TSItemDatabaseUpdate As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents HelpProvider1 As System.Windows.Forms.HelpProvider
    Friend WithEvents TSItemQueryLyrSelect As System.Windows.Forms.ToolStripMenuItem

#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, so that ArcMap lists this class among its
    ''' dockable windows.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
        ' Add any COM registration code after the ArcGISCategoryRegistration() call
        ' This line is required to ensure the 'MxDockableWindows' Category ID (CATID) is registered when 
        ' using the Register Assembly command.
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
        ' Add any COM unregistration code after the ArcGISCategoryUnregistration() call
        ' This line is required to ensure the 'MxDockableWindows' Category ID (CATID) is unregistered when 
        ' using the Unregister Assembly command.
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces in String.Format, so a type GUID g gives the key
        ' "HKEY_CLASSES_ROOT\CLSID\{g}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxDockableWindows.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Builds the same key as registration, so unregistering removes exactly the entry that
        ' registration added.
        MxDockableWindows.Unregister(regKey)
    End Sub

#End Region
#End Region

	Private WithEvents doubleClickTimer As Timer = New Timer
	Private doubleClickRectangle As Rectangle = New Rectangle
	Private dbsTImgList As ImageList
	Private isClickEvent As Boolean = True
	Private isFirstClick As Boolean = True
	Private isDoubleClick As Boolean = False
	Private milliseconds As Integer = 0
	Private m_extension As GeODinExtension
	Private m_settings As ArcMapClassGeODin.GeODinXtn.ocSettings
	Private mBitmap As Bitmap
	''' <summary>
	''' IntPtr.Zero marks that the icon handle has not been created yet; the Bitmap property tests
	''' it to build the handle only once.
	''' </summary>
	Private mBitmapHandle As IntPtr = IntPtr.Zero
	Private frmProperty As IDockableWindow
	Private m_UserData As GeODinDockableWindow
	Private Const dbsTNodeRoot As String = "dbsTNodeRoot"

	Public Sub New()
		' This call is required by the Windows Form Designer.
		System.Threading.Thread.CurrentThread.CurrentUICulture = gGeODin.CurrentCulture
		InitializeComponent()
		m_extension = GeODinExtension.GetGeODinExtension
		m_settings = GeODinXtn.ocSettings.GetSelf
		' cmdXtnExplorer_16.png is 16 x 16 pixel in size
		mBitmap = New Bitmap(My.Resources.cmdXtnExplorer_16)
		frmProperty = GeODinFrmProperty.GetDockableWindow(gGeODin.Application)
		' Over Explorer-Toolbar to Tools on start
		panTools.Visible = False
		panDatabase.Visible = True
		panSystem.Visible = False
		panTools.Dock = DockStyle.Fill
		panDatabase.Dock = DockStyle.Fill
		panSystem.Dock = DockStyle.Fill

		' The tree keeps the shared database collection in its Tag, so code holding only the
		' control can reach the data it shows.
		Me.TVwDatabases.Tag = gGeODin.Databases
        ' UserData returns this instance to ArcMap, and gGeODin.DockWin gives other code global
        ' access to the same window.
        m_UserData = Me
        gGeODin.DockWin = Me
	End Sub

	''' <summary>
	''' The box is owned by the database-add menu, and its Help button opens the help file from
	''' GetResHelp at a fixed topic anchor; the result is always the OK button's result.
	''' </summary>
	Public Function showMsgBox(ByVal Text As String, ByVal Caption As String) As DialogResult
		Dim strPfad As String = gGeODin.GetResHelp
		Dim r As DialogResult = System.Windows.Forms.MessageBox.Show(Me.ConMenDatabaseAdd, Text, Caption, _
		  MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, _
		   CType(0, MessageBoxOptions), strPfad, HelpNavigator.Topic, _
		   "/Help/res.de/top008002.htm#cmdComToolSelection")
		Return r
	End Function


	'Explorer-Form

	Public ReadOnly Property Caption() As String Implements IDockableWindowDef.Caption
		Get
			' The caption comes from the extension's resource terms, so it follows the extension
			' language and not a fixed string.
			Return m_extension.GetResTerm("ocxXtnExplorer_Caption")
		End Get
	End Property

	' Implement other interfaces
	Public ReadOnly Property ChildHWND() As Integer Implements IDockableWindowDef.ChildHWND
		Get
			' ArcMap embeds the control through this window handle.
			Return Me.Handle.ToInt32
		End Get
	End Property

	Public ReadOnly Property Name1() As String Implements IDockableWindowDef.Name
		Get
			Return Me.Name
		End Get
	End Property

	Public Sub OnCreate(ByVal hook As Object) Implements IDockableWindowDef.OnCreate
		' The image list is assigned first so it already exists when the menu and tree
		' initializers run; the sorter is attached only after the tree is initialized.
		dbsTImgList = makeImageList()
		ConMenDatabaseRoot_Initialize()
		ConMenDatabaseAdd_Initialize(gGeODin.Databases)
		ConMenDatabase_Initialize()
		ConMenProject_Initialize()
		ConMenQuery_Initialize()
		TVwDatabases_Initialize()
		TVwDatabases.TreeViewNodeSorter = New NodeSorter
		'-----Helpkontext-----------------
		Me.HelpProvider1.HelpNamespace = gGeODin.GetResHelp()
		Dim hn As HelpNavigator = Nothing
		hn = HelpNavigator.Topic
		Me.HelpProvider1.SetHelpNavigator(Me, hn)
		HelpProvider1.SetShowHelp(Me, True)
	End Sub

	Public Sub OnDestroy() Implements IDockableWindowDef.OnDestroy
	End Sub

	Public ReadOnly Property UserData() As Object Implements IDockableWindowDef.UserData
		Get
			Return m_UserData
		End Get
	End Property

	''' <summary>
	''' Returns a new bitmap sized to the larger width and height of the two inputs. Image1 is drawn
	''' at the top left, optionally faded, and Image2 is drawn over it. MakeTransparent changes both
	''' input bitmaps in place.
	''' </summary>
	Private Function combine_Images(ByVal Image1 As Bitmap, ByVal Transparency As Integer, ByVal Image2 As Bitmap) As Bitmap
		'Create new image. Make it as big as the biggest of the two images
		Dim NewBit As New Bitmap(Math.Max(Image1.Width, Image2.Width), Math.Max(Image1.Height, Image2.Height))
		Dim newGraphic As Graphics = Graphics.FromImage(NewBit)

		'Draw first image
		Image1.MakeTransparent()
		newGraphic.DrawImage(Image1, New RectangleF(0, 0, Image1.Width, Image1.Height))

		'Draw second image with transparency
		If Transparency < 100 Then
			Dim scnd_image As New Bitmap(Image1.Width, Image1.Height)
			' Alpha is Transparency percent of 255; for 30 this is 76.5, which CType rounds to 76
			' under banker's rounding. A Transparency of 100 or more skips the overlay, so Image1
			' is not faded.
			Dim white As Color = Color.FromArgb(CType((Transparency * 255 / 100), Integer), 255, 255, 255)
			Dim x As Integer
			For x = 0 To Image1.Width - 1
				Dim y As Integer
				For y = 0 To Image1.Height - 1
					scnd_image.SetPixel(x, y, white)
				Next
			Next
			newGraphic.DrawImage(scnd_image, New RectangleF(0, 0, Image1.Width, Image1.Height))
			scnd_image.Dispose()
		End If
		Image2.MakeTransparent()
		newGraphic.DrawImage(Image2, New RectangleF(0, 0, Image2.Width, Image2.Height))

		'Release resources on newGraphic
		newGraphic.Dispose()
		newGraphic = Nothing

		' The caller owns the returned bitmap; only the Graphics object is disposed here.
		combine_Images = NewBit
	End Function

	''' <summary>
	''' Each image is keyed by its enum name, so tree nodes can refer to images by key. The lookup
	''' tries the resource "&lt;name&gt;_16" first. Otherwise a name "A_B" becomes "A_16" faded at
	''' 30 percent with "B_16" drawn on top.
	''' </summary>
	Private Function makeImageList() As ImageList
		Dim imgHgt As Integer = 16
		Dim imgWdt As Integer = 16
		Dim transp As Integer = 30
		Dim imgList As ImageList = New ImageList
		imgList.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
		imgList.ImageSize = New Size(imgWdt, imgHgt)
		For Each item As ImgGeODin_16 In [Enum].GetValues(GetType(ImgGeODin_16))
			Dim b As Bitmap
			b = CType(My.Resources.ResourceManager.GetObject(item.ToString + "_16"), Bitmap)
			If b Is Nothing Then
				Try
					Dim b1, b2 As Bitmap
					' A name without an underscore makes Split(...)(1) throw, and a missing part
					' throws explicitly. In both cases the catch substitutes Missing_16, so every
					' enum value still gets an entry.
					b1 = CType(My.Resources.ResourceManager.GetObject(item.ToString.Split("_")(0) + "_16"), Bitmap)
					b2 = CType(My.Resources.ResourceManager.GetObject(item.ToString.Split("_")(1) + "_16"), Bitmap)
					If b1 Is Nothing Or b2 Is Nothing Then
						Throw New ApplicationException(String.Format("Missing image {0}", item.ToString))
					End If
					b = combine_Images(b1, transp, b2)
				Catch ex As Exception
					b = My.Resources.Missing_16
				End Try
			End If
			imgList.Images.Add(item.ToString, b)
		Next
		Return imgList
	End Function

	''' <summary>
	''' Simpler variant with no fallback: each enum value maps only to its own "_16" resource.
	''' </summary>
	Private Function makeImageList_01() As ImageList
		Dim imgList As ImageList = New ImageList
		imgList.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
		imgList.ImageSize = New Size(16, 16)
		For Each item As ImgGeODin_16 In [Enum].GetValues(GetType(ImgGeODin_16))
			imgList.Images.Add(item.ToString, CType(My.Resources.ResourceManager.GetObject(item.ToString + "_16"), Bitmap))
		Next
		Return imgList
	End Function

	' Helper: get BMP from exe
	Public ReadOnly Property Bitmap() As Integer Implements IDockableWindowImageDef.Bitmap
		Get
			' The GDI bitmap handle is made on the first read and kept for the window.
			If mBitmapHandle = IntPtr.Zero Then
				Dim bmp As New Bitmap(My.Resources.cmdXtnExplorer_16)
				' Transparency is applied before GetHbitmap, because the GDI handle is a separate
				' object that stays valid after the managed bitmap is disposed.
				bmp.MakeTransparent()
				mBitmapHandle = bmp.GetHbitmap
				bmp.Dispose()
			End If

			Return mBitmapHandle.ToInt32
		End Get
	End Property

#Region "Backup-Code"

	''' <summary>
	''' Refreshes the ArcMap table of contents and then redraws the active view. The cast throws if
	''' the application document is not an IMxDocument.
	''' </summary>
	Private Sub MxRefresh()
		Dim pDc As ESRI.ArcGIS.ArcMapUI.IMxDocument
		pDc = CType(gGeODin.Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
		pDc.UpdateContents()
		pDc.ActiveView.Refresh()
	End Sub

#End Region '======Backup-Region=====

End Class
