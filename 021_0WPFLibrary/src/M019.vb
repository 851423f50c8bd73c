''' <summary>
''' Builds layered outline geometry for WPF. Redraw turns a width, a height, a layer count,
''' per-layer gaps and six dimensions P1 to P6 into one PathGeometry per layer. Each layer is a
''' rectangle grown outward by the gaps applied so far. The outermost layer also gets four L-shaped
''' corner pieces and four side strips, drawn as closed polylines whose mismatched ends are joined
''' by 99-point runs from Varie.EllipsPointAt. The two sized constructors and clone all go through
''' Redraw, which clears and refills PathGeo and sets Position. The property setters only store
''' values, and clone recovers the origin from Position, Distances and P1 + P2, so these must still
''' match the last Redraw.
''' </summary>
<System.Serializable()> Public Class M019
#Region "Member"
    ''' <summary>
    ''' Gap between the outermost rectangle and the inner edge of the corner pieces and strips: the
    ''' inner corner sits at Ox - curr - P1.
    ''' </summary>
    Private _P1 As Double
    ''' <summary>
    ''' Thickness of the corner pieces and strips, the distance from their inner line (x2, y2) out
    ''' to their outer line (x1, y1).
    ''' </summary>
    Private _P2 As Double
    ''' <summary>
    ''' Gap along the inner edge between a corner piece's inner arm end and the neighbouring strip's
    ''' inner end.
    ''' </summary>
    Private _P3 As Double
    ''' <summary>
    ''' Length of a corner piece's inner arm, measured from the inner corner (x2, y2).
    ''' </summary>
    Private _P4 As Double
    ''' <summary>
    ''' Gap along the outer edge between a corner piece's outer arm end and the neighbouring strip's
    ''' outer end.
    ''' </summary>
    Private _P5 As Double
    ''' <summary>
    ''' Length of a corner piece's outer arm, measured from the outer corner (x1, y1).
    ''' </summary>
    Private _P6 As Double

    ''' <summary>
    ''' Size of the innermost rectangle; layer i spans W + 2 * curr by H + 2 * curr, where curr is
    ''' the sum of the gaps before it.
    ''' </summary>
    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Set by Redraw to the top-left outer corner of the corner pieces; assigning it moves no
    ''' geometry.
    ''' </summary>
    Private _Position As Windows.Point
    ''' <summary>
    ''' One geometry per layer, index 0 innermost. Only the last one holds the corner and strip
    ''' figures, nine figures in all.
    ''' </summary>
    Private _PathGeo As New List(Of Windows.Media.PathGeometry)
    ''' <summary>
    ''' Holds whatever list was passed to Redraw, not a copy.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Private _WithParameters As Boolean = True

    ''' <summary>
    ''' None of the P setters rebuild PathGeo; Redraw overwrites all six from its own arguments.
    ''' </summary>
    Public Property P1 As Double
        Get
            Return _P1
        End Get
        Set(value As Double)
            _P1 = value
        End Set
    End Property

    Public Property P2 As Double
        Get
            Return _P2
        End Get
        Set(value As Double)
            _P2 = value
        End Set
    End Property

    Public Property P3 As Double
        Get
            Return _P3
        End Get
        Set(value As Double)
            _P3 = value
        End Set
    End Property

    Public Property P4 As Double
        Get
            Return _P4
        End Get
        Set(value As Double)
            _P4 = value
        End Set
    End Property

    Public Property P5 As Double
        Get
            Return _P5
        End Get
        Set(value As Double)
            _P5 = value
        End Set
    End Property

    Public Property P6 As Double
        Get
            Return _P6
        End Get
        Set(value As Double)
            _P6 = value
        End Set
    End Property

    Public Property WithParameters As Boolean
        Get
            Return _WithParameters
        End Get
        Set(value As Boolean)
            _WithParameters = value
        End Set
    End Property

    Private _Cuttable As Boolean = True

    Public Property Cuttable As Boolean
        Get
            Return _Cuttable
        End Get
        Set(value As Boolean)
            _Cuttable = value
        End Set
    End Property

    Private _LargeVG As Boolean = False

    Public Property LargeVG As Boolean
        Get
            Return _LargeVG
        End Get
        Set(value As Boolean)
            _LargeVG = value
        End Set
    End Property

    Private _UseSeXSeY As Boolean = True

    Public Property UseSeXSeY As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Leaves PathGeo and Distances empty and Position at (0, 0); clone builds from this and then
    ''' calls Redraw.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Draws with the origin at (0, 0) through Redraw's optional arguments. Width and Height are
    ''' set again inside Redraw.
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1#, ByVal pp2#, ByVal pp3#, ByVal pp4#, ByVal pp5#, ByVal pp6#)

        _width = W
        _height = H

        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6)

    End Sub

    ''' <summary>
    ''' Same as the constructor above but with an explicit origin (Ox, Oy) for the innermost
    ''' rectangle's top-left corner.
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1#, ByVal pp2#, ByVal pp3#, ByVal pp4#, ByVal pp5#, ByVal pp6#, ByVal Ox#, ByVal Oy#)

        _width = W
        _height = H

        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, Ox, Oy)

    End Sub

