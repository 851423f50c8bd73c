' Handles mouse input on the CanvasPP drawing canvas. Moving with the left button down either
' draws a selection rectangle or drags the selected element, and releasing the button finishes
' whichever of the two was under way. MouseMove draws SelRec over empty canvas. While the canvas
' holds mouse capture, it calls DragStarting once the pointer has moved past the system drag
' distance on both axes, and DragMoving on each later move. DragMoving only shifts a
' half-transparent duplicate through a RenderTransform, and DragFinishing applies the same snapped
' offset to the real drawing and its Canvas position. Flags such as isDown, isDragging,
' GestitoMouseDownd, ClickatoNelVuoto and DisegnatoRettangolo carry the state between these
' handlers, and MouseLeave replays a button-up when the pointer leaves without capture.
Imports System.Text.RegularExpressions
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Input
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports System.Windows.Forms.Application

Imports SharpVectors
Imports _0_CreaGrafica.ModGrafica
Imports _0_CreaGrafica.ModTransizioni
Imports _0_CreaGrafica.ModRenero
Imports _0_Start.FunzioniGrafiche
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

#Region " Windows Form Designer generated code "

#End Region

    ' Stores a value that indicates whether
    ' a drag is currently under way.

    ' Stores a value that indicates whether the left
    ' mouse button is currently pressed.


    Private Sub CanvasPP_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles CanvasPP.MouseLeftButtonUp
        ' Only a release that follows a handled button-down does anything. GestitoMouseDownd is
        ' cleared at once, so a second release, such as one replayed by MouseLeave, is ignored
        ' until the flag is set again.
        If e IsNot Nothing Then
            If GestitoMouseDownd Then
                GestitoMouseDownd = False

                ' Stop capturing the mouse, and release
                ' the rubberband object so it can be
                ' garbage collected.
                ' (MSDN suggests setting the Visibility
                ' to "collapsed" instead of calling
                ' Children.Remove, but that causes the
                ' app to appear to hang when the button
                ' is clicked, so here we remove it.)
                If rubberBand IsNot Nothing Then
                    CanvasPP.Children.Remove(rubberBand)
                    rubberBand = Nothing
                    ' Capture is released here only when a rubber band exists; DragFinishing
                    ' releases it on its own path.
                    CanvasPP.ReleaseMouseCapture()
                End If

                ' Was there a MouseDown in this button control
                ' left mouse button down, and then a mouse move
                ' (i.e., not just a mousedown-mouseup)?
                If isDown Then
                    ' Yes, now it's a mouseup, so end dragging.
                    DragFinishing(False)
                    ' DragFinishing clears isDown, and marking the event handled stops it from
                    ' routing further once a drag has ended.
                    e.Handled = True
                End If

                ' clickDiDestro ends the handler here, after any drag has been finished but before
                ' any rectangle selection or cut-index step runs.
                If clickDiDestro Then
                    clickDiDestro = False
                    Exit Sub
                End If

                If VariabiliGlobali.WireFrame Then
                    ' Unless precision selection is checked, every release in wireframe mode
                    ' clears the current selection and the empty-canvas flag before the rectangle
                    ' is evaluated, so a rectangle replaces the selection rather than adding to
                    ' it.
                    If Not cmdPrecisionSelection.IsChecked Then
                        DeselectAll()
                        ClickatoNelVuoto = False
                    End If
                    If DisegnatoRettangolo Then
                        DisegnatoRettangolo = False
                        If CanvasPP.Children.Count > 0 Then
                            ' MouseMove re-adds SelRec as the last child on every move, so a
                            ' Rectangle in the last slot shows that the selection rectangle is
                            ' still on the canvas.
                            If TypeOf CanvasPP.Children(CanvasPP.Children.Count - 1) Is Rectangle Then
                                Dim R As Rect
                                ' R is the selection area in canvas coordinates, read back from
                                ' SelRec's attached Left and Top and its size.
                                R = New Rect(Canvas.GetLeft(SelRec), Canvas.GetTop(SelRec), SelRec.Width, SelRec.Height)
                                For Each uie As UIElement In CanvasPP.Children
                                    Dim selected As Boolean = False
                                    ' Only Images not yet selected are tested, and VB's And
                                    ' evaluates both sides, so the Contains lookup runs for every
                                    ' child. An Image tagged MISURINO gets no geometry, so the
                                    ' rectangle never selects it.
                                    If TypeOf uie Is Image And Not VariabiliGlobali.selectedElements.Contains(uie) Then
                                        If VariabiliGlobali.VSettings.SelectionMode = "I" Then 'INTERSEZIONE
                                            ' The selection area is rebuilt as an S001 shape of
                                            ' R's size at R's position, and its first PathGeo is
                                            ' the region every segment is tested against.
                                            Dim rctRect As New _0_WPFLibrary.S001(R.Width, R.Height, 1, New System.Collections.Generic.List(Of Double), R.Left, R.Top)
                                            Try
                                                Dim PGsel As New List(Of PathFigure)
                                                If CType(uie, Image).Tag <> "MISURINO" Then
                                                    GetPathGeoWireFrame(DrGr(uie), PGsel)
                                                End If
                                                ' Each line segment is tested on its own, running
                                                ' from the previous segment's end point, or from the
                                                ' figure's StartPoint for the first one. Both the
                                                ' Intersects and the FullyContains results select,
                                                ' so a segment crossing the area or lying wholly
                                                ' inside it is enough.
                                                For Each Pfig As PathFigure In PGsel
                                                    For i As Integer = 0 To Pfig.Segments.Count - 1
                                                        Dim point1 As System.Windows.Point
                                                        If i = 0 Then
                                                            point1 = Pfig.StartPoint
                                                        Else
                                                            point1 = CType(Pfig.Segments(i - 1), LineSegment).Point
                                                        End If
                                                        Dim flPath As New PathFigure
                                                        Dim pgTest As New PathGeometry
                                                        flPath.StartPoint = point1
                                                        ' The casts expect straight segments. Any other
                                                        ' segment type throws, and the empty Catch below
                                                        ' stops testing that element, leaving it unselected
                                                        ' unless an earlier segment already selected it.
                                                        flPath.Segments.Add(New LineSegment(CType(Pfig.Segments(i), LineSegment).Point, True))
                                                        pgTest.Figures.Add(flPath)
                                                        ' Example: a segment from (0,0) to (50,0) against R
                                                        ' = (10,-5,20,10) crosses the area and gives
                                                        ' Intersects. The element is selected even though
                                                        ' most of the segment lies outside.
                                                        Dim detail As System.Windows.Media.IntersectionDetail = rctRect.PathGeo(0).FillContainsWithDetail(pgTest)
                                                        If detail = System.Windows.Media.IntersectionDetail.Intersects OrElse detail = System.Windows.Media.IntersectionDetail.FullyContains Then
                                                            SelectUIElement(uie, False)
                                                            AggiornaInterfaccia()
                                                            selected = True
                                                            Exit For
                                                        End If
                                                    Next
                                                    ' Leaves the figure loop as soon as one segment has
                                                    ' selected the element, so SelectUIElement runs once
                                                    ' per element.
                                                    If selected = True Then Exit For
                                                Next
                                            Catch ex As Exception
                                            End Try
                                        Else
                                            Dim W As Double = R.Width
                                            Dim h As Double = R.Height
                                            Dim rctRect As New _0_WPFLibrary.S001(W, h, 1, New System.Collections.Generic.List(Of Double), R.Left, R.Top)
                                            Dim PGsel As New List(Of PathGeometry)
                                            If CType(uie, Image).Tag <> "MISURINO" Then
                                                GetPathGeoWireFrame(DrGr(uie), PGsel)
                                            End If
                                            Try
                                                For Each PGsel1 As PathGeometry In PGsel
                                                    ' The element is selected as soon as any one of its
                                                    ' path geometries is fully contained. Geometries
                                                    ' that only cross the edge do not count here.
                                                    If rctRect.PathGeo(0).FillContainsWithDetail(PGsel1) = System.Windows.Media.IntersectionDetail.FullyContains Then
                                                        SelectUIElement(uie, False)
                                                        AggiornaInterfaccia()
                                                        Exit For
                                                    End If
                                                Next
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                Next
                                ' SelRec is removed only after the loop, since changing Children
                                ' while the For Each enumerates it would throw.
                                CanvasPP.Children.Remove(SelRec)
                                ' Copies the selection onto every PassElement of MyPassP:
                                ' isSelected becomes True exactly for those in
                                ' SelectedPassElements, so elements left out of the new selection
                                ' are cleared too.
                                For Each passel As PassElement In VariabiliGlobali.MyPassP.PassElements
                                    If SelectedPassElements.Contains(passel) Then
                                        passel.isSelected = True
                                    Else
                                        passel.isSelected = False
                                    End If
                                Next
                                ' Each Image's wireframe geometry is reset with True only after
                                ' the selection flags above have been updated.
                                For Each uie As UIElement In CanvasPP.Children
                                    If TypeOf uie Is Image Then
                                        Dim disegno As Object = DrGr(uie)
                                        SetWireFrameGeometry(disegno, True)
                                    End If
                                Next
                                AggiornaInterfaccia()
                                DoEvents(Me.Dispatcher)
                                ' CanvasPP takes both logical and keyboard focus, so later key
                                ' presses are delivered to the canvas.
                                CanvasPP.Focus()
                                System.Windows.Input.Keyboard.Focus(CanvasPP)
                                DoEvents(Me.Dispatcher)
                            End If
                        End If
                    End If
                Else
                    If CanvasPP.Children.Count > 0 Then
                        If TypeOf CanvasPP.Children(CanvasPP.Children.Count - 1) Is Rectangle Then
                            Dim R As Rect
                            R = New Rect(Canvas.GetLeft(SelRec), Canvas.GetTop(SelRec), SelRec.Width, SelRec.Height)
                            For Each uie As UIElement In CanvasPP.Children
                                Dim selected As Boolean = False
                                If TypeOf uie Is Image And Not VariabiliGlobali.selectedElements.Contains(uie) Then
                                    If VariabiliGlobali.VSettings.SelectionMode = "C" Then 'CONTENUTO ALL' INTERNO
                                        If R.Contains(CType(CType(CType(uie, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds) Then
                                            SelectUIElement(uie, False)
                                            AggiornaInterfaccia()
                                        End If
                                    End If
                                    If VariabiliGlobali.VSettings.SelectionMode = "I" Then 'INTERSEZIONE
                                        If R.IntersectsWith(CType(CType(CType(uie, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds) Then
                                            SelectUIElement(uie, False)
                                            AggiornaInterfaccia()
                                        End If
                                    End If
                                End If
                            Next
                            CanvasPP.Children.Remove(SelRec)

                            DoEvents(Me.Dispatcher)
                            CanvasPP.Focus()
                            System.Windows.Input.Keyboard.Focus(CanvasPP)
                            DoEvents(Me.Dispatcher)
                            AggiornaInterfaccia()
                        End If
                    End If
                End If
                ' In cut-index mode the release gives one shared index to all selected pass
                ' elements. With only Shift held, their index is reset to 0 instead.
                If VariabiliGlobali.SettingCutIndex Then
                    For Each passel As PassElement In SelectedPassElements
                        ' The comparison is exact, so Shift combined with another modifier takes
                        ' the assigning branch.
                        If Keyboard.Modifiers = ModifierKeys.Shift Then
                            passel.CutIndex = 0
                            DoEvents(Me.Dispatcher)
                        Else
                            passel.CutIndex = VariabiliGlobali.ActualCutindex
                            DoEvents(Me.Dispatcher)
                        End If
                    Next
                    ' The counter advances once per release, not once per element. Example: with
                    ' ActualCutindex 3 and two elements selected without Shift, both get CutIndex
                    ' 3 and the counter becomes 4. With Shift, both get 0 and the counter stays 3.
                    If SelectedPassElements.Count > 0 Then
                        If Keyboard.Modifiers <> ModifierKeys.Shift Then
                            VariabiliGlobali.ActualCutindex += 1
                        End If
                    End If
                    DoEvents(Me.Dispatcher)
                    RefreshCutIndex()
                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Ends a drag. Unless cancelled, it moves the real drawing by the snapped offset that
    ''' DragMoving showed on the duplicate. It then removes the duplicate, restores effects, repeats
    ''' the group command if DragStarting used it, and resets isDragging and isDown. The wireframe
    ''' and normal branches differ only in the flag passed to MinXYGroup.
    ''' </summary>
    Private Sub DragFinishing(ByVal cancel As Boolean)
        If VariabiliGlobali.WireFrame Then
            ' Capture is released on every call, even when no drag had started.
            Mouse.Capture(Nothing)
            If Me.isDragging Then
                If cancel = False Then
                    ' Set the position of the dragged UIElement.
                    Me.currentPoint = Mouse.GetPosition(Me.CanvasPP)

                    Dim currentOffsetX As Double
                    Dim currentOffsetY As Double

                    Dim snapXres, snapYres As Double
                    snapXres = snapX(currentPoint.X)
                    snapYres = snapY(currentPoint.Y)
                    ' The offset is pointer plus snap correction minus drag start. Example: start
                    ' (100,100), pointer (137,120), snapX 3 and snapY 0 give an offset of (40,20).
                    currentOffsetX = (Me.currentPoint.X + snapXres) - Me.startPoint.X
                    currentOffsetY = (Me.currentPoint.Y + snapYres) - Me.startPoint.Y

                    ' Unless DynamicOutside is set, the offset is clamped so the element stays on
                    ' the canvas. Example: Left 10 with offset −25 would place it at −15, so the
                    ' offset becomes −10 and the element lands at 0.
                    If currentOffsetX + Canvas.GetLeft(Me.selectedElement) < 0 And Not VariabiliGlobali.VSettings.DynamicOutside Then
                        currentOffsetX = -Canvas.GetLeft(Me.selectedElement)
                    End If
                    If currentOffsetX + Canvas.GetLeft(Me.selectedElement) + DrGr(Me.selectedElement).Bounds.Width > Me.CanvasPP.Width And Not VariabiliGlobali.VSettings.DynamicOutside Then
                        currentOffsetX = Me.CanvasPP.Width - DrGr(Me.selectedElement).Bounds.Right

                    End If
                    If currentOffsetY + Canvas.GetTop(Me.selectedElement) < 0 And Not VariabiliGlobali.VSettings.DynamicOutside Then
                        currentOffsetY = -Canvas.GetTop(Me.selectedElement)

                    End If
                    If currentOffsetY + Canvas.GetTop(Me.selectedElement) + DrGr(Me.selectedElement).Bounds.Height > Me.CanvasPP.Height And Not VariabiliGlobali.VSettings.DynamicOutside Then
                        currentOffsetY = Me.CanvasPP.Height - DrGr(Me.selectedElement).Bounds.Bottom
                    End If


                    Dim PointProv As New Point()
                    Dim DrGrp As DrawingGroup
                    Dim DrIm As DrawingImage
                    DrGrp = CType(CType(selectedElement, Image).Source, DrawingImage).Drawing
                    DrIm = CType(CType(selectedElement, Image).Source, DrawingImage)

                    ' MinXYGroup gets the drawing group, a starting point of (100000,100000) and
                    ' True here (False in the other branch). Its result is handed to moveToXYGroup
                    ' as the reference point for the move.
                    PointProv = _0_WPFLibrary.TrasformGeo.MinXYGroup(DrGrp, New Point(100000, 100000), True)

                    DrIm.Drawing = DrGrp
                    DrGrp = CType(CType(selectedElement, Image).Source, DrawingImage).Drawing

                    ' The target is the old Left and Top plus the offset, read before SetLeft and
                    ' SetTop below change them. The drawing and the Image's Canvas position
                    ' therefore receive the same new values.
                    moveToXYGroup(DrGrp, currentOffsetX + Canvas.GetLeft(selectedElement), currentOffsetY + Canvas.GetTop(selectedElement), PointProv)
                    ' updating Aperture
                    For Each passel As PassElement In SelectedPassElements
                        ' Each aperture of every selected pass element has its real-coordinate
                        ' geometry rebuilt from its on-screen geometry with the canvas and
                        ' MyPassP's Width and Height. The element's template geometry is refreshed
                        ' after all its apertures.
                        For Each apert As Apertura In passel.Apertures
                            apert.GeoDraw.Geometry = PathGeometryToRealCoord(apert.GeoDrawVideo.Geometry, CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height)
                        Next
                        passel.UpdateTemplateGeometry()
                    Next
                    Canvas.SetLeft(Me.selectedElement, currentOffsetX + Canvas.GetLeft(Me.selectedElement))
                    Canvas.SetTop(Me.selectedElement, currentOffsetY + Canvas.GetTop(Me.selectedElement))

                    AggiornaInterfaccia()
                End If

                ' The duplicate is removed even for a cancelled drag. The selected element gets
                ' its effects back, because DragStarting removed them from the drawing it shares
                ' with the duplicate. A Bevel is added only if no bitmap effect is present, and
                ' MISURINO elements get neither.
                CanvasPP.Children.Remove(movingElement)
                movingElement = Nothing
                ' returning Effect
                If CType(selectedElement, Image).Tag <> "MISURINO" Then ApplyEffect(DrGr(selectedElement))
                If selectedElement.BitmapEffect Is Nothing AndAlso CType(selectedElement, Image).Tag <> "MISURINO" Then
                    selectedElement.BitmapEffect = FunzioniGrafiche.Bevel(0, 250, 0, 0)
                End If
            End If
            ' DragStarting calls the group command and sets this flag when several elements are
            ' selected. Here the same command is called again and the flag cleared, whether or not
            ' the drag was cancelled.
            If CreateGroupForMultipleSelect Then
                cmdGroup_Click(Me, Nothing)
                CreateGroupForMultipleSelect = False
            End If
            ' AutoSize runs only after an actual drag, so it has to come before isDragging is
            ' cleared below.
            If isDragging Then
                AutoSize(False)
            End If
            ' Set dragging, pressed flags to false.
            Me.isDragging = False
            Me.isDown = False
            UpdateRuler()
        Else
            ' Same steps as the wireframe branch; only the flag passed to MinXYGroup differs.
            Mouse.Capture(Nothing)
            If Me.isDragging Then
                If cancel = False Then
                    ' Set the position of the dragged UIElement.
                    Me.currentPoint = Mouse.GetPosition(Me.CanvasPP)

                    Dim currentOffsetX As Double
                    Dim currentOffsetY As Double

                    Dim snapXres, snapYres As Double
                    snapXres = snapX(currentPoint.X)
                    snapYres = snapY(currentPoint.Y)
                    currentOffsetX = (Me.currentPoint.X + snapXres) - Me.startPoint.X
                    currentOffsetY = (Me.currentPoint.Y + snapYres) - Me.startPoint.Y

                    If currentOffsetX + Canvas.GetLeft(Me.selectedElement) < 0 And Not VariabiliGlobali.VSettings.DynamicOutside Then
                        currentOffsetX = -Canvas.GetLeft(Me.selectedElement)
                    End If
                    If currentOffsetX + Canvas.GetLeft(Me.selectedElement) + DrGr(Me.selectedElement).Bounds.Width > Me.CanvasPP.Width And Not VariabiliGlobali.VSettings.DynamicOutside Then
                        currentOffsetX = Me.CanvasPP.Width - DrGr(Me.selectedElement).Bounds.Right

                    End If
                    If currentOffsetY + Canvas.GetTop(Me.selectedElement) < 0 And Not VariabiliGlobali.VSettings.DynamicOutside Then
                        currentOffsetY = -Canvas.GetTop(Me.selectedElement)

                    End If
                    If currentOffsetY + Canvas.GetTop(Me.selectedElement) + DrGr(Me.selectedElement).Bounds.Height > Me.CanvasPP.Height And Not VariabiliGlobali.VSettings.DynamicOutside Then
                        currentOffsetY = Me.CanvasPP.Height - DrGr(Me.selectedElement).Bounds.Bottom
                    End If


                    Dim PointProv As New Point()
                    Dim DrGrp As DrawingGroup
                    Dim DrIm As DrawingImage
                    DrGrp = CType(CType(selectedElement, Image).Source, DrawingImage).Drawing
                    DrIm = CType(CType(selectedElement, Image).Source, DrawingImage)

                    ' False here where the wireframe branch passes True; the result is used the
                    ' same way by moveToXYGroup.
                    PointProv = _0_WPFLibrary.TrasformGeo.MinXYGroup(DrGrp, New Point(100000, 100000), False)

                    DrIm.Drawing = DrGrp
                    DrGrp = CType(CType(selectedElement, Image).Source, DrawingImage).Drawing

                    moveToXYGroup(DrGrp, currentOffsetX + Canvas.GetLeft(selectedElement), currentOffsetY + Canvas.GetTop(selectedElement), PointProv)
                    ' updating Aperture
                    For Each passel As PassElement In SelectedPassElements
                        For Each apert As Apertura In passel.Apertures
                            apert.GeoDraw.Geometry = PathGeometryToRealCoord(apert.GeoDrawVideo.Geometry, CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height)
                        Next
                        passel.UpdateTemplateGeometry()
                    Next
                    Canvas.SetLeft(Me.selectedElement, currentOffsetX + Canvas.GetLeft(Me.selectedElement))
                    Canvas.SetTop(Me.selectedElement, currentOffsetY + Canvas.GetTop(Me.selectedElement))

                    AggiornaInterfaccia()
                End If

                CanvasPP.Children.Remove(movingElement)
                movingElement = Nothing
                ' returning Effect
                If CType(selectedElement, Image).Tag <> "MISURINO" Then ApplyEffect(DrGr(selectedElement))
                If selectedElement.BitmapEffect Is Nothing AndAlso CType(selectedElement, Image).Tag <> "MISURINO" Then
                    selectedElement.BitmapEffect = FunzioniGrafiche.Bevel(0, 250, 0, 0)
                End If
            End If
            If CreateGroupForMultipleSelect Then
                cmdGroup_Click(Me, Nothing)
                CreateGroupForMultipleSelect = False
            End If
            If isDragging Then
                AutoSize(False)
            End If
            ' Set dragging, pressed flags to false.
            Me.isDragging = False
            Me.isDown = False
            UpdateRuler()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing while cut indexes are being set or the cut-index tab is shown. In wireframe
    ''' mode it acts only with at most one element selected.
    ''' </summary>
    Private Sub CanvasPP_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles CanvasPP.MouseMove
        If Not VariabiliGlobali.SettingCutIndex Then
            If TabStrumenti.SelectedItem IsNot TabItemCutIndex Then
                If VariabiliGlobali.WireFrame Then
                    If VariabiliGlobali.selectedElements.Count <= 1 Then
                        ' A press that began on empty canvas and holds no capture draws the coral
                        ' selection rectangle. It also sets DisegnatoRettangolo, which the
                        ' button-up handler needs before it evaluates the rectangle in wireframe
                        ' mode.
                        If e.LeftButton = MouseButtonState.Pressed And Not CanvasPP.IsMouseCaptured And ClickatoNelVuoto Then
                            DisegnatoRettangolo = True
                            SelRec.Height = Math.Abs(e.GetPosition(CanvasPP).Y - startPoint.Y)
                            SelRec.Width = Math.Abs(e.GetPosition(CanvasPP).X - startPoint.X)
                            SelRec.Stroke = New SolidColorBrush(Colors.White)
                            SelRec.StrokeThickness = 2
                            SelRec.Fill = (New SolidColorBrush(Colors.LightCoral))
                            SelRec.Opacity = 0.3
                            ' Removing and re-adding keeps SelRec as the last child, which
                            ' MouseLeftButtonUp checks before selecting. Example: start (100,50)
                            ' and pointer (60,80) give Left 60, Top 50, Width 40 and Height 30.
                            CanvasPP.Children.Remove(SelRec)
                            CanvasPP.Children.Add(SelRec)
                            Canvas.SetLeft(SelRec, Math.Min(startPoint.X, e.GetPosition(CanvasPP).X))
                            Canvas.SetTop(SelRec, Math.Min(startPoint.Y, e.GetPosition(CanvasPP).Y))
                        End If
                        ' With capture held and a press that was not on empty canvas, the movement
                        ' may be a drag of the selected element.
                        If CanvasPP.IsMouseCaptured And Not ClickatoNelVuoto Then
                            ' Drag objects containing the startPoint.
                            currentPoint = e.GetPosition(CanvasPP)
                            ' Show the rubberband.
                            ' Update rubberband size and position.
                            If rubberBand Is Nothing Then
                                ' The dashed rubber band is created once and reused until
                                ' MouseLeftButtonUp removes it and sets it to Nothing.
                                rubberBand = New Rectangle()
                                rubberBand.Stroke = Brushes.LightCoral
                                rubberBand.StrokeDashArray = New DoubleCollection(New Double() {4, 2})
                            End If

                            Dim rectWidth As Double = Math.Abs(startPoint.X - currentPoint.X)
                            Dim rectHeight As Double = Math.Abs(startPoint.Y - currentPoint.Y)

                            Dim selectionRect As Rect = New Rect(Math.Min(startPoint.X, currentPoint.X), Math.Min(startPoint.Y, currentPoint.Y), rectWidth, rectHeight)
                            rubberBand.Width = rectWidth
                            rubberBand.Height = rectHeight
                            Canvas.SetLeft(rubberBand, selectionRect.X)
                            Canvas.SetTop(rubberBand, selectionRect.Y)

                            If isDown Then
                                ' A drag starts only when the pointer has moved beyond the system
                                ' minimum drag distance on both axes, because the two tests are
                                ' joined with And; a purely horizontal move never starts one.
                                ' Every later move calls DragMoving.
                                If Not isDragging And Math.Abs(CType(currentPoint.X - Me.startPoint.X, Double)) > SystemParameters.MinimumHorizontalDragDistance And Math.Abs(CType(currentPoint.Y - Me.startPoint.Y, Double)) > SystemParameters.MinimumVerticalDragDistance Then
                                    DragStarting()
                                End If

                                If isDragging Then
                                    DragMoving()
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Outside wireframe mode the rectangle is drawn with a Gainsboro fill whatever
                    ' the selection count, but only after a handled button-down and not while
                    ' zooming.
                    If e.LeftButton = MouseButtonState.Pressed And Not CanvasPP.IsMouseCaptured Then
                        'DRAWING THE RECTANGLE
                        If GestitoMouseDownd = False Then Exit Sub
                        If VariabiliGlobali.Zooming Then Exit Sub
                        Try
                            ' SelRec is taken off and added again, so it ends up as the last child
                            ' that the button-up handler looks for.
                            CanvasPP.Children.Remove(SelRec)
                        Catch ex As Exception
                        End Try
                        SelRec.Height = Math.Abs(e.GetPosition(CanvasPP).Y - startPoint.Y)
                        SelRec.Width = Math.Abs(e.GetPosition(CanvasPP).X - startPoint.X)
                        SelRec.Stroke = New SolidColorBrush(Colors.White)
                        SelRec.StrokeThickness = 2
                        SelRec.Fill = (New SolidColorBrush(Colors.Gainsboro))
                        SelRec.Opacity = 0.3

                        CanvasPP.Children.Add(SelRec)
                        Canvas.SetLeft(SelRec, Math.Min(startPoint.X, e.GetPosition(CanvasPP).X))
                        Canvas.SetTop(SelRec, Math.Min(startPoint.Y, e.GetPosition(CanvasPP).Y))
                    End If
                    ' Same capture path as in wireframe mode, without the empty-canvas check.
                    If CanvasPP.IsMouseCaptured Then
                        ' Drag objects containing the startPoint.
                        currentPoint = e.GetPosition(CanvasPP)
                        ' Show the rubberband.
                        ' Update rubberband size and position.
                        If rubberBand Is Nothing Then
                            rubberBand = New Rectangle()
                            rubberBand.Stroke = Brushes.LightCoral
                            rubberBand.StrokeDashArray = New DoubleCollection(New Double() {4, 2})
                        End If

                        Dim rectWidth As Double = Math.Abs(startPoint.X - currentPoint.X)
                        Dim rectHeight As Double = Math.Abs(startPoint.Y - currentPoint.Y)

                        Dim selectionRect As Rect = New Rect(Math.Min(startPoint.X, currentPoint.X), Math.Min(startPoint.Y, currentPoint.Y), rectWidth, rectHeight)
                        rubberBand.Width = rectWidth
                        rubberBand.Height = rectHeight
                        Canvas.SetLeft(rubberBand, selectionRect.X)
                        Canvas.SetTop(rubberBand, selectionRect.Y)

                        If isDown Then
                            If Not isDragging And Math.Abs(CType(currentPoint.X - Me.startPoint.X, Double)) > SystemParameters.MinimumHorizontalDragDistance And Math.Abs(CType(currentPoint.Y - Me.startPoint.Y, Double)) > SystemParameters.MinimumVerticalDragDistance Then
                                DragStarting()
                            End If

                            If isDragging Then
                                DragMoving()
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ' Event handler for the canvas MouseLeave event.

    Private Sub CanvasPP_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles CanvasPP.MouseLeave
        ' When the pointer leaves an uncaptured canvas with the left button still down, a
        ' synthetic left-button-up is passed to MouseLeftButtonUp, so a rectangle being drawn is
        ' completed at the edge. A captured canvas keeps receiving mouse events, so drags are left
        ' alone.
        If Not CanvasPP.IsMouseCaptured Then
            If e.LeftButton = MouseButtonState.Pressed Then
                CanvasPP_MouseLeftButtonUp(Me, New MouseButtonEventArgs(e.MouseDevice, e.Timestamp, MouseButton.Left) With {.RoutedEvent = UIElement.MouseLeftButtonUpEvent})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called at most once per drag, from MouseMove, after the pointer passes the drag distance.
    ''' </summary>
    Private Sub DragStarting()
        ' Prepare for a drag-drop operation.
        addStepToUndoRedoList(True)
        ' The undo step is recorded first, before any grouping or move. Several selected elements
        ' are then passed to the group command, and the flag makes DragFinishing call it again at
        ' the end.
        If VariabiliGlobali.selectedElements.Count > 1 Then
            cmdGroup_Click(Me, Nothing)
            CreateGroupForMultipleSelect = True
        End If
        Me.isDragging = True

        ' The duplicate receives the selected element's own Source object rather than a copy.
        ' RemoveEffect on its drawing therefore also affects the selected element until
        ' DragFinishing calls ApplyEffect.
        movingElement = New Image
        movingElement.Source = CType(selectedElement, Image).Source
        ' Movin avoid any effect of the CanvasPP
        movingElement.Effect = Nothing
        RemoveEffect(CType(movingElement.Source, DrawingImage).Drawing)
        ' Half opacity and a ZIndex of 10000 draw the duplicate faintly above every other child.
        movingElement.Opacity = 0.5
        Panel.SetZIndex(movingElement, 10000)

        ' Activate the UIElement.
        CanvasPP.Children.Add(movingElement)
        ' The duplicate was just added last, so Children(Count − 1) is the duplicate; it starts at
        ' the selected element's Left and Top.
        Canvas.SetLeft(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), Canvas.GetLeft(selectedElement))
        Canvas.SetTop(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), Canvas.GetTop(selectedElement))
        AggiornaListeAssi()

    End Sub

    ' Moves the dragged UIElement to the current mouse position.

    Private Sub DragMoving()
        ' Set the position of the UIElement.
        Me.currentPoint = Mouse.GetPosition(Me.CanvasPP)

        ' Translate the TranslateTransform according
        ' to where the user moved the mouse.
        Dim translate As TranslateTransform = New TranslateTransform()
        ' The translation is pointer plus snap correction minus drag start, the same offset
        ' DragFinishing later applies. The duplicate's Canvas Left and Top never change. Example:
        ' start (100,100), pointer (130,90), snapX 2 and snapY 0 give a translation of (32,−10).
        Dim snapXres, snapYres As Double
        snapXres = snapX(currentPoint.X)
        snapYres = snapY(currentPoint.Y)
        translate.X = (Me.currentPoint.X + snapXres) - Me.startPoint.X
        translate.Y = (Me.currentPoint.Y + snapYres) - Me.startPoint.Y
        movingElement.RenderTransform = translate
        SnapAdorner(movingElement)
    End Sub
End Class
