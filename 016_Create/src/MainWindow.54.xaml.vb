' Walks a WPF drawing tree recursively and turns each GeometryDrawing into one pass element per
' figure on the canvas. Each geometry is rebuilt as line segments scaled by CF, its own transform
' is reapplied, and the pen's solid colour is read into the shared colore field and mapped to a
' cut type and default tool code. Each figure is then cloned, Y-inverted and cleaned of repeated
' points. It is dropped when degenerate or tiny and closed when its ends nearly meet, then wrapped
' in a PassElement that is drawn on CanvasPP and appended to MyPassP.PassElements. A colour with
' no cut type stops the walk: False returns up through every recursive call, and elements already
' added stay in place.
Imports Create.Converters
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Media
Imports System.Windows
Imports System.IO.Ports
Imports ClipperPFP
Imports System.Windows.Threading
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO.Compression
Imports HelixToolkit.Wpf
Imports System.Math
Imports System.Windows.Controls
Imports System.Windows.Threading.DispatcherPriority
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports MyTextBox
Imports SharpVectors.Renderers
Imports SharpVectors.Renderers.Wpf
Imports SharpVectors.Scripting
Imports SharpVectors
Imports SharpVectors.Dom
Imports SharpVectors.Dom.Svg
Imports SharpVectors.Converters
Imports SharpVectors.Renderers.Utils
Imports System.Printing
Imports hwnd = System.IntPtr
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Forms
Imports Create.MainWindow
Imports _0_WPFLibrary
Imports pco
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns False only when a drawing's colour maps to cut type -1, here or in any descendant;
    ''' otherwise True. ODGChild is late bound, so Geometry and children are resolved at run time.
    ''' </summary>
    Private Function Disegna(ODGChild As Object, mode As Integer, CF As Double, LayerGroup As Integer, _possiblenames As List(Of String)) As Boolean
        If TypeOf ODGChild Is System.Windows.Media.GeometryDrawing Then
            Dim gd As System.Windows.Media.GeometryDrawing = ODGChild
            ' Looks up the drawing's XAML name in the name scope of the ODG field, with
            ' _possiblenames passed along; every pass element made from this drawing gets that
            ' name.
            Dim _name As String = XAMLUtility.GetXamlNameFromNameScope(ODG, gd, _possiblenames)

            Dim g As New PathGeometry

            ' colore is a field, not a local, so it is reset here before any drawing reads its pen
            ' colour.
            colore = New Color
            ' Dispatches on the exact type name, so any other geometry type leaves g with no
            ' figures, adds nothing and still returns True.
            Select Case ODGChild.Geometry.GetType.Name
                Case "RectangleGeometry"
                    Dim rect As RectangleGeometry = ODGChild.Geometry
                    Try
                        ' If the pen is missing or its brush is not a SolidColorBrush, colore
                        ' keeps the reset value, as it is reset before every drawing.
                        colore = CType(CType(ODGChild, GeometryDrawing).Pen.Brush, SolidColorBrush).Color
                    Catch ex As Exception
                    End Try
                    Dim f As New PathFigure()
                    ' Both radii must be nonzero for rounded corners; a rectangle with only one
                    ' radius set is traced as a plain rectangle.
                    If rect.RadiusX <> 0 And rect.RadiusY <> 0 Then
                        Dim X1 = rect.Rect.Left * CF
                        Dim Y1 = rect.Rect.Bottom * CF
                        Dim X2 = rect.Rect.Right * CF
                        Dim Y2 = rect.Rect.Top * CF
                        Dim W = rect.RadiusX * CF
                        Dim H = rect.RadiusY * CF
                        ' Rect.Bottom is taken as Y1, so the outline starts at the bottom edge
                        ' just past the lower-left corner and runs through four quarter arcs, each
                        ' centred one radius in from its corner.
                        f.StartPoint = New Point(X1 + W, Y1)
                        Dim CenterPoint As New Point(X2 - W, Y1 - H)
                        Dim startpoint As Double = 90.0
                        ' Each quarter arc is 99 chords of 90/99 ≈ 0.909 degrees; this first arc
                        ' steps from 90 down to 0 degrees about the corner at (X2-W, Y1-H).
                        Dim Fa As Double = Math.Abs(Math.Abs(0.0 - startpoint) / 99)
                        For n As Integer = 1 To 99
                            f.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(W * 2, H * 2, startpoint - Fa * n), CenterPoint), True))
                        Next
                        ' The second arc runs from 360 down to 270 degrees about the corner at
                        ' (X2-W, Y2+H), continuing the same direction of travel.
                        CenterPoint = New Point(X2 - W, Y2 + H)
                        startpoint = 360
                        Fa = Math.Abs(Math.Abs(270.0 - startpoint) / 99)
                        For n As Integer = 1 To 99
                            f.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(W * 2, H * 2, startpoint - Fa * n), CenterPoint), True))
                        Next
                        CenterPoint = New Point(X1 + W, Y2 + H)
                        startpoint = 270.0
                        Fa = Math.Abs(Math.Abs(180.0 - startpoint) / 99)
                        For n As Integer = 1 To 99
                            f.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(W * 2, H * 2, startpoint - Fa * n), CenterPoint), True))
                        Next
                        CenterPoint = New Point(X1 + W, Y1 - H)
                        startpoint = 180.0
                        Fa = Math.Abs(Math.Abs(90 - startpoint) / 99)
                        For n As Integer = 1 To 99
                            f.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(W * 2, H * 2, startpoint - Fa * n), CenterPoint), True))
                        Next
                    Else
                        ' Square corners: bottom-left, top-left, top-right, bottom-right, and back
                        ' to bottom-left, so the figure closes with an explicit segment.
                        f.StartPoint = New Point(rect.Rect.BottomLeft.X * CF, rect.Rect.BottomLeft.Y * CF)
                        f.Segments.Add(New LineSegment(New Point(rect.Rect.TopLeft.X * CF, rect.Rect.TopLeft.Y * CF), True))
                        f.Segments.Add(New LineSegment(New Point(rect.Rect.TopRight.X * CF, rect.Rect.TopRight.Y * CF), True))
                        f.Segments.Add(New LineSegment(New Point(rect.Rect.BottomRight.X * CF, rect.Rect.BottomRight.Y * CF), True))
                        f.Segments.Add(New LineSegment(New Point(rect.Rect.BottomLeft.X * CF, rect.Rect.BottomLeft.Y * CF), True))
                    End If
                    g.Figures.Add(f)
                    ' The test compares references with the shared Identity instance, and the cast
                    ' below expects the transform to be a MatrixTransform.
                    If rect.Transform IsNot Media.Transform.Identity Then
                        Dim mt As New MatrixTransform

                        ' Only the offsets are scaled because the points are already multiplied by
                        ' CF: M(CF·p) + CF·o = CF·(M·p + o), the transform applied in source units
                        ' and then scaled.
                        mt.Matrix = New Matrix(CType(rect.Transform, MatrixTransform).Matrix.M11, CType(rect.Transform, MatrixTransform).Matrix.M12, CType(rect.Transform, MatrixTransform).Matrix.M21, CType(rect.Transform, MatrixTransform).Matrix.M22, CType(rect.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(rect.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        g = SVG.RotateGeometryMatrix(g, mt)
                    End If
                Case "EllipseGeometry"
                    Dim el As EllipseGeometry = ODGChild.Geometry
                    Try
                        colore = CType(CType(ODGChild, GeometryDrawing).Pen.Brush, SolidColorBrush).Color
                    Catch ex As Exception
                    End Try
                    ' The ellipse is built by SVG.GetEllipse from the doubled radii and an origin
                    ' offset by half of each radius, all multiplied by CF.
                    g = SVG.GetEllipse(el.RadiusX * 2 * CF, el.RadiusY * 2 * CF, (el.Center.X - (el.RadiusX / 2)) * CF, (el.Center.Y - (el.RadiusY / 2)) * CF)
                    If el.Transform IsNot Media.Transform.Identity Then
                        Dim mt As New MatrixTransform

                        mt.Matrix = New Matrix(CType(el.Transform, MatrixTransform).Matrix.M11, CType(el.Transform, MatrixTransform).Matrix.M12, CType(el.Transform, MatrixTransform).Matrix.M21, CType(el.Transform, MatrixTransform).Matrix.M22, CType(el.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(el.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        g = SVG.RotateGeometryMatrix(g, mt)
                    End If
                Case "PathGeometry"
                    Try
                        colore = CType(CType(ODGChild, GeometryDrawing).Pen.Brush, SolidColorBrush).Color
                    Catch ex As Exception
                    End Try
                    g = CType(ODGChild.Geometry.GetFlattenedPathGeometry.Clone, PathGeometry)
                    ' The path is rebuilt from a clone of the source geometry as line segments at
                    ' scale CF, then passed to ScalaPuntiIllustrator with the same factor.
                    g = SVG.ToLineSegmentSVG(CType(ODGChild.Geometry.Clone, PathGeometry), CF)
                    SVG.ScalaPuntiIllustrator(g, CF)
                    ' FillRule is copied from the source because the rebuilt geometry does not
                    ' carry it.
                    g.FillRule = CType(ODGChild.Geometry, PathGeometry).FillRule
                    ' Figures are matched by index, so the rebuilt geometry must keep one figure
                    ' per source figure; a source figure whose text form ends in "z" is closed,
                    ' and it gets an explicit segment back to its start point.
                    For ii = 0 To CType(ODGChild.Geometry, PathGeometry).Figures.Count - 1
                        If CType(ODGChild.Geometry, PathGeometry).Figures(ii).ToString.EndsWith("z") Then
                            g.Figures(ii).Segments.Add(New Media.LineSegment(g.Figures(ii).StartPoint, True))
                        End If
                    Next
                    If ODGChild.Geometry.Transform IsNot Media.Transform.Identity Then
                        Dim mt As New MatrixTransform

                        mt.Matrix = New Matrix(CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M11, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M12, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M21, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M22, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        g = SVG.RotateGeometryMatrix(g, mt)
                    End If
                Case "LineGeometry"
                    Dim le As LineGeometry = ODGChild.Geometry
                    Try
                        colore = CType(CType(ODGChild, GeometryDrawing).Pen.Brush, SolidColorBrush).Color
                    Catch ex As Exception
                    End Try
                    ' A line becomes a one-segment figure from the scaled start point to the
                    ' scaled end point.
                    Dim li As New PathFigure
                    li.StartPoint = New Point(le.StartPoint.X * CF, le.StartPoint.Y * CF)
                    li.Segments.Add(New LineSegment(New Point(le.EndPoint.X * CF, le.EndPoint.Y * CF), True))
                    g.Figures.Add(li)
                    If le.Transform IsNot Media.Transform.Identity Then
                        Dim mt As New MatrixTransform

                        mt.Matrix = New Matrix(CType(le.Transform, MatrixTransform).Matrix.M11, CType(le.Transform, MatrixTransform).Matrix.M12, CType(le.Transform, MatrixTransform).Matrix.M21, CType(le.Transform, MatrixTransform).Matrix.M22, CType(le.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(le.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        g = SVG.RotateGeometryMatrix(g, mt)
                    End If
            End Select

            ' Cut type and tool code start at normalCut and the default tool code; they are
            ' replaced below from the drawing's colour.
            If g.Figures.Count > 0 Then
                Dim TC As TypeOfCut = TypeOfCut.normalCut
                Dim codegiven As String = FunzioniGeneriche.GetDefautlToolCode
                If Not IsNothing(colore) Then
                    TC = ConvertColorCodeInTypeOfCut(colore)
                    ' A cut type of -1 marks an unmapped colour: colore is reset and the whole
                    ' walk aborts.
                    If CInt(TC) = -1 Then
                        colore = New Color
                        Return False
                    End If
                    ' The tool code follows the cut type, and colore is cleared so the next
                    ' drawing starts from an empty colour.
                    codegiven = GetToolDefaultPerTipoTaglioSVG(TC)
                    colore = New Color
                End If
                ' Each figure of the geometry becomes its own pass element; figures with no
                ' segments are skipped.
                For Each fig As PathFigure In g.Figures
                    If fig.Segments.Count > 0 Then
                        UNDO = False
                        Dim LG As New List(Of PathGeometry)
                        Dim gc As New PathGeometry
                        gc.Figures.Add(fig.Clone)
                        ' Each figure gets its own PathGeometry so the Y inversion and cleanup
                        ' below touch only this clone, never g.
                        invertiY(gc)
                        gc.Figures(0) = EliminaPuntiIntermediLineeOrtogonali(gc.Figures(0))
                        ' The sentinel point stops the first segment from matching a previous
                        ' point; a first segment that repeats the start point is caught just above
                        ' instead.
                        Dim oldpoint As New Point(-10000, -10000)
                        Dim lst As New List(Of LineSegment)
                        Dim ls As New LineSegment
                        If gc.Figures(0).StartPoint.X = CType(gc.Figures(0).Segments(0), LineSegment).Point.X And gc.Figures(0).StartPoint.Y = CType(gc.Figures(0).Segments(0), LineSegment).Point.Y Then
                            lst.Add(gc.Figures(0).Segments(0))
                        End If

                        ' A segment whose end equals the previous segment's end adds no length and
                        ' is marked for removal; the loop expects every segment to be a
                        ' LineSegment.
                        For i As Integer = 0 To gc.Figures(0).Segments.Count - 1
                            ls = gc.Figures(0).Segments(i)
                            If ls.Point.X = oldpoint.X And ls.Point.Y = oldpoint.Y Then
                                If Not lst.Contains(ls) Then
                                    lst.Add(ls)
                                End If
                            End If
                            oldpoint = New Point(ls.Point.X, ls.Point.Y)
                        Next
                        ' Removal comes after the scan so the indices walked above stay valid.
                        For Each ls In lst
                            gc.Figures(0).Segments.Remove(ls)
                        Next
                        ' A multi-segment figure with zero width or height lies on one horizontal
                        ' or vertical line, and it is reduced to its first segment.
                        If gc.Figures(0).Segments.Count > 1 And (gc.Bounds.Width = 0 Or gc.Bounds.Height = 0) Then
                            Dim l As LineSegment = gc.Figures(0).Segments(0).Clone
                            gc.Figures(0).Segments.Clear()
                            gc.Figures(0).Segments.Add(l)
                        End If
                        ' A single segment whose end matches its start to three decimals has zero
                        ' length and is skipped; for example, 1.0004 and 1.0001 both format as
                        ' "1.000".
                        If gc.Figures(0).Segments.Count = 1 Then
                            If VB.Format(gc.Figures(0).StartPoint.X, "0.000") = VB.Format(CType(gc.Figures(0).Segments(0), LineSegment).Point.X, "0.000") Then
                                If VB.Format(gc.Figures(0).StartPoint.Y, "0.000") = VB.Format(CType(gc.Figures(0).Segments(0), LineSegment).Point.Y, "0.000") Then
                                    Continue For
                                End If
                            End If
                        End If
                        ' Figures whose width and height, rounded to four decimals, are both
                        ' within the ConvertUM value for 0.1 mm are treated as specks and skipped.
                        If VB.Format(gc.Bounds.Width, "0.0000") <= ConvertUM("mm", 0.1) Then
                            If VB.Format(gc.Bounds.Height, "0.0000") <= ConvertUM("mm", 0.1) Then
                                Continue For
                            End If
                        End If
                        ' Ends that are distinct but no more than 0.1 mm apart count as a nearly
                        ' closed outline; for example, a gap of 0.05 mm qualifies.
                        If Millimetri(FunzioniGeneriche.Distanza(gc.Figures(0).StartPoint, CType(gc.Figures(0).Segments(gc.Figures(0).Segments.Count - 1), LineSegment).Point)) <= 0.1 And gc.Figures(0).StartPoint <> CType(gc.Figures(0).Segments(gc.Figures(0).Segments.Count - 1), LineSegment).Point Then
                            ' Only figures with more than two segments get the closing segment
                            ' back to the start point; shorter ones stay open.
                            If gc.Figures(0).Segments.Count > 2 Then
                                gc.Figures(0).Segments.Add(New Media.LineSegment(gc.Figures(0).StartPoint, True))
                            End If

                        End If
                        LG.Add(gc)
                        Dim v As New V000(LG)
                        ' The element gets one layer group, one cut type and one tool code, in
                        ' parallel single-item lists.
                        Dim pel As New PassElement(v, New List(Of Short) From {LayerGroup}, New List(Of TypeOfCut) From {TC}, New List(Of String) From {codegiven})
                        pel.Name = _name
                        pel.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                        MyPassP.PassElements.Add(pel)
                        ' Selects the canvas's last child, which is the visual Draw has just added
                        ' for this element.
                        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                    End If
                Next
                ' Selection is cleared once per drawing, and DoEvents lets the dispatcher render
                ' the new elements before the walk continues.
                DeselectAll()
                DoEvents(Me.Dispatcher)
            End If
        ElseIf TypeOf ODGChild Is System.Windows.Media.Drawing AndAlso Not TypeOf ODGChild Is System.Windows.Media.DrawingGroup Then
            ' Image, glyph and video drawings carry no cut geometry and are skipped.
        Else
            ' Any other node is treated as a group and must expose Children.
            For Each OD As Object In ODGChild.children
                ' The first failing child stops the loop, and its False is passed straight up to
                ' the caller.
                If Not Me.Disegna(OD, mode, CF, LayerGroup, _possiblenames) Then
                    Return False
                End If
            Next
        End If
        ' True is also returned when a drawing produced no figures or was skipped as a
        ' non-geometry drawing.
        Return True
    End Function


End Class
