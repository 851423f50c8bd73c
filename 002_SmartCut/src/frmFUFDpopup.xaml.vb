' Face-up/face-down popup; the caller reads FaceUP after closing, and it is set from optFU only
' when OK is pressed.
Imports System.Windows
Imports System.Windows.Controls
Public Class frmFUFDpopup

    Public Property FaceUP As Boolean
    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        FaceUP = optFU.IsChecked
        Me.Close()
    End Sub

    Private Sub frmFUFDpopup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Title)
    End Sub
End Class
