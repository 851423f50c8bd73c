Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region " Codice generato da Progettazione Windows Form "

#End Region

End Class
