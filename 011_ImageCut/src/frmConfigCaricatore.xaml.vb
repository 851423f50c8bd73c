' Edits the feeder settings in a dialog. On load, it copies values from FeederConfig into the
' controls, along with the loading section of configurazioneBeldeno when that exists. On OK, it
' copies the values back and saves both. It also tracks a material code in lblMatCode, where "..."
' means no material. The chosen material's feeder corrections are read from settings\mats.xml,
' shown next to the base values and written to correzioniMDB. Both load and OK rebuild
' correzioniMDB from the label, either deleting its file or writing clamped corrections, while
' choosing or clearing a material only changes the label until OK is pressed.
Imports System.Windows
Imports dorvoNix.beldenoISOClass
Imports VStudioWDLL.LavorazioneShared

Partial Public Class frmConfigCaricatore

    ''' <summary>
    ''' Closes without saving, but correzioniMDB keeps whatever Window_Loaded already wrote or
    ''' deleted at opening.
    ''' </summary>
    Private Sub cmdAnnulla_Click(sender As Object, e As RoutedEventArgs) Handles cmdAnnulla.Click
        Close()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        ' Non-numeric text in these two boxes is replaced by 0 before it is copied into
        ' FeederConfig below.
        If Not IsNumeric(txtTolerance.Text) Then txtTolerance.Text = 0
        If Not IsNumeric(txtVerify.Text) Then txtVerify.Text = 0

        ' The tilt and separator flags are copied back only while chkBascula is enabled; otherwise
        ' FeederConfig keeps its stored values.
        If chkBascula.IsEnabled Then
            FeederConfig.FeederBascula = chkBascula.IsChecked
            FeederConfig.FoglioSeparatore = chkSeparatore.IsChecked
        End If
        FeederConfig.ExtraCorsaScarico = chkExtraCorsa.IsChecked
        FeederConfig.MailTo = txtMAilTo.Text
        FeederConfig.VerifyBreak = txtVerify.Text.Trim()
        FeederConfig.WasteTolerance = txtTolerance.Text
        FeederConfig.RotatedSheet = chkRotatedSheet.IsChecked
        FeederConfig.FeederBasculaMDB = chkBasculaMdb.IsChecked
        FeederConfig.FoglioSeparatoreMDB = chkSeparatoreMDB.IsChecked
        FeederConfig.PausaCambioProgetto = chkChangePause.IsChecked
        ' Saves the feeder settings before the machine configuration and the material corrections
        ' are handled.
        FeederConfig.WriteToFile()

        ' Without a loaded machine configuration, the seven loading values shown in the boxes are
        ' dropped.
        If configurazioneBeldeno IsNot Nothing Then
            configurazioneBeldeno.Carico.QuotaCarico = updQuotaCarico.Text
            configurazioneBeldeno.Carico.QuotaRilascio = UpdQuotaRilascio.Text
            configurazioneBeldeno.Carico.QuotaTappeto = updQuotaTappeto.Text
            configurazioneBeldeno.Carico.TempoDiscesa = updTempoDiscesa.Text
            configurazioneBeldeno.Carico.InerziaSensore = updInerziaSensore.Text
            configurazioneBeldeno.Carico.ExtraTempoInversione = updTempoInversione.Text
            configurazioneBeldeno.Carico.DeltaQuotaCarico = updSfoglia.Text

            configurazioneBeldeno.WriteXML()
        End If

        ' The "..." sentinel means no material, so the code is cleared and the correction file is
        ' deleted.
        If lblMatCode.Content = "..." Then
            MatCodeCaricatore = ""
            correzioniMDB.DeleteFile()
        Else
            MatCodeCaricatore = lblMatCode.Content

            Dim mat As VStudioClass.Mat = VStudioClass.Mat.LoadFromFile(PathSettings & "\settings\mats.xml", lblMatCode.Content.ToString())

            ' Each timing correction is clamped so that base plus correction does not fall below
            ' zero. With a base of 50 and a material value of -80, the sum is -30, so val becomes
            ' -50 and the effective value is 0. The base is the box's current, possibly edited,
            ' text. The load height and sheet offset corrections are copied without clamping.
            Dim val As Integer
            val = mat.FeederTempoDiscesa()
            If updTempoDiscesa.Text + mat.FeederTempoDiscesa() < 0 Then val = -updTempoDiscesa.Text
            correzioniMDB.Carico.TempoDiscesa = val
            val = mat.FeederInerzia()
            If updInerziaSensore.Text + mat.FeederInerzia() < 0 Then val = -updInerziaSensore.Text
            correzioniMDB.Carico.InerziaSensore = val
            val = mat.FeederTempoInversione()
            If updTempoInversione.Text + mat.FeederTempoInversione() < 0 Then val = -updTempoInversione.Text
            correzioniMDB.Carico.ExtraTempoInversione = val
            correzioniMDB.Carico.QuotaCarico = mat.FeederQuotaCarico()
            correzioniMDB.Carico.DeltaQuotaCarico = mat.FeederOffsetSfoglia()
            correzioniMDB.WriteXML()
        End If

        Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ImpostaLingua(Me, Me.Title)
        chkBascula.IsChecked = FeederConfig.FeederBascula
        txtMAilTo.Text = FeederConfig.MailTo
        txtVerify.Text = FeederConfig.VerifyBreak
        txtTolerance.Text = FeederConfig.WasteTolerance
        chkSeparatore.IsChecked = FeederConfig.FoglioSeparatore
        chkRotatedSheet.IsChecked = FeederConfig.RotatedSheet
        chkSeparatoreMDB.IsChecked = FeederConfig.FoglioSeparatoreMDB
        chkBasculaMdb.IsChecked = FeederConfig.FeederBasculaMDB
        chkChangePause.IsChecked = FeederConfig.PausaCambioProgetto
        chkExtraCorsa.IsChecked = FeederConfig.ExtraCorsaScarico

        inOpenCnc(0, 1000, 0, 1, PathSettings & "\", True)

        If configurazioneBeldeno IsNot Nothing Then
            updQuotaCarico.Text = configurazioneBeldeno.Carico.QuotaCarico()
            UpdQuotaRilascio.Text = configurazioneBeldeno.Carico.QuotaRilascio()
            updQuotaTappeto.Text = configurazioneBeldeno.Carico.QuotaTappeto()
            updTempoDiscesa.Text = configurazioneBeldeno.Carico.TempoDiscesa()
            updInerziaSensore.Text = configurazioneBeldeno.Carico.InerziaSensore()
            updTempoInversione.Text = configurazioneBeldeno.Carico.ExtraTempoInversione()
            updSfoglia.Text = configurazioneBeldeno.Carico.DeltaQuotaCarico()
        Else
            updQuotaCarico.Text = 0
            UpdQuotaRilascio.Text = 0
            updQuotaTappeto.Text = 0
            updTempoDiscesa.Text = 0
            updInerziaSensore.Text = 0
            updTempoInversione.Text = 0
            updSfoglia.Text = 0
        End If

        ' Rebuilds correzioniMDB from the stored material code every time the window opens, using
        ' the same clamping as cmdOK_Click against the base values just filled in.
        If MatCodeCaricatore = "" Then
            lblMatCode.Content = "..."
            correzioniMDB.DeleteFile()
        Else
            lblMatCode.Content = MatCodeCaricatore
            Dim mat As VStudioClass.Mat = VStudioClass.Mat.LoadFromFile(PathSettings & "\settings\mats.xml", lblMatCode.Content.ToString())

            Dim val As Integer
            val = mat.FeederTempoDiscesa()
            If updTempoDiscesa.Text + mat.FeederTempoDiscesa() < 0 Then val = -updTempoDiscesa.Text
            correzioniMDB.Carico.TempoDiscesa = val
            val = mat.FeederInerzia()
            If updInerziaSensore.Text + mat.FeederInerzia() < 0 Then val = -updInerziaSensore.Text
            correzioniMDB.Carico.InerziaSensore = val
            val = mat.FeederTempoInversione()
            If updTempoInversione.Text + mat.FeederTempoInversione() < 0 Then val = -updTempoInversione.Text
            correzioniMDB.Carico.ExtraTempoInversione = val
            correzioniMDB.Carico.QuotaCarico = mat.FeederQuotaCarico()
            correzioniMDB.Carico.DeltaQuotaCarico = mat.FeederOffsetSfoglia()
            correzioniMDB.WriteXML()
        End If

        ' Runs after the FeederConfig MDB checkboxes are set, so a selected material's tilt and
        ' separator flags replace them, and OK then saves those flags into FeederConfig.
        AggiornaLabelCorrezioni()


    End Sub

    Private Sub TabItemTech_LayoutUpdated(sender As Object, e As EventArgs) Handles TabItemTech.LayoutUpdated
        ' LayoutUpdated can fire on every layout pass, so the tab control's language texts are
        ' applied repeatedly rather than once.
        ImpostaLingua(TabControlFeederSet, Me.Title)
    End Sub

    Private Sub cmdDaMAtDb_Click(sender As Object, e As RoutedEventArgs) Handles cmdDaMAtDb.Click
        Dim Mt As New frmSceltaMat()

        Mt.ShowDialog()

        ' Closing the picker without a selection keeps the current material, and nothing is saved
        ' until OK.
        If Mt.SelectedMat <> "" Then lblMatCode.Content = Mt.SelectedMat

        AggiornaLabelCorrezioni()
    End Sub

    ''' <summary>
    ''' Shows each material correction as a sign plus its magnitude, so -15 becomes "- 15" and 0
    ''' becomes "+ 0". With no material, it shows "." and unchecks and hides the MDB tilt and
    ''' separator boxes. It reloads mats.xml on every call.
    ''' </summary>
    Private Sub AggiornaLabelCorrezioni()
        If lblMatCode.Content <> "..." Then
            Dim mat As VStudioClass.Mat = VStudioClass.Mat.LoadFromFile(PathSettings & "\settings\mats.xml", lblMatCode.Content.ToString())

            lblDiscesaC.Content = IIf(mat.FeederTempoDiscesa() < 0, "- ", "+ ") & Math.Abs(mat.FeederTempoDiscesa())
            lblInerziaC.Content = IIf(mat.FeederInerzia() < 0, "- ", "+ ") & Math.Abs(mat.FeederInerzia())
            lblInversioneC.Content = IIf(mat.FeederTempoInversione() < 0, "- ", "+ ") & Math.Abs(mat.FeederTempoInversione())
            lblQuotaCaricoC.Content = IIf(mat.FeederQuotaCarico() < 0, "- ", "+ ") & Math.Abs(mat.FeederQuotaCarico())
            lblSfogliaC.Content = IIf(mat.FeederOffsetSfoglia() < 0, "- ", "+ ") & Math.Abs(mat.FeederOffsetSfoglia())
            chkBasculaMdb.IsChecked = mat.FeederTilt()
            chkSeparatoreMDB.IsChecked = mat.FeederSeparator()

            chkSeparatoreMDB.Visibility = Windows.Visibility.Visible
            chkBasculaMdb.Visibility = Windows.Visibility.Visible
        Else
            lblDiscesaC.Content = "."
            lblInerziaC.Content = "."
            lblInversioneC.Content = "."
            lblQuotaCaricoC.Content = "."
            lblSfogliaC.Content = "."
            chkBasculaMdb.IsChecked = False
            chkSeparatoreMDB.IsChecked = False

            chkSeparatoreMDB.Visibility = Windows.Visibility.Hidden
            chkBasculaMdb.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub cmdDelAcc_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelAcc.Click
        ' Only marks that no material is chosen; the correction file is deleted when OK is
        ' pressed.
        lblMatCode.Content = "..."
        AggiornaLabelCorrezioni()
    End Sub
End Class
