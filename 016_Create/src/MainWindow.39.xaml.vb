' Manages the design canvas CanvasPP and the pass elements in MyPassP for this window: guide
' lines, image stacking order, status-bar readouts, template replacement, the hand-off to the
' external smartcut program, and entering, leaving and drawing an array layout. Guide lines are
' Line children found by their Tag string, and images are the drawn shapes. Most editing actions
' call addStepToUndoRedoList(True) first and then set UNDO to False, so the steps inside them are
' not recorded; UNDO is set back to True when they finish. VSettings.DynamicOutside is switched
' off or on around template and array rebuilds and then restored.
Imports System.Windows.Ink
Imports System.Windows.Xps
Imports VStudioClass
Imports MyTextBox
Imports System.Collections.Generic
Imports System.Printing
Imports System.Windows.Xps.Packaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Media
Imports System.Windows.Threading
Imports _0_WPFLibrary
Imports _0_WPFLibrary.FunzioniWPF
Imports SharpVectors.Renderers
Imports SharpVectors.Converters
Imports System.Xml.Linq
Imports SharpVectors.Rendering.Wpf
Imports System.ComponentModel.LocalizableAttribute

Partial Public Class MainWindow
    Inherits System.Windows.Window


    Private Sub DeleteGuideLine(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Only the first Line whose Tag equals SelectedGuideLine is removed, and the loop exits at
        ' once because the Children collection has changed and the enumerator must not advance.
        For Each valore In CanvasPP.Children
            If TypeOf (valore) Is Line Then
                If valore.tag = SelectedGuideLine Then
                    CanvasPP.Children.Remove(valore)
                    Exit For
                End If
            End If
        Next
    End Sub

    Private Sub MoveGuideLine()

        Dim Frm As New frmMoveGuideLinee()
        Frm.ShowDialog()
        Dim position = Frm.position
        ' The dialog returns -1 when no position was chosen, and in that case the existing guide
        ' line is left in place.
        If position = -1 Then Exit Sub
        'NEI SETTINGS VI SARà LA SCELTA DI STEP O NO
        For Each valore In CanvasPP.Children
            If TypeOf (valore) Is Line Then
                If valore.tag = SelectedGuideLine Then
                    CanvasPP.Children.Remove(valore)
                    Exit For
                End If
            End If
        Next
        Dim s As String = SelectedGuideLine
        ' Tags look like "GuidelineT - 120", and "Guideline" has nine characters, so index 9 holds
        ' the side letter: T or B for horizontal lines, L or R for vertical lines.
        Select Case s.ElementAt(9)
            Case "T"c, "B"c
                Dim MyLine As New Line
                MyLine.X1 = 0
                ' A horizontal guide spans the full material width, from X 0 to the converted
                ' value of updMatW.
                MyLine.X2 = XVideo(updMatW.Text, CanvasPP, updMatW.Text)
                ' "Guideline" itself has no capital T or R, so these Contains checks only match
                ' the side letter in the tag.
                If s.Contains("T") Then
                    ' The tag stores the converted screen coordinate rather than the value typed
                    ' in the dialog, so later lookups match this new tag.
                    MyLine.Tag = "GuidelineT - " & YVideo(position, CanvasPP, MyPassP.Height)
                    MyLine.Y1 = YVideo(position, CanvasPP, MyPassP.Height)
                    MyLine.Y2 = YVideo(position, CanvasPP, MyPassP.Height)
                Else
                    MyLine.Tag = "GuidelineB - " & YVideo(position, CanvasPP, MyPassP.Height)
                    MyLine.Y1 = YVideo(position, CanvasPP, MyPassP.Height)
                    MyLine.Y2 = YVideo(position, CanvasPP, MyPassP.Height)
                End If
                MyLine.Opacity = 0.4
                MyLine.StrokeThickness = 2.5
                MyLine.Stroke = New SolidColorBrush(Colors.OrangeRed)
                CanvasPP.Children.Add(MyLine)
            Case "L"c, "R"c
                Dim MyLine As New Line
                If s.Contains("R") Then
                    MyLine.Tag = "GuidelineR - " & XVideo(position, CanvasPP, MyPassP.Width)
                    MyLine.X1 = XVideo(position, CanvasPP, MyPassP.Width)
                    MyLine.X2 = XVideo(position, CanvasPP, MyPassP.Width)
                Else
                    MyLine.Tag = "GuidelineL - " & XVideo(position, CanvasPP, MyPassP.Width)
                    MyLine.X1 = XVideo(position, CanvasPP, MyPassP.Width)
                    MyLine.X2 = XVideo(position, CanvasPP, MyPassP.Width)
                End If
                MyLine.Y1 = 0
                ' A vertical guide runs from the top of the canvas down to the converted material
                ' height.
                MyLine.Y2 = YVideoTop(updMatH.Text, CanvasPP, updMatH.Text)
                MyLine.Opacity = 0.4
                MyLine.StrokeThickness = 2.5
                MyLine.Stroke = New SolidColorBrush(Colors.OrangeRed)
                CanvasPP.Children.Add(MyLine)
        End Select

    End Sub


    Private Sub DeleteAllGuideLine(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Lines are collected first and removed afterwards, because removing children while
        ' enumerating CanvasPP.Children would break the enumeration; any Line with a non-null Tag
        ' counts as a guide line.
        Dim LinesToDelete As New List(Of Line)
        For Each valore In CanvasPP.Children
            If TypeOf (valore) Is Line Then
                If valore.tag IsNot Nothing Then
                    LinesToDelete.Add(valore)
                End If
            End If
        Next
        For Each valore In LinesToDelete
            CanvasPP.Children.Remove(valore)
        Next
    End Sub

    Private Sub SetZindex()

        If VSettings IsNot Nothing Then
            ' Runs only when automatic Z-ordering is enabled in the settings, and does nothing if
            ' the settings object is not loaded.
            If VSettings.AutoZIndex = True Then
                Dim ImagesToSetZindex As New List(Of Image)
                ImagesToSetZindex.Clear()
                For Each VALUE In CanvasPP.Children
                    If TypeOf (VALUE) Is Image Then
                        ' Images tagged "R" are left out and keep their current Z-index.
                        If CType(VALUE, Image).Tag <> "R" Then
                            ImagesToSetZindex.Add(VALUE)
                        End If
                    End If
                Next
                ' Sorts by area in ascending order and then reverses, so the largest image comes
                ' first and gets the lowest Z-index; areas 100, 50 and 20 become Z 1, 2 and 3,
                ' which draws smaller shapes above larger ones.
                ImagesToSetZindex.Sort(Function(elemento1 As Image, elemento2 As Image)
                                           Return (elemento1.Width * elemento1.Height).CompareTo(elemento2.Width * elemento2.Height)
                                       End Function)
                ImagesToSetZindex.Reverse()
                Dim myZIndex As Integer = 1
                For Each Img In ImagesToSetZindex
                    ' The "MISURINO" image is always set to Z 10000, so it stays on top, and it
                    ' does not use up a number in the sequence.
                    If Img.Tag = "MISURINO" Then
                        System.Windows.Controls.Panel.SetZIndex(Img, 10000)
                        Continue For
                    End If
                    System.Windows.Controls.Panel.SetZIndex(Img, myZIndex)
                    myZIndex += 1
                Next
            End If
        End If
    End Sub

    Private Sub AggiornaStatusBar()
        ' The dimension text depends on the selection: a dash when nothing is selected, the
        ' template size for one element, and the size of the combined bounding box for more than
        ' one.
        Dim SPE = SelectedPassElements.Count
        If SPE = 0 Then
            dopStretchDimension.Content = Lingua.MLingua(48, "Dimensions : ") & " - "
            dopSpacing.Content = Lingua.MLingua(49, "Spacing : ") & " - "
        ElseIf SPE = 1 Then
            dopStretchDimension.Content = Lingua.MLingua(48, "Dimensions : ") & Format(SelectedPassElements(0).ObjTemplate.width, VSettings.FormatString) & " x " & Format(SelectedPassElements(0).ObjTemplate.height, VSettings.FormatString)
            dopSpacing.Content = Lingua.MLingua(49, "Spacing : ") & " - "
        ElseIf SPE > 1 Then
            dopStretchDimension.Content = Lingua.MLingua(48, "Dimensions : ") & Format(MultiSelectBound(False).Width, VSettings.FormatString) & " x " & Format(MultiSelectBound(False).Height, VSettings.FormatString)
            dopSpacing.Content = Lingua.MLingua(49, "Spacing : ") & " - "
            If SelectedPassElements.Count = 2 Then
                Dim Hspacing, Vspacing As String
                ' The gap is the larger left edge minus the smaller right edge; with A spanning 0
                ' to 10 and B spanning 15 to 25 this gives 15 − 10 = 5, while if B started at 5 it
                ' gives −5.
                Hspacing = Format(Math.Max(SelectedPassElements(0).TopBoundsreal.Left, SelectedPassElements(1).TopBoundsreal.Left) - Math.Min(SelectedPassElements(0).TopBoundsreal.Right, SelectedPassElements(1).TopBoundsreal.Right), VSettings.FormatString)
                Vspacing = Format(Math.Max(SelectedPassElements(0).TopBoundsreal.Top, SelectedPassElements(1).TopBoundsreal.Top) - Math.Min(SelectedPassElements(0).TopBoundsreal.Bottom, SelectedPassElements(1).TopBoundsreal.Bottom), VSettings.FormatString)
                ' A negative gap means the two boxes overlap on that axis, so "*" is shown instead
                ' of a number; the formatted string is converted back to a number for this
                ' comparison.
                If Hspacing < 0 Then Hspacing = "*"
                If Vspacing < 0 Then Vspacing = "*"
                dopSpacing.Content = Lingua.MLingua(49, "Spacing : ") & "    H = " & Hspacing & "  V = " & Vspacing
            End If
        End If
        dopShape.Content = Lingua.MLingua(50, "Shapes : ") & MyPassP.PassElements.Count
        dopSelShape.Content = Lingua.MLingua(51, "Selected shapes : ") & selectedElements.Count
    End Sub

    Private Sub cmdChangeTemplate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdChangeTemplate.Click

        ' Template change is skipped for text elements, whatever the case of the word.
        If txtTemplate.Text.ToUpper = "TESTO" Then Exit Sub

        changeTemplate()

    End Sub
    Private Sub cmdSetLabel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Frm As New frmLabel
        Frm.Label = SelectedPassElements(0).InfoLabel
        Frm.ShowDialog()
        ' An undo step is recorded before the new label is assigned, and only when the label has
        ' actually changed, so closing the dialog without edits adds no step.
        If SelectedPassElements(0).InfoLabel <> Frm.Label Then
            addStepToUndoRedoList(True)
            SelectedPassElements(0).InfoLabel = Frm.Label
            SelectedPassElements(0).RefreshInfoLabel(selectedElement)
        End If
    End Sub
    Private Sub changeTemplate()
        ' DynamicOutside is turned off while the element is rebuilt and restored at the end; UNDO
        ' is also set back to True there, even when nothing was selected.
        Dim OriginalValue = VSettings.DynamicOutside
        VSettings.DynamicOutside = False
        ' Works only on a single selected element; a step is recorded once and further recording
        ' is suppressed while the element is deleted and redrawn.
        If SelectedPassElements.Count = 1 Then
            addStepToUndoRedoList(True)
            UNDO = False
            Dim Frm As New SceltaTemplate
            Frm.ShowDialog()
            If Frm.TemplateScelto <> "" Then
                Dim width, height As Double
                ' The size is read before the geometry and bounds are refreshed, so the new
                ' template is drawn at the element's current width and height.
                width = SelectedPassElements(0).ObjTemplate.width
                height = SelectedPassElements(0).ObjTemplate.height
                SelectedPassElements(0).UpdateTemplateGeometry()
                SelectedPassElements(0).UpdatePositionAndBounds()
                Dim Topleft As Point = Nothing
                Dim CutIndex As Integer = SelectedPassElements(0).CutIndex
                ' The new shape is placed at the top-left corner of the first aperture's geometry
                ' bounds.
                Dim bound As Rect = FiguresBound(SelectedPassElements(0).Apertures(0).GeoDraw.Geometry, 0)
                Topleft = New Point(bound.Left, bound.Top)
                Dim Layers As New List(Of Short)
                Dim Types As New List(Of EnumClass.TypeOfCut)
                Dim UtensilesCodes As New List(Of String)
                Dim NewSetOfDistances As New List(Of Double)
                ' Layer, tool code and cut type are copied from each aperture in order, so the new
                ' template receives them in the same order.
                For Each Aper In SelectedPassElements(0).Apertures
                    Layers.Add(Aper.Layer)
                    UtensilesCodes.Add(Aper.UtensileCode)
                    Types.Add(Aper.CutType)
                Next
                For Each item In SelectedPassElements(0).ObjTemplate.distances
                    NewSetOfDistances.Add(item)
                Next
                Dim RotationAngle = SelectedPassElements(0).RotationAngle
                ' The old element is deleted through the normal delete handler, which may turn
                ' UNDO back on, so it is switched off again before drawing.
                cmdElimina_Click(Me, Nothing)
                UNDO = False
                DrawChosenTemplate(Frm.TemplateScelto, width, height, Topleft, Layers, Types, UtensilesCodes, NewSetOfDistances)
                ' The redrawn element is taken to be the last item in PassElements, and it
                ' receives the old cut index plus the oval overcut converted from millimetres.
                MyPassP.PassElements(MyPassP.PassElements.Count - 1).CutIndex = CutIndex
                MyPassP.PassElements(MyPassP.PassElements.Count - 1).OvalOvercut = ConvertUM("mm", VSettings.OvalOvercutLenght)
                If RotationAngle <> 0 Then
                    MyPassP.PassElements(MyPassP.PassElements.Count - 1).RotationAngle = RotationAngle
                    ' After rotating, the last canvas child is moved back to Topleft, because
                    ' rotation changes its bounds and would otherwise shift it.
                    MyPassP.PassElements(MyPassP.PassElements.Count - 1).Rotate(RotationAngle)
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), Topleft)
                End If
                AggiornaInterfaccia()
            End If
        End If
        VSettings.DynamicOutside = OriginalValue
        UNDO = True

    End Sub
    Private Sub cmdCut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCut.Click
        'Prima di lanciare il cut bisogna eliminare gli oggetti che tagliano fuori
        Dim ListToDelete As List(Of PassElement) = CheckOutSheet()
        ' Elements that fall outside the sheet must be deleted before cutting; if the user
        ' declines, the cut is cancelled.
        If ListToDelete.Count > 0 Then
            If MsgBox(Lingua.MLingua(175, "Objects out sheet. Delete them ?"), CType(MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question, MsgBoxStyle), Nothing) <> MsgBoxResult.Yes Then
                Exit Sub
            Else
                For Each PEl In ListToDelete
                    MyPassP.PassElements.Remove(PEl)
                Next
                ' After the model has been changed and redrawn, each group number from the
                ' smallest to the largest is rebuilt from the images of its remaining members.
                FillGroupsToPaste(MyPassP.PassElements)
                RedrawPass()
                If GroupsToPaste.Count > 0 Then
                    Dim ImagesToDelete As New List(Of Image)
                    For i As Integer = GroupsToPaste.Min To GroupsToPaste.Max
                        Dim DrawsInGroup As New List(Of DrawingGroup)
                        For Each Pel In MyPassP.PassElements
                            If Pel.Groups.Contains(i) Then
                                For Each ui As UIElement In CanvasPP.Children
                                    If TypeOf (ui) Is Image Then
                                        Dim Draw As DrawingGroup = CType(CType(ui, Image).Source, DrawingImage).Drawing
                                        If UiElementContainsPassElement(Pel, Draw) Then
                                            If ImagesToDelete.Contains(ui) = False Then
                                                DrawsInGroup.Add(CType(CType(ui, Image).Source, DrawingImage).Drawing)
                                                ImagesToDelete.Add(CType(ui, Image))
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        ' Group drawings are ordered from largest to smallest area before the
                        ' group is created.
                        DrawsInGroup.Sort(Function(ui1 As DrawingGroup, ui2 As DrawingGroup)
                                              Return (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo(ui2.Bounds.Width * ui2.Bounds.Height)
                                          End Function)
                        DrawsInGroup.Reverse()
                        If DrawsInGroup.Count > 1 Then
                            CreateGroup(DrawsInGroup)
                        ElseIf DrawsInGroup.Count = 1 Then
                            ImagesToDelete.RemoveAt(ImagesToDelete.Count - 1)
                        End If
                        ' ImagesToDelete builds up across all groups, so images already removed in
                        ' an earlier pass are removed again with no effect.
                        For j As Integer = 0 To ImagesToDelete.Count - 1
                            CanvasPP.Children.Remove(ImagesToDelete(j))
                        Next
                    Next
                End If
                MsgBox(ListToDelete.Count & " " & Lingua.MLingua(176, "Objects deleted"), MsgBoxStyle.Information)
            End If
        End If


        ' The button is disabled during the hand-off, and events are pumped so the disabled state
        ' appears before the save begins.
        cmdCut.IsEnabled = False
        DoEvents(Me.Dispatcher)
        Dim smartCUTpath As String
        ' When a debugger is attached, a fixed development path is used; otherwise smartcut.exe is
        ' expected in the application folder.
        If Debugger.IsAttached = True Then
            smartCUTpath = "C:\Progetti\Selnovel Deisgner Suite\CutInterface\bin\Debug\smartcut.exe"
        Else
            smartCUTpath = My.Application.Info.DirectoryPath & "\smartcut.exe"
        End If
        If MyPassP.Info = "" Then
            MyPassP.Info = "Create_NoName"
        End If
        ' The current pass is saved to AppPass.vds in the settings folder, and the external
        ' program works from this file.
        Salva(PathSettings & "\AppPass.vds")
        Dim Processo As System.Diagnostics.Process
        Try
            Dim processes As Process() = Process.GetProcesses()
            ' If several processes match, the last one found is used; if none match, Processo
            ' stays Nothing, reading its Id throws, and the Catch block starts the program
            ' instead.
            For Each p As Process In processes
                If p.ProcessName.ToString.ToUpper.Contains("SMARTCUT") Then
                    Processo = p
                End If
            Next
            AppActivate(Processo.Id)
        Catch ex As Exception
            System.Diagnostics.Process.Start(smartCUTpath)
        End Try

        DoEvents(Me.Dispatcher)
        ' A wait of about 2.5 seconds, with events pumped before and after, keeps the button
        ' disabled while the external program starts or comes to the front.
        System.Threading.Thread.Sleep(2500)
        DoEvents(Me.Dispatcher)
        cmdCut.IsEnabled = True
    End Sub

    Private Sub cmdArray_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdArray.Click
        ' Array mode locks almost all of the interface and leaves only the array tab usable, until
        ' cmdCloseArray_Click reverses every one of these changes.
        DockPanelMenu.IsEnabled = False
        TabItemPreferiti.IsEnabled = False
        DockPanelToggle.IsEnabled = False
        DockPanelTool.IsEnabled = False
        DockPanelTool2.IsEnabled = False
        DockPanelTool3.IsEnabled = False

        tabitemOpenings.Visibility = Windows.Visibility.Collapsed
        tabitemPosit.Visibility = Windows.Visibility.Collapsed
        tabitemAdvance.Visibility = Windows.Visibility.Collapsed
        tabitemText.Visibility = Windows.Visibility.Collapsed
        tabitemP1.Visibility = Windows.Visibility.Collapsed
        tabItemArray.Visibility = Windows.Visibility.Visible
        TabControlProprieta.IsEnabled = False
        TabControl1.IsEnabled = False
        TabPreferiti.IsEnabled = False
        addStepToUndoRedoList(True)
        UNDO = False
        DockPanelTool.IsEnabled = False
        DockPanelToggle.IsEnabled = False
        CanvasPP.IsEnabled = False
        DeselectAll()
        TabStrumenti.SelectedItem = tabItemArray
        ' The first pass element becomes the array template, so at least one element must exist,
        ' and a copy of the full element list is kept in pelForArrayL.
        PelForArray = MyPassP.PassElements(0)
        pelForArrayL.Clear()
        For Each elem In MyPassP.PassElements
            pelForArrayL.Add(elem)
        Next
        MakingArray = True
        mnuItemCutIndex.IsEnabled = False
    End Sub

    Private Sub cmdCloseArray_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCloseArray.Click
        DockPanelMenu.IsEnabled = True
        TabItemPreferiti.IsEnabled = True
        DockPanelToggle.IsEnabled = True
        DockPanelTool.IsEnabled = True
        DockPanelTool2.IsEnabled = True
        DockPanelTool3.IsEnabled = True
        tabitemOpenings.Visibility = Windows.Visibility.Visible
        tabitemAdvance.Visibility = Windows.Visibility.Visible
        tabitemPosit.Visibility = Windows.Visibility.Visible
        tabitemText.Visibility = Windows.Visibility.Visible
        tabitemP1.Visibility = Windows.Visibility.Visible
        tabItemArray.Visibility = Windows.Visibility.Collapsed
        TabControl1.IsEnabled = True
        TabPreferiti.IsEnabled = True
        TabControlProprieta.IsEnabled = True
        ' The array inputs are reset to 1 so that the next array session starts from a single
        ' figure.
        updNColonne.Text = 1
        updNRighe.Text = 1
        updNFigureArray.Text = 1
        updSpaceYArray.Text = 1
        updSpaceXArray.Text = 1
        UNDO = True
        DockPanelTool.IsEnabled = True
        DockPanelToggle.IsEnabled = True
        CanvasPP.IsEnabled = True
        TabStrumenti.SelectedIndex = 0
        MakingArray = False
        mnuItemCutIndex.IsEnabled = True
    End Sub

    Private Function MustFill() As Boolean
        'Verifica se devo auto riempire il materiale
        If VSettings.FillMode = True And VSettings.DynamicOutside = False And MyPassP.PassElements.Count = 0 And updTopB.Text <> 0 And updBottomB.Text <> 0 And updLeftB.Text <> 0 And updRightB.Text <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function


    Private Sub DrawArray()
        System.Windows.Forms.Application.DoEvents()
        'Elimino tutti gli elementi del CanvasPass
        If cmdAutoSize.IsChecked = False Then VSettings.DynamicOutside = True 'Se autosize è attivo allora il modo dinamico non va inserito
        ' The array is always rebuilt from scratch: all elements are cleared and every image is
        ' removed from the canvas, collected first so the Children collection is not changed while
        ' it is being enumerated.
        MyPassP.PassElements.Clear()
        Dim ListToCopy As New List(Of UIElement)
        For Each ValUI As UIElement In CanvasPP.Children
            If TypeOf (ValUI) Is Image Then
                ListToCopy.Add(ValUI)
            End If
        Next

        For Each elem In ListToCopy
            CanvasPP.Children.Remove(elem)
        Next
        Dim PosizioniUtensili As List(Of Windows.Point) = RiempiListaPos()

        ' One figure is built for each position up to updNFigureArray, so RiempiListaPos must
        ' return at least that many points; UNDO is turned off before each build so the figures do
        ' not record undo steps.
        For i = 0 To CInt(updNFigureArray.Text - 1)
            UNDO = False
            Dim newpos As Windows.Point = PosizioniUtensili(i)
            BuildArray(newpos)
        Next
        AutoSize(False)
        If cmdAutoSize.IsChecked = False Then VSettings.DynamicOutside = False 'Se autosize è attivo allora il modo dinamico non va disattivato
        UNDO = True
        imgWait.Visibility = Windows.Visibility.Hidden
    End Sub
End Class
