' Builds nested closed outlines, one PathGeometry per layer, each a W by H rectangle grown by the
' accumulated layer distances. When C4 is set, the lower end of each outline's left side comes
' from a profile that C4 supplies. Redraw does the work: it draws every layer from a common
' corner, then shifts each one to share the innermost layer's centre, offset by Ox and Oy. It
' records the outermost offset in Position. The two sized constructors and clone end in Redraw,
' and C4 must be assigned before that call because Redraw reads C4 for every layer.
Imports System.Windows
Imports System.Windows.Media

<Serializable()>
Public Class P014
    Private _width As Double
    Private _height As Double
    Private _Position As Point
    ''' <summary>
    ''' One geometry per layer; index 0 is drawn with no offset and is the reference for centering,
    ''' so code reading PathGeo(0) expects at least one entry.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' Per-layer offsets as last passed to Redraw; entry i widens every later layer on each side.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Private _C1 As C999
    Private _C2 As C999
    Private _C3 As C999
    Private _C4 As C999

    Private _WithParameters As Boolean = True
    Private _Cuttable As Boolean = True
    Private _LargeVG As Boolean = False
    ''' <summary>
    ''' Redraw sets this from C4's Sporgenza, so a later Redraw overwrites any value assigned here.
    ''' </summary>
    Private _UseSeXSeY As Boolean = False

    Public Property C1 As C999
        Set(value As C999)
            _C1 = value
        End Set
        Get
            Return _C1
        End Get
    End Property
    Public Property C2 As C999
        Set(value As C999)
            _C2 = value
        End Set
        Get
            Return _C2
        End Get
    End Property
    Public Property C3 As C999
        Set(value As C999)
            _C3 = value
        End Set
        Get
            Return _C3
        End Get
    End Property
    Public Property C4 As C999
        Set(value As C999)
            _C4 = value
        End Set
        Get
            Return _C4
        End Get
    End Property
    Public Property WithParameters As Boolean
        Set(value As Boolean)
            _WithParameters = value
        End Set
        Get
            Return _WithParameters
        End Get
    End Property
    Public Property Cuttable As Boolean
        Set(value As Boolean)
            _Cuttable = value
        End Set
        Get
            Return _Cuttable
        End Get
    End Property
    Public Property LargeVG As Boolean
        Set(value As Boolean)
            _LargeVG = value
        End Set
        Get
            Return _LargeVG
        End Get
    End Property
    Public Property UseSeXSeY As Boolean
        Set(value As Boolean)
            _UseSeXSeY = value
        End Set
        Get
            Return _UseSeXSeY
        End Get
    End Property

    ''' <summary>
    ''' Leaves PathGeo empty until Redraw runs, and OffsetGlobalInternalSize reads PathGeo(0), so
    ''' call Redraw first.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), co4 As C999)
        _width = W
        _height = H
        ' C4 is assigned before Redraw because Redraw reads it for every layer; with co4 Nothing
        ' the layers are plain rectangles.
        If co4 IsNot Nothing Then C4 = co4.Clone
        Redraw(W, H, NLayer, Distances)
    End Sub
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), Ox As Double, Oy As Double, co4 As C999)
        _width = W
        _height = H
        If co4 IsNot Nothing Then C4 = co4.Clone
        Redraw(W, H, NLayer, Distances, Ox, Oy)
    End Sub
    Public Property Width As Double
        Set(value As Double)
            _width = value
        End Set
        Get
            Return _width
        End Get
    End Property
    Public Property Height As Double
        Set(value As Double)
            _height = value
        End Set
        Get
            Return _height
        End Get
    End Property
    Public Property Position As Point
        Set(value As Point)
            _Position = value
        End Set
        Get
            Return _Position
        End Get
    End Property
    Public Property PathGeo As List(Of PathGeometry)
        Set(value As List(Of PathGeometry))
            _PathGeo = value
        End Set
        Get
            Return _PathGeo
        End Get
    End Property
    Public Property Distances As List(Of Double)
        Set(value As List(Of Double))
            _Distances = value
        End Set
        Get
            Return _Distances
        End Get
    End Property

    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), Optional Ox As Double = 0, Optional Oy As Double = 0)
        Call CreaPathSettings()
        ' s is used only for FormatString, which rounds the layer offsets in the second loop.
        Dim s As New PartialSetting(pathsettings & "\settings\settings.xml")

        _width = W
        _height = H
        Dim x As Double
        Dim y As Double
        Dim a As Double = 0.0
        Dim _GeoPiede As PathGeometry
        Dim Sporgenza As New Size(0, 0)

        ' All layers are rebuilt, so repeated calls don't pile up; NLayer of 0 or less leaves
        ' PathGeo empty and skips both loops.
        PathGeo.Clear()

        ' Layer i is grown outward by the sum of the first i distances, as in C000, since a grows
        ' only after the layer is built.
        For indxLayer As Integer = 0 To NLayer - 1
            'CREA GEOMETRIA PIEDI

            If C4 IsNot Nothing Then
                C4.Layers = NLayer
                C4.Distances = DistancesVal
                ' Layers and Distances are set on C4 before GetGeometries; the returned "TL" list
                ' must hold an entry for indxLayer, or the index throws.
                _GeoPiede = C4.GetGeometries("TL")(indxLayer)
                Sporgenza = C4.Sporgenza
            End If

            ' The flag ends up reflecting the Sporgenza read on the last layer; with C4 Nothing,
            ' Sporgenza stays (0, 0) and the flag is False.
            If Sporgenza.Width <> 0 Or Sporgenza.Height <> 0 Then
                UseSeXSeY = True
            Else
                UseSeXSeY = False
            End If

            Dim _fig As New PathFigure
            _fig.StartPoint = New Point(0, 0)
            x = 0
            y = 0
            ' Drawn in negative coordinates from the lower-right corner, first up and then left;
            ' e.g. W 100, H 50 and a 2 give (0, -54) and then (-104, -54).
            _fig.Segments.Add(New LineSegment(New Point(0, -H - 2 * a), True))
            _fig.Segments.Add(New LineSegment(New Point(-W - 2 * a, -H - 2 * a), True))
            If C4 IsNot Nothing Then
                ' The left side drops only part way so the profile can fill the rest: it stops
                ' short of y 0 by the profile's height less Sporgenza.Height, then moves by
                ' OffsetBoundsStartPoint.Height.
                Dim AltPiede = (H + 2 * a) - (_GeoPiede.Bounds.Height - Sporgenza.Height) + C4.OffsetBoundsStartPoint.Height
                y = CType(_fig.Segments(_fig.Segments.Count - 1), LineSegment).Point.Y
                x = CType(_fig.Segments(_fig.Segments.Count - 1), LineSegment).Point.X
                _fig.Segments.Add(New LineSegment(New Point(x, y + AltPiede), True))
                y = CType(_fig.Segments(_fig.Segments.Count - 1), LineSegment).Point.Y
                x = CType(_fig.Segments(_fig.Segments.Count - 1), LineSegment).Point.X
                Dim _PointPiede As New Point(_GeoPiede.Figures(0).StartPoint.X, _GeoPiede.Figures(0).StartPoint.Y)
                ' Each segment is shifted by the gap between the profile's start point and the
                ' current corner, so the profile keeps its shape but begins where the side ended;
                ' For Each casts every segment to LineSegment, so the profile's first figure may
                ' hold only line segments.
                For Each elem As LineSegment In _GeoPiede.Figures(0).Segments
                    Dim _elem As LineSegment = elem.Clone
                    _elem.Point = Point.Add(_elem.Point, New Point(x - _PointPiede.X, y - _PointPiede.Y))
                    _fig.Segments.Add(_elem)
                Next
            Else
                ' Without C4 the side drops the full height back to y 0, giving a plain rectangle
                ' of W+2a by H+2a.
                Dim AltPiede = (H + 2 * a)
                y = CType(_fig.Segments(_fig.Segments.Count - 1), LineSegment).Point.Y
                x = CType(_fig.Segments(_fig.Segments.Count - 1), LineSegment).Point.X
                _fig.Segments.Add(New LineSegment(New Point(x, y + AltPiede), True))
            End If
            ' Returning to the start closes the figure; with C4 this line runs from the profile's
            ' end to the corner and forms the bottom edge.
            _fig.Segments.Add(New LineSegment(New Point(_fig.StartPoint.X, _fig.StartPoint.Y), True))
            Try
                ' If DistancesVal has fewer entries than NLayer, or is Nothing, the error is
                ' swallowed and the remaining layers keep the last offset.
                a += DistancesVal(indxLayer)
            Catch ex As Exception

            End Try

            Dim _geo As New PathGeometry
            _geo.Figures.Add(_fig)

            PathGeo.Add(_geo)
        Next

        For indxLayer As Integer = NLayer - 1 To 0 Step -1
            ' Centres each layer on the first, innermost one and rounds to s.FormatString; e.g.
            ' inner width 100, layer width 120 and Ox 0 give x = -10. Only bound sizes are read,
            ' so moving layers never changes this result.
            Dim _x As Double = CDbl(Format(Ox + (PathGeo(0).Bounds.Width - PathGeo(indxLayer).Bounds.Width) / 2, s.FormatString))
            Dim _y As Double = CDbl(Format(Oy + (PathGeo(0).Bounds.Height - PathGeo(indxLayer).Bounds.Height) / 2, s.FormatString))
            PathGeo(indxLayer) = TrasformGeo.MoveToXY(PathGeo(indxLayer), _x, _y)
            If indxLayer = NLayer - 1 Then
                ' Position records the outermost layer's offset, not the innermost one's.
                _Position = New Point(_x, _y)
            End If
        Next
        ' The list is kept by reference, so later changes the caller makes to it also show through
        ' Distances.
        _Distances = DistancesVal
    End Sub

    Public Function clone() As P014
        ' The copy is redrawn rather than having PathGeo copied, so its layers come from the
        ' copied settings; UseSeXSeY is not copied because Redraw sets it again.
        Dim P014 As New P014
        If C4 IsNot Nothing Then P014.C4 = C4.Clone

        P014.WithParameters = WithParameters
        P014.Cuttable = Cuttable
        P014.LargeVG = LargeVG

        P014.Width = Me.Width
        P014.Height = Me.Height
        P014.Position = Me.Position
        P014.PathGeo.Clear()
        P014.Distances.Clear()
        ' Distances are copied element by element, so changes to one instance's list don't reach
        ' the other.
        For Each elem As Double In Me.Distances
            P014.Distances.Add(elem)
        Next

        Dim _Sum As Double
        ' Math.Min keeps the index inside Distances when it is shorter than the layer count; e.g.
        ' three layers with one distance sum only Distances(0).
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Me.Distances.Count) - 1
            _Sum += Me.Distances(i)
        Next
        ' The origin is Position moved by the distances the drawn layers used (all but the last);
        ' e.g. Position (10, 10) with three layers and distances 2 and 3 gives (15, 15).
        P014.Redraw(Width, Height, PathGeo.Count, P014.Distances, Position.X + _Sum, Position.Y + _Sum)
        Return P014
    End Function

    ''' <summary>
    ''' Measures how much larger the outermost layer is than the innermost one, plus C4's
    ''' protrusion; needs at least one layer.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        'Piede
        Dim OffsetOdlBoundsInit As New Size(0, 0)
        Dim OffsetBoundsStartPoint As New Size(0, 0)
        Dim _piedeOffsetSporgenza As New Size(0, 0)
        Dim OffsetSporgenza As New Size(0, 0)
        If C4 IsNot Nothing Then
            OffsetSporgenza = C4.Sporgenza
        End If

        ' The three other sizes stay (0, 0), so each Max reduces to the protrusion clamped at
        ' zero; e.g. Sporgenza (3, -2) gives W 3 and H 0.
        Dim OffsetSporgenzaH As Double = Math.Max(OffsetOdlBoundsInit.Height, OffsetSporgenza.Height) + Math.Max(_piedeOffsetSporgenza.Height, OffsetBoundsStartPoint.Height)
        Dim OffsetSporgenzaW As Double = Math.Max(_piedeOffsetSporgenza.Width, OffsetSporgenza.Width) + Math.Max(OffsetOdlBoundsInit.Width, OffsetBoundsStartPoint.Width)
        ' Both terms are non-negative, which the Size constructor requires; e.g. inner 100 by 50,
        ' outer 110 by 60 and Sporgenza (3, -2) give 13 by 10, rounded to three decimals through
        ' Format.
        Dim _Size As New Size(Format(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width) + OffsetSporgenzaW, "0.000"),
                              Format(Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height) + OffsetSporgenzaH, "0.000"))
        Return _Size
    End Function

    Public Function OffsetOriginPosition() As Size
        ' Without C4 there is no protrusion; otherwise Sporgenza is rounded to three decimals, and
        ' Size throws if either part is negative.
        If C4 Is Nothing Then
            Return New Size(0, 0)
        Else : Return New Size(Format(C4.Sporgenza.Width, "0.000"), Format(C4.Sporgenza.Height, "0.000"))
        End If
    End Function
End Class
