' Stands in for ArcMap's application, document and map objects (esriFramework.Application and
' AppRef, esriArcMapUI.MxDocument, esriCarto.Map and its screen display): plain in-memory state
' behind the members the extension calls.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

''' <summary>The running ArcMap. All state is shared, so every instance (each AppRef) is the same
''' application.</summary>
Public Class HostApplication
    Implements IApplication, IMxApplication2, IApplicationStatus, IApplicationStatusEvents_Event, IDockableWindowManager

    Friend Shared Current As HostApplication
    Friend Shared Doc As HostDocument
    Friend Shared Bars As HostCommandBars
    Friend Shared Window As MainForm
    Friend Shared ExtensionAssembly As Assembly
    Friend Shared Extensions As New List(Of Object)
    Friend Shared DockWindows As New Dictionary(Of Guid, HostDockableWindow)
    Friend Shared Tool As ICommandItem
    Friend Shared IsInitialized As Boolean
    Private Shared ReadOnly s_selection As New HostSelectionEnvironment()

    ''' <summary>The GUID of ArcMap's own table of contents window.</summary>
    Friend Shared ReadOnly TocWindowID As New Guid("368131A0-F15F-11D3-A67E-0008C7DF97B9")

    ''' <summary>The string in a UID, or the identifier itself when it is a string.</summary>
    Friend Shared Function IdOf(identifier As Object) As String
        If TypeOf identifier Is IUID Then Return CStr(CType(identifier, IUID).Value)
        Return CStr(identifier)
    End Function

    Public ReadOnly Property Document As IDocument Implements IApplication.Document
        Get
            Return Doc
        End Get
    End Property

    Public ReadOnly Property Templates As ITemplates Implements IApplication.Templates
        Get
            Return Doc
        End Get
    End Property

    ''' <summary>The tool that gets the map's mouse and keys; the old tool is deactivated.</summary>
    Public Property CurrentTool As ICommandItem Implements IApplication.CurrentTool
        Get
            Return Tool
        End Get
        Set(value As ICommandItem)
            Dim old As ITool = If(Tool Is Nothing, Nothing, TryCast(CType(Tool, HostCommandItem).Command, ITool))
            If old IsNot Nothing Then old.Deactivate()
            Tool = value
        End Set
    End Property

    Public Function FindExtensionByCLSID(extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
        Dim t As Type = ClassRegistry.FindClass(IdOf(extensionCLSID))
        Return CType(Extensions.Find(Function(x) x.GetType() Is t), IExtension)
    End Function

    ''' <summary>
    ''' Always False here, whatever dialog is asked for, whereas ArcMap reports whether that dialog
    ''' is open.
    ''' </summary>
    Public Function IsDialogVisible(dialogID As Integer) As Boolean Implements IApplication.IsDialogVisible
        Return False
    End Function

    ''' <summary>Opens the page setup dialog (the only dialog asked for).</summary>
    Public Function ShowDialog(dialogID As Integer, argument As Object) As Object Implements IApplication.ShowDialog
        ' dialogID and argument are ignored, so every call opens a page setup dialog and returns
        ' whether OK was pressed, whereas ArcMap opens the dialog the ID names.
        Using dialog As New PageSetupDialog()
            dialog.PageSettings = New Drawing.Printing.PageSettings()
            Return dialog.ShowDialog(Window) = DialogResult.OK
        End Using
    End Function

    Public Sub NewDocument(selectTemplate As Boolean, Optional templatePath As Object = Nothing) Implements IApplication.NewDocument
        If IsInitialized Then Doc.Close()
        ' selectTemplate and templatePath are ignored, so the new document always starts from an
        ' empty map with no template.
        Doc.Reset("")
        Doc.RaiseNew()
    End Sub

    ''' <summary>Opens a document file (asks for one when path is empty and the window shows).</summary>
    Public Sub OpenDocument(Optional path As String = "") Implements IApplication.OpenDocument
        If String.IsNullOrEmpty(path) Then
            If Window Is Nothing OrElse Not Window.Visible Then Return
            Using dialog As New OpenFileDialog() With {.Filter = "ArcMap documents (*.mxd)|*.mxd|All files|*.*"}
                If dialog.ShowDialog(Window) <> DialogResult.OK Then Return
                path = dialog.FileName
            End Using
        End If
        If IsInitialized Then Doc.Close()
        Doc.Reset(path)
        Doc.Load(path)
        Doc.RaiseOpen()
    End Sub

    ''' <summary>Saves the document to path (its own path when empty).</summary>
    Public Sub SaveDocument(Optional path As String = "")
        Doc.Save(If(String.IsNullOrEmpty(path), Doc.Path, path))
    End Sub

    Public ReadOnly Property SelectionEnvironment As ISelectionEnvironment Implements IMxApplication.SelectionEnvironment
        Get
            Return s_selection
        End Get
    End Property

    Public ReadOnly Property Initialized As Boolean Implements IApplicationStatus.Initialized
        Get
            Return IsInitialized
        End Get
    End Property

    Public Event ApplicationInitialized As IApplicationStatusEvents_InitializedEventHandler Implements IApplicationStatusEvents_Event.Initialized

    ''' <summary>The start is complete: tells those that listen.</summary>
    Friend Sub RaiseInitialized()
        IsInitialized = True
        RaiseEvent ApplicationInitialized()
    End Sub

    ''' <summary>The window of the class with this GUID or ProgID, created once: the definition's
    ''' OnCreate gets the application, its UserData (else the control of its ChildHWND) is docked
    ''' beside the map.</summary>
    Public Function GetDockableWindow(guid As UID) As IDockableWindow Implements IDockableWindowManager.GetDockableWindow
        Dim id As String = IdOf(guid)
        Dim t As Type = If(ClassRegistry.IsGuid(id) AndAlso New Guid(id) = TocWindowID, Nothing, ClassRegistry.FindClass(id))
        Dim key As Guid = If(t Is Nothing, If(ClassRegistry.IsGuid(id), New Guid(id), Nothing), New Guid(ClassRegistry.ClassIdOf(t)))
        If key = Nothing Then Return Nothing
        Dim dw As HostDockableWindow = Nothing
        If DockWindows.TryGetValue(key, dw) Then Return dw
        If key = TocWindowID Then
            dw = New HostDockableWindow(Nothing, "Table Of Contents", If(Window Is Nothing, Nothing, Window.Toc))
        ElseIf t IsNot Nothing Then
            Dim def As IDockableWindowDef = CType(Activator.CreateInstance(t), IDockableWindowDef)
            def.OnCreate(Me)
            dw = New HostDockableWindow(def, def.Caption, If(TryCast(def.UserData, Control), Control.FromHandle(New IntPtr(def.ChildHWND))))
        Else
            Return Nothing
        End If
        DockWindows(key) = dw
        Return dw
    End Function
End Class

''' <summary>What the extension creates by the ProgID esriFramework.AppRef: the running application.</summary>
<ProgId("esriFramework.AppRef"), ComVisible(True), Guid("E1740EC5-9513-11D2-A2DF-0000F8774FB5")>
Public Class AppRef
    Inherits HostApplication
End Class

''' <summary>A docked window: shown and hidden on the host's dock panel.</summary>
Public Class HostDockableWindow
    Implements DockableWindow

    Friend ReadOnly Definition As IDockableWindowDef
    Friend ReadOnly Caption As String
    Friend ReadOnly Content As Control
    Private m_visible As Boolean

    Friend Sub New(definition As IDockableWindowDef, caption As String, content As Control)
        Me.Definition = definition
        Me.Caption = caption
        Me.Content = content
    End Sub

    Public Sub Show(Show As Boolean) Implements IDockableWindow.Show
        m_visible = Show
        If HostApplication.Window IsNot Nothing Then HostApplication.Window.ShowDocked(Me, Show)
    End Sub

    Public Function IsVisible() As Boolean Implements IDockableWindow.IsVisible
        Return m_visible
    End Function

    Public ReadOnly Property UserData As Object Implements IDockableWindow.UserData
        Get
            Return If(Definition Is Nothing, Content, Definition.UserData)
        End Get
    End Property
End Class

Public Class HostSelectionEnvironment
    Implements ISelectionEnvironment

    Public Property CombinationMethod As esriSelectionResultEnum Implements ISelectionEnvironment.CombinationMethod
    Public Property SearchTolerance As Integer = 3 Implements ISelectionEnvironment.SearchTolerance
End Class

''' <summary>The one ArcMap document: its map, the table of contents' selection, its file, and
''' the extensions' data saved with it.</summary>
Public Class HostDocument
    Implements MxDocument, IDocument, IDocumentDirty2, IMapDocument, ITemplates, IMaps, IContentsView

    Private Const Header As String = "ArcMap stand-in document 1"
    Friend Map As New HostMap()
    Friend Path As String = ""
    Friend Dirty As Boolean
    Private ReadOnly m_selected As New List(Of Object)

    Public Event NewDocument As IDocumentEvents_NewDocumentEventHandler Implements IDocumentEvents_Event.NewDocument
    Public Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler Implements IDocumentEvents_Event.OpenDocument
    Public Event CloseDocument As IDocumentEvents_CloseDocumentEventHandler Implements IDocumentEvents_Event.CloseDocument
    Public Event BeforeCloseDocument As IDocumentEvents_BeforeCloseDocumentEventHandler Implements IDocumentEvents_Event.BeforeCloseDocument

    Friend Sub RaiseNew()
        RaiseEvent NewDocument()
        Changed()
    End Sub

    Friend Sub RaiseOpen()
        RaiseEvent OpenDocument()
        Changed()
    End Sub

    ''' <summary>Tells the extensions the current document closes.</summary>
    Friend Sub Close()
        RaiseEvent BeforeCloseDocument()
        RaiseEvent CloseDocument()
    End Sub

    Friend Sub Reset(newPath As String)
        Map = New HostMap()
        Path = newPath
        Dirty = False
        m_selected.Clear()
    End Sub

    Private Sub Changed()
        If HostApplication.Window IsNot Nothing Then HostApplication.Window.RefreshAll()
    End Sub

    ''' <summary>Writes the map's layers (those that persist) and each extension's IPersistStream
    ''' data, every part behind its class and length.</summary>
    Friend Sub Save(file As String)
        Dim stream As New MemoryBlobStreamClass()
        StreamValues.WriteString(stream, Header)
        Dim parts As New List(Of KeyValuePair(Of String, Byte()))
        For Each layer As ILayer In Map.LayerList
            If TypeOf layer Is IPersistStream Then parts.Add(Part("layer", layer))
        Next
        For Each x As Object In HostApplication.Extensions
            If TypeOf x Is IPersistStream Then parts.Add(Part(ClassRegistry.ClassIdOf(x.GetType()), x))
        Next
        StreamValues.WriteInt32(stream, parts.Count)
        For Each p As KeyValuePair(Of String, Byte()) In parts
            StreamValues.WriteString(stream, p.Key)
            StreamValues.WriteInt32(stream, p.Value.Length)
            stream.Write(p.Value, 0, p.Value.Length)
        Next
        stream.SaveToFile(file)
        Path = file
        Dirty = False
        Changed()
    End Sub

    Private Shared Function Part(key As String, item As Object) As KeyValuePair(Of String, Byte())
        Dim s As New MemoryBlobStreamClass()
        If key = "layer" Then StreamValues.WriteValue(s, item) Else CType(item, IPersistStream).Save(s, 1)
        Dim bytes(s.Size - 1) As Byte
        s.Read(bytes, 0, bytes.Length)
        Return New KeyValuePair(Of String, Byte())(key, bytes)
    End Function

    ''' <summary>Reads what Save wrote: layers go back to the map, each extension's part to its Load.</summary>
    Friend Sub Load(file As String)
        Dim stream As New MemoryBlobStreamClass()
        stream.LoadFromFile(file)
        ' Documents are written in this stub's own stream format under this header, not as ArcMap
        ' .mxd files, so a real .mxd is rejected here with InvalidDataException.
        If StreamValues.ReadString(stream) <> Header Then Throw New IO.InvalidDataException(file & " is not an ArcMap stand-in document.")
        For i As Integer = 1 To StreamValues.ReadInt32(stream)
            Dim key As String = StreamValues.ReadString(stream)
            Dim bytes(StreamValues.ReadInt32(stream) - 1) As Byte
            stream.Read(bytes, 0, bytes.Length)
            Dim s As New MemoryBlobStreamClass()
            s.Write(bytes, 0, bytes.Length)
            If key = "layer" Then
                Map.AddLayer(CType(StreamValues.ReadValue(s), ILayer))
            Else
                Dim x As IPersistStream = TryCast(HostApplication.Extensions.Find(Function(e) ClassRegistry.ClassIdOf(e.GetType()) = key), IPersistStream)
                If x IsNot Nothing Then x.Load(s)
            End If
        Next
        Dirty = False
    End Sub

    Public ReadOnly Property CommandBars As ICommandBars Implements IDocument.CommandBars
        Get
            Return HostApplication.Bars
        End Get
    End Property

    Public Sub SetDirty() Implements IDocumentDirty2.SetDirty
        Dirty = True
        Changed()
    End Sub

    Public Property ActiveView As IActiveView Implements IMxDocument.ActiveView, IMapDocument.ActiveView
        Get
            Return Map
        End Get
        Set(value As IActiveView)
            Map = CType(value, HostMap)
        End Set
    End Property

    Public ReadOnly Property ActivatedView As IActiveView Implements IMxDocument.ActivatedView
        Get
            Return Map
        End Get
    End Property

    Public ReadOnly Property FocusMap As IMap Implements IMxDocument.FocusMap
        Get
            Return Map
        End Get
    End Property

    Public ReadOnly Property Maps As IMaps Implements IMxDocument.Maps
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements IMaps.Count
        Get
            ' There is always exactly one map, and Item ignores its index, whereas an ArcMap
            ' document can hold several data frames.
            Return 1
        End Get
    End Property

    Public ReadOnly Property Item(Index As Integer) As IMap Implements IMaps.Item
        Get
            Return Map
        End Get
    End Property

    Public ReadOnly Property SelectedItem As Object Implements IMxDocument.SelectedItem
        Get
            Return CType(Me, IContentsView).SelectedItem
        End Get
    End Property

    ''' <summary>The table of contents is the one contents view.</summary>
    Public Property CurrentContentsView As IContentsView Implements IMxDocument.CurrentContentsView
        Get
            Return Me
        End Get
        Set(value As IContentsView)
        End Set
    End Property

    ''' <summary>
    ''' Every index returns the document itself, ContentsViewCount is one, and setting
    ''' CurrentContentsView does nothing, whereas ArcMap has several contents views, such as listing
    ''' by drawing order or by source.
    ''' </summary>
    Public ReadOnly Property ContentsView(index As Integer) As IContentsView Implements IMxDocument.ContentsView
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ContentsViewCount As Integer Implements IMxDocument.ContentsViewCount
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' The value is only stored and nothing here reads it, whereas ArcMap uses it when it saves the
    ''' paths of data sources.
    ''' </summary>
    Public Property RelativePaths As Boolean Implements IMxDocument.RelativePaths

    Public Sub UpdateContents() Implements IMxDocument.UpdateContents
        Changed()
    End Sub

    ''' <summary>The selected TOC item; the first when several are selected.</summary>
    Private Property ContentsSelectedItem As Object Implements IContentsView.SelectedItem
        Get
            Return If(m_selected.Count = 0, Nothing, m_selected(0))
        End Get
        Set(value As Object)
            m_selected.Clear()
            If value IsNot Nothing Then m_selected.Add(value)
            Changed()
        End Set
    End Property

    Public Sub AddToSelectedItems(item As Object) Implements IContentsView.AddToSelectedItems
        m_selected.Add(item)
        Changed()
    End Sub

    ''' <summary>The Normal template, then the document itself, as ArcMap lists them.</summary>
    Private ReadOnly Property TemplateCount As Integer Implements ITemplates.Count
        Get
            Return 2
        End Get
    End Property

    Private ReadOnly Property Template(index As Integer) As String Implements ITemplates.Item
        Get
            If index = 1 Then Return Path
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ESRI", "Desktop", "ArcMap", "Templates", "Normal.mxt")
        End Get
    End Property
End Class
