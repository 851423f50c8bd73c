' Builds WPF PathGeometry outlines for a W by H rectangle drawn as NLayer nested copies, each
' grown outward by the running sum of the Distances entries. The outermost copy also carries a
' P4-thick frame band whose top edge is open for P1, starting P5 right of the origin. Redraw is
' where the geometry is produced: the constructors call it, and clone reruns it on a fresh
' instance after recovering the origin from Position. Position, OffsetOriginPosition and
' OffsetGlobalInternalSize derive the frame's corner and extents from the same P2 to P4 and
' Distances values, so they agree with the drawing only while those match the last Redraw.
Imports System.Windows
Imports System.Windows.Media

<System.Serializable()> _
Public Class M012

#Region "Declaration"
    ''' <summary>
    ''' P1 is the width of the opening and P5 its start along x. P2 pushes the frame out at the top,
    ''' P3 at the left, right and bottom, and P4 is the band thickness.
    ''' </summary>
    Private _P1 As Double
    Private _P2 As Double
    Private _P3 As Double
    Private _P4 As Double
    Private _P5 As Double
    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Set by Redraw to the outer frame's top-left corner; clone adds offsets back to it to recover
    ''' the drawing origin.
    ''' </summary>
    Private _Position As Point
    ''' <summary>
    ''' One PathGeometry per layer, innermost first; Redraw clears and refills this same list in
    ''' place.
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
    Public Property P5() As Double
        Get
            Return _P5
        End Get
        Set(ByVal value As Double)
            _P5 = value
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
    ''' Leaves all lengths at 0 and the geometry empty; clone builds on this and then calls Redraw.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Draws at origin (0,0) through Redraw's optional defaults.
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5)
    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal Ox As Double, ByVal Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, Ox, Oy)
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
    ''' <summary>
    ''' NLayer of 0 or less runs no iterations, so PathGeo stays empty and Position ends at (0,0),
    ''' because x1 and y1 keep their default 0.
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, ByVal p4val As Double, ByVal p5val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        P3 = p3val
        P4 = p4val
        P5 = p5val
        ' i is the current layer's outward offset: 0 for the innermost layer, then the sum of the
        ' Distances entries before it.
        Dim i As Double = 0
        PathGeo.Clear()
        Dim x1, x2, y1, y2, xa1, xa2 As Double
        For k As Integer = 0 To NLayer - 1
            Dim pfg As New PathFigure
            ' Each layer is a closed rectangle from (Ox-i, Oy-i) to (Ox+W+i, Oy+H+i), traced down
            ' the left side first.
            pfg.StartPoint = New Point(Ox - i, Oy - i)
            pfg.Segments.Add(New LineSegment(New Point(Ox - i, Oy + H + i), True))
            pfg.Segments.Add(New LineSegment(New Point(Ox + W + i, Oy + H + i), True))
            pfg.Segments.Add(New LineSegment(New Point(Ox + W + i, Oy - i), True))
            pfg.Segments.Add(New LineSegment(New Point(Ox - i, Oy - i), True))

            Dim strpg As New PathGeometry
            strpg.Figures.Add(pfg)

            ' Only the outermost layer gets the frame. Example: Ox=Oy=0, W=100, H=50, NLayer=2,
            ' Distances {5,5}, P1=10, P2=3, P3=4, P4=2, P5=20. Here i is 5, so x1=-11, x2=111,
            ' y1=-10, y2=61, xa1=20 and xa2=30.
            If k = NLayer - 1 Then
                x1 = Ox - i - P3 - P4
                x2 = Ox + i + Width + P3 + P4
                y1 = Oy - i - P2 - P4
                ' The bottom clearance is P3 + P4, the same as the sides; only the top uses P2.
                y2 = Oy + i + Height + P3 + P4
                ' The opening's ends are measured from Ox alone, so they do not move outward with
                ' i.
                xa1 = Ox + P5
                xa2 = Ox + P5 + P1

                ' The figure runs along the inner edge (inset by P4) from xa2 clockwise round to
                ' xa1, then steps out to the outer edge. It runs that edge the other way back to
                ' xa2, which gives a band P4 thick with an opening between xa1 and xa2 on top.
                pfg = New PathFigure
                pfg.StartPoint = New Point(xa2, y1 + P4)
                pfg.Segments.Add(New LineSegment(New Point(x2 - P4, y1 + P4), True))
                pfg.Segments.Add(New LineSegment(New Point(x2 - P4, y2 - P4), True))
                pfg.Segments.Add(New LineSegment(New Point(x1 + P4, y2 - P4), True))
                pfg.Segments.Add(New LineSegment(New Point(x1 + P4, y1 + P4), True))
                pfg.Segments.Add(New LineSegment(New Point(xa1, y1 + P4), True))
                pfg.Segments.Add(New LineSegment(New Point(xa1, y1), True))
                pfg.Segments.Add(New LineSegment(New Point(x1, y1), True))
                pfg.Segments.Add(New LineSegment(New Point(x1, y2), True))
                pfg.Segments.Add(New LineSegment(New Point(x2, y2), True))
                pfg.Segments.Add(New LineSegment(New Point(x2, y1), True))
                pfg.Segments.Add(New LineSegment(New Point(xa2, y1), True))
                pfg.Segments.Add(New LineSegment(New Point(xa2, y1 + P4), True))
                strpg.Figures.Add(pfg)
            End If
            PathGeo.Add(strpg)
            ' A short list throws here. The exception is swallowed and i keeps its value, so
            ' missing entries count as 0.
            Try
                i += DistancesVal(k)
            Catch ex As Exception

            End Try
        Next
        _Distances = DistancesVal
        ' Position is (Ox - s - P3 - P4, Oy - s - P2 - P4), with s the sum of the first NLayer-1
        ' distances. In the example that is (-11,-10).
        Position = New Point(x1, y1)
    End Sub
    ''' <summary>
    ''' Redraw rebuilds the geometry, and the layer count comes from PathGeo.Count. WithParameters,
    ''' Cuttable, LargeVG and UseSeXSeY are not copied, so the clone has the defaults. Redraw keeps
    ''' the list it is given, so m.Distances is given the copy built below.
    ''' </summary>
    Public Function clone() As M012
        Dim m As New M012
        m.Width = Width
        m.Height = Height
        m.Position = Position
        m.P1 = P1
        m.P2 = P2
        m.P3 = P3
        m.P4 = P4
        m.P5 = P5
        ' All four flags are copied from this instance.
        m.Cuttable = Cuttable
        m.WithParameters = WithParameters
        m.LargeVG = LargeVG
        m.UseSeXSeY = UseSeXSeY
        ' m.Distances is m's own new list, so clearing it leaves this instance's list untouched.
        m.PathGeo.Clear()
        m.Distances.Clear()

        For Each dt As Double In Distances
            m.Distances.Add(dt)
        Next
        ' s reproduces Redraw's i for the last layer: the first PathGeo.Count-1 distances,
        ' skipping any that are missing.
        Dim s As Double
        For k As Integer = 0 To PathGeo.Count - 2
            If k < Distances.Count Then s = s + Distances(k)
        Next
        ' Adding s and OffsetOriginPosition back onto Position undoes Redraw's corner formula. In
        ' the example -11+5+6 = 0 and -10+5+5 = 0, so the clone is drawn at the same origin.
        m.Redraw(Width, Height, PathGeo.Count, m.Distances, P1, P2, P3, P4, P5, Position.X + s + OffsetOriginPosition.Width, Position.Y + s + OffsetOriginPosition.Height)
        Return m
    End Function

    ''' <summary>
    ''' Gap between the origin and the frame corner before layer offsets are applied; clone adds
    ''' those offsets separately.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        Return New Size(P3 + P4, P2 + P4)
    End Function

    ''' <summary>
    ''' Sums every Distances entry, including one beyond the layers that get offset. With s=10,
    ''' P2=3, P3=4 and P4=2 the result is 32 by 31. That equals x2-x1-W and y2-y1-H from Redraw when
    ''' the list holds exactly NLayer-1 entries.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Dim s As Double
        For Each dt As Double In Distances
            s = s + dt
        Next
        Return New Size(P3 * 2 + P4 * 2 + s * 2, s * 2 + P2 + P3 + 2 * P4)
    End Function
#End Region

End Class
