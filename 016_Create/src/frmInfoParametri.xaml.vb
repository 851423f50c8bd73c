' Shows an image in a window that closes itself once it is deactivated or loses focus. The caller
' must set path before showing it.
Imports System.Windows


Public Class frmInfoParametri

    Public path As String

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ' Paths starting with /immagini/ load as relative resources, and anything else must be
            ' an absolute URI. A bad path, or a path that is Nothing, is swallowed and leaves the
            ' image empty.
            If path.StartsWith("/immagini/") Then
                Image1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(path, UriKind.Relative))
            Else
                Image1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(path, UriKind.Absolute))
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub me_Deactivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivated
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Window_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub
End Class
