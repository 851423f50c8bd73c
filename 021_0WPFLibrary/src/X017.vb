' Builds a set of nested closed outlines around a W by H rectangle at origin (Ox, Oy), with one
' WPF PathGeometry per layer kept in PathGeo, innermost first. Redraw is the only builder: both
' sizing constructors and clone go through it. It pushes each layer outward by the running sum of
' the spacing list. Every layer but the last is a plain rectangle, while the outermost one gets a
' rectangular flap of depth P2 on each side, starting P1 in from each corner. Position is then the
' top-left of that outline's bounding box, and the Offset functions derive the same growth from
' Distances alone.
Imports System.Windows
Imports System.Windows.Media

<Serializable()> Public Class X017

    ''' <summary>
    ''' Distance from each corner of the outermost outline to where its flap starts; only the last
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
    ''' Depth of each flap outward from the outermost rectangle; Redraw also subtracts it for
    ''' Position so the bounding box covers the flaps.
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
    ''' Set by Redraw; assigning it by hand does not move the geometry in PathGeo.
    ''' </summary>
    Private _Position As Windows.Point
    ''' <summary>
    ''' Redraw clears and refills whatever list this holds, so anyone holding the list sees it
    ''' emptied and rebuilt.
    ''' </summary>
    Private _PathGeo As New List(Of Windows.Media.PathGeometry)
    ''' <summary>
    ''' Entry i is the gap from layer i to layer i+1; Redraw replaces this with the caller's list
    ''' object rather than a copy.
    ''' </summary>
    Private _Distances As New List(Of Double)

    Public Property WithParameters As Boolean = True
    Public Property Cuttable As Boolean = True
    Public Property LargeVG As Boolean = False
    Public Property UseSeXSeY As Boolean = True

    ''' <summary>
    ''' Leaves the lists empty and every number zero; clone starts from this and then calls Redraw.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Draws at origin (0, 0); Redraw assigns width and height again with the same values.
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

        ' Outward offset of the layer being drawn: 0 for the innermost, then the sum of the gaps
        ' before it.
        Dim current As Double = 0
        PathGeo.Clear()
        Dim FF As System.Windows.Media.PathFigure

        ' NLayer 0 draws nothing and leaves PathGeo empty; NLayer 1 draws only the flapped outline
        ' at offset 0.
        For i As Integer = 0 To NLayer - 1
            Dim GP As New System.Windows.Media.PathGeometry

            ' Inner layers run from the top-left corner down the left side, along the bottom, up
            ' the right side and back to the start.
            If i < NLayer - 1 Then
                FF = New System.Windows.Media.PathFigure
                FF.StartPoint = New Point(Ox - (current), Oy - (current))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy + H + (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy + H + (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy - (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy - (current)), True))

                GP.Figures.Add(FF)
            Else
                ' Each side of the outermost layer detours outward by P2 between points P1 from
                ' either corner. With W 100, H 50, current 0, P1 10 and P2 5, the left flap spans
                ' x -5 to 0 and y 10 to 40.
                FF = New System.Windows.Media.PathFigure
                FF.StartPoint = New Point(Ox - (current), Oy - (current))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy - (current) + P1), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current) - P2, Oy - (current) + P1), True))

                FF.Segments.Add(New LineSegment(New Point(Ox - (current) - P2, Oy + H + (current) - P1), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy + H + (current) - P1), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy + H + (current)), True))

                FF.Segments.Add(New LineSegment(New Point(Ox - (current) + P1, Oy + H + (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current) + P1, Oy + H + (current) + P2), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) - P1, Oy + H + (current) + P2), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) - P1, Oy + H + (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy + H + (current)), True))

                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy + H + (current) - P1), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) + P2, Oy + H + (current) - P1), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) + P2, Oy - (current) + P1), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy - (current) + P1), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current), Oy - (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) - P1, Oy - (current)), True))

                FF.Segments.Add(New LineSegment(New Point(Ox + W + (current) - P1, Oy - (current) - P2), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current) + P1, Oy - (current) - P2), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current) + P1, Oy - (current)), True))
                FF.Segments.Add(New LineSegment(New Point(Ox - (current), Oy - (current)), True))
                GP.Figures.Add(FF)
            End If

            PathGeo.Add(GP)
            Try
                ' A short or null list throws here and the exception is swallowed, so current just
                ' stops growing; the last layer adds nothing because no layer lies outside it.
                If i < NLayer - 1 Then current += DistancesVal.Item(i)
            Catch ex As Exception

            End Try

        Next
        ' Later changes to the caller's list show through Distances, because this keeps that list
        ' object.
        _Distances = DistancesVal
        ' Uses only the entries the outermost layer used. With Ox 0, distances {5,5,5}, three
        ' layers and P2 2, current ends at 10 and Position is (-12, -12).
        _Position = New Windows.Point(Ox - current - P2, Oy - current - P2)
    End Sub

    ''' <summary>
    ''' The layer count comes from PathGeo.Count. Redraw is given the copy's own Distances list,
    ''' so the copy and the source do not share one Distances list. WithParameters,
    ''' Cuttable, LargeVG and UseSeXSeY keep their defaults in the copy.
    ''' </summary>
    Public Function clone() As X017
        Dim X As New X017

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
        ' Sums the same gaps Redraw used for the outermost layer, capped by the list length, to
        ' undo the shift held in Position.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            O += Distances(i)
        Next

        ' Adding O and P2 back to Position recovers the source's origin, so the copy lies over the
        ' source. Redraw overwrites the Position copied above. With Position (-12, -12), O 10 and
        ' P2 2, the origin is (0, 0).
        X.Redraw(Width, Height, PathGeo.Count, X.Distances, P1, P2, Position.X + O + P2, Position.Y + O + P2)

        Return X
    End Function


    ''' <summary>
    ''' Total spacing plus P2, the amount Redraw subtracts from Ox and Oy for Position when the
    ''' list holds one entry per layer after the first. For {5,5,5} with P2 2 this gives 17.
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        Dim c As Double

        For Each s In Distances
            c += s
        Next
        Return New Windows.Size(c + P2, c + P2)


    End Function

    ''' <summary>
    ''' Growth of the outer bounding box over W and H is the spacing plus the flap depth on both
    ''' sides. For {5,5} with P2 2 this is 24 each way, which matches Redraw with three layers.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size
        Dim c As Double

        For Each s In Distances
            c += s
        Next
        Return New Windows.Size(c * 2 + P2 * 2, c * 2 + 2 * P2)
    End Function
End Class
