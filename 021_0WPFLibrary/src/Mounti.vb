Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Plate of NLayer stacked rectangles with a rectangular cut P1 wide and P2 tall, placed P3
''' above the outermost layer. Position is the top-left of the box holding both layers and cut.
''' </summary>
<Serializable>
Public Class M001 ' Cut

#Region "Parameters"

    Private _P1 As Double
    Private _P2 As Double
    Private _P3 As Double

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

    ' VISUALIZE PARAMETERS
    Private _WithParameters As Boolean  'Show or not Parameters for CUT
    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property

    ' OUTLINE?
    Private _Cuttable As Boolean
    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property

    ' VG xl + sy + dx
    Private _LargeVG As Boolean
    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property

    ' XSE YSE 
    Private _UseSeXSeY As Boolean
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    ''' <summary>
    ''' Creator Empty
    ''' </summary>
    Public Sub New()
        ' All three constructors set the same flag defaults, so a changed default must be made
        ' in each.
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
    End Sub

    ''' <summary>
    ''' Creator of figure
    ''' </summary>
    ''' <param name="W">Width of Mount</param>
    ''' <param name="H">Heigth of Mount</param>
    ''' <param name="NLayer">Number of layer</param>
    ''' <param name="Distances">Distances from the layer</param>
    ''' <param name="pp1">Parameter 1</param>
    ''' <param name="pp2">Parameter 2</param>
    ''' <param name="pp3">Parameter 3</param>
    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal NLayer As Integer,
                   ByVal Distances As List(Of Double),
                   ByVal pp1 As Double,
                   ByVal pp2 As Double,
                   ByVal pp3 As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        ' Ox and Oy default to 0, so the innermost rectangle starts at (0, 0). Position's Y is
        ' then negative whenever dx + P2 + P3 is positive.
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3)
    End Sub

    ''' <summary>
    ''' Creator of figure
    ''' </summary>
    ''' <param name="W">Width of Mount</param>
    ''' <param name="H">Heigth of Mount</param>
    ''' <param name="NLayer">Number of layer</param>
    ''' <param name="Distances">Distances from the layer</param>
    ''' <param name="pp1">Parameter 1</param>
    ''' <param name="pp2">Parameter 2</param>
    ''' <param name="pp3">Parameter 3</param>
    ''' <param name="Ox">origin X</param>
    ''' <param name="Oy">origin Y</param>
    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal NLayer As Integer,
                   ByVal Distances As List(Of Double),
                   ByVal pp1 As Double,
                   ByVal pp2 As Double,
                   ByVal pp3 As Double,
                   ByVal Ox As Double,
                   ByVal Oy As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, Ox, Oy)
    End Sub

#End Region

#Region "Properties"

    Private _width As Double
    Private _height As Double
    Private _Position As Point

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

#End Region

#Region "Path Geometry"

    ''' <summary>
    ''' One entry per layer, innermost first. clone uses its Count as the number of layers to
    ''' redraw.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the distance added after each layer. Its sums feed Position, clone and both offset
    ''' functions.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property

#End Region

#Region "Functions"


    ''' <summary>
    ''' Redraw the Mount from the parameters.
    ''' </summary>
    ''' <param name="W">Width</param>
    ''' <param name="H">Height</param>
    ''' <param name="NLayer">Number of layer</param>
    ''' <param name="DistancesVal">List of Distances</param>
    ''' <param name="p1val">Parameters 1</param>
    ''' <param name="p2val">Parameters 2</param>
    ''' <param name="p3val">Parameters 3</param>
    ''' <param name="Ox">Origin of position X</param>
    ''' <param name="Oy">Origin of position Y</param>
    Public Sub Redraw(ByVal W As Double,
                    ByVal H As Double,
                    ByVal NLayer As Integer,
                    ByVal DistancesVal As List(Of Double),
                    ByVal p1val As Double,
                      ByVal p2val As Double,
                      ByVal p3val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)

        _width = W
        _height = H
        Me.P1 = p1val
        Me.P2 = p2val
        Me.P3 = p3val

        Dim dx As Double = 0

        ' Geometry from an earlier call is dropped. PathGeo gets one PathGeometry per layer,
        ' innermost first, and only the last carries the cut as a second figure. With NLayer
        ' of zero or less nothing is drawn, but Position is still set.
        Me._PathGeo.Clear()

        Dim pf As PathFigure
        For i As Integer = 0 To NLayer - 1

            pf = New PathFigure
            ' Layer i is the W × H rectangle grown by dx on every side: size (W + 2·dx) × (H +
            ' 2·dx), top-left at (Ox − dx, Oy − dx). The last segment returns to the start
            ' point explicitly, since the figure is not marked closed.
            pf.StartPoint = New Point(Ox - dx, Oy - dx)
            pf.Segments.Add(New LineSegment(New Point(Ox - dx, Oy + H + dx), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + W + dx, Oy + H + dx), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + W + dx, Oy - dx), True))
            pf.Segments.Add(New LineSegment(New Point(Ox - dx, Oy - dx), True))

            Dim pg As New PathGeometry
            pg.Figures.Add(pf)

            If i = NLayer - 1 Then

                pf = New PathFigure
                ' The cut is P1 wide, centred on the plate width, and P2 tall. Its lower edge
                ' sits P3 above the top edge of the outermost layer. With W = 100, P1 = 40, dx
                ' = 5, P3 = 10, P2 = 20 and origin (0, 0) it spans x 30 to 70 and y −35 to
                ' −15.
                pf.StartPoint = New Point(Ox + (Me.Width - Me.P1) / 2, Oy - dx - Me.P3 - Me.P2)
                pf.Segments.Add(New LineSegment(New Point(Ox + (Me.Width - Me.P1) / 2, Oy - dx - Me.P3), True))
                pf.Segments.Add(New LineSegment(New Point(Ox + Me.P1 + (Me.Width - Me.P1) / 2, Oy - dx - Me.P3), True))
                pf.Segments.Add(New LineSegment(New Point(Ox + Me.P1 + (Me.Width - Me.P1) / 2, Oy - dx - Me.P3 - Me.P2), True))
                pf.Segments.Add(New LineSegment(New Point(Ox + (Me.Width - Me.P1) / 2, Oy - dx - Me.P3 - Me.P2), True))
                pg.Figures.Add(pf)

            End If

            Me._PathGeo.Add(pg)
            Try
                ' Each distance is added after its layer is drawn, so layer 0 is the bare W ×
                ' H rectangle and layer i grows by the sum of the first i distances. A list
                ' shorter than NLayer − 1, or Nothing, throws here and the exception is
                ' swallowed, so missing entries count as zero.
                If i < NLayer - 1 Then dx += DistancesVal(i)
            Catch ex As Exception
            End Try
        Next
        ' Keeps the caller's list itself, not a copy. Later changes to that list change what
        ' OffsetOriginPosition, OffsetGlobalInternalSize and clone compute. A Nothing list is
        ' stored too, and those three then throw.
        Me._Distances = DistancesVal

        ' After the loop dx is the outermost layer's own offset, so Position is the top-left
        ' of the drawn outer rectangle and the cut. When P1 is at least W + 2·dx, the left
        ' edge moves to the cut's left edge, Ox + (W − P1)/2. With W = 100, dx = 10 and P1 =
        ' 140 that is Ox − 20.
        If Me.Width + dx + dx > Me.P1 Then
            Me._Position = New Point(Ox - dx, Oy - dx - Me.P2 - Me.P3)
        Else
            Me._Position = New Point(Ox - dx - (Me.P1 - (Me.Width + dx + dx)) / 2, Oy - dx - Me.P2 - Me.P3)

        End If

    End Sub

    ''' <summary>
    ''' Return a clone of the Mount Figure
    ''' </summary>
    Public Function clone() As M001
        Dim newM As New M001
        newM.Width = Me.Width
        newM.Height = Me.Height

        newM.Position = Me.Position
        newM.P1 = Me.P1
        newM.P2 = Me.P2
        newM.P3 = Me.P3
        newM.Cuttable = Me.Cuttable
        newM.WithParameters = Me.WithParameters
        newM.LargeVG = Me.LargeVG
        newM.UseSeXSeY = Me.UseSeXSeY

        newM.PathGeo.Clear()
        newM.Distances.Clear()

        For Each d1 As Double In Me.Distances
            newM.Distances.Add(d1)
        Next
        Dim ddx As Double
        For i As Integer = 0 To Math.Min(Me.PathGeo.Count - 1, Me.Distances.Count) - 1
            ddx += Me.Distances(i)
        Next
        ' Adding the summed distances to Position gives back the origin of the last Redraw: on
        ' Y with OffsetOriginPosition.Height, on X with the cut's overhang (P1 − W)/2 when that
        ' is larger, since OffsetOriginPosition.Width sums every distance. With two layers,
        ' Distances {5, 5}, W = 100, P1 = 40, P2 = 20, P3 = 10 and origin (0, 0), Position is
        ' (−5, −35) and the new origin is (−5 + 5, −35 + 5 + 30) = (0, 0). Only the first
        ' NLayer − 1 distances are summed, as in Redraw; the copy gets its own list and
        ' PathGeo.Count layers.
        newM.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, newM.Distances, Me.P1, Me.P2, Me.P3, Me.Position.X + Math.Max(ddx, (Me.P1 - Me.Width) / 2), Me.Position.Y + ddx + OffsetOriginPosition.Height)
        Return newM
    End Function

    ''' <summary>
    ''' Return the origin shift from Redraw Origin 0 to the 0 of the Global Object
    ''' </summary>
    ''' <returns>The 0 Shift of the global Object</returns>
    Public Function OffsetOriginPosition() As Size
        ' Returns the shift from Position to the Redraw origin, leaving out the summed
        ' distances; callers add that sum on both axes, as clone does on Y. Width is half of how
        ' far P1 exceeds W + 2·dx, else 0. Height is P2 + P3, and a negative P2 + P3 makes
        ' Size throw ArgumentException.
        Dim dx As Double
        For Each d1 As Double In Me.Distances
            dx += d1
        Next
        Dim width_x As Double
        If _width + (2 * dx) > Me.P1 Then
            width_x = 0
        Else
            width_x = (Me.P1 - (_width + (2 * dx))) / 2
        End If

        Return New Size(width_x, Me.P2 + Me.P3)
    End Function

    ''' <summary>
    ''' Extra size of the whole plate over W × H: 2·dx on each axis, plus P2 + P3 on the height
    ''' for the cut. With Distances {5, 5}, P2 = 20 and P3 = 10 it is 20 × 50. The width part
    ''' counts only the layers and does not grow when P1 exceeds W + 2·dx. A negative result on
    ''' either axis makes Size throw ArgumentException.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Dim dx As Double
        For Each d1 As Double In Me.Distances
            dx += d1
        Next
        Dim height_y As Double = 2 * dx + Me.P3 + Me.P2
        Return New Size(dx * 2, height_y)
    End Function

#End Region

End Class

''' <summary>
''' Same layout as M001 with an elliptical cut centred in the P1 × P2 box; P1 and P2 are forced
''' positive.
''' </summary>
<Serializable>
Public Class M002 ' Cut

#Region "Parameters"

    Private _P1 As Double
    Private _P2 As Double
    Private _P3 As Double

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

    ' VISUALIZE PARAMETERS
    Private _WithParameters As Boolean  'Show or not Parameters for CUT
    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property

    ' OUTLINE?
    Private _Cuttable As Boolean
    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property

    ' VG xl + sy + dx
    Private _LargeVG As Boolean
    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property

    ' XSE YSE 
    Private _UseSeXSeY As Boolean
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    ''' <summary>
    ''' Creator Empty
    ''' </summary>
    Public Sub New()
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
    End Sub

    ''' <summary>
    ''' Creator of figure
    ''' </summary>
    ''' <param name="W">Width of Mount</param>
    ''' <param name="H">Heigth of Mount</param>
    ''' <param name="NLayer">Number of layer</param>
    ''' <param name="Distances">Distances from the layer</param>
    ''' <param name="pp1">Parameter 1</param>
    ''' <param name="pp2">Parameter 2</param>
    ''' <param name="pp3">Parameter 3</param>
    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal NLayer As Integer,
                   ByVal Distances As List(Of Double),
                   ByVal pp1 As Double,
                   ByVal pp2 As Double,
                   ByVal pp3 As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3)
    End Sub

    ''' <summary>
    ''' Creator of figure
    ''' </summary>
    ''' <param name="W">Width of Mount</param>
    ''' <param name="H">Heigth of Mount</param>
    ''' <param name="NLayer">Number of layer</param>
    ''' <param name="Distances">Distances from the layer</param>
    ''' <param name="pp1">Parameter 1</param>
    ''' <param name="pp2">Parameter 2</param>
    ''' <param name="pp3">Parameter 3</param>
    ''' <param name="Ox">origin X</param>
    ''' <param name="Oy">origin Y</param>
    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal NLayer As Integer,
                   ByVal Distances As List(Of Double),
                   ByVal pp1 As Double,
                   ByVal pp2 As Double,
                   ByVal pp3 As Double,
                   ByVal Ox As Double,
                   ByVal Oy As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, Ox, Oy)
    End Sub

