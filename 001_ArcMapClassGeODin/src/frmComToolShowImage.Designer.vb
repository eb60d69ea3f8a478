<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmComToolShowImage
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmComToolShowImage))
        Me.picLayout = New System.Windows.Forms.PictureBox()
        Me.labName = New System.Windows.Forms.Label()
        CType(Me.picLayout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picLayout
        '
        Me.picLayout.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.picLayout.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picLayout.Image = CType(resources.GetObject("picLayout.Image"), System.Drawing.Image)
        Me.picLayout.Location = New System.Drawing.Point(13, 39)
        Me.picLayout.Name = "picLayout"
        Me.picLayout.Size = New System.Drawing.Size(752, 514)
        Me.picLayout.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picLayout.TabIndex = 0
        Me.picLayout.TabStop = False
        '
        'labName
        '
        Me.labName.AutoSize = True
        Me.labName.Location = New System.Drawing.Point(13, 13)
        Me.labName.Name = "labName"
        Me.labName.Size = New System.Drawing.Size(39, 13)
        Me.labName.TabIndex = 1
        Me.labName.Text = "Label1"
        '
        'frmComToolShowImage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(777, 565)
        Me.Controls.Add(Me.labName)
        Me.Controls.Add(Me.picLayout)
        Me.Name = "frmComToolShowImage"
        Me.Text = "frmComLayout"
        CType(Me.picLayout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents picLayout As System.Windows.Forms.PictureBox
    Friend WithEvents labName As System.Windows.Forms.Label
End Class
