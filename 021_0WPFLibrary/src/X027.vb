' Builds concentric outlines around a centre. Layer 0 is a regular polygon with P1 vertices,
' scaled to W by H. Each later layer offsets that polygon's vertices by the running sum of
' Distances. Redraw fills PathGeo and sets Position to the top-left of the last layer. Clone
' rebuilds a copy through Redraw, starting from the centre recovered from Position.
Imports System.Collections.Generic

Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Effects
Imports System.Windows.Controls


Imports System.Windows.Shapes

Public Class X027

  ''' <summary>
  ''' Number of polygon sides used by Redraw.
  ''' </summary>
  Public Property P1 As Integer
  Private _width, _height As Double
  Private _Position As Point


  ''' <summary>
  ''' Holds one geometry per layer, in the order Redraw creates them.
  ''' </summary>
  Private _PathGeo As New List(Of PathGeometry)
  Private _Distances As New List(Of Double)
  Public Property WithParameters As Boolean = True

  Public Property Cuttable As Boolean = True
  Public Property LargeVG As Boolean = False
  Public Property UseSeXSeY As Boolean = True


  Public Sub New()

  End Sub
  Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), _
                 ByVal pp1 As Double)
    _width = W
    _height = H
    Redraw(W, H, NLayer, Distances, pp1)
  End Sub
  Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), _
                 ByVal pp1 As Double, ByVal Ox As Double, ByVal Oy As Double)
    _width = W
    _height = H
    Redraw(W, H, NLayer, Distances, pp1, Ox, Oy)
  End Sub


  ''' <summary>
  ''' Setting Width or Height does not rebuild PathGeo; Redraw does.
  ''' </summary>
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
  Public Property PathGeo() As List(Of System.Windows.Media.PathGeometry)
    Get
      Return _PathGeo

    End Get
    Set(ByVal value As List(Of System.Windows.Media.PathGeometry))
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
  ''' Rebuilds every layer. Layer cont uses the sum of DistancesVal(0..cont-1), so layer 0 has no
  ''' offset.
  ''' </summary>
  Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), _
                    ByVal p1val As Double, _
                    Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
    'arco bisellato R=100 x*y- dist primo livello-> fisso NLayer primi
    'cpn ellisse proporzioni W/H change ellipse shape
    'spiralare

    'in uscita geometria in unita interne di vario.specchio
    'imposta width di point o width doppio con separa install

    _width = W
    _height = H
    P1 = p1val


    Dim dist As Double
    dist = 0
    _PathGeo.Clear()
    Dim ctr As New Point(Ox, Oy)
    Dim RadiusStart As Double = 100

    Dim PF As PathFigure
    Dim pointfirstround As New List(Of Point)
    Dim pointoff As New List(Of Point)
    Dim PGG As PathGeometry

    For cont = 0 To NLayer - 1
      If cont = 0 Then
        ' For P1=4 the vertices lie at 90, 0, -90 and -180 degrees. The last segment, at -270,
        ' returns to the start.
        Dim step1 As Double = 360 / P1
        PF = New PathFigure
        PF.StartPoint = getPointAtAngle(ctr, RadiusStart, 90)
        For i As Integer = 1 To P1
          PF.Segments.Add(New LineSegment(getPointAtAngle(ctr, RadiusStart, 90 - (step1 * i)), True))
        Next
        Dim PGG1 As New PathGeometry
        PGG1.Figures.Add(PF)

        ' The base polygon is stretched to W by H. With fewer than three sides one extent is about
        ' zero, so its scale factor becomes huge or infinite.
        Dim sx As New ScaleTransform(W / PGG1.Bounds.Width, H / PGG1.Bounds.Height)

        PGG1 = TrasformGeo.TrasformPathGeometry(PGG1, sx)
        ' The target passed to MoveToXY is (Ox, Oy) minus the offset from the bounds' top-left to
        ' their centre.
        PGG1 = TrasformGeo.MoveToXY(PGG1, Ox - OffsetOriginPosition(PGG1).Width, Oy - OffsetOriginPosition(PGG1).Height)
        pointfirstround.Clear()
        pointfirstround.Add(PGG1.Figures(0).StartPoint)
        ' The last segment point repeats the start, so it is left out, and pointfirstround keeps
        ' P1 distinct vertices.
        For kk As Integer = 0 To PGG1.Figures(0).Segments.Count - 2
          pointfirstround.Add(CType(PGG1.Figures(0).Segments(kk), LineSegment).Point)
        Next
        _PathGeo.Add(PGG1)
      Else
        pointoff.Clear()
        For i As Integer = 0 To pointfirstround.Count - 1
          ' Every layer offsets the base vertices directly, not the previous layer.
          pointoff.Add(GetParallelPoint(pointfirstround, i, dist, True))
        Next
        PF = New PathFigure
        PF.StartPoint = pointoff(0)
        For cont2 As Integer = 1 To pointoff.Count - 1
          PF.Segments.Add(New LineSegment(pointoff(cont2), True))
        Next
        PF.Segments.Add(New LineSegment(pointoff(0), True)) 'chiudo
        PGG = New PathGeometry
        PGG.Figures.Add(PF)
        _PathGeo.Add(PGG)
      End If
      ' When DistancesVal is shorter than NLayer, the exception is swallowed, and later layers
      ' reuse the last sum.
      Try
        dist = dist + DistancesVal(cont)
      Catch ex As Exception

      End Try
    Next

    _Distances = DistancesVal
    _Position = New Point(PathGeo(PathGeo.Count - 1).Bounds.Left, PathGeo(PathGeo.Count - 1).Bounds.Top)
  End Sub

  ''' <summary>
  ''' Position is the last layer's top-left, and adding OffsetOriginPosition gives the first layer's
  ''' centre, so the copy is rebuilt around the same centre.
  ''' </summary>
  Function clone() As X027
    Dim xlin As New X027
    xlin.Width = Width
    xlin.Height = Height

    xlin.Position = Position
    xlin.P1 = P1

    xlin.PathGeo.Clear()
    xlin.Distances.Clear()
    For Each d As Double In Distances
      xlin.Distances.Add((d))
    Next

    OffsetOriginPosition()
    xlin.Redraw(Width, Height, PathGeo.Count, xlin.Distances, P1, Position.X + OffsetOriginPosition.Width, _
                Position.Y + OffsetOriginPosition.Height)

    Return xlin
  End Function
  ''' <summary>
  ''' Returns the absolute difference in bounds size between the first and last layers.
  ''' </summary>
  Function OffsetGlobalInternalSize() As Size
    Return New Size(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width), _
                    Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height))

  End Function
  ''' <summary>
  ''' Returns the first layer's centre, rounded to three decimals, minus the last layer's top-left.
  ''' </summary>
  Function OffsetOriginPosition() As Size
    Dim en As New Point(Format((PathGeo(0).Bounds.Left + PathGeo(0).Bounds.Right) / 2, "0.000"), _
                        Format((PathGeo(0).Bounds.Top + PathGeo(0).Bounds.Bottom) / 2, "0.000"))
    Return New System.Windows.Size(en.X - PathGeo(PathGeo.Count - 1).Bounds.Left, en.Y - PathGeo(PathGeo.Count - 1).Bounds.Top)
  End Function
  Private Function OffsetOriginPosition(ByVal pg As PathGeometry) As Size
    Dim en As New Point(Format((pg.Bounds.Left + pg.Bounds.Right) / 2, "0.000"), _
                        Format((pg.Bounds.Top + pg.Bounds.Bottom) / 2, "0.000"))
    Return New System.Windows.Size(en.X - pg.Bounds.Left, en.Y - pg.Bounds.Top)
  End Function

End Class
