' Handles main window events for the background image toggle, zoom and autosave. The eye button
' shows or hides BackImage and swaps its icon. The reset button and mouse-wheel handlers adjust
' sldZoom. The autosave timer tick saves the project whenever it contains shapes.
Imports System.Xml.Serialization
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports System.Windows.Input
Imports System.Windows.Ink
Imports MyTextBox
Imports System.Windows.Interop
Imports VStudioClass
Partial Public Class MainWindow
    Inherits Window


    Private Sub cmdOcchio_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOcchio.Click
        Dim ImgNormaleURI As New Uri("Immagini\eye.ico",
                                            UriKind.Relative)
        Dim ImgNascostaURI As New Uri("Immagini\eyeBar.ico",
                                             UriKind.Relative)

        ' The icon shows the opposite action: the barred eye while the image is visible, the plain
        ' eye while it is hidden.
        If BackImage.Visibility = Windows.Visibility.Collapsed Then
            BackImage.Visibility = Windows.Visibility.Visible
            Dim imgSource As ImageSource = New BitmapImage(ImgNascostaURI)
            imgOcchio.Source = imgSource
            DoEvents(Me.Dispatcher)
        Else
            BackImage.Visibility = Windows.Visibility.Collapsed
            Dim imgSource As ImageSource = New BitmapImage(ImgNormaleURI)
            imgOcchio.Source = imgSource
            DoEvents(Me.Dispatcher)
        End If
    End Sub
    Private Sub cmd1a1_Click(sender As Object, e As RoutedEventArgs) Handles cmd1a1.Click
        sldZoom.Value = 0
    End Sub

    Private Sub sldZoom_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles sldZoom.MouseWheel
        ' A Delta of 120, one typical wheel notch, adds 0.12; scrolling back subtracts the same
        ' amount.
        sldZoom.Value += e.Delta / 1000
    End Sub

    ''' <summary>
    ''' Uses the same scaling as the slider, so the wheel zooms identically over the canvas.
    ''' </summary>
    Private Sub canvaspp_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles CanvasPP.MouseWheel
        sldZoom.Value += e.Delta / 1000
    End Sub


    Private Sub timerAutoSaveTick(sender As Object, e As EventArgs)
        If Prj.Shapes.Count > 0 Then
            ' An unsaved project falls back to AutoSaved.ptp in the application folder, and that
            ' path stays set for later saves.
            If CurrentProjectPath = "" Then
                CurrentProjectPath = My.Application.Info.DirectoryPath + "\AutoSaved.ptp"
            End If
            SalvaProgetto(False)
        End If
    End Sub

End Class
