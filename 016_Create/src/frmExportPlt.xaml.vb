' Renders plotter files made of PU and PD lines into preview drawings and saves snapshots of the
' whole window as PNG images. Clicking OK hides the input controls and runs Draw, which takes the
' file list for the base path and walks it two entries at a time: adjacent entries whose parent
' folder names match are drawn side by side, carica on canvasPrev and carica2 on canvasprev2,
' otherwise the first is drawn alone. After each drawing DoEvents lets the dispatcher render
' before SaveUsingEncoder captures the window, then the canvases are cleared. Window_Loaded and
' cmdLogo_Click share the logo folder, whose image appears in every snapshot.
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Partial Public Class frmExportPlt

    ''' <summary>
    ''' Sets both preview backgrounds from the colour theme and the base path from settings, then
    ''' shows a logo if one exists. ToUpper makes the theme match case-insensitive; a theme name not
    ''' listed leaves the canvas background unchanged.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'cambio il colore della canvas in base al tema con cui si sta lavorando
        Select Case VariabiliGlobali.VSettings.ColorTheme.ToUpper
            Case ("RED")
                canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
            Case ("GREEN")
                canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
            Case ("BLUE")
                canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
            Case ("YELLOW")
                canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFE0B509"))
            Case ("WHITE")
                canvasPrev.Background = New SolidColorBrush(Colors.White)
        End Select

        ' Same theme mapping for the second canvas, so both halves of a paired snapshot share one
        ' background.
        Select Case VariabiliGlobali.VSettings.ColorTheme.ToUpper
            Case ("RED")
                canvasprev2.Background = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
            Case ("GREEN")
                canvasprev2.Background = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
            Case ("BLUE")
                canvasprev2.Background = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
            Case ("YELLOW")
                canvasprev2.Background = New SolidColorBrush(Hex2RGB("#FFE0B509"))
            Case ("WHITE")
                canvasprev2.Background = New SolidColorBrush(Colors.White)
        End Select

        txtBasePath.Text = VariabiliGlobali.VSettings.DefaultPLTPath
        ' The logo is looked up as png, then jpg, then bmp, and only the first one found is shown;
        ' cmdLogo_Click keeps at most one of them by recreating the folder.
        If File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.png") Then
            Dim memStream As New MemoryStream
            Dim myImage As New BitmapImage
            ' ReadAllBytes opens and closes the file at once and the bitmap decodes from memory,
            ' so no handle stays open on the logo file, which lets cmdLogo_Click delete the folder
            ' later.
            Dim TextAsBytes() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.png")
            memStream.Write(TextAsBytes, 0, TextAsBytes.Length)
            ' Write leaves the stream positioned at its end; rewinding to 0 is needed or the
            ' decoder would find no data to read.
            memStream.Position = 0
            myImage.BeginInit()
            myImage.StreamSource = memStream
            myImage.EndInit()
            imgSelnovel.Source = myImage
        ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.jpg") Then
            Dim memStream As New MemoryStream
            Dim myImage As New BitmapImage
            Dim TextAsBytes() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.jpg")
            memStream.Write(TextAsBytes, 0, TextAsBytes.Length)
            memStream.Position = 0
            myImage.BeginInit()
            myImage.StreamSource = memStream
            myImage.EndInit()
            imgSelnovel.Source = myImage
        ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.bmp") Then
            Dim memStream As New MemoryStream
            Dim myImage As New BitmapImage
            Dim TextAsBytes() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.bmp")
            memStream.Write(TextAsBytes, 0, TextAsBytes.Length)
            memStream.Position = 0
            myImage.BeginInit()
            myImage.StreamSource = memStream
            myImage.EndInit()
            imgSelnovel.Source = myImage
        End If
    End Sub


    ''' <summary>
    ''' Exports every listed file as numbered PNGs under PathSettings\PLTExport. Within a folder,
    ''' numbers run 1, 2, 3 across successive snapshots and restart at 1 when the folder changes.
    ''' Only adjacent entries are ever paired, and only the immediate parent folder name is compared
    ''' and used, so two folders with the same name in different branches count as one.
    ''' </summary>
    Private Sub Draw()
        Dim basepath As String = txtBasePath.Text
        Dim i As Integer = 0
        Dim int As Integer = 1


        ' An empty list reaches the else branch, where the loop runs zero times and nothing is
        ' exported.
        Dim Lista As List(Of String) = FileHelper.GetFilesRecursivePLT(basepath)
        Me.Cursor = Cursors.Wait

        Dim primochar As String = ""
        Dim trovato As Boolean = False
        'CASO IN CUI C'E' SOLO UN FILE
        If Lista.Count = 1 Then

            ' The second-to-last piece of the backslash-split path is the parent folder name; for
            ' C:\P\ABC\x.plt it is ABC.
            Dim pps2 As String = Lista(0).Split("\")(Lista(0).Split("\").Count - 2)
            carica(Lista(0))
            ' The label shows the path relative to the base, upper-cased and without extension:
            ' base C:\P and file C:\P\ABC\x.plt give ABC\X. Replace is case-sensitive, so the
            ' prefix is removed only when its casing matches the listed path.
            lbl1.Content = Lista(0).Replace(basepath & "\", "").ToUpper.Replace(".PLT", "")
            ' The dispatcher must render the new drawing and label first, since SaveToPng captures
            ' the window as it currently stands.
            DoEvents(Dispatcher)
            ' Unchecked: one subfolder per source folder holding 1.png, 2.png and so on. Checked:
            ' all images sit directly in PLTExport named folder_n.png, e.g. ABC_1.png.
            If Not chkUniqueFolder.IsChecked = True Then
                If Not Directory.Exists(PathSettings & "\PLTExport\" & pps2) Then Directory.CreateDirectory(PathSettings & "\PLTExport\" & pps2)
                SaveToPng(Me, PathSettings & "\PLTExport\" & pps2 & "\1.png")
            Else
                If Not Directory.Exists(PathSettings & "\PLTExport\") Then Directory.CreateDirectory(PathSettings & "\PLTExport\")
                SaveToPng(Me, PathSettings & "\PLTExport\" & pps2.Replace("\", "_") & "_1.png")
            End If
            ' Clearing the canvases makes the next drawing start from an empty preview, because
            ' carica and carica2 only add children.
            canvasPrev.Children.Clear()
            canvasprev2.Children.Clear()
            DoEvents(Dispatcher)
            Me.Cursor = Cursors.Wait

        Else
            Dim Ch() As String
            Dim pp As String
            Dim pps As String

            ' The upper bound is evaluated once, but i is changed inside the body: after a lone
            ' file i is decremented so that, with Step 2, the next step starts at the unpaired
            ' neighbour.
            For i = (0) To (Lista.Count - 2) Step 2


                Ch = Lista(i).Split("\")
                Dim TT() As String
                TT = Lista(i + 1).Split("\")
                pp = Ch(Ch.Count - 2)
                pps = TT(TT.Count - 2)

                ' primochar holds the folder of the last saved pair; moving to another folder
                ' restarts numbering at 1. It stays empty until the first pair, so the first step
                ' never resets.
                If primochar <> pp And primochar <> "" Then
                    int = 1
                End If
                ' Two adjacent files from the same folder share one snapshot; otherwise only the
                ' first is drawn and the second becomes the start of the next step.
                If pp = pps Then

                    carica(Lista(i))
                    carica2(Lista(i + 1))
                    lbl1.Content = Lista(i).Replace(basepath & "\", "").ToUpper.Replace(".PLT", "")
                    lbl2.Content = Lista(i + 1).Replace(basepath & "\", "").ToUpper.Replace(".PLT", "")
                    DoEvents(Dispatcher)
                    If Not chkUniqueFolder.IsChecked = True Then
                        If Not Directory.Exists(PathSettings & "\PLTExport\" & pp) Then Directory.CreateDirectory(PathSettings & "\PLTExport\" & pp)
                    Else
                        If Not Directory.Exists(PathSettings & "\PLTExport\") Then Directory.CreateDirectory(PathSettings & "\PLTExport\")
                    End If
                    If chkUniqueFolder.IsChecked = True Then
                        SaveToPng(Me, PathSettings & "\PLTExport\" & pp.Replace("\", "_") & "_" & int & ".png")
                    Else
                        SaveToPng(Me, PathSettings & "\PLTExport\" & pp & "\" & int & ".png")
                    End If

                    canvasPrev.Children.Clear()
                    canvasprev2.Children.Clear()
                    DoEvents(Dispatcher)
                    Me.Cursor = Cursors.Wait
                    int += 1
                    primochar = pps

                Else

                    DoEvents(Dispatcher)
                    carica(Lista(i))
                    lbl1.Content = Lista(i).Replace(basepath & "\", "").ToUpper.Replace(".PLT", "")
                    lbl2.Content = ""
                    DoEvents(Dispatcher)
                    If Not chkUniqueFolder.IsChecked = True Then
                        If Not Directory.Exists(PathSettings & "\PLTExport\" & pp) Then Directory.CreateDirectory(PathSettings & "\PLTExport\" & pp)
                    Else
                        If Not Directory.Exists(PathSettings & "\PLTExport\") Then Directory.CreateDirectory(PathSettings & "\PLTExport\")
                    End If

                    If chkUniqueFolder.IsChecked = True Then
                        SaveToPng(Me, PathSettings & "\PLTExport\" & pp.Replace("\", "_") & "_" & int & ".png")
                    Else
                        SaveToPng(Me, PathSettings & "\PLTExport\" & pp & "\" & int & ".png")
                    End If
                    canvasPrev.Children.Clear()
                    DoEvents(Dispatcher)
                    Me.Cursor = Cursors.Wait
                    int += 1
                    ' i - 1 plus the loop's Step 2 makes the next step begin at the file that was
                    ' not drawn. Example: a1, a2, a3 in A and b1 in B give A\1 (a1 and a2), then
                    ' A\2 (a3 alone), then B\1 (b1 drawn by the block after the loop).
                    i = i - 1
                    int = 1

                End If

                ' trovato is set when the step just handled left index Count - 1 untouched, so the
                ' loop exits before reaching the last file and it is drawn alone below. With three
                ' files in one folder, the pair 0 and 1 sets it and file 2 becomes 2.png.
                If i + 1 = Lista.Count - 2 Then
                    trovato = True
                End If
            Next

            If trovato Then

                ' The last file is drawn alone; its number continues from the current value of
                ' int, or restarts at 1 when its subfolder differs from the last saved pair.
                Dim chUltimo() As String = Lista(Lista.Count - 1).Split("\")
                Dim strPath As String = chUltimo(chUltimo.Count - 2)
                If primochar <> strPath And primochar <> "" Then
                    int = 1
                End If

                If Not chkUniqueFolder.IsChecked = True Then
                    If Not Directory.Exists(PathSettings & "\PLTExport\" & strPath) Then Directory.CreateDirectory(PathSettings & "\PLTExport\" & strPath)
                Else
                    If Not Directory.Exists(PathSettings & "\PLTExport\") Then Directory.CreateDirectory(PathSettings & "\PLTExport\")
                End If
                carica(Lista(Lista.Count - 1))

                lbl1.Content = Lista(Lista.Count - 1).Replace(basepath & "\", "").ToUpper.Replace(".PLT", "")
                lbl2.Content = ""

                DoEvents(Dispatcher)

                If Not Directory.Exists(PathSettings & "\PLTExport\") Then Directory.CreateDirectory(PathSettings & "\PLTExport\")


                If chkUniqueFolder.IsChecked = True Then
                    SaveToPng(Me, PathSettings & "\PLTExport\" & strPath.Replace("\", "_") & "_" & int & ".png")
                Else
                    SaveToPng(Me, PathSettings & "\PLTExport\" & strPath & "\" & int & ".png")
                End If


                canvasPrev.Children.Clear()
                DoEvents(Dispatcher)
                Me.Cursor = Cursors.Wait
                int += 1
            End If

        End If
        ' The arrow cursor is restored for good only here; carica and carica2 reset it after each
        ' drawing, which is why Draw sets Wait again after every snapshot.
        Me.Cursor = Cursors.Arrow
    End Sub


    ''' <summary>
    ''' Each call gets a fresh encoder because SaveUsingEncoder adds its frame to the encoder it is
    ''' given.
    ''' </summary>
    Private Sub SaveToPng(ByVal visual As FrameworkElement, ByVal fileName As String)
        Dim encoder As New PngBitmapEncoder()
        SaveUsingEncoder(visual, fileName, encoder)
    End Sub

    Private Sub SaveUsingEncoder(ByVal visual As FrameworkElement, ByVal fileName As String, ByVal encoder As BitmapEncoder)
        ' The bitmap is sized to ActualWidth and ActualHeight at 96 DPI, one pixel per
        ' device-independent unit; CInt rounds, so 800.6 becomes 801. Draw passes the whole
        ' window, so labels, logo and both canvases are in the image.
        Dim bitmap As New RenderTargetBitmap(CInt(visual.ActualWidth), CInt(visual.ActualHeight), 96, 96, PixelFormats.Pbgra32)
        bitmap.Render(visual)

        Dim frame As BitmapFrame = BitmapFrame.Create(bitmap)
        encoder.Frames.Add(frame)

        ' File.Create overwrites an existing file, so exporting again replaces earlier PNGs that
        ' have the same names.
        Using stream As System.IO.FileStream = File.Create(fileName)
            encoder.Save(stream)
        End Using
    End Sub

    ''' <summary>
    ''' Reads one plotter file line by line into open figures: a PU line starts a figure at its
    ''' point, each PD line adds a straight segment, and any non-PD line closes the current figure
    ''' if it gained segments. The result is sized, centred and added to canvasPrev as a
    ''' white-stroked image. A missing file leaves the canvas unchanged.
    ''' </summary>
    Private Sub carica(ByVal path As String)
        If Not File.Exists(path) Then
            Exit Sub
        End If
        Me.Cursor = Cursors.Wait
        DoEvents(Dispatcher)

        Dim sgm As PathSegmentCollection = New PathSegmentCollection
        Dim pf As PathFigure = New PathFigure
        Dim pfc As PathFigureCollection = New PathFigureCollection

        Dim res As Boolean = False
        Dim Testo As String = ""
        Dim X As Single = 0
        Dim Y As Single = 0
        Dim ln As New LineSegment
        Dim inode As Integer
        Dim xPiccolo As Single = 0
        Dim yPiccolo As Single = 0
        Dim xpr As Single = 0
        Dim ypr As Single = 0
        Dim minimoX As Single = Nothing
        Dim minimoY As Single = Nothing


        ' FreeFile picks an unused number for the VB file functions; the Finally below closes it
        ' even if reading or parsing throws.
        Dim vk As Integer = FreeFile()
        FileOpen(vk, path, OpenMode.Input)

        Try
        While Not EOF(vk)
            Testo = LineInput(vk).Trim
            ' Closing on any line other than PD makes a run of PD lines one polyline; res shows
            ' the figure gained at least one segment, so figures with only a start point are
            ' dropped.
            If Not Testo.StartsWith("PD") Then
                If res Then
                    pf.Segments = sgm
                    pfc.Add(pf)
                    res = False
                End If

            End If
            If Testo.StartsWith("PU") Then

                inode = InStr(Testo, " ")
                If inode = 0 Then inode = InStr(Testo, ",")
                ' X and Y are separated by a space or a comma. Example "PU100 200;": inode = 6,
                ' Mid from char 3 gives "100 " and Val stops at the space, so X = 100; the Y slice
                ' drops the last character, giving "200". A bare PU or PD keeps the last coordinates.
                If inode > 0 Then
                    X = Val(Mid(Testo, 3, inode - 2))
                    Y = Val(Mid(Testo, inode + 1, Testo.Length - inode - 1))
                End If
                ' Coordinates are multiplied by 25.4 and divided by 1000 + RatioPLTUI; with
                ' RatioPLTUI at 16, X = 1016 gives 25.4. PD points below use the same factor.
                xpr = X * 25.4 / (1000 + CDbl(VariabiliGlobali.VSettings.RatioPLTUI))
                ypr = Y * 25.4 / (1000 + CDbl(VariabiliGlobali.VSettings.RatioPLTUI))
                xPiccolo = xpr
                yPiccolo = ypr
                pf = New PathFigure
                pf.IsClosed = False
                sgm = New PathSegmentCollection
                sgm.Clear()
                pf.StartPoint = New Point(xPiccolo, yPiccolo)
                minimoX = xpr
                minimoY = ypr
            End If

            If Testo.StartsWith("PD") Then

                inode = InStr(Testo, " ")
                If inode = 0 Then inode = InStr(Testo, ",")
                If inode > 0 Then
                    X = Val(Mid(Testo, 3, inode - 2))
                    Y = Val(Mid(Testo, inode + 1, Testo.Length - inode - 1))
                End If
                xpr = X * 25.4 / (1000 + CDbl(VariabiliGlobali.VSettings.RatioPLTUI))
                ypr = Y * 25.4 / (1000 + CDbl(VariabiliGlobali.VSettings.RatioPLTUI))
                ' A PD point equal to the current pen position adds no zero-length segment and
                ' does not set res on its own.
                If xpr = xPiccolo And ypr = yPiccolo Then
                Else
                    res = True
                    ln = New LineSegment
                    ln.Point = New Point(xpr, ypr)
                    minimoX = Math.Min(minimoX, xpr)
                    minimoY = Math.Min(minimoY, ypr)
                    sgm.Add(ln)
                    xPiccolo = xpr
                    yPiccolo = ypr
                End If
            End If
        End While

            ' The last figure must be flushed here because no following line is left to trigger
            ' the close above.
            If res Then
                pf.Segments = sgm
                pfc.Add(pf)
            End If
        Finally
            FileClose(vk)
        End Try

        Dim t As String = pf.StartPoint.X & " - " & pf.StartPoint.Y & vbCrLf
        Dim pathgeo As New PathGeometry
        pathgeo.Figures = pfc

        ' The fitting size is the larger bound plus 30%, e.g. bounds 200 by 100 give 260, and that
        ' one value is passed as both width and height.
        Dim dimensione As Double
        If pathgeo.Bounds.Width >= pathgeo.Bounds.Height Then
            dimensione = pathgeo.Bounds.Width + pathgeo.Bounds.Width * 30 / 100
        Else
            dimensione = pathgeo.Bounds.Height + pathgeo.Bounds.Height * 30 / 100
        End If
        pathgeo = FunzioniGrafiche.PathGeometryToVideoCoord(pathgeo, canvasPrev, dimensione, dimensione)
        ' These offsets centre the converted geometry: a 400-wide canvas and 300-wide bounds give
        ' X1 = 50. They need canvasPrev to have an explicit Width and Height, since unset sizes
        ' are NaN. The same offsets go to MoveToXY and to Canvas.SetLeft and SetTop.
        Dim X1 As Double = (canvasPrev.Width - pathgeo.Bounds.Width) / 2
        Dim Y1 As Double = (canvasPrev.Height - pathgeo.Bounds.Height) / 2
        pathgeo = _0_WPFLibrary.TrasformGeo.MoveToXY(pathgeo, X1, Y1)


        Dim pathDrawing As New GeometryDrawing
        pathDrawing.Geometry = pathgeo

        ' Only strokes are drawn, with a white pen of CostantiGlobali.PEN_SIZE and a transparent
        ' fill, so open figures show as lines.
        pathDrawing.Pen = New Pen(New SolidColorBrush(Colors.White), CostantiGlobali.PEN_SIZE)
        pathDrawing.Brush = New SolidColorBrush(Colors.Transparent)

        Dim myDrawingGroup As New DrawingGroup()
        myDrawingGroup.Children.Add(pathDrawing)

        Dim myDrawingImage As New DrawingImage(myDrawingGroup)
        Dim Image As New System.Windows.Controls.Image
        Image.Source = myDrawingImage
        Image.BitmapEffect = FunzioniGrafiche.Bevel(1.2, 250, 0.12, 0.5)
        canvasPrev.Children.Add(Image)
        ' The last child is the Image just added.
        Canvas.SetLeft(canvasPrev.Children(canvasPrev.Children.Count - 1), X1)
        Canvas.SetTop(canvasPrev.Children(canvasPrev.Children.Count - 1), Y1)
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Same parsing, sizing and placement as carica, but onto canvasprev2 with offsets X2 and Y2; a
    ''' change to one routine must be mirrored in the other or the two halves of a pair would be
    ''' drawn differently.
    ''' </summary>
    Private Sub carica2(ByVal path As String)
        If Not File.Exists(path) Then
            Exit Sub
        End If
        Me.Cursor = Cursors.Wait
        DoEvents(Dispatcher)

        Dim sgm As PathSegmentCollection = New PathSegmentCollection
        Dim pf As PathFigure = New PathFigure
        Dim pfc As PathFigureCollection = New PathFigureCollection

        Dim res As Boolean = False
        Dim Testo As String = ""
        Dim X As Single = 0
        Dim Y As Single = 0
        Dim ln As New LineSegment
        Dim inode As Integer
        Dim xPiccolo As Single = 0
        Dim yPiccolo As Single = 0
        Dim xpr As Single = 0
        Dim ypr As Single = 0
        Dim minimoX As Single = Nothing
        Dim minimoY As Single = Nothing


        Dim vk As Integer = FreeFile()
        FileOpen(vk, path, OpenMode.Input)

        Try
        While Not EOF(vk)
            Testo = LineInput(vk).Trim
            If Not Testo.StartsWith("PD") Then
                If res Then
                    pf.Segments = sgm
                    pfc.Add(pf)
                    res = False
                End If

            End If
            If Testo.StartsWith("PU") Then

                inode = InStr(Testo, " ")
                If inode = 0 Then inode = InStr(Testo, ",")
                If inode > 0 Then
                    X = Val(Mid(Testo, 3, inode - 2))
                    Y = Val(Mid(Testo, inode + 1, Testo.Length - inode - 1))
                End If
                xpr = X * 25.4 / (1000 + CDbl(VariabiliGlobali.VSettings.RatioPLTUI))
                ypr = Y * 25.4 / (1000 + CDbl(VariabiliGlobali.VSettings.RatioPLTUI))
                xPiccolo = xpr
                yPiccolo = ypr
                pf = New PathFigure
                pf.IsClosed = False
                sgm = New PathSegmentCollection
                sgm.Clear()
                pf.StartPoint = New Point(xPiccolo, yPiccolo)
                minimoX = xpr
                minimoY = ypr

            End If

            If Testo.StartsWith("PD") Then

                inode = InStr(Testo, " ")
                If inode = 0 Then inode = InStr(Testo, ",")
                If inode > 0 Then
                    X = Val(Mid(Testo, 3, inode - 2))
                    Y = Val(Mid(Testo, inode + 1, Testo.Length - inode - 1))
                End If
                xpr = X * 25.4 / (1000 + CDbl(VariabiliGlobali.VSettings.RatioPLTUI))
                ypr = Y * 25.4 / (1000 + CDbl(VariabiliGlobali.VSettings.RatioPLTUI))
                If xpr = xPiccolo And ypr = yPiccolo Then
                Else
                    res = True
                    ln = New LineSegment
                    ln.Point = New Point(xpr, ypr)
                    minimoX = Math.Min(minimoX, xpr)
                    minimoY = Math.Min(minimoY, ypr)
                    sgm.Add(ln)
                    xPiccolo = xpr
                    yPiccolo = ypr
                End If
            End If

        End While

            If res Then
                pf.Segments = sgm
                pfc.Add(pf)
            End If
        Finally
            FileClose(vk)
        End Try

        Dim t As String = pf.StartPoint.X & " - " & pf.StartPoint.Y & vbCrLf
        Dim pathgeo As New PathGeometry
        pathgeo.Figures = pfc

        Dim dimensione As Double
        If pathgeo.Bounds.Width >= pathgeo.Bounds.Height Then
            dimensione = pathgeo.Bounds.Width + pathgeo.Bounds.Width * 30 / 100
        Else
            dimensione = pathgeo.Bounds.Height + pathgeo.Bounds.Height * 30 / 100
        End If
        pathgeo = FunzioniGrafiche.PathGeometryToVideoCoord(pathgeo, canvasprev2, dimensione, dimensione)
        Dim X2 As Double = (canvasprev2.Width - pathgeo.Bounds.Width) / 2
        Dim Y2 As Double = (canvasprev2.Height - pathgeo.Bounds.Height) / 2
        pathgeo = _0_WPFLibrary.TrasformGeo.MoveToXY(pathgeo, X2, Y2)


        Dim pathDrawing As New GeometryDrawing
        pathDrawing.Geometry = pathgeo

        pathDrawing.Pen = New Pen(New SolidColorBrush(Colors.White), CostantiGlobali.PEN_SIZE)
        pathDrawing.Brush = New SolidColorBrush(Colors.Transparent)

        Dim myDrawingGroup As New DrawingGroup()
        myDrawingGroup.Children.Add(pathDrawing)

        Dim myDrawingImage As New DrawingImage(myDrawingGroup)
        Dim Image As New System.Windows.Controls.Image
        Image.Source = myDrawingImage
        Image.BitmapEffect = FunzioniGrafiche.Bevel(1.2, 250, 0.12, 0.5)
        canvasprev2.Children.Add(Image)
        Canvas.SetLeft(canvasprev2.Children(canvasprev2.Children.Count - 1), X2)
        Canvas.SetTop(canvasprev2.Children(canvasprev2.Children.Count - 1), Y2)
        Me.Cursor = Cursors.Arrow

    End Sub


    ''' <summary>
    ''' Invoking an empty handler synchronously at Background priority returns only after the
    ''' dispatcher has run pending work of higher priority, such as layout and rendering, so the
    ''' screen shows new drawings and labels before the next step.
    ''' </summary>
    Public Sub DoEvents(ByVal dispatch As Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), _
            DispatcherPriority.Background)
    End Sub

    Private Sub DoEventsHandler()
        ' Does nothing
    End Sub

    ''' <summary>
    ''' The inputs are hidden during export so they are not captured, since SaveToPng renders the
    ''' whole window; Draw runs synchronously on the UI thread, and the controls return once every
    ''' file has been saved.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        cmdOk.Visibility = Windows.Visibility.Hidden
        cmdCancel.Visibility = Windows.Visibility.Hidden
        lblBasePAth.Visibility = Windows.Visibility.Hidden
        txtBasePath.Visibility = Windows.Visibility.Hidden
        cmdBasePath.Visibility = Windows.Visibility.Hidden
        chkUniqueFolder.Visibility = Windows.Visibility.Hidden
        cmdLogo.Visibility = Windows.Visibility.Hidden
        Draw()
        cmdOk.Visibility = Windows.Visibility.Visible
        cmdCancel.Visibility = Windows.Visibility.Visible
        lblBasePAth.Visibility = Windows.Visibility.Visible
        txtBasePath.Visibility = Windows.Visibility.Visible
        cmdBasePath.Visibility = Windows.Visibility.Visible
        chkUniqueFolder.Visibility = Windows.Visibility.Visible
        cmdLogo.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdBasePath_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdBasePath.Click
        ' The dialog's result is not checked; the path box takes whatever SelectedPath holds after
        ' the dialog closes, starting from the current text.
        Dim dialog As New System.Windows.Forms.FolderBrowserDialog
        dialog.SelectedPath = txtBasePath.Text

        dialog.ShowDialog()

        txtBasePath.Text = dialog.SelectedPath

    End Sub


    ''' <summary>
    ''' Installs a new logo: the logo folder is deleted and recreated so it holds only the chosen
    ''' image, because Window_Loaded and the code below show the first of png, jpg and bmp they
    ''' find.
    ''' </summary>
    Private Sub cmdLogo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdLogo.Click
        Dim dialog As New System.Windows.Forms.OpenFileDialog
        dialog.Filter = "Image|*.PNG;*.JPG;*.BMP"
        dialog.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
        dialog.ShowDialog()
        ' A cancelled dialog leaves FileName empty, so this test fails and nothing changes;
        ' testing the upper-cased name matches extensions in any case.
        If dialog.FileName.ToUpper.EndsWith(".PNG") Or dialog.FileName.ToUpper.EndsWith(".JPG") Or dialog.FileName.ToUpper.EndsWith(".BMP") Then
            If Directory.Exists(My.Application.Info.DirectoryPath & "\logo") Then Directory.Delete(My.Application.Info.DirectoryPath & "\logo", True)
            Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\logo")
            ' The last four characters of the file name give the extension with its dot: Brand.JPG
            ' becomes logo.JPG. The lower-case File.Exists checks below depend on the file system
            ' ignoring case, as usual Windows volumes do.
            File.Copy(dialog.FileName, My.Application.Info.DirectoryPath & "\logo\logo" & dialog.SafeFileName.Substring(dialog.SafeFileName.Length - 4))
            ' Same loading as in Window_Loaded, so the new logo shows at once and appears in every
            ' later snapshot.
            If File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.png") Then
                Dim memStream As New MemoryStream
                Dim myImage As New BitmapImage
                Dim TextAsBytes() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.png")
                memStream.Write(TextAsBytes, 0, TextAsBytes.Length)
                memStream.Position = 0
                myImage.BeginInit()
                myImage.StreamSource = memStream
                myImage.EndInit()
                imgSelnovel.Source = myImage
            ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.jpg") Then
                Dim memStream As New MemoryStream
                Dim myImage As New BitmapImage
                Dim TextAsBytes() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.jpg")
                memStream.Write(TextAsBytes, 0, TextAsBytes.Length)
                memStream.Position = 0
                myImage.BeginInit()
                myImage.StreamSource = memStream
                myImage.EndInit()
                imgSelnovel.Source = myImage
            ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.bmp") Then
                Dim memStream As New MemoryStream
                Dim myImage As New BitmapImage
                Dim TextAsBytes() As Byte = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.bmp")
                memStream.Write(TextAsBytes, 0, TextAsBytes.Length)
                memStream.Position = 0
                myImage.BeginInit()
                myImage.StreamSource = memStream
                myImage.EndInit()
                imgSelnovel.Source = myImage
            End If
        End If
    End Sub
End Class
