' Builds nested closed outlines, one PathGeometry per layer, each made of two arcs of 150 points.
' The bottom arc is fitted to the bottom of a W by H box with its ends raised by P1, and the top
' arc to the top with its ends lowered by P1. Redraw finds both centres once, then draws both arcs
' for each layer at radius R1 plus a running sum of Distances. It closes each figure by starting
' it at its own last point. clone recovers the box origin from Position and redraws an independent
' copy there.
Imports System.Windows
Imports System.Windows.Media

<Serializable()>
Public Class X005
    ''' <summary>
    ''' _P1 is how far the arc ends sit from the box edges: the bottom arc's ends are P1 above the
    ''' bottom and the top arc's ends P1 below the top.
    ''' </summary>
    Private _P1, _width, _height As Double
    Private _Position As Point
    ''' <summary>
    ''' One closed figure per layer, with index 0 the innermost; Redraw empties and refills this
    ''' same list.
    ''' </summary>
    Private _PathGeo As List(Of PathGeometry) = New List(Of PathGeometry)
    ''' <summary>
    ''' The list last given to Redraw, kept by reference; entry K widens layers K + 1 onward.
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
    ''' Draws with the box's top-left corner at (0, 0); the other constructor takes that corner as
    ''' (Ox, Oy).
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
    ''' Rebuilds every layer; layer K1 uses radius R1 plus DistancesVal(0) through DistancesVal(K1 -
    ''' 1), so an entry at NLayer - 1 affects nothing.
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), p1val As Double, Optional Ox As Double = 0, Optional Oy As Double = 0)

        _width = W
        _height = H
        P1 = p1val
        ' Running outward offset of the layer being drawn.
        Dim spessoreTotale As Double = 0

        PathGeo.Clear()

        Dim C1 As New Point
        Dim C2 As Point

        Dim R1 As Double
        'Punto più basso
        Dim v1 As New Point(Ox, Oy + H - P1)
        Dim v2 As New Point(Ox + W / 2, Oy + H)
        Dim v3 As New Point(Ox + W, Oy + H - P1)
        ' For W = 100, H = 50 and P1 = 10 at the origin, the bottom points are (0, 40), (50, 50),
        ' (100, 40), and C1 is taken as the bottom arc's centre.
        ArcoPer3Punti(v1, v2, v3, C1, R1)
        'Punto più alto
        v1 = New Point(Ox + W, Oy + P1)
        v2 = New Point(Ox + W / 2, Oy)
        v3 = New Point(Ox, Oy + P1)
        ' This is the mirror set, (100, 10), (50, 0), (0, 10), listed right to left. The same R1
        ' variable is passed again, so the loop draws both arcs with the one radius it holds.
        ArcoPer3Punti(v1, v2, v3, C2, R1)

        Dim vA As New Vector
        Dim vB As New Vector
        Dim vC As New Vector(1, 0)

        For K1 As Integer = 0 To NLayer - 1
            ' hh and W2 come from the bottom circle only, finding where the offset bottom arc
            ' meets the widened sides. The resulting angles and step are reused unchanged for the
            ' top arc.
            Dim hh As Double = C1.X - (Ox - spessoreTotale)
            Dim W2 As Double = Math.Sqrt((R1 + spessoreTotale) ^ 2 - hh ^ 2)
            v1 = New Point(C1.X - hh, C1.Y + W2)
            v3 = New Point(C1.X + hh, C1.Y + W2)
            vA = New Vector(v1.X - C1.X, v1.Y - C1.Y)
            vB = New Vector(v3.X - C1.X, v3.Y - C1.Y)


            'angolo iniziale in senso antiorario
            Dim Angstart As Double = Vector.AngleBetween(vC, vA)
            ' AngleBetween returns -180..180; only a negative start is moved into 0..360, and the
            ' step uses the absolute span.
            If Angstart < 0 Then Angstart = 360 + Angstart
            Dim AngFine As Double = Vector.AngleBetween(vC, vB)

            ' 149 steps so the 150 points i = 0..149 cover the whole span from Angstart downward.
            Dim AngStep As Double = Math.Abs(Math.Abs(AngFine - Angstart) / (Int(150.0) - 1))
            Dim myPathFigure As New PathFigure


            For i As Integer = 0 To CInt(Int(150.0) - 1)
                ' No start point exists yet; the first segment will be drawn from the start point
                ' set after both arcs.
                Dim NewPoint As Point = getPointAtAngle(C1, R1 + spessoreTotale, Angstart - (AngStep * i))
                myPathFigure.Segments.Add(New LineSegment(NewPoint, True))
            Next


            ' Adding 180 degrees puts the second sweep on the opposite side of its centre, so the
            ' top arc spans the same angle as the bottom arc but facing the other way.
            Angstart += 180
            AngFine += 180
            For i As Integer = 0 To CInt(Int(150.0) - 1)
                ' Same radius and step as the bottom arc, so both arcs of a layer move outward
                ' together by the offset.
                Dim NewPoint As Point = getPointAtAngle(C2, R1 + spessoreTotale, Angstart - (AngStep * i))
                myPathFigure.Segments.Add(New LineSegment(NewPoint, True))
            Next

            ' Starting the figure at its own last point closes the outline: the first segment
            ' becomes the straight join from the top arc's end to the bottom arc's start. This
            ' must come after both loops because it reads the final segment.
            myPathFigure.StartPoint = New Point(CType(myPathFigure.Segments(myPathFigure.Segments.Count - 1), LineSegment).Point.X, CType(myPathFigure.Segments(myPathFigure.Segments.Count - 1), LineSegment).Point.Y)

            Dim myPathGeometry As New PathGeometry
            myPathGeometry.Figures.Add(myPathFigure)
            PathGeo.Add(myPathGeometry)
            Try
                ' A missing or out-of-range DistancesVal entry is swallowed, so later layers keep
                ' the last offset.
                If K1 < NLayer - 1 Then spessoreTotale += DistancesVal(K1)
            Catch ex As Exception

            End Try
        Next
        ' The caller's list object is kept, not copied.
        _Distances = DistancesVal
        ' Clone adds the same NLayer - 1 distances back to land on the same origin.
        _Position = New Point(Ox - spessoreTotale, Oy - spessoreTotale)

    End Sub

    ''' <summary>
    ''' Copies sizes and flags, builds a separate distance list, and redraws the copy's layers
    ''' instead of sharing geometry.
    ''' </summary>
    Public Function clone() As X005
        Dim copy As New X005

        copy.Width = Width
        copy.Height = Height

        ' This gets replaced when copy.Redraw recomputes Position.
        copy.Position = Position
        copy.P1 = P1
        copy.Cuttable = Cuttable
        copy.WithParameters = WithParameters
        copy.LargeVG = LargeVG
        copy.UseSeXSeY = UseSeXSeY

        copy.PathGeo.Clear()
        copy.Distances.Clear()
        Dim spess As Double
        For Each d As Double In Distances
            copy.Distances.Add(d)
        Next
        ' Adds back the first PathGeo.Count - 1 distances, capped by the list length. For example,
        ' 5, 3, 2 over three layers give 8, so Position (-8, -8) returns to origin (0, 0).
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            spess += Distances(i)
        Next
        ' The copy is redrawn on its own list, so later edits to either object's distances stay
        ' separate.
        copy.Redraw(Width, Height, PathGeo.Count, copy.Distances, P1, Position.X + spess, Position.Y + spess)

        Return copy
    End Function


End Class
