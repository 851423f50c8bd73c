' Resizes a selected group of pass elements and merges selected pass elements by intersection or
' union on the CanvasPP canvas. Each handler first records an undo step with addStepToUndoRedoList
' and holds UNDO at False while it edits, setting it back to True at the end. The resize handler
' scales every element in SelectedPassElements about the group's left/top edge, then rebuilds the
' canvas images and regroups them by group number. The merge handlers combine the apertures layer
' by layer through MergePathGeo and replace the selection with one new PassElement. The merge
' handlers change nothing if any merged layer comes out empty.
Imports System.Data.OleDb
Imports _0_WPFLibrary

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports System.Windows.Ink
Imports System.Windows.Forms
Imports System.Printing
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Both spin boxes share this handler, and the sender's name tells which one changed. Scale
    ''' factors are the typed size divided by the group's current size, which is read from the first
    ''' selected image's DrawingGroup bounds minus PEN_SIZE. For example, a current width of 200
    ''' with 300 typed gives multWidth = 1.5.
    ''' </summary>
    Private Sub updGrpWidth_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updGrpWidth.ButtonClick, updGrpHeight.ButtonClick
        addStepToUndoRedoList(True)
        UNDO = False
        Dim counterErr As Integer = 0
        Dim newWidth, newHeight As Double
        Dim NewPosition As New System.Windows.Point
        ' Fills GroupsToPaste from the selected elements; the regrouping loop further down
        ' iterates over it.
        FillGroupsToPaste(SelectedPassElements)
        ' Format rounds to VSettings.FormatString and returns a string, which is implicitly
        ' converted back to Double here.
        Dim width_ As Double = Format(XReal(CType(CType(CType(selectedElements(0), System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing, System.Windows.Media.DrawingGroup).Bounds.Width - PEN_SIZE, CanvasPP, MyPassP.Width), VSettings.FormatString)
        Dim height_ As Double = Format(YRealTop(CType(CType(CType(selectedElements(0), System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing, System.Windows.Media.DrawingGroup).Bounds.Height - PEN_SIZE, CanvasPP, MyPassP.Height), VSettings.FormatString)
        Dim multWidth As Double = updGrpWidth.Text / width_
        Dim multHeight As Double = updGrpHeight.Text / height_
        If cbxGroupProportional.IsChecked Then
            ' With proportional scaling, the box that fired sets both factors. updGrpWidth
            ' contains an uppercase "W" and updGrpHeight does not, because Contains is
            ' case-sensitive.
            If sender.name.contains("W") Then
                multHeight = multWidth
            Else
                multWidth = multHeight
            End If
        End If

        For Each el In SelectedPassElements
            el.UpdatePositionAndBounds()
            ' The gap is the width/height difference between the element's top and bottom bounds.
            ' It is subtracted after scaling so that it stays absolute: top width 100, bottom 90,
            ' mult 2 gives 100*2-10 = 190. Testo elements use no gap.
            Dim gapOffX As Double = Format(el.TopBoundsreal.Width - el.bottomBoundsreal.Width, VSettings.FormatString)
            Dim gapOffY As Double = Format(el.TopBoundsreal.Height - el.bottomBoundsreal.Height, VSettings.FormatString)
            If TypeOf el.ObjTemplate Is _0_WPFLibrary.Testo Then
                gapOffX = 0
                gapOffY = 0
            End If

            newWidth = Format(el.TopBoundsreal.Width, VSettings.FormatString) * multWidth - gapOffX
            newHeight = Format(el.TopBoundsreal.Height, VSettings.FormatString) * multHeight - gapOffY

            ' For rotated elements, the gap and size come from the rotated bounds of the last and
            ' first pathgeo entries. InscrivedRect then derives the unrotated size from these, the
            ' angle and the template's (Width+Height)/Width ratio.
            If el.RotationAngle <> 0 Then
                Dim TopBoundsRot As System.Windows.Rect = TrasformGeo.GetRotateBound(el.ObjTemplate.pathgeo(el.ObjTemplate.pathgeo.count - 1).bounds, el.RotationAngle)
                Dim bottomBoundsRot As System.Windows.Rect = TrasformGeo.GetRotateBound(el.ObjTemplate.pathgeo(0).bounds, el.RotationAngle)
                gapOffX = Math.Abs(TopBoundsRot.Width - bottomBoundsRot.Width)
                gapOffY = Math.Abs(TopBoundsRot.Height - bottomBoundsRot.Height)
                If TypeOf el.ObjTemplate Is _0_WPFLibrary.Testo Then
                    gapOffX = 0
                    gapOffY = 0
                End If

                Dim newDim As System.Windows.Size = InscrivedRect(TopBoundsRot.Width * multWidth - gapOffX, TopBoundsRot.Height * multHeight - gapOffY, el.RotationAngle, (el.ObjTemplate.Width + el.ObjTemplate.Height) / el.ObjTemplate.Width)
                newWidth = newDim.Width
                newHeight = newDim.Height

            End If

            ' Each element's offset from the group's left/top edge is scaled. For example, a left
            ' edge of 10, an element X of 30 and mult 1.5 give 10 + 20*1.5 = 40, so the group's
            ' top-left corner stays fixed.
            NewPosition.X = XReal(CType(CType(CType(selectedElements(0), System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing, System.Windows.Media.DrawingGroup).Bounds.Left, CanvasPP, MyPassP.Width) + (el.Position.X - XReal(CType(CType(CType(selectedElements(0), System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing, System.Windows.Media.DrawingGroup).Bounds.Left, CanvasPP, MyPassP.Width)) * multWidth
            NewPosition.Y = YReal(CType(CType(CType(selectedElements(0), System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing, System.Windows.Media.DrawingGroup).Bounds.Top, CanvasPP, MyPassP.Height) + (el.Position.Y - YReal(CType(CType(CType(selectedElements(0), System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing, System.Windows.Media.DrawingGroup).Bounds.Top, CanvasPP, MyPassP.Height)) * multHeight
            ReBuildObjectTemplate(el.ObjTemplate, True, NewPosition.X, NewPosition.Y, newWidth, newHeight, True, New System.Windows.Media.ScaleTransform(multWidth, multHeight))
            ' Per-aperture layer, cut type and tool code are copied out so that ReBuild recreates
            ' the element with the same settings on the rescaled template.
            Dim lstLayercopy As New List(Of System.Int16)
            Dim lstTypeofcutCopy As New List(Of VStudioClass.EnumClass.TypeOfCut)
            Dim lstUtensileCodeCopy As New List(Of String)
            For Ilayer = 0 To el.Apertures.Count - 1
                lstLayercopy.Add(el.Apertures(Ilayer).Layer)
                lstTypeofcutCopy.Add(el.Apertures(Ilayer).CutType)
                lstUtensileCodeCopy.Add(el.Apertures(Ilayer).UtensileCode)
            Next
            el.ReBuild(el.ObjTemplate, lstLayercopy, lstTypeofcutCopy, lstUtensileCodeCopy)
            el.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
            ' Draw appends the new image as the last CanvasPP child. Rotated elements have that
            ' image moved to NewPosition explicitly and their bounds refreshed.
            If el.RotationAngle <> 0 Then
                PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), NewPosition)
                el.UpdatePositionAndBounds()
            End If

            counterErr += 1
        Next
        ' The old selection images are removed only after every element has been redrawn, so
        ' selectedElements(0) is still valid for the bounds reads above.
        For Each Temp In selectedElements
            CanvasPP.Children.Remove(Temp)
        Next
        Dim SelImg As New List(Of System.Windows.Controls.Image)
        Dim group As List(Of System.Windows.Media.DrawingGroup)
        Try
            ' For each group number between GroupsToPaste's Min and Max, every canvas image that
            ' holds a selected element of that group is collected once and passed to CreateGroup.
            ' Those individual images are then taken off the canvas. SelImg prevents an image from
            ' being added twice when several elements share it.
            For gr = GroupsToPaste.Min To GroupsToPaste.Max
                group = New List(Of System.Windows.Media.DrawingGroup)
                For Each pe In SelectedPassElements
                    If pe.Groups.Contains(gr) Then
                        For Each Temp As UIElement In CanvasPP.Children
                            If TypeOf Temp Is System.Windows.Controls.Image Then
                                Dim Grpdr As System.Windows.Media.DrawingGroup = CType(CType(Temp, System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing
                                If UiElementContainsPassElement(pe, Grpdr) Then
                                    If Not (SelImg.Contains(Temp)) Then
                                        group.Add(CType(CType(Temp, System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing)
                                        SelImg.Add(Temp)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                CreateGroup(group)
                group.Clear()
                For Each Temp As System.Windows.Controls.Image In SelImg
                    If CanvasPP.Children.Contains(Temp) Then
                        CanvasPP.Children.Remove(Temp)
                    End If
                Next
                SelImg.Clear()
            Next

        Catch ex As Exception
            ' Any exception in regrouping is swallowed here. An empty GroupsToPaste would make Min
            ' throw, for instance.
            UNDO = True
        End Try

        SelectedPassElements.Clear()
        ' The last canvas child becomes the new selection.
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)

        AggiornaInterfaccia()
        UpdateRuler()
        UNDO = True

    End Sub


    ''' <summary>
    ''' Intersects the selected elements layer by layer. CanMerge must pass first, since the new
    ''' element copies its layer, cut type and tool lists from the first selected element only.
    ''' </summary>
    Private Sub cmdIntersect_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdIntersect.Click
        If CanMerge() = False Then
            MsgBox(MLingua(77, "Figures must have the same number of layer and the same cut type"), MsgBoxStyle.Information)
            Exit Sub
        End If
        ' The adorner is removed before the undo snapshot is taken.
        RimuoviFanAdorner()
        addStepToUndoRedoList(True)
        UNDO = False
        Dim lstPath As New List(Of System.Windows.Media.PathGeometry)
        Dim lstPathgeoVideo As New List(Of System.Windows.Media.PathGeometry)
        Dim lstPathGeo As New List(Of System.Windows.Media.PathGeometry)
        Dim lstPathGeo2 As New List(Of System.Windows.Media.PathGeometry)
        Dim lstApt As New List(Of Apertura)
        lstPathgeoVideo.Clear()
        lstPathGeo2.Clear()
        ' Layers 0 to 8 are tried, up to nine. An element lacking a layer is simply left out of
        ' that layer's merge, and a layer no element has adds no entry. Both the display geometry
        ' (GeoDrawVideo) and the working geometry (GeoDraw) are merged.
        For Beta = 0 To 8
            lstPath.Clear()
            lstPathGeo.Clear()
            For Each Pelement In SelectedPassElements
                If Beta < Pelement.Apertures.Count Then
                    lstPath.Add(Pelement.Apertures(Beta).GeoDrawVideo.Geometry)
                    lstPathGeo.Add(Pelement.Apertures(Beta).GeoDraw.Geometry)
                End If
            Next
            If lstPath.Count > 0 Then
                lstPathgeoVideo.Add(MergePathGeo(lstPath, "I"))
                lstPathGeo2.Add(MergePathGeo(lstPathGeo, "I"))
            End If
        Next
        ' Only the working geometries are checked. If any merged layer has no figures, as when
        ' shapes do not overlap, the selection stays on the canvas unchanged.
        Dim validCrop As Boolean = True
        For Each pth In lstPathGeo2
            If pth.Figures.Count = 0 Then
                validCrop = False
                Exit For
            End If
        Next
        If validCrop Then
            For Each EL In selectedElements
                CanvasPP.Children.Remove(EL)
            Next
            ' The old elements leave MyPassP.PassElements but remain in SelectedPassElements, so
            ' item 0 can still supply the template and aperture data below.
            For Each pe In SelectedPassElements
                MyPassP.PassElements.Remove(pe)
            Next
            ' One -1 entry is added to Distances for each distance on the first element's
            ' template.
            Dim VectorTrans As New V000(lstPathGeo2)
            For alfa = 0 To SelectedPassElements(0).ObjTemplate.distances.count - 1
                VectorTrans.Distances.Add(-1)
            Next
            Dim lstLayerCopy As New List(Of System.Int16)
            For Il As Short = 0 To SelectedPassElements(0).Apertures.Count - 1
                lstLayerCopy.Add(CType(SelectedPassElements(0).Apertures(Il).Layer, System.Int16))
            Next
            Dim lstTypeOfCutCopy As New List(Of VStudioClass.EnumClass.TypeOfCut)
            For Il As Short = 0 To SelectedPassElements(0).Apertures.Count - 1
                lstTypeOfCutCopy.Add(SelectedPassElements(0).Apertures(Il).CutType)
            Next

            Dim lstUtensElCopy As New List(Of String)
            For Il As Short = 0 To SelectedPassElements(0).Apertures.Count - 1
                lstUtensElCopy.Add(SelectedPassElements(0).Apertures(Il).UtensileCode)
            Next
            Dim NewEl As New PassElement(VectorTrans, lstLayerCopy, lstTypeOfCutCopy, lstUtensElCopy)
            ' Unlike the resize handler, the size arguments here come from the updMatW/updMatH
            ' text boxes rather than MyPassP.Width/Height.
            NewEl.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            MyPassP.PassElements.Add(NewEl)
            ' The image just drawn is the last canvas child and becomes the selection.
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
        End If
        CanvasPP.Focus()
        UNDO = True
    End Sub
    ''' <summary>
    ''' Same flow as cmdIntersect_Click, but each layer is merged with MergePathGeo mode "U". A
    ''' union of non-empty layers normally has figures, so the replacement usually goes ahead.
    ''' </summary>
    Private Sub cmdUnion_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdUnion.Click
        If CanMerge() = False Then
            MsgBox(MLingua(77, "Figures must have the same number of layer and the same cut type"), MsgBoxStyle.Information)
            Exit Sub
        End If
        RimuoviFanAdorner()
        addStepToUndoRedoList(True)
        UNDO = False
        Dim lstPath As New List(Of System.Windows.Media.PathGeometry)
        Dim lstPathgeoVideo As New List(Of System.Windows.Media.PathGeometry)
        Dim lstPathGeo As New List(Of System.Windows.Media.PathGeometry)
        Dim lstPathGeo2 As New List(Of System.Windows.Media.PathGeometry)
        Dim lstApt As New List(Of Apertura)
        lstPathgeoVideo.Clear()
        lstPathGeo2.Clear()
        ' As in the intersection, up to nine layers are merged, each from only those elements that
        ' have it.
        For Beta = 0 To 8
            lstPath.Clear()
            lstPathGeo.Clear()
            For Each Pelement In SelectedPassElements
                If Beta < Pelement.Apertures.Count Then
                    lstPath.Add(Pelement.Apertures(Beta).GeoDrawVideo.Geometry)
                    lstPathGeo.Add(Pelement.Apertures(Beta).GeoDraw.Geometry)
                End If
            Next
            If lstPath.Count > 0 Then
                lstPathgeoVideo.Add(MergePathGeo(lstPath, "U"))
                lstPathGeo2.Add(MergePathGeo(lstPathGeo, "U"))
            End If
        Next
        ' The same empty-layer check is used, so a union that yields an empty layer also leaves
        ' the selection untouched.
        Dim validCrop As Boolean = True
        For Each pth In lstPathGeo2
            If pth.Figures.Count = 0 Then
                validCrop = False
                Exit For
            End If
        Next
        If validCrop Then
            For Each EL In selectedElements
                CanvasPP.Children.Remove(EL)
            Next
            For Each pe In SelectedPassElements
                MyPassP.PassElements.Remove(pe)
            Next
            ' The merged working geometries build the new V000. Its Distances are padded with -1
            ' to match the first element's template count.
            Dim VectorTrans As New V000(lstPathGeo2)
            For alfa = 0 To SelectedPassElements(0).ObjTemplate.distances.count - 1
                VectorTrans.Distances.Add(-1)
            Next
            Dim lstLayerCopy As New List(Of System.Int16)
            For Il As Short = 0 To SelectedPassElements(0).Apertures.Count - 1
                lstLayerCopy.Add(CType(SelectedPassElements(0).Apertures(Il).Layer, System.Int16))
            Next
            Dim lstTypeOfCutCopy As New List(Of VStudioClass.EnumClass.TypeOfCut)
            For Il As Short = 0 To SelectedPassElements(0).Apertures.Count - 1
                lstTypeOfCutCopy.Add(SelectedPassElements(0).Apertures(Il).CutType)
            Next

            Dim lstUtensElCopy As New List(Of String)
            For Il As Short = 0 To SelectedPassElements(0).Apertures.Count - 1
                lstUtensElCopy.Add(SelectedPassElements(0).Apertures(Il).UtensileCode)
            Next
            Dim NewEl As New PassElement(VectorTrans, lstLayerCopy, lstTypeOfCutCopy, lstUtensElCopy)
            NewEl.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            MyPassP.PassElements.Add(NewEl)

            ' The merged element's image, drawn last, is selected, and focus then returns to the
            ' canvas.
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
        End If

        CanvasPP.Focus()
        UNDO = True
    End Sub

End Class
