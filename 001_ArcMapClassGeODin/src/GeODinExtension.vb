' Hosts the GeODin add-in inside ArcMap as a COM-registered extension. Startup wires document and
' application events, creates the persisted property set and the database collection. After that,
' enabling through State, loading the document stream and opening the document drive workspace and
' database setup. Document state moves from null through on-load, loaded and on-open to opened:
' Load reads workspace and GeODin folder settings plus the used databases, and OnOpenDoc acts only
' once Load has left the loaded state. A file or scratch geodatabase workspace holds query feature
' classes and is rebuilt on document close and on settings changes. The nested Settings class is a
' property-grid model that snapshots settings in Refresh, tracks edits and writes them back in
' Apply.
Option Compare Text
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports System.Resources
Imports System.Reflection

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem 'IExtension, IPropertySet, ...
Imports ESRI.ArcGIS.Geodatabase 'IWorkspace
Imports ESRI.ArcGIS.Carto 'IMap
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs

Imports Microsoft.Win32

Imports ArcMapClassGeODin.TELVIRIX
Imports ArcMapClassGeODin.TELVIRIX.CPropertyUI
Imports System.Windows.Forms
Imports Drametix.GeODinXtn.DCL
Imports Drametix.GeODinXtn

<ComClass("ac660986-ea87-491d-a777-5a5aa3000ad4", "b16a161c-a1a3-4c7e-b62c-b7697d76fb01", "f54532d8-3824-4f35-9c75-a26e31c1e7eb")>
<ProgId("ArcMapClassGeODin.GeODinExtension")>
Partial Public Class GeODinExtension
    Implements IExtension, IExtensionConfig, IPersistStream, IGeODinTreeNode

#Region "ComClass Registration"
    ''' <summary>
    ''' Called by COM registration of the assembly; forwards to the category registrar so ArcMap
    ''' lists this class among its extensions.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)>
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    ''' <summary>
    ''' Counterpart of RegisterFunction, run on COM unregistration, so the class leaves the ArcMap
    ''' extension category again.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)>
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so the key ends in the GUID wrapped in single
        ' braces, the way CLSID keys are named; MxExtension.Register files that key under the
        ' ArcMap extension category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxExtension.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same CLSID key as registration, so exactly that entry is removed from the
        ' category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxExtension.Unregister(regKey)

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Help provider whose HelpNamespace is set in the constructor to the file found by GetResHelp.
    ''' </summary>
    Public WithEvents Hlp As New HelpProvider
    Friend Log As New Logging()
    ''' <summary>
    ''' GeODin application wrapper, created at the end of Startup and Nothing before it; Settings,
    ''' Load and OnOpenDoc read its connection state, root folder and licence through it.
    ''' </summary>
    Friend App As GeODinObject
    Friend DockWin As GeODinDockableWindow
    Friend FrmProp As GeODinFrmProperty
    ''' <summary>
    ''' GeODin configuration whose application-folder path is set from user settings in Startup,
    ''' from the document stream in Load and from the property grid in Apply.
    ''' </summary>
    Friend INI As GeODinConfiguration

    Private _aoApplication As ESRI.ArcGIS.Framework.IApplication
    Private _AppStatus As ESRI.ArcGIS.Framework.IApplicationStatus
    ''' <summary>
    ''' Document events; handlers are attached in SinkEvents once Startup has assigned it, and
    ''' Shutdown clears it.
    ''' </summary>
    Private WithEvents _DocEvents As ESRI.ArcGIS.ArcMapUI.MxDocument
    ''' <summary>
    ''' Used by SetDirty so that a changed workspace or GeODin folder makes ArcMap treat the
    ''' document as modified.
    ''' </summary>
    Private _DocDirty2 As ESRI.ArcGIS.Framework.IDocumentDirty2
    ''' <summary>
    ''' Stage of document handling: Load sets on-load and then loaded, OnOpenDoc moves loaded to
    ''' on-open and then opened. The shared OpenDoc property reports only the on-open stage.
    ''' </summary>
    Private _DocState As goxtnDocState
    ''' <summary>
    ''' True while Load or OnOpenDoc runs; both set it, and OnOpenDoc clears it at its end.
    ''' </summary>
    Private _OpenDoc As Boolean
    Private _Databases As GeODinDatabase.Collection
    Private _CurrentCulture As CultureInfo
    Private _ResourceManager As ResourceManager
    ''' <summary>
    ''' Session temp folder; empty until TempPath first builds it, and cleared again by
    ''' CleanTempPath.
    ''' </summary>
    Private _TempPath As String
    ''' <summary>
    ''' Row limit kept as a non-negative whole number; the QryMaxRows property also writes it to the
    ''' registry.
    ''' </summary>
    Private _QryMaxRows As Integer

    Public Class PropName
    End Class

    ''' <summary>
    ''' Offers the two language codes as a drop-down in a property grid. Exclusive values mean the
    ''' grid accepts only those entries, not free text.
    ''' </summary>
    Public Class PropCultuerTypeConverter
        Inherits StringConverter

        Private ReadOnly _Cultures() As String = {"en", "de"}

        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(_Cultures)
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

    End Class

    ''' <summary>
    ''' FileGDB opens an existing file geodatabase at the workspace path; ScratchGDB lets the
    ''' scratch workspace factory create a new one, whose path is read back afterwards.
    ''' </summary>
    Public Enum EnumWorkspaceType
        FileGDB
        ScratchGDB
    End Enum

    ''' <summary>
    ''' Property-grid model for the extension. Refresh copies values into private fields, edits land
    ''' in those fields and set IsChanged, and only Apply writes them back to the extension and the
    ''' shared settings object. Closing the grid without Apply therefore leaves the running
    ''' extension untouched.
    ''' </summary>
    Public Class Settings
        Implements ICPropertySet

#Region "Propertis"
        Private ObjTimeOut As Integer
        ''' <summary>
        ''' Defaults to English until Refresh overwrites it with the two-letter code of the
        ''' extension's current culture.
        ''' </summary>
        Private ObjLanguage As String = "en"
        Private ObjQryExtent As oxModul.geodinQueryExtentType4Xtn
        Private ObjQryMinScale As Double
        Private ObjQryMaxRows As Double
        Private ObjWsTyp As GeODinExtension.EnumWorkspaceType
        Private ObjWsPath As String
        Private ObjFullAF As String
        Private _SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference

#Region "Current User"

        <CategoryAttribute("Current User"),
        DescriptionAttribute("Language of GeODin-Extension user interface")>
        Public Property Language() As String
            Get
                Return (ObjLanguage)
            End Get
            Set(ByVal Value As String)
                ObjLanguage = Value
            End Set
        End Property

        <CategoryAttribute("Current User"),
        DescriptionAttribute("TimeOut for GeODin Connecting"),
        DisplayName("TimeOut")>
        Public Property TimeOut() As Integer
            Get
                Return (ObjTimeOut)
            End Get
            Set(ByVal Value As Integer)
                ObjTimeOut = Value
            End Set
        End Property

#End Region

#Region "Presettings for queries"

        <DisplayName("Query Extent Type")>
        <CategoryAttribute("Presettings for queries")>
        <DescriptionAttribute("Default Type of Query Extent")>
        Public Property QryExtent() As oxModul.geodinQueryExtentType4Xtn
            Get
                Return (ObjQryExtent)
            End Get
            Set(ByVal Value As oxModul.geodinQueryExtentType4Xtn)
                ObjQryExtent = Value
            End Set
        End Property

        <DisplayName("Query MinScale")>
        <CategoryAttribute("Presettings for queries")>
        <DescriptionAttribute("Current Min Scale for updating queries")>
        Public Property QryMinScale() As Double
            Get
                Return (ObjQryMinScale)
            End Get
            Set(ByVal aValue As Double)
                ' Stored as an absolute value, so entering -5000 keeps 5000. Zero or less means no
                ' scale limit in GetQueryExtentMap.
                ObjQryMinScale = Math.Abs(aValue)
            End Set
        End Property

        <Browsable(False)>
        <DisplayName("Query MaxRows")>
        <CategoryAttribute("Presettings for queries")>
        <DescriptionAttribute("If the result of a query contains more than MaxRows, a warning is shown. (If MaxRows is  0, a warning is never shown.)")>
        Public Property QryMaxRows() As Double
            Get
                Return (ObjQryMaxRows)
            End Get
            Set(ByVal aValue As Double)
                ' CInt rounds to the nearest whole number, halves to even, so 2.5 is stored as 2
                ' and -7.6 as 8.
                ObjQryMaxRows = CInt(Math.Abs(aValue))
            End Set
        End Property

#End Region

