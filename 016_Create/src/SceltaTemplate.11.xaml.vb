Imports System.Windows.Media.Effects
Imports System.windows.controls
Imports System.Windows.Controls.Primitives

Partial Public Class SceltaTemplate
    Inherits System.Windows.Window

End Class
