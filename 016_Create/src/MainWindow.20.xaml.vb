' Brings the main window's property panel, position fields and command buttons into line with the
' current selection. A single private method counts selectedElements and reads the matching data
' from SelectedPassElements, so both shared lists must describe the same selection, item for item.
' It branches on the count: nothing selected, one element, or several. With one element, the
' opacity of the image's DrawingGroup decides whether it is shown as a single template or as a
' group. After the branch, helper predicates switch the merge, fan, array, outline and box-related
' controls on or off, and then AttivazioneSliderTrasparenza, AttivazioneCmdMulti and
' AttivazioneMenu run; ScatenaSelectionChangedComboBox and EnableTextChanged are held False while
' this method writes combo boxes and txtText.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Resources
Imports Create.FunzioniGrafiche
Imports Create.FunzioniGeneriche
Imports Create.VariabiliGlobali

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Builds its result entirely from side effects on controls and shared flags and returns
    ''' nothing. It uses selectedElements(0) as an Image whose Source is a DrawingImage, and
    ''' SelectedPassElements(0) as the matching pass element, so the single-element branch relies on
    ''' both lists being filled and in the same order.
    ''' </summary>
    Private Sub AggiornaInterfaccia()
        ' Cleared while the branches below set SelectedIndex on several combo boxes, and set back
        ' to True right after the Select Case, so code reading the flag can tell these changes
        ' come from this refresh and not from the user.
        ScatenaSelectionChangedComboBox = False
        ' The count comes from the image list, but every property shown below comes from
        ' SelectedPassElements.
        Dim selElementNumbers = selectedElements.Count

        Select Case selElementNumbers
            Case 0
                ' With nothing selected, the group icon is reset and every property tab is
                ' collapsed, including TabItemNoSelect, even though it is made the selected item
                ' first.
                Dim uriSourceG As New System.Uri("immagini\Igroup.ico", System.UriKind.Relative)
                imgGroup.Source = New System.Windows.Media.Imaging.BitmapImage(uriSourceG)
                TabControlProprieta.SelectedItem = TabItemNoSelect
                TabItemNoSelect.Visibility = Windows.Visibility.Collapsed
                TabItemGrouop.Visibility = Windows.Visibility.Collapsed
                tabitemProp.Visibility = Windows.Visibility.Collapsed
                tabitemPar.Visibility = Windows.Visibility.Collapsed
                tabitemCutPro.Visibility = Windows.Visibility.Collapsed

                ' When NonAggiornareSlideRotation is True the slider and its text keep their
                ' values; otherwise rotation goes back to 0 together with PreviousRotation.
                If NonAggiornareSlideRotation = False Then
                    sldRotate.Value = 0
                    updrotate.Text = 0
                    PreviousRotation = 0
                End If

                cmdSplitText.IsEnabled = False
                cmdConvertV000.IsEnabled = False
                chkTextInternal.IsEnabled = True

                ' Text size is editable only while the font family combo sits on its first entry.
                If cboFontFamily.SelectedIndex = 0 Then
                    updTextSize.IsEnabled = True
                End If


                cboFontFamily.IsEnabled = True

                ' All top and bottom position fields (X, Y, R, U) show zero formatted with
                ' VSettings.FormatString and are disabled, because there is nothing to move.
                updPosX.Text = Format(0, VSettings.FormatString)
                updPosY.Text = Format(0, VSettings.FormatString)
                updPosX.IsEnabled = False
                updPosY.IsEnabled = False
                updPosU.Text = Format(0, VSettings.FormatString)
                updPosR.Text = Format(0, VSettings.FormatString)
                updPosX.IsEnabled = False
                updPosY.IsEnabled = False
                updPosR.IsEnabled = False
                updPosU.IsEnabled = False
                updPosXBottom.Text = Format(0, VSettings.FormatString)
                updPosYBottom.Text = Format(0, VSettings.FormatString)
                updPosXBottom.IsEnabled = False
                updPosYBottom.IsEnabled = False
                updPosUBottom.Text = Format(0, VSettings.FormatString)
                updPosRBottom.Text = Format(0, VSettings.FormatString)
                updPosXBottom.IsEnabled = False
                updPosYBottom.IsEnabled = False
                updPosRBottom.IsEnabled = False
                updPosUBottom.IsEnabled = False
                cmdLargeVGroove.IsEnabled = False

                grpRotate.IsEnabled = True

                ' EnableTextChanged is off while the placeholder text is written, so the
                ' text-change path does not treat it as an edit; SelectedTest is cleared in the
                ' same window.
                EnableTextChanged = False
                txtText.Text = "ABC123"
                SelectedTest = Nothing
                EnableTextChanged = True
                cmdSplitText.IsEnabled = False
                cmdConvertV000.IsEnabled = False
                chkTextInternal.IsEnabled = True
                cboFontFamily.IsEnabled = True

                ' The nine layer combos go back to their first entry;
                ' ScatenaSelectionChangedComboBox is still False here.
                cboL1.SelectedIndex = 0
                cboL2.SelectedIndex = 0
                cboL3.SelectedIndex = 0
                cboL4.SelectedIndex = 0
                cboL5.SelectedIndex = 0
                cboL6.SelectedIndex = 0
                cboL7.SelectedIndex = 0
                cboL8.SelectedIndex = 0
                cboL9.SelectedIndex = 0

                lblNum.Visibility = Windows.Visibility.Hidden
                lblNumG.Visibility = Windows.Visibility.Hidden

            Case 1

                ' UpdatePositionAndBounds runs first so that Position, BottomPosition,
                ' TopBoundsreal and bottomBoundsreal read further down are current.
                Dim sel = SelectedPassElements.Item(0)
                sel.UpdatePositionAndBounds()
                ' A DrawingGroup opacity of exactly 0.99 marks a single template and fills the
                ' property tabs; any other opacity takes the Else branch, which shows the element
                ' as a group. The casts throw InvalidCastException if the Source is not a
                ' DrawingImage or its Drawing is not a DrawingGroup.
                If CType(CType(CType(selectedElements(0), Controls.Image).Source, Windows.Media.DrawingImage).Drawing, Windows.Media.DrawingGroup).Opacity = 0.99 Then

                    txtTemplate.Text = sel.TemplateCode
                    updOpeningW.Text = Format(sel.ObjTemplate.width, VSettings.FormatString)
                    updOpeningH.Text = Format(sel.ObjTemplate.height, VSettings.FormatString)

                    ' Each aperture fills one row of layer controls, found by LayerGetObject from
                    ' a name prefix and the aperture Number; in WPF's Visibility enum, 0 is
                    ' Visible and 1 is Hidden.
                    For Each elem As create.Apertura In SelectedPassElements.Item(0).Apertures

                        CType(LayerGetObject("txtl", elem.Number), TextBox).Text = CStr(elem.Layer)
                        CType(LayerGetObject("txtl", elem.Number), TextBox).Visibility = 0
                        CType(LayerGetObject("chkl", elem.Number), CheckBox).IsChecked = True
                        CType(LayerGetObject("chkl", elem.Number), CheckBox).Visibility = 0
                        CType(LayerGetObject("cmdl", elem.Number), Button).Visibility = 0
                        CType(LayerGetObject("imgl", elem.Number), Image).Visibility = 0
                        CType(LayerGetObject("imgl", elem.Number), Image).Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri("/immagini/" & GetToolIconName(elem.UtensileCode) & ".ico", System.UriKind.Relative))
                        Dim desc As String = ""

                        ' ListaTool is searched first and ListaDetTool second, and the last match
                        ' wins, so a detail description replaces a tool description. If nothing
                        ' matches, desc stays empty and the tooltip is the code followed by a
                        ' space.
                        For Each tools In ListaTool
                            If tools.ToolCode = elem.UtensileCode Then
                                desc = tools.ToolDescription
                            End If
                        Next

                        For Each tools In ListaDetTool
                            If tools.ToolsDetailCode = elem.UtensileCode Then
                                desc = tools.Description
                            End If
                        Next

                        CType(LayerGetObject("imgl", elem.Number), Image).ToolTip = elem.UtensileCode & " " & desc

                        ' Only apertures numbered 2 and up on non-text templates get a distance
                        ' field; aperture n reads distances(n - 2), so aperture 3 shows
                        ' distances(1).
                        If (elem.Number <> 1) And (TypeOf sel.ObjTemplate Is _0_WPFLibrary.Testo) = False Then  'solo per le linee sulle colonne
                            CType(LayerGetObject("updl", elem.Number), MyTextBox.UserControl1).Text = Format(sel.ObjTemplate.distances(elem.Number - 2), VSettings.FormatString)
                            CType(LayerGetObject("updl", elem.Number), MyTextBox.UserControl1).Visibility = 0
                        End If

                        ' CutType is used directly as the combo index, so its values must line up
                        ' with the combo's item order.
                        CType(LayerGetObject("cbol", elem.Number), ComboBox).SelectedIndex = elem.CutType
                        CType(LayerGetObject("cbol", elem.Number), ComboBox).Visibility = 0

                        ' For a text template the font family is copied to its combo, the layer
                        ' checkbox is locked and the distance field is hidden; the internal and
                        ' external labels appear only when the text has more than one aperture.
                        If TypeOf sel.ObjTemplate Is _0_WPFLibrary.Testo Then
                            cboFontFamily.SelectedIndex = sel.ObjTemplate.FontFamily
                            CType(LayerGetObject("chkl", elem.Number), CheckBox).IsEnabled = False
                            CType(LayerGetObject("updl", elem.Number), MyTextBox.UserControl1).Visibility = 1

                            If sel.Apertures.Count > 1 Then
                                lblTextInt.Visibility = 0
                                lblTextExt.Visibility = 0
                            Else
                                lblTextInt.Visibility = 1
                                lblTextExt.Visibility = 1
                            End If
                        Else
                            ' For other templates, aperture 1 leaves its checkbox and distance
                            ' field untouched; later apertures get an enabled checkbox and a
                            ' visible distance field.
                            If elem.Number <> 1 Then
                                CType(LayerGetObject("chkl", elem.Number), CheckBox).IsEnabled = True
                                CType(LayerGetObject("updl", elem.Number), MyTextBox.UserControl1).Visibility = 0
                            End If

                            lblTextInt.Visibility = 1
                            lblTextExt.Visibility = 1
                        End If

                        cmdLargeVGroove.IsEnabled = True
                    Next

                    ' A second pass over grdLayers hides rows beyond the aperture count, reading
                    ' the row number each control keeps in Tag. With 3 apertures, every control
                    ' whose Tag is 4 or more is unchecked or hidden.
                    For c = 0 To VisualTreeHelper.GetChildrenCount(grdLayers) - 1

                        Dim ChildGrid As Windows.Media.Visual = Windows.Media.VisualTreeHelper.GetChild(grdLayers, c)

                        If TypeOf ChildGrid Is CheckBox AndAlso CType(ChildGrid, CheckBox).Tag >= sel.Apertures.Count + 1 Then
                            CType(ChildGrid, CheckBox).IsChecked = False
                        End If

                        ' Combo boxes, buttons, text boxes, numeric boxes and images whose name
                        ' starts with "imgL" (a case-sensitive match) in those rows are hidden;
                        ' Tag and name are read through late binding.
                        If CObj(ChildGrid).Tag >= sel.Apertures.Count + 1 And (TypeOf ChildGrid Is ComboBox Or TypeOf ChildGrid Is Button Or TypeOf ChildGrid Is TextBox Or TypeOf ChildGrid Is MyTextBox.UserControl1 Or CObj(ChildGrid).name.ToString.StartsWith("imgL")) Then
                            CObj(ChildGrid).Visibility = Windows.Visibility.Hidden
                        End If
                    Next

                    ' X and Y show Position. R and U are the space left to the panel edge: with
                    ' MyPassP width 500, bound width 120 and X 30, R shows 350.
                    updPosX.IsEnabled = True
                    updPosY.IsEnabled = True
                    updPosX.Text = Format(sel.Position.X, VSettings.FormatString)
                    updPosY.Text = Format(sel.Position.Y, VSettings.FormatString)

                    updPosXBottom.IsEnabled = True
                    updPosYBottom.IsEnabled = True
                    updPosXBottom.Text = Format(sel.BottomPosition.X, VSettings.FormatString)
                    updPosYBottom.Text = Format(sel.BottomPosition.Y, VSettings.FormatString)

                    updPosR.IsEnabled = True
                    updPosU.IsEnabled = True
                    updPosR.Text = Format(MyPassP.Width - (sel.TopBoundsreal.Width + sel.Position.X), VSettings.FormatString)
                    updPosU.Text = Format(MyPassP.Height - (sel.TopBoundsreal.Height + sel.Position.Y), VSettings.FormatString)

                    updPosRBottom.IsEnabled = True
                    updPosUBottom.IsEnabled = True

                    ' For a TESTO template the bottom margins use the top bounds; other templates
                    ' use bottomBoundsreal.
                    If sel.TemplateCode.ToUpper = "TESTO" Then
                        updPosRBottom.Text = Format(MyPassP.Width - (sel.TopBoundsreal.Width + sel.BottomPosition.X), VSettings.FormatString)
                        updPosUBottom.Text = Format(MyPassP.Height - (sel.TopBoundsreal.Height + sel.BottomPosition.Y), VSettings.FormatString)
                    Else
                        updPosRBottom.Text = Format(MyPassP.Width - (sel.bottomBoundsreal.Width + sel.BottomPosition.X), VSettings.FormatString)
                        updPosUBottom.Text = Format(MyPassP.Height - (sel.bottomBoundsreal.Height + sel.BottomPosition.Y), VSettings.FormatString)
                    End If

                    ' The slider takes the element's RotationAngle unless
                    ' NonAggiornareSlideRotation is set, and PreviousRotation restarts at 0.
                    If NonAggiornareSlideRotation = False Then
                        sldRotate.Value = sel.RotationAngle
                        updrotate.Text = sel.RotationAngle
                        PreviousRotation = 0
                    End If

                    ' A single template gets the Igroup icon, while a group (the Else branch
                    ' below) gets Iungroup.
                    Dim uriSource As New System.Uri("immagini\Igroup.ico", System.UriKind.Relative)
                    imgGroup.Source = New System.Windows.Media.Imaging.BitmapImage(uriSource)

                    ' ovviare al bug con selectedindex 3 dovuto al tab advance visibile, stamp dopo solo agg proprietà

                    If TabControlProprieta.SelectedIndex = 0 Or TabControlProprieta.SelectedIndex = 1 Or TabControlProprieta.SelectedIndex = 2 Then
                        ' For tab indexes 0 to 2, assigning the current item again keeps the
                        ' user's tab; any other index switches to tabitemProp.
                        TabControlProprieta.SelectedItem = TabControlProprieta.SelectedItem
                    Else
                        TabControlProprieta.SelectedItem = tabitemProp
                    End If

                    ' Index 1 is the parameters tab, which is refreshed through Parameters for
                    ' this element.
                    If TabControlProprieta.SelectedIndex = 1 Then
                        Parameters(SelectedPassElements.Item(0))
                    End If

                    TabItemGrouop.Visibility = Windows.Visibility.Collapsed
                    tabitemProp.Visibility = Windows.Visibility.Visible
                    tabitemPar.Visibility = Windows.Visibility.Visible
                    tabitemCutPro.Visibility = Windows.Visibility.Visible
                    TabItemNoSelect.Visibility = Windows.Visibility.Collapsed

                    ' LiftBlade and CutIndex are read from the element into their own controls.
                    CheckBox1.IsChecked = sel.LiftBlade
                    updCutIndex.Text = sel.CutIndex

                    ' -1 marks an element whose overcut was never set. The default is converted
                    ' from VSettings.OvalOvercutLenght with ConvertUM("mm", …) and written back to
                    ' sel, so later refreshes take the Else branch.
                    If sel.OvalOvercut = -1 Then 'se è la prima volta che evidenzio l'oggetto li assegno i parametri standard
                        sel.OvalOvercut = FunzioniGeneriche.ConvertUM("mm", VariabiliGlobali.VSettings.OvalOvercutLenght)
                        updOvalOvercut.Text = FunzioniGeneriche.ConvertUM("mm", VariabiliGlobali.VSettings.OvalOvercutLenght)
                    Else
                        updOvalOvercut.Text = sel.OvalOvercut
                    End If

                    ' Rotation is disabled only for a V000 template whose path islinea accepts;
                    ' because of AndAlso, islinea is called only for V000.
                    If SelectedPassElements.Item(0).TemplateCode = "V000" AndAlso islinea(SelectedPassElements.Item(0).ObjTemplate.pathgeo) Then
                        grpRotate.IsEnabled = False
                    Else
                        grpRotate.IsEnabled = True
                    End If

                    ' S999 and S998 templates show the measure radio buttons and images and hide
                    ' the template, layer and advanced controls. Of the two tab selections,
                    ' tabitemProp is set last and ends up selected.
                    If SelectedPassElements.Item(0).TemplateCode = "S999" Or SelectedPassElements.Item(0).TemplateCode = "S998" Then
                        rdbMisureL.Visibility = Windows.Visibility.Visible
                        rdbMisureR.Visibility = Windows.Visibility.Visible
                        lblTemplate.Visibility = Windows.Visibility.Hidden
                        txtTemplate.Visibility = Windows.Visibility.Hidden
                        cmdChangeTemplate.Visibility = Windows.Visibility.Hidden
                        cboDefOpenSizes.Visibility = Windows.Visibility.Hidden

                        cbxSingleProportional.Visibility = Windows.Visibility.Hidden
                        cmdSwapOpening.Visibility = Windows.Visibility.Hidden
                        grpLayers.Visibility = Windows.Visibility.Hidden
                        tabitemAdvance.Visibility = Windows.Visibility.Collapsed

                        tabitemPosit.IsSelected = True


                        imgMeasureL.Visibility = Windows.Visibility.Visible
                        imgMeasureR.Visibility = Windows.Visibility.Visible
                        tabitemCutPro.Visibility = Windows.Visibility.Collapsed
                        tabitemPar.Visibility = Windows.Visibility.Collapsed

                        tabitemProp.IsSelected = True
                    Else
                        ' All other templates restore the template, layer and advanced controls
                        ' and hide the measure ones.
                        rdbMisureL.Visibility = Windows.Visibility.Hidden
                        rdbMisureR.Visibility = Windows.Visibility.Hidden
                        lblTemplate.Visibility = Windows.Visibility.Visible
                        txtTemplate.Visibility = Windows.Visibility.Visible
                        cmdChangeTemplate.Visibility = Windows.Visibility.Visible
                        cboDefOpenSizes.Visibility = Windows.Visibility.Visible

                        cbxSingleProportional.Visibility = Windows.Visibility.Visible
                        cmdSwapOpening.Visibility = Windows.Visibility.Visible
                        grpLayers.Visibility = Windows.Visibility.Visible
                        tabitemAdvance.Visibility = Windows.Visibility.Visible

                        imgMeasureL.Visibility = Windows.Visibility.Hidden
                        imgMeasureR.Visibility = Windows.Visibility.Hidden
                        tabitemCutPro.Visibility = Windows.Visibility.Visible
                        tabitemPar.Visibility = Windows.Visibility.Visible

                    End If
                Else
                    ' The group size fields and the proportional checkbox are shown and re-enabled
                    ' on every refresh; the rotation check below may lock the checkbox again.
                    grpRotate.IsEnabled = True

                    lblGrpHeight.Visibility = Windows.Visibility.Visible
                    lblGrpWidth.Visibility = Windows.Visibility.Visible
                    updGrpWidth.Visibility = Windows.Visibility.Visible
                    updGrpHeight.Visibility = Windows.Visibility.Visible
                    cbxGroupProportional.Visibility = Windows.Visibility.Visible
                    cbxGroupProportional.IsEnabled = True

                    Dim uriSource As New System.Uri("immagini\Iungroup.ico", System.UriKind.Relative)
                    imgGroup.Source = New System.Windows.Media.Imaging.BitmapImage(uriSource)

                    TabControlProprieta.SelectedItem = TabItemGrouop
                    TabItemGrouop.Visibility = Windows.Visibility.Visible
                    tabitemProp.Visibility = Windows.Visibility.Collapsed
                    tabitemPar.Visibility = Windows.Visibility.Collapsed
                    tabitemCutPro.Visibility = Windows.Visibility.Collapsed
                    TabItemNoSelect.Visibility = Windows.Visibility.Collapsed

                    updPosX.IsEnabled = True
                    updPosY.IsEnabled = True
                    updPosR.IsEnabled = True
                    updPosU.IsEnabled = True

                    updPosXBottom.IsEnabled = True
                    updPosYBottom.IsEnabled = True
                    updPosRBottom.IsEnabled = True
                    updPosUBottom.IsEnabled = True

                    ' MinXYGroup returns the drawing's top-left point in canvas coordinates. XReal
                    ' and YReal convert that point to real units, using CanvasPP and the MyPassP
                    ' size.
                    Dim puntoMin As New Point

                    Dim drwg As Windows.Media.DrawingGroup

                    drwg = CType(CType(selectedElements(0), Controls.Image).Source, Windows.Media.DrawingImage).Drawing

                    puntoMin = _0_WPFLibrary.TrasformGeo.MinXYGroup(drwg, New Point(1000000, 1000000), False)

                    updPosX.Text = Format(FunzioniGrafiche.XReal(puntoMin.X, CanvasPP, MyPassP.Width), VSettings.FormatString)
                    ' Y is taken from the minimum screen Y plus the on-screen bound height, which
                    ' is the group's lower screen edge, before YReal converts it.
                    updPosY.Text = Format(FunzioniGrafiche.YReal(puntoMin.Y + MultiSelectBoundVideo(False).Height, CanvasPP, MyPassP.Height), VSettings.FormatString)
                    ' The R and U margins and the bottom fields use the real multi-selection
                    ' bounds and are not converted from the drawing.
                    updPosR.Text = Format(MyPassP.Width - (MultiSelectBoundReal(False).Right), VSettings.FormatString)
                    updPosU.Text = Format(MyPassP.Height - (MultiSelectBoundReal(False).Bottom), VSettings.FormatString)

                    updPosXBottom.Text = Format(MultiSelectBottomBoundReal(False).Left, VSettings.FormatString)
                    updPosYBottom.Text = Format(MultiSelectBottomBoundReal(False).Top, VSettings.FormatString)

                    updPosRBottom.Text = Format(MyPassP.Width - (MultiSelectBottomBoundReal(False).Right), VSettings.FormatString)
                    updPosUBottom.Text = Format(MyPassP.Height - (MultiSelectBottomBoundReal(False).Bottom), VSettings.FormatString)

                    updGrpWidth.Text = Format(MultiSelectBoundReal(False).Width, VSettings.FormatString)


                    updGrpHeight.Text = Format(MultiSelectBoundReal(False).Height, VSettings.FormatString)

                    ' If any member is rotated, proportional scaling is forced on and its checkbox
                    ' is locked.
                    For Each elem In SelectedPassElements
                        If elem.RotationAngle <> 0 Then
                            cbxGroupProportional.IsChecked = True
                            cbxGroupProportional.IsEnabled = False
                        End If
                    Next
                End If

                ' This check runs for both single templates and groups in this branch; TESTO is
                ' compared in upper case.
                If SelectedPassElements.Item(0).TemplateCode.ToUpper = "TESTO" Then
                    EnableTextChanged = False
                    txtText.Text = CType(SelectedPassElements.Item(0).ObjTemplate, _0_WPFLibrary.Testo).Testo

                    ' If the stored font name is installed it is selected by name; otherwise the
                    ' combo falls back to the index VSettings.DefTTFFont.
                    If FontExist(CType(SelectedPassElements.Item(0).ObjTemplate, _0_WPFLibrary.Testo).Nomefont) Then
                        cboTextFont.Text = CType(SelectedPassElements.Item(0).ObjTemplate, _0_WPFLibrary.Testo).Nomefont
                    Else
                        cboTextFont.SelectedIndex = VariabiliGlobali.VSettings.DefTTFFont
                    End If


                    ' SelectedTest keeps the Testo object, and it is assigned while text-change
                    ' handling is still off.
                    SelectedTest = CType(SelectedPassElements.Item(0).ObjTemplate, _0_WPFLibrary.Testo)
                    EnableTextChanged = True

                    ' Split and convert to V000 are offered only for text; the internal-cut
                    ' option, font family and size are locked.
                    cmdSplitText.IsEnabled = True
                    cmdConvertV000.IsEnabled = True
                    chkTextInternal.IsEnabled = False
                    cboFontFamily.IsEnabled = False
                    updTextSize.IsEnabled = False

                Else
                    ' For non-text elements the text controls go back to the same placeholder
                    ' state as with nothing selected.
                    EnableTextChanged = False
                    txtText.Text = "ABC123"
                    SelectedTest = Nothing
                    EnableTextChanged = True
                    cmdSplitText.IsEnabled = False
                    cmdConvertV000.IsEnabled = False
                    chkTextInternal.IsEnabled = True

                    If cboFontFamily.SelectedIndex = 0 Then
                        updTextSize.IsEnabled = True
                    End If

                    cboFontFamily.IsEnabled = True
                End If


                sel = Nothing

                ' On the cut index tool tab, both labels show the number that
                ' NumeroApertura(Nothing) returns.
                If TabStrumenti.SelectedItem Is TabItemCutIndex Then
                    lblNum.Visibility = Windows.Visibility.Visible
                    lblNumG.Visibility = Windows.Visibility.Visible

                    lblNum.Content = "# " & NumeroApertura(Nothing)
                    lblNumG.Content = "# " & NumeroApertura(Nothing)
                End If

            ' With several elements the group tab is shown but its size fields are hidden. X and Y
            ' are read directly from the left and top of the real multi-selection bounds, unlike
            ' the single-group case, which converts from the drawing.
            Case Is > 1

                grpRotate.IsEnabled = True

                Dim uriSourceG As New System.Uri("immagini\Igroup.ico", System.UriKind.Relative)
                imgGroup.Source = New System.Windows.Media.Imaging.BitmapImage(uriSourceG)

                TabControlProprieta.SelectedItem = TabItemGrouop
                TabItemGrouop.Visibility = Windows.Visibility.Visible
                tabitemProp.Visibility = Windows.Visibility.Collapsed
                tabitemPar.Visibility = Windows.Visibility.Collapsed
                tabitemCutPro.Visibility = Windows.Visibility.Collapsed

                lblGrpHeight.Visibility = Windows.Visibility.Hidden
                lblGrpWidth.Visibility = Windows.Visibility.Hidden
                updGrpWidth.Visibility = Windows.Visibility.Hidden
                updGrpHeight.Visibility = Windows.Visibility.Hidden
                cbxGroupProportional.Visibility = Windows.Visibility.Hidden

                updPosX.IsEnabled = True
                updPosY.IsEnabled = True
                updPosX.Text = Format(MultiSelectBoundReal(False).Left, VSettings.FormatString)
                updPosY.Text = Format(MultiSelectBoundReal(False).Top, VSettings.FormatString)
                updPosR.IsEnabled = True
                updPosU.IsEnabled = True
                updPosR.Text = Format(MyPassP.Width - (MultiSelectBoundReal(False).Right), VSettings.FormatString)
                updPosU.Text = Format(MyPassP.Height - (MultiSelectBoundReal(False).Bottom), VSettings.FormatString)

                updPosXBottom.Text = Format(MultiSelectBottomBoundReal(False).Left, VSettings.FormatString)
                updPosYBottom.Text = Format(MultiSelectBottomBoundReal(False).Top, VSettings.FormatString)
                updPosRBottom.Text = Format(MyPassP.Width - (MultiSelectBottomBoundReal(False).Right), VSettings.FormatString)
                updPosUBottom.Text = Format(MyPassP.Height - (MultiSelectBottomBoundReal(False).Bottom), VSettings.FormatString)

                updPosXBottom.IsEnabled = True
                updPosYBottom.IsEnabled = True
                updPosRBottom.IsEnabled = True
                updPosUBottom.IsEnabled = True

                lblNum.Visibility = Windows.Visibility.Hidden
                lblNumG.Visibility = Windows.Visibility.Hidden

        End Select

        ' Combo selection changes count as user actions again from here on.
        ScatenaSelectionChangedComboBox = True

        'Attivazione pulsanti riferiti ai merge

        If CanMerge() Then
            ' Union and intersect follow CanMerge; the two trim commands also need exactly two
            ' pass elements.
            cmdUnion.IsEnabled = True
            mnuWeld.IsEnabled = True
            cmdIntersect.IsEnabled = True
            mnuIntersect.IsEnabled = True

            If SelectedPassElements.Count <> 2 Then
                cmdTrimTop.IsEnabled = False
                cmdTrimBottom.IsEnabled = False
                mnuTrimBT.IsEnabled = False
                mnuTrimTB.IsEnabled = False
            Else
                cmdTrimTop.IsEnabled = True
                cmdTrimBottom.IsEnabled = True
                mnuTrimBT.IsEnabled = True
                mnuTrimTB.IsEnabled = True
            End If

        Else
            cmdUnion.IsEnabled = False
            mnuWeld.IsEnabled = False
            cmdIntersect.IsEnabled = False
            mnuIntersect.IsEnabled = False
            cmdTrimTop.IsEnabled = False
            mnuTrimBT.IsEnabled = False
            cmdTrimBottom.IsEnabled = False
            mnuTrimTB.IsEnabled = False
        End If

        ' The fan operations group follows Canfan.
        If Canfan() Then
            grpFunOp.IsEnabled = True
        Else
            grpFunOp.IsEnabled = False
        End If

        ' Array is offered only when CanArray allows it.
        If CanArray() Then
            cmdArray.IsEnabled = True
        Else
            cmdArray.IsEnabled = False
        End If

        ' Outline and large V groove depend only on whether any pass element is selected; this
        ' replaces whatever the branches above set.
        If SelectedPassElements.Count > 0 Then
            cmdLargeVGroove.IsEnabled = True
            cmdOutline.IsEnabled = True
        Else
            cmdLargeVGroove.IsEnabled = False
            cmdOutline.IsEnabled = False
        End If

        ' bloccaSbloccaCheckBox receives True only for a single V000 or TESTO element, compared in
        ' upper case.
        If (SelectedPassElements.Count = 1 AndAlso SelectedPassElements.Item(0).TemplateCode.ToUpper = "V000") Or (SelectedPassElements.Count = 1 AndAlso SelectedPassElements.Item(0).TemplateCode.ToUpper = "TESTO") Then
            bloccaSbloccaCheckBox(True)
        Else
            bloccaSbloccaCheckBox(False)
        End If

        ' The internal text cut checkbox is reset from VSettings.TextCutInternal on every refresh,
        ' whatever is selected.
        chkTextInternal.IsChecked = VariabiliGlobali.VSettings.TextCutInternal

        ' For a single corner-like element, "all corners" stays available only while the four
        ' corner fields hold identical text; otherwise it is disabled and unchecked. The
        ' comparison is on text, so "5" and "5.0" count as different.
        If SelectedPassElements.Count = 1 Then
            If isCornerLike(SelectedPassElements.Item(0)) = True Then
                If txtC1.Text = txtC2.Text And txtC1.Text = txtC3.Text And txtC1.Text = txtC4.Text Then
                    chkAllCorner.IsEnabled = True
                Else
                    chkAllCorner.IsEnabled = False
                    chkAllCorner.IsChecked = False
                End If
            End If



        End If

        ' On a box pass, items 6 to 12 of each of the nine layer combos are shown, and favourites,
        ' template insertion and template change are turned off. Items are addressed by index, so
        ' each combo needs at least 13 entries.
        If MyPassP.isBox Then
            For i = 1 To 9
                CType(LayerGetObject("CBOL", i), ComboBox).Items(6).visibility = Visibility.Visible
                CType(LayerGetObject("CBOL", i), ComboBox).Items(7).visibility = Visibility.Visible
                CType(LayerGetObject("CBOL", i), ComboBox).Items(8).visibility = Visibility.Visible
                CType(LayerGetObject("CBOL", i), ComboBox).Items(9).visibility = Visibility.Visible

                CType(LayerGetObject("CBOL", i), ComboBox).Items(10).visibility = Visibility.Visible
                CType(LayerGetObject("CBOL", i), ComboBox).Items(11).visibility = Visibility.Visible
                CType(LayerGetObject("CBOL", i), ComboBox).Items(12).visibility = Visibility.Visible
            Next

            TabPreferiti.IsEnabled = False
            mnuInsTemplate.IsEnabled = False

            cmdChangeTemplate.IsEnabled = False
        Else
            ' On a non-box pass, items 6, 7 and 9 to 12 are collapsed; item 8 is not touched here
            ' and keeps its current visibility.
            For i = 1 To 9
                CType(LayerGetObject("CBOL", i), ComboBox).Items(6).visibility = Visibility.Collapsed
                CType(LayerGetObject("CBOL", i), ComboBox).Items(7).visibility = Visibility.Collapsed

                CType(LayerGetObject("CBOL", i), ComboBox).Items(9).visibility = Visibility.Collapsed
                CType(LayerGetObject("CBOL", i), ComboBox).Items(10).visibility = Visibility.Collapsed

                CType(LayerGetObject("CBOL", i), ComboBox).Items(11).visibility = Visibility.Collapsed
                CType(LayerGetObject("CBOL", i), ComboBox).Items(12).visibility = Visibility.Collapsed
            Next

            ' Favourites and template insertion come back only when the cut index tab is not
            ' visible.
            If TabItemCutIndex.Visibility <> Visibility.Visible Then
                TabPreferiti.IsEnabled = True
                mnuInsTemplate.IsEnabled = True
            End If

            cmdChangeTemplate.IsEnabled = True
        End If

        ' These helpers run after all the state above is set, so they see the final
        ' selection-based enabling.
        AttivazioneSliderTrasparenza()
        AttivazioneCmdMulti()
        AttivazioneMenu()

        'gestione icona float
        If MyPassP.Floats.Count > 0 Then
            ' The float button glows while MyPassP has floats: the colour comes from the ARGB
            ' string through ColorConverter, with opacity 0.8 and size 7; without floats the
            ' effect is removed.
            Dim OG As New System.Windows.Media.Effects.OuterGlowBitmapEffect
            Dim cc As New System.Windows.Media.ColorConverter

            OG.GlowColor = cc.ConvertFrom("#FFB0C81D")
            OG.Opacity = 0.8
            OG.GlowSize = 7

            cmdFloat.BitmapEffect = OG
        Else
            cmdFloat.BitmapEffect = Nothing
        End If

        'disabilito voce avanzate per evitare che sblocchi cut index
        If TabStrumenti.SelectedItem Is TabItemCutIndex Then

            ' Both property tab controls are also disabled while the cut index tool is active;
            ' nothing in this method enables them again.
            tabitemAdvance.Visibility = Windows.Visibility.Collapsed

            TabControlProprieta.IsEnabled = False
            TabControl1.IsEnabled = False

        End If

        ' cmdUnione follows OKperUnioneTracciati, separately from the merge commands above.
        If OKperUnioneTracciati() = True Then
            cmdUnione.IsEnabled = True
        Else
            cmdUnione.IsEnabled = False
        End If
    End Sub

End Class
