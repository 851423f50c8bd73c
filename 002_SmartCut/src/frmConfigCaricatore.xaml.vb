' Dialog for three feeder settings: on load it copies the shared FeederConfig values into a
' checkbox and two text boxes. OK writes them back and saves them with FeederConfig.WriteToFile
' before closing. Cancel closes without saving.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class frmConfigCaricatore


    Private Sub cmdAnnulla_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAnnulla.Click
        Me.Close()

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        ' Non-numeric text is replaced with 0 before it is stored, so an entry such as "abc" is
        ' saved as 0.
        If Not IsNumeric(txtTolerance.Text) Then txtTolerance.Text = 0
        If Not IsNumeric(txtVerify.Text) Then txtVerify.Text = 0
        FeederConfig.ExtraCorsaScarico = chkExtraCorsa.IsChecked
        FeederConfig.VerifyBreak = txtVerify.Text.Trim
        FeederConfig.WasteTolerance = txtTolerance.Text
        FeederConfig.WriteToFile()

        Me.Close()
    End Sub

    Private Sub frmConfigCaricatore_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Title)
        txtVerify.Text = FeederConfig.VerifyBreak
        txtTolerance.Text = FeederConfig.WasteTolerance
        chkExtraCorsa.IsChecked = FeederConfig.ExtraCorsaScarico
    End Sub
End Class
