Imports pco
Imports VStudioClass
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports _0_WPFLibrary


Public Class frmPrint
    Public t As Double
    Public b As Double
    Public l As Double
    Public r As Double
    Public title As String

#Region "Listeners"
    'When click on Close button
    Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click
        ' Only closes the window; the preview has already been built in Window_Loaded, so nothing
        ' else needs saving here.
        Me.Close()
    End Sub
    'When window is Loaded
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        ' The title is set to "Print" before being passed to Lingua.ImpostaLingua, and whatever
        ' value title holds after that call is what later fills txtTitle.
        title = "Print"
        Lingua.ImpostaLingua(Me, title)
        ' The theme name is upper-cased, so "red" and "Red" both match; an unknown theme leaves
        ' the canvas background as the XAML defines it.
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
        txtDate.Text = Now.Date
        ' The pass file is read only if it exists (carica checks), so opening the window without
        ' it gives an empty preview but still shows margins, date and title.
        carica(VariabiliGlobali.PathSettings & "\PrintPass.VDS")
        ' The public margin fields t, l, r and b are not filled by carica; their current values
        ' are shown using the user's number format.
        txtTop.Text = Format(t, VariabiliGlobali.VSettings.FormatString)
        txtLeft.Text = Format(l, VariabiliGlobali.VSettings.FormatString)
        txtRight.Text = Format(r, VariabiliGlobali.VSettings.FormatString)
        txtBottom.Text = Format(b, VariabiliGlobali.VSettings.FormatString)
        txtTitle.Text = title
        ' The pass file is consumed once: it is deleted after loading, and File.Delete does not
        ' throw when the file is already gone.
        File.Delete(VariabiliGlobali.PathSettings & "\PrintPass.VDS")

        'PER CARICARE IL LOGO
        If File.Exists(My.Application.Info.DirectoryPath + "\logo\logo.png") Then
            Dim memoryStream As New MemoryStream()
            Dim bitmapImage As New BitmapImage
            ' The whole file is read into memory and the BitmapImage decodes from that stream, so
            ' the logo file is not held open and cmdLogo_Click can later delete the logo folder.
            Dim bytes As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath + "\logo\logo.png")
            memoryStream.Write(bytes, 0, bytes.Length)

            'Force immediate read
            memoryStream.Position = 0

            bitmapImage.BeginInit()
            bitmapImage.StreamSource = memoryStream
            bitmapImage.EndInit()

            imgSelnovel.Source = bitmapImage
        Else
            If File.Exists(My.Application.Info.DirectoryPath + "\logo\logo.jpg") Then
                Dim memoryStream As New MemoryStream()
                Dim bitmapImage As New BitmapImage
                Dim bytes As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath + "\logo\logo.jpg")
                memoryStream.Write(bytes, 0, bytes.Length)

                'Force immediate read
                memoryStream.Position = 0

                bitmapImage.BeginInit()
                bitmapImage.StreamSource = memoryStream
                bitmapImage.EndInit()

                imgSelnovel.Source = bitmapImage
            Else
                If File.Exists(My.Application.Info.DirectoryPath + "\logo\logo.bmp") Then
                    Dim memoryStream As New MemoryStream()
                    Dim bitmapImage As New BitmapImage
                    Dim bytes As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath + "\logo\logo.bmp")
                    memoryStream.Write(bytes, 0, bytes.Length)

                    'Force immediate read
                    memoryStream.Position = 0

                    bitmapImage.BeginInit()
                    bitmapImage.StreamSource = memoryStream
                    bitmapImage.EndInit()

                    imgSelnovel.Source = bitmapImage
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the preview from a saved DataSet: the "Passepartout" table gives notes and overall
    ''' size, and each table whose name contains "PassElement" becomes a PassElement drawn on
    ''' canvasPrev, followed by its aperture tables.
    ''' </summary>
    Private Sub carica(ByVal path As String)
        Dim I As Integer = 0
        Dim ds As DataSet
        If System.IO.File.Exists(path) Then     'SE IL FILE ESISTE LO APRO

            ds = New DataSet
            ' The schema is read first so the typed columns exist before ReadXml loads the rows
            ' into them.
            ds.ReadXmlSchema(path)
            ds.ReadXml(path)
            'APERTURE
            Try
                txtNotes.Text = ds.Tables("Passepartout").Rows(0)("notes").ToString
                ' Commas are turned into dots because Val only takes '.' as the decimal separator:
                ' "12,5" becomes "12.5" and gives 12.5, while Val("12,5") would stop at the comma
                ' and give 12.
                txtW.Text = Val(ds.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", "."))
                txtH.Text = Val(ds.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", "."))
            Catch ex As Exception
                ' If the Passepartout table or one of these columns is missing, only the notes are
                ' cleared; width and height keep whatever was set before the failure.
                txtNotes.Text = ""
            End Try
            I = 0
            For Each table As DataTable In ds.Tables
                If table.TableName.Contains("PassElement") Then
                    Dim pass As New PassElement
                    pass.OriginalTopSize = CaricaESalva.ParseXaml(table.Rows(0)("OriginalTopSize"))
                    pass.OriginalBottomSize = CaricaESalva.ParseXaml(table.Rows(0)("OriginalBottomSize"))
                    pass.OriginalPosition = CaricaESalva.ParseXaml(table.Rows(0)("OriginalPosition"))
                    pass.TemplateCode = table.Rows(0)("TemplateCode")

                    '
                    pass.Position = CaricaESalva.ParseXaml(table.Rows(0)("Position"))
                    pass.Acceleration = table.Rows(0)("Acceleration")
                    pass.Speed = table.Rows(0)("Speed")
                    pass.LiftBlade = table.Rows(0)("LiftBlade")
                    pass.MyType = table.Rows(0)("MyType")
                    '
                    pass.TopBoundsreal = CaricaESalva.ParseXaml(table.Rows(0)("TopBoundsReal"))
                    pass.bottomBoundsreal = CaricaESalva.ParseXaml(table.Rows(0)("BottomBoundsReal"))
                    '
                    Try
                        ' Groups are stored as a ';'-separated list, e.g. "1;2;5" becomes {1, 2,
                        ' 5}; an empty or non-numeric entry makes the conversion throw, and the
                        ' element gets an empty list.
                        pass.Groups = Split(table.Rows(0)("Groups"), ";").ToList.ConvertAll(Of Integer)(Function(groupValue As String) CInt(groupValue))
                    Catch ex As Exception
                        pass.Groups = New List(Of Integer)
                    End Try


                    pass.VMirrored = table.Rows(0)("VMirrored")
                    pass.OMirrored = table.Rows(0)("OMirrored")

                    Try
                        ' InfoLabel may be absent from older files, so a missing column falls back
                        ' to an empty label.
                        pass.InfoLabel = table.Rows(0)("InfoLabel")
                    Catch ex As Exception
                        pass.InfoLabel = ""
                    End Try

                    Dim numeroAperture As Integer = CInt(table.Rows(0)("NumeroAperture"))
                    Dim paths As New List(Of PathGeometry)
                    ' Aperture tables are expected to sit right after this element, starting two
                    ' positions past its index: a PassElement at table index 1 with NumeroAperture
                    ' = 3 reads tables 3, 4 and 5. With NumeroAperture = 0 the loop does not run.
                    For tab As Integer = I + 2 To I + 2 + numeroAperture - 1
                        Dim ape As New Apertura
                        Dim tab1 As DataTable = ds.Tables(tab)

                        ape.GeoDraw = CType(CaricaESalva.ParseXaml(CStr(tab1.Rows(0)("GeoDraw"))), System.Windows.Media.GeometryDrawing)
                        ape.GeoDrawVideo = CType(CaricaESalva.ParseXaml(CStr(tab1.Rows(0)("GeoDrawVideo"))), System.Windows.Media.GeometryDrawing)

                        ' Both the cut drawing and the on-screen drawing are converted to line
                        ' segments before their geometry is collected into paths.
                        ape.GeoDraw.Geometry = _0_WPFLibrary.TrasformGeo.ToLineSegment(ape.GeoDraw.Geometry)
                        ape.GeoDrawVideo.Geometry = _0_WPFLibrary.TrasformGeo.ToLineSegment(ape.GeoDrawVideo.Geometry)
                        '
                        ape.Layer = CType(tab1.Rows(0)("Layer"), Integer)
                        ape.CutType = CType(tab1.Rows(0)("CutType"), EnumClass.TypeOfCut)
                        ' The stored tool code goes through Utility.ConvertiToolCode instead of
                        ' being cast directly.
                        ape.UtensileCode = VStudioClass.Utility.ConvertiToolCode(tab1.Rows(0)("UtensileCode"))
                        ape.Number = CType(tab1.Rows(0)("Number"), Integer)
                        '
                        pass.Apertures.Add(ape)
                        paths.Add(ape.GeoDraw.Geometry)
                    Next
                    ' The aperture geometries gathered in paths, along with the whole DataSet and
                    ' this element's table, are handed to CaricaCase to fill the rest of the
                    ' element.
                    _0_WPFLibrary.CaricaESalva.CaricaCase(pass, ds, paths, table)


                    ' A distance list that holds only a single 0 is treated as having no distances
                    ' and is emptied.
                    If pass.ObjTemplate.distances.count = 1 AndAlso pass.ObjTemplate.distances(0) = 0 Then
                        pass.ObjTemplate.distances.clear()
                    End If

                    Dim myBeams As New List(Of Short)
                    Dim myCutTypes As New List(Of EnumClass.TypeOfCut)
                    Dim Note As New List(Of String)
                    myBeams.Clear()
                    myCutTypes.Clear()
                    Note.Clear()
                    ' The loop runs once per entry in ObjTemplate.pathgeo and indexes Apertures by
                    ' the same j, so it needs at least as many apertures as path geometries or it
                    ' throws.
                    For j As Integer = 0 To pass.ObjTemplate.pathgeo.count - 1
                        myBeams.Add(CShort(pass.Apertures(j).Layer))
                        myCutTypes.Add(pass.Apertures(j).CutType)
                        Note.Add("")
                    Next

                    canvasPrev.InvalidateArrange()
                    canvasPrev.InvalidateMeasure()
                    canvasPrev.InvalidateVisual()

                    ' The canvas is pinned to its current rendered size before CalcolaCanvasSize
                    ' replaces it with a size in the part's proportions.
                    canvasPrev.Height = canvasPrev.ActualHeight
                    canvasPrev.Width = canvasPrev.ActualWidth
                    CalcolaCanvasSize(Val(ds.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", ".")), Val(ds.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", ".")))

                    ' The element is first redrawn at the part's width and height, then drawn with
                    ' 12-point labels and the global setting for showing labels.
                    pass.Redraw(canvasPrev, Val(ds.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", ".")), Val(ds.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", ".")))
                    pass.FontLabelSize = 12
                    pass.Draw(canvasPrev, Val(ds.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", ".")), Val(ds.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", ".")), VariabiliGlobali.VSettings.ShowPelLabel, False)


                End If
                ' The index advances for every table, so aperture tables are also counted and the
                ' offset at the aperture loop stays absolute.
                I = I + 1
            Next table


            ' A 2-unit black outline the size of the final canvas is added after all elements,
            ' framing the preview.
            Dim rect As New System.Windows.Shapes.Rectangle
            rect.Width = canvasPrev.Width
            rect.Height = canvasPrev.Height
            rect.Stroke = New SolidColorBrush(System.Windows.Media.Colors.Black)
            rect.StrokeThickness = 2
            canvasPrev.Children.Add(rect)
            Canvas.SetLeft(rect, 0)   'usato per modificare la posizione left
            Canvas.SetTop(rect, 0)

            ' The stacking order is set only after every element and the outline are on the
            ' canvas, so it covers all images.
            SetZindex()

        End If

    End Sub

    ''' <summary>
    ''' Invoking an empty handler synchronously at Background priority returns only after the
    ''' dispatcher has handled pending work of higher priority, such as layout and rendering.
    ''' </summary>
    Public Shared Sub DoEvents(dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)
    End Sub


    Private Shared Sub DoEventsHandler()

    End Sub

    ''' <summary>
    ''' Fits the part's proportions into a 650 x 540 box. For 1000 x 500 the canvas is 650 x 325.
    ''' For 800 x 700 the height 568.75 reaches 540, so it becomes 540 x 617.1. For 300 x 600 it is
    ''' 270 x 540, and a square is 540 x 540.
    ''' </summary>
    Private Sub CalcolaCanvasSize(ByVal w As Double, ByVal h As Double)
        Try    ' calcolo la grandezza del canvasPrev in base alle dimensioni del pezzo
            Dim w1 As Single = CSng(w)
            Dim h1 As Single = CSng(h)
            Dim riferimentoH As Integer = 540
            Dim riferimentoW As Integer = 650
            If w1 > h1 Then
                canvasPrev.Width = riferimentoW
                canvasPrev.Height = riferimentoW * h1 / w1
                If canvasPrev.Height >= riferimentoH Then
                    canvasPrev.Height = riferimentoH
                    canvasPrev.Width = riferimentoH * w1 / h1
                End If
            End If
            If w1 < h1 Then
                canvasPrev.Height = riferimentoH
                canvasPrev.Width = riferimentoH * w1 / h1
                If canvasPrev.Width >= riferimentoW Then
                    canvasPrev.Width = riferimentoW
                    canvasPrev.Height = riferimentoW * h1 / w1
                End If
            End If
            If w1 = h1 Then
                canvasPrev.Height = Math.Min(riferimentoW, riferimentoH)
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
    ''' Puts the largest images at the back. Images are sorted by the area of the Bounds of what
    ''' FunzioniGrafiche.DrGr returns for them, ascending, then reversed. Areas 400, 100 and 25 get
    ''' z-index 0, 1 and 2, so smaller images draw on top.
    ''' </summary>
    Private Sub SetZindex()
        ' sortedb is your list of UIElements

        Dim sortedb As New List(Of System.Windows.Controls.Image)
        sortedb.Clear()
        ' Only Image children take part; the outline rectangle and other shapes keep their default
        ' z-index.
        For Each ui As Object In canvasPrev.Children
            If TypeOf ui Is System.Windows.Controls.Image Then
                sortedb.Add(ui)
            End If

        Next

        sortedb.Sort(Function(ui1 As UIElement, ui2 As UIElement)
                         Dim b1 As Double = FunzioniGrafiche.DrGr(ui1).Bounds.Width * FunzioniGrafiche.DrGr(ui1).Bounds.Height
                         Dim b2 As Double = FunzioniGrafiche.DrGr(ui2).Bounds.Width * FunzioniGrafiche.DrGr(ui2).Bounds.Height
                         Return (b1.CompareTo(b2))
                     End Function)
        sortedb.Reverse()

        ' now loop through and set z-index
        Dim i As Integer = 0
        For Each s As Object In sortedb
            Controls.Panel.SetZIndex(s, i)
            i += 1
        Next s
    End Sub

    Private Sub cmdPrint_Click(sender As Object, e As RoutedEventArgs) Handles cmdExport.Click
        If Not Directory.Exists(VariabiliGlobali.PathSettings & "\SavedMat") Then
            Directory.CreateDirectory(VariabiliGlobali.PathSettings & "\SavedMat")
        End If
        ' Invalid file-name characters in the title are replaced with "_" by splitting on them and
        ' joining, so "A/B" becomes "A_B". The current time is appended with '/' changed to '-'
        ' and ':' changed to '_', in the current culture's format.
        Dim fra As String = VariabiliGlobali.PathSettings + "\SavedMat\" + String.Join("_", txtTitle.Text.Split(IO.Path.GetInvalidFileNameChars())) + Now.ToString.Replace("/", "-").ToString.Replace(":", "_") & ".png"

        ' The buttons are hidden so they do not appear in the image, and they are shown again
        ' right after saving.
        cmdClose.Visibility = Visibility.Hidden
        cmdFitPrint.Visibility = Visibility.Hidden
        cmdExport.Visibility = Visibility.Hidden
        cmdLogo.Visibility = Visibility.Hidden

        SaveToPng(Me, fra)

        cmdClose.Visibility = Visibility.Visible
        cmdFitPrint.Visibility = Visibility.Visible
        cmdExport.Visibility = Visibility.Visible
        cmdLogo.Visibility = Visibility.Visible

        ' Opens the new PNG and then its folder with their default shell handlers.
        Process.Start(fra)
        Process.Start(VariabiliGlobali.PathSettings + "\SavedMat")
    End Sub
    Private Sub SaveToPng(ByVal visual As FrameworkElement, ByVal fileName As String)
        Dim encoder = New PngBitmapEncoder()
        SaveUsingEncoder(visual, fileName, encoder)
    End Sub

    Private Sub SaveUsingEncoder(ByVal visual As FrameworkElement, ByVal fileName As String, ByVal encoder As BitmapEncoder)
        ' The bitmap is sized from the rendered width and height at 96 DPI, so one pixel matches
        ' one device-independent unit and the image matches the on-screen layout.
        Dim bitmap = New RenderTargetBitmap(CInt(visual.ActualWidth), CInt(visual.ActualHeight), 96, 96,
                                            PixelFormats.Pbgra32)
        bitmap.Render(visual)
        Dim frame = BitmapFrame.Create(bitmap)
        encoder.Frames.Add(frame)

        ' Using closes the file even if encoding fails; File.Create overwrites a file with the
        ' same name.
        Using stream = File.Create(fileName)
            encoder.Save(stream)
        End Using
    End Sub
    ''' <summary>
    ''' Prints the whole window to one landscape page by scaling it temporarily, then restores its
    ''' transform, buttons and size.
    ''' </summary>
    Private Sub cmdFitPrint_Click(sender As Object, e As RoutedEventArgs) Handles cmdFitPrint.Click
        'THIS RESIZE THE WINDOW TO EASY PRINT


        Dim oldTransform As Transform = Me.LayoutTransform
        Try
            Dim actualW As Double = Me.Width
            Dim actualH As Double = Me.Height
            cmdClose.Visibility = Visibility.Hidden
            cmdFitPrint.Visibility = Visibility.Hidden
            cmdExport.Visibility = Visibility.Hidden
            cmdLogo.Visibility = Visibility.Hidden

            'Sezione di trasformazione della scala del canvas

            Dim pDialog As New Controls.PrintDialog
            ' The application's main window is set to this window before the print dialog is
            ' shown.
            Application.Current.MainWindow = Window.GetWindow(Me)

            If pDialog.ShowDialog() = True Then

                ' Landscape is set after the user confirms, so it applies to the ticket used for
                ' both the capabilities and the print.
                pDialog.PrintTicket.PageOrientation =
                    Printing.PageOrientation.Landscape

                Dim pCapabilities As System.Printing.PrintCapabilities =
                    pDialog.PrintQueue.GetPrintCapabilities(pDialog.PrintTicket)

                Dim scaleX As Double =
                       pCapabilities.PageImageableArea.ExtentWidth / Me.ActualWidth
                Dim scaleY As Double =
                   pCapabilities.PageImageableArea.ExtentHeight / Me.ActualHeight

                ' The smaller ratio keeps the whole window on the page. A 1000 x 700 printable
                ' area with an 800 x 600 window gives 1.25 and 1.1667, so 1.1667 is used, and then
                ' 1.0667 after subtracting 0.1 for margin.
                Dim currentScale As Double = Math.Min(scaleX, scaleY)


                Me.LayoutTransform = New System.Windows.Media.ScaleTransform(currentScale - 0.1, currentScale - 0.1)

                ' Move user canvas below scaling.
                Dim sz As Size = New Size(
                      pCapabilities.PageImageableArea.ExtentWidth,
                      pCapabilities.PageImageableArea.ExtentHeight)
                ' Measuring and arranging at the printable origin lays the scaled window out on
                ' the page area before PrintVisual captures it.
                Me.Measure(sz)
                Me.Arrange(New Rect(New Point(
                                pCapabilities.PageImageableArea.OriginWidth,
                                pCapabilities.PageImageableArea.OriginHeight), sz))

                pDialog.PrintVisual(Me, txtTitle.Text)
            End If
            Me.LayoutTransform = oldTransform

            'fine sezione
            cmdClose.Visibility = Visibility.Visible
            cmdFitPrint.Visibility = Visibility.Visible
            cmdExport.Visibility = Visibility.Visible
            cmdLogo.Visibility = Visibility.Visible

            ' Minimizing, letting the dispatcher run, restoring the saved size, and running it
            ' again makes the window go through layout once more at its former size after the
            ' print arrangement.
            Me.WindowState = WindowState.Minimized

            DoEvents(Me.Dispatcher)
            Me.Width = actualW
            Me.Height = actualH

            DoEvents(Me.Dispatcher)
            Me.WindowState = WindowState.Normal


        Catch ex As Exception
            ' On failure the transform and buttons are restored and the message is shown; the
            ' window size is left as the print layout set it.
            Me.LayoutTransform = oldTransform
            cmdClose.Visibility = Visibility.Visible
            cmdFitPrint.Visibility = Visibility.Visible
            cmdExport.Visibility = Visibility.Visible
            cmdLogo.Visibility = Visibility.Visible
            MsgBox(ex.Message)



        End Try


    End Sub

