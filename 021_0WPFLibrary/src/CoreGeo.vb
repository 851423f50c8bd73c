' Builds nested WPF outlines around a rectangle of a given width and height. The inner layers are
' plain rectangles, each stepped outward on all sides by the next entry of a distance list, and
' the outermost layer is an outline with an inward recess in the middle of each edge. X020 cuts
' square recesses, and X021 cuts dovetail recesses whose sides slant at 45 degrees. In both
' classes the constructors and clone go through Redraw, which rebuilds PathGeo, keeps the distance
' list and sets Position to the outermost corner, while Width and Height keep the inner size. The
' two Offset functions derive the origin shift and the added outer size from Distances, and clone
' moves Position back to the origin so it can call Redraw again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

''' <summary>
''' Holds the inputs of the last Redraw call together with the geometry it produced. Width, Height,
''' P1 and P2 can also be set directly, but PathGeo and Position change only when Redraw runs.
''' </summary>
<Serializable()> Public Class X020

    ''' <summary>
    ''' P1 is the length of straight edge kept at each end of every side of the outermost outline,
    ''' and P2 is how deep the recess between those ends cuts inward; Redraw assigns both.
    ''' </summary>
    Private _P1 As Double
    Public Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property

    Private _P2 As Double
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

    Public Property UseSeXSeY As Boolean = True

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Places the corner of the innermost rectangle at (0, 0), so the outer layers extend into
    ''' negative coordinates.
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, 0, 0)
    End Sub

    ''' <summary>
    ''' Ox, Oy is the corner of the innermost rectangle, and every outer layer is measured from it.
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal Ox As Double, ByVal Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, Ox, Oy)
    End Sub

#Region "Basic Shape"
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' combined data elements
    Private _width As Double
    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            _width = value
        End Set
    End Property

    Private _height As Double
    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal value As Double)
            _height = value
        End Set
    End Property

    Private _Position As Point
    Public Property Position() As Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Point)
            _Position = value
        End Set
    End Property

    ''' <summary>
    ''' After Redraw, PathGeo(0) is the innermost plain rectangle, each following entry lies further
    ''' out, and the last entry is the recessed outline; each geometry holds one figure.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property

    ''' <summary>
    ''' Entry i is the gap between layer i and layer i + 1. Redraw reads only the first NLayer - 1
    ''' entries, but both Offset functions add up every entry.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds every layer from scratch. For each layer the running offset widens the W by H
    ''' rectangle on all four sides, and then DistancesVal(i) is added for the next layer. With W =
    ''' 100, H = 50, NLayer = 3, {5, 8} and origin (0, 0), the layers span (0,0)-(100,50),
    ''' (-5,-5)-(105,55) and (-13,-13)-(113,63).
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)

        _width = W
        _height = H

        P1 = p1val
        P2 = p2val

        Dim distance = 0.0

        PathGeo.Clear()
        ' With NLayer of zero or less the body never runs, PathGeo stays empty and Position
        ' becomes (Ox, Oy). With NLayer = 1 the only layer is the recessed outline at offset zero.
        For i = 0 To NLayer - 1
            Dim geo As New PathGeometry
            Dim FigureLayer As PathFigure
            ' Each inner layer is a rectangle whose last point repeats its start, so the figure
            ' closes visually without setting IsClosed.
            If i < NLayer - 1 Then
                FigureLayer = New PathFigure()
                FigureLayer.StartPoint = New Point(Ox - distance, Oy - distance)
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy - distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy - distance), True))
                geo.Figures.Add(FigureLayer)
            Else
                ' Keeps a stub of length P1 at each end of every edge and sets the part between
                ' them P2 inward. With W = 100, H = 50, P1 = 10 and P2 = 3 at offset 0, the left
                ' edge runs (0,0), (0,10), (3,10), (3,40), (0,40), (0,50). The inner edges of
                ' neighbouring recesses touch once P2 reaches P1.
                FigureLayer = New PathFigure()
                FigureLayer.StartPoint = New Point(Ox - distance, Oy - distance)
                ' left
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy - distance + P1), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P2, Oy - distance + P1), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P2, Oy + H + distance - P1), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy + H + distance - P1), True))
                ' top
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P1, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P1, Oy + H + distance - P2), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P1, Oy + H + distance - P2), True))
                ' right
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P1, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy + H + distance - P1), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P2, Oy + H + distance - P1), True))
                ' bottom
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P2, Oy - distance + P1), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy - distance + P1), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy - distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P1, Oy - distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P1, Oy - distance + P2), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P1, Oy - distance + P2), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P1, Oy - distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy - distance), True))
                geo.Figures.Add(FigureLayer)
            End If
            PathGeo.Add(geo)
            ' A list shorter than NLayer - 1, or Nothing, raises no error here. The exception is
            ' swallowed, and the remaining layers keep the last offset reached.
            Try
                If i < NLayer - 1 Then distance += DistancesVal(i)
            Catch ex As Exception
            End Try
        Next
        ' The caller's list object itself is kept, so changing it later alters Distances and the
        ' Offset results without redrawing PathGeo.
        _Distances = DistancesVal
        ' distance holds only the offsets the outermost layer used, not DistancesVal(NLayer - 1).
        ' The notches point inward, so P2 does not move the position. With {5, 8, 2} and three
        ' layers the position is (Ox - 13, Oy - 13).
        _Position = New Point(Ox - distance, Oy - distance)
    End Sub

    ''' <summary>
    ''' Makes a copy with its own geometry by running Redraw again instead of sharing PathGeometry
    ''' objects. The distance list is copied element by element, and the origin is recovered from
    ''' Position. With {5, 8} and three layers, Position (-13, -13) plus 13 gives back the origin
    ''' (0, 0).
    ''' </summary>
    Public Function clone() As X020
        Dim KOpening As New X020
        KOpening.Width = Width
        KOpening.Height = Height
        KOpening.Position = Position
        KOpening.P1 = P1
        KOpening.P2 = P2
        KOpening.PathGeo.Clear()
        KOpening.Distances.Clear()
        Dim distance = 0.0
        For Each pDistance In Distances
            KOpening.Distances.Add(pDistance)
        Next
        ' PathGeo.Count - 1 is the number of offsets Redraw added, and Distances.Count limits the
        ' loop when the list was shorter. With an empty PathGeo the upper bound is -2 and nothing
        ' is summed.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            distance += Distances(i)
        Next
        ' The layer count is not stored, so it comes from PathGeo.Count. The new origin is
        ' Position moved back by the first NLayer - 1 distances, the ones Redraw summed.
        KOpening.Redraw(Width, Height, PathGeo.Count, KOpening.Distances, P1, P2, Position.X + distance, Position.Y + distance)
        Return KOpening
    End Function

    ' offset of the orgin position viewing position
    Function OffsetOriginPosition() As Size
        ' This sums every entry of Distances. It matches the offset Redraw ended with only when
        ' the list had at most NLayer - 1 entries.
        Dim distance = 0.0
        For Each pDistance In Distances
            distance += pDistance
        Next
        ' With {5, 8} the result is (13, 13), the amount by which Position lies before the origin
        ' passed to Redraw.
        Return New Size(distance, distance)
    End Function

    ' offset of the global internal size
    Function OffsetGlobalInternalSize() As Size
        Dim distance = 0.0
        For Each pDistance In Distances
            distance += pDistance
        Next
        ' The sum is doubled because each layer grows on both opposite sides. With W = 100, H = 50
        ' and {5, 8}, this adds (26, 26), giving an outermost outline of 126 by 76.
        Return New Size(distance * 2, distance * 2)
    End Function

