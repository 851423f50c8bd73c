Imports System
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
