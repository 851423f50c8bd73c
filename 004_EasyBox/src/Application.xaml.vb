Imports System.Windows

Partial Class Application
End Class
