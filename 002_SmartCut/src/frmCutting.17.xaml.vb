' Draws the working pool and its mats for the left or right station onto canvasPP, and handles the
' button that acknowledges clamps to be lowered. For each mat, RedrawPool creates a child Canvas
' and stores it on the mat. It converts the mat's machine position and size to screen values with
' XVideo, YVideo and YVideoTop, then adds a non-clickable outline rectangle above it and lets each
' PassElement draw into the child canvas. On the right station the list is first sorted and each
' origin is saved in OriginalOrigin. Origins are then rewritten relative to X_ZeroPezzoDX, and
' mats lying inside another mat keep their X offset from it.
Imports VStudioClass.EnumClass
Imports VStudioWDLL
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class frmCutting
    Inherits System.Windows.Window


#Region " Disegna Pool "

    ''' <summary>
    ''' Stazione_Sinistra takes the left branch; any other value takes the right branch. Both
    ''' branches tag every shape they create with "L" or "R" for their station.
    ''' </summary>
    Private Sub RedrawPool(ByVal Stazione As Stazioni)
        If Stazione = Stazioni.Stazione_Sinistra Then
            VerificaCongruenzaLayer()

            'Disegna le proprietà generali
            Dim rectPool As New Rectangle
            rectPool.Tag = "L"
            ' WPool sizes go to XVideo and YVideoTop unconverted, while mat sizes below first pass
            ' through ConvertUM with the mat's own unit.
            rectPool.Width = XVideo(LavorazioneShared.WPool.Widht, canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
            rectPool.Height = YVideoTop(LavorazioneShared.WPool.Height, canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
            rectPool.Fill = New SolidColorBrush(System.Windows.Media.Colors.Transparent)
            rectPool.Stroke = New SolidColorBrush(System.Windows.Media.Colors.Blue)
            rectPool.StrokeThickness = LavorazioneShared.PEN_SIZE
            canvasPP.Children.Add(rectPool)
            ' The top edge is placed at the screen Y of the pool's height, matching how mats below
            ' use YVideo of their upper coordinate.
            Canvas.SetTop(rectPool, YVideo(LavorazioneShared.WPool.Height, canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
            Canvas.SetLeft(rectPool, XVideo(0, canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))

            Dim c As Canvas
            Dim rectPoolPass As Rectangle
            For Each item As WPassepartout In LavorazioneShared.ListaPassLeft
                c = New Canvas
                ' The mat keeps this canvas as its drawing surface, and its PassElements draw into
                ' it at the end of the loop.
                item.MyCanvas = c
                c.Tag = "L"
                ' The tooltip is the mat's path, or "Untitled" when the path is blank, with "
                ' (Float Mat)" appended for float mats.
                If (item.Path.Trim <> "") Then
                    c.ToolTip = item.Path
                Else
                    c.ToolTip = "Untitled"
                End If
                If item.isFloat Then
                    c.ToolTip = c.ToolTip & " (Float Mat)"
                End If

                c.Background = New SolidColorBrush(System.Windows.Media.Colors.DarkGray)
                ' Box mats get a transparent background, so only their dashed outline shows.
                If item.isBox Then
                    c.Background = New SolidColorBrush(System.Windows.Media.Colors.Transparent)
                End If

                item.MyCanvas = c

                c.Width = XVideo(ConvertUM(item.UM, item.Width), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                c.Height = YVideoTop(ConvertUM(item.UM, item.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                ' The mat canvas sits at Z 1 and its outline at Z 2, so the outline is drawn over
                ' the mat.
                Panel.SetZIndex(c, 1)

                canvasPP.Children.Add(c)
                Canvas.SetLeft(c, XVideo(ConvertUM(item.UM, item.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                ' Top is the screen Y of the origin minus the mat's screen height, so the canvas
                ' extends upward on screen from the origin point.
                Canvas.SetTop(c, YVideo(ConvertUM(item.UM, item.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(item.UM, item.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                rectPoolPass = New Rectangle
                rectPoolPass.Tag = "L"
                ' The outline ignores hit testing, so the mouse reaches the mat canvas underneath,
                ' which carries the tooltip.
                rectPoolPass.IsHitTestVisible = False

                ' The outline is one unit larger than the canvas in each direction.
                rectPoolPass.Width = c.Width + 1
                rectPoolPass.Height = c.Height + 1
                rectPoolPass.Fill = New SolidColorBrush(System.Windows.Media.Colors.Transparent)
                ' "#89000000" is ARGB: black with alpha 0x89 (137 of 255), so the outline is a
                ' translucent black.
                rectPoolPass.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                rectPoolPass.StrokeThickness = LavorazioneShared.PEN_SIZE

                ' For box mats, the dash array 4,4 gives dashes and gaps each four stroke
                ' thicknesses long.
                If item.isBox Then
                    rectPoolPass.Stroke = New SolidColorBrush(System.Windows.Media.Colors.Gray)
                    Dim d As New DoubleCollection
                    d.Add(4)
                    d.Add(4)
                    rectPoolPass.StrokeDashArray = d
                End If

                canvasPP.Children.Add(rectPoolPass)
                Canvas.SetLeft(rectPoolPass, XVideo(ConvertUM(item.UM, item.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(rectPoolPass, YVideo(ConvertUM(item.UM, item.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(item.UM, item.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                Panel.SetZIndex(rectPoolPass, 2)

                For Each iitem As PassElement In item.PassElements
                    ' The mat's width and height are passed in its own unit, not converted to
                    ' screen values.
                    iitem.DrawForCut(c, item.Width, item.Height, item.isBox, False, Stazione)
                Next

            Next

        Else '**** Stazione Destra ****


            VerificaCongruenzaLayer()
            'Disegna le proprietà generali
            Dim rectPool As New Rectangle
            rectPool.Tag = "R"
            rectPool.Width = XVideo(LavorazioneShared.WPool.Widht, canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
            rectPool.Height = YVideoTop(LavorazioneShared.WPool.Height, canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
            rectPool.Fill = New SolidColorBrush(System.Windows.Media.Colors.Transparent)
            rectPool.Stroke = New SolidColorBrush(System.Windows.Media.Colors.Blue)
            rectPool.StrokeThickness = LavorazioneShared.PEN_SIZE
            canvasPP.Children.Add(rectPool)
            Canvas.SetTop(rectPool, YVideo(LavorazioneShared.WPool.Height, canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
            ' The left edge is X_ZeroPezzoDX minus the pool width, so the pool's right edge sits
            ' on the right station's zero point.
            Canvas.SetLeft(rectPool, XVideo(ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX) - (LavorazioneShared.WPool.Widht), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))

            ' In mode "N", the sort by CodNesting ascending puts each parent (code n-1) before its
            ' children (code n). This order matters because a child reads its parent's already
            ' rewritten Origin. Otherwise mats are sorted by area and reversed, so areas 100, 400,
            ' 250 become 400, 250, 100.
            If LavorazioneShared.VSettings.NestingMode = "N" Then
                LavorazioneShared.ListaPassRight.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout) ui1.CodNesting.CompareTo(ui2.CodNesting))
            Else
                LavorazioneShared.ListaPassRight.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout) (ui1.Width * ui1.Height).CompareTo(ui2.Width * ui2.Height))
                LavorazioneShared.ListaPassRight.Reverse()
            End If

            For Each item As WPassepartout In LavorazioneShared.ListaPassRight
                ' Origins are saved before any is changed, so every containment test below uses
                ' the original layout no matter which mats have already moved.
                item.OriginalOrigin = New Point(item.Origin.X, item.Origin.Y)
            Next

            Dim c As Canvas
            Dim rectPoolPass As Rectangle
            For Each item As WPassepartout In LavorazioneShared.ListaPassRight

                c = New Canvas
                item.MyCanvas = c
                c.Tag = "R"
                If (item.Path.Trim <> "") Then
                    c.ToolTip = item.Path
                Else
                    c.ToolTip = "Untitled"
                End If
                If item.isFloat Then
                    c.ToolTip = c.ToolTip & " (Float Mat)"
                End If

                c.Background = New SolidColorBrush(System.Windows.Media.Colors.DarkGray)
                If item.isBox Then
                    c.Background = New SolidColorBrush(System.Windows.Media.Colors.Transparent)
                End If

                item.MyCanvas = c

                c.Width = XVideo(ConvertUM(item.UM, item.Width), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                c.Height = YVideoTop(ConvertUM(item.UM, item.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                Panel.SetZIndex(c, 1)
                canvasPP.Children.Add(c)

                If LavorazioneShared.VSettings.NestingMode = "N" Then
                    ' A nested mat looks for a mat one nesting level up whose original rectangle
                    ' contains its original origin, and keeps its X offset from it. Example:
                    ' parent at X 100, width 500, X0 2000 moves to 2000-100-500 = 1400. A child at
                    ' 150 then goes to 1400+50 = 1450. If no candidate contains it, Origin stays
                    ' unchanged.
                    If (item.CodNesting <> 0) Then
                        For Each item2 As WPassepartout In LavorazioneShared.ListaPassRight
                            If item2.CodNesting = item.CodNesting - 1 Then

                                Dim rect As New Rect(item2.OriginalOrigin.X, item2.OriginalOrigin.Y, item2.Width, item2.Height)
                                If rect.Contains(item.OriginalOrigin) = True Then
                                    item.Origin = New Point(item2.Origin.X + (item.Origin.X - item2.OriginalOrigin.X), item.Origin.Y)
                                    Exit For
                                End If

                            End If
                        Next
                    Else
                        ' A top-level mat is mirrored about X0: new left = X0 - old X - width, so
                        ' its right edge lands at X0 - old X. Y is kept.
                        item.Origin = New Point(ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX) - item.Origin.X - item.Width, item.Origin.Y)
                    End If

                Else
                    ' This margin is 0.3 mm converted into the current unit and shrinks the
                    ' containment area below.
                    Dim distance As Double = ConvertUM("mm", 0.3)
                    If (item.CodNesting <> 0) Then
                        For Each item2 As WPassepartout In LavorazioneShared.ListaPassRight
                            If item2.CodNesting = item.CodNesting - 1 Then

                                Dim rect As New Rect(item2.OriginalOrigin.X, item2.OriginalOrigin.Y, item2.Width, item2.Height)
                                If rect.Contains(item.OriginalOrigin) = True Then
                                    item.Origin = New Point(item2.Origin.X + (item.Origin.X - item2.OriginalOrigin.X), item.Origin.Y)
                                    Exit For
                                End If

                            End If
                        Next
                    Else
                        ' A non-box top-level mat first checks whether it lies inside another
                        ' top-level mat (excluding itself). If so, it follows that mat's move.
                        ' item2.Origin is read as it stands, so the result depends on whether
                        ' item2 was already moved in this loop; the descending-area sort puts
                        ' larger mats earlier.
                        If Not item.isBox Then
                            Dim trovatoPassFisso As Boolean = False
                            For Each item2 As WPassepartout In LavorazioneShared.ListaPassRight
                                If item2.CodNesting = 0 And item2 Is item = False Then
                                    ' Example with distance 0.3: item2 at (100,50) sized 200x100
                                    ' gives a test area from X 99.7 to 299.4 and Y 50.3 to 150.
                                    Dim rect As New Rect(item2.OriginalOrigin.X - distance, item2.OriginalOrigin.Y + distance, item2.Width - distance, item2.Height - distance)
                                    If rect.Contains(item.OriginalOrigin) = True Then
                                        item.Origin = New Point(item2.Origin.X + (item.Origin.X - item2.OriginalOrigin.X), item.Origin.Y)
                                        trovatoPassFisso = True
                                        Exit For
                                    End If
                                End If
                            Next
                            ' With no container found, the mat is mirrored like any top-level mat.
                            If Not trovatoPassFisso Then item.Origin = New Point(ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX) - item.Origin.X - item.Width, item.Origin.Y)
                        Else
                            ' Box mats are never treated as contained and are always mirrored.
                            item.Origin = New Point(ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX) - item.Origin.X - item.Width, item.Origin.Y)
                        End If
                    End If
                End If

                ' Positioning happens only after Origin has been rewritten, so canvas and outline
                ' use the station's final coordinates.
                Canvas.SetLeft(c, XVideo(ConvertUM(item.UM, item.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(c, YVideo(ConvertUM(item.UM, item.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(item.UM, item.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                rectPoolPass = New Rectangle
                rectPoolPass.Tag = "R"
                rectPoolPass.IsHitTestVisible = False


                rectPoolPass.Width = c.Width + 1
                rectPoolPass.Height = c.Height + 1
                rectPoolPass.Fill = New SolidColorBrush(System.Windows.Media.Colors.Transparent)
                rectPoolPass.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                rectPoolPass.StrokeThickness = LavorazioneShared.PEN_SIZE

                If item.isBox Then
                    rectPoolPass.Stroke = New SolidColorBrush(System.Windows.Media.Colors.Gray)
                    Dim d As New DoubleCollection
                    d.Add(4)
                    d.Add(4)
                    rectPoolPass.StrokeDashArray = d
                End If

                canvasPP.Children.Add(rectPoolPass)
                Canvas.SetLeft(rectPoolPass, XVideo(ConvertUM(item.UM, item.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(rectPoolPass, YVideo(ConvertUM(item.UM, item.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(item.UM, item.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                Panel.SetZIndex(rectPoolPass, 2)

                For Each iitem As PassElement In item.PassElements
                    iitem.DrawForCut(c, item.Width, item.Height, item.isBox, False, Stazione)
                Next
            Next

        End If

    End Sub

#End Region

    ''' <summary>
    ''' The flag is cleared every time, but the QR-related steps run only when VSettings exists and
    ''' ImportDaBarQRCodeParlante is set.
    ''' </summary>
    Private Sub cmdOkAbb_Click(sender As Object, e As RoutedEventArgs) Handles cmdOkAbb.Click

        LavorazioneShared.BloccaggiDaAbbassare = False

        If LavorazioneShared.VSettings IsNot Nothing Then
            If LavorazioneShared.VSettings.ImportDaBarQRCodeParlante Then
                If Lav IsNot Nothing Then
                    ' Lav is reset only when it exists.
                    Lav.ResetBloccaggiDaAbbassare()
                End If
                SetActiveMessageGrid(TabItemMessLav)
                ' DoEvents on the window's Dispatcher runs before and after focusing txtQR, so the
                ' tab switch is processed before the focus request and the focus change before the
                ' handler ends.
                DoEvents(Me.Dispatcher)
                txtQR.Focus()
                DoEvents(Me.Dispatcher)
                ' The click is marked handled only in the QR branch, which stops the routed event
                ' from travelling further up the tree.
                e.Handled = True
            End If
        End If

    End Sub

End Class
