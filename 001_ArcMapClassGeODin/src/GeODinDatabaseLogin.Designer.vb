<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GeODinDatabaseLogin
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GeODinDatabaseLogin))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.GrpDbName = New System.Windows.Forms.GroupBox()
        Me.txtName = New System.Windows.Forms.Label()
        Me.LblName = New System.Windows.Forms.Label()
        Me.GrpBoxLogin = New System.Windows.Forms.GroupBox()
        Me.txtPwd = New System.Windows.Forms.TextBox()
        Me.txtUsr = New System.Windows.Forms.TextBox()
        Me.LblPwd = New System.Windows.Forms.Label()
        Me.LblUsr = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GrpDbName.SuspendLayout()
        Me.GrpBoxLogin.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'OK_Button
        '
        resources.ApplyResources(Me.OK_Button, "OK_Button")
        Me.OK_Button.Name = "OK_Button"
        '
        'Cancel_Button
        '
        resources.ApplyResources(Me.Cancel_Button, "Cancel_Button")
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Name = "Cancel_Button"
        '
        'GrpDbName
        '
        resources.ApplyResources(Me.GrpDbName, "GrpDbName")
        Me.GrpDbName.Controls.Add(Me.txtName)
        Me.GrpDbName.Controls.Add(Me.LblName)
        Me.GrpDbName.Name = "GrpDbName"
        Me.GrpDbName.TabStop = False
        '
        'txtName
        '
        resources.ApplyResources(Me.txtName, "txtName")
        Me.txtName.Name = "txtName"
        '
        'LblName
        '
        resources.ApplyResources(Me.LblName, "LblName")
        Me.LblName.Name = "LblName"
        '
        'GrpBoxLogin
        '
        resources.ApplyResources(Me.GrpBoxLogin, "GrpBoxLogin")
        Me.GrpBoxLogin.Controls.Add(Me.txtPwd)
        Me.GrpBoxLogin.Controls.Add(Me.txtUsr)
        Me.GrpBoxLogin.Controls.Add(Me.LblPwd)
        Me.GrpBoxLogin.Controls.Add(Me.LblUsr)
        Me.GrpBoxLogin.Name = "GrpBoxLogin"
        Me.GrpBoxLogin.TabStop = False
        '
        'txtPwd
        '
        resources.ApplyResources(Me.txtPwd, "txtPwd")
        Me.txtPwd.Name = "txtPwd"
        '
        'txtUsr
        '
        resources.ApplyResources(Me.txtUsr, "txtUsr")
        Me.txtUsr.Name = "txtUsr"
        '
        'LblPwd
        '
        resources.ApplyResources(Me.LblPwd, "LblPwd")
        Me.LblPwd.Name = "LblPwd"
        '
        'LblUsr
        '
        resources.ApplyResources(Me.LblUsr, "LblUsr")
        Me.LblUsr.Name = "LblUsr"
        '
        'GeODinDatabaseLogin
        '
        Me.AcceptButton = Me.OK_Button
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.Controls.Add(Me.GrpBoxLogin)
        Me.Controls.Add(Me.GrpDbName)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GeODinDatabaseLogin"
        Me.ShowInTaskbar = False
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GrpDbName.ResumeLayout(False)
        Me.GrpDbName.PerformLayout()
        Me.GrpBoxLogin.ResumeLayout(False)
        Me.GrpBoxLogin.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents GrpDbName As System.Windows.Forms.GroupBox
    Friend WithEvents LblName As System.Windows.Forms.Label
    Friend WithEvents GrpBoxLogin As System.Windows.Forms.GroupBox
    Friend WithEvents txtPwd As System.Windows.Forms.TextBox
    Friend WithEvents txtUsr As System.Windows.Forms.TextBox
    Friend WithEvents LblPwd As System.Windows.Forms.Label
    Friend WithEvents LblUsr As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.Label
End Class
