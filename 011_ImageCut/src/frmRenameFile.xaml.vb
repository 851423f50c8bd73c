' Asks for a new file name, prefilled from FileName, and writes the edited text back to FileName
' only when ControllaFileName accepts it. An invalid name shows a message and keeps the dialog
' open; any other close leaves FileName as the caller set it.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Windows

Public Class frmRenameFile
    Public FileName As String

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        If ControllaFileName(txtfile.Text) = True Then
            FileName = txtfile.Text
        Else
            MsgBox(VStudioClass.SharedLingua.MLingua(35, "File name contains not allowed character"), MsgBoxStyle.Critical)
            Exit Sub
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Rejects an empty name and any name containing a dot, so 'part.v2' fails and no extension can
    ''' be typed. It also rejects any character from Path.GetInvalidFileNameChars.
    ''' </summary>
    Function ControllaFileName(NomeFile As String) As Boolean
        Try
            If NomeFile = "" Then
                Return False
            End If

            If NomeFile.Contains(".") Then
                Return False
            End If

            For Each c As Char In Path.GetInvalidFileNameChars()
                If NomeFile.Contains(c) Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
        txtfile.Text = FileName
    End Sub
End Class
