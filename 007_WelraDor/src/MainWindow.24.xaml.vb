Imports System.Xml.Serialization
Imports System.Threading.Thread
Imports System.Security.Principal
Imports System.Windows.Threading
Imports System.Windows.Controls

Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
