' Dialog for editing a text label. The caller sets Label, shows the window and reads Label back
' after it closes: OK or Enter gives the trimmed text, and Cancel gives the original value.
Imports System.Windows
Imports System.Windows.Input

Public Class frmLabel
    Public Label As String
    Private _LabelOrg As String

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)

        ' Kept so that Cancel can restore the value that came in.
        _LabelOrg = Label
        txtLabel.Text = Label

        txtLabel.Focus()
        Keyboard.Focus(txtLabel)
        ' Selecting all the text lets typing replace the old label straight away.
        txtLabel.SelectAll()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Label = _LabelOrg
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        Label = txtLabel.Text.Trim

        Me.Close()
    End Sub

    Private Sub txtLabel_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtLabel.KeyDown
        If e.Key = Input.Key.Enter Then
            cmdOk_Click(Me, Nothing)
        End If
    End Sub
End Class
