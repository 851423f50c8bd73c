' Starts or stops a crop-mark reading on the cutting machine from one toggle button, and runs the
' license check that comes first. When the button is already "ON" it aborts the reading and, if
' the mat was mirrored, undoes the mirror. Otherwise it branches on the selected mode (standard,
' border-only or prepare). Each branch loads a drawing if none is loaded, connects to the machine,
' homes the axes and starts the external webcam program. It then polls the camera over a named
' pipe before handing control to the arrow timer or to border reading. The flags letturaInCorso,
' LetturaBordiON and SoloLetturaCrocini are shared with other handlers, and the waiting loops here
' only end when those handlers change the flags.
Imports System.IO
Imports System.Xml.XPath
Imports System.Printing
Imports System.Threading
Imports System.Windows.Media.Media3D
Imports System.Text
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls.Primitives
Imports System.Security.Cryptography
Imports OpticOutCorrectionService
Imports System.ServiceModel
Imports System.Net.NetworkInformation
Imports VStudioWDLL
Imports VStudioClass
Imports dorvoNix

Partial Public Class MainWindow
    Inherits Window

    Private Sub cmdStartWebCam_Click(sender As Object, e As RoutedEventArgs) Handles cmdStartWebCam.Click
        ' Clicks are ignored entirely while a QR read is running, so neither start nor stop
        ' happens.
        If LetturaQRinCorso = True Then Exit Sub
        ' The Tag doubles as the toggle state: it is set to "ON" once a reading has started, so a
        ' second click takes this path and only stops.
        If sender.tag = "ON" Then
            cmdAbort_Click(Me, Nothing)
            ' Mirrored is set only by the border-only branch with optFD checked, so this mirrors
            ' the mat back using the same distance between entries 8 and 9 of
            ' CrociniPosizioneRelativaAdAngoli.
            If Mirrored = True Then
                Dim PG1_Tmp As New Point(CrociniPosizioneRelativaAdAngoli(8).X, CrociniPosizioneRelativaAdAngoli(8).Y)
                Dim PG2_Tmp As New Point(CrociniPosizioneRelativaAdAngoli(9).X, CrociniPosizioneRelativaAdAngoli(9).Y)
                SpecchiaPass(Distanza(PG1_Tmp, PG2_Tmp))
                DeselectAll()
                AggiornaInterfaccia()
                CanvasPP.Children.Clear()
                ' The width is stored from a five-decimal string and shown with two, e.g. a
                ' distance of 812.345678 gives 812.34568 stored and 812.35 on the label.
                CType(MyPassP, Passepartout).Width = Format(Distanza(PG1_Tmp, PG2_Tmp), "0.00000")
                lblMatWValue.Content = Format(CType(MyPassP, Passepartout).Width, "0.00")
                CalcolaCanvasSize()

                For Each Element As PassElement In CType(MyPassP, Passepartout).PassElements
                    Element.Draw(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height, True)
                Next

                AggiornaInterfaccia()
                ' Clearing the flag after the second mirror keeps the next stop click from
                ' mirroring a third time.
                Mirrored = False
                Exit Sub
            End If
            Exit Sub
        End If


        '### LEGGO SERIALE E GENERO LICENSE
        If NostriCrocini = True Then
            ' Every failure inside the license block, including a missing or unreadable dongle,
            ' leaves the handler silently without starting anything.
            Try

                Dim CASC As New Vkey
                Dim matricola As String = CASC.Matricola
                Dim AppoStr As String = New String(vbNullChar, 512)

                ' The dongle check is skipped under a debugger, and also when the two digits just
                ' before the last three characters of the serial are below 16, e.g. serial
                ' "ABC17123" yields "17", which is checked.
                If Not Debugger.IsAttached Then
                    If CLng(matricola.Substring(matricola.Length - 5, 2)) >= 16 Then
#Region "Licence generation"

                        Dim Ris As Integer, Hnd As Integer

                        ' A result of zero or below means no dongle was found, and the handler
                        ' exits with no message.
                        Ris = SDX.SDX_Find()
                        If Ris < 0 Then
                            Exit Sub
                        End If
                        If Ris = 0 Then
                            Exit Sub
                        End If

                        ' The return value of SDX_Open, not the Hnd argument, is kept as the
                        ' handle for the read that follows.
                        Ris = SDX.SDX_Open(1, Val("-715411607"), Hnd)
                        If Ris < 0 Then
                            Exit Sub
                        End If

                        ' Later SDX calls use this return value from SDX_Open as the handle.
                        Dim localHND As Integer = Ris

                        AppoStr = New String(vbNullChar, 512)

                        ' The dongle's block 2 is read into a 512-character null-filled buffer
                        ' that SDX_Read fills.
                        Ris = SDX.SDX_Read(localHND, 2, AppoStr)
                        If Ris < 0 Then
                            Exit Sub
                        End If

                        'Licenze Dongle
                        Dim StrLenDS As Integer = CDbl(Strings.Left(AppoStr.ToString, 3)) - 20
                        ' The first three characters hold a number from which 20 is subtracted to
                        ' get the payload length, e.g. a prefix of "044" means the 24 characters
                        ' after it are taken as Base64.
                        Dim Str1DS As String = AppoStr.ToString.Substring(3, StrLenDS)


                        Dim Key As String = "<LICENCE-KEY-16>"
                        Dim IV As String = "<LICENCE_IV_016>"
                        '#Create AES Managed
                        Dim aes As New RijndaelManaged
                        '#Key size bits
                        aes.KeySize = 128
                        aes.BlockSize = 128
                        '#Convert Key to ASCIIbytes
                        aes.Key = ASCIIEncoding.ASCII.GetBytes(Key)
                        aes.IV = ASCIIEncoding.ASCII.GetBytes(IV)
                        Try
                            ' The payload is Base64-decoded and AES-decrypted with the 16-byte
                            ' ASCII key and IV, using the RijndaelManaged defaults of CBC mode and
                            ' PKCS7 padding, and the result is read as UTF-8 text.
                            Dim input() As Byte = Convert.FromBase64String(Str1DS)
                            Dim output() As Byte = aes.CreateDecryptor().TransformFinalBlock(input, 0, input.Length)
                            Dim text As String = System.Text.Encoding.UTF8.GetString(output)
                            ' Both values are compared as numbers, so leading zeros or surrounding
                            ' spaces in the decrypted text still match the serial; text that is
                            ' not numeric throws and ends in the silent exit below.
                            If CLng(text) <> CLng(matricola) Then
                                MsgBox("Opticrop licence not found", MsgBoxStyle.Critical)
                                Exit Sub
                            End If
                        Catch ex As Exception
                            ' A bad Base64 string, wrong padding or non-numeric text all end here
                            ' without any message, unlike a plain mismatch.
                            Exit Sub
                        End Try

