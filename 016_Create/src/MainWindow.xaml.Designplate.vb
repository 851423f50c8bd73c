' Handles a resize drag from the selection adorner by rebuilding and redrawing each selected pass
' element at the new size and position. The sender supplies the original, previous and actual
' sizes and the actual position; these are converted with XReal, YRealTop and YReal against
' CanvasPP and MyPassP. A single selection is scaled step by step. A multiple selection is scaled
' against the size at the start of the drag, and its canvas images are then merged back into
' groups. On the first event of a drag, the overlay labels are removed and one undo step is
' recorded. The ResizingElement preview is replaced on every event, and the dimensions label is
' refreshed.
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Media
Imports _0_WPFLibrary
Imports _0_WPFLibrary.ListConverter
Imports System.Windows
Imports SharpVectors.Renderers.Wpf
Imports System.Threading.Thread
Imports SharpVectors.Dom.Svg
Imports SharpVectors.Converters
Imports FileTypes = Microsoft.Win32
Imports System.Math
Imports Urna
Imports VStudioClass

Partial Public Class MainWindow

    ''' <summary>
    ''' Resizing is skipped while a cut index is being set or the cut index tab is selected.
    ''' Otherwise the adorner's proportional flag is synchronised with ScaleProportional() before
    ''' any sizes are read.
    ''' </summary>
    Private Sub ResizeFromAdorner(sender As Object, e As RoutedEventArgs)
        'Eccezione solo per Elemento modificabile
        If Not SettingCutIndex AndAlso TabStrumenti.SelectedItem IsNot TabItemCutIndex Then
            sender.proportional = ScaleProportional()
            If selectedElements.Count >= 1 Then
                ' ResizeStart is true only on the first event of a drag, so the labels are removed
                ' and the undo snapshot is taken once, before any geometry changes, and not on
                ' every mouse move.
                If ResizeStart Then
                    RimuoviLabelAdorner(selectedElement)
                    RimuoviMeasureLabelAdorner(selectedElement)
                    addStepToUndoRedoList(True)
                    ResizeStart = False
                End If
                Dim RelativeOrienter As New Point
                ' The preview drawn by the previous event is removed before redrawing, so only one
                ' copy of the resized element is on the canvas.
                CanvasPP.Children.Remove(ResizingElement)
                If SelectedPassElements.Count = 1 Then
                    Dim newscale As New ScaleTransform
                    ' This is an incremental scale, actual size over previous size. For example,
                    ' if XReal gives 200 for the previous width and 250 for the actual width,
                    ' ScaleX is 1.25.
                    newscale = New ScaleTransform(XReal(sender.actualsize.width, CanvasPP, MyPassP.Width) / XReal(sender.previoussize.width, CanvasPP, MyPassP.Width), YRealTop(sender.actualsize.height, CanvasPP, MyPassP.Height) / YRealTop(sender.previoussize.height, CanvasPP, MyPassP.Height))
                    For Each PsElement In SelectedPassElements
                        PsElement.UpdatePositionAndBounds()
                        ' While the width still equals 100000000, the element's original top and
                        ' bottom sizes and position are captured from its current bounds. This
                        ' happens once, before the first rebuild.
                        If PsElement.OriginalTopSize.Width = 100000000 Then
                            PsElement.OriginalTopSize = New Size(PsElement.TopBounds.Width, PsElement.TopBounds.Height)
                            PsElement.OriginalBottomSize = New Size(PsElement.bottomBounds.Width, PsElement.bottomBounds.Height)
                            PsElement.OriginalPosition.X = PsElement.Position.X
                            PsElement.OriginalPosition.Y = PsElement.Position.Y
                        End If
                        Dim dopX, dopy, Ndopx, Ndopy As New Double
                        If PsElement.ObjTemplate.UseSeXSeY Then
                            ' Format returns text, and assigning it back to a Double rounds the
                            ' offset to the precision of VSettings.FormatString.
                            dopX = Format(PsElement.ObjTemplate.OffsetGlobalInternalSize.width, VSettings.FormatString)
                            dopy = Format(PsElement.ObjTemplate.OffsetGlobalInternalSize.height, VSettings.FormatString)
                        Else
                            ' Without SeXSeY, the offset is the real-unit difference between the
                            ' original top and bottom bounds.
                            dopX = Format(XReal(PsElement.OriginalTopSize.Width - PsElement.OriginalBottomSize.Width, CanvasPP, MyPassP.Width), VSettings.FormatString)
                            dopy = Format(YRealTop(PsElement.OriginalTopSize.Height - PsElement.OriginalBottomSize.Height, CanvasPP, MyPassP.Height), VSettings.FormatString)
                        End If
                        ' V000 and Testo templates take the full adorner size. Other templates
                        ' subtract the offset. For example, a real width of 300 with dopX 20 gives
                        ' Ndopx 280.
                        If TypeOf PsElement.ObjTemplate Is V000 Or TypeOf PsElement.ObjTemplate Is Testo Then
                            Ndopx = XReal(sender.actualsize.width, CanvasPP, MyPassP.Width)
                            Ndopy = YRealTop(sender.actualsize.height, CanvasPP, MyPassP.Height)
                        Else
                            Ndopx = XReal(sender.actualsize.width, CanvasPP, MyPassP.Width) - dopX
                            Ndopy = YRealTop(sender.actualsize.height, CanvasPP, MyPassP.Height) - dopy
                        End If
                        Dim pos As New Point(XReal(sender.actualposition.x, CanvasPP, MyPassP.Width), YReal(sender.actualposition.y, CanvasPP, MyPassP.Height))
                        If PsElement.RotationAngle <> 0 Then
                            ' For rotated elements, the offsets are recomputed from the rotated
                            ' bounds of the last and first path geometries. The target size comes
                            ' from InscrivedRect applied to the scaled outer bound, replacing the
                            ' values computed above.
                            Dim mainbound As Rect = TrasformGeo.GetRotateBound(PsElement.ObjTemplate.pathgeo(PsElement.ObjTemplate.pathgeo.count - 1).bounds, PsElement.RotationAngle)
                            Dim Objbound As Rect = TrasformGeo.GetRotateBound(PsElement.ObjTemplate.pathgeo(0).bounds, PsElement.RotationAngle)
                            If PsElement.ObjTemplate.UseSeXSeY Then
                                dopX = 0
                                dopy = 0
                            Else
                                dopX = Abs(mainbound.Width - Objbound.Width)
                                dopy = Abs(mainbound.Height - Objbound.Height)
                            End If
                            If TypeOf PsElement.ObjTemplate Is Testo Then
                                dopX = 0
                                dopy = 0
                            End If
                            ' The last argument is (Width + Height) / Width of the template,
                            ' passed as the ratio InscrivedRect works with.
                            Dim dimension = InscrivedRect((mainbound.Width) * newscale.ScaleX - dopX, (mainbound.Height) * newscale.ScaleY - dopy, PsElement.RotationAngle, (PsElement.ObjTemplate.Width + PsElement.ObjTemplate.Height) / PsElement.ObjTemplate.Width)
                            If PsElement.ObjTemplate.UseSeXSeY Then
                                Ndopx = dimension.Width - PsElement.ObjTemplate.OffsetGlobalInternalSize.width
                                Ndopy = dimension.Height - PsElement.ObjTemplate.OffsetGlobalInternalSize.height
                            Else
                                Ndopx = dimension.Width
                                Ndopy = dimension.Height
                            End If
                        End If
                        ' Both sizes are rounded to the display format before the rebuild, so the
                        ' template and the label use the same values.
                        Ndopx = Format(Ndopx, VSettings.FormatString)
                        Ndopy = Format(Ndopy, VSettings.FormatString)
                        ' The False flag here differs from the True used in the multi-selection
                        ' branch. newscale passes the incremental step.
                        ReBuildObjectTemplate(PsElement.ObjTemplate, False, pos.X, pos.Y, Ndopx, Ndopy, True, newscale)
                        ' Layers, cut types and tool codes are copied in aperture order, so
                        ' ReBuild can reassign them to the apertures of the rebuilt template by
                        ' index.
                        Dim Stlayers As New List(Of Short)
                        Dim stcut As New List(Of EnumClass.TypeOfCut)
                        Dim stutensile As New List(Of String)
                        For ae As Integer = 0 To PsElement.Apertures.Count - 1
                            Stlayers.Add(PsElement.Apertures(ae).Layer)
                            stcut.Add(PsElement.Apertures(ae).CutType)
                            stutensile.Add(PsElement.Apertures(ae).UtensileCode)
                        Next
                        PsElement.ReBuild(PsElement.ObjTemplate, Stlayers, stcut, stutensile)

                        PsElement.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                        ' Draw appends to CanvasPP.Children, so the last child is the freshly
                        ' drawn element. It becomes the new preview and is raised to Z index 10000
                        ' above the other elements.
                        ResizingElement = CanvasPP.Children(CanvasPP.Children.Count - 1)
                        Panel.SetZIndex(ResizingElement, 10000)
                        ' Rotated elements and V000 templates are placed explicitly at pos, and
                        ' their bounds are refreshed afterwards.
                        If PsElement.RotationAngle <> 0 Or PsElement.TemplateCode.ToUpper = "V000" Then
                            PosizionaUiEl(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), pos)
                            PsElement.UpdatePositionAndBounds()
                        End If
                        ' The label shows the rounded size just computed for this element.
                        dopStretchDimension.Content = Lingua.MLingua(48, "Dimensions : ") + Format(Ndopx, VSettings.FormatString) + " x " + Format(Ndopy, VSettings.FormatString)
                    Next
                Else
                    'Memorizzo i gruppi da inviare in primo piano
                    Dim groupsToTop = 0
                    'Eseguo per ogni elemento selezionato la ReBuild e Draw
                    FillGroupsToPaste(SelectedPassElements)

                    ' The original adorner size, minus PEN_SIZE and rounded, is the base for the
                    ' cumulative scale used to size every element in the group.
                    Dim largh As Double = Format(XReal(sender.originalsize.width - PEN_SIZE, CanvasPP, MyPassP.Width), VSettings.FormatString)
                    Dim alt As Double = Format(YRealTop(sender.originalsize.height - PEN_SIZE, CanvasPP, MyPassP.Height), VSettings.FormatString)
                    ' NewscalX and NewscalY are cumulative factors (actual over original).
                    ' newscalStepX and newscalStepY are incremental factors (actual over
                    ' previous). The first pair sizes and places the elements; the second feeds
                    ' the ScaleTransform and the rotated-bound calculation.
                    Dim NewscalX As Double = XReal(sender.actualsize.width - PEN_SIZE, CanvasPP, MyPassP.Width) / largh
                    Dim NewscalY As Double = YRealTop(sender.actualsize.height - PEN_SIZE, CanvasPP, MyPassP.Height) / alt

                    Dim newscaletransform As New ScaleTransform
                    Dim newscalStepX As Double = (XReal(sender.actualsize.width - PEN_SIZE, CanvasPP, MyPassP.Width) / XReal(sender.previoussize.width - PEN_SIZE, CanvasPP, MyPassP.Width))
                    Dim newscalStepY As Double = (YRealTop(sender.actualsize.height - PEN_SIZE, CanvasPP, MyPassP.Height) / YRealTop(sender.previoussize.height - PEN_SIZE, CanvasPP, MyPassP.Height))
                    ' In proportional mode the X factors are copied to Y, so the group keeps its
                    ' aspect ratio whatever the vertical drag.
                    If ScaleProportional() Then
                        NewscalY = NewscalX
                        newscalStepY = newscalStepX
                    End If
                    newscaletransform = New ScaleTransform(newscalStepX, newscalStepY)
                    For Each PsElement In SelectedPassElements
                        If PsElement.OriginalTopSize.Width = 100000000 Then
                            PsElement.OriginalTopSize = New Size(PsElement.TopBounds.Width, PsElement.TopBounds.Height)
                            PsElement.OriginalBottomSize = New Size(PsElement.bottomBounds.Width, PsElement.bottomBounds.Height)
                            PsElement.OriginalPosition.X = PsElement.Position.X
                            PsElement.OriginalPosition.Y = PsElement.Position.Y
                        End If
                        Dim dopX, dopy, Ndopx, Ndopy As Double
                        If PsElement.ObjTemplate.UseSeXSeY Then
                            dopX = Format(PsElement.ObjTemplate.OffsetGlobalInternalSize.width, VSettings.FormatString)
                            dopy = Format(PsElement.ObjTemplate.OffsetGlobalInternalSize.height, VSettings.FormatString)
                        Else
                            dopX = Format(XReal(PsElement.OriginalTopSize.Width - PsElement.OriginalBottomSize.Width, CanvasPP, MyPassP.Width), VSettings.FormatString)
                            dopy = Format(YRealTop(PsElement.OriginalTopSize.Height - PsElement.OriginalBottomSize.Height, CanvasPP, MyPassP.Height), VSettings.FormatString)
                        End If
                        If TypeOf PsElement.ObjTemplate Is V000 Or TypeOf PsElement.ObjTemplate Is Testo Then
                            ' Each element's size is its original real size scaled by the
                            ' cumulative factor, not its current size, so rounding does not
                            ' accumulate across drag events.
                            Ndopx = Format(XReal(PsElement.OriginalTopSize.Width - PEN_SIZE, CanvasPP, MyPassP.Width), VSettings.FormatString) * NewscalX
                            Ndopy = Format(YRealTop(PsElement.OriginalTopSize.Height - PEN_SIZE, CanvasPP, MyPassP.Height), VSettings.FormatString) * NewscalY
                        Else
                            Ndopx = Format(XReal(PsElement.OriginalTopSize.Width - PEN_SIZE, CanvasPP, MyPassP.Width), VSettings.FormatString) * NewscalX - dopX
                            Ndopy = Format(YRealTop(PsElement.OriginalTopSize.Height - PEN_SIZE, CanvasPP, MyPassP.Height), VSettings.FormatString) * NewscalY - dopy
                        End If
                        ' Each element keeps its offset from the selection origin in updPosX and
                        ' updPosY, scaled by the cumulative factor. For example, with a selection
                        ' origin of 100, an element at 130, NewscalX 2 and a new adorner X of 90,
                        ' pos.X is 90 + 30 * 2 = 150.
                        Dim pos As New Point(XReal(sender.actualposition.x, CanvasPP, MyPassP.Width) + (PsElement.OriginalPosition.X - updPosX.Text) * NewscalX, YReal(sender.actualposition.y, CanvasPP, MyPassP.Height) + (PsElement.OriginalPosition.Y - updPosY.Text) * NewscalY)
                        If PsElement.RotationAngle <> 0 Then
                            ' This is the same rotated-bound calculation as in the single-element
                            ' branch, here driven by the incremental step transform.
                            Dim mainbound As Rect = TrasformGeo.GetRotateBound(PsElement.ObjTemplate.pathgeo(PsElement.ObjTemplate.pathgeo.count - 1).bounds, PsElement.RotationAngle)
                            Dim Objbound As Rect = TrasformGeo.GetRotateBound(PsElement.ObjTemplate.pathgeo(0).bounds, PsElement.RotationAngle)
                            If PsElement.ObjTemplate.UseSeXSeY Then
                                dopX = 0
                                dopy = 0
                            Else
                                dopX = Abs(mainbound.Width - Objbound.Width)
                                dopy = Abs(mainbound.Height - Objbound.Height)
                            End If
                            If TypeOf PsElement.ObjTemplate Is Testo Then
                                dopX = 0
                                dopy = 0
                            End If
                            Dim dimension = InscrivedRect(mainbound.Width * newscaletransform.ScaleX - dopX, mainbound.Height * newscaletransform.ScaleY - dopy, PsElement.RotationAngle, (PsElement.ObjTemplate.Width + PsElement.ObjTemplate.Height) / PsElement.ObjTemplate.Width)
                            If PsElement.ObjTemplate.UseSeXSeY Then
                                Ndopx = dimension.Width - PsElement.ObjTemplate.OffsetGlobalInternalSize.width
                                Ndopy = dimension.Height - PsElement.ObjTemplate.OffsetGlobalInternalSize.height
                            Else
                                Ndopx = dimension.Width
                                Ndopy = dimension.Height
                            End If
                        End If
                        ' The rebuild receives True here and the incremental transform.
                        ReBuildObjectTemplate(PsElement.ObjTemplate, True, pos.X, pos.Y, Ndopx, Ndopy, True, newscaletransform)
                        Dim Stlayers As New List(Of Short)
                        Dim stcut As New List(Of EnumClass.TypeOfCut)
                        Dim stutensile As New List(Of String)
                        ' Aperture properties are captured by index before ReBuild, as in the
                        ' single-element branch.
                        For ae As Integer = 0 To PsElement.Apertures.Count - 1
                            Stlayers.Add(PsElement.Apertures(ae).Layer)
                            stcut.Add(PsElement.Apertures(ae).CutType)
                            stutensile.Add(PsElement.Apertures(ae).UtensileCode)
                        Next
                        PsElement.ReBuild(PsElement.ObjTemplate, Stlayers, stcut, stutensile)
                        PsElement.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                        ' Only rotated elements are moved explicitly to pos after drawing.
                        If PsElement.RotationAngle <> 0 Then
                            PosizionaUiEl(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), pos)
                            PsElement.UpdatePositionAndBounds()
                        End If
                        groupsToTop += 1
                    Next

                    'Lista temporanea che mi serve in After Paint
                    Dim GroupsToDeletePsElement As New List(Of Image)
                    'Elimino i gruppi dopo averne creato uno nuovo
                    For ie As Integer = GroupsToPaste.Min To GroupsToPaste.Max
                        Dim GroupsDrawingInGroup As New List(Of DrawingGroup)
                        ' Every Image on the canvas whose drawing contains a selected element of
                        ' group ie is collected once. The check against GroupsToDeletePsElement
                        ' stops an image shared by several elements from being added twice.
                        For Each PsElement As PassElement In SelectedPassElements
                            If PsElement.Groups.Contains(ie) Then
                                For Each Child As UIElement In CanvasPP.Children
                                    If TypeOf Child Is Image Then
                                        Dim childDrawing As DrawingGroup = CType(CType(CType(Child, Image).Source, DrawingImage).Drawing, DrawingGroup)
                                        If UiElementContainsPassElement(PsElement, childDrawing) AndAlso Not GroupsToDeletePsElement.Contains(CType(Child, Image)) Then

                                            GroupsDrawingInGroup.Add(CType(CType(CType(Child, Image).Source, DrawingImage).Drawing, DrawingGroup))
                                            GroupsToDeletePsElement.Add(CType(Child, Image))
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        ' The collected drawings form a new group first. Only then are the images
                        ' that supplied them removed from the canvas, and the lists are cleared
                        ' for the next id.
                        CreateGroup(GroupsDrawingInGroup)
                        GroupsDrawingInGroup.Clear()
                        For Each Child As Image In GroupsToDeletePsElement
                            If CanvasPP.Children.Contains(Child) Then CanvasPP.Children.Remove(Child)
                        Next
                        GroupsToDeletePsElement.Clear()
                    Next

                    ' After regrouping, the last canvas child becomes the new preview. Its drawing
                    ' bounds, minus PEN_SIZE and converted to real units, give the dimensions
                    ' shown in the label.
                    ResizingElement = CanvasPP.Children.Item(CanvasPP.Children.Count - 1)
                    Dim bounds As Rect = DrGr(ResizingElement).Bounds
                    Dim dimX As Double = XReal(bounds.Width - PEN_SIZE, CanvasPP, MyPassP.Width)
                    bounds = DrGr(ResizingElement).Bounds
                    Dim dimY As Double = YRealTop(bounds.Height - PEN_SIZE, CanvasPP, MyPassP.Height)
                    dopStretchDimension.Content = Lingua.MLingua(48, "Dimensions : ") + Format(dimX, VSettings.FormatString) + " x " + Format(dimY, VSettings.FormatString)

                End If
            End If
        End If
    End Sub
End Class
