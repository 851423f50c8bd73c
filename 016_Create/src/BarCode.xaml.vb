' Dialog that reads a typed barcode and hands it back through fileName, which holds the text after
' Open or Enter and an empty string after Cancel, so it can be read once the window has closed.
Imports System.Windows.Threading
Imports System.Drawing.Printing
Imports System.Printing

Public Class frmBarCode
  Public fileName As String

  Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
    ImpostaLingua(Me, Me.Title)
    txtBarCode.Focus()
  End Sub

  Private Sub txtBarCode_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtBarCode.KeyDown
    ' Passes Nothing as the event arguments, which cmdOpen_Click never reads.
    If e.Key = System.Windows.Input.Key.Return Then cmdOpen_Click(Me, Nothing)
  End Sub

  Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click
    fileName = txtBarCode.Text
    Me.Close()
  End Sub

  Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
    fileName = ""
    Me.Close()
  End Sub
End Class
