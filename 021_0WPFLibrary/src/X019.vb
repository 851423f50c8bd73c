' Builds nested closed outlines around a W by H rectangle at origin (Ox, Oy), with one WPF
' PathGeometry per layer in PathGeo, innermost first. Construction and clone both run through
' Redraw, which pushes each layer outward by the running sum of the spacing list. Every layer but
' the last is a plain rectangle. The outermost one has a trapezoidal notch cut inward by P2 on
' each side, with 45-degree ends, starting P1 from each corner. Nothing reaches past the outer
' rectangle, so Position, clone and the Offset functions leave P2 out, unlike X017.
Imports System.Windows
Imports System.Windows.Media

<Serializable()> Public Class X019

    ''' <summary>
    ''' Distance from each corner of the outermost outline to where its notch begins; only the last
    ''' layer in Redraw reads it.
    ''' </summary>
    Private _P1 As Double
    Property P1 As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property

    ''' <summary>
    ''' Depth of each notch into the outermost rectangle; because it cuts inward, it never enters
    ''' Position or the offsets.
    ''' </summary>
    Private _P2 As Double
    Property P2 As Double
        Get
            Return _P2
        End Get
        Set(ByVal value As Double)
            _P2 = value
        End Set
    End Property


    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Top-left corner of the outermost rectangle, which is also its bounding box because the
    ''' notches cut inward.
    ''' </summary>
    Private _Position As Windows.Point
    ''' <summary>
    ''' Redraw clears and refills the list held here.
    ''' </summary>
    Private _PathGeo As New List(Of Windows.Media.PathGeometry)
    ''' <summary>
    ''' Entry i is the gap from layer i to layer i+1; Redraw stores the caller's list object here.
    ''' </summary>
    Private _Distances As New List(Of Double)

    Public Property WithParameters As Boolean = True
    Public Property Cuttable As Boolean = True
    Public Property LargeVG As Boolean = False
    Public Property UseSeXSeY As Boolean = True

    ''' <summary>
    ''' Leaves lists empty and numbers zero; clone fills the rest through Redraw.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Draws at origin (0, 0); Redraw assigns width and height again.
    ''' </summary>
    Public Sub New(ByVal W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, 0, 0)
    End Sub

    Public Sub New(ByVal W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double, Ox As Double, Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, Ox, Oy)
    End Sub

    Public Property Width As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            _width = value
        End Set
    End Property

    Public Property Height As Double
        Get
            Return _height
        End Get
        Set(ByVal value As Double)
            _height = value
        End Set
    End Property

    Public Property Position As Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Windows.Point)
            _Position = value
        End Set
    End Property


    Public Property PathGeo As List(Of Windows.Media.PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of Windows.Media.PathGeometry))
            _PathGeo = value
        End Set
    End Property

    Public Property Distances As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property

    Public Sub Redraw(ByVal W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), p1val As Double, p2val As Double, Optional Ox As Double = 0, Optional Oy As Double = 0)
        _width = W
        _height = H

        P1 = p1val
        P2 = p2val

        ' Outward offset of the current layer: 0 innermost, then the sum of earlier gaps.
        Dim current As Double = 0
        PathGeo.Clear()
        Dim FF As System.Windows.Media.PathFigure

        ' NLayer 0 leaves PathGeo empty; NLayer 1 draws only the notched outline.
        For i As Integer = 0 To NLayer - 1
            Dim GP As New System.Windows.Media.PathGeometry

            If i < NLayer - 1 Then
                FF = New System.Windows.Media.PathFigure
                FF.StartPoint = New Point(Ox - (current), Oy - (current))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy + H + (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy + H + (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy - (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy - (current)), True))

                GP.Figures.Add(FF)
            Else
                ' Along each side, the path leaves the edge P1 from the corner and runs diagonally
                ' P2 inward and P2 along. It then follows the side and returns diagonally P1
                ' before the next corner. With H 50, current 0, P1 10 and P2 5, the left notch
                ' floor is at x 5 from y 15 to 35.
                FF = New System.Windows.Media.PathFigure
                FF.StartPoint = New Point(Ox - (current), Oy - (current))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy - (current) + P1), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current) + P2, Oy - (current) + P1 + P2), True))

                FF.Segments.Add(New LineSegment(New Point(Ox - (current) + P2, Oy + H + (current) - P1 - P2), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy + H + (current) - P1), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy + H + (current)), True))

                FF.Segments.Add(New LineSegment(New Point(Ox - (current) + P1, Oy + H + (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current) + P1 + P2, Oy + H + (current) - P2), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) - P1 - P2, Oy + H + (current) - P2), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) - P1, Oy + H + (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy + H + (current)), True))

                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy + H + (current) - P1), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) - P2, Oy + H + (current) - P1 - P2), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) - P2, Oy - (current) + P1 + P2), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy - (current) + P1), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy - (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) - P1, Oy - (current)), True))

                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) - P1 - P2, Oy - (current) + P2), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current) + P1 + P2, Oy - (current) + P2), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current) + P1, Oy - (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy - (current)), True))
                GP.Figures.Add(FF)
            End If

            PathGeo.Add(GP)
            Try
                ' A missing entry or null list throws and is swallowed, so current stops growing
                ' there.
                If i < NLayer - 1 Then current += DistancesVal.Item(i)
            Catch ex As Exception

            End Try

        Next
        ' Keeps the caller's list object, not a copy.
        _Distances = DistancesVal
        ' With Ox 0, distances {5,5,5}, three layers and any P2, current ends at 10 and Position
        ' is (-10, -10).
        _Position = New Windows.Point(Ox - current, Oy - current)
    End Sub

    ''' <summary>
    ''' The layer count comes from PathGeo.Count. Redraw is given the copy's own Distances list,
    ''' so the copy and the source do not share one list. WithParameters, Cuttable, LargeVG and
    ''' UseSeXSeY keep their defaults.
    ''' </summary>
    Public Function clone() As X019
        ' The layer count comes from PathGeo.Count. The copy's own Distances list is passed to
        ' Redraw, and the four flags keep their defaults.
        Dim X As New X019

        X.Width = Width
        X.Height = Height
        X.Position = Position

        X.P1 = P1
        X.P2 = P2
        X.PathGeo.Clear()
        X.Distances.Clear()

        For Each s In Distances
            X.Distances.Add(s)
        Next
        Dim O As Double
        ' Sums the gaps Redraw used for the outermost layer, capped by the list length.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            O += Distances(i)
        Next

        ' Adding O back recovers the source's origin; Position (-10, -10) with O 10 gives (0, 0).
        ' Redraw replaces the Position copied above.
        X.Redraw(Width, Height, PathGeo.Count, X.Distances, P1, P2, Position.X + O, Position.Y + O)

        Return X
    End Function
    ''' <summary>
    ''' Sum of all gaps, which is the shift Redraw applies to Position when the list holds one entry
    ''' per layer after the first; {5,5} gives 10.
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        Dim c As Double

        For Each s In Distances
            c += s
        Next
        Return New Windows.Size(c, c)


    End Function
    ''' <summary>
    ''' Growth of the outer rectangle over W and H, the spacing on both sides; {5,5} gives 20 each
    ''' way.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size
        Dim c As Double

        For Each s In Distances
            c += s
        Next
        Return New Windows.Size(c * 2, c * 2)
    End Function
End Class
