''' <summary>
''' Checks Varie's geometry helpers against hand-worked points: circles through three points, line
''' meetings, directions, offset points and ellipse points.
''' </summary>
Public Class VarieTests
    Private Shared Sub Near(expected As Point, actual As Point)
        Assert.Equal(expected.X, actual.X, 6)
        Assert.Equal(expected.Y, actual.Y, 6)
    End Sub

    <Fact>
    Public Sub ArcoPer3PuntiFindsCentreAndRadius()
        Dim p0 As Point, r As Double
        ' All three points lie on the circle of centre (5,5) and radius 3, which come back through
        ' the last two arguments.
        Varie.ArcoPer3Punti(New Point(8, 5), New Point(5, 8), New Point(2, 5), p0, r)
        Near(New Point(5, 5), p0)
        Assert.Equal(3.0, r, 6)
    End Sub

    <Fact>
    Public Sub LinesMeet()
        ' Read as a x + b y + c = 0, the lines x - y = 0 and x + y - 2 = 0 meet at (1,1).
        Near(New Point(1, 1), Varie.IntersezioneTraDueRette(1, -1, 0, 1, 1, -2))
        ' Parallel lines give the origin.
        Near(New Point(0, 0), Varie.IntersezioneTraDueRette(1, -1, 0, 2, -2, 5))
        ' The four numbers fit y = 2x - 2 against y = -x + 7: 2x - 2 = -x + 7 gives x = 3, y = 4.
        Near(New Point(3, 4), Varie.IntersezioneTraDueRette(2.0, -2.0, -1.0, 7.0))
        Dim r = Varie.RettaPerDuePunti(New Point(0, 0), New Point(2, 2))
        Near(New Point(5, 5), Varie.IntersezioneTraDueRetteUnaVerticale(r, 5))
        ' A vertical pair is nudged, so the slope stays finite.
        Dim v = Varie.RettaPerDuePunti(New Point(0, 0), New Point(0, 5))
        Assert.Equal(-5000.0, v(3), 6)
    End Sub

    <Fact>
    Public Sub DirezioneCoversEveryQuadrant()
        Dim o As New Point(0, 0)
        ' Angles grow from +X towards -Y, counterclockwise as seen on a Y-down screen.
        Assert.Equal(0.0, Varie.Direzione(o, New Point(1, 0)), 6)
        Assert.Equal(45.0, Varie.Direzione(o, New Point(1, -1)), 6)
        Assert.Equal(90.0, Varie.Direzione(o, New Point(0, -1)), 6)
        Assert.Equal(135.0, Varie.Direzione(o, New Point(-1, -1)), 6)
        Assert.Equal(180.0, Varie.Direzione(o, New Point(-1, 0)), 6)
        Assert.Equal(225.0, Varie.Direzione(o, New Point(-1, 1)), 6)
        Assert.Equal(270.0, Varie.Direzione(o, New Point(0, 1)), 6)
        Assert.Equal(315.0, Varie.Direzione(o, New Point(1, 1)), 6)
    End Sub

    <Fact>
    Public Sub GetParallelPointMitresCornersAndShiftsOpenEnds()
        Dim sq As New List(Of Point) From {New Point(0, 0), New Point(10, 0), New Point(10, 10), New Point(0, 10)}
        ' Closed, a point is where both neighbouring sides, shifted 1 into the square, meet; open,
        ' an end point only moves 1 along its own side's normal.
        Near(New Point(1, 1), Varie.GetParallelPoint(sq, 0, 1, True))
        Near(New Point(9, 9), Varie.GetParallelPoint(sq, 2, 1, True))
        Near(New Point(0, 1), Varie.GetParallelPoint(sq, 0, 1, False))
        Near(New Point(0, 9), Varie.GetParallelPoint(sq, 3, 1, False))
    End Sub

    <Fact>
    Public Sub ArcThroughThreePointsPassesTheMiddlePastASemicircle()
        ' 0, 160 and 120 degrees on a circle of radius 10: the arc runs 240 degrees the falling
        ' way, and the middle point lies 200 degrees along it from the first.
        Dim c As New Point(0, 0)
        ' Seven points from 0 in steps of -40 degrees: index 5 sits at -200, which is 160, and
        ' index 6 at -240, which is 120.
        Dim pts = Varie.GeneraPuntiArcoPerTrePunti(Varie.getPointAtAngle(c, 10, 0), Varie.getPointAtAngle(c, 10, 160), Varie.getPointAtAngle(c, 10, 120), 7)
        Near(Varie.getPointAtAngle(c, 10, 160), pts(5))
        Near(Varie.getPointAtAngle(c, 10, 120), pts(6))
    End Sub

    <Fact>
    Public Sub EllipsPointSpacesPointsByAngle()
        Dim pts = Varie.EllipsPoint(20, 10, 4)
        Assert.Equal(4, pts.Count)
        ' 20 and 10 are full axis lengths; the list starts at the top, 90 degrees apart, while
        ' angle 0 gives the right end.
        Near(New Point(0, 5), pts(0))
        Near(New Point(10, 0), pts(1))
        Near(New Point(0, -5), pts(2))
        Near(New Point(-10, 0), pts(3))
        Near(New Point(10, 0), Varie.EllipsPointAt(20, 10, 0))
    End Sub
End Class
