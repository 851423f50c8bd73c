' Undo and redo for the cut-layout canvas, the layer combo box's cut-type reassignment, and
' debounced canvas resizing, all as part of MainWindow. Undo and redo share ActualUndoStep,
' AfterUndo and AfterRedo to walk ListForUndoRedo. Each rebuilds MyPassP.PassElements from the
' chosen snapshot, draws the elements on CanvasPP, and then merges the images of grouped elements
' into one image per group. Both finish by refreshing the borders, the size and the interface.
' Changing the combo's cut type may first open a colour-association dialog. It then rewrites the
' cut type and tool of every selected aperture.
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports System.Windows.Forms
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Printing
Imports System.Windows.Xps
Imports System.IO.Packaging
Imports System.Windows.Xps.Packaging
Imports System.Windows.Threading
Imports System.Runtime.Serialization.Formatters.Binary
Imports SharpVectors.Converters
Imports SharpVectors.Renderers

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub cmdUndo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdUndo.Click
        ' -1000 marks an index that has not been set yet, so the first undo starts from the newest
        ' snapshot.
        If ActualUndoStep = -1000 Then
            ActualUndoStep = ListForUndoRedo.Count - 1
        End If

        ' A redo that ran past the end leaves the index equal to Count; pulling it back keeps
        ' ListForUndoRedo(ActualUndoStep) in range.
        If ActualUndoStep >= ListForUndoRedo.Count Then ActualUndoStep -= 1

        ' After a redo the index points at the state on screen, so it steps back once more. Only
        ' when neither an undo nor a redo came just before is the current layout recorded first,
        ' so that a later redo can come back to it.
        If AfterRedo = True Then
            ActualUndoStep -= 1
            AfterRedo = False
        Else
            If AfterUndo = False Then addStepToUndoRedoList(False)
        End If

        If ActualUndoStep < 0 Then
            MsgBox(MLingua(3, "No more undo step"), MsgBoxStyle.Information)
        Else

            ' Canvas, selections and pass elements are emptied together, so no selection points at
            ' an element that is no longer drawn.
            CanvasPP.Children.Clear()
            selectedElements.Clear()
            SelectedPassElements.Clear()


            MyPassP.PassElements.Clear()

            Dim elem As PassElement

            ' Snapshot elements are never put on the canvas themselves. Each is rebuilt from a
            ' cloned template and copies of its aperture layers, cut types and tool codes, so
            ' editing the restored layout leaves the stored snapshot unchanged.
            For Each elem In ListForUndoRedo(ActualUndoStep).PassElements

                Dim aperture As New List(Of Short)
                Dim tipotaglio As New List(Of TypeOfCut)
                Dim utensili As New List(Of String)

                With elem
                    For i = 0 To .Apertures.Count - 1
                        aperture.Add(.Apertures(i).Layer)
                        tipotaglio.Add(.Apertures(i).CutType)
                        utensili.Add(.Apertures(i).UtensileCode)
                    Next
                    Dim nuovoTemplate = .ObjTemplate.clone(False)


                    Dim elem2 As New PassElement(nuovoTemplate, aperture, tipotaglio, utensili)


                    elem2.RotationAngle = elem.RotationAngle

                    For i = 0 To .Groups.Count - 1
                        elem2.Groups.Add(.Groups(i))
                    Next

                    Dim listPath As New List(Of PathGeometry)
                    MyPassP.PassElements.Add(elem2)

                    elem2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)


                    ' Draw places a rotated element by its own rules, so the image just added (the
                    ' last canvas child) is moved back to the saved position and the element's
                    ' bounds are recomputed.
                    If elem2.RotationAngle <> 0 Then
                        PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), elem.Position)
                        elem2.UpdatePositionAndBounds()
                    End If
                End With
            Next



            ' Group ids come from the rebuilt elements. The loop below turns each id between the
            ' smallest and the largest into one combined image.
            FillGroupsToPaste(MyPassP.PassElements)


            Dim imagetoremove As New List(Of Image)
            ' Any exception thrown while merging is swallowed. The canvas then keeps whatever
            ' separate images were not yet merged, and the steps after the Try still run.
            Try
                Dim min = GroupsToPaste.Min()
                Dim max = GroupsToPaste.Max()
                For i = min To max
                    Dim lista As New List(Of DrawingGroup)
                    For Each passe As PassElement In MyPassP.PassElements
                        If passe.Groups.Contains(i) Then
                            For Each objs As UIElement In CanvasPP.Children
                                If TypeOf objs Is Image Then
                                    Dim ui1 As DrawingGroup = CType(CType(CType(objs, Image).Source, DrawingImage).Drawing, DrawingGroup)
                                    If UiElementContainsPassElement(passe, ui1) Then
                                        ' An element can match more than one image, and one image
                                        ' can match several elements of the same group. The check
                                        ' adds each image only once per group.
                                        If imagetoremove.Contains(objs) = False Then     'caso di elementi ripetuti sulo stesso PassElement
                                            lista.Add(CType(CType(CType(objs, Image).Source, DrawingImage).Drawing, DrawingGroup))
                                            imagetoremove.Add(objs)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next

                    Dim globalgroup = New DrawingGroup
                    ' Sorting by area in ascending order and then reversing puts the largest
                    ' drawing first, so smaller shapes are drawn on top of it. For example, areas
                    ' 50 and 200 end up ordered 200, 50.
                    lista.Sort(New Comparison(Of DrawingGroup)(Function(ByVal ui1 As DrawingGroup, ui2 As DrawingGroup) (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo(ui2.Bounds.Width * ui2.Bounds.Height)))
                    lista.Reverse()
                    For k = 0 To lista.Count - 1
                        globalgroup.Children.Add(CType(lista(k), Drawing))
                    Next


                    globalgroup.Opacity = 100

                    Dim imageName = New Image

                    Dim dimage As New DrawingImage
                    dimage.Drawing = globalgroup
                    imageName.Source = dimage
                    imageName.BitmapEffect = Bevel(0, 250, 0, 0)

                    CanvasPP.Children.Add(imageName)
                    Dim newpoint As New Point
                    ' The merged image is placed at the point MinXYGroup returns for the combined
                    ' drawing, so it sits where its parts were.
                    newpoint = MinXYGroup(globalgroup, New Point(10000, 10000), True)
                    Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), newpoint.X)
                    Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), newpoint.Y)

                    lista.Clear()

                    ' The separate images are removed only after the merged one has been added, so
                    ' each group appears once on the canvas.
                    For Each obs In imagetoremove
                        If CanvasPP.Children.Contains(obs) Then CanvasPP.Children.Remove(obs)
                    Next
                    imagetoremove.Clear()
                Next
            Catch ex As Exception
            End Try

            SetBorder()


            ' The index is left one below the restored snapshot. The next undo goes further back,
            ' and a redo must add 2 to reach the state after the one on screen.
            ActualUndoStep -= 1
            AfterUndo = True
            AutoSize(False)
            AggiornaInterfaccia()
            AggiornacboSelectCutType()
        End If
    End Sub

    Private Sub cmdRedo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdRedo.Click
        ' With no snapshots, or before any undo has set the index, there is nothing to redo.
        If ListForUndoRedo.Count = 0 OrElse ActualUndoStep = -1000 Then
            MsgBox(MLingua(3, "No More ReDo Step"), MsgBoxStyle.Information)
        Else
            ' After an undo, the index sits one below the displayed state, so redo adds 2. For
            ' example, an undo that restored index 2 leaves 1, and redo then shows 3. Otherwise
            ' the index already points at the displayed state and only needs 1.
            If Not AfterUndo Then
                ActualUndoStep += 1
            Else
                ActualUndoStep += 2
                AfterUndo = False
            End If
            AfterRedo = True

            ' The index is clamped to Count instead of Count-1. The undo handler expects this and
            ' pulls it back by one.
            If ActualUndoStep >= ListForUndoRedo.Count Then
                ActualUndoStep = ListForUndoRedo.Count
                MsgBox(MLingua(3, "No More ReDo Step"), MsgBoxStyle.Information)
                Exit Sub
            End If

            CanvasPP.Children.Clear()
            selectedElements.Clear()
            SelectedPassElements.Clear()

            MyPassP.PassElements.Clear()
            ' The rebuild and group merge below repeat the undo handler's steps, so a fix in one
            ' usually belongs in both.
            For Each elem In ListForUndoRedo(ActualUndoStep).PassElements
                Dim aperture As New List(Of Short)
                Dim tipotaglio As New List(Of TypeOfCut)
                Dim utensili As New List(Of String)
                With elem
                    For i = 0 To .Apertures.Count - 1
                        aperture.Add(.Apertures(i).Layer)
                        tipotaglio.Add(.Apertures(i).CutType)
                        utensili.Add(.Apertures(i).UtensileCode)
                    Next


                    Dim nuovoTemplate = .ObjTemplate.clone(False)
                    Dim elem2 = New PassElement(nuovoTemplate, aperture, tipotaglio, utensili)

                    elem2.RotationAngle = elem.RotationAngle
                    For i = 0 To .Groups.Count - 1
                        elem2.Groups.Add(.Groups(i))
                    Next

                    Dim listPath As New List(Of PathGeometry)
                    MyPassP.PassElements.Add(elem2)

                    elem2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                    If elem2.RotationAngle <> 0 Then
                        PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), elem.Position)
                        elem2.UpdatePositionAndBounds()
                    End If
                End With
            Next

            FillGroupsToPaste(MyPassP.PassElements)


            Dim imagetoremove As New List(Of Image)
            Try
                Dim min = GroupsToPaste.Min()
                Dim max = GroupsToPaste.Max()
                For i = min To max
                    Dim lista As New List(Of DrawingGroup)
                    For Each passe As PassElement In MyPassP.PassElements
                        If passe.Groups.Contains(i) Then
                            For Each objs As UIElement In CanvasPP.Children
                                If TypeOf objs Is Image Then
                                    Dim ui1 As DrawingGroup = CType(CType(CType(objs, Image).Source, DrawingImage).Drawing, DrawingGroup)
                                    If UiElementContainsPassElement(passe, ui1) Then
                                        If imagetoremove.Contains(objs) = False Then     'caso di elementi ripetuti sulo stesso PassElement
                                            lista.Add(CType(CType(CType(objs, Image).Source, DrawingImage).Drawing, DrawingGroup))
                                            imagetoremove.Add(objs)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    lista.Sort(New Comparison(Of DrawingGroup)(Function(ByVal ui1 As DrawingGroup, ui2 As DrawingGroup) (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo(ui2.Bounds.Width * ui2.Bounds.Height)))
                    lista.Reverse()
                    Dim globalgroup = New DrawingGroup
                    For k = 0 To lista.Count - 1
                        globalgroup.Children.Add(CType(lista(k), Drawing))
                    Next

                    globalgroup.Opacity = 100

                    Dim imageName = New Image

                    Dim dimage As New DrawingImage
                    dimage.Drawing = globalgroup
                    imageName.Source = dimage
                    imageName.BitmapEffect = Bevel(0, 250, 0, 0)

                    CanvasPP.Children.Add(imageName)
                    Dim newpoint As New Point
                    newpoint = MinXYGroup(globalgroup, New Point(10000, 10000), True)
                    Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), newpoint.X)
                    Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), newpoint.Y)

                    lista.Clear()

                    For Each obs In imagetoremove
                        If CanvasPP.Children.Contains(obs) Then CanvasPP.Children.Remove(obs)
                    Next
                    imagetoremove.Clear()
                Next
            Catch ex As Exception
            End Try


            SetBorder()


            AutoSize(False)
            AggiornaInterfaccia()
            AggiornacboSelectCutType()
        End If
    End Sub


    ''' <summary>
    ''' Maps a control family name (any case) and an index to a control. Only index 1 of CBOL, CMDL
    ''' and IMGL is handled. Any other pair reaches End Function and returns Nothing.
    ''' </summary>
    Private Function LayerGetObject(Oggetto As String, Index As Integer)
        Select Case Oggetto.ToUpper
            Case "CBOL"
                Select Case Index
                    Case 1
                        Return LayerComboBox

                End Select

            Case "CMDL"
                Select Case Index
                    Case 1
                        Return cmdL1

                End Select


            Case "IMGL"
                Select Case Index

                    Case 1
                        Return imgL1

                End Select

            Case Else
        End Select

    End Function

    Private Sub cboL_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles LayerComboBox.SelectionChanged
        Dim MostraAssociazione As Boolean = True
        ' The handler only acts while ScatenaSelectionChangedComboBox is True.
        If ScatenaSelectionChangedComboBox Then

            ' The association dialog is wanted only when all selected elements share one
            ' first-aperture cut type of 1000 or more. With a single element, only the 1000 bound
            ' is checked.
            If SelectedPassElements.Count = 1 Then
                If SelectedPassElements(0).Apertures(0).CutType < 1000 Then MostraAssociazione = False
            Else
                For i = 0 To SelectedPassElements.Count - 2
                    If SelectedPassElements(i).Apertures(0).CutType <> SelectedPassElements(i + 1).Apertures(0).CutType Or SelectedPassElements(i).Apertures(0).CutType < 1000 Then
                        MostraAssociazione = False
                        Exit For
                    End If
                Next
            End If

            ' If an unselected element has the same cut type, the dialog is skipped, because
            ' associating the colour would affect more than the selection.
            If MostraAssociazione AndAlso MyPassP IsNot Nothing AndAlso SelectedPassElements.Count > 0 Then
                For Each elm In MyPassP.PassElements
                    If elm.Apertures(0).CutType = SelectedPassElements(0).Apertures(0).CutType And Not SelectedPassElements.Contains(elm) Then
                        MostraAssociazione = False
                        Exit For
                    End If
                Next
            End If
            If SelectedPassElements.Count > 0 Then
                If SelectedPassElements(0).Apertures(0).CutType < 1000 Then MostraAssociazione = False
            End If
            If SelectedPassElements.Count > 0 Then
                ' Cut type 1020 never opens the dialog, even though it is above 1000.
                If SelectedPassElements(0).Apertures(0).CutType = 1020 Then MostraAssociazione = False
            End If

            If SelectedPassElements.Count >= 1 Then
                Dim ScegliTaglio As Boolean
                If MostraAssociazione Then
                    Dim frm As New frmAssociazioneColori
                    ' Cut types from 1001 upward index ListaColoriSconosciuti from 0. For example,
                    ' type 1003 reads entry 2.
                    frm.ColorCode = ListaColoriSconosciuti(SelectedPassElements(0).Apertures(0).CutType - 1000 - 1)
                    frm.CutType = SelectedPassElements(0).Apertures(0).CutType
                    frm.ChosenCutType = LayerComboBox.SelectedIndex
                    frm.ShowDialog()
                    AggiornacboSelectCutType()
                    ' Only a positive response from the dialog applies the new cut type. Skipping
                    ' the dialog counts as consent.
                    ScegliTaglio = frm.Response
                Else
                    ScegliTaglio = True
                End If

                If ScegliTaglio Then
                    ' Every aperture of every selected element, not just the first, gets the
                    ' chosen cut type and that type's default tool.
                    Dim utensile = GetToolDefaultPerTipoTaglio(LayerComboBox.SelectedIndex)
                    For Each elm In SelectedPassElements
                        For Each apert In elm.Apertures
                            apert.CutType = LayerComboBox.SelectedIndex
                            apert.UtensileCode = utensile
                        Next
                    Next
                    AggiornaInterfaccia()
                    AggiornacboSelectCutType()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Selection is cleared first, and restarting tmrResize on each size change means a burst of
    ''' resizes leads to a single canvas recalculation once they stop.
    ''' </summary>
    Private Sub Selnovel_Designer_Suite_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        DeselectAll()
        tmrResize.Stop()
        tmrResize.Start()
    End Sub

    Private Sub timerTick(ByVal sender As Object, ByVal e As EventArgs)

        ' Stopping the timer after recalculating makes it fire once per burst instead of
        ' repeatedly.
        CalcolaCanvasSize()
        tmrResize.Stop()

    End Sub

    Private Sub timerTick2(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

End Class
