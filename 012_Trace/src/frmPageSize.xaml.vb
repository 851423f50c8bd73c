''' <summary>
''' Shows the caller's preset Width and Height in two inputs on load and returns the edited values.
''' Cancel sets both to -1, while OK stores them and closes only when both texts are numeric,
''' without checking their range.
''' </summary>
Public Class frmPageSize

    Public Property Width As Double
    Public Property Height As Double


    Private Sub cmdAnnulla_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdAnnulla.Click
        Width = -1
        Height = -1
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        If IsNumeric(updPageW.Text) And IsNumeric(updPageH.Text) Then
            Width = CDbl(updPageW.Text)
            Height = CDbl(updPageH.Text)
            Me.Close()
        End If
    End Sub

    Private Sub frmImageSize_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
        updPageW.Text = Width
        updPageH.Text = Height
    End Sub

   
End Class
