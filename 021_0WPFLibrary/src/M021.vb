' Builds one WPF PathGeometry per layer for a W by H rectangle grown outward by running Distances.
' On the last layer it adds a two-piece frame around the rectangle, with openings at the top and
' bottom centre, plus a round or square mark in the bottom opening. Redraw does all the drawing
' and rewrites the dimensions, P1 to P9, PathGeo, Distances and Position together; the
' constructors and clone go through it. Position ends at the frame's outer top-left corner, and
' clone shifts it back by OffsetOriginPosition and the summed distances to find the origin.
' OffsetGlobalInternalSize reports the frame margins plus twice the summed Distances.
Imports System.Windows
Imports System.Windows.Media

<Serializable()> _
Public Class M021

    Dim _P1 As Double
    Dim _P2 As Double
    Dim _P3 As Double
    Dim _P4 As Double
    Dim _P5 As Double
    Dim _P6 As Double
    Dim _P7 As Double
    Dim _P8 As Double
    Dim _P9 As Double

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
    Public Property P8() As Double
        Get
            Return _P8
        End Get
        Set(ByVal value As Double)
            _P8 = value
        End Set
    End Property
    Public Property P9() As Double
        Get
            Return _P9
        End Get
        Set(ByVal value As Double)
            _P9 = value
        End Set
    End Property

    Dim _width As Double
    Dim _height As Double
    Dim _Position As Point
    Dim _PathGeo As New List(Of PathGeometry)
    Dim _Distances As New List(Of Double)

    Dim _WithParameters As Boolean = True
    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property

    Dim _Cuttable As Boolean = True
    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property

    Dim _LargeVG As Boolean = False
    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property

    Dim _UseSeXSeY As Boolean = True
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    Sub New()
        'chiamato solo con Deserialize da disco
    End Sub

    ''' <summary>
    ''' Draws at origin (0, 0) through Redraw's optional arguments.
    ''' </summary>
    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal pp6 As Double, ByVal pp7 As Double, ByVal pp8 As Double, ByVal pp9 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7, pp8, pp9)
    End Sub
    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, ByVal pp4 As Double, ByVal pp5 As Double, ByVal pp6 As Double, ByVal pp7 As Double, ByVal pp8 As Double, ByVal pp9 As Double, ByVal Ox As Double, ByVal Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7, pp8, pp9, Ox, Oy)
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

    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, ByVal p4val As Double, ByVal p5val As Double, ByVal p6val As Double, ByVal p7val As Double, ByVal p8val As Double, ByVal p9val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        ' Width and Height are set before anything else because the frame and mark below read the
        ' Width and Height properties rather than W and H.
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        P3 = p3val
        P4 = p4val
        P5 = p5val
        P6 = p6val
        P7 = p7val
        P8 = p8val
        P9 = p9val
        Dim Offset As Double = 0
        Dim EBX, EBY, EBTop, EBBottom, SEX, SEY, GH, GV As Double
        Dim PointList As New List(Of Point)
        PathGeo.Clear()
        Dim fig As PathFigure
        Dim i As Integer
        Dim pg As PathGeometry
        ' Layer i uses Offset = DistancesVal(0) + ... + DistancesVal(i - 1). With zero or negative
        ' NLayer nothing is drawn, and EBX and EBTop stay 0, so Position becomes (0, 0).
        For i = 0 To NLayer - 1
            fig = New PathFigure
            fig.StartPoint = New Point(Ox - Offset, Oy - Offset)
            fig.Segments.Add(New LineSegment(New Point(Ox - Offset, Oy + H + Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox + W + Offset, Oy + H + Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox + W + Offset, Oy - Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox - Offset, Oy - Offset), True))
            pg = New PathGeometry
            pg.Figures.Add(fig)

            ' Frame and mark go only into the last layer's geometry. The frame's inner edges sit
            ' P3 outside that layer at the left and right, P2 above it and P4 below it, and its
            ' wall is P5 thick. EBX and EBY are its outer left and right x, and EBTop and EBBottom
            ' are its outer top and bottom y.
            If i = NLayer - 1 Then
                EBX = (Ox - Offset) - P3 - P5
                EBY = (Ox + Offset) + Width + P3 + P5
                EBTop = (Oy - Offset) - P2 - P5
                EBBottom = (Oy + Offset) + Height + P4 + P5

                ' Both openings are centred on Ox + Width / 2, which is also the centre of every
                ' offset layer, so they need no Offset term. The top opening is P1 wide and the
                ' bottom one P9 wide.
                GH = Ox + Width / 2 - P1 / 2 'larghezza quota gola
                GV = Ox + Width / 2 + P1 / 2
                SEX = Ox + Width / 2 - P9 / 2 'larghezza quota sede esagono
                SEY = Ox + Width / 2 + P9 / 2

                ' Right half of the frame: it runs along the inner edge from the top opening round
                ' to the bottom opening, then back along the outer edge, so the wall between the
                ' two edges is filled.
                fig = New PathFigure
                fig.StartPoint = New Point(GV, EBTop + P5)
                fig.Segments.Add(New LineSegment(New Point(EBY - P5, EBTop + P5), True))
                fig.Segments.Add(New LineSegment(New Point(EBY - P5, EBBottom - P5), True))
                fig.Segments.Add(New LineSegment(New Point(SEY, EBBottom - P5), True))
                fig.Segments.Add(New LineSegment(New Point(SEY, EBBottom), True))
                fig.Segments.Add(New LineSegment(New Point(EBY, EBBottom), True))
                fig.Segments.Add(New LineSegment(New Point(EBY, EBTop), True))
                fig.Segments.Add(New LineSegment(New Point(GV, EBTop), True))
                fig.Segments.Add(New LineSegment(New Point(GV, EBTop + P5), True))
                pg.Figures.Add(fig)

                ' The left half mirrors the right, going from the bottom opening at SEX round to
                ' the top opening at GH.
                fig = New PathFigure
                fig.StartPoint = New Point(SEX, EBBottom - P5)
                fig.Segments.Add(New LineSegment(New Point(EBX + P5, EBBottom - P5), True))
                fig.Segments.Add(New LineSegment(New Point(EBX + P5, EBTop + P5), True))
                fig.Segments.Add(New LineSegment(New Point(GH, EBTop + P5), True))
                fig.Segments.Add(New LineSegment(New Point(GH, EBTop), True))
                fig.Segments.Add(New LineSegment(New Point(EBX, EBTop), True))
                fig.Segments.Add(New LineSegment(New Point(EBX, EBBottom), True))
                fig.Segments.Add(New LineSegment(New Point(SEX, EBBottom), True))
                fig.Segments.Add(New LineSegment(New Point(SEX, EBBottom - P5), True))
                pg.Figures.Add(fig)
                'tipo di marchio
                Dim SpX, SpY, N, CS As Double

                ' SpX and SpY are the margins that make the mark P6 wide and P7 tall inside the
                ' P9-wide bottom opening and the P5-thick wall. A mark taller than P5 extends past
                ' both faces of the wall.
                SpX = (P9 - P6) / 2
                SpY = (P7 - P5) / 2


                ' P8 equal to 1 selects the point-list mark; any other value gives the rectangle.
                If P8 = 1 Then 'marchio rotondo
                    PointList.Clear()
                    ' EllipsPoint must return at least one point, because PointList(0) is read.
                    ' Each point is shifted to CS, N, the middle of the bottom wall, and the
                    ' figure closes back to the first point.
                    PointList = EllipsPoint(P6, P7, 360)

                    CS = Ox + Width / 2
                    N = EBBottom - P5 / 2

                    fig = New PathFigure
                    fig.StartPoint = New Point(CS + PointList(0).X, N + PointList(0).Y)
                    For k = 1 To PointList.Count - 1
                        fig.Segments.Add(New LineSegment(New Point(CS + PointList(k).X, N + PointList(k).Y), True))
                    Next
                    fig.Segments.Add(New LineSegment(New Point(CS + PointList(0).X, N + PointList(0).Y), True))

                    pg.Figures.Add(fig)
                Else 'marchio quadrato
                    fig = New PathFigure
                    ' Example: P9 10, P6 6, P5 4 and P7 8 give SpX 2 and SpY 2. The rectangle is
                    ' then 6 across and runs from EBBottom - 6 to EBBottom + 2, so it is 8 tall
                    ' and centred on the wall's middle at EBBottom - 2.
                    fig.StartPoint = New Point(SEY - SpX, EBBottom + SpY)
                    fig.Segments.Add(New LineSegment(New Point(SEY - SpX, (EBBottom - P5) - SpY), True))
                    fig.Segments.Add(New LineSegment(New Point(SEX + SpX, (EBBottom - P5) - SpY), True))
                    fig.Segments.Add(New LineSegment(New Point(SEX + SpX, EBBottom + SpY), True))
                    fig.Segments.Add(New LineSegment(New Point(SEY - SpX, EBBottom + SpY), True))
                    pg.Figures.Add(fig)
                End If
            End If

            PathGeo.Add(pg)

            Try
                ' Unlike M020, every layer adds its distance, but the amount added after the last
                ' layer is never drawn, because the frame was already computed. A missing entry or
                ' a Nothing list raises an exception that is dropped, leaving Offset unchanged.
                Offset += DistancesVal(i)
            Catch ex As Exception

            End Try
        Next
        ' Keeps the caller's list itself, not a copy.
        _Distances = DistancesVal
        ' EBX and EBTop are set only on the last layer, so Position is the frame's outer top-left
        ' corner.
        _Position = New Point(EBX, EBTop)
    End Sub

    Public Function clone() As M021
        Dim NewItem As New M021
        With Me
            NewItem.Width = .Width
            NewItem.Height = .Height
            NewItem.Position = .Position
            NewItem.P1 = .P1
            NewItem.P2 = .P2
            NewItem.P3 = .P3
            NewItem.P4 = .P4
            NewItem.P5 = .P5
            NewItem.P6 = .P6
            NewItem.P7 = .P7
            NewItem.P8 = .P8
            NewItem.P9 = .P9
            NewItem.WithParameters = .WithParameters
            NewItem.Cuttable = .Cuttable
            NewItem.LargeVG = .LargeVG
            NewItem.UseSeXSeY = .UseSeXSeY

            NewItem.PathGeo.Clear()
            NewItem.Distances.Clear()
            Dim som As Double
            For Each s As Double In .Distances
                NewItem.Distances.Add(s)
            Next
            ' Example: origin (10, 20), two layers, Distances {2, 3}, P3 1, P2 2 and P5 4. Redraw
            ' set Position to (3, 12); som is 2 and OffsetOriginPosition is (5, 6), which gives
            ' back (10, 20). With no layers the copy gets Position (0, 0).
            For i As Integer = 0 To Math.Min(.PathGeo.Count - 1, .Distances.Count) - 1
                som += .Distances(i)
            Next

            ' Adding the first NLayer - 1 distances, the Offset of the last layer, and
            ' OffsetOriginPosition to Position gives back Ox and Oy.
            NewItem.Redraw(.Width, .Height, .PathGeo.Count, NewItem.Distances, P1, P2, P3, P4, P5, P6, P7, P8, P9, .Position.X + som + OffsetOriginPosition.Width, .Position.Y + som + OffsetOriginPosition.Height)

        End With
        Return NewItem
    End Function

    ''' <summary>
    ''' Distance from the frame's outer top-left corner to the outer layer's corner: the side gap P3
    ''' plus the wall P5 across, and the top gap P2 plus the wall P5 down.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        Return New Size(P3 + P5, P2 + P5)
    End Function



    ''' <summary>
    ''' Width adds both side gaps and walls to twice the summed Distances. Height adds the top gap
    ''' and wall, the bottom gap P4, and x. x is the bottom wall, or, when the mark is taller than
    ''' the wall, the wall plus the half of the excess that sticks out below it.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Dim W As Double
        For Each s In Distances
            W += s
        Next

        Dim x As Double

        If P7 <= P5 Then
            x = P5
        Else
            x = P5 + ((P7 - P5) / 2)
        End If

        ' Example: Distances {2, 3}, P3 1, P2 2, P4 3, P5 4 and P7 8 give x 6 and a result of (20,
        ' 25).
        Return New Size(P3 * 2 + P5 * 2 + W * 2, W * 2 + P2 + P5 + P4 + x)
    End Function


End Class
