' Handles the editing commands for the current selection on the panel canvas: moving it by typed
' or spun coordinates, deleting it, and copying it into a clipboard list. The move handlers keep a
' pair of position fields in step, one for the top reference and one for the bottom. They convert
' the chosen position to canvas coordinates, move the drawing, and then rebuild each aperture's
' real-coordinate geometry from its on-screen geometry. All handlers work on the shared lists
' selectedElements and SelectedPassElements. The undo and move handlers record an undo step first
' and keep UNDO False until their last step.
Imports System.Windows.Media.Effects
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Automation
Imports System.Math
Imports System.Windows.Interop
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Drawing2D
Imports VStudioClass
Imports _0_WPFLibrary
Imports VectorLibrary
Imports SharpVectors.Renderers
Imports SharpVectors.Converters
Imports ClipperLib
Imports SharpVectors.Dom.Svg
Imports WPicGraphics

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Commits a typed position when Enter or Tab is pressed in any of the four position fields.
    ''' With Tab, it then moves focus to the next field. F1 opens help from any of these fields.
    ''' </summary>
    Private Sub updPosX_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updPosX.KeyDown, updPosY.KeyDown, updPosXBottom.KeyDown, updPosYBottom.KeyDown
        ' Any other key skips the whole update and only reaches the F1 check below.
        If e.Key = Key.Enter Or e.Key = Key.Tab Then 'verifico la pressione del tasto Invio
            ' The undo step is recorded before any field or element is changed.
            addStepToUndoRedoList(True)
            UNDO = False

            ' A single selected element is moved directly. Several are first combined through
            ' cmdGroup_Click in the Else branch.
            If selectedElements.Count = 1 Then
                'QUI ORA MODIFICO IN CASO DI ELEMENTO GRUPPO
                'devo calcolare il bordo in basso del template e sottrarlo all'offset del box incluso
                If VSettings.ReferencedLayer = "Top" Then
                    If SelectedPassElements.Count = 1 Then 'offset non trovato solo nel caso SelectedPassElements.Count>1
                        updPosXBottom.Text = CDbl(updPosX.Text) + SelectedPassElements(0).OffsetTopBottomPosition.X
                        updPosYBottom.Text = CDbl(updPosY.Text) + SelectedPassElements(0).OffsetTopBottomPosition.Y
                    Else
                        ' With more than one pass element there is no stored offset, so it is
                        ' taken from the bounds. Example: bottom bound Left 4 and top bound Left 1
                        ' give an offset of 3. CDbl throws if a field holds non-numeric text.
                        updPosXBottom.Text = CDbl(updPosX.Text) + (MultiSelectBottomBoundReal(False).Left - MultiSelectBoundReal(False).Left)
                        updPosYBottom.Text = CDbl(updPosY.Text) + (MultiSelectBottomBoundReal(False).Top - MultiSelectBoundReal(False).Top)
                    End If

                Else
                    ' This is the inverse of the Top case: the top fields are derived by
                    ' subtracting the same offset, so 12.5 - 2.5 gives back 10.
                    If SelectedPassElements.Count = 1 Then 'offset non trovato solo nel caso SelectedPassElements.Count>1
                        updPosX.Text = CDbl(updPosXBottom.Text) - SelectedPassElements(0).OffsetTopBottomPosition.X
                        updPosY.Text = CDbl(updPosYBottom.Text) - SelectedPassElements(0).OffsetTopBottomPosition.Y
                    Else
                        updPosX.Text = CDbl(updPosXBottom.Text) - (MultiSelectBottomBoundReal(False).Left - MultiSelectBoundReal(False).Left)
                        updPosY.Text = CDbl(updPosYBottom.Text) - (MultiSelectBottomBoundReal(False).Top - MultiSelectBoundReal(False).Top)
                    End If
                End If

                Dim positionDiff As New Point
                ' The cast requires selectedElement to be an Image whose Source is a DrawingImage;
                ' anything else fails here.
                Dim img As DrawingImage = CType(selectedElement, Image).Source
                Dim dg As DrawingGroup = img.Drawing
                ' positionDiff from MinXYGroup is later passed to moveToXYGroup. The drawing is
                ' assigned back to the image afterwards.
                positionDiff = TrasformGeo.MinXYGroup(dg, New Point(100000, 100000), False)
                img.Drawing = dg

                ' XVideo and YVideo map the real position onto CanvasPP, using the panel's width
                ' and height.
                Dim CordCanvasX As Double = FunzioniGrafiche.XVideo(CDbl(updPosX.Text), CanvasPP, MyPassP.Width)
                Dim CordCanvasY As Double = FunzioniGrafiche.YVideo(CDbl(updPosY.Text), CanvasPP, MyPassP.Height)
                dg = FunzioniGrafiche.DrGr(selectedElement)
                ' The element's top is placed the height of the on-screen selection bounds above
                ' the converted Y. The same value goes to both the drawing and Canvas.SetTop, so
                ' the two stay aligned.
                FunzioniGrafiche.moveToXYGroup(dg, CordCanvasX, CordCanvasY - MultiSelectBoundVideo(False).Height, positionDiff)
                Canvas.SetLeft(selectedElement, CordCanvasX)
                Canvas.SetTop(selectedElement, CordCanvasY - MultiSelectBoundVideo(False).Height)

                ' Moving the drawing changes only the on-screen geometry. Each aperture's real
                ' geometry is rebuilt from it, and the template is updated; without this the
                ' stored coordinates keep the old position.
                For Each PE As PassElement In SelectedPassElements
                    For Each ap As Apertura In PE.Apertures
                        ap.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(ap.GeoDrawVideo.Geometry, CanvasPP, MyPassP.Width, MyPassP.Height)
                    Next
                    PE.UpdateTemplateGeometry()
                Next
                AggiornaInterfaccia()
            Else

                ' No single-element offset applies here, so the bound difference is used in both
                ' directions.
                If VSettings.ReferencedLayer = "Top" Then
                    updPosXBottom.Text = CDbl(updPosX.Text) + (MultiSelectBottomBoundReal(False).Left - MultiSelectBoundReal(False).Left)
                    updPosYBottom.Text = CDbl(updPosY.Text) + (MultiSelectBottomBoundReal(False).Top - MultiSelectBoundReal(False).Top)
                Else
                    updPosX.Text = CDbl(updPosXBottom.Text) - (MultiSelectBottomBoundReal(False).Left - MultiSelectBoundReal(False).Left)
                    updPosY.Text = CDbl(updPosYBottom.Text) - (MultiSelectBottomBoundReal(False).Top - MultiSelectBoundReal(False).Top)
                End If

                ' The canvas target is computed from the synced fields before cmdGroup_Click runs,
                ' so grouping cannot change it.
                Dim CordCanvasX As Double = FunzioniGrafiche.XVideo(CDbl(updPosX.Text), CanvasPP, MyPassP.Width)
                Dim CordCanvasY As Double = FunzioniGrafiche.YVideo(CDbl(updPosY.Text), CanvasPP, MyPassP.Height)

                UNDO = False
                ' The move below works on selectedElement as it stands after this call.
                cmdGroup_Click(Me, Nothing)

                Dim positionDiff As New Point
                Dim img As DrawingImage = CType(selectedElement, Image).Source
                Dim dg As DrawingGroup = img.Drawing
                positionDiff = TrasformGeo.MinXYGroup(dg, New Point(100000, 100000), False)
                img.Drawing = dg

                dg = FunzioniGrafiche.DrGr(selectedElement)
                FunzioniGrafiche.moveToXYGroup(dg, CordCanvasX, CordCanvasY - MultiSelectBoundVideo(False).Height, positionDiff)
                Canvas.SetLeft(selectedElement, CordCanvasX)
                Canvas.SetTop(selectedElement, CordCanvasY - MultiSelectBoundVideo(False).Height)

                For Each PE As PassElement In SelectedPassElements
                    For Each ap As Apertura In PE.Apertures
                        ap.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(ap.GeoDrawVideo.Geometry, CanvasPP, MyPassP.Width, MyPassP.Height)
                    Next
                    PE.UpdateTemplateGeometry()
                Next

                UNDO = False
                ' cmdGroup_Click is called a second time, after the aperture geometry has been
                ' rebuilt from the moved drawing.
                cmdGroup_Click(Me, Nothing)
                AggiornaInterfaccia()
            End If
            ' The ruler, canvas size and undo flag are refreshed once, after whichever branch ran.
            UpdateRuler()

            AutoSize(False)
            UNDO = True


            ' Tab moves through X, then Y, then rotation within each layer's group of fields.
            ' Focus is only moved after the new position has been applied.
            If e.Key = Key.Tab Then
                Select Case sender.name.ToString
                    Case "updPosX"
                        ' The pending dispatcher work is flushed before and after each focus call,
                        ' so Focus and internalFocus act on an up-to-date visual tree.
                        DoEvents(Me.Dispatcher)
                        updPosY.Focus()
                        DoEvents(Me.Dispatcher)
                        updPosY.internalFocus()
                        DoEvents(Me.Dispatcher)
                        ' Marking the key as handled stops WPF's own Tab navigation from
                        ' overriding the focus set above.
                        e.Handled = True
                    Case "updPosY"
                        DoEvents(Me.Dispatcher)
                        updPosR.Focus()
                        DoEvents(Me.Dispatcher)
                        updPosR.internalFocus()
                        DoEvents(Me.Dispatcher)
                        e.Handled = True
                    Case "updPosXBottom"
                        DoEvents(Me.Dispatcher)
                        updPosYBottom.Focus()
                        DoEvents(Me.Dispatcher)
                        updPosYBottom.internalFocus()
                        DoEvents(Me.Dispatcher)
                        e.Handled = True
                    Case "updPosYBottom"
                        DoEvents(Me.Dispatcher)
                        updPosRBottom.Focus()
                        DoEvents(Me.Dispatcher)
                        updPosRBottom.internalFocus()
                        DoEvents(Me.Dispatcher)
                        e.Handled = True
                End Select
            End If
        End If
        ' This check is outside the Enter/Tab block, so F1 opens help from any of the four fields.
        If e.Key = Key.F1 Then 'apro la guida
            OpenHelp(5)
        End If

    End Sub

    ''' <summary>
    ''' Runs when a spin button of a position field is clicked. It applies the same position logic
    ''' as the Enter path but moves no focus.
    ''' </summary>
    Private Sub updPosY_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles updPosY.ButtonClick, updPosX.ButtonClick, updPosXBottom.ButtonClick, updPosYBottom.ButtonClick
        addStepToUndoRedoList(True)
        UNDO = False
        ' The single-element branch follows the same steps as in the key handler: sync the fields,
        ' move the drawing, then rebuild the aperture geometry.
        If selectedElements.Count = 1 Then
            'QUI ORA MODIFICO IN CASO DI ELEMENTO GRUPPO
            'devo calcolare il bordo in basso del template e sottrarlo all'offset del box incluso
            If VSettings.ReferencedLayer = "Top" Then
                If SelectedPassElements.Count = 1 Then 'offset non trovato solo nel caso SelectedPassElements.Count>1
                    updPosXBottom.Text = CDbl(updPosX.Text) + SelectedPassElements(0).OffsetTopBottomPosition.X
                    updPosYBottom.Text = CDbl(updPosY.Text) + SelectedPassElements(0).OffsetTopBottomPosition.Y
                Else
                    updPosXBottom.Text = CDbl(updPosX.Text) + (MultiSelectBottomBoundReal(False).Left - MultiSelectBoundReal(False).Left)
                    updPosYBottom.Text = CDbl(updPosY.Text) + (MultiSelectBottomBoundReal(False).Top - MultiSelectBoundReal(False).Top)
                End If

            Else
                If SelectedPassElements.Count = 1 Then 'offset non trovato solo nel caso SelectedPassElements.Count>1
                    updPosX.Text = CDbl(updPosXBottom.Text) - SelectedPassElements(0).OffsetTopBottomPosition.X
                    updPosY.Text = CDbl(updPosYBottom.Text) - SelectedPassElements(0).OffsetTopBottomPosition.Y
                Else
                    updPosX.Text = CDbl(updPosXBottom.Text) - (MultiSelectBottomBoundReal(False).Left - MultiSelectBoundReal(False).Left)
                    updPosY.Text = CDbl(updPosYBottom.Text) - (MultiSelectBottomBoundReal(False).Top - MultiSelectBoundReal(False).Top)
                End If
            End If

            Dim positionDiff As New Point
            Dim img As DrawingImage = CType(selectedElement, Image).Source
            Dim dg As DrawingGroup = img.Drawing
            positionDiff = TrasformGeo.MinXYGroup(dg, New Point(100000, 100000), False)
            img.Drawing = dg

            Dim CordCanvasX As Double = FunzioniGrafiche.XVideo(CDbl(updPosX.Text), CanvasPP, MyPassP.Width)
            Dim CordCanvasY As Double = FunzioniGrafiche.YVideo(CDbl(updPosY.Text), CanvasPP, MyPassP.Height)
            dg = FunzioniGrafiche.DrGr(selectedElement)
            FunzioniGrafiche.moveToXYGroup(dg, CordCanvasX, CordCanvasY - MultiSelectBoundVideo(False).Height, positionDiff)
            Canvas.SetLeft(selectedElement, CordCanvasX)
            Canvas.SetTop(selectedElement, CordCanvasY - MultiSelectBoundVideo(False).Height)

            'NON AGGIORNO TUTTA LA GEOMETRY MA SOLO QUELLA DELL'ELEMENTO MODIFICATO
            For Each PE As PassElement In SelectedPassElements
                For Each ap As Apertura In PE.Apertures
                    ap.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(ap.GeoDrawVideo.Geometry, CanvasPP, MyPassP.Width, MyPassP.Height)
                Next
                PE.UpdateTemplateGeometry()
            Next

            AggiornaInterfaccia()
        Else

            ' Several selected elements always use the bound difference between the bottom and top
            ' selections.
            If VSettings.ReferencedLayer = "Top" Then

                updPosXBottom.Text = CDbl(updPosX.Text) + (MultiSelectBottomBoundReal(False).Left - MultiSelectBoundReal(False).Left)
                updPosYBottom.Text = CDbl(updPosY.Text) + (MultiSelectBottomBoundReal(False).Top - MultiSelectBoundReal(False).Top)
            Else
                updPosX.Text = CDbl(updPosXBottom.Text) - (MultiSelectBottomBoundReal(False).Left - MultiSelectBoundReal(False).Left)
                updPosY.Text = CDbl(updPosYBottom.Text) - (MultiSelectBottomBoundReal(False).Top - MultiSelectBoundReal(False).Top)
            End If
            ' Canvas coordinates are taken from the fields before grouping changes the selection.
            Dim CordCanvasX As Double = FunzioniGrafiche.XVideo(CDbl(updPosX.Text), CanvasPP, MyPassP.Width)
            Dim CordCanvasY As Double = FunzioniGrafiche.YVideo(CDbl(updPosY.Text), CanvasPP, MyPassP.Height)

            ' UNDO is already False from the start of the method during this first call.
            cmdGroup_Click(Me, Nothing)

            Dim positionDiff As New Point
            Dim img As DrawingImage = CType(selectedElement, Image).Source
            Dim dg As DrawingGroup = img.Drawing
            positionDiff = TrasformGeo.MinXYGroup(dg, New Point(100000, 100000), False)
            img.Drawing = dg

            dg = FunzioniGrafiche.DrGr(selectedElement)
            FunzioniGrafiche.moveToXYGroup(dg, CordCanvasX, CordCanvasY - MultiSelectBoundVideo(False).Height, positionDiff)
            Canvas.SetLeft(selectedElement, CordCanvasX)
            Canvas.SetTop(selectedElement, CordCanvasY - MultiSelectBoundVideo(False).Height)

            For Each PE As PassElement In SelectedPassElements
                For Each ap As Apertura In PE.Apertures
                    ap.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(ap.GeoDrawVideo.Geometry, CanvasPP, MyPassP.Width, MyPassP.Height)
                Next
                PE.UpdateTemplateGeometry()
            Next

            UNDO = False
            ' As in the key handler, cmdGroup_Click is called again once the apertures have been
            ' updated.
            cmdGroup_Click(Me, Nothing)

            AggiornaInterfaccia()
        End If
        UpdateRuler()

        AutoSize(False)
        UNDO = True

    End Sub

    ''' <summary>
    ''' Deletes every selected element from the canvas, and every selected pass element from the
    ''' panel model. It does nothing while the cut index tab is active.
    ''' </summary>
    Private Sub cmdElimina_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdElimina.Click
        If TabStrumenti.SelectedItem Is TabItemCutIndex Then Exit Sub

        ' The fan adorner is removed before the elements it may be attached to are deleted.
        RimuoviFanAdorner()
        addStepToUndoRedoList(True)
        UNDO = False
        ' Removal from the canvas and from MyPassP.PassElements runs in separate loops, so both
        ' the view and the model lose the selection.
        For Each UIEle As UIElement In selectedElements
            CanvasPP.Children.Remove(UIEle)
        Next

        For Each PE As PassElement In SelectedPassElements
            MyPassP.PassElements.Remove(PE)
        Next

        ' The selection lists are cleared only after the loops. Clearing them while enumerating
        ' them would break the For Each.
        SelectedPassElements.Clear()
        selectedElements.Clear()

        ' The canvas size, interface and status bar are recomputed for the reduced element set
        ' before undo recording is turned back on.
        AutoSize(False)

        AggiornaInterfaccia()
        AggiornaStatusBar()
        UNDO = True
    End Sub

    ''' <summary>
    ''' Builds independent copies of the selected pass elements in CopiedPassElements. It does
    ''' nothing on the cut index tab, and it changes neither the canvas nor the selection.
    ''' </summary>
    Private Sub cmdCopy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCopy.Click
        If TabStrumenti.SelectedItem Is TabItemCutIndex Then Exit Sub

        ' The previous copy is discarded, so the list holds only the latest selection. An empty
        ' selection leaves it empty.
        CopiedPassElements.Clear()

        For Each PE As PassElement In SelectedPassElements

            Dim LayersIDList As New List(Of Short)
            Dim LayersTypeList As New List(Of EnumClass.TypeOfCut)
            Dim UtensileCodeList As New List(Of String)
            With PE
                ' These three lists run in parallel, with one entry per aperture in aperture
                ' order. The constructor receives layer, cut type and tool code at matching
                ' indexes.
                For Layer As Integer = 0 To .Apertures.Count - 1
                    LayersIDList.Add(.Apertures(Layer).Layer)
                    LayersTypeList.Add(.Apertures(Layer).CutType)
                    UtensileCodeList.Add(.Apertures(Layer).UtensileCode)
                Next

                ' The template is cloned so the copy's geometry is separate from the source
                ' element's geometry.
                Dim clonedGeo = .ObjTemplate.clone

                Dim CopyOfPE As New PassElement(clonedGeo, LayersIDList, LayersTypeList, UtensileCodeList)


                ' Position and bounds are computed from the cloned geometry before the remaining
                ' properties are copied over.
                CopyOfPE.UpdatePositionAndBounds()

                'COPY ANCHE DEGLI ALTRI PARAMETRI
                CopyOfPE.RotationAngle = PE.RotationAngle
                CopyOfPE.InfoLabel = PE.InfoLabel
                ' Group entries are added one by one into the copy's own Groups collection, not by
                ' sharing the source's collection.
                For i As Integer = 0 To PE.Groups.Count - 1
                    CopyOfPE.Groups.Add(PE.Groups(i))
                Next

                Dim tmpListOfGeometries As New List(Of PathGeometry)


                ' Blade lift, cut index and oval overcut are copied so the copy cuts the same way
                ' as its source.
                CopyOfPE.LiftBlade = PE.LiftBlade
                CopyOfPE.CutIndex = PE.CutIndex
                CopyOfPE.OvalOvercut = PE.OvalOvercut ''NON LO SETTO NELLA funzione CoppiaAperture() !!
                CopiedPassElements.Add(CopyOfPE)
            End With
        Next
    End Sub

End Class
