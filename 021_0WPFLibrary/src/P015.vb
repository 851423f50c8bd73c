Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Profile made of NLayer nested outlines, each grown outward by the cumulative layer distance,
''' with an optional corner taken from C4.
''' </summary>
<Serializable()>
Public Class P015
    Private _width As Double
    Private _height As Double
    Private _Position As Point
    Private _PathGeo As New List(Of PathGeometry)
    Private _Distances As New List(Of Double)

    Public Property C1 As C999
    Public Property C2 As C999
    Public Property C3 As C999
    Public Property C4 As C999
    Public Property WithParameters As Boolean
    Public Property Cuttable As Boolean
    Public Property LargeVG As Boolean
    Public Property UseSeXSeY As Boolean
    Public Sub New()
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = False
    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal co4 As C999)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = False
        _width = W
        _height = H

        If co4 IsNot Nothing Then
            C4 = co4.Clone
        End If

        Redraw(W, H, NLayer, Distances)
    End Sub
    Public Sub New(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal Distances As List(Of Double), ByVal Ox As Double, ByVal Oy As Double, ByVal co4 As C999)
        WithParameters = True
        Cuttable = True
        LargeVG = False
        UseSeXSeY = False
        _width = W
        _height = H

        If co4 IsNot Nothing Then
            C4 = co4.Clone
        End If

        Redraw(W, H, NLayer, Distances, Ox, Oy)
    End Sub
    Public Property Width As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            _width = value
        End Set
    End Property
    Public Property Height As Double
        Get
            Return _height
        End Get
        Set(ByVal value As Double)
            _height = value
        End Set
    End Property
    Public Property Position As Point
        Get
            Return _Position
        End Get
        Set(ByVal value As System.Windows.Point)
            _Position = value
        End Set
    End Property
    Public Property PathGeo As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property
    Public Property Distances As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds every layer from scratch, clearing PathGeo first. With NLayer = 0 PathGeo stays
    ''' empty and Position is unchanged, and the Offset methods then fail on PathGeo(0).
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, ByVal NLayer As Integer, ByVal DistancesVal As List(Of Double), Optional ByVal Ox As Double = 0, Optional ByVal Oy As Double = 0)
        CreaPathSettings()
        ' ps supplies the number format used to round the layer offsets below.
        Dim ps As New PartialSetting(pathsettings + "\settings\settings.xml")

        _width = W
        _height = H

        Dim diff As Double = 0
        Dim geom2 As PathGeometry
        Dim SizeSporso As New Size(0, 0)


        PathGeo.Clear()

        ' Layer i is grown on every side by diff, the sum of DistancesVal(0) to (i - 1), as in C000,
        ' so before any corner its box is (W + 2*diff) by (H + 2*diff). For W = 100, H = 50 and
        ' distances {5, 5, 5}, the layers are 100x50, 110x60 and 120x70, and the last distance never
        ' shapes a layer.
        For i As Integer = 0 To NLayer - 1

            If C4 IsNot Nothing Then
                C4.Layers = NLayer
                C4.Distances = DistancesVal
                ' C4 is given the layer count and distances before GetGeometries, and the corner
                ' with the same layer index i is taken.
                geom2 = C4.GetGeometries("TL")(i)
                SizeSporso = C4.Sporgenza
            End If

            ' Any non-zero corner projection switches UseSeXSeY on. Without C4 it stays off.
            If SizeSporso.Width <> 0 Or SizeSporso.Height <> 0 Then UseSeXSeY = True Else UseSeXSeY = False

            Dim pf As New PathFigure
            pf.StartPoint = New Point(0, 0)
            Dim OldYa As Double = 0
            Dim OldXa As Double = 0
            Dim Bhr As Double

            pf.Segments.Add(New LineSegment(New Point(0, -H - 2 * diff), True))
            pf.Segments.Add(New LineSegment(New Point(-W - 2 * diff, -H - 2 * diff), True))

            If C4 IsNot Nothing Then
                ' The vertical side is shortened by the corner's height net of its projection and
                ' lengthened by C4's start-point offset, so the corner segments can follow on from
                ' it.
                Bhr = (H + (2 * diff)) - (geom2.Bounds.Height - SizeSporso.Height) + C4.OffsetBoundsStartPoint.Height
                OldYa = CType(pf.Segments(pf.Segments.Count - 1), LineSegment).Point.Y
                OldXa = CType(pf.Segments(pf.Segments.Count - 1), LineSegment).Point.X
                pf.Segments.Add(New LineSegment(New Point(OldXa, OldYa + Bhr), True))
                OldYa = CType(pf.Segments(pf.Segments.Count - 1), LineSegment).Point.Y
                OldXa = CType(pf.Segments(pf.Segments.Count - 1), LineSegment).Point.X
                Dim OldPoint As New Point(geom2.Figures(0).StartPoint.X, geom2.Figures(0).StartPoint.Y)
                ' Each corner segment is shifted so the corner's start point lands on the current
                ' end of the outline. The corner figure must hold only LineSegments, or this loop
                ' throws.
                For Each seg As LineSegment In geom2.Figures(0).Segments
                    Dim NewSeg As LineSegment
                    NewSeg = seg.Clone
                    NewSeg.Point = Point.Add(NewSeg.Point, New Point((OldXa - OldPoint.X), (OldYa - OldPoint.Y)))
                    pf.Segments.Add(NewSeg)
                Next

            Else
                Bhr = (H + (2 * diff))
                OldYa = CType(pf.Segments(pf.Segments.Count - 1), LineSegment).Point.Y
                OldXa = CType(pf.Segments(pf.Segments.Count - 1), LineSegment).Point.X
                pf.Segments.Add(New LineSegment(New Point(OldXa, OldYa + Bhr), True))
            End If

            pf.Segments.Add(New LineSegment(New Point(pf.StartPoint.X, pf.StartPoint.Y), True))

            ' A missing or short distance list is tolerated. diff then stops growing and later
            ' layers repeat the last offset.
            Try
                diff += DistancesVal(i)
            Catch ex As Exception

            End Try

            Dim geomF As New PathGeometry
            geomF.Figures.Add(pf)
            PathGeo.Add(geomF)
        Next

        ' Each layer is centred on layer 0's bounds: offset = Ox + (layer 0 width - layer width) /
        ' 2, for example Ox - 10 for 100 against 120. Format rounds with the settings format, and
        ' the text is converted back to Double.
        For i As Integer = NLayer - 1 To 0 Step -1
            Dim offsetX As Double = Format(Ox + ((PathGeo(0).Bounds.Width - PathGeo(i).Bounds.Width) / 2), ps.FormatString)
            Dim offsetY As Double = Format(Oy + ((PathGeo(0).Bounds.Height - PathGeo(i).Bounds.Height) / 2), ps.FormatString)
            PathGeo(i) = TrasformGeo.MoveToXY(PathGeo(i), offsetX, offsetY)

            ' Position records the outermost layer's offset.
            If i = NLayer - 1 Then _Position = New Point(offsetX, offsetY)
        Next

        _Distances = DistancesVal
    End Sub
    ''' <summary>
    ''' Rebuilds the geometry through Redraw from the stored size and distances instead of copying
    ''' PathGeo. The new origin is Position shifted by the distances the drawn layers used (all but
    ''' the last).
    ''' </summary>
    Public Function clone() As P015
        Dim Z As New P015
        If C4 IsNot Nothing Then Z.C4 = C4.Clone

        Z.WithParameters = WithParameters
        Z.Width = Width
        Z.Height = Height
        Z.Position = Position
        Z.PathGeo.Clear()
        Z.Distances.Clear()

        For Each va As Double In Distances
            Z.Distances.Add(va)
        Next

        Dim SumX As Double
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Distances.Count) - 1
            SumX += Distances(i)
        Next


        Z.Redraw(Width, Height, PathGeo.Count, Z.Distances, Position.X + SumX, Position.Y + SumX)

        Return Z
    End Function
    ''' <summary>
    ''' Outer box minus innermost box, plus the corner projection, rounded to three decimals. For
    ''' example, outer 120x70, inner 100x50 and projection 4x6 give 24x26. Abs and Max with zero
    ''' keep both values non-negative, which Size requires.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As Size
        Dim SizeC1 As New Size(0, 0)
        Dim SizeC2 As New Size(0, 0)
        Dim SizeC3 As New Size(0, 0)
        Dim SizeC4 As New Size(0, 0)

        If C4 IsNot Nothing Then SizeC4 = C4.Sporgenza

        Dim A = Math.Max(SizeC1.Height, SizeC4.Height) + Math.Max(SizeC2.Height, SizeC3.Height)
        Dim B = Math.Max(SizeC2.Width, SizeC4.Width) + Math.Max(SizeC1.Width, SizeC3.Width)

        Return New Size(Format(Math.Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width) + B, "0.000"), Format(Math.Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height) + A, "0.000"))
    End Function
    ''' <summary>
    ''' Size rejects negative values, so C4's projection must be non-negative here.
    ''' </summary>
    Public Function OffsetOriginPosition() As Size
        If C4 Is Nothing Then Return New Size(0, 0)

        Return New Size(Format(C4.Sporgenza.Width, "0.000"), Format(C4.Sporgenza.Height, "0.000"))
    End Function

End Class
