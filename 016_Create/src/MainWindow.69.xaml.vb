Imports System.Printing
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Automation.Peers
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Interop
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Security.Principal
Imports MyTextBox
Imports WPFLibrary
Imports Create.WPFDemo

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
