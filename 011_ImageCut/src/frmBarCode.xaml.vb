' Collects a barcode string typed or scanned into a text box. Open or the Enter key stores it in
' fileName, and Cancel stores an empty string; the caller reads fileName after the window closes.
Imports System.Windows

'''<summary>
'''Interaction logic for frmBarCode.xaml
'''</summary>
Partial Public Class frmBarCode
  Inherits System.Windows.Window
  Public fileName As String

  Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
    ImpostaLingua(Me, Me.Title)
    Me.txtBarCode.Focus()
  End Sub

  Private Sub txtBarCode_KeyDown(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles txtBarCode.KeyDown
    If e.Key = Input.Key.Return Then
      ' Enter goes through the Open handler, passing Nothing as the event args, which that handler
      ' does not use.
      cmdOpen_Click(Me, Nothing)
    End If
  End Sub

  Private Sub cmdOpen_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdOpen.Click
    fileName = Me.txtBarCode.Text
    Me.Close()
  End Sub

  Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdCancel.Click
    fileName = ""
    Me.Close()
  End Sub
End Class
