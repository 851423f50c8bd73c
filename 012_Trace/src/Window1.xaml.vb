' Handles the main window's editing events: resizing the selected arc or polyline element,
' switching edit modes, deleting from the structure tree, importing a background image to trace,
' zooming the canvas, exporting shapes as a plotter file, and the save, open and exit prompts. The
' element handlers work on the SelectedShape and SelectedShapeElement fields, call AddUndo before
' changing any node, then redraw with DrawShape and re-adorn the selection with AdornShape. When a
' handler moves an element's end node, it also rewrites the next element's first node, so
' consecutive elements stay joined. Project-wide changes go through DrawProject and BuildTreeView
' so the canvas and the tree stay in step.
#Region " Istruzioni Import "

Imports System.IO
Imports System.Windows.Shapes.Path
Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.Windows.Controls.Canvas
Imports System.Windows.Media
Imports System.Windows.Automation
Imports System.Xml.Serialization
Imports System.Windows.Threading
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Input
Imports Trace.WPFDemo
#End Region

Partial Public Class MainWindow
    Inherits System.Windows.Window


#Region " Disegnare Shape Project "

    ''' <summary>
    ''' Page size in the user's units, taken from the image size dialog on import; the background
    ''' image's on-screen size is derived from it.
    ''' </summary>
    Private PageSize As Size
    ''' <summary>
    ''' Grid spacing in project units, read from updGridStep when the grid is switched on and
    ''' converted to screen units before building the grid.
    ''' </summary>
    Private GridStep As Double
    ''' <summary>
    ''' Element being edited; the arc and polyline handlers read and rewrite its Nodes, so it must
    ''' be set before they fire.
    ''' </summary>
    Private SelectedShapeElement As ShapeElement
    ''' <summary>
    ''' Shape that owns SelectedShapeElement; its ShapeElements list is scanned to find and re-link
    ''' the element that follows the edited one.
    ''' </summary>
    Private SelectedShape As Shape
    ''' <summary>
    ''' Traced picture placed on CanvasPP behind the shapes; it is replaced on each import.
    ''' </summary>
    Private BackImage As Image

    ''' <summary>
    ''' Reshapes a three-point arc (Nodes 0 start, 1 middle, 2 end) from four offset boxes. The
    ''' middle node becomes start plus (W, H) and the end becomes the old middle plus (W2, H2).
    ''' Example: start (0,0), middle (10,5), W=20, H=0, W2=10, H2=5 gives middle (20,0) and end
    ''' (20,10).
    ''' </summary>
    Private Sub upd3PArcW_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles upd3PArcW.ButtonClick, upd3PArcH.ButtonClick, upd3PArcW2.ButtonClick, upd3PArcH2.ButtonClick
        ' Aggiorna
        If IsNumeric(upd3PArcW.Text) And IsNumeric(upd3PArcH.Text) And IsNumeric(upd3PArcW2.Text) And IsNumeric(upd3PArcH2.Text) Then
            ' VB evaluates And before Or, so this passes when W is nonzero, or H2 is nonzero, or H
            ' and W2 are both nonzero.
            If CDbl(upd3PArcW.Text) <> 0 Or CDbl(upd3PArcH.Text) <> 0 And CDbl(upd3PArcW2.Text) <> 0 Or CDbl(upd3PArcH2.Text) <> 0 Then
                AddUndo(False)

                ' Both points are computed before any node is written, so Ptb is offset from the
                ' old middle node, not from Pta.
                Dim Pta As New Point(SelectedShapeElement.Nodes(0).X + CDbl(upd3PArcW.Text), SelectedShapeElement.Nodes(0).Y + CDbl(upd3PArcH.Text))
                Dim Ptb As New Point(SelectedShapeElement.Nodes(1).X + CDbl(upd3PArcW2.Text), SelectedShapeElement.Nodes(1).Y + CDbl(upd3PArcH2.Text))
                ' If a later element exists, its first node is moved to the new arc end so the
                ' path stays continuous.
                If SelectedShape.ShapeElements((SelectedShape.ShapeElements.Count - 1)) IsNot SelectedShapeElement = True Then
                    For i = 0 To SelectedShape.ShapeElements.Count - 1
                        If SelectedShape.ShapeElements(i) Is SelectedShapeElement Then
                            SelectedShape.ShapeElements(i + 1).Nodes(0) = Ptb
                        End If
                    Next
                Else
                    ' When the arc is the last element of a closed shape, the path wraps round, so
                    ' the first element's start node follows the new end.
                    If SelectedShape.IsClosed Then
                        SelectedShape.ShapeElements(0).Nodes(0) = Ptb
                    End If
                End If
                ' The start node, Nodes(0), is left where it is; only the middle and end move.
                SelectedShapeElement.Nodes(1) = Pta
                SelectedShapeElement.Nodes(2) = Ptb

                ' Redraw first, then re-adorn, so the edit handles sit on the updated geometry.
                DrawShape(SelectedShape)

                AdornShape(SelectedShape, SelectedShapeElement)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same update as the button handler, run when Enter or Tab is pressed in any of the four arc
    ''' offset boxes.
    ''' </summary>
    Private Sub upd3PArcW_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles upd3PArcW.KeyDown, upd3PArcH.KeyDown, upd3PArcW2.KeyDown, upd3PArcH2.KeyDown
        ' Aggiorna
        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            If IsNumeric(upd3PArcW.Text) And IsNumeric(upd3PArcH.Text) And IsNumeric(upd3PArcW2.Text) And IsNumeric(upd3PArcH2.Text) Then
                If CDbl(upd3PArcW.Text) <> 0 Or CDbl(upd3PArcH.Text) <> 0 And CDbl(upd3PArcW2.Text) <> 0 Or CDbl(upd3PArcH2.Text) <> 0 Then
                    AddUndo(False)

                    Dim Pta As New Point(SelectedShapeElement.Nodes(0).X + CDbl(upd3PArcW.Text), SelectedShapeElement.Nodes(0).Y + CDbl(upd3PArcH.Text))
                    Dim Ptb As New Point(SelectedShapeElement.Nodes(1).X + CDbl(upd3PArcW2.Text), SelectedShapeElement.Nodes(1).Y + CDbl(upd3PArcH2.Text))
                    If SelectedShape.ShapeElements((SelectedShape.ShapeElements.Count - 1)) IsNot SelectedShapeElement = True Then
                        For i = 0 To SelectedShape.ShapeElements.Count - 1
                            If SelectedShape.ShapeElements(i) Is SelectedShapeElement Then
                                SelectedShape.ShapeElements(i + 1).Nodes(0) = Ptb
                            End If
                        Next
                    Else
                        If SelectedShape.IsClosed Then
                            SelectedShape.ShapeElements(0).Nodes(0) = Ptb
                        End If
                    End If
                    SelectedShapeElement.Nodes(1) = Pta
                    SelectedShapeElement.Nodes(2) = Ptb

                    DrawShape(SelectedShape)

                    AdornShape(SelectedShape, SelectedShapeElement)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scales a polyline element to the typed width and height while keeping its first node fixed.
    ''' Each node is rebuilt as the previous new node plus the original segment scaled by FW and FH,
    ''' so relative shape is kept.
    ''' </summary>
    Private Sub updPLW_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles updPLW.ButtonClick, updPLH.ButtonClick
        ' Aggiorna
        Dim ListNodes As New List(Of Point)
        If IsNumeric(updPLW.Text) And IsNumeric(updPLH.Text) Then
            If CDbl(updPLW.Text) <> 0 Or CDbl(updPLH.Text) <> 0 Then

                AddUndo(False)

                ' A zero current width or height gives a factor of 1, so that axis is left
                ' unchanged and no division by zero occurs. Example: Width 10, typed 20 gives FW =
                ' 2.
                Dim FW As Double = If(SelectedShapeElement.Width <> 0, CDbl(updPLW.Text) / SelectedShapeElement.Width, 1)
                Dim FH As Double = If(SelectedShapeElement.Height <> 0, CDbl(updPLH.Text) / SelectedShapeElement.Height, 1)

                ' Example: nodes (0,0),(10,0),(10,5) with FW=2, FH=1 become (0,0),(20,0),(20,5).
                ListNodes.Add(SelectedShapeElement.Nodes(0))
                For i = 1 To SelectedShapeElement.Nodes.Count - 1
                    Dim PR1 As Point = SelectedShapeElement.Nodes(i - 1)
                    Dim PR2 As Point = SelectedShapeElement.Nodes(i)
                    Dim PR3 As Point = ListNodes(ListNodes.Count - 1)
                    ' Deltas come from the original nodes (PR1, PR2) and accumulate onto the last
                    ' new node (PR3), so rounding does not drift from the old positions.
                    ListNodes.Add(New Point(PR3.X + (PR2.X - PR1.X) * FW, PR3.Y + (PR2.Y - PR1.Y) * FH))
                Next

                ' Only the following element is re-linked to the new last node; when the polyline
                ' is the last element nothing else is moved.
                If SelectedShape.ShapeElements(SelectedShape.ShapeElements.Count - 1) IsNot SelectedShapeElement Then
                    For i = 0 To SelectedShape.ShapeElements.Count - 1
                        If SelectedShape.ShapeElements(i) Is SelectedShapeElement Then
                            SelectedShape.ShapeElements(i + 1).Nodes(0) = ListNodes(ListNodes.Count - 1)
                        End If
                    Next
                End If

                ' ListNodes has exactly one entry per original node, so the copy back is index for
                ' index.
                For i = 0 To SelectedShapeElement.Nodes.Count - 1
                    SelectedShapeElement.Nodes(i) = ListNodes(i)
                Next

                DrawShape(SelectedShape)

                AdornShape(SelectedShape, SelectedShapeElement)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same scaling as updPLW_ButtonClick, run when Enter or Tab is pressed in the width or height
    ''' box.
    ''' </summary>
    Private Sub updPLW_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updPLW.KeyDown, updPLH.KeyDown
        ' Aggiorna
        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            Dim ListNodes As New List(Of Point)
            If IsNumeric(updPLW.Text) And IsNumeric(updPLH.Text) Then
                If CDbl(updPLW.Text) <> 0 Or CDbl(updPLH.Text) <> 0 Then

                    AddUndo(False)

                    Dim FW As Double = If(SelectedShapeElement.Width <> 0, CDbl(updPLW.Text) / SelectedShapeElement.Width, 1)
                    Dim FH As Double = If(SelectedShapeElement.Height <> 0, CDbl(updPLH.Text) / SelectedShapeElement.Height, 1)

                    ListNodes.Add(SelectedShapeElement.Nodes(0))
                    For i = 1 To SelectedShapeElement.Nodes.Count - 1
                        Dim PR1 As Point = SelectedShapeElement.Nodes(i - 1)
                        Dim PR2 As Point = SelectedShapeElement.Nodes(i)
                        Dim PR3 As Point = ListNodes(ListNodes.Count - 1)
                        ListNodes.Add(New Point(PR3.X + (PR2.X - PR1.X) * FW, PR3.Y + (PR2.Y - PR1.Y) * FH))
                    Next

                    If SelectedShape.ShapeElements(SelectedShape.ShapeElements.Count - 1) IsNot SelectedShapeElement Then
                        For i = 0 To SelectedShape.ShapeElements.Count - 1
                            If SelectedShape.ShapeElements(i) Is SelectedShapeElement Then
                                SelectedShape.ShapeElements(i + 1).Nodes(0) = ListNodes(ListNodes.Count - 1)
                            End If
                        Next
                    End If

                    For i = 0 To SelectedShapeElement.Nodes.Count - 1
                        SelectedShapeElement.Nodes(i) = ListNodes(i)
                    Next

                    DrawShape(SelectedShape)

                    AdornShape(SelectedShape, SelectedShapeElement)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turning the grid on rebuilds it from the step box; a non-numeric step leaves a default Grid.
    ''' </summary>
    Private Sub chkGrid_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkGrid.Checked
        If IsNumeric(updGridStep.Text) Then
            GridStep = CDbl(updGridStep.Text)
            ' The step is passed through ToVideoCoord so spacing is in canvas units; only the X of
            ' the converted point is used, as the step is the same on both axes.
            Griglia = New Grid(ToVideoCoord(New Point(GridStep, GridStep)).X, New Size(CanvasPP.Width, CanvasPP.Height))
            DrawGrid()
        Else
            Griglia = New Grid
        End If
    End Sub

    ''' <summary>
    ''' Switches to whole-shape editing: any drawing in progress is cancelled, the mode and its
    ''' button state are updated, and an unfinished shape is closed before the cursor and scrolling
    ''' are reset.
    ''' </summary>
    Private Sub cmdShapP_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdShapP.Click
        If DrawingElement = True Then
            CancelDrawing()
        End If

        lblMode.Content = "SH_P"
        SelectedMode = VStudioClass.EnumClass.Modalità.DRAWSHAPE
        SelectedModeButtonEffect(SelectedMode)
        dopGuide.Content = ""

        ' Called before editing starts so no shape is left half built when the mode changes.
        ChiusuraForzataBuildingShape()

        CanvasPP.Cursor = Cursors.Arrow

        ' Scrolling may have been stopped while drawing; entering this mode allows it again.
        ScrollView.StopScroll = False
    End Sub

    ''' <summary>
    ''' Switches to element selection with the same preparation as cmdShapP_Click, marked by the
    ''' up-arrow cursor.
    ''' </summary>
    Private Sub cmdElementP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdElementP.Click
        If DrawingElement = True Then
            CancelDrawing()
        End If

        SelectedMode = VStudioClass.EnumClass.Modalità.SELECTSHAPEELEMENT
        lblMode.Content = "SHE_P"
        SelectedModeButtonEffect(SelectedMode)
        dopGuide.Content = ""

        ChiusuraForzataBuildingShape()

        CanvasPP.Cursor = Cursors.UpArrow

        ScrollView.StopScroll = False
    End Sub

    ''' <summary>
    ''' Delete removes the tree's selected item. Tags starting with SH_ name a whole shape; other
    ''' tags name an element, from which the owning shape's tag is rebuilt. Any error, such as no
    ''' selection, is shown in a message box.
    ''' </summary>
    Private Sub TreeViewStruct_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TreeViewStruct.KeyDown
        ChiusuraForzataBuildingShape()
        If e.Key = Key.Delete Then

            ' Undo state is saved before the removal so the deletion can be undone.
            AddUndo(False)

            Try
                If TreeViewStruct.SelectedItem.tag.ToString.StartsWith("SH_") Then
                    ' The part after the three-character prefix is compared with Shape.Tag.
                    Dim Dp As Shape = Prj.Shapes.Find(Function(p As Shape) p.Tag = TreeViewStruct.SelectedItem.tag.ToString.Substring(3))
                    Prj.Shapes.Remove(Dp)

                    DrawProject()

                    BuildTreeView()
                Else
                    ' The element tag is the text after four characters; characters 5 to 8 of it,
                    ' prefixed with SH_, give the owning shape's tag.
                    Dim Dp As Shape = Prj.Shapes.Find(Function(p As Shape) p.Tag = "SH_" & Mid(TreeViewStruct.SelectedItem.Tag.ToString.Substring(4), 5, 4))
                    For i = 0 To Dp.ShapeElements.Count - 1
                        If Dp.ShapeElements(i).Tag = TreeViewStruct.SelectedItem.Tag.ToString.Substring(4) Then
                            'Adatto Quota
                            If i <> 0 And i <> Dp.ShapeElements.Count - 1 Then
                                ' When a middle element is removed, the next element's start is
                                ' pulled back to the previous element's last node so the path
                                ' stays joined across the gap.
                                Dim Dt As New Point(Dp.ShapeElements(i - 1).Nodes(Dp.ShapeElements(i - 1).Nodes.Count - 1).X, Dp.ShapeElements(i - 1).Nodes(Dp.ShapeElements(i - 1).Nodes.Count - 1).Y)
                                Dp.ShapeElements(i + 1).Nodes(0) = New Point(Dt.X, Dt.Y)
                            End If
                            Dp.ShapeElements.RemoveAt(i)
                            Exit For
                        End If
                    Next
                    ' A shape left with no elements is removed from the project as well.
                    If Dp.ShapeElements.Count = 0 Then Prj.Shapes.Remove(Dp)

                    DrawProject()

                    BuildTreeView()
                End If
                ' Selection is cleared because the selected element or shape may no longer exist.
                DeselectAll()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

#End Region

#Region " Mostra Voce Struttura Controllo "

    ''' <summary>
    ''' Moving the mouse onto the tree cancels any drawing in progress; errors from the cancel are
    ''' ignored.
    ''' </summary>
    Private Sub TreeViewStruct_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles TreeViewStruct.MouseEnter
        'Gestione CanvasPP
        Try
            CancelDrawing()
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region " Import BackImage "

    ''' <summary>
    ''' Imports a background picture to trace over. The chosen folder is remembered, the image size
    ''' is asked for in frmImageSize, and the page and canvas are resized before the image is
    ''' centred behind the shapes.
    ''' </summary>
    Private Sub mnuItemImage_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemImage.Click


        ' The default folder is created if missing; a failure is ignored and the dialog opens
        ' anyway.
        If Not Directory.Exists(VariabiliGlobali.VSettings.TraceDefaultPath) Then
            Try
                Directory.CreateDirectory(VariabiliGlobali.VSettings.TraceDefaultPath)
            Catch ex As Exception
            End Try
        End If

        Dim fdlg As OpenFileDialog = New OpenFileDialog()

        fdlg.Filter = "Bitmap files|*.BMP|PNG files|*.PNG|JPEG files|*.JPEG;*.JPG"
        fdlg.InitialDirectory = VariabiliGlobali.VSettings.TraceDefaultPath
        fdlg.ShowDialog()

        ' An empty file name means the dialog was cancelled, so nothing changes.
        If fdlg.FileName <> "" Then

            ' Keeps the folder part, up to the last backslash, as the starting folder for the next
            ' import.
            VariabiliGlobali.VSettings.TraceDefaultPath = fdlg.FileName.Substring(0, fdlg.FileName.LastIndexOf("\"))

            ' The extension is checked case-insensitively; other file types only produce the error
            ' message.
            If fdlg.FileName.ToUpper.EndsWith(".PNG") Or fdlg.FileName.ToUpper.EndsWith(".BMP") Or fdlg.FileName.ToUpper.EndsWith(".JPG") Or fdlg.FileName.ToUpper.EndsWith(".JPEG") Then

                Dim ImgLoad As Uri = New Uri(fdlg.FileName, UriKind.Absolute)

                BackImage = New Image
                BackImage.Source = New BitmapImage(ImgLoad)

                Dim Imsz As New frmImageSize
                Imsz.Img = BackImage
                Imsz.ShowDialog()

                ' A zero or negative size from the dialog is treated as cancel and the image is
                ' not placed.
                If Imsz.Width > 0 And Imsz.Height > 0 Then
                    cmdOcchio.IsEnabled = True
                    'Aggiorna Page Size
                    PageSize.Width = Imsz.Width
                    PageSize.Height = Imsz.Height

                    ' The canvas is resized for the new page size before the image size is
                    ' converted, since the conversion uses CanvasPP.
                    CalcolaCanvasSize()

                    ' Converts the page size to canvas units so the image fills the page area.
                    BackImage.Width = FunzioniVarie.XVideo(Imsz.Width, CanvasPP, PageSize.Width)
                    BackImage.Height = FunzioniVarie.YVideoTop(Imsz.Height, CanvasPP, PageSize.Height)

                    BackImage.Tag = "PathTraceImage"

                    ' Z-index 0 keeps the image beneath the drawn shapes.
                    Panel.SetZIndex(BackImage, 0)
                    CanvasPP.Children.Add(BackImage)

                    ' The last child is the image just added; it is centred by placing it at half
                    ' the free space on each axis.
                    Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), (CanvasPP.Width - BackImage.Width) / 2)
                    Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), (CanvasPP.Height - BackImage.Height) / 2)

                    DrawProject()
                End If

            Else
                MsgBox(Lingua.MLingua(7, "* Invalid File Type"), vbCritical)
            End If
        End If

    End Sub

