' Builds an outline with a corner point inset from each corner of the W×H area and a circular arc
' on each side that bulges out to that side's midpoint, and keeps one PathGeometry per layer in
' PathGeo. The parameterized constructors call Redraw, and clone calls it when this object has
' layers; Redraw is where the geometry is made and it also overwrites Width, Height, P1, Distances
' and Position. Each later layer is the same shape pushed outward by the running sum of the
' distances, so PathGeo(0) is the innermost outline and the last entry the outermost. The two
' Offset functions compare the first and last layers and need at least one layer.
Imports pco
Imports System.Windows.Media

<Serializable> _
Public Class X012

    ''' <summary>
    ''' Sets how far each arc's end points sit from the corner points along an edge, and also
    ''' shrinks both insets g1 and g2 by P1/4.
    ''' </summary>
    Property P1 As Double 'Smusso Hole

#Region "General"
    ''' <summary>
    ''' Indica che usa i parametri per il disegno con threshold
    ''' </summary>
    Property WithParameters As Boolean = True ' indica che usa i parametri per il disegno con threshold

    ''' <summary>
    ''' Indica la possibilita' di tagliare il cornicione
    ''' </summary>
    Property Cuttable As Boolean = True

    ''' <summary>
    ''' Indica il cornicione con vetro grande
    ''' </summary>
    Property LargeVG As Boolean = False

    ''' <summary>
    ''' Indica che deve usare Se e SeYSx
    ''' </summary>
    Property UseSeXSeY As Boolean = True

#End Region

    ''' <summary>
    ''' Leaves PathGeo empty and Position unset; the Offset functions fail on such an object until
    ''' Redraw has run.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Redraw sets the width and height again, so assigning them here does not change the result;
    ''' the outline is drawn from origin (0, 0).
    ''' </summary>
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1)
    End Sub

    ''' <summary>
    ''' Same as above, but the insets are measured from the origin (Ox, Oy).
    ''' </summary>
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, Ox As Double, Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, Ox, Oy)
    End Sub


