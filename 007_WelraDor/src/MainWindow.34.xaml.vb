Imports VsClass

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region " Funzioni Private "

#End Region
End Class
