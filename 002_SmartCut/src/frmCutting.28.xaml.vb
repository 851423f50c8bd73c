Imports System.Windows
Imports System.Windows.Controls
Imports System.Drawing.Printing
Imports System.Windows.Markup
Imports London
Imports VB = Microsoft.VisualBasic
Imports WF = System.Windows.Forms

Partial Public Class frmCutting
    Inherits System.Windows.Window

End Class