#End Region
                    End If
                End If

            Catch ex As Exception
                ' Errors from the serial read or the dongle calls outside the inner Try also end
                ' the click silently.
                Exit Sub
            End Try
        End If

        ' Each new start clears the mirror state, so only a mirror made later in this run can be
        ' undone by the stop click.
        Mirrored = False
        StopTempoPompaOFF()
        ' A reading already in progress is only replaced after the user confirms; answering No
        ' leaves it running untouched.
        If letturaInCorso = True Then
            If MsgBox(SharedLingua.MLingua(46, "iniziare una nuova lettura?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
            AbortLettura(True)
            ' Only a real button click resets CutOutCropMarks; calls that pass Me as sender keep
            ' its current value.
            If TypeOf sender Is Button Then CutOutCropMarks = False
            Dim ProcessoAttivo As Boolean = True
            Dim NomeProcesso As String = "WEBCAM"
            ' This blocks until no process whose name contains "WEBCAM" is left running, so the
            ' new reading never starts while the old camera program is still closing.
            Do While ProcessoAttivo
                ProcessoAttivo = False
                For Each Processo As Process In Process.GetProcesses
                    If Processo.ProcessName.ToString.ToUpper.Contains(NomeProcesso) Then
                        ProcessoAttivo = True
                        Exit For
                    End If
                Next
            Loop
        End If
        ' The standard branch uses this code's own reading flow when NostriCrocini is set, and the
        ' external cut program otherwise.
        If optStandard.IsChecked = True Then
            If NostriCrocini = True Then
                AbortLettura(False)
                ' A drawing is loaded only when there are no stored readings and, outside the
                ' automatic cycle, no mat elements yet.
                If listaLetture.Count = 0 Then
                    If listaPosTeoricheCrocini.Count = 0 Then
                        listaPosTeoricheCrocini.Clear()
                        CanvasPP.Children.Clear()
                        CType(MyPassP, Passepartout).PassElements.Clear()
                    End If
                    ' Elements are dropped first when there are no theoretical crop-mark
                    ' positions, so a stale drawing without marks forces a new import.
                    If CType(MyPassP, Passepartout).PassElements.Count = 0 And CicloAutoOn = False Then
                        ' The file type last used picks the importer: "S" uses the SVG import,
                        ' rotated when Ctrl is held; any other content uses the DIMA import.
                        If File.ReadAllText(PathSettings & "\LastFileType.dat") = "S" Then
                            If Keyboard.Modifiers = ModifierKeys.Control Then
                                mnuItemSVGRotated_Click(Me, Nothing)
                            Else
                                mnuItemSVG_Click(Me, Nothing)
                            End If
                        Else
                            OpenSVG_DIMA(False)
                        End If
                        ' An import cancelled by the user resets the flag and stops here, before
                        ' any machine connection is attempted.
                        If CancelImport = True Then CancelImport = False : Exit Sub
                    End If
                End If
                letturaInCorso = True
                mnuItemFirstCropmarkPosition.IsEnabled = False
                cmdSetMatThickness.IsEnabled = False
                StackPanelFUFS.IsEnabled = False
                StackPanelModo.IsEnabled = False
                ' The button is disabled only for the duration of Connessione, so it cannot be
                ' clicked again while the connection attempt runs.
                cmdStartWebCam.IsEnabled = False
                Connessione()
                cmdStartWebCam.IsEnabled = True

                ' Only a connection result of 1 continues; any other value re-initialises the CNC
                ' and gives the controls back.
                If RisultatoConnessione = 1 Then
                    LuceTelecamera(True)
                    Try
                        ' A new machine model replaces the shared one before the axes are zeroed
                        ' and any movement is sent.
                        LavorazioneShared.Machine = New MachineModel(True)

                        OutCommand(Chr(&H10))
                        AzzeramentoAssi()
                        SetVelocità(EnumClass.Velocità.Trav, EnumClass.TipoTratto.Linea, 0)
                        ' The move to the origin is skipped only in the automatic cycle when
                        ' AutoStartReading is on.
                        If CicloAutoOn = False Or (CicloAutoOn = True And ICSetting.AutoStartReading = False) Then GoToPosition(New Point(0, 0), -10000) 'AGGIUNTO SOLO UN CONTROLLO ALL'AVVIO AUTO E DA DISABILITARE.
                        If listaLetture.Count > 0 Then
                            ' With a stored reading, a rectangle is drawn 1 mm before the first
                            ' reading's first crop mark in X and Y, and that reading's area is
                            ' highlighted.
                            DisegnaRettanglo(listaLetture(0).PosizionePrimoCrocinoPersort.X - ConvertUM("mm", 1), listaLetture(0).PosizionePrimoCrocinoPersort.Y - ConvertUM("mm", 1))
                            EvidenziaArea(listaLetture(0))
                        End If
                        PadON()
                        Dim UriSource As System.Uri = New Uri("immagini\CamOFF.ico", UriKind.Relative)
                        ImageCam.Source = New System.Windows.Media.Imaging.BitmapImage(UriSource)
                        cmdStartWebCam.Tag = "ON"
                        cmdAuto.IsEnabled = False
                        DoEvents(Me.Dispatcher)
                        ' If a webcam process is already running, the whole handler returns here,
                        ' so the camera wait, the TOPMOST message and the timer start below do not
                        ' run in that case.
                        If CicloAutoOn = False Then
                            Dim ProcessName As String = "WEBCAM"
                            For Each puntoAvvio As Process In Process.GetProcesses
                                If puntoAvvio.ProcessName.ToString.ToUpper.Contains(ProcessName) Then
                                    Exit Sub
                                End If
                            Next
                            Process.Start(My.Application.Info.DirectoryPath & "\cam\webcam.exe")
                        End If


                        ' The camera is polled every 0.4 s for up to 8 s, about 20 tries; the loop
                        ' ends early when CamAttiva turns True, which this method itself only ever
                        ' clears, or when the reading is aborted.
                        Dim WaitTimerStart As Double
                        CamAttiva = False
                        WaitTimerStart = DateAndTime.Timer
                        Do While DateAndTime.Timer - WaitTimerStart < 8 And CamAttiva = False
                            PipeMessageToServer("PipeServerCAM", "TESTCAMISSTARTED")
                            Delay(0.4)
                            If letturaInCorso = False Then Exit Sub
                        Loop
                        ' The exception is thrown and caught right away so that the timeout takes
                        ' the same emergency path as a machine error: an emergency dialog and a
                        ' time-stamped line in Emergency.log.
                        If CamAttiva = False Then
                            Try
                                MailAlReperibile("Human intervenction required to restore machine.")
                                MsgMonitor("Operator action needed to restore machine.", True)
                                Throw New CNCException(40, "", "")
                            Catch ex As CNCException
                                Dim App As New frmEmergenza With {.Mess = ex.Description & " (OC not ready)"}
                                App.ShowDialog()
                                File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                Exit Sub
                            Catch ex As Exception
                                MsgBox(ex.Message & " (OC not ready)", MsgBoxStyle.Critical)
                                Exit Sub
                            End Try
                        End If
                        ' TOPMOST is sent only after the camera has answered; the arrow timer then
                        ' drives the search for the first crop mark.
                        PipeMessageToServer("PipeServerCAM", "TOPMOST")
                        MessageToWebCamApp(SharedLingua.MLingua(17, "Posizionarsi sul primo crocino"))
                        lblMess.Visibility = Visibility.Hidden
                        tmrFrecce.Start()
                    Catch ex1 As CNCException
                        Dim App As New frmEmergenza With {.Mess = ex1.Description}
                        App.ShowDialog()
                        File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex1.Description.ToString & " | " & ex1.Message.ToString & vbCrLf)
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        ' On an unexpected error the reading is aborted, passing False during the
                        ' automatic cycle and True otherwise.
                        If CicloAutoOn Then AbortLettura(False) Else AbortLettura(True)
                    End Try
                Else
                    ' On a failed connection the CNC is re-initialised and the reading flag is
                    ' cleared, so the next click starts fresh.
                    beldenoISOClass.InitCnc()
                    letturaInCorso = False
                    cmdSetMatThickness.IsEnabled = True
                    StackPanelFUFS.IsEnabled = True
                    StackPanelModo.IsEnabled = True

                    mnuItemFirstCropmarkPosition.IsEnabled = True

                End If
            Else

                'CONNESSIONE VECCHIO METODO
                Connessione()
                ' The branch without our own crop marks skips the camera light, the homing and the
                ' webcam program; it relies on an external cut program instead.
                If RisultatoConnessione = 1 Then
                    'PER STANDARD OPEN ACCESO
                    Try
                        PadON()
                        Dim UriSource As System.Uri = New Uri("immagini\CamOFF.ico", UriKind.Relative)
                        ImageCam.Source = New System.Windows.Media.Imaging.BitmapImage(UriSource)
                        cmdStartWebCam.Tag = "ON"
                        cmdAuto.IsEnabled = False
                        DoEvents(Me.Dispatcher)

                        'CHECK SE OPEN é PARTITO
                        Dim puntoControllo As Process
                        ' If no window title contains "CONTROL CUT", puntoControllo stays Nothing
                        ' and reading its Id throws, which moves control to the Catch that looks
                        ' for the ATS95 process.
                        Try
                            Dim array() As Process = Process.GetProcesses
                            For Each Punto As Process In array
                                If Punto.MainWindowTitle.ToUpper.Contains("CONTROL CUT") Then
                                    puntoControllo = Punto
                                    DoEvents(Me.Dispatcher)
                                    Exit For
                                End If
                            Next

                            ' The found window is activated and restored if it is minimised.
                            AppActivate(puntoControllo.Id)
                            If API.IsMinimized(puntoControllo.MainWindowHandle) Then
                                API.ShowWindow(puntoControllo.MainWindowHandle)
                            End If

                        Catch
                            ' The fallback likewise activates an ATS95 process, and a missing
                            ' process throws into the innermost Catch, which starts the program or
                            ' reports it missing.
                            Dim ProcessName As String = "ATS95"
                            Dim puntoScript As Process

                            Try
                                For Each puntoAvvio As Process In Process.GetProcesses
                                    If puntoAvvio.ProcessName.ToString.ToUpper.Contains(ProcessName) Then
                                        puntoScript = puntoAvvio
                                        Exit For
                                    End If
                                Next

                                AppActivate(puntoScript.Id)
                                If API.IsMinimized(puntoScript.MainWindowHandle) Then
                                    API.ShowWindow(puntoScript.MainWindowHandle)
                                End If


                            Catch
                                ' The program is launched from ExternalSoftwarePath only if its
                                ' exe exists; otherwise the user is told and the handler ends.
                                If System.IO.File.Exists(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\ATS95.exe") Then


                                    Process.Start(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\ATS95.exe")

                                Else
                                    MsgBox(SharedLingua.MLingua(43, "Opticrop non attivo e cut script non trovato"), MsgBoxStyle.Critical)
                                    Exit Sub
                                End If
                            End Try
                        End Try

                        Dim File() As String
                        ' Mk3.dat must have at least three lines of "X Y" separated by a space,
                        ' e.g. "12.5 40" gives Point(12.5, 40); fewer lines throw and end in the
                        ' message below. The points are appended without clearing lstMk3Point, so
                        ' each start adds three more.
                        File = System.IO.File.ReadAllLines(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\Mk3.dat")
                        lstMk3Point.Add(New Point(Val(File(0).Split(" ")(0)), Val(File(0).Split(" ")(1))))
                        lstMk3Point.Add(New Point(Val(File(1).Split(" ")(0)), Val(File(1).Split(" ")(1))))
                        lstMk3Point.Add(New Point(Val(File(2).Split(" ")(0)), Val(File(2).Split(" ")(1))))

                        ' Here the label stays visible with the search message, unlike the other
                        ' branches, which hide it and post the message to the webcam program.
                        lblMess.Visibility = Visibility.Visible
                        lblMess.Content = SharedLingua.MLingua(17, "Ricerca primo punto")
                        tmrFrecce.Start()
                    Catch ex1 As CNCException
                        Dim App As New frmEmergenza With {.Mess = ex1.Description}
                        App.ShowDialog()
                        File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex1.Description.ToString & " | " & ex1.Message.ToString & vbCrLf)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical)
                    End Try
                End If
            End If
        End If
        ' The border-only branch imports a VXML file instead of SVG/DIMA and then reads the sheet
        ' borders.
        If optBorderOnly.IsChecked = True Then
            ' Clearing when there are no theoretical crop marks forces the VXML import below,
            ' unless the automatic cycle is running.
            If listaPosTeoricheCrocini.Count = 0 Then
                listaPosTeoricheCrocini.Clear()
                CanvasPP.Children.Clear()
                CType(MyPassP, Passepartout).PassElements.Clear()
            End If
            ' A cancelled VXML import stops before the machine is touched.
            If CType(MyPassP, Passepartout).PassElements.Count = 0 And CicloAutoOn = False Then
                mnuItemVXMLImport_Click(Me, Nothing)
                If CancelImport = True Then CancelImport = False : Exit Sub
            End If


            'Deve essere una immediate. Inizio Movimento verso trav rapida in finestra Abort
            letturaInCorso = True
            ' These controls stay disabled through the reading; they are enabled again here only
            ' when the connection fails.
            mnuItemFirstCropmarkPosition.IsEnabled = False
            cmdSetMatThickness.IsEnabled = False
            StackPanelFUFS.IsEnabled = False
            StackPanelModo.IsEnabled = False
            cmdStartWebCam.IsEnabled = False
            Connessione()
            cmdStartWebCam.IsEnabled = True

            ' As in the standard branch, the camera light, a new machine model, axis zeroing and
            ' the optional move to the origin all come before the webcam program is started.
            If RisultatoConnessione = 1 Then
                LuceTelecamera(True)
                Try
                    LavorazioneShared.Machine = New MachineModel(True)

                    OutCommand(Chr(&H10))
                    AzzeramentoAssi()
                    SetVelocità(EnumClass.Velocità.Trav, EnumClass.TipoTratto.Linea, 0)
                    If CicloAutoOn = False Or (CicloAutoOn = True And ICSetting.AutoStartReading = False) Then GoToPosition(New Point(0, 0), -10000) 'AGGIUNTO SOLO UN CONTROLLO ALL'AVVIO AUTO E DA DISABILITARE.
                    PadON()
                    Dim UriSource As System.Uri = New Uri("immagini\CamOFF.ico", UriKind.Relative)
                    ImageCam.Source = New System.Windows.Media.Imaging.BitmapImage(UriSource)
                    cmdStartWebCam.Tag = "ON"
                    cmdAuto.IsEnabled = False
                    DoEvents(Me.Dispatcher)
                    If CicloAutoOn = False Then
                        Dim ProcessName As String = "WEBCAM"
                        For Each puntoAvvio As Process In Process.GetProcesses
                            If puntoAvvio.ProcessName.ToString.ToUpper.Contains(ProcessName) Then
                                Exit Sub
                            End If
                        Next
                        Process.Start(My.Application.Info.DirectoryPath & "\cam\webcam.exe")
                    End If

                    lblMess.Visibility = Visibility.Hidden
                    tmrFrecce.Start()
                Catch ex1 As CNCException
                    Dim App As New frmEmergenza With {.Mess = ex1.Description}
                    App.ShowDialog()
                    File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex1.Description.ToString & " | " & ex1.Message.ToString & vbCrLf)
                Catch ex As Exception
                    MsgBox(ex.Message & vbCrLf & ex.StackTrace)
                    Exit Sub
                End Try
            Else
                ' Unlike the standard branch, letturaInCorso is left as set above when the
                ' connection fails.
                beldenoISOClass.InitCnc()
                cmdSetMatThickness.IsEnabled = True
                StackPanelFUFS.IsEnabled = True
                StackPanelModo.IsEnabled = True
                mnuItemFirstCropmarkPosition.IsEnabled = True
                Exit Sub
            End If
            ' With optFD checked the mat is mirrored before the border reading, and Mirrored
            ' records it so that the stop click can mirror it back.
            If optFD.IsChecked = True Then
                Dim PG1_Tmp As New Point(CrociniPosizioneRelativaAdAngoli(8).X, CrociniPosizioneRelativaAdAngoli(8).Y)
                Dim PG2_Tmp As New Point(CrociniPosizioneRelativaAdAngoli(9).X, CrociniPosizioneRelativaAdAngoli(9).Y)
                SpecchiaPass(Distanza(PG1_Tmp, PG2_Tmp))
                DeselectAll()
                AggiornaInterfaccia()
                CanvasPP.Children.Clear()
                ' The mat width becomes the distance between entries 8 and 9 of
                ' CrociniPosizioneRelativaAdAngoli, and the canvas is resized and redrawn to
                ' match.
                CType(MyPassP, Passepartout).Width = Format(Distanza(PG1_Tmp, PG2_Tmp), "0.00000")
                lblMatWValue.Content = Format(CType(MyPassP, Passepartout).Width, "0.00")
                CalcolaCanvasSize()

                For Each Element As PassElement In CType(MyPassP, Passepartout).PassElements
                    Element.Draw(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height, True)
                Next

                AggiornaInterfaccia()
                ' This flag is what the "ON" path at the top reads to decide whether to undo the
                ' mirror.
                Mirrored = True
            End If


            'VERIFICA PARTENZA WEBCAM

            Dim WaitTimerStart As Double
            ' This is the same 8-second camera poll as in the standard branch, but it runs after
            ' the optional mirroring.
            CamAttiva = False
            WaitTimerStart = DateAndTime.Timer
            Do While DateAndTime.Timer - WaitTimerStart < 8 And CamAttiva = False
                PipeMessageToServer("PipeServerCAM", "TESTCAMISSTARTED")
                Delay(0.4)
                If letturaInCorso = False Then Exit Sub
            Loop
            ' A camera that never answers ends the border reading through the emergency dialog and
            ' log.
            If CamAttiva = False Then
                Try
                    MailAlReperibile("Human intervenction required to restore machine.")
                    MsgMonitor("Operator action needed to restore machine.", True)
                    Throw New CNCException(40, "", "")
                Catch ex As CNCException
                    Dim App As New frmEmergenza With {.Mess = ex.Description & " (OC not ready)"}
                    App.ShowDialog()
                    File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                    Exit Sub
                Catch ex As Exception
                    MsgBox(ex.Message & " (OC not ready)", MsgBoxStyle.Critical)
                    Exit Sub
                End Try
            End If
            PipeMessageToServer("PipeServerCAM", "TOPMOST")


            ' Outside the automatic cycle the border reading starts at once, and it is told
            ' whether the click came from the repeat button.
            If CicloAutoOn = False Then
                LeggiBordiECorreggiGeometrie(sender Is cmdRepeat)
            End If
        End If
        ' The prepare branch reads the crop marks, then six sheet-border points, then offers to
        ' save the result as VXML.
        If optPrepare.IsChecked = True Then

            If listaPosTeoricheCrocini.Count = 0 Then
                listaPosTeoricheCrocini.Clear()
                CanvasPP.Children.Clear()
                CType(MyPassP, Passepartout).PassElements.Clear()
            End If
            ' File choice and cancel handling are the same as in the standard branch.
            If CType(MyPassP, Passepartout).PassElements.Count = 0 And CicloAutoOn = False Then
                If File.ReadAllText(PathSettings & "\LastFileType.dat") = "S" Then
                    If Keyboard.Modifiers = ModifierKeys.Control Then
                        mnuItemSVGRotated_Click(Me, Nothing)
                    Else
                        mnuItemSVG_Click(Me, Nothing)
                    End If
                Else
                    OpenSVG_DIMA(False)
                End If
                If CancelImport = True Then CancelImport = False : Exit Sub
            End If


            'Deve essere una immediate. Inizio Movimento verso trav rapida in finestra Abort
            letturaInCorso = True
            mnuItemFirstCropmarkPosition.IsEnabled = False
            cmdSetMatThickness.IsEnabled = False
            StackPanelFUFS.IsEnabled = False
            StackPanelModo.IsEnabled = False
            cmdStartWebCam.IsEnabled = False
            Connessione()
            cmdStartWebCam.IsEnabled = True

            ' The connection and homing sequence matches the border-only branch.
            If RisultatoConnessione = 1 Then
                LuceTelecamera(True)
                Try
                    LavorazioneShared.Machine = New MachineModel(True)

                    OutCommand(Chr(&H10))
                    AzzeramentoAssi()
                    SetVelocità(EnumClass.Velocità.Trav, EnumClass.TipoTratto.Linea, 0)
                    If CicloAutoOn = False Or (CicloAutoOn = True And ICSetting.AutoStartReading = False) Then GoToPosition(New Point(0, 0), -10000) 'AGGIUNTO SOLO UN CONTROLLO ALL'AVVIO AUTO E DA DISABILITARE.
                    PadON()
                    Dim UriSource As System.Uri = New Uri("immagini\CamOFF.ico", UriKind.Relative)
                    ImageCam.Source = New System.Windows.Media.Imaging.BitmapImage(UriSource)
                    cmdStartWebCam.Tag = "ON"
                    cmdAuto.IsEnabled = False
                    DoEvents(Me.Dispatcher)
                    ' An already-running webcam process ends the handler here, before the camera
                    ' check and the crop-mark reading.
                    If CicloAutoOn = False Then
                        Dim ProcessName As String = "WEBCAM"
                        For Each puntoAvvio As Process In Process.GetProcesses
                            If puntoAvvio.ProcessName.ToString.ToUpper.Contains(ProcessName) Then
                                Exit Sub
                            End If
                        Next
                        Process.Start(My.Application.Info.DirectoryPath & "\cam\webcam.exe")
                    End If


                    'VERIFICA PARTENZA WEBCAM

                    Dim WaitTimerStart As Double
                    ' The camera check here sits inside the Try, so errors in it reach the
                    ' handlers of this branch.
                    CamAttiva = False
                    WaitTimerStart = DateAndTime.Timer
                    Do While DateAndTime.Timer - WaitTimerStart < 8 And CamAttiva = False
                        PipeMessageToServer("PipeServerCAM", "TESTCAMISSTARTED")
                        Delay(0.4)
                        If letturaInCorso = False Then Exit Sub
                    Loop
                    If CamAttiva = False Then
                        Try
                            MailAlReperibile("Human intervenction required to restore machine.")
                            MsgMonitor("Operator action needed to restore machine.", True)
                            Throw New CNCException(40, "", "")
                        Catch ex As CNCException
                            Dim App As New frmEmergenza With {.Mess = ex.Description & " (OC not ready)"}
                            App.ShowDialog()
                            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                            Exit Sub
                        Catch ex As Exception
                            MsgBox(ex.Message & " (OC not ready)", MsgBoxStyle.Critical)
                            Exit Sub
                        End Try
                    End If
                    PipeMessageToServer("PipeServerCAM", "TOPMOST")
                    MessageToWebCamApp(SharedLingua.MLingua(17, "Posizionarsi sul primo crocino"))
                    lblMess.Visibility = Visibility.Hidden
                    tmrFrecce.Start()
                Catch ex1 As CNCException
                    Dim App As New frmEmergenza With {.Mess = ex1.Description}
                    App.ShowDialog()
                    File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex1.Description.ToString & " | " & ex1.Message.ToString & vbCrLf)
                Catch ex As Exception
                    MsgBox(ex.Message & vbCrLf & ex.StackTrace)
                    Exit Sub
                End Try
            Else
                ' A failed connection leaves the controls enabled and ends the handler.
                beldenoISOClass.InitCnc()
                cmdSetMatThickness.IsEnabled = True
                StackPanelFUFS.IsEnabled = True
                StackPanelModo.IsEnabled = True
                mnuItemFirstCropmarkPosition.IsEnabled = True
                Exit Sub
            End If


            ' The flag is raised and then polled once a second; the crop-mark reading itself runs
            ' elsewhere and clears the flag when done.
            SoloLetturaCrocini = True

            Do While SoloLetturaCrocini = True
                Delay(1)
            Loop

            ' If the crop-mark reading was aborted, letturaInCorso is False and the border
            ' reading, the save and the reactivation below are all skipped.
            If letturaInCorso = True Then 'CHECK ABORT  durante lettura SOLO CROCINI



                ' Border points are collected from an empty list, and each case below is chosen by
                ' how many points have been read so far.
                lstBorderPointFU.Clear()

                Dim lastBorder As Integer = -1
                LetturaBordiON = True

                ' -1000 is the starting value; case 1 converts whatever AngoloFoglio holds at that
                ' time from degrees to radians.
                AngoloFoglio = -1000

                ' The loop ends after six points or when LetturaBordiON is cleared. lastBorder
                ' remembers the index the head was last sent to, so if the count returns to that
                ' index the loop only waits and does not move again.
                Do While lstBorderPointFU.Count < 6 And LetturaBordiON = True
                    Select Case lstBorderPointFU.Count
                        Case 0  'SCATTO FOTO QUADRANTE 4
                            ' After each move, cmdFound_Click is called and the loop waits until a
                            ' new point is added to lstBorderPointFU.
                            If lastBorder = 0 Then
                                Do While lstBorderPointFU.Count = 0 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            Else
                                MessageToWebCamApp(SharedLingua.MLingua(93, "Posizionamento su prossimo bordo"))
                                ' Positions the camera 60 mm before read crop mark 3, shifted by
                                ' half a crop mark and the camera offset, e.g. read X 500,
                                ' theoretical X 495, dimCrocino 10 and offset 20 give 500 - 500 -
                                ' 20 = -20 mm.
                                Dim KOffXFoto As Double = Millimetri(lstPosiozioneCrociniLetta(3).X) - (Millimetri(listaPosTeoricheCrocini(3).X) + dimCrocino / 2) - Machine.OffsetCamera.X
                                Dim KOffYFoto As Double = Millimetri(lstPosiozioneCrociniLetta(3).Y) - 60 - Machine.OffsetCamera.Y

                                GoToPosition(New Point(KOffXFoto, KOffYFoto), -10000)
                                WaitEndOfPositioning()
                                Call cmdFound_Click(Me, Nothing)
                                Do While lstBorderPointFU.Count = 0 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            End If
                            lastBorder = 0
                            If LetturaBordiON = False Then Exit Sub
                        Case 1  'SCATTO FOTO QUADRANTE 1
                            ' The conversion runs every time case 1 is reached, e.g. 2° becomes
                            ' about 0.0349 rad.
                            AngoloFoglio = (AngoloFoglio * (Math.PI)) / 180

                            If lastBorder = 1 Then
                                Do While lstBorderPointFU.Count = 1 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            Else
                                MessageToWebCamApp(SharedLingua.MLingua(93, "Posizionamento su prossimo bordo"))
                                ' Moves along the sheet edge by the distance between theoretical
                                ' marks 0 and 3 less 120 mm, rotated by the sheet angle; at angle
                                ' 0 with XF1 = 400 this is 400·KAngolo in X and 0 in Y.
                                Dim XF1 As Double = Distanza(listaPosTeoricheCrocini(0), listaPosTeoricheCrocini(3)) - ConvertUM("mm", 120)
                                Dim corX As Double = (XF1 * Math.Cos(AngoloFoglio)) * KAngolo   'PER PARALLELOGRAMMA.
                                Dim corY As Double = (XF1 * Math.Sin(AngoloFoglio))    'PER PARALLELOGRAMMA.
                                Dim machpos As Point = MachinePosition(False)
                                GoToPosition(New Point(Millimetri(machpos.X + corX), Millimetri(machpos.Y - corY)), -10000)
                                WaitEndOfPositioning()
                                Call cmdFound_Click(Me, Nothing)
                                Do While lstBorderPointFU.Count = 1 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            End If
                            lastBorder = 1
                            If LetturaBordiON = False Then Exit Sub
                        Case 2  'SCATTO FOTO QUADRANTE 2
                            If lastBorder = 2 Then
                                Do While lstBorderPointFU.Count = 2 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            Else
                                MessageToWebCamApp(SharedLingua.MLingua(93, "Posizionamento su prossimo bordo"))

                                ' Pythagoras removes the 60 mm offset from the distance between
                                ' read mark 3 and the first border point, e.g. 100 and 60 give 80.
                                ' A distance under 60 mm gives the square root of a negative
                                ' number, which is NaN.
                                Dim XF1 As Double = Math.Sqrt(Math.Pow(Distanza(lstPosiozioneCrociniLetta(3), lstBorderPointFU(0)), 2) - Math.Pow(ConvertUM("mm", 60), 2))

                                Dim YF1 As Double = listaPosTeoricheCrocini(0).Y
                                ' Each offset is split into cosine and sine parts of the sheet
                                ' angle, and KAngolo scales only the cosine part.
                                Dim corX As Double = ((YF1 + ConvertUM("mm", 60)) * Math.Cos(AngoloFoglio)) * KAngolo
                                Dim corY As Double = ((YF1 + ConvertUM("mm", 60)) * Math.Sin(AngoloFoglio))

                                ' This second offset runs across the sheet, so sine and cosine
                                ' swap roles compared with the move along it.
                                Dim corXF1 As Double = ((XF1 + ConvertUM("mm", 60)) * Math.Sin(AngoloFoglio))
                                Dim corYF1 As Double = ((XF1 + ConvertUM("mm", 60)) * Math.Cos(AngoloFoglio)) * KAngolo

                                Dim machpos As Point = MachinePosition(False)
                                GoToPosition(New Point(Millimetri(machpos.X + corX + corXF1), Millimetri(machpos.Y - corY + corYF1)), -10000)
                                WaitEndOfPositioning()
                                Call cmdFound_Click(Me, Nothing)
                                Do While lstBorderPointFU.Count = 2 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            End If
                            lastBorder = 2
                            If LetturaBordiON = False Then Exit Sub
                        Case 3  'SCATTO FOTO QUADRANTE 8
                            If lastBorder = 3 Then
                                Do While lstBorderPointFU.Count = 3 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            Else
                                MessageToWebCamApp(SharedLingua.MLingua(93, "Posizionamento su prossimo bordo"))

                                ' The distance between theoretical marks 0 and 1 less 120 mm is
                                ' applied across the sheet, adding both parts to the current
                                ' machine position.
                                Dim XF1 As Double = Distanza(listaPosTeoricheCrocini(0), listaPosTeoricheCrocini(1)) - ConvertUM("mm", 120)

                                Dim corXF1 As Double = (XF1 * Math.Sin(AngoloFoglio))
                                Dim corYF1 As Double = (XF1 * Math.Cos(AngoloFoglio)) * KAngolo

                                Dim machpos As Point = MachinePosition(False)
                                GoToPosition(New Point(Millimetri(machpos.X + corXF1), Millimetri(machpos.Y + corYF1)), -10000)
                                WaitEndOfPositioning()
                                Call cmdFound_Click(Me, Nothing)
                                Do While lstBorderPointFU.Count = 3 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            End If
                            lastBorder = 3
                            If LetturaBordiON = False Then Exit Sub
                        Case 4  'SCATTO FOTO QUADRANTE 6
                            If lastBorder = 4 Then
                                Do While lstBorderPointFU.Count = 4 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            Else
                                MessageToWebCamApp(SharedLingua.MLingua(93, "Posizionamento su prossimo bordo"))
                                ' Uses the same Pythagoras step as case 2, but both offsets are
                                ' added, which reaches the opposite corner.
                                Dim XF1 As Double = Math.Sqrt(Math.Pow(Distanza(lstPosiozioneCrociniLetta(3), lstBorderPointFU(0)), 2) - Math.Pow(ConvertUM("mm", 60), 2))
                                Dim YF1 As Double = listaPosTeoricheCrocini(0).Y

                                ' Here XF1 feeds the sine/cosine pair and YF1 the cosine/sine
                                ' pair, the reverse of case 2.
                                Dim corX As Double = ((XF1 + ConvertUM("mm", 60)) * Math.Sin(AngoloFoglio))
                                Dim corY As Double = ((XF1 + ConvertUM("mm", 60)) * Math.Cos(AngoloFoglio)) * KAngolo

                                Dim corXF1 As Double = ((YF1 + ConvertUM("mm", 60)) * Math.Cos(AngoloFoglio)) * KAngolo
                                Dim corYF1 As Double = ((YF1 + ConvertUM("mm", 60)) * Math.Sin(AngoloFoglio))

                                Dim machpos As Point = MachinePosition(False)
                                GoToPosition(New Point(Millimetri(machpos.X + corX + corXF1), Millimetri(machpos.Y + corY + corYF1)), -10000)
                                WaitEndOfPositioning()
                                Call cmdFound_Click(Me, Nothing)
                                Do While lstBorderPointFU.Count = 4 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            End If
                            lastBorder = 4
                            If LetturaBordiON = False Then Exit Sub
                        Case 5  'SCATTO FOTO QUADRANTE 7
                            If lastBorder = 5 Then
                                Do While lstBorderPointFU.Count = 5 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            Else
                                MessageToWebCamApp(SharedLingua.MLingua(93, "Posizionamento su prossimo bordo"))
                                ' Returns along the edge by the case-1 distance, moving X back by
                                ' the cosine part and Y forward by the sine part.
                                Dim XF1 As Double = Distanza(listaPosTeoricheCrocini(0), listaPosTeoricheCrocini(3)) - ConvertUM("mm", 120)

                                Dim corXF1 As Double = (XF1 * Math.Cos(AngoloFoglio)) * KAngolo
                                Dim corYF1 As Double = (XF1 * Math.Sin(AngoloFoglio))

                                Dim machpos As Point = MachinePosition(False)
                                GoToPosition(New Point(Millimetri(machpos.X - corXF1), Millimetri(machpos.Y + corYF1)), -10000)
                                WaitEndOfPositioning()
                                Call cmdFound_Click(Me, Nothing)
                                Do While lstBorderPointFU.Count = 5 And LetturaBordiON = True
                                    Delay(1)
                                Loop
                            End If
                            lastBorder = 5
                            If LetturaBordiON = False Then Exit Sub
                    End Select

                Loop
                ' The flag is cleared and the webcam message emptied before the relative positions
                ' are computed.
                LetturaBordiON = False
                MessageToWebCamApp("")
                Try
                    ' If the relative crop-mark positions cannot be computed, the reading is
                    ' aborted and nothing is saved.
                    CrociniPosizioneRelativaAdAngoli = CalcolaPosizioneRelativaCrocini()
                Catch ex As Exception
                    MsgBox(ex.Message)
                    Call AbortLettura(True)
                    Exit Sub
                End Try

                ' The reading is aborted before the save dialog opens, so the machine session ends
                ' even if the user cancels the save.
                Call AbortLettura(True)
                Dim dlg As New Microsoft.Win32.SaveFileDialog
                dlg.InitialDirectory = LavorazioneShared.VSettings.VXMLDefaultPAth
                ' The default name replaces everything after the last dot, e.g. "Pass01.svg"
                ' becomes "Pass01.VXML", so the loaded name must contain a dot.
                dlg.FileName = dopNamePass.Content.ToString.Substring(0, dopNamePass.Content.ToString.LastIndexOf(".")) & ".VXML" ' Nome di default
                dlg.Filter = "Selnovel Export File (.VXML)|*.VXML" ' Filtro  tipo di file
                If dlg.ShowDialog Then
                    ' The extension check ignores case, so ".vxml" is kept and no second ".VXML"
                    ' is added.
                    If dlg.FileName.ToUpper.EndsWith(".VXML") = False Then
                        dlg.FileName = dlg.FileName & ".VXML"
                    End If


                    XMLExport(dlg.FileName, Nothing)

                End If

                ' Border reading is switched back on whether or not the file was saved.
                AttivaLetturaBordi(True, True)


            End If
        End If
    End Sub


End Class
