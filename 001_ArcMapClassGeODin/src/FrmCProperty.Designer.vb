<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmCProperty
  Inherits System.Windows.Forms.Form

  'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Wird vom Windows Form-Designer benötigt.
  Private components As System.ComponentModel.IContainer

  'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
  'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
  'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmCProperty))
    Me.LabTitle = New System.Windows.Forms.Label()
    Me.PropGrid = New System.Windows.Forms.PropertyGrid()
    Me.BtnCancel = New System.Windows.Forms.Button()
    Me.BtnApply = New System.Windows.Forms.Button()
    Me.SuspendLayout()
    '
    'LabTitle
    '
    resources.ApplyResources(Me.LabTitle, "LabTitle")
    Me.LabTitle.Name = "LabTitle"
    '
    'PropGrid
    '
    resources.ApplyResources(Me.PropGrid, "PropGrid")
    Me.PropGrid.Name = "PropGrid"
    Me.PropGrid.ToolbarVisible = False
    '
    'BtnCancel
    '
    resources.ApplyResources(Me.BtnCancel, "BtnCancel")
    Me.BtnCancel.Name = "BtnCancel"
    Me.BtnCancel.UseVisualStyleBackColor = True
    '
    'BtnApply
    '
    resources.ApplyResources(Me.BtnApply, "BtnApply")
    Me.BtnApply.Name = "BtnApply"
    Me.BtnApply.UseVisualStyleBackColor = True
    '
    'FrmCProperty
    '
    resources.ApplyResources(Me, "$this")
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.BtnApply)
    Me.Controls.Add(Me.BtnCancel)
    Me.Controls.Add(Me.PropGrid)
    Me.Controls.Add(Me.LabTitle)
    Me.Name = "FrmCProperty"
    Me.ShowIcon = False
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents LabTitle As System.Windows.Forms.Label
  Friend WithEvents PropGrid As System.Windows.Forms.PropertyGrid
  Friend WithEvents BtnCancel As System.Windows.Forms.Button
  Friend WithEvents BtnApply As System.Windows.Forms.Button
End Class