#End Region

#Region " Zoom "
    'Gestione Zoom Mouse
    Private Sub ScrollView_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles ScrollView.MouseWheel
        ' While the zoom slider is at 5, wheel-up events are marked handled so the ScrollViewer
        ' does not act on them.
        If sldZoom.Value = 5 And e.Delta > 0 Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same check in the tunnelling phase, so the event is stopped before child elements see it.
    ''' </summary>
    Private Sub ScrollView_PreviewMouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles ScrollView.PreviewMouseWheel
        If sldZoom.Value = 5 And e.Delta > 0 Then e.Handled = True
    End Sub
    ' Zoom CanvasPP
    Private Sub sldZoom_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldZoom.ValueChanged
        ' A value of 1 removes the transform and clears the global Zooming flag; any other value
        ' scales the canvas. Errors are ignored.
        Try
            If sender.value = 1 Then
                VariabiliGlobali.Zooming = False
                CanvasPP.LayoutTransform = Nothing
            Else
                VariabiliGlobali.Zooming = True
                Dim Tr As New ScaleTransform(sender.value, sender.value)

                ' LayoutTransform, unlike RenderTransform, changes the measured size, so the
                ' ScrollViewer's scrollable range grows with the zoom.
                CanvasPP.LayoutTransform = Tr

                ' Mouse position as a percentage of the viewport, used to scroll the same share of
                ' the new range. Example: mouse at x=300 in a 600-wide viewport gives 50%, so the
                ' horizontal offset becomes half of ScrollableWidth.
                Dim perX As Double = Mouse.GetPosition(ScrollView).X / ScrollView.ViewportWidth * 100
                Dim perY As Double = Mouse.GetPosition(ScrollView).Y / ScrollView.ViewportHeight * 100

                ScrollView.ScrollToVerticalOffset(ScrollView.ScrollableHeight * perY / 100)
                ScrollView.ScrollToHorizontalOffset(ScrollView.ScrollableWidth * perX / 100)
            End If
            ' The tooltip shows the zoom as a whole percentage, for example 1.5 shows 150 %.
            sldZoom.ToolTip = Format(sldZoom.Value * 100, "0") + " %"
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Steps zoom down by 0.1; the slider keeps Value within its Minimum and Maximum, and the
    ''' change runs sldZoom_ValueChanged.
    ''' </summary>
    Private Sub cmdZoomM_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdZoomM.Click
        sldZoom.Value -= 0.1
        sldZoom.ToolTip = Format(sldZoom.Value * 100, "0") + " %"
    End Sub

    ''' <summary>
    ''' Steps zoom up by 0.1 with the same clamping and update.
    ''' </summary>
    Private Sub cmdZoomP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdZoomP.Click
        sldZoom.Value += 0.1
        sldZoom.ToolTip = Format(sldZoom.Value * 100, "0") + " %"
    End Sub


