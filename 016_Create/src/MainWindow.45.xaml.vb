' Resizes every selected shape on the drawing canvas to one width and height chosen in a dialog,
' by deleting the selection and rebuilding each shape at the new size. changeDimensionsMulti
' copies the selected PassElements, deletes them, and draws a replacement for each one, centred on
' the old bounds, then copies rotation, mirroring, cut index, oval overcut and group membership
' across. Shapes with template code TESTO, V000 or C000 are rebuilt through their own template
' objects, and all other shapes go through DrawChosenTemplate. The canvas images of each group
' index are then merged with CreateGroup, the new children are reselected and the labels are
' refreshed. The global DynamicOutside setting stays off and the UNDO flag stays False for the
' whole run, and both are restored at the end.
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports _0_WPFLibrary.EvalGeometricBounds
Imports VStudioClass.EnumClass
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Threading.DispatcherPriority
Imports MyTextBox
Imports pco
Imports _0_WPFLibrary
Imports _0_WPFLibrary.V000
Imports VStudioClass
Imports sw = System.Windows
Imports shh = System.Windows.Shapes
Imports Converter = SharpVectors.Converters
Imports Create.MathUtil
Imports System.Printing
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Windows.Documents
Imports Create.ComandiBase
Imports Create.PrintGeneral
Imports Create.PrintBase


