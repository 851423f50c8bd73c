' Builds a serializable shape made of nested hexagonal outlines as WPF PathGeometry objects, one
' per layer. Redraw does all the building: the constructors that take a size call it, and clone
' calls it again from copied values instead of copying geometry. Layer 0 is a hexagon stretched to
' exactly W by H with its first vertex at (Ox, Oy). Every later layer is made from the base's six
' vertices by Varie.GetParallelPoint at a growing offset. OffsetOriginPosition gives the amount
' clone adds to Position to get back an origin for Redraw.
Imports System.Windows
Imports System.Windows.Media
Imports pco

<Serializable()> _
Public Class S006
    Private _width As Double
    Private _height As Double
    Private _Position As Point
    ''' <summary>
    ''' One closed figure per layer: index 0 is the base and the last entry has the largest offset.
    ''' Redraw clears and refills this same list.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' Entry n is added to the running offset after layer n is drawn, so layer k is offset by the
    ''' sum of entries 0 to k-1.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Public Property WithParameters As Boolean = False
    Public Property Cuttable As Boolean = True
    Public Property LargeVG As Boolean = False
    Public Property UseSeXSeY As Boolean = True

    ''' <summary>
    ''' Leaves PathGeo and Distances empty and Position at (0, 0). clone starts from this and fills
    ''' the object through Redraw.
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
    ''' Rebuilds every layer from scratch. An NLayer of 0 leaves PathGeo empty and sets Position to
    ''' (Ox, Oy). DistancesVal is stored by reference, so later changes to the caller's list show up
    ''' in Distances.
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), Optional Ox As Double = 0, Optional Oy As Double = 0)
        _width = W : _height = H
        Dim Offset As Double = 0
        Dim NewPoints As New List(Of Point)
        PathGeo.Clear()
        Dim Origine As New Point(0, 0)
        Dim Radius As Double = 100
        Dim Angle As Double = 60

        Dim PointInPolygon As New List(Of Point)
        For n As Integer = 0 To NLayer - 1
            If n = 0 Then
                Dim Pfig As New PathFigure
                ' The loop below adds points from 180° down to -180° in 60° steps: the six
                ' corners, plus a last point back at the start angle that closes the figure.
                Pfig.StartPoint = Varie.getPointAtAngle(Origine, Radius, 180)
                For a = 1 To 6
                    Pfig.Segments.Add(New LineSegment(Varie.getPointAtAngle(Origine, Radius, 180 - (Angle * a)), True))
                Next

                Dim geo As New PathGeometry
                geo.Figures.Add(Pfig)
                ' Dividing the target size by the current bounds makes the bounding box exactly W
                ' by H, whatever Radius is used. A W or H of 0 flattens the figure.
                Dim scale As New ScaleTransform(W / geo.Bounds.Width, H / geo.Bounds.Height)
                geo = TrasformGeo.TrasformPathGeometry(geo, scale)
                ' Scaling also moves the start vertex, so the figure is shifted afterwards to put
                ' that vertex back on (Ox, Oy).
                geo = TrasformGeo.AddValToPoint(geo, Ox - geo.Figures(0).StartPoint.X, Oy - geo.Figures(0).StartPoint.Y)

                PointInPolygon.Clear()
                PointInPolygon.Add(geo.Figures(0).StartPoint)
                ' Stops before the last segment because it returns to the start point.
                ' PointInPolygon is left holding the six distinct corners in drawing order.
                For p = 0 To geo.Figures(0).Segments.Count - 2
                    PointInPolygon.Add(DirectCast(geo.Figures(0).Segments(p), LineSegment).Point)
                Next

                PathGeo.Add(geo)
            Else
                ' NewPoints is reused for every layer, so after the loop it holds the corners of
                ' the last layer, which the Position step below reads.
                NewPoints.Clear()
                For k As Integer = 0 To 5
                    ' Corners are always offset from the base polygon, not from the previous
                    ' layer. For example, distances {2, 3} with NLayer 3 give layer offsets of 2
                    ' and 5.
                    NewPoints.Add(Varie.GetParallelPoint(PointInPolygon, k, Offset, True))
                Next

                Dim Pfig As New PathFigure
                Pfig.StartPoint = NewPoints(0)
                Pfig.Segments.Add(New LineSegment(NewPoints(1), True))
                Pfig.Segments.Add(New LineSegment(NewPoints(2), True))
                Pfig.Segments.Add(New LineSegment(NewPoints(3), True))
                Pfig.Segments.Add(New LineSegment(NewPoints(4), True))
                Pfig.Segments.Add(New LineSegment(NewPoints(5), True))
                Pfig.Segments.Add(New LineSegment(NewPoints(0), True))

                Dim geo As New PathGeometry
                geo.Figures.Add(Pfig)

                PathGeo.Add(geo)
            End If
            ' A missing entry (a list shorter than NLayer, or no list) raises an exception that is
            ' swallowed. Offset then stays unchanged, so later layers repeat the last offset.
            Try
                Offset += DistancesVal(n)
            Catch ex As Exception

            End Try
        Next

        _Distances = DistancesVal

        ' With outer layers, the position is taken from the outermost layer: X of vertex 0 and Y
        ' of vertex 5. With only the base, it is the base's top-left.
        If NewPoints.Count > 0 Then
            _Position = New Point(NewPoints(0).X, NewPoints(5).Y)
        ElseIf PathGeo.Count > 0 Then
            _Position = PathGeo(0).Bounds.TopLeft
        Else
            _Position = New Point(Ox, Oy)
        End If
    End Sub

    ''' <summary>
    ''' Only Width, Height, Position and LargeVG are copied; WithParameters, Cuttable and UseSeXSeY
    ''' keep their defaults in the copy. The copy gets its own Distances list with the same values
    ''' and freshly built geometry.
    ''' </summary>
    Public Function clone() As S006
        Dim NewForma As New S006
        NewForma.Width = Width
        NewForma.Height = Height
        NewForma.Position = Position
        NewForma.LargeVG = LargeVG
        NewForma.PathGeo.Clear()
        NewForma.Distances.Clear()

        For Each geo As Double In Distances()
            NewForma.Distances.Add(geo)
        Next

        ' PathGeo.Count becomes the layer count. OffsetOriginPosition reads PathGeo(0), so cloning
        ' an instance with no layers throws.
        NewForma.Redraw(Width, Height, PathGeo.Count, NewForma.Distances, Position.X + OffsetOriginPosition.Width, Position.Y + OffsetOriginPosition.Height)

        Return NewForma
    End Function

    ''' <summary>
    ''' Difference in bounding width and height between the base and the last layer. A single layer
    ''' gives (0, 0), and an empty PathGeo throws.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Return New Size(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width), Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height))
    End Function

    ''' <summary>
    ''' Offset from the base bounds' top-left to the base start vertex, plus how far the last
    ''' layer's top-left lies from the base's top-left. Each call runs CreaPathSettings and reads
    ''' the settings file.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        Varie.CreaPathSettings()
        Dim FileSetting = pathsettings & "\settings\settings.xml"
        Dim setting = New pco.PartialSetting(FileSetting)

        Dim OffsetTopLeft As Point
        ' X is rounded to three decimals and Y uses FormatString from the settings. The formatted
        ' strings are converted back to Double when the Point is built.
        OffsetTopLeft = New Point(Microsoft.VisualBasic.Format(PathGeo(0).Figures(0).StartPoint.X - PathGeo(0).Bounds.TopLeft.X, "0.000"), Microsoft.VisualBasic.Format(PathGeo(0).Figures(0).StartPoint.Y - PathGeo(0).Bounds.TopLeft.Y, setting.FormatString))

        Return New Size(OffsetTopLeft.X + Math.Abs(PathGeo(0).Bounds.TopLeft.X - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.X), OffsetTopLeft.Y + Math.Abs(PathGeo(0).Bounds.TopLeft.Y - PathGeo(PathGeo.Count - 1).Bounds.TopLeft.Y))
    End Function

End Class
