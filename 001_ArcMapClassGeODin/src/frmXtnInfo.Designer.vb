<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmXtnInfo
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
    Me.labBuild = New System.Windows.Forms.Label()
    Me.lnklabDrametix = New System.Windows.Forms.LinkLabel()
    Me.lnklabGeodin = New System.Windows.Forms.LinkLabel()
    Me.SuspendLayout()
    '
    'labBuild
    '
    Me.labBuild.AutoSize = True
    Me.labBuild.BackColor = System.Drawing.Color.Transparent
    Me.labBuild.Location = New System.Drawing.Point(103, 133)
    Me.labBuild.Name = "labBuild"
    Me.labBuild.Size = New System.Drawing.Size(49, 12)
    Me.labBuild.TabIndex = 0
    Me.labBuild.Text = "3.0.1238.0"
    '
    'lnklabDrametix
    '
    Me.lnklabDrametix.AutoSize = True
    Me.lnklabDrametix.BackColor = System.Drawing.Color.Transparent
    Me.lnklabDrametix.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
    Me.lnklabDrametix.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline
    Me.lnklabDrametix.Location = New System.Drawing.Point(29, 310)
    Me.lnklabDrametix.Name = "lnklabDrametix"
    Me.lnklabDrametix.Size = New System.Drawing.Size(77, 12)
    Me.lnklabDrametix.TabIndex = 1
    Me.lnklabDrametix.TabStop = True
    Me.lnklabDrametix.Text = "www.drametix.de"
    '
    'lnklabGeodin
    '
    Me.lnklabGeodin.AutoSize = True
    Me.lnklabGeodin.BackColor = System.Drawing.Color.Transparent
    Me.lnklabGeodin.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte), True)
    Me.lnklabGeodin.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline
    Me.lnklabGeodin.Location = New System.Drawing.Point(29, 322)
    Me.lnklabGeodin.Name = "lnklabGeodin"
    Me.lnklabGeodin.Size = New System.Drawing.Size(91, 12)
    Me.lnklabGeodin.TabIndex = 2
    Me.lnklabGeodin.TabStop = True
    Me.lnklabGeodin.Text = "www.productsite.example"
    '
    'frmXtnInfo
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackgroundImage = My.Resources.Resources.GeODinXtnInfo_BG
    Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
    Me.ClientSize = New System.Drawing.Size(748, 399)
    Me.Controls.Add(Me.lnklabGeodin)
    Me.Controls.Add(Me.lnklabDrametix)
    Me.Controls.Add(Me.labBuild)
    Me.DoubleBuffered = True
    Me.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmXtnInfo"
    Me.ShowIcon = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.Text = "frmXtnInfo"
    Me.TopMost = True
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents labBuild As System.Windows.Forms.Label
  Friend WithEvents lnklabDrametix As System.Windows.Forms.LinkLabel
  Friend WithEvents lnklabGeodin As System.Windows.Forms.LinkLabel
End Class
