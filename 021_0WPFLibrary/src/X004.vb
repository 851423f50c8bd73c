' Builds a set of nested closed outlines, one PathGeometry per layer, each with a flat top edge
' and a bottom made of 150 points along a circular arc. The arc is set by three points at the
' bottom of a W by H box, with the two ends raised by P1. Redraw rebuilds PathGeo from scratch and
' pushes each later layer outward by a running sum of Distances. It then stores Position as the
' top-left corner of the outermost layer. The constructors only call Redraw, and clone recovers
' the original origin from Position before redrawing an independent copy.
Imports System.Windows
Imports System.Windows.Media

<Serializable()>
Public Class X004
    ''' <summary>
    ''' _P1 is the rise of the arc ends: Redraw puts the two end points P1 above the box's bottom
    ''' edge and the middle point on it.
    ''' </summary>
    Private _P1, _width, _height As Double
    Private _Position As Point
    ''' <summary>
    ''' One geometry per layer, with index 0 the innermost, unoffset layer; Redraw empties and
    ''' refills this same list object.
    ''' </summary>
    Private _PathGeo As List(Of PathGeometry) = New List(Of PathGeometry)
    ''' <summary>
    ''' Holds the very list passed to the last Redraw, not a copy, so later changes the caller makes
    ''' to that list show up here.
    ''' </summary>
    Private _Distances As List(Of Double) = New List(Of Double)
    Private _WithParameters As Boolean = True
    Private _Cuttable As Boolean = True
    Private _LargeVG As Boolean = False
    Private _UseSeXSeY As Boolean = False

    Public Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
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

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Draws with the box's top-left at (0, 0), so Position ends at minus the used distances, e.g.
    ''' (-8, -8) for distances 5, 3, 2 and three layers.
    ''' </summary>
    Public Sub New(W As Double,
                   H As Double,
                   NLayer As Integer,
                   Distances As List(Of Double),
                   pp1 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, 0, 0)
    End Sub

    Public Sub New(W As Double,
                   H As Double,
                   NLayer As Integer,
                   Distances As List(Of Double),
                   pp1 As Double,
                   Ox As Double,
                   Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, Ox, Oy)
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


    ''' <summary>
    ''' Rebuilds every layer; the distance added after layer K1 sets the offset of layer K1 + 1, so
    ''' DistancesVal(NLayer - 1) moves neither a layer nor Position.
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), p1val As Double, Optional Ox As Double = 0, Optional Oy As Double = 0)

        _width = W
        _height = H
        P1 = p1val
        ' Outward offset of the current layer: 0 for layer 0, then DistancesVal(0) + ... +
        ' DistancesVal(K1 - 1) for layer K1.
        Dim spessoreTotale As Double = 0

        ' Clearing first makes a second Redraw replace the layers instead of appending to them.
        PathGeo.Clear()

        Dim C1 As New Point
        Dim R1 As Double
        'Punto più basso
        Dim v1 As New Point(Ox, Oy + H - P1)
        Dim v2 As New Point(Ox + W / 2, Oy + H)
        Dim v3 As New Point(Ox + W, Oy + H - P1)
        ' The loop uses C1 and R1, as left by this call on the three box points, as the centre and
        ' base radius of every layer's arc.
        ArcoPer3Punti(v1, v2, v3, C1, R1)
        Dim vA As New Vector
        Dim vB As New Vector
        Dim vC As New Vector(1, 0)

        For K1 As Integer = 0 To NLayer - 1
            ' hh is the horizontal distance from the centre to this layer's left side x = Ox -
            ' offset, and W2 is how far below the centre the circle of radius R1 + offset crosses
            ' that side. For example, with C1 = (50, -80), R1 = 130 and Ox = 0, layer 0 gets hh =
            ' 50, W2 = 120, v1 = (0, 40) and v3 = (100, 40). With an offset of 5, hh = 55 and W2 =
            ' √15200 ≈ 123.29.
            Dim hh As Double = C1.X - (Ox - spessoreTotale)
            Dim W2 As Double = Math.Sqrt((R1 + spessoreTotale) ^ 2 - hh ^ 2)
            v1 = New Point(C1.X - hh, C1.Y + W2)
            v3 = New Point(C1.X + hh, C1.Y + W2)
            vA = New Vector(v1.X - C1.X, v1.Y - C1.Y)
            vB = New Vector(v3.X - C1.X, v3.Y - C1.Y)

            'angolo iniziale in senso antiorario
            Dim Angstart As Double = Vector.AngleBetween(vC, vA)
            ' AngleBetween gives degrees in -180..180 from the x axis; in the example vA = (-50,
            ' 120) gives about 112.62 and vB = (50, 120) about 67.38.
            If Angstart < 0 Then Angstart = 360 + Angstart
            Dim AngFine As Double = Vector.AngleBetween(vC, vB)

            ' Splits the span into 149 steps so points i = 0..149 run from Angstart down by the
            ' whole span, about 0.3036 degrees apart in the example.
            Dim AngStep As Double = Math.Abs(Math.Abs(AngFine - Angstart) / (Int(150.0) - 1))
            Dim myPathFigure As New PathFigure
            ' Starting at the layer's top-left corner makes the first drawn line run down to the
            ' first arc point, forming the left side.
            myPathFigure.StartPoint = New Point(Ox - spessoreTotale, Oy - spessoreTotale)


            For i As Integer = 0 To CInt(Int(150.0) - 1)
                ' Every layer shares centre C1 and only its radius grows, so the arcs are
                ' concentric.
                Dim NewPoint As Point = getPointAtAngle(C1, R1 + spessoreTotale, Angstart - (AngStep * i))
                myPathFigure.Segments.Add(New LineSegment(NewPoint, True))
            Next

            ' Goes across to the top-right corner, which also draws the right side from the last
            ' arc point, then back along the top to the start.
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + spessoreTotale, Oy - spessoreTotale), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox - spessoreTotale, Oy - spessoreTotale), True))

            Dim myPathGeometry As New PathGeometry
            myPathGeometry.Figures.Add(myPathFigure)
            PathGeo.Add(myPathGeometry)
            Try
                ' If DistancesVal is Nothing or shorter than NLayer - 1, the failing index is
                ' swallowed, and later layers keep the last offset instead of stopping the redraw.
                If K1 < NLayer - 1 Then spessoreTotale += DistancesVal(K1)
            Catch ex As Exception

            End Try
        Next
        _Distances = DistancesVal
        ' Clone adds the same NLayer - 1 distances back to find Ox and Oy.
        _Position = New Point(Ox - spessoreTotale, Oy - spessoreTotale)

    End Sub

    ''' <summary>
    ''' Copies sizes and flags, gives the copy its own distance list, and redraws its layers rather
    ''' than sharing the original's geometry.
    ''' </summary>
    Public Function clone() As X004
        Dim copy As New X004

        copy.Width = Width
        copy.Height = Height

        ' copy.Redraw below replaces this with a Position computed from the recovered origin.
        copy.Position = Position
        copy.P1 = P1
        copy.WithParameters = WithParameters
        copy.Cuttable = Cuttable
        copy.LargeVG = LargeVG
        copy.UseSeXSeY = UseSeXSeY

        copy.PathGeo.Clear()
        copy.Distances.Clear()
        Dim spess As Double
        For Each d As Double In Distances
            copy.Distances.Add(d)
        Next
        ' Sums only the distances Redraw applied, the first PathGeo.Count - 1 capped by how many
        ' exist. For example, with 5, 3, 2 over three layers this gives 8, and Position (-8, -8) +
        ' 8 recovers (0, 0). With no layers, the bound is -2 and nothing is added.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            spess += Distances(i)
        Next
        ' Passing copy.Distances keeps the copy on its own list instead of the original's.
        copy.Redraw(Width, Height, PathGeo.Count, copy.Distances, P1, Position.X + spess, Position.Y + spess)

        Return copy
    End Function


End Class
