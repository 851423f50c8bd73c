' Exports four families of canvas templates (S, C, M, X) as PNG images. It places them two at a
' time as backgrounds of two preview canvases on this window and renders the entire window to a
' file. The OK handler hides the buttons, runs Draw and closes the window. Draw walks each
' template list in pairs, labels each canvas with its family letter and a three-digit number, and
' pumps the dispatcher so layout and rendering catch up before it captures the window. A logo
' image from a logo folder beside the executable is shown on load and can be replaced through a
' file dialog.
Imports System.Windows.Threading
Imports System.Windows.Controls.Canvas
Imports System.Windows.Media.Imaging
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Linq
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows
Imports System
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Text
Imports System.Threading


Partial Public Class frmExportTemplate
    ''' <summary>
    ''' Letter of the family being exported; Draw overwrites it on each pass and uses it in the
    ''' labels and folder names.
    ''' </summary>
    Public Family As String
    ''' <summary>
    ''' Template canvases for each family, filled from outside this class; Draw only reads them, in
    ''' the order S, C, M, X.
    ''' </summary>
    Public STemplate As New List(Of Canvas)
    Public CTemplate As New List(Of Canvas)
    Public MTemplate As New List(Of Canvas)
    Public XTemplate As New List(Of Canvas)

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Looks for logo.png, then logo.jpg, then logo.bmp, and shows only the first one found.
        ' The bytes are copied into a MemoryStream so the file is closed after reading, which lets
        ' cmdLogo_Click later delete the logo folder.
        If File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.png") Then
            Dim mStream As New System.IO.MemoryStream()
            Dim myBitmapImage As New BitmapImage
            Dim nPic As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.png")
            mStream.Write(nPic, 0, nPic.Length)
            mStream.Position = 0
            myBitmapImage.BeginInit()
            myBitmapImage.StreamSource = mStream
            myBitmapImage.EndInit()
            imgSelnovel.Source = myBitmapImage
        ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.jpg") Then
            Dim mStream As New System.IO.MemoryStream()
            Dim myBitmapImage As New BitmapImage
            Dim nPic As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.jpg")
            mStream.Write(nPic, 0, nPic.Length)
            mStream.Position = 0
            myBitmapImage.BeginInit()
            myBitmapImage.StreamSource = mStream
            myBitmapImage.EndInit()
            imgSelnovel.Source = myBitmapImage
        ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.bmp") Then
            Dim mStream As New System.IO.MemoryStream()
            Dim myBitmapImage As New BitmapImage
            Dim nPic As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.bmp")
            mStream.Write(nPic, 0, nPic.Length)
            mStream.Position = 0
            myBitmapImage.BeginInit()
            myBitmapImage.StreamSource = mStream
            myBitmapImage.EndInit()
            imgSelnovel.Source = myBitmapImage
        Else
            DoEvents(Me.Dispatcher)
        End If
    End Sub
    Private Sub Draw()
        Me.Cursor = Cursors.Wait
        Dim Template As List(Of Canvas)
        For i = 0 To 3
            Select Case i
                Case 0
                    Template = STemplate
                    Family = "S"
                Case 1
                    Template = CTemplate
                    Family = "C"
                Case 2
                    Template = MTemplate
                    Family = "M"
                Case 3
                    Template = XTemplate
                    Family = "X"
            End Select
            lblFamily.Content = "-  " & Family & "  -"
            ' Steps by two so each image holds a pair; with five templates the pairs are 0-1, 2-3
            ' and a lone 4.
            For aa = 0 To Template.Count - 1 Step 2

                ' Zero-pads to three digits: aa = 0 gives "0001", whose last three characters make
                ' S001; aa = 10 gives "00011", making S011.
                Dim Temp As String = "000" & aa + 1
                lbl1.Content = Family & Temp.Substring(Temp.Length - 3)
                canvasPrev.Background = New VisualBrush(Template(aa))
                ' For a lone last template, lbl2 keeps whatever text it had, which is empty after
                ' any earlier pair, so the file gets a name like S005_.png.
                If aa < Template.Count - 1 Then
                    Temp = "000" & aa + 2
                    lbl2.Content = Family & Temp.Substring(Temp.Length - 3)
                    canvasprev2.Background = New VisualBrush(Template(aa + 1))
                End If
                If Not Directory.Exists(PathSettings & "\TemplateExport\" & Family) Then
                    Directory.CreateDirectory(PathSettings & "\TemplateExport\" & Family)
                End If
                ' Pumps the dispatcher so the new labels and backgrounds are laid out and rendered
                ' before the window is captured.
                DoEvents(Me.Dispatcher)
                SaveToPng(Me, PathSettings & "\TemplateExport\" & Family & "\" & lbl1.Content & "_" & lbl2.Content & ".png")
                Thread.Sleep(200)
                lbl1.Content = ""
                lbl2.Content = ""

                ' Clearing both backgrounds keeps a lone final template from showing the previous
                ' pair's second canvas.
                canvasPrev.Background = Nothing
                canvasprev2.Background = Nothing
                DoEvents(Me.Dispatcher)
            Next
        Next
        Me.Cursor = Cursors.Arrow
    End Sub
    Private Sub SaveToPng(ByVal visual As FrameworkElement, ByVal fileName As String)
        Dim encoder As PngBitmapEncoder = New PngBitmapEncoder()
        SaveUsingEncoder(visual, fileName, encoder)
    End Sub
    Private Sub SaveUsingEncoder(ByVal visual As FrameworkElement, ByVal fileName As String, ByVal encoder As BitmapEncoder)
        ' Captures the whole element at 96 DPI, with CInt rounding its actual size to whole
        ' pixels. Because Draw passes Me, the file shows the full window, including labels and
        ' logo.
        Dim bitmap As RenderTargetBitmap = New RenderTargetBitmap(CInt(visual.ActualWidth), CInt(visual.ActualHeight), 96, 96, PixelFormats.Pbgra32)
        bitmap.Render(visual)
        Dim frame As BitmapFrame = BitmapFrame.Create(bitmap)
        encoder.Frames.Add(frame)

        Using stream As FileStream = File.Create(fileName)
            encoder.Save(stream)
        End Using
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdLogo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdLogo.Click
        Dim open As New System.Windows.Forms.OpenFileDialog
        open.Filter = "Image|*.PNG;*.JPG;*.BMP"
        open.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        open.ShowDialog()
        ' Cancelling the dialog leaves FileName empty, so none of the checks match and the current
        ' logo stays.
        If open.FileName.ToUpper.EndsWith(".PNG") Or open.FileName.ToUpper.EndsWith(".JPG") Or open.FileName.ToUpper.EndsWith(".BMP") Then
            If Directory.Exists(My.Application.Info.DirectoryPath & "\logo") Then
                ' Removing the whole folder leaves at most one logo file, so the png, jpg, bmp
                ' lookup below can only find the new one.
                Directory.Delete(My.Application.Info.DirectoryPath & "\logo", True)
            End If
            Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\logo")
            ' Keeps the last four characters as the extension, e.g. photo.JPG becomes logo.JPG,
            ' which the lowercase checks below still find because Windows file names ignore case.
            File.Copy(open.FileName, My.Application.Info.DirectoryPath & "\logo\logo" & open.SafeFileName.Substring(open.SafeFileName.Length - 4))
            If File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.png") Then
                Dim mStream As New System.IO.MemoryStream()
                Dim myBitmapImage As New BitmapImage
                Dim nPic As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.png")
                mStream.Write(nPic, 0, nPic.Length)
                mStream.Position = 0
                myBitmapImage.BeginInit()
                myBitmapImage.StreamSource = mStream
                myBitmapImage.EndInit()
                imgSelnovel.Source = myBitmapImage
            ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.jpg") Then
                Dim mStream As New System.IO.MemoryStream()
                Dim myBitmapImage As New BitmapImage
                Dim nPic As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.jpg")
                mStream.Write(nPic, 0, nPic.Length)
                mStream.Position = 0
                myBitmapImage.BeginInit()
                myBitmapImage.StreamSource = mStream
                myBitmapImage.EndInit()
                imgSelnovel.Source = myBitmapImage
            ElseIf File.Exists(My.Application.Info.DirectoryPath & "\logo\logo.bmp") Then
                Dim mStream As New System.IO.MemoryStream()
                Dim myBitmapImage As New BitmapImage
                Dim nPic As Byte() = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\logo\logo.bmp")
                mStream.Write(nPic, 0, nPic.Length)
                mStream.Position = 0
                myBitmapImage.BeginInit()
                myBitmapImage.StreamSource = mStream
                myBitmapImage.EndInit()
                imgSelnovel.Source = myBitmapImage
            End If
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ' The buttons are hidden because SaveToPng renders this whole window, and they would
        ' otherwise appear in every exported image.
        cmdOk.Visibility = Visibility.Hidden
        cmdCancel.Visibility = Visibility.Hidden
        cmdLogo.Visibility = Visibility.Hidden
        Draw()
        cmdOk.Visibility = Visibility.Visible
        cmdCancel.Visibility = Visibility.Visible
        cmdLogo.Visibility = Visibility.Hidden
        Me.Close()
    End Sub
    Public Sub DoEvents(ByVal dispatch As Dispatcher)
        ' Invoke waits until the empty handler runs at Background priority, which comes after
        ' layout and render work already queued, so the call returns only once the window is up to
        ' date.
        dispatch.Invoke(DispatcherPriority.[Background], New Action(AddressOf DoEventsHandler))
    End Sub
    Private Sub DoEventsHandler()
        ' Do nothing
    End Sub
End Class
