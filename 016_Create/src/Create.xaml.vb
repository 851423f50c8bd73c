' Handles the main window's wireframe view and per-layer transparency controls, plus several
' toolbar buttons. Toggling wireframe or moving a layer slider ends in RedrawAllforWireFrame,
' which walks each Image on CanvasPP down its DrawingGroup tree and rebuilds every pass-element
' group from its apertures. RedrawAfterSelectionWireFrame does the same walk after it syncs the
' selection. Pass-element groups are recognised by an Opacity of exactly 0.99 and matched to their
' PassElement by the object identity of the first aperture's drawing, so each rebuild keeps that
' drawing in the group's last child. The layer sliders store their value as a fraction in TraspL1
' to TraspL9 and are enabled only for layers the current passepartout uses.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Ink
Imports System.Windows.Media.Effects
Partial Public Class MainWindow
    Inherits System.Windows.Window








































    ''' <summary>
    ''' Restores the wireframe button icon when the toggle is released; the icon is loaded from a
    ''' relative URI, resolved against the application's base location.
    ''' </summary>
    Private Sub cmdWire_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdWire.Unchecked
        Dim uri3 As New Uri("immagini\wire.ico", UriKind.Relative)
        WireImage.Source = New BitmapImage(uri3)
    End Sub

    ''' <summary>
    ''' Swaps the selection icon to match the precision-selection toggle; the Unchecked handler
    ''' below loads the other icon.
    ''' </summary>
    Private Sub cmdPrecisionSelection_Checked(sender As Object, e As RoutedEventArgs) Handles cmdPrecisionSelection.Checked
        Dim uri3 As New Uri("immagini\Precy.ico", UriKind.Relative)
        SelImage.Source = New BitmapImage(uri3)
    End Sub

    Private Sub cmdPrecisionSelection_Unchecked(sender As Object, e As RoutedEventArgs) Handles cmdPrecisionSelection.Unchecked
        Dim uri3 As New Uri("immagini\precn.ico", UriKind.Relative)
        SelImage.Source = New BitmapImage(uri3)
    End Sub

    ''' <summary>
    ''' The selection is cleared before the mode flips, so no element stays highlighted in the old
    ''' drawing style. Entering wireframe always re-checks precision selection; leaving it only
    ''' hides the button and keeps its checked state.
    ''' </summary>
    Private Sub cmdWire_Click(sender As Object, e As RoutedEventArgs) Handles cmdWire.Click
        DeselectAll()
        WireFrame = Not WireFrame
        If WireFrame Then
            cmdPrecisionSelection.Visibility = Windows.Visibility.Visible
            cmdPrecisionSelection.IsChecked = True
        Else
            cmdPrecisionSelection.Visibility = Windows.Visibility.Hidden
        End If

        ' The redraw comes before AggiornaInterfaccia, so the interface refresh sees the canvas
        ' already in the new mode.
        RedrawAllforWireFrame()
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' Rebuilds every image on the canvas in unselected style and sets the background. In wireframe
    ''' the canvas turns plain gray; otherwise it goes back to the colour stored in ColoreCanvas.
    ''' The slider handlers also call this, so a transparency change repaints the whole canvas.
    ''' </summary>
    Private Sub RedrawAllforWireFrame()
        If WireFrame Then
            CanvasPP.Background = New SolidColorBrush(Colors.Gainsboro)
        Else
            CanvasPP.Background = ColoreCanvas
        End If

        ' Only Image children hold pass-element drawings; other canvas elements are skipped.
        For Each ui As UIElement In CanvasPP.Children
            If TypeOf ui Is Controls.Image Then
                Dim myGroup As Object = DrGr(ui)
                SetWireFrameGeometry(myGroup, False)
            End If
        Next
        setBevel(True)
    End Sub
    ''' <summary>
    ''' Walks a DrawingGroup tree recursively. A group whose Opacity is exactly 0.99 is taken as one
    ''' pass element's group, and any other group is searched further. The parameter is late-bound,
    ''' so Opacity and Children are resolved at run time on whatever object comes in.
    ''' </summary>
    Private Sub SetWireFrameGeometry(ByRef ui As Object, forSelection As Boolean)
        If ui.Opacity = 0.99 Then
            For Each pe As PassElement In MyPassP.PassElements
                ' The owner is found by reference equality: the first child of the group's last
                ' child must be the very object held in Apertures(0).GeoDrawVideo. A group with no
                ' children makes the Children(Count - 1) lookup fail.
                If pe.Apertures(0).GeoDrawVideo Is CType(ui.Children(ui.Children.Count - 1), DrawingGroup).Children(0) Then
                    ' forSelection picks the selection-style redraw; both variants receive the
                    ' canvas and the passepartout size.
                    If forSelection Then
                        pe.RedrawWireFrameSelection(CanvasPP, MyPassP.Width, MyPassP.Height)
                    Else
                        pe.RedrawWireFrame(CanvasPP, MyPassP.Width, MyPassP.Height)
                    End If
                    ' The group is emptied and refilled from the apertures' current drawings, so
                    ' whatever the redraw stored in GeoDrawVideo becomes what is shown.
                    CType(ui, DrawingGroup).Children.Clear()
                    ' Apertures are added from last to first. With three apertures the children
                    ' end up as 2, 1, 0, so aperture 0 stays in the last child and the identity
                    ' match above still finds this element on the next pass.
                    For I As Integer = pe.Apertures.Count - 1 To 0 Step -1
                        Dim ap As Apertura = pe.Apertures(I)
                        Dim aperturaG As New DrawingGroup
                        aperturaG.Children.Add(ap.GeoDrawVideo)
                        aperturaG.Opacity = 1
                        CType(ui, DrawingGroup).Children.Add(aperturaG)
                    Next
                End If
            Next
        Else
            ' Recursion edits only the child's own Children, not the collection being enumerated
            ' here.
            For Each ui2 As Object In ui.Children
                If TypeOf ui2 Is DrawingGroup Then
                    SetWireFrameGeometry(ui2, forSelection)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Collects cloned copies of every aperture figure of each pass element under the given group
    ''' into one flat list. It uses the same 0.99 marker and identity match as SetWireFrameGeometry.
    ''' Each GeoDrawVideo.Geometry must be a PathGeometry, or the CType throws.
    ''' </summary>
    Private Sub GetPathGeoWireFrame(ui As DrawingGroup, ByRef lst As List(Of PathFigure))
        If ui.Opacity = 0.99 Then
            For Each pe As PassElement In MyPassP.PassElements
                If pe.Apertures(0).GeoDrawVideo Is CType(ui.Children(ui.Children.Count - 1), DrawingGroup).Children(0) Then

                    For I As Integer = pe.Apertures.Count - 1 To 0 Step -1
                        Dim ap As Apertura = pe.Apertures(I)
                        For Each pf As PathFigure In CType(ap.GeoDrawVideo.Geometry, PathGeometry).Figures
                            ' Clone makes independent copies, so changing a figure in the list
                            ' leaves the drawn geometry alone.
                            lst.Add(pf.Clone)
                        Next
                    Next
                End If
            Next
        Else
            For Each ui2 As Object In ui.Children
                If TypeOf ui2 Is DrawingGroup Then
                    GetPathGeoWireFrame(ui2, lst)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Overload that keeps one PathGeometry per pass element instead of a flat list of figures.
    ''' With two matched elements of three and two apertures, lst gets two geometries holding every
    ''' figure of those apertures.
    ''' </summary>
    Private Sub GetPathGeoWireFrame(ui As DrawingGroup, ByRef lst As List(Of PathGeometry))
        If ui.Opacity = 0.99 Then
            For Each pe As PassElement In MyPassP.PassElements
                If pe.Apertures(0).GeoDrawVideo Is CType(ui.Children(ui.Children.Count - 1), DrawingGroup).Children(0) Then
                    Dim pg As New PathGeometry
                    pg.Figures.Clear()
                    For I As Integer = pe.Apertures.Count - 1 To 0 Step -1
                        Dim ap As Apertura = pe.Apertures(I)
                        For Each pf As PathFigure In CType(ap.GeoDrawVideo.Geometry, PathGeometry).Figures
                            pg.Figures.Add(pf.Clone)
                        Next
                    Next
                    lst.Add(pg)
                End If
            Next
        Else
            For Each ui2 As Object In ui.Children
                If TypeOf ui2 Is DrawingGroup Then
                    GetPathGeoWireFrame(ui2, lst)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the wireframe after the selection changes. SelectedPassElements is rebuilt from the
    ''' selected images, isSelected is then set on every PassElement, and all images are redrawn.
    ''' Selection style is used for all of them when at least one element is selected, and plain
    ''' style when none is.
    ''' </summary>
    Private Sub RedrawAfterSelectionWireFrame()
        Try

            SelectedPassElements.Clear()
            For Each im As Controls.Image In selectedElements
                ' Each selected Image must carry a DrawingImage as its Source;
                ' RiempiSelectedPassElemets fills SelectedPassElements from its drawing.
                RiempiSelectedPassElemets(CType(im.Source, DrawingImage).Drawing)
            Next

            ' The flags are set on the whole list before any redraw runs, so an element that
            ' dropped out of the selection is reset too.
            For Each pe As PassElement In MyPassP.PassElements
                If SelectedPassElements.Contains(pe) Then
                    pe.isSelected = True
                Else
                    pe.isSelected = False
                End If
            Next

            If SelectedPassElements.Count > 0 Then

                For Each ui As UIElement In CanvasPP.Children
                    If TypeOf ui Is Controls.Image Then
                        Dim myGroup As Object = DrGr(ui)
                        SetWireFrameGeometry(myGroup, True)
                    End If
                Next
            Else
                For Each ui As UIElement In CanvasPP.Children
                    If TypeOf ui Is Controls.Image Then
                        Dim myGroup As Object = DrGr(ui)
                        SetWireFrameGeometry(myGroup, False)
                    End If
                Next
            End If
            ' Lets the dispatcher handle pending work so the redrawn canvas shows before the
            ' caller continues.
            DoEvents(Me.Dispatcher)
        Catch ex As Exception
            ' Any failure during the rebuild is shown in a critical message box and not passed on,
            ' so the caller can't tell that the redraw stopped partway.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Returns each distinct Layer number used by any aperture, in first-seen order. Apertures on
    ''' layers 2, 1, 2 give {2, 1}; a passepartout without elements gives an empty list.
    ''' </summary>
    Private Function LayerPresentiPass(p As Passepartout) As List(Of Integer)
        Dim aperture As Integer
        Dim lst As New List(Of Integer)
        For Each pe As PassElement In p.PassElements
            For Each ap As Apertura In pe.Apertures
                aperture = ap.Layer
                If Not (lst.Contains(aperture)) Then
                    lst.Add(aperture)
                End If
            Next
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Enables the slider and its 0 and 100 buttons for each of layers 1 to 9 found in the
    ''' passepartout. For an absent layer the slider is first reset to its Minimum, which raises
    ''' ValueChanged if the value changes and so updates that layer's TraspL field and redraws.
    ''' Layer numbers outside 1 to 9 get no control.
    ''' </summary>
    Private Sub AttivazioneSliderTrasparenza()
        Dim lst As List(Of Integer) = LayerPresentiPass(MyPassP)
        If lst.Contains(1) Then
            sldTL1.IsEnabled = True
            cmd0L1.IsEnabled = True
            cmd100L1.IsEnabled = True
        Else
            sldTL1.Value = sldTL1.Minimum
            sldTL1.IsEnabled = False
            cmd0L1.IsEnabled = False
            cmd100L1.IsEnabled = False
        End If

        If lst.Contains(2) Then
            sldTL2.IsEnabled = True
            cmd0L2.IsEnabled = True
            cmd100L2.IsEnabled = True
        Else
            sldTL2.Value = sldTL2.Minimum
            sldTL2.IsEnabled = False
            cmd0L2.IsEnabled = False
            cmd100L2.IsEnabled = False
        End If

        If lst.Contains(3) Then
            sldTL3.IsEnabled = True
            cmd0L3.IsEnabled = True
            cmd100L3.IsEnabled = True
        Else
            sldTL3.Value = sldTL3.Minimum
            sldTL3.IsEnabled = False
            cmd0L3.IsEnabled = False
            cmd100L3.IsEnabled = False
        End If

        If lst.Contains(4) Then
            sldTL4.IsEnabled = True
            cmd0L4.IsEnabled = True
            cmd100L4.IsEnabled = True
        Else
            sldTL4.Value = sldTL4.Minimum
            sldTL4.IsEnabled = False
            cmd0L4.IsEnabled = False
            cmd100L4.IsEnabled = False
        End If

        If lst.Contains(5) Then
            sldTL5.IsEnabled = True
            cmd0L5.IsEnabled = True
            cmd100L5.IsEnabled = True
        Else
            sldTL5.Value = sldTL5.Minimum
            sldTL5.IsEnabled = False
            cmd0L5.IsEnabled = False
            cmd100L5.IsEnabled = False
        End If

        If lst.Contains(6) Then
            sldTL6.IsEnabled = True
            cmd0L6.IsEnabled = True
            cmd100L6.IsEnabled = True
        Else
            sldTL6.Value = sldTL6.Minimum
            sldTL6.IsEnabled = False
            cmd0L6.IsEnabled = False
            cmd100L6.IsEnabled = False
        End If

        If lst.Contains(7) Then
            sldTL7.IsEnabled = True
            cmd0L7.IsEnabled = True
            cmd100L7.IsEnabled = True
        Else
            sldTL7.Value = sldTL7.Minimum
            sldTL7.IsEnabled = False
            cmd0L7.IsEnabled = False
            cmd100L7.IsEnabled = False
        End If

        If lst.Contains(8) Then
            sldTL8.IsEnabled = True
            cmd0L8.IsEnabled = True
            cmd100L8.IsEnabled = True
        Else
            sldTL8.Value = sldTL8.Minimum
            sldTL8.IsEnabled = False
            cmd0L8.IsEnabled = False
            cmd100L8.IsEnabled = False
        End If

        If lst.Contains(9) Then
            sldTL9.IsEnabled = True
            cmd0L9.IsEnabled = True
            cmd100L9.IsEnabled = True
        Else
            sldTL9.Value = sldTL9.Minimum
            sldTL9.IsEnabled = False
            cmd0L9.IsEnabled = False
            cmd100L9.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Stores the inverted slider value as a fraction: 0 gives 1.0, 25 gives 0.75, 100 gives 0.0.
    ''' The whole canvas is then redrawn; in wireframe any selection is dropped, with an interface
    ''' refresh.
    ''' </summary>
    Private Sub sldTL1_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldTL1.ValueChanged

        TraspL1 = (100 - sldTL1.Value) / 100
        RedrawAllforWireFrame()
        If WireFrame Then
            If selectedElements.Count > 0 Then
                DeselectAll()
                AggiornaInterfaccia()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as layer 1 for layer 2: TraspL2 = (100 - value) / 100, then redraw, and in wireframe
    ''' clear the selection.
    ''' </summary>
    Private Sub sldTL2_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldTL2.ValueChanged
        TraspL2 = (100 - sldTL2.Value) / 100
        RedrawAllforWireFrame()
        If WireFrame Then
            If selectedElements.Count > 0 Then
                DeselectAll()
                AggiornaInterfaccia()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Layer 3 version of the slider handler.
    ''' </summary>
    Private Sub sldTL3_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldTL3.ValueChanged
        TraspL3 = (100 - sldTL3.Value) / 100
        RedrawAllforWireFrame()
        If WireFrame Then
            If selectedElements.Count > 0 Then
                DeselectAll()
                AggiornaInterfaccia()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Layer 4 version of the slider handler.
    ''' </summary>
    Private Sub sldTL4_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldTL4.ValueChanged
        TraspL4 = (100 - sldTL4.Value) / 100
        RedrawAllforWireFrame()
        If WireFrame Then
            If selectedElements.Count > 0 Then
                DeselectAll()
                AggiornaInterfaccia()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Layer 5 version of the slider handler.
    ''' </summary>
    Private Sub sldTL5_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldTL5.ValueChanged
        TraspL5 = (100 - sldTL5.Value) / 100
        RedrawAllforWireFrame()
        If WireFrame Then
            If selectedElements.Count > 0 Then
                DeselectAll()
                AggiornaInterfaccia()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Layer 6 version of the slider handler.
    ''' </summary>
    Private Sub sldTL6_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldTL6.ValueChanged
        TraspL6 = (100 - sldTL6.Value) / 100
        RedrawAllforWireFrame()
        If WireFrame Then
            If selectedElements.Count > 0 Then
                DeselectAll()
                AggiornaInterfaccia()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Layer 7 version of the slider handler.
    ''' </summary>
    Private Sub sldTL7_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldTL7.ValueChanged
        TraspL7 = (100 - sldTL7.Value) / 100
        RedrawAllforWireFrame()
        If WireFrame Then
            If selectedElements.Count > 0 Then
                DeselectAll()
                AggiornaInterfaccia()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Layer 8 version of the slider handler.
    ''' </summary>
    Private Sub sldTL8_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldTL8.ValueChanged
        TraspL8 = (100 - sldTL8.Value) / 100
        RedrawAllforWireFrame()
        If WireFrame Then
            If selectedElements.Count > 0 Then
                DeselectAll()
                AggiornaInterfaccia()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Layer 9 version of the slider handler.
    ''' </summary>
    Private Sub sldTL9_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldTL9.ValueChanged
        TraspL9 = (100 - sldTL9.Value) / 100
        RedrawAllforWireFrame()
        If WireFrame Then
            If selectedElements.Count > 0 Then
                DeselectAll()
                AggiornaInterfaccia()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The 100 and 0 buttons only move the slider to an end of its range; the redraw happens in
    ''' ValueChanged, which does not fire if the slider is already there.
    ''' </summary>
    Private Sub cmd100L2_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd100L2.Click
        sldTL2.Value = sldTL2.Maximum
    End Sub

    Private Sub cmd0L2_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd0L2.Click
        sldTL2.Value = sldTL2.Minimum
    End Sub

    Private Sub cmd100L3_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd100L3.Click
        sldTL3.Value = sldTL3.Maximum
    End Sub

    Private Sub cmd0L3_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd0L3.Click
        sldTL3.Value = sldTL3.Minimum
    End Sub

    Private Sub cmd100L4_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd100L4.Click
        sldTL4.Value = sldTL4.Maximum
    End Sub

    Private Sub cmd0L4_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd0L4.Click
        sldTL4.Value = sldTL4.Minimum
    End Sub

    Private Sub cmd100L5_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd100L5.Click
        sldTL5.Value = sldTL5.Maximum
    End Sub

    Private Sub cmd0L5_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd0L5.Click
        sldTL5.Value = sldTL5.Minimum
    End Sub

    Private Sub cmd100L6_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd100L6.Click
        sldTL6.Value = sldTL6.Maximum
    End Sub

    Private Sub cmd0L6_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd0L6.Click
        sldTL6.Value = sldTL6.Minimum
    End Sub

    Private Sub cmd100L7_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd100L7.Click
        sldTL7.Value = sldTL7.Maximum
    End Sub

    Private Sub cmd0L7_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd0L7.Click
        sldTL7.Value = sldTL7.Minimum
    End Sub

    Private Sub cmd100L8_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd100L8.Click
        sldTL8.Value = sldTL8.Maximum
    End Sub

    Private Sub cmd0L8_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd0L8.Click
        sldTL8.Value = sldTL8.Minimum
    End Sub

    Private Sub cmd100L9_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd100L9.Click
        sldTL9.Value = sldTL9.Maximum
    End Sub

    Private Sub cmd0L9_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd0L9.Click
        sldTL9.Value = sldTL9.Minimum
    End Sub

    Private Sub cmd100L1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd100L1.Click
        sldTL1.Value = sldTL1.Maximum
    End Sub

    Private Sub cmd0L1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmd0L1.Click
        sldTL1.Value = sldTL1.Minimum
    End Sub

    ''' <summary>
    ''' Tab 0 of the second strip acts as a back switch: choosing it hides this strip and shows the
    ''' first one at its first tab. SelectionChanged also bubbles up from selectors inside the tabs,
    ''' so the handler checks the tab index rather than the event arguments.
    ''' </summary>
    Private Sub TabStrumenti2_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabStrumenti2.SelectionChanged
        If TabStrumenti2.SelectedIndex = 0 Then
            TabStrumenti2.Visibility = Windows.Visibility.Hidden
            TabStrumenti.Visibility = Windows.Visibility.Visible
            TabStrumenti.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' The last tab of the first strip switches to the second strip and opens its tab 1, skipping
    ''' tab 0, which is the way back.
    ''' </summary>
    Private Sub TabStrumenti_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabStrumenti.SelectionChanged
        If TabStrumenti.SelectedIndex = TabStrumenti.Items.Count - 1 Then
            TabStrumenti2.Visibility = Windows.Visibility.Visible
            TabStrumenti.Visibility = Windows.Visibility.Hidden
            TabStrumenti2.SelectedIndex = 1
        End If
    End Sub

    ''' <summary>
    ''' Toolbar buttons reuse the menu handlers and pass Nothing as the event arguments.
    ''' </summary>
    Private Sub cmdRuler_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdRuler.Click
        mnuItemRuler_Click(Me, Nothing)
    End Sub

    Private Sub cmdCutIndex_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCutIndex.Click
        mnuSetCutIndex_Click(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Shared by imgH1 to imgH10. Substring(4) takes the number after the four-character prefix, so
    ''' imgH10 gives "10". Template F000 uses fixed corner images. C000, P014 and P015 take the code
    ''' from the corner box chosen by UpdActiveCorner. Any other template uses its own code:
    ''' template p020 on imgH3 gives PathSettings\Lang\&lt;language&gt;\img\P020_3.png.
    ''' </summary>
    Private Sub imgH9_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles imgH9.MouseLeftButtonDown, imgH8.MouseLeftButtonDown, imgH7.MouseLeftButtonDown, imgH6.MouseLeftButtonDown, imgH5.MouseLeftButtonDown, imgH4.MouseLeftButtonDown, imgH3.MouseLeftButtonDown, imgH2.MouseLeftButtonDown, imgH10.MouseLeftButtonDown, imgH1.MouseLeftButtonDown
        Dim pf As String
        If txtTemplate.Text.ToUpper = "F000" Then
            If sender.name.ToString.Substring(4) = "1" Then
                pf = "/immagini/Corner_W-01.png"
            Else
                pf = "/immagini/Corner_H-01.png"
            End If
        ElseIf txtTemplate.Text.ToUpper = "C000" Or txtTemplate.Text.ToUpper = "P014" Or txtTemplate.Text.ToUpper = "P015" Then
            ' UpdActiveCorner.Text is compared against integers 1 to 4, so the text is converted
            ' to a number at run time.
            Select Case UpdActiveCorner.Text
                Case 1
                    pf = PathSettings & "\Lang\" & VSettings.Language & "\img\" & txtC1.Text.ToUpper & "_" & sender.name.ToString.Substring(4) & ".png"
                Case 2
                    pf = PathSettings & "\Lang\" & VSettings.Language & "\img\" & txtC2.Text.ToUpper & "_" & sender.name.ToString.Substring(4) & ".png"
                Case 3
                    pf = PathSettings & "\Lang\" & VSettings.Language & "\img\" & txtC3.Text.ToUpper & "_" & sender.name.ToString.Substring(4) & ".png"
                Case 4
                    pf = PathSettings & "\Lang\" & VSettings.Language & "\img\" & txtC4.Text.ToUpper & "_" & sender.name.ToString.Substring(4) & ".png"
            End Select
        Else
            pf = PathSettings & "\Lang\" & VSettings.Language & "\img\" & txtTemplate.Text.ToUpper & "_" & sender.name.ToString.Substring(4) & ".png"
        End If
        ' The picture is shown in a modeless window, so several can be open at once.
        Dim frm As New frmInfoParametri
        frm.path = pf
        frm.Show()
    End Sub

    ''' <summary>
    ''' Marking the key as handled in the preview phase stops it before the TextBox sees it, so zero
    ''' can't be typed from either the top row or the keypad in txtL1 to txtL9. The check is by key,
    ''' so the shifted top-row 0 key is blocked as well.
    ''' </summary>
    Private Sub txtL1_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtL1.PreviewKeyDown, txtL9.PreviewKeyDown, txtL8.PreviewKeyDown, txtL7.PreviewKeyDown, txtL6.PreviewKeyDown, txtL5.PreviewKeyDown, txtL4.PreviewKeyDown, txtL3.PreviewKeyDown, txtL2.PreviewKeyDown
        If e.Key = Key.D0 Or e.Key = Key.NumPad0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the floats dialog modally on the current passepartout. After it closes, the button
    ''' gets a glow if any floats exist and loses it if none do.
    ''' </summary>
    Private Sub cmdFloat_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdFloat.Click
        Dim frm As New frmFloatMats
        frm.ActPassp = MyPassP
        frm.ShowDialog()
        If MyPassP.Floats.Count > 0 Then
            Dim mye As New OuterGlowBitmapEffect
            Dim cc As New ColorConverter
            ' ColorConverter parses the ARGB hex text into a Color for the glow.
            mye.GlowColor = cc.ConvertFrom("#FFB0C81D")
            mye.Opacity = 0.8
            mye.GlowSize = 7
            cmdFloat.BitmapEffect = mye
        Else
            cmdFloat.BitmapEffect = Nothing
        End If
    End Sub

    ''' <summary>
    ''' An empty passepartout only shows an error. Otherwise the design is saved to PrintPass.vds in
    ''' the settings folder, the main window is collapsed while frmRealView.apri runs with the
    ''' current window state, and the window is shown again as soon as apri returns.
    ''' </summary>
    Private Sub cmdRealView_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdRealView.Click
        If MyPassP.PassElements.Count = 0 Then
            MsgBox(MLingua(145, "empty pass"), MsgBoxStyle.Critical)
        Else

            SalvaPerPrint(PathSettings & "\PrintPass.vds")
            Me.Visibility = Windows.Visibility.Collapsed
            Dim frm As New frmRealView
            frm.apri(MyPassP, Me.WindowState)

            Me.Visibility = Windows.Visibility.Visible
        End If
    End Sub

End Class
