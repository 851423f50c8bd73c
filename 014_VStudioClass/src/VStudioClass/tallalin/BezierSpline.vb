Imports System.Windows

Namespace VStudioClass.tallalin
''' <summary>
''' Algorithm copied from 
''' http://www.codeproject.com/KB/graphics/BezierSpline.aspx
''' </summary>
Public Class BezierSpline
    ''' <summary>
    ''' Get open-ended Bezier Spline Control Points.
    ''' </summary>
    ''' <param name="knots">Input Knot Bezier spline points.</param>
    ''' <param name="firstControlPoints">Output First Control points
    ''' array of knots.Length - 1 length.</param>
    ''' <param name="secondControlPoints">Output Second Control points
    ''' array of knots.Length - 1 length.</param>
    ''' <exception cref="ArgumentNullException"><paramref name="knots"/>
    ''' parameter must be not null.</exception>
    ''' <exception cref="ArgumentException"><paramref name="knots"/>
    '''  array must contain at least two points.</exception>
    Public Shared Sub GetCurveControlPoints(ByVal knots As Point(), _
       ByRef firstControlPoints As Point(), _
       ByRef secondControlPoints As Point())
        ' A null array is rejected before knots.Length is read.
        If (knots Is Nothing) Then
            Throw New ArgumentNullException("knots")
        End If
        Dim n As Integer = knots.Length - 1
        If (n < 1) Then
            Throw New ArgumentException _
               ("At least two knot points required", "knots")
        End If
        ' Two knots give one segment. The control points sit at the one-third and two-thirds
        ' marks, so knots (0,0) and (3,3) give (1,1) and (2,2).
        If (n = 1) Then
            ' Special case: Bezier curve should be a straight line.
            firstControlPoints = New Point(0) {}
            ' Point is a structure, so assigning X on the array element changes the stored value
            ' in place.
            firstControlPoints(0).X = (2 * knots(0).X + knots(1).X) / 3
            firstControlPoints(0).Y = (2 * knots(0).Y + knots(1).Y) / 3

            ' p2 = 2p1 – p0
            secondControlPoints = New Point(0) {}
            secondControlPoints(0).X = 2 * firstControlPoints(0).X - knots(0).X
            secondControlPoints(0).Y = 2 * firstControlPoints(0).Y - knots(0).Y

            Return
        End If

        ' Calculate first Bezier control points
        ' Right hand side vector
        Dim rhs As Double() = New Double(n - 1) {}

        ' Set right hand side X values
        For i As Integer = 1 To n - 2
            ' Interior rows of the system are x(i-1) + 4x(i) + x(i+1) = 4K(i) + 2K(i+1), where K
            ' is the knots array.
            rhs(i) = 4 * knots(i).X + 2 * knots(i + 1).X
        Next
        rhs(0) = knots(0).X + 2 * knots(1).X
        ' The last row is halved to match the 3.5 diagonal used in GetFirstControlPoints. Changing
        ' one without the other breaks the solution.
        rhs(n - 1) = (8 * knots(n - 1).X + knots(n).X) / 2.0
        ' Get first control points X-values
        Dim x As Double() = GetFirstControlPoints(rhs)

        ' Set right hand side Y values
        For i As Integer = 1 To n - 2
            rhs(i) = 4 * knots(i).Y + 2 * knots(i + 1).Y
        Next
        rhs(0) = knots(0).Y + 2 * knots(1).Y
        rhs(n - 1) = (8 * knots(n - 1).Y + knots(n).Y) / 2.0
        ' Get first control points Y-values
        Dim y As Double() = GetFirstControlPoints(rhs)

        firstControlPoints = New Point(n - 1) {}
        secondControlPoints = New Point(n - 1) {}

        ' Fill output arrays.
        For i As Integer = 0 To n - 1
            ' First control point
            firstControlPoints(i) = New Point(x(i), y(i))
            ' Second control point
            If (i < n - 1) Then
                ' Mirrors the next first control point through the shared knot, so the tangent
                ' stays continuous there.
                secondControlPoints(i) = _
                    New Point(2 * knots(i + 1).X - x(i + 1), 2 * _
                              knots(i + 1).Y - y(i + 1))
            Else
                ' The end point sits midway between the last knot and the last first control
                ' point.
                secondControlPoints(i) = _
                    New Point((knots(n).X + x(n - 1)) / 2.0, (knots(n).Y + y(n - 1)) / _
                              2.0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Solves a tridiagonal system for one of coordinates (x or y) 
    '''  of first Bezier control points.
    ''' </summary>
    ''' <param name="rhs">Right hand side vector.</param>
    ''' <returns>Solution vector .</returns>
    Private Shared Function GetFirstControlPoints(ByVal rhs As Double()) As Double()
        Dim n As Integer = rhs.Length
        Dim x As Double() = New Double(n - 1) {}
        ' Solution vector.
        Dim tmp As Double() = New Double(n - 1) {}
        ' Temp workspace.
        Dim b As Double = 2.0
        ' The diagonals are 2, then 4, then 3.5 at the end, with 1 off the diagonal. The system is
        ' diagonally dominant, so b never reaches zero.
        x(0) = rhs(0) / b
        For i As Integer = 1 To n - 1
            ' Decomposition and forward substitution.
            tmp(i) = 1 / b
            b = If(i < n - 1, 4.0, 3.5) - tmp(i)
            x(i) = (rhs(i) - x(i - 1)) / b
        Next
        ' Runs from the end toward the start, because each x uses the x after it, which has
        ' already been corrected.
        For i As Integer = 1 To n - 1
            x(n - i - 1) -= tmp(n - i) * x(n - i) ' Backsubstitution.
        Next
        Return x
    End Function
End Class
End Namespace
