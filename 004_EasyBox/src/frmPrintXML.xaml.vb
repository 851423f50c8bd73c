' Shows a print preview of one cutting job read from a handoff XML file, then lets the user print
' it, export it as PNG or change the logo. On load the window applies the colour theme and reads
' PrintPass.vxml through carica, which fills the header fields. For each following table, carica
' builds a PassElement, draws it on canvasPrev and appends it to the shared
' VariabiliGlobali.MyPassP.PassElements list. It then deletes the handoff file. CalcolaCanvasSize
' keeps the preview's proportions, SetZindex stacks the drawn images, and DoEvents lets WPF lay
' out and render between steps.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.Printing

Public Class frmPrintXml
    Public Sub New()

        ' Cette chaîne d'appel est requise par le concepteur.
        InitializeComponent()

        ' Ajoutez les initialisations après l'appel à InitializeComponent().
    End Sub

    ''' <summary>
    ''' Margins shown in the txtTop, txtBottom, txtLeft and txtRight fields; Window_Loaded only
    ''' formats them, so a caller must assign them before the window is shown.
    ''' </summary>
    Public PrintTop, PrintBottom, PrintLeft, PrintRight As Double
    ''' <summary>
    ''' Window_Loaded overwrites this with "Print" before localisation, so a value assigned by the
    ''' caller does not reach txtTitle.
    ''' </summary>
    Public title As String

    Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click
        Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        '''lingua
        title = "Print"
        Lingua.ImpostaLingua(Me, title)

        ' Only the five listed theme names change the background; any other value leaves the XAML
        ' background in place.
        Select Case VariabiliGlobali.VSettings.ColorTheme.ToUpper
            Case "RED"
                canvasPrev.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
            Case "GREEN"
                canvasPrev.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
            Case "BLUE"
                canvasPrev.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
            Case "YELLOW"
                canvasPrev.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
            Case "WHITE"
                canvasPrev.Background = New SolidColorBrush(Colors.White)
        End Select
        ' Shows today's date by default; carica resets this to "-" and then replaces it with the
        ' file's OrderDate when the handoff file exists.
        txtDate.Text = Now.Date

        carica(VariabiliGlobali.PathSettings & "\PrintPass.vxml")

        txtTop.Text = Format(PrintTop, VariabiliGlobali.VSettings.FormatString)
        txtLeft.Text = Format(PrintLeft, VariabiliGlobali.VSettings.FormatString)
        txtRight.Text = Format(PrintRight, VariabiliGlobali.VSettings.FormatString)
        txtBottom.Text = Format(PrintBottom, VariabiliGlobali.VSettings.FormatString)

        txtTitle.Text = title

        ' The handoff file is consumed once: deleting it here means reopening the window without a
        ' new file leaves the preview empty. File.Delete does not throw when the file is absent.
        File.Delete(VariabiliGlobali.PathSettings & "\PrintPass.vxml")

        ' Logo lookup order is png, then jpg, then bmp. The bytes are read fully into memory so no
        ' file handle stays open, which lets cmdLogo_Click delete and recreate the logo folder
        ' later.
        If File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.png") Then
            Dim sourceStream As New MemoryStream
            Dim destinationStream As New BitmapImage
            Dim bfile() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.png")
            sourceStream.Write(bfile, 0, bfile.Length)
            sourceStream.Position = 0
            destinationStream.BeginInit()
            destinationStream.StreamSource = sourceStream
            destinationStream.EndInit()
            imgSelnovel.Source = destinationStream
        ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.jpg") Then
            Dim sourceStream As New MemoryStream
            Dim destinationStream As New BitmapImage
            Dim bfile() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.jpg")
            sourceStream.Write(bfile, 0, bfile.Length)
            sourceStream.Position = 0
            destinationStream.BeginInit()
            destinationStream.StreamSource = sourceStream
            destinationStream.EndInit()
            imgSelnovel.Source = destinationStream
        ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.bmp") Then
            Dim sourceStream As New MemoryStream
            Dim destinationStream As New BitmapImage
            Dim bfile() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.bmp")
            sourceStream.Write(bfile, 0, bfile.Length)
            sourceStream.Position = 0
            destinationStream.BeginInit()
            destinationStream.StreamSource = sourceStream
            destinationStream.EndInit()
            imgSelnovel.Source = destinationStream
        End If
    End Sub


    ''' <summary>
    ''' Table 0, row 0 holds the job header (size, unit, customer, order). Each later table holds
    ''' one element in its row 0. A missing file leaves every field and the canvas untouched.
    ''' </summary>
    Private Sub carica(ByVal path As String)
        If IO.File.Exists(path) Then
            Dim myDS As New DataSet()
            ' Reading the schema first gives the columns their declared types before the data rows
            ' are loaded.
            myDS.ReadXmlSchema(path)
            myDS.ReadXml(path)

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

            ' k converts lengths from the file's unit to the unit in the settings. It stays 1 when
            ' neither unit is recognised. Example: file "INCH", settings "MM" gives k = 25.4, so a
            ' Width of 10 becomes 254. File "MM", settings "CM" gives k = 0.1, so 300 becomes 30.
            Dim k As Double = 1


            If myDS.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("MM") Then
                If VariabiliGlobali.VSettings.UM.ToUpper = "MM" Then k = 1
                If VariabiliGlobali.VSettings.UM.ToUpper = "INCH" Then k = 1 / 25.4
                If VariabiliGlobali.VSettings.UM.ToUpper = "CM" Then k = 1 / 10
            End If

            If myDS.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("INCH") Then
                If VariabiliGlobali.VSettings.UM.ToUpper = "MM" Then k = 25.4
                If VariabiliGlobali.VSettings.UM.ToUpper = "INCH" Then k = 1
                If VariabiliGlobali.VSettings.UM.ToUpper = "CM" Then k = 2.54
            End If

            If myDS.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("CM") Then
                If VariabiliGlobali.VSettings.UM.ToUpper = "MM" Then k = 10
                If VariabiliGlobali.VSettings.UM.ToUpper = "INCH" Then k = 1 / 2.54
                If VariabiliGlobali.VSettings.UM.ToUpper = "CM" Then k = 1
            End If

            ' Val returns 0 for non-numeric text, so a bad Width or Height yields 0 rather than an
            ' exception.
            Dim larghezza As Double = Val(myDS.Tables(0).Rows(0).Item("Width")) * k
            Dim altezza As Double = Val(myDS.Tables(0).Rows(0).Item("Height")) * k

            txtW.Text = larghezza
            txtH.Text = altezza
            txtUM.Text = myDS.Tables(0).Rows(0).Item("UM")
            txtCustomerID.Text = myDS.Tables(0).Rows(0).Item("CustomerID")
            txtCustomerName.Text = myDS.Tables(0).Rows(0).Item("CustomerName")
            txtCustomerAddress.Text = myDS.Tables(0).Rows(0).Item("Address")
            txtNorder.Text = myDS.Tables(0).Rows(0).Item("OrderID")
            txtDate.Text = myDS.Tables(0).Rows(0).Item("OrderDate")
            txtDueDate.Text = myDS.Tables(0).Rows(0).Item("DueDate")
            txtNotes.Text = myDS.Tables(0).Rows(0).Item("Notes")

            ' Sizes the canvas before the first element is drawn, and DoEvents lets that size take
            ' effect in layout.
            CalcolaCanvasSize(larghezza, altezza)

            DoEvents(Dispatcher)


            ' Starts at 1 because table 0 is the header. A file with only the header draws nothing
            ' but still gets the border rectangle.
            For j = 1 To myDS.Tables.Count - 1
                ' UNDO is kept False while the elements are built and added, and it is set back to
                ' True only after the loop.
                VariabiliGlobali.UNDO = False
                Dim geo As New List(Of PathGeometry)
                ' The geometry string is scaled by the same k, so shapes stay in proportion to
                ' larghezza and altezza.
                geo.Add(_0_WPFLibrary.TrasformGeo.FromStringToGeo(myDS.Tables(j).Rows(0).Item("Geometry"), k))
                Dim pathHolder As New _0_WPFLibrary.V000(geo)


                ' CShort raises an overflow error for layer numbers outside the Short range.
                Dim l As Integer = CInt(myDS.Tables(j).Rows(0).Item("Layer"))
                Dim layerList As New List(Of Short)
                layerList.Add(CShort(l))

                Dim cutList As New List(Of VStudioClass.EnumClass.TypeOfCut)
                cutList.Add(CInt(myDS.Tables(j).Rows(0).Item("TypeOfCut")))

                Dim toolCodeList As New List(Of String)
                toolCodeList.Add(VStudioClass.Utility.ConvertiToolCode(myDS.Tables(j).Rows(0).Item("ToolCode")))

                Dim pz As New PassElement(pathHolder, layerList, cutList, toolCodeList)

                canvasPrev.InvalidateArrange()
                canvasPrev.InvalidateMeasure()
                canvasPrev.InvalidateVisual()

                ' Pins the canvas to its current rendered size, and CalcolaCanvasSize then
                ' recomputes it from the job's width and height just before drawing.
                canvasPrev.Height = canvasPrev.ActualHeight
                canvasPrev.Width = canvasPrev.ActualWidth

                CalcolaCanvasSize(larghezza, altezza)

                pz.Draw(canvasPrev, larghezza, altezza, False)
                ' Appends to a list shared through VariabiliGlobali; nothing in this window clears
                ' it first.
                VariabiliGlobali.MyPassP.PassElements.Add(pz)

                DoEvents(Dispatcher)
            Next
            VariabiliGlobali.UNDO = True
            SetZindex()

            ' A 2-pixel black frame the size of the canvas, anchored at its top-left corner. It is
            ' not an Image, so SetZindex leaves its stacking alone.
            Dim r As New Rectangle
            r.Width = canvasPrev.Width
            r.Height = canvasPrev.Height
            r.Stroke = New SolidColorBrush(Colors.Black)
            r.StrokeThickness = 2
            canvasPrev.Children.Add(r)
            Canvas.SetLeft(r, 0)
            Canvas.SetTop(r, 0)


            SetZindex()

        End If
    End Sub
    ''' <summary>
    ''' Invoke is synchronous at Background priority, so it returns only after pending work of
    ''' higher priority, such as layout and rendering, has run. This lets the canvas update between
    ''' elements.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As Dispatcher)
        dispatch.Invoke(DispatcherPriority.Background, New Action(AddressOf DoEventsHandler))
    End Sub

    Private Shared Sub DoEventsHandler()
        ' This method intentionally left blank.
    End Sub

    ''' <summary>
    ''' Scales the preview to fit within 550 wide and 540 high while keeping the job's aspect ratio.
    ''' Example: 200 x 100 gives 550 x 275. 100 x 200 gives 270 x 540. A square job gives 540 x 540.
    ''' Any exception is swallowed, leaving whatever sizes were already set.
    ''' </summary>
    Private Sub CalcolaCanvasSize(ByVal w As Double, ByVal h As Double)
        Try
            Dim larghezza As Single = CSng(w)
            Dim altezza As Single = CSng(h)
            Dim limitex As Integer = 540
            Dim limitey As Integer = 550
            If larghezza > altezza Then
                canvasPrev.Width = limitey
                canvasPrev.Height = limitey * altezza / larghezza
                If canvasPrev.Height >= limitex Then
                    canvasPrev.Height = limitex
                    canvasPrev.Width = limitex * larghezza / altezza
                End If
            End If
            If larghezza < altezza Then
                canvasPrev.Height = limitex
                canvasPrev.Width = limitex * larghezza / altezza
                If canvasPrev.Width >= limitey Then
                    canvasPrev.Width = limitey
                    canvasPrev.Height = limitey * limitex / limitey
                End If
            End If
            If larghezza = altezza Then
                canvasPrev.Height = Math.Min(limitey, limitex)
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

    ''' <summary>
    ''' Orders the canvas images by the area of the bounds that FunzioniGrafiche.DrGr returns for
    ''' each. After the reverse, the largest gets ZIndex 0 and each smaller one a higher index, so
    ''' small shapes sit on top of the large shapes around them.
    ''' </summary>
    Private Sub SetZindex()
        Dim l As New List(Of Image)
        l.Clear()

        For Each xx In canvasPrev.Children
            If TypeOf xx Is Image Then
                l.Add(CType(xx, Image))
            End If
        Next
        l.Sort(Function(ui1 As UIElement, ui2 As UIElement)
                   Dim s1 As Double = FunzioniGrafiche.DrGr(ui1).Bounds.Width * FunzioniGrafiche.DrGr(ui1).Bounds.Height
                   Dim s2 As Double = FunzioniGrafiche.DrGr(ui2).Bounds.Width * FunzioniGrafiche.DrGr(ui2).Bounds.Height
                   Return s1.CompareTo(s2)
               End Function)
        l.Reverse()
        Dim i = 0
        For Each ii In l
            Panel.SetZIndex(ii, i)
            i += 1
        Next
    End Sub


    ''' <summary>
    ''' Wired to cmdExport. It writes a PNG snapshot of the whole window to SavedMat under the
    ''' settings path, then opens both the image and the folder with their default handlers.
    ''' </summary>
    Private Sub cmdPrint_Click(sender As Object, e As RoutedEventArgs) Handles cmdExport.Click
        If Not Directory.Exists(VariabiliGlobali.PathSettings & "\SavedMat") Then
            Directory.CreateDirectory(VariabiliGlobali.PathSettings & "\SavedMat")
        End If
        ' Each invalid filename character in the title becomes "_" through Split and Join. The
        ' timestamp's "/" and ":" are replaced too, so "A/B" exported at 10:30 starts with "A_B"
        ' and contains "10_30".
        Dim strPath As String = VariabiliGlobali.PathSettings & "\SavedMat\" & String.Join("_", txtTitle.Text.Split(IO.Path.GetInvalidFileNameChars())) & Now.ToString.Replace("/", "-").ToString.Replace(":", "_") & ".png"
        ' The buttons are hidden for the snapshot so they do not appear in the exported image,
        ' then shown again.
        cmdClose.Visibility = Windows.Visibility.Hidden
        cmdFitPrint.Visibility = Windows.Visibility.Hidden
        cmdExport.Visibility = Windows.Visibility.Hidden
        cmdLogo.Visibility = Windows.Visibility.Hidden
        SaveToPng(Me, strPath)
        cmdClose.Visibility = Windows.Visibility.Visible
        cmdFitPrint.Visibility = Windows.Visibility.Visible
        cmdExport.Visibility = Windows.Visibility.Visible
        cmdLogo.Visibility = Windows.Visibility.Visible
        Process.Start(strPath)
        Process.Start(VariabiliGlobali.PathSettings & "\SavedMat")
    End Sub


    Private Sub SaveToPng(ByVal visual As FrameworkElement, ByVal fileName As String)
        Dim encoder As New PngBitmapEncoder()
        SaveUsingEncoder(visual, fileName, encoder)
    End Sub

    ''' <summary>
    ''' At 96 DPI one pixel equals one device-independent unit, so the bitmap has the visual's
    ''' ActualWidth by ActualHeight, rounded by CInt.
    ''' </summary>
    Private Sub SaveUsingEncoder(ByVal visual As FrameworkElement, ByVal fileName As String, ByVal encoder As BitmapEncoder)
        Dim bitmap As New RenderTargetBitmap(
               CInt(visual.ActualWidth), CInt(visual.ActualHeight), 96, 96,
                 PixelFormats.Pbgra32)

        bitmap.Render(visual)

        Dim frame As BitmapFrame = BitmapFrame.Create(bitmap)
        encoder.Frames.Add(frame)

        ' File.Create overwrites an existing file of the same name.
        Using stream As FileStream = File.Create(fileName)
            encoder.Save(stream)
        End Using
    End Sub

    ''' <summary>
    ''' Prints the window itself scaled to the printer's imageable area, then restores the layout.
    ''' Both paths restore the transform and buttons, but only the success path restores the window
    ''' size.
    ''' </summary>
    Private Sub cmdFitPrint_Click(sender As Object, e As RoutedEventArgs) Handles cmdFitPrint.Click
        Dim oldTransform As Transform = Me.LayoutTransform
        Try
            Dim oldW As Double = Me.Width
            Dim oldH As Double = Me.Height
            Me.cmdClose.Visibility = Windows.Visibility.Hidden
            Me.cmdFitPrint.Visibility = Windows.Visibility.Hidden
            Me.cmdExport.Visibility = Windows.Visibility.Hidden
            Me.cmdLogo.Visibility = Windows.Visibility.Hidden
            ' Create the print dialog object and set options
            Dim pDialog As New PrintDialog()
            ' Display the dialog. This returns true if the user presses the Print button.
            Application.Current.MainWindow = Window.GetWindow(Me)
            Dim printOK As Boolean? = pDialog.ShowDialog()
            ' A cancelled or closed dialog returns False or Nothing, so nothing is printed but the
            ' restore steps below still run.
            If printOK = True Then

                pDialog.PrintTicket.PageOrientation = PageOrientation.Landscape
                Dim printCapabilities As PrintCapabilities = pDialog.PrintQueue.GetPrintCapabilities(pDialog.PrintTicket)
                ' Takes the smaller of the two fit ratios so the whole window fits the page.
                ' Example: imageable area 1000 x 700 and window 800 x 600 give min(1.25, 1.167) =
                ' 1.167, and the transform uses 1.067.
                Dim scale As Double = Math.Min(printCapabilities.PageImageableArea.ExtentWidth / Me.ActualWidth, printCapabilities.PageImageableArea.ExtentHeight / Me.ActualHeight)
                Me.LayoutTransform = New ScaleTransform(scale - 0.1, scale - 0.1)
                Dim sz As New Size(printCapabilities.PageImageableArea.ExtentWidth, printCapabilities.PageImageableArea.ExtentHeight)
                ' Measure and Arrange lay the window out at page size with the area's origin
                ' offset before PrintVisual captures it.
                Me.Measure(sz)
                Me.Arrange(New Rect(New Point(printCapabilities.PageImageableArea.OriginWidth, printCapabilities.PageImageableArea.OriginHeight), sz))
                pDialog.PrintVisual(Me, txtTitle.Text)
            End If
            Me.LayoutTransform = oldTransform
            Me.cmdClose.Visibility = Windows.Visibility.Visible
            Me.cmdFitPrint.Visibility = Windows.Visibility.Visible
            Me.cmdExport.Visibility = Windows.Visibility.Visible
            Me.cmdLogo.Visibility = Windows.Visibility.Visible
            ' Minimising and restoring around the size reset, with DoEvents in between, makes the
            ' window lay itself out again at its original size after the print layout.
            Me.WindowState = WindowState.Minimized
            DoEvents(Dispatcher)
            Me.Width = oldW
            Me.Height = oldH
            DoEvents(Dispatcher)
            Me.WindowState = WindowState.Normal
        Catch ex As Exception
            Me.LayoutTransform = oldTransform
            Me.cmdClose.Visibility = Windows.Visibility.Visible
            Me.cmdFitPrint.Visibility = Windows.Visibility.Visible
            Me.cmdExport.Visibility = Windows.Visibility.Visible
            Me.cmdLogo.Visibility = Windows.Visibility.Visible
            ' Reuses the localisation routine to set the window's text to the print error message
            ' before showing the exception.
            Lingua.ImpostaLingua(Me, "Errore nella stampa")
            MsgBox(ex.Message)
        End Try


    End Sub

    Private Sub cmdLogo_Click(sender As Object, e As RoutedEventArgs) Handles cmdLogo.Click


        ' A cancelled dialog leaves FileName empty, so the extension test below fails and nothing
        ' changes.
        Dim openF As New System.Windows.Forms.OpenFileDialog
        openF.Filter = "Image|*.PNG;*.JPG;*.BMP"
        openF.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
        openF.ShowDialog()
        ' Only 4-character extensions pass, so a ".jpeg" file is ignored even though it is an
        ' image.
        If openF.FileName.ToUpper.EndsWith(".PNG") Or openF.FileName.ToUpper.EndsWith(".JPG") Or openF.FileName.ToUpper.EndsWith(".BMP") Then
            If Directory.Exists(My.Application.Info.DirectoryPath & "\logo") Then
                ' The whole folder is removed so only one logo remains; otherwise an old logo.png
                ' would keep winning the png, jpg, bmp lookup.
                Directory.Delete(My.Application.Info.DirectoryPath & "\logo", True)
            End If
            Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\logo")
            ' Keeps the last four characters of the name, so "Mark.JPG" becomes "logo.JPG". The
            ' lookups below still find it because Windows matches file names without regard to
            ' case.
            File.Copy(openF.FileName, My.Application.Info.DirectoryPath & "\logo\logo" & openF.SafeFileName.Substring(openF.SafeFileName.Length - 4))
            If File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.png") Then
                Dim sourceStream As New MemoryStream
                Dim destinationStream As New BitmapImage
                Dim bfile() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.png")
                sourceStream.Write(bfile, 0, bfile.Length)
                sourceStream.Position = 0
                destinationStream.BeginInit()
                destinationStream.StreamSource = sourceStream
                destinationStream.EndInit()
                imgSelnovel.Source = destinationStream
            ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.jpg") Then
                Dim sourceStream As New MemoryStream
                Dim destinationStream As New BitmapImage
                Dim bfile() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.jpg")
                sourceStream.Write(bfile, 0, bfile.Length)
                sourceStream.Position = 0
                destinationStream.BeginInit()
                destinationStream.StreamSource = sourceStream
                destinationStream.EndInit()
                imgSelnovel.Source = destinationStream
            ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.bmp") Then
                Dim sourceStream As New MemoryStream
                Dim destinationStream As New BitmapImage
                Dim bfile() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.bmp")
                sourceStream.Write(bfile, 0, bfile.Length)
                sourceStream.Position = 0
                destinationStream.BeginInit()
                destinationStream.StreamSource = sourceStream
                destinationStream.EndInit()
                imgSelnovel.Source = destinationStream

            End If
        End If
    End Sub


End Class
