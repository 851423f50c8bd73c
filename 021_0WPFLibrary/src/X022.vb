' Builds a rectangle whose sides are replaced by randomly jagged polylines, then a stack of
' outlines offset from it, all as WPF PathGeometry objects. Redraw drives everything:
' EffettoSeghetto walks each of the four sides and produces random points in a band just outside
' that side. The joined figure is scaled back to exactly W by H and centred on the given origin.
' OutLine then uses Clipper to offset that first figure by a running total of the distances for
' each further layer. The jagged edge is regenerated only when P1 or P2 differ from the previous
' Redraw; otherwise the earlier first layer is reused and only rescaled. PathGeo must hold at
' least one layer before OffsetOriginPosition, OffsetGlobalInternalSize or clone are called.
Imports System.Windows
Imports System.Windows.Media
Imports ClipperLib


Public Class X022
    ''' <summary>
    ''' Depth of the jagged band across each side. It is passed to EffettoSeghetto as RANGEX, so
    ''' every generated point lies within P1 outside its side.
    ''' </summary>
    Private _P1 As Double
    ''' <summary>
    ''' Largest random step along a side, passed as RANGEY, so each new point advances by between 0
    ''' and P2. With zero the walk never advances and never reaches the side's end.
    ''' </summary>
    Private _P2 As Double
    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Top-left corner of the last layer's bounds, set at the end of Redraw. clone adds
    ''' OffsetOriginPosition to it to recover the centre, so setting it by hand shifts where a clone
    ''' is centred.
    ''' </summary>
    Private _Position As Windows.Point
    ''' <summary>
    ''' Index 0 is the scaled jagged base figure; each later index is that base offset by the sum of
    ''' the earlier distances. Redraw reads index 0 as the template to reuse before clearing the
    ''' list.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' Entry i is added to the running total after layer i is built, so layer k is offset by the
    ''' sum of entries 0 to k-1. Entries from index NLayer-1 onward affect no layer.
    ''' </summary>
    Private _Distances As New List(Of Double)

    Private _WithParameters As Boolean = True
    Private _Cuttable As Boolean = True
    Private _LargeVG As Boolean = False
    Private _UseSeXSeY As Boolean = True
    Public Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal Value As Double)
            _P1 = Value
        End Set
    End Property
    Public Property P2() As Double
        Get
            Return _P2
        End Get
        Set(ByVal Value As Double)
            _P2 = Value
        End Set
    End Property


    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal Value As Boolean)
            _WithParameters = Value
        End Set
    End Property


    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal Value As Boolean)
            _Cuttable = Value
        End Set
    End Property


    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal Value As Boolean)
            _LargeVG = Value
        End Set
    End Property


    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal Value As Boolean)
            _UseSeXSeY = Value
        End Set
    End Property


    ''' <summary>
    ''' Values of P1 and P2 at the end of the last Redraw. Both start at 0, so the first Redraw with
    ''' a non-zero P1 or P2 generates a fresh jagged edge.
    ''' </summary>
    Private Property _previousP1() As Double
    Private Property _previousP2() As Double

    ''' <summary>
    ''' Leaves PathGeo empty; Redraw must run before any method that indexes PathGeo.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Centres the base figure on (0, 0), since Redraw's origin parameters default to zero.
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double)
        _width = W
        _height = H
        Call Redraw(W, H, NLayer, Distances, pp1, pp2)
    End Sub
    ''' <summary>
    ''' Same as the previous constructor, but the base figure is centred on (Ox, Oy).
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal Ox As Double, ByVal Oy As Double)
        _width = W
        _height = H
        Call Redraw(W, H, NLayer, Distances, pp1, pp2, Ox, Oy)
    End Sub

    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal Value As Double)
            _width = Value
        End Set
    End Property

    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal Value As Double)
            _height = Value
        End Set
    End Property


    Public Property Position() As Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal Value As Windows.Point)
            _Position = Value
        End Set
    End Property

    ''' <summary>
    ''' Replacing the list also replaces the template that Redraw reuses as layer 0.
    ''' </summary>
    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal Value As List(Of PathGeometry))
            _PathGeo = Value
        End Set
    End Property

    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal Value As List(Of Double))
            _Distances = Value
        End Set
    End Property


    ' Routine che ricostruisce la geometria della variabile 022, mantiene la posizione dell'origine del rettangolo interno
    ' normalmente usata in Redraw, lavorazior 9 retta libera, lavrazione 4 rettangoli
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double) _
                      , ByVal p1val As Double, ByVal p2val As Double _
                      , Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        ' NLayer must be at least 1. With zero the loop adds nothing, and reading the last layer's
        ' bounds at the end fails on the empty list.
        _width = W
        _height = H

        P1 = p1val
        P2 = p2val

        Dim p As Double = 0
        Dim GeoPath As New PathGeometry

        ' The old base layer is cloned before Clear discards it, so it can be reused when P1 and
        ' P2 are unchanged.
        If PathGeo.Count <> 0 Then GeoPath = PathGeo.Item(0).Clone()
        PathGeo.Clear()
        Dim PtOrg As New Windows.Point(Ox, Oy)

        Dim ds As Double = P2 / 100

        Dim pmain As PathFigure
        Dim PLines As New List(Of Windows.Point)
        Dim PINSIDE As New List(Of Point)


        For i As Integer = 0 To NLayer - 1
            If i = 0 Then
                Dim PathGeoNew As New PathGeometry
                Dim SCT As ScaleTransform
                ' A new random edge is made only when the jag parameters changed. With the same P1
                ' and P2 the earlier outline is kept, so a resize stretches the same pattern
                ' instead of producing a new one.
                If _previousP1 <> P1 Or _previousP2 <> P2 Then

                    ' The sides are traced as one loop: left side with y increasing, the +H/2 side
                    ' with x increasing, right side with y decreasing, then the -H/2 side with x
                    ' decreasing. For each of these directions EffettoSeghetto places its points
                    ' away from the rectangle, so the jagged figure surrounds it.
                    EffettoSeghetto(PtOrg.X - W / 2, PtOrg.Y - H / 2, PtOrg.X - W / 2, PtOrg.Y + H / 2, P1, P2, PLines)
                    pmain = New PathFigure
                    ' The figure starts at the first random point of the left side, not at the
                    ' rectangle's corner.
                    pmain.StartPoint = PLines(0)
                    For j As Integer = 1 To PLines.Count - 1
                        pmain.Segments.Add(New LineSegment(PLines(j), True))
                    Next
                    ' EffettoSeghetto expects an empty list, because it inserts a placeholder at
                    ' index 0 and indexes its points from there.
                    PLines.Clear()
                    EffettoSeghetto(PtOrg.X - W / 2, PtOrg.Y + H / 2, PtOrg.X + W / 2, PtOrg.Y + H / 2, P1, P2, PLines)
                    For j As Integer = 0 To PLines.Count - 1
                        pmain.Segments.Add(New LineSegment(PLines(j), True))
                    Next
                    PLines.Clear()
                    EffettoSeghetto(PtOrg.X + W / 2, PtOrg.Y + H / 2, PtOrg.X + W / 2, PtOrg.Y - H / 2, P1, P2, PLines)
                    For j As Integer = 0 To PLines.Count - 1
                        pmain.Segments.Add(New LineSegment(PLines(j), True))
                    Next
                    PLines.Clear()
                    EffettoSeghetto(PtOrg.X + W / 2, PtOrg.Y - H / 2, PtOrg.X - W / 2, PtOrg.Y - H / 2, P1, P2, PLines)
                    For j As Integer = 0 To PLines.Count - 1
                        pmain.Segments.Add(New LineSegment(PLines(j), True))
                    Next
                    ' Closing segment back to the start point. The vertex collection below skips
                    ' it by stopping one segment early.
                    pmain.Segments.Add(New LineSegment(pmain.StartPoint, True))

                    PathGeoNew.Figures.Add(pmain)
                Else
                    PathGeoNew = GeoPath
                End If
                ' Scales the bounds to exactly W by H. A fresh figure is larger than the rectangle
                ' because the jags stick out by up to P1 on every side. For example, with W = 100
                ' and jags reaching 5 beyond both sides, the bounds are about 110 wide, giving a
                ' factor of about 0.909.
                SCT = New ScaleTransform(W / PathGeoNew.Bounds.Width, H / PathGeoNew.Bounds.Height)
                PathGeoNew = TrasformGeo.TrasformPathGeometry(PathGeoNew, SCT)
                ' The target is (Ox, Oy) minus the distance from the bounds' top-left to their
                ' rounded centre. That is the top-left corner of a W by H box centred on the
                ' origin.
                PathGeoNew = TrasformGeo.MoveToXY(PathGeoNew, Ox - OffsetOriginPosition(PathGeoNew).Width, Oy - OffsetOriginPosition(PathGeoNew).Height)

                PLines.Clear()
                PLines.Add(PathGeoNew.Figures(0).StartPoint)
                For j As Integer = 0 To PathGeoNew.Figures(0).Segments.Count - 2
                    PLines.Add(CType(PathGeoNew.Figures(0).Segments(j), LineSegment).Point)
                Next


                PathGeo.Add(PathGeoNew)
            Else

                ' Each further layer offsets the base layer, not the previous layer, by the
                ' running total p. A positive total grows the outline and a negative one shrinks
                ' it.
                PathGeo.Add(OutLine(PathGeo(0), p))
            End If
            ' A missing entry, or a missing list, is swallowed and counts as zero. A list shorter
            ' than NLayer - 1 therefore leaves the remaining layers at the full total.
            Try
                p += DistancesVal(i)
            Catch ex As Exception
            End Try
        Next i
        ' The caller's list is kept by reference, so later changes to it show through Distances.
        _Distances = DistancesVal
        ' Taken from the last layer, so with growing offsets this is the corner of the outermost
        ' outline.
        _Position = New Windows.Point(PathGeo(PathGeo.Count - 1).Bounds.Left, PathGeo(PathGeo.Count - 1).Bounds.Top)


        ' Records the parameters that produced the current base layer, for the next call's reuse
        ' check.
        _previousP1 = P1
        _previousP2 = P2
    End Sub

    ''' <summary>
    ''' Builds a copy with the same size, distances, layer count and centre by running Redraw, not
    ''' by copying the geometry. The new object starts with zero P1/P2 history and an empty PathGeo,
    ''' so with a non-zero P1 or P2 it gets a newly randomised jagged edge rather than this one. The
    ''' centre passed is Position plus OffsetOriginPosition, which equals this object's rounded
    ''' base-layer centre.
    ''' </summary>
    Public Function clone() As X022
        Dim Temp As New X022
        Temp.Width = Width
        Temp.Height = Height
        Temp.Position = Position
        Temp.P1 = P1
        Temp.P2 = P2
        Temp.PathGeo.Clear()
        ' The values are copied into the new object's own list, so the clone does not share this
        ' object's Distances.
        Temp.Distances.Clear()
        For Each D As Double In Distances
            Temp.Distances.Add(D)
        Next
        OffsetOriginPosition()

        Temp.Redraw(Width, Height, PathGeo.Count, Temp.Distances, P1, P2, Position.X + OffsetOriginPosition().Width, Position.Y + OffsetOriginPosition().Height)
        Return Temp
    End Function

    ''' <summary>
    ''' Total change in width and height between the base layer and the last layer. With an offset
    ''' of 5 around a 100 by 50 base, the last layer is about 110 by 60 and this returns about 10 by
    ''' 10. Math.Abs makes shrinking layers give positive values too.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size
        Return New Windows.Size(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width) _
                                , Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height))
    End Function

    ''' <summary>
    ''' Vector from the last layer's top-left corner to the centre of the base layer, with the
    ''' centre rounded to three decimals through Format and CDbl. Adding it to Position gives back
    ''' the origin that Redraw centred on.
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        Dim Centro As New Windows.Point(CDbl(Format((PathGeo(0).Bounds.Left + PathGeo(0).Bounds.Right) / 2, "0.000")) _
                                     , CDbl(Format((PathGeo(0).Bounds.Top + PathGeo(0).Bounds.Bottom) / 2, "0.000")))

        Return New Windows.Size(Centro.X - PathGeo(PathGeo.Count - 1).Bounds.Left _
                                , Centro.Y - PathGeo(PathGeo.Count - 1).Bounds.Top)
    End Function

    ''' <summary>
    ''' Same computation on a single geometry, which yields half its bounds' size. For example,
    ''' bounds from (10, 20) to (110, 70) have centre (60, 45) and give (50, 25).
    ''' </summary>
    Private Function OffsetOriginPosition(ByVal pg As PathGeometry) As Windows.Size
        Dim Centro As New Windows.Point(CDbl(Format((pg.Bounds.Left + pg.Bounds.Right) / 2, "0.000")) _
                                     , CDbl(Format((pg.Bounds.Top + pg.Bounds.Bottom) / 2, "0.000")))

        Return New Windows.Size(Centro.X - pg.Bounds.Left _
                                , Centro.Y - pg.Bounds.Top)
    End Function


    ''' <summary>
    ''' Offsets the first figure of OrgPg by Distanza with Clipper, which works on integer
    ''' coordinates. Points are multiplied by 10000 on the way in and divided on the way out,
    ''' keeping four decimals. Every segment of that figure must be a LineSegment, because the For
    ''' Each casts each one, and only figure 0 is read.
    ''' </summary>
    Private Function OutLine(ByVal OrgPg As PathGeometry, ByVal Distanza As Double) As PathGeometry

        Dim jt As JoinType = JoinType.jtSquare
        Dim et As EndType
        Dim source As PathGeometry = OrgPg

        Dim liSrc As New List(Of IntPoint)
        Dim mx As New List(Of List(Of IntPoint))
        et = EndType.etClosedPolygon

        With liSrc
            .Add(New IntPoint(source.Figures(0).StartPoint.X * 10000, source.Figures(0).StartPoint.Y * 10000))
            For Each segment As LineSegment In source.Figures(0).Segments
                .Add(New IntPoint(segment.Point.X * 10000, segment.Point.Y * 10000))
            Next
        End With
        mx.Add(liSrc)
        Dim c As New Clipper()
        ' A union of the single polygon with non-zero filling resolves self-crossings of the
        ' jagged edge into simple polygons before offsetting.
        c.AddPaths(mx, PolyType.ptSubject, True)

        ' The subject is already held by the Clipper object, so mx can be emptied and reused to
        ' receive the union.
        mx.Clear()
        c.Execute(ClipType.ctUnion, mx, PolyFillType.pftNonZero, PolyFillType.pftNonZero)

        '-------------- OFFSET VETTORIALE
        Dim payOutMx As New List(Of List(Of IntPoint))
        Dim miterlimit As Double = 100
        ' Square joins cut convex corners off at the offset distance instead of extending them to
        ' a point.
        Dim co As New ClipperOffset(miterlimit, 300 / F000.ConvertFact)
        co.AddPaths(mx, jt, et)

        Dim distance As Double = Distanza
        Dim cx As Double = 10000
        ' The distance uses the same 10000 scale as the points. The result can hold several
        ' polygons, or none when a negative distance shrinks the outline away entirely.
        co.Execute(payOutMx, distance * cx)


        Dim ptM As New List(Of Point)

        Dim PathGp As New List(Of PathGeometry)
        Dim FigureNumber As New List(Of Int16)
        OutLine = New PathGeometry
        ' Each resulting polygon becomes its own figure, so an offset that splits the outline
        ' yields several figures in one geometry.
        For j As Integer = 0 To payOutMx.Count - 1
            ptM.Clear()
            For Each pt As ClipperLib.IntPoint In payOutMx.Item(j)
                ptM.Add(New Point(pt.X / cx, pt.Y / cx))
            Next

            Dim pfig As New PathFigure
            pfig.StartPoint = ptM(0)
            For i As Integer = 1 To ptM.Count - 1
                pfig.Segments.Add(New LineSegment(ptM(i), True))
            Next
            ' Clipper paths are closed implicitly, so a final segment back to the first point is
            ' added.
            pfig.Segments.Add(New LineSegment(ptM(0), True))

            OutLine.Figures.Add(pfig)
        Next

    End Function

    ''' <summary>
    ''' presa dalla macro excel
    '''il 30/10/2016
    ''' </summary>
    Private Function EffettoSeghetto(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single _
                                       , ByVal RANGEX As Single, ByVal RANGEY As Single, ByRef ReturnMat As List(Of Windows.Point)) As Integer
        'RANGEX=Range ampiezza dezentramento in x
        'RANGEY=Range ampiezza dezentramento in y

        'DIREZIONE CORRIDOIO(deve essere parallelo se no non funziona!!):
        'x1=punto iniiziale x della linea
        'y1=punto iniiziale y della linea
        'x2=punto finale x della linea
        'y2=punto finale y della linea

        Dim MinGap As Single = IIf(RANGEY > RANGEX, RANGEY, RANGEX)
        ' Generates a random jagged polyline along one axis-parallel side, appends it to ReturnMat
        ' and returns the number of points kept. Points advance by random steps of up to RANGEY
        ' along the side and sit up to RANGEX outside it, on a side chosen by direction. Each
        ' candidate is redrawn until it is at least minrandomdist from the previous point and
        ' forms a corner of 40 to 150 degrees. Index 0 of ReturnMat holds a placeholder, so point
        ' k sits at index k.
        Dim minrandomdist, minrandomgap As Object
        ' In either branch the minimum spacing between consecutive points is 1 mm, converted by
        ' Varie.ConvertUM.
        If MinGap > Varie.ConvertUM("mm", 6) Then
            minrandomdist = Varie.ConvertUM("mm", 1)  'mm
            minrandomgap = Varie.ConvertUM("mm", 4)  'mm
        Else
            minrandomdist = Varie.ConvertUM("mm", 1)  'mm
            minrandomgap = Varie.ConvertUM("mm", 3)  'mm
        End If
        'differenze
        Dim dx, dy, posY, randomdist, X3, Y3, X4, Y4, X, Y, min, max, minY As Single
        Dim conta As Integer
        Dim VerificatOK As Boolean
        'valori random
        If x1 = x2 Then   'linea parallela all'asse y
            ' min centres the perpendicular random value on zero, so dx falls in [-RANGEX/2,
            ' RANGEX/2).
            min = -RANGEX / 2
            max = RANGEX / 2
            posY = 0.0#
            conta = 0


            ' Reseeds from the system timer so that each call gives a different edge.
            Randomize()

            ReturnMat.Add(New Windows.Point(0, 0))
            If y2 > y1 Then
                minY = -RANGEY / 10 * 2
                max = RANGEY / 10

                ' The test runs only after a point is added, so the last point can pass y2 by up
                ' to RANGEY.
                Do Until y1 + posY >= y2
                    conta += 1



                    Dim randomdexcounter As Integer = 0
                    Dim inicounter As Integer = 0
                    Do  'cerco il valore di dezentramento
                        ' X = x1 - RANGEX/2 + dx lands in [x1 - RANGEX, x1), so toward larger y
                        ' the jags lie on the smaller-x side. Format rounds to three decimals
                        ' before the implicit conversion to Single.
                        dx = CSng(RANGEX * Rnd()) + min
                        dy = CSng(RANGEY * Rnd())
                        posY += dy
                        X = Format(x1 - RANGEX / 2 + dx, "0.000")
                        Y = Format(y1 + posY, "0.000")
                        Dim DSt As Integer = IIf(conta > 4, conta - 4, 1)

                        VerificatOK = True
                        ' From the third point on, the previous segment's direction is compared
                        ' with the candidate's. The difference is folded into 0 to 180 degrees and
                        ' subtracted from 180, giving the corner angle at the previous point.
                        ' Going straight on gives 180 and is rejected, a right-angle turn gives 90
                        ' and passes, and a near reversal below 40 is rejected.
                        If conta > 2 Then
                            X3 = ReturnMat(conta - 2).X
                            Y3 = ReturnMat(conta - 2).Y
                            X4 = ReturnMat(conta - 1).X
                            Y4 = ReturnMat(conta - 1).Y
                            Dim t1 As Single = CalcolaTangenza(X3, Y3, X4, Y4)
                            X3 = ReturnMat(conta - 1).X
                            Y3 = ReturnMat(conta - 1).Y
                            X4 = X
                            Y4 = Y
                            Dim t2 As Single = CalcolaTangenza(X3, Y3, X4, Y4)

                            Dim dAngolo As Single = Math.Abs(t1 - t2) * 180 / Math.PI

                            If dAngolo > 180 Then dAngolo = 360 - dAngolo
                            dAngolo = 180 - dAngolo
                            If dAngolo < 40 Or dAngolo > 150 Then VerificatOK = False
                        End If
                        ' The first point is measured from the side's start; later ones are
                        ' measured from the previous accepted point.
                        If conta = 1 Then
                            If Math.Sqrt(Math.Abs(x1 - X) ^ 2 + Math.Abs(y1 - Y) ^ 2) < minrandomdist Then VerificatOK = False
                        Else
                            If Math.Sqrt(Math.Abs(ReturnMat(conta - 1).X - X) ^ 2 + Math.Abs(ReturnMat(conta - 1).Y - Y) ^ 2) < minrandomdist Then VerificatOK = False

                        End If
                        ' Undoes the rejected candidate's advance so the next attempt starts from
                        ' the same place.
                        If VerificatOK = False Then
                            posY -= dy
                            randomdexcounter += 1
                            inicounter += 1
                            ' After 16 failures in a row, reseeds and backs off. It drops the last
                            ' ten points if there are more than ten; otherwise it restarts the
                            ' side with only the placeholder.
                            If randomdexcounter > 15 Then
                                Randomize()
                                randomdexcounter = 0
                                If conta > 10 Then
                                    conta -= 10
                                    posY = IIf(conta > 10, CSng(ReturnMat(conta).Y - y1), CSng(0))
                                    ReturnMat.RemoveRange(ReturnMat.Count - 10, 10)

                                Else
                                    conta = 1
                                    posY = 0
                                    ReturnMat.Clear()
                                    ReturnMat.Add(New Windows.Point(0, 0))
                                End If
                            End If
                        End If

                    Loop Until VerificatOK = True

                    ' The accepted point becomes index conta in ReturnMat.
                    ReturnMat.Add(New Windows.Point(X, Y))

                Loop

            Else
                minY = -RANGEY / 10 * 8
                max = RANGEY / 10

                Do Until y1 + posY <= y2
                    conta += 1


                    Dim randomdexcounter As Integer = 0
                    Dim inicounter As Integer = 0
                    Do  'cerco il valore di dezentramento
                        dx = CSng(RANGEX * Rnd()) + min
                        dy = CSng(RANGEY * Rnd())
                        posY -= dy
                        ' Toward smaller y the walk runs in reverse. posY decreases and X lands in
                        ' [x1, x1 + RANGEX), putting the jags on the larger-x side.
                        X = Format(x1 + RANGEX / 2 + dx, "0.000")
                        Y = Format(y1 + posY, "0.000")
                        Dim DSt As Integer = IIf(conta > 4, conta - 4, 1)
                        VerificatOK = True
                        If conta > 2 Then
                            X3 = ReturnMat(conta - 2).X
                            Y3 = ReturnMat(conta - 2).Y
                            X4 = ReturnMat(conta - 1).X
                            Y4 = ReturnMat(conta - 1).Y
                            Dim t1 As Single = CalcolaTangenza(X3, Y3, X4, Y4)
                            X3 = ReturnMat(conta - 1).X
                            Y3 = ReturnMat(conta - 1).Y
                            X4 = X
                            Y4 = Y
                            Dim t2 As Single = CalcolaTangenza(X3, Y3, X4, Y4)

                            Dim dAngolo As Single = Math.Abs(t1 - t2) * 180 / Math.PI

                            If dAngolo > 180 Then dAngolo = 360 - dAngolo
                            dAngolo = 180 - dAngolo
                            If dAngolo < 40 Or dAngolo > 150 Then VerificatOK = False
                        End If
                        If conta = 1 Then
                            If Math.Sqrt(Math.Abs(x1 - X) ^ 2 + Math.Abs(y1 - Y) ^ 2) < minrandomdist Then
                                VerificatOK = False
                            End If
                        Else
                            If Math.Sqrt(Math.Abs(ReturnMat(conta - 1).X - X) ^ 2 + Math.Abs(ReturnMat(conta - 1).Y - Y) ^ 2) < minrandomdist Then
                                VerificatOK = False
                            End If

                        End If
                        If VerificatOK = False Then
                            posY += dy
                            randomdexcounter += 1
                            inicounter += 1
                            If randomdexcounter > 15 Then
                                Randomize()
                                randomdexcounter = 0
                                If conta > 10 Then
                                    conta -= 10
                                    posY = IIf(conta > 10, CSng(ReturnMat(conta).Y - y1), CSng(0))
                                    ReturnMat.RemoveRange(ReturnMat.Count - 10, 10)

                                Else
                                    conta = 1
                                    posY = 0
                                    ReturnMat.Clear()
                                    ReturnMat.Add(New Windows.Point(0, 0))
                                End If
                            End If
                        End If

                    Loop Until VerificatOK = True
                    ReturnMat.Add(New Windows.Point(X, Y))
                Loop
            End If

        End If


        ' Mirrors the vertical case with the axes swapped. The step along the side is RANGEY *
        ' Rnd() in x, and minY centres dy in [-RANGEX/2, RANGEX/2).
        If y1 = y2 Then   'linea parallela all'asse x
            'linee parallele all'asse x
            minY = -RANGEX / 2
            max = RANGEX / 2
            randomdist = 0.0#
            conta = 0


            Randomize()

            ReturnMat.Add(New Windows.Point(0, 0))
            If x2 > x1 Then
                min = -RANGEY / 10 * 2
                max = RANGEY / 10

                Do Until x1 + randomdist >= x2
                    conta += 1

                    Dim randomdexcounter As Integer = 0
                    Dim inicounter As Integer = 0
                    Do  'cerco il valore di dezentramento
                        dx = CSng(RANGEY * Rnd())
                        dy = CSng(RANGEX * Rnd()) + minY
                        randomdist += dx
                        X = Format(x1 + randomdist, "0.000")
                        ' Y lands in [y1, y1 + RANGEX), so toward larger x the jags lie on the
                        ' larger-y side.
                        Y = Format(y1 + RANGEX / 2 + dy, "0.000")
                        Dim DSt As Integer = IIf(conta > 4, conta - 4, 1)
                        VerificatOK = True
                        If conta > 2 Then
                            X3 = ReturnMat(conta - 2).X
                            Y3 = ReturnMat(conta - 2).Y
                            X4 = ReturnMat(conta - 1).X
                            Y4 = ReturnMat(conta - 1).Y
                            Dim t1 As Single = CalcolaTangenza(X3, Y3, X4, Y4)
                            X3 = ReturnMat(conta - 1).X
                            Y3 = ReturnMat(conta - 1).Y
                            X4 = X
                            Y4 = Y
                            Dim t2 As Single = CalcolaTangenza(X3, Y3, X4, Y4)

                            Dim dAngolo As Single = Math.Abs(t1 - t2) * 180 / Math.PI

                            If dAngolo > 180 Then dAngolo = 360 - dAngolo
                            dAngolo = 180 - dAngolo
                            If dAngolo < 40 Or dAngolo > 150 Then VerificatOK = False
                        End If

                        If conta = 1 Then
                            If Math.Sqrt(Math.Abs(x1 - X) ^ 2 + Math.Abs(y1 - Y) ^ 2) < minrandomdist Then
                                VerificatOK = False
                            End If
                        Else
                            If Math.Sqrt(Math.Abs(ReturnMat(conta - 1).X - X) ^ 2 + Math.Abs(ReturnMat(conta - 1).Y - Y) ^ 2) < minrandomdist Then
                                VerificatOK = False
                            End If

                        End If
                        If VerificatOK = False Then
                            randomdist -= dx
                            randomdexcounter += 1
                            inicounter += 1
                            If randomdexcounter > 15 Then
                                Randomize()
                                randomdexcounter = 0
                                If conta > 10 Then
                                    conta -= 10
                                    randomdist = IIf(conta > 10, CSng(ReturnMat(conta).X - x1), CSng(0))
                                    ReturnMat.RemoveRange(ReturnMat.Count - 10, 10)

                                Else
                                    conta = 1
                                    randomdist = 0.0#
                                    ReturnMat.Clear()
                                    ReturnMat.Add(New Windows.Point(0, 0))
                                End If
                            End If
                        End If

                    Loop Until VerificatOK = True
                    ReturnMat.Add(New Windows.Point(X, Y))

                Loop

            Else
                min = -RANGEY / 10 * 8
                max = RANGEY / 10

                Do Until x1 + randomdist <= x2
                    conta += 1

                    Dim randomdexcounter As Integer = 0
                    Dim inicounter As Integer = 0
                    Do  'cerco il valore di dezentramento
                        dx = CSng(RANGEY * Rnd())
                        dy = CSng(RANGEX * Rnd()) + minY
                        randomdist -= dx
                        X = Format(x1 + randomdist, "0.000")
                        ' Y lands in [y1 - RANGEX, y1), putting the jags on the smaller-y side
                        ' when walking toward smaller x.
                        Y = Format(y1 - RANGEX / 2 + dy, "0.000")
                        Dim DSt As Integer = IIf(conta > 4, conta - 4, 1)
                        VerificatOK = True
                        If conta > 2 Then
                            X3 = ReturnMat(conta - 2).X
                            Y3 = ReturnMat(conta - 2).Y
                            X4 = ReturnMat(conta - 1).X
                            Y4 = ReturnMat(conta - 1).Y
                            Dim t1 As Single = CalcolaTangenza(X3, Y3, X4, Y4)
                            X3 = ReturnMat(conta - 1).X
                            Y3 = ReturnMat(conta - 1).Y
                            X4 = X
                            Y4 = Y
                            Dim t2 As Single = CalcolaTangenza(X3, Y3, X4, Y4)

                            Dim dAngolo As Single = Math.Abs(t1 - t2) * 180 / Math.PI

                            If dAngolo > 180 Then dAngolo = 360 - dAngolo
                            dAngolo = 180 - dAngolo
                            If dAngolo < 40 Or dAngolo > 150 Then VerificatOK = False
                        End If
                        If conta = 1 Then
                            If Math.Sqrt(Math.Abs(x1 - X) ^ 2 + Math.Abs(y1 - Y) ^ 2) < minrandomdist Then
                                VerificatOK = False
                            End If
                        Else
                            If Math.Sqrt(Math.Abs(ReturnMat(conta - 1).X - X) ^ 2 + Math.Abs(ReturnMat(conta - 1).Y - Y) ^ 2) < minrandomdist Then
                                VerificatOK = False
                            End If

                        End If
                        If VerificatOK = False Then
                            randomdist += dx
                            randomdexcounter += 1
                            inicounter += 1
                            If randomdexcounter > 15 Then
                                Randomize()
                                randomdexcounter = 0
                                If conta > 10 Then
                                    conta -= 10
                                    randomdist = IIf(conta > 10, CSng(ReturnMat(conta).X - x1), CSng(0))
                                    ReturnMat.RemoveRange(ReturnMat.Count - 10, 10)

                                Else
                                    conta = 1
                                    randomdist = 0.0#
                                    ReturnMat.Clear()
                                    ReturnMat.Add(New Windows.Point(0, 0))
                                End If
                            End If
                        End If

                    Loop Until VerificatOK = True
                    ReturnMat.Add(New Windows.Point(X, Y))

                Loop
            End If
        End If
        ' Drops the placeholder, after which conta equals the number of points this call added.
        ReturnMat.RemoveAt(0)
        Return conta

    End Function

    ''' <summary>
    ''' Tests whether segment (X11s, Y11s)-(X21s, Y21s) meets segment (X12s, Y12s)-(X22s, Y22s); the
    ''' parameters are untyped, so they are Object. Each segment becomes a line A x + B y + C = 0,
    ''' with signs chosen so A is not negative. A determinant that rounds to zero at six decimals
    ''' means parallel lines and gives False. Otherwise the crossing point must lie within both
    ''' segments' extents at three-decimal precision.
    ''' </summary>
    Private Function Intersezione(ByVal X11s, ByVal Y11s, ByVal X21s, ByVal Y21s, _
                                  ByVal X12s, ByVal Y12s, ByVal X22s, ByVal Y22s) As Boolean
        Dim A1 As Double
        Dim B1 As Double
        Dim C1 As Double
        If Y21s > Y11s Then
            A1 = (Y21s - Y11s)
            B1 = (-X21s + X11s)
            C1 = (-X11s * Y21s + X21s * Y11s)
        Else
            A1 = (Y11s - Y21s)
            B1 = (X21s - X11s)
            C1 = (X11s * Y21s - X21s * Y11s)
        End If
        Dim A2 As Double
        Dim B2 As Double
        Dim C2 As Double
        If Y22s > Y12s Then
            A2 = (Y22s - Y12s)
            B2 = (-X22s + X12s)
            C2 = (-X12s * Y22s + X22s * Y12s)
        Else
            A2 = (Y12s - Y22s)
            B2 = (X22s - X12s)
            C2 = (X12s * Y22s - X22s * Y12s)
        End If
        If CSng(Format(A1 * B2 - A2 * B1, "0.000000")) <> 0 Then
            ' Example: for (0,0)-(2,2) and (0,2)-(2,0), A1 = 2, B1 = -2, C1 = 0 and A2 = 2, B2 =
            ' 2, C2 = -4. The determinant is 8, giving XX = 1 and YY = 1, which lies inside both
            ' segments, so the result is True.
            Dim XX As Double = (-(C1 * B2 - C2 * B1) / (A1 * B2 - A2 * B1))
            Dim YY As Double = (-(A1 * C2 - C1 * A2) / (A1 * B2 - A2 * B1))
            ' A coordinate is inside a segment's range when it is no farther from either endpoint
            ' than the endpoints are from each other. An end merely touching the other segment
            ' therefore also counts.
            If (CSng(Format(Math.Abs(X11s - X21s), "0.000")) >= CSng(Format(Math.Abs(X11s - XX), "0.000"))) And _
                (CSng(Format(Math.Abs(X11s - X21s), "0.000")) >= CSng(Format(Math.Abs(X21s - XX), "0.000"))) And _
                (CSng(Format(Math.Abs(Y11s - Y21s), "0.000")) >= CSng(Format(Math.Abs(Y11s - YY), "0.000"))) And _
                (CSng(Format(Math.Abs(Y11s - Y21s), "0.000")) >= CSng(Format(Math.Abs(Y21s - YY), "0.000"))) And _
                (CSng(Format(Math.Abs(X12s - X22s), "0.000")) >= CSng(Format(Math.Abs(X12s - XX), "0.000"))) And _
                (CSng(Format(Math.Abs(X12s - X22s), "0.000")) >= CSng(Format(Math.Abs(X22s - XX), "0.000"))) And _
                (CSng(Format(Math.Abs(Y12s - Y22s), "0.000")) >= CSng(Format(Math.Abs(Y12s - YY), "0.000"))) And _
                (CSng(Format(Math.Abs(Y12s - Y22s), "0.000")) >= CSng(Format(Math.Abs(Y22s - YY), "0.000"))) Then
                Intersezione = True
            Else
                Intersezione = False

            End If
        Else
            Intersezione = False
        End If

    End Function

    ''' <summary>
    ''' Returns the direction from (X0, Y0) to (x1, y1) in radians in [0, 2π), counterclockwise as
    ''' seen on a y-down screen: +x is 0, -y is 90 degrees, -x is 180 and +y is 270. The four axis
    ''' directions are set directly; otherwise the arctangent of the slope is adjusted per quadrant.
    ''' Coincident points return 0.
    ''' </summary>
    Private Function CalcolaTangenza(ByVal X0 As Single, ByVal Y0 As Single, ByVal x1 As Single _
                  , ByVal y1 As Single) As Single
        Dim KS As Double
        Dim angi As Double

        If x1 = X0 Then
            If y1 > Y0 Then
                KS = 270
                angi = 270 * Math.PI / 180

            End If
            If y1 < Y0 Then
                KS = 90
                angi = 90 * Math.PI / 180

            End If
        End If
        If y1 = Y0 Then
            If x1 >= X0 Then
                KS = 0
                angi = 0

            End If
            If x1 < X0 Then
                KS = 180
                angi = 180 * Math.PI / 180
            End If
        End If
        If x1 <> X0 And y1 <> Y0 Then angi = Math.Atan((y1 - Y0) / (x1 - X0))

        If y1 > Y0 And x1 > X0 Then
            KS = 360 - (angi * 180 / Math.PI)
        End If
        If y1 < Y0 And x1 > X0 Then
            ' Example: from (0,0) to (1,-1), Atan(-1) is -45 degrees, so KS is 45 and π/4 is
            ' returned.
            KS = -(angi * 180 / Math.PI)
        End If
        If y1 < Y0 And x1 < X0 Then
            KS = 180 - (angi * 180 / Math.PI)
        End If
        If y1 > Y0 And x1 < X0 Then
            KS = 180 - (angi * 180 / Math.PI)
        End If
        CalcolaTangenza = KS * Math.PI / 180
    End Function

End Class
