' Builds WPF PathGeometry outlines for a W by H rectangle with a notch cut from its top-right
' corner, plus a separate P1 by P2 rectangle that sits in that notch. The rectangle keeps P3 clear
' of the notch's inner edges and sticks out P4 past the outline's right and top. Redraw draws
' NLayer nested copies of both figures, each grown by the running sum of Distances, and stores one
' PathGeometry per layer. The constructors go through Redraw, and clone reruns it on a new
' instance after rebuilding the origin from Position and OffsetOriginPosition.
Imports System.Windows
Imports System.Windows.Media

<System.Serializable()> _
Public Class M013

#Region "Declaration"
    ''' <summary>
    ''' P1 and P2 size the corner rectangle, P3 is its clearance inside the notch, and P4 is how far
    ''' it passes the outline's top and right edges.
    ''' </summary>
    Private _P1 As Double
    Private _P2 As Double
    Private _P3 As Double
    Private _P4 As Double
    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Redraw sets this; clone adds offsets back to it to recover the origin.
    ''' </summary>
    Private _Position As Point
    ''' <summary>
    ''' Redraw clears and refills this list in place, one PathGeometry per layer, innermost first.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' Redraw stores the caller's list here rather than a copy.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Private _WithParameters As Boolean = True
    Private _Cuttable As Boolean = True
    Private _LargeVG As Boolean = False
    Private _UseSeXSeY As Boolean = True
#End Region

#Region "Properties"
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
    Public Property P3() As Double
        Get
            Return _P3
        End Get
        Set(ByVal value As Double)
            _P3 = value
        End Set
    End Property
    Public Property P4() As Double
        Get
            Return _P4
        End Get
        Set(ByVal value As Double)
            _P4 = value
        End Set
    End Property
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
#End Region

#Region "Sub & Function"
    ''' <summary>
    ''' Leaves every length at 0 and the geometry empty; clone uses it before calling Redraw.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4)
    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal Ox As Double, ByVal Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, Ox, Oy)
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
    Public Property Position() As Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Point)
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
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, ByVal p4val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        P3 = p3val
        P4 = p4val
        Dim i As Double = 0
        PathGeo.Clear()
        ' x1 and y1 keep the values from the last layer drawn, or 0 if no layer is drawn.
        Dim x1, y1, sumD, xa2, ya2 As Double
        ' sumD sums the first NLayer-1 entries, the outermost layer's offset, counting missing
        ' ones as 0. DistancesVal(NLayer-1) moves no drawn layer.
        For k As Integer = 0 To NLayer - 2
            Try
                sumD += DistancesVal(k)
            Catch ex As Exception

            End Try
        Next
        ' xa2 and ya2 are the notch's width and height: the corner rectangle plus P3, less the P4
        ' it overhangs. With W=100, H=50, P1=20, P2=10, P3=5 and P4=2 they are 23 and 13.
        xa2 = P3 + (P1 - P4)
        ya2 = P3 + (P2 - P4)

        For k As Integer = 0 To NLayer - 1
            Dim pfg As New PathFigure
            ' The outline runs down the left side, along the bottom, up the right side to the
            ' notch, then in and up around it. Every edge moves out by i, so the notch shrinks by
            ' i each way per layer.
            pfg.StartPoint = New Point(Ox - i, Oy - i)
            pfg.Segments.Add(New LineSegment(New Point(Ox - i, Oy + H + i), True))
            pfg.Segments.Add(New LineSegment(New Point(Ox + W + i, Oy + H + i), True))
            pfg.Segments.Add(New LineSegment(New Point(Ox + W + i, Oy + ya2 - i), True))
            pfg.Segments.Add(New LineSegment(New Point(Ox + W - xa2 + i, Oy + ya2 - i), True))
            pfg.Segments.Add(New LineSegment(New Point(Ox + W - xa2 + i, Oy - i), True))
            pfg.Segments.Add(New LineSegment(New Point(Ox - i, Oy - i), True))

            Dim strpg As New PathGeometry
            strpg.Figures.Add(pfg)

            ' y1 reduces to Oy - P4 and x1 + P1 to Ox + W + P4. In the example the corner
            ' rectangle spans (82,-2) to (102,8) at i = 0.
            x1 = Ox + W - xa2 + P3
            y1 = Oy + ya2 - P3 - P2

            pfg = New PathFigure
            ' Grown by i like the outline and added to the same PathGeometry, so both figures
            ' belong to one layer.
            pfg.StartPoint = New Point(x1 - i, y1 - i)
            pfg.Segments.Add(New LineSegment(New Point(x1 - i, y1 + P2 + i), True))
            pfg.Segments.Add(New LineSegment(New Point(x1 + P1 + i, y1 + P2 + i), True))
            pfg.Segments.Add(New LineSegment(New Point(x1 + P1 + i, y1 - i), True))
            pfg.Segments.Add(New LineSegment(New Point(x1 - i, y1 - i), True))
            strpg.Figures.Add(pfg)
            PathGeo.Add(strpg)
            ' A missing entry throws and is ignored, leaving i unchanged.
            Try
                i += DistancesVal(k)
            Catch ex As Exception

            End Try
        Next
        _Distances = DistancesVal
        ' Pulled left by sumD plus any part of the notch wider than W. Pulled up by sumD, plus P4
        ' when the rectangle overhangs the top. With one layer in the example this gives (0,-2).
        If P4 > 0 Then
            Position = New Point(Ox - sumD - OffsetOriginPosition.Width, y1 - sumD)
        Else
            Position = New Point(Ox - sumD - OffsetOriginPosition.Width, Oy - sumD)
        End If
    End Sub
    ''' <summary>
    ''' Redraw rebuilds the geometry, and the layer count comes from PathGeo.Count. The four flags
    ''' are copied, and m.Distances ends up as the copy built below.
    ''' </summary>
    Public Function clone() As M013
        ' Lengths, flags and a copy of Distances are set first; Redraw then replaces the clone's
        ' Position and geometry.
        Dim m As New M013
        m.Width = Width
        m.Height = Height
        m.Position = Position
        m.P1 = P1
        m.P2 = P2
        m.P3 = P3
        m.P4 = P4
        m.Cuttable = Cuttable
        m.LargeVG = LargeVG
        m.WithParameters = WithParameters
        m.UseSeXSeY = UseSeXSeY
        m.PathGeo.Clear()
        m.Distances.Clear()

        For Each dt As Double In Distances
            m.Distances.Add(dt)
        Next
        Dim s As Double
        ' Math.Min keeps the index inside Distances, so s equals the sumD that Redraw computes for
        ' the same list and layer count.
        For k As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            s = s + Distances(k)
        Next
        ' Adding s and the offset back undoes Redraw's Position formula. With one layer, (0,-2) +
        ' (0,2) gives the origin (0,0).
        m.Redraw(Width, Height, PathGeo.Count, m.Distances, P1, P2, P3, P4, Position.X + s + OffsetOriginPosition.Width, Position.Y + s + OffsetOriginPosition.Height)
        Return m
    End Function

    ''' <summary>
    ''' Width is how far the notch reaches left of the origin, clamped to 0 when it fits inside W.
    ''' Height is P4, or 0 when P4 is not positive. In the example 20+5-2-100 = -77 becomes 0.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        Dim x As Double = P1 + P3 - P4 - Width
        If x < 0 Then x = 0
        If P4 > 0 Then
            Return New Size(x, P4)
        Else
            Return New Size(x, 0)
        End If
    End Function

    ''' <summary>
    ''' Counts every Distances entry, not only those that offset layers, and adds P4 once when it is
    ''' positive. Width and height are equal, so {5,5} with P4=2 gives 22 by 22.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Dim s, v As Double
        For Each dt As Double In Distances
            s = s + dt
        Next
        If P4 > 0 Then
            v = 2 * s + P4
        Else
            v = 2 * s
        End If
        Return New Size(v, v)
    End Function
#End Region

End Class
