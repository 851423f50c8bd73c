' Builds a serializable shape of nested outlines as WPF PathGeometry objects, one per layer. Each
' outline is made of two 100-point circular arcs and two straight edges. Redraw draws every layer
' directly: each layer's arc radius grows and its start corner moves out by the sum of the earlier
' distances, while both arc centres stay fixed. Position is the outermost start corner, and clone
' adds the same sum back to recover the origin. Both offset helpers return zero for this shape.
Imports System.Windows
Imports System.Windows.Media

<Serializable()> _
Public Class S008
    Private _width As Double
    Private _height As Double
    Private _Position As Point
    Private _PathGeo As New List(Of PathGeometry)
    Private _Distances As New List(Of Double)
    Public Property WithParameters As Boolean = False
    Public Property Cuttable As Boolean = True
    Public Property LargeVG As Boolean = False
    Public Property UseSeXSeY As Boolean = False

    Public Sub New()

    End Sub

    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double))
        Me._width = W
        Me._height = H
        Redraw(W, H, NLayer, Distances)
    End Sub

    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), Ox As Double, Oy As Double)
        Me._width = W
        Me._height = H
        Redraw(W, H, NLayer, Distances, Ox, Oy)
    End Sub

#Region "PROPRIETA'"
    Property Width() As Double
        Get
            Return _width
        End Get
        Set(value As Double)
            _width = value
        End Set
    End Property

    Property Height() As Double
        Get
            Return _height
        End Get
        Set(value As Double)
            _height = value
        End Set
    End Property

    Property Position() As Point
        Get
            Return _Position
        End Get
        Set(value As Point)
            _Position = value
        End Set
    End Property

    Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property

    Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(value As List(Of Double))
            _Distances = value
        End Set
    End Property


#End Region

    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), Optional Ox As Double = 0, Optional Oy As Double = 0)
        _width = W : _height = H
        Dim Radianti As Double = 0
        Dim Radiante1 As Double, RadianteStep As Double

        Dim Centro As Point
        Dim Offset As Double
        Dim LatoArco As Double

        Dim V1 As New Vector(1, 0)
        Dim V2 As Vector
        Dim angle As Double

        PathGeo.Clear()

        ' LL depends only on W, so both arc centres sit at the same distance from Oy + H for every
        ' layer.
        Dim LL As Double = ((W / 2) * Math.Tan(60 / RADIANTE))
        Dim A1 As New List(Of Point)

        Dim B1 As New List(Of Point)

        '********************************************************************
        For n As Integer = 0 To NLayer - 1
            Dim Pfig As New PathFigure
            ' Radianti is the running offset; subtracting it from both coordinates moves each
            ' layer's start corner diagonally.
            Pfig.StartPoint = New Point(Ox - Radianti, Oy - Radianti) '--> SP

            '************************** ANGOLO A ***************
            LatoArco = (Math.Sqrt(((W + Radianti) ^ 2) - ((W / 2) ^ 2)))
            ' LatoArco is the leg of a right triangle with hypotenuse W + Radianti and base W / 2,
            ' so the angle computed next has cosine (W / 2) / (W + Radianti). The square root
            ' needs W + Radianti to be at least W / 2.
            V2 = New Vector(W / 2, LatoArco)

            angle = Vector.AngleBetween(V1, V2)
            Radiante1 = 180
            ' The first arc runs from 180° down to 180° minus angle in 99 equal steps, giving 100
            ' points. With W = 10 and no offset, angle is 60°, so the arc goes from 180° to 120°
            ' in steps of about 0.606°.
            RadianteStep = Math.Abs(Math.Abs(180 - angle - Radiante1) / 99)

            Centro = New Point(Ox + W, Oy + H - LL)
            ' The radius grows with the offset while the centre stays put, so the arcs of all
            ' layers are concentric.
            Offset = W + Radianti

            For I1 = 0 To 99
                Pfig.Segments.Add(New LineSegment(Varie.getPointAtAngle(Centro, Offset, Radiante1 - (RadianteStep * I1)), True)) '--> A
            Next


            '************************** ANGOLO A2 ***************
            Radiante1 = angle
            ' The second arc runs from angle down to 0 with a step of angle / 99, mirroring the
            ' first arc's angles; its centre is the first centre moved left by W.
            RadianteStep = Math.Abs(Math.Abs(0 - Radiante1) / 99)

            Centro = New Point(Ox, Oy + H - LL)
            Offset = W + Radianti

            For I1 = 0 To 99
                Pfig.Segments.Add(New LineSegment(Varie.getPointAtAngle(Centro, Offset, Radiante1 - (RadianteStep * I1)), True))  '--> B
            Next

            '************************** ANGOLO B ***************
            Pfig.Segments.Add(New LineSegment(New Point(Ox + W + Radianti, Oy - Radianti), True))
            ' Back to the start corner, closing the outline.
            Pfig.Segments.Add(New LineSegment(New Point(Ox - Radianti, Oy - Radianti), True))

            Dim geo As New PathGeometry
            geo.Figures.Add(Pfig)

            B1.Clear()
            B1.Add(geo.Figures(0).StartPoint)
            For p = 0 To geo.Figures(0).Segments.Count - 2
                B1.Add(DirectCast(geo.Figures(0).Segments(p), LineSegment).Point)
            Next

            PathGeo.Add(geo)
            Try
                ' The last layer's distance is never added, so after the loop Radianti is the
                ' outermost layer's offset. Missing entries are ignored and leave later layers at
                ' the same offset.
                If n < NLayer - 1 Then Radianti += DistancesVal(n)
            Catch ex As Exception

            End Try
        Next

        '*********************************************************************

        _Distances = DistancesVal
        ' Radianti now holds the outermost layer's offset. For example, Ox = 10 with two layers and
        ' {2, 3} gives X = 8, and clone adds the same sum back.
        _Position = New Point(Ox - Radianti, Oy - Radianti)
    End Sub

    ''' <summary>
    ''' Copies Width, Height, Position and LargeVG only, then rebuilds the geometry from the copied
    ''' distances.
    ''' </summary>
    Public Function clone() As S008
        Dim NewForma As New S008
        NewForma.Width = Width
        NewForma.Height = Height
        NewForma.Position = Position
        NewForma.LargeVG = LargeVG
        NewForma.PathGeo.Clear()
        NewForma.Distances.Clear()

        Dim tmp As Double
        For Each geo As Double In Distances()
            NewForma.Distances.Add(geo)
        Next

        ' Adding back the first NLayer - 1 distances, the ones Redraw subtracted, draws the copy at
        ' the same origin.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            tmp += Distances(i)
        Next

        ' With no layers the sum is zero and Redraw draws nothing, so the copy's Position equals
        ' this Position.
        NewForma.Redraw(Width, Height, PathGeo.Count, NewForma.Distances, Position.X + tmp, Position.Y + tmp)

        Return NewForma
    End Function

    Public Function OffsetGlobalInternalSize() As Size
        ' Always zero, so adding it leaves a position unchanged.
        Return New Size(0, 0)
    End Function

    Public Function OffsetOriginPosition() As Size
        ' Always zero; clone does not use it and recovers the origin from the distance sum
        ' instead.
        Return New Size(0, 0)
    End Function

End Class
