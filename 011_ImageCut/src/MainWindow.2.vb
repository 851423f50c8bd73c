Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports VStudioWDLL
Imports VStudioClass
Imports OC_Library
Imports OC_Library.NonAffineTransformDemo
Imports _0_WPFLibrary

Partial Public Class MainWindow
    Inherits Window

#Region "CommandBinding"

    ''' <summary>
    ''' Handles the button that reads crop marks and drives the whole registration. Depending on
    ''' module state it records a corner position, collects border points, stores a calibration
    ''' position, loads a job from a QR code, reads two, three or four marks and warps the job
    ''' geometry to them, works through several readings in turn, or queries the controller and
    ''' hands off to tmrCorcini. A missed mark exits with resume flags set, so the operator's next
    ''' click continues from the failed mark. The handler is also called directly with Nothing as
    ''' its arguments, so neither sender nor e may be relied on.
    ''' </summary>
    Private Sub cmdFound_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFound.Click
        ' A new parser is built on every click from the current settings, so settings changed
        ' between clicks apply to the next capture.
        Dim myparse As New OCBitmapParser(dimCrocino, TipoCrocino, RisoluzioneBMP, CRSettings.FastDetection, CRSettings.ReversedColor, sogliaNero, scartoNero, PixelTolleranzaRiconoscimentoQuadrato, PixelTolleranzaRiconoscimentoCerchio, AreaInquadrataMM, LavorazioneShared.VSettings.UM, LavorazioneShared.Machine.OffsetCamera)

        ' Torretta is called with (10, False) at the start of every click, before any branch is
        ' chosen, and with (10, True) on each missed mark below, before the operator retries.
        Torretta(10, False)

        ' Runs before the corner, border and calibration paths as well, since none of them exits
        ' before this point.
        StopTempoPompaOFF()

        ' Corner reading only records the head position; no capture or transform runs.
        If LetturaCornerON = True Then
            posM = MachinePosition()
            Exit Sub
        End If

        If LetturaBordiON = True Then
            Dim results = optPrepare.IsChecked
            ' IsChecked is a Nullable(Of Boolean). FU points are taken only while it is True and
            ' fewer than 6 exist. When it is False or Nothing, FD points are taken until there are
            ' 4. With both lists complete, the click does nothing further.
            If Not results.HasValue OrElse results.GetValueOrDefault() Then
                ' The outer test lets both True and Nothing through; this inner HasValue test is
                ' what sends Nothing on to the FD check. With True and FU already at 6 points,
                ' control also falls through to FD, so FD points are collected after the FU points
                ' are complete.
                If lstBorderPointFU.Count < 6 AndAlso results.HasValue Then
                    Delay(SecondiRitardo)
                    ' One border point is taken per click. BorderFound gets the tag of the list to
                    ' extend, and the handler returns at once, so the next click takes the next
                    ' point after the same SecondiRitardo wait.
                    BorderFound("FU")
                    Exit Sub
                End If
            End If
            If lstBorderPointFD.Count < 4 Then
                Delay(SecondiRitardo)
                BorderFound("FD")
                Exit Sub
            End If
        Else
            ' In calibration mode the click stores the current head position instead of capturing
            ' an image, confirms it with a message and closes the reading.
            If SettingFirstCropmarkPosition = True Then
                Dim pos = MachinePosition(True)
                ' Str always uses a period and puts a space before non-negative numbers, so the
                ' file reads like " 120.5; 80.25". The same format is written after each
                ' successful first mark.
                File.WriteAllText(LavorazioneShared.PathSettings & "\lastCropMarkPosition.dat", Str(pos.X) & ";" & Str(pos.Y))
                ' MsgBox is modal, so AbortLettura runs only after the operator confirms. The text
                ' is looked up by index in SharedLingua, with the literal passed alongside it, the
                ' same pattern every status message below uses.
                MsgBox(SharedLingua.MLingua(84, "*Calibration Done"), MsgBoxStyle.Information)
                ' AbortLettura gets True here whatever CicloAutoOn is, whereas each completed
                ' reading below passes False while the automatic cycle is on.
                AbortLettura(True)
                Exit Sub
            End If

            ' In QR mode the job file is identified by a QR code and loaded; with AutoStartReading
            ' the head is then sent to the first mark and this handler runs again to read the
            ' marks.
            If RiposizionamentoPerQRCode = True Then
                ' In the automatic cycle, the job comes from CaricaSVGCicloAuto and no QR code is
                ' read.
                If CicloAutoOn Then
                    CaricaSVGCicloAuto(False)
                    Exit Sub
                Else
                    ' Re-enabled before the QR read, so the button stays usable on every early
                    ' exit below, including a failed read, a missing file or an extension that is
                    ' not handled.
                    cmdFound.IsEnabled = True
                End If
                Dim QRCodeImportPath As String
                Try
                    ' LetturaQrCode returns the path of the job file to load. A CNCException from
                    ' it is treated as an emergency; any other exception shows its message and
                    ' ends the click before anything is loaded or closed.
                    QRCodeImportPath = LetturaQrCode(True)
                Catch ex As CNCException
                    Dim frm As New frmEmergenza()
                    frm.Mess = ex.Description
                    ' ShowDialog blocks until the operator closes the emergency form, so the log
                    ' line below is written, and its time taken, only after that.
                    frm.ShowDialog()
                    ' Each emergency appends one line to Emergency.log: short date, long time, " -
                    ' ", Description, " | ", Message, CRLF. AppendAllText creates the file when it
                    ' is missing.
                    IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                    Exit Sub
                Catch ex As Exception
                    ' Non-CNC errors from the QR read are only shown; the camera stays open
                    ' because ChiudiCamera has not run yet on this path.
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                    Exit Sub
                End Try

                ' The extension test is case-insensitive through ToUpper. Any other extension
                ' leaves the handler without loading a job.
                If (QRCodeImportPath.ToUpper.EndsWith(".VXML") Or QRCodeImportPath.ToUpper.EndsWith(".SVG") Or QRCodeImportPath.ToUpper.EndsWith(".CF2") Or QRCodeImportPath.ToUpper.EndsWith(".XML") Or QRCodeImportPath.ToUpper.EndsWith(".DXF") Or QRCodeImportPath.ToUpper.EndsWith(".PDF")) Then

                    ' The camera is closed and PadOFF runs before the existence check, so they
                    ' stay off even when the file is missing.
                    ChiudiCamera(False)
                    PadOFF()
                    ' A path that does not exist is dropped without a message: the handler goes on
                    ' to its Exit Sub with the camera closed and no job loaded.
                    If IO.File.Exists(QRCodeImportPath) = True Then
                        ' Only .VXML goes through XMLImport. .SVG, .CF2, .XML, .DXF and .PDF all
                        ' go through OpenSVG.
                        If (QRCodeImportPath.ToUpper.EndsWith(".VXML")) Then
                            XMLImport(QRCodeImportPath)
                        Else
                            OpenSVG(False, QRCodeImportPath)
                        End If


                        ' With AutoStartReading off, the job is loaded and Disconnessione(True)
                        ' ends the sequence. With it on, the webcam is started, the head is
                        ' positioned over the first theoretical mark and the handler calls itself
                        ' to do the reading.
                        If ICSetting.AutoStartReading = True Then
                            ' DoEvents is given the window's dispatcher so queued UI work can run
                            ' between these steps; the handler runs on the UI thread and would
                            ' otherwise hold it until the whole chain ends.
                            DoEvents(Me.Dispatcher)
                            ' The webcam is started by calling its click handler directly, with Me
                            ' as sender and Nothing for the event arguments.
                            cmdStartWebCam_Click(Me, Nothing)
                            DoEvents(Me.Dispatcher)
                            ' The head moves only after a fixed 2.8 s wait following the webcam
                            ' start.
                            Delay(2.8)
                            ' This Try reads listaPosTeoricheCrocini(0), so the loaded job must
                            ' provide at least one theoretical mark. With an empty list the index
                            ' error is absorbed by the empty Catch below, and the chain continues
                            ' without moving the head.
                            Try
                                Dim machine2 As New MachineModel(True)
                                ' The target puts the camera, not the tool, over the first
                                ' theoretical mark: sheet origin plus mark position minus camera
                                ' offset. Example: sheet X 100, mark X 20 and camera offset X 50
                                ' give 70. The camera offset is subtracted here and added back
                                ' when a capture becomes a table position (397).
                                Dim XMoveTo As Double = ICSetting.PosizioneFoglioX + listaPosTeoricheCrocini(0).X - machine2.OffsetCamera.X
                                Dim YMoveTo As Double = (ICSetting.PosizioneFoglioY + listaPosTeoricheCrocini(0).Y) - machine2.OffsetCamera.Y
                                ' XMoveTo and YMoveTo go to GoToPosition as computed, without the
                                ' Millimetri conversion the reading branches apply to their
                                ' targets.
                                GoToPosition(New Point(XMoveTo, YMoveTo))
                                WaitEndOfPositioning()
                            Catch ex As CNCException
                                Dim frm As New frmEmergenza()
                                frm.Mess = ex.Description
                                frm.ShowDialog()
                                IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                ' An emergency during the move ends the chain here, so the handler
                                ' is not called again and no marks are read on this click.
                                Exit Sub
                            Catch ex As Exception
                            End Try
                            ' Also reached after any non-CNC error in the move, because that Catch
                            ' is empty; the recursive call then starts the reading from wherever
                            ' the head stopped.
                            Delay(SecondiRitardo)
                            DoEvents(Me.Dispatcher)
                            ' The recursive call runs the whole handler again. It reaches the mark
                            ' reading only if RiposizionamentoPerQRCode is False by then;
                            ' otherwise it reads a QR code again.
                            cmdFound_Click(Me, Nothing)
                            ' When the inner call returns, this outer call only pumps the
                            ' dispatcher and exits; nothing after it uses the result of the inner
                            ' reading.
                            DoEvents(Me.Dispatcher)
                        Else
                            ' Disconnessione is called with True when the job has been loaded but
                            ' automatic reading is off.
                            Disconnessione(True)
                            DoEvents(Me.Dispatcher)
                        End If
                    End If
                    ' Every path of the QR branch ends here or earlier. A path whose extension is
                    ' not in the list skips this block and reaches the end of the handler with
                    ' nothing loaded.
                    Exit Sub
                End If
            Else

                ' This Try covers all mark reading. A CNCException that escapes the inner handlers
                ' shows the emergency form and is logged; any other error re-enables cmdFound,
                ' shows the message and aborts the reading.
                Try
                    ' When NostriCrocini is True, marks are captured and parsed in this handler.
                    ' When False, the controller is queried for its position and tmrCorcini takes
                    ' over the remaining steps.
                    If NostriCrocini = True Then
                        ' Nothing is read unless letturaInCorso is True. The flag is tested again
                        ' after each capture wait and each move below, so a stop during those
                        ' steps ends the click at the next test.
                        If letturaInCorso = True Then
                            ' The number of theoretical marks in the loaded job selects the
                            ' procedure: 2, 3 or 4 marks give one transform for the whole job. A
                            ' completed transform clears the list, so within the same click the
                            ' later Count tests fail and control moves on to the listaLetture
                            ' test.
                            If listaPosTeoricheCrocini.Count = 2 Then
                                VariabiliGlobali.frmI = Me

                                'Lettura primo Crocino
                                If ripartireDaSecondoCrocino = False Then
                                    ' Str puts a space before each number, so for a 1280 x 960
                                    ' image the request reads "CAPTURE; 1280; 960".
                                    PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                    ' The pipe message only asks PipeServerCAM for an image of
                                    ' RisoluzioneBMP size. AspettaFoto is the wait that follows,
                                    ' and parsing starts only after it returns and
                                    ' SecondiRitardoFoto has elapsed.
                                    Try
                                        ' letturaInCorso False after AspettaFoto means the reading
                                        ' was stopped during the wait. A CNCException shows the
                                        ' emergency form and is logged. Any other exception is
                                        ' ignored, and the parse below still runs.
                                        AspettaFoto()
                                        If letturaInCorso = False Then
                                            Exit Sub
                                        End If
                                    Catch ex As CNCException
                                        Dim frm As New frmEmergenza()
                                        frm.Mess = ex.Description
                                        frm.ShowDialog()
                                        IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                        Exit Sub
                                    Catch ex As Exception
                                    End Try
                                    ' SecondiRitardoFoto is the wait between the photo and its
                                    ' analysis; SecondiRitardo is the one used after moves and
                                    ' misses.
                                    Delay(SecondiRitardoFoto)
                                    ' Status texts go to the webcam application through
                                    ' MessageToWebCamApp; the ones sent on a miss start with "!".
                                    MessageToWebCamApp(SharedLingua.MLingua(19, "Analisi immagine acquisita primo crocino..."))
                                    ' cmdFound is disabled for the duration of ParseBitmap and
                                    ' re-enabled right after, so the button cannot start another
                                    ' reading while this image is parsed.
                                    cmdFound.IsEnabled = False

                                    ' ParseBitmap returns the mark's position in image pixels. The
                                    ' string passed is "1" here and "2", "3" and "4" for the later
                                    ' marks of the single-reading branches.
                                    posCrocino1 = myparse.ParseBitmap("1") 'Segnalazione crocino non trovato
                                    cmdFound.IsEnabled = True


                                    ' The parser's angle is copied after every parse, so the tilt
                                    ' test before the next move sees the mark that was just read.
                                    AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati

                                    ' posMacchina1 and posCrocino1 form one pair: RealPosition,
                                    ' the 1-2 angle and the stored table positions use them
                                    ' together, including on later clicks that resume at mark 2
                                    ' and keep the values from this click.
                                    posMacchina1 = MachinePosition()


                                    Dim machine As New MachineModel(True)
                                    Dim ptCrocinoReale = myparse.RealPosition(posMacchina1, posCrocino1)
                                    ' (0, 0) is treated as not found, so a mark detected at
                                    ' exactly pixel (0, 0) also counts as a miss.
                                    If posCrocino1.X = 0 And posCrocino1.Y = 0 Then
                                        ' File.Delete does nothing when click.bmp is already gone,
                                        ' so the repeated deletes on every path do not throw.
                                        File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                        MessageToWebCamApp("!" & SharedLingua.MLingua(20, "Primo crocino non trovato, ripetere lettura"))
                                        Torretta(10, True)
                                        Delay(SecondiRitardo)
                                        ' VerificaSeScartareFoglio is called after every miss,
                                        ' once the message and the Torretta call are done and,
                                        ' where used, the resume flags are set.
                                        VerificaSeScartareFoglio()
                                        ' No resume flag is set on a mark 1 miss, so the next
                                        ' click repeats mark 1 at wherever the head stands at that
                                        ' time.
                                        Exit Sub
                                    Else

                                        ' The head position at mark 1 overwrites the file on every
                                        ' successful first-mark read, replacing the value from
                                        ' calibration (50).
                                        File.WriteAllText(LavorazioneShared.PathSettings & "\lastCropMarkPosition.dat", Str(posMacchina1.X) & ";" & Str(posMacchina1.Y))
                                    End If

                                    'Lettura secondo Crocino
                                    MessageToWebCamApp(SharedLingua.MLingua(21, "Primo crocino trovato, posizionamento sul crocino seguente in corso..."))
                                    ' click.bmp is deleted after each parse, on both the found and
                                    ' the missed paths, so the image file of one mark is not left
                                    ' in place for the next capture.
                                    File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")

                                    ' The move to mark 2 is the theoretical spacing of marks 1 and
                                    ' 2 added to the head position at mark 1. Example: theoretical
                                    ' marks at (20, 20) and (320, 20) give a move of +300 in X and
                                    ' 0 in Y.
                                    Dim dif_x As Double = listaPosTeoricheCrocini(1).X - listaPosTeoricheCrocini(0).X
                                    Dim dif_y As Double = listaPosTeoricheCrocini(1).Y - listaPosTeoricheCrocini(0).Y

                                    Dim difCrociniOriginali As New Size

                                    ' System.Windows.Size rejects negative dimensions, so this
                                    ' needs mark 2 at or beyond mark 1 in both X and Y. Otherwise
                                    ' its ArgumentException reaches the outer Catch, which shows
                                    ' the message and aborts the reading.
                                    difCrociniOriginali = New Size(dif_x, dif_y)

                                    Dim moveto As New Point

                                    ' Starting from posMacchina1, not from the measured mark,
                                    ' carries mark 1's offset inside its image over to the image
                                    ' of mark 2. The four-mark branch starts from a centred
                                    ' position instead.
                                    moveto.X = posMacchina1.X + difCrociniOriginali.Width
                                    moveto.Y = posMacchina1.Y + difCrociniOriginali.Height

                                    ' CropMarkType is compared after ToUpper, so "s" also selects
                                    ' the rotated move.
                                    If CRSettings.CropMarkType.ToUpper = "S" AndAlso AngoloCrociniQuadrati <> -1000 Then
                                        ' Square marks report their own tilt, and the head moves
                                        ' the X spacing of marks 1 and 2 along that angle as
                                        ' (W*cos, W*sin). dif_y is not used in this case. Example:
                                        ' W = 300 at 0.5 degrees gives about 299.99 in X and 2.62
                                        ' in Y. Any angle other than -1000 is taken as valid.
                                        Dim hipo As Double = difCrociniOriginali.Width * Math.Sin(AngoloCrociniQuadrati * Math.PI / 180)
                                        Dim opo As Double = difCrociniOriginali.Width * Math.Cos(AngoloCrociniQuadrati * Math.PI / 180)
                                        ' No move happens between reading posMacchina1 and this
                                        ' line, so MachinePosition here gives the same start as
                                        ' the unrotated target.
                                        moveto = New Point(MachinePosition().X + opo, MachinePosition().Y + hipo)
                                    End If

                                    ' moveto stays in the units of MachinePosition and is
                                    ' converted with Millimetri only when passed to GoToPosition.
                                    GoToPosition(New Point(Millimetri(moveto.X), Millimetri(moveto.Y)))
                                    WaitEndOfPositioning()

                                    ' A stop during the move ends the click with
                                    ' ripartireDaSecondoCrocino still False, so the next click
                                    ' reads mark 1 again at the new head position instead of
                                    ' resuming at mark 2.
                                    If letturaInCorso = False Then
                                        Exit Sub
                                    End If
                                    MessageToWebCamApp(SharedLingua.MLingua(22, "Analisi immagine acquisita secondo crocino..."))


                                    Delay(SecondiRitardo)
                                End If

                                ' The mark 2 capture lies outside the If above, so it runs both
                                ' right after the move and on a resumed click where the operator
                                ' placed the head by hand.
                                PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                Try
                                    AspettaFoto()
                                    If letturaInCorso = False Then
                                        Exit Sub
                                    End If
                                Catch ex As CNCException
                                    Dim frm As New frmEmergenza()
                                    frm.Mess = ex.Description
                                    frm.ShowDialog()
                                    IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                    Exit Sub
                                Catch ex As Exception
                                End Try
                                Delay(SecondiRitardoFoto)
                                MessageToWebCamApp(SharedLingua.MLingua(23, "Analisi immagine secondo crocino..."))
                                cmdFound.IsEnabled = False

                                ' The same parse-and-copy sequence as mark 1, with "2" passed to
                                ' ParseBitmap and the tilt refreshed from this image.
                                posCrocino2 = myparse.ParseBitmap("2") 'Segnalazione crocino non trovato
                                cmdFound.IsEnabled = True
                                AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati


                                posMacchina2 = MachinePosition()
                                File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")

                                If posCrocino2.X = 0 And posCrocino2.Y = 0 Then
                                    MessageToWebCamApp("!" & SharedLingua.MLingua(24, "crocino non trovato, posizionarsi manualmente."))
                                    Torretta(10, True)
                                    File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                    ' With ripartireDaSecondoCrocino set, the next click skips the
                                    ' first-mark capture and the move. It captures mark 2 wherever
                                    ' the operator has placed the head and reuses the posMacchina1
                                    ' and posCrocino1 already stored.
                                    ripartireDaSecondoCrocino = True
                                    VerificaSeScartareFoglio()
                                    Exit Sub
                                End If

                                ' LavorazioneShared.Machine is replaced before its OffsetCamera is
                                ' read for the stored positions.
                                LavorazioneShared.Machine = New MachineModel(True)

                                'parto da bottom right e vado verso top righ

                                Dim PosTeoric1 As New Point(listaPosTeoricheCrocini(0).X + dimCrocino / 2, listaPosTeoricheCrocini(0).Y + dimCrocino / 2)
                                ' Theoretical positions are moved by half the mark size in X and Y
                                ' before comparing with RealPosition. Example: (100, 50) with
                                ' dimCrocino 10 becomes (105, 55).
                                Dim PosTeoric2 As New Point(listaPosTeoricheCrocini(1).X + dimCrocino / 2, listaPosTeoricheCrocini(1).Y + dimCrocino / 2)

                                'differenza di altezza tra il crocino in basso e il pretaglio
                                Dim deltaAltezzaPatt As Double = ConvertUM("mm", DirectCast(MyPassP, Passepartout).Height - ConvertUM("mm", 20))
                                ' deltaAltezzaPatt is the sheet Height less ConvertUM("mm", 20).
                                ' It is the only vertical extent in the two-mark branch: it places
                                ' the synthetic mark 3 here and sets the height of the unit-square
                                ' scaling through PosTeoric2Pass.
                                Dim PosTeoric2Pass As New Point(PosTeoric2.X, PosTeoric2.Y + deltaAltezzaPatt)
                                Dim PosTeoric3Pass As New Point(PosTeoric1.X, PosTeoric2Pass.Y)

                                ' RealPosition turns each head/pixel pair into a point that is
                                ' subtracted from the theoretical centres below, so both must be
                                ' in the same units.
                                Dim PosReale1 As Point = myparse.RealPosition(posMacchina1, posCrocino1)
                                Dim PosReale2 As Point = myparse.RealPosition(posMacchina2, posCrocino2)

                                ' Measured positions are re-expressed relative to the theoretical
                                ' centre of mark 1, the same origin the paths are shifted to
                                ' before transforming (351). PosReale1 therefore becomes the
                                ' deviation of mark 1. Example: theoretical (20, 20) and measured
                                ' (21.5, 19.2) give (1.5, -0.8).
                                PosReale1 = New Point(PosReale1.X - PosTeoric1.X, PosReale1.Y - PosTeoric1.Y)
                                PosReale2 = New Point(PosReale2.X - PosTeoric1.X, PosReale2.Y - PosTeoric1.Y)

                                '(Angolo teorico diviso Angolo Reale tra 1 e 2)
                                Dim AngoloTeoric12 As Double = AngleBetween(PosReale1, PosReale2)

                                ' Folds the result of AngleBetween into a small signed tilt with
                                ' its sign reversed: 2 becomes -2 and 358 becomes 2. Values in
                                ' (90, 270] and exactly 0 pass through unchanged.
                                If AngoloTeoric12 > 0 And AngoloTeoric12 <= 90 Then
                                    AngoloTeoric12 = -AngoloTeoric12
                                ElseIf AngoloTeoric12 > 270 And AngoloTeoric12 <= 360 Then
                                    AngoloTeoric12 = 360 - AngoloTeoric12
                                End If
                                Dim AltezzaPatt As Double = deltaAltezzaPatt
                                ' Mark 3 is mark 2 moved by deltaAltezzaPatt perpendicular to the
                                ' tilt: (-H*sin a, H*cos a), since sin(90 - a) = cos a. Example: H
                                ' = 200 and a = -2 give hipoPatt ≈ -6.98 and ipo ≈ 199.88, so mark
                                ' 3 sits about 6.98 to the right of mark 2 and 199.88 further in
                                ' Y.
                                Dim hipoPatt As Double = AltezzaPatt * Math.Sin(AngoloTeoric12 * Math.PI / 180)
                                Dim ipo As Double = AltezzaPatt * Math.Sin((90 - AngoloTeoric12) * Math.PI / 180)
                                Dim PosReale3 = New Point(PosReale2.X - hipoPatt, PosReale2.Y + ipo)
                                ' Marks 3 and 4 are not measured in this branch. Mark 3 is derived
                                ' from mark 2, and mark 4 is mark 1 plus the mark 2 to mark 3
                                ' vector, so 1-2-3-4 is an exact parallelogram. fctUScalare and
                                ' fctVScalare then come out as 1 (up to rounding), MatrixX is the
                                ' identity, and the correction is purely affine.
                                Dim PosReale4 = New Point(PosReale1.X - (PosReale2.X - PosReale3.X), PosReale1.Y + (PosReale3.Y - PosReale2.Y))

                                ' With SoloLetturaCrocini False the job geometry is warped to the
                                ' marks. With True only the four table positions are stored and
                                ' the job stays as loaded.
                                If SoloLetturaCrocini = False Then

                                    ' Edge A runs from mark 1 to mark 2 and edge B from mark 1 to
                                    ' mark 4. They become the rows of MatrixReale, so the unit X
                                    ' axis maps onto A and the unit Y axis onto B.
                                    Dim deltaA_X As Double = PosReale2.X - PosReale1.X
                                    Dim deltaA_Y As Double = PosReale2.Y - PosReale1.Y
                                    Dim deltaB_X As Double = PosReale4.X - PosReale1.X
                                    Dim deltaB_Y As Double = PosReale4.Y - PosReale1.Y

                                    ' A Rect built from two points stores absolute differences, so
                                    ' lunghezzaX and lunghezzaY are never negative whatever the
                                    ' mark order. If the two theoretical points share an X or a Y,
                                    ' the scale in MatrixTeo becomes 1/0 = Infinity.
                                    Dim rect As New Rect(PosTeoric1, PosTeoric2Pass)
                                    ' lunghezzaX and lunghezzaY are the theoretical width and
                                    ' height measured from mark 1's centre. Example: W 300 and H
                                    ' 200 make MatrixTeo scale by 1/300 and 1/200.
                                    Dim lunghezzaX As Double = rect.Width
                                    Dim lunghezzaY As Double = rect.Height

                                    ' MatrixTeo turns a path point, already shifted to mark 1's
                                    ' theoretical centre, into unit-square coordinates: the point
                                    ' (W, H) becomes (1, 1) and (0, 0) stays at the origin.
                                    Dim MatrixTeo = New MatrixNA(1 / lunghezzaX, 0, 0, 0, 1 / lunghezzaY, 0, 0, 0, 1) 'convert in matrix to pixel with a resize matrix

                                    ' Until they are reused for MatrixX, M11 to M22 and the
                                    ' offsets hold edge A, edge B and mark 1, in the layout
                                    ' MatrixReale expects.
                                    Dim M11 As Double = deltaA_X
                                    Dim M12 As Double = deltaA_Y
                                    Dim M21 As Double = deltaB_X
                                    Dim M22 As Double = deltaB_Y
                                    Dim offsetX As Double = PosReale1.X
                                    Dim offsetY As Double = PosReale1.Y

                                    ' MatrixReale sends (0,0) to mark 1, (1,0) to mark 2, (0,1) to
                                    ' mark 4 and (1,1) to mark 1 + A + B. Example: A (300, 0), B
                                    ' (0, 200) and mark 1 at (1, 2) send (1,1) to (301, 202).
                                    Dim MatrixReale As New MatrixNA(M11, M12, 0, M21, M22, 0, offsetX, offsetY, 1)

                                    ' det is the cross product of edge A (mark 1 to mark 2) and
                                    ' edge B (mark 1 to mark 4), the signed area of the measured
                                    ' parallelogram. If marks 1, 2 and 4 coincide or lie on one
                                    ' line, det is 0. These are Double divisions, so the two
                                    ' factors below become Infinity or NaN instead of throwing,
                                    ' and every transformed path comes out unusable.
                                    Dim det As Double = (M11 * M22 - M12 * M21)

                                    ' Cramer's rule for (x3 - offsetX, y3 - offsetY) = u*A + v*B.
                                    ' fctUScalare and fctVScalare are the coordinates of mark 3 in
                                    ' the frame spanned by A and B. A perfect parallelogram gives
                                    ' exactly u = v = 1, and only the deviation from (1, 1) is
                                    ' left for MatrixX to correct.
                                    Dim fctUScalare As Double = (M22 * PosReale3.X - M21 * PosReale3.Y + M21 * offsetY - M22 * offsetX) / det
                                    Dim fctVScalare As Double = (M11 * PosReale3.Y - M12 * PosReale3.X + M12 * offsetX - M11 * offsetY) / det


                                    ' This is the projective square-to-quad step. With d = u + v -
                                    ' 1, M11 = u/d and M22 = v/d, and offsetX/offsetY go into the
                                    ' third column, so the homogeneous weight is w = x*(M11 - 1) +
                                    ' y*(M22 - 1) + 1. Corners (0,0), (1,0) and (0,1) stay fixed
                                    ' and (1,1) lands on (u, v). Example: u = 1.02 and v = 1 give
                                    ' d = 1.02, M11 = 1, M22 ≈ 0.980 and offsetY ≈ -0.0196. At
                                    ' (1,1), w ≈ 0.980, so the corner goes to (1.02, 1.0). u = v =
                                    ' 1 gives the identity. If u + v = 1, d is 0 and the matrix
                                    ' becomes infinite.
                                    M11 = fctUScalare / (fctUScalare + fctVScalare - 1)
                                    M22 = fctVScalare / (fctUScalare + fctVScalare - 1)
                                    offsetX = M11 - 1
                                    offsetY = M22 - 1
                                    Dim MatrixX As New MatrixNA(M11, 0, offsetX, 0, M22, offsetY, 0, 0, 1)

                                    ' Points are row vectors, since the offsets sit in the last
                                    ' row of MatrixReale. The product therefore applies MatrixTeo
                                    ' first (theoretical frame to unit square), then MatrixX (unit
                                    ' square bent so corner (1,1) meets mark 3), then MatrixReale
                                    ' (unit square onto the measured marks). Changing the order
                                    ' breaks the mapping. Example with W = 300, H = 200 and a
                                    ' parallelogram: the relative point (150, 100) becomes (0.5,
                                    ' 0.5) and ends at PosReale1 + 0.5*A + 0.5*B.
                                    Dim MyMatrix = MatrixTeo * MatrixX * MatrixReale
                                    ' lstPassList collects the elements that stay in the job; one
                                    ' of the two loops below fills it, and it is then copied back
                                    ' into PassElements.
                                    Dim lstPassList As New List(Of PassElement)

                                    ' Elements with CutIndex -100 are handled as a separate set.
                                    ' Normally they are dropped from the job. With
                                    ' CutOutCropMarks, only they are kept, switched to CutIndex 0
                                    ' so they are cut. Either way, the other set is no longer in
                                    ' MyPassP afterwards.
                                    If CutOutCropMarks = False Then
                                        For i = 0 To DirectCast(MyPassP, Passepartout).PassElements.Count - 1
                                            If DirectCast(MyPassP, Passepartout).PassElements(i).CutIndex <> -100 Then
                                                lstPassList.Add(DirectCast(MyPassP, Passepartout).PassElements(i))
                                            End If
                                        Next
                                    Else
                                        For i = 0 To DirectCast(MyPassP, Passepartout).PassElements.Count - 1
                                            If DirectCast(MyPassP, Passepartout).PassElements(i).CutIndex = -100 Then
                                                ' The CutIndex change is made on the element object
                                                ' itself, which is the object re-added below, so the
                                                ' change persists in the job.
                                                DirectCast(MyPassP, Passepartout).PassElements(i).CutIndex = 0
                                                lstPassList.Add(DirectCast(MyPassP, Passepartout).PassElements(i))
                                            End If
                                        Next
                                        ' CutOutCropMarks is one-shot. Clearing it here means the
                                        ' next reading goes back to dropping the -100 elements.
                                        CutOutCropMarks = False
                                    End If

                                    ' PassElements is emptied and refilled with the same element
                                    ' objects in their original order; only the filtered-out ones
                                    ' are lost.
                                    DirectCast(MyPassP, Passepartout).PassElements.Clear()

                                    For i = 0 To lstPassList.Count - 1
                                        DirectCast(MyPassP, Passepartout).PassElements.Add(lstPassList(i))
                                    Next

                                    ' The drawn shapes are removed before the geometry changes;
                                    ' this handler does not add them back and only resizes the
                                    ' canvas through CalcolaCanvasSize.
                                    CanvasPP.Children.Clear()

                                    DirectCast(MyPassP, Passepartout).Path = ""
                                    dopNamePass.Content = ""
                                    LavorazioneShared.Machine = New MachineModel(True)
                                    ' Each remaining element is warped on its own: its per-path
                                    ' layer, cut type and tool code are gathered from Apertures,
                                    ' figure 0 of its first geometry is transformed, and ReBuild
                                    ' receives the new geometry with those lists.
                                    For Each item In DirectCast(MyPassP, Passepartout).PassElements
                                        Dim lstLayer As New List(Of Short)
                                        Dim lstTypeOfCut As New List(Of VStudioClass.EnumClass.TypeOfCut)
                                        Dim lstUtensili As New List(Of String)

                                        ' The CuttingGroup of the first aperture is saved before
                                        ' ReBuild and written back after it (366), so the element
                                        ' keeps its group across the rebuild.
                                        Dim noDel As String = item.Apertures(0).CuttingGroup
                                        lstLayer.Clear()
                                        lstTypeOfCut.Clear()
                                        lstUtensili.Clear()

                                        ' Apertures(k) is read for every path index. Apertures
                                        ' must have at least as many entries as
                                        ' ObjTemplate.pathgeo, or the index exception ends in the
                                        ' outer Catch.
                                        For k = 0 To item.ObjTemplate.pathgeo.count - 1
                                            lstLayer.Add(item.Apertures(k).Layer)
                                            lstTypeOfCut.Add(item.Apertures(k).CutType)
                                            lstUtensili.Add(item.Apertures(k).UtensileCode)
                                        Next

                                        Dim PathGeoOfTmp As PathGeometry
                                        ' Only PathGeo(0) and its first figure go through the
                                        ' transform, and the rebuilt V000 holds just that one
                                        ' geometry.
                                        PathGeoOfTmp = DirectCast(item.ObjTemplate, V000).PathGeo(0).Clone
                                        ' Example: a vertex at (250, 120) with mark 1's
                                        ' theoretical centre at (20, 20) enters the transform as
                                        ' (230, 100), which MatrixTeo with W 300 and H 200 turns
                                        ' into about (0.767, 0.5).
                                        PathGeoOfTmp = TrasformGeo.AddValToPoint(PathGeoOfTmp, -PosTeoric1.X, -PosTeoric1.Y)


                                        ' The figure is converted to a Polygon because
                                        ' NonAffinePolygonTransformer works on polygons, and its
                                        ' result is converted back to a path figure.
                                        Dim myPol As Polygon = FunzioniESub.fromPfigureToPolygon(PathGeoOfTmp.Figures(0))
                                        ' A new transformer per element holds only this one
                                        ' polygon, so TransformedPolygon(0) is this element's
                                        ' result.
                                        Dim poltransf = New NonAffinePolygonTransformer
                                        poltransf.Polygons.Clear()
                                        poltransf.Polygons.Add(myPol)
                                        poltransf.Matrix = MyMatrix
                                        Dim pFig = FunzioniESub.fromPolygonToPathfigure(poltransf.TransformedPolygon(0))
                                        PathGeoOfTmp.Figures.Clear()
                                        PathGeoOfTmp.Figures.Add(pFig)
                                        ' Adding mark 1's theoretical centre back returns the
                                        ' warped path to sheet coordinates. Example: a transformed
                                        ' (231.5, 99.2) becomes (251.5, 119.2) with the centre at
                                        ' (20, 20).
                                        PathGeoOfTmp = TrasformGeo.AddValToPoint(PathGeoOfTmp, PosTeoric1.X, PosTeoric1.Y)
                                        Dim MyPath = New V000(New List(Of PathGeometry) From {PathGeoOfTmp})

                                        ' ReBuild receives a clone of the new V000 and the lists
                                        ' gathered before the transform, which still have one
                                        ' entry per path of the old template.
                                        item.ReBuild(MyPath.clone(False), lstLayer, lstTypeOfCut, lstUtensili)
                                        item.Apertures(0).CuttingGroup = noDel
                                    Next

                                    ' The material size becomes 1.3 times the global bounds of the
                                    ' corrected geometry, formatted with two decimals. Example:
                                    ' bounds 400 x 250 give 520.00 x 325.00. It is computed after
                                    ' the transform so it follows the corrected paths.
                                    DirectCast(MyPassP, Passepartout).Width = Format(DirectCast(MyPassP, Passepartout).GetGlobalBounds.Width * 1.3, "0.00")
                                    DirectCast(MyPassP, Passepartout).Height = Format(DirectCast(MyPassP, Passepartout).GetGlobalBounds.Height * 1.3, "0.00")
                                    ' The labels show the width and height just set on MyPassP.
                                    lblMatWValue.Content = DirectCast(MyPassP, Passepartout).Width
                                    lblMatHValue.Content = DirectCast(MyPassP, Passepartout).Height


                                    ' CalcolaCanvasSize runs after the new sizes are set, and
                                    ' DoEvents lets the UI process the change before the reading
                                    ' is closed.
                                    CalcolaCanvasSize()
                                    DoEvents(Me.Dispatcher)
                                    ' Resetting after a completed reading makes the next job start
                                    ' again from mark 1.
                                    ripartireDaSecondoCrocino = False
                                    ' Clearing the theoretical list means the next click matches
                                    ' none of the Count = 2, 3 or 4 branches, so a job already
                                    ' transformed is not transformed again.
                                    listaPosTeoricheCrocini.Clear()

                                    ' LuceTelecamera is called with False once all marks are read
                                    ' and the geometry is updated, before AbortLettura.
                                    LuceTelecamera(False)

                                    ' The automatic cycle passes False to AbortLettura and manual
                                    ' operation passes True; the outer Catch makes the same
                                    ' choice.
                                    If CicloAutoOn Then
                                        AbortLettura(False)
                                    Else
                                        AbortLettura(True)
                                    End If
                                    DoEvents(Me.Dispatcher)

                                    ' Cutting starts only after the geometry, sizes and canvas
                                    ' have been updated and the reading has been closed, so the
                                    ' corrected paths are the ones sent.
                                    If ICSetting.CutAfterReading Then
                                        ' EnableLocalCutting selects which cut handler runs; each
                                        ' is called directly with Nothing for the event arguments.
                                        If ICSetting.EnableLocalCutting Then
                                            cmdCutDir_Click(Me, Nothing)
                                        Else
                                            cmdCut_Click(Me, Nothing)
                                        End If
                                    End If
                                Else
                                    ' Each stored point is the mark centre on the table. It is the
                                    ' camera offset (through ConvertUM) plus the head position
                                    ' plus the mark pixel position, minus half the image size,
                                    ' both converted with FromPixelToUM. Example with 0.05 per
                                    ' pixel, camera offset 50, head at 200 and the mark at pixel
                                    ' 700 of 1280: 50 + 200 + 35 - 32 = 253.
                                    lstPosiozioneCrociniLetta.Clear()
                                    lstPosiozioneCrociniLetta.Add(New Point(ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.X) + posMacchina1.X + myparse.FromPixelToUM(posCrocino1.X) - myparse.FromPixelToUM(RisoluzioneBMP.Width / 2),
                                                                  ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.Y) + posMacchina1.Y + myparse.FromPixelToUM(posCrocino1.Y) - myparse.FromPixelToUM(RisoluzioneBMP.Height / 2)))
                                    lstPosiozioneCrociniLetta.Add(New Point(ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.X) + posMacchina2.X + myparse.FromPixelToUM(posCrocino2.X) - myparse.FromPixelToUM(RisoluzioneBMP.Width / 2),
                                                                  ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.Y) + posMacchina2.Y + myparse.FromPixelToUM(posCrocino2.Y) - myparse.FromPixelToUM(RisoluzioneBMP.Height / 2)))
                                    ' Marks 3 and 4 are not measured here: the stored points are
                                    ' the measured table points of marks 2 and 1 plus the same
                                    ' offsets that derived PosReale3 and PosReale4, so the four
                                    ' stored points keep the parallelogram shape.
                                    lstPosiozioneCrociniLetta.Add(New Point(lstPosiozioneCrociniLetta(1).X + PosReale3.X - PosReale2.X,
                                                                  lstPosiozioneCrociniLetta(1).Y + PosReale3.Y - PosReale2.Y))
                                    lstPosiozioneCrociniLetta.Add(New Point(lstPosiozioneCrociniLetta(0).X + PosReale4.X - PosReale1.X,
                                                                  lstPosiozioneCrociniLetta(0).Y + PosReale4.Y - PosReale1.Y))
                                    ' SoloLetturaCrocini is one-shot. After one reading stores
                                    ' positions without transforming anything, it is reset so the
                                    ' next reading transforms.
                                    SoloLetturaCrocini = False
                                    Exit Sub
                                End If
                            End If

                            ' With three theoretical marks, marks 1, 2 and 3 are measured and mark
                            ' 4 is derived from them. Mark 1 and the move to mark 2 repeat the
                            ' two-mark steps, and a further block captures mark 2 and moves on to
                            ' mark 3.
                            If listaPosTeoricheCrocini.Count = 3 Then
                                VariabiliGlobali.frmI = Me

                                'Lettura primo Crocino
                                If ripartireDaSecondoCrocino = False Then
                                    PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                    Try
                                        AspettaFoto()
                                        If letturaInCorso = False Then
                                            Exit Sub
                                        End If
                                    Catch ex As CNCException
                                        Dim frm As New frmEmergenza()
                                        frm.Mess = ex.Description
                                        frm.ShowDialog()
                                        IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                        Exit Sub
                                    Catch ex As Exception
                                    End Try
                                    Delay(SecondiRitardoFoto)
                                    MessageToWebCamApp(SharedLingua.MLingua(19, "Analisi immagine acquisita primo crocino..."))
                                    cmdFound.IsEnabled = False

                                    posCrocino1 = myparse.ParseBitmap("1") 'Segnalazione crocino non trovato
                                    cmdFound.IsEnabled = True


                                    AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati

                                    posMacchina1 = MachinePosition()


                                    Dim machine As New MachineModel(True)
                                    Dim ptCrocinoReale = myparse.RealPosition(posMacchina1, posCrocino1)
                                    ' As in the two-mark branch, a mark 1 miss sets no resume
                                    ' flag, so the next click retries mark 1 where the head then
                                    ' stands.
                                    If posCrocino1.X = 0 And posCrocino1.Y = 0 Then
                                        File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                        MessageToWebCamApp("!" & SharedLingua.MLingua(20, "Primo crocino non trovato, ripetere lettura"))
                                        Torretta(10, True)
                                        Delay(SecondiRitardo)
                                        VerificaSeScartareFoglio()
                                        Exit Sub
                                    Else

                                        ' Written only after mark 1 is found; the value is the
                                        ' head position at capture, not the mark's computed table
                                        ' position.
                                        File.WriteAllText(LavorazioneShared.PathSettings & "\lastCropMarkPosition.dat", Str(posMacchina1.X) & ";" & Str(posMacchina1.Y))
                                    End If

                                    'Lettura secondo Crocino
                                    MessageToWebCamApp(SharedLingua.MLingua(21, "Primo crocino trovato, posizionamento sul crocino seguente in corso..."))
                                    File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")

                                    ' The spacing to mark 2 comes from the first two theoretical
                                    ' marks; because it goes into a Size, mark 2 must not lie
                                    ' before mark 1 in X or Y.
                                    Dim dif_x As Double = listaPosTeoricheCrocini(1).X - listaPosTeoricheCrocini(0).X
                                    Dim dif_y As Double = listaPosTeoricheCrocini(1).Y - listaPosTeoricheCrocini(0).Y

                                    Dim difCrociniOriginali As New Size

                                    difCrociniOriginali = New Size(dif_x, dif_y)

                                    Dim moveto As New Point

                                    moveto.X = posMacchina1.X + difCrociniOriginali.Width
                                    moveto.Y = posMacchina1.Y + difCrociniOriginali.Height

                                    ' The square-mark rotation applies here exactly as in the
                                    ' two-mark branch.
                                    If CRSettings.CropMarkType.ToUpper = "S" AndAlso AngoloCrociniQuadrati <> -1000 Then
                                        Dim hipo As Double = difCrociniOriginali.Width * Math.Sin(AngoloCrociniQuadrati * Math.PI / 180)
                                        Dim opo As Double = difCrociniOriginali.Width * Math.Cos(AngoloCrociniQuadrati * Math.PI / 180)
                                        moveto = New Point(MachinePosition().X + opo, MachinePosition().Y + hipo)
                                    End If

                                    GoToPosition(New Point(Millimetri(moveto.X), Millimetri(moveto.Y)))
                                    WaitEndOfPositioning()

                                    If letturaInCorso = False Then
                                        Exit Sub
                                    End If
                                    MessageToWebCamApp(SharedLingua.MLingua(22, "Analisi immagine acquisita secondo crocino..."))
                                    Delay(SecondiRitardo)
                                End If


                                'Lettura secondo Crocino
                                If ripartireDaTerzoCrocino = False Then
                                    ' This block captures mark 2 and moves to mark 3. A resume at
                                    ' mark 3 skips it and keeps posMacchina2 and posCrocino2 from
                                    ' the earlier click.
                                    PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                    Try
                                        AspettaFoto()
                                        If letturaInCorso = False Then
                                            Exit Sub
                                        End If
                                    Catch ex As CNCException
                                        Dim frm As New frmEmergenza()
                                        frm.Mess = ex.Description
                                        frm.ShowDialog()
                                        IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                        Exit Sub
                                    Catch ex As Exception
                                    End Try
                                    Delay(SecondiRitardoFoto)
                                    MessageToWebCamApp(SharedLingua.MLingua(23, "Analisi immagine secondo crocino..."))
                                    cmdFound.IsEnabled = False

                                    posCrocino2 = myparse.ParseBitmap("2") 'Segnalazione crocino non trovato
                                    cmdFound.IsEnabled = True
                                    AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati


                                    posMacchina2 = MachinePosition()
                                    File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")

                                    If posCrocino2.X = 0 And posCrocino2.Y = 0 Then
                                        MessageToWebCamApp("!" & SharedLingua.MLingua(24, "crocino non trovato, posizionarsi manualmente."))
                                        Torretta(10, True)
                                        File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                        ' Only the mark 2 flag is needed: this block runs only
                                        ' while ripartireDaTerzoCrocino is False, so the next
                                        ' click skips mark 1 and runs this block again.
                                        ripartireDaSecondoCrocino = True
                                        VerificaSeScartareFoglio()
                                        Exit Sub
                                    End If

                                    MessageToWebCamApp(SharedLingua.MLingua(25, "Secondo crocino trovato, posizionamento sul crocino seguente in corso..."))
                                    ' Only the Height of this spacing, the Y difference of marks 2
                                    ' and 3, drives the move to mark 3; Size still requires both
                                    ' differences to be zero or more.
                                    Dim dif_x As Double = listaPosTeoricheCrocini(2).X - listaPosTeoricheCrocini(1).X
                                    Dim dif_y As Double = listaPosTeoricheCrocini(2).Y - listaPosTeoricheCrocini(1).Y

                                    Dim difCrociniOriginali As New Size

                                    difCrociniOriginali = New Size(dif_x, dif_y)

                                    Dim PR1X As Double = posMacchina1.X + myparse.FromPixelToUM(posCrocino1.X)
                                    Dim PR2X As Double = posMacchina2.X + myparse.FromPixelToUM(posCrocino2.X)
                                    Dim PR1Y As Double = posMacchina1.Y + myparse.FromPixelToUM(posCrocino1.Y)
                                    Dim PR2Y As Double = posMacchina2.Y + myparse.FromPixelToUM(posCrocino2.Y)
                                    ' This is the direction of the measured line from mark 1 to
                                    ' mark 2, taken as 360 minus AngleBetween. The points omit the
                                    ' camera offset and the image centre, but any term added
                                    ' equally to both marks cancels in the direction, and only the
                                    ' angle is used.
                                    Dim AngoloReale12 As Double = 360 - AngleBetween(New Point(PR1X, PR1Y), New Point(PR2X, PR2Y))

                                    ' The head moves to mark 3 perpendicular to the measured 1-2
                                    ' line, by the theoretical Y spacing of marks 2 and 3: (-H*sin
                                    ' a, +H*cos a). Example: H = 400 and a = 359 give sin ≈
                                    ' -0.01745, so the head goes about +6.98 in X and +399.94 in
                                    ' Y.
                                    Dim hipo As Double = difCrociniOriginali.Height * Math.Sin(AngoloReale12 * Math.PI / 180)
                                    Dim opo As Double = difCrociniOriginali.Height * Math.Cos(AngoloReale12 * Math.PI / 180)
                                    ' The move starts from the current head position, which is
                                    ' still posMacchina2 since nothing has moved the head after it
                                    ' was read.
                                    Dim moveto As New Point(MachinePosition().X - hipo, MachinePosition().Y + opo)

                                    GoToPosition(New Point(Millimetri(moveto.X), Millimetri(moveto.Y)))
                                    WaitEndOfPositioning()

                                    If letturaInCorso = False Then
                                        Exit Sub
                                    End If
                                    MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino..."))
                                    Delay(SecondiRitardo)
                                End If


                                ' Mark 3 is captured at the end of either path: after the move
                                ' above or, on a resume, wherever the operator left the head.
                                PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                Try
                                    AspettaFoto()
                                    If letturaInCorso = False Then
                                        Exit Sub
                                    End If
                                Catch ex As CNCException
                                    Dim frm As New frmEmergenza()
                                    frm.Mess = ex.Description
                                    frm.ShowDialog()
                                    IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                    Exit Sub
                                Catch ex As Exception
                                End Try
                                Delay(SecondiRitardoFoto)

                                cmdFound.IsEnabled = False
                                ' ParseBitmap gets "3"; the tilt is refreshed once more, though no
                                ' move follows in this branch.
                                posCrocino3 = myparse.ParseBitmap("3") 'Segnalazione crocino non trovato
                                cmdFound.IsEnabled = True

                                AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati


                                posMacchina3 = MachinePosition()


                                If posCrocino3.X = 0 And posCrocino3.Y = 0 Then
                                    MessageToWebCamApp("!" & SharedLingua.MLingua(27, "Terzo crocino non trovato, ripetere lettura"))
                                    Torretta(10, True)
                                    Delay(SecondiRitardo)
                                    File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                    ' A miss on mark 3 sets both flags. The next click goes
                                    ' straight to the mark 3 capture at the current head position
                                    ' and keeps marks 1 and 2 from earlier clicks.
                                    ripartireDaSecondoCrocino = True
                                    ripartireDaTerzoCrocino = True
                                    VerificaSeScartareFoglio()
                                    Exit Sub
                                Else
                                    MessageToWebCamApp(SharedLingua.MLingua(28, "Terzo crocino trovato"))
                                    File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                    ' The flags are cleared only once mark 3 has been found, so a
                                    ' run of misses keeps resuming at mark 3.
                                    ripartireDaSecondoCrocino = False
                                    ripartireDaTerzoCrocino = False

                                End If

                                LavorazioneShared.Machine = New MachineModel(True)

                                'parto da bottom right e vado verso top righ

                                Dim PosTeoric1 As New Point(listaPosTeoricheCrocini(0).X + dimCrocino / 2, listaPosTeoricheCrocini(0).Y + dimCrocino / 2)
                                Dim PosTeoric2 As New Point(listaPosTeoricheCrocini(1).X + dimCrocino / 2, listaPosTeoricheCrocini(1).Y + dimCrocino / 2)
                                Dim PosTeoric3 As New Point(listaPosTeoricheCrocini(2).X + dimCrocino / 2, listaPosTeoricheCrocini(2).Y + dimCrocino / 2)
                                Dim PosTeoric4 As New Point(listaPosTeoricheCrocini(0).X + dimCrocino / 2, listaPosTeoricheCrocini(2).Y + dimCrocino / 2)

                                ' All three measured marks go through RealPosition and are then
                                ' made relative to mark 1's theoretical centre, the same origin
                                ' the paths are shifted to.
                                Dim PosReale1 As Point = myparse.RealPosition(posMacchina1, posCrocino1)
                                Dim PosReale2 As Point = myparse.RealPosition(posMacchina2, posCrocino2)
                                Dim PosReale3 As Point = myparse.RealPosition(posMacchina3, posCrocino3)

                                PosReale1 = New Point(PosReale1.X - PosTeoric1.X, PosReale1.Y - PosTeoric1.Y)
                                PosReale2 = New Point(PosReale2.X - PosTeoric1.X, PosReale2.Y - PosTeoric1.Y)
                                PosReale3 = New Point(PosReale3.X - PosTeoric1.X, PosReale3.Y - PosTeoric1.Y)

                                ' Mark 4 is mark 1 plus the mark 2 to mark 3 vector, not a
                                ' measurement. Marks 1-2-3-4 are therefore an exact parallelogram,
                                ' MatrixX reduces to the identity, and only the affine part
                                ' (offset, rotation, scale, shear from three marks) is corrected
                                ' here.
                                Dim PosReale4 = New Point(PosReale1.X - (PosReale2.X - PosReale3.X), PosReale1.Y + (PosReale3.Y - PosReale2.Y))

                                If SoloLetturaCrocini = False Then

                                    ' Edge B is mark 1 to the derived mark 4, which equals the
                                    ' measured vector from mark 2 to mark 3.
                                    Dim deltaA_X As Double = PosReale2.X - PosReale1.X
                                    Dim deltaA_Y As Double = PosReale2.Y - PosReale1.Y
                                    Dim deltaB_X As Double = PosReale4.X - PosReale1.X
                                    Dim deltaB_Y As Double = PosReale4.Y - PosReale1.Y

                                    ' Marks 1 and 3 are diagonal corners; the Rect spans the
                                    ' theoretical width and height of the layout.
                                    Dim rect As New Rect(PosTeoric1, PosTeoric3)
                                    Dim lunghezzaX As Double = rect.Width
                                    Dim lunghezzaY As Double = rect.Height

                                    Dim MatrixTeo = New MatrixNA(1 / lunghezzaX, 0, 0, 0, 1 / lunghezzaY, 0, 0, 0, 1) 'convert in matrix to pixel with a resize matrix


                                    Dim M11 As Double = deltaA_X
                                    Dim M12 As Double = deltaA_Y
                                    Dim M21 As Double = deltaB_X
                                    Dim M22 As Double = deltaB_Y
                                    Dim offsetX As Double = PosReale1.X
                                    Dim offsetY As Double = PosReale1.Y

                                    Dim MatrixReale As New MatrixNA(M11, M12, 0, M21, M22, 0, offsetX, offsetY, 1)

                                    Dim det As Double = (M11 * M22 - M12 * M21)

                                    ' With mark 4 derived, these give u = v = 1 up to rounding.
                                    ' Example: A (300, 5) and B (0, 200) give det 60000; mark 3 at
                                    ' A + B = (300, 205) relative to mark 1 gives u =
                                    ' 200*300/60000 = 1 and v = (300*205 - 5*300)/60000 = 1.
                                    Dim fctUScalare As Double = (M22 * PosReale3.X - M21 * PosReale3.Y + M21 * offsetY - M22 * offsetX) / det
                                    Dim fctVScalare As Double = (M11 * PosReale3.Y - M12 * PosReale3.X + M12 * offsetX - M11 * offsetY) / det


                                    M11 = fctUScalare / (fctUScalare + fctVScalare - 1)
                                    M22 = fctVScalare / (fctUScalare + fctVScalare - 1)
                                    offsetX = M11 - 1
                                    offsetY = M22 - 1
                                    Dim MatrixX As New MatrixNA(M11, 0, offsetX, 0, M22, offsetY, 0, 0, 1)

                                    ' The product order matches the two-mark branch, so points
                                    ' pass through MatrixTeo, MatrixX and MatrixReale in that
                                    ' order.
                                    Dim MyMatrix = MatrixTeo * MatrixX * MatrixReale
                                    Dim lstPassList As New List(Of PassElement)

                                    ' Elements with CutIndex -100 are dropped or, with
                                    ' CutOutCropMarks, kept alone and set to 0, exactly as in the
                                    ' two-mark branch.
                                    If CutOutCropMarks = False Then
                                        For i = 0 To DirectCast(MyPassP, Passepartout).PassElements.Count - 1
                                            If DirectCast(MyPassP, Passepartout).PassElements(i).CutIndex <> -100 Then
                                                lstPassList.Add(DirectCast(MyPassP, Passepartout).PassElements(i))
                                            End If
                                        Next
                                    Else
                                        For i = 0 To DirectCast(MyPassP, Passepartout).PassElements.Count - 1
                                            If DirectCast(MyPassP, Passepartout).PassElements(i).CutIndex = -100 Then
                                                DirectCast(MyPassP, Passepartout).PassElements(i).CutIndex = 0
                                                lstPassList.Add(DirectCast(MyPassP, Passepartout).PassElements(i))
                                            End If
                                        Next
                                        CutOutCropMarks = False
                                    End If

                                    DirectCast(MyPassP, Passepartout).PassElements.Clear()

                                    For i = 0 To lstPassList.Count - 1
                                        DirectCast(MyPassP, Passepartout).PassElements.Add(lstPassList(i))
                                    Next

                                    CanvasPP.Children.Clear()

                                    DirectCast(MyPassP, Passepartout).Path = ""
                                    dopNamePass.Content = ""
                                    LavorazioneShared.Machine = New MachineModel(True)
                                    ' Each element is warped with the same steps as in the
                                    ' two-mark branch: shift to mark 1's centre, transform figure
                                    ' 0 of PathGeo(0), shift back and rebuild.
                                    For Each item In DirectCast(MyPassP, Passepartout).PassElements
                                        Dim lstLayer As New List(Of Short)
                                        Dim lstTypeOfCut As New List(Of VStudioClass.EnumClass.TypeOfCut)
                                        Dim lstUtensili As New List(Of String)
                                        Dim noDel As String = item.Apertures(0).CuttingGroup
                                        lstLayer.Clear()
                                        lstTypeOfCut.Clear()
                                        lstUtensili.Clear()
                                        For k = 0 To item.ObjTemplate.pathgeo.count - 1
                                            lstLayer.Add(item.Apertures(k).Layer)
                                            lstTypeOfCut.Add(item.Apertures(k).CutType)
                                            lstUtensili.Add(item.Apertures(k).UtensileCode)
                                        Next


                                        Dim PathGeoOfTmp As PathGeometry
                                        PathGeoOfTmp = DirectCast(item.ObjTemplate, V000).PathGeo(0).Clone
                                        PathGeoOfTmp = TrasformGeo.AddValToPoint(PathGeoOfTmp, -PosTeoric1.X, -PosTeoric1.Y)

                                        Dim myPol As Polygon = FunzioniESub.fromPfigureToPolygon(PathGeoOfTmp.Figures(0))
                                        Dim poltransf = New NonAffinePolygonTransformer
                                        poltransf.Polygons.Clear()
                                        poltransf.Polygons.Add(myPol)
                                        poltransf.Matrix = MyMatrix
                                        Dim pFig = FunzioniESub.fromPolygonToPathfigure(poltransf.TransformedPolygon(0))
                                        PathGeoOfTmp.Figures.Clear()
                                        PathGeoOfTmp.Figures.Add(pFig)
                                        PathGeoOfTmp = TrasformGeo.AddValToPoint(PathGeoOfTmp, PosTeoric1.X, PosTeoric1.Y)
                                        Dim MyPath = New V000(New List(Of PathGeometry) From {PathGeoOfTmp})

                                        item.ReBuild(MyPath.clone(False), lstLayer, lstTypeOfCut, lstUtensili)
                                        item.Apertures(0).CuttingGroup = noDel
                                    Next
                                    ' Material size is again 1.3 times the bounds of the corrected
                                    ' geometry, taken after every element is rebuilt.
                                    DirectCast(MyPassP, Passepartout).Width = Format(DirectCast(MyPassP, Passepartout).GetGlobalBounds.Width * 1.3, "0.00")
                                    DirectCast(MyPassP, Passepartout).Height = Format(DirectCast(MyPassP, Passepartout).GetGlobalBounds.Height * 1.3, "0.00")
                                    lblMatWValue.Content = DirectCast(MyPassP, Passepartout).Width
                                    lblMatHValue.Content = DirectCast(MyPassP, Passepartout).Height


                                    CalcolaCanvasSize()
                                    DoEvents(Me.Dispatcher)
                                    ' Both resume flags were already cleared when mark 3 was
                                    ' found; this clears the mark 2 flag once more before the list
                                    ' is emptied.
                                    ripartireDaSecondoCrocino = False
                                    listaPosTeoricheCrocini.Clear()

                                    LuceTelecamera(False)

                                    If CicloAutoOn Then
                                        AbortLettura(False)
                                    Else
                                        AbortLettura(True)
                                    End If
                                    DoEvents(Me.Dispatcher)
                                    ' Cutting starts only from this point, after AbortLettura, as
                                    ' in the two-mark branch.
                                    If ICSetting.CutAfterReading Then
                                        If ICSetting.EnableLocalCutting Then
                                            cmdCutDir_Click(Me, Nothing)
                                        Else
                                            cmdCut_Click(Me, Nothing)
                                        End If
                                    End If
                                Else
                                    lstPosiozioneCrociniLetta.Clear()
                                    lstPosiozioneCrociniLetta.Add(New Point(ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.X) + posMacchina1.X + myparse.FromPixelToUM(posCrocino1.X) - myparse.FromPixelToUM(RisoluzioneBMP.Width / 2),
                                                                  ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.Y) + posMacchina1.Y + myparse.FromPixelToUM(posCrocino1.Y) - myparse.FromPixelToUM(RisoluzioneBMP.Height / 2)))
                                    lstPosiozioneCrociniLetta.Add(New Point(ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.X) + posMacchina2.X + myparse.FromPixelToUM(posCrocino2.X) - myparse.FromPixelToUM(RisoluzioneBMP.Width / 2),
                                                                  ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.Y) + posMacchina2.Y + myparse.FromPixelToUM(posCrocino2.Y) - myparse.FromPixelToUM(RisoluzioneBMP.Height / 2)))
                                    lstPosiozioneCrociniLetta.Add(New Point(ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.X) + posMacchina3.X + myparse.FromPixelToUM(posCrocino3.X) - myparse.FromPixelToUM(RisoluzioneBMP.Width / 2),
                                                                  ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.Y) + posMacchina3.Y + myparse.FromPixelToUM(posCrocino3.Y) - myparse.FromPixelToUM(RisoluzioneBMP.Height / 2)))
                                    ' Three table points are measured; the fourth is the third
                                    ' plus the offset from PosReale3 to PosReale4, which equals
                                    ' the vector from mark 2 to mark 1. Count - 1 is 2 at this
                                    ' point.
                                    lstPosiozioneCrociniLetta.Add(New Point(lstPosiozioneCrociniLetta(lstPosiozioneCrociniLetta.Count - 1).X + PosReale4.X - PosReale3.X,
                                                                  lstPosiozioneCrociniLetta(lstPosiozioneCrociniLetta.Count - 1).Y + PosReale4.Y - PosReale3.Y))
                                    SoloLetturaCrocini = False
                                    Exit Sub
                                End If
                            End If


                            ' With four theoretical marks all four are measured. Each move is
                            ' derived from the readings so far, and a miss after mark 1 sets
                            ' resume flags so the next click continues from the missed mark.
                            If listaPosTeoricheCrocini.Count = 4 Then
                                ' AngoloReale12 is a local of this call. It holds a value only if
                                ' the mark 2 block ran in the same click; see 909.
                                Dim AngoloReale12 As Double
                                VariabiliGlobali.frmI = Me

                                'Lettura primo Crocino
                                If ripartireDaSecondoCrocino = False Then

                                    PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                    Try
                                        AspettaFoto()
                                        If letturaInCorso = False Then
                                            Exit Sub
                                        End If
                                    Catch ex As CNCException
                                        Dim frm As New frmEmergenza()
                                        frm.Mess = ex.Description
                                        frm.ShowDialog()
                                        IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                        Exit Sub
                                    Catch ex As Exception
                                    End Try
                                    Delay(SecondiRitardoFoto)
                                    MessageToWebCamApp(SharedLingua.MLingua(19, "Analisi immagine acquisita primo crocino..."))
                                    cmdFound.IsEnabled = False

                                    posCrocino1 = myparse.ParseBitmap("1") 'Segnalazione crocino non trovato
                                    cmdFound.IsEnabled = True

                                    AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati

                                    posMacchina1 = MachinePosition()

                                    Dim machine As New MachineModel(True)
                                    Dim ptCrocinoReale = myparse.RealPosition(posMacchina1, posCrocino1)
                                    ' No resume flag is set on a mark 1 miss here either, so the
                                    ' next click repeats mark 1.
                                    If posCrocino1.X = 0 And posCrocino1.Y = 0 Then
                                        File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                        MessageToWebCamApp("!" & SharedLingua.MLingua(20, "Primo crocino non trovato, ripetere lettura"))
                                        Torretta(10, True)
                                        Delay(SecondiRitardo)
                                        VerificaSeScartareFoglio()
                                        Exit Sub
                                    End If

                                    ' Subtracting the camera offset from the detected position
                                    ' gives the head position centred on mark 1. Starting the move
                                    ' to mark 2 from there, not from posMacchina1, keeps mark 1's
                                    ' off-centre error in the image from carrying over to mark 2.
                                    Dim rX As Double = ptCrocinoReale.X - ConvertUM("mm", machine.OffsetCamera.X)
                                    Dim rY As Double = ptCrocinoReale.Y - ConvertUM("mm", machine.OffsetCamera.Y)
                                    ' Example: RealPosition (120.4, 80.2) and a converted camera
                                    ' offset of (50, 30) give (70.4, 50.2), the head position that
                                    ' would centre mark 1.
                                    Dim ptCrocinoRealeN As New Point(rX, rY)

                                    ' The stored value is still posMacchina1, the head position at
                                    ' capture, not the centred position computed above.
                                    File.WriteAllText(LavorazioneShared.PathSettings & "\lastCropMarkPosition.dat", Str(posMacchina1.X) & ";" & Str(posMacchina1.Y))

                                    'Lettura secondo Crocino

                                    MessageToWebCamApp(SharedLingua.MLingua(21, "Primo crocino trovato, posizionamento sul crocino seguente in corso..."))
                                    File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")

                                    Dim dif_x As Double = listaPosTeoricheCrocini(1).X - listaPosTeoricheCrocini(0).X
                                    Dim dif_y As Double = listaPosTeoricheCrocini(1).Y - listaPosTeoricheCrocini(0).Y

                                    Dim difCrociniOriginali As New Size

                                    difCrociniOriginali = New Size(dif_x, dif_y)

                                    Dim moveto As New Point

                                    ' The unrotated target adds the theoretical 1-2 spacing to the
                                    ' centred position. Example: centred (70.4, 50.2) and spacing
                                    ' (300, 0) give (370.4, 50.2).
                                    moveto.X = ptCrocinoRealeN.X + difCrociniOriginali.Width
                                    moveto.Y = ptCrocinoRealeN.Y + difCrociniOriginali.Height

                                    If CRSettings.CropMarkType.ToUpper = "S" AndAlso AngoloCrociniQuadrati <> -1000 Then
                                        Dim hipo As Double = difCrociniOriginali.Width * Math.Sin(AngoloCrociniQuadrati * Math.PI / 180)
                                        Dim opo As Double = difCrociniOriginali.Width * Math.Cos(AngoloCrociniQuadrati * Math.PI / 180)
                                        ' The rotated target also starts from the centred
                                        ' position, not from MachinePosition as in the two- and
                                        ' three-mark branches.
                                        moveto = New Point(ptCrocinoRealeN.X + opo, ptCrocinoRealeN.Y + hipo)
                                    End If

                                    Dim currGoToX As Double = MachinePosition().X

                                    GoToPosition(New Point(Millimetri(moveto.X), Millimetri(moveto.Y)))
                                    WaitEndOfPositioning()

                                    If letturaInCorso = False Then
                                        Exit Sub
                                    End If
                                    MessageToWebCamApp(SharedLingua.MLingua(22, "Analisi immagine acquisita secondo crocino..."))
                                    Delay(SecondiRitardo)
                                End If


                                'Lettura secondo Crocino
                                If ripartireDaTerzoCrocino = False Then

                                    ' Mark 2 capture, skipped only on a resume at mark 3 or mark
                                    ' 4.
                                    PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                    Try
                                        AspettaFoto()
                                        If letturaInCorso = False Then
                                            Exit Sub
                                        End If
                                    Catch ex As CNCException
                                        Dim frm As New frmEmergenza()
                                        frm.Mess = ex.Description
                                        frm.ShowDialog()
                                        IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                        Exit Sub
                                    Catch ex As Exception
                                    End Try
                                    Delay(SecondiRitardoFoto)
                                    MessageToWebCamApp(SharedLingua.MLingua(22, "Analisi immagine acquisita secondo crocino..."))
                                    cmdFound.IsEnabled = False

                                    posCrocino2 = myparse.ParseBitmap("2") 'Segnalazione crocino non trovato
                                    cmdFound.IsEnabled = True
                                    AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati


                                    posMacchina2 = MachinePosition()
                                    File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")

                                    If posCrocino2.X = 0 And posCrocino2.Y = 0 Then
                                        MessageToWebCamApp("!" & SharedLingua.MLingua(24, "Secondo crocino non trovato, posizionarsi manualmente."))
                                        Torretta(10, True)
                                        File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                        ' Only the mark 2 flag is set; this block runs only while
                                        ' the mark 3 flag is False, so the next click skips mark 1
                                        ' and captures mark 2 again.
                                        ripartireDaSecondoCrocino = True
                                        VerificaSeScartareFoglio()
                                        Exit Sub
                                    End If

                                    MessageToWebCamApp(SharedLingua.MLingua(25, "Secondo crocino trovato, posizionamento sul crocino seguente in corso..."))
                                    Dim dif_x As Double = listaPosTeoricheCrocini(2).X - listaPosTeoricheCrocini(1).X
                                    Dim dif_y As Double = listaPosTeoricheCrocini(2).Y - listaPosTeoricheCrocini(1).Y

                                    Dim difCrociniOriginali As New Size

                                    difCrociniOriginali = New Size(dif_x, dif_y)


                                    Dim PR1X As Double = posMacchina1.X + myparse.FromPixelToUM(posCrocino1.X)
                                    Dim PR2X As Double = posMacchina2.X + myparse.FromPixelToUM(posCrocino2.X)
                                    Dim PR1Y As Double = posMacchina1.Y + myparse.FromPixelToUM(posCrocino1.Y)
                                    Dim PR2Y As Double = posMacchina2.Y + myparse.FromPixelToUM(posCrocino2.Y)
                                    ' AngoloReale12 is stored in the branch-level local so the
                                    ' mark 3 block below can use it for the move to mark 4 in the
                                    ' same click.
                                    AngoloReale12 = 360 - AngleBetween(New Point(PR1X, PR1Y), New Point(PR2X, PR2Y))

                                    Dim hipo As Double = difCrociniOriginali.Height * Math.Sin(AngoloReale12 * Math.PI / 180)
                                    Dim opo As Double = difCrociniOriginali.Height * Math.Cos(AngoloReale12 * Math.PI / 180)
                                    ' Same perpendicular move as in the three-mark branch, from
                                    ' the head position at mark 2.
                                    Dim moveto As New Point(MachinePosition().X - hipo, MachinePosition().Y + opo)

                                    GoToPosition(New Point(Millimetri(moveto.X), Millimetri(moveto.Y)))
                                    WaitEndOfPositioning()

                                    If letturaInCorso = False Then
                                        Exit Sub
                                    End If
                                    ' The (0) to (5) suffixes show in the status how far the
                                    ' capture sequence for mark 3 got before a stop or an exit.
                                    MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & " (0)")
                                    Delay(SecondiRitardo)
                                End If

                                ' This block captures mark 3 and moves to mark 4; a resume at mark
                                ' 4 skips it and keeps the stored mark 3 values.
                                If ripartireDaQuartoCrocino = False Then
                                    ' When resuming from mark 3, the block that set AngoloReale12
                                    ' was skipped in this call. The angle is therefore recomputed
                                    ' here from the stored readings of marks 1 and 2, because the
                                    ' move from mark 3 to mark 4 below depends on it.
                                    If ripartireDaTerzoCrocino = True Then
                                        Dim difTerzo_x As Double = listaPosTeoricheCrocini(2).X - listaPosTeoricheCrocini(1).X
                                        Dim difTerzo_y As Double = listaPosTeoricheCrocini(2).Y - listaPosTeoricheCrocini(1).Y

                                        Dim difCrociniTerzo As New Size

                                        difCrociniTerzo = New Size(difTerzo_x, difTerzo_y)

                                        Dim PR1X As Double = posMacchina1.X + myparse.FromPixelToUM(posCrocino1.X)
                                        Dim PR2X As Double = posMacchina2.X + myparse.FromPixelToUM(posCrocino2.X)
                                        Dim PR1Y As Double = posMacchina1.Y + myparse.FromPixelToUM(posCrocino1.Y)
                                        Dim PR2Y As Double = posMacchina2.Y + myparse.FromPixelToUM(posCrocino2.Y)
                                        AngoloReale12 = 360 - AngleBetween(New Point(PR1X, PR1Y), New Point(PR2X, PR2Y))

                                        Dim hipoTerzo As Double = difCrociniTerzo.Height * Math.Sin(AngoloReale12 * Math.PI / 180)
                                        Dim opoTerzo As Double = difCrociniTerzo.Height * Math.Cos(AngoloReale12 * Math.PI / 180)

                                    End If

                                    MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & " (1)")

                                    PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                    MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & " (2)")
                                    Try
                                        MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & " (3)")
                                        AspettaFoto()
                                        MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & " (4)")
                                        If letturaInCorso = False Then
                                            MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & " (5)")
                                            Exit Sub
                                        End If
                                    Catch ex As CNCException
                                        Dim frm As New frmEmergenza()
                                        frm.Mess = ex.Description
                                        frm.ShowDialog()
                                        IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                        Exit Sub
                                    Catch ex As Exception
                                    End Try
                                    Delay(SecondiRitardoFoto)

                                    cmdFound.IsEnabled = False
                                    posCrocino3 = myparse.ParseBitmap("3") 'Segnalazione crocino non trovato
                                    cmdFound.IsEnabled = True

                                    AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati


                                    posMacchina3 = MachinePosition()


                                    ' A mark 3 miss sends the next click past marks 1 and 2 into
                                    ' this block, where AngoloReale12 is rebuilt before the move
                                    ' to mark 4.
                                    If posCrocino3.X = 0 And posCrocino3.Y = 0 Then
                                        MessageToWebCamApp("!" & SharedLingua.MLingua(27, "Terzo crocino non trovato, ripetere lettura"))
                                        Torretta(10, True)
                                        Delay(SecondiRitardo)
                                        File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                        ripartireDaSecondoCrocino = True
                                        ripartireDaTerzoCrocino = True
                                        VerificaSeScartareFoglio()
                                        Exit Sub
                                    Else
                                        ' Unlike the three-mark branch, the resume flags are not
                                        ' cleared on this success; they are cleared only when mark
                                        ' 4 is found.
                                        MessageToWebCamApp(SharedLingua.MLingua(28, "Terzo crocino trovato"))
                                        File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")

                                    End If

                                    Dim dif_x As Double = listaPosTeoricheCrocini(2).X - listaPosTeoricheCrocini(3).X
                                    Dim dif_y As Double = listaPosTeoricheCrocini(2).Y - listaPosTeoricheCrocini(3).Y

                                    Dim difCrociniOriginali As New Size

                                    ' The spacing is mark 3 minus mark 4 and goes into a Size,
                                    ' which rejects negative values, so mark 4 must not lie beyond
                                    ' mark 3 in X or Y. Only Width drives the move.
                                    difCrociniOriginali = New Size(dif_x, dif_y)

                                    ' The head moves to mark 4 back along the 1-2 direction by the
                                    ' X spacing of marks 3 and 4: (-W*cos a, -W*sin a). W is mark
                                    ' 3 minus mark 4, so its sign sets the direction. Example: W =
                                    ' 300 and a = 1 give about -299.95 in X and -5.24 in Y.
                                    Dim hipo As Double = difCrociniOriginali.Width * Math.Cos(AngoloReale12 * Math.PI / 180)
                                    Dim opo As Double = difCrociniOriginali.Width * Math.Sin(AngoloReale12 * Math.PI / 180)
                                    Dim moveto As New Point(MachinePosition().X - hipo, MachinePosition().Y - opo)

                                    GoToPosition(New Point(Millimetri(moveto.X), Millimetri(moveto.Y)))
                                    WaitEndOfPositioning()

                                    If letturaInCorso = False Then
                                        Exit Sub
                                    End If
                                    MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (0)")

                                    Delay(SecondiRitardo)
                                End If

                                ' The same step markers for mark 4; the number shown identifies
                                ' the last step reached.
                                MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (1)")
                                ' The mark 4 capture runs on every click that reaches here,
                                ' whether the head arrived by the move above or was placed by hand
                                ' after a miss.
                                PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (2)")
                                Try
                                    MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (3)")
                                    AspettaFoto()
                                    MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (4)")
                                    If letturaInCorso = False Then
                                        MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (5)")
                                        Exit Sub
                                    End If
                                Catch ex As CNCException
                                    Dim frm As New frmEmergenza()
                                    frm.Mess = ex.Description
                                    frm.ShowDialog()
                                    IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                    Exit Sub
                                Catch ex As Exception
                                End Try
                                Delay(SecondiRitardoFoto)

                                cmdFound.IsEnabled = False

                                posCrocino4 = myparse.ParseBitmap("4") 'Segnalazione crocino non trovato
                                cmdFound.IsEnabled = True
                                AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati

                                posMacchina4 = MachinePosition()


                                If posCrocino4.X = 0 And posCrocino4.Y = 0 Then
                                    MessageToWebCamApp("!" & SharedLingua.MLingua(ANG_CONT_TRATTO, "Quarto crocino non trovato, ripetere lettura"))
                                    Torretta(10, True)
                                    Delay(SecondiRitardo)
                                    File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                    ' A miss on mark 4 sets all three flags, so the next click
                                    ' goes straight to the mark 4 capture. The earlier marks keep
                                    ' their stored values.
                                    ripartireDaSecondoCrocino = True
                                    ripartireDaTerzoCrocino = True
                                    ripartireDaQuartoCrocino = True
                                    VerificaSeScartareFoglio()
                                    Exit Sub
                                Else
                                    MessageToWebCamApp(SharedLingua.MLingua(31, "Quarto crocino trovato"))
                                    File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                    ' Cleared only on success, so any earlier miss keeps the
                                    ' resume point until this mark is found.
                                    ripartireDaSecondoCrocino = False
                                    ripartireDaTerzoCrocino = False
                                    ripartireDaQuartoCrocino = False
                                End If

                                LavorazioneShared.Machine = New MachineModel(True)

                                'parto da bottom right e vado verso top righ

                                Dim PosTeoric1 As New Point(listaPosTeoricheCrocini(0).X + dimCrocino / 2, listaPosTeoricheCrocini(0).Y + dimCrocino / 2)
                                Dim PosTeoric2 As New Point(listaPosTeoricheCrocini(1).X + dimCrocino / 2, listaPosTeoricheCrocini(1).Y + dimCrocino / 2)
                                Dim PosTeoric3 As New Point(listaPosTeoricheCrocini(2).X + dimCrocino / 2, listaPosTeoricheCrocini(2).Y + dimCrocino / 2)
                                Dim PosTeoric4 As New Point(listaPosTeoricheCrocini(3).X + dimCrocino / 2, listaPosTeoricheCrocini(3).Y + dimCrocino / 2)

                                ' Each measured mark goes through RealPosition with its own head
                                ' and pixel pair, and all four are then made relative to mark 1's
                                ' theoretical centre.
                                Dim PosReale1 As Point = myparse.RealPosition(posMacchina1, posCrocino1)
                                Dim PosReale2 As Point = myparse.RealPosition(posMacchina2, posCrocino2)
                                Dim PosReale3 As Point = myparse.RealPosition(posMacchina3, posCrocino3)
                                ' All four marks are measured in this branch, so mark 4 is
                                ' independent of the other three. fctUScalare and fctVScalare
                                ' differ from 1 by the sheet's actual distortion, and MatrixX
                                ' applies a real projective correction.
                                Dim PosReale4 As Point = myparse.RealPosition(posMacchina4, posCrocino4)

                                PosReale1 = New Point(PosReale1.X - PosTeoric1.X, PosReale1.Y - PosTeoric1.Y)
                                PosReale2 = New Point(PosReale2.X - PosTeoric1.X, PosReale2.Y - PosTeoric1.Y)
                                PosReale3 = New Point(PosReale3.X - PosTeoric1.X, PosReale3.Y - PosTeoric1.Y)
                                PosReale4 = New Point(PosReale4.X - PosTeoric1.X, PosReale4.Y - PosTeoric1.Y)

                                ' The list is cleared first, so after this click it holds exactly
                                ' the four measured centres, in mark order.
                                If SoloLetturaCrocini = True Then
                                    lstPosiozioneCrociniLetta.Clear()
                                    lstPosiozioneCrociniLetta.Add(New Point(ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.X) + posMacchina1.X + myparse.FromPixelToUM(posCrocino1.X) - myparse.FromPixelToUM(RisoluzioneBMP.Width / 2),
                                                                  ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.Y) + posMacchina1.Y + myparse.FromPixelToUM(posCrocino1.Y) - myparse.FromPixelToUM(RisoluzioneBMP.Height / 2)))
                                    lstPosiozioneCrociniLetta.Add(New Point(ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.X) + posMacchina2.X + myparse.FromPixelToUM(posCrocino2.X) - myparse.FromPixelToUM(RisoluzioneBMP.Width / 2),
                                                                  ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.Y) + posMacchina2.Y + myparse.FromPixelToUM(posCrocino2.Y) - myparse.FromPixelToUM(RisoluzioneBMP.Height / 2)))
                                    lstPosiozioneCrociniLetta.Add(New Point(ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.X) + posMacchina3.X + myparse.FromPixelToUM(posCrocino3.X) - myparse.FromPixelToUM(RisoluzioneBMP.Width / 2),
                                                                  ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.Y) + posMacchina3.Y + myparse.FromPixelToUM(posCrocino3.Y) - myparse.FromPixelToUM(RisoluzioneBMP.Height / 2)))
                                    lstPosiozioneCrociniLetta.Add(New Point(ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.X) + posMacchina4.X + myparse.FromPixelToUM(posCrocino4.X) - myparse.FromPixelToUM(RisoluzioneBMP.Width / 2),
                                                                  ConvertUM("mm", LavorazioneShared.Machine.OffsetCamera.Y) + posMacchina4.Y + myparse.FromPixelToUM(posCrocino4.Y) - myparse.FromPixelToUM(RisoluzioneBMP.Height / 2)))


                                    ' One-shot, as in the other branches. The job geometry is left
                                    ' untouched when only positions are read.
                                    SoloLetturaCrocini = False
                                    Exit Sub
                                Else

                                    ' Marks 1 and 3 are diagonal corners, so this Rect gives the
                                    ' full theoretical width and height.
                                    Dim rect As New Rect(PosTeoric1, PosTeoric3)
                                    Dim lunghezzaX As Double = rect.Width
                                    Dim lunghezzaY As Double = rect.Height

                                    Dim MatrixTeo = New MatrixNA(1 / lunghezzaX, 0, 0, 0, 1 / lunghezzaY, 0, 0, 0, 1) 'convert in matrix to pixel with a resize matrix

                                    ' Edge A is measured mark 1 to mark 2 and edge B measured mark
                                    ' 1 to mark 4, so both sides of MatrixReale are real, and mark
                                    ' 3 is the corner MatrixX bends the unit square to.
                                    Dim deltaA_X As Double = PosReale2.X - PosReale1.X
                                    Dim deltaA_Y As Double = PosReale2.Y - PosReale1.Y
                                    Dim deltaB_X As Double = PosReale4.X - PosReale1.X
                                    Dim deltaB_Y As Double = PosReale4.Y - PosReale1.Y

                                    Dim M11 As Double = deltaA_X
                                    Dim M12 As Double = deltaA_Y
                                    Dim M21 As Double = deltaB_X
                                    Dim M22 As Double = deltaB_Y
                                    Dim offsetX As Double = PosReale1.X
                                    Dim offsetY As Double = PosReale1.Y

                                    Dim MatrixReale As New MatrixNA(M11, M12, 0, M21, M22, 0, offsetX, offsetY, 1)

                                    ' Same solve as the two-mark branch. With a measured mark 4,
                                    ' det is the area spanned by the real edges 1-2 and 1-4.
                                    Dim det As Double = (M11 * M22 - M12 * M21)

                                    ' Example: A (300, 0), B (0, 200) and mark 3 at (306, 200)
                                    ' relative to mark 1 give det 60000, u = 200*306/60000 = 1.02
                                    ' and v = 300*200/60000 = 1, the case worked through for
                                    ' MatrixX in the two-mark branch.
                                    Dim fctUScalare As Double = (M22 * PosReale3.X - M21 * PosReale3.Y + M21 * offsetY - M22 * offsetX) / det
                                    Dim fctVScalare As Double = (M11 * PosReale3.Y - M12 * PosReale3.X + M12 * offsetX - M11 * offsetY) / det


                                    M11 = fctUScalare / (fctUScalare + fctVScalare - 1)
                                    M22 = fctVScalare / (fctUScalare + fctVScalare - 1)
                                    offsetX = M11 - 1
                                    offsetY = M22 - 1
                                    Dim MatrixX As New MatrixNA(M11, 0, offsetX, 0, M22, offsetY, 0, 0, 1)

                                    Dim MyMatrix = MatrixTeo * MatrixX * MatrixReale
                                    Dim lstPassList As New List(Of PassElement)

                                    If CutOutCropMarks = False Then
                                        For i = 0 To DirectCast(MyPassP, Passepartout).PassElements.Count - 1
                                            If DirectCast(MyPassP, Passepartout).PassElements(i).CutIndex <> -100 Then
                                                lstPassList.Add(DirectCast(MyPassP, Passepartout).PassElements(i))
                                            End If
                                        Next
                                    Else
                                        For i = 0 To DirectCast(MyPassP, Passepartout).PassElements.Count - 1
                                            If DirectCast(MyPassP, Passepartout).PassElements(i).CutIndex = -100 Then
                                                DirectCast(MyPassP, Passepartout).PassElements(i).CutIndex = 0
                                                lstPassList.Add(DirectCast(MyPassP, Passepartout).PassElements(i))
                                            End If
                                        Next
                                        CutOutCropMarks = False
                                    End If

                                    DirectCast(MyPassP, Passepartout).PassElements.Clear()

                                    For i = 0 To lstPassList.Count - 1
                                        DirectCast(MyPassP, Passepartout).PassElements.Add(lstPassList(i))
                                    Next

                                    CanvasPP.Children.Clear()

                                    DirectCast(MyPassP, Passepartout).Path = ""
                                    dopNamePass.Content = ""
                                    LavorazioneShared.Machine = New MachineModel(True)
                                    ' The element loop is the same as in the two- and three-mark
                                    ' branches.
                                    For Each item In DirectCast(MyPassP, Passepartout).PassElements
                                        Dim lstLayer As New List(Of Short)
                                        Dim lstTypeOfCut As New List(Of VStudioClass.EnumClass.TypeOfCut)
                                        Dim lstUtensili As New List(Of String)

                                        Dim noDel As String = item.Apertures(0).CuttingGroup
                                        lstLayer.Clear()
                                        lstTypeOfCut.Clear()
                                        lstUtensili.Clear()

                                        For k = 0 To item.ObjTemplate.pathgeo.count - 1
                                            lstLayer.Add(item.Apertures(k).Layer)
                                            lstTypeOfCut.Add(item.Apertures(k).CutType)
                                            lstUtensili.Add(item.Apertures(k).UtensileCode)
                                        Next

                                        Dim PathGeoOfTmp As PathGeometry
                                        PathGeoOfTmp = DirectCast(item.ObjTemplate, V000).PathGeo(0).Clone
                                        PathGeoOfTmp = TrasformGeo.AddValToPoint(PathGeoOfTmp, -PosTeoric1.X, -PosTeoric1.Y)

                                        Dim myPol As Polygon = FunzioniESub.fromPfigureToPolygon(PathGeoOfTmp.Figures(0))
                                        Dim poltransf = New NonAffinePolygonTransformer
                                        poltransf.Polygons.Clear()
                                        poltransf.Polygons.Add(myPol)
                                        poltransf.Matrix = MyMatrix
                                        Dim pFig = FunzioniESub.fromPolygonToPathfigure(poltransf.TransformedPolygon(0))
                                        PathGeoOfTmp.Figures.Clear()
                                        PathGeoOfTmp.Figures.Add(pFig)
                                        PathGeoOfTmp = TrasformGeo.AddValToPoint(PathGeoOfTmp, PosTeoric1.X, PosTeoric1.Y)
                                        Dim MyPath = New V000(New List(Of PathGeometry) From {PathGeoOfTmp})


                                        item.ReBuild(MyPath.clone(False), lstLayer, lstTypeOfCut, lstUtensili)
                                        item.Apertures(0).CuttingGroup = noDel
                                    Next

                                    DirectCast(MyPassP, Passepartout).Width = Format(DirectCast(MyPassP, Passepartout).GetGlobalBounds.Width * 1.3, "0.00")
                                    DirectCast(MyPassP, Passepartout).Height = Format(DirectCast(MyPassP, Passepartout).GetGlobalBounds.Height * 1.3, "0.00")
                                    lblMatWValue.Content = DirectCast(MyPassP, Passepartout).Width
                                    lblMatHValue.Content = DirectCast(MyPassP, Passepartout).Height

                                    CalcolaCanvasSize()
                                    DoEvents(Me.Dispatcher)

                                    ' ripartireDaQuartoCrocino is not reset here; it was already
                                    ' cleared when mark 4 was found, as were the other two.
                                    ripartireDaSecondoCrocino = False
                                    ripartireDaTerzoCrocino = False

                                    listaPosTeoricheCrocini.Clear()

                                    LuceTelecamera(False)

                                    If CicloAutoOn Then
                                        AbortLettura(False)
                                    Else
                                        AbortLettura(True)
                                    End If
                                    DoEvents(Me.Dispatcher)

                                    If ICSetting.CutAfterReading Then
                                        If ICSetting.EnableLocalCutting Then
                                            cmdCutDir_Click(Me, Nothing)
                                        Else
                                            cmdCut_Click(Me, Nothing)
                                        End If
                                    End If

                                End If
                            End If
                            ' With several readings, each entry of listaLetture has its own four
                            ' theoretical marks in CMList and its own elements in PassList. Each
                            ' is measured and warped with its own matrix, and MyPassP is rebuilt
                            ' from all of them after the loop.
                            If listaLetture.Count > 0 Then
                                If letturaInCorso = True Then
                                    ' PosIniziale and AngoloReale12 are locals of this click; on a
                                    ' resume at mark 3 the angle is rebuilt before use, and
                                    ' PosIniziale is set only when mark 1 is captured.
                                    Dim PosIniziale As Point
                                    Dim AngoloReale12 As Double
                                    ' The loop starts at RipartireDaLettura, which advances after
                                    ' each completed reading (1625). A miss leaves the loop, and
                                    ' the next click resumes at the unfinished reading, so
                                    ' finished PassList items are not transformed twice.
                                    For iL = RipartireDaLettura To listaLetture.Count - 1
                                        Dim CurrentLettura = listaLetture(iL)

                                        ' The offsets are reset only when reading 0 runs. A resume
                                        ' at a later reading keeps the values set after reading 0.
                                        If iL = 0 Then
                                            OffsetMultiXmm = 0
                                            OffsetMultiYmm = 0
                                        End If

                                        ' From the second reading on, the area being read is drawn
                                        ' and highlighted. The marks are removed again at 1626
                                        ' once the reading is done.
                                        If iL > 0 Then
                                            ' The rectangle corner is the reading's first mark
                                            ' less ConvertUM("mm", 1) in X and Y.
                                            DisegnaRettanglo(CurrentLettura.PosizionePrimoCrocinoPersort.X - ConvertUM("mm", 1), CurrentLettura.PosizionePrimoCrocinoPersort.Y - ConvertUM("mm", 1))
                                            EvidenziaArea(CurrentLettura)
                                        End If


                                        VariabiliGlobali.frmI = Me

                                        'Lettura primo Crocino
                                        If ripartireDaSecondoCrocino = False Then
                                            ' For readings after the first, the head goes to the
                                            ' next reading's first mark corrected by OffsetMulti.
                                            ' Example: a mark at 300 with OffsetMultiXmm -48.5
                                            ' goes to 251.5 plus half the mark size.
                                            ' spostamentoSuPrimoCrocino is cleared after the move
                                            ' and set again only when a first mark is found
                                            ' (1290). A retry after a miss therefore does not move
                                            ' the head away from where the operator placed it.
                                            If iL <> 0 And spostamentoSuPrimoCrocino = True Then
                                                GoToPosition(New Point(Millimetri(CurrentLettura.PosizionePrimoCrocinoPersort.X) + OffsetMultiXmm + dimCrocino / 2, Millimetri(CurrentLettura.PosizionePrimoCrocinoPersort.Y) + OffsetMultiYmm + dimCrocino / 2))
                                                WaitEndOfPositioning()
                                                If letturaInCorso = False Then
                                                    Exit Sub
                                                Else
                                                    spostamentoSuPrimoCrocino = False
                                                    Delay(SecondiRitardo)
                                                End If
                                            End If

                                            ' The mark 1 capture for this reading; on a resume at
                                            ' mark 2 or later this block is skipped and the stored
                                            ' mark 1 values are reused.
                                            PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                            Try
                                                AspettaFoto()
                                                If letturaInCorso = False Then
                                                    Exit Sub
                                                End If
                                            Catch ex As CNCException
                                                Dim frm As New frmEmergenza()
                                                frm.Mess = ex.Description
                                                frm.ShowDialog()
                                                IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                                Exit Sub
                                            Catch ex As Exception
                                            End Try
                                            Delay(SecondiRitardoFoto)
                                            MessageToWebCamApp(SharedLingua.MLingua(19, "Analisi immagine acquisita primo crocino..."))
                                            cmdFound.IsEnabled = False

                                            ' Reading 0 parses with "1" and later readings with
                                            ' "10"; the found test and everything after it are the
                                            ' same for both.
                                            If iL = 0 Then
                                                posCrocino1 = myparse.ParseBitmap("1") 'Segnalazione crocino non trovato
                                            Else
                                                posCrocino1 = myparse.ParseBitmap("10") 'Segnalazione crocino non trovato
                                            End If
                                            cmdFound.IsEnabled = True

                                            AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati

                                            posMacchina1 = MachinePosition()

                                            Dim machine As New MachineModel(True)
                                            ' PosIniziale is the measured table position of this
                                            ' reading's mark 1; only reading 0's value is kept
                                            ' beyond this block.
                                            PosIniziale = myparse.RealPosition(posMacchina1, posCrocino1)
                                            ' PosCrocinoReale keeps the measured first mark of
                                            ' reading 0 for the offset computed at 1629.
                                            If iL = 0 Then
                                                PosCrocinoReale = PosIniziale
                                            End If

                                            ' A miss leaves the whole loop; RipartireDaLettura is
                                            ' unchanged, so the next click restarts this reading
                                            ' at mark 1.
                                            If posCrocino1.X = 0 And posCrocino1.Y = 0 Then
                                                File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                                MessageToWebCamApp("!" & SharedLingua.MLingua(20, "Primo crocino non trovato, ripetere lettura"))
                                                Torretta(10, True)
                                                Delay(SecondiRitardo)
                                                VerificaSeScartareFoglio()
                                                Exit Sub
                                            Else

                                                If iL = 0 Then
                                                    ' lastCropMarkPosition.dat is written only for
                                                    ' reading 0, not for later readings.
                                                    File.WriteAllText(LavorazioneShared.PathSettings & "\lastCropMarkPosition.dat", Str(posMacchina1.X) & ";" & Str(posMacchina1.Y))
                                                End If
                                                spostamentoSuPrimoCrocino = True
                                            End If

                                            'Lettura secondo Crocino
                                            MessageToWebCamApp(SharedLingua.MLingua(21, "Primo crocino trovato, posizionamento sul crocino seguente in corso..."))
                                            File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")

                                            Dim dif_x As Double = CurrentLettura.CMList(1).X
                                            Dim dif_y As Double = CurrentLettura.CMList(1).Y

                                            Dim difCrociniOriginali As New Size

                                            ' CMList holds each reading's theoretical mark
                                            ' positions. Their differences give the spacing used
                                            ' for the moves, as listaPosTeoricheCrocini does in
                                            ' the single-reading branches.
                                            Dim Xdif = dif_x - CurrentLettura.CMList(0).X
                                            Dim Ydif = dif_y - CurrentLettura.CMList(0).Y
                                            difCrociniOriginali = New Size(Xdif, Ydif)

                                            Dim moveto As New Point

                                            ' As in the two-mark branch, the target is the head
                                            ' position at mark 1 plus the CMList spacing, without
                                            ' centring on the measured mark.
                                            moveto.X = posMacchina1.X + difCrociniOriginali.Width
                                            moveto.Y = posMacchina1.Y + difCrociniOriginali.Height

                                            If CRSettings.CropMarkType.ToUpper = "S" AndAlso AngoloCrociniQuadrati <> -1000 Then
                                                Dim hipo As Double = difCrociniOriginali.Width * Math.Sin(AngoloCrociniQuadrati * Math.PI / 180)
                                                Dim opo As Double = difCrociniOriginali.Width * Math.Cos(AngoloCrociniQuadrati * Math.PI / 180)
                                                moveto = New Point(MachinePosition().X + opo, MachinePosition().Y + hipo)
                                            End If

                                            GoToPosition(New Point(Millimetri(moveto.X), Millimetri(moveto.Y)))
                                            WaitEndOfPositioning()

                                            If letturaInCorso = False Then
                                                Exit Sub
                                            End If
                                            MessageToWebCamApp(SharedLingua.MLingua(22, "Analisi immagine acquisita secondo crocino..."))


                                            Delay(SecondiRitardo)
                                        End If

                                        If ripartireDaTerzoCrocino = False Then

                                            ' Mark 2 capture for this reading, skipped on a resume
                                            ' at mark 3 or mark 4.
                                            PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                            Try
                                                AspettaFoto()
                                                If letturaInCorso = False Then
                                                    Exit Sub
                                                End If
                                            Catch ex As CNCException
                                                Dim frm As New frmEmergenza()
                                                frm.Mess = ex.Description
                                                frm.ShowDialog()
                                                IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                                Exit Sub
                                            Catch ex As Exception
                                            End Try
                                            Delay(SecondiRitardoFoto)
                                            MessageToWebCamApp(SharedLingua.MLingua(22, "Analisi immagine acquisita secondo crocino..."))
                                            cmdFound.IsEnabled = False

                                            posCrocino2 = myparse.ParseBitmap("2") 'Segnalazione crocino non trovato
                                            cmdFound.IsEnabled = True
                                            AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati


                                            posMacchina2 = MachinePosition()
                                            File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")

                                            If posCrocino2.X = 0 And posCrocino2.Y = 0 Then
                                                MessageToWebCamApp("!" & SharedLingua.MLingua(24, "Secondo crocino non trovato, posizionarsi manualmente."))
                                                Torretta(10, True)
                                                File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                                ' The next click re-enters the loop at the same
                                                ' reading, skips mark 1 and captures mark 2 at the
                                                ' current head position.
                                                ripartireDaSecondoCrocino = True
                                                VerificaSeScartareFoglio()
                                                Exit Sub
                                            End If

                                            MessageToWebCamApp(SharedLingua.MLingua(25, "Secondo crocino trovato, posizionamento sul crocino seguente in corso..."))
                                            ' The move to mark 3 uses the Y difference of
                                            ' CMList(1) and CMList(2), applied perpendicular to
                                            ' the measured 1-2 line as in the four-mark branch.
                                            Dim dif_x As Double = CurrentLettura.CMList(2).X
                                            Dim dif_y As Double = CurrentLettura.CMList(2).Y

                                            Dim difCrociniOriginali As New Size

                                            Dim xdif = dif_x - CurrentLettura.CMList(1).X
                                            Dim ydif = dif_y - CurrentLettura.CMList(1).Y
                                            difCrociniOriginali = New Size(xdif, ydif)

                                            Dim PR1X As Double = posMacchina1.X + myparse.FromPixelToUM(posCrocino1.X)
                                            Dim PR2X As Double = posMacchina2.X + myparse.FromPixelToUM(posCrocino2.X)
                                            Dim PR1Y As Double = posMacchina1.Y + myparse.FromPixelToUM(posCrocino1.Y)
                                            Dim PR2Y As Double = posMacchina2.Y + myparse.FromPixelToUM(posCrocino2.Y)
                                            ' AngoloReale12 is kept in the click-level local so
                                            ' the mark 3 block can use it for the move to mark 4.
                                            AngoloReale12 = 360 - AngleBetween(New Point(PR1X, PR1Y), New Point(PR2X, PR2Y))

                                            Dim hipo As Double = difCrociniOriginali.Height * Math.Sin(AngoloReale12 * Math.PI / 180)
                                            Dim opo As Double = difCrociniOriginali.Height * Math.Cos(AngoloReale12 * Math.PI / 180)
                                            Dim moveto As New Point(MachinePosition().X - hipo, MachinePosition().Y + opo)

                                            GoToPosition(New Point(Millimetri(moveto.X), Millimetri(moveto.Y)))
                                            WaitEndOfPositioning()

                                            If letturaInCorso = False Then
                                                Exit Sub
                                            End If
                                            MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & "(0)")
                                            Delay(SecondiRitardo)
                                        End If

                                        'Lettura terzo Crocino
                                        If ripartireDaQuartoCrocino = False Then
                                            ' Same as the four-mark branch. On a resume from mark
                                            ' 3, AngoloReale12 is rebuilt from the stored marks 1
                                            ' and 2 before the move to mark 4.
                                            If ripartireDaTerzoCrocino = True Then
                                                Dim difTerzo_x As Double = CurrentLettura.CMList(2).X
                                                Dim difTerzo_y As Double = CurrentLettura.CMList(2).Y

                                                Dim difCrociniTerzo As New Size

                                                Dim xdif = difTerzo_x - CurrentLettura.CMList(1).X
                                                Dim ydif = difTerzo_y - CurrentLettura.CMList(1).Y
                                                difCrociniTerzo = New Size(xdif, ydif)

                                                Dim PR1X As Double = posMacchina1.X + myparse.FromPixelToUM(posCrocino1.X)
                                                Dim PR2X As Double = posMacchina2.X + myparse.FromPixelToUM(posCrocino2.X)
                                                Dim PR1Y As Double = posMacchina1.Y + myparse.FromPixelToUM(posCrocino1.Y)
                                                Dim PR2Y As Double = posMacchina2.Y + myparse.FromPixelToUM(posCrocino2.Y)
                                                AngoloReale12 = 360 - AngleBetween(New Point(PR1X, PR1Y), New Point(PR2X, PR2Y))

                                                Dim hipoTerzo As Double = difCrociniTerzo.Height * Math.Sin(AngoloReale12 * Math.PI / 180)
                                                Dim opoTerzo As Double = difCrociniTerzo.Height * Math.Cos(AngoloReale12 * Math.PI / 180)
                                            End If

                                            MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & "(1)")

                                            PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                            MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & "(2)")
                                            Try
                                                MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & "(3)")
                                                AspettaFoto()
                                                MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & "(4)")
                                                If letturaInCorso = False Then
                                                    MessageToWebCamApp(SharedLingua.MLingua(26, "Analisi immagine acquisita terzo crocino...") & "(5)")
                                                    Exit Sub
                                                End If
                                            Catch ex As CNCException
                                                Dim frm As New frmEmergenza()
                                                frm.Mess = ex.Description
                                                frm.ShowDialog()
                                                IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                                Exit Sub
                                            Catch ex As Exception
                                            End Try
                                            Delay(SecondiRitardoFoto)

                                            cmdFound.IsEnabled = False
                                            posCrocino3 = myparse.ParseBitmap("3") 'Segnalazione crocino non trovato
                                            cmdFound.IsEnabled = True

                                            AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati


                                            posMacchina3 = MachinePosition()


                                            If posCrocino3.X = 0 And posCrocino3.Y = 0 Then
                                                MessageToWebCamApp("!" & SharedLingua.MLingua(27, "Terzo crocino non trovato, ripetere lettura"))
                                                Torretta(10, True)
                                                Delay(SecondiRitardo)
                                                File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                                ' As in the four-mark branch, the next click skips
                                                ' marks 1 and 2 for this reading and rebuilds the
                                                ' angle before capturing mark 3.
                                                ripartireDaSecondoCrocino = True
                                                ripartireDaTerzoCrocino = True
                                                VerificaSeScartareFoglio()
                                                Exit Sub
                                            Else
                                                ' The resume flags are not cleared here; they are
                                                ' cleared only when mark 4 is found.
                                                MessageToWebCamApp(SharedLingua.MLingua(28, "Terzo crocino trovato"))
                                                File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")

                                            End If

                                            Dim dif_x As Double = CurrentLettura.CMList(2).X
                                            Dim dif_y As Double = CurrentLettura.CMList(2).Y

                                            dif_x = dif_x - CurrentLettura.CMList(3).X
                                            dif_y = dif_y - CurrentLettura.CMList(3).Y

                                            Dim difCrociniOriginali As New Size

                                            ' The spacing is CMList(2) minus CMList(3) and goes
                                            ' into a Size, which rejects negative values, so
                                            ' CMList(3) must not exceed CMList(2) in X or Y.
                                            difCrociniOriginali = New Size(dif_x, dif_y)

                                            ' Same move as in the four-mark branch, with the
                                            ' spacing taken from CMList(2) minus CMList(3).
                                            Dim hipo As Double = difCrociniOriginali.Width * Math.Cos(AngoloReale12 * Math.PI / 180)
                                            Dim opo As Double = difCrociniOriginali.Width * Math.Sin(AngoloReale12 * Math.PI / 180)
                                            Dim moveto As New Point(MachinePosition().X - hipo, MachinePosition().Y - opo)

                                            GoToPosition(New Point(Millimetri(moveto.X), Millimetri(moveto.Y)))
                                            WaitEndOfPositioning()

                                            If letturaInCorso = False Then
                                                Exit Sub
                                            End If
                                        End If

                                        ' Unlike the four-mark branch, this status and the
                                        ' SecondiRitardo wait run even on a resume at mark 4,
                                        ' since they sit after the If.
                                        MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (0)")

                                        Delay(SecondiRitardo)

                                        MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (1)")
                                        ' Mark 4 is captured wherever the head is, after the move
                                        ' above or after manual positioning.
                                        PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
                                        MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (2)")
                                        Try
                                            MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (3)")
                                            AspettaFoto()
                                            MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (4)")
                                            If letturaInCorso = False Then
                                                MessageToWebCamApp(SharedLingua.MLingua(29, "Analisi immagine acquisita quarto crocino...") & " (5)")
                                                Exit Sub
                                            End If
                                        Catch ex As CNCException
                                            Dim frm As New frmEmergenza()
                                            frm.Mess = ex.Description
                                            frm.ShowDialog()
                                            IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                                            Exit Sub
                                        Catch ex As Exception
                                        End Try
                                        Delay(SecondiRitardoFoto)

                                        cmdFound.IsEnabled = False
                                        posCrocino4 = myparse.ParseBitmap("4") 'Segnalazione crocino non trovato
                                        cmdFound.IsEnabled = True
                                        AngoloCrociniQuadrati = myparse.AngoloCrociniQuadrati

                                        posMacchina4 = MachinePosition()


                                        ' RipartireDaLettura is unchanged, so the next click
                                        ' re-enters this reading with all three flags set and goes
                                        ' straight to mark 4.
                                        If posCrocino4.X = 0 And posCrocino4.Y = 0 Then
                                            MessageToWebCamApp("!" & SharedLingua.MLingua(ANG_CONT_TRATTO, "Quarto crocino non trovato, ripetere lettura"))
                                            Torretta(10, True)
                                            Delay(SecondiRitardo)
                                            File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                            ripartireDaSecondoCrocino = True
                                            ripartireDaTerzoCrocino = True
                                            ripartireDaQuartoCrocino = True
                                            VerificaSeScartareFoglio()
                                            Exit Sub
                                        Else
                                            MessageToWebCamApp(SharedLingua.MLingua(31, "Quarto crocino trovato"))
                                            File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
                                            ' Clearing all three flags on success lets the next
                                            ' reading in this same loop start at its own mark 1.
                                            ripartireDaSecondoCrocino = False
                                            ripartireDaTerzoCrocino = False
                                            ripartireDaQuartoCrocino = False
                                        End If

                                        LavorazioneShared.Machine = New MachineModel(True)

                                        'parto da bottom right e vado verso top righ

                                        Dim PosTeoric1 As New Point(CurrentLettura.CMList(0).X + dimCrocino / 2, CurrentLettura.CMList(0).Y + dimCrocino / 2)
                                        ' The theoretical centres come from this reading's CMList,
                                        ' not from listaPosTeoricheCrocini, so each reading has
                                        ' its own origin and size.
                                        Dim PosTeoric2 As New Point(CurrentLettura.CMList(1).X + dimCrocino / 2, CurrentLettura.CMList(1).Y + dimCrocino / 2)
                                        Dim PosTeoric3 As New Point(CurrentLettura.CMList(2).X + dimCrocino / 2, CurrentLettura.CMList(2).Y + dimCrocino / 2)
                                        Dim PosTeoric4 As New Point(CurrentLettura.CMList(3).X + dimCrocino / 2, CurrentLettura.CMList(3).Y + dimCrocino / 2)

                                        ' Measured positions of this reading's four marks, made
                                        ' relative to its own theoretical mark 1 below.
                                        Dim PosReale1 As Point = myparse.RealPosition(posMacchina1, posCrocino1)
                                        Dim PosReale2 As Point = myparse.RealPosition(posMacchina2, posCrocino2)
                                        Dim PosReale3 As Point = myparse.RealPosition(posMacchina3, posCrocino3)
                                        Dim PosReale4 As Point = myparse.RealPosition(posMacchina4, posCrocino4)

                                        PosReale1 = New Point(PosReale1.X - PosTeoric1.X, PosReale1.Y - PosTeoric1.Y)
                                        PosReale2 = New Point(PosReale2.X - PosTeoric1.X, PosReale2.Y - PosTeoric1.Y)
                                        PosReale3 = New Point(PosReale3.X - PosTeoric1.X, PosReale3.Y - PosTeoric1.Y)
                                        PosReale4 = New Point(PosReale4.X - PosTeoric1.X, PosReale4.Y - PosTeoric1.Y)


                                        ' Marks 1 and 3 of CMList are diagonal corners, so the
                                        ' Rect gives this reading's theoretical width and height.
                                        Dim rect As New Rect(PosTeoric1, PosTeoric3)
                                        Dim lunghezzaX As Double = rect.Width
                                        Dim lunghezzaY As Double = rect.Height

                                        Dim MatrixTeo = New MatrixNA(1 / lunghezzaX, 0, 0, 0, 1 / lunghezzaY, 0, 0, 0, 1) 'convert in matrix to pixel with a resize matrix

                                        Dim deltaA_X As Double = PosReale2.X - PosReale1.X
                                        Dim deltaA_Y As Double = PosReale2.Y - PosReale1.Y
                                        Dim deltaB_X As Double = PosReale4.X - PosReale1.X
                                        Dim deltaB_Y As Double = PosReale4.Y - PosReale1.Y

                                        Dim M11 As Double = deltaA_X
                                        Dim M12 As Double = deltaA_Y
                                        Dim M21 As Double = deltaB_X
                                        Dim M22 As Double = deltaB_Y
                                        Dim offsetX As Double = PosReale1.X
                                        Dim offsetY As Double = PosReale1.Y

                                        Dim MatrixReale As New MatrixNA(M11, M12, 0, M21, M22, 0, offsetX, offsetY, 1)

                                        ' Same solve for u and v as in the four-mark branch; a det
                                        ' of 0 makes this reading's factors Infinity or NaN.
                                        Dim det As Double = (M11 * M22 - M12 * M21)

                                        Dim fctUScalare As Double = (M22 * PosReale3.X - M21 * PosReale3.Y + M21 * offsetY - M22 * offsetX) / det
                                        Dim fctVScalare As Double = (M11 * PosReale3.Y - M12 * PosReale3.X + M12 * offsetX - M11 * offsetY) / det


                                        M11 = fctUScalare / (fctUScalare + fctVScalare - 1)
                                        M22 = fctVScalare / (fctUScalare + fctVScalare - 1)
                                        offsetX = M11 - 1
                                        offsetY = M22 - 1
                                        Dim MatrixX As New MatrixNA(M11, 0, offsetX, 0, M22, offsetY, 0, 0, 1)

                                        Dim MyMatrix = MatrixTeo * MatrixX * MatrixReale

                                        ' Each reading transforms its own PassList in place with
                                        ' its own matrix. MyPassP is rebuilt from all readings
                                        ' only after the loop.
                                        For Each item In CurrentLettura.PassList
                                            Dim lstLayer As New List(Of Short)
                                            Dim lstTypeOfCut As New List(Of VStudioClass.EnumClass.TypeOfCut)
                                            Dim lstUtensili As New List(Of String)
                                            Dim noDel As String = item.Apertures(0).CuttingGroup
                                            lstLayer.Clear()
                                            lstTypeOfCut.Clear()
                                            lstUtensili.Clear()
                                            ' LavorazioneShared.Machine is replaced for every
                                            ' element here, while the single-reading branches
                                            ' replace it once before their loop.
                                            LavorazioneShared.Machine = New MachineModel(True)
                                            For k = 0 To item.ObjTemplate.pathgeo.count - 1
                                                lstLayer.Add(item.Apertures(k).Layer)
                                                lstTypeOfCut.Add(item.Apertures(k).CutType)
                                                lstUtensili.Add(item.Apertures(k).UtensileCode)
                                            Next

                                            Dim PathGeoOfTmp As PathGeometry
                                            PathGeoOfTmp = DirectCast(item.ObjTemplate, V000).PathGeo(0).Clone
                                            PathGeoOfTmp = TrasformGeo.AddValToPoint(PathGeoOfTmp, -PosTeoric1.X, -PosTeoric1.Y)
                                            Dim myPol As Polygon = FunzioniESub.fromPfigureToPolygon(PathGeoOfTmp.Figures(0))
                                            Dim poltransf = New NonAffinePolygonTransformer
                                            poltransf.Polygons.Clear()
                                            poltransf.Polygons.Add(myPol)
                                            poltransf.Matrix = MyMatrix
                                            Dim pFig = FunzioniESub.fromPolygonToPathfigure(poltransf.TransformedPolygon(0))
                                            PathGeoOfTmp.Figures.Clear()
                                            PathGeoOfTmp.Figures.Add(pFig)
                                            PathGeoOfTmp = TrasformGeo.AddValToPoint(PathGeoOfTmp, PosTeoric1.X, PosTeoric1.Y)
                                            Dim MyPath = New V000(New List(Of PathGeometry) From {PathGeoOfTmp})

                                            item.ReBuild(MyPath.clone(False), lstLayer, lstTypeOfCut, lstUtensili)
                                            item.Apertures(0).CuttingGroup = noDel
                                        Next

                                        RipartireDaLettura += 1
                                        RimuoviRettangoli()
                                        RimuoviArea()
                                        If iL = 0 Then
                                            ' After reading 0, OffsetMultiXmm and OffsetMultiYmm
                                            ' hold how far the first mark lay from theory, in mm,
                                            ' minus the camera offset, so the camera offset is
                                            ' already folded in. Example: measured 101.5,
                                            ' theoretical 100 and camera offset 50 give 1.5 - 50 =
                                            ' -48.5.
                                            OffsetMultiXmm = Millimetri(PosCrocinoReale.X - PosTeoric1.X) - LavorazioneShared.Machine.OffsetCamera.X
                                            OffsetMultiYmm = Millimetri(PosCrocinoReale.Y - PosTeoric1.Y) - LavorazioneShared.Machine.OffsetCamera.Y
                                        End If


                                    Next

                                    ' MyPassP is refilled from every reading's PassList and always
                                    ' leaves out CutIndex -100 elements; CutOutCropMarks plays no
                                    ' part here.
                                    DirectCast(MyPassP, Passepartout).PassElements.Clear()

                                    For Each itemV In listaLetture
                                        For Each item In itemV.PassList
                                            If item.CutIndex <> -100 Then
                                                DirectCast(MyPassP, Passepartout).PassElements.Add(item)
                                            End If
                                        Next
                                    Next

                                    ' As in the single-reading branches, the canvas is emptied and
                                    ' only resized afterwards.
                                    CanvasPP.Children.Clear()

                                    DirectCast(MyPassP, Passepartout).Path = ""
                                    dopNamePass.Content = ""

                                    ' The size is taken from the bounds of every reading's
                                    ' elements together, since PassElements now holds all of them.
                                    DirectCast(MyPassP, Passepartout).Width = Format(DirectCast(MyPassP, Passepartout).GetGlobalBounds.Width * 1.3, "0.00")
                                    DirectCast(MyPassP, Passepartout).Height = Format(DirectCast(MyPassP, Passepartout).GetGlobalBounds.Height * 1.3, "0.00")
                                    lblMatWValue.Content = DirectCast(MyPassP, Passepartout).Width
                                    lblMatHValue.Content = DirectCast(MyPassP, Passepartout).Height

                                    CalcolaCanvasSize()
                                    DoEvents(Me.Dispatcher)

                                    ripartireDaSecondoCrocino = False
                                    ripartireDaTerzoCrocino = False
                                    ripartireDaQuartoCrocino = False
                                    ' Resetting the index and clearing listaLetture ends the
                                    ' multi-reading job, so the next click starts again at reading
                                    ' 0.
                                    RipartireDaLettura = 0
                                    listaLetture.Clear()

                                    LuceTelecamera(False)

                                    ' The same AbortLettura choice as in the single-reading
                                    ' branches closes the multi-reading job.
                                    If CicloAutoOn Then
                                        AbortLettura(False)
                                    Else
                                        AbortLettura(True)
                                    End If
                                    DoEvents(Me.Dispatcher)

                                    ' Cutting, when enabled, starts only after every reading is
                                    ' warped and MyPassP is refilled.
                                    If ICSetting.CutAfterReading Then
                                        If ICSetting.EnableLocalCutting Then
                                            cmdCutDir_Click(Me, Nothing)
                                        Else
                                            cmdCut_Click(Me, Nothing)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Ends the NostriCrocini path after any branch or when none applied, so it
                        ' never reaches the controller query in the Else.
                        Exit Sub
                    Else

                        ' rispostaEcu receives the controller's reply from CallTxCnc; 200 is only
                        ' the StringBuilder's initial capacity.
                        Dim rispostaEcu As New Text.StringBuilder(200)


                        ' Two calls go to the controller through CallTxCnc: the command string
                        ' ended by a carriage return, then Chr(23). The reply left in rispostaEcu
                        ' is parsed for X and Y below.
                        CallTxCnc("@71X3Y3" & vbCr, rispostaEcu)
                        CallTxCnc(Chr(23), rispostaEcu)
                        ' IndexOf is 0-based and Mid is 1-based, hence the +1. X is read from
                        ' character 2 up to before Y, and Y from after Y up to before Z. Example:
                        ' "X120.5Y80.25Z0" gives nPosY = 7 and nPosYend = 13, so Mid(s, 2, 5) =
                        ' "120.5" and Mid(s, 8, 5) = "80.25". Val stops at the first character it
                        ' cannot read and always takes a period as the decimal separator.
                        Dim nPosYend = rispostaEcu.ToString.IndexOf("Z") + 1
                        Dim nPosY = rispostaEcu.ToString.IndexOf("Y") + 1
                        ' If the reply has no Y, nPosY is 0 and Mid gets a negative length, which
                        ' throws ArgumentException. The outer Catch ex As Exception then shows the
                        ' message and aborts the reading.
                        XReale = Val(Mid(rispostaEcu.ToString, 2, nPosY - 2))
                        YReale = Val(Mid(rispostaEcu.ToString, nPosY + 1, nPosYend - nPosY - 1))


                        ' AppendAllText with an empty string creates M1.dat if it is missing and
                        ' leaves existing content unchanged.
                        IO.File.AppendAllText(ICSetting.ExternalSoftwarePath & "\M1.dat", "")

                        ' cmdStartWebCam stays disabled and UltimaOperazione is set to 1 before
                        ' the timer starts.
                        cmdStartWebCam.IsEnabled = False
                        UltimaOperazione = 1

                        lblMess.Content = SharedLingua.MLingua(12, "Attendere il completamento delle operazioni")

                        ' The handler returns here while tmrCorcini runs on; the remaining steps
                        ' happen in the timer.
                        tmrCorcini.Start()
                    End If


                Catch ex As VStudioWDLL.CNCException
                    ' A CNCException that escapes the inner handlers shows the emergency form and
                    ' is logged, but the reading is not aborted and cmdFound is left as it was.
                    Dim frm As New frmEmergenza()
                    frm.Mess = ex.Description
                    frm.ShowDialog()
                    IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                Catch ex As Exception
                    ' Any other exception re-enables cmdFound, which a parse may have left
                    ' disabled, shows the message and ends the reading with the same AbortLettura
                    ' choice as a completed reading.
                    cmdFound.IsEnabled = True
                    MsgBox(ex.Message, MsgBoxStyle.Critical)
                    If CicloAutoOn Then AbortLettura(False) Else AbortLettura(True)
                End Try
            End If
        End If
    End Sub

#End Region

End Class
