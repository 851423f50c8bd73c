Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Canvas
Imports System.Windows.Media.Effects

Partial Public Class SceltaTemplate
    Inherits System.Windows.Window

End Class
