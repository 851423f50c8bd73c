' Prepares closed polylines (WPF PathFigures made only of LineSegments) for cutting and walks the
' cutting order of passes and apertures. Figures are edited in place: their winding is set from
' the sign of a shoelace-style sum, their start point is moved to a chosen vertex, or they are
' rebuilt as their bounding rectangle. Most edits build a reordered copy or point list first, then
' clear and refill the figure's Segments. ControlloLavorazioneAP visits the left station's passes
' and, on two-station or virtual two-station setups, the right station's, writing each visited
' item into the class's ...ToCut members. The final helpers turn point pairs into directions in
' degrees and classify the corner between two directions.
#Region "Imports"

Imports System.Windows
Imports VStudio2.WindowsControls

Imports VStudioClass.EnumClass
Imports VStudioClass.Utility
Imports VStudioClass.copyClass
Imports dorvoNix.MMData


#End Region

Partial Public Class Lavorazione

#Region "Direzione Figure"

    ''' <summary>
    ''' Reverses opf in place when the sign test below marks it as clockwise, so it leaves with a
    ''' non-negative sum. Every segment must be a LineSegment, or the CType casts throw
    ''' InvalidCastException. There must be at least one segment, or Segments(0) fails.
    ''' </summary>
    Public Sub ConvertiRotazionePositiva(ByRef opf As Windows.Media.PathFigure)

        'Windows.Media.PathFigure "true" if clockwise "false" if anticlockwise

        Dim pg As New Windows.Media.PathGeometry
        ' opf is cloned into pg, so the scaled figure used for the test is a separate object from
        ' the one that may be rewritten below.
        pg.Figures.Add(opf.Clone)
        Dim st As New Windows.Media.ScaleTransform(100, 100)
        ' Coordinates are scaled by 100 because each partial sum is rounded to a whole number when
        ' stored in the Int64 dt. This keeps about two decimal places of the original coordinates
        ' in the test.
        Dim pfig As Windows.Media.PathFigure = _0_WPFLibrary.TrasformGeo.TrasformPathGeometry(pg, st).Figures(0)

        Dim bClock As Boolean = False
        Dim dt As Int64 = 0

        ' Each term is (x2 - x1) * (y2 + y1) for one edge. The first edge runs from StartPoint to
        ' the first segment's end, and the loop adds edges between consecutive segment ends. No
        ' term goes from the last point back to StartPoint, so the closing edge counts only when
        ' the figure repeats its start as its last point.
        dt = (CType(pfig.Segments(0), Windows.Media.LineSegment).Point.X - pfig.StartPoint.X) * (CType(pfig.Segments(0), Windows.Media.LineSegment).Point.Y + pfig.StartPoint.Y)

        For i = 1 To pfig.Segments.Count - 1
            dt += (CType(pfig.Segments(i), Windows.Media.LineSegment).Point.X - CType(pfig.Segments(i - 1), Windows.Media.LineSegment).Point.X) * (CType(pfig.Segments(i), Windows.Media.LineSegment).Point.Y + CType(pfig.Segments(i - 1), Windows.Media.LineSegment).Point.Y)
        Next

        ' A sum of zero or more keeps the current order. Only a negative sum triggers the
        ' reversal.
        If dt >= 0 Then
            bClock = False
        Else
            bClock = True
        End If

        ' A figure that LavorazioneShared.FiguraNonChiusa reports as open is never reversed,
        ' whatever the sign.
        If LavorazioneShared.FiguraNonChiusa(opf) Then
            bClock = False
        End If

        If bClock Then
            Dim lp As New List(Of Windows.Point)
            ' Example: start A with segments B,C,D,A. The loop collects D,C,B, then A is appended
            ' and the new start is the last segment's point A, giving A→D→C→B→A. Every rebuilt
            ' segment is stroked.
            For i As Integer = opf.Segments.Count - 2 To 0 Step -1
                lp.Add(New Windows.Point(CType(opf.Segments(i), Windows.Media.LineSegment).Point.X, CType(opf.Segments(i), Windows.Media.LineSegment).Point.Y))
            Next
            lp.Add(New Windows.Point(opf.StartPoint.X, opf.StartPoint.Y))
            opf.StartPoint = New Windows.Point(CType(opf.Segments(opf.Segments.Count - 1), Windows.Media.LineSegment).Point.X, CType(opf.Segments(opf.Segments.Count - 1), Windows.Media.LineSegment).Point.Y)
            opf.Segments.Clear()
            For Each pnts As Windows.Point In lp
                opf.Segments.Add(New Windows.Media.LineSegment(pnts, True))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Mirror of ConvertiRotazionePositiva: it reverses when the sum is zero or more, so a figure
    ''' whose sum is exactly 0 is reversed too. The scaling, open-figure check and reversal steps
    ''' are the same.
    ''' </summary>
    Public Sub ConvertiRotazioneNegativa(ByRef opf As Windows.Media.PathFigure)
        Dim pg As New Windows.Media.PathGeometry
        pg.Figures.Add(opf.Clone)
        Dim st As New Windows.Media.ScaleTransform(100, 100)
        Dim pfig As Windows.Media.PathFigure = _0_WPFLibrary.TrasformGeo.TrasformPathGeometry(pg, st).Figures(0)

        Dim bClock As Boolean = False
        Dim dt As Int64 = 0

        dt = (CType(pfig.Segments(0), Windows.Media.LineSegment).Point.X - pfig.StartPoint.X) * (CType(pfig.Segments(0), Windows.Media.LineSegment).Point.Y + pfig.StartPoint.Y)

        For i = 1 To pfig.Segments.Count - 1
            dt += (CType(pfig.Segments(i), Windows.Media.LineSegment).Point.X - CType(pfig.Segments(i - 1), Windows.Media.LineSegment).Point.X) * (CType(pfig.Segments(i), Windows.Media.LineSegment).Point.Y + CType(pfig.Segments(i - 1), Windows.Media.LineSegment).Point.Y)
        Next

        If dt >= 0 Then
            bClock = True
        Else
            bClock = False
        End If

        If LavorazioneShared.FiguraNonChiusa(opf) Then
            bClock = False
        End If

        If bClock Then
            Dim lp As New List(Of Windows.Point)
            For i As Integer = opf.Segments.Count - 2 To 0 Step -1
                lp.Add(New Windows.Point(CType(opf.Segments(i), Windows.Media.LineSegment).Point.X, CType(opf.Segments(i), Windows.Media.LineSegment).Point.Y))
            Next
            lp.Add(New Windows.Point(opf.StartPoint.X, opf.StartPoint.Y))
            opf.StartPoint = New Windows.Point(CType(opf.Segments(opf.Segments.Count - 1), Windows.Media.LineSegment).Point.X, CType(opf.Segments(opf.Segments.Count - 1), Windows.Media.LineSegment).Point.Y)
            opf.Segments.Clear()
            For Each pnts As Windows.Point In lp
                opf.Segments.Add(New Windows.Media.LineSegment(pnts, True))
            Next
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Walks the cutting order without returning anything. The outer loop goes through nesting
    ''' codes from MaxNesting down to 0, then through layers, then through passes carrying that
    ''' nesting code, then through the ordered apertures and their figures. Each step assigns
    ''' PassToCut, AperturaToCut, FiguraToCut and the layer and nesting members, so they always name
    ''' the item being visited.
    ''' </summary>
    Public Sub ControlloLavorazioneAP()

        Dim lflsg As Integer

        Dim LayInc As Integer = -1 'sTACK DOWN
        Dim LayStart As Integer = LavorazioneShared.ListaLayerDaLavorare.Count - 1
        Dim LayStop As Integer = 0

        Dim List As List(Of Apertura)

        LavorazioneShared.TipoTaglioToCut = TypeOfCut.NONE 'entrambe
        ' Refills ListaLayerDaLavorare for the left station. The LayStart computed before this
        ' call is superseded inside the nesting loop.
        LavorazioneShared.RiempiListaLayerDaLavorare(Stazioni.Sinistra)

        LavorazioneShared.ListaPassDaLavorare.Clear()
        For Each pass1 As WPassepartout In LavorazioneShared.ListaPassLeft
            LavorazioneShared.ListaPassDaLavorare.Add(pass1)
        Next

        For koko As Integer = LavorazioneShared.MaxNesting To 0 Step -1

            ' The default order is top-down, from the last layer index to 0, and _BottomUp flips
            ' it. With an empty layer list both orders give a range the For loop never enters.
            LayInc = -1 'sTACK DOWN
            LayStart = LavorazioneShared.ListaLayerDaLavorare.Count - 1
            LayStop = 0
            If _BottomUp = True Then
                LayStart = 0
                LayStop = LavorazioneShared.ListaLayerDaLavorare.Count - 1
                LayInc = +1
            End If

            CodNestingToCut = koko
            ' LayerToCut keeps MaxCuttingLayer only when the layer loop does not run; otherwise
            ' each layer overwrites it.
            LavorazioneShared.LayerToCut = LavorazioneShared.MaxCuttingLayer

            For laylay As Integer = LayStart To LayStop Step LayInc
                lflsg = LavorazioneShared.ListaLayerDaLavorare(laylay)
                LavorazioneShared.LayerToCut = lflsg
                For pass As Integer = 0 To LavorazioneShared.ListaPassDaLavorare.Count - 1
                    ' PassToCut is assigned for every pass, including those the nesting filter on
                    ' the next line skips.
                    Me.PassToCut = LavorazioneShared.ListaPassDaLavorare(pass)
                    If LavorazioneShared.ListaPassDaLavorare(pass).CodNesting = koko Then

                        List = New List(Of Apertura)
                        Me.ToolToCut = "TUTTI"
                        ' The tool and cut index are reset for each matching pass before its
                        ' apertures are ordered.
                        Me.CutIdxToCut = -1
                        'list sort

                        List = OrdinaApertureDaTagliare(LavorazioneShared.ListaPassDaLavorare(pass), lflsg, False, Stazioni.SINISTRA)

                        For cut As Integer = 0 To List.Count - 1
                            Me.AperturaToCut = List(cut)
                            ' Each aperture's GeoDraw.Geometry must be a PathGeometry for this
                            ' cast. Its figures are visited in collection order.
                            For Each thisfig As Windows.Media.PathFigure In CType(Me.AperturaToCut.GeoDraw.Geometry, Windows.Media.PathGeometry).Figures
                                Me.FiguraToCut = thisfig
                            Next
                        Next
                    End If

                Next
            Next
        Next

        ' The right station runs only for a real two-station machine or when Virtual2Stations is
        ' set. It repeats the same walk with ListaPassRight and the right station's layer list.
        If LavorazioneShared.Machine.Stations = 2 Or LavorazioneShared.VSettings.Virtual2Stations Then

            LavorazioneShared.RiempiListaLayerDaLavorare(Stazioni.Destra)

            LavorazioneShared.ListaPassDaLavorare.Clear()
            For Each pass As WPassepartout In LavorazioneShared.ListaPassRight
                LavorazioneShared.ListaPassDaLavorare.Add(pass)
            Next

            For koko2 As Integer = LavorazioneShared.MaxNesting To 0 Step -1
                LayInc = -1 'sTACK DOWN
                LayStart = LavorazioneShared.ListaLayerDaLavorare.Count - 1
                LayStop = 0
                If _BottomUp = True Then
                    LayStart = 0
                    LayStop = LavorazioneShared.ListaLayerDaLavorare.Count - 1
                    LayInc = +1
                End If

                ' The same nesting, layer and pass order as the left-station block, applied to the
                ' right-station lists filled above.
                CodNestingToCut = koko2
                LavorazioneShared.LayerToCut = LavorazioneShared.MaxCuttingLayer
                For laylay As Integer = LayStart To LayStop Step LayInc
                    lflsg = LavorazioneShared.ListaLayerDaLavorare(laylay)
                    LavorazioneShared.LayerToCut = lflsg

                    For pass As Integer = 0 To LavorazioneShared.ListaPassDaLavorare.Count - 1
                        Me.PassToCut = LavorazioneShared.ListaPassDaLavorare(pass)
                        If LavorazioneShared.ListaPassDaLavorare(pass).CodNesting = koko2 Then
                            List = New List(Of Apertura)
                            Me.ToolToCut = "TUTTI"
                            Me.CutIdxToCut = -1
                            'list sort

                            List = OrdinaApertureDaTagliare(LavorazioneShared.ListaPassDaLavorare(pass), lflsg, False, Stazioni.SINISTRA)

                            For cut As Integer = 0 To List.Count - 1
                                Me.AperturaToCut = List(cut)
                                For Each figure As Windows.Media.PathFigure In CType(Me.AperturaToCut.GeoDraw.Geometry, Windows.Media.PathGeometry).Figures
                                    Me.FiguraToCut = figure
                                Next
                            Next
                        End If
                    Next
                Next
            Next
        End If

    End Sub

    '"private"  utilites ================================================

    Private Function FindDistanceToSegment(ByVal pt As Windows.Point, ByVal p1 As Windows.Point, ByVal p2 As Windows.Point, ByRef closest As Windows.Point, Optional ByVal OffsetX As Double = 0, Optional ByVal OffsetY As Double = 0) As Double

        ' Returns the distance from pt to the segment p1–p2 and passes back the nearest point in
        ' closest. The offset is applied before measuring: X is shifted by +OffsetX but Y by
        ' −OffsetY. Intermediate values are held as Single, so results carry single precision.
        pt = New Windows.Point(pt.X + OffsetX, pt.Y - OffsetY)

        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y

        ' A zero-length segment has no direction to project on, so the distance to p1 is returned.
        If (dx = 0) AndAlso (dy = 0) Then
            closest = p1

            dx = pt.X - p1.X
            dy = pt.Y - p1.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End If

        ' t is the projection of pt onto the line, as a fraction of the segment. Example:
        ' p1=(0,0), p2=(10,0), pt=(5,3) gives t=50/100=0.5, closest=(5,0), distance 3.
        Dim t As Single = ((pt.X - p1.X) * dx + (pt.Y - p1.Y) * dy) / (dx * dx + dy * dy)

        ' Clamping t to [0,1] snaps to an endpoint. Example: pt=(-4,3) gives t=-0.4, so closest=p1
        ' and the distance is 5.
        If t < 0 Then
            closest = New Windows.Point(p1.X, p1.Y)
            dx = pt.X - p1.X
            dy = pt.Y - p1.Y
        ElseIf t > 1 Then
            closest = New Windows.Point(p2.X, p2.Y)
            dx = pt.X - p2.X
            dy = pt.Y - p2.Y
        Else
            closest = New Windows.Point(p1.X + t * dx, p1.Y + t * dy)
            dx = pt.X - closest.X
            dy = pt.Y - closest.Y
        End If
        Return Math.Sqrt(dx * dx + dy * dy)

    End Function

    ''' <summary>
    ''' Replaces pf with its axis-aligned bounding rectangle: four stroked segments that close back
    ''' on the start. A non-rectangular figure therefore becomes its bounds. The start corner comes
    ''' from VSettings.RectStartPoint, and every case traces the same cycle
    ''' BottomRight→TopRight→TopLeft→BottomLeft.
    ''' </summary>
    Private Sub AdjustRectangleStartingPoint(ByRef pf As Windows.Media.PathFigure, ByVal ap As Apertura)

        Dim pg As New Windows.Media.PathGeometry
        ' Bounds are read from a clone held in pg, so they still describe the original shape after
        ' pf.Segments.Clear().
        pg.Figures.Add(pf.Clone())

        ' On a face-down layer the setting is mirrored left/right: 0=BottomLeft, 1=TopLeft,
        ' 2=TopRight, 3=BottomRight. The branch below uses 0=BottomRight, 1=TopRight, 2=TopLeft,
        ' 3=BottomLeft.
        If LavorazioneShared.LayerFaceDown(ap.Layer, StazioneInesistente) Then

            Select Case LavorazioneShared.VSettings.RectStartPoint
                Case 3
                    pf.StartPoint = New Windows.Point(pg.Bounds.BottomRight.X, pg.Bounds.BottomRight.Y)
                    pf.Segments.Clear()
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopRight.X, pg.Bounds.TopRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopLeft.X, pg.Bounds.TopLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomLeft.X, pg.Bounds.BottomLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomRight.X, pg.Bounds.BottomRight.Y), True))

                Case 2
                    pf.StartPoint = New Windows.Point(pg.Bounds.TopRight.X, pg.Bounds.TopRight.Y)
                    pf.Segments.Clear()
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopLeft.X, pg.Bounds.TopLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomLeft.X, pg.Bounds.BottomLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomRight.X, pg.Bounds.BottomRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopRight.X, pg.Bounds.TopRight.Y), True))

                Case 1
                    pf.StartPoint = New Windows.Point(pg.Bounds.TopLeft.X, pg.Bounds.TopLeft.Y)
                    pf.Segments.Clear()
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomLeft.X, pg.Bounds.BottomLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomRight.X, pg.Bounds.BottomRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopRight.X, pg.Bounds.TopRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopLeft.X, pg.Bounds.TopLeft.Y), True))

                Case 0
                    pf.StartPoint = New Windows.Point(pg.Bounds.BottomLeft.X, pg.Bounds.BottomLeft.Y)
                    pf.Segments.Clear()
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomRight.X, pg.Bounds.BottomRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopRight.X, pg.Bounds.TopRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopLeft.X, pg.Bounds.TopLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomLeft.X, pg.Bounds.BottomLeft.Y), True))

                ' Any other setting leaves pf unchanged.
                Case Else

            End Select
        Else
            Select Case LavorazioneShared.VSettings.RectStartPoint
                Case 0
                    pf.StartPoint = New Windows.Point(pg.Bounds.BottomRight.X, pg.Bounds.BottomRight.Y)
                    pf.Segments.Clear()
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopRight.X, pg.Bounds.TopRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopLeft.X, pg.Bounds.TopLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomLeft.X, pg.Bounds.BottomLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomRight.X, pg.Bounds.BottomRight.Y), True))

                Case 1
                    pf.StartPoint = New Windows.Point(pg.Bounds.TopRight.X, pg.Bounds.TopRight.Y)
                    pf.Segments.Clear()
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopLeft.X, pg.Bounds.TopLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomLeft.X, pg.Bounds.BottomLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomRight.X, pg.Bounds.BottomRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopRight.X, pg.Bounds.TopRight.Y), True))

                Case 2
                    pf.StartPoint = New Windows.Point(pg.Bounds.TopLeft.X, pg.Bounds.TopLeft.Y)
                    pf.Segments.Clear()
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomLeft.X, pg.Bounds.BottomLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomRight.X, pg.Bounds.BottomRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopRight.X, pg.Bounds.TopRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopLeft.X, pg.Bounds.TopLeft.Y), True))

                Case 3
                    pf.StartPoint = New Windows.Point(pg.Bounds.BottomLeft.X, pg.Bounds.BottomLeft.Y)
                    pf.Segments.Clear()
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomRight.X, pg.Bounds.BottomRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopRight.X, pg.Bounds.TopRight.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.TopLeft.X, pg.Bounds.TopLeft.Y), True))
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pg.Bounds.BottomLeft.X, pg.Bounds.BottomLeft.Y), True))

                Case Else

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Rotates a closed figure so that it starts at the vertex PrimoAngolo picks, keeping the same
    ''' path and direction. Open figures are left unchanged.
    ''' </summary>
    Public Sub SpostaPuntoDiPartenzaSuAngolo(ByRef opf As Windows.Media.PathFigure)

        If LavorazioneShared.FiguraNonChiusa(opf) Then Exit Sub

        Dim FA As FirstAngle = PrimoAngolo(opf)

        If FA = FirstAngle.NoAngleFound Then Exit Sub 'il Layer del Primo Angolo non interferisce con il Layer della Lavorazione
        ' NoAngleFound and FirstAngleInStartPoint leave the figure unchanged. Any other value is
        ' the index of the segment whose end point becomes the new start.
        If FA = FirstAngle.FirstAngleInStartPoint Then Exit Sub

        Dim opf2 As New Windows.Media.PathFigure
        opf2.StartPoint = CType(opf.Segments(FA), Windows.Media.LineSegment).Point
        ' When the chosen point is the last segment's end, the new figure gets an unstroked
        ' segment to the old start, followed by all the original segments.
        If FA = opf.Segments.Count - 1 Then
            opf2.Segments.Add(New Windows.Media.LineSegment(opf.StartPoint, False))
            For i As Integer = 0 To opf.Segments.Count - 1
                opf2.Segments.Add(opf.Segments(i))
            Next
        Else
            ' Example: start A with segments B,C,D,A and FA=1. The new start is C, and the
            ' segments become D,A,B,C, giving C→D→A→B→C.
            For i As Integer = FA + 1 To opf.Segments.Count - 1
                opf2.Segments.Add(opf.Segments(i))
            Next
            For i As Integer = 0 To FA
                opf2.Segments.Add(opf.Segments(i))
            Next
        End If

        opf.Segments.Clear()
        opf.StartPoint = New Windows.Point(opf2.StartPoint.X, opf2.StartPoint.Y)
        For i As Integer = 0 To opf2.Segments.Count - 1
            ' The segments are cloned when copied back, so opf does not hold the same segment
            ' objects that were placed in opf2.
            opf.Segments.Add(opf2.Segments(i).Clone)
        Next

    End Sub

    ''' <summary>
    ''' Same rotation as SpostaPuntoDiPartenzaSuAngolo, but the new start is the segment end point
    ''' nearest to p. Open figures are left unchanged.
    ''' </summary>
    Public Sub SpostaPuntoDiPartenzaVicinoA(ByRef opf As Windows.Media.PathFigure, ByVal p As Windows.Point)

        If LavorazioneShared.FiguraNonChiusa(opf) Then Exit Sub

        Dim FA As Integer = -1
        Dim Sn As Single = Distanza(opf.StartPoint, p)
        For i As Integer = 0 To opf.Segments.Count - 1
            ' A vertex must be strictly closer than the current start and than earlier candidates
            ' to win, so ties keep the earlier point. If nothing beats the start point, FA stays
            ' -1 and the figure is left unchanged.
            If Distanza(CType(opf.Segments(i), Windows.Media.LineSegment).Point, p) < Sn Then
                Sn = Distanza(CType(opf.Segments(i), Windows.Media.LineSegment).Point, p)
                FA = i
            End If
        Next

        If FA = -1 Then Exit Sub

        Dim opf2 As New Windows.Media.PathFigure
        opf2.StartPoint = CType(opf.Segments(FA), Windows.Media.LineSegment).Point
        If FA = opf.Segments.Count - 1 Then
            opf2.Segments.Add(New Windows.Media.LineSegment(opf.StartPoint, False))
            For i As Integer = 0 To opf.Segments.Count - 1
                opf2.Segments.Add(opf.Segments(i))
            Next
        Else
            For i As Integer = FA + 1 To opf.Segments.Count - 1
                opf2.Segments.Add(opf.Segments(i))
            Next
            For i As Integer = 0 To FA
                opf2.Segments.Add(opf.Segments(i))
            Next
        End If

        opf.Segments.Clear()
        opf.StartPoint = New Windows.Point(opf2.StartPoint.X, opf2.StartPoint.Y)
        For i As Integer = 0 To opf2.Segments.Count - 1
            opf.Segments.Add(opf2.Segments(i).Clone)
        Next

    End Sub

    ''' <summary>
    ''' When AutoEllipseStartPoint is set, moves the start of an elongated figure to the vertex
    ''' nearest a reference point on its bounding box. A figure whose half-width and half-height
    ''' differ by less than 1 is treated as round and left unchanged.
    ''' </summary>
    Private Sub AdjustEllipseStartingPoint(ByRef pf As Windows.Media.PathFigure)
        If LavorazioneShared.VSettings.AutoEllipseStartPoint Then
            Dim pg As New Windows.Media.PathGeometry
            pg.Figures.Add(pf.Clone)

            Dim x1 As Single = pg.Bounds.Left
            Dim y1 As Single = Math.Min(pg.Bounds.Top, pg.Bounds.Bottom)
            Dim x2 As Single = pg.Bounds.Right
            Dim y2 As Single = Math.Max(pg.Bounds.Top, pg.Bounds.Bottom)

            Dim Eh As Single = (x2 - x1) / 2
            Dim Ev As Single = (y2 - y1) / 2

            Dim Ch As Single = x1 + Eh
            Dim Cv As Single = y1 + Ev

            ' Example: bounds x 0..100 and y 0..40 give Eh=50 and Ev=20, so the figure counts as
            ' elongated. Because Eh > Ev, rPs is (Ch, y2) = (50, 40): the middle of the larger-Y
            ' side. A taller figure uses the middle of its left side, (x1, Cv).
            If Not (Math.Abs(Eh - Ev) < 1) Then
                Dim rPs As Windows.Point
                If Eh > Ev Then
                    rPs = New Windows.Point(Ch, y2)
                Else
                    rPs = New Windows.Point(x1, Cv)
                End If

                Dim SegIdx As Integer = -1
                Dim Sn As Single = Distanza(rPs, pf.StartPoint)
                For i As Integer = 0 To pf.Segments.Count - 1
                    ' Strict comparison, starting from the distance to the current start: the
                    ' start wins ties, and so do earlier vertices over later ones.
                    If Sn > Distanza(rPs, CType(pf.Segments(i), Windows.Media.LineSegment).Point) Then
                        Sn = Distanza(rPs, CType(pf.Segments(i), Windows.Media.LineSegment).Point)
                        SegIdx = i
                    End If
                Next

                If SegIdx <> -1 Then

                    ' pf2 keeps the original points while pf is cleared and refilled.
                    Dim pf2 As Windows.Media.PathFigure = (pf.Clone)

                    pf.StartPoint = New Windows.Point(CType(pf2.Segments(SegIdx), Windows.Media.LineSegment).Point.X, CType(pf2.Segments(SegIdx), Windows.Media.LineSegment).Point.Y)
                    pf.Segments.Clear()
                    For i As Integer = SegIdx + 1 To pf2.Segments.Count - 1
                        pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(CType(pf2.Segments(i), Windows.Media.LineSegment).Point.X, CType(pf2.Segments(i), Windows.Media.LineSegment).Point.Y), True))
                    Next
                    ' The old start point is inserted explicitly between the segments after SegIdx
                    ' and those up to it. The rebuilt figure therefore ends at the new start, with
                    ' every segment stroked.
                    pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(pf2.StartPoint.X, pf2.StartPoint.Y), True))
                    For i As Integer = 0 To SegIdx
                        pf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(CType(pf2.Segments(i), Windows.Media.LineSegment).Point.X, CType(pf2.Segments(i), Windows.Media.LineSegment).Point.Y), True))
                    Next
                End If
            End If
        End If
    End Sub


