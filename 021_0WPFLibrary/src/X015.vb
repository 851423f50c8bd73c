' Builds an outline in several layers around a W by H area. The first layer is a closed pentagon
' whose top and bottom edges slant in by P2 on the right, with a V-shaped notch P1 deep at
' mid-height on the right side. Each later layer comes from the first layer's vertices through
' GetParallelPoint, at the accumulated distance. Redraw computes everything and sets Position from
' the bounding box of the last layer. clone and OffsetGlobalInternalSize read layer bounds back,
' so they need at least one layer.
Imports System.Windows
Imports System.Windows.Media

Public Class X015
    'semiclassico

#Region "Proprietà"
    Private _P1 As Double
    Private _P2 As Double
    Private _width As Double
    Private _height As Double
    Private _Position As Point
    ''' <summary>
    ''' One geometry per layer, index 0 being the pentagon drawn directly. Every later layer is
    ''' closed by a final segment back to its start.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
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
    ''' UseSeXSeY defaults to True here. The geometry code in this class reads none of these flags.
    ''' </summary>
    Public Sub New()
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
    End Sub


    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double) 'Ott. 2019
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, 0, 0)
    End Sub

    Public Sub New(W As Double, H As Double, NLayer As Integer, Distances As List(Of Double), pp1 As Double, pp2 As Double, Ox As Double, Oy As Double) 'Ott. 2019
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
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
    Public Sub Redraw(W As Double, H As Double, NLayer As Integer, DistancesVal As List(Of Double), p1val As Double, p2val As Double, Optional Ox As Double = 0, Optional Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        Dim offset As Double = 0  'Parametro per posizione
        PathGeo.Clear()
        '------------------------------------------------------------------------------
        'Layout 15
        '
        'Il primo layer si disegna, i successivi sono paralleli ai vertici del primo
        '-------------------------------------------------------------------------------

        Dim myPathFigure As PathFigure
        ' lv is filled only when i = 0 and is never refilled, so every later layer is derived from
        ' the first layer, not from the one before it. lnew is cleared and reused for each later
        ' layer.
        Dim lv As New List(Of Point)
        Dim lnew As New List(Of Point)
        For i As Integer = 0 To NLayer - 1
            If i = 0 Then
                myPathFigure = New PathFigure
                ' Example: Ox = Oy = 0, W = 100, H = 60, P1 = 20 and P2 = 10 give the vertices (0,
                ' 0), (0, 60), (100, 50), (80, 30) and (100, 10).
                myPathFigure.StartPoint = New Point(Ox, Oy)
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox, Oy + H), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W, Oy + H - P2), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W - P1, Oy + H / 2.0), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox + W, Oy + P2), True))
                myPathFigure.Segments.Add(New LineSegment(New Point(Ox, Oy), True))
                Dim myPathGeometry As New PathGeometry
                myPathGeometry.Figures.Add(myPathFigure)
                lv.Clear()
                lv.Add(myPathGeometry.Figures(0).StartPoint)
                ' Collects the start point plus the end of every segment except the last, which
                ' only returns to the start. That gives the five distinct vertices.
                For j As Integer = 0 To myPathGeometry.Figures(0).Segments.Count - 2 'Ripeti per ogni vertice
                    lv.Add(CType(myPathGeometry.Figures(0).Segments(j), LineSegment).Point)
                Next
                PathGeo.Add(myPathGeometry)
            Else
                lnew.Clear()
                For j As Integer = 0 To lv.Count - 1 'Punti precedenti figura
                    ' Vertex j of layer i is whatever GetParallelPoint returns for index j of the
                    ' first layer's vertices. offset here is the sum of DistancesVal(0) through
                    ' DistancesVal(i - 1).
                    lnew.Add(GetParallelPoint(lv, j, offset, True))
                Next
                myPathFigure = New PathFigure
                myPathFigure.StartPoint = lnew(0)
                For j As Integer = 1 To lnew.Count - 1 'Ripeti per ogni vertice
                    myPathFigure.Segments.Add(New LineSegment(lnew(j), True))
                Next
                myPathFigure.Segments.Add(New LineSegment(lnew(0), True))
                Dim myPathGeometry As New PathGeometry
                myPathGeometry.Figures.Add(myPathFigure)
                PathGeo.Add(myPathGeometry)
            End If
            ' Every index is tried, including the last, but the value added after the final layer
            ' is never used for drawing. If an entry is missing, the empty Catch swallows the
            ' error and the step is skipped.
            Try
                offset += DistancesVal(i)
            Catch ex As Exception
            End Try
        Next
        ' Keeps the caller's list object itself, not a copy.
        _Distances = DistancesVal
        ' Position is read from the last layer's bounding box, not computed from the origin. With
        ' NLayer = 0, PathGeo is empty and the index Count - 1 throws.
        _Position = New Point(PathGeo(PathGeo.Count - 1).Bounds.Left, PathGeo(PathGeo.Count - 1).Bounds.Top)
    End Sub

    ''' <summary>
    ''' Recovers the origin as Position plus the first layer's start point minus the last layer's
    ''' left and top bounds. While Position is still what Redraw set, this equals (Ox, Oy); if
    ''' Position was moved, the copy moves by the same amount. Example: Ox = 0 and a last left bound
    ''' of -12 give Position.X = -12, and -12 + 0 + 12 = 0.
    ''' </summary>
    Public Function clone() As X015
        'Mi ritorna una copia profonda dell'istanza
        Dim newI15 As New X015
        newI15.Width = Me.Width
        newI15.Height = Me.Height
        newI15.Position = Me.Position
        newI15.P1 = Me.P1
        newI15.P2 = Me.P2
        newI15.PathGeo.Clear()
        newI15.Distances.Clear()
        For Each d As Double In Me.Distances
            newI15.Distances.Add(d)
        Next

        'Calcolo Offset posizione origine

        Me.OffsetOriginPosition()
        'Ridisegno pathgeo
        newI15.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, newI15.Distances, Me.P1, Me.P2, Me.Position.X + Me.PathGeo(0).Figures(0).StartPoint.X - Me.PathGeo(Me.PathGeo.Count - 1).Bounds.Left, Me.Position.Y + Me.PathGeo(0).Figures(0).StartPoint.Y - Me.PathGeo(Me.PathGeo.Count - 1).Bounds.Top)

        Return newI15
    End Function

    ''' <summary>
    ''' Absolute difference in bounding size between the first and last layers. Example: 100 by 60
    ''' and 124 by 84 give (24, 24). It throws if PathGeo is empty.
    ''' </summary>
    Function OffsetGlobalInternalSize() As Size 'Dimensioni interne all'ultimo layer nel complesso dopo vg
        Return New Size(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width), Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height))
    End Function

    ''' <summary>
    ''' Sums every entry of Distances and returns the total as both width and height.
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
