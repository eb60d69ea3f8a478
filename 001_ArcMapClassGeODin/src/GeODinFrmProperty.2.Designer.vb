<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GeODinFrmProperty
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LabPlaceholder = New System.Windows.Forms.Label()
        Me.PropGrid = New System.Windows.Forms.PropertyGrid()
        Me.BtnReset = New System.Windows.Forms.Button()
        Me.BtnApply = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.LabTitle = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'LabPlaceholder
        '
        Me.LabPlaceholder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabPlaceholder.Location = New System.Drawing.Point(0, 0)
        Me.LabPlaceholder.Margin = New System.Windows.Forms.Padding(5)
        Me.LabPlaceholder.Name = "LabPlaceholder"
        Me.LabPlaceholder.Size = New System.Drawing.Size(406, 158)
        Me.LabPlaceholder.TabIndex = 1
        Me.LabPlaceholder.Text = "Place controls on the canvas for your dockable window definition"
        Me.LabPlaceholder.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PropGrid
        '
        Me.PropGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PropGrid.Location = New System.Drawing.Point(0, 23)
        Me.PropGrid.Margin = New System.Windows.Forms.Padding(0, 5, 0, 5)
        Me.PropGrid.Name = "PropGrid"
        Me.PropGrid.Size = New System.Drawing.Size(406, 107)
        Me.PropGrid.TabIndex = 4
        Me.PropGrid.ToolbarVisible = False
        '
        'BtnReset
        '
        Me.BtnReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.BtnReset.Location = New System.Drawing.Point(0, 135)
        Me.BtnReset.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.BtnReset.Name = "BtnReset"
        Me.BtnReset.Size = New System.Drawing.Size(75, 23)
        Me.BtnReset.TabIndex = 5
        Me.BtnReset.Text = "Reset"
        Me.BtnReset.UseVisualStyleBackColor = True
        Me.BtnReset.Visible = False
        '
        'BtnApply
        '
        Me.BtnApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnApply.Location = New System.Drawing.Point(250, 135)
        Me.BtnApply.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.BtnApply.Name = "BtnApply"
        Me.BtnApply.Size = New System.Drawing.Size(75, 23)
        Me.BtnApply.TabIndex = 6
        Me.BtnApply.Text = "Apply"
        Me.BtnApply.UseVisualStyleBackColor = True
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.Location = New System.Drawing.Point(331, 135)
        Me.BtnCancel.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(75, 23)
        Me.BtnCancel.TabIndex = 7
        Me.BtnCancel.Text = "Reset"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'LabTitle
        '
        Me.LabTitle.AutoSize = True
        Me.LabTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabTitle.Location = New System.Drawing.Point(1, 5)
        Me.LabTitle.Margin = New System.Windows.Forms.Padding(1, 5, 1, 0)
        Me.LabTitle.Name = "LabTitle"
        Me.LabTitle.Size = New System.Drawing.Size(53, 13)
        Me.LabTitle.TabIndex = 8
        Me.LabTitle.Text = "LabTitle"
        '
        'GeODinFrmProperty
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.LabTitle)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnApply)
        Me.Controls.Add(Me.BtnReset)
        Me.Controls.Add(Me.PropGrid)
        Me.Controls.Add(Me.LabPlaceholder)
        Me.Name = "GeODinFrmProperty"
        Me.Size = New System.Drawing.Size(406, 158)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
