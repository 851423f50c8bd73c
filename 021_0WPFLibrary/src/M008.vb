''' <summary>
''' Builds WPF PathGeometry outlines for a W × H shape whose corners are cut back by P1, drawn as
''' NLayer concentric layers pushed outward by the cumulative Distances. M008 cuts each corner on a
''' diagonal; M009 cuts a P1 × P1 square notch. In both classes, every construction path runs
''' through Redraw, which rebuilds PathGeo and then sets Position from the outermost layer's offset.
''' On the outermost layer, Redraw also adds four corner figures sized by P2. clone copies the
''' settings and calls Redraw again, using OffsetOriginPosition to turn Position back into the
''' origin that was first passed in.
''' </summary>
<Serializable>
Public Class M008
    Private _P1 As Double
    Private _P2 As Double
    Private _width As Double
    Private _height As Double
    Private _Position As Windows.Point
    ''' <summary>
    ''' Redraw fills this with one geometry per layer. Index 0 is the innermost outline at offset 0,
    ''' and the last index is the outermost, which also holds the corner figures.
    ''' </summary>
    Private _PathGeo As New List(Of Windows.Media.PathGeometry)
    ''' <summary>
    ''' Holds whatever list Redraw last received. Entry i is the gap between layer i and layer i +
    ''' 1.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Public Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property
    Public Property P2() As Double
        Get
            Return _P2
        End Get
        Set(ByVal value As Double)
            _P2 = value
        End Set
    End Property
    Public Property WithParameters As Boolean = True
    Public Property Cuttable As Boolean = True
    Public Property LargeVG As Boolean = False
    Public Property UseSeXSeY As Boolean = False
    ''' <summary>
    ''' Leaves PathGeo empty and every size at zero until Redraw is called.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal NLayer As Integer,
                   ByVal Distances As List(Of Double),
                   ByVal pp1 As Double,
                   ByVal pp2 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2)
    End Sub
    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal NLayer As Integer,
                   ByVal Distances As List(Of Double),
                   ByVal pp1 As Double,
                   ByVal pp2 As Double,
                   ByVal Ox As Double,
                   ByVal Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, Ox, Oy)
    End Sub
    ''' <summary>
    ''' Setting Width or Height does not rebuild PathGeo. Only Redraw brings the geometry in line
    ''' with new values.
    ''' </summary>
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
    Public Property Position() As Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Windows.Point)
            _Position = value
        End Set
    End Property
    Public Property PathGeo() As List(Of Windows.Media.PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of Windows.Media.PathGeometry))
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
    ''' Clears PathGeo and rebuilds it layer by layer. When NLayer is zero or negative the loop
    ''' never runs, so PathGeo stays empty and Position becomes (Ox, Oy − P1).
    ''' </summary>
    Public Sub Redraw(ByVal W As Double,
                      ByVal H As Double,
                      ByVal NLayer As Integer,
                      ByVal DistancesVal As List(Of Double),
                      ByVal p1val As Double,
                      ByVal p2val As Double,
                      Optional ByVal Ox As Double = 0,
                      Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        ' o is the current layer's outward offset. With Distances {5, 10} and NLayer = 3, the
        ' layers sit at 0, 5 and 15, and the third distance, if any, is never read.
        Dim o As Double = 0
        Dim bo As Double
        Dim go As Windows.Media.PathFigure
        PathGeo.Clear()
        For i = 0 To NLayer - 1
            ' bo is o times a fixed tangent factor. It slides each chamfer endpoint along its side
            ' as the layer grows, and it is zero on the first layer.
            bo = o * Math.Tan(22.5 / Varie.RADIANTE)
            go = New Windows.Media.PathFigure
            ' At o = 0 the closed octagon spans x from Ox to Ox + W and y from Oy − P1 to Oy + H −
            ' P1. Each corner is cut by a diagonal of P1 across and P1 down, so Oy lies P1 below
            ' the top edge.
            go.StartPoint = New Windows.Point(Ox - o, Oy - bo)
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy + H - 2 * P1 + bo), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - bo, Oy + H - P1 + o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + bo, Oy + H - P1 + o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy + H - 2 * P1 + bo), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy - bo), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + bo, Oy - P1 - o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - bo, Oy - P1 - o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy - bo), True))
            ' Each layer gets its own PathGeometry, so a caller can style or test layers one by
            ' one.
            Dim pg As New Windows.Media.PathGeometry
            pg.Figures.Add(go)
            ' Only the outermost layer gets the four corner triangles. They fill the areas the
            ' chamfers cut off, each with its right angle at the outer bounding corner.
            If i = NLayer - 1 Then
                go = New Windows.Media.PathFigure
                ' P2 / 2 * 3 evaluates as (P2 / 2) * 3, which is 1.5 × P2. With P1 = 10, P2 = 4
                ' and o = 0, each triangle's legs run 10 − 6 = 4. M008 does not limit P2, so when
                ' 1.5 × P2 reaches P1 the legs shrink to nothing.
                go.StartPoint = New Windows.Point(Ox - o, Oy + H - 2 * P1 + bo + P2 / 2 * 3)
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy + H - P1 + o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - bo - P2 / 2 * 3, Oy + H - P1 + o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy + H - 2 * P1 + bo + P2 / 2 * 3), True))
                pg.Figures.Add(go)
                go = New Windows.Media.PathFigure
                go.StartPoint = New Windows.Point(Ox + W - P1 + bo + P2 / 2 * 3, Oy + H - P1 + o)
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy + H - P1 + o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy + H - 2 * P1 + bo + P2 / 2 * 3), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + bo + P2 / 2 * 3, Oy + H - P1 + o), True))
                pg.Figures.Add(go)
                go = New Windows.Media.PathFigure
                go.StartPoint = New Windows.Point(Ox + W + o, Oy - bo - P2 / 2 * 3)
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy - P1 - o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + bo + P2 / 2 * 3, Oy - P1 - o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy - bo - P2 / 2 * 3), True))
                pg.Figures.Add(go)
                go = New Windows.Media.PathFigure
                go.StartPoint = New Windows.Point(Ox + P1 - bo - P2 / 2 * 3, Oy - P1 - o)
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy - P1 - o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy - bo - P2 / 2 * 3), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - bo - P2 / 2 * 3, Oy - P1 - o), True))
                pg.Figures.Add(go)

            End If
            PathGeo.Add(pg)
            ' If DistancesVal is Nothing or shorter than NLayer − 1, the exception is swallowed and
            ' o stops growing. Any further layers are then drawn on top of the last spaced one.
            Try
                If i < NLayer - 1 Then o += DistancesVal(i)
            Catch ex As Exception
            End Try
        Next
        ' Keeps the caller's list object itself, not a copy. Later changes the caller makes to
        ' that list show through Distances.
        _Distances = DistancesVal
        ' By now o is the outermost layer's offset, the first NLayer − 1 distances, so Position
        ' is that layer's top-left bounding corner.
        _Position = New Windows.Point(Ox - o, Oy - P1 - o)
    End Sub
    ''' <summary>
    ''' Gives a separate instance with its own Distances list. Its PathGeo is rebuilt from scratch,
    ''' not shared with this one.
    ''' </summary>
    Public Function clone() As M008
        Dim ris As New M008
        ris.Width = Me.Width
        ris.Height = Me.Height
        ris.Position = Me.Position
        ris.P1 = Me.P1
        ris.P2 = Me.P2
        ris.Cuttable = Me.Cuttable
        ris.WithParameters = Me.WithParameters
        ris.LargeVG = Me.LargeVG
        ris.UseSeXSeY = Me.UseSeXSeY
        ris.PathGeo.Clear()
        ris.Distances.Clear()
        ' A fresh copy is passed to Redraw, so the clone and the original never hold the same
        ' list.
        For Each item In Me.Distances
            ris.Distances.Add(item)
        Next
        Dim sumx As Double
        ' Sums the distances Redraw actually applied. Three layers with Distances {5, 10, 20} give
        ' Min(2, 3) = 2 terms, so sumx = 15, which matches the outer layer's o. With no layers the
        ' upper bound is −2, so nothing is summed.
        For i As Integer = 0 To Math.Min(Me.PathGeo.Count - 1, Me.Distances.Count) - 1
            sumx += Me.Distances(i)
        Next
        ' The layer count comes from PathGeo.Count, so an instance that was never drawn clones
        ' with no layers. Only the first NLayer − 1 distances are summed, as in Redraw. When Width
        ' and Height are at least P1, this recovers the original origin. For example, Ox = 0 with
        ' o = 15 gives Position.X = −15, and −15 + 15 + 0 = 0.
        ris.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, ris.Distances, Me.P1, Me.P2, Me.Position.X + sumx + Me.OffsetOriginPosition.Width, Me.Position.Y + sumx + Me.OffsetOriginPosition.Height)
        Return ris
    End Function
    ''' <summary>
    ''' Returns (max(0, P1 − Width), max(0, P1 − Height) + P1). clone adds it to Position plus the
    ''' distance sum. The constant P1 in the height part undoes the −P1 in Position.Y. For example,
    ''' P1 = 10, Width = 6 and Height = 30 give (4, 10).
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        Dim px As Double = (P1 - Width)
        If px < 0 Then px = 0
        Dim pY As Double = (P1 - Height)
        If pY < 0 Then pY = 0
        Return New Windows.Size(px, pY + P1)
    End Function
End Class

''' <summary>
''' Builds the same layered outline as M008, but each corner is a square P1 × P1 notch instead of a
''' diagonal, with no tangent factor. The outermost layer also carries square corner figures of side
''' P1 − P2.
''' </summary>
<Serializable>
Public Class M009
    Private _P1 As Double
    Private _P2 As Double
    Private _width As Double
    Private _height As Double
    Private _Position As Windows.Point
    Private _PathGeo As New List(Of Windows.Media.PathGeometry)
    Private _Distances As New List(Of Double)
    Public Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property
    Public Property P2() As Double
        Get
            Return _P2
        End Get
        Set(ByVal value As Double)
            _P2 = value
        End Set
    End Property
    Public Property WithParameters As Boolean = True
    Public Property Cuttable As Boolean = True
    Public Property LargeVG As Boolean = False
    Public Property UseSeXSeY As Boolean = False
    Public Sub New()
    End Sub
    Public Sub New(ByVal W As Double,
                  ByVal H As Double,
                  ByVal NLayer As Integer,
                  ByVal Distances As List(Of Double),
                  ByVal pp1 As Double,
                  ByVal pp2 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2)
    End Sub
    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal NLayer As Integer,
                   ByVal Distances As List(Of Double),
                   ByVal pp1 As Double,
                   ByVal pp2 As Double,
                   ByVal Ox As Double,
                   ByVal Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, Ox, Oy)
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
    Public Property Position() As Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Windows.Point)
            _Position = value
        End Set
    End Property
    Public Property PathGeo() As List(Of Windows.Media.PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of Windows.Media.PathGeometry))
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

    Public Sub Redraw(ByVal W As Double,
                      ByVal H As Double,
                      ByVal NLayer As Integer,
                      ByVal DistancesVal As List(Of Double),
                      ByVal p1val As Double,
                      ByVal p2val As Double,
                      Optional ByVal Ox As Double = 0,
                      Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        ' The stored P2 is capped at P1, which keeps the side of the corner squares, P1 − P2, from
        ' going negative. A negative P2 is left as given.
        If P2 > P1 Then
            P2 = P1
        End If
        Dim o As Double = 0
        Dim go As Windows.Media.PathFigure
        PathGeo.Clear()
        For i = 0 To NLayer - 1
            go = New Windows.Media.PathFigure
            ' At o = 0 the twelve-point outline is a rectangle from (Ox, Oy − P1) to (Ox + W, Oy +
            ' H − P1) with a square notch at each corner. Outer edges move out by o. Each notch's
            ' inner corner moves by o on both axes, so the notch keeps its P1 depth relative to
            ' the grown edges.
            go.StartPoint = New Windows.Point(Ox - o, Oy - o)
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy + H - 2 * P1 + o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - o, Oy + H - 2 * P1 + o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - o, Oy + H - P1 + o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + o, Oy + H - P1 + o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + o, Oy + H - 2 * P1 + o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy + H - 2 * P1 + o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy - o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + o, Oy - o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + o, Oy - P1 - o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - o, Oy - P1 - o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - o, Oy - o), True))
            go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy - o), True))
            Dim pg As New Windows.Media.PathGeometry
            pg.Figures.Add(go)
            ' The four squares sit in the notches of the outermost layer, each anchored at the
            ' outer bounding corner.
            If i = NLayer - 1 Then
                go = New Windows.Media.PathFigure
                ' The side is P1 − P2 on both axes. P1 = 10 and P2 = 4 give 6 × 6 squares, and P2
                ' = P1 after the cap gives squares of zero size.
                go.StartPoint = New Windows.Point(Ox - o, Oy + H - 2 * P1 + o + P2)
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy + H - P1 + o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - o - P2, Oy + H - P1 + o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - o - P2, Oy + H - 2 * P1 + o + P2), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy + H - 2 * P1 + o + P2), True))
                pg.Figures.Add(go)
                go = New Windows.Media.PathFigure
                go.StartPoint = New Windows.Point(Ox + W - P1 + o + P2, Oy + H - 2 * P1 + P2 + o)
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + o + P2, Oy + H - P1 + o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy + H - P1 + o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy + H - 2 * P1 + P2 + o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + o + P2, Oy + H - 2 * P1 + P2 + o), True))
                pg.Figures.Add(go)
                go = New Windows.Media.PathFigure
                go.StartPoint = New Windows.Point(Ox + W - P1 + o + P2, Oy - P1 - o)
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + o + P2, Oy - P2 - o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy - P2 - o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + o, Oy - P1 - o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W - P1 + o + P2, Oy - P1 - o), True))
                pg.Figures.Add(go)
                go = New Windows.Media.PathFigure
                go.StartPoint = New Windows.Point(Ox - o, Oy - P1 - o)
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy - P2 - o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - o - P2, Oy - P2 - o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 - o - P2, Oy - P1 - o), True))
                go.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - o, Oy - P1 - o), True))
                pg.Figures.Add(go)
            End If
            PathGeo.Add(pg)
            ' If DistancesVal is Nothing or shorter than NLayer − 1, the exception is swallowed and
            ' o stops growing. Any further layers are then drawn on top of the last spaced one.
            Try
                If i < NLayer - 1 Then o += DistancesVal(i)
            Catch ex As Exception
            End Try
        Next
        ' As in M008, the caller's list is kept by reference.
        _Distances = DistancesVal
        ' By now o is the outermost layer's offset, the first NLayer − 1 distances, so Position
        ' is that layer's top-left bounding corner.
        _Position = New Windows.Point(Ox - o, Oy - P1 - o)
    End Sub
    ''' <summary>
    ''' Copies settings and the distance list, then rebuilds through Redraw. P2 is copied after its
    ''' earlier cap, so the clamp in Redraw leaves it unchanged.
    ''' </summary>
    Public Function clone() As M009
        Dim ris As New M009
        ris.Width = Me.Width
        ris.Height = Me.Height
        ris.Position = Me.Position
        ris.P1 = Me.P1
        ris.P2 = Me.P2
        ris.Cuttable = Me.Cuttable
        ris.WithParameters = Me.WithParameters
        ris.LargeVG = Me.LargeVG
        ris.UseSeXSeY = Me.UseSeXSeY
        ris.PathGeo.Clear()
        ris.Distances.Clear()
        For Each item In Me.Distances
            ris.Distances.Add(item)
        Next
        Dim sumx As Double
        ' Min(PathGeo.Count − 1, Distances.Count) limits the sum to the gaps Redraw used, even
        ' when Distances is longer.
        For i As Integer = 0 To Math.Min(Me.PathGeo.Count - 1, Me.Distances.Count) - 1
            sumx += Me.Distances(i)
        Next
        ' Only the first NLayer − 1 distances are summed, as in Redraw. This recovers the original
        ' origin when Width and Height are at least P1. The layer count comes from PathGeo.Count.
        ris.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, ris.Distances, Me.P1, Me.P2, Me.Position.X + sumx + Me.OffsetOriginPosition.Width, Me.Position.Y + sumx + Me.OffsetOriginPosition.Height)
        Return ris
    End Function
    ''' <summary>
    ''' Same result as in M008. The P1 term cancels the −P1 in Position.Y, and each max(0, …) term
    ''' is non-zero only when P1 exceeds Width or Height.
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        Dim px As Double = (P1 - Width)
        If px < 0 Then px = 0
        Dim pY As Double = (P1 - Height)
        If pY < 0 Then pY = 0
        Return New Windows.Size(px, P1 + pY)
    End Function
End Class
