' Code-behind handlers for a window that edits elements on a canvas: toolbar toggles for the
' reference layer, the selection mode and zoom, plus undo, redo and vertical mirroring. Undo and
' redo share the step index ActualUndoStep, the flags AfterUndo and AfterRedo, and the list
' ListForUndoRedo. Each restore rebuilds the canvas in the same order: save the guide lines, clear
' the canvas and selections, redraw a copy of every stored element, regroup the images, then
' refresh the border, size, guides, interface, labels and wireframe. Mirroring changes the live
' elements, writes the results back into their real-unit geometry and then restores the previous
' selection.
Imports System.Windows.Controls.Primitives
Imports System.Printing
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Xml.Serialization
Imports System.Windows.Shapes
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports VStudioClass.EnumClass
Imports _0_WPFLibrary


''' <summary>
''' Logica di interazione per MainWindow.xaml
''' </summary>
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' The button's Tag is uppercased before the comparison, so "multi" and "Multi" pick the same
    ''' action; a Tag matching none of the three values changes nothing, but the interface is still
    ''' refreshed.
    ''' </summary>
    Private Sub cmdChangeLayerMulti_Click(sender As Object, e As RoutedEventArgs) Handles cmdChangeLayerMulti.Click
        If cmdChangeLayerMulti.Tag.toupper = "MULTI" Then
            changeLayersMulti()
        ElseIf cmdChangeLayerMulti.Tag.toupper = "MULTITESTO" Then
            changeLayersMultiTesto()
        ElseIf cmdChangeLayerMulti.Tag.toupper = "MULTICLIPART" Then
            changeLayersMultiClipArt()
        End If
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' A standard wheel notch has a Delta of 120, so one notch moves the zoom by 0.12; a negative
    ''' Delta zooms out, and the slider keeps the value inside its Minimum and Maximum.
    ''' </summary>
    Private Sub sldZoom_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles sldZoom.MouseWheel
        sldZoom.Value += e.Delta / 1000
    End Sub

    ''' <summary>
    ''' Scrolling over the canvas drives the same slider, so both controls zoom identically.
    ''' </summary>
    Private Sub canvaspp_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles CanvasPP.MouseWheel
        sldZoom.Value += e.Delta / 1000
    End Sub

    ''' <summary>
    ''' Checked means the Top layer is the reference: only the top-side position controls stay
    ''' visible, and the Unchecked handler mirrors this for Bottom. Hidden keeps each control's
    ''' layout space, so the two sets can swap without moving the rest of the panel.
    ''' </summary>
    Private Sub cmdReferencedLayer_Checked(sender As Object, e As RoutedEventArgs) Handles cmdReferencedLayer.Checked
        Dim uri As New Uri("immagini\top.ico", UriKind.Relative)
        imgRefLayer.Source = New BitmapImage(uri)
        VSettings.ReferencedLayer = "Top"

        updPosXBottom.Visibility = Windows.Visibility.Hidden
        updPosYBottom.Visibility = Windows.Visibility.Hidden
        updPosUBottom.Visibility = Windows.Visibility.Hidden
        updPosRBottom.Visibility = Windows.Visibility.Hidden

        updPosX.Visibility = Windows.Visibility.Visible
        updPosY.Visibility = Windows.Visibility.Visible
        updPosU.Visibility = Windows.Visibility.Visible
        updPosR.Visibility = Windows.Visibility.Visible

        ' The ruler is redrawn because the reference layer has changed.
        UpdateRuler()
    End Sub

    Private Sub cmdReferencedLayer_Unchecked(sender As Object, e As RoutedEventArgs) Handles cmdReferencedLayer.Unchecked
        Dim uri As New Uri("immagini\bottom.ico", UriKind.Relative)
        imgRefLayer.Source = New BitmapImage(uri)
        VSettings.ReferencedLayer = "Bottom"


        updPosXBottom.Visibility = Windows.Visibility.Visible
        updPosYBottom.Visibility = Windows.Visibility.Visible
        updPosUBottom.Visibility = Windows.Visibility.Visible
        updPosRBottom.Visibility = Windows.Visibility.Visible

        updPosX.Visibility = Windows.Visibility.Hidden
        updPosY.Visibility = Windows.Visibility.Hidden
        updPosU.Visibility = Windows.Visibility.Hidden
        updPosR.Visibility = Windows.Visibility.Hidden

        UpdateRuler()
    End Sub


