' Builds a stack of nested three-corner outlines as WPF path geometries. Layer 0 is drawn from the
' origin, width and height. Each later layer is derived from layer 0's corners by GetParallelPoint
' at the running sum of the layer distances. Redraw rebuilds PathGeo in place and sets Position.
' Clone and the two offset functions read PathGeo back, so Redraw must have produced at least one
' layer before they are called.
Imports System.Windows
Imports System.Windows.Media

<Serializable()>
Public Class S011
    Private _width As Double
    Private _height As Double
    Private _Position As Point
    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' Holds the list passed to Redraw itself, not a copy, so later changes to the caller's list
    ''' show here.
    ''' </summary>
    Private _Distances As New List(Of Double)

    Public Property WithParameters As Boolean
    Public Property Cuttable As Boolean
    Public Property LargeVG As Boolean
    Public Property UseSeXSeY As Boolean
    Public Sub New()
        WithParameters = False
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double))
        WithParameters = False
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances)
    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal Ox As Double, ByVal Oy As Double)
        WithParameters = False
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, Ox, Oy)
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
    Public Property Position As Point
        Get
            Return _Position
        End Get
        Set(ByVal value As System.Windows.Point)
            _Position = value
        End Set
    End Property
    Public Property PathGeo As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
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
    ''' Clears and refills PathGeo with NLayer geometries in layer order. An NLayer of zero leaves
    ''' it empty and Position at (Ox, Oy).
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H

        Dim diff As Double = 0


        Dim ListPointFinal As New List(Of Point)


        PathGeo.Clear()

        ' ListPoint keeps only layer 0's three corners, so every later layer is offset from the
        ' base figure rather than from the previous layer.
        Dim ListPoint As New List(Of Point)

        For i = 0 To NLayer - 1
            ' rettangolo
            If i = 0 Then
                ' Corners are (Ox, Oy), (Ox, Oy + H) and (Ox + W, Oy). For W = 100 and H = 50 at
                ' the origin, that is (0,0), (0,50) and (100,0).
                Dim pf As New PathFigure
                pf.StartPoint = New Point(Ox, Oy)
                ListPoint.Add(New Point(Ox, Oy))
                pf.Segments.Add(New LineSegment(New Point(Ox, Oy + H), True))
                ListPoint.Add(New Point(Ox, Oy + H))
                pf.Segments.Add(New LineSegment(New Point(Ox + W, Oy), True))
                ListPoint.Add(New Point(Ox + W, Oy))
                pf.Segments.Add(New LineSegment(New Point(Ox, Oy), True))
                Dim geomF As New PathGeometry
                geomF.Figures.Add(pf)
                PathGeo.Add(geomF)
            Else
                ' Layer i uses diff, the sum of DistancesVal(0) to (i - 1). Distances {5, 5, 5}
                ' give 5 for layer 1 and 10 for layer 2, so the last distance never shapes a
                ' layer.
                ListPointFinal.Clear()
                For u = 0 To 2
                    ListPointFinal.Add(GetParallelPoint(ListPoint, u, diff, True))
                Next
                Dim pf As New PathFigure
                pf.StartPoint = ListPointFinal(0)
                pf.Segments.Add(New LineSegment(ListPointFinal(1), True))
                pf.Segments.Add(New LineSegment(ListPointFinal(2), True))
                pf.Segments.Add(New LineSegment(ListPointFinal(0), True))
                Dim geomF As New PathGeometry
                geomF.Figures.Add(pf)

                PathGeo.Add(geomF)
            End If
            ' If DistancesVal is Nothing or has fewer than NLayer entries, the error is swallowed
            ' and diff keeps its last value for the remaining layers.
            Try
                diff += DistancesVal(i)
            Catch ex As Exception

            End Try

        Next

        _Distances = DistancesVal
        ' Position becomes the first corner of the last drawn layer, or the origin when only layer
        ' 0 exists.
        If ListPointFinal.Count > 0 Then
            _Position = New Point(ListPointFinal(0).X, ListPointFinal(0).Y)
        Else
            _Position = New Point(Ox, Oy)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the copy through Redraw with the same layer count and a copied distance list, so
    ''' the two objects share no geometry or list. The new origin is Position moved by
    ''' OffsetOriginPosition, which is read from this object's layers before the redraw.
    ''' </summary>
    Public Function clone() As S011
        Dim Z As New S011
        Z.Width = Width
        Z.Height = Height
        Z.Position = Position
        Z.LargeVG = LargeVG
        Z.PathGeo.Clear()
        Z.Distances.Clear()

        For Each va As Double In Distances
            Z.Distances.Add(va)
        Next

        Dim SumX As Double
        For Each va As Double In Distances
            SumX += va
        Next

        Z.Redraw(Width, Height, PathGeo.Count, Z.Distances, Position.X + OffsetOriginPosition.Width, Position.Y + OffsetOriginPosition.Height)

        Return Z
    End Function
    ''' <summary>
    ''' Absolute difference between the first and last layer's bounding sizes. For bounds of 100x50
    ''' and 120x70 it returns 20x20. Abs keeps both values non-negative, which Size requires.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size

        Return New Size(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width), Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height))
    End Function
    ''' <summary>
    ''' Absolute distance, per axis, between the top-left corners of the first and last layer's
    ''' bounds. A single layer gives 0x0.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        Return New Size(Math.Abs(PathGeo(0).Bounds.TopLeft.X - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.X), Math.Abs(PathGeo(0).Bounds.TopLeft.Y - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.Y))
    End Function

End Class
