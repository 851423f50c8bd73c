' Builds the outline of a rectangular part with a centred notch in its top edge and a block
' standing inside that notch. The outline is one WPF PathGeometry per layer, and each layer grows
' outward by a running sum of Distances. Redraw does all the drawing: both sizing constructors and
' clone go through it, and it rewrites Width, Height, P1 to P3, PathGeo, Distances and Position
' together. Setting those properties directly changes no geometry until Redraw runs again. clone
' relies on Position holding the outermost layer's corner to recover the origin.
Imports System.Windows
Imports System.Windows.Media

<Serializable()> _
Public Class M020

    Dim _P1 As Double
    Public Property P1() As Double
        Get
            Return _P1
        End Get
        Set(ByVal value As Double)
            _P1 = value
        End Set
    End Property

    Dim _P2 As Double
    Public Property P2() As Double
        Get
            Return _P2
        End Get
        Set(ByVal value As Double)
            _P2 = value
        End Set
    End Property

    Dim _P3 As Double
    Public Property P3() As Double
        Get
            Return _P3
        End Get
        Set(ByVal value As Double)
            _P3 = value
        End Set
    End Property

    Dim _width As Double
    Dim _height As Double
    Dim _Position As Point
    Dim _PathGeo As New List(Of PathGeometry)
    Dim _Distances As New List(Of Double)

    Dim _WithParameters As Boolean = True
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

    Dim _UseSeXSeY As Boolean = True
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    Sub New()
        'chiamato solo con Deserialize da disco
    End Sub

    ''' <summary>
    ''' Draws at origin (0, 0) through Redraw's optional arguments; the next overload takes the
    ''' origin explicitly.
    ''' </summary>
    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3)
    End Sub
    Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, ByVal pp3 As Double, _
            ByVal Ox As Double, ByVal Oy As Double)
        _width = W
        _height = H
        Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, Ox, Oy)
    End Sub

    ''' <summary>
    ''' The Width and Height setters only store the value, and PathGeo keeps the old outline until
    ''' Redraw is called.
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

    ''' <summary>
    ''' Holds one geometry per layer, innermost first. clone takes the layer count from its Count,
    ''' so replacing this list changes what clone redraws.
    ''' </summary>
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
    ''' Layer i is offset by DistancesVal(0) + ... + DistancesVal(i - 1). A zero or negative NLayer
    ''' draws nothing and leaves Position at (Ox, Oy).
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), ByVal p1val As Double, ByVal p2val As Double, ByVal p3val As Double, _
                      Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        _width = W
        _height = H
        P1 = p1val
        P2 = p2val
        P3 = p3val
        Dim Offset As Double = 0
        ' Clearing first means each call replaces the previous layers rather than adding to them.
        PathGeo.Clear()
        Dim fig As PathFigure
        Dim i As Integer
        For i = 0 To NLayer - 1
            fig = New PathFigure
            fig.StartPoint = New Point(Ox - Offset, Oy - Offset)
            fig.Segments.Add(New LineSegment(New Point(Ox - Offset, Oy + H + Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox + W + Offset, Oy + H + Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox + W + Offset, Oy - Offset), True))
            ' The notch spans the middle P1 + 2 * P3 of the width and is P2 + P3 deep. Example: W
            ' 100, P1 20 and P3 5 give a side of (100 - 30) / 2 = 35, so the notch runs from x 35
            ' to 65. Growing by Offset moves its walls inward and its floor up, so the notch
            ' narrows as the outline grows.
            fig.Segments.Add(New LineSegment(New Point(Ox + W - (W - 2 * P3 - P1) / 2 - Offset, Oy - Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox + W - (W - 2 * P3 - P1) / 2 - Offset, Oy + P2 + P3 - Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox + (W - 2 * P3 - P1) / 2 + Offset, Oy + P2 + P3 - Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox + (W - 2 * P3 - P1) / 2 + Offset, Oy - Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox - Offset, Oy - Offset), True))
            Dim pg As New PathGeometry
            pg.Figures.Add(fig)

            fig = New PathFigure
            ' The second figure is the P1-wide, P2-tall block centred in the notch, with a gap of
            ' P3 at each side and below. With the numbers above it spans x 40 to 60, and it is
            ' grown outward by Offset.
            fig.StartPoint = New Point(Ox + (W - 2 * P3 - P1) / 2 + P3 - Offset, Oy - Offset)
            fig.Segments.Add(New LineSegment(New Point(Ox + (W - 2 * P3 - P1) / 2 + P3 - Offset, Oy + P2 + Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox + (W - 2 * P3 - P1) / 2 + P1 + P3 + Offset, Oy + P2 + Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox + (W - 2 * P3 - P1) / 2 + P1 + P3 + Offset, Oy - Offset), True))
            fig.Segments.Add(New LineSegment(New Point(Ox + (W - 2 * P3 - P1) / 2 + P3 - Offset, Oy - Offset), True))
            pg.Figures.Add(fig)

            PathGeo.Add(pg)

            Try
                ' Only the first NLayer - 1 distances are added, so after the loop Offset still
                ' equals the last layer's offset, which Position uses. If DistancesVal is too
                ' short or Nothing, the exception is dropped and Offset stays unchanged.
                If i < NLayer - 1 Then Offset += DistancesVal(i)
            Catch ex As Exception

            End Try
        Next
        ' Keeps the caller's list itself, not a copy, so later changes to that list show through
        ' Distances.
        _Distances = DistancesVal
        ' Offset here is the last drawn layer's. Example: NLayer 2, Distances {2, 3} and Ox 10 give
        ' Position.X 8.
        _Position = New Point(Ox - Offset, Oy - Offset)
    End Sub

    Public Function clone() As M020
        Dim NewItem As New M020
        With Me
            NewItem.Width = .Width
            NewItem.Height = .Height
            NewItem.Position = .Position
            NewItem.P1 = .P1
            NewItem.P2 = .P2
            NewItem.P3 = .P3
            NewItem.Cuttable = .Cuttable
            NewItem.WithParameters = .WithParameters
            NewItem.LargeVG = .LargeVG
            NewItem.UseSeXSeY = .UseSeXSeY
            NewItem.PathGeo.Clear()
            NewItem.Distances.Clear()
            Dim som As Double
            For Each s As Double In .Distances
                NewItem.Distances.Add(s)
            Next
            ' Example: three layers, Distances {2, 3, 4} and Position (5, 5) give som 5 and a
            ' redraw at origin (10, 10). With no layers the loop does not run, and the copy keeps
            ' the same Position.
            For i As Integer = 0 To Math.Min(.PathGeo.Count - 1, .Distances.Count) - 1
                som += .Distances(i)
            Next

            ' The origin is recovered by adding back the first PathGeo.Count - 1 distances, as
            ' Redraw's Offset sums them. The layer count comes from PathGeo.Count.
            NewItem.Redraw(.Width, .Height, .PathGeo.Count, NewItem.Distances, P1, P2, P3, .Position.X + som + OffsetOriginPosition.Width, .Position.Y + som + OffsetOriginPosition.Height)

        End With
        Return NewItem
    End Function

    ''' <summary>
    ''' Zero because the outer layer's top-left corner is the origin moved by Offset alone. clone
    ''' adds this size when it recovers the origin.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        Return New Size(0, 0)
    End Function

    ''' <summary>
    ''' Sums every entry of Distances and doubles the total for both sides. Example: {2, 3} gives
    ''' (10, 10). Redraw applies only the first NLayer - 1 entries, so any entries past those are
    ''' also counted here.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Dim W As Double
        For Each s In Distances
            W += s
        Next
        Return New Size(W * 2, W * 2)
    End Function

End Class
