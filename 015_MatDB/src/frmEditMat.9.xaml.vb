Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class frmEditMat
    Inherits System.Windows.Window

End Class
