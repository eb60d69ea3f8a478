' Stands in for ArcObjects' namespaces ESRI.ArcGIS.ADF.BaseClasses, ESRI.ArcGIS.ADF.CATIDs and
' ESRI.ArcGIS.ADF.COMSupport, written from this project's calls: the base classes of commands,
' tools and menus, the component category registration, and the bitmap-to-picture helper.
Imports System.Drawing
Imports System.Windows.Forms
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.ADF.BaseClasses

    ''' <summary>A command: caption, bitmap and state kept in the m_* fields a subclass sets.</summary>
    Public MustInherit Class BaseCommand
        Implements ICommand

        Protected m_bitmap As Bitmap
        Protected m_caption As String = ""
        Protected m_category As String = ""
        Protected m_message As String = ""
        Protected m_name As String = ""
        Protected m_toolTip As String = ""
        Protected m_helpFile As String = ""
        Protected m_helpID As Integer
        Protected m_enabled As Boolean = True
        Protected m_checked As Boolean

        Protected Sub New()
        End Sub

        ''' <summary>The bitmap as a GDI bitmap handle (0 when there is none).</summary>
        Public Overridable ReadOnly Property Bitmap As Integer Implements ICommand.Bitmap
            Get
                If m_bitmap Is Nothing Then Return 0
                Return m_bitmap.GetHbitmap().ToInt32()
            End Get
        End Property

        Public Overridable ReadOnly Property Caption As String Implements ICommand.Caption
            Get
                Return m_caption
            End Get
        End Property

        Public Overridable ReadOnly Property Category As String Implements ICommand.Category
            Get
                Return m_category
            End Get
        End Property

        Public Overridable ReadOnly Property Checked As Boolean Implements ICommand.Checked
            Get
                Return m_checked
            End Get
        End Property

        Public Overridable ReadOnly Property Enabled As Boolean Implements ICommand.Enabled
            Get
                Return m_enabled
            End Get
        End Property

        Public Overridable ReadOnly Property HelpContextID As Integer Implements ICommand.HelpContextID
            Get
                Return m_helpID
            End Get
        End Property

        Public Overridable ReadOnly Property HelpFile As String Implements ICommand.HelpFile
            Get
                Return m_helpFile
            End Get
        End Property

        Public Overridable ReadOnly Property Message As String Implements ICommand.Message
            Get
                Return m_message
            End Get
        End Property

        Public Overridable ReadOnly Property Name As String Implements ICommand.Name
            Get
                Return m_name
            End Get
        End Property

        Public Overridable ReadOnly Property Tooltip As String Implements ICommand.Tooltip
            Get
                Return m_toolTip
            End Get
        End Property

        Public MustOverride Sub OnCreate(hook As Object) Implements ICommand.OnCreate

        Public Overridable Sub OnClick() Implements ICommand.OnClick
        End Sub
    End Class

    ''' <summary>A command that takes the map's mouse and keys while it is the current tool.</summary>
    Public MustInherit Class BaseTool
        Inherits BaseCommand
        Implements ITool

        Protected m_cursor As Cursor
        Protected m_deactivate As Boolean = True

        Protected Sub New()
        End Sub

        ''' <summary>The cursor as a handle (0 for the default cursor).</summary>
        Public Overridable ReadOnly Property Cursor As Integer Implements ITool.Cursor
            Get
                If m_cursor Is Nothing Then Return 0
                Return m_cursor.Handle.ToInt32()
            End Get
        End Property

        Public Overridable Function Deactivate() As Boolean Implements ITool.Deactivate
            Return m_deactivate
        End Function

        Public Overridable Sub OnDblClick() Implements ITool.OnDblClick
        End Sub

        Public Overridable Sub OnKeyDown(keyCode As Integer, Shift As Integer) Implements ITool.OnKeyDown
        End Sub

        Public Overridable Sub OnKeyUp(keyCode As Integer, Shift As Integer) Implements ITool.OnKeyUp
        End Sub

        Public Overridable Sub OnMouseDown(Button As Integer, Shift As Integer, X As Integer, Y As Integer) Implements ITool.OnMouseDown
        End Sub

        Public Overridable Sub OnMouseMove(Button As Integer, Shift As Integer, X As Integer, Y As Integer) Implements ITool.OnMouseMove
        End Sub

        Public Overridable Sub OnMouseUp(Button As Integer, Shift As Integer, X As Integer, Y As Integer) Implements ITool.OnMouseUp
        End Sub
    End Class

    ''' <summary>What menus and toolbars share: the list of item ProgIDs, each with whether a
    ''' group (separator) starts before it.</summary>
    Public MustInherit Class BaseCommandBar

        Private ReadOnly m_items As New List(Of KeyValuePair(Of String, Boolean))
        Private m_beginGroup As Boolean

        Protected Sub New()
        End Sub

        ''' <summary>The items in order: ProgID and whether a group starts before it.</summary>
        Protected ReadOnly Property Items As IList(Of KeyValuePair(Of String, Boolean))
            Get
                Return m_items.AsReadOnly()
            End Get
        End Property

        Public Sub AddItem(itemID As String)
            m_items.Add(New KeyValuePair(Of String, Boolean)(itemID, m_beginGroup))
            m_beginGroup = False
        End Sub

        ''' <summary>The next item added starts a new group.</summary>
        Public Sub BeginGroup()
            m_beginGroup = m_items.Count > 0
        End Sub
    End Class

    ''' <summary>A menu: its items are given to the host through IMenuDef.</summary>
    Public MustInherit Class BaseMenu
        Inherits BaseCommandBar
        Implements IMenuDef

        Protected m_barCaption As String = ""
        Protected m_barID As String = ""

        Protected Sub New()
        End Sub

        Public Overridable ReadOnly Property Caption As String Implements IMenuDef.Caption
            Get
                Return m_barCaption
            End Get
        End Property

        Public Overridable ReadOnly Property Name As String Implements IMenuDef.Name
            Get
                Return m_barID
            End Get
        End Property

        Public Overridable ReadOnly Property ItemCount As Integer Implements IMenuDef.ItemCount
            Get
                Return Items.Count
            End Get
        End Property

        Public Overridable Sub GetItemInfo(pos As Integer, itemDef As IItemDef) Implements IMenuDef.GetItemInfo
            itemDef.ID = Items(pos).Key
            itemDef.Group = Items(pos).Value
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs

    ''' <summary>Writes and removes the "Implemented Categories\{CATID}" key under a class key such
    ''' as "HKEY_CLASSES_ROOT\CLSID\{guid}", as COM component category registration does.</summary>
    Friend NotInheritable Class CategoryRegistration
        Private Sub New()
        End Sub

        Private Shared Function OpenRoot(regKey As String, ByRef subKey As String) As Microsoft.Win32.RegistryKey
            Dim slash As Integer = regKey.IndexOf("\"c)
            Dim rootName As String = If(slash < 0, regKey, regKey.Substring(0, slash)).ToUpperInvariant()
            subKey = If(slash < 0, "", regKey.Substring(slash + 1))
            Select Case rootName
                Case "HKEY_CLASSES_ROOT", "HKCR" : Return Microsoft.Win32.Registry.ClassesRoot
                Case "HKEY_CURRENT_USER", "HKCU" : Return Microsoft.Win32.Registry.CurrentUser
                Case "HKEY_LOCAL_MACHINE", "HKLM" : Return Microsoft.Win32.Registry.LocalMachine
                Case Else : Throw New ArgumentException("Unknown registry root in " & regKey, NameOf(regKey))
            End Select
        End Function

        Public Shared Sub Register(regKey As String, catid As String)
            Dim subKey As String = Nothing
            Dim root As Microsoft.Win32.RegistryKey = OpenRoot(regKey, subKey)
            Using key As Microsoft.Win32.RegistryKey = root.CreateSubKey(subKey & "\Implemented Categories\" & catid)
            End Using
        End Sub

        Public Shared Sub Unregister(regKey As String, catid As String)
            Dim subKey As String = Nothing
            Dim root As Microsoft.Win32.RegistryKey = OpenRoot(regKey, subKey)
            root.DeleteSubKey(subKey & "\Implemented Categories\" & catid, False)
        End Sub
    End Class

    ''' <summary>The ArcMap commands category.</summary>
    Public NotInheritable Class MxCommands
        Public Const CATID As String = "{B56A7C42-83D4-11D2-A2E9-080009B6F22B}"

        Private Sub New()
        End Sub

        Public Shared Sub Register(regKey As String)
            CategoryRegistration.Register(regKey, CATID)
        End Sub

        Public Shared Sub Unregister(regKey As String)
            CategoryRegistration.Unregister(regKey, CATID)
        End Sub
    End Class

    ''' <summary>The ArcMap command bars (menus and toolbars) category.</summary>
    Public NotInheritable Class MxCommandBars
        Public Const CATID As String = "{B56A7C4A-83D4-11D2-A2E9-080009B6F22B}"

        Private Sub New()
        End Sub

        Public Shared Sub Register(regKey As String)
            CategoryRegistration.Register(regKey, CATID)
        End Sub

        Public Shared Sub Unregister(regKey As String)
            CategoryRegistration.Unregister(regKey, CATID)
        End Sub
    End Class

    ''' <summary>The ArcMap dockable windows category.</summary>
    Public NotInheritable Class MxDockableWindows
        Public Const CATID As String = "{117623B5-F9D1-11D3-A67F-0008C7DF97B9}"

        Private Sub New()
        End Sub

        Public Shared Sub Register(regKey As String)
            CategoryRegistration.Register(regKey, CATID)
        End Sub

        Public Shared Sub Unregister(regKey As String)
            CategoryRegistration.Unregister(regKey, CATID)
        End Sub
    End Class

    ''' <summary>The ArcMap extensions category.</summary>
    Public NotInheritable Class MxExtension
        Public Const CATID As String = "{B56A7C45-83D4-11D2-A2E9-080009B6F22B}"

        Private Sub New()
        End Sub

        Public Shared Sub Register(regKey As String)
            CategoryRegistration.Register(regKey, CATID)
        End Sub

        Public Shared Sub Unregister(regKey As String)
            CategoryRegistration.Unregister(regKey, CATID)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.ADF.COMSupport

    Public NotInheritable Class OLE
        Private Sub New()
        End Sub

        ''' <summary>A picture holding a copy of the bitmap (for a command's face).</summary>
        Public Shared Function GetIPictureDispFromBitmap(bitmap As Bitmap) As stdole.IPictureDisp
            Return New stdole.StdPicture(New Bitmap(bitmap))
        End Function
    End Class

End Namespace
