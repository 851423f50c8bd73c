Imports System.IO.Ports
Imports System.Windows.Media.Animation
Imports WelraDor.Communication
Imports WelraDor.Enumerations
Imports System.Windows.Threading
Imports System.Windows
Imports VB = Microsoft.VisualBasic


Partial Public Class MainWindow
    Inherits System.Windows.Window


End Class
