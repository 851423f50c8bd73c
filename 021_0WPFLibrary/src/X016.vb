' Builds an outline in nested layers around the rectangle (Ox, Oy, W, H). Every layer except the
' last is a plain closed rectangle grown outward by the accumulated distance. The last, outermost
' layer keeps its rectangle but adds a trapezoidal bulge on each side, P2 deep and starting P1
' from each corner. Redraw does all the drawing, reached from the two drawing constructors and
' from clone, and it sets Position at the top-left of the bulges. clone inverts that layout from
' Distances and P2 to find the origin, and the two size functions measure it from the same values.
Imports System.Windows
Imports System.Windows.Media

<Serializable()> Public Class X016
    'Classico

#Region "Proprietà"
    Private _P1 As Double
    Private _P2 As Double
    Private _width As Double
    Private _height As Double
    Private _Position As Point
    ''' <summary>
    ''' One geometry per layer. Index 0 sits on the W by H rectangle, and the last layer carries the
    ''' bulges.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    Private _Distances As New List(Of Double)
    Private _WithParameters As Boolean
    Private _Cuttable As Boolean
    Private _LargeVG As Boolean
    Private _UseSeXSeY As Boolean

    Public Property P1 As Double
        Get
            Return _P1
        End Get
        Set(value As Double)
            _P1 = value
        End Set
    End Property
    Public Property P2 As Double
        Get
            Return _P2
        End Get
        Set(value As Double)
            _P2 = value
        End Set
    End Property
    Public Property WithParameters As Boolean
        Get
            Return _WithParameters
        End Get
        Set(value As Boolean)
            _WithParameters = value
        End Set
    End Property
    Public Property Cuttable As Boolean
        Get
            Return _Cuttable
        End Get
        Set(value As Boolean)
            _Cuttable = value
        End Set
    End Property
    Public Property LargeVG As Boolean
        Get
            Return _LargeVG
        End Get
        Set(value As Boolean)
            _LargeVG = value
        End Set
    End Property
    Public Property UseSeXSeY As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Sets default flags only, with UseSeXSeY True. The geometry code in this class reads none of
    ''' them.
    ''' </summary>
    Public Sub New()
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
    End Sub

    ''' <summary>
    ''' Draws at origin (0, 0) through Redraw's optional parameters.
    ''' </summary>
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double) 'Ott. 2019
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2)
    End Sub

    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double, Ox As Double, Oy As Double) 'Ott. 2019
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, Ox, Oy)
    End Sub

