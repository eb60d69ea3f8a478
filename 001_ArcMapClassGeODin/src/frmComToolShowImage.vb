''' <summary>
''' Disposes the picLayout control whenever this form is disposed.
''' </summary>
Public Class frmComToolShowImage

    Private Sub frmComToolShowImage_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

        picLayout.Dispose()

    End Sub
End Class
