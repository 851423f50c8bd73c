' Handles a group of MainWindow toolbar and menu commands: the horizontal fan operation, clip-art
' import, opening documents from a file dialog or the recent list, and menu items that forward to
' existing command handlers. The fan and clip-art commands call RimuoviFanAdorner and
' addStepToUndoRedoList first, then hold UNDO at False while they edit and set it back to True
' when done. The fan command lays out the selection in a row and draws a yellow guide path on
' CanvasPP. It attaches a FanAdorner whose events go to ResizeFan and ResizeFanCompleted, fills
' the ListaWPerFan, ListaHPerFan, ListaPosPerFan and ListaDeltaPerFan lists, and passes three
' real-unit points to HFan. Opening a document clears the undo history, the canvas and
' PassElements before carica loads the file.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Ridondanti"
#End Region


#Region "UNDO VARIABLES"

#End Region

#Region "FAN DECLARATION"
#End Region

    ''' <summary>
    ''' The fan runs only when every selected element has opacity 0.99 and more than two are
    ''' selected. Otherwise the only effect is the earlier RimuoviFanAdorner call.
    ''' </summary>
    Private Sub cmdHFanOp_Click(sender As Object, e As RoutedEventArgs) Handles cmdHFanOp.Click
        RimuoviFanAdorner()

        For Each uielem As UIElement In VariabiliGlobali.selectedElements
            If DrGr(uielem).Opacity <> 0.99 Then Exit Sub ' solo se gli elementi sono template
        Next

        If VariabiliGlobali.selectedElements.Count > 2 Then
            ' Rotated elements are straightened first, so every later loop sees a RotationAngle of
            ' 0.
            For Each pel As PassElement In SelectedPassElements
                If pel.RotationAngle <> 0 Then
                    pel.Rotate(-pel.RotationAngle)
                    pel.RotationAngle = 0
                End If
            Next

            ' Both lists are sorted by left edge, so index 0 is the leftmost element and the last
            ' index is the rightmost. The guide points and the per-element fan lists below rely on
            ' this order.
            VariabiliGlobali.selectedElements.Sort(Function(ByVal ui1 As UIElement, ByVal ui2 As UIElement) DrGr(ui1).Bounds.Left.CompareTo(DrGr(ui2).Bounds.Left))
            SelectedPassElements.Sort(Function(ByVal pe1 As PassElement, ByVal pe2 As PassElement) pe1.TopBounds.Left.CompareTo(pe2.TopBounds.Left))

            ' ForHFan stays True only if every element is unrotated TESTO text. The loop stops at
            ' the first other element, so UpdateTemplateGeometry runs only on text elements met
            ' before that one.
            Dim ForHFan As Boolean = True
            For Each pel As PassElement In SelectedPassElements
                If pel.TemplateCode.ToUpper <> "TESTO" Or pel.RotationAngle <> 0 Then
                    ForHFan = False : Exit For
                End If
                If pel.TemplateCode.ToUpper = "TESTO" Then pel.UpdateTemplateGeometry()
            Next


            ' The undo snapshot is taken before anything moves. UNDO stays False until after HFan
            ' and AutoSize have run.
            addStepToUndoRedoList(True)

            UNDO = False
            If Not ForHFan Then
                'INIZIO SEPARAZIONE
                SpaziaFigure(1, 0)
                Dim MyMultiBounds As Rect
                ' Every element is moved to SY, the multi-selection top, and keeps its own left X.
                ' That X is converted to real units by XReal after adding half the pen width.
                ' Format rounds to the settings' format string, and VB converts the text back to a
                ' number.
                Dim SY = MultiSelectBound(0).Top
                Dim NuovaLista As New List(Of UIElement)
                For Each uielem As UIElement In VariabiliGlobali.selectedElements
                    NuovaLista.Add(uielem)
                    MyMultiBounds = DrGr(uielem).Bounds
                    Dim Temp As Double = XReal(MyMultiBounds.Left + PEN_SIZE / 2, CanvasPP, VariabiliGlobali.MyPassP.Width)
                    Dim tempY = Format(SY, VariabiliGlobali.VSettings.FormatString)
                    PosizionaUiEl(uielem, New Point(Temp, tempY))
                Next

                ' The gap is the free width shared among the n-1 spaces. Example: bound width 100
                ' with element widths 20, 20 and 30 gives Ws 70 and delta (100-70)/2 = 15.
                MyMultiBounds = MultiSelectBound(0)
                Dim W = MyMultiBounds.Width
                Dim Ws As Double

                For Each uielem As UIElement In VariabiliGlobali.selectedElements
                    MyMultiBounds = DrGr(uielem).Bounds
                    Ws += Format(XReal(MyMultiBounds.Width - PEN_SIZE, CanvasPP, VariabiliGlobali.MyPassP.Width), VariabiliGlobali.VSettings.FormatString)
                Next
                Dim delta = Format((W - Ws) / (VariabiliGlobali.selectedElements.Count - 1), VariabiliGlobali.VSettings.FormatString)

                ' Sorting again is needed because the moves above can change the left-edge order.
                VariabiliGlobali.selectedElements.Sort(Function(ByVal ui1 As UIElement, ByVal ui2 As UIElement) DrGr(ui1).Bounds.Left.CompareTo(DrGr(ui2).Bounds.Left))

                ' Element 0 stays where it is. Each later element is placed delta to the right of
                ' the previous element's right edge, and its Y comes from its own bottom bound.
                For i As Integer = 1 To VariabiliGlobali.selectedElements.Count - 1
                    MyMultiBounds = DrGr(VariabiliGlobali.selectedElements(i - 1)).Bounds
                    Dim Temp As Double = Format(XReal(MyMultiBounds.Right - PEN_SIZE / 2, CanvasPP, VariabiliGlobali.MyPassP.Width) + delta, VariabiliGlobali.VSettings.FormatString)
                    Dim Tempy = Format(YReal(DrGr(VariabiliGlobali.selectedElements(i)).Bounds.Bottom - PEN_SIZE / 2, CanvasPP, VariabiliGlobali.MyPassP.Height), VariabiliGlobali.VSettings.FormatString)
                    PosizionaUiEl(VariabiliGlobali.selectedElements(i), New Point(Temp, Tempy))
                Next
            End If

            ' pDH1 is the centre of the leftmost element. pDH2 shares that Y and takes the X
            ' centre of the rightmost element. pDFan sits midway between them, 40 canvas units
            ' above for an upward fan or below for a downward one.
            Dim pDH1, pDH2, pDFan As Point
            If rbFanUp.IsChecked Then
                Dim xP1 As Double = (DrGr(VariabiliGlobali.selectedElements(0)).Bounds.Left + DrGr(VariabiliGlobali.selectedElements(0)).Bounds.Right) / 2
                Dim yP1 As Double = (DrGr(VariabiliGlobali.selectedElements(0)).Bounds.Bottom + DrGr(VariabiliGlobali.selectedElements(0)).Bounds.Top) / 2

                Dim xp2 As Double = (DrGr(VariabiliGlobali.selectedElements(VariabiliGlobali.selectedElements.Count - 1)).Bounds.Left + DrGr(VariabiliGlobali.selectedElements(VariabiliGlobali.selectedElements.Count - 1)).Bounds.Right) / 2
                pDH1 = New Point(xP1, yP1)
                pDH2 = New Point(xp2, pDH1.Y)
                pDFan = New Point((pDH1.X + pDH2.X) / 2, pDH1.Y - 40)

                Dim pC As New Point((pDH1.X + pDH2.X) / 2, pDH1.Y)
                Dim ImmagineTemp As New PathGeometry
                Dim Fig As PathFigure
                Fig = New PathFigure
                Dim DrawingPath As New DrawingGroup
                ' The guide uses local coordinates: a baseline at y 40 and a vertical line from
                ' the midpoint up to y 0. Setting the top to pDFan.Y puts the baseline on pDH1.Y.
                Fig.StartPoint = New Point(0, 40)
                Fig.Segments.Add(New LineSegment(New Point(pDH2.X - pDH1.X, 40), True))
                ImmagineTemp.Figures.Add(Fig)
                Fig = New PathFigure
                Fig.StartPoint = New Point(pDFan.X - pDH1.X, 40)
                Fig.Segments.Add(New LineSegment(New Point(pDFan.X - pDH1.X, 0), True))
                ImmagineTemp.Figures.Add(Fig)
                Dim spath1 As New Path
                spath1.Stroke = New SolidColorBrush(Colors.Yellow)
                spath1.Fill = New SolidColorBrush(Colors.Transparent)

                spath1.Data = ImmagineTemp
                CanvasPP.Children.Add(spath1)

                Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), pDH1.X)
                Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), pDFan.Y)
                ' Z-index 1000 keeps the guide drawn above the selected elements.
                Panel.SetZIndex(CanvasPP.Children(CanvasPP.Children.Count - 1), 1000)
            Else
                Dim xP1 As Double = (DrGr(VariabiliGlobali.selectedElements(0)).Bounds.Left + DrGr(VariabiliGlobali.selectedElements(0)).Bounds.Right) / 2
                Dim yP1 As Double = (DrGr(VariabiliGlobali.selectedElements(0)).Bounds.Bottom + DrGr(VariabiliGlobali.selectedElements(0)).Bounds.Top) / 2

                Dim xp2 As Double = (DrGr(VariabiliGlobali.selectedElements(VariabiliGlobali.selectedElements.Count - 1)).Bounds.Left + DrGr(VariabiliGlobali.selectedElements(VariabiliGlobali.selectedElements.Count - 1)).Bounds.Right) / 2
                pDH1 = New Point(xP1, yP1)
                pDH2 = New Point(xp2, pDH1.Y)
                pDFan = New Point((pDH1.X + pDH2.X) / 2, pDH1.Y + 40)

                Dim pC As New Point((pDH1.X + pDH2.X) / 2, pDH1.Y)
                Dim ImmagineTemp As New PathGeometry
                Dim Fig As PathFigure
                Fig = New PathFigure
                Dim DrawingPath As New DrawingGroup
                ' In the downward variant the baseline is at local y 0 and the vertical line runs
                ' down to 40, so the top is set to pDH1.Y itself.
                Fig.StartPoint = New Point(0, 0)
                Fig.Segments.Add(New LineSegment(New Point(pDH2.X - pDH1.X, 0), True))
                ImmagineTemp.Figures.Add(Fig)
                Fig = New PathFigure
                Fig.StartPoint = New Point(pDFan.X - pDH1.X, 0)
                Fig.Segments.Add(New LineSegment(New Point(pDFan.X - pDH1.X, 40), True))
                ImmagineTemp.Figures.Add(Fig)
                Dim spath1 As New Path
                spath1.Stroke = New SolidColorBrush(Colors.Yellow)
                spath1.Fill = New SolidColorBrush(Colors.Transparent)
                spath1.Data = ImmagineTemp
                CanvasPP.Children.Add(spath1)
                Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), pDH1.X)
                Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), pDH1.Y)
                Panel.SetZIndex(CanvasPP.Children(CanvasPP.Children.Count - 1), 1000)

            End If

            ' The adorner is attached to the guide path just added, which is the last child of
            ' CanvasPP. Dragging it is handled by ResizeFan and ResizeFanCompleted.
            alayer = System.Windows.Documents.AdornerLayer.GetAdornerLayer(CanvasPP.Children(CanvasPP.Children.Count - 1))
            Dim mySpecialAdorner As New adorners.FanAdorner(CanvasPP.Children(CanvasPP.Children.Count - 1), 3, rbFanDn.IsChecked)
            AddHandler mySpecialAdorner.Resize, AddressOf ResizeFan
            AddHandler mySpecialAdorner.ResizeCompleted, AddressOf ResizeFanCompleted
            alayer.Add(mySpecialAdorner)

            ' HFan works in real units, so the three canvas points are converted with XReal and
            ' YReal.
            Dim pDH1Abs As New Point(XReal(pDH1.X, CanvasPP, VariabiliGlobali.MyPassP.Width), YReal(pDH1.Y, CanvasPP, VariabiliGlobali.MyPassP.Height))
            Dim pDFanabs As New Point(XReal(pDFan.X, CanvasPP, VariabiliGlobali.MyPassP.Width), YReal(pDFan.Y, CanvasPP, VariabiliGlobali.MyPassP.Height))
            Dim pDH2abs As New Point(XReal(pDH2.X, CanvasPP, VariabiliGlobali.MyPassP.Width), YReal(pDH2.Y, CanvasPP, VariabiliGlobali.MyPassP.Height))
            Dim ymin As Double = Double.MaxValue
            Dim ymax As Double = -1000

            ' Rotations were zeroed above, so this test reduces to whether the template code is
            ' TESTO. ymin and ymax track the row's vertical extent from Position.Y and
            ' TopBoundsreal.Height.
            TuttoTesto = True
            For Each pel As PassElement In SelectedPassElements
                If pel.TemplateCode.ToUpper <> "TESTO" And pel.RotationAngle = 0 Then TuttoTesto = False : Exit For
                ymin = Math.Min(ymin, pel.Position.Y)
                ymax = Math.Max(ymax, pel.Position.Y + pel.TopBoundsreal.Height)
            Next

            ListaWPerFan.Clear()
            ListaHPerFan.Clear()
            For i As Integer = 0 To VariabiliGlobali.selectedElements.Count - 1
                ' Widths and heights are stored in real units with the pen width removed, one
                ' entry per element in left-to-right order.
                ListaWPerFan.Add(XReal(DrGr(VariabiliGlobali.selectedElements(i)).Bounds.Width - PEN_SIZE, CanvasPP, VariabiliGlobali.MyPassP.Width))
                ListaHPerFan.Add(YRealTop(DrGr(VariabiliGlobali.selectedElements(i)).Bounds.Height - PEN_SIZE, CanvasPP, VariabiliGlobali.MyPassP.Height))
            Next

            ListaPosPerFan.Clear()
            For i As Integer = 0 To VariabiliGlobali.selectedElements.Count - 1
                ' Each entry is the element's left edge as a fraction of the selection width.
                ' Example: left 30, bound left 10 and width 80 give (30-10)/80 = 0.25.
                ListaPosPerFan.Add((XReal(DrGr(VariabiliGlobali.selectedElements(i)).Bounds.Left, CanvasPP, VariabiliGlobali.MyPassP.Width) - MultiSelectBound(0).Left) / MultiSelectBound(0).Width)
            Next

            ListaDeltaPerFan.Clear()
            If TuttoTesto Then
                For i As Integer = 0 To VariabiliGlobali.selectedElements.Count - 1
                    ' Each entry is the vertical offset from the element's centre to the common
                    ' centre (ymax+ymin)/2. These offsets are built only for all-text selections;
                    ' otherwise the list stays empty.
                    ListaDeltaPerFan.Add(((ymax + ymin) / 2) - (YReal(DrGr(VariabiliGlobali.selectedElements(i)).Bounds.Top, CanvasPP, VariabiliGlobali.MyPassP.Height) + (YReal(DrGr(VariabiliGlobali.selectedElements(i)).Bounds.Bottom, CanvasPP, VariabiliGlobali.MyPassP.Height))) / 2)
                Next
            End If
            ' For a downward fan the delta, width and height lists are reversed so they start from
            ' the rightmost element. ListaPosPerFan keeps its left-to-right order.
            If rbFanDn.IsChecked Then
                ListaDeltaPerFan.Reverse()
                ListaWPerFan.Reverse()
                ListaHPerFan.Reverse()
            End If
            HFan(pDH1Abs, pDFanabs, pDH2abs)

            ' DoEvents lets the dispatcher process pending work before AutoSize(False) runs and
            ' the fan size label is shown.
            DoEvents(Dispatcher)
            AutoSize(False)
            lblFanSize.Visibility = Windows.Visibility.Visible

            UNDO = True


        End If
    End Sub
    ''' <summary>
    ''' The undo step is recorded before the dialog opens, so it is added even when no file is
    ''' chosen.
    ''' </summary>
    Private Sub cmdClipArt_Click(sender As Object, e As RoutedEventArgs) Handles cmdClipArt.Click
        RimuoviFanAdorner()
        addStepToUndoRedoList(True)

        UNDO = False

        Dim MyClipArt As New OpenPlt
        MyClipArt.ShowDialog()

        If MyClipArt.FileToLoad <> "" Then
            Cursor = Cursors.Wait
            ' DoEvents lets the wait cursor appear before the possibly long load starts.
            DoEvents(Dispatcher)
            ' The extension test is case-insensitive through ToUpper. Files that are neither PLT
            ' nor SVG are skipped, and the dialog's United flag is passed to either loader.
            If MyClipArt.FileToLoad.ToString.ToUpper.EndsWith(".PLT") Then
                CaricaClipArt(MyClipArt.FileToLoad, MyClipArt.United)
            ElseIf MyClipArt.FileToLoad.ToString.ToUpper.EndsWith(".SVG") Then
                OpenCliPartSVG(MyClipArt.FileToLoad, MyClipArt.United)
            End If
            Cursor = Cursors.Arrow
        End If

        UNDO = True

    End Sub
    ''' <summary>
    ''' Each menu item forwards to its command handler with Me and Nothing, so those handlers must
    ''' not depend on the event arguments.
    ''' </summary>
    Private Sub mnuCenter_Click(sender As Object, e As RoutedEventArgs) Handles mnuCenter.Click
        cmdCenter_Click(Me, Nothing)
    End Sub
    ''' <summary>
    ''' The horizontal-axis item calls cmdCenterV_Click and the vertical-axis item calls
    ''' cmdCenterO_Click. These pairings must be kept if either side is renamed.
    ''' </summary>
    Private Sub mnuCenterHorizAx_Click(sender As Object, e As RoutedEventArgs) Handles mnuCenterHorizAx.Click
        cmdCenterV_Click(Me, Nothing)
    End Sub
    Private Sub mnuCenterVertAx_Click(sender As Object, e As RoutedEventArgs) Handles mnuCenterVertAx.Click
        cmdCenterO_Click(Me, Nothing)
    End Sub
    Private Sub mnuCenterLTR_Click(sender As Object, e As RoutedEventArgs) Handles mnuCenterLTR.Click
        cmdCentertlr_Click(Me, Nothing)
    End Sub
    Private Sub mnuAlignTop_Click(sender As Object, e As RoutedEventArgs) Handles mnuAlignTop.Click
        cmdAlignTop_Click(Me, Nothing)
    End Sub
    Private Sub mnuAlignRight_Click(sender As Object, e As RoutedEventArgs) Handles mnuAlignRight.Click
        cmdAlignRight_Click(Me, Nothing)
    End Sub
    Private Sub mnuAlignBottom_Click(sender As Object, e As RoutedEventArgs) Handles mnuAlignBottom.Click
        cmdAlignBot_Click(Me, Nothing)
    End Sub
    Private Sub mnuAlignLeft_Click(sender As Object, e As RoutedEventArgs) Handles mnuAlignLeft.Click
        cmdAlignLeft_Click(Me, Nothing)
    End Sub
    Private Sub mnuAlignHoriz_Click(sender As Object, e As RoutedEventArgs) Handles mnuAlignHoriz.Click
        cmdAlignO_Click(Me, Nothing)
    End Sub
    Private Sub mnuAlignVert_Click(sender As Object, e As RoutedEventArgs) Handles mnuAlignVert.Click
        cmdAlignV_Click(Me, Nothing)
    End Sub
    Private Sub mnuSendTop_Click(sender As Object, e As RoutedEventArgs) Handles mnuSendTop.Click
        PortaSopra()
    End Sub
    Private Sub mnuSendBottom_Click(sender As Object, e As RoutedEventArgs) Handles mnuSendBottom.Click
        PortaSotto()
    End Sub
    Private Sub mnuWeld_Click(sender As Object, e As RoutedEventArgs) Handles mnuWeld.Click
        cmdUnion_Click(Me, Nothing)
    End Sub
    Private Sub mnuIntersect_Click(sender As Object, e As RoutedEventArgs) Handles mnuIntersect.Click
        cmdIntersect_Click(Me, Nothing)
    End Sub
    Private Sub mnuTrimTB_Click(sender As Object, e As RoutedEventArgs) Handles mnuTrimTB.Click
        cmdTrimTop_Click(Me, Nothing)
    End Sub
    Private Sub mnuTrimBT_Click(sender As Object, e As RoutedEventArgs) Handles mnuTrimBT.Click
        cmdTrimBottom_Click(Me, Nothing)
    End Sub
    Private Sub mnuOutline_Click(sender As Object, e As RoutedEventArgs) Handles mnuOutline.Click
        cmdOutline_Click(Me, Nothing)
    End Sub
    Private Sub mnuInsTemplate_Click(sender As Object, e As RoutedEventArgs) Handles mnuInsTemplate.Click
        cmdAllTemplate_Click(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Ungroup and group both call cmdGroup_Click, which must decide what to do from the selection.
    ''' Ungroup passes only a single element without the 0.99 opacity; group passes only selections
    ''' of two or more.
    ''' </summary>
    Private Sub mnuUnGroup_Click(sender As Object, e As RoutedEventArgs) Handles mnuUngroup.Click
        If VariabiliGlobali.selectedElements.Count = 1 AndAlso DrGr(VariabiliGlobali.selectedElements(0)).Opacity <> 0.99 Then
            cmdGroup_Click(Me, Nothing)
        End If
    End Sub
    Private Sub mnuGroup_Click(sender As Object, e As RoutedEventArgs) Handles mnuGroup.Click
        If VariabiliGlobali.selectedElements.Count > 1 Then
            cmdGroup_Click(Me, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' A file chosen from the recents dialog loads only if it is not Nothing, not empty and exists
    ''' on disk.
    ''' </summary>
    Private Sub mnuItemRecent_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemRecent.Click
        Dim verif As New frmRecents
        verif.ShowDialog()
        If IsNothing(verif.chosenFile) = False Then
            If verif.chosenFile <> "" Then
                If IO.File.Exists(verif.chosenFile) Then
                    ' The undo list is cleared and ActualUndoStep is set to -1000 before the
                    ' canvas and PassElements are emptied. This order keeps no undo state from the
                    ' previous document.
                    ListForUndoRedo.Clear()
                    ActualUndoStep = -1000
                    CanvasPP.Children.Clear()
                    VariabiliGlobali.MyPassP.PassElements.Clear()
                    carica(verif.chosenFile)
                    SetZindex()
                    AggiornaInterfaccia()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' verif stays Nothing when the standard dialog is cancelled or the name does not end in .VDS.
    ''' In VB, Nothing &lt;&gt; "" is False, so nothing loads in that case.
    ''' </summary>
    Private Sub MenuItem1_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemOpen.Click
        Dim verif As String
        If VariabiliGlobali.VSettings.OpenFileStandard Then
            Dim ofd As New System.Windows.Forms.OpenFileDialog
            ofd.Filter = "VDS files|*.VDS"
            ofd.InitialDirectory = VariabiliGlobali.VSettings.DefaultPasspartoutPath
            ofd.ShowDialog()
            If ofd.FileName.ToUpper.EndsWith(".VDS") Then
                verif = ofd.FileName
            End If
        Else
            Dim mod_open_save As New OpenSave
            mod_open_save.ShowDialog()
            verif = mod_open_save.FileToLoad
        End If

        If verif <> "" Then
            ' cmdWire_Click is called when WireFrame is set, before the canvas is rebuilt.
            ' RedrawAllforWireFrame runs again at the end of the load.
            If WireFrame Then cmdWire_Click(Me, Nothing)
            ListForUndoRedo.Clear()
            ActualUndoStep = -1000
            CanvasPP.Children.Clear()
            VariabiliGlobali.MyPassP.PassElements.Clear()
            carica(verif)
            SetZindex()
            AggiornaInterfaccia()
            addTo10Recent(verif)

            ' InStrRev is 1-based, so passing its result to the 0-based Substring starts right
            ' after the last backslash. Example: "C:\a\b.VDS" gives 5 and shows "b.VDS"; with no
            ' backslash the whole path is shown.
            dopNamePass.Content = verif.ToString.Substring(InStrRev(verif.ToString, "\"))
            VariabiliGlobali.ActualCutindex = 1

            ' Settings are reloaded from settings.xml on every open, and the toggle buttons below
            ' are synced to the fresh values.
            VariabiliGlobali.VSettings = New VStudioClass.Setting(PathSettings & "\settings\settings.xml")
            cmdSnapToBorder.IsChecked = VariabiliGlobali.VSettings.SnapToBorder
            cmdAutoSize.IsChecked = VariabiliGlobali.VSettings.DynamicOutside
            cmdLabel.IsChecked = VariabiliGlobali.VSettings.ShowPelLabel
            cmdAutoZI.IsChecked = VariabiliGlobali.VSettings.AutoZIndex
            ' ReferencedLayer and SelectionMode are compared in upper case, so "top" and "c" also
            ' match.
            If VariabiliGlobali.VSettings.ReferencedLayer.ToUpper = "TOP" Then
                cmdReferencedLayer.IsChecked = True
            Else
                cmdReferencedLayer.IsChecked = False
            End If
            If VariabiliGlobali.VSettings.SelectionMode.ToUpper = "C" Then
                cmdCont.IsChecked = True
            Else
                cmdCont.IsChecked = False
            End If

            ' DeselectAll runs after loading and before the redraw, and AggiornaInterfaccia runs a
            ' second time so the interface reflects the reloaded settings.
            DeselectAll()

            RedrawAllforWireFrame()

            AggiornaInterfaccia()

        End If

    End Sub
End Class