#End Region


End Class
''' <summary>
''' Has the same members and layer handling as X020. Only the outline of the outermost layer
''' differs.
''' </summary>
<Serializable()> Public Class X021

    ''' <summary>
    ''' P1 is the edge length kept at each corner, measured at the mouth of each recess, and P2 is
    ''' both the recess depth and how far its floor reaches back under that edge.
    ''' </summary>
    Private _P1 As Double
    Public Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property

    Private _P2 As Double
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

    Public Property UseSeXSeY As Boolean = True

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Places the corner of the innermost rectangle at (0, 0).
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, 0, 0)
    End Sub

    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal Ox As Double, ByVal Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, Ox, Oy)
    End Sub

#Region "Basic Shape"
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' combined data elements
    Private _width As Double
    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            _width = value
        End Set
    End Property

    Private _height As Double
    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal value As Double)
            _height = value
        End Set
    End Property

    Private _Position As Point
    Public Property Position() As Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Point)
            _Position = value
        End Set
    End Property

    ''' <summary>
    ''' PathGeo(0) is the innermost rectangle and the last entry is the dovetailed outline.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first NLayer - 1 entries move layers outward, but both Offset functions add up all
    ''' of them.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property

    ''' <summary>
    ''' Clears PathGeo and adds one geometry per layer, growing each layer by the running offset
    ''' before DistancesVal(i) is added. NLayer of zero or less leaves PathGeo empty.
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)

        _width = W
        _height = H

        P1 = p1val
        P2 = p2val

        Dim distance = 0.0

        PathGeo.Clear()
        For i = 0 To NLayer - 1
            Dim geo As New PathGeometry
            Dim FigureLayer As PathFigure
            If i < NLayer - 1 Then
                FigureLayer = New PathFigure()
                FigureLayer.StartPoint = New Point(Ox - distance, Oy - distance)
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy - distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy - distance), True))
                geo.Figures.Add(FigureLayer)
            Else
                ' Each recess widens as it goes in, because the step inward also moves P2 back
                ' along the edge at 45 degrees. With W = 100, H = 50, P1 = 10 and P2 = 3 at offset
                ' 0, the left edge runs (0,0), (0,10), (3,7), (3,43), (0,40), (0,50), so the mouth
                ' is 30 long and the floor 36. Neighbouring floors touch once P2 reaches half of
                ' P1.
                FigureLayer = New PathFigure()
                FigureLayer.StartPoint = New Point(Ox - distance, Oy - distance)
                ' left
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy - distance + P1), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P2, Oy - distance + P1 - P2), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P2, Oy + H + distance - P1 + P2), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy + H + distance - P1), True))
                ' top
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P1, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P1 - P2, Oy + H + distance - P2), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P1 + P2, Oy + H + distance - P2), True))
                ' right
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P1, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy + H + distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy + H + distance - P1), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P2, Oy + H + distance - P1 + P2), True))
                ' bottom
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P2, Oy - distance + P1 - P2), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy - distance + P1), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance, Oy - distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P1, Oy - distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox + W + distance - P1 + P2, Oy - distance + P2), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P1 - P2, Oy - distance + P2), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance + P1, Oy - distance), True))
                FigureLayer.Segments.Add(New LineSegment(New Point(Ox - distance, Oy - distance), True))
                geo.Figures.Add(FigureLayer)
            End If
            PathGeo.Add(geo)
            ' A list shorter than NLayer - 1, or Nothing, is swallowed here, and the remaining
            ' layers keep the last offset.
            Try
                If i < NLayer - 1 Then distance += DistancesVal(i)
            Catch ex As Exception
            End Try
        Next
        ' The caller's list is kept as the same object and is not copied.
        _Distances = DistancesVal
        ' The position steps out by the distances the outermost layer used, not the last entry.
        ' The recesses point inward, so P2 does not move it.
        _Position = New Point(Ox - distance, Oy - distance)
    End Sub

    ''' <summary>
    ''' Copies the distance list and recovers the origin by adding back the offsets Redraw used,
    ''' then rebuilds the geometry through Redraw.
    ''' </summary>
    Public Function clone() As X021
        Dim KOpening As New X021
        KOpening.Width = Width
        KOpening.Height = Height
        KOpening.Position = Position
        KOpening.P1 = P1
        KOpening.P2 = P2
        KOpening.PathGeo.Clear()
        KOpening.Distances.Clear()
        Dim distance = 0.0
        For Each pDistance In Distances
            KOpening.Distances.Add(pDistance)
        Next
        ' Math.Min keeps the sum within both PathGeo.Count - 1 offsets and the entries that
        ' actually exist.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            distance += Distances(i)
        Next
        KOpening.Redraw(Width, Height, PathGeo.Count, KOpening.Distances, P1, P2, Position.X + distance, Position.Y + distance)
        Return KOpening
    End Function

    ' offset of the orgin position viewing position
    Function OffsetOriginPosition() As Size
        ' This sums every entry of Distances. It equals Redraw's final offset only when the list
        ' had at most NLayer - 1 entries.
        Dim distance = 0.0
        For Each pDistance In Distances
            distance += pDistance
        Next
        ' Gives the amount by which Position lies before the origin when every entry was used as
        ' an offset.
        Return New Size(distance, distance)
    End Function

    ' offset of the global internal size
    Function OffsetGlobalInternalSize() As Size
        Dim distance = 0.0
        For Each pDistance In Distances
            distance += pDistance
        Next
        ' The sum is doubled because the layers grow on both opposite sides, so {5, 8} adds 26 to
        ' each dimension.
        Return New Size(distance * 2, distance * 2)
    End Function

#End Region
End Class
