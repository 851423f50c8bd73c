Imports ClipperLib

Public Class VarieTests
    Private Shared Sub Near(expected As Point, actual As Point)
        Assert.Equal(expected.X, actual.X, 6)
        Assert.Equal(expected.Y, actual.Y, 6)
    End Sub

    <Fact>
    Public Sub ArcoPer3PuntiFindsCentreAndRadius()
        Dim p0 As Point, r As Double
        Varie.ArcoPer3Punti(New Point(8, 5), New Point(5, 8), New Point(2, 5), p0, r)
        Near(New Point(5, 5), p0)
        Assert.Equal(3.0, r, 6)
    End Sub

    <Fact>
    Public Sub LinesMeet()
        Near(New Point(1, 1), Varie.IntersezioneTraDueRette(1, -1, 0, 1, 1, -2))
        ' Parallel lines give the origin.
        Near(New Point(0, 0), Varie.IntersezioneTraDueRette(1, -1, 0, 2, -2, 5))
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
        Near(New Point(1, 1), Varie.GetParallelPoint(sq, 0, 1, True))
        Near(New Point(9, 9), Varie.GetParallelPoint(sq, 2, 1, True))
        Near(New Point(0, 1), Varie.GetParallelPoint(sq, 0, 1, False))
        Near(New Point(0, 9), Varie.GetParallelPoint(sq, 3, 1, False))
    End Sub

    <Fact>
    Public Sub EllipsPointSpacesPointsByAngle()
        Dim pts = Varie.EllipsPoint(20, 10, 4)
        Assert.Equal(4, pts.Count)
        Near(New Point(0, 5), pts(0))
        Near(New Point(10, 0), pts(1))
        Near(New Point(0, -5), pts(2))
        Near(New Point(-10, 0), pts(3))
        Near(New Point(10, 0), Varie.EllipsPointAt(20, 10, 0))
    End Sub

    ' The steps of Varie.OutLine (and X022.OutLine) on the ClipperLib replacement: points scaled by
    ' 10000, union under NonZero, then a mitred offset of the closed result.
    Private Shared Function OutLineSteps(figures As List(Of List(Of Point)), distanza As Double) As List(Of List(Of IntPoint))
        Dim sbj As New List(Of List(Of IntPoint))
        For Each f In figures
            sbj.Add(f.ConvertAll(Function(p) New IntPoint(p.X * 10000, p.Y * 10000)))
        Next
        Dim c As New Clipper(0)
        c.AddPaths(sbj, PolyType.ptSubject, True)
        sbj.Clear()
        c.Execute(ClipType.ctUnion, sbj, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
        Dim co As New List(Of List(Of IntPoint))
        Dim o As New ClipperOffset(10, 300)
        o.AddPaths(sbj, JoinType.jtMiter, EndType.etClosedPolygon)
        o.Execute(co, distanza * 10000)
        Return co
    End Function

    Private Shared Function Square(x As Double, y As Double, s As Double) As List(Of Point)
        Return New List(Of Point) From {New Point(x, y), New Point(x + s, y), New Point(x + s, y + s), New Point(x, y + s)}
    End Function

    <Fact>
    Public Sub OutLineOffsetGrowsShrinksAndVanishes()
        ' Two overlapping squares become one outline before the offset.
        Dim grown = OutLineSteps(New List(Of List(Of Point)) From {Square(0, 0, 10), Square(5, 0, 10)}, 1)
        Assert.Single(grown)
        Assert.Equal(-10000L, grown(0).Min(Function(p) p.X))
        Assert.Equal(160000L, grown(0).Max(Function(p) p.X))
        Assert.Equal(110000L, grown(0).Max(Function(p) p.Y))
        Assert.Equal(4, grown(0).Count)

        Dim shrunk = OutLineSteps(New List(Of List(Of Point)) From {Square(0, 0, 10)}, -2)
        Assert.Equal(20000L, shrunk(0).Min(Function(p) p.Y))
        Assert.Equal(80000L, shrunk(0).Max(Function(p) p.Y))

        Assert.Empty(OutLineSteps(New List(Of List(Of Point)) From {Square(0, 0, 10)}, -6))
    End Sub
End Class
