Partial Public Class frmColoriAssociati
End Class