Partial Public Class MainWindow
    Inherits System.Windows.Window

    'lista da usare nella funzione che permette di gestire la creazione e posizionamento di figure allineate centro a centro, eguale dimensione e distanziate fra loro

    Private Sub changeDimensionsMulti()

        ' The old DynamicOutside value is kept here and written back after the dialog, both when
        ' the user confirms and when the user cancels.
        Dim oldDI As Boolean = VariabiliGlobali.VSettings.DynamicOutside
        VariabiliGlobali.VSettings.DynamicOutside = False


        ' The undo step is recorded before anything is deleted, so it holds the state before the
        ' resize. UNDO then stays False until the last line of the method.
        addStepToUndoRedoList(True)
        VariabiliGlobali.UNDO = False

        'controllo che tutte le figure siano uguali e se non lo sonon inizializzo il valore dell'altezza e della larghezza a 0
        Dim W As Double = 0
        Dim H As Double = 0

        Dim WTrue, HTrue As Boolean

        WTrue = True
        HTrue = True

        ' This needs at least one selected element, because index 0 is read with no check. The
        ' first element's size is the reference that the others are compared against.
        W = SelectedPassElements(0).ObjTemplate.width
        H = SelectedPassElements(0).ObjTemplate.height

        ' This copy of the selection is what the rebuild loop walks after the delete, so the loop
        ' works from the selection as it stood before cmdElimina_Click ran.
        Dim SelectedPassElementsList As New List(Of PassElement)


        For Each pe As PassElement In SelectedPassElements

            SelectedPassElementsList.Add(pe)

            If pe.ObjTemplate.width <> W Then
                WTrue = False
            End If

            If pe.ObjTemplate.height <> H Then
                HTrue = False
            End If

        Next

        ' A dimension that differs anywhere in the selection is sent to the dialog as 0. For
        ' example, widths 50, 50 and 80 with heights all 30 give W = 0 and H = 30.
        If WTrue = False Or HTrue = False Then
            If WTrue = False Then
                W = 0
            End If

            If HTrue = False Then
                H = 0
            End If
        End If

        ' The dialog is preloaded with the common size, and after ShowDialog its w and h fields
        ' hold the size the user chose.
        Dim frmSize As New frmChangeSize


        frmSize.w = W
        frmSize.h = H

        frmSize.ShowDialog()


        ' The method rebuilds shapes only when the dialog reports ok. On cancel it skips straight
        ' to restoring DynamicOutside and refreshing labels.
        If frmSize.ok = True Then

            ' The selected shapes are removed first, and each one is then redrawn from the data
            ' kept in SelectedPassElementsList.
            cmdElimina_Click(Me, Nothing)
            ' Children left after the delete. The end reselects every child added after this, the
            ' new shapes or the group images that replace them.
            Dim baseCount As Integer = CanvasPP.Children.Count

            Dim NewObj As New List(Of PassElement)

            For Each pe As PassElement In SelectedPassElementsList

                ' Only the three codes TESTO, V000 and C000 have their own rebuild branch below.
                ' The comparison ignores case because of ToUpper.
                If pe.TemplateCode.ToUpper() <> "TESTO" And pe.TemplateCode.ToUpper() <> "V000" And pe.TemplateCode.ToUpper() <> "C000" Then

                    ' The bounds are refreshed before the top-left corner is read from the first
                    ' aperture's geometry, so the corner reflects the current position.
                    pe.UpdatePositionAndBounds()

                    Dim TopLeftCorner As New Point

                    TopLeftCorner = New Point With {
                        .X = TrasformGeo.FiguresBound(pe.Apertures(0).GeoDraw.Geometry, 0).Left,
                        .Y = TrasformGeo.FiguresBound(pe.Apertures(0).GeoDraw.Geometry, 0).Top
                    }

                    ' The layer, tool and cut type of each aperture are kept in aperture order, so
                    ' the new shape gets the same settings per aperture. The template distances
                    ' are copied as well.
                    Dim ListLayer As New List(Of Short)
                    Dim ListCutType As New List(Of TypeOfCut)
                    Dim ListUtensil As New List(Of String)
                    Dim ListDist As New List(Of Double)
                    For Each ap As Apertura In pe.Apertures
                        ListLayer.Add(ap.Layer)
                        ListUtensil.Add(ap.UtensileCode)
                        ListCutType.Add(ap.CutType)
                    Next
                    For Each Disit As Double In pe.ObjTemplate.distances
                        ListDist.Add(Disit)
                    Next


                    ' The code from here on treats the last entry of PassElements and the last
                    ' canvas child as the shape that DrawChosenTemplate has just drawn.
                    DrawChosenTemplate(pe.TemplateCode, frmSize.w, frmSize.h, TopLeftCorner, ListLayer, ListCutType, ListUtensil, ListDist)

                    ' This centres the new shape inside the old bounds. For example, an old Left
                    ' of 100 and Width of 80 with a new Width of 40 gives xd = 100 + (80 - 40) / 2
                    ' = 120. The same is done vertically.
                    Dim xd As Double = (pe.TopBoundsreal.Left + ((pe.TopBoundsreal.Width - VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).TopBoundsreal.Width) / 2))
                    Dim yd As Double = (pe.TopBoundsreal.Top + ((pe.TopBoundsreal.Height - VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).TopBoundsreal.Height) / 2))

                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), New Point(xd, yd))

                    VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = pe.Groups

                    ' A rotated shape is rotated after centring and then moved to the old top-left
                    ' corner, which replaces the centred position.
                    If pe.RotationAngle <> 0 Then
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).RotationAngle = pe.RotationAngle
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Rotate(pe.RotationAngle)
                        PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), TopLeftCorner)
                    End If
                    ' Mirroring is applied again as a geometry operation, and the flag is set so
                    ' the new shape reports the same state as the old one.
                    If pe.VMirrored Then
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Mirror("V")
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).VMirrored = True
                    End If
                    If pe.OMirrored Then
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Mirror("O")
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OMirrored = True
                    End If

                    VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = pe.CutIndex
                    VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = pe.OvalOvercut


                    ' Every branch adds its new shape to NewObj and copies Groups, so all shapes
                    ' take part in group rebuilding.
                    NewObj.Add(VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1))
                    AggiornaInterfaccia()

                Else
                    ' V000 keeps its template. A clone is redrawn at the new size instead of being
                    ' rebuilt from its code.
                    If pe.TemplateCode.ToUpper() = "V000" Then
                        pe.UpdateTemplateGeometry()

                        Dim Rectic As New V000
                        Rectic = pe.ObjTemplate.clone
                        Rectic.Position = pe.Position
                        ' Redraw is given the dialog size directly, while the clone keeps the old
                        ' Position.
                        Rectic.Redraw(frmSize.w, frmSize.h)

                        Dim ListLayer As New List(Of Short)
                        Dim ListCutType As New List(Of TypeOfCut)
                        Dim ListUtensil As New List(Of String)
                        Dim ListDist As New List(Of Double)
                        For Each ap As Apertura In pe.Apertures
                            ListLayer.Add(ap.Layer)
                            ListUtensil.Add(ap.UtensileCode)
                            ListCutType.Add(ap.CutType)
                        Next
                        For Each Disit As Double In pe.ObjTemplate.distances
                            ListDist.Add(Disit)
                        Next


                        ' Built from a clone of the old template, set to the new width and height,
                        ' at the old position, with the old per-aperture layers, cut types and tools.
                        Dim ResultNEW As New PassElement(Rectic, ListLayer, ListCutType, ListUtensil)

                        ' Draw adds the shape to CanvasPP before it is added to PassElements, so
                        ' both lists end with this shape when the centring below reads their last
                        ' entries.
                        ResultNEW.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)

                        VariabiliGlobali.MyPassP.PassElements.Add(ResultNEW)

                        Dim xd As Double = (pe.TopBoundsreal.Left + ((pe.TopBoundsreal.Width - VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).TopBoundsreal.Width) / 2))
                        Dim yd As Double = (pe.TopBoundsreal.Top + ((pe.TopBoundsreal.Height - VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).TopBoundsreal.Height) / 2))

                        PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), New Point(xd, yd))


                        ' In this branch only the RotationAngle value is copied from the old
                        ' shape.
                        If pe.RotationAngle <> 0 Then
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).RotationAngle = pe.RotationAngle
                        End If

                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = pe.CutIndex
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = pe.OvalOvercut
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = pe.Groups

                        NewObj.Add(VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1))
                    End If


                    ' TESTO is scaled from its cloned template rather than redrawn at a given
                    ' size.
                    If pe.TemplateCode.ToUpper() = "TESTO" Then
                        pe.UpdateTemplateGeometry()

                        Dim TopLeftCorner As New Point

                        TopLeftCorner = New Point With {
                            .X = TrasformGeo.FiguresBound(pe.Apertures(0).GeoDraw.Geometry, 0).Left,
                            .Y = TrasformGeo.FiguresBound(pe.Apertures(0).GeoDraw.Geometry, 0).Top
                        }

                        ' The top-left corner is read after UpdateTemplateGeometry, and it is used
                        ' again only when the text is rotated.
                        Dim NewTesto As New Testo
                        NewTesto = pe.ObjTemplate.clone
                        NewTesto.Position = pe.Position


                        Dim ListLayer As New List(Of Short)
                        Dim ListCutType As New List(Of TypeOfCut)
                        Dim ListUtensil As New List(Of String)
                        Dim ListDist As New List(Of Double)
                        For Each ap As Apertura In pe.Apertures
                            ListLayer.Add(ap.Layer)
                            ListUtensil.Add(ap.UtensileCode)
                            ListCutType.Add(ap.CutType)
                        Next
                        For Each Disit As Double In pe.ObjTemplate.distances
                            ListDist.Add(Disit)
                        Next


                        ' Scalatura e riposizionamento

                        With NewTesto
                            Dim TextW As Double = pe.TopBoundsreal.Width
                            Dim TextH As Double = pe.TopBoundsreal.Height

                            ' The scale factors are the ratio of the requested size to the old
                            ' bounds. An old width of 50 with a requested width of 100 gives a
                            ' factor of 2 on X, and a requested value of 0 gives a factor of 0.
                            Dim Zoom As New ScaleTransform(frmSize.w / TextW, frmSize.h / TextH)
                            .Scale(Zoom)
                        End With

                        Dim ResultNEW As New PassElement(NewTesto, ListLayer, ListCutType, ListUtensil)

                        ResultNEW.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)


                        ' For text, mirroring is applied after Draw, on the new PassElement itself
                        ' and before it is added to PassElements.
                        If pe.VMirrored Then
                            ResultNEW.Mirror("V")
                            ResultNEW.VMirrored = True
                        End If
                        If pe.OMirrored Then
                            ResultNEW.Mirror("O")
                            ResultNEW.OMirrored = True
                        End If


                        VariabiliGlobali.MyPassP.PassElements.Add(ResultNEW)

                        ' The centring uses the scaled text's bounds against the old bounds, in
                        ' the same way as the other branches.
                        Dim xd As Double = (pe.TopBoundsreal.Left + ((pe.TopBoundsreal.Width - VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).TopBoundsreal.Width) / 2))
                        Dim yd As Double = (pe.TopBoundsreal.Top + ((pe.TopBoundsreal.Height - VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).TopBoundsreal.Height) / 2))


                        PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), New Point(xd, yd))

                        If pe.RotationAngle <> 0 Then
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).RotationAngle = pe.RotationAngle
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Rotate(pe.RotationAngle)
                            'riposiziona la figura nella poszione corretta
                            PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), TopLeftCorner)
                        End If

                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = pe.CutIndex
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = pe.OvalOvercut
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = pe.Groups

                        NewObj.Add(VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1))

                    End If


                    ' C000 is built fresh from the new width and height, the old top-left corner,
                    ' the old distances and the four C999 parts of the old template.
                    If pe.TemplateCode.ToUpper() = "C000" Then


                        'Trovo il punto piu in alto a sx e lo stiro dentro altezza e larghezza assegnata

                        Dim TopLeftCorner As New Point With {
                            .X = pe.Apertures(0).GeoDraw.Geometry.Bounds.Left,
                            .Y = pe.Apertures(0).GeoDraw.Geometry.Bounds.Top
                        }

                        Dim ListLayer As New List(Of Short)
                        Dim ListCutType As New List(Of TypeOfCut)
                        Dim ListUtensil As New List(Of String)
                        Dim ListDist As New List(Of Double)
                        For Each ap As Apertura In pe.Apertures
                            ListLayer.Add(ap.Layer)
                            ListUtensil.Add(ap.UtensileCode)
                            ListCutType.Add(ap.CutType)
                        Next
                        For Each Disit As Double In pe.ObjTemplate.distances
                            ListDist.Add(Disit)
                        Next

                        ' The four C999 parts are taken from the old template and passed unchanged
                        ' into the new C000.
                        Dim cA1 As C999 = pe.ObjTemplate.c1
                        Dim cA2 As C999 = pe.ObjTemplate.c2
                        Dim cA3 As C999 = pe.ObjTemplate.c3
                        Dim cA4 As C999 = pe.ObjTemplate.c4

                        ' The third argument is one more than the number of distances, so two
                        ' stored distances pass 3.
                        Dim ris As New C000(frmSize.w, frmSize.h, ListDist.Count + 1, ListDist, TopLeftCorner.X, TopLeftCorner.Y, cA1, cA2, cA3, cA4)

                        Dim ResultNEW As New PassElement(ris, ListLayer, ListCutType, ListUtensil)

                        ' Here the mirror flags are set before Draw, and Mirror is not called as
                        ' it is in the other branches.
                        ResultNEW.VMirrored = pe.VMirrored
                        ResultNEW.OMirrored = pe.OMirrored

                        ResultNEW.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)

                        VariabiliGlobali.MyPassP.PassElements.Add(ResultNEW)

                        Dim xd As Double = (pe.TopBoundsreal.Left + ((pe.TopBoundsreal.Width - VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).TopBoundsreal.Width) / 2))
                        Dim yd As Double = (pe.TopBoundsreal.Top + ((pe.TopBoundsreal.Height - VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).TopBoundsreal.Height) / 2))


                        PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), New Point(xd, yd))


                        If pe.RotationAngle <> 0 Then
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).RotationAngle = pe.RotationAngle
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Rotate(pe.RotationAngle)
                        End If
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = pe.CutIndex
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = pe.OvalOvercut
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = pe.Groups

                        NewObj.Add(VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1))
                        AggiornaInterfaccia()
                    End If

                End If


            Next

            ' FillGroupsToPaste is given the new shapes, and the loop below reads the group
            ' indices from GroupsToPaste, from its lowest value to its highest. An index in that
            ' range that no new shape belongs to still reaches CreateGroup with an empty list.
            FillGroupsToPaste(NewObj)
            Dim DrawImageToRemove As New List(Of Controls.Image)
            ' An exception anywhere in the grouping, such as a canvas Image whose Source is not a
            ' DrawingImage holding a DrawingGroup, ends the processing of all remaining indices
            ' with no message. Deselection and reselection still run after it.
            Try
                For IndexGroups As Integer = GroupsToPaste.Min To GroupsToPaste.Max
                    Dim Group As New List(Of DrawingGroup)
                    For Each el In NewObj
                        If el.Groups.Contains(IndexGroups) Then


                            ' For each new shape in the current group, every canvas Image is
                            ' checked, and UiElementContainsPassElement decides whether its
                            ' drawing belongs to that shape.
                            For Each element As UIElement In CanvasPP.Children
                                If TypeOf element Is Controls.Image Then
                                    Dim DGToAdd As DrawingGroup = CType(CType(CType(element, Controls.Image).Source, DrawingImage).Drawing, DrawingGroup)
                                    If UiElementContainsPassElement(el, DGToAdd) Then
                                        ' This check stops an image that matches more than one
                                        ' shape of the group from being added to the group twice.
                                        If Not DrawImageToRemove.Contains(element) Then
                                            Group.Add(CType(CType(element, Controls.Image).Source, DrawingImage).Drawing)
                                            DrawImageToRemove.Add(CType(element, Controls.Image))
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next

                    'riordino gli elementi disegnandoli dal più grande al più piccolo
                    Group.Sort(Function(ui1 As DrawingGroup, ui2 As DrawingGroup) (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo((ui2.Bounds.Width * ui2.Bounds.Height)))

                    ' The sort orders drawings by bounds area from smallest to largest, and the
                    ' reverse puts the largest first. Areas of 400, 100 and 900 end up as 900,
                    ' 400, 100.
                    Group.Reverse()

                    ' The source images are removed from the canvas only after CreateGroup has
                    ' received their drawings.
                    CreateGroup(Group)

                    Group.Clear()

                    ' The Contains check skips any image that is already gone from the canvas.
                    For Each Elem As Controls.Image In DrawImageToRemove
                        If CanvasPP.Children.Contains(Elem) Then
                            CanvasPP.Children.Remove(Elem)
                        End If
                    Next
                    DrawImageToRemove.Clear()


                Next

            Catch ex As Exception

            End Try

            ' Every child added to the canvas since baseCount is reselected, which covers both the
            ' new shapes and the group images that replaced them.
            DeselectAll()

            ' Index 1 is the last child, so this reselects the children added since baseCount.
            For index As Integer = 1 To CanvasPP.Children.Count - baseCount Step 1
                ' For example, with baseCount 10 and 13 children, index runs from 1 to 3 and
                ' selects children 12, 11 and 10.
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - index), False)
            Next
        End If

        ' This runs whether or not the dialog was confirmed, so DynamicOutside always returns to
        ' its value from before the call.
        VariabiliGlobali.VSettings.DynamicOutside = oldDI

        ' Labels are refreshed for all canvas images, not only for the rebuilt ones.
        Dim Elements As New List(Of UIElement)

        For Each element As UIElement In CanvasPP.Children
            If TypeOf element Is Controls.Image Then
                Elements.Add(element)
            End If
        Next

        RefreshLabel(Elements)

        ' UNDO is turned back on only here, after all deletion, drawing and grouping is finished.
        VariabiliGlobali.UNDO = True

    End Sub

End Class
