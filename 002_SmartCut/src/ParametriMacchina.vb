' Loads the settings, crop-mark and tool files, then fills the machine, crop and per-tool
' parameters from the PLC's E0 table. It also keeps the selected entry in machinemodels.xml in
' step with the connected machine. Every read goes through LeggiE0, which sends one query per cell
' and returns a number string, falling back to "0"; ScriviE0 writes a cell back.
' AggiornaParametriMacchinaDaPLC must run first, because it creates the VSettings, CropSettings
' and ListaTools objects that LeggiParametriMacchina fills. At startup, row 997, rows 0 to 9, the
' serial from LeggiMatricola and the _LastBackup.dat log decide whether a backup is restored,
' after which the program ends.
Imports System.IO
Imports System.Xml
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioWDLL
Imports VStudioClassFW4


Public Module ParametriMacchina

    ''' <summary>
    ''' After the files are loaded, this returns normally only when the controller is marked or
    ''' empty (row 997 = 9999, or rows 0 to 9 all zero) and DaSincronazzare returns False. A
    ''' controller that is neither marked nor empty stops at the SET BACKUP MODE message, and every
    ''' restore path also ends the program.
    ''' </summary>
    Public Sub AggiornaParametriMacchinaDaPLC()
        Dim PathSetting As String = LavorazioneShared.PathSettings & "\settings\settings.xml"
        LavorazioneShared.VSettings = New Setting(PathSetting)

        PathSetting = LavorazioneShared.PathSettings & "\settings\cropmark.xml"
        LavorazioneShared.CropSettings = New CropMarkSettings(PathSetting)

        LavorazioneShared.ListaTools = Tools.LoadToolsFromFile(LavorazioneShared.PathSettings & "\settings\tools.xml", False)

        'Se sono su un impianto nuovo, primo avvio, azzera tutto
        If Val(LeggiE0(997, 2)) = 9999 Or TuttiZeri() Then

            ' DaSincronazzare returns True both for an EMPTY log and for a serial mismatch. The
            ' EMPTY case ends at the next check, so the restore below is reached only when the
            ' connected machine's serial differs from the third line of _LastBackup.dat.
            If DaSincronazzare() Then
                'Sto leggendo il log
                If File.ReadAllText(LavorazioneShared.PathSettings & "\_LastBackup.dat").ToString.ToUpper = "EMPTY" Then
                    MsgBox(SharedLingua.MLingua(76, "SET BACKUP MODE"), MsgBoxStyle.Critical)
                    End

                End If
                ' Row 995 must hold 1234 unless the controller is all zeros. And does not
                ' short-circuit, so TuttiZeri queries the PLC again even when row 995 matches.
                If Not CDbl(LeggiE0(995, 2)) = 1234 And Not TuttiZeri() Then
                    MsgBox("Incopatible sofrware version. Start Settings to begin conversion", MsgBoxStyle.Exclamation)
                    End
                End If

                ' RestoreBackup returns -1 on success; any other value is passed to MLingua as a
                ' message index. The program ends after either message, so the restored settings
                ' are only read on the next start.
                Dim RetVal = SincroBackup.RestoreBackup(LavorazioneShared.VSettings.BackupMode, LeggiMatricola(), LavorazioneShared.PathSettings, "")


                If Not RetVal = -1 Then
                    'Backup andato male. Esco
                    MsgBox(SharedLingua.MLingua(RetVal, ""), MsgBoxStyle.Critical)
                    End
                Else
                    'Backup andato bene
                    MsgBox(SharedLingua.MLingua(77, "Settings restored, Smart Cut will be closed"), MsgBoxStyle.Information)
                    ' On FAGOR controllers "&22" is sent as a soft reset before the program exits.
                    If LavorazioneShared.Machine.PLCBy = PLCBYCODE.FAGOR Then LavorazioneShared.OutCommand("&22", False) 'Soft Reset

                    End
                End If

            End If

        Else
            MsgBox(SharedLingua.MLingua(76, "SET BACKUP MODE"), MsgBoxStyle.Critical)
            End

        End If

    End Sub

    ''' <summary>
    ''' Deselecting and selecting are two separate load-edit-save passes over machinemodels.xml, and
    ''' only the first entry whose Selected is true is cleared. Because el is Object, Selected is
    ''' read through late binding and its text is converted to Boolean. If no Model matches, the
    ''' cleared state has already been saved when the program ends.
    ''' </summary>
    Public Sub SettaMacchinaCollegataDiDefault(ByVal MachineModel As String)
        Dim ModelFound As Boolean = False
        Dim MachineXML As XDocument = XDocument.Load(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")
        For Each el As Object In MachineXML.Descendants("MachineModels")
            If el.Element("Selected").Value Then
                el.Element("Selected").SetValue(False)
                MachineXML.Save(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")
                Exit For
            End If
        Next

        ' The file is reloaded so the second pass starts from the file as just saved.
        MachineXML = XDocument.Load(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")
        For Each el As Object In MachineXML.Descendants("MachineModels")
            If el.Element("Model").Value = MachineModel Then
                el.Element("Selected").SetValue(True)
                MachineXML.Save(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")
                ModelFound = True
                Exit For
            End If
        Next

        If Not ModelFound Then
            MsgBox("Critical error. Machine " & MachineModel & " non found in file MachineModel.xml." & vbCrLf & "Vstudio Upgrade is needed.", MsgBoxStyle.Critical)
            End
        End If
    End Sub
    ''' <summary>
    ''' The enum values are written as integers into the first entry whose Selected is true. If no
    ''' entry is selected, nothing is saved.
    ''' </summary>
    Public Sub SettaControloSuMacchinaCollegata(ByVal Controllo As PLC, ByVal controlloby As PLCBYCODE)
        Dim MachineXML As XDocument = XDocument.Load(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")
        For Each el As Object In MachineXML.Descendants("MachineModels")
            If el.Element("Selected").Value Then
                el.Element("PLCModel").SetValue(CInt(Controllo))
                el.Element("PLCBy").SetValue(CInt(controlloby))
                MachineXML.Save(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")
                Exit For
            End If
        Next
    End Sub

    Public Sub LoadMat()
        LavorazioneShared.listaMats = Mat.LoadFromFile(LavorazioneShared.PathSettings & "\settings\mats.xml", False)
    End Sub

    ''' <summary>
    ''' Clear empties the old list object before the reference is replaced, so any other holder of
    ''' that list then sees it empty.
    ''' </summary>
    Public Sub loadMatDet()
        LavorazioneShared.listaMatsDet.Clear()

        LavorazioneShared.listaMatsDet = CuttingParameter.loadMatDet(LavorazioneShared.PathSettings & "\settings\cuttingparameter.xml", "")


    End Sub

    ''' <summary>
    ''' This uses the same clear-then-replace order as loadMatDet.
    ''' </summary>
    Public Sub LoadDetTool()
        LavorazioneShared.listaDetTools.Clear()

        LavorazioneShared.listaDetTools = ToolsDetail.LoadToolsDetails(LavorazioneShared.PathSettings & "\settings\toolsdetail.xml")

    End Sub
    ''' <summary>
    ''' Sends one "%81 E0[row][column]" query and parses PlcResponse. The value is the text before
    ''' the first "$", or before "_" when there is no "$"; for example, "12.5$" gives "12.5". The
    ''' result is "0" when the reply has neither marker, when it contains "E-" (checked upper-cased,
    ''' so "1.2e-05" too), or when the prefix is not numeric. In the last case the raw reply is also
    ''' logged to Sincro.log. Callers cannot tell a real zero from a failed read.
    ''' </summary>
    Public Function LeggiE0(Row As Integer, Column As Integer) As String
        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%81 E0[" & Row & "][" & Column & "]" & vbCr, LavorazioneShared.PlcResponse)
        Dim MM As Integer
        MM = InStr(LavorazioneShared.PlcResponse.ToString, "$")

        If MM = 0 Then
            MM = InStr(LavorazioneShared.PlcResponse.ToString, "_")
        End If
        If Not MM = 0 Then
            If LavorazioneShared.PlcResponse.ToString.ToUpper.Contains("E-") Then
                Return "0"
            Else
                Dim LeftMM As String = Left(LavorazioneShared.PlcResponse.ToString, MM - 1)
                If Not IsNumeric(LeftMM) Then
                    File.AppendAllText(LavorazioneShared.PathSettings & "\Sincro.log", " CUT Leggi E0 PLCRESPONSE " & LavorazioneShared.PlcResponse.ToString & vbCrLf)
                    File.AppendAllText(LavorazioneShared.PathSettings & "\Sincro.log", " CUT Leggi E0 di " & LeftMM & " Risultato " & IsNumeric(LeftMM).ToString & vbCrLf)
                    Return "0"
                Else
                    Return Left(LavorazioneShared.PlcResponse.ToString, MM - 1)
                End If
            End If
        Else
            Return "0"
        End If


    End Function

    ''' <summary>
    ''' Sends Q200 and parses PlcResponse only when PlcRetVal, as left after the command, equals
    ''' Nothing; otherwise it returns "0". When a "$" is present, a "." anywhere in the reply takes
    ''' precedence: "12345.000$" gives "12345". With no "$" the function reaches its end without a
    ''' Return and yields Nothing.
    ''' </summary>
    Public Function LeggiMatricola() As String
        LavorazioneShared.OutCommand("%81 Q200", False)
        If LavorazioneShared.PlcRetVal = Nothing Then
            Dim MM As Integer
            MM = InStr(LavorazioneShared.PlcResponse.ToString, "$")
            If Not MM = 0 Then
                Dim Virgola As Integer
                Virgola = InStr(LavorazioneShared.PlcResponse.ToString, ".")
                If Not Virgola = 0 Then
                    Return Left(LavorazioneShared.PlcResponse.ToString, Virgola - 1)
                Else
                    Return Left(LavorazioneShared.PlcResponse.ToString, MM - 1)
                End If
            End If
        Else
            Return "0"

        End If

    End Function

    ''' <summary>
    ''' Writes carry no "%81" prefix, unlike reads. For example, ScriviE0(22, 2, 3.5) sends
    ''' "E0[22][2]=3.5".
    ''' </summary>
    Public Sub ScriviE0(Row As Integer, Column As Integer, Valore As Double)
        ' The value is written with the invariant number format.
        LavorazioneShared.OutCommand("E0[" & Row & "][" & Column & "]" & "=" & Valore.ToString(System.Globalization.CultureInfo.InvariantCulture), False)
    End Sub

    ''' <summary>
    ''' Requires VSettings, CropSettings and ListaTools to be loaded by
    ''' AggiornaParametriMacchinaDaPLC, because this only overwrites their fields. Each LeggiE0 call
    ''' is a separate PLC round trip, and DoEvents is called with frmC's Dispatcher between groups
    ''' of reads.
    ''' </summary>
    Public Sub LeggiParametriMacchina()
        LavorazioneShared.VSettings.CuttingSpeedStraightLines = Val(LeggiE0(11, 2))
        LavorazioneShared.VSettings.CuttingSpeedRadialCuts = Val(LeggiE0(12, 2))
        LavorazioneShared.VSettings.CuttingSpeedDiagonalLines = Val(LeggiE0(13, 2))

        Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.DoEvents(Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.frmC.Dispatcher)
        LavorazioneShared.Machine.Z_ZeroPezzo = Val(LeggiE0(1, 2))
        LavorazioneShared.Machine.ZeroPezzo = New System.Windows.Point(Val(LeggiE0(2, 2)), Val(LeggiE0(3, 2)))
        LavorazioneShared.Machine.X_ZeroPezzoDX = Val(LeggiE0(4, 2))
        LavorazioneShared.Machine.ZeroLama = Val(LeggiE0(5, 2))
        LavorazioneShared.Machine.ProfonditàIncisione = Val(LeggiE0(6, 2))
        LavorazioneShared.Machine.Tempo_Attesa_Testa_Alta = Val(LeggiE0(7, 2))
        LavorazioneShared.Machine.Tempo_Attesa_Testa_Bassa = Val(LeggiE0(8, 2))
        LavorazioneShared.Machine.Tempo_Attesa_Lama_Alta = Val(LeggiE0(9, 2))
        LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa = Val(LeggiE0(10, 2))
        LavorazioneShared.Machine.OffsetCamera = New System.Windows.Point(Val(LeggiE0(14, 2)), Val(LeggiE0(15, 2)))
        LavorazioneShared.Machine.OffsetTesta2 = New System.Windows.Point(Val(LeggiE0(16, 2)), Val(LeggiE0(17, 2)))
        LavorazioneShared.Machine.DistanzaBattutaCW = Val(LeggiE0(18, 2))
        LavorazioneShared.Machine.DistanzaBattutaCCW = Val(LeggiE0(19, 2))
        LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa_Corners = Val(LeggiE0(20, 2))
        LavorazioneShared.Machine.Z_ZeroPezzo_Testa2 = Val(LeggiE0(21, 2))
        ' Rows 22 to 25 replace the cropmark.xml values only when they are strictly between 1 and
        ' 500; otherwise the file value stays. The row is read again for each test and for the
        ' assignment, so one line can make up to three queries.
        If Val(LeggiE0(22, 2)) > 1 And Val(LeggiE0(22, 2)) < 500 Then LavorazioneShared.CropSettings.MMShotX = Val(LeggiE0(22, 2))
        If Val(LeggiE0(23, 2)) > 1 And Val(LeggiE0(23, 2)) < 500 Then LavorazioneShared.CropSettings.MMShotY = Val(LeggiE0(23, 2))
        If Val(LeggiE0(24, 2)) > 1 And Val(LeggiE0(24, 2)) < 500 Then LavorazioneShared.CropSettings.MMShotXThickMat = Val(LeggiE0(24, 2))
        If Val(LeggiE0(25, 2)) > 1 And Val(LeggiE0(25, 2)) < 500 Then LavorazioneShared.CropSettings.MMShotYThickMat = Val(LeggiE0(25, 2))

        ' Each thin-material wait falls back to its matching normal wait when the PLC value is not
        ' in (0, 10]. For example, row 26 reading 0 or 12 gives Tempo_Attesa_Testa_Alta, so the
        ' normal waits must be read first.
        LavorazioneShared.Machine.Tempo_Attesa_Testa_Alta_Thin = Val(LeggiE0(26, 2))
        If LavorazioneShared.Machine.Tempo_Attesa_Testa_Alta_Thin <= 0 Or LavorazioneShared.Machine.Tempo_Attesa_Testa_Alta_Thin > 10 Then LavorazioneShared.Machine.Tempo_Attesa_Testa_Alta_Thin = LavorazioneShared.Machine.Tempo_Attesa_Testa_Alta
        LavorazioneShared.Machine.Tempo_Attesa_Testa_Bassa_Thin = Val(LeggiE0(27, 2))
        If LavorazioneShared.Machine.Tempo_Attesa_Testa_Bassa_Thin <= 0 Or LavorazioneShared.Machine.Tempo_Attesa_Testa_Bassa_Thin > 10 Then LavorazioneShared.Machine.Tempo_Attesa_Testa_Bassa_Thin = LavorazioneShared.Machine.Tempo_Attesa_Testa_Bassa
        LavorazioneShared.Machine.Tempo_Attesa_Lama_Alta_Thin = Val(LeggiE0(28, 2))
        If LavorazioneShared.Machine.Tempo_Attesa_Lama_Alta_Thin <= 0 Or LavorazioneShared.Machine.Tempo_Attesa_Lama_Alta_Thin > 10 Then LavorazioneShared.Machine.Tempo_Attesa_Lama_Alta_Thin = LavorazioneShared.Machine.Tempo_Attesa_Lama_Alta
        LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa_Thin = Val(LeggiE0(29, 2))
        If LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa_Thin <= 0 Or LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa_Thin > 10 Then LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa_Thin = LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa
        LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa_Corners_Thin = Val(LeggiE0(30, 2))
        If LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa_Corners_Thin <= 0 Or LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa_Corners_Thin > 10 Then LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa_Corners_Thin = LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa_Corners

        Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.DoEvents(Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.frmC.Dispatcher)

        ' Each tool uses 19 consecutive rows in column 2, from Index to Index+18. A tool is
        ' enabled when its first row is non-zero.
        For Each tool In LavorazioneShared.ListaTools
            tool.Enabled = Not Val(LeggiE0(tool.Index, 2)) = 0
            tool.ZeroBlade = Val(LeggiE0(tool.Index + 1, 2))
            tool.RoxyZCorrection = Val(LeggiE0(tool.Index + 2, 2))
            tool.CorrectionStart = Val(LeggiE0(tool.Index + 3, 2)) 'Inizio ingresso diritto
            tool.CorrectionEnd = Val(LeggiE0(tool.Index + 4, 2)) 'Fine uscita diritto
            tool.CorrectionStartVGCCW = Val(LeggiE0(tool.Index + 5, 2)) 'Ingresso Inizio VG CCW - Entrambe le testine lavorano 3 mm indietro
            tool.CorrectionEndVGCCW = Val(LeggiE0(tool.Index + 6, 2)) 'Uscita Inizio VG CCW - Entrambe le testine lavorano 3 mm avanti
            tool.correctionStartVGCW = Val(LeggiE0(tool.Index + 7, 2)) 'Ingresso Fine VG CW - Entrambe le testine lavorano 3 mm indietro
            tool.CorrectionEndVGCW = Val(LeggiE0(tool.Index + 8, 2)) 'Uscita Fine VG CW -  Entrambe le testine lavorano 3 mm avanti
            tool.OffsetX = Val(LeggiE0(tool.Index + 9, 2))
            tool.OffsetY = Val(LeggiE0(tool.Index + 10, 2))
            tool.OpenAngleCorrection = Val(LeggiE0(tool.Index + 11, 2))
            ' The resizing factors at +12 and +13 are accepted only when strictly between 0.05 and
            ' 20. Out-of-range values leave the tool's previous value unchanged.
            If Val(LeggiE0(tool.Index + 12, 2)) > 0.05 And Val(LeggiE0(tool.Index + 12, 2)) < 20 Then
                tool.KResizingDiritto = Val(LeggiE0(tool.Index + 12, 2))
            End If
            If Val(LeggiE0(tool.Index + 13, 2)) > 0.05 And Val(LeggiE0(tool.Index + 13, 2)) < 20 Then
                tool.KResizingRovescio = Val(LeggiE0(tool.Index + 13, 2))
            End If
            ' Rows +14 to +16 are tested on absolute value, so the sign is kept. A reading of -3
            ' is stored as -3, while 0 or 150 leaves the previous value.
            If Math.Abs(Val(LeggiE0(tool.Index + 14, 2))) > 0.05 And Math.Abs(Val(LeggiE0(tool.Index + 14, 2))) < 100 Then
                tool.OpenAngleCorrectionEnd = Val(LeggiE0(tool.Index + 14, 2))
            End If
            If Math.Abs(Val(LeggiE0(tool.Index + 15, 2))) > 0.05 And Math.Abs(Val(LeggiE0(tool.Index + 15, 2))) < 100 Then
                tool.CorrectionStartReverseCut = Val(LeggiE0(tool.Index + 15, 2))
            End If

            If Math.Abs(Val(LeggiE0(tool.Index + 16, 2))) > 0.05 And Math.Abs(Val(LeggiE0(tool.Index + 16, 2))) < 100 Then
                tool.CorrectionEndReverseCut = Val(LeggiE0(tool.Index + 16, 2))
            End If
            tool.VCutOffset = Val(LeggiE0(tool.Index + 17, 2))
            tool.RoxyZCorrection2 = Val(LeggiE0(tool.Index + 18, 2))

            ' The machine-level blade waits read above are copied into every tool, replacing
            ' whatever the tool held.
            tool.Tempo_Attesa_Lama_Bassa = LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa
            tool.Tempo_Attesa_Lama_Bassa_Corners = LavorazioneShared.Machine.Tempo_Attesa_Lama_Bassa_Corners
            tool.Tempo_Attesa_Lama_Alta = LavorazioneShared.Machine.Tempo_Attesa_Lama_Alta
            Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.DoEvents(Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.frmC.Dispatcher)
        Next

    End Sub

    ''' <summary>
    ''' Returns True when the whole text of _LastBackup.dat, upper-cased, equals "EMPTY"; a trailing
    ''' line break makes it unequal. Under a debugger it otherwise offers an immediate restore that
    ''' ends the program, and answering No returns False. Without a debugger it returns True only
    ''' when the machine is connected and its serial differs from the file's third line, so the file
    ''' needs at least three lines.
    ''' </summary>
    Private Function DaSincronazzare() As Boolean


        If File.ReadAllText(LavorazioneShared.PathSettings & "\_LastBackup.dat").ToString.ToUpper = "EMPTY" Then
            Return True
        Else
            If Debugger.IsAttached Then
                If MsgBox("RESTORE ?", MsgBoxStyle.Critical Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    Dim RetVal = SincroBackup.RestoreBackup(LavorazioneShared.VSettings.BackupMode, LeggiMatricola(), LavorazioneShared.PathSettings, "")


                    If Not RetVal = -1 Then
                        'Backup andato male. Esco
                        MsgBox(SharedLingua.MLingua(RetVal, "Restore doesn't work"), MsgBoxStyle.Critical)
                        End
                    Else
                        'Backup andato bene
                        MsgBox(SharedLingua.MLingua(77, "Settings restored, Smart Cut will be closed"), MsgBoxStyle.Information)
                        If LavorazioneShared.Machine.PLCBy = PLCBYCODE.FAGOR Then LavorazioneShared.OutCommand("&22", False) 'Soft Reset
                        End
                    End If
                Else
                    Return False
                End If
            End If
            Dim LastLog = File.ReadAllLines(LavorazioneShared.PathSettings & "\_LastBackup.dat")
            Dim LastMat As String = LastLog(2)
            If Not LeggiMatricola() = LastMat And Not LavorazioneShared.Machine.Connected = False Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Row 997 holding 9999 counts as not empty. Otherwise rows 0 to 9 in column 2 must all read as
    ''' zero. Because LeggiE0 returns "0" for any unreadable reply, a controller that returns no
    ''' valid reply also counts as all zeros.
    ''' </summary>
    Private Function TuttiZeri() As Boolean
        If Val(LeggiE0(997, 2)) = 9999 Then
            Return False
        Else
            For I = 0 To 9
                If Val(LeggiE0(I, 2)) <> 0 Then Return False
            Next
            Return True
        End If

    End Function

End Module
