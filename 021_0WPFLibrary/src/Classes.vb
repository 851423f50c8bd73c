' Builds WPF PathGeometry outlines for a layered shape in two variants. Each layer is a W by H
' rectangle at origin (Ox, Oy), grown outward by the spacings accumulated so far, and paired with
' an opening above it: M010 draws that opening as a rectangle, M011 as a polyline from
' Varie.EllipsPoint. On the outermost layer a band P6 thick is added around everything, with a gap
' at the top that reaches P4 beyond each side of the opening. Redraw is the one builder: the sized
' constructors call it, it overwrites the sizes, P values, Distances, PathGeo and Position, and
' setting those properties directly rebuilds nothing. clone recovers the origin from Position and
' reruns Redraw on a fresh instance, while the two Offset functions derive sizes from the P values
' and every stored spacing.
Imports System.Windows
Imports System.Windows.Media

#Region "M010 clasi"
''' <summary>
''' Holds the last inputs given to Redraw and the geometry it built. The properties are plain
''' storage, so changing P1 to P7, Width, Height or Distances leaves PathGeo and Position stale
''' until Redraw runs again.
''' </summary>
<Serializable()>
Public Class M010

    ''' <summary>
    ''' As Redraw uses them: P1 and P2 are the opening's width and height, P3 plus twice the spacing
    ''' total is the gap between the opening's bottom and Oy, P7 is the opening's left offset from
    ''' Ox, P4 is how far the band's top gap reaches past each side of the opening, P5 is the space
    ''' between the outermost rectangle and the band, and P6 is the band's thickness.
    ''' </summary>
    Private _P1 As Double
    Private _P2 As Double
    Private _P3 As Double
    Private _P4 As Double
    Private _P5 As Double
    Private _P6 As Double
    Private _P7 As Double

    Private _width As Double
    Private _height As Double
    ''' <summary>
    ''' Set by Redraw to the left edge of the band and the higher of the band's top and the last
    ''' opening's top; clone reverses this value to find the origin again.
    ''' </summary>
    Private _Position As Windows.Point
    ''' <summary>
    ''' One PathGeometry per layer, innermost first. Its Count is the layer count that clone passes
    ''' back to Redraw.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    Private _Distances As New List(Of Double)
    Public Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property

    Public Property P2() As Double
        Get
            Return _P2
        End Get
        Set(ByVal value As Double)
            _P2 = value
        End Set
    End Property

    Public Property P3() As Double
        Get
            Return _P3
        End Get
        Set(ByVal value As Double)
            _P3 = value
        End Set
    End Property

    Public Property P4() As Double
        Get
            Return _P4
        End Get
        Set(ByVal value As Double)
            _P4 = value
        End Set
    End Property

    Public Property P5() As Double
        Get
            Return _P5
        End Get
        Set(ByVal value As Double)
            _P5 = value
        End Set
    End Property

    Public Property P6() As Double
        Get
            Return _P6
        End Get
        Set(ByVal value As Double)
            _P6 = value
        End Set
    End Property

    Public Property P7() As Double
        Get
            Return _P7
        End Get
        Set(ByVal value As Double)
            _P7 = value
        End Set
    End Property
    ''' <summary>
    ''' This flag and the three below are set to fixed values by every constructor, and clone leaves
    ''' them at those defaults instead of copying them.
    ''' </summary>
    Private _WithParameters As Boolean
    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property
    Private _Cuttable As Boolean
    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property
    Private _LargeVG As Boolean
    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property


    Private _UseSeXSeY As Boolean
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property
    ''' <summary>
    ''' Leaves PathGeo empty, the sizes at zero and Position at (0, 0); clone starts from this and
    ''' then calls Redraw.
    ''' </summary>
    Public Sub New()
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
    End Sub
    ''' <summary>
    ''' Draws at origin (0, 0) through Redraw's optional Ox and Oy.
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double,
ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal pp6 As Double, ByVal pp7 As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7)
    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double,
                   ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal pp6 As Double, ByVal pp7 As Double, ByVal Ox As Double, ByVal Oy As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7, Ox, Oy)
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

    Public Property Position() As Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Windows.Point)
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
    ''' Rebuilds PathGeo from scratch: one geometry per layer, each holding the grown rectangle and
    ''' the opening, with the band added only to the last one. Position is then derived from the
    ''' last layer's offsets.
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer,
     ByVal DistancesVal As List(Of Double), _
       ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, ByVal p4val As Double,
       ByVal p5val As Double, ByVal p6val As Double, ByVal p7val As Double,
        Optional ByVal Ox As Double = 0.0, Optional ByVal Oy As Double = 0.0)
        _width = W
        _height = H

        Me.P1 = p1val
        Me.P2 = p2val
        Me.P3 = p3val
        Me.P4 = p4val
        Me.P5 = p5val
        Me.P6 = p6val
        Me.P7 = p7val
        Dim j As Double = 0.0
        ' Clearing first makes a repeated call replace the layers instead of appending to them.
        Me.PathGeo.Clear()

        Dim TopX As Double
        Dim TopY As Double
        Dim BotX As Double
        Dim BotY As Double
        Dim InnerlL As Double
        Dim InnerrL As Double

        Dim K As Integer
        Dim DistancesTotal As Double
        ' DistancesTotal sums the first NLayer spacings. A missing index or a Nothing list is
        ' swallowed, so NLayer 3 with spacings [3, 2] gives 5.
        For K = 0 To NLayer - 1
            Try
                DistancesTotal = DistancesTotal + DistancesVal(K)
            Catch ex As Exception
            End Try
        Next
        Dim myPathFigure As PathFigure
        ' At layer i, j is the sum of spacings 0 to i-1. For example, [3, 2, 4] gives j = 0, 3 and
        ' 5. With NLayer zero or less this loop is skipped, PathGeo stays empty and the band
        ' variables stay 0, so Position's x ends up 0.
        For i As Integer = 0 To NLayer - 1
            myPathFigure = New PathFigure()
            ' The main rectangle grows by j on every side. Its path runs from the top-left corner
            ' down, right, up and back to the start.
            myPathFigure.StartPoint = New Point(Ox - j, Oy - j)
            myPathFigure.Segments.Add( _
              New LineSegment(New Point(Ox - j, Oy + H + j), _
              True))
            myPathFigure.Segments.Add( _
              New LineSegment(New Point(Ox + W + j, Oy + H + j), _
              True))
            myPathFigure.Segments.Add( _
              New LineSegment(New Point(Ox + W + j, Oy - j), _
              True))
            myPathFigure.Segments.Add( _
              New LineSegment(New Point(Ox - j, Oy - j), _
              True))
            Dim mylinegeometry1 As New PathGeometry()
            mylinegeometry1.Figures.Add(myPathFigure)

            myPathFigure = New PathFigure()
            ' The opening keeps the same base position on every layer, since 2 * DistancesTotal
            ' does not change, and grows by j like the rectangle. With Oy = 50, DistancesTotal =
            ' 5, P3 = 2, P2 = 4 and j = 0, it spans y 34 to 38.
            myPathFigure.StartPoint = New Point(Ox + P7 - j, Oy - 2 * DistancesTotal - P3 - P2 - j)
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + P7 - j, Oy - 2 * DistancesTotal - P3 + j), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + P1 + P7 + j, Oy - 2 * DistancesTotal - P3 + j), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + P1 + P7 + j, Oy - 2 * DistancesTotal - P3 - P2 - j), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + P7 - j, Oy - 2 * DistancesTotal - P3 - P2 - j), True))
            mylinegeometry1.Figures.Add(myPathFigure)
            ' Built only once, when j holds the outermost layer's offset, so the band surrounds
            ' every layer.
            If i = NLayer - 1 Then
                ' InnerlL and InnerrL are the band's outer left and right edges, P5 + P6 beyond
                ' the outermost rectangle. For example, Ox = 0, j = 3, P5 = 1 and P6 = 2 give
                ' InnerlL = -6. TopX and BotX sit P4 outside the unexpanded opening.
                InnerlL = Ox - j - P5 - P6
                InnerrL = Ox + j + Width + P5 + P6
                TopY = Oy - 2 * j - P3 - P2 / 2 - P6 / 2
                BotY = Oy + j + Height + P5 + P6
                TopX = Ox + P7 - P4
                BotX = Ox + P7 + P1 + P4

                ' One figure traces the inner edge (inset by P6) from the gap's right side round
                ' to its left side, steps up to the outer edge, and returns round the outer edge.
                ' This leaves a closed ring outline with a break between TopX and BotX.
                myPathFigure = New PathFigure()
                myPathFigure.StartPoint = New Point(BotX, TopY + P6)
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerrL - P6, TopY + P6), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerrL - P6, BotY - P6), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerlL + P6, BotY - P6), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerlL + P6, TopY + P6), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(TopX, TopY + P6), True))

                myPathFigure.Segments.Add(New LineSegment(New Point(TopX, TopY), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerlL, TopY), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerlL, BotY), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerrL, BotY), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerrL, TopY), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(BotX, TopY), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(BotX, TopY + P6), True))

                mylinegeometry1.Figures.Add(myPathFigure)
            End If
            Me.PathGeo.Add(mylinegeometry1)
            ' Same tolerance as the summing loop: a missing spacing leaves j unchanged for the
            ' remaining layers. j stops at the outermost layer's offset.
            Try
                If i < NLayer - 1 Then j = j + DistancesVal(i)
            Catch ex As Exception

            End Try
        Next
        ' Keeps the caller's list object rather than a copy, so later changes to that list alter
        ' what clone and the Offset functions read.
        Me.Distances = DistancesVal
        ' When the band's top lies above the last opening's (P6 > P2 + 4 * DistancesTotal - 2 *
        ' j), Position is the frame's outer top-left corner. Otherwise its y is that opening's
        ' top, Oy - 2 * DistancesTotal - j - P3 - P2. clone uses the same test.
        If P6 > P2 + 4 * DistancesTotal - 2 * j Then
            Me.Position = New Point(InnerlL, TopY)
        Else
            Me.Position = New Point(InnerlL, Oy - 2 * DistancesTotal - j - P3 - P2)
        End If

    End Sub

    ''' <summary>
    ''' Builds a new instance by rerunning Redraw at the same origin with PathGeo.Count layers,
    ''' rather than copying the geometry objects.
    ''' </summary>
    Public Function clone() As M010
        Dim g As New M010()
        g.Width = _width
        g.Height = _height
        g.Position = _Position
        g.P1 = Me.P1
        g.P2 = Me.P2
        g.P3 = Me.P3
        g.P4 = Me.P4
        g.P5 = Me.P5
        g.P6 = Me.P6
        g.P7 = Me.P7
        g.PathGeo.Clear()
        g.Distances.Clear()
        ' The clone gets its own list of spacings, so Redraw then keeps this new list and not the
        ' source's.
        For Each k As Double In _Distances
            g.Distances.Add(k)
        Next
        Dim DistancesTotal As Double
        ' Matches Redraw's DistancesTotal when NLayer equals PathGeo.Count. The Min bound stops an
        ' index error where the list is shorter than the layer count.
        For k As Integer = 0 To Math.Min(PathGeo.Count, _Distances.Count) - 1
            DistancesTotal = DistancesTotal + _Distances(k)
        Next


        ' Works out an origin from Position. Horizontally this adds back j, the last layer's
        ' accumulated spacing. DistancesTotal sums the first NLayer spacings, as Redraw does, so
        ' in the second Position branch the y returns to Oy exactly: with Oy = 50,
        ' DistancesTotal = 5, j = 5, P3 = 2, P2 = 4, Position.Y is 29 and 29 + 15 + 2 + 4 = 50.
        Dim LastOffset As Double
        ' Equals Redraw's final j, the first Count - 1 spacings: three layers with [3, 2, 4] give
        ' LastOffset 5 against DistancesTotal 9. With no layers both loops are skipped and both
        ' stay 0.
        For kk As Integer = 0 To Math.Min(PathGeo.Count - 1, _Distances.Count) - 1
            LastOffset = LastOffset + _Distances(kk)
        Next
        Dim OriginY As Double = Position.Y + 2 * DistancesTotal + LastOffset + P3 + P2
        ' Solves TopY = Oy - 2j - P3 - P2/2 - P6/2 for Oy. For example, one layer, no spacing, P2
        ' = 4, P3 = 2, P6 = 10 and Oy = 50 give Position.Y 41, and 41 + 2 + 2 + 5 = 50.
        If P6 > P2 + 4 * DistancesTotal - 2 * LastOffset Then
            OriginY = Position.Y + 2 * LastOffset + P3 + P2 / 2 + P6 / 2
        End If
        ' Position.X is Ox - j - P5 - P6, so adding LastOffset and P5 + P6 recovers Ox: -6 + 3 + 3
        ' = 0 in Redraw's example. Redraw then sets the clone's sizes, P values, geometry and
        ' Position.
        g.Redraw(Width, Height, PathGeo.Count, g.Distances, P1,
     P2, P3, P4, P5, P6, P7, Position.X + LastOffset + OffsetOriginPosition.Width, _
      OriginY)


        Return g
    End Function

    ''' <summary>
    ''' Offset from Position to the origin the clone redraws at, using the P6 &gt; P2 +
    ''' DistancesTotal test, which is Redraw's while no distance is set. Example for the second
    ''' branch: DistancesTotal = 5, P3 = 2, P2 = 4 gives a height of 16. The width of P5 + P6
    ''' leaves out the layer spacing; clone adds that back itself.
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        Dim H As Double
        Dim DistancesTotal As Double
        ' Sums every stored spacing, not just the ones for the layer count. clone reads only
        ' Width, which does not depend on this sum.
        For Each k As Double In _Distances
            DistancesTotal = DistancesTotal + k
        Next

        If P6 > P2 + DistancesTotal Then
            H = (DistancesTotal + P3 + P2 / 2 + P6 / 2)
        Else
            H = (2 * DistancesTotal + P3 + P2)
        End If

        Return New Windows.Size(P5 + P6, H)
    End Function

    ''' <summary>
    ''' Width is 2 * (P5 + P6 + DistancesTotal). Each height branch equals OffsetOriginPosition's
    ''' height for the same test plus P5 + P6, plus one more DistancesTotal in the first branch or
    ''' two in the second. For example, P2 = 4, P3 = 2, P5 = 1, P6 = 2 and a spacing total of 5 fail
    ''' the test and give 29 by 16.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size
        Dim H As Double
        Dim DistancesTotal As Double
        For Each k As Double In _Distances
            DistancesTotal = DistancesTotal + k
        Next

        ' Same test as OffsetOriginPosition, using the sum of all stored spacings.
        If P6 > P2 + DistancesTotal Then
            H = (2 * DistancesTotal + P3 + P2 / 2 + P6 / 2 + P5 + P6)
        Else
            H = (4 * DistancesTotal + P3 + P2 + P5 + P6)
        End If


        Return New Windows.Size(P5 * 2 + P6 * 2 + DistancesTotal * 2, H)

    End Function
End Class
#End Region

#Region "M011 clasi"
''' <summary>
''' Same members and flow as M010. The only difference is that the opening above the rectangle is a
''' closed polyline of ellipse points instead of a rectangle.
''' </summary>
<Serializable()>
Public Class M011

    Private _P1 As Double
    Private _P2 As Double
    Private _P3 As Double
    Private _P4 As Double
    Private _P5 As Double
    Private _P6 As Double
    Private _P7 As Double

    Private _width As Double
    Private _height As Double
    Private _Position As Windows.Point
    ''' <summary>
    ''' As in M010, this holds one geometry per layer, innermost first, and its Count is the layer
    ''' count clone uses.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    Private _Distances As New List(Of Double)
    Public Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property

    Public Property P2() As Double
        Get
            Return _P2
        End Get
        Set(ByVal value As Double)
            _P2 = value
        End Set
    End Property

    Public Property P3() As Double
        Get
            Return _P3
        End Get
        Set(ByVal value As Double)
            _P3 = value
        End Set
    End Property

    Public Property P4() As Double
        Get
            Return _P4
        End Get
        Set(ByVal value As Double)
            _P4 = value
        End Set
    End Property

    Public Property P5() As Double
        Get
            Return _P5
        End Get
        Set(ByVal value As Double)
            _P5 = value
        End Set
    End Property

    Public Property P6() As Double
        Get
            Return _P6
        End Get
        Set(ByVal value As Double)
            _P6 = value
        End Set
    End Property

    Public Property P7() As Double
        Get
            Return _P7
        End Get
        Set(ByVal value As Double)
            _P7 = value
        End Set
    End Property
    Private _WithParameters As Boolean
    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property
    Private _Cuttable As Boolean
    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property
    Private _LargeVG As Boolean
    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property


    Private _UseSeXSeY As Boolean
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property
    Public Sub New()
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double,
ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal pp6 As Double, ByVal pp7 As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7)
    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double,
                   ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal pp6 As Double, ByVal pp7 As Double, ByVal Ox As Double, ByVal Oy As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7, Ox, Oy)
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

    Public Property Position() As Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Windows.Point)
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
    ''' Builds the same layers, band and Position as M010's Redraw, but fills each layer's opening
    ''' from Varie.EllipsPoint.
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer,
     ByVal DistancesVal As List(Of Double), _
       ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, ByVal p4val As Double,
       ByVal p5val As Double, ByVal p6val As Double, ByVal p7val As Double,
        Optional ByVal Ox As Double = 0.0, Optional ByVal Oy As Double = 0.0)
        _width = W
        _height = H
        Me.P1 = p1val
        Me.P2 = p2val
        Me.P3 = p3val
        Me.P4 = p4val
        Me.P5 = p5val
        Me.P6 = p6val
        Me.P7 = p7val
        Dim j As Double = 0.0
        Dim EllipsPoints As New List(Of Point)
        Dim TopX As Double
        Dim TopY As Double
        Dim BotX As Double
        Dim BotY As Double
        Dim InnerlL As Double
        Dim InnerrL As Double

        Dim K As Integer
        Dim DistancesTotal As Double

        ' Same tolerant sum as M010: missing spacings, or a Nothing list, are skipped.
        For K = 0 To NLayer - 1
            Try
                DistancesTotal = DistancesTotal + DistancesVal(K)
            Catch ex As Exception
            End Try
        Next
        Me.PathGeo.Clear()
        Dim myPathFigure As PathFigure
        For i As Integer = 0 To NLayer - 1
            myPathFigure = New PathFigure()
            myPathFigure.StartPoint = New Point(Ox - j, Oy - j)
            myPathFigure.Segments.Add( _
                New LineSegment(New Point(Ox - j, Oy + H + j), _
                True))
            myPathFigure.Segments.Add( _
                New LineSegment(New Point(Ox + W + j, Oy + H + j), _
                True))
            myPathFigure.Segments.Add( _
                New LineSegment(New Point(Ox + W + j, Oy - j), _
                True))
            myPathFigure.Segments.Add( _
                New LineSegment(New Point(Ox - j, Oy - j), _
                True))
            Dim mylinegeometry1 As New PathGeometry()
            mylinegeometry1.Figures.Add(myPathFigure)
            EllipsPoints.Clear()
            ' The size arguments grow by 2j, so the curve widens by j on each side like M010's
            ' rectangle. Index 0 is read below, so an empty point list would raise an index error.
            EllipsPoints = Varie.EllipsPoint(Me.P1 + 2 * j, Me.P2 + 2 * j, 360)
            ' The returned points are used as offsets from this centre, which is the centre of
            ' M010's rectangular opening. For example, P7 = 3, P1 = 6, P3 = 2, P2 = 4 and a
            ' spacing total of 5 give (6, -14) before Ox and Oy are added.
            Dim OrX As Double = Me.P7 + Me.P1 / 2
            Dim OrY As Double = -Me.P3 - Me.P2 / 2 - 2 * DistancesTotal
            myPathFigure = New PathFigure()
            myPathFigure.StartPoint = New Point(OrX + Ox + EllipsPoints(0).X, OrY + Oy + EllipsPoints(0).Y)
            For kk As Integer = 1 To EllipsPoints.Count - 1
                myPathFigure.Segments.Add( _
                    New LineSegment(New Point(OrX + Ox + EllipsPoints(kk).X, OrY + Oy + EllipsPoints(kk).Y), _
                    True))

            Next kk
            ' Returns to the first point so the polyline ends where it began.
            myPathFigure.Segments.Add( _
                New LineSegment(New Point(OrX + Ox + EllipsPoints(0).X, OrY + Oy + EllipsPoints(0).Y), _
                True))
            mylinegeometry1.Figures.Add(myPathFigure)

            ' Same band as M010, sized from the final j.
            If i = NLayer - 1 Then
                InnerlL = Ox - j - P5 - P6
                InnerrL = Ox + j + Width + P5 + P6
                TopY = Oy - 2 * j - P3 - P2 / 2 - P6 / 2
                BotY = Oy + j + Height + P5 + P6
                TopX = Ox + P7 - P4
                BotX = Ox + P7 + P1 + P4

                myPathFigure = New PathFigure()
                myPathFigure.StartPoint = New Point(BotX, TopY + P6)
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerrL - P6, TopY + P6), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerrL - P6, BotY - P6), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerlL + P6, BotY - P6), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerlL + P6, TopY + P6), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(TopX, TopY + P6), True))

                myPathFigure.Segments.Add(New LineSegment(New Point(TopX, TopY), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerlL, TopY), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerlL, BotY), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerrL, BotY), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(InnerrL, TopY), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(BotX, TopY), True))

                myPathFigure.Segments.Add(New LineSegment(New Point(BotX, TopY + P6), True))

                mylinegeometry1.Figures.Add(myPathFigure)

            End If
            PathGeo.Add(mylinegeometry1)

            Try
                ' A missing spacing leaves j unchanged for the remaining layers, as in M010.
                If i < NLayer - 1 Then j = j + DistancesVal(i)
            Catch ex As Exception

            End Try
        Next
        ' Keeps the caller's list object, as M010 does.
        Me.Distances = DistancesVal
        ' Same test as M010. The second branch is the top of the P1 + 2j by P2 + 2j box centred on
        ' the last ellipse.
        If P6 > P2 + 4 * DistancesTotal - 2 * j Then
            Me.Position = New Point(InnerlL, TopY)
        Else
            Me.Position = New Point(InnerlL, Oy - 2 * DistancesTotal - j - P3 - P2)
        End If
    End Sub

    ''' <summary>
    ''' Recovers the origin from Position exactly as M010's clone does. Redraw then calls
    ''' Varie.EllipsPoint again for every layer.
    ''' </summary>
    Public Function clone() As M011
        Dim g As New M011()
        g.Width = _width
        g.Height = _height
        g.Position = _Position
        g.P1 = Me.P1
        g.P2 = Me.P2
        g.P3 = Me.P3
        g.P4 = Me.P4
        g.P5 = Me.P5
        g.P6 = Me.P6
        g.P7 = Me.P7

        g.PathGeo.Clear()
        g.Distances.Clear()
        For Each k As Double In _Distances
            g.Distances.Add(k)
        Next
        Dim DistancesTotal As Double
        For k As Integer = 0 To Math.Min(PathGeo.Count, _Distances.Count) - 1
            DistancesTotal = DistancesTotal + _Distances(k)
        Next
        Dim LastOffset As Double
        ' The first Count - 1 spacings, matching Redraw's final j.
        For kk As Integer = 0 To Math.Min(PathGeo.Count - 1, _Distances.Count) - 1
            LastOffset = LastOffset + _Distances(kk)
        Next
        Dim OriginY As Double = Position.Y + 2 * DistancesTotal + LastOffset + P3 + P2
        If P6 > P2 + 4 * DistancesTotal - 2 * LastOffset Then
            OriginY = Position.Y + 2 * LastOffset + P3 + P2 / 2 + P6 / 2
        End If
        ' The x origin is Position.X plus LastOffset plus P5 + P6, reversing InnerlL.
        g.Redraw(Width, Height, PathGeo.Count, g.Distances, P1,
     P2, P3, P4, P5, P6, P7, Position.X + LastOffset + OffsetOriginPosition.Width, _
      OriginY)

        Return g
    End Function

    ''' <summary>
    ''' Same calculation as M010's OffsetOriginPosition: the width is P5 + P6 and the height depends
    ''' on whether P6 &gt; P2 + the total of all spacings.
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        Dim H As Double

        Dim DistancesTotal As Double
        For Each k As Double In _Distances
            DistancesTotal = DistancesTotal + k
        Next

        If P6 > P2 + DistancesTotal Then
            H = (DistancesTotal + P3 + P2 / 2 + P6 / 2)
        Else
            H = (2 * DistancesTotal + P3 + P2)
        End If


        Return New Windows.Size(P5 + P6, H)

    End Function

    ''' <summary>
    ''' Same sizes as M010's OffsetGlobalInternalSize; nothing in the ellipse opening changes them.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size

        Dim H As Double

        Dim DistancesTotal As Double
        For Each k As Double In _Distances
            DistancesTotal = DistancesTotal + k
        Next

        If P6 > P2 + DistancesTotal Then
            H = (2 * DistancesTotal + P3 + P2 / 2 + P6 / 2 + P5 + P6)
        Else
            H = (4 * DistancesTotal + P3 + P2 + P5 + P6)
        End If


        Return New Windows.Size(P5 * 2 + P6 * 2 + DistancesTotal * 2, H)

    End Function

End Class
#End Region
