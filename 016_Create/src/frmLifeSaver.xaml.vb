' Asks the user for an order code. The caller reads OrderCode after the window closes: Open or
' Enter gives the typed text, and Cancel gives an empty string.
Imports System.Windows

Public Class frmLifeSaver

    Public OrderCode As String

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)

        txtCode.Focus()

    End Sub

    Private Sub txtCode_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtCode.KeyDown
        If e.Key = Input.Key.Enter Then
            cmdOpen_Click(Me, Nothing)
        End If
    End Sub

    Private Sub cmdOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click
        ' The text is taken as typed, without trimming, so an empty box looks the same to the
        ' caller as Cancel.
        OrderCode = txtCode.Text
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OrderCode = ""
        Me.Close()
    End Sub
End Class
