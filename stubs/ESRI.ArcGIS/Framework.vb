' Stands in for ArcObjects' namespace ESRI.ArcGIS.Framework, written from this project's calls:
' the application, document, command bar and dockable window interfaces a host implements, and
' the mouse cursor and color palette classes.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Framework

#Region "Application and document (implemented by the host)"

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property Templates As ITemplates
        Property CurrentTool As ICommandItem
        Function FindExtensionByCLSID(extensionCLSID As UID) As IExtension
        Function IsDialogVisible(dialogID As Integer) As Boolean
        Function ShowDialog(dialogID As Integer, argument As Object) As Object
        Sub NewDocument(selectTemplate As Boolean, Optional templatePath As Object = Nothing)
        Sub OpenDocument(Optional path As String = "")
    End Interface

    Public Interface IApplicationStatus
        ReadOnly Property Initialized As Boolean
    End Interface

    Public Delegate Sub IApplicationStatusEvents_InitializedEventHandler()

    ''' <summary>Raised once the application has finished starting (after its first document).</summary>
    Public Interface IApplicationStatusEvents_Event
        Event Initialized As IApplicationStatusEvents_InitializedEventHandler
    End Interface

    Public Interface ITemplates
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(index As Integer) As String
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars As ICommandBars
    End Interface

    Public Interface IDocumentDirty2
        Sub SetDirty()
    End Interface

#End Region

#Region "Command bars (implemented by the host)"

    Public Interface ICommandBars
        Function Find(identifier As Object, Optional noRecurse As Boolean = False, Optional noCreate As Boolean = False) As ICommandItem
    End Interface

    Public Interface ICommandBar
        ReadOnly Property Count As Integer
        Function Find(identifier As Object, Optional noRecurse As Boolean = False) As ICommandItem
        Function Add(identifier As Object, Optional index As Object = Nothing) As ICommandItem
    End Interface

    Public Interface ICommandItem
        ReadOnly Property Name As String
        Property FaceID As Object
        Property Group As Boolean
        ReadOnly Property Parent As ICommandBar
        Sub Delete()
        Sub Execute()
    End Interface

    ''' <summary>A command that is shown on a context menu learns when the menu opens and closes.</summary>
    Public Interface IMenuItem
        Sub OnPopup(pParentMenu As ICommandBar)
        Sub OnClose()
    End Interface

    ''' <summary>Marks a menu that may stand on its own in the customize dialog.</summary>
    Public Interface IRootLevelMenu
    End Interface

#End Region

#Region "Dockable windows"

    Public Interface IDockableWindowDef
        ReadOnly Property Caption As String
        ReadOnly Property ChildHWND As Integer
        ReadOnly Property Name As String
        ReadOnly Property UserData As Object
        Sub OnCreate(hook As Object)
        Sub OnDestroy()
    End Interface

    Public Interface IDockableWindowImageDef
        ReadOnly Property Bitmap As Integer
    End Interface

    ''' <summary>A window as the host shows it (implemented by the host).</summary>
    Public Interface IDockableWindow
        Sub Show(Show As Boolean)
        Function IsVisible() As Boolean
        ReadOnly Property UserData As Object
    End Interface

    Public Interface DockableWindow
        Inherits IDockableWindow
    End Interface

    Public Interface IDockableWindowManager
        Function GetDockableWindow(guid As UID) As IDockableWindow
    End Interface

#End Region

#Region "Mouse cursor"

    Public Interface IMouseCursor
        Sub SetCursor(cursorID As Object)
    End Interface

    ''' <summary>Sets the cursor shown over the application: 2 is the busy cursor, as in
    ''' ArcObjects; a Cursor or a cursor handle is shown as it is; anything else is the arrow.</summary>
    Public Class MouseCursor
        Implements IMouseCursor

        Public Sub SetCursor(cursorID As Object) Implements IMouseCursor.SetCursor
            If TypeOf cursorID Is Cursor Then
                Cursor.Current = CType(cursorID, Cursor)
            ElseIf TypeOf cursorID Is IntPtr Then
                Cursor.Current = New Cursor(CType(cursorID, IntPtr))
            ElseIf cursorID IsNot Nothing AndAlso IsNumeric(cursorID) AndAlso CInt(cursorID) = 2 Then
                Cursor.Current = Cursors.WaitCursor
            Else
                Cursor.Current = Cursors.Default
            End If
        End Sub
    End Class

    Public Class MouseCursorClass
        Inherits MouseCursor
    End Class

#End Region

#Region "Color palette"

    Public Interface IColorPalette
        ReadOnly Property Color As Display.IColor
        Function TrackPopupMenu(ByRef rect As tagRECT, currentColor As Display.IColor, isVertical As Boolean, hWnd As Integer) As Boolean
    End Interface

    ''' <summary>Lets the user pick a color; the choice is kept in Color.</summary>
    Public Class ColorPalette
        Implements IColorPalette

        Private m_color As Display.IColor

        Public ReadOnly Property Color As Display.IColor Implements IColorPalette.Color
            Get
                Return m_color
            End Get
        End Property

        Public Function TrackPopupMenu(ByRef rect As tagRECT, currentColor As Display.IColor, isVertical As Boolean, hWnd As Integer) As Boolean Implements IColorPalette.TrackPopupMenu
            Using dialog As New ColorDialog()
                If currentColor IsNot Nothing Then
                    dialog.Color = System.Drawing.ColorTranslator.FromOle(currentColor.RGB)
                End If
                If dialog.ShowDialog() <> DialogResult.OK Then Return False
                Dim picked As New Display.RgbColor()
                picked.Red = dialog.Color.R
                picked.Green = dialog.Color.G
                picked.Blue = dialog.Color.B
                m_color = picked
                Return True
            End Using
        End Function
    End Class

    Public Class ColorPaletteClass
        Inherits ColorPalette
    End Class

#End Region

End Namespace
