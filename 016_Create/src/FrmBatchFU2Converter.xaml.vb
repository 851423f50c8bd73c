' Lets the user pick an FU2 folder and a VDS folder through folder browser dialogs, then, on
' confirmation, copies both paths into public fields and sets Ok before closing. Callers show the
' window and read Ok, FU2BasePath and VDSBasePath after it closes. Only the FU2 folder is checked
' for existence, and closing by any other path leaves Ok False.
Imports System.Windows

Partial Public Class frmBatchFU2Converter



    ''' <summary>
    ''' Stays False unless the OK button passes validation, so a window closed with the title bar
    ''' also reads as cancelled.
    ''' </summary>
    Public Ok As Boolean = False
    Public FU2BasePath As String
    Public VDSBasePath As String

    Private Sub FU2Converter_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Call Lingua.ImpostaLingua(Me, Title)
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click
        Dim dlg As New System.Windows.Forms.FolderBrowserDialog
        ' Cancelling leaves the box as it was.
        If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        Me.txtFUBasePath.Text = dlg.SelectedPath
    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button2.Click
        Dim dlg As New System.Windows.Forms.FolderBrowserDialog
        If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        Me.txtVDSBasePath.Text = dlg.SelectedPath
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Ok = False
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        If Not IO.Directory.Exists(Me.txtFUBasePath.Text) Then
            MsgBox(Lingua.MLingua(128, "La cartella dei FU2 non esiste"), MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' The paths are copied only after the check, so the fields stay unchanged when the FU2
        ' folder is missing.
        Me.FU2BasePath = Me.txtFUBasePath.Text
        Me.VDSBasePath = Me.txtVDSBasePath.Text
        Me.Ok = True
        Me.Close()
    End Sub
End Class
