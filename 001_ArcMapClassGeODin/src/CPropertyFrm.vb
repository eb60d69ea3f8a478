''' <summary>
''' Windows form whose Load handler is empty, so loading it runs no code of its own.
''' </summary>
Public Class CPropertyFrm

  Private Sub CPropertyFrm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

  End Sub
End Class
