' Part of the main window that edits the pass elements held in MyPassP.PassElements, each of which
' carries one or more apertures with path geometries. Node editing places draggable ICNodesAdorner
' markers on the selected drawing, and FiguraNonChiusa decides whether each figure counts as
' closed. The cutting-group list doubles as a selection command. The remaining commands remove
' twin elements, duplicate the selection, smooth polylines into sampled Bezier curves and snap
' nearly closed figures shut. Handlers that change the model redraw the canvas and then call
' AggiornaInterfaccia and AggiornaStatusBar; smoothing and joining first call
' addStepToUndoRedoList so the change can be undone.
Imports System.Windows.Threading
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Markup
Imports System.IO.Packaging
Imports System.Windows.Xps.Packaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Documents
Imports System.Printing
Imports VStudioClass
Imports _0_WPFLibrary

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "--- NODE & CONTROL POINTS ---"
    ''' <summary>
    ''' Removes only the node adorners from the element and leaves any other adorners on it in
    ''' place. Any exception is swallowed, so when the element has no adorner layer the call does
    ''' nothing.
    ''' </summary>
    Private Sub RimuoviNodeAdorner(ByVal el As UIElement)
        Try
            Dim layer As AdornerLayer = System.Windows.Documents.AdornerLayer.GetAdornerLayer(el)
            Dim adorners As Adorner() = layer.GetAdorners(el)
            If adorners IsNot Nothing Then
                Dim adorner As Adorner
                For Each adorner In adorners
                    If TypeOf adorner Is EasyBox.adorners.ICNodesAdorner Then
                        layer.Remove(adorner)
                    End If
                Next adorner
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Uses the first aperture of the first selected pass element and assumes that selectedElement
    ''' is the canvas image that draws it. Each node's tag has the form "closed:figure:segment",
    ''' with -1 as the segment index for the start point, so that NodeClick can find the matching
    ''' point again.
    ''' </summary>
    Private Sub AdornSelectePel()
        Dim MyCLoseFig As Boolean
        Dim NodeControlPoint As System.Windows.Point
        Dim MyBrush As System.Windows.Media.SolidColorBrush
        Dim MyAdorner As Adorners.ICNodesAdorner
        ' Node positions are made relative to the image's canvas offset, because adorners are
        ' placed in the adorned element's own coordinates.
        Dim ap As Apertura = SelectedPassElements(0).Apertures(0)
        Dim layer As AdornerLayer = System.Windows.Documents.AdornerLayer.GetAdornerLayer(selectedElement)
        Dim DrGrPosition As New System.Windows.Point(Canvas.GetLeft(selectedElement), Canvas.GetTop(selectedElement))
        ' Every segment is cast to LineSegment, so this only works on polyline figures.
        For PF As Integer = 0 To DirectCast(ap.GeoDrawVideo.Geometry, PathGeometry).Figures.Count - 1
            Dim MyFig As PathFigure
            MyFig = DirectCast(ap.GeoDrawVideo.Geometry, PathGeometry).Figures(PF)
            MyCLoseFig = Not FiguraNonChiusa(MyFig)
            MyBrush = New System.Windows.Media.SolidColorBrush(Colors.Red)
            'add start point as draggable node
            NodeControlPoint = New System.Windows.Point(MyFig.StartPoint.X - DrGrPosition.X, MyFig.StartPoint.Y - DrGrPosition.Y)
            ' CStr on a Boolean gives "True" or "False", which makes up the first field of the
            ' tag.
            MyAdorner = New EasyBox.adorners.ICNodesAdorner(selectedElement, CStr(MyCLoseFig) & ":" & CStr(PF) & ":-1", NodeControlPoint, MyBrush)
            layer.Add(MyAdorner)
            AddHandler MyAdorner.Click, AddressOf NodeClick

            ' A segment point only becomes a node when a neighbouring point is more than 12 units
            ' away. Densely sampled stretches such as smoothed curves therefore get no handles,
            ' while the corners of long straight edges do.
            Dim AggiungBezierKnotPoint As Boolean
            For i = 0 To MyFig.Segments.Count - 1
                AggiungBezierKnotPoint = False
                Select Case i

                    ' For the first and last segments the comparison is made against the figure's
                    ' start point. In a closed figure the last point equals the start point, so
                    ' the distance is 0 and no second node is placed over the red start node.
                    Case 0, MyFig.Segments.Count - 1
                        If Distanza(MyFig.StartPoint, DirectCast(MyFig.Segments(i), LineSegment).Point) > 12 Then AggiungBezierKnotPoint = True

                    Case Else
                        If Distanza(DirectCast(MyFig.Segments(i - 1), LineSegment).Point, DirectCast(MyFig.Segments(i), LineSegment).Point) > 12 Or _
                            Distanza(DirectCast(MyFig.Segments(i), LineSegment).Point, DirectCast(MyFig.Segments(i + 1), LineSegment).Point) > 12 _
                            Then AggiungBezierKnotPoint = True
                End Select
                If AggiungBezierKnotPoint Then
                    'add node as draggable node
                    NodeControlPoint = New System.Windows.Point(DirectCast(MyFig.Segments(i), LineSegment).Point.X - DrGrPosition.X, DirectCast(MyFig.Segments(i), LineSegment).Point.Y - DrGrPosition.Y)
                    MyAdorner = New EasyBox.adorners.ICNodesAdorner(selectedElement, CStr(MyCLoseFig) & ":" & CStr(PF) & ":" & CStr(i), NodeControlPoint, New System.Windows.Media.SolidColorBrush(Colors.Black))
                    layer.Add(MyAdorner)
                    AddHandler MyAdorner.Click, AddressOf NodeClick
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns True for an open figure. A figure whose bounds have zero width or height, such as a
    ''' straight line back and forth, is treated as open even when its last point returns to the
    ''' start.
    ''' </summary>
    Function FiguraNonChiusa(ByVal f As PathFigure) As Boolean
        Dim g As New PathGeometry
        ' Measures the bounds on a clone, so the caller's figure is never added to another
        ' geometry.
        g.Figures.Add(f.Clone)
        If (g.Bounds.Width = 0 Or g.Bounds.Height = 0) Then Return True
        ' A figure counts as closed only when its last LineSegment ends exactly on the start
        ' point, which is what JoinPath produces.
        If f.StartPoint = DirectCast(f.Segments(f.Segments.Count - 1), LineSegment).Point Then
            Return False
        Else
            Return True
        End If
    End Function
