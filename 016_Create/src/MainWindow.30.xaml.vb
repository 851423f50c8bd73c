' Finishes a resize drag on the canvas: when the resize adorner reports a change, the selected
' pass elements are rebuilt at the new size and position and redrawn. A single selected element is
' fitted straight to the adorner's box. In a multi-selection, each element's size and its offset
' from the selection origin are scaled by the overall stretch, and the redrawn images are then
' merged again by group id. Each element caches its pre-drag sizes and position in its Original*
' fields, which a width of 100000000 marks as empty, and those fields are reset to that marker
' once the element is rebuilt. The z-order, ruler, status bar and keyboard focus are refreshed
' afterwards.
Imports _0_WPFLibrary
Imports _0_WPFLibrary.TrasformGeo
Imports VStudioClass
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Forms
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Runs when the adorner finishes resizing. sender is used late-bound, so it must expose
    ''' isresized, actualsize, previoussize, originalsize and actualposition. Its sizes are in
    ''' canvas units and are turned into real units with XReal/YRealTop against MyPassP's
    ''' dimensions.
    ''' </summary>
    Private Sub ResizeFromAdornerCompleted(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Nothing happens while a cut index is being set or while the cut-index tab is open, not
        ' even the focus and ruler refresh at the end.
        If Not SettingCutIndex AndAlso TabStrumenti.SelectedItem IsNot TabItemCutIndex Then
            If selectedElements.Count >= 1 Then

                ' When the adorner reports no change, the elements are left as they are, but the
                ' refresh steps after this block still run.
                If sender.isresized = True Then
                    ' The drag preview, adorner and selection visuals are removed first, so after
                    ' each redraw the last child of CanvasPP is the element just drawn. Later
                    ' steps rely on this when they index Children(Count - 1).
                    CanvasPP.Children.Remove(movingElement)
                    movingElement = Nothing
                    RimuoviResizingAdorner(selectedElement, False)
                    CanvasPP.Children.Remove(ResizingElement)
                    CanvasPP.Children.Remove(selectedElement)

                    Dim ScaleP As New Point

                    If SelectedPassElements.Count = 1 Then
                        Dim sc As New ScaleTransform
                        ' Step ratio between the adorner's current and previous size in real
                        ' units. For example, a previous width of 200 and an actual width of 300
                        ' give scalex 1.5. It is used only to scale the rotated bounds below.
                        Dim scalex As Double = XReal(sender.actualsize.width, CanvasPP, MyPassP.Width) / XReal(sender.previoussize.width, CanvasPP, MyPassP.Width)
                        Dim scaley As Double = YRealTop(sender.actualsize.height, CanvasPP, MyPassP.Height) / YRealTop(sender.previoussize.height, CanvasPP, MyPassP.Height)
                        sc = New ScaleTransform(scalex, scaley)
                        For Each pe In SelectedPassElements
                            pe.UpdatePositionAndBounds()
                            ' A width of 100000000 marks the Original* fields as empty. The
                            ' pre-resize bounds and position are therefore captured only when the
                            ' cache is empty and are kept across repeated resize steps.
                            If pe.OriginalTopSize.Width = 100000000 Then
                                pe.OriginalTopSize = New Size(pe.TopBounds.Width, pe.TopBounds.Height)
                                pe.OriginalBottomSize = New Size(pe.bottomBounds.Width, pe.bottomBounds.Height)
                                pe.OriginalPosition.X = pe.Position.X
                                pe.OriginalPosition.Y = pe.Position.Y
                            End If

                            Dim largeandsmallsize As Double
                            Dim largeandsmallsizeY As Double
                            ' largeandsmallsize is the gap between the element's top and bottom
                            ' outlines. It comes from the template's own offset when UseSeXSeY is
                            ' set, and otherwise from the difference of the cached top and bottom
                            ' bounds. Assigning Format's string result to a Double rounds the
                            ' value to the settings' format.
                            If pe.ObjTemplate.UseSeXSeY Then
                                largeandsmallsize = Format(pe.ObjTemplate.OffsetGlobalInternalSize.width, VSettings.FormatString)
                                largeandsmallsizeY = Format(pe.ObjTemplate.OffsetGlobalInternalSize.height, VSettings.FormatString)
                            Else
                                largeandsmallsize = Format(XReal(pe.OriginalTopSize.Width - pe.OriginalBottomSize.Width, CanvasPP, MyPassP.Width), VSettings.FormatString)
                                largeandsmallsizeY = Format(YRealTop(pe.OriginalTopSize.Height - pe.OriginalBottomSize.Height, CanvasPP, MyPassP.Height), VSettings.FormatString)
                            End If
                            Dim TwidthP, TheightP As Double
                            ' V000 and Testo templates take the adorner's full size. Other
                            ' templates get the adorner size minus the outline gap, so an adorner
                            ' 300 wide with a gap of 20 gives TwidthP 280.
                            If TypeOf pe.ObjTemplate Is V000 Or TypeOf pe.ObjTemplate Is Testo Then
                                TwidthP = XReal(sender.actualsize.width, CanvasPP, MyPassP.Width)
                                TheightP = YRealTop(sender.actualsize.height, CanvasPP, MyPassP.Height)
                            Else
                                TwidthP = XReal(sender.actualsize.width, CanvasPP, MyPassP.Width) - largeandsmallsize
                                TheightP = YRealTop(sender.actualsize.height, CanvasPP, MyPassP.Height) - largeandsmallsizeY
                            End If

                            ' The new origin is the adorner's position in real coordinates. Y here
                            ' goes through YReal, while the sizes go through YRealTop.
                            ScaleP.X = XReal(sender.actualposition.x, CanvasPP, MyPassP.Width)
                            ScaleP.Y = YReal(sender.actualposition.y, CanvasPP, MyPassP.Height)

                            ' For rotated elements the target size is derived again from geometry.
                            ' The rotated bounds of the last and first PathGeo entries are
                            ' compared to get the outline gap. InscrivedRect then finds the
                            ' unrotated size that fits the scaled rotated box, given the angle and
                            ' the template's (Width + Height) / Width factor.
                            If pe.RotationAngle <> 0 Then
                                Dim Rect As Rect
                                Dim RectRotated As Rect
                                Rect = pe.ObjTemplate.PathGeo(pe.ObjTemplate.PathGeo.Count - 1).bounds
                                RectRotated = GetRotateBound(Rect, pe.RotationAngle)
                                Dim RectRotated2 As Rect
                                Dim Rect2 As Rect
                                Rect2 = pe.ObjTemplate.PathGeo(0).bounds

                                RectRotated2 = GetRotateBound(Rect2, pe.RotationAngle)
                                ' The gap is dropped for UseSeXSeY templates, whose offset is
                                ' subtracted after InscrivedRect instead, and for Testo templates.
                                If pe.ObjTemplate.UseSeXSeY Then
                                    largeandsmallsize = 0.0R
                                    largeandsmallsizeY = 0.0R
                                Else
                                    largeandsmallsize = Math.Abs(RectRotated.Width - RectRotated2.Width)
                                    largeandsmallsizeY = Math.Abs(RectRotated.Height - RectRotated2.Height)
                                End If
                                If TypeOf pe.ObjTemplate Is Testo Then
                                    largeandsmallsize = 0.0R
                                    largeandsmallsizeY = 0.0R
                                End If
                                Dim RectAtOrigin As Size = InscrivedRect(RectRotated.Width * sc.ScaleX - largeandsmallsize, _
                                        RectRotated.Height * sc.ScaleY - largeandsmallsizeY, pe.RotationAngle, _
                                        (pe.ObjTemplate.Width + pe.ObjTemplate.Height) / pe.ObjTemplate.Width)
                                If pe.ObjTemplate.UseSeXSeY Then
                                    TwidthP = RectAtOrigin.Width - pe.ObjTemplate.OffsetGlobalInternalSize.width
                                    TheightP = RectAtOrigin.Height - pe.ObjTemplate.OffsetGlobalInternalSize.height
                                Else
                                    TwidthP = RectAtOrigin.Width
                                    TheightP = RectAtOrigin.Height
                                End If
                            End If

                            ' Both target sizes are rounded to the settings' format before they go
                            ' to ReBuildObjectTemplate.
                            TwidthP = Format(TwidthP, VSettings.FormatString)
                            TheightP = Format(TheightP, VSettings.FormatString)
                            ' Rebuilds the template at the new origin and size. This branch passes
                            ' False and the step ScaleTransform sc, while the multi-selection
                            ' branch passes True and Nothing.
                            ReBuildObjectTemplate(pe.ObjTemplate, False, ScaleP.X, ScaleP.Y, TwidthP, TheightP, True, sc)

                            ' Each aperture's layer, cut type and tool code are collected in order
                            ' so that ReBuild can apply them again to the regenerated apertures.
                            ' They must be read before ReBuild replaces the geometry.
                            Dim sElayer As New List(Of Short)
                            Dim sElev As New List(Of EnumClass.TypeOfCut)
                            Dim sEUtensileCode As New List(Of String)
                            For z As Integer = 0 To pe.Apertures.Count - 1
                                sElayer.Add(pe.Apertures(z).Layer)
                                sElev.Add(pe.Apertures(z).CutType)
                                sEUtensileCode.Add(pe.Apertures(z).UtensileCode)
                            Next
                            pe.ReBuild(pe.ObjTemplate, sElayer, sElev, sEUtensileCode)
                            pe.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            ' Draw leaves the new visual as the last canvas child. That child is
                            ' moved to ScaleP so a rotated element lands where the adorner was
                            ' dropped, and its bounds are then refreshed from that placement.
                            If pe.RotationAngle <> 0 Then
                                PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), ScaleP)
                                pe.UpdatePositionAndBounds()
                                ' A V000 made of one figure with one segment has its rotation
                                ' cleared once it is rebuilt. In this branch that can only happen
                                ' to elements that were rotated.
                                If pe.TemplateCode = "V000" Then
                                    If CType(pe.ObjTemplate, V000).PathGeo(0).Figures.Count = 1 Then
                                        If CType(pe.ObjTemplate, V000).PathGeo(0).Figures(0).Segments.Count = 1 Then
                                            pe.RotationAngle = 0
                                        End If
                                    End If
                                End If
                            End If
                            ' The cache is reset to the empty marker so the next resize captures
                            ' fresh bounds, and the original position is synced to the new one.
                            pe.OriginalTopSize = New Size(100000000, 100000000)
                            pe.OriginalBottomSize = New Size(100000000, 100000000)
                            pe.OriginalPosition.X = pe.Position.X
                            pe.OriginalPosition.Y = pe.Position.Y
                        Next

                    Else
                        Dim cpe As Integer = 0
                        ' Called with the selection before any rebuild; GroupsToPaste is read
                        ' afterwards by the regrouping loop.
                        FillGroupsToPaste(SelectedPassElements)

                        ' ScaleFactorX/Y measure the total stretch from the adorner's original
                        ' size, not the last step. For example, an original width of 100 and an
                        ' actual width of 250 give 2.5. The factor is applied to each element's
                        ' cached width and to its offset from the selection origin.
                        Dim WidthInternal As Double = Format(XReal(sender.originalsize.width, CanvasPP, MyPassP.Width), VSettings.FormatString)
                        Dim HeightInternal As Double = Format(YRealTop(sender.originalsize.height, CanvasPP, MyPassP.Height), VSettings.FormatString)
                        Dim ScaleFactorX As Double = (XReal(sender.actualsize.width, CanvasPP, MyPassP.Width) / WidthInternal)
                        Dim ScaleFactorY As Double = (YRealTop(sender.actualsize.height, CanvasPP, MyPassP.Height) / HeightInternal)
                        Dim sc As New ScaleTransform
                        Dim scalex As Double = XReal(sender.actualsize.width, CanvasPP, MyPassP.Width) / XReal(sender.previoussize.width, CanvasPP, MyPassP.Width)
                        Dim scaley As Double = YRealTop(sender.actualsize.height, CanvasPP, MyPassP.Height) / YRealTop(sender.previoussize.height, CanvasPP, MyPassP.Height)
                        ' With proportional scaling, both the total and the step factors on Y are
                        ' forced to the X value, so the vertical part of the drag is ignored.
                        If ScaleProportional() Then
                            ScaleFactorY = ScaleFactorX
                            scaley = scalex
                        End If
                        sc = New ScaleTransform(scalex, scaley)
                        For Each pe In SelectedPassElements
                            ' Same cache capture as in the single-element branch, so repeated
                            ' steps keep scaling from the pre-drag bounds.
                            If pe.OriginalTopSize.Width = 100000000 Then
                                pe.OriginalTopSize = New Size(pe.TopBounds.Width, pe.TopBounds.Height)
                                pe.OriginalBottomSize = New Size(pe.bottomBounds.Width, pe.bottomBounds.Height)
                                pe.OriginalPosition.X = pe.Position.X
                                pe.OriginalPosition.Y = pe.Position.Y
                            End If

                            Dim largeandsmallsize As Double
                            Dim largeandsmallsizeY As Double
                            If pe.ObjTemplate.UseSeXSeY Then
                                largeandsmallsize = Format(pe.ObjTemplate.OffsetGlobalInternalSize.width, VSettings.FormatString)
                                largeandsmallsizeY = Format(pe.ObjTemplate.OffsetGlobalInternalSize.height, VSettings.FormatString)
                            Else
                                largeandsmallsize = Format(XReal(pe.OriginalTopSize.Width - pe.OriginalBottomSize.Width, CanvasPP, MyPassP.Width), VSettings.FormatString)
                                largeandsmallsizeY = Format(YRealTop(pe.OriginalTopSize.Height - pe.OriginalBottomSize.Height, CanvasPP, MyPassP.Height), VSettings.FormatString)
                            End If
                            Dim Twidth, Theight As Double
                            If TypeOf pe.ObjTemplate Is V000 Or TypeOf pe.ObjTemplate Is Testo Then
                                ' Width is the cached top width less PEN_SIZE, in real units,
                                ' times the total factor. A cached 80 at factor 2.5 becomes 200,
                                ' and for templates other than V000 and Testo the outline gap is
                                ' then subtracted.
                                Twidth = Format(XReal(pe.OriginalTopSize.Width - PEN_SIZE, CanvasPP, MyPassP.Width), VSettings.FormatString) * ScaleFactorX
                                Theight = Format(YRealTop(pe.OriginalTopSize.Height - PEN_SIZE, CanvasPP, MyPassP.Height), VSettings.FormatString) * ScaleFactorY
                            Else
                                Twidth = Format(XReal(pe.OriginalTopSize.Width - PEN_SIZE, CanvasPP, MyPassP.Width), VSettings.FormatString) * ScaleFactorX - largeandsmallsize
                                Theight = Format(YRealTop(pe.OriginalTopSize.Height - PEN_SIZE, CanvasPP, MyPassP.Height), VSettings.FormatString) * ScaleFactorY - largeandsmallsizeY
                            End If

                            ' Each element keeps its relative place: its original offset from
                            ' updPosX/updPosY is scaled and added to the adorner's new position.
                            ' For example, adorner x 50, original x 120, updPosX 100 and factor 2
                            ' give 50 + 20 * 2 = 90. The Text values are converted implicitly, so
                            ' they must be numeric.
                            ScaleP.X = XReal(sender.actualposition.x, CanvasPP, MyPassP.Width) + (pe.OriginalPosition.X - updPosX.Text) * ScaleFactorX
                            ScaleP.Y = YReal(sender.actualposition.y, CanvasPP, MyPassP.Height) + (pe.OriginalPosition.Y - updPosY.Text) * ScaleFactorY
                            ' Rotated elements use the same inscribed-rectangle derivation as the
                            ' single-element branch, with sc holding the step ratio.
                            If pe.RotationAngle <> 0 Then
                                Dim Rect As Rect
                                Dim RectRotated As Rect
                                Rect = pe.ObjTemplate.PathGeo(pe.ObjTemplate.PathGeo.Count - 1).bounds
                                RectRotated = GetRotateBound(Rect, pe.RotationAngle)
                                Dim RectRotated2 As Rect
                                Dim Rect2 As Rect
                                Rect2 = pe.ObjTemplate.PathGeo(0).bounds

                                RectRotated2 = GetRotateBound(Rect2, pe.RotationAngle)
                                If pe.ObjTemplate.UseSeXSeY Then
                                    largeandsmallsize = 0.0R
                                    largeandsmallsizeY = 0.0R
                                Else
                                    largeandsmallsize = Math.Abs(RectRotated.Width - RectRotated2.Width)
                                    largeandsmallsizeY = Math.Abs(RectRotated.Height - RectRotated2.Height)
                                End If
                                If TypeOf pe.ObjTemplate Is Testo Then
                                    largeandsmallsize = 0.0R
                                    largeandsmallsizeY = 0.0R
                                End If
                                Dim RectAtOrigin As Size = InscrivedRect(RectRotated.Width * sc.ScaleX - largeandsmallsize, _
                                        RectRotated.Height * sc.ScaleY - largeandsmallsizeY, pe.RotationAngle, _
                                        (pe.ObjTemplate.Width + pe.ObjTemplate.Height) / pe.ObjTemplate.Width)
                                If pe.ObjTemplate.UseSeXSeY Then
                                    Twidth = RectAtOrigin.Width - pe.ObjTemplate.OffsetGlobalInternalSize.width
                                    Theight = RectAtOrigin.Height - pe.ObjTemplate.OffsetGlobalInternalSize.height
                                Else
                                    Twidth = RectAtOrigin.Width
                                    Theight = RectAtOrigin.Height
                                End If
                            End If

                            Twidth = Format(Twidth, VSettings.FormatString)
                            Theight = Format(Theight, VSettings.FormatString)
                            ' The sizes here already include the total factor, so True is passed
                            ' with no ScaleTransform.
                            ReBuildObjectTemplate(pe.ObjTemplate, True, ScaleP.X, ScaleP.Y, Twidth, Theight, True, Nothing)

                            Dim sElayer As New List(Of Short)
                            Dim sElev As New List(Of EnumClass.TypeOfCut)
                            Dim sEUtensileCode As New List(Of String)
                            For z As Integer = 0 To pe.Apertures.Count - 1
                                sElayer.Add(pe.Apertures(z).Layer)
                                sElev.Add(pe.Apertures(z).CutType)
                                sEUtensileCode.Add(pe.Apertures(z).UtensileCode)
                            Next
                            pe.ReBuild(pe.ObjTemplate, sElayer, sElev, sEUtensileCode)
                            pe.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            ' As in the single branch, the freshly drawn rotated visual, which is
                            ' the last child, is placed at ScaleP before its bounds are read back.
                            If pe.RotationAngle <> 0 Then
                                PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), ScaleP)
                                pe.UpdatePositionAndBounds()
                            End If

                            ' Unlike in the single branch, this check runs for every V000 element,
                            ' whether rotated or not.
                            If pe.TemplateCode = "V000" Then
                                If CType(pe.ObjTemplate, V000).PathGeo(0).Figures.Count = 1 Then
                                    If CType(pe.ObjTemplate, V000).PathGeo(0).Figures(0).Segments.Count = 1 Then
                                        pe.RotationAngle = 0
                                    End If
                                End If

                            End If
                            cpe += 1
                        Next

                        Dim imgTrash As New List(Of System.Windows.Controls.Image)
                        ' Every integer from the smallest to the largest group id is visited. Any
                        ' id with no selected member therefore hands an empty list to CreateGroup.
                        ' Min and Max throw on an empty GroupsToPaste.
                        For i As Integer = GroupsToPaste.Min To GroupsToPaste.Max
                            Dim dg As New List(Of DrawingGroup)
                            For Each passE As PassElement In SelectedPassElements
                                If passE.Groups.Contains(i) Then
                                    ' Canvas images whose DrawingGroup holds a selected element of
                                    ' group i are collected, and imgTrash keeps one image from
                                    ' being claimed twice. Every Image on the canvas must have a
                                    ' DrawingImage source whose Drawing is a DrawingGroup, or the
                                    ' casts throw.
                                    For Each uiel As UIElement In CanvasPP.Children
                                        If TypeOf uiel Is System.Windows.Controls.Image Then
                                            Dim DG2 As DrawingGroup = CType(CType(CType(uiel, System.Windows.Controls.Image).Source, DrawingImage).Drawing, System.Windows.Media.DrawingGroup)
                                            If UiElementContainsPassElement(passE, DG2) AndAlso (imgTrash.Contains(uiel) = False) Then
                                                dg.Add(CType(CType(CType(uiel, System.Windows.Controls.Image).Source, DrawingImage).Drawing, System.Windows.Media.DrawingGroup))
                                                imgTrash.Add(uiel)
                                            End If
                                        End If
                                    Next
                                End If
                            Next

                            ' The collected drawings are merged through CreateGroup, and the
                            ' separate images they came from are then removed. Removal waits until
                            ' the For Each over Children has ended, because changing the
                            ' collection during that loop would break the enumeration.
                            CreateGroup(dg)
                            dg.Clear()
                            For Each img As System.Windows.Controls.Image In imgTrash
                                If CanvasPP.Children.Contains(img) Then CanvasPP.Children.Remove(img)
                            Next

                            imgTrash.Clear()
                        Next

                        ' Caches are reset only after every group has been rebuilt, since the
                        ' grouping loop works from the elements as drawn.
                        For Each v As PassElement In SelectedPassElements
                            v.OriginalTopSize = New Size(100000000, 100000000)
                            v.OriginalBottomSize = New Size(100000000, 100000000)
                            v.OriginalPosition.X = v.Position.X
                            v.OriginalPosition.Y = v.Position.Y
                        Next

                    End If
                    ' Selects the last child of CanvasPP, which is the most recently added visual,
                    ' then resizes and refreshes the interface around it.
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                    AutoSize(False)

                    AggiornaInterfaccia()
                End If
                ' ResizeStart is set back to True whether or not anything was resized, ready for
                ' the next drag.
                ResizeStart = True
                SetZindex()
                UpdateRuler()
                AggiornaStatusBar()
                ' DoEvents pumps the dispatcher so the redraw and layout settle before focus moves
                ' to ScrollView, and pumps it again afterwards so the focus change is processed.
                ' Keyboard focus on the scroll view lets key handling carry on after the drag.
                DoEvents(Dispatcher)
                ScrollView.Focus()
                Keyboard.Focus(ScrollView)
                DoEvents(Dispatcher)
            End If
        End If
    End Sub
End Class
