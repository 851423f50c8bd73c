Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

#Region "Declarations"


#End Region
End Class
