' Shows a scaled preview of every WPassepartout in LavorazioneShared.WPool. The same window lets
' the user change the labels, export the view as a PNG and choose the cutting stations. On load it
' sets the station checkboxes from machine settings, fits CanvasPP to the pool's aspect ratio and
' places four rulers around it. Disegna then rebuilds every shape from ListaWPassDef. Label
' controls redraw the whole canvas, but only after AtLoad is cleared, so control changes made
' during load cause no early drawing. cmdCut leaves its result in CutPool and stations before
' closing.
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Media.Imaging

Imports MyTextBox.MyRulerLav
Imports Microsoft.Win32
Imports System.Windows.Media
Imports VStudioClass
Public Class frmPoolPreview
    ''' <summary>
    ''' Stays True until the Loaded handler finishes. The event handlers check it so that setting
    ''' controls during setup does not redraw before the canvas is sized.
    ''' </summary>
    Dim AtLoad As Boolean = True
    ''' <summary>
    ''' Set only by cmdCut_Click. It stays False when the window is closed any other way.
    ''' </summary>
    Public CutPool As Boolean = False
    ''' <summary>
    ''' Station letters built at cut time, such as "L", "R" or "LR". Letters are appended to
    ''' whatever the field already holds.
    ''' </summary>
    Public stations As String

    Private Sub frmCutInterface_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
        ' With one station and no virtual second station, the side checkboxes are hidden. When
        ' settings restrict work to one side, that side is forced checked and the choice is hidden
        ' too.
        If LavorazioneShared.Machine.Stations = 1 And VSettings.Virtual2Stations = False Then
            chkLeft.Visibility = Windows.Visibility.Hidden
            chkRight.Visibility = Windows.Visibility.Hidden
        ElseIf LavorazioneShared.VSettings.UsaSoloStazione <> EnumClass.Stazioni.Entrambe Then
            If LavorazioneShared.VSettings.UsaSoloStazione = EnumClass.Stazioni.SX Then
                chkRight.IsChecked = False
                chkLeft.IsChecked = True
            Else
                chkRight.IsChecked = True
                chkLeft.IsChecked = False
            End If
            chkRight.Visibility = Windows.Visibility.Hidden
            chkLeft.Visibility = Windows.Visibility.Hidden
        End If
        ' Setting the index fires SelectionChanged, which is ignored because AtLoad is still True.
        ' The combo must hold at least six items.
        cboDimLabel.SelectedIndex = 5
        If LavorazioneShared.WPool.matStylus = True Then
            chkLabel.IsChecked = False
        End If
        ' Sizing must come first, because Disegna positions everything against CanvasPP's final
        ' Width and Height.
        CalcolaCanvasSize()
        Disegna()
        AtLoad = False
    End Sub

    Private Sub CalcolaCanvasSize()
        Try
            'Facendo un rapporto best fit sul canvas 
            Dim h As Double = CanvasPP.Width / CanvasPP.Height
            Dim w As Double = LavorazioneShared.WPool.Widht / LavorazioneShared.WPool.Height
            If h > w Then
                CanvasPP.Width = CanvasPP.Height * w
            Else
                CanvasPP.Height = CanvasPP.Width / w
            End If
            'Poi mettendo i righelli
            'RULER - SX/////////////////////////////////////////////////////////////////////////////////////////////////////////////
            CanvasPP.InvalidateMeasure()
            CanvasPP.InvalidateArrange()
            CanvasPP.InvalidateVisual()
            CanvasPP.InvalidateArrange()
            CanvasPP.InvalidateMeasure()
            CanvasPP.InvalidateVisual()
            ' The canvas is centred in grdRighelli. With a grid 1000 wide and a canvas 800 wide,
            ' the canvas starts at 100, and the left ruler is placed 30 further left, at 70.
            Dim XL As Double = (grdRighelli.ActualWidth - CanvasPP.Width) / 2 - 30
            Dim YL As Double = (grdRighelli.ActualHeight - CanvasPP.Height) / 2
            leftRuler.Height = CanvasPP.Height
            leftRuler.RealHeight = LavorazioneShared.WPool.Height
            leftRuler.Position = "L"
            leftRuler.UM = LavorazioneShared.VSettings.UM
            leftRuler.Margin = New Thickness(XL, YL, 0, 0)
            leftRuler.UpdateVisual()
            'RULER - B/////////////////////////////////////////////////////////////////////////////////////////////////////////////
            Dim XB As Double = (grdRighelli.ActualWidth - CanvasPP.Width) / 2
            ' YB is the canvas's bottom edge, so the bottom ruler starts where the canvas ends.
            Dim YB As Double = grdRighelli.ActualHeight - (grdRighelli.ActualHeight - CanvasPP.Height) / 2
            BottomRuler.Width = CanvasPP.Width
            BottomRuler.RealWidth = LavorazioneShared.WPool.Widht
            BottomRuler.Position = "B"
            BottomRuler.UM = LavorazioneShared.VSettings.UM
            BottomRuler.Margin = New Thickness(XB, YB, 0, 0)
            BottomRuler.UpdateVisual()
            'RULER - T/////////////////////////////////////////////////////////////////////////////////////////////////////////////
            Dim XT As Double = (grdRighelli.ActualWidth - CanvasPP.Width) / 2
            ' Subtracting TopRuler.Height makes the top ruler end exactly at the canvas's top
            ' edge.
            Dim YT As Double = (grdRighelli.ActualHeight - CanvasPP.Height) / 2 - TopRuler.Height
            TopRuler.Width = CanvasPP.Width
            TopRuler.RealWidth = LavorazioneShared.WPool.Widht
            TopRuler.Position = "T"
            TopRuler.UM = LavorazioneShared.VSettings.UM
            TopRuler.Margin = New Thickness(XT, YT, 0, 0)
            TopRuler.UpdateVisual()
            'RULER - R/////////////////////////////////////////////////////////////////////////////////////////////////////////////
            Dim XR As Double = grdRighelli.ActualWidth - (grdRighelli.ActualWidth - CanvasPP.Width) / 2
            Dim YR As Double = YL
            rightRuler.Height = CanvasPP.Height
            rightRuler.RealHeight = LavorazioneShared.WPool.Height
            rightRuler.Position = "R"
            rightRuler.UM = LavorazioneShared.VSettings.UM
            rightRuler.Margin = New Thickness(XR, YR, 0, 0)
            rightRuler.UpdateVisual()

        Catch ex As Exception

        End Try

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub Disegna()
        ' Everything is rebuilt from scratch on each call, so every option change redraws all
        ' pieces.
        CanvasPP.Children.Clear()

        'QUesto va in tutte e due le stazioni
        For Each Passdef As WPassepartout In LavorazioneShared.WPool.ListaWPassDef
            ' Each piece gets its own child canvas, stored on the piece as MyCanvas, and its
            ' elements are drawn into it below. Boxes get a transparent background instead of
            ' light gray.
            Dim cnv As New Canvas
            Passdef.MyCanvas = cnv
            cnv.Tag = "L"
            cnv.Background = New SolidColorBrush(Colors.LightGray)
            If Passdef.isBox = True Then
                cnv.Background = New SolidColorBrush(Colors.Transparent)
            End If
            Passdef.MyCanvas = cnv
            cnv.Width = Utility.XVideo(Utility.ConvertUM(Passdef.UM, Passdef.Width), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Widht))
            cnv.Height = Utility.YVideoTop(Utility.ConvertUM(Passdef.UM, Passdef.Height), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Height))
            Panel.SetZIndex(cnv, 1)
            CanvasPP.Children.Add(cnv)
            Canvas.SetLeft(cnv, Utility.XVideo(Utility.ConvertUM(Passdef.UM, Passdef.Origin.X), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Widht)))
            ' The top is the origin's Y position minus the piece's drawn height, so Origin.Y marks
            ' the piece's lower edge on screen.
            Canvas.SetTop(cnv, Utility.YVideo(Utility.ConvertUM(Passdef.UM, Passdef.Origin.Y), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Height)) - Utility.YVideoTop(Utility.ConvertUM(Passdef.UM, Passdef.Height), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Height)))
            Dim rect As New Rectangle
            rect.Tag = "L"
            ' The outline is one unit larger than the child canvas in each direction and uses the
            ' same top-left position.
            rect.Width = cnv.Width + 1
            rect.Height = cnv.Height + 1
            rect.Fill = New SolidColorBrush(Colors.Transparent)
            rect.Stroke = New SolidColorBrush(Utility.Hex2RGB("#89000000"))
            rect.StrokeThickness = PEN_SIZE
            If Passdef.isBox = True Then
                rect.Stroke = New SolidColorBrush(Colors.Gray)
                ' Boxes get a gray dashed outline of 4 on and 4 off instead of the normal stroke.
                Dim StrokeDashArrayCollection As New DoubleCollection
                StrokeDashArrayCollection.Add(4)
                StrokeDashArrayCollection.Add(4)
                rect.StrokeDashArray = StrokeDashArrayCollection
            End If
            CanvasPP.Children.Add(rect)
            Canvas.SetLeft(rect, Utility.XVideo(Utility.ConvertUM(Passdef.UM, Passdef.Origin.X), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Widht)))
            Canvas.SetTop(rect, Utility.YVideo(Utility.ConvertUM(Passdef.UM, Passdef.Origin.Y), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Height)) - Utility.YVideoTop(Utility.ConvertUM(Passdef.UM, Passdef.Height), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Height)))
            Panel.SetZIndex(rect, 2)
            If chkLabel.IsChecked Then

                Dim TextBlo As New TextBlock
                TextBlo.FontFamily = New Media.FontFamily("Courier New")
                ' The size comes late-bound from the selected ComboBoxItem's Content.
                TextBlo.FontSize = cboDimLabel.SelectedItem.content 'Decide font size.
                TextBlo.FontWeight = FontWeights.Bold
                TextBlo.Text = Passdef.JobPool
                TextBlo.Foreground = New SolidColorBrush(Colors.Black)
                CanvasPP.Children.Add(TextBlo)
                CanvasPP.InvalidateArrange()
                ' The label's X is the piece's origin plus 2 mm, converted and scaled the same way
                ' as the piece's coordinates.
                Canvas.SetLeft(TextBlo, Utility.XVideo(Utility.ConvertUM(Passdef.UM, Passdef.Origin.X), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Widht)) + Utility.XVideo(Utility.ConvertUM("mm", 2), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Widht)))
                If rdbBottom.IsChecked = True Then
                    ' For the bottom option, the text's measured height is subtracted from the
                    ' lower edge so the label sits inside the piece. Otherwise the label aligns
                    ' with the piece's top edge.
                    Canvas.SetTop(TextBlo, Utility.YVideo(Utility.ConvertUM(Passdef.UM, Passdef.Origin.Y), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Height)) - tbDimension(TextBlo).Height)
                Else
                    Canvas.SetTop(TextBlo, Utility.YVideo(Utility.ConvertUM(Passdef.UM, Passdef.Origin.Y), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Height)) - Utility.YVideoTop(Utility.ConvertUM(Passdef.UM, Passdef.Height), CanvasPP, Utility.ConvertUM(Passdef.UM, LavorazioneShared.WPool.Height)))
                End If
                Panel.SetZIndex(TextBlo, 3)
            End If
            ' Each element draws into the piece's child canvas using the piece's own Width and
            ' Height. An exception from one element is swallowed, so the remaining elements are
            ' still drawn.
            For Each elem As PassElement In Passdef.PassElements
                Try
                    elem.DrawForPool(cnv, Passdef.Width, Passdef.Height, Passdef.isBox, False, True, EnumClass.Stazioni.Nessuna)
                Catch ex As Exception

                End Try
            Next
        Next
        ' Raising every Rectangle to Z 1000 keeps piece outlines above the child canvases (Z 1)
        ' and labels (Z 3).
        For Each UserCtr As UIElement In CanvasPP.Children
            If TypeOf (UserCtr) Is Rectangle Then
                Panel.SetZIndex(UserCtr, 1000)
            End If
        Next
        ' The frame is added after the Z pass, so it keeps the default Z order.
        DisegnaCornice()

    End Sub
    ''' <summary>
    ''' The size is measured with FormattedText, because a TextBlock just added to the canvas has no
    ''' layout yet and its ActualHeight would still be 0.
    ''' </summary>
    Private Function tbDimension(ByVal tb As TextBlock) As Size
        Dim tb_advanced_size As New FormattedText(tb.Text, System.Globalization.CultureInfo.CurrentUICulture,
                                                   FlowDirection.LeftToRight, New Typeface(tb.FontFamily,
                                                   tb.FontStyle, tb.FontWeight, tb.FontStretch),
                                                   tb.FontSize, Brushes.Black)

        Dim size As New Size(tb_advanced_size.Width, tb_advanced_size.Height)
        Return size

    End Function
    ''' <summary>
    ''' Draws a 2-unit dim gray border covering the full CanvasPP area.
    ''' </summary>
    Private Sub DisegnaCornice()
        Dim rect As New Rectangle
        rect.Width = CanvasPP.Width
        rect.Height = CanvasPP.Height
        rect.Stroke = New SolidColorBrush(Colors.DimGray)
        rect.StrokeThickness = 2
        CanvasPP.Children.Add(rect)
        Canvas.SetLeft(rect, 0)
        Canvas.SetTop(rect, 0)

    End Sub

    Private Sub chkLabel_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkLabel.Checked
        ' All label options trigger a full redraw once loading is over.
        If Not AtLoad Then Disegna()
    End Sub

    Private Sub chkLabel_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkLabel.Unchecked
        If Not AtLoad Then Disegna()
    End Sub
    Private Sub cboDimLabel_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboDimLabel.SelectionChanged
        If Not AtLoad Then Disegna()
    End Sub

    ''' <summary>
    ''' One handler serves both radio buttons. Disegna reads rdbBottom to choose the placement.
    ''' </summary>
    Private Sub rdpTop_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rdpTop.Checked, rdbBottom.Checked
        If Not AtLoad Then Disegna()

    End Sub
    Private Sub cmdExport_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdExport.Click
        If Not Directory.Exists(PathSettings & "\SavedMat") Then Directory.CreateDirectory(PathSettings & "\SavedMat")
        ' The current date-time is made usable as a file name by replacing "/" and ":", which
        ' Windows does not allow in file names.
        Dim planname As String = PathSettings & "\SavedMat\PoolExport" & DateAndTime.Now.ToString.Replace("/", "-").ToString.Replace(":", "_") & ".png"
        ' grdAltro is collapsed only while the image is rendered, so it does not appear in the
        ' PNG.
        grdAltro.Visibility = Windows.Visibility.Collapsed
        SaveToPng(grdRighelli, planname)
        grdAltro.Visibility = Windows.Visibility.Visible
        ' Opens the new PNG with its associated program, then opens the folder in the shell.
        Process.Start(planname)
        Process.Start(PathSettings & "\SavedMat")
    End Sub
    Private Sub SaveToPng(ByVal visual As FrameworkElement, ByVal fileName As String)
        Dim encoder As New PngBitmapEncoder()
        SaveUsingEncoder(visual, fileName, encoder)
    End Sub
    Private Sub SaveUsingEncoder(ByVal visual As FrameworkElement, ByVal fileName As String, ByVal encoder As BitmapEncoder)
        visual.InvalidateMeasure()
        ' The bitmap is rendered at 96 DPI, so one device-independent unit maps to one pixel.
        ' CType rounds ActualWidth and ActualHeight to whole pixels.
        Dim bitmap As New RenderTargetBitmap(CType(visual.ActualWidth, Int32), CType(visual.ActualHeight, Int32), 96, 96, PixelFormats.Pbgra32)
        bitmap.Render(visual)
        Dim frame As BitmapFrame = BitmapFrame.Create(bitmap)
        encoder.Frames.Add(frame)
        Using stream As IO.FileStream = IO.File.Create(fileName)
            encoder.Save(stream)
        End Using
    End Sub


    Private Sub cmdCut_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCut.Click
        CutPool = True
        ' On a real or virtual two-station setup, each checked side adds its letter, giving "LR"
        ' when both are checked. Otherwise the left station is always used.
        If LavorazioneShared.Machine.Stations = 2 Or VSettings.Virtual2Stations = True Then
            If chkLeft.IsChecked = True Then stations = stations & "L"
            If chkRight.IsChecked = True Then stations = stations & "R"
        Else
            stations = "L"
        End If

        Me.Close()
    End Sub
End Class
