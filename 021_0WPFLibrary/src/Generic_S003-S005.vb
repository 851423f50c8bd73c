' Three serializable shape classes each build a stack of closed WPF PathGeometry outlines: S003 a
' triangle, S004 a four-corner diamond, and S005 a five-corner figure placed through
' EllipsPointAt. In each class, Redraw draws the base outline at the origin (Ox, Oy) from W and H
' and keeps its corner points. It then builds every further layer from GetParallelPoint applied to
' those base corners, with the running sum of the earlier Distances entries, and finally sets
' Position. Width, Height, PathGeo, Distances and Position are the shared state that Redraw
' rewrites. clone copies sizes and distances, then calls Redraw again at Position plus
' OffsetOriginPosition, so it needs at least one drawn layer.
Imports System.Windows
Imports System.Windows.Media

<Serializable>
Public Class S003

    Private _width As Double
    Private _height As Double
    Private _Position As Point
    ''' <summary>
    ''' One PathGeometry per layer, in layer order; Redraw clears and refills it, so callers holding
    ''' this list see it change.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' Per-layer distances; after Redraw this is the very list passed in, not a copy.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Public Property WithParameters As Boolean = False
    Public Property Cuttable As Boolean = True
    Public Property LargeVG As Boolean = False
    Public Property UseSeXSeY As Boolean = True 'la finto uasoLarge ha distanze negative e uso XY finto V G1


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Both constructors draw immediately; the parameterless one leaves PathGeo empty, so the
    ''' offset functions and clone cannot be used until Redraw runs.
    ''' </summary>
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double))
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances)
    End Sub

    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), Ox As Double, Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, Ox, Oy)
    End Sub

    '___________________________________________________________________________________________________________
#Region "Property"

    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal Value As Double)
            _width = Value
        End Set
    End Property


    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal Value As Double)
            _height = Value
        End Set
    End Property


    Public Property Position() As Point
        Get
            Return _Position
        End Get
        Set(ByVal Value As Point)
            _Position = Value
        End Set
    End Property

    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal Value As List(Of PathGeometry))
            _PathGeo = Value
        End Set
    End Property

    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal Value As List(Of Double))
            _Distances = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Draws NLayer triangles and returns nothing; with NLayer of zero or less the loop is skipped,
    ''' PathGeo stays empty and Position becomes (Ox, Oy).
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), Optional Ox As Double = 0, Optional Oy As Double = 0)
        _width = W
        _height = H

        Dim ZD As Double = 0                  'valore da aggiungere alle distanze da origine(della singola figura PATH) la progressiva della Distanza 
        Dim PiList As New List(Of System.Windows.Point) 'points per i punti della singola figura PATH
        PathGeo.Clear()
        ' Filled only while drawing layer 0, so every later layer is derived from the base
        ' corners, not from the layer before it.
        Dim Ogni8Points As New List(Of System.Windows.Point)

        For I = 0 To NLayer - 1
            If I = 0 Then
                Dim MyPathFigure As New PathFigure
                'add a point for strating
                MyPathFigure.StartPoint = New Point(Ox, Oy)
                ' For W=10, H=6 at origin (0,0), the base corners are (0,0), (5,6) and (10,0);
                ' with positive H the apex lies below the start in WPF coordinates.
                Ogni8Points.Add(New Point(Ox, Oy))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(New Point(Ox + W / 2, Oy + H), True))
                Ogni8Points.Add(New Point(Ox + W / 2, Oy + H))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(New Point(Ox + W, Oy - ZD), True))
                Ogni8Points.Add(New Point(Ox + W, Oy - ZD))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(New Point(Ox, Oy), True))
                Dim MyFigure As New PathGeometry
                MyFigure.Figures.Add(MyPathFigure)
                'add the shape to the geometry
                PathGeo.Add(MyFigure)
            Else
                PiList.Clear()
                ' One point per triangle corner; J is the corner index into Ogni8Points and ZD is
                ' this layer's accumulated distance.
                For J = 0 To 2
                    PiList.Add(GetParallelPoint(Ogni8Points, J, ZD, True))
                Next
                Dim MyPathFigure As New PathFigure
                'add a point for strating
                MyPathFigure.StartPoint = PiList(0)
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(1), True))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(2), True))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(0), True))
                Dim MyFigure As New PathGeometry
                MyFigure.Figures.Add(MyPathFigure)
                'add the shape to the geometry
                PathGeo.Add(MyFigure)
            End If
            ' If DistancesVal is shorter than NLayer, or is Nothing, the lookup throws and the
            ' exception is swallowed, so ZD simply stops growing.
            Try
                ZD += DistancesVal(I)
            Catch ex As Exception

            End Try
        Next
        ' Position depends on which layers exist. With more than one layer it is the first corner
        ' of the last layer drawn. With a single layer PiList is still empty, so it falls back to
        ' the origin.
        _Distances = DistancesVal

        If PiList.Count > 0 Then
            _Position = New Point(PiList(0).X, PiList(0).Y)
        Else
            _Position = New Point(Ox, Oy)
        End If
    End Sub

    ''' <summary>
    ''' Only Width, Height, Position, LargeVG and the distance values are carried over;
    ''' WithParameters, Cuttable and UseSeXSeY keep their defaults in the copy.
    ''' </summary>
    Public Function clone() As S003
        Dim _clone As New S003
        _clone.Width = Width
        _clone.Height = Height
        ' Overwritten when Redraw below recomputes Position.
        _clone.Position = Position
        _clone.LargeVG = LargeVG
        _clone.PathGeo.Clear()
        _clone.Distances.Clear()
        Dim SumDistance As Double
        ' Copies values into the clone's own list, so later edits to one object's Distances do not
        ' reach the other.
        For Each myd In Distances
            _clone.Distances.Add(myd)
        Next
        For Each d In Distances
            SumDistance += d
        Next
        ' Redraws with the same layer count. The origin is rebuilt from Position plus the
        ' first-to-last layer offset. For one layer at (0,0), Position is (0,0) and the offset is
        ' (0,0), so the copy lands on the original origin. Throws if PathGeo is empty, because
        ' OffsetOriginPosition reads PathGeo(0).
        _clone.Redraw(Width, Height, PathGeo.Count, _clone.Distances, Position.X + OffsetOriginPosition.Width, Position.Y + OffsetOriginPosition.Height)
        Return _clone
    End Function


    ''' <summary>
    ''' Absolute difference in bounding-box size between the base and the last layer; with one layer
    ''' both indexes hit PathGeo(0), giving (0,0).
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Dim SXSY As New Size
        SXSY.Width = Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width)
        SXSY.Height = Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height)
        Return SXSY
    End Function


    ''' <summary>
    ''' Absolute difference between the bounding-box top-left corners of the base and the last
    ''' layer; clone adds this to Position to recover the base origin.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        Dim SXSY As New Size
        SXSY.Width = Math.Abs(PathGeo(0).Bounds.TopLeft.X - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.X)
        SXSY.Height = Math.Abs(PathGeo(0).Bounds.TopLeft.Y - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.Y)
        Return SXSY
    End Function
