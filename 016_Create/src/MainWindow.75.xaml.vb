Imports System.IO.IsolatedStorage
Imports System.Windows
Imports System.Windows.Controls
Imports System.Math
Imports System.Windows.Markup
Imports System.Security.Permissions
Imports System.Windows.Ink
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports VB = Microsoft.VisualBasic
Imports VBE = Microsoft.VisualBasic.ControlChars


Partial Public Class MainWindow
    Inherits Window
    Implements IComponentConnector
End Class
