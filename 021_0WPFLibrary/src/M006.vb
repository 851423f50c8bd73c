' Builds WPF PathGeometry outlines for a W by H rectangle drawn as NLayer nested layers, each
' pushed outward on all sides by the running sum of the distances. The outermost layer also
' carries a P1 by P2 box above it and a frame P6 thick around everything, left open above the box.
' Redraw is where geometry and Position are computed: the parameterised constructors call it, and
' clone calls it again after recovering the origin from Position through OffsetOriginPosition. The
' property setters only store values, so PathGeo stays as last drawn until Redraw runs again.
Imports System.Windows.Media

<Serializable()> Public Class M006
    ''' <summary>
    ''' Shape values read by Redraw. P1 and P2 size the box, P7 places its left edge right of Ox,
    ''' and P3 is its gap above the outermost layer. P4 widens the frame opening on each side of the
    ''' box, P5 is the gap between the outermost layer and the frame, and P6 is the frame thickness.
    ''' </summary>
    Private _P1, _P2, _P3, _P4, _P5, _P6, _P7 As Double
    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Set by Redraw to the top-left of the drawing: the frame's left edge, and the higher of the
    ''' frame top and the box top.
    ''' </summary>
    Private _Position As Windows.Point
    ''' <summary>
    ''' One geometry per layer, innermost first; only the last one also holds the box and frame
    ''' figures.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' Entry n is added after layer n is drawn, so layer k is enlarged by the sum of entries 0 to
    ''' k-1.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Private _WithParameters As Boolean
    Private _Cuttable As Boolean
    Private _LargeVG As Boolean
    Private _UseSeXSeY As Boolean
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
    Public Property P6() As Double
        Get
            Return _P6
        End Get
        Set(ByVal value As Double)
            _P6 = value
        End Set
    End Property
    Public Property P7() As Double
        Get
            Return _P7
        End Get
        Set(ByVal value As Double)
            _P7 = value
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
    ''' <summary>
    ''' Leaves PathGeo empty and Position at (0,0); clone starts from this and then calls Redraw.
    ''' </summary>
    Public Sub New()
        WithParameters = True
        Me.Cuttable = True
        Me.LargeVG = False
        Me.UseSeXSeY = True
    End Sub
    ''' <summary>
    ''' Omitting Ox and Oy lets Redraw's optional defaults put the origin at (0,0).
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal pp6 As Double, ByVal pp7 As Double)
        WithParameters = True
        Me.Cuttable = True
        Me.LargeVG = False
        Me.UseSeXSeY = True
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7)
    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal pp6 As Double, ByVal pp7 As Double, ByVal Ox As Double, ByVal Oy As Double)
        WithParameters = True
        Me.Cuttable = True
        Me.LargeVG = False
        Me.UseSeXSeY = True
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7, Ox, Oy)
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
    Public Property Position() As Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Windows.Point)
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
    ''' Each layer is a closed rectangle enlarged by xDistPrec on every side. Example: W=100, H=50,
    ''' Ox=10, Oy=20, NLayer=3 and distances {2,3,4} give layers (10,20)-(110,70), (8,18)-(112,72)
    ''' and (5,15)-(115,75).
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, ByVal p4val As Double, ByVal p5val As Double, ByVal p6val As Double, ByVal p7val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        Me.P1 = p1val
        Me.P2 = p2val
        Me.P3 = p3val
        Me.P4 = p4val
        Me.P5 = p5val
        Me.P6 = p6val
        Me.P7 = p7val
        Dim fig As PathFigure
        Dim pathGeometr As PathGeometry
        Dim xDistPrec As Double = 0
        Dim xDistLast As Double = 0
        ' Clearing the existing list makes each call replace the drawing rather than append to it.
        _PathGeo.Clear()
        Dim WMask, EMask, NMask, SMask As Double

        ' With NLayer of 0 or less nothing is drawn and the mask bounds stay 0, so Position.X ends
        ' as 0.
        For n As Integer = 0 To NLayer - 1
            fig = New PathFigure()
            fig.StartPoint = New Windows.Point(Ox - xDistPrec, Oy - xDistPrec)
            fig.Segments.Add(New LineSegment(New Windows.Point(Ox - xDistPrec, Oy + H + xDistPrec), True))
            fig.Segments.Add(New LineSegment(New Windows.Point(Ox + W + xDistPrec, Oy + H + xDistPrec), True))
            fig.Segments.Add(New LineSegment(New Windows.Point(Ox + W + xDistPrec, Oy - xDistPrec), True))
            fig.Segments.Add(New LineSegment(New Windows.Point(Ox - xDistPrec, Oy - xDistPrec), True))
            pathGeometr = New PathGeometry()
            pathGeometr.Figures.Add(fig)
            ' xDistLast keeps the outermost layer's offset because the Try below still adds one
            ' more distance after this layer.
            If n = NLayer - 1 Then
                xDistLast = xDistPrec
                ' Box P1 wide and P2 tall whose left edge is P7 right of Ox and whose bottom sits
                ' P3 above the outermost layer's top edge.
                fig = New PathFigure()
                'top
                fig.StartPoint = New Windows.Point(Ox + Me.P7, Oy - xDistPrec - Me.P3 - Me.P2)
                fig.Segments.Add(New LineSegment(New Windows.Point(Ox + Me.P7, Oy - xDistPrec - Me.P3), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(Ox + Me.P1 + Me.P7, Oy - xDistPrec - Me.P3), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(Ox + Me.P1 + Me.P7, Oy - xDistPrec - Me.P3 - Me.P2), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(Ox + Me.P7, Oy - xDistPrec - Me.P3 - Me.P2), True))
                pathGeometr.Figures.Add(fig)
                'bottom
                WMask = Ox - xDistPrec - Me.P5 - Me.P6
                ' The frame lies P5 + P6 beyond the outermost layer on the west, east and south.
                ' Its north edge is set so the P6 band is centred on the box's mid-height.
                ' Continuing the example with P2=1, P3=3, P5=1, P6=2: WMask=2, EMask=118,
                ' NMask=10.5, SMask=78, and the box spans y 11 to 12.
                EMask = Ox + xDistPrec + Me.Width + Me.P5 + Me.P6
                NMask = Oy - xDistPrec - Me.P3 - Me.P2 / 2 - Me.P6 / 2
                SMask = Oy + xDistPrec + Me.Height + Me.P5 + Me.P6
                Dim X1Mask, X2Mask As Double
                ' The opening spans the box plus P4 on each side. With P7=40, P1=20, P4=5 it runs
                ' from x=45 to x=75.
                X1Mask = Ox + Me.P7 - Me.P4
                X2Mask = Ox + Me.P7 + Me.P1 + Me.P4
                ' One outline traces the frame's inner edge from X2Mask round to X1Mask, steps out
                ' to the outer edge, and traces that back the other way to X2Mask. The filled band
                ' is therefore P6 wide and open between X1Mask and X2Mask.
                fig = New PathFigure()
                fig.StartPoint = New Windows.Point(X2Mask, NMask + Me.P6)

                fig.Segments.Add(New LineSegment(New Windows.Point(EMask - Me.P6, NMask + Me.P6), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(EMask - Me.P6, SMask - Me.P6), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(WMask + Me.P6, SMask - Me.P6), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(WMask + Me.P6, NMask + Me.P6), True))

                fig.Segments.Add(New LineSegment(New Windows.Point(X1Mask, NMask + Me.P6), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(X1Mask, NMask), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(WMask, NMask), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(WMask, SMask), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(EMask, SMask), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(EMask, NMask), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(X2Mask, NMask), True))
                fig.Segments.Add(New LineSegment(New Windows.Point(X2Mask, NMask + Me.P6), True))
                pathGeometr.Figures.Add(fig)
            End If
            PathGeo.Add(pathGeometr)
            ' A Nothing list or an index past its end throws here and is swallowed, so that layer
            ' adds no growth.
            Try
                xDistPrec += DistancesVal(n)
            Catch ex As Exception

            End Try
        Next
        ' Keeps the caller's list object itself, so later changes to that list show in Distances
        ' and OffsetGlobalInternalSize.
        _Distances = DistancesVal
        ' The frame top lies above the box top exactly when P6 > P2. In the example 10.5 is above
        ' 11, so Position = (2, 10.5).
        If Me.P6 > Me.P2 Then
            _Position = New Windows.Point(WMask, NMask)
        Else
            _Position = New Windows.Point(WMask, Oy - xDistLast - Me.P3 - Me.P2)
        End If

    End Sub
    ''' <summary>
    ''' Redraws with the same layer count, PathGeo.Count, instead of copying geometry. Redraw leaves
    ''' the flags set below untouched, and it replaces the Position assigned here.
    ''' </summary>
    Public Function clone() As M006
        Dim res As New M006
        res.Width = Me.Width
        res.Height = Me.Height
        res.Position = Me.Position

        res.P1 = Me.P1
        res.P2 = Me.P2
        res.P3 = Me.P3
        res.P4 = Me.P4
        res.P5 = Me.P5
        res.P6 = Me.P6
        res.P7 = Me.P7
        res.Cuttable = Me.Cuttable
        res.WithParameters = Me.WithParameters
        res.LargeVG = Me.LargeVG
        res.UseSeXSeY = Me.UseSeXSeY
        res.PathGeo.Clear()
        res.Distances.Clear()
        For Each d As Double In _Distances
            res.Distances.Add(d)
        Next
        Dim sumDist As Double
        ' Example: three layers with {2,3,4} sum 2+3=5. From (2,10.5) with offset (3,4.5) this
        ' gives Ox=10, Oy=20. An undrawn source gives a negative bound and a sum of 0.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, _Distances.Count) - 1
            sumDist += _Distances(i)
        Next
        ' Adding the drawn growth (the first NLayer - 1 distances) and OffsetOriginPosition to
        ' Position yields the original Ox and Oy. Redraw then keeps res on its own list with the
        ' entries copied above.
        res.Redraw(Me.Width, Me.Height, PathGeo.Count, res.Distances, Me.P1, Me.P2, Me.P3, Me.P4, Me.P5, Me.P6, Me.P7, Me.Position.X + sumDist + Me.OffsetOriginPosition.Width, Me.Position.Y + sumDist + Me.OffsetOriginPosition.Height)
        Return res
    End Function
    ''' <summary>
    ''' Matches Redraw's Position branch. Across it is P5 + P6. Down it is either half the box plus
    ''' half the frame plus P3, or the full box height plus P3. Example: P2=1, P3=3, P5=1, P6=2
    ''' gives (3, 4.5).
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        Dim pY As Double
        If Me.P6 > Me.P2 Then
            pY = Me.P3 + Me.P2 / 2 + Me.P6 / 2
        Else
            pY = Me.P3 + Me.P2
        End If

        Return New Windows.Size(Me.P5 + Me.P6, pY)
    End Function
    ''' <summary>
    ''' Sums every entry of Distances, including any entry past the drawn layers. Width is twice
    ''' that sum plus twice P5 + P6. Height is twice the sum plus the top offset from
    ''' OffsetOriginPosition's branch plus P5 + P6. Example: {2,3,4}, P2=1, P3=3, P5=1, P6=2 gives
    ''' 24 by 25.5.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size
        Dim s As Double
        For Each d As Double In Me.Distances
            s += d
        Next
        Dim sZ As Double
        If Me.P6 > Me.P2 Then
            sZ = 2 * s + Me.P3 + Me.P2 / 2 + Me.P6 / 2 + P5 + P6
        Else
            sZ = 2 * s + Me.P3 + Me.P2 + P5 + P6
        End If
        Return New Windows.Size(Me.P5 * 2 + Me.P6 * 2 + s * 2, sZ)
    End Function
End Class
