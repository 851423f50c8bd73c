' Runs one automatic cutting session and then stores its statistics. Cut takes one of two paths
' depending on the PLC type. The non-Atlas path loops on waiting for start and vacuum, then runs
' CicloLavorazione. The Atlas path can also resume a paused job, copies the program file for the
' active station and sends control characters before AvanzamentoLavoro. Both loops repeat while
' LavorazioneON stays true and jump to their exit label when Stopped is set or LavorazioneON is
' cleared; the cycle's timing and piece count are then appended to the data recording XML.
Imports System.IO
Imports VStudioClass.CommandClass
Imports VStudioClass.EnumClass
Imports dorvoNix
Imports System.Windows.Threading
Imports System.Timers
Imports System.ComponentModel

Partial Public Class Lavorazione

    ''' <summary>
    ''' LavorazioneON is the flag both loops test, so it is set before anything can clear it during
    ''' the session.
    ''' </summary>
    Public Sub Cut()
        ScaricareFoglio = False
        LavorazioneON = True
        StatoMacchina(MachineStatus.Lavorazione)

        ' A fresh start creates a new cycle record and calls the Disattiva routines; on resume the
        ' existing record keeps accumulating the running job.
        If Resumed = False Then
            CurrentCuttingCycle = New DataRecordingCuttingCycle
            DisattivaTangenza(True)
            DisattivaOffsetZTemp(True)
            DisattivaDiscesaLenta(True)
        End If

        ' The Atlas PLC takes the Else branch, the only path that honours Resumed.
        If Machine.PLCBy <> VStudioClass.EnumClass.PLCBYCODE.Atlas Then

            Try
                InizioLavorazione()

                ' Start and Stop are disabled only while VerificaPreliminareLavorazione runs; if
                ' it throws, the Catch blocks below do not enable them again.
                RaiseEvent EnableStart(Me, False)
                RaiseEvent EnableStop(Me, False)

                VerificaPreliminareLavorazione()

                RaiseEvent EnableStart(Me, True)
                RaiseEvent EnableStop(Me, True)


                ' Busy-waits, pumping UI messages, until other code sets AspiratoreOK. The flag is
                ' then reset so the next session prompts again, and the session is abandoned if
                ' LavorazioneON was cleared while waiting.
                If AspiratoreRichiesto() Then
                    RaiseEvent MessaggioAspiratore(Me)
                    While AspiratoreOK = False
                        CallDoEvents()

                    End While
                    AspiratoreOK = False
                    If LavorazioneON = False Then GoTo FineCicloAuto
                    RaiseEvent SelectTabItemMessLav(Me)

                    CallDoEvents()
                End If

                While LavorazioneON
                    ' EndMode is "COMPLETED" until a start is accepted and then becomes
                    ' "INTERRUPTED". A pass that exits before start keeps "COMPLETED"; one that
                    ' fails later keeps "INTERRUPTED" unless a handler overwrites it.
                    CurrentCuttingCycle.EndMode = "COMPLETED"

                    FaseDiTaglio = True

                    AttesaStart()
                    If Stopped = True Or LavorazioneON = False Then GoTo FineCicloAuto

                    ' AttesaStart is repeated until VacuumOK returns True, so cutting cannot begin
                    ' without vacuum.
                    While (VacuumOK() = False)
                        AttesaStart()
                    End While
                    If Stopped = True Or LavorazioneON = False Then GoTo FineCicloAuto

                    CurrentCuttingCycle.EndMode = "INTERRUPTED"

                    ' With an empty layer list the pass goes straight to FineLavorazione.
                    If Not ListaLayerDaLavorare.Count = 0 Then
                        STARTPremuto()
                        ' WorkingConfigurations is rebuilt from the active station's list:
                        ' Sinistra uses the SX list and any other station uses DX.
                        If StazioneAttiva = Stazioni.Sinistra Then
                            WorkingConfigurations.Clear()
                            WorkingConfigurations.AddRange(WorkingConfigurationsSX)
                        Else
                            WorkingConfigurations.Clear()
                            WorkingConfigurations.AddRange(WorkingConfigurationsDX)
                        End If

                        VerificaPreliminareLavorazioneStazione()
                        GestioneMessaggiDopoPrimoStart()
                        PausaBarriereON()
                        CicloLavorazione()
                    End If

                    FineLavorazione()
                End While

