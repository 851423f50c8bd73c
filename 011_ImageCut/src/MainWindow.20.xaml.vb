' Walks a WPF drawing tree and turns each GeometryDrawing into cut elements on the passepartout
' held in MyPassP. DrawingGroup nodes are followed recursively, children in order. Rectangles,
' ellipses, paths and lines are first rebuilt as figures scaled by CF, and only mode 0 builds any.
' Each figure that survives the clean-up and size tests becomes a PassElement whose cut type and
' tool come from the stroke colour. Crop marks are picked out by shape, size and fill colour. The
' fields colore, PrevNoStroke, NPGPREV, NPGPREVPassCount and VariabiliGlobali.crocino carry state
' between sibling calls, so a fill-only path can hand its elements to the stroke-only path that
' follows it.
Imports _0_WPFLibrary
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports VStudioClass
Imports VStudioWDLL
Imports VStudioWDLL.EnumClass
Imports VStudioWDLL.LavorazioneShared.VSettings

Imports VStudioWDLL.FunzioniESub

Imports System.Security.Cryptography
Imports QRCodeEncoderDecoderLibrary
Imports System.Windows.Documents

Imports pco.ModuleWrapperWpf
Imports VStudioWDLL.LavorazioneShared

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns False only when a colour maps to TypeOfCut.Indefinito while unknown cut types are
    ''' disabled. That result stops the whole recursion, because each DrawingGroup level returns
    ''' False as soon as a child does. Drawings of any other kind, geometry types not listed below,
    ''' and mode values other than 0 add nothing and return True.
    ''' </summary>
    Private Function DisegnaMulti(ODGChild As Object, mode As Integer, CF As Double, draw As Boolean, Gruppo As String, OffsetY As Double, _possiblenames As List(Of String)) As Boolean
        Try
            ' Runs on every node, groups included, and any exception it throws is swallowed so
            ' that the drawing is still processed.
            IndividuaGruppoCrocini(ODGChild, CF)
        Catch ex As Exception

        End Try


        If TypeOf ODGChild Is GeometryDrawing Then
            Dim GD As GeometryDrawing = ODGChild
            ' The element name is looked up in the name scope of ODG against the candidate names
            ' passed in. Every element created from this drawing gets the same name.
            Dim Name As String = XAMLUtility.GetXamlNameFromNameScope(ODG, GD, _possiblenames)

            Dim pg As New PathGeometry
            ' Branches on the runtime type name. Each branch leaves its figures in pg, and the
            ' shared block after the Select turns them into elements. A type not listed here
            ' leaves pg empty, so nothing is added.
            Select Case ODGChild.Geometry.GetType.Name
                Case "RectangleGeometry"
                    Select Case mode
                        Case 0
                            Dim RG As System.Windows.Media.RectangleGeometry = ODGChild.Geometry
                            Try
                                ' The stroke colour chooses the cut type later on. If the pen is
                                ' missing or its brush is not a SolidColorBrush, the cast throws
                                ' and colore keeps whatever value it already held.
                                colore = DirectCast(DirectCast(ODGChild, System.Windows.Media.GeometryDrawing).Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                            Catch ex As Exception

                            End Try
                            Dim pf As New PathFigure
                            ' Rounded corners are drawn only when both radii are non-zero. With
                            ' one radius at zero the plain five-point outline in the Else branch
                            ' is used.
                            If Not RG.RadiusX = 0 And Not RG.RadiusY = 0 Then
                                Dim X As Double = RG.Rect.Left * CF
                                Dim Y As Double = RG.Rect.Bottom * CF
                                Dim x1 As Double = RG.Rect.Right * CF
                                Dim y1 As Double = RG.Rect.Top * CF

                                ' The radii are scaled by CF like the corners, so the arc centres
                                ' sit a and b in from each edge.
                                Dim a As Double = RG.RadiusX * CF
                                Dim b As Double = RG.RadiusY * CF

                                ' Starts on the bottom edge, one radius in from the left. The
                                ' first arc segment then draws the straight bottom edge as it
                                ' reaches the bottom-right corner.
                                Dim ptP As Point = New Point(X + a, Y) 'parte dal centro del lato inferiore
                                pf.StartPoint = ptP
                                Dim ptC As Point = New Point(x1 - a, Y - b) 'centro in basso a destra dell'ellissi
                                Dim angiS As Double = 90 'sexagesimali asse x
                                ' Each quarter arc is split into 99 steps of 90/99 ≈ 0.909
                                ' degrees. At i = 99 the angle is exactly the end angle, here 90 −
                                ' 0.909·99 = 0.
                                Dim angoloIncremento As Double = Math.Abs(Math.Abs(0 - angiS) / 99)
                                For i As Integer = 1 To 99
                                    ' EllipsPointAt is given the full axes 2a and 2b and the angle
                                    ' in degrees. The point it returns is then moved onto the
                                    ' corner centre ptC.
                                    Dim ptA As Point = FunzioniESub.EllipsPointAt(2 * a, 2 * b, angiS - angoloIncremento * i)
                                    ptA += New Vector(ptC.X, ptC.Y)
                                    'Draw
                                    Dim ls As New LineSegment(ptA, True)
                                    pf.Segments.Add(ls)
                                Next
                                'Draw raggio verso il basso 
                                ptC = New Point(x1 - a, y1 + b) 'centro in alto a destra dell'ellissi
                                angiS = 360 'sexagesimali asse x
                                ' The second corner sweeps 360 down to 270, the third 270 down to
                                ' 180 and the fourth 180 down to 90, each around its own corner
                                ' centre. Between arcs, the first segment of the next arc draws
                                ' the straight edge.
                                angoloIncremento = Math.Abs(Math.Abs(270 - angiS) / 99)
                                For i As Integer = 1 To 99
                                    Dim ptA As Point = FunzioniESub.EllipsPointAt(2 * a, 2 * b, angiS - angoloIncremento * i)
                                    ptA += New Vector(ptC.X, ptC.Y)
                                    'Draw
                                    Dim ls As New LineSegment(ptA, True)
                                    pf.Segments.Add(ls)
                                Next
                                'Draw raggio verso il basso 
                                ptC = New Point(X + a, y1 + b) 'centro in alto a sinistra dell'ellissi
                                angiS = 270 'sexagesimali asse x
                                angoloIncremento = Math.Abs(Math.Abs(180 - angiS) / 99)
                                For i As Integer = 1 To 99
                                    Dim ptA As Point = FunzioniESub.EllipsPointAt(2 * a, 2 * b, angiS - angoloIncremento * i)
                                    ptA += New Vector(ptC.X, ptC.Y)
                                    'Draw
                                    Dim ls As New LineSegment(ptA, True)
                                    pf.Segments.Add(ls)
                                Next
                                'Draw raggio verso il basso 
                                ptC = New Point(X + a, Y - b) 'centro in basso a sinistra dell'ellissi
                                angiS = 180 'sexagesimali asse x
                                angoloIncremento = Math.Abs(Math.Abs(90 - angiS) / 99)
                                For i As Integer = 1 To 99
                                    Dim ptA As Point = FunzioniESub.EllipsPointAt(2 * a, 2 * b, angiS - angoloIncremento * i)
                                    ptA += New Vector(ptC.X, ptC.Y)
                                    'Draw
                                    Dim ls As New LineSegment(ptA, True)
                                    pf.Segments.Add(ls)
                                Next
                            Else
                                ' For square corners the outline goes bottom-left, top-left,
                                ' top-right, bottom-right and back to bottom-left. The extra last
                                ' point closes the figure explicitly, since later code works only
                                ' from the segments.
                                pf.StartPoint = New Point(RG.Rect.BottomLeft.X * CF, RG.Rect.BottomLeft.Y * CF)
                                pf.Segments.Add(New LineSegment(New Point(RG.Rect.TopLeft.X * CF, RG.Rect.TopLeft.Y * CF), True))
                                pf.Segments.Add(New LineSegment(New Point(RG.Rect.TopRight.X * CF, RG.Rect.TopRight.Y * CF), True))
                                pf.Segments.Add(New LineSegment(New Point(RG.Rect.BottomRight.X * CF, RG.Rect.BottomRight.Y * CF), True))
                                pf.Segments.Add(New LineSegment(New Point(RG.Rect.BottomLeft.X * CF, RG.Rect.BottomLeft.Y * CF), True))
                            End If
                            pg.Figures.Add(pf)
                            ' The transform must be a MatrixTransform. Its linear part is copied
                            ' as is, and only the offsets are multiplied by CF because the points
                            ' are already scaled. For example, with CF 2 an OffsetX of 10 becomes
                            ' 20.
                            If Not RG.Transform Is Transform.Identity Then
                                Dim mt As New MatrixTransform
                                mt.Matrix = New Matrix(DirectCast(RG.Transform, MatrixTransform).Matrix.M11, DirectCast(RG.Transform, MatrixTransform).Matrix.M12, DirectCast(RG.Transform, MatrixTransform).Matrix.M21, DirectCast(RG.Transform, MatrixTransform).Matrix.M22, DirectCast(RG.Transform, MatrixTransform).Matrix.OffsetX * CF, DirectCast(RG.Transform, MatrixTransform).Matrix.OffsetY * CF)
                                pg = SVG.RotateGeometryMatrix(pg, mt)
                            End If

                            ' Rectangles can be crop marks only in "S" mode. OffsetY is not
                            ' applied in this branch, so the mark is located from the scaled,
                            ' transformed bounds alone.
                            Select Case VariabiliGlobali.TipoCrocino
                                Case "S"
                                    ' Format rounds each value to two decimals, and the strings
                                    ' are converted back to numbers for the subtraction. With
                                    ' dimCrocino 5, a width of 5.02 passes (0.02 ≤ 0.03) and 5.04
                                    ' fails. Both width and height must pass.
                                    If Math.Abs(Format(pg.Bounds.Width, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03 And Math.Abs(Format(pg.Bounds.Height, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03 Then
                                        Dim IsSolidColor As Boolean = True
                                        Dim c As Color
                                        Try
                                            ' Crop marks are judged by their fill brush, not their
                                            ' stroke. A missing or non-solid fill makes the cast
                                            ' throw, and such a shape is never a crop mark.
                                            c = DirectCast(DirectCast(ODGChild, System.Windows.Media.GeometryDrawing).Brush, System.Windows.Media.SolidColorBrush).Color
                                            IsSolidColor = True
                                        Catch ex As Exception
                                            c = Nothing
                                            IsSolidColor = False
                                        End Try
                                        ' Black, three fixed colours and any colour that
                                        ' coloreCrocino accepts are taken as crop-mark colours
                                        ' without asking the user.
                                        If IsSolidColor AndAlso (c = Colors.Black Or c = FunzioniESub.Hex2RGB("#FF2B2A29") Or c = FunzioniESub.Hex2RGB("#FF131516") Or c = FunzioniESub.Hex2RGB("#FF231F20") Or coloreCrocino(c.ToString)) Then 'debug provvisorio 
                                            VariabiliGlobali.crocino = True
                                            ' The mark is stored at its bounds' left edge, with Y
                                            ' measured from the passepartout bottom. For example,
                                            ' Height 500 and Bounds.Bottom 480 give y = 20. It is
                                            ' added to the latest reading only when one exists.
                                            If listaLetture.Count > 0 Then listaLetture(listaLetture.Count - 1).CMList.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))
                                            VariabiliGlobali.listaPosTeoricheCrocini.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))

                                        ElseIf IsSolidColor Then
                                            ' Any other solid fill colour is offered to the user
                                            ' in a dialog, and the shape counts as a crop mark
                                            ' only if the dialog's addedd flag comes back set.
                                            Dim frmColoreCropMark As frmCropMarkColor = New frmCropMarkColor
                                            Dim c1 As Color = DirectCast(DirectCast(ODGChild, System.Windows.Media.GeometryDrawing).Brush, System.Windows.Media.SolidColorBrush).Color
                                            Call frmColoreCropMark.open(c1.ToString)
                                            If frmColoreCropMark.addedd Then
                                                ' Setting crocino makes the element-building loop
                                                ' below turn the next element it adds into a crop
                                                ' mark, with normal cut and CutIndex −100.
                                                VariabiliGlobali.crocino = True
                                                If listaLetture.Count > 0 Then listaLetture(listaLetture.Count - 1).CMList.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))
                                                VariabiliGlobali.listaPosTeoricheCrocini.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))
                                            End If
                                        End If
                                    End If
                                Case "C"
                            End Select
                        Case 1

                    End Select
                Case "EllipseGeometry"
                    Select Case mode
                        Case 0
                            Dim EG As System.Windows.Media.EllipseGeometry = ODGChild.Geometry
                            Try
                                colore = DirectCast(DirectCast(ODGChild, System.Windows.Media.GeometryDrawing).Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                            Catch ex As Exception

                            End Try
                            ' GetEllipse gets the full diameters and a position equal to the
                            ' centre minus half a radius, all times CF. For example, centre 10 and
                            ' RadiusX 4 at CF 1 give width 8 and X 8.
                            pg = SVG.GetEllipse((EG.RadiusX * 2 * CF), (EG.RadiusY * 2 * CF), (EG.Center.X - EG.RadiusX / 2) * CF, (EG.Center.Y - EG.RadiusY / 2) * CF)

                            If Not EG.Transform Is Transform.Identity Then
                                Dim mt As New MatrixTransform
                                mt.Matrix = New Matrix(DirectCast(EG.Transform, MatrixTransform).Matrix.M11, DirectCast(EG.Transform, MatrixTransform).Matrix.M12, DirectCast(EG.Transform, MatrixTransform).Matrix.M21, DirectCast(EG.Transform, MatrixTransform).Matrix.M22, DirectCast(EG.Transform, MatrixTransform).Matrix.OffsetX * CF, DirectCast(EG.Transform, MatrixTransform).Matrix.OffsetY * CF)
                                pg = SVG.RotateGeometryMatrix(pg, mt)
                            End If

                            ' Ellipses and circles are crop-mark candidates only in "C" mode. The
                            ' size and colour tests then match the rectangle branch.
                            Select Case VariabiliGlobali.TipoCrocino
                                Case "S"
                                Case "C"
                                    If Math.Abs(Format(pg.Bounds.Width, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03 And Math.Abs(Format(pg.Bounds.Height, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03 Then
                                        Dim IsSolidColor As Boolean = True
                                        Dim c As Color
                                        Try
                                            c = DirectCast(DirectCast(ODGChild, System.Windows.Media.GeometryDrawing).Brush, System.Windows.Media.SolidColorBrush).Color
                                            IsSolidColor = True
                                        Catch ex As Exception
                                            c = Nothing
                                            IsSolidColor = False
                                        End Try
                                        If IsSolidColor AndAlso (c = Colors.Black Or c = FunzioniESub.Hex2RGB("#FF2B2A29") Or c = FunzioniESub.Hex2RGB("#FF131516") Or c = FunzioniESub.Hex2RGB("#FF231F20") Or coloreCrocino(c.ToString)) Then 'debug provvisorio 
                                            VariabiliGlobali.crocino = True
                                            If listaLetture.Count > 0 Then listaLetture(listaLetture.Count - 1).CMList.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))
                                            VariabiliGlobali.listaPosTeoricheCrocini.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))

                                        ElseIf IsSolidColor Then
                                            Dim frmColoreCropMark As frmCropMarkColor = New frmCropMarkColor
                                            Dim c1 As Color = DirectCast(DirectCast(ODGChild, System.Windows.Media.GeometryDrawing).Brush, System.Windows.Media.SolidColorBrush).Color
                                            Call frmColoreCropMark.open(c1.ToString)
                                            If frmColoreCropMark.addedd Then
                                                VariabiliGlobali.crocino = True
                                                If listaLetture.Count > 0 Then listaLetture(listaLetture.Count - 1).CMList.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))
                                                VariabiliGlobali.listaPosTeoricheCrocini.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))
                                            End If
                                        End If
                                    End If
                            End Select
                        Case 1
                    End Select
                Case "PathGeometry"
                    ' predott marks a path that has no solid stroke, meaning a fill-only shape
                    ' that may be paired with the next stroke-only path.
                    Dim predott As Boolean = False
                    Select Case mode
                        Case 0
                            Try
                                colore = DirectCast(DirectCast(ODGChild, System.Windows.Media.GeometryDrawing).Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                            Catch ex As Exception
                                ' PrevNoStroke is cleared here, so the pairing test further down
                                ' cannot fire for a path that itself has no stroke.
                                predott = True
                                PrevNoStroke = False
                            End Try

                            pg = ODGChild.Geometry.GetFlattenedPathGeometry.Clone
                            ' The path is rebuilt as line segments scaled by CF and then passed
                            ' through ScalaPuntiIllustrator. The resulting pg is what every later
                            ' step works on.
                            pg = SVG.ToLineSegmentSVG(ODGChild.Geometry.Clone, CF)
                            SVG.ScalaPuntiIllustrator(pg, CF)

                            ' Keeps the source fill rule, which the rebuilt geometry would not
                            ' otherwise have.
                            pg.FillRule = DirectCast(ODGChild.Geometry, PathGeometry).FillRule
                            Dim pg3 As PathGeometry = pg.Clone ' --old
                            If predott Then
                                NPGPREV = pg.Clone()
                                ' The elements made from this fill-only path are the ones
                                ' added to PassElements after this count.
                                NPGPREVPassCount = CType(MyPassP, Passepartout).PassElements.Count
                            End If
                            ' Figures closed in the source, whose text form ends in "z", get an
                            ' explicit segment back to their start point. This relies on pg having
                            ' the same figures in the same order as the source geometry.
                            For i As Integer = 0 To DirectCast(ODGChild.Geometry, PathGeometry).Figures.Count - 1
                                If DirectCast(ODGChild.Geometry, PathGeometry).Figures(i).ToString.EndsWith("z") Then
                                    pg.Figures(i).Segments.Add(New LineSegment(pg.Figures(i).StartPoint, True))
                                End If
                            Next

                            If Not ODGChild.Geometry.Transform Is Transform.Identity Then
                                Dim mt As New MatrixTransform
                                mt.Matrix = New Matrix(DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M11, DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M12, DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M21, DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M22, DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.OffsetX * CF, DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.OffsetY * CF)
                                pg = SVG.RotateGeometryMatrix(pg, mt)
                            End If

                            ' Only this branch shifts the geometry, by 0 in X and OffsetY in Y,
                            ' and it does so before the crop-mark bounds are read.
                            pg = TrasformGeo.AddValToPoint(pg, 0, OffsetY)

                            Dim CurType As VStudioClass.EnumClass.TypeOfCut
                            Dim toolcode As String
                            ' A stroke-only path with the same shape as the fill-only path
                            ' just before it does not become a new element. Its stroke colour
                            ' only sets the cut type and tool of the elements already made from
                            ' that fill. pg3 and NPGPREV are both taken before closing
                            ' segments, the transform and OffsetY are applied, so the two
                            ' shapes are compared at the same stage.
                            If PrevNoStroke AndAlso UgualePrecedenteGeometria(pg3, NPGPREV) Then
                                ' The default tool is kept if colore is unset, and in that case
                                ' the earlier elements are left unchanged.
                                toolcode = FunzioniGeneriche.GetDefautlToolCode()
                                If IsNothing(colore) = False Then
                                    CurType = ConvertColorCodeInTypeOfCut(colore)
                                    If VariabiliGlobali.ICSetting.EnableUnknownCutType Then
                                        If CurType = TypeOfCut.Indefinito Then
                                            If VariabiliGlobali.ListaColoriSconosciuti.Contains(colore.ToString) Then
                                                ' Unknown colours get codes from 1001 upward, in the
                                                ' order first seen. With two colours already listed,
                                                ' a new one gets 1003 and is stored at index 2, so
                                                ' it maps to 1003 again next time.
                                                CurType = 1001 + VariabiliGlobali.ListaColoriSconosciuti.IndexOf(colore.ToString)
                                            Else
                                                CurType = 1001 + VariabiliGlobali.ListaColoriSconosciuti.Count
                                                VariabiliGlobali.ListaColoriSconosciuti.Add(colore.ToString)
                                            End If
                                        End If
                                    Else
                                        If CurType = TypeOfCut.Indefinito Then
                                            colore = Nothing
                                            ' colore is cleared before returning False, so the
                                            ' rejected colour is not carried into the next
                                            ' drawing.
                                            Return False
                                        End If
                                    End If
                                    toolcode = FunzioniGeneriche.GetToolDefaultPerTipoTaglio(CurType)
                                    ' Every element made from the previous fill-only path, one
                                    ' per kept figure, gets the cut type and tool. A path whose
                                    ' figures were all dropped made none, so none is changed.
                                    For k As Integer = NPGPREVPassCount To CType(MyPassP, Passepartout).PassElements.Count - 1
                                        CType(MyPassP, Passepartout).PassElements(k).Apertures(0).CutType = CurType
                                        CType(MyPassP, Passepartout).PassElements(k).Apertures(0).UtensileCode = toolcode
                                    Next
                                    colore = Nothing
                                End If
                                ' Clears the pairing state and returns without building elements
                                ' from this stroke-only path, whose shape already exists as the
                                ' fill's elements.
                                NPGPREV = Nothing
                                PrevNoStroke = False
                                Return True
                            End If
                            ' And binds tighter than Or here. The test reads as: a
                            ' single-figure square in S mode, or a single-figure ellipse or
                            ' circle in C mode. pg.Figures(0) is read only after the count is
                            ' checked.
                            If VariabiliGlobali.TipoCrocino = "S" AndAlso pg.Figures.Count = 1 AndAlso IsRettangolo(pg.Figures(0).Clone) Or VariabiliGlobali.TipoCrocino = "C" AndAlso pg.Figures.Count = 1 AndAlso IsEllisseOCerchio(pg.Figures(0).Clone) Then
                                ' Same two-decimal size test as for rectangles, here applied after
                                ' OffsetY and closing segments, using the path's bounds.
                                If Math.Abs(Format(pg.Bounds.Width, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03 And Math.Abs(Format(pg.Bounds.Height, "0.00") - Format(VariabiliGlobali.dimCrocino, "0.00")) <= 0.03 Then
                                    ' Any exception from the colour checks or the dialog is
                                    ' swallowed. The path then simply is not recorded as a crop
                                    ' mark.
                                    Try
                                        Dim IsSolidColor As Boolean = True
                                        Dim c As Color
                                        Try
                                            c = DirectCast(DirectCast(ODGChild, System.Windows.Media.GeometryDrawing).Brush, System.Windows.Media.SolidColorBrush).Color
                                            IsSolidColor = True
                                        Catch ex As Exception
                                            c = Nothing
                                            IsSolidColor = False
                                        End Try
                                        If IsSolidColor AndAlso (c = Colors.Black Or c = FunzioniESub.Hex2RGB("#FF2B2A29") Or c = FunzioniESub.Hex2RGB("#FF131516") Or c = FunzioniESub.Hex2RGB("#FF231F20") Or coloreCrocino(c.ToString)) Then 'debug provvisorio 
                                            VariabiliGlobali.crocino = True
                                            If listaLetture.Count > 0 Then listaLetture(listaLetture.Count - 1).CMList.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))
                                            VariabiliGlobali.listaPosTeoricheCrocini.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))

                                        ElseIf IsSolidColor Then
                                            Dim frmColoreCropMark As frmCropMarkColor = New frmCropMarkColor
                                            Dim c1 As Color = DirectCast(DirectCast(ODGChild, System.Windows.Media.GeometryDrawing).Brush, System.Windows.Media.SolidColorBrush).Color
                                            Call frmColoreCropMark.open(c1.ToString)
                                            If frmColoreCropMark.addedd Then
                                                VariabiliGlobali.crocino = True
                                                If listaLetture.Count > 0 Then listaLetture(listaLetture.Count - 1).CMList.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))
                                                VariabiliGlobali.listaPosTeoricheCrocini.Add(New Point(Format(pg.Bounds.Left, "0.00"), Format(CType(MyPassP, Passepartout).Height - pg.Bounds.Bottom, "0.00")))
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                            ' A fill-only path arms the pairing for the next sibling. Any other
                            ' path disarms it. Rectangle, ellipse and line drawings leave both
                            ' fields as they are.
                            If predott Then
                                PrevNoStroke = True
                            Else
                                NPGPREV = Nothing
                                PrevNoStroke = False
                            End If

                        Case 1

                    End Select

                Case "LineGeometry"

                    Select Case mode
                        Case 0
                            Dim LG As System.Windows.Media.LineGeometry = ODGChild.Geometry
                            'Disegno riga

                            Try
                                colore = DirectCast(DirectCast(ODGChild, System.Windows.Media.GeometryDrawing).Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                            Catch ex As Exception

                            End Try

                            ' A line becomes one figure with a single segment from the scaled
                            ' start point to the scaled end point.
                            Dim pf As New PathFigure
                            pf.StartPoint = New Point(LG.StartPoint.X * CF, LG.StartPoint.Y * CF)
                            pf.Segments.Add(New LineSegment(New Point(LG.EndPoint.X * CF, LG.EndPoint.Y * CF), True))
                            pg.Figures.Add(pf)
                            If Not LG.Transform Is Transform.Identity Then
                                Dim mt As New MatrixTransform
                                mt.Matrix = New Matrix(DirectCast(LG.Transform, MatrixTransform).Matrix.M11, DirectCast(LG.Transform, MatrixTransform).Matrix.M12, DirectCast(LG.Transform, MatrixTransform).Matrix.M21, DirectCast(LG.Transform, MatrixTransform).Matrix.M22, DirectCast(LG.Transform, MatrixTransform).Matrix.OffsetX * CF, DirectCast(LG.Transform, MatrixTransform).Matrix.OffsetY * CF)
                                pg = SVG.RotateGeometryMatrix(pg, mt)
                            End If
                        Case 1
                    End Select

            End Select


            ' Every figure gathered above ends up here. The cut type and tool are worked out once
            ' per drawing, from colore.
            If pg.Figures.Count > 0 Then


                ' If colore is unset, CurType stays at its default value and the default tool from
                ' the line below is used.
                Dim CurType As VStudioClass.EnumClass.TypeOfCut

                Dim toolcode As String = FunzioniGeneriche.GetDefautlToolCode()

                If IsNothing(colore) = False Then
                    CurType = ConvertColorCodeInTypeOfCut(colore)
                    If VariabiliGlobali.ICSetting.EnableUnknownCutType Then
                        If CurType = TypeOfCut.Indefinito Then
                            If VariabiliGlobali.ListaColoriSconosciuti.Contains(colore.ToString) Then
                                CurType = 1001 + VariabiliGlobali.ListaColoriSconosciuti.IndexOf(colore.ToString)
                            Else
                                CurType = 1001 + VariabiliGlobali.ListaColoriSconosciuti.Count
                                VariabiliGlobali.ListaColoriSconosciuti.Add(colore.ToString)
                            End If
                        End If
                    Else
                        If CurType = TypeOfCut.Indefinito Then
                            colore = Nothing
                            Return False


                        End If
                    End If

                    ' colore is cleared after use so that it does not colour a later drawing whose
                    ' pen could not be read.
                    toolcode = FunzioniGeneriche.GetToolDefaultPerTipoTaglio(CurType)
                    colore = Nothing
                End If

                For Each pf As PathFigure In pg.Figures
                    ' Figures with no segments are skipped. Each kept figure becomes its own
                    ' PassElement with a one-figure geometry.
                    If pf.Segments.Count > 0 Then
                        VariabiliGlobali.UNDO = False
                        Dim LstPG As New List(Of PathGeometry)
                        Dim PGFig As New PathGeometry
                        PGFig.Figures.Add(pf.Clone())
                        ' invertiY and EliminaPuntiIntermediLineeOrtogonali are applied to the
                        ' one-figure copy before any test, so every later bound and distance check
                        ' uses their output.
                        SVG.invertiY(PGFig)
                        PGFig.Figures(0) = EliminaPuntiIntermediLineeOrtogonali(PGFig.Figures(0))
                        Dim LastPunto1 As New Point(-10000, -10000)
                        Dim LstLS1 As New List(Of LineSegment)
                        Dim LS1 As New LineSegment
                        ' Counts the digits after the dot in VSettings.FormatString: "0.000" gives
                        ' 3. If there is no dot, IndexOf returns −1 and the whole string's length
                        ' is used.
                        Dim numberAfterComma = VSettings.FormatString.Substring(VSettings.FormatString.IndexOf(".") + 1).Length

                        ' The loop below compares each point only with the previous segment's
                        ' point. So a first segment that ends on the start point is caught here
                        ' instead. All segments must be LineSegments for these casts to work.
                        If System.Math.Round(PGFig.Figures(0).StartPoint.X, numberAfterComma) = System.Math.Round(CType(PGFig.Figures(0).Segments(0), LineSegment).Point.X, numberAfterComma) And System.Math.Round(PGFig.Figures(0).StartPoint.Y, numberAfterComma) = System.Math.Round(CType(PGFig.Figures(0).Segments(0), LineSegment).Point.Y, numberAfterComma) Then 'aggiunto il 26/04/2020
                            LstLS1.Add(PGFig.Figures(0).Segments(0))
                        End If
                        ' Marks segments whose end equals the previous end at the rounded
                        ' precision. For example, points (5,0),(5,0) at 3 digits drop the second
                        ' one. The sentinel (−10000, −10000) keeps the first segment from
                        ' matching.
                        For i As Integer = 0 To PGFig.Figures(0).Segments.Count - 1
                            LS1 = PGFig.Figures(0).Segments(i)

                            If System.Math.Round(LS1.Point.X, numberAfterComma) = System.Math.Round(LastPunto1.X, numberAfterComma) And System.Math.Round(LS1.Point.Y, numberAfterComma) = System.Math.Round(LastPunto1.Y, numberAfterComma) AndAlso Not LstLS1.Contains(LS1) Then
                                LstLS1.Add(LS1)
                            End If
                            LastPunto1 = LS1.Point
                        Next
                        ' Removal happens after the scan so that the indexed loop above sees the
                        ' full list.
                        For Each LS2 As LineSegment In LstLS1
                            PGFig.Figures(0).Segments.Remove(LS2)
                        Next

                        ' A figure that is flat in width or height and has several segments is cut
                        ' down to its first segment, from the start point to that segment's end.
                        If PGFig.Figures(0).Segments.Count > 1 And (PGFig.Bounds.Width = 0 Or PGFig.Bounds.Height = 0) Then
                            Dim l As LineSegment = PGFig.Figures(0).Segments(0).Clone()
                            PGFig.Figures(0).Segments.Clear()
                            PGFig.Figures(0).Segments.Add(l)
                        End If

                        If PGFig.Figures(0).Segments.Count = 1 Then
                            ' A single segment that ends where it starts, to three decimals, has
                            ' zero length and is skipped.
                            If Format(PGFig.Figures(0).StartPoint.X, "0.000") = Format(CType(PGFig.Figures(0).Segments(0), LineSegment).Point.X, "0.000") AndAlso Format(PGFig.Figures(0).StartPoint.Y, "0.000") = Format(CType(PGFig.Figures(0).Segments(0), LineSegment).Point.Y, "0.000") Then Continue For


                        End If
                        ' Figures whose width and height are both no more than 0.1 mm after
                        ' conversion by ConvertUM are too small to cut and are dropped.
                        If Format(PGFig.Bounds.Width, "0.0000") <= FunzioniGeneriche.ConvertUM("mm", 0.1) AndAlso Format(PGFig.Bounds.Height, "0.0000") <= FunzioniGeneriche.ConvertUM("mm", 0.1) Then
                            Continue For
                        End If
                        Dim DistTraStartEEnd As Double = FunzioniGeneriche.Millimetri(VStudioClass.Utility.Distanza(PGFig.Figures(0).StartPoint, CType(PGFig.Figures(0).Segments(PGFig.Figures(0).Segments.Count - 1), LineSegment).Point))

                        ' A gap between end and start of at most 0.1 mm is closed with a final
                        ' segment. A gap of exactly 0 is left alone because the figure is already
                        ' closed. Figures with two or fewer segments are never closed here.
                        If DistTraStartEEnd <= 0.1 And DistTraStartEEnd <> 0 And PGFig.Figures(0).Segments.Count > 2 Then PGFig.Figures(0).Segments.Add(New LineSegment(PGFig.Figures(0).StartPoint, True))
                        ' Only figures that overlap the passepartout area, 0 to Width and 0 to
                        ' Height, become elements. With Width 300, a figure whose Left is 300 is
                        ' dropped.
                        If Not (PGFig.Bounds.Right <= 0 Or PGFig.Bounds.Left >= CType(MyPassP, Passepartout).Width Or PGFig.Bounds.Top > CType(MyPassP, Passepartout).Height Or PGFig.Bounds.Bottom < 0) Then
                            LstPG.Add(PGFig)
                            Dim v As New _0_WPFLibrary.V000(LstPG)
                            ' Each new element goes on the layer that GetMaxLayer returns at that
                            ' moment.
                            Dim Layer As Integer = FunzioniGeneriche.GetMaxLayer()
                            Dim LstLayer As New List(Of Short)
                            LstLayer.Add(Layer)
                            Dim lista As New List(Of VStudioClass.EnumClass.TypeOfCut)
                            ' A pending crop mark overrides the colour-derived type with a normal
                            ' cut and its default tool.
                            If VariabiliGlobali.crocino Then
                                lista.Add(TypeOfCut.normalCut)
                                toolcode = FunzioniGeneriche.GetToolDefaultPerTipoTaglio(TypeOfCut.normalCut)
                            Else
                                lista.Add(CurType)
                            End If

                            Dim listatool As New List(Of String)
                            listatool.Add(toolcode)
                            Dim PEL As New VStudioWDLL.PassElement(v, LstLayer, lista, listatool, True, Nothing)
                            PEL.Name = Name
                            If VariabiliGlobali.crocino Then
                                ' CutIndex −100 is the marker that the element is a crop mark.
                                PEL.CutIndex = -100
                            End If

                            If draw Then PEL.Draw(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height, True)

                            ' Appending to PassElements is what the pairing code relies on:
                            ' elements from index NPGPREVPassCount onward belong to the previous
                            ' fill-only path.
                            CType(MyPassP, Passepartout).PassElements.Add(PEL)
                            If listaLetture.Count > 0 Then listaLetture(listaLetture.Count - 1).PassList.Add(PEL)
                            ' The cutting group is set on the first aperture after the element has
                            ' been added to both lists.
                            PEL.Apertures(0).CuttingGroup = Gruppo
                            ' crocino is cleared only when an element is actually added. If every
                            ' figure is skipped, it stays set for the next drawing.
                            VariabiliGlobali.crocino = False

                        End If
                    End If
                Next

                ' Runs once per drawing that had figures, not once per element. DoEvents then gets
                ' this window's Dispatcher.
                DeselectAll()
                DoEvents(Me.Dispatcher)
            End If

        Else
            If ODGChild.GetType.Name = "DrawingGroup" Then
                ' StructIdx is bumped once per group, before its children are visited.
                StructIdx += 1

                For Each d As Object In ODGChild.children
                    ' Children are visited in order with the same mode, scale, offset and names.
                    ' Because of that order, a fill-only path and the stroke-only path after it
                    ' are seen one right after the other.
                    If Not DisegnaMulti(d, mode, CF, draw, Gruppo.ToString, OffsetY, _possiblenames) Then Return False
                Next
            End If

        End If
        Return True

    End Function


End Class