#End Region

#Region " Export PLT "
    ''' <summary>
    ''' Writes all shapes as HPGL-style plotter commands. A first pass finds the bounding box of
    ''' every point so the output can be centred; a second pass writes each point relative to that
    ''' centre. Nothing happens when the project has no shapes.
    ''' </summary>
    Private Sub mnuItemExportPLT_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemExportPLT.Click
        ChiusuraForzataBuildingShape()

        If Prj.Shapes.Count <> 0 Then

            Me.Cursor = Cursors.Wait

            Dim DialogSavePLT As New Microsoft.Win32.SaveFileDialog

            DialogSavePLT.InitialDirectory = VariabiliGlobali.VSettings.DefaultPLTPath
            DialogSavePLT.Filter = "VStudio Clipart (.PLT)|*.PLT"

            If DialogSavePLT.ShowDialog() = True Then
                ' Large opposite sentinels, so the first point processed sets both the minimum and
                ' the maximum.
                Dim Xmin As Double = 10000000
                Dim Xmax As Double = -10000000
                Dim Ymin As Double = 10000000
                Dim Ymax As Double = -10000000

                For NS = 0 To Prj.Shapes.Count - 1
                    For NSE = 0 To Prj.Shapes(NS).ShapeElements.Count - 1
                        Dim LP As New List(Of Point)
                        ' Straight elements use their nodes directly; arcs are turned into point
                        ' lists so the bounding box and output follow the curve.
                        Select Case Prj.Shapes(NS).ShapeElements(NSE).Type
                            Case VStudioClass.EnumClass.Modalità.DRAWSHAPEELEMENT,
                                    VStudioClass.EnumClass.Modalità.DRAWSHAPEELEMENTRIGHT
                                LP.InsertRange(0, Prj.Shapes(NS).ShapeElements(NSE).Nodes)
                            Case VStudioClass.EnumClass.Modalità.DRAWSHAPEARC90
                                LP = FunzioniVarie.ListaPuntiArco90Gradi(Prj.Shapes(NS).ShapeElements(NSE).Nodes(0), Prj.Shapes(NS).ShapeElements(NSE).Nodes(1), Prj.Shapes(NS).ShapeElements(NSE).ArcMode)
                            Case VStudioClass.EnumClass.Modalità.DRAWSHAPEARCTREE
                                LP = FunzioniVarie.ListaPuntiArcoPer3Punti(Prj.Shapes(NS).ShapeElements(NSE).Nodes(0), Prj.Shapes(NS).ShapeElements(NSE).Nodes(1), Prj.Shapes(NS).ShapeElements(NSE).Nodes(2))
                        End Select
                        For N = 0 To LP.Count - 1
                            'Centratura
                            Xmin = Math.Min(Xmin, LP(N).X)
                            Xmax = Math.Max(Xmax, LP(N).X)
                            Ymin = Math.Min(Ymin, LP(N).Y)
                            Ymax = Math.Max(Ymax, LP(N).Y)
                        Next
                    Next
                Next

                ' Centre of the bounding box; subtracting it puts the drawing around the origin.
                ' Example: X from 0 to 200 gives centre X 100, so a point at 110 is written from
                ' +10.
                Dim Centro As New Point((Xmin + Xmax) / 2, (Ymin + Ymax) / 2)

                ' WriteAllText replaces any existing file; every later line is appended.
                File.WriteAllText(DialogSavePLT.FileName, "SP1;" & ControlChars.NewLine)
                For NS = 0 To Prj.Shapes.Count - 1
                    ' Each shape opens with a line-type command and then its points.
                    File.AppendAllText(DialogSavePLT.FileName, "LT;" & ControlChars.NewLine)
                    For NSE = 0 To Prj.Shapes(NS).ShapeElements.Count - 1
                        Dim LP As List(Of Point)
                        Select Case Prj.Shapes(NS).ShapeElements(NSE).Type
                            Case VStudioClass.EnumClass.Modalità.DRAWSHAPEELEMENT,
                                    VStudioClass.EnumClass.Modalità.DRAWSHAPEELEMENTRIGHT
                                LP = New List(Of Point)
                                LP.InsertRange(0, Prj.Shapes(NS).ShapeElements(NSE).Nodes)
                            Case VStudioClass.EnumClass.Modalità.DRAWSHAPEARC90
                                LP = FunzioniVarie.ListaPuntiArco90Gradi(Prj.Shapes(NS).ShapeElements(NSE).Nodes(0), Prj.Shapes(NS).ShapeElements(NSE).Nodes(1), Prj.Shapes(NS).ShapeElements(NSE).ArcMode)
                            Case VStudioClass.EnumClass.Modalità.DRAWSHAPEARCTREE
                                LP = FunzioniVarie.ListaPuntiArcoPer3Punti(Prj.Shapes(NS).ShapeElements(NSE).Nodes(0), Prj.Shapes(NS).ShapeElements(NSE).Nodes(1), Prj.Shapes(NS).ShapeElements(NSE).Nodes(2))
                        End Select
                        For N = 0 To LP.Count - 1
                            ' Only the first point of a shape's first element is a pen-up move;
                            ' every other point, including the start of later elements, is drawn
                            ' with pen down, so elements are joined.
                            If NSE = 0 And N = 0 Then
                                ' Offsets are converted with Pollici and multiplied by 1000 plus
                                ' the RatioPLTUI setting; Str puts a leading space on positive
                                ' numbers, which Trim removes.
                                File.AppendAllText(DialogSavePLT.FileName, "PU" & Str(FunzioniVarie.Pollici(LP(N).X - Centro.X) * (1000 + VariabiliGlobali.VSettings.RatioPLTUI)).Trim &
                                               " " & Str(FunzioniVarie.Pollici(LP(N).Y - Centro.Y) * (1000 + VariabiliGlobali.VSettings.RatioPLTUI)).Trim & ";" & ControlChars.NewLine)
                            Else
                                File.AppendAllText(DialogSavePLT.FileName, "PD" & Str(FunzioniVarie.Pollici(LP(N).X - Centro.X) * (1000 + VariabiliGlobali.VSettings.RatioPLTUI)).Trim &
                                               " " & Str(FunzioniVarie.Pollici(LP(N).Y - Centro.Y) * (1000 + VariabiliGlobali.VSettings.RatioPLTUI)).Trim & ";" & ControlChars.NewLine)
                            End If
                        Next
                    Next
                Next
                ' Closes the file with pen 0 selected.
                File.AppendAllText(DialogSavePLT.FileName, "SP0;" & ControlChars.NewLine)
            End If
            ' The wait cursor is cleared even when the save dialog is cancelled.
            Me.Cursor = Cursors.Arrow
        End If
    End Sub
#End Region

#Region " Undo / Redo "

    Private Sub cmdUndo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdUndo.Click
        Undo()
    End Sub

    Private Sub cmdRedo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdRedo.Click
        Redo()
    End Sub

#End Region

#Region " Salva "

    ''' <summary>
    ''' With no project path yet, or only the autosave file, Save behaves like Save As and passes
    ''' True; otherwise the project is saved to its current path.
    ''' </summary>
    Private Sub mnuItemSave_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemSave.Click
        If VariabiliGlobali.CurrentProjectPath = "" Or VariabiliGlobali.CurrentProjectPath = My.Application.Info.DirectoryPath & "\AutoSaved.ptp" Then
            SalvaProgetto(True)
        Else
            SalvaProgetto(False)
        End If
    End Sub

    ''' <summary>
    ''' Always passes True, the same value used for an unsaved or autosaved project.
    ''' </summary>
    Private Sub mnuItemSaveAs_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemSaveAs.Click
        SalvaProgetto(True)
    End Sub

