' A dialog for entering a file name: the caller sets FileName before showing it, Window_Loaded
' copies that into the text box, and OK stores the edited text back into FileName and closes only
' if validation passes.
Imports System
Imports System.IO
Imports System.IO.Path
Imports System.Windows
Imports System.Xml.XmlReader
Imports System.Data.SqlClient
Imports System.Xml.XPath.XPathExpression
Imports System.Windows.Controls
Imports System.Windows.Forms

Partial Public Class frmRenameFile
    Public FileName As String
    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        If ControllaFileName(txtfile.Text) = True Then
            FileName = txtfile.Text
        Else
            ' On rejection FileName keeps its previous value and the window stays open for another
            ' try.
            MsgBox(VStudioClass.SharedLingua.MLingua(48, "File name contains not allowed character"), MsgBoxStyle.Critical)
            Exit Sub

        End If
        Me.Close()
    End Sub
    Public Function ControllaFileName(ByVal NomeFile As String) As Boolean
        Try
            If NomeFile = "" Then
                Return False
            End If
            ' Any dot fails, so "report.txt" is refused even though dots are legal in file names.
            If NomeFile.Contains(".") Then
                Return False
            End If
            ' Checks against the platform's invalid file-name characters, so "a/b" fails.
            For Each itemchar As Char In Path.GetInvalidFileNameChars
                If NomeFile.Contains(itemchar) = True Then
                    Return False
                End If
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
