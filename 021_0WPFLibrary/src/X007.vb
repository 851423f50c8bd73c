''' <summary>
''' Builds and rebuilds a stack of closed WPF outlines. The first outline has eight vertices: a W by
''' H rectangle with a trapezoid raised P2 above its top edge. Each further layer is derived from
''' those same vertices at a growing distance. Redraw is where geometry is made: the sized
''' constructors call it, and clone copies the scalar settings and the distance list and calls it
''' again instead of copying PathGeo. Position records a reference corner of the outermost layer,
''' and clone uses it with Distances to get back the drawing origin. OffsetGlobalInternalSize reads
''' the first and last layers, so it needs at least one layer drawn.
''' </summary>
<Serializable()>
Public Class X007
    ''' <summary>
    ''' Width of the raised part along the top edge: its base runs from X = Ox + P3 to X = Ox + P3 +
    ''' P1.
    ''' </summary>
    Private _P1 As Double
    ''' <summary>
    ''' Height of the raised part above the rectangle, and also how far each sloped side runs in X,
    ''' so its flat top is P1 - 2 * P2 wide; the rectangle's top edge sits at Oy + P2.
    ''' </summary>
    Private _P2 As Double
    ''' <summary>
    ''' X offset from Ox to the left end of the raised part's base.
    ''' </summary>
    Private _P3 As Double
    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Reference corner of the outermost layer, set by Redraw; clone adds the distances used back
    ''' onto it to get the drawing origin.
    ''' </summary>
    Private _Position As Windows.Point
    ''' <summary>
    ''' One PathGeometry per layer: index 0 is the base outline, and index i is the layer drawn at
    ''' the sum of the first i distances; Redraw clears and refills it.
    ''' </summary>
    Private _PathGeo As New List(Of Windows.Media.PathGeometry)
    ''' <summary>
    ''' Gap applied after each layer: entry i is added to the running offset once layer i is drawn,
    ''' so layer i sits at the sum of entries 0 to i - 1.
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



    ''' <summary>
    ''' Leaves PathGeo empty and the sizes at zero; clone starts from this and then calls Redraw.
    ''' </summary>
    Sub New()
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
    End Sub

    ''' <summary>
    ''' Draws NLayer layers with the origin at (0, 0), through Redraw's optional defaults.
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

    ''' <summary>
    ''' Same as the constructor above, but with the origin at (Ox, Oy).
    ''' </summary>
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
    ''' Replaces all geometry. It stores the sizes and P values and clears PathGeo. It then draws
    ''' layer 0 from the eight base vertices, and each later layer from Varie.GetParallelPoint
    ''' applied to those same vertices at the running distance sommaY. Example with Ox = Oy = 0, W =
    ''' 100, H = 50, P1 = 30, P2 = 5 and P3 = 10: the base runs (0,5), (0,55), (100,55), (100,5),
    ''' (40,5), (35,0), (15,0), (10,5).
    ''' </summary>
    Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        Dim PointsOffset As List(Of Windows.Point)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        P3 = p3val
        ' Running offset: before layer i it holds the sum of the first i distances.
        Dim sommaY As Double = 0
        _width = W
        _height = H
        PointsOffset = New List(Of Windows.Point)
        PathGeo.Clear()
        ' Keeps the eight base vertices, in drawing order and without the closing repeat, as the
        ' input for every later layer; indexes 0 to 7 in the later loop depend on this exact
        ' order.
        Dim PointsV0 As New List(Of Windows.Point)
        For i As Integer = 0 To NLayer - 1
            If i = 0 Then
                Dim GG0 As New Windows.Media.PathFigure
                GG0.StartPoint = New Windows.Point(Ox, Oy + P2)
                PointsV0.Add(New Windows.Point(Ox, Oy + P2))
                GG0.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox, Oy + P2 + H), True))
                PointsV0.Add(New Windows.Point(Ox, Oy + P2 + H))
                GG0.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W, Oy + P2 + H), True))
                PointsV0.Add(New Windows.Point(Ox + W, Oy + P2 + H))
                GG0.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W, Oy + P2), True))
                PointsV0.Add(New Windows.Point(Ox + W, Oy + P2))
                GG0.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P3 + P1, Oy + P2), True))
                PointsV0.Add(New Windows.Point(Ox + P3 + P1, Oy + P2))
                GG0.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P3 + P1 - P2, Oy), True))
                PointsV0.Add(New Windows.Point(Ox + P3 + P1 - P2, Oy))
                GG0.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P3 + P2, Oy), True))
                PointsV0.Add(New Windows.Point(Ox + P3 + P2, Oy))
                GG0.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P3, Oy + P2), True))
                PointsV0.Add(New Windows.Point(Ox + P3, Oy + P2))
                ' Closes the figure by returning to the start point; the PathFigure itself is left
                ' with IsClosed at its default of False.
                GG0.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox, Oy + P2), True))
                Dim G0 As New Windows.Media.PathGeometry
                G0.Figures.Add(GG0)
                PathGeo.Add(G0)

            Else
                ' Reused for each layer, so after the loop it holds only the last layer's
                ' vertices, which Position then reads.
                PointsOffset.Clear()
                For j As Integer = 0 To 7
                    ' Every layer is computed from the base vertices PointsV0 with the total
                    ' offset, not from the previous layer.
                    PointsOffset.Add(Varie.GetParallelPoint(PointsV0, j, sommaY, True))
                Next
                Dim GG As New Windows.Media.PathFigure
                GG.StartPoint = PointsOffset(0)
                GG.Segments.Add(New Windows.Media.LineSegment(PointsOffset(1), True))
                GG.Segments.Add(New Windows.Media.LineSegment(PointsOffset(2), True))
                GG.Segments.Add(New Windows.Media.LineSegment(PointsOffset(3), True))
                GG.Segments.Add(New Windows.Media.LineSegment(PointsOffset(4), True))
                GG.Segments.Add(New Windows.Media.LineSegment(PointsOffset(5), True))
                GG.Segments.Add(New Windows.Media.LineSegment(PointsOffset(6), True))
                GG.Segments.Add(New Windows.Media.LineSegment(PointsOffset(7), True))
                GG.Segments.Add(New Windows.Media.LineSegment(PointsOffset(0), True))
                Dim G As New Windows.Media.PathGeometry
                G.Figures.Add(GG)
                PathGeo.Add(G)
            End If
            ' A missing entry in a short list, or a Nothing list, throws here and the exception is
            ' swallowed, so sommaY stops growing and the remaining layers repeat the last offset.
            Try
                sommaY = sommaY + DistancesVal.Item(i)
            Catch ex As Exception

            End Try
        Next

        ' Stores a reference to the caller's list rather than a copy, so later changes to that
        ' list show up in Distances.
        _Distances = DistancesVal
        ' PointsOffset is filled only when NLayer is at least 2. In that case Position takes X
        ' from vertex 0 (left edge) and Y from vertex 6 (the raised top) of the outermost layer.
        ' With one layer or none, Position is simply the origin.
        If PointsOffset.Count <> 0 Then
            _Position = New Windows.Point(PointsOffset.Item(0).X, PointsOffset.Item(6).Y)
        Else
            _Position = New Windows.Point(Ox, Oy)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the layers from the stored parameters rather than copying geometry. The layer count
    ''' comes from PathGeo.Count, and the origin is Position moved on both axes by the total of the
    ''' distances used for the outermost layer.
    ''' </summary>
    Public Function clone() As X007
        Dim X_007Clone As New X007
        X_007Clone.Width = Width
        X_007Clone.Height = Height
        X_007Clone.Position = Position
        X_007Clone.P1 = P1
        X_007Clone.P2 = P2
        X_007Clone.P3 = P3
        X_007Clone.WithParameters = WithParameters
        X_007Clone.Cuttable = Cuttable
        X_007Clone.LargeVG = LargeVG
        X_007Clone.UseSeXSeY = UseSeXSeY
        X_007Clone.PathGeo.Clear()
        'clono la lista
        X_007Clone.Distances.Clear()
        For Each d In Distances
            X_007Clone.Distances.Add(d)
        Next
        ' Sums the distances the outermost layer used: there are PathGeo.Count layers, and the
        ' outer one used the first Count - 1 entries, capped by the list length. Example: three
        ' layers and Distances {5, 5, 5} give sommaD = 10, so Position (-10, -10) becomes origin
        ' (0, 0). With no layers the loop doesn't run.
        Dim sommaD As Double
        For k As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            sommaD = sommaD + Distances(k)
        Next
        ' Passes the clone's own copy of Distances, which Redraw then stores, so the two objects
        ' don't share a list.
        X_007Clone.Redraw(Width, Height, PathGeo.Count, X_007Clone.Distances, P1, P2, P3, Position.X + sommaD, Position.Y + sommaD)
        Return X_007Clone
    End Function

    ''' <summary>
    ''' Width is the absolute difference between the first and last layers' bound widths; height is
    ''' the same difference for heights plus P2. With one layer the result is (0, P2), and with
    ''' none, Item(0) throws.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size 'larghezza e lunghezza punta martello
        Return New Windows.Size(Math.Abs(PathGeo.Item(0).Bounds.Width - PathGeo.Item(PathGeo.Count - 1).Bounds.Width),
                                Math.Abs(PathGeo.Item(0).Bounds.Height - PathGeo.Item(PathGeo.Count - 1).Bounds.Height) + P2)
    End Function

End Class
