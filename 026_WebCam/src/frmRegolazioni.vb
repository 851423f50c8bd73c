Public Class frmRegolazioni

#Region " Attributi "

    ''' <summary>
    ''' Ties one camera setting to the trackbar, numeric field and auto box that show it.
    ''' </summary>
    Private Class RigaRegolazione

        Public Regolazione As RegolazioneCamera = Nothing
        Public Cursore As TrackBar = Nothing
        Public Numero As NumericUpDown = Nothing
        Public Automatico As CheckBox = Nothing

    End Class

    ''' <summary>
    ''' Nome della telecamera.
    ''' </summary>
    ''' <remarks>
    ''' Prima di aprire la finestra, deve essere impostato al nome della telecamera di cui visualizzare e variare le regolazioni.
    ''' </remarks>
    Public NomeTelecamera As String = ""

    ''' <summary>
    ''' Riferimenti alle righe corrispondenti alle regolazioni.
    ''' </summary>
    Private Righe As New List(Of RigaRegolazione)

    ''' <summary>
    ''' Riferimento alla riga corrispondente alla regolazione dell'esposione.
    ''' </summary>
    Private RigaEsposizione As RigaRegolazione = Nothing

    ''' <summary>
    ''' Riferimento alla regolazione del bilanciamento del bianco.
    ''' </summary>
    Private BilanciamentoBianco As RegolazioneCamera = Nothing

    ''' <summary>
    ''' Valori iniziali delle regolazioni, per eventualmente ripristinarli se si preme "Annulla".
    ''' </summary>
    Private ProfiloIniziale As New ParameterSet

    ''' <summary>
    ''' Indica se si sta aggiornando.
    ''' </summary>
    Private Aggiornamento As Boolean = True

#End Region

