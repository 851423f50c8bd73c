' Fills the properties panel from the current canvas selection, and provides the selection,
' grouping and bounding-box helpers behind it. Selected canvas Images sit in
' VariabiliGlobali.selectedElements and their pass elements sit in SelectedPassElements.
' SelectUIElement and DeselectAll keep the two lists and the node adorner in step, and
' AggiornaInterfaccia reads both lists to fill the labels, combo and tool icon. Each selected
' Image must carry a DrawingImage whose Drawing is a DrawingGroup. An opacity of exactly 0.99 on
' that group marks a single aperture drawing, while CreateGroup gives group containers a different
' opacity. The bound functions scan those drawings to get extreme points, either in canvas units
' or converted to real units.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports VStudioWDLL

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub AggiornaInterfaccia()
        Try

            ' The flag stays False while the panel writes cboL1 and is set back to True only at
            ' the end. An exception caught below sets it back to True in the Catch.
            ScatenaSelectionChangedComboBox = False
            ' n counts selected Images, not pass elements, so it picks which of the three panel
            ' layouts is shown.
            Dim n As Integer = VariabiliGlobali.selectedElements.Count
            If n = 0 Then
                ' With nothing selected, the four margin labels show 0 in the configured format,
                ' the aperture number is hidden and duplication is disabled.
                TabControlProprieta.SelectedItem = TabItemNoSelect
                TabItemNoSelect.Visibility = Visibility.Collapsed
                lblPosLValue.Content = Format(0, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                lblPosBValue.Content = Format(0, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                lblPosUValue.Content = Format(0, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                lblPosRValue.Content = Format(0, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                lblNum.Visibility = Visibility.Hidden
                cmdDuplica.IsEnabled = False
            ElseIf n = 1 Then
                Dim pel = SelectedPassElements(0)
                ' Dimensions, tool and margins are written only when the first selected drawing
                ' carries the 0.99 opacity marker. Otherwise only the number, alignment and
                ' duplicate fields below change.
                If CType(CType(CType(VariabiliGlobali.selectedElements.Item(0), Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = 0.99 Then
                    lblOpeningWValue.Content = Format(pel.ObjTemplate.width, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    lblOpeningHValue.Content = Format(pel.ObjTemplate.height, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    ' Every pass of this loop overwrites the same controls, so with several
                    ' apertures the panel ends up showing the last one's tool and cut type.
                    For Each elem In pel.Apertures
                        cmdL1.Visibility = Visibility.Visible
                        imgL1.Visibility = Visibility.Visible
                        imgL1.Source = New BitmapImage(New Uri("/immagini/" + FunzioniGeneriche.GetToolIconName(elem.UtensileCode) + ".ico", UriKind.Relative))
                        ' Setting SelectedIndex can raise SelectionChanged, which is why the flag
                        ' was cleared above. CutType must be a valid item index here.
                        cboL1.SelectedIndex = elem.CutType
                        Dim descrizioneAggiuntiva As String = FunzioniGeneriche.GetToolByCode(elem.UtensileCode).ToolDescription
                        Dim acc = FunzioniGeneriche.GetAccessoryByToolCode(elem.UtensileCode)
                        If Not acc Is Nothing Then
                            descrizioneAggiuntiva = descrizioneAggiuntiva + ", " + acc.Description
                        End If
                        imgL1.ToolTip = elem.UtensileCode + " " + descrizioneAggiuntiva
                        lblToolCode.Content = elem.UtensileCode.ToUpper
                    Next
                    ' Only the first aperture is tested. A cut type above 1000 has no combo entry,
                    ' so the combo, icon and tool code are blanked even though the loop filled
                    ' them.
                    If SelectedPassElements(0).Apertures(0).CutType > 1000 Then
                        cboL1.Text = ""
                        cboL1.SelectedIndex = -1
                        imgL1.Source = Nothing
                        lblToolCode.Content = ""
                    End If
                    lblPosLValue.Content = Format(pel.Position.X, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    lblPosBValue.Content = Format(pel.Position.Y, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    ' The right margin is the passepartout width minus the element's right edge.
                    ' For example, width 500, X 100 and element width 200 give 500 − (200 + 100) =
                    ' 200.
                    lblPosRValue.Content = Format(CType(VariabiliGlobali.MyPassP, VStudioWDLL.Passepartout).Width - (pel.TopBoundsreal.Width + pel.Position.X), VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    ' The U margin is computed the same way from the height, the element height
                    ' and Position.Y.
                    lblPosUValue.Content = Format(CType(VariabiliGlobali.MyPassP, VStudioWDLL.Passepartout).Height - (pel.TopBoundsreal.Height + pel.Position.Y), VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    TabControlProprieta.SelectedIndex = 0
                End If
                pel = Nothing
                lblNum.Visibility = Visibility.Visible
                ' The number label is shown only for a single selection and is built as "# "
                ' followed by NumeroApertura's result.
                lblNum.Content = "# " & NumeroApertura(Nothing)
                chkVCutAlignment.IsChecked = SelectedPassElements(0).VCutAlignment
                cmdDuplica.IsEnabled = True
            ElseIf n > 1 Then
                ' For multiple selections the size and margins come from MultiSelectBoundReal, the
                ' box around all selected drawings, rather than from one element.
                If CType(CType(CType(VariabiliGlobali.selectedElements.Item(0), Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = 0.99 Then
                    lblOpeningWValue.Content = Format(MultiSelectBoundReal.Width, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    lblOpeningHValue.Content = Format(MultiSelectBoundReal.Height, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    cmdL1.Visibility = Visibility.Visible
                    imgL1.Visibility = Visibility.Visible

                    Dim TuttoLavorato = True
                    Dim tuttoStesso = True

                    ' Compares each adjacent pair's first-aperture cut type. It fails on the first
                    ' mismatch or on any cut type above 1000 among all but the last element.
                    For i = 0 To SelectedPassElements.Count - 2
                        If Not SelectedPassElements(i).Apertures(0).CutType = SelectedPassElements(i + 1).Apertures(0).CutType Or SelectedPassElements(i).Apertures(0).CutType > 1000 Then
                            TuttoLavorato = False
                            Exit For
                        End If
                    Next
                    ' Does the same check for the tool code, so tuttoStesso means every first
                    ' aperture uses one tool.
                    For i = 0 To SelectedPassElements.Count - 2
                        If Not SelectedPassElements(i).Apertures(0).UtensileCode = SelectedPassElements(i + 1).Apertures(0).UtensileCode Or SelectedPassElements(i).Apertures(0).CutType > 1000 Then
                            tuttoStesso = False
                            Exit For
                        End If
                    Next
                    ' The loops never test the last element's own cut type. For example, tools
                    ' "A","A" with cut types 2,1500 pass the tool loop, and only this check clears
                    ' tuttoStesso.
                    If SelectedPassElements(SelectedPassElements.Count - 1).Apertures(0).CutType > 1000 Then
                        TuttoLavorato = False
                        tuttoStesso = False
                    End If

                    ' The shared icon, tooltip and tool code are shown only when every selected
                    ' element uses the same tool; mixed tools leave them blank.
                    If tuttoStesso Then
                        Dim elem = SelectedPassElements(0).Apertures(0)
                        imgL1.Source = New BitmapImage(New Uri("/immagini/" + FunzioniGeneriche.GetToolIconName(elem.UtensileCode) + ".ico", UriKind.Relative))
                        Dim descrizioneAggiuntiva As String = FunzioniGeneriche.GetToolByCode(elem.UtensileCode).ToolDescription
                        Dim acc = FunzioniGeneriche.GetAccessoryByToolCode(elem.UtensileCode)
                        If Not acc Is Nothing Then
                            descrizioneAggiuntiva = descrizioneAggiuntiva + ", " + acc.Description
                        End If
                        imgL1.ToolTip = elem.UtensileCode + " " + descrizioneAggiuntiva
                        lblToolCode.Content = elem.UtensileCode.ToUpper
                    Else
                        imgL1.Source = Nothing
                        lblToolCode.Content = ""
                    End If

                    If TuttoLavorato Then
                        Dim elem = SelectedPassElements(0).Apertures(0)
                        ' The index and the text are both taken from the combo item at CutType, so
                        ' CutType must be below cboL1.Items.Count.
                        cboL1.SelectedIndex = elem.CutType
                        cboL1.Text = CType(cboL1.Items.Item(elem.CutType), ComboBoxItem).Content
                        ' DoEvents runs while ScatenaSelectionChangedComboBox is still False.
                        DoEvents(Dispatcher)
                    Else
                        cboL1.Text = ""
                        cboL1.SelectedIndex = -1
                    End If
                    ' Left and Top of the multi-selection box serve as the L and B margins. R and
                    ' U subtract the box's far edges from the passepartout size.
                    lblPosLValue.Content = Format(MultiSelectBoundReal.Left, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    lblPosBValue.Content = Format(MultiSelectBoundReal.Top, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    lblPosRValue.Content = Format(CType(VariabiliGlobali.MyPassP, VStudioWDLL.Passepartout).Width - (MultiSelectBoundReal.Width + MultiSelectBoundReal.Left), VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    lblPosUValue.Content = Format(CType(VariabiliGlobali.MyPassP, VStudioWDLL.Passepartout).Height - (MultiSelectBoundReal.Height + MultiSelectBoundReal.Top), VStudioWDLL.LavorazioneShared.VSettings.FormatString)
                    TabControlProprieta.SelectedIndex = 0
                End If
                ' Duplication stays enabled for multiple selections, but no single aperture number
                ' applies.
                lblNum.Visibility = Visibility.Hidden
                cmdDuplica.IsEnabled = True
            End If
            ScatenaSelectionChangedComboBox = True
            DoEvents(Dispatcher)
            ' The join button is re-evaluated on every refresh, after the flag is restored.
            If OKperUnioneTracciati() Then cmdUnione.IsEnabled = True Else cmdUnione.IsEnabled = False
        Catch ex As Exception
            ScatenaSelectionChangedComboBox = True
            System.Diagnostics.Debug.WriteLine(ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' W and H fall back to the template's own size only when both are −1, so passing just one of
    ''' them leaves the other at −1. Only templates whose type name is "V000", in any letter case,
    ''' are redrawn. PosX and PosY both at −1 give a redraw with no position and no scale, and scala
    ''' is ignored in that case.
    ''' </summary>
    Public Sub ReBuildObjectTemplate(ByRef template As Object, Optional ByVal ConsiderOlDistances As Boolean = True, Optional ByVal PosX As Double = -1.0, Optional ByVal PosY As Double = -1.0, Optional ByVal W As Double = -1.0, Optional ByVal H As Double = -1.0, Optional ByVal ConsiderOldLayer As Boolean = False, Optional ByVal scala As ScaleTransform = Nothing)
        If W = -1.0 And H = -1.0 Then
            W = CType(template, _0_WPFLibrary.V000).Width
            H = CType(template, _0_WPFLibrary.V000).Height
        End If
        Select Case template.GetType.Name.ToUpper
            Case "V000"
                If PosX = -1.0 And PosY = -1.0 Then
                    CType(template, _0_WPFLibrary.V000).Redraw(W, H, -1.0, -1.0, Nothing)
                Else
                    CType(template, _0_WPFLibrary.V000).Redraw(W, H, PosX, PosY, scala)
                End If
        End Select
    End Sub

    Private Sub DeselectAll()
        ' A node adorner exists only for a single selection (see SelectUIElement), so it is
        ' removed only in that case.
        If SelectedPassElements.Count = 1 Then RimuoviNodeAdorner(selectedElement)
        For Each elem In SelectedPassElements
            elem.isSelected = False
        Next
        ' Both selection lists are cleared together so that they stay parallel.
        VariabiliGlobali.selectedElements.Clear()
        SelectedPassElements.Clear()
        selected = False
        ' Resets the marks on all four rulers to 0.
        TopRuler.MarkPosition(0)
        BottomRuler.MarkPosition(0)
        leftRuler.MarkPosition(0)
        RightRuler.MarkPosition(0)
    End Sub

    Private Sub SelectUIElement(ByVal SelectedUiElement As UIElement, ByVal SingleSelect As Boolean, Optional ByVal AggiornaBarra As Boolean = True)

        ' With SingleSelect the previous selection is dropped first; otherwise the element is
        ' added to it.
        If SingleSelect Then DeselectAll()
        selectedElement = SelectedUiElement
        VariabiliGlobali.selectedElements.Add(selectedElement)
        ' Needs the element to be an Image whose DrawingImage holds a DrawingGroup. Any other
        ' shape throws InvalidCastException here.
        RiempiSelectedPassElemets(CType(CType(CType(selectedElement, Image).Source, DrawingImage).Drawing, DrawingGroup))
        ' Callers selecting many elements in a row can pass AggiornaBarra False to skip the status
        ' bar refresh on each one.
        If AggiornaBarra Then AggiornaStatusBar()
        ' The starting-point adorner is shown only with exactly one pass element selected and the
        ' menu option checked. Otherwise any adorner on the first selected element is removed.
        If SelectedPassElements.Count = 1 And mnuItemStartingPoint.IsChecked Then
            AdornSelectePel()
        Else
            RimuoviNodeAdorner(VariabiliGlobali.selectedElements.Item(0))
        End If

    End Sub

    ''' <summary>
    ''' Matches by reference (Is) against the first aperture's GeoDrawVideo, so an equal but
    ''' separate geometry gives False. A group without the 0.99 marker is searched depth-first
    ''' through its children.
    ''' </summary>
    Private Function UiElementContainsPassElement(ByRef Pelem As PassElement, ByRef Uielem As DrawingGroup) As Boolean
        If Uielem.Opacity = 0.99 Then
            'l'ultimo children è un gruppo che al suo interno contiene solo la geometria video
            If CType(CType(Uielem.Children(Uielem.Children.Count - 1), DrawingGroup).Children(0), GeometryDrawing) Is Pelem.Apertures(0).GeoDrawVideo Then
                Return True
            Else
                Return False
            End If
        Else
            ' Every child of a group is cast to DrawingGroup, so a group holding any other Drawing
            ' type throws InvalidCastException.
            For Each j As DrawingGroup In Uielem.Children
                If UiElementContainsPassElement(Pelem, j) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    Private Sub CreateGroup(ByVal lista As List(Of DrawingGroup))
        'creo un unico drawingGroup
        Dim dg As New DrawingGroup
        For i As Long = 0 To lista.Count - 1
            dg.Children.Add(lista.Item(i))
        Next
        ' Any value other than 0.99 makes UiElementContainsPassElement and AggiornaInterfaccia
        ' treat this drawing as a group container, not as a single aperture.
        dg.Opacity = 100.0 'non è opaco al mouse

        'creo una image
        Dim img As New Image
        'creo un drawingimage
        Dim dimg As New DrawingImage
        dimg.Drawing = dg
        'assegno le sorgenti
        img.Source = dimg
        'effetto smusso

        img.BitmapEffect = FunzioniGrafiche.Bevel(0, 250, 0, 0)

        'inserire l'image nel canvas
        CanvasPP.Children.Add(img)

        ' The new Image is the last canvas child, so it is placed at the group's minimum corner as
        ' found by TrasformGeo.MinXYGroup, seeded with (10000, 10000).
        Dim minpoint As New Point
        'ora sposto la image in uan posizione corretta del canvas
        minpoint = TrasformGeo.MinXYGroup(dg, New Point(10000, 10000), True)

        Canvas.SetLeft(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), minpoint.X)
        Canvas.SetTop(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), minpoint.Y)

    End Sub

    ''' <summary>
    ''' Builds the union of group codes across the given elements with duplicates removed and sorts
    ''' it ascending. For example, groups {3,1} and {1,5} give [1,3,5].
    ''' </summary>
    Private Sub FillGroupsToPaste(ByVal ListaPel As List(Of PassElement))
        GroupsToPaste.Clear()
        For Each pel In ListaPel
            For Each gr In pel.Groups
                If Not GroupsToPaste.Contains(gr) Then GroupsToPaste.Add(gr)
            Next
        Next
        GroupsToPaste.Sort()
    End Sub

    ''' <summary>
    ''' Reads only the last entry of each Groups list as that element's largest code, so the result
    ''' is right only when every list is in ascending order. Elements with no groups are skipped,
    ''' and 0 is returned when none have any. With no list passed, every element of the passepartout
    ''' is scanned.
    ''' </summary>
    Private Function MaxCodeGroup(Optional ByVal ListaPel As List(Of PassElement) = Nothing) As Integer
        Dim result As Integer = 0
        If ListaPel Is Nothing Then
            For Each pel In CType(VariabiliGlobali.MyPassP, Passepartout).PassElements
                If pel.Groups.Count <> 0 Then
                    If pel.Groups.Item(pel.Groups.Count - 1) > result Then
                        result = pel.Groups.Item(pel.Groups.Count - 1)
                    End If
                End If
            Next
        Else
            For Each pel In ListaPel
                If pel.Groups.Count <> 0 Then
                    If pel.Groups.Item(pel.Groups.Count - 1) > result Then
                        result = pel.Groups.Item(pel.Groups.Count - 1)
                    End If
                End If
            Next
        End If
        Return result
    End Function


    ''' <summary>
    ''' X takes the plain minimum and maximum over the drawings. Y runs the other way: minP.Y rises
    ''' to the largest minY − PEN_SIZE + drawing height, and maxP.Y falls to the smallest maxY −
    ''' height + PEN_SIZE. For example, minY 10, height 50 and PEN_SIZE 2 give a candidate of 58.
    ''' </summary>
    Private Function MultiSelectBound(Optional ByVal AllChildren As Boolean = False) As Rect
        Dim minP As New Point(1000000, 0)
        Dim minpoint As New Point
        Dim maxP As New Point(-1000000, 1000000)
        Dim maxpoint As New Point
        If Not AllChildren Then
            For Each uiel In VariabiliGlobali.selectedElements
                Dim img As Image = uiel
                minpoint = TrasformGeo.MinXYGroup(CType(img.Source, DrawingImage).Drawing, New Point(1000000, 1000000), True)
                If minpoint.X < minP.X Then minP.X = minpoint.X
                If minpoint.Y - CostantiGlobali.PEN_SIZE + CType(img.Source, DrawingImage).Drawing.Bounds.Height > minP.Y Then minP.Y = minpoint.Y - CostantiGlobali.PEN_SIZE + CType(img.Source, DrawingImage).Drawing.Bounds.Height
            Next
            minpoint = New Point
            For Each uiel In VariabiliGlobali.selectedElements
                Dim img As Image = uiel
                maxpoint = TrasformGeo.MaxXYGroup(CType(img.Source, DrawingImage).Drawing, New Point(-1000000, -1000000), True)
                If maxpoint.X > maxP.X Then maxP.X = maxpoint.X
                If maxpoint.Y - CType(img.Source, DrawingImage).Drawing.Bounds.Height + CostantiGlobali.PEN_SIZE < maxP.Y Then maxP.Y = maxpoint.Y - CType(img.Source, DrawingImage).Drawing.Bounds.Height + CostantiGlobali.PEN_SIZE
            Next
        Else
            ' With AllChildren every Image on the canvas is measured, and other canvas children
            ' are skipped.
            For Each uiel As UIElement In CanvasPP.Children
                If TypeOf uiel Is Image Then
                    Dim img As Image = uiel
                    minpoint = TrasformGeo.MinXYGroup(CType(img.Source, DrawingImage).Drawing, New Point(1000000, 1000000), True)
                    If minpoint.X < minP.X Then minP.X = minpoint.X
                    If minpoint.Y - CostantiGlobali.PEN_SIZE + CType(img.Source, DrawingImage).Drawing.Bounds.Height > minP.Y Then minP.Y = minpoint.Y - CostantiGlobali.PEN_SIZE + CType(img.Source, DrawingImage).Drawing.Bounds.Height
                End If
            Next
            minpoint = New Point
            For Each uiel As UIElement In CanvasPP.Children
                If TypeOf uiel Is Image Then
                    Dim img As Image = uiel
                    maxpoint = TrasformGeo.MaxXYGroup(CType(img.Source, DrawingImage).Drawing, New Point(-1000000, -1000000), True)
                    If maxpoint.X > maxP.X Then maxP.X = maxpoint.X
                    If maxpoint.Y - CType(img.Source, DrawingImage).Drawing.Bounds.Height + CostantiGlobali.PEN_SIZE < maxP.Y Then maxP.Y = maxpoint.Y - CType(img.Source, DrawingImage).Drawing.Bounds.Height + CostantiGlobali.PEN_SIZE
                End If
            Next
        End If

        ' XReal and YReal convert to real units. Format then rounds to the configured precision,
        ' and the string is converted back to Double on assignment.
        minP.X = Format(FunzioniGrafiche.XReal(minP.X, CanvasPP, CType(VariabiliGlobali.MyPassP, Passepartout).Width), VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        minP.Y = Format(FunzioniGrafiche.YReal(minP.Y, CanvasPP, CType(VariabiliGlobali.MyPassP, Passepartout).Height), VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        maxP.X = Format(FunzioniGrafiche.XReal(maxP.X, CanvasPP, CType(VariabiliGlobali.MyPassP, Passepartout).Width), VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        maxP.Y = Format(FunzioniGrafiche.YReal(maxP.Y, CanvasPP, CType(VariabiliGlobali.MyPassP, Passepartout).Height), VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        ' Rect(Point, Point) spans both corners whatever their order, so the inverted Y handling
        ' still gives a positive height.
        Return New Rect(minP, maxP)
    End Function

    ''' <summary>
    ''' Unlike MultiSelectBound, this uses plain minimum and maximum on both axes with no pen
    ''' adjustment and no unit conversion, so the result is in canvas units. With nothing selected,
    ''' the seeds themselves form a rectangle from −1000000 to 1000000 on both axes.
    ''' </summary>
    Private Function MultiSelectBoundVideo(Optional ByVal AllChildren As Boolean = False) As Rect
        Dim minP As New Point(1000000, 1000000)
        Dim minpoint As New Point
        Dim maxP As New Point(-1000000, -1000000)
        Dim maxpoint As New Point

        If Not AllChildren Then
            For Each uiel In VariabiliGlobali.selectedElements
                minpoint = TrasformGeo.MinXYGroup(CType(CType(uiel, Image).Source, DrawingImage).Drawing, New Point(1000000, 1000000), False)
                If minpoint.X < minP.X Then minP.X = minpoint.X
                If minpoint.Y < minP.Y Then minP.Y = minpoint.Y
            Next
            minpoint = New Point
            For Each uiel In VariabiliGlobali.selectedElements
                maxpoint = TrasformGeo.MaxXYGroup(CType(CType(uiel, Image).Source, DrawingImage).Drawing, New Point(-1000000, -1000000), False)
                If maxpoint.X > maxP.X Then maxP.X = maxpoint.X
                If maxpoint.Y > maxP.Y Then maxP.Y = maxpoint.Y
            Next
        Else
            For Each uiel As UIElement In CanvasPP.Children
                If TypeOf uiel Is Image Then
                    minpoint = TrasformGeo.MinXYGroup(CType(CType(uiel, Image).Source, DrawingImage).Drawing, New Point(1000000, 1000000), False)
                    If minpoint.X < minP.X Then minP.X = minpoint.X
                    If minpoint.Y < minP.Y Then minP.Y = minpoint.Y
                End If
            Next
            minpoint = New Point
            For Each uiel As UIElement In CanvasPP.Children
                If TypeOf uiel Is Image Then
                    maxpoint = TrasformGeo.MaxXYGroup(CType(CType(uiel, Image).Source, DrawingImage).Drawing, New Point(-1000000, -1000000), False)
                    If maxpoint.X > maxP.X Then maxP.X = maxpoint.X
                    If maxpoint.Y > maxP.Y Then maxP.Y = maxpoint.Y
                End If
            Next
        End If
        Return New Rect(minP, maxP)
    End Function

    ''' <summary>
    ''' Single-Image version of MultiSelectBoundVideo. The seed comparisons adopt the found extremes
    ''' unless they lie beyond ±1000000.
    ''' </summary>
    Private Function BoundVideo(ByVal uiel As Image) As Rect
        Dim minP As New Point(1000000, 1000000)
        Dim minpoint As New Point
        Dim maxP As New Point(-1000000, -1000000)
        Dim maxpoint As New Point

        minpoint = TrasformGeo.MinXYGroup(CType(uiel.Source, DrawingImage).Drawing, New Point(1000000, 1000000), False)
        If minpoint.X < minP.X Then minP.X = minpoint.X
        If minpoint.Y < minP.Y Then minP.Y = minpoint.Y
        minpoint = New Point
        maxpoint = TrasformGeo.MaxXYGroup(CType(uiel.Source, DrawingImage).Drawing, New Point(-1000000, -1000000), False)
        If maxpoint.X > maxP.X Then maxP.X = maxpoint.X
        If maxpoint.Y > maxP.Y Then maxP.Y = maxpoint.Y
        Return New Rect(minP, maxP)
    End Function

End Class
