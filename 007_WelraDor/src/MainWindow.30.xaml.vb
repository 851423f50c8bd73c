Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Media.Animation
Imports System.Windows.Markup
Imports System.Printing
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
