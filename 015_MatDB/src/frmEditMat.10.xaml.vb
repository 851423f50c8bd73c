Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports VStudioClass

Partial Public Class frmEditMat
    Inherits System.Windows.Window

End Class
