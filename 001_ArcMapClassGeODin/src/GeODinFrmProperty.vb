' Hosts a property grid in an ArcMap dockable window where the user edits, applies or discards a
' property set passed in through ShowPropSet. The constructor sets up help topics and registers
' the form with the shared module object, which is how other code reaches it. The set held in
' _CPropSet drives the title, the grid and whether Apply and Cancel are enabled. Each grid edit
' goes to the set along with the value shown before the edit, which _GridValues keeps and
' SelectedObjectsChanged refills. COM registration puts the class in ArcMap's dockable-window
' category, and Option Compare Text makes string comparisons here case-insensitive.
Option Compare Text

Imports Microsoft.VisualBasic.Interaction
Imports System.IO
Imports System.Runtime.InteropServices


Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports GeODinExtension
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' ArcGIS Class to bind a Windows Form, GeODin Properties
''' System.Windows.Forms.UserControl
''' </summary>
<ComClass(GeODinFrmProperty.ClassId, GeODinFrmProperty.InterfaceId, GeODinFrmProperty.EventsId), _
 ProgId("ArcMapClassGeODin.GeODinFrmProperty")>
Partial Public Class GeODinFrmProperty
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "6303e05e-f3eb-4e03-a5ac-b9bdcff9e38f" 'Class Guid used as unique ClassId for COM Registration
    Public Const InterfaceId As String = "9025f906-cc5d-46a3-a93b-96bed4f19b52" '_GeODinFrmProperty
    Public Const EventsId As String = "c470797e-6af2-4999-9619-1173688e6a4c" '_IDockableWindowEvents
