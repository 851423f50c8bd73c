' Part of the MainWindow class: it keeps the editing canvas CanvasPP in step with the pass-element
' model MyPassP, and keeps the selection and property panel in step with both. CalcolaCanvasSize
' scales the canvas to the material's aspect ratio, places four rulers around it, redraws every
' PassElement and merges each group's images into one bevelled image. Selection state is shared
' across several members: selectedElement, selectedElements (canvas images) and
' SelectedPassElements (model objects). SelectUIElement and DeselectAll change that state, and
' AggiornaInterfaccia copies it into the labels and combo box. addStepToUndoRedoList stores copies
' of MyPassP in a fixed-size history.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Xml.XPath
Imports System.ComponentModel
Imports System.Windows.Interop
Imports System.ComponentModel.TypeDescriptor
Imports System.Globalization.CultureInfo
Imports System.Xml.Serialization
Imports System.Windows.Controls.Primitives
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Windows.Markup
Imports SharpVectors.Runtime
Imports SharpVectors.Renderers
Imports SharpVectors.Converters
Imports SharpVectors.Dom
Imports SharpVectors.Dom.Events
Imports SharpVectors.Dom.Css
Imports SharpVectors.Model
Imports System.Windows.Media.Effects
Imports System.Printing
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioClass.Utility
Imports _0_WPFLibrary
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Scans ListaTool in list order and returns the code of the first tool for which CanCut
    ''' accepts the cut type. It returns an empty string when the list is empty or no tool
    ''' qualifies, so callers must handle "" as "no tool".
    ''' </summary>
    Public Function GetToolCodeFor(ByVal toc As TypeOfCut) As String
        For Each t As Tools In ListaTool
            If CanCut(t, toc) Then Return t.ToolCode
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Appends a copy of the current MyPassP to ListForUndoRedo. It does nothing when UNDO is False
    ''' or there is no model yet. Passing False keeps ActualUndoStep unchanged; otherwise it is
    ''' reset to -1000. Both AfterUndo and AfterRedo are cleared because a new step ends any
    ''' undo/redo sequence.
    ''' </summary>
    Private Sub addStepToUndoRedoList(Optional ByVal UpdateActualStep As Boolean = True)

        If UNDO = False Then Exit Sub
        If MyPassP Is Nothing Then Exit Sub

        AfterUndo = False
        AfterRedo = False
        If UpdateActualStep Then
            ActualUndoStep = -1000
        End If

        If ListForUndoRedo.Count = MaxUndoRedo Then
            For s As Integer = 0 To MaxUndoRedo - 2 Step 1
                ListForUndoRedo(s) = ListForUndoRedo(s + 1)
            Next
        End If


        ' The snapshot shares the live CanvasPP but gets new PassElement objects, so later edits
        ' to MyPassP's element list do not alter stored steps.
        Dim Passe As New Passepartout(MyPassP.Width, MyPassP.Height)
        Passe.MyCanvas = CanvasPP
        Passe.isBox = True

        ' For each element, the layer, cut type and tool code of every aperture are copied into
        ' three parallel lists in aperture order. The template is cloned, and the rotation and
        ' group numbers are copied onto the new PassElement.
        For Each P As PassElement In MyPassP.PassElements
            Dim L As New List(Of Short)
            Dim L2 As New List(Of TypeOfCut)
            Dim L3 As New List(Of String)
            With P
                For n As Integer = 0 To .Apertures.Count - 1
                    L.Add(.Apertures(n).Layer)
                    L2.Add(.Apertures(n).CutType)
                    L3.Add(.Apertures(n).UtensileCode)
                Next
                Dim t As Object = .ObjTemplate.clone(False)
                Dim PE As New PassElement(t, L, L2, L3)
                PE.RotationAngle = P.RotationAngle
                For ng As Integer = 0 To P.Groups.Count - 1
                    PE.Groups.Add(P.Groups(ng))
                Next

                Passe.PassElements.Add(PE)
            End With
        Next
        If ListForUndoRedo.Count = MaxUndoRedo Then
            ListForUndoRedo(MaxUndoRedo - 1) = Passe
        Else
            ListForUndoRedo.Add(Passe)
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the whole canvas view from the material size shown in lblMatWValue and
    ''' lblMatHValue. Any exception leaves the view partly updated and is swallowed.
    ''' </summary>
    Private Sub CalcolaCanvasSize()
        Try
            ' Guide lines are re-recorded from the canvas before it is resized and before
            ' MyPassP's size changes, so YReal and XReal see the old canvas and old material
            ' dimensions. The first 13 characters of each tag are kept. The rest is parsed as a
            ' number and converted with YReal when the tag contains "T" or "B", and with XReal
            ' otherwise.
            ListOfGuideLines.Clear()

            For Each obj In CanvasPP.Children
                If TypeOf obj Is Windows.Shapes.Line Then
                    If Not obj.tag Is Nothing Then
                        If obj.tag.ToString.Contains("T") Or obj.tag.ToString.Contains("B") Then
                            ListOfGuideLines.Add(obj.tag.ToString.Substring(0, 13) & YReal(CDbl(obj.tag.ToString.Substring(13)), CanvasPP, MyPassP.Height))
                        Else
                            ListOfGuideLines.Add(obj.tag.ToString.Substring(0, 13) & XReal(CDbl(obj.tag.ToString.Substring(13)), CanvasPP, MyPassP.Width))
                        End If
                    End If
                End If
            Next

            ' A non-numeric label leaves MyPassP's size unchanged here. The CSng conversions just
            ' below would then throw, and the outer Catch ends the method.
            Try
                MyPassP.Width = CDbl(lblMatWValue.Content)
                MyPassP.Height = CDbl(lblMatHValue.Content)
            Catch ex As Exception

            End Try

            Dim M_W As Single = CSng(lblMatWValue.Content)
            Dim M_H As Single = CSng(lblMatHValue.Content)
            ' A 60-unit band is reserved around the canvas for the rulers. Example: a 1000×700
            ' panel with a 600×400 material gives AreaW 940 and AreaH 640. The wide branch sets
            ' the width to 940 and the height to 940·400/600 ≈ 626.7, which is under 640, so those
            ' sizes stay.
            Dim AreaH As Double = DockPanelAreaLavoro.ActualHeight - 60.0
            Dim AreaW As Double = DockPanelAreaLavoro.ActualWidth - 60.0
            If M_W > M_H Then
                CanvasPP.Width = AreaW
                CanvasPP.Height = (AreaW * M_H / M_W)
                ' If fitting the width makes the canvas too tall, the canvas is fitted to the
                ' height instead, so the aspect ratio is kept in both cases.
                If CanvasPP.Height >= AreaH Then
                    CanvasPP.Height = AreaH
                    CanvasPP.Width = (AreaH * M_W / M_H)
                End If

            End If

            If M_W < M_H Then
                CanvasPP.Height = AreaH
                CanvasPP.Width = AreaH * M_W / M_H
                If CanvasPP.Width >= AreaW Then
                    CanvasPP.Width = AreaW
                    CanvasPP.Height = (AreaW * M_H / M_W)

                End If
            End If
            If M_W = M_H Then
                CanvasPP.Height = Math.Min(AreaW, AreaH)
                CanvasPP.Width = CanvasPP.Height
            End If

            CanvasPP.InvalidateMeasure()
            CanvasPP.InvalidateArrange()
            CanvasPP.InvalidateVisual()

            'TopRuler
            Dim tmargin1 As Double = (DockPanelAreaLavoro.ActualWidth - CanvasPP.Width) / 2.0
            ' Each ruler is 20 units thick and placed by margins alone. With the example above,
            ' the top ruler's left margin is (1000−940)/2 = 30 and its top margin is (700−626.7)/2
            ' − 20 ≈ 16.7, so it sits directly above the canvas.
            Dim tmargin2 As Double = (DockPanelAreaLavoro.ActualHeight - CanvasPP.Height) / 2.0 - 20.0
            Dim tmargin3 As Double = tmargin1
            Dim tmargin4 As Double = DockPanelAreaLavoro.ActualHeight - (tmargin2 + 20)
            TopRuler.Width = CanvasPP.Width
            TopRuler.RealWidth = CDbl(lblMatWValue.Content)
            TopRuler.Position = "T"
            TopRuler.UM = VSettings.UM
            TopRuler.Margin = New Thickness(tmargin1, tmargin2, tmargin3, tmargin4)
            TopRuler.UpdateVisual()

            'BottomRuler
            Dim bmargin1 As Double = (DockPanelAreaLavoro.ActualWidth - CanvasPP.Width) / 2.0
            ' The bottom ruler starts where the canvas ends: 626.7 + 36.7 ≈ 663.3 in the example.
            ' The left and right rulers reuse this value for their bottom margins.
            Dim bmargin2 As Double = CanvasPP.Height + (DockPanelAreaLavoro.ActualHeight - CanvasPP.Height) / 2.0
            Dim bmargin3 As Double = bmargin1
            Dim bmargin4 As Double = DockPanelAreaLavoro.ActualHeight - (bmargin2 + 20)
            BottomRuler.Width = CanvasPP.Width
            BottomRuler.RealWidth = CDbl(lblMatWValue.Content)
            BottomRuler.Position = "B"
            BottomRuler.UM = VSettings.UM
            BottomRuler.Margin = New Thickness(bmargin1, bmargin2, bmargin3, bmargin4)
            BottomRuler.UpdateVisual()

            'leftRuler
            Dim lmargin1 As Double = (DockPanelAreaLavoro.ActualWidth - CanvasPP.Width) / 2.0 - 20.0
            Dim lmargin2 As Double = (DockPanelAreaLavoro.ActualHeight - CanvasPP.Height) / 2.0
            Dim lmargin3 As Double = lmargin1 + CanvasPP.Width + 20.0
            Dim lmargin4 As Double = DockPanelAreaLavoro.ActualHeight - bmargin2

            leftRuler.Height = CanvasPP.Height
            leftRuler.RealHeight = CDbl(lblMatHValue.Content)
            leftRuler.Position = "L"
            leftRuler.UM = VSettings.UM
            leftRuler.Margin = New Thickness(lmargin1, lmargin2, lmargin3, lmargin4)
            leftRuler.UpdateVisual()

            'RightRuler
            Dim rmargin1 As Double = tmargin1 + CanvasPP.Width
            Dim rmargin2 As Double = (DockPanelAreaLavoro.ActualHeight - CanvasPP.Height) / 2.0
            Dim rmargin3 As Double = tmargin3 - 20.0
            Dim rmargin4 As Double = DockPanelAreaLavoro.ActualHeight - bmargin2

            RightRuler.Height = CanvasPP.Height
            RightRuler.RealHeight = CDbl(lblMatHValue.Content)
            RightRuler.Position = "R"
            RightRuler.UM = VSettings.UM
            RightRuler.Margin = New Thickness(rmargin1, rmargin2, rmargin3, rmargin4)
            RightRuler.UpdateVisual()

            SetBorder()

            'reimposto il canvas PP
            CanvasPP.Children.Clear()
            For Each p As PassElement In MyPassP.PassElements
                p.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, False)
            Next

            'riquadrature gruppi
            FillGroupsToPaste(MyPassP.PassElements)

            Dim Listimg As New List(Of Windows.Controls.Image)
            Try
                ' For each group number between GroupsToPaste's minimum and maximum, the images
                ' whose drawing holds a member element are collected. Listimg stops the same image
                ' from being collected twice for one group. The collected drawings are moved under
                ' one new DrawingGroup, shown as a single bevelled image, and the separate images
                ' are then removed. Numbers with no members produce nothing.
                For num = GroupsToPaste.Min To GroupsToPaste.Max

                    Dim ListOfDG As New List(Of Windows.Media.DrawingGroup)
                    For Each p As PassElement In MyPassP.PassElements
                        If p.Groups.Contains(num) Then
                            For Each obj As Windows.UIElement In CanvasPP.Children
                                If TypeOf obj Is Windows.Controls.Image Then
                                    Dim dg As Windows.Media.DrawingGroup = CType(CType(obj, Windows.Controls.Image).Source, Windows.Media.DrawingImage).Drawing
                                    If UiElementContainsPassElement(p, dg) Then
                                        If Not Listimg.Contains(CType(obj, Windows.Controls.Image)) Then
                                            ListOfDG.Add(CType(CType(obj, Windows.Controls.Image).Source, Windows.Media.DrawingImage).Drawing)
                                            Listimg.Add(CType(obj, Windows.Controls.Image))
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next

                    Dim newDG As New Windows.Media.DrawingGroup
                    For i As Long = 0 To ListOfDG.Count - 1
                        newDG.Children.Add(ListOfDG(i))
                    Next
                    If ListOfDG.Count Then
                        newDG.Opacity = 100
                        Dim im As New Windows.Controls.Image
                        Dim di As New Windows.Media.DrawingImage
                        di.Drawing = newDG
                        im.Source = di
                        im.BitmapEffect = Bevel(0, 250, 0, 0)
                        CanvasPP.Children.Add(im)

                        Dim loc As New Windows.Point
                        ' The merged image is placed at the smallest X and Y that
                        ' TrasformGeo.MinXYGroup finds in the combined drawing. 10000 is passed as
                        ' the starting value for that search.
                        loc = TrasformGeo.MinXYGroup(newDG, New Windows.Point(10000, 10000), True)
                        Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), loc.X)
                        Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), loc.Y)

                    End If
                    ListOfDG.Clear()

                    For Each obj In Listimg
                        If CanvasPP.Children.Contains(obj) Then CanvasPP.Children.Remove(obj)
                    Next
                    Listimg.Clear()
                Next
            Catch ex As Exception

            End Try



            CanvasPP.InvalidateArrange()
            CanvasPP.InvalidateMeasure()
            CanvasPP.InvalidateVisual()
            SetBorder()
            DeselectAll()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Clears the bitmap effect on this group and, recursively, on every nested DrawingGroup.
    ''' Drawings that are not groups are skipped.
    ''' </summary>
    Private Sub RemoveEffect(ByVal dg As System.Windows.Media.DrawingGroup)
        dg.BitmapEffect = Nothing
        For Each d As System.Windows.Media.Drawing In dg.Children
            If TypeOf d Is System.Windows.Media.DrawingGroup Then RemoveEffect(d)
        Next
    End Sub
    ''' <summary>
    ''' A group with Opacity 0.99 is handled as a leaf: each child group that has no effect yet gets
    ''' a bevel, and existing effects are kept. Any other group is searched recursively. Every child
    ''' must be a DrawingGroup, because the loop cast throws otherwise.
    ''' </summary>
    Private Sub ApplyEffect(ByVal dg As System.Windows.Media.DrawingGroup)
        If dg.Opacity = 0.99 Then
            For Each d As System.Windows.Media.DrawingGroup In dg.Children
                If d.BitmapEffect Is Nothing Then d.BitmapEffect = Bevel(1.2, 250, 0.12, 0.5)
            Next
        Else
            For Each d As System.Windows.Media.DrawingGroup In dg.Children
                ApplyEffect(d)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Uses the same 0.99-opacity leaf test as ApplyEffect. For a leaf, the last child drawing is
    ''' looked up in MyPassP to find the element's index; that element is flagged and added to
    ''' SelectedPassElements. Other groups are searched recursively. A failed lookup stops the
    ''' filling silently.
    ''' </summary>
    Private Sub RiempiSelectedPassElemets(ByVal DG As System.Windows.Media.DrawingGroup)
        Try

            If DG.Opacity = 0.99 Then


                Dim num As Integer = IndividuaPassElementInPassP(DG.Children(DG.Children.Count - 1))

                MyPassP.PassElements(num).isSelected = True
                SelectedPassElements.Add(MyPassP.PassElements(num))

            Else
                For Each d As System.Windows.Media.DrawingGroup In DG.Children
                    RiempiSelectedPassElemets(d)
                Next
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Fills the property panel from the current selection, with separate branches for no
    ''' selection, a single selection and a multiple selection.
    ''' </summary>
    Private Sub AggiornaInterfaccia()
        Try
            ' The flag stays False while the controls are filled from code. If an exception
            ' occurs, the Catch sets the flag back to True.
            ScatenaSelectionChangedComboBox = False
            Dim num As Integer = selectedElements.Count
            ' With nothing selected, all four position labels show zero in the configured number
            ' format, and duplication is disabled.
            If num = 0 Then
                TabControlProprieta.SelectedItem = TabItemNoSelect
                TabItemNoSelect.Visibility = Windows.Visibility.Collapsed
                lblPosLValue.Content = Format(0, VSettings.FormatString)
                lblPosBValue.Content = Format(0, VSettings.FormatString)
                lblPosUValue.Content = Format(0, VSettings.FormatString)
                lblPosRValue.Content = Format(0, VSettings.FormatString)
                lblNum.Visibility = Windows.Visibility.Hidden
                cmdDuplica.IsEnabled = False

            ElseIf num = 1 Then
                Dim pe As PassElement = SelectedPassElements(0)
                ' The detail fields are filled only when the selected image is a single element,
                ' tested with the same 0.99 opacity check used elsewhere, and not a merged group
                ' image.
                If CType(CType(CType(selectedElements(0), System.Windows.Controls.Image).Source, Windows.Media.DrawingImage).Drawing, Windows.Media.DrawingGroup).Opacity = 0.99 Then
                    lblOpeningWValue.Content = Format(pe.ObjTemplate.width, VSettings.FormatString)
                    lblOpeningHValue.Content = Format(pe.ObjTemplate.height, VSettings.FormatString)

                    ' Each aperture overwrites the same controls, so the last aperture's tool and
                    ' cut type are the ones shown. LayerComboBox items are indexed by the CutType
                    ' value.
                    For Each a As Apertura In pe.Apertures
                        cmdL1.Visibility = Windows.Visibility.Visible
                        imgL1.Visibility = Windows.Visibility.Visible
                        imgL1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(a.UtensileCode) & ".ico", UriKind.Relative))
                        LayerComboBox.SelectedIndex = CInt(a.CutType)

                        Dim desc As String = GetToolByCode(a.UtensileCode).ToolDescription
                        Dim toolAcc As ToolAccessories = GetAccessoryByToolCode(a.UtensileCode)
                        If Not toolAcc Is Nothing Then desc &= ", " & toolAcc.Description
                        imgL1.ToolTip = a.UtensileCode & " " & desc

                        lblToolCode.Content = a.UtensileCode.ToUpper
                    Next
                    ' Only the first aperture's cut type is checked here. A value above 1000
                    ' blanks the layer, tool icon and tool code filled in by the loop above.
                    If CType(SelectedPassElements(0).Apertures(0).CutType, Integer) > 1000 Then
                        LayerComboBox.Text = ""
                        LayerComboBox.SelectedIndex = -1
                        imgL1.Source = Nothing
                        lblToolCode.Content = ""
                    End If

                    lblPosLValue.Content = Format(pe.Position.X, VSettings.FormatString)
                    lblPosBValue.Content = Format(pe.Position.Y, VSettings.FormatString)

                    ' Right and top distances are measured from the element's far edge to the
                    ' material's edge. Example: material width 600, X = 100 and bounds width 200
                    ' give a right distance of 300.
                    lblPosRValue.Content = Format(MyPassP.Width - (pe.TopBoundsreal.Width + pe.Position.X), VSettings.FormatString)
                    lblPosUValue.Content = Format(MyPassP.Height - (pe.TopBoundsreal.Height + pe.Position.Y), VSettings.FormatString)

                    'quando è selezionato un solo elemento visualizzo la scheda proprietà
                    TabControlProprieta.SelectedIndex = 0
                End If
                lblNum.Visibility = Windows.Visibility.Visible
                lblNum.Content = "# " & NumeroApertura(Nothing)

                chkVCutAlignment.IsChecked = SelectedPassElements(0).VCutAlignment

                cmdDuplica.IsEnabled = True
            ElseIf num > 1 Then
                If CType(CType(CType(selectedElements(0), System.Windows.Controls.Image).Source, Windows.Media.DrawingImage).Drawing, Windows.Media.DrawingGroup).Opacity = 0.99 Then
                    lblOpeningWValue.Content = Format(MultiSelectBoundReal(False).Width, VSettings.FormatString)
                    lblOpeningHValue.Content = Format(MultiSelectBoundReal(False).Height, VSettings.FormatString)

                    cmdL1.Visibility = Windows.Visibility.Visible
                    imgL1.Visibility = Windows.Visibility.Visible
                    Dim ok As Boolean = True
                    Dim okTool As Boolean = True
                    For i As Integer = 0 To SelectedPassElements.Count - 2
                        ok = (SelectedPassElements(i).Apertures(0).CutType = SelectedPassElements(i + 1).Apertures(0).CutType) And (Not CType(SelectedPassElements(i).Apertures(0).CutType, Integer) > 1000)
                        If Not ok Then Exit For
                    Next
                    For i As Integer = 0 To SelectedPassElements.Count - 2
                        okTool = (SelectedPassElements(i).Apertures(0).UtensileCode = SelectedPassElements(i + 1).Apertures(0).UtensileCode) And (Not CType(SelectedPassElements(i).Apertures(0).CutType, Integer) > 1000)
                        If Not okTool Then Exit For
                    Next
                    'se nella selezione è contenuto un elemento con profondità = Undefined, Texte, Pkt,Undertext 
                    If CInt(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(0).CutType) > 1000 Then
                        ok = False
                        okTool = False
                    End If

                    If okTool Then
                        Dim a As Apertura = SelectedPassElements(0).Apertures(0)
                        imgL1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(a.UtensileCode) & ".ico", UriKind.Relative))
                        Dim desc As String = GetToolByCode(a.UtensileCode).ToolDescription
                        Dim toolAcc As ToolAccessories = GetAccessoryByToolCode(a.UtensileCode)
                        If Not toolAcc Is Nothing Then desc &= ", " & toolAcc.Description
                        imgL1.ToolTip = a.UtensileCode & " " & desc

                        lblToolCode.Content = a.UtensileCode.ToUpper
                    Else
                        imgL1.Source = Nothing
                        lblToolCode.Content = ""
                    End If

                    ' A common cut type selects the matching combo item, and its text is set from
                    ' the item's content. A mixed selection leaves the combo box empty.
                    If ok Then
                        Dim a As Apertura = SelectedPassElements(0).Apertures(0)
                        LayerComboBox.SelectedIndex = CInt(a.CutType)
                        LayerComboBox.Text = CType(LayerComboBox.Items(CInt(a.CutType)), Windows.Controls.ComboBoxItem).Content
                    Else
                        LayerComboBox.Text = ""
                        LayerComboBox.SelectedIndex = -1
                    End If
                    ' Lets queued dispatcher work run before the bounding box of the selection is
                    ' read for the position labels.
                    DoEvents(Dispatcher)

                    lblPosLValue.Content = Format(MultiSelectBoundReal(False).Left, VSettings.FormatString)
                    lblPosBValue.Content = Format(MultiSelectBoundReal(False).Top, VSettings.FormatString)

                    lblPosRValue.Content = Format(MyPassP.Width - (MultiSelectBoundReal(False).Width + MultiSelectBoundReal(False).Left), VSettings.FormatString)
                    lblPosUValue.Content = Format(MyPassP.Height - (MultiSelectBoundReal(False).Height + MultiSelectBoundReal(False).Top), VSettings.FormatString)

                    TabControlProprieta.SelectedIndex = 0
                End If

                lblNum.Visibility = Windows.Visibility.Hidden

                cmdDuplica.IsEnabled = True

            End If

            If OKperUnioneTracciati() Then
                cmdUnione.IsEnabled = True
            Else
                cmdUnione.IsEnabled = False
            End If

            ScatenaSelectionChangedComboBox = True
            DoEvents(Dispatcher)
        Catch ex As Exception
            ScatenaSelectionChangedComboBox = True
        End Try

    End Sub
    ''' <summary>
    ''' Redraws a template at size W×H. If both W and H are -1, the template's current size is used;
    ''' if only one is -1, that -1 is passed on unchanged. When PosX and PosY are both -1, Redraw
    ''' gets -1 positions and no scale, so scala is ignored.
    ''' </summary>
    Public Sub ReBuildObjectTemplate(ByRef template As Object, Optional ByVal ConsiderOlDistances As Boolean = True, Optional ByVal PosX As Double = -1, Optional ByVal PosY As Double = -1, Optional ByVal W As Double = -1, Optional ByVal H As Double = -1, Optional ByVal ConsiderOldLayer As Boolean = False, Optional scala As System.Windows.Media.ScaleTransform = Nothing)
        If W = -1 And H = -1 Then
            W = template.Width : H = template.Height
        End If
        Dim tname2 As String = template.GetType.Name.ToUpper
        ' The type name is compared in upper case, and only V000 (the path-geometry holder) is redrawn.
        ' Templates of any other type are left unchanged.
        Select Case tname2
            Case "V000"
                If PosX = -1 And PosY = -1 Then
                    CType(template, V000).Redraw(W, H, -1, -1, Nothing)
                Else
                    CType(template, V000).Redraw(W, H, PosX, PosY, scala)
                End If
        End Select

    End Sub
    ''' <summary>
    ''' The node adorner is removed only when exactly one element is selected, which is the only
    ''' case in which SelectUIElement adds one. All three selection holders are then emptied, and
    ''' each ruler's marker is reset to 0.
    ''' </summary>
    Private Sub DeselectAll()
        If SelectedPassElements.Count = 1 Then
            RimuoviNodeAdorner(selectedElement)
        End If
        For Each pe As PassElement In SelectedPassElements
            pe.isSelected = False
        Next


        selectedElements.Clear()
        SelectedPassElements.Clear()
        selectedElement = Nothing
        selected = False
        TopRuler.MarkPosition(0)
        BottomRuler.MarkPosition(0)
        leftRuler.MarkPosition(0)
        RightRuler.MarkPosition(0)

    End Sub
    ''' <summary>
    ''' With SingleSelect the previous selection is cleared first; otherwise the image is added to
    ''' the current selection. The image's drawing is searched so that every element in a merged
    ''' group image is added to SelectedPassElements.
    ''' </summary>
    Private Sub SelectUIElement(ByVal SelectedUiElement As Windows.UIElement, ByVal SingleSelect As Boolean, Optional ByVal AggiornaBarra As Boolean = True)
        If SingleSelect Then DeselectAll()
        selectedElement = SelectedUiElement
        selectedElements.Add(selectedElement)
        RiempiSelectedPassElemets(CType(CType(CType(selectedElement, Windows.Controls.Image).Source, Windows.Media.DrawingImage).Drawing, Windows.Media.DrawingGroup))
        If AggiornaBarra Then AggiornaStatusBar()

        ' The start-point adorner is shown only for a single selected element while the menu
        ' option is checked. Otherwise any adorner on the first selected image is removed.
        If SelectedPassElements.Count = 1 And mnuItemStartingPoint.IsChecked Then
            AdornSelectePel()
        Else
            RimuoviNodeAdorner(selectedElements(0))
        End If

    End Sub

End Class
