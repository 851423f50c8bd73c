' Builds a serializable shape made of nested eight-sided outlines as WPF PathGeometry objects, one
' per layer. Layer 0 takes eight points from Varie.EllipsPointAt, stretches them to exactly W by H
' and places the first vertex on (Ox, Oy). Every later layer is made from the base's eight
' vertices by Varie.GetParallelPoint at a growing offset. Redraw does all the building; the
' constructors that take a size call it, and so does clone, which rebuilds the copy from Width,
' Height, the layer count and the distances. clone adds OffsetOriginPosition to Position to get
' the origin it passes to Redraw.
Imports System.Windows
Imports System.Windows.Media

<Serializable()> _
Public Class S007
    Private _width As Double
    Private _height As Double
    Private _Position As Point
    ''' <summary>
    ''' Holds one closed figure per layer, with the base at index 0. Redraw clears this list and
    ''' refills it in place.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' Gaps between layers: entry n is added to the running offset once layer n is drawn.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Public Property WithParameters As Boolean = False
    Public Property Cuttable As Boolean = True
    Public Property LargeVG As Boolean = False
    Public Property UseSeXSeY As Boolean = True

    ''' <summary>
    ''' Creates an empty shape with no layers. clone starts from this and fills it through Redraw.
    ''' </summary>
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

    ''' <summary>
    ''' Rebuilds all layers. With NLayer 0 nothing is drawn and Position becomes (Ox, Oy).
    ''' DistancesVal is kept by reference, not copied.
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), Optional Ox As Double = 0, Optional Oy As Double = 0)
        _width = W : _height = H
        Dim Offset As Double = 0
        Dim NewPoints As New List(Of Point)
        PathGeo.Clear()
        Dim PointInPolygon As New List(Of Point)
        For n As Integer = 0 To NLayer - 1
            If n = 0 Then
                Dim Pfig As New PathFigure

                '********
                Dim TmpPoint As Point : Dim difX, difY As Double
                ' 22.5 * 9 = 202.5°, the start vertex's angle. difX and difY are the shift that
                ' moves that ellipse point onto (Ox, Oy), and the same shift is applied to the
                ' other seven vertices.
                TmpPoint = Varie.EllipsPointAt(W, H, 22.5 * 9)
                difX = Ox - TmpPoint.X : difY = Oy - TmpPoint.Y
                Pfig.StartPoint = New Point(Ox, Oy) '--> SP
                '********

                TmpPoint = Varie.EllipsPointAt(W, H, 22.5 * 7) '--> A
                ' The corners follow at odd multiples of 22.5°, each 45° lower than the last:
                ' 157.5, 112.5, 67.5 and 22.5, then wrapping to 337.5, 292.5 and 247.5. The path
                ' therefore goes round the ellipse in one direction.
                Pfig.Segments.Add(New LineSegment(New Point(TmpPoint.X + difX, TmpPoint.Y + difY), True))

                TmpPoint = Varie.EllipsPointAt(W, H, 22.5 * 5) '--> B
                Pfig.Segments.Add(New LineSegment(New Point(TmpPoint.X + difX, TmpPoint.Y + difY), True))

                TmpPoint = Varie.EllipsPointAt(W, H, 22.5 * 3) '--> C
                Pfig.Segments.Add(New LineSegment(New Point(TmpPoint.X + difX, TmpPoint.Y + difY), True))

                TmpPoint = Varie.EllipsPointAt(W, H, 22.5 * 1) '--> D
                Pfig.Segments.Add(New LineSegment(New Point(TmpPoint.X + difX, TmpPoint.Y + difY), True))

                TmpPoint = Varie.EllipsPointAt(W, H, 22.5 * 15) '--> E
                Pfig.Segments.Add(New LineSegment(New Point(TmpPoint.X + difX, TmpPoint.Y + difY), True))

                TmpPoint = Varie.EllipsPointAt(W, H, 22.5 * 13) '--> F
                Pfig.Segments.Add(New LineSegment(New Point(TmpPoint.X + difX, TmpPoint.Y + difY), True))

                TmpPoint = Varie.EllipsPointAt(W, H, 22.5 * 11) '--> G
                Pfig.Segments.Add(New LineSegment(New Point(TmpPoint.X + difX, TmpPoint.Y + difY), True))

                ' Returns to the start vertex to close the outline. PointInPolygon below leaves
                ' this point out.
                Pfig.Segments.Add(New LineSegment(New Point(Ox, Oy), True))  '--> Last

                Dim geo As New PathGeometry
                geo.Figures.Add(Pfig)
                ' Whatever the eight points' own bounds are, these factors stretch them to exactly
                ' W by H. Scaling also moves the start vertex, and the next line shifts it back to
                ' (Ox, Oy).
                Dim scale As New ScaleTransform(W / geo.Bounds.Width, H / geo.Bounds.Height)
                geo = TrasformGeo.TrasformPathGeometry(geo, scale)
                geo = TrasformGeo.AddValToPoint(geo, Ox - geo.Figures(0).StartPoint.X, Oy - geo.Figures(0).StartPoint.Y)

                PointInPolygon.Clear()
                PointInPolygon.Add(geo.Figures(0).StartPoint)
                ' There are 8 segments, so p runs from 0 to 6. The start point plus seven segment
                ' ends gives the eight distinct vertices without the closing point.
                For p = 0 To geo.Figures(0).Segments.Count - 2
                    PointInPolygon.Add(DirectCast(geo.Figures(0).Segments(p), LineSegment).Point)
                Next

                PathGeo.Add(geo)
            Else
                ' NewPoints keeps the last layer's vertices after the loop, and the Position step
                ' below reads them.
                NewPoints.Clear()
                For k As Integer = 0 To 7
                    ' Each layer is offset from the base's eight vertices by the running total.
                    ' For example, distances {4, 1} with NLayer 3 give offsets of 4 and 5.
                    NewPoints.Add(Varie.GetParallelPoint(PointInPolygon, k, Offset, True))
                Next

                Dim Pfig As New PathFigure
                Pfig.StartPoint = NewPoints(0)
                Pfig.Segments.Add(New LineSegment(NewPoints(1), True))
                Pfig.Segments.Add(New LineSegment(NewPoints(2), True))
                Pfig.Segments.Add(New LineSegment(NewPoints(3), True))
                Pfig.Segments.Add(New LineSegment(NewPoints(4), True))
                Pfig.Segments.Add(New LineSegment(NewPoints(5), True))
                Pfig.Segments.Add(New LineSegment(NewPoints(6), True))
                Pfig.Segments.Add(New LineSegment(NewPoints(7), True))
                ' Repeating vertex 0 closes the figure.
                Pfig.Segments.Add(New LineSegment(NewPoints(0), True))

                Dim geo As New PathGeometry
                geo.Figures.Add(Pfig)

                PathGeo.Add(geo)
            End If
            ' If the list has no entry n, or there is no list, the exception is swallowed and the
            ' offset stays as it was for the remaining layers.
            Try
                Offset += DistancesVal(n)
            Catch ex As Exception

            End Try
        Next

        _Distances = DistancesVal

        ' With outer layers, Position uses X of vertex 0 and Y of vertex 7 of the outermost layer.
        ' With only the base, it is the base's top-left.
        If NewPoints.Count > 0 Then
            _Position = New Point(NewPoints(0).X, NewPoints(7).Y)
        ElseIf PathGeo.Count > 0 Then
            _Position = PathGeo(0).Bounds.TopLeft
        Else
            _Position = New Point(Ox, Oy)
        End If
    End Sub

    ''' <summary>
    ''' Copies Width, Height, Position and LargeVG; the other flags keep their defaults in the copy.
    ''' Distances is copied value by value into the copy's own list.
    ''' </summary>
    Public Function clone() As S007
        Dim NewForma As New S007
        NewForma.Width = Width
        NewForma.Height = Height
        NewForma.Position = Position
        NewForma.LargeVG = LargeVG
        NewForma.PathGeo.Clear()
        NewForma.Distances.Clear()

        For Each geo As Double In Distances()
            NewForma.Distances.Add(geo)
        Next

        ' Rebuilds as many layers as this shape has. OffsetOriginPosition reads PathGeo(0), so
        ' this throws when there are no layers.
        NewForma.Redraw(Width, Height, PathGeo.Count, NewForma.Distances, Position.X + OffsetOriginPosition.Width, Position.Y + OffsetOriginPosition.Height)

        Return NewForma
    End Function

    ''' <summary>
    ''' Width and height gap between the base bounds and the last layer's bounds. It is zero for one
    ''' layer and throws for none.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Return New Size(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width), Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height))
    End Function

    ''' <summary>
    ''' Distance from the base bounds' top-left to the start vertex, plus the distance between the
    ''' top-left corners of the base and the last layer. The settings file is read on every call.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        Varie.CreaPathSettings()
        Dim FileSetting = pathsettings & "\settings\settings.xml"
        Dim setting = New pco.PartialSetting(FileSetting)

        Dim OffsetTopLeft As Point
        ' X is rounded to three decimals and Y to the settings' FormatString; both strings are
        ' converted back to numbers for the Point.
        OffsetTopLeft = New Point(Microsoft.VisualBasic.Format(PathGeo(0).Figures(0).StartPoint.X - PathGeo(0).Bounds.TopLeft.X, "0.000"), Microsoft.VisualBasic.Format(PathGeo(0).Figures(0).StartPoint.Y - PathGeo(0).Bounds.TopLeft.Y, setting.FormatString))

        Return New Size(OffsetTopLeft.X + Math.Abs(PathGeo(0).Bounds.TopLeft.X - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.X), OffsetTopLeft.Y + Math.Abs(PathGeo(0).Bounds.TopLeft.Y - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.Y))
    End Function

End Class
