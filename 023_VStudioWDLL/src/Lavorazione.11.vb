Imports Microsoft.Win32
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.OleDb
Imports System.Math
Imports VStudioClass
Imports VStudioClass.EnumClass

Partial Public Class Lavorazione


    'Evento scatenato per far visualizzare all'operatore gli errori di lavorazione (Pezzi troppo corti, feste troppo upinate, avvisi per eventuali recuperi svuotamenti e paticolari che comportano interventi umani)
    Public Shared Event LoadSheet As LoadSheetEventHandler


    ''' <summary>
    ''' Prepares a new job. It shows the layer and reverse-cut labels for each station, lifts blades
    ''' and heads, opens the clamps, homes the axes and loads the mat list.
    ''' </summary>
    Public Sub InizioLavorazione()

        Dim i As Integer

        RaiseEvent InizioLavorazione1(Me)
        'Ricerco il chuck e metto la carta sul tappeto
        'I primi comandi(Zerosheet, StartCicloAuto etc...) devono essere Handled per evitare che gli stessi
        'E poi mando start ciclo auto che se serve fa lo scarico automatico vecchi fogli

        AttendiFineIstruzioni()


        RaiseEvent InizioLavorazione2(Me)

        'Check del layer da lavorare se uno solo se due
        If Machine.Stations = 1 And Not VSettings.Virtual2Stations Then
            If ListaPassLeft.Count = 0 Then
                RaiseEvent SetLayerLable(Me, 0, 0)
            Else
                RiempiListaLayerDaLavorare(Stazioni.Sinistra)
                Try
                    'Emetto e gestisco il comando da effettuare sui vecchi pass mentre carico i nuovi
                    If _BottomUp Then
                        ' BottomUp shows the lowest layer first, otherwise the highest. With one
                        ' station both reverse labels follow the same layer.
                        RaiseEvent SetLayerLable(Me, ListaLayerDaLavorare.Min, ListaLayerDaLavorare.Min)
                        If ReverseCut(ListaLayerDaLavorare.Min) Then
                            RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Visible)
                            RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Visible)
                        Else
                            RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Hidden)
                            RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Hidden)
                        End If
                    Else
                        RaiseEvent SetLayerLable(Me, ListaLayerDaLavorare.Max, ListaLayerDaLavorare.Max)
                        If ReverseCut(ListaLayerDaLavorare.Max) Then
                            RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Visible)
                            RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Visible)
                        Else
                            RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Hidden)
                            RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Hidden)
                        End If
                    End If

                Catch ex As Exception
                    ' If the layer list cannot be read, the label falls back to 0 instead of
                    ' stopping the start-up.
                    RaiseEvent SetLayerLable(Me, 0, 0)
                End Try
            End If
        Else 'qui sono in modaltià doppia stazione
            If ListaPassLeft.Count = 0 Then
                RaiseEvent SetLayerLable(Me, 0, -1)
            Else
                RiempiListaLayerDaLavorare(Stazioni.Sinistra)
                Try
                    'Emetto e gestisco il comando da effettuare sui vecchi pass mentre carico i nuovi
                    If _BottomUp Then
                        ' In two-station mode -1 is passed for the station not being updated, and
                        ' lblRev1 and lblRev2 belong to the left and right station respectively.
                        RaiseEvent SetLayerLable(Me, ListaLayerDaLavorare.Min, -1)
                        If ReverseCut(ListaLayerDaLavorare.Min) Then
                            RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Visible)
                        Else
                            RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Hidden)
                        End If
                    Else
                        RaiseEvent SetLayerLable(Me, ListaLayerDaLavorare.Max, -1)
                        If ReverseCut(ListaLayerDaLavorare.Max) Then
                            RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Visible)
                        Else
                            RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Hidden)
                        End If
                    End If

                Catch ex As Exception
                    RaiseEvent SetLayerLable(Me, 0, -1)
                End Try
                'Svolgo se necessario le lavorazioni per la stazione DX
                'È probabile che la lavorazione DX abbia pezzi 
                'più lunghi della lavorazione SX in tal caso ruoto il foglio a DX 
                Dim l As Double = DimensioneComplessivaLavorazione(Stazioni.Sinistra).Width
            End If
            If ListaPassRight.Count = 0 Then
                RaiseEvent SetLayerLable(Me, -1, 0)
                Dim MezzaLung As Double = Machine.Dimensione.Width / 2
                ' With no passes on the right, the command depends on whether the active station's
                ' overall width, in millimetres, exceeds half the machine width.
                If Millimetri(DimensioneComplessivaLavorazione(StazioneAttiva).Width) > MezzaLung Then
                    OutCommand("T14", True)
                Else
                    OutCommand("T15", True)
                End If
            Else
                ' This refills ListaLayerDaLavorare for the right station, so the left station's
                ' layers are no longer held in it.
                RiempiListaLayerDaLavorare(Stazioni.Destra)
                Try
                    'Emetto e gestisco il comando da effettuare sui vecchi pass mentre carico i nuovi
                    If _BottomUp Then
                        RaiseEvent SetLayerLable(Me, -1, ListaLayerDaLavorare.Min)
                        If ReverseCut(ListaLayerDaLavorare.Min) Then
                            RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Visible)
                        Else
                            RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Hidden)
                        End If
                    Else
                        RaiseEvent SetLayerLable(Me, -1, ListaLayerDaLavorare.Max)
                        If ReverseCut(ListaLayerDaLavorare.Max) Then
                            RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Visible)
                        Else
                            RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Hidden)
                        End If
                    End If

                Catch ex As Exception
                    RaiseEvent SetLayerLable(Me, -1, 0)
                End Try
            End If

        End If
        RaiseEvent SetLayerLableVisibility(Me, Windows.Visibility.Visible)
        ' ----------------------------------------------------------

        OutCommand("M18", True)

        If Machine.Stations = 2 Then
            'Sposto 
            OutCommand("T12", True)
            OutCommand("T13", True)

            'ATM002.070 Gestione comando 70 di estrazione/inserimento chuck in frontale in StartCiclo
            If Machine.PLCBy = PLCBYCODE.S7 Then 'Una volta abbassato il chuck va chiuso e costituisce un singolo comando 
                ' On S7 this is sent only for two-station machines, after the two station
                ' commands.
                OutCommand("{", True)
            End If

        End If


        ' Blades are lifted and the speed is read only after the ISO file has been fully written.
        While WriteFileIso
            System.Threading.Thread.Sleep(100)
        End While

        'Leggo lo sldSpeed per salvarmi la velocità attuale (0-300msm)
        Try
            ' Maps the raw value to the 0-300 slider range, e.g. 5871 gives (5970*10)/199 = 300
            ' and -99 gives 0. If the read fails, the slider keeps its previous value.
            RaiseEvent SetsldSpeedValue(Me, CInt(((LeggiVariabile(241) + 99) * 10) / 199))
        Catch ex As Exception
        End Try
        'Defalt alzata lame e teste
        AlzaLama(0, 1)
        AlzaTesta()
        'Se ci sono tool extra alzo tutte le lame in modo todler 
        If Machine.ExtraNoTanToolcodes.Count <> 0 Then
            For i = 0 To Machine.ExtraNoTanToolcodes.Count - 1
                AlzaLamaExtraTool(i)
                AlzaTestaExtraTool(i)
            Next

        End If

        ' A value of -100 on either blade skips this step. S7 controllers take G267 with L0, all
        ' others G67.
        If Machine.BILAMA_1_ABBASSA_LAMA_1 <> -100 And Machine.BILAMA_1_ABBASSA_LAMA_2 <> -100 Then
            If Machine.PLCBy = PLCBYCODE.S7 Then
                OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & " L0", False)
                OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & " L0", False)
            Else
                OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString, False)
                OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString, False)
            End If
        End If

        Bloccaggio(Bloccaggi.Aperto, Stazioni.Sinistra, False)
        If Machine.Stations = 2 Then Bloccaggio(Bloccaggi.Aperto, Stazioni.Destra, False)

        ' Axes are not homed in server mode.
        If Not ServerMode Then
            AzzeramentoAssi() 'Azzeramento Assi e calibratura lama WK
        End If

        ' Homing and the queued commands must finish before the mats are loaded and the operator
        ' is asked to press start.
        AttendiFineIstruzioni()
        AttendiFIFOVuota()

        'Legge la lista dei mat presenti all'inizio del servizio
        listaMats = Mat.LoadFromFile(PathSettings & "\settings\mats.xml", False)


        If Not ServerMode And Not CaricamentoAutomatico Then
            RaiseEvent MessVarie(Me, MLingua(7, "Press start to cut..."))
        ElseIf CaricamentoAutomatico Then
            RaiseEvent LoadSheet(Me)
        End If

        RaiseEvent InizioLavorazione3(Me)

        'Controllo se il foglio va scaricato a fine lavorazione
        If IO.File.Exists(LavorazioneShared.PathSettings & "\CicloAuto.FLG") Then
            ' The flag is only ever set to True here, so a missing file leaves the previous value
            ' unchanged.
            ScaricareFoglio = True
        End If

    End Sub

    ''' <summary>
    ''' Handles the start button. It clamps the active station, sends the setup commands and loads
    ''' that station's passes into the work list.
    ''' </summary>
    Public Sub STARTPremuto()

        'Tagliato infinito incluso 
        If LavorazioneShared.StazioneAttiva = Stazioni.Destra Then
            LavorazioneShared.Bloccaggio(Bloccaggi.Chiuso, Stazioni.Destra, False)
            LavorazioneShared.OutCommand("T18", False)
            'Memorizzo la differenza in X tra la stazione Destra e la stazione sinistra
            OffsetXStazioneDestra = Machine.X_ZeroPezzoDX - DimensioneComplessivaLavorazione(Stazioni.Destra).Width
        Else
            LavorazioneShared.Bloccaggio(Bloccaggi.Chiuso, Stazioni.Sinistra, False)
            If Machine.Stations = 2 Then LavorazioneShared.OutCommand("T17", False)
        End If

        ' G90 switches the controller to absolute coordinates before cutting.
        LavorazioneShared.OutCommand("G90", False)
        'Disattivazione global tangenza per incompatibilità con taglio infinito
        DisattivaTangenza(False)

        RaiseEvent PremutoStart(Me)

        RiempiListaLayerDaLavorare(StazioneInesistente)

        If LavorazioneShared.StazioneAttiva = Stazioni.Sinistra Then
            ' 06.09.12 I pass vengono gestiti e inseriti in lista quando sono totalmente dentro
            ' mentre quando sono tagliati vengono inseriti in lista qui alla partenza					
            ListaPassDaLavorare.Clear()
            For Each p As WPassepartout In ListaPassLeft
                ListaPassDaLavorare.Add(p)
                If Machine.PLCBy = PLCBYCODE.Auriga Then
                    ' Every pass sends one project-name line in list order. Auriga controllers use
                    ' the ';' prefix and all others use '*'.
                    CallTxCnc(";PROJECT NAME:" & p.Info & " / ", PlcResponse)
                Else
                    CallTxCnc("*PROJECT NAME:" & p.Info & " / ", PlcResponse)
                End If
            Next
        Else
            ListaPassDaLavorare.Clear()
            ' 06.09.12 gestione info pass
            For Each p As WPassepartout In ListaPassRight
                ListaPassDaLavorare.Add(p)
                If Machine.PLCBy = PLCBYCODE.Auriga Then
                    CallTxCnc(";PROJECT NAME:" & p.Info & " / ", PlcResponse)
                Else
                    CallTxCnc("*PROJECT NAME:" & p.Info & " / ", PlcResponse)
                End If
            Next
        End If

        ' 06.09.12 gestione P04misura del pass
        'Se presenti feste lascio la tradizionale gestione dei tool
        IndividuaFirstToolEPositions()


    End Sub

End Class
