Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports System.Drawing.Printing

Imports System.Windows.Media.Animation

Partial Public Class MainWindow


    Inherits System.Windows.Window

End Class
