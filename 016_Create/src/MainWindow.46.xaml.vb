Imports System.Net.Mail
Imports System.Text.RegularExpressions

Imports _0_WPFLibrary
Imports VStudioClass
Imports Microsoft.Win32

Imports System.Windows.Threading

Imports System.Windows.Markup
Imports System.Runtime.Serialization.Formatters.Binary

Imports SharpVectors.Renderers.Wpf
Imports SharpVectors.Converters
Imports System.Printing

Imports SharpVectors.Renderers
Imports System.Math
Imports System.Windows.Interop
Imports MyTextBox
Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub changeToolsMulti()
        ' DynamicOutside is turned off for the whole operation and restored from pr whether or not
        ' the dialog was confirmed.
        Dim pr As Boolean = VariabiliGlobali.VSettings.DynamicOutside
        VariabiliGlobali.VSettings.DynamicOutside = False

        ' The undo snapshot is taken before anything changes. UNDO then stays False until the end
        ' of the method, covering the deletion and rebuild below.
        Me.addStepToUndoRedoList(True)
        VariabiliGlobali.UNDO = False

        ' The selection must hold at least one element, and its first element must have at least
        ' one aperture, or this indexing throws.
        Dim pm As String = SelectedPassElements(0).Apertures(0).UtensileCode

        'Se gli utensili non sono uguali
        For Each pres In SelectedPassElements
            For Each gp In pres.Apertures
                ' Both loops stop at the first aperture whose tool differs from the first one. In
                ' that case the dialog is offered the default tool instead.
                If Not gp.UtensileCode = pm Then
                    pm = ""
                    Exit For
                End If
            Next
            If pm = "" Then Exit For
        Next

        'Se gli utesili non sono uguali vanno sostituiti con quelli di default
        If pm = "" Then
            pm = GetDefautlToolCode()
        End If

        Dim frmScelta As New SceltaTool
        frmScelta.SceltaToolMulti = True
        frmScelta.OldTool = pm
        frmScelta.TipoDiTaglio = ""
        frmScelta.ShowDialog()

        ' When the dialog returns no code, nothing is rebuilt, but the undo step recorded above
        ' remains.
        If frmScelta.ChosenCode <> "" Then

            'Scorro le gli utensili delle aperture dei PassElement e controllo
            'che siano tutti compatibili con quello preso a uno a uno
            Dim oneOfThemISNotCompatible As Boolean = False
            Dim tt As EnumClass.TypeOfCut
            For Each pres In SelectedPassElements
                For Each gp In pres.Apertures
                    If Not IsCorrectTypeOfCut(frmScelta.ChosenCode, gp.CutType) Then
                        ' If even one aperture in the whole selection rejects the chosen tool,
                        ' every aperture of every element gets this cut type, including the
                        ' compatible ones. The tool is looked up by the part of the code before
                        ' the first "-", and ElementAt(0) throws if that tool lists no cut types.
                        tt = Val(GetToolByCode(frmScelta.ChosenCode.Split("-")(0)).TypesOfCut.ElementAt(0))
                        oneOfThemISNotCompatible = True
                        Exit For
                    End If
                Next
                If oneOfThemISNotCompatible = True Then Exit For
            Next

            'Salva i vecchi PassElement
            Dim OldPassElements As New List(Of PassElement)
            ' The references are copied so that the loop below does not depend on
            ' SelectedPassElements after the deletion.
            For Each pres In SelectedPassElements
                OldPassElements.Add(pres)
            Next

            'Elimina i PassElement selezionati
            cmdElimina_Click(Me, Nothing)
            ' zz is counted after cmdElimina_Click runs. At the end, every canvas child added after
            ' it is reselected, which relies on the rebuilt pieces, or the group images that
            ' replace them, having been appended to the canvas last.
            Dim zz As Integer = CanvasPP.Children.Count

            Dim NewPassElements As New List(Of PassElement)

            'Ricostruisco i tasselli sul piano, basandosi su quelli vecchi che
            'devo eliminare
            For Each el In OldPassElements

                'Larghezza e altezza del tassello
                Dim objWidth As Double = el.ObjTemplate.width
                Dim objHeight As Double = el.ObjTemplate.height

                'Aggiorno dei fore che ho modificato
                el.UpdatePositionAndBounds()

                Dim dx As New Point
                ' The top-left corner of the last aperture's bounds is the anchor used both to
                ' rebuild the template and to reposition a rotated image.
                Dim elementBound As Rect = TrasformGeo.FiguresBound(el.Apertures(el.Apertures.Count - 1).GeoDraw.Geometry, 0)
                dx = New Point(elementBound.Left, elementBound.Top)

                'Layer e utensili
                Dim ArrayLayers As New List(Of Int16)
                Dim ArrayTypesOfCut As New List(Of EnumClass.TypeOfCut)
                Dim ArrayUtensili As New List(Of String)
                Dim ArrayDistanze As New List(Of Double)

                For Each gr In el.Apertures
                    ArrayLayers.Add(gr.Layer)
                    ArrayUtensili.Add(frmScelta.ChosenCode)
                    'Se gli utensili erano compatibili posso lasciare 
                    'intatto i tipi di taglio
                    If Not oneOfThemISNotCompatible Then
                        ArrayTypesOfCut.Add(gr.CutType)
                    Else
                        ArrayTypesOfCut.Add(tt)
                    End If
                Next

                For Each dis In el.ObjTemplate.distances
                    ArrayDistanze.Add(dis)
                Next

                ' These three template codes are compared case-insensitively. Every other template
                ' is rebuilt in place on the same object, while these three are recreated as new
                ' PassElement instances.
                If el.TemplateCode.ToUpper <> "V000" And el.TemplateCode.ToUpper <> "TESTO" And el.TemplateCode.ToUpper <> "C000" Then
                    'Se non sono un Ventosa o un testo o un C999 ricostruisco normalmente il passaggio
                    Dim groups As List(Of Integer) = el.Groups
                    Dim cutindex As Integer = el.CutIndex
                    Dim ovalovercut As Double = el.OvalOvercut
                    ReBuildObjectTemplate(el.ObjTemplate, True, dx.X, dx.Y, objWidth, objHeight, True, Nothing)
                    el.ReBuild(el.ObjTemplate, ArrayLayers, ArrayTypesOfCut, ArrayUtensili)
                    el.UpdatePositionAndBounds()

                    'Disegno il PassElement
                    el.Draw(CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height, VariabiliGlobali.VSettings.ShowPelLabel, True)

                    'Lo metto anche sui piano
                    VariabiliGlobali.MyPassP.PassElements.Add(el)

                    'ruoto l'immagine se era ruotata
                    If el.RotationAngle <> 0 Then
                        ' This assumes Draw has just appended the element's image as the last
                        ' canvas child.
                        PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), dx)
                        el.UpdatePositionAndBounds()
                    End If

                    'Setto CutDirection tutto gli altri parametri
                    VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = cutindex
                    VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = groups
                    VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = ovalovercut
                Else

                    If el.TemplateCode.ToUpper = "C000" Then
                        'Se il PassElement è un C999 devo ricostruire le sue componenti
                        Dim c1 As C999 = el.ObjTemplate.c1
                        Dim c2 As C999 = el.ObjTemplate.c2
                        Dim c3 As C999 = el.ObjTemplate.c3
                        Dim c4 As C999 = el.ObjTemplate.c4

                        Dim cc As New C000(objWidth, objHeight, ArrayDistanze.Count + 1, ArrayDistanze, dx.X, dx.Y, c1, c2, c3, c4)
                        Dim ppe As New PassElement(cc, ArrayLayers, ArrayTypesOfCut, ArrayUtensili)
                        ppe.VMirrored = el.VMirrored
                        ppe.OMirrored = el.OMirrored

                        'lo disegno
                        ppe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)

                        'lo metto anche sui piano
                        VariabiliGlobali.MyPassP.PassElements.Add(ppe)

                        'ruoto l'immagine se era ruotata
                        If el.RotationAngle <> 0 Then
                            ' For C000, the angle is stored and Rotate is also called. For V000
                            ' and Testo, only the angle is stored.
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).RotationAngle = el.RotationAngle
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Rotate(el.RotationAngle)
                            PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), dx)
                        End If

                        'Setto CutDirection tutto gli altri parametri
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = el.CutIndex
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = el.Groups
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = el.OvalOvercut
                    End If

                    If el.TemplateCode.ToUpper = "V000" Then
                        'Aggiorno dei fore che ho modificato
                        el.UpdateTemplateGeometry()

                        'Se il PassElement è un V000 devo ricostruire
                        Dim vTemplate As New V000
                        vTemplate = el.ObjTemplate.clone
                        vTemplate.Position = el.Position
                        Dim vv As New PassElement(vTemplate, ArrayLayers, ArrayTypesOfCut, ArrayUtensili)

                        'lo disegno
                        vv.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)

                        'lo metto anche sui piano
                        VariabiliGlobali.MyPassP.PassElements.Add(vv)

                        'ruoto l'immagine se era ruotata
                        If el.RotationAngle <> 0 Then
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).RotationAngle = el.RotationAngle
                        End If

                        'Setto CutDirection tutto gli altri parametri
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = el.CutIndex
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = el.Groups
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = el.OvalOvercut
                    End If

                    If el.TemplateCode.ToUpper = "TESTO" Then
                        'Aggiorno dei fore che ho modificato
                        el.UpdateTemplateGeometry()

                        'Se il PassElement è un Testo devo ricostruire
                        Dim t As New Testo
                        t = el.ObjTemplate.clone
                        t.Position = el.Position
                        Dim tp As New PassElement(t, ArrayLayers, ArrayTypesOfCut, ArrayUtensili)

                        'lo disegno
                        tp.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)

                        'lo metto anche sui piano
                        VariabiliGlobali.MyPassP.PassElements.Add(tp)

                        'ruoto l'immagine se era ruotata
                        If el.RotationAngle <> 0 Then
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).RotationAngle = el.RotationAngle
                        End If

                        'Setto CutDirection tutto gli altri parametri
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = el.CutIndex
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = el.Groups
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = el.OvalOvercut
                    End If

                End If

                'Salvo il nuovo PassElement
                NewPassElements.Add(VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1))

                'Aggiorno i treeview e il numero di tasselli
                AggiornaInterfaccia()

            Next

            'Raggruppamento dei nuovi PassElement
            FillGroupsToPaste(NewPassElements)

            Dim UiElementUsati As New List(Of Image)
            ' If GroupsToPaste is empty, Min throws and control goes straight to the Catch, so no
            ' grouping takes place.
            Try


                'Scorro i gruppi
                For i = GroupsToPaste.Min To GroupsToPaste.Max
                    'qui salvo i DrawingGroups da raggruppare
                    Dim DrawingGroupsToGroup As New List(Of DrawingGroup)

                    'Scorro i draw element da raggruppare
                    For Each el In NewPassElements
                        'Se il PassElements contiene il gruppo che sto trattando
                        If el.Groups.Contains(i) Then
                            'Scorro gli UiElement sul piano
                            For Each uiel As UIElement In CanvasPP.Children
                                'Se è un Immagine faccio i test
                                If TypeOf uiel Is Image Then

                                    'qui salvo il disegno da verificare col contained
                                    Dim dr As DrawingGroup = CType(CType(CType(uiel, Image).Source, DrawingImage).Drawing, DrawingGroup)

                                    'Se il PassElement contiene il Drawinggroup
                                    If UiElementContainsPassElement(el, dr) Then
                                        'Se la lista dei draw group da raggruppare non contiene il nuovo
                                        'Drawing group lo aggiungo
                                        If Not UiElementUsati.Contains(uiel) Then
                                            ' An image is added only once, even if several new
                                            ' elements match it.
                                            DrawingGroupsToGroup.Add(CType(CType(CType(uiel, Image).Source, DrawingImage).Drawing, DrawingGroup))
                                            UiElementUsati.Add(uiel)
                                        End If

                                    End If

                                End If

                            Next
                        End If
                    Next

                    'Ordino i draw group
                    DrawingGroupsToGroup.Sort((Function(ui1, ui2) (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo(ui2.Bounds.Width * ui2.Bounds.Height)))
                    ' Sorting ascending by bounds area and then reversing puts the largest drawing
                    ' first. For example, areas 100, 400 and 250 end up ordered 400, 250, 100.
                    DrawingGroupsToGroup.Reverse()

                    'Creo un gruppo che li comprenda
                    CreateGroup(DrawingGroupsToGroup)

                    DrawingGroupsToGroup.Clear()

                    ' Grouped images are taken off the canvas. A later group number therefore can
                    ' no longer find them, so each image joins only the lowest-numbered group it
                    ' belongs to.
                    For Each uiel In UiElementUsati
                        If Me.CanvasPP.Children.Contains(uiel) Then
                            Me.CanvasPP.Children.Remove(uiel)
                        End If
                    Next
                    UiElementUsati.Clear()

                Next
            Catch ex As Exception

            End Try

            'Deseleziono tutto
            DeselectAll()

            'Riseleziono gli ultimi PassElements
            For i = 1 To CanvasPP.Children.Count - zz
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - i), False)
            Next

        End If

        VariabiliGlobali.VSettings.DynamicOutside = pr

        'Refrash delle label dei pe
        Dim arrUiElements As New List(Of UIElement)
        ' Labels are refreshed for every image on the canvas, not only the rebuilt ones.
        For Each uiel As UIElement In CanvasPP.Children
            If TypeOf uiel Is Image Then
                arrUiElements.Add(uiel)
            End If
        Next
        RefreshLabel(arrUiElements)

        VariabiliGlobali.UNDO = True
    End Sub

    ''' <summary>
    ''' This sets cut order, blade lift and oval overcut on all selected elements at once. The
    ''' elements are not rebuilt or redrawn here.
    ''' </summary>
    Private Sub ChangeCutPropertyMulti()

        Dim pr As Boolean = VariabiliGlobali.VSettings.DynamicOutside
        VariabiliGlobali.VSettings.DynamicOutside = False

        Me.addStepToUndoRedoList(True)
        VariabiliGlobali.UNDO = False

        Dim pm As String = SelectedPassElements(0).Apertures(0).UtensileCode

        Dim fp As New frmCutPropertyMulti

        ' Blade lift is offered as on only if every selected element has it on.
        fp.liftBlade = True
        For Each el In SelectedPassElements
            If Not el.LiftBlade Then
                fp.liftBlade = False
                Exit For
            End If
        Next

        ' -1000 means "not yet read". If the cut indexes differ, the dialog gets 0: for example 2,
        ' 2, 3 gives 0, while 2, 2 gives 2.
        fp.CutOrder = -1000
        For Each el In SelectedPassElements
            If el.CutIndex <> fp.CutOrder And fp.CutOrder <> -1000 Then
                fp.CutOrder = 0
                Exit For
            Else
                fp.CutOrder = el.CutIndex
            End If
        Next

        ' Same pattern as the cut order. Differing overcuts fall back to the settings default
        ' passed through ConvertUM.
        fp.OvalOvercut = -1000
        For Each el In SelectedPassElements
            If el.OvalOvercut <> fp.OvalOvercut And fp.OvalOvercut <> -1000 Then
                fp.OvalOvercut = ConvertUM("mm", VariabiliGlobali.VSettings.OvalOvercutLenght)
                Exit For
            Else
                fp.OvalOvercut = el.OvalOvercut
            End If
        Next

        fp.ShowDialog()

        ' On confirmation, all three values overwrite every selected element, so a mixed cut order
        ' becomes the value shown in the dialog.
        If fp.ok Then
            For Each el In SelectedPassElements
                el.CutIndex = fp.CutOrder
                el.LiftBlade = fp.liftBlade
                el.OvalOvercut = fp.OvalOvercut

            Next
            AggiornaInterfaccia()
        End If

        VariabiliGlobali.VSettings.DynamicOutside = pr

        VariabiliGlobali.UNDO = True

    End Sub


End Class
