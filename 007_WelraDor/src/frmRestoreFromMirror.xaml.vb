' Window that restores machine settings from a backup, taking its source folder from a folder
' picker. A restore runs only when the machine is connected and the user confirms. It then closes
' the whole application on success.
Imports System.Windows

Public Class frmRestoreFromMirror

    Private Sub cmdRestoreMirror_Click(ByVal sender As Object, _
                                    ByVal e As RoutedEventArgs) Handles cmdRestoreMirror.Click
        Dim z As Integer
        ' A connection result of 1 is the only state that allows a restore.
        If RisultatoConnessione = 1 Then

            If MsgBox(Lingua.MLingua(31, "RESTORE FROM BACKUP?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                ' The combo index is zero-based, so the first entry is sent as mode 1. The call
                ' returns -1 on success; any other value is a message index that is shown through
                ' Lingua.
                z = VStudioClassFW4.SincroBackup.RestoreBackup(Me.cboBackupMode.SelectedIndex + 1, _
                                                               MatricolaBackup, _
                                                               PathSettings, _
                                                               Me.txtLanPAth.Text)
                If (z <> -1) Then
                    MsgBox(Lingua.MLingua(z, ""), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                    Exit Sub
                Else
                    MsgBox(Lingua.MLingua(32, "RESTORED, SETTINGS WILL BE CLOSE"), MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
                    End
                End If

            End If
        Else
            MsgBox(Lingua.MLingua(33, "Machine Not Connected, Can't restore"), MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
        End If
    End Sub

    Private Sub cmdEnd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdEnd.Click
        Me.Close()
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Localizes the window's captions using its title.
        Lingua.ImpostaLingua(Me, Me.Title)
    End Sub

    Private Sub cmdLanPath_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdLanPath.Click
        Dim cartella As System.Windows.Forms.FolderBrowserDialog = _
            New System.Windows.Forms.FolderBrowserDialog()
        If cartella.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Me.txtLanPAth.Text = cartella.SelectedPath
        End If
    End Sub

End Class
