' Runs the automatic cutting cycle. It picks the next project file either from a QR code read off
' the loaded sheet or from the repetition list, and it waits on the sheet loader. It then loads
' the project onto the canvas and, depending on settings, cuts at once, reads the sheet borders,
' or moves the camera to the first crop mark. CaricaSVGCicloAuto is the central path: it calls
' LetturaQrCode to identify the sheet, ScaricamentoFoglio to unload sheets, and TerminaCicloAuto
' on every abort or completion. Form-level state such as CicloAutoOn, NuovoCicloAvviato,
' LetturaQRinCorso, RiposizionamentoPerQRCode, DualSheet, LastProject and previousPathCiclo
' carries the cycle from one call to the next, and TerminaCicloAuto resets it. Loader and PLC
' waits poll in loops that pump the dispatcher, so the UI stays live and a stop can clear
' CicloAutoOn during a wait.
#Region "Imports"

Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports ImageCut.FunzioniMacchina
Imports VStudioClass
Imports VStudioClass.SharedLingua
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports _0_WPFLibrary.ModuliGraficaWPF.GestioneGruppi
#End Region

Partial Public Class MainWindow
    Inherits Window
#Region "Declarations"

#End Region

#Region "Fine Ciclo Auto, Inizio Ciclo Auto"

    ''' <summary>
    ''' Loads the next project for the automatic cycle and starts its alignment. When CaricaFoglio
    ''' is False the sheet is taken as already on the table, so the loader wait is skipped. Every
    ''' failure path either calls TerminaCicloAuto or exits with the cycle still on.
    ''' </summary>
    Private Sub CaricaSVGCicloAuto(CaricaFoglio As Boolean)
        ' FoglioSeparatore applies when the loader has no material code, and FoglioSeparatoreMDB
        ' applies when it has one. The extra sheet is only loaded before the first cycle has
        ' started, then unloaded straight away with M47.
        If (MatCodeCaricatore = "" And FeederConfig.FoglioSeparatore) Or (MatCodeCaricatore <> "" And FeederConfig.FoglioSeparatoreMDB) Then

            If Not NuovoCicloAvviato Then
                Dim rit As Integer = CaricamentoFoglio()
                ' CaricamentoFoglio returns 0 while the loader is still working. The loop repeats
                ' until it returns a non-zero code, and -1 or -2 abort the cycle.
                Do While rit = 0
                    rit = CaricamentoFoglio()
                    DoEvents(Me.Dispatcher)
                Loop
                If rit = -1 Or rit = -2 Then
                    'Emergenza o interruzione                        
                    TerminaCicloAuto("N")
                    Exit Sub
                End If
                ScaricamentoFoglio(True)
            End If
        End If
        Dim NewSVG As String = ""
        LavorazioneShared.Machine = New MachineModel(True)
        ' In sheet mode the project path comes from the QR code printed on the loaded sheet.
        ' Otherwise it comes from the first unfinished entry of lstCicloAutomatico.
        If ModoCicloAuto = EnumClass.ModoCicloAutomatico.Foglio Then
            LuceTelecamera(True)
            Dim Es As Integer

            If CaricaFoglio Then
                Es = CaricamentoFoglio()
                ' Aspetta caricamento foglio
                Do While Es = 0
                    Es = CaricamentoFoglio()
                    DoEvents(Me.Dispatcher)
                Loop
            Else
                ' A value of 1 lets the QR read go ahead as if a load had just succeeded.
                Es = 1
            End If

            If Not Es = -1 And Not Es = -2 Then

                Try
                    ' The flag is raised before the read. LetturaQrCode returns an empty string if
                    ' the flag is cleared while it waits for the photo, so an abort reaches this
                    ' method as an empty path.
                    LetturaQRinCorso = True
                    NewSVG = LetturaQrCode(RiposizionamentoPerQRCode)
                Catch ex As CNCException
                    Dim Mess As New frmEmergenza
                    Mess.Mess = ex.Description
                    Mess.ShowDialog()
                    IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbNewLine)

                    Exit Sub
                Catch ex As Exception
                    Dim msgErrore = New frmMessaggiCaricatore With {.Mess = ex.Message}
                    msgErrore.ApriPerEmergenza()
                    TerminaCicloAuto("N")
                    Exit Sub
                End Try

                ' An empty result means either no QR code or an aborted read. In the no-code case
                ' manual repositioning has already started, so the cycle stays on and waits.
                If NewSVG = "" Then Exit Sub


            Else
                'Interruzione o emergenza
                If Es = -2 Then '' INTERRUZIONE
                    ' Code -2 closes the cycle as FINISHED, while any other abort code closes it
                    ' as NOT FINISHED.
                    TerminaCicloAuto("C")

                Else '' EMERGENZA
                    TerminaCicloAuto("N")
                End If
                Exit Sub
            End If
        Else   'Modo ripetizione 
            'Cerca se esiste un files non ancora completato
            Dim posFilePrecedente As Integer
            ' The first entry with Qty greater than Done wins, so list order sets priority.
            ' Example: entries (Qty 3, Done 3) and (Qty 2, Done 0) select the second one.
            For i As Integer = 0 To lstCicloAutomatico.Count - 1
                If lstCicloAutomatico(i).Qty > lstCicloAutomatico(i).Done Then
                    NewSVG = lstCicloAutomatico(i).Path
                    posFilePrecedente = i
                    Exit For
                End If
            Next

            ' No pending entry means the list is complete. The machine parks, unloads the last
            ' sheet and closes the cycle as FINISHED.
            If NewSVG = "" Then
                'Tutti i files sono stati completati
                GoToParkPosition()
                ScaricamentoFoglio(True)
                TerminaCicloAuto("C")
            Else


                Dim Es As Integer
                Es = CaricamentoFoglio()
                ' Aspetta caricamento foglio
                Do While Es = 0
                    Es = CaricamentoFoglio()
                    DoEvents(Me.Dispatcher)
                Loop
                If Es = -1 Or Es = -2 Then
                    'Emergenza o interruzione                        
                    TerminaCicloAuto("N")
                    Exit Sub
                Else
                    ' DualSheet still holds the value set when the previous project was loaded, so
                    ' one loaded sheet counts as two pieces. Example: Qty 5, Done 4 becomes Done
                    ' 6, and that entry is no longer pending.
                    If DualSheet = True Then
                        lstCicloAutomatico(posFilePrecedente).Done += 2
                    Else
                        lstCicloAutomatico(posFilePrecedente).Done += 1
                    End If

                End If
            End If
        End If


        ' The waits above pump the dispatcher, so the cycle may have been stopped meanwhile.
        ' Nothing below runs unless CicloAutoOn is still set.
        If CicloAutoOn = True Then
            If optBorderOnly.IsChecked Then
                ' The border-mode compatibility check is only repeated when the project differs
                ' from the one loaded last time.
                If LastProject <> NewSVG Then
                    'Va fatta prima di CaricaSVG e dopo il caricamento del foglio (è chiamata al momento del start ciclo)
                    If Not CheckFilePerLetturaBordi(NewSVG) Then
                        Dim msgEmergenza = New frmMessaggiCaricatore With {.Mess = MLingua(89, "*Project list incompatible with border only mode")}
                        msgEmergenza.ApriPerEmergenza()
                        TerminaCicloAuto("N")
                        Exit Sub
                    End If
                End If
            End If

            ' On a project change, and only after the first cycle, the operator is asked to
            ' confirm a pause. Torretta(11, ...) is switched on for the length of the dialog, and
            ' a ReturnValue of -1 ends the cycle.
            If (LastProject <> NewSVG And FeederConfig.PausaCambioProgetto And Not NuovoCicloAvviato) Then


                Torretta(11, True)
                Dim msg = New frmMessaggiCaricatore With {.Mess = MLingua(80, "*Verify Break"), .PosizionaCambioTesta = True}
                msg.ApriPerWarning(True)
                Torretta(11, False)

                If msg.ReturnValue = -1 Then
                    TerminaCicloAuto("N")
                    Exit Sub
                End If
            End If
            'con il modo foglio si deve caricare prima il foglio e poi leggere il QR code

            'controllo del file se è ancora presente nel PC
            If Not IO.File.Exists(NewSVG) Then

                MsgBox(MLingua(76, "File not found"), vbExclamation)
                TerminaCicloAuto("N")
                Exit Sub
            End If


            'Carica file
            If NewSVG.ToUpper.EndsWith(".VXML") Or
            NewSVG.ToUpper.EndsWith(".SVG") Or NewSVG.ToUpper.EndsWith(".CF2") Or NewSVG.ToUpper.EndsWith(".XML") Or NewSVG.ToUpper.EndsWith(".DXF") Or NewSVG.ToUpper.EndsWith(".PDF") Then

                ' The extension test ignores case. LastProject is only updated once the format is
                ' accepted, so later project-change tests compare against a file that was really
                ' loaded.
                LastProject = NewSVG
                CanvasPP.Children.Clear()
                MyPassP.PassElements.Clear()
                MyPassP.Path = ""
                CalcolaCanvasSize()
                dopNamePass.Content = ""


                ' The checkbox value read here also decides how much the next repetition pass adds
                ' to Done.
                DualSheet = chkDualSheet.IsChecked

                ' VXML projects are imported and then rotated by code when RotatedSheet is set.
                ' Other formats receive RotatedSheet as a parameter. Dual-sheet mode loads through
                ' OpenSVG_DIMA whatever the file is.
                If Not DualSheet Then
                    If NewSVG.ToUpper.EndsWith(".VXML") Then
                        XMLImport(NewSVG)
                        If FeederConfig.RotatedSheet Then   ''questa variabile è attivata anche quando il foglio viene ruotato di 180 gradi
                            RuotaPass()
                            RicalcolaPosizioniTeoricheCrocini()
                        End If
                    Else
                        OpenSVG(FeederConfig.RotatedSheet, NewSVG)
                    End If
                Else
                    OpenSVG_DIMA(True)
                End If

                ''AL CARICAMENTO DEL PROGETTO NON HO ANCORA IL FOGLIO
                ''IN ASSOLUTO ED ALLORA PER OTTENERE LE COORDINATE DEI FORI SPOSTO DEI VALORI FITTIZI

                If listaPosTeoricheCrocini.Count = 0 And listaLetture.Count = 0 Then
                    'crea una lista di punti emulando quella dei fori per poter verificare le coordinate dopo avere acquisito le coordinate le lista verrà sovrascritta
                    Dim posFoglioFittiziaNew As New Point(ICSetting.PosizioneFoglioX, ICSetting.PosizioneFoglioY)
                    ' With no theoretical crop mark positions and no readings, there is nothing to
                    ' register against. The elements are therefore placed directly at the fixed
                    ' sheet position from ICSetting and the method returns before any crop-mark
                    ' search.
                    Dim ElementsTemp As New List(Of PassElement)
                    'in automatico elimino i crocini dalla lista
                    For i As Integer = 0 To MyPassP.PassElements.Count - 1
                        ' Elements with CutIndex -100 are the crop marks. They are left out, so
                        ' only the elements that are really cut are rebuilt.
                        If MyPassP.PassElements(i).CutIndex <> -100 Then
                            ElementsTemp.Add(MyPassP.PassElements(i))
                        End If
                    Next

                    MyPassP.PassElements.Clear()

                    For i As Integer = 0 To ElementsTemp.Count - 1
                        MyPassP.PassElements.Add(ElementsTemp(i))
                    Next


                    CanvasPP.Children.Clear()
                    MyPassP.Path = ""
                    dopNamePass.Content = ""

                    ' Each element is rebuilt with its geometry shifted by its own position plus
                    ' the sheet position. Example: an element at (10, 20) on a sheet at (100, 50)
                    ' ends up at (110, 70).
                    For Each pss As PassElement In MyPassP.PassElements

                        Dim m_CuttingIndex2 As List(Of Short) = New List(Of Short)
                        Dim m_CutType2 As List(Of EnumClass.TypeOfCut) = New List(Of EnumClass.TypeOfCut)
                        Dim m_CutCode2 As List(Of String) = New List(Of String)
                        ' The first aperture's CuttingGroup is kept aside and written back after
                        ' ReBuild, so the rebuilt element keeps its head position code.
                        Dim headPosCode As String = pss.Apertures(0).CuttingGroup

                        m_CuttingIndex2.Clear()
                        m_CutType2.Clear()
                        m_CutCode2.Clear()
                        ' Layer, cut type and tool code are gathered in aperture order and passed
                        ' to ReBuild in the same order.
                        For i As Integer = 0 To pss.ObjTemplate.pathgeo.count - 1
                            m_CuttingIndex2.Add(CShort(pss.Apertures(i).Layer))
                            m_CutType2.Add(pss.Apertures(i).CutType)
                            m_CutCode2.Add(pss.Apertures(i).UtensileCode)
                        Next

                        Dim t3 = CType(pss.ObjTemplate, _0_WPFLibrary.V000).PathGeo(0).Clone()
                        t3 = TrasformGeo.MoveToXY(t3, pss.Position.X + posFoglioFittiziaNew.X, pss.Position.Y + posFoglioFittiziaNew.Y)
                        Dim v3 As New _0_WPFLibrary.V000(New List(Of Windows.Media.PathGeometry) From {t3})
                        pss.ReBuild(v3.clone(False), m_CuttingIndex2, m_CutType2, m_CutCode2, True)
                        pss.Apertures(0).CuttingGroup = headPosCode
                    Next


                    If Not NewSVG.ToUpper.EndsWith(".VXML") Then
                        'se il foglio è un DIMA il rettangolo attorno al pass viene calcolato alla prima lettura-posizionamento
                        MyPassP.Width = Format(MyPassP.GetGlobalBounds().Width * 1.3, "0.00")
                        MyPassP.Height = Format(MyPassP.GetGlobalBounds().Height * 1.3, "0.00")
                        lblMatWValue.Content = MyPassP.Width
                        lblMatHValue.Content = MyPassP.Height
                    End If

                    CalcolaCanvasSize()

                    DoEvents(Me.Dispatcher)

                    ' With CutAfterReading, cutting starts at once through the same handlers as
                    ' the buttons. The local or the standard path is chosen by EnableLocalCutting.
                    If ICSetting.CutAfterReading Then
                        If ICSetting.EnableLocalCutting Then
                            cmdCutDir_Click(Me, Nothing)
                        Else
                            cmdCut_Click(Me, Nothing)
                        End If

                    End If

                    Exit Sub
                Else
                    ' This branch is the crop-mark route. Any previous reading is stopped, the
                    ' camera light is switched on and crop marks are not cut.
                    AbortLettura(False)
                    LuceTelecamera(True)
                    CutOutCropMarks = False

                    'perde il primo crocino
                    DoEvents(Me.Dispatcher)


                    ' CicloAutoOn is checked before and after starting the webcam, because each
                    ' DoEvents can let a stop command run.
                    If CicloAutoOn Then
                        cmdStartWebCam_Click(Me, Nothing)
                        DoEvents(Me.Dispatcher)
                    End If

                    If CicloAutoOn Then

                        If optBorderOnly.IsChecked Then


                            Try
                                ' LeggiBordiECorreggiGeometrie is passed True when the same file
                                ' is run again as in the previous cycle.
                                If Not (previousPathCiclo = NewSVG) Then
                                    LeggiBordiECorreggiGeometrie(False)
                                Else
                                    LeggiBordiECorreggiGeometrie(True)
                                End If

                                previousPathCiclo = NewSVG
                                Delay(SecondiRitardo)
                                DoEvents(Me.Dispatcher)

                                If Not CicloAutoOn Then Exit Sub

                            Catch ex As CNCException
                                Dim Mess As New frmEmergenza
                                Mess.Mess = ex.Description
                                Mess.ShowDialog()
                                IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbNewLine)

                                Exit Sub
                            Catch ex As Exception
                            End Try

                            DoEvents(Me.Dispatcher)
                            Exit Sub


                        Else

                            Try

                                ' A fresh machine model is read here for the camera offset used in
                                ' the target position below.
                                Dim Mymachine As New MachineModel(True)
                                Dim posFoglioFittiziaX As Double
                                Dim posFoglioFittiziaY As Double


                                ' For a new file, the target is the sheet position plus the first
                                ' theoretical crop mark (or the first mark of the first reading)
                                ' in millimetres, minus the camera offset, so the camera rather
                                ' than the tool lands over the mark. Example: sheet X 100, mark X
                                ' 30, offset X 50 gives a target X of 80.
                                If Not (previousPathCiclo = NewSVG) Then
                                    'crea una lista di punti emulando quella dei fori per poter verificare le coordinate dopo avere acquisito le coordinate le lista verrà sovrascritta

                                    If listaPosTeoricheCrocini.Count > 0 Then
                                        posFoglioFittiziaX = ICSetting.PosizioneFoglioX + Millimetri(listaPosTeoricheCrocini(0).X) - Mymachine.OffsetCamera.X
                                        posFoglioFittiziaY = ICSetting.PosizioneFoglioY + Millimetri(listaPosTeoricheCrocini(0).Y) - Mymachine.OffsetCamera.Y
                                    Else
                                        posFoglioFittiziaX = ICSetting.PosizioneFoglioX + Millimetri(listaLetture(0).CMList(0).X) - Mymachine.OffsetCamera.X
                                        posFoglioFittiziaY = ICSetting.PosizioneFoglioY + Millimetri(listaLetture(0).CMList(0).Y) - Mymachine.OffsetCamera.Y

                                    End If

                                Else
                                    ' For a repeated file, the last crop-mark position is read
                                    ' from lastCropMarkPosition.dat as "X;Y". The first field is
                                    ' X, the second is Y, and both are converted with Millimetri.
                                    posFoglioFittiziaX = Millimetri(Val(Split(System.IO.File.ReadAllText(PathSettings & "\lastCropMarkPosition.dat"), ";")(0)))
                                    posFoglioFittiziaY = Millimetri(Val(Split(System.IO.File.ReadAllText(PathSettings & "\lastCropMarkPosition.dat"), ";")(1)))
                                End If


                                'vettoriale, muove alla posizione teorica del crocino 
                                GoToPosition(New Point(posFoglioFittiziaX, posFoglioFittiziaY), -10000)
                                ' The move must finish before the delay and the crop-mark search,
                                ' otherwise the camera would look at a moving image.
                                WaitEndOfPositioning()

                            Catch ex As CNCException
                                Dim Mess As New frmEmergenza
                                Mess.Mess = ex.Description
                                Mess.ShowDialog()
                                IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbNewLine)

                                Exit Sub
                            Catch ex As Exception
                            End Try


                            ' The path is recorded after the move, so the next cycle with the same
                            ' file takes the saved crop-mark position.
                            previousPathCiclo = NewSVG

                            Delay(SecondiRitardo)
                            DoEvents(Me.Dispatcher)

                            If CicloAutoOn Then
                                ' The search of the first crop mark is handed to the cmdFound
                                ' handler, but only while the cycle is still on.
                                cmdFound_Click(Me, Nothing)
                                DoEvents(Me.Dispatcher)
                            Else
                                Exit Sub

                            End If


                            'trova il primo segno rileva Crocino            
                        End If
                    End If
                End If
            Else
                ' The # delimiters around the name make any leading or trailing spaces visible in
                ' the message.
                MsgBox("Invalid file format" & vbNewLine & "Filename:#" & NewSVG & "#", vbCritical)
                TerminaCicloAuto("N")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes the automatic cycle; a call does nothing when the cycle is not on. Mode "I", "C" or
    ''' "N" sets the recorded result, and any other mode leaves Result as it was. The method then
    ''' records the stop time in the history file, tells the PLC the cycle is off, re-enables the
    ''' controls and clears the cycle state.
    ''' </summary>
    Sub TerminaCicloAuto(mode As String)
        If CicloAutoOn Then


            mnuItemFirstCropmarkPosition.IsEnabled = True

            Select Case mode
                Case "I"
                    CurrentDatiCiclo.Result = "INTERRUPTED"
                Case "C"
                    CurrentDatiCiclo.Result = "FINISHED"
                Case "N"
                    CurrentDatiCiclo.Result = "NOT FINISHED"
            End Select

            CurrentDatiCiclo.StopDate = Now.ToShortDateString
            CurrentDatiCiclo.StopTime = Now.ToShortTimeString

            ' The history is read from disk each time, so the finished cycle is appended to
            ' whatever the file already holds.
            Dim WorkingHistory = WorkingCycleHistory.ReadXML
            WorkingHistory.ListaCicli.Add(CurrentDatiCiclo)
            WorkingHistory.WriteXML()

            Try
                ' A PLC that does not answer must not block the shutdown, so errors from CICLOOFF
                ' are ignored.
                CallTxCncNoEme("CICLOOFF" & vbCr, PlcResponse)
            Catch ex As Exception

            End Try

            cmdTerminaCiclo.IsEnabled = False
            cmdPausaCiclo.IsEnabled = False

            AbortLettura(True)

            StackPanelFUFS.IsEnabled = True
            StackPanelModo.IsEnabled = True
            DockPanelToggle.IsEnabled = True
            cmdStartWebCam.IsEnabled = True
            cmdReload.IsEnabled = True
            cmdRepeat.IsEnabled = True
            cmdAuto.IsEnabled = True
            cmdQR.IsEnabled = True
            cmddnList.IsEnabled = True
            cmdupList.IsEnabled = True
            cmdEditList.IsEnabled = True
            cmdPlusList.IsEnabled = True
            cmdMinusList.IsEnabled = True
            cmdConfigFeeder.IsEnabled = True
            dgrdLstLav.Items.Refresh()
            DoEvents(Me.Dispatcher)
            ' The flag file is deleted before the in-memory flags are cleared. CicloAutoOn is what
            ' the polling loops elsewhere check to stop.
            IO.File.Delete(PathSettings & "\CicloAuto.flg")
            CicloAutoOn = False
            NuovoCicloAvviato = False
            RiposizionamentoPerQRCode = False
            DualSheet = False

            'Azionamento del timer che spenge la pompa dopo XX ms dalla fine lavorazione
            StartTempoPompaOFF()
        End If
    End Sub

    ''' <summary>
    ''' Acquisisce un'immagine dalla webcam e ne decodifica il QR code
    ''' </summary>
    ''' <param name="PosizionamentoManuale">se True la posizione corrente della macchina viene memorizzata come posizione del QR code</param>
    ''' <returns>testo del QR code, stringa vuota se non letto</returns>
    Private Function LetturaQrCode(PosizionamentoManuale As Boolean) As String

        ' Any running process whose name contains WEBCAM, in any case, counts as the camera
        ' application. Only when none is found is cam\webcam.exe started.
        Dim Started As Boolean = False
        Dim processName As String = "WEBCAM"

        ' Check to see if process is already started
        For Each pr As Process In Process.GetProcesses

            If pr.ProcessName.ToString().ToUpper().Contains(processName) Then
                Started = True
                Exit For
            End If
        Next

        ' Start the process if not started
        If Not Started Then
            Process.Start(My.Application.Info.DirectoryPath & "\cam\webcam.exe")
        End If


        LavorazioneShared.Machine = New MachineModel(True)
        ' In automatic positioning the camera moves to the sheet origin plus the stored QR
        ' position, minus the camera offset. After manual repositioning the camera is already in
        ' place, so no move is made.
        If Not PosizionamentoManuale Then
            GoToPosition(New Point(ICSetting.PosizioneFoglioX + PosizioneQRCode.X - LavorazioneShared.Machine.OffsetCamera.X,
                                   ICSetting.PosizioneFoglioY + PosizioneQRCode.Y - LavorazioneShared.Machine.OffsetCamera.Y), -10000)
            WaitEndOfPositioning()
            Delay(SecondiRitardo)
        End If

        ' Outside the cycle the QR button shows the cancel icon and stays enabled, so the operator
        ' can stop the read.
        If Not CicloAutoOn Then
            imgCancelQR.Visibility = Visibility.Visible
            Dim urisrcQR = New Uri("immagini\qroff.ico", UriKind.Relative)
            ImageQR.Source = New System.Windows.Media.Imaging.BitmapImage(urisrcQR)

            cmdQR.IsEnabled = True
        End If

        ' The capture request passes the bitmap resolution to the camera application over a named
        ' pipe. AspettaFoto then waits for the picture.
        PipeMessageToServer("PipeServerCAM", "CAPTURE;" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
        AspettaFoto()
        Delay(SecondiRitardoFoto)

        ' If the read was cancelled while waiting for the photo, the method returns an empty
        ' string and decodes nothing.
        If Not LetturaQRinCorso Then Return ""

        MessageToWebCamApp(MLingua(57, "Analisi immagine QR code..."))


        cmdFound.IsEnabled = False
        Dim QrD As New QRCodeEncoderDecoderLibrary.QRDecoder()
        Dim srr As IO.FileStream
        ' The Finally block releases both the bitmap and the stream, so click.bmp is no longer
        ' locked when it is deleted below.
        srr = New IO.FileStream(My.Application.Info.DirectoryPath & "\cam\click.bmp", IO.FileMode.Open)
        Dim Img As System.Drawing.Bitmap = Nothing
        Dim snq As String = ""
        Try
            Img = New System.Drawing.Bitmap(srr)
            snq = QRCodeEncoderDecoderLibrary.QRDecoder.QRCodeResult(QrD.ImageDecoder(Img))
        Finally
            If Img IsNot Nothing Then Img.Dispose()
            srr.Flush()
            srr.Close()
            srr = Nothing
        End Try
        cmdFound.IsEnabled = True
        Delay(SecondiRitardo)
        IO.File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
        ' _LastQR.dat is overwritten on every read. The text sits between "QR Code read=" and "#",
        ' so an empty result shows as "QR Code read=#".
        IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\_LastQR.dat", "QR Code read=" & snq & "#")
        ' When no code is found, manual repositioning is started: the pad, Torretta(10, ...) and
        ' the arrow timer. RiposizionamentoPerQRCode is set so the next read stores the new
        ' position. The empty return leaves the cycle running and waiting.
        If snq.Trim = "" Then
            MessageToWebCamApp("!" & MLingua(58, "QRCode non trovato, posizionarsi manualmente."))
            PadON()
            cmdFound.IsEnabled = True
            Torretta(10, True)
            RiposizionamentoPerQRCode = True
            DoEvents(Me.Dispatcher)
            tmrFrecce.Start()
            Return ""
        Else
            LuceTelecamera(False)

            ' This is the inverse of the automatic-move formula, so the next automatic read
            ' returns to this spot. Example: machine X 180, sheet X 100, offset X 50 stores a QR
            ' position of 130, and the next move goes to 100 + 130 - 50 = 180.
            If PosizionamentoManuale Then
                PosizioneQRCode = New Point(Millimetri(MachinePosition(True).X) - ICSetting.PosizioneFoglioX + LavorazioneShared.Machine.OffsetCamera.X,
                                       Millimetri(MachinePosition(True).Y) - ICSetting.PosizioneFoglioY + LavorazioneShared.Machine.OffsetCamera.Y)
            End If

            RiposizionamentoPerQRCode = False
            imgCancelQR.Visibility = Visibility.Collapsed
            Dim urisrcQR = New Uri("immagini\qr.ico", UriKind.Relative)
            ImageQR.Source = New System.Windows.Media.Imaging.BitmapImage(urisrcQR)
            cmdQR.IsEnabled = True
            ' Line breaks are removed so the decoded text can be used directly as the project file
            ' path.
            snq = snq.Replace(vbCr, "").Replace(vbLf, "")

            If Not LetturaQRinCorso Then Return ""

            ' The flag is only cleared on a successful return, after a last check that the read
            ' was not cancelled during the delays.
            LetturaQRinCorso = False

            Return snq

        End If

    End Function


    ''' <summary>
    ''' Scarica il foglio in automatico e attende la risposta del PLC
    ''' </summary>
    ''' <param name="M47">se True invia il comando M47 prima dello scaricamento</param>
    Private Sub ScaricamentoFoglio(M47 As Boolean)

        ' A connection result other than 1 ends the cycle as NOT FINISHED before any command is
        ' sent.
        Connessione()

        If RisultatoConnessione <> 1 Then
            Dim msgEmergenza = New frmMessaggiCaricatore With {.Mess = "Unable to connect"}
            msgEmergenza.ApriPerEmergenza()
            TerminaCicloAuto("N")
            Exit Sub
        End If

        If M47 Then OutCommand("M47")
        OutCommand("|")
        ' PlcResponse is polled with "|" once per Delay(1) until, with "$" removed, it parses to a
        ' non-zero number. Because Val returns 0 for non-numeric text, an unreadable answer keeps
        ' the loop polling.
        Do While Val(PlcResponse.ToString.ToUpper.Replace("$", "")) = 0
            Delay(1)
            DoEvents(Me.Dispatcher)
            OutCommand("|")
        Loop

        ' -1 is the unload emergency and ends the cycle. Any other non-zero response counts as a
        ' completed unload.
        If Val(PlcResponse.ToString.ToUpper.Replace("$", "")) = -1 Then
            Dim msgEmergenza = New frmMessaggiCaricatore With {.Mess = MLingua(55, "Emergenza scaricamento")}
            msgEmergenza.ApriPerEmergenza()
            TerminaCicloAuto("N")
        End If

    End Sub

#End Region

End Class
