' Builds a star-shaped polygon with P1 points and keeps one closed PathGeometry per layer in
' PathGeo. Redraw makes the first layer from 2·P1 vertices around a centre, alternating an outer
' and an inner radius. It then scales that layer to W×H and shifts it back by half its size from
' (Ox, Oy). Every later layer offsets that first layer's vertices by the running sum of the
' distances. Redraw also overwrites P1, P2, Width, Height, Distances and Position, and clone
' rebuilds a copy through Redraw from those values.
Imports pco
Imports System.Windows.Media

Public Class X013
#Region "Special Parameters"

    ''' <summary>
    ''' Redraw assigns a Double here; the conversion rounds halves to even, so 4.5 becomes 4 and 5.5
    ''' becomes 6.
    ''' </summary>
    Property P1 As Integer 'NSides
    ''' <summary>
    ''' This is the inner radius as a percent of the outer one; for example, 40 makes the inner
    ''' vertices 40% as far from the centre.
    ''' </summary>
    Property P2 As Double 'Distance from origin in percent

#End Region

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

#Region "PathGeo"
    Property Width As Double
    Property Height As Double
    Property Position As Windows.Point

    Property PathGeo As New List(Of PathGeometry)

    ''' <summary> Distance from original shape </summary>
    Property Distances() As New List(Of Double)

    ''' <summary>
    ''' Layer k is offset by the sum of the first k distances, the same as in the rounded outline; a
    ''' missing entry is swallowed and leaves the offset unchanged.
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), p1val As Double, p2val As Double, Optional Ox As Double = 0, Optional Oy As Double = 0)
        Dim CutL As Double = 0
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        PathGeo.Clear()

        Dim OriginPosition As New Windows.Point(Ox, Oy)
        ' The outer radius is fixed because the star is later scaled to W×H; only the ratio
        ' InR/OutR, which equals P2/100, matters.
        Dim OutR As Double = 100
        Dim InR As Double = 100 * (P2 / 100)

        Dim DeltaAngle As Double
        Dim pf As PathFigure
        Dim lp, p As New List(Of Windows.Point)

        For iLayer = 0 To NLayer - 1

            If iLayer = 0 Then
                ' With P1=5 the step is 36°, and vertices run from 90° downward; i = 2·P1 reaches
                ' 90-360, the start point, which closes the star.
                DeltaAngle = 360 / (2 * P1)
                pf = New PathFigure
                pf.StartPoint = Varie.getPointAtAngle(OriginPosition, OutR, 90)
                For i = 1 To 2 * P1
                    ' Even steps use the outer radius and odd steps the inner one, so the points
                    ' alternate starting after the outer start vertex.
                    If i Mod 2 = 0 Then
                        pf.Segments.Add(New LineSegment(Varie.getPointAtAngle(OriginPosition, OutR, 90 - DeltaAngle * i), True))
                    Else
                        pf.Segments.Add(New LineSegment(Varie.getPointAtAngle(OriginPosition, InR, 90 - DeltaAngle * i), True))
                    End If
                Next
                Dim pg As New PathGeometry
                pg.Figures.Add(pf)
                ' The scale factors turn the star's bounding box into exactly W×H, so the shape
                ' may be stretched unevenly.
                Dim stf As New ScaleTransform(W / pg.Bounds.Width, H / pg.Bounds.Height)
                pg = TrasformGeo.TrasformPathGeometry(pg, stf)
                ' The private overload returns half the scaled bounds, so W=200 and H=100 give a
                ' target of (Ox-100, Oy-50).
                pg = TrasformGeo.MoveToXY(pg, Ox - OffsetOriginPosition(pg).Width, Oy - OffsetOriginPosition(pg).Height)
                p.Clear()
                ' The vertex list is the start point plus every segment but the last, which
                ' repeats the start; with P1=5 that gives 1 + 9 = 10 vertices.
                p.Add(pg.Figures(0).StartPoint)
                For i = 0 To pg.Figures(0).Segments.Count - 2
                    p.Add(CType(pg.Figures(0).Segments(i), LineSegment).Point)
                Next
                PathGeo.Add(pg)
            Else
                ' Offsets are always taken from layer 0's vertex list with the total CutL, not
                ' from the previous layer.
                Dim p1Offset As New List(Of Windows.Point)
                For i = 0 To p.Count - 1
                    p1Offset.Add(Varie.GetParallelPoint(p, i, CutL, True))
                Next
                pf = New PathFigure
                pf.StartPoint = p1Offset(0)
                For i = 1 To p1Offset.Count - 1
                    pf.Segments.Add(New LineSegment(p1Offset(i), True))
                Next
                ' This segment goes back to the first offset point to close the figure.
                pf.Segments.Add(New LineSegment(p1Offset(0), True))
                Dim pg As New PathGeometry
                pg.Figures.Add(pf)
                PathGeo.Add(pg)
            End If

            Try
                CutL += DistancesVal.Item(iLayer)
            Catch ex As Exception
            End Try
        Next

        Distances = DistancesVal 'aggiorno le distanze
        ' If NLayer is below 1, PathGeo is empty and Item(-1) throws.
        Position = New Windows.Point(PathGeo.Item(PathGeo.Count - 1).Bounds.Left, PathGeo.Item(PathGeo.Count - 1).Bounds.Top)
    End Sub

    Public Function clone() As X013
        Dim res As New X013

        res.Width = Me.Width
        res.Height = Me.Height
        res.Position = Me.Position
        res.P1 = Me.P1
        res.P2 = Me.P2
        res.PathGeo.Clear()
        res.Distances.Clear()

        For Each d As Double In Me.Distances
            res.Distances.Add(d)
        Next

        OffsetOriginPosition()
        ' Since Position is the last layer's top-left, Position plus this offset equals layer 0's
        ' bounds centre, rounded to three decimals, so the copy is drawn around that centre. This
        ' needs at least one layer.
        res.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, res.Distances, Me.P1, Me.P2, Me.Position.X + OffsetOriginPosition.Width, Me.Position.Y + OffsetOriginPosition.Height)
        Return res

    End Function

    ''' <summary>
    '''trova la differenza di misure fra il layer esterno e quello interno
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size
        Return New Windows.Size(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width), Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height))
    End Function
    ''' <summary>
    '''trova la differenza delle posizioni dell'origine
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size

        ' Formatting to "0.000" and converting back rounds the centre; for example, 12.34567
        ' becomes 12.346.
        Dim CenterPGE10 As New Windows.Point(Format((PathGeo(0).Bounds.Left + PathGeo(0).Bounds.Right) / 2, "0.000"), Format((PathGeo(0).Bounds.Top + PathGeo(0).Bounds.Bottom) / 2, "0.000"))
        Return New Windows.Size(CenterPGE10.X - PathGeo(PathGeo.Count - 1).Bounds.Left, CenterPGE10.Y - PathGeo(PathGeo.Count - 1).Bounds.Top)
    End Function
    ''' <summary>
    ''' Returns about half the bounds size, measured from the rounded centre back to the top-left
    ''' corner.
    ''' </summary>
    Private Function OffsetOriginPosition(pg As PathGeometry) As Windows.Size
        Dim CenterPGE10 As New Windows.Point(Format((pg.Bounds.Left + pg.Bounds.Right) / 2, "0.000"), Format((pg.Bounds.Top + pg.Bounds.Bottom) / 2, "0.000"))
        Return New Windows.Size(CenterPGE10.X - pg.Bounds.Left, CenterPGE10.Y - pg.Bounds.Top)
    End Function
#End Region

End Class
