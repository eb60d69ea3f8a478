Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports Drametix.GeODinXtn_Utility

<ComClass(cboComTools.ClassId, cboComTools.InterfaceId, cboComTools.EventsId)> _
<ProgId("ArcMapClassGeODin.cboComTools")> _
Public NotInheritable Class cboComTools
    Inherits BaseCommand
    Implements ESRI.ArcGIS.SystemUI.IComboBox

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the registered COM class. Changing them would orphan existing
    ''' registrations and toolbar placements.
    ''' </summary>
    Public Const ClassId As String = "261c3561-9c45-40d5-81c2-a137fd9ce2ef"
    Public Const InterfaceId As String = "ad7caa18-0bee-4c5c-a7aa-1fbfe54bd924"
    Public Const EventsId As String = "4fe7b2b2-9c14-4b47-8d66-dd54c48599a3"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces around the GUID, e.g.
        ' "HKEY_CLASSES_ROOT\CLSID\{261c3561-...}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    Private Shared sCboComTools As cboComTools

    Private m_Application As IApplication
    Private m_MxDocument As IMxDocument
    Private m_CboHook As IComboBoxHook
    Private m_CboList As New Dictionary(Of Integer, GeODinObject.ComToolBase)
    Private m_CmdLayout As cmdComToolLayout
    Private m_settings As Object
    Private mGDOApp As GeODinObject
    Private mGDOXtn As GeODinExtension
    Private mToolsEnabled As Boolean = False
    Private mToolDescSelected As Integer = -1

    Public Sub New()
        MyBase.New()
        m_category = "GeODin" 'localizable string
        m_caption = "Tools"  'localizable string
        m_message = "Select a GeODin Tool" 'localizable string
        m_toolTip = "Select a GeODin Tool" 'localizable string
        m_name = "GeODin_cboComTools"
        Try
            Dim bmp As New Bitmap(My.Resources.cboComTools_16)
            m_bitmap = bmp
        Catch ex As Exception
            ' A missing bitmap is only traced, and the command is still created without an image.
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
        ' Holds the most recently constructed instance, which GetCboComTools returns to other
        ' commands.
        sCboComTools = Me
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Return

        m_CboHook = CType(hook, IComboBoxHook)
        m_Application = CType(m_CboHook.Hook, IApplication)
        m_MxDocument = CType(m_Application.Document, IMxDocument)
        mGDOXtn = GeODinExtension.GetGeODinExtension

        m_settings = GeODinXtn.ocSettings.GetSelf

        mToolsEnabled = TypeOf (m_CboHook.Hook) Is IMxApplication AndAlso ExistsGdObject()
        ' This is only the initial state. The Enabled property re-checks it with the connection
        ' and layer tests.
        m_enabled = mToolsEnabled
    End Sub

    Public Overrides Sub OnClick()

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Evaluated on every call, so the box tracks the live connection state. The first call
            ' that finds the GeODin object also fills the list.
            If TypeOf (m_CboHook.Hook) Is IMxApplication AndAlso ExistsGdObject() Then
                mToolsEnabled = (mGDOApp.ComState = GeODin.enumProgState.Connected AndAlso mGDOApp.ExistsGeODinLayer())
            Else
                mToolsEnabled = False
            End If

            Return mToolsEnabled
        End Get
    End Property

    Private Function ExistsGdObject() As Boolean
        If mGDOApp Is Nothing Then
            Try
                ' The stored choice must be read before the tools are added, because AddItem
                ' re-selects the tool whose Desc matches it. A missing or non-numeric setting
                ' falls back to -1.
                mToolDescSelected = CInt(GeODinXtn.ocSettings.GetProperty("comToolDescSelected"))
            Catch ex As Exception
                mToolDescSelected = -1
            End Try

            ' Tools are loaded only once, when the object is first found. While GetGeODinObject
            ' returns Nothing, the lookup is retried on each call.
            mGDOApp = GeODinObject.GetGeODinObject
            If Not mGDOApp Is Nothing Then
                For Each vTool In mGDOApp.Tools
                    AddItem(vTool.Text, vTool)
                Next
            End If
        End If

        Return (Not mGDOApp Is Nothing)
    End Function

    Public ReadOnly Property ToolsEnabled() As Boolean
        Get
            Return mToolsEnabled
        End Get
    End Property

    Public ReadOnly Property SelectedTool() As GeODinObject.ComToolBase
        Get
            ' -1 means nothing is selected and has no entry in m_CboList.
            If m_CboHook.Selected = -1 Then Return Nothing

            Return m_CboList(m_CboHook.Selected)
        End Get
    End Property

    Public Shared Function GetCboComTools() As cboComTools
        Return sCboComTools
    End Function

    Friend Sub AddItem(ByVal aText As String, ByVal Item As GeODinObject.ComToolBase)
        Dim Handle As Integer

        Handle = m_CboHook.Add(aText)
        ' Keyed by the handle the hook returns, so SelectedTool and OnSelChange can map the hook's
        ' selection back to its tool. Dictionary.Add throws on a repeated handle.
        m_CboList.Add(Handle, Item)

        If Item.Desc = mToolDescSelected Then m_CboHook.Select(Handle)
    End Sub

    Friend Sub ClearAll()
        m_CboHook.Clear()
    End Sub

