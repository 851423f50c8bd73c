' Asks for a file name, prefilled from FileName as set by the caller. FileName is cleared on load,
' so after the window closes it holds the typed text only when OK was pressed, and it stays empty
' otherwise.
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Logica di interazione per frmRecoveryFileName.xaml
''' </summary>
Partial Public Class frmRecoveryFileName
    Public Property FileName As String

    Private Sub frmMatDB_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
        txtFileName.Text = FileName
        FileName = ""
    End Sub

    Private Sub txtFileName_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles txtFileName.PreviewTextInput
        ' e.Text is the newly typed text, so a character found in this set is rejected before it
        ' reaches the box.
        Dim IllegalString As String = "/\|:*!?<>"""
        If IllegalString.Contains(e.Text) Then e.Handled = True
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        FileName = ""
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        FileName = txtFileName.Text
        Me.Close()
    End Sub
End Class
