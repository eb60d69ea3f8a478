Imports System.Windows.Forms

Public Class frmXtnInfo

  Private Sub frmXtnInfo_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    ' The designer's build text is replaced at load time by ocSettings.AppVersion.
    Me.labBuild.Text = GeODinXtn.ocSettings.AppVersion
  End Sub

  Private Sub lnklabDrametix_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnklabDrametix.LinkClicked
    ' Marking the link visited makes the label draw it in its visited-link colour from now on.
    Me.lnklabDrametix.LinkVisited = True
    System.Diagnostics.Process.Start("http://" & Me.lnklabDrametix.Text)
  End Sub

  Private Sub lnklabGeodin_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnklabGeodin.LinkClicked
    Me.lnklabGeodin.LinkVisited = True
    ' This works the same way as the other link: the label text is the address.
    System.Diagnostics.Process.Start("http://" & Me.lnklabGeodin.Text)
  End Sub

End Class
