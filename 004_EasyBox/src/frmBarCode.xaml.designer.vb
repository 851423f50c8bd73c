Partial Public Class frmBarCode
End Class
