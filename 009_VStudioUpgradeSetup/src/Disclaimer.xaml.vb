' Shows a bilingual upgrade disclaimer in a text box and lets the user accept or cancel it.
' Cancelling ends the whole application. Accepting only closes this window. The accept button is
' switched on here only after the text has been scrolled to its bottom, so the user must reach the
' end of the text first.
Imports System.Windows
Imports System.Windows.Controls

Public Class DisclaimerWindow

    ''' <summary>
    ''' End stops the entire process at once, not just this window.
    ''' </summary>
    Private Sub cmdAnnulla_Click(sender As Object, e As RoutedEventArgs) Handles cmdAnnulla.Click
        End

    End Sub

    Private Sub cmdAccetta_Click(sender As Object, e As RoutedEventArgs) Handles cmdAccetta.Click
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The English text comes first, then the Italian, with CRLF line breaks between them.
        Dim sDisclaim As String = "ENG" & vbCrLf &
            "You must read carefully the disclaimer below before starting the upgrade. By starting the software upgrade, you consent to the contents of this disclaimer." & vbCrLf &
            "--------------------------------------------------" & vbCrLf & vbCrLf &
            "Disclaimer" & vbCrLf &
            "The Parties understand, acknowledge, and agree that neither Fabrikam nor its Representatives is making representation or warranty as to the reliability, completeness and accuracy of the downloads or the results obtained by you through the upgrade." & vbCrLf &
            "--------------------------------------------------" & vbCrLf & vbCrLf &
            "Updating the software is an operation that involves, even if they are minimal, some risks; by clicking on proceed you accept these risks. " & vbCrLf & vbCrLf &
                        vbCrLf & vbCrLf &
            "ITA" & vbCrLf &
            "È necessario leggere attentamente il disclaimer sottostante prima di iniziare l’upgrade. Con l'avvio dell’aggiornamento, si concede il proprio consenso ai contenuti del presente disclaimer." & vbCrLf &
            "--------------------------------------------------" & vbCrLf & vbCrLf &
            "Disclaimer" & vbCrLf &
            "La Parti comprendono, riconoscono e concordano che né Fabrikam né i suoi Rappresentanti rilasciano dichiarazioni o garanzie in merito all’affidabilità, alla completezza e all'accuratezza dei download o dei risultati ottenuti dall’utente attraverso l’aggiornamento." & vbCrLf &
            "--------------------------------------------------" & vbCrLf & vbCrLf &
            "L'aggiornamento del software è un'operazione che comporta, seppur minimi, dei rischi residui; cliccando su procedi si accettano tali rischi."
        txtD.Text = sDisclaim
    End Sub

    Private Sub txtD_LayoutUpdated(sender As Object, e As EventArgs) Handles txtD.LayoutUpdated
        ' Before the first layout pass, every measure is still zero, and 0 + 0 >= 0 would enable
        ' accept too early. This exit prevents that.
        If txtD.VerticalScrollBarVisibility = ScrollBarVisibility.Visible And txtD.ViewportHeight = 0 And txtD.ExtentHeight = 0 And txtD.VerticalOffset = 0 Then Exit Sub

        ' Rounding absorbs fractional pixels. For example, an offset of 412.3 and a viewport of
        ' 187.6 give a ceiling of 600. An extent of 600.4 gives a floor of 600. Since 600 >= 600,
        ' the text counts as fully read.
        If Math.Ceiling(txtD.VerticalOffset + txtD.ViewportHeight) >= Math.Floor(txtD.ExtentHeight) Then
            cmdAccetta.IsEnabled = True
        End If
    End Sub


End Class
