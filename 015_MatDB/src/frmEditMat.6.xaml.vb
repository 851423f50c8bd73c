Imports VS = VStudioClass

Partial Public Class frmEditMat
    Inherits System.Windows.Window

End Class
