' Two serializable shape classes build nested closed outlines as WPF PathGeometry objects from a
' width, a height and a few numeric parameters. In each class, Redraw is the only code that fills
' PathGeo: it stores its inputs, then draws one figure per layer, and each layer is pushed outward
' by the sum of the distances before it. X023 cuts the top edge with two 100-point arcs, and X024
' cuts it with two facing staircases. The parameterized constructors and clone all go through
' Redraw, and clone rebuilds the layers from the Position and Distances that Redraw left behind.
' OffsetGlobalInternalSize compares the first and last layer, so it needs at least one drawn
' layer.
Imports System.Windows
Imports System.Windows.Media
#Region "Bisellato x02 : dentro e fuori"
''' <summary>
''' Holds one shape's parameters and its layer outlines; the parameterless constructor leaves
''' PathGeo and Distances as empty lists, and clone relies on that before calling Redraw.
''' </summary>
<Serializable()> _
Public Class X023
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double)
        MyBase.New()
        Me._width = W
        Me._height = H
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3)
    End Sub
    ''' <summary>
    ''' Same as the constructor above, but the shape is drawn around the origin (Ox, Oy) instead of
    ''' Redraw's default (0, 0).
    ''' </summary>
    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal Ox As Double, ByVal Oy As Double)
        MyBase.New()
        Me._width = W
        Me._height = H
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, Ox, Oy)
    End Sub
    Dim _P1 As Double
    Public Property P1() As Double
        Get
            Return Me._P1
        End Get
        Set(ByVal value As Double)
            Me._P1 = value
        End Set
    End Property

    Dim _P2 As Double
    Public Property P2() As Double
        Get
            Return Me._P2
        End Get
        Set(ByVal value As Double)
            Me._P2 = value
        End Set
    End Property

    Dim _P3 As Double
    Public Property P3() As Double
        Get
            Return Me._P3
        End Get
        Set(ByVal value As Double)
            Me._P3 = value
        End Set
    End Property
    Private _width As Double
    Public Property Width() As Double
        Get
            Return Me._width
        End Get
        Set(ByVal value As Double)
            Me._width = value
        End Set
    End Property
    Private _height As Double
    Public Property Height() As Double
        Get
            Return Me._height
        End Get
        Set(ByVal value As Double)
            Me._height = value
        End Set
    End Property
    Dim _Position As Windows.Point
    Public Property Position() As Windows.Point
        Get
            Return Me._Position
        End Get
        Set(ByVal value As Windows.Point)
            Me._Position = value
        End Set
    End Property
    ''' <summary>
    ''' Index 0 is the innermost outline at offset 0, and each later index is one layer further out.
    ''' </summary>
    Dim _PathGeo As New List(Of Media.PathGeometry)
    Public Property PathGeo() As List(Of Media.PathGeometry)
        Get
            Return Me._PathGeo
        End Get
        Set(ByVal value As List(Of Media.PathGeometry))
            Me._PathGeo = value
        End Set
    End Property
    ''' <summary>
    ''' After Redraw this is the caller's own list object, because a List is a reference type, so
    ''' later edits to that list change what clone reads.
    ''' </summary>
    Dim _Distances As New List(Of Double)
    Public Property Distances() As List(Of Double)
        Get
            Return Me._Distances
        End Get
        Set(ByVal value As List(Of Double))
            Me._Distances = value
        End Set
    End Property

    ''' <summary>
    ''' NLayer figures come out even when DistancesVal is short, and Width, Height, P1–P3 and
    ''' Position are all overwritten here, so values set beforehand through the properties do not
    ''' survive.
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        Me._width = W
        Me._height = H
        Me.P1 = p1val
        Me.P2 = p2val
        Me.P3 = p3val
        Dim Offset As Double = 0
        ' Both arc centres lie on the layer-0 top edge line y = Oy + P2, spaced P1 − 2·P2 apart
        ' horizontally.
        Dim CentroArcoH1 As New Point(Ox + Me.P3 + Me.P2, Oy + Me.P2)
        Dim CentroArcoH3 As New Point(Ox + Me.P3 + Me.P1 - Me.P2, Oy + Me.P2)
        Dim externa As Point
        Dim AH3 As Double
        Dim element As Vector
        Dim AxisZero As New Vector(1, 0)
        Dim ArcoH3 As Double
        ' Cleared first so that a second Redraw replaces the layers instead of appending to them.
        Me.PathGeo.Clear()
        For j As Integer = 0 To NLayer - 1
            Dim offint = Offset
            ' The point at this horizontal distance from CentroArcoH3 lies on the circle of radius
            ' P2 + Offset and on this layer's top edge y = Oy + P2 − Offset. With P2 = 10 and
            ' Offset = 2, local = √(144 − 4) ≈ 11.83. An Offset below −P2/2 makes the argument
            ' negative, and Math.Sqrt then returns NaN.
            Dim local As Double = Math.Sqrt((Me.P2 + Offset) ^ 2 - offint ^ 2)
            externa = New Point(CentroArcoH3.X + local, CentroArcoH3.Y - offint)
            element = New Vector(externa.X - CentroArcoH3.X, externa.Y - CentroArcoH3.Y)

            ' Continuing the example, the vector (11.83, −2) gives AH3 ≈ −9.59 degrees and ArcoH3
            ' ≈ 80.41. At Offset 0 the vector is (P2, 0), which gives AH3 = 0 and ArcoH3 = 90.
            AH3 = Vector.AngleBetween(AxisZero, element)
            ArcoH3 = Math.Abs(-90 - AH3)
            Math.Abs(ArcoH3 / 99)
            Dim pf As New PathFigure
            ' The rectangle's sides move out by Offset on every side: start at top-left, go down,
            ' right, up, then back left along the top edge.
            pf.StartPoint = New Point(Ox - Offset, Oy + Me.P2 - Offset)
            pf.Segments.Add(New LineSegment(New Point(Ox - Offset, Oy + Me.P2 + H + Offset), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + W + Offset, Oy + Me.P2 + H + Offset), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + W + Offset, Oy + Me.P2 - Offset), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + Me.P3 + Me.P1 + Offset, Oy + Me.P2 - Offset), True))
            ' k runs 0 to 99, so the angle goes from AH3 down to exactly AH3 − ArcoH3 in 100
            ' points; in the example, −9.59 to −90.
            For k As Integer = 0 To 99
                pf.Segments.Add(New LineSegment(Varie.getPointAtAngle(CentroArcoH3, Me.P2 + Offset, AH3 - ArcoH3 / 99 * k), True))
            Next
            Math.Abs(AH3)
            ' The second arc reuses ArcoH3 from the first arc, so its sweep mirrors the first:
            ' from −90 to −90 − ArcoH3, which is −170.41 in the example.
            AH3 = -90
            For k As Integer = 0 To 99
                pf.Segments.Add(New LineSegment(Varie.getPointAtAngle(CentroArcoH1, Me.P2 + Offset, AH3 - ArcoH3 / 99 * k), True))
            Next
            ' Returns to the start point so the figure closes on the rectangle's top-left corner.
            pf.Segments.Add(New LineSegment(New Point(Ox - Offset, Oy + Me.P2 - Offset), True))
            Dim pathgeometry As New Media.PathGeometry
            pathgeometry.Figures.Add(pf)
            Me.PathGeo.Add(pathgeometry)
            ' If DistancesVal has fewer than NLayer - 1 entries, or is Nothing, the exception is
            ' swallowed and Offset stays put, so the remaining layers repeat the last outline.
            Try
                If j < NLayer - 1 Then Offset += DistancesVal(j)
            Catch ex As Exception
            End Try
        Next
        Me._Distances = DistancesVal
        ' Offset holds only the distances the outermost layer used. With distances 2 and 3 and
        ' two layers, the layers sit at offsets 0 and 2 and Position is (Ox − 2, Oy − 2).
        Me._Position = New Point(Ox - Offset, Oy - Offset)

    End Sub
    ''' <summary>
    ''' Adding back to Position the first NLayer - 1 distances, the ones Redraw subtracted,
    ''' recovers the Ox and Oy that produced it.
    ''' </summary>
    Public Function clone() As X023
        Dim X As New X023
        X.Width = Me.Width
        X.Height = Me.Height
        X.Position = Me.Position
        X.P1 = Me.P1
        X.P2 = Me.P2
        X.P3 = Me.P3
        X.PathGeo.Clear()
        X.Distances.Clear()
        Dim OffsetGlobale As Double
        For Each item As Double In Me.Distances
            X.Distances.Add(item)
        Next
        ' The Min limit matches how Redraw used the list. With three layers and the single
        ' distance 2, Redraw added only 2 before indexing failed, and this loop also sums just
        ' that one value.
        For i As Integer = 0 To Math.Min(Me.PathGeo.Count - 1, Me.Distances.Count) - 1
            OffsetGlobale += Me.Distances(i)
        Next
        ' NLayer is taken from the layer count, and the copied list becomes the clone's Distances,
        ' so the clone shares no list with the source.
        X.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, X.Distances, Me.P1, Me.P2, Me.P3, Me.Position.X + OffsetGlobale, Me.Position.Y + OffsetGlobale)

        Return X

    End Function
    ''' <summary>
    ''' This and the next three flags are only stored here; clone does not copy them, so a clone
    ''' keeps their defaults.
    ''' </summary>
    Dim _WithParameters As Boolean = True
    Public Property WithParameters() As Boolean
        Get
            Return Me._WithParameters
        End Get
        Set(ByVal value As Boolean)
            Me._WithParameters = value
        End Set
    End Property
    Dim _Cuttable As Boolean = True
    Public Property Cuttable() As Boolean
        Get
            Return Me._Cuttable
        End Get
        Set(ByVal value As Boolean)
            Me._Cuttable = value
        End Set
    End Property
    Dim _LargeVG As Boolean = False
    Public Property LargeVG() As Boolean
        Get
            Return Me._LargeVG
        End Get
        Set(ByVal value As Boolean)
            Me._LargeVG = value
        End Set
    End Property
    Dim _UseSeXSeY As Boolean = True
    Public Property UseSeXSeY() As Boolean
        Get
            Return Me._UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            Me._UseSeXSeY = value
        End Set
    End Property
    ''' <summary>
    ''' Item(0) throws if no layer has been drawn. With one layer both differences are zero, and the
    ''' result is (0, P2). If the vertical sides set each layer's horizontal bounds, layers at
    ''' offsets 0 and 5 give a width of 10.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Return New Size(Math.Abs(Me.PathGeo.Item(0).Bounds.Width - Me.PathGeo.Item(Me.PathGeo.Count - 1).Bounds.Width), Math.Abs(Me.PathGeo.Item(0).Bounds.Height - Me.PathGeo.Item(Me.PathGeo.Count - 1).Bounds.Height) + Me.P2)
    End Function
End Class
#End Region
#Region "Bisellato x02 : denti"
''' <summary>
''' Same structure and layer rules as X023, but the top edge is cut by a stepped notch described by
''' P1, P3, P4 and P5.
''' </summary>
<Serializable()> _
Public Class X024
    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double)
        MyBase.New()
        Me._width = W
        Me._height = H
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5)
    End Sub
    ''' <summary>
    ''' As the constructor above, with the shape drawn around (Ox, Oy).
    ''' </summary>
    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal Ox As Double, ByVal Oy As Double)
        MyBase.New()
        Me._width = W
        Me._height = H
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, Ox, Oy)
    End Sub
    Dim _P1 As Double
    Public Property P1() As Double
        Get
            Return Me._P1
        End Get
        Set(ByVal value As Double)
            Me._P1 = value
        End Set
    End Property

    Dim _P2 As Double
    Public Property P2() As Double
        Get
            Return Me._P2
        End Get
        Set(ByVal value As Double)
            Me._P2 = value
        End Set
    End Property

    Dim _P3 As Double
    Public Property P3() As Double
        Get
            Return Me._P3
        End Get
        Set(ByVal value As Double)
            Me._P3 = value
        End Set
    End Property

    Dim _P4 As Double
    Public Property P4() As Double
        Get
            Return Me._P4
        End Get
        Set(ByVal value As Double)
            Me._P4 = value
        End Set
    End Property

    Dim _P5 As Double
    Public Property P5() As Double
        Get
            Return Me._P5
        End Get
        Set(ByVal value As Double)
            Me._P5 = value
        End Set
    End Property
    Private _width As Double
    Public Property Width() As Double
        Get
            Return Me._width
        End Get
        Set(ByVal value As Double)
            Me._width = value
        End Set
    End Property
    Private _height As Double
    Public Property Height() As Double
        Get
            Return Me._height
        End Get
        Set(ByVal value As Double)
            Me._height = value
        End Set
    End Property
    Dim _Position As Windows.Point
    Public Property Position() As Windows.Point
        Get
            Return Me._Position
        End Get
        Set(ByVal value As Windows.Point)
            Me._Position = value
        End Set
    End Property
    Dim _PathGeo As New List(Of Media.PathGeometry)
    Public Property PathGeo() As List(Of Media.PathGeometry)
        Get
            Return Me._PathGeo
        End Get
        Set(ByVal value As List(Of Media.PathGeometry))
            Me._PathGeo = value
        End Set
    End Property
    Dim _Distances As New List(Of Double)
    Public Property Distances() As List(Of Double)
        Get
            Return Me._Distances
        End Get
        Set(ByVal value As List(Of Double))
            Me._Distances = value
        End Set
    End Property

    ''' <summary>
    ''' Each layer runs: rectangle, right notch wall, right staircase up, top run, left staircase
    ''' down, left notch wall, back to start. Right-hand x values gain Offset and left-hand ones
    ''' lose it, so outer layers widen the notch.
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, ByVal p4val As Double, ByVal p5val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        Me._width = W
        Me._height = H
        Me.P1 = p1val
        Me.P2 = p2val
        Me.P3 = p3val
        Me.P4 = p4val
        Me.P5 = p5val
        Dim Offset As Double = 0
        Me.PathGeo.Clear()
        For j As Integer = 0 To NLayer - 1
            Dim pf As New PathFigure
            pf.StartPoint = New Point(Ox - Offset, Oy + Me.P2 - Offset)
            pf.Segments.Add(New LineSegment(New Point(Ox - Offset, Oy + Me.P2 + H + Offset), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + W + Offset, Oy + Me.P2 + H + Offset), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + W + Offset, Oy + Me.P2 - Offset), True))
            ' The notch's right edge is x = Ox + P3 + P1, and its left edge, set further down, is
            ' x = Ox + P3.
            pf.Segments.Add(New LineSegment(New Point(Ox + Me.P3 + Me.P1 + Offset, Oy + Me.P2 - Offset), True))


            ' The staircases start and end at height Oy + P4·P5, and each step is P4 wide and P4
            ' tall.
            pf.Segments.Add(New LineSegment(New Point(Ox + Me.P3 + Me.P1 + Offset, Oy + Me.P4 * Me.P5 - Offset), True))
            ' Each pass moves left by P4, then up by P4. With P4 = 2 and P5 = 3 (Offset 0), y goes
            ' 6, 4, 2, 0, ending at Oy. The loop count is P5 converted to Integer, while the
            ' heights use P5 itself, so the stairs reach y = Oy − Offset only when P5 is whole.
            ' When P5 is zero or negative, no steps are drawn.
            For i As Integer = 1 To Me.P5
                pf.Segments.Add(New LineSegment(New Point(Ox + Me.P3 + Me.P1 - Me.P4 * i + Offset, Oy + Me.P4 * Me.P5 - Me.P4 * (i - 1) - Offset), True))
                pf.Segments.Add(New LineSegment(New Point(Ox + Me.P3 + Me.P1 - Me.P4 * i + Offset, Oy + Me.P4 * Me.P5 - Me.P4 * (i) - Offset), True))
            Next
            ' Mirrors the right staircase from the top down. The first point makes the horizontal
            ' top run to x = Ox + P3 + P4·P5; the later points go down P4, then left P4, ending at
            ' x = Ox + P3 + P4 − Offset.
            For i As Integer = Me.P5 To 1 Step -1
                pf.Segments.Add(New LineSegment(New Point(Ox + Me.P3 + Me.P4 * i - Offset, Oy + Me.P4 * Me.P5 - Me.P4 * (i) - Offset), True))
                pf.Segments.Add(New LineSegment(New Point(Ox + Me.P3 + Me.P4 * i - Offset, Oy + Me.P4 * Me.P5 - Me.P4 * (i - 1) - Offset), True))
            Next
            ' Closes the staircase onto the notch's left wall, then runs down to the top edge line
            ' y = Oy + P2 − Offset.
            pf.Segments.Add(New LineSegment(New Point(Ox + Me.P3 - Offset, Oy + Me.P4 * Me.P5 - Offset), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + Me.P3 - Offset, Oy + Me.P2 - Offset), True))

            pf.Segments.Add(New LineSegment(New Point(Ox - Offset, Oy + Me.P2 - Offset), True))

            Dim pathgeometry As New Media.PathGeometry
            pathgeometry.Figures.Add(pf)
            Me.PathGeo.Add(pathgeometry)
            ' As in X023, a Nothing or short DistancesVal is swallowed, and the remaining layers
            ' repeat the last offset.
            Try
                If j < NLayer - 1 Then Offset += DistancesVal(j)
            Catch ex As Exception
            End Try
        Next
        Me._Distances = DistancesVal
        ' As in X023, Position is the origin shifted back by the total offset the outermost layer
        ' used.
        Me._Position = New Point(Ox - Offset, Oy - Offset)

    End Sub
    ''' <summary>
    ''' As in X023.clone, adding the first NLayer - 1 distances back to Position recovers the
    ''' original origin.
    ''' </summary>
    Public Function clone() As X024
        Dim X As New X024
        X.Width = Me.Width
        X.Height = Me.Height
        X.Position = Me.Position
        X.P1 = Me.P1
        X.P2 = Me.P2
        X.P3 = Me.P3
        X.P4 = Me.P4
        X.P5 = Me.P5
        X.PathGeo.Clear()
        X.Distances.Clear()
        Dim OffsetGlobale As Double
        For Each item As Double In Me.Distances
            X.Distances.Add(item)
        Next
        ' Sums only the distances Redraw actually applied, so clone recovers the original Ox and
        ' Oy.
        For i As Integer = 0 To Math.Min(Me.PathGeo.Count - 1, Me.Distances.Count) - 1
            OffsetGlobale += Me.Distances(i)
        Next
        X.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, X.Distances, Me.P1, Me.P2, Me.P3, Me.P4, Me.P5, Me.Position.X + OffsetGlobale, Me.Position.Y + OffsetGlobale)

        Return X

    End Function
    ''' <summary>
    ''' This flag and the three after it are not read by any code here, and clone leaves them at
    ''' their defaults.
    ''' </summary>
    Dim _WithParameters As Boolean = True
    Public Property WithParameters() As Boolean
        Get
            Return Me._WithParameters
        End Get
        Set(ByVal value As Boolean)
            Me._WithParameters = value
        End Set
    End Property
    Dim _Cuttable As Boolean = True
    Public Property Cuttable() As Boolean
        Get
            Return Me._Cuttable
        End Get
        Set(ByVal value As Boolean)
            Me._Cuttable = value
        End Set
    End Property
    Dim _LargeVG As Boolean = False
    Public Property LargeVG() As Boolean
        Get
            Return Me._LargeVG
        End Get
        Set(ByVal value As Boolean)
            Me._LargeVG = value
        End Set
    End Property
    Dim _UseSeXSeY As Boolean = True
    Public Property UseSeXSeY() As Boolean
        Get
            Return Me._UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            Me._UseSeXSeY = value
        End Set
    End Property
    ''' <summary>
    ''' Same calculation as in X023: it throws on an empty PathGeo, and it adds P2 to the height
    ''' difference between the first and last layer bounds.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Return New Size(Math.Abs(Me.PathGeo.Item(0).Bounds.Width - Me.PathGeo.Item(Me.PathGeo.Count - 1).Bounds.Width), Math.Abs(Me.PathGeo.Item(0).Bounds.Height - Me.PathGeo.Item(Me.PathGeo.Count - 1).Bounds.Height) + Me.P2)
    End Function
End Class
#End Region