#Region "Presettings"

        <DisplayName("User")>
        <CategoryAttribute("Presettings")>
        <DescriptionAttribute("The user who saved the current presettings")>
        Public ReadOnly Property SavUser() As String
            Get
                ' Read from the shared settings object on every get, so the grid shows what
                ' ocSettings holds now, not a snapshot taken by Refresh.
                Return CStr(GeODinXtn.ocSettings.GetProperty("savUser"))
            End Get
        End Property

        <DisplayName("Date")>
        <CategoryAttribute("Presettings")>
        <DescriptionAttribute("The date on which the current presettings were  saved")>
        Public ReadOnly Property SavDate() As Date
            Get
                Return CDate(GeODinXtn.ocSettings.GetProperty("savDate"))
            End Get
        End Property

        <DisplayName("Info")>
        <CategoryAttribute("Presettings")>
        <DescriptionAttribute("The apllication from which the current presettings were saved")>
        Public ReadOnly Property SavInfo() As String
            Get
                Return CStr(GeODinXtn.ocSettings.GetProperty("savInfo"))
            End Get
        End Property

        <DisplayName("File")>
        <CategoryAttribute("Presettings")>
        <DescriptionAttribute("The file from which the current presettings were loaded")>
        Public ReadOnly Property SavFile() As String
            Get
                ' Without a loaded configuration file the settings come from the user's own store,
                ' shown by this placeholder text.
                If String.IsNullOrEmpty(mCfg.ConfFile) Then
                    Return "<User Settings>"
                Else
                    Return mCfg.ConfFile
                End If
            End Get
        End Property

        <DisplayName("Spatial Reference")>
        <CategoryAttribute("Presettings for databases")>
        <DescriptionAttribute("Default ESRI Spatial Reference for Queries")>
        <TypeConverter(GetType(FgSpatialReferenceConverter)),
        Editor(GetType(FgSpatialReferenceEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property SpatialReference() As ESRI.ArcGIS.Geometry.ISpatialReference Implements ICPropertySet.SpatialReference
            Get
                ' Editing goes through the spatial-reference editor and converter named in the
                ' attributes; Apply copies the value to the shared settings whether or not it
                ' changed.
                Return _SpatialReference
            End Get
            Set(ByVal value As ESRI.ArcGIS.Geometry.ISpatialReference)
                _SpatialReference = value
            End Set
        End Property

        <Browsable(False)>
        Public Property HasSpatialReference() As Boolean Implements ICPropertySet.HasSpatialReference
            Get
                ' Always reports that a spatial reference exists; the setter ignores its value, so
                ' the property stays fixed.
                Return True
            End Get
            Set(ByVal value As Boolean)
                'ReadOnly
            End Set
        End Property
#End Region

#Region "MxDocument"

        <DisplayName("ArcGIS Workspace")>
        <CategoryAttribute("MxDocument")>
        <DescriptionAttribute("Typ of temporary GeODin-Extension Workspace")>
        Public Property MxdWsTyp() As GeODinExtension.EnumWorkspaceType
            Get
                ' Changing this in the grid triggers OnPropertyValueChanged, which picks or resets
                ' the workspace path to match the new type.
                Return (ObjWsTyp)
            End Get
            Set(ByVal Value As GeODinExtension.EnumWorkspaceType)
                ObjWsTyp = Value
            End Set
        End Property

        <DisplayName("ArcGIS Workspace Path")>
        <CategoryAttribute("MxDocument")>
        <DescriptionAttribute("Full Path of temporary GeODin-Extension Workspace")>
        Public ReadOnly Property MxdWsPath() As String
            Get
                ' Read-only in the grid; only OnPropertyValueChanged and Apply set the field
                ' behind it.
                Return (ObjWsPath)
            End Get
        End Property

        <DisplayName("GeODin-AF")>
        <CategoryAttribute("MxDocument")>
        <DescriptionAttribute("Full Path of GeODin Application Folder")>
        <TypeConverter, Editor(GetType(OcGeODinRootEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property MxdFullAF() As String
            Get
                ' Edited through the root-folder editor; OnPropertyValueChanged resolves the
                ' special tokens and validates the folder before keeping it.
                Return (ObjFullAF)
            End Get
            Set(ByVal Value As String)
                ObjFullAF = Value
            End Set
        End Property

        <DisplayName("Saved by version")>
        <CategoryAttribute("MxDocument")>
        <DescriptionAttribute("MX Document was saved by this GeODin GIS Extension version")>
        <TypeConverter>
        Public ReadOnly Property MxdSavedVersion() As String
            Get
                ' Comes from the document's persisted property set on the extension, or its
                ' fallback when that read fails.
                Return (_ObjTag.SavedVersion)
            End Get
        End Property
#End Region

#Region "GeODin"

        <CategoryAttribute("GeODin"),
        DescriptionAttribute("State of GeODin-Software")>
        Public ReadOnly Property State() As String
            Get
                ' The GeODin entries read the live application wrapper on every get and are
                ' read-only, so they always show the current state of the running software.
                Return (_ObjTag.App.ComState.ToString)
            End Get
        End Property

        <CategoryAttribute("GeODin"),
        DescriptionAttribute("Current Build of GeODin-Software"),
        Browsable(False)>
        Public ReadOnly Property Build() As String
            Get
                Return (_ObjTag.App.RegBuild)
            End Get
        End Property

        <CategoryAttribute("GeODin"),
        DescriptionAttribute("Current Application Folder of running GeODin-Software")>
        Public ReadOnly Property RootDir() As String
            Get
                Return (_ObjTag.App.RegRootDir)
            End Get
        End Property

        <CategoryAttribute("GeODin"),
        DescriptionAttribute("Current Licence Info of running GeODin-Software")>
        Public ReadOnly Property Licence() As GeODin.ocLicence
            Get
                Return (_ObjTag.App.ComLicInf)
            End Get
        End Property
#End Region

#End Region

        ''' <summary>
        ''' Both fields and _ObjTag point to the same extension after the constructor; mCfg is the
        ''' shared settings object returned by ocSettings.GetSelf.
        ''' </summary>
        Dim mXtn As GeODinExtension
        Dim mCfg As GeODinXtn.ocSettings

        Public Sub New(ByRef aFromObjcet As GeODinExtension)
            mXtn = aFromObjcet
            mCfg = GeODinXtn.ocSettings.GetSelf()
            ' _ObjTag must be set before Refresh, which reads the culture, the GeODin object and
            ' the workspace fields through it.
            _ObjTag = aFromObjcet
            Refresh()
        End Sub

        <Browsable(True)>
        Public ReadOnly Property IsChanged As Boolean Implements ICPropertySet.IsChanged
            Get
                ' Set by OnPropertyValueChanged whenever an edit differs from its old value, and
                ' cleared by Refresh and Apply.
                Return _IsChanged
            End Get
        End Property
        Private _IsChanged As Boolean

        <Browsable(False)>
        Public ReadOnly Property ObjTag As Object Implements ICPropertySet.ObjTag
            Get
                Return _ObjTag
            End Get
        End Property
        Private _ObjTag As GeODinExtension

        <Browsable(False)>
        Public ReadOnly Property ObjTitle As String Implements ICPropertySet.ObjTitle
            Get
                ' Title for the grid window, made from the dialog title template filled with the
                ' localized term.
                Return gGeODin.GetResTitle("xtnPropTitle")
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property HlpKeyword As String Implements ICPropertySet.HlpKeyword
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Snapshot of current state: language from the extension's culture, time-out from the
        ''' GeODin object, query presets and spatial reference from the shared settings, row limit
        ''' and workspace type and path from the extension, application folder from the
        ''' configuration. Afterwards no edit is pending.
        ''' </summary>
        Public Sub Refresh() Implements ICPropertySet.Refresh

            ObjLanguage = _ObjTag.CurrentCulture.TwoLetterISOLanguageName
            ObjTimeOut = _ObjTag.App.ComTimeOut
            ObjQryMinScale = mCfg.QryMinScale
            ObjQryExtent = mCfg.QryExtentType
            SpatialReference = mCfg.SpatialReference
            ObjQryMaxRows = _ObjTag._QryMaxRows
            ObjWsTyp = _ObjTag._aoWorkspaceType
            ObjWsPath = _ObjTag._aoWorkspacePath
            ObjFullAF = _ObjTag.INI.GeODinAFolder

            _IsChanged = False

        End Sub

        ''' <summary>
        ''' Writes back only what differs from the live values. A workspace change replaces the
        ''' workspace, a folder change reloads the databases; a GoQueryUpdateException from either
        ''' is held and shown once at the end, after the grid is marked unchanged. If both raise
        ''' one, only the later is shown.
        ''' </summary>
        Public Sub Apply() Implements ICPropertySet.Apply

            Dim AnyPanic As GoQueryUpdateException = Nothing

            ' A new language takes effect at once for later resource lookups, because GetResTerm
            ' reads _CurrentCulture on every call.
            If Not (ObjLanguage = _ObjTag.CurrentCulture.TwoLetterISOLanguageName) Then
                _ObjTag._CurrentCulture = New CultureInfo(ObjLanguage)
                mCfg.XtnLanguage = ObjLanguage
            End If

            If Not (ObjTimeOut = mCfg.ComTimeOut) Then
                mCfg.ComTimeOut = ObjTimeOut
            End If

            If Not (ObjQryMinScale = mCfg.QryMinScale) Then
                mCfg.QryMinScale = ObjQryMinScale
            End If

            If Not (ObjQryExtent = mCfg.QryExtentType) Then
                mCfg.QryExtentType = ObjQryExtent
            End If

            ' Copied unconditionally because reference objects are not compared here;
            ' OnPropertyValueChanged already did that comparison.
            mCfg.SpatialReference = SpatialReference

            If Not (ObjWsTyp = _ObjTag._aoWorkspaceType) _
                Or Not (ObjWsPath.ToLower = _ObjTag._aoWorkspacePath.ToLower) Then
                _ObjTag._aoWorkspaceType = ObjWsTyp
                _ObjTag._aoWorkspacePath = ObjWsPath
                ' The document is marked dirty so the new workspace settings are written by Save
                ' the next time it is saved.
                _ObjTag.SetDirty()
                Try
                    _ObjTag.ReplaceWorkspace()
                Catch ePanic As GoQueryUpdateException
                    AnyPanic = ePanic
                End Try
                ' OpenWorkspace replaces the path with the real one of the opened workspace;
                ' copying it back lets the grid show the actual scratch folder instead of the
                ' placeholder text.
                ObjWsPath = _ObjTag._aoWorkspacePath
            End If

            If Not (ObjFullAF.ToLower = _ObjTag.INI.GeODinAFolder.ToLower) Then

                ' The new folder is set first, so InitializeDatabases and Validate work against
                ' the new GeODin installation.
                _ObjTag.INI.GeODinAFolder = ObjFullAF
                _ObjTag.SetDirty()
                _ObjTag.InitializeDatabases()
                Try
                    _ObjTag.Databases.Validate()
                Catch ePanic As GoQueryUpdateException
                    AnyPanic = ePanic
                End Try
                ' Table of contents and view are redrawn so layers tied to the reloaded databases
                ' show their new state.
                Dim aDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(_ObjTag.Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                aDoc.UpdateContents()
                aDoc.ActiveView.Refresh()

            End If

            _IsChanged = False

            If AnyPanic IsNot Nothing Then
                ' Style 48 plus 16384 is the exclamation icon together with a Help button.
                MsgBox(AnyPanic.Message.Trim(), 48 + 16384, gGeODin.GetResTitle("dlgTitel_Qry_GeomError"))
            End If

        End Sub

        ''' <summary>
        ''' Runs for every grid edit and is keyed on the display label, so renaming a DisplayName
        ''' attribute needs the matching Case here. Each case decides whether the value really
        ''' changed and may rewrite the edited fields. Any exception is swallowed, leaving the
        ''' changed flag as it was.
        ''' </summary>
        Public Sub OnPropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Implements ICPropertySet.OnPropertyValueChanged

            Try

                Dim aNewVal As String
                Dim aHasChanged As Boolean

                Select Case e.ChangedItem.Label

                    Case "Spatial Reference"
                        ' Spatial references are objects, so they are compared by content with the
                        ' shared helper rather than by reference.
                        aHasChanged = Not telvirixCommon.CompareSpatialReferences(CType(e.OldValue, ESRI.ArcGIS.Geometry.ISpatialReference), CType(e.ChangedItem.Value, ESRI.ArcGIS.Geometry.ISpatialReference))

                    Case "ArcGIS Workspace"
                        Select Case CType(e.ChangedItem.Value, GeODinExtension.EnumWorkspaceType)
                            Case GeODinExtension.EnumWorkspaceType.FileGDB
                                ' Choosing a file geodatabase asks for its location at once, so
                                ' type and path change together.
                                aNewVal = New FgFileGDBEditor().Excute()
                                ' A Nothing result from Excute reverts the workspace type to the
                                ' old value and keeps the old path.
                                If aNewVal Is Nothing Then
                                    aNewVal = ObjWsPath
                                    ObjWsTyp = CType(e.OldValue, GeODinExtension.EnumWorkspaceType)
                                End If
                            Case GeODinExtension.EnumWorkspaceType.ScratchGDB
                                ' The scratch workspace has no path before it is created; this
                                ' placeholder stands in until OpenWorkspace supplies the real
                                ' path.
                                aNewVal = "<temp WorkspacePath>"
                            Case Else
                                aNewVal = ""
                        End Select

                        ' Counts as a change only if the path text differs, so picking the same
                        ' file geodatabase again leaves the flag alone.
                        aHasChanged = Not (ObjWsPath = aNewVal)
                        ObjWsPath = aNewVal

                    Case "GeODin-AF"
                        aNewVal = CStr(e.ChangedItem.Value)
                        ' Two tokens are accepted in any case: ?RootDir takes the folder of the
                        ' running GeODin, ?RegSZ the root folder known to the shared settings.
                        If aNewVal.ToUpper = "?RootDir".ToUpper Then
                            aNewVal = RootDir
                        ElseIf aNewVal.ToUpper = "?RegSZ".ToUpper Then
                            aNewVal = GeODinXtn.ocSettings.GetGeODinRootDir()
                        End If
                        ' A refused folder falls back to the old value, so the edit ends up as no
                        ' change.
                        If Not AcceptGeODinRoot(aNewVal) Then
                            aNewVal = CStr(e.OldValue)
                        End If
                        aHasChanged = (Not (aNewVal = CStr(e.OldValue)))
                        MxdFullAF = aNewVal

                    Case Else
                        aHasChanged = (Not (CStr(e.OldValue) = CStr(e.ChangedItem.Value)))

                End Select

                ' Once set, the flag stays set until Refresh or Apply, even if a later edit
                ' restores the old value.
                _IsChanged = _IsChanged Or aHasChanged

            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Decides whether a folder may become the GeODin application folder, asking the user where
        ''' the switch has side effects. ByRef hands the accepted path back to the caller.
        ''' </summary>
        Private Function AcceptGeODinRoot(ByRef aFile As String) As Boolean

            Dim aIniPath As String
            Dim aMsg As String = ""

            aIniPath = aFile

            ' The folder cannot change while GeODin is connected; the user is told why and the
            ' folder is refused.
            If (_ObjTag.App.ComState = GeODin.enumProgState.Connected) Then
                aMsg = String.Format(mXtn.GetResTerm("xtnProp_GeODinRoot_Err010"), vbCrLf, mXtn.GetResTerm("xtnProp_GeODinRoot_Err011"))
                MsgBox(aMsg, 48, mXtn.GetResTitle("xtnPropTitle"))
                AcceptGeODinRoot = False
            ElseIf GeODinConfiguration.IsGeODinRoot(aIniPath) Then
                ' Collects databases that are used in the document and cannot be dropped, because
                ' a folder switch would affect them.
                Dim aUsedDbs As List(Of GeODinDatabase) = mXtn.Databases.FindAll(
                    Function(ByVal db) ((db.State And GeODinDatabase.EnumState.DbsUsed) = GeODinDatabase.EnumState.DbsUsed) AndAlso (Not db.CanDrop))
                If aUsedDbs.Count > 0 Then
                    For Each aDatabase As GeODinDatabase In aUsedDbs
                        ' The previous text goes first, so names build up in order: databases A
                        ' then B give one line each, two spaces, a dash and the name, each ending
                        ' in a line break.
                        aMsg = String.Format("{2}  - {1}{0}", vbCrLf, aDatabase.Name, aMsg)
                    Next
                    aMsg = String.Format(mXtn.GetResTerm("xtnProp_GeODinRoot_Err021"), vbCrLf, aMsg)
                End If
                ' With Option Compare Text this comparison ignores case; a GeODin object holding a
                ' registry handle above zero with a different root folder adds a second warning.
                If (_ObjTag.App.RegHandle > 0) AndAlso (Not (aIniPath = _ObjTag.App.RegRootDir)) Then
                    aMsg = aMsg & String.Format(mXtn.GetResTerm("xtnProp_GeODinRoot_Err022"), vbCrLf, aIniPath)
                End If
                If Not (aMsg = "") Then
                    ' Both warnings are wrapped in one outer template so the user answers a single
                    ' question.
                    aMsg = String.Format(mXtn.GetResTerm("xtnProp_GeODinRoot_Err020"), vbCrLf, aMsg)
                End If
                If Not (aMsg = "") Then
                    ' Style 36 is Yes and No buttons with a question icon; any answer but Yes
                    ' refuses the folder.
                    If Not (MsgBox(aMsg, 36, mXtn.GetResTitle("xtnPropTitle")) = MsgBoxResult.Yes) Then
                        Return False
                    End If
                End If
                aFile = aIniPath
                AcceptGeODinRoot = True
            Else
                ' A folder that is not a GeODin root is refused without a message.
                AcceptGeODinRoot = False
            End If

        End Function

    End Class

    ''' <summary>
    ''' The extension instance set by the constructor and read by the shared helpers below.
    ''' </summary>
    Private Shared sGeODinExtension As GeODinExtension

    ''' <summary>
    ''' Order matters: the resource manager and culture must exist before GetResHelp, which looks up
    ''' the help file name through GetResTerm. The workspace starts as a scratch geodatabase until
    ''' Load or the grid changes it, and gGeODin is pointed at this instance for the rest of the
    ''' add-in.
    ''' </summary>
    Public Sub New()
        XtnClass.ConfigureLog()
        ' Instantiate a logger.
        NLog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
        NLog.Info("GeODinXtn initialisiert")
        _ResourceManager = New ResourceManager("ArcMapClassGeODin.GeODinBaseTerms", GetType(GeODinBase).Assembly)
        _CurrentCulture = Thread.CurrentThread.CurrentCulture
        _aoWorkspaceType = EnumWorkspaceType.ScratchGDB
        _aoWorkspacePath = Path.Combine(Path.GetTempPath, "GeODinXtn")
        _aoWorkspace = Nothing
        Hlp.HelpNamespace = GetResHelp()

        _DocState = goxtnDocState.goxtnDSNull
        _OpenDoc = False
        INI = GeODinConfiguration.getGeODinConfiguration()
        GeODinModule.gGeODin = Me
        sGeODinExtension = Me

    End Sub

    ''' <summary>
    ''' Returns the instance recorded by the constructor, or asks the running ArcMap for the
    ''' extension by its CLSID when none is recorded yet.
    ''' </summary>
    Friend Shared Function GetGeODinExtension() As GeODinExtension
        If sGeODinExtension IsNot Nothing Then
            Return sGeODinExtension
        Else
            Return CType(GetApplication().FindExtensionByCLSID(GeODinBase.Item.ExtensionUID), GeODinExtension)
        End If
    End Function

    Friend Shared ReadOnly Property OpenDoc As Boolean
        Get
            ' Reads the shared instance directly, so it must not be used before the constructor
            ' has run.
            Return (sGeODinExtension._DocState = goxtnDocState.goxtnDSOnOpen)
        End Get
    End Property

    ''' <summary>
    ''' Looks the extension up on first use and reports enabled only when it exists and its State is
    ''' enabled.
    ''' </summary>
    Friend Shared Function IsEnabled() As Boolean
        If sGeODinExtension Is Nothing Then
            sGeODinExtension = GetGeODinExtension()
        End If
        Return (sGeODinExtension IsNot Nothing) AndAlso
               (sGeODinExtension.State = esriExtensionState.esriESEnabled)
    End Function

#Region "Load/Save Properties"
    Protected NLog As log4net.ILog

    Public Shared Function GetLicenceInfo() As String
        ' Application description followed by the settings' application version, used at the top
        ' of the extension description.
        GetLicenceInfo = String.Format("{0} (Build {1})", My.Application.Info.Description, GeODinXtn.ocSettings.AppVersion)
    End Function

    Friend ReadOnly Property UID As String
        Get
            Return GeODinBase.Item.ExtensionUID.Value.ToString
        End Get
    End Property

    ''' <summary>
    ''' Version stored in the document's property set; Startup seeds it with the current application
    ''' version and loading the stream replaces it with the saved one. If reading fails, a fixed
    ''' fallback version is returned.
    ''' </summary>
    Public ReadOnly Property SavedVersion As String
        Get
            Try
                Return CType(_PropSet.GetProperty("Version"), String)
            Catch eAnyPanic As Exception
                Return "3.0.1339.0"
            End Try
        End Get
    End Property

    Public ReadOnly Property CurrentCulture As CultureInfo
        Get
            Return _CurrentCulture
        End Get
    End Property

    ''' <summary>
    ''' Looks up the add-in's dockable window through the application; before Startup the
    ''' application is Nothing, and so is the result.
    ''' </summary>
    Public ReadOnly Property IDockableWindow As ESRI.ArcGIS.Framework.IDockableWindow
        Get
            Dim aDockableWindowManager As ESRI.ArcGIS.Framework.IDockableWindowManager = CType(_aoApplication, ESRI.ArcGIS.Framework.IDockableWindowManager)
            If aDockableWindowManager Is Nothing Then
                Return Nothing
            End If
            Return aDockableWindowManager.GetDockableWindow(GeODinBase.Item.DockWindowUID)
        End Get
    End Property

#Region "Temporäres Arbeitsverzeichnis"
    ''' <summary>
    ''' Built once per session on first use: the base folder comes from the user TEMP variable, then
    ''' TMP, then the system temp folder. The directory is recreated whenever it is missing, and
    ''' each creation writes a marker file with this process's ID.
    ''' </summary>
    Public ReadOnly Property TempPath As String
        Get
            Dim aTempPath As String = Nothing
            Dim aTempDir As String = Nothing
            Dim aTempName As String
            If String.IsNullOrEmpty(_TempPath) Then
                aTempName = Path.GetRandomFileName
                If String.IsNullOrEmpty(aTempPath) Then
                    aTempPath = Environment.GetEnvironmentVariable("TEMP", EnvironmentVariableTarget.User)
                End If
                If String.IsNullOrEmpty(aTempPath) Then
                    aTempPath = Environment.GetEnvironmentVariable("TMP", EnvironmentVariableTarget.User)
                End If
                If String.IsNullOrEmpty(aTempPath) Then
                    aTempPath = Path.GetTempPath
                    aTempPath = My.Computer.FileSystem.SpecialDirectories.Temp
                End If
                aTempPath = Path.Combine(aTempPath, "GeODinXtn4TELVIRIX")
                ' Each session gets its own random subfolder under GeODinXtn4TELVIRIX in the temp
                ' folder. The path is fixed for the session once chosen.
                _TempPath = Path.Combine(aTempPath, aTempName)
            End If
            ' CleanTempPath keeps folders whose marker names a running process, so this marker
            ' protects the session folder from other sessions' clean-up.
            If Not Directory.Exists(_TempPath) Then
                Directory.CreateDirectory(_TempPath)
                SaveProcessID()
            End If

            Return _TempPath
        End Get
    End Property

    Private Sub SaveProcessID()
        ' The file name alone carries the ID, for example ProcessID-4321 for process 4321; the
        ' file itself stays empty.
        Dim aProcessID As String = Path.Combine(_TempPath, String.Concat("ProcessID-", Process.GetCurrentProcess.Id.ToString))
        Dim aProcessFile As StreamWriter = File.CreateText(aProcessID)
        aProcessFile.Close()
    End Sub

#End Region

    ''' <summary>
    ''' Negative values are stored by their absolute value and written at once to the user registry
    ''' key, so the limit survives restarts.
    ''' </summary>
    Public Property QryMaxRows As Integer
        Get
            Return _QryMaxRows
        End Get
        Set(value As Integer)
            _QryMaxRows = CInt(Math.Abs(value))
            Registry.SetValue("HKEY_CURRENT_USER\Software\GeODin-System\Extension\ArcGeODin", "QueryMaxRows", _QryMaxRows)
        End Set
    End Property

    Public ReadOnly Property Databases As GeODinDatabase.Collection
        Get
            Return _Databases
        End Get
    End Property

    Public ReadOnly Property Application As ESRI.ArcGIS.Framework.IApplication
        Get
            Return _aoApplication
        End Get
    End Property

    ''' <summary>
    ''' Opens the workspace on first access; OpenWorkspace logs its own failures, so a failed open
    ''' returns Nothing here.
    ''' </summary>
    Public ReadOnly Property Workspace As IWorkspace
        Get
            If _aoWorkspace Is Nothing Then
                Try
                    OpenWorkspace()
                Catch ex As Exception
                    gGeODin.Log.Critical("xxx")
                End Try
            End If
            Return _aoWorkspace
        End Get
    End Property

    ''' <summary>
    ''' AppRef returns the running ArcGIS application when called inside its process.
    ''' </summary>
    Friend Shared Function GetApplication() As ESRI.ArcGIS.Framework.IApplication
        Return CType(CreateObject("esriFramework.AppRef"), ESRI.ArcGIS.Framework.IApplication)
    End Function

    ''' <summary>
    ''' Deletes this session's temp folder, then sweeps the sibling folders of other sessions. The
    ''' parent is taken before the path is cleared because the sweep needs it.
    ''' </summary>
    Private Sub CleanTempPath()
        If Not String.IsNullOrEmpty(_TempPath) Then
            Dim aTempParent As DirectoryInfo = Directory.GetParent(_TempPath)
            Try
                Directory.Delete(_TempPath, True)
            Catch ex As Exception
                ' A folder that could not be removed gets its marker back, so sweeps made while
                ' this process still runs keep it.
                SaveProcessID() 'ProcessID als Marker besetzen
            Finally
                _TempPath = Nothing
            End Try
            ' Sweeps every sibling folder under GeODinXtn4TELVIRIX, including those left by other or
            ' crashed sessions. A folder with no parsable ProcessID- file is thrown into the Catch
            ' and deleted. Delete failures are ignored.
            For Each aDirectory In aTempParent.GetDirectories("*")
                Try
                    Dim aProcessID As Integer
                    Dim aProcessSet As Boolean = False
                    For Each aProcessFile In aDirectory.GetFiles("ProcessID-*")
                        Try
                            aProcessID = CType(aProcessFile.Name.Replace("ProcessID-", ""), Integer)
                            aProcessSet = True
                            Exit For
                        Catch ex As Exception
                        End Try
                    Next
                    If aProcessSet Then
                        ' GetProcessById throws when no process with that ID runs, so a folder
                        ' whose process has ended falls into the Catch and is deleted, while one
                        ' whose process still runs is kept.
                        Process.GetProcessById(aProcessID).Dispose()
                    Else
                        Throw New ApplicationException("Missing ProcessID-File")
                    End If
                Catch ex As Exception
                    Try
                        aDirectory.Delete(True)
                    Catch ex1 As Exception
                    End Try
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the extension's user registry key. Only the culture entry, named sCulture or Language
    ''' in any case, takes effect; an empty value keeps the current culture, Build is skipped
    ''' silently and other names are only logged.
    ''' </summary>
    Private Sub LoadSettings()

        Dim ValueList() As String = {}
        Dim aKey As RegistryKey
        Dim ValueName As String
        Dim aValue As Object

        aKey = Registry.CurrentUser.OpenSubKey("Software\GeODin-System\Extension\ArcGeODin")
        If aKey Is Nothing Then
            Log.Warning("LoadSettings:: RegistryKey Software\GeODin-System\Extension\ArcGeODin nicht gefunden!")
            Exit Sub
        Else
            Log.Information("LoadSettings:: RegistryKey Software\GeODin-System\Extension\ArcGeODin wird geladen...")
        End If

        aKey.GetValueNames()

        Try
        For Each ValueName In aKey.GetValueNames
            aValue = aKey.GetValue(ValueName)
            Select Case ValueName.ToUpper
                Case "sCulture".ToUpper, "Language".ToUpper
                    Log.Information("LoadSettings:: RegistryKey " & ValueName & " = " & CType(aValue, String))
                    If Not (CType(aValue, String) = "") Then
                        _CurrentCulture = New CultureInfo(CType(aValue, String))
                    End If
                Case "Build".ToUpper
                Case Else
                    Log.Information("LoadSettings:: RegistryKey " & ValueName & " wird ignoriert!")
            End Select
        Next
        Finally
        ' The key is closed even when a value cannot be read or converted.
        aKey.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Stores the two-letter language of the current culture and a fixed time-out of 100 in the
    ''' user key, creating the key when missing. Errors are swallowed, so a failed write changes
    ''' nothing visible to the caller.
    ''' </summary>
    Private Sub SaveSettings()

        Dim ValueList() As String = {}
        Dim aKey As RegistryKey
        Try
            aKey = Registry.CurrentUser.OpenSubKey("Software\GeODin-System\Extension\ArcGeODin", True)
            If aKey Is Nothing Then
                Log.Information("SaveSettings:: RegistryKey Software\GeODin-System\Extension\ArcGeODin wird erstellt!")
                aKey = Registry.CurrentUser.CreateSubKey("Software\GeODin-System\Extension\ArcGeODin")
            End If
            aKey.SetValue("Language", _CurrentCulture.TwoLetterISOLanguageName)
            aKey.SetValue("TimeOut", 100)
        Catch ex As Exception
        Finally
            If aKey IsNot Nothing Then
                aKey.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Marks the ArcMap document modified; requires Startup to have set the dirty interface.
    ''' </summary>
    Public Sub SetDirty()
        _DocDirty2.SetDirty()
    End Sub

#End Region

#Region "Lookup mittels Resource Manager"
    ''' <summary>
    ''' Plain lookup without formatting; returns what the resource manager gives for the current
    ''' culture.
    ''' </summary>
    Public Function GetResTerm(ByRef Name As String) As String
        Return (_ResourceManager.GetString(Name, _CurrentCulture))
    End Function

    ''' <summary>
    ''' Formats a resource text with {0} as a line break and the parameters from {1} on.
    ''' Placeholders up to {12} without a parameter are filled with their own text, so they stay
    ''' visible: with one parameter A, {1} becomes A and {5} stays {5}. An unknown name yields the
    ''' name between exclamation marks.
    ''' </summary>
    Public Function GetResTerm(ByVal Name As String, ByVal ParamArray Params() As String) As String
        Dim aMsg As String = _ResourceManager.GetString(Name, _CurrentCulture)
        If String.IsNullOrEmpty(aMsg) Then
            aMsg = "!!! " & Name & " !!!"
        Else
            Dim aParams As New List(Of String)
            aParams.Add(vbCrLf)
            aParams.AddRange(Params)
            For i As Integer = aParams.Count To 12
                aParams.Add("{" & i.ToString & "}")
            Next
            aMsg = String.Format(aMsg, aParams.ToArray)
        End If
        Return aMsg
    End Function

    Public Function GetResTerm(ByVal ExcVal As ExcCode, ByVal ParamArray Params() As String) As String
        Dim aTag As String
        Select Case ExcVal
            ' Zero has no text. Other codes map to the resource key "exc_" plus the code
            ' name.
            Case ExcCode.Zero
                Return ""
            Case Else
                aTag = "exc_" & ExcVal.ToString
                Return (GetResTerm(aTag, Params))
        End Select
    End Function

    ''' <summary>
    ''' Fills the dialog title template with Wert if given, otherwise with the localized term for
    ''' Name.
    ''' </summary>
    Public Function GetResTitle(Optional ByRef Name As String = "", Optional ByVal Wert As String = "") As String
        Dim aTag As String = "dlgTitle_Template"
        Return (String.Format(GetResTerm(aTag), IIf(Wert <> "", Wert, GetResTerm(Name))))
    End Function

    ''' <summary>
    ''' Same title template as GetResTitle, filled with the clicked menu item's text, or with
    ''' question marks for any other sender.
    ''' </summary>
    Public Function getResCaption(ByRef sender As Object) As Object
        Dim aItemText As String
        Dim aTag As String
        Dim aTitle As String

        If TypeOf sender Is ToolStripMenuItem Then
            aItemText = CType(sender, ToolStripMenuItem).Text
        Else
            aItemText = "???"
        End If

        aTag = "dlgTitle_Template"
        aTitle = GetResTerm(aTag)
        aTitle = String.Format(aTitle, aItemText)

        getResCaption = aTitle
    End Function

    Public Function GetResHelp() As String
        Dim aTag As String

        Dim aFileInfo As FileInfo
        Dim aDir As String
        aFileInfo = New FileInfo(Assembly.GetExecutingAssembly().Location)
        aDir = aFileInfo.DirectoryName
        ' The help file is resolved from the nearest folder named bin above the assembly, or from
        ' the assembly's own folder if there is none. The comparison ignores case.
        While aDir IsNot Nothing AndAlso Not (Path.GetFileName(aDir).ToLower = "bin".ToLower)
            aDir = Path.GetDirectoryName(aDir)
        End While
        If aDir Is Nothing Then
            aDir = aFileInfo.DirectoryName
        End If

        aTag = "sysHelpFile"
        ' The help file name is itself a resource, so each language can point to its own help
        ' file.
        Return Path.GetFullPath(Path.Combine(aDir, GetResTerm(aTag)))
    End Function
#End Region

#Region "GeODinObject"

#Region "Handling des Workspaces Workspace"

    ''' <summary>
    ''' Public access to the workspace, opening it on first use; unlike the Workspace property it
    ''' adds no catch of its own, relying on OpenWorkspace to log failures.
    ''' </summary>
    Public Function GetWorkspace() As ESRI.ArcGIS.Geodatabase.IWorkspace
        If _aoWorkspace Is Nothing Then
            OpenWorkspace()
        End If
        Return (_aoWorkspace)
    End Function

    ''' <summary>
    ''' Does nothing if a workspace is already open, so callers close it first to switch. After
    ''' opening, the path is replaced by the workspace's real path, which is what makes the scratch
    ''' case usable; failures are logged.
    ''' </summary>
    Private Sub OpenWorkspace()
        If _aoWorkspace Is Nothing Then
            Try
                Dim aFact As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory2
                Dim aTemp As ESRI.ArcGIS.Geodatabase.IScratchWorkspaceFactory2

                Select Case _aoWorkspaceType
                    Case EnumWorkspaceType.FileGDB
                        Dim aFolder = Path.GetDirectoryName(_aoWorkspacePath)
                        Dim aGeoDatabase = Path.GetFileName(_aoWorkspacePath)
                        aFact = CType(CreateObject("esriDataSourcesGDB.FileGDBWorkspaceFactory"), ESRI.ArcGIS.Geodatabase.IWorkspaceFactory2)
                        ' Opens an existing file geodatabase; the path must already point to one.
                        _aoWorkspace = aFact.OpenFromFile(_aoWorkspacePath, 0)
                    Case EnumWorkspaceType.ScratchGDB
                        aTemp = CType(CType(CreateObject("esriDataSourcesGDB.FileGDBScratchWorkspaceFactory"), _
                           ESRI.ArcGIS.DataSourcesGDB.FileGDBScratchWorkspaceFactory), ESRI.ArcGIS.Geodatabase.IScratchWorkspaceFactory2)
                        ' A new scratch geodatabase is created each time this branch runs.
                        _aoWorkspace = aTemp.CreateNewScratchWorkspace
                    Case Else
                End Select

                _aoWorkspacePath = _aoWorkspace.PathName
                Log.Information(String.Format("Using Workspace  {0}", _aoWorkspacePath))

            Catch eAnyPanic As Exception
                Log.Critical("GeODinExtension.Workspace", _
                             String.Format("{0,-15} {1}", "Fehlermeldung:", eAnyPanic.Message), _
                             String.Format("{0,-15} {1}", "Fehlerort:", eAnyPanic.StackTrace))
            End Try
        Else
            Log.Information("GeODinExtension.OpenWorkspace:: Workspace existiert bereits/ist bereits geöffnet")
        End If
    End Sub

    ''' <summary>
    ''' Only drops the reference held here; the files of the old workspace are not touched.
    ''' </summary>
    Private Sub CloseWorkspace()
        _aoWorkspace = Nothing
    End Sub

    ''' <summary>
    ''' Used when the workspace type or path changes: once the new workspace is open, the databases
    ''' move their feature classes into it, and query update errors are shown right here.
    ''' </summary>
    Private Sub ReplaceWorkspace()

        CloseWorkspace()
        OpenWorkspace()

        Try
            Databases.ReplaceFClasses()
        Catch eAnyPanic As GoQueryUpdateException
            MsgBox(eAnyPanic.Message, 48 + 16384, gGeODin.GetResTitle("dlgTitel_Qry_GeomError"))
        End Try
    End Sub

    ''' <summary>
    ''' Calls IsDirty, starts a new document without template selection and then opens the last
    ''' template entry again.
    ''' </summary>
    Private Sub ReopenDocument(Optional ByVal aGeODinRoot As String = Nothing)

        Dim App As ESRI.ArcGIS.Framework.IApplication = GetApplication()
        Dim aTemplate As String = App.Templates(App.Templates.Count - 1)

        IsDirty()
        App.NewDocument(False, Nothing)
        App.OpenDocument(aTemplate)

    End Sub
#End Region

#Region "Datenbanken Initialisieren"

    ''' <summary>
    ''' Removes databases that are not in use and those that can be dropped, hands each remaining
    ''' one to Overload with the same-named entry of aOldDatabases or Nothing, adds what is left of
    ''' that collection, then opens the automatic ones and refreshes the dock window tree if it
    ''' exists.
    ''' </summary>
    Private Function InitializeDatabases(Optional ByVal aGeODinRoot As String = Nothing) As Integer

        Dim aOldDatabases As New GeODinDatabase.Collection
        Dim aNewDatabase As GeODinDatabase

        For Each aOldDatabase As GeODinDatabase In Databases.FindAll(Function(ByVal db) Not ((db.State And GeODinDatabase.EnumState.DbsUsed) = GeODinDatabase.EnumState.DbsUsed))
            Databases.Remove(aOldDatabase)
        Next
        For Each aOldDatabase As GeODinDatabase In Databases.FindAll(Function(ByVal db) db.CanDrop)
            Databases.Remove(aOldDatabase)
        Next

        For Each aOldDatabase As GeODinDatabase In Databases
            aNewDatabase = aOldDatabases.Find(Function(db) db.Name = aOldDatabase.Name)
            aOldDatabase.Overload(aNewDatabase)
            If aNewDatabase IsNot Nothing Then
                aOldDatabases.Remove(aNewDatabase)
            End If
        Next
        For Each aNewDatabase In aOldDatabases
            Databases.Add(aNewDatabase)
        Next
        Databases.AutoOpen()

        '==> Status aktualisieren
        If DockWin IsNot Nothing Then
            gGeODin.DockWin.TVwDatabases_Refresh(1)
        End If

    End Function

#End Region

#Region "Methoden der ArcMapview"

    ''' <summary>
    ''' Returns the active view only when it is a map, so in a layout view callers get Nothing.
    ''' </summary>
    Friend Function GetMapView() As IActiveView
        Dim aMapView As IActiveView = CType(Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).ActivatedView
        If TypeOf (aMapView) IsNot IMap Then
            aMapView = Nothing
        End If
        Return aMapView
    End Function

    ''' <summary>
    ''' Returns the map scale, -1 when the map cannot report it and -2 when the active view is not a
    ''' map, so callers can tell these cases from a real scale.
    ''' </summary>
    Friend Function GetMapScale() As Double
        Dim aMapView As IActiveView = CType(Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).ActivatedView
        If TypeOf (aMapView) Is IMap Then
            Try
                Return CType(aMapView, IMap).MapScale
            Catch ex As Exception
                Return -1.0
            End Try
        End If
        Return -2.0
    End Function

    ''' <summary>
    ''' Returns the map to query within, or Nothing when there is none or it is zoomed out too far.
    ''' With QryMinScale 10000, a map at 1:25000 is refused with a warning and one at 1:5000 is
    ''' returned; a limit of zero or less disables the check.
    ''' </summary>
    Friend Function GetQueryExtentMap(Optional ByVal aMessagesEnabled As Boolean = True) As IMap
        Dim aSettings As GeODinXtn.ocSettings = GeODinXtn.ocSettings.GetSelf
        Dim aQueryExtentMap As IMap = CType(GetMapView(), IMap)

        If aQueryExtentMap Is Nothing Then
            Return Nothing
        End If
        If aSettings.QryMinScale <= 0 Then
            Return aQueryExtentMap
        End If

        Try
            Dim aTemp = aQueryExtentMap.MapScale
            If aSettings.QryMinScale < aQueryExtentMap.MapScale Then
                If aMessagesEnabled Then
                    MsgBox("MapScale greater then QueryMinScale" & vbCrLf &
                           CType(aQueryExtentMap.MapScale, String) & " (MapScale) > (QueryMinScale) " & CType(aSettings.QryMinScale, String) _
                           , MsgBoxStyle.Exclamation, "GeODin")
                End If
                Return Nothing
            End If
        Catch ex As Exception
            If aMessagesEnabled Then
                MsgBox("MapScale is not available" & vbCrLf &
                    " (QueryMinScale is 1 : " & CType(aSettings.QryMinScale, String) & ")" _
                   , MsgBoxStyle.Exclamation, "GeODin")
            End If
            Return Nothing
        End Try

        Return aQueryExtentMap
    End Function

#End Region

#Region "Public Events"
    ''' <summary>
    ''' On close of an enabled document, the query feature classes are dropped and a fresh scratch
    ''' workspace is opened, so the next document starts from the default type unless its stream
    ''' sets another.
    ''' </summary>
    Private Sub OnCloseDoc()
        If State = esriExtensionState.esriESEnabled Then

            Databases.FClassesDrop()
            CloseWorkspace()
            _aoWorkspaceType = EnumWorkspaceType.ScratchGDB
            OpenWorkspace()
            ' Lets pending window messages run so the interface catches up before the handler
            ' returns.
            System.Windows.Forms.Application.DoEvents()

        End If
    End Sub

    ''' <summary>
    ''' Customizations wait for application initialization, since LoadCustomizations checks that
    ''' state.
    ''' </summary>
    Private Sub OnInitialized()
        LoadCustomizations()
    End Sub

    ''' <summary>
    ''' Finishes a document after Load: only when enabled and in the loaded state, it opens the
    ''' workspace from the loaded settings, rebuilds the database list, repairs layer references,
    ''' reconnects GeODin if needed and validates queries. Validation errors are held until
    ''' customizations are loaded and then shown.
    ''' </summary>
    Private Sub OnOpenDoc()

        Dim aPanic As GoQueryUpdateException = Nothing
        Dim gdnhWnd As IntPtr

        _OpenDoc = True
        If State = esriExtensionState.esriESEnabled Then
            If _DocState = goxtnDocState.goxtnDSLoaded Then
                XtnBase.State.Activate("Veltavel_GeODinXtn_OnOpenDocument")

                _DocState = goxtnDocState.goxtnDSOnOpen
                CloseWorkspace()
                OpenWorkspace()
                gGeODin.InitializeDatabases()
                telvirixCommon.SetMouseCursor(Nothing)

                ' Layers whose database is not in the list lose their layer extension; the others
                ' are kept and have their data source cleared.
                For Each aMapLyr In GeODinQuery.MapLyrReference.Collection
                    If _Databases.FindDatabase(aMapLyr.DB_ID) Is Nothing Then
                        aMapLyr.RemoveLayerExtension()
                    Else
                        aMapLyr.SetDataSource(Nothing)
                    End If
                Next

                ' Zero means there is no window to restore when no connection was attempted.
                gdnhWnd = IntPtr.Zero
                If gGeODin.Databases.ExistsComQryWithFClass Then
                    ' The active window is remembered because connecting brings GeODin to the
                    ' front; it is restored after validation.
                    gdnhWnd = GeODinClass.GetForegroundWindow()
                    ' A result of zero means the connection succeeded; only then are the databases
                    ' told of the new connection state.
                    If gGeODin.App.TryConnect() = 0 Then
                        GeODinClass.GeODinToTop()
                        gGeODin.Databases.OnGeODinCnnToggeld(gGeODin.App.ComState)
                    End If
                End If

                Try
                    gGeODin.Databases.Validate()
                Catch eAnyPanic As GoQueryUpdateException
                    aPanic = eAnyPanic
                End Try
                GeODinClass.SetForegroundWindow(gdnhWnd)

                ' Any other path leaves the state as it was, so a second call does nothing until
                ' Load runs again.
                _DocState = goxtnDocState.goxtbDSOpened
                If DockWin IsNot Nothing Then
                    gGeODin.DockWin.TVwDatabases_Refresh(1)
                End If
            End If
        End If

        _OpenDoc = False
        LoadCustomizations()

        If aPanic IsNot Nothing Then
            MsgBox(aPanic.Message.Trim, 48 + 16384, gGeODin.GetResTitle("dlgTitel_Qry_GeomError"))
        End If

    End Sub

    Private Sub OnNewDoc()
        LoadCustomizations()
    End Sub

    ''' <summary>
    ''' Always returns False, so closing is never cancelled here.
    ''' </summary>
    Private Function OnBeforeCloseDoc() As Boolean
        Dim aCancel As Boolean = False
        Return aCancel
    End Function

    ''' <summary>
    ''' Needs _DocEvents and _aoApplication, so it may only run after Startup has assigned them.
    ''' </summary>
    Private Sub SinkEvents()
        AddHandler _DocEvents.OpenDocument, AddressOf OnOpenDoc
        AddHandler _DocEvents.NewDocument, AddressOf OnNewDoc
        AddHandler _DocEvents.CloseDocument, AddressOf OnCloseDoc
        AddHandler _DocEvents.BeforeCloseDocument, AddressOf OnBeforeCloseDoc
        AddHandler CType(_aoApplication, ESRI.ArcGIS.Framework.IApplicationStatusEvents_Event).Initialized, AddressOf OnInitialized
    End Sub

#End Region

    ''' <summary>
    ''' Only logs the map name and draw phase; it casts the view to a map, so it expects map views.
    ''' </summary>
    Public Shared Sub OnViewRefreshed(aView As IActiveView, aPhase As esriViewDrawPhase, aData As Object, aEnvelope As ESRI.ArcGIS.Geometry.IEnvelope)
        Dim aMap As IMap = CType(aView, IMap)
        gGeODin.Log.Information("Running GeODinExtension.OnViewRefreshed()...", aMap.Name, aPhase.ToString)
    End Sub

    ''' <summary>
    ''' Logs the added item together with the running handler's name.
    ''' </summary>
    Public Shared Sub OnItemAdded(aItem As Object)
        gGeODin.Log.Information("Running GeODinExtension.OnItemAdded()...", aItem.ToString)
        Dim aMapDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(gGeODin.Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        Dim apMap As IMap = aMapDocument.FocusMap
    End Sub

    ''' <summary>
    ''' Adds the layer context menu and syncs the commands, but only once the application is
    ''' initialized and the extension enabled; it is called on initialization and on new and opened
    ''' documents.
    ''' </summary>
    Private Sub LoadCustomizations()
        If _AppStatus.Initialized AndAlso State = esriExtensionState.esriESEnabled Then
            mnuXtnLayer.AddToLayerContextMenu(_aoApplication)
            GeODinCommandApp.Sync()
        End If
    End Sub

    ''' <summary>
    ''' Called when the extension is disabled, removing the layer context menu again.
    ''' </summary>
    Private Sub UnloadCustomizations()
        mnuXtnLayer.RemoveFromLayerContextMenu(_aoApplication)
    End Sub

#Region " IExtension/_GeODinExtension"

    Public ReadOnly Property Name As String Implements IExtension.Name
        Get
            Return "GeODinExtension"
        End Get
    End Property

    ''' <summary>
    ''' Order: user settings are saved and the GeODin object released first, then the session temp
    ''' folder and stale sibling folders are removed, references to ArcMap dropped, and XtnClass
    ''' shut down last.
    ''' </summary>
    Public Sub Shutdown() Implements IExtension.Shutdown
        GeODinXtn.ocSettings.SaveUserFile()
        GeODinObject.ReleaseGeODinObject()

        CleanTempPath()

        _DocEvents = Nothing
        _aoApplication = Nothing

        XtnClass.Shutdown()
    End Sub

    ''' <summary>
    ''' Acts only when started by ArcMap: it takes the GeODin folder and language from user
    ''' settings, keeps the application, status and document interfaces, creates the property set
    ''' that Load and Save persist, wires events and creates the database collection.
    ''' </summary>
    Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup

        XtnClass.Startup()
        NLog.Info("GeODinXtn Startup")
        ' repräsentiert die Welt vor Microsoft.Win32.Registry
        Dim PropSet As GeODinXtn.ocSettings = GeODinXtn.ocSettings.GetSelf()

        Log.Information("Extension startup")

        ' Bearbeite übergebene Parameter
        If TypeOf initializationData Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then

            INI.GeODinAFolder = PropSet.XtnGeODinAF

            _aoApplication = CType(initializationData, ESRI.ArcGIS.Framework.IApplication)
            _AppStatus = TryCast(_aoApplication, ESRI.ArcGIS.Framework.IApplicationStatus)
            _DocEvents = CType(_aoApplication.Document, ESRI.ArcGIS.ArcMapUI.MxDocument)
            _DocDirty2 = CType(_aoApplication.Document, ESRI.ArcGIS.Framework.IDocumentDirty2)

            ' The property set carries the version and the count of used databases; its own stream
            ' interface reads and writes it, and Load, Save and GetSizeMax delegate to that
            ' interface.
            _PropSet = New ESRI.ArcGIS.esriSystem.PropertySetClass
            _PropSet.SetProperty("Version", GeODinXtn.ocSettings.AppVersion)
            _PropSet.SetProperty("DBsUsed", 0)
            _Persist = CType(_PropSet, ESRI.ArcGIS.esriSystem.IPersistStream)

            ' Events are wired only now, after the document interfaces they need are set.
            SinkEvents()

            _Databases = New GeODinDatabase.Collection
            _Databases.AutoOpen()
            _CurrentCulture = New CultureInfo(PropSet.XtnLanguage)

            GeODinFrmProperty.GetDockableWindow(_aoApplication)
            ' The GeODin object is created last; Load and the Settings grid use it later.
            App = New GeODinObject

        End If
    End Sub

#End Region


#Region "Properties"

    Public ReadOnly Property Description As String Implements IExtensionConfig.Description
        Get
            Return (String.Format("" & GetLicenceInfo() & "{0}{0}" _
            & "Copyright ©2012-2018 Northwind Geodata Ltd{0}{0}" _
            & "Provides tools for access to GeODin database and{0}functions of GeODin", vbCrLf, My.Application.Info.Version.ToString))
        End Get
    End Property

    Public ReadOnly Property ProductName As String Implements IExtensionConfig.ProductName
        Get
            Return ("GeODin Extension")
        End Get
    End Property

    ''' <summary>
    ''' Enabling throws a COM error while unavailable; a successful enable runs OnOpenDoc, so a
    ''' document loaded while disabled is finished now. Disabling removes the customizations.
    ''' </summary>
    Public Property State As ESRI.ArcGIS.esriSystem.esriExtensionState Implements ESRI.ArcGIS.esriSystem.IExtensionConfig.State
        Get
            Return (_EnableState)

        End Get
        Set(ByVal value As ESRI.ArcGIS.esriSystem.esriExtensionState)
            ' Skipped only when the current state is nonzero and equal to the requested one; every
            ' other request is processed again.
            If Not (CBool(Me._EnableState) And (value = Me._EnableState)) Then
                Select Case value

                    ' enable extension
                    Case esriExtensionState.esriESEnabled
                        ' Cannot enable extension 
                        If (Me._EnableState = esriExtensionState.esriESUnavailable) Then Throw New COMException("Cannot enable extension")
                        ' check for another instance that is enabled
                        Me._EnableState = Me.StateCheck(True)
                        ' have just enabled the extension
                        If (Me._EnableState = esriExtensionState.esriESEnabled) Then
                            OnOpenDoc()
                        End If

                    Case esriExtensionState.esriESDisabled

                        ' check for another instance that is disabled
                        Dim aStatus As esriExtensionState = Me.StateCheck(False)

                        ' ensure that this extension is disabled
                        If (Not (Me._EnableState = aStatus)) Then Me._EnableState = aStatus

                        ' perform whatever cleanup you need here, or defer until uninitalize if you need CoreHost
                        If (Not (Me._EnableState = esriExtensionState.esriESEnabled)) Then
                            UnloadCustomizations()
                        End If

                End Select
            End If

        End Set
    End Property

    ''' <summary>
    ''' Always returns the requested state: enabled for True, disabled for False.
    ''' </summary>
    Private Function StateCheck(ByVal requestEnable As Boolean) As esriExtensionState
        ' get from another running instance of this extension if there is one
        Dim enableState As esriExtensionState
        If requestEnable Then
            enableState = esriExtensionState.esriESEnabled
        Else
            enableState = esriExtensionState.esriESDisabled
        End If
        Return enableState

    End Function

#End Region

#Region "IPersitsStream"

    ''' <summary>
    ''' Current extension state, read and written through the State property.
    ''' </summary>
    Private _EnableState As ESRI.ArcGIS.esriSystem.esriExtensionState

    Private _Persist As ESRI.ArcGIS.esriSystem.IPersistStream

    Dim _PropSet As IPropertySet

    ''' <summary>
    ''' Reports the maximum size the property set's stream interface gives.
    ''' </summary>
    Public Sub GetSizeMax(ByRef pcbSize As esriSystem._ULARGE_INTEGER) Implements esriSystem.IPersistStream.GetSizeMax

        _Persist.GetSizeMax(pcbSize)

    End Sub

    ''' <summary>
    ''' Both class-ID methods give the GUID of this ComClass, the same one RegisterFunction
    ''' registers.
    ''' </summary>
    Public Sub GetClassID(ByRef pClassID As System.Guid) Implements esriSystem.IPersistStream.GetClassID
        pClassID = Me.GetType.GUID
    End Sub

    Public Sub GetClassID1(ByRef pClassID As System.Guid) Implements esriSystem.IPersist.GetClassID
        pClassID = Me.GetType.GUID
    End Sub

    ''' <summary>
    ''' Reads in the order Save wrote: first the property set, then exactly DBsUsed databases from
    ''' the same stream. All databases are dropped first so none from the previous document remains.
    ''' Each key is read in its own Try, so one bad entry skips only that setting. Requires Startup
    ''' to have created the property set and the collection.
    ''' </summary>
    Public Sub Load(pstm As ESRI.ArcGIS.esriSystem.IStream) Implements esriSystem.IPersistStream.Load

        Dim value As Object = Nothing
        Dim aValues As Object = Nothing

        _OpenDoc = True
        _DocState = goxtnDocState.goxtnDSOnLoad

        _Databases.DropAll()

        _Persist.Load(pstm)

        _PropSet.GetAllProperties(value, aValues)

        Dim Keys() As String = CType(value, String())
        Dim Values() As Object = CType(aValues, Object())

        Dim aPath As String
        Dim aDBsLoad As Integer

        For i As Integer = 0 To Keys.Length - 1
            Try
                Select Case Keys(i)
                    Case "WSType"
                        ' Only the type is set here; the workspace itself is opened later in
                        ' OnOpenDoc.
                        _aoWorkspaceType = CType(_PropSet.GetProperty("WSType"), EnumWorkspaceType)

                    Case "WSName"
                        ' mxd relativ
                        aPath = CStr(_PropSet.GetProperty("WSName"))
                        ' A path saved relative to the document is made absolute against the
                        ' document's folder.
                        _aoWorkspacePath = CreateAbsolutePath(aPath)

                    Case "RootDir"
                        aPath = CStr(_PropSet.GetProperty("RootDir"))
                        INI.GeODinAFolder = CreateAbsolutePath(aPath)
                        ' The GeODin object is reset so it picks up the changed configuration.
                        App.ComObjectReset(INI.GeODinIniAltered)

                    Case "DBsUsed"
                        aDBsLoad = CInt(_PropSet.GetProperty("DBsUsed"))
                End Select

            Catch ex As Exception
            End Try
        Next

        ' If DBsUsed is missing, the count stays zero and no database is read from the stream.
        For i As Integer = 1 To aDBsLoad
            _Databases.Add(GeODinDatabase.Load(pstm))
        Next

        _DocState = goxtnDocState.goxtnDSLoaded

    End Sub

    ''' <summary>
    ''' Delegates to the property set's stream interface.
    ''' </summary>
    Public Sub IsDirty() Implements esriSystem.IPersistStream.IsDirty
        _Persist.IsDirty()
    End Sub

    ''' <summary>
    ''' Writes the property set, then each used database in collection order, so Load finds the
    ''' count first and the databases right after it. Paths are stored relative to the document when
    ''' the document uses relative paths.
    ''' </summary>
    Public Sub Save(pstm As ESRI.ArcGIS.esriSystem.IStream, fClearDirty As Integer) Implements esriSystem.IPersistStream.Save

        ' relative path or absolute path
        _PropSet.SetProperty("DBsUsed", _Databases.CountUsed)

        ' Stored as the enum value; Load casts it back to the workspace type.
        _PropSet.SetProperty("WSType", _aoWorkspaceType)
        ' Passing the path as its own fallback keeps it absolute when it cannot be made relative,
        ' for example when it no longer exists.
        _PropSet.SetProperty("WSName", CreateRelativePath(_aoWorkspacePath, _aoWorkspacePath))
        _PropSet.SetProperty("RootDir", CreateRelativePath(INI.GeODinAFolder, INI.GeODinAFolder))
        _Persist.Save(pstm, fClearDirty)

        For Each aDatabase As GeODinDatabase In _Databases
            If (aDatabase.State And GeODinDatabase.EnumState.DbsUsed) = GeODinDatabase.EnumState.DbsUsed Then
                aDatabase.Save(pstm, fClearDirty)
            End If
        Next

    End Sub

#End Region

#Region "_aoWorkspaceType, _aoWorkspacePath"

    ''' <summary>
    ''' Type and path are persisted with the document; the workspace object is reopened from them.
    ''' </summary>
    Private _aoWorkspaceType As EnumWorkspaceType
    Private _aoWorkspacePath As String = ""
    Private _aoWorkspace As IWorkspace

    ''' <summary>
    ''' Returns the path relative to the document folder when the document uses relative paths,
    ''' otherwise the path without a trailing separator. GetAttr throws for a path that does not
    ''' exist, so such a path, like any other failure, returns aExceptionPath instead.
    ''' </summary>
    Private Function CreateRelativePath(ByVal aPath As String, _
                                        Optional ByVal aExceptionPath As String = Nothing) As String
        Dim aTempPath = aPath
        Try
            Dim aMx = GetAttr(aPath)
            aTempPath = aPath.TrimEnd(Path.DirectorySeparatorChar)
            Dim aDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = TryCast(Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            Dim aRelative As Boolean = aDoc.RelativePaths
            Dim aTemplate As String = Application.Templates(Application.Templates.Count - 1)

            ' The folder of the last template entry serves as the base for relative paths.
            aTemplate = Path.GetDirectoryName(aTemplate)
            If aRelative And Not String.IsNullOrEmpty(aPath) Then
                aTempPath = WinFunction.GetRelativePath(aTemplate, aTempPath, aTempPath)
            End If

        Catch ex As Exception
            aTempPath = aExceptionPath
        End Try

        Return aTempPath
    End Function

    ''' <summary>
    ''' Resolves a path against the document folder by making it the current directory for
    ''' GetFullPath. With that folder C:\Maps\Proj, ..\data\ws.gdb becomes C:\Maps\data\ws.gdb;
    ''' absolute paths come back unchanged. Empty paths and failures return the input.
    ''' </summary>
    Private Function CreateAbsolutePath(ByVal aPath As String) As String

        Dim aAbsolute As String = Nothing
        Dim aCurrentPath As String = Environment.CurrentDirectory
        Dim aTemplate As String

        Try
            If String.IsNullOrEmpty(aPath) Then
                Throw New ArgumentNullException(NameOf(aPath))
            End If
            aTemplate = Application.Templates(Application.Templates.Count - 1)
            Environment.CurrentDirectory = Path.GetDirectoryName(aTemplate)
            aAbsolute = Path.GetFullPath(aPath)

        Catch ex As Exception
            aAbsolute = aPath
        End Try

        ' Outside the Try, so the process's current directory is restored even when resolving
        ' fails.
        Environment.CurrentDirectory = aCurrentPath

        Return aAbsolute
    End Function


#End Region

#Region "Properties"

    ''' <summary>
    ''' The extension node belongs to no project, hence the empty ID.
    ''' </summary>
    Public ReadOnly Property PrjID As String Implements IGeODinTreeNode.PrjID
        Get
            Return ""
        End Get
    End Property

#End Region

#End Region

#Region "IGeODinTreeNode"

    ''' <summary>
    ''' The same localized text serves as both the label and the sort key of the tree node.
    ''' </summary>
    Public ReadOnly Property Label As String Implements IGeODinTreeNode.Label, IGeODinTreeNode.LabelOrder
        Get
            Return gGeODin.GetResTerm("dbsTNodeAdd")
        End Get
    End Property

    Public ReadOnly Property Database As GeODinDatabase Implements IGeODinTreeNode.Database
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property QrySubTrees As System.Collections.Generic.IList(Of GeODinQuery.EnumDesc) Implements IGeODinTreeNode.QrySubTrees
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' A new Settings object is created for each showing, so the grid always starts from a fresh
    ''' snapshot.
    ''' </summary>
    Public Sub ShowFrmProperty() Implements IGeODinTreeNode.ShowFrmProperty
        gGeODin.FrmProp.ShowPropSet(New Settings(gGeODin))
    End Sub

    Public Sub OnAppSelectLocation() Implements IGeODinTreeNode.OnAppSelectLocation
    End Sub

    ''' <summary>
    ''' Builds the databases root node with an add-database child; images are list indexes 7 and 6,
    ''' and the context menus come from the dock window, which must already exist.
    ''' </summary>
    Public Function GetNode() As TreeNode Implements IGeODinTreeNode.GetNode
        Dim aImgIndDrametix As Integer = 7
        Dim aImgIndKorb As Integer = 6

        Dim aNodeDBsROOT As New TreeNode(Label, aImgIndDrametix, aImgIndDrametix)
        aNodeDBsROOT.Name = "dbsTNodeAdd"
        aNodeDBsROOT.Tag = ImgGeODin_16.DatabaseAdd
        aNodeDBsROOT.ContextMenuStrip = gGeODin.DockWin.ConMenDatabaseAdd

        Dim aVwDbs As New TreeNode(gGeODin.GetResTerm("dbsTNodeRoot"), aImgIndKorb, aImgIndKorb) With _
            {.Name = "dbsTNodeRoot", _
             .Tag = ImgGeODin_16.Databases, _
             .ContextMenuStrip = gGeODin.DockWin.ConMenDatabaseRoot}
        aVwDbs.Nodes.Add(aNodeDBsROOT)

        Return aVwDbs
    End Function

    ''' <summary>
    ''' Always returns zero; expanding this node loads nothing.
    ''' </summary>
    Public Function OnExpand(ByRef Node As System.Windows.Forms.TreeNode) As Integer Implements IGeODinTreeNode.OnBeforeExpand
        Return 0
    End Function

    Public Sub OnClick(ByRef Node As System.Windows.Forms.TreeNode) Implements IGeODinTreeNode.OnClick
    End Sub

    Public Sub OnDoubleClick(ByRef Node As System.Windows.Forms.TreeNode) Implements IGeODinTreeNode.OnDoubleClick
    End Sub

#End Region

    Private Declare Function GetWindowRect Lib "user32" (ByVal hWnd As IntPtr, ByRef lWndRect As Rectangle) As Integer

    Public Function GetActiveViewRectangle() As Rectangle

        Dim aRect As Rectangle

        ' The view's screen rectangle from WinForms (user32 GetWindowRect is not there under Mono); no view leaves it empty.
        Dim aView = Control.FromHandle(CType(CType(_aoApplication.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).ActiveView.ScreenDisplay.hWnd, IntPtr))
        If aView IsNot Nothing Then aRect = aView.RectangleToScreen(aView.ClientRectangle)
        Return aRect

    End Function


End Class
