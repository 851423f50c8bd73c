' Builds a square-cornered rectangular outline as a stack of nested layers, each a closed WPF
' PathGeometry pushed outward on all sides by the running sum of the gap distances. The
' constructors and clone go through Redraw, which replaces PathGeo and sets Distances and Position
' together; the property setters only store values and never redraw. clone rebuilds its copy from
' the stored size, layer count and Position instead of sharing geometry.
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' 001=profile Quadrato
''' </summary>
<Serializable()>
Public Class S001 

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

    ''' <summary>
    ''' Leaves PathGeo and Distances empty and Position at (0, 0); clone starts from this before
    ''' calling Redraw.
    ''' </summary>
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
    ''' Layer i spans (Ox - offset, Oy - offset) to (Ox + W + offset, Oy + H + offset), offset being
    ''' the sum of the first i distances. Example: W 10, H 5, three layers and distances {2, 3} give
    ''' offsets 0, 2 and 5, so the outer rectangle runs from (-5, -5) to (15, 10).
    ''' </summary>
    Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double),
                   Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H

        Dim offset As Double = 0


        ' Empties the existing list object rather than replacing it, so anyone holding PathGeo
        ' sees the new layers.
        PathGeo.Clear

        For i = 0 To NLayer - 1
            Dim Fig As PathFigure = New PathFigure()
            ' Each figure starts and ends at the (Ox + W, Oy + H) corner and visits the other
            ' three corners in turn, so the last segment closes the outline.
            Fig.StartPoint = New Point(Ox + W + offset, Oy + H + offset)

            Fig.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy - offset), True))

            Fig.Segments.Add(New LineSegment(New Point(Ox - offset, Oy - offset), True))

            Fig.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + H + offset), True))

            Fig.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + H + offset), True))

            Dim vPG = New PathGeometry()
            vPG.Figures.Add(Fig)


            PathGeo.Add(vPG)
            ' A list shorter than NLayer - 1 raises here. The error is swallowed, so later layers
            ' coincide with the last one.
            Try
                If i < NLayer - 1 Then offset += DistancesVal(i)
            Catch ex As Exception

            End Try
        Next
        ' Keeps the caller's list by reference, so later edits to it show through Distances; clone
        ' hands Redraw a new list.
        _Distances = DistancesVal
        ' offset is the outermost drawn rectangle's, so Position is that rectangle's top-left.
        _Position = New Point(Ox - offset, Oy - offset)
    End Sub

    ''' <summary>
    ''' The origin is recovered as Position plus the first NLayer - 1 distances, the ones Redraw
    ''' subtracted, and the copy gets its own list. LargeVG is the only flag carried over.
    ''' </summary>
    Function clone() As S001
        Dim Risp As New S001
        Risp.Width = Width
        Risp.Height = Height
        Risp.Position = Position

        Risp.PathGeo.Clear
        Risp.Distances.Clear
        For Each el In Distances
            Risp.Distances.Add(el)
        Next
        Dim TotalGap As Double
        ' Math.Min keeps the index in range; with no layers the sum stays 0 and the copy draws
        ' nothing.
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
