Imports System.Windows.Threading
Imports VB = Microsoft.VisualBasic
Imports VS.Object

Partial Public Class frmCutting
    Inherits System.Windows.Window


#Region "inizializzazione"

#End Region

End Class
