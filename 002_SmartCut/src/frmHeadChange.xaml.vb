' Head-change dialog whose buttons run shared head routines and send machine commands; closing by
' any route, including Button1, may send a motor-current command from the Closing handler.
Imports System.ComponentModel
Imports System.Windows
Imports VStudioWDLL.LavorazioneShared

Public Class frmHeadChange

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        AlzaTesta()
        AbbassaGruppoTeste()
        Me.Close()
    End Sub
    Private Sub frmHeadChange_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Machine.CorrenteCambioUtensile <> -1 Then
            OutCommand("@12 " + CorrenteMotori.ToString, False)
        End If
    End Sub
    Private Sub frmChangeHead_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' With any other head count, cmd1 and cmd2 keep the visibility set in the markup.
        If Machine.HeadsNumber = 2 Then
            cmd1.Visibility = Visibility.Visible
            cmd2.Visibility = Visibility.Visible
        End If
        GeneraFileLingua(Me, Me.Title)
        ImpostaLingua(Me, Me.Title)

    End Sub
    Private Sub cmd1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmd1.Click
        ' cmd1 and cmd2 run the same steps with M39 and M38 swapped, each sending one code before
        ' AlzaTesta and the other before AbbassaTesta(0).
        OutCommand("M39", False)
        AlzaTesta()
        OutCommand("M38", False)
        AbbassaTesta(0)
    End Sub

    Private Sub cmd2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmd2.Click
        OutCommand("M38", False)
        AlzaTesta()
        OutCommand("M39", False)
        AbbassaTesta(0)
    End Sub
End Class
