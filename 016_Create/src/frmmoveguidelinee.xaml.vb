' Asks for a guide line position in a small modal dialog. OK or Enter stores a numeric entry in
' position and closes. Cancel sets it to -1. Non-numeric input leaves the window open.
Imports System.Windows
Imports System.Windows.Controls.ButtonBase
Imports System.Windows.Input

Partial Public Class frmMoveGuideLinee
    ''' <summary>
    ''' -1 means no position was chosen, and it stays so when the window is closed without OK.
    ''' </summary>
    Public position As Double = -1

    Private Sub cmdOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ' A non-numeric entry keeps the dialog open so it can be corrected.
        If IsNumeric(txtPos.Text) Then
            position = CDbl(txtPos.Text)
            Me.Close()
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        position = -1
        Me.Close()
    End Sub

    Private Sub txtPos_keydown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtPos.KeyDown
        ' Enter works like OK.
        If e.Key = Key.Return Then
            If IsNumeric(txtPos.Text) Then
                position = CDbl(txtPos.Text)
                Me.Close()
            End If
        End If
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(18)
        End If
    End Sub

    Private Sub frmMoveGuideLine_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Lingua.GeneraFileLingua(Me, Me.Title)
        Lingua.ImpostaLingua(Me, Me.Title)

    End Sub
End Class
