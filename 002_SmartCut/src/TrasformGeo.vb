' Shared helpers that reshape WPF path geometries and the drawing trees built from them:
' flattening poly segments, baking scale or rotation transforms into points, translating,
' mirroring, measuring and hit testing. The geometry functions act only on LineSegment, ArcSegment
' and BezierSegment, and ToLineSegment is what turns PolyLine and PolyBezier segments into those
' types. TrasformPathGeometry and RotateGeometry build new geometries. MoveTo00, MoveToXY,
' AddValToPoint and the mirror functions change the passed geometry in place and return that same
' instance. The DrawingGroup routines recurse into nested groups, cast every other child to
' GeometryDrawing and apply the geometry functions to each leaf; MinXYGroup yields the pMin that
' moveToXYGroup takes.
Imports System.Windows
Imports System.Windows.Media
Imports VStudioWDLL
Imports System.Linq


Public Class TrasformGeo

    ''' <summary>
    ''' Builds a new geometry with one open figure per original figure, keeping each start point.
    ''' Each PolyLineSegment point becomes its own LineSegment, and PolyBezierSegment points are
    ''' taken in threes as Point1, Point2 and Point3 of a BezierSegment. Line, Arc and Bezier
    ''' segments are added as they are, and any other segment type is left out. Every new figure
    ''' gets IsClosed False, whatever the original said.
    ''' </summary>
    Public Shared Function ToLineSegment(ByVal OriginalPg As PathGeometry) As PathGeometry

        Dim pg As New PathGeometry()
        Dim pfc As New PathFigureCollection()


        For Each pf As PathFigure In OriginalPg.Figures

            Dim s_Col As New PathSegmentCollection()
            s_Col.Clear()

            Dim nPf As New PathFigure()
            nPf.StartPoint = pf.StartPoint


            ' s is typed Object, so members such as Points are reached by late binding; the TypeOf
            ' checks decide which members exist.
            For Each s As Object In pf.Segments

                If TypeOf s Is PolyLineSegment Then

                    For Each pt As Point In s.Points

                        Dim ls As New LineSegment()
                        ls.Point = (New Point(pt.X, pt.Y))
                        s_Col.Add(ls)
                    Next

                End If

                If TypeOf s Is PolyBezierSegment Then

                    ' segment have 3x control points, no start point

                    Dim st As Integer = 1
                    Dim p1 As Point
                    Dim p2 As Point
                    Dim p3 As Point

                    For Each pt As Point In s.Points

                        ' Points are consumed three at a time: with seven points, two
                        ' BezierSegments are made from points 1-3 and 4-6, and the seventh is
                        ' dropped because st never reaches 3 again.
                        Select Case st
                            Case 1
                                p1 = pt
                                st += 1
                            Case 2
                                p2 = pt
                                st += 1
                            Case 3
                                p3 = pt

                                Dim bz As New BezierSegment()
                                bz.Point1 = p1
                                bz.Point2 = p2
                                bz.Point3 = p3

                                s_Col.Add(bz)

                                st = 1
                        End Select

                    Next

                End If

                If TypeOf s Is LineSegment Then
                    s_Col.Add(s)
                End If

                If TypeOf s Is ArcSegment Then
                    s_Col.Add(s)
                End If

                If TypeOf s Is BezierSegment Then
                    s_Col.Add(s)
                End If


            Next
            nPf.IsClosed = False
            nPf.Segments = s_Col
            pfc.Add(nPf)
        Next
        pg.Figures = pfc
        Return pg
    End Function

    ''' <summary>
    ''' Returns a new geometry whose points have the transform baked in, with its own Transform left
    ''' unset. The transform is ST when given, otherwise the geometry's own Transform. Start points
    ''' and the points of Line, Arc and Bezier segments are mapped through it. Other segment types
    ''' are dropped, and IsClosed and IsFilled take PathFigure defaults.
    ''' </summary>
    Public Shared Function TrasformPathGeometry(ByVal OriginalPg As PathGeometry, Optional ByVal ST As ScaleTransform = Nothing) As PathGeometry

        Dim nPg As New PathGeometry
        Dim s_Col As New PathSegmentCollection()
        Dim nPf As New PathFigure()
        Dim pfc As New PathFigureCollection()

        Dim gt As GeneralTransform
        If ST Is Nothing Then
            gt = OriginalPg.Transform
        Else
            gt = ST
        End If

        For Each pf As PathFigure In OriginalPg.Figures

            Dim nPf_temp As New PathFigure()
            nPf_temp.StartPoint = gt.Transform(pf.StartPoint)

            For Each s As Object In pf.Segments

                If TypeOf s Is LineSegment Then
                    Dim ls As New LineSegment()
                    ls.Point = gt.Transform(s.Point)
                    s_Col.Add(ls)
                End If

                If TypeOf s Is ArcSegment Then
                    Dim arc As New ArcSegment()
                    arc.Point = gt.Transform(CType(s, ArcSegment).Point)
                    Dim size As New Point(CType(s, ArcSegment).Size.Width, CType(s, ArcSegment).Size.Height)
                    ' Arc radii are lengths rather than positions, so they are multiplied by the
                    ' scale factors instead of being mapped. Radii 10×4 with ScaleX 2 and ScaleY
                    ' 0.5 become 20×2. For any other transform type the radii are copied
                    ' unchanged.
                    If TypeOf gt Is ScaleTransform Then
                        size = New Point(size.X * CType(gt, ScaleTransform).ScaleX, size.Y * CType(gt, ScaleTransform).ScaleY)
                    End If
                    arc.Size = New Size(size.X, size.Y)
                    arc.SweepDirection = CType(s, ArcSegment).SweepDirection
                    arc.IsLargeArc = CType(s, ArcSegment).IsLargeArc
                    arc.RotationAngle = CType(s, ArcSegment).RotationAngle
                    s_Col.Add(arc)
                End If


                If TypeOf s Is BezierSegment Then
                    Dim bz As New BezierSegment()
                    bz.Point1 = gt.Transform(s.Point1)
                    bz.Point2 = gt.Transform(s.Point2)
                    bz.Point3 = gt.Transform(s.Point3)
                    s_Col.Add(bz)
                End If

            Next

            nPf_temp.Segments = s_Col
            ' Each figure gets a fresh collection. Without it, every later figure would append its
            ' segments into the collection already given to the previous figure.
            s_Col = New PathSegmentCollection()

            pfc.Add(nPf_temp)
        Next

        nPg.Figures = pfc
        Return nPg
    End Function

    ''' <summary>
    ''' Shifts the geometry in place so that its Bounds top-left lands on (0,0), and returns the
    ''' same instance. Bounds covers curve extents; with a top-left of (30,12), a point at (50,40)
    ''' becomes (20,28). Only the points of Line, Arc and Bezier segments move, and other segment
    ''' types stay where they were.
    ''' </summary>
    Public Shared Function MoveTo00(ByVal OriginalPg As PathGeometry) As PathGeometry
        Dim r As New Rect

        ' Bounds is read once, before any point moves, so the same offset applies to every point.
        r = OriginalPg.Bounds
        Dim nx As Double = r.TopLeft.X 'LeftMargin
        Dim ny As Double = r.TopLeft.Y 'TopMargin

        For Each pf As PathFigure In OriginalPg.Figures

            pf.StartPoint = pf.StartPoint - New Point(nx, ny)

            For Each s As Object In pf.Segments

                If TypeOf s Is LineSegment Or TypeOf s Is ArcSegment Then
                    ' segment has x,y
                    s.Point = s.Point - New Point(nx, ny)
                End If

                If TypeOf s Is BezierSegment Then
                    ' segment have 3x control points, no start point

                    s.Point1 = s.Point1 - New Point(nx, ny)
                    s.Point2 = s.Point2 - New Point(nx, ny)
                    s.Point3 = s.Point3 - New Point(nx, ny)
                End If

            Next

        Next
        Return OriginalPg

    End Function

    ''' <summary>
    ''' Works like MoveTo00 but targets (x,y): the offset is the current top-left minus the target,
    ''' and it is subtracted from every point. With a left edge at 30 and x = 100, nx is -70, so a
    ''' point at 50 moves to 120.
    ''' </summary>
    Public Shared Function MoveToXY(ByVal OriginalPg As PathGeometry, ByVal x As Double, ByVal y As Double) As PathGeometry
        Dim r As New Rect

        r = OriginalPg.Bounds
        Dim nx As Double = r.TopLeft.X - x
        Dim ny As Double = r.TopLeft.Y - y

        For Each pf As PathFigure In OriginalPg.Figures

            pf.StartPoint = pf.StartPoint - New Point(nx, ny)

            For Each s As Object In pf.Segments

                If TypeOf s Is LineSegment Or TypeOf s Is ArcSegment Then
                    ' segment has x,y
                    s.Point = s.Point - New Point(nx, ny)
                End If

                If TypeOf s Is BezierSegment Then
                    ' segment have 3x control points, no start point

                    s.Point1 = s.Point1 - New Point(nx, ny)
                    s.Point2 = s.Point2 - New Point(nx, ny)
                    s.Point3 = s.Point3 - New Point(nx, ny)
                End If

            Next

        Next
        Return OriginalPg

    End Function

    ''' <summary>
    ''' Moves a whole drawing tree by the offset from pMin to (x,y), changing every leaf geometry in
    ''' place through AddValToPoint. With pMin (10,20) and x,y (50,50), every point moves by
    ''' (40,30). Nested groups receive the same pMin, so the tree moves as one piece. Children that
    ''' are neither a DrawingGroup nor a GeometryDrawing holding a PathGeometry fail the casts.
    ''' </summary>
    Public Shared Sub moveToXYGroup(ByRef originalIm As System.Windows.Media.DrawingGroup, ByVal x As Double, ByVal y As Double, ByVal pMin As Point)
        ' trasla lo spostamento su ogni oggetto in originalIm in proporzione con pMin + x,y 
        ' = spostamento da pMin a x,y
        ' fare Min_XY di tutto l'oggetto prima di richiamare questa funzione
        If originalIm.Opacity = 0.99 Then
            ' A group whose Opacity is exactly 0.99 also has its matching entry in
            ' LavorazioneShared.MyPassP.PassElements shifted. That entry is looked up from the
            ' group's last child, and the same offset is passed through Utility.XReal and
            ' Utility.YRealTop, with the Y result negated. This check runs for nested groups too.
            LavorazioneShared.MyPassP.PassElements(Utility.IndividuaPassElementInPassP(originalIm.Children((originalIm.Children.Count - 1)))).Shift(Utility.XReal(x - pMin.X, LavorazioneShared.MyPassP.MyCanvas, LavorazioneShared.MyPassP.Width), -Utility.YRealTop(y - pMin.Y, LavorazioneShared.MyPassP.MyCanvas, LavorazioneShared.MyPassP.Height))
        End If
        For Each child As Drawing In originalIm.Children
            If TypeOf (child) Is DrawingGroup Then
                moveToXYGroup(child, x, y, pMin)
            Else
                CType(child, GeometryDrawing).Geometry = AddValToPoint(CType(child, GeometryDrawing).Geometry, x - pMin.X, y - pMin.Y)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Walks the tree and returns the smallest left and top edges among its leaves, starting from
    ''' the pMin passed in. The result never exceeds that seed, so the seed has to be larger than
    ''' any coordinate the drawing can have. Recursive calls feed the running minimum back in.
    ''' </summary>
    Public Shared Function MinXYGroup(ByRef originalIm As System.Windows.Media.DrawingGroup, ByVal pMin As Point, Optional withPen As Boolean = True) As Point
        For Each child As Drawing In originalIm.Children
            If TypeOf (child) Is DrawingGroup Then
                pMin = MinXYGroup(child, pMin, withPen)
            Else
                Dim r As Rect
                ' Drawing.Bounds includes the stroke, and adding half of PEN_SIZE backs that out
                ' for a pen of that width. Bounds starting at x = 8 with PEN_SIZE 4 give a
                ' candidate of 10. Without withPen the bare geometry bounds are used, which
                ' requires the child to be a GeometryDrawing.
                If withPen Then
                    r = child.Bounds
                    If r.TopLeft.X + LavorazioneShared.PEN_SIZE / 2 < pMin.X Then
                        pMin.X = r.TopLeft.X + LavorazioneShared.PEN_SIZE / 2
                    End If
                    If r.TopLeft.Y + LavorazioneShared.PEN_SIZE / 2 < pMin.Y Then
                        pMin.Y = r.TopLeft.Y + LavorazioneShared.PEN_SIZE / 2
                    End If
                Else
                    r = CType(child, GeometryDrawing).Geometry.Bounds
                    If r.TopLeft.X < pMin.X Then
                        pMin.X = r.TopLeft.X
                    End If
                    If r.TopLeft.Y < pMin.Y Then
                        pMin.Y = r.TopLeft.Y
                    End If
                End If

            End If
        Next

        Return pMin
    End Function

    ''' <summary>
    ''' Same walk as MinXYGroup, for the bottom-right corner. The seed pMax has to be smaller than
    ''' any coordinate the drawing can have, because the result never falls below it.
    ''' </summary>
    Public Shared Function MaxXYGroup(ByRef originalIm As System.Windows.Media.DrawingGroup, ByVal pMax As Point, Optional withPen As Boolean = True) As Point
        ' withpen = with line thickness of drawing
        For Each child As Drawing In originalIm.Children
            If TypeOf (child) Is DrawingGroup Then
                pMax = MaxXYGroup(child, pMax, withPen)
            Else
                Dim r As Rect
                If withPen Then 'with line thickness
                    r = child.Bounds
                    ' Here half of PEN_SIZE is subtracted to pull the stroked right and bottom
                    ' edges back in. Bounds ending at 110 with PEN_SIZE 4 give 108.
                    If r.BottomRight.X - LavorazioneShared.PEN_SIZE / 2 > pMax.X Then
                        pMax.X = r.BottomRight.X - LavorazioneShared.PEN_SIZE / 2
                    End If
                    If r.BottomRight.Y - LavorazioneShared.PEN_SIZE / 2 > pMax.Y Then
                        pMax.Y = r.BottomRight.Y - LavorazioneShared.PEN_SIZE / 2
                    End If
                Else
                    r = CType(child, GeometryDrawing).Geometry.Bounds
                    If r.BottomRight.X > pMax.X Then
                        pMax.X = r.BottomRight.X
                    End If
                    If r.BottomRight.Y > pMax.Y Then
                        pMax.Y = r.BottomRight.Y
                    End If
                End If

            End If
        Next

        Return pMax
    End Function

    ''' <summary>
    ''' Translates the geometry in place by (x,y) and returns the same instance; moveToXYGroup uses
    ''' it to apply one offset to every leaf. Only the points of Line, Arc and Bezier segments move.
    ''' </summary>
    Public Shared Function AddValToPoint(ByVal OriginalPg As PathGeometry, x As Double, y As Double) As PathGeometry

        Dim r As New Rect
        r = OriginalPg.Bounds
        Dim nx As Double = x
        Dim ny As Double = y

        For Each pf As PathFigure In OriginalPg.Figures

            pf.StartPoint = pf.StartPoint + New Point(nx, ny)

            For Each s As Object In pf.Segments

                If TypeOf s Is LineSegment Or TypeOf s Is ArcSegment Then
                    ' segment has x,y
                    s.Point = s.Point + New Point(nx, ny)
                End If

                If TypeOf s Is BezierSegment Then
                    ' segment have 3x control points, no start point

                    s.Point1 = s.Point1 + New Point(nx, ny)
                    s.Point2 = s.Point2 + New Point(nx, ny)
                    s.Point3 = s.Point3 + New Point(nx, ny)
                End If

            Next

        Next
        Return OriginalPg
    End Function

    ''' <summary>
    ''' Flips the geometry in place top to bottom about the horizontal line through its Bounds
    ''' centre, using y' = 2*ny - y, so the bounds stay where they were. With a top of 10 and a
    ''' height of 20, ny is 20 and a point at y = 12 goes to 28.
    ''' </summary>
    Public Shared Function MirrorYAxisGeometry(ByVal OriginalPg As PathGeometry) As PathGeometry
        Dim r As New Rect
        r = OriginalPg.Bounds

        Dim ny As Double = r.BottomLeft.Y - r.Height / 2

        For Each pf As PathFigure In OriginalPg.Figures
            pf.StartPoint = New Point(pf.StartPoint.X, pf.StartPoint.Y + 2 * (ny - pf.StartPoint.Y))

            For Each s As Object In pf.Segments

                If TypeOf s Is LineSegment Or TypeOf s Is ArcSegment Then
                    ' segment has x,y
                    s.Point = New Point(s.point.x, s.Point.Y + (2 * (ny - s.Point.Y)))
                    ' A reflection reverses the turning direction of a path, so an arc keeps its
                    ' shape only if its SweepDirection is swapped.
                    If TypeOf s Is ArcSegment Then CType(s, ArcSegment).SweepDirection = If(CType(s, ArcSegment).SweepDirection = SweepDirection.Clockwise, SweepDirection.Counterclockwise, SweepDirection.Clockwise)
                End If

                If TypeOf s Is BezierSegment Then
                    ' segment have 3x control points, no start point
                    s.Point1 = New Point(s.point1.x, s.Point1.Y + (2 * (ny - s.Point1.y)))
                    s.Point2 = New Point(s.point2.x, s.Point2.Y + (2 * (ny - s.Point2.y)))
                    s.Point3 = New Point(s.point3.x, s.Point3.y + (2 * (ny - s.Point3.y)))
                End If

            Next

        Next
        Return OriginalPg
    End Function

    ''' <summary>
    ''' Hit test that returns True as soon as any GeometryDrawing in the tree, searched depth first,
    ''' has pt inside its geometry's fill area; the pen stroke plays no part. Drawings of other
    ''' types are skipped, and an empty group gives False.
    ''' </summary>
    Public Shared Function EnumDrawingGroup(ByVal drawingGroup As System.Windows.Media.DrawingGroup, pt As Point) As Boolean
        ' conta quanti disegni ci sono all'interno di un gruppo
        ' si può fare una chiamata ricorsiva  e arrivare ad un conto
        ' dei DrawingGroup e degli Drawing
        Dim d As System.Windows.Media.Drawing
        Dim dc As System.Windows.Media.DrawingCollection = drawingGroup.Children ' di item
        For Each d In dc ' ho le geometrie
            If d.GetType Is GetType(System.Windows.Media.DrawingGroup) Then
                If EnumDrawingGroup(d, pt) = False Then
                Else
                    Return True
                End If
            ElseIf d.GetType Is GetType(System.Windows.Media.GeometryDrawing) Then
                If CType(d, GeometryDrawing).Geometry.FillContains(pt) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sets the pen of every GeometryDrawing in the tree. A value of 0 removes the outline
    ''' entirely; any other value gives a white solid pen of that thickness, with a separate Pen
    ''' instance for each drawing.
    ''' </summary>
    Public Shared Sub PenThick(ByRef Dg As DrawingGroup, ByVal Valore As Integer)


        For Each child As Drawing In Dg.Children
            If TypeOf (child) Is DrawingGroup Then
                PenThick(child, Valore)
            Else
                If Valore = 0 Then
                    CType(child, GeometryDrawing).Pen = Nothing
                Else
                    CType(child, GeometryDrawing).Pen = New Pen(New SolidColorBrush(System.Windows.Media.Colors.White), Valore)
                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' Replaces every leaf geometry with a new one that has the scale baked in through
    ''' TrasformPathGeometry. Without ScaleTra the group's own Transform is used, so it must then be
    ''' a ScaleTransform or Nothing for the assignment to succeed. The group's own Transform
    ''' property is left unchanged.
    ''' </summary>
    Public Shared Sub TransformDrawingGroup(ByRef originalIm As System.Windows.Media.DrawingGroup, Optional ByVal ScaleTra As ScaleTransform = Nothing)
        Dim sTra As ScaleTransform

        If ScaleTra Is Nothing Then
            sTra = originalIm.Transform
        Else
            sTra = ScaleTra
        End If

        For Each child As Drawing In originalIm.Children
            If TypeOf (child) Is DrawingGroup Then
                ' Nested groups get the scale chosen here, and fall back to their own Transform
                ' only when that scale is Nothing.
                TransformDrawingGroup(child, sTra)
            Else
                CType(child, GeometryDrawing).Geometry = TrasformPathGeometry(CType(child, GeometryDrawing).Geometry, sTra)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirrors every leaf geometry in place about the line at asse. "VERTICALE", in any letter
    ''' case, flips Y about the line y = asse; any other Mode string flips X about x = asse. Mode is
    ''' passed down unchanged, so nested groups use the same axis.
    ''' </summary>
    Public Shared Sub Mirror(ByRef originalIm As System.Windows.Media.DrawingGroup, ByVal asse As Double, ByVal Mode As String)
        ' modo: verticale/orizzontale, verticale mira su verticale e viceversa
        If UCase(Mode) = "VERTICALE" Then
            For Each child As Drawing In originalIm.Children
                If TypeOf (child) Is DrawingGroup Then
                    Mirror(child, asse, Mode)
                Else
                    CType(child, GeometryDrawing).Geometry = MirrorOnYAxisGeometry(CType(child, GeometryDrawing).Geometry, asse)
                End If
            Next
        Else
            For Each child As Drawing In originalIm.Children
                If TypeOf (child) Is DrawingGroup Then
                    Mirror(child, asse, Mode)
                Else
                    CType(child, GeometryDrawing).Geometry = MirrorOnXAxisGeometry(CType(child, GeometryDrawing).Geometry, asse)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uses the same reflection as MirrorYAxisGeometry, but about y = asse instead of the bounds
    ''' centre. With asse 50, a point at y = 30 moves to 70. The arc sweep is swapped for the same
    ''' reason.
    ''' </summary>
    Public Shared Function MirrorOnYAxisGeometry(ByVal OriginalPg As PathGeometry, ByVal asse As Double) As PathGeometry

        Dim ny As Double = asse

        For Each pf As PathFigure In OriginalPg.Figures
            pf.StartPoint = New Point(pf.StartPoint.X, pf.StartPoint.Y + 2 * (ny - pf.StartPoint.Y))

            For Each s As Object In pf.Segments

                If TypeOf s Is LineSegment Or TypeOf s Is ArcSegment Then
                    ' segment has x,y

                    s.Point = New Point(s.point.x, s.Point.Y + (2 * (ny - s.Point.Y)))
                    If TypeOf s Is ArcSegment Then CType(s, ArcSegment).SweepDirection = If(CType(s, ArcSegment).SweepDirection = SweepDirection.Clockwise, SweepDirection.Counterclockwise, SweepDirection.Clockwise)
                End If

                If TypeOf s Is BezierSegment Then
                    ' segment have 3x control points, no start point
                    s.Point1 = New Point(s.point1.x, s.Point1.Y + (2 * (ny - s.Point1.y)))
                    s.Point2 = New Point(s.point2.x, s.Point2.Y + (2 * (ny - s.Point2.y)))
                    s.Point3 = New Point(s.point3.x, s.Point3.y + (2 * (ny - s.Point3.y)))
                End If

            Next

        Next
        Return OriginalPg
    End Function

    ''' <summary>
    ''' Reflects X about the vertical line x = asse and leaves Y alone; ny holds that X value. With
    ''' asse 100, a point at x = 40 moves to 160, so the geometry changes position unless asse is at
    ''' its centre.
    ''' </summary>
    Public Shared Function MirrorOnXAxisGeometry(ByVal OriginalPg As PathGeometry, ByVal asse As Double) As PathGeometry

        Dim ny As Double = asse

        For Each pf As PathFigure In OriginalPg.Figures
            pf.StartPoint = New Point(pf.StartPoint.X + 2 * (ny - pf.StartPoint.X), pf.StartPoint.Y)

            For Each s As Object In pf.Segments

                If TypeOf s Is LineSegment Or TypeOf s Is ArcSegment Then
                    ' segment has x,y

                    s.Point = New Point(s.Point.x + (2 * (ny - s.Point.x)), s.point.y)
                    If TypeOf s Is ArcSegment Then CType(s, ArcSegment).SweepDirection = If(CType(s, ArcSegment).SweepDirection = SweepDirection.Clockwise, SweepDirection.Counterclockwise, SweepDirection.Clockwise)
                End If

                If TypeOf s Is BezierSegment Then
                    ' segment have 3x control points, no start point
                    s.Point1 = New Point(s.Point1.x + (2 * (ny - s.Point1.x)), s.point1.y)
                    s.Point2 = New Point(s.Point2.x + (2 * (ny - s.Point2.x)), s.point2.y)
                    s.Point3 = New Point(s.Point3.x + (2 * (ny - s.Point3.x)), s.point3.y)
                End If

            Next

        Next
        Return OriginalPg
    End Function

    ''' <summary>
    ''' Built like TrasformPathGeometry: returns a new geometry with the transform (ST, or else the
    ''' geometry's own Transform) baked into its points, and drops other segment types.
    ''' </summary>
    Public Shared Function RotateGeometry(ByVal OriginalPg As PathGeometry, Optional ByVal ST As RotateTransform = Nothing) As PathGeometry

        Dim nPg As New PathGeometry
        Dim s_Col As New PathSegmentCollection()
        Dim nPf As New PathFigure()
        Dim pfc As New PathFigureCollection()

        Dim gt As GeneralTransform
        If ST Is Nothing Then
            gt = OriginalPg.Transform
        Else
            gt = ST
        End If

        For Each pf As PathFigure In OriginalPg.Figures

            Dim nPf_temp As New PathFigure()
            nPf_temp.StartPoint = gt.Transform(pf.StartPoint)

            For Each s As Object In pf.Segments

                If TypeOf s Is LineSegment Then
                    Dim ls As New LineSegment()
                    ls.Point = gt.Transform(s.Point)
                    s_Col.Add(ls)
                End If

                If TypeOf s Is ArcSegment Then
                    Dim arc As New ArcSegment()
                    arc.Point = gt.Transform(CType(s, ArcSegment).Point)
                    Dim size As New Point(CType(s, ArcSegment).Size.Width, CType(s, ArcSegment).Size.Height)
                    If TypeOf gt Is ScaleTransform Then
                        size = gt.Transform(size)
                    End If
                    arc.Size = New Size(size.X, size.Y)
                    arc.SweepDirection = CType(s, ArcSegment).SweepDirection
                    arc.IsLargeArc = CType(s, ArcSegment).IsLargeArc
                    arc.RotationAngle = CType(s, ArcSegment).RotationAngle
                    ' Mapping an arc's end points alone would not turn the ellipse it lies on, so
                    ' the rotation angle is added to the arc's own axis angle: an arc at 10° under
                    ' a 30° rotation ends at 40°. Rotation keeps lengths, so the radii stay as
                    ' they are.
                    If TypeOf gt Is RotateTransform Then arc.RotationAngle += CType(gt, RotateTransform).Angle
                    s_Col.Add(arc)
                End If


                If TypeOf s Is BezierSegment Then
                    Dim bz As New BezierSegment()
                    bz.Point1 = gt.Transform(s.Point1)
                    bz.Point2 = gt.Transform(s.Point2)
                    bz.Point3 = gt.Transform(s.Point3)
                    s_Col.Add(bz)
                End If

            Next

            nPf_temp.Segments = s_Col
            s_Col = New PathSegmentCollection()

            pfc.Add(nPf_temp)
        Next

        nPg.Figures = pfc
        Return nPg
    End Function

    ''' <summary>
    ''' Returns the axis-aligned box of a width×height rectangle rotated by angolo degrees about its
    ''' own centre. Only the size of r is used, and the outline starts at (0,0), so the result is
    ''' relative to r's top-left. A 100×50 rectangle at 90° gives a box at (25,-25) sized 50×100,
    ''' which shows that the top-left can be negative.
    ''' </summary>
    Shared Function GetRotateBound(ByVal r As Rect, ByVal angolo As Double) As Rect
        Dim rg As PathGeometry = New PathGeometry
        Dim pf As PathFigure = New PathFigure
        pf.StartPoint = New Point(0, 0)
        pf.Segments.Add(New LineSegment(New Point(0, r.Height), True))
        pf.Segments.Add(New LineSegment(New Point(r.Width, r.Height), True))
        pf.Segments.Add(New LineSegment(New Point(r.Width, 0), True))
        pf.Segments.Add(New LineSegment(New Point(0, 0), True))
        rg.Figures.Add(pf)
        Dim trRot As New RotateTransform(angolo, r.Width / 2, r.Height / 2)
        rg.Transform = trRot
        ' RotateGeometry is called without ST, so it uses rg.Transform, the rotation just set.
        Return RotateGeometry(rg).Bounds
    End Function


End Class