#End Region

    Private _application As IApplication
    Private _CPropSet As ArcMapClassGeODin.TELVIRIX.CPropertyUI.ICPropertySet
    ''' <summary>
    ''' While this is True, each "flag Or IsChanged" expression below enables Cancel whether or not
    ''' the set has changes.
    ''' </summary>
    Private _BntCancelEnabled As Boolean = True
    ''' <summary>
    ''' Maps the selected object's property names to the values read when the selection last
    ''' changed; a property whose getter threw has no entry.
    ''' </summary>
    Private _GridValues As New Dictionary(Of String, Object)

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub
#End Region

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal braces in String.Format, so a GUID g gives the key
        ' HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Adds the class to the ArcMap dockable windows component category so the host can list
        ' and create it.
        MxDockableWindows.Register(regKey)

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxDockableWindows.Unregister(regKey)

    End Sub

    Public Sub New()
        Dim isChanged As Boolean = False

        ' This call is required by the designer.
        InitializeComponent()

        ' The form, Apply and Cancel each get their help by topic id, using keywords 2000, 4000
        ' and 4002 with the shared help provider.
        GeODinModule.gGeODin.Hlp.SetHelpNavigator(Me, HelpNavigator.TopicId)
        GeODinModule.gGeODin.Hlp.SetHelpKeyword(Me, CStr(2000))
        GeODinModule.gGeODin.Hlp.SetShowHelp(Me, True)
        GeODinModule.gGeODin.Hlp.SetHelpNavigator(BtnApply, HelpNavigator.TopicId)
        GeODinModule.gGeODin.Hlp.SetHelpKeyword(BtnApply, CStr(4000))
        GeODinModule.gGeODin.Hlp.SetShowHelp(BtnApply, True)
        GeODinModule.gGeODin.Hlp.SetHelpNavigator(BtnCancel, HelpNavigator.TopicId)
        GeODinModule.gGeODin.Hlp.SetHelpKeyword(BtnCancel, CStr(4002))
        GeODinModule.gGeODin.Hlp.SetShowHelp(BtnCancel, True)

        ' Starts with no set, so the title is empty and Apply is off; because isChanged is False,
        ' Cancel depends only on the flag.
        _CPropSet = Nothing
        LabTitle.Text = ""
        BtnApply.Enabled = False
        BtnCancel.Enabled = _BntCancelEnabled Or isChanged
        PropGrid.SelectedObject = _CPropSet
        PropGrid.Refresh()

        ' Publishes this instance to the shared module so other code can find it and call
        ' ShowPropSet.
        GeODinModule.gGeODin.FrmProp = Me
    End Sub

    ''' <summary>
    ''' Shows a set, or clears the grid when it is Nothing, and recomputes the buttons from
    ''' IsChanged. It then opens the dock window through the module's Application rather than
    ''' _application.
    ''' </summary>
    Public Sub ShowPropSet(ByRef aPropSet As ArcMapClassGeODin.TELVIRIX.CPropertyUI.ICPropertySet)
        Dim isChanged As Boolean = False
        _CPropSet = aPropSet
        If _CPropSet Is Nothing Then
            LabTitle.Text = ""
            BtnApply.Enabled = False
            BtnCancel.Enabled = _BntCancelEnabled Or isChanged
        Else
            LabTitle.Text = _CPropSet.ObjTitle
            BtnApply.Enabled = _CPropSet.IsChanged
            BtnCancel.Enabled = _BntCancelEnabled Or _CPropSet.IsChanged
        End If
        ' Assigning the grid's object raises SelectedObjectsChanged, which rebuilds _GridValues
        ' for the new set before any edit.
        PropGrid.SelectedObject = _CPropSet
        PropGrid.Refresh()
        CType(GetDockableWindow(GeODinModule.gGeODin.Application), IDockableWindow).Show(True)
        Me.Refresh()
    End Sub

#Region "IDockableWindowDef Member"
    Public ReadOnly Property Caption() As String Implements IDockableWindowDef.Caption
        Get
            Return "GeODin Extension"
        End Get
    End Property

    Public ReadOnly Property ChildHWND() As Integer Implements IDockableWindowDef.ChildHWND
        Get
            ' Gives ArcMap this control's window handle so it can host the control as the dock
            ' window's child.
            Return Me.Handle.ToInt32
        End Get
    End Property

    ''' <summary>
    ''' Named Name1 because UserControl already has Name; it reports the control's Name as the dock
    ''' window name.
    ''' </summary>
    Public ReadOnly Property Name1() As String Implements IDockableWindowDef.Name
        Get
            Return Me.Name
        End Get
    End Property

    Public Sub OnCreate(ByVal hook As Object) Implements IDockableWindowDef.OnCreate

        ' Keeps the host application that ArcMap passes when it creates the window.
        _application = CType(hook, IApplication)

    End Sub

    Public Sub OnDestroy() Implements IDockableWindowDef.OnDestroy
    End Sub

    Public ReadOnly Property UserData() As Object Implements IDockableWindowDef.UserData
        Get
            Return Nothing
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Finds the window by this class's CLSID; the literal below matches ClassId, so the two must
    ''' change together.
    ''' </summary>
    Public Shared Function GetDockableWindow(ByVal hook As Object) As DockableWindow
        Dim dockWindow As DockableWindow
        Dim dockWindowManager As IDockableWindowManager = CType(hook, IDockableWindowManager)
        If dockWindowManager IsNot Nothing Then
            Dim windowId As UID = New UIDClass()
            windowId.Value = "{6303e05e-f3eb-4e03-a5ac-b9bdcff9e38f}"
            dockWindow = CType(dockWindowManager.GetDockableWindow(windowId), DockableWindow)
        Else
            dockWindow = Nothing
        End If
        Return dockWindow
    End Function

    Private Sub BtnReset_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnReset.Click
        ' Replaces the shown set with a new Settings object built from the shared module, so Reset
        ' shows extension settings even if another set was shown.
        _CPropSet = New GeODinExtension.Settings(GeODinModule.gGeODin)
        LabTitle.Text = _CPropSet.ObjTitle
        BtnApply.Enabled = _CPropSet.IsChanged
        BtnCancel.Enabled = _BntCancelEnabled Or _CPropSet.IsChanged
        PropGrid.SelectedObject = _CPropSet
        PropGrid.Refresh()
    End Sub

    Private Sub BtnApply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnApply.Click
        If _CPropSet Is Nothing Then
            BtnApply.Enabled = False
            BtnCancel.Enabled = False
            Return
        End If
        ' The buttons are read back from IsChanged after Apply rather than forced off, so a set
        ' that is still changed keeps Apply on.
        _CPropSet.Apply()
        BtnApply.Enabled = _CPropSet.IsChanged
        BtnCancel.Enabled = _BntCancelEnabled Or _CPropSet.IsChanged
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCancel.Click
        If _CPropSet Is Nothing Then
            BtnApply.Enabled = False
            BtnCancel.Enabled = False
        Else
            ' Asks the set to refresh itself; the grid redraw after the If then shows whatever the
            ' set now holds.
            _CPropSet.Refresh()
            BtnApply.Enabled = _CPropSet.IsChanged
            BtnCancel.Enabled = _BntCancelEnabled Or _CPropSet.IsChanged
        End If
        PropGrid.Refresh()
    End Sub

    Private Sub PropGrid_PropertyValueChanged(ByVal s As Object, ByVal e As PropertyValueChangedEventArgs) Handles PropGrid.PropertyValueChanged
        ' The grid only ever shows _CPropSet, so value changes arrive only while a set is
        ' selected. Mono's grid hands the new value as e.OldValue, so the value the grid showed
        ' before is passed instead.
        _CPropSet.OnPropertyValueChanged(s, New PropertyValueChangedEventArgs(e.ChangedItem, _GridValues(e.ChangedItem.PropertyDescriptor.Name)))
        ' Re-reads all grid values after the set handles the change, so the next edit's old value
        ' is this edit's new value. For example, a field going from 5 to 7 sends 5 to the set, and
        ' _GridValues then holds 7.
        PropGrid_SelectedObjectsChanged(s, e)
        BtnApply.Enabled = _CPropSet.IsChanged
        BtnCancel.Enabled = _BntCancelEnabled Or _CPropSet.IsChanged
    End Sub

    ''' <summary>
    ''' Keeps the values the grid shows (it reloads them on every Refresh), the old values of the
    ''' next change.
    ''' </summary>
    Private Sub PropGrid_SelectedObjectsChanged(ByVal sender As Object, ByVal e As EventArgs) Handles PropGrid.SelectedObjectsChanged
        ' Cleared first so values of a previously selected object never stay behind; with no
        ' object, the map stays empty.
        _GridValues.Clear()
        If PropGrid.SelectedObject Is Nothing Then Return
        For Each aProperty As System.ComponentModel.PropertyDescriptor In System.ComponentModel.TypeDescriptor.GetProperties(PropGrid.SelectedObject)
            Try
                ' A getter that throws is skipped, so that name is absent from the map.
                _GridValues(aProperty.Name) = aProperty.GetValue(PropGrid.SelectedObject)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Opens a single-selection catalog dialog filtered to file geodatabases and, on OK, resolves
    ''' the full path of the chosen item.
    ''' </summary>
    Public Sub OpenGDBBrowser()
        Dim gxDlg As GxDialog = New GxDialog()
        Dim gxFilter As IGxObjectFilter = New GxFilterFileGeodatabases()
        Dim enumGxObj As IEnumGxObject = Nothing
        ' Passing True makes this filter the default one in the dialog.
        CType(gxDlg, IGxObjectFilterCollection).AddFilter(gxFilter, True)
        gxDlg.RememberLocation = True
        gxDlg.AllowMultiSelect = False
        gxDlg.Title = "GeODin - FileGDB"
        ' Parent handle 0; the call blocks until the dialog closes and returns True when the user
        ' picks an item, filling enumGxObj.
        If gxDlg.DoModalOpen(0, enumGxObj) Then
            Dim gxObj As IGxObject = enumGxObj.Next()
            Dim gdbPath As String = New FileInfo(gxObj.FullName).FullName
        End If
    End Sub

    Public Sub OpenGxDialog(ByVal application As IApplication, ByVal esriGxDlgID As esriMxDlgIDs)
        If application IsNot Nothing Then
            Dim dialogId As Integer = CInt(esriGxDlgID)
            ' Skips the call when that dialog is already visible, so repeated calls do not open it
            ' again.
            If Not application.IsDialogVisible(dialogId) Then
                ' Type.Missing passes no value for ShowDialog's optional argument.
                Dim missingValue As Object = Type.Missing
                application.ShowDialog(dialogId, missingValue)
            End If
        End If
    End Sub

    Private Sub GeODinFrmProperty_HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs) Handles Me.HelpRequested
        Dim helpKeyword As String
        Try
            ' GetChildAtPoint returns Nothing when the mouse is over no child; childControl.Name
            ' then throws NullReferenceException, which is caught and leaves keyword 1003.
            Dim childControl As Control = Me.GetChildAtPoint(Me.PointToClient(Control.MousePosition))
            helpKeyword = CStr(1003)
            Select Case childControl.Name
                Case PropGrid.Name, LabTitle.Name
                    ' IIf evaluates both arguments, so with no set, _CPropSet.HlpKeyword throws
                    ' NullReferenceException and the catch keeps 1003. With a set and a non-empty
                    ' keyword over the grid or title, the set's keyword is used.
                    helpKeyword = CStr(IIf(_CPropSet IsNot Nothing AndAlso _CPropSet.HlpKeyword <> "", _CPropSet.HlpKeyword, helpKeyword))
            End Select
        Catch ex As NullReferenceException
        End Try
        ' Rewrites the form's help keyword on each request, so the topic depends on where the
        ' mouse is.
        GeODinModule.gGeODin.Hlp.SetHelpNavigator(Me, HelpNavigator.TopicId)
        GeODinModule.gGeODin.Hlp.SetHelpKeyword(Me, helpKeyword)
    End Sub

End Class
