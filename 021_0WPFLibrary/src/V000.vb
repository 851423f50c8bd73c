' Keeps a drawing as a list of PathGeometry entries together with its size and position, and
' resizes, moves and copies it. It is built either from existing geometries, which are cloned, or
' from point lists, which become open polylines in a single geometry. Redraw first classifies the
' drawing with islineaOrtogonale. General drawings are scaled part by part, while a single
' vertical or horizontal segment, whose bounding width or height is zero, is rebuilt as a new
' segment of the requested length. Width and Height are read from the first entry and Position
' from the last one.
Imports System.Windows
Imports System.Windows.Media

Public Class V000

    ''' <summary>
    ''' Bounding width of entry 0. Case 0 of Redraw divides W by it, as it divides H by the height
    ''' below.
    ''' </summary>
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
    ''' <summary>
    ''' Top-left of the last entry's bounds. Scale moves every entry to this point.
    ''' </summary>
    Private _Position As Point
    Public Property Position() As Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Point)
            _Position = value
        End Set
    End Property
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
    ''' Neither constructor fills this list. clone copies its values.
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
    ''' Size right after construction. Redraw and Scale never change it.
    ''' </summary>
    Private _InitialWidth As Double
    Public Property InitialWidth() As Double
        Get
            Return _InitialWidth
        End Get
        Set(ByVal value As Double)
            _InitialWidth = value
        End Set
    End Property
    Private _InitialHeight As Double
    Public Property InitialHeight() As Double
        Get
            Return _InitialHeight
        End Get
        Set(ByVal value As Double)
            _InitialHeight = value
        End Set
    End Property
    ''' <summary>
    ''' Cuttable starts True and the other three flags start False. This class only copies them in
    ''' clone.
    ''' </summary>
    Private _WithParameters As Boolean = False
    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property
    Private _Cuttable As Boolean = True
    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property
    Private _LargeVG As Boolean = False
    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property
    Private _UseSeXSeY As Boolean = False
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property
    Dim volte As Integer = 0

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Clones each entry so that later transforms don't change the caller's geometries. An empty
    ''' list throws at _PathGeo(0).
    ''' </summary>
    Public Sub New(ByVal ListOfPgeo As List(Of PathGeometry))
        For Each s As PathGeometry In ListOfPgeo
            PathGeo.Add(s.Clone)
        Next
        ' Size comes from the first entry and position from the last, which are different entries
        ' when the list holds more than one.
        _width = _PathGeo(0).Bounds.Width
        _height = _PathGeo(0).Bounds.Height
        _InitialWidth = _width
        _InitialHeight = _height
        _Position = _PathGeo(_PathGeo.Count - 1).Bounds.TopLeft
    End Sub
    ''' <summary>
    ''' Each inner list becomes one open figure: its first point is the start, and every later point
    ''' adds a stroked line segment. A list of n points gives n-1 segments, and a one-point list
    ''' gives a figure with none. An empty inner list throws at s(0). All figures share one
    ''' geometry, so PathGeo ends with a single entry.
    ''' </summary>
    Public Sub New(ByVal ListsOfPoint As List(Of List(Of Point)))
        Dim PathGeoX As New PathGeometry
        For Each s As List(Of Point) In ListsOfPoint
            Dim FiguraX As New PathFigure
            FiguraX.IsClosed = False
            FiguraX.StartPoint = New Point(s(0).X, s(0).Y)
            For i As Integer = 1 To s.Count - 1
                Dim MySegment As New LineSegment(New Point(s(i).X, s(i).Y), True)
                FiguraX.Segments.Add(MySegment)
            Next
            PathGeoX.Figures.Add(FiguraX)
        Next
        _PathGeo.Add(PathGeoX.Clone)
        _width = _PathGeo(0).Bounds.Width
        _height = _PathGeo(0).Bounds.Height
        _InitialWidth = _width
        _InitialHeight = _height
        _Position = _PathGeo(_PathGeo.Count - 1).Bounds.TopLeft
    End Sub
    ''' <summary>
    ''' Ox and Oy both -1 keep the drawing centred where it is; any other pair places it at that
    ''' origin. In case 0, a given Scala replaces the W/_width and H/_height factors. Cases 1 and 2
    ''' ignore Scala: case 1 uses only H, and case 2 uses only W.
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, Optional ByVal Ox As Double = -1, Optional ByVal Oy As Double = -1, Optional ByVal Scala As ScaleTransform = Nothing)
        Dim mytipolinea As Integer = islineaOrtogonale()
        Select Case mytipolinea
            Case 0
                ' Bounds of the last entry before scaling. In the origin branch, every part keeps
                ' its offset from this rectangle's top-left, scaled by the same factors.
                Dim BoundDisegno As Rect = PathGeo(PathGeo.Count - 1).Bounds
                Dim st As New ScaleTransform
                If Scala Is Nothing Then
                    st = New ScaleTransform(W / _width, H / _height)
                Else
                    st = Scala
                End If
                For i As Integer = 0 To PathGeo.Count - 1
                    Dim BoundDisegnoParte As Rect = PathGeo(i).Bounds
                    PathGeo(i).Transform = st
                    PathGeo(i) = TrasformGeo.TrasformPathGeometry(PathGeo(i), Nothing)
                    ' Without an origin, each part is scaled and moved so that its centre stays
                    ' put. A part with left 10 and width 20 that grows to width 40 gets left 10 -
                    ' (40 - 20) / 2 = 0, keeping its centre at 20. Each part is centred on its own
                    ' old centre, so the gaps between parts change with the scale.
                    If Ox = -1 And Oy = -1 Then
                        PathGeo(i) = TrasformGeo.MoveToXY(PathGeo(i), BoundDisegnoParte.Left - (PathGeo(i).Bounds.Width - BoundDisegnoParte.Width) / 2, BoundDisegnoParte.Top - (PathGeo(i).Bounds.Height - BoundDisegnoParte.Height) / 2)
                    Else
                        ' A part at left 15, with the last entry's old left at 10, ScaleX 2 and Ox
                        ' 100, lands at left 100 + 5 * 2 = 110. The last entry itself lands
                        ' exactly at (Ox, Oy).
                        PathGeo(i) = TrasformGeo.MoveToXY(PathGeo(i), (BoundDisegnoParte.Left - BoundDisegno.Left) * st.ScaleX + Ox, (BoundDisegnoParte.Top - BoundDisegno.Top) * st.ScaleY + Oy)
                    End If
                Next
                _Position = PathGeo(PathGeo.Count - 1).Bounds.TopLeft
                _width = PathGeo(0).Bounds.Width
                _height = PathGeo(0).Bounds.Height
            ' A single vertical segment has zero bounding width, so W/_width would be infinite or
            ' NaN. The segment is rebuilt instead, keeping its X and its direction.
            Case 1
                If Ox = -1 And Oy = -1 Then
                    ' Without an origin, the new segment has length H and keeps the old midpoint.
                    ' A segment from y 0 to y 10 redrawn with H 4 gives sp 10 and runs from 3 to
                    ' 7.
                    Dim sp As Double = Math.Abs(PathGeo(0).Figures(0).StartPoint.Y - CType(PathGeo(0).Figures(0).Segments(0), LineSegment).Point.Y)
                    Dim pi1 As Point = PathGeo(0).Figures(0).StartPoint
                    Dim pi2 As Point = CType(PathGeo(0).Figures(0).Segments(0), LineSegment).Point
                    ' The old geometry is dropped and replaced by a new geometry holding one new
                    ' open figure, so nothing else from the old figure is carried over.
                    PathGeo.Clear()
                    Dim PathGeoX As New PathGeometry
                    Dim figuraY As New PathFigure
                    If pi1.Y > pi2.Y Then
                        figuraY.StartPoint = New Point(pi1.X, pi1.Y - (sp - H) / 2)
                        figuraY.Segments.Add(New LineSegment(New Point(pi1.X, pi1.Y - (sp - H) / 2 - H), True))
                    Else
                        figuraY.StartPoint = New Point(pi1.X, pi1.Y + (sp - H) / 2)
                        figuraY.Segments.Add(New LineSegment(New Point(pi1.X, pi1.Y + (sp - H) / 2 + H), True))
                    End If
                    PathGeoX.Figures.Add(figuraY)
                    PathGeo.Add(PathGeoX)

                Else
                    ' With an origin, the segment starts at (Ox, Oy) and runs H towards larger Y.
                    ' If the original ran the other way, it starts at Oy + H and ends at Oy, so
                    ' the direction is kept.
                    Dim pi1 As Point = PathGeo(0).Figures(0).StartPoint
                    Dim pi2 As Point = CType(PathGeo(0).Figures(0).Segments(0), LineSegment).Point
                    PathGeo.Clear()
                    Dim PathGeoX As New PathGeometry
                    Dim figuraY As New PathFigure
                    If pi1.Y > pi2.Y Then
                        figuraY.StartPoint = New Point(Ox, Oy + H)
                        figuraY.Segments.Add(New LineSegment(New Point(Ox, Oy), True))
                    Else
                        figuraY.StartPoint = New Point(Ox, Oy)
                        figuraY.Segments.Add(New LineSegment(New Point(Ox, Oy + H), True))
                    End If
                    PathGeoX.Figures.Add(figuraY)
                    PathGeo.Add(PathGeoX)

                End If
                ' Size and position are re-read from the rebuilt segment, so the bounding width
                ' becomes 0 and the height becomes the new length.
                _Position = PathGeo(PathGeo.Count - 1).Bounds.TopLeft
                _width = PathGeo(0).Bounds.Width
                _height = PathGeo(0).Bounds.Height
            ' Same as case 1 for a single horizontal segment, with X and W taking the roles of Y
            ' and H. H is ignored, and the segment keeps its Y and its direction.
            Case 2
                If Ox = -1 And Oy = -1 Then
                    Dim sp As Double = Math.Abs(PathGeo(0).Figures(0).StartPoint.X - CType(PathGeo(0).Figures(0).Segments(0), LineSegment).Point.X)
                    Dim pi1 As Point = PathGeo(0).Figures(0).StartPoint
                    Dim pi2 As Point = CType(PathGeo(0).Figures(0).Segments(0), LineSegment).Point
                    PathGeo.Clear()
                    Dim PathGeoX As New PathGeometry
                    Dim figuraY As New PathFigure
                    If pi1.X > pi2.X Then
                        figuraY.StartPoint = New Point(pi1.X - (sp - W) / 2, pi1.Y)
                        figuraY.Segments.Add(New LineSegment(New Point(pi1.X - (sp - W) / 2 - W, pi1.Y), True))
                    Else
                        figuraY.StartPoint = New Point(pi1.X + (sp - W) / 2, pi1.Y)
                        figuraY.Segments.Add(New LineSegment(New Point(pi1.X + (sp - W) / 2 + W, pi1.Y), True))
                    End If
                    PathGeoX.Figures.Add(figuraY)
                    PathGeo.Add(PathGeoX)

                Else
                    Dim pi1 As Point = PathGeo(0).Figures(0).StartPoint
                    Dim pi2 As Point = CType(PathGeo(0).Figures(0).Segments(0), LineSegment).Point
                    PathGeo.Clear()
                    Dim PathGeoX As New PathGeometry
                    Dim figuraY As New PathFigure
                    If pi1.X > pi2.X Then
                        figuraY.StartPoint = New Point(Ox + W, Oy)
                        figuraY.Segments.Add(New LineSegment(New Point(Ox, Oy), True))
                    Else
                        figuraY.StartPoint = New Point(Ox, Oy)
                        figuraY.Segments.Add(New LineSegment(New Point(Ox + W, Oy), True))
                    End If
                    PathGeoX.Figures.Add(figuraY)
                    PathGeo.Add(PathGeoX)

                End If
                _Position = PathGeo(PathGeo.Count - 1).Bounds.TopLeft
                _width = PathGeo(0).Bounds.Width
                _height = PathGeo(0).Bounds.Height
        End Select
    End Sub
    ''' <summary>
    ''' Applies the transform to every entry and then moves each one to Position, so every entry
    ''' ends with the same top-left. Size is then read from entry 0, and Position itself is not
    ''' updated.
    ''' </summary>
    Public Sub Scale(ByVal st As ScaleTransform)
        For k As Integer = 0 To PathGeo.Count - 1
            PathGeo(k).Transform = st
            PathGeo(k) = TrasformGeo.TrasformPathGeometry(PathGeo(k), Nothing)
            PathGeo(k) = TrasformGeo.MoveToXY(PathGeo(k), Me.Position.X, Me.Position.Y)
        Next
        _width = PathGeo(0).Bounds.Width
        _height = PathGeo(0).Bounds.Height
    End Sub
    ''' <summary>
    ''' Copies every property and clones each geometry. With redraw True, the copy is redrawn at its
    ''' own Width and Height with no origin. In case 0 this is a scale of 1 by 1 followed by
    ''' centring. In cases 1 and 2 the segment is rebuilt at its own length around its own midpoint.
    ''' </summary>
    Public Function clone(Optional ByVal redraw As Boolean = False) As V000
        Dim T As New V000
        T.Width = Me.Width
        T.Height = Me.Height
        T.Position = Me.Position
        T.InitialWidth = Me.InitialWidth
        T.InitialHeight = Me.InitialHeight
        T.WithParameters = Me.WithParameters
        T.Cuttable = Me.Cuttable
        T.LargeVG = Me.LargeVG
        T.UseSeXSeY = Me.UseSeXSeY
        T.PathGeo.Clear()
        T.Distances.Clear()
        Dim DistanzaComplessiva As Double
        For Each s As Double In Me.Distances
            T.Distances.Add(s)
        Next
        For Each s As Double In Me.Distances
            DistanzaComplessiva += s
        Next
        For Each s As PathGeometry In Me.PathGeo
            T.PathGeo.Add(s.Clone)
        Next
        If redraw Then
            T.Redraw(Me.Width, Me.Height, -1, -1, Nothing)
        End If
        Return T
    End Function
    ''' <summary>
    ''' Returns 1 for a single vertical segment, 2 for a single horizontal one, and 0 for anything
    ''' else. Coordinates are rounded to 4 decimals, so smaller differences count as equal, and a
    ''' zero-length segment returns 1. A figure with no segments returns -1, which Redraw leaves
    ''' as it is; otherwise the first segment must be a LineSegment.
    ''' </summary>
    Private Function islineaOrtogonale() As Integer
        ' An empty PathGeo passes this first test and throws at PathGeo(0). An entry with no
        ' figures throws at Figures(0).
        If PathGeo.Count > 1 Then
            Return 0
        ElseIf PathGeo(0).Figures.Count > 1 Then
            Return 0
        ElseIf PathGeo(0).Figures(0).Segments.Count > 1 Then
            Return 0
        ElseIf PathGeo(0).Figures(0).Segments.Count = 0 Then
            Return -1
        ElseIf Math.Round(PathGeo(0).Figures(0).StartPoint.X, 4) <> Math.Round(CType(PathGeo(0).Figures(0).Segments(0), LineSegment).Point.X, 4) And Math.Round(PathGeo(0).Figures(0).StartPoint.Y, 4) <> Math.Round(CType(PathGeo(0).Figures(0).Segments(0), LineSegment).Point.Y, 4) Then
            Return 0
        ElseIf Math.Round(PathGeo(0).Figures(0).StartPoint.X, 4) = Math.Round(CType(PathGeo(0).Figures(0).Segments(0), LineSegment).Point.X, 4) Then
            Return 1
        Else
            Return 2
        End If
    End Function
End Class