#Region "Proprietà integrative"
    Public Property Width As Double
        Get
            Return _width
        End Get
        Set(value As Double)
            _width = value
        End Set
    End Property
    Public Property Height As Double
        Get
            Return _height
        End Get
        Set(value As Double)
            _height = value
        End Set
    End Property
    Public Property Position As Point
        Get
            Return _Position
        End Get
        Set(value As Point)
            _Position = value
        End Set
    End Property
    Public Property PathGeo As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property
    Public Property Distances As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(value As List(Of Double))
            _Distances = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Clears PathGeo and rebuilds every layer from the origin, sizes and distances.
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), p1val As Double, p2val As Double, Optional Ox As Double = 0, Optional Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        Dim offset As Double = 0 'Parametro per posizione
        PathGeo.Clear()

        '-------------------------------------------------------------
        'Layer interni: rettangoli; ultimo layer: rettangolo sagomato agli angoli
        '-------------------------------------------------------------
        Dim myPathFigure As PathFigure
        For i As Integer = 0 To NLayer - 1
            Dim myPathGeometry As New PathGeometry
            ' With NLayer = 1, only the shaped outline is drawn, at offset 0.
            If i < NLayer - 1 Then
                myPathFigure = New PathFigure
                ' The plain layer is a closed rectangle traced down the left side, along the
                ' bottom, up the right side and back along the top, each edge pushed out by
                ' offset.
                myPathFigure.StartPoint = New Point(Ox - offset, Oy - offset)
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + H + offset), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + H + offset), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy - offset), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset, Oy - offset), True))
                myPathGeometry.Figures.Add(myPathFigure)
            Else
                ' The shaped layer is 20 segments from the top-left corner, going down the left
                ' side first. On each side the edge runs P1 from the corner, slants out at 45
                ' degrees by P2, runs parallel P2 outside, slants back, and meets the next corner
                ' after P1. Example: W = 200, H = 100, offset 0, P1 = 10 and P2 = 5 put the left
                ' bulge at x = Ox - 5, from y = Oy + 15 to Oy + 85.
                myPathFigure = New PathFigure
                myPathFigure.StartPoint = New Point(Ox - offset, Oy - offset)
                ' A side keeps a flat outer run only while 2 * (P1 + P2) is less than its length,
                ' which is H or W plus 2 * offset. Past that, the slanted segments cross.
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset, Oy - offset + P1), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset - P2, Oy - offset + P1 + P2), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset - P2, Oy + H + offset - P1 - P2), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + H + offset - P1), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + H + offset), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset + P1, Oy + H + offset), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset + P1 + P2, Oy + H + offset + P2), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset - P1 - P2, Oy + H + offset + P2), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset - P1, Oy + H + offset), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + H + offset), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + H + offset - P1), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset + P2, Oy + H + offset - P1 - P2), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset + P2, Oy - offset + P1 + P2), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy - offset + P1), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy - offset), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset - P1, Oy - offset), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset - P1 - P2, Oy - offset - P2), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset + P1 + P2, Oy - offset - P2), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset + P1, Oy - offset), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset, Oy - offset), True))
                myPathGeometry.Figures.Add(myPathFigure)
            End If
            PathGeo.Add(myPathGeometry)
            ' offset grows only after a layer is drawn, so layer i sits at the sum of the first i
            ' distances. A missing entry, from a list shorter than NLayer - 1 or from Nothing, is
            ' swallowed and counts as a step of zero.
            Try
                If i < NLayer - 1 Then offset += DistancesVal(i)
            Catch ex As Exception
            End Try
        Next
        ' Keeps the caller's list object itself, so later changes to that list show up in
        ' Distances.
        _Distances = DistancesVal
        ' Position lies P2 beyond offset, where the notches bulge out. Here offset is the sum of
        ' the first NLayer - 1 distances, the ones the outermost layer used.
        _Position = New Point(Ox - offset - P2, Oy - offset - P2)
    End Sub


    ''' <summary>
    ''' Copies the measures and all four flags, and copies the distances into a fresh list. It then
    ''' redraws with the same layer count at the origin found by inverting Position.
    ''' </summary>
    Public Function clone() As X016
        'Mi ritorna una copia profonda dell'istanza
        Dim newI16 As New X016
        newI16.Width = Me.Width
        newI16.Height = Me.Height
        newI16.Position = Me.Position
        newI16.P1 = Me.P1
        newI16.P2 = Me.P2
        newI16.WithParameters = Me.WithParameters
        newI16.Cuttable = Me.Cuttable
        newI16.LargeVG = Me.LargeVG
        newI16.UseSeXSeY = Me.UseSeXSeY
        newI16.PathGeo.Clear()
        newI16.Distances.Clear()
        For Each d As Double In Me.Distances
            newI16.Distances.Add(d)
        Next

        'Calcolo Offset posizione origine
        Dim Offset As Double = 0
        ' Adds the same distances Redraw used, then P2 is added back. Example: distances 4 and 6,
        ' three layers, P2 = 5 and Ox = 0 give Position.X = -15, Offset = 10, and -15 + 10 + 5 =
        ' 0.
        For i As Integer = 0 To Math.Min(Me.PathGeo.Count - 1, Me.Distances.Count) - 1
            Offset += Me.Distances(i)
        Next

        'Ridisegno pathgeo
        newI16.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, newI16.Distances, Me.P1, Me.P2, Me.Position.X + Offset + Me.P2, Me.Position.Y + Offset + Me.P2)

        Return newI16
    End Function

    ''' <summary>
    ''' Sums every distance plus P2, returned as both width and height. With one entry per layer,
    ''' this includes the last distance, which Redraw does not add.
    ''' </summary>
    Function OffsetOriginPosition() As Size 'Offset posizione origine
        'Calcolo Offset posizione origine
        Dim Offset As Double = 0
        For Each d As Double In Distances
            Offset += d
        Next
        Return New Size(Offset + (P2), Offset + (P2))
    End Function
    ''' <summary>
    ''' Doubles the same sum and P2 on each axis, counting both sides. Example: distances 4 and 6
    ''' with P2 = 5 give 30 by 30.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size 'Dimensioni interne all'ultimo layer nel complesso dopo vg
        'Calcolo Offset posizione origine
        Dim Offset As Double = 0
        For Each d As Double In Distances
            Offset += d
        Next
        Return New Size(Offset * 2 + ((P2) * 2), Offset * 2 + (2 * (P2)))

    End Function
End Class
