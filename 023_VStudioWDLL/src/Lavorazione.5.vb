' Turns one opening's profile figure into the ordered list of line moves a cutting tool follows.
' GeneraPathLavorazione converts the figure to millimetres, removes repeated and collinear points,
' applies cleaning, tool-radius and tool-position offsets, builds one or two passes for V-groove,
' V-cut and bevel cuts, scales closed shapes by a thickness-based ratio, and then splits the
' result into LineGeometry segments. Those segments are reversed and mirrored according to face,
' cut type and accessory, trimmed or extended at each corner, lengthened with an overcut, and
' finally shifted by the sheet origin. Many steps run only when ServerMode is off; in ServerMode
' the corner trimming uses the opening's own Overcut and BladeUpAngle instead. The method writes
' the shared fields ANG_CONT_TRATTO and TrattiAndataIncisione and edits the passed figure in
' place.
Imports System.IO
Imports System.Windows.Resources

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports _0_WPFLibrary.TrasformGeo
Imports _0_WPFLibrary.Varie

Imports System.Globalization.CultureInfo
Imports VStudioClass
Imports VStudioClass.Lama

Imports System.Math

Partial Public Class Lavorazione



    '-------- aggiunto per gestire come path il profilo dalla rugosità in MM e X = percorso ottenuto togliendo il cuttype al profilo dalla rugosità
    Private Function GeneraPathLavorazione(ap As Apertura, opf As PathFigure, Optional ByVal ApplyCleaningOffset As Boolean = False) As List(Of LineGeometry)

        Dim invertito As Boolean = False

        '161029  togliere tutti i punti intermedi di linee parallele agli assi

        '28/11/16 nella misura del contornatore deve prendere @94
        Dim Acc As MatDBCorrections = MDBCFinder(MatCode(ap.Layer), ToolCodeBase(ap.UtensileCode), ap.CutType, IIf(LayerFaceDown(ap.Layer), "FaceDOWN", "FaceUP"), VStudioClass.Utility.GetAccessoryCodeByToolCode(ap.UtensileCode))
        ' ANG_CONT_TRATTO is the largest direction change, in degrees, still treated as a smooth
        ' continuation in the corner loops below. Its value is set in order of priority: 8 for
        ' boxes or 30 otherwise, then the material correction At94 if positive, then the opening's
        ' BladeUpAngle in ServerMode, and finally the @94.dat file, which overrides everything.
        If PassToCut.isBox Then
            ANG_CONT_TRATTO = 8
        Else
            ANG_CONT_TRATTO = 30
        End If
        If Acc.At94 > 0 Then
            ANG_CONT_TRATTO = Acc.At94
        End If
        If ServerMode Then
            ANG_CONT_TRATTO = ap.BladeUpAngle
        End If

        ' Remove with a count of 1 deletes only the trailing backslash, so for a base directory
        ' "C:\App\" the path becomes "C:\App\@94.dat", a file next to the executable.
        If File.Exists(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\@94.dat") Then
            Dim righe() As String = File.ReadAllLines(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\@94.dat")
            ' The angle is read from the second line, parsed with the current culture. A file with
            ' fewer than two lines keeps the angle set above.
            If righe.Length > 1 Then ANG_CONT_TRATTO = CDbl(righe(1))
        End If

        ' The caller's figure is changed in place: its start point and every segment point are
        ' converted to millimetres. Each segment is cast to LineSegment, so a figure holding any
        ' other segment type raises an InvalidCastException here.
        opf.StartPoint = New Point(ConvertToMm(opf.StartPoint.X), ConvertToMm(opf.StartPoint.Y))
        For Each ls As LineSegment In opf.Segments
            ls.Point = New Point(ConvertToMm(ls.Point.X), ConvertToMm(ls.Point.Y))
        Next

        ' The start point of rectangles and ellipses is normalised only on the client; in
        ' ServerMode the figure keeps the start it arrived with.
        If IsRettangolo(opf) And (Not ServerMode) Then
            AdjustRectangleStartingPoint(opf, ap)
        End If

        If IsEllisseOCerchio(opf) And (Not ServerMode) Then
            AdjustEllipseStartingPoint(opf)
        End If


        ' The sentinel far outside any real coordinate keeps the first segment from being taken as
        ' a repeat of an earlier point.
        Dim old As New Point(-10000, -10000)
        Dim cancellare As New List(Of LineSegment)
        Dim s As New LineSegment
        ' A first segment that ends exactly on the start point has zero length and is queued for
        ' removal; Contains below stops it from being queued twice.
        If opf.StartPoint.X = DirectCast(opf.Segments(0), LineSegment).Point.X And opf.StartPoint.Y = DirectCast(opf.Segments(0), LineSegment).Point.Y Then
            cancellare.Add(opf.Segments(0))
        End If

        ' Each segment whose end equals the previous segment's end is zero-length and is
        ' collected. Removal happens after the loop because removing from Segments while indexing
        ' it would shift the indices.
        For i As Integer = 0 To opf.Segments.Count - 1
            s = opf.Segments(i)
            If s.Point.X = old.X And s.Point.Y = old.Y And Not cancellare.Contains(s) Then
                cancellare.Add(s)
            End If
            old = New Point(s.Point.X, s.Point.Y)

        Next
        For Each s In cancellare
            opf.Segments.Remove(s)
        Next

        ' Collinear intermediate points on axis-parallel lines are merged before any offset is
        ' computed, so offsetting works on the simplest outline.
        opf = EliminaPuntiIntermediLineeOrtogonali(opf)

        Dim accessorio As ToolAccessories = GetAccessoryByToolCode(ap.UtensileCode)

        'IMPOSTA UN OFFSET PER LE ELLISSI PICCOLE (DIAMETRO INFERIORE ALLA MISURA DELL'ACCESSORIO)
        If IsEllisseOCerchio(opf) Then
            ' The figure is wrapped in a PathGeometry only to read its Bounds. Min and Max order
            ' the top and bottom edges, and the smaller of width and height is taken as the
            ' ellipse's diameter.
            Dim pgEllisse As New PathGeometry
            pgEllisse.Figures.Add(opf)
            Dim pgLeft As Double = pgEllisse.Bounds.Left
            Dim pgTop As Double = Math.Min(pgEllisse.Bounds.Top, pgEllisse.Bounds.Bottom)
            Dim pgRight As Double = pgEllisse.Bounds.Right
            Dim pgBottom As Double = Math.Max(pgEllisse.Bounds.Top, pgEllisse.Bounds.Bottom)
            Dim pgMinDiameter As Double = Math.Min(pgRight - pgLeft, pgBottom - pgTop)
            Dim offOrigine As New Point(ConvertToMm(PassToCut.Origin.X), ConvertToMm(PassToCut.Origin.Y))
            If Not accessorio Is Nothing Then
                ' When the ellipse is no larger than the accessory radius the tool cannot follow
                ' it, so a single 0.1 mm horizontal stroke centred on the ellipse is returned at
                ' once. For bounds 10..14 by 20..24 the stroke runs from (11.95, 22) to (12.05,
                ' 22) before the origin is added. This early return already includes the origin
                ' shift that the normal path applies at the end.
                If pgMinDiameter <= accessorio.Radius Then
                    Return New List(Of LineGeometry) From {New LineGeometry(New Point((pgLeft + pgRight) / 2 - 0.05 + offOrigine.X, (pgTop + pgBottom) / 2 + offOrigine.Y), New Point((pgLeft + pgRight) / 2 + 0.05 + offOrigine.X, (pgTop + pgBottom) / 2 + offOrigine.Y))}

                End If

            End If
        End If


        ' The cleaning pass offset is applied only when asked for and off ServerMode. Its sign is
        ' flipped on the Acc object for every cut type except Drop, so Drop offsets one way and
        ' all other cuts the opposite way.
        If ApplyCleaningOffset And Not ServerMode Then
            If Acc.CleaningPassOffset <> 0 Then
                Try
                    If ap.CutType <> TypeOfCut.Drop Then
                        Acc.CleaningPassOffset = -Acc.CleaningPassOffset
                    End If

                    ' The figure is cloned into a new geometry before OutLine so the offset works
                    ' on a copy. If OutLine throws, the exception is swallowed and opf keeps its
                    ' un-offset shape.
                    opf = _0_WPFLibrary.Varie.OutLine(New PathGeometry With {.Figures = New PathFigureCollection({opf.Clone})}, Acc.CleaningPassOffset).Figures(0).Clone
                Catch ex As Exception

                End Try

            End If
        End If
        ' Tool-radius compensation applies only to closed figures with a non-zero accessory radius
        ' and only off ServerMode. The offset is half of Radius plus RadiusOffset: for Radius 2
        ' and RadiusOffset 0.4 it is -1.2 for Normal and internal cuts and +1.2 for Drop. Any
        ' other cut type leaves offset at 0.
        If ((Not accessorio Is Nothing) AndAlso (Not accessorio.Radius = 0)) And Not FiguraNonChiusa(opf) And Not ServerMode Then
            Dim offset As Double

            Select Case ap.CutType
                Case TypeOfCut.Normal, TypeOfCut.internalcut, LIMITE_VELOCITA_LINEARE
                    offset = -((accessorio.Radius / 2) + (accessorio.RadiusOffset / 2))
                Case TypeOfCut.Drop '160912 il crimping lo faccio con l'offset utensile
                    offset = (accessorio.Radius / 2) + (accessorio.RadiusOffset / 2)
            End Select


            opf = _0_WPFLibrary.Varie.OutLine(New PathGeometry With {.Figures = New PathFigureCollection({opf.Clone})}, offset).Figures(0).Clone

        End If
        If Not ServerMode Then
            ' On the client the figure's rotation is made positive and its start is moved onto a
            ' corner, so later reversals and overcuts begin from a fixed reference point.
            ConvertiRotazionePositiva(opf)
        End If
        If Not ServerMode Then
            SpostaPuntoDiPartenzaSuAngolo(opf)
        End If

        ' From here on p holds the working copy; opf is still used below to decide whether the
        ' figure is open and to count its segments.
        Dim p As New PathGeometry
        p.Figures.Add(opf.Clone)
        Dim t As Tools = GetToolByCode(ap.UtensileCode)
        Dim spostamentoutensile As Point
        ' A two-blade tool accepts only one straight segment whose direction is 270 or 0; anything
        ' else raises CNCException -102. Direction 270 uses the first blade's offsets and
        ' direction 0 uses OffsetX_Blade2 and OffsetY_Blade2.
        If t.Bilama Then
            If opf.Segments.Count > 1 OrElse ((Not Direzione(opf.StartPoint, DirectCast(opf.Segments(0), LineSegment).Point) = 270) And Not Direzione(opf.StartPoint, DirectCast(opf.Segments(0), LineSegment).Point) = 0) Then
                Throw New CNCException(-102, "", "")
            Else
                If Direzione(opf.StartPoint, DirectCast(opf.Segments(0), LineSegment).Point) = 270 Then
                    spostamentoutensile = New Point(t.OffsetX, t.OffsetY)
                Else
                    spostamentoutensile = New Point(t.OffsetX_Blade2, t.OffsetY_Blade2)
                End If
            End If

        Else
            ' A single-blade tool always shifts by its own OffsetX and OffsetY.
            spostamentoutensile = New Point(t.OffsetX, t.OffsetY)
        End If

        ' Every point of the working figure is translated by the chosen tool offset, so the path
        ' describes the tool holder's position and not the blade tip.
        p.Figures(0).StartPoint = New Point(p.Figures(0).StartPoint.X + spostamentoutensile.X, p.Figures(0).StartPoint.Y + spostamentoutensile.Y)
        For Each l As LineSegment In p.Figures(0).Segments
            l.Point = New Point(l.Point.X + spostamentoutensile.X, l.Point.Y + spostamentoutensile.Y)
        Next


        '-------OFFSET CUT
        If (Not ServerMode) And (ap.CutType = TypeOfCut.VGroove Or ap.CutType = TypeOfCut.VCut) Then

            'Parte per il V-Groove


            If FiguraNonChiusa(opf) Then
                ' Open V-groove and V-cut profiles are split into two parallel passes: pts1 runs
                ' forward and pts2 is built on the other side and later reversed, so the tool cuts
                ' out along one side and back along the other.
                Dim vco As Double = VCutOffset(ap.UtensileCode, MatCode(ap.Layer), ap.Layer, ap.CutType)
                Dim pts As New List(Of Point)
                pts.Add(p.Figures(0).StartPoint)
                For i As Integer = 0 To p.Figures(0).Segments.Count - 1
                    pts.Add(DirectCast(p.Figures(0).Segments(i), LineSegment).Point)
                Next


                Dim pts1 As New List(Of Point)
                Dim pts2 As New List(Of Point)

                Dim ang As Double
                Dim offs1 As Double = 0
                Dim offs2 As Double = 0
                If ap.CutType = TypeOfCut.VGroove Then

                    ' A single axis-parallel V-groove segment is offset by VGrooveOffsetA
                    ' perpendicular to its direction. For direction 0, pts1 moves up by the offset
                    ' and pts2 moves down and runs backwards; 90, 180 and 270 apply the same idea
                    ' on the matching axis.
                    If pts.Count = 2 AndAlso Direzione(pts(0), pts(1)) Mod 90 = 0 Then
                        ang = Direzione(pts(0), pts(1))
                        If ang = 0 OrElse ang = 360 Then
                            pts1.Add(New Point(pts(0).X, pts(0).Y + t.VGrooveOffsetA))
                            pts1.Add(New Point(pts(1).X, pts(1).Y + t.VGrooveOffsetA))
                            pts2.Add(New Point(pts(1).X, pts(1).Y - t.VGrooveOffsetA))
                            pts2.Add(New Point(pts(0).X, pts(0).Y - t.VGrooveOffsetA))
                        ElseIf ang = 180 Then
                            pts1.Add(New Point(pts(0).X, pts(0).Y - t.VGrooveOffsetA))
                            pts1.Add(New Point(pts(1).X, pts(1).Y - t.VGrooveOffsetA))
                            pts2.Add(New Point(pts(1).X, pts(1).Y + t.VGrooveOffsetA))
                            pts2.Add(New Point(pts(0).X, pts(0).Y + t.VGrooveOffsetA))
                        ElseIf ang = 90 Then
                            pts1.Add(New Point(pts(0).X + t.VGrooveOffsetA, pts(0).Y))
                            pts1.Add(New Point(pts(1).X + t.VGrooveOffsetA, pts(1).Y))
                            pts2.Add(New Point(pts(1).X - t.VGrooveOffsetA, pts(1).Y))
                            pts2.Add(New Point(pts(0).X - t.VGrooveOffsetA, pts(0).Y))
                        ElseIf ang = 270 Then
                            pts1.Add(New Point(pts(0).X - t.VGrooveOffsetA, pts(0).Y))
                            pts1.Add(New Point(pts(1).X - t.VGrooveOffsetA, pts(1).Y))
                            pts2.Add(New Point(pts(1).X + t.VGrooveOffsetA, pts(1).Y))
                            pts2.Add(New Point(pts(0).X + t.VGrooveOffsetA, pts(0).Y))
                        End If
                    Else
                        ' Any other open V-groove keeps both passes on the original line, with the
                        ' second pass copied and reversed so it retraces the first.
                        For i As Integer = 0 To pts.Count - 1
                            pts1.Add(pts(i))
                        Next
                        For i As Integer = 0 To pts.Count - 1
                            pts2.Add(pts(i))
                        Next
                        pts2.Reverse()

                    End If
                Else
                    ' For a V-cut the side offset grows with material thickness above the
                    ' calibration thickness: (thickness - CalibrationThickness) *
                    ' KResizingDiritto/10 * tan(CuttingAngle), minus the material's VCutOffset,
                    ' negated. With thickness 5, calibration 3, K 10, angle 45 and VCutOffset 0,
                    ' offs1 is -2 and offs2 is +2.
                    offs1 = -(((SpessoreCartone(MatCode(ap.Layer)) - t.CalibrationThickness) * (t.KResizingDiritto / 10) * Tan(t.CuttingAngle * PI / 180)) - vco)
                    offs2 = -offs1

                    For i As Integer = 0 To pts.Count - 1
                        pts1.Add(GetParallelPoint(pts, i, offs1, False))
                    Next
                    For i As Integer = 0 To pts.Count - 1
                        pts2.Add(GetParallelPoint(pts, i, offs2, False))
                    Next
                    pts2.Reverse()
                End If

                ' The first pass becomes a PathFigure starting at its first point, with one
                ' LineSegment for each following point.
                Dim pf1 As New PathFigure
                pf1.StartPoint = pts1(0)
                For i As Integer = 1 To pts1.Count - 1
                    pf1.Segments.Add(New LineSegment(pts1(i), True))
                Next

                Dim ang1 As Double
                ' ang1 is the direction of the last segment of the original figure, taken from the
                ' start point when there is only one segment.
                If opf.Segments.Count = 1 Then
                    ang1 = Direzione(opf.StartPoint, (DirectCast(opf.Segments(opf.Segments.Count - 1), LineSegment)).Point)
                Else
                    ang1 = Direzione((DirectCast(opf.Segments(opf.Segments.Count - 2), LineSegment)).Point, (DirectCast(opf.Segments(opf.Segments.Count - 1), LineSegment)).Point)
                End If

                Dim LAYER_SKEW As Single
                Dim tot As Single
                ' tot is the length of the short perpendicular stroke added at the end of each
                ' V-groove pass.
                If ap.CutType = TypeOfCut.VGroove Then ' V-Groove 0.5 + utensileoffset
                    tot = 0.5 '0.5 è metà cerchio
                Else
                    tot = offs1 * 2
                End If

                ' The stroke points 90 degrees from ang1 with the Y component negated. It is
                ' appended after the last segment of pf1, whose index equals opf's last index
                ' because both passes have as many segments as the original.
                Dim xoff1 As Single = (tot + LAYER_SKEW) * Cos((ang1 + 90) * PI / 180)
                Dim yoff1 As Single = -(tot + LAYER_SKEW) * Sin((ang1 + 90) * PI / 180)
                If ap.CutType <> TypeOfCut.VCut Then
                    pf1.Segments.Add(New LineSegment(New Point(DirectCast(pf1.Segments(opf.Segments.Count - 1), LineSegment).Point.X + xoff1, DirectCast(pf1.Segments(opf.Segments.Count - 1), LineSegment).Point.Y + yoff1), True))
                End If

                Dim pf2 As New PathFigure
                pf2.StartPoint = pts2(0)
                For i As Integer = 1 To pts2.Count - 1
                    pf2.Segments.Add(New LineSegment(pts2(i), True))
                Next

                ' The second pass ends where the original figure starts, so its end stroke uses
                ' the direction of the first segment taken backwards, from its end point to the
                ' start point.
                ang1 = Direzione((DirectCast(opf.Segments(0), LineSegment)).Point, opf.StartPoint)

                xoff1 = (tot + LAYER_SKEW) * Cos((ang1 + 90) * PI / 180)
                yoff1 = -(tot + LAYER_SKEW) * Sin((ang1 + 90) * PI / 180)
                If ap.CutType <> TypeOfCut.VCut Then
                    pf2.Segments.Add(New LineSegment(New Point(DirectCast(pf2.Segments(opf.Segments.Count - 1), LineSegment).Point.X + xoff1, DirectCast(pf2.Segments(opf.Segments.Count - 1), LineSegment).Point.Y + yoff1), True))
                End If

                ' p now holds the two passes in order; later steps read the first figure as the
                ' outward pass and the second as the return pass.
                p.Figures.Clear()
                p.Figures.Add(pf1)
                p.Figures.Add(pf2)

            Else

                ' Closed V-groove and V-cut shapes are offset as whole outlines. V-groove uses
                ' VGrooveOffsetA and VGrooveOffsetR, and V-cut uses the same thickness formula as
                ' the open case.
                Dim vco As Double = VCutOffset(ap.UtensileCode, MatCode(ap.Layer), ap.Layer, ap.CutType)

                Dim offs1, offs2 As Double
                If ap.CutType = TypeOfCut.VGroove Then
                    offs1 = t.VGrooveOffsetA
                    offs2 = t.VGrooveOffsetR
                Else
                    offs1 = -(((SpessoreCartone(MatCode(ap.Layer)) - t.CalibrationThickness) * (t.KResizingDiritto / 10) * Tan(t.CuttingAngle * PI / 180)) - vco)
                    offs2 = -offs1
                End If

                Dim p1 As PathGeometry = _0_WPFLibrary.Varie.OutLine(p, offs1)
                ' Each offset outline gets the same start and rotation normalisation as the source
                ' figure. The first starts near the tool-offset figure's start and the second
                ' starts near the first, so the two passes begin close together.
                If IsRettangolo(p1.Figures(0)) Then
                    AdjustRectangleStartingPoint(p1.Figures(0), ap)
                End If
                If IsEllisseOCerchio(p1.Figures(0)) Then
                    AdjustEllipseStartingPoint(p1.Figures(0))
                End If
                ConvertiRotazionePositiva(p1.Figures(0))
                SpostaPuntoDiPartenzaVicinoA(p1.Figures(0), p.Figures(0).StartPoint)
                Dim p2 As PathGeometry = _0_WPFLibrary.Varie.OutLine(p, offs2)
                If IsRettangolo(p2.Figures(0)) Then
                    AdjustRectangleStartingPoint(p2.Figures(0), ap)
                End If
                If IsEllisseOCerchio(p2.Figures(0)) Then
                    AdjustEllipseStartingPoint(p2.Figures(0))
                End If
                ConvertiRotazionePositiva(p2.Figures(0))
                SpostaPuntoDiPartenzaVicinoA(p2.Figures(0), p1.Figures(0).StartPoint)
                p.Figures.Clear()
                p.Figures.Add(p1.Figures(0))
                p.Figures.Add(p2.Figures(0))
            End If
        End If


        '-------OFFSET CUT OPPOSITE BEVEL
        If (Not ServerMode) And ap.CutType = TypeOfCut.Bevel Then

            ' A bevel cut uses one pass offset to one side by the thickness-based amount minus
            ' VCutOffset. The side flips when the tool's EntrataLama is "E", and GetParallelPoint
            ' is told whether the figure is closed.
            Dim offs As Double = (((SpessoreCartone(MatCode(ap.Layer)) - t.CalibrationThickness) * (t.KResizingDiritto / 10) * Tan(t.CuttingAngle * PI / 180)))

            Dim pts As New List(Of Point)
            pts.Add(p.Figures(0).StartPoint)
            For i As Integer = 0 To p.Figures(0).Segments.Count - 1
                pts.Add(DirectCast(p.Figures(0).Segments(i), LineSegment).Point)
            Next


            Dim pts1 As New List(Of Point)

            offs += -VCutOffset(ap.UtensileCode, MatCode(ap.Layer), ap.Layer, ap.CutType)

            If t.EntrataLama = "E" Then
                offs = -offs
            End If

            For i As Integer = 0 To pts.Count - 1
                pts1.Add(GetParallelPoint(pts, i, offs, Not FiguraNonChiusa(p.Figures(0))))
            Next


            Dim pf1 As New PathFigure
            pf1.StartPoint = pts1(0)
            For i As Integer = 1 To pts1.Count - 1
                pf1.Segments.Add(New LineSegment(pts1(i), True))
            Next

            p.Figures.Clear()
            p.Figures.Add(pf1)

        End If


        'Applica il ratio
        Dim k As Double, ky As Double
        ' The ratio scaling applies only to closed figures off ServerMode. The chosen cut type and
        ' face decide whether the thickness formula or the fixed KResizingRovescio is used; cut
        ' types not listed leave k and ky at 0.
        If FiguraNonChiusa(opf) = False And (Not ServerMode) Then
            If ap.CutType = TypeOfCut.Normal Or ap.CutType = TypeOfCut.PartialCut Or ap.CutType = TypeOfCut.internalcut Or ap.CutType = LIMITE_VELOCITA_LINEARE Then
                If LayerFaceDown(ap.Layer) Then
                    '160922 ripristino correzione costante nel face down, poiche' gia' inserita nel generatore
                    k = t.KResizingRovescio
                    ky = k
                Else
                    '28/11/16 nella misura del contornatore deve prendere @94

                    k = ((SpessoreCartone(MatCode(ap.Layer)) - t.CalibrationThickness) * (t.KResizingDiritto / 10) * Tan(t.CuttingAngle * PI / 180))
                    ky = k
                End If

            ElseIf ap.CutType = TypeOfCut.ReverseCut Then
                '28/11/16 nella misura del contornatore deve prendere @94
                If LayerFaceDown(ap.Layer) Then
                    k = ((SpessoreCartone(MatCode(ap.Layer)) - t.CalibrationThickness) * (t.KResizingDiritto / 10) * Tan(t.CuttingAngle * PI / 180))
                    ky = k
                Else
                    k = t.KResizingRovescio
                    ky = k
                End If
            End If
            ' CorrezioneSize adds a separate X and Y size correction to twice the per-side amount,
            ' giving the total growth in each direction.
            Dim pt As Point = CorrezioneSize(MatCode(ap.Layer), ap.UtensileCode, ReverseCut(ap.Layer), ap.CutType)

            k = 2 * k + pt.X
            ky = 2 * ky + pt.Y

            ' Each scale factor turns the growth into a ratio applied about the bounds centre. For
            ' width 100 and k 4 the ratio is 1.04, so each side moves out by 2. A figure with zero
            ' width or height would divide by zero here.
            Dim _ratioDimX As Double = (p.Bounds.Width + k) / p.Bounds.Width
            Dim _ratioDimY As Double = (p.Bounds.Height + ky) / p.Bounds.Height


            Dim st As New ScaleTransform(_ratioDimX, _ratioDimY, (p.Bounds.Left + p.Bounds.Right) / 2, (p.Bounds.Top + p.Bounds.Bottom) / 2)
            p = TrasformPathGeometry(p, st)
        End If

        'end Applica il ratio

        '-----resturst figure qui-----------
        Dim pg As New List(Of LineGeometry)
        ' The first figure is split into lines: start point to first segment, then each segment
        ' point to the next, skipping pairs with identical coordinates.
        pg.Add(New LineGeometry(p.Figures(0).StartPoint, DirectCast(p.Figures(0).Segments(0), LineSegment).Point))
        For i As Integer = 1 To p.Figures(0).Segments.Count - 1


            If DirectCast(p.Figures(0).Segments(i - 1), LineSegment).Point.X <> DirectCast(p.Figures(0).Segments(i), LineSegment).Point.X Or DirectCast(p.Figures(0).Segments(i - 1), LineSegment).Point.Y <> DirectCast(p.Figures(0).Segments(i), LineSegment).Point.Y Then
                pg.Add(New LineGeometry(DirectCast(p.Figures(0).Segments(i - 1), LineSegment).Point, DirectCast(p.Figures(0).Segments(i), LineSegment).Point))
            End If

        Next
        ' Runs of segments shorter than 0.01 are dropped while their running total stays under
        ' 0.2; any longer segment resets the total, so a long chain of tiny steps cannot erase a
        ' real edge.
        If pg.Count > 1 Then
            Dim togliere As New List(Of LineGeometry)
            Dim tot As Double

            For Each la In pg
                Dim distTratto As Double = Utility.Distanza(la.StartPoint, la.EndPoint)
                If distTratto < 0.01 And (tot + distTratto < 0.2) Then
                    togliere.Add(la)
                    tot += distTratto
                Else
                    tot = 0
                End If
            Next
            For Each sd In togliere
                pg.Remove(sd)
            Next
            ' After removal the neighbours may not touch, so each line's end is moved to the
            ' following line's start to keep the path continuous.
            If togliere.Count > 0 Then
                For i As Integer = 1 To pg.Count - 1
                    If pg(i).StartPoint <> pg(i - 1).EndPoint Then
                        pg(i - 1).EndPoint = New Point(pg(i).StartPoint.X, pg(i).StartPoint.Y)
                    End If
                Next
            End If

        End If

        ' tai records how many lines form the outward pass. The V-groove overcut and the inverted
        ' V-groove reordering use it later to find where the return pass begins.
        Dim tai = pg.Count
        TrattiAndataIncisione = tai

        'inverti percorso
        'se layer faceDown inverte se opzione invertfacedown==true e se cucitotransizione: invertirà il gruppo sotto
        'se layer faceUp inverte se opzione invertfacefront==true e nn cucito transizione: invertirebbe il gruppo alto
        If Not ServerMode Then
            ' On face-down layers that are not boxes the lines are reversed when InvertCutFaceDown
            ' is off for non-V-cuts, or on for V-cuts. Every line is then mirrored in X.
            If LayerFaceDown(ap.Layer) And Not PassToCut.isBox Then
                If ((Not t.InvertCutFaceDown) And (Not ap.CutType = TypeOfCut.VCut)) Or ((t.InvertCutFaceDown) And (ap.CutType = TypeOfCut.VCut)) Then
                    ' Reversing the list alone would keep each line pointing forward, so each
                    ' line's start and end are swapped too, making the whole path run backwards.
                    pg.Reverse()

                    For i As Integer = 0 To pg.Count - 1 Step 1
                        Dim ancora As New Point(pg(i).StartPoint.X, pg(i).StartPoint.Y)
                        pg(i).StartPoint = New Point(pg(i).EndPoint.X, pg(i).EndPoint.Y)
                        pg(i).EndPoint = ancora
                    Next
                    invertito = Not invertito
                End If

                For i = 0 To pg.Count - 1
                    ' The mirror maps x to Width - x + 2*OffsetX, a reflection about Width/2 +
                    ' OffsetX. For Width 500, OffsetX 10 and x 100 the new x is 420.
                    pg(i).StartPoint = New Point(ConvertToMm(PassToCut.Width) - (pg(i).StartPoint.X - t.OffsetX) + t.OffsetX, pg(i).StartPoint.Y)
                    pg(i).EndPoint = New Point(ConvertToMm(PassToCut.Width) - (pg(i).EndPoint.X - t.OffsetX) + t.OffsetX, pg(i).EndPoint.Y)
                Next
                invertito = Not invertito

            End If


            ' Further reversals stack: face-up with InvertCutFaceUp (not for bevel), ReverseCut
            ' and Drop, and a non-conventional accessory each reverse the direction once more, so
            ' two of them cancel.
            If (Not LayerFaceDown(ap.Layer)) And t.InvertCutFaceUp And Not ap.CutType = TypeOfCut.Bevel Then
                invertito = Not invertito
                pg.Reverse()

                For i As Integer = 0 To pg.Count - 1 Step 1
                    Dim ancora As New Point(pg(i).StartPoint.X, pg(i).StartPoint.Y)
                    pg(i).StartPoint = New Point(pg(i).EndPoint.X, pg(i).EndPoint.Y)
                    pg(i).EndPoint = ancora
                Next
            End If
            If ap.CutType = TypeOfCut.ReverseCut Or ap.CutType = TypeOfCut.Drop Then
                invertito = Not invertito
                pg.Reverse()

                For i As Integer = 0 To pg.Count - 1 Step 1
                    Dim ancora As New Point(pg(i).StartPoint.X, pg(i).StartPoint.Y)
                    pg(i).StartPoint = New Point(pg(i).EndPoint.X, pg(i).EndPoint.Y)
                    pg(i).EndPoint = ancora
                Next
            End If

            If Not Acc.ConventionalCut Then
                invertito = Not invertito
                pg.Reverse()

                For i As Integer = 0 To pg.Count - 1 Step 1
                    Dim ancora As New Point(pg(i).StartPoint.X, pg(i).StartPoint.Y)
                    pg(i).StartPoint = New Point(pg(i).EndPoint.X, pg(i).EndPoint.Y)
                    pg(i).EndPoint = ancora
                Next
            End If
        End If

        'pg ora sono le linee da offsettare

        'offset partenza:arrivo in base a self angolo
        Dim sdang, adang As Double
        Dim off, ADoff As Double
        Dim intcer, ADcorreggio As Double
        Dim pev, nex, dist As Double
        Dim DEntrata, LEntrata As Double
        Dim OversizeRovescio As Double
        Dim FoamOff20, ADFoamOff20, CutOffVeloce, CutOffadVeloce, TotCorS, TotCorD As Double
        Dim FoamOff20Rot, ADFoamOff20Rot As String
        Dim correttLunghRot, ADcorrettLunghRot As Double

        If SpessoreCartone(MatCode(ap.Layer)) > CARTONE_RIFERIMENTO And SpessoreCartone(MatCode(ap.Layer)) > t.OvercutActivationHeight And Not LayerFaceDown(ap.Layer) And ap.CutType = TypeOfCut.Normal Or ap.CutType = TypeOfCut.internalcut Then
            Dim sospar, Stopario, tangol As Double
            sospar = SpessoreCartone(MatCode(ap.Layer))
            Stopario = t.StopAnticipatoOvercut / 10  '160412 in mm
            tangol = Tan(t.CuttingAngle * PI / 180)
        End If

        ' Each line is corrected at both ends against its neighbours. nex is the direction of the
        ' previous line and adang that of the next, wrapping at both ends because the path is
        ' treated as closed.
        For i As Integer = 0 To pg.Count - 1

            sdang = 0
            adang = 0
            ADoff = 0
            OversizeRovescio = 0
            ADcorreggio = 0
            intcer = 0
            off = 0
            DEntrata = 0
            LEntrata = 0
            FoamOff20 = 0
            ADFoamOff20 = 0
            ADcorrettLunghRot = 0
            FoamOff20Rot = ""
            ADFoamOff20Rot = ""
            CutOffadVeloce = 0
            CutOffVeloce = 0
            TotCorS = 0
            TotCorD = 0


            '-------prendo angolo tratto precedente, tratto in corso ed angolo tratto seguente
            pev = Direzione(pg(i).StartPoint, pg(i).EndPoint)
            dist = Utility.Distanza(pg(i).StartPoint, pg(i).EndPoint)
            If i = 0 Then
                nex = Direzione(pg(pg.Count - 1).StartPoint, pg(pg.Count - 1).EndPoint)
                dist = Utility.Distanza(pg(pg.Count - 1).StartPoint, pg(pg.Count - 1).EndPoint)
            Else
                nex = Direzione(pg(i - 1).StartPoint, pg(i - 1).EndPoint)
                dist = Utility.Distanza(pg(i - 1).StartPoint, pg(i - 1).EndPoint)
            End If
            If i = pg.Count - 1 Then
                adang = Direzione(pg(0).StartPoint, pg(0).EndPoint)
                dist = Utility.Distanza(pg(0).StartPoint, pg(0).EndPoint)
            Else
                adang = Direzione(pg(i + 1).StartPoint, pg(i + 1).EndPoint)
                dist = Utility.Distanza(pg(i + 1).StartPoint, pg(i + 1).EndPoint)
            End If

            ' On the client the start correction adds the tip correction to a linear-speed cutoff.
            ' The cutoff is skipped when the turn from the previous line is within
            ' ANG_CONT_TRATTO: with a threshold of 30, directions 10 and 350 differ by 340, which
            ' is above 330 and so counts as continuous.
            If Not ServerMode Then
                '-------calcolo misure da correggere all'inizio tratto
                off = CorrezionePartenzaPunta(nex, pev, ap.UtensileCode, ap.Layer, ap.CutType)  'offset da punta

                If (Math.Abs(pev - nex) <= ANG_CONT_TRATTO Or Math.Abs(pev - nex) > 360 - ANG_CONT_TRATTO) And pg.Count > 1 Then
                    '160816 modificato in modo da azzerare la velocità lineare solo quando c'è cambio di direzione, non più su tutti i micropunti
                    CutOffVeloce = 0
                Else
                    CutOffVeloce = CorrezionePartenza20(nex, pev, ap.UtensileCode, MatCode(ap.Layer), ap.CutType, ap.Layer, "") 'offset cutoff velocità lineare
                End If

                TotCorS = CutOffVeloce + FoamOff20 + off 'somme di tutte le correzioni
            Else
                ' In ServerMode the start is trimmed by the opening's Overcut, except at smooth
                ' joins in a path with more than one line.
                TotCorS = -ap.Overcut
                If (Math.Abs(pev - nex) <= ANG_CONT_TRATTO Or Math.Abs(pev - nex) > 360 - ANG_CONT_TRATTO) And pg.Count > 1 Then
                    TotCorS = 0
                End If

            End If
            ' Lines shorter than TRATTO_MINIMO_CORREZIONE_PARTENZA_ARRIVO get no start correction.
            If Utility.Distanza(pg(i).StartPoint, pg(i).EndPoint) < TRATTO_MINIMO_CORREZIONE_PARTENZA_ARRIVO Then
                TotCorS = 0
            End If
            ' A positive start correction longer than the line is limited to 90% of the line's
            ' length: a 2 mm line with a correction of 3 becomes 1.8, so the line keeps some
            ' length.
            If (TotCorS > 0) And (TotCorS > Utility.Distanza(pg(i).StartPoint, pg(i).EndPoint)) Then TotCorS = Utility.Distanza(pg(i).StartPoint, pg(i).EndPoint) * 0.9

            CorreggiPartenza(pg(i), TotCorS) 'esegue correzione partenza

            '-------calcolo misure da correggere alla fine tratto
            If Not ServerMode Then
                ' The end correction sums the tip correction, an overcut length correction applied
                ' only at real turns, and the linear-speed cutoff; ADFoamOff20 stays 0 here.
                intcer = CorrezioneArrivoPunta(pev, adang, ap.UtensileCode, ap.Layer, ap.CutType)

                If Math.Abs(pev - adang) <= ANG_CONT_TRATTO Or Math.Abs(pev - adang) > 360 - ANG_CONT_TRATTO Then
                    '160816 modificato come per l'avvio, azzerando solo se c'è cambio di direzione
                    ADcorrettLunghRot = 0
                Else
                    ADcorrettLunghRot = CorrezioneArrivoOvercut(pev, adang, t, ap.Layer, ap.CutType)
                End If
                If (Math.Abs(pev - adang) <= ANG_CONT_TRATTO Or Math.Abs(pev - adang) > 360 - ANG_CONT_TRATTO) And pg.Count > 1 Then
                    '160816 modificato in modo da azzerare la velocità lineare solo quando c'è cambio di direzione, non più su tutti i micropunti
                    CutOffadVeloce = 0
                Else
                    CutOffadVeloce = CorrezioneArrivo20(pev, adang, ap.UtensileCode, MatCode(ap.Layer), ap.CutType, ap.Layer, "")
                End If
                TotCorD = CutOffadVeloce + ADFoamOff20 + intcer + ADcorrettLunghRot
            Else
                TotCorD = ap.Overcut
                If (Math.Abs(pev - adang) <= ANG_CONT_TRATTO Or Math.Abs(pev - adang) > 360 - ANG_CONT_TRATTO) Then TotCorD = 0
            End If


            ' A negative end correction that would shorten past the start is limited to 90% of the
            ' line's length, mirroring the start clamp.
            If TotCorD < 0 And Math.Abs(TotCorD) > Utility.Distanza(pg(i).StartPoint, pg(i).EndPoint) Then TotCorD = -Utility.Distanza(pg(i).StartPoint, pg(i).EndPoint) * 0.9
            CorreggiArrivo(pg(i), TotCorD)

        Next
        'end offset partenza:arrivo in base a self angolo

        If p.Figures.Count = 2 Then
            ' The second figure is the return pass of a V-groove or V-cut. When the figure is open
            ' its lines are taken in order from its start.
            Dim pgr As New List(Of LineGeometry)
            If FiguraNonChiusa(opf) = True Then
                pgr.Add(New LineGeometry(p.Figures(1).StartPoint, DirectCast(p.Figures(1).Segments(0), LineSegment).Point))
                For i As Integer = 0 To p.Figures(1).Segments.Count - 2
                    pgr.Add(New LineGeometry(DirectCast(p.Figures(1).Segments(i), LineSegment).Point, DirectCast(p.Figures(1).Segments(i + 1), LineSegment).Point))
                Next
            Else
                'eliminare gli ultimi punti simmetrici [130827]
                Dim toelim As New List(Of LineSegment)
                ' On closed return passes, segments whose end lies within 0.05 of the previous
                ' point are removed first. The remaining points are then walked backwards, ending
                ' at the start point.
                For il = 0 To p.Figures(1).Segments.Count - 1
                    If il = 0 Then
                        If Utility.Distanza(p.Figures(1).StartPoint, DirectCast(p.Figures(1).Segments(0), LineSegment).Point) < 0.05 Then
                            toelim.Add(p.Figures(1).Segments(il))
                        End If
                    Else
                        If Utility.Distanza(DirectCast(p.Figures(1).Segments(il - 1), LineSegment).Point, DirectCast(p.Figures(1).Segments(il), LineSegment).Point) < 0.05 Then
                            toelim.Add(p.Figures(1).Segments(il))
                        End If
                    End If

                Next
                For Each ls As LineSegment In toelim
                    p.Figures(1).Segments.Remove(ls)
                Next
                For il = p.Figures(1).Segments.Count - 1 To 1 Step -1
                    pgr.Add(New LineGeometry(DirectCast(p.Figures(1).Segments(il), LineSegment).Point, DirectCast(p.Figures(1).Segments(il - 1), LineSegment).Point))
                Next
                pgr.Add(New LineGeometry(DirectCast(p.Figures(1).Segments(0), LineSegment).Point, p.Figures(1).StartPoint))
            End If

            ' The return pass gets the same face-down reversal and X mirror as the outward pass,
            ' followed by the face-up and accessory reversals.
            If LayerFaceDown(ap.Layer) And Not PassToCut.isBox Then
                If ((Not t.InvertCutFaceDown) And (Not ap.CutType = TypeOfCut.VCut)) Or ((t.InvertCutFaceDown) And (ap.CutType = TypeOfCut.VCut)) Then
                    pgr.Reverse()

                    For i As Integer = 0 To pgr.Count - 1 Step 1
                        Dim ancora As New Point(pgr(i).StartPoint.X, pgr(i).StartPoint.Y)
                        pgr(i).StartPoint = New Point(pgr(i).EndPoint.X, pgr(i).EndPoint.Y)
                        pgr(i).EndPoint = ancora
                    Next


                End If

                For i = 0 To pgr.Count - 1
                    pgr(i).StartPoint = New Point(ConvertToMm(PassToCut.Width) - (pgr(i).StartPoint.X - t.OffsetX) + t.OffsetX, pgr(i).StartPoint.Y)
                    pgr(i).EndPoint = New Point(ConvertToMm(PassToCut.Width) - (pgr(i).EndPoint.X - t.OffsetX) + t.OffsetX, pgr(i).EndPoint.Y)
                Next

            End If


            If Not LayerFaceDown(ap.Layer) And t.InvertCutFaceUp And Not ap.CutType = TypeOfCut.Bevel Then
                invertito = Not invertito
                pgr.Reverse()

                For i As Integer = 0 To pgr.Count - 1 Step 1
                    Dim ancora As New Point(pgr(i).StartPoint.X, pgr(i).StartPoint.Y)
                    pgr(i).StartPoint = New Point(pgr(i).EndPoint.X, pgr(i).EndPoint.Y)
                    pgr(i).EndPoint = ancora
                Next


            End If

            If Not Acc.ConventionalCut Then
                invertito = Not invertito
                pgr.Reverse()

                For i As Integer = 0 To pgr.Count - 1 Step 1
                    Dim ancora As New Point(pgr(i).StartPoint.X, pgr(i).StartPoint.Y)
                    pgr(i).StartPoint = New Point(pgr(i).EndPoint.X, pgr(i).EndPoint.Y)
                    pgr(i).EndPoint = ancora
                Next
            End If

            ' Return-pass corners receive only the linear-speed cutoff corrections, with the same
            ' short-line and 90% clamps as the outward pass.
            For i As Integer = 0 To pgr.Count - 1
                FoamOff20 = 0
                ADFoamOff20 = 0
                pev = Direzione(pgr(i).StartPoint, pgr(i).EndPoint)
                dist = Utility.Distanza(pgr(i).StartPoint, pgr(i).EndPoint)
                If i = 0 Then
                    nex = Direzione(pgr(pgr.Count - 1).StartPoint, pgr(pgr.Count - 1).EndPoint)
                    dist = Utility.Distanza(pgr(pgr.Count - 1).StartPoint, pgr(pgr.Count - 1).EndPoint)
                Else
                    nex = Direzione(pgr(i - 1).StartPoint, pgr(i - 1).EndPoint)
                    dist = Utility.Distanza(pgr(i - 1).StartPoint, pgr(i - 1).EndPoint)
                End If
                If i = pgr.Count - 1 Then
                    adang = Direzione(pgr(0).StartPoint, pgr(0).EndPoint)
                    dist = Utility.Distanza(pgr(0).StartPoint, pgr(0).EndPoint)
                Else
                    adang = Direzione(pgr(i + 1).StartPoint, pgr(i + 1).EndPoint)
                    dist = Utility.Distanza(pgr(i + 1).StartPoint, pgr(i + 1).EndPoint)
                End If

                If (Math.Abs(pev - nex) <= ANG_CONT_TRATTO Or Math.Abs(pev - nex) > 360 - ANG_CONT_TRATTO) And pg.Count > 1 Then
                    CutOffVeloce = 0
                Else
                    CutOffVeloce = CorrezionePartenza20(nex, pev, ap.UtensileCode, MatCode(ap.Layer), ap.CutType, ap.Layer, "") 'offset cutoff velocità lineare
                End If

                TotCorS = CutOffVeloce + FoamOff20
                If Utility.Distanza(pgr(i).StartPoint, pgr(i).EndPoint) < TRATTO_MINIMO_CORREZIONE_PARTENZA_ARRIVO Then
                    TotCorS = 0
                End If

                If (TotCorS > 0) And (TotCorS > Utility.Distanza(pgr(i).StartPoint, pgr(i).EndPoint)) Then TotCorS = Utility.Distanza(pgr(i).StartPoint, pgr(i).EndPoint) * 0.9

                CorreggiPartenza(pgr(i), TotCorS)
                'arrivo

                If (Math.Abs(pev - adang) <= ANG_CONT_TRATTO Or Math.Abs(pev - adang) > 360 - ANG_CONT_TRATTO) And pg.Count > 1 Then
                    CutOffadVeloce = 0
                Else
                    CutOffadVeloce = CorrezioneArrivo20(pev, adang, ap.UtensileCode, MatCode(ap.Layer), ap.CutType, ap.Layer, "")
                End If

                TotCorD = CutOffadVeloce + ADFoamOff20
                If Utility.Distanza(pgr(i).StartPoint, pgr(i).EndPoint) < TRATTO_MINIMO_CORREZIONE_PARTENZA_ARRIVO Then
                    TotCorD = 0
                End If
                If (TotCorD < 0) And Math.Abs(TotCorD) > Utility.Distanza(pgr(i).StartPoint, pgr(i).EndPoint) Then
                    TotCorD = -Utility.Distanza(pgr(i).StartPoint, pgr(i).EndPoint) * 0.9
                End If
                CorreggiArrivo(pgr(i), TotCorD)

            Next

            ' The return lines are appended after the outward ones, so pg indices from tai onward
            ' belong to the second pass.
            For i As Integer = 0 To pgr.Count - 1
                pg.Add(pgr(i))
            Next
            Dim ttaic As Integer = pgr.Count

        End If
        '160922 sposto qua l'applicazione overcut in modo da farlo a tutte le figure su tutti i layer e in macchine trad inverso
        'end offset partenza:arrivo in base a self angolo

        Dim OverCutCount As Integer

        If Not ServerMode Then
            ' The overcut repeats the first lines of a closed figure so the cut overlaps its
            ' start. It applies only off ServerMode, when PrimoAngolo is -100, slow descent is not
            ' disabled, the tool can make normal cuts and the cut type is one of those listed.
            If Not FiguraNonChiusa(opf) And (PrimoAngolo(opf) = -100 And Not DisabilitaDiscesaLenta(ap.Layer, ap.UtensileCode)) And Utility.CanCut(t, TypeOfCut.Normal) And (ap.CutType = TypeOfCut.Normal Or ap.CutType = TypeOfCut.ReverseCut Or ap.CutType = TypeOfCut.Drop Or ap.CutType = TypeOfCut.internalcut Or ap.CutType = TypeOfCut.VGroove Or ap.CutType = TypeOfCut.PartialCut) Then

                ' Without slow-descent handling, one sixteenth of the original segment count is
                ' repeated; the division result is rounded to an Integer, so 48 segments give 3.
                OverCutCount = opf.Segments.Count / 16
                If GestitaDiscesaLenta() Then
                    ' With slow-descent handling the overcut is a length: the opening's
                    ' OvalOvercut in millimetres, or the global setting when that is negative. It
                    ' is tripled above 2.5 mm thickness and doubled above 1.8, so 5 mm becomes 15
                    ' mm on a 3 mm sheet.
                    Dim lenOversizeFoam As Double = Millimetri(ap.OvalOvercut) 'in mm  '160826 prendo il valore dalla macchina
                    If lenOversizeFoam < 0 Then lenOversizeFoam = LavorazioneShared.VSettings.OvalOvercutLenght  'path che non aveva quotatura cut OvalOvercut 

                    If SpessoreCartone(MatCode(ap.Layer)) > 2.5 Then
                        lenOversizeFoam = lenOversizeFoam * 3
                    Else
                        If SpessoreCartone(MatCode(ap.Layer)) > 1.8 Then lenOversizeFoam = lenOversizeFoam * 2
                    End If

                    Dim tot As Double
                    OverCutCount = 0
                    ' Segment lengths of the original figure are summed from its start until the
                    ' target length is reached, counting how many segments that takes. The count
                    ' is then capped at pg.Count so the copying loop stays in range.
                    While tot < lenOversizeFoam And OverCutCount < opf.Segments.Count
                        If OverCutCount = 0 Then
                            tot += Utility.Distanza(opf.StartPoint, DirectCast(opf.Segments(0), LineSegment).Point)
                        Else
                            tot += Utility.Distanza(DirectCast(opf.Segments(OverCutCount), LineSegment).Point, DirectCast(opf.Segments(OverCutCount - 1), LineSegment).Point)
                        End If

                        OverCutCount += 1
                    End While
                    If OverCutCount > pg.Count Then OverCutCount = pg.Count
                End If


                ' For a V-groove, each pass repeats its own first lines, up to 20 mm or a quarter
                ' of all lines. The outward copies are inserted right after the outward pass and
                ' TrattiAndataIncisione grows to include them; the return copies go at the very
                ' end.
                If (ap.CutType = TypeOfCut.VGroove) Then
                    Dim pgr1 As New List(Of LineGeometry)
                    Dim pgr2 As New List(Of LineGeometry)

                    Dim totl As Double
                    OverCutCount = 0
                    While totl < 20 AndAlso OverCutCount < pg.Count / 4
                        totl += Utility.Distanza(pg(OverCutCount).StartPoint, pg(OverCutCount).EndPoint)
                        OverCutCount += 1
                    End While
                    For i As Integer = 0 To OverCutCount - 1
                        pgr1.Add(pg(i).Clone)
                    Next

                    totl = 0
                    OverCutCount = 0
                    While totl < 20 AndAlso OverCutCount < pg.Count / 4
                        totl += Utility.Distanza(pg(tai + OverCutCount).StartPoint, pg(tai + OverCutCount).EndPoint)
                        OverCutCount += 1
                    End While
                    For i As Integer = 0 To OverCutCount - 1
                        pgr2.Add(pg(tai + i).Clone)
                    Next

                    pg.InsertRange(tai, pgr1)
                    TrattiAndataIncisione += pgr1.Count
                    pg.AddRange(pgr2)


                Else

                    ' Other cut types repeat the first OverCutCount lines at the end. Clones are
                    ' added so the origin shift below moves each entry once; the same instance
                    ' listed twice would be shifted twice.
                    For i As Integer = 0 To OverCutCount - 1
                        pg.Add(pg(i).Clone)
                    Next

                End If
            Else
                'END APPLICA OVERCUT

                If (t.RecutAtEnd > 0) And FiguraNonChiusa(opf) = False And PrimoAngolo(opf) = -100 And Utility.CanCut(t, TypeOfCut.Normal) And (ap.CutType = TypeOfCut.Normal Or ap.CutType = TypeOfCut.ReverseCut Or ap.CutType = TypeOfCut.Drop Or ap.CutType = TypeOfCut.internalcut) Then '180327 esteso anche al crimping
                    Dim lenOversize As Double = t.RecutAtEnd '160826 prendo il valore dalla macchina
                    Dim tot As Double
                    OverCutCount = 0
                    While tot < lenOversize And OverCutCount < opf.Segments.Count
                        If OverCutCount = 0 Then
                            tot += Utility.Distanza(opf.StartPoint, DirectCast(opf.Segments(0), LineSegment).Point)
                        Else
                            tot += Utility.Distanza(DirectCast(opf.Segments(OverCutCount), LineSegment).Point, DirectCast(opf.Segments(OverCutCount - 1), LineSegment).Point)
                        End If

                        OverCutCount += 1
                    End While

                    If OverCutCount > pg.Count Then OverCutCount = pg.Count
                End If

                For i As Integer = 0 To OverCutCount - 1
                    pg.Add(pg(i).Clone)
                Next
            End If
        End If

        'end Applica l'overcut
        'pg ora sono le linee corrette

        For Each l As LineGeometry In pg
            ' Every line, overcut copies included, is moved by the sheet origin converted to
            ' millimetres, placing the path in machine coordinates.
            l.StartPoint = New Point(l.StartPoint.X + ConvertToMm(PassToCut.Origin.X), l.StartPoint.Y + ConvertToMm(PassToCut.Origin.Y))
            l.EndPoint = New Point(l.EndPoint.X + ConvertToMm(PassToCut.Origin.X), l.EndPoint.Y + ConvertToMm(PassToCut.Origin.Y))
        Next

        ' With InvertedVGroove enabled, the list is rotated so the return pass and its overcut
        ' come first and the outward pass follows, using TrattiAndataIncisione as the split point.
        If VSettings.InvertedVGroove And ap.CutType = TypeOfCut.VGroove And (Not ServerMode) Then
            Dim togli1 As New List(Of LineGeometry)
            For i As Integer = TrattiAndataIncisione To pg.Count - 1
                togli1.Add(pg(i))
            Next
            For i As Integer = 0 To TrattiAndataIncisione - 1
                togli1.Add(pg(i))
            Next
            Return togli1
        Else
            Return pg
        End If



    End Function

End Class
