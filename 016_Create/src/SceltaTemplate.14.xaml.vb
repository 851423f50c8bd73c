Imports Microsoft.Win32
Imports System.Windows.Markup
Partial Public Class SceltaTemplate
    Inherits System.Windows.Window

End Class
