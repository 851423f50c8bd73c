Public Class TemplateTests
    <Fact>
    Public Sub CornerOverhangFollowsItsCode()
        Dim d As New List(Of Double)
        Assert.Equal(New Size(3, 3), New C999("C005", 1, d, 10, 3).Sporgenza)
        Assert.Equal(New Size(3, 3), New C999("c025", 1, d, 10, 3).Sporgenza)
        Assert.Equal(New Size(10, 10), New C999("C013", 1, d, 10, 3).Sporgenza)
        Assert.Equal(New Size(3, 3), New C999("C017", 1, d, 10, 3, 2).Sporgenza)
        Assert.Equal(New Size(0, 0), New C999("C002", 1, d, 10, 3).Sporgenza)
        ' Only C025 moves the start point, by the size of P2 whatever its sign.
        Assert.Equal(New Size(3, 3), New C999("C025", 1, d, 10, -3).OffsetBoundsStartPoint)
        Assert.Equal(New Size(0, 0), New C999("C005", 1, d, 10, -3).OffsetBoundsStartPoint)
    End Sub

    <Fact>
    Public Sub CornerCloneOwnsItsDistances()
        Dim d As New List(Of Double) From {2, 3}
        Dim c As New C999("C012", 2, d, 10, 0, 4, 6)
        Dim k = c.Clone()
        d.Add(9)
        Assert.Equal({2.0, 3.0}, k.Distances)
        Assert.Equal({10.0, 0, 4, 6, 0}, {k.P1, k.P2, k.P3, k.P4, k.P5})
        Assert.Equal("C012", k.CornerCode)
        Assert.Equal(2, k.Layers)
    End Sub

    <Fact>
    Public Sub CornerCloneKeepsLargeVG()
        Dim c As New C999("C012", 2, New List(Of Double) From {2, 3}, 10, 0, 4, 6)
        c.LargeVG = True
        Assert.True(c.Clone().LargeVG)
    End Sub

    <Fact>
    Public Sub PartialSettingReadsTheSettingsFile()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        File.WriteAllText(path, "<Root><Settings><Language>Italiano</Language><UM>inch</UM><ConvertFactor>25.4</ConvertFactor>" &
            "<FormatString>0.000</FormatString></Settings></Root>")
        Try
            Dim s As New PartialSetting(path)
            Assert.Equal({"Italiano", "inch", "0.000"}, {s.Language, s.UM, s.FormatString})
            Assert.Equal(25.4, s.ConvertFactor)
            ' A factor that is not a number reads as 0.
            File.WriteAllText(path, "<Root><Settings><Language>English</Language><UM>mm</UM><ConvertFactor>x</ConvertFactor>" &
                "<FormatString>0.0</FormatString></Settings></Root>")
            Assert.Equal(0.0, New PartialSetting(path).ConvertFactor)
        Finally
            File.Delete(path)
        End Try
    End Sub
    Private Shared Sub Near(expected As Point, actual As Point)
        Assert.Equal(expected.X, actual.X, 6)
        Assert.Equal(expected.Y, actual.Y, 6)
    End Sub

    <Fact>
    Public Sub CornerLayersGrowOutwards()
        ' Chamfer 10 on two layers 2 apart: the outer chamfer line moves 2 out, so each leg grows
        ' by 2 * (2 - Sqrt(2)).
        Dim c As New C999("C002", 2, New List(Of Double) From {2, 2}, 10, 0)
        Dim tr = c.GetCornerPoints("TR")
        Assert.Equal(2, tr.Count)
        Near(New Point(10, -10), tr(0).Last)
        Dim leg = 14 - 2 * Math.Sqrt(2)
        Near(New Point(leg, -leg), tr(1).Last)
        ' A concave radius 5 grown by 2 keeps a radius 3 arc round the same centre, mitred to the
        ' edges: it starts 2 above the top edge at x -3 and ends 2 right of the right edge at y -3.
        Dim r As New C999("C007", 2, New List(Of Double) From {2}, 5, 0)
        Dim outer = r.GetCornerPoints("TR")(1)
        ' (Chords, not the arc itself, meet the edges, so the ends sit a little further out.)
        Assert.InRange(outer.Last.X, 5.0, 5.2)
        Assert.InRange(-outer.Last.Y, 5.0, 5.2)
        Dim centre As New Point(outer.Last.X - 2, -2)
        Dim mid = outer(outer.Count \ 2)
        Assert.Equal(3.0, (mid - centre).Length, 1)
    End Sub

    <Fact>
    Public Sub CornersFollowTheOutlineClockwise()
        ' Chamfer X 4, Y 2: TR runs top edge to right edge, BR right to bottom, BL bottom to left,
        ' TL left to top; X stays horizontal.
        Dim c As New C999("C020", 1, New List(Of Double), 4, 2)
        Near(New Point(4, -2), c.GetCornerPoints("TR")(0).Last)
        Near(New Point(-4, -2), c.GetCornerPoints("BR")(0).Last)
        Near(New Point(-4, 2), c.GetCornerPoints("BL")(0).Last)
        Near(New Point(4, 2), c.GetCornerPoints("TL")(0).Last)
        ' An ear (C005) stands out by its overhang before coming back to the edge.
        Dim ear = New C999("C005", 1, New List(Of Double), 10, 3).GetCornerPoints("TR")(0)
        Assert.Equal(3.0, ear.Max(Function(p) p.Y), 6)
        Assert.Equal(13.0, ear.Max(Function(p) p.X), 6)
        Near(New Point(10, -10), ear.Last)
    End Sub
End Class