#End Region

#Region "Properties"

    Private _width As Double
    Private _height As Double
    Private _Position As Point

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

#End Region

#Region "Path Geometry"

    Private _PathGeo As New List(Of PathGeometry)
    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property

    Private _Distances As New List(Of Double)
    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property

#End Region

#Region "Functions"


    ''' <summary>
    ''' Redraw the Mount from the parameters.
    ''' </summary>
    ''' <param name="W">Width</param>
    ''' <param name="H">Height</param>
    ''' <param name="NLayer">Number of layer</param>
    ''' <param name="DistancesVal">List of Distances</param>
    ''' <param name="p1val">Parameters 1</param>
    ''' <param name="p2val">Parameters 2</param>
    ''' <param name="p3val">Parameters 3</param>
    ''' <param name="Ox">Origin of position X</param>
    ''' <param name="Oy">Origin of position Y</param>
    Public Sub Redraw(ByVal W As Double,
                    ByVal H As Double,
                    ByVal NLayer As Integer,
                    ByVal DistancesVal As List(Of Double),
                    ByVal p1val As Double,
                      ByVal p2val As Double,
                      ByVal p3val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)

        _width = W
        _height = H
        Me.P1 = p1val
        Me.P2 = p2val
        Me.P3 = p3val
        ' Zero or negative P1 and P2 become 1 and are stored that way, so the properties,
        ' Position and clone see 1, not the value passed. P3 is kept as given and may be
        ' negative.
        If P1 <= 0 Then P1 = 1
        If P2 <= 0 Then P2 = 1

        Dim dx As Double = 0

        Dim puntiEllisse As New List(Of Point)

        Me._PathGeo.Clear()

        Dim pf As PathFigure
        For i As Integer = 0 To NLayer - 1

            pf = New PathFigure
            pf.StartPoint = New Point(Ox - dx, Oy - dx)
            pf.Segments.Add(New LineSegment(New Point(Ox - dx, Oy + H + dx), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + W + dx, Oy + H + dx), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + W + dx, Oy - dx), True))
            pf.Segments.Add(New LineSegment(New Point(Ox - dx, Oy - dx), True))

            Dim pg As New PathGeometry
            pg.Figures.Add(pf)

            If i = NLayer - 1 Then
                puntiEllisse.Clear()
                puntiEllisse = _0_WPFLibrary.Varie.EllipsPoint(Me.P1, Me.P2, 360)

                ' Centre is in the middle of W and P3 + P2/2 above the top edge of the
                ' outermost layer. With W = 100, dx = 5, P3 = 10 and P2 = 20 it is (50, −25)
                ' before the origin is added.
                Dim x0 As Double = W / 2
                Dim y0 As Double = -Me.P3 - Me.P2 / 2 - dx

                pf = New PathFigure
                ' Each returned point is shifted by (x0 + Ox, y0 + Oy). Index 0 is read, so an
                ' empty list throws here.
                pf.StartPoint = New Point(x0 + Ox + puntiEllisse(0).X, y0 + Oy + puntiEllisse(0).Y)
                For j As Integer = 1 To puntiEllisse.Count - 1
                    pf.Segments.Add(New LineSegment(New Point(x0 + Ox + puntiEllisse(j).X, y0 + Oy + puntiEllisse(j).Y), True))
                Next
                ' Returns to the first point to close the outline.
                pf.Segments.Add(New LineSegment(New Point(x0 + Ox + puntiEllisse(0).X, y0 + Oy + puntiEllisse(0).Y), True))
                pg.Figures.Add(pf)
            End If

            Me._PathGeo.Add(pg)
            Try
                ' Missing or Nothing entries are swallowed and count as zero, as in M001.
                If i < NLayer - 1 Then dx += DistancesVal(i)
            Catch ex As Exception
            End Try

        Next
        Me._Distances = DistancesVal

        ' Same rule as M001, using P1 and P2 after they were forced positive.
        If Me.Width + dx + dx > Me.P1 Then
            Me._Position = New Point(Ox - dx, Oy - dx - Me.P2 - Me.P3)
        Else
            Me._Position = New Point(Ox - dx - (Me.P1 - (Me.Width + dx + dx)) / 2, Oy - dx - Me.P2 - Me.P3)
        End If

    End Sub


    ''' <summary>
    ''' Return a clone of the Mount Figure
    ''' </summary>
    Public Function clone() As M002
        Dim newM As New M002
        newM.Width = Me.Width
        newM.Height = Me.Height

        newM.Position = Me.Position
        newM.P1 = Me.P1
        newM.P2 = Me.P2
        newM.P3 = Me.P3
        newM.Cuttable = Me.Cuttable
        newM.WithParameters = Me.WithParameters
        newM.LargeVG = Me.LargeVG
        newM.UseSeXSeY = Me.UseSeXSeY

        newM.PathGeo.Clear()
        newM.Distances.Clear()

        For Each d1 As Double In Me.Distances
            newM.Distances.Add(d1)
        Next
        Dim ddx As Double
        For i As Integer = 0 To Math.Min(Me.PathGeo.Count - 1, Me.Distances.Count) - 1
            ddx += Me.Distances(i)
        Next
        newM.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, newM.Distances, Me.P1, Me.P2, Me.P3, Me.Position.X + Math.Max(ddx, (Me.P1 - Me.Width) / 2), Me.Position.Y + ddx + OffsetOriginPosition.Height)
        Return newM
    End Function

    ''' <summary>
    ''' Return the origin shift from Redraw Origin 0 to the 0 of the Global Object
    ''' </summary>
    ''' <returns>The 0 Shift of the global Object</returns>
    Public Function OffsetOriginPosition() As Size
        Dim dx As Double
        For Each d1 As Double In Me.Distances
            dx += d1
        Next
        Dim width_x As Double
        If _width + (2 * dx) > Me.P1 Then
            width_x = 0
        Else
            width_x = (Me.P1 - (_width + (2 * dx))) / 2
        End If

        Return New Size(width_x, Me.P2 + Me.P3)
    End Function

    Public Function OffsetGlobalInternalSize() As Size
        Dim dx As Double
        For Each d1 As Double In Me.Distances
            dx += d1
        Next
        Dim height_y As Double = 2 * dx + Me.P3 + Me.P2
        Return New Size(dx * 2, height_y)
    End Function

#End Region

End Class

''' <summary>
''' Same layout as M001 with a slot cut: two rounded ends P2 across joined by straight sides,
''' spread over P1.
''' </summary>
<Serializable>
Public Class M003 ' Cut

#Region "Parameters"

    Private _P1 As Double
    Private _P2 As Double
    Private _P3 As Double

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

    ' VISUALIZE PARAMETERS
    Private _WithParameters As Boolean  'Show or not Parameters for CUT
    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property

    ' OUTLINE?
    Private _Cuttable As Boolean
    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property

    ' VG xl + sy + dx
    Private _LargeVG As Boolean
    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property

    ' XSE YSE 
    Private _UseSeXSeY As Boolean
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    ''' <summary>
    ''' Creator Empty
    ''' </summary>
    Public Sub New()
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
    End Sub

    ''' <summary>
    ''' Creator of figure
    ''' </summary>
    ''' <param name="W">Width of Mount</param>
    ''' <param name="H">Heigth of Mount</param>
    ''' <param name="NLayer">Number of layer</param>
    ''' <param name="Distances">Distances from the layer</param>
    ''' <param name="pp1">Parameter 1</param>
    ''' <param name="pp2">Parameter 2</param>
    ''' <param name="pp3">Parameter 3</param>
    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal NLayer As Integer,
                   ByVal Distances As List(Of Double),
                   ByVal pp1 As Double,
                   ByVal pp2 As Double,
                   ByVal pp3 As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3)
    End Sub

    ''' <summary>
    ''' Creator of figure
    ''' </summary>
    ''' <param name="W">Width of Mount</param>
    ''' <param name="H">Heigth of Mount</param>
    ''' <param name="NLayer">Number of layer</param>
    ''' <param name="Distances">Distances from the layer</param>
    ''' <param name="pp1">Parameter 1</param>
    ''' <param name="pp2">Parameter 2</param>
    ''' <param name="pp3">Parameter 3</param>
    ''' <param name="Ox">origin X</param>
    ''' <param name="Oy">origin Y</param>
    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal NLayer As Integer,
                   ByVal Distances As List(Of Double),
                   ByVal pp1 As Double,
                   ByVal pp2 As Double,
                   ByVal pp3 As Double,
                   ByVal Ox As Double,
                   ByVal Oy As Double)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = True
        _width = W
        _height = H
        Me.Redraw(W, H, NLayer, Distances, pp1, pp2, pp3, Ox, Oy)
    End Sub

