' Restores data from a mirror backup. On load, the serial box is filled from the licence key and
' locked, unless the licence type is 2 or no key is found. The restore button checks the serial
' and mode, then asks for confirmation. It then calls RestoreBackupHard with the mode, the serial,
' PathSettings and the LAN folder chosen through the browse button. On success the whole process
' ends.
Option Compare Text

Imports System.Math
Partial Public Class frmRestoreFromMirror
    Inherits System.Windows.Window

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim licenseKey As New Vkey

        ' With licence type 2 or no key, the serial stays empty and editable so it can be typed by
        ' hand.
        If licenseKey.TipoLicenza = 2 Or licenseKey.NoKeyFound Then
            txtSerial.IsReadOnly = False
            Return
        End If

        txtSerial.Text = licenseKey.Matricola
        txtSerial.IsReadOnly = True
    End Sub
    Private Sub cmdRestoreMirror_Click(sender As Object, e As RoutedEventArgs) Handles cmdRestoreMirror.Click
        ' The serial must be numeric and exactly seven characters, and a mode must be chosen:
        ' "1234567" passes, "12345" is rejected.
        If Not IsNumeric(txtSerial.Text) Or txtSerial.Text.Length <> 7 Or cboBackupMode.Text = "" Then
            MsgBox("SET SERIAL NUMBER AND MIRRORING MODE", MsgBoxStyle.Critical)
            Exit Sub
        End If
        Dim ret As Integer
        If MsgBox("RESTORE FROM MIRRORING?", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            ' The mode index is made one-based, so the first list entry passes 1.
            ret = VStudioClassFW4.SincroBackup.RestoreBackupHard(cboBackupMode.SelectedIndex + 1, txtSerial.Text.Trim, PathSettings, txtLanPAth.Text)
            ' -1 means success; any other value is shown as an error number and the window stays
            ' open.
            If ret <> -1 Then
                MsgBox("ERROR NUMBER " & ret, MsgBoxStyle.Critical)
                Exit Sub
            Else
                ' After this message, End stops the whole application, not just this window.
                MsgBox("RESTORED, DIAGNOSTIC WILL BE CLOSE", MsgBoxStyle.Information)
                End
            End If
        End If
    End Sub
    Private Sub cmdEnd_Click(sender As Object, e As RoutedEventArgs) Handles cmdEnd.Click
        Close()
    End Sub

    Private Sub cmdLanPath_Click(sender As Object, e As RoutedEventArgs) Handles cmdLanPath.Click
        Dim fd As New Windows.Forms.FolderBrowserDialog

        If fd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtLanPAth.Text = fd.SelectedPath
        End If
    End Sub
End Class
