Imports ESRI.ArcGIS.Carto
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OxComToolFrmPicture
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
    Me.labelPlaceholder = New System.Windows.Forms.Label()
    Me.SplitContainer = New System.Windows.Forms.SplitContainer()
    Me.lstBox = New System.Windows.Forms.ListBox()
    Me.picBox = New System.Windows.Forms.PictureBox()
    Me.SplitContainer.Panel1.SuspendLayout()
    Me.SplitContainer.Panel2.SuspendLayout()
    Me.SplitContainer.SuspendLayout()
    CType(Me.picBox, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'labelPlaceholder
    '
    Me.labelPlaceholder.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.labelPlaceholder.Location = New System.Drawing.Point(0, 0)
    Me.labelPlaceholder.Margin = New System.Windows.Forms.Padding(3)
    Me.labelPlaceholder.Name = "labelPlaceholder"
    Me.labelPlaceholder.Size = New System.Drawing.Size(559, 556)
    Me.labelPlaceholder.TabIndex = 1
    Me.labelPlaceholder.Text = "Place controls on the canvas for your dockable window definition"
    Me.labelPlaceholder.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'SplitContainer
    '
    Me.SplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
    Me.SplitContainer.Location = New System.Drawing.Point(0, 0)
    Me.SplitContainer.Name = "SplitContainer"
    Me.SplitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal
    '
    'SplitContainer.Panel1
    '
    Me.SplitContainer.Panel1.Controls.Add(Me.lstBox)
    '
    'SplitContainer.Panel2
    '
    Me.SplitContainer.Panel2.Controls.Add(Me.picBox)
    Me.SplitContainer.Size = New System.Drawing.Size(611, 513)
    Me.SplitContainer.SplitterDistance = 25
    Me.SplitContainer.TabIndex = 2
    '
    'lstBox
    '
    Me.lstBox.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lstBox.FormattingEnabled = True
    Me.lstBox.Location = New System.Drawing.Point(0, 0)
    Me.lstBox.Name = "lstBox"
    Me.lstBox.Size = New System.Drawing.Size(611, 25)
    Me.lstBox.TabIndex = 0
    '
    'picBox
    '
    Me.picBox.BackColor = System.Drawing.SystemColors.Window
    Me.picBox.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.picBox.Dock = System.Windows.Forms.DockStyle.Fill
    Me.picBox.Location = New System.Drawing.Point(0, 0)
    Me.picBox.Name = "picBox"
    Me.picBox.Padding = New System.Windows.Forms.Padding(3)
    Me.picBox.Size = New System.Drawing.Size(611, 484)
    Me.picBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
    Me.picBox.TabIndex = 0
    Me.picBox.TabStop = False
    '
    'OxComToolFrmPicture
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.SplitContainer)
    Me.Controls.Add(Me.labelPlaceholder)
    Me.Name = "OxComToolFrmPicture"
    Me.Size = New System.Drawing.Size(611, 513)
    Me.SplitContainer.Panel1.ResumeLayout(False)
    Me.SplitContainer.Panel2.ResumeLayout(False)
    Me.SplitContainer.ResumeLayout(False)
    CType(Me.picBox, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

  End Sub

End Class
