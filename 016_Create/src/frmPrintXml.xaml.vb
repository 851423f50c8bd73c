' Shows a print preview of a layout read from PrintPass.vxml in the settings folder, and lets the
' user print it, export it as a PNG, or replace the logo. Window_Loaded calls carica, which reads
' the file into a DataSet, converts sizes to the configured unit and sizes the canvas with
' CalcolaCanvasSize. It then draws one PassElement per extra table, and SetZindex restacks the
' images. The file is deleted once read. Export and print both hide the four buttons while
' capturing the window, and DoEvents lets layout and rendering catch up between steps.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports Create.Lingua
Imports VStudioClass
Imports System.Windows.Media.Animation
Imports System.Threading.Thread
Imports System.Data
Imports _0_WPFLibrary


Public Class frmPrintXml


    ''' <summary>
    ''' Margins that are only read here, formatted with FormatString into the four margin boxes on
    ''' load; if unset they show 0.
    ''' </summary>
    Public t, b, l, r As Double
    ''' <summary>
    ''' Set to "Print" on load and passed to ImpostaLingua; txtTitle then shows whatever this field
    ''' holds after that call.
    ''' </summary>
    Public title As String


    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        title = "Print"
        ImpostaLingua(Me, title)

        Select Case VariabiliGlobali.VSettings.ColorTheme.ToUpper
            Case "RED"
                canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
            Case "GREEN"
                canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
            Case "BLUE"
                canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
            Case "YELLOW"
                canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFE0B509"))
            Case "WHITE"
                canvasPrev.Background = New SolidColorBrush(Colors.White)
        End Select

        ' Only kept when no PrintPass.vxml exists, because carica first sets txtDate to "-" and
        ' then to the file's OrderDate.
        txtDate.Text = Now.Date

        carica(PathSettings & "\PrintPass.vxml")

        txtTop.Text = Strings.Format(t, VariabiliGlobali.VSettings.FormatString)
        txtLeft.Text = Strings.Format(l, VariabiliGlobali.VSettings.FormatString)
        txtRight.Text = Strings.Format(r, VariabiliGlobali.VSettings.FormatString)
        txtBottom.Text = Strings.Format(b, VariabiliGlobali.VSettings.FormatString)
        txtTitle.Text = title
        ' The pass file is removed once read, so a later preview shows only a freshly written
        ' file; File.Delete raises no error when the file is absent.
        File.Delete(PathSettings & "\PrintPass.vxml")

        ' Logo lookup order is png, then jpg, then bmp. The bytes are copied into a MemoryStream
        ' so no handle on the file stays open, which lets cmdLogo_Click delete the logo folder
        ' later.
        If File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.png") Then
            Dim startupStream As New MemoryStream
            Dim bi As New BitmapImage
            Dim toCopy() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.png")
            startupStream.Write(toCopy, 0, toCopy.Length)
            startupStream.Position = 0
            bi.BeginInit()
            bi.StreamSource = startupStream
            bi.EndInit()
            imgSelnovel.Source = bi
        ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.jpg") Then
            Dim startupStream As New MemoryStream
            Dim bi As New BitmapImage
            Dim toCopy() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.jpg")
            startupStream.Write(toCopy, 0, toCopy.Length)
            startupStream.Position = 0
            bi.BeginInit()
            bi.StreamSource = startupStream
            bi.EndInit()
            imgSelnovel.Source = bi
        ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.bmp") Then
            Dim startupStream As New MemoryStream
            Dim bi As New BitmapImage
            Dim toCopy() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.bmp")
            startupStream.Write(toCopy, 0, toCopy.Length)
            startupStream.Position = 0
            bi.BeginInit()
            bi.StreamSource = startupStream
            bi.EndInit()
            imgSelnovel.Source = bi
        End If

    End Sub

    Private Sub carica(path As String)

        If File.Exists(path) Then

            ' The schema is read before the data so the columns take their types from the file's
            ' schema instead of being inferred.
            Dim ds As New DataSet
            ds.ReadXmlSchema(path)
            ds.ReadXml(path)

            ' Every box is reset to "-" first, so any box not reached by a later assignment keeps
            ' the placeholder.
            txtW.Text = "-"
            txtH.Text = "-"

            txtUM.Text = "-"

            txtCustomerID.Text = "-"
            txtCustomerName.Text = "-"
            txtCustomerAddress.Text = "-"
            txtNorder.Text = "-"
            txtDate.Text = "-"
            txtDueDate.Text = "-"
            txtNotes.Text = "-"

            'Filling Mat ---------------------------------------------

            Dim Coeff1 As Double = 1
            ' Coeff1 converts from the file's unit to the configured one. For example, a file in
            ' MM with settings in INCH gives 0.0393700787, so a Width of 1000 becomes about 39.37.
            ' An unrecognised unit on either side leaves Coeff1 at 1.
            If ds.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("MM") Then
                If VariabiliGlobali.VSettings.UM.ToUpper = "MM" Then
                    Coeff1 = 1
                End If
                If VariabiliGlobali.VSettings.UM.ToUpper = "INCH" Then
                    Coeff1 = 0.03937007874015748
                End If
                If VariabiliGlobali.VSettings.UM.ToUpper = "CM" Then
                    Coeff1 = 0.1
                End If
            End If
            If ds.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("INCH") Then
                If VariabiliGlobali.VSettings.UM.ToUpper = "MM" Then
                    Coeff1 = 25.4
                End If
                If VariabiliGlobali.VSettings.UM.ToUpper = "INCH" Then
                    Coeff1 = 1
                End If
                If VariabiliGlobali.VSettings.UM.ToUpper = "CM" Then
                    Coeff1 = 2.54
                End If
            End If
            If ds.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("CM") Then
                If VariabiliGlobali.VSettings.UM.ToUpper = "MM" Then
                    Coeff1 = 10
                End If
                If VariabiliGlobali.VSettings.UM.ToUpper = "INCH" Then
                    Coeff1 = 0.39370078740157477
                End If
                If VariabiliGlobali.VSettings.UM.ToUpper = "CM" Then
                    Coeff1 = 1
                End If
            End If

            ' Val reads the leading number with "." as the decimal point, so "12.5" gives 12.5 and
            ' text that does not start with a number gives 0.
            Dim W As Double = Val(ds.Tables(0).Rows(0)("Width")) * Coeff1

            Dim H As Double = Val(ds.Tables(0).Rows(0)("Height")) * Coeff1

            txtW.Text = W
            txtH.Text = H
            txtUM.Text = ds.Tables(0).Rows(0)("UM")

            txtCustomerID.Text = ds.Tables(0).Rows(0)("CustomerID")
            txtCustomerName.Text = ds.Tables(0).Rows(0)("CustomerName")
            txtCustomerAddress.Text = ds.Tables(0).Rows(0)("Address")
            txtNorder.Text = ds.Tables(0).Rows(0)("OrderID")
            txtDate.Text = ds.Tables(0).Rows(0)("OrderDate")
            txtDueDate.Text = ds.Tables(0).Rows(0)("DueDate")
            txtNotes.Text = ds.Tables(0).Rows(0)("Notes")


            ' This first sizing happens before any drawing, so the canvas already has its aspect
            ' ratio when the elements are laid out.
            CalcolaCanvasSize(W, H)

            DoEvents(Me.Dispatcher)

            ' Table 0 holds the header read above; each later table holds one element, and only
            ' its first row is used.
            For y As Integer = 1 To ds.Tables.Count - 1


                ' UNDO stays False while elements are appended to the global pass list and is set
                ' back to True after the loop.
                VariabiliGlobali.UNDO = False

                Dim lgeoPass As New List(Of PathGeometry)

                ' The geometry string is scaled by the same Coeff1 as Width and Height, so shapes
                ' and canvas share one unit.
                lgeoPass.Add(TrasformGeo.FromStringToGeo(ds.Tables(y).Rows(0)("Geometry"), Coeff1))

                Dim v As New V000(lgeoPass)

                ' CShort throws for a layer outside -32768 to 32767.
                Dim iLayer As Integer = ds.Tables(y).Rows(0)("Layer")
                Dim llayer As New List(Of Short)
                llayer.Add(CShort(iLayer))

                Dim ltypeOfCut As New List(Of VStudioClass.EnumClass.TypeOfCut)
                ltypeOfCut.Add(ds.Tables(y).Rows(0)("TypeOfCut"))

                Dim ltoolCode As New List(Of String)
                ltoolCode.Add(VStudioClass.Utility.ConvertiToolCode(ds.Tables(y).Rows(0)("ToolCode")))

                ' This local r hides the right-margin field r inside the loop.
                Dim r As New PassElement(v, llayer, ltypeOfCut, ltoolCode)

                r.InfoLabel = ds.Tables(y).Rows(0)("Text")

                canvasPrev.InvalidateArrange()
                canvasPrev.InvalidateMeasure()
                canvasPrev.InvalidateVisual()


                ' The size is pinned to the current actual size and then immediately recomputed
                ' from W and H, which gives Draw a fixed, non-auto canvas size.
                canvasPrev.Height = canvasPrev.ActualHeight
                canvasPrev.Width = canvasPrev.ActualWidth
                CalcolaCanvasSize(W, H)

                r.Draw(canvasPrev, W, H, VSettings.ShowPelLabel)


                ' Appended to the global pass list; nothing in this method clears it first.
                VariabiliGlobali.MyPassP.PassElements.Add(r)

                DoEvents(Me.Dispatcher)

            Next

            VariabiliGlobali.UNDO = True
            ' Restacks the drawn images before the border is added.
            SetZindex()

            ' A 2-pixel border the size of the canvas, added last. It is not an Image, so
            ' SetZindex leaves it out.
            Dim rect As New Shapes.Rectangle
            rect.Width = canvasPrev.Width
            rect.Height = canvasPrev.Height
            rect.Stroke = New SolidColorBrush(Colors.Black)
            rect.StrokeThickness = 2
            canvasPrev.Children.Add(rect)
            Canvas.SetLeft(rect, 0)
            Canvas.SetTop(rect, 0)
            SetZindex()

        End If


    End Sub

    ''' <summary>
    ''' Invoke is synchronous and queued at Background priority, which is below layout and render.
    ''' The call therefore returns only after pending higher-priority dispatcher work, such as
    ''' layout and rendering, has run.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background, _
        New Object(-1) {})
    End Sub
    Private Shared Sub DoEventsHandler()
        'NOP
    End Sub

    ''' <summary>
    ''' Fits the W×H proportions into a 550×540 box. For example, 1000×500 gives 550×275 and
    ''' 500×1000 gives 270×540. Any error is swallowed, and the canvas keeps its previous size.
    ''' </summary>
    Private Sub CalcolaCanvasSize(ByVal w As Double, ByVal h As Double)

        Try

            Dim CanvWidth As Single
            Dim CanvHeight As Single

            CanvWidth = CSng(w)
            CanvHeight = CSng(h)

            Dim FixH As Integer = 540
            Dim FixW As Integer = 550

            If CanvWidth > CanvHeight Then
                canvasPrev.Width = FixW
                canvasPrev.Height = FixW * CanvHeight / CanvWidth
                ' A nearly square landscape overflows the height. For example, 1000×990 first
                ' gives a height of 544.5, which is capped to 540 with a width of about 545.5.
                If canvasPrev.Height >= FixH Then
                    canvasPrev.Height = FixH
                    canvasPrev.Width = FixH * CanvWidth / CanvHeight
                End If
            End If

            If CanvWidth < CanvHeight Then
                canvasPrev.Height = FixH
                canvasPrev.Width = FixH * CanvWidth / CanvHeight
                If canvasPrev.Width >= FixW Then
                    canvasPrev.Width = FixW
                    canvasPrev.Height = FixW * FixH / FixW
                End If
            End If

            ' Equal sides, including W = H = 0 from unreadable sizes, give a 540×540 square.
            If CanvWidth = CanvHeight Then
                canvasPrev.Height = Math.Min(FixW, FixH)
                canvasPrev.Width = canvasPrev.Height
            End If

            canvasPrev.InvalidateMeasure()
            canvasPrev.InvalidateArrange()
            canvasPrev.InvalidateVisual()

            canvasPrev.InvalidateArrange()
            canvasPrev.InvalidateMeasure()
            canvasPrev.InvalidateVisual()

        Catch ex As Exception
        End Try

    End Sub

    Private Sub SetZindex()

        Dim limg As New List(Of Image)
        limg.Clear()

        For Each ui As Object In canvasPrev.Children
            If TypeOf (ui) Is Image Then
                limg.Add(CType(ui, Image))
            End If
        Next

        ' Images are ordered by the area of the bounds DrGr reports, ascending and then reversed.
        ' The largest image gets ZIndex 0 and the smallest the highest, so small shapes stay
        ' clickable and visible above large ones.
        limg.Sort(Function(ui1 As UIElement, ui2 As UIElement) (DrGr(ui1).Bounds.Width * DrGr(ui1).Bounds.Height).CompareTo(DrGr(ui2).Bounds.Width * DrGr(ui2).Bounds.Height))
        limg.Reverse()

        Dim i As Integer = 0
        For Each ui As Image In limg
            Panel.SetZIndex(ui, i)
            i = i + 1
        Next

    End Sub


    ''' <summary>
    ''' Handles the export button. It captures the whole window as a PNG in SavedMat, then opens
    ''' both the image and the folder.
    ''' </summary>
    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdExport.Click

        If Directory.Exists(PathSettings & "\SavedMat") = False Then
            Directory.CreateDirectory(PathSettings & "\SavedMat")
        End If
        ' Each invalid file-name character in the title becomes "_", so "Job:1" becomes "Job_1".
        ' The "/" and ":" in the current timestamp become "-" and "_", and the timestamp is
        ' appended before ".png".
        Dim SaveDir As String = PathSettings & "\SavedMat\" & String.Join("_", txtTitle.Text.Split(IO.Path.GetInvalidFileNameChars())) & Now.ToString.Replace("/", "-").ToString.Replace(":", "_") & ".png"

        ' The buttons are hidden so they do not appear in the captured image, and they are shown
        ' again right after the save.
        cmdClose.Visibility = Windows.Visibility.Hidden
        cmdFitPrint.Visibility = Windows.Visibility.Hidden
        cmdExport.Visibility = Windows.Visibility.Hidden
        cmdLogo.Visibility = Windows.Visibility.Hidden

        SaveToPng(Me, SaveDir)

        cmdClose.Visibility = Windows.Visibility.Visible
        cmdFitPrint.Visibility = Windows.Visibility.Visible
        cmdExport.Visibility = Windows.Visibility.Visible
        cmdLogo.Visibility = Windows.Visibility.Visible

        Process.Start(SaveDir)
        Process.Start(PathSettings & "\SavedMat")


    End Sub

    Private Sub SaveToPng(ByVal visual As FrameworkElement, ByVal fileName As String)
        Dim encoder As New PngBitmapEncoder()
        SaveUsingEncoder(visual, fileName, encoder)
    End Sub

    Private Sub SaveUsingEncoder(ByVal visual As FrameworkElement, ByVal fileName As String, ByVal encoder As BitmapEncoder)
        ' The bitmap uses the window's actual pixel size at 96 DPI. Content outside that size is
        ' not captured.
        Dim bitmap As New RenderTargetBitmap(CInt(visual.ActualWidth), CInt(visual.ActualHeight), 96, 96, PixelFormats.Pbgra32)
        bitmap.Render(visual)
        Dim frame As BitmapFrame = BitmapFrame.Create(bitmap)
        encoder.Frames.Add(frame)
        ' File.Create overwrites an existing file of the same name.
        Using stream As Stream = File.Create(fileName)
            encoder.Save(stream)
        End Using
    End Sub

    Private Sub cmdFitPrint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFitPrint.Click

        ' The current transform is kept so both the normal path and the error path can restore it
        ' after scaling for the page.
        Dim oldTransform As Transform = Me.LayoutTransform
        Try

            Dim W As Double = Me.Width
            Dim H As Double = Me.Height

            cmdClose.Visibility = Windows.Visibility.Hidden
            cmdFitPrint.Visibility = Windows.Visibility.Hidden
            cmdExport.Visibility = Windows.Visibility.Hidden
            cmdLogo.Visibility = Windows.Visibility.Hidden

            Dim dialog As New PrintDialog()

            ' Makes this window the application's main window before the dialog is shown.
            Application.Current.MainWindow = Window.GetWindow(Me)
            If dialog.ShowDialog() = True Then

                ' Landscape is set after the dialog closes, so it overrides whatever orientation
                ' the user picked.
                dialog.PrintTicket.PageOrientation = System.Printing.PageOrientation.Landscape

                Dim cap As System.Printing.PrintCapabilities = dialog.PrintQueue.GetPrintCapabilities(dialog.PrintTicket)
                ' This is the largest uniform scale that fits the window in the printable area.
                ' For example, an area of 1000×700 and a window of 1200×800 give min(0.833, 0.875)
                ' = 0.833, and 0.1 less, 0.733, is applied.
                Dim scale As Double = Math.Min(cap.PageImageableArea.ExtentWidth / Me.ActualWidth, cap.PageImageableArea.ExtentHeight / Me.ActualHeight)
                Me.LayoutTransform = New System.Windows.Media.ScaleTransform(scale - 0.1, scale - 0.1)
                Dim originalSize As New System.Windows.Size(CDbl(cap.PageImageableArea.ExtentWidth), CDbl(cap.PageImageableArea.ExtentHeight))
                ' Measure and Arrange lay the scaled window out at the printable area's origin so
                ' PrintVisual prints that layout.
                Me.Measure(originalSize)
                Me.Arrange(New System.Windows.Rect(New System.Windows.Point(cap.PageImageableArea.OriginWidth, cap.PageImageableArea.OriginHeight), originalSize))

                dialog.PrintVisual(Me, txtTitle.Text)

            End If
            ' This restore also runs when the dialog is cancelled.
            Me.LayoutTransform = oldTransform

            cmdClose.Visibility = Windows.Visibility.Visible
            cmdFitPrint.Visibility = Windows.Visibility.Visible
            cmdExport.Visibility = Windows.Visibility.Visible
            cmdLogo.Visibility = Windows.Visibility.Visible

            ' Minimizing and restoring around the reset of Width and Height forces the window to
            ' lay itself out again at its original size, undoing the page-sized arrange above.
            WindowState = Windows.WindowState.Minimized
            DoEvents(Me.Dispatcher)
            Width = W
            Height = H
            DoEvents(Me.Dispatcher)
            WindowState = Windows.WindowState.Normal

        Catch ex As Exception
            Me.LayoutTransform = oldTransform
            cmdClose.Visibility = Windows.Visibility.Visible
            cmdFitPrint.Visibility = Windows.Visibility.Visible
            cmdExport.Visibility = Windows.Visibility.Visible
            cmdLogo.Visibility = Windows.Visibility.Visible
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub cmdLogo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdLogo.Click

        Dim [OF] As New System.Windows.Forms.OpenFileDialog
        [OF].Filter = "Image|*.PNG;*.JPG;*.BMP"
        [OF].InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
        ' The dialog result is ignored. On cancel FileName stays empty, so the extension check
        ' below fails and nothing changes.
        [OF].ShowDialog()

        If [OF].FileName.ToUpper.EndsWith(".PNG") Or [OF].FileName.ToUpper.EndsWith(".JPG") Or [OF].FileName.ToUpper.EndsWith(".BMP") Then
            If Directory.Exists(My.Application.Info.DirectoryPath & "\logo") Then
                ' The whole folder is removed so only the new logo remains. Otherwise an older png
                ' would win over a new jpg in the lookup order below.
                Directory.Delete(My.Application.Info.DirectoryPath & "\logo", True)
            End If
            Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\logo")

            ' The last four characters of the chosen name become the extension, so "Brand.JPG" is
            ' saved as "logo.JPG". Because File.Exists is case-insensitive on Windows, the
            ' "logo.jpg" check below still finds it.
            File.Copy([OF].FileName, My.Application.Info.DirectoryPath & "\logo\logo" & [OF].SafeFileName.Substring([OF].SafeFileName.Length - 4))


            ' This reload follows the same png, jpg, bmp order and the same in-memory copy used on
            ' load.
            If File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.png") Then
                Dim startupStream As New MemoryStream
                Dim bi As New BitmapImage
                Dim toCopy() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.png")
                startupStream.Write(toCopy, 0, toCopy.Length)
                startupStream.Position = 0
                bi.BeginInit()
                bi.StreamSource = startupStream
                bi.EndInit()
                imgSelnovel.Source = bi
            ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.jpg") Then
                Dim startupStream As New MemoryStream
                Dim bi As New BitmapImage
                Dim toCopy() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.jpg")
                startupStream.Write(toCopy, 0, toCopy.Length)
                startupStream.Position = 0
                bi.BeginInit()
                bi.StreamSource = startupStream
                bi.EndInit()
                imgSelnovel.Source = bi
            ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.bmp") Then

                Dim startupStream As New MemoryStream
                Dim bi As New BitmapImage
                Dim toCopy() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.bmp")
                startupStream.Write(toCopy, 0, toCopy.Length)
                startupStream.Position = 0
                bi.BeginInit()
                bi.StreamSource = startupStream
                bi.EndInit()
                imgSelnovel.Source = bi
            End If

        End If


    End Sub


End Class
