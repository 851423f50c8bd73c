' Starts a cutting job when the start-cut button is pressed. It checks the dongle licence, locks
' the editing controls, reloads tool, material and feeder settings, pre-analyses the job for the
' left (SX) and right (DX) stations, writes their ISO programs, prepares the run controls, and
' finally calls Lav.Cut. The steps share form-level state: Lav, LastHeadsConfig, the shared
' WorkingConfigurations and lstMessaggi lists and their SX/DX copies. Pre-analysis for both
' stations must finish before any program is written, because writing reads the per-station copies
' it leaves behind. Each failure path re-enables the controls and exits before Lav.Cut is reached.
Imports System.ServiceModel
Imports System.IO
Imports System.IO.Ports
Imports System.Timers
Imports System.Collections.Generic
Imports VStudioWDLL
Imports dorvoNix
Imports VStudioClass

Partial Public Class frmCutting

    ''' <summary>
    ''' Two outer handlers close this method: one for CNCException, which also puts the machine in
    ''' emergency and logs the error, and one for any other exception, which only shows the error.
    ''' Both exit the method.
    ''' </summary>
    Private Sub cmdStartCut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdStartCut.Click
        Try
            ' Each click replaces Sicurezza.Dongle with a new Vkey, and every licence check below
            ' reads that object.
            Sicurezza.Dongle = New Vkey

            ' The serial is reconciled only when a key is present. A dongle holding the generic
            ' value that matches VecchiaMatricola() ("99999999" when it is True, "77777777" when
            ' it is False) receives the serial from ParametriMacchina.LeggiMatricola. The dongle
            ' is saved in both outcomes.
            If Sicurezza.Dongle.NoKeyFound = False Then
                'sostituisce una matricola sconosciuta (prima regidtrazione) con quella memorizzata oppure crea la chiave
                If (Sicurezza.Dongle.Matricola = "99999999") And VecchiaMatricola() Then
                    'presente chiave velocizzata
                    'leggere matricola da file macchina
                    Sicurezza.Dongle.Matricola = ParametriMacchina.LeggiMatricola
                    ' When LeggiMatricola returns "0", the generic value is put back, so the
                    ' serial check below still accepts this dongle.
                    If Sicurezza.Dongle.Matricola <> "0" Then
                        'scrive matricola nel dongle
                        Sicurezza.Dongle.salva("DONGLE_PASSWORD_PLACEHOLDER")
                    Else
                        Sicurezza.Dongle.Matricola = "99999999"
                        Sicurezza.Dongle.salva("DONGLE_PASSWORD_PLACEHOLDER")
                    End If
                End If

                If (Sicurezza.Dongle.Matricola = "77777777") And (VecchiaMatricola() = False) Then
                    'presente chiave velocizzata
                    'leggere matricola da file macchina
                    Sicurezza.Dongle.Matricola = ParametriMacchina.LeggiMatricola
                    ' Same rule as the block above, for the other generic value and the opposite
                    ' VecchiaMatricola() result.
                    If Sicurezza.Dongle.Matricola <> "0" Then
                        'scrive matricola nel dongle
                        Sicurezza.Dongle.salva("DONGLE_PASSWORD_PLACEHOLDER")
                    Else
                        Sicurezza.Dongle.Matricola = "77777777"
                        Sicurezza.Dongle.salva("DONGLE_PASSWORD_PLACEHOLDER")
                    End If
                End If
            End If

            ' The gates run in this order: key missing, then licence type. Only TipoLicenza 0 and
            ' 2 go on. For example, type 1 stops here with the save-only message.
            If Sicurezza.Dongle.NoKeyFound Then
                MsgBox(SharedLingua.MLingua(14, "Dongle not found"))
                Exit Sub
            ElseIf Sicurezza.Dongle.TipoLicenza <> 0 And Sicurezza.Dongle.TipoLicenza <> 2 Then
                MsgBox(SharedLingua.MLingua(15, "License is save-only"))
                Exit Sub
            Else
                ' With licence type 2 this branch is taken and does nothing, so the serial, expiry
                ' and clock checks are all skipped.
                If Sicurezza.Dongle.TipoLicenza = 2 Then
                ElseIf (Not VecchiaMatricola() And Sicurezza.Dongle.Matricola <> "77777777" And Sicurezza.Dongle.Matricola <> Machine.Matricola) Or (VecchiaMatricola() And Sicurezza.Dongle.Matricola <> "99999999" And Sicurezza.Dongle.Matricola <> Machine.Matricola) Then
                    MsgBox(SharedLingua.MLingua(16, "Machine serial number not correct"))
                    Exit Sub
                ElseIf Not VerificaScadenza() Then
                    MsgBox(SharedLingua.MLingua(17, "License expired"))
                    Exit Sub
                ElseIf Not ControlloRimessaOrologio() Then
                    MsgBox(SharedLingua.MLingua(18, "Clock altered"))
                    Exit Sub
                End If
            End If

            ' The editing controls are disabled while the job is analysed and written. Every error
            ' handler below sets this same set back to enabled. On the error paths cmdPool is
            ' enabled whatever the station count, although it is disabled here only on
            ' single-station machines.
            tabcontrolLayer.IsEnabled = False
            grpCuttingProperty.IsEnabled = False
            cmdOpen.IsEnabled = False
            cmdRoxy.IsEnabled = False
            cmdWizard.IsEnabled = False
            cmdCreate.IsEnabled = False
            cmdEasyBox.IsEnabled = False
            cmdImageCut.IsEnabled = False
            cmdSettings.IsEnabled = False
            cmdOrigin.IsEnabled = False
            cmdBArClamp.IsEnabled = False
            cmdStartCut.IsEnabled = False
            cmdStartCut.IsEnabled = False
            cmdBarCode.IsEnabled = False
            cmdPreset.IsEnabled = False
            cmdBArClamp.IsEnabled = False
            cmdProtezione.IsEnabled = False
            cmdOrigin.IsEnabled = False
            cmdExtDir.IsEnabled = False
            cmdTagli.IsEnabled = False
            Button7.IsEnabled = False
            cmdLifeSaver.IsEnabled = False
            If Machine.Stations = 1 Then
                cmdPool.IsEnabled = False
            End If


            ' The statistics backup runs at most once per calendar day. The stored text is split
            ' on "/" as day/month/year. The default value makes the first run, with no date file,
            ' differ from today.
            Dim d As String = "01/01/2000"

            ' Any failure in this block is swallowed, such as malformed date text or an unwritable
            ' log folder, so the backup step never stops the cut start.
            Try
                If File.Exists(My.Application.Info.DirectoryPath & "\_statbkpdate.dat") Then
                    d = File.ReadAllText(My.Application.Info.DirectoryPath & "\_statbkpdate.dat")
                End If
                ' Split gives the parts as strings, and Date's integer constructor needs them
                ' converted. Text that does not have three "/" parts throws here, and the empty
                ' Catch below absorbs it.
                Dim dtlast As New Date(d.Split("/")(2), d.Split("/")(1), d.Split("/")(0))

                ' Only the date part of today is compared, so any run later in the same day skips
                ' the backup. When the dates differ, a line with the date and the extended
                ' firmware version is added to Emergency.log. The backup then runs on a
                ' BackgroundWorker so the UI thread is not blocked, and BackupStatFinished handles
                ' completion.
                If New Date(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day) <> dtlast Then
                    Directory.CreateDirectory(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath)
                    IO.File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", DateTime.Now.ToShortDateString & " " & LeggiVersFWEstesa() & ControlChars.CrLf)
                    Dim bkpWork As New System.ComponentModel.BackgroundWorker
                    AddHandler bkpWork.DoWork, AddressOf BackupStat
                    AddHandler bkpWork.RunWorkerCompleted, AddressOf BackupStatFinished
                    bkpWork.RunWorkerAsync()

                End If

            Catch ex As Exception
            End Try


            lblRev1.Visibility = Windows.Visibility.Collapsed
            lblRev2.Visibility = Windows.Visibility.Collapsed
            grdAlertProf.Visibility = Windows.Visibility.Collapsed

            lblMessVarie.Visibility = Windows.Visibility.Collapsed

            ' Results of the previous run are cleared: the message list, the layer labels and the
            ' piece and sheet counters.
            lstvMess.ItemsSource = Nothing
            lblLayDx.Visibility = Windows.Visibility.Hidden
            lblLaySx.Visibility = Windows.Visibility.Hidden
            frmC.lblCounterPezziL.Content = 0
            frmC.lblCounterPezziR.Content = 0
            frmC.lblSheetsC.Content = 0


            ' Any exception in these loads is passed on to the outer handler, which stops the
            ' start.
            Try
                ' A new Lav is created before the settings are loaded, because the feeder block
                ' below reads Lav.CaricamentoAutomatico. Tools, corrections, accessories and
                ' materials are reloaded from the settings folder on every start, so edits made
                ' since the last run are used.
                Lav = NewLavorazioneClass()
                LayerSettingsToList()
                ListaTools = Tools.LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)
                ParametriMacchina.LoadDetTool()
                ListaToolsCorrections = ToolCorrections.LoadFromFile(PathSettings & "\settings\toolcorrections.xml")
                ListaToolAccessories = VStudioClass.ToolAccessories.LoadFromFile(PathSettings & "\settings\toolaccessories.xml", "")
                ParametriMacchina.LoadMat()
                ParametriMacchina.loadMatDet()

                'aggiorna i parametri dei mdb (inizio, stop, inerzia, tempo inversione)allo start cut se caricamento automatico abilitato.
                If Lav.CaricamentoAutomatico Then
                    ' The feeder corrections come from the material whose code is first in
                    ' _MatCodeSX. This applies only when automatic loading is enabled.
                    Dim m As Mat = Mat.LoadFromFile(PathSettings & "\settings\mats.xml", _MatCodeSX(0))

                    ' Each feeder correction is limited so that base value plus correction never
                    ' goes below zero. Example: base TempoDiscesa 50 and material value -80 give
                    ' -30, so the correction becomes -50 and the effective time is 0. QuotaCarico
                    ' and DeltaQuotaCarico are copied without this limit. WriteXML then saves the
                    ' corrections.
                    Dim corr As Integer
                    corr = m.FeederTempoDiscesa
                    If (beldenoISOClass.configurazioneBeldeno.Carico.TempoDiscesa + m.FeederTempoDiscesa) < 0 Then
                        corr = 0 - beldenoISOClass.configurazioneBeldeno.Carico.TempoDiscesa

                    End If
                    beldenoISOClass.correzioniMDB.Carico.TempoDiscesa = corr

                    corr = m.FeederInerzia
                    If (beldenoISOClass.configurazioneBeldeno.Carico.InerziaSensore + m.FeederInerzia) < 0 Then
                        corr = 0 - beldenoISOClass.configurazioneBeldeno.Carico.InerziaSensore
                    End If
                    beldenoISOClass.correzioniMDB.Carico.InerziaSensore = corr

                    corr = m.FeederTempoInversione
                    If (beldenoISOClass.configurazioneBeldeno.Carico.ExtraTempoInversione + m.FeederTempoInversione) < 0 Then
                        corr = -beldenoISOClass.configurazioneBeldeno.Carico.ExtraTempoInversione
                    End If
                    beldenoISOClass.correzioniMDB.Carico.ExtraTempoInversione = corr
                    beldenoISOClass.correzioniMDB.Carico.QuotaCarico = m.FeederQuotaCarico
                    beldenoISOClass.correzioniMDB.Carico.DeltaQuotaCarico = m.FeederOffsetSfoglia
                    beldenoISOClass.correzioniMDB.WriteXML()
                End If

                ' SystemInfo.xml is written only when SysInfo reports it was initialised.
                UpdateMachine()
                If SysInfo.Inizialized Then
                    SysInfo.WriteXML(PathSettings & "\settings\SystemInfo.xml")
                End If

                SetFixedToolAccessory()

            Catch ex As Exception
                Throw
            End Try

            ' The vacuum requirement and the run flags are reset for the new job before
            ' pre-analysis.
            VacuumNeeded = VacuumRichiesto()
            VacuumOFF = False

            GiaTastato = False
            Stopped = False
            ResetResume()
            ' LastHeadsConfig is rebuilt from a clone of MachinePreset unless reduced messages are
            ' on and a configuration already exists. In that case the head setup of the previous
            ' run carries over. The clone keeps the preset itself unchanged.
            If Not VSettings.MessaggiRidotti Or LastHeadsConfig Is Nothing Then
                LastHeadsConfig = MachinePreset.clone
            End If
            Try
                ' After each pre-analysis, the shared WorkingConfigurations list is copied into
                ' that station's list before the next call can reuse it. DX is analysed only when
                ' right-side passes exist, and it starts from a fresh clone of the same
                ' LastHeadsConfig.
                Lav.PreanalisiLavorazione(LastHeadsConfig.clone, EnumClass.Stazioni.SX)

                WorkingConfigurationsSX.Clear()
                WorkingConfigurationsSX.AddRange(WorkingConfigurations)

                If ListaPassRight.Count > 0 Then
                    Lav.PreanalisiLavorazione(LastHeadsConfig.clone, EnumClass.Stazioni.DX)
                    WorkingConfigurationsDX.Clear()
                    WorkingConfigurationsDX.AddRange(WorkingConfigurations)
                End If

            Catch ex As CNCException
                ' On a CNC error during pre-analysis the description and message are shown and the
                ' machine goes into emergency. The entry in Emergency.log gets date and time. The
                ' server pipe is told only when the CicloAuto.FLG file exists. The controls are
                ' then re-enabled and the method exits.
                SetActiveMessageGrid(TabItemError)
                frmC.lblErr1.Content = ex.Description
                frmC.lblErr2.Content = ex.Message
                frmC.lblErr2.Visibility = Windows.Visibility.Visible
                frmC.IsEnabled = True
                StatoMacchina(EnumClass.MachineStatus.Emergenza)
                Directory.CreateDirectory(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath)
                IO.File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", DateTime.Now.ToShortDateString & " " & DateTime.Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & ControlChars.CrLf)

                If File.Exists(PathSettings & "\CicloAuto.FLG") Then
                    PipeMessageToServer("EMERGENZA")
                End If
                tabcontrolLayer.IsEnabled = True
                grpCuttingProperty.IsEnabled = True
                cmdOpen.IsEnabled = True
                cmdRoxy.IsEnabled = True
                cmdWizard.IsEnabled = True
                cmdCreate.IsEnabled = True
                cmdEasyBox.IsEnabled = True
                cmdImageCut.IsEnabled = True
                cmdSettings.IsEnabled = True
                cmdOrigin.IsEnabled = True
                cmdBArClamp.IsEnabled = True
                cmdStartCut.IsEnabled = True
                cmdStartCut.IsEnabled = True
                cmdBarCode.IsEnabled = True
                cmdPreset.IsEnabled = True
                cmdBArClamp.IsEnabled = True
                cmdProtezione.IsEnabled = True
                cmdOrigin.IsEnabled = True
                cmdExtDir.IsEnabled = True
                cmdTagli.IsEnabled = True
                Button7.IsEnabled = True
                cmdLifeSaver.IsEnabled = True
                cmdPool.IsEnabled = True
                Exit Sub

            Catch ex As Exception
                ' The error label shows the message plus the stack trace from just after its last
                ' backslash. Mid is 1-based: a backslash at 0-based index 40 gives start 42, the
                ' first character after it. With no backslash LastIndexOf is -1, so Mid starts at
                ' 1 and shows the whole trace. This handler neither sets emergency nor writes the
                ' log.
                SetActiveMessageGrid(TabItemError)
                frmC.lblErr1.Content = ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2)
                frmC.lblErr1.FontSize = 12
                frmC.lblErr2.Visibility = Windows.Visibility.Hidden
                frmC.IsEnabled = True
                If File.Exists(PathSettings & "\CicloAuto.FLG") Then
                    PipeMessageToServer("EMERGENZA")
                End If
                tabcontrolLayer.IsEnabled = True
                grpCuttingProperty.IsEnabled = True
                cmdOpen.IsEnabled = True
                cmdRoxy.IsEnabled = True
                cmdWizard.IsEnabled = True
                cmdCreate.IsEnabled = True
                cmdEasyBox.IsEnabled = True
                cmdImageCut.IsEnabled = True
                cmdSettings.IsEnabled = True
                cmdOrigin.IsEnabled = True
                cmdBArClamp.IsEnabled = True
                cmdStartCut.IsEnabled = True
                cmdStartCut.IsEnabled = True
                cmdBarCode.IsEnabled = True
                cmdPreset.IsEnabled = True
                cmdBArClamp.IsEnabled = True
                cmdProtezione.IsEnabled = True
                cmdOrigin.IsEnabled = True
                cmdExtDir.IsEnabled = True
                cmdTagli.IsEnabled = True
                Button7.IsEnabled = True
                cmdLifeSaver.IsEnabled = True
                cmdPool.IsEnabled = True
                Exit Sub

            End Try
            ' Programs are written only for BELDENO PLC machines, or under the debugger when no
            ' machine is connected. Old SX, DX and common files are deleted first. File.Delete
            ' does nothing when a file is absent.
            If Machine.PLCBy = EnumClass.PLCBYCODE.BELDENO Or (System.Diagnostics.Debugger.IsAttached And Not Machine.Connected) Then
                updMoltTempi.Visibility = Windows.Visibility.Hidden
                ' The old program files are named after inFile, with "_SX_", "_DX_" or no prefix,
                ' in the application folder.
                File.Delete(My.Application.Info.DirectoryPath & "\" & "_SX_" & inFile)
                File.Delete(My.Application.Info.DirectoryPath & "\" & "_DX_" & inFile)
                File.Delete(My.Application.Info.DirectoryPath & "\" & inFile)

                lblBar.Content = "."


                Try
                    If ListaPassLeft.Count > 0 Then

                        ' Before writing a station's program, the shared WorkingConfigurations and
                        ' lstMessaggi are set to that station's data. LastHeadsConfig is saved
                        ' first and restored after writing, so the DX pass starts from the same
                        ' head setup as the SX pass.
                        WorkingConfigurations.Clear()
                        WorkingConfigurations.AddRange(WorkingConfigurationsSX)
                        lstMessaggi.Clear()
                        Dim oldHeadCOnf As HeadsConfig
                        oldHeadCOnf = LastHeadsConfig.clone
                        If WorkingConfigurations.Count > 0 Then
                            ' When the first working configuration is not contained in
                            ' LastHeadsConfig, it becomes the new LastHeadsConfig. Heads from the
                            ' old configuration that MachinePreset contains are appended to it,
                            ' marked Used = False. Example: old heads 1, 2 and 3, preset holding 1
                            ' and 3, working configuration with head 2 gives head 2 plus unused
                            ' heads 1 and 3.
                            If Not LastConfigContiene(WorkingConfigurations(0)) Then
                                Dim UsedTemp As New List(Of HeadConfig)
                                For Each Head As HeadConfig In LastHeadsConfig.HeadsConfiguration
                                    If MachinePreset.ContieneTesta(Head.HeadNumber) Then
                                        UsedTemp.Add(Head)
                                    End If
                                Next
                                LastHeadsConfig = WorkingConfigurations(0).clone
                                For Each Head As HeadConfig In UsedTemp
                                    Head.Used = False
                                    LastHeadsConfig.HeadsConfiguration.Add(Head)
                                Next
                            End If
                        End If
                        Lav.CreaFileISO(EnumClass.Stazioni.SX)
                        LastHeadsConfig = oldHeadCOnf.clone
                        lstMessaggiSX.Clear()
                        ' The messages collected while the SX program was written are kept in
                        ' lstMessaggiSX, because lstMessaggi is cleared for the DX pass.
                        lstMessaggiSX.InsertRange(0, lstMessaggi)
                    End If

                    If ListaPassRight.Count > 0 Then
                        WorkingConfigurations.Clear()
                        WorkingConfigurations.AddRange(WorkingConfigurationsDX)
                        lstMessaggi.Clear()
                        Dim oldHeadCOnf As HeadsConfig
                        oldHeadCOnf = LastHeadsConfig.clone
                        If WorkingConfigurations.Count > 0 Then
                            If Not LastConfigContiene(WorkingConfigurations(0)) Then
                                Dim UsedTemp As New List(Of HeadConfig)
                                For Each Head As HeadConfig In LastHeadsConfig.HeadsConfiguration
                                    If MachinePreset.ContieneTesta(Head.HeadNumber) Then
                                        UsedTemp.Add(Head)
                                    End If
                                Next
                                LastHeadsConfig = WorkingConfigurations(0).clone
                                For Each Head As HeadConfig In UsedTemp
                                    Head.Used = False
                                    LastHeadsConfig.HeadsConfiguration.Add(Head)
                                Next
                            End If
                        End If
                        Lav.CreaFileISO(EnumClass.Stazioni.DX)
                        LastHeadsConfig = oldHeadCOnf.clone
                        lstMessaggiDX.Clear()
                        lstMessaggiDX.InsertRange(0, lstMessaggi)
                    End If
                    ' No station is active once both programs are written.
                    StazioneAttiva = EnumClass.Stazioni.Nessuna

                Catch ex As Exception
                    ' On a write error the streams are closed and WriteFileIso is cleared. The
                    ' error is shown and passed on to the outer handler, which stops the start.
                    Try
                        wfs.Close()
                        fs.Close()
                    Catch ex2 As Exception
                        MsgBox(ex2.Message)
                    End Try

                    ' WriteFileIso is cleared even when closing the streams fails, because that
                    ' failure is caught and only shown.
                    WriteFileIso = False
                    MsgBox(ex.Message & ControlChars.CrLf & ex.StackTrace)
                    Throw


                End Try

                lblBar.Content = "."

                imgMoltTempi.Visibility = Windows.Visibility.Hidden

                updMoltTempi.Visibility = Windows.Visibility.Hidden
            End If

            ' Without a potentiometer knob, IgnoreHeadDepthMessage is forced back to False on each
            ' start.
            If Machine.PomelloRegolazione = EnumClass.TipoPomello.NoPot Then
                VSettings.IgnoreHeadDepthMessage = False
            End If
            ' The on-screen Start and Stop buttons are hidden when the machine has an on-board
            ' keyboard.
            If Machine.TastieraABordo Then
                cmdStart.Visibility = Windows.Visibility.Hidden
                cmdStop.Visibility = Windows.Visibility.Hidden
                cmdStopFP.Visibility = Windows.Visibility.Hidden
            Else
                cmdStart.Visibility = Windows.Visibility.Visible
                cmdStop.Visibility = Windows.Visibility.Visible
                cmdStopFP.Visibility = Windows.Visibility.Visible
            End If
            If Machine.VisualizzareTastieraSoftware = False Then
                lblSpeedControl.Visibility = Windows.Visibility.Hidden
                sldSpeedControl.Visibility = Windows.Visibility.Hidden
            Else
                lblSpeedControl.Visibility = Windows.Visibility.Visible
                sldSpeedControl.Visibility = Windows.Visibility.Visible
            End If
            imgRoxy.Visibility = Windows.Visibility.Hidden


            ' Run state at this point: Start is enabled, while both Stop buttons stay disabled
            ' until the cut is running.
            SetActiveMessageGrid(TabItemMessLav)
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


            frmC.lstvMess.Visibility = Windows.Visibility.Hidden

            ' Pending UI work is processed before the hot-folder timer stops, and that stop
            ' happens before the cut begins.
            DoEvents(Me.Dispatcher)
            tmrHotFolder.Stop()
            ' A cutting speed of 0 is replaced by the machine limit for that kind of move. Any
            ' speed above its limit is then lowered to it. Example: 0 becomes the limit, and 5000
            ' against a limit of 3000 becomes 3000. Nothing changes when Machine is Nothing.
            If VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedStraightLines = 0 AndAlso VStudioWDLL.LavorazioneShared.Machine IsNot Nothing Then
                VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedStraightLines = VStudioWDLL.LavorazioneShared.Machine.LimiteVelocitàG1_Lineare
            End If
            If VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedRadialCuts = 0 AndAlso VStudioWDLL.LavorazioneShared.Machine IsNot Nothing Then
                VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedRadialCuts = VStudioWDLL.LavorazioneShared.Machine.LimiteVelocitàG1_Misto
            End If
            If VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedDiagonalLines = 0 AndAlso VStudioWDLL.LavorazioneShared.Machine IsNot Nothing Then
                VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedDiagonalLines = VStudioWDLL.LavorazioneShared.Machine.LimiteVelocitàG1_Obliqui
            End If
            If VStudioWDLL.LavorazioneShared.Machine IsNot Nothing AndAlso VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedStraightLines > VStudioWDLL.LavorazioneShared.Machine.LimiteVelocitàG1_Lineare Then
                VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedStraightLines = VStudioWDLL.LavorazioneShared.Machine.LimiteVelocitàG1_Lineare
            End If
            If VStudioWDLL.LavorazioneShared.Machine IsNot Nothing AndAlso VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedRadialCuts > VStudioWDLL.LavorazioneShared.Machine.LimiteVelocitàG1_Misto Then
                VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedRadialCuts = VStudioWDLL.LavorazioneShared.Machine.LimiteVelocitàG1_Misto
            End If
            If VStudioWDLL.LavorazioneShared.Machine IsNot Nothing AndAlso VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedDiagonalLines > VStudioWDLL.LavorazioneShared.Machine.LimiteVelocitàG1_Obliqui Then
                VStudioWDLL.LavorazioneShared.VSettings.CuttingSpeedDiagonalLines = VStudioWDLL.LavorazioneShared.Machine.LimiteVelocitàG1_Obliqui
            End If
            'Cleaning old position value after errore or emergency - 20/01/2016
            If VStudioWDLL.LavorazioneShared.Machine IsNot Nothing Then
                ' The last blade and head positions are reset to -100 unless reduced messages are
                ' on. In that case they are kept, just as LastHeadsConfig is kept above.
                If VStudioWDLL.LavorazioneShared.VSettings.MessaggiRidotti = False Then
                    VStudioWDLL.LavorazioneShared.Machine.lastBladePosition1 = -100
                    VStudioWDLL.LavorazioneShared.Machine.lastBladePosition2 = -100
                    VStudioWDLL.LavorazioneShared.Machine.lastHeadPosition1 = -100
                    VStudioWDLL.LavorazioneShared.Machine.lastHeadPosition2 = -100
                End If
            End If
            'FINE 20/01/2016

            cmdStart.Focus()
            DoEvents(Me.Dispatcher)
        Catch ex As CNCException
            ' This handler has the same emergency display, logging and re-enable steps as the
            ' inner CNCException handler. It catches CNC errors raised anywhere else in the start
            ' sequence, including the rethrown load errors, but it does not message the server
            ' pipe.
            SetActiveMessageGrid(TabItemError)
            frmC.lblErr1.Content = ex.Description
            frmC.lblErr2.Content = ex.Message
            frmC.lblErr2.Visibility = Windows.Visibility.Visible
            frmC.IsEnabled = True
            StatoMacchina(EnumClass.MachineStatus.Emergenza)
            Directory.CreateDirectory(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath)
            IO.File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", DateTime.Now.ToShortDateString & " " & DateTime.Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & ControlChars.CrLf)
            tabcontrolLayer.IsEnabled = True
            grpCuttingProperty.IsEnabled = True
            cmdOpen.IsEnabled = True
            cmdRoxy.IsEnabled = True
            cmdWizard.IsEnabled = True
            cmdCreate.IsEnabled = True
            cmdEasyBox.IsEnabled = True
            cmdImageCut.IsEnabled = True
            cmdSettings.IsEnabled = True
            cmdOrigin.IsEnabled = True
            cmdBArClamp.IsEnabled = True
            cmdStartCut.IsEnabled = True
            cmdStartCut.IsEnabled = True
            cmdBarCode.IsEnabled = True
            cmdPreset.IsEnabled = True
            cmdBArClamp.IsEnabled = True
            cmdProtezione.IsEnabled = True
            cmdOrigin.IsEnabled = True
            cmdExtDir.IsEnabled = True
            cmdTagli.IsEnabled = True
            Button7.IsEnabled = True
            cmdLifeSaver.IsEnabled = True
            cmdPool.IsEnabled = True
            Exit Sub
        Catch ex As Exception
            ' This handler uses the same display as the inner generic handler, for non-CNC errors
            ' from any other step. That includes errors rethrown from settings loading and program
            ' writing.
            SetActiveMessageGrid(TabItemError)
            frmC.lblErr1.Content = ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2)
            frmC.lblErr1.FontSize = 12
            frmC.lblErr2.Visibility = Windows.Visibility.Hidden
            frmC.IsEnabled = True
            If File.Exists(PathSettings & "\CicloAuto.FLG") Then
                PipeMessageToServer("EMERGENZA")
            End If
            tabcontrolLayer.IsEnabled = True
            grpCuttingProperty.IsEnabled = True
            cmdOpen.IsEnabled = True
            cmdRoxy.IsEnabled = True
            cmdWizard.IsEnabled = True
            cmdCreate.IsEnabled = True
            cmdEasyBox.IsEnabled = True
            cmdImageCut.IsEnabled = True
            cmdSettings.IsEnabled = True
            cmdOrigin.IsEnabled = True
            cmdBArClamp.IsEnabled = True
            cmdStartCut.IsEnabled = True
            cmdStartCut.IsEnabled = True
            cmdBarCode.IsEnabled = True
            cmdPreset.IsEnabled = True
            cmdBArClamp.IsEnabled = True
            cmdProtezione.IsEnabled = True
            cmdOrigin.IsEnabled = True
            cmdExtDir.IsEnabled = True
            cmdTagli.IsEnabled = True
            Button7.IsEnabled = True
            cmdLifeSaver.IsEnabled = True
            cmdPool.IsEnabled = True
            Exit Sub
        End Try

        ' This point is reached only when no handler exited. Pause and virtual-DX flags are
        ' cleared, and start-cut is re-enabled before Lav.Cut runs.
        PausaFinePezzo = False
        VirtualDXPresente = False

        cmdStartCut.IsEnabled = True

        Lav.Cut()

        ' Stopped is cleared again after Lav.Cut returns, and the UI is refreshed.
        Stopped = False
        DoEvents(Me.Dispatcher)

    End Sub

End Class
