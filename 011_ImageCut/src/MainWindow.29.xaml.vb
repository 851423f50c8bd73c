Imports System.Xml
Imports System.IO
Imports System.Math
Imports System.Threading
Imports System.ComponentModel
Imports System.IO.Pipes
Imports System.Windows

Imports VStudioClassFW4.StreamReadWriteToString
Imports System.FormatProvider
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL
Imports OC_Library
Imports VStudioClass
Imports System.IO.Ports
Imports System.Threading.Thread
Imports WPFLibrary

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Decides whether a failed sheet can be discarded automatically or the machine must wait for
    ''' an operator. Automatic discard happens only while the automatic cycle is on and
    ''' NuovoCicloAvviato is false. The waste count for LastProject must also be below
    ''' FeederConfig.WasteTolerance. Every other case posts the operator message.
    ''' </summary>
    Private Sub VerificaSeScartareFoglio()
        If CicloAutoOn = False Then
            MsgMonitor("Operator action needed to restore machine.", True)
        Else
            If NuovoCicloAvviato Then
                MsgMonitor("Operator action needed to restore machine.", True)
            Else
                ' Find returns Nothing when LastProject has no entry yet, so one is created below
                ' with default counters and looked up again.
                Dim pt As ProgettoDelCiclo = CurrentDatiCiclo.ListaProgetti.Find(Function(p) p.ProjectName = LastProject)
                If pt Is Nothing Then
                    Dim pt1 As New ProgettoDelCiclo
                    pt1.WorkCycleID = CurrentDatiCiclo.WorkCycleID
                    pt1.ProjectName = LastProject
                    CurrentDatiCiclo.ListaProgetti.Add(pt1)
                    pt = CurrentDatiCiclo.ListaProgetti.Find(Function(p) p.ProjectName = LastProject)
                End If
                ' A tolerance of 0 disables automatic discard entirely. For example, with
                ' tolerance 3 a project at Waste 2 is discarded, while at Waste 3 the on-call mail
                ' is sent and the cycle waits.
                If pt.Waste < FeederConfig.WasteTolerance And FeederConfig.WasteTolerance > 0 Then
                    ' Any camera reading still running is aborted before the sheet is unloaded.
                    If letturaInCorso Then AbortLettura(False)
                    ScartaFoglio()
                    MessageToWebCamApp(" ")
                Else
                    MailAlReperibile("Human intervenction required to restore machine.")
                    MsgMonitor("Operator action needed to restore machine.", True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Discards the current sheet and moves on to the next one. It deletes the CicloAuto.FLG flag,
    ''' unloads the sheet, adds one to the project's Waste counter and loads the next SVG of the
    ''' automatic cycle. A CNCException is shown in the emergency form and logged. Any other
    ''' exception is swallowed, so the steps after the failing one are silently skipped.
    ''' </summary>
    Private Sub ScartaFoglio()
        Try
            File.Delete(PathSettings + "\CicloAuto.FLG")
            dgrdLstLav.Items.Refresh()
            ' Lets the grid repaint before the unload, which blocks this thread.
            DoEvents(Dispatcher)

            ScaricamentoFoglio(False)

            ' This Waste count is the value VerificaSeScartareFoglio compares against
            ' WasteTolerance. A new entry starts directly at 1 because this discard is its first.
            Dim pt As ProgettoDelCiclo = CurrentDatiCiclo.ListaProgetti.Find(Function(p) p.ProjectName = LastProject)
            If pt Is Nothing Then
                Dim pt1 As New ProgettoDelCiclo
                pt1.WorkCycleID = CurrentDatiCiclo.WorkCycleID
                pt1.Waste = 1
                pt1.ProjectName = LastProject
                CurrentDatiCiclo.ListaProgetti.Add(pt1)
            Else
                pt.Waste += 1
            End If

            CaricaSVGCicloAuto(True)
        Catch exCNC As CNCException
            Dim frm As New frmEmergenza
            frm.Mess = exCNC.Description
            frm.ShowDialog()
            ' Each log line holds the short date, long time, exception description and message,
            ' ended by CR LF.
            File.AppendAllText(VSettings.DataRecordingPath + "\Emergency.log", Now.ToShortDateString + " " + Now.ToLongTimeString + " - " + exCNC.Description.ToString + " | " + exCNC.Message.ToString + Chr(13) + Chr(10))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Drives output Colore on or off through a CNC command, and only when the PLC is Keba; for any
    ''' other PLC nothing is sent. For example, Colore 11 with Stato True sends "&amp;20 T11=1".
    ''' </summary>
    Private Sub Torretta(ByVal Colore As Integer, ByVal Stato As Boolean)

        Dim Mc As New MachineModel(True)
        If Mc.PLCBy = EnumClass.PLCBYCODE.Keba Then
            If Stato Then
                CallTxCnc("&20 T" + Colore.ToString + "=1", PlcResponse)
            Else
                CallTxCnc("&20 T" + Colore.ToString + "=0", PlcResponse)
            End If
        End If
    End Sub
    ''' <summary>
    ''' M48 is sent before the cycle ends. The end code is "I" in Ignora mode and "C" otherwise, and
    ''' the pump timer is stopped last.
    ''' </summary>
    Private Sub cmdTerminaCiclo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdTerminaCiclo.Click
        OutCommand("M48")
        If ModoCicloAuto = EnumClass.ModoCicloAutomatico.Ignora Then
            TerminaCicloAuto("I")
        Else
            TerminaCicloAuto("C")
        End If
        StopTempoPompaOFF()
    End Sub

    ''' <summary>
    ''' Acts as a toggle and is ignored during a reading or the automatic cycle. The first click
    ''' connects and starts webcam.exe, reads a QR code naming a job file and opens that file. It
    ''' can then move the camera to the first mark and trigger the found action. LetturaQRinCorso
    ''' stays True afterwards, so the next click takes the Else branch, which resets the UI and
    ''' disconnects.
    ''' </summary>
    Private Sub mnuQRCode_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuQRCode.Click
        If letturaInCorso Then Return
        If CicloAutoOn Then Return
        Machine = New MachineModel(True)

        If Not LetturaQRinCorso Then
            LetturaQRinCorso = True
            cmdQR.IsEnabled = False
            Connessione()

            ' Any connection result other than 1 undoes the start: the camera is closed and both
            ' flags and the button are restored.
            If RisultatoConnessione <> 1 Then
                ChiudiCamera(True)
                RiposizionamentoPerQRCode = False
                LetturaQRinCorso = False
                cmdQR.IsEnabled = True
                Return
            End If

            PadON()
            LuceTelecamera(True)

            DoEvents(Dispatcher)

            Dim myProcess As Process

            myProcess = Process.Start(My.Application.Info.DirectoryPath + "\cam\webcam.exe")

            ' Pumps the dispatcher until webcam.exe has either ended or created its main window,
            ' since MainWindowHandle stays 0 until then.
            Do Until myProcess.HasExited OrElse myProcess.MainWindowHandle <> 0
                DoEvents(Dispatcher)
            Loop

            ' Waits a further half second after the window appears before reading.
            Delay(0.5)

            Dim qr As String

            Try
                qr = LetturaQrCode(False)
            Catch exCNC As CNCException
                Dim frm As New frmEmergenza
                frm.Mess = exCNC.Description
                frm.ShowDialog()
                File.AppendAllText(VSettings.DataRecordingPath + "\Emergency.log", Now.ToShortDateString + " " + Now.ToLongTimeString + " - " + exCNC.Description.ToString + " | " + exCNC.Message.ToString + Chr(13) + Chr(10))
                ' This path re-enables the button and turns the pad off but leaves
                ' LetturaQRinCorso True, so the next click runs the reset branch.
                cmdQR.IsEnabled = True
                PadOFF()
                Return
            Catch ex As Exception

            End Try

            ' The extension test ignores case through ToUpper. For example, "A.svg" matches
            ' ".SVG". Only .VXML goes to XMLImport; every other listed type goes to OpenSVG.
            If qr.ToUpper.EndsWith(".VXML") Or qr.ToUpper.EndsWith(".SVG") Or qr.ToUpper.EndsWith(".CF2") Or qr.ToUpper.EndsWith(".XML") Or qr.ToUpper.EndsWith(".DXF") Or qr.ToUpper.EndsWith(".PDF") Then

                ChiudiCamera(False)
                PadOFF()

                If File.Exists(qr) Then
                    If qr.ToUpper.EndsWith(".VXML") Then
                        XMLImport(qr)
                    Else
                        OpenSVG(False, qr)
                    End If

                    ' Auto start needs the AutoStartReading setting and at least one theoretical
                    ' mark or one reading entry.
                    If ICSetting.AutoStartReading And (listaPosTeoricheCrocini.Count > 0 Or listaLetture.Count > 0) Then

                        DoEvents(Dispatcher)

                        cmdStartWebCam_Click(Me, Nothing)

                        DoEvents(Dispatcher)

                        ' The automatic cycle gets an extra 1.5 second wait after the webcam
                        ' start.
                        If CicloAutoOn Then
                            Delay(1.5)
                        End If

                        Try

                            Dim Mc As New MachineModel(True)

                            Dim posX As Double
                            Dim posY As Double
                            If listaPosTeoricheCrocini.Count > 0 Then
                                ' The target is the sheet origin plus the mark position minus the
                                ' camera offset, so the camera lands over the mark. For example,
                                ' sheet X 100, mark X 20 and offset X 50 give X 70.
                                posX = ICSetting.PosizioneFoglioX + listaPosTeoricheCrocini(0).X - Mc.OffsetCamera.X
                                posY = ICSetting.PosizioneFoglioY + listaPosTeoricheCrocini(0).Y - Mc.OffsetCamera.Y
                            Else
                                ' With no theoretical marks, the first control mark of the first
                                ' reading is used instead.
                                posX = ICSetting.PosizioneFoglioX + listaLetture(0).CMList(0).X - Mc.OffsetCamera.X
                                posY = ICSetting.PosizioneFoglioY + listaLetture(0).CMList(0).Y - Mc.OffsetCamera.Y
                            End If

                            GoToPosition(New Point(posX, posY), -10000)
                            WaitEndOfPositioning()

                        Catch exCNC As CNCException
                            Dim frm As New frmEmergenza
                            frm.Mess = exCNC.Description
                            frm.ShowDialog()
                            File.AppendAllText(VSettings.DataRecordingPath + "\Emergency.log", Now.ToShortDateString + " " + Now.ToLongTimeString + " - " + exCNC.Description.ToString + " | " + exCNC.Message.ToString + Chr(13) + Chr(10))
                            ' Both error exits leave the connection and LetturaQRinCorso as they
                            ' are.
                            Exit Sub
                        Catch ex As Exception
                            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                            Exit Sub
                        End Try

                        ' SecondiRitardo sets the pause between the end of positioning and the
                        ' found action.
                        Delay(SecondiRitardo)

                        DoEvents(Dispatcher)

                        cmdFound_Click(Me, Nothing)

                        DoEvents(Dispatcher)

                        Exit Sub

                    Else

                        ' Without auto start, the connection is closed right after the file is
                        ' opened.
                        Disconnessione(True, False)

                        DoEvents(Dispatcher)

                    End If
                End If
            End If

        Else
            ' Reset branch: restores the QR icon, closes the camera, turns the pad off,
            ' disconnects and clears LetturaQRinCorso so the next click starts a new reading.
            imgCancelQR.Visibility = Visibility.Collapsed
            Dim uriSource As New Uri("immagini\qr.ico", UriKind.Relative)
            ImageQR.Source = New Windows.Media.Imaging.BitmapImage(uriSource)
            RiposizionamentoPerQRCode = False
            ChiudiCamera(False)
            PadOFF()
            Disconnessione(True, False)
            LetturaQRinCorso = False
        End If


    End Sub

    Private Sub cmdQR_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdQR.Click
        mnuQRCode_Click(Me, Nothing)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Starts webcam.exe unless a process whose name contains WEBCAM in any case is already
    ''' running. It then asks it for a capture and waits for the photo plus 5 seconds. Finally it
    ''' decodes cam\click.bmp and shows the decoded text in a message box.
    ''' </summary>
    Private Sub QRTest()

        Dim RunningCam As Boolean = False

        For Each proc In System.Diagnostics.Process.GetProcesses
            If proc.ProcessName.ToString.ToUpper.Contains("WEBCAM") Then
                RunningCam = True
                Exit For
            End If
        Next

        If Not RunningCam Then
            Process.Start(My.Application.Info.DirectoryPath + "\cam\webcam.exe")
        End If

        ' Str puts a leading space before positive numbers, so a 640 by 480 resolution sends
        ' "CAPTURE; 640; 480".
        PipeMessageToServer("PipeServerCAM", "CAPTURE;" + Str(RisoluzioneBMP.Width) + ";" + Str(RisoluzioneBMP.Height))

        AspettaFoto()
        Delay(5)

        MessageToWebCamApp(MLingua(57, "Analisi immagine QR code..."))

        Dim qr As New QRCodeEncoderDecoderLibrary.QRDecoder
        Dim img As System.Drawing.Bitmap

        img = New System.Drawing.Bitmap((My.Application.Info.DirectoryPath + "\cam\click.bmp").ToString.Replace("\", "\\"))
        MsgBox(QRCodeEncoderDecoderLibrary.QRDecoder.QRCodeResult(qr.ImageDecoder(img)))

    End Sub

    Public Sub SpengiPompa()
        ' A value of -100 skips both the pipe message and the timer stop.
        If Machine.ACCENSIONE_POMPA <> -100 Then
            VariabiliGlobali.frmI.PipeMessageToServer("PipeServerSC", "SPENGIPOMPA")
            StopTempoPompaOFF()
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected row up one place. The list is saved to cicloauto.dat and the selection
    ''' follows the moved row. The first row (index 0) and an empty selection (-1) are ignored.
    ''' </summary>
    Private Sub cmdUpList_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdupList.Click
        If dgrdLstLav.SelectedIndex >= 0 Then
            If dgrdLstLav.SelectedIndex > 0 Then
                Dim temp As CicloAutomatico = lstCicloAutomatico(dgrdLstLav.SelectedIndex).Clone
                Dim indexTo As Integer = dgrdLstLav.SelectedIndex - 1
                lstCicloAutomatico.RemoveAt(dgrdLstLav.SelectedIndex)
                ' After RemoveAt, inserting at index - 1 puts the item before its former
                ' predecessor. For example, moving C in [A,B,C] gives [A,C,B].
                lstCicloAutomatico.Insert(indexTo, temp)
                CicloAutomatico.WriteToFile(PathSettings + "\cicloauto.dat", lstCicloAutomatico)
                dgrdLstLav.Items.Refresh()
                dgrdLstLav.SelectedIndex = indexTo
                DoEvents(Dispatcher)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected row down one place. The last row cannot move, so with 5 rows index 4 is
    ''' ignored.
    ''' </summary>
    Private Sub cmdDnList_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmddnList.Click
        If dgrdLstLav.SelectedIndex >= 0 Then
            If dgrdLstLav.SelectedIndex < dgrdLstLav.Items.Count - 1 Then
                Dim temp As CicloAutomatico = lstCicloAutomatico(dgrdLstLav.SelectedIndex).Clone
                Dim indexTo As Integer = dgrdLstLav.SelectedIndex + 1
                lstCicloAutomatico.RemoveAt(dgrdLstLav.SelectedIndex)
                ' The list is one shorter after RemoveAt, so inserting at index + 1 places the
                ' item after its former successor. For example, moving A in [A,B,C] gives [B,A,C].
                lstCicloAutomatico.Insert(indexTo, temp)
                CicloAutomatico.WriteToFile(PathSettings + "\cicloauto.dat", lstCicloAutomatico)
                dgrdLstLav.Items.Refresh()
                dgrdLstLav.SelectedIndex = indexTo
                DoEvents(Dispatcher)
            End If
        End If
    End Sub

    Private Sub cmdConfigFeeder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdConfigFeeder.Click
        Dim frm As New frmConfigCaricatore
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Opens the cycle history XML with the shell; any failure, such as a missing file, is ignored.
    ''' </summary>
    Private Sub cmdInfoCiclo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdInfoCiclo.Click
        Try
            Process.Start(My.Application.Info.DirectoryPath + "\StoricoCicli.xml")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Toggles the end-of-sheet pause request. The COMPLETATO handling reads PausaFineFoglio and
    ''' stops at the break check while it is set. The white glow and the pausev icon mark the active
    ''' state.
    ''' </summary>
    Private Sub cmdPausaCiclo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPausaCiclo.Click
        If Not PausaFineFoglio Then
            PausaFineFoglio = True
            Dim sh As New Windows.Media.Effects.DropShadowEffect

            Dim foo As New Windows.Media.ColorConverter
            sh.ShadowDepth = 0
            sh.Color = Windows.Media.Colors.White
            sh.Opacity = "0.8"
            sh.BlurRadius = "8"


            cmdPausaCiclo.Effect = sh

            Dim uriSource As New Uri("immagini\pausev.ico", UriKind.Relative)
            imgPausaCiclo.Source = New Windows.Media.Imaging.BitmapImage(uriSource)
        Else
            PausaFineFoglio = False
            cmdPausaCiclo.Effect = Nothing
            Dim uriSource As New Uri("immagini\pause.ico", UriKind.Relative)
            imgPausaCiclo.Source = New Windows.Media.Imaging.BitmapImage(uriSource)
        End If
    End Sub

    ''' <summary>
    ''' Handles the message stored in MessaggioRicevuto by ProcessMessage or ProcessMessageCam.
    ''' Outside the automatic cycle, only GO and CAMISSTARTED have an effect.
    ''' </summary>
    Private Sub RecivedFromPipeServer()
        If CicloAutoOn Then
            Select Case MessaggioRicevuto
                Case "GO"
                    FotoPronta = True
                Case "CAMISSTARTED"
                    CamAttiva = True
                Case "COMPLETATO"
                    Try
                        File.Delete(PathSettings + "\CicloAuto.FLG")
                        dgrdLstLav.Items.Refresh()
                        DoEvents(Dispatcher)

                        ' COMPLETATO mirrors ScartaFoglio but counts the sheet as Done instead of
                        ' Waste.
                        ScaricamentoFoglio(False)

                        Dim pt As ProgettoDelCiclo = CurrentDatiCiclo.ListaProgetti.Find(Function(p) p.ProjectName = LastProject)
                        If pt Is Nothing Then
                            Dim pt1 As New ProgettoDelCiclo
                            pt1.WorkCycleID = CurrentDatiCiclo.WorkCycleID
                            pt1.Done = 1
                            pt1.ProjectName = LastProject
                            CurrentDatiCiclo.ListaProgetti.Add(pt1)
                        Else
                            ' A dual sheet counts as two finished pieces.
                            If DualSheet Then
                                pt.Done += 2
                            Else
                                pt.Done += 1
                            End If

                        End If
                        ContaPezziPerBreak += 1

                        ' With VerifyBreak 5, the check fires after sheets 5, 10, 15 and so on. A
                        ' VerifyBreak of 0 disables it, and AndAlso keeps Mod from dividing by
                        ' zero. PausaFineFoglio forces the check on any sheet.
                        If (FeederConfig.VerifyBreak > 0 AndAlso ContaPezziPerBreak Mod FeederConfig.VerifyBreak = 0) Or PausaFineFoglio Then
                            ' Output 11 stays on only while the break message is open.
                            Torretta(11, True)
                            Dim frmM As New frmMessaggiCaricatore
                            frmM.Mess = MLingua(80, "*Verify Break")
                            frmM.PosizionaCambioTesta = True
                            frmM.ApriPerWarning(True)
                            Torretta(11, False)
                            ' A ReturnValue of -1 ends the cycle with code "N" and skips loading
                            ' the next sheet.
                            If frmM.ReturnValue = -1 Then
                                TerminaCicloAuto("N")
                                Exit Sub
                            End If
                        End If

                        CaricaSVGCicloAuto(True)
                    Catch exCNC As CNCException
                        Dim frm As New frmEmergenza
                        frm.Mess = exCNC.Description
                        frm.ShowDialog()
                        File.AppendAllText(VSettings.DataRecordingPath + "\Emergency.log", Now.ToShortDateString + " " + Now.ToLongTimeString + " - " + exCNC.Description.ToString + " | " + exCNC.Message.ToString + Chr(13) + Chr(10))
                    Catch ex As Exception
                    End Try
                Case "EMERGENZA"
                    MailAlReperibile("Automatic cycle - unexpected stop")
                    TerminaCicloAuto("N")
                Case "SMARTCUTCONNESSO"
                    RisultatoCollegamentoSmartCut = 1
                Case "SMARTCUTNONCONNESSO"
                    RisultatoCollegamentoSmartCut = 0
                ' ProcessMessage clears MessaggioRicevuto before reading, so a failed read ends up
                ' in this case.
                Case ""
                    RisultatoCollegamentoSmartCut = ""
            End Select
        Else
            Select Case MessaggioRicevuto
                Case "GO"
                    FotoPronta = True
                Case "CAMISSTARTED"
                    CamAttiva = True
            End Select
        End If


        WindowState = WindowState.Maximized

        DoEvents(Dispatcher)
    End Sub

    ''' <summary>
    ''' Blocks on WaitForConnection, so it must run inside the BackgroundWorker's DoWork. Passing -1
    ''' allows the maximum number of server instances.
    ''' </summary>
    Private Sub CreateNamedPipeServer()
        pipeserver = New NamedPipeServerStream("PipeServerIC", PipeDirection.InOut, -1)
        pipeserver.WaitForConnection()
        ProcessMessage(pipeserver)
    End Sub

    ''' <summary>
    ''' Handshake: the server writes "SelnoVel" first and then reads one reply. The pipe is closed
    ''' afterwards, so each connection carries exactly one message.
    ''' </summary>
    Private Sub ProcessMessage(ByVal pipeserverloc As NamedPipeServerStream)
        MessaggioRicevuto = ""
        Try
            Dim srw As New StreamReadWriteToString(pipeserverloc)
            srw.WriteString("SelnoVel")
            MessaggioRicevuto = srw.ReadString
        Catch ex As Exception

        End Try

        pipeserverloc.Close()
    End Sub

    ''' <summary>
    ''' Runs when the worker completes and handles the received message. It then replaces the worker
    ''' with a new one and attaches both handlers again, because a fresh BackgroundWorker has none.
    ''' This starts listening for the next single connection.
    ''' </summary>
    Private Sub DoWorkCompleted()
        RecivedFromPipeServer()

        bw.Dispose()
        bw = New BackgroundWorker()
        AddHandler bw.DoWork, Sub([delegate], args) CreateNamedPipeServer()
        AddHandler bw.RunWorkerCompleted, Sub([delegate], args) DoWorkCompleted()
        bw.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Client side of the same handshake. It tries to connect for 1 s, then for 4 s. It sends mess
    ''' only if the server's first string is "SelnoVel"; otherwise the message is dropped. Debug
    ''' traces are written only for PipeServerCAM, and every exception is swallowed.
    ''' </summary>
    Public Sub PipeMessageToServer(PServer As String, mess As String)
        Try
            Using PipeClient As New NamedPipeClientStream(".", PServer, PipeDirection.InOut, PipeOptions.None, Security.Principal.TokenImpersonationLevel.Impersonation)
                If PServer = "PipeServerCAM" Then dbgCam("new client done, mess=" + mess)
                Try
                    PipeClient.Connect(1000)
                Catch ex As Exception
                    Try
                        PipeClient.Connect(4000)
                    Catch ex1 As Exception
                        ' For servers other than PipeServerCAM, a failed second attempt falls
                        ' through to the IsConnected check, which exits.
                        If PServer = "PipeServerCAM" Then
                            dbgCam("connecting timeout")
                            Exit Sub
                        End If
                    End Try
                End Try
                If PServer = "PipeServerCAM" Then dbgCam("connect terminate")
                If PipeClient.IsConnected = False Then
                    If PServer = "PipeServerCAM" Then dbgCam("NOT connected")
                    Exit Sub
                Else
                    If PServer = "PipeServerCAM" Then dbgCam("connected")
                End If
                Dim srw As New StreamReadWriteToString(PipeClient)

                If srw.ReadString = "SelnoVel" Then
                    srw.WriteString(mess)
                    If PServer = "PipeServerCAM" Then dbgCam("WriteString done")
                End If
            End Using

        Catch ex As Exception
            If PServer = "PipeServerCAM" Then dbgCam("Exception " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same listener as CreateNamedPipeServer but on PipeServerICCAM, kept in pipeserverCAM.
    ''' </summary>
    Private Sub CreateNamedPipeServerCAM()
        pipeserverCAM = New NamedPipeServerStream("PipeServerICCAM", PipeDirection.InOut, -1)
        pipeserverCAM.WaitForConnection()
        ProcessMessageCam(pipeserverCAM)
    End Sub

    ''' <summary>
    ''' Writes into the same MessaggioRicevuto as ProcessMessage, so both servers feed
    ''' RecivedFromPipeServer through that one field.
    ''' </summary>
    Private Sub ProcessMessageCam(ByVal pipeserverloc As NamedPipeServerStream)
        MessaggioRicevuto = ""
        Try
            Dim srw As New StreamReadWriteToString(pipeserverloc)
            srw.WriteString("SelnoVel")
            MessaggioRicevuto = srw.ReadString
        Catch ex As Exception

        End Try

        pipeserverloc.Close()
    End Sub


End Class
