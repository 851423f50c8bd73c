Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Data.OleDb
Imports Microsoft.Win32

Partial Public Class frmEditMat
    Inherits System.Windows.Window

End Class
