Imports Menu = System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Xml.Serialization
Imports System.Windows.Threading
Imports System.Threading.Thread
Imports System
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms



Partial Public Class frmCutting
    Inherits System.Windows.Window

End Class
