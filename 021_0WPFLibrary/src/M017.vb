' Builds the outline of a rectangular piece as a stack of concentric WPF PathGeometry layers, each
' pushed outward on all sides by the running sum of the gap distances, where each corner is either
' square or cut by a concave circular notch. P3 to P6 choose the treatment per corner and P1 + P2
' is the base notch radius; a value of 2 also adds a closed wedge of radius P1 at that corner on
' the outermost layer. The constructors and clone all go through Redraw, which sets size,
' parameters, PathGeo, Distances and Position together, while the property setters only store
' values and never redraw.
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' M=Package  
''' 017=preset
''' </summary>
<Serializable()>
Public Class M017
    ''' <summary>
    ''' Corner selectors: P5 is the corner at (Ox, Oy), P6 at (Ox, Oy + H), P3 at (Ox + W, Oy + H)
    ''' and P4 at (Ox + W, Oy); 0 keeps it square, any other value notches it, and 2 adds the wedge
    ''' as well.
    ''' </summary>
    Dim _P1 As Double
    Dim _P2 As Double
    Dim _P3 As Double
    Dim _P4 As Double
    Dim _P5 As Double
    Dim _P6 As Double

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

    Dim _WithParameters As Boolean = True
    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property


    Dim _Cuttable As Boolean = True
    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property

    Dim _LargeVG As Boolean = False
    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property


    Dim _UseSeXSeY As Boolean = False
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves PathGeo and Distances empty and Position at (0, 0) until Redraw runs; clone starts
    ''' from this.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double),
                   pp1 As Double, pp2 As Double, pp3 As Double, pp4 As Double, pp5 As Double, pp6 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6)
    End Sub

    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double),
                   pp1 As Double, pp2 As Double, pp3 As Double, pp4 As Double, pp5 As Double, pp6 As Double, ByVal Ox As Double, ByVal Oy As Double)

        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, Ox, Oy)
    End Sub

    Dim _width As Double
    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal Value As Double)
            _width = Value
        End Set
    End Property
    Dim _height As Double
    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal Value As Double)
            _height = Value
        End Set
    End Property
    ''' <summary>
    ''' Set by Redraw to the top-left of the outermost layer's rectangle, not to the origin passed
    ''' in.
    ''' </summary>
    Dim _Position As System.Windows.Point
    Public Property Position() As System.Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal Value As System.Windows.Point)
            _Position = Value
        End Set
    End Property
    Dim _PathGeo As New List(Of PathGeometry)
    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal Value As List(Of PathGeometry))
            _PathGeo = Value
        End Set
    End Property
    Dim _Distances As New List(Of Double)
    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal Value As List(Of Double))
            _Distances = Value
        End Set
    End Property

    ''' <summary>
    ''' Layer 0 is the given rectangle and layer i is larger on every side by the sum of the first i
    ''' distances. Every notch center lies TotalGap outside its corner on both axes, and a layer's
    ''' notch radius is Filet + TotalGap - offset, so the arcs at one corner are concentric across
    ''' layers.
    ''' </summary>
    Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double),
                   p1val As Double, p2val As Double, p3val As Double, p4val As Double, p5val As Double, p6val As Double,
                   Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        P3 = p3val
        P4 = p4val
        P5 = p5val
        P6 = p6val
        Dim offset As Double = 0
        Dim Ds As New Double
        Dim Dx As Double
        Dim Dy As Double
        Dim TotalGap As Double
        ' Sums every entry, including any beyond the NLayer - 1 that offset uses, so extra entries
        ' move the notch centers further out.
        For Each dist In DistancesVal
            TotalGap += dist
        Next
        Dim Filet As Double = P1 + P2
        Dim Center As Point
        Dim PointA As Point
        Dim PointB As Point

        Dim VectorA As New Vector
        Dim VectorB As New Vector
        Dim VectorF As New Vector(1, 0)
        Dim Angle1 As Double
        Dim Angle2 As Double
        Dim AngleStep As Double


        PathGeo.Clear

        For i = 0 To NLayer - 1
            Dim Fig As PathFigure = New PathFigure()

            ' The start point must equal the end of the P5 arc so the figure closes: it lies on
            ' the left edge x = Ox - offset, the same point as PointB in the P5 block.
            If P5 = 0 Then
                Fig.StartPoint = New Point(Ox - offset, Oy - offset)
            Else
                Center = New Point(Ox - TotalGap, Oy - TotalGap)
                Ds = TotalGap - offset
                ' The radius minus Ds is always Filet, so the root stays real while Filet and Ds
                ' are not negative. Example: P1 6, P2 4, NLayer 2, distances {3}: on layer 0 Ds is
                ' 3, the radius 13 and the root sqrt(169 - 9), about 12.65; on layer 1 Ds is 0 and
                ' the root is 10.
                Dx = Math.Sqrt(Math.Pow(Filet + TotalGap - offset, 2) - Math.Pow(Ds, 2))
                Fig.StartPoint = New Point(Center.X + Ds, Center.Y + Dx)
            End If

            If P6 = 0 Then
                Fig.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + H + offset), True))
            Else
                ' PointA is where the notch circle crosses the left edge and PointB where it
                ' crosses the bottom edge; Dx and Dy swap roles from corner to corner.
                Center = New Point(Ox - TotalGap, Oy + H + TotalGap)
                Dx = TotalGap - offset
                Dy = Math.Sqrt(Math.Pow(Filet + TotalGap - offset, 2) - Math.Pow(Dx, 2))

                PointA = New Point(Center.X + Dx, Center.Y - Dy)
                PointB = New Point(Center.X + Dy, Center.Y - Dx)

                VectorA = New Vector(PointA.X - Center.X, PointA.Y - Center.Y)
                VectorB = New Vector(PointB.X - Center.X, PointB.Y - Center.Y)

                ' AngleBetween returns signed degrees from +X. With the example numbers PointA is
                ' at about -76.7 and PointB at about -13.3, so the arc runs from -76.7 up to
                ' -13.3.
                Angle1 = Vector.AngleBetween(VectorF, VectorA)
                Angle2 = Vector.AngleBetween(VectorF, VectorB)

                ' The points are generated by adding to Angle1, so the sweep must increase;
                ' subtracting 360 keeps it from running backward.
                If Angle1 > Angle2 Then
                    Angle1 = Angle1 - 360
                End If
                ' 99 steps for 100 points: j = 0 lands on Angle1 and j = 99 on Angle2.
                AngleStep = Math.Abs(Math.Abs(Angle2 - Angle1) / 99)

                For j = 0 To 99
                    Fig.Segments.Add(New LineSegment(Varie.getPointAtAngle(Center, Filet + TotalGap - offset, Angle1 + (AngleStep * j)), True))
                Next
            End If

            If P3 = 0 Then
                Fig.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + H + offset), True))
            Else
                ' Mirror of the P6 block: PointA lies on the bottom edge and PointB on the right
                ' edge.
                Center = New Point(Ox + W + TotalGap, Oy + H + TotalGap)
                Dx = TotalGap - offset
                Dy = Math.Sqrt(Math.Pow(Filet + TotalGap - offset, 2) - Math.Pow(Dx, 2))

                PointA = New Point(Center.X - Dy, Center.Y - Dx)
                PointB = New Point(Center.X - Dx, Center.Y - Dy)

                VectorA = New Vector(PointA.X - Center.X, PointA.Y - Center.Y)
                VectorB = New Vector(PointB.X - Center.X, PointB.Y - Center.Y)

                Angle1 = Vector.AngleBetween(VectorF, VectorA)
                Angle2 = Vector.AngleBetween(VectorF, VectorB)

                ' Example: on a layer where offset equals TotalGap, Dx is 0, PointA lies straight
                ' along -X and AngleBetween reports 180 while PointB is at -90; the shift turns
                ' 180 into -180, giving a 90-degree sweep from -180 to -90.
                If Angle1 > Angle2 Then
                    Angle1 = Angle1 - 360
                End If
                AngleStep = Math.Abs(Math.Abs(Angle2 - Angle1) / 99)

                For j = 0 To 99
                    Fig.Segments.Add(New LineSegment(Varie.getPointAtAngle(Center, Filet + TotalGap - offset, Angle1 + (AngleStep * j)), True))
                Next
            End If

            If P4 = 0 Then
                Fig.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy - offset), True))
            Else
                Center = New Point(Ox + W + TotalGap, Oy - TotalGap)
                ' Here Dy is the gap term and Dx the root, putting PointA on the right edge and
                ' PointB on the top edge.
                Dy = TotalGap - offset
                Dx = Math.Sqrt(Math.Pow(Filet + TotalGap - offset, 2) - Math.Pow(Dy, 2))
                PointA = New Point(Center.X - Dy, Center.Y + Dx)
                PointB = New Point(Center.X - Dx, Center.Y + Dy)

                VectorA = New Vector(PointA.X - Center.X, PointA.Y - Center.Y)
                VectorB = New Vector(PointB.X - Center.X, PointB.Y - Center.Y)

                Angle1 = Vector.AngleBetween(VectorF, VectorA)
                Angle2 = Vector.AngleBetween(VectorF, VectorB)

                If Angle1 > Angle2 Then
                    Angle1 = Angle1 - 360
                End If
                AngleStep = Math.Abs(Math.Abs(Angle2 - Angle1) / 99)

                For j = 0 To 99
                    Fig.Segments.Add(New LineSegment(Varie.getPointAtAngle(Center, Filet + TotalGap - offset, Angle1 + (AngleStep * j)), True))
                Next
            End If
            ' In the notched case PointB of this block is the start point set at the top of the
            ' loop, which closes the outline.
            If P5 = 0 Then
                Fig.Segments.Add(New LineSegment(New Point(Ox - offset, Oy - offset), True))
            Else
                Center = New Point(Ox - TotalGap, Oy - TotalGap)
                Dx = TotalGap - offset
                Dy = Math.Sqrt(Math.Pow(Filet + TotalGap - offset, 2) - Math.Pow(Dx, 2))
                PointA = New Point(Center.X + Dy, Center.Y + Dx)
                PointB = New Point(Center.X + Dx, Center.Y + Dy)

                VectorA = New Vector(PointA.X - Center.X, PointA.Y - Center.Y)
                VectorB = New Vector(PointB.X - Center.X, PointB.Y - Center.Y)

                Angle1 = Vector.AngleBetween(VectorF, VectorA)
                Angle2 = Vector.AngleBetween(VectorF, VectorB)

                If Angle1 > Angle2 Then
                    Angle1 = Angle1 - 360
                End If
                AngleStep = Math.Abs(Math.Abs(Angle2 - Angle1) / 99)

                For j = 0 To 99
                    Fig.Segments.Add(New LineSegment(Varie.getPointAtAngle(Center, Filet + TotalGap - offset, Angle1 + (AngleStep * j)), True))
                Next
            End If

            Dim vPG = New PathGeometry()
            vPG.Figures.Add(Fig)
            ' Wedges go only on the outermost layer, at corners whose parameter is exactly 2, into
            ' the same geometry as the outline. Each starts at the layer's corner, follows 100
            ' points of radius P1 over 90 degrees and returns to the corner. When the distances
            ' number exactly NLayer - 1, offset equals TotalGap here, so the corner is also the
            ' notch center and the wedge sits P2 inside the notch arc.
            If i = NLayer - 1 Then
                If P6 = 2 Then
                    Fig = New PathFigure()
                    Fig.StartPoint = New Point(Ox - offset, Oy + H + offset)
                    ' l is subtracted, so the angle falls from 0 to -90; the other corners use 270
                    ' to 180, 180 to 90 and 90 to 0.
                    Angle1 = 0
                    Angle2 = -90
                    AngleStep = Math.Abs(Math.Abs(Angle2 - Angle1) / 99)
                    ' Filet is reused as the wedge radius; nothing after this point reads the
                    ' notch radius.
                    Filet = P1
                    Center = Fig.StartPoint
                    For l = 0 To 99
                        Fig.Segments.Add(New LineSegment(Varie.getPointAtAngle(Center, Filet, Angle1 - (AngleStep * l)), True))
                    Next
                    Fig.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + H + offset), True))
                    vPG.Figures.Add(Fig)
                End If
                If P3 = 2 Then
                    Fig = New PathFigure()
                    Fig.StartPoint = New Point(Ox + W + offset, Oy + H + offset)
                    Angle1 = 270
                    Angle2 = 180
                    AngleStep = Math.Abs(Math.Abs(Angle2 - Angle1) / 99)
                    Filet = P1
                    Center = Fig.StartPoint
                    For l = 0 To 99
                        Fig.Segments.Add(New LineSegment(Varie.getPointAtAngle(Center, Filet, Angle1 - (AngleStep * l)), True))
                    Next
                    Fig.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + H + offset), True))
                    vPG.Figures.Add(Fig)
                End If
                If P4 = 2 Then
                    Fig = New PathFigure()
                    Fig.StartPoint = New Point(Ox + W + offset, Oy - offset)
                    Angle1 = 180
                    Angle2 = 90
                    AngleStep = Math.Abs(Math.Abs(Angle2 - Angle1) / 99)
                    Filet = P1
                    Center = Fig.StartPoint
                    For l = 0 To 99
                        Fig.Segments.Add(New LineSegment(Varie.getPointAtAngle(Center, Filet, Angle1 - (AngleStep * l)), True))
                    Next
                    Fig.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy - offset), True))
                    vPG.Figures.Add(Fig)
                End If
                If P5 = 2 Then
                    Fig = New PathFigure()
                    Fig.StartPoint = New Point(Ox - offset, Oy - offset)
                    Angle1 = 90
                    Angle2 = 0
                    AngleStep = Math.Abs(Math.Abs(Angle2 - Angle1) / 99)
                    Filet = P1
                    Center = Fig.StartPoint
                    For l = 0 To 99
                        Fig.Segments.Add(New LineSegment(Varie.getPointAtAngle(Center, Filet, Angle1 - (AngleStep * l)), True))
                    Next
                    Fig.Segments.Add(New LineSegment(New Point(Ox - offset, Oy - offset), True))
                    vPG.Figures.Add(Fig)
                End If
            End If
            PathGeo.Add(vPG)
            ' A list shorter than NLayer - 1 raises here. The error is swallowed, offset stops
            ' growing, and the remaining layers fall on the last one.
            Try
                If i < NLayer - 1 Then offset += DistancesVal(i)
            Catch ex As Exception

            End Try
        Next
        ' Keeps the caller's list by reference, so later edits to that list show through
        ' Distances; clone passes a fresh copy.
        _Distances = DistancesVal
        ' offset is now the last drawn layer's. Example: NLayer 2 and distances {3, 5} draw layers
        ' at offsets 0 and 3, and Position becomes (Ox - 3, Oy - 3).
        _Position = New Point(Ox - offset, Oy - offset)
    End Sub

    ''' <summary>
    ''' Rebuilds the geometry instead of copying it. Adding back the first PathGeo.Count - 1
    ''' distances, as Redraw's offset sums them, gives the original origin. With 2 layers and {3,
    ''' 5}, Position.X + 3 = Ox.
    ''' </summary>
    Function clone() As M017
        Dim Risp As New M017
        Risp.Width = Width
        Risp.Height = Height
        Risp.Position = Position
        Risp.P1 = P1
        Risp.P2 = P2
        Risp.Cuttable = Cuttable
        Risp.WithParameters = WithParameters
        Risp.LargeVG = LargeVG
        Risp.UseSeXSeY = UseSeXSeY
        Risp.PathGeo.Clear
        Risp.Distances.Clear
        For Each el In Distances
            Risp.Distances.Add(el)
        Next
        Dim TotalGap As Double
        ' Math.Min keeps the index inside a list shorter than the layer count; with no geometry
        ' nothing is summed, Redraw draws zero layers and Position stays as copied.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            TotalGap += Distances(i)
        Next
        Risp.Redraw(Width,
                    Height,
                    PathGeo.Count,
                    Risp.Distances,
                    P1,
                    P2,
                    P3,
                    P4,
                    P5,
                    P6,
                    Position.X + TotalGap,
                    Position.Y + TotalGap)

        Return Risp
    End Function

    ''' <summary>
    ''' Restituisce of corretto della posizione in base alla quote 
    ''' </summary>
    Function OffsetOriginPosition() As System.Windows.Size
        ' of1 is how far P1 + P2 exceeds the width when a right-hand corner (P3 or P4) is notched,
        ' floored at 0. Example: P1 6, P2 4, Width 8 and P3 1 give 2; Width 12 gives 0.
        Dim of1 As Double = 0
        If P3 <> 0 Or P4 <> 0 Then
            of1 = P1 + P2 - Width
            If of1 < 0 Then of1 = 0
        End If
        Dim of2 As Double = 0
        ' Same check against the height for the two bottom corners, P3 and P6.
        If P3 <> 0 Or P6 <> 0 Then
            of2 = P1 + P2 - Height
            If of2 < 0 Then of2 = 0
        End If
        Return New System.Windows.Size(of1, of2)
    End Function

End Class