#Region "Property"

    ''' <summary>
    ''' Setting Width does not redraw. clone redraws with the current value, so a Width changed
    ''' since the last Redraw shows in the copy but not in this instance's PathGeo.
    ''' </summary>
    Public Property Width As Double
        Get
            Return _width
        End Get
        Set(value As Double)
            _width = value
        End Set
    End Property

    Public Property Height As Double
        Get
            Return _height
        End Get
        Set(value As Double)
            _height = value
        End Set
    End Property

    Public Property Position As Windows.Point
        Get
            Return _Position
        End Get
        Set(value As Windows.Point)
            _Position = value
        End Set
    End Property

    ''' <summary>
    ''' Redraw calls Clear on whatever list is held here, so a list assigned through this setter is
    ''' emptied and refilled in place.
    ''' </summary>
    Public Property PathGeo As List(Of Windows.Media.PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(value As List(Of Windows.Media.PathGeometry))
            _PathGeo = value
        End Set
    End Property

    ''' <summary>
    ''' clone copies these entries into a new list, while Redraw keeps the caller's list as given.
    ''' </summary>
    Public Property Distances As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(value As List(Of Double))
            _Distances = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds all geometry from scratch. An NLayer of zero or less leaves PathGeo empty and puts
    ''' Position at (Ox - P1 - P2, Oy - P1 - P2). Entry i of DistancesVal is the gap between layer i
    ''' and layer i + 1, so the entry at NLayer - 1 moves neither Position nor a drawn figure.
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val#, ByVal p2val#, ByVal p3val#, ByVal p4val#, ByVal p5val#, ByVal p6val#, Optional ByVal Ox# = 0, Optional ByVal Oy# = 0)

        ' The fields must be written before the loop, because the corner code reads the Width and
        ' Height properties rather than W and H.
        _width = W
        _height = H

        ' The loop reads the P1 to P6 properties, not the parameters, so these assignments must
        ' come first.
        P1 = p1val
        P2 = p2val
        P3 = p3val
        P4 = p4val
        P5 = p5val
        P6 = p6val

        ' Running outward offset. While layer i is drawn it holds the sum of DistancesVal(0)
        ' through DistancesVal(i - 1).
        Dim curr# = 0

        ' Without this, repeated Redraw calls would append layers to the old ones.
        PathGeo.Clear()

        ' x1, y1 is the outer point and x2, y2 the inner point of the corner piece being drawn.
        ' x3, y3 and x4, y4 hold the next corner's pair, which becomes current once the strip
        ' between them is done.
        Dim x1, y1, x2, y2, x3, y3, x4, y4 As Double

        'accessori per gli archi: centro, angolo iniziale, incremento angolo
        Dim ElCenter As Windows.Point
        Dim StartA#
        Dim incA#

        For i As Integer = 0 To NLayer - 1

            Dim curpathfig As New Windows.Media.PathFigure
            ' Traces the layer rectangle from top-left down, across the bottom, up the right side
            ' and back. With Ox = Oy = 0, W = 100, H = 50 and curr = 5, the corners are (-5, -5),
            ' (-5, 55), (105, 55), (105, -5).
            curpathfig.StartPoint = New Windows.Point(Ox - curr, Oy - curr)
            curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(Ox - curr, Oy + H + curr)), True))
            curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(Ox + W + curr, Oy + H + curr)), True))
            curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(Ox + W + curr, Oy - curr)), True))
            curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(Ox - curr, Oy - curr)), True))

            ' Each layer gets its own geometry; the last one collects the extra figures below in
            ' this same object.
            Dim currpathgeo As New Windows.Media.PathGeometry
            currpathgeo.Figures.Add(curpathfig)

            ' Only the outermost layer gets corners and strips. At this point curr excludes this
            ' layer's own distance, which is never added.
            If i = NLayer - 1 Then

                ' Top-left corner piece. With Ox = Oy = 0, curr = 0, P1 = 2 and P2 = 3, this gives
                ' x1 = y1 = -5 and x2 = y2 = -2.
                x1 = Ox - curr - P1 - P2
                x2 = Ox - curr - P1

                y1 = Oy - curr - P1 - P2
                y2 = Oy - curr - P1

                curpathfig = New Windows.Media.PathFigure
                curpathfig.StartPoint = New Windows.Point(x1, y1)
                ' Outer arm of length P6 runs down the left edge from the outer corner.
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y1 + P6)), True))

                ' The outer arm end (x1, y1 + P6) and the inner arm end (x2, y2 + P4) line up
                ' exactly when P6 = P2 + P4. Example: P2 = 3, P4 = 4, P6 = 7 gives a straight
                ' joining line; any other P6 uses a transition.
                If y1 + P6 = y2 + P4 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y2 + P4)), True))
                ElseIf y1 + P6 > y2 + P4 Then
                    ' Outer arm reaches lower than the inner arm. incA = 90 / 99, so steps 1 to 99
                    ' move the angle from just under 90 down to exactly 0. Step 0 is never
                    ' emitted. The two extents passed are twice P2 and twice the vertical
                    ' mismatch.
                    StartA = 90
                    incA = Math.Abs(Math.Abs(0 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 + P4)
                    For ii As Integer = 1 To 99
                        ' Each point from Varie.EllipsPointAt is offset by ElCenter, which sits on
                        ' the outer line at the inner arm's height.
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * (y1 + P6 - (y2 + P4)), StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    ' Inner arm reaches lower than the outer arm, so the angle steps up from 270
                    ' to 360 instead.
                    StartA = 270
                    incA = Math.Abs(Math.Abs(360 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 + P4)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y2 + P4) - (y1 + P6)), StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                ' Goes to the inner corner, then out along the inner top arm by P4.
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y2)), True))
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2 + P4, y2)), True))

                ' The top arm mirrors the left one: the ends line up when P6 = P2 + P4, and
                ' otherwise a transition centred on (x2 + P4, y1) is drawn.
                If x1 + P6 = x2 + P4 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2 + P4, y1)), True))
                ElseIf x1 + P6 > x2 + P4 Then
                    StartA = 90
                    incA = Math.Abs(Math.Abs(0 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 + P4, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * (x1 + P6 - (x2 + P4)), 2 * P2, StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 90
                    incA = Math.Abs(Math.Abs(180 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 + P4, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x2 + P4) - (x1 + P6)), 2 * P2, StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                ' Returning to (x1, y1) closes the corner outline.
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y1)), True))

                currpathgeo.Figures.Add(curpathfig)

                ' Outer and inner points of the bottom-left corner piece. These use Height, which
                ' Redraw set to H above.
                x3 = Ox - curr - P1 - P2
                x4 = Ox - curr - P1

                y3 = Oy + curr + Height + P1 + P2
                y4 = Oy + curr + Height + P1

                curpathfig = New Windows.Media.PathFigure
                ' Left strip: its outer edge starts P5 past the top-left outer arm and stops P5
                ' before the bottom-left one.
                curpathfig.StartPoint = New Windows.Point(x1, y1 + P6 + P5)
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y3 - P6 - P5)), True))

                ' The strip's lower outer and inner ends line up only when P6 + P5 = P2 + P4 + P3,
                ' the same condition the top end tests in the mirrored form.
                If y3 - P6 - P5 = y4 - P4 - P3 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y4 - P4 - P3)), True))
                ElseIf y3 - P6 - P5 > y4 - P4 - P3 Then
                    StartA = 90
                    incA = Math.Abs(Math.Abs(0 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y4 - P4 - P3)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * (y3 - P6 - P5 - (y4 - P4 - P3)), StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 270
                    incA = Math.Abs(Math.Abs(360 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y4 - P4 - P3)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y4 - P4 - P3) - (y3 - P6 - P5)), StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                ' The inner edge runs back up to P3 below the top-left corner's inner arm.
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y2 + P4 + P3)), True))

                ' The top end either joins back to the start point or uses a transition that steps
                ' the angle from 360 down to 270, or from 0 up to 90 when the inner end lies above
                ' the outer one.
                If y1 + P6 + P5 = y2 + P4 + P3 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y1 + P6 + P5)), True))
                ElseIf y1 + P6 + P5 < y2 + P4 + P3 Then
                    StartA = 360
                    incA = Math.Abs(Math.Abs(270 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 + P4 + P3)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y2 + P4 + P3) - (y1 + P6 + P5)), StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 0
                    incA = Math.Abs(Math.Abs(90 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 + P4 + P3)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y1 + P6 + P5) - (y2 + P4 + P3)), StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                currpathgeo.Figures.Add(curpathfig)

                ' The bottom-left pair becomes current, so the next corner is built from the same
                ' x1 to y2 names.
                x1 = x3
                x2 = x4
                y1 = y3
                y2 = y4

                curpathfig = New Windows.Media.PathFigure
                curpathfig.StartPoint = New Windows.Point(x1, y1)
                ' Bottom-left corner piece: the outer arm runs right along the bottom edge by P6
                ' and the inner arm runs up by P4. Its ends are joined under the same rule, P6 =
                ' P2 + P4.
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1 + P6, y1)), True))

                If x1 + P6 = x2 + P4 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1 + P6, y2)), True))
                ElseIf x1 + P6 > x2 + P4 Then
                    StartA = 360
                    incA = Math.Abs(Math.Abs(270 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 + P4, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * (x1 + P6 - (x2 + P4)), 2 * P2, StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 180
                    incA = Math.Abs(Math.Abs(270 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 + P4, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x2 + P4) - (x1 + P6)), 2 * P2, StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y2)), True))
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y2 - P4)), True))

                If y2 - P4 = y1 - P6 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y1 - P6)), True))
                ElseIf y2 - P4 > y1 - P6 Then
                    StartA = 360
                    incA = Math.Abs(Math.Abs(270 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 - P4)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y2 - P4) - (y1 - P6)), StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 0
                    incA = Math.Abs(Math.Abs(90 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 - P4)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y1 - P6) - (y2 - P4)), StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y1)), True))

                currpathgeo.Figures.Add(curpathfig)

                ' The bottom-right corner's points end the bottom strip.
                x3 = Ox + Width + curr + P1 + P2
                x4 = Ox + Width + curr + P1

                y3 = Oy + curr + Height + P1 + P2
                y4 = Oy + curr + Height + P1

                curpathfig = New Windows.Media.PathFigure
                ' Bottom strip between the bottom-left and bottom-right corners, with the outer
                ' gap P5 and the inner gap P3 at each end.
                curpathfig.StartPoint = New Windows.Point(x1 + P6 + P5, y1)
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x3 - P6 - P5, y1)), True))

                If x3 - P6 - P5 = x4 - P4 - P3 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x4 - P4 - P3, y2)), True))
                ElseIf x3 - P6 - P5 > x4 - P4 - P3 Then
                    StartA = 360
                    incA = Math.Abs(Math.Abs(270 - StartA) / 99)
                    ElCenter = New Windows.Point(x4 - P4 - P3, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x3 - P6 - P5) - (x4 - P4 - P3)), 2 * P2, StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 180
                    incA = Math.Abs(Math.Abs(270 - StartA) / 99)
                    ElCenter = New Windows.Point(x4 - P4 - P3, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x4 - P4 - P3) - (x3 - P6 - P5)), 2 * P2, StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2 + P4 + P3, y2)), True))

                If x1 + P6 + P5 = x2 + P4 + P3 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1 + P6 + P5, y1)), True))
                ElseIf x1 + P6 + P5 < x2 + P4 + P3 Then
                    StartA = 270
                    incA = Math.Abs(Math.Abs(180 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 + P4 + P3, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x2 + P4 + P3) - (x1 + P6 + P5)), 2 * P2, StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 270
                    incA = Math.Abs(Math.Abs(360 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 + P4 + P3, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x1 + P6 + P5) - (x2 + P4 + P3)), 2 * P2, StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                currpathgeo.Figures.Add(curpathfig)

                ' Bottom-right becomes current.
                x1 = x3
                x2 = x4
                y1 = y3
                y2 = y4

                curpathfig = New Windows.Media.PathFigure
                curpathfig.StartPoint = New Windows.Point(x1, y1)
                ' Bottom-right corner piece: the outer arm runs up by P6, and after the inner
                ' corner the inner arm runs left by P4.
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y1 - P6)), True))

                If y1 - P6 = y2 - P4 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y2 - P4)), True))
                ElseIf y1 - P6 < y2 - P4 Then
                    StartA = 270
                    incA = Math.Abs(Math.Abs(180 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 - P4)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y2 - P4) - (y1 - P6)), StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 90
                    incA = Math.Abs(Math.Abs(180 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 - P4)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y1 - P6) - (y2 - P4)), StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y2)), True))
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2 - P4, y2)), True))

                If x2 - P4 = x1 - P6 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1 - P6, y1)), True))
                ElseIf x2 - P4 > x1 - P6 Then
                    StartA = 270
                    incA = Math.Abs(Math.Abs(180 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 - P4, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x2 - P4) - (x1 - P6)), 2 * P2, StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 270
                    incA = Math.Abs(Math.Abs(360 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 - P4, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x1 - P6) - (x2 - P4)), 2 * P2, StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y1)), True))

                currpathgeo.Figures.Add(curpathfig)

                ' Top-right corner points, used to end the right strip.
                x3 = Ox + Width + curr + P1 + P2
                x4 = Ox + Width + curr + P1

                y3 = Oy - curr - P1 - P2
                y4 = Oy - curr - P1

                curpathfig = New Windows.Media.PathFigure
                ' Right strip, running upward between the bottom-right and top-right corners.
                curpathfig.StartPoint = New Windows.Point(x1, y1 - P6 - P5)
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y3 + P6 + P5)), True))

                If y3 + P6 + P5 = y4 + P4 + P3 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y4 + P4 + P3)), True))
                ElseIf y3 + P6 + P5 > y4 + P4 + P3 Then
                    StartA = 90
                    incA = Math.Abs(Math.Abs(180 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y4 + P4 + P3)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y3 + P6 + P5) - (y4 + P4 + P3)), StartA + (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 270
                    incA = Math.Abs(Math.Abs(180 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y4 + P4 + P3)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y4 + P4 + P3) - (y3 + P6 + P5)), StartA - (incA * ii)), ElCenter), True))
                    Next
                End If

                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y2 - P4 - P3)), True))

                If y1 - P6 - P5 = y2 - P4 - P3 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y1 - P6 - P5)), True))
                ElseIf y1 - P6 - P5 < y2 - P4 - P3 Then
                    StartA = 180
                    incA = Math.Abs(Math.Abs(270 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 - P4 - P3)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y2 - P4 - P3) - (y1 - P6 - P5)), StartA + (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 180
                    incA = Math.Abs(Math.Abs(90 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 - P4 - P3)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y1 - P6 - P5) - (y2 - P4 - P3)), StartA - (incA * ii)), ElCenter), True))
                    Next
                End If

                currpathgeo.Figures.Add(curpathfig)

                ' Top-right becomes current.
                x1 = x3
                x2 = x4
                y1 = y3
                y2 = y4

                curpathfig = New Windows.Media.PathFigure
                curpathfig.StartPoint = New Windows.Point(x1, y1)
                ' Top-right corner piece: the outer arm runs left by P6 and the inner arm runs
                ' down by P4.
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1 - P6, y1)), True))

                If x1 - P6 = x2 - P4 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2 - P4, y2)), True))
                ElseIf x1 - P6 < x2 - P4 Then
                    StartA = 180
                    incA = Math.Abs(Math.Abs(90 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 - P4, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x2 - P4) - (x1 - P6)), 2 * P2, StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 0
                    incA = Math.Abs(Math.Abs(90 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 - P4, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x1 - P6) - (x2 - P4)), 2 * P2, StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y2)), True))
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2, y2 + P4)), True))

                If y1 + P6 = y2 + P4 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y1 + P6)), True))
                ElseIf y1 + P6 > y2 + P4 Then
                    StartA = 180
                    incA = Math.Abs(Math.Abs(90 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 + P4)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y1 + P6) - (y2 + P4)), StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 180
                    incA = Math.Abs(Math.Abs(270 - StartA) / 99)
                    ElCenter = New Windows.Point(x1, y2 + P4)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * P2, 2 * ((y2 + P4) - (y1 + P6)), StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1, y1)), True))

                currpathgeo.Figures.Add(curpathfig)

                ' The same values as the first corner's, so the top strip ends against the
                ' top-left piece drawn first.
                x3 = Ox - curr - P1 - P2
                x4 = Ox - curr - P1

                y3 = Oy - curr - P1 - P2
                y4 = Oy - curr - P1

                curpathfig = New Windows.Media.PathFigure
                ' Top strip, running left from the top-right corner toward the top-left corner.
                ' This is the last of the eight added figures.
                curpathfig.StartPoint = New Windows.Point(x1 - P6 - P5, y1)
                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x3 + P6 + P5, y1)), True))

                If x3 + P6 + P5 = x4 + P4 + P3 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x4 + P4 + P3, y2)), True))
                ElseIf x3 + P6 + P5 > x4 + P4 + P3 Then
                    StartA = 0
                    incA = Math.Abs(Math.Abs(90 - StartA) / 99)
                    ElCenter = New Windows.Point(x4 + P4 + P3, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x3 + P6 + P5) - (x4 + P4 + P3)), 2 * P2, StartA + (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 180
                    incA = Math.Abs(Math.Abs(90 - StartA) / 99)
                    ElCenter = New Windows.Point(x4 + P4 + P3, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x4 + P4 + P3) - (x3 + P6 + P5)), 2 * P2, StartA - (incA * ii)), ElCenter), True))
                    Next
                End If

                curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x2 - P4 - P3, y2)), True))

                If x1 - P6 - P5 = x2 - P4 - P3 Then
                    curpathfig.Segments.Add(New Windows.Media.LineSegment((New Windows.Point(x1 - P6 - P5, y1)), True))
                ElseIf x1 - P6 - P5 > x2 - P4 - P3 Then
                    StartA = 90
                    incA = Math.Abs(Math.Abs(0 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 - P4 - P3, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x1 - P6 - P5) - (x2 - P4 - P3)), 2 * P2, StartA - (incA * ii)), ElCenter), True))
                    Next
                Else
                    StartA = 90
                    incA = Math.Abs(Math.Abs(180 - StartA) / 99)
                    ElCenter = New Windows.Point(x2 - P4 - P3, y1)
                    For ii As Integer = 1 To 99
                        curpathfig.Segments.Add(New Windows.Media.LineSegment(Windows.Point.Add(Varie.EllipsPointAt(2 * ((x2 - P4 - P3) - (x1 - P6 - P5)), 2 * P2, StartA + (incA * ii)), ElCenter), True))
                    Next
                End If

                currpathgeo.Figures.Add(curpathfig)

            End If

            ' Every layer adds exactly one geometry, so PathGeo.Count afterwards equals NLayer
            ' when NLayer is positive; clone relies on this.
            PathGeo.Add(currpathgeo)

            Try
                ' The last layer's entry is never read. Any exception from indexing DistancesVal
                ' is swallowed, leaving curr unchanged, so an entry that cannot be read adds no
                ' gap to this layer or to the ones after it.
                If i < NLayer - 1 Then curr += DistancesVal(i)
            Catch ex As Exception
            End Try

        Next

        ' This stores the reference, so later changes to the caller's list show through Distances.
        _Distances = DistancesVal

        ' Position is offset from the origin by all applied distances plus P1 + P2. With Ox = 0,
        ' two layers, distances 5 and 5, P1 = 2 and P2 = 3, Position.X is -10, the corner pieces'
        ' outer edge.
        _Position = New Windows.Point(Ox - curr - P1 - P2, Oy - curr - P1 - P2)

    End Sub

    ''' <summary>
    ''' Builds the copy by redrawing rather than by copying geometries. The layer count comes from
    ''' PathGeo.Count. The origin is recovered by undoing the Position formula: Ox = Position.X +
    ''' sum of the first PathGeo.Count - 1 Distances + P1 + P2.
    ''' </summary>
    Public Function clone() As M019

        ' Built empty; the Redraw call below sets its size, parameters, geometry and Position.
        Dim M As New M019

        ' Position is overwritten by Redraw below; Width and Height feed that Redraw.
        M.Width = Width
        M.Height = Height
        M.Position = Position

        M.P1 = P1
        M.P2 = P2
        M.P3 = P3
        M.P4 = P4
        M.P5 = P5
        M.P6 = P6

        ' These flags are copied by hand, because Redraw sets none of them.
        M.WithParameters = WithParameters
        M.Cuttable = Cuttable
        M.LargeVG = LargeVG
        M.UseSeXSeY = UseSeXSeY

        ' The copy gets its own Distances list filled entry by entry, so edits to either
        ' instance's list do not reach the other.
        M.PathGeo.Clear()
        M.Distances.Clear()

        For Each dis In Distances
            M.Distances.Add(dis)
        Next

        ' This sums only the first NLayer - 1 entries, as Redraw's curr does, so the recovered
        ' origin matches the original's.
        Dim GlobalDist As Double
        For i As Integer = 0 To Math.Min(Distances.Count, PathGeo.Count - 1) - 1
            GlobalDist += Distances(i)
        Next

        ' Example: two layers, Distances 5 and 5, P1 = 2 and P2 = 3, Position.X = -10. Then
        ' GlobalDist = 5 and Ox = -10 + 5 + 5 = 0. With no layers the loop adds nothing and
        ' Position stays as it was.
        M.Redraw(Width, Height, PathGeo.Count, M.Distances, P1, P2, P3, P4, P5, P6, Position.X + GlobalDist + OffsetOriginPosition.Width, Position.Y + GlobalDist + OffsetOriginPosition.Height)

        Return M

    End Function

    ''' <summary>
    ''' Distance from the outermost rectangle's corner out to the corner pieces' outer corner, equal
    ''' on both axes; clone adds it back when recovering the origin.
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        Return New System.Windows.Size(P1 + P2, P1 + P2)
    End Function

    ''' <summary>
    ''' Sums every Distances entry, including the last one that Redraw never applies. Example:
    ''' Distances 5 and 5, P1 = 2 and P2 = 3 give OTot = 10 and a size of 30 by 30.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size
        Dim OTot As Double
        For Each dis In Distances
            OTot = OTot + dis
        Next
        ' Both components use the same total, 2 * (P1 + P2 + OTot), written in two orders.
        Return New System.Windows.Size(P1 * 2 + P2 * 2 + OTot * 2, OTot * 2 + 2 * P1 + 2 * P2)
    End Function

#End Region

End Class
