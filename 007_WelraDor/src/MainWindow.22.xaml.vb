Imports VB = Microsoft.VisualBasic
Imports System.Security
Imports System.Windows.Markup
Imports System.Security.Cryptography

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
