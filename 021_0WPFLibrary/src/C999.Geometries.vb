Imports System.Windows
Imports System.Windows.Media
Imports _0_WPFLibrary.Petzold.Shapes

' The corner shapes of C999 (C001 to C025), as C000, P014, P015 and Create's corner sample read them:
' one open figure of LineSegments per layer, started at (0,0). The outline runs clockwise with Y up,
' so "TR" goes from the top edge to the right edge, "BR" from the right edge to the bottom edge,
' "BL" from the bottom edge to the left edge and "TL" from the left edge to the top edge.
' Layer i is the layer 0 corner grown outwards by the sum of Distances(0) to (i - 1), as C000 grows
' its edges. The parameter meanings follow Create's corner page (MainWindow.22 labels).
Partial Public Class C999

    Private Const ArcSteps As Integer = 12

    Public Function GetGeometries(ByVal Corner As String) As List(Of PathGeometry)
        Dim res As New List(Of PathGeometry)
        For Each pts As List(Of Point) In GetCornerPoints(Corner)
            Dim pf As New PathFigure
            pf.StartPoint = pts(0)
            For k As Integer = 1 To pts.Count - 1
                pf.Segments.Add(New LineSegment(pts(k), True))
            Next
            Dim pg As New PathGeometry
            pg.Figures.Add(pf)
            res.Add(pg)
        Next
        Return res
    End Function

    ''' <summary>The points of GetGeometries: one list per layer, each starting at (0,0).</summary>
    Public Function GetCornerPoints(ByVal Corner As String) As List(Of List(Of Point))
        Dim res As New List(Of List(Of Point))
        Dim basePts As List(Of Point) = ShapeTR()
        Dim roffset As Double = 0
        For i As Integer = 0 To Math.Max(Layers, 1) - 1
            Dim pts As List(Of Point) = basePts
            If roffset <> 0 Then pts = OffsetCorner(basePts, roffset)
            pts = PlaceCorner(pts, Corner)
            Dim origin As Point = pts(0)
            res.Add(pts.ConvertAll(Function(pt) New Point(pt.X - origin.X, pt.Y - origin.Y)))
            Try
                roffset += Distances(i)
            Catch ex As Exception
            End Try
        Next
        Return res
    End Function

    ''' <summary>
    ''' The layer 0 corner as seen at top right: the corner of the rectangle is (0,0), the top edge
    ''' runs along y = 0 (x &lt; 0) and the right edge along x = 0 (y &lt; 0). It starts on the top edge
    ''' and ends on the right edge; points above y = 0 or right of x = 0 are the overhang (Sporgenza).
    ''' </summary>
    Private Function ShapeTR() As List(Of Point)
        Dim p As New List(Of Point)
        Select Case UCase(CornerCode)
            Case "C001" 'zigzag: P1 steps of P2
                AddSteps(p, Math.Max(1, CInt(P1)), P2, P2)
            Case "C002" 'chamfer
                p.Add(New Point(-P1, 0))
                p.Add(New Point(0, -P1))
            Case "C003" 'grip quadro: square notch P1, inner corner rounded by P2
                p.Add(New Point(-P1, 0))
                AddArc(p, New Point(-P1 + P2, -P1 + P2), P2, P2, 180, 270)
                p.Add(New Point(0, -P1))
            Case "C004", "C007" 'grip rotondo, raggio interno: quarter circle round the corner
                AddArc(p, New Point(0, 0), P1, P1, 180, 270)
            Case "C005" 'cerniere: square ear of size P1 standing out P2
                p.Add(New Point(-P1, 0))
                p.Add(New Point(-P1, P2))
                p.Add(New Point(P2, P2))
                p.Add(New Point(P2, -P1))
                p.Add(New Point(0, -P1))
            Case "C025" 'as C005, size P1 taken over the overhang (old squaring)
                p.Add(New Point(-(P1 - P2), 0))
                p.Add(New Point(-(P1 - P2), P2))
                p.Add(New Point(P2, P2))
                p.Add(New Point(P2, -(P1 - P2)))
                p.Add(New Point(0, -(P1 - P2)))
            Case "C006" 'raggio: rounded corner
                AddArc(p, New Point(-P1, -P1), P1, P1, 90, 0)
            Case "C008" 'incisione D-D: chamfer P1 with two notches P2
                p.Add(New Point(-P1, 0))
                AddNotch(p, New Point(-P1, 0), New Point(0, -P1), 1 / 3, P2)
                AddNotch(p, New Point(-P1, 0), New Point(0, -P1), 2 / 3, P2)
                p.Add(New Point(0, -P1))
            Case "C009" 'incisione D-S: chamfer P1 with one notch P2
                p.Add(New Point(-P1, 0))
                AddNotch(p, New Point(-P1, 0), New Point(0, -P1), 0.5, P2)
                p.Add(New Point(0, -P1))
            Case "C010" 'cerniere 4 punte step: two steps P1, inner corners rounded by P2
                p.Add(New Point(-2 * P1, 0))
                AddArc(p, New Point(-2 * P1 + P2, -P1 + P2), P2, P2, 180, 270)
                AddArc(p, New Point(-P1 + P2, -2 * P1 + P2), P2, P2, 180, 270)
                p.Add(New Point(0, -2 * P1))
            Case "C011", "C012" 'lobo / torchio decorativo: lobe of radius P1 behind a step of P3
                p.Add(New Point(-(P1 + P3), 0))
                AddArc(p, New Point(-P3, -P3), P1, P1, 180, 270)
                p.Add(New Point(0, -(P1 + P3)))
            Case "C013" 'bottone: button of radius P1 round the corner
                AddArc(p, New Point(0, 0), P1, P1, 180, -90)
            Case "C014" 'platorello: plate P1 standing out P2
                p.Add(New Point(-P1, 0))
                p.Add(New Point(-P1, P2))
                p.Add(New Point(P2, P2))
                p.Add(New Point(P2, -P1))
                p.Add(New Point(0, -P1))
            Case "C015", "C016" 'plat lift, cerniera: notch P1 wide and P2 high
                p.Add(New Point(-P1, 0))
                p.Add(New Point(-P1, -P2))
                p.Add(New Point(0, -P2))
            Case "C017" 'spianatore: ear P1 standing out P2, outer corner chamfered by P3
                p.Add(New Point(-P1, 0))
                p.Add(New Point(-P1, P2))
                p.Add(New Point(P2 - P3, P2))
                p.Add(New Point(P2, P2 - P3))
                p.Add(New Point(P2, -P1))
                p.Add(New Point(0, -P1))
            Case "C018" 'spianatore interno: chamfer P1 between steps P2 long and P3 high
                p.Add(New Point(-(P1 + P2), 0))
                p.Add(New Point(-(P1 + P2), -P3))
                p.Add(New Point(-P3, -(P1 + P2)))
                p.Add(New Point(0, -(P1 + P2)))
            Case "C019" 'royal: P1 steps of P2 by P3
                AddSteps(p, Math.Max(1, CInt(P1)), P2, P3)
            Case "C020" 'chamfer X P1, Y P2
                p.Add(New Point(-P1, 0))
                p.Add(New Point(0, -P2))
            Case "C021" 'grip quadro: notch P1, inner corner rounded by P2 (X) and P3 (Y)
                p.Add(New Point(-P1, 0))
                AddArc(p, New Point(-P1 + P2, -P1 + P3), P2, P3, 180, 270)
                p.Add(New Point(0, -P1))
            Case "C022" 'grip rotondo: quarter ellipse P1 by P2 round the corner
                AddArc(p, New Point(0, 0), P1, P2, 180, 270)
            Case "C023" 'cerniere: rounded corner P1 by P2
                AddArc(p, New Point(-P1, -P2), P1, P2, 90, 0)
            Case "C024" 'incisione: chamfer P1 by P2 with a notch P3
                p.Add(New Point(-P1, 0))
                AddNotch(p, New Point(-P1, 0), New Point(0, -P2), 0.5, P3)
                p.Add(New Point(0, -P2))
        End Select
        ' A code without a shape is a plain square corner.
        If p.Count = 0 Then p.Add(New Point(0, 0))
        If p.Count = 1 Then p.Add(p(0))
        Return p
    End Function

    Private Sub AddSteps(ByVal p As List(Of Point), ByVal n As Integer, ByVal sx As Double, ByVal sy As Double)
        Dim x As Double = -n * sx
        Dim y As Double = 0
        p.Add(New Point(x, y))
        For k As Integer = 1 To n
            y -= sy
            p.Add(New Point(x, y))
            x += sx
            p.Add(New Point(x, y))
        Next
        p.Add(New Point(0, -n * sy))
    End Sub

    ''' <summary>Elliptic arc round c from angle a0 to a1 (degrees), end points included.</summary>
    Private Sub AddArc(ByVal p As List(Of Point), ByVal c As Point, ByVal rx As Double, ByVal ry As Double, ByVal a0 As Double, ByVal a1 As Double)
        Dim n As Integer = Math.Max(1, CInt(Math.Ceiling(Math.Abs(a1 - a0) / 90 * ArcSteps)))
        For k As Integer = 0 To n
            Dim a As Double = (a0 + (a1 - a0) * k / n) * Math.PI / 180
            p.Add(New Point(c.X + rx * Math.Cos(a), c.Y + ry * Math.Sin(a)))
        Next
    End Sub

    ''' <summary>V notch of size s cut inwards into the segment a-b, centred at fraction t.</summary>
    Private Sub AddNotch(ByVal p As List(Of Point), ByVal a As Point, ByVal b As Point, ByVal t As Double, ByVal s As Double)
        If s <= 0 Then Return
        Dim d As Vector = b - a
        If d.Length = 0 Then Return
        d.Normalize()
        Dim inward As New Vector(d.Y, -d.X)
        Dim m As Point = a + (b - a) * t
        p.Add(m - d * s)
        p.Add(m + inward * s)
        p.Add(m + d * s)
    End Sub

    ''' <summary>
    ''' Grows the top-right corner outwards by d: every segment, and the top and right edges it joins,
    ''' moves d outwards and the corners are mitred. A segment that the growth turns round (a concave
    ''' part smaller than d) is dropped, and loops left over are cut away.
    ''' </summary>
    Private Function OffsetCorner(ByVal src As List(Of Point), ByVal d As Double) As List(Of Point)
        Dim pts As New List(Of Point)
        For Each pt As Point In src
            If pts.Count = 0 OrElse (pt - pts(pts.Count - 1)).Length > 0.000001 Then pts.Add(pt)
        Next
        ' The lines in order: top edge, each segment, right edge; each moved d to its left, which is
        ' outwards on a clockwise outline. ends(k) is where line k ends, moved out as well.
        Dim lines As New List(Of Line2D)
        Dim dirs As New List(Of Vector)
        Dim ends As New List(Of Point)
        Dim add = Sub(a As Point, b As Point)
                      Dim dir As Vector = b - a
                      dir.Normalize()
                      Dim n As New Vector(-dir.Y, dir.X)
                      lines.Add(New Line2D(a, b) + n * d)
                      dirs.Add(dir)
                      ends.Add(b + n * d)
                  End Sub
        add(New Point(pts(0).X - 1, pts(0).Y), pts(0))
        For k As Integer = 0 To pts.Count - 2
            add(pts(k), pts(k + 1))
        Next
        add(pts(pts.Count - 1), New Point(pts(pts.Count - 1).X, pts(pts.Count - 1).Y - 1))

        Dim res As List(Of Point)
        Dim dropped As Boolean
        Do
            res = New List(Of Point)
            For k As Integer = 0 To lines.Count - 2
                Dim denom As Double = lines(k).A * lines(k + 1).B - lines(k + 1).A * lines(k).B
                If Math.Abs(denom) < 0.000000001 Then
                    res.Add(ends(k))
                Else
                    res.Add(lines(k) * lines(k + 1))
                End If
            Next
            dropped = False
            For k As Integer = 1 To lines.Count - 2
                If Vector.Multiply(res(k) - res(k - 1), dirs(k)) < -0.000001 Then
                    lines.RemoveAt(k)
                    dirs.RemoveAt(k)
                    ends.RemoveAt(k)
                    dropped = True
                    Exit For
                End If
            Next
        Loop While dropped
        RemoveLoops(res)
        If res.Count = 1 Then res.Add(res(0))
        Return res
    End Function

    Private Shared Sub RemoveLoops(ByVal p As List(Of Point))
        Dim found As Boolean = True
        While found
            found = False
            For i As Integer = 0 To p.Count - 4
                For j As Integer = p.Count - 2 To i + 2 Step -1
                    Dim x As Point
                    If SegmentsCross(p(i), p(i + 1), p(j), p(j + 1), x) Then
                        p.RemoveRange(i + 1, j - i)
                        p.Insert(i + 1, x)
                        found = True
                        Exit For
                    End If
                Next
                If found Then Exit For
            Next
        End While
    End Sub

    Private Shared Function SegmentsCross(ByVal a As Point, ByVal b As Point, ByVal c As Point, ByVal d As Point, ByRef x As Point) As Boolean
        Dim r As Vector = b - a
        Dim s As Vector = d - c
        Dim den As Double = Vector.CrossProduct(r, s)
        If Math.Abs(den) < 0.000000001 Then Return False
        Dim t As Double = Vector.CrossProduct(c - a, s) / den
        Dim u As Double = Vector.CrossProduct(c - a, r) / den
        If t <= 0.000001 Or t >= 0.999999 Or u <= 0.000001 Or u >= 0.999999 Then Return False
        x = a + r * t
        Return True
    End Function

    ''' <summary>Turns the top-right corner into the asked one, in the order the outline runs.</summary>
    Private Shared Function PlaceCorner(ByVal src As List(Of Point), ByVal Corner As String) As List(Of Point)
        Dim res As New List(Of Point)
        Select Case UCase(Corner)
            Case "BR"
                For Each pt As Point In src
                    res.Add(New Point(pt.X, -pt.Y))
                Next
                res.Reverse()
            Case "BL"
                For Each pt As Point In src
                    res.Add(New Point(-pt.X, -pt.Y))
                Next
            Case "TL"
                For Each pt As Point In src
                    res.Add(New Point(-pt.X, pt.Y))
                Next
                res.Reverse()
            Case Else
                res.AddRange(src)
        End Select
        Return res
    End Function

End Class
