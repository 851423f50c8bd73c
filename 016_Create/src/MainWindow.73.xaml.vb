Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports VB = Microsoft.VisualBasic
Imports System.Printing
Imports System.Printing.PrintSystemDesiredAccess
Imports System.Windows
Imports System.Windows.Xps.Packaging
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports System.Threading.Thread
Imports System.Runtime.Serialization.DataContractSerializer
Imports Xceed.Wpf.Toolkit
Imports System.Windows.Controls
Imports System.Windows.Controls.Image
Imports MyToolkit
Imports System.Math


Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
