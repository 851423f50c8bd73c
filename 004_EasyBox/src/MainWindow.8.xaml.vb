' Handles mouse selection of shapes on the drawing canvas, select-all and stacking order, full
' redraws of the canvas from MyPassP.PassElements, sending the job to an external executable,
' side-panel toggles, the recent-files list and F1 help. Selection is held twice: selectedElements
' lists the canvas Images, and SelectedPassElements lists the model objects behind them. That
' model list is copied into each PassElement's isSelected flag before the images are repainted.
' Each canvas Image wraps a DrawingGroup, and every repaint swaps in a new first child of that
' group's last child group.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports System.Windows.Media.ImageSourceConverter
Imports <xmlns:ns="http://www.w3.org/2000/svg">
Imports System.IO
Imports System.Printing
Imports VStudioClass


Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Rebuilds both selection lists from the clicked element, then repaints every image to match
    ''' and moves the four rulers to the bounds of selectedElement. Any cast or index failure is
    ''' swallowed by the outer Try, so the click then changes nothing further.
    ''' </summary>
    Private Sub CanvasPP_MouseRightButtondown(sender As Object, e As MouseButtonEventArgs) Handles ScrollView.MouseRightButtonDown
        ' With two or more elements selected, a right-click does not change the selection, so it
        ' keeps a multi-selection intact; only the context menu step runs. The left click
        ' (CanvasPP_MouseLeftButtonDown) always goes on, so Control+click adds or removes.
        If selectedElements.Count < 2 Or e.ChangedButton = MouseButton.Left Then
            GestitoMouseDownd = True
            Try

                ' While the canvas has mouse capture, the selection is left alone and only the
                ' repaint steps below run.
                If Not CanvasPP.IsMouseCaptured Then
                    If TypeOf e.Source Is Canvas Then
                        ScrollView.StopScroll = False
                        selectedElements.Clear()
                        selected = False
                    Else


                        ' A false result from the hit test on the drawing means the click fell on
                        ' an empty part of the image's bounds, so it is treated like a click on
                        ' bare canvas and clears the selection. A right-click returns here; a left
                        ' click (with or without Control) clears it all and goes on to the redraw.
                        ' The cast chain expects an Image whose source is a DrawingImage built on a
                        ' DrawingGroup; any other source throws into the outer Try and ends the
                        ' handler with nothing changed.
                        If Not TrasformGeo.EnumDrawingGroup(DirectCast(DirectCast(DirectCast(e.Source, Image).Source, DrawingImage).Drawing, DrawingGroup), e.GetPosition(CanvasPP)) Then
                            ScrollView.StopScroll = False
                            selectedElements.Clear()
                            selected = False
                            If e.ChangedButton = MouseButton.Right Then Return
                            DeselectAll()
                        Else
                            ' A click on an unselected image makes it the selection.
                            ' Keyboard.Modifiers must equal exactly Control to keep the earlier
                            ' items, so Control+Shift still clears them.
                            If Not (selectedElements.Contains(DirectCast(e.Source, UIElement))) Then
                                ScrollView.StopScroll = True
                                If Not Keyboard.Modifiers = ModifierKeys.Control Then selectedElements.Clear()
                                selectedElement = DirectCast(e.Source, UIElement)


                                selectedElements.Add(selectedElement)
                                e.Handled = True
                                selected = True
                            Else
                                ' Clicking an already selected image removes it only when others
                                ' stay selected, so a single selection is never emptied this way.
                                If selectedElements.Count > 1 Then
                                    selectedElements.Remove(DirectCast(e.Source, UIElement))
                                End If

                            End If
                        End If
                    End If
                End If
                ' SelectedPassElements is rebuilt from scratch from the selected images'
                ' DrawingGroups, so it always follows selectedElements after a click.
                SelectedPassElements.Clear()

                Try

                    ' The loop variable is typed Image, so any other element in selectedElements
                    ' throws into the inner Catch and skips the whole repaint.
                    For Each cosoSelezionato As Image In selectedElements

                        RiempiSelectedPassElemets(CType(CType(cosoSelezionato.Source, DrawingImage).Drawing, DrawingGroup))

                    Next
                    ' With any model object selected, the flags are set and redraw is used; with
                    ' none, every matching image is repainted through redrawWithColor instead.
                    If SelectedPassElements.Count > 0 Then
                        For Each pe As PassElement In MyPassP.PassElements
                            If SelectedPassElements.Contains(pe) Then
                                pe.isSelected = True
                            Else
                                pe.isSelected = False
                            End If
                        Next

                        'resetta tutte le immagini  CUT o TEXTO o foratura singola
                        For Each bello As UIElement In Me.CanvasPP.Children
                            If TypeOf bello Is Image Then
                                'se l(immagine é selezionata
                                For Each pe As PassElement In MyPassP.PassElements
                                    ' Only the first PassElement found inside an image's
                                    ' DrawingGroup is repainted for it (Exit For).
                                    If UiElementContainsPassElement(pe, FunzioniGrafiche.DrGr(bello)) Then
                                        pe.redraw(Me.CanvasPP, MyPassP.Width, MyPassP.Height)
                                        ' This assumes the image's last child is a DrawingGroup
                                        ' with at least one child and that pe has an aperture. The
                                        ' new drawing of aperture 0 replaces child 0 in place.
                                        CType(FunzioniGrafiche.DrGr(bello).Children(FunzioniGrafiche.DrGr(bello).Children.Count - 1), DrawingGroup).Children(0) = pe.Apertures(0).GeoDrawVideo
                                        Exit For

                                    End If
                                Next
                                'l(immagine é selezionata colorare di Blu o bianchi secondo il cutType
                            End If
                        Next

                    Else
                        ' The same per-image match and child swap as above, but through
                        ' redrawWithColor.
                        For Each bello As UIElement In Me.CanvasPP.Children
                            If TypeOf bello Is Image Then
                                For Each pe As PassElement In MyPassP.PassElements
                                    'l(immagine na o selezionata colorare in Bianco..
                                    If UiElementContainsPassElement(pe, FunzioniGrafiche.DrGr(bello)) Then
                                        pe.redrawWithColor(Me.CanvasPP, MyPassP.Width, MyPassP.Height)
                                        CType(FunzioniGrafiche.DrGr(bello).Children(FunzioniGrafiche.DrGr(bello).Children.Count - 1), DrawingGroup).Children(0) = pe.Apertures(0).GeoDrawVideo
                                        Exit For
                                    End If
                                Next

                            End If
                        Next
                    End If

                Catch ex As Exception

                End Try

                AggiornaInterfaccia()

                ' Pending dispatcher work runs before the rulers are read, so the repaint above is
                ' processed first.
                DoEvents(Me.Dispatcher)
                Try
                    ' selectedElement is not cleared when the selection is, so the rulers mark the
                    ' most recently clicked image. If it is Nothing or not an Image, the cast
                    ' throws and the rulers keep their old marks.
                    TopRuler.MarkPosition(CType(CType(Me.selectedElement, Image).Source, DrawingImage).Drawing.Bounds.TopLeft.X)
                    BottomRuler.MarkPosition(CType(CType(Me.selectedElement, Image).Source, DrawingImage).Drawing.Bounds.BottomRight.X)
                    leftRuler.MarkPosition(CType(CType(Me.selectedElement, Image).Source, DrawingImage).Drawing.Bounds.TopLeft.Y)
                    RightRuler.MarkPosition(CType(CType(Me.selectedElement, Image).Source, DrawingImage).Drawing.Bounds.BottomRight.Y)

                Catch ex As Exception
                End Try

            Catch ex As Exception

            End Try
        End If
        costruisciMenuContestuale()
    End Sub

    Private Sub costruisciMenuContestuale()

    End Sub


    ''' <summary>
    ''' Adds every canvas Image not yet selected, then copies SelectedPassElements into the
    ''' isSelected flags. Each image is repainted with the same first-match swap as the click
    ''' handler, and the status bar and interface are refreshed last.
    ''' </summary>
    Private Sub selectAll()
        For Each objToSelect In Me.CanvasPP.Children
            If TypeOf objToSelect Is Image Then
                If Not selectedElements.Contains(objToSelect) Then

                    ' Elements already in selectedElements are skipped, so calling this twice does
                    ' not add duplicates.
                    SelectUIElement(DirectCast(objToSelect, UIElement), False, False)
                End If
            End If
        Next

        For Each pe As PassElement In MyPassP.PassElements
            If SelectedPassElements.Contains(pe) Then
                pe.isSelected = True
            Else
                pe.isSelected = False
            End If
        Next
        'resetta tutte le immagini  CUT o TEXTO o foratura singola
        For Each bello As UIElement In Me.CanvasPP.Children
            If TypeOf bello Is Image Then
                'se l(immagine é selezionata
                For Each pe As PassElement In MyPassP.PassElements
                    ' Exit For limits each image to the first PassElement found in its
                    ' DrawingGroup.
                    If UiElementContainsPassElement(pe, FunzioniGrafiche.DrGr(bello)) Then
                        pe.redraw(Me.CanvasPP, MyPassP.Width, MyPassP.Height)
                        CType(FunzioniGrafiche.DrGr(bello).Children(FunzioniGrafiche.DrGr(bello).Children.Count - 1), DrawingGroup).Children(0) = pe.Apertures(0).GeoDrawVideo
                        Exit For
                    End If
                Next
                'l(immagine é selezionata colorare di Blu o bianchi secondo il cutType
            End If
        Next
        AggiornaStatusBar()

        AggiornaInterfaccia()

    End Sub

    ''' <summary>
    ''' Restacks the canvas images by bounds area, giving the largest ZIndex 1 and each smaller one
    ''' the next value.
    ''' </summary>
    Private Sub SetZindex()
        Dim listaElementi As New List(Of Image)
        listaElementi.Clear()
        For Each cosoDaOrdinare As Object In CanvasPP.Children
            If TypeOf cosoDaOrdinare Is Image Then
                listaElementi.Add(DirectCast(cosoDaOrdinare, Image))
            End If
        Next

        listaElementi.Sort(AddressOf Bulbeggi)
        listaElementi.Reverse()
        ' Example: areas 100, 50 and 10 sort to 10, 50, 100, reverse to 100, 50, 10, and get
        ' ZIndex 1, 2 and 3, so the area-10 shape is on top.
        Dim i As Integer = 1
        For Each islola As Image In listaElementi
            Panel.SetZIndex(islola, i)
            i += 1


        Next

    End Sub
    ''' <summary>
    ''' Orders images by the area of their drawing's bounds (as OpenSave and frmPrintXml do), so after
    ''' the reverse the smallest shapes are drawn on top.
    ''' </summary>
    Private Function Bulbeggi(ByVal x As Image, ByVal y As Image) As Integer
        Return (FunzioniGrafiche.DrGr(x).Bounds.Width * FunzioniGrafiche.DrGr(x).Bounds.Height).CompareTo(FunzioniGrafiche.DrGr(y).Bounds.Width * FunzioniGrafiche.DrGr(y).Bounds.Height)
    End Function
    ''' <summary>
    ''' The shape count comes from the model list, but the selected count comes from
    ''' selectedElements, the canvas images.
    ''' </summary>
    Private Sub AggiornaStatusBar()
        dopShape.Content = MLingua(8, "Shapes : ") & " " & MyPassP.PassElements.Count
        dopSelShape.Content = MLingua(9, "Selected shapes : ") & " " & selectedElements.Count

    End Sub

    ''' <summary>
    ''' Hands the current job to an external executable through a file in PathSettings. The steps
    ''' run in order: licence check, unknown-cut check, optional path joining, save, then bring up
    ''' the program.
    ''' </summary>
    Private Sub cmdCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdCut.Click
        Dongle = New Vkey
        ' The button is still enabled at this point, so an early exit here leaves the interface
        ' unchanged.
        If Dongle.NoKeyFound Then
            MsgBox(MLingua(13, "Licenza non valida per easy box"), MsgBoxStyle.Exclamation)
            Exit Sub
        Else
            If Dongle.Moduli.ElementAt(2) = "0" Then
                MsgBox(MLingua(13, "Licenza non valida per easy box"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End If

        Try
            ' Any aperture with CutType above 1000 stops the whole command before anything is
            ' saved. Errors in this scan are ignored and the command goes on.
            For Each pass As PassElement In MyPassP.PassElements
                For Each ape As Apertura In pass.Apertures
                    If ape.CutType > 1000 Then
                        MsgBox(MLingua(24, "Ci sono lavorazioni Unknown..."), MsgBoxStyle.Critical)
                        Exit Sub
                    End If
                Next
            Next
        Catch ex As Exception

        End Try


        MyPassP.isBox = True
        cmdCut.IsEnabled = False
        ' The button is disabled and the dispatcher pumped so the disabled state shows before the
        ' slower path joining and saving.
        DoEvents(Me.Dispatcher)
        If VSettings.UnioneTracciatiAuto Then
            UnioneTracciatiAutomatica()
        End If
        If VSettings.ChiusuraOggettiAuto Then
            JoinPath(True)
        End If

        Dim AppPath As String


        ' Under a debugger a fixed development path is used; otherwise the executable is expected
        ' beside the application.
        If Debugger.IsAttached Then
            AppPath = "C:\Progetti\Selnovel Deisgner Suite\CutInterface\bin\Debug\smartcut.exe"
        Else
            AppPath = My.Application.Info.DirectoryPath + "\smartcut.exe"
        End If


        ' With no model selection the whole job is saved; otherwise only the selected elements go
        ' to the same file name.
        If SelectedPassElements.Count = 0 Then
            Salva(PathSettings + "\AppPass.vds")

        Else
            SalvaSelected(PathSettings + "\AppPass.vds")
        End If
        Try
            Dim DeskProc As Process
            ' If several processes match the name, the last one found wins.
            For Each Proc As Process In Process.GetProcesses
                If Proc.ProcessName.ToString.ToUpper.Contains("SMARTCUT") Then
                    DeskProc = Proc
                End If
            Next
            ' When none matches, DeskProc is still Nothing, so reading Id throws. The Catch then
            ' starts the executable, which lets the saved file be read on launch.
            AppActivate(DeskProc.Id)
        Catch exc As Exception
            Process.Start(AppPath)
        End Try


        DoEvents(Me.Dispatcher)
        ' The UI thread is blocked for 2.5 seconds between two dispatcher pumps before the button
        ' is enabled again, which keeps repeated clicks from firing the command at once.
        System.Threading.Thread.Sleep(2500)
        DoEvents(Me.Dispatcher)
        cmdCut.IsEnabled = True
    End Sub


    ''' <summary>
    ''' True only when the outside is not dynamic, there are no elements yet and all four border
    ''' boxes are non-zero. The text is converted to a number for each comparison, and all
    ''' conditions are evaluated because And does not short-circuit.
    ''' </summary>
    Private Function MustFill() As Boolean
        If Not VSettings.DynamicOutside And _
        MyPassP.PassElements.Count = 0 And _
        updTopB.Text <> 0 And _
        updBottomB.Text <> 0 And _
        updLeftB.Text <> 0 And _
        updRightB.Text <> 0 Then

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes all images and draws each PassElement again with its current geometry, without
    ''' rebuilding it.
    ''' </summary>
    Private Sub RedrawPass()
        Dim listaElementi As New List(Of Image)
        For Each cosoDaOrdinare As UIElement In CanvasPP.Children
            If TypeOf cosoDaOrdinare Is Image Then
                listaElementi.Add(cosoDaOrdinare)
            End If
        Next

        ' The images are gathered into a separate list first, because removing from Children while
        ' enumerating it would throw.
        For Each Immagine As Image In listaElementi
            CanvasPP.Children.Remove(Immagine)
        Next
        For Each pw As PassElement In MyPassP.PassElements
            pw.Draw(Me.CanvasPP, MyPassP.Width, MyPassP.Height, True)
        Next
        AggiornaInterfaccia()
        AggiornaStatusBar()

    End Sub

    ''' <summary>
    ''' Like RedrawPass, but each PassElement is rebuilt from its template before drawing, with its
    ''' layers shifted so its highest layer equals the highest layer in the whole job.
    ''' </summary>
    Private Sub Redraw()
        UNDO = False
        Dim listaElementi As New List(Of Image)
        For Each cosoDaOrdinare As UIElement In CanvasPP.Children
            If TypeOf cosoDaOrdinare Is Image Then
                listaElementi.Add(cosoDaOrdinare)
            End If
        Next

        For Each Immagine As Image In listaElementi
            CanvasPP.Children.Remove(Immagine)
        Next
        'Recupero il layer massimo
        Dim maxLayer As Integer = 0
        For Each ConvertedPasselement As PassElement In VariabiliGlobali.MyPassP.PassElements
            For Each Apertura As Apertura In ConvertedPasselement.Apertures
                If Apertura.Layer > maxLayer Then
                    maxLayer = Apertura.Layer
                End If
            Next
        Next

        'Ricontrollo i layer su ogni PassElement
        For Each cnv As PassElement In MyPassP.PassElements
            ' Layers are shifted by the gap between the job's highest layer and this element's.
            ' Example: job max 5 and layers 1 and 3 give masslayer 3 and shift 2, so the layers
            ' become 3 and 5. The list is sorted before the shift.
            Dim layers As New List(Of Short)
            Dim masslayer As Integer = 0
            For Each ap As Apertura In cnv.Apertures
                If ap.Layer > masslayer Then
                    masslayer = ap.Layer
                End If
                layers.Add(CShort(ap.Layer))
            Next
            layers.Sort()
            For i As Integer = 0 To layers.Count - 1
                layers(i) = layers(i) + (maxLayer - masslayer)
            Next

            Dim test As Double = cnv.ObjTemplate.width
            Dim test2 As Double = cnv.ObjTemplate.height


            Dim TipoApp As New List(Of VStudioClass.EnumClass.TypeOfCut)
            Dim UtensileApp As New List(Of String)
            Dim DistanzeApp As New List(Of Double)

            For Each Apertura As Apertura In cnv.Apertures
                UtensileApp.Add(Apertura.UtensileCode)
                TipoApp.Add(Apertura.CutType)
            Next

            For Each dc As Double In cnv.ObjTemplate.distances
                DistanzeApp.Add(dc)
            Next

            ' Cut types and tool codes are passed in aperture order, while the layers are passed
            ' in sorted order.
            cnv.ReBuild(cnv.ObjTemplate, layers, TipoApp, UtensileApp)
            cnv.Draw(Me.CanvasPP, MyPassP.Width, MyPassP.Height, True)
        Next
        AggiornaInterfaccia()
    End Sub


    ''' <summary>
    ''' When the zoom slider reads 5, a forward wheel turn is marked handled and goes no further.
    ''' The tunnelling handler below does the same one step earlier.
    ''' </summary>
    Private Sub ScrollView_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles ScrollView.MouseWheel
        If Me.sldZoom.Value = 5 And e.Delta > 0 Then

            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Marking the preview event handled also stops the bubbling MouseWheel from reaching ordinary
    ''' handlers.
    ''' </summary>
    Private Sub ScrollView_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles ScrollView.PreviewMouseWheel
        If Me.sldZoom.Value = 5 And e.Delta > 0 Then

            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables the first two items together, going by the cuttable flag of the first
    ''' selected model object. It needs SelectedPassElements to be non-empty and the first two items
    ''' to be ComboBoxItems, or it throws.
    ''' </summary>
    Private Sub cboL1_DropDownOpened(sender As Object, e As System.EventArgs) Handles LayerComboBox.DropDownOpened
        'Controlla se il template é cuttable
        If SelectedPassElements(0).ObjTemplate.cuttable = False Then
            DirectCast(DirectCast(sender, ComboBox).Items(0), ComboBoxItem).IsEnabled = False
            DirectCast(DirectCast(sender, ComboBox).Items(1), ComboBoxItem).IsEnabled = False
        Else
            DirectCast(DirectCast(sender, ComboBox).Items(0), ComboBoxItem).IsEnabled = True
            DirectCast(DirectCast(sender, ComboBox).Items(1), ComboBoxItem).IsEnabled = True
        End If
    End Sub
    Private Sub addTo10Recent(pathPassP As String)
        Dim FileEB As String = VariabiliGlobali.PathSettings + "\RecentsEb.dat"
        ' An empty file is created first so ReadAllLines always has something to read.
        If Not File.Exists(FileEB) Then
            File.AppendAllText(FileEB, "")
        End If
        Dim recents(File.ReadAllLines(FileEB).Count) As String
        recents = File.ReadAllLines(FileEB)

        ' Nothing changes when the path is already first. Otherwise the file is rewritten with the
        ' new path, then at most nine earlier lines (indices 0..8). Example: 12 earlier lines give
        ' the new path plus 9, which is 10 in total. The same path further down the list is
        ' removed first.
        If recents.Count <= 0 OrElse pathPassP <> recents(0) Then
            File.Delete(FileEB)
            recents = recents.Where(Function(s) s <> pathPassP).ToArray()

            File.AppendAllText(FileEB, pathPassP)
            ' count is the last index written, so 8 writes nine earlier paths. An empty list gives
            ' -1, the loop does not run, and the file holds only the new path with no trailing
            ' line break.
            Dim count As Integer = 8
            If recents.Count < 9 Then
                count = recents.Count - 1
            End If
            For i As Integer = 0 To count
                File.AppendAllText(FileEB, vbCrLf + recents(i))

            Next

        End If

    End Sub

    Private Sub mnuItemMaximize_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemMaximize.Click
        Maximize()
    End Sub
    ''' <summary>
    ''' Toggles both side panels, going by column 0 alone. If the left panel is collapsed, both
    ''' panels open even when the right one was open already. Column 4 is never touched.
    ''' </summary>
    Private Sub Maximize()
        ' MinWidth 0 marks the collapsed state, because only the collapse branch sets it.
        If Me.GridPrincipale.ColumnDefinitions(0).MinWidth = 0 Then
            Me.GridPrincipale.ColumnDefinitions(0).MinWidth = 169.7
            Me.GridPrincipale.ColumnDefinitions(6).MinWidth = 330.03

            Me.GridPrincipale.ColumnDefinitions(0).Width = New GridLength(300.75)
            Me.GridPrincipale.ColumnDefinitions(1).Width = New GridLength(0.5)
            Me.GridPrincipale.ColumnDefinitions(2).Width = New GridLength(47.01)
            Me.GridPrincipale.ColumnDefinitions(3).Width = New GridLength(0.5)
            Me.GridPrincipale.ColumnDefinitions(5).Width = New GridLength(0.5)

            Me.GridPrincipale.ColumnDefinitions(6).Width = New GridLength(330.03)


            ' After the widths change, the size handler and CalcolaCanvasSize run so the canvas is
            ' fitted to the new space.
            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()
            Exit Sub
        End If
        ' MinWidth is cleared before the widths are set to zero, because a column cannot render
        ' narrower than its MinWidth.
        Me.GridPrincipale.ColumnDefinitions(0).MinWidth = 0
        Me.GridPrincipale.ColumnDefinitions(6).MinWidth = 0

        Me.GridPrincipale.ColumnDefinitions(0).Width = New GridLength(0)
        Me.GridPrincipale.ColumnDefinitions(1).Width = New GridLength(0)
        Me.GridPrincipale.ColumnDefinitions(2).Width = New GridLength(0)
        Me.GridPrincipale.ColumnDefinitions(3).Width = New GridLength(0)
        Me.GridPrincipale.ColumnDefinitions(5).Width = New GridLength(0)

        Me.GridPrincipale.ColumnDefinitions(6).Width = New GridLength(0)

        Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
        CalcolaCanvasSize()


    End Sub
    ''' <summary>
    ''' The same toggle for the right panel only (column 6), with its collapsed state also read from
    ''' MinWidth 0.
    ''' </summary>
    Private Sub MaximizeRight()
        If Me.GridPrincipale.ColumnDefinitions(6).MinWidth = 0 Then
            Me.GridPrincipale.ColumnDefinitions(6).MinWidth = 300.75

            Me.GridPrincipale.ColumnDefinitions(6).Width = New GridLength(330.03)

            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()

            Exit Sub
        End If
        Me.GridPrincipale.ColumnDefinitions(6).MinWidth = 0
        Me.GridPrincipale.ColumnDefinitions(6).Width = New GridLength(0)
        Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
        CalcolaCanvasSize()


    End Sub
    ''' <summary>
    ''' The same toggle for the left panel only (columns 0 to 3), keyed on column 0's MinWidth.
    ''' </summary>
    Private Sub MaximizeLeft()
        If Me.GridPrincipale.ColumnDefinitions(0).MinWidth = 0 Then
            Me.GridPrincipale.ColumnDefinitions(0).MinWidth = 169.7
            Me.GridPrincipale.ColumnDefinitions(0).Width = New GridLength(300.75)
            Me.GridPrincipale.ColumnDefinitions(1).Width = New GridLength(0.5)
            Me.GridPrincipale.ColumnDefinitions(2).Width = New GridLength(47.01)
            Me.GridPrincipale.ColumnDefinitions(3).Width = New GridLength(0.5)
            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()
            Exit Sub
        End If
        Me.GridPrincipale.ColumnDefinitions(0).MinWidth = 0
        Me.GridPrincipale.ColumnDefinitions(0).Width = New GridLength(0)
        Me.GridPrincipale.ColumnDefinitions(1).Width = New GridLength(0)
        Me.GridPrincipale.ColumnDefinitions(2).Width = New GridLength(0)
        Me.GridPrincipale.ColumnDefinitions(3).Width = New GridLength(0)
        Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
        CalcolaCanvasSize()


    End Sub


    ''' <summary>
    ''' The general topic opens only when the focused element's type name is not TEXTBOX or TABITEM.
    ''' The match is on the exact name, so a derived control with another name still opens it.
    ''' </summary>
    Private Sub help()
        If Keyboard.FocusedElement Is Nothing OrElse (Not Keyboard.FocusedElement.[GetType]().Name.ToString().ToUpper() = "TEXTBOX" AndAlso Not Keyboard.FocusedElement.[GetType]().Name.ToString().ToUpper() = "TABITEM") Then
            OpenHelp(1)
        End If
    End Sub

    ''' <summary>
    ''' F1 bubbles up to the window after the notes and properties handlers have run. help then does
    ''' nothing there, because the focus is a TextBox or TabItem.
    ''' </summary>
    Private Sub MainWin_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then help()
    End Sub

    ''' <summary>
    ''' The notes tab and its text box both open topic 4, and the properties tab opens topic 3.
    ''' </summary>
    Private Sub tabItemNotes_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles tabItemNotes.KeyDown
        If e.Key = Key.F1 Then
            OpenHelp(4)
        End If
    End Sub

    Private Sub txtNotes_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtNotes.KeyDown
        If e.Key = Key.F1 Then
            OpenHelp(4)
        End If
    End Sub

    Private Sub tabitemProp_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles tabitemProp.KeyDown
        If e.Key = Key.F1 Then
            OpenHelp(3)
        End If
    End Sub
End Class
