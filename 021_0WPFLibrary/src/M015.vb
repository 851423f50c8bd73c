' Draws stacked outlines around a W by H rectangle as WPF PathGeometry objects, one per layer,
' each moved outward from the origin by the running sum of Distances. Four corner values, P3 to
' P6, each keep a square corner when zero and otherwise cut a 45° chamfer set in by P1 plus the
' diagonal of a P2 square. A value of 2 also adds a small triangle at that corner on the outermost
' layer. Only Redraw fills PathGeo, Distances and Position, and both sized constructors and clone
' go through it. Setting Width, Height or a P property alone does not rebuild PathGeo.
Imports System.Windows
Imports System.Windows.Media

<Serializable()> _
Public Class M015

    Private _P1 As Double
    ''' <summary>
    ''' Redraw adds P1 to the chamfer depth at every cut corner, and P1 is the leg length of the
    ''' triangles drawn for corner value 2.
    ''' </summary>
    Public Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property

    Private _P2 As Double
    ''' <summary>
    ''' Read only as √(P2² + P2²), which is P2·√2, the diagonal of a square of side P2; for P2 = 5
    ''' that is 7.07.
    ''' </summary>
    Public Property P2() As Double
        Get
            Return _P2
        End Get
        Set(ByVal value As Double)
            _P2 = value
        End Set
    End Property

    Private _P3 As Double
    ''' <summary>
    ''' Bottom-right corner (largest x and y): 0 keeps it square, any other value chamfers it, and 2
    ''' also adds the corner triangle on the outermost layer.
    ''' </summary>
    Public Property P3() As Double
        Get
            Return _P3
        End Get
        Set(ByVal value As Double)
            _P3 = value
        End Set
    End Property

    Private _P4 As Double
    ''' <summary>
    ''' Top-right corner (largest x, smallest y), with the same cases as P3.
    ''' </summary>
    Public Property P4() As Double
        Get
            Return _P4
        End Get
        Set(ByVal value As Double)
            _P4 = value
        End Set
    End Property

    Private _P5 As Double
    ''' <summary>
    ''' Top-left corner (smallest x and y); it also decides whether each outline starts at the
    ''' top-left point or at the lower end of the chamfer.
    ''' </summary>
    Public Property P5() As Double
        Get
            Return _P5
        End Get
        Set(ByVal value As Double)
            _P5 = value
        End Set
    End Property

    Private _P6 As Double
    ''' <summary>
    ''' Bottom-left corner (smallest x, largest y), with the same cases as P3.
    ''' </summary>
    Public Property P6() As Double
        Get
            Return _P6
        End Get
        Set(ByVal value As Double)
            _P6 = value
        End Set
    End Property


    Private _width As Double
    Private _height As Double
    Private _Position As System.Windows.Point

    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' Entry i is the gap from layer i to layer i + 1, so Redraw reads at most the first NLayer - 1
    ''' entries.
    ''' </summary>
    Private _Distances As New List(Of Double)

    Private _WithParameters As Boolean
    Private _Cuttable As Boolean
    Private _LargeVG As Boolean
    Private _UseSeXSeY As Boolean


    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property

    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property

    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property

    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property


    ''' <summary>
    ''' Leaves PathGeo and Distances as empty lists and the sizes and Position at zero; nothing is
    ''' drawn until Redraw runs, and clone starts from this state.
    ''' </summary>
    Public Sub New()
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = False
    End Sub

    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), _
                   ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal pp6 As Double)

        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = False
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, 0, 0)
    End Sub

    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), _
                   ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal pp6 As Double, _
                   ByVal Ox As Double, ByVal Oy As Double)

        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = False
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, Ox, Oy)
    End Sub

    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            _width = value
        End Set
    End Property

    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal value As Double)
            _height = value
        End Set
    End Property

    Public Property Position() As System.Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal value As System.Windows.Point)
            _Position = value
        End Set
    End Property

    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property

    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property

    ''' <summary>
    ''' Each pass of the loop draws one outline at the current offset, then widens offset by
    ''' DistancesVal(i) for the next pass. Layer 0 is the W by H rectangle with its top-left at (Ox,
    ''' Oy), y growing downward as in WPF. If NLayer is zero or less the loop does not run, PathGeo
    ''' ends empty and Position is (Ox, Oy).
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), _
                      ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, ByVal p4val As Double, ByVal p5val As Double, ByVal p6val As Double, _
                      Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        P3 = p3val
        P4 = p4val
        P5 = p5val
        P6 = p6val
        Dim offset As Double = 0
        Dim sbiso As Double
        ' On layer 0 each chamfer starts P1 + hip from the corner along both edges; P1 = 10 and P2
        ' = 5 give 17.07.
        Dim hip As Double = Math.Sqrt(P2 ^ 2 + P2 ^ 2)
        PathGeo.Clear()
        Dim pf As PathFigure
        For i As Integer = 0 To NLayer - 1
            Dim alfa As Double = 22.5 / RADIANTE 'rad
            ' Taking alfa as 22.5 degrees in radians, tan(alfa) is √2 - 1, about 0.414. A 45°
            ' chamfer moved outward by offset meets the moved edges that much closer to the
            ' corner, so subtracting sbiso keeps each layer's chamfer parallel to the first and
            ' offset away from it. With offset 4, the chamfer point on the left edge moves from Oy
            ' + 17.07 to Oy + 15.41.
            sbiso = (offset) * Math.Tan(alfa)

            pf = New PathFigure

            '1) verso antiorario
            If P5 <> 0 Then
                ' A cut top-left corner starts the path at the lower end of its chamfer, which is
                ' where step 5 finishes, so the outline ends where it began.
                pf.StartPoint = New Point(Ox - offset, Oy + hip + P1 - sbiso)
            Else
                pf.StartPoint = New Point(Ox - offset, Oy - offset)
            End If
            '2)
            If P6 = 0 Then
                ' Steps 2 to 5 go down the left edge, right along the bottom, up the right edge
                ' and left along the top. A square corner adds its one corner point; a chamfered
                ' one adds the two ends of its diagonal cut.
                pf.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + H + offset), True))
            Else
                pf.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + H - hip - P1 + sbiso), True))
                pf.Segments.Add(New LineSegment(New Point(Ox + P1 + hip - sbiso, Oy + H + offset), True))
            End If
            '3)
            If P3 = 0 Then
                pf.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + H + offset), True))
            Else
                pf.Segments.Add(New LineSegment(New Point(Ox + W - P1 - hip + sbiso, Oy + H + offset), True))
                pf.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + H - hip - P1 + sbiso), True))
            End If
            '4)
            If P4 = 0 Then
                pf.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy - offset), True))
            Else
                pf.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + hip + P1 - sbiso), True))
                pf.Segments.Add(New LineSegment(New Point(Ox + W - P1 - hip + sbiso, Oy - offset), True))
            End If
            '5)
            If P5 = 0 Then
                pf.Segments.Add(New LineSegment(New Point(Ox - offset, Oy - offset), True))
            Else
                pf.Segments.Add(New LineSegment(New Point(Ox + P1 + hip - sbiso, Oy - offset), True))
                pf.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + hip + P1 - sbiso), True))
            End If

            Dim pg As New PathGeometry
            pg.Figures.Add(pf)

            ' On the outermost layer, a corner value of exactly 2 adds a right triangle whose two
            ' legs of length P1 run along the edges from that layer's outer corner. The same value
            ' has already chamfered the corner above.
            If i = NLayer - 1 Then
                If P6 = 2 Then
                    pf = New PathFigure
                    'y = +H*/2
                    pf.StartPoint = New Point(Ox - offset, Oy + H + offset - P1)
                    pf.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + H + offset), True))
                    pf.Segments.Add(New LineSegment(New Point(Ox - offset + P1, Oy + H + offset), True))
                    pf.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + H + offset - P1), True))
                    pg.Figures.Add(pf)
                End If

                If P3 = 2 Then
                    pf = New PathFigure
                    'x = +W/2 e y = +H*/2
                    pf.StartPoint = New Point(Ox + W + offset - P1, Oy + H + offset)
                    pf.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + H + offset), True))
                    pf.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + H + offset - P1), True))
                    pf.Segments.Add(New LineSegment(New Point(Ox + W + offset - P1, Oy + H + offset), True))
                    pg.Figures.Add(pf)
                End If

                If P4 = 2 Then
                    pf = New PathFigure
                    ' x = +W/2
                    pf.StartPoint = New Point(Ox + W + offset, Oy - offset + P1)
                    pf.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy - offset), True))
                    pf.Segments.Add(New LineSegment(New Point(Ox + W + offset - P1, Oy - offset), True))
                    pf.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy - offset + P1), True))
                    pg.Figures.Add(pf)
                End If

                If P5 = 2 Then
                    pf = New PathFigure
                    ' y = *
                    pf.StartPoint = New Point(Ox - offset + P1, Oy - offset)
                    pf.Segments.Add(New LineSegment(New Point(Ox - offset, Oy - offset), True))
                    pf.Segments.Add(New LineSegment(New Point(Ox - offset, Oy - offset + P1), True))
                    pf.Segments.Add(New LineSegment(New Point(Ox - offset + P1, Oy - offset), True))
                    pg.Figures.Add(pf)
                End If

            End If

            PathGeo.Add(pg)

            ' If DistancesVal has fewer than NLayer - 1 entries or is Nothing, the exception is
            ' swallowed and offset stops growing, so the remaining layers repeat the last outline.
            Try
                If i < NLayer - 1 Then offset += DistancesVal(i)
            Catch ex As Exception

            End Try

        Next

        ' Keeps the caller's list object itself, so Distances and the argument are the same list
        ' afterwards.
        _Distances = DistancesVal

        ' offset is the outermost layer's. For example, Distances {5, 10} with two layers draws at
        ' offsets 0 and 5 and leaves Position at (Ox - 5, Oy - 5).
        _Position = New System.Windows.Point(Ox - offset, Oy - offset)

    End Sub

    ''' <summary>
    ''' Makes the copy by replaying Redraw on a fresh instance, so it gets new PathGeometry objects
    ''' and a Distances list of its own; P3 to P6 reach it only as Redraw arguments. For example,
    ''' three layers with Distances {5, 10, 20} give s = 15, turning Position (Ox - 15, Oy - 15)
    ''' back into (Ox, Oy).
    ''' </summary>
    Public Function clone() As M015
        Dim retM As New M015()
        retM.Width = Width
        retM.Height = Height
        retM.Position = Position
        retM.P1 = P1
        retM.P2 = P2
        retM.Cuttable = Cuttable
        retM.WithParameters = WithParameters
        retM.LargeVG = LargeVG
        retM.UseSeXSeY = UseSeXSeY
        retM.PathGeo.Clear()
        retM.Distances.Clear()
        For Each d As Double In Distances
            retM.Distances.Add(d)
        Next
        Dim s As Double
        ' The bound stops at the distances Redraw could really add, so a short Distances list
        ' gives the same partial sum that Redraw reached.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            s += Distances(i)
        Next
        ' Adding the first PathGeo.Count - 1 distances, as Redraw's offset sums them, undoes the
        ' shift that Redraw put on Position and gives back the original Ox and Oy.
        retM.Redraw(Width, Height, PathGeo.Count, retM.Distances, P1, P2, P3, P4, P5, P6, Position.X + s, Position.Y + s)
        Return retM
    End Function


    ''' <summary>
    ''' Gives how far the chamfer depth P1 + P2·√2 reaches past Width when a right-hand corner (P3
    ''' or P4) is cut, and past Height when a bottom corner (P3 or P6) is cut, clamped at zero. The
    ''' top-left corner is not checked. For example, P1 = 10, P2 = 5 and Width = 12 give offx =
    ''' 5.07, while Width = 20 gives 0.
    ''' </summary>
    Public Function OffsetOriginPosition() As System.Windows.Size

        Dim offx As Double = 0
        If (P3 <> 0 Or P4 <> 0) Then
            offx = P1 + Math.Sqrt(P2 ^ 2 + P2 ^ 2) - Width
            If offx < 0 Then offx = 0
        End If
        Dim offy As Double = 0
        If (P3 <> 0 Or P6 <> 0) Then
            offy = P1 + Math.Sqrt(P2 ^ 2 + P2 ^ 2) - Height
            If offy < 0 Then offy = 0
        End If
        Return New System.Windows.Size(offx, offy)
    End Function

End Class
