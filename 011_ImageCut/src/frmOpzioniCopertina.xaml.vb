' Collects three positive sizes from updW, updH and updHB into A, B and C; OK closes only when all
' three are valid, cancel zeroes them, and the caller reads them after the window closes.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Threading
Public Class frmTemplateCopertina

    Property A As Double
    Property B As Double
    Property C As Double

    Private Sub cmdAnnulla_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        A = 0
        B = 0
        C = 0
        Me.Close()
    End Sub


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
        updW.Text = Format(0, "0.0")
        updH.Text = Format(0, "0.0")
        updHB.Text = Format(0, "0.0")
    End Sub

    Private Sub cmfOKK_Click(sender As Object, e As RoutedEventArgs) Handles cmfOKK.Click
        If IsNumeric(updW.Text) = True And IsNumeric(updH.Text) = True And IsNumeric(updHB.Text) = True Then
            ' Any zero or negative entry keeps the window open with A, B and C unchanged; for
            ' example, 10, 0 and 5 assigns nothing.
            If updW.Text > 0 And updH.Text > 0 And updHB.Text > 0 Then
                A = updW.Text
                B = updH.Text
                C = updHB.Text
                Me.Close()
            End If
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        A = 0
        B = 0
        C = 0
        Me.Close()
    End Sub
End Class
