' Builds a large V-groove pass element around the current selection, and rebuilds one that already
' exists. DrawLargeVG takes margins and a reveal from the form and follows one of two paths. On
' the Outline path it merges the selected outlines with Clipper and offsets the result into a V000
' template. Otherwise it wraps the reference bounds in an S001 rectangle or an S002 shape, which
' is either a square margin or an ellipse. redrawLargeVG captures a groove's geometry, label and
' reveal, deletes it, reselects the elements lying fully inside its old shape, derives the margins
' from them and calls DrawLargeVG again. Both methods share SelectedPassElements, MyPassP and
' CanvasPP, and both rely on a freshly drawn element being the last child of CanvasPP.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports System.Xml.Linq
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports System.Printing
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioClass.Utility
Imports VBZipFile
Imports System.Windows.Xps
Imports System.Windows.Xps.Serialization
Imports System.Windows.Xps.Packaging
Imports Create.topasGraficheConverter
Imports Create.SvgToXaml
Imports pco.Miscellaneous
Imports System.Xml.Serialization
Imports System.IO.Ports
Imports MyTextBox
Imports _0_WPFLibrary
Imports ClipperLib

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Variables"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Draws nothing unless the form was confirmed and at least one pass element is selected,
    ''' because the first selection supplies the default tool and the selection supplies the bounds
    ''' or outlines.
    ''' </summary>
    Private Sub DrawLargeVG(ByVal frm As frmLarveVgroove)
        If frm.ok = True And SelectedPassElements.Count >= 1 Then
            SetZindex()
            Dim Distances As New List(Of Double)

            ' The undo step is recorded before anything is added or deselected, so undoing returns
            ' to the state with the original selection and no groove.
            addStepToUndoRedoList(True)

            UNDO = False
            Dim ReferenceBounds As Rect
            ' The reference bounds come from the top or bottom layer of the selection, as set in
            ' VSettings. The S001, S002 and ellipse templates are positioned from these bounds.
            If VSettings.ReferencedLayer = "Top" Then
                ReferenceBounds = MultiSelectBoundReal(False)
            Else
                ReferenceBounds = MultiSelectBottomBoundReal(False)
            End If

            ' The Outline template follows the real shape of the selection instead of a bounding
            ' box.
            If frm.Template = "Outline" Then
                'Creo una geometria cone le outline delle geometrie selezionate

                '2) Calcolo OutLine

                Dim OutLayer As New List(Of List(Of IntPoint))


                For Each pel As PassElement In SelectedPassElements
                    ' Template geometry and bounds are refreshed first, so the last aperture's
                    ' GeoDraw reflects the element's current position.
                    pel.UpdateTemplateGeometry()
                    pel.UpdatePositionAndBounds()

                    Dim geo As PathGeometry = CType(pel.Apertures(pel.Apertures.Count - 1).GeoDraw.Geometry, PathGeometry)


                    Dim pts As New List(Of IntPoint)

                    ' Each figure becomes one Clipper path, with coordinates scaled by 10000 to
                    ' integers. The loop casts every segment to LineSegment, so only polyline
                    ' figures are handled.
                    For curfig As Integer = 0 To geo.Figures.Count - 1
                        pts.Add(New IntPoint(geo.Figures(curfig).StartPoint.X * 10000, geo.Figures(curfig).StartPoint.Y * 10000))
                        For Each seg As LineSegment In geo.Figures(curfig).Segments
                            pts.Add(New IntPoint(seg.Point.X * 10000, seg.Point.Y * 10000))
                        Next
                        OutLayer.Add(pts)

                        ' A new list is needed because OutLayer keeps a reference to the path just
                        ' added, and reusing it would alter that path.
                        pts = New List(Of IntPoint)
                        pts.Clear()


                    Next

                Next

                Dim c As Clipper = New Clipper(0)
                c.AddPaths(OutLayer, PolyType.ptSubject, True)
                ' Once Clipper holds the subject paths, OutLayer is reused as the output of the
                ' union.
                OutLayer.Clear()
                ' The NonZero union merges overlapping outlines into single contours, so the
                ' offset below produces one groove around touching elements instead of one per
                ' element.
                c.Execute(ClipType.ctUnion, OutLayer, PolyFillType.pftNonZero, PolyFillType.pftNonZero)

                '6) DISEGNO LARGE VG

                Dim PolyResult1 As New List(Of List(Of IntPoint))
                Dim PolyResult2 As New List(Of List(Of IntPoint))

                ' The miter limit of 10 keeps offset corners sharp unless the miter would reach
                ' more than ten times the offset distance.
                Dim ptr As New ClipperOffset(10, 300 / VSettings.ConvertFactor)
                ptr.AddPaths(OutLayer, JoinType.jtMiter, EndType.etClosedPolygon)

                Dim dist As Double = frm.distance
                Dim prec As Double = 10000

                ' Both offsets use the same 10000 scale as the input. For example, distance 3 and
                ' reveal 2 give deltas of 30000 and 50000: the groove line and a wider reveal
                ' line.
                ptr.Execute(PolyResult1, dist * prec)
                ptr.Execute(PolyResult2, (dist + frm.reveal) * prec)

                Dim p As Point
                Dim TempPts As New List(Of Point)
                Dim vet_geo As New List(Of PathGeometry)
                Dim layer As New List(Of Short)

                ' One layer entry is added for the groove and a second one when a reveal exists,
                ' both taken from GetMaxLayer.
                layer.Add(FunzioniGeneriche.GetMaxLayer)
                If frm.reveal <> 0 Then
                    layer.Add(FunzioniGeneriche.GetMaxLayer)
                End If
                Dim TypeOfCutting As New List(Of TypeOfCut)
                Dim ToolList As New List(Of String)

                ' With a reveal the groove is cut as Scrapw, otherwise as Scrap. The first
                ' selected element's tool is kept when CanCut accepts it for that cut, and
                ' otherwise the default tool for the cut type is used.
                If frm.reveal <> 0 Then
                    TypeOfCutting.Add(TypeOfCut.Scrapw)
                    If CanCut(FunzioniGeneriche.GetToolByCode(SelectedPassElements(0).Apertures(0).UtensileCode), TypeOfCut.Scrapw) Then
                        ToolList.Add(SelectedPassElements(0).Apertures(0).UtensileCode)
                    Else
                        ToolList.Add(GetToolDefaultPerTipoTaglio(TypeOfCut.Scrapw))
                    End If
                Else
                    TypeOfCutting.Add(TypeOfCut.Scrap)
                    If CanCut(FunzioniGeneriche.GetToolByCode(SelectedPassElements(0).Apertures(0).UtensileCode), TypeOfCut.Scrap) Then
                        ToolList.Add(SelectedPassElements(0).Apertures(0).UtensileCode)
                    Else
                        ToolList.Add(GetToolDefaultPerTipoTaglio(TypeOfCut.Scrap))
                    End If
                End If

                ' Deselecting here lets the new groove become the only selection once it is drawn.
                DeselectAll()

                Dim gTemp As New PathGeometry
                Dim f As PathFigure
                vet_geo.Clear()
                ' Each offset contour is scaled back by 1/10000 into a closed PathFigure. A final
                ' segment back to the start point closes it explicitly, and all figures go into
                ' one geometry.
                For iFig As Integer = 0 To PolyResult1.Count - 1
                    TempPts.Clear()
                    For Each pt As IntPoint In PolyResult1.Item(iFig)
                        p = New Point(pt.X / prec, pt.Y / prec)
                        TempPts.Add(p)
                    Next

                    f = New PathFigure
                    f.StartPoint = TempPts(0)
                    For ip As Integer = 1 To TempPts.Count - 1
                        f.Segments.Add(New LineSegment(TempPts(ip), True))
                    Next
                    f.Segments.Add(New LineSegment(TempPts(0), True))
                    gTemp.Figures.Add(f)
                Next

                vet_geo.Add(gTemp)
                Dim v As New V000(vet_geo)
                v.LargeVG = True
                Dim pass As New PassElement(v, layer, TypeOfCutting, ToolList)
                ' Str gives an invariant, space-prefixed number, so distance 5 and reveal 2
                ' produce "LVG#D 5#R 2". redrawLargeVG splits on # and trims to read the values
                ' back.
                pass.InfoLabel = "LVG#D" & Str(dist) & "#R" & Str(frm.reveal)
                pass.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                MyPassP.PassElements.Add(pass)

                ' Draw appends the visual to CanvasPP, so the last child is the element just
                ' created.
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)

                ' The reveal outline is a separate Cut element built the same way from the wider
                ' offset.
                If frm.reveal <> 0 Then

                    vet_geo.Clear()
                    gTemp = New PathGeometry
                    TypeOfCutting.Clear()
                    ToolList.Clear()
                    TypeOfCutting.Add(TypeOfCut.Cut)
                    If CanCut(FunzioniGeneriche.GetToolByCode(SelectedPassElements(0).Apertures(0).UtensileCode), TypeOfCut.Cut) Then
                        ToolList.Add(SelectedPassElements(0).Apertures(0).UtensileCode)
                    Else
                        ToolList.Add(GetToolDefaultPerTipoTaglio(TypeOfCut.Cut))
                    End If
                    For iFig As Integer = 0 To PolyResult2.Count - 1
                        TempPts.Clear()
                        For Each pt As IntPoint In PolyResult2.Item(iFig)
                            p = New Point(pt.X / prec, pt.Y / prec)
                            TempPts.Add(p)
                        Next

                        f = New PathFigure
                        f.StartPoint = TempPts(0)
                        For ip As Integer = 1 To TempPts.Count - 1
                            f.Segments.Add(New LineSegment(TempPts(ip), True))
                        Next
                        f.Segments.Add(New LineSegment(TempPts(0), True))
                        gTemp.Figures.Add(f)
                    Next

                    vet_geo.Add(gTemp)
                    v = New V000(vet_geo)
                    v.LargeVG = True
                    pass = New PassElement(v, layer, TypeOfCutting, ToolList)
                    pass.InfoLabel = "LVG#D" & Str(dist) & "#R" & Str(frm.reveal)
                    pass.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(pass)

                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                    ' The groove and the reveal outline are both selected at this point, so
                    ' cmdGroup_Click groups them together.
                    cmdGroup_Click(Me, Nothing)
                End If

            Else

                ' GeoObj is declared as Object because it holds either an S001 or an S002; the
                ' LargeVG property is set late-bound.
                Dim GeoObj As Object
                If frm.Template = "S001" Then
                    Dim tlp As Point = ReferenceBounds.BottomLeft
                    ' The S001 frame extends distanceL to the left and distanceB upward from the
                    ' bounds. Its height adds distance and distanceB, its width adds distanceL and
                    ' distanceR.
                    Dim x0 As Double = tlp.X - frm.distanceL
                    Dim tlp2 As Point = ReferenceBounds.TopLeft
                    Dim y0 As Double = tlp2.Y - frm.distanceB
                    Dim W As Double = frm.distanceL + frm.distanceR + ReferenceBounds.Width
                    Dim H As Double = frm.distance + frm.distanceB + ReferenceBounds.Height

                    ' The reveal becomes the single inner distance, and the count passed is the
                    ' number of distances plus one.
                    If frm.reveal <> 0 Then
                        Distances.Add(frm.reveal)
                    End If
                    GeoObj = New S001(W, H, Distances.Count + 1, Distances, x0, y0)
                ElseIf SelectedPassElements.Count = 1 And SelectedPassElements(0).TemplateCode.ToUpper = "S002" Then
                    ' A single selected S002 gets a frame with the same margin on all four sides.
                    Dim W As Double = frm.distance * 2 + ReferenceBounds.Width
                    Dim H As Double = frm.distance * 2 + ReferenceBounds.Height
                    Dim tlp As Point = ReferenceBounds.BottomLeft
                    Dim x0 As Double = tlp.X - frm.distance
                    Dim tlp2 As Point = ReferenceBounds.TopLeft
                    Dim y0 As Double = tlp2.Y - frm.distance

                    If frm.reveal <> 0 Then
                        Distances.Add(frm.reveal)
                    End If
                    GeoObj = New S002(W, H, Distances.Count + 1, Distances, x0, y0)
                Else
                    'Apertura ellittica

                    Dim slope As Double = ReferenceBounds.Width / ReferenceBounds.Height
                    ' These are the half-sizes of the bounds plus the margin, that is the corner
                    ' point the ellipse must pass through.
                    Dim someW As Double = (ReferenceBounds.Width / 2) + frm.distance
                    Dim someH As Double = (ReferenceBounds.Height / 2) + frm.distance

                    ' H is the semi-axis of an ellipse with the bounds' aspect ratio that passes
                    ' through (someW, someH). For bounds 40x20 and distance 5: slope 2, someW 25,
                    ' someH 15, H = sqrt(4*225+625)/2 ≈ 19.53, W ≈ 39.05, and 625/1525 + 225/381.3
                    ' ≈ 1.
                    Dim H As Double = Math.Sqrt(((Math.Pow(slope, 2) * Math.Pow(someH, 2)) + Math.Pow(someW, 2))) / slope
                    Dim W As Double = slope * H
                    ' The origin is the centre of the bounds minus the semi-axes. Only after that
                    ' are W and H doubled into full sizes.
                    Dim x0 As Double = ReferenceBounds.TopLeft.X + (ReferenceBounds.Width / 2) - W
                    Dim y0 As Double = ReferenceBounds.TopLeft.Y + (ReferenceBounds.Height / 2) - H

                    W = W * 2
                    H = H * 2

                    If frm.reveal <> 0 Then
                        Distances.Add(frm.reveal)
                    End If
                    GeoObj = New S002(W, H, Distances.Count + 1, Distances, x0, y0)

                End If
                GeoObj.LargeVG = True


                Dim TypeList As New List(Of TypeOfCut)
                Dim UtensiliList As New List(Of String)
                ' The cut types and tools must stay in the same order: the Scrapw groove first,
                ' then the Cut reveal.
                If frm.reveal <> 0 Then

                    TypeList.Add(TypeOfCut.Scrapw)
                    TypeList.Add(TypeOfCut.Cut)
                    If CanCut(FunzioniGeneriche.GetToolByCode(SelectedPassElements(0).Apertures(0).UtensileCode), TypeOfCut.Scrapw) Then
                        UtensiliList.Add(SelectedPassElements(0).Apertures(0).UtensileCode)
                    Else
                        UtensiliList.Add(GetToolDefaultPerTipoTaglio(TypeOfCut.Scrapw))
                    End If
                    If CanCut(FunzioniGeneriche.GetToolByCode(SelectedPassElements(0).Apertures(0).UtensileCode), TypeOfCut.Cut) Then
                        UtensiliList.Add(SelectedPassElements(0).Apertures(0).UtensileCode)
                    Else
                        UtensiliList.Add(GetToolDefaultPerTipoTaglio(TypeOfCut.Cut))
                    End If
                Else
                    TypeList.Add(TypeOfCut.Scrap)
                    If CanCut(FunzioniGeneriche.GetToolByCode(SelectedPassElements(0).Apertures(0).UtensileCode), TypeOfCut.Scrap) Then
                        UtensiliList.Add(SelectedPassElements(0).Apertures(0).UtensileCode)
                    Else
                        UtensiliList.Add(GetToolDefaultPerTipoTaglio(TypeOfCut.Scrap))
                    End If
                End If

                Dim layers As New List(Of Short)
                layers.Add(FunzioniGeneriche.GetMaxLayer)
                If frm.reveal <> 0 Then
                    layers.Add(FunzioniGeneriche.GetMaxLayer)
                End If

                Dim PelS002 As New PassElement(GeoObj, layers, TypeList, UtensiliList)
                PelS002.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                MyPassP.PassElements.Add(PelS002)

            End If
            ' The new groove is selected so the interface update and AutoSize work on it.
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)

            AggiornaInterfaccia()
            AutoSize(False)
            SetZindex()

        End If
    End Sub

    ''' <summary>
    ''' Expects the first selected element to be a large V-groove. It is deleted, its contents are
    ''' reselected, and the groove is redrawn from margins recomputed against them.
    ''' </summary>
    Private Sub redrawLargeVG()
        Dim nome As String = SelectedPassElements(0).TemplateCode.ToUpper
        SelectedPassElements(0).UpdatePositionAndBounds()

        SelectedPassElements(0).UpdateTemplateGeometry()
        Dim PGeo As PathGeometry = New PathGeometry
        ' Both the screen geometry and the real geometry are cloned before cmdElimina_Click
        ' removes the element, so they stay available afterwards.
        PGeo = SelectedPassElements(0).Apertures(0).GeoDrawVideo.Geometry.Clone

        Dim PGeof As PathGeometry = New PathGeometry
        PGeof = SelectedPassElements(0).Apertures(0).GeoDraw.Geometry.Clone

        Dim InfoLabel As String = SelectedPassElements(0).InfoLabel


        Dim reveal As Double = 0
        ' The reveal is the template's first inner distance, or zero when it has none.
        If SelectedPassElements(0).ObjTemplate.distances.count > 0 Then
            reveal = SelectedPassElements(0).ObjTemplate.distances(0)
        End If
        Dim dL As Double = 0
        Dim dB As Double = 0
        Dim dR As Double = 0
        Dim dT As Double = 0

        cmdElimina_Click(Me, Nothing)

        DeselectAll()
        Dim IsSimilarDetected As Boolean = False
        ' An element is reselected only when every one of its aperture screen geometries lies
        ' fully inside the old groove's fill.
        For Each pel As PassElement In MyPassP.PassElements
            Dim tmpB As Boolean = True
            For Each ap As Apertura In pel.Apertures
                If PGeo.FillContainsWithDetail(ap.GeoDrawVideo.Geometry) <> IntersectionDetail.FullyContains Then
                    tmpB = False
                    Exit For
                End If
            Next
            If tmpB = True Then
                IsSimilarDetected = True
                SelectedPassElements.Add(pel)
            End If
        Next

        If IsSimilarDetected Then
            If nome = "S001" Then
                'REPOSITION DISTANCES

                dB = Format(Math.Abs(MultiSelectBoundReal(False).Bottom - PGeof.Bounds.Bottom), VSettings.FormatString)
                ' For S001, each margin is the absolute gap between the reselected bounds and the
                ' old frame on that side, formatted with VSettings.FormatString and converted back
                ' to Double.
                dR = Format(Math.Abs(MultiSelectBoundReal(False).Right - PGeof.Bounds.Right), VSettings.FormatString)
                dL = Format(Math.Abs(MultiSelectBoundReal(False).Left - PGeof.Bounds.Left), VSettings.FormatString)
                dT = Format(Math.Abs(MultiSelectBoundReal(False).Top - PGeof.Bounds.Top), VSettings.FormatString)


            ElseIf nome = "S002" Then
                'Se c'è solo una s002 precedente
                If SelectedPassElements.Count = 1 And SelectedPassElements(0).TemplateCode.ToUpper = "S002" Then
                    'measure distance
                    dB = Distanza(CType(SelectedPassElements(0).Apertures(SelectedPassElements(0).Apertures.Count - 1).GeoDrawVideo.Geometry, PathGeometry).Figures(0).StartPoint, PGeo.Figures(0).StartPoint)
                    ' The gap between start points is measured on screen geometry, so XReal
                    ' converts it to real units before formatting.
                    dB = Format(XReal(dB, CanvasPP, MyPassP.Width), VSettings.FormatString)

                Else
                    ' Without a single inner S002 the margin falls back to the default in
                    ' VSettings.LayerDistances.
                    dB = VSettings.LayerDistances
                End If
            Else

                ' Outline grooves store their values only in InfoLabel. Part 1 ("D 5") gives the
                ' distance used for all four sides, and part 2 gives the reveal.
                dB = Double.Parse(InfoLabel.Split("#"c)(1).Replace("D", "").Trim, Globalization.CultureInfo.InvariantCulture)
                dT = dB
                dR = dB
                dL = dB

                reveal = Double.Parse(InfoLabel.Split("#"c)(2).Replace("R", "").Trim, Globalization.CultureInfo.InvariantCulture)
            End If
            Dim f As New frmLarveVgroove
            ' The form is opened with the recovered values and passed to DrawLargeVG, which
            ' redraws only if the form reports ok.
            f.Open(reveal, dB, dT, dR, dL, nome)
            SetZindex()
            DrawLargeVG(f)

        End If
    End Sub

#End Region

End Class
