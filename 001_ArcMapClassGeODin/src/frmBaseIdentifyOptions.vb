' Options form whose Show overload places the passed object in the property grid, refreshes the
' grid and opens the form modelessly.
Option Explicit On
Option Strict On

Public Class frmBaseIdentifyOptions
    Private IDOptions As BaseIdentifyOptions

    Private Sub frmBaseIdentifyOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        IDOptions = New BaseIdentifyOptions()
    End Sub
    Public Overloads Sub Show(Options As Object)
        Me.PropertyGrid1.SelectedObject = Options
        Me.PropertyGrid1.Refresh()
        MyBase.Show()
    End Sub
End Class
