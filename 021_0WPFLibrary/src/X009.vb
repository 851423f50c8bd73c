''' <summary>
''' Builds a stack of closed WPF outlines from a circular arc of sagitta P1 spanning the full width
''' W at the bottom of a W by H box, joined to the top-middle point. Redraw fits the circle and
''' draws layer 0 as that top point plus 100 arc points. It builds every later layer by passing
''' those 101 points through Varie.GetParallelPoint at the running distance. Position is the
''' top-left of the outermost layer's bounds. clone recovers the origin by adding
''' OffsetOriginPosition to Position before redrawing. Both offset functions and Redraw's last step
''' read PathGeo items, so they need at least one layer.
''' </summary>
<Serializable()>
Public Class X009
    ''' <summary>
    ''' Depth of the arc at mid-width: the arc's ends sit P1 above the box bottom on both sides, and
    ''' its middle point touches Y = Oy + H.
    ''' </summary>
    Private _P1 As Double ' Misura al centro
    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Top-left corner of the outermost layer's bounds after Redraw.
    ''' </summary>
    Private _Position As Windows.Point
    Private _PathGeo As New List(Of Windows.Media.PathGeometry)
    ''' <summary>
    ''' Gaps between layers: layer i is drawn at the sum of entries 0 to i - 1.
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

    Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        Me._width = W
        Me._height = H
        Redraw(W, H, NLayer, Distances, pp1)
    End Sub

    Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, Ox As Double, Oy As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        Me._width = W
        Me._height = H
        Redraw(W, H, NLayer, Distances, pp1, Ox, Oy)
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
    ''' Needs NLayer of at least 1: with no layers PathGeo stays empty, and the last line's
    ''' Item(Count - 1) throws.
    ''' </summary>
    Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        Dim sommaY As Double = 0  'anche raggio
        PathGeo.Clear()
        Dim PxCenter As New Windows.Point, PxRadius As Double
        Dim pt0, pt1, pt2 As Windows.Point

        ' Left end, lowest middle point and right end of the arc; PxCenter and PxRadius are read
        ' afterwards as the circle's centre and radius. Example: Ox = Oy = 0, W = 10, H = 10 and
        ' P1 = 5 give the points (0, 5), (5, 10) and (10, 5), with centre (5, 5) and radius 5.
        pt0 = New Windows.Point(Ox, Oy + H - P1)
        pt1 = New Windows.Point(Ox + W / 2, Oy + H)
        pt2 = New Windows.Point(Ox + W, Oy + H - P1)
        Varie.ArcoPer3Punti(pt0, pt1, pt2, PxCenter, PxRadius)

        Dim a0 As New Windows.Vector(pt0.X - PxCenter.X, pt0.Y - PxCenter.Y)
        Dim a1 As New Windows.Vector(pt1.X - PxCenter.X, pt1.Y - PxCenter.Y)
        Dim a2 As New Windows.Vector(pt2.X - PxCenter.X, pt2.Y - PxCenter.Y)
        Dim v As New Windows.Vector(1, 0)

        Dim Px, Py As Double
        Dim PointsVbottom As New List(Of Windows.Point)
        Dim PointsOffsetV As New List(Of Windows.Point)
        For i As Integer = 0 To NLayer - 1
            If i = 0 Then
                ' Start angle of vector a0 in degrees, moved into the range 0 to 360. The step Py
                ' spreads the span to a2's angle over 99 steps, so j = 0 to 99 gives 100 points.
                ' In the example, a0 = (-5, 0) gives Px = 180, a2 = (5, 0) gives 0, and Py = 180 /
                ' 99.
                Px = Windows.Vector.AngleBetween(v, a0)
                If Px < 0 Then
                    Px = 360 + Px
                End If
                Py = Math.Abs(Math.Abs(Windows.Vector.AngleBetween(v, a2) - Px) / 99)
                Dim GG As New Windows.Media.PathFigure
                GG.StartPoint = New Windows.Point(Ox + W / 2, Oy)
                ' PointsVbottom collects the top point and the 100 arc points, 101 in all, in
                ' drawing order; later layers are built from this list.
                PointsVbottom.Add(New Windows.Point(Ox + W / 2, Oy))
                For j As Integer = 0 To 99
                    GG.Segments.Add(New Windows.Media.LineSegment(Varie.getPointAtAngle(PxCenter, PxRadius + sommaY, Px - Py * j), True))
                    PointsVbottom.Add(Varie.getPointAtAngle(PxCenter, PxRadius + sommaY, Px - Py * j))
                Next
                GG.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W / 2, Oy), True))
                Dim G As New Windows.Media.PathGeometry
                G.Figures.Add(GG)
                PathGeo.Add(G)
            Else
                ' Every later layer uses the layer 0 points with the total offset, not the
                ' previous layer's points, and keeps the same point count.
                PointsOffsetV.Clear()
                For j As Integer = 0 To PointsVbottom.Count - 1
                    PointsOffsetV.Add(Varie.GetParallelPoint(PointsVbottom, j, sommaY, True))
                Next
                Dim GG As New Windows.Media.PathFigure
                GG.StartPoint = PointsOffsetV(0)
                For j As Integer = 1 To PointsOffsetV.Count - 1
                    GG.Segments.Add(New Windows.Media.LineSegment(PointsOffsetV(j), True))
                Next
                GG.Segments.Add(New Windows.Media.LineSegment(PointsOffsetV(0), True))
                Dim G As New Windows.Media.PathGeometry
                G.Figures.Add(GG)
                PathGeo.Add(G)
            End If
            Try
                ' A short or Nothing list throws here and the exception is swallowed, so later
                ' layers keep the last offset.
                sommaY = sommaY + DistancesVal.Item(i)
            Catch ex As Exception

            End Try
        Next

        _Distances = DistancesVal
        ' Read from the WPF bounds of the last layer rather than computed from the inputs.
        _Position = New Windows.Point(PathGeo.Item(PathGeo.Count - 1).Bounds.Left, PathGeo.Item(PathGeo.Count - 1).Bounds.Top)
    End Sub

    Public Function clone() As X009
        Dim X009Clone As New X009
        X009Clone.Width = Width
        X009Clone.Height = Height
        X009Clone.Position = Position
        X009Clone.P1 = P1
        X009Clone.PathGeo.Clear()
        'clono la lista
        X009Clone.Distances.Clear()
        For Each d In Distances
            X009Clone.Distances.Add(d)
        Next
        ' OffsetOriginPosition is read from this object's layers before the clone redraws. When
        ' the outer layer lies up and to the left of layer 0, Position plus that gap is layer 0's
        ' top-left corner, which becomes the clone's origin.
        X009Clone.Redraw(Width, Height, PathGeo.Count, X009Clone.Distances, P1, Position.X + OffsetOriginPosition.Width, Position.Y + OffsetOriginPosition.Height)
        Return X009Clone
    End Function

    ''' <summary>
    ''' Absolute differences between the first and last layers' bound widths and heights; with one
    ''' layer both are 0, and with none, Item(0) throws.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size 'larghezza e lunghezza punta martello
        Return New Windows.Size(Math.Abs(PathGeo.Item(0).Bounds.Width - PathGeo.Item(PathGeo.Count - 1).Bounds.Width),
                                Math.Abs(PathGeo.Item(0).Bounds.Height - PathGeo.Item(PathGeo.Count - 1).Bounds.Height))
    End Function

    ''' <summary>
    ''' Absolute gap on each axis between the top-left corners of the first and last layers' bounds;
    ''' clone adds it to Position.
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        Return New Windows.Size(Math.Abs(PathGeo.Item(0).Bounds.TopLeft.X - PathGeo.Item(PathGeo.Count - 1).Bounds.TopLeft.X),
                               Math.Abs(PathGeo.Item(0).Bounds.TopLeft.Y - PathGeo.Item(PathGeo.Count - 1).Bounds.TopLeft.Y))
    End Function

End Class
