Partial Public Class frmCutting

    Inherits System.Windows.Window
    
End Class
