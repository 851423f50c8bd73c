' Builds the right-click menu for the drawing canvas and moves selected canvas images in front of
' or behind the others. costruisciMenuContestuale is called with no arguments. It reads the
' current state to decide which items to show: guideline selection, how many elements are
' selected, the copy buffer, global settings, and the template codes of the selected PassElements.
' It then creates a new ContextMenu and attaches it to ScrollView. Each menu item is bound with
' AddHandler to a handler in the same partial class. Two of those handlers are PortaSopra and
' PortaSotto, shown below, which rewrite Panel.ZIndex on the selected elements.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Automation
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Drawing
Imports System.Windows.Markup
Imports System.Windows.Ink
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Imports Create.VStudioClass
Imports System.Net.WebRequestMethods
Imports System.Windows.Interop
Imports System.Windows.Resources
Imports System.Windows.Controls.Ribbon
Imports System.Security.Cryptography
Imports WPFLibrary.dialogs
Imports Create.vStudioLock
Imports Create.FunzioniPuntoPelle
Imports System.Data.SqlClient
Imports System.Printing


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''Lista degli elementi selezionati
    ''Lista degli elementi selezionati quando si fa copia e incolla

    Private Sub costruisciMenuContestuale()
        ' The method rebuilds the menu from scratch each time it runs. If an array is being made,
        ' a cut index is being set, or the cut-index tab is visible, it returns at once. In those
        ' cases ScrollView keeps whatever ContextMenu it already had.
        If VariabiliGlobali.MakingArray = True Then Exit Sub
        If VariabiliGlobali.SettingCutIndex = True Then Exit Sub
        If TabItemCutIndex.Visibility = System.Windows.Visibility.Visible Then
            Exit Sub
        Else
            ' The flag stays True while the menu is being built and is cleared at the end of the
            ' element-selection path. The guideline branch returns early, before that reset line
            ' is reached.
            clickDiDestro = True
            Dim cm As New ContextMenu
            ' Any non-empty SelectedGuideLine takes priority over the element selection. The menu
            ' then holds only the three guideline commands, and the method exits right after
            ' assigning it.
            If SelectedGuideLine <> "" Then
                Dim cmiMoveGuideline As New MenuItem
                ' Each header comes from Lingua.MLingua using a numeric key plus an English text.
                ' The same key and text pair is repeated wherever the same label appears, for
                ' example 54 for Delete All Guidelines here and in all three selection branches.
                cmiMoveGuideline.Header = Lingua.MLingua(52, "Move Guideline")
                cm.Items.Add(cmiMoveGuideline)
                AddHandler cmiMoveGuideline.Click, AddressOf MoveGuideLine

                Dim cmiDeleteGuideline As New MenuItem
                cmiDeleteGuideline.Header = Lingua.MLingua(53, "Delete Guideline")
                cm.Items.Add(cmiDeleteGuideline)
                AddHandler cmiDeleteGuideline.Click, AddressOf DeleteGuideLine

                Dim cmiDeleteAllGuideline As New MenuItem
                cmiDeleteAllGuideline.Header = Lingua.MLingua(54, "Delete All Guidelines")
                cm.Items.Add(cmiDeleteAllGuideline)
                AddHandler cmiDeleteAllGuideline.Click, AddressOf DeleteAllGuideLine

                ScrollView.ContextMenu = cm
                Exit Sub
            Else
                ' The layout depends on the count of VariabiliGlobali.selectedElements. Zero gives
                ' the canvas-wide commands. Exactly one gives the single-element menu with
                ' template-specific items. Two or more gives the multi-selection menu with a
                ' Properties submenu.
                Select Case VariabiliGlobali.selectedElements.Count
                    ' With nothing selected, the only element-related item is Paste. The rest of
                    ' the menu is Undo/Redo, guideline commands and Select All.
                    Case 0
                        Dim cmiIncolla As New MenuItem
                        cmiIncolla.Header = Lingua.MLingua(55, "Paste")
                        cm.Items.Add(cmiIncolla)
                        ' Paste is enabled only when CopiedPassElements holds at least one
                        ' element. Every branch repeats this same test, so an empty copy buffer
                        ' always shows Paste greyed out.
                        If CopiedPassElements.Count = 0 Then
                            cmiIncolla.IsEnabled = False
                        Else
                            cmiIncolla.IsEnabled = True
                        End If
                        AddHandler cmiIncolla.Click, AddressOf cmdPaste_Click

                        Dim sep As New Separator
                        cm.Items.Add(sep)

                        Dim cmiUndo As New MenuItem
                        cmiUndo.Header = Lingua.MLingua(56, "Undo")
                        cm.Items.Add(cmiUndo)
                        AddHandler cmiUndo.Click, AddressOf cmdUndo_Click

                        Dim cmiRedo As New MenuItem
                        cmiRedo.Header = Lingua.MLingua(57, "Redo")
                        cm.Items.Add(cmiRedo)
                        AddHandler cmiRedo.Click, AddressOf cmdRedo_Click

                        Dim sepUndoRedo As New Separator
                        cm.Items.Add(sepUndoRedo)

                        Dim cmiAddGuidelines As New MenuItem
                        cmiAddGuidelines.Header = Lingua.MLingua(58, "Add Guidelines")
                        cm.Items.Add(cmiAddGuidelines)
                        AddHandler cmiAddGuidelines.Click, AddressOf AddGuideLines

                        Dim cmiDeleteAllGuideline As New MenuItem
                        cmiDeleteAllGuideline.Header = Lingua.MLingua(54, "Delete All Guidelines")
                        cm.Items.Add(cmiDeleteAllGuideline)
                        AddHandler cmiDeleteAllGuideline.Click, AddressOf DeleteAllGuideLine

                        ' The menu is attached before the last items are added. Because cm is the
                        ' same object, Select All and its separator added afterwards still appear
                        ' in the menu.
                        ScrollView.ContextMenu = cm

                        Dim sepIncolla As New Separator
                        cm.Items.Add(sepIncolla)

                        Dim cmiSelAll As New MenuItem
                        cmiSelAll.Header = Lingua.MLingua(59, "Select All")
                        cm.Items.Add(cmiSelAll)
                        AddHandler cmiSelAll.Click, AddressOf selectAll
                    Case 1
                        ' The single selected element is cast to Image. One whose Tag is MISURINO
                        ' stops the build without assigning a new menu, so the previous ScrollView
                        ' menu stays in place.
                        If CType(selectedElement, System.Windows.Controls.Image).Tag = "MISURINO" Then
                            Exit Sub
                        End If

                        Dim cmiSetDefaultOpenSize As New MenuItem
                        cmiSetDefaultOpenSize.Header = Lingua.MLingua(60, "Set dimension as default")
                        cm.Items.Add(cmiSetDefaultOpenSize)
                        AddHandler cmiSetDefaultOpenSize.Click, AddressOf addLocalDefaultOpenSize

                        ' Text elements (template code TESTO, compared case-insensitively) skip
                        ' both Change Template and Set Label. For other elements, Change Template
                        ' is added only when MyPassP.isBox is False.
                        If SelectedPassElements(0).TemplateCode.ToUpper = "TESTO" Then
                        Else
                            If VariabiliGlobali.MyPassP.isBox = False Then
                                Dim cmiChangeTemplate As New MenuItem
                                cmiChangeTemplate.Header = Lingua.MLingua(61, "Change Template")
                                cm.Items.Add(cmiChangeTemplate)
                                AddHandler cmiChangeTemplate.Click, AddressOf cmdChangeTemplate_Click
                                ' Change Template is disabled when the template is a large
                                ' V-groove and the DrGr visual has opacity exactly 0.99. The same
                                ' exact-opacity test is used again for Group/Ungroup, the
                                ' Properties submenu and Explode template. Because the operator is
                                ' And rather than AndAlso, both sides are always evaluated.
                                If SelectedPassElements(0).ObjTemplate.largevg And DrGr(selectedElement).Opacity = 0.99 Then
                                    cmiChangeTemplate.IsEnabled = False
                                Else
                                    cmiChangeTemplate.IsEnabled = True
                                End If
                            End If

                            ' SelectedPassElements is checked on its own, separately from
                            ' selectedElements. Set Label is added only when this list holds
                            ' exactly one element and the ShowPelLabel setting is on.
                            If SelectedPassElements.Count = 1 AndAlso VariabiliGlobali.VSettings.ShowPelLabel = True Then

                                Dim cmiSetLabel As New MenuItem
                                cmiSetLabel.Header = Lingua.MLingua(126, "Set Label")
                                cm.Items.Add(cmiSetLabel)
                                AddHandler cmiSetLabel.Click, AddressOf cmdSetLabel_Click
                            End If
                        End If

                        Dim sep As New Separator
                        cm.Items.Add(sep)

                        Dim cmiCopy As New MenuItem
                        cmiCopy.Header = Lingua.MLingua(62, "Copy")
                        cm.Items.Add(cmiCopy)
                        AddHandler cmiCopy.Click, AddressOf cmdCopy_Click

                        Dim cmiIncolla As New MenuItem
                        cmiIncolla.Header = Lingua.MLingua(55, "Paste")
                        cm.Items.Add(cmiIncolla)
                        If CopiedPassElements.Count = 0 Then
                            cmiIncolla.IsEnabled = False
                        Else
                            cmiIncolla.IsEnabled = True
                        End If
                        AddHandler cmiIncolla.Click, AddressOf cmdPaste_Click

                        Dim cmiCut As New MenuItem
                        cmiCut.Header = Lingua.MLingua(63, "Cut")
                        cm.Items.Add(cmiCut)
                        AddHandler cmiCut.Click, AddressOf Cut

                        Dim cmiElimina As New MenuItem
                        cmiElimina.Header = Lingua.MLingua(64, "Delete")
                        cm.Items.Add(cmiElimina)
                        AddHandler cmiElimina.Click, AddressOf cmdElimina_Click

                        Dim sepelimina As New Separator
                        cm.Items.Add(sepelimina)

                        Dim cmiUndo As New MenuItem
                        cmiUndo.Header = Lingua.MLingua(56, "Undo")
                        cm.Items.Add(cmiUndo)
                        AddHandler cmiUndo.Click, AddressOf cmdUndo_Click

                        Dim cmiRedo As New MenuItem
                        cmiRedo.Header = Lingua.MLingua(57, "Redo")
                        cm.Items.Add(cmiRedo)
                        AddHandler cmiRedo.Click, AddressOf cmdRedo_Click

                        Dim cmiUngroup As New MenuItem
                        cmiUngroup.Header = Lingua.MLingua(65, "Ungroup")
                        cm.Items.Add(cmiUngroup)
                        ' The same menu item serves both directions. Normally it reads Ungroup and
                        ' is enabled. At opacity 0.99 it is relabelled Group and disabled. Either
                        ' way it is wired to cmdGroup_Click.
                        If DrGr(selectedElement).Opacity = 0.99 Then
                            cmiUngroup.IsEnabled = False
                            cmiUngroup.Header = Lingua.MLingua(66, "Group")
                        End If
                        AddHandler cmiUngroup.Click, AddressOf cmdGroup_Click

                        ' When AutoZIndex is False, an Order submenu is added with Send To Back
                        ' and Bring To Front, wired to PortaSotto and PortaSopra below. When
                        ' AutoZIndex is on, these manual ordering commands are not offered.
                        If VariabiliGlobali.VSettings.AutoZIndex = False Then
                            Dim sep1 As New Separator
                            cm.Items.Add(sep1)

                            Dim cmiZindex As New MenuItem
                            cmiZindex.Header = Lingua.MLingua(132, "Order")
                            cm.Items.Add(cmiZindex)

                            Dim cmiSotto As New MenuItem
                            cmiSotto.Header = Lingua.MLingua(133, "Send To Back")
                            cmiZindex.Items.Add(cmiSotto)
                            AddHandler cmiSotto.Click, AddressOf PortaSotto

                            Dim cmiSopra As New MenuItem
                            cmiSopra.Header = Lingua.MLingua(134, "Bring To Front")
                            cmiZindex.Items.Add(cmiSopra)
                            AddHandler cmiSopra.Click, AddressOf PortaSopra
                        End If


                        Dim sepgrp As New Separator
                        cm.Items.Add(sepgrp)

                        Dim cmiAddGuidelines As New MenuItem
                        cmiAddGuidelines.Header = Lingua.MLingua(58, "Add Guidelines")
                        cm.Items.Add(cmiAddGuidelines)
                        AddHandler cmiAddGuidelines.Click, AddressOf AddGuideLines

                        Dim cmiDeleteAllGuideline As New MenuItem
                        cmiDeleteAllGuideline.Header = Lingua.MLingua(54, "Delete All Guidelines")
                        cm.Items.Add(cmiDeleteAllGuideline)
                        AddHandler cmiDeleteAllGuideline.Click, AddressOf DeleteAllGuideLine

                        ScrollView.ContextMenu = cm


                        Dim sepsel As New Separator
                        cm.Items.Add(sepsel)

                        Dim cmiSelAll As New MenuItem
                        cmiSelAll.Header = Lingua.MLingua(59, "Select All")
                        cm.Items.Add(cmiSelAll)
                        AddHandler cmiSelAll.Click, AddressOf selectAll

                        ' Split is offered only for a lone text element. The operator is And, not
                        ' AndAlso, so both conditions are evaluated. SelectedPassElements(0) must
                        ' therefore exist whenever this line runs.
                        If SelectedPassElements(0).TemplateCode.ToUpper = "TESTO" And SelectedPassElements.Count = 1 Then
                            Dim sep1 As New Separator
                            cm.Items.Add(sep1)

                            Dim cmiSplitText As New MenuItem
                            cmiSplitText.Header = Lingua.MLingua(67, "Split")
                            cm.Items.Add(cmiSplitText)
                            AddHandler cmiSplitText.Click, AddressOf SplitText
                        End If

                        Dim sepLargeVGroove As New Separator
                        cm.Items.Add(sepLargeVGroove)

                        Dim cmiLargeVGroove As New MenuItem
                        cmiLargeVGroove.Header = Lingua.MLingua(68, "Add Large V-Groove")
                        cm.Items.Add(cmiLargeVGroove)
                        AddHandler cmiLargeVGroove.Click, AddressOf cmdLargeVGroove_Click

                        ' Despite its name, this flag stays True only when every selected
                        ' PassElement has largevg True, and it also stays True for an empty list.
                        ' For example, two elements with largevg True then False make the loop
                        ' clear the flag at the second element, so Redraw Large V-Groove is not
                        ' added.
                        Dim IsNotLargeVGroove As Boolean = True
                        For Each Pel As PassElement In SelectedPassElements
                            If Pel.ObjTemplate.largevg = False Then
                                IsNotLargeVGroove = False
                                Exit For
                            End If
                        Next

                        If IsNotLargeVGroove Then
                            Dim sepRedrawLargeVGroove As New Separator
                            cm.Items.Add(sepRedrawLargeVGroove)

                            Dim cmiRedrawlargeVGroove As New MenuItem
                            cmiRedrawlargeVGroove.Header = Lingua.MLingua(69, "Redraw Large V-Groove")
                            cm.Items.Add(cmiRedrawlargeVGroove)
                            AddHandler cmiRedrawlargeVGroove.Click, AddressOf redrawLargeVG
                        End If

                        'cmd ADDING OUTLINE
                        Dim cmiAddOutline As New MenuItem
                        cmiAddOutline.Header = Lingua.MLingua(131, "Add OutLine")
                        cm.Items.Add(cmiAddOutline)
                        AddHandler cmiAddOutline.Click, AddressOf cmdOutline_Click

                        ' The Properties submenu appears only when the element's opacity is not
                        ' exactly 0.99. Its content is then decided by the template-code flags
                        ' computed just below.
                        If Not DrGr(selectedElement).Opacity = 0.99 Then
                            ' This flag becomes False if any selected element has template code
                            ' exactly V000. Here the comparison is case-sensitive, while the
                            ' IsVgroove loop below uses ToUpper.
                            Dim IsNotVgroove As Boolean = True
                            For Each Pel As PassElement In SelectedPassElements
                                If Pel.TemplateCode = "V000" Then
                                    IsNotVgroove = False
                                    Exit For
                                End If
                            Next

                            Dim sepProperties As New Separator
                            cm.Items.Add(sepProperties)

                            Dim cmiProperties As New MenuItem
                            cmiProperties.Header = Lingua.MLingua(70, "Properties")
                            cm.Items.Add(cmiProperties)

                            ' Change template in Properties needs both conditions: no V-groove in
                            ' the selection and a project that is not a box. Change dimension,
                            ' added next, depends only on the V-groove test.
                            If IsNotVgroove = True AndAlso VariabiliGlobali.MyPassP.isBox = False Then
                                Dim cmichangeTemplate As New MenuItem
                                cmichangeTemplate.Header = Lingua.MLingua(61, "Change template")
                                cmiProperties.Items.Add(cmichangeTemplate)
                                AddHandler cmichangeTemplate.Click, AddressOf changeTemplateMulti
                            End If

                            If IsNotVgroove = True Then
                                Dim cmichangeDimensions As New MenuItem
                                cmichangeDimensions.Header = Lingua.MLingua(71, "Change dimension")
                                cmiProperties.Items.Add(cmichangeDimensions)
                                AddHandler cmichangeDimensions.Click, AddressOf changeDimensionsMulti
                            End If

                            Dim cmichangeTool As New MenuItem
                            cmichangeTool.Header = Lingua.MLingua(72, "Change tool")
                            cmiProperties.Items.Add(cmichangeTool)
                            AddHandler cmichangeTool.Click, AddressOf changeToolsMulti

                            ' IsVgroove is True only when every selected element's code
                            ' upper-cases to V000. It is the opposite kind of test from
                            ' IsNotVgroove, which looks for any V000 rather than all.
                            Dim IsVgroove As Boolean = True
                            For Each Pel As PassElement In SelectedPassElements
                                If Not Pel.TemplateCode.ToUpper = "V000" Then
                                    IsVgroove = False
                                    Exit For
                                End If
                            Next

                            ' This flag becomes True as soon as any selected element is text. When
                            ' that happens, the branch below adds no Change layer item.
                            Dim IsSelezioneContieneTestoEClipart As Boolean = False
                            For Each Pel As PassElement In SelectedPassElements
                                If Pel.TemplateCode.ToUpper = "TESTO" Then
                                    IsSelezioneContieneTestoEClipart = True
                                    Exit For
                                End If
                            Next

                            ' The layer handler depends on the selection's makeup. An all-V000
                            ' selection uses changeLayersMultiClipArt. A selection with no text
                            ' uses changeLayersMulti. Any other selection gets no layer item.
                            If IsVgroove Then
                                Dim cmichangeLayers As New MenuItem
                                cmichangeLayers.Header = Lingua.MLingua(73, "Change layer")
                                cmiProperties.Items.Add(cmichangeLayers)
                                AddHandler cmichangeLayers.Click, AddressOf changeLayersMultiClipArt
                            ElseIf IsSelezioneContieneTestoEClipart = False Then
                                Dim cmichangeLayers As New MenuItem
                                cmichangeLayers.Header = Lingua.MLingua(73, "Change layer")
                                cmiProperties.Items.Add(cmichangeLayers)
                                AddHandler cmichangeLayers.Click, AddressOf changeLayersMulti
                            End If

                            Dim cmichangeCutProperties As New MenuItem
                            cmichangeCutProperties.Header = Lingua.MLingua(91, "Change cut property")
                            cmiProperties.Items.Add(cmichangeCutProperties)
                            AddHandler cmichangeCutProperties.Click, AddressOf ChangeCutPropertyMulti

                        End If

                        'aggiunta per cmd ESPLODI FIGURE DA CLIPART
                        If SelectedPassElements(0).TemplateCode.ToUpper <> "TESTO" And DrGr(selectedElement).Opacity = 0.99 Then

                            For Each aper As Apertura In SelectedPassElements(0).Apertures
                                If CType(aper.GeoDraw.Geometry, PathGeometry).Figures.Count > 1 Then Exit For
                            Next
                            Dim cmiEsplodiFigure As New MenuItem
                            cmiEsplodiFigure.Header = Lingua.MLingua(88, "Explode template")
                            cm.Items.Add(cmiEsplodiFigure)
                            AddHandler cmiEsplodiFigure.Click, AddressOf esplodiFigure
                        End If
                    ' For two or more selected elements, three flags are computed up front. They
                    ' record whether any element is V000, whether any is text, and whether all are
                    ' text. They then gate the Properties submenu entries further down.
                    Case Is > 1
                        Dim IsNotVgroove As Boolean = True
                        For Each Pel As PassElement In SelectedPassElements
                            If Pel.TemplateCode = "V000" Then
                                IsNotVgroove = False
                                Exit For
                            End If
                        Next
                        Dim isText As Boolean = False
                        For Each Pel As PassElement In SelectedPassElements
                            If Pel.TemplateCode.ToUpper = "TESTO" Then
                                isText = True
                                Exit For
                            End If
                        Next

                        Dim isAllText As Boolean = True
                        For Each Pel As PassElement In SelectedPassElements
                            If Not Pel.TemplateCode.ToUpper = "TESTO" Then
                                isAllText = False
                                Exit For
                            End If
                        Next

                        Dim cmiCopy As New MenuItem
                        cmiCopy.Header = Lingua.MLingua(62, "Copy")
                        cm.Items.Add(cmiCopy)
                        AddHandler cmiCopy.Click, AddressOf cmdCopy_Click

                        Dim cmiIncolla As New MenuItem
                        cmiIncolla.Header = Lingua.MLingua(55, "Paste")
                        cm.Items.Add(cmiIncolla)
                        If CopiedPassElements.Count = 0 Then
                            cmiIncolla.IsEnabled = False
                        Else
                            cmiIncolla.IsEnabled = True
                        End If
                        AddHandler cmiIncolla.Click, AddressOf cmdPaste_Click

                        Dim cmiCut As New MenuItem
                        cmiCut.Header = Lingua.MLingua(63, "Cut")
                        cm.Items.Add(cmiCut)
                        AddHandler cmiCut.Click, AddressOf Cut


                        Dim cmiElimina As New MenuItem
                        cmiElimina.Header = Lingua.MLingua(64, "Delete")
                        cm.Items.Add(cmiElimina)
                        AddHandler cmiElimina.Click, AddressOf cmdElimina_Click

                        Dim sepelimina As New Separator
                        cm.Items.Add(sepelimina)

                        Dim cmiUndo As New MenuItem
                        cmiUndo.Header = Lingua.MLingua(56, "Undo")
                        cm.Items.Add(cmiUndo)
                        AddHandler cmiUndo.Click, AddressOf cmdUndo_Click

                        Dim cmiRedo As New MenuItem
                        cmiRedo.Header = Lingua.MLingua(57, "Redo")
                        cm.Items.Add(cmiRedo)
                        AddHandler cmiRedo.Click, AddressOf cmdRedo_Click

                        ' With several elements selected, Group is always added and enabled. No
                        ' opacity check is made here, unlike the single-selection Ungroup item.
                        Dim cmiGroup As New MenuItem
                        cmiGroup.Header = Lingua.MLingua(66, "Group")
                        cm.Items.Add(cmiGroup)
                        AddHandler cmiGroup.Click, AddressOf cmdGroup_Click

                        If VariabiliGlobali.VSettings.AutoZIndex = False Then
                            Dim sep1 As New Separator
                            cm.Items.Add(sep1)

                            Dim cmiZindex As New MenuItem
                            cmiZindex.Header = Lingua.MLingua(132, "Order")
                            cm.Items.Add(cmiZindex)

                            Dim cmiSotto As New MenuItem
                            cmiSotto.Header = Lingua.MLingua(133, "Send To Back")
                            cmiZindex.Items.Add(cmiSotto)
                            AddHandler cmiSotto.Click, AddressOf PortaSotto

                            Dim cmiSopra As New MenuItem
                            cmiSopra.Header = Lingua.MLingua(134, "Bring To Front")
                            cmiZindex.Items.Add(cmiSopra)
                            AddHandler cmiSopra.Click, AddressOf PortaSopra
                        End If


                        Dim sepgrp As New Separator
                        cm.Items.Add(sepgrp)

                        Dim cmiAddGuidelines As New MenuItem
                        cmiAddGuidelines.Header = Lingua.MLingua(58, "Add Guidelines")
                        cm.Items.Add(cmiAddGuidelines)
                        AddHandler cmiAddGuidelines.Click, AddressOf AddGuideLines

                        Dim cmiDeleteAllGuideline As New MenuItem
                        cmiDeleteAllGuideline.Header = Lingua.MLingua(54, "Delete All Guidelines")
                        cm.Items.Add(cmiDeleteAllGuideline)
                        AddHandler cmiDeleteAllGuideline.Click, AddressOf DeleteAllGuideLine

                        ScrollView.ContextMenu = cm

                        Dim sepsel As New Separator
                        cm.Items.Add(sepsel)

                        Dim cmiSelAll As New MenuItem
                        cmiSelAll.Header = Lingua.MLingua(59, "Select All")
                        cm.Items.Add(cmiSelAll)
                        AddHandler cmiSelAll.Click, AddressOf selectAll

                        Dim sepLargeVGroove As New Separator
                        cm.Items.Add(sepLargeVGroove)

                        Dim cmiLargeVGroove As New MenuItem
                        cmiLargeVGroove.Header = Lingua.MLingua(68, "Add Large V-Groove")
                        cm.Items.Add(cmiLargeVGroove)
                        AddHandler cmiLargeVGroove.Click, AddressOf cmdLargeVGroove_Click

                        'cmd ADDING OUTLINE
                        Dim cmiAddOutline As New MenuItem
                        cmiAddOutline.Header = Lingua.MLingua(131, "Add OutLine")
                        cm.Items.Add(cmiAddOutline)
                        AddHandler cmiAddOutline.Click, AddressOf cmdOutline_Click

                        Dim sepProperties As New Separator
                        cm.Items.Add(sepProperties)

                        Dim cmiProperties As New MenuItem
                        cmiProperties.Header = Lingua.MLingua(70, "Properties")
                        cm.Items.Add(cmiProperties)

                        ' And and AndAlso have the same precedence and are evaluated left to
                        ' right. So this condition reads as (no V000 And no text) AndAlso not a
                        ' box. A single text element in the selection is enough to remove Change
                        ' template.
                        If IsNotVgroove And Not isText AndAlso VariabiliGlobali.MyPassP.isBox = False Then

                            Dim cmichangeTemplate As New MenuItem
                            cmichangeTemplate.Header = Lingua.MLingua(61, "Change template")
                            cmiProperties.Items.Add(cmichangeTemplate)
                            AddHandler cmichangeTemplate.Click, AddressOf changeTemplateMulti

                        End If

                        ' Change dimension depends only on the absence of V000 codes. Text
                        ' elements mixed with other templates still get it.
                        If IsNotVgroove Then
                            Dim cmichangeDimensions As New MenuItem
                            cmichangeDimensions.Header = Lingua.MLingua(71, "Change dimension")
                            cmiProperties.Items.Add(cmichangeDimensions)
                            AddHandler cmichangeDimensions.Click, AddressOf changeDimensionsMulti
                        End If

                        Dim cmichangeTool As New MenuItem
                        cmichangeTool.Header = Lingua.MLingua(72, "Change tool")
                        cmiProperties.Items.Add(cmichangeTool)
                        AddHandler cmichangeTool.Click, AddressOf changeToolsMulti

                        Dim IsVgroove As Boolean = True
                        For Each Pel As PassElement In SelectedPassElements
                            If Not Pel.TemplateCode.ToUpper = "V000" Then
                                IsVgroove = False
                                Exit For
                            End If
                        Next

                        ' The cases are checked in this order: all V000 goes to the clipart
                        ' handler; no text goes to the general handler; all text goes to
                        ' changeLayersMultiTesto. For example, one TESTO element plus one non-V000
                        ' element gives IsVgroove False, isText True and isAllText False, so no
                        ' layer item is added.
                        If IsVgroove Then
                            Dim cmichangeLayers As New MenuItem
                            cmichangeLayers.Header = Lingua.MLingua(73, "Change layer")
                            cmiProperties.Items.Add(cmichangeLayers)
                            AddHandler cmichangeLayers.Click, AddressOf changeLayersMultiClipArt
                        ElseIf Not isText Then
                            Dim cmichangeLayers As New MenuItem
                            cmichangeLayers.Header = Lingua.MLingua(73, "Change layer")
                            cmiProperties.Items.Add(cmichangeLayers)
                            AddHandler cmichangeLayers.Click, AddressOf changeLayersMulti
                        ElseIf isAllText Then
                            Dim cmichangeLayers As New MenuItem
                            cmichangeLayers.Header = Lingua.MLingua(73, "Change layer")
                            cmiProperties.Items.Add(cmichangeLayers)
                            AddHandler cmichangeLayers.Click, AddressOf changeLayersMultiTesto
                        End If

                        Dim cmichangeCutProperties As New MenuItem
                        cmichangeCutProperties.Header = Lingua.MLingua(91, "Change cut property")
                        cmiProperties.Items.Add(cmichangeCutProperties)
                        AddHandler cmichangeCutProperties.Click, AddressOf ChangeCutPropertyMulti
                End Select
            End If
            ' The final assignment covers the non-empty selection branches. The flag is cleared
            ' only after the menu is fully built.
            ScrollView.ContextMenu = cm
            clickDiDestro = False
        End If
    End Sub

    ''' <summary>
    ''' Questa viene usata per portare sopra un elemento(pelle o lembo o clipart o misurino)
    ''' </summary>
    Public Sub PortaSopra()
        ' Starts from -100000 and keeps the highest ZIndex among the Image children of CanvasPP.
        ' Every selected element is then given that value plus one. For example, images at Z 0, 3
        ' and 7 put all selected elements at 8. With no Image children, they get -99999.
        Dim maxZ As Integer = -100000
        For Each OPEL As UIElement In CanvasPP.Children
            If TypeOf OPEL Is System.Windows.Controls.Image AndAlso Panel.GetZIndex(OPEL) > maxZ Then
                maxZ = Panel.GetZIndex(OPEL)
            End If
        Next
        ' All selected elements receive the same ZIndex. Their order relative to each other is
        ' then settled by their position in CanvasPP.Children. Each repeated call raises the top
        ' value by one again.
        For i = 0 To VariabiliGlobali.selectedElements.Count - 1
            Panel.SetZIndex(VariabiliGlobali.selectedElements(i), maxZ + 1)
        Next
    End Sub

    ''' <summary>
    ''' Questa viene usata per portare sotto un elemento(pelle o lembo o clipart o misurino)
    ''' </summary>
    Public Sub PortaSotto()
        ' Mirrors PortaSopra. It starts from 100000, finds the lowest ZIndex among Image children,
        ' and sets every selected element one below it. For example, images at Z 0, 3 and 7 put
        ' the selection at -1. The scan includes the selected elements themselves when they are
        ' Images.
        Dim minZ As Integer = 100000
        For Each OPEL As UIElement In CanvasPP.Children
            If TypeOf OPEL Is System.Windows.Controls.Image AndAlso Panel.GetZIndex(OPEL) < minZ Then
                minZ = Panel.GetZIndex(OPEL)
            End If
        Next
        ' As with PortaSopra, the whole selection shares a single ZIndex. Calling it again lowers
        ' that shared value by one each time.
        For i = 0 To VariabiliGlobali.selectedElements.Count - 1
            Panel.SetZIndex(VariabiliGlobali.selectedElements(i), minZ - 1)
        Next
    End Sub

End Class