FineCicloAuto:
            Catch ex As CNCException
                ' A CNCException whose Description is "Stopped" counts as a normal stop: only
                ' Stopped is reset, with no emergency state and no log entry.
                If Not ex.Description = "Stopped" Then
                    CallEccezioneCNC(ex)
                    MsgMonitor(ex.Description, True)
                    ' The pipe message is sent only when CicloAuto.FLG exists in PathSettings.
                    If File.Exists(PathSettings & "\CicloAuto.FLG") Then CallPipeMessage("EMERGENZA")
                    CurrentCuttingCycle.EndMode = "EMERGENCY"
                    ' CreateDirectory does nothing if the folder exists; it makes sure
                    ' AppendAllText has a target. Each line holds the date, time, Description and
                    ' Message.
                    Directory.CreateDirectory(VSettings.DataRecordingPath)
                    File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                    StatoMacchina(MachineStatus.Emergency)
                Else
                    Stopped = False
                End If
            Catch ex As Exception
                ' Other exceptions raise EccezioneGenerica and mark the cycle "ERROR", but do not
                ' switch the machine to Emergency or write the log.
                RaiseEvent EccezioneGenerica(Me, ex)
                MsgMonitor(ex.Message, True)
                If File.Exists(PathSettings & "\CicloAuto.FLG") Then CallPipeMessage("EMERGENZA")
                CurrentCuttingCycle.EndMode = "ERROR"
            End Try

        Else

            Try
                ' On resume the checks, InizioLavorazione and the vacuum prompt are skipped. Here
                ' the check runs before InizioLavorazione, the reverse of the non-Atlas order.
                If Resumed = False Then

                    RaiseEvent EnableStart(Me, False)
                    RaiseEvent EnableStop(Me, False)

                    VerificaPreliminareLavorazione()

                    RaiseEvent EnableStart(Me, True)
                    RaiseEvent EnableStop(Me, True)

                    InizioLavorazione()

                    If AspiratoreRichiesto() Then
                        RaiseEvent MessaggioAspiratore(Me)
                        While AspiratoreOK = False
                            CallDoEvents()

                        End While
                        AspiratoreOK = False
                        If LavorazioneON = False Then GoTo FineCicloAuto2

                        RaiseEvent SelectTabItemMessLav(Me)

                        CallDoEvents()
                    End If

                End If

                While LavorazioneON
                    If Not Resumed Then

                        CurrentCuttingCycle.EndMode = "COMPLETED"

                        FaseDiTaglio = True
                        ' In ServerMode nobody presses start, so a missing station falls back to
                        ' Sinistra.
                        If Not ServerMode Then
                            AttesaStart()
                        Else
                            If StazioneAttiva = StazioneInesistente Then StazioneAttiva = Stazioni.Sinistra
                        End If

                        If Stopped = True Or LavorazioneON = False Then GoTo FineCicloAuto2
                        While (VacuumOK() = False)
                            AttesaStart()
                        End While
                        If Stopped = True Or LavorazioneON = False Then GoTo FineCicloAuto2


                        CurrentCuttingCycle.EndMode = "INTERRUPTED"

                        ' SelettoriPompaEVuoto(False) is called only once vacuum has been
                        ' confirmed.
                        SelettoriPompaEVuoto(False)

                        ' Without an on-board keyboard the UI keeps Stop available and blocks
                        ' Start during cutting.
                        If Machine.TastieraABordo = False Then
                            RaiseEvent EnableStop(Me, True)
                            RaiseEvent EnableStart(Me, False)
                        End If
                        If Not ListaLayerDaLavorare.Count = 0 Then
                            STARTPremuto()
                            If StazioneAttiva = Stazioni.Sinistra Then
                                WorkingConfigurations.Clear()
                                WorkingConfigurations.AddRange(WorkingConfigurationsSX)
                            Else
                                WorkingConfigurations.Clear()
                                WorkingConfigurations.AddRange(WorkingConfigurationsDX)
                            End If

                            VerificaPreliminareLavorazioneStazione()
                            GestioneMessaggiDopoPrimoStart()
                            PausaBarriereON()
                            Try
                                If StazioneAttiva = Stazioni.Destra Then
                                    ' The folder is BaseDirectory with its last backslash removed.
                                    ' For example "C:\App\" gives "C:\App", so "C:\App\_DX_" &
                                    ' inFile overwrites "C:\App\" & inFile. The message list is
                                    ' then replaced with the station's own list.
                                    File.Copy(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\_DX_" & inFile, AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\" & inFile, True)
                                    lstMessaggi.Clear()
                                    lstMessaggi.InsertRange(0, lstMessaggiDX)
                                Else
                                    File.Copy(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\_SX_" & inFile, AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\" & inFile, True)
                                    lstMessaggi.Clear()
                                    lstMessaggi.InsertRange(0, lstMessaggiSX)
                                End If
                                ' Chr(30) is sent only after the station file copy succeeds.
                                OutCommand(Chr(30), False)
                            Catch ex As Exception
                                ' Rethrowing hands copy failures to the outer handlers, which end
                                ' the session.
                                Throw

                            End Try
                        End If
                    Else
                        ' Resume path: releases the telescopic clamp of the active station and
                        ' sends its T command. T17 is sent only on two-station machines.
                        FaseDiTaglio = True
                        If StazioneAttiva = Stazioni.Destra Then
                            Bloccaggio(Bloccaggi.Telescopiche, Stazioni.Destra, False)
                            OutCommand("T18", False)
                            ' Example: X_ZeroPezzoDX 3000 and a right-station work width of 1200
                            ' give OffsetXStazioneDestra 1800.
                            OffsetXStazioneDestra = Machine.X_ZeroPezzoDX - DimensioneComplessivaLavorazione(Stazioni.Destra).Width
                        Else
                            Bloccaggio(Bloccaggi.Telescopiche, Stazioni.Sinistra, False)
                            If Machine.Stations = 2 Then
                                OutCommand("T17", False)
                            End If
                        End If
                        PausaBarriereON()
                        ' Chr(26) and then "{" are sent before Machine.Pause is cleared and the
                        ' status returns to Lavorazione.
                        OutCommand(Chr(26), False)
                        OutCommand("{", True)

                        If Machine.TastieraABordo = False Then
                            RaiseEvent EnableStop(Me, True)
                            RaiseEvent EnableStart(Me, False)
                        End If

                        Machine.Pause = False

                        StatoMacchina(MachineStatus.Lavorazione)
                    End If
                    ' Cleared after every pass, so only the first pass after a resume takes the
                    ' resume branch.
                    Resumed = False

                    AvanzamentoLavoro()

                    FineLavorazione()
                End While
FineCicloAuto2:
            Catch ex As CNCException
                If Not ex.Description = "Stopped" Then
                    CallEccezioneCNC(ex)
                    MsgMonitor(ex.Description, True)
                    If File.Exists(PathSettings & "\CicloAuto.FLG") Then CallPipeMessage("EMERGENZA")
                    CurrentCuttingCycle.EndMode = "EMERGENCY"
                    Directory.CreateDirectory(VSettings.DataRecordingPath)
                    File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                    StatoMacchina(MachineStatus.Emergency)
                Else
                    Stopped = False
                End If
            Catch ex As Exception
                RaiseEvent EccezioneGenerica(Me, ex)
                MsgMonitor(ex.Message, True)
                If File.Exists(PathSettings & "\CicloAuto.FLG") Then CallPipeMessage("EMERGENZA")
                CurrentCuttingCycle.EndMode = "ERROR"
            End Try
        End If
        Try
            ' Statistics are computed on every exit path, including emergencies, errors and stops.
            CurrentCuttingCycle.EndTime = Now.ToString
            ' CuttingTime is the whole seconds between StartTime and now.
            CurrentCuttingCycle.CuttingTime = DateDiff(DateInterval.Second, CurrentCuttingCycle.StartTime, Now)


            ' Pieces is the sum of Done over all projects recorded in this cycle.
            Dim Pieces As Long
            For Each p As DataRecordingProject In CurrentCuttingCycle.Projects
                Pieces += p.Done
            Next p
            CurrentCuttingCycle.Pieces = Pieces
            ' Example: 600 seconds over 4 pieces gives 150. Any exception from the division or the
            ' assignment is ignored, so recording still proceeds with zero pieces.
            Try : CurrentCuttingCycle.CuttingTimePerPiece = CurrentCuttingCycle.CuttingTime / Pieces : Catch ex As Exception : End Try

            ' The whole history is read and rewritten. Months are matched by the MonthName text of
            ' the current month, and days by day number.
            Dim DataRecording As DataRecording = DataRecording.ReadXML
            Dim Month As DataRecordingMonth = DataRecording.Months.Find(Function(p As DataRecordingMonth) p.Month = MonthName(Now.Month))
            If IsNothing(Month) Then
                ' A new month holds a single day, so Item(0) is that day.
                Month = New DataRecordingMonth(Now.Month)
                Month.Days.Add(New DataRecordingDay(Now.Day))
                Month.Days.Item(0).Cycles.Add(CurrentCuttingCycle)
                DataRecording.Months.Add(Month)
            Else
                Dim Day As DataRecordingDay = Month.Days.Find(Function(p As DataRecordingDay) p.DayOfMonth = Now.Day)
                If IsNothing(Day) Then
                    Month.Days.Add(New DataRecordingDay(Now.Day))
                    ' The day just added is the last in the list, hence Count - 1.
                    Month.Days.Item(Month.Days.Count - 1).Cycles.Add(CurrentCuttingCycle)
                Else
                    Day.Cycles.Add(CurrentCuttingCycle)
                End If
            End If
            ' WriteXML persists the updated history containing the new cycle.
            DataRecording.WriteXML()
        Catch ex As Exception
            ' Recording failures are shown to the operator with the stack trace and are not
            ' rethrown, so Cut still returns normally.
            MsgBox("DataRecording:" & ex.Message.ToString & " - " & ex.StackTrace)
        End Try

    End Sub

End Class
