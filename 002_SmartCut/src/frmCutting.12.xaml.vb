Imports System.IO.Ports
Imports System.Windows
Imports System.Windows.Controls
Imports System.Threading.Thread
Imports System.Windows.Threading
Imports System.Data.OleDb
Imports System.ServiceModel
Imports System.Timers
Imports System.Windows.Ink
Imports System.Windows.Markup

Partial Public Class frmCutting
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

End Class
