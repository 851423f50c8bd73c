Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

End Class
