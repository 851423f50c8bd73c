' Handles the main window's menu command for the cube template and the commands for ordering cuts.
' The cube command takes dimensions from a dialog and builds a fresh layout on CanvasPP made of
' two PassElement entries. The cut-index commands let the user arrange canvas elements in
' lstCutIndex, and the list order becomes each PassElement's CutIndex. Each list entry is a string
' "# n : header", where n is the 1-based canvas position from NumeroApertura, and several handlers
' parse n back to find the canvas child. BloccaEventoSelChange is raised around programmatic list
' changes so lstCutIndex_SelectionChanged ignores them. mnuSetCutIndex_Click enters cut-index
' mode, and cmdOKCutIdx_Click or cmdCancelCutIdx_Click leave it.
Imports VStudioWDLL
Imports VStudioClass.EnumClass
Imports VStudioClass
Imports _0_WPFLibrary
Imports System.IO
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports pco
Imports System.Math
Imports VStudioClass.LavorazioneShared

Imports VStudioWDLL.LavorazioneShared

Imports System.Windows.Media.Animation
Imports System.Printing
Imports System.Drawing.Printing


Partial Public Class MainWindow
    Inherits Window


    'gestione dell'undo redo


#Region "MENU"

#Region "File"

#Region "Cubo"


    ''' <summary>
    ''' Replaces the current layout with an unfolded box template. Columns are WD.B wide: one column
    ''' holds the fold lines (tool ToolP), and the second element is the outer outline (tool ToolA),
    ''' built in one of three shapes depending on the cutting angle and cut type.
    ''' </summary>
    Private Sub mnuItemCube_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles mnuItemCube.Click
        Dim WD As New frmTemplateCubo

        WD.ShowDialog()

        ' The layout is built only when all three dimensions are positive; a dialog closed without
        ' values leaves the current work untouched.
        If WD.A > 0 And WD.B > 0 And WD.C > 0 Then


            Dim wLen As Double = WD.A 'lunghezza lato
            Dim wWite As Double = WD.B 'lunghezza laterale
            Dim wHah As Double = WD.C 'profondità
            Dim tA As String = WD.ToolA 'tool
            Dim tP As String = WD.ToolP 'tool

            Dim CutA As EnumClass.TypeOfCut = WD.LavA 'tipo di taglio
            Dim CutP As EnumClass.TypeOfCut = WD.LavP
            Dim Spes As Double = WD.Thick

            ' The undo history is discarded because the old layout is thrown away below; -1000 is
            ' the step value the undo code is reset to here.
            ListForUndoRedo.Clear()
            ActualUndoStep = -1000

            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()
            MyPassP.Path = ""
            dopNamePass.Content = ""

            VariabiliGlobali.listaPosTeoricheCrocini.Clear()
            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()


            ' The sheet is four column widths across and two A plus one C tall, plus 40 mm of
            ' margin. For example, A=50, B=30, C=20 in mm gives 160 x 160.
            MyPassP.Width = (4 * WD.B + ConvertUM("mm", 40))
            MyPassP.Height = (2 * WD.A + WD.C + ConvertUM("mm", 40))
            lblMatWValue.Content = MyPassP.Width
            lblMatHValue.Content = MyPassP.Height
            CalcolaCanvasSize()


            Dim PathFigure As New PathFigure
            Dim lineSegment As LineSegment
            Dim geometriaPath As PathGeometry

            Dim LstGeoPath As New List(Of PathGeometry)
            Dim v As _0_WPFLibrary.V000


            Dim lstSlot As New List(Of Short)
            Dim lstTypeCut As New List(Of EnumClass.TypeOfCut)
            Dim lsttl As New List(Of String)
            Dim NuovoElemento As PassElement

            Dim MaxLayer As Integer = GetMaxLayer()


            ' This 20 mm offset is half of the 40 mm margin added above, so the drawing is centred
            ' with 20 mm free on every side.
            Dim xof As Double = ConvertUM("mm", 20)
            PathFigure = New PathFigure
            PathFigure.IsClosed = False
            ' First figure: an open U from (B, A) down to (B, A+C), across to 2B and back up.
            ' These are the fold lines around the second column. The second figure is the L-shaped
            ' fold at x=3B.
            PathFigure.StartPoint = New Point(wWite + xof, wLen + xof)

            lineSegment = New LineSegment(New Point(wWite + xof, wLen + wHah + xof), True)
            PathFigure.Segments.Add(lineSegment)

            lineSegment = New LineSegment(New Point(2 * wWite + xof, wLen + wHah + xof), True)
            PathFigure.Segments.Add(lineSegment)

            lineSegment = New LineSegment(New Point(2 * wWite + xof, wLen + xof), True)
            PathFigure.Segments.Add(lineSegment)

            geometriaPath = New PathGeometry
            geometriaPath.Figures.Add(PathFigure)

            PathFigure = New PathFigure
            PathFigure.IsClosed = False
            PathFigure.StartPoint = New Point(3 * wWite + xof, wLen + wHah + xof)

            lineSegment = New LineSegment(New Point(3 * wWite + xof, wLen + xof), True)
            PathFigure.Segments.Add(lineSegment)

            lineSegment = New LineSegment(New Point(4 * wWite + xof, wLen + xof), True)
            PathFigure.Segments.Add(lineSegment)

            geometriaPath.Figures.Add(PathFigure)

            LstGeoPath.Add(geometriaPath)
            v = New V000(LstGeoPath)


            ' Both elements are placed on the layer GetMaxLayer returned; lstSlot is not cleared
            ' before the outline element is built, so it still holds this value there.
            lstSlot.Add(MaxLayer)
            lsttl.Add(tP)
            lstTypeCut.Add(CutP)

            ' Draw renders the element onto CanvasPP, scaled from the sheet size to the canvas,
            ' before the element is stored in the pass.
            NuovoElemento = New PassElement(v, lstSlot, lstTypeCut, lsttl, True, Nothing)
            NuovoElemento.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            MyPassP.PassElements.Add(NuovoElemento)


            ' SpH is the horizontal offset a bevelled cut needs through a sheet of thickness Spes,
            ' scaled by the tool's KResizingDiritto/10. For example, Spes=2, KResizingDiritto=10
            ' and a 45° angle give 2*1/tan(45°) = 2. At 90° the tangent is huge, so SpH is
            ' practically 0.
            Dim T As Tools = GetToolByCode(tA)

            Dim SpH As Double

            SpH = Spes * (T.KResizingDiritto / 10) / Tan(T.CuttingAngle * PI / 180)

            LstGeoPath.Clear()
            lsttl.Clear()
            lstTypeCut.Clear()

            ' For a straight 90° blade the outline is one open polyline: a cross of columns 0..4B,
            ' with column B..2B reaching down to 2A+C and column 3B..4B reaching up to 0. It
            ' starts at x=3B on the line y=A and runs along that line to x=0 first, so the top
            ' edge of the middle band is cut in the same pass.
            If T.CuttingAngle = 90 Then
                geometriaPath = New PathGeometry
                PathFigure = New PathFigure
                PathFigure.IsClosed = False
                PathFigure.StartPoint = New Point(3 * wWite + xof, wLen + xof - SpH)
                lineSegment = New LineSegment(New Point(0 + xof, wLen + xof), True)

                PathFigure.Segments.Add(lineSegment)

                lineSegment = New LineSegment(New Point(0 + xof, wLen + wHah + xof), True)
                PathFigure.Segments.Add(lineSegment)

                lineSegment = New LineSegment(New Point(wWite + xof, wLen + wHah + xof), True)
                PathFigure.Segments.Add(lineSegment)


                lineSegment = New LineSegment(New Point(wWite + xof, 2 * wLen + wHah + xof), True)
                PathFigure.Segments.Add(lineSegment)


                lineSegment = New LineSegment(New Point(2 * wWite + xof, 2 * wLen + wHah + xof), True)
                PathFigure.Segments.Add(lineSegment)

                lineSegment = New LineSegment(New Point(2 * wWite + xof, wLen + wHah + xof), True)
                PathFigure.Segments.Add(lineSegment)

                lineSegment = New LineSegment(New Point(4 * wWite + xof, wLen + wHah + xof), True)
                PathFigure.Segments.Add(lineSegment)

                lineSegment = New LineSegment(New Point(4 * wWite + xof, 0 + xof), True)
                PathFigure.Segments.Add(lineSegment)

                lineSegment = New LineSegment(New Point(3 * wWite + xof, 0 + xof), True)
                PathFigure.Segments.Add(lineSegment)

                lineSegment = New LineSegment(New Point(3 * wWite + xof, wLen + xof), True)
                PathFigure.Segments.Add(lineSegment)

                lineSegment = New LineSegment(New Point(0 + xof, wLen + xof), True)
                PathFigure.Segments.Add(lineSegment)


                geometriaPath.Figures.Add(PathFigure)

            Else

                ' For TP2PRIMO the outline is the same cross without that first stretch. The line
                ' along y=A from 3B to 0 is added as a separate second figure, so it is cut as its
                ' own stroke.
                If CutA = TypeOfCut.TP2PRIMO Then

                    geometriaPath = New PathGeometry
                    PathFigure = New PathFigure
                    PathFigure.IsClosed = False
                    PathFigure.StartPoint = New Point(0 + xof, wLen + xof)
                    lineSegment = New LineSegment(New Point(0 + xof, wLen + wHah + xof), True)

                    PathFigure.Segments.Add(lineSegment)

                    lineSegment = New LineSegment(New Point(wWite + xof, wLen + wHah + xof), True)
                    PathFigure.Segments.Add(lineSegment)

                    lineSegment = New LineSegment(New Point(wWite + xof, 2 * wLen + wHah + xof), True)
                    PathFigure.Segments.Add(lineSegment)

                    lineSegment = New LineSegment(New Point(2 * wWite + xof, 2 * wLen + wHah + xof), True)
                    PathFigure.Segments.Add(lineSegment)

                    lineSegment = New LineSegment(New Point(2 * wWite + xof, wLen + wHah + xof), True)
                    PathFigure.Segments.Add(lineSegment)

                    lineSegment = New LineSegment(New Point(4 * wWite + xof, wLen + wHah + xof), True)
                    PathFigure.Segments.Add(lineSegment)

                    lineSegment = New LineSegment(New Point(4 * wWite + xof, 0 + xof), True)
                    PathFigure.Segments.Add(lineSegment)

                    lineSegment = New LineSegment(New Point(3 * wWite + xof, 0 + xof), True)
                    PathFigure.Segments.Add(lineSegment)

                    lineSegment = New LineSegment(New Point(3 * wWite + xof, wLen + xof), True)
                    PathFigure.Segments.Add(lineSegment)


                    geometriaPath.Figures.Add(PathFigure)


                    PathFigure = New PathFigure
                    PathFigure.IsClosed = False
                    PathFigure.StartPoint = New Point(3 * wWite + xof, wLen + xof)
                    lineSegment = New LineSegment(New Point(0 + xof, wLen + xof), True)
                    PathFigure.Segments.Add(lineSegment)

                    geometriaPath.Figures.Add(PathFigure)

                Else
                    'lavorazione a scalino

                    geometriaPath = New PathGeometry
                    ' In the step cut, every vertex of the cross is moved inward by SpH on both
                    ' axes, shrinking the outline by the bevel offset. The path starts and ends at
                    ' (3B, A+SpH) to close the shape.
                    PathFigure = New PathFigure
                    PathFigure.IsClosed = False
                    PathFigure.StartPoint = New Point(3 * wWite + xof, wLen + xof + SpH)
                    lineSegment = New LineSegment(New Point(3 * wWite + xof + SpH, 0 + xof + SpH), True)
                    PathFigure.Segments.Add(lineSegment)


                    lineSegment = New LineSegment(New Point(4 * wWite + xof - SpH, 0 + xof + SpH), True)
                    PathFigure.Segments.Add(lineSegment)
                    lineSegment = New LineSegment(New Point(4 * wWite + xof - SpH, wLen + wHah + xof - SpH), True)
                    PathFigure.Segments.Add(lineSegment)

                    lineSegment = New LineSegment(New Point(2 * wWite + xof - SpH, wLen + wHah + xof - SpH), True)
                    PathFigure.Segments.Add(lineSegment)
                    lineSegment = New LineSegment(New Point(2 * wWite + xof - SpH, 2 * wLen + wHah + xof - SpH), True)
                    PathFigure.Segments.Add(lineSegment)


                    lineSegment = New LineSegment(New Point(wWite + xof + SpH, 2 * wLen + wHah + xof - SpH), True)
                    PathFigure.Segments.Add(lineSegment)

                    lineSegment = New LineSegment(New Point(wWite + xof + SpH, wLen + wHah + xof - SpH), True)
                    PathFigure.Segments.Add(lineSegment)


                    lineSegment = New LineSegment(New Point(0 + xof + SpH, wLen + wHah + xof - SpH), True)
                    PathFigure.Segments.Add(lineSegment)
                    lineSegment = New LineSegment(New Point(0 + xof + SpH, wLen + xof + SpH), True)
                    PathFigure.Segments.Add(lineSegment)

                    lineSegment = New LineSegment(New Point(3 * wWite + xof, wLen + xof + SpH), True)
                    PathFigure.Segments.Add(lineSegment)

                    geometriaPath.Figures.Add(PathFigure)
                End If

            End If

            LstGeoPath.Add(geometriaPath)
            v = New V000(LstGeoPath)


            ' Only the tool and cut type are changed for the outline element; the slot list still
            ' holds the layer added for the fold element.
            lsttl.Add(tA)
            lstTypeCut.Add(CutA)

            NuovoElemento = New PassElement(v, lstSlot, lstTypeCut, lsttl, True, Nothing)
            NuovoElemento.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            MyPassP.PassElements.Add(NuovoElemento)


            MyPassP.Info = "Jewellery Case Template"

            ' Clearing Dima and refreshing the interface makes the new template show up in labels
            ' and controls.
            Dima = False
            AggiornaInterfaccia()


        End If
    End Sub
#End Region


#End Region

#Region "Edit"

    'imposta spessore 
    Private Sub cmdSetMatThickness_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSetMatThickness.Click
        ' The dialog is not opened while a read is in progress. The dialog starts with the
        ' thickness currently shown, or 0 if the label does not hold a number.
        If Not VariabiliGlobali.letturaInCorso Then
            Dim sm As New frmSetMatThickness
            If IsNumeric(lblMatThickness.Content) Then
                sm.SpessoreCartone = lblMatThickness.Content
            Else
                sm.SpessoreCartone = 0
            End If
            ' The button is disabled because Show opens the dialog without blocking, which would
            ' otherwise let a second copy be opened.
            cmdSetMatThickness.IsEnabled = False
            sm.Show()
        End If
    End Sub


#End Region


#End Region


    ''' <summary>
    ''' Returns the 1-based position of the element (by default selectedElement) among
    ''' CanvasPP.Children, found by reference. If the element is not on the canvas, no Return runs
    ''' and the function gives the Integer default 0. This number is the n in the "# n : " list
    ''' prefix.
    ''' </summary>
    Private Function NumeroApertura(Optional ByVal uiel As UIElement = Nothing) As Integer
        If uiel Is Nothing Then
            uiel = selectedElement
        End If
        For i As Integer = 0 To CanvasPP.Children.Count - 1
            If CanvasPP.Children(i) Is uiel Then
                Return i + 1
            End If
        Next
    End Function


    'solleva il tab degli indici di taglio
    Private Sub AggiornaListaCutIndex()
        Dim trovato As Boolean
        ' Runs only with a selection and only while the cut-index tab is shown. The flag stops
        ' lstCutIndex_SelectionChanged from reselecting on the canvas when SelectedIndex is set
        ' here.
        If VariabiliGlobali.selectedElements.Count <> 0 Then
            BloccaEventoSelChange = True
            If TabItemCutIndex.Visibility = Visibility.Visible Then
                For index As Integer = 0 To lstCutIndex.Items.Count - 1
                    ' The trailing " : " in the prefix keeps entry "# 1" from matching "# 12".
                    If lstCutIndex.Items(index).ToString.StartsWith("# " & NumeroApertura() & " : ") Then
                        lstCutIndex.SelectedIndex = index
                        trovato = True
                        Exit For
                    End If
                Next
                If Not trovato Then 'aggiungi
                    Dim StringaIntestazione As String

                    ' Opacity 0.99 marks a drawing that holds a single PassElement. Its header is
                    ' the template code and template size; anything else is labelled as a group,
                    ' sized from the real-unit bounds of the multi-selection.
                    If DrGr(VariabiliGlobali.selectedElements(VariabiliGlobali.selectedElements.Count - 1)).Opacity = 0.99 Then 'vuol dire che è una PassElement
                        Dim p1 = SelectedPassElements(SelectedPassElements.Count - 1)

                        StringaIntestazione = p1.TemplateCode.ToUpper & " - " & Format(p1.ObjTemplate.width, VSettings.FormatString) & "x" & Format(p1.ObjTemplate.height, VSettings.FormatString)

                    Else
                        StringaIntestazione = "Group - " & Format(Format(MultiSelectBoundReal(False).Width, VSettings.FormatString) & "x" & Format(MultiSelectBoundReal(False).Height, VSettings.FormatString), "")
                    End If

                    lstCutIndex.Items.Add("# " & NumeroApertura() & " : " & StringaIntestazione)


                End If
                BloccaEventoSelChange = False
            End If

        End If
    End Sub


    'Aggiunge all'ultimo selezionato chiamando la funzione precedente: AggiornaListaCutIndex
    Private Sub cmdMagnet_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdMagnet.Click
        ' Adds the last selected canvas element to the cut list, or highlights its entry if it is
        ' already there.
        BloccaEventoSelChange = True
        AggiornaListaCutIndex()
        BloccaEventoSelChange = False

    End Sub


    'pulisci
    Private Sub cmdDelCutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDelCutIdx.Click
        BloccaEventoSelChange = True
        lstCutIndex.Items.Clear()
        BloccaEventoSelChange = False
    End Sub


    'elimina selezionato
    Private Sub cmdDel1CutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDel1CutIdx.Click
        BloccaEventoSelChange = True
        ' Any exception from the removal is swallowed, so the list is left as it was.
        Try
            lstCutIndex.Items.Remove(lstCutIndex.SelectedItem)
        Catch ex As Exception

        End Try
        BloccaEventoSelChange = False
    End Sub


    'sposta su

    Private Sub cmdSu_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSu.Click
        BloccaEventoSelChange = True
        Dim appoggio As String
        ' SelectedIndex > 0 also rules out -1 (no selection), so there is always an item above to
        ' swap with.
        If lstCutIndex.SelectedIndex > 0 Then
            Dim SelectedIndx As Integer = lstCutIndex.SelectedIndex
            ' The selection is cleared and pending dispatcher work is flushed before the two
            ' strings are swapped, so the list is not holding the selected item while it is
            ' replaced. The moved entry is then reselected at its new index.
            lstCutIndex.UnselectAll()
            DoEvents(Dispatcher)

            appoggio = lstCutIndex.Items(SelectedIndx)
            lstCutIndex.Items(SelectedIndx) = lstCutIndex.Items(SelectedIndx - 1)
            lstCutIndex.Items(SelectedIndx - 1) = appoggio

            lstCutIndex.SelectedIndex = SelectedIndx - 1

        End If
        BloccaEventoSelChange = False
    End Sub


    'sposta giù
    Private Sub cmdGiu_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdGiu.Click
        BloccaEventoSelChange = True
        Dim appoggio As String
        ' Allows the move only for a real selection (not -1) that is not already the last item.
        If lstCutIndex.SelectedIndex < lstCutIndex.Items.Count - 1 And lstCutIndex.SelectedIndex >= 0 Then
            Dim SelectedIndx As Integer = lstCutIndex.SelectedIndex
            lstCutIndex.UnselectAll()
            DoEvents(Dispatcher)

            appoggio = lstCutIndex.Items(SelectedIndx)
            lstCutIndex.Items(SelectedIndx) = lstCutIndex.Items(SelectedIndx + 1)
            lstCutIndex.Items(SelectedIndx + 1) = appoggio

            lstCutIndex.SelectedIndex = SelectedIndx + 1

        End If
        BloccaEventoSelChange = False
    End Sub


    'cambio elemento selezionato cutIndex
    Private Sub lstCutIndex_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstCutIndex.SelectionChanged

        ' non cancellare il controllo!
        If BloccaEventoSelChange Then
            ' Programmatic list changes raise this flag, so only selections made by the user reach
            ' the code below.
            Exit Sub
        End If

        ' The number between "#" and ":" is parsed and made 0-based. For "# 3 : X", IndexOf(":")
        ' is 4, Substring(1, 3) is " 3 ", and " 3 " - 1 evaluates to 2, which is then indexed into
        ' CanvasPP.Children.
        Dim quale As Integer
        ' quale aggiungere allo stack undo-redo e passare alla funzione deselect.,...selected..
        quale = CInt(lstCutIndex.SelectedItem.ToString.Substring(1, lstCutIndex.SelectedItem.ToString.IndexOf(":") - 1) - 1)

        ' The canvas child for the clicked entry becomes the selection.
        SelectUIElement(CanvasPP.Children(quale), True, True)

        ' Each image's PassElements are redrawn, and the first drawing inside the image's last
        ' DrawingGroup is replaced with the element's regenerated GeoDrawVideo, so the canvas
        ' shows the updated drawings.
        For Each ui As UIElement In CanvasPP.Children
            If TypeOf ui Is Image Then
                For Each pele As PassElement In MyPassP.PassElements
                    If UiElementContainsPassElement(pele, DrGr(ui)) Then
                        pele.redraw(CanvasPP, MyPassP.Width, MyPassP.Height, False)

                        CType(DrGr(ui).Children.Item(DrGr(ui).Children.Count - 1), DrawingGroup).Children.Item(0) = pele.Apertures(0).GeoDrawVideo
                    End If
                Next
            End If
        Next
        AggiornaInterfaccia()
    End Sub


    'conferma lista cutIndex
    Private Sub cmdOKCutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOKCutIdx.Click
        ' Every CutIndex is reset to 0 except those equal to -100, which keep that value.
        ' PassElements left out of the list therefore end up with 0.
        For Each p As PassElement In MyPassP.PassElements
            If p.CutIndex <> -100 Then
                p.CutIndex = 0
            End If
        Next
        For k As Integer = 0 To lstCutIndex.Items.Count - 1
            Dim quale As Integer
            ' List position k becomes CutIndex k+1 for every PassElement drawn in the canvas child
            ' named by the entry, so all members of a group share one index. For example, the
            ' third entry gives CutIndex 3.
            quale = CInt(lstCutIndex.Items(k).ToString.Substring(1, lstCutIndex.Items(k).ToString.IndexOf(":") - 1) - 1)
            For Each p As PassElement In MyPassP.PassElements
                If UiElementContainsPassElement(p, DrGr(CanvasPP.Children(quale))) Then
                    p.CutIndex = k + 1
                End If
            Next
        Next

        ' Leaves cut-index mode by re-enabling the tools, script tabs and menus and returning to
        ' the selection tab.
        DockPanelTool.IsEnabled = True
        tabControlCutScript.IsEnabled = True
        mnuFile.IsEnabled = True
        mnuEdit.IsEnabled = True

        TabItemSelection.Visibility = Windows.Visibility.Visible
        TabItemStruct.Visibility = Windows.Visibility.Visible
        TabItemCutIndex.Visibility = Windows.Visibility.Collapsed
        TabItemBevelCut.Visibility = Windows.Visibility.Collapsed
        TabSelection.SelectedItem = TabItemSelection
    End Sub


    'visu lista cutIndex
    Private Sub mnuSetCutIndex_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSetCutIndex.Click
        ' Each image's matching PassElement is redrawn with its colouring, and the result is
        ' placed in the image's last DrawingGroup. Only the first matching element per image is
        ' used (Exit For).
        DeselectAll()

        For Each ui As UIElement In CanvasPP.Children
            If TypeOf ui Is Image Then
                For Each pele As PassElement In MyPassP.PassElements
                    If UiElementContainsPassElement(pele, DrGr(ui)) Then
                        pele.redrawWithColor(CanvasPP, MyPassP.Width, MyPassP.Height)
                        CType(DrGr(ui).Children.Item(DrGr(ui).Children.Count - 1), DrawingGroup).Children.Item(0) = pele.Apertures(0).GeoDrawVideo
                        Exit For
                    End If
                Next
            End If
        Next

        AggiornaInterfaccia()

        ' While the cut-index tab is shown, the tool panel, script tabs and the File and Edit
        ' menus stay disabled. OK or Cancel re-enables them.
        DockPanelTool.IsEnabled = False
        tabControlCutScript.IsEnabled = False

        mnuFile.IsEnabled = False
        mnuEdit.IsEnabled = False

        TabItemSelection.Visibility = Windows.Visibility.Collapsed
        TabItemStruct.Visibility = Windows.Visibility.Collapsed
        TabItemCutIndex.Visibility = Windows.Visibility.Visible
        TabItemBevelCut.Visibility = Windows.Visibility.Collapsed

        TabSelection.SelectedItem = TabItemCutIndex

        DoEvents(Dispatcher)
        ' The cut-index tab is given its translated text, with the dispatcher flushed before and
        ' after.
        Lingua.ImpostaLingua(TabSelection, Title)
        DoEvents(Dispatcher)

        ' The list is rebuilt in ascending CutIndex order from a sorted copy, so
        ' MyPassP.PassElements keeps its own order. Elements with CutIndex 0 or below are not
        ' listed. For example, indexes 3, 0, 1 give two entries: the index-1 element, then the
        ' index-3 element.
        Dim ListaManipolata As New List(Of PassElement)

        For Each p As PassElement In MyPassP.PassElements
            ListaManipolata.Add(p)
        Next

        ListaManipolata.Sort(Function(p1, p2) p1.CutIndex.CompareTo(p2.CutIndex))

        Dim ElemInList As Boolean

        BloccaEventoSelChange = True
        lstCutIndex.Items.Clear()

        For index As Integer = 0 To ListaManipolata.Count - 1
            Dim p As PassElement = ListaManipolata(index)
            If p.CutIndex > 0 Then
                For Each ui As UIElement In CanvasPP.Children
                    If TypeOf ui Is Image Then
                        If UiElementContainsPassElement(p, DrGr(ui)) Then
                            ElemInList = False
                            For j As Integer = 0 To lstCutIndex.Items.Count - 1
                                ' A canvas child holding several PassElements gets only one entry.
                                ' Because the copy is sorted, that entry sits at the position of
                                ' its lowest positive CutIndex.
                                If lstCutIndex.Items(j).ToString.StartsWith("# " & NumeroApertura(ui) & " : ") Then
                                    ElemInList = True
                                    Exit For
                                End If
                            Next
                            If Not ElemInList Then
                                Dim StringaIntestazione As String
                                ' For a group, the header size comes from the drawing's bounds
                                ' converted from canvas units to real sheet units.
                                If DrGr(ui).Opacity = 0.99 Then 'è una PassElement
                                    With p

                                        StringaIntestazione = .TemplateCode.ToUpper & " - " & Format(.ObjTemplate.width, VSettings.FormatString) & "x" & Format(.ObjTemplate.height, VSettings.FormatString)

                                    End With
                                Else
                                    Dim LstApAlpha As New List(Of UIElement)
                                    LstApAlpha.Add(ui)

                                    StringaIntestazione = "Group - " & Format(Format(XReal(DrGr(ui).Bounds.Width, CanvasPP, MyPassP.Width), VSettings.FormatString) & "x" & Format(YRealTop(DrGr(ui).Bounds.Height, CanvasPP, MyPassP.Height), VSettings.FormatString), "")
                                End If

                                lstCutIndex.Items.Add("# " & NumeroApertura(ui) & " : " & StringaIntestazione)

                            End If


                        End If


                    End If
                Next
            End If
        Next

        BloccaEventoSelChange = False

    End Sub


    'annulla lista cutIndex
    Private Sub cmdCancelCutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancelCutIdx.Click


        ' Leaves cut-index mode without writing back the list, so every CutIndex keeps the value
        ' it had before the mode was entered.
        DockPanelTool.IsEnabled = True
        tabControlCutScript.IsEnabled = True

        mnuFile.IsEnabled = True
        mnuEdit.IsEnabled = True

        TabItemSelection.Visibility = Windows.Visibility.Visible
        TabItemStruct.Visibility = Windows.Visibility.Visible
        TabItemCutIndex.Visibility = Windows.Visibility.Collapsed

        TabSelection.SelectedItem = TabItemSelection
    End Sub


    Public Sub AvviaWebcam()
        ' Starts the webcam through its button handler, with this window as sender and Nothing for
        ' the routed event arguments.
        cmdStartWebCam_Click(Me, Nothing)
    End Sub

End Class
