' Editing commands of the main window for the pass-element canvas: pasting copied elements,
' cutting, nudging the selection with the arrow keys, and resizing a selected group from the width
' and height boxes. Paste and resize follow the same path: record an undo step, hold UNDO at
' False, draw each PassElement onto CanvasPP, then rebuild its groups. The rebuild collects, for
' each group id, the images whose drawing holds a member, passes their drawings to CreateGroup and
' removes those single images. Both rely on FillGroupsToPaste having filled GroupsToPaste first.
' Both end by selecting the new canvas children and refreshing the interface before UNDO is set
' back to True.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Image
Imports System.Windows.Media
Imports _0_WPFLibrary
Imports VStudioClass
Imports System.Printing
Imports MyTextBox

Imports System.Windows.Markup
Imports System.Runtime.InteropServices

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' incolla gli elementi copiati
    ''' </summary>
    Private Sub cmdPaste_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPaste.Click
        ' Paste does nothing while the cut tab is selected.
        If TabStrumenti.SelectedItem Is TabItemCutIndex Then
            Exit Sub
        End If
        Dim FirstUiChildrenIndex As Integer
        Dim LastUiChildrenIndex As Integer

        ' Child count before anything is pasted; every child from this index on gets the 10 mm
        ' offset at the end.
        FirstUiChildrenIndex = CanvasPP.Children.Count
        RimuoviFanAdorner()
        If Not (CopiedPassElements.Count = 0) Then
            addStepToUndoRedoList(True) 'salvo lo stato precedente alle modifiche di incolla
            UNDO = False
            Dim LastGroupIndex As Integer
            Dim posPe As System.Windows.Point
            FillGroupsToPaste(CopiedPassElements) 'riempie la lista con i gruppi senza ripetizioni delle figure da incollare
            LastUiChildrenIndex = CanvasPP.Children.Count
            ' Offset added to every copied group id so the pasted groups get new ids: with copied
            ' ids 2 and 3 the maximum is 3, the offset is 4, and the copies become 6 and 7.
            LastGroupIndex = MaxCodeGroup(CopiedPassElements) + 1

            For Each PE As PassElement In CopiedPassElements
                ' Position is read before Draw so that rotated or V000 elements can be put back at
                ' it after drawing.
                posPe = New Point(PE.ObjTemplate.position.x, PE.ObjTemplate.position.y)
                Dim layerList As New List(Of Short)
                Dim TypeList As New List(Of VStudioClass.EnumClass.TypeOfCut)
                Dim Codeutensile As New List(Of String)

                For Gg As Integer = 0 To PE.Apertures.Count - 1
                    layerList.Add(CShort(PE.Apertures(Gg).Layer))
                    TypeList.Add(PE.Apertures(Gg).CutType)
                    Codeutensile.Add(PE.Apertures(Gg).UtensileCode)

                Next

                ' Groups are shifted in place on the copied elements, and those same objects are
                ' then added to MyPassP.PassElements.
                For ii As Integer = 0 To PE.Groups.Count - 1
                    PE.Groups(ii) += LastGroupIndex

                Next

                PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)
                MyPassP.PassElements.Add(PE)

                If PE.RotationAngle <> 0.0 Or PE.TemplateCode.ToUpper = "V000" Then
                    ' The image just drawn is the last canvas child; it is moved to the saved
                    ' position and the element's bounds are refreshed from it.
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), posPe)
                    PE.UpdatePositionAndBounds()
                End If
            Next
            Dim VecChildren As New List(Of Image)

            ' Any exception in the grouping pass is swallowed, which ends the pass and leaves the
            ' remaining groups as they are.
            Try
                ' GroupsToPaste was filled before the shift, so ii + LastGroupIndex matches the
                ' pasted copies. An id missing inside the Min to Max range is skipped.
                For ii As Integer = GroupsToPaste.Min To GroupsToPaste.Max 'Ciclo per tutti i gruppi 
                    Dim drawinggroup As New List(Of DrawingGroup)
                    For Each pe In CopiedPassElements

                        If pe.Groups.Contains(ii + LastGroupIndex) Then
                            'se la PassElement fa parte del gruppo allora va tra i pezzi da ruotare assieme
                            For Each uiel As UIElement In CanvasPP.Children
                                ' Only images whose source is a DrawingImage holding a
                                ' DrawingGroup are inspected; VecChildren stops one image from
                                ' being added twice when it holds several members of the group.
                                If TypeOf uiel Is Image AndAlso TypeOf DirectCast(uiel, Image).Source Is DrawingImage AndAlso TypeOf CType(DirectCast(uiel, Image).Source, DrawingImage).Drawing Is DrawingGroup Then
                                    If UiElementContainsPassElement(pe, CType(CType(DirectCast(uiel, Image).Source, DrawingImage).Drawing, DrawingGroup)) Then
                                        If VecChildren.Contains(CType(uiel, Image)) = False Then
                                            drawinggroup.Add(CType(DirectCast(uiel, Image).Source, DrawingImage).Drawing)
                                            VecChildren.Add(CType(uiel, Image))
                                        End If
                                    End If
                                End If
                            Next
                        End If


                    Next
                    If drawinggroup.Count > 0 Then
                        ' CreateGroup receives the drawings of every image holding a member of
                        ' this group; the single images are then taken off the canvas.
                        CreateGroup(drawinggroup)
                    End If
                    drawinggroup.Clear()
                    For Each uiel In VecChildren
                        If CanvasPP.Children.Contains(uiel) Then
                            CanvasPP.Children.Remove(uiel)
                        End If
                    Next
                    VecChildren.Clear()
                Next

            Catch ex As Exception

            End Try
            DeselectAll()
            ' Children from LastUiChildrenIndex on are the ones this paste left on the canvas
            ' after the single images were removed; each is selected and the interface is
            ' refreshed per element.
            For ii As Integer = LastUiChildrenIndex To CanvasPP.Children.Count - 1
                SelectUIElement(CanvasPP.Children(ii), False)
                AggiornaInterfaccia()
            Next

            For ii As Integer = FirstUiChildrenIndex To CanvasPP.Children.Count - 1
                ' Left and bottom of each new child's drawing bounds in real units; 10 mm is added
                ' to both, so left 50 and bottom 20 give a target of 60 and 30.
                Dim PLx As Double = XReal(DrGr(CanvasPP.Children(ii)).Bounds.Left, CanvasPP, MyPassP.Width)
                Dim PLy As Double = YReal(DrGr(CanvasPP.Children(ii)).Bounds.Bottom, CanvasPP, MyPassP.Height)

                PosizionaUiEl(CanvasPP.Children(ii), New System.Windows.Point(PLx + ConvertUM("mm", 10), PLy + ConvertUM("mm", 10)))
            Next


            ' Copy runs again while the pasted elements are the selection.
            cmdCopy_Click(Me, Nothing)

            AutoSize(False)
            SetBorder()
            SetZindex()
            AggiornaInterfaccia()
            UNDO = True

        End If
    End Sub
    Private Sub Cut()
        ' Copy must run before delete, while the selection still exists.
        cmdCopy_Click(Me, Nothing)
        cmdElimina_Click(Me, Nothing)

    End Sub

    Private Sub SpostamentoFrecce()
        If selectedElements.Count <> 0 Then
            Dim inc As Double
            ' Modifiers must equal Control alone, so Ctrl with Shift gives the normal step. Format
            ' rounds the step to VSettings.FormatString before it becomes a number again; an
            ' increment of 0.5 gives 2.5 with Ctrl.
            If System.Windows.Input.Keyboard.Modifiers = Input.ModifierKeys.Control Then
                inc = Format(VSettings.UpDownIncrement * 5, VSettings.FormatString)
            Else
                inc = Format(VSettings.UpDownIncrement, VSettings.FormatString)
            End If
            ' With the top reference layer the top position boxes are edited, otherwise the bottom
            ' ones; Up adds to Y and Down subtracts.
            If VSettings.ReferencedLayer = "Top" Then
                ' Each key is tested separately, so two held arrows move diagonally; every change,
                ' X included, is applied through updPosY_ButtonClick.
                If Keyboard.IsKeyDown(System.Windows.Input.Key.Down) Then
                    updPosY.Text = CDbl(updPosY.Text) - inc
                    updPosY_ButtonClick(Me, Nothing)
                End If
                If Keyboard.IsKeyDown(System.Windows.Input.Key.Up) Then
                    updPosY.Text = CDbl(updPosY.Text) + inc
                    updPosY_ButtonClick(Me, Nothing)
                End If
                If Keyboard.IsKeyDown(System.Windows.Input.Key.Left) Then
                    updPosX.Text = CDbl(updPosX.Text) - inc
                    updPosY_ButtonClick(Me, Nothing)
                End If
                If Keyboard.IsKeyDown(System.Windows.Input.Key.Right) Then
                    updPosX.Text = CDbl(updPosX.Text) + inc
                    updPosY_ButtonClick(Me, Nothing)
                End If
            Else
                If Keyboard.IsKeyDown(System.Windows.Input.Key.Down) Then
                    updPosYBottom.Text = CDbl(updPosYBottom.Text) - inc
                    updPosY_ButtonClick(Me, Nothing)
                End If
                If Keyboard.IsKeyDown(System.Windows.Input.Key.Up) Then
                    updPosYBottom.Text = CDbl(updPosYBottom.Text) + inc
                    updPosY_ButtonClick(Me, Nothing)
                End If
                If Keyboard.IsKeyDown(System.Windows.Input.Key.Left) Then
                    updPosXBottom.Text = CDbl(updPosXBottom.Text) - inc
                    updPosY_ButtonClick(Me, Nothing)
                End If
                If Keyboard.IsKeyDown(System.Windows.Input.Key.Right) Then
                    updPosXBottom.Text = CDbl(updPosXBottom.Text) + inc
                    updPosY_ButtonClick(Me, Nothing)
                End If
            End If
            ' Focus returns to the canvas so the next arrow press reaches it rather than a
            ' position box.
            CanvasPP.Focus()
        End If
    End Sub
    Private Sub updGrpWidth_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updGrpHeight.KeyDown, updGrpWidth.KeyDown
        ' Return or Tab commits the typed size.
        If e.Key = Key.Return Or e.Key = Key.Tab Then
            addStepToUndoRedoList(True)
            UNDO = False
            Dim DiffX, DiffY As Double
            Dim w, h As Double
            Dim PosPrec As Point
            PosPrec = New Point(0, 0)
            ' GroupsToPaste is refilled from the selection for the regrouping pass below, where
            ' its ids are used without any offset.
            FillGroupsToPaste(SelectedPassElements)
            Dim ow, oh As Double

            ' Current size of the first selected image in real units, the base for the scale
            ' factors: a width of 100 typed as 150 gives ScaleX 1.5.
            ow = Format(XReal(SingleElementBoundVideo(selectedElements(0)).Width, CanvasPP, MyPassP.Width), VSettings.FormatString)
            oh = Format(YRealTop(SingleElementBoundVideo(selectedElements(0)).Height, CanvasPP, MyPassP.Height), VSettings.FormatString)
            Dim ScaleX As Double
            Dim ScaleY As Double
            ScaleX = CDbl(updGrpWidth.Text) / ow
            ScaleY = CDbl(updGrpHeight.Text) / oh
            If cbxGroupProportional.IsChecked Then
                ' Case-sensitive test: "updGrpWidth" contains W and "updGrpHeight" does not, so
                ' the edited box decides which factor is copied to the other.
                If sender.name.contains("W") Then
                    ScaleY = ScaleX
                Else
                    ScaleX = ScaleY
                End If
            End If


            For Each pe In SelectedPassElements
                pe.UpdatePositionAndBounds()

                ' Top-minus-bottom size difference of the element, subtracted after scaling: top
                ' width 40, bottom 36 and ScaleX 1.5 give w = 60 - 4 = 56. Text elements use no
                ' difference.
                DiffX = Format(pe.TopBoundsreal.Width - pe.bottomBoundsreal.Width, VSettings.FormatString)
                DiffY = Format(pe.TopBoundsreal.Height - pe.bottomBoundsreal.Height, VSettings.FormatString)

                If TypeOf pe.ObjTemplate Is Testo Then
                    DiffX = 0
                    DiffY = 0

                End If
                w = Format(pe.TopBoundsreal.Width, VSettings.FormatString) * ScaleX - DiffX
                h = Format(pe.TopBoundsreal.Height, VSettings.FormatString) * ScaleY - DiffY
                ' For a rotated element the size comes from the rotated bounds of its last and
                ' first path geometries, scaled, then turned back into an unrotated size by
                ' InscrivedRect.
                If pe.RotationAngle <> 0 Then

                    Dim rectv As Rect = TrasformGeo.GetRotateBound(pe.ObjTemplate.pathgeo(pe.ObjTemplate.pathgeo.count - 1).bounds, pe.RotationAngle)
                    Dim rectT As Rect = TrasformGeo.GetRotateBound(pe.ObjTemplate.pathgeo(0).bounds, pe.RotationAngle)
                    DiffX = Math.Abs(rectv.Width - rectT.Width)
                    DiffY = Math.Abs(rectv.Height - rectT.Height)

                    If TypeOf pe.ObjTemplate Is Testo Then
                        DiffX = 0
                        DiffY = 0
                    End If

                    Dim outrect As Size = InscrivedRect(rectv.Width * ScaleX - DiffX, rectv.Height * ScaleY - DiffY, pe.RotationAngle, (pe.ObjTemplate.Width + pe.ObjTemplate.Height) / pe.ObjTemplate.Width)
                    w = outrect.Width
                    h = outrect.Height
                End If


                ' Each position is scaled about the group's left and top edge, shifted by half the
                ' pen size: with that edge at 10, an element at 30 and ScaleX 1.5, the new X is
                ' 40. The old group image must still be on the canvas here, so it is removed only
                ' after the loop.
                PosPrec.X = XReal(CType(CType(CType(selectedElements(0), Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Left + PEN_SIZE / 2, CanvasPP, MyPassP.Width) + (pe.Position.X - (XReal(CType(CType(CType(selectedElements(0), Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Left + PEN_SIZE / 2, CanvasPP, MyPassP.Width))) * ScaleX
                PosPrec.Y = YReal(CType(CType(CType(selectedElements(0), Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Top + PEN_SIZE / 2, CanvasPP, MyPassP.Height) + (pe.Position.Y - (YReal(CType(CType(CType(selectedElements(0), Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Top + PEN_SIZE / 2, CanvasPP, MyPassP.Height))) * ScaleY


                ReBuildObjectTemplate(pe.ObjTemplate, True, Format(PosPrec.X, VSettings.FormatString), Format(PosPrec.Y, VSettings.FormatString), w, h, True, New ScaleTransform(ScaleX, ScaleY))

                Dim NewLayer As New List(Of Short)
                Dim NewTypeList As New List(Of VStudioClass.EnumClass.TypeOfCut)
                Dim CodeUtensile As New List(Of String)
                ' Layer, cut type and tool code of each aperture are collected so ReBuild keeps
                ' them on the resized element.
                For Gg As Integer = 0 To pe.Apertures.Count - 1
                    NewLayer.Add(CShort(pe.Apertures(Gg).Layer))
                    NewTypeList.Add(pe.Apertures(Gg).CutType)
                    CodeUtensile.Add(pe.Apertures(Gg).UtensileCode)

                Next
                pe.ReBuild(pe.ObjTemplate, NewLayer, NewTypeList, CodeUtensile)
                pe.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                If pe.RotationAngle <> 0.0 Then
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), PosPrec)
                    pe.UpdatePositionAndBounds()
                End If

            Next
            ' The old group image is removed once every element has been redrawn.
            CanvasPP.Children.Remove(selectedElement)



            Dim VecChildren As New List(Of Image)
            Try
                ' Same regrouping as in paste, without the id offset; any exception ends the pass
                ' silently in the empty Catch.
                For ii As Integer = GroupsToPaste.Min To GroupsToPaste.Max
                    Dim drawinggroup As New List(Of DrawingGroup)
                    For Each pe In SelectedPassElements
                        If pe.Groups.Contains(ii) Then
                            For Each pm As UIElement In CanvasPP.Children
                                If TypeOf pm Is Image Then
                                    If UiElementContainsPassElement(pe, CType(CType(DirectCast(pm, Image).Source, DrawingImage).Drawing, DrawingGroup)) Then
                                        If VecChildren.Contains(CType(pm, Image)) = False Then
                                            drawinggroup.Add(CType(DirectCast(pm, Image).Source, DrawingImage).Drawing)
                                            VecChildren.Add(CType(pm, Image))
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next

                    CreateGroup(drawinggroup)
                    drawinggroup.Clear()
                    For Each uiel In VecChildren
                        If CanvasPP.Children.Contains(uiel) Then
                            CanvasPP.Children.Remove(uiel)
                        End If
                    Next
                    VecChildren.Clear()

                Next

            Catch ex As Exception

            End Try
            SelectedPassElements.Clear()
            ' The last canvas child becomes the selection.
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)


            AggiornaInterfaccia()

            UpdateRuler()
            UNDO = True

            ' Tab out of the height box sends focus to the width box; DoEvents between the steps
            ' lets the dispatcher process each focus change, and Handled stops the default Tab
            ' move.
            If e.Key = Key.Tab And sender.name.ToString.ToUpper.Contains("HEIGHT") Then
                DoEvents(Me.Dispatcher)
                CType(updGrpWidth, UIElement).Focus()
                DoEvents(Me.Dispatcher)
                updGrpWidth.internalFocus()
                DoEvents(Me.Dispatcher)
                e.Handled = True
            End If
        End If
        ' F1 opens the help page for these boxes.
        If e.Key = Key.F1 Then
            OpenHelp(18)
        End If
    End Sub

End Class