#Region "Geometria"

    ''' <summary>
    ''' Returns the direction from p1 to p2 in degrees, in [0,360), measured with Y taken as
    ''' pointing down. Right is 0, up (smaller Y) is 90, left is 180 and down is 270. Coincident
    ''' points return 0. Axis cases use exact equality of coordinates.
    ''' </summary>
    Public Function Direzione(ByVal p1 As Windows.Point, ByVal p2 As Windows.Point) As Double
        If p2.X = p1.X Then
            If p2.Y > p1.Y Then Direzione = 270
            If p2.Y < p1.Y Then Direzione = 90
        End If

        If p2.Y = p1.Y Then
            If p2.X >= p1.X Then Direzione = 0
            If p2.X < p1.X Then Direzione = 180
        End If

        If p2.X = p1.X And p2.Y = p1.Y Then Direzione = 0

        Dim atn As Double
        If Not p1.X = p2.X And Not p1.Y = p2.Y Then
            ' Atan of dy/dx is computed only when both differences are non-zero, so the diagonal
            ' formulas never divide by zero.
            atn = Math.Atan((p2.Y - p1.Y) / (p2.X - p1.X))
        End If

        ' Examples from p1=(0,0): p2=(1,1) gives atn=45° and 315; p2=(1,-1) gives 45; p2=(-1,-1)
        ' gives 135; p2=(-1,1) gives 225.
        If p2.Y > p1.Y And p2.X > p1.X Then Direzione = 360 - atn * 180 / Math.PI
        If p2.Y < p1.Y And p2.X > p1.X Then Direzione = -(atn * 180 / Math.PI)
        If p2.Y < p1.Y And p2.X < p1.X Then Direzione = 180 - atn * 180 / Math.PI
        If p2.Y > p1.Y And p2.X < p1.X Then Direzione = 180 - atn * 180 / Math.PI

    End Function

    ''' <summary>
    ''' Returns |180 − |Z2−Z1||, in 0..180 for directions in [0,360): 180 when the direction does
    ''' not change, 0 when it reverses. Example: Z1=0, Z2=350 gives 170, the same as a 10° turn.
    ''' </summary>
    Public Function AngoloInterno(ByVal Z1 As Double, ByVal Z2 As Double) As Double
        AngoloInterno = Math.Abs(180 - Math.Abs(Z2 - Z1))
    End Function

    ''' <summary>
    ''' True when Z2 is reached from Z1 by decreasing the angle by less than 180° modulo 360.
    ''' Example: Z1=10, Z2=350 gives 340 and True; Z1=350, Z2=10 gives −340 and False. Differences
    ''' of exactly 0, −180 or 180 give False.
    ''' </summary>
    Public Function AngoloAperto(ByVal Z1 As Double, ByVal Z2 As Double) As Boolean
        Dim Zfnl As Double = Z2 - Z1
        If (Zfnl < 0 And Zfnl > -180) Or Zfnl > 180 Then
            AngoloAperto = True
        Else
            AngoloAperto = False
        End If
    End Function

    ''' <summary>
    ''' True for a sharp corner, where AngoloInterno is below 75 but not exactly 0. Example: 0 and
    ''' 120 give 60, so True. An exact reversal, 0 and 180, gives 0, so False.
    ''' </summary>
    Public Function Punta(ByVal Z1 As Double, ByVal Z2 As Double) As Boolean
        If AngoloInterno(Z1, Z2) < 75 And (Not AngoloInterno(Z1, Z2) = 0) Then
            Punta = True
        Else
            Punta = False
        End If
    End Function

#End Region

End Class
