' Lets the operator place squaring cuts on the left and right stations by clicking on drawn
' pieces, then writes those cuts to the shared cut lists. On load it fits canvasPP to the
' machine's aspect ratio and copies the shared lstTagliSquadraSX/DX lists into private working
' lists. It also outlines each station's sheet when that station is in multiple or nesting mode,
' and draws the pieces and the existing cuts. A click on a piece canvas edits a working list and
' redraws that station's lines, while mouse enter and mouse move keep a small yellow marker on the
' corner where the cut would start. OK copies the working lists back to the shared lists, Cancel
' closes without touching them, and Erase empties both working lists.
Imports VStudioWDLL
Imports VStudioWDLL.lavorazioneshared
Imports VStudioClass.EnumClass
Imports System.Windows
Imports System.Windows.Media
Imports Machine3DView
Imports System.Windows.Shapes
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Controls

''' <summary>
''' Cut lines are held as LineGeometry in machine coordinates and are converted to canvas pixels
''' only when drawn, so the lists never depend on the window size.
''' </summary>
Public Class frmSquadra
    ''' <summary>
    ''' Working copies of the left and right cut lists. Edits go here first and reach
    ''' lavorazioneshared only through cmdOK_Click. Removals and additions change only these lists,
    ''' so closing with Cancel leaves the shared lists as they were.
    ''' </summary>
    Private tmpTagliSquadraSX As New List(Of LineGeometry)
    Private tmpTagliSquadraDX As New List(Of LineGeometry)
    ''' <summary>
    ''' Width and height of the left sheet. The click handler uses them as the far end of a cut that
    ''' meets no other line.
    ''' </summary>
    Dim XCartL, YCartL As Double
    ''' <summary>
    ''' Same as XCartL/YCartL but for the right sheet, whose right edge sits at X_ZeroPezzoDX.
    ''' </summary>
    Dim XCartR, YCartR As Double
    ''' <summary>
    ''' Startup order matters: the canvas is resized before anything is drawn, because every
    ''' XVideo/YVideo call below receives canvasPP. Pieces are drawn before the cut lines.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim mio As Visual = Me

        ImpostaLingua(mio, Me.Title)

        ' Must run before any shape is positioned, since it may shrink canvasPP's width or height.
        CalcolaCanvasSize()

        ' Fills the working lists from the shared ones so that Cancel can drop every edit made in
        ' this window.
        For Each Cartesia As LineGeometry In lavorazioneshared.lstTagliSquadraSX
            tmpTagliSquadraSX.Add(Cartesia)
        Next

        For Each Cartesia As LineGeometry In lavorazioneshared.lstTagliSquadraDX
            tmpTagliSquadraDX.Add(Cartesia)
        Next

        ' A sheet outline and its size are set only for a station in multiple or nesting mode. For
        ' other stations XCartL/YCartL stay 0, and the click handler does nothing there.
        If lavorazioneshared.isMultipla(Stazioni.Sinistra) Or
                Lavorazioneshared.isNesting(Stazioni.Sinistra) Then

            If lavorazioneshared.isMultipla(Stazioni.Sinistra) Then
                XCartL = frmC.updMatSizeX1.Text
                YCartL = frmC.updMatSizeY1.Text
            Else
                ' Nesting size comes from a text file holding width and height separated by "-".
                ' For example, "3000-2000" gives XCartL = 3000 and YCartL = 2000. A missing file
                ' or a text without "-" makes this step throw.
                Dim strDim As String = System.IO.File.ReadAllText(Lavorazioneshared.PathSettings & "\DimNesting\" & "LNest.txt")
                Dim strDimensions() As String
                strDimensions = Split(strDim, "-")

                ' The string parts are converted to Double implicitly, and so are the TextBox
                ' values in the multiple branch.
                XCartL = strDimensions(0)
                YCartL = strDimensions(1)
            End If

            ' Transparent, non-hit-testable frame, so clicks pass through to the piece canvases
            ' underneath.
            Dim rectL As New System.Windows.Shapes.Rectangle
            rectL.Tag = "L"
            rectL.Width = XVideo(XCartL, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width))
            rectL.Height = YVideoTop(YCartL, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height))

            rectL.Fill = New SolidColorBrush(Colors.Transparent)
            rectL.Stroke = New SolidColorBrush(Colors.Blue)
            rectL.StrokeThickness = Lavorazioneshared.PEN_SIZE
            rectL.IsHitTestVisible = False

            canvasPP.Children.Add(rectL)
            ' The left sheet starts at machine X = 0. Its vertical placement uses YVideo for the
            ' top and YVideoTop for the height.
            Controls.Canvas.SetTop(rectL, YVideo(YCartL, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height)))
            Controls.Canvas.SetLeft(rectL, XVideo(0, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width)))

        End If

        ' Mirror of the left-station block. The right sheet's size comes from the second size
        ' fields or from rNest.txt.
        If lavorazioneshared.isMultipla(Stazioni.Destra) Or
                lavorazioneshared.isNesting(Stazioni.Destra) Then
            If lavorazioneshared.isMultipla(Stazioni.Destra) Then
                XCartR = frmC.updMatSizeX2.Text
                YCartR = frmC.updMatSizeY2.Text
            Else
                Dim strDim As String = IO.File.ReadAllText(Lavorazioneshared.PathSettings & "\DimNesting\" & "rNest.txt")
                Dim strDimensions() As String
                strDimensions = Split(strDim, "-")

                XCartR = strDimensions(0)
                YCartR = strDimensions(1)
            End If

            Dim rectR As New System.Windows.Shapes.Rectangle
            rectR.Tag = "R"
            rectR.Width = XVideo(XCartR, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width))
            rectR.Height = YVideoTop(YCartR, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height))

            rectR.Fill = New SolidColorBrush(Colors.Transparent)
            rectR.Stroke = New SolidColorBrush(Colors.Blue)
            rectR.StrokeThickness = Lavorazioneshared.PEN_SIZE
            rectR.IsHitTestVisible = False

            canvasPP.Children.Add(rectR)
            Controls.Canvas.SetTop(rectR, YVideo(YCartR, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height)))
            ' The right sheet is anchored by its right edge. Its left edge is X_ZeroPezzoDX minus
            ' the sheet width: with X_ZeroPezzoDX = 6000 and XCartR = 2500, the frame starts at
            ' machine X = 3500.
            Controls.Canvas.SetLeft(rectR, XVideo(Utility.ConvertUM("mm", Lavorazioneshared.Machine.X_ZeroPezzoDX) - XCartR, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width)))
        End If



        ' Each station's pieces are redrawn first. The cut lines then go on top with a higher
        ' ZIndex than the piece canvases.
        RedrawAllPass(Stazioni.Sinistra)
        RedrawAllPass(Stazioni.Destra)

        RedrawTagli(Stazioni.Sinistra)
        RedrawTagli(Stazioni.Destra)

    End Sub

    ''' <summary>
    ''' Shrinks one side of canvasPP so its width-to-height ratio matches the machine's. For
    ''' example, a canvas of 800×400 (ratio 2) and a machine of 3000×2000 (ratio 1.5) give a new
    ''' width of 400 × 1.5 = 600, and the height stays 400.
    ''' </summary>
    Sub CalcolaCanvasSize()
        Dim camRatio As Double
        Dim canvasRatio As Double

        Select Case lavorazioneshared.VSettings.ColorTheme.ToUpper
            Case "RED"
            Case "BLUE"
            Case "GREEN"
            Case "WHITE"
            Case "YELLOW"
        End Select

        ' Falls back to a default machine model so the ratio and all later conversions have
        ' dimensions to work from.
        If Lavorazioneshared.Machine Is Nothing Then
            Lavorazioneshared.Machine = New VStudioClass.MachineModel(True)
        End If

        canvasRatio = canvasPP.Width / canvasPP.Height
        camRatio = Lavorazioneshared.Machine.Dimensione.Width / Lavorazioneshared.Machine.Dimensione.Height

        ' A canvas wider than the machine ratio is narrowed; otherwise its height is reduced.
        ' Either way the canvas only ever gets smaller.
        If canvasRatio > camRatio Then

            canvasPP.Width = canvasPP.Height * camRatio
        Else

            canvasPP.Height = canvasPP.Width / camRatio
        End If


    End Sub
    ''' <summary>
    ''' Rebuilds one station's pieces. It removes the old piece canvases whose Tag contains "L" or
    ''' "R", then adds one child Canvas per WPassepartout plus a separate outline rectangle. The
    ''' removal only targets Canvas children, so the sheet frames, cut lines and marker are not
    ''' touched by it.
    ''' </summary>
    Private Sub RedrawAllPass(ByVal stazione As Stazioni)
        'pulisco vecchi disegni passe
        Dim child As Windows.UIElement
        ' Left station. The right-station block further down repeats this logic with
        ' ListaPassRight and "R" tags.
        If stazione = Stazioni.Sinistra Then
            Dim listC As New List(Of Windows.UIElement)
            For Each child In canvasPP.Children
                If TypeOf (child) Is Controls.Canvas Then
                    If DirectCast(child, Controls.Canvas).Tag.ToString.Contains("L") Then listC.Add(child)
                End If
            Next
            For Each child In listC
                canvasPP.Children.Remove(child)
            Next
            ' The loop index becomes part of the canvas Tag. The click handler later reads it back
            ' as the position in ListaPassLeft, so the tag must stay in step with the list order.
            For pass = 0 To lavorazioneshared.ListaPassLeft.Count - 1

                Dim Pezzo As WPassepartout
                Pezzo = lavorazioneshared.ListaPassLeft(pass)

                Dim myC As New Canvas
                Pezzo.MyCanvas = myC
                ' For example, the third left piece gets Tag "L2".
                myC.Tag = "L" & pass

                myC.Background = New SolidColorBrush(Colors.DarkGray)
                If Pezzo.isBox Then
                    myC.Background = New SolidColorBrush(Colors.Transparent)
                End If

                Pezzo.MyCanvas = myC

                ' Piece sizes are converted from the piece's own unit, then scaled to canvas
                ' pixels against the machine size in "mm".
                myC.Width = Utility.XVideo(Utility.ConvertUM(Pezzo.UM, Pezzo.Width), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width))
                myC.Height = Utility.YVideoTop(Utility.ConvertUM(Pezzo.UM, Pezzo.Height), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height))
                Panel.SetZIndex(myC, 1)
                canvasPP.Children.Add(myC)
                Canvas.SetLeft(myC, Utility.XVideo(Utility.ConvertUM(Pezzo.UM, Pezzo.Origin.X), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width)))
                ' The top is the origin's screen Y minus the pixel height. The piece origin
                ' therefore lands on the canvas's bottom-left corner, and a larger machine Y
                ' appears higher on screen.
                Canvas.SetTop(myC, Utility.YVideo(Utility.ConvertUM(Pezzo.UM, Pezzo.Origin.Y), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height)) - Utility.YVideoTop(Utility.ConvertUM(Pezzo.UM, Pezzo.Height), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height)))

                ' Each piece canvas gets handlers for clicks and for the corner marker. A fresh
                ' canvas is built on every redraw, so handlers are attached only once per canvas.
                AddHandler myC.MouseLeftButtonUp, AddressOf Me.CanvassinoClick
                AddHandler myC.MouseEnter, AddressOf CanvassinoMouseEnter
                AddHandler myC.MouseLeave, AddressOf CanvassinoMouseLeave
                AddHandler myC.MouseMove, AddressOf CanvassinoMouseMove

                ' The piece's elements are drawn inside its own canvas, using the piece's width
                ' and height and the station it belongs to.
                For Each element As PassElement In Pezzo.PassElements

                    element.DrawForCut(myC, Pezzo.Width, Pezzo.Height, Pezzo.isBox, False, Stazioni.Sinistra)
                Next

                ' The outline is one pixel larger than the piece canvas and shows the piece's Path
                ' as a tooltip. Boxes get a grey dashed stroke instead of the dark one.
                Dim outlR As New System.Windows.Shapes.Rectangle
                outlR.Tag = "L"
                outlR.Width = myC.Width + 1
                outlR.Height = myC.Height + 1

                outlR.Fill = New SolidColorBrush(Colors.Transparent)
                outlR.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                outlR.StrokeThickness = PEN_SIZE
                outlR.ToolTip = Pezzo.Path
                If Pezzo.isBox Then
                    outlR.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim DashS As New DoubleCollection
                    DashS.Add(4)
                    DashS.Add(4)
                    outlR.StrokeDashArray = DashS


                End If
                ' Not hit-testable, so clicks and mouse enter/leave still reach the piece canvas
                ' below.
                outlR.IsHitTestVisible = False

                canvasPP.Children.Add(outlR)
                Controls.Canvas.SetLeft(outlR, Utility.XVideo(Utility.ConvertUM(Pezzo.UM, Pezzo.Origin.X), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width)))
                Controls.Canvas.SetTop(outlR, Utility.YVideo(Utility.ConvertUM(Pezzo.UM, Pezzo.Origin.Y), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height)) - Utility.YVideoTop(Utility.ConvertUM(Pezzo.UM, Pezzo.Height), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height)))
                Panel.SetZIndex(outlR, 2)

            Next
        End If
        ' Right-station counterpart of the block above, with identical geometry. Only the tag
        ' letter and the list differ.
        If stazione = Stazioni.Destra Then

            Dim listC As New List(Of Windows.UIElement)
            For Each child In canvasPP.Children
                If TypeOf (child) Is Controls.Canvas Then
                    If DirectCast(child, Controls.Canvas).Tag.ToString.Contains("R") Then listC.Add(child)
                End If
            Next
            For Each child In listC
                canvasPP.Children.Remove(child)
            Next

            'Stazione destra
            For pass = 0 To lavorazioneshared.ListaPassRight.Count - 1

                ' The index pass is reused as the tag number, matching ListaPassRight positions.
                Dim Pezzo As WPassepartout
                Pezzo = lavorazioneshared.ListaPassRight(pass)

                Dim myC As New Canvas
                Pezzo.MyCanvas = myC
                myC.Tag = "R" & pass

                myC.Background = New SolidColorBrush(Colors.DarkGray)
                If Pezzo.isBox Then
                    myC.Background = New SolidColorBrush(Colors.Transparent)
                End If

                Pezzo.MyCanvas = myC

                myC.Width = Utility.XVideo(Utility.ConvertUM(Pezzo.UM, Pezzo.Width), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width))
                myC.Height = Utility.YVideoTop(Utility.ConvertUM(Pezzo.UM, Pezzo.Height), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height))
                Panel.SetZIndex(myC, 1)
                canvasPP.Children.Add(myC)
                Canvas.SetLeft(myC, Utility.XVideo(Utility.ConvertUM(Pezzo.UM, Pezzo.Origin.X), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width)))
                Canvas.SetTop(myC, Utility.YVideo(Utility.ConvertUM(Pezzo.UM, Pezzo.Origin.Y), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height)) - Utility.YVideoTop(Utility.ConvertUM(Pezzo.UM, Pezzo.Height), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height)))


                AddHandler myC.MouseLeftButtonUp, AddressOf Me.CanvassinoClick
                AddHandler myC.MouseEnter, AddressOf CanvassinoMouseEnter
                AddHandler myC.MouseLeave, AddressOf CanvassinoMouseLeave
                AddHandler myC.MouseMove, AddressOf CanvassinoMouseMove

                For Each element As PassElement In Pezzo.PassElements
                    element.DrawForCut(myC, Pezzo.Width, Pezzo.Height, Pezzo.isBox, False, Stazioni.Destra)
                Next

                Dim outlR As New System.Windows.Shapes.Rectangle
                outlR.Tag = "L"
                outlR.Width = myC.Width + 1
                outlR.Height = myC.Height + 1

                outlR.Fill = New SolidColorBrush(Colors.Transparent)
                outlR.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                outlR.StrokeThickness = PEN_SIZE
                outlR.ToolTip = Pezzo.Path
                If Pezzo.isBox Then
                    outlR.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim DashS As New DoubleCollection
                    DashS.Add(4)
                    DashS.Add(4)
                    outlR.StrokeDashArray = DashS


                End If
                outlR.IsHitTestVisible = False

                canvasPP.Children.Add(outlR)
                Controls.Canvas.SetLeft(outlR, Utility.XVideo(Utility.ConvertUM(Pezzo.UM, Pezzo.Origin.X), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width)))
                Controls.Canvas.SetTop(outlR, Utility.YVideo(Utility.ConvertUM(Pezzo.UM, Pezzo.Origin.Y), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height)) - Utility.YVideoTop(Utility.ConvertUM(Pezzo.UM, Pezzo.Height), canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height)))
                Panel.SetZIndex(outlR, 2)
            Next
        End If

        ' Every Rectangle child on canvasPP ends up at ZIndex 1000, including the sheet frames and
        ' the outlines set to 2 just above, so they draw over the piece canvases and the cut
        ' lines.
        For Each rect As Windows.UIElement In canvasPP.Children
            If TypeOf (rect) Is Rectangle Then
                Panel.SetZIndex(rect, 1000)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Adds one squaring cut for the clicked piece, but only when that station is in multiple or
    ''' nesting mode. In horizontal mode (optHoriz) it first drops the first horizontal line in the
    ''' station's working list; in vertical mode it drops the first vertical line. So a click
    ''' replaces that cut instead of piling up new ones. The new line starts at the chosen edge of
    ''' the piece and runs to the first remaining line in the list if that line crosses its path,
    ''' otherwise to the sheet edge.
    ''' </summary>
    Private Sub CanvassinoClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        Dim canvas As Canvas
        Dim click As Point
        Dim offset As Double
        Dim pos As Integer = -1
        canvas = DirectCast(sender, Canvas)
        click = e.GetPosition(canvas)
        ' Strips the station letter from the tag and converts the rest to an Integer index. "L3"
        ' gives 3, which then indexes ListaPassLeft or ListaPassRight.
        Dim iPass As Integer = ((DirectCast(sender, Canvas).Tag.ToString)).Replace("L", "").Replace("R", "")

        ' Any tag without "L" is handled as the right station.
        If DirectCast(sender, Canvas).Tag.ToString.Contains("L") Then
            If lavorazioneshared.isMultipla(Stazioni.Sinistra) Or
                lavorazioneshared.isNesting(Stazioni.Sinistra) Then

                ' Horizontal cut on the left station: it starts at the piece's right edge and runs
                ' toward larger X.
                If optHoriz.IsChecked Then

                    ' A line counts as horizontal when its start and end Y are equal. Only the
                    ' first match is removed.
                    For Each Riga As System.Windows.Media.LineGeometry In tmpTagliSquadraSX
                        If Riga.StartPoint.Y = Riga.EndPoint.Y Then
                            pos = tmpTagliSquadraSX.IndexOf(Riga)
                            Exit For
                        End If
                    Next

                    ' The index is looked up after the loop, so nothing is removed while the list
                    ' is being enumerated.
                    If pos <> -1 Then tmpTagliSquadraSX.RemoveAt(pos)

                    Dim ps As WPassepartout
                    ps = lavorazioneshared.ListaPassLeft(iPass)

                    Dim nuovaRiga As New LineGeometry


                    ' Screen Y grows downward, so a click in the lower half of the piece selects
                    ' its bottom edge (origin Y). The upper half selects the top edge (origin Y +
                    ' height).
                    If click.Y > (canvas.Height / 2) Then
                        offset = 0
                    Else
                        offset = Utility.ConvertUM(ps.UM, ps.Height)
                    End If
                    ' Example: a piece at origin (100, 50), 200 wide and 80 high, clicked in its
                    ' lower half gives the start point (300, 50).
                    nuovaRiga.StartPoint = New Point(Utility.ConvertUM(ps.UM, ps.Origin.X) + Utility.ConvertUM(ps.UM, ps.Width), Utility.ConvertUM(ps.UM, ps.Origin.Y) + offset)

                    ' Only item 0 of the list, which after the removal is usually the vertical
                    ' cut, is tested as a stop.
                    If tmpTagliSquadraSX.Count > 0 Then

                        ' The stop applies when that line lies to the right of the start point and
                        ' its Y span covers the cut's Y. The cut then ends at that line's X;
                        ' otherwise it runs to XCartL, the sheet width.
                        If tmpTagliSquadraSX(0).StartPoint.X > nuovaRiga.StartPoint.X And
                            tmpTagliSquadraSX(0).StartPoint.Y <= nuovaRiga.StartPoint.Y And
                            tmpTagliSquadraSX(0).EndPoint.Y >= nuovaRiga.StartPoint.Y Then

                            nuovaRiga.EndPoint = New Point(tmpTagliSquadraSX(0).StartPoint.X, Utility.ConvertUM(ps.UM, ps.Origin.Y) + offset)
                        Else
                            nuovaRiga.EndPoint = New Point(XCartL, Utility.ConvertUM(ps.UM, ps.Origin.Y) + offset)
                        End If
                    Else
                        nuovaRiga.EndPoint = New Point(XCartL, Utility.ConvertUM(ps.UM, ps.Origin.Y) + offset)
                    End If


                    tmpTagliSquadraSX.Add(nuovaRiga)
                    '==================================VERTICALE==================================
                Else
                    'se esiste un cammino già disegnato sulla stessa coordinata lo cancello
                    For Each Riga As System.Windows.Media.LineGeometry In tmpTagliSquadraSX
                        ' Vertical cut on the left station: the first line with equal start and
                        ' end X is replaced.
                        If Riga.StartPoint.X = Riga.EndPoint.X Then
                            pos = tmpTagliSquadraSX.IndexOf(Riga)
                            Exit For
                        End If
                    Next

                    If pos <> -1 Then tmpTagliSquadraSX.RemoveAt(pos)

                    Dim ps As WPassepartout
                    ps = lavorazioneshared.ListaPassLeft(iPass)

                    Dim nuovaRiga As New LineGeometry



                    ' The left half of the piece selects its left edge (offset 0); the right half
                    ' adds the piece width to reach the right edge.
                    If click.X < (canvas.Width / 2) Then
                        offset = 0
                    Else
                        offset = Utility.ConvertUM(ps.UM, ps.Width)
                    End If
                    ' The vertical cut starts at the top edge of the piece (origin Y + height) and
                    ' runs toward larger Y.
                    nuovaRiga.StartPoint = New Point(Utility.ConvertUM(ps.UM, ps.Origin.X) + offset, Utility.ConvertUM(ps.UM, ps.Origin.Y) + Utility.ConvertUM(ps.UM, ps.Height))

                    If tmpTagliSquadraSX.Count > 0 Then

                        ' It stops at the first list line if that line lies above the start point
                        ' and its X span covers the cut's X. Otherwise it runs to YCartL, the
                        ' sheet height.
                        If tmpTagliSquadraSX(0).StartPoint.Y > nuovaRiga.StartPoint.Y And
                            tmpTagliSquadraSX(0).StartPoint.X <= nuovaRiga.StartPoint.X And
                            tmpTagliSquadraSX(0).EndPoint.X >= nuovaRiga.StartPoint.X Then

                            nuovaRiga.EndPoint = New Point(Utility.ConvertUM(ps.UM, ps.Origin.X) + offset, tmpTagliSquadraSX(0).StartPoint.Y)
                        Else
                            nuovaRiga.EndPoint = New Point(Utility.ConvertUM(ps.UM, ps.Origin.X) + offset, YCartL)
                        End If
                    Else
                        nuovaRiga.EndPoint = New Point(Utility.ConvertUM(ps.UM, ps.Origin.X) + offset, YCartL)
                    End If

                    tmpTagliSquadraSX.Add(nuovaRiga)
                    '=======================================================================

                End If

                ' Only the left lines are redrawn, as the right list has not changed.
                RedrawTagli(Stazioni.Sinistra)

            End If
        Else

            ' Right station: horizontal cuts run toward smaller X, from the piece's left edge
            ' toward the sheet's left edge.
            If lavorazioneshared.isMultipla(Stazioni.Destra) Or
                lavorazioneshared.isNesting(Stazioni.Destra) Then

                ' Same replace-the-first-horizontal-line rule as on the left, applied to
                ' tmpTagliSquadraDX.
                If optHoriz.IsChecked Then
                    For Each Riga As System.Windows.Media.LineGeometry In tmpTagliSquadraDX
                        If Riga.StartPoint.Y = Riga.EndPoint.Y Then
                            pos = tmpTagliSquadraDX.IndexOf(Riga)
                            Exit For
                        End If
                    Next

                    If pos <> -1 Then tmpTagliSquadraDX.RemoveAt(pos)

                    Dim ps As WPassepartout
                    ps = lavorazioneshared.ListaPassRight(iPass)

                    Dim nuovaRiga As New LineGeometry



                    If click.Y > (canvas.Height / 2) Then
                        offset = 0
                    Else
                        offset = Utility.ConvertUM(ps.UM, ps.Height)
                    End If
                    ' The start point uses the piece's left edge (origin X, with no width added),
                    ' unlike the left station.
                    nuovaRiga.StartPoint = New Point(Utility.ConvertUM(ps.UM, ps.Origin.X), Utility.ConvertUM(ps.UM, ps.Origin.Y) + offset)

                    If tmpTagliSquadraDX.Count > 0 Then

                        ' The stop test is mirrored: the existing line must lie to the left of the
                        ' start point.
                        If tmpTagliSquadraDX(0).StartPoint.X < nuovaRiga.StartPoint.X And
                            tmpTagliSquadraDX(0).StartPoint.Y <= nuovaRiga.StartPoint.Y And
                            tmpTagliSquadraDX(0).EndPoint.Y >= nuovaRiga.StartPoint.Y Then

                            nuovaRiga.EndPoint = New Point(tmpTagliSquadraDX(0).StartPoint.X, Utility.ConvertUM(ps.UM, ps.Origin.Y) + offset)
                        Else
                            ' Without a stop, the cut ends at the right sheet's left edge,
                            ' X_ZeroPezzoDX − XCartR, the same value used to place the sheet frame
                            ' on load.
                            nuovaRiga.EndPoint = New Point(Utility.ConvertUM("mm", Lavorazioneshared.Machine.X_ZeroPezzoDX) - XCartR, Utility.ConvertUM(ps.UM, ps.Origin.Y) + offset)
                        End If
                    Else
                        nuovaRiga.EndPoint = New Point(Utility.ConvertUM("mm", Lavorazioneshared.Machine.X_ZeroPezzoDX) - XCartR, Utility.ConvertUM(ps.UM, ps.Origin.Y) + offset)
                    End If

                    tmpTagliSquadraDX.Add(nuovaRiga)
                Else
                    '==============================VERTICALE==============================
                    'se esiste un cammino già disegnato sulla stessa coordinata lo cancello
                    For Each Riga As System.Windows.Media.LineGeometry In tmpTagliSquadraDX
                        ' Vertical cut on the right station: it starts at the piece's top edge and
                        ' runs upward.
                        If Riga.StartPoint.X = Riga.EndPoint.X Then
                            pos = tmpTagliSquadraDX.IndexOf(Riga)
                            Exit For
                        End If
                    Next

                    If pos <> -1 Then tmpTagliSquadraDX.RemoveAt(pos)

                    Dim ps As WPassepartout
                    ps = lavorazioneshared.ListaPassRight(iPass)

                    Dim nuovaRiga As New LineGeometry



                    ' The same half-width rule as on the left picks the left or right edge of the
                    ' piece.
                    If click.X < (canvas.Width / 2) Then
                        offset = 0
                    Else
                        offset = Utility.ConvertUM(ps.UM, ps.Width)
                    End If
                    nuovaRiga.StartPoint = New Point(Utility.ConvertUM(ps.UM, ps.Origin.X) + offset, Utility.ConvertUM(ps.UM, ps.Origin.Y) + Utility.ConvertUM(ps.UM, ps.Height))

                    If tmpTagliSquadraDX.Count > 0 Then

                        ' The X span check is reversed compared with the left station, because
                        ' horizontal cuts here start at the larger X and end at the smaller one.
                        If tmpTagliSquadraDX(0).StartPoint.Y > nuovaRiga.StartPoint.Y And
                            tmpTagliSquadraDX(0).StartPoint.X >= nuovaRiga.StartPoint.X And
                            tmpTagliSquadraDX(0).EndPoint.X <= nuovaRiga.StartPoint.X Then

                            nuovaRiga.EndPoint = New Point(Utility.ConvertUM(ps.UM, ps.Origin.X) + offset, tmpTagliSquadraDX(0).StartPoint.Y)
                        Else
                            nuovaRiga.EndPoint = New Point(Utility.ConvertUM(ps.UM, ps.Origin.X) + offset, YCartR)
                        End If
                    Else
                        nuovaRiga.EndPoint = New Point(Utility.ConvertUM(ps.UM, ps.Origin.X) + offset, YCartR)
                    End If

                    tmpTagliSquadraDX.Add(nuovaRiga)
                    '=====================================================================
                End If

                ' Redraws only the right station's lines.
                RedrawTagli(Stazioni.Destra)

            End If
        End If
    End Sub
    ''' <summary>
    ''' Closes without copying the working lists, so the shared cut lists keep their previous
    ''' contents.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Replaces the shared lists' contents with the working lists, in the same order, then closes.
    ''' The ordering matters because the click logic tests item 0 as a stop.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdOK.Click
        lavorazioneshared.lstTagliSquadraSX.Clear()
        For i = 0 To tmpTagliSquadraSX.Count - 1
            lavorazioneshared.lstTagliSquadraSX.Add(tmpTagliSquadraSX(i))
        Next
        lavorazioneshared.lstTagliSquadraDX.Clear()
        For i = 0 To tmpTagliSquadraDX.Count - 1
            lavorazioneshared.lstTagliSquadraDX.Add(tmpTagliSquadraDX(i))

        Next
        Me.Close()
    End Sub
    ''' <summary>
    ''' Clears both stations' working cuts and redraws. Nothing reaches the shared lists unless OK
    ''' is pressed afterwards.
    ''' </summary>
    Private Sub cmdErase_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdErase.Click

        tmpTagliSquadraDX.Clear()
        tmpTagliSquadraSX.Clear()

        RedrawTagli(Stazioni.Sinistra)
        RedrawTagli(Stazioni.Destra)

    End Sub

    ''' <summary>
    ''' Removes the station's old Line children and draws one Line per LineGeometry in its working
    ''' list, converting machine coordinates to canvas pixels. The "TL"/"TR" tags contain "L"/"R",
    ''' which is how the next redraw finds them.
    ''' </summary>
    Private Sub RedrawTagli(ByVal Stazione As Stazioni)

        If Stazione = Stazioni.Sinistra Then
            Dim listC As New List(Of Windows.UIElement)
            ' Matches are collected first and removed afterwards, so canvasPP.Children is not
            ' changed during its own enumeration.
            For Each child As Windows.UIElement In canvasPP.Children
                If TypeOf (child) Is Line Then
                    If DirectCast(child, Line).Tag.ToString.Contains("L") Then listC.Add(child)
                End If
            Next
            For Each child In listC
                canvasPP.Children.Remove(child)
            Next

            'disegno le righe
            For Each Riga As System.Windows.Media.LineGeometry In tmpTagliSquadraSX


                ' The tag must keep the station letter, or this line would never be removed on
                ' later redraws.
                Dim linea As New Line
                linea.Tag = "TL"

                ' Start and end points go through XVideo/YVideo like piece origins, so lines line
                ' up with the piece edges drawn by RedrawAllPass.
                linea.X1 = XVideo(Riga.StartPoint.X, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width))
                linea.Y1 = YVideo(Riga.StartPoint.Y, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height))
                linea.X2 = XVideo(Riga.EndPoint.X, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width))
                linea.Y2 = YVideo(Riga.EndPoint.Y, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height))

                linea.Fill = New SolidColorBrush(Colors.Transparent)
                linea.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                linea.StrokeThickness = PEN_SIZE
                linea.IsHitTestVisible = False
                canvasPP.Children.Add(linea)
                Panel.SetZIndex(linea, 2)
            Next

        End If

        ' Right-station counterpart: removes Lines whose tag contains "R" and redraws
        ' tmpTagliSquadraDX.
        If Stazione = Stazioni.Destra Then
            Dim listC As New List(Of Windows.UIElement)
            For Each child As Windows.UIElement In canvasPP.Children
                If TypeOf (child) Is Line Then
                    If DirectCast(child, Line).Tag.ToString.Contains("R") Then listC.Add(child)
                End If
            Next
            For Each child In listC
                canvasPP.Children.Remove(child)
            Next
            'disegno le righe
            For Each Riga As System.Windows.Media.LineGeometry In tmpTagliSquadraDX

                Dim linea As New Line
                linea.Tag = "TR"

                linea.X1 = XVideo(Riga.StartPoint.X, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width))
                linea.Y1 = YVideo(Riga.StartPoint.Y, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height))
                linea.X2 = XVideo(Riga.EndPoint.X, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Width))
                linea.Y2 = YVideo(Riga.EndPoint.Y, canvasPP, Utility.ConvertUM("mm", Lavorazioneshared.Machine.Dimensione.Height))

                linea.Fill = New SolidColorBrush(Colors.Transparent)
                linea.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                linea.StrokeThickness = PEN_SIZE
                linea.IsHitTestVisible = False
                canvasPP.Children.Add(linea)
                Panel.SetZIndex(linea, 2)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Adds a 5×5 yellow marker tagged "PR" on the piece corner where a click would start a cut. It
    ''' uses the same half-of-piece rules as CanvassinoClick, so the operator sees which edge will
    ''' be chosen before clicking.
    ''' </summary>
    Private Sub CanvassinoMouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim pr As New Rectangle
        Dim canvas As Canvas
        canvas = DirectCast(sender, Canvas)

        ' The "PR" tag is how CanvassinoMouseMove finds this marker and CanvassinoMouseLeave
        ' removes it.
        pr.Tag = "PR"
        pr.Width = 5
        pr.Height = 5
        pr.Fill = New SolidColorBrush(Colors.Yellow)
        pr.Stroke = New SolidColorBrush(Colors.Yellow)
        pr.StrokeThickness = PEN_SIZE
        pr.IsHitTestVisible = False
        canvasPP.Children.Add(pr)

        Dim click As Point
        Dim offsetX, offsetY As Double

        ' The position is relative to the piece canvas, so it can be compared with half the
        ' piece's width or height.
        click = e.GetPosition(canvas)
        ' Horizontal mode: left-station pieces mark their right edge and right-station pieces
        ' their left edge, matching where horizontal cuts start on each station. The lower or
        ' upper half of the piece picks bottom or top.
        If optHoriz.IsChecked Then

            If (DirectCast(sender, Canvas).Tag.ToString.Contains("L")) Then
                If click.Y > (canvas.Height / 2) Then

                    offsetX = Controls.Canvas.GetLeft(canvas) + canvas.Width - 2
                    offsetY = Controls.Canvas.GetTop(canvas) + canvas.Height - 2
                Else

                    offsetX = Controls.Canvas.GetLeft(canvas) + canvas.Width - 2
                    offsetY = Controls.Canvas.GetTop(canvas) - 2
                End If

            Else
                If click.Y > (canvas.Height / 2) Then

                    offsetX = Controls.Canvas.GetLeft(canvas) - 2
                    offsetY = Controls.Canvas.GetTop(canvas) + canvas.Height - 2
                Else

                    offsetX = Controls.Canvas.GetLeft(canvas) - 2
                    offsetY = Controls.Canvas.GetTop(canvas) - 2
                End If
            End If




            Controls.Canvas.SetTop(pr, offsetY)
            Controls.Canvas.SetLeft(pr, offsetX)

        Else
            ' Vertical mode marks the top corners, where vertical cuts start. The − 2 offsets
            ' roughly centre the 5-pixel marker on the corner.
            If click.X > (canvas.Width / 2) Then

                offsetX = Controls.Canvas.GetLeft(canvas) + canvas.Width - 2
                offsetY = Controls.Canvas.GetTop(canvas) - 2
            Else

                offsetX = Controls.Canvas.GetLeft(canvas) - 2
                offsetY = Controls.Canvas.GetTop(canvas) - 2
            End If

            Controls.Canvas.SetTop(pr, offsetY)
            Controls.Canvas.SetLeft(pr, offsetX)

        End If
        Panel.SetZIndex(pr, 1000)
    End Sub
    ''' <summary>
    ''' Removes the marker when the pointer leaves a piece.
    ''' </summary>
    Private Sub CanvassinoMouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' The loop stops right after Remove, so enumeration does not go on over a changed
        ' collection. Only the first "PR" child is removed.
        For Each par In canvasPP.Children
            If par.tag = "PR" Then
                canvasPP.Children.Remove(par)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Moves the existing "PR" marker as the pointer crosses the middle of the piece. The placement
    ''' rules duplicate CanvassinoMouseEnter and must be kept in step with it and with
    ''' CanvassinoClick.
    ''' </summary>
    Private Sub CanvassinoMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim pr As Rectangle
        Dim canvas As Canvas
        canvas = DirectCast(sender, Canvas)

        ' Looks the marker up on each move instead of keeping a field, since MouseEnter creates a
        ' new one every time.
        For Each par In canvasPP.Children
            If par.tag = "PR" Then
                pr = par
                Exit For
            End If
        Next
        Dim offsetX, offsetY As Double
        Dim click As Point
        click = e.GetPosition(canvas)

        ' The same corner choice as in MouseEnter: horizontal mode depends on the station letter
        ' and the vertical half, vertical mode on the horizontal half.
        If optHoriz.IsChecked Then

            If (DirectCast(sender, Canvas).Tag.ToString.Contains("L")) Then
                If click.Y > (canvas.Height / 2) Then

                    offsetX = Controls.Canvas.GetLeft(canvas) + canvas.Width - 2
                    offsetY = Controls.Canvas.GetTop(canvas) + canvas.Height - 2
                Else

                    offsetX = Controls.Canvas.GetLeft(canvas) + canvas.Width - 2
                    offsetY = Controls.Canvas.GetTop(canvas) - 2
                End If

            Else
                If click.Y > (canvas.Height / 2) Then

                    offsetX = Controls.Canvas.GetLeft(canvas) - 2
                    offsetY = Controls.Canvas.GetTop(canvas) + canvas.Height - 2
                Else

                    offsetX = Controls.Canvas.GetLeft(canvas) - 2
                    offsetY = Controls.Canvas.GetTop(canvas) - 2
                End If
            End If


            Controls.Canvas.SetTop(pr, offsetY)
            Controls.Canvas.SetLeft(pr, offsetX)

        Else
            If click.X > (canvas.Width / 2) Then

                offsetX = Controls.Canvas.GetLeft(canvas) + canvas.Width - 2
                offsetY = Controls.Canvas.GetTop(canvas) - 2
            Else

                offsetX = Controls.Canvas.GetLeft(canvas) - 2
                offsetY = Controls.Canvas.GetTop(canvas) - 2
            End If


            Controls.Canvas.SetTop(pr, offsetY)
            Controls.Canvas.SetLeft(pr, offsetX)

        End If
    End Sub
End Class