#Region "Selection Mode"
    ''' <summary>
    ''' The toggle stores the selection mode as a one-letter code, "C" when checked and "I" when
    ''' unchecked, and swaps the icon to match.
    ''' </summary>
    Private Sub cmdCont_Checked(sender As Object, e As RoutedEventArgs) Handles cmdCont.Checked
        Dim uri As New Uri("immagini\contains.ico", UriKind.Relative)
        ContainsImage.Source = New BitmapImage(uri)
        VSettings.SelectionMode = "C"
    End Sub

    Private Sub cmdCont_Unchecked(sender As Object, e As RoutedEventArgs) Handles cmdCont.Unchecked
        Dim uri As New Uri("immagini\intersect.ico", UriKind.Relative)
        ContainsImage.Source = New BitmapImage(uri)
        VSettings.SelectionMode = "I"
    End Sub

#End Region

    ''' <summary>
    ''' Restores the snapshot at ActualUndoStep, then moves the index back one. For example, with
    ''' three stored steps and the index at 2, an undo restores step 2 and leaves the index at 1,
    ''' and the next undo restores step 1 and leaves it at 0.
    ''' </summary>
    Private Sub cmdUndo_Click(sender As Object, e As RoutedEventArgs) Handles cmdUndo.Click
        '-1000 è il valore nullo rappresentato da ListOfUndoSteps.Count che viene definito dopo il "done" e serve come recovery
        If ActualUndoStep = -1000 Then ActualUndoStep = ListForUndoRedo.Count - 1

        ' After a redo that ran past the end, the index equals the list's Count, so it is pulled
        ' back to the last valid slot.
        If ActualUndoStep >= ListForUndoRedo.Count Then ActualUndoStep -= 1

        ' A redo leaves the index on the step now shown, so one extra step back is needed to reach
        ' the earlier state. Without a preceding undo or redo, the current state is first handed
        ' to addStepToUndoRedoList.
        If AfterRedo = True Then
            ActualUndoStep -= 1
            AfterRedo = False
        ElseIf AfterUndo = False Then
            addStepToUndoRedoList(False)
        End If


#Region "Eliminazione Elementi UI"

        Dim ListOfImages As List(Of Image)
        Dim ListOfUiElements As List(Of UIElement)

        ' A negative index means every stored step has been used, so the canvas is left untouched.
        If ActualUndoStep < 0 Then
            MsgBox(Lingua.MLingua(75, "No more undo step"), MsgBoxStyle.Information)
            Exit Sub
        End If

        ' Guide lines are saved before the canvas is cleared, because clearing discards them. The
        ' first 13 characters of a line's tag are kept as they are, and the remainder is read as a
        ' screen coordinate and turned into real units: Y for tags containing "T" or "B", X for
        ' all others.
        ListOfGuideLines.Clear()
        For Each ob In CanvasPP.Children
            If TypeOf (ob) Is Line Then
                If Not ob.tag Is Nothing Then
                    Dim temp As String
                    If ob.tag.ToString.Contains("T") Or ob.tag.ToString.Contains("B") Then
                        temp = ob.tag.ToString.Substring(0, 13) & YReal(CDbl(ob.tag.ToString.Substring(13)), CanvasPP, MyPassP.Height)
                    Else
                        temp = ob.tag.ToString.Substring(0, 13) & XReal(CDbl(ob.tag.ToString.Substring(13)), CanvasPP, MyPassP.Width)
                    End If
                    ListOfGuideLines.Add(temp)
                End If
            End If
        Next

        ' The canvas, both selection lists and the element list are emptied, so the redraw starts
        ' only from the snapshot.
        CanvasPP.Children.Clear()
        selectedElements.Clear()
        SelectedPassElements.Clear()
        MyPassP.PassElements.Clear()


        ' The stored elements are never placed on the canvas. Each one is rebuilt from a clone of
        ' its template plus per-aperture layer codes, cut types and tool codes, so later edits
        ' cannot change the snapshot.
        For Each pl In ListForUndoRedo(ActualUndoStep).PassElements

            Dim ListOfCodes As New List(Of Short)
            Dim ListOfTypes As New List(Of TypeOfCut)
            Dim ListOfUtensils As New List(Of String)

            With pl
                For i = 0 To .Apertures.Count - 1
                    ListOfCodes.Add(CType(.Apertures(i).Layer, Short))
                    ListOfTypes.Add(.Apertures(i).CutType)
                    ListOfUtensils.Add(.Apertures(i).UtensileCode)
                Next
                ' The snapshot's position, bounds and template geometry are refreshed before its
                ' template is cloned.
                pl.UpdatePositionAndBounds()
                pl.UpdateTemplateGeometry()

                Dim objTemplate = .ObjTemplate.clone

                Dim PL2 As New PassElement(objTemplate, ListOfCodes, ListOfTypes, ListOfUtensils)
                PL2.RotationAngle = pl.RotationAngle
                PL2.InfoLabel = pl.InfoLabel
                PL2.CutIndex = pl.CutIndex
                PL2.OvalOvercut = pl.OvalOvercut

                ' Group numbers are copied one by one, so the new element receives its own list
                ' with the same values.
                For i = 0 To pl.Groups.Count - 1
                    PL2.Groups.Add(pl.Groups(i))
                Next

                Dim ListOfTempGeo As New List(Of System.Windows.Media.PathGeometry)

                MyPassP.PassElements.Add(PL2)
                ' Draw appends the element's image as the last canvas child, and that last child
                ' is the one moved for rotated elements.
                PL2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)

                ' Rotated elements are placed at the position stored in the snapshot, and their
                ' bounds are then recomputed.
                If Not PL2.RotationAngle = 0 Then
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), pl.Position)
                    PL2.UpdatePositionAndBounds()

                End If
            End With
        Next

        FillGroupsToPaste(MyPassP.PassElements)

        ListOfImages = New List(Of Image)
        Try
            ' Each group number from the smallest to the largest is processed in turn. Images
            ' whose drawing contains an element of that group are collected once each, and an
            ' image that holds elements from several groups joins only the first group that finds
            ' it.
            For ng = GroupsToPaste.Min To GroupsToPaste.Max
                Dim listOfGroups As New List(Of DrawingGroup)
                For Each po As PassElement In MyPassP.PassElements
                    If po.Groups.Contains(ng) Then
                        For Each el As UIElement In CanvasPP.Children
                            If TypeOf (el) Is Image Then
                                Dim cast As DrawingGroup = DirectCast(CType(el, Image).Source, DrawingImage).Drawing
                                If UiElementContainsPassElement(po, cast) = True Then
                                    If ListOfImages.Contains(CType(el, Image)) = False Then
                                        listOfGroups.Add(CType(CType(el, Image).Source, DrawingImage).Drawing)
                                        ListOfImages.Add(el)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next

                ' Drawings are sorted by bounding area and then reversed, so CreateGroup receives
                ' the largest one first.
                listOfGroups.Sort(Function(ui1 As System.Windows.Media.DrawingGroup, ui2 As System.Windows.Media.DrawingGroup) (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo(ui2.Bounds.Width * ui2.Bounds.Height))
                listOfGroups.Reverse()

                CreateGroup(listOfGroups)
                listOfGroups.Clear()

                ' The single images now held by the group are removed, so they are not drawn
                ' twice.
                For Each img As Image In ListOfImages
                    If CanvasPP.Children.Contains(img) Then
                        CanvasPP.Children.Remove(img)
                    End If
                Next
                ListOfImages.Clear()
            Next
        Catch ex As Exception
        End Try


        SetBorder()


        ' The index moves back only after a successful restore, and AfterUndo lets the next redo
        ' know it must skip ahead two steps.
        ActualUndoStep -= 1
        AfterUndo = True

        AutoSize(False)
        DrawGuideLinesAfterPassepartoutResize()
        AggiornaInterfaccia()

#End Region

#Region "Ricreazione Elementi UI"


        ' Labels are refreshed for the images left on the canvas after grouping.
        ListOfUiElements = New List(Of UIElement)
        For Each ob As UIElement In CanvasPP.Children
            If TypeOf (ob) Is Image Then
                ListOfUiElements.Add(ob)
            End If
        Next

        RefreshLabel(ListOfUiElements)

        RedrawAllforWireFrame()

#End Region

    End Sub

    ''' <summary>
    ''' Moves the index forward and rebuilds the canvas from that snapshot using the same steps as
    ''' undo. After an undo, the index sits one below the step on screen, so it jumps by 2. For
    ''' example, if an undo restored step 1 and left the index at 0, redo restores step 2.
    ''' </summary>
    Private Sub cmdRedo_Click(sender As Object, e As RoutedEventArgs) Handles cmdRedo.Click


        If ListForUndoRedo.Count = 0 Then
            MsgBox(Lingua.MLingua(75, "No More ReDo Step"), MsgBoxStyle.Information)
            Exit Sub
        End If


