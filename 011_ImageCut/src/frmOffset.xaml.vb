' Modal dialog collecting an X and Y offset: OK copies each numeric text box into its property,
' Cancel resets both to zero, and the caller reads OffsetX and OffsetY after the window closes.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Threading
Public Class frmOffset

    Property OffsetX As Double
    Property OffsetY As Double
    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        If IsNumeric(updOffsetX.Text) = True Then
            ' Non-numeric text leaves that property unchanged rather than zeroing it.
            OffsetX = updOffsetX.Text
        End If
        If IsNumeric(updOffsetY.Text) = True Then
            OffsetY = updOffsetY.Text
        End If
        Me.Close()
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As RoutedEventArgs) Handles cmdAnnulla.Click
        OffsetX = 0
        OffsetY = 0
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
        updOffsetX.Text = Format(0, "0.0")
        updOffsetY.Text = Format(0, "0.0")
    End Sub
   
End Class