#Region "Interface"


    Private Sub cmdLogo_Click(sender As Object, e As RoutedEventArgs) Handles cmdLogo.Click
        ' The dialog's result is not checked; cancelling leaves FileName empty, the extension test
        ' fails, and the current logo stays as it is.
        Dim fd As New Forms.OpenFileDialog
        fd.Filter = "Image|*.PNG;*.JPG;*.BMP"
        fd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        fd.ShowDialog()
        If fd.FileName.ToUpper.EndsWith(".PNG") Or fd.FileName.ToUpper.EndsWith(".JPG") Or fd.FileName.ToUpper.EndsWith(".BMP") Then
            If Directory.Exists(My.Application.Info.DirectoryPath & "\logo") Then
                ' The whole logo folder is removed so only the new file remains, because
                ' Window_Loaded picks png before jpg before bmp.
                Directory.Delete(My.Application.Info.DirectoryPath & "\logo", True)
            End If
            System.IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\logo")
            ' The file is named "logo" plus the last four characters of the chosen name, so
            ' "Brand.PNG" becomes "logo.PNG"; only three-letter extensions pass the test above.
            File.Copy(fd.FileName, My.Application.Info.DirectoryPath & "\logo\logo" & fd.SafeFileName.Substring(fd.SafeFileName.Length - 4))

            ' The new logo is reloaded with the same png, jpg, bmp order and the same in-memory
            ' read used when the window loads.
            If File.Exists(My.Application.Info.DirectoryPath + "\logo\logo.png") Then
                Dim memoryStream As New MemoryStream()
                Dim bitmapImage As New BitmapImage
                Dim bytes As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath + "\logo\logo.png")
                memoryStream.Write(bytes, 0, bytes.Length)

                'Force immediate read
                memoryStream.Position = 0

                bitmapImage.BeginInit()
                bitmapImage.StreamSource = memoryStream
                bitmapImage.EndInit()

                imgSelnovel.Source = bitmapImage
            Else
                If File.Exists(My.Application.Info.DirectoryPath + "\logo\logo.jpg") Then
                    Dim memoryStream As New MemoryStream()
                    Dim bitmapImage As New BitmapImage
                    Dim bytes As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath + "\logo\logo.jpg")
                    memoryStream.Write(bytes, 0, bytes.Length)

                    'Force immediate read
                    memoryStream.Position = 0

                    bitmapImage.BeginInit()
                    bitmapImage.StreamSource = memoryStream
                    bitmapImage.EndInit()

                    imgSelnovel.Source = bitmapImage
                Else
                    If File.Exists(My.Application.Info.DirectoryPath + "\logo\logo.bmp") Then
                        Dim memoryStream As New MemoryStream()
                        Dim bitmapImage As New BitmapImage
                        Dim bytes As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath + "\logo\logo.bmp")
                        memoryStream.Write(bytes, 0, bytes.Length)

                        'Force immediate read
                        memoryStream.Position = 0

                        bitmapImage.BeginInit()
                        bitmapImage.StreamSource = memoryStream
                        bitmapImage.EndInit()

                        imgSelnovel.Source = bitmapImage
                    End If
                End If
            End If
        End If
    End Sub

#End Region
#End Region
End Class
