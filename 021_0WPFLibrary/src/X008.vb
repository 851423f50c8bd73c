''' <summary>
''' Builds a stack of closed WPF outlines, each a rectangle whose top edge carries a circular bump.
''' The bump is a 100-point arc through the two ends of a base of width P1 and an apex P2 above it.
''' Redraw fits the circle once. For each layer it grows the rectangle outward on every side by the
''' running distance, grows the radius by the same amount, and cuts that larger circle at the
''' layer's top edge. clone copies the scalars and Distances and calls Redraw from the origin
''' recovered from Position. OffsetGlobalInternalSize compares the first and last layers and needs
''' at least one.
''' </summary>
<Serializable()>
Public Class X008
    ''' <summary>
    ''' Chord of the bump: its ends sit at X = Ox + P3 and X = Ox + P3 + P1. Redraw turns values of
    ''' 0 or less into 1.
    ''' </summary>
    Private _P1 As Double ' Misura al centro
    ''' <summary>
    ''' Height of the bump's apex above the rectangle's top edge, which lies at Oy + P2; also turned
    ''' into 1 when 0 or less.
    ''' </summary>
    Private _P2 As Double
    ''' <summary>
    ''' X offset from Ox to the left end of the bump's chord.
    ''' </summary>
    Private _P3 As Double
    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Top-left corner of the outermost rectangle, which Redraw sets to the origin minus the
    ''' distances used on both axes.
    ''' </summary>
    Private _Position As Windows.Point
    Private _PathGeo As New List(Of Windows.Media.PathGeometry)
    ''' <summary>
    ''' Gaps between layers: entry i is applied after layer i, and the last layer adds nothing.
    ''' </summary>
    Private _Distances As New List(Of Double)

    Private _WithParameters As Boolean 'per le modifiche di tipo Boolean non salvo i Parameters originali .X_org.xml
    Private _Cuttable As Boolean
    Private _LargeVG As Boolean
    Private _UseSeXSeY As Boolean

    Property P1 As Double
        Get
            Return _P1
        End Get
        Set(value As Double)
            _P1 = value
        End Set
    End Property

    Property P2 As Double
        Get
            Return _P2
        End Get
        Set(value As Double)
            _P2 = value
        End Set
    End Property

    Property P3 As Double
        Get
            Return _P3
        End Get
        Set(value As Double)
            _P3 = value
        End Set
    End Property

    Property WithParameters As Boolean
        Get
            Return _WithParameters
        End Get
        Set(value As Boolean)
            _WithParameters = value
        End Set
    End Property

    Property Cuttable As Boolean
        Get
            Return _Cuttable
        End Get
        Set(value As Boolean)
            _Cuttable = value
        End Set
    End Property

    Property LargeVG As Boolean
        Get
            Return _LargeVG
        End Get
        Set(value As Boolean)
            _LargeVG = value
        End Set
    End Property

    Property UseSeXSeY As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    Sub New()
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
    End Sub


    ''' <summary>
    ''' Draws NLayer layers with the origin at (0, 0).
    ''' </summary>
    Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double, pp3 As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        Me._width = W
        Me._height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3)
    End Sub

    Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double, pp3 As Double, Ox As Double, Oy As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        Me._width = W
        Me._height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, Ox, Oy)
    End Sub

    Property Width() As Double
        Get
            Return _width
        End Get
        Set(value As Double)
            _width = value
        End Set
    End Property
    Property Height() As Double
        Get
            Return _height
        End Get
        Set(value As Double)
            _height = value
        End Set
    End Property
    Property Position() As Windows.Point
        Get
            Return _Position
        End Get
        Set(value As Windows.Point)
            _Position = value
        End Set
    End Property
    Property PathGeo() As List(Of Windows.Media.PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(value As List(Of Windows.Media.PathGeometry))
            _PathGeo = value
        End Set
    End Property
    Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(value As List(Of Double))
            _Distances = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the sizes and P values, clamps P1 and P2, fits the base circle once, and then builds
    ''' every layer from that circle, replacing the contents of PathGeo.
    ''' </summary>
    Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        P3 = p3val

        If P1 <= 0 Then 'atenzione mettere un valore di default mescolando marker e cella gli diamo tutti lo stesso P1
            P1 = 1
        End If
        If P2 <= 0 Then 'Radius  non può essere 0
            P2 = 1
        End If

        Dim sommaY As Double = 0  'anche raggio
        Dim PxCenter As New Windows.Point, PxRadius As Double
        Dim pt0, pt1, pt2 As Windows.Point
        ' Three points on the bump's base circle: right end of the chord, apex at mid-chord, and
        ' left end. PxCenter and PxRadius are read afterwards as that circle's centre and radius.
        pt0 = New Windows.Point(Ox + P3 + P1, Oy + P2)
        pt1 = New Windows.Point(Ox + P3 + P1 / 2, Oy)
        pt2 = New Windows.Point(Ox + P3, Oy + P2)
        Varie.ArcoPer3Punti(pt0, pt1, pt2, PxCenter, PxRadius)

        Dim a0, a1 As New Windows.Vector
        Dim v As New Windows.Vector(1, 0)
        PathGeo.Clear()
        Dim Px, Py, xc, yc, Pe As Double
        For i As Integer = 0 To NLayer - 1

            ' yc is how far the layer's top edge (Y = Oy + P2 - sommaY) lies above the centre, and
            ' xc is the half-width where a circle of radius PxRadius + sommaY crosses that edge.
            ' Example: Ox = Oy = P3 = 0, P1 = 10 and P2 = 5 give centre (5, 5) and radius 5. Layer
            ' 0 then has yc = 0 and xc = 5. A layer at sommaY = 2 has yc = 2 and xc = √45 ≈ 6.71,
            ' crossing Y = 3 at X ≈ -1.71 and 11.71.
            yc = sommaY + (PxCenter.Y - (Oy + P2))
            xc = Math.Sqrt((PxRadius + sommaY) ^ 2 - yc ^ 2)
            pt0 = New Windows.Point(PxCenter.X + xc, PxCenter.Y - yc)
            pt2 = New Windows.Point(PxCenter.X - xc, PxCenter.Y - yc)
            a0 = New Windows.Vector(pt0.X - PxCenter.X, pt0.Y - PxCenter.Y)
            a1 = New Windows.Vector(pt2.X - PxCenter.X, pt2.Y - PxCenter.Y)

            ' Start and end angles of the arc in degrees, from the X axis to the right and left
            ' crossings. Pe is moved below Px so that the 100 points step down from Px to Pe. In
            ' the example, Px = 0 and Pe = 180 becomes -180, so the step Py is 180 / 99.
            Px = Windows.Vector.AngleBetween(v, a0)
            Pe = Windows.Vector.AngleBetween(v, a1)
            If Pe > Px Then Pe -= 360
            Py = Math.Abs(Math.Abs(Pe - Px) / 99)

            Dim GG As New Windows.Media.PathFigure
            ' Rectangle grown by sommaY on every side, drawn top-left, bottom-left, bottom-right,
            ' top-right. The arc then runs from the right crossing to the left one, and the last
            ' segment returns to the start.
            GG.StartPoint = New Windows.Point(Ox - sommaY, Oy + P2 - sommaY)
            GG.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - sommaY, Oy + P2 + H + sommaY), True))
            GG.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + sommaY, Oy + P2 + H + sommaY), True))
            GG.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + sommaY, Oy + P2 - sommaY), True))
            For j As Integer = 0 To 99
                GG.Segments.Add(New Windows.Media.LineSegment(Varie.getPointAtAngle(PxCenter, PxRadius + sommaY, Px - Py * j), True))
            Next
            GG.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - sommaY, Oy + P2 - sommaY), True))
            Dim G As New Windows.Media.PathGeometry
            G.Figures.Add(GG)
            PathGeo.Add(G)
            Try
                ' Only the gaps between layers are added, so after the loop sommaY is the sum of
                ' the first NLayer - 1 entries. A short or Nothing list throws here, the exception
                ' is swallowed, and later layers reuse the last offset.
                If i < NLayer - 1 Then sommaY += DistancesVal.Item(i)
            Catch ex As Exception

            End Try
        Next

        _Distances = DistancesVal
        ' sommaY here holds only the distances the outermost layer used, so clone adding the same
        ' NLayer - 1 distances back gets Ox and Oy. Example: origin (0, 0), two layers and
        ' Distances {5, 5} give Position (-5, -5).
        _Position = New Windows.Point(Ox - sommaY, Oy - sommaY)
    End Sub

    ''' <summary>
    ''' Copies the sizes, P values and distance list, then redraws PathGeo.Count layers. The P
    ''' values were already clamped by the earlier Redraw. sommaD matches the sommaY that Redraw
    ''' left, because both sum the first layer-count-minus-one entries, capped by the list length.
    ''' </summary>
    Public Function clone() As X008
        Dim X_008Clone As New X008
        X_008Clone.Width = Width
        X_008Clone.Height = Height
        X_008Clone.Position = Position
        X_008Clone.P1 = P1
        X_008Clone.P2 = P2
        X_008Clone.P3 = P3
        X_008Clone.PathGeo.Clear()
        'clono la lista
        X_008Clone.Distances.Clear()
        For Each d In Distances
            X_008Clone.Distances.Add(d)
        Next
        Dim sommaD As Double
        For k As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            sommaD = sommaD + Distances(k)
        Next
        X_008Clone.Redraw(Width, Height, PathGeo.Count, X_008Clone.Distances, P1, P2, P3, Position.X + sommaD, Position.Y + sommaD)
        Return X_008Clone
    End Function

    ''' <summary>
    ''' Width is the absolute difference between the first and last layers' bound widths; height is
    ''' the same difference for heights plus P2. Item(0) throws when PathGeo is empty.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size 'larghezza e lunghezza punta martello
        Return New Windows.Size(Math.Abs(PathGeo.Item(0).Bounds.Width - PathGeo.Item(PathGeo.Count - 1).Bounds.Width),
                                Math.Abs(PathGeo.Item(0).Bounds.Height - PathGeo.Item(PathGeo.Count - 1).Bounds.Height) + P2)
    End Function

End Class
