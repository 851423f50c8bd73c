' Rebuilds the selected pass elements with new layers, cut types and reveal distances picked in a
' dialog. changeLayersMulti handles general templates and has its own branches for C000 and V000
' codes. changeLayersMultiTesto and changeLayersMultiClipArt only build per-element layer and
' cut-type lists and pass them to CambiaLayerSelezione. Every path works in the same order: it
' records one undo step, calls cmdElimina_Click, notes the canvas child count and redraws and
' appends each element. It then merges group images through CreateGroup, reselects the children
' added after that count, and finally restores VariabiliGlobali.UNDO and
' ScatenaSelectionChangedComboBox.
Imports VStudioClass
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Opens frmChangeLayer with the layers, cut types and distances of one selected element. If
    ''' the dialog is confirmed, every selected element is rebuilt with the chosen lists.
    ''' </summary>
    Private Sub changeLayersMulti()
        ' DynamicOutside is stored here and held False until the end of the method, where it is
        ' put back whether or not the dialog was confirmed.
        Dim dynOutside As Boolean = VariabiliGlobali.VSettings.DynamicOutside
        VariabiliGlobali.VSettings.DynamicOutside = False
        ' The undo step is recorded before anything changes, even if the dialog is then cancelled.
        ' UNDO is set back to False before each later stage and only set True again at the very
        ' end.
        addStepToUndoRedoList(True)
        VariabiliGlobali.UNDO = False
        Dim layers As New List(Of Short)
        Dim cutTypes As New List(Of EnumClass.TypeOfCut)
        Dim distances As New List(Of Double)
        ' The dialog is seeded from the selected element with the most apertures. The comparison
        ' is strict, so ties keep the first one: for aperture counts 2, 3, 3 the second element is
        ' used.
        Dim maxPass As PassElement = SelectedPassElements(0)
        For Each p As PassElement In SelectedPassElements
            If p.Apertures.Count > maxPass.Apertures.Count Then
                maxPass = p
            End If
        Next
        For Each ap As Apertura In maxPass.Apertures
            layers.Add(CShort(ap.Layer))
            cutTypes.Add(ap.CutType)
        Next
        ' The distances go into a new list before being passed to the dialog.
        For Each d As Double In maxPass.ObjTemplate.distances
            distances.Add(d)
        Next
        Dim dlg As New frmChangeLayer
        dlg.open(layers, distances, cutTypes)
        If dlg.ok Then
            ScatenaSelectionChangedComboBox = False
            ' The loop below reads this snapshot, taken before cmdElimina_Click runs, rather than
            ' SelectedPassElements.
            Dim oldPasses As New List(Of PassElement)
            For Each sp As PassElement In SelectedPassElements
                oldPasses.Add(sp)
            Next
            VariabiliGlobali.UNDO = False
            cmdElimina_Click(Me, Nothing)
            ' Children left after the delete. The end of the method reselects every child added after
            ' this, so it relies on the new images being the last children.
            Dim baseCount As Integer = CanvasPP.Children.Count
            VariabiliGlobali.UNDO = False
            Dim newPasses As New List(Of PassElement)
            For Each pe As PassElement In oldPasses
                ' Generic templates are rebuilt in place. C000 becomes a newly built C000 element
                ' and V000 a clone. An element coded TESTO matches neither branch, so it is not
                ' redrawn or appended here.
                If pe.TemplateCode.ToUpper() <> "TESTO" And pe.TemplateCode.ToUpper() <> "V000" And pe.TemplateCode.ToUpper() <> "C000" Then
                    ' Width and height are read before UpdatePositionAndBounds runs. The origin is
                    ' the top-left corner of the first aperture's FiguresBound rectangle.
                    Dim passW As Double = pe.ObjTemplate.width
                    Dim passH As Double = pe.ObjTemplate.height
                    pe.UpdatePositionAndBounds()
                    Dim origin As New System.Windows.Point
                    Dim bounds As Rect = _0_WPFLibrary.TrasformGeo.FiguresBound(pe.Apertures(0).GeoDraw.Geometry, 0)
                    origin = New System.Windows.Point(bounds.Left, bounds.Top)
                    Dim newLayers As New List(Of Short)
                    Dim newCutTypes As New List(Of EnumClass.TypeOfCut)
                    Dim tools As New List(Of String)
                    Dim reveals As New List(Of Double)
                    newLayers.Clear()
                    newCutTypes.Clear()
                    tools.Clear()
                    reveals.Clear()
                    newLayers = dlg.lstLivelli
                    newCutTypes = dlg.lstTipiTaglio
                    reveals = dlg.lstReveal
                    ' Each new layer index takes the tool of the aperture at the same index while
                    ' one exists. With 3 apertures and 2 layers the result is [t0, t1], so the
                    ' third tool is dropped.
                    For j As Integer = 0 To newLayers.Count - 1
                        If j < pe.Apertures.Count Then
                            tools.Add(pe.Apertures(j).UtensileCode)
                        End If
                    Next
                    ' Missing slots are padded with the last tool found. With 2 apertures and 4
                    ' layers the tools become [t0, t1, t1, t1].
                    Dim lastTool As String = tools.Last()
                    For j As Integer = 0 To newLayers.Count - tools.Count - 1
                        tools.Add(lastTool)
                    Next
                    ' Each tool is checked against the cut type at the same index. On a mismatch
                    ' ToolForTypeOfCutMulti supplies a replacement. An empty answer shows message
                    ' 74 and keeps the old tool, once per mismatch per element.
                    For j As Integer = 0 To tools.Count - 1
                        If Not FunzioniGeneriche.IsCorrectTypeOfCut(tools(j), newCutTypes(j)) Then
                            Dim tool As String = ToolForTypeOfCutMulti(newCutTypes(j))
                            If tool = "" Then
                                MsgBox(Lingua.MLingua(74, "There is a type of cut that is not correct with a tool"), MsgBoxStyle.OkOnly)
                            Else
                                tools(j) = tool
                            End If
                        End If
                    Next
                    VariabiliGlobali.UNDO = False
                    ' Groups, CutIndex and OvalOvercut are read before the rebuild and written
                    ' again onto the appended element after it is drawn.
                    Dim groups As List(Of Integer) = pe.Groups
                    Dim cutIndex As Integer = pe.CutIndex
                    Dim ovalOvercut As Double = pe.OvalOvercut
                    ' The dialog's reveals become the template distances before
                    ' ReBuildObjectTemplate, which rebuilds the template at the saved origin,
                    ' width and height.
                    pe.ObjTemplate.Distances = reveals
                    ReBuildObjectTemplate(pe.ObjTemplate, True, origin.X, origin.Y, passW, passH, True, Nothing)
                    pe.ReBuild(pe.ObjTemplate, newLayers, newCutTypes, tools)
                    pe.UpdatePositionAndBounds()
                    pe.Draw(CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height, VariabiliGlobali.VSettings.ShowPelLabel, True)
                    VariabiliGlobali.MyPassP.PassElements.Add(pe)
                    ' The origin is shifted by half the size difference between TopBoundsreal and
                    ' bottomBoundsreal. For example, widths of 120 and 100 move X left by 10.
                    Dim newPos As System.Windows.Point = New System.Windows.Point(origin.X - (pe.TopBoundsreal.Width - pe.bottomBoundsreal.Width) / 2, origin.Y - (pe.TopBoundsreal.Height - pe.bottomBoundsreal.Height) / 2)
                    ' This relies on Draw having placed the element's image as the last canvas
                    ' child.
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), newPos)
                    ' PassElements(Count - 1) is pe itself, appended just above.
                    VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = cutIndex
                    VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = groups
                    VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = ovalOvercut
                    newPasses.Add(VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1))
                    AggiornaInterfaccia()
                Else
                    ' A C000 element gets its origin from Geometry.Bounds directly and is replaced
                    ' by a new C000 built from the dialog lists.
                    If pe.TemplateCode.ToUpper() = "C000" Then
                        Dim cWidth As Double = pe.ObjTemplate.width
                        Dim cHeight As Double = pe.ObjTemplate.height
                        pe.UpdatePositionAndBounds()
                        Dim cOrigin As New System.Windows.Point
                        cOrigin = New System.Windows.Point(pe.Apertures(0).GeoDraw.Geometry.Bounds.Left, pe.Apertures(0).GeoDraw.Geometry.Bounds.Top)
                        Dim cLayers As New List(Of Short)
                        Dim cCutTypes As New List(Of EnumClass.TypeOfCut)
                        Dim cTools As New List(Of String)
                        Dim cReveals As New List(Of Double)
                        cLayers.Clear()
                        cCutTypes.Clear()
                        cTools.Clear()
                        cReveals.Clear()
                        cLayers = dlg.lstLivelli
                        cCutTypes = dlg.lstTipiTaglio
                        cReveals = dlg.lstReveal
                        For j As Integer = 0 To cLayers.Count - 1
                            If j < pe.Apertures.Count Then
                                cTools.Add(pe.Apertures(j).UtensileCode)
                            End If
                        Next
                        ' Here padding uses GetToolDefaultPerTipoTaglio for the cut type at the
                        ' next index, not a repeat of the last tool. cTools.Count grows each pass,
                        ' so with 2 apertures and 4 layers the lookups are cCutTypes(2) and then
                        ' cCutTypes(3).
                        For j As Integer = 0 To cLayers.Count - cTools.Count - 1
                            cTools.Add(GetToolDefaultPerTipoTaglio(cCutTypes(cTools.Count)))
                        Next
                        For j As Integer = 0 To cTools.Count - 1
                            If Not FunzioniGeneriche.IsCorrectTypeOfCut(cTools(j), cCutTypes(j)) Then
                                Dim cTool As String = ToolForTypeOfCutMulti(cCutTypes(j))
                                If cTool = "" Then
                                    MsgBox(Lingua.MLingua(74, "There is a type of cut that is not correct with a tool"), MsgBoxStyle.OkOnly)
                                Else
                                    cTools(j) = cTool
                                End If
                            End If
                        Next
                        ' The four C999 parts of the old template are carried into the new one
                        ' unchanged.
                        Dim c1 As _0_WPFLibrary.C999 = pe.ObjTemplate.c1
                        Dim c2 As _0_WPFLibrary.C999 = pe.ObjTemplate.c2
                        Dim c3 As _0_WPFLibrary.C999 = pe.ObjTemplate.c3
                        Dim c4 As _0_WPFLibrary.C999 = pe.ObjTemplate.c4
                        ' The count argument is one more than the reveal count, so 2 reveals give
                        ' 3.
                        Dim cTemplate As New _0_WPFLibrary.C000(cWidth, cHeight, cReveals.Count + 1, cReveals, cOrigin.X, cOrigin.Y, c1, c2, c3, c4)
                        Dim cPass As New PassElement(cTemplate, cLayers, cCutTypes, cTools)
                        cPass.VMirrored = pe.VMirrored
                        cPass.OMirrored = pe.OMirrored
                        ' This branch draws with the material size parsed from updMatW and
                        ' updMatH. The generic branch uses MyPassP.Width and Height instead.
                        cPass.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VariabiliGlobali.VSettings.ShowPelLabel, True)
                        VariabiliGlobali.MyPassP.PassElements.Add(cPass)
                        ' Rotation is applied only when it is non-zero. After Rotate, the last
                        ' canvas child is placed back at the saved origin.
                        If pe.RotationAngle <> 0 Then
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).RotationAngle = pe.RotationAngle
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Rotate(pe.RotationAngle)
                            PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), cOrigin)
                        End If
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = pe.CutIndex
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = pe.Groups
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = pe.OvalOvercut
                        newPasses.Add(VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1))
                        AggiornaInterfaccia()
                    End If
                    ' A V000 element keeps the layers, cut types and tools read from its own
                    ' apertures. The dialog's choices are not applied to it.
                    If pe.TemplateCode.ToUpper() = "V000" Then
                        Dim vWidth As Double = pe.ObjTemplate.width
                        Dim vHeight As Double = pe.ObjTemplate.height
                        pe.UpdatePositionAndBounds()
                        Dim vOrigin As New System.Windows.Point(pe.Apertures(0).GeoDraw.Geometry.Bounds.Left, pe.Apertures(0).GeoDraw.Geometry.Bounds.Top)
                        Dim vLayers As New List(Of Short)
                        Dim vCutTypes As New List(Of EnumClass.TypeOfCut)
                        Dim vTools As New List(Of String)
                        Dim vDistances As New List(Of Double)
                        For Each ap As Apertura In pe.Apertures
                            vLayers.Add(CShort(ap.Layer))
                            vTools.Add(ap.UtensileCode)
                            vCutTypes.Add(ap.CutType)
                        Next
                        For Each vd As Double In pe.ObjTemplate.distances
                            vDistances.Add(vd)
                        Next
                        ' UpdateTemplateGeometry runs before the template is cloned, and the clone
                        ' takes pe's position.
                        pe.UpdateTemplateGeometry()
                        Dim vTemplate As New _0_WPFLibrary.V000
                        vTemplate = pe.ObjTemplate.clone
                        vTemplate.Position = pe.Position
                        Dim vPass As New PassElement(vTemplate, vLayers, vCutTypes, vTools)
                        vPass.VMirrored = pe.VMirrored
                        vPass.OMirrored = pe.OMirrored
                        vPass.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VariabiliGlobali.VSettings.ShowPelLabel, True)
                        VariabiliGlobali.MyPassP.PassElements.Add(vPass)
                        ' Only RotationAngle is copied here. Unlike the C000 branch, there is no
                        ' Rotate call and no repositioning.
                        If pe.RotationAngle <> 0 Then
                            VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).RotationAngle = pe.RotationAngle
                        End If
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = pe.CutIndex
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = pe.OvalOvercut
                        VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = pe.Groups
                        newPasses.Add(VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1))
                        AggiornaInterfaccia()
                    End If
                End If
            Next
            VariabiliGlobali.UNDO = False
            ' Every integer from the smallest to the largest group number is visited, gaps
            ' included. If GroupsToPaste is empty, Min throws and the Catch skips grouping
            ' entirely.
            FillGroupsToPaste(newPasses)
            Dim images As New List(Of Image)
            Try
                For g As Integer = GroupsToPaste.Min() To GroupsToPaste.Max()
                    Dim drawings As New List(Of DrawingGroup)
                    For Each np As PassElement In newPasses
                        If np.Groups.Contains(g) Then
                            ' A canvas image joins the group when UiElementContainsPassElement
                            ' finds the element in its drawing. The images list stops an image
                            ' shared by two elements from being added twice.
                            For Each el As UIElement In CanvasPP.Children
                                If TypeOf el Is Image Then
                                    Dim drawing As DrawingGroup = CType(CType(el, Image).Source, DrawingImage).Drawing
                                    If UiElementContainsPassElement(np, drawing) AndAlso Not images.Contains(CType(el, Image)) Then
                                        drawings.Add(CType(CType(el, Image).Source, DrawingImage).Drawing)
                                        images.Add(CType(el, Image))
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' Drawings are sorted by ascending area and then reversed, so CreateGroup gets
                    ' the largest first: areas 50, 200, 120 arrive as 200, 120, 50.
                    drawings.Sort(Function(ui1 As DrawingGroup, ui2 As DrawingGroup) (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo(ui2.Bounds.Width * ui2.Bounds.Height))
                    drawings.Reverse()
                    CreateGroup(drawings)
                    drawings.Clear()
                    ' After CreateGroup, the separate images that went into the group are taken
                    ' off the canvas.
                    For Each img As Image In images
                        If CanvasPP.Children.Contains(img) Then
                            CanvasPP.Children.Remove(img)
                        End If
                    Next
                    images.Clear()
                Next
            Catch ex As Exception
            End Try
            ' Every child beyond baseCount is selected, counting back from the end: with baseCount
            ' 5 and 8 children, indices 7, 6 and 5 are selected.
            DeselectAll()
            For j As Integer = 1 To CanvasPP.Children.Count - baseCount
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - j), False)
            Next
        End If
        ' These closing steps run on both dialog outcomes. RefreshLabel receives every Image on
        ' the canvas, not only the new ones.
        VariabiliGlobali.VSettings.DynamicOutside = dynOutside
        AutoSize(False)
        Dim canvasImages As New List(Of UIElement)
        For Each child As UIElement In CanvasPP.Children
            If TypeOf child Is Image Then
                canvasImages.Add(child)
            End If
        Next
        RefreshLabel(canvasImages)
        VariabiliGlobali.UNDO = True
        ScatenaSelectionChangedComboBox = True
    End Sub

    ''' <summary>
    ''' Change layer for a selection of texts: frmChangeLayerTesto gives the layer and cut type of
    ''' the inner and of the outer outline; each text keeps its tools where they fit the new cut.
    ''' </summary>
    Private Sub changeLayersMultiTesto()
        ' The dialog is seeded from the first selected text. The inner values come from aperture 0
        ' only when there are exactly two apertures; otherwise they stay 0 and Indefinito.
        Dim first As PassElement = SelectedPassElements(0)
        Dim lInt As Integer = 0
        Dim tInt As EnumClass.TypeOfCut = EnumClass.TypeOfCut.Indefinito
        If first.Apertures.Count = 2 Then
            lInt = first.Apertures(0).Layer
            tInt = first.Apertures(0).CutType
        End If
        Dim dlg As New frmChangeLayerTesto
        ' The outer values always come from the last aperture, so a text with one aperture uses
        ' aperture 0 as its outer outline.
        dlg.apri(lInt, first.Apertures(first.Apertures.Count - 1).Layer, tInt, first.Apertures(first.Apertures.Count - 1).CutType)
        If dlg.ok Then
            ' A text with exactly two apertures gets [inner, outer]. Any other count gets only the
            ' outer entry, so it is rebuilt with a single layer.
            CambiaLayerSelezione(Function(pe As PassElement)
                                     Dim layers As New List(Of Short)
                                     Dim cutTypes As New List(Of EnumClass.TypeOfCut)
                                     If pe.Apertures.Count = 2 Then
                                         layers.Add(CShort(dlg.layerInt))
                                         cutTypes.Add(dlg.tipoLavorazioneInt)
                                     End If
                                     layers.Add(CShort(dlg.layerExt))
                                     cutTypes.Add(dlg.tipoLavorazioneExt)
                                     Return New Tuple(Of List(Of Short), List(Of EnumClass.TypeOfCut))(layers, cutTypes)
                                 End Function)
        End If
    End Sub

    ''' <summary>
    ''' Change layer for a selection of clip arts (free-drawn V000 elements): every outline of each
    ''' element takes the layer and cut type chosen in frmChangeLayerClipArt.
    ''' </summary>
    Private Sub changeLayersMultiClipArt()
        Dim first As PassElement = SelectedPassElements(0)
        Dim dlg As New frmChangeLayerClipArt
        ' The dialog starts from the first aperture of the first selected element.
        dlg.apri(first.Apertures(0).Layer, first.Apertures(0).CutType)
        If dlg.ok Then
            ' One entry is produced per aperture, so the list lengths match the element's aperture
            ' count.
            CambiaLayerSelezione(Function(pe As PassElement)
                                     Dim layers As New List(Of Short)
                                     Dim cutTypes As New List(Of EnumClass.TypeOfCut)
                                     For Each ap As Apertura In pe.Apertures
                                         layers.Add(CShort(dlg.layer))
                                         cutTypes.Add(dlg.tipoLavorazione)
                                     Next
                                     Return New Tuple(Of List(Of Short), List(Of EnumClass.TypeOfCut))(layers, cutTypes)
                                 End Function)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds every selected element with the layers and cut types NewLayers gives for it, as
    ''' changeLayersMulti does: one undo step, tools kept where they fit the new cut type, groups
    ''' remade and the new elements or their group images selected again.
    ''' </summary>
    Private Sub CambiaLayerSelezione(ByVal NewLayers As Func(Of PassElement, Tuple(Of List(Of Short), List(Of EnumClass.TypeOfCut))))
        ' The setup matches changeLayersMulti, except that DynamicOutside is left untouched here.
        addStepToUndoRedoList(True)
        VariabiliGlobali.UNDO = False
        ScatenaSelectionChangedComboBox = False
        ' The selection is copied before cmdElimina_Click, and the loop works from this copy.
        Dim oldPasses As New List(Of PassElement)(SelectedPassElements)
        cmdElimina_Click(Me, Nothing)
        Dim baseCount As Integer = CanvasPP.Children.Count
        VariabiliGlobali.UNDO = False
        Dim newPasses As New List(Of PassElement)
        For Each pe As PassElement In oldPasses
            ' Item1 holds the layers and Item2 the cut types. Item2 is indexed by the same j, so
            ' both lists must have the same length.
            Dim lc = NewLayers(pe)
            Dim tools As New List(Of String)
            For j As Integer = 0 To lc.Item1.Count - 1
                ' Math.Min clamps the index, so extra layers reuse the last aperture's tool: with
                ' 2 apertures, layer 3 takes aperture 1's tool.
                Dim tool As String = pe.Apertures(Math.Min(j, pe.Apertures.Count - 1)).UtensileCode
                ' A mismatched tool is swapped for the ToolForTypeOfCutMulti answer. An empty
                ' answer shows message 74 and keeps the old tool.
                If Not FunzioniGeneriche.IsCorrectTypeOfCut(tool, lc.Item2(j)) Then
                    Dim newTool As String = ToolForTypeOfCutMulti(lc.Item2(j))
                    If newTool = "" Then
                        MsgBox(Lingua.MLingua(74, "There is a type of cut that is not correct with a tool"), MsgBoxStyle.OkOnly)
                    Else
                        tool = newTool
                    End If
                End If
                tools.Add(tool)
            Next
            ' The existing template is reused without ReBuildObjectTemplate. Groups, CutIndex and
            ' OvalOvercut are not reassigned on this path.
            pe.UpdateTemplateGeometry()
            pe.ReBuild(pe.ObjTemplate, lc.Item1, lc.Item2, tools)
            pe.UpdatePositionAndBounds()
            pe.Draw(CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height, VariabiliGlobali.VSettings.ShowPelLabel, True)
            VariabiliGlobali.MyPassP.PassElements.Add(pe)
            newPasses.Add(pe)
        Next
        ' Grouping, removal of merged images and reselection follow the same steps as in
        ' changeLayersMulti.
        FillGroupsToPaste(newPasses)
        Dim images As New List(Of Image)
        Try
            For g As Integer = GroupsToPaste.Min() To GroupsToPaste.Max()
                Dim drawings As New List(Of DrawingGroup)
                For Each np As PassElement In newPasses
                    If np.Groups.Contains(g) Then
                        For Each el As UIElement In CanvasPP.Children
                            If TypeOf el Is Image Then
                                Dim drawing As DrawingGroup = CType(CType(el, Image).Source, DrawingImage).Drawing
                                If UiElementContainsPassElement(np, drawing) AndAlso Not images.Contains(CType(el, Image)) Then
                                    drawings.Add(drawing)
                                    images.Add(CType(el, Image))
                                End If
                            End If
                        Next
                    End If
                Next
                drawings.Sort(Function(ui1 As DrawingGroup, ui2 As DrawingGroup) (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo(ui2.Bounds.Width * ui2.Bounds.Height))
                drawings.Reverse()
                CreateGroup(drawings)
                For Each img As Image In images
                    If CanvasPP.Children.Contains(img) Then CanvasPP.Children.Remove(img)
                Next
                images.Clear()
            Next
        Catch ex As Exception
        End Try
        DeselectAll()
        For j As Integer = 1 To CanvasPP.Children.Count - baseCount
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - j), False)
        Next
        ' Unlike changeLayersMulti, AggiornaInterfaccia runs once here and RefreshLabel is not
        ' called.
        AutoSize(False)
        AggiornaInterfaccia()
        VariabiliGlobali.UNDO = True
        ScatenaSelectionChangedComboBox = True
    End Sub

End Class
