' Builds nested closed outlines, one PathGeometry per layer, each a W by H rectangle with a
' rectangular tab rising from its top edge. The tab is P1 wide and P2 tall, and starts P3 in from
' the left. Redraw rebuilds every layer, pushing each later one outward on all sides by a running
' sum of Distances. It stores Position as the origin moved up and left by that sum. clone recovers
' the origin from Position to redraw an independent copy, and OffsetGlobalInternalSize compares
' the innermost and outermost layers' bounds.
Imports System.Windows
Imports System.Windows.Media

<Serializable()>
Public Class X006

    ''' <summary>
    ''' _P1 is the tab width, _P2 both the tab height and the drop from the origin to the
    ''' rectangle's top edge, and _P3 the tab's distance from the rectangle's left edge.
    ''' </summary>
    Private _P1, _P2, _P3, _width, _height As Double
    Private _Position As Point
    ''' <summary>
    ''' One outline per layer, index 0 innermost; OffsetGlobalInternalSize reads the first and last
    ''' entries.
    ''' </summary>
    Private _PathGeo As List(Of PathGeometry) = New List(Of PathGeometry)
    ''' <summary>
    ''' The list last passed to Redraw, held by reference; entry K widens layers K + 1 onward.
    ''' </summary>
    Private _Distances As List(Of Double) = New List(Of Double)
    Private _WithParameters As Boolean = True
    Private _Cuttable As Boolean = True
    Private _LargeVG As Boolean = False
    Private _UseSeXSeY As Boolean = True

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

    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property

    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property

    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property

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
    ''' Draws at origin (0, 0), so for layer 0 the tab's top is at y = 0 and the rectangle's top at
    ''' y = P2.
    ''' </summary>
    Public Sub New(W As Double,
                   H As Double,
                   NLayer As Integer,
                   Distances As List(Of Double),
                   pp1 As Double,
                   pp2 As Double,
                   pp3 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, 0, 0)
    End Sub

    ''' <summary>
    ''' Same as the constructor above, with the tab and rectangle positioned relative to (Ox, Oy)
    ''' instead of the origin.
    ''' </summary>
    Public Sub New(W As Double,
                   H As Double,
                   NLayer As Integer,
                   Distances As List(Of Double),
                   pp1 As Double,
                   pp2 As Double,
                   pp3 As Double,
                   Ox As Double,
                   Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, Ox, Oy)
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

    ''' <summary>
    ''' Layer K1 is offset outward by the sum of the first K1 entries of DistancesVal. The tab gets
    ''' wider by twice that offset, but its height stays P2 because its top and its foot move up
    ''' together.
    ''' </summary>
    Public Sub Redraw(W As Double,
                      H As Double,
                      NLayer As Integer,
                      DistancesVal As List(Of Double),
                      p1val As Double,
                      p2val As Double,
                      p3val As Double,
                      Optional Ox As Double = 0,
                      Optional Oy As Double = 0)

        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        P3 = p3val
        ' Running offset s of the layer being built.
        Dim spessoreTotale As Double = 0
        ' Clearing first lets Redraw be called again without piling up layers.
        PathGeo.Clear()

        For K1 As Integer = 0 To NLayer - 1
            Dim myPathFigure As New PathFigure
            ' The path runs from the rectangle's top-left down the left side, along the bottom,
            ' and up the right side. It then goes left to the tab's right foot, up, across the tab
            ' top, down, and back to the start. For example, W = 100, H = 50, P1 = 20, P2 = 10, P3
            ' = 30 at the origin gives a body from (0, 10) to (100, 60) and a tab spanning x
            ' 30..50, y 0..10. With s = 5, the body spans (-5, 5) to (105, 65) and the tab x
            ' 25..55, y -5..5.
            myPathFigure.StartPoint = New Point(Ox - spessoreTotale, Oy + P2 - spessoreTotale)
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox - spessoreTotale, Oy + P2 + H + spessoreTotale), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + spessoreTotale, Oy + P2 + H + spessoreTotale), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + spessoreTotale, Oy + P2 - spessoreTotale), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + P3 + P1 + spessoreTotale, Oy + P2 - spessoreTotale), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + P3 + P1 + spessoreTotale, Oy - spessoreTotale), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + P3 - spessoreTotale, Oy - spessoreTotale), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + P3 - spessoreTotale, Oy + P2 - spessoreTotale), True))
            ' The final segment returns to the start point explicitly, so the outline is closed by
            ' a drawn edge.
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox - spessoreTotale, Oy + P2 - spessoreTotale), True))

            Dim myPathGeometry As New PathGeometry
            myPathGeometry.Figures.Add(myPathFigure)
            PathGeo.Add(myPathGeometry)
            Try
                ' If DistancesVal is Nothing or too short, the failing index is swallowed, and the
                ' remaining layers keep the last offset.
                If K1 < NLayer - 1 Then spessoreTotale += DistancesVal(K1)
            Catch ex As Exception

            End Try
        Next
        ' Keeps the caller's list object rather than a copy.
        _Distances = DistancesVal
        ' Offset by the distances the outermost layer used, the first NLayer - 1; clone relies on
        ' adding the same distances back.
        _Position = New Point(Ox - spessoreTotale, Oy - spessoreTotale)
    End Sub

    ''' <summary>
    ''' Copies the three tab parameters, sizes and flags, gives the copy its own distance list, and
    ''' redraws its layers instead of sharing them.
    ''' </summary>
    Public Function clone() As X006
        Dim copy As New X006

        copy.Width = Width
        copy.Height = Height

        ' copy.Redraw below overwrites this with a Position derived from the recovered origin.
        copy.Position = Position
        copy.P1 = P1
        copy.P2 = P2
        copy.P3 = P3
        copy.WithParameters = WithParameters
        copy.Cuttable = Cuttable
        copy.LargeVG = LargeVG
        copy.UseSeXSeY = UseSeXSeY


        copy.PathGeo.Clear()
        copy.Distances.Clear()
        Dim spess As Double
        For Each d As Double In Distances
            copy.Distances.Add(d)
        Next
        ' Adds back the first PathGeo.Count - 1 distances, capped by the list length. For example,
        ' 5, 3, 2 over three layers give 8, so Position (-8, -8) maps back to (0, 0). A copy with
        ' no layers adds nothing.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            spess += Distances(i)
        Next
        ' Redraws on copy.Distances so the two objects do not share a list.
        copy.Redraw(Width, Height, PathGeo.Count, copy.Distances, P1, P2, P3, Position.X + spess, Position.Y + spess)

        Return copy
    End Function

    ''' <summary>
    ''' Returns how much the outermost layer's bounds exceed the innermost's, with P2 added to the
    ''' height. With the example sizes and distances 5, 3 over three layers, the outer layer is 8
    ''' larger on each side. That makes the widths 100 and 116 and the heights 60 and 76, so the
    ''' result is (16, 26). It needs at least one layer, and a single layer gives (0, P2).
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Return New Size(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width),
                        Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height) + P2)
    End Function

End Class
