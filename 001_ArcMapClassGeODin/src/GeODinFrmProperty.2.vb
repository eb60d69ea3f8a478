' Hosts the GeODin property editor as an ArcMap dockable window: a property grid, a title label
' and Apply, Cancel and Reset buttons, all working on the one ICPropertySet held in _CPropSet.
' Callers hand a set to ShowPropSet, which binds it to the grid and shows the window found through
' GetDockableWindow. Grid edits, Apply and Cancel then delegate to the set and re-derive the
' button states from its IsChanged flag. The constructor registers the form in gGeODin.FrmProp so
' other code can reach it, and wires help keywords that HelpRequested later adjusts. Option
' Compare Text makes the control-name checks in HelpRequested case-insensitive.
Option Compare Text
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' The first GUID is the class id, and GetDockableWindow looks the window up by the same value, so
''' the two must change together.
''' </summary>
<ComClass("6303E05E-F3EB-4E03-A5AC-B9BDCFF9E38F", "9025F906-CC5D-46a3-A93B-96BED4F19B52", "c470797e-6af2-4999-9619-1173688e6a4c"), _
 ProgId("ArcMapClassGeODin.GeODinFrmProperty")> _
Public Class GeODinFrmProperty 
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef
    Private _application As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Each button update ORs this with IsChanged, so while it is True, Cancel stays enabled even
    ''' when nothing has changed; no shown code assigns it.
    ''' </summary>
    Private _BntCancelEnabled As Boolean = True
    ''' <summary>
    ''' The property set currently bound to the grid; Nothing means no object is shown, and Apply
    ''' and Cancel then only disable themselves.
    ''' </summary>
    Private _CPropSet As TELVIRIX.CPropertyUI.ICPropertySet = Nothing

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        'Windows Form Help
        gGeODin.Hlp.SetHelpNavigator(Me, HelpNavigator.TopicId)
        ' Keyword 2000 is the form's topic only until the first help request, which overwrites it.
        gGeODin.Hlp.SetHelpKeyword(Me, 2000)
        gGeODin.Hlp.SetShowHelp(Me, True)

        gGeODin.Hlp.SetHelpNavigator(Me.BtnApply, HelpNavigator.TopicId)
        gGeODin.Hlp.SetHelpKeyword(Me.BtnApply, 4000)
        gGeODin.Hlp.SetShowHelp(Me.BtnApply, True)

        gGeODin.Hlp.SetHelpNavigator(Me.BtnCancel, HelpNavigator.TopicId)
        gGeODin.Hlp.SetHelpKeyword(Me.BtnCancel, 4002)
        gGeODin.Hlp.SetShowHelp(Me.BtnCancel, True)

        ' The editor starts empty: no title, Apply off, and Cancel governed only by the flag.
        _CPropSet = Nothing
        Me.LabTitle.Text = ""
        Me.BtnApply.Enabled = False
        Me.BtnCancel.Enabled = _BntCancelenabled Or False
        Me.PropGrid.SelectedObject = _CPropSet
        Me.PropGrid.Refresh()

        '...Our Extension variable gets updated
        gGeODin.FrmProp = Me

    End Sub

    ''' <summary>
    ''' Binds aPropSet to the editor, and passing Nothing clears the title and grid. The button
    ''' states mirror the set's IsChanged, so a set that arrives already modified can be applied at
    ''' once.
    ''' </summary>
    Public Sub ShowPropSet(ByRef aPropSet As TELVIRIX.CPropertyUI.ICPropertySet)
        _CPropSet = aPropSet

        If _CPropSet Is Nothing Then
            Me.LabTitle.Text = ""
            Me.BtnApply.Enabled = False
            Me.BtnCancel.Enabled = _BntCancelenabled Or False
        Else
            Me.LabTitle.Text = _CPropSet.ObjTitle
            Me.BtnApply.Enabled = _CPropSet.IsChanged
            Me.BtnCancel.Enabled = _BntCancelenabled Or _CPropSet.IsChanged
        End If

        Me.PropGrid.SelectedObject = _CPropSet
        Me.PropGrid.Refresh()

        ' After the grid is rebound, the window is brought forward through the application's dock
        ' manager.
        GetDockableWindow(gGeODin.Application).Show(True)
        Me.Refresh()

    End Sub

#Region "Category Registration"
  ''' <summary>
  ''' Registering the class also adds it to ArcMap's dockable-window component category so that
  ''' ArcMap can create it.
  ''' </summary>
  <ComRegisterFunction(), ComVisibleAttribute(False)> _
Public Shared Sub RegisterFunction(ByVal registerType As Type)
  ' Required for ArcGIS Component Category Registrar support
  ArcGISCategoryRegistration(registerType)
End Sub

  <ComUnregisterFunction(), ComVisibleAttribute(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)
  End Sub

#Region "ArcGIS Component Category Registrar generated code"
  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    ' The doubled braces emit literal braces, so a GUID g yields HKEY_CLASSES_ROOT\CLSID\{g}.
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxDockableWindows.Register(regKey)

  End Sub


  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxDockableWindows.Unregister(regKey)

  End Sub

#End Region
#End Region


#Region "Implementation of IDockableWindowDef"
  Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
    Get
      Return "GeODin Extension"
    End Get
  End Property

  ''' <summary>
  ''' ArcMap embeds the form by this window handle, truncated to 32 bits.
  ''' </summary>
  Public ReadOnly Property ChildHWND() As Integer Implements ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
    Get
      Return Me.Handle.ToInt32
    End Get
  End Property

  Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
    Get
      Return Me.Name
    End Get
  End Property

  ''' <summary>
  ''' The hook is the ArcMap application, and it is only stored here.
  ''' </summary>
  Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
    _application = hook
  End Sub

  Public Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy

  End Sub

  Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
    Get
      Return Nothing
    End Get
  End Property
#End Region


    ''' <summary>
    ''' Casts the hook to IDockableWindowManager and asks it for the window registered under this
    ''' class's GUID; a Nothing hook yields Nothing.
    ''' </summary>
    Public Shared Function GetDockableWindow(ByVal hook As Object) As ESRI.ArcGIS.Framework.DockableWindow


        Dim mxDockWindowMgr As ESRI.ArcGIS.Framework.IDockableWindowManager

        mxDockWindowMgr = CType(hook, ESRI.ArcGIS.Framework.IDockableWindowManager)
        If mxDockWindowMgr IsNot Nothing Then
            Dim uid As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass
            uid.Value = "{6303e05e-f3eb-4e03-a5ac-b9bdcff9e38f}"
            GetDockableWindow = mxDockWindowMgr.GetDockableWindow(uid)
        Else
            GetDockableWindow = Nothing
        End If

    End Function

    Private Sub BtnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnReset.Click

        ' Reset replaces the bound set with a fresh Settings object built from gGeODin, so the
        ' grid then edits the extension's own settings whatever was shown before.
        _CPropSet = New GeODinExtension.Settings(gGeODin)
        Me.LabTitle.Text = _CPropSet.ObjTitle

        Me.BtnApply.Enabled = _CPropSet.IsChanged
        Me.BtnCancel.Enabled = _BntCancelenabled Or _CPropSet.IsChanged
        Me.PropGrid.SelectedObject = _CPropSet
        Me.PropGrid.Refresh()

    End Sub

    Private Sub BtnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnApply.Click
        ' Without a bound set there is nothing to apply, so both buttons are switched off.
        If _CPropSet Is Nothing Then
            Me.BtnApply.Enabled = False
            Me.BtnCancel.Enabled = False
            Exit Sub
        End If

        ' Apply changes....

        _CPropSet.Apply()
        ' After Apply, IsChanged alone decides whether Apply stays enabled.
        Me.BtnApply.Enabled = _CPropSet.IsChanged
        Me.BtnCancel.Enabled = _BntCancelenabled Or _CPropSet.IsChanged
    End Sub

    ''' <summary>
    ''' Cancel discards unconfirmed edits by asking the set to reload its values, then redraws the
    ''' grid so it shows them.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        If _CPropSet Is Nothing Then
            Me.BtnApply.Enabled = False
            Me.BtnCancel.Enabled = False
        Else
            ' Reset changes, i.e. do not confirm input...
            _CPropSet.Refresh()
            Me.BtnApply.Enabled = _CPropSet.IsChanged
            Me.BtnCancel.Enabled = _BntCancelenabled Or _CPropSet.IsChanged
        End If
        Me.PropGrid.Refresh()

    End Sub


    ''' <summary>
    ''' The grid raises this only while a set is its SelectedObject, which is always _CPropSet. The
    ''' set records the edit, and its IsChanged drives both buttons.
    ''' </summary>
    Private Sub PropGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles PropGrid.PropertyValueChanged
        _CPropSet.OnPropertyValueChanged(s, e)
        Me.BtnApply.Enabled = _CPropSet.IsChanged
        Me.BtnCancel.Enabled = _BntCancelenabled Or _CPropSet.IsChanged

    End Sub
    ''' <summary>
    ''' Opens a GxDialog created from its CLSID, limited by a file-geodatabase filter to a single
    ''' selection, and resolves the chosen item's name through FileInfo into a full path.
    ''' </summary>
    Public Sub OpenGDBBrowser()

        'Set the GUID for the GxDialog object 
        Dim clsid As New System.Guid("EAB9CE2A-E777-11D1-AEE7-080009EC734B")

        'Create a GxDialog 
        Dim gxDialog As IGxDialog = CType(Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(clsid)), IGxDialog)

        'Set the GUID for the GxFilterFileGeodatabases object 
        clsid = New System.Guid("2A76401E-E2FB-4732-A7F1-AC8216383315")

        'Create a GxFilterFileGeodatabases filter object (can only be select Gdb 
        'Database) 
        Dim gxFilter As IGxObjectFilter = CType(Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(clsid)), IGxObjectFilter)

        Dim pEnumGxObject As IEnumGxObject = Nothing
        Dim pGxObject As IGxObject

        'Set main dialog properties then invoke the dialog 
        Dim pGxObjectFilterColl As IGxObjectFilterCollection = gxDialog
        ' True makes this filter the dialog's default.
        pGxObjectFilterColl.AddFilter(gxFilter, True)

        gxDialog.RememberLocation = True
        gxDialog.AllowMultiSelect = False

        gxDialog.Title = "GeODin - FileGDB"

        'Open the dialog 
        If gxDialog.DoModalOpen(0, pEnumGxObject) Then
            pGxObject = pEnumGxObject.Next
            Dim fInfo As New FileInfo(pGxObject.FullName)
            Dim file As String = fInfo.FullName
        End If

    End Sub


    
    ''' <summary>
    ''' Shows one of ArcMap's built-in dialogs by id unless it is already visible; a Nothing
    ''' application is ignored.
    ''' </summary>
    Public Sub OpenGxDialog(ByVal application As ESRI.ArcGIS.Framework.IApplication, ByVal esriGxDlgID As ESRI.ArcGIS.ArcMapUI.esriMxDlgIDs)
        ' Ensure the application object is valid
        If application Is Nothing Then Exit Sub

        ' Check to see if the dialog isn't already opened
        If Not application.IsDialogVisible(esriGxDlgID) Then
            ' If it is not visible, then open it with the CommandBars property of the application object
            application.ShowDialog(esriGxDlgID, System.Type.Missing)
        End If

    End Sub

    ''' <summary>
    ''' Chooses the help topic from what is under the mouse. Over the grid or the title label, the
    ''' bound set's own non-empty HlpKeyword is used; otherwise the topic is 1003.
    ''' </summary>
    Private Sub GeODinFrmProperty_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        Dim lControl As Control
        Dim lHlpKeyword As String
        Try
            ' GetChildAtPoint gives Nothing when the mouse is over no child, and reading its Name
            ' then throws into the catch below.
            lControl = Me.GetChildAtPoint(Me.PointToClient(Control.MousePosition))
            ' The integer is stored as the string "1003" because lHlpKeyword is a String, and it
            ' stays the result whenever the catch is reached.
            lHlpKeyword = 1003 'Default is Overview over Property Input

            ' IIf evaluates both value arguments, so with no bound set the read of HlpKeyword
            ' throws, and the catch keeps 1003.
            If lControl.Name = Me.PropGrid.Name OrElse _
               lControl.Name = Me.LabTitle.Name Then
                ' Problem: Only in case we clicked on the title or the PropertyGrid we get information
                '          So, when the user moves the mouse still an appropriate information 
                '          is shown.
                lHlpKeyword = IIf(Not _CPropSet Is Nothing AndAlso _
                                   Not _CPropSet.HlpKeyword = "", _
                                  _CPropSet.HlpKeyword, lHlpKeyword)
            End If

        Catch ex As System.NullReferenceException
        End Try
        'Windows Form Help
        gGeODin.Hlp.SetHelpNavigator(Me, HelpNavigator.TopicId)
        ' The keyword is set on the form at every request, replacing the 2000 set by the
        ' constructor.
        gGeODin.Hlp.SetHelpKeyword(Me, lHlpKeyword)

    End Sub

End Class
