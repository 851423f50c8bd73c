' Handles the main window's editing events. Layer-value boxes and default opening sizes rebuild
' and redraw the last selected pass element. Toolbar toggles flip VSettings flags and show a glow
' while on, and material-size inputs recompute the canvas. Ctrl+Shift+F replaces the job with a
' single zigzag milling path. Every rebuild follows one order: record an undo step, clear UNDO,
' rebuild the template, draw onto CanvasPP, swap the old selected visual for the newest canvas
' child, refresh the interface, then set UNDO back. Resizing the window is debounced through
' tmrResize.
Imports System.Collections.Generic
Imports System.IO
Imports _0_WPFLibrary
Imports System.Windows.Controls.Primitives
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Data.OleDb
Imports VStudioClass
Imports MyTextBox
Imports pco
Imports System.Drawing.Imaging
Imports System.Windows.Annotations
Imports System.Windows.Ink
Imports System.Windows.Markup
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Media3D

Partial Public Class MainWindow
    Inherits System.Windows.Window

    'Variabili per undo-redo
    'the actual step

    Private Sub txtL1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtL1.KeyDown, txtL2.KeyDown, txtL3.KeyDown, txtL4.KeyDown, txtL5.KeyDown, txtL6.KeyDown, txtL7.KeyDown, txtL8.KeyDown, txtL9.KeyDown

        ' Enter or Tab commits the layer value; any other key only reaches the F1 check and
        ' SetZindex at the end.
        If e.Key = Key.Enter Or e.Key = Key.Tab Then

            Dim oldpos As Windows.Point
            Try
                ' Layer boxes end in a digit, so the previous box is found by that digit minus
                ' one. A value lower than the previous layer is raised to match it: typing 3 in
                ' txtL4 while txtL3 holds 5 gives 5. If CLng or the lookup fails, the exception is
                ' ignored and the text stays as typed.
                If CLng(sender.text) < CLng(LayerGetObject("TXTL", Right(sender.name, 1) - 1).text) Then
                    sender.text = LayerGetObject("TXTL", Right(sender.name, 1) - 1).text
                End If
            Catch ex As Exception

            End Try

            ' For a Testo template whose first two apertures use different cut types, the first
            ' two layer boxes are kept equal. Editing a box whose name contains 1 copies txtL1
            ' into txtL2; any other box copies txtL2 into txtL1.
            If TypeOf SelectedPassElements(0).ObjTemplate Is Testo Then
                If SelectedPassElements(0).Apertures.Count > 1 Then
                    If SelectedPassElements(0).Apertures(0).CutType <> SelectedPassElements(0).Apertures(1).CutType Then
                        If sender.name.ToString.Contains(1) Then
                            txtL2.Text = txtL1.Text
                        Else
                            txtL1.Text = txtL2.Text
                        End If
                    End If
                End If
            End If


            ' Non-numeric input is reset to the box's own trailing digit (txtL3 falls back to 3).
            ' The handler then returns before the undo step, the rebuild and SetZindex.
            If Not IsNumeric(sender.text) Then
                sender.text = Right(sender.name, 1)
                Exit Sub
            End If

            ' The undo step is recorded before anything changes, and UNDO is held False for the
            ' whole rebuild until it is set back at the end.
            addStepToUndoRedoList(True)

            UNDO = False
            ' Only the last item of SelectedPassElements is rebuilt; its position is read after
            ' the template rebuild.
            ReBuildObjectTemplate(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, False, -1, -1, -1, -1, False, Nothing)

            oldpos = New Windows.Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

            ' The New lists are replaced straight away by the helper results; layers and cut types
            ' come from the interface.
            Dim Layers As New List(Of Int16)
            Layers = RiempiListaLayer()

            Dim Utensols As New List(Of VStudioClass.EnumClass.TypeOfCut)
            Utensols = riempiListaTypeOfCut()

            Dim TypeOfApertureCode As New List(Of String)
            Dim i As Integer
            ' Tool codes are copied from the element's current apertures, one per aperture, so
            ' each keeps its tool through ReBuild.
            For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                TypeOfApertureCode.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
            Next


            SelectedPassElements(SelectedPassElements.Count - 1).ReBuild(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, Layers, Utensols, TypeOfApertureCode)
            ' Draw takes material width and height straight from the text boxes. From here on, the
            ' last child of CanvasPP is treated as the freshly drawn visual.
            SelectedPassElements(SelectedPassElements.Count - 1).Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)

            ' Rotated elements and V000 templates are moved back to the position read before the
            ' rebuild, and their stored position and bounds are then refreshed.
            If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), oldpos)
                SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
            End If

            ' The old visual is removed only after the new one is drawn, then the newest child is
            ' selected so the old visual does not stay beside it.
            CanvasPP.Children.Remove(selectedElement)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)

            AggiornaInterfaccia()
            UNDO = True

        End If

        ' F1 opens help topic 22 for the layer boxes.
        If e.Key = Key.F1 Then OpenHelp(22)

        SetZindex()

    End Sub

    ''' <summary>
    ''' A green outer glow marks a checked toggle; each toggle in this class sets the same glow when
    ''' checked and removes it when unchecked. Axis lists are rebuilt in both states.
    ''' </summary>
    Private Sub cmdSnapToBorder_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSnapToBorder.Checked

        Dim ombra As New OuterGlowBitmapEffect
        Dim conv As New ColorConverter()
        ombra.GlowColor = DirectCast(conv.ConvertFrom("#FFB0C81D"), Color)
        ombra.Opacity = 0.8
        ombra.GlowSize = 7
        cmdSnapToBorder.BitmapEffect = ombra

        AggiornaListeAssi()
    End Sub

    Private Sub cmdSnapToBorder_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSnapToBorder.Unchecked
        cmdSnapToBorder.BitmapEffect = Nothing
        AggiornaListeAssi()
    End Sub

    Private Sub cmdLabel_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdLabel.Checked

        Dim ombra As New OuterGlowBitmapEffect
        Dim conv As New ColorConverter()
        ombra.GlowColor = DirectCast(conv.ConvertFrom("#FFB0C81D"), Color)
        ombra.Opacity = 0.8
        ombra.GlowSize = 7
        cmdLabel.BitmapEffect = ombra

        ' After the flag changes, every Image on the canvas is passed to RefreshLabel, so labels
        ' appear or disappear at once.
        VSettings.ShowPelLabel = True
        Dim images As New List(Of UIElement)
        For Each item As UIElement In CanvasPP.Children
            If TypeOf item Is Image Then
                images.Add(item)
            End If
        Next
        RefreshLabel(images)
    End Sub

    Private Sub cmdLabel_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdLabel.Unchecked

        cmdLabel.BitmapEffect = Nothing
        VSettings.ShowPelLabel = False
        Dim images As New List(Of UIElement)
        For Each item As UIElement In CanvasPP.Children
            If TypeOf item Is Image Then
                images.Add(item)
            End If
        Next
        RefreshLabel(images)
    End Sub

    Private Sub cmdAutoZi_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAutoZI.Checked

        Dim ombra As New OuterGlowBitmapEffect
        Dim conv As New ColorConverter()
        ombra.GlowColor = DirectCast(conv.ConvertFrom("#FFB0C81D"), Color)
        ombra.Opacity = 0.8
        ombra.GlowSize = 7
        cmdAutoZI.BitmapEffect = ombra

        ' Turning auto z-order on reorders the canvas immediately.
        VSettings.AutoZIndex = True
        SetZindex()

    End Sub

    ''' <summary>
    ''' Turning auto z-order off only clears the flag; the current order stays as it is.
    ''' </summary>
    Private Sub cmdautozi_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAutoZI.Unchecked
        cmdAutoZI.BitmapEffect = Nothing
        VSettings.AutoZIndex = False
    End Sub

    Private Sub cmdAutoSize_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAutoSize.Checked
        ' The fan adorner is removed before the sizing mode changes. While dynamic outside sizing
        ' is on, AutoSize runs and material swapping is disabled; unchecking re-enables swapping.
        RimuoviFanAdorner()
        Dim ombra As New OuterGlowBitmapEffect
        Dim conv As New ColorConverter()
        ombra.GlowColor = DirectCast(conv.ConvertFrom("#FFB0C81D"), Color)
        ombra.Opacity = 0.8
        ombra.GlowSize = 7
        cmdAutoSize.BitmapEffect = ombra

        VSettings.DynamicOutside = True
        AutoSize(False)
        cmdSwapMat.IsEnabled = False

    End Sub

    Private Sub cmdAutoSize_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAutoSize.Unchecked
        RimuoviFanAdorner()
        VSettings.DynamicOutside = False

        cmdAutoSize.BitmapEffect = Nothing
        cmdSwapMat.IsEnabled = True
    End Sub

    Private Sub cboDefMatSize_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboDefMatSize.SelectionChanged
        ' SelectedIndex is -1 when nothing is selected, for example after Items is cleared, and
        ' the handler then does nothing.
        If CType(sender, ComboBox).SelectedIndex >= 0 Then

            ' The entry at the same index in DefaultMatSizes is used, so the combo items must stay
            ' in the same order as that list.
            Dim udm As String = DefaultMatSizes.Item(CType(sender, ComboBox).SelectedIndex).Um
            Dim w As Double = DefaultMatSizes.Item(CType(sender, ComboBox).SelectedIndex).SizeX
            Dim h As Double = DefaultMatSizes.Item(CType(sender, ComboBox).SelectedIndex).SizeY

            updMatW.Text = w
            updMatH.Text = h

            ' The canvas is resized for the new material before AutoSize runs.
            CalcolaCanvasSize()
            AutoSize(False)

        End If
    End Sub

    ''' <summary>
    ''' Follows the same rebuild order as the layer boxes. The chosen width and height are written
    ''' into the opening boxes before the template is rebuilt, and AutoSize runs at the end.
    ''' </summary>
    Private Sub cboDefOpenSizes_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboDefOpenSizes.SelectionChanged

        If CType(sender, ComboBox).SelectedIndex >= 0 Then

            Dim oldpos As Windows.Point

            addStepToUndoRedoList(True)
            UNDO = False

            ' The index maps into DefaultOpeningSizes, so item order must match that list.
            Dim udm As String = DefaultOpeningSizes.Item(CType(sender, ComboBox).SelectedIndex).Um
            Dim w As Double = DefaultOpeningSizes.Item(CType(sender, ComboBox).SelectedIndex).SizeX
            Dim h As Double = DefaultOpeningSizes.Item(CType(sender, ComboBox).SelectedIndex).SizeY

            updOpeningW.Text = w
            updOpeningH.Text = h


            ReBuildObjectTemplate(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
            oldpos = New Windows.Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

            Dim Layers As New List(Of Int16)
            Layers = RiempiListaLayer()

            Dim Utensols As New List(Of VStudioClass.EnumClass.TypeOfCut)
            Utensols = riempiListaTypeOfCut()

            Dim TypeOfApertureCode As New List(Of String)
            Dim i As Integer
            For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                TypeOfApertureCode.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
            Next

            SelectedPassElements(SelectedPassElements.Count - 1).ReBuild(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, Layers, Utensols, TypeOfApertureCode)
            SelectedPassElements(SelectedPassElements.Count - 1).Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), oldpos)
                SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
            End If

            CanvasPP.Children.Remove(selectedElement)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)

            AggiornaInterfaccia()
            AutoSize(False)
            UNDO = True

        End If
    End Sub

    ''' <summary>
    ''' Enter or Tab on either material box recomputes the canvas and auto-size, then selects all
    ''' text for the next entry. F1 opens help topic 17.
    ''' </summary>
    Private Sub updMatW_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updMatW.KeyDown, updMatH.KeyDown
        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            CalcolaCanvasSize()
            AutoSize(False)
            AggiornaInterfaccia()
            CType(sender, MyTextBox.UserControl1).SelectAll()
        End If

        If e.Key = Key.F1 Then OpenHelp(17)
    End Sub

    ''' <summary>
    ''' The spin buttons apply the same recalculation without reselecting text.
    ''' </summary>
    Private Sub updMatW_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles updMatW.ButtonClick, updMatH.ButtonClick
        CalcolaCanvasSize()
        AutoSize(False)
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' Only left Shift plus left Ctrl plus F triggers this; the right-hand modifiers do not.
    ''' </summary>
    Private Sub MainWindow_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown

        ' PiecesPreset is 5 mm converted to working units. The path turns at half the diameter
        ' minus this value from each side edge.
        Dim PiecesPreset As Double = ConvertUM("mm", 5)

        If Keyboard.IsKeyDown(Key.LeftShift) And Keyboard.IsKeyDown(Key.LeftCtrl) And e.Key = Key.F Then

            Dim sizes As New frmFresaturaPiano
            sizes.ShowDialog()

            If sizes.OKPressed Then

                ' All dialog values are converted from mm so the path is built in the same units
                ' as the material boxes.
                Dim xsize As Double = ConvertUM("mm", sizes.Xsize)
                Dim ysize As Double = ConvertUM("mm", sizes.Ysize)
                Dim Overlap As Double = ConvertUM("mm", sizes.Over)
                Dim diameter As Double = ConvertUM("mm", sizes.Diameter)

                Dim Base As Boolean = True

                ' The job is fully reset: undo history, canvas, pass elements, floats and material
                ' presets are cleared, and ActualUndoStep is parked at -1000.
                ListForUndoRedo.Clear()
                ActualUndoStep = -1000
                CanvasPP.Children.Clear()

                MyPassP.PassElements.Clear()
                MyPassP.Path = ""
                MyPassP.isBox = False
                MyPassP.isFloat = False
                MyPassP.Floats.Clear()
                cboDefMatSize.Items.Clear()
                cboDefMatSize.Text = "Standard Sizes"

                updMatW.Text = xsize
                updMatH.Text = ysize
                MyPassP.Width = xsize
                MyPassP.Height = ysize

                dopNamePass.Content = ""
                txtNotes.Text = ""

                ' Toggles are reset from VSettings. Changing IsChecked raises their Checked or
                ' Unchecked handlers, so glows and side effects follow.
                cmdSnapToBorder.IsChecked = VSettings.SnapToBorder
                cmdAutoSize.IsChecked = VSettings.DynamicOutside
                cmdLabel.IsChecked = VSettings.ShowPelLabel
                cmdAutoZI.IsChecked = VSettings.AutoZIndex

                If VSettings.ReferencedLayer.ToUpper = "TOP" Then
                    cmdReferencedLayer.IsChecked = True
                Else
                    cmdReferencedLayer.IsChecked = False
                End If

                If VSettings.SelectionMode.ToUpper = "C" Then
                    cmdCont.IsChecked = True
                Else
                    cmdCont.IsChecked = False
                End If

                updBottomB.Text = Format(VSettings.BottomBorder, VSettings.FormatString)
                updTopB.Text = Format(VSettings.TopBorder, VSettings.FormatString)
                updLeftB.Text = Format(VSettings.LeftBorder, VSettings.FormatString)
                updRightB.Text = Format(VSettings.RightBorder, VSettings.FormatString)

                cbxSingleProportional.IsChecked = False
                cbxGroupProportional.IsChecked = False


                ' The canvas is sized for the new material before the path is drawn on it.
                CalcolaCanvasSize()
                AggiornaInterfaccia()


                Dim LS As LineSegment
                Dim pf As PathFigure
                Dim pg As PathGeometry
                Dim newLineGeometries As New List(Of PathGeometry)
                Dim NewV000 As V000
                Dim Layers As New List(Of Int16)
                Dim UTools As New List(Of VStudioClass.EnumClass.TypeOfCut)
                Dim TypeOfApertureCode As New List(Of String)

                Dim NewScanalata As PassElement

                pf = New PathFigure
                Dim actualY As Double
                ' Rows are spaced diameter minus Overlap apart. Example: d=10, Overlap=2,
                ' PiecesPreset=5, xsize=100, ysize=30 gives an edge offset of 0. The path starts
                ' at (2,0), goes to (100,0), (100,8), (0,8), (0,16), (100,16), (100,24), (0,24).
                ' The next row at 32 exceeds 30, so the path ends there.
                actualY = diameter / 2 - PiecesPreset
                pf.IsClosed = False
                pf.StartPoint = New Point(Overlap, actualY)

                ' The loop stops once a row passes ysize, so diameter must exceed Overlap for
                ' actualY to grow.
                Do While actualY <= ysize

                    If Base Then


                        LS = New LineSegment(New Point(xsize - (diameter / 2 - PiecesPreset), actualY), True)
                        pf.Segments.Add(LS)

                        ' A step down to the next row is added only if that row still fits inside
                        ' ysize, so the path never ends with a drop past the material.
                        If actualY + diameter - Overlap <= ysize Then

                            LS = New LineSegment(New Point(xsize - (diameter / 2 - PiecesPreset), actualY + diameter - Overlap), True)
                            pf.Segments.Add(LS)

                        End If


                    Else

                        ' Odd rows run back toward the left edge, mirroring the offset used on the
                        ' right.
                        LS = New LineSegment(New Point(diameter / 2 - PiecesPreset, actualY), True)
                        pf.Segments.Add(LS)

                        If actualY + diameter - Overlap <= ysize Then

                            LS = New LineSegment(New Point(diameter / 2 - PiecesPreset, actualY + diameter - Overlap), True)
                            pf.Segments.Add(LS)

                        End If

                    End If
                    actualY += diameter - Overlap

                    Base = Not Base  'inverte Passo, per renderlo alternato

                Loop
                ' The whole zigzag is one open figure in a single PathGeometry, wrapped in a V000
                ' template.
                pg = New PathGeometry
                pg.Figures.Add(pf)
                newLineGeometries = New List(Of PathGeometry)
                newLineGeometries.Add(pg)

                NewV000 = New V000(newLineGeometries)

                ' Each list holds one entry: layer 1, the water cut type and the tool code
                ' ROUTERBRONZE.
                Layers = New List(Of Int16)
                Layers.Add(1)

                UTools = New List(Of VStudioClass.EnumClass.TypeOfCut)
                UTools.Add(EnumClass.TypeOfCut.water)

                TypeOfApertureCode = New List(Of String)
                TypeOfApertureCode.Add("ROUTERBRONZE")

                NewScanalata = New PassElement(NewV000, Layers, UTools, TypeOfApertureCode)

                ' The element is drawn and then added to the pass, and the newest canvas child is
                ' selected.
                NewScanalata.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                MyPassP.PassElements.Add(NewScanalata)

                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

            End If

            ' Handled is set whenever the shortcut matches, even after Cancel, so the key press
            ' does not reach other controls.
            e.Handled = True


        End If


    End Sub

    Private Sub Selnovel_Designer_Suite_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged

        ' Selection is cleared on every size change. Stopping and restarting tmrResize means
        ' timerTick fires only after resizing pauses.
        DeselectAll()

        tmrResize.Stop()
        tmrResize.Start()

        ' Errors from refreshing the interface during a resize are ignored.
        Try
            AggiornaInterfaccia()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs after the resize pause: recalculates the canvas size and z-order, then stops tmrResize
    ''' so it does not repeat until the next size change.
    ''' </summary>
    Private Sub timerTick(ByVal sender As Object, ByVal e As EventArgs)
        CalcolaCanvasSize()
        SetZindex()

        tmrResize.Stop()
    End Sub

    Private Sub timerTick2(ByVal sender As Object, ByVal e As EventArgs)

    End Sub


End Class
