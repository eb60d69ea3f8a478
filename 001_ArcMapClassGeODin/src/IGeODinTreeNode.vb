Option Explicit On
Option Strict On

Public Interface IGeODinTreeNode
    Sub ShowFrmProperty()
    Sub OnAppSelectLocation()

    Function GetNode() As System.Windows.Forms.TreeNode
    ''' <summary>
    ''' Node is passed ByRef, so an implementation can replace the caller's node reference.
    ''' </summary>
    Function OnBeforeExpand(ByRef Node As System.Windows.Forms.TreeNode) As Integer

    Sub OnClick(ByRef Node As System.Windows.Forms.TreeNode)
    Sub OnDoubleClick(ByRef Node As System.Windows.Forms.TreeNode)
End Interface
