' Synchronises the machine parameters between the local XML settings files and the E0 table of the
' connected controller, over a serial link that Connessione opens. Connessione must run first,
' because it opens the port, sets Controllo and ControlloBy and reads MatricolaBackup, which the
' later routines rely on. AggiornaParametriMacchinaDaPLC then loads settings, crop marks and tools
' into the module fields. Based on the markers in rows 997 and 995 and on the backup state, it
' then pulls column 2 from the controller into XML, restores a backup, or converts the column 0
' values into column 2. LeggiE0 and ScriviE0 each make one controller round trip per cell through
' the shared PlcResponse and PlcRetVal, and LeggiParametriMacchina and ScriviParametriMacchina use
' the same row layout in opposite directions. Many paths end the whole application with End once
' their work or their error message is done.
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioClassFW4
Imports System.Xml
Imports System.IO


''' <summary>
''' The fields below are filled by Connessione and AggiornaParametriMacchinaDaPLC and are then used
''' by the read and write routines, so those two must run before LeggiParametriMacchina or
''' ScriviParametriMacchina touch Vsettings, Machine or listaTools.
''' </summary>
Public Module ParametriMacchina
    ''' <summary>
    ''' Loaded from settings.xml both in Connessione and in AggiornaParametriMacchinaDaPLC; each
    ''' load replaces the previous instance, so changes not yet written to XML are dropped.
    ''' </summary>
    Private Vsettings As Setting
    Public Machine As MachineModel
    Public MyCrSettings As CropMarkSettings
    ''' <summary>
    ''' Its Dispatcher drives DoEvents inside Connessione, so it must be assigned before Connessione
    ''' runs.
    ''' </summary>
    Public frmS As MainWindow
    ''' <summary>
    ''' Starts empty and is replaced by the list read from tools.xml; the tool loops iterate it in
    ''' file order, and in the conversion path that order decides which head number each tool gets.
    ''' </summary>
    Public listaTools As New List(Of Tools)

#Region "routine relative alla macchina"
    ''' <summary>
    ''' Entry point of the synchronisation. When row 997 of column 2 holds 9999 (the marker
    ''' ScriviParametriMacchina writes last) or rows 0 to 9 of column 0 are all zero, the column 2
    ''' path runs. Otherwise the column 0 values are converted into column 2 and the application
    ''' ends. When DaSincronazzare returns False, nothing more happens: only the files loaded below
    ''' stay in memory, and Machine is not reassigned.
    ''' </summary>
    Public Sub AggiornaParametriMacchinaDaPLC()
        ' Each step appends a line to Sincro.log whose time has slashes replaced by dashes and
        ' colons by spaces.
        File.AppendAllText(PathSettings + "\Sincro.log", "SETTINGS " + Now.ToString.Replace("/", "-").Replace(":", " ") + "Inizio Sincro 1" + vbCrLf)
        Vsettings = New Setting(PathSettings + "\settings\settings.xml")
        MyCrSettings = New CropMarkSettings(PathSettings + "\settings\cropmark.xml")
        File.AppendAllText(PathSettings + "\Sincro.log", "SETTINGS " + Now.ToString.Replace("/", "-").Replace(":", " ") + "Inizio Sincro 2" + vbCrLf)
        ' The tools must be loaded before either branch, since both tool loops and
        ' LeggiParametriMacchina iterate this list.
        listaTools = Tools.LoadToolsFromFile(PathSettings + "\settings\tools.xml", False)
        File.AppendAllText(PathSettings + "\Sincro.log", "SETTINGS " + Now.ToString.Replace("/", "-").Replace(":", " ") + "Inizio Sincro 3" + vbCrLf)

        ' Or evaluates both sides, so TuttiZeri(0) costs ten more controller reads even when row
        ' 997 already matches.
        If Val(LeggiE0(997, 2)) = 9999 Or TuttiZeri(0) = True Then
            ' DaSincronazzare is True when _LastBackup.dat says EMPTY, or when the backup's serial
            ' differs from the connected controller's while the connection result is 1.
            If DaSincronazzare() = True Then
                ' With EMPTY, the controller's column 2 is read into the XML files below; any
                ' other content leads to the restore in the Else branch.
                If File.ReadAllText(PathSettings + "\_LastBackup.dat").ToString.ToUpper = "EMPTY" Then
                    ' With 1234 in row 995 or an all-zero column 2, no values are read; the
                    ' restore-from-mirror dialog is shown modally and the application ends once it
                    ' closes.
                    If CDbl(LeggiE0(995, 2)) = 1234 Or TuttiZeri(2) = True Then
                        Dim frRestoreBack As New frmRestoreFromMirror
                        frRestoreBack.ShowDialog()
                        End
                        Exit Sub
                    End If
                    ' File.Delete raises no error when the file is simply absent.
                    File.Delete(PathSettings + "\settings\ToolCorrections.xml")
                    File.AppendAllText(PathSettings + "\Sincro.log", "SETTINGS " + Now.ToString.Replace("/", "-").Replace(":", " ") + "Inizio Sincro mode OLD" + vbCrLf)
                    ' The model code is first taken from row 0 of column 2, the row that
                    ' ScriviParametriMacchina fills with Machine.CodNumericoModello.
                    Dim d As Double = LeggiE0(0, 2)
                    Dim modello As String = MachineModel.CodStringaModello(d)
                    Dim matricola As String = LeggiMatricola()
                    If modello = "Unknown" Then
                        ' Fallback: the serial without its last five characters, keeping at least
                        ' one; for example, serial 1234500001 gives 12345. The prefix is converted
                        ' to Double implicitly, so it must be numeric.
                        d = matricola.Substring(0, Math.Max(matricola.Length - 5, 1))
                        modello = MachineModel.CodStringaModello(d)
                        If modello = "Unknown" Then
                            MsgBox(Lingua.MLingua(29, "Modello macchina non riconosciuto.") + " Returned: " + CStr(d))
                            End
                        End If
                    End If
                    ' Marks this model as Selected in machinemodels.xml and stores Controllo on it
                    ' before a new MachineModel is built; a model missing from the file ends the
                    ' application inside SettaMacchinaCollegataDiDefault.
                    SettaMacchinaCollegataDiDefault(modello)
                    SettaControloSuMacchinaCollegata(Controllo)
                    File.AppendAllText(PathSettings + "\Sincro.log", "SETTINGS " + Now.ToString.Replace("/", "-").Replace(":", " ") + "Inizio Sincro Matricola mode OLD " + matricola.Substring(0, Math.Max(matricola.Length - 5, 1)) + vbCrLf)
                    Machine = New MachineModel(True)
                    File.AppendAllText(PathSettings + "\Sincro.log", "SETTINGS " + Now.ToString.Replace("/", "-").Replace(":", " ") + "Inizio Sincro Modello mode OLD " + Machine.Model + vbCrLf)

                    ' Diagnostic only: when ZeroPezzo X and Y, X_ZeroPezzoDX and
                    ' DistanzaBattutaCCW are all zero, a line goes to ZeroCheck.log. This check
                    ' sees the freshly built MachineModel, before the controller values are read.
                    If Machine.ZeroPezzo.X = 0 And Machine.ZeroPezzo.Y = 0 And Machine.X_ZeroPezzoDX = 0 And Machine.DistanzaBattutaCCW = 0 Then
                        File.AppendAllText(My.Application.Info.DirectoryPath + "\ZeroCheck.log", "Settings - WriteXML 1 - " + Now.ToString.Replace("/", "-") + Environment.NewLine)
                    End If

                    ' Fills Vsettings, Machine, MyCrSettings and every tool from column 2; Machine
                    ' must already exist, which is why it is built just above.
                    Call LeggiParametriMacchina()

                    File.AppendAllText(PathSettings + "\Sincro.log", "SETTINGS " + Now.ToString.Replace("/", "-").Replace(":", " ") + "Letti parametri macchina  mode OLD: tutti" + vbCrLf)
                    ' Settings, machine, crop marks and tools are then saved in turn; the tools
                    ' loop writes each tool into the same tools.xml.
                    Vsettings.WriteToXml()

                    ' Repeats the zero check after the controller values are in; in that case a
                    ' copy of the TXRX log for the port is also kept.
                    If Machine.ZeroPezzo.X = 0 And Machine.ZeroPezzo.Y = 0 And Machine.X_ZeroPezzoDX = 0 And Machine.DistanzaBattutaCCW = 0 Then
                        File.AppendAllText(My.Application.Info.DirectoryPath + "\ZeroCheck.log", "Settings - WriteXML 2 - " + Now.ToString.Replace("/", "-") + Environment.NewLine)
                        ' The log name uses the saved port number minus one: SerialComPort 3 gives
                        ' TXRX2.LOG. It is copied into LOG as TXRXZEROCHECK2- followed by day,
                        ' month, year, hour, minute and second, overwriting any file of that name.
                        If File.Exists(My.Application.Info.DirectoryPath + "\TXRX" + CStr(CInt(Vsettings.SerialComPort.Replace("COM ", "")) - 1) + ".LOG") Then
                            Dim targetFile As String
                            targetFile = My.Application.Info.DirectoryPath + "\LOG\TXRXZEROCHECK" + CStr(CInt(Vsettings.SerialComPort.Replace("COM ", "")) - 1) + "-" + CStr(Now.Day) + "-" + CStr(Now.Month) + "-" + CStr(Now.Year) + "-" + CStr(Now.Hour) + "-" + CStr(Now.Minute) + "-" + CStr(Now.Second) + ".LOG"
                            File.Copy(My.Application.Info.DirectoryPath + "\TXRX" + CStr(CInt(Vsettings.SerialComPort.Replace("COM ", "")) - 1) + ".LOG", targetFile, True)
                        End If
                    End If

                    Machine.WriteToXml()
                    MyCrSettings.WriteToXml()

                    For Each t As Tools In listaTools
                        t.WriteToXml(PathSettings + "\settings\tools.xml")
                    Next
                    Dim dataSincro As DateTime = Now
                    Dim Sincro As String = LeggiMatricola()
                    ' The stamp is the serial, an underscore, then the date and time parts, each
                    ' passed through CDbl, which drops leading zeros; an hour before ten therefore
                    ' yields a five-digit time part.
                    Sincro += "_" + CStr(CDbl(Format(dataSincro, "ddMMyy"))) + CStr(CDbl(Format(dataSincro, "HHmmss")))
                    File.WriteAllText(PathSettings + "\_datasinc.dat", Sincro)
                    ' The same dataSincro feeds the file and both controller rows, so all three carry one
                    ' instant.
                    ScriviE0(998, 2, Format(dataSincro, "ddMMyy"))
                    ScriviE0(999, 2, Format(dataSincro, "HHmmss"))
                    ' Only PLCBYMW controllers receive the &22 command after the sync; for the
                    ' others the routine ends here as well.
                    If Machine.PLCBy = PLCBYCODE.PLCBYMW Then
                        Call CallTxCnc("&22" + vbCr, New System.Text.StringBuilder)
                        Exit Sub
                    End If
                Else
                    ' Here column 2 holds data (row 995 is not 1234 and not all zero).
                    ' _LastBackup.dat is reset to EMPTY, backup is disabled and the application
                    ' ends, so the next start takes the read-from-controller path above.
                    If CDbl(LeggiE0(995, 2)) <> 1234 And TuttiZeri(2) = False Then
                        File.WriteAllText(PathSettings + "\_LastBackup.dat", "EMPTY")
                        Vsettings.LanBackupPath = ""
                        Vsettings.BackupMode = BackupMode.Disabled
                        Vsettings.WriteToXml()
                        MsgBox(Lingua.MLingua(38, "Incopatible sofrware version. Restart Settings to begin conversion"), MsgBoxStyle.Exclamation)
                        End
                    End If
                    ' Only -1 lets the routine go on; any other value is used as a message index
                    ' for Lingua.MLingua before the restore dialog opens and the application ends.
                    Dim errSincro As Integer = SincroBackup.RestoreBackup(Vsettings.BackupMode, MatricolaBackup, PathSettings, "")
                    If errSincro <> -1 Then
                        MsgBox(Lingua.MLingua(errSincro, ""), MsgBoxStyle.Critical)
                        Dim frRestoreBack As New frmRestoreFromMirror
                        frRestoreBack.ShowDialog()
                        End
                    End If
                    ' Machine is rebuilt after the restore, and on this path nothing is written to
                    ' the controller.
                    Machine = New VStudioClass.MachineModel(True)
                    If Machine.PLCBy = PLCBYCODE.PLCBYMW Then
                        Call CallTxCnc("&22" + vbCr, New System.Text.StringBuilder)
                        Exit Sub
                    End If
                End If
            End If

        Else
            ' Conversion path: the model comes only from the serial prefix, never from row 0 of
            ' column 2.
            Dim matricola As String = LeggiMatricola()
            File.AppendAllText(PathSettings + "\Sincro.log", "SETTINGS " + Now.ToString.Replace("/", "-").Replace(":", " ") + "Inizio Sincro Matricola " + matricola + vbCrLf)
            Dim d As Double = matricola.Substring(0, Math.Max(matricola.Length - 5, 1))
            File.AppendAllText(PathSettings + "\Sincro.log", "CodNumerico Modello " + CStr(d) + vbCrLf)
            Dim modello As String = MachineModel.CodStringaModello(d)
            File.AppendAllText(PathSettings + "\Sincro.log", "Cod Stringa Modello " + modello + vbCrLf)
            If modello = "Unknown" Then
                MsgBox(Lingua.MLingua(29, "Modello macchina non riconosciuto.") + " Returned: " + CStr(d))
                End
            End If
            ' The lookup repeats with the same prefix converted to Integer;
            ' SettaControloSuMacchinaCollegata then stores Controllo on the entry just selected.
            SettaMacchinaCollegataDiDefault(VStudioClass.MachineModel.CodStringaModello(CType(matricola.Substring(0, Math.Max(matricola.Length - 5, 1)), Integer)))
            SettaControloSuMacchinaCollegata(Controllo)
            File.AppendAllText(PathSettings + "\Sincro.log", "Dopo settamacchina collegate di default" + vbCrLf)
            Machine = New MachineModel(True)
            File.AppendAllText(PathSettings + "\Sincro.log", "Macchina default" + Machine.Model + vbCrLf)
            File.AppendAllText(PathSettings + "\Sincro.log", "Velocità lette" + LeggiE0(25, 0).ToString + " " + LeggiE0(26, 0) + " " + LeggiE0(28, 0) + vbCrLf)
            ' Column 0 uses another layout than column 2: the speeds sit in rows 25, 26 and 28,
            ' and the machine values below sit in different rows than LeggiParametriMacchina
            ' reads.
            Vsettings.CuttingSpeedStraightLines = Val(LeggiE0(25, 0))
            Vsettings.CuttingSpeedRadialCuts = Val(LeggiE0(26, 0))
            Vsettings.CuttingSpeedDiagonalLines = Val(LeggiE0(28, 0))
            File.AppendAllText(PathSettings + "\Sincro.log", "Inizio configurazione macchina" + vbCrLf)
            Machine.Z_ZeroPezzo = Val(LeggiE0(0, 0))
            Machine.ZeroPezzo = New System.Windows.Point(Val(LeggiE0(3, 0)), Val(LeggiE0(4, 0)))
            Machine.X_ZeroPezzoDX = Val(LeggiE0(17, 0))
            Machine.ZeroLama = Val(LeggiE0(18, 0))
            Machine.ProfonditàIncisione = Val(LeggiE0(24, 0))
            Machine.Tempo_Attesa_Testa_Alta = Val(LeggiE0(8, 0))
            Machine.Tempo_Attesa_Testa_Bassa = Val(LeggiE0(10, 0))
            Machine.Tempo_Attesa_Lama_Alta = Val(LeggiE0(12, 0))
            Machine.Tempo_Attesa_Lama_Bassa = Val(LeggiE0(11, 0))
            Machine.OffsetCamera = New System.Windows.Point(Val(LeggiE0(95, 0)), Val(LeggiE0(96, 0)))
            Machine.OffsetTesta2 = New System.Windows.Point(Val(LeggiE0(97, 0)), Val(LeggiE0(98, 0)))
            Machine.DistanzaBattutaCW = Val(LeggiE0(2, 0))
            Machine.DistanzaBattutaCCW = Val(LeggiE0(1, 0))
            File.AppendAllText(PathSettings + "\Sincro.log", "fine configurazione macchina" + vbCrLf)

            ' Row 65 is a bit mask: bit i-1 enables the i-th tool in list order, so 5 (binary 101)
            ' enables tools 1 and 3. Both operands are converted to whole numbers for the bitwise
            ' And.
            Dim attive As Double = LeggiE0(65, 0)
            Dim i As Integer = 1
            For Each t As Tools In listaTools
                File.AppendAllText(PathSettings + "\Sincro.log", "Tools " + t.ToolCode + " Head " + CStr(i) + vbCrLf)
                If attive And (2 ^ (i - 1)) Then
                    t.Enabled = True
                Else
                    t.Enabled = False
                End If
                ' Only the first nine tools get column 0 values; any later tool keeps what
                ' tools.xml held, apart from Enabled.
                Select Case i
                    Case 1
                        t.ZeroBlade = Val(LeggiE0(39, 0))
                        t.RoxyZCorrection = Val(LeggiE0(40, 0))
                        ' Start corrections are stored in tenths with the opposite sign: a row
                        ' value of 25 becomes -2.5, while the same value in the end row becomes
                        ' 2.5.
                        t.CorrectionStart = -Val(LeggiE0(66, 0)) / 10
                        t.CorrectionEnd = Val(LeggiE0(78, 0)) / 10
                        t.OvercutActivationHeight = Val(LeggiE0(35, 0))
                        t.StopAnticipatoOvercut = Val(LeggiE0(36, 0))
                        t.KResizingDiritto = Val(LeggiE0(37, 0))
                        t.KResizingRovescio = Val(LeggiE0(38, 0))
                    Case 2
                        t.ZeroBlade = Val(LeggiE0(45, 0))
                        t.RoxyZCorrection = Val(LeggiE0(46, 0))
                        t.CorrectionStart = -Val(LeggiE0(67, 0)) / 10
                        t.CorrectionEnd = Val(LeggiE0(79, 0)) / 10
                        t.OvercutActivationHeight = Val(LeggiE0(41, 0))
                        t.StopAnticipatoOvercut = Val(LeggiE0(42, 0))
                        t.KResizingDiritto = Val(LeggiE0(43, 0))
                        t.KResizingRovescio = Val(LeggiE0(44, 0))
                    Case 3
                        t.ZeroBlade = Val(LeggiE0(51, 0))
                        t.RoxyZCorrection = Val(LeggiE0(52, 0))
                        t.CorrectionStart = -Val(LeggiE0(68, 0)) / 10
                        t.CorrectionEnd = Val(LeggiE0(80, 0)) / 10
                        t.OvercutActivationHeight = Val(LeggiE0(47, 0))
                        t.StopAnticipatoOvercut = Val(LeggiE0(48, 0))
                        t.KResizingDiritto = Val(LeggiE0(49, 0))
                        t.KResizingRovescio = Val(LeggiE0(50, 0))
                    Case 4
                        t.ZeroBlade = Val(LeggiE0(57, 0))
                        t.RoxyZCorrection = Val(LeggiE0(58, 0))
                        t.CorrectionStart = -Val(LeggiE0(69, 0)) / 10
                        t.CorrectionEnd = Val(LeggiE0(81, 0)) / 10
                        t.OvercutActivationHeight = Val(LeggiE0(53, 0))
                        t.StopAnticipatoOvercut = Val(LeggiE0(54, 0))
                        t.KResizingDiritto = Val(LeggiE0(55, 0))
                        t.KResizingRovescio = Val(LeggiE0(56, 0))
                    Case 5
                        t.ZeroBlade = Val(LeggiE0(63, 0))
                        t.RoxyZCorrection = Val(LeggiE0(64, 0))
                        t.CorrectionStart = -Val(LeggiE0(70, 0)) / 10
                        t.CorrectionEnd = Val(LeggiE0(82, 0)) / 10
                        t.OvercutActivationHeight = Val(LeggiE0(59, 0))
                        t.StopAnticipatoOvercut = Val(LeggiE0(60, 0))
                        t.KResizingDiritto = Val(LeggiE0(61, 0))
                        t.KResizingRovescio = Val(LeggiE0(62, 0))
                    Case 6
                        t.ZeroBlade = Val(LeggiE0(75, 0))
                        t.RoxyZCorrection = Val(LeggiE0(76, 0))
                        t.CorrectionStart = -Val(LeggiE0(77, 0)) / 10
                        t.CorrectionEnd = Val(LeggiE0(83, 0)) / 10
                        t.OvercutActivationHeight = Val(LeggiE0(71, 0))
                        t.StopAnticipatoOvercut = Val(LeggiE0(72, 0))
                        t.KResizingDiritto = Val(LeggiE0(73, 0))
                        t.KResizingRovescio = Val(LeggiE0(74, 0))
                    Case 7
                        t.ZeroBlade = Val(LeggiE0(88, 0))
                        t.RoxyZCorrection = Val(LeggiE0(89, 0))
                        t.CorrectionStart = -Val(LeggiE0(90, 0)) / 10
                        t.CorrectionEnd = Val(LeggiE0(91, 0)) / 10
                        ' Only the seventh tool also reads OffsetX, OffsetY and WaitToolDown from
                        ' column 0.
                        t.OffsetX = Val(LeggiE0(92, 0))
                        t.OffsetY = Val(LeggiE0(93, 0))
                        t.WaitToolDown = Val(LeggiE0(94, 0))
                        t.OvercutActivationHeight = Val(LeggiE0(84, 0))
                        t.StopAnticipatoOvercut = Val(LeggiE0(85, 0))
                        t.KResizingDiritto = Val(LeggiE0(86, 0))
                        t.KResizingRovescio = Val(LeggiE0(87, 0))
                    Case 8
                        t.ZeroBlade = Val(LeggiE0(103, 0))
                        t.RoxyZCorrection = Val(LeggiE0(104, 0))
                        t.CorrectionStart = -Val(LeggiE0(105, 0)) / 10
                        t.CorrectionEnd = Val(LeggiE0(106, 0)) / 10
                        t.OvercutActivationHeight = Val(LeggiE0(99, 0))
                        t.StopAnticipatoOvercut = Val(LeggiE0(100, 0))
                        t.KResizingDiritto = Val(LeggiE0(101, 0))
                        t.KResizingRovescio = Val(LeggiE0(102, 0))
                    Case 9
                        t.ZeroBlade = Val(LeggiE0(111, 0))
                        t.RoxyZCorrection = Val(LeggiE0(112, 0))
                        t.CorrectionStart = -Val(LeggiE0(113, 0)) / 10
                        t.CorrectionEnd = Val(LeggiE0(114, 0)) / 10
                        t.OvercutActivationHeight = Val(LeggiE0(107, 0))
                        t.StopAnticipatoOvercut = Val(LeggiE0(108, 0))
                        t.KResizingDiritto = Val(LeggiE0(109, 0))
                        t.KResizingRovescio = Val(LeggiE0(110, 0))
                End Select
                i += 1
            Next

            File.AppendAllText(PathSettings + "\Sincro.log", "Fine Tools " + vbCrLf)

            ' The converted values are saved to XML first and then pushed into column 2 by
            ' ScriviParametriMacchina(0). That call also writes 9999 to row 997, so the next start
            ' takes the column 2 path.
            Vsettings.WriteToXml()
            File.AppendAllText(PathSettings + "\Sincro.log", "Sctitti Settings " + vbCrLf)

            If Machine.ZeroPezzo.X = 0 And Machine.ZeroPezzo.Y = 0 And Machine.X_ZeroPezzoDX = 0 And Machine.DistanzaBattutaCCW = 0 Then
                File.AppendAllText(My.Application.Info.DirectoryPath + "\ZeroCheck.log", "Settings - WriteXML 3 - " + Now.ToString.Replace("/", "-") + Environment.NewLine)
                If File.Exists(My.Application.Info.DirectoryPath + "\TXRX" + CStr(CInt(Vsettings.SerialComPort.Replace("COM ", "")) - 1) + ".LOG") Then
                    Dim targetFile As String
                    targetFile = My.Application.Info.DirectoryPath + "\LOG\TXRXZEROCHECK" + CStr(CInt(Vsettings.SerialComPort.Replace("COM ", "")) - 1) + "-" + CStr(Now.Day) + "-" + CStr(Now.Month) + "-" + CStr(Now.Year) + "-" + CStr(Now.Hour) + "-" + CStr(Now.Minute) + "-" + CStr(Now.Second) + ".LOG"
                    File.Copy(My.Application.Info.DirectoryPath + "\TXRX" + CStr(CInt(Vsettings.SerialComPort.Replace("COM ", "")) - 1) + ".LOG", targetFile, True)
                End If
            End If

            Machine.WriteToXml()
            File.AppendAllText(PathSettings + "\Sincro.log", "Sctitta Macchina " + vbCrLf)
            For Each t As Tools In listaTools
                t.WriteToXml(PathSettings + "\settings\tools.xml")
                File.AppendAllText(PathSettings + "\Sincro.log", "Sctitti tools  " + t.ToolCode + vbCrLf)
            Next
            Call ScriviParametriMacchina(0)
            File.AppendAllText(PathSettings + "\Sincro.log", "Scritto tutto anche sul controllo" + vbCrLf)
            ' After this the application ends; a restart reloads everything through the column 2
            ' path.
            File.Delete(PathSettings + "\Settings\ToolCorrections.xml")
            MsgBox("FMD>Vstudio conversion done. Settings must be restarded", MsgBoxStyle.Information)
            End
        End If

    End Sub

    ''' <summary>
    ''' Makes the given model the selected entry of machinemodels.xml. The first pass clears
    ''' Selected on the first entry that has it and saves. The second pass reloads the file, sets
    ''' Selected on the first entry whose Model matches and saves again. Only one previously
    ''' selected entry is cleared. A model missing from the file ends the application.
    ''' </summary>
    Public Sub SettaMacchinaCollegataDiDefault(ByVal MachineModel As String)
        Dim TrovatoSelected As Boolean = False
        Dim xmlDoc As XDocument
        xmlDoc = XDocument.Load(PathSettings + "\settings\machinemodels.xml")
        For Each elem As Object In xmlDoc.Descendants("MachineModels")
            ' elem is typed Object, so Element and Value are late-bound; Selected's text is
            ' converted to Boolean and must read True or False.
            If elem.Element("Selected").Value Then
                elem.Element("Selected").SetValue(False)
                xmlDoc.Save(PathSettings + "\settings\machinemodels.xml")
                Exit For
            End If
        Next
        xmlDoc = XDocument.Load(PathSettings + "\settings\machinemodels.xml")
        For Each elem As Object In xmlDoc.Descendants("MachineModels")
            If elem.Element("Model").Value = MachineModel Then
                elem.Element("Selected").SetValue(True)
                xmlDoc.Save(PathSettings + "\settings\machinemodels.xml")
                TrovatoSelected = True
                Exit For
            End If
        Next
        If TrovatoSelected = False Then
            MsgBox("Critical error. Machine " + MachineModel + " non found in file MachineModel.xml." + vbCrLf + _
                   "Vstudio Upgrade is needed.", MsgBoxStyle.Critical)
            End
        End If
    End Sub

    ''' <summary>
    ''' Stores the numeric value of Controllo as PLCModel on the first entry marked Selected. Call
    ''' it after SettaMacchinaCollegataDiDefault so that entry is the model just chosen; with no
    ''' selected entry nothing is saved.
    ''' </summary>
    Public Sub SettaControloSuMacchinaCollegata(ByVal Controllo As EnumClass.PLC)
        Dim xmlDoc As XDocument
        xmlDoc = XDocument.Load(PathSettings + "\settings\machinemodels.xml")
        For Each elem As Object In xmlDoc.Descendants("MachineModels")
            If elem.Element("Selected").Value Then
                elem.Element("PLCModel").SetValue(CInt(Controllo))
                xmlDoc.Save(PathSettings + "\settings\machinemodels.xml")
                Exit For
            End If
        Next
    End Sub

#End Region

#Region "lettura e scrittura dei dati dal PLC"
    ''' <summary>
    ''' Reads one cell with the %81 query. The value is the text before the first $ (or, if there is
    ''' none, the first _); a reply of 12.5$ gives 12.5. Replies containing E-, replies lacking both
    ''' markers and non-numeric text all yield "0", and the non-numeric ones are logged. PlcRetVal
    ''' is set but not checked, so callers cannot tell a real zero from an unanswered read.
    ''' </summary>
    Public Function LeggiE0(ByVal Row As Integer, ByVal Column As Integer) As String
        PlcRetVal = CallTxCnc("%81 E0[" + CType(Row, String) + "][" + CType(Column, String) + "]" + vbCr, PlcResponse)
        Dim Posis As Integer = InStr(PlcResponse.ToString, "$")
        If Posis = 0 Then
            Posis = InStr(PlcResponse.ToString, "_")
        End If
        Dim Risultato As String
        If Posis Then
            If PlcResponse.ToString.ToUpper.Contains("E-") Then
                Risultato = "0"
            Else
                Dim valStr = Left(PlcResponse.ToString, Posis - 1)
                If IsNumeric(valStr) = False Then
                    File.AppendAllText(PathSettings + "\Sincro.log", " SETTINGS Leggi E0 PLCRESPONSE " + PlcResponse.ToString + vbCrLf)
                    File.AppendAllText(PathSettings + "\Sincro.log", " SETTINGS Leggi E0 di " + valStr + " Risultato " + IsNumeric(valStr).ToString + vbCrLf)
                    Risultato = "0"
                Else
                    Risultato = Left(PlcResponse.ToString, Posis - 1)
                End If
            End If
        Else
            Risultato = "0"
        End If
        Return Risultato
    End Function

    ''' <summary>
    ''' Reads the serial with %81 Q200. On success it returns the reply up to the first dot, or up
    ''' to the $ when there is no dot, so 12345.0$ gives 12345. A failed call returns "0", which the
    ''' prefix logic turns into model code 0.
    ''' </summary>
    Public Function LeggiMatricola() As String
        PlcRetVal = CallTxCnc("%81 Q200" + vbCr, PlcResponse)
        If PlcRetVal = 0 Then
            Dim Posis As Integer = InStr(PlcResponse.ToString, "$")
            If Posis Then
                Dim pos2 As Integer = InStr(PlcResponse.ToString, ".")
                If pos2 Then
                    Return Left(PlcResponse.ToString, pos2 - 1)
                Else
                    Return Left(PlcResponse.ToString, Posis - 1)
                End If
            End If
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Reads the axis speeds with %54 and returns the smaller of X and Y, rounded to Long. Each
    ''' speed is Val of the text after the first X or Y, so X1200 Y900 gives 1200 and 900, and the
    ''' result is 900. PLCBYMW controllers, failed calls, a missing letter, a non-positive speed or
    ''' any exception give 0.
    ''' </summary>
    Public Function LeggiVelocitàMassimaXY() As Long
        If ControlloBy = PLCBYCODE.PLCBYMW Then
            Return 0
        End If

        Try
            PlcRetVal = CallTxCnc("%54" + vbCr, PlcResponse)
            If PlcRetVal <> 0 Then Return 0


            Dim s As String = PlcResponse.ToString
            Dim pX As Integer = InStr(s, "X")
            Dim pY As Integer = InStr(s, "Y")

            If pX = 0 Or pY = 0 Then Return 0

            Dim speedx As Double = Val(Mid(s, pX + 1))
            Dim speedy As Double = Val(Mid(s, pY + 1))

            If speedx <= 0 Or speedy <= 0 Then Return 0

            Return Math.Min(speedx, speedy)

        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Writes one cell as E0[row][col]=value. The value's text follows the current culture, so a
    ''' decimal comma becomes a dot and 12,5 is sent as 12.5. Callers passing strings or Booleans
    ''' rely on implicit conversion to Double, which turns True into -1 and drops the leading zeros
    ''' of a formatted date.
    ''' </summary>
    Public Sub ScriviE0(ByVal Row As Integer, ByVal Column As Integer, ByVal Valore As Double)
        PlcRetVal = CallTxCnc("E0[" + CType(Row, String) + "][" + CType(Column, String) + "]=" + CType(Valore, String).Replace(",", ".") + vbCr, PlcResponse)
    End Sub

    ''' <summary>
    ''' Pushes the in-memory values into column 2: mode 0 writes every group, 1 the cutting speeds
    ''' and crop marks, 2 the machine values, 3 the tools. Whatever the mode, it then writes the
    ''' sync stamp to _datasinc.dat and to rows 998 and 999, and finally writes 9999 to row 997, the
    ''' marker AggiornaParametriMacchinaDaPLC tests.
    ''' </summary>
    Public Sub ScriviParametriMacchina(ByVal mode As Integer)
        If mode = 0 Or mode = 1 Then
            ScriviE0(11, 2, (Vsettings.CuttingSpeedStraightLines))
            ScriviE0(12, 2, (Vsettings.CuttingSpeedRadialCuts))
            ScriviE0(13, 2, (Vsettings.CuttingSpeedDiagonalLines))
            ' Crop marks are reloaded from cropmark.xml just before writing, so values held only
            ' in MyCrSettings are replaced by the file contents.
            MyCrSettings = New CropMarkSettings(PathSettings + "\settings\cropmark.xml")
            ScriviE0(22, 2, MyCrSettings.MMShotX)
            ScriviE0(23, 2, MyCrSettings.MMShotY)
            ScriviE0(24, 2, MyCrSettings.MMShotXThickMat)
            ScriviE0(25, 2, MyCrSettings.MMShotYThickMat)
        End If

        If mode = 0 Or mode = 2 Then
            ScriviE0(0, 2, (Machine.CodNumericoModello))
            ScriviE0(1, 2, (Machine.Z_ZeroPezzo))
            ScriviE0(2, 2, Machine.ZeroPezzo.X)
            ScriviE0(3, 2, Machine.ZeroPezzo.Y)
            ScriviE0(4, 2, Machine.X_ZeroPezzoDX)
            ScriviE0(5, 2, Machine.ZeroLama)
            ScriviE0(6, 2, Machine.ProfonditàIncisione)
            ScriviE0(7, 2, Machine.Tempo_Attesa_Testa_Alta)
            ScriviE0(8, 2, Machine.Tempo_Attesa_Testa_Bassa)
            ScriviE0(9, 2, Machine.Tempo_Attesa_Lama_Alta)
            ScriviE0(10, 2, Machine.Tempo_Attesa_Lama_Bassa)
            ScriviE0(14, 2, Machine.OffsetCamera.X)
            ScriviE0(15, 2, Machine.OffsetCamera.Y)
            ScriviE0(16, 2, Machine.OffsetTesta2.X)
            ScriviE0(17, 2, Machine.OffsetTesta2.Y)
            ScriviE0(18, 2, Machine.DistanzaBattutaCW)
            ScriviE0(19, 2, Machine.DistanzaBattutaCCW)
            ScriviE0(20, 2, Machine.Tempo_Attesa_Lama_Bassa_Corners)
            ScriviE0(21, 2, Machine.Z_ZeroPezzo_Testa2)
            'thin
            ScriviE0(26, 2, Machine.Tempo_Attesa_Testa_Alta_Thin)
            ScriviE0(27, 2, Machine.Tempo_Attesa_Testa_Bassa_Thin)
            ScriviE0(28, 2, Machine.Tempo_Attesa_Lama_Alta_Thin)
            ScriviE0(29, 2, Machine.Tempo_Attesa_Lama_Bassa_Thin)
            ScriviE0(30, 2, Machine.Tempo_Attesa_Lama_Bassa_Corners_Thin)

        End If

        If mode = 0 Or mode = 3 Then
            ' Each tool owns 19 consecutive rows starting at its Index (offsets 0 to 18), and
            ' LeggiParametriMacchina reads the same offsets; two Index values closer than 19 apart
            ' would overwrite each other's rows.
            For Each t As Tools In listaTools
                'messo -1 se true: è prestazione insert condizionato
                ScriviE0(t.Index, 2, t.Enabled)
                ScriviE0(t.Index + 1, 2, (t.ZeroBlade))
                ScriviE0(t.Index + 2, 2, (t.RoxyZCorrection))
                ScriviE0(t.Index + 3, 2, (t.CorrectionStart))
                ScriviE0(t.Index + 4, 2, (t.CorrectionEnd))
                ScriviE0(t.Index + 5, 2, (t.CorrectionStartVGCCW))
                ScriviE0(t.Index + 6, 2, (t.CorrectionEndVGCCW))
                ScriviE0(t.Index + 7, 2, (t.correctionStartVGCW))
                ScriviE0(t.Index + 8, 2, (t.CorrectionEndVGCW))
                ScriviE0(t.Index + 9, 2, (t.OffsetX))
                ScriviE0(t.Index + 10, 2, (t.OffsetY))
                ScriviE0(t.Index + 11, 2, (t.OpenAngleCorrection))
                ScriviE0(t.Index + 12, 2, (t.KResizingDiritto))
                ScriviE0(t.Index + 13, 2, (t.KResizingRovescio))
                ScriviE0(t.Index + 14, 2, (t.OpenAngleCorrectionEnd))
                'aggiunta B3.3.2
                ScriviE0(t.Index + 15, 2, t.CorrectionStartReverseCut)
                ScriviE0(t.Index + 16, 2, t.CorrectionEndReverseCut)
                ScriviE0(t.Index + 17, 2, t.VCutOffset)
                'BF1
                ScriviE0(t.Index + 18, 2, t.RoxyZCorrection2)
            Next
        End If

        ' The stamp is built the same way as in the sync path: serial, underscore, then date and
        ' time with leading zeros dropped.
        Dim d As DateTime
        d = Now
        Dim Sincro As String = LeggiMatricola()
        Sincro += "_" + CStr(CDbl(Format(d, "ddMMyy"))) + CStr(CDbl(Format(d, "HHmmss")))
        File.WriteAllText(PathSettings + "\_datasinc.dat", Sincro)

        ScriviE0(998, 2, Format(d, "ddMMyy"))
        ScriviE0(999, 2, Format(d, "HHmmss"))
        ' Written last, so row 997 holds 9999 only when every earlier write in this call has run.
        ScriviE0(997, 2, 9999)
    End Sub

    ''' <summary>
    ''' Reads column 2 into Vsettings, Machine, MyCrSettings and every tool, using the row layout of
    ''' ScriviParametriMacchina; all three objects must already be set. Some rows are accepted only
    ''' within a range, and otherwise the existing value is kept. Each test calls LeggiE0 again, so
    ''' a guarded row costs up to three controller reads.
    ''' </summary>
    Public Sub LeggiParametriMacchina()
        Vsettings.CuttingSpeedStraightLines = (Val(LeggiE0(11, 2)))
        Vsettings.CuttingSpeedRadialCuts = (Val(LeggiE0(12, 2)))
        Vsettings.CuttingSpeedDiagonalLines = (Val(LeggiE0(13, 2)))
        File.AppendAllText(PathSettings + "\Sincro.log", "SETTINGS " + Now.ToString.Replace("/", "-").Replace(":", " ") + "Letti parametri macchina: setting" + vbCrLf)
        Machine.Z_ZeroPezzo = (Val(LeggiE0(1, 2)))
        Machine.ZeroPezzo = New System.Windows.Point((Val(LeggiE0(2, 2))), (Val(LeggiE0(3, 2))))
        Machine.X_ZeroPezzoDX = (Val(LeggiE0(4, 2)))
        Machine.ZeroLama = (Val(LeggiE0(5, 2)))
        Machine.ProfonditàIncisione = (Val(LeggiE0(6, 2)))
        Machine.Tempo_Attesa_Testa_Alta = (Val(LeggiE0(7, 2)))
        Machine.Tempo_Attesa_Testa_Bassa = (Val(LeggiE0(8, 2)))
        Machine.Tempo_Attesa_Lama_Alta = (Val(LeggiE0(9, 2)))
        Machine.Tempo_Attesa_Lama_Bassa = (Val(LeggiE0(10, 2)))
        Machine.OffsetCamera = New System.Windows.Point((Val(LeggiE0(14, 2))), (Val(LeggiE0(15, 2))))
        Machine.OffsetTesta2 = New System.Windows.Point((Val(LeggiE0(16, 2))), (Val(LeggiE0(17, 2))))
        Machine.DistanzaBattutaCW = (Val(LeggiE0(18, 2)))
        Machine.DistanzaBattutaCCW = (Val(LeggiE0(19, 2)))
        Machine.Tempo_Attesa_Lama_Bassa_Corners = Val(LeggiE0(20, 2))
        Machine.Z_ZeroPezzo_Testa2 = Val(LeggiE0(21, 2))
        'aggiunte 4.5.1 : marka stop e thickness mode
        'aggiunta 4.5.6
        'qui occhio che C# sta nei 600 e 700
        If Val(LeggiE0(22, 2)) > 1 And Val(LeggiE0(22, 2)) < 500 Then MyCrSettings.MMShotX = Val(LeggiE0(22, 2))
        ' Crop mark rows count only when strictly between 1 and 500; a reading of 0 or 600 leaves
        ' the loaded value.
        If Val(LeggiE0(23, 2)) > 1 And Val(LeggiE0(23, 2)) < 500 Then MyCrSettings.MMShotY = Val(LeggiE0(23, 2))
        If Val(LeggiE0(24, 2)) > 1 And Val(LeggiE0(24, 2)) < 500 Then MyCrSettings.MMShotXThickMat = Val(LeggiE0(24, 2))
        If Val(LeggiE0(25, 2)) > 1 And Val(LeggiE0(25, 2)) < 500 Then MyCrSettings.MMShotYThickMat = Val(LeggiE0(25, 2))

        'thin
        Machine.Tempo_Attesa_Testa_Alta_Thin = Val(LeggiE0(26, 2))
        ' A thin wait that is zero or below, or above 10, falls back to the matching standard wait
        ' read above; a reading of 0 or 12 copies Tempo_Attesa_Testa_Alta.
        If Machine.Tempo_Attesa_Testa_Alta_Thin <= 0 Or Machine.Tempo_Attesa_Testa_Alta_Thin > 10 Then
            Machine.Tempo_Attesa_Testa_Alta_Thin = Machine.Tempo_Attesa_Testa_Alta
        End If
        Machine.Tempo_Attesa_Testa_Bassa_Thin = Val(LeggiE0(27, 2))
        If Machine.Tempo_Attesa_Testa_Bassa_Thin <= 0 Or Machine.Tempo_Attesa_Testa_Bassa_Thin > 10 Then
            Machine.Tempo_Attesa_Testa_Bassa_Thin = Machine.Tempo_Attesa_Testa_Bassa
        End If
        Machine.Tempo_Attesa_Lama_Alta_Thin = Val(LeggiE0(28, 2))
        If Machine.Tempo_Attesa_Lama_Alta_Thin <= 0 Or Machine.Tempo_Attesa_Lama_Alta_Thin > 10 Then
            Machine.Tempo_Attesa_Lama_Alta_Thin = Machine.Tempo_Attesa_Lama_Alta
        End If
        Machine.Tempo_Attesa_Lama_Bassa_Thin = Val(LeggiE0(29, 2))
        If Machine.Tempo_Attesa_Lama_Bassa_Thin <= 0 Or Machine.Tempo_Attesa_Lama_Bassa_Thin > 10 Then
            Machine.Tempo_Attesa_Lama_Bassa_Thin = Machine.Tempo_Attesa_Lama_Bassa
        End If
        Machine.Tempo_Attesa_Lama_Bassa_Corners_Thin = Val(LeggiE0(30, 2))
        If Machine.Tempo_Attesa_Lama_Bassa_Corners_Thin <= 0 Or Machine.Tempo_Attesa_Lama_Bassa_Corners_Thin > 10 Then
            Machine.Tempo_Attesa_Lama_Bassa_Corners_Thin = Machine.Tempo_Attesa_Lama_Bassa_Corners
        End If

        File.AppendAllText(PathSettings + "\Sincro.log", "SETTINGS " + Now.ToString.Replace("/", "-").Replace(":", " ") + "Letti parametri macchina: macchina" + vbCrLf)
        For Each t As Tools In listaTools
            ' Any non-zero cell enables the tool, so the -1 that ScriviE0 writes for True reads
            ' back as enabled.
            t.Enabled = CBool(Val(LeggiE0(t.Index, 2)))
            t.ZeroBlade = Val(LeggiE0(t.Index + 1, 2))
            t.RoxyZCorrection = Val(LeggiE0(t.Index + 2, 2))
            t.CorrectionStart = Val(LeggiE0(t.Index + 3, 2))
            t.CorrectionEnd = Val(LeggiE0(t.Index + 4, 2))
            t.CorrectionStartVGCCW = Val(LeggiE0(t.Index + 5, 2))
            t.CorrectionEndVGCCW = Val(LeggiE0(t.Index + 6, 2))
            t.correctionStartVGCW = Val(LeggiE0(t.Index + 7, 2))
            t.CorrectionEndVGCW = Val(LeggiE0(t.Index + 8, 2))
            t.OffsetX = Val(LeggiE0(t.Index + 9, 2))
            t.OffsetY = Val(LeggiE0(t.Index + 10, 2))
            t.OpenAngleCorrection = Val(LeggiE0(t.Index + 11, 2))
            ' K factors count only strictly between 0.05 and 20, and the next three rows need an
            ' absolute value under 100; otherwise the tool keeps its loaded value.
            If Val(LeggiE0(t.Index + 12, 2)) > 0.05 And Val(LeggiE0(t.Index + 12, 2)) < 20 Then t.KResizingDiritto = Val(LeggiE0(t.Index + 12, 2))
            If Val(LeggiE0(t.Index + 13, 2)) > 0.05 And Val(LeggiE0(t.Index + 13, 2)) < 20 Then t.KResizingRovescio = Val(LeggiE0(t.Index + 13, 2))
            If (Math.Abs(Val(LeggiE0(t.Index + 14, 2))) < 100) Then t.OpenAngleCorrectionEnd = Val(LeggiE0(t.Index + 14, 2))
            'aggiunta B3.3.2
            If (Math.Abs(Val(LeggiE0(t.Index + 15, 2))) < 100) Then t.CorrectionStartReverseCut = Val(LeggiE0(t.Index + 15, 2))
            If (Math.Abs(Val(LeggiE0(t.Index + 16, 2))) < 100) Then t.CorrectionEndReverseCut = Val(LeggiE0(t.Index + 16, 2))
            t.VCutOffset = Val(LeggiE0(t.Index + 17, 2))
            t.RoxyZCorrection2 = Val(LeggiE0(t.Index + 18, 2))

            'aggiunge definizione
            t.Tempo_Attesa_Lama_Bassa = Machine.Tempo_Attesa_Lama_Bassa
            ' With the line above, these copy the machine's blade waits onto each tool, so Machine
            ' must be filled before this loop.
            t.Tempo_Attesa_Lama_Bassa_Corners = Machine.Tempo_Attesa_Lama_Bassa_Corners
            t.Tempo_Attesa_Lama_Alta = Machine.Tempo_Attesa_Lama_Alta
        Next
        File.AppendAllText(PathSettings + "\Sincro.log", "SETTINGS " + Now.ToString.Replace("/", "-").Replace(":", " ") + "Letti parametri macchina: tools" + vbCrLf)
    End Sub


    ''' <summary>
    ''' Decides whether the column 2 path runs. It is True when _LastBackup.dat reads EMPTY.
    ''' Otherwise the file's third line is compared with MatricolaBackup, and True is returned only
    ''' when they differ and Connessione reported 1. The file must exist and, unless it says EMPTY,
    ''' hold at least three lines. Under a debugger it first offers a restore, which ends the
    ''' application either way.
    ''' </summary>
    Private Function DaSincronazzare() As Boolean

        If File.ReadAllText(PathSettings + "\_LastBackup.dat").ToString.ToUpper = "EMPTY" Then Return True
        If Debugger.IsAttached Then 'debug
            If MsgBox("RESTORE ?", MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.Question) = vbYes Then
                Dim errSincro As Integer = SincroBackup.RestoreBackup(Vsettings.BackupMode, MatricolaBackup, PathSettings, "")
                If errSincro <> -1 Then
                    MsgBox(Lingua.MLingua(errSincro, "Restore doesn't work"), MsgBoxStyle.Critical)
                    End
                Else
                    MsgBox(Lingua.MLingua(32, "RESTORED, SETTINGS WILL BE CLOSE"), MsgBoxStyle.Information)
                    End
                End If
            End If
        End If
        Dim nomefile As String = File.ReadAllLines(PathSettings + "\_LastBackup.dat")(2)
        If MatricolaBackup <> nomefile And RisultatoConnessione = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

    ''' <summary>
    ''' Opens the controller link and sets RisultatoConnessione: 2 when _connected.dat holds exactly
    ''' 1 (nothing is opened), 1 on success, and 0 when no port answers or any exception occurs. The
    ''' saved port is tried first with the protocol of the selected model. If that fails, every
    ''' candidate port is tried with a fixed sequence of protocols. Holding Escape during any
    ''' attempt stops further attempts.
    ''' </summary>
    Public Sub Connessione()
        DoEvents(frmS.Dispatcher)

        If File.ReadAllText(PathSettings + "\_connected.dat") = "1" Then
            RisultatoConnessione = 2
            Exit Sub
        End If
        ' Reloaded because the saved port is taken from it and the port that answers is saved back
        ' into it.
        Vsettings = New Setting(PathSettings + "\settings\settings.xml")

        CloseCnc()
        Try

            ' -1 counts as failure, so when no first attempt is made, the scan below runs over the
            ' port list.
            PlcRetVal = -1
            Dim listaPortCOM As New List(Of Integer)
            Dim esci As Boolean
            ' With no serial ports and a debugger attached, no attempt is made and the empty list
            ' leads to result 0. Otherwise the saved port leads the list, followed by every other
            ' numeric, non-zero system port not already in it; saved 3 with COM1 and COM3 present
            ' gives 3, 1.
            If My.Computer.Ports.SerialPortNames.Count = 0 And Debugger.IsAttached Then
                'non c'è alcuna porta libera
                esci = True
            Else
                ' The saved value must be numeric once COM is removed, or the conversion throws
                ' and the catch sets result 0.
                listaPortCOM.Add(CType(Vsettings.SerialComPort.Replace("COM", ""), Integer))
                For Each porta As String In My.Computer.Ports.SerialPortNames
                    If IsNumeric(porta.Replace("COM", "")) AndAlso Not listaPortCOM.Contains(CType(porta.Replace("COM", ""), Integer)) AndAlso porta.Replace("COM", "").Trim <> "0" Then
                        listaPortCOM.Add(CType(porta.Replace("COM", ""), Integer))
                    End If
                    DoEvents(frmS.Dispatcher)
                Next
            End If
            ' The selected model's PLCModel picks the first protocol; OpenCnc receives the port
            ' minus 1 and a code for the controller type.
            Dim macchinaCollegata = New MachineModel(True)
            If Not esci Then
                Select Case macchinaCollegata.PLCModel 'ultimo codice usato 102
                    Case PLC.CMX100
                        '''Intestatrice
                        PlcRetVal = OpenCnc(listaPortCOM.Item(0) - 1, 3, 2, 1)
                        Controllo = PLC.CMX100
                        ControlloBy = PLCBYCODE.PLCBYVB
                        If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                    Case PLC.CMX100DX
                        '''Intestatrice ROXY 100 OLD
                        PlcRetVal = OpenCnc(listaPortCOM.Item(0) - 1, 7, 2, 1)
                        Controllo = PLC.CMX100DX
                        ControlloBy = PLCBYCODE.PLCBYVB
                        If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                    Case PLC.CMXFMD
                        '''Intestatrice FMDCX
                        PlcRetVal = OpenCnc(listaPortCOM.Item(0) - 1, 4, 2, 1)
                        Controllo = PLC.CMXFMD 'CMX_FMD
                        ControlloBy = PLCBYCODE.PLCBYVB
                        If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                    Case PLC.TS09
                        '''Modelli con controllo su MW (Iso).''''''''''''''''''
                        PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(listaPortCOM.Item(0) - 1, 100, 0, 1, My.Application.Info.DirectoryPath + "\")
                        Controllo = PLC.TS09
                        ControlloBy = PLCBYCODE.PLCBYMW
                        If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                    Case PLC.TS12
                        '''Modelli con controllo su MW (Iso).''''''''''''''''''
                        PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(listaPortCOM.Item(0) - 1, 101, 0, 1, My.Application.Info.DirectoryPath + "\")
                        Controllo = PLC.TS12
                        ControlloBy = PLCBYCODE.PLCBYMW
                        If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                    Case PLC.TS14THIN
                        '''Modelli con controllo su MW (Iso).''''''''''''''''''
                        PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(listaPortCOM.Item(0) - 1, 102, 0, 1, My.Application.Info.DirectoryPath + "\")
                        Controllo = PLC.TS14THIN
                        ControlloBy = PLCBYCODE.PLCBYMW
                        If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                    Case PLC.TSRED
                        '''Modelli con controllo su MW (Iso).''''''''''''''''''
                        PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(listaPortCOM.Item(0) - 1, 103, 0, 1, My.Application.Info.DirectoryPath + "\")
                        Controllo = PLC.TSRED
                        ControlloBy = PLCBYCODE.PLCBYMW
                        If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True

                End Select
            End If

            Dim portaOK As Integer = -1
            ' A non-zero PlcRetVal means the first attempt failed, and 0 means success, as the
            ' test after the scan shows.
            If PlcRetVal Then
                ' On each port the protocols are tried in the order 5, 4, 3 and 7 with OpenCnc,
                ' then 100 to 103 with inOpenCnc, each only if the previous one failed. Controllo
                ' and ControlloBy are set before each try, so after a success they describe the
                ' protocol that answered.
                For Each porta As Integer In listaPortCOM
                    If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                    Controllo = PLC.CMXFMD
                    ControlloBy = PLCBYCODE.PLCBYVB
                    ' Once esci is set, no further open is attempted, PlcRetVal stays non-zero and
                    ' the remaining ports are skipped, ending with result 0.
                    If Not esci Then PlcRetVal = OpenCnc(porta - 1, 5, 2, 1)
                    If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                    If PlcRetVal And (Not esci) Then
                        Controllo = PLC.CMXFMD 'CMX_FMD
                        ControlloBy = PLCBYCODE.PLCBYVB
                        PlcRetVal = OpenCnc(porta - 1, 4, 2, 1)
                        If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                        If PlcRetVal And (Not esci) Then
                            Controllo = PLC.CMX100
                            ControlloBy = PLCBYCODE.PLCBYVB
                            PlcRetVal = OpenCnc(porta - 1, 3, 2, 1)
                            If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                            If PlcRetVal And (Not esci) Then
                                Controllo = PLC.CMX100DX
                                ControlloBy = PLCBYCODE.PLCBYVB
                                PlcRetVal = OpenCnc(porta - 1, 7, 2, 1)
                                If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                                If PlcRetVal And (Not esci) Then
                                    ControlloBy = PLCBYCODE.PLCBYMW
                                    Controllo = PLC.TS09
                                    PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(porta - 1, 100, 0, 1, My.Application.Info.DirectoryPath + "\")
                                    If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                                    If PlcRetVal And (Not esci) Then
                                        ControlloBy = PLCBYCODE.PLCBYMW
                                        Controllo = PLC.TS12
                                        PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(porta - 1, 101, 0, 1, My.Application.Info.DirectoryPath + "\")
                                        If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                                        If PlcRetVal And (Not esci) Then
                                            ControlloBy = PLCBYCODE.PLCBYMW
                                            Controllo = PLC.TS14THIN
                                            PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(porta - 1, 102, 0, 1, My.Application.Info.DirectoryPath + "\")
                                            If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                                            If PlcRetVal And (Not esci) Then
                                                ControlloBy = PLCBYCODE.PLCBYMW
                                                Controllo = PLC.TSRED
                                                PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(porta - 1, 103, 0, 1, My.Application.Info.DirectoryPath + "\")
                                                If System.Windows.Input.Keyboard.IsKeyDown(Windows.Input.Key.Escape) = True Then esci = True
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If
                    If PlcRetVal = 0 Then
                        portaOK = porta
                        Exit For
                    End If
                Next
            Else
                ' The first attempt succeeded, so the leading saved port is kept.
                portaOK = listaPortCOM.Item(0)
            End If

            If portaOK = -1 Then
                RisultatoConnessione = 0
            Else
                RisultatoConnessione = 1
                ' The 500 ms timeout is applied only to controllers other than PLCBYMW.
                If ControlloBy <> PLCBYCODE.PLCBYMW Then
                    'imposta TIMEOUT=500mS per lavorare meglio in loop veloce con setting 
                    TimeoutCnc(500)
                End If
                MatricolaBackup = LeggiMatricola() 'il primo comando va a vuoto. MEZZA STAMPA SU TERMINALE
                ' Chr(12) is the form-feed character; its reply is not examined.
                CallTxCnc(Chr(12), PlcResponse)
                ' The port is saved as a bare number, which the COM-stripping conversions used
                ' elsewhere accept unchanged.
                Vsettings.SerialComPort = CType(portaOK, String)
                Vsettings.WriteToXml()
            End If
        Catch ex As Exception
            RisultatoConnessione = 0
        End Try
    End Sub

    ''' <summary>
    ''' Sends each line of COMANDI_ISO.TXT in the program folder to the controller with CR LF,
    ''' ignoring the replies, then deletes the file and ends the application. Without the file it
    ''' does nothing. An exception is shown in a message box, and if it came before the delete, the
    ''' file stays for the next run.
    ''' </summary>
    Public Sub EseguiFileComandiISO()

        Try
            If File.Exists(My.Application.Info.DirectoryPath + "\COMANDI_ISO.TXT") Then
                Dim resp As New Text.StringBuilder(200)
                Dim allisoCmd() As String = File.ReadAllLines(My.Application.Info.DirectoryPath + "\COMANDI_ISO.TXT")

                For i As Integer = 0 To allisoCmd.Length - 1
                    CallTxCnc(allisoCmd(i) + vbCrLf, resp)
                Next
                File.Delete(My.Application.Info.DirectoryPath + "\COMANDI_ISO.TXT")
                MsgBox("PLC Parameters Updated. Restart needed...")
                End
            End If
        Catch ex As Exception
            MsgBox(Err.Description + vbCr & vbCr & "(Error #" & Err.Number & ")  (Source:" & Err.Source & ")", , "Error Sub EseguiFileComandiISO")

        End Try

    End Sub

    ''' <summary>
    ''' True when rows 0 to 9 of column idx all read as zero; it stops at the first non-zero row.
    ''' Because LeggiE0 maps unanswered or non-numeric replies to 0, a controller that does not
    ''' answer also counts as all zeros.
    ''' </summary>
    Private Function TuttiZeri(ByVal idx As Integer) As Boolean
        Dim N As Integer = 0
        For N = 0 To 9
            If Val(LeggiE0(N, idx)) <> 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    'routine da laucher nei cicli principali per non mandare in crash i modelli iso
    Sub DoEvents(ByVal dispatch As System.Windows.Threading.Dispatcher)
        ' Invoke waits until the empty handler runs at Background priority, which is below input
        ' and rendering, so pending UI work is processed first and the window stays responsive
        ' inside long loops.
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background)
    End Sub
    'handler che non fa nulla
    Private Sub DoEventsHandler()
    End Sub

End Module
