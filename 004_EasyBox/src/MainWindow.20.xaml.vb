Imports EasyBox.My

Imports System.Threading.Thread


Imports System.IO.Ports
Imports System.Printing

Imports System.Runtime.CompilerServices

Imports System
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls


Imports System.Windows.Annotations
Imports System.Windows.Xps.Packaging

Imports System.Windows.Shapes.Path

Imports System.Windows.Automation
Imports EasyBox.WPFDemo



Partial Public Class MainWindow
    Inherits Window



End Class
