Imports ESRI.ArcGIS.Framework, ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices

''' <summary>
''' The GeODin DockableWindow <b>Show/Hide</b> command.
''' </summary>
<ComClass(GeODinDockableWindowCommand.ClassId, GeODinDockableWindowCommand.InterfaceId, GeODinDockableWindowCommand.EventsId)> _
<ProgId("ArcMapClassGeODin.GeODinDockableWindowCommand")> _
Public NotInheritable Class GeODinDockableWindowCommand
	Inherits BaseCommand

    Public Const ClassId As String = "a81d3acb-9eea-4d0c-8962-008c01ca5eb7"
    Public Const InterfaceId As String = "8698a66e-26f2-4c55-8758-7e39e215cb54"
    Public Const EventsId As String = "61a45d84-725f-4d8e-8288-2b43fdf260b1"

    Private m_application As IApplication
	Private m_dockableWindow As IDockableWindow 'UC.GeODinXtnExpl
    ''' <summary>
    ''' Guid of the dockable window to show.
    ''' </summary>
    ''' <remarks>Note that the &lt;guid&gt; need to be registered with the computer</remarks>
	Const DockableWindowGuid = "{0dddcd61-3690-4517-a197-7511b3d61ac5}"

#Region "COM Registration Function(s)"

    ''' <summary>
    ''' Registers the command class as an esri ArcGIS MxCommand.
    ''' </summary>
    ''' <param name="registerType"></param>
    <ComRegisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ArcGISCategoryRegistration(registerType)

    End Sub

    ''' <summary>
    '''  Unregister the command class from the esri ArcGIS MxCommand category.
    ''' </summary>
    ''' <param name="registerType"></param>
    <ComUnregisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)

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

	Sub New()

        MyBase.m_category = "DeveloperTemplate" 'localizable text
        MyBase.m_caption = "Show/Hide Window" 'localizable text
        MyBase.m_message = "Command toggles dockable window visibility (VB.Net)" 'localizable text
        MyBase.m_toolTip = "Toggle Dockable Window (VB.Net)" 'localizable text
        ' m_name must be unique among all registered commands.
        MyBase.m_name = "DeveloperTemplate_GeODinDockableWindowCommand"   'unique id, non-localizable (e.g. "MyCategory_MyCommand")

        Try
            ' The embedded bitmap is looked up by the type name plus .bmp. Renaming the class
            ' breaks the icon lookup.
            Dim bitmapResourceName As String = Me.GetType().Name + ".bmp"
            MyBase.m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With no hook, m_application stays Nothing and the command stays disabled.
        If (Not (hook) Is Nothing) Then
            'Save the application object so it can be used in OnClick
            m_application = CType(hook, IApplication)
        End If

        ' Only when a host application was saved does the command try to get the explorer window.
        ' Otherwise it stays disabled.
        If (Not (m_application) Is Nothing) Then 'Running ArcMap
            'Get a pointer to a DockableWindow GeODinXtnExpl
            m_dockableWindow = XtnControls.XtnExplorerDockWindow
            ' Without a dock window there is nothing to toggle, so the command is disabled.
            MyBase.m_enabled = Not (m_dockableWindow Is Nothing)
        Else 'Running a command other application
            MyBase.m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        If (Not (m_dockableWindow) Is Nothing) Then
			If (m_dockableWindow.IsVisible) Then
				Me.m_dockableWindow.Show(false)
			Else
				Me.m_dockableWindow.Show(true)
			End If

            'Set the state of the checked 
			MyBase.m_checked = m_dockableWindow.IsVisible
        End If
    End Sub

    'Override Checked to return true if the window is visible
    Public Overrides ReadOnly Property Checked() As [Boolean]
        Get
			' Reads the live visibility, so the check mark also follows when the window is closed
			' by other means.
			Return (Not (m_dockableWindow) Is Nothing) AndAlso (m_dockableWindow.IsVisible)
        End Get
    End Property

    Private Sub SetupDockableWindow()
        If (m_dockableWindow Is Nothing) Then
            Dim pApp As IApplication = m_application

            ' Get the dockable window from the document of ArcMap.
            Dim dockableWindowManager As IDockableWindowManager = CType(pApp, IDockableWindowManager)

            If dockableWindowManager IsNot Nothing Then
                Dim uid As UID = New UIDClass()
                uid.Value = DockableWindowGuid
                m_dockableWindow = dockableWindowManager.GetDockableWindow(uid)
            End If
        End If
    End Sub

End Class