#Region " Costruttore "

    ''' <summary>
    ''' Costruttore.
    ''' </summary>
    Public Sub New()

        ' InitializeComponent() richiesto da Progettazione Windows Form.
        InitializeComponent()

    End Sub

#End Region

#Region " Apertura "

    ''' <summary>
    ''' The profile is read before any row is prepared, so Cancel can put back the values from
    ''' before the dialog changed anything.
    ''' </summary>
    Private Sub frmRegolazioni_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        'Conserva i valori iniziali, prima di variarli.
        ProfiloCamera.LeggiProfilo(NomeTelecamera, ProfiloIniziale)
        'Prepara le righe e i controlli.
        PreparaRiga(RegolazioneCamera.TipoRegolazione.Luminosita, pnlLuminosita, trkLuminosita, nudLuminosita, chkLuminositaAuto)
        PreparaRiga(RegolazioneCamera.TipoRegolazione.Contrasto, pnlContrasto, trkContrasto, nudContrasto, chkContrastoAuto)
        PreparaRiga(RegolazioneCamera.TipoRegolazione.Tonalita, pnlTonalita, trkTonalita, nudTonalita, chkTonalitaAuto)
        PreparaRiga(RegolazioneCamera.TipoRegolazione.Saturazione, pnlSaturazione, trkSaturazione, nudSaturazione, chkSaturazioneAuto)
        PreparaRiga(RegolazioneCamera.TipoRegolazione.Nitidezza, pnlNitidezza, trkNitidezza, nudNitidezza, chkNitidezzaAuto)
        PreparaRiga(RegolazioneCamera.TipoRegolazione.Gamma, pnlGamma, trkGamma, nudGamma, chkGammaAuto)
        PreparaRiga(RegolazioneCamera.TipoRegolazione.Controluce, pnlControluce, trkControluce, nudControluce, chkControluceAuto)
        PreparaRiga(RegolazioneCamera.TipoRegolazione.Esposizione, pnlEsposizione, trkEsposizione, nudEsposizione, chkEsposizioneAuto)
        MostraTempoEsposizione()
        PreparaBilanciamento()
        'Aggiorna i valori ora correnti.
        Aggiornamento = False
        ' The timer starts only after the flag is cleared, so the first tick finds the rows
        ' complete and the handlers live.
        tmrAggiorna.Start()
    End Sub

    ''' <summary>
    ''' Prepara una riga con una regolazione.
    ''' </summary>
    ''' <param name="Tipo">Tipo di regolazione.</param>
    ''' <param name="Riquadro">Riquadro contenente i controlli.</param>
    ''' <param name="Cursore">Cursore che modifica il valore.</param>
    ''' <param name="Numero">Campo numerico che modifica o visualizza il valore.</param>
    ''' <param name="Automatico">Casella di controllo che indica se la regolazione è automatica.</param>
    Private Sub PreparaRiga(ByVal Tipo As RegolazioneCamera.TipoRegolazione, ByVal Riquadro As Panel, ByVal Cursore As TrackBar, ByVal Numero As NumericUpDown, ByVal Automatico As CheckBox)
        'Controlla se la regolazione deve essere visualizzata e trova l'intervallo ammesso dalla telecamera.
        Dim Regolazione As New RegolazioneCamera(NomeTelecamera, Tipo)
        Dim DaValore As Integer = 0, AValore As Integer = 0, Passo As Integer = 0, ValoreDefault As Integer = 0, AutoDisponibile As Boolean = False
        ' A setting whose range cannot be read is closed here and never joins Righe, so the timer
        ' and FormClosing never see it.
        If Not Regolazione.LeggiIntervallo(DaValore, AValore, Passo, ValoreDefault, AutoDisponibile) Then
            Regolazione.Chiudi()
            Riquadro.Visible = False
            Exit Sub
        End If
        ' A zero or negative step reported by the camera would make the arrows do nothing or make
        ' SmallChange throw.
        If Passo < 1 Then Passo = 1
        'Prepara i controlli.
        Cursore.SetRange(DaValore, AValore)
        Cursore.SmallChange = Passo
        ' A page step is a tenth of the range, never less than one step: -64..64 with step 1 gives
        ' 12, and 0..5 gives 1.
        Cursore.LargeChange = Math.Max(Passo, (AValore - DaValore) \ 10)
        Numero.Minimum = DaValore
        Numero.Maximum = AValore
        Numero.Increment = Passo
        ' When auto is not offered the box stays unchecked, so the timer never refreshes this row.
        Automatico.Visible = AutoDisponibile
        'Aggiunge la riga alla raccolta, e conserva il riferimento nei controlli.
        Dim Riga As New RigaRegolazione
        Riga.Regolazione = Regolazione
        Riga.Cursore = Cursore
        Riga.Numero = Numero
        Riga.Automatico = Automatico
        ' Through Tag, the shared handlers find the row from whichever control raised the event.
        Cursore.Tag = Riga
        Numero.Tag = Riga
        Automatico.Tag = Riga
        Righe.Add(Riga)
        'Salva il riferimento separato per la regolazione dell'esposizione.
        If Tipo = RegolazioneCamera.TipoRegolazione.Esposizione Then RigaEsposizione = Riga
        'Mostra il valore attuale.
        MostraValore(Riga)
    End Sub

#End Region

#Region " Regolazioni "

    ''' <summary>
    ''' Mostra il valore corrente di una regolazione.
    ''' </summary>
    ''' <param name="Riga">Riga con la regolazione.</param>
    Private Sub MostraValore(ByVal Riga As RigaRegolazione)
        Dim Valore As Integer = 0, Automatica As Boolean = False
        If Riga.Regolazione.Leggi(Valore, Automatica) Then
            ' The flag is restored rather than cleared, because during Load it must stay set until
            ' every row is prepared. Without the flag, setting Checked and Value here would fire
            ' the handlers and write the read values back to the camera.
            Dim AggiornamentoSalvato As Boolean = Aggiornamento
            Aggiornamento = True
            Riga.Automatico.Checked = Automatica
            MostraNeiControlli(Riga.Cursore, Riga.Numero, Valore, Automatica)
            Aggiornamento = AggiornamentoSalvato
        End If
    End Sub

    ''' <summary>
    ''' Mostra un valore nei controlli.
    ''' </summary>
    ''' <param name="Cursore">Cursore che mostra il valore.</param>
    ''' <param name="Numero">Campo numerico che mostra il valore.</param>
    ''' <param name="Valore">Valore.</param>
    ''' <param name="Automatica">Se il valore è automatico.</param>
    Private Sub MostraNeiControlli(ByVal Cursore As TrackBar, ByVal Numero As NumericUpDown, ByVal Valore As Integer, ByVal Automatica As Boolean)
        ' A TrackBar throws if Value falls outside Minimum..Maximum, so a reading beyond the
        ' reported range is clamped first. The numeric field has the same range, so copying from
        ' the trackbar cannot throw.
        Cursore.Value = Limita(Valore, Cursore.Minimum, Cursore.Maximum)
        Numero.Value = Cursore.Value
        If Automatica Then
            Cursore.Enabled = False
            Numero.Enabled = False
        Else
            Cursore.Enabled = True
            Numero.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Modifica il valore di una regolazione.
    ''' </summary>
    ''' <param name="Riga">Riga con la regolazione.</param>
    Private Sub ScriviValore(ByVal Riga As RigaRegolazione)
        ' On a refused write the value is read back, so the controls show what the camera really
        ' holds.
        If Not Riga.Regolazione.Imposta(Riga.Cursore.Value, False) Then MostraValore(Riga)
        MostraTempoEsposizione()
    End Sub

    ''' <summary>
    ''' Scorrimento di un normale cursore di una regolazione.
    ''' </summary>
    Private Sub Cursore_Scroll(sender As Object, e As System.EventArgs) Handles trkLuminosita.Scroll, trkContrasto.Scroll, trkTonalita.Scroll, trkSaturazione.Scroll, trkNitidezza.Scroll, trkGamma.Scroll, trkControluce.Scroll, trkEsposizione.Scroll
        If Aggiornamento Then Exit Sub
        Dim Riga As RigaRegolazione = TryCast((CType(sender, Control).Tag), RigaRegolazione)
        If Riga Is Nothing Then Exit Sub
        ' The flag stops the numeric field's ValueChanged from sending a second write for the same
        ' move.
        Aggiornamento = True
        Riga.Numero.Value = Riga.Cursore.Value
        Aggiornamento = False
        ScriviValore(Riga)
    End Sub

    ''' <summary>
    ''' Modifica di un campo numerico collegato a una regolazione.
    ''' </summary>
    Private Sub Numero_ValueChanged(sender As Object, e As System.EventArgs) Handles nudLuminosita.ValueChanged, nudContrasto.ValueChanged, nudTonalita.ValueChanged, nudSaturazione.ValueChanged, nudNitidezza.ValueChanged, nudGamma.ValueChanged, nudControluce.ValueChanged, nudEsposizione.ValueChanged
        If Aggiornamento Then Exit Sub
        Dim Riga As RigaRegolazione = TryCast((CType(sender, Control).Tag), RigaRegolazione)
        If Riga Is Nothing Then Exit Sub
        Aggiornamento = True
        Riga.Cursore.Value = CInt(Riga.Numero.Value)
        Aggiornamento = False
        ScriviValore(Riga)
    End Sub

    ''' <summary>
    ''' Controlla se una regolazione è automatica.
    ''' </summary>
    Private Sub Automatico_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkLuminositaAuto.CheckedChanged, chkContrastoAuto.CheckedChanged, chkTonalitaAuto.CheckedChanged, chkSaturazioneAuto.CheckedChanged, chkNitidezzaAuto.CheckedChanged, chkGammaAuto.CheckedChanged, chkControluceAuto.CheckedChanged, chkEsposizioneAuto.CheckedChanged
        If Aggiornamento Then Exit Sub
        Dim Riga As RigaRegolazione = TryCast((CType(sender, Control).Tag), RigaRegolazione)
        If Riga Is Nothing Then Exit Sub
        If Riga.Automatico.Checked Then
            ' Turning auto on also sends the current position. Turning it off changes only the
            ' mode, keeping whatever value auto had reached.
            Riga.Regolazione.Imposta(Riga.Cursore.Value, True)
        Else
            Riga.Regolazione.ImpostaSoloModo(False)
        End If
        ' Reading back refreshes the shown value and enables or disables the cursor and field to
        ' match the new mode.
        MostraValore(Riga)
        MostraTempoEsposizione()
    End Sub

#End Region

#Region " Bilanciamento del bianco "

    ''' <summary>
    ''' Prepara il bilanciamento del bianco.
    ''' </summary>
    Private Sub PreparaBilanciamento()
        ' The object stays assigned even when the gains cannot be read, so FormClosing still
        ' closes it.
        BilanciamentoBianco = New RegolazioneCamera(NomeTelecamera, RegolazioneCamera.TipoRegolazione.BilanciamentoBianco)
        Dim Minimo As Integer = 0, Massimo As Integer = 0
        If Not BilanciamentoBianco.LeggiIntervalloGuadagni(Minimo, Massimo) Then
            grpBilanciamento.Visible = False
            Exit Sub
        End If
        ' All three gains share the single range reported for white balance.
        PreparaGuadagno(trkRosso, nudRosso, Minimo, Massimo)
        PreparaGuadagno(trkVerde, nudVerde, Minimo, Massimo)
        PreparaGuadagno(trkBlu, nudBlu, Minimo, Massimo)
        MostraBilanciamento()
    End Sub

    ''' <summary>
    ''' Prepara un controllo di un guadagno.
    ''' </summary>
    ''' <param name="Cursore">Cursore che modifica il valore.</param>
    ''' <param name="Numero">Campo numerico che modifica o visualizza il valore.</param>
    ''' <param name="Minimo">Valore minimo.</param>
    ''' <param name="Massimo">Valore massimo.</param>
    Private Sub PreparaGuadagno(ByVal Cursore As TrackBar, ByVal Numero As NumericUpDown, ByVal Minimo As Integer, ByVal Massimo As Integer)
        Cursore.SetRange(Minimo, Massimo)
        Cursore.SmallChange = 1
        Cursore.LargeChange = Math.Max(1, (Massimo - Minimo) \ 10)
        Numero.Minimum = Minimo
        Numero.Maximum = Massimo
    End Sub

    ''' <summary>
    ''' Mostra il valore attuale del bilanciamento del bianco.
    ''' </summary>
    Private Sub MostraBilanciamento()
        Dim Coppia As Integer = 0, Automatico As Boolean = False
        Dim Rosso As Integer = 0, Verde As Integer = 0, Blu As Integer = 0
        ' Both reads must succeed, otherwise the controls keep their previous values.
        If Not BilanciamentoBianco.Leggi(Coppia, Automatico) OrElse Not BilanciamentoBianco.LeggiGuadagniRgb(Rosso, Verde, Blu) Then Exit Sub
        Dim AggiornamentoSalvato As Boolean = Aggiornamento
        Aggiornamento = True
        chkBilanciamentoAuto.Checked = Automatico
        MostraNeiControlli(trkRosso, nudRosso, Rosso, Automatico)
        MostraNeiControlli(trkVerde, nudVerde, Verde, Automatico)
        MostraNeiControlli(trkBlu, nudBlu, Blu, Automatico)
        Aggiornamento = AggiornamentoSalvato
    End Sub

    ''' <summary>
    ''' Modifica di un controllo collegato a un guadagno.
    ''' </summary>
    Private Sub CursoreGuadagno_Scroll(sender As Object, e As System.EventArgs) Handles trkRosso.Scroll, trkVerde.Scroll, trkBlu.Scroll
        If Aggiornamento Then Exit Sub
        Aggiornamento = True
        ' All three are copied because the handler does not know which trackbar moved, and the
        ' gains are written together.
        nudRosso.Value = trkRosso.Value
        nudVerde.Value = trkVerde.Value
        nudBlu.Value = trkBlu.Value
        Aggiornamento = False
        ScriviGuadagni()
    End Sub
    Private Sub NumeroGuadagno_ValueChanged(sender As Object, e As System.EventArgs) Handles nudRosso.ValueChanged, nudVerde.ValueChanged, nudBlu.ValueChanged
        If Aggiornamento Then Exit Sub
        Aggiornamento = True
        trkRosso.Value = CInt(nudRosso.Value)
        trkVerde.Value = CInt(nudVerde.Value)
        trkBlu.Value = CInt(nudBlu.Value)
        Aggiornamento = False
        ScriviGuadagni()
    End Sub

    ''' <summary>
    ''' Modifica il bilanciamento del bianco.
    ''' </summary>
    Private Sub ScriviGuadagni()
        If Not BilanciamentoBianco.ImpostaGuadagniRgb(trkRosso.Value, trkVerde.Value, trkBlu.Value) Then MostraBilanciamento()
    End Sub

    ''' <summary>
    ''' Controlla se il bilanciamento del bianco è automatico.
    ''' </summary>
    Private Sub chkBilanciamentoAuto_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkBilanciamentoAuto.CheckedChanged
        If Aggiornamento Then Exit Sub
        BilanciamentoBianco.ImpostaSoloModo(chkBilanciamentoAuto.Checked)
        MostraBilanciamento()
    End Sub

#End Region

#Region " Aggiornamento "

    Private Sub tmrAggiorna_Tick(sender As Object, e As System.EventArgs) Handles tmrAggiorna.Tick
        'Aggiorna gli ultimi valori letti dalla telecamera.
        For Each Riga In Righe
            ' Only automatic rows are refreshed, so a value being set by hand is not overwritten
            ' from the camera.
            If Riga.Automatico.Checked Then MostraValore(Riga)
        Next
        MostraTempoEsposizione()
        ' The group is hidden when its gains could not be read, and is then never refreshed.
        If grpBilanciamento.Visible And chkBilanciamentoAuto.Checked Then MostraBilanciamento()
    End Sub

    ''' <summary>
    ''' Mostra, nell'unità appropriata, il tempo di esposizione in questo momento.
    ''' </summary>
    Private Sub MostraTempoEsposizione()
        ' The divisions treat the reading as tenths of a millisecond: 250 shows "25.0 ms", and
        ' 15000 (at least one second) shows "1.5 s".
        Dim Micro As Integer = 0
        If RigaEsposizione IsNot Nothing AndAlso RigaEsposizione.Regolazione.LeggiTempoEsposizione(Micro) Then
            If Micro < 10000 Then
                lblTempoEsposizione.Text = Format(Micro / 10, "0.0") & " ms"
            Else
                lblTempoEsposizione.Text = Format(Micro / 10000, "0.##") & " s"
            End If
        Else
            ' Without a readable time, the exposure value is taken as a power of two in seconds:
            ' -6 shows "1/64 s", 0 shows "1 s" and 3 shows "8 s". This path also runs when the
            ' exposure row is hidden, using the trackbar as it was left.
            Dim Valore As Integer = trkEsposizione.Value
            If Valore < 0 Then
                lblTempoEsposizione.Text = "1/" & CLng(2 ^ (-Valore)) & " s"
            Else
                lblTempoEsposizione.Text = CLng(2 ^ Valore) & " s"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Limita un valore a un intervallo.
    ''' </summary>
    ''' <param name="Valore">Valore da limitare.</param>
    ''' <param name="Minimo">Valore minimo consentito.</param>
    ''' <param name="Massimo">Valore massimo consentito.</param>
    ''' <returns>Valore limitato.</returns>
    Private Function Limita(ByVal Valore As Integer, ByVal Minimo As Integer, ByVal Massimo As Integer) As Integer
        If Valore < Minimo Then
            Return Minimo
        ElseIf Valore > Massimo Then
            Return Massimo
        Else
            Return Valore
        End If
    End Function

#End Region

    Private Sub frmRegolazioni_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        'Ferma gli aggiornamenti.
        tmrAggiorna.Stop()
        'Se non è stato scelto Ok, ripristina il profilo di partenza.
        If DialogResult <> DialogResult.OK Then
            ProfiloCamera.ScriviProfilo(NomeTelecamera, ProfiloIniziale)
        End If
        'Elimina le righe.
        For Each Riga In Righe
            Riga.Regolazione.Chiudi()
        Next
        Righe.Clear()
        'Elimina il bilanciamento del bianco.
        If BilanciamentoBianco IsNot Nothing Then
            BilanciamentoBianco.Chiudi()
            BilanciamentoBianco = Nothing
        End If
    End Sub

End Class
