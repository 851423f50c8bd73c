' Builds a lattice of points spaced Passo apart across a page, with rows counted upward from the
' page's bottom edge. The sized constructor fills Points at once, while the parameterless one
' leaves it empty until GeneraPoints runs.
Imports System.Windows
Public Class Grid
    Public Property Passo As Double
    Public Property Points As List(Of Point)
    Public Sub New()
        Points = New List(Of Point)
    End Sub
    Public Sub New(ByVal pas As Double, ByVal pagesize As Size)
        Me.Passo = pas
        Points = New List(Of Point)
        GeneraPoints(pagesize)
    End Sub
    Public Sub GeneraPoints(ByVal pagesize As Size)
        ' A step of zero or less leaves Points untouched, which is an empty list after either
        ' constructor.
        If Not Passo <= 0 Then
            Dim ii As Integer
            Dim ij As Integer
            Dim ix As Integer
            Dim iy As Integer
            iy = Int(pagesize.Height / Passo)
            ix = Int(pagesize.Width / Passo)
            Points = New List(Of Point)
            For ii = 0 To ix
                For ij = 0 To iy
                    ' For a 100×50 page and step 20, ix is 5 and iy is 2, because Int floors 2.5.
                    ' That gives 6×3 points with Y at 50, 30 and 10.
                    Points.Add(New Point(Passo * ii, pagesize.Height - Passo * ij))
                Next
            Next
        End If
    End Sub
End Class
