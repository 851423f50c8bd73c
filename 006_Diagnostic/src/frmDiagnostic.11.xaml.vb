Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

End Class
