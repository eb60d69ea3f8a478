' Stands in for ArcObjects' namespace ESRI.ArcGIS.SystemUI, written from this project's calls:
' the command, tool, combo box, menu and toolbar definitions a host drives.
Namespace ESRI.ArcGIS.SystemUI

    Public Interface ICommand
        ReadOnly Property Bitmap As Integer
        ReadOnly Property Caption As String
        ReadOnly Property Category As String
        ReadOnly Property Checked As Boolean
        ReadOnly Property Enabled As Boolean
        ReadOnly Property HelpContextID As Integer
        ReadOnly Property HelpFile As String
        ReadOnly Property Message As String
        ReadOnly Property Name As String
        ReadOnly Property Tooltip As String
        Sub OnClick()
        Sub OnCreate(hook As Object)
    End Interface

    ''' <summary>
    ''' ArcObjects' ITool also declares OnContextMenu and Refresh, but this stub leaves both out, so
    ''' neither can be implemented or called through ITool here.
    ''' </summary>
    Public Interface ITool
        ReadOnly Property Cursor As Integer
        Function Deactivate() As Boolean
        Sub OnDblClick()
        Sub OnKeyDown(keyCode As Integer, shift As Integer)
        Sub OnKeyUp(keyCode As Integer, shift As Integer)
        Sub OnMouseDown(button As Integer, shift As Integer, x As Integer, y As Integer)
        Sub OnMouseMove(button As Integer, shift As Integer, x As Integer, y As Integer)
        Sub OnMouseUp(button As Integer, shift As Integer, x As Integer, y As Integer)
    End Interface

    Public Interface IComboBox
        ReadOnly Property DropDownHeight As Integer
        ReadOnly Property DropDownWidth As String
        ReadOnly Property Editable As Boolean
        ReadOnly Property HintText As String
        ReadOnly Property ShowCaption As Boolean
        ReadOnly Property Width As String
        Sub OnEditChange(editString As String)
        Sub OnEnter()
        Sub OnFocus([set] As Boolean)
        Sub OnSelChange(cookie As Integer)
    End Interface

    ''' <summary>What a host hands to a combo box's OnCreate: the list it shows, and the
    ''' application behind it.</summary>
    Public Interface IComboBoxHook
        ReadOnly Property Hook As Object
        Function Add(item As String, Optional cookie As Object = Nothing) As Integer
        Sub Clear()
        Sub [Select](cookie As Integer)
        ReadOnly Property Selected As Integer
    End Interface

    ''' <summary>
    ''' ArcObjects' IItemDef also has a SubType property beside ID and Group; this stub declares
    ''' only those two.
    ''' </summary>
    Public Interface IItemDef
        Property ID As String
        Property Group As Boolean
    End Interface

    Public Interface IMenuDef
        ReadOnly Property Caption As String
        ReadOnly Property Name As String
        ReadOnly Property ItemCount As Integer
        Sub GetItemInfo(pos As Integer, itemDef As IItemDef)
    End Interface

    Public Interface IToolBarDef
        ReadOnly Property Caption As String
        ReadOnly Property Name As String
        ReadOnly Property ItemCount As Integer
        Sub GetItemInfo(pos As Integer, itemDef As IItemDef)
    End Interface

End Namespace
