' Computes a point on a Bézier curve of any degree by weighting each control point with a
' Bernstein polynomial, built from binomial coefficients and factorials.
Imports System.Windows

Namespace VStudioClass
Public Class Bezier

    ' Punti di controllo
    Public Property ControlPoints As List(Of Point)

    Public Sub New(ctrlPts As List(Of Point))
        Me.ControlPoints = ctrlPts
    End Sub

    ' Valore punto sulla curva con u = 0.0 ... 1.0
    Public Function Evaluate(t As Double) As Point
        ' Degree is the point count minus one, so four points give a cubic; with no points the
        ' loop is skipped and (0,0) is returned.
        Dim n As Integer = ControlPoints.Count - 1
        Dim x As Double = 0.0
        Dim y As Double = 0.0
        For i As Integer = 0 To n
            Dim blend As Double = Bernstein(n, i, t)
            x += blend * ControlPoints(i).X
            y += blend * ControlPoints(i).Y
        Next
        Return New Point(x, y)
    End Function

    ' Funzione di base di Bernstein
    Private Function Bernstein(n As Integer, i As Integer, t As Double) As Double
        ' Example: n = 3, i = 1, t = 0.5 gives 3 · 0.5 · 0.25 = 0.375.
        Return Binomial(n, i) * Math.Pow(t, i) * Math.Pow(1 - t, n - i)
    End Function

    ' Coeff. binomiale standard
    Private Function Binomial(n As Integer, k As Integer) As Double
        Return Factorial(n) / (Factorial(k) * Factorial(n - k))
    End Function

    ' Funzione fattoriale
    Private Function Factorial(n As Integer) As Double
        Dim nF As Double = 1
        For i As Integer = 2 To n
            nF *= i
        Next
        Return nF
    End Function

End Class
End Namespace
