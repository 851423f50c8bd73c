Imports System.Windows.Interop
Imports System.Windows.Media.Animation
Imports dorvoNix


Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
