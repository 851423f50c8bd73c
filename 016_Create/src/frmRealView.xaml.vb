' Shows a modal, maximized preview of a passepartout inside a sample picture frame, with each
' layer painted in a chosen color and a picture shown through the larger openings of the lowest
' layer in use. apri restores the picture path and frame sample from small files beside the
' executable, then BuildRealView turns the source apertures into millimetre geometry grouped in
' RLayer objects, hands them to the frame and shows the dialog. The color, picture, background and
' frame handlers change realpass, the swatches or the frame and then call InvalidateVisual on
' pfControl so it redraws. Layer and background colors are written to RealColor.dat on closing and
' read back by the next build, and export saves pfControl as a cropped PNG.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Windows.Xps.Packaging
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Markup
Imports VStudioClass.EnumClass
Imports Utility


Public Class frmRealView

    ''' <summary>
    ''' Source passed to apri; BuildRealView and the picture handler read its apertures again
    ''' through LayerPresentiPass.
    ''' </summary>
    Dim OriginalPass As Passepartout
    ''' <summary>
    ''' Layers drawn by the frame; index i holds layer number i + 1, matching the Button, cmdMDB and
    ''' Rectangle digits used by the color handlers.
    ''' </summary>
    Dim realpass As New RPassepartout
    ''' <summary>
    ''' Picture shown through the openings; taken from imagepath.dat when that names an existing
    ''' file, otherwise girasoles.jpg beside the executable.
    ''' </summary>
    Dim ImagePath As String

    ''' <summary>
    ''' Everything is prepared before ShowDialog, which blocks until the window closes. The frame
    ''' sample index must be set before BuildRealView, because the build reads the Tag of the
    ''' selected item.
    ''' </summary>
    Public Sub apri(passP As Passepartout, stato As WindowState)
        Me.WindowState = Windows.WindowState.Maximized
        Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
        OriginalPass = passP
        If IO.File.Exists(My.Application.Info.DirectoryPath & "\imagepath.dat") Then
            Dim ipath As String = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\imagepath.dat")
            If IO.File.Exists(ipath) Then
                ImagePath = ipath
            Else
                ImagePath = My.Application.Info.DirectoryPath & "\girasoles.jpg"
            End If
        Else
            ImagePath = My.Application.Info.DirectoryPath & "\girasoles.jpg"
        End If

        If IO.File.Exists(My.Application.Info.DirectoryPath & "\framesample.dat") Then
            ' The file holds the index as text, written by the selection handler, and is converted
            ' to Integer on assignment. Setting the index raises SelectionChanged, whose handler
            ' checks pfControl.PictureFrame, which BuildRealView only assigns later.
            cboFrameSamples.SelectedIndex = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\framesample.dat")
        Else
            cboFrameSamples.SelectedIndex = 0
        End If

        BuildRealView()
        Me.ShowDialog()
    End Sub

    Private Sub BuildRealView()

        Dim frameprofile As FrameProfile
        Dim frame As PictureFrame
        Dim listalayer As List(Of RLayer)
        Dim layer As RLayer

        If IO.File.Exists(VariabiliGlobali.PathSettings & "\RealColor.dat") Then
            Dim RealColors() As String = IO.File.ReadAllLines(VariabiliGlobali.PathSettings & "\RealColor.dat")
            For i = 0 To 8
                Me.FindName("Rectangle" & i + 1).fill = New SolidColorBrush(Hex2RGB(RealColors(i)))
            Next
            Try
                RectangleBG.Fill = New SolidColorBrush(Hex2RGB(RealColors(9)))
            Catch

            End Try
        End If

        ' The preview grid shares the background swatch brush, so both start with the same color.
        grdPrev.Background = RectangleBG.Fill

        frameprofile = New FrameProfile("000", 40, Nothing)
        ' The profile picture is a pack resource whose file name is the Tag of the selected combo
        ' item.
        frameprofile.ProfileImage = BitmapFrame.Create(New Uri("pack://application:,,,/immagini/" & cboFrameSamples.SelectedItem.Tag, UriKind.Absolute))
        frame = New PictureFrame
        ' The frame's inner size is the pass size after Millimetri, minus 5 on each axis; for
        ' example 300 by 200 gives 295 by 195.
        frame.InternalSize = New Size(Millimetri(OriginalPass.Width) - 5, Millimetri(OriginalPass.Height) - 5)
        frame.Profile = frameprofile
        Dim ff As New FramePlanner
        ' The frame is planned before it is given to the control, so the control receives a
        ' planned frame.
        ff.Plan(frame)
        pfControl.PictureFrame = frame

        listalayer = New List(Of RLayer)
        ' One RLayer is made for every number from 1 up to the highest layer in use, so gaps stay
        ' as empty layers; apertures on layers 2 and 4 give four RLayers, with 1 and 3 empty. Each
        ' layer starts with the color of its swatch.
        For ln = 0 To LayerPresentiPass(OriginalPass).Max - 1
            layer = New RLayer
            layer.Width = Millimetri(OriginalPass.Width)
            layer.Height = Millimetri(OriginalPass.Height)
            layer.Color = CType(CType(Me.FindName("Rectangle" & ln + 1), Rectangle).Fill, SolidColorBrush).Color
            listalayer.Add(layer)
        Next

        For Each pe As PassElement In OriginalPass.PassElements
            For Each ap As Apertura In pe.Apertures
                ' The aperture geometry is cast to PathGeometry, and each of its figures becomes
                ' its own frozen geometry in millimetres, added to the layer of its aperture with
                ' the mapped process type.
                For Each figure As PathFigure In CType(ap.GeoDraw.Geometry, PathGeometry).Figures
                    Dim pg As New PathGeometry
                    pg.Figures.Add(PathFigureTOmm(figure.Clone))
                    pg.Freeze()
                    listalayer(ap.Layer - 1).Objects.Add(New LayerObject With {.Process = ToCTOLayerProcessType(ap.CutType), .Geometry = pg})
                Next
            Next
        Next

        realpass.Layers.InsertRange(0, listalayer)
        Dim layerImage As LayerImage
        ' Lowest layer number in use; only its openings get the picture.
        Dim liviewer = LayerPresentiPass(OriginalPass).Min
        For Each lo In realpass.Layers(liviewer - 1).Objects
            ' Only Cut and RevCut objects are openings that can show the picture.
            If lo.Process = EnumCl.LayerProcessType.Cut Or lo.Process = EnumCl.LayerProcessType.RevCut Then
                Dim ok = True
                For Each alo In realpass.Layers(liviewer - 1).Objects
                    ' The opening is skipped when its fill contains any other object on the same layer.
                    If alo IsNot lo AndAlso lo.Geometry.FillContains(alo.Geometry) Then
                        ok = False
                        Exit For
                    End If
                Next
                ' Openings under 6400 square units get no picture; an 80 by 80 square is exactly
                ' 6400 and passes, while 79 by 80 gives 6320 and is skipped.
                If GetGeometryArea(lo.Geometry) < 6400 Then ok = False
                If ok Then
                    layerImage = New LayerImage()
                    ' Each accepted opening loads its own flipped copy of the picture.
                    layerImage.Image = LoadBitmapFlippedY(ImagePath)
                    layerImage.Opening = lo
                    realpass.Layers(liviewer - 1).Images.Add(layerImage)
                End If
            End If
        Next

        ' The pass is given to the frame only after all layers, objects and images are filled in.
        frame.Pass = realpass

    End Sub

    ''' <summary>
    ''' Start point and every segment point go through Millimetri, and the new segments are stroked.
    ''' The typed For Each casts every segment, so a segment that is not a LineSegment raises
    ''' InvalidCastException.
    ''' </summary>
    Private Function PathFigureTOmm(pf As PathFigure) As PathFigure
        Dim newfigure As New PathFigure
        newfigure.StartPoint = New Point(Millimetri(CType(pf.StartPoint, Point).X), Millimetri(CType(pf.StartPoint, Point).Y))
        For Each ls As LineSegment In pf.Segments
            newfigure.Segments.Add(New LineSegment(New Point(Millimetri(CType(ls.Point, Point).X), Millimetri(CType(ls.Point, Point).Y)), True))
        Next
        Return newfigure
    End Function

    ''' <summary>
    ''' A TypeOfCut not listed here reaches the end of the function and returns the zero value of
    ''' LayerProcessType.
    ''' </summary>
    Private Function ToCTOLayerProcessType(toc As TypeOfCut) As EnumCl.LayerProcessType
        Select Case toc
            Case TypeOfCut.Cutting
                Return EnumCl.LayerProcessType.Cut
            Case TypeOfCut.Drop
                Return EnumCl.LayerProcessType.Drop
            Case TypeOfCut.Raschiatura
                Return EnumCl.LayerProcessType.Pen
            Case TypeOfCut.Incisione
                Return EnumCl.LayerProcessType.Debossing
            Case TypeOfCut.VGroove
                Return EnumCl.LayerProcessType.VGroove
            Case TypeOfCut.RevCutting
                Return EnumCl.LayerProcessType.RevCut
            Case TypeOfCut.Creasing
                Return EnumCl.LayerProcessType.Creasing
            Case TypeOfCut.Perforating
                Return EnumCl.LayerProcessType.Perforating
        End Select
    End Function

    ''' <summary>
    ''' The ScaleTransform(1, -1) mirrors the picture vertically, and the result is frozen before it
    ''' is returned.
    ''' </summary>
    Private Function LoadBitmapFlippedY(fileName As String) As System.Windows.Media.Imaging.BitmapSource
        Dim bitmapSource As BitmapSource = BitmapFrame.Create(New Uri(fileName))
        Dim flippedBitmapSource As New TransformedBitmap()
        flippedBitmapSource.BeginInit()
        flippedBitmapSource.Source = bitmapSource
        flippedBitmapSource.Transform = New ScaleTransform(1, -1)
        flippedBitmapSource.EndInit()
        flippedBitmapSource.Freeze()
        Return flippedBitmapSource
    End Function

    ''' <summary>
    ''' Curves are flattened into line points, each figure's area is found with the shoelace
    ''' formula, and the signed areas are summed before Math.Abs. Because of this, figures wound in
    ''' opposite directions cancel each other out, so an inner figure reduces the total. Example
    ''' square (0,0), (10,0), (10,10), (0,10): the cross terms are 0, 100, 100 and 0, giving 200,
    ''' half of which is 100.
    ''' </summary>
    Private Function GetGeometryArea(geometry As Geometry) As Double
        ' Se la geometria è nulla, restituisce 0
        If geometry Is Nothing Then Return 0

        ' Applicare il flattening alla geometria
        Dim flattenedPath As PathGeometry = geometry.GetFlattenedPathGeometry()

        ' Signed sum across all figures of the geometry.
        Dim area As Double = 0

        ' Iterare attraverso le figure del percorso
        For Each figure As PathFigure In flattenedPath.Figures
            ' Saltare le figure senza segmenti
            If figure.Segments.Count = 0 Then Continue For

            ' Creare una lista di punti includendo il punto di partenza della figura
            Dim points As New List(Of Point)()
            points.Add(figure.StartPoint)

            ' Aggiungere tutti i punti dai segmenti della figura
            For Each segment In figure.Segments
                Dim lineSegment = TryCast(segment, LineSegment)
                If lineSegment IsNot Nothing Then
                    points.Add(lineSegment.Point)
                Else
                    Dim polySegment = TryCast(segment, PolyLineSegment)
                    If polySegment IsNot Nothing Then
                        For Each pt As Point In polySegment.Points
                            points.Add(pt)
                        Next
                    End If
                End If
            Next

            ' Calcolo formula Shoelace per aree
            If points.Count < 3 Then Continue For ' Meno di 3 punti non formano un'area valida

            Dim tempArea As Double = 0.0
            For i As Integer = 0 To points.Count - 1
                Dim current As Point = points(i)
                ' The modulo wraps the last point back to the first, closing the polygon; a
                ' repeated closing point adds a zero term.
                Dim nextPoint As Point = points((i + 1) Mod points.Count)
                tempArea += current.X * nextPoint.Y - nextPoint.X * current.Y
            Next
            area += 0.5 * tempArea

        Next
        Return Math.Abs(area)
    End Function

    ''' <summary>
    ''' Runs during ShowDialog, after BuildRealView, when the named controls exist and their margins
    ''' can be read.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Title)
        CaricaTema()
        InvertiPosizioniLayer()

    End Sub

    ''' <summary>
    ''' Maps the theme name, case-insensitively, to one brush, used as the foreground of the nine
    ''' layer buttons and the picture and export buttons.
    ''' </summary>
    Private Sub CaricaTema()
        Dim sc As SolidColorBrush
        Select Case VSettings.ColorTheme.ToUpper
            Case "RED"
                sc = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
            Case "GREEN"
                sc = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
            Case "BLUE"
                sc = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
            Case "YELLOW"
                sc = New SolidColorBrush(Hex2RGB("#FFE0B509"))
            Case "WHITE"
                sc = New SolidColorBrush(Colors.White)
        End Select
        For i = 1 To 9
            Me.FindName("Button" & i).foreground = sc
            cmdChangeImage.Foreground = sc
            cmdExport.Foreground = sc
        Next
    End Sub

    ''' <summary>
    ''' When ReversedLayer is set, the top margins of the pairs 1 and 9, 2 and 8, 3 and 7, 4 and 6
    ''' are swapped for the label, swatch and button, so the column is flipped vertically and 5
    ''' stays in place. The tops of ind are saved first, then replaced with those of 10 - ind, and
    ''' the saved values go to 10 - ind. The tops are stored as Integer, so fractional margins are
    ''' rounded. A failing lookup skips the rest of that pair only.
    ''' </summary>
    Private Sub InvertiPosizioniLayer()
        If VSettings.ReversedLayer Then
            For ind = 1 To 4
                Try
                    Dim lux As Integer = Me.FindName("l" & ind).margin.top
                    Dim lbx As Integer = Me.FindName("Rectangle" & ind).margin.top
                    Dim ltx As Integer = Me.FindName("Button" & ind).margin.top
                    Me.FindName("l" & ind).margin = New Thickness(Me.FindName("l" & ind).margin.left, Me.FindName("l" & 10 - ind).margin.top, Me.FindName("l" & ind).margin.right, Me.FindName("l" & ind).margin.bottom)
                    Me.FindName("Rectangle" & ind).margin = New Thickness(Me.FindName("Rectangle" & ind).margin.left, Me.FindName("Rectangle" & 10 - ind).margin.top, Me.FindName("Rectangle" & ind).margin.right, Me.FindName("Rectangle" & ind).margin.bottom)
                    Me.FindName("Button" & ind).margin = New Thickness(Me.FindName("Button" & ind).margin.left, Me.FindName("Button" & 10 - ind).margin.top, Me.FindName("Button" & ind).margin.right, Me.FindName("Button" & ind).margin.bottom)


                    Me.FindName("l" & 10 - ind).margin = New Thickness(Me.FindName("l" & 10 - ind).margin.left, lux, Me.FindName("l" & 10 - ind).margin.right, Me.FindName("l" & 10 - ind).margin.bottom)
                    Me.FindName("Rectangle" & 10 - ind).margin = New Thickness(Me.FindName("Rectangle" & 10 - ind).margin.left, lbx, Me.FindName("Rectangle" & 10 - ind).margin.right, Me.FindName("Rectangle" & 10 - ind).margin.bottom)
                    Me.FindName("Button" & 10 - ind).margin = New Thickness(Me.FindName("Button" & 10 - ind).margin.left, ltx, Me.FindName("Button" & 10 - ind).margin.right, Me.FindName("Button" & 10 - ind).margin.bottom)

                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Invoking an empty handler at Background priority blocks until the dispatcher has worked
    ''' through its pending higher-priority work, such as layout and rendering.
    ''' </summary>
    Public Shared Sub DoEvents(dispatch As Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)
    End Sub

    Private Shared Sub DoEventsHandler()
    End Sub

    ''' <summary>
    ''' Distinct layer numbers used by any aperture, in first-seen order; callers only take Max or
    ''' Min, so the order does not matter to them.
    ''' </summary>
    Private Function LayerPresentiPass(p As Passepartout) As List(Of Integer)
        Dim risultato As New List(Of Integer)
        Dim retainedlayer As Integer
        For Each pe In p.PassElements
            For Each ap In pe.Apertures
                retainedlayer = ap.Layer
                If Not risultato.Contains(retainedlayer) Then risultato.Add(retainedlayer)
            Next
        Next
        Return risultato
    End Function

    ''' <summary>
    ''' The last character of the button name selects the layer, which works for digits 1 to 9. The
    ''' swatch is always recolored, while the RLayer is changed only if it exists; Button7 with four
    ''' layers only updates the swatch, which is still saved on closing.
    ''' </summary>
    Private Sub Button9_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click, Button9.Click, Button8.Click, Button7.Click, Button6.Click, Button5.Click, Button4.Click, Button3.Click, Button2.Click
        Dim cd As New Forms.ColorDialog
        If cd.ShowDialog = Forms.DialogResult.OK Then
            Me.FindName("Rectangle" & Microsoft.VisualBasic.Right(sender.name, 1)).fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(cd.Color.A, cd.Color.R, cd.Color.G, cd.Color.B))
            Dim numeroLayer As Integer = Microsoft.VisualBasic.Right(sender.name, 1)
            If realpass.Layers.Count >= numeroLayer Then
                realpass.Layers(numeroLayer - 1).Color = System.Windows.Media.Color.FromArgb(cd.Color.A, cd.Color.R, cd.Color.G, cd.Color.B)
                pfControl.InvalidateVisual()
            End If
        End If
    End Sub

    Private Sub cmdExport_Click(sender As Object, e As RoutedEventArgs) Handles cmdExport.Click
        If Not Directory.Exists(VariabiliGlobali.PathSettings & "\SavedMat") Then Directory.CreateDirectory(VariabiliGlobali.PathSettings & "\SavedMat")
        ' The characters / and : from the current date and time text are replaced so the text can
        ' be used in a file name.
        Dim Pathname = VariabiliGlobali.PathSettings & "\SavedMat\RealView" & Now.ToString.Replace("/", "-").ToString.Replace(":", "_") & ".png"
        SaveToPng(Me.pfControl, Pathname)
        ' Both the PNG and its folder are opened through the shell.
        Process.Start(Pathname)
        Process.Start(VariabiliGlobali.PathSettings & "\SavedMat")
    End Sub

    Private Sub SaveToPng(ByVal visual As FrameworkElement, ByVal fileName As String)
        Dim encoder As BitmapEncoder = New PngBitmapEncoder()
        SaveUsingEncoder(visual, fileName, encoder)
    End Sub

    Private Sub SaveUsingEncoder(ByVal visual As FrameworkElement, ByVal fileName As String, ByVal encoder As BitmapEncoder)
        ' The whole control is rendered at 96 DPI, then cropped to the picture rectangle, rounded
        ' outward. A rectangle at 10.4, 20.7 sized 100.2 by 50.1 becomes 10, 20 sized 101 by 51.
        ' When the rectangle is empty, no file is written.
        Dim bitmap As New RenderTargetBitmap(CInt(visual.ActualWidth), CInt(visual.ActualHeight), 96, 96, PixelFormats.Pbgra32)
        bitmap.Render(visual)
        Dim ir = Me.pfControl.GetPictureRect()
        If Not ir.IsEmpty Then
            Dim newBitmap = New CroppedBitmap(bitmap, New Int32Rect(CInt(Math.Floor(ir.X)), CInt(Math.Floor(ir.Y)), CInt(Math.Ceiling(ir.Width)), CInt(Math.Ceiling(ir.Height))))
            Dim frame As BitmapFrame = BitmapFrame.Create(newBitmap)
            encoder.Frames.Add(frame)
            Using stream As Stream = File.Create(fileName)
                encoder.Save(stream)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Writes the nine swatch colors and then the background, one per line, in the order
    ''' BuildRealView reads them through Hex2RGB. The casts assume every swatch fill is a
    ''' SolidColorBrush, which every handler here assigns.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Dim testo As String = ""
        For l = 1 To 9
            testo = testo & CType(CType(Me.FindName("Rectangle" & l), Rectangle).Fill, SolidColorBrush).Color.ToString & (vbCrLf)
        Next
        testo = testo & CType(RectangleBG.Fill, SolidColorBrush).Color.ToString & (vbCrLf)
        File.WriteAllText(VariabiliGlobali.PathSettings & "\RealColor.dat", testo)
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The dialog result is not checked; an empty FileName means nothing was chosen. The new path
    ''' is saved for the next apri, and every image on the lowest layer is reloaded from it.
    ''' </summary>
    Private Sub cmdChangeImage_Click(sender As Object, e As RoutedEventArgs) Handles cmdChangeImage.Click
        Dim ofd As New Forms.OpenFileDialog
        ofd.Filter = "JPG files|*.JPG|PNG files|*.PNG|BMP files|*.BMP"
        ofd.ShowDialog()
        If ofd.FileName <> "" Then
            ImagePath = ofd.FileName
            File.WriteAllText(My.Application.Info.DirectoryPath & "\imagepath.dat", ImagePath)
            Dim liviewer = LayerPresentiPass(OriginalPass).Min
            For Each layerimg In realpass.Layers(liviewer - 1).Images
                layerimg.Image = LoadBitmapFlippedY(ImagePath)
            Next
            pfControl.InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Skipped while pfControl has no frame, which covers the index set in apri. Otherwise the
    ''' index is saved and only the Profile is replaced; the frame size and plan stay as built.
    ''' </summary>
    Private Sub cboFrameSamples_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboFrameSamples.SelectionChanged
        If pfControl.PictureFrame IsNot Nothing Then
            File.WriteAllText(My.Application.Info.DirectoryPath & "\framesample.dat", cboFrameSamples.SelectedIndex)
            Dim frameprofile As New FrameProfile("000", 40, Nothing)
            frameprofile.ProfileImage = BitmapFrame.Create(New Uri("pack://application:,,,/immagini/" & cboFrameSamples.SelectedItem.Tag, UriKind.Absolute))
            pfControl.PictureFrame.Profile = frameprofile
            pfControl.InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Separate brushes are given to the swatch and the grid; only the swatch color is written to
    ''' RealColor.dat on closing.
    ''' </summary>
    Private Sub cmdBG_Click(sender As Object, e As RoutedEventArgs) Handles cmdBG.Click
        Dim cd As New Forms.ColorDialog
        If cd.ShowDialog = Forms.DialogResult.OK Then
            RectangleBG.Fill = New SolidColorBrush(Color.FromArgb(cd.Color.A, cd.Color.R, cd.Color.G, cd.Color.B))
            grdPrev.Background = New SolidColorBrush(Color.FromArgb(cd.Color.A, cd.Color.R, cd.Color.G, cd.Color.B))
            pfControl.InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' frmSceltaMatColor returns a color string, parsed by ColorConverter. As in the Button
    ''' handlers, the last digit of the button name picks the swatch and the layer.
    ''' </summary>
    Private Sub cmdMDB1_Click(sender As Object, e As RoutedEventArgs) Handles cmdMDB1.Click, cmdMDB2.Click, cmdMDB3.Click, cmdMDB4.Click, cmdMDB5.Click, cmdMDB6.Click, cmdMDB7.Click, cmdMDB8.Click, cmdMDB9.Click
        Dim f As New frmSceltaMatColor
        f.ShowDialog()
        If f.SelectedMatColor <> "" Then
            Me.FindName("Rectangle" & Microsoft.VisualBasic.Right(sender.name, 1)).fill = New SolidColorBrush(ColorConverter.ConvertFromString(f.SelectedMatColor))
            Dim numeroLayer As Integer = Microsoft.VisualBasic.Right(sender.name, 1)
            If realpass.Layers.Count >= numeroLayer Then
                realpass.Layers(numeroLayer - 1).Color = ColorConverter.ConvertFromString(f.SelectedMatColor)
                pfControl.InvalidateVisual()
            End If
        End If
    End Sub

End Class
