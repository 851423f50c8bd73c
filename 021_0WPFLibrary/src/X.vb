' Two classes build layered WPF outlines as lists of PathGeometry: X025 builds a closed polygon
' that is mirrored about x = P1/2, chosen between two point builders, and X026 builds a
' four-corner trapezoid. Each Redraw clears PathGeo and puts the base outline at index 0, shifted
' by the optional origin Ox, Oy. Every later layer is derived from that base through a Varie
' helper, at the running sum of the Distances entries before it. Position is then set to the
' top-left of the last layer. clone copies the parameters and distances, then redraws at an origin
' computed from Position plus OffsetOriginPosition.
Imports System.Windows
Imports System.Windows.Media

<Serializable()>
Public Class X025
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

    Private _P3 As Double
    Public Property P3() As Double
        Get
            Return _P3
        End Get
        Set(ByVal value As Double)
            _P3 = value
        End Set
    End Property

    Private _P4 As Double
    Public Property P4() As Double
        Get
            Return _P4
        End Get
        Set(ByVal value As Double)
            _P4 = value
        End Set
    End Property

    Private _P5 As Double
    Public Property P5() As Double
        Get
            Return _P5
        End Get
        Set(ByVal value As Double)
            _P5 = value
        End Set
    End Property

    Private _P6 As Double
    Public Property P6() As Double
        Get
            Return _P6
        End Get
        Set(ByVal value As Double)
            _P6 = value
        End Set
    End Property

    Private _P7 As Double
    Public Property P7() As Double
        Get
            Return _P7
        End Get
        Set(ByVal value As Double)
            _P7 = value
        End Set
    End Property

    Private _P8 As Double
    Public Property P8() As Double
        Get
            Return _P8
        End Get
        Set(ByVal value As Double)
            _P8 = value
        End Set
    End Property

    Private _P9 As Double
    Public Property P9() As Double
        Get
            Return _P9
        End Get
        Set(ByVal value As Double)
            _P9 = value
        End Set
    End Property


    Private _width As Double


    Private _height As Double

    ''' <summary>
    ''' PathGeo holds one geometry per layer, with index 0 as the base outline and the last entry as
    ''' the outermost one. Every method that indexes PathGeo needs Redraw to have run with NLayer of
    ''' at least 1.
    ''' </summary>
    Private _Position As Point
    Private _PathGeo As New List(Of PathGeometry)
    Private _Distances As New List(Of Double)

    Private _WithParameters As Boolean = True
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
    Private _UseSeXSeY As Boolean = True
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Width and Height are set before Redraw, so they hold W and H even when Redraw returns at its
    ''' guard and PathGeo stays empty.
    ''' </summary>
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double, pp3 As Double, pp4 As Double, pp5 As Double, pp6 As Double, pp7 As Double, pp8 As Double, pp9 As Integer)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7, pp8, pp9)
    End Sub

    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double, pp3 As Double, pp4 As Double, pp5 As Double, pp6 As Double, pp7 As Double, pp8 As Double, pp9 As Integer, Ox As Double, Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7, pp8, pp9, Ox, Oy)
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


    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), p1val As Double, p2val As Double, p3val As Double, p4val As Double, p5val As Double, p6val As Double, p7val As Double, p8val As Double, p9val As Integer, Optional Ox As Double = 0, Optional Oy As Double = 0)
        ' With p9val = 0 the base comes from BuildTshirt1, which places the side points at y = P3.
        ' When P3 exceeds H the call returns before any field or layer changes.
        If p3val > H And p9val = 0 Then
            Exit Sub
        End If

        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        P3 = p3val
        P4 = p4val
        P5 = p5val
        P6 = p6val
        P7 = p7val
        P8 = p8val
        P9 = p9val

        Dim TotalDistance1 As Double = 0

        PathGeo.Clear()

        ' Layer i is built at the sum of DistancesVal(0) to DistancesVal(i-1). With {5, 7, 9} and
        ' NLayer 3, layers 1 and 2 use 5 and 12. The last entry is added after the final layer and
        ' is never used.
        For i = 0 To NLayer - 1
            If i = 0 Then
                Dim PointsListOut As List(Of Point)
                If p9val = 0 Then

                    ' The builders take the fields in a new order. Width arrives as their P2, H as
                    ' P8, the class's P2 as their P7 (the rise of the top arc), P4 as P5, P5 as
                    ' P9, P6 as P4 and P7 as P6. P8 = 0 selects the straight V closing, and any
                    ' other value selects an arc.
                    PointsListOut = BuildTshirt1(P1, _width, P3, P6, P4, P7, P2, _height, P5, IIf(P8 = 0, True, False))
                Else
                    PointsListOut = BuildTshirt2(P1, _width, P3, P6, P4, P7, P2, _height, P5, IIf(P8 = 0, True, False))
                End If
                Dim Path1 As New PathFigure
                ' The builders work around the local origin, so Ox and Oy shift every point,
                ' including the start point.
                Path1.StartPoint = New Point(PointsListOut(0).X + Ox, PointsListOut(0).Y + Oy)
                For is1 = 1 To PointsListOut.Count - 1
                    Path1.Segments.Add(New LineSegment(New Point(PointsListOut(is1).X + Ox, PointsListOut(is1).Y + Oy), True))
                Next
                Dim PaGeo As New PathGeometry
                PaGeo.Figures.Add(Path1)
                PathGeo.Add(PaGeo)

            Else
                ' Every outer layer is derived from PathGeo(0) at the cumulative distance, not
                ' from the layer just before it.
                PathGeo.Add(Varie.OutLine(PathGeo(0), TotalDistance1))
            End If

            ' When DistancesVal has fewer than NLayer entries, or is Nothing, the exception is
            ' swallowed and the total stays as it was. Later layers then reuse the last reached
            ' distance.
            Try
                TotalDistance1 += DistancesVal(i)
            Catch ex As Exception

            End Try

        Next
        ' This keeps the caller's list object itself. Changes the caller makes to that list later
        ' show up in Distances.
        _Distances = DistancesVal


        ' NLayer must be at least 1, otherwise PathGeo is empty and this index throws. Position
        ' is the top-left of the outermost outline, as the host sets it after a draw.
        _Position = PathGeo(PathGeo.Count - 1).Bounds.TopLeft

    End Sub

    ''' <summary>
    ''' Scalar parameters are copied across and Distances is copied entry by entry, so the copy does
    ''' not share that list with the original. The copy is then rebuilt with as many layers as this
    ''' instance has.
    ''' </summary>
    Public Function clone() As X025
        Clone = New X025
        Clone.Width = Width
        Clone.Height = Height
        Clone.Position = Position
        Clone.P1 = P1
        Clone.P2 = P2
        Clone.P3 = P3
        Clone.P4 = P4
        Clone.P5 = P5
        Clone.P6 = P6
        Clone.P7 = P7
        Clone.P8 = P8
        Clone.P9 = P9

        Clone.PathGeo.Clear()

        Clone.Distances.Clear()

        For Each i In Distances
            Clone.Distances.Add(i)
        Next

        Dim TotalDistance As Double
        ' This sums only the distances the outermost layer used. With 3 layers and {5, 7, 9},
        ' Min(2, 3) = 2 entries are summed, giving 12.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            TotalDistance += Distances(i)
        Next

        ' Position is the outermost top-left, which the host moves with the shape. X adds the
        ' offset's width, its gap to Ox, as the host rebuild does. Y adds the rise P2 and the
        ' distances the outermost outline used. Redraw converts P9 to Integer again.
        Clone.Redraw(Width, Height, PathGeo.Count, Clone.Distances, P1, P2, P3, P4, P5, P6, P7, P8, P9, Position.X + OffsetOriginPosition().Width, Position.Y + P2 + TotalDistance)

        Return Clone
    End Function


    ''' <summary>
    ''' The width is compared with the Width property rather than with the base bounds. The height
    ''' is the gap between the base and outermost bounds, with the sign dropped.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Return New Size(Math.Abs(Width - PathGeo(PathGeo.Count - 1).Bounds.Width), Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height))
    End Function

    Public Function OffsetOriginPosition() As Size


        ' The base is symmetric about Ox + P1/2, so its bounds centre minus P1/2 gives back Ox.
        ' For example, P1 = 40 and Ox = 100 give a centre of 120 and then 100. The Format call
        ' rounds the centre to three decimals through a string, which Option Strict Off converts
        ' back to Double.
        Dim PointCentral As New Point(Format((PathGeo(0).Bounds.Left + PathGeo(0).Bounds.Right) / 2, "0.000") - P1 / 2, 0)

        Dim TotalDistance1 As Double
        For Each i In Distances
            TotalDistance1 += i
        Next


        ' When the recovered Ox is at or right of the outermost left edge, the width is that gap;
        ' for example, Ox 100 and outer left 85 give 15. Otherwise the gap is measured from the
        ' base's left edge instead.
        If PointCentral.X - PathGeo(PathGeo.Count - 1).Bounds.Left >= 0 Then

            ' The height adds P2 to every Distances entry. This differs from clone, which sums
            ' only the entries that layers used.
            Return New Size(PointCentral.X - PathGeo(PathGeo.Count - 1).Bounds.Left, P2 + TotalDistance1)
        Else
            Return New Size(Format(PathGeo(0).Bounds.Left - PathGeo(PathGeo.Count - 1).Bounds.Left, "0.000"), P2 + TotalDistance1)
        End If


    End Function


    ''' <summary>
    ''' The shape is traced clockwise from the right end of the bottom opening at y = P8. It rises
    ''' to the outer points, runs across the top at y = 0, comes down the mirrored left side and
    ''' closes through the bottom opening. For example, with P1 = 40, P2 = 60, P4 = 20 and P9 = 10,
    ''' the outer x is 20 + 30 + 10 = 60.
    ''' </summary>
    Private Function BuildTshirt1(P1 As Double, P2 As Double, P3 As Double, P4 As Double, P5 As Double, P6 As Double, P7 As Double, P8 As Double, P9 As Double, ScolloAV As Boolean) As List(Of Point)

        Dim Points As New List(Of Point)

        Points.Add(New Point(P1 / 2 + P4 / 2, P8))
        ' A is the rise over the horizontal run from the opening edge to the outer x, at a 10
        ' degree slope. With the numbers above, A = (20 + 10) · tan 10° ≈ 5.29, so the outer point
        ' sits at y = P8 - 5.29.
        Dim A As Double = ((P2 - P4) / 2 + P9) * Math.Tan(10 * Math.PI / 180)
        Points.Add(New Point(P1 / 2 + P2 / 2 + P9, P8 - A))

        Points.Add(New Point(P1 / 2 + P2 / 2 + P9, P8 - A - P5))
        Points.Add(New Point(P1 / 2 + P2 / 2, P3))

        ' When P7 is 0 the top edge is straight from (P1, 0) to (0, 0). Otherwise an arc through
        ' the three points bulges up to y = -P7, because WPF y grows downward.
        If P7 = 0 Then
            Points.Add(New Point(P1, 0))
            Points.Add(New Point(0, 0))
        Else
            Points.AddRange(Varie.GeneraPuntiArcoPerTrePunti(New Point(P1, 0), New Point(P1 / 2, -P7), New Point(0, 0), 150))
        End If

        Points.Add(New Point(P1 / 2 - P2 / 2, P3))
        Points.Add(New Point(P1 / 2 - P2 / 2 - P9, P8 - A - P5))
        Points.Add(New Point(P1 / 2 - P2 / 2 - P9, P8 - A))
        Points.Add(New Point(P1 / 2 - P4 / 2, P8))


        ' When ScolloAV is set, the opening closes with a V whose tip is P6 above P8 and ends on
        ' the start point. Otherwise an arc runs through the same three points.
        If ScolloAV Then
            Points.Add(New Point(P1 / 2, P8 - P6))
            Points.Add(New Point(P1 / 2 + P4 / 2, P8))
        Else
            Points.AddRange(Varie.GeneraPuntiArcoPerTrePunti(New Point(P1 / 2 - P4 / 2, P8), New Point(P1 / 2, P8 - P6), New Point(P1 / 2 + P4 / 2, P8), 100))
        End If

        Return Points

    End Function

    ''' <summary>
    ''' This builder traces the same route as BuildTshirt1 but uses 20 degree slopes. The inner side
    ''' y comes from P5 and P9 through the angles, so P3 plays no part in the points.
    ''' </summary>
    Private Function BuildTshirt2(P1 As Double, P2 As Double, P3 As Double, P4 As Double, P5 As Double, P6 As Double, P7 As Double, P8 As Double, P9 As Double, ScolloAV As Boolean) As List(Of Point)

        Dim Points As New List(Of Point)

        Points.Add(New Point(P1 / 2 + P4 / 2, P8))
        ' h1 and h2 split P5 along a line tilted 20 degrees. For P5 = 10, h1 ≈ 3.42 and h2 ≈ 9.40,
        ' so the outer point moves out by h1 and the next point sits h2 higher.
        Dim h1 As Double = P5 * Math.Sin(20 * Math.PI / 180)
        Dim h2 As Double = P5 * Math.Cos(20 * Math.PI / 180)
        Dim A As Double = ((P2 - P4) / 2 + P9 + h1) * Math.Tan(20 * Math.PI / 180)
        Points.Add(New Point(P1 / 2 + P2 / 2 + P9 + h1, P8 - A))
        Points.Add(New Point(P1 / 2 + P2 / 2 + P9, P8 - A - h2))
        ' h3 lowers the inner side point by the vertical share of P9 at 20 degrees, taken from the
        ' point above it.
        Dim h3 = P9 * Math.Sin(20 * Math.PI / 180)
        Points.Add(New Point(P1 / 2 + P2 / 2, P8 - A - h2 + h3))
        If P7 = 0 Then
            Points.Add(New Point(P1, 0))
            Points.Add(New Point(0, 0))
        Else
            Points.AddRange(Varie.GeneraPuntiArcoPerTrePunti(New Point(P1, 0), New Point(P1 / 2, -P7), New Point(0, 0), 150))
        End If

        Points.Add(New Point(P1 / 2 - P2 / 2, P8 - A - h2 + h3))
        Points.Add(New Point(P1 / 2 - P2 / 2 - P9, P8 - A - h2))
        Points.Add(New Point(P1 / 2 - P2 / 2 - P9 - h1, P8 - A))
        Points.Add(New Point(P1 / 2 - P4 / 2, P8))


        If ScolloAV Then
            Points.Add(New Point(P1 / 2, P8 - P6))
            Points.Add(New Point(P1 / 2 + P4 / 2, P8))
        Else
            Points.AddRange(Varie.GeneraPuntiArcoPerTrePunti(New Point(P1 / 2 - P4 / 2, P8), New Point(P1 / 2, P8 - P6), New Point(P1 / 2 + P4 / 2, P8), 100))
        End If

        Return Points

    End Function

End Class


''' <summary>
''' X026 follows the X025 layout with only two parameters, P1 and P2, which are the insets of the
''' bottom corners from the left and right ends of a top edge that is W wide.
''' </summary>
Public Class X026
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

    Private _width As Double


    Private _height As Double

    Private _Position As Point
    Private _PathGeo As New List(Of PathGeometry)
    Private _Distances As New List(Of Double)

    Private _WithParameters As Boolean = True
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
    Private _UseSeXSeY As Boolean = True
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    Public Sub New()

    End Sub
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2)
    End Sub
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double, Ox As Double, Oy As Double)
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


    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), p1val As Double, p2val As Double, Optional Ox As Double = 0, Optional Oy As Double = 0)

        _width = W
        _height = H
        P1 = p1val
        P2 = p2val

        Dim TotalDistance1 As Double = 0

        PathGeo.Clear()

        Dim Path1 As PathFigure


        Dim ListoPunti1 As New List(Of Point)
        Dim ListoPunti2 As New List(Of Point)

        For i = 0 To NLayer - 1
            If i = 0 Then
                ' The base runs from (Ox, Oy) to (Ox+P1, Oy+H), then to (Ox+W-P2, Oy+H) and (Ox+W,
                ' Oy), and back. With W 100, H 50, P1 10 and P2 20, the bottom runs from x 10 to
                ' 80.
                Path1 = New PathFigure
                Path1.StartPoint = New Point(Ox, Oy)
                Path1.Segments.Add(New LineSegment(New Point(Ox + P1, Oy + H), True))
                Path1.Segments.Add(New LineSegment(New Point(Ox + W - P2, Oy + H), True))
                Path1.Segments.Add(New LineSegment(New Point(Ox + W, Oy), True))
                Path1.Segments.Add(New LineSegment(New Point(Ox, Oy), True))

                Dim PaGeo As New PathGeometry
                PaGeo.Figures.Add(Path1)
                ' Only the four corners are kept for later layers. The Count - 2 bound skips the
                ' last segment, which returns to the start point.
                ListoPunti1.Clear()
                ListoPunti1.Add(PaGeo.Figures(0).StartPoint)
                For ix As Integer = 0 To PaGeo.Figures(0).Segments.Count - 2
                    ListoPunti1.Add(DirectCast(PaGeo.Figures(0).Segments(ix), LineSegment).Point)
                Next
                PathGeo.Add(PaGeo)
            Else
                ' Each corner is moved by the cumulative distance through Varie.GetParallelPoint,
                ' always working from the base corners.
                ListoPunti2.Clear()
                For ix As Integer = 0 To ListoPunti1.Count - 1
                    ListoPunti2.Add(Varie.GetParallelPoint(ListoPunti1, ix, TotalDistance1, True))
                Next

                Path1 = New PathFigure
                Path1.StartPoint = ListoPunti2(0)

                For ix As Integer = 1 To ListoPunti2.Count - 1
                    Path1.Segments.Add(New LineSegment(ListoPunti2(ix), True))
                Next
                ' The offset figure is closed with an explicit segment back to its first point, as
                ' the base figure is.
                Path1.Segments.Add(New LineSegment(ListoPunti2(0), True))

                Dim PaGeo As New PathGeometry
                PaGeo.Figures.Add(Path1)
                PathGeo.Add(PaGeo)
            End If

            ' As in X025, a short or missing distance list is swallowed here, and later layers
            ' keep the last reached total.
            Try
                TotalDistance1 += DistancesVal(i)
            Catch ex As Exception

            End Try

        Next
        _Distances = DistancesVal


        ' As in X025, Position is the top-left of the outermost outline. NLayer must be at least
        ' 1, or this index throws.
        _Position = New Point(PathGeo(PathGeo.Count - 1).Bounds.Left, PathGeo(PathGeo.Count - 1).Bounds.Top)

    End Sub

    ''' <summary>
    ''' The copy is rebuilt from copied values and its own distance list. Its origin is Position
    ''' moved by the absolute gap between the base and outermost top-left corners, which points back
    ''' to the base corner when the outer layers extend left of and above the base.
    ''' </summary>
    Public Function clone() As X026

        Clone = New X026
        Clone.Width = Width
        Clone.Height = Height
        Clone.Position = Position
        Clone.P1 = P1
        Clone.P2 = P2

        Clone.PathGeo.Clear()


        Clone.Distances.Clear()

        For Each i In Distances
            Clone.Distances.Add(i)
        Next

        OffsetOriginPosition()

        Clone.Redraw(Width, Height, PathGeo.Count, Clone.Distances, P1, P2, Position.X + OffsetOriginPosition().Width, Position.Y + OffsetOriginPosition.Height)

        Return Clone
    End Function
    ''' <summary>
    ''' Both differences compare the base bounds with the outermost bounds and drop the sign, so
    ''' they give the same result whichever side grows.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Return New Size(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width), Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height))
    End Function
    ''' <summary>
    ''' The gap is measured between the top-left corners of the base and outermost bounds, in both
    ''' axes, with the sign dropped.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        Return New Size(Math.Abs(PathGeo(0).Bounds.TopLeft.X - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.X), Math.Abs(PathGeo(0).Bounds.TopLeft.Y - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.Y))
    End Function
End Class