End Class


<Serializable>
Public Class S004

    Private _width As Double
    Private _height As Double
    Private _Position As Point
    Private _PathGeo As New List(Of PathGeometry)
    Private _Distances As New List(Of Double)
    Public Property WithParameters As Boolean = False
    Public Property Cuttable As Boolean = True
    Public Property LargeVG As Boolean = False
    Public Property UseSeXSeY As Boolean = True 'la finto uasoLarge ha distanze negative e uso XY finto V G1


    Public Sub New()

    End Sub

    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double))
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances)
    End Sub

    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), Ox As Double, Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, Ox, Oy)
    End Sub

    '___________________________________________________________________________________________________________
#Region "Property"

    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal Value As Double)
            _width = Value
        End Set
    End Property


    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal Value As Double)
            _height = Value
        End Set
    End Property


    Public Property Position() As Point
        Get
            Return _Position
        End Get
        Set(ByVal Value As Point)
            _Position = Value
        End Set
    End Property

    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal Value As List(Of PathGeometry))
            _PathGeo = Value
        End Set
    End Property

    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal Value As List(Of Double))
            _Distances = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The diamond runs from (Ox,Oy) through (Ox+W/2, Oy+H/2), (Ox+W, Oy) and (Ox+W/2, Oy-H/2) back
    ''' to the start. For W=10, H=6 at (0,0), the corners are (0,0), (5,3), (10,0) and (5,-3).
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), Optional Ox As Double = 0, Optional Oy As Double = 0)
        _width = W
        _height = H

        Dim ZD As Double = 0                  'valore da aggiungere alle distanze da origine(della singola figura PATH) la progressiva della Distanza 
        Dim PiList As New List(Of System.Windows.Point) 'points per i punti della singola figura PATH
        PathGeo.Clear()
        Dim Ogni8Points As New List(Of System.Windows.Point)

        ' ZD, the base corners and the swallowed index error behave as in S003.
        For I = 0 To NLayer - 1
            If I = 0 Then
                Dim MyPathFigure As New PathFigure
                'add a point for strating
                MyPathFigure.StartPoint = New Point(Ox, Oy)
                Ogni8Points.Add(New Point(Ox, Oy))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(New Point(Ox + W / 2, Oy + H / 2), True))
                Ogni8Points.Add(New Point(Ox + W / 2, Oy + H / 2))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(New Point(Ox + W, Oy), True))
                Ogni8Points.Add(New Point(Ox + W, Oy))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(New Point(Ox + W / 2, Oy - H / 2), True))
                Ogni8Points.Add(New Point(Ox + W / 2, Oy - H / 2))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(New Point(Ox, Oy), True))
                Dim MyFigure As New PathGeometry
                MyFigure.Figures.Add(MyPathFigure)
                'add the shape to the geometry
                PathGeo.Add(MyFigure)
            Else
                PiList.Clear()
                ' Four corners per later layer, in the same order as the base corners, so the
                ' closing segment returns to PiList(0).
                For J = 0 To 3
                    PiList.Add(GetParallelPoint(Ogni8Points, J, ZD, True))
                Next
                Dim MyPathFigure As New PathFigure
                'add a point for strating
                MyPathFigure.StartPoint = PiList(0)
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(1), True))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(2), True))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(3), True))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(0), True))
                Dim MyFigure As New PathGeometry
                MyFigure.Figures.Add(MyPathFigure)
                'add the shape to the geometry
                PathGeo.Add(MyFigure)
            End If
            Try
                ZD += DistancesVal(I)
            Catch ex As Exception

            End Try
        Next
        _Distances = DistancesVal

        ' For later layers, X comes from corner 0 and Y from corner 3, which is the upper corner
        ' in the base shape. With a single layer, the bounds top-left is used instead. For W=10,
        ' H=6 at (0,0), that gives (0,-3). When no layer exists, Position falls back to the
        ' origin.
        If PiList.Count > 0 Then
            _Position = New Point(PiList(0).X, PiList(3).Y)
        ElseIf PathGeo.Count > 0 Then
            _Position = PathGeo(0).Bounds.TopLeft
        Else
            _Position = New Point(Ox, Oy)
        End If
    End Sub

    ''' <summary>
    ''' Copies the same members as S003.clone; Position is again replaced by Redraw.
    ''' </summary>
    Public Function clone() As S004
        Dim _clone As New S004
        _clone.Width = Width
        _clone.Height = Height
        _clone.Position = Position
        _clone.LargeVG = LargeVG
        _clone.PathGeo.Clear()
        _clone.Distances.Clear()
        For Each myd In Distances
            _clone.Distances.Add(myd)
        Next
        ' The origin passed is Position plus OffsetOriginPosition. Single layer example: Position
        ' (0,-3) plus offset (0,3) gives (0,0), the original origin.
        _clone.Redraw(Width, Height, PathGeo.Count, _clone.Distances, Position.X + OffsetOriginPosition.Width, Position.Y + OffsetOriginPosition.Height)
        Return _clone
    End Function


    ''' <summary>
    ''' Size difference between the base and the last layer, as in S003; zero for a single layer.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Dim SXSY As New Size
        SXSY.Width = Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width)
        SXSY.Height = Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height)
        Return SXSY
    End Function

    ''' <summary>
    ''' Adds to the top-left difference between the first and last layers the offset of the base
    ''' start point from its own bounds top-left. This offset lets clone turn a top-left Position
    ''' back into a start point.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        Dim SXSY As New Size
        ' Runs before pathsettings is read to build the settings file path; a new PartialSetting
        ' is created on every call.
        CreaPathSettings()
        Dim SettingsFileName As String = pathsettings & "\settings\settings.xml"
        Dim PS As New PartialSetting(SettingsFileName)
        ' Format turns each offset into text, and VB converts it back to Double when the Point is
        ' built, rounding it. X uses three decimals; Y uses the format string held by
        ' PartialSetting. For the W=10, H=6 diamond at (0,0), the result is (0,3).
        Dim sp As New Point((Format((PathGeo(0)).Figures(0).StartPoint.X - PathGeo(0).Bounds.TopLeft.X, "0.000")), (Format((PathGeo(0)).Figures(0).StartPoint.Y - PathGeo(0).Bounds.TopLeft.Y, PS.FormatString)))
        ' With one layer the absolute term is zero, so the result equals sp alone.
        SXSY.Width = sp.X + Math.Abs(PathGeo(0).Bounds.TopLeft.X - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.X)
        SXSY.Height = sp.Y + Math.Abs(PathGeo(0).Bounds.TopLeft.Y - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.Y)
        Return SXSY
    End Function


