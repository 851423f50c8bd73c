Imports System
Imports MessageBox = System.Windows.MessageBox
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class frmCutting
    Inherits Global.System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector


End Class
