Imports dorvoNix
Imports System.Drawing

Partial Public Class frmCutting
    Inherits System.Windows.Window

End Class
