' Handles mouse input on the drawing canvas CanvasPP, and the toolbar and field events of the main
' window, for building shapes out of segments, two-point arcs, three-point arcs and polylines. A
' left click either starts an element (storing its first point in lstNodes and setting
' DrawingElement), adds a point to the element in progress through BuildShapeElement, or, in the
' view and edit modes, hit-tests the canvas images to select a shape or one of its elements. Mouse
' moves redraw a temporary preview element from lstNodes plus the snapped cursor, and a double
' click finishes a polyline. The mode buttons cancel any drawing in progress before changing
' SelectedMode, and the numeric fields rewrite the end node of the selected element while keeping
' the next element joined to it. These handlers share BuildingShape, lstNodes, DrawingElement,
' SelectedMode and Prj.
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioClass.FunzioniGrafiche
Imports VStudioClass.FunzioniGeometriche
Imports VStudioClass.FunzioniMath
Imports VStudioClass.FunzioniVarie
Imports VStudioClass.VariabiliGlobali
Imports System.Windows.Media.TextFormatting
Imports System.Windows.Ink
Imports System.Windows
Imports System.IO
Imports System.Windows.Markup
Imports System.Windows.Shapes
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Left click on the canvas, routed three ways: the measuring branch when CanvasFMD is shown
    ''' during drawing, the polyline-finishing branch on a double click, and the start-or-add-point
    ''' branch otherwise.
    ''' </summary>
    Private Sub CanvasPP_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles CanvasPP.MouseLeftButtonDown
        Dim clickRect As Rect
        Dim clickGeo As RectangleGeometry
        If CanvasFMD.Visibility = Windows.Visibility.Visible And DrawingElement = True Then
            ' A 6x6 square centred on the cursor is the hit area, so a click counts when it lands
            ' within 3 pixels of an element outline.
            clickRect = New Rect(Mouse.GetPosition(CanvasPP).X - 3, Mouse.GetPosition(CanvasPP).Y - 3, 6, 6)
            clickGeo = New RectangleGeometry(clickRect)
            For Each UIElem As UIElement In CanvasPP.Children
                If UIElem.GetType.Name = "Image" Then
                    ' Only images whose Tag starts with "SHE" are treated as drawn elements; every
                    ' other canvas child is skipped.
                    If DirectCast(UIElem, Image).Tag.ToString.StartsWith("SHE") Then
                        Dim img As Image = DirectCast(UIElem, Image)
                        Dim path As PathGeometry = CType(CType(CType(img.Source, DrawingImage).Drawing, GeometryDrawing).Geometry, PathGeometry)
                        Dim temp As String
                        ' FillContainsWithDetail gives Intersects only when the click square
                        ' overlaps the element path without either one fully containing the other.
                        If clickGeo.FillContainsWithDetail(path) = IntersectionDetail.Intersects Then
                            ' Mid takes characters 5 to 8 of the element tag, so a tag whose
                            ' characters 5 to 8 are "0007" becomes "SH_0007", the tag of the
                            ' parent shape.
                            temp = "SH_" & Mid(DirectCast(UIElem, Image).Tag, 5, 4)
                            ' Only elements of the shape currently being built are measured; the
                            ' first hit on another shape ends the search and nothing is shown.
                            If temp <> BuildingShape.Tag Then
                                Exit For
                            End If
                            Dim shapeElement As ShapeElement = BuildingShape.ShapeElements.Find(Function(item)
                                                                                                    Return item.Tag = DirectCast(UIElem, Image).Tag
                                                                                                End Function)
                            ' Shows the absolute X and Y distance between the element's first two
                            ' nodes; nodes (10,5) and (4,9) give 6 and 4, formatted with
                            ' VSettings.FormatString.
                            lblInfoX.Content = Format(Math.Abs(shapeElement.Nodes(0).X - shapeElement.Nodes(1).X), VSettings.FormatString)
                            lblInfoY.Content = Format(Math.Abs(shapeElement.Nodes(0).Y - shapeElement.Nodes(1).Y), VSettings.FormatString)
                            lblInfoY.Visibility = Windows.Visibility.Visible
                            lblInfoX.Visibility = Windows.Visibility.Visible
                            Exit Sub
                        End If
                    End If
                End If
            Next
        ElseIf e.ClickCount > 1 Then 'doppio click
            ' Only an active polyline reacts to a double click; in any other mode it does nothing
            ' here.
            If DrawingElement = True And SelectedMode = Modalità.POL Then
                ' The undo snapshot is taken before the node list is turned into a stored element.
                AddUndo(False)
                ' The last collected node is snapped to the shape's first node, then to the end
                ' nodes of other shapes, so a polyline finished near its start or near another
                ' shape joins it exactly.
                lstNodes(lstNodes.Count - 1) = SnapToOtherShapeExtremeNode(SnapToFirstNode((lstNodes(lstNodes.Count - 1))))
                ' lstNodes holds canvas positions from GetPosition; they are converted with
                ' ListTorealCoord before being stored, the inverse of the ToVideoCoord call used
                ' when continuing a shape.
                lstNodes = ListTorealCoord(lstNodes)
                BuildingShapeElement = New ShapeElement(ProgShapeElement(BuildingShape, Modalità.POL), BuildingShape.Tag, Modalità.POL, lstNodes.Count, lstNodes)
                BuildingShapeElement.ParentShapeTag = BuildingShape.Tag
                ' The shape receives the result of clone, and BuildingShapeElement is replaced by
                ' a fresh instance a few lines later.
                BuildingShape.ShapeElements.Add(BuildingShapeElement.clone)
                ' The preview element is removed before the finished shape is drawn so the two do
                ' not overlap on screen.
                RemoveTempShapeElement()
                DrawShape(BuildingShape)
                ' Clearing DrawingElement and lstNodes returns the next click to the
                ' start-of-element branch.
                DrawingElement = False
                lstNodes.Clear()
                BuildingShapeElement = New ShapeElement
                BuildTreeView()
                ChiusuraForzataBuildingShape()
                Dim lastShape As Shape = Prj.Shapes(Prj.Shapes.Count - 1)
                dopGuide.Content = Lingua.MLingua(1, "* Click to set first point")
                e.Handled = True
            End If
        Else
            ' Not drawing yet: this click starts an element, or selects something in the view and
            ' edit modes.
            If DrawingElement = False Then
                ' lastclick is kept so a later click at the very same position is ignored.
                lastclick = e.GetPosition(CanvasPP)
                Select Case SelectedMode
                    Case Modalità.POL, Modalità.SEG, Modalità.AR3, Modalità.AR2
                        Select Case SelectedMode
                            Case Modalità.SEG
                                dopGuide.Content = Lingua.MLingua(2, "* Click to set last point")
                            Case Modalità.AR2
                                dopGuide.Content = Lingua.MLingua(3, "* Click to set last point, press SHIFT to CCW Arc")
                            Case Modalità.POL
                                dopGuide.Content = Lingua.MLingua(4, "* Click to set next point, DoubleClick to terminate polyline, ESC to abort")
                            Case Modalità.AR3
                                dopGuide.Content = Lingua.MLingua(5, "* Click to set second point")
                        End Select
                        ' Starting a new element drops any current selection before the node list
                        ' is reset.
                        DeselectAll()
                        Dim Start As Point = New Point(e.GetPosition(CanvasPP).X, e.GetPosition(CanvasPP).Y)
                        ' If the click lands on the last node of another shape, drawing continues
                        ' on that shape; the shape being built is closed out first through
                        ' ChiusuraForzataBuildingShape.
                        Dim OtherShape As Shape = SnapToOtherShapeLastNode(Start)
                        If OtherShape IsNot Nothing Then
                            ChiusuraForzataBuildingShape()
                            BuildingShape = OtherShape
                        End If
                        ' A new shape is started when there is no shape, it has no elements, or
                        ' the click does not snap to its last node; otherwise the new element
                        ' continues from where the shape ends.
                        If BuildingShape Is Nothing OrElse BuildingShape.ShapeElements.Count = 0 OrElse SnapToLastNode(Start) = False Then
                            ChiusuraForzataBuildingShape()
                            BuildingShape = New Shape(ProgShape)
                            ' A fresh start point is snapped to other shapes' end nodes first and
                            ' to the grid second, so the grid snap wins when both apply.
                            LastPoint = SnapToOtherShapeExtremeNode(e.GetPosition(CanvasPP))
                            LastPoint = SnapToGridPoint(LastPoint)
                        Else
                            ' Node is used as a count here, so Node - 1 indexes the last node of
                            ' the last element; it is turned back into canvas coordinates so it
                            ' matches the other entries of lstNodes.
                            LastPoint = ToVideoCoord(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Node - 1))
                        End If
                        lstNodes = New List(Of Point)
                        lstNodes.Add(LastPoint)
                        If SelectedMode = Modalità.AR3 Then
                            ' For a three-point arc the first point gets a marker, since no
                            ' preview appears until the second point is set.
                            MarkerEllipse(LastPoint)
                        End If
                        DrawingElement = True
                        ' Stopping ScrollView scrolling and cancelling its drag keeps the view
                        ' still while the element is drawn with the mouse.
                        ScrollView.StopScroll = True
                        ScrollView.ExternalCancelDrug()
                    ' View mode selects a whole shape: the first element image hit by the click
                    ' square decides which shape is adorned.
                    Case Modalità.POL_VIEW
                        ShowInfoPanel("P")
                        DrawingElement = False
                        Dim trovato As Boolean = False
                        Dim rect As New Rect(Mouse.GetPosition(CanvasPP).X - 3, Mouse.GetPosition(CanvasPP).Y - 3, 6, 6)
                        Dim geo As New RectangleGeometry(rect)
                        Dim shp As Shape
                        For Each UIElem As UIElement In CanvasPP.Children
                            If UIElem.GetType.Name = "Image" Then
                                If DirectCast(UIElem, Image).Tag.ToString.StartsWith("SHE") Then
                                    Dim img As Image = DirectCast(UIElem, Image)
                                    Dim path As PathGeometry = CType(CType(CType(img.Source, DrawingImage).Drawing, GeometryDrawing).Geometry, PathGeometry)
                                    If geo.FillContainsWithDetail(path) = IntersectionDetail.Intersects Then
                                        trovato = True
                                        Dim UIStr As String = "SH_" & Mid(DirectCast(UIElem, Image).Tag, 5, 4)
                                        ' The parent shape is looked up in Prj by the "SH_" tag
                                        ' built from the element image tag.
                                        shp = Prj.Shapes.Find(Function(item)
                                                                  Return item.Tag = UIStr
                                                              End Function)
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        ' A miss clears the selection, so clicking empty canvas deselects.
                        If trovato = True Then
                            DeselectAll()
                            AdornShape(shp)
                            SelectedShape = shp
                            SelectTreeViewItem("SH_" & SelectedShape.Tag)
                        Else
                            DeselectAll()
                        End If
                    ' Edit mode selects a single element: its parent shape is found first, then
                    ' the element inside it with the same tag as the image.
                    Case Modalità.POL_EDIT
                        ShowInfoPanel("P")
                        DrawingElement = False
                        Dim rect As New Rect(Mouse.GetPosition(CanvasPP).X - 3, Mouse.GetPosition(CanvasPP).Y - 3, 6, 6)
                        Dim geo As New RectangleGeometry(rect)
                        Dim shp As Shape
                        Dim trovato As Boolean = False

                        For Each UIElem As UIElement In CanvasPP.Children
                            If UIElem.GetType.Name = "Image" Then
                                If DirectCast(UIElem, Image).Tag.ToString.StartsWith("SHE") Then
                                    Dim img As Image = DirectCast(UIElem, Image)
                                    Dim path As PathGeometry = CType(CType(CType(img.Source, DrawingImage).Drawing, GeometryDrawing).Geometry, PathGeometry)
                                    If geo.FillContainsWithDetail(path) = IntersectionDetail.Intersects Then
                                        trovato = True
                                        Dim UIStr As String = "SH_" & Mid(DirectCast(UIElem, Image).Tag, 5, 4)
                                        shp = Prj.Shapes.Find(Function(item)
                                                                  Return item.Tag = UIStr
                                                              End Function)
                                        SelectedShapeElement = shp.ShapeElements.Find(Function(item)
                                                                                          Return item.Tag = DirectCast(UIElem, Image).Tag
                                                                                      End Function)
                                        ' cmdSwap is enabled only once an element has been found.
                                        cmdSwap.IsEnabled = True
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        If trovato = True Then
                            ' The info panel switches to the fields for the element type, such as
                            ' the segment or arc width and height fields used below.
                            ShowInfoPanelModalita(SelectedShapeElement.Type)
                            ' Node adorners are removed from every canvas child before the chosen
                            ' element is adorned, so only one element shows its nodes.
                            For Each UIElement As UIElement In CanvasPP.Children
                                RimuoviNodeAdorner(UIElement)
                            Next
                            AdornShape(shp, SelectedShapeElement)
                            SelectedShape = shp
                            SelectTreeViewItem("SHE_" & SelectedShapeElement.Tag)
                        Else
                            DeselectAll()
                        End If
                    ' Free mode starts a new shape on each click, snapping only to the grid, and
                    ' enables every Button in CanvasFMD except cmdStartP.
                    Case Modalità.FREE
                        BuildingShape = New Shape(ProgShape)
                        LastPoint = SnapToGridPoint(e.GetPosition(CanvasPP))
                        lstNodes = New List(Of Point)
                        lstNodes.Add(LastPoint)
                        DrawingElement = True
                        ScrollView.StopScroll = True
                        ScrollView.ExternalCancelDrug()
                        cmdStartP.Effect = Nothing
                        MarkerEllipse(LastPoint)
                        CanvasPP.Cursor = Cursors.Arrow
                        For Each UIElement As UIElement In CanvasFMD.Children
                            If UIElement.GetType.Name = "Button" Then
                                UIElement.IsEnabled = True
                            End If
                        Next
                        cmdStartP.IsEnabled = False
                        dopGuide.Content = ""
                    ' Any other mode leaves the canvas idle on click.
                    Case Else
                        DrawingElement = False
                End Select
            ElseIf lastclick.X <> e.GetPosition(CanvasPP).X Or lastclick.Y <> e.GetPosition(CanvasPP).Y Then 'se clicco due volte sullo stesso punto non fare  nulla
                ' Every accepted click updates lastclick, so only repeats at the exact same pixel
                ' are dropped.
                lastclick = e.GetPosition(CanvasPP)
                Dim MousePosition As Point
                ' The second point of a three-point arc and every polyline point snap to the grid
                ' only. Other points snap to the grid first, then to nodes, so the node snap is
                ' applied last.
                If (SelectedMode = Modalità.AR3 And lstNodes.Count = 1) Or SelectedMode = Modalità.POL Then
                    MousePosition = SnapToGridPoint(e.GetPosition(CanvasPP))
                Else
                    MousePosition = SnapToGridPoint(e.GetPosition(CanvasPP))
                    MousePosition = SnapToOtherShapeExtremeNode(SnapToFirstNode(MousePosition))
                End If
                Select Case SelectedMode
                    Case Modalità.AR2
                        ' Only the left Shift key is tested; with it held the element is built
                        ' with ArcDirection.clockwise, otherwise with the default direction of
                        ' BuildShapeElement.
                        If Keyboard.IsKeyDown(Key.LeftShift) = True Then
                            BuildShapeElement(MousePosition, ArcDirection.clockwise)
                        Else
                            BuildShapeElement(MousePosition)
                        End If
                    Case Else
                        BuildShapeElement(MousePosition)
                End Select
                ' The tree view is rebuilt after each added point so it lists the element just
                ' created.
                BuildTreeView()
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub CanvasPP_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles CanvasPP.MouseLeftButtonUp
        ' Focus goes back to the canvas on button release so later key presses go to it rather
        ' than to the last clicked control.
        CanvasPP.Focus()
    End Sub

    ''' <summary>
    ''' Draws the preview of the element in progress from the collected nodes plus the snapped
    ''' cursor, replaced on every move through DrawTempShapeElement(True).
    ''' </summary>
    Private Sub CanvasPP_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles CanvasPP.MouseMove
        Dim MousePosition As Point
        Dim lstPoint As List(Of Point)
        ' No preview is drawn while CanvasFMD is shown.
        If CanvasFMD.Visibility = Windows.Visibility.Visible Then
            Exit Sub
        End If
        If DrawingElement = True Then
            ' The preview snaps in the same order as the click handler: grid first, then
            ' nodes.
            MousePosition = SnapToGridPoint(e.GetPosition(CanvasPP))
            MousePosition = SnapToOtherShapeExtremeNode(SnapToFirstNode(MousePosition))
            Select Case SelectedMode
                Case Modalità.AR2
                    ' The preview list is a new list, so adding the cursor point never changes
                    ' lstNodes itself.
                    lstPoint = New List(Of Point)
                    lstPoint.InsertRange(0, lstNodes)
                    lstPoint.Add(MousePosition)
                    lstPoint = ListTorealCoord(lstPoint)
                    ' Shift chooses the same clockwise direction as the click handler; without it
                    ' the preview is counterclockwise.
                    If Keyboard.IsKeyDown(Key.LeftShift) = True Then
                        tempShapeElement = New ShapeElement("TEMPSHEL", BuildingShape.Tag, SelectedMode, ArcDirection.clockwise, lstPoint.Count, lstPoint)
                    Else
                        tempShapeElement = New ShapeElement("TEMPSHEL", BuildingShape.Tag, SelectedMode, ArcDirection.CounterClockwise, lstPoint.Count, lstPoint)
                    End If

                    DrawTempShapeElement(True)
                Case Modalità.AR3
                    lstPoint = New List(Of Point)
                    lstPoint.InsertRange(0, lstNodes)
                    lstPoint.Add(MousePosition)
                    ' A three-point arc is previewed only once the second point exists, so the
                    ' list holds exactly three points.
                    If lstPoint.Count = 3 Then
                        ' Three points on one straight line define no circle, so the preview is
                        ' left as it was.
                        If PuntiSuStessaRetta(lstPoint(0), lstPoint(1), lstPoint(2)) = True Then
                            Exit Sub
                        End If
                        lstPoint = ListTorealCoord(lstPoint)
                        tempShapeElement = New ShapeElement("TEMPSHEL", BuildingShape.Tag, Modalità.AR3, 3, lstPoint)
                        DrawTempShapeElement(True)
                    End If
                ' Segments and polylines share one preview: the element passes through every
                ' collected node and ends at the cursor.
                Case Modalità.SEG, Modalità.POL
                    lstPoint = New List(Of Point)
                    lstPoint.InsertRange(0, lstNodes)
                    lstPoint.Add(MousePosition)
                    lstPoint = ListTorealCoord(lstPoint)
                    tempShapeElement = New ShapeElement("TEMPSHEL", BuildingShape.Tag, SelectedMode, lstPoint.Count, lstPoint)
                    DrawTempShapeElement(True)
            End Select
        End If
    End Sub

    Private Sub cmdPoly_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPoly.Click
        ' A half-drawn element of the old mode is cancelled before switching, so its nodes do not
        ' carry into the new mode.
        If DrawingElement = True Then
            CancelDrawing()
        End If
        DeselectAll()
        ' The mode, its label, the guide text and the button highlight are set together so they
        ' stay in step.
        SelectedMode = Modalità.POL
        lblMode.Content = "POL"
        dopGuide.Content = Lingua.MLingua(1, "* Click to set first point")
        SelectedModeButtonEffect(SelectedMode)
        CanvasPP.Cursor = Cursors.Cross
    End Sub

    Private Sub mnuItemNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemNew.Click
        Dim ris As MsgBoxResult
        ' Unsaved changes prompt first; Cancel leaves the current project untouched.
        If PrjChanged = True Then
            ris = MsgBox(Lingua.MLingua(6, "* Save current change?"), MsgBoxStyle.YesNoCancel)
            If ris = MsgBoxResult.Cancel Then
                Exit Sub
            ElseIf ris = MsgBoxResult.Yes Then
                ' The Boolean passed is True when the project has no path yet or its path is the
                ' AutoSaved.ptp file in the application directory.
                SalvaProgetto(CurrentProjectPath = "" Or CurrentProjectPath = My.Application.Info.DirectoryPath & "\AutoSaved.ptp")
            End If
        End If
        CanvasPP.Children.Clear()
        BackImage = Nothing
        BuildingShape = Nothing
        ' After one New both values are Nothing, so on a second New the first Clear throws and is
        ' swallowed; lstNodes is then cleared only by the later state reset.
        Try
            BuildingShapeElement.Clear()
            lstNodes.Clear()
        Catch ex As Exception

        End Try

        BuildingShapeElement = Nothing

        DrawingElement = False
        Prj = New Project
        BuildTreeView()
        ' The page size dialog is opened for the new project before the grid is drawn.
        cmdPageSize_Click(Me, Nothing)
        DrawGrid()

        CurrentProjectPath = ""
        PrjChanged = False
        ' File.Delete raises no error when the autosave file is absent.
        File.Delete(My.Application.Info.DirectoryPath & "\AutoSaved.ptp")
        cmdOcchio.IsEnabled = False
    End Sub

    Private Sub cmdSegment_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSegment.Click
        If DrawingElement = True Then
            CancelDrawing()
        End If
        DeselectAll()
        SelectedMode = Modalità.SEG
        lblMode.Content = "SEG"
        dopGuide.Content = Lingua.MLingua(1, "* Click to set first point")
        SelectedModeButtonEffect(SelectedMode)
    End Sub

    Private Sub cmd2Point_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmd2Point.Click
        If DrawingElement = True Then
            CancelDrawing()
        End If
        DeselectAll()
        SelectedMode = Modalità.AR2
        lblMode.Content = "2PA"
        dopGuide.Content = Lingua.MLingua(9, "* Click to set first point, press SHIFT to CCW Arc")
        SelectedModeButtonEffect(SelectedMode)
        CanvasPP.Cursor = Cursors.Cross
    End Sub

    Private Sub cmd3Point_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmd3Point.Click
        If DrawingElement = True Then
            CancelDrawing()
        End If
        DeselectAll()
        SelectedMode = Modalità.AR3
        lblMode.Content = "3PA"
        dopGuide.Content = Lingua.MLingua(1, "* Click to set first point")
        SelectedModeButtonEffect(SelectedMode)
        CanvasPP.Cursor = Cursors.Cross
        CanvasPP.Cursor = Cursors.Cross
    End Sub

    Private Sub chkSnap_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkSnap.Click
        ' SnapToGrid is read by SnapToGridPoint in the click and move handlers.
        SnapToGrid = chkSnap.IsChecked
    End Sub

    Private Sub chkGrid_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkGrid.Click
        ShowGrid = chkGrid.IsChecked
        DrawGrid()
    End Sub

    ''' <summary>
    ''' A non-numeric grid step is ignored; a numeric one rebuilds the grid with its pixel step
    ''' taken from the X of ToVideoCoord applied to (GridStep, GridStep).
    ''' </summary>
    Private Sub updGridStep_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updGridStep.ButtonClick
        If IsNumeric(updGridStep.Text) Then
            GridStep = updGridStep.Text
            Griglia = New Grid(ToVideoCoord(New Point(GridStep, GridStep)).X, New Size(CanvasPP.Width, CanvasPP.Height))
            DrawGrid()
        End If
    End Sub

    Private Sub updGridStep_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updGridStep.KeyDown
        ' Return or Tab applies the typed grid step the same way as the spinner button.
        If e.Key = Key.Return Or e.Key = Key.Tab Then
            If IsNumeric(updGridStep.Text) Then
                GridStep = updGridStep.Text
                Griglia = New Grid(ToVideoCoord(New Point(GridStep, GridStep)).X, New Size(CanvasPP.Width, CanvasPP.Height))
                DrawGrid()
            End If
        End If
    End Sub

    Private Sub cmdPageSize_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPageSize.Click
        ' The dialog's Width and Height carry the current page size in and the chosen size out.
        Dim frmPS As New frmPageSize
        frmPS.Width = PageSize.Width
        frmPS.Height = PageSize.Height
        frmPS.ShowDialog()
        ' Only a size with both sides above zero is applied; the canvas size is recalculated
        ' before the project and the shape in progress are redrawn.
        If frmPS.Width > 0 And frmPS.Height > 0 Then
            PageSize = New Size(frmPS.Width, frmPS.Height)
            CalcolaCanvasSize()
            DrawProject()
            DrawShape(BuildingShape)
        End If
    End Sub

    ''' <summary>
    ''' Both segment fields share this handler; the end node is set to the start node plus (W, H),
    ''' so start (10,20) with W 5 and H -3 gives end (15,17).
    ''' </summary>
    Private Sub updSegW_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updSegW.ButtonClick, updSegH.ButtonClick
        If IsNumeric(updSegW.Text) And IsNumeric(updSegH.Text) Then
            ' Both values zero would give a zero-length segment, so that input is rejected; at
            ' least one must be non-zero.
            If CDbl(updSegW.Text) <> 0 Or CDbl(updSegH.Text) <> 0 Then
                ' The undo snapshot is taken before any node changes.
                AddUndo()
                Dim tempP As Point
                tempP = New Point(SelectedShapeElement.Nodes(0).X + CDbl(updSegW.Text), SelectedShapeElement.Nodes(0).Y + CDbl(updSegH.Text))
                ' When the segment is not the last one, the start of the element after it is moved
                ' too, keeping the chain joined; the For only finds a match before the last index,
                ' so indexE + 1 stays in range.
                If SelectedShape.ShapeElements(SelectedShape.ShapeElements.Count - 1) IsNot SelectedShapeElement Then
                    For indexE = 0 To SelectedShape.ShapeElements.Count - 1
                        If SelectedShape.ShapeElements(indexE) Is SelectedShapeElement Then
                            SelectedShape.ShapeElements(indexE + 1).Nodes(0) = tempP
                        End If
                    Next
                Else
                    ' For the last segment of a closed shape, the first element's start is moved
                    ' instead, keeping the shape closed.
                    If SelectedShape.IsClosed = True Then
                        SelectedShape.ShapeElements(0).Nodes(0) = tempP
                    End If
                End If
                SelectedShapeElement.Nodes(1) = tempP
                ' The shape is redrawn and its adorner rebuilt so the handles follow the moved
                ' node.
                DrawShape(SelectedShape)
                AdornShape(SelectedShape, SelectedShapeElement)
            End If
        End If
    End Sub

    Private Sub updSegW_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updSegW.KeyDown, updSegH.KeyDown
        ' Return or Tab applies the typed width and height with the same steps as the spinner
        ' button.
        If e.Key = Key.Return Or e.Key = Key.Tab Then
            If IsNumeric(updSegW.Text) And IsNumeric(updSegH.Text) Then
                If CDbl(updSegW.Text) <> 0 Or CDbl(updSegH.Text) <> 0 Then
                    AddUndo()
                    Dim tempP As Point
                    tempP = New Point(SelectedShapeElement.Nodes(0).X + CDbl(updSegW.Text), SelectedShapeElement.Nodes(0).Y + CDbl(updSegH.Text))
                    If SelectedShape.ShapeElements(SelectedShape.ShapeElements.Count - 1) IsNot SelectedShapeElement Then
                        For indexE = 0 To SelectedShape.ShapeElements.Count - 1
                            If SelectedShape.ShapeElements(indexE) Is SelectedShapeElement Then
                                SelectedShape.ShapeElements(indexE + 1).Nodes(0) = tempP
                            End If
                        Next
                    Else
                        If SelectedShape.IsClosed = True Then
                            SelectedShape.ShapeElements(0).Nodes(0) = tempP
                        End If
                    End If
                    SelectedShapeElement.Nodes(1) = tempP
                    DrawShape(SelectedShape)
                    AdornShape(SelectedShape, SelectedShapeElement)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same update as the segment fields, applied to the end node of the selected two-point arc
    ''' from upd2PArcW and upd2PArcH, with the next element's start or the closing first node kept
    ''' joined.
    ''' </summary>
    Private Sub upd2PArcW_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles upd2PArcW.ButtonClick, upd2PArcH.ButtonClick
        If IsNumeric(upd2PArcW.Text) And IsNumeric(upd2PArcH.Text) Then
            If CDbl(upd2PArcW.Text) <> 0 Or CDbl(upd2PArcH.Text) <> 0 Then
                AddUndo()
                Dim tempP As Point
                tempP = New Point(SelectedShapeElement.Nodes(0).X + CDbl(upd2PArcW.Text), SelectedShapeElement.Nodes(0).Y + CDbl(upd2PArcH.Text))
                ' A non-last arc moves the start of the next element; the last arc of a closed
                ' shape moves the first element's start.
                If SelectedShape.ShapeElements(SelectedShape.ShapeElements.Count - 1) IsNot SelectedShapeElement Then
                    For indexE = 0 To SelectedShape.ShapeElements.Count - 1
                        If SelectedShape.ShapeElements(indexE) Is SelectedShapeElement Then
                            SelectedShape.ShapeElements(indexE + 1).Nodes(0) = tempP
                        End If
                    Next
                Else
                    If SelectedShape.IsClosed = True Then
                        SelectedShape.ShapeElements(0).Nodes(0) = tempP
                    End If
                End If
                SelectedShapeElement.Nodes(1) = tempP
                DrawShape(SelectedShape)
                AdornShape(SelectedShape, SelectedShapeElement)
            End If
        End If
    End Sub

    Private Sub upd2PArcW_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles upd2PArcW.KeyDown, upd2PArcH.KeyDown
        ' Return or Tab applies the typed arc width and height with the same steps as the spinner
        ' button.
        If e.Key = Key.Return Or e.Key = Key.Tab Then
            If IsNumeric(upd2PArcW.Text) And IsNumeric(upd2PArcH.Text) Then
                If CDbl(upd2PArcW.Text) <> 0 Or CDbl(upd2PArcH.Text) <> 0 Then
                    AddUndo()
                    Dim tempP As Point
                    tempP = New Point(SelectedShapeElement.Nodes(0).X + CDbl(upd2PArcW.Text), SelectedShapeElement.Nodes(0).Y + CDbl(upd2PArcH.Text))
                    If SelectedShape.ShapeElements(SelectedShape.ShapeElements.Count - 1) IsNot SelectedShapeElement Then
                        For indexE = 0 To SelectedShape.ShapeElements.Count - 1
                            If SelectedShape.ShapeElements(indexE) Is SelectedShapeElement Then
                                SelectedShape.ShapeElements(indexE + 1).Nodes(0) = tempP
                            End If
                        Next
                    Else
                        If SelectedShape.IsClosed = True Then
                            SelectedShape.ShapeElements(0).Nodes(0) = tempP
                        End If
                    End If
                    SelectedShapeElement.Nodes(1) = tempP
                    DrawShape(SelectedShape)
                    AdornShape(SelectedShape, SelectedShapeElement)
                End If
            End If
        End If
    End Sub
End Class
