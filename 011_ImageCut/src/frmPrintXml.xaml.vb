' Shows a print preview of one saved job. At load it reads a handoff XML file into a DataSet,
' fills the header text boxes from its first table, and draws each later table as a PassElement on
' canvasPrev, sized to fit the canvas. The public margin fields must be set by the caller before
' the window loads, because Window_Loaded is the only place that reads them. The finished window
' can be exported as a PNG or printed fitted to the page, and both paths hide the four command
' buttons while the window is captured. A logo image kept in the application's logo folder is
' shown in imgSelnovel and can be replaced from here.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports _0_WPFLibrary
Imports VStudioWDLL
Imports VStudioWDLL.FunzioniESub
Imports VStudioWDLL.LavorazioneShared
Imports System.Printing

Public Class frmPrintXml

#Region "Constructor"
    Public Sub New()

        ' Chiamata richiesta dalla finestra di progettazione.
        InitializeComponent()

        ' Aggiungere le eventuali formazioni di inizializzazione dopo la chiamata a InitializeComponent().

    End Sub
#End Region

    ''' <summary>
    ''' Each margin field is written, formatted with VSettings.FormatString, into txtTop, txtBottom,
    ''' txtLeft or txtRight in Window_Loaded, and only there.
    ''' </summary>
    Public t As Double
    Public b As Double
    Public l As Double
    Public r As Double
    ''' <summary>
    ''' Set to "Print" in Window_Loaded, which overwrites any value a caller stored, and later used
    ''' as the print job description in cmdFitPrint_Click.
    ''' </summary>
    Public title As String


