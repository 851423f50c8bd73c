Imports System.Windows

Partial Public Class SceltaTemplate

End Class
