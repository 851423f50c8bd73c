' Converts a loaded WPF drawing tree into cutting elements of the current pass. Disegna walks
' DrawingGroup nodes recursively. For each GeometryDrawing it rebuilds the geometry as
' straight-line PathGeometry scaled by CF, picks a cut type and tool code from the pen colour, and
' adds one PassElement per figure to VariabiliGlobali.MyPassP and to CanvasPP. The fields colore,
' PrevNoStroke and _previousGeometry carry state from one drawing to the next, so children must be
' visited in order: an unstroked path followed by an identical stroked path is merged by retagging
' the element already added instead of creating a second one. A False result means an unknown
' colour was met while unknown cut types are disabled, and it stops the whole walk.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Printing
Imports SharpVectors.Renderers.Wpf
Imports SharpVectors.Converters
Imports VstudioClass
Imports MyTextBox

Partial Public Class MainWindow
    Inherits Window

    '****************************************************************************************************************************************
    '*																		VARIABILI															*
    '****************************************************************************************************************************************

    '****************************************************************************************************************************************
    '*																		FUNCTION															*
    '****************************************************************************************************************************************
    Private Function Disegna(ByVal ODGChild As Object, ByVal mode As Integer, ByVal CF As Double, ByVal gruppo As String, ByVal offsetY As Double, ByVal _possiblenames As List(Of String)) As Boolean
        ' Returns True when the node and all its descendants were handled, including nodes of
        ' unsupported geometry type that produce nothing. It returns False as soon as a colour
        ' maps to UnknowCut while EnableUnknownCutType is off. P starts as an empty PathGeometry
        ' so the rectangle and line cases can add figures to it directly.
        Dim i As Integer
        Dim CP As PathFigure, P As PathGeometry, Draw_Paths As List(Of PathGeometry), Del_Nodes As List(Of LineSegment)
        If TypeOf ODGChild Is GeometryDrawing Then
            Dim GEOD = CType(ODGChild, GeometryDrawing)
            ' The name is resolved from LoadedDrawing's name scope against the candidate list, and
            ' every PassElement this drawing yields is given that name.
            Dim nome As String = _0_WPFLibrary.XAMLUtility.GetXamlNameFromNameScope(LoadedDrawing, GEOD, _possiblenames)
            P = New PathGeometry
            Select Case ODGChild.Geometry.GetType.Name
                Case "RectangleGeometry"
                    Dim GEO As RectangleGeometry = CType(ODGChild.Geometry, RectangleGeometry)
                    Dim X As Double, Y As Double, W As Double, H As Double, RX As Double, RY As Double
                    'Ulteriori modifiche per task 4067

                    Try
                        ' The pen colour goes into the colore field for the cut-type lookup below.
                        ' A drawing with no pen or a non-solid brush throws here and leaves colore
                        ' as it was, which is why colore is cleared after each use.
                        colore = CType(CType(ODGChild, GeometryDrawing).Pen.Brush, SolidColorBrush).Color
                    Catch ex As Exception
                    End Try
                    'Fine

                    CP = New PathFigure
                    ' Both radii must be non-zero for the rounded outline; otherwise the plain
                    ' rectangle is built. W, H, X and Y hold the left, bottom, right and top
                    ' edges, not a width and height.
                    If GEO.RadiusX <> 0 And GEO.RadiusY <> 0 Then
                        Dim num As Integer, ang As Double, ang_inc As Double, cpt As Point
                        W = GEO.Rect.Left * CF
                        H = GEO.Rect.Bottom * CF
                        X = GEO.Rect.Right * CF
                        Y = GEO.Rect.Top * CF
                        RX = GEO.RadiusX * CF
                        RY = GEO.RadiusY * CF
                        ' The rounded outline starts on the bottom edge after the bottom-left arc.
                        ' It traces four corner arcs of 99 segments each (bottom-right, top-right,
                        ' top-left, bottom-left), each around a corner centre inset by RX and RY.
                        ' The straight edges come from the jump between one arc's end and the next
                        ' arc's first point.
                        CP.StartPoint = New Point(W + RX, H)
                        cpt = New Point(X - RX, H - RY)
                        ang = 90
                        ' Each quarter is split into 99 equal steps: 90/99 is about 0.909 degrees,
                        ' so num=1 gives about 89.09 and num=99 gives exactly 0. The point
                        ' EllipsPointAt returns for that angle is offset by the corner centre cpt.
                        ang_inc = Math.Abs(Math.Abs(0 - ang) / 99)
                        For num = 1 To 99
                            CP.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(2 * RX, 2 * RY, ang - ang_inc * num), cpt), True))
                        Next
                        ' Same 90-degree sweep for the top-right corner, from 360 down to 270; the
                        ' next two corners run 270 to 180 and 180 to 90.
                        cpt = New Point(X - RX, Y + RY)
                        ang = 360
                        ang_inc = Math.Abs(Math.Abs(270 - ang) / 99)
                        For num = 1 To 99
                            CP.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(2 * RX, 2 * RY, ang - ang_inc * num), cpt), True))
                        Next
                        cpt = New Point(W + RX, Y + RY)
                        ang = 270
                        ang_inc = Math.Abs(Math.Abs(180 - ang) / 99)
                        For num = 1 To 99
                            CP.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(2 * RX, 2 * RY, ang - ang_inc * num), cpt), True))
                        Next
                        cpt = New Point(W + RX, H - RY)
                        ang = 180
                        ang_inc = Math.Abs(Math.Abs(90 - ang) / 99)
                        For num = 1 To 99
                            CP.Segments.Add(New LineSegment(Point.Add(FunzioniGrafiche.EllipsPointAt(2 * RX, 2 * RY, ang - ang_inc * num), cpt), True))
                        Next
                    Else
                        ' The sharp rectangle starts at bottom-left and visits top-left, top-right
                        ' and bottom-right, then returns to bottom-left, so the figure is closed
                        ' by an explicit fifth point.
                        CP.StartPoint = New Point(GEO.Rect.BottomLeft.X * CF, GEO.Rect.BottomLeft.Y * CF)
                        CP.Segments.Add(New LineSegment(New Point(GEO.Rect.TopLeft.X * CF, GEO.Rect.TopLeft.Y * CF), True))
                        CP.Segments.Add(New LineSegment(New Point(GEO.Rect.TopRight.X * CF, GEO.Rect.TopRight.Y * CF), True))
                        CP.Segments.Add(New LineSegment(New Point(GEO.Rect.BottomRight.X * CF, GEO.Rect.BottomRight.Y * CF), True))
                        CP.Segments.Add(New LineSegment(New Point(GEO.Rect.BottomLeft.X * CF, GEO.Rect.BottomLeft.Y * CF), True))
                    End If
                    P.Figures.Add(CP)
                    ' Only the offsets of the geometry's matrix are multiplied by CF, because the
                    ' points were already scaled; an OffsetX of 10 with CF 2 becomes 20, while M11
                    ' to M22 are reused unchanged. The transform is read as a MatrixTransform.
                    If GEO.Transform IsNot Transform.Identity Then
                        Dim MT As New MatrixTransform
                        MT.Matrix = New Matrix(CType(GEO.Transform, MatrixTransform).Matrix.M11, CType(GEO.Transform, MatrixTransform).Matrix.M12, CType(GEO.Transform, MatrixTransform).Matrix.M21, CType(GEO.Transform, MatrixTransform).Matrix.M22, CType(GEO.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(GEO.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        P = SVG.RotateGeometryMatrix(P, MT)
                    End If
                Case "EllipseGeometry"
                    Dim GEO As EllipseGeometry = CType(ODGChild.Geometry, EllipseGeometry)
                    'Ulteriori modifiche per task 4067

                    Try
                        colore = CType(CType(ODGChild, GeometryDrawing).Pen.Brush, SolidColorBrush).Color
                    Catch ex As Exception
                    End Try
                    'Fine

                    P = SVG.GetEllipse(GEO.RadiusX * 2 * CF, GEO.RadiusY * 2 * CF, (GEO.Center.X - GEO.RadiusX / 2) * CF, (GEO.Center.Y - GEO.RadiusY / 2) * CF)
                    If GEO.Transform IsNot Transform.Identity Then
                        Dim MT As New MatrixTransform
                        MT.Matrix = New Matrix(CType(GEO.Transform, MatrixTransform).Matrix.M11, CType(GEO.Transform, MatrixTransform).Matrix.M12, CType(GEO.Transform, MatrixTransform).Matrix.M21, CType(GEO.Transform, MatrixTransform).Matrix.M22, CType(GEO.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(GEO.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        P = SVG.RotateGeometryMatrix(P, MT)
                    End If
                Case "PathGeometry"
                    Dim PG As PathGeometry, exc As Boolean = False
                    Try
                        ' A path without a usable solid pen sets exc. Such an unstroked path is
                        ' remembered below so that an identical stroked path that follows can be
                        ' merged into it.
                        colore = CType(CType(ODGChild, GeometryDrawing).Pen.Brush, SolidColorBrush).Color
                    Catch ex As Exception
                        exc = True
                        PrevNoStroke = False
                    End Try
                    'Ulteriori modifiche per task 4067
                    P = ODGChild.Geometry.GetFlattenedPathGeometry.Clone
                    ' The path is rebuilt from line segments by SVG.ToLineSegmentSVG and its
                    ' points rescaled by SVG.ScalaPuntiIllustrator. The source FillRule is copied
                    ' over.
                    P = SVG.ToLineSegmentSVG(ODGChild.Geometry.Clone, CF)
                    SVG.ScalaPuntiIllustrator(P, CF)
                    P.FillRule = CType(ODGChild.Geometry, PathGeometry).FillRule
                    'Fine
                    PG = P.Clone
                    If exc Then _previousGeometry = P.Clone
                    Dim i1 As Integer
                    ' Figures whose text form ends in z were closed in the source, so a segment
                    ' back to the start point is appended. This relies on P holding the same
                    ' figures, in the same order, as the source path.
                    For i1 = 0 To CType(ODGChild.Geometry, PathGeometry).Figures.Count - 1
                        If CType(ODGChild.Geometry, PathGeometry).Figures(i1).ToString.EndsWith("z") Then
                            P.Figures.Item(i1).Segments.Add(New LineSegment(P.Figures.Item(i1).StartPoint, True))
                        End If
                    Next
                    If ODGChild.Geometry.Transform IsNot Transform.Identity Then
                        Dim MT As New MatrixTransform
                        MT.Matrix = New Matrix(CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M11, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M12, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M21, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M22, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        P = SVG.RotateGeometryMatrix(P, MT)
                    End If

                    'Ultra aggiunga per ottimizzare gli UGUALE RIMANENTI QUANDO SONO FILL NONE E STROKE NONE da qualche parte!
                    P = TrasformGeo.AddValToPoint(P, 0.0, offsetY)
                    'Ritorno super istantaneo se è la seconda da un fill-none !!! Fix del 18-10-2013
                    If PrevNoStroke AndAlso UgualePrecedenteGeometria(PG, _previousGeometry) Then
                        'Eseguo senza Add apposito e mi fermo!
                        Dim cutcode As String = FunzioniGeneriche.GetDefautlToolCode
                        Dim finalcuttype As EnumClass.TypeOfCut
                        If Not IsNothing(colore) Then
                            finalcuttype = ConvertColorCodeInTypeOfCut(colore)
                            If VariabiliGlobali.EBSetting.EnableUnknownCutType Then

                                ' Unknown colours get numbered cut types in order of first
                                ' appearance: the first distinct colour becomes Unknow1 and the
                                ' second Unknow1 + 1. A colour seen again reuses its index in
                                ' ListaColoriSconosciuti.
                                If finalcuttype = EnumClass.TypeOfCut.UnknowCut Then
                                    If VariabiliGlobali.ListaColoriSconosciuti.Contains(colore.ToString) Then
                                        finalcuttype = EnumClass.TypeOfCut.Unknow1 + VariabiliGlobali.ListaColoriSconosciuti.IndexOf(colore.ToString)
                                    Else
                                        finalcuttype = EnumClass.TypeOfCut.Unknow1 + VariabiliGlobali.ListaColoriSconosciuti.Count
                                        VariabiliGlobali.ListaColoriSconosciuti.Add(colore.ToString)
                                    End If
                                End If
                            Else
                                ' With unknown cut types disabled, an unrecognised colour aborts
                                ' the import; colore is cleared first so it does not carry into a
                                ' later call.
                                If finalcuttype = EnumClass.TypeOfCut.UnknowCut Then
                                    colore = Nothing
                                    Return False
                                End If

                            End If
                            cutcode = GetToolDefaultPerTipoTaglio(finalcuttype)

                            VariabiliGlobali.MyPassP.PassElements.Item(VariabiliGlobali.MyPassP.PassElements.Count - 1).Apertures.Item(0).CutType = finalcuttype
                            VariabiliGlobali.MyPassP.PassElements.Item(VariabiliGlobali.MyPassP.PassElements.Count - 1).Apertures.Item(0).UtensileCode = cutcode
                            colore = Nothing
                        End If
                        _previousGeometry = Nothing
                        PrevNoStroke = False
                        Return True
                    Else
                        ' An unstroked path sets PrevNoStroke and leaves the Select, so it is
                        ' still drawn below with whatever colore holds. A following stroked
                        ' duplicate then corrects that element's cut type and tool.
                        If exc Then
                            PrevNoStroke = True
                            Exit Select
                        Else
                            ' Any other stroked path breaks the pairing, so the stored geometry is
                            ' dropped.
                            _previousGeometry = Nothing
                            PrevNoStroke = False
                        End If
                    End If

                Case "LineGeometry"
                    Dim LG As LineGeometry = CType(ODGChild.Geometry, LineGeometry)
                    Dim CP2 As PathFigure
                    'Ulteriori modifiche per task 4067

                    Try
                        colore = CType(CType(ODGChild, GeometryDrawing).Pen.Brush, SolidColorBrush).Color
                    Catch ex As Exception
                    End Try
                    'Fine

                    CP2 = New PathFigure
                    CP2.StartPoint = New Point(LG.StartPoint.X * CF, LG.StartPoint.Y * CF)
                    CP2.Segments.Add(New LineSegment(New Point(LG.EndPoint.X * CF, LG.EndPoint.Y * CF), True))
                    P.Figures.Add(CP2)
                    If LG.Transform IsNot Transform.Identity Then
                        Dim MT As New MatrixTransform
                        MT.Matrix = New Matrix(CType(LG.Transform, MatrixTransform).Matrix.M11, CType(LG.Transform, MatrixTransform).Matrix.M12, CType(LG.Transform, MatrixTransform).Matrix.M21, CType(LG.Transform, MatrixTransform).Matrix.M22, CType(LG.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(LG.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        P = SVG.RotateGeometryMatrix(P, MT)
                    End If
                ' Unsupported geometry types leave P empty, so nothing is added and the call
                ' returns True.
                Case Else
                    'Non disegno nulla
            End Select

            ' Cut type and tool default to normalCut and the default tool code when no colour was
            ' captured. They are resolved once and shared by every figure below.
            If P.Figures.Count > 0 Then
                Dim cuttype As EnumClass.TypeOfCut = EnumClass.TypeOfCut.normalCut
                Dim cutcode As String = FunzioniGeneriche.GetDefautlToolCode
                If Not IsNothing(colore) Then
                    cuttype = ConvertColorCodeInTypeOfCut(colore)
                    If VariabiliGlobali.EBSetting.EnableUnknownCutType Then
                        ' Unknown colours are numbered in the same way as in the merge branch
                        ' above.
                        If cuttype = EnumClass.TypeOfCut.UnknowCut Then
                            If VariabiliGlobali.ListaColoriSconosciuti.Contains(colore.ToString) Then
                                cuttype = EnumClass.TypeOfCut.Unknow1 + VariabiliGlobali.ListaColoriSconosciuti.IndexOf(colore.ToString)
                            Else
                                cuttype = EnumClass.TypeOfCut.Unknow1 + VariabiliGlobali.ListaColoriSconosciuti.Count
                                VariabiliGlobali.ListaColoriSconosciuti.Add(colore.ToString)
                            End If
                        End If
                    Else
                        If cuttype = EnumClass.TypeOfCut.UnknowCut Then
                            colore = Nothing
                            Return False
                        End If
                    End If
                    cutcode = GetToolDefaultPerTipoTaglio(cuttype)
                    colore = Nothing
                End If
                ' For Each evaluates P.Figures once, so reassigning P to a one-figure geometry
                ' inside the loop does not disturb the iteration. Each figure becomes its own
                ' PassElement.
                For Each Cutting As PathFigure In P.Figures
                    If Cutting.Segments.Count > 0 Then
                        VariabiliGlobali.UNDO = False
                        Draw_Paths = New List(Of PathGeometry)
                        P = New PathGeometry
                        P.Figures.Add(Cutting.Clone)
                        ' The single figure is flipped on Y by SVG.invertiY and simplified by
                        ' EliminaPuntiIntermediLineeOrtogonali before duplicate points are
                        ' removed.
                        SVG.invertiY(P)
                        P.Figures.Item(0) = EliminaPuntiIntermediLineeOrtogonali(P.Figures.Item(0))
                        ' The sentinel point (-10000, -10000) keeps the first segment from
                        ' matching a previous point. Segments equal to the point before them, and
                        ' a first segment equal to the start point, are collected in Del_Nodes and
                        ' removed after the scan, so the collection is not changed while it is
                        ' indexed.
                        Dim LastPoint As Point = New Point(-10000, -10000)
                        Del_Nodes = New List(Of LineSegment)
                        Dim S As LineSegment = New LineSegment
                        If P.Figures.Item(0).StartPoint.X = CType(P.Figures.Item(0).Segments.Item(0), LineSegment).Point.X And P.Figures.Item(0).StartPoint.Y = CType(P.Figures.Item(0).Segments.Item(0), LineSegment).Point.Y Then
                            Del_Nodes.Add(CType(P.Figures.Item(0).Segments.Item(0), LineSegment))
                        End If
                        For i = 0 To P.Figures.Item(0).Segments.Count - 1
                            S = P.Figures.Item(0).Segments.Item(i)
                            If S.Point.X = LastPoint.X And S.Point.Y = LastPoint.Y Then
                                If Not Del_Nodes.Contains(S) Then
                                    Del_Nodes.Add(S)
                                End If
                            End If
                            LastPoint = New Point(S.Point.X, S.Point.Y)
                        Next
                        For Each S In Del_Nodes
                            P.Figures.Item(0).Segments.Remove(S)
                        Next
                        ' A figure with zero width or height lies on one horizontal or vertical
                        ' line. If it has more than one segment, it is cut down to its first
                        ' segment only.
                        If P.Figures.Item(0).Segments.Count > 1 And (P.Bounds.Width = 0 Or P.Bounds.Height = 0) Then
                            Dim FG As LineSegment = P.Figures.Item(0).Segments.Item(0).Clone
                            P.Figures.Item(0).Segments.Clear()
                            P.Figures.Item(0).Segments.Add(FG)
                        End If
                        ' A lone segment that ends where it starts, compared to three decimals,
                        ' has no length and is skipped.
                        If P.Figures.Item(0).Segments.Count = 1 Then
                            If Format(P.Figures.Item(0).StartPoint.X, "0.000") = Format(CType(P.Figures.Item(0).Segments.Item(0), LineSegment).Point.X, "0.000") Then
                                If Format(P.Figures.Item(0).StartPoint.Y, "0.000") = Format(CType(P.Figures.Item(0).Segments.Item(0), LineSegment).Point.Y, "0.000") Then
                                    Continue For
                                End If
                            End If
                        End If
                        ' Figures whose rounded bounds are at most 0.1 mm (converted by ConvertUM)
                        ' in both directions are skipped.
                        If CDbl(Format(P.Bounds.Width, "0.0000")) <= FunzioniGeneriche.ConvertUM("mm", 0.1) AndAlso CDbl(Format(P.Bounds.Height, "0.0000")) <= FunzioniGeneriche.ConvertUM("mm", 0.1) Then
                            Continue For
                        End If
                        ' A figure with more than two segments whose end lies within 0.1 mm of its
                        ' start, but not exactly on it, is treated as closed and gets a final
                        ' segment back to the start point.
                        If FunzioniGeneriche.Millimetri(FunzioniGeneriche.Distanza(P.Figures.Item(0).StartPoint, CType(P.Figures.Item(0).Segments.Item(P.Figures.Item(0).Segments.Count - 1), LineSegment).Point)) <= 0.1 And P.Figures.Item(0).StartPoint <> CType(P.Figures.Item(0).Segments.Item(P.Figures.Item(0).Segments.Count - 1), LineSegment).Point And P.Figures.Item(0).Segments.Count > 2 Then
                            P.Figures.Item(0).Segments.Add(New LineSegment(P.Figures.Item(0).StartPoint, True))
                        End If
                        Draw_Paths.Add(P)
                        ' Each element holds one path, one layer (the current maximum from
                        ' GetMaxLayer), one cut type and one tool code, in parallel one-item
                        ' lists.
                        Dim holder = New _0_WPFLibrary.V000(Draw_Paths)
                        Dim m As Integer = FunzioniGeneriche.GetMaxLayer()
                        Dim ln As New List(Of Short)
                        ln.Add(CType(m, Short))
                        Dim ct As New List(Of EnumClass.TypeOfCut)
                        ct.Add(cuttype)
                        Dim code As New List(Of String)
                        code.Add(cutcode)
                        Dim PELM As New PassElement(holder, ln, ct, code)
                        PELM.Name = nome
                        ' Draw renders the element on CanvasPP at the pass size, and the cutting
                        ' group is set on the first aperture afterwards. The element is then
                        ' selected through the last canvas child, taken to be the one Draw just
                        ' added.
                        PELM.Draw(CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height, True)
                        PELM.Apertures(0).CuttingGroup = gruppo
                        VariabiliGlobali.MyPassP.PassElements.Add(PELM)
                        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False, False)
                    End If
                Next
                ' After all figures, the status bar is refreshed, the selection is cleared and the
                ' dispatcher is pumped so the canvas updates during long imports.
                AggiornaStatusBar()
                DeselectAll()
                DoEvents(Me.Dispatcher)
            End If
        ElseIf ODGChild.GetType.Name = "DrawingGroup" Then
            ' Groups only raise StructIdx and recurse with the same parameters. The first False
            ' from a child stops the loop and is returned.
            StructIdx += 1
            For Each ODGChild2 In ODGChild.children
                If Not Disegna(ODGChild2, mode, CF, gruppo, offsetY, _possiblenames) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads PenBlack.ini beside the executable on every call and returns True when its text
    ''' contains Colore anywhere, as a plain substring test. A missing file gives False.
    ''' </summary>
    Private Function IsNormalCut(ByVal Colore As String) As Boolean
        If IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBlack.ini") = False Then
            Return False
        End If
        Dim FC As String = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini")
        If FC.Contains(Colore) = True Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Same substring test as IsNormalCut, against PenRed.ini.
    ''' </summary>
    Private Function IsCreasing(ByVal Colore As String) As Boolean
        If IO.File.Exists(My.Application.Info.DirectoryPath & "\PenRed.ini") = False Then
            Return False
        End If
        Dim FC As String = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenRed.ini")
        If FC.Contains(Colore) = True Then
            Return True
        Else
            Return False
        End If
    End Function


End Class
