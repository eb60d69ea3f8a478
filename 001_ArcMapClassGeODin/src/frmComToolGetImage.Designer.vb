<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmComToolGetImage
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmComToolGetImage))
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.btnAccept = New System.Windows.Forms.Button()
    Me.btnCancel = New System.Windows.Forms.Button()
    Me.labPropQryName = New System.Windows.Forms.Label()
    Me.labPropGloFile = New System.Windows.Forms.Label()
    Me.labPropLyrName = New System.Windows.Forms.Label()
    Me.txtLyrName = New System.Windows.Forms.TextBox()
    Me.labPropGraSize = New System.Windows.Forms.Label()
    Me.labPropGraAnchorPnt = New System.Windows.Forms.Label()
    Me.btnTopLeftCorner = New System.Windows.Forms.Button()
    Me.btnLeftMidPoint = New System.Windows.Forms.Button()
    Me.btnBottomLeftCorner = New System.Windows.Forms.Button()
    Me.btnTopMidPoint = New System.Windows.Forms.Button()
    Me.btnCenterPoint = New System.Windows.Forms.Button()
    Me.btnBottomMidPoint = New System.Windows.Forms.Button()
    Me.btnTopRightCorner = New System.Windows.Forms.Button()
    Me.btnRightMidPoint = New System.Windows.Forms.Button()
    Me.btnBottomRightCorner = New System.Windows.Forms.Button()
    Me.labPropGraXOffset = New System.Windows.Forms.Label()
    Me.labPropGraYOffset = New System.Windows.Forms.Label()
    Me.txtGraSize = New System.Windows.Forms.TextBox()
    Me.txtGraXOffset = New System.Windows.Forms.TextBox()
    Me.txtGraYOffset = New System.Windows.Forms.TextBox()
    Me.btnGloDialog = New System.Windows.Forms.Button()
    Me.txtGloFile = New System.Windows.Forms.TextBox()
    Me.txtQryName = New System.Windows.Forms.TextBox()
    Me.labPropGlxScale = New System.Windows.Forms.Label()
    Me.labPropGlxPageNo = New System.Windows.Forms.Label()
    Me.txtGlxScale = New System.Windows.Forms.TextBox()
    Me.txtGlxPageNo = New System.Windows.Forms.TextBox()
    Me.Help = New System.Windows.Forms.HelpProvider()
    Me.TableLayoutPanel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'TableLayoutPanel1
    '
    resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
    Me.TableLayoutPanel1.Controls.Add(Me.btnAccept, 0, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.btnCancel, 1, 0)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    '
    'btnAccept
    '
    resources.ApplyResources(Me.btnAccept, "btnAccept")
    Me.btnAccept.Name = "btnAccept"
    '
    'btnCancel
    '
    resources.ApplyResources(Me.btnCancel, "btnCancel")
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.Name = "btnCancel"
    '
    'labPropQryName
    '
    resources.ApplyResources(Me.labPropQryName, "labPropQryName")
    Me.Help.SetHelpKeyword(Me.labPropQryName, resources.GetString("labPropQryName.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.labPropQryName, CType(resources.GetObject("labPropQryName.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.labPropQryName.MinimumSize = New System.Drawing.Size(75, 0)
    Me.labPropQryName.Name = "labPropQryName"
    Me.Help.SetShowHelp(Me.labPropQryName, CType(resources.GetObject("labPropQryName.ShowHelp"), Boolean))
    '
    'labPropGloFile
    '
    resources.ApplyResources(Me.labPropGloFile, "labPropGloFile")
    Me.Help.SetHelpKeyword(Me.labPropGloFile, resources.GetString("labPropGloFile.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.labPropGloFile, CType(resources.GetObject("labPropGloFile.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.labPropGloFile.MinimumSize = New System.Drawing.Size(75, 0)
    Me.labPropGloFile.Name = "labPropGloFile"
    Me.Help.SetShowHelp(Me.labPropGloFile, CType(resources.GetObject("labPropGloFile.ShowHelp"), Boolean))
    '
    'labPropLyrName
    '
    resources.ApplyResources(Me.labPropLyrName, "labPropLyrName")
    Me.Help.SetHelpNavigator(Me.labPropLyrName, CType(resources.GetObject("labPropLyrName.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.Help.SetHelpString(Me.labPropLyrName, resources.GetString("labPropLyrName.HelpString"))
    Me.labPropLyrName.MinimumSize = New System.Drawing.Size(75, 0)
    Me.labPropLyrName.Name = "labPropLyrName"
    Me.Help.SetShowHelp(Me.labPropLyrName, CType(resources.GetObject("labPropLyrName.ShowHelp"), Boolean))
    '
    'txtLyrName
    '
    Me.Help.SetHelpNavigator(Me.txtLyrName, CType(resources.GetObject("txtLyrName.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.Help.SetHelpString(Me.txtLyrName, resources.GetString("txtLyrName.HelpString"))
    resources.ApplyResources(Me.txtLyrName, "txtLyrName")
    Me.txtLyrName.MinimumSize = New System.Drawing.Size(300, 4)
    Me.txtLyrName.Name = "txtLyrName"
    Me.Help.SetShowHelp(Me.txtLyrName, CType(resources.GetObject("txtLyrName.ShowHelp"), Boolean))
    '
    'labPropGraSize
    '
    resources.ApplyResources(Me.labPropGraSize, "labPropGraSize")
    Me.Help.SetHelpNavigator(Me.labPropGraSize, CType(resources.GetObject("labPropGraSize.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.Help.SetHelpString(Me.labPropGraSize, resources.GetString("labPropGraSize.HelpString"))
    Me.labPropGraSize.MinimumSize = New System.Drawing.Size(75, 0)
    Me.labPropGraSize.Name = "labPropGraSize"
    Me.Help.SetShowHelp(Me.labPropGraSize, CType(resources.GetObject("labPropGraSize.ShowHelp"), Boolean))
    '
    'labPropGraAnchorPnt
    '
    resources.ApplyResources(Me.labPropGraAnchorPnt, "labPropGraAnchorPnt")
    Me.Help.SetHelpNavigator(Me.labPropGraAnchorPnt, CType(resources.GetObject("labPropGraAnchorPnt.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.Help.SetHelpString(Me.labPropGraAnchorPnt, resources.GetString("labPropGraAnchorPnt.HelpString"))
    Me.labPropGraAnchorPnt.MinimumSize = New System.Drawing.Size(75, 0)
    Me.labPropGraAnchorPnt.Name = "labPropGraAnchorPnt"
    Me.Help.SetShowHelp(Me.labPropGraAnchorPnt, CType(resources.GetObject("labPropGraAnchorPnt.ShowHelp"), Boolean))
    '
    'btnTopLeftCorner
    '
    Me.btnTopLeftCorner.BackColor = System.Drawing.SystemColors.Control
    Me.btnTopLeftCorner.FlatAppearance.BorderColor = System.Drawing.Color.Black
    Me.Help.SetHelpKeyword(Me.btnTopLeftCorner, resources.GetString("btnTopLeftCorner.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.btnTopLeftCorner, CType(resources.GetObject("btnTopLeftCorner.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.btnTopLeftCorner, "btnTopLeftCorner")
    Me.btnTopLeftCorner.Name = "btnTopLeftCorner"
    Me.Help.SetShowHelp(Me.btnTopLeftCorner, CType(resources.GetObject("btnTopLeftCorner.ShowHelp"), Boolean))
    Me.btnTopLeftCorner.TabStop = False
    Me.btnTopLeftCorner.UseVisualStyleBackColor = False
    '
    'btnLeftMidPoint
    '
    Me.btnLeftMidPoint.BackColor = System.Drawing.SystemColors.Control
    Me.Help.SetHelpKeyword(Me.btnLeftMidPoint, resources.GetString("btnLeftMidPoint.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.btnLeftMidPoint, CType(resources.GetObject("btnLeftMidPoint.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.btnLeftMidPoint, "btnLeftMidPoint")
    Me.btnLeftMidPoint.Name = "btnLeftMidPoint"
    Me.Help.SetShowHelp(Me.btnLeftMidPoint, CType(resources.GetObject("btnLeftMidPoint.ShowHelp"), Boolean))
    Me.btnLeftMidPoint.TabStop = False
    Me.btnLeftMidPoint.UseVisualStyleBackColor = False
    '
    'btnBottomLeftCorner
    '
    Me.btnBottomLeftCorner.BackColor = System.Drawing.SystemColors.Control
    Me.Help.SetHelpKeyword(Me.btnBottomLeftCorner, resources.GetString("btnBottomLeftCorner.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.btnBottomLeftCorner, CType(resources.GetObject("btnBottomLeftCorner.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.btnBottomLeftCorner, "btnBottomLeftCorner")
    Me.btnBottomLeftCorner.Name = "btnBottomLeftCorner"
    Me.Help.SetShowHelp(Me.btnBottomLeftCorner, CType(resources.GetObject("btnBottomLeftCorner.ShowHelp"), Boolean))
    Me.btnBottomLeftCorner.TabStop = False
    Me.btnBottomLeftCorner.UseVisualStyleBackColor = False
    '
    'btnTopMidPoint
    '
    Me.btnTopMidPoint.BackColor = System.Drawing.SystemColors.Control
    Me.Help.SetHelpKeyword(Me.btnTopMidPoint, resources.GetString("btnTopMidPoint.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.btnTopMidPoint, CType(resources.GetObject("btnTopMidPoint.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.btnTopMidPoint, "btnTopMidPoint")
    Me.btnTopMidPoint.Name = "btnTopMidPoint"
    Me.Help.SetShowHelp(Me.btnTopMidPoint, CType(resources.GetObject("btnTopMidPoint.ShowHelp"), Boolean))
    Me.btnTopMidPoint.TabStop = False
    Me.btnTopMidPoint.UseVisualStyleBackColor = False
    '
    'btnCenterPoint
    '
    Me.btnCenterPoint.BackColor = System.Drawing.SystemColors.Control
    Me.Help.SetHelpKeyword(Me.btnCenterPoint, resources.GetString("btnCenterPoint.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.btnCenterPoint, CType(resources.GetObject("btnCenterPoint.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.btnCenterPoint, "btnCenterPoint")
    Me.btnCenterPoint.Name = "btnCenterPoint"
    Me.Help.SetShowHelp(Me.btnCenterPoint, CType(resources.GetObject("btnCenterPoint.ShowHelp"), Boolean))
    Me.btnCenterPoint.TabStop = False
    Me.btnCenterPoint.UseVisualStyleBackColor = False
    '
    'btnBottomMidPoint
    '
    Me.btnBottomMidPoint.BackColor = System.Drawing.SystemColors.Control
    Me.Help.SetHelpKeyword(Me.btnBottomMidPoint, resources.GetString("btnBottomMidPoint.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.btnBottomMidPoint, CType(resources.GetObject("btnBottomMidPoint.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.btnBottomMidPoint, "btnBottomMidPoint")
    Me.btnBottomMidPoint.Name = "btnBottomMidPoint"
    Me.Help.SetShowHelp(Me.btnBottomMidPoint, CType(resources.GetObject("btnBottomMidPoint.ShowHelp"), Boolean))
    Me.btnBottomMidPoint.TabStop = False
    Me.btnBottomMidPoint.UseVisualStyleBackColor = False
    '
    'btnTopRightCorner
    '
    Me.btnTopRightCorner.BackColor = System.Drawing.SystemColors.Control
    Me.Help.SetHelpKeyword(Me.btnTopRightCorner, resources.GetString("btnTopRightCorner.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.btnTopRightCorner, CType(resources.GetObject("btnTopRightCorner.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.btnTopRightCorner, "btnTopRightCorner")
    Me.btnTopRightCorner.Name = "btnTopRightCorner"
    Me.Help.SetShowHelp(Me.btnTopRightCorner, CType(resources.GetObject("btnTopRightCorner.ShowHelp"), Boolean))
    Me.btnTopRightCorner.TabStop = False
    Me.btnTopRightCorner.UseVisualStyleBackColor = False
    '
    'btnRightMidPoint
    '
    Me.btnRightMidPoint.BackColor = System.Drawing.SystemColors.Control
    Me.Help.SetHelpKeyword(Me.btnRightMidPoint, resources.GetString("btnRightMidPoint.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.btnRightMidPoint, CType(resources.GetObject("btnRightMidPoint.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.btnRightMidPoint, "btnRightMidPoint")
    Me.btnRightMidPoint.Name = "btnRightMidPoint"
    Me.Help.SetShowHelp(Me.btnRightMidPoint, CType(resources.GetObject("btnRightMidPoint.ShowHelp"), Boolean))
    Me.btnRightMidPoint.TabStop = False
    Me.btnRightMidPoint.UseVisualStyleBackColor = False
    '
    'btnBottomRightCorner
    '
    Me.btnBottomRightCorner.BackColor = System.Drawing.SystemColors.Control
    Me.Help.SetHelpKeyword(Me.btnBottomRightCorner, resources.GetString("btnBottomRightCorner.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.btnBottomRightCorner, CType(resources.GetObject("btnBottomRightCorner.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.btnBottomRightCorner, "btnBottomRightCorner")
    Me.btnBottomRightCorner.Name = "btnBottomRightCorner"
    Me.Help.SetShowHelp(Me.btnBottomRightCorner, CType(resources.GetObject("btnBottomRightCorner.ShowHelp"), Boolean))
    Me.btnBottomRightCorner.TabStop = False
    Me.btnBottomRightCorner.UseVisualStyleBackColor = False
    '
    'labPropGraXOffset
    '
    resources.ApplyResources(Me.labPropGraXOffset, "labPropGraXOffset")
    Me.Help.SetHelpNavigator(Me.labPropGraXOffset, CType(resources.GetObject("labPropGraXOffset.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.Help.SetHelpString(Me.labPropGraXOffset, resources.GetString("labPropGraXOffset.HelpString"))
    Me.labPropGraXOffset.MinimumSize = New System.Drawing.Size(75, 0)
    Me.labPropGraXOffset.Name = "labPropGraXOffset"
    Me.Help.SetShowHelp(Me.labPropGraXOffset, CType(resources.GetObject("labPropGraXOffset.ShowHelp"), Boolean))
    '
    'labPropGraYOffset
    '
    resources.ApplyResources(Me.labPropGraYOffset, "labPropGraYOffset")
    Me.Help.SetHelpKeyword(Me.labPropGraYOffset, resources.GetString("labPropGraYOffset.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.labPropGraYOffset, CType(resources.GetObject("labPropGraYOffset.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.labPropGraYOffset.MinimumSize = New System.Drawing.Size(75, 0)
    Me.labPropGraYOffset.Name = "labPropGraYOffset"
    Me.Help.SetShowHelp(Me.labPropGraYOffset, CType(resources.GetObject("labPropGraYOffset.ShowHelp"), Boolean))
    '
    'txtGraSize
    '
    Me.Help.SetHelpNavigator(Me.txtGraSize, CType(resources.GetObject("txtGraSize.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.Help.SetHelpString(Me.txtGraSize, resources.GetString("txtGraSize.HelpString"))
    resources.ApplyResources(Me.txtGraSize, "txtGraSize")
    Me.txtGraSize.MinimumSize = New System.Drawing.Size(100, 4)
    Me.txtGraSize.Name = "txtGraSize"
    Me.Help.SetShowHelp(Me.txtGraSize, CType(resources.GetObject("txtGraSize.ShowHelp"), Boolean))
    '
    'txtGraXOffset
    '
    Me.Help.SetHelpKeyword(Me.txtGraXOffset, resources.GetString("txtGraXOffset.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.txtGraXOffset, CType(resources.GetObject("txtGraXOffset.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.txtGraXOffset, "txtGraXOffset")
    Me.txtGraXOffset.MinimumSize = New System.Drawing.Size(100, 4)
    Me.txtGraXOffset.Name = "txtGraXOffset"
    Me.Help.SetShowHelp(Me.txtGraXOffset, CType(resources.GetObject("txtGraXOffset.ShowHelp"), Boolean))
    '
    'txtGraYOffset
    '
    Me.Help.SetHelpKeyword(Me.txtGraYOffset, resources.GetString("txtGraYOffset.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.txtGraYOffset, CType(resources.GetObject("txtGraYOffset.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.txtGraYOffset, "txtGraYOffset")
    Me.txtGraYOffset.MinimumSize = New System.Drawing.Size(100, 4)
    Me.txtGraYOffset.Name = "txtGraYOffset"
    Me.Help.SetShowHelp(Me.txtGraYOffset, CType(resources.GetObject("txtGraYOffset.ShowHelp"), Boolean))
    '
    'btnGloDialog
    '
    Me.Help.SetHelpKeyword(Me.btnGloDialog, resources.GetString("btnGloDialog.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.btnGloDialog, CType(resources.GetObject("btnGloDialog.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.btnGloDialog.Image = My.Resources.Resources.CommonOpen_16
    resources.ApplyResources(Me.btnGloDialog, "btnGloDialog")
    Me.btnGloDialog.Name = "btnGloDialog"
    Me.Help.SetShowHelp(Me.btnGloDialog, CType(resources.GetObject("btnGloDialog.ShowHelp"), Boolean))
    Me.btnGloDialog.TabStop = False
    Me.btnGloDialog.UseVisualStyleBackColor = True
    '
    'txtGloFile
    '
    Me.Help.SetHelpKeyword(Me.txtGloFile, resources.GetString("txtGloFile.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.txtGloFile, CType(resources.GetObject("txtGloFile.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.txtGloFile, "txtGloFile")
    Me.txtGloFile.MinimumSize = New System.Drawing.Size(300, 4)
    Me.txtGloFile.Name = "txtGloFile"
    Me.Help.SetShowHelp(Me.txtGloFile, CType(resources.GetObject("txtGloFile.ShowHelp"), Boolean))
    '
    'txtQryName
    '
    Me.Help.SetHelpKeyword(Me.txtQryName, resources.GetString("txtQryName.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.txtQryName, CType(resources.GetObject("txtQryName.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    resources.ApplyResources(Me.txtQryName, "txtQryName")
    Me.txtQryName.MinimumSize = New System.Drawing.Size(300, 4)
    Me.txtQryName.Name = "txtQryName"
    Me.txtQryName.ReadOnly = True
    Me.Help.SetShowHelp(Me.txtQryName, CType(resources.GetObject("txtQryName.ShowHelp"), Boolean))
    Me.txtQryName.TabStop = False
    '
    'labPropGlxScale
    '
    resources.ApplyResources(Me.labPropGlxScale, "labPropGlxScale")
    Me.Help.SetHelpKeyword(Me.labPropGlxScale, resources.GetString("labPropGlxScale.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me.labPropGlxScale, CType(resources.GetObject("labPropGlxScale.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.labPropGlxScale.MinimumSize = New System.Drawing.Size(75, 0)
    Me.labPropGlxScale.Name = "labPropGlxScale"
    Me.Help.SetShowHelp(Me.labPropGlxScale, CType(resources.GetObject("labPropGlxScale.ShowHelp"), Boolean))
    '
    'labPropGlxPageNo
    '
    resources.ApplyResources(Me.labPropGlxPageNo, "labPropGlxPageNo")
    Me.Help.SetHelpNavigator(Me.labPropGlxPageNo, CType(resources.GetObject("labPropGlxPageNo.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.Help.SetHelpString(Me.labPropGlxPageNo, resources.GetString("labPropGlxPageNo.HelpString"))
    Me.labPropGlxPageNo.MinimumSize = New System.Drawing.Size(75, 0)
    Me.labPropGlxPageNo.Name = "labPropGlxPageNo"
    Me.Help.SetShowHelp(Me.labPropGlxPageNo, CType(resources.GetObject("labPropGlxPageNo.ShowHelp"), Boolean))
    '
    'txtGlxScale
    '
    Me.Help.SetHelpNavigator(Me.txtGlxScale, CType(resources.GetObject("txtGlxScale.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.Help.SetHelpString(Me.txtGlxScale, resources.GetString("txtGlxScale.HelpString"))
    resources.ApplyResources(Me.txtGlxScale, "txtGlxScale")
    Me.txtGlxScale.MinimumSize = New System.Drawing.Size(100, 4)
    Me.txtGlxScale.Name = "txtGlxScale"
    Me.Help.SetShowHelp(Me.txtGlxScale, CType(resources.GetObject("txtGlxScale.ShowHelp"), Boolean))
    '
    'txtGlxPageNo
    '
    Me.Help.SetHelpNavigator(Me.txtGlxPageNo, CType(resources.GetObject("txtGlxPageNo.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.Help.SetHelpString(Me.txtGlxPageNo, resources.GetString("txtGlxPageNo.HelpString"))
    resources.ApplyResources(Me.txtGlxPageNo, "txtGlxPageNo")
    Me.txtGlxPageNo.MinimumSize = New System.Drawing.Size(100, 4)
    Me.txtGlxPageNo.Name = "txtGlxPageNo"
    Me.Help.SetShowHelp(Me.txtGlxPageNo, CType(resources.GetObject("txtGlxPageNo.ShowHelp"), Boolean))
    Me.txtGlxPageNo.TabStop = False
    '
    'Help
    '
    resources.ApplyResources(Me.Help, "Help")
    '
    'frmComToolGetImage
    '
    Me.AcceptButton = Me.btnAccept
    resources.ApplyResources(Me, "$this")
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.CancelButton = Me.btnCancel
    Me.Controls.Add(Me.txtGlxPageNo)
    Me.Controls.Add(Me.txtGlxScale)
    Me.Controls.Add(Me.labPropGlxPageNo)
    Me.Controls.Add(Me.labPropGlxScale)
    Me.Controls.Add(Me.txtQryName)
    Me.Controls.Add(Me.txtGloFile)
    Me.Controls.Add(Me.btnGloDialog)
    Me.Controls.Add(Me.txtGraYOffset)
    Me.Controls.Add(Me.txtGraXOffset)
    Me.Controls.Add(Me.txtGraSize)
    Me.Controls.Add(Me.labPropGraYOffset)
    Me.Controls.Add(Me.labPropGraXOffset)
    Me.Controls.Add(Me.btnBottomRightCorner)
    Me.Controls.Add(Me.btnRightMidPoint)
    Me.Controls.Add(Me.btnTopRightCorner)
    Me.Controls.Add(Me.btnBottomMidPoint)
    Me.Controls.Add(Me.btnCenterPoint)
    Me.Controls.Add(Me.btnTopMidPoint)
    Me.Controls.Add(Me.btnBottomLeftCorner)
    Me.Controls.Add(Me.btnLeftMidPoint)
    Me.Controls.Add(Me.btnTopLeftCorner)
    Me.Controls.Add(Me.labPropGraAnchorPnt)
    Me.Controls.Add(Me.labPropGraSize)
    Me.Controls.Add(Me.txtLyrName)
    Me.Controls.Add(Me.labPropLyrName)
    Me.Controls.Add(Me.labPropGloFile)
    Me.Controls.Add(Me.labPropQryName)
    Me.Controls.Add(Me.TableLayoutPanel1)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.Help.SetHelpKeyword(Me, resources.GetString("$this.HelpKeyword"))
    Me.Help.SetHelpNavigator(Me, CType(resources.GetObject("$this.HelpNavigator"), System.Windows.Forms.HelpNavigator))
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmComToolGetImage"
    Me.Help.SetShowHelp(Me, CType(resources.GetObject("$this.ShowHelp"), Boolean))
    Me.ShowInTaskbar = False
    Me.TableLayoutPanel1.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents btnAccept As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents labPropQryName As System.Windows.Forms.Label
  Friend WithEvents labPropGloFile As System.Windows.Forms.Label
  Friend WithEvents labPropLyrName As System.Windows.Forms.Label
  Friend WithEvents txtLyrName As System.Windows.Forms.TextBox
  Friend WithEvents labPropGraSize As System.Windows.Forms.Label
  Friend WithEvents labPropGraAnchorPnt As System.Windows.Forms.Label
  Friend WithEvents btnTopLeftCorner As System.Windows.Forms.Button
  Friend WithEvents btnLeftMidPoint As System.Windows.Forms.Button
  Friend WithEvents btnBottomLeftCorner As System.Windows.Forms.Button
  Friend WithEvents btnTopMidPoint As System.Windows.Forms.Button
  Friend WithEvents btnCenterPoint As System.Windows.Forms.Button
  Friend WithEvents btnBottomMidPoint As System.Windows.Forms.Button
  Friend WithEvents btnTopRightCorner As System.Windows.Forms.Button
  Friend WithEvents btnRightMidPoint As System.Windows.Forms.Button
  Friend WithEvents btnBottomRightCorner As System.Windows.Forms.Button
  Friend WithEvents labPropGraXOffset As System.Windows.Forms.Label
  Friend WithEvents labPropGraYOffset As System.Windows.Forms.Label
  Friend WithEvents txtGraSize As System.Windows.Forms.TextBox
  Friend WithEvents txtGraXOffset As System.Windows.Forms.TextBox
  Friend WithEvents txtGraYOffset As System.Windows.Forms.TextBox
  Friend WithEvents btnGloDialog As System.Windows.Forms.Button
  Friend WithEvents txtGloFile As System.Windows.Forms.TextBox
  Friend WithEvents txtQryName As System.Windows.Forms.TextBox
  Friend WithEvents labPropGlxScale As System.Windows.Forms.Label
  Friend WithEvents labPropGlxPageNo As System.Windows.Forms.Label
  Friend WithEvents txtGlxScale As System.Windows.Forms.TextBox
  Friend WithEvents txtGlxPageNo As System.Windows.Forms.TextBox
  Friend WithEvents Help As System.Windows.Forms.HelpProvider
End Class