#End Region

#Region "Properties"

    Private _width As Double
    Private _height As Double
    Private _Position As Point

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

#End Region

#Region "Path Geometry"

    Private _PathGeo As New List(Of PathGeometry)
    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property

    Private _Distances As New List(Of Double)
    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property

#End Region

#Region "Functions"


    ''' <summary>
    ''' Redraw the Mount from the parameters.
    ''' </summary>
    ''' <param name="W">Width</param>
    ''' <param name="H">Height</param>
    ''' <param name="NLayer">Number of layer</param>
    ''' <param name="DistancesVal">List of Distances</param>
    ''' <param name="p1val">Parameters 1</param>
    ''' <param name="p2val">Parameters 2</param>
    ''' <param name="p3val">Parameters 3</param>
    ''' <param name="Ox">Origin of position X</param>
    ''' <param name="Oy">Origin of position Y</param>
    Public Sub Redraw(ByVal W As Double,
                    ByVal H As Double,
                    ByVal NLayer As Integer,
                    ByVal DistancesVal As List(Of Double),
                    ByVal p1val As Double,
                      ByVal p2val As Double,
                      ByVal p3val As Double, Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)

        _width = W
        _height = H
        Me.P1 = p1val
        Me.P2 = p2val
        Me.P3 = p3val
        ' Same rule as M002: P1 and P2 of zero or less become 1 before drawing, and P3 is kept
        ' as given.
        If P1 <= 0 Then P1 = 1
        If P2 <= 0 Then P2 = 1

        Dim dx As Double = 0

        Dim centro As Point
        Dim xc As Double
        Dim yc As Double
        ' 100 steps of 1.8 make 180. Each rounded end gets 100 points over 178.2, and the last
        ' 1.8 is bridged by the straight line to the other end, which forms a straight side.
        Dim DT As Double = 1.8

        Me._PathGeo.Clear()


        Dim pf As PathFigure
        For i As Integer = 0 To NLayer - 1

            pf = New PathFigure
            pf.StartPoint = New Point(Ox - dx, Oy - dx)
            pf.Segments.Add(New LineSegment(New Point(Ox - dx, Oy + H + dx), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + W + dx, Oy + H + dx), True))
            pf.Segments.Add(New LineSegment(New Point(Ox + W + dx, Oy - dx), True))
            pf.Segments.Add(New LineSegment(New Point(Ox - dx, Oy - dx), True))

            Dim pg As New PathGeometry
            pg.Figures.Add(pf)

            If i = NLayer - 1 Then
                pf = New PathFigure
                ' Right end centre sits P2/2 inside the cut's right edge, (W + P1)/2, and P3 +
                ' P2/2 above the outermost layer. The left centre below mirrors it, so the
                ' centres are P1 − P2 apart. With W = 100, P1 = 60 and P2 = 20 they are at x
                ' 30 and 70; with P1 below P2 they swap sides.
                centro = New Point(Ox + Me.P1 + (W - Me.P1) / 2 - Me.P2 / 2, Oy - dx - Me.P3 - Me.P2 / 2)
                xc = Me.P2 / 2 : yc = 90
                pf.StartPoint = Varie.getPointAtAngle(centro, xc, yc)
                ' Start point plus 99 segments give 100 points, angles 90 down to −88.2.
                For j As Integer = 1 To 99
                    pf.Segments.Add(New LineSegment(Varie.getPointAtAngle(centro, xc, yc - DT * j), True))
                Next
                centro = New Point(Ox + (W - Me.P1) / 2 + Me.P2 / 2, Oy - dx - Me.P3 - Me.P2 / 2)
                yc = 270
                ' Starts at j = 0 because this end has no start point yet; angles run 270 down
                ' to 91.8.
                For j As Integer = 0 To 99
                    pf.Segments.Add(New LineSegment(Varie.getPointAtAngle(centro, xc, yc - DT * j), True))
                Next
                ' The straight line from the left end's last point back to the start closes
                ' the slot.
                pf.Segments.Add(New LineSegment(pf.StartPoint, True))
                pg.Figures.Add(pf)

            End If

            Me._PathGeo.Add(pg)
            Try
                ' Missing or Nothing entries are swallowed and count as zero, as in M001.
                If i < NLayer - 1 Then dx += DistancesVal(i)
            Catch ex As Exception
            End Try

        Next
        Me._Distances = DistancesVal

        If Me.Width + dx + dx > Me.P1 Then
            Me._Position = New Point(Ox - dx, Oy - dx - Me.P2 - Me.P3)
        Else
            Me._Position = New Point(Ox - dx - (Me.P1 - (Me.Width + dx + dx)) / 2, Oy - dx - Me.P2 - Me.P3)
        End If

    End Sub

    ''' <summary>
    ''' Return a clone of the Mount Figure
    ''' </summary>
    Public Function clone() As M003
        Dim newM As New M003
        newM.Width = Me.Width
        newM.Height = Me.Height

        newM.Position = Me.Position
        newM.P1 = Me.P1
        newM.P2 = Me.P2
        newM.P3 = Me.P3
        newM.Cuttable = Me.Cuttable
        newM.WithParameters = Me.WithParameters
        newM.LargeVG = Me.LargeVG
        newM.UseSeXSeY = Me.UseSeXSeY

        newM.PathGeo.Clear()
        newM.Distances.Clear()

        For Each d1 As Double In Me.Distances
            newM.Distances.Add(d1)
        Next
        Dim ddx As Double
        For i As Integer = 0 To Math.Min(Me.PathGeo.Count - 1, Me.Distances.Count) - 1
            ddx += Me.Distances(i)
        Next
        newM.Redraw(Me.Width, Me.Height, Me.PathGeo.Count, newM.Distances, Me.P1, Me.P2, Me.P3, Me.Position.X + Math.Max(ddx, (Me.P1 - Me.Width) / 2), Me.Position.Y + ddx + OffsetOriginPosition.Height)
        Return newM
    End Function

    ''' <summary>
    ''' Return the origin shift from Redraw Origin 0 to the 0 of the Global Object
    ''' </summary>
    ''' <returns>The 0 Shift of the global Object</returns>
    Public Function OffsetOriginPosition() As Size
        Dim dx As Double
        For Each d1 As Double In Me.Distances
            dx += d1
        Next
        Dim width_x As Double
        If _width + (2 * dx) > Me.P1 Then
            width_x = 0
        Else
            width_x = (Me.P1 - (_width + (2 * dx))) / 2
        End If

        Return New Size(width_x, Me.P2 + Me.P3)
    End Function

    Public Function OffsetGlobalInternalSize() As Size
        Dim dx As Double
        For Each d1 As Double In Me.Distances
            dx += d1
        Next
        Dim height_y As Double = 2 * dx + Me.P3 + Me.P2
        Return New Size(dx * 2, height_y)
    End Function

#End Region

End Class
