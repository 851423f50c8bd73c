#Region " Imports "

Imports System.Windows
Imports System.Windows.Controls

#End Region ' Imports

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region " Controlli "

#End Region ' Controlli

End Class
