Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Definizione"
    'dichiarazione attributi della classe
#End Region
End Class
