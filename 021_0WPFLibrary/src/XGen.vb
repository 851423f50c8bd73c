' Builds layered WPF outlines: each class turns a width, height, three shape parameters and a list
' of gaps into one closed PathGeometry per layer, kept in PathGeo, with each layer set off from
' the first by the running sum of the gaps before it. X010 builds layer 0 from an upper arc and a
' lower arc (or straight edges) and derives every later layer by offsetting layer 0's vertex list.
' X011 computes each layer directly from circles and lines pushed out by that sum. Redraw clears
' and refills PathGeo and then sets Position, and clone rebuilds a copy by recovering the origin
' from Position before calling Redraw again.
Imports System.Windows
Imports System.Windows.Media

<Serializable()>
Public Class X010
    Private _P1 As Double
    Private _P2 As Double
    Private _P3 As Double

    Private _width As Double
    Private _height As Double
    Private _Position As Point
    ''' <summary>
    ''' One PathGeometry per layer, index 0 being the un-offset shape; Redraw clears and refills
    ''' this same list, so outside references to it see the new layers.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' After Redraw this is the very list the caller passed in, not a copy, so later changes made
    ''' by the caller show up here.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Private _WithParameters As Boolean = True

    Private _Cuttable As Boolean = True
    Private _LargeVG As Boolean = False
    ''' <summary>
    ''' Defaults to True here, while X011 defaults the same flag to False.
    ''' </summary>
    Private _UseSeXSeY As Boolean = True

    Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property

    Property P2() As Double
        Get
            Return _P2
        End Get
        Set(ByVal value As Double)
            _P2 = value
        End Set
    End Property

    Property P3() As Double
        Get
            Return _P3
        End Get
        Set(ByVal value As Double)
            _P3 = value
        End Set
    End Property

    Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property

    Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property

    Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property

    Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves PathGeo empty, so OffsetGlobalInternalSize, OffsetOriginPosition and clone throw
    ''' until Redraw has produced at least one layer.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Builds the layers immediately with the origin at (0, 0); NLayer must be at least 1 because
    ''' Redraw ends by reading the last layer's bounds.
    ''' </summary>
    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3)
    End Sub

    ''' <summary>
    ''' Same as the previous constructor but places the origin at (Ox, Oy).
    ''' </summary>
    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal Ox As Double, ByVal Oy As Double)

        _width = W
        _height = H

        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, Ox, Oy)

    End Sub

    Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            _width = value
        End Set
    End Property

    Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal value As Double)
            _height = value
        End Set
    End Property

    Property Position() As Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Point)
            _Position = value
        End Set
    End Property

    Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property

    Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds all layers from scratch: layer 0 is a closed figure with an upper edge reaching Oy
    ''' + H and a lower edge on Oy that is P3 wide and centred on W / 2, and layer k offsets layer
    ''' 0's vertices by DistancesVal(0) + ... + DistancesVal(k - 1).
    ''' </summary>
    Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)

        _width = W
        _height = H

        P1 = p1val
        P2 = p2val
        P3 = p3val
        ' A non-positive P3 falls back to 3; the property itself is overwritten, so callers read
        ' back 3.
        If P3 <= 0 Then P3 = 3

        ' Running offset for the current layer; it is still 0 while layer 0 is built and grows
        ' after each layer.
        Dim RaggioComulatoTotale As Double = 0

        _PathGeo.Clear()

        Dim Center1 As New Point()
        Dim Raggio1 As Double
        Dim aCenter1 As Vector
        Dim bCenter1 As Vector
        ' The upper arc runs from the left end (Ox, Oy + H - P1) through the midpoint at Oy + H to
        ' the right end; with P1 = 0 the ends lie on Oy + H and two straight segments are used
        ' instead.
        Dim CSX As New Point(Ox, Oy + H - P1)
        Dim CTP As New Point(Ox + W / 2, Oy + H)
        Dim CDX As New Point(Ox + W, Oy + H - P1)
        ' The centre, radius and radius vectors are only filled when P1 is positive; otherwise
        ' they keep their default values.
        If P1 > 0 Then
            ArcoPer3Punti(CSX, CTP, CDX, Center1, Raggio1)
            aCenter1 = New Vector(CSX.X - Center1.X, CSX.Y - Center1.Y)
            bCenter1 = New Vector(CDX.X - Center1.X, CDX.Y - Center1.Y)
        End If

        Dim Center2 As New Point()
        Dim Raggio2 As Double
        Dim aCenter2 As Vector
        Dim bCenter2 As Vector
        ' The lower edge's ends sit (W - P3) / 2 in from each side, so they are P3 apart; for W =
        ' 100 and P3 = 3 they are at Ox + 51.5 and Ox + 48.5, listed right to left so the outline
        ' returns leftwards after the upper arc.
        Dim CSX2 As New Point(Ox + (W - P3) / 2 + P3, Oy)
        Dim CTP2 As New Point(Ox + W / 2, Oy + P2)
        Dim CDX2 As New Point(Ox + (W - P3) / 2, Oy)

        If P2 > 0 Then
            ArcoPer3Punti(CSX2, CTP2, CDX2, Center2, Raggio2)
            aCenter2 = New Vector(CSX2.X - Center2.X, CSX2.Y - Center2.Y)
            bCenter2 = New Vector(CDX2.X - Center2.X, CDX2.Y - Center2.Y)
        End If

        Dim VectorOrigine As New Vector(1, 0)
        Dim angoloiniziale As Double
        Dim anglestep As Double
        Dim PercorsoFiguraLayer As PathFigure

        Dim ListaPuntiBase As New List(Of Point)
        Dim ListaPuntiNuovi As New List(Of Point)

        For count As Integer = 0 To NLayer - 1

            If count = 0 Then
                angoloiniziale = Vector.AngleBetween(VectorOrigine, aCenter1)
                If angoloiniziale < 0 Then angoloiniziale = 360 + angoloiniziale
                ' Spreads 100 sample points over the upper arc: 99 equal angle steps, walking from
                ' the left end's angle by subtraction.
                anglestep = Math.Abs(Math.Abs(Vector.AngleBetween(VectorOrigine, bCenter1) - angoloiniziale) / 99)
                PercorsoFiguraLayer = New PathFigure
                ' Seeds the vertex list with the lower edge's left end, the point where the figure
                ' also closes, so it is the first vertex every later layer offsets.
                ListaPuntiBase.Add(New Point(Ox + (W - P3) / 2, Oy))

                If P1 > 0 Then
                    For i = 0 To 99
                        PercorsoFiguraLayer.Segments.Add(New LineSegment(getPointAtAngle(Center1, Raggio1, angoloiniziale - anglestep * i), True))
                        ListaPuntiBase.Add(getPointAtAngle(Center1, Raggio1, angoloiniziale - anglestep * i))
                    Next
                Else
                    PercorsoFiguraLayer.Segments.Add(New LineSegment(New Point(Ox, Oy + H), True))
                    PercorsoFiguraLayer.Segments.Add(New LineSegment(New Point(Ox + W, Oy + H), True))
                    ListaPuntiBase.Add(New Point(Ox, Oy + H))
                    ListaPuntiBase.Add(New Point(Ox + W, Oy + H))
                End If


                ' For the lower arc both angles are mapped into 0..360 and the end is pushed past
                ' the start so the walk increases; a start of 350 and an end of 10 become 350 and
                ' 370, giving 20 / 99 degrees per step.
                angoloiniziale = Vector.AngleBetween(VectorOrigine, aCenter2)
                If angoloiniziale < 0 Then angoloiniziale = 360 + angoloiniziale
                Dim angolofinale As Double = Vector.AngleBetween(VectorOrigine, bCenter2)
                If angolofinale < 0 Then angolofinale = 360 + angolofinale
                If angolofinale < angoloiniziale Then angolofinale = angolofinale + 360
                anglestep = (angolofinale - angoloiniziale) / 99

                If P2 > 0 Then
                    For i = 0 To 99
                        PercorsoFiguraLayer.Segments.Add(New LineSegment(getPointAtAngle(Center2, Raggio2, angoloiniziale + anglestep * i), True))
                        ListaPuntiBase.Add(getPointAtAngle(Center2, Raggio2, angoloiniziale + anglestep * i))
                    Next
                Else
                    PercorsoFiguraLayer.Segments.Add(New LineSegment(New Point(Ox + W - (W - P3) / 2, Oy), True))
                    PercorsoFiguraLayer.Segments.Add(New LineSegment(New Point(Ox + (W - P3) / 2, Oy), True))
                    ListaPuntiBase.Add(New Point(Ox + W - (W - P3) / 2, Oy))
                    ListaPuntiBase.Add(New Point(Ox + (W - P3) / 2, Oy))
                End If

                ' The last segment ends at the lower edge's left end, so using it as StartPoint
                ' makes the figure begin and end at the same point.
                PercorsoFiguraLayer.StartPoint = DirectCast(PercorsoFiguraLayer.Segments(PercorsoFiguraLayer.Segments.Count - 1), LineSegment).Point
                ' Drops that final vertex because it repeats the seed at index 0; later layers add
                ' their own closing segment back to the first vertex.
                ListaPuntiBase.RemoveAt(ListaPuntiBase.Count - 1)


                Dim pg As New PathGeometry
                pg.Figures.Add(PercorsoFiguraLayer)

                _PathGeo.Add(pg)


            Else

                ' Every later layer offsets the whole vertex list of layer 0 by the cumulative
                ' distance, so all layers share the same vertex count and order.
                ListaPuntiNuovi.Clear()
                For i = 0 To ListaPuntiBase.Count - 1
                    ListaPuntiNuovi.Add(GetParallelPoint(ListaPuntiBase, i, RaggioComulatoTotale, True))
                Next

                PercorsoFiguraLayer = New PathFigure

                PercorsoFiguraLayer.StartPoint = ListaPuntiNuovi(0)
                For i = 1 To ListaPuntiNuovi.Count - 1
                    PercorsoFiguraLayer.Segments.Add(New LineSegment(ListaPuntiNuovi(i), True))
                Next
                ' This explicit segment back to the first vertex closes the polygon, since
                ' IsClosed is left at its default of False.
                PercorsoFiguraLayer.Segments.Add(New LineSegment(ListaPuntiNuovi(0), True))
                Dim pg As New PathGeometry
                pg.Figures.Add(PercorsoFiguraLayer)

                _PathGeo.Add(pg)

            End If
            ' One gap is consumed per layer; when DistancesVal is shorter than NLayer or is
            ' Nothing, the exception is swallowed and the remaining layers keep the last offset
            ' reached.
            Try
                RaggioComulatoTotale += DistancesVal(count)
            Catch ex As Exception

            End Try

        Next

        ' Stores the caller's list itself; Position then comes from the outermost layer's bounding
        ' box, which throws when NLayer is 0 because PathGeo is empty.
        _Distances = DistancesVal

        'posizione
        _Position = New Point(PathGeo(PathGeo.Count - 1).Bounds.Left, PathGeo(PathGeo.Count - 1).Bounds.Top)

    End Sub

    ''' <summary>
    ''' Copies the scalars and a fresh list of gaps, but not the four flags, so the copy has their
    ''' defaults; the origin given to Redraw is Position plus the gap between the first and last
    ''' layers' top-left corners.
    ''' </summary>
    Function clone() As X010
        Dim NewProfile As X010 = New X010
        NewProfile.Width = Width
        NewProfile.Height = Height

        NewProfile.Position = Position
        NewProfile.P1 = P1
        NewProfile.P2 = P2
        NewProfile.P3 = P3

        NewProfile.PathGeo.Clear()
        NewProfile.Distances.Clear()

        For Each d As Double In Distances
            NewProfile.Distances.Add(d)
        Next

        NewProfile.Redraw(Width, Height, PathGeo.Count, NewProfile.Distances, P1, P2, P3, Position.X + OffsetOriginPosition.Width, Position.Y + OffsetOriginPosition.Height)

        Return NewProfile

    End Function

    ''' <summary>
    ''' Absolute size difference between the first and last layers' bounds; a 100 by 50 first layer
    ''' and a 110 by 60 last layer give 10 by 10.
    ''' </summary>
    Function OffsetGlobalInternalSize() As Size

        Return New Size(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width), Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height))

    End Function

    ''' <summary>
    ''' Absolute distance between the top-left corners of the first and last layers' bounds, which
    ''' clone adds to Position.
    ''' </summary>
    Function OffsetOriginPosition() As Size

        Return New Size(Math.Abs(PathGeo(0).Bounds.TopLeft.X - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.X), Math.Abs(PathGeo(0).Bounds.TopLeft.Y - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.Y))

    End Function

End Class

<Serializable()>
Public Class X011
    Private _P1 As Double
    Private _P2 As Double
    Private _P3 As Double


    Private _width As Double
    Private _height As Double
    Private _Position As Point
    Private _PathGeo As New List(Of PathGeometry)
    Private _Distances As New List(Of Double)
    Private _WithParameters As Boolean = True

    Private _Cuttable As Boolean = True
    Private _LargeVG As Boolean = False
    Private _UseSeXSeY As Boolean = False


    Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property

    Property P2() As Double
        Get
            Return _P2
        End Get
        Set(ByVal value As Double)
            _P2 = value
        End Set
    End Property

    Property P3() As Double
        Get
            Return _P3
        End Get
        Set(ByVal value As Double)
            _P3 = value
        End Set
    End Property

    Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property

    Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property

    Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property

    Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    Sub New()

    End Sub

    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double)

        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3)

    End Sub

    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal Ox As Double, ByVal Oy As Double)

        _width = W
        _height = H

        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, Ox, Oy)

    End Sub

    Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            _width = value
        End Set
    End Property

    Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal value As Double)
            _height = value
        End Set
    End Property

    Property Position() As Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Point)
            _Position = value
        End Set
    End Property

    Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property

    Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property

    ''' <summary>
    ''' For running offset d, each layer starts at (Ox - d, Oy - d) and runs along the left side. It
    ''' then turns through a quarter circle of radius P1 + d about CSXst, follows the central arc at
    ''' radius Raggio1 + d, turns through the mirrored quarter circle about CDXst, and comes back
    ''' along the right side and the Oy edge.
    ''' </summary>
    Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)


        _width = W
        _height = H

        P1 = p1val
        P2 = p2val
        P3 = p3val
        ' A non-positive P3 falls back to 1 here; P3 is how far the central arc's ends drop below
        ' Oy + H.
        If P3 <= 0 Then P3 = 1

        Dim RaggioComulatoTotale As Double = 0

        _PathGeo.Clear()

        Dim Center1 As New Point()
        Dim Raggio1 As Double
        ' Example with Ox = Oy = 0, W = 100, H = 50, P1 = 10, P2 = 5, P3 = 1: the ends are (15,
        ' 49) and (85, 49) and the top is (50, 50), which lies on a circle of radius 613 centred
        ' at (50, -563).
        Dim CSX As New Point(Ox + P1 + P2, Oy + H - P3)
        Dim CTP As New Point(Ox + W / 2, Oy + H)
        Dim CDX As New Point(Ox + W - P2 - P1, Oy + H - P3)

        ArcoPer3Punti(CSX, CTP, CDX, Center1, Raggio1)

        Dim aCenter1 As New Vector
        Dim bCenter1 As New Vector(CTP.X - Center1.X, CTP.Y - Center1.Y)

        Dim VectorOrigine As New Vector(1, 0)

        ' The corner centres sit P1 in from each side and P1 before the line Oy + H - P3, so
        ' radius P1 reaches both the side and that line.
        Dim CSXst As New Point(Ox + P1, Oy + H - P3 - P1)
        Dim CDXst As New Point(Ox + W - P1, Oy + H - P3 - P1)

        For count As Integer = 0 To NLayer - 1

            ' Finds where the circle of radius Raggio1 + d meets the line Oy + H - P3 + d, where
            ' this layer's corner arcs end; in the example d = 0 gives y1 = 612 and x1 = 35, the
            ' original ends, and d = 2 gives y1 = 614 and x1 = sqrt(615² - 614²) ≈ 35.06.
            Dim y1 As Double = RaggioComulatoTotale + (Oy + H - P3 - Center1.Y)
            Dim x1 As Double = Math.Sqrt(Math.Pow(Raggio1 + RaggioComulatoTotale, 2) - Math.Pow(y1, 2))
            CSX = New Point(Center1.X - x1, Center1.Y + y1)
            CDX = New Point(Center1.X + x1, Center1.Y + y1)

            aCenter1 = New Vector(CSX.X - Center1.X, CSX.Y - Center1.Y)
            bCenter1 = New Vector(CDX.X - Center1.X, CDX.Y - Center1.Y)

            Dim angoloiniziale As Double = Vector.AngleBetween(VectorOrigine, aCenter1)
            If angoloiniziale < 0 Then angoloiniziale = 360 + angoloiniziale

            ' Uses 100 samples across the central arc, walking down from the left end's angle in
            ' 99 equal steps.
            Dim anglestep As Double = Math.Abs(Math.Abs(Vector.AngleBetween(VectorOrigine, bCenter1) - angoloiniziale) / 99)
            Dim PercorsoFiguraLayer As New PathFigure
            ' The Oy side is pushed out by d on each edge with square corners, so this start point
            ' is the layer's outer corner.
            PercorsoFiguraLayer.StartPoint = New Point(Ox - RaggioComulatoTotale, Oy - RaggioComulatoTotale)

            PercorsoFiguraLayer.Segments.Add(New LineSegment(New Point(Ox - RaggioComulatoTotale, Oy + H - P3 - P1), True))

            For i = 0 To 99
                ' Left corner: 100 points from 180 down to 90 degrees in steps of 90 / 99, ending
                ' at x = Ox + P1 on the offset line.
                PercorsoFiguraLayer.Segments.Add(New LineSegment(getPointAtAngle(CSXst, P1 + RaggioComulatoTotale, 180 - (90 / 99) * i), True))
            Next
            PercorsoFiguraLayer.Segments.Add(New LineSegment(New Point(Ox + P1, Oy + H - P3 + RaggioComulatoTotale), True))
            For i = 0 To 99
                PercorsoFiguraLayer.Segments.Add(New LineSegment(getPointAtAngle(Center1, Raggio1 + RaggioComulatoTotale, angoloiniziale - anglestep * i), True))
            Next
            PercorsoFiguraLayer.Segments.Add(New LineSegment(New Point(Ox + W - P1, Oy + H - P3 + RaggioComulatoTotale), True))
            For i = 0 To 99
                PercorsoFiguraLayer.Segments.Add(New LineSegment(getPointAtAngle(CDXst, P1 + RaggioComulatoTotale, 90 - (90 / 99) * i), True))
            Next
            PercorsoFiguraLayer.Segments.Add(New LineSegment(New Point(Ox + W + RaggioComulatoTotale, Oy - RaggioComulatoTotale), True))
            PercorsoFiguraLayer.Segments.Add(New LineSegment(New Point(Ox - RaggioComulatoTotale, Oy - RaggioComulatoTotale), True))

            Dim pg As New PathGeometry
            pg.Figures.Add(PercorsoFiguraLayer)

            _PathGeo.Add(pg)
            ' The offset only grows between layers, so after the loop d is the sum of the first
            ' NLayer - 1 gaps, the value the outermost layer used; a short list or Nothing leaves
            ' d unchanged from then on.
            Try
                If count < NLayer - 1 Then RaggioComulatoTotale += DistancesVal(count)
            Catch ex As Exception

            End Try

        Next

        ' Keeps the caller's list object, as X010 does.
        _Distances = DistancesVal

        ' Subtracts only the distances the outermost layer used, so Position is its top-left;
        ' clone depends on this exact formula.
        _Position = New Point(Ox - RaggioComulatoTotale, Oy - RaggioComulatoTotale)

    End Sub

    ''' <summary>
    ''' Copies the scalars and gaps but not the four flags, then rebuilds the same number of layers
    ''' from the origin recovered from Position.
    ''' </summary>
    Function clone() As X011
        Dim NewProfile As X011 = New X011
        NewProfile.Width = Width
        NewProfile.Height = Height

        NewProfile.Position = Position
        NewProfile.P1 = P1
        NewProfile.P2 = P2
        NewProfile.P3 = P3

        NewProfile.PathGeo.Clear()
        NewProfile.Distances.Clear()

        For Each d As Double In Distances
            NewProfile.Distances.Add(d)
        Next

        Dim rag As Double = 0

        ' Sums at most PathGeo.Count - 1 gaps, and fewer when the list is shorter; for example, 3
        ' layers with gaps 2, 4 and 6 give rag = 6, so Position (-6, -6) maps back to (0, 0).
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            rag += Distances(i)
        Next

        ' Position is Ox and Oy minus the distances Redraw subtracted, the first PathGeo.Count - 1
        ' ones, so adding those back recovers the origin.
        NewProfile.Redraw(Width, Height, PathGeo.Count, NewProfile.Distances, P1, P2, P3, Position.X + rag, Position.Y + rag)

        Return NewProfile

    End Function

End Class