#End Region

#Region "--- SELECTION ---"
    ''' <summary>
    ''' Empties the cutting group of every aperture so that everything falls back into "Main", then
    ''' rebuilds the group list.
    ''' </summary>
    Private Sub cmdResetStruct_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdResetStruct.Click
        For Each pel As PassElement In MyPassP.PassElements
            For Each ap As Apertura In pel.Apertures
                ap.CuttingGroup = ""
            Next
        Next
        AggiornacboSelectGroup()
    End Sub
    ''' <summary>
    ''' The list works as a command rather than a persistent choice. After acting, the handler sets
    ''' the index back to -1 so the same group can be chosen again, and the -1 guard makes the
    ''' SelectionChanged that this triggers do nothing. The sender is accessed through late binding.
    ''' </summary>
    Private Sub lstGroup_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstGroup.SelectionChanged
        If Not sender.selectedindex = -1 AndAlso MyPassP IsNot Nothing Then
            DeselectAll()
            ' When there is only one group, every element belongs to it, so everything is selected
            ' directly.
            If lstGroup.Items.Count = 1 Then
                selectAll()
            Else
                ' Rebuilds the raw group value from the displayed text. For example, "Cutting
                ' Group # 3" becomes "3" and "Main" becomes "". Non-numeric names are used as they
                ' are.
                Dim group As String = CStr(lstGroup.SelectedItem.Content)
                If group.StartsWith("Cutting Group # ") Then
                    group = group.Replace("Cutting Group # ", "")
                ElseIf group = "Main" Then
                    group = ""
                End If
                For Each pel As PassElement In MyPassP.PassElements
                    ' Only the first aperture's group decides whether an element is selected.
                    If pel.Apertures(0).CuttingGroup = group Then
                        pel.isSelected = True
                        SelectedPassElements.Add(pel)
                    Else
                        pel.isSelected = False
                    End If
                Next
                If SelectedPassElements.Count = 0 Then
                    For Each pel As PassElement In MyPassP.PassElements
                        pel.Recolor(False)
                    Next
                    AggiornaInterfaccia()
                    AggiornaStatusBar()
                    sender.selectedindex = -1
                    Return
                End If
                ' Each canvas Image is matched to the first pass element its drawing contains.
                ' That element is recoloured by its selection state, and selected images are also
                ' added to selectedElements.
                For Each uiEl As UIElement In CanvasPP.Children
                    If TypeOf uiEl Is Image Then
                        For Each pel As PassElement In MyPassP.PassElements
                            If UiElementContainsPassElement(pel, DrGr(uiEl)) Then
                                If pel.isSelected Then
                                    selectedElements.Add(uiEl)
                                    pel.Recolor(True)
                                Else : pel.Recolor(False)
                                End If
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
            AggiornaInterfaccia()
            AggiornaStatusBar()
            sender.selectedindex = -1
        End If
    End Sub
    ''' <summary>
    ''' Builds one list item per distinct display text, in order of first appearance across all
    ''' apertures. Numeric groups get the "Cutting Group # " prefix, and the raw value is kept in
    ''' Tag.
    ''' </summary>
    Private Sub AggiornacboSelectGroup()
        lstGroup.Items.Clear()
        Dim groups As New List(Of String)
        For Each pel As PassElement In MyPassP.PassElements
            For Each ap As Apertura In pel.Apertures
                Dim item As New ListBoxItem
                If ap.CuttingGroup = "" Then
                    item.Content = "Main"
                    item.Tag = ""
                Else
                    If IsNumeric(ap.CuttingGroup) Then
                        item.Content = "Cutting Group # " + ap.CuttingGroup
                        item.Tag = ap.CuttingGroup
                    Else
                        item.Content = ap.CuttingGroup
                        item.Tag = ap.CuttingGroup
                    End If
                End If
                If Not groups.Contains(item.Content.ToString) Then
                    lstGroup.Items.Add(item)
                    groups.Add(item.Content.ToString)
                End If
            Next
        Next
    End Sub
