' Reserved column names that address a point geometry's X, Y and Z.
Namespace Data
Public Class ColumnAlias

    Public Const Shape_X = "X@Shape"
    Public Const Shape_Y = "Y@Shape"
    Public Const Shape_Z = "Z@Shape"
End Class
End Namespace
