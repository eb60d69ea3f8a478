<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GeODinDockableWindow
    Inherits System.Windows.Forms.UserControl

End Class
