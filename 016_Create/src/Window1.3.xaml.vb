' Adds editing commands to the main window's canvas of pass elements. These are offset outlines
' built with the Clipper library around selected elements, auto-Enter for numeric text boxes,
' ruler marks, stepping through canvas images, and a cut-index mode that orders elements. Outlines
' are turned into scaled integer paths, merged and offset, then turned back into a new PassElement
' that is drawn on CanvasPP and added to MyPassP.PassElements. Cut-index mode starts in
' mnuSetCutIndex_Click, which locks the rest of the UI and fills lstCutIndex. It ends in
' cmdOKCutIdx_Click, which writes the list order into each element's CutIndex.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports VStudioClass
Imports ClipperLib


Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' While True, lstCutIndex_SelectionChanged does nothing. It is set around the programmatic
    ''' changes to lstCutIndex, because clearing or unselecting would otherwise fire the handler
    ''' with no selected item to parse.
    ''' </summary>
    Private BloccaEventoSelChange As Boolean

    ''' <summary>
    ''' Shows the outline dialog for the selected elements and offsets their geometry by the chosen
    ''' distance. Mode 0 makes one new element per selected element. Any other mode merges all
    ''' selected figures and makes a single new element. Coordinates are multiplied by 10000 into
    ''' Clipper integer points and divided by 10000 on the way back, so precision is 1/10000 of a
    ''' unit.
    ''' </summary>
    Private Sub cmdOutline_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOutline.Click
        Dim myJoinType As JoinType
        Dim myEndType As EndType
        Dim myOutline As New frmOutLine
        myOutline.SelectedPel = SelectedPassElements
        myOutline.ShowDialog()
        ' Any distance other than -10000 goes ahead. With -10000 nothing is changed and no undo
        ' step is recorded.
        If myOutline.Distanza <> -10000 Then
            addStepToUndoRedoList(True)
            ' Stile 2, 1 and 0 map to round, square and miter joins. Any other value leaves
            ' myJoinType at its default.
            Select Case myOutline.Stile
                Case 2
                    myJoinType = JoinType.jtRound
                Case 1
                    myJoinType = JoinType.jtSquare
                Case 0
                    myJoinType = JoinType.jtMiter
            End Select

            If myOutline.Mode = 0 Then

                'salvo il conteggio dei children
                Dim lastNbChildren As Integer = CanvasPP.Children.Count
                For Each myPassE As PassElement In SelectedPassElements
                    'outline unificati e su subj nn chiusi
                    '--------------------------------------------------------------------------------------------------------

                    'creo una lista di path
                    Dim subj As New List(Of List(Of IntPoint))
                    'se le pointColl.count >0 aggiungo a subj
                    myPassE.UpdateTemplateGeometry()
                    ' The geometry and bounds are refreshed first so that the last aperture's
                    ' geometry read next matches the element's current position.
                    myPassE.UpdatePositionAndBounds()
                    Dim mygraphicPath As PathGeometry
                    'ritorno alle figure della entity principale (in quanto i figli con soli linesegment nn hanno una circonf bene formata)
                    mygraphicPath = myPassE.Apertures(myPassE.Apertures.Count - 1).GeoDraw.Geometry
                    Dim pointColl As New List(Of IntPoint)
                    myEndType = EndType.etOpenRound
                    ' Each figure becomes one integer path: its start point, then the end point of
                    ' every segment, read as a LineSegment. A point at (12.5, 3.25) becomes
                    ' (125000, 32500).
                    For I As Integer = 0 To mygraphicPath.Figures.Count - 1
                        'pulisco la collection e riempio
                        'nuova figura
                        pointColl.Add(New IntPoint(mygraphicPath.Figures(I).StartPoint.X * 10000, mygraphicPath.Figures(I).StartPoint.Y * 10000))
                        For Each myLine As LineSegment In mygraphicPath.Figures(I).Segments
                            pointColl.Add(New IntPoint(myLine.Point.X * 10000, myLine.Point.Y * 10000))
                        Next
                        'aggiungo la figura
                        subj.Add(pointColl)
                        'resetto la figura
                        pointColl = New List(Of IntPoint)
                        ' pointColl has just been replaced by a new list, so the one already added
                        ' to subj is not affected.
                        pointColl.Clear()


                        ' When a figure's last segment ends within 0.1 mm of its start point, as
                        ' measured through ConvertUM, the whole element is offset as closed
                        ' polygons. One closing figure is enough to switch the element.
                        If Distanza(mygraphicPath.Figures(I).StartPoint, CType(mygraphicPath.Figures(I).Segments(mygraphicPath.Figures(I).Segments.Count - 1), LineSegment).Point) < ConvertUM("mm", 0.1) Then
                            myEndType = EndType.etClosedPolygon
                        End If
                    Next
                    'determino le path che devono essere unificate

                    If myEndType = EndType.etOpenRound Then
                        Dim cl As New Clipper
                        ' In this branch subj itself is not replaced, so the offset below works on
                        ' the raw open figures.
                        Dim subjs As List(Of List(Of IntPoint)) = Clipper.SimplifyPolygons(subj)
                        cl.Execute(ClipType.ctUnion, subjs, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
                    Else
                        Dim cl As New Clipper
                        ' Closed case: the figures are added as closed subjects. subj is cleared
                        ' and then receives the union under the nonzero fill rule, so overlapping
                        ' figures merge into single outlines before offsetting.
                        cl.AddPaths(subj, PolyType.ptSubject, True)
                        subj.Clear()
                        cl.Execute(ClipType.ctUnion, subj, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
                    End If

                    Dim solutionPaths As New List(Of List(Of IntPoint))
                    ' The first argument is the miter limit. The second is the arc tolerance in
                    ' scaled integer units, so it depends on VSettings.ConvertFactor.
                    Dim co As New ClipperOffset(100, 300 / VSettings.ConvertFactor)
                    co.AddPaths(subj, myJoinType, myEndType)
                    ' The distance is scaled like the coordinates. A distance of 2.5 becomes a
                    ' delta of 25000. For closed polygons a positive delta grows the outline and a
                    ' negative one shrinks it.
                    co.Execute(solutionPaths, myOutline.Distanza * 10000)
                    Dim pointCollection As New List(Of System.Windows.Point)
                    Dim pathGeoC As New List(Of PathGeometry)
                    Dim CodeLayer As New List(Of Short)
                    ' Layer, cut type and tool code all come from the dialog. Every new element
                    ' gets exactly one of each.
                    CodeLayer.Add(myOutline.Layer)
                    Dim cutTypes As New List(Of EnumClass.TypeOfCut) From {myOutline.TypeOfCut}
                    Dim ToolCode As New List(Of String) From {myOutline.ToolCode}

                    Dim mygraphicPath2 As New PathGeometry
                    ' Every solution path becomes one figure of a single PathGeometry, so an
                    ' offset that splits into several pieces still yields one element.
                    For I = 0 To solutionPaths.Count - 1
                        'creo le figure del path geometry

                        pointCollection.Clear()
                        For Each myPoint As IntPoint In solutionPaths(I)
                            ' Dividing by 10000 undoes the scaling. An IntPoint of (125000, 32500)
                            ' returns to (12.5, 3.25).
                            pointCollection.Add(New System.Windows.Point(myPoint.X / 10000, myPoint.Y / 10000))
                        Next
                        Dim myFig As New PathFigure
                        ' System.Windows.Point is a structure, so the values are copied into
                        ' StartPoint and the segments. Clearing pointCollection on the next pass
                        ' leaves this figure intact.
                        myFig.StartPoint = pointCollection(0)
                        For Z As Integer = 1 To pointCollection.Count - 1
                            myFig.Segments.Add(New LineSegment(pointCollection(Z), True))
                        Next
                        'chiudo il loop
                        myFig.Segments.Add(New LineSegment(pointCollection(0), True))

                        'aggiungo le figure a PathGeometry
                        mygraphicPath2.Figures.Add(myFig)
                    Next
                    pathGeoC.Clear()
                    pathGeoC.Add(mygraphicPath2)
                    ' The new element is built from the offset geometry, drawn on the canvas with
                    ' the material size from updMatW and updMatH, and added to the pass's element
                    ' list.
                    Dim MyVect As New _0_WPFLibrary.V000(pathGeoC)
                    Dim myElement As New PassElement(MyVect, CodeLayer, cutTypes, ToolCode)
                    myElement.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(myElement)
                Next
                ' After every selected element is processed, the selection moves from the sources
                ' to the outlines that were just drawn.
                DeselectAll()
                For I As Integer = lastNbChildren To CanvasPP.Children.Count - 1
                    SelectUIElement(CanvasPP.Children(I), False)
                Next

                ' The z-order, the interface state and the canvas size are refreshed once at the
                ' end, not once per element.
                SetZindex()
                AggiornaInterfaccia()
                AutoSize(False)


            Else
                'outline unificati chiusi
                '--------------------------------------------------------------------------------------------------------
                Dim subj As New List(Of List(Of IntPoint))
                'se le pointColl.count >0 aggiungo a subj
                For Each myPassE As PassElement In SelectedPassElements
                    myPassE.UpdateTemplateGeometry()
                    myPassE.UpdatePositionAndBounds()
                    Dim mygraphicPath As PathGeometry = myPassE.Apertures(myPassE.Apertures.Count - 1).GeoDraw.Geometry
                    Dim pointColl As New List(Of IntPoint)
                    For I As Integer = 0 To mygraphicPath.Figures.Count - 1
                        'pulisco la collection e riempio
                        pointColl.Add(New IntPoint(mygraphicPath.Figures(I).StartPoint.X * 10000, mygraphicPath.Figures(I).StartPoint.Y * 10000))
                        For Each myLine As LineSegment In mygraphicPath.Figures(I).Segments
                            pointColl.Add(New IntPoint(myLine.Point.X * 10000, myLine.Point.Y * 10000))
                        Next
                        'aggiungo la figura
                        subj.Add(pointColl)
                        'resetto la figura
                        pointColl = New List(Of IntPoint)
                        pointColl.Clear()
                    Next
                Next

                ' The union here always treats the figures as closed, whether or not their ends
                ' meet.
                Dim cl As New Clipper
                cl.AddPaths(subj, PolyType.ptSubject, True)
                subj.Clear()
                cl.Execute(ClipType.ctUnion, subj, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
                Dim solutionPaths As New List(Of List(Of IntPoint))
                ' This branch uses a miter limit of 10 instead of 100 and always offsets as closed
                ' polygons.
                Dim co As New ClipperOffset(10, 300 / VSettings.ConvertFactor)
                co.AddPaths(subj, myJoinType, EndType.etClosedPolygon)
                co.Execute(solutionPaths, myOutline.Distanza * 10000)
                ' Selection is cleared before drawing. Only the single new element, the last
                ' canvas child after Draw, is selected below.
                DeselectAll()
                Dim pointCollection As New List(Of System.Windows.Point)
                Dim pathGeoC As New List(Of PathGeometry)
                Dim CodeLayer As New List(Of Short)
                CodeLayer.Add(myOutline.Layer)
                Dim cutTypes As New List(Of EnumClass.TypeOfCut) From {myOutline.TypeOfCut}
                Dim ToolCode As New List(Of String) From {myOutline.ToolCode}

                Dim mygraphicPath2 As New PathGeometry
                For I = 0 To solutionPaths.Count - 1
                    'creo le figure del path geometry

                    pointCollection.Clear()
                    For Each myPoint As IntPoint In solutionPaths(I)
                        pointCollection.Add(New System.Windows.Point(myPoint.X / 10000, myPoint.Y / 10000))
                    Next
                    Dim myFig As New PathFigure
                    myFig.StartPoint = pointCollection(0)
                    For Z As Integer = 1 To pointCollection.Count - 1
                        myFig.Segments.Add(New LineSegment(pointCollection(Z), True))
                    Next
                    'chiudo il loop
                    myFig.Segments.Add(New LineSegment(pointCollection(0), True))

                    'aggiungo le figure a PathGeometry
                    mygraphicPath2.Figures.Add(myFig)
                Next
                pathGeoC.Clear()
                pathGeoC.Add(mygraphicPath2)
                Dim MyVect As New _0_WPFLibrary.V000(pathGeoC)
                Dim myElement As New PassElement(MyVect, CodeLayer, cutTypes, ToolCode)
                myElement.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                MyPassP.PassElements.Add(myElement)
                ' The new element is selected on the assumption that Draw appended it as the last
                ' canvas child.
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                SetZindex()
                AggiornaInterfaccia()
                AutoSize(False)
            End If

        End If


    End Sub

    ''' <summary>
    ''' When VSettings.AutoEnter is on, each digit typed into one of the nine L text boxes commits
    ''' the value at once by simulating Enter.
    ''' </summary>
    Private Sub txtL1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtL1.KeyUp, txtL9.KeyUp, txtL8.KeyUp, txtL7.KeyUp, txtL6.KeyUp, txtL5.KeyUp, txtL4.KeyUp, txtL3.KeyUp, txtL2.KeyUp
        If VSettings.AutoEnter Then
            ' In the WPF Key enumeration, 34 to 43 are D0 to D9 and 74 to 83 are NumPad0 to
            ' NumPad9, so only digit keys trigger the Enter.
            Dim tk1 As Boolean = ((e.Key >= 34) And (e.Key <= 43))
            Dim tk2 As Boolean = ((e.Key >= 74) And (e.Key <= 83))
            ' The last character must also be numeric. A digit key that produced a non-digit
            ' character does not commit.
            If (tk1 Or tk2) And IsNumeric(Right(sender.Text, 1)) Then
                Dim mytxt As String = sender.Text
                ' A synthetic Enter KeyDown is raised on the same text box, so its existing Enter
                ' handling runs as if the user had pressed it.
                sender.RaiseEvent(New System.Windows.Input.KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(sender), 0, Key.Enter) With {.RoutedEvent = Keyboard.KeyDownEvent})
                ' The text is put back as typed and the caret moved to the end, so whatever the
                ' Enter handling did to the text, the user can keep typing digits.
                sender.Text = mytxt
                sender.SelectionLength = 0
                sender.SelectionStart = sender.Text.Length
            End If
        End If
    End Sub
    ''' <summary>
    ''' Marks the selection's extent on all four rulers. The rectangle comes from the top or the
    ''' bottom bounds, depending on whether VSettings.ReferencedLayer is "Top". It is converted from
    ''' real coordinates to screen positions through XVideo and YVideo.
    ''' </summary>
    Private Sub UpdateRuler()
        Dim myRect As Rect
        If VSettings.ReferencedLayer = "Top" Then
            myRect = MultiSelectBoundReal(True)
        Else
            myRect = MultiSelectBottomBoundReal(True)
        End If

        TopRuler.MarkPosition(XVideo(myRect.TopLeft.X, CanvasPP, MyPassP.Width))
        BottomRuler.MarkPosition(XVideo(myRect.BottomRight.X, CanvasPP, MyPassP.Width))
        leftRuler.MarkPosition(YVideo(myRect.TopLeft.Y, CanvasPP, MyPassP.Height))
        RightRuler.MarkPosition(YVideo(myRect.BottomRight.Y, CanvasPP, MyPassP.Height))
    End Sub

    Private Sub cmdConvertV000_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdConvertV000.Click
        ConvertToV000()
    End Sub

    ''' <summary>
    ''' Moves the selection to the next Image child on the canvas and wraps from the last back to
    ''' the first. With no single selection, or when the selected element is not an image, it
    ''' selects the first image.
    ''' </summary>
    Private Sub cmdFrDx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFrDx.Click
        Dim MyIndex As Integer
        Dim MyImages As New List(Of UIElement)
        For Each myele As UIElement In CanvasPP.Children
            If TypeOf myele Is Image Then
                MyImages.Add(myele)
            End If
        Next
        If MyImages.Count <> 0 Then
            If selectedElements.Count <> 1 Then
                MyIndex = 0
            Else
                For i As Integer = 0 To MyImages.Count - 1
                    If MyImages(i) Is selectedElement Then
                        ' Example: with 3 images and the third selected, i is 2 and MyIndex
                        ' becomes 3. That equals the count, so it wraps to 0.
                        MyIndex = i + 1
                        If MyIndex = MyImages.Count Then
                            MyIndex = 0
                            Exit For
                        Else
                            Exit For
                        End If

                    End If
                Next
            End If

            SelectUIElement(MyImages(MyIndex), True)
            RedrawAfterSelectionWireFrame()
            AggiornaInterfaccia()
            ' Pending dispatcher work is processed before and after focusing so that keyboard
            ' focus really lands on the canvas once the selection redraw is done.
            Me.DoEvents(Dispatcher)
            CanvasPP.Focus()
            Keyboard.Focus(CanvasPP)
            Me.DoEvents(Dispatcher)
        End If
    End Sub

    ''' <summary>
    ''' Moves the selection to the previous Image child and wraps from the first to the last. Like
    ''' the forward command, it falls back to index 0 when there is not exactly one selected image.
    ''' </summary>
    Private Sub cmdFrSx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFrSx.Click
        Dim MyIndex As Integer
        Dim MyImages As New List(Of UIElement)
        For Each myele As UIElement In CanvasPP.Children
            If TypeOf myele Is Image Then
                MyImages.Add(myele)
            End If
        Next
        If MyImages.Count <> 0 Then
            If selectedElements.Count <> 1 Then
                MyIndex = 0
            Else
                For i As Integer = 0 To MyImages.Count - 1
                    If MyImages(i) Is selectedElement Then
                        ' Example: with the first image selected, i is 0 and MyIndex becomes -1.
                        ' That wraps to MyImages.Count - 1.
                        MyIndex = i - 1
                        If MyIndex >= 0 Then
                            Exit For
                        Else
                            MyIndex = MyImages.Count - 1
                            Exit For
                        End If
                    End If
                Next

            End If
            SelectUIElement(MyImages(MyIndex), True)
            RedrawAfterSelectionWireFrame()
            AggiornaInterfaccia()
            Me.DoEvents(Dispatcher)
            CanvasPP.Focus()
            Keyboard.Focus(CanvasPP)
            Me.DoEvents(Dispatcher)
        End If
    End Sub
#Region "CUT INDEX"
    Private Sub cmdMagnet_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdMagnet.Click
        BloccaEventoSelChange = True
        ' The list is rebuilt with the selection handler blocked, so filling it does not select
        ' canvas elements.
        AggiornaListaCutIndex()
        BloccaEventoSelChange = False
    End Sub
    Private Sub cmdDelCutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDelCutIdx.Click
        BloccaEventoSelChange = True
        lstCutIndex.Items.Clear()
        BloccaEventoSelChange = False
    End Sub
    Private Sub cmdDel1CutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDel1CutIdx.Click
        BloccaEventoSelChange = True
        Try
            ' Removing with no selected item is caught and ignored.
            lstCutIndex.Items.Remove(lstCutIndex.SelectedItem)
        Catch ex As Exception

        End Try

        BloccaEventoSelChange = False
    End Sub
    ''' <summary>
    ''' Swaps the selected cut-index entry with the one above it and keeps it selected. Nothing
    ''' happens for the first entry or when nothing is selected.
    ''' </summary>
    Private Sub cmdSu_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSu.Click
        BloccaEventoSelChange = True
        If lstCutIndex.SelectedIndex > 0 Then
            Dim i As Integer = lstCutIndex.SelectedIndex
            ' UnselectAll fires SelectionChanged with no selected item. The flag set above keeps
            ' the handler from parsing it.
            lstCutIndex.UnselectAll()

            DoEvents(Dispatcher)

            Dim tmpstr As String = lstCutIndex.Items(i)
            lstCutIndex.Items(i) = lstCutIndex.Items(i - 1)
            lstCutIndex.Items(i - 1) = tmpstr
            lstCutIndex.SelectedIndex = i - 1
        End If
        BloccaEventoSelChange = False
    End Sub
    Private Sub cmdGiu_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdGiu.Click
        BloccaEventoSelChange = True
        ' Swaps the selected entry with the one below. The bounds check excludes the last entry
        ' and the no-selection index of -1.
        If lstCutIndex.SelectedIndex < lstCutIndex.Items.Count - 1 And lstCutIndex.SelectedIndex >= 0 Then
            Dim i As Integer = lstCutIndex.SelectedIndex
            lstCutIndex.UnselectAll()
            DoEvents(Dispatcher)
            Dim tmpstr As String = lstCutIndex.Items(i)
            lstCutIndex.Items(i) = lstCutIndex.Items(i + 1)
            lstCutIndex.Items(i + 1) = tmpstr
            lstCutIndex.SelectedIndex = i + 1
        End If
        BloccaEventoSelChange = False
    End Sub

    Private Sub lstCutIndex_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstCutIndex.SelectionChanged
        If BloccaEventoSelChange = False Then
            ' Entries have the form "# N : text". For "# 3 : X", IndexOf(":") is 4, so
            ' Substring(1, 3) gives " 3 ", which converts to 3, and 3 - 1 gives canvas child 2. N
            ' is treated as a 1-based canvas child position.
            Dim MyPosNumer As Integer = lstCutIndex.SelectedItem.ToString.Substring(1, lstCutIndex.SelectedItem.ToString.IndexOf(":") - 1) - 1
            SelectUIElement(CanvasPP.Children(MyPosNumer), True)
            AggiornaInterfaccia()
        End If
    End Sub
    ''' <summary>
    ''' Commits the list order. Every element's CutIndex is reset to 0, then each listed entry's
    ''' elements get their 1-based list position. Elements not in the list stay at 0. The UI locked
    ''' by mnuSetCutIndex_Click is then restored.
    ''' </summary>
    Private Sub cmdOKCutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOKCutIdx.Click
        For Each myElePlc As PassElement In MyPassP.PassElements
            myElePlc.CutIndex = 0
        Next
        For I As Integer = 0 To lstCutIndex.Items.Count - 1
            Dim MyPosNumer As Integer = lstCutIndex.Items(I).ToString.Substring(1, lstCutIndex.Items(I).ToString.IndexOf(":") - 1) - 1
            For Each myElePlc As PassElement In MyPassP.PassElements
                ' One canvas child can hold several pass elements, and all of them receive the
                ' same cut index.
                If UiElementContainsPassElement(myElePlc, DrGr(CanvasPP.Children(MyPosNumer))) Then
                    myElePlc.CutIndex = I + 1
                End If
            Next
        Next

        DockPanelTool.IsEnabled = True
        TabPreferiti.IsEnabled = True
        mnuFile.IsEnabled = True
        mnuEdit.IsEnabled = True
        mnuObject.IsEnabled = True
        tabitemPosit.Visibility = System.Windows.Visibility.Visible
        tabitemAdvance.Visibility = System.Windows.Visibility.Visible
        tabitemText.Visibility = System.Windows.Visibility.Visible
        tabitemOpenings.Visibility = System.Windows.Visibility.Visible
        tabitemP1.Visibility = System.Windows.Visibility.Visible
        TabItemCutIndex.Visibility = System.Windows.Visibility.Collapsed
        TabStrumenti.SelectedItem = tabitemOpenings
        TabControlProprieta.IsEnabled = True
        TabControl1.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Enters cut-index mode. Editing menus, tools and the other tabs are disabled or hidden, and
    ''' lstCutIndex is filled with one entry per canvas image that holds an element already given a
    ''' cut index.
    ''' </summary>
    Private Sub mnuSetCutIndex_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemCutIndex.Click
        TabStrumenti.Visibility = System.Windows.Visibility.Visible
        TabStrumenti2.Visibility = System.Windows.Visibility.Hidden
        DeselectAll()
        DockPanelTool.IsEnabled = False
        DockPanelTool.IsEnabled = False
        TabPreferiti.IsEnabled = False
        mnuFile.IsEnabled = False
        mnuEdit.IsEnabled = False
        mnuObject.IsEnabled = False
        tabitemPosit.Visibility = System.Windows.Visibility.Collapsed
        tabitemAdvance.Visibility = System.Windows.Visibility.Collapsed
        tabitemText.Visibility = System.Windows.Visibility.Collapsed
        tabitemOpenings.Visibility = System.Windows.Visibility.Collapsed
        tabitemP1.Visibility = System.Windows.Visibility.Collapsed
        TabItemCutIndex.Visibility = System.Windows.Visibility.Visible
        TabStrumenti.SelectedItem = TabItemCutIndex
        TabControlProprieta.IsEnabled = False
        TabControl1.IsEnabled = False
        Dim myPassListOrdered As New List(Of PassElement)
        For Each mypassele As PassElement In MyPassP.PassElements
            myPassListOrdered.Add(mypassele)
        Next
        ' A copy is sorted so the list follows the current cut indexes in ascending order while
        ' MyPassP.PassElements keeps its order. List.Sort is not stable, so elements with equal
        ' indexes may come in any relative order.
        myPassListOrdered.Sort(Function(p1, p2) p1.CutIndex.CompareTo(p2.CutIndex))
        BloccaEventoSelChange = True
        lstCutIndex.Items.Clear()
        For K = 0 To myPassListOrdered.Count - 1
            Dim myPassE As PassElement = myPassListOrdered(K)
            ' Elements with CutIndex 0 have no position yet and are left out of the list.
            If myPassE.CutIndex <> 0 Then
                'metto tutti gli items trovati
                For Each MyUiElement As UIElement In CanvasPP.Children
                    If TypeOf MyUiElement Is Image Then
                        If UiElementContainsPassElement(myPassE, DrGr(MyUiElement)) Then
                            Dim itemPresent As Boolean = False
                            For k2 As Integer = 0 To lstCutIndex.Items.Count - 1
                                ' Several elements can share one canvas image. The "# n : " prefix
                                ' check keeps each image to a single entry, placed at its first
                                ' element's sorted position.
                                If lstCutIndex.Items(k2).ToString.StartsWith("# " & NumeroApertura(MyUiElement) & " : ") Then
                                    itemPresent = True
                                    Exit For
                                End If
                            Next
                            If itemPresent = False Then
                                Dim bMemo As String
                                'metto il nome del template ?
                                If DrGr(MyUiElement).Opacity = 0.99 Then
                                    With myPassE
                                        bMemo = .TemplateCode.ToUpper & " - " & Format(.ObjTemplate.width, VSettings.FormatString) & "x" & Format(.ObjTemplate.height, VSettings.FormatString)
                                    End With
                                Else
                                    bMemo = "Group" & " - " & Format(Format(XReal(DrGr(MyUiElement).Bounds.Width, CanvasPP, MyPassP.Width), VSettings.FormatString) & "x" & Format(YRealTop(DrGr(MyUiElement).Bounds.Height, CanvasPP, MyPassP.Height), VSettings.FormatString), "")
                                End If
                                ' The entry is built in the "# n : text" form that
                                ' lstCutIndex_SelectionChanged and cmdOKCutIdx_Click parse back
                                ' into a canvas child index.
                                lstCutIndex.Items.Add("# " & NumeroApertura(MyUiElement) & " : " & bMemo)
                            End If
                        End If
                    End If
                Next
            End If
        Next

        BloccaEventoSelChange = False
    End Sub
#End Region

End Class
