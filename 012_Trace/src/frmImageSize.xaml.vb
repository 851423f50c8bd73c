' Asks for a width and shows the matching height, keeping the proportions of the source of Img,
' which must be set before the window loads. Cancel leaves both properties at -1, while OK copies
' the values and closes only when both are positive numbers.
Imports System.Windows.Controls

Public Class frmImageSize

    Public Property Width As Double
    Public Property Height As Double
    Public Property Img As Image

    Dim Ratio As Double

    Private Sub cmdAnnulla_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdAnnulla.Click
        Width = -1
        Height = -1
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        If IsNumeric(lblH.Content) And IsNumeric(txtWidth.Text) Then
            If lblH.Content > 0 And CDbl(txtWidth.Text) > 0 Then
                Width = CDbl(txtWidth.Text)
                Height = CDbl(lblH.Content)
                Me.Close()
            End If
        End If
    End Sub

    Private Sub frmImageSize_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
        ' Height over width of the source: a 200 by 100 source gives 0.5, so a typed width of 80
        ' shows a height of 40.00.
        Ratio = Img.Source.Height / Img.Source.Width

    End Sub

    Private Sub txtwidth_Keyup(sender As Object, e As Windows.Input.KeyEventArgs) Handles txtWidth.KeyUp
        If IsNumeric(txtWidth.Text) Then
            lblH.Content = Format(CDbl(txtWidth.Text) * Ratio, "0.00")
        End If
    End Sub

    Private Sub txtWidth_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtWidth.TextChanged
        ' Skips updates until Loaded has set Ratio.
        If Me.IsLoaded AndAlso IsNumeric(txtWidth.Text) Then
            lblH.Content = Format(CDbl(txtWidth.Text) * Ratio, "0.00")
        End If
    End Sub


End Class