#End Region

#Region " Apri "

    ''' <summary>
    ''' Offers to save unsaved changes before opening another project; Cancel stops the open.
    ''' </summary>
    Private Sub mnuItemOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemOpen.Click

        If VariabiliGlobali.PrjChanged = True Then
            Dim Rspt As MsgBoxResult = MsgBox(Lingua.MLingua(6, "* Save current change?"), vbYesNoCancel)
            If Rspt = MsgBoxResult.Cancel Then Exit Sub
            ' Uses the same rule as Save to decide whether a path must be chosen.
            If Rspt = vbYes Then SalvaProgetto(VariabiliGlobali.CurrentProjectPath = "" Or VariabiliGlobali.CurrentProjectPath = My.Application.Info.DirectoryPath & "\AutoSaved.ptp")
        End If

        ' The empty argument passes no path to ApriProgetto.
        ApriProgetto("")
    End Sub


#End Region


    ''' <summary>
    ''' Uses the same save prompt as Open, then closes the window; Cancel keeps the window open.
    ''' </summary>
    Private Sub Exit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles [Exit].Click
        If VariabiliGlobali.PrjChanged = True Then
            Dim Rspt As MsgBoxResult = MsgBox(Lingua.MLingua(6, "* Save current change?"), vbYesNoCancel)
            If Rspt = MsgBoxResult.Cancel Then Exit Sub
            ' Saving uses the same path rule as Save.
            If Rspt = vbYes Then SalvaProgetto(VariabiliGlobali.CurrentProjectPath = "" Or VariabiliGlobali.CurrentProjectPath = My.Application.Info.DirectoryPath & "\AutoSaved.ptp")
            ' Answered here: MainWindow_Closing must not ask a second time.
            If Rspt = vbNo Then VariabiliGlobali.PrjChanged = False
        End If

        ' Closing the window raises MainWindow_Closing, which checks PrjChanged again.
        Me.Close()
    End Sub

End Class
