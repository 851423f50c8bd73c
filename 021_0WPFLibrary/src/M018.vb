' Builds WPF path geometries for a rectangular outline made of nested layers, with four L-shaped
' corner pieces placed around the outermost layer, and keeps the settings needed to rebuild it.
' Redraw builds the geometry: both sizing constructors call it, and clone copies the scalar
' settings and then calls it again with an origin worked back from the stored Position. PathGeo
' holds one PathGeometry per layer. Redraw writes Position, Distances and P1 to P8, so the two
' offset functions read whatever the last Redraw left.
Imports System.Windows
Imports System.Windows.Media

<Serializable()>
Public Class M018

    '11/10/2019 _ M018

    Dim _P1, _P2, _P3, _P4, _P5, _P6, _P7, _P8 As Double
    ''' <summary>
    ''' P1 to P8 size the corner pieces in Redraw. P3 is the gap between the outermost layer and the
    ''' pieces, and P4 is their thickness. P5 to P8 set where the arms end relative to the origin,
    ''' and P1 and P2 are the horizontal and vertical gaps left between neighbouring arms.
    ''' </summary>
    Public Property P1 As Double
        Set(value As Double)
            _P1 = value
        End Set
        Get
            Return _P1
        End Get
    End Property
    Public Property P2 As Double
        Set(value As Double)
            _P2 = value
        End Set
        Get
            Return _P2
        End Get
    End Property
    Public Property P3 As Double
        Set(value As Double)
            _P3 = value
        End Set
        Get
            Return _P3
        End Get
    End Property
    Public Property P4 As Double
        Set(value As Double)
            _P4 = value
        End Set
        Get
            Return _P4
        End Get
    End Property
    Public Property P5 As Double
        Set(value As Double)
            _P5 = value
        End Set
        Get
            Return _P5
        End Get
    End Property
    Public Property P6 As Double
        Set(value As Double)
            _P6 = value
        End Set
        Get
            Return _P6
        End Get
    End Property
    Public Property P7 As Double
        Set(value As Double)
            _P7 = value
        End Set
        Get
            Return _P7
        End Get
    End Property
    Public Property P8 As Double
        Set(value As Double)
            _P8 = value
        End Set
        Get
            Return _P8
        End Get
    End Property

    ''' <summary>
    ''' Redraw does not read these four flags. clone copies them across, and a copy made with the
    ''' parameterless constructor starts from these defaults.
    ''' </summary>
    Dim _WithParameters As Boolean = True
    Public Property WithParameters As Boolean
        Set(value As Boolean)
            _WithParameters = value
        End Set
        Get
            Return _WithParameters
        End Get
    End Property
    Dim _Cuttable As Boolean = True
    Public Property Cuttable As Boolean
        Set(value As Boolean)
            _Cuttable = value
        End Set
        Get
            Return _Cuttable
        End Get
    End Property
    Dim _LargeVG As Boolean = False
    Public Property LargeVG As Boolean
        Set(value As Boolean)
            _LargeVG = value
        End Set
        Get
            Return _LargeVG
        End Get
    End Property
    Dim _UseSeXSeY As Boolean = True
    Public Property UseSeXSeY As Boolean
        Set(value As Boolean)
            _UseSeXSeY = value
        End Set
        Get
            Return _UseSeXSeY
        End Get
    End Property

    ''' <summary>
    ''' Leaves every P value at zero and PathGeo empty. clone starts from this state and then fills
    ''' it in through Redraw.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The inner rectangle's top-left corner is placed at (0, 0) through Redraw's default origin.
    ''' </summary>
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double, pp3 As Double, pp4 As Double, pp5 As Double, pp6 As Double, pp7 As Double, pp8 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7, pp8)
    End Sub

    ''' <summary>
    ''' Ox and Oy place the innermost rectangle's top-left corner. Every other point, Position
    ''' included, is measured from it.
    ''' </summary>
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double, pp3 As Double, pp4 As Double, pp5 As Double, pp6 As Double, pp7 As Double, pp8 As Double, Ox As Double, Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, pp5, pp6, pp7, pp8, Ox, Oy)
    End Sub

    Dim _width As Double
    Public Property Width As Double
        Set(value As Double)
            _width = value
        End Set
        Get
            Return _width
        End Get
    End Property
    Dim _height As Double
    Public Property Height As Double
        Set(value As Double)
            _height = value
        End Set
        Get
            Return _height
        End Get
    End Property
    ''' <summary>
    ''' Redraw sets this to the outer top-left corner of the corner pieces, which lies P3 + P4
    ''' beyond the outermost layer on both axes.
    ''' </summary>
    Dim _Position As Point
    Public Property Position As Point
        Set(value As Point)
            _Position = value
        End Set
        Get
            Return _Position
        End Get
    End Property
    ''' <summary>
    ''' Holds one PathGeometry per layer, innermost first, and only the last one also carries the
    ''' four corner figures. clone takes the layer count from this list's Count.
    ''' </summary>
    Dim _PathGeo As New List(Of PathGeometry)
    Public Property PathGeo As List(Of PathGeometry)
        Set(value As List(Of PathGeometry))
            _PathGeo = value
        End Set
        Get
            Return _PathGeo
        End Get
    End Property

    ''' <summary>
    ''' Redraw reads only the first NLayer - 1 entries to step the layers outward, while
    ''' OffsetGlobalInternalSize sums every entry.
    ''' </summary>
    Dim _Distances As New List(Of Double)
    Public Property Distances As List(Of Double)
        Set(value As List(Of Double))
            _Distances = value
        End Set
        Get
            Return _Distances
        End Get
    End Property


    ''' <summary>
    ''' Layer i is the W by H rectangle at (Ox, Oy) grown outward on every side by the sum of the
    ''' first i entries of DistancesVal. With Distances {5, 10} and NLayer 3, the layers grow by 0,
    ''' 5 and 15. An NLayer of zero or less leaves PathGeo empty and adds no corner pieces.
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), p1val As Double, p2val As Double, p3val As Double, p4val As Double, p5val As Double, p6val As Double, p7val As Double, p8val As Double, Optional Ox As Double = 0, Optional Oy As Double = 0)
        ' Width and Height must be set before the loop, because the corner figures read those
        ' properties rather than W and H. P1 to P8 must likewise be assigned before the corner
        ' code reads them.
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
        Dim Distance As Double = 0

        ' The list is cleared in place rather than replaced, so any list handed in through PathGeo
        ' is emptied too.
        PathGeo.Clear()
        For i As Integer = 0 To NLayer - 1 'Local origin
            ' Each rectangle starts at its top-left corner and goes down the left side first. The
            ' last segment returns to the start, so the outline closes without setting IsClosed.
            Dim Fig As New PathFigure
            Fig.StartPoint = New Point(Ox - Distance, Oy - Distance)
            Fig.Segments.Add(New LineSegment(New Point(Ox - Distance, Oy + H + Distance), True))
            Fig.Segments.Add(New LineSegment(New Point(Ox + W + Distance, Oy + H + Distance), True))
            Fig.Segments.Add(New LineSegment(New Point(Ox + W + Distance, Oy - Distance), True))
            Fig.Segments.Add(New LineSegment(New Point(Ox + 0 - Distance, Oy - Distance), True))
            'PathGeo
            Dim Geoi As New PathGeometry
            Geoi.Figures.Add(Fig)
            '*******************************
            If i = NLayer - 1 Then
                '*******************************
                Dim Xi As Double = Ox - Distance - P3 - P4
                Dim Xj As Double = Ox + P5
                Dim Yi As Double = Oy - Distance - P3 - P4
                Dim Yj As Double = Oy + P6
                '********************************
                Fig = New PathFigure
                Fig.StartPoint = New Point(Xj, Yi)
                Fig.Segments.Add(New LineSegment(New Point(Xi, Yi), True))
                Fig.Segments.Add(New LineSegment(New Point(Xi, Yj), True))
                Fig.Segments.Add(New LineSegment(New Point(Xi + P4, Yj), True))
                Fig.Segments.Add(New LineSegment(New Point(Xi + P4, Yi + P4), True))
                Fig.Segments.Add(New LineSegment(New Point(Xj, Yi + P4), True))
                Fig.Segments.Add(New LineSegment(New Point(Xj, Yi), True))
                Geoi.Figures.Add(Fig)
                '********************************
                Xi = Ox - Distance - P3 - P4
                Xj = Ox + P7
                Yi = Oy + P6 + P2
                Yj = Oy + Distance + Height + P3 + P4
                '********************************
                Fig = New PathFigure
                Fig.StartPoint = New Point(Xi + P4, Yi)
                Fig.Segments.Add(New LineSegment(New Point(Xi, Yi), True))
                Fig.Segments.Add(New LineSegment(New Point(Xi, Yj), True))
                Fig.Segments.Add(New LineSegment(New Point(Xj, Yj), True))
                Fig.Segments.Add(New LineSegment(New Point(Xj, Yj - P4), True))
                Fig.Segments.Add(New LineSegment(New Point(Xi + P4, Yj - P4), True))
                Fig.Segments.Add(New LineSegment(New Point(Xi + P4, Yi), True))
                Geoi.Figures.Add(Fig)
                '********************************
                Xi = Ox + P7 + P1
                Xj = Ox + Distance + Width + P3 + P4
                Yi = Oy + P8 + P2
                Yj = Oy + Distance + Height + P3 + P4
                '********************************
                Fig = New PathFigure
                Fig.StartPoint = New Point(Xj, Yi)
                Fig.Segments.Add(New LineSegment(New Point(Xj - P4, Yi), True))
                Fig.Segments.Add(New LineSegment(New Point(Xj - P4, Yj - P4), True))
                Fig.Segments.Add(New LineSegment(New Point(Xi, Yj - P4), True))
                Fig.Segments.Add(New LineSegment(New Point(Xi, Yj), True))
                Fig.Segments.Add(New LineSegment(New Point(Xj, Yj), True))
                Fig.Segments.Add(New LineSegment(New Point(Xj, Yi), True))
                Geoi.Figures.Add(Fig)
                '********************************
                Xi = Ox + P5 + P1
                Xj = Ox + Distance + Width + P3 + P4
                Yi = Oy - Distance - P3 - P4
                Yj = Oy + P8
                '********************************
                Fig = New PathFigure
                Fig.StartPoint = New Point(Xj, Yi)
                Fig.Segments.Add(New LineSegment(New Point(Xi, Yi), True))
                Fig.Segments.Add(New LineSegment(New Point(Xi, Yi + P4), True))
                Fig.Segments.Add(New LineSegment(New Point(Xj - P4, Yi + P4), True))
                Fig.Segments.Add(New LineSegment(New Point(Xj - P4, Yj), True))
                Fig.Segments.Add(New LineSegment(New Point(Xj, Yj), True))
                Fig.Segments.Add(New LineSegment(New Point(Xj, Yi), True))
                Geoi.Figures.Add(Fig)
                '*******************************
            End If
            PathGeo.Add(Geoi)
            Try
                ' A list shorter than NLayer - 1, or no list at all, is swallowed here, and the
                ' missing steps count as zero.
                If i < NLayer - 1 Then Distance += DistancesVal.Item(i)
            Catch ex As Exception

            End Try
        Next

        ' The caller's list itself is stored, not a copy, so later changes to that list show
        ' through Distances and feed OffsetGlobalInternalSize.
        _Distances = DistancesVal
        Dim x, y As Double
        ' Distance is now the outermost layer's, without the entry at index NLayer-1. Example: Ox
        ' = 0, Distances {5, 10}, NLayer 2, P3 = 2, P4 = 3 gives x = -10.
        x = Ox - Distance - P3 - P4
        y = Oy - Distance - P3 - P4
        _Position = New Point(x, y)

    End Sub

    ''' <summary>
    ''' Builds an independent copy: the scalars are copied, Distances gets a fresh list with the
    ''' same entries, and Redraw creates new PathGeometry objects instead of sharing this
    ''' instance's. Redraw then recomputes Position from the origin it is passed.
    ''' </summary>
    Public Function clone() As M018

        Dim Comp As New M018

        Comp.Width = Me.Width
        Comp.Height = Me.Height
        Comp.Position = Me.Position
        Comp.P1 = Me.P1
        Comp.P2 = Me.P2
        Comp.P3 = Me.P3
        Comp.P4 = Me.P4
        Comp.P5 = Me.P5
        Comp.P6 = Me.P6
        Comp.P7 = Me.P7
        Comp.P8 = Me.P8
        Comp.WithParameters = Me.WithParameters
        Comp.Cuttable = Me.Cuttable
        Comp.LargeVG = Me.LargeVG
        Comp.UseSeXSeY = Me.UseSeXSeY

        Comp.PathGeo.Clear()
        Comp.Distances.Clear()
        For Each dist As Double In Me.Distances
            Comp.Distances.Add(dist)
        Next
        ' Sums the same first Count - 1 entries that Redraw stepped through, and skips indices
        ' past the list's end just as Redraw's Try does, so the sum matches the Distance Redraw
        ' used.
        Dim Distance As Double
        For i As Integer = 0 To Me.PathGeo.Count - 2
            If i < Me.Distances.Count Then Distance += Me.Distances(i)
        Next
        ' Adding the summed distances and P3 + P4 to Position undoes the offset Redraw applied:
        ' -10 + 5 + 5 = 0 with the numbers above. Redraw stores the list it is given, so the copy
        ' is given its own Distances list.
        Comp.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, Comp.Distances, Me.P1, Me.P2, Me.P3, Me.P4, Me.P5, Me.P6, Me.P7, Me.P8, Me.Position.X + Distance + OffsetOriginPosition.Width, Me.Position.Y + Distance + OffsetOriginPosition.Height)
        '//====================================================

        Return Comp
    End Function

    ''' <summary>
    ''' Returns the gap plus thickness of the corner pieces, which is the offset from the outermost
    ''' layer's corner to Position along each axis. Size rejects negative widths and heights, so a
    ''' negative P3 + P4 makes this throw.
    ''' </summary>
    Public Function OffsetOriginPosition() As System.Windows.Size
        '==================================================

        OffsetOriginPosition.Width = P3 + P4
        OffsetOriginPosition.Height = P3 + P4
        Return OffsetOriginPosition

    End Function

    ''' <summary>
    ''' Returns the total extra width and height of the outline around W by H: twice the summed
    ''' distances plus twice P3 + P4. Example: Distances {5, 10}, P3 = 2 and P4 = 3 give 40 by 40.
    ''' Unlike Redraw, which steps through only the first NLayer - 1 entries, this sums every entry.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As System.Windows.Size
        '==================================================

        Dim TotalDist As Double
        For Each dist As Double In Distances
            TotalDist += dist
        Next

        OffsetGlobalInternalSize.Width = P3 * 2 + P4 * 2 + TotalDist * 2
        OffsetGlobalInternalSize.Height = TotalDist * 2 + 2 * P3 + 2 * P4

        Return OffsetGlobalInternalSize

    End Function
End Class
