<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl

End Class
