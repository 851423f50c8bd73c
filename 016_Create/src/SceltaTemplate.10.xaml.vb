Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Resources
Imports System.Windows.Controls.Image

Imports System.Printing


Partial Public Class SceltaTemplate


    Inherits System.Windows.Window

End Class
