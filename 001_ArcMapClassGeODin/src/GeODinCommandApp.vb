' Defines two ArcMap commands. Each one adds its class to the ArcMap command category when COM
' registers it and removes it on unregistration. GeODinCommandApp switches between ComObjectReset
' and ComObjectInitialize on GeODinModule.gGeODin.App and shows the link state from XtnBase.State
' on its button. Enabled polls redraw the button only when that state changes. The shared Sync
' redraws it on demand, but only after some instance has passed through OnCreate. cmdXtnHelp opens
' the help page that gGeODin.GetResHelp points to.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Drametix.GeODinXtn
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' The three GUIDs here repeat ClassId, InterfaceId and EventsId below, and the ProgId is the UID
''' value searched for in ChangeCmdBitmap and Sync, so any change must be made in all of these
''' places.
''' </summary>
<ComClass("2bcba4ef-245e-4ee7-b857-d050627ee8da", "56ffa3ba-971b-4051-a579-d5cf526eba03", "06ba67ba-1ea8-4107-a75b-5b352b081880")> <ProgId("ArcMapClassGeODin.GeODinCommandApp")> Public NotInheritable Class GeODinCommandApp
	Inherits BaseCommand


#Region "COM Registration Function(s)"
	<ComRegisterFunction(), ComVisibleAttribute(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryRegistration(registerType)
	End Sub


	<ComUnregisterFunction(), ComVisibleAttribute(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryUnregistration(registerType)
	End Sub

	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		' The tripled braces escape to literal braces, so the class GUID
		' 2bcba4ef-245e-4ee7-b857-d050627ee8da gives
		' HKEY_CLASSES_ROOT\CLSID\{2bcba4ef-245e-4ee7-b857-d050627ee8da}.
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Register(regKey)

	End Sub

	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Unregister(regKey)

	End Sub
#End Region

#Region "COM Local Server LifeTime"
	Public Const ClassId As String = "2bcba4ef-245e-4ee7-b857-d050627ee8da"
	Public Const InterfaceId As String = "56ffa3ba-971b-4051-a579-d5cf526eba03"
	Public Const EventsId As String = "06ba67ba-1ea8-4107-a75b-5b352b081880"
#End Region

#Region "Member Variables"
	''' <summary>
	''' Shared across all instances and set only in OnCreate, so the shared Sync does nothing until
	''' ArcMap has hooked up at least one instance.
	''' </summary>
	Private Shared IsCreated As Boolean
	Private mApplication As IApplication
	Private mGdExtension As GeODinExtension
	Private m_ComState As ArcMapClassGeODin.GeODin.enumProgState
	''' <summary>
	''' Both face images are loaded once per instance and reused on every redraw in ChangeCmdBitmap,
	''' which is why they are never disposed there.
	''' </summary>
	Private m_ImgAppOn As Bitmap = My.Resources.GeODinXtnStandardConnection
	Private m_ImgAppOff As Bitmap = My.Resources.GeODinXtnStandardConnectionBroken
	''' <summary>
	''' Cached connection flag that ChangeCmdBitmap compares with the current extension state, so
	''' the face is rebuilt only when the state changes.
	''' </summary>
	Private m_Connected As Boolean
	Private m_AppState As String
#End Region

#Region "Class Constructors"
	Public Sub New()
		MyBase.New()

		' Define Properties
		'
		m_category = "GeODin"
		m_caption = "GeODin Application"
		m_message = "Opens GeODin"
		m_toolTip = "GeODin Application"
		m_name = "cmdGeODinApp"

		Try
			' Field initializers run before this body, so the off image is already loaded and the
			' button starts as disconnected until the first Enabled poll.
			m_bitmap = m_ImgAppOff
			m_ComState = ArcMapClassGeODin.GeODin.enumProgState.Undefined
			m_AppState = DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected
		Catch ex As Exception
			Trace.WriteLine(ex.Message, "Invalid Bitmap")
		End Try
	End Sub
#End Region

#Region "Overridden Class Methods"
	Public Overrides ReadOnly Property Enabled() As Boolean
		Get
			' The extension is looked up lazily, so a lookup that returns Nothing is simply tried
			' again on the next poll.
			If mGdExtension Is Nothing Then mGdExtension = GeODinExtension.GetGeODinExtension()
			If mGdExtension IsNot Nothing Then
				If mGdExtension.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then
					' Each poll also refreshes the button face, as cmdComToolLayout does.
					ChangeCmdBitmap()
					' Extension is enabled, Enabled = True
					Return True
				End If
			End If
			' Extension is not loaded or not enabled, Enabled = False
			Return False
		End Get
	End Property

	Public Overrides Sub OnCreate(ByVal hook As Object)
		If hook IsNot Nothing Then
			mApplication = CType(hook, IApplication)

			' Create the Extension
			mGdExtension = GeODinExtension.GetGeODinExtension()

			' Disable if it is not ArcMap
			If TypeOf hook Is IMxApplication Then
				m_enabled = True
			Else
				m_enabled = False
			End If
			IsCreated = True
		End If
	End Sub

	Public Overrides ReadOnly Property HelpFile() As String
		Get
			Return "ArcMapClassGeODin.de.chm"
		End Get
	End Property

	Public Overrides ReadOnly Property HelpContextID() As Integer
		Get
			Return 1003 ' GeODin
		End Get
	End Property

	Public Overrides Sub OnClick()
		' Only the Connected state disconnects. Every other state, including Undefined and
		' NotAvailable, starts a connection attempt.
		If (GeODinModule.gGeODin.App.ComState = ArcMapClassGeODin.GeODin.enumProgState.Connected) Then
			Call GeODinModule.gGeODin.App.ComObjectReset(True)
		Else
			Call GeODinModule.gGeODin.App.ComObjectInitialize()
		End If
		' Sync runs right after the toggle so the face follows the new state without waiting for
		' an Enabled poll, and before the databases are told of the new state.
		Sync()
		' The button is disabled only when no program state could be determined (NotAvailable).
		m_enabled = (GeODinModule.gGeODin.App.ComState <> ArcMapClassGeODin.GeODin.enumProgState.NotAvailable)
		GeODinModule.gGeODin.Databases.OnGeODinCnnToggeld(GeODinModule.gGeODin.App.ComState)
	End Sub

#End Region


	Private Sub ChangeCmdBitmap()
		Dim IsConnected As Boolean = XtnBase.State.Contains(DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected)
		' Xor is true only when the cached and current flags differ. For example, with a cached
		' False and a current True the face is set and the cache becomes True, and later polls
		' with True skip this block. The open-document marker forces a redraw even when nothing
		' changed.
		If (m_Connected Xor IsConnected) OrElse XtnBase.State.Contains("Veltavel_GeODinXtn_OnOpenDocument") Then
			m_Connected = IsConnected
			With mApplication.Document.CommandBars
				Dim lGeODinCommandAppStrUid As New UID
				lGeODinCommandAppStrUid.Value = "ArcMapClassGeODin.GeODinCommandApp"
				' Finds this command's item on the document's command bars by its ProgId, so the
				' face is set on the visible button rather than through m_bitmap.
				Dim lGeODinCommandItem As ICommandItem = .Find(lGeODinCommandAppStrUid, False, False)
				Dim lBitmap As Bitmap
				If m_Connected Then
					lBitmap = m_ImgAppOn
				Else
					lBitmap = m_ImgAppOff
				End If
				lGeODinCommandItem.FaceID = COMSupport.OLE.GetIPictureDispFromBitmap(lBitmap)
			End With
		End If
	End Sub

	''' <summary>
	''' Callable without an instance. It reads the state afresh and does not touch m_Connected, so
	''' the next Enabled poll may still see a change and set the face again from the cached images.
	''' </summary>
	Public Shared Sub Sync()
		If IsCreated Then
			With XtnClass.Application().Document.CommandBars
				Dim lGeODinCommandAppStrUid As New UID
				lGeODinCommandAppStrUid.Value = "ArcMapClassGeODin.GeODinCommandApp"
				Dim lGeODinCommandItem As ICommandItem = .Find(lGeODinCommandAppStrUid, False, False)
				' Sets the face only when the item sits on a command bar.
				If Not lGeODinCommandItem.Parent Is Nothing Then
					Dim lBitmap As Bitmap
					If XtnBase.State.Contains(DCL.State.Veltavel_GeODinXtn_GeODin_IsConnected) Then
						' Each My.Resources access returns a new Bitmap, so this copy is disposed
						' once it has been converted to a picture.
						lBitmap = My.Resources.GeODinXtnStandardConnection
					Else
						lBitmap = My.Resources.GeODinXtnStandardConnectionBroken
					End If
					lGeODinCommandItem.FaceID = COMSupport.OLE.GetIPictureDispFromBitmap(lBitmap)
					lBitmap.Dispose()
				End If
			End With
		End If
	End Sub
End Class

<ComClass("88b056ed-d557-4409-b0b1-d9e67874070c", "24222324-85a0-4486-a2f9-e2504d605a0a", "8d9387be-8df8-47f1-853b-3a55640cd61f")> <ProgId("ArcMapClassGeODin.cmdXtnHelp")> Public NotInheritable Class cmdXtnHelp
	Inherits BaseCommand

#Region "COM Registration Function(s)"
	<ComRegisterFunction(), ComVisibleAttribute(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryRegistration(registerType)
	End Sub


	<ComUnregisterFunction(), ComVisibleAttribute(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryUnregistration(registerType)
	End Sub

	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Register(regKey)

	End Sub

	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Unregister(regKey)

	End Sub
#End Region

#Region "COM Local Server LifeTime"
	Public Const ClassId As String = "88b056ed-d557-4409-b0b1-d9e67874070c"
	Public Const InterfaceId As String = "24222324-85a0-4486-a2f9-e2504d605a0a"
	Public Const EventsId As String = "8d9387be-8df8-47f1-853b-3a55640cd61f"
#End Region

#Region "Member Variables"
	Private mApplication As IApplication
	Private mGdExtension As GeODinExtension
#End Region

#Region "Class Constructors"
	Public Sub New()
		MyBase.New()
		' The extension is fetched here because the caption, message and tooltip below are
		' resource terms looked up through it by key.
		mGdExtension = GeODinExtension.GetGeODinExtension()
		' Define Properties
		m_category = "GeODin"
		m_caption = mGdExtension.GetResTerm("cmdXtnHelp_Caption")
		m_message = mGdExtension.GetResTerm("cmdXtnHelp_Message")
		m_toolTip = mGdExtension.GetResTerm("cmdXtnHelp_ToolTip")
		m_name = "GeODin_cmdXtnHelp"

		Try
			' The bitmap is read from an embedded resource named after the type, here
			' cmdXtnHelp.bmp, in the type's namespace. If it fails to load, the error is only
			' traced and the command is left without a bitmap.
			Dim resourceName As String = Me.GetType.Name & ".bmp"
			m_bitmap = New Bitmap(Me.GetType, resourceName)
		Catch ex As Exception
			System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
		End Try
	End Sub
#End Region

#Region "Overridden Class Methods"
	Public Overrides Sub OnCreate(ByVal hook As Object)
		If hook IsNot Nothing Then
			mApplication = CType(hook, IApplication)

			' Disable if it is not ArcMap
			If TypeOf hook Is IMxApplication Then
				m_enabled = True
			Else
				m_enabled = False
			End If
		End If
	End Sub

	Public Overrides Sub OnClick()
		' The path returned by GetResHelp is turned into a file URL and opened as an HTML page.
		Help.ShowHelp(Nothing, String.Format("file://{0}", GeODinModule.gGeODin.GetResHelp()))
	End Sub
#End Region
End Class
