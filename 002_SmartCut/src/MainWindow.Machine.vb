' Adds a DoWork event handler to the cutting window that passes the work to DoWork2.
Imports VStudioWDLL
Imports System.Windows.Threading
Imports System.ComponentModel

Partial Public Class frmCutting
    Inherits System.Windows.Window

    Private Sub HandleDoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        ' DoWork2 receives neither sender nor e.
        DoWork2()
    End Sub

End Class
