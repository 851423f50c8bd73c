''' <summary>
''' Namespace and class name must match x:Class in frmTastaPer0Pezzo.xaml.
''' </summary>
Public Class frmTastaPer0Pezzo
End Class
