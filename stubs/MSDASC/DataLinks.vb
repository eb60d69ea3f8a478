' Stands in for the OLE DB Data Link dialog (MSDASC.DataLinks): a plain dialog in which a
' connection string is typed.
Imports System.Windows.Forms

Namespace MSDASC

    ''' <summary>Shows the connection dialog over the window hWnd.</summary>
    Public Class DataLinks
        Public Property hWnd As Integer

        ''' <summary>A new ADODB.Connection with the typed string, or Nothing on Cancel.</summary>
        Public Function PromptNew() As Object
            Dim conn As Object = New ADODB.Connection
            Return If(PromptEdit(conn), conn, Nothing)
        End Function

        ''' <summary>Edits the string of the given connection; False on Cancel, which leaves it as it was.</summary>
        Public Function PromptEdit(ByRef ppADOConnection As Object) As Boolean
            Using dlg As New Form With {.Text = "Data Link Properties", .ClientSize = New Drawing.Size(420, 70), .FormBorderStyle = FormBorderStyle.FixedDialog}
                Dim txt As New TextBox With {.Text = ppADOConnection.ConnectionString, .Bounds = New Drawing.Rectangle(10, 10, 400, 20)}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Bounds = New Drawing.Rectangle(250, 40, 75, 23)}
                Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Bounds = New Drawing.Rectangle(335, 40, 75, 23)}
                dlg.Controls.AddRange({txt, ok, cancel})
                dlg.AcceptButton = ok
                dlg.CancelButton = cancel
                If dlg.ShowDialog(Control.FromHandle(New IntPtr(hWnd))) <> DialogResult.OK Then Return False
                ppADOConnection.ConnectionString = txt.Text
                Return True
            End Using
        End Function
    End Class

End Namespace
