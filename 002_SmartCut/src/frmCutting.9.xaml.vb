Imports System.Windows.Threading
Imports System.Data.OleDb
Imports System.Windows.Interop
Imports System.ServiceModel
Imports System.Windows.Shapes

Partial Public Class frmCutting
    Inherits System.Windows.Window

End Class
