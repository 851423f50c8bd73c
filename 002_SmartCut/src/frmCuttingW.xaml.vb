' Prepares and starts a cutting job when the start-cut button is clicked. The dongle licence is
' checked first, and the UI controls are locked next. Tools, materials and machine settings are
' then reloaded, and a pre-analysis runs for each station that has passes. ISO files are generated
' per station on the PLCBYCODE.ByBELDENO path or under a debugger, the run controls are set up,
' and control passes to Lav.Cut. The stations share state through LavorazioneShared: pre-analysis
' fills the shared WorkingConfigurations list, which is copied into the SX or DX list and copied
' back before each CreaFileISO call. Exceptions raised after the lock show the error on frmC,
' re-enable the controls and end the handler without cutting.
#Region "Imports"
Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Effects
Imports SharpVectors.Converters
Imports SharpVectors.Renderers.Wpf

Imports VStudioClass
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared

Imports System.ComponentModel
Imports System.ComponentModel.BackgroundWorker
Imports dorvoNix
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Runtime.InteropServices

#If Not ExtDebug Then
Imports OC_Library
Imports System.ServiceModel
#End If
#End Region

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' The steps run in a fixed order: licence checks, control lock, settings reload, pre-analysis,
    ''' ISO generation, run-control setup, then Lav.Cut. The licence checks exit before any control
    ''' is disabled, so those exits need no re-enabling. The two Catch blocks at the end restore the
    ''' UI for any failure that happens after the lock.
    ''' </summary>
    Private Sub cmdStartCut_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdStartCut.Click
        Try

            ' A new Vkey is created on each click, so the dongle state is read fresh every time
            ' the button is pressed rather than reused from an earlier read.
            Sicurezza.Dongle = New Vkey
            If Sicurezza.Dongle.NoKeyFound = False Then
                ' When the dongle serial is 99999999 and VecchiaMatricola returns True, the serial
                ' is replaced with the value from LeggiMatricola and saved. If LeggiMatricola
                ' returns "0", the original value is put back and saved instead, so the dongle
                ' never stores "0".
                If Sicurezza.Dongle.Matricola = "99999999" And VecchiaMatricola() = True Then
                    Sicurezza.Dongle.Matricola = LeggiMatricola()
                    If Sicurezza.Dongle.Matricola <> "0" Then
                        Sicurezza.Dongle.salva("<DONGLE_KEY>")
                    Else
                        Sicurezza.Dongle.Matricola = "99999999"
                        Sicurezza.Dongle.salva("<DONGLE_KEY>")
                    End If
                End If
                ' This block works the same way as the one above, for the serial 77777777 when
                ' VecchiaMatricola returns False.
                If Sicurezza.Dongle.Matricola = "77777777" And VecchiaMatricola() = False Then
                    Sicurezza.Dongle.Matricola = LeggiMatricola()
                    If Sicurezza.Dongle.Matricola <> "0" Then
                        Sicurezza.Dongle.salva("<DONGLE_KEY>")
                    Else
                        Sicurezza.Dongle.Matricola = "77777777"
                        Sicurezza.Dongle.salva("<DONGLE_KEY>")
                    End If
                End If
            End If

            If Sicurezza.Dongle.NoKeyFound = True Then
                MsgBox(SharedLingua.MLingua(14, "Dongle not found"))
                Exit Sub
            End If

            ' Only TipoLicenza 0 or 2 may cut. Any other value shows the message and ends the
            ' handler.
            If Sicurezza.Dongle.TipoLicenza <> 0 And Sicurezza.Dongle.TipoLicenza <> 2 Then
                MsgBox(SharedLingua.MLingua(15, "License is save-only"))
                Exit Sub
            End If

            ' A TipoLicenza of 2 skips the serial, expiry and clock checks. Only 0 reaches them.
            If Sicurezza.Dongle.TipoLicenza <> 2 Then
                ' The serial is accepted when it equals the machine's Matricola. It is also
                ' accepted when it equals 77777777 with VecchiaMatricola False, or 99999999 with
                ' VecchiaMatricola True. VB's Or and And do not short-circuit, so VecchiaMatricola
                ' is called in both halves.
                If ((VecchiaMatricola() = False And Sicurezza.Dongle.Matricola <> "77777777" And Sicurezza.Dongle.Matricola <> LavorazioneShared.Machine.Matricola) Or (VecchiaMatricola() = True And Sicurezza.Dongle.Matricola <> "99999999" And Sicurezza.Dongle.Matricola <> LavorazioneShared.Machine.Matricola)) Then
                    MsgBox(SharedLingua.MLingua(16, "Machine serial number not correct"))
                    Exit Sub
                End If
                If VerificaScadenza() = False Then
                    MsgBox(SharedLingua.MLingua(17, "License expired"))
                    Exit Sub
                End If
                If ControlloRimessaOrologio() = False Then
                    MsgBox(SharedLingua.MLingua(18, "Clock altered"))
                    Exit Sub
                End If
            End If

            ' Disabilita Pulsanti 
            tabcontrolLayer.IsEnabled = False
            ' The editing and command buttons are disabled so that no other action can start while
            ' the job is being prepared. Each Catch below enables the same set again.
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


            ' cmdPool is disabled only on single-station machines, but the error paths enable it
            ' on every machine.
            If LavorazioneShared.Machine.Stations = 1 Then
                cmdPool.IsEnabled = False
            End If

            ' The default value makes lastDate differ from today when the date file is missing, so
            ' the backup runs. The file is parsed as day/month/year: part 2 is the year, part 1
            ' the month and part 0 the day. Any read or parse error falls into the empty Catch,
            ' and the start goes on.
            Dim vv As String = "01/01/2000"
            Try
                If File.Exists(My.Application.Info.DirectoryPath & "\" & "_statbkpdate.dat") Then vv = File.ReadAllText(My.Application.Info.DirectoryPath & "\" & "_statbkpdate.dat")
                Dim lastDate = New DateTime(CInt(vv.Split("/")(2)), CInt(vv.Split("/")(1)), CInt(vv.Split("/")(0)))
                If Not New DateTime(Now.Year, Now.Month, Now.Day) = lastDate Then
                    Directory.CreateDirectory(LavorazioneShared.VSettings.DataRecordingPath)
                    ' When the day has changed, a line with the date and the extended firmware
                    ' version is appended to Emergency.log. The directory is created first, and
                    ' CreateDirectory does not fail if it already exists.
                    File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & LeggiVersFWEstesa() & vbCrLf)
                    ' BackupStat runs on a BackgroundWorker thread so the UI is not blocked.
                    ' BackupStatFinished runs when the worker completes, while this handler has
                    ' already moved on.
                    Dim b As New BackgroundWorker
                    AddHandler b.DoWork, Sub() BackupStat()
                    AddHandler b.RunWorkerCompleted, Sub() BackupStatFinished()
                    b.RunWorkerAsync()
                End If

            Catch ex As Exception
            End Try

            lblRev1.Visibility = Visibility.Collapsed
            lblRev2.Visibility = Visibility.Collapsed

            grdAlertProf.Visibility = Visibility.Collapsed
            grdAlertCaricatore.Visibility = Visibility.Collapsed

            lblMessVarie.Visibility = Visibility.Collapsed
            lstvMess.ItemsSource = Nothing

            lblLayDx.Visibility = Visibility.Hidden
            lblLaySx.Visibility = Visibility.Hidden
            ' The counters restart at zero, and the sheet label shows done/total. For example, if
            ' updSheets holds "5", the label becomes "0/5".
            frmC.lblCounterPezziL.Content = 0
            frmC.lblCounterPezziR.Content = 0
            frmC.lblSheetsC.Content = 0 & "/" & updSheets.Text
            ' INIZIALIZZAZIONE VARIABILI PER ESECUZIONE E LETTURE CONFIGURAZIONI DI LAVORAZIONE
            Try
                ' A new Lavorazione object is created for each start, so no run state is carried
                ' over from the previous job in Lav.
                Lav = NewLavorazioneClass()
                LayerSettingsToList()
                ' Any failure from here to SetFixedToolAccessory is rethrown to the outer
                ' handler, which re-enables the controls and exits.
                LavorazioneShared.ListaTools = Tools.LoadToolsFromFile(LavorazioneShared.PathSettings & "\settings\tools.xml", False)
                LoadDetTool()
                LavorazioneShared.ListaToolsCorrections = ToolCorrections.LoadFromFile(LavorazioneShared.PathSettings & "\settings\toolcorrections.xml")
                LavorazioneShared.ListaToolAccessories = ToolAccessories.LoadFromFile(LavorazioneShared.PathSettings & "\settings\toolaccessories.xml", "")
                LoadMat()
                loadMatDet()
                ' With automatic loading on, the feeder corrections for the first left material
                ' are written to correzioniMDB and saved to XML.
                If Lav.CaricamentoAutomatico Then
                    Dim materiale As VStudioClass.Mat = VStudioClass.Mat.LoadFromFile(LavorazioneShared.PathSettings & "\settings\mats.xml", LavorazioneShared._MatCodeSX(0))
                    Dim toBeWrited As Integer = materiale.FeederTempoDiscesa
                    ' Each correction is limited so that the base value plus the correction is not
                    ' negative. For example, a base TempoDiscesa of 200 with a material value of
                    ' -300 would give -100, so -200 is written and the effective time becomes 0.
                    If beldenoISOClass.configurazioneBeldeno.Carico.TempoDiscesa + materiale.FeederTempoDiscesa < 0 Then toBeWrited = 0 - beldenoISOClass.configurazioneBeldeno.Carico.TempoDiscesa
                    beldenoISOClass.correzioniMDB.Carico.TempoDiscesa = toBeWrited
                    toBeWrited = materiale.FeederInerzia
                    If beldenoISOClass.configurazioneBeldeno.Carico.InerziaSensore + materiale.FeederInerzia < 0 Then toBeWrited = 0 - beldenoISOClass.configurazioneBeldeno.Carico.InerziaSensore
                    beldenoISOClass.correzioniMDB.Carico.InerziaSensore = toBeWrited
                    toBeWrited = materiale.FeederTempoInversione
                    If beldenoISOClass.configurazioneBeldeno.Carico.ExtraTempoInversione + materiale.FeederTempoInversione < 0 Then toBeWrited = -beldenoISOClass.configurazioneBeldeno.Carico.ExtraTempoInversione
                    beldenoISOClass.correzioniMDB.Carico.ExtraTempoInversione = toBeWrited
                    beldenoISOClass.correzioniMDB.Carico.QuotaCarico = materiale.FeederQuotaCarico
                    beldenoISOClass.correzioniMDB.Carico.DeltaQuotaCarico = materiale.FeederOffsetSfoglia
                    beldenoISOClass.correzioniMDB.WriteXML()
                End If
                UpdateMachine()
                ' SystemInfo is saved only once it is initialized.
                If SysInfo.Inizialized Then SysInfo.WriteXML(LavorazioneShared.PathSettings & "\settings\SystemInfo.xml")
                SetFixedToolAccessory()
            Catch ex As Exception
                Throw
            End Try

            ' These per-run flags in LavorazioneShared are reset before pre-analysis, so nothing
            ' left from a stopped or previous run reaches the new job.
            LavorazioneShared.VacuumNeeded = VacuumRichiesto()
            LavorazioneShared.VacuumOFF = False
            LavorazioneShared.SheetPositioningTransform = Nothing
            LavorazioneShared.GiaTastato = False
            LavorazioneShared.Stopped = False

            ' INIZIALIZZAZIONE VARIABILI PER IL RESUME

            'RESUME
            ResetResume()

            ' VB gives And priority over Or. LastHeadsConfig is therefore reset from MachinePreset
            ' when reduced messages are off and CicloAuto.FLG is absent, or whenever
            ' LastHeadsConfig is Nothing.
            If LavorazioneShared.VSettings.MessaggiRidotti = False And System.IO.File.Exists(LavorazioneShared.PathSettings & "\CicloAuto.FLG") = False Or LavorazioneShared.LastHeadsConfig Is Nothing Then
                LavorazioneShared.LastHeadsConfig = LavorazioneShared.MachinePreset.clone
            End If
            Try
                ' PreanalisiLavorazione receives a clone, not LastHeadsConfig itself. It leaves
                ' its result in the shared WorkingConfigurations list, which must be copied to the
                ' SX list before the DX pre-analysis fills it again.
                Lav.PreanalisiLavorazione(LavorazioneShared.LastHeadsConfig.clone, Stazioni.SX)
                LavorazioneShared.WorkingConfigurationsSX.Clear()
                LavorazioneShared.WorkingConfigurationsSX.AddRange(LavorazioneShared.WorkingConfigurations)
                ' The right station is pre-analysed only when it has passes. Otherwise
                ' WorkingConfigurationsDX keeps its old contents.
                If LavorazioneShared.ListaPassRight.Count > 0 Then
                    Lav.PreanalisiLavorazione(LavorazioneShared.LastHeadsConfig.clone, Stazioni.DX)
                    LavorazioneShared.WorkingConfigurationsDX.Clear()
                    LavorazioneShared.WorkingConfigurationsDX.AddRange(LavorazioneShared.WorkingConfigurations)
                End If
            Catch ce As CNCException
                ' A CNCException from pre-analysis shows its Description and Message and sets the
                ' machine to StandBy. The error is logged with a timestamp in Emergency.log, and
                ' MessaggioAImageCut("EMERGENZA") is sent when CicloAuto.FLG exists. The controls
                ' are then re-enabled and the handler ends.
                SetActiveMessageGrid(Me.TabItemError)
                frmC.lblErr1.Content = ce.Description
                frmC.lblErr2.Content = ce.Message
                frmC.lblErr2.Visibility = Visibility.Visible
                frmC.IsEnabled = True
                LavorazioneShared.StatoMacchina(MachineStatus.StandBy)
                IO.Directory.CreateDirectory(LavorazioneShared.VSettings.DataRecordingPath)
                File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ce.Description.ToString & " | " & ce.Message.ToString & vbCrLf)
                If System.IO.File.Exists(LavorazioneShared.PathSettings & "\CicloAuto.FLG") Then MessaggioAImageCut("EMERGENZA")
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
                SetActiveMessageGrid(Me.TabItemError)
                frmC.lblErr1.Content = ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2)
                frmC.lblErr1.FontSize = 12
                frmC.lblErr2.Visibility = Visibility.Hidden
                frmC.IsEnabled = True
                If System.IO.File.Exists(LavorazioneShared.PathSettings & "\CicloAuto.FLG") Then MessaggioAImageCut("EMERGENZA")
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

            ' CREAZIONE FILE ISO
            If LavorazioneShared.Machine.PLCBy = PLCBYCODE.ByBELDENO Or (Debugger.IsAttached And Not LavorazioneShared.Machine.Connected) Then
                updMoltTempi.Visibility = Visibility.Hidden
                ' Output files left by earlier runs are deleted before generation. File.Delete
                ' does nothing when a file does not exist.
                File.Delete(My.Application.Info.DirectoryPath & "\" & "_SX_" & LavorazioneShared.inFile)
                File.Delete(My.Application.Info.DirectoryPath & "\" & "_DX_" & LavorazioneShared.inFile)
                File.Delete(My.Application.Info.DirectoryPath & "\" & LavorazioneShared.inFile)
                File.Delete(My.Application.Info.DirectoryPath & "\" & "_SX_ORIG_" & LavorazioneShared.inFile)
                lblBar.Content = "."
                Try
                    If LavorazioneShared.ListaPassLeft.Count > 0 Then
                        ' The SX configurations are copied back into the shared list that
                        ' CreaFileISO reads, and the shared message list is cleared so it collects
                        ' messages for this station only.
                        LavorazioneShared.WorkingConfigurations.Clear()
                        LavorazioneShared.WorkingConfigurations.AddRange(LavorazioneShared.WorkingConfigurationsSX)
                        LavorazioneShared.lstMessaggi.Clear()
                        ' LastHeadsConfig is saved here and restored after generation, so the
                        ' temporary change below affects only this CreaFileISO call.
                        Dim LastCopy = LavorazioneShared.LastHeadsConfig.clone
                        ' When LastHeadsConfig does not contain the first working configuration,
                        ' it is swapped for a clone of that configuration. The heads that
                        ' MachinePreset contains are re-added from the old configuration with Used
                        ' set to False, so they stay listed but are not used.
                        If LavorazioneShared.WorkingConfigurations.Count > 0 AndAlso Not LavorazioneShared.LastConfigContiene(LavorazioneShared.WorkingConfigurations(0)) Then
                            Dim deAssignedHeads As New List(Of HeadConfig)
                            For Each vstesta In LavorazioneShared.LastHeadsConfig.HeadsConfiguration
                                If LavorazioneShared.MachinePreset.ContieneTesta(vstesta.HeadNumber) Then deAssignedHeads.Add(vstesta)
                            Next
                            LavorazioneShared.LastHeadsConfig = LavorazioneShared.WorkingConfigurations(0).clone()
                            For Each vsTesta In deAssignedHeads
                                vsTesta.Used = False
                                LavorazioneShared.LastHeadsConfig.HeadsConfiguration.Add(vsTesta)
                            Next
                        End If
                        Lav.CreaFileISO(Stazioni.SX)
                        LavorazioneShared.LastHeadsConfig = LastCopy.clone
                        ' The messages produced for the SX station are kept in lstMessaggiSX,
                        ' because the shared list is cleared again for DX.
                        LavorazioneShared.lstMessaggiSX.Clear()
                        LavorazioneShared.lstMessaggiSX.InsertRange(0, LavorazioneShared.lstMessaggi)
                    End If
                    ' The DX station goes through the same steps as SX, using
                    ' WorkingConfigurationsDX, and its messages end up in lstMessaggiDX.
                    If LavorazioneShared.ListaPassRight.Count > 0 Then
                        LavorazioneShared.WorkingConfigurations.Clear()
                        LavorazioneShared.WorkingConfigurations.AddRange(LavorazioneShared.WorkingConfigurationsDX)
                        LavorazioneShared.lstMessaggi.Clear()
                        Dim LastCopy = LavorazioneShared.LastHeadsConfig.clone
                        If LavorazioneShared.WorkingConfigurations.Count > 0 AndAlso Not LavorazioneShared.LastConfigContiene(LavorazioneShared.WorkingConfigurations(0)) Then
                            Dim deAssignedHeads As New List(Of HeadConfig)
                            For Each vstesta In LavorazioneShared.LastHeadsConfig.HeadsConfiguration
                                If LavorazioneShared.MachinePreset.ContieneTesta(vstesta.HeadNumber) Then deAssignedHeads.Add(vstesta)
                            Next
                            LavorazioneShared.LastHeadsConfig = LavorazioneShared.WorkingConfigurations(0).clone()
                            For Each vsTesta In deAssignedHeads
                                vsTesta.Used = False
                                LavorazioneShared.LastHeadsConfig.HeadsConfiguration.Add(vsTesta)
                            Next
                        End If
                        Lav.CreaFileISO(Stazioni.DX)
                        LavorazioneShared.LastHeadsConfig = LastCopy.clone
                        LavorazioneShared.lstMessaggiDX.Clear()
                        LavorazioneShared.lstMessaggiDX.InsertRange(0, LavorazioneShared.lstMessaggi)
                    End If
                    LavorazioneShared.StazioneAttiva = -100
                Catch exx As Exception
                    ' The file streams are closed in their own Try so that a close failure is
                    ' reported without hiding the generation error. WriteFileIso is then
                    ' cleared and the error is rethrown, so the start stops.
                    Try
                        LavorazioneShared.wfs.Close()
                        LavorazioneShared.fs.Close()
                    Catch err As Exception
                        MsgBox(err.Message)
                    End Try
                    LavorazioneShared.WriteFileIso = False
                    MsgBox(exx.Message & vbCrLf & exx.StackTrace)
                    Throw
                End Try
                ' The progress label and the time-multiplier controls are hidden once generation
                ' is done.
                lblBar.Content = "."
                imgMoltTempi.Visibility = Visibility.Hidden
                updMoltTempi.Visibility = Visibility.Hidden
            End If
            ' With a ConRitorno knob, IgnoreHeadDepthMessage is forced back to False at every
            ' start.
            If LavorazioneShared.Machine.PomelloRegolazione = TipoPomello.ConRitorno Then LavorazioneShared.VSettings.IgnoreHeadDepthMessage = False
            ' When the machine has an on-board keypad, the on-screen Start and Stop buttons are
            ' hidden.
            If LavorazioneShared.Machine.TastieraABordo = True Then
                cmdStart.Visibility = Visibility.Hidden
                cmdStop.Visibility = Visibility.Hidden
                cmdStopFP.Visibility = Visibility.Hidden
            Else
                cmdStart.Visibility = Visibility.Visible
                cmdStop.Visibility = Visibility.Visible
                cmdStopFP.Visibility = Visibility.Visible
            End If

            ' The speed slider and its label are shown only when the software keypad is enabled.
            If LavorazioneShared.Machine.VisualizzareTastieraSoftware = False Then
                lblSpeedControl.Visibility = Windows.Visibility.Hidden
                sldSpeedControl.Visibility = Windows.Visibility.Hidden
            Else
                lblSpeedControl.Visibility = Windows.Visibility.Visible
                sldSpeedControl.Visibility = Windows.Visibility.Visible
            End If
            imgRoxy.Visibility = Visibility.Hidden

            SetActiveMessageGrid(Me.TabItemMessLav)

            ' The run controls start with Start enabled and both Stop buttons disabled, and the
            ' multiplier is set back to 1.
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

            frmC.lstvMess.Visibility = Visibility.Hidden

            ' DoEvents lets the dispatcher repaint the changed controls before the handler
            ' continues.
            DoEvents(Me.Dispatcher)

            ' The hot-folder timer is stopped so it cannot trigger during the cut.
            tmrHotFolder.Stop()

            ' A zero speed setting takes the machine limit for that kind of move. A setting above
            ' the limit is lowered to the limit. For example, with a limit of 3000, a setting of 0
            ' or 5000 both become 3000, while 2000 stays as it is.
            If LavorazioneShared.VSettings.CuttingSpeedStraightLines = 0 AndAlso LavorazioneShared.Machine IsNot Nothing Then LavorazioneShared.VSettings.CuttingSpeedStraightLines = LavorazioneShared.Machine.LimiteVelocitàG1_Lineare
            If LavorazioneShared.VSettings.CuttingSpeedRadialCuts = 0 AndAlso LavorazioneShared.Machine IsNot Nothing Then LavorazioneShared.VSettings.CuttingSpeedRadialCuts = LavorazioneShared.Machine.LimiteVelocitàG1_Misto
            If LavorazioneShared.VSettings.CuttingSpeedDiagonalLines = 0 AndAlso LavorazioneShared.Machine IsNot Nothing Then LavorazioneShared.VSettings.CuttingSpeedDiagonalLines = LavorazioneShared.Machine.LimiteVelocitàG1_Obliqui
            If LavorazioneShared.Machine IsNot Nothing AndAlso LavorazioneShared.VSettings.CuttingSpeedStraightLines > LavorazioneShared.Machine.LimiteVelocitàG1_Lineare Then LavorazioneShared.VSettings.CuttingSpeedStraightLines = LavorazioneShared.Machine.LimiteVelocitàG1_Lineare
            If LavorazioneShared.Machine IsNot Nothing AndAlso LavorazioneShared.VSettings.CuttingSpeedRadialCuts > LavorazioneShared.Machine.LimiteVelocitàG1_Misto Then LavorazioneShared.VSettings.CuttingSpeedRadialCuts = LavorazioneShared.Machine.LimiteVelocitàG1_Misto
            If LavorazioneShared.Machine IsNot Nothing AndAlso LavorazioneShared.VSettings.CuttingSpeedDiagonalLines > LavorazioneShared.Machine.LimiteVelocitàG1_Obliqui Then LavorazioneShared.VSettings.CuttingSpeedDiagonalLines = LavorazioneShared.Machine.LimiteVelocitàG1_Obliqui

            ' The last blade and head positions are reset only under the same reduced-messages and
            ' CicloAuto.FLG condition used for LastHeadsConfig above.
            If LavorazioneShared.Machine IsNot Nothing AndAlso (LavorazioneShared.VSettings.MessaggiRidotti = False And File.Exists(LavorazioneShared.PathSettings & "\CicloAuto.FLG") = False) Then
                ' refresh last
                LavorazioneShared.Machine.lastBladePosition1 = -100
                LavorazioneShared.Machine.lastBladePosition2 = -100
                LavorazioneShared.Machine.lastHeadPosition1 = -100
                LavorazioneShared.Machine.lastHeadPosition2 = -100
            End If

            cmdStart.Focus()

            DoEvents(Me.Dispatcher)
        Catch CNCEX As CNCException
            SetActiveMessageGrid(Me.TabItemError)
            frmC.lblErr1.Content = CNCEX.Description
            frmC.lblErr2.Content = CNCEX.Message
            frmC.lblErr2.Visibility = Visibility.Visible
            frmC.IsEnabled = True
            LavorazioneShared.StatoMacchina(MachineStatus.StandBy)
            System.IO.Directory.CreateDirectory(LavorazioneShared.VSettings.DataRecordingPath)
            File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & CNCEX.Description.ToString & " | " & CNCEX.Message.ToString & vbCrLf)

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
            ' Any other exception, including the ISO generation error that is rethrown, is shown
            ' with the trace trimmed in the same way as the inner handler. The controls are
            ' re-enabled and the handler ends.
            SetActiveMessageGrid(Me.TabItemError)
            frmC.lblErr1.Content = ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2)
            frmC.lblErr1.FontSize = 12
            frmC.lblErr2.Visibility = Visibility.Hidden
            frmC.IsEnabled = True
            If System.IO.File.Exists(LavorazioneShared.PathSettings & "\CicloAuto.FLG") Then MessaggioAImageCut("EMERGENZA")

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
        ' This point is reached only when preparation succeeded. cmdStartCut, which was disabled
        ' at the start of preparation, is enabled again here.
        LavorazioneShared.PausaFinePezzo = False
        LavorazioneShared.VirtualDXPresente = False
        cmdStartCut.IsEnabled = True


        ' When the machine has a loader, CicloAuto.FLG is absent and automatic loading is
        ' unchecked, the loader alert is shown. DoEvents makes it render before the cut begins.
        If LavorazioneShared.Machine.Caricatore = True And Not File.Exists(LavorazioneShared.PathSettings & "\CicloAuto.FLG") Then
            If chkCaricaAuto.IsChecked = False Then
                grdAlertCaricatore.Visibility = Windows.Visibility.Visible
                DoEvents(Me.Dispatcher)
            End If
        End If
        ' Lav.Cut is called only after the licence checks have passed and the pre-analysis and,
        ' where required, the ISO files have been produced without error.
        Lav.Cut()
        ' CARICAMENTO PROGRAMMA ISO SUL PLC
        LavorazioneShared.Stopped = False

        ' A final DoEvents lets the UI update before the click handler returns.
        DoEvents(Me.Dispatcher)
    End Sub

End Class