#Region "PathGeo"
    Property Width As Double
    Property Height As Double
    Property Position As Windows.Point

    ''' <summary>
    ''' Redraw clears and refills this list; index 0 is the innermost layer.
    ''' </summary>
    Property PathGeo As New List(Of PathGeometry)

    ''' <summary> Distance from original shape </summary>
    Property Distances() As New List(Of Double)

    ''' <summary>
    ''' DistancesVal(i) is the gap added after layer i is drawn, so layer k lies outside layer 0 by
    ''' the sum of the first k distances. For example, with Distances {5, 10} and NLayer 3, the
    ''' offsets are 0, 5 and 15.
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), p1val As Double, Optional Ox As Double = 0, Optional Oy As Double = 0)
        ' Running outward offset of the layer being drawn; it is zero for the first layer.
        Dim CutL As Double = 0
        _width = W
        _height = H
        P1 = p1val
        PathGeo.Clear()

        ' 8.8888888889 is about 80/9, so with W=400, H=300 and P1=8 the insets are g1 = 45 - 2 =
        ' 43 (used along Y) and g2 = 33.75 - 2 = 31.75 (used along X).
        Dim g1 As Double = W / 8.8888888889 - P1 / 4

        Dim g2 As Double = H / 8.8888888889 - P1 / 4

        ' With WPF's downward Y axis, AngleBetween against (1, 0) is positive for points below the
        ' centre and negative for points above it.
        Dim firstVecX As New Windows.Vector(1, 0) 'Vettore x usato per identificare gli arc
        Dim VTHmin, VTHmax As Double
        Dim ArcRaggio As Double
        Dim ArcCenter, ArcP1, ArcP2, ArcP3 As Windows.Point
        Dim VecToArcP2, VecToArcP3 As Windows.Vector
        Dim PathFigure As PathFigure


        Dim lp As New List(Of Windows.Point)
        Dim lpRight As New List(Of Windows.Point)

        For iLayer = 0 To NLayer - 1
            PathFigure = New PathFigure
            ' Each figure starts at the top-left corner point, moved CutL outward in both X and Y.
            ' It then runs down the left side, along the bottom, up the right side and back along
            ' the top.
            PathFigure.StartPoint = New Windows.Point(Ox + g2 - CutL, Oy + g1 - CutL)
            lp.Add(New Windows.Point(Ox + g2, Oy + g1))
            ' The left arc runs from P1 below the top corner point to P1 above the bottom corner
            ' point and passes through the midpoint of the left edge.
            ArcP1 = New Windows.Point(Ox + g2, Oy + g1 + P1) 'P1 distanza dalla linea g1 sull'asse y
            ArcP2 = New Windows.Point(Ox + 0, Oy + H / 2) 'Punto all'asse della lastra
            ArcP3 = New Windows.Point(Ox + g2, Oy + H - g1 - P1)

            ' ArcoPer3Punti is relied on to fill ArcCenter and ArcRaggio with the circle through
            ' the three points, because both are read right after the call.
            Varie.ArcoPer3Punti(ArcP1, ArcP2, ArcP3, ArcCenter, ArcRaggio)
            ' If the circle is smaller than the inset, or the inset is not positive, no arc is
            ' added and the side becomes the straight segment to the next corner.
            If ArcRaggio >= g2 And g2 > 0 Then

                'mi baso sull'ampiezza "g2" per calcolare le coordinate *****
                Dim ygrip1 As Double = CutL + (ArcCenter.X - Ox - g2)
                ' The layer's arc is concentric with radius R+CutL and ends where it meets the
                ' vertical line x = Ox+g2-CutL; ygrip1 is the centre's distance to that line and
                ' xgrip1 is the half chord. For example, R=100, CutL=0 and a distance of 60 give
                ' 80.
                Dim xgrip1 As Double = Math.Sqrt((ArcRaggio + CutL) ^ 2 - ygrip1 ^ 2)

                ' These are the crossing points above and below the centre; the middle point is
                ' moved CutL further out.
                ArcP1 = New Windows.Point(ArcCenter.X - ygrip1, ArcCenter.Y - xgrip1)
                ArcP2 = New Windows.Point(Ox - CutL, Oy + H / 2)
                ArcP3 = New Windows.Point(ArcCenter.X - ygrip1, ArcCenter.Y + xgrip1)

                ArcRaggio = ArcRaggio + CutL
                VecToArcP2 = New Windows.Vector(ArcP1.X - ArcCenter.X, ArcP1.Y - ArcCenter.Y)
                VecToArcP3 = New Windows.Vector(ArcP3.X - ArcCenter.X, ArcP3.Y - ArcCenter.Y)

                ' The start angle is normalized into 0..360 and the end angle is left signed. For
                ' example, -150 becomes 210 with an end angle of 150, so stepping down from 210 to
                ' 150 passes through 180, which points left.
                VTHmin = Windows.Vector.AngleBetween(firstVecX, VecToArcP2)
                If VTHmin < 0 Then
                    VTHmin = 360 + VTHmin
                End If
                VTHmax = Windows.Vector.AngleBetween(firstVecX, VecToArcP3)
                ' Dividing the span by 99 lets i = 0..99 produce 100 points that include both
                ' ends.
                Dim delta As Double = Math.Abs((Math.Abs(VTHmax - VTHmin)) / 99)
                For i = 0 To 99
                    ' Each sampled point becomes a straight segment, so the arc is drawn as a
                    ' 99-segment polyline at angles VTHmin - delta*i.
                    PathFigure.Segments.Add(New LineSegment(Varie.getPointAtAngle(ArcCenter, ArcRaggio, VTHmin - delta * i), True))
                    lp.Add(Varie.getPointAtAngle(ArcCenter, ArcRaggio, VTHmin - delta * i))
                Next


            End If

            'SpigoloB
            PathFigure.Segments.Add(New LineSegment(New Windows.Point(Ox + g2 - CutL, Oy + H - g1 + CutL), True))
            lp.Add(New Windows.Point(Ox + g2, Oy + H - g1))

            ArcP1 = New Windows.Point(Ox + g2 + P1, Oy + H - g1) 'P1 distanza dalla linea g1 sull'asse y
            ArcP2 = New Windows.Point(Ox + W / 2, Oy + H) 'Punto all'asse della lastra
            ArcP3 = New Windows.Point(Ox + W - g2 - P1, Oy + H - g1)

            Varie.ArcoPer3Punti(ArcP1, ArcP2, ArcP3, ArcCenter, ArcRaggio)
            ' The bottom arc's angles are both positive (for example 120 down to 60, through 90,
            ' which points down), so no wrap is needed.
            If ArcRaggio >= g1 And g1 > 0 Then

                'mi baso sulla distanza g1-P1 per calcolare le coordinate *****
                Dim ygrip1 As Double = CutL + (Oy + H - g1 - ArcCenter.Y)
                ' This is the centre's distance to the horizontal line y = Oy+H-g1+CutL below it;
                ' xgrip1 is again the half chord of the offset circle.
                Dim xgrip1 As Double = Math.Sqrt((ArcRaggio + CutL) ^ 2 - ygrip1 ^ 2)

                ArcP1 = New Windows.Point(ArcCenter.X - xgrip1, ArcCenter.Y + ygrip1)
                ArcP2 = New Windows.Point(Ox + W / 2, Oy + H + CutL)
                ArcP3 = New Windows.Point(ArcCenter.X + xgrip1, ArcCenter.Y + ygrip1)

                ArcRaggio = ArcRaggio + CutL
                VecToArcP2 = New Windows.Vector(ArcP1.X - ArcCenter.X, ArcP1.Y - ArcCenter.Y)
                VecToArcP3 = New Windows.Vector(ArcP3.X - ArcCenter.X, ArcP3.Y - ArcCenter.Y)


                VTHmin = Windows.Vector.AngleBetween(firstVecX, VecToArcP2)
                If VTHmin < 0 Then
                    VTHmin = 360 + VTHmin
                End If
                VTHmax = Windows.Vector.AngleBetween(firstVecX, VecToArcP3)
                Dim delta As Double = Math.Abs((Math.Abs(VTHmax - VTHmin)) / 99)
                For i = 0 To 99
                    PathFigure.Segments.Add(New LineSegment(Varie.getPointAtAngle(ArcCenter, ArcRaggio, VTHmin - delta * i), True))
                    lp.Add(Varie.getPointAtAngle(ArcCenter, ArcRaggio, VTHmin - delta * i))
                Next
            End If

            'BottomRight
            PathFigure.Segments.Add(New LineSegment(New Windows.Point(Ox + W - g2 + CutL, Oy + H - g1 + CutL), True))
            lp.Add(New Windows.Point(Ox + W - g2, Oy + H - g1))

            ArcCenter = New Windows.Point(Ox + P1, H / 2)
            ArcRaggio = W - P1
            ' The first point is the lower one here, unlike the left side, so the right arc is
            ' walked upward and the path keeps its direction.
            ArcP1 = New Windows.Point(Ox + W - g2, Oy + H - g1 - P1) 'P1 distanza dalla linea g1 sull'asse y
            ArcP3 = New Windows.Point(Ox + W - g2, Oy + g1 + P1)
            ArcP2 = New Windows.Point(Ox + W, Oy + H / 2) 'Punto all'asse della lastra

            Varie.ArcoPer3Punti(ArcP1, ArcP2, ArcP3, ArcCenter, ArcRaggio)
            If ArcRaggio >= g2 And g2 > 0 Then

                'mi baso sulla distanza g2-P1 per calcolare le coordinate ****

                Dim ygrip1 As Double = CutL + (Ox + W - g2 - ArcCenter.X)
                ' The vertical line is x = Ox+W-g2+CutL, which lies to the right of the centre.
                Dim xgrip1 As Double = Math.Sqrt((ArcRaggio + CutL) ^ 2 - ygrip1 ^ 2)

                'è fatto in modo diverso rispetto a prima....

                ArcP1 = New Windows.Point(ArcCenter.X + ygrip1, ArcCenter.Y + xgrip1)
                ArcP2 = New Windows.Point(Ox + W + CutL, Oy + H / 2)
                ArcP3 = New Windows.Point(ArcCenter.X + ygrip1, ArcCenter.Y - xgrip1)

                ArcRaggio = ArcRaggio + CutL
                VecToArcP2 = New Windows.Vector(ArcP1.X - ArcCenter.X, ArcP1.Y - ArcCenter.Y)
                VecToArcP3 = New Windows.Vector(ArcP3.X - ArcCenter.X, ArcP3.Y - ArcCenter.Y)


                ' The angles cross zero (for example from 30 down to -30, through 0, which points
                ' right), and the start stays positive, so the step goes the right way without a
                ' wrap.
                VTHmin = Windows.Vector.AngleBetween(firstVecX, VecToArcP2)
                If VTHmin < 0 Then
                    VTHmin = 360 + VTHmin
                End If
                VTHmax = Windows.Vector.AngleBetween(firstVecX, VecToArcP3)
                Dim delta As Double = Math.Abs((Math.Abs(VTHmax - VTHmin)) / 99)
                For i = 0 To 99
                    PathFigure.Segments.Add(New LineSegment(Varie.getPointAtAngle(ArcCenter, ArcRaggio, VTHmin - delta * i), True))
                    lp.Add(Varie.getPointAtAngle(ArcCenter, ArcRaggio, VTHmin - delta * i))
                Next
            End If

            'TopRight
            PathFigure.Segments.Add(New LineSegment(New Windows.Point(Ox + W - g2 + CutL, Oy + g1 - CutL), True))
            lp.Add(New Windows.Point(Ox + W - g2, Oy + g1))

            ArcP1 = New Windows.Point(Ox + W - g2 - P1, Oy + g1) 'P1 distanza dalla linea g1 sull'asse y
            ArcP2 = New Windows.Point(Ox + W / 2, Oy + 0) 'Punto all'asse della lastra
            ArcP3 = New Windows.Point(Ox + g2 + P1, Oy + g1)

            Varie.ArcoPer3Punti(ArcP1, ArcP2, ArcP3, ArcCenter, ArcRaggio)
            If ArcRaggio >= g1 And g1 > 0 Then

                'mi baso sul'ampiezza g1 per calcolare le coordinate *****

                Dim ygrip1 As Double = CutL + (ArcCenter.Y - Oy - g1)
                Dim xgrip1 As Double = Math.Sqrt((ArcRaggio + CutL) ^ 2 - ygrip1 ^ 2)


                ArcP1 = New Windows.Point(ArcCenter.X + xgrip1, ArcCenter.Y - ygrip1)
                ArcP2 = New Windows.Point(Ox + W / 2, Oy - CutL)
                ArcP3 = New Windows.Point(ArcCenter.X - xgrip1, ArcCenter.Y - ygrip1)

                ArcRaggio = ArcRaggio + CutL
                VecToArcP2 = New Windows.Vector(ArcP1.X - ArcCenter.X, ArcP1.Y - ArcCenter.Y)
                VecToArcP3 = New Windows.Vector(ArcP3.X - ArcCenter.X, ArcP3.Y - ArcCenter.Y)


                ' Both angles are normalized here. For example, -60 becomes 300 and -120 becomes
                ' 240, so stepping from 300 to 240 passes through 270, which points up; leaving
                ' the end at -120 would make the span 420.
                VTHmin = Windows.Vector.AngleBetween(firstVecX, VecToArcP2)
                If VTHmin < 0 Then
                    VTHmin = 360 + VTHmin
                End If
                VTHmax = Windows.Vector.AngleBetween(firstVecX, VecToArcP3)
                If VTHmax < 0 Then
                    VTHmax = 360 + VTHmax
                End If
                Dim delta As Double = Math.Abs((Math.Abs(VTHmax - VTHmin)) / 99)
                For i = 0 To 99
                    PathFigure.Segments.Add(New LineSegment(Varie.getPointAtAngle(ArcCenter, ArcRaggio, VTHmin - delta * i), True))
                    lp.Add(Varie.getPointAtAngle(ArcCenter, ArcRaggio, VTHmin - delta * i))
                Next
            End If

            'TOPLeft
            PathFigure.Segments.Add(New LineSegment(New Windows.Point(Ox + g2 - CutL, Oy + g1 - CutL), True))

            ' The last segment ends at the start point, so the outline closes even with IsClosed
            ' at its default.
            Dim pg As New PathGeometry
            pg.Figures.Add(PathFigure)
            PathGeo.Add(pg)



            ' The distance is added after drawing, so the last entry used is index NLayer-1 and
            ' never moves a drawn layer. A missing entry throws, the exception is swallowed, CutL
            ' stays the same, and the next layer repeats the previous outline.
            Try
                CutL += DistancesVal.Item(iLayer)
            Catch ex As Exception
            End Try
        Next

        ' This stores the caller's list itself, so later changes to that list show up here.
        Distances = DistancesVal 'aggiorno le distanze
        ' If NLayer is below 1, PathGeo is empty and Item(-1) throws.
        Position = New Windows.Point(PathGeo.Item(PathGeo.Count - 1).Bounds.Left, PathGeo.Item(PathGeo.Count - 1).Bounds.Top)

    End Sub


    ''' <summary>
    ''' The copy is rebuilt through Redraw from the stored parameters. It is first drawn at
    ''' origin (0, 0) and then drawn again at the origin that makes its Position equal this one's.
    ''' An object with no layers copies only its stored values.
    ''' </summary>
    Public Function clone() As X012
        ' Only the geometry parameters are carried over; the flags in General keep their default
        ' values in the copy.
        Dim res As New X012

        res.Width = Me.Width
        res.Height = Me.Height
        res.Position = Me.Position
        res.P1 = Me.P1
        res.PathGeo.Clear()
        res.Distances.Clear()

        For Each d As Double In Me.Distances
            res.Distances.Add(d)
        Next

        If Me.PathGeo.Count > 0 Then
            ' Passing res.Distances makes Redraw keep the copy's own list instead of this
            ' object's. For example, if this Position is (85, 85) and the origin-0 draw lands at
            ' (-15, -15), the second draw uses origin (100, 100).
            res.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, res.Distances, Me.P1, 0, 0)
            res.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, res.Distances, Me.P1, Me.Position.X - res.Position.X, Me.Position.Y - res.Position.Y)
        End If
        Return res

    End Function


    ''' <summary>
    '''trova la differenza di misure fra il layer esterno e quello interno
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size
        ' For example, with Distances {5, 10} and three layers, the outer layer extends 15 past
        ' the inner one on every side, which gives (30, 30).
        Return New Windows.Size(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width), Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height))
    End Function
    ''' <summary>
    '''trova la differenza delle posizioni dell'origine
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        ' With the same layers, the top-left corners differ by (15, 15).
        Return New Windows.Size(Math.Abs(PathGeo(0).Bounds.TopLeft.X - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.X), Math.Abs(PathGeo(0).Bounds.TopLeft.Y - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.Y))
    End Function
#End Region

End Class
