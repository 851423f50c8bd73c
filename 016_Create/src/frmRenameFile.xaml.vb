' Dialog for editing a file name: the caller sets FileName before showing it, and Window_Loaded
' copies it into txtfile. OK writes the text back and closes only when ControllaFileName accepts
' it. Closing any other way leaves FileName unchanged.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.IO

Partial Public Class frmRenameFile

    Public FileName As String

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click

        If ControllaFileName(txtfile.Text) = True Then
            FileName = txtfile.Text
        Else
            MsgBox(MLingua(125, "File name contains not allowed character"), MsgBoxStyle.Critical)
            Exit Sub
        End If

        Me.Close()

    End Sub

    Public Function ControllaFileName(NomeFile As String) As Boolean

        Try

            If NomeFile = "" Then Return False

            ' Any dot is refused, so "part.txt" fails and the name cannot carry an extension.
            If NomeFile.Contains(".") Then
                Return False
            End If

            For Each Carattere In IO.Path.GetInvalidFileNameChars
                If NomeFile.Contains(Carattere) Then Return False
            Next

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtfile.Text = FileName
    End Sub
End Class
