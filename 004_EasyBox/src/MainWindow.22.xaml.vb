' Declares a private nested segment type that copies its two end points and computes the distance
' between them when constructed.
Option Strict On
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports VStudioClass
Imports MyTextBox
Imports EasyBox.ONCC.SVGC
Imports System.Xml.Linq

Partial Public Class MainWindow
    Inherits Window

#Region " Demo per la visualizzazione dei Punti di controllo "

#Region " Segmento Per demo "
    Private Class Segment
        Public Startp As Point
        Public Endp As Point
        Public Lenght As Double
        Public Sub New(ByVal p1 As Point, ByVal p2 As Point)
            Startp = New Point(p1.X, p1.Y)
            Endp = New Point(p2.X, p2.Y)
            ' Computed once here, e.g. (0,0) to (3,4) gives sqrt(9+16) = 5; later changes to the
            ' public Startp or Endp are not reflected in it.
            Lenght = System.Math.Sqrt((((Endp.X - Startp.X) ^ 2) + ((Endp.Y - Startp.Y) ^ 2)))
        End Sub
    End Class
#End Region
#End Region

End Class
