' Shared helpers that reshape WPF path geometry: they expand, transform, shift, mirror and rotate
' PathGeometry objects, walk nested DrawingGroup trees to measure, hit-test, restyle or transform
' every GeometryDrawing, and convert single-figure outlines to and from a "x;y#" text form. The
' translation and mirror helpers edit the passed geometry in place and return that same instance.
' TrasformPathGeometry, RotateGeometry and ToLineSegment build a new geometry instead. The group
' walkers recurse into child DrawingGroups and treat every other child as a GeometryDrawing, and
' several of them expect its Geometry to be a PathGeometry.
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Every member is Shared, so the class keeps no state between calls; all data travels through the
''' arguments and return values.
''' </summary>
Public Class TrasformGeo
    ''' <summary>
    ''' Builds a new, open geometry in which polyline and poly-Bezier segments are split into single
    ''' LineSegment and BezierSegment pieces, while line, arc and Bezier segments are reused as the
    ''' same objects. Any other segment type, for example quadratic ones, is dropped.
    ''' </summary>
    Public Shared Function ToLineSegment(ByVal OriginalPg As PathGeometry) As PathGeometry
        Dim ptgeo As New PathGeometry
        Dim Figuresc As New PathFigureCollection()
        For Each Path As PathFigure In OriginalPg.Figures
            Dim Segmentsc As New PathSegmentCollection()
            Segmentsc.Clear()
            Dim fig As New PathFigure()
            fig.StartPoint = Path.StartPoint
            ' Each segment is tested against every type in turn; a segment matches at most one
            ' test, so each segment is added at most once.
            For Each S As Object In Path.Segments
                If TypeOf S Is PolyLineSegment Then
                    ' Each polyline vertex becomes its own LineSegment; a polyline through
                    ' (1,1),(2,2) yields two segments.
                    For Each p As Point In S.Points
                        Dim ls As New LineSegment
                        ls.Point = New Point(p.X, p.Y)
                        Segmentsc.Add(ls)
                    Next
                End If
                If TypeOf S Is PolyBezierSegment Then
                    ' Points are consumed in groups of three (control, control, end), counting 1
                    ' to 3 and back. With seven points, two BezierSegments are produced and the
                    ' seventh point produces nothing.
                    Dim cntr As Integer = 1
                    Dim pt1 As Point
                    Dim pt2 As Point
                    Dim pt3 As Point
                    For Each p As Point In S.Points
                        Select Case cntr
                            Case 1
                                pt1 = p
                                cntr += 1
                            Case 2
                                pt2 = p
                                cntr += 1
                            Case 3
                                pt3 = p
                                Dim bs As New BezierSegment
                                bs.Point1 = pt1
                                bs.Point2 = pt2
                                bs.Point3 = pt3
                                Segmentsc.Add(bs)
                                cntr = 1
                        End Select
                    Next

                End If
                If TypeOf S Is LineSegment Then
                    Segmentsc.Add(S)
                End If
                If TypeOf S Is ArcSegment Then
                    Segmentsc.Add(S)
                End If
                If TypeOf S Is BezierSegment Then
                    Segmentsc.Add(S)
                End If
            Next
            ' Every rebuilt figure is marked open, whatever the source figure's IsClosed was.
            fig.IsClosed = False
            fig.Segments = Segmentsc
            Figuresc.Add(fig)
        Next
        ptgeo.Figures = Figuresc
        Return ptgeo
    End Function

    ''' <summary>
    ''' Returns a new geometry whose points have been pushed through ST, or through the source
    ''' geometry's own Transform when ST is omitted. The result carries no Transform of its own, so
    ''' the mapping is baked into the coordinates and is not applied a second time when the result
    ''' is drawn. Only line, arc and Bezier segments are carried over.
    ''' </summary>
    Public Shared Function TrasformPathGeometry(ByVal OriginalPg As PathGeometry, _
                                                Optional ByVal ST As ScaleTransform = Nothing) As PathGeometry

        Dim ptgeo As New PathGeometry
        Dim Segmentsc As New PathSegmentCollection()
        Dim fig As New PathFigure()
        Dim Figuresc As New PathFigureCollection()

        Dim trasformazione As GeneralTransform

        ' With no ST, OriginalPg.Transform must be set; the code dereferences it for every point.
        If ST Is Nothing Then
            trasformazione = OriginalPg.Transform
        Else
            trasformazione = ST

        End If

        For Each Path As PathFigure In OriginalPg.Figures
            Dim trasfigura As New PathFigure()

            trasfigura.StartPoint = trasformazione.Transform(Path.StartPoint)
            For Each S As Object In Path.Segments
                Dim tls As LineSegment

                If TypeOf S Is LineSegment Then
                    tls = New LineSegment
                    tls.Point = trasformazione.Transform(S.Point)

                    Segmentsc.Add(tls)

                End If
                If TypeOf S Is ArcSegment Then
                    Dim tas As New ArcSegment
                    tas.Point = trasformazione.Transform(S.Point)
                    ' An arc's Size is radii rather than a position, so it is only scaled, never
                    ' translated. With a ScaleTransform of 2,3, radii 5,5 become 10,15; with any
                    ' other transform the radii are copied unchanged.
                    Dim pnt As New Point(S.Size.Width, S.Size.Height)
                    If TypeOf trasformazione Is ScaleTransform Then pnt = New Point(pnt.X * CType(trasformazione, ScaleTransform).ScaleX, pnt.Y * CType(trasformazione, ScaleTransform).ScaleY)
                    tas.Size = New Size(pnt.X, pnt.Y)
                    tas.SweepDirection = S.SweepDirection
                    tas.IsLargeArc = S.IsLargeArc
                    tas.RotationAngle = S.RotationAngle
                    Segmentsc.Add(tas)

                End If


                If TypeOf S Is BezierSegment Then

                    Dim tbs As New BezierSegment
                    tbs.Point1 = trasformazione.Transform(S.Point1)
                    tbs.Point2 = trasformazione.Transform(S.Point2)
                    tbs.Point3 = trasformazione.Transform(S.Point3)
                    Segmentsc.Add(tbs)

                End If


            Next
            trasfigura.Segments = Segmentsc
            ' A fresh collection per figure keeps each figure's segments apart; reusing the same
            ' one would make every figure share and accumulate all earlier segments.
            Segmentsc = New PathSegmentCollection

            Figuresc.Add(trasfigura)

        Next

        ptgeo.Figures = Figuresc
        Return ptgeo

    End Function
    ''' <summary>
    ''' Translates the geometry in place so that the top-left corner of its bounds lands on (0,0).
    ''' With bounds starting at (10,5), a point at (12,7) becomes (2,2).
    ''' </summary>
    Public Shared Function MoveTo00(ByVal OriginalPg As PathGeometry) As PathGeometry
        Dim bnds As New Rect
        ' Bounds are read once before any point moves, so every point is shifted by the same
        ' offset.
        bnds = OriginalPg.Bounds
        Dim x As Double = bnds.TopLeft.X
        Dim y As Double = bnds.TopLeft.Y

        For Each Path As PathFigure In OriginalPg.Figures
            Path.StartPoint = Point.Subtract(Path.StartPoint, New Point(x, y))
            For Each S As Object In Path.Segments
                ' Lines and arcs hold one end point; Bezier segments hold three, and all three
                ' must move for the curve to keep its shape.
                If TypeOf S Is LineSegment Or TypeOf S Is ArcSegment Then
                    S.Point = Point.Subtract(S.Point, New Point(x, y))
                End If
                If TypeOf S Is BezierSegment Then
                    S.Point1 = Point.Subtract(S.Point1, New Point(x, y))
                    S.Point2 = Point.Subtract(S.Point2, New Point(x, y))
                    S.Point3 = Point.Subtract(S.Point3, New Point(x, y))
                End If

            Next
        Next

        Return OriginalPg
    End Function
    ''' <summary>
    ''' Translates the geometry in place so its bounds' top-left corner lands at (X,Y). With bounds
    ''' starting at (10,5) and a target of (3,1), the offset is (7,4) and a point at (12,7) becomes
    ''' (5,3).
    ''' </summary>
    Public Shared Function MoveToXY(ByVal OriginalPg As PathGeometry, _
                                    ByVal X As Double, _
                                    ByVal Y As Double) As PathGeometry


        Dim bnds As New Rect
        bnds = OriginalPg.Bounds
        Dim x0 As Double = bnds.TopLeft.X - X
        Dim y0 As Double = bnds.TopLeft.Y - Y


        For Each Path As PathFigure In OriginalPg.Figures
            Path.StartPoint = Point.Subtract(Path.StartPoint, _
                                             New Point(x0, y0))
            For Each S As Object In Path.Segments
                If TypeOf S Is LineSegment Or TypeOf S Is ArcSegment Then
                    S.Point = Point.Subtract(S.Point, _
                                             New Point(x0, y0))
                End If
                If TypeOf S Is BezierSegment Then
                    S.Point1 = Point.Subtract(S.Point1, _
                                              New Point(x0, y0))
                    S.Point2 = Point.Subtract(S.Point2, _
                                              New Point(x0, y0))
                    S.Point3 = Point.Subtract(S.Point3, _
                                              New Point(x0, y0))
                End If
            Next
        Next


        Return OriginalPg
    End Function

    ''' <summary>
    ''' Recursively lowers pMin to the smallest top-left X and Y found among all drawings in the
    ''' group and its subgroups, then returns it. The caller must seed pMin with values at least as
    ''' large as any expected coordinate. pMin is passed by value, so the updated point comes back
    ''' only through the return value.
    ''' </summary>
    Public Shared Function MinXYGroup(ByRef originalIm As DrawingGroup, _
                                      ByVal pMin As Point, _
                                      Optional ByVal withPen As Boolean = True) As Point
        For Each vDraw In originalIm.Children
            ' A subgroup's result becomes the running minimum for the remaining siblings.
            If TypeOf vDraw Is DrawingGroup Then pMin = MinXYGroup(CType(vDraw, DrawingGroup), pMin, withPen) : Continue For
            If withPen Then
                Dim bnds As New Rect
                bnds = vDraw.Bounds
                ' Drawing.Bounds includes the stroke, so half of PEN_SIZE is added back. With a
                ' left edge of 9 and a PEN_SIZE of 2, the candidate X is 10.
                If bnds.TopLeft.X + PEN_SIZE / 2 < pMin.X Then pMin.X = bnds.TopLeft.X + PEN_SIZE / 2
                If bnds.TopLeft.Y + PEN_SIZE / 2 < pMin.Y Then pMin.Y = bnds.TopLeft.Y + PEN_SIZE / 2
            Else
                Dim bnds As New Rect
                ' Without the pen, the raw geometry bounds are used; a child that is neither a
                ' DrawingGroup nor a GeometryDrawing fails this cast.
                bnds = CType(vDraw, GeometryDrawing).Geometry.Bounds
                If bnds.TopLeft.X < pMin.X Then pMin.X = bnds.TopLeft.X
                If bnds.TopLeft.Y < pMin.Y Then pMin.Y = bnds.TopLeft.Y
            End If

        Next

        MinXYGroup = pMin
    End Function


    ''' <summary>
    ''' Mirror of MinXYGroup: recursively raises pMax to the largest bottom-right X and Y,
    ''' subtracting half PEN_SIZE from stroked bounds when withPen is True. Seed pMax with values no
    ''' larger than any expected coordinate.
    ''' </summary>
    Public Shared Function MaxXYGroup(ByRef originalIm As DrawingGroup, _
                                      ByVal pMax As Point, _
                                      Optional ByVal withPen As Boolean = True) As Point
        For Each vDraw In originalIm.Children
            If TypeOf vDraw Is DrawingGroup Then pMax = MaxXYGroup(CType(vDraw, DrawingGroup), pMax, withPen) : Continue For
            If withPen Then
                Dim bnds As New Rect
                bnds = vDraw.Bounds

                If bnds.BottomRight.X - PEN_SIZE / 2 > pMax.X Then pMax.X = bnds.BottomRight.X - PEN_SIZE / 2
                If bnds.BottomRight.Y - PEN_SIZE / 2 > pMax.Y Then pMax.Y = bnds.BottomRight.Y - PEN_SIZE / 2
            Else
                Dim bnds As New Rect
                bnds = CType(vDraw, GeometryDrawing).Geometry.Bounds
                If bnds.BottomRight.X > pMax.X Then pMax.X = bnds.BottomRight.X
                If bnds.BottomRight.Y > pMax.Y Then pMax.Y = bnds.BottomRight.Y

            End If
        Next

        MaxXYGroup = pMax
    End Function


    ''' <summary>
    ''' Shifts every point of the geometry in place by (x,y); with (3,-2), a point at (1,1) becomes
    ''' (4,-1).
    ''' </summary>
    Public Shared Function AddValToPoint(ByVal OriginalPg As PathGeometry, ByVal x As Double, ByVal y As Double) As PathGeometry
        Dim bnds As New Rect
        bnds = OriginalPg.Bounds

        Dim X1 As Double = x
        Dim y1 As Double = y

        For Each Path As PathFigure In OriginalPg.Figures
            Path.StartPoint = Point.Add(Path.StartPoint, _
                                        New Point(X1, y1))
            For Each S As Object In Path.Segments
                If TypeOf S Is LineSegment Or TypeOf S Is ArcSegment Then
                    S.Point = Point.Add(S.Point, _
                                        New Point(X1, y1))
                End If
                If TypeOf S Is BezierSegment Then
                    S.Point1 = Point.Add(S.Point1, _
                                         New Point(X1, y1))
                    S.Point2 = Point.Add(S.Point2, _
                                         New Point(X1, y1))
                    S.Point3 = Point.Add(S.Point3, _
                                         New Point(X1, y1))
                End If
            Next
        Next

        Return OriginalPg
    End Function

    ''' <summary>
    ''' Flips the geometry in place top-to-bottom about the horizontal line through the middle of
    ''' its bounds, so the bounds themselves stay where they are.
    ''' </summary>
    Public Shared Function MirrorYAxisGeometry(ByVal OriginalPg As PathGeometry) As PathGeometry
        Dim bnds As New Rect
        bnds = OriginalPg.Bounds
        ' y1 is the vertical centre: for bounds from Y=0 with height 10, y1 is 5, and a point at
        ' Y=2 maps to 2+2*(5-2)=8.
        Dim y1 As Double = bnds.BottomLeft.Y - bnds.Height / 2

        For Each Path As PathFigure In OriginalPg.Figures
            Path.StartPoint = New Point(Path.StartPoint.X, Path.StartPoint.Y + 2 * (y1 - Path.StartPoint.Y))
            For Each S As Object In Path.Segments
                If TypeOf S Is LineSegment Or TypeOf S Is ArcSegment Then
                    S.Point = New Point(S.point.x, S.Point.Y + 2 * (y1 - S.Point.y))
                    ' A reflection reverses orientation, so an arc keeps its shape only if its
                    ' sweep direction flips and its ellipse rotation angle changes sign.
                    If TypeOf S Is ArcSegment Then CType(S, ArcSegment).SweepDirection = If(CType(S, ArcSegment).SweepDirection = SweepDirection.Clockwise, SweepDirection.Counterclockwise, SweepDirection.Clockwise)
                    If TypeOf S Is ArcSegment Then CType(S, ArcSegment).RotationAngle = -CType(S, ArcSegment).RotationAngle
                End If
                If TypeOf S Is BezierSegment Then
                    S.Point1 = New Point(S.point1.x, S.Point1.y + 2 * (y1 - S.Point1.y))
                    S.point2 = New Point(S.point2.x, S.Point2.y + 2 * (y1 - S.Point2.y))
                    S.point3 = New Point(S.point3.x, S.Point3.y + 2 * (y1 - S.Point3.y))
                End If
            Next
        Next
        Return OriginalPg
    End Function
    ''' <summary>
    ''' Hit test: returns True as soon as any GeometryDrawing in the group, at any depth, has a fill
    ''' that contains pt. Children are matched by their exact runtime type, so other drawing kinds
    ''' are ignored.
    ''' </summary>
    Public Shared Function EnumDrawingGroup(ByVal drawingGroup As DrawingGroup, ByVal pt As Point) As Boolean
        Dim Chs As DrawingCollection

        Chs = drawingGroup.Children
        For Each Ch In Chs
            If Ch.GetType() Is GetType(DrawingGroup) Then
                ' A subgroup that misses does not end the search; the loop goes on to later
                ' siblings.
                If EnumDrawingGroup(Ch, pt) = False Then Continue For
                Return True

            ElseIf Ch.GetType() Is GetType(GeometryDrawing) Then
                If CType(Ch, GeometryDrawing).Geometry.FillContains(pt) = True Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Recursively sets the pen on every GeometryDrawing: a Valore of 0 removes the outline, and
    ''' any other value gives a white pen Valore units thick.
    ''' </summary>
    Public Shared Sub PenThick(ByRef Dg As DrawingGroup, ByVal Valore As Integer)
        For Each vDraw In Dg.Children
            If TypeOf vDraw Is DrawingGroup Then PenThick(CType(vDraw, DrawingGroup), Valore) : Continue For
            If Valore = 0 Then
                CType(vDraw, GeometryDrawing).Pen = Nothing
            Else
                CType(vDraw, GeometryDrawing).Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White), Valore)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Replaces each descendant GeometryDrawing's geometry with a transformed copy made by
    ''' TrasformPathGeometry. When ScaleTra is omitted, the group's own Transform is used and must
    ''' be convertible to ScaleTransform. Each geometry must be a PathGeometry.
    ''' </summary>
    Public Shared Sub TransformDrawingGroup(ByRef originalIm As DrawingGroup, _
                                            Optional ByVal ScaleTra As ScaleTransform = Nothing)

        Dim st As ScaleTransform

        If ScaleTra Is Nothing Then
            st = originalIm.Transform
        Else
            st = ScaleTra

        End If


        For Each Drawing In originalIm.Children
            ' The chosen transform is passed down, so nested groups use the parent's transform
            ' rather than their own.
            If TypeOf Drawing Is DrawingGroup Then TransformDrawingGroup(CType(Drawing, DrawingGroup), st) : Continue For
            CType(Drawing, System.Windows.Media.GeometryDrawing).Geometry = TrasformPathGeometry(CType(CType(Drawing, 
                                                             System.Windows.Media.GeometryDrawing).Geometry,
                                                             PathGeometry), st)
        Next

    End Sub


    ''' <summary>
    ''' Recursively mirrors every GeometryDrawing about the coordinate asse. A Mode of "VERTICALE",
    ''' in any letter case, flips Y about the line Y=asse; any other Mode flips X about X=asse.
    ''' </summary>
    Public Shared Sub Mirror(ByRef originalIm As DrawingGroup, ByVal asse As Double, ByVal Mode As String)
        If UCase(Mode) = "VERTICALE" Then
            For Each Drawing In originalIm.Children
                If TypeOf Drawing Is _
                    DrawingGroup Then Mirror(CType(Drawing,  _
                                                   DrawingGroup), asse, Mode) : Continue For
                CType(Drawing, System.Windows.Media.GeometryDrawing).Geometry = _
                    MirrorOnYAxisGeometry(CType(Drawing,  _
                                                      System.Windows.Media.GeometryDrawing).Geometry, asse)


            Next
        Else

            For Each Drawing In originalIm.Children
                If TypeOf Drawing Is _
                    DrawingGroup Then Mirror(CType(Drawing,  _
                                                   DrawingGroup), asse, Mode) : Continue For
                CType(Drawing, System.Windows.Media.GeometryDrawing).Geometry = _
                    MirrorOnXAxisGeometry(CType(Drawing,  _
                                                      System.Windows.Media.GeometryDrawing).Geometry, asse)


            Next

        End If
    End Sub

    ''' <summary>
    ''' Like MirrorYAxisGeometry, but about the given line Y=asse instead of the bounds' centre.
    ''' With asse 5, Y=2 maps to 8 and Y=9 maps to 1. The geometry is changed in place.
    ''' </summary>
    Public Shared Function MirrorOnYAxisGeometry(ByVal OriginalPg As PathGeometry, ByVal asse As Double) As PathGeometry
        Dim bnds As Double = asse
        For Each Path As PathFigure In OriginalPg.Figures
            Path.StartPoint = New Point(Path.StartPoint.X, Path.StartPoint.Y + 2 * (bnds - Path.StartPoint.Y))
            For Each S As Object In Path.Segments
                If TypeOf S Is LineSegment Or TypeOf S Is ArcSegment Then
                    S.Point = New Point(S.point.x, S.Point.Y + 2 * (bnds - S.Point.y))
                    If TypeOf S Is ArcSegment Then CType(S, ArcSegment).SweepDirection = If(CType(S, ArcSegment).SweepDirection = SweepDirection.Clockwise, SweepDirection.Counterclockwise, SweepDirection.Clockwise)
                    If TypeOf S Is ArcSegment Then CType(S, ArcSegment).RotationAngle = -CType(S, ArcSegment).RotationAngle
                End If
                If TypeOf S Is BezierSegment Then
                    S.Point1 = New Point(S.point1.x, S.Point1.y + 2 * (bnds - S.Point1.y))
                    S.point2 = New Point(S.point2.x, S.Point2.y + 2 * (bnds - S.Point2.y))
                    S.point3 = New Point(S.point3.x, S.Point3.y + 2 * (bnds - S.Point3.y))
                End If
            Next
        Next
        Return OriginalPg
    End Function
    ''' <summary>
    ''' Horizontal counterpart: each X becomes 2*asse-X, so with asse 10, X=4 maps to 16. Arcs get
    ''' the same sweep and angle flip, because this reflection also reverses orientation.
    ''' </summary>
    Public Shared Function MirrorOnXAxisGeometry(ByVal OriginalPg As PathGeometry, ByVal asse As Double) As PathGeometry
        Dim bnds As Double = asse
        For Each Path As PathFigure In OriginalPg.Figures
            Path.StartPoint = New Point(Path.StartPoint.X + 2 * (bnds - Path.StartPoint.X), Path.StartPoint.Y)
            For Each S As Object In Path.Segments
                If TypeOf S Is LineSegment Or TypeOf S Is ArcSegment Then
                    S.Point = New Point(S.point.x + 2 * (bnds - S.Point.x), S.Point.y)
                    If TypeOf S Is ArcSegment Then CType(S, ArcSegment).SweepDirection = If(CType(S, ArcSegment).SweepDirection = SweepDirection.Clockwise, SweepDirection.Counterclockwise, SweepDirection.Clockwise)
                    If TypeOf S Is ArcSegment Then CType(S, ArcSegment).RotationAngle = -CType(S, ArcSegment).RotationAngle
                End If
                If TypeOf S Is BezierSegment Then
                    S.Point1 = New Point(S.point1.x + 2 * (bnds - S.Point1.x), S.Point1.y)
                    S.point2 = New Point(S.point2.x + 2 * (bnds - S.Point2.x), S.Point2.y)
                    S.point3 = New Point(S.point3.x + 2 * (bnds - S.Point3.x), S.Point3.y)
                End If
            Next
        Next
        Return OriginalPg
    End Function

    ''' <summary>
    ''' Same rebuilding as TrasformPathGeometry, but arcs are also adjusted for rotation. The points
    ''' of line, arc and Bezier segments are mapped through ST, or through the geometry's own
    ''' Transform when ST is omitted, and the result has no Transform of its own.
    ''' </summary>
    Public Shared Function RotateGeometry(ByVal OriginalPg As PathGeometry, _
                                          Optional ByVal ST As RotateTransform = Nothing) As PathGeometry

        Dim ptgeo As New PathGeometry
        Dim Segmentsc As New PathSegmentCollection()
        Dim fig As New PathFigure()
        Dim Figuresc As New PathFigureCollection()

        Dim trasformazione As GeneralTransform

        If ST Is Nothing Then
            trasformazione = OriginalPg.Transform
        Else
            trasformazione = ST

        End If

        For Each Path As PathFigure In OriginalPg.Figures
            Dim trasfigura As New PathFigure()

            trasfigura.StartPoint = trasformazione.Transform(Path.StartPoint)
            For Each S As Object In Path.Segments
                Dim tls As LineSegment

                If TypeOf S Is LineSegment Then
                    tls = New LineSegment
                    tls.Point = trasformazione.Transform(S.Point)

                    Segmentsc.Add(tls)

                End If
                If TypeOf S Is ArcSegment Then
                    Dim tas As New ArcSegment
                    tas.Point = trasformazione.Transform(S.Point)
                    Dim pnt As New Point(S.Size.Width, S.Size.Height)
                    ' For a ScaleTransform, the radii are passed through the full Transform call,
                    ' so any centre offset of that transform is applied to them as well.
                    If TypeOf trasformazione Is ScaleTransform Then pnt = trasformazione.Transform(pnt)
                    tas.Size = New Size(pnt.X, pnt.Y)
                    tas.SweepDirection = S.SweepDirection
                    tas.IsLargeArc = S.IsLargeArc
                    tas.RotationAngle = S.RotationAngle
                    ' Rotating the end points alone would leave the ellipse axes in place, so the
                    ' transform's angle is added to the arc's own rotation; a 30-degree arc under
                    ' a 45-degree rotation ends at 75.
                    If TypeOf trasformazione Is RotateTransform Then tas.RotationAngle += CType(trasformazione, RotateTransform).Angle
                    Segmentsc.Add(tas)

                End If


                If TypeOf S Is BezierSegment Then

                    Dim tbs As New BezierSegment
                    tbs.Point1 = trasformazione.Transform(S.Point1)
                    tbs.Point2 = trasformazione.Transform(S.Point2)
                    tbs.Point3 = trasformazione.Transform(S.Point3)
                    Segmentsc.Add(tbs)
                End If


            Next
            trasfigura.Segments = Segmentsc
            Segmentsc = New PathSegmentCollection

            Figuresc.Add(trasfigura)

        Next

        ptgeo.Figures = Figuresc
        Return ptgeo

    End Function

    ''' <summary>
    ''' Returns the bounding box of a Width-by-Height rectangle placed at the origin and rotated by
    ''' angolo about its own centre; r's position is ignored. A 10-by-20 rectangle turned 90 degrees
    ''' about (5,10) gives bounds from X -5 to 15 and Y 5 to 15.
    ''' </summary>
    Public Shared Function GetRotateBound(ByVal r As Rect, ByVal angolo As Double) As Rect

        Dim ptGeo As New PathGeometry

        Dim fig As New PathFigure()
        fig.StartPoint = New Point(0, 0)
        fig.Segments.Add(New LineSegment(New Point(0, r.Height), True))
        fig.Segments.Add(New LineSegment(New Point(r.Width, r.Height), True))
        fig.Segments.Add(New LineSegment(New Point(r.Width, 0), True))
        fig.Segments.Add(New LineSegment(New Point(0, 0), True))
        ptGeo.Figures.Add(fig)

        Dim st As New RotateTransform(angolo, r.Width / 2, r.Height / 2)

        ' RotateGeometry is called without ST, so it reads this Transform to obtain the rotation.
        ptGeo.Transform = st

        Return (RotateGeometry(ptGeo)).Bounds

    End Function

    ''' <summary>
    ''' Wrapping a clone in a fresh geometry measures one figure alone. The source geometry's
    ''' Transform is not applied, and an Index outside the figure list throws.
    ''' </summary>
    Public Shared Function FiguresBound(ByVal pg As PathGeometry, ByVal Index As Integer) As Rect
        'Restituisce i limiti della figura presente 
        'nella PathGeometry

        Dim p As New PathGeometry
        p.Figures.Add(pg.Figures(Index).Clone)
        Return p.Bounds

    End Function
    ''' <summary>
    ''' Serialises one figure as "x;y#" pairs, start point first, each value formatted with
    ''' FormatString, giving text shaped like 1;2#3;4#. Every segment must be a LineSegment, or the
    ''' For Each cast fails. The output matches the plain-list branch of FromStringToGeo.
    ''' </summary>
    Public Shared Function BuildGeometryString(ByVal pf As PathFigure, ByVal FormatString As String) As String
        Dim strG As String
        ' Trim removes the leading space that Str gives non-negative numbers.
        strG = Str(Format(pf.StartPoint.X, FormatString)).Trim & ";" & Str(Format(pf.StartPoint.Y, _
                                                                                  FormatString)).Trim & "#"
        For Each Ln As LineSegment In pf.Segments

            strG = strG & Str(Format(Ln.Point.X, FormatString)).Trim & ";" & Str(Format(Ln.Point.Y,  _
                                                                                        FormatString)).Trim & "#"

        Next


        Return strG
    End Function
    ''' <summary>
    ''' Parses a contour string into a PathGeometry, multiplying every coordinate or length by CF.
    ''' The string must be at least four characters long because of the Substring call. Text
    ''' starting with "S0" selects a shape by its four-character code, and any other text is read as
    ''' a list of points.
    ''' </summary>
    Public Shared Function FromStringToGeo(ByVal StrinGeo As String, ByVal CF As Double) As PathGeometry
        Dim pg As PathGeometry = Nothing
        Dim TYPCOntour As String = StrinGeo.Substring(0, 4)
        If TYPCOntour.StartsWith("S0") Then
            ' Fields 1 to 4 after splitting on "#" are the start X, start Y, L1 and L2. Val reads
            ' only a leading number, so a non-numeric field becomes 0.
            Dim Param_Str() As String = Split(StrinGeo, "#", -1, vbBinaryCompare)

            'Caricamento dati Figura
            Dim xStart As Double = CDbl(Val(Param_Str(1))) * CF
            Dim yStart As Double = CDbl(Val(Param_Str(2))) * CF

            Dim L1 As Double = CDbl(Val(Param_Str(3))) * CF
            Dim L2 As Double = CDbl(Val(Param_Str(4))) * CF

            ' An "S0" code not listed here leaves pg as Nothing, and Nothing is returned.
            Select Case TYPCOntour
                Case "S001" : Dim ls As New S001(xStart, yStart,
                                                 1, Nothing, L1, L2) : pg = ls.PathGeo(0)

                Case "S002" : Dim ls As New S002(xStart, yStart,
                                                 1, Nothing, L1, L2) : pg = ls.PathGeo(0)

                ' From S003 onwards, the built outline is moved so its bounds' top-left corner
                ' sits at (L1,L2), using the already scaled values.
                Case "S003" : Dim ls As New S003(xStart, yStart,
                                                 1, Nothing, L1, L2) : pg = MoveToXY(ls.PathGeo(0), L1, L2)

                Case "S004" : Dim ls As New S004(xStart, yStart,
                                                 1, Nothing, L1, L2) : pg = MoveToXY(ls.PathGeo(0), L1, L2)

                Case "S005" : Dim ls As New S005(xStart, yStart,
                                                 1, Nothing, L1, L2) : pg = MoveToXY(ls.PathGeo(0), L1, L2)

                Case "S006" : Dim ls As New S006(xStart, yStart,
                                                 1, Nothing, L1, L2) : pg = MoveToXY(ls.PathGeo(0), L1, L2)

                Case "S007" : Dim ls As New S007(xStart, yStart,
                                                 1, Nothing, L1, L2) : pg = MoveToXY(ls.PathGeo(0), L1, L2)
                Case "S008" : Dim ls As New S008(xStart, yStart,
                                                 1, Nothing, L1, L2) : pg = MoveToXY(ls.PathGeo(0), L1, L2)
                Case "S009" : Dim ls As New S009(xStart, yStart,
                                                 1, Nothing, L1, L2) : pg = MoveToXY(ls.PathGeo(0), L1, L2)
                Case "S010" : Dim ls As New S010(xStart, yStart,
                                                 1, Nothing, L1, L2) : pg = MoveToXY(ls.PathGeo(0), L1, L2)

            End Select


        Else

            'CREO IL PATHGEOMETRY
            Dim ptgeo As New PathGeometry
            Dim fig As New PathFigure()

            ' Plain form: each "#"-separated piece is "x;y". The first piece is the start point
            ' and the rest become straight LineSegments in a single figure.
            Dim prf() As String = Split(StrinGeo, "#", -1, vbBinaryCompare)
            fig.StartPoint = New Point(CDbl(Val(Split(prf(0), ";", -1, vbBinaryCompare)(0))) * CF,
                                       CDbl(Val(Split(prf(0), ";", -1, vbBinaryCompare)(1))) * CF)
            For I = 1 To prf.Count - 1

                ' Empty pieces, such as the one after a trailing "#", are skipped. A non-empty
                ' piece lacking ";" has no second field and throws. With CF 10, "1;2#3;4#" gives a
                ' start of (10,20) and a line to (30,40).
                If prf(I) <> "" Then

                    fig.Segments.Add(New LineSegment(New Point(CDbl(Val(Split(prf(I), ";", -1, vbBinaryCompare)(0))) * CF, CDbl(Val(Split(prf(I), ";", -1, vbBinaryCompare)(1))) * CF), True))
                End If

            Next
            ptgeo.Figures.Add(fig)
            pg = ptgeo
        End If
        Return pg
    End Function
End Class