#Region "ESRI.ArcGIS.SystemUI.IComboBox Members"

    ''' <summary>
    ''' Gets or sets the height of the dropdown portion of the combo box expressed in numbers of items.
    ''' </summary>
    ReadOnly Property DropDownHeight() As Integer Implements ESRI.ArcGIS.SystemUI.IComboBox.DropDownHeight
        Get
            Dim Max As Integer = 13, Items As Integer = mGDOApp.Tools.Count

            ' Caps the drop-down at 13 rows. For example, 5 tools show 5 rows and 20 tools show
            ' 13.
            Return CInt(IIf(Items < Max, Items, Max))
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the minimum width for the dropdown portion of the combo box by specifying a string.
    ''' </summary>
    ReadOnly Property DropDownWidth() As String Implements ESRI.ArcGIS.SystemUI.IComboBox.DropDownWidth
        Get
            ' A sample string whose rendered width sets the minimum width of the drop-down.
            Return "WWWWWWWWWWWWWWWWWWWW"
        End Get
    End Property

    ''' <summary>
    ''' Determines whether or not the edit portion of the combo box is editable.
    ''' </summary>
    ReadOnly Property Editable() As Boolean Implements ESRI.ArcGIS.SystemUI.IComboBox.Editable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Displays text to the user which indicates the purpose of the combo box, without making text an actual entry in the combo box list 
    ''' or selecting the text.
    ''' </summary>
    ReadOnly Property HintText() As String Implements ESRI.ArcGIS.SystemUI.IComboBox.HintText
        Get
            If mGDOXtn Is Nothing Then
                Return "Choose a GeODin Tool."
            Else
                Return mGDOXtn.GetResTerm("comToolText_0000")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Auto fill the edit with a suggestion.
    ''' </summary>
    Sub OnEditChange(ByVal editString As String) Implements ESRI.ArcGIS.SystemUI.IComboBox.OnEditChange
        'Do nothing as editable=false
    End Sub

    ''' <summary>
    ''' Called when the ESC or Enter key is pressed in the edit portion of the combo box.
    ''' </summary>
    Sub OnEnter() Implements ESRI.ArcGIS.SystemUI.IComboBox.OnEnter
        'Do nothing as editable=false
    End Sub

    ''' <summary>
    ''' Called when focus moves in to or out of the combo box.
    ''' </summary>
    Sub OnFocus(ByVal [set] As Boolean) Implements ESRI.ArcGIS.SystemUI.IComboBox.OnFocus
        'Do nothing as editable=false
    End Sub

    ''' <summary>
    ''' Called when the selected item in the combo box is changed.
    ''' </summary>
    Sub OnSelChange(ByVal cookie As Integer) Implements ESRI.ArcGIS.SystemUI.IComboBox.OnSelChange
        Dim tool As GeODinObject.ComToolBase
        Dim s As String

        ' Looked up lazily and retried on each change until the layout command exists.
        If m_CmdLayout Is Nothing Then m_CmdLayout = cmdComToolLayout.GetCmdComToolLayout
        ' Runs on every selection change, including when the selection is cleared.
        If Not m_CmdLayout Is Nothing Then m_CmdLayout.ChangeCmdBitmap()

        'Change Tool
        If m_CboHook.Selected <> -1 Then
            tool = m_CboList(m_CboHook.Selected)
            If Not tool.IsAvailable Then
                s = String.Format(GeODinModule.gGeODin.GetResTerm("comToolMsg_0030001"), vbNewLine, tool.Text, mGDOApp.ComModule)
                MsgBox(s, MsgBoxStyle.Exclamation, GeODinModule.gGeODin.GetResTitle("", tool.Text))
                ' Clearing the selection keeps an unavailable tool from staying chosen. The saved
                ' setting is left unchanged, so the previous valid choice is kept.
                m_CboHook.Select(-1)
            Else
                ' Desc is stored rather than the handle, because handles are assigned afresh each
                ' time the list is filled.
                GeODinXtn.ocSettings.SetProperty("comToolDescSelected", tool.Desc)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Determines whether or not the caption is drawn to the left of the combo box.
    ''' </summary>
    ReadOnly Property ShowCaption() As Boolean Implements ESRI.ArcGIS.SystemUI.IComboBox.ShowCaption
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the width of the combo box by specifying a string.
    ''' </summary>
    ReadOnly Property Width() As String Implements ESRI.ArcGIS.SystemUI.IComboBox.Width
        Get
            Return "WWWWWWWWWWWWWX"
        End Get
    End Property

#End Region


End Class
