' Copy of 002_SmartCut/src/SvgPathTools.vb for EasyBox, also built into ImageCut and Create (callers name it SVG):
' invertiY reads the board height from each program's MyPassP.
Imports System.Windows.Media
Imports System.Windows
Imports System.Math


Module SvgPathTools

    ''' <summary>
    ''' Mirrors every point vertically within the board height and rounds each coordinate to three
    ''' decimals, changing the geometry in place. Every segment must be a LineSegment, because any
    ''' other segment type makes the CType cast throw.
    ''' </summary>
    Public Sub invertiY(ByRef pg As PathGeometry)
        ' MyPassP.Height is read once, so all figures are mirrored about the same height. For
        ' example, with a height of 100, y = 20.25 becomes 79.75.
        Dim gY As Double = MyPassP.Height

        For k As Integer = 0 To pg.Figures.Count - 1 Step 1
            ' Format to "0.000" produces a string, and assigning it to the Double parameters of
            ' Point converts it back, so the value ends up rounded to three decimals.
            pg.Figures(k).StartPoint = New Point(Format(pg.Figures(k).StartPoint.X, "0.000"), Format(gY - pg.Figures(k).StartPoint.Y, "0.000"))
            For j As Integer = 0 To pg.Figures(k).Segments.Count - 1 Step 1
                CType(pg.Figures(k).Segments(j), LineSegment).Point = New Point(Format(CType(pg.Figures(k).Segments(j), LineSegment).Point.X, "0.000"), Format(gY - CType(pg.Figures(k).Segments(j), LineSegment).Point.Y, "0.000"))
            Next
        Next

    End Sub

    ''' <summary>
    ''' Multiplies every X and Y, start points included, by factor about the origin, in place and
    ''' without rounding. Like invertiY, it needs every segment to be a LineSegment.
    ''' </summary>
    Public Sub ScalaPuntiIllustrator(ByRef pg As PathGeometry, ByVal factor As Double)
        For k As Integer = 0 To pg.Figures.Count - 1 Step 1
            pg.Figures(k).StartPoint = New Point(pg.Figures(k).StartPoint.X * factor, pg.Figures(k).StartPoint.Y * factor)
            For j As Integer = 0 To pg.Figures(k).Segments.Count - 1 Step 1
                CType(pg.Figures(k).Segments(j), LineSegment).Point = New Point(CType(pg.Figures(k).Segments(j), LineSegment).Point.X * factor, CType(pg.Figures(k).Segments(j), LineSegment).Point.Y * factor)
            Next
        Next

    End Sub
    '##############################################################################
    '##############################################################################
    '##############################################################################
    Public Function ToLineSegmentSVG(ByVal OriginalPg As PathGeometry, ByVal factor As Double) As PathGeometry
        ' The minimum step is 0.2 mm put through Utility.ConvertUM and divided by factor, so the
        ' same physical spacing holds once the result is later scaled by factor. Both thresholds
        ' are equal; the first is used for Bézier curves and the second for arcs.
        Dim distanzaMinimaTAGLIO As Double = Utility.ConvertUM("mm", 0.2) / factor
        Dim distanzaMinimaTAGLIO2 As Double = Utility.ConvertUM("mm", 0.2) / factor

        Dim newPthg As New PathGeometry
        Dim newPthFigureColl As New PathFigureCollection
        Dim newPathSegColl As PathSegmentCollection


        ' Each source figure becomes one new figure made only of LineSegments, in the same order,
        ' starting at the same start point.
        For Each pthF As PathFigure In OriginalPg.Figures
            newPathSegColl = New PathSegmentCollection
            newPathSegColl.Clear() 'Aggiunto 14/04/2015
            Dim newPthF As New PathFigure()
            newPthF.StartPoint = pthF.StartPoint
            ' PuntoAppoggio holds the current pen position. Curves and arcs are defined relative
            ' to where the previous segment ended, so every branch below moves it to its segment's
            ' end point.
            Dim PuntoAppoggio As New Point(newPthF.StartPoint.X, newPthF.StartPoint.Y)


            ' Only PolyLine, PolyBezier, Line, Arc and Bezier segments are handled; a segment of
            ' any other type adds nothing to the output.
            For Each pthSeg As Object In pthF.Segments
                If TypeOf pthSeg Is PolyLineSegment Then
                    For Each pl In pthSeg.Points
                        Dim MioPunto As Point = pl
                        Dim l As New LineSegment
                        l.Point = New Point(MioPunto.X, MioPunto.Y)
                        newPathSegColl.Add(l)
                        PuntoAppoggio = New Point(MioPunto.X, MioPunto.Y)
                    Next

                End If

                ' The points come in groups of three (control 1, control 2, end), and each group
                ' forms one cubic curve together with the current position. A trailing group of
                ' one or two points draws nothing.
                If TypeOf (pthSeg) Is PolyBezierSegment Then
                    Dim CounterPl As Integer = 1
                    Dim PuntoA As Point
                    Dim PuntoB As Point
                    Dim Ppuntos As Point
                    For Each pl In pthSeg.Points
                        Dim MioPunto As Point = pl
                        Select Case CounterPl
                            Case 1
                                PuntoA = New Point(MioPunto.X, MioPunto.Y)
                                CounterPl += 1
                            Case 2
                                PuntoB = New Point(MioPunto.X, MioPunto.Y)
                                CounterPl += 1
                            Case 3
                                Ppuntos = New Point(MioPunto.X, MioPunto.Y)
                                Dim pg As New Point()
                                Dim points As New List(Of Point)()
                                points.Clear()
                                points.Add(PuntoAppoggio)
                                points.Add(PuntoA)
                                points.Add(PuntoB)
                                points.Add(Ppuntos)
                                ' Each cubic is sampled at 501 evenly spaced t values, from 0 to 1
                                ' in steps of 1/500.
                                For i As Integer = 0 To 500 Step 1
                                    pg = PointOnCubicBezier(points, CSng((i / 500.0)))
                                    Dim l As New LineSegment
                                    l.Point = New Point(pg.X, pg.Y)

                                    ' The first and last samples are always kept, so the curve's
                                    ' start and end are exact. Because the first sample is always
                                    ' added, the last entry in the collection is a LineSegment
                                    ' when the distance check below runs.
                                    If i = 0 Or i = 500 Then
                                        newPathSegColl.Add(l)
                                    Else
                                        ' An intermediate sample is kept only if it lies at least
                                        ' the minimum step from the last point added. Dense
                                        ' samples on a short or tight curve therefore collapse to
                                        ' fewer segments.
                                        If VStudioClass.Utility.Distanza(CType(newPathSegColl(newPathSegColl.Count - 1), LineSegment).Point, l.Point) >= distanzaMinimaTAGLIO Then
                                            newPathSegColl.Add(l)
                                        End If
                                    End If
                                Next
                                PuntoAppoggio = New Point(Ppuntos.X, Ppuntos.Y)
                                CounterPl = 1
                        End Select
                    Next
                End If

                If TypeOf (pthSeg) Is LineSegment Then
                    ' Line segments are added unchanged; there is no threshold check.
                    newPathSegColl.Add(pthSeg)
                    PuntoAppoggio = New Point(CType(pthSeg, LineSegment).Point.X, CType(pthSeg, LineSegment).Point.Y)
                End If

                If TypeOf (pthSeg) Is ArcSegment Then
                    Dim ASeg As ArcSegment = CType(pthSeg, ArcSegment)
                    Dim pg As New Point()

                    Dim SW As Boolean = False
                    ' WPF's Counterclockwise sweep is passed to FlattenArc as its
                    ' isCounterclockwise flag.
                    If ASeg.SweepDirection = SweepDirection.Counterclockwise Then : SW = True
                    Else : SW = False
                    End If

                    ' A tolerance of 0.5 sets how many points FlattenArc produces along the arc;
                    ' see its num_segments.
                    Dim CoordinateArco As List(Of Point) = FlattenArc(PuntoAppoggio, ASeg.Point, ASeg.Size.Width, ASeg.Size.Height, ASeg.IsLargeArc, SW, 0.5)
                    ' ULTIMO starts at the arc's end point, not its start. A flattened point is
                    ' added only if it is at least the minimum step from the last point kept,
                    ' counting from that end point.
                    Dim ULTIMO As New Point(ASeg.Point.X, ASeg.Point.Y)
                    For i As Integer = 0 To CoordinateArco.Count - 1 Step 1
                        If VStudioClass.Utility.Distanza(CoordinateArco(i), ULTIMO) >= distanzaMinimaTAGLIO2 Then
                            Dim l As New LineSegment
                            l.Point = New Point(CoordinateArco(i).X, CoordinateArco(i).Y)
                            newPathSegColl.Add(l)
                            ULTIMO = New Point(CoordinateArco(i).X, CoordinateArco(i).Y)
                        End If
                    Next
                    ' The pen moves to the arc's end only if flattening returned points. With an
                    ' empty list, the next segment continues from the previous position.
                    If CoordinateArco.Count > 0 Then
                        PuntoAppoggio = New Point(ASeg.Point.X, ASeg.Point.Y)
                    End If
                End If

                If TypeOf (pthSeg) Is BezierSegment Then
                    Dim pg As New Point()
                    Dim points As New List(Of Point)()
                    points.Clear()
                    points.Add(PuntoAppoggio)
                    points.Add(CType(pthSeg, BezierSegment).Point1)
                    points.Add(CType(pthSeg, BezierSegment).Point2)
                    points.Add(CType(pthSeg, BezierSegment).Point3)
                    For i As Integer = 0 To 500 Step 1
                        pg = PointOnCubicBezier(points, CSng((i / 500.0)))
                        Dim l As New LineSegment
                        l.Point = New Point(pg.X, pg.Y)

                        If i = 0 Or i = 500 Then
                            newPathSegColl.Add(l)
                        Else
                            If VStudioClass.Utility.Distanza(CType(newPathSegColl(newPathSegColl.Count - 1), LineSegment).Point, l.Point) >= distanzaMinimaTAGLIO Then
                                newPathSegColl.Add(l)
                            End If
                        End If
                    Next
                    ' After a single Bézier, the pen position becomes its third (end) point.
                    PuntoAppoggio = New Point(CType(pthSeg, BezierSegment).Point3.X, CType(pthSeg, BezierSegment).Point3.Y)
                End If
            Next

            ' Every output figure is marked open, whatever the source figure's IsClosed was.
            newPthF.IsClosed = False
            newPthF.Segments = newPathSegColl

            newPthFigureColl.Add(newPthF)
        Next

        newPthg.Figures = newPthFigureColl

        Return newPthg

    End Function

    ''' <summary>
    ''' Evaluates a cubic Bézier at t using the polynomial form in Single precision. It uses exactly
    ''' cp(0) through cp(3), so the list needs at least four points. For example, X values 0, 1, 2,
    ''' 3 give cx = 3, bx = 0, ax = 0, so X = 3t, which is 1.5 at t = 0.5.
    ''' </summary>
    Public Function PointOnCubicBezier(cp As List(Of Point), t As Single) As Point
        'Bx(t) = Ax*t^3 + Bx*t^2 + Cx*t + P0x
        'By(t) = Ay*t^3 + By*t^2 + Cy*t + P0y

        Dim ax As Single
        Dim bx As Single
        Dim cx As Single
        Dim ay As Single
        Dim [by] As Single
        Dim cy As Single
        Dim tSquared As Single
        Dim tCubed As Single
        Dim result As New Point()

        ' The function expects a list of points with four elements for processing.
        'Ax, Bx, Cx, Ay, By, Cy are variables that need to be defined by us.
        cx = CSng(3 * (cp(1).X - cp(0).X))
        bx = CSng(3 * (cp(2).X - cp(1).X) - cx)
        ax = CSng(cp(3).X - cp(0).X - cx - bx)

        cy = CSng(3 * (cp(1).Y - cp(0).Y))
        [by] = CSng(3 * (cp(2).Y - cp(1).Y) - cy)
        ay = CSng(cp(3).Y - cp(0).Y - cy - [by])

        tSquared = t * t
        tCubed = tSquared * t

        result.X = (ax * tCubed) + (bx * tSquared) + (cx * t) + cp(0).X
        result.Y = (ay * tCubed) + ([by] * tSquared) + (cy * t) + cp(0).Y

        Return result

    End Function
    '##############################################################################
    '##############################################################################
    '##############################################################################

    '##############################################################################
    '##############################################################################
    '##############################################################################
    Public Function RotateGeometryMatrix(ByVal OriginalPg As PathGeometry, Optional ST As MatrixTransform = Nothing) As PathGeometry
        ' Builds a transformed copy of the geometry in which only LineSegments are carried over.
        ' Other segment types are dropped, and the new figures are left with the default IsClosed.
        Dim newPthg As New PathGeometry
        Dim newPathSegColl As New PathSegmentCollection()
        Dim newPthF As New PathFigure()
        Dim newPthFigureColl As New PathFigureCollection
        Dim tt As GeneralTransform
        ' When no matrix is passed, the geometry's own Transform is applied, which bakes it into
        ' the coordinates of the copy.
        If ST Is Nothing Then
            tt = OriginalPg.Transform
        Else

            tt = ST
        End If

        For Each pthF As PathFigure In OriginalPg.Figures
            newPthF = New PathFigure
            newPthF.StartPoint = tt.Transform(pthF.StartPoint)

            For Each pthSeg As Object In pthF.Segments
                If TypeOf pthSeg Is LineSegment Then
                    Dim l As New LineSegment
                    l.Point = tt.Transform(pthSeg.Point)
                    newPathSegColl.Add(l)
                End If
            Next
            newPthF.Segments = newPathSegColl
            ' A fresh collection is created after each figure, so figures do not share a segment
            ' list.
            newPathSegColl = New PathSegmentCollection
            newPthFigureColl.Add(newPthF)
        Next

        newPthg.Figures = newPthFigureColl

        Return newPthg

    End Function
    '##############################################################################
    '##############################################################################
    '##############################################################################
    Public Function GetEllipse(ByVal W As Double, ByVal H As Double, ByVal Ox As Double, ByVal Oy As Double) As PathGeometry
        ' Builds one closed polyline from the points returned by Varie.EllipsPoint, using
        ' CostantiGlobali.ELLIPSE_POINT as its count argument. The list must not be empty, because
        ' pnts(0) is read.
        Dim newPathFigure As PathFigure
        Dim pnts As New List(Of Point)
        pnts.Clear()
        pnts = Varie.EllipsPoint(W, H, CostantiGlobali.ELLIPSE_POINT)
        ' Every point is shifted by a quarter of W and a quarter of H, plus Ox and Oy.
        Dim originW As Double = W / 2 / 2
        Dim originH As Double = H / 2 / 2

        newPathFigure = New PathFigure

        newPathFigure.StartPoint = New Point(originW + Ox + pnts(0).X, originH + Oy + pnts(0).Y)
        For i As Integer = 1 To pnts.Count - 1 Step 1
            newPathFigure.Segments.Add(New LineSegment(New Point(originW + Ox + pnts(i).X, originH + Oy + pnts(i).Y), True))
        Next
        ' Repeating the first point as the last segment closes the outline without setting
        ' IsClosed.
        newPathFigure.Segments.Add(New LineSegment(New Point(originW + Ox + pnts(0).X, originH + Oy + pnts(0).Y), True))

        Dim pathEllips2 As New PathGeometry
        pathEllips2.Figures.Add(newPathFigure)
        Return pathEllips2
    End Function

    ''' <summary>
    ''' Approximates an elliptical arc from pt1 to pt2 as a list of points. Compressing X by
    ''' radiusY/radiusX turns the ellipse into a circle of radius radiusY. The circle's center and
    ''' angles are found, points are sampled at equal angle steps, and the inverted matrix maps them
    ''' back to the ellipse.
    ''' </summary>
    Private Function FlattenArc( _
  ByVal pt1 As Point, ByVal pt2 As Point, _
  ByVal radiusX As Double, ByVal radiusY As Double, _
  ByVal isLargeArc As Boolean, ByVal isCounterclockwise As Boolean, _
  ByVal tolerance As Double) _
  As List(Of Point)

        Dim result As New List(Of Point)

        ' Compensate for the scale.
        Dim mx As New Matrix()
        mx.Scale(radiusY / radiusX, 1)
        pt1 = mx.Transform(pt1)
        pt2 = mx.Transform(pt2)

        ' Find the center of the segment.
        Dim seg_center As New Point( _
            (pt1.X + pt2.X) / 2, _
            (pt1.Y + pt2.Y) / 2 _
            )

        ' Find the vector from the starting point
        ' to the end point.
        Dim vec As Vector = pt2 - pt1

        ' Shift the vector 90 degrees
        ' counterclockwise to point toward the center.
        Dim perp As Vector
        Dim half_length As Double = vec.Length / 2
        ' Large-arc and sweep flags decide which side of the chord the center lies on. When the
        ' flags are equal, the perpendicular is rotated counterclockwise; otherwise it is rotated
        ' clockwise.
        If isLargeArc = isCounterclockwise Then
            perp = New Vector(-vec.Y, vec.X)
        Else
            perp = New Vector(vec.Y, -vec.X)
        End If
        perp.Normalize()

        ' See how far away the center is.
        Dim dist As Double = Sqrt( _
            Abs(radiusY * radiusY - half_length * half_length))

        ' Find the center.
        Dim center As Point = seg_center + dist * perp

        ' Find the start angle for the arc.
        ' The angle may be either positive or negative.
        Dim start_angle As Double = Atan2( _
            pt1.Y - center.Y, pt1.X - center.X)

        ' Find the end angle for the arc.
        ' The angle may be either positive or negative.
        Dim end_angle As Double = Atan2( _
            pt2.Y - center.Y, pt2.X - center.X)

        ' Find the angle between them.
        Dim arc_angle As Double = Abs(end_angle - start_angle)
        Dim first_test As Boolean
        ' IEEERemainder returns values in [-π/2, π/2]. The first branch therefore runs when
        ' arc_angle + 0.000005 is just above a multiple of π, or anywhere in the half period below
        ' one. In that branch the sweep direction alone picks the way around.
        If IEEERemainder(arc_angle + 0.000005, PI) < 0.00001 Then
            first_test = (isCounterclockwise = (start_angle < end_angle))
        Else
            Dim second_test As Boolean = (arc_angle < PI)
            first_test = (isLargeArc = second_test)
        End If

        ' To go the other way around the circle, 2π is added to the smaller angle, so stepping
        ' from start_angle to end_angle covers the complementary arc.
        If first_test Then
            If start_angle < end_angle Then
                start_angle = start_angle + 2 * PI
            Else
                end_angle = end_angle + 2 * PI
            End If
        End If

        ' Undo the scale on the resulting points.
        mx.Invert()

        ' Flatten the ellipse.
        Dim num_segments As Integer = _
            4 * (radiusX + radiusY) * Abs(end_angle - start_angle) / (2 * PI) / tolerance
        ' The loop emits num_segments + 1 points, ends included. For example, radiusX = radiusY =
        ' 10 over a half turn (π) with tolerance 0.5 gives 4·20·π/(2π)/0.5 = 80, so 81 points.
        For i As Integer = 0 To num_segments
            Dim theta As Double = _
                ((num_segments - i) * start_angle + i * end_angle) / num_segments
            ' Both coordinates use radiusY, because the scaled space is a circle of that radius.
            ' mx has already been inverted, so the next Transform stretches X back by
            ' radiusX/radiusY.
            Dim ex As Double = center.X + radiusY * Cos(theta)
            Dim ey As Double = center.Y + radiusY * Sin(theta)
            Dim pt As Point = mx.Transform(New Point(ex, ey))
            result.Add(pt)
        Next

        Return result
    End Function


End Module