#Region "Controls Methods"

    Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click

        Close()

    End Sub

    ''' <summary>
    ''' Load order matters: carica runs after txtDate is set to today, so a loaded file replaces
    ''' that date with its own OrderDate, while a missing file leaves today's date.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        title = "Print"

        ImpostaLingua(Me, title)

        'Imposta colore del fondo del canvas in base al tema colore:

        Select Case VStudioWDLL.LavorazioneShared.VSettings.ColorTheme.ToUpper
            Case = "RED"
                Me.canvasPrev.Background = New System.Windows.Media.SolidColorBrush(Hex2RGB("#FFFF5E00"))

            Case = "GREEN"
                Me.canvasPrev.Background = New System.Windows.Media.SolidColorBrush(Hex2RGB("#FFB0C81D"))
            Case = "BLUE"
                Me.canvasPrev.Background = New System.Windows.Media.SolidColorBrush(Hex2RGB("#FF00ADFF"))
            Case = "YELLOW"
                Me.canvasPrev.Background = New System.Windows.Media.SolidColorBrush(Hex2RGB("#FFE0B509"))
            Case = "WHITE"
                Me.canvasPrev.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
        End Select

        Me.txtDate.Text = Now.Date

        carica(VStudioWDLL.LavorazioneShared.PathSettings & "\PrintPass.vxml")

        txtTop.Text = Format(t, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        txtLeft.Text = Format(l, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        txtRight.Text = Format(r, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        txtBottom.Text = Format(b, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        txtTitle.Text = title

        ' The handoff file is consumed once, so reopening this window without a new file shows an
        ' empty preview; File.Delete does not throw when the file is already absent.
        System.IO.File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\PrintPass.vxml")

        ' Only the first existing file of logo.png, logo.jpg and logo.bmp is shown. The bytes are
        ' copied into a MemoryStream instead of using the file as the source, so the file on disk
        ' is not held open and cmdLogo_Click can later delete the logo folder.
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.png") Then
            Dim mstream As New System.IO.MemoryStream
            Dim bmpimg As New System.Windows.Media.Imaging.BitmapImage
            Dim byteimg() As Byte = System.IO.File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.png")
            mstream.Write(byteimg, 0, byteimg.Length)
            mstream.Position = 0
            bmpimg.BeginInit()
            bmpimg.StreamSource = mstream
            bmpimg.EndInit()
            imgSelnovel.Source = bmpimg
        ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.jpg") Then
            Dim mstream As New System.IO.MemoryStream
            Dim bmpimg As New System.Windows.Media.Imaging.BitmapImage
            Dim byteimg() As Byte = System.IO.File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.jpg")
            mstream.Write(byteimg, 0, byteimg.Length)
            mstream.Position = 0
            bmpimg.BeginInit()
            bmpimg.StreamSource = mstream
            bmpimg.EndInit()
            imgSelnovel.Source = bmpimg
        ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.bmp") Then
            Dim mstream As New System.IO.MemoryStream
            Dim bmpimg As New System.Windows.Media.Imaging.BitmapImage
            Dim byteimg() As Byte = System.IO.File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.bmp")
            mstream.Write(byteimg, 0, byteimg.Length)
            mstream.Position = 0
            bmpimg.BeginInit()
            bmpimg.StreamSource = mstream
            bmpimg.EndInit()
            imgSelnovel.Source = bmpimg
        End If

    End Sub

    ''' <summary>
    ''' Table 0 must hold the header in its first row (UM, Width, Height, customer and order
    ''' fields), and every later table one drawable element in its first row (Geometry, Layer,
    ''' TypeOfCut, ToolCode). Nothing happens if the file does not exist.
    ''' </summary>
    Private Sub carica(path As String)
        If System.IO.File.Exists(path) Then
            Dim ds As New DataSet
            ds.ReadXmlSchema(path)
            ds.ReadXml(path)

            ' These placeholders are shown until the real values are assigned below.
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

            '_______________________________________IMPOSTAZIONI
            Dim Conversionfactor As Double = 1.0

            ' The factor converts the file's unit into the unit in VSettings.UM. The three tests
            ' run in sequence, so a later match overwrites an earlier one, and an unrecognized
            ' setting leaves 1.0. Example: a file in INCH with settings in MM gives 25.4, so a
            ' Width of 10 becomes 254.
            If ds.Tables.Item(0).Rows(0).Item("UM").ToString.ToUpper.Contains("MM") = True Then
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then Conversionfactor = 1
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then Conversionfactor = 0.03937007874015748
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then Conversionfactor = 0.1
            End If
            If ds.Tables.Item(0).Rows(0).Item("UM").ToString.ToUpper.Contains("INCH") = True Then
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then Conversionfactor = 25.4
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then Conversionfactor = 1
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then Conversionfactor = 2.54
            End If
            If ds.Tables.Item(0).Rows(0).Item("UM").ToString.ToUpper.Contains("CM") = True Then
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then Conversionfactor = 10
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then Conversionfactor = 0.39370078740157477
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then Conversionfactor = 1
            End If
            '______________________________________

            Dim w As Double = Val(ds.Tables(0).Rows(0).Item("Width")) * Conversionfactor
            Dim h As Double = Val(ds.Tables(0).Rows(0).Item("Height")) * Conversionfactor
            ' w and h are now in the target unit, and they drive both the canvas aspect ratio and
            ' the drawing size of each element.
            txtW.Text = w
            txtH.Text = h
            txtUM.Text = ds.Tables(0).Rows(0).Item("UM")

            txtCustomerID.Text = ds.Tables(0).Rows(0).Item("CustomerID")
            txtCustomerName.Text = ds.Tables(0).Rows(0).Item("CustomerName")
            txtCustomerAddress.Text = ds.Tables(0).Rows(0).Item("Address")
            txtNorder.Text = ds.Tables(0).Rows(0).Item("OrderID")
            txtDate.Text = ds.Tables(0).Rows(0).Item("OrderDate")
            txtDueDate.Text = ds.Tables(0).Rows(0).Item("DueDate")
            txtNotes.Text = ds.Tables(0).Rows(0).Item("Notes")

            ' The canvas is sized once before the loop. DoEvents then lets the dispatcher run the
            ' pending layout, so ActualWidth and ActualHeight reflect the new size when the loop
            ' reads them.
            CalcolaCanvasSize(w, h)

            DoEvents(Me.Dispatcher)

            ' The loop starts at 1 because table 0 is the header. With only a header table it runs
            ' zero times and only the border is drawn.
            For index As Integer = 1 To ds.Tables.Count - 1
                ' UNDO is held False while elements are built and added, and it is set back to
                ' True only after the loop.
                UNDO = False
                Dim geoList As New List(Of System.Windows.Media.PathGeometry)
                ' The geometry string is converted with the same factor as w and h, so shapes and
                ' canvas share one unit.
                geoList.Add(TrasformGeo.FromStringToGeo(ds.Tables(index).Rows(0).Item("Geometry"), Conversionfactor))
                Dim v000Obj As New V000(geoList)
                Dim layer As Integer = ds.Tables(index).Rows(0).Item("Layer")
                Dim layerList As New List(Of Short)
                layerList.Add(layer)
                Dim toc As Integer = ds.Tables(index).Rows(0).Item("TypeOfCut")
                Dim cutList As New List(Of VStudioClass.EnumClass.TypeOfCut)
                cutList.Add(toc)
                Dim toollist As New List(Of String)
                toollist.Add(VStudioClass.Utility.ConvertiToolCode(ds.Tables(index).Rows(0).Item("ToolCode")))
                Dim el As New PassElement(v000Obj, layerList, cutList, toollist, True)

                Me.canvasPrev.InvalidateArrange()
                Me.canvasPrev.InvalidateMeasure()
                Me.canvasPrev.InvalidateVisual()

                ' The canvas is pinned to its current laid-out size before CalcolaCanvasSize
                ' recomputes it from w and h, so each element is drawn against the same canvas
                ' dimensions.
                Me.canvasPrev.Height = Me.canvasPrev.ActualHeight
                Me.canvasPrev.Width = Me.canvasPrev.ActualWidth

                CalcolaCanvasSize(w, h)

                el.Draw(Me.canvasPrev, w, h)

                ' Besides being drawn, the element is registered in the PassElements list of
                ' MyPassP, cast to Passepartout.
                CType(MyPassP, Passepartout).PassElements.Add(el)
                DoEvents(Me.Dispatcher)
            Next

            UNDO = True

            ' The drawn images are re-stacked by area before the border is added.
            SetZindex()

            ' A black border, 2 units thick, matches the canvas size and sits at its top-left
            ' corner.
            Dim rect As New Shapes.Rectangle
            rect.Width = Me.canvasPrev.Width
            rect.Height = Me.canvasPrev.Height
            rect.Stroke = New System.Windows.Media.SolidColorBrush(Colors.Black)
            rect.StrokeThickness = 2
            Me.canvasPrev.Children.Add(rect)
            Canvas.SetLeft(rect, 0)
            Canvas.SetTop(rect, 0)

            SetZindex()

        End If
    End Sub

    ''' <summary>
    ''' Invokes an empty handler at Background priority. Invoke blocks until the handler runs, and
    ''' layout and render work has higher priority, so everything already queued at those levels is
    ''' processed first.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), Windows.Threading.DispatcherPriority.Background)
    End Sub

    Private Shared Sub DoEventsHandler()
    End Sub


    ''' <summary>
    ''' Fits a w by h aspect ratio into the canvas. Example: 1000 by 500 gives width 550 and height
    ''' 275; 500 by 1000 gives height 540 and width 270; 1000 by 990 first gives height 544.5, which
    ''' is clamped to 540 with width about 545.45; equal sides give 540 by 540. Any exception is
    ''' swallowed and the canvas keeps its previous size.
    ''' </summary>
    Private Sub CalcolaCanvasSize(w As Double, h As Double)

        Try
            Dim cw As Single = w
            Dim ch As Single = h

            Dim CanvasSizeMax As Integer = 540
            Dim CanvasSizeMin As Integer = 550

            If cw > ch Then
                Me.canvasPrev.Width = CanvasSizeMin
                Me.canvasPrev.Height = (CanvasSizeMin * ch) / (cw)

                'controllare che la height non sia troppo grande!
                If Me.canvasPrev.Height >= CanvasSizeMax Then
                    Me.canvasPrev.Height = CanvasSizeMax
                    Me.canvasPrev.Width = (CanvasSizeMax * cw) / (ch)
                End If
            End If
            If cw < ch Then

                Me.canvasPrev.Height = CanvasSizeMax
                Me.canvasPrev.Width = (CanvasSizeMax * cw) / (ch)

                'controllare che la width non sia troppo grande!
                If Me.canvasPrev.Width >= CanvasSizeMin Then
                    Me.canvasPrev.Width = CanvasSizeMin
                    Me.canvasPrev.Height = ((CanvasSizeMin * CanvasSizeMax) / CanvasSizeMin)
                End If
            End If

            If cw = ch Then
                Me.canvasPrev.Height = Math.Min(CanvasSizeMin, CanvasSizeMax)
                Me.canvasPrev.Width = Me.canvasPrev.Height
            End If

            Me.canvasPrev.InvalidateMeasure()
            Me.canvasPrev.InvalidateArrange()
            Me.canvasPrev.InvalidateVisual()

            Me.canvasPrev.InvalidateArrange()
            Me.canvasPrev.InvalidateMeasure()
            Me.canvasPrev.InvalidateVisual()

        Catch ex As Exception
            'blank
        End Try

    End Sub

    ''' <summary>
    ''' Sorts the Image children by the area of DrGr(...).Bounds and reverses the order, so the
    ''' largest gets ZIndex 0 and each smaller one sits above it. Children that are not Images, such
    ''' as the border rectangle, keep their own ZIndex.
    ''' </summary>
    Private Sub SetZindex()
        Dim piclist As New List(Of Controls.Image)
        piclist.Clear()
        For Each item In Me.canvasPrev.Children
            If TypeOf item Is Controls.Image = True Then
                piclist.Add(CType(item, Controls.Image))
            End If
        Next
        piclist.Sort(Function(ui1 As UIElement, ui2 As UIElement) (DrGr(ui1).Bounds.Width * DrGr(ui1).Bounds.Height).CompareTo(DrGr(ui2).Bounds.Width * DrGr(ui2).Bounds.Height))

        piclist.Reverse()

        Dim cz As Integer = 0
        For Each pic In piclist
            Panel.SetZIndex(pic, cz)
            cz += 1
        Next

    End Sub
#End Region

    ''' <summary>
    ''' Bound to cmdExport. Creates the SavedMat folder if needed, renders the whole window to a PNG
    ''' named from the title and the current time, then opens both the image and the folder through
    ''' the shell.
    ''' </summary>
    Private Sub cmdPrint_Click(sender As Object, e As RoutedEventArgs) Handles cmdExport.Click

        Dim path As String = ""

        If Not System.IO.Directory.Exists(VStudioWDLL.LavorazioneShared.PathSettings & "\SavedMat") Then
            System.IO.Directory.CreateDirectory(VStudioWDLL.LavorazioneShared.PathSettings & "\SavedMat")
        End If

        ' "/" and ":" from the timestamp, and every character not allowed in a file name from the
        ' title, are replaced because Windows file names cannot contain them.
        path = VStudioWDLL.LavorazioneShared.PathSettings & "\SavedMat\" & String.Join("_", txtTitle.Text.Split(System.IO.Path.GetInvalidFileNameChars())) & Now.ToString.Replace("/", "-").ToString.Replace(":", "_") & ".png"

        ' The buttons are hidden only for the capture, so they do not appear in the image.
        Me.cmdClose.Visibility = Windows.Visibility.Hidden
        Me.cmdFitPrint.Visibility = Windows.Visibility.Hidden
        Me.cmdExport.Visibility = Windows.Visibility.Hidden
        Me.cmdLogo.Visibility = Windows.Visibility.Hidden

        SaveToPng(Me, path)

        Me.cmdClose.Visibility = Windows.Visibility.Visible
        Me.cmdFitPrint.Visibility = Windows.Visibility.Visible
        Me.cmdExport.Visibility = Windows.Visibility.Visible
        Me.cmdLogo.Visibility = Windows.Visibility.Visible

        Process.Start(path)
        Process.Start(VStudioWDLL.LavorazioneShared.PathSettings & "\SavedMat")

    End Sub

    Private Sub SaveToPng(visual As FrameworkElement, fileName As String)
        Dim encoder As New System.Windows.Media.Imaging.PngBitmapEncoder()
        SaveUsingEncoder(visual, fileName, encoder)
    End Sub

    Private Sub SaveUsingEncoder(visual As FrameworkElement, fileName As String, encoder As System.Windows.Media.Imaging.BitmapEncoder)
        ' The bitmap matches the element's ActualWidth and ActualHeight at 96 DPI, so one
        ' device-independent unit maps to one pixel. File.Create replaces any file with the same
        ' name.
        Dim bitmap As New System.Windows.Media.Imaging.RenderTargetBitmap(CInt(visual.ActualWidth), CInt(visual.ActualHeight), 96, 96, System.Windows.Media.PixelFormats.Pbgra32)
        bitmap.Render(visual)
        Dim frame As System.Windows.Media.Imaging.BitmapFrame = System.Windows.Media.Imaging.BitmapFrame.Create(bitmap)
        encoder.Frames.Add(frame)

        Using stream As System.IO.FileStream = System.IO.File.Create(fileName)
            encoder.Save(stream)
        End Using
    End Sub

    ''' <summary>
    ''' Prints the whole window scaled to fit the printable area, then restores its transform,
    ''' buttons and size.
    ''' </summary>
    Private Sub cmdFitPrint_Click(sender As Object, e As RoutedEventArgs) Handles cmdFitPrint.Click

        ' The transform is saved so both the normal path and the Catch block can put the layout
        ' back.
        Dim oldTransform As Transform = Me.LayoutTransform
        Try

            ' The window's Width and Height are captured before scaling so they can be reapplied
            ' after printing.
            Dim w As Double = Me.Width
            Dim h As Double = Me.Height

            Me.cmdClose.Visibility = Windows.Visibility.Hidden
            Me.cmdFitPrint.Visibility = Windows.Visibility.Hidden
            Me.cmdExport.Visibility = Windows.Visibility.Hidden
            Me.cmdLogo.Visibility = Windows.Visibility.Hidden


            Dim p As New Controls.PrintDialog()
            Dim pc As PrintCapabilities

            Application.Current.MainWindow = Window.GetWindow(Me)
            If CBool(p.ShowDialog()) Then
                ' Landscape is set after the dialog closes, and the capabilities are queried for
                ' that ticket, so the imageable area reflects the landscape page.
                p.PrintTicket.PageOrientation = Printing.PageOrientation.Landscape

                pc = p.PrintQueue.GetPrintCapabilities(p.PrintTicket)

                ' The smaller of the two ratios keeps the whole window on the page, and the result
                ' is then reduced by 0.1. Example: an imageable area of 1000 by 700 and a window
                ' of 800 by 600 give min(1.25, 1.1667) = 1.1667, applied as 1.0667.
                Dim scale As Double = Math.Min(pc.PageImageableArea.ExtentWidth / Me.ActualWidth, pc.PageImageableArea.ExtentHeight / Me.ActualHeight)

                Me.LayoutTransform = New Media.ScaleTransform(scale - 0.1, scale - 0.1)
                Dim sz As System.Windows.Size = New System.Windows.Size(pc.PageImageableArea.ExtentWidth, pc.PageImageableArea.ExtentHeight)
                ' Measure and Arrange at the imageable origin lay the scaled window out for the
                ' page before PrintVisual captures it.
                Me.Measure(sz)
                Me.Arrange(New System.Windows.Rect(New System.Windows.Point(pc.PageImageableArea.OriginWidth, pc.PageImageableArea.OriginHeight), sz))

                p.PrintVisual(Me, title)

            End If

            Me.LayoutTransform = oldTransform
            Me.cmdClose.Visibility = Windows.Visibility.Visible
            Me.cmdFitPrint.Visibility = Windows.Visibility.Visible
            Me.cmdExport.Visibility = Windows.Visibility.Visible
            Me.cmdLogo.Visibility = Windows.Visibility.Visible

            'IMPORTANTISSIMO UTILIZZO QUESTO ESPEDIENTE FOLLE PER RIDIMENSIONARE IL CANVAS DATO CHE IL TRANSFORM NE AUMENTAVA LE DIMENSIONI/POSIZIONE

            Me.WindowState = WindowState.Minimized

            DoEvents(Me.Dispatcher)

            ' Each DoEvents lets layout run between the minimize, the size restore and the return
            ' to the Normal state.
            Me.Width = w
            Me.Height = h

            DoEvents(Me.Dispatcher)


            'SCUSATE PER I PROBLEMI!!!

            Me.WindowState = WindowState.Normal

        Catch ex As Exception
            ' The Catch path restores the transform and buttons but not the window size or state,
            ' then shows the message.
            Me.LayoutTransform = oldTransform
            Me.cmdClose.Visibility = Windows.Visibility.Visible
            Me.cmdFitPrint.Visibility = Windows.Visibility.Visible
            Me.cmdExport.Visibility = Windows.Visibility.Visible
            Me.cmdLogo.Visibility = Windows.Visibility.Visible
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub cmdLogo_Click(sender As Object, e As RoutedEventArgs) Handles cmdLogo.Click

        ' The dialog's result is not checked. A cancelled dialog leaves FileName empty, which
        ' fails the extension test, so nothing changes.
        Dim sfd As New System.Windows.Forms.OpenFileDialog
        sfd.Filter = "Image|*.PNG;*.JPG;*.BMP"
        sfd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        sfd.ShowDialog()

        If (sfd.FileName.ToUpper.EndsWith(".PNG")) Or (sfd.FileName.ToUpper.EndsWith(".JPG")) Or (sfd.FileName.ToUpper.EndsWith(".BMP")) Then
            ' The whole folder is deleted so only the new logo remains, and the png, jpg, bmp
            ' priority used at load cannot pick up an older file.
            If System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "\logo") = True Then
                System.IO.Directory.Delete(My.Application.Info.DirectoryPath & "\logo", True)
            End If
            System.IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\logo")
            ' The last four characters of the chosen name become the extension, so "brand.PNG"
            ' becomes "logo.PNG". Windows matches file names without regard to case, so the
            ' logo.png check below still finds it.
            System.IO.File.Copy(sfd.FileName, My.Application.Info.DirectoryPath & "\logo\logo" & sfd.SafeFileName.Substring(sfd.SafeFileName.Length - 4))
            ' The image is loaded the same way as in Window_Loaded, so the new logo is shown at
            ' once.
            If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.png") Then
                Dim mstream As New System.IO.MemoryStream
                Dim bmpimg As New System.Windows.Media.Imaging.BitmapImage
                Dim byteimg() As Byte = System.IO.File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.png")
                mstream.Write(byteimg, 0, byteimg.Length)
                mstream.Position = 0
                bmpimg.BeginInit()
                bmpimg.StreamSource = mstream
                bmpimg.EndInit()
                imgSelnovel.Source = bmpimg
            ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.jpg") Then
                Dim mstream As New System.IO.MemoryStream
                Dim bmpimg As New System.Windows.Media.Imaging.BitmapImage
                Dim byteimg() As Byte = System.IO.File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.jpg")
                mstream.Write(byteimg, 0, byteimg.Length)
                mstream.Position = 0
                bmpimg.BeginInit()
                bmpimg.StreamSource = mstream
                bmpimg.EndInit()
                imgSelnovel.Source = bmpimg
            ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.bmp") Then
                Dim mstream As New System.IO.MemoryStream
                Dim bmpimg As New System.Windows.Media.Imaging.BitmapImage
                Dim byteimg() As Byte = System.IO.File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.bmp")
                mstream.Write(byteimg, 0, byteimg.Length)
                mstream.Position = 0
                bmpimg.BeginInit()
                bmpimg.StreamSource = mstream
                bmpimg.EndInit()
                imgSelnovel.Source = bmpimg
            End If
        End If
    End Sub

End Class
