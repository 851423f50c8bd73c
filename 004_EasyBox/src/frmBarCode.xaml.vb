' Asks for a barcode or file name in a small dialog and leaves the text in fileName for the caller
' to read after the window closes.
Imports System.Windows

Public Class frmBarCode
    Public fileName As String

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ImpostaLingua(Me, Title)
        txtBarCode.Focus()

    End Sub

    ''' <summary>
    ''' Pressing Enter in the text box runs the same code as the Open button, passing Nothing for
    ''' the event args.
    ''' </summary>
    Private Sub txtBarCode_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtBarCode.KeyDown
        If e.Key = Input.Key.Enter Then
            cmdOpen_Click(Me, Nothing)
        End If
    End Sub

    Private Sub cmdOpen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click
        fileName = txtBarCode.Text
        Me.Close()

    End Sub

    ''' <summary>
    ''' Cancel sets fileName to an empty string. Closing the window any other way leaves fileName at
    ''' its previous value, which is Nothing if it was never set.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        fileName = ""
        Me.Close()
    End Sub
End Class
