' Contract for items shown in a Windows Forms tree. Each item exposes a project ID, labels, its
' database and query subtree descriptions, and builds its TreeNode. It handles expand, click,
' double-click, property and location-selection events, and OnBeforeExpand returns an Integer.
Option Explicit On
Option Strict On

Public Interface IGeODinTreeNode
    ReadOnly Property PrjID As String
    ReadOnly Property Label As String
    ReadOnly Property LabelOrder As String
    ReadOnly Property Database As GeODinDatabase
    ReadOnly Property QrySubTrees As System.Collections.Generic.IList(Of GeODinQuery.EnumDesc)

    Sub ShowFrmProperty()
    Sub OnAppSelectLocation()

    Function GetNode() As System.Windows.Forms.TreeNode
    Function OnBeforeExpand(ByRef Node As System.Windows.Forms.TreeNode) As Integer

    Sub OnClick(ByRef Node As System.Windows.Forms.TreeNode)
    Sub OnDoubleClick(ByRef Node As System.Windows.Forms.TreeNode)
End Interface
