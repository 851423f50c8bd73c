' Builds nested outlines of a W-by-H shape whose bottom and top edges are both circular arcs, the
' top one mirroring the bottom, and stores one WPF PathGeometry per layer in PathGeo. Redraw fits
' a circle to three points on the bottom edge and reflects its centre across the shape's
' horizontal middle. Each layer is then traced as two sides joined by 150 samples on each arc, all
' pushed outward by the layer's cumulative offset. The constructors forward to Redraw, and clone
' recovers the origin from Position and Distances and runs Redraw again.
Imports System.Math
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
<Serializable()> Public Class X002

    Private _P1 As Double
    ''' <summary>
    ''' Horizontal distance from the left edge at Ox to where both arcs start. The top arc, being a
    ''' mirror image, starts at the same x as the bottom one.
    ''' </summary>
    Public Property P1 As Double
        Get
            Return Me._P1
        End Get
        Set(ByVal value As Double)
            Me._P1 = value
        End Set
    End Property
    Private _P2 As Double
    ''' <summary>
    ''' Mirrors P1 from the right edge, so at layer 0 each arc spans W - P1 - P2 horizontally.
    ''' </summary>
    Public Property P2 As Double
        Get
            Return Me._P2
        End Get
        Set(ByVal value As Double)
            Me._P2 = value
        End Set
    End Property
    Private _P3 As Double
    ''' <summary>
    ''' Depth of each arc. At layer 0 the straight sides run from Oy + P3 down to Oy + H - P3.
    ''' </summary>
    Public Property P3 As Double
        Get
            Return Me._P3
        End Get
        Set(ByVal value As Double)
            Me._P3 = value
        End Set
    End Property

    Private _width As Double
    Private _height As Double
    Private _Position As Point
    ''' <summary>
    ''' One geometry per layer, innermost first. Redraw clears the list and refills it.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' Gaps between successive layers. Entry c is added to the offset after layer c has been built.
    ''' </summary>
    Private _Distances As New List(Of Double)

    Private _WithParameters As Boolean = True
    Public Property WithParameters As Boolean
        Get
            Return Me._WithParameters
        End Get
        Set(ByVal value As Boolean)
            Me._WithParameters = value
        End Set
    End Property
    Private _Cuttable As Boolean = True
    Public Property Cuttable As Boolean
        Get
            Return Me._Cuttable
        End Get
        Set(ByVal value As Boolean)
            Me._Cuttable = value
        End Set
    End Property
    Private _LargeVG As Boolean = False
    Public Property LargeVG As Boolean
        Get
            Return Me._LargeVG
        End Get
        Set(ByVal value As Boolean)
            Me._LargeVG = value
        End Set
    End Property
    Private _UseSeXSeY As Boolean = False
    Public Property UseSeXSeY As Boolean
        Get
            Return Me._UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            Me._UseSeXSeY = value
        End Set
    End Property
    Public Sub New()

    End Sub

    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double)
        Me._width = W
        Me._height = H
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3)
    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal Ox As Double, ByVal Oy As Double)
        Me._width = W
        Me._height = H
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, Ox, Oy)
    End Sub
    Public Property Width As Double
        Get
            Return Me._width
        End Get
        Set(ByVal value As Double)
            Me._width = value
        End Set
    End Property
    Public Property Height As Double
        Get
            Return Me._height
        End Get
        Set(ByVal value As Double)
            Me._height = value
        End Set
    End Property

    Public Property Position As Point
        Get
            Return Me._Position
        End Get
        Set(ByVal value As Point)
            Me._Position = value
        End Set
    End Property
    Public Property PathGeo As List(Of PathGeometry)
        Get
            Return Me._PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            Me._PathGeo = value
        End Set
    End Property
    Public Property Distances As List(Of Double)
        Get
            Return Me._Distances
        End Get
        Set(ByVal value As List(Of Double))
            Me._Distances = value
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds every layer from scratch and overwrites the size, P1 to P3, Distances and Position.
    ''' An NLayer of zero or less leaves PathGeo empty and sets Position to (Ox, Oy).
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)

        Me._width = W
        Me._height = H
        Me.P1 = p1val
        Me.P2 = p2val
        Me.P3 = p3val
        ' With P3 at zero the three fit points would be collinear on Oy + H and could not define a
        ' circle, so non-positive values become 1.
        If Me.P3 <= 0 Then Me.P3 = 1


        Me.PathGeo.Clear()
        Dim centro As New Point
        Dim raggio As Double
        ' The left end, the lowest middle point and the right end of the bottom arc. After the
        ' Varie.ArcoPer3Punti call, centro and raggio are read as that circle's centre and radius.
        Dim pmedio As New Point(Ox + Me.P1, Oy + H - Me.P3)
        Dim pmaggiore As New Point(Ox + Me.P1 + (W - Me.P1 - Me.P2) / 2, Oy + H)
        Dim paltezza As New Point(Ox + W - Me.P2, Oy + H - Me.P3)

        Varie.ArcoPer3Punti(pmedio, pmaggiore, paltezza, centro, raggio)
        Dim v1 As New Vector
        Dim v2 As New Vector(pmaggiore.X - centro.X, pmaggiore.Y - centro.Y)
        Dim v3 As New Vector

        Dim vXpos As New Vector(1, 0)

        Dim valoreangolo As Double
        Dim incrementoangolo As Double
        Dim incrementoangolo2 As Double = 0
        Dim cateto As Double
        ' seymeno is centro reflected across y = Oy + H / 2, since its Y equals 2·Oy + H -
        ' centro.Y. With W 100, H 50, P1 = P2 = 20, P3 10 at origin 0, the bottom circle has
        ' centre (50,0) and radius 50, and seymeno is (50,50). The same radius about seymeno
        ' passes through (20,10), (50,0) and (80,10).
        Dim seymeno As New Point(centro.X, Oy + Me.P3 + (Oy + H - Me.P3 - centro.Y))

        ' Layer c uses offset incrementoangolo2, the sum of the first c distances. Both circles
        ' grow by that offset and the straight edges move out by the same amount.
        For c = 0 To NLayer - 1
            cateto = Oy + H - Me.P3 - centro.Y + incrementoangolo2
            ' Half chord where the enlarged bottom circle crosses the offset bottom edge. In the
            ' example cateto is 40, which gives sqrt(50² - 40²) = 30 and crossings at x 20 and 80.
            incrementoangolo = Sqrt(((raggio + incrementoangolo2) ^ 2) - ((cateto) ^ 2))
            pmedio = New Point(centro.X - incrementoangolo, centro.Y + cateto)
            paltezza = New Point(centro.X + incrementoangolo, centro.Y + cateto)
            v1 = New Vector(pmedio.X - centro.X, pmedio.Y - centro.Y)
            v3 = New Vector(paltezza.X - centro.X, paltezza.Y - centro.Y)
            valoreangolo = Vector.AngleBetween(vXpos, v1)
            If valoreangolo < 0 Then valoreangolo = 360 + valoreangolo
            ' Angle step of the sweep split into 149 parts, so 150 samples hit both ends. The
            ' example sweeps from about 126.87 to 53.13 degrees, a step of about 0.495.
            incrementoangolo = Abs(Abs(Vector.AngleBetween(vXpos, v3) - valoreangolo) / (Int(150) - 1)) ' incremento per tracciare l'arco

            Dim myPathFigure1 As New PathFigure()
            ' The outline starts at the offset top-left corner of the straight part, at height Oy
            ' + P3 - offset.
            myPathFigure1.StartPoint = New Point(Ox + -incrementoangolo2, Oy + Me.P3 + -incrementoangolo2)
            myPathFigure1.Segments.Add(New LineSegment(New Point(Ox + (-incrementoangolo2), Oy + H - Me.P3 + incrementoangolo2), True))
            For i As Integer = 0 To Int(150) - 1
                myPathFigure1.Segments.Add(New LineSegment(Varie.getPointAtAngle(centro, raggio + incrementoangolo2, (valoreangolo - (incrementoangolo * i))), True))
            Next
            myPathFigure1.Segments.Add(New LineSegment(New Point(Ox + W + incrementoangolo2, Oy + H - Me.P3 + incrementoangolo2), True))
            myPathFigure1.Segments.Add(New LineSegment(New Point(Ox + W + incrementoangolo2, Oy + Me.P3 + -incrementoangolo2), True))
            ' The bottom arc's ends lie at one height and symmetric about centro's vertical.
            ' Turning its sweep half a turn around seymeno therefore gives the mirror image,
            ' traversed from the right end back to the left, which continues from the right side.
            ' In the example the sweep becomes about 306.87 to 233.13 degrees.
            valoreangolo = valoreangolo + 180
            For i As Integer = 0 To Int(150) - 1
                ' Uses the same step and the same enlarged radius as the bottom arc, so the top
                ' arc also gets 150 samples.
                myPathFigure1.Segments.Add(New LineSegment(Varie.getPointAtAngle(seymeno, raggio + incrementoangolo2, (valoreangolo - (incrementoangolo * i))), True))
            Next

            ' Closes the outline back at the start point.
            myPathFigure1.Segments.Add(New LineSegment(New Point(Ox + (-incrementoangolo2), Oy + Me.P3 + (-incrementoangolo2)), True))
            Dim myPathGeometry As New PathGeometry
            myPathGeometry.Figures.Add(myPathFigure1)

            Me.PathGeo.Add(myPathGeometry)
            Try
                ' Only NLayer - 1 distances are consumed. A short or Nothing DistancesVal raises
                ' an exception that is swallowed, so the offset stays the same and later layers
                ' repeat the last outline.
                If c < NLayer - 1 Then incrementoangolo2 = incrementoangolo2 + (DistancesVal(c))
            Catch ex As Exception

            End Try
        Next
        ' Keeps the caller's list object itself, so later changes to that list show through
        ' Distances.
        Me._Distances = DistancesVal
        ' The total holds only the distances the outermost outline used, so Position is the
        ' top-left of its bounds.
        Me._Position = New Point(Ox - incrementoangolo2, Oy - incrementoangolo2)
    End Sub
    ''' <summary>
    ''' Copies the flags and P1 to P3 and takes a fresh copy of Distances, then lets Redraw
    ''' regenerate as many layers as PathGeo holds. The Position assigned here is replaced by
    ''' Redraw's own.
    ''' </summary>
    Public Function clone() As X002
        Dim newX As New X002
        newX.Width = Me.Width
        newX.Height = Me.Height
        newX.Position = Me.Position
        newX.P1 = Me.P1
        newX.P2 = Me.P2
        newX.P3 = Me.P3
        newX.WithParameters = Me.WithParameters
        newX.Cuttable = Me.Cuttable
        newX.LargeVG = Me.LargeVG
        newX.UseSeXSeY = Me.UseSeXSeY
        newX.PathGeo.Clear()
        newX.Distances.Clear()
        Dim inpos As Double
        For Each d As Double In Me.Distances
            newX.Distances.Add(d)
        Next
        ' Sums at most one fewer distance than there are layers, and never more than the list
        ' holds, because those are the only entries Redraw could have added.
        For i As Integer = 0 To Min(Me.PathGeo.Count - 1, Me.Distances.Count) - 1
            inpos = inpos + Me.Distances(i)
        Next
        ' Adding back the distances Redraw took, the ones the outermost layer used, recovers the
        ' original origin. For example, two layers with Distances {5, 10} give Position -5 and
        ' origin 0.
        newX.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, newX.Distances, Me.P1, Me.P2, Me.P3, Me.Position.X + inpos, Me.Position.Y + inpos)
        Return newX
    End Function

End Class
