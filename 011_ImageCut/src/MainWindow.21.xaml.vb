' Finds groups of registration marks (crocini) in a vector drawing and adds a new Lettura for each
' group that holds exactly four matching marks. IndividuaGruppoCrocini walks the children of a
' drawing group and turns each rectangle, ellipse or path child into a PathGeometry scaled by cf.
' It then applies the child's own matrix, with the matrix offsets scaled as well. A result is kept
' only if its kind matches VariabiliGlobali.TipoCrocino, its bounds match dimCrocino, and its fill
' is black, near-black, known to coloreCrocino or accepted through frmCropMarkColor. Between path
' children the loop carries state in Continuo and preCroc, so an unstroked path followed by the
' identical path counts once.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports WpfApplication1
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing.Imaging
Imports VB = Microsoft.VisualBasic
Imports ZenviTroWDLL

Imports System.Windows.Threading
Imports System.IO.IsolatedStorage

Partial Public Class MainWindow
    ''' <summary>
    ''' cf scales every coordinate and every matrix offset, and sizes are compared with dimCrocino
    ''' only after scaling, so cf must bring the drawing into the units dimCrocino is held in.
    ''' </summary>
    Private Sub IndividuaGruppoCrocini(ODGChild As Object, cf As Double)
        If TypeOf ODGChild Is GeometryDrawing Then
            ' A bare GeometryDrawing is handed on whole; only containers reach the per-child loop
            ' and the counting below.
            IndividuaCrocino(ODGChild, cf)
        Else
            ' nc counts accepted marks in this group only. The reading is added only when nc ends
            ' at exactly four, so three or five marks add nothing.
            Dim nc As Integer = 0
            Dim preCroc As PathGeometry
            ' Continuo is True only right after a path child with no usable stroke colour; preCroc
            ' then holds that child's geometry for comparison with a later path child.
            Dim Continuo As Boolean
            ' ODGChild is used late-bound here. Any container exposing Children, such as a
            ' DrawingGroup, is walked, and children that are not GeometryDrawing are passed over
            ' without recursion.
            For Each child In ODGChild.Children
                If TypeOf child Is GeometryDrawing Then
                    Dim geoCrocino As New PathGeometry
                    ' The runtime type name picks the branch, and any other geometry type, such as
                    ' LineGeometry or StreamGeometry, is ignored.
                    Select Case child.Geometry.GetType().Name
                        Case = "RectangleGeometry"
                            Dim ss As System.Windows.Media.RectangleGeometry = child.Geometry
                            Try
                                ' The stroke colour goes into the class field colore. A child with
                                ' no pen or a non-solid stroke throws here, the error is
                                ' swallowed, and colore is left unchanged.
                                colore = CType(child.Pen.Brush, SolidColorBrush).Color
                            Catch ex As Exception
                            End Try
                            Dim pf As New PathFigure
                            ' Rounded corners are drawn only when both radii are non-zero; if
                            ' either radius is zero, the plain four-point outline below is used.
                            If ss.RadiusX <> 0 And ss.RadiusY <> 0 Then
                                Dim x As Double = ss.Rect.Left * cf
                                Dim y As Double = ss.Rect.Bottom * cf
                                Dim x2 As Double = ss.Rect.Right * cf
                                Dim y2 As Double = ss.Rect.Top * cf
                                Dim a As Double = ss.RadiusX * cf
                                Dim b As Double = ss.RadiusY * cf
                                pf.StartPoint = New Point(x + a, y)
                                ' The arcs go bottom-right, top-right, top-left and then
                                ' bottom-left. Each is centred a and b in from its corner, where y
                                ' comes from Rect.Bottom and y2 from Rect.Top.
                                Dim cent As New Point(x2 - a, y - b)
                                Dim [aS] As Double = 90
                                Dim aE As Double = 0
                                ' Each corner is a 90-degree arc cut into 99 steps. Here di = |0 -
                                ' 90| / 99 ≈ 0.909, so i = 1..99 gives angles from about 89.09
                                ' down to 0. Each point comes from EllipsPointAt for a 2a by 2b
                                ' ellipse and is shifted by cent, giving 396 segments over the
                                ' four corners.
                                Dim di As Double = Math.Abs((aE - [aS]) / 99)
                                For i = 1 To 99
                                    pf.Segments.Add(New LineSegment(Point.Add(FunzioniESub.EllipsPointAt(2 * a, 2 * b, [aS] - (di * i)), cent), True))
                                Next
                                cent = New Point(x2 - a, y2 + b)
                                [aS] = 360
                                aE = 270
                                di = Math.Abs((aE - [aS]) / 99)
                                For i = 1 To 99
                                    pf.Segments.Add(New LineSegment(Point.Add(FunzioniESub.EllipsPointAt(2 * a, 2 * b, [aS] - (di * i)), cent), True))
                                Next
                                cent = New Point(x + a, y2 + b)
                                [aS] = 270
                                aE = 180
                                di = Math.Abs((aE - [aS]) / 99)
                                For i = 1 To 99
                                    pf.Segments.Add(New LineSegment(Point.Add(FunzioniESub.EllipsPointAt(2 * a, 2 * b, [aS] - (di * i)), cent), True))
                                Next
                                cent = New Point(x + a, y - b)
                                [aS] = 180
                                aE = 90
                                di = Math.Abs((aE - [aS]) / 99)
                                For i = 1 To 99
                                    pf.Segments.Add(New LineSegment(Point.Add(FunzioniESub.EllipsPointAt(2 * a, 2 * b, [aS] - (di * i)), cent), True))
                                Next
                            Else
                                ' Square corners run bottom-left, top-left, top-right,
                                ' bottom-right and back to bottom-left, so the figure closes with
                                ' an explicit fifth point.
                                pf.StartPoint = New Point(ss.Rect.BottomLeft.X * cf, ss.Rect.BottomLeft.Y * cf)
                                pf.Segments.Add(New LineSegment(New Point(ss.Rect.TopLeft.X * cf, ss.Rect.TopLeft.Y * cf), True))
                                pf.Segments.Add(New LineSegment(New Point(ss.Rect.TopRight.X * cf, ss.Rect.TopRight.Y * cf), True))
                                pf.Segments.Add(New LineSegment(New Point(ss.Rect.BottomRight.X * cf, ss.Rect.BottomRight.Y * cf), True))
                                pf.Segments.Add(New LineSegment(New Point(ss.Rect.BottomLeft.X * cf, ss.Rect.BottomLeft.Y * cf), True))
                            End If
                            geoCrocino.Figures.Add(pf)
                            If ss.Transform IsNot System.Windows.Media.Transform.Identity Then
                                Dim miaTR As New MatrixTransform
                                ' The linear part is copied as is, but the offsets are multiplied
                                ' by cf because the points are already scaled. For a uniform scale
                                ' s, M(s·p) + s·t equals s·(M·p + t). For example, with cf = 2 an
                                ' offset of 10 becomes 20, which is where the scaled original
                                ' would land.
                                miaTR.Matrix = New Matrix(CType(ss.Transform, MatrixTransform).Matrix.M11, CType(ss.Transform, MatrixTransform).Matrix.M12, CType(ss.Transform, MatrixTransform).Matrix.M21, CType(ss.Transform, MatrixTransform).Matrix.M22, CType(ss.Transform, MatrixTransform).Matrix.OffsetX * cf, CType(ss.Transform, MatrixTransform).Matrix.OffsetY * cf)
                                geoCrocino = SVG.RotateGeometryMatrix(geoCrocino, miaTR)
                            End If

                            ' Rectangles are candidates only when square marks ("S") are sought.
                            If VariabiliGlobali.TipoCrocino = "S" Then
                                ' Both bounds are rounded to two decimals through Format and must
                                ' then lie within 0.03 of dimCrocino. With dimCrocino 5, a width
                                ' of 5.024 rounds to 5.02 and passes, while 5.04 fails. The fill,
                                ' not the stroke, must be a SolidColorBrush.
                                If (Math.Abs(Format(geoCrocino.Bounds.Width, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03 And Math.Abs(Format(geoCrocino.Bounds.Height, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03) AndAlso TypeOf child.Brush Is SolidColorBrush Then
                                    ' Pure black and three fixed near-black values are accepted
                                    ' without asking.
                                    Dim isblk As Boolean = CType(child.Brush, SolidColorBrush).Color = Colors.Black Or CType(child.Brush, SolidColorBrush).Color = FunzioniESub.Hex2RGB("#FF2B2A29") Or CType(child.Brush, SolidColorBrush).Color = FunzioniESub.Hex2RGB("#FF131516") Or CType(child.Brush, SolidColorBrush).Color = FunzioniESub.Hex2RGB("#FF231F20")
                                    ' Any other colour passes if coloreCrocino accepts its string
                                    ' form. Otherwise frmCropMarkColor is opened with that colour,
                                    ' and the mark counts only if addedd is set once open returns.
                                    If isblk Or coloreCrocino(CType(child.Brush, SolidColorBrush).Color.ToString()) Then
                                        nc = nc + 1
                                    Else
                                        Dim w As New frmCropMarkColor
                                        w.open(CType(child.Brush, SolidColorBrush).Color.ToString())
                                        If w.addedd Then
                                            nc = nc + 1
                                        End If
                                    End If
                                End If
                            End If
                        Case = "EllipseGeometry"
                            Dim sss As EllipseGeometry = child.Geometry
                            Try
                                colore = CType(child.Pen.Brush, SolidColorBrush).Color
                            Catch ex As Exception
                            End Try
                            ' GetEllipse receives the full width and height scaled by cf, and a
                            ' position equal to the centre minus half of each radius, also scaled.
                            ' For example, RadiusX 4, Center.X 10 and cf 1 give a width of 8 at x
                            ' 8.
                            geoCrocino = SVG.GetEllipse(sss.RadiusX * 2 * cf, sss.RadiusY * 2 * cf, (sss.Center.X - (sss.RadiusX / 2)) * cf, (sss.Center.Y - (sss.RadiusY / 2)) * cf)
                            If sss.Transform IsNot System.Windows.Media.Transform.Identity Then
                                Dim miaTR As New MatrixTransform
                                miaTR.Matrix = New Matrix(CType(sss.Transform, MatrixTransform).Matrix.M11, CType(sss.Transform, MatrixTransform).Matrix.M12, CType(sss.Transform, MatrixTransform).Matrix.M21, CType(sss.Transform, MatrixTransform).Matrix.M22, CType(sss.Transform, MatrixTransform).Matrix.OffsetX * cf, CType(sss.Transform, MatrixTransform).Matrix.OffsetY * cf)
                                geoCrocino = SVG.RotateGeometryMatrix(geoCrocino, miaTR)
                            End If

                            ' This is the same size and colour test as for rectangles, applied
                            ' only when round marks ("C") are sought.
                            If VariabiliGlobali.TipoCrocino = "C" Then
                                If (Math.Abs(Format(geoCrocino.Bounds.Width, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03 And Math.Abs(Format(geoCrocino.Bounds.Height, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03) AndAlso TypeOf child.Brush Is SolidColorBrush Then
                                    Dim isblk As Boolean = CType(child.Brush, SolidColorBrush).Color = Colors.Black Or CType(child.Brush, SolidColorBrush).Color = FunzioniESub.Hex2RGB("#FF2B2A29") Or CType(child.Brush, SolidColorBrush).Color = FunzioniESub.Hex2RGB("#FF131516") Or CType(child.Brush, SolidColorBrush).Color = FunzioniESub.Hex2RGB("#FF231F20")
                                    If isblk Or coloreCrocino(CType(child.Brush, SolidColorBrush).Color.ToString()) Then
                                        nc = nc + 1
                                    Else
                                        Dim w As New frmCropMarkColor
                                        w.open(CType(child.Brush, SolidColorBrush).Color.ToString())
                                        If w.addedd Then
                                            nc = nc + 1
                                        End If
                                    End If
                                End If
                            End If
                        Case = "PathGeometry"
                            Dim NoColore As Boolean = False
                            Try
                                colore = CType(child.Pen.Brush, SolidColorBrush).Color
                            Catch ex As Exception
                                ' A path without a usable solid stroke is flagged NoColore and
                                ' clears Continuo at once, so it is always tested itself.
                                NoColore = True
                                Continuo = False
                            End Try
                            geoCrocino = child.Geometry.GetFlattenedPathGeometry().Clone()
                            ' geoCrocino is built by SVG.ToLineSegmentSVG with cf, then
                            ' ScalaPuntiIllustrator is applied, and the source fill rule is
                            ' carried over.
                            geoCrocino = SVG.ToLineSegmentSVG(child.Geometry.Clone(), cf)
                            SVG.ScalaPuntiIllustrator(geoCrocino, cf)
                            geoCrocino.FillRule = child.Geometry.FillRule
                            ' preCr is taken before the closing segments and the transform are
                            ' added, as is preCroc, so both sides of the comparison are
                            ' untransformed outlines.
                            Dim preCr As PathGeometry = geoCrocino.Clone()
                            If NoColore Then
                                preCroc = geoCrocino.Clone()
                            End If
                            For p = 0 To child.Geometry.Figures.Count - 1
                                ' A figure whose string form ends with "z" is closed, so a line
                                ' back to its start point is appended for IsRettangolo and
                                ' IsEllisseOCerchio to see. Figures are matched by index, which
                                ' relies on geoCrocino keeping one figure per source figure.
                                If child.Geometry.Figures(p).ToString().EndsWith("z") Then
                                    geoCrocino.Figures(p).Segments.Add(New LineSegment(geoCrocino.Figures(p).StartPoint, True))
                                End If
                            Next
                            If child.Geometry.Transform IsNot System.Windows.Media.Transform.Identity Then
                                Dim miaTr As New MatrixTransform
                                miaTr.Matrix = New Matrix(CType(child.Geometry.Transform, MatrixTransform).Matrix.M11, CType(child.Geometry.Transform, MatrixTransform).Matrix.M12, CType(child.Geometry.Transform, MatrixTransform).Matrix.M21, CType(child.Geometry.Transform, MatrixTransform).Matrix.M22, CType(child.Geometry.Transform, MatrixTransform).Matrix.OffsetX * cf, CType(child.Geometry.Transform, MatrixTransform).Matrix.OffsetY * cf)
                                geoCrocino = SVG.RotateGeometryMatrix(geoCrocino, miaTr)
                            End If
                            ' The test is skipped only when the previous path had no stroke and
                            ' this one equals it, so a fill followed by its identical outline
                            ' counts as one mark. VB Or evaluates both sides, so
                            ' UgualePrecedenteGeometria is called even when Continuo is False.
                            If Not Continuo Or Not UgualePrecedenteGeometria(preCr, preCroc) Then
                                ' A path must be a single figure that IsRettangolo accepts (for
                                ' "S") or IsEllisseOCerchio accepts (for "C"). The figure is
                                ' passed as a clone.
                                If (VariabiliGlobali.TipoCrocino = "S" AndAlso geoCrocino.Figures.Count = 1 AndAlso IsRettangolo(geoCrocino.Figures(0).Clone())) Or (VariabiliGlobali.TipoCrocino = "C" AndAlso geoCrocino.Figures.Count = 1 AndAlso IsEllisseOCerchio(geoCrocino.Figures(0).Clone())) Then
                                    If Math.Abs(Format(geoCrocino.Bounds.Width, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03 And Math.Abs(Format(geoCrocino.Bounds.Height, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03 Then
                                        ' Here the fill is not type-checked first. A missing or
                                        ' non-solid fill throws in the cast, the error is
                                        ' swallowed, and that path is simply not counted.
                                        Try
                                            Dim isblk As Boolean = CType(child.Brush, SolidColorBrush).Color = Colors.Black Or CType(child.Brush, SolidColorBrush).Color = FunzioniESub.Hex2RGB("#FF2B2A29") Or CType(child.Brush, SolidColorBrush).Color = FunzioniESub.Hex2RGB("#FF131516") Or CType(child.Brush, SolidColorBrush).Color = FunzioniESub.Hex2RGB("#FF231F20")
                                            If isblk Or coloreCrocino(CType(child.Brush, SolidColorBrush).Color.ToString()) Then
                                                nc = nc + 1
                                            Else
                                                Dim w As New frmCropMarkColor
                                                w.open(CType(child.Brush, SolidColorBrush).Color.ToString())
                                                If w.addedd Then
                                                    nc = nc + 1
                                                End If
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            End If
                            ' After a stroke-less path the chain stays open for a following path
                            ' child. A stroked path closes the chain and drops the stored
                            ' geometry.
                            If NoColore Then
                                Continuo = True
                            Else
                                preCroc = Nothing
                                Continuo = False
                            End If
                    End Select
                End If
            Next
            ' Exactly four accepted marks make one reading: a new Lettura is appended to
            ' listaLetture, and nothing from the marks is copied into it here.
            If nc = 4 Then
                Dim letturaTemp As New Lettura
                listaLetture.Add(letturaTemp)
            End If
        End If
    End Sub
End Class

Partial Public Class MainWindow
    ''' <summary>
    ''' A single drawing outside a group makes no group of four marks, so it starts no reading of
    ''' its own: DisegnaMulti takes its position into listaPosTeoricheCrocini when it is a mark.
    ''' </summary>
    Private Sub IndividuaCrocino(ODGChild As GeometryDrawing, cf As Double)
    End Sub
End Class
