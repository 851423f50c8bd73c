Imports System.Windows

Partial Public Class frmCutting
    Inherits Window

End Class
