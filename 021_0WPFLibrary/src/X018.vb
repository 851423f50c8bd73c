''' <summary>
''' Builds nested closed outlines around a W by H rectangle placed at an origin, one WPF
''' PathGeometry per layer. Redraw is the one place the geometry is made. Each layer but the last is
''' a plain rectangle grown outward by the running sum of the spacing list. The last layer is that
''' grown rectangle with a flared tab on each side. Redraw also stores the size, tab values,
''' spacings and the outer outline's top-left corner in Position, which clone and the two offset
''' functions read back to rebuild or measure the shape.
''' </summary>
<System.Serializable()> _
Public Class X018
    ''' <summary>
    ''' Distance from each corner of the outer outline to where that side's tab begins; only the
    ''' last layer in Redraw uses it.
    ''' </summary>
    Private _P1 As Double
    ''' <summary>
    ''' Depth of the tabs beyond the outer layer; Redraw subtracts it again for Position, and the
    ''' offset functions add it back.
    ''' </summary>
    Private _P2 As Double
    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Top-left corner of the outer outline's bounding box; every Redraw overwrites it.
    ''' </summary>
    Private _Position As Windows.Point
    ''' <summary>
    ''' One geometry per layer, innermost first; Redraw clears and refills this same list instead of
    ''' replacing it.
    ''' </summary>
    Private _PathGeo As New List(Of Windows.Media.PathGeometry)
    ''' <summary>
    ''' Spacing between consecutive layers; Redraw adds entry i after drawing layer i.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Public Property P1 As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property
    Public Property P2 As Double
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
    ''' <summary>
    ''' Leaves both lists empty and Position at (0,0); clone starts from this and then calls Redraw.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double)
        _width = W
        _height = H
        Call Redraw(W, H, NLayer, Distances, pp1, pp2)
    End Sub

    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal Ox As Double, ByVal Oy As Double)
        _width = W
        _height = H
        Call Redraw(W, H, NLayer, Distances, pp1, pp2, Ox, Oy)
    End Sub
    Public Property Width As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            _width = value
        End Set
    End Property

    Public Property Height As Double
        Get
            Return _height
        End Get
        Set(ByVal value As Double)
            _height = value
        End Set
    End Property
    Public Property Position As Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Windows.Point)
            _Position = value
        End Set
    End Property
    Public Property PathGeo As List(Of Windows.Media.PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of Windows.Media.PathGeometry))
            _PathGeo = value
        End Set
    End Property
    Public Property Distances As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds every layer from scratch, with Ox and Oy as the rectangle's top-left corner. Each
    ''' layer grows on all four sides by the sum of the spacings before it, so spacings 2 and 3 put
    ''' the layers 0, 2 and 5 units out. NLayer of zero or less leaves PathGeo empty, and NLayer 1
    ''' gives only the tabbed outline on the bare rectangle.
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val

        Dim TotalDistance As Double = 0
        PathGeo.Clear()
        Dim pf As Windows.Media.PathFigure

        For i As Integer = 0 To NLayer - 1
            Dim pathGeometry1 As New Windows.Media.PathGeometry()

            ' Inner layer: the grown rectangle, starting at its top-left corner and going down the
            ' left side first, with a last segment back to the start point that closes the figure.
            If i < NLayer - 1 Then
                pf = New Windows.Media.PathFigure
                pf.StartPoint = New Windows.Point(Ox - TotalDistance, Oy - TotalDistance)
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance, Oy + H + TotalDistance), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance, Oy + H + TotalDistance), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance, Oy - TotalDistance), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance, Oy - TotalDistance), True))
                pathGeometry1.Figures.Add(pf) ' K1
            Else


                ' Outer layer: each side carries a tab that starts P1 from both corners and stands
                ' out P2, with ends slanting outward at 45 degrees. With Oy 0, H 50, no offset, P1
                ' 10 and P2 4, the left tab's base runs from y 10 to 40, and its outer edge runs
                ' from y 6 to 44 at x Ox - 4.
                pf = New Windows.Media.PathFigure
                pf.StartPoint = New Windows.Point(Ox - TotalDistance, Oy - TotalDistance)

                'K2
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance, Oy - TotalDistance + P1), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance - P2, Oy - TotalDistance + P1 - P2), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance - P2, Oy + H + TotalDistance - P1 + P2), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance, Oy + H + TotalDistance - P1), True))
                ' The path visits each corner between two tabs: here bottom-left, then the bottom
                ' tab, bottom-right, the right tab, top-right and the top tab, ending back at the
                ' start.
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance, Oy + H + TotalDistance), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance + P1, Oy + H + TotalDistance), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance + P1 - P2, Oy + H + TotalDistance + P2), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance - P1 + P2, Oy + H + TotalDistance + P2), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance - P1, Oy + H + TotalDistance), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance, Oy + H + TotalDistance), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance, Oy + H + TotalDistance - P1), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance + P2, Oy + H + TotalDistance - P1 + P2), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance + P2, Oy - TotalDistance + P1 - P2), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance, Oy - TotalDistance + P1), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance, Oy - TotalDistance), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance - P1, Oy - TotalDistance), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + TotalDistance - P1 + P2, Oy - TotalDistance - P2), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance + P1 - P2, Oy - TotalDistance - P2), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance + P1, Oy - TotalDistance), True))
                pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - TotalDistance, Oy - TotalDistance), True))
                pathGeometry1.Figures.Add(pf)
            End If
            PathGeo.Add(pathGeometry1)
            ' A spacing is added only while another layer follows, so the outer layer's offset is
            ' the sum of the first NLayer - 1 entries. If the list is too short or Nothing, the
            ' exception is caught and the later layers keep the last offset reached.
            Try
                If i < NLayer - 1 Then TotalDistance += DistancesVal(i)
            Catch ex As Exception

            End Try

        Next
        ' The caller's list is kept by reference, so later changes to it show in Distances; clone
        ' passes its own copy here.
        _Distances = DistancesVal

        ' TotalDistance holds only the spacings the outer layer used, so Position lies P2 beyond
        ' the outer layer's start corner. For example, Ox 10, two layers, spacings 2 and 3, and P2
        ' 1 start the outer layer at 8 and put Position.X at 7.
        _Position = New Windows.Point(Ox - TotalDistance - P2, Oy - TotalDistance - P2)
    End Sub
    ''' <summary>
    ''' Copies the spacings into a new list and reruns Redraw at the origin recovered from Position,
    ''' so the copy gets new geometry. WithParameters, Cuttable, LargeVG and UseSeXSeY are not
    ''' copied and keep their defaults in the copy.
    ''' </summary>
    Function clone() As X018
        Dim a As X018 = New X018
        a.Width = Me.Width
        a.Height = Me.Height
        a.Position = Me.Position
        a.P1 = Me.P1
        a.P2 = Me.P2
        a.PathGeo.Clear()
        a.Distances.Clear()
        For Each D As Double In Me.Distances
            a.Distances.Add(D)
        Next
        Dim Total As Double
        ' Sums only the spacings Redraw used: NLayer - 1 of them, or fewer when the list is
        ' shorter, matching the catch in Redraw.
        For i As Integer = 0 To Math.Min(Me.PathGeo.Count - 1, Me.Distances.Count) - 1
            Total += Me.Distances(i)
        Next

        ' Adding back the first NLayer - 1 spacings, the ones Redraw subtracted, and P2 gives the
        ' old Ox. For example, Ox 10, two layers, spacings 2 and 3, and P2 1 give Position.X 7 and
        ' an origin of 7 + 2 + 1 = 10.
        a.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, a.Distances, Me.P1, Me.P2, Me.Position.X + Total + Me.P2, Me.Position.Y + Total + Me.P2)


        Return a
    End Function
    ''' <summary>
    ''' Unlike clone, this sums every entry in Distances, including any beyond NLayer - 1, and gives
    ''' the same offset on both axes.
    ''' </summary>
    Function OffsetOriginPosition() As Windows.Size
        Dim Total As Double
        For Each D As Double In Me.Distances
            Total += D
        Next
        ' This is the distance from the drawing origin back to Position when the list holds one
        ' spacing per layer after the first, e.g. 2 + 3 + 1 = 6 for three layers.
        Return New Windows.Size(Total + Me.P2, Total + Me.P2)
    End Function
    ''' <summary>
    ''' Twice the origin offset, because the outer outline grows on opposite sides of each axis:
    ''' spacings 2 and 3 with P2 1 give 12 by 12, so a 100 by 50 rectangle's outline spans 112 by
    ''' 62.
    ''' </summary>
    Function OffsetGlobalInternalSize() As Windows.Size
        Dim Total As Double
        For Each D As Double In Me.Distances
            Total += D
        Next
        Return New Windows.Size(Total * 2 + Me.P2 * 2, Total * 2 + 2 * Me.P2)
    End Function
End Class
