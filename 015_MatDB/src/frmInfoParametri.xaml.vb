' Shows one image in a window that closes itself as soon as it is deactivated or loses focus, so
' it behaves like a popup. Errors while loading the image or closing the window are swallowed.
Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Imaging


Partial Public Class frmInfoParametri

    ''' <summary>
    ''' Must be set before the window loads. It may be a relative or an absolute URI.
    ''' </summary>
    Public path As String

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try
            Image1.Source = New BitmapImage(New Uri(path, UriKind.RelativeOrAbsolute))

        Catch ex As Exception

        End Try
    End Sub

    Private Sub me_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        Try

            Me.Close()
        Catch ex As Exception

        End Try
    End Sub



    Private Sub Window_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
        Try

            Me.Close()

        Catch ex As Exception

        End Try
    End Sub

End Class
