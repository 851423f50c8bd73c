Imports System.Windows

''' <summary>
''' Dialog that asks for a scale factor: OK stores the entered value in scale and closes, while
''' Annulla closes and leaves scale at -1.
''' </summary>
Public Class frmUIResize
    Public scale As Double = -1
    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        scale = updScale.Text
        Me.Close()
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As RoutedEventArgs) Handles cmdAnnulla.Click
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Title)
        ' The spinner step is one tenth of the shared up-down increment setting.
        updScale.StepValue = VStudioWDLL.LavorazioneShared.VSettings.UpDownIncrement / 10
    End Sub
End Class
