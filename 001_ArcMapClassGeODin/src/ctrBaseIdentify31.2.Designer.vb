<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrBaseIdentify31
    Inherits System.Windows.Forms.UserControl

    'UserControl1 overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing AndAlso components IsNot Nothing Then
			components.Dispose()
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Wird vom Windows Form-Designer benötigt.

	'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
	'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
	'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		components = New System.ComponentModel.Container
		Me.labelPlaceholder = New System.Windows.Forms.Label
		Me.lblIdentifyFrom = New System.Windows.Forms.Label
		Me.cboIdentifyFrom = New System.Windows.Forms.ComboBox
		Me.cntIdentified = New System.Windows.Forms.SplitContainer
		Me.tvwIdentified = New System.Windows.Forms.TreeView
		Me.panIDNode = New System.Windows.Forms.Panel
		Me.picIDNode = New System.Windows.Forms.PictureBox
		Me.lvwIDNode = New System.Windows.Forms.ListView
		Me.cmnIdentified = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.mitIdentifiedExecute = New System.Windows.Forms.ToolStripMenuItem
		Me.mitIdentifiedSeparator1 = New System.Windows.Forms.ToolStripSeparator
		Me.mitIdentifiedFlash = New System.Windows.Forms.ToolStripMenuItem
		Me.mitIdentifiedeZoomTo = New System.Windows.Forms.ToolStripMenuItem
		Me.mitidentifiedPanTo = New System.Windows.Forms.ToolStripMenuItem
		CType(Me.cntIdentified, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.cntIdentified.Panel1.SuspendLayout()
		Me.cntIdentified.Panel2.SuspendLayout()
		Me.cntIdentified.SuspendLayout()
		CType(Me.picIDNode, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.cmnIdentified.SuspendLayout()
		Me.SuspendLayout()
		'
		'labelPlaceholder
		'
		Me.labelPlaceholder.Dock = System.Windows.Forms.DockStyle.Fill
		Me.labelPlaceholder.Location = New System.Drawing.Point(0, 0)
		Me.labelPlaceholder.Name = "labelPlaceholder"
		Me.labelPlaceholder.Size = New System.Drawing.Size(523, 303)
		Me.labelPlaceholder.TabIndex = 1
		Me.labelPlaceholder.Text = "Place controls on the canvas for your dockable window definition"
		Me.labelPlaceholder.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'lblIdentifyFrom
		'
		Me.lblIdentifyFrom.AutoSize = True
		Me.lblIdentifyFrom.Location = New System.Drawing.Point(3, 7)
		Me.lblIdentifyFrom.Name = "lblIdentifyFrom"
		Me.lblIdentifyFrom.Size = New System.Drawing.Size(67, 13)
		Me.lblIdentifyFrom.TabIndex = 2
		Me.lblIdentifyFrom.Text = "Identify from:"
		'
		'cboIdentifyFrom
		'
		Me.cboIdentifyFrom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cboIdentifyFrom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboIdentifyFrom.FormattingEnabled = True
		Me.cboIdentifyFrom.Location = New System.Drawing.Point(98, 4)
		Me.cboIdentifyFrom.Name = "cboIdentifyFrom"
		Me.cboIdentifyFrom.Size = New System.Drawing.Size(422, 21)
		Me.cboIdentifyFrom.TabIndex = 3
		'
		'cntIdentified
		'
		Me.cntIdentified.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cntIdentified.Location = New System.Drawing.Point(6, 31)
		Me.cntIdentified.Name = "cntIdentified"
		Me.cntIdentified.Orientation = System.Windows.Forms.Orientation.Horizontal
		'
		'cntIdentified.Panel1
		'
		Me.cntIdentified.Panel1.Controls.Add(Me.tvwIdentified)
		'
		'cntIdentified.Panel2
		'
		Me.cntIdentified.Panel2.Controls.Add(Me.panIDNode)
		Me.cntIdentified.Panel2.Controls.Add(Me.picIDNode)
		Me.cntIdentified.Panel2.Controls.Add(Me.lvwIDNode)
		Me.cntIdentified.Size = New System.Drawing.Size(514, 272)
		Me.cntIdentified.SplitterDistance = 97
		Me.cntIdentified.TabIndex = 4
		'
		'tvwIdentified
		'
		Me.tvwIdentified.Dock = System.Windows.Forms.DockStyle.Fill
		Me.tvwIdentified.Location = New System.Drawing.Point(0, 0)
		Me.tvwIdentified.Name = "tvwIdentified"
		Me.tvwIdentified.Size = New System.Drawing.Size(514, 97)
		Me.tvwIdentified.TabIndex = 0
		'
		'panIDNode
		'
		Me.panIDNode.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.panIDNode.Dock = System.Windows.Forms.DockStyle.Fill
		Me.panIDNode.Location = New System.Drawing.Point(0, 0)
		Me.panIDNode.Name = "panIDNode"
		Me.panIDNode.Size = New System.Drawing.Size(514, 171)
		Me.panIDNode.TabIndex = 2
		'
		'picIDNode
		'
		Me.picIDNode.BackColor = System.Drawing.SystemColors.Window
		Me.picIDNode.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.picIDNode.Dock = System.Windows.Forms.DockStyle.Fill
		Me.picIDNode.Location = New System.Drawing.Point(0, 0)
		Me.picIDNode.Name = "picIDNode"
		Me.picIDNode.Size = New System.Drawing.Size(514, 171)
		Me.picIDNode.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
		Me.picIDNode.TabIndex = 1
		Me.picIDNode.TabStop = False
		'
		'lvwIDNode
		'
		Me.lvwIDNode.Dock = System.Windows.Forms.DockStyle.Fill
		Me.lvwIDNode.FullRowSelect = True
		Me.lvwIDNode.GridLines = True
		Me.lvwIDNode.Location = New System.Drawing.Point(0, 0)
		Me.lvwIDNode.Name = "lvwIDNode"
		Me.lvwIDNode.Size = New System.Drawing.Size(514, 171)
		Me.lvwIDNode.TabIndex = 0
		Me.lvwIDNode.UseCompatibleStateImageBehavior = False
		Me.lvwIDNode.View = System.Windows.Forms.View.Details
		'
		'cmnIdentified
		'
		Me.cmnIdentified.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mitIdentifiedExecute, Me.mitIdentifiedSeparator1, Me.mitIdentifiedFlash, Me.mitIdentifiedeZoomTo, Me.mitidentifiedPanTo})
		Me.cmnIdentified.Name = "cmnIdentified"
		Me.cmnIdentified.Size = New System.Drawing.Size(123, 98)
		'
		'mitIdentifiedExecute
		'
		Me.mitIdentifiedExecute.Name = "mitIdentifiedExecute"
		Me.mitIdentifiedExecute.Size = New System.Drawing.Size(122, 22)
		Me.mitIdentifiedExecute.Text = "Jump"
		'
		'mitIdentifiedSeparator1
		'
		Me.mitIdentifiedSeparator1.Name = "mitIdentifiedSeparator1"
		Me.mitIdentifiedSeparator1.Size = New System.Drawing.Size(119, 6)
		'
		'mitIdentifiedFlash
		'
		Me.mitIdentifiedFlash.Name = "mitIdentifiedFlash"
		Me.mitIdentifiedFlash.Size = New System.Drawing.Size(122, 22)
		Me.mitIdentifiedFlash.Text = "Flash"
		'
		'mitIdentifiedeZoomTo
		'
		Me.mitIdentifiedeZoomTo.Name = "mitIdentifiedeZoomTo"
		Me.mitIdentifiedeZoomTo.Size = New System.Drawing.Size(122, 22)
		Me.mitIdentifiedeZoomTo.Text = "Zoom To"
		'
		'mitidentifiedPanTo
		'
		Me.mitidentifiedPanTo.Name = "mitidentifiedPanTo"
		Me.mitidentifiedPanTo.Size = New System.Drawing.Size(122, 22)
		Me.mitidentifiedPanTo.Text = "Pan To"
		'
		'ctrBaseIdentify31
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.cntIdentified)
		Me.Controls.Add(Me.cboIdentifyFrom)
		Me.Controls.Add(Me.lblIdentifyFrom)
		Me.Controls.Add(Me.labelPlaceholder)
		Me.Name = "ctrBaseIdentify31"
		Me.Size = New System.Drawing.Size(523, 303)
		Me.cntIdentified.Panel1.ResumeLayout(False)
		Me.cntIdentified.Panel2.ResumeLayout(False)
		CType(Me.cntIdentified, System.ComponentModel.ISupportInitialize).EndInit()
		Me.cntIdentified.ResumeLayout(False)
		CType(Me.picIDNode, System.ComponentModel.ISupportInitialize).EndInit()
		Me.cmnIdentified.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()

    End Sub

End Class