#Region "Step List Management"
        If AfterUndo = False Then
            ActualUndoStep += 1
        Else
            ActualUndoStep += 2
            AfterUndo = False
        End If
        AfterRedo = True

        ' An index outside the list is parked at Count, and the next undo's clamp pulls it back to
        ' the last step.
        If ActualUndoStep >= ListForUndoRedo.Count Or ActualUndoStep < 0 Then
            ActualUndoStep = ListForUndoRedo.Count
            MsgBox(Lingua.MLingua(75, "No More ReDo Step"), MsgBoxStyle.Information)
            Exit Sub
        End If
#End Region

#Region "Eliminazione Elementi UI"

        Dim ListOfImages As List(Of Image)
        Dim ListOfUiElements As List(Of UIElement)

        ListOfGuideLines.Clear()
        For Each ob In CanvasPP.Children
            If TypeOf (ob) Is Line Then
                If Not ob.tag Is Nothing Then
                    Dim temp As String
                    If ob.tag.ToString.Contains("T") Or ob.tag.ToString.Contains("B") Then
                        temp = ob.tag.ToString.Substring(0, 13) & YReal(CDbl(ob.tag.ToString.Substring(13)), CanvasPP, MyPassP.Height)
                    Else
                        temp = ob.tag.ToString.Substring(0, 13) & XReal(CDbl(ob.tag.ToString.Substring(13)), CanvasPP, MyPassP.Width)
                    End If
                    ListOfGuideLines.Add(temp)
                End If
            End If
        Next

        CanvasPP.Children.Clear()
        selectedElements.Clear()
        SelectedPassElements.Clear()
        MyPassP.PassElements.Clear()


        ' Unlike undo, the stored element's bounds and template geometry are not refreshed here
        ' before its template is cloned.
        For Each pl In ListForUndoRedo(ActualUndoStep).PassElements

            Dim ListOfCodes As New List(Of Short)
            Dim ListOfTypes As New List(Of TypeOfCut)
            Dim ListOfUtensils As New List(Of String)

            With pl
                For i = 0 To .Apertures.Count - 1
                    ListOfCodes.Add(CType(.Apertures(i).Layer, Short))
                    ListOfTypes.Add(.Apertures(i).CutType)
                    ListOfUtensils.Add(.Apertures(i).UtensileCode)
                Next

                Dim objTemplate = .ObjTemplate.clone

                Dim PL2 As New PassElement(objTemplate, ListOfCodes, ListOfTypes, ListOfUtensils)
                PL2.RotationAngle = pl.RotationAngle
                PL2.InfoLabel = pl.InfoLabel
                PL2.CutIndex = pl.CutIndex
                PL2.OvalOvercut = pl.OvalOvercut

                For i = 0 To pl.Groups.Count - 1
                    PL2.Groups.Add(pl.Groups(i))
                Next

                Dim ListOfTempGeo As New List(Of System.Windows.Media.PathGeometry)

                MyPassP.PassElements.Add(PL2)
                PL2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)

                If Not PL2.RotationAngle = 0 Then
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), pl.Position)
                    PL2.UpdatePositionAndBounds()

                End If
            End With
        Next

        FillGroupsToPaste(MyPassP.PassElements)

        ListOfImages = New List(Of Image)
        Try
            ' Same grouping as in undo: each group's images are merged largest first, and the
            ' single images are then removed.
            For ng = GroupsToPaste.Min To GroupsToPaste.Max
                Dim listOfGroups As New List(Of DrawingGroup)
                For Each po As PassElement In MyPassP.PassElements
                    If po.Groups.Contains(ng) Then
                        For Each el As UIElement In CanvasPP.Children
                            If TypeOf (el) Is Image Then
                                Dim cast As DrawingGroup = DirectCast(CType(el, Image).Source, DrawingImage).Drawing
                                If UiElementContainsPassElement(po, cast) = True Then
                                    If ListOfImages.Contains(CType(el, Image)) = False Then
                                        listOfGroups.Add(CType(CType(el, Image).Source, DrawingImage).Drawing)
                                        ListOfImages.Add(el)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                listOfGroups.Sort(Function(ui1 As System.Windows.Media.DrawingGroup, ui2 As System.Windows.Media.DrawingGroup) (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo(ui2.Bounds.Width * ui2.Bounds.Height))
                listOfGroups.Reverse()

                CreateGroup(listOfGroups)
                listOfGroups.Clear()

                For Each img As Image In ListOfImages
                    If CanvasPP.Children.Contains(img) Then
                        CanvasPP.Children.Remove(img)
                    End If
                Next
                ListOfImages.Clear()
            Next
        Catch ex As Exception
        End Try

        SetBorder()

        AutoSize(False)
        DrawGuideLinesAfterPassepartoutResize()
        AggiornaInterfaccia()

#End Region

#Region "Ricreazione Elementi UI"


        ListOfUiElements = New List(Of UIElement)
        For Each ob As UIElement In CanvasPP.Children
            If TypeOf (ob) Is Image Then
                ListOfUiElements.Add(ob)
            End If
        Next

        RefreshLabel(ListOfUiElements)

        RedrawAllforWireFrame()

#End Region
    End Sub

    ''' <summary>
    ''' A step is recorded before anything changes, and UNDO stays False until the mirror is
    ''' complete.
    ''' </summary>
    Private Sub cmdMirrV_Click(sender As Object, e As RoutedEventArgs) Handles cmdMirrV.Click
        addStepToUndoRedoList(True)
        UNDO = False


        ' deltaY1 is the screen Y of the top of the selection, and deltaY is the screen Y of its
        ' midline.
        Dim deltaY1 As Double = YVideo(MultiSelectBound(False).Top, CanvasPP, MyPassP.Height)

        Dim deltaY As Double = YVideo((MultiSelectBound(False).Top + MultiSelectBound(False).Bottom) / 2, CanvasPP, MyPassP.Height)
        ' The selection is copied because it is rebuilt after DeselectAll, and the copy is what
        ' gets reselected.
        Dim ListofSElement As New List(Of UIElement)
        For Each el In selectedElements
            ListofSElement.Add(el)
        Next

        For Each el As UIElement In selectedElements


            ' New top for the element. For example, with deltaY1 = 100, deltaY = 200 and a drawing
            ' whose bounds end at 250, U = 100 + (200 - 250) = 50.
            Dim U As Double = deltaY1 + (deltaY - FunzioniGrafiche.DrGr(el).Bounds.Bottom)
            TrasformGeo.Mirror(FunzioniGrafiche.DrGr(el), deltaY1, "Verticale")
            Canvas.SetTop(el, U)

            ' Each element whose geometry sits in this image has its real-unit aperture geometry
            ' rebuilt from the mirrored screen geometry.
            For Each pl In MyPassP.PassElements
                If UiElementContainsPassElement(pl, FunzioniGrafiche.DrGr(el)) Then

                    For i = 0 To pl.Apertures.Count - 1
                        pl.Apertures(i).GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(pl.Apertures(i).GeoDrawVideo.Geometry, CanvasPP, MyPassP.Width, MyPassP.Height)
                        ' For the "V000" template, compared case-insensitively, the template's own
                        ' paths are also replaced, so a later clone copies the mirrored shape.
                        If pl.TemplateCode.ToUpper = "V000" Then
                            pl.ObjTemplate.pathgeo(i) = pl.Apertures(i).GeoDraw.Geometry
                        End If
                    Next

                    pl.UpdatePositionAndBounds()
                    ' The flag is inverted rather than set, so mirroring twice brings it back to
                    ' its first value.
                    pl.VMirrored = Not pl.VMirrored
                    PosizionaUiEl(el, pl.Position)

                End If
            Next
        Next


        ' The saved elements are selected again, so the same selection stays active after the
        ' mirror.
        DeselectAll()
        For Each el In ListofSElement
            SelectUIElement(el, False)
        Next

        AggiornaInterfaccia()

        AutoSize(False)
        UNDO = True
    End Sub


End Class
