' Displays an image from the caller-set path and closes itself as soon as the window is
' deactivated or loses focus, so it acts as a transient popup.
Imports System.Windows.Media.Imaging

Public Class frmInfoParametri
    ''' <summary>
    ''' Must be set before the window loads; a bad path leaves the image blank because the load
    ''' error is swallowed.
    ''' </summary>
    Public path As String


    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        Try
            Image1.Source = New BitmapImage(New Uri(path, UriKind.Relative))
        Catch ex As Exception

        End Try


    End Sub


    Private Sub me_Deactivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivated
        Try
            Me.Close()

        Catch ex As Exception

        End Try
    End Sub


    Private Sub Window_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.LostFocus

        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub
End Class
