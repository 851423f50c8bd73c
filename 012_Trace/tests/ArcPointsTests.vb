Imports System.Linq
Imports System.Windows
Imports Trace
Imports VStudioClass

''' <summary>
''' The arcs drawn with the mouse (2-point quarter arcs and 3-point arcs) are turned into point lists
''' by FunzioniVarie; the drawing, the centre of a shape and the HPGL .PLT export all use these lists.
''' </summary>
Public Class ArcPointsTests

    Private Shared Function Near(a As Point, b As Point) As Boolean
        Return (a - b).Length < 0.000001
    End Function

    <Fact>
    Public Sub ThreePointArcRunsFromFirstToLastThroughTheMiddlePoint()
        Dim p1 As New Point(10, 0), p2 As New Point(0, 10), p3 As New Point(-10, 0)
        Dim pts As List(Of Point) = FunzioniVarie.ListaPuntiArcoPer3Punti(p1, p2, p3)

        Assert.True(Near(p1, pts.First()))
        Assert.True(Near(p3, pts.Last()))
        Assert.All(pts, Sub(p) Assert.Equal(10.0, (p - New Point(0, 0)).Length, 6))
        ' Samples are 0.5 degrees apart on a radius of 10, so one lies within 0.05 of p2.
        Assert.True(pts.Min(Function(p) (p - p2).Length) < 0.05)
    End Sub

    <Fact>
    Public Sub ThirdPointOnTheLineOfTheFirstTwoGivesNoArc()
        ' A third click back between the first two, or on the line but for float noise, is
        ' refused as an arc point; otherwise the arc gets an infinite or NaN centre.
        Assert.True(FunzioniVarie.PuntiSuStessaRetta(New Point(0, 0), New Point(10, 0), New Point(5, 0)))
        Assert.True(FunzioniVarie.PuntiSuStessaRetta(New Point(1.1, 2.2), New Point(3.3, 4.4), New Point(5.5, 6.6)))
        Assert.False(FunzioniVarie.PuntiSuStessaRetta(New Point(0, 0), New Point(10, 10), New Point(20, 10)))
    End Sub

    <Fact>
    Public Sub QuarterArcJoinsItsTwoNodesAndTheDirectionPicksTheSide()
        Dim p1 As New Point(0, 0), p2 As New Point(3, 4)
        Dim cw As List(Of Point) = FunzioniVarie.ListaPuntiArco90Gradi(p1, p2, EnumClass.ArcDirection.CW)
        Dim ccw As List(Of Point) = FunzioniVarie.ListaPuntiArco90Gradi(p1, p2, EnumClass.ArcDirection.CCW)

        For Each pts In {cw, ccw}
            Assert.True(Near(p1, pts.First()))
            Assert.True(Near(p2, pts.Last()))
        Next
        ' The two directions bulge to opposite sides of the chord p1-p2.
        Dim chord As Vector = p2 - p1
        Dim sideCw As Double = Vector.CrossProduct(chord, cw(cw.Count \ 2) - p1)
        Dim sideCcw As Double = Vector.CrossProduct(chord, ccw(ccw.Count \ 2) - p1)
        Assert.True(sideCw * sideCcw < 0)
    End Sub

    <Fact>
    Public Sub QuarterArcOnAnAxisGivesNoPoints()
        Assert.Empty(FunzioniVarie.ListaPuntiArco90Gradi(New Point(0, 0), New Point(5, 0), EnumClass.ArcDirection.CW))
    End Sub

End Class
