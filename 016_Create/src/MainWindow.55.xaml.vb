' Turns a drawing tree imported from SVG into cut elements on the CanvasPP canvas, recursing
' through containers down to each GeometryDrawing. Rectangle, ellipse, path and line geometries
' are rebuilt as line-segment PathGeometry scaled by CF, and any non-identity transform is then
' applied. Each resulting figure is cleaned of zero-length segments, dropped if degenerate or
' under 0.1 mm, closed if nearly closed, and wrapped in a PassElement. Shared fields carry state
' between calls: colore, UNDO, PelementCASVG, NewpelCASVG and the selection lists. With United
' set, figures are merged into a single PelementCASVG, so NewpelCASVG must be True or
' PelementCASVG already set before the walk starts.
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports SharpVectors.Renderers.Wpf
Imports System.Printing
Imports System.Windows.Markup

Partial Public Class MainWindow
    Inherits Window

#Region "CaricaCanvasPerSVG"

    ''' <summary>
    ''' Walks an imported drawing tree. A GeometryDrawing becomes cut paths, other leaf drawings are
    ''' skipped, and any other node is treated as a container whose children are handled
    ''' recursively. A False result from a child stops the walk.
    ''' </summary>
    Private Function DisegnaCliPartSVG(ODGchild As Object, mode As Integer, CF As Double, United As Boolean) As Boolean
        If TypeOf (ODGchild) Is GeometryDrawing Then
            Dim pg As New PathGeometry

            ' The branch is chosen by the runtime type name, so any other geometry type falls to
            ' Case Else, leaves pg with no figures and produces nothing.
            Select Case ODGchild.Geometry.GetType.Name
                Case "RectangleGeometry"
                    Dim rf As RectangleGeometry = ODGchild.Geometry
                    Try
                        ' colore is taken from the pen's solid brush; if the pen is missing or its
                        ' brush is not a SolidColorBrush the cast throws, the error is swallowed
                        ' and colore keeps its previous value.
                        colore = CType(CType(ODGchild, System.Windows.Media.GeometryDrawing).Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                    Catch ex As Exception


                    End Try
                    Dim pf As New PathFigure
                    ' The rounded outline is used only when both radii are nonzero; a rectangle
                    ' with just one radius set is traced as a plain rectangle.
                    If Not rf.RadiusX = 0 And Not rf.RadiusY = 0 Then
                        'rettangolo arrotondato
                        Dim topLeft As Double = rf.Rect.Left * CF
                        Dim topBottom As Double = rf.Rect.Bottom * CF
                        Dim bottomRight As Double = rf.Rect.Right * CF
                        Dim bottomTop As Double = rf.Rect.Top * CF
                        Dim radiusX As Double = rf.RadiusX * CF
                        Dim radiusY As Double = rf.RadiusY * CF
                        ' Each of the four passes adds 99 points around one corner centre, moving
                        ' from 90 to 0 degrees, then 360 to 270, 270 to 180 and 180 to 90. With a
                        ' = 90 / 99 ≈ 0.909, i = 99 lands exactly on the end angle. The straight
                        ' edges come from the single segment that joins the end of one arc to the
                        ' start of the next.
                        pf.StartPoint = New Point(topLeft + radiusX, topBottom)
                        Dim p1 As New Point(bottomRight - radiusX, topBottom - radiusY)
                        Dim startangle As Double = 90, a As Double = Math.Abs(Math.Abs(0 - startangle) / 99)
                        For i As Integer = 1 To 99
                            pf.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(radiusX * 2, radiusY * 2, startangle - a * i), p1), True))
                        Next
                        ' Corner centres are inset by the radii: this one is (Right − rx, Top +
                        ' ry), and the later ones are (Left + rx, Top + ry) and (Left + rx, Bottom
                        ' − ry).
                        p1 = New Point(bottomRight - radiusX, bottomTop + radiusY)
                        startangle = 360
                        a = Math.Abs(Math.Abs(270 - startangle) / 99)
                        For i As Integer = 1 To 99
                            pf.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(radiusX * 2, radiusY * 2, startangle - a * i), p1), True))
                        Next
                        p1 = New Point(topLeft + radiusX, bottomTop + radiusY)
                        startangle = 270
                        a = Math.Abs(Math.Abs(180 - startangle) / 99)
                        For i As Integer = 1 To 99
                            pf.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(radiusX * 2, radiusY * 2, startangle - a * i), p1), True))
                        Next
                        p1 = New Point(topLeft + radiusX, topBottom - radiusY)
                        startangle = 180
                        a = Math.Abs(Math.Abs(90 - startangle) / 99)
                        For i As Integer = 1 To 99
                            pf.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(radiusX * 2, radiusY * 2, startangle - a * i), p1), True))
                        Next
                    Else  'rettangolo
                        ' A plain rectangle is a closed five-point loop that starts and ends at
                        ' the bottom-left corner.
                        pf.StartPoint = New Point(rf.Rect.BottomLeft.X * CF, rf.Rect.BottomLeft.Y * CF)
                        pf.Segments.Add(New LineSegment(New Point(rf.Rect.TopLeft.X * CF, rf.Rect.TopLeft.Y * CF), True))
                        pf.Segments.Add(New LineSegment(New Point(rf.Rect.TopRight.X * CF, rf.Rect.TopRight.Y * CF), True))
                        pf.Segments.Add(New LineSegment(New Point(rf.Rect.BottomRight.X * CF, rf.Rect.BottomRight.Y * CF), True))
                        pf.Segments.Add(New LineSegment(New Point(rf.Rect.BottomLeft.X * CF, rf.Rect.BottomLeft.Y * CF), True))
                    End If
                    pg.Figures.Add(pf)
                    If Not rf.Transform Is Transform.Identity Then
                        Dim trm As New MatrixTransform
                        ' The linear terms are kept as they are, but the offsets are multiplied by
                        ' CF because the points were already scaled; for example, with CF = 2 an
                        ' OffsetX of 10 becomes 20.
                        trm.Matrix = New Matrix(CType(rf.Transform, MatrixTransform).Matrix.M11, CType(rf.Transform, MatrixTransform).Matrix.M12, CType(rf.Transform, MatrixTransform).Matrix.M21, CType(rf.Transform, MatrixTransform).Matrix.M22, CType(rf.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(rf.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        pg = SVG.RotateGeometryMatrix(pg, trm)
                    End If

                Case "EllipseGeometry"
                    Dim ef As EllipseGeometry = ODGchild.Geometry
                    Try
                        colore = CType(CType(ODGchild, System.Windows.Media.GeometryDrawing).Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                    Catch ex As Exception

                    End Try
                    ' Diameters and position are all scaled by CF before SVG.GetEllipse builds the
                    ' outline.
                    pg = SVG.GetEllipse(ef.RadiusX * 2 * CF, ef.RadiusY * 2 * CF, (ef.Center.X - ef.RadiusX / 2) * CF, (ef.Center.Y - ef.RadiusY / 2) * CF)
                    If Not ef.Transform Is Transform.Identity Then
                        Dim trm As New MatrixTransform
                        trm.Matrix = New Matrix(CType(ef.Transform, MatrixTransform).Matrix.M11, CType(ef.Transform, MatrixTransform).Matrix.M12, CType(ef.Transform, MatrixTransform).Matrix.M21, CType(ef.Transform, MatrixTransform).Matrix.M22, CType(ef.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(ef.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        pg = SVG.RotateGeometryMatrix(pg, trm)
                    End If

                Case "PathGeometry"
                    Try
                        colore = CType(CType(ODGchild, System.Windows.Media.GeometryDrawing).Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                    Catch ex As Exception

                    End Try
                    pg = ODGchild.Geometry.GetFlattenedPathGeometry.Clone
                    ' The geometry is cloned before conversion so that the imported drawing is
                    ' left unchanged; this result replaces the previous assignment.
                    pg = SVG.ToLineSegmentSVG(ODGchild.Geometry.Clone, CF)
                    SVG.ScalaPuntiIllustrator(pg, CF)
                    pg.FillRule = CType(ODGchild.Geometry, PathGeometry).FillRule
                    ' A source figure whose text form ends in "z" is closed in the markup, so a
                    ' segment back to its start point is added. This relies on pg keeping the same
                    ' figure order and count as the source.
                    For j As Integer = 0 To CType(ODGchild.Geometry, PathGeometry).Figures.Count - 1
                        If CType(ODGchild.Geometry, PathGeometry).Figures(j).ToString.EndsWith("z") Then
                            pg.Figures(j).Segments.Add(New LineSegment(pg.Figures(j).StartPoint, True))
                        End If
                    Next
                    If Not ODGchild.Geometry.Transform Is Transform.Identity Then
                        Dim trm As New MatrixTransform
                        trm.Matrix = New Matrix(CType(ODGchild.Geometry.Transform, MatrixTransform).Matrix.M11, CType(ODGchild.Geometry.Transform, MatrixTransform).Matrix.M12, CType(ODGchild.Geometry.Transform, MatrixTransform).Matrix.M21, CType(ODGchild.Geometry.Transform, MatrixTransform).Matrix.M22, CType(ODGchild.Geometry.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(ODGchild.Geometry.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        pg = SVG.RotateGeometryMatrix(pg, trm)

                    End If
                Case "LineGeometry"
                    Dim lf As LineGeometry = ODGchild.Geometry
                    Try
                        colore = CType(CType(ODGchild, System.Windows.Media.GeometryDrawing).Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                    Catch ex As Exception

                    End Try
                    Dim pf As New PathFigure
                    ' A line becomes a one-segment figure with both ends scaled by CF.
                    pf.StartPoint = New Point(lf.StartPoint.X * CF, lf.StartPoint.Y * CF)
                    pf.Segments.Add(New LineSegment(New Point(lf.EndPoint.X * CF, lf.EndPoint.Y * CF), True))
                    pg.Figures.Add(pf)
                    If Not lf.Transform Is Transform.Identity Then
                        Dim trm As New MatrixTransform
                        trm.Matrix = New Matrix(CType(lf.Transform, MatrixTransform).Matrix.M11, CType(lf.Transform, MatrixTransform).Matrix.M12, CType(lf.Transform, MatrixTransform).Matrix.M21, CType(lf.Transform, MatrixTransform).Matrix.M22, CType(lf.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(lf.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        pg = SVG.RotateGeometryMatrix(pg, trm)
                    End If

                Case Else
            End Select
            If pg.Figures.Count > 0 Then
                Dim TipoDiTaglio As VStudioClass.EnumClass.TypeOfCut = VStudioClass.EnumClass.TypeOfCut.normalCut
                Dim ToolNumber As String = GetToolDefaultPerTipoTaglioSVG(TipoDiTaglio)
                ' Each figure becomes its own cut path with the default tool for normalCut.
                For Each pfc As PathFigure In pg.Figures
                    ' Each non-empty figure is handled on its own in a one-figure copy, so cleanup
                    ' never touches the other figures of pg.
                    If pfc.Segments.Count > 0 Then
                        UNDO = False
                        Dim PL As New List(Of System.Windows.Media.PathGeometry)
                        Dim pg1 As New PathGeometry
                        pg1.Figures.Add(pfc.Clone)
                        SVG.invertiY(pg1)
                        pg1.Figures(0) = EliminaPuntiIntermediLineeOrtogonali(pg1.Figures(0))
                        ' The sentinel starts far from any real point, so the first segment is
                        ' counted as a duplicate only through the explicit start-point check
                        ' above.
                        Dim tempPoint As Point = New Point() With {.X = -10000, .Y = -10000}
                        Dim segmentlist As New List(Of LineSegment)
                        Dim ls As New LineSegment, ls3 As LineSegment
                        ' A first segment that ends on the start point has zero length and is
                        ' queued for removal.
                        If pg1.Figures(0).StartPoint.X = CType(pg1.Figures(0).Segments(0), LineSegment).Point.X And pg1.Figures(0).StartPoint.Y = CType(pg1.Figures(0).Segments(0), LineSegment).Point.Y Then
                            segmentlist.Add(pg1.Figures(0).Segments(0))
                        End If
                        ' A segment whose end point equals the previous segment's end point adds
                        ' no length, so it is queued; every segment is assumed to be a
                        ' LineSegment.
                        For J As Integer = 0 To pg1.Figures(0).Segments.Count - 1
                            ls = pg1.Figures(0).Segments(J)
                            If ls.Point.X = tempPoint.X And ls.Point.Y = tempPoint.Y Then
                                If Not segmentlist.Contains(ls) Then
                                    segmentlist.Add(ls)
                                End If
                            End If
                            tempPoint = New Point() With {.X = ls.Point.X, .Y = ls.Point.Y}
                        Next
                        ' Removal runs after the scan so that the collection is not modified while
                        ' it is being enumerated.
                        For Each ls0 In segmentlist
                            pg1.Figures(0).Segments.Remove(ls0)
                        Next

                        ' A multi-segment figure with zero width or height lies on a single axis
                        ' line, so only its first segment is kept; a horizontal stroke drawn out
                        ' and back becomes one segment.
                        If pg1.Figures(0).Segments.Count > 1 And (pg1.Bounds.Width = 0 Or pg1.Bounds.Height = 0) Then
                            ls3 = pg1.Figures(0).Segments(0).Clone
                            pg1.Figures(0).Segments.Clear()
                            pg1.Figures(0).Segments.Add(ls3)
                        End If
                        ' A lone segment whose end matches the start to three decimals is just a
                        ' point and is skipped.
                        If pg1.Figures(0).Segments.Count = 1 Then
                            If Format(pg1.Figures(0).StartPoint.X, "0.000") = Format(CType(pg1.Figures(0).Segments(0), LineSegment).Point.X, "0.000") Then
                                If Format(pg1.Figures(0).StartPoint.Y, "0.000") = Format(CType(pg1.Figures(0).Segments(0), LineSegment).Point.Y, "0.000") Then
                                    Continue For
                                End If
                            End If
                        End If

                        ' The figure is skipped only when both width and height are at most 0.1
                        ' mm: a 0.05 × 0.05 mm mark is dropped, while a 0.05 × 5 mm sliver is
                        ' kept.
                        If Not Format(pg1.Bounds.Width, "0.0000") > ConvertUM("mm", 0.1) AndAlso Not Format(pg1.Bounds.Height, "0.0000") > ConvertUM("mm", 0.1) Then Continue For
                        ' A figure with more than two segments whose end lies within 0.1 mm of its
                        ' start, but not exactly on it, is closed with one final segment.
                        If Millimetri(Distanza(pg1.Figures(0).StartPoint, CType(pg1.Figures(0).Segments(pg1.Figures(0).Segments.Count - 1), LineSegment).Point)) <= 0.1 And pg1.Figures(0).StartPoint <> CType(pg1.Figures(0).Segments(pg1.Figures(0).Segments.Count - 1), LineSegment).Point And pg1.Figures(0).Segments.Count > 2 Then
                            pg1.Figures(0).Segments.Add(New LineSegment(pg1.Figures(0).StartPoint, True))
                        End If
                        PL.Add(pg1)
                        Dim NewOdg01 As New _0_WPFLibrary.V000(PL)

                        ' The layer, cut-type and tool lists each hold one entry, all for the same
                        ' single path in PL.
                        Dim LayerCommessa As Integer = GetMaxLayer()
                        Dim layers As New List(Of Short)
                        layers.Add(LayerCommessa)
                        Dim TipiDiTaglio As New List(Of VStudioClass.EnumClass.TypeOfCut)
                        TipiDiTaglio.Add(TipoDiTaglio)
                        Dim TipiDiTaglioXPoll As New List(Of String)
                        TipiDiTaglioXPoll.Add(ToolNumber)
                        ' A fresh element is created when one was requested or when figures are
                        ' not being merged; resetting NewpelCASVG makes the later figures of a
                        ' united import append to it instead.
                        If NewpelCASVG Or Not United Then
                            PelementCASVG = New PassElement(NewOdg01, layers, TipiDiTaglio, TipiDiTaglioXPoll)
                            NewpelCASVG = False
                        Else
                            Dim NewPel2 As New PassElement(NewOdg01, layers, TipiDiTaglio, TipiDiTaglioXPoll)
                            ' Only the apertures of the temporary element are kept, moved into
                            ' PelementCASVG; NewPel2 itself is discarded.
                            For Each nap As Apertura In NewPel2.Apertures

                                PelementCASVG.Apertures.Add(nap)
                            Next
                        End If

                        If Not United Then
                            ' Only non-united elements are drawn and added to MyPassP here, so in
                            ' united mode PelementCASVG is left for the caller to draw.
                            PelementCASVG.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(PelementCASVG)

                            ' The selection takes the last canvas child, which relies on Draw
                            ' having appended the element's visual last.
                            selectedElements.Add(CanvasPP.Children(CanvasPP.Children.Count - 1))
                            SelectedPassElements.Add(PelementCASVG)
                            selectedElement = CanvasPP.Children(CanvasPP.Children.Count - 1)
                        End If

                    End If
                Next

            End If

        ElseIf TypeOf (ODGchild) Is Drawing AndAlso Not TypeOf (ODGchild) Is DrawingGroup Then
            ' Image, glyph and video drawings carry no cut geometry and are skipped.
        Else
            ' Any non-drawing node is enumerated late-bound through its children property, and
            ' each child goes through the same dispatch recursively.
            For Each odgcc In ODGchild.children
                If Not DisegnaCliPartSVG(odgcc, mode, CF, United) Then Return False
            Next
        End If
        Return True
    End Function

#End Region

End Class