#End Region

#Region "--- SMOOTH POLY LINE (cubic bezier) ---"

    ''' <summary>
    ''' Keeps the first occurrence of each set of equal elements. Each element not already marked as
    ''' a twin marks every later element that IsEqual to it. Removal happens only after the scan, so
    ''' the indexes stay valid while comparing.
    ''' </summary>
    Private Sub EliminaDoppioni()
        Dim pels As New List(Of PassElement)
        For i = 0 To MyPassP.PassElements.Count - 1
            If Not pels.Contains(MyPassP.PassElements(i)) Then
                For w As Integer = i + 1 To MyPassP.PassElements.Count - 1
                    If MyPassP.PassElements(i).IsEqual(MyPassP.PassElements(w)) Then
                        pels.Add(MyPassP.PassElements(w))
                    End If
                Next
            End If
        Next
        For Each pel As PassElement In pels
            MyPassP.PassElements.Remove(pel)
        Next
        RedrawPass()
        AggiornaInterfaccia()
        AggiornaStatusBar()
    End Sub
    'duplica geometry
    Private Sub DuplicaPel()
        ' Counts the selection before the loop because it is reported in the message afterwards.
        Dim NumDupl As Integer = SelectedPassElements.Count
        For Each pel As PassElement In SelectedPassElements
            Dim dupl As PassElement = pel.Clone
            dupl.isSelected = False
            ' Clones are flagged as a new cut and left unselected, so they are processed as fresh
            ' geometry.
            For Each ap As Apertura In dupl.Apertures
                ap.CutType = VStudioClass.EnumClass.TypeOfCut._new
            Next
            MyPassP.PassElements.Add(dupl)
            dupl.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
        Next
        MsgBox(CStr(NumDupl) & " " & MLingua(87, "*duplicate objects"), MsgBoxStyle.Information)
        DeselectAll()
        ' After deselecting, every canvas Image is refreshed. Its drawing's last DrawingGroup gets
        ' its first child replaced by the matching element's GeoDrawVideo, so the image shows that
        ' element's current geometry.
        For Each uiEl As UIElement In CanvasPP.Children
            If TypeOf uiEl Is Image Then
                For Each pel As PassElement In MyPassP.PassElements
                    If UiElementContainsPassElement(pel, DrGr(uiEl)) Then
                        pel.redrawWithColor(CanvasPP, MyPassP.Width, MyPassP.Height)
                        Dim tmpDrGr As Windows.Media.DrawingGroup = DirectCast((DrGr(uiEl).Children(DrGr(uiEl).Children.Count - 1)), Windows.Media.DrawingGroup)
                        tmpDrGr.Children(0) = pel.Apertures(0).GeoDrawVideo
                        Exit For
                    End If
                Next
            End If
        Next
        AggiornaInterfaccia()
        AggiornaStatusBar()
        AggiornacboSelectCutType()
    End Sub
    ''' <summary>
    ''' Replaces each selected element with a new one whose figures are smoothed from GeoDraw.
    ''' Layer, tool code and cut type are kept in parallel lists, one entry per aperture and in the
    ''' same order, for the new PassElement.
    ''' </summary>
    Private Sub SmoothPolyLine(ByVal UnPuntoOgni As Double, ByVal Lineare As Double, ByVal Resolution As Double)
        Dim pels As New List(Of PassElement)
        ' The originals are copied aside first and removed only after all replacements have been
        ' added.
        pels.InsertRange(0, SelectedPassElements)
        For Each pel As PassElement In SelectedPassElements
            Dim _geoms As New List(Of System.Windows.Media.PathGeometry)
            Dim _lays As New List(Of Int16)
            Dim _cutTy As New List(Of VStudioClass.EnumClass.TypeOfCut)
            Dim _cod As New List(Of String)
            For Each ap As Apertura In pel.Apertures
                Dim _mygeom As New PathGeometry
                For Each f As PathFigure In DirectCast(ap.GeoDraw.Geometry, PathGeometry).Figures
                    _mygeom.Figures.Add(PolyLineToPolyBezier(f, UnPuntoOgni, Lineare, Resolution))

                Next
                _geoms.Add(_mygeom)
                _lays.Add(ap.Layer)
                _cod.Add(ap.UtensileCode)
                _cutTy.Add(ap.CutType)
            Next
            Dim NewV As New V000(_geoms)
            Dim newpel As New PassElement(NewV, _lays, _cutTy, _cod)
            newpel.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VariabiliGlobali.VSettings.ShowPelLabel)
            MyPassP.PassElements.Add(newpel)
        Next
        For Each pel As PassElement In pels
            MyPassP.PassElements.Remove(pel)
        Next
        AggiornaInterfaccia()
        Redraw()
        AggiornaStatusBar()
    End Sub
    ''' <summary>
    ''' Walks the polyline and splits it into runs. A segment longer than Lineare, or the last
    ''' segment, ends the current run. Inside a run, points are thinned to about one every
    ''' UnPuntoOgni units of path length. A run with more than two points is turned into a cubic
    ''' Bezier spline and resampled. Shorter runs are copied unchanged, so long straight segments
    ''' stay straight. The result is again a polyline of LineSegments.
    ''' </summary>
    Private Function PolyLineToPolyBezier(ByVal pfOrg As PathFigure, ByVal UnPuntoOgni As Double, ByVal Lineare As Double, ByVal Resolution As Double) As PathFigure
        Dim dist, distTot As Double

        Dim DPoints As New List(Of System.Windows.Point)
        Dim DPointsBez As New List(Of System.Windows.Point)

        pfOrg = EliminaPuntiIntermediLineeOrtogonali(pfOrg)
        DPoints.Add(pfOrg.StartPoint)
        For i = 0 To pfOrg.Segments.Count - 1
            If i = 0 Then
                dist = Distanza(DirectCast(pfOrg.Segments(i), LineSegment).Point, DPoints(0))
            Else
                dist = Distanza(DirectCast(pfOrg.Segments(i), LineSegment).Point, DirectCast(pfOrg.Segments(i - 1), LineSegment).Point)
            End If
            distTot = distTot + dist
            ' Ending a run here means the long segment from point i-1 to point i is never curved.
            ' The run ends at point i-1 and the next run starts at point i, so the output joins
            ' them with one straight line.
            If dist > Lineare Or i = pfOrg.Segments.Count - 1 Then

                If DPoints.Count > 2 Then
                    If i = pfOrg.Segments.Count - 1 Then
                        DPoints.Add(DirectCast(pfOrg.Segments(i), LineSegment).Point)
                    Else
                        ' The run is closed on the point just before the long segment, unless
                        ' thinning has already put that point in the run.
                        If Not Point.Equals(DPoints(DPoints.Count - 1), DirectCast(pfOrg.Segments(i - 1), LineSegment).Point) Then
                            DPoints.Add(DirectCast(pfOrg.Segments(i - 1), LineSegment).Point)
                        End If
                    End If
                    Dim newPath As List(Of System.Windows.Point) = DPoints
                    Dim firstControlPoints() As System.Windows.Point = Nothing
                    Dim secondControlPoints() As System.Windows.Point = Nothing
                    ' Returns one pair of control points for each piece between consecutive run
                    ' points, so both arrays have one entry fewer than newPath.
                    VStudioClass.tallalin.BezierSpline.GetCurveControlPoints(newPath.ToArray(), firstControlPoints, secondControlPoints)
                    For w As Integer = 1 To newPath.Count - 1

                        Dim pts As List(Of System.Windows.Point) = New List(Of System.Windows.Point)
                        pts.Add(newPath(w - 1))
                        pts.Add(firstControlPoints(w - 1))
                        pts.Add(secondControlPoints(w - 1))
                        pts.Add(newPath(w))
                        ' Each piece is sampled at CInt(UnPuntoOgni / Resolution) + 1 evenly
                        ' spaced parameter values. For example, UnPuntoOgni 2 and Resolution 0.5
                        ' give 5 samples at t = 0, 0.25, 0.5, 0.75 and 1. The shared end point of
                        ' adjacent pieces is therefore emitted twice.
                        For idx As Integer = 0 To CInt(UnPuntoOgni / Resolution)
                            DPointsBez.Add(PointOnCubicBezier(pts, CSng((idx / CInt(UnPuntoOgni / Resolution)))))
                        Next
                    Next
                Else
                    If i > 0 AndAlso dist > Lineare AndAlso Not Point.Equals(DPoints(DPoints.Count - 1), DirectCast(pfOrg.Segments(i - 1), LineSegment).Point) Then
                        DPoints.Add(DirectCast(pfOrg.Segments(i - 1), LineSegment).Point)
                    End If
                    If i = pfOrg.Segments.Count - 1 Then
                        DPoints.Add(DirectCast(pfOrg.Segments(i), LineSegment).Point)
                    End If
                    DPointsBez.AddRange(DPoints)
                End If
                ' The next run starts at the current point, and its accumulated length starts
                ' again from zero.
                distTot = 0
                DPoints.Clear()
                DPoints.Add(DirectCast(pfOrg.Segments(i), LineSegment).Point)
            Else
                ' A short segment only adds its point once the accumulated length passes
                ' UnPuntoOgni. This thins dense input such as digitised outlines before fitting.
                If distTot > UnPuntoOgni Then
                    DPoints.Add(DirectCast(pfOrg.Segments(i), LineSegment).Point)
                    distTot = 0
                End If
            End If
        Next

        Dim PFBez As New PathFigure
        PFBez.StartPoint = DPointsBez(0)

        'Join path with bezier
        For i = 1 To DPointsBez.Count - 1
            PFBez.Segments.Add(New LineSegment(DPointsBez(i), True))
        Next
        Return PFBez


    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button2.Click
        Dim frmS As New SmoothResolutionWindow
        frmS.ShowDialog()
        If Not frmS.Cancel Then
            ' The undo step is recorded only when the dialog is confirmed, before the geometry
            ' changes. The dialog's DetectingResolution, Linear and FinaleResolution values map to
            ' the sampling spacing, the straight-segment threshold and the output step.
            addStepToUndoRedoList(True)
            SmoothPolyLine(frmS.DetectingResolution, frmS.Linear, frmS.FinaleResolution)
        End If
    End Sub
#End Region

    Private Sub cmdDelTwins_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDelTwins.Click
        EliminaDoppioni()
    End Sub

    Private Sub cmdStartP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdStartP.Click
        ' Toggles starting-point mode. The menu item's check state holds the mode, and a white
        ' glow on the button shows that it is active.
        If mnuItemStartingPoint.IsChecked Then
            mnuItemStartingPoint.IsChecked = False
            cmdStartP.Effect = Nothing
        Else
            Dim myGlow As New DropShadowEffect
            Dim converter As New System.Windows.Media.ColorConverter()
            myGlow.ShadowDepth = 0
            myGlow.Color = Colors.White
            myGlow.Opacity = "0.8"
            myGlow.BlurRadius = "8"
            cmdStartP.Effect = myGlow
            mnuItemStartingPoint.IsChecked = True
        End If

    End Sub

    Private Sub cmdBevel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdBevel.Click
        ' Reuses the menu handler and passes Nothing as its event arguments, so that handler must
        ' not read e.
        Me.mnuBevelCut_Click(Me, Nothing)

    End Sub

    Private Sub cmdCutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCutIdx.Click
        Me.mnuSetCutIndex_Click(Me, Nothing)
    End Sub

    Private Sub cmdDuplica_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDuplica.Click

        DuplicaPel()

    End Sub

    Private Sub cmdJoinPath_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdJoinPath.Click
        JoinPath(False)

    End Sub
    ''' <summary>
    ''' In automatic mode the whole pass is processed without any message or redraw. Otherwise only
    ''' the selection is processed, and the user gets the count.
    ''' </summary>
    Private Sub JoinPath(ByVal automatic As Boolean)
        Dim numJoin As Integer
        Dim pels As New List(Of PassElement)
        If Not automatic Then
            pels.InsertRange(0, SelectedPassElements)
        Else
            pels.InsertRange(0, MyPassP.PassElements)
        End If
        For Each pel As PassElement In pels
            For Each ap As Apertura In pel.Apertures
                For Each f As PathFigure In DirectCast(ap.GeoDraw.Geometry, PathGeometry).Figures
                    Dim dist As Double = 0
                    ' Only figures whose last segment is a LineSegment are measured. For any other
                    ' figure the distance stays 0 and it is skipped.
                    If f.Segments.Count > 1 AndAlso TypeOf f.Segments(f.Segments.Count - 1) Is LineSegment Then
                        dist = Distanza(f.StartPoint, DirectCast(f.Segments(f.Segments.Count - 1), LineSegment).Point)
                    End If
                    ' Gaps that are greater than zero but under 0.5 mm, converted to document
                    ' units by ConvertUM, are closed. Figures that already end on their start
                    ' point are left alone.
                    If f.Segments.Count > 1 And dist > 0 And dist < ConvertUM("mm", 0.5) Then
                        ' The undo step is recorded once, just before the first change, so a run
                        ' that joins nothing leaves the undo list untouched.
                        If numJoin = 0 Then addStepToUndoRedoList(True)
                        numJoin = numJoin + 1
                        ' Moves the last point exactly onto the start point, in place.
                        ' FiguraNonChiusa then treats the figure as closed.
                        f.Segments(f.Segments.Count - 1) = New LineSegment(New Point(f.StartPoint.X, f.StartPoint.Y), True)
                    End If
                Next
            Next
        Next
        If Not automatic Then MsgBox(CStr(numJoin) & " " & MLingua(28, "*joined objects"), MsgBoxStyle.Information)
        If numJoin > 0 And Not automatic Then RedrawPass()
    End Sub
End Class
