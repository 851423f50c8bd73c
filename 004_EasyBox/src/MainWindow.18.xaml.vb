' Smooths the outlines of selected V000 elements when the path-optimization command runs: the
' click handler calls AddStepToUndoRedoList and then AnalisiPath, which walks each aperture's path
' figures. Figures with more than four segments are first stripped of intermediate points by
' EliminaPuntiIntermediSuStessaRetta, then split at sharp corners, which are turns of 35 degrees
' or more as measured by AngoloNettoBetween and AngoloIncidenza. Runs between corners are refitted
' with Bezier curves and sampled back into line segments, while the corner points stay where they
' are. The rebuilt geometries, with each aperture's layer, cut type and tool code in parallel
' lists, go to the element's ReBuild before everything is redrawn.
Imports System.IO
Imports System.Printing
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports System.Windows.Ink
Imports _0_WPFLibrary
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports System.Xml.Linq
Imports System.Linq


Partial Public Class MainWindow
    Inherits System.Windows.Window


#Region "Grafica"
#Region "Analisi Path"

    ''' <summary>
    ''' analizzato counts the elements that had at least one figure rewritten and is shown at the
    ''' end. lgeometry, spessori, tipo_tagli and utc are parallel lists: entry k of each describes
    ''' the same aperture.
    ''' </summary>
    Private Sub AnalisiPath()
        Dim listaPT As New List(Of Point)
        Dim listaSegment As New List(Of Segment)
        Dim modificato As Boolean
        Dim analizzato As Integer
        Dim lfigure As New List(Of PathFigure)
        Dim lgeometry As New List(Of PathGeometry)
        Dim spessori As New List(Of Int16)
        Dim tipo_tagli As New List(Of EnumClass.TypeOfCut)
        Dim utc As New List(Of String)
        Dim NewFigure As New PathFigure
        Dim NewGeometry As New PathGeometry
        Dim newpoints As New List(Of Point)

        For Each pe In SelectedPassElements
            modificato = False

            ' Only V000 elements are processed; other elements keep modificato False and are left
            ' untouched.
            If pe.TemplateCode = "V000" Then
                lgeometry = New List(Of PathGeometry)
                spessori = New List(Of Short)
                tipo_tagli = New List(Of EnumClass.TypeOfCut)
                utc = New List(Of String)
                For Each ap In pe.Apertures
                    ' Apertures whose bounds are 5 mm or less in width or height are skipped, so
                    ' they never enter the lists handed to ReBuild.
                    If CType(ap.GeoDraw.Geometry, PathGeometry).Bounds.Width > Millimetri(5) And CType(ap.GeoDraw.Geometry, PathGeometry).Bounds.Height > Millimetri(5) Then
                        lfigure = New List(Of PathFigure)
                        For Each mylff In CType(ap.GeoDraw.Geometry, PathGeometry).Figures
                            ' Figures with four segments or fewer are copied unchanged by the Else
                            ' branch.
                            If mylff.Segments.Count > 4 Then
                                modificato = True
                                listaPT = New List(Of Point)
                                listaSegment = New List(Of Segment)
                                mylff = EliminaPuntiIntermediSuStessaRetta(mylff)
                                Dim nonChiusa = FiguraNonChiusa(mylff)
                                ' listaPT holds the start point plus every segment end, so segment
                                ' k runs from listaPT(k) to listaPT(k+1); the CType below throws
                                ' InvalidCastException if any segment is not a LineSegment.
                                listaPT.Add(mylff.StartPoint)
                                For ii As Integer = 0 To mylff.Segments.Count - 1
                                    listaPT.Add(CType(mylff.Segments(ii), LineSegment).Point)
                                    listaSegment.Add(New Segment(listaPT(listaPT.Count - 2), listaPT.Last))
                                Next
                                If nonChiusa = False Then 'forma chiusa
                                    ' If the closing corner of a closed figure is not sharp, both
                                    ' lists are rotated to begin at the first sharp corner, so a
                                    ' smooth stretch crossing the start point is fitted as a
                                    ' single run.
                                    If AngoloNettoBetween(listaSegment.Last, listaSegment.First, 35, 0) Then
                                    Else
                                        For ii As Integer = 0 To listaSegment.Count - 2
                                            If AngoloNettoBetween(listaSegment(ii), listaSegment(ii + 1), 35, 0) Then
                                                ' Example with a sharp corner at ii = 2: points 1..3
                                                ' are appended, points 0..2 removed, so the list now
                                                ' starts and ends at old point 3 and old point 0 is
                                                ' dropped.
                                                Dim arange = listaPT.GetRange(1, ii + 1)
                                                listaPT.RemoveRange(0, ii + 1)
                                                listaPT.AddRange(arange)

                                                ' Segments 0..ii move to the end the same way,
                                                ' keeping segment k between listaPT(k) and
                                                ' listaPT(k+1).
                                                Dim lnew = listaSegment.GetRange(0, ii + 1)
                                                listaSegment.RemoveRange(0, ii + 1)
                                                listaSegment.AddRange(lnew)
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                                ' llist collects point indices of sharp corners: index ii is where
                                ' segment ii-1 ends and segment ii begins.
                                Dim llist As New List(Of Integer)
                                For ii = 1 To listaSegment.Count - 1
                                    If AngoloNettoBetween(listaSegment(ii - 1), listaSegment(ii), 35, 0) Then
                                        llist.Add(ii)
                                    End If
                                Next
                                If nonChiusa = False Then 'forma chiusa
                                    ' After a rotation the last and first segments are exactly the
                                    ' pair just found sharp, so any closed figure with a sharp
                                    ' corner gets 0 and the final index as the outer bounds of
                                    ' llist.
                                    If AngoloNettoBetween(listaSegment.Last, listaSegment.First, 35, 0) Then
                                        llist.Insert(0, 0)
                                        llist.Add(listaPT.Count - 1)
                                    End If
                                End If

                                Dim mynewpoints As New List(Of Point)

                                ' With no corner at all, the whole point list is fitted as one
                                ' curve and sampled back into points.
                                If llist.Count = 0 Then
                                    'nessun angolo netto trovato
                                    Dim beziers = BezierFitAdvanced.FitBezierSegmentsAdvanced(listaPT, 0.01, 20)
                                    For ii = 0 To beziers.Count - 1
                                        Dim mylist = BezierFitAdvanced.BezierToPolyline(beziers(ii), 500, 0.2)
                                        mynewpoints.AddRange(mylist)
                                    Next
                                Else
                                    If nonChiusa = False Then
                                    Else
                                        ' An open figure has no closing corner, so its first point
                                        ' is added as the start of the first run.
                                        llist.Insert(0, 0)
                                    End If

                                    For ig = 1 To llist.Count - 1
                                        ' Runs spanning more than two segments are Bezier-fitted;
                                        ' shorter ones keep their points. Example: corners at 3
                                        ' and 7 send points 3..7 to the fitter, while corners at 3
                                        ' and 5 copy points 3..5 unchanged.
                                        If llist(ig) - llist(ig - 1) > 2 Then
                                            Dim puntiTratto As New List(Of Point)
                                            For jj = llist(ig - 1) To llist(ig)
                                                puntiTratto.Add(listaPT(jj))
                                            Next
                                            Dim beziers = BezierFitAdvanced.FitBezierSegmentsAdvanced(puntiTratto, 0.01, 20)
                                            For ii = 0 To beziers.Count - 1
                                                Dim mylist = BezierFitAdvanced.BezierToPolyline(beziers(ii), 500, 0.2)
                                                ' Drops the last stored point before each new
                                                ' polyline so that consecutive pieces do not both
                                                ' contribute the point where they join.
                                                If mynewpoints.Count > 0 Then
                                                    mynewpoints.RemoveAt(mynewpoints.Count - 1)
                                                End If
                                                mynewpoints.AddRange(mylist)
                                            Next
                                        Else
                                            ' The run starts at llist(ig-1), the point added last,
                                            ' so that point is removed first to avoid a duplicate.
                                            If mynewpoints.Count > 0 Then
                                                mynewpoints.RemoveAt(mynewpoints.Count - 1)
                                            End If
                                            For jj = llist(ig - 1) To llist(ig)
                                                mynewpoints.Add(listaPT(jj))
                                            Next
                                        End If
                                    Next
                                    ' Copies points after the last corner unchanged: the tail of
                                    ' an open figure; for a closed figure with corners llist
                                    ' already ends at the final index, so nothing is added.
                                    For jj = llist.Last + 1 To listaPT.Count - 1
                                        mynewpoints.Add(listaPT(jj))
                                    Next
                                End If

                                NewFigure = New PathFigure
                                ' Rebuilt figures are marked open whether or not the source figure
                                ' was closed.
                                NewFigure.IsClosed = False
                                NewFigure.StartPoint = mynewpoints(0)
                                For j As Integer = 1 To mynewpoints.Count - 1
                                    NewFigure.Segments.Add(New LineSegment(mynewpoints(j), True))
                                Next

                                lfigure.Add(NewFigure)
                            Else
                                lfigure.Add(mylff)
                            End If
                        Next
                        ' Layer, cut type and tool code are appended in the same order as
                        ' lgeometry so ReBuild can pair them by index.
                        If lfigure.Count > 0 Then
                            Dim lc = ap.CuttingGroup
                            spessori.Add(ap.Layer)
                            tipo_tagli.Add(ap.CutType)
                            utc.Add(ap.UtensileCode)

                            NewGeometry = New PathGeometry
                            For ih As Integer = 0 To lfigure.Count - 1
                                NewGeometry.Figures.Add(lfigure(ih))
                            Next
                            lgeometry.Add(NewGeometry)
                        End If
                    End If
                Next

            End If

            ' Only elements with a rewritten figure are rebuilt and redrawn; their lgeometry also
            ' carries the unchanged short figures of qualifying apertures.
            If modificato = True Then
                analizzato += 1
                Dim nv As New V000(lgeometry)
                pe.ReBuild(nv, spessori, tipo_tagli, utc)
                pe.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            End If
        Next

        ' Selection and the interface are refreshed once after all elements are processed, not per
        ' element.
        DeselectAll()
        Redraw()
        AggiornaInterfaccia()
        AggiornaStatusBar()
        MsgBox(MLingua(10000, analizzato & " elements(s) optimized"), MsgBoxStyle.Information)
    End Sub
    ''' <summary>
    ''' Two segments form a sharp corner when the turn between them reaches anglelimit degrees. The
    ''' first test rejects pairs where both segments are shorter than ignore_len_limit; AnalisiPath
    ''' passes 0, which disables it for nonnegative lengths.
    ''' </summary>
    Private Function AngoloNettoBetween(s1 As Segment, s2 As Segment, ByVal anglelimit As Double, ByVal ignore_len_limit As Double) As Boolean
        If s1.Lenght < ignore_len_limit And s2.Lenght < ignore_len_limit Then
            Return False
        ElseIf AngoloIncidenza(s1, s2) >= anglelimit Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the turn angle in degrees, from 0 to 180, as the arccosine of the dot product over
    ''' the product of the two Lenght values. Example: (1,0) then (0,1) gives N = 0 and 90 degrees;
    ''' a straight continuation gives 0 and a reversal 180.
    ''' </summary>
    Private Function AngoloIncidenza(ByVal s1 As Segment, ByVal s2 As Segment) As Double
        Dim X1 As Double = s1.Endp.X - s1.Startp.X
        Dim Y1 As Double = s1.Endp.Y - s1.Startp.Y
        Dim X2 As Double = s2.Endp.X - s2.Startp.X
        Dim Y2 As Double = s2.Endp.Y - s2.Startp.Y
        Dim N As Double = X1 * X2 + Y1 * Y2
        Dim D1 As Double = s1.Lenght
        Dim D2 As Double = s2.Lenght
        ' If a Lenght is 0 the quotient is NaN or infinite, Math.Acos returns NaN, and the >=
        ' comparison in AngoloNettoBetween is False.
        Dim D3 As Double = Math.Acos(N / (D1 * D2))
        Return (D3 * (180 / Math.PI))
    End Function
    ''' <summary>
    ''' Returns a new figure without points that lie inside a straight run. ls0 holds the last kept
    ''' point; the end of segment ii is kept only when Direzione changes there or
    ''' StessaRettaStessaDirezione rejects ls0, that point and the next. The final segment is always
    ''' kept.
    ''' </summary>
    Private Function EliminaPuntiIntermediSuStessaRetta(ByVal myPathFigure As PathFigure) As PathFigure
        ' A single segment has no intermediate point to remove.
        If myPathFigure.Segments.Count = 1 Then
            Return myPathFigure
        End If

        Dim mypf As New PathFigure
        mypf.StartPoint = myPathFigure.StartPoint
        Dim ls0 As LineSegment = New LineSegment(mypf.StartPoint, True)
        Dim ls1, ls2 As LineSegment
        Dim flag As Boolean = False

        For ii As Integer = 0 To myPathFigure.Segments.Count - 2
            ls1 = CType(myPathFigure.Segments(ii), LineSegment)
            ls2 = CType(myPathFigure.Segments(ii + 1), LineSegment)

            If Direzione(ls0.Point, ls1.Point) <> Direzione(ls1.Point, ls2.Point) Then
                flag = True
            ElseIf StessaRettaStessaDirezione(ls0.Point, ls1.Point, ls2.Point) = False Then
                flag = True
            Else
                flag = False
            End If
            If flag Then
                mypf.Segments.Add(ls1)
                ls0 = ls1
            End If
            flag = False
        Next
        mypf.Segments.Add(myPathFigure.Segments(myPathFigure.Segments.Count - 1))
        'controllo se tra ultimo e primo
        If FiguraNonChiusa(myPathFigure) = False Then
            ' For a closed figure the old start point may also lie mid-line; this is checked with
            ' the original last two points and the first segment's end.
            ls0 = CType(myPathFigure.Segments(myPathFigure.Segments.Count - 2), LineSegment)
            ls1 = CType(myPathFigure.Segments.Last, LineSegment)
            ls2 = CType(myPathFigure.Segments.First, LineSegment)
            If FunzioniGeneriche.StessaRettaStessaDirezione(ls0.Point, ls1.Point, ls2.Point) Then
                ' The figure restarts at the first segment's end, the closing segment is
                ' redirected there and the first segment removed, merging the two straight pieces
                ' around the old start.
                mypf.StartPoint = New Point(CType(myPathFigure.Segments.First, LineSegment).Point.X, CType(myPathFigure.Segments.First, LineSegment).Point.Y)
                mypf.Segments.Remove(mypf.Segments.Last)
                mypf.Segments.Add(New LineSegment(mypf.StartPoint, True))
                mypf.Segments.Remove(mypf.Segments.First)
            End If
        End If

        Return mypf
    End Function

    Private Sub cmdPathOptimization_Click(sender As Object, e As RoutedEventArgs) Handles cmdPathOptimization.Click
        ' Called before AnalisiPath changes any element, so the recorded step holds the state
        ' before optimization.
        AddStepToUndoRedoList(True)
        AnalisiPath()
    End Sub
#End Region

#End Region

#Region "Menu"

#End Region

End Class
