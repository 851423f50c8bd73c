' Asks for a new file name. The caller fills FileName before showing the window, and loading
' copies it into the text box. OK writes the text back and closes only when ControllaFileName
' accepts it.
Imports System.IO
Imports System.Windows


Partial Public Class frmRenameFile
    Public FileName As String

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click

        If ControllaFileName(txtfile.Text) = True Then
            FileName = txtfile.Text
        Else
            MsgBox(MLingua(15, "File name contains not allowed character"), MsgBoxStyle.Critical)
            ' On rejection the window stays open and FileName keeps its earlier value.
            Exit Sub
        End If

        Me.Close()

    End Sub

    ''' <summary>
    ''' Returns False for empty text, any dot (so "report.txt" fails), or any character the platform
    ''' forbids in file names; any exception also gives False.
    ''' </summary>
    Function ControllaFileName(ByVal NomeFile As String) As Boolean
        Try
            If NomeFile = "" Then Return False
            If NomeFile.Contains(".") Then Return False
            For Each ch As Char In IO.Path.GetInvalidFileNameChars
                If NomeFile.Contains(ch) Then Return False
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        txtfile.Text = FileName

    End Sub
End Class
