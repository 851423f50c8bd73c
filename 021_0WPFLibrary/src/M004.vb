''' <summary>
''' Builds WPF PathGeometry outlines for a W×H rectangle. Concentric rectangles surround it, each
''' pushed out by the next gap in Distances, and a P1-wide, P2-tall shape with corners cut
''' diagonally by P4 sits P3 above the outermost one. Redraw is the only code that fills PathGeo,
''' Distances and Position from the dimensions; both sized constructors call it, while the
''' parameterless one leaves everything empty for clone. clone copies the settings, then calls
''' Redraw on the copy at the origin recovered from Position. The property setters only store
''' values, so changing Width, P1 or Distances leaves PathGeo as it was until Redraw runs again.
''' </summary>
<Serializable()>
Public Class M004
    ''' <summary>
    ''' P1 is the width of the shape above the rectangles, P2 its height, P3 the gap below it and P4
    ''' the size of each diagonal corner cut; Redraw reads them through the properties.
    ''' </summary>
    Private _P1, _P2, _P3, _P4 As Double
    ''' <summary>
    ''' Size of the innermost rectangle; the outer layers and the shape's horizontal centring are
    ''' derived from these.
    ''' </summary>
    Private _width, _height As Double

    ''' <summary>
    ''' Top-left corner of the box enclosing every figure, written at the end of Redraw and read by
    ''' clone to get back the origin Redraw was given.
    ''' </summary>
    Private _Position As Windows.Point
    ''' <summary>
    ''' Left out of the serialized state; a serializer that skips constructors and field
    ''' initializers would otherwise leave it Nothing after loading.
    ''' </summary>
    <NonSerialized()>
    Private _PathGeo As List(Of Windows.Media.PathGeometry) = New List(Of Windows.Media.PathGeometry)

    ''' <summary>
    ''' Runs after deserialization and puts back an empty list, so the object holds no geometry
    ''' until Redraw runs again, and clone would then read a layer count of zero.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()>
    Private Sub RestorePathGeo(ByVal context As System.Runtime.Serialization.StreamingContext)
        If _PathGeo Is Nothing Then _PathGeo = New List(Of Windows.Media.PathGeometry)
    End Sub
    ''' <summary>
    ''' Entry i is the gap between layer i and layer i + 1. Redraw replaces this with the caller's
    ''' own list object, so later changes to that list show through here.
    ''' </summary>
    Private _Distances As List(Of Double) = New List(Of Double)

    Public Property P1 As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property
    Public Property P2 As Double
        Get
            Return _P2
        End Get
        Set(ByVal value As Double)
            _P2 = value
        End Set
    End Property
    Public Property P3 As Double
        Get
            Return _P3
        End Get
        Set(ByVal value As Double)
            _P3 = value
        End Set
    End Property
    Public Property P4 As Double
        Get
            Return _P4
        End Get
        Set(ByVal value As Double)
            _P4 = value
        End Set
    End Property

    ''' <summary>
    ''' These four flags are stored and copied by clone but not read by any geometry code in this
    ''' class.
    ''' </summary>
    Private _WithParameters As Boolean = True
    Public Property WithParameters As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property


    Private _Cuttable As Boolean = True
    Public Property Cuttable As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property
    Private _LargeVG As Boolean = False
    Public Property LargeVG As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property
    Private _UseSeXSeY As Boolean = True
    Public Property UseSeXSeY As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves zero sizes and empty lists with no geometry; clone starts from this and then calls
    ''' Redraw.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Puts the innermost rectangle's top-left corner at (0, 0).
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), pp1 As Double, pp2 As Double, pp3 As Double, pp4 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, 0, 0)
    End Sub

    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), pp1 As Double, pp2 As Double, pp3 As Double, pp4 As Double, ByVal Ox As Double, ByVal Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, pp4, Ox, Oy)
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

    ''' <summary>
    ''' Rebuilds PathGeo from scratch, one PathGeometry per layer. Layer i is the W×H rectangle
    ''' grown on every side by the sum of the first i distances, drawn as four line segments from
    ''' its top-left corner. Only the last layer also holds the cut-corner shape. NLayer of zero or
    ''' less leaves PathGeo empty and draws no shape.
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), p1val As Double, p2val As Double, p3val As Double, p4val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        P3 = p3val
        P3 = p3val
        P4 = p4val

        ' Running outward offset of the current layer, grown after each layer is drawn, so layer 0
        ' is always the bare W×H rectangle.
        Dim SumOffsetTD As Double = 0
        ' PathGeo is reused between calls, so it must be emptied or a second Redraw would add its
        ' layers after the old ones.
        PathGeo.Clear()


        For i As Integer = 0 To NLayer - 1
            Dim PathFigure As Windows.Media.PathFigure = New Windows.Media.PathFigure()
            ' WPF y grows downward, so Oy - offset is the top edge. With Ox 0, Oy 0, W 100, H 50
            ' and offset 5, the corners are (-5,-5), (-5,55), (105,55) and (105,-5).
            PathFigure.StartPoint = New Windows.Point(Ox - SumOffsetTD, Oy - SumOffsetTD)
            PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - SumOffsetTD, Oy + H + SumOffsetTD), True))
            PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + SumOffsetTD, Oy + H + SumOffsetTD), True))
            PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + W + SumOffsetTD, Oy - SumOffsetTD), True))
            PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox - SumOffsetTD, Oy - SumOffsetTD), True))
            Dim PathGeometry As Windows.Media.PathGeometry = New Windows.Media.PathGeometry()
            PathGeometry.Figures.Add(PathFigure)

            ' The shape is a second figure in the outermost layer's geometry, so it is placed
            ' relative to that layer's offset rather than the inner rectangle.
            If i = NLayer - 1 Then
                PathFigure = New Windows.Media.PathFigure()
                ' Traced with Ox 0, Oy 0, Width 100, offset 0, P1 60, P2 20, P3 10, P4 5: the
                ' shape spans x 20 to 80 and y -30 to -10. The path starts at (20,-25), runs down
                ' the left side and clockwise around, and each corner is replaced by a 5-unit
                ' diagonal before it returns to the start.
                PathFigure.StartPoint = New Windows.Point(Ox + (Width - P1) / 2, Oy - SumOffsetTD - P3 - P2 + P4)
                PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + (Width - P1) / 2, Oy - SumOffsetTD - P3 - P4), True))
                PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + (Width - P1) / 2 + P4, Oy - SumOffsetTD - P3), True))
                PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 + (Width - P1) / 2 - P4, Oy - SumOffsetTD - P3), True))
                PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 + (Width - P1) / 2, Oy - SumOffsetTD - P3 - P4), True))
                PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 + (Width - P1) / 2, Oy - SumOffsetTD - P3 - P2 + P4), True))
                PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + P1 + (Width - P1) / 2 - P4, Oy - SumOffsetTD - P3 - P2), True))
                PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + (Width - P1) / 2 + P4, Oy - SumOffsetTD - P3 - P2), True))
                PathFigure.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Ox + (Width - P1) / 2, Oy - SumOffsetTD - P3 - P2 + P4), True))

                PathGeometry.Figures.Add(PathFigure)
            End If
            PathGeo.Add(PathGeometry)

            Try
                ' A list shorter than NLayer - 1, or Nothing, raises here and the exception is
                ' swallowed, so missing distances count as zero.
                If i < NLayer - 1 Then SumOffsetTD += DistancesVal(i)
            Catch ex As Exception

            End Try

        Next
        ' Stored only after the loop, so the distances used for drawing are the ones saved, even
        ' when too few of them were given.
        _Distances = DistancesVal
        ' SumOffsetTD now holds the first NLayer - 1 distances, the outermost rectangle's offset.
        ' Position is the top-left of the bounding box. When the tab is wider, the box moves
        ' left by half the excess. Width 100, sum 5 and P1 120 give 110 < 120, so X = Ox - 5 - 5.
        If (Width + SumOffsetTD + SumOffsetTD > P1) Then
            Position = New Windows.Point(Ox - SumOffsetTD, Oy - SumOffsetTD - P2 - P3)
        Else
            Position = New Windows.Point(Ox - SumOffsetTD - (P1 - (Width + SumOffsetTD + SumOffsetTD)) / 2, Oy - SumOffsetTD - P2 - P3)
        End If

    End Sub
    ''' <summary>
    ''' Redraws a copy at the same origin. Adding the distance sum and OffsetOriginPosition to
    ''' Position undoes the shift Redraw applied; like Redraw, the sum takes the first NLayer - 1
    ''' distances only. On X the tab's overhang (P1 - Width) / 2 is added instead when larger,
    ''' since OffsetOriginPosition sums every distance.
    ''' </summary>
    Public Function clone() As M004
        ' The copy gets its own Distances list, but PathGeo is rebuilt by Redraw rather than
        ' copied.
        Dim Temp As M004 = New M004
        Temp.Width = Width
        Temp.Height = Height
        Temp.Position = Position
        Temp.P1 = P1
        Temp.P2 = P2
        Temp.P3 = P3
        Temp.P4 = P4
        Temp.Cuttable = Cuttable
        Temp.WithParameters = WithParameters
        Temp.LargeVG = LargeVG
        Temp.UseSeXSeY = UseSeXSeY

        Temp.PathGeo.Clear()
        Temp.Distances.Clear()
        Dim SumOffMain As Double
        ' Items are copied one by one so the copy and the original do not share a list that Redraw
        ' would then keep a reference to.
        For Each Item As Double In Distances
            Temp.Distances.Add(Item)
        Next
        ' PathGeo.Count is the NLayer of the last Redraw, so this adds the same first NLayer - 1
        ' distances, or all of them when the list is shorter. With no layers the upper bound is -2
        ' and nothing is added.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            SumOffMain += Distances(i)
        Next




        ' Worked with Ox 0, Width 100, sum 5: P1 120 gave Position.X -10 and Max(5, 10) adds 10,
        ' while P1 60 gave -5 and Max(5, -20) adds 5, both back to 0. On Y, adding the sum plus P2
        ' + P3 cancels what Redraw subtracted. The Position copied above is overwritten here.
        Temp.Redraw(Width, Height, PathGeo.Count, Temp.Distances, P1, P2, P3, P4, Position.X + Math.Max(SumOffMain, (P1 - Width) / 2), Position.Y + SumOffMain + OffsetOriginPosition().Height)
        Return Temp
    End Function

    ''' <summary>
    ''' Width is how far the shape overhangs the outermost rectangle on each side, or 0 when the
    ''' rectangle is wider; Height is P2 + P3. Unlike Redraw it sums every distance: Width 100,
    ''' distances 5 and P1 120 give (5, P2 + P3).
    ''' </summary>
    Public Function OffsetOriginPosition() As Windows.Size
        Dim SumOffSetXY As Double
        For Each eDM As Double In Distances
            SumOffSetXY += eDM
        Next
        Dim WO As Double

        If (_width + SumOffSetXY * 2 > P1) Then
            WO = 0
        Else
            WO = (P1 - (_width + SumOffSetXY * 2)) / 2
        End If

        Return New Windows.Size(WO, P2 + P3)
    End Function
    ''' <summary>
    ''' Width is twice the sum of all distances; height adds P2 + P3 to that. Distances 2 and 3 with
    ''' P2 20 and P3 10 give (10, 40).
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Windows.Size
        Dim SumOffSetXY As Double
        For Each eDM As Double In Distances
            SumOffSetXY += eDM
        Next
        Dim WO As Double = SumOffSetXY * 2 + P3 + P2

        Return New Windows.Size(SumOffSetXY * 2, WO)

    End Function
End Class
