' Handles right-click selection on the drawing canvas, select-all, stacking order, the status bar,
' launching the cutting step, panel collapsing and F1 help for the main window. Selection lives in
' two collections: selectedElements holds canvas images and SelectedPassElements holds the pass
' elements derived from them. After the selection changes, each pass element's isSelected flag is
' refreshed, and the matching image is redrawn with its preview geometry swapped in. The cut
' command checks the key, rejects unknown cut types, saves the whole layout or only the selection,
' and writes hand-off files. It then either signals an automatic cycle through a pipe or activates
' or starts the cutting program.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.IO
Imports System.Windows.Threading
Imports VStudioWDLL
Imports System.Windows.Media.Animation
Imports ImageCut.WPFDemo
Imports Microsoft.VisualBasic.FileIO
Imports System.Printing
Imports System.Windows.Markup
Imports System.Windows.Xps.Serialization
Imports System.Windows.Xps
Imports System.Windows.Media.Effects
Imports SharpVectors.Converters
Imports VStudioClass
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Diagnostics

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Right-click selection that acts only while fewer than two images are selected. The
    ''' context-menu builder at the end runs in every case except the early exit when the click
    ''' misses the drawn geometry.
    ''' </summary>
    Private Sub CanvasPP_MouseRightButtondown(sender As Object, e As MouseButtonEventArgs) Handles ScrollView.MouseRightButtonDown
        If selectedElements.Count < 2 Then

            GestitoMouseDownd = True
            Try
                ' Skipped while the canvas holds mouse capture, but the pass-element refresh below
                ' still runs.
                If Not CanvasPP.IsMouseCaptured Then
                    ' Clicking bare canvas clears the selection and lets the scroll viewer scroll
                    ' again.
                    If TypeOf (e.Source) Is Canvas Then
                        ScrollView.StopScroll = False
                        selectedElements.Clear()
                        selected = False
                    Else
                        ' Assumes the source is an Image showing a DrawingImage whose drawing is a
                        ' DrawingGroup; any other source fails a cast, and the outer Catch jumps
                        ' straight to the context-menu call. EnumDrawingGroup tests the click
                        ' point, in canvas coordinates, against the drawing, so a click inside the
                        ' image box but off the geometry clears the selection.
                        If TrasformGeo.EnumDrawingGroup(CType(CType(CType(e.Source, Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing, DrawingGroup), e.GetPosition(CanvasPP)) = False Then
                            ScrollView.StopScroll = False
                            selectedElements.Clear()
                            selected = False
                            Exit Sub
                        End If


                        If Not selectedElements.Contains(CType(e.Source, UIElement)) Then
                            ScrollView.StopScroll = True
                            ' Parsed as (Modifiers = Control) = False, so the existing selection
                            ' is kept only when Control alone is held; Control plus Shift still
                            ' clears it.
                            If Keyboard.Modifiers = ModifierKeys.Control = False Then
                                selectedElements.Clear()
                            End If
                            ' selectedElement keeps the last image clicked; the rulers below are
                            ' positioned from it.
                            selectedElement = CType(e.Source, UIElement)
                            ' aggiungo l'elemento selezionato  a una collezione in ordine di selezione

                            selectedElements.Add(selectedElement)
                            ' Marked handled so the click does not bubble further.
                            e.Handled = True
                            selected = True
                        Else
                            If selectedElements.Count > 1 Then
                                selectedElements.Remove(CType(e.Source, UIElement))

                            End If

                        End If
                    End If
                End If

                ' SelectedPassElements is rebuilt from scratch from the images now selected, so it
                ' mirrors selectedElements from here on. Exceptions in this refresh are swallowed,
                ' and the rulers still update.
                SelectedPassElements.Clear()
                Try
                    For Each y As Controls.Image In selectedElements
                        RiempiSelectedPassElemets(CType(CType(y.Source, System.Windows.Media.DrawingImage).Drawing, DrawingGroup))
                    Next


                    ' With a selection, each pass element is flagged selected or not and redrawn
                    ' with redraw(..., False); with none, every element goes through
                    ' redrawWithColor instead.
                    If SelectedPassElements.Count > 0 Then
                        For Each c As PassElement In CType(MyPassP, Passepartout).PassElements


                            If SelectedPassElements.Contains(c) Then
                                c.isSelected = True
                            Else
                                c.isSelected = False
                            End If
                        Next

                        For Each h As UIElement In CanvasPP.Children
                            If TypeOf (h) Is Controls.Image Then
                                For Each c As PassElement In CType(MyPassP, Passepartout).PassElements
                                    ' Each image is paired with the first pass element its drawing
                                    ' group contains. That element's first aperture preview
                                    ' replaces child 0 of the image's last DrawingGroup child, so
                                    ' that layer must exist and be a DrawingGroup.
                                    If UiElementContainsPassElement(c, DrGr(h)) = True Then


                                        c.redraw(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height, False)
                                        CType(DrGr(h).Children(DrGr(h).Children.Count - 1), DrawingGroup).Children(0) = c.Apertures(0).GeoDrawVideo
                                        Exit For
                                    End If
                                Next

                            End If

                        Next
                    Else
                        ' Empty-selection path: the same image-to-element pairing, with the
                        ' coloured redraw.
                        For Each h As UIElement In CanvasPP.Children
                            If TypeOf (h) Is Controls.Image Then
                                For Each c As PassElement In CType(MyPassP, Passepartout).PassElements
                                    If UiElementContainsPassElement(c, DrGr(h)) = True Then


                                        c.redrawWithColor(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height)
                                        CType(DrGr(h).Children(DrGr(h).Children.Count - 1), DrawingGroup).Children(0) = c.Apertures(0).GeoDrawVideo
                                        Exit For
                                    End If
                                Next

                            End If

                        Next

                    End If


                Catch ex As Exception

                End Try
                ' Refreshes the interface and pumps the dispatcher so the redraw shows before the
                ' rulers move.
                AggiornaInterfaccia()
                DoEvents(Dispatcher)

                ' The four rulers mark the left, right, top and bottom edges of the last clicked
                ' image's drawing bounds. If selectedElement is Nothing, reading its Source throws
                ' and the outer Catch skips them.
                TopRuler.MarkPosition(CType(CType(selectedElement, Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing.Bounds.TopLeft.X)
                BottomRuler.MarkPosition(CType(CType(selectedElement, Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing.Bounds.BottomRight.X)
                leftRuler.MarkPosition(CType(CType(selectedElement, Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing.Bounds.TopLeft.Y)
                RightRuler.MarkPosition(CType(CType(selectedElement, Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing.Bounds.BottomRight.Y)

            Catch ex As Exception

            End Try
        End If
        costruisciMenuContestuale()
    End Sub

    Private Sub costruisciMenuContestuale()

    End Sub

    ''' <summary>
    ''' Adds every canvas image not yet selected through selectUIElement with both flags False. It
    ''' then runs the same flag-and-redraw pass as the right-click handler and refreshes the status
    ''' bar and interface.
    ''' </summary>
    Private Sub selectAll()
        For Each el As Object In Me.CanvasPP.Children
            If TypeOf (el) Is Controls.Image Then
                ' Contains is checked first so already-selected images are not added twice.
                If selectedElements.Contains(el) = False Then selectUIElement(CType(el, UIElement), False, False)
            End If
        Next

        ' Flags come from SelectedPassElements as it stands after the loop above.
        For Each c As PassElement In CType(MyPassP, Passepartout).PassElements


            If SelectedPassElements.Contains(c) Then
                c.isSelected = True
            Else
                c.isSelected = False
            End If
        Next

        For Each h As UIElement In CanvasPP.Children
            If TypeOf (h) Is Controls.Image Then
                For Each c As PassElement In CType(MyPassP, Passepartout).PassElements
                    If UiElementContainsPassElement(c, DrGr(h)) = True Then

                        c.redraw(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height, False)
                        CType(DrGr(h).Children(DrGr(h).Children.Count - 1), DrawingGroup).Children(0) = c.Apertures(0).GeoDrawVideo
                        Exit For
                    End If
                Next

            End If

        Next
        AggiornaStatusBar()
        AggiornaInterfaccia()
    End Sub
    ''' <summary>
    ''' Stacks canvas images by the right edge of their drawings. The image reaching farthest right
    ''' gets ZIndex 1, and each image ending further left sits above it. Example: right edges 10, 30
    ''' and 20 sort to 10, 20, 30, reverse to 30, 20, 10, and receive ZIndex 1, 2 and 3, so the
    ''' image ending at 10 is on top.
    ''' </summary>
    Private Sub SetZindex()
        Dim ls As List(Of Controls.Image) = New List(Of Controls.Image)
        ls.Clear()
        For Each el As Object In CanvasPP.Children
            If TypeOf (el) Is Controls.Image Then
                ls.Add(CType(el, Controls.Image))
            End If
        Next
        ls.Sort(Function(x As Controls.Image, y As Controls.Image)
                    Return DrGr(x).Bounds.Right.CompareTo(DrGr(y).Bounds.Right)
                End Function)
        ls.Reverse()
        Dim i As Integer = 1
        For Each ima As Controls.Image In ls
            Panel.SetZIndex(ima, i)
            i += 1
        Next


    End Sub
    ''' <summary>
    ''' Status bar text depends on how many pass elements are selected. None shows dashes, one shows
    ''' its template width and height, and more show the size of MultiSelectBound(False). Spacing is
    ''' filled only for exactly two.
    ''' </summary>
    Private Sub AggiornaStatusBar()
        Select Case SelectedPassElements.Count
            Case 0
                dopStretchDimension.Content = SharedLingua.MLingua(44, "Dimensions : ") + " - "
                dopSpacing.Content = SharedLingua.MLingua(45, "Spacing : ") + " - "

            Case 1
                dopStretchDimension.Content = SharedLingua.MLingua(44, "Dimensions : ") + Format(SelectedPassElements(0).ObjTemplate.width, VSettings.FormatString) + " x " + Format(SelectedPassElements(0).ObjTemplate.height, VSettings.FormatString)

                dopSpacing.Content = SharedLingua.MLingua(45, "Spacing : ") + " - "
            Case Is > 1
                dopStretchDimension.Content = SharedLingua.MLingua(44, "Dimensions : ") + Format(MultiSelectBound(False).Width, VSettings.FormatString) + " x " + Format(MultiSelectBound(False).Height, VSettings.FormatString)

                dopSpacing.Content = SharedLingua.MLingua(45, "Spacing : ") + " - "
                If SelectedPassElements.Count = 2 Then
                    ' Gap between the two selections' TopBoundsreal rectangles: the larger left
                    ' minus the smaller right horizontally, and the larger top minus the smaller
                    ' bottom vertically. Example: A spanning 0–10 and B spanning 15–25 give 15 −
                    ' 10 = 5; overlapping spans give a negative value, shown as "*".
                    Dim h As String = Format(Math.Max(SelectedPassElements(0).TopBoundsreal.Left, SelectedPassElements(1).TopBoundsreal.Left) - Math.Min(SelectedPassElements(0).TopBoundsreal.Right, SelectedPassElements(1).TopBoundsreal.Right), VSettings.FormatString)
                    Dim v As String = Format(Math.Max(SelectedPassElements(0).TopBoundsreal.Top, SelectedPassElements(1).TopBoundsreal.Top) - Math.Min(SelectedPassElements(0).TopBoundsreal.Bottom, SelectedPassElements(1).TopBoundsreal.Bottom), VSettings.FormatString)
                    If h < 0 Then h = "*"
                    If v < 0 Then v = "*"
                    dopSpacing.Content = SharedLingua.MLingua(45, "Spacing : ") & "    H = " & h & "  V = " & v
                End If


        End Select
        ' The shape count uses all pass elements, while the selected count uses selectedElements,
        ' the canvas images, not SelectedPassElements.
        dopShape.Content = SharedLingua.MLingua(8, "Shapes : ") & " " & MyPassP.PassElements.Count

        dopSelShape.Content = SharedLingua.MLingua(9, "Selected shapes : ") & " " & selectedElements.Count

    End Sub
    ''' <summary>
    ''' Cut command. It exits early on a missing key, an entry of "0" at index 3 of Dongle.Moduli,
    ''' or any aperture with CutType above 1000; the last case also ends a running automatic cycle.
    ''' </summary>
    Private Sub cmdCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdCut.Click
        FunzioniGeneriche.StopTempoPompaOFF()
        Dongle = New Vkey
        If Dongle.NoKeyFound = True Then
            MsgBox(SharedLingua.MLingua(13, "Licenza non valida per image cut"), MsgBoxStyle.Exclamation)
            Exit Sub
        Else
            If Dongle.Moduli.ElementAt(3) = "0" Then
                MsgBox(SharedLingua.MLingua(13, "Licenza non valida per image cut"), MsgBoxStyle.Exclamation)

                Exit Sub
            End If
        End If

        ' Errors while scanning apertures are swallowed, and the cut goes ahead.
        Try
            For Each pelem As PassElement In MyPassP.PassElements
                For Each ap As Apertura In pelem.Apertures

                    If ap.CutType > 1000 Then
                        MsgBox(SharedLingua.MLingua(47, "Ci sono lavorazioni Unknown..."), MsgBoxStyle.Critical)
                        If CicloAutoOn Then
                            Call TerminaCicloAuto("N")
                        End If

                        Exit Sub
                    End If
                Next

            Next

        Catch ex As Exception

        End Try

        ' The layout is flagged as box, and both cut buttons stay disabled until the end of the
        ' method, even though the dispatcher is pumped in between.
        Disconnessione(False, True)
        MyPassP.isBox = True

        cmdCut.IsEnabled = False
        cmdCutDir.IsEnabled = False
        DoEvents(Dispatcher)

        If VSettings.UnioneTracciatiAuto Then UnioneTracciatiAutomatica()
        If VSettings.ChiusuraOggettiAuto Then JoinPath(True)
        ' In Dima mode the piece count handed on is the second semicolon-separated field of
        ' LastDima.dat. It falls back to 1 when the file is missing or the field is not an
        ' integer.
        If Dima Then
            Dim n As Integer = 1
            Try
                n = CInt(IO.File.ReadAllText(PathSettings & "\LastDima.dat").Split(";")(1))
            Catch ex As Exception

            End Try
            IO.File.WriteAllText(PathSettings & "\DimaPieces.dat", n.ToString)
        End If
        Dim s As String

        ' Under a debugger a fixed development path is used; otherwise the executable beside this
        ' application.
        If Debugger.IsAttached Then
            s = "C:\Progetti\Selnovel Deisgner Suite\CutInterface\bin\Debug\smartcut.exe"
        Else
            s = My.Application.Info.DirectoryPath & "\smartcut.exe"
        End If


        ' With no pass-element selection the whole layout is saved; otherwise only the selected
        ' elements, to the same AppPass.vds file.
        If SelectedPassElements.Count = 0 Then
            Salva(PathSettings & "\AppPass.vds")

        Else
            SalvaSelected(PathSettings & "\AppPass.vds")

        End If

        IO.File.WriteAllText(PathSettings & "\deststation.dat", "L")
        ' Disconnessione gets True as its first argument only outside the automatic cycle.
        If CicloAutoOn = True Then
            Disconnessione(False, False)

        Else
            Disconnessione(True, False)

        End If

        ' In the automatic cycle the flag file gets "100" when a new cycle was just started and
        ' "1" otherwise. NuovoCicloAvviato is then reset, so only the first cut of a cycle writes
        ' "100", and the cutting program is told through the named pipe to activate.
        If CicloAutoOn Then
            If NuovoCicloAvviato Then
                IO.File.WriteAllText(PathSettings & "\CicloAuto.FLG", "100")
            Else
                IO.File.WriteAllText(PathSettings & "\CicloAuto.FLG", "1")
            End If

            ' Pumps the dispatcher until the flag file is visible before the pipe message is sent.
            Do Until IO.File.Exists(PathSettings & "\CicloAuto.FLG")
                DoEvents(Dispatcher)
            Loop
            NuovoCicloAvviato = False
            PipeMessageToServer("PipeServerSC", "ATTIVASMARTCUT")

        Else
            ' Outside the cycle, brings forward the last running process whose name contains
            ' SMARTCUT. If none matches, PrS stays Nothing, reading its Id throws, and the Catch
            ' starts the executable chosen above.
            Dim PrS As Process
            Try
                For Each pr As Process In Process.GetProcesses()
                    If pr.ProcessName.ToString.ToUpper.Contains("SMARTCUT") Then PrS = pr
                Next
                AppActivate(PrS.Id)
            Catch ex As Exception
                Process.Start(s)
            End Try

        End If
        ' After hand-off the selection is cleared and every image is redrawn with its colour, as
        ' in the empty-selection path of the right-click handler.
        DeselectAll()

        For Each h As UIElement In CanvasPP.Children
            If TypeOf (h) Is Controls.Image Then
                For Each c As PassElement In CType(MyPassP, Passepartout).PassElements
                    If UiElementContainsPassElement(c, DrGr(h)) = True Then


                        c.redrawWithColor(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height)
                        CType(DrGr(h).Children(DrGr(h).Children.Count - 1), DrawingGroup).Children(0) = c.Apertures(0).GeoDrawVideo
                        Exit For
                    End If
                Next

            End If

        Next
        AggiornaInterfaccia()
        DoEvents(Dispatcher)
        ' The buttons come back only after Delay(2.5), with the dispatcher pumped on both sides.
        Delay(2.5)
        DoEvents(Dispatcher)
        cmdCut.IsEnabled = True
        cmdCutDir.IsEnabled = True

    End Sub

    ''' <summary>
    ''' At slider value 5, forward wheel movement is marked handled; the preview handler below makes
    ''' the same test first, during tunnelling.
    ''' </summary>
    Private Sub ScrollView_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles ScrollView.MouseWheel
        If sldZoom.Value = 5 And e.Delta > 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Marking the tunnelling event handled here stops forward wheel movement before the scroll
    ''' viewer and its children act on it.
    ''' </summary>
    Private Sub ScrollView_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles ScrollView.PreviewMouseWheel
        If sldZoom.Value = 5 And e.Delta > 0 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables the first two dropdown items depending on whether the first selected
    ''' pass element's template is cuttable. At least one pass element must be selected when the
    ''' list opens.
    ''' </summary>
    Private Sub cboL1_DropDownOpened(sender As Object, e As EventArgs) Handles cboL1.DropDownOpened
        If SelectedPassElements(0).ObjTemplate.cuttable = False Then
            CType(CType(sender, System.Windows.Controls.ComboBox).Items(0), System.Windows.Controls.ComboBoxItem).IsEnabled = False
            CType(CType(sender, System.Windows.Controls.ComboBox).Items(1), System.Windows.Controls.ComboBoxItem).IsEnabled = False
        Else
            CType(CType(sender, System.Windows.Controls.ComboBox).Items(0), System.Windows.Controls.ComboBoxItem).IsEnabled = True
            CType(CType(sender, System.Windows.Controls.ComboBox).Items(1), System.Windows.Controls.ComboBoxItem).IsEnabled = True

        End If
    End Sub

    Private Sub mnuItemMaximize_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemMaximize.Click
        Maximize()

    End Sub
    ''' <summary>
    ''' Toggles both side panels together, using a MinWidth of 0 on column 0 as the collapsed
    ''' marker. Collapsed columns get their fixed widths and minimums back; otherwise columns 0–3, 5
    ''' and 6 are zeroed, and column 4 is never touched. Either way the size-changed handler and
    ''' CalcolaCanvasSize are rerun with the new widths.
    ''' </summary>
    Private Sub Maximize()
        If GridPrincipale.ColumnDefinitions(0).MinWidth = 0 Then
            GridPrincipale.ColumnDefinitions(0).MinWidth = 169.7
            GridPrincipale.ColumnDefinitions(6).MinWidth = 330.03
            GridPrincipale.ColumnDefinitions(0).Width = New System.Windows.GridLength(255.75)
            GridPrincipale.ColumnDefinitions(1).Width = New System.Windows.GridLength(0.5)
            GridPrincipale.ColumnDefinitions(2).Width = New System.Windows.GridLength(47.01)
            GridPrincipale.ColumnDefinitions(3).Width = New System.Windows.GridLength(0.5)
            GridPrincipale.ColumnDefinitions(5).Width = New System.Windows.GridLength(0.5)
            GridPrincipale.ColumnDefinitions(6).Width = New System.Windows.GridLength(375.03)
            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()

        Else
            GridPrincipale.ColumnDefinitions(0).MinWidth = 0
            GridPrincipale.ColumnDefinitions(6).MinWidth = 0
            GridPrincipale.ColumnDefinitions(0).Width = New System.Windows.GridLength(0)
            GridPrincipale.ColumnDefinitions(1).Width = New System.Windows.GridLength(0)
            GridPrincipale.ColumnDefinitions(2).Width = New System.Windows.GridLength(0)
            GridPrincipale.ColumnDefinitions(3).Width = New System.Windows.GridLength(0)
            GridPrincipale.ColumnDefinitions(5).Width = New System.Windows.GridLength(0)
            GridPrincipale.ColumnDefinitions(6).Width = New System.Windows.GridLength(0)
            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()
        End If

    End Sub
    ''' <summary>
    ''' The same toggle for the right panel alone, keyed on column 6's MinWidth; it restores a
    ''' smaller minimum than Maximize does.
    ''' </summary>
    Private Sub MaximizeRight()
        If GridPrincipale.ColumnDefinitions(6).MinWidth = 0 Then
            GridPrincipale.ColumnDefinitions(6).MinWidth = 300.75
            GridPrincipale.ColumnDefinitions(6).Width = New System.Windows.GridLength(375.03)
            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()
        Else
            GridPrincipale.ColumnDefinitions(6).MinWidth = 0
            GridPrincipale.ColumnDefinitions(6).Width = New System.Windows.GridLength(0)
            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()
        End If
    End Sub

    ''' <summary>
    ''' The same toggle for the left panel, columns 0–3, keyed on column 0's MinWidth, which
    ''' Maximize also reads, so the two share one collapsed state.
    ''' </summary>
    Private Sub MaximizeLeft()
        If GridPrincipale.ColumnDefinitions(0).MinWidth = 0 Then
            GridPrincipale.ColumnDefinitions(0).MinWidth = 169.7
            GridPrincipale.ColumnDefinitions(0).Width = New System.Windows.GridLength(255.75)
            GridPrincipale.ColumnDefinitions(1).Width = New System.Windows.GridLength(0.5)
            GridPrincipale.ColumnDefinitions(2).Width = New System.Windows.GridLength(47.01)
            GridPrincipale.ColumnDefinitions(3).Width = New System.Windows.GridLength(0.5)
            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()
        Else
            GridPrincipale.ColumnDefinitions(0).MinWidth = 0
            GridPrincipale.ColumnDefinitions(0).Width = New System.Windows.GridLength(0)
            GridPrincipale.ColumnDefinitions(1).Width = New System.Windows.GridLength(0)
            GridPrincipale.ColumnDefinitions(2).Width = New System.Windows.GridLength(0)
            GridPrincipale.ColumnDefinitions(3).Width = New System.Windows.GridLength(0)
            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()
        End If
    End Sub
    ''' <summary>
    ''' Calls OpenHelp(1) unless a TextBox or TabItem has keyboard focus, comparing the focused
    ''' type's short name case-insensitively. With no focused element it calls OpenHelp(1) as well.
    ''' </summary>
    Private Sub help()
        If Keyboard.FocusedElement IsNot Nothing Then
            If Keyboard.FocusedElement.GetType().Name.ToString.ToUpper <> "TEXTBOX" AndAlso Keyboard.FocusedElement.GetType().Name.ToString.ToUpper <> "TABITEM" Then
                OpenHelp(1)
            End If
        Else
            OpenHelp(1)

        End If
    End Sub

    ''' <summary>
    ''' F1 on the notes tab or its text box calls OpenHelp(2), and on the properties tab
    ''' OpenHelp(3). These are cases help() leaves alone because it skips TabItem and TextBox focus.
    ''' </summary>
    Private Sub tabItemNotes_KeyDown(sender As Object, e As KeyEventArgs) Handles tabItemNotes.KeyDown
        If e.Key = Key.F1 Then
            OpenHelp(2)
        End If

    End Sub

    Private Sub txtNotes_KeyDown(sender As Object, e As KeyEventArgs) Handles txtNotes.KeyDown
        If e.Key = Key.F1 Then
            OpenHelp(2)
        End If
    End Sub

    Private Sub tabitemProp_KeyDown(sender As Object, e As KeyEventArgs) Handles tabitemProp.KeyDown
        If e.Key = Key.F1 Then
            OpenHelp(3)
        End If
    End Sub

End Class
