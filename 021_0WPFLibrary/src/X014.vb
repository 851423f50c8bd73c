' Builds and holds a rectangular outline drawn in several nested layers as WPF PathGeometry
' objects. Each layer is an open figure, and its top edge is left undrawn between Ox + P2 and Ox +
' P1 + P2. Redraw computes all the geometry and rewrites Width, Height, P1, P2, PathGeo, Distances
' and Position together. The drawing constructors and clone all reach the geometry through it.
' Position and the origin given to Redraw differ by the summed layer distances, which clone adds
' back to recover that origin.
Imports System.Windows
Imports System.Windows.Media


<Serializable()> Public Class X014
    'Semiclassico


#Region "Proprietà"
    Private _P1 As Double
    Private _P2 As Double
    Private _width As Double
    Private _height As Double
    Private _Position As Point
    ''' <summary>
    ''' One geometry per layer. Index 0 is the outline at the origin, and each later layer lies
    ''' further out by the accumulated distance.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    ''' <summary>
    ''' Holds the step between consecutive layers. Redraw stores the caller's list here as the same
    ''' object, so later changes to that list show up here.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Private _WithParameters As Boolean
    Private _Cuttable As Boolean
    Private _LargeVG As Boolean
    Private _UseSeXSeY As Boolean

    Public Property P1 As Double
        Get
            Return _P1
        End Get
        Set(value As Double)
            _P1 = value
        End Set
    End Property
    Public Property P2 As Double
        Get
            Return _P2
        End Get
        Set(value As Double)
            _P2 = value
        End Set
    End Property
    Public Property WithParameters As Boolean
        Get
            Return _WithParameters
        End Get
        Set(value As Boolean)
            _WithParameters = value
        End Set
    End Property
    Public Property Cuttable As Boolean
        Get
            Return _Cuttable
        End Get
        Set(value As Boolean)
            _Cuttable = value
        End Set
    End Property
    Public Property LargeVG As Boolean
        Get
            Return _LargeVG
        End Get
        Set(value As Boolean)
            _LargeVG = value
        End Set
    End Property
    Public Property UseSeXSeY As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Sets default flags only. The geometry code in this class reads none of them.
    ''' </summary>
    Public Sub New()
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = False
    End Sub
    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double) 'Ott. 2019
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = False
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, 0, 0)
    End Sub

    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double, Ox As Double, Oy As Double) 'Ott. 2019
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = False
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, Ox, Oy)
    End Sub

#Region "Proprietà integrative"
    Public Property Width As Double
        Get
            Return _width
        End Get
        Set(value As Double)
            _width = value
        End Set
    End Property
    Public Property Height As Double
        Get
            Return _height
        End Get
        Set(value As Double)
            _height = value
        End Set
    End Property


    Public Property Position As Point
        Get
            Return _Position
        End Get
        Set(value As Point)
            _Position = value
        End Set
    End Property
    Public Property PathGeo As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property
    Public Property Distances As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(value As List(Of Double))
            _Distances = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Clears PathGeo and rebuilds it. Layer i is the rectangle (Ox, Oy, W, H) grown by offset on
    ''' every side. It is traced from the gap's left end along the top, then round the left, bottom
    ''' and right sides, ending at the gap's right end.
    ''' </summary>
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), p1val As Double, p2val As Double, Optional Ox As Double = 0, Optional Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        ' P1 is kept within W: a wider value is cut back to W less whatever ConvertUM returns for
        ' "mm", 1.
        If P1 > W Then P1 = W - ConvertUM("mm", 1)
        P2 = p2val
        ' Caps P2 so that P1 + P2 stays within W. Example: W = 100, P1 = 30 and P2 = 80 give P2 =
        ' 70, so the gap runs from Ox + 70 to Ox + 100.
        If P2 > W - P1 Then P2 = W - P1
        Dim offset As Double = 0  'Parametro per posizione
        PathGeo.Clear()
        '------------------------------------------------------------------------------
        'Layout 14
        '------------------------------------------------------------------------------
        Dim hh As Double = P2
        'Figura esterna
        For i As Integer = 0 To NLayer - 1
            ' The gap ends do not move with offset, so every layer shares the same opening. The
            ' figure is not closed, which leaves the segment between the two ends undrawn.
            Dim myPathFigure As New PathFigure
            myPathFigure.StartPoint = New Point(Ox + hh, Oy - offset)
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset, Oy - offset), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox - offset, Oy + offset + H), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy + offset + H), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W + offset, Oy - offset), True))
            myPathFigure.Segments.Add(New LineSegment(New Point(Ox + P1 + P2, Oy - offset), True))

            Dim myPathGeometry As New PathGeometry
            myPathGeometry.Figures.Add(myPathFigure)
            PathGeo.Add(myPathGeometry)
            ' Only the first NLayer - 1 distances are added, since no layer follows the last. If
            ' an entry is missing or the list is Nothing, the empty Catch swallows the error and
            ' the step counts as zero.
            Try
                If i < NLayer - 1 Then offset += DistancesVal(i)
            Catch ex As Exception
            End Try
        Next
        _Distances = DistancesVal
        ' Position lies up and left of (Ox, Oy) by the sum of the first NLayer - 1 distances.
        _Position = New Point(Ox - offset, Oy - offset)
    End Sub

    ''' <summary>
    ''' Copies the measures and the distances into fresh lists, then redraws the copy at the
    ''' recovered origin with the same layer count. The copy's flags come from the parameterless
    ''' constructor.
    ''' </summary>
    Public Function clone() As X014
        'Mi ritorna una copia profonda dell'istanza
        Dim newI14 As New X014
        newI14.Width = Me.Width
        newI14.Height = Me.Height
        newI14.Position = Me.Position
        newI14.P1 = Me.P1
        newI14.P2 = Me.P2
        newI14.PathGeo.Clear()
        newI14.Distances.Clear()
        For Each d As Double In Me.Distances
            newI14.Distances.Add(d)
        Next

        'Calcolo Offset posizione origine
        Dim Offset As Double = 0
        ' Sums the same entries that Redraw added. Example: three layers, distances 10, 5 and 3,
        ' and Position (-15, -15) give Offset 15, so the copy is redrawn at origin (0, 0).
        For i As Integer = 0 To Math.Min(Me.PathGeo.Count - 1, Me.Distances.Count) - 1
            Offset += Me.Distances(i)
        Next

        'Ridisegno pathgeo
        newI14.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, newI14.Distances, Me.P1, Me.P2, Me.Position.X + Offset, Me.Position.Y + Offset)

        Return newI14
    End Function

    ''' <summary>
    ''' Sums every entry of Distances, including any beyond the NLayer - 1 that Redraw used, and
    ''' returns the total as both width and height.
    ''' </summary>
    Function OffsetOriginPosition() As Size 'Offset posizione origine
        'Calcolo Offset posizione origine
        Dim Offset As Double = 0
        For Each d As Double In Distances
            Offset += d
        Next
        Return New Size(Offset, Offset)
    End Function
End Class
