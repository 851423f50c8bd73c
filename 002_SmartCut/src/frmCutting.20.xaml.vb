' Turns a WPF drawing tree, such as one loaded from an SVG file, into cutting elements of a
' passepartout. Disegna walks the tree recursively and converts each GeometryDrawing's rectangle,
' ellipse, path or line into line-segment figures scaled by CF, applying the geometry's own
' transform. The pen colour picks the type of cut through the Pen*.ini files, and an unknown
' colour opens frmPenColor. Each cleaned figure becomes one PassElement added to passToSave.
' SvgDrawing must hold the name scope before Disegna runs, and the colore field is shared between
' the shape branches and the cut-type step.
Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports VStudioWDLL.ODGElement
Imports VStudioWDLL.tornaPassepartoutOggettoFromWPF
Imports System.Xml
Imports System.IO
Imports System.Drawing.Printing
Imports VStudioWDLL
Imports Incrociatore
Imports VStudioWDLL.Passepartout
Imports VStudioWDLL.PassElement
Imports System.Math
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports _0_WPFLibrary
Imports VStudioClass
Imports Path = System.Windows.Shapes.Path
Imports System.Windows.Media.Effects
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ServiceModel
Imports System.Windows.Forms

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' Name scope used by Disegna to resolve the XAML name of each drawing, which becomes the name
    ''' of the resulting PassElement.
    ''' </summary>
    Private SvgDrawing As Object

    ''' <summary>
    ''' Returns False only when a pen colour maps to TypeOfCut.NONE, and that False also stops every
    ''' parent call. Otherwise it returns True, including when nothing was produced.
    ''' </summary>
    Private Function Disegna(ODGChild As Object, mode As Integer, CF As Double, _possiblenames As System.Collections.Generic.List(Of String)) As Boolean

        'controllo il tipo di figura dell'elemento dell'ODG
        If (TypeOf ODGChild Is System.Windows.Media.GeometryDrawing) Then
            Dim guidaChild As GeometryDrawing = ODGChild
            ' Resolved before conversion so every PassElement made from this drawing, one per
            ' figure, carries the same name.
            Dim XAMLName As String = XAMLUtility.GetXamlNameFromNameScope(SvgDrawing, ODGChild, _possiblenames)
            Dim pathGeo As PathGeometry = New PathGeometry
            ' Dispatches on the runtime type name. A geometry type with no matching Case, for
            ' example a CombinedGeometry, leaves pathGeo with no figures, so the drawing produces
            ' nothing.
            Dim _str As String = ODGChild.Geometry.GetType.Name
            ' colore is a shared field, so it is cleared here to stop the previous shape's colour
            ' from leaking into this one when the pen cannot be read.
            colore = Nothing
            Select Case _str
                Case "RectangleGeometry"
                    Dim currentRect As RectangleGeometry = ODGChild.Geometry
                    Dim pathfig As PathFigure

                    'converto il colore del pen del rettangolo in tipodicorte
                    Try
                        ' If the pen is missing or is not a SolidColorBrush, the error is
                        ' swallowed and colore stays Nothing, as it is reset before every shape.
                        colore = CType(guidaChild.Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                    Catch ex As Exception
                    End Try


                    pathfig = New PathFigure

                    ' Both radii must be non-zero, because And evaluates both sides. With only one
                    ' radius set, the rectangle is drawn with sharp corners.
                    If currentRect.RadiusX <> 0 And currentRect.RadiusY <> 0 Then
                        'gestisco gli angoli smussati
                        Dim left As Double = currentRect.Rect.Left * CF
                        ' top is taken from Rect.Bottom and bottom from Rect.Top, so the centres
                        ' below (top - radiusY, bottom + radiusY) lie inside the rectangle in this
                        ' swapped sense.
                        Dim top As Double = currentRect.Rect.Bottom * CF
                        Dim right As Double = currentRect.Rect.Right * CF
                        Dim bottom As Double = currentRect.Rect.Top * CF
                        Dim radiusX As Double = currentRect.RadiusX * CF
                        Dim radiusY As Double = currentRect.RadiusY * CF
                        pathfig.StartPoint = New Windows.Point(left + radiusX, top)
                        Dim centro As Windows.Point = New Windows.Point(right - radiusX, top - radiusY)
                        Dim angolo As Double = 90.0
                        ' Each corner is approximated by 99 line segments over 90 degrees, so each
                        ' step is 90/99 ≈ 0.909 degrees. This first corner goes from about 89.09
                        ' down to 0 degrees around centro.
                        Dim stepAngolo As Double = Math.Abs((Math.Abs(0.0 - angolo)) / 99.0)
                        For Fase_create_Ellips = 1 To 99
                            ' Creating LineSegment for Corner 1
                            pathfig.Segments.Add(New LineSegment(Point.Add(Utility.EllipsPointAt(2 * radiusX, 2 * radiusY, angolo - stepAngolo * Fase_create_Ellips), New Vector(centro.X, centro.Y)), True))
                        Next
                        ' Second corner, sweeping from 360 down to 270 degrees. No explicit
                        ' straight edge is added: the jump from the last point of one corner to
                        ' the first point of the next becomes the straight side.
                        centro = New Windows.Point(right - radiusX, bottom + radiusY)
                        angolo = 360
                        stepAngolo = Math.Abs((Math.Abs(270.0 - angolo)) / 99)
                        For Fase_create_Ellips = 1 To 99
                            ' Creating LineSegment for Corner 2
                            pathfig.Segments.Add(New LineSegment(Point.Add(Utility.EllipsPointAt(2 * radiusX, 2 * radiusY, angolo - stepAngolo * Fase_create_Ellips), New Vector(centro.X, centro.Y)), True))
                        Next
                        ' Third corner, sweeping from 270 down to 180 degrees around the centre
                        ' nearest left and bottom.
                        centro = New Windows.Point(left + radiusX, bottom + radiusY)
                        angolo = 270
                        stepAngolo = Math.Abs((Math.Abs(180.0 - angolo)) / 99)
                        For Fase_create_Ellips = 1 To 99
                            ' Creating LineSegment for Corner 3
                            pathfig.Segments.Add(New LineSegment(Point.Add(Utility.EllipsPointAt(2 * radiusX, 2 * radiusY, angolo - stepAngolo * Fase_create_Ellips), New Vector(centro.X, centro.Y)), True))
                        Next
                        ' Fourth corner, sweeping from 180 down to 90 degrees. The four loops
                        ' together give 396 segments.
                        centro = New Windows.Point(left + radiusX, top - radiusY)
                        angolo = 180
                        stepAngolo = Math.Abs((Math.Abs(90.0 - angolo)) / 99)
                        For Fase_create_Ellips = 1 To 99
                            ' Creating LineSegment for Corner 4
                            pathfig.Segments.Add(New LineSegment(Point.Add(Utility.EllipsPointAt(2 * radiusX, 2 * radiusY, angolo - stepAngolo * Fase_create_Ellips), New Vector(centro.X, centro.Y)), True))
                        Next

                    Else

                        ' The sharp rectangle runs BottomLeft, TopLeft, TopRight, BottomRight and
                        ' back to BottomLeft, so the figure is closed explicitly. Example:
                        ' Rect(0,0,10,5) with CF 2 gives start (0,10), then (0,0), (20,0),
                        ' (20,10), (0,10).
                        pathfig.StartPoint = New Point(currentRect.Rect.BottomLeft.X * CF, currentRect.Rect.BottomLeft.Y * CF)
                        pathfig.Segments.Add(New LineSegment(New Point(currentRect.Rect.TopLeft.X * CF, currentRect.Rect.TopLeft.Y * CF), True))
                        pathfig.Segments.Add(New LineSegment(New Point(currentRect.Rect.TopRight.X * CF, currentRect.Rect.TopRight.Y * CF), True))
                        pathfig.Segments.Add(New LineSegment(New Point(currentRect.Rect.BottomRight.X * CF, currentRect.Rect.BottomRight.Y * CF), True))
                        pathfig.Segments.Add(New LineSegment(New Point(currentRect.Rect.BottomLeft.X * CF, currentRect.Rect.BottomLeft.Y * CF), True))

                    End If

                    pathGeo.Figures.Add(pathfig)

                    ' The comparison is by reference, so only the shared Identity instance is
                    ' skipped. Any other transform is cast to MatrixTransform in the next line.
                    If Not currentRect.Transform Is System.Windows.Media.Transform.Identity Then

                        'creo il cut con l'aggiunta della matrice di trasformazione

                        'dal disegno estraggo la matrice di trsformazione
                        Dim orimatrix As New System.Windows.Media.MatrixTransform
                        ' Only the offsets are multiplied by CF, because the points are already
                        ' scaled: M·(CF·p) + CF·o = CF·(M·p + o). Example: OffsetX 5 with CF 2
                        ' becomes 10.
                        orimatrix.Matrix = New Matrix(CType(currentRect.Transform, MatrixTransform).Matrix.M11, CType(currentRect.Transform, MatrixTransform).Matrix.M12, CType(currentRect.Transform, MatrixTransform).Matrix.M21, CType(currentRect.Transform, MatrixTransform).Matrix.M22, CType(currentRect.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(currentRect.Transform, MatrixTransform).Matrix.OffsetY * CF)

                        'applico la matrice di trasformazione al pathgeometry
                        pathGeo = SvgPathTools.RotateGeometryMatrix(pathGeo, orimatrix)
                    End If


                Case "EllipseGeometry"

                    ' The ellipse is rebuilt by SvgPathTools.GetEllipse from its diameters times
                    ' CF and a corner derived from the centre, then transformed as in the
                    ' rectangle case.
                    Dim ellipseGeo As EllipseGeometry = ODGChild.Geometry

                    'converto il colore del pen dell'ellisse in tipodicorte
                    Try
                        colore = CType(guidaChild.Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                    Catch ex As Exception
                    End Try


                    'calcolo i punti e aggiungo le figure
                    pathGeo = SvgPathTools.GetEllipse(ellipseGeo.RadiusX * 2.0 * CF, ellipseGeo.RadiusY * 2.0 * CF, (ellipseGeo.Center.X - (ellipseGeo.RadiusX / 2.0)) * CF, (ellipseGeo.Center.Y - (ellipseGeo.RadiusY / 2.0)) * CF)

                    If Not ellipseGeo.Transform Is System.Windows.Media.Transform.Identity Then
                        'creo il cut con l'aggiunta della matrice di trasformazione

                        'dal disegno estraggo la matrice di trsformazione
                        Dim orimatrix As New System.Windows.Media.MatrixTransform
                        ' Same rule as for rectangles: the linear part is kept and only the
                        ' translation is scaled, because GetEllipse already received scaled sizes.
                        orimatrix.Matrix = New Matrix(CType(ellipseGeo.Transform, MatrixTransform).Matrix.M11, CType(ellipseGeo.Transform, MatrixTransform).Matrix.M12, CType(ellipseGeo.Transform, MatrixTransform).Matrix.M21, CType(ellipseGeo.Transform, MatrixTransform).Matrix.M22, CType(ellipseGeo.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(ellipseGeo.Transform, MatrixTransform).Matrix.OffsetY * CF)

                        'applico la matrice di trasformazione al pathgeometry
                        pathGeo = SvgPathTools.RotateGeometryMatrix(pathGeo, orimatrix)


                    End If

                Case "PathGeometry"

                    'converto il colore del pen del pathgeometry in tipodicorte
                    Try
                        colore = CType(guidaChild.Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                    Catch ex As Exception

                    End Try

                    ' The result of ToLineSegmentSVG on the next line replaces this value.
                    pathGeo = CType(ODGChild.Geometry.GetFlattenedPathGeometry.Clone, PathGeometry)

                    'converto il pathgeometry per avere solo segmenti di linea e aggiungo le figure
                    pathGeo = SvgPathTools.ToLineSegmentSVG(CType(ODGChild.Geometry.Clone, PathGeometry), CF)
                    ' Called with CF after ToLineSegmentSVG, which also received CF. Keep the two
                    ' in step when changing the scaling.
                    SvgPathTools.ScalaPuntiIllustrator(pathGeo, CF)

                    ' The original fill rule is carried over, because the converted geometry is a
                    ' new object.
                    pathGeo.FillRule = CType(ODGChild.Geometry, System.Windows.Media.PathGeometry).FillRule

                    'applico il punto iniziale alla riga di chiusura della figura
                    For k As Integer = 0 To CType(ODGChild.Geometry, System.Windows.Media.PathGeometry).Figures.Count - 1

                        ' A figure whose text form ends in "z" is closed in the source, so a final
                        ' segment back to its start is appended. The index k assumes pathGeo keeps
                        ' the source figures in the same order and number.
                        If CType(ODGChild.Geometry, System.Windows.Media.PathGeometry).Figures.Item(k).ToString.EndsWith("z") Then

                            pathGeo.Figures(k).Segments.Add(New LineSegment(pathGeo.Figures(k).StartPoint, True))

                        End If

                    Next

                    ' Same transform handling as the other shapes; the cast assumes the transform
                    ' is a MatrixTransform.
                    If (Not ODGChild.Geometry.Transform Is System.Windows.Media.Transform.Identity) Then

                        'creo il cut con l'aggiunta della matrice di trasformazione
                        'dal disegno estraggo la matrice di trsformazione
                        Dim orimatrix As New System.Windows.Media.MatrixTransform

                        orimatrix.Matrix = New Matrix(CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M11, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M12, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M21, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M22, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(ODGChild.Geometry.Transform, MatrixTransform).Matrix.OffsetY * CF)

                        'applico la matrice di trasformazione al pathgeometry
                        pathGeo = SvgPathTools.RotateGeometryMatrix(pathGeo, orimatrix)

                    End If


                Case "LineGeometry"

                    ' A line gives a single figure with one segment from its scaled start point to
                    ' its scaled end point.
                    Dim lineGeo As LineGeometry = ODGChild.Geometry

                    'converto il colore del pen  della linea in tipodicorte
                    Try
                        colore = CType(guidaChild.Pen.Brush, System.Windows.Media.SolidColorBrush).Color
                    Catch ex As Exception
                    End Try

                    Dim pathfig As New PathFigure

                    'assegno al pathgeometry le figure
                    pathfig.StartPoint = New Point(lineGeo.StartPoint.X * CF, lineGeo.StartPoint.Y * CF)
                    pathfig.Segments.Add(New LineSegment(New Point(lineGeo.EndPoint.X * CF, lineGeo.EndPoint.Y * CF), True))
                    pathGeo.Figures.Add(pathfig)

                    If Not lineGeo.Transform Is System.Windows.Media.Transform.Identity Then

                        'creo il cut con l'aggiunta della matrice di trasformazione

                        'dal disegno estraggo la matrice di trsformazione
                        Dim orimatrix As New System.Windows.Media.MatrixTransform
                        orimatrix.Matrix = New Matrix(CType(lineGeo.Transform, MatrixTransform).Matrix.M11, CType(lineGeo.Transform, MatrixTransform).Matrix.M12, CType(lineGeo.Transform, MatrixTransform).Matrix.M21, CType(lineGeo.Transform, MatrixTransform).Matrix.M22, CType(lineGeo.Transform, MatrixTransform).Matrix.OffsetX * CF, CType(lineGeo.Transform, MatrixTransform).Matrix.OffsetY * CF)

                        'applico la matrice di trasformazione al pathgeometry
                        pathGeo = SvgPathTools.RotateGeometryMatrix(pathGeo, orimatrix)

                    End If


            End Select

            ' Shapes that yielded no figures are skipped, and the function still returns True.
            If pathGeo.Figures.Count > 0 Then
                ' Without a readable pen colour, every figure uses a normal cut with the tool
                ' marked default in tools.xml.
                Dim TipoTaglio As VStudioClass.EnumClass.TypeOfCut = VStudioClass.EnumClass.TypeOfCut.TaglioNormale
                Dim ToolCode As String = GetDefautlToolCode()

                If Not IsNothing(colore) Then
                    ' This may open frmPenColor for an unlisted colour. A NONE answer clears the
                    ' shared colour and aborts the whole traversal through the False return.
                    TipoTaglio = ConvertColorCodeInTypeOfCut(colore)
                    If TipoTaglio = EnumClass.TypeOfCut.NONE Then
                        colore = Nothing
                        Return False
                    End If
                    ' The tool code is chosen per cut type, and colore is cleared once it has been
                    ' consumed.
                    ToolCode = Utility.GetToolDefaultPerTipoTaglio(TipoTaglio, "IMAGECUT")
                    colore = Nothing
                End If

                ' Each figure becomes its own PassElement, so one drawing with several subpaths
                ' produces several elements that share one name.
                For Each xpathfig As PathFigure In pathGeo.Figures

                    If xpathfig.Segments.Count > 0 Then

                        Dim _pathgeo As List(Of PathGeometry) = New List(Of PathGeometry)
                        Dim OGgeo As New PathGeometry
                        ' The figure is cloned into a new geometry, so the clean-up below never
                        ' changes pathGeo.
                        OGgeo.Figures.Add(xpathfig.Clone)

                        ' invertiY is applied before any point comparison, so all later checks
                        ' work on the converted coordinates.
                        SvgPathTools.invertiY(OGgeo)

                        OGgeo.Figures(0) = Utility.EliminaPuntiIntermediLineeOrtogonali(OGgeo.Figures(0))

                        ' The sentinel (-10000,-10000) keeps the first segment from matching a
                        ' previous point, so only consecutive repeats are collected.
                        Dim previous_start As Point = New Windows.Point(-10000, -10000)
                        Dim RemoveList As List(Of LineSegment) = New List(Of LineSegment)
                        Dim SvgLineSeg As New LineSegment
                        ' A first segment that ends where the figure starts has zero length and is
                        ' marked too. Segments.Count > 0 was checked above, and the cast assumes
                        ' line segments only.
                        If OGgeo.Figures(0).StartPoint.X = CType(OGgeo.Figures(0).Segments.Item(0), System.Windows.Media.LineSegment).Point.X And OGgeo.Figures(0).StartPoint.Y = CType(OGgeo.Figures(0).Segments.Item(0), System.Windows.Media.LineSegment).Point.Y Then
                            RemoveList.Add(OGgeo.Figures(0).Segments.Item(0))
                        End If
                        For index As Integer = 0 To OGgeo.Figures(0).Segments.Count - 1
                            SvgLineSeg = CType(OGgeo.Figures(0).Segments.Item(index), System.Windows.Media.LineSegment)
                            If SvgLineSeg.Point.X = previous_start.X And SvgLineSeg.Point.Y = previous_start.Y Then
                                ' Contains stops the first segment from being queued twice when it
                                ' matched both checks.
                                If Not RemoveList.Contains(SvgLineSeg) Then RemoveList.Add(SvgLineSeg)
                            End If
                            previous_start = New Point(SvgLineSeg.Point.X, SvgLineSeg.Point.Y)

                        Next

                        'rimuovo i segmenti puntuali
                        For Each linesegToRemove As LineSegment In RemoveList
                            ' Removal happens after the scan, so the loop above never changes the
                            ' collection it is indexing.
                            OGgeo.Figures(0).Segments.Remove(linesegToRemove)
                        Next
                        ' A figure with zero width or height is a straight run, so it is reduced
                        ' to its first segment. Example: points (0,0), (5,0), (10,0) collapse to
                        ' the single segment ending at (5,0).
                        If OGgeo.Figures(0).Segments.Count > 1 And (OGgeo.Bounds.Width = 0 Or OGgeo.Bounds.Height = 0) Then
                            Dim seg As LineSegment = CType(OGgeo.Figures(0).Segments.Item(0).Clone, LineSegment)
                            OGgeo.Figures(0).Segments.Clear()
                            OGgeo.Figures(0).Segments.Add(seg)
                        End If
                        If OGgeo.Figures(0).Segments.Count = 1 Then
                            ' A single segment whose end equals its start to three decimals
                            ' carries no cut, and the figure is dropped.
                            If Format(OGgeo.Figures(0).StartPoint.X, "0.000") = Format(CType(OGgeo.Figures(0).Segments.Item(0), System.Windows.Media.LineSegment).Point.X, "0.000") Then
                                If Format(OGgeo.Figures(0).StartPoint.Y, "0.000") = Format(CType(OGgeo.Figures(0).Segments.Item(0), System.Windows.Media.LineSegment).Point.Y, "0.000") Then
                                    Continue For
                                End If
                            End If
                        End If

                        ' A figure whose bounds are within 0.1 mm in both width and height is
                        ' dropped as a speck. The bounds are rounded to four decimals first.
                        If CDbl(Format(OGgeo.Bounds.Width, "0.0000")) <= Utility.ConvertUM("mm", 0.1) Then
                            If CDbl(Format(OGgeo.Bounds.Height, "0.0000")) <= Utility.ConvertUM("mm", 0.1) Then
                                Continue For
                            End If
                        End If

                        ' A figure with more than two segments whose end point is at most 0.1 mm
                        ' from its start, but not equal to it, is closed. Example: start (0,0) and
                        ' last point 0.05 mm away get a final segment back to (0,0).
                        If Utility.Millimetri(VStudioClass.Utility.Distanza(OGgeo.Figures.Item(0).StartPoint, CType(OGgeo.Figures.Item(0).Segments.Item(OGgeo.Figures.Item(0).Segments.Count - 1), System.Windows.Media.LineSegment).Point)) <= 0.1 And _
                            OGgeo.Figures.Item(0).StartPoint <> CType(OGgeo.Figures.Item(0).Segments.Item(OGgeo.Figures.Item(0).Segments.Count - 1), System.Windows.Media.LineSegment).Point And OGgeo.Figures.Item(0).Segments.Count > 2 Then
                            OGgeo.Figures.Item(0).Segments.Add(New System.Windows.Media.LineSegment(OGgeo.Figures.Item(0).StartPoint, True))
                        End If

                        _pathgeo.Add(OGgeo)
                        ' The single cleaned geometry is wrapped in a one-item list, because V000
                        ' takes a list of geometries.
                        Dim currGeometryHolder As New V000(_pathgeo)


                        Dim numToolCollection As New List(Of Short)
                        ' Every element gets tool number 1 and exactly one cut type and tool code,
                        ' so the three lists stay the same length.
                        Dim numTool As Integer = 1
                        numToolCollection.Add(numTool)


                        'uso solo il piano

                        Dim TipoTaglioCollection As New List(Of EnumClass.TypeOfCut)
                        TipoTaglioCollection.Add(TipoTaglio)
                        Dim ToolCodeCollection As New List(Of String)
                        ToolCodeCollection.Add(ToolCode)
                        ' The False and Nothing arguments are passed as fixed values for every
                        ' element built here.
                        Dim currnewpassElement As New PassElement(currGeometryHolder, numToolCollection, TipoTaglioCollection, ToolCodeCollection, False, Nothing)
                        currnewpassElement.Name = XAMLName

                        'sfrutto la possibilità di conservare nel passepartout wpf informazioni senza inserirle nelle proprietà del pass element
                        CType(passToSave, VStudioWDLL.Passepartout).PassElements.Add(currnewpassElement)

                    End If

                Next
            End If

        ElseIf TypeOf ODGChild Is System.Windows.Media.Drawing AndAlso Not TypeOf ODGChild Is System.Windows.Media.DrawingGroup Then
            ' Image, glyph and video drawings carry no cut geometry and are skipped.
        Else

            ' Any other node is treated as a container, and its children are read late-bound.
            For Each ODGChild2 As Object In ODGChild.children

                ' A False from any child stops the loop at once, so the children not yet visited
                ' are never converted.
                If Not Disegna(ODGChild2, mode, CF, _possiblenames) Then Return False

            Next

        End If
        Return True

    End Function

    ''' <summary>
    ''' controllo le opzioni di default e torno il toolcode impostato come defualt
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDefautlToolCode() As String

        ' tools.xml is read again from the settings folder on every call, so edits to the file
        ' apply to the next drawing.
        Dim _tools As List(Of VStudioClass.Tools) = New List(Of VStudioClass.Tools)
        'applico le regole
        _tools = VStudioClass.Tools.LoadToolsFromFile(VStudioWDLL.LavorazioneShared.PathSettings & "\settings\tools.xml", False)

        ' The first tool marked default wins. If none is marked, the loop ends without a Return
        ' and the function gives Nothing.
        For Each _stool As VStudioClass.Tools In _tools
            If _stool.IsDefault Then
                Return _stool.ToolCode
            End If
        Next

    End Function

    ''' <summary>
    ''' Color.ToString gives the #AARRGGBB form, which is looked up in the pen files in this fixed
    ''' order, and the first file that contains it decides the cut type.
    ''' </summary>
    Public Function ConvertColorCodeInTypeOfCut(Colore As Media.Color) As VStudioClass.EnumClass.TypeOfCut
        'normalcut
        If IsNormalCut(Colore.ToString) Then
            ' Black pen file: normal cut.
            Return EnumClass.TypeOfCut.TaglioNormale
        ElseIf IsCreasing(Colore.ToString) Then
            ' Red pen file: creasing.
            Return EnumClass.TypeOfCut.Creasing
        ElseIf IsInnerCut(Colore.ToString) Then
            ' Green pen file: inner cut.
            Return EnumClass.TypeOfCut.InnerCut
        ElseIf IsDecor(Colore.ToString) Then
            ' Blue pen file: decor.
            Return EnumClass.TypeOfCut.Decor
        ElseIf IsHalfCut(Colore.ToString) Then
            ' HalfCut and the cut types after it come from the lookups that follow, in the same
            ' first-match order.
            Return EnumClass.TypeOfCut.HalfCut
        ElseIf IsReverseCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.ReverseCut
        ElseIf IsVCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.VCut
        ElseIf IsDebossing(Colore.ToString) Then
            Return EnumClass.TypeOfCut.Debossing
        ElseIf IsVGroove(Colore.ToString) Then
            Return EnumClass.TypeOfCut.VGroove
        ElseIf IsOscillatingCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.OscillatingCut
        ElseIf IsPerforatingCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.PerforatingCut
        ElseIf IsBevelCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.BevelCut
        ElseIf IsKissCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.KissCut
        ElseIf IsDrop(Colore.ToString) Then
            Return EnumClass.TypeOfCut.Drop
        Else
            ' A colour found in no pen file is shown to the user in frmPenColor, whose
            ' TipoLavorazione becomes the result, and that may be NONE.
            Dim penColorForm As New frmPenColor
            penColorForm.open(Colore.ToString)
            Return penColorForm.TipoLavorazione
        End If

    End Function

    Private Function IsNormalCut(ByVal Colore As String) As Boolean

        ' A missing pen file just means no match, so the lookup falls through to the next cut
        ' type.
        If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBlack.ini") Then Return False

        ' The file is read again on every call, and the match is a plain substring test on the
        ' whole text, so any layout of the file works as long as the colour text appears in it.
        Dim Pen As String = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini")

        If Pen.Contains(Colore) Then Return True

        Return False

    End Function

    'tastato

    Private Function IsCreasing(ByVal Colore As String) As Boolean

        ' The red pen file lists creasing colours, and a missing file means no match.
        If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\PenRed.ini") Then Return False

        ' As for the black file, a plain substring match is made against the file text, read on
        ' every call.
        Dim Pen As String = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenRed.ini")

        If Pen.Contains(Colore) Then Return True

        Return False

    End Function

    Private Function IsInnerCut(ByVal Colore As String) As Boolean

        ' The green pen file lists inner-cut colours, and a missing file means no match.
        If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\PenGreen.ini") Then Return False

        ' As for the black file, a plain substring match is made against the file text, read on
        ' every call.
        Dim Pen As String = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini")

        If Pen.Contains(Colore) Then Return True

        Return False

    End Function

    Private Function IsDecor(ByVal Colore As String) As Boolean

        ' The blue pen file lists decor colours, and a missing file means no match.
        If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBlue.ini") Then Return False

        ' As for the black file, a plain substring match is made against the file text, read on
        ' every call.
        Dim Pen As String = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini")

        If Pen.Contains(Colore) Then Return True

        Return False

    End Function


End Class
