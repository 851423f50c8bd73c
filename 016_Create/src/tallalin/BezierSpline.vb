Imports System.Runtime.InteropServices
Imports System.Windows

Namespace tallalin
Module BezierSpline
    '''<summary>
    '''This class implements algorithms for the automatic generation of cubic Bezier curves 
    '''from a sequence of points through which the curve should pass through. Auto-generation 
    '''is required because while the Bezier curve is visually pleasing, the control points 
    '''are not intuitively obvious, and the curve shape is hard to predict.     
    '''</summary> 

    Public Sub GetCurveControlPoints(knots As Point(), <Out> ByRef firstControlPoints As Point(), <Out> ByRef secondControlPoints As Point())
        If knots Is Nothing Then Throw New ArgumentNullException("knots")
        ' n counts segments; each output array holds n points.
        Dim n As Integer = knots.Length - 1
        If n < 1 Then Throw New ArgumentException("At least two knot points required", "knots")
        ' Control points sit one third and two thirds along the line; knots (0,0),(3,6) give (1,2)
        ' and (2,4).
        If n = 1 Then
            ' Special case: Bezier curve should be a straight line.
            firstControlPoints = New Point(0) {}
            ' 3P1 = 2P0 + P3
            firstControlPoints(0).X = (2 * knots(0).X + knots(1).X) / 3
            firstControlPoints(0).Y = (2 * knots(0).Y + knots(1).Y) / 3

            secondControlPoints = New Point(0) {}
            ' P2 = 2P1 – P0
            secondControlPoints(0).X = 2 * firstControlPoints(0).X - knots(0).X
            secondControlPoints(0).Y = 2 * firstControlPoints(0).Y - knots(0).Y
            Return
        End If
        Dim rhs As Double() = New Double(n - 1) {}
        'Right hand side for first line
        For i As Integer = 1 To n - 1 - 1
            rhs(i) = 4 * knots(i).X + 2 * knots(i + 1).X
        Next
        rhs(0) = knots(0).X + 2 * knots(1).X
        ' The last equation 2x(n-2) + 7x(n-1) = 8K(n-1) + K(n) is halved to match the 3.5
        ' diagonal.
        rhs(n - 1) = (8 * knots(n - 1).X + knots(n).X) / 2
        ' Get first control points X-values
        Dim x As Double() = GetFirstControlPoints(rhs)

        ' Set right hand side Y-values
        'Right hand side for first line
        For i As Integer = 1 To n - 1 - 1
            ' The solver only reads rhs, so reusing it leaves x unchanged.
            rhs(i) = 4 * knots(i).Y + 2 * knots(i + 1).Y
        Next
        rhs(0) = knots(0).Y + 2 * knots(1).Y
        rhs(n - 1) = (8 * knots(n - 1).Y + knots(n).Y) / 2
        ' Get first control points Y-values
        Dim y As Double() = GetFirstControlPoints(rhs)

        ' Fill output arrays.
        firstControlPoints = New Point(n - 1) {}
        secondControlPoints = New Point(n - 1) {}
        For i As Integer = 0 To n - 1
            ' First control point
            firstControlPoints(i) = New Point(x(i), y(i))
            ' Second control point
            If i < n - 1 Then
                ' Mirrors the next segment's first control point through the shared knot, so
                ' tangents stay continuous.
                secondControlPoints(i) = New Point(2 * knots(i + 1).X - x(i + 1), 2 * knots(i + 1).Y - y(i + 1))
            Else
                ' Midpoint of the end knot and this segment's first control point, giving zero
                ' curvature at the end.
                secondControlPoints(i) = New Point((knots(n).X + x(n - 1)) / 2, (knots(n).Y + y(n - 1)) / 2)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Solves a tridiagonal system by the Thomas algorithm: off-diagonals are 1, and the diagonal
    ''' is 2 in the first row, 4 in middle rows and 3.5 in the last.
    ''' </summary>
    Private Function GetFirstControlPoints(rhs As Double()) As Double()
        Dim n As Integer = rhs.Length
        Dim x As Double() = New Double(n - 1) {}
        ' Solution vector.
        Dim tmp As Double() = New Double(n - 1) {}
        ' Temp workspace.

        Dim b As Double = 2.0
        x(0) = rhs(0) / b
        For i As Integer = 1 To n - 1
            ' Decomposition and forward substitution.
            tmp(i) = 1 / b
            If i < n - 1 Then
                b = 4.0 - tmp(i)
            Else
                b = 3.5 - tmp(i)
            End If
            x(i) = (rhs(i) - x(i - 1)) / b
        Next
        For i As Integer = 1 To n - 1
            x(n - i - 1) -= tmp(n - i) * x(n - i)
        Next
        ' Backsubstitution.

        Return x
    End Function
End Module
End Namespace