End Class

<Serializable>
Public Class S005

    Private _width As Double
    Private _height As Double
    Private _Position As Point
    Private _PathGeo As New List(Of PathGeometry)
    Private _Distances As New List(Of Double)
    Public Property WithParameters As Boolean = False
    Public Property Cuttable As Boolean = True
    Public Property LargeVG As Boolean = False
    Public Property UseSeXSeY As Boolean = True 'la finto uasoLarge ha distanze negative e uso XY finto V G1


    Public Sub New()

    End Sub

    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double))
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances)
    End Sub

    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), Ox As Double, Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, Ox, Oy)
    End Sub

    '___________________________________________________________________________________________________________
#Region "Property"

    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal Value As Double)
            _width = Value
        End Set
    End Property


    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal Value As Double)
            _height = Value
        End Set
    End Property


    Public Property Position() As Point
        Get
            Return _Position
        End Get
        Set(ByVal Value As Point)
            _Position = Value
        End Set
    End Property

    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal Value As List(Of PathGeometry))
            _PathGeo = Value
        End Set
    End Property

    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal Value As List(Of Double))
            _Distances = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Builds the base outline from five EllipsPointAt results, rescales it to W by H, and
    ''' re-anchors its start at (Ox, Oy). Later layers use five GetParallelPoint corners. ZD and the
    ''' swallowed index error behave as in S003.
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), Optional Ox As Double = 0, Optional Oy As Double = 0)
        _width = W
        _height = H

        Dim ZD As Double = 0                  'valore da aggiungere alle distanze da origine(della singola figura PATH) la progressiva della Distanza 
        Dim PiList As New List(Of System.Windows.Point) 'points per i punti della singola figura PATH
        PathGeo.Clear()
        Dim Ogni8Points As New List(Of System.Windows.Point)

        For I = 0 To NLayer - 1
            If I = 0 Then
                Dim MyPathFigure As New PathFigure
                ' The point for 162 becomes the start; dx and dy move every following point by the
                ' amount that places this one exactly on (Ox, Oy).
                Dim p As Point = EllipsPointAt(W, H, 162)
                Dim dx, dy As Double
                dx = Ox - p.X
                dy = Oy - p.Y

                'add a point for strating
                MyPathFigure.StartPoint = New Point(Ox, Oy)
                'add the linesegment
                p = EllipsPointAt(W, H, 90)
                ' The other four points use the values 90, 18, 306 and 234, each shifted by the
                ' same dx and dy, so the corner order is fixed by these calls.
                MyPathFigure.Segments.Add(New LineSegment(New Point(p.X + dx, p.Y + dy), True))
                p = EllipsPointAt(W, H, 18)
                MyPathFigure.Segments.Add(New LineSegment(New Point(p.X + dx, p.Y + dy), True))
                p = EllipsPointAt(W, H, 306)
                MyPathFigure.Segments.Add(New LineSegment(New Point(p.X + dx, p.Y + dy), True))
                p = EllipsPointAt(W, H, 234)
                MyPathFigure.Segments.Add(New LineSegment(New Point(p.X + dx, p.Y + dy), True))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(New Point(Ox, Oy), True))
                Dim MyPath As New PathGeometry
                MyPath.Figures.Add(MyPathFigure)
                ' Each ratio is the requested size over the current bounds, so after scaling the
                ' bounds measure W by H. A zero bounds width or height makes the ratio infinite.
                Dim SclTr As ScaleTransform = New ScaleTransform(W / MyPath.Bounds.Width, H / MyPath.Bounds.Height)
                MyPath = TrasformPathGeometry(MyPath, SclTr)
                ' ScaleTransform without a centre scales about (0,0), which moves the start point.
                ' The offsets passed are exactly what brings the start point back to (Ox, Oy).
                MyPath = AddValToPoint(MyPath, Ox - MyPath.Figures(0).StartPoint.X, Oy - MyPath.Figures(0).StartPoint.Y)
                ' The base corners are read back from the scaled path, not from the unscaled
                ' points: the start point plus every segment end except the last. The last segment
                ' only returns to the start.
                Ogni8Points.Clear()
                Ogni8Points.Add(MyPath.Figures(0).StartPoint)
                For J As Integer = 0 To MyPath.Figures(0).Segments.Count - 2
                    Ogni8Points.Add(CType(MyPath.Figures(0).Segments.Item(J), LineSegment).Point)
                Next
                'add the shape to the geometry
                PathGeo.Add(MyPath)

            Else
                PiList.Clear()
                ' Five corners per later layer, indexed in the same order as the base corners
                ' collected above.
                For J = 0 To 4
                    PiList.Add(GetParallelPoint(Ogni8Points, J, ZD, True))
                Next
                Dim MyPathFigure As New PathFigure
                'add a point for strating
                MyPathFigure.StartPoint = PiList(0)
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(1), True))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(2), True))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(3), True))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(4), True))
                'add the linesegment
                MyPathFigure.Segments.Add(New LineSegment(PiList(0), True))
                Dim MyFigure As New PathGeometry
                MyFigure.Figures.Add(MyPathFigure)
                'add the shape to the geometry
                PathGeo.Add(MyFigure)
            End If
            Try
                ZD += DistancesVal(I)
            Catch ex As Exception

            End Try
        Next
        _Distances = DistancesVal

        ' For later layers, X comes from corner 0 and Y from corner 4, the fifth base corner. With
        ' a single layer, Position is the bounds top-left of the base outline, and with none it is
        ' the origin.
        If PiList.Count > 0 Then
            _Position = New Point(PiList(0).X, PiList(4).Y)
        ElseIf PathGeo.Count > 0 Then
            _Position = PathGeo(0).Bounds.TopLeft
        Else
            _Position = New Point(Ox, Oy)
        End If
    End Sub

    ''' <summary>
    ''' Copies the same members as the other clones; Position is again replaced by Redraw.
    ''' </summary>
    Public Function clone() As S005
        Dim _clone As New S005
        _clone.Width = Width
        _clone.Height = Height
        _clone.Position = Position
        _clone.LargeVG = LargeVG
        _clone.PathGeo.Clear()
        _clone.Distances.Clear()
        For Each myd In Distances
            _clone.Distances.Add(myd)
        Next
        ' Same origin rule as S004: Position plus OffsetOriginPosition. This needs at least one
        ' layer.
        _clone.Redraw(Width, Height, PathGeo.Count, _clone.Distances, Position.X + OffsetOriginPosition.Width, Position.Y + OffsetOriginPosition.Height)
        Return _clone
    End Function


    ''' <summary>
    ''' Size difference between the base and the last layer; zero when only one layer exists.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Dim SXSY As New Size
        SXSY.Width = Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width)
        SXSY.Height = Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height)
        Return SXSY
    End Function

    ''' <summary>
    ''' Same computation as S004.OffsetOriginPosition, applied to the five-corner base outline.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        Dim SXSY As New Size
        CreaPathSettings()
        ' The settings file path is built from pathsettings only after CreaPathSettings has been
        ' called.
        Dim SettingsFileName As String = pathsettings & "\settings\settings.xml"
        Dim PS As New PartialSetting(SettingsFileName)
        ' The start-to-top-left offset of the base outline is rounded through Format and converted
        ' back to Double: three decimals for X, the PartialSetting format string for Y.
        Dim sp As New Point((Format((PathGeo(0)).Figures(0).StartPoint.X - PathGeo(0).Bounds.TopLeft.X, "0.000")), (Format((PathGeo(0)).Figures(0).StartPoint.Y - PathGeo(0).Bounds.TopLeft.Y, PS.FormatString)))
        SXSY.Width = sp.X + Math.Abs(PathGeo(0).Bounds.TopLeft.X - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.X)
        SXSY.Height = sp.Y + Math.Abs(PathGeo(0).Bounds.TopLeft.Y - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.Y)
        Return SXSY
    End Function
End Class
