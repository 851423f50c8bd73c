' Builds WPF PathGeometry outlines for a W by H rectangle drawn as NLayer nested layers, each
' enlarged on all sides by the running sum of the distances. The outermost layer also carries a
' closed polyline from Varie.EllipsPoint, centred above it, and a frame P6 thick around
' everything, open above that shape. Redraw computes all geometry and Position. The parameterised
' constructors call it, and clone rebuilds a copy by recovering the origin through
' OffsetOriginPosition. The setters only store values; nothing is redrawn until Redraw is called.
Imports System.Windows.Media

<Serializable()> Public Class M007
    ''' <summary>
    ''' Values read by Redraw. P1 and P2 are passed to Varie.EllipsPoint and also size the box whose
    ''' centre places its points. P7 and P3 position that box, and P4 widens the frame opening
    ''' around it. P5 is the gap to the frame, and P6 is the frame thickness.
    ''' </summary>
    Private _P1, _P2, _P3, _P4, _P5, _P6, _P7 As Double
    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Top-left of the drawing as set by Redraw: the frame's left edge and the higher of frame top
    ''' and box top.
    ''' </summary>
    Private _Position As Windows.Point
    ''' <summary>
    ''' One geometry per layer, innermost first; the outermost also holds the polyline and the
    ''' frame.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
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
    ''' Leaves PathGeo empty and Position at (0,0) until Redraw is called, as clone does.
    ''' </summary>
    Public Sub New()
        WithParameters = True
        Me.Cuttable = True
        Me.LargeVG = False
        Me.UseSeXSeY = True
    End Sub
    ''' <summary>
    ''' Without Ox and Oy the origin is (0,0) through Redraw's defaults.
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
    ''' Draws each layer as a closed rectangle grown by xDistPrec per side. Example: W=100, H=50,
    ''' Ox=10, Oy=20, NLayer=3 and {2,3,4} give layer offsets 0, 2 and 5.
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
        Dim Epts As New List(Of Windows.Point)
        ' Clearing the existing list means repeated calls replace the drawing.
        _PathGeo.Clear()
        Dim centerX, centerY As Double
        Dim WMask, EMask, NMask, SMask As Double
        ' When NLayer is 0 or less, nothing is drawn and WMask stays 0, so Position.X becomes 0.
        For n As Integer = 0 To NLayer - 1
            fig = New PathFigure()
            fig.StartPoint = New Windows.Point(Ox - xDistPrec, Oy - xDistPrec)
            fig.Segments.Add(New LineSegment(New Windows.Point(Ox - xDistPrec, Oy + H + xDistPrec), True))
            fig.Segments.Add(New LineSegment(New Windows.Point(Ox + W + xDistPrec, Oy + H + xDistPrec), True))
            fig.Segments.Add(New LineSegment(New Windows.Point(Ox + W + xDistPrec, Oy - xDistPrec), True))
            fig.Segments.Add(New LineSegment(New Windows.Point(Ox - xDistPrec, Oy - xDistPrec), True))
            pathGeometr = New PathGeometry()
            pathGeometr.Figures.Add(fig)
            If n = NLayer - 1 Then

                Epts.Clear()
                ' Epts(0) below requires the returned list to be non-empty.
                Epts = Varie.EllipsPoint(Me.P1, Me.P2, 360)
                ' Centre of a P1 by P2 box whose left edge is P7 right of Ox and whose bottom is
                ' P3 above the outermost layer. With P7=40, P1=20, P2=1, P3=3 and xDistPrec=5 this
                ' is (50, -8.5) before Ox and Oy are added.
                centerX = Me.P7 + Me.P1 / 2
                centerY = -Me.P3 - Me.P2 / 2 - xDistPrec
                fig = New PathFigure()
                fig.StartPoint = New Windows.Point(centerX + Ox + Epts(0).X, centerY + Oy + Epts(0).Y)
                For i As Integer = 1 To Epts.Count - 1
                    fig.Segments.Add(New LineSegment(New Windows.Point(centerX + Ox + Epts(i).X, centerY + Oy + Epts(i).Y), True))
                Next
                ' Repeating the first point closes the polyline.
                fig.Segments.Add(New LineSegment(New Windows.Point(centerX + Ox + Epts(0).X, centerY + Oy + Epts(0).Y), True))
                pathGeometr.Figures.Add(fig)

                ' Frame bounds sit P5 + P6 outside the outermost layer on three sides, with the
                ' north edge placed so the P6 band is centred on the box's mid-height. In the
                ' example with P5=1, P6=2: WMask=2, EMask=118, NMask=10.5, SMask=78.
                WMask = Ox - xDistPrec - Me.P5 - Me.P6
                EMask = Ox + xDistPrec + Me.Width + Me.P5 + Me.P6
                NMask = Oy - xDistPrec - Me.P3 - Me.P2 / 2 - Me.P6 / 2
                SMask = Oy + xDistPrec + Me.Height + Me.P5 + Me.P6
                Dim X1Mask, X2Mask As Double
                ' The opening spans the box plus P4 on each side; P4=5 gives x from 45 to 75 in
                ' the example.
                X1Mask = Ox + Me.P7 - Me.P4
                X2Mask = Ox + Me.P7 + Me.P1 + Me.P4
                ' Traces the inner frame edge from X2Mask round to X1Mask, then the outer edge the
                ' other way back, giving a band P6 wide with a gap between X1Mask and X2Mask.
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
            ' A missing distance adds nothing. DistancesVal(NLayer - 1) is not added after the
            ' last layer is drawn.
            Try
                If n < NLayer - 1 Then xDistPrec += DistancesVal(n)
            Catch ex As Exception

            End Try
        Next
        ' Stores the caller's list object, so its later changes show through Distances and
        ' OffsetGlobalInternalSize.
        _Distances = DistancesVal
        ' The frame top is higher than the box top exactly when P6 > P2. The other branch can use
        ' xDistPrec because it was not increased after the last layer.
        If Me.P6 > Me.P2 Then
            _Position = New Windows.Point(WMask, NMask)
        Else
            _Position = New Windows.Point(WMask, Oy - xDistPrec - Me.P3 - Me.P2)
        End If

    End Sub
    ''' <summary>
    ''' Redraws with PathGeo.Count layers rather than copying geometry. The flags copied here
    ''' survive Redraw, and Redraw replaces this Position.
    ''' </summary>
    Public Function clone() As M007
        Dim res As New M007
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
        ' Example: three layers with {2,3,4} give 5; adding 5 and (3,4.5) to (2,10.5) returns
        ' (10,20). An undrawn source gives a sum of 0.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, _Distances.Count) - 1
            sumDist += _Distances(i)
        Next
        ' Only the distances before the outermost layer shift Position, so this yields the
        ' original Ox and Oy. Afterwards res keeps its own list with the entries copied above.
        res.Redraw(Me.Width, Me.Height, PathGeo.Count, res.Distances, Me.P1, Me.P2, Me.P3, Me.P4, Me.P5, Me.P6, Me.P7, Me.Position.X + sumDist + Me.OffsetOriginPosition.Width, Me.Position.Y + sumDist + Me.OffsetOriginPosition.Height)
        Return res
    End Function
    ''' <summary>
    ''' Uses the same branch as Redraw's Position. Example: P2=1, P3=3, P5=1, P6=2 gives (3, 4.5).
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
    ''' Sums all entries of Distances, including the last one, which Redraw never applies. Width is
    ''' 2(P5+P6) plus twice the sum. Height is twice the sum plus the top offset plus P5 + P6.
    ''' Example: {2,3,4} with P2=1, P3=3, P5=1, P6=2 gives 24 by 25.5.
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
