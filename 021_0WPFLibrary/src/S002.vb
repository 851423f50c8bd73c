' Builds an elliptical outline as a stack of concentric layers, each a closed polyline for an
' ellipse of width W + 2 * offset and height H + 2 * offset, with offset the running sum of the
' gap distances. The points come from Varie.EllipsPoint, whose third argument is computed once
' from the base size, clamped, and shared by every layer. The constructors and clone go through
' Redraw, which replaces PathGeo and sets Distances and Position; the property setters only store
' values and never redraw.
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' 002=profile Cerchio
''' </summary>
<Serializable()> 
Public Class S002

    Dim _WithParameters As Boolean = False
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


    Dim _UseSeXSeY As Boolean = False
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
    ''' Origin is (0, 0); Redraw assigns width and height again.
    ''' </summary>
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double))

        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, 0, 0)
    End Sub

    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal Ox As Double, ByVal Oy As Double)

        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, Ox, Oy)
    End Sub

    Dim _width As Double
    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal Value As Double)
            _width = Value
        End Set
    End Property
    Dim _height As Double
    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal Value As Double)
            _height = Value
        End Set
    End Property
    Dim _Position As System.Windows.Point
    Public Property Position() As System.Windows.Point
        Get
            Return _Position
        End Get
        Set(ByVal Value As System.Windows.Point)
            _Position = Value
        End Set
    End Property
    Dim _PathGeo As New List(Of PathGeometry)
    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal Value As List(Of PathGeometry))
            _PathGeo = Value
        End Set
    End Property
    Dim _Distances As New List(Of Double)
    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal Value As List(Of Double))
            _Distances = Value
        End Set
    End Property

    ''' <summary>
    ''' Each layer's points are shifted by the half-size and the origin, then joined into one closed
    ''' figure.
    ''' </summary>
    Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double),
                   Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H

        Dim offset As Double = 0
        ' Half of 2π times the root mean square of the two half-sizes, each first passed through
        ' Varie.Millimetri, then clamped to 360 to 3600. Example: if both half-sizes come back as
        ' 100, the root is 100, the value about 314.16, and the clamp raises it to 360.
        Dim VertexCircle As Double = 2 * Math.PI * Math.Sqrt((Math.Pow(Varie.Millimetri(W / 2), 2) + Math.Pow(Varie.Millimetri(H / 2), 2)) / 2) / 2
        VertexCircle = Math.Max(VertexCircle, 360)
        VertexCircle = Math.Min(VertexCircle, 3600)
        ' Empties the existing list object, so anyone holding PathGeo sees the new layers.
        PathGeo.Clear
        Dim Fig As PathFigure
        Dim ListPoin As New List(Of Point)

        For i = 0 To NLayer - 1
            ListPoin.Clear
            ' The returned list must hold at least one point, since index 0 is read for both the
            ' start and the closing segment.
            ListPoin = Varie.EllipsPoint(W + (2 * offset), H + (2 * offset), VertexCircle)
            ' (W + offset) / 2 - offset / 2 reduces to W / 2 on every layer. Example: W 40 and
            ' offset 6 give 23 - 3 = 20.
            Dim Xc As Double = (W + offset) / 2 - (offset / 2)
            Dim Yc As Double = (H + offset) / 2 - (offset / 2)

            Fig = New PathFigure()
            ' Starts at the first point and visits the rest in order; the final segment returns to
            ' the first point and closes the outline.
            Fig.StartPoint = New Point(Xc + Ox + ListPoin(0).X, Yc + Oy + ListPoin(0).Y)
            For j = 1 To ListPoin.Count - 1
                Fig.Segments.Add(New LineSegment(New Point(Xc + Ox + ListPoin(j).X, Yc + Oy + ListPoin(j).Y), True))
            Next
            Fig.Segments.Add(New LineSegment(New Point(Xc + Ox + ListPoin(0).X, Yc + Oy + ListPoin(0).Y), True))

            Dim vPG = New PathGeometry()
            vPG.Figures.Add(Fig)

            PathGeo.Add(vPG)
            ' A list shorter than NLayer - 1 raises here. The error is swallowed, so later layers
            ' repeat the last ellipse.
            Try
                If i < NLayer - 1 Then offset += DistancesVal(i)
            Catch ex As Exception

            End Try
        Next
        ' Keeps the caller's list by reference, so later edits to it show through Distances; clone
        ' hands Redraw a new list.
        _Distances = DistancesVal
        ' This is the top-left corner of the outermost ellipse's bounding box.
        _Position = New Point(Ox - offset, Oy - offset)
    End Sub

    ''' <summary>
    ''' The origin is recovered as Position plus the first NLayer - 1 distances, the ones Redraw
    ''' subtracted, and the copy gets its own list.
    ''' </summary>
    Function clone() As S002
        Dim Risp As New S002
        Risp.Width = Width
        Risp.Height = Height
        Risp.Position = Position
        Risp.PathGeo.Clear
        Risp.Distances.Clear
        For Each el In Distances
            Risp.Distances.Add(el)
        Next
        Dim TotalGap As Double
        ' Math.Min keeps the index in range; with no layers the sum stays 0, Redraw draws nothing
        ' and Position stays as copied.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            TotalGap += Distances(i)
        Next
        Risp.LargeVG = LargeVG
        Risp.Redraw(Width,
                    Height,
                    PathGeo.Count,
                    Risp.Distances,
                    Position.X + TotalGap,
                    Position.Y + TotalGap)

        Return Risp
    End Function

End Class
