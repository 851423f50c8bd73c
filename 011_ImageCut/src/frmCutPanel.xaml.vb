' Runs one cutting job for the left-station template from a WPF panel. On load it builds the work
' list, limits the cut-type combo to the cut types actually present, and checks accessories and
' face-down consistency. cmdStartCut_Click then reloads the settings files, pre-analyses each
' station and, on SCAT PLCs or when debugging offline, writes the ISO files. It also checks the
' dongle licence, resets the buttons and speed limits, and calls Lav.Cut. While the job runs, Lav
' raises events that the handlers below turn into button, tab and label changes. CallEndSub leads
' into cmdEndSub, which sends the end-of-job commands and parks the machine.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports VStudioClass
Imports VStudioClass.EnumClass

Class frmCutPanel
    ''' <summary>
    ''' When this list has elements, Loaded clones only these elements out of MyPassP. When it is
    ''' empty or Nothing, the whole MyPassP is queued.
    ''' </summary>
    Property selectedpel As New List(Of PassElement)
    ''' <summary>
    ''' Declared WithEvents so that the Handles Lav.* clauses below follow whichever instance is
    ''' assigned. A new instance is made on every start, and EndSub sets it to Nothing, which
    ''' detaches those handlers between jobs.
    ''' </summary>
    Public WithEvents Lav As Lavorazione
    ''' <summary>
    ''' Activated fires every time the window regains focus, so CicloAutoOn and NuovoCicloAvviato
    ''' alone decide whether a start is repeated. This handler changes neither flag; it only writes
    ''' "2" to the flag file after the start call returns.
    ''' </summary>
    Private Sub frmCutPanel_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Gestione ciclo automatico
        If CicloAutoOn And Not NuovoCicloAvviato Then
            FunzioniGeneriche.Delay(0.1)
            cmdStartCut_Click(Me, Nothing)
            File.WriteAllText(PathSettings & "\CicloAuto.FLG", "2")
        End If
    End Sub
    Private Sub frmCutPanel_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The window cannot close while a job is marked running. cmdEndSub and cmdReset clear this
        ' flag, which is why the Me.Close at the end of cmdEndSub succeeds.
        If LavorazioneON Then
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Undoes the AddHandler calls made in Loaded. MainFormEnable, Start, MessAttesaVuoto and
    ''' GestisciEccezione also carry Handles Lav.* clauses, so they are wired both to the current
    ''' Lav and to the shared events.
    ''' </summary>
    Private Sub frmCutPanel_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler EnableMainForm, AddressOf MainFormEnable
        RemoveHandler EccezioneCNC, AddressOf GestisciEccezioneCNC
        RemoveHandler EccezioneGenerica, AddressOf GestisciEccezione
        RemoveHandler EnableStart, AddressOf Start
        RemoveHandler MessaggioAttesaVuoto, AddressOf MessAttesaVuoto
        RemoveHandler DoDoEvents, AddressOf DoEv
    End Sub
    ''' <summary>
    ''' Re-entry guard for sldSpeedControl_ValueChanged: while one speed command is being sent,
    ''' further value changes are ignored.
    ''' </summary>
    Private GestioneChange As Boolean = True
    Private Sub frmCutPanel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' ListaPassLeft always ends with exactly one entry. VerificaCongruenzaLayer and the combo
        ' setup below read index 0 without checking the count.
        ListaPassLeft.Clear()

        If Not selectedpel Is Nothing AndAlso selectedpel.Count > 0 Then
            ' clonepart returns a new Passepartout limited to the selected elements. The Else
            ' branch queues MyPassP itself.
            ListaPassLeft.Add(MyPassP.clonepart(selectedpel))
        Else
            ListaPassLeft.Add(MyPassP)
        End If
        ' Must run before LayerSettingsToList, which copies txtL1Bis.Text into _MatCodeSX.
        txtL1Bis.Text = MatCodePredefinito(Stazioni.Left, 1)

        LayerSettingsToList()

        ' The combo index is used as the cut-type number. Every item is hidden first, and then the
        ' last two plus each item whose index equals a CutType found in the template are shown.
        For Each itm As ComboBoxItem In cboCutOnlyLBis.Items
            itm.Visibility = Visibility.Collapsed
        Next

        ' With N items, indexes N-1 and N-2 always stay visible, whatever the template contains.
        CType(cboCutOnlyLBis.Items.Item(cboCutOnlyLBis.Items.Count - 1), ComboBoxItem).Visibility = Visibility.Visible
        CType(cboCutOnlyLBis.Items.Item(cboCutOnlyLBis.Items.Count - 2), ComboBoxItem).Visibility = Visibility.Visible

        For Each pe As PassElement In DirectCast(ListaPassLeft(0), Passepartout).PassElements
            For Each ap As Apertura In pe.Apertures
                Try
                    ' A CutType outside the item range throws here. The empty Catch skips it, so
                    ' that cut type simply has no visible entry.
                    CType(cboCutOnlyLBis.Items.Item(ap.CutType), ComboBoxItem).Visibility = Visibility.Visible
                Catch exc As Exception

                End Try
            Next
        Next

        ' The last item is the default choice. NewLavorazioneClass later reads both its Text and
        ' SelectedIndex as the left cut-only filter.
        cboCutOnlyLBis.SelectedItem = cboCutOnlyLBis.Items.Item(cboCutOnlyLBis.Items.Count - 1)
        lblMachineName.Content = Machine.Model
        ' Base name for the ISO files. The start deletes "_SX_", "_DX_" and plain copies of it,
        ' and Lav receives it as beldenoFile.
        inFile = "Temp.iso"

        SetAccessories()

        ' Both checks run on load and again after any material change (cmdMDB1_Click,
        ' Button4_Click). VerificaCongruenzaLayer may tick and lock cbxReverse1, and the start
        ' copies that state into _LayerFaceDownSX through LayerSettingsToList.
        SegnalaIncongruenzaAccessories()
        VerificaCongruenzaLayer()

        ' These handlers are attached to shared events rather than to the Lav instance, so they
        ' stay subscribed when Lav is replaced or cleared, until frmCutPanel_Closed removes them.
        AddHandler EnableMainForm, AddressOf MainFormEnable
        AddHandler EccezioneCNC, AddressOf GestisciEccezioneCNC
        AddHandler EccezioneGenerica, AddressOf GestisciEccezione
        AddHandler EnableStart, AddressOf Start
        AddHandler MessaggioAttesaVuoto, AddressOf MessAttesaVuoto
        AddHandler DoDoEvents, AddressOf DoEv
    End Sub

    ''' <summary>
    ''' Starts a job in fixed stages, each of which can stop it: statistics backup check, settings
    ''' reload, pre-analysis, ISO generation, licence check and UI reset. Only then does Lav.Cut
    ''' run. Stages that fail show their error on tab 2 and exit without cutting.
    ''' </summary>
    Private Sub cmdStartCut_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdStartCut.Click ' Inizia Taglio
        DoEvents(Me.Dispatcher)

        'Backup delle statistiche sulla ServerMosaic
        Dim myDateString As String = "01/01/2000"
        Try
            If File.Exists(My.Application.Info.DirectoryPath & "\_statbkpdate.dat") Then
                myDateString = File.ReadAllText(My.Application.Info.DirectoryPath & "\_statbkpdate.dat")
            End If
            ' The stamp is split on "/" as day/month/year: index 2 is the year, 1 the month and 0
            ' the day. This is the order BackupStatFinished writes.
            Dim myDate = New DateTime(myDateString.Split("/")(2), myDateString.Split("/")(1), myDateString.Split("/")(0))
            ' The backup runs at most once per calendar day under normal flow, because
            ' BackupStatFinished stamps today's date when the worker completes.
            If Date.Compare(New DateTime(Now.Year, Now.Month, Now.Day), myDate) <> 0 Then
                'Backup delle statistiche sulla ServerMosaic
                Dim bw As New System.ComponentModel.BackgroundWorker()
                AddHandler bw.DoWork, AddressOf BackupStat
                AddHandler bw.RunWorkerCompleted, AddressOf BackupStatFinished
                ' BackupStat runs on a worker thread, so the start continues without waiting for
                ' it.
                bw.RunWorkerAsync()
            End If

        Catch ex As Exception

        End Try

        lblRev1.Visibility = Visibility.Collapsed
        lblRev2.Visibility = Visibility.Collapsed
        lblMessVarie.Visibility = Visibility.Collapsed

        lstvMess.ItemsSource = Nothing

        lblLayDx.Visibility = Visibility.Hidden
        lblLaySx.Visibility = Visibility.Hidden

        DoEvents(Me.Dispatcher)

        ' Settings are reloaded from disk on every start. A failure is shown on the error tab
        ' and stops the start.
        Try
            ' Lav is rebuilt from the current form values before the settings are reloaded. If the
            ' reload fails, the new instance is kept but Cut is never called.
            Lav = NewLavorazioneClass()

            LayerSettingsToList()
            ListaTools = Tools.LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)
            listaDetTools.Clear()
            listaDetTools = ToolsDetail.LoadToolsDetails(PathSettings & "\settings\toolsdetail.xml")
            ListaToolsCorrections = ToolCorrections.LoadFromFile(PathSettings & "\settings\toolcorrections.xml")
            ListaToolAccessories = ToolAccessories.LoadFromFile(PathSettings & "\settings\toolaccessories.xml", "")
            listaMats = Mat.LoadFromFile(PathSettings & "\settings\mats.xml", False)
            listaMatsDet.Clear()
            listaMatsDet = CuttingParameter.loadMatDet(PathSettings & "\settings\cuttingparameter.xml", "")
            UpdateMachine()
            If SysInfo.Inizialized Then
                SysInfo.WriteXML(PathSettings & "\settings\SystemInfo.xml")
            End If
            SetFixedToolAccessory()

        Catch ex As Exception
            TabControlMessaggi.SelectedIndex = 2
            lblErr1.Content = ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2)
            lblErr1.FontSize = 12
            lblErr2.Visibility = Visibility.Hidden
            Me.IsEnabled = True
            ' Only this settings stage and the ISO stage end a running automatic cycle. The
            ' pre-analysis and licence exits leave it as it is.
            If CicloAutoOn Then frmI.TerminaCicloAuto("N")
            Exit Sub
        End Try

        VacuumNeeded = VacuumRichiesto()

        VacuumOFF = False
        GiaTastato = False

        Stopped = False
        ResetResume()

        ' With reduced messages enabled, the head configuration from the previous job carries
        ' over. Otherwise, or when none exists yet, each start begins from a clone of the machine
        ' preset.
        If Not VSettings.MessaggiRidotti Or (LastHeadsConfig Is Nothing) Then
            LastHeadsConfig = MachinePreset.clone()
        End If

        Try
            ' PreanalisiLavorazione leaves its result in the shared WorkingConfigurations list.
            ' The result is therefore copied into the SX list before the right station is analysed
            ' and overwrites it. Each call gets its own clone, so the analysis cannot alter
            ' LastHeadsConfig.
            Lav.PreanalisiLavorazione(LastHeadsConfig.clone, Stazioni.Left)

            WorkingConfigurationsSX.Clear()
            WorkingConfigurationsSX.AddRange(WorkingConfigurations)
            If ListaPassRight.Count > 0 Then
                Lav.PreanalisiLavorazione(LastHeadsConfig.clone, Stazioni.Right)
                WorkingConfigurationsDX.Clear()
                WorkingConfigurationsDX.AddRange(WorkingConfigurations)
            End If

        Catch myCNCEx As CNCException
            ' A CNC error during analysis puts the machine into emergency state and appends a
            ' timestamped "description | message" line to Emergency.log. CreateDirectory does
            ' nothing when the folder already exists.
            TabControlMessaggi.SelectedIndex = 2
            lblErr1.Content = myCNCEx.Description
            lblErr2.Content = myCNCEx.Message
            lblErr2.Visibility = Visibility.Visible
            Me.IsEnabled = True
            StatoMacchina(MachineStatus.Emergenza)

            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & myCNCEx.Description.ToString & " | " & myCNCEx.Message.ToString & vbCrLf)
            Exit Sub
        Catch ex As Exception
            TabControlMessaggi.SelectedIndex = 2
            lblErr1.Content = ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2)
            lblErr1.FontSize = 12

            lblErr2.Visibility = Visibility.Hidden
            Me.IsEnabled = True
            Exit Sub
        End Try

        DoEvents(Me.Dispatcher)

        'Creo i file iso e mando i precaricamenti sulla macchina alla PLCBY su stazione 1
        If Machine.PLCBy = PLCBYCODE.SCAT Or (Debugger.IsAttached And Not Machine.Connected) Then
            updMoltTempi.Visibility = Visibility.Hidden


            ' File.Delete does not complain about a missing file, so clearing leftovers from a
            ' previous run needs no existence check.
            File.Delete(My.Application.Info.DirectoryPath & "\_SX_" & inFile) ' elimina eventuali estraneità
            File.Delete(My.Application.Info.DirectoryPath & "\_DX_" & inFile) ' elimina eventuali estraneità
            File.Delete(My.Application.Info.DirectoryPath & "\" & inFile)

            lblBar.Content = "."

            cmdStartCut.IsEnabled = False
            ' Snapshot restored by the Catch below, so a failed generation leaves the head
            ' configuration as it was before this block.
            Dim confPrimaISO = LastHeadsConfig.clone
            Try
                If ListaPassLeft.Count > 0 Then
                    ' WorkingConfigurations is reloaded from the SX copy because CreaFileISO reads
                    ' the shared list, and the right-station analysis may have overwritten it.
                    WorkingConfigurations.Clear()
                    WorkingConfigurations.AddRange(WorkingConfigurationsSX)
                    lstMessaggi.Clear()
                    Dim myLastConf = LastHeadsConfig.clone
                    ' When LastConfigContiene rejects the first working configuration, the ISO is
                    ' generated as if that configuration were mounted. The heads of the old
                    ' configuration that are part of the machine preset are appended with Used =
                    ' False. For example, if old heads 1 and 3 are mounted and the preset holds
                    ' only head 1, the result is the new configuration's heads plus head 1 marked
                    ' unused.
                    If WorkingConfigurations.Count > 0 AndAlso Not LastConfigContiene(WorkingConfigurations(0)) Then
                        Dim LastConfigClearList As New List(Of HeadConfig)
                        For Each hc As HeadConfig In LastHeadsConfig.HeadsConfiguration
                            If MachinePreset.ContieneTesta(hc.HeadNumber) Then
                                LastConfigClearList.Add(hc)
                            End If
                        Next
                        LastHeadsConfig = WorkingConfigurations(0).clone

                        For Each hc1 As HeadConfig In LastConfigClearList
                            hc1.Used = False
                            LastHeadsConfig.HeadsConfiguration.Add(hc1)
                        Next
                    End If
                    Lav.CreaFileISO(Stazioni.Left)
                    ' The temporary configuration only serves CreaFileISO. LastHeadsConfig is put
                    ' back from the clone taken before the swap.
                    LastHeadsConfig = myLastConf.clone
                    lstMessaggiSX.Clear()
                    ' lstMessaggi is cleared before generation, so after this step lstMessaggiSX
                    ' holds only this station's messages.
                    lstMessaggiSX.InsertRange(0, lstMessaggi)
                End If

                If ListaPassRight.Count > 0 Then
                    WorkingConfigurations.Clear()
                    WorkingConfigurations.AddRange(WorkingConfigurationsDX)
                    lstMessaggi.Clear()
                    ' Same sequence as the left station, using the DX configurations and filling
                    ' lstMessaggiDX.
                    Dim myLastConf = LastHeadsConfig.clone
                    If WorkingConfigurations.Count > 0 AndAlso Not LastConfigContiene(WorkingConfigurations(0)) Then
                        Dim LastConfigClearList As New List(Of HeadConfig)
                        For Each hc As HeadConfig In LastHeadsConfig.HeadsConfiguration
                            If MachinePreset.ContieneTesta(hc.HeadNumber) Then
                                LastConfigClearList.Add(hc)
                            End If
                        Next
                        LastHeadsConfig = WorkingConfigurations(0).clone

                        For Each hc1 As HeadConfig In LastConfigClearList
                            hc1.Used = False
                            LastHeadsConfig.HeadsConfiguration.Add(hc1)
                        Next
                    End If
                    Lav.CreaFileISO(Stazioni.Right)
                    LastHeadsConfig = myLastConf.clone
                    lstMessaggiDX.Clear()
                    lstMessaggiDX.InsertRange(0, lstMessaggi)
                End If

                ' No station is active after generation. cmdEndSub's unclamp step treats this
                ' value like Right, because its test is only for Left.
                StazioneAttiva = Stazioni.NESSUNA
            Catch ex As Exception
                Try
                    ' Closes the write streams that generation may have left open. A failure while
                    ' closing is shown in its own message box before the main error.
                    wfs.Close()
                    fs.Close()
                Catch exx As Exception
                    MsgBox(exx.Message)
                End Try

                WriteFileIso = False

                MsgBox(ex.Message & vbCrLf & ex.StackTrace)
                LastHeadsConfig = confPrimaISO
                cmdStartCut.IsEnabled = True
                If CicloAutoOn Then frmI.TerminaCicloAuto("N")
                Exit Sub
            End Try

            cmdStartCut.IsEnabled = True
            lblBar.Content = "."
            imgMoltTempi.Visibility = Visibility.Hidden
            updMoltTempi.Visibility = Visibility.Hidden
        End If

        Try
            ' A new Vkey is created on every start, so the dongle is re-read each time rather than
            ' cached from an earlier job.
            Sicurezza.Dongle = New Vkey

            If Not Sicurezza.Dongle.NoKeyFound Then
                ' A dongle holding this placeholder serial, in the VecchiaMatricola mode, takes
                ' its serial from the PLC and stores it. If the PLC answers "0", the placeholder
                ' is written back, so the next start tries again.
                If Sicurezza.Dongle.Matricola = "99999999" And Sicurezza.VecchiaMatricola() Then
                    ' Leggi matricola dal PLC
                    Sicurezza.Dongle.Matricola = FunzioniMacchina.LeggiMatricola()

                    If Sicurezza.Dongle.Matricola <> "0" Then
                        ' Salva matricola nel dongle
                        Sicurezza.Dongle.salva("aG_aM_pM")
                    Else
                        Sicurezza.Dongle.Matricola = "99999999"
                        Sicurezza.Dongle.salva("aG_aM_pM")
                    End If
                End If

                ' Same adoption step for the other placeholder value, which applies when
                ' VecchiaMatricola is False.
                If Sicurezza.Dongle.Matricola = "77777777" And Not Sicurezza.VecchiaMatricola() Then
                    ' Leggi matricola dal PLC
                    Sicurezza.Dongle.Matricola = FunzioniMacchina.LeggiMatricola()

                    If Sicurezza.Dongle.Matricola <> "0" Then
                        ' Salva matricola nel dongle
                        Sicurezza.Dongle.salva("aG_aM_pM")
                    Else
                        Sicurezza.Dongle.Matricola = "77777777"
                        Sicurezza.Dongle.salva("aG_aM_pM")
                    End If
                End If
            End If

            If Sicurezza.Dongle.NoKeyFound Then
                MsgBox(SharedLingua.MLingua(14, "Dongle not found"))
                Exit Sub
            End If
            ' Only licence types 0 and 2 may cut. Type 2 skips the serial, expiry and clock checks
            ' below; type 0 must pass all three.
            If (Sicurezza.Dongle.TipoLicenza <> 0 And Sicurezza.Dongle.TipoLicenza <> 2) Then
                MsgBox(SharedLingua.MLingua(15, "License is save-only"))
                Exit Sub
            End If
            If Sicurezza.Dongle.TipoLicenza <> 2 Then

                ' The serial must equal Machine.Matricola unless the dongle still holds the
                ' placeholder that matches the current mode. CDbl throws on a non-numeric serial,
                ' and the generic Catch at the end of this block handles that.
                If (Not Sicurezza.VecchiaMatricola() And (Sicurezza.Dongle.Matricola <> "77777777") And (CDbl(Sicurezza.Dongle.Matricola) <> Machine.Matricola)) Or _
                    (Sicurezza.VecchiaMatricola() And (Sicurezza.Dongle.Matricola <> "99999999") And (CDbl(Sicurezza.Dongle.Matricola) <> Machine.Matricola)) Then
                    MsgBox(SharedLingua.MLingua(16, "Machine serial number not correct"))
                    Exit Sub
                End If

                If Not Sicurezza.VerificaScadenza() Then
                    MsgBox(SharedLingua.MLingua(17, "License expired"))
                    Exit Sub
                End If
                If Not Sicurezza.ControlloRimessaOrologio() Then

                    MsgBox(SharedLingua.MLingua(18, "Clock altered"))

                    Exit Sub
                End If

            End If

            DoEvents(Me.Dispatcher)


            ' With an up/down knob the head-depth message is switched back on for every job,
            ' whatever was saved before.
            If Machine.PomelloRegolazione = TipoPomello.UpDown Then
                VSettings.IgnoreHeadDepthMessage = False
            End If


            ' With an on-board keyboard the operator starts and stops from the machine, so the
            ' software Start/Stop buttons are hidden.
            If Machine.TastieraABordo Then
                cmdStart.Visibility = Visibility.Hidden
                cmdStop.Visibility = Visibility.Hidden
                cmdStopFP.Visibility = Visibility.Hidden
            Else
                cmdStart.Visibility = Visibility.Visible
                cmdStop.Visibility = Visibility.Visible
                cmdStopFP.Visibility = Visibility.Visible
            End If

            If Not Machine.VisualizzareTastieraSoftware Then
                lblSpeedControl.Visibility = Visibility.Hidden
                sldSpeedControl.Visibility = Visibility.Hidden
            Else
                lblSpeedControl.Visibility = Visibility.Visible
                sldSpeedControl.Visibility = Visibility.Visible
            End If

            imgRoxy.Visibility = Visibility.Hidden

            TabControlMessaggi.SelectedIndex = 1
            ' Lav already copied the old box value into _MoltiplicatoreTempi when it was created,
            ' so this reset only affects the next start.
            updMoltTempi.Text = 1
            lblPressione.Content = ""

            cmdStart.IsEnabled = True
            cmdStop.IsEnabled = False
            cmdStopFP.IsEnabled = False

            cmdEnd.IsEnabled = True
            cmdUnlock.IsEnabled = True
            cmdCambioTesta.IsEnabled = True
            cmdChangeBlade.IsEnabled = True

            cmdToLeft.IsEnabled = True
            cmdToRight.IsEnabled = True
            cmdTo0Y.IsEnabled = True
            cmdUpY.IsEnabled = True

            lstvMess.Visibility = Visibility.Hidden

            DoEvents(Me.Dispatcher)
            ' A speed setting of 0 takes the machine limit, and a setting above the limit is
            ' clamped down to it. With a linear limit of 3000, a setting of 0 becomes 3000, 5000
            ' becomes 3000, and 2000 stays 2000.
            If VSettings.CuttingSpeedStraightLines = 0 AndAlso Machine IsNot Nothing Then
                VSettings.CuttingSpeedStraightLines = Machine.LimiteVelocitàG1_Lineare
            End If

            If VSettings.CuttingSpeedRadialCuts = 0 AndAlso Machine IsNot Nothing Then
                VSettings.CuttingSpeedRadialCuts = Machine.LimiteVelocitàG1_Misto
            End If

            If VSettings.CuttingSpeedDiagonalLines = 0 AndAlso Machine IsNot Nothing Then
                VSettings.CuttingSpeedDiagonalLines = Machine.LimiteVelocitàG1_Obliqui
            End If

            If Not Machine Is Nothing AndAlso VSettings.CuttingSpeedStraightLines > Machine.LimiteVelocitàG1_Lineare Then
                VSettings.CuttingSpeedStraightLines = Machine.LimiteVelocitàG1_Lineare
            End If

            If Not Machine Is Nothing AndAlso VSettings.CuttingSpeedRadialCuts > Machine.LimiteVelocitàG1_Misto Then
                VSettings.CuttingSpeedRadialCuts = Machine.LimiteVelocitàG1_Misto
            End If

            If Not Machine Is Nothing AndAlso VSettings.CuttingSpeedDiagonalLines > Machine.LimiteVelocitàG1_Obliqui Then
                VSettings.CuttingSpeedDiagonalLines = Machine.LimiteVelocitàG1_Obliqui
            End If

            If Not Machine Is Nothing AndAlso Not VSettings.MessaggiRidotti Then
                ' -100 is the reset value this form uses for every remembered blade and head
                ' position. With reduced messages the positions from the previous job are kept.
                Machine.lastBladePosition1 = -100
                Machine.lastBladePosition2 = -100

                Machine.lastHeadPosition1 = -100
                Machine.lastHeadPosition2 = -100

            End If
            cmdStart.Focus()
            DoEvents(Me.Dispatcher)

        Catch myCNCEx As CNCException
            TabControlMessaggi.SelectedIndex = 2
            lblErr1.Content = myCNCEx.Description
            lblErr2.Content = myCNCEx.Message
            lblErr2.Visibility = Visibility.Visible
            Me.IsEnabled = True
            StatoMacchina(MachineStatus.Emergenza)

            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & myCNCEx.Description.ToString & " | " & myCNCEx.Message.ToString & vbCrLf)
            Exit Sub
        Catch ex As Exception
            TabControlMessaggi.SelectedIndex = 2
            lblErr1.Content = ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2)
            lblErr1.FontSize = 12

            lblErr2.Visibility = Visibility.Hidden
            Me.IsEnabled = True
            Exit Sub
        End Try

        ' From here control passes to Lav. Later UI changes arrive through the Lav.* event
        ' handlers, and the job ends through CallEndSub.
        PausaFinePezzo = False

        VirtualDXPresente = False

        DoEvents(Me.Dispatcher)
        Lav.Cut()
        Stopped = False
        DoEvents(Me.Dispatcher)
    End Sub

    Sub cmdEndSub(Automatico As Boolean)
        Try
            ' The fixed tool accessory installed by the start through SetFixedToolAccessory is
            ' removed first, so it is undone even when the pause check below leaves early.
            RemoveFixedToolAccessory()

            Machine.Pause = False
            PausaFinePezzo = False

            ' Pause is cleared and then re-evaluated from the barriers. If a barrier pause is
            ' active, the end is abandoned with LavorazioneON still True, so the window stays open
            ' and the job can be ended later.
            VerificaPausaDaBarriere()

            If Machine.Pause Then
                Exit Sub
            End If

            LavorazioneON = False

            If Not VSettings.MessaggiRidotti Then
                Machine.lastTool = ""
                Machine.lastBladePosition1 = -100
                Machine.lastBladePosition2 = -100
                Machine.lastHeadPosition1 = -100
                Machine.lastHeadPosition2 = -100
            End If

            ' Speed and acceleration memory are always reset. Tool and positions are only reset
            ' here without reduced messages, which matches the choice made at start.
            Machine.lastSpeed = -100
            Machine.lastAcc = ""

            ' On SCAT, ending during the cutting phase counts as an unexpected stop when the
            ' auto-cycle flag file exists. A mail is sent and the cycle is ended before Chr(2) is
            ' sent.
            If Machine.PLCBy = PLCBYCODE.SCAT And FaseDiTaglio Then
                OutCommand("M49", False)

                If File.Exists(PathSettings & "\CicloAuto.FLG") Then
                    MailAlReperibile("Automatic cycle - unexpected stop")
                    frmI.TerminaCicloAuto("N")
                End If

                OutCommand(Chr(2), False)
                FunzioniESub.Delay(0.5)
            End If

            'Messaggio di STOP in lavorazione
            OutCommand(Chr(16), False)

            'Fine lavorazione
            OutCommand("&2", False)

            ' Chr(3) is the same code cmdStart_Click sends to resume from a pause, and Chr(2) is
            ' the one cmdStop_Click sends to pause.
            OutCommand(Chr(3), False)
            FunzioniESub.Delay(0.4)
            OutCommand("M37", False) 'Feed Override OFF


            PausaBarriereOFF()

            If Machine.PLCBy = PLCBYCODE.SCAT And Not Automatico Then OutCommand("@202#0", False)


            OutCommand("M18", False) 'Abbassa sicurezza assi
            ' Only the active station is unclamped. Any value other than Left, including NESSUNA,
            ' unclamps the right station.
            If StazioneAttiva = Stazioni.Left Then
                Bloccaggio(Bloccaggi.Off, Stazioni.Left, False)
            Else
                Bloccaggio(Bloccaggi.Off, Stazioni.Right, False)
            End If


            If Machine.Stations = 2 Then ' Stazione DX
                OutCommand("T15", False)
                AttendiFineIstruzioni()
                OutCommand("&2", False)
            End If

            AutoStart = 0 'Per uscire dal ciclo di controlli al PloadDX
            AutoStartPezzi = 0 'Per uscire dal ciclo di controlli al PloadDX
            AutoStartDone = 0
            Fucode = ""
            Fpos1 = -100
            Fpos2 = -100

            If Machine.PomelloneMotorizzato Then

                OutCommand("G0 V0", False)
                OutCommand("G0 U0", False)
                AttendiFineIstruzioni()
            End If

            If Not Automatico Then
                AlzaLama(0, 1)
                AlzaTesta()
            End If

            If Machine.HeadsNumber = 2 And Machine.RoxyZIndipendenteTesta2 Then

                OutCommand("M39", False) 'Ho cambiato la quota z della testa
                AlzaTesta()
                OutCommand("M38", False) 'Ripristino la quota z della testa

            End If

            If Machine.ExtraNoTanToolcodes.Count <> 0 And Not Automatico Then
                For i As Integer = 0 To Machine.ExtraNoTanToolcodes.Count - 1
                    AlzaLamaExtraTool(i)
                    AlzaTestaExtraTool(i)
                Next
            End If

            If Not PreviousTool Is Nothing AndAlso PreviousTool.ComandoSpegnimento <> "" Then
                OutCommand(PreviousTool.ComandoSpegnimento, False)
            End If

            ' Parking is skipped while the auto-cycle flag file exists.
            If Not File.Exists(PathSettings & "\CicloAuto.FLG") Then
                Accelerazione(Accelerazioni.AutomaticoTavola, TipoTratto.G0, "")
                SetVelocità(Velocità.Fast, TipoTratto.G0, 0)
                GoToParkPosition()
            End If

            If Machine.HeadsNumber = 2 Then
                AbbassaGruppoTeste()
            End If


            If Machine.Stations = 2 Then ' Stazione DX
                OutCommand("T12", False)
                OutCommand("T13", False)
                ' The True argument is passed to OutCommand only for this Chr(125) command.
                If Machine.PLCBy = PLCBYCODE.SCAT Then OutCommand(Chr(125), True)
                If Machine.PLCBy = PLCBYCODE.SCAT Then
                    ' The valve group is moved toward the station that was active in this job.
                    If StazioneAttiva = Stazioni.Left Then
                        OutCommand("T19", False) ' muovo gruppo valvole
                    Else
                        OutCommand("T20", False) ' muovo gruppo valvole
                    End If
                End If
            End If

            ' Stopped is raised only when the end interrupts an actual cutting phase. The start
            ' clears it again after Lav.Cut returns.
            If FaseDiTaglio Then
                Stopped = True

            End If
            FaseDiTaglio = False

            'Passo al tab DEI MESSAGGI
            TabControlMessaggi.SelectedIndex = 0

            cmdStartCut.Focus()
            Keyboard.Focus(cmdStartCut)

            StatoMacchina(MachineStatus.Libero)

            ' LavorazioneON is already False at this point, so frmCutPanel_Closing lets this close
            ' go through.
            If Automatico And CicloAutoOn Then
                Me.Close()
            End If
        Catch ex As Exception
            MsgBox(ex.Message + " - " + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Only the unlock state, the left cut-only filter, the ISO name and the time multiplier come
    ''' from the form. Every right-station and edge-trimming option is fixed here.
    ''' _MoltiplicatoreTempi receives the box text, and a non-numeric value fails the conversion
    ''' inside the start's settings Try.
    ''' </summary>
    Private Function NewLavorazioneClass() As Lavorazione
        Dim l = New Lavorazione With {.OutModeSelectedIndex = 0, _
                                          .OutMode1SelectedIndex = 0, _
                                          .DistX = 0, _
                                          .DistX1 = 0, _
                                          .DistY = 0, _
                                          .DistY1 = 0, _
                                          .UnlockIsEnabled = cmdUnlock.IsEnabled, _
                                          .CutOnlyL = cboCutOnlyLBis.Text, _
                                          .CutOnlyR = "All", _
                                          .beldenoFile = inFile, _
                                          ._BottomUp = False, _
                                          ._TagliaEsternaSX = False, _
                                          ._TagliaEsternaDX = False, _
                                          ._Clamped = False, _
                                          ._TestaPerEsterna = "T90TANGREY", _
                                          ._TestaPerEsternaSX = "T90TANGREY", _
                                          ._TestaPerEsternaDX = "T90TANGREY", _
                                          ._Stacked = True, _
                                          ._MoltiplicatoreTempi = updMoltTempi.Text, _
                                          ._RoxyOgni = 0, _
                                          ._RifiloSX = False, _
                                          ._RifiloDX = False, _
                                          ._cutOnlyIDSX = cboCutOnlyLBis.SelectedIndex, _
                                          ._cutOnlyIDDX = 15, _
                                          ._UgualeSX = True, _
                                          ._UgualeDX = True, _
                                          ._DiversoSX = False, _
                                          ._DiversoDX = False}


        Return l
    End Function

    ''' <summary>
    ''' Shows the head list of the configuration passed by Lav in the message list view.
    ''' </summary>
    Private Sub lstMessSource(ByVal l As Lavorazione, ByVal hconf As HeadsConfig) Handles Lav.SetlstMessSource
        lstvMess.ItemsSource = hconf.HeadsConfiguration
    End Sub

    ''' <summary>
    ''' Lav's end-of-piece pause reuses the Stop button logic, including its rule of doing nothing
    ''' while Start is enabled.
    ''' </summary>
    Private Sub PausaFP(ByVal l As Lavorazione) Handles Lav.PausaFinePezzoEvent
        cmdStop_Click(cmdStop, Nothing)
    End Sub

    Private Sub VisualizzaMessaggioAspiratore(ByVal l As Lavorazione) Handles Lav.MessaggioAspiratore
        TabControlMessaggi.SelectedItem = TabItemAspiratore
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Attached only through AddHandler, unlike the instance-based handlers. Besides showing the
    ''' error it ends any running automatic cycle, but it does not set the emergency state.
    ''' </summary>
    Private Sub GestisciEccezioneCNC(ByVal myex As CNCException)
        TabControlMessaggi.SelectedIndex = 2

        lblErr1.Content = myex.Description
        lblErr2.Content = myex.Message
        lblErr2.Visibility = Visibility.Visible
        Me.IsEnabled = True

        If CicloAutoOn Then frmI.TerminaCicloAuto("N")

    End Sub

    Private Sub GestisciEccezione(ByVal l As Lavorazione, ByVal myex As Exception) Handles Lav.EccezioneGenerica
        TabControlMessaggi.SelectedIndex = 2

        ' The same stack-trace trimming as the start's error display: the text is taken from one
        ' character past the last backslash.
        lblErr1.Content = myex.Message & " " & Mid(myex.StackTrace, myex.StackTrace.LastIndexOf("\") + 2)
        lblErr1.FontSize = 12

        lblErr2.Visibility = Visibility.Hidden
        Me.IsEnabled = True

        If CicloAutoOn Then frmI.TerminaCicloAuto("N")

    End Sub

    ''' <summary>
    ''' Start and End stay disabled from InizioLavorazione1 until InizioLavorazione3 enables them
    ''' again.
    ''' </summary>
    Private Sub IniLav1(ByVal l As Lavorazione) Handles Lav.InizioLavorazione1
        grdAlertProf.Visibility = Visibility.Collapsed
        lblMessVarie.Visibility = Visibility.Visible
        cmdStart.IsEnabled = False
        cmdEnd.IsEnabled = False
    End Sub

    Private Sub IniLav2(ByVal l As Lavorazione) Handles Lav.InizioLavorazione2
        lblMessVarie.Content = SharedLingua.MLingua(16, "wait...")
    End Sub

    Private Sub setLayerlbl(ByVal l As Lavorazione, ByVal sxval As Integer, ByVal dxval As Integer) Handles Lav.SetLayerLable
        ' A negative value leaves that station's label unchanged, so Lav can update one side only.
        If sxval >= 0 Then lblLaySx.Content = sxval
        If dxval >= 0 Then lblLayDx.Content = dxval
    End Sub

    Private Sub setLayerLblVis(ByVal l As Lavorazione, ByVal value As Visibility) Handles Lav.SetLayerLableVisibility
        lblLayDx.Visibility = value
        lblLaySx.Visibility = value
    End Sub

    Private Sub SetsldSpeed(ByVal l As Lavorazione, ByVal value As Integer) Handles Lav.SetsldSpeedValue
        sldSpeedControl.Value = value
    End Sub

    Private Sub IniLav3(ByVal l As Lavorazione) Handles Lav.InizioLavorazione3
        cmdStart.IsEnabled = True
        cmdEnd.IsEnabled = True
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Jog and tool-change buttons stay locked from the moment Start is pressed until
    ''' FineLavorazione1 releases them.
    ''' </summary>
    Private Sub StartP(ByVal l As Lavorazione) Handles Lav.PremutoStart
        cmdCambioTesta.IsEnabled = False
        cmdChangeBlade.IsEnabled = False

        cmdToLeft.IsEnabled = False
        cmdToRight.IsEnabled = False
        cmdTo0Y.IsEnabled = False
        cmdUpY.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Stop and end-of-piece Stop are always enabled or disabled together. Focus moves to Stop so
    ''' that a key press acts on it.
    ''' </summary>
    Private Sub StopEnab(ByVal l As Lavorazione, ByVal v As Boolean) Handles Lav.EnableStop
        If v Then
            cmdStop.IsEnabled = True
            cmdStopFP.IsEnabled = True
            cmdStop.Focus()
            Keyboard.Focus(cmdStop)
        Else
            cmdStop.IsEnabled = False
            cmdStopFP.IsEnabled = False
        End If

        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub Start(ByVal l As Lavorazione, ByVal v As Boolean) Handles Lav.EnableStart
        If v Then
            cmdStart.IsEnabled = True
            cmdStart.Focus()
            Keyboard.Focus(cmdStart)
        Else
            cmdStart.IsEnabled = False
        End If
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub MainFormEnable(ByVal l As Lavorazione, ByVal v As Boolean) Handles Lav.EnableMainForm
        Me.IsEnabled = v
    End Sub

    Private Sub FineLav1(ByVal l As Lavorazione) Handles Lav.FineLavorazione1
        cmdCambioTesta.IsEnabled = True
        cmdChangeBlade.IsEnabled = True
        cmdToLeft.IsEnabled = True
        cmdToRight.IsEnabled = True
        cmdTo0Y.IsEnabled = True
        cmdUpY.IsEnabled = True
    End Sub

    Private Sub ShowMessVarie(ByVal l As Lavorazione, ByVal m As String) Handles Lav.MessVarie
        lblMessVarie.Content = m
    End Sub

    ''' <summary>
    ''' The instance is dropped right after the end sequence, which detaches every Handles Lav.*
    ''' handler until the next start.
    ''' </summary>
    Private Sub EndSub(ByVal l As Lavorazione, ByVal v As Boolean) Handles Lav.CallEndSub
        cmdEndSub(v)
        Me.Lav = Nothing
    End Sub


    Private Sub setMeState(ByVal l As Lavorazione, ByVal value As Integer) Handles Lav.MainWindowsState
        ' The Integer is assigned directly as a WindowState value.
        Me.WindowState = value
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub setRoxyInCorso(ByVal l As Lavorazione, ByVal value As Integer) Handles Lav.RoxyInCorso
        RoxyInCorso = value
    End Sub
    Private Sub showMessageLav(ByVal l As Lavorazione, ByVal m As MessaggioLavorazione) Handles Lav.VisualizzaMessaggioLavorazione
        Dim mess As New WMessaggioLavorazione(m)
        mess.Show(Me)
    End Sub

    ''' <summary>
    ''' objNames is a comma-separated list of element names. Unknown names are skipped. Spaces are
    ''' not trimmed, so "a, b" looks up " b" and finds nothing. The property is set late-bound, so a
    ''' name that resolves to an element without IsEnabled throws.
    ''' </summary>
    Private Sub EnableObj(ByVal l As Lavorazione, ByVal objNames As String, ByVal v As Boolean) Handles Lav.EnableObj
        Dim objarr() = objNames.Split(",")
        For i = 0 To objarr.Count - 1
            Dim myobj = Me.FindName(objarr(i))
            If Not myobj Is Nothing Then

                myobj.IsEnabled = v
                DoEvents(Me.Dispatcher)

            End If
        Next
    End Sub

    Private Sub TabItemSelection(ByVal l As Lavorazione, ByVal tc As String, ByVal ti As String)
        Dim myTabControl As TabControl = Me.FindName(tc)
        Dim myTabItem As TabItem = Me.FindName(ti)

        myTabControl.SelectedItem = myTabItem
    End Sub

    ''' <summary>
    ''' Same comma-separated, untrimmed name lookup as EnableObj, setting Visibility instead.
    ''' </summary>
    Private Sub ObjVisibility(ByVal l As Lavorazione, ByVal objNames As String, ByVal v As Visibility) Handles Lav.SetObjVisibility
        Dim objarr() = objNames.Split(",")
        For i = 0 To objarr.Count - 1
            Dim myobj = Me.FindName(objarr(i))
            If Not myobj Is Nothing Then

                myobj.Visibility = v
                DoEvents(Me.Dispatcher)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Lists the clamps Lav wants lowered, grouped by side. Only machines whose TipoBloccaggi is
    ''' "BOTTONI" (case-insensitive) get labels; for other types the labels stay hidden and
    ''' BloccaggiDaAbbassare stays False.
    ''' </summary>
    Private Sub ColoraBloccaggi(ByVal l As Lavorazione, ByVal DaAbbassare As List(Of Integer), ByVal stazione As Stazioni) Handles Lav.GraficaBloccaggi
        lblClampB.Visibility = Visibility.Hidden
        lblClampL.Visibility = Visibility.Hidden
        lblClampR.Visibility = Visibility.Hidden
        Dim myLeft As String = "Vertical L: "
        Dim myBottom As String = "Horizontal: "
        Dim myRight As String = "Vertical R: "

        BloccaggiDaAbbassare = False

        If Machine.TipoBloccaggi.ToUpper = "BOTTONI" Then

            Dim myLeftNum As Integer
            Dim myBottonNum As Integer
            Dim myRightNum As Integer

            For i = 0 To DaAbbassare.Count - 1
                ' Each clamp is sorted by its X position. X below 0 goes to the left. X above 0
                ' and more than 50 from the machine width goes to the bottom; less than 50 from
                ' the width goes to the right. With a width of 3000, X = -10 is left, 1500 is
                ' bottom and 2980 is right. A clamp at exactly 0 or exactly 50 from the width
                ' matches none and is not shown.
                If Machine.PosizioneBloccaggi(DaAbbassare(i)).X < 0 Then
                    myLeftNum = 1
                    ' The "00  " format pads the clamp number to two digits and adds two spaces,
                    ' so clamp 7 is listed as "07  ".
                    myLeft = myLeft & Format(Machine.NumerazioneBloccaggi(DaAbbassare(i)), "00  ")
                ElseIf Math.Abs(Machine.Dimensione.Width - Machine.PosizioneBloccaggi(DaAbbassare(i)).X) > 50 And Machine.PosizioneBloccaggi(DaAbbassare(i)).X > 0 Then
                    myBottom = myBottom & Format(Machine.NumerazioneBloccaggi(DaAbbassare(i)), "00  ")
                    myBottonNum = 1
                ElseIf Math.Abs(Machine.Dimensione.Width - Machine.PosizioneBloccaggi(DaAbbassare(i)).X) < 50 And Machine.PosizioneBloccaggi(DaAbbassare(i)).X > 0 Then
                    myRight = myRight & Format(Machine.NumerazioneBloccaggi(DaAbbassare(i)), "00  ")
                    myRightNum = 1
                End If

            Next

            ' Each side flag is 0 or 1, so the sum is the number of non-empty sides. With three
            ' sides the margins set in the XAML are kept. With two, the labels are stacked at 37
            ' and 63. With one, every label is centred at 50.
            Select Case myLeftNum + myBottonNum + myRightNum
                Case 3
                Case 2
                    lblClampL.Margin = New Thickness(26, 37, 26, 0)
                    If myLeftNum = 1 Then
                        lblClampB.Margin = New Thickness(26, 63, 26, 0)
                    Else
                        lblClampB.Margin = New Thickness(26, 37, 26, 0)
                    End If
                    lblClampR.Margin = New Thickness(26, 63, 26, 0)
                Case 1
                    lblClampL.Margin = New Thickness(26, 50, 26, 0)
                    lblClampB.Margin = New Thickness(26, 50, 26, 0)
                    lblClampR.Margin = New Thickness(26, 50, 26, 0)
            End Select

            If myBottonNum = 1 Then
                lblClampB.Content = myBottom
                lblClampB.Visibility = Visibility.Visible
            End If

            If myLeftNum = 1 Then
                lblClampL.Content = myLeft
                lblClampL.Visibility = Visibility.Visible
            End If

            If myRightNum = 1 Then
                lblClampR.Content = myRight
                lblClampR.Visibility = Visibility.Visible
            End If


            ' Stays True until the operator confirms with cmdOkAbb.
            If DaAbbassare.Count > 0 Then
                BloccaggiDaAbbassare = True
            End If
        End If
    End Sub

    Private Sub RefreshProgBar(ByVal l As Lavorazione) Handles Lav.RefreshProgBar
        ' Each tick adds two dots. Starting from the "." set at start, the label grows 1, 3, ...
        ' 81 characters, because 81 is the first length reaching 80. The next tick resets it to
        ' "..".
        If lblBar.Content.ToString.Length >= 80 Then
            lblBar.Content = ".."
        Else
            lblBar.Content = lblBar.Content & ".."
        End If
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Mirrors the Start button state into Lav, so Lav can read it without touching the UI. The
    ''' Nothing check covers changes made between jobs.
    ''' </summary>
    Private Sub cmdStart_IsEnabledChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles cmdStart.IsEnabledChanged
        If Not Lav Is Nothing Then
            Lav._cmdStartEnabled = cmdStart.IsEnabled
        End If
    End Sub

    Private Sub MessBloccaggi(ByVal l As Lavorazione) Handles Lav.MessaggioBloccaggi
        ' DoEvents on both sides of the tab switch lets the screen repaint before and after the
        ' change.
        DoEvents(Me.Dispatcher)
        TabControlMessaggi.SelectedIndex = 4
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub VisualizzaPressione(ByVal l As Lavorazione, ByVal v As String) Handles Lav.Pressione
        lblPressione.Content = v
    End Sub

    Private Sub MessAttesaVuoto(ByVal l As Lavorazione) Handles Lav.MessaggioAttesaVuoto
        DoEvents(Me.Dispatcher)
        TabControlMessaggi.SelectedItem = TabItemAttesaVuoto
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub MessVuoto(ByVal l As Lavorazione) Handles Lav.MessaggioVuoto
        DoEvents(Me.Dispatcher)
        TabControlMessaggi.SelectedItem = TabItemVuoto
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub DoEv()
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Runs on the BackgroundWorker thread started by cmdStartCut_Click. Any error is swallowed, so
    ''' the worker always completes.
    ''' </summary>
    Private Sub BackupStat()
        Try
            VStudioClassFW4.SincroBackup.CreateBackupStatistiche(VStudioClass.EnumClass.BackupMode.AzzeraImporta, Machine.Matricola, PathSettings)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes today as day/month/year without padding, which is the format the start parses.
    ''' Because BackupStat swallows its own errors, this also runs after a failed backup.
    ''' </summary>
    Private Sub BackupStatFinished()
        Try
            File.WriteAllText(My.Application.Info.DirectoryPath & "\_statbkpdate.dat", Now.Day.ToString & "/" & Now.Month.ToString & "/" & Now.Year.ToString)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fills the per-layer lists that Lav reads, with index 0 as layer 1. Only one layer exists, so
    ''' the loop runs once. The left values come from the form; the right station gets fixed values.
    ''' </summary>
    Private Sub LayerSettingsToList()

        _LayerDaLavorareSX.Clear()
        _LayerDaLavorareDX.Clear()
        _LayerFaceDownSX.Clear()
        _LayerFaceDownDX.Clear()
        _MatCodeSX.Clear()
        _MatCodeDX.Clear()

        For l = 1 To 1

            _LayerDaLavorareSX.Add(True)
            _LayerDaLavorareDX.Add(True)
            _LayerFaceDownDX.Add(False)
            ' Copies the nullable IsChecked state, which VerificaCongruenzaLayer may have forced
            ' and locked.
            _LayerFaceDownSX.Add(cbxReverse1.IsChecked)
            _MatCodeSX.Add(txtL1Bis.Text)
            _MatCodeDX.Add("G125")

        Next

    End Sub

    ''' <summary>
    ''' Hides the Resume button. On SCAT the PLC also gets a resume reset, and a failure sending it
    ''' does not stop the start.
    ''' </summary>
    Private Sub ResetResume()

        cmdResume.Visibility = Visibility.Hidden

        If Machine.PLCBy = PLCBYCODE.SCAT Then
            Try
                OutCommand("RESETRESUME", False)
            Catch ex As Exception
            End Try

        End If
    End Sub

    Private Sub cmdStart_Click(sender As Object, e As RoutedEventArgs) Handles cmdStart.Click
        ' With nothing queued on either station, Start does nothing.
        If ListaPassLeft.Count = 0 And ListaPassRight.Count = 0 Then
            Exit Sub
        End If
        ' A paused job is resumed with Chr(3) followed by a short delay. Otherwise StartSoftware
        ' is raised for a fresh start.
        If Machine.Pause Then
            OutCommand(Chr(3), False)
            FunzioniESub.Delay(0.4)
            Machine.Pause = False
        Else
            StartSoftware = True
        End If
        PausaFinePezzo = False
        cmdStart.IsEnabled = False
        cmdStop.IsEnabled = True
        cmdStopFP.IsEnabled = True
        cmdStop.Focus()
        StatoMacchina(MachineStatus.InLavorazione)
    End Sub

    Sub cmdStop_Click(sender As Object, e As RoutedEventArgs) Handles cmdStop.Click
        ' Pausing is only possible while Start is disabled, that is while the job runs. Chr(2)
        ' pauses the machine, and Machine.Pause makes the next Start resume instead of restarting.
        If cmdStart.IsEnabled Then Exit Sub
        OutCommand(Chr(2), False)
        Machine.Pause = True
        cmdStart.IsEnabled = True
        cmdStart.Focus()
        cmdStop.IsEnabled = False
        cmdStopFP.IsEnabled = False
        StatoMacchina(MachineStatus.InPausa)
    End Sub

    ''' <summary>
    ''' Ends the job manually, then forgets tool and positions even with reduced messages, which
    ''' cmdEndSub alone skips. These resets also run when cmdEndSub exits early because of a barrier
    ''' pause.
    ''' </summary>
    Sub cmdEnd_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdEnd.PreviewMouseLeftButtonUp
        cmdEndSub(False)
        Machine.lastTool = ""
        Machine.lastBladePosition1 = -100
        Machine.lastBladePosition2 = -100
        Machine.lastHeadPosition1 = -100
        Machine.lastHeadPosition2 = -100
    End Sub

    ''' <summary>
    ''' The jog buttons each send a single rapid move to one edge of the table and wait for it to
    ''' finish. This one moves Y to 0; the others move Y to the table height, X to 0 and X to the
    ''' table width. A CNC error sets the emergency state and is logged.
    ''' </summary>
    Private Sub cmdTo0Y_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdTo0Y.PreviewMouseLeftButtonUp, cmdTo0Y2.PreviewMouseLeftButtonUp
        AzzeramentoAssi()
        Try
            SetVelocità(Velocità.Fast, TipoTratto.G0, 0)
            OutCommand("G0 Y0", False)
            AttendiFineIstruzioni()
        Catch myCNCEx As CNCException
            TabControlMessaggi.SelectedIndex = 2
            lblErr1.Content = myCNCEx.Description
            lblErr2.Content = myCNCEx.Message
            lblErr2.Visibility = Visibility.Visible
            Me.IsEnabled = True
            StatoMacchina(MachineStatus.Emergenza)

            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & myCNCEx.Description.ToString & " | " & myCNCEx.Message.ToString & vbCrLf)
            Exit Sub
        End Try
    End Sub
    Private Sub cmdUpY_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdUpY.PreviewMouseLeftButtonUp, cmdUpY2.PreviewMouseLeftButtonUp
        AzzeramentoAssi()
        Try
            SetVelocità(Velocità.Fast, TipoTratto.G0, 0)
            OutCommand("G0 Y" & Machine.Dimensione.Height, False)
            AttendiFineIstruzioni()
        Catch myCNCEx As CNCException
            TabControlMessaggi.SelectedIndex = 2
            lblErr1.Content = myCNCEx.Description
            lblErr2.Content = myCNCEx.Message
            lblErr2.Visibility = Visibility.Visible
            Me.IsEnabled = True
            StatoMacchina(MachineStatus.Emergenza)

            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & myCNCEx.Description.ToString & " | " & myCNCEx.Message.ToString & vbCrLf)
            Exit Sub
        End Try
    End Sub
    Private Sub cmdToLeft_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdToLeft.PreviewMouseLeftButtonUp, cmdToLeft2.PreviewMouseLeftButtonUp
        AzzeramentoAssi()
        Try
            SetVelocità(Velocità.Fast, TipoTratto.G0, 0)
            OutCommand("G0 X0", False)
            AttendiFineIstruzioni()
        Catch myCNCEx As CNCException
            TabControlMessaggi.SelectedIndex = 2
            lblErr1.Content = myCNCEx.Description
            lblErr2.Content = myCNCEx.Message
            lblErr2.Visibility = Visibility.Visible
            Me.IsEnabled = True
            StatoMacchina(MachineStatus.Emergenza)

            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & myCNCEx.Description.ToString & " | " & myCNCEx.Message.ToString & vbCrLf)
        End Try

    End Sub
    Private Sub cmdToRight_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdToRight.PreviewMouseLeftButtonUp, cmdToRight2.PreviewMouseLeftButtonUp
        AzzeramentoAssi()
        Try
            SetVelocità(Velocità.Fast, TipoTratto.G0, 0)
            OutCommand("G0 X" & Machine.Dimensione.Width, False)
            AttendiFineIstruzioni()
        Catch myCNCEx As CNCException
            TabControlMessaggi.SelectedIndex = 2
            lblErr1.Content = myCNCEx.Description
            lblErr2.Content = myCNCEx.Message
            lblErr2.Visibility = Visibility.Visible
            Me.IsEnabled = True
            StatoMacchina(MachineStatus.Emergenza)

            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & myCNCEx.Description.ToString & " | " & myCNCEx.Message.ToString & vbCrLf)
            Exit Sub
        End Try
    End Sub


    Private Sub cmdChangeBlade_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdChangeBlade.PreviewMouseLeftButtonUp, cmdChangeBlade2.PreviewMouseLeftButtonUp
        AzzeramentoAssi()
        Try
            ' Acts only on machines where a blade change is handled as a head change, by running
            ' the head-change routine.
            If Machine.BladeChangeASHeadChange Then cmdCambioTesta_PreviewMouseLeftButtonUp(Me, Nothing)
        Catch myCNCEx As CNCException
            TabControlMessaggi.SelectedIndex = 2
            lblErr1.Content = myCNCEx.Description
            lblErr2.Content = myCNCEx.Message
            lblErr2.Visibility = Visibility.Visible
            Me.IsEnabled = True
            StatoMacchina(MachineStatus.Emergenza)

            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & myCNCEx.Description.ToString & " | " & myCNCEx.Message.ToString & vbCrLf)
            Exit Sub
        End Try

    End Sub
    Private Sub cmdCambioTesta_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdCambioTesta.PreviewMouseLeftButtonUp, cmdCambioTesta2.PreviewMouseLeftButtonUp
        AzzeramentoAssi()
        Try
            PosizionaPerCambioTesta()
            If Machine.HeadsNumber = 2 And Not Machine.RoxyZIndipendenteTesta2 Then

            End If

        Catch myCNCEx As CNCException
            TabControlMessaggi.SelectedIndex = 2
            lblErr1.Content = myCNCEx.Description
            lblErr2.Content = myCNCEx.Message
            lblErr2.Visibility = Visibility.Visible
            Me.IsEnabled = True
            StatoMacchina(MachineStatus.Emergenza)

            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & myCNCEx.Description.ToString & " | " & myCNCEx.Message.ToString & vbCrLf)
            Exit Sub
        End Try


    End Sub
    Private Sub cmdUnlock_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdUnlock.PreviewMouseLeftButtonUp, cmdUnlock2.PreviewMouseLeftButtonUp
        ' Toggles the clamps from the current state of the "clamps down" output. On two-station
        ' machines the DX output decides, and both stations get the same command.
        If Machine.Stations = 1 Then
            If Uscita(Machine.BLOC_BASSI) Then
                Bloccaggio(Bloccaggi.Off, Stazioni.Left, True)
            Else
                Bloccaggio(Bloccaggi.On, Stazioni.Left, True)
            End If
        Else
            If Uscita(Machine.BLOC_BASSI_DX) Then
                Bloccaggio(Bloccaggi.Off, Stazioni.Left, True)
                Bloccaggio(Bloccaggi.Off, Stazioni.Right, True)
            Else
                Bloccaggio(Bloccaggi.On, Stazioni.Left, True)
                Bloccaggio(Bloccaggi.On, Stazioni.Right, True)
            End If
        End If
    End Sub

    Private Sub cmdOkAbb_Click(sender As Object, e As RoutedEventArgs) Handles cmdOkAbb.Click
        ' Acknowledges the clamp list shown by ColoraBloccaggi.
        BloccaggiDaAbbassare = False
    End Sub

    Private Sub Button3_Click(sender As Object, e As RoutedEventArgs) Handles Button3.Click
        frmI.cmdRoxy.IsEnabled = True
        TabControlMessaggi.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Clears an error without moving the machine. It sends Chr(16) and Chr(12) through the
    ''' no-emergency channel; a reply containing "_" is raised as a CNCException and stops the
    ''' reset.
    ''' </summary>
    Private Sub cmdReset_Click(sender As Object, e As RoutedEventArgs) Handles cmdReset.Click 'Reset tasto 'Chiudi'
        RemoveFixedToolAccessory()
        frmI.IsEnabled = True
        RoxyInCorso = False
        Try
            PlcRetVal = CallTxCncNoEme(Chr(16), PlcResponse)
            PlcRetVal = CallTxCncNoEme(Chr(12), PlcResponse) 'Cancella una eventuale EMERGENZA
            If InStr(PlcResponse.ToString, "_") <> 0 Then Throw New CNCException(1, PlcResponse.ToString, "")
        Catch myCNCEx As CNCException
            lblErr1.Content = myCNCEx.Description
            lblErr2.Content = myCNCEx.Message
            lblErr2.Visibility = Visibility.Visible
            Exit Sub
        End Try
        Try
            FunzioniGeneriche.Delay(1)
            ' An empty command after a one-second delay checks that the CNC answers again. A CNC
            ' error here also stops the reset before any state is cleared.
            OutCommand("", False)
        Catch myCNCEx As CNCException
            lblErr1.Content = myCNCEx.Description
            lblErr2.Content = myCNCEx.Message
            lblErr2.Visibility = Visibility.Visible
            Exit Sub
        End Try

        If Machine.Stations = 2 Then
            OutCommand("T15", False)
        End If

        ' Clears the same job flags and remembered machine values as cmdEndSub, but without
        ' clamping, raising, parking or the barrier check.
        LavorazioneON = False 'Cicli in uscita senza le autoload[right]
        FaseDiTaglio = False
        PausaBarriereOFF()
        OutCommand(Chr(3), False)
        Machine.Pause = False
        PausaFinePezzo = False
        Machine.lastTool = ""
        Machine.lastBladePosition1 = -100
        Machine.lastBladePosition2 = -100
        Machine.lastHeadPosition1 = -100
        Machine.lastHeadPosition2 = -100
        Machine.lastSpeed = -100
        Machine.lastAcc = ""

        AutoStart = 0
        AutoStartPezzi = 0
        AutoStartDone = 0
        Fucode = ""
        Fpos1 = -100
        Fpos2 = -100

        If Machine.Stations = 2 Then
            OutCommand("T12", False)
            OutCommand("T13", False)
            If Machine.PLCBy = PLCBYCODE.SCAT Then OutCommand(Chr(125), True)

        End If
        If Machine.PLCBy = PLCBYCODE.SCAT Then OutCommand("@202#0", False)

        TabControlMessaggi.SelectedIndex = 0

        lblErr2.Visibility = Visibility.Visible
        StatoMacchina(MachineStatus.Libero)
    End Sub
    Private Sub Image10_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Image10.MouseLeftButtonDown
        ' Shows the error label's content in a message box.
        MsgBox(lblErr1.Content)
    End Sub

    ''' <summary>
    ''' Opens the external material database with the current layer material code as its argument
    ''' and blocks until it exits. When a debugger is attached, a development build path is used
    ''' instead. Accessories are re-checked afterwards because the database may have changed them.
    ''' </summary>
    Private Sub cmdMDB1_Click(sender As Object, e As RoutedEventArgs) Handles cmdMDB1.Click
        Dim sprog As String
        If Debugger.IsAttached = True Then
            sprog = "C:\PROGETTI\DOTNET\WPF\Selnovel Designer Suite\MatDB\bin\Debug\MatDB.exe"
        Else
            sprog = My.Application.Info.DirectoryPath & "\MatDB.exe"
        End If
        Dim pcode As String
        If Not IsNumeric(Right(sender.name, 2)) Then
            pcode = Right(sender.name, 1)
        End If
        Using prc As Process = Process.Start(sprog, txtL1Bis.Text)
            prc.WaitForExit()
        End Using

        SetAccessories()

        SegnalaIncongruenzaAccessories()
    End Sub
    Private Sub Button4_Click(sender As Object, e As RoutedEventArgs) Handles Button4.Click
        ' Accessories are re-checked even when the dialog is closed without a choice.
        Dim myMatsDB As New MaterialSelectionWindow

        myMatsDB.ShowDialog()

        If Not myMatsDB.MatSel Is Nothing Then
            txtL1Bis.Text = myMatsDB.MatSel.MatCode
            AggiornaRecentMats(myMatsDB.MatSel.MatCode, Stazioni.Left, 1)
        End If

        SetAccessories()

        SegnalaIncongruenzaAccessories()
    End Sub
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Shows imgL1 when any aperture on either station uses a virtual tool whose accessory differs
    ''' from the cardboard blade expected for its layer's material. An empty expected code means no
    ''' check. The icon is hidden only at the start, so one mismatch anywhere is enough.
    ''' </summary>
    Private Sub SegnalaIncongruenzaAccessories()

        imgL1.Visibility = Visibility.Hidden


        For Each myPass In ListaPassLeft
            For Each pemin In DirectCast(myPass, Passepartout).PassElements
                For Each apert In pemin.Apertures
                    ' Virtual tool codes are recognised by a "-" in the code. Apertures with other
                    ' tools are not checked.
                    If apert.UtensileCode.Contains("-") Then 'Utensile virtuale
                        Dim myAbbtCode = CodLamaCartone(MatCode(apert.Layer), ToolCodeBase(apert.UtensileCode))
                        If myAbbtCode <> "" And Utility.GetAccessoryCodeByToolCode(apert.UtensileCode) <> myAbbtCode Then
                            imgL1.Visibility = Visibility.Visible
                        End If
                    End If
                Next
            Next
        Next

        For Each myPass In ListaPassRight
            For Each pemin In DirectCast(myPass, Passepartout).PassElements
                For Each apert In pemin.Apertures
                    If apert.UtensileCode.Contains("-") Then 'Utensile virtuale
                        Dim myAbbtCode = CodLamaCartone(MatCode(apert.Layer), ToolCodeBase(apert.UtensileCode))
                        If myAbbtCode <> "" And Utility.GetAccessoryCodeByToolCode(apert.UtensileCode) <> myAbbtCode Then
                            imgL1.Visibility = Visibility.Visible
                        End If
                    End If
                Next
            Next
        Next

    End Sub
    Private Sub cmdTastierino_Click(sender As Object, e As RoutedEventArgs) Handles cmdTastierino.Click

        If Machine.Connected Then
            Dim myTastQ As New frmTastierino
            myTastQ.ShowDialog()
        End If

    End Sub

    ''' <summary>
    ''' Sets the face-down checkbox for layer 1 from the tools and cut types of the left template.
    ''' It assumes ListaPassLeft(0) exists, which Loaded guarantees.
    ''' </summary>
    Private Sub VerificaCongruenzaLayer()

        Dim is_reverse = False
        Dim has_topCut = False
        Dim has_reverseCut = False
        Dim has_sideCut = False

        Dim alltools As New List(Of Tools)

        For Each pe As PassElement In DirectCast(ListaPassLeft(0), Passepartout).PassElements
            For Each ap As Apertura In pe.Apertures
                alltools.Add(GetToolByCode(ap.UtensileCode))
                ' A VGroove (2) forces a top cut and a VCut (9) a reverse cut, whatever the tool says.
                If ap.CutType = TypeOfCut.VGroove Then has_topCut = True
                If ap.CutType = TypeOfCut.VCut Then has_sideCut = True
                If GetToolByCode(ap.UtensileCode).DefaultSideCut = "FD" Then is_reverse = True
            Next
        Next


        If DirectCast(ListaPassLeft(0), Passepartout).FaceDownCut Then
            has_reverseCut = True
        End If

        If DirectCast(ListaPassLeft(0), Passepartout).PassElements.Count = 0 Then
            is_reverse = False
        End If

        Dim Topcut = False
        Dim Reversecut = False

        For Each t As Tools In alltools
            ' Only tools with exactly one of TopSideCut or ReverseCut count. A tool with both
            ' flags, or neither, adds nothing.
            If t.TopSideCut And Not t.ReverseCut Then Topcut = True
            If Not t.TopSideCut And t.ReverseCut Then Reversecut = True
        Next

        If has_topCut Then Topcut = True
        If has_sideCut Then Reversecut = True

        If has_reverseCut Then Reversecut = True

        ' A layer needing both sides only gets a warning, and the checkbox is left as it was. One
        ' side alone forces and locks the box. With neither, an "FD" default side ticks the box
        ' but never clears it, and the box stays editable. For example, one TopSideCut-only tool
        ' plus a VCut aperture produces the warning.
        If Topcut And Reversecut Then
            MsgBox(SharedLingua.MLingua(24, "Verify tools for layer 1"))
        ElseIf Topcut Then
            cbxReverse1.IsChecked = False
            cbxReverse1.IsEnabled = False
        ElseIf Reversecut Then
            cbxReverse1.IsChecked = True
            cbxReverse1.IsEnabled = False
        Else
            If is_reverse Then
                cbxReverse1.IsChecked = True
            End If

            cbxReverse1.IsEnabled = True
        End If

        alltools.Clear()
        has_topCut = False
        has_reverseCut = False
        is_reverse = False
    End Sub

    Private Sub sldSpeedControl_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldSpeedControl.ValueChanged
        ' Setting the flag to False before sending means a value change raised while the command
        ' is out is not sent again. Finally restores the flag even when CallTxCnc throws, and that
        ' exception still leaves the handler.
        If GestioneChange Then
            GestioneChange = False
            Try
                ' Maps the slider value linearly through value*199/10-99, with CInt rounding half
                ' to even. A value of 0 sends "&30,-99", 10 sends "&30,100", and 5 gives 0.5,
                ' which rounds to "&30,0". A carriage return ends the command.
                Dim myCmd As String = "&30," & CInt(sldSpeedControl.Value * 199 / 10 - 99) & vbCr
                Dim myPre As StringBuilder = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(myCmd, myPre)
            Finally
                GestioneChange = True
            End Try
        End If

    End Sub

End Class
