' Builds a cutting job from the window's controls, and for each sheet it waits for loading and
' optionally measures the sheet's real position with a camera. NewLavorazioneClass copies the
' current settings into a Lavorazione. When that object is assigned to Lav, its UpdateSheetCounter
' and LoadSheet events run the handlers below. LoadSheet polls CaricamentoFoglio until a sheet is
' ready. It then either calls DetectsSheetPosition to compute SheetPositioningTransform from four
' edge points, or clears the transform, before the ISO program may be transformed. LavorazioneON
' is checked after almost every blocking step, so a stop ends the sequence with an early return.
Imports dorvoNix
Imports dorvoNix.PlugInManager
Imports System.IO.Ports
Imports System.IO
Imports System.ServiceModel
Imports VStudioClass
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' Camera handshake flag. DetectsSheetPosition clears it before polling and waits for it to
    ''' become True; this file never sets it True.
    ''' </summary>
    Dim CamAttiva As Boolean
    ''' <summary>
    ''' Used both to test whether the camera program is already running and to find its windows to
    ''' minimize. GetProcessesByName expects the name without ".exe".
    ''' </summary>
    Private Const NOME_PROCESSO_WEBCAM As String = "webcam"
    ''' <summary>
    ''' WithEvents binds the Handles clauses of UpdateSheetCounter and LoadSheet to whatever
    ''' instance is currently held here.
    ''' </summary>
    Public WithEvents Lav As Lavorazione


    ''' <summary>
    ''' Takes a snapshot of the controls at call time, so later edits in the window do not change an
    ''' existing job.
    ''' </summary>
    Private Function NewLavorazioneClass() As Lavorazione
        Dim L As New Lavorazione()

        L.OutModeSelectedIndex = cboOutMode.SelectedIndex
        L.OutMode1SelectedIndex = cboOutMode1.SelectedIndex
        L.DistX = updDistX.Text
        L.DistX1 = updDistX1.Text
        L.DistY = updDistY.Text
        L.DistY1 = updDistY1.Text
        L.UnlockIsEnabled = cmdUnlock.IsEnabled
        L.CutOnlyL = cboCutOnlyL.Text
        L.CutOnlyR = cboCutOnlyR.Text
        L.beldenoFile = inFile
        L._BottomUp = frmC.cbxBottomUp.IsChecked
        L._TagliaEsternaSX = frmC.cbxOutsidecut.IsChecked
        L._TagliaEsternaDX = frmC.cbxOutsideCut1.IsChecked
        L._Clamped = chkClamped.IsChecked
        L._TestaPerEsterna = TestaPerEsterna(EnumClass.Stazioni.BiPassX)
        L._TestaPerEsternaSX = TestaPerEsterna(EnumClass.Stazioni.SX)
        L._TestaPerEsternaDX = TestaPerEsterna(EnumClass.Stazioni.DX)

        L._Stacked = rdbStacked.IsChecked
        L._MoltiplicatoreTempi = updMoltTempi.Text
        L._RoxyOgni = updRoxyOgni.Text
        L._RifiloSX = cbxRifiloL.IsChecked
        L._RifiloDX = cbxRifiloR.IsChecked
        ' The Size constructor takes Doubles, so the text boxes are converted implicitly, and
        ' non-numeric text throws InvalidCastException here.
        L._MatSizeSX = New System.Windows.Size(updMatSizeX1.Text, updMatSizeY1.Text)
        L._MatSizeDX = New System.Windows.Size(updMatSizeX2.Text, updMatSizeY2.Text)
        L._cutOnlyIDSX = cboCutOnlyL.SelectedIndex
        L._cutOnlyIDDX = cboCutOnlyR.SelectedIndex
        L._UgualeSX = rdbUgualeL.IsChecked
        L._UgualeDX = rdbUgualeR.IsChecked
        L._DiversoSX = rdbDiversoL.IsChecked
        L._DiversoDX = rdbDiversoR.IsChecked
        ' Both operands of And are evaluated. An unset IsChecked (Nothing) makes the condition
        ' false, so the feeder fields keep their defaults unless the box is both checked and
        ' visible.
        If chkCaricaAuto.IsChecked And chkCaricaAuto.Visibility = Windows.Visibility.Visible Then
            ' A new FeederSettings is created for each job, so VerifyBreak reflects the settings
            ' at job creation.
            FeederConfig = New FeederSettings()
            L.CaricamentoAutomatico = True
            L.ContatoreFogliTagliati = 0
            L.FogliDaTagliare = updSheets.Text
            L.VerifyBreakSet = FeederConfig.VerifyBreak
        End If
        Return L

    End Function
    Private Sub UpdateSheetCounter(ByVal n As Integer, ByVal l As Lavorazione) Handles Lav.UpdateSheetCounter
        ' Shows progress as done/total; for example n = 3 with FogliDaTagliare = 10 displays
        ' "3/10".
        lblSheetsC.Content = n & "/" & l.FogliDaTagliare
    End Sub

    ''' <summary>
    ''' Returns after handling one sheet. It only loops again after a failed edge reading, which
    ''' loads a fresh sheet.
    ''' </summary>
    Private Sub LoadSheet(l As Lavorazione) Handles Lav.LoadSheet
        ' controllo se utilizzo il caricatore automatico
        Dim n As Integer
        cmdEnd.IsEnabled = True
        Do
            n = CaricamentoFoglio()
            ' A zero result keeps polling. LavorazioneON is rechecked on each pass so a stop ends
            ' the wait.
            Do While n = 0
                If Not LavorazioneON Then
                    Exit Sub
                End If
                n = CaricamentoFoglio()
                DoEvents(Dispatcher)
            Loop
            ' Results -1 and -2 end the job through cmdEndSub(True); any other non-zero value
            ' continues.
            If n = -1 Or n = -2 Then
                cmdEndSub(True)
                Exit Sub
            End If

            If Not LavorazioneON Then Exit Sub

            ' esecuzione funzione di rototraslazione sul file nc in memoria plc
            ' proveniente da file beldeno
            ' funzione di lettura dei bordi del foglio
            If LetturaBordiSessione Then
                If DetectsSheetPosition() Then
                    SharedLuceTelecamera(False)
                    ' And binds tighter than Or, so this reads as PC-driven PLC, or debugger
                    ' attached while the machine is disconnected.
                    If LavorazioneON AndAlso (Machine.PLCBy = EnumClass.PLCBYCODE.PC Or System.Diagnostics.Debugger.IsAttached And Not Machine.Connected) Then
                        RototraslaFileISO(SheetPositioningTransform)
                    End If
                    Exit Sub
                Else
                    ' After a failed reading, the transform is cleared and "M47 1" is sent and
                    ' awaited. The loop then goes round and loads a sheet again while
                    ' LavorazioneON holds.
                    SharedLuceTelecamera(False)
                    If Not LavorazioneON Then Exit Sub
                    SheetPositioningTransform = Nothing
                    PlcRetVal = CallTxCnc("M47 1" & vbCrLf, PlcResponse)
                    AttendiFineIstruzioni()
                End If
            Else
                ' Without edge reading, no transform is used and RototraslaFileISO gets Nothing.
                SheetPositioningTransform = Nothing
                If LavorazioneON AndAlso (Machine.PLCBy = EnumClass.PLCBYCODE.PC Or System.Diagnostics.Debugger.IsAttached And Not Machine.Connected) Then
                    RototraslaFileISO(Nothing)
                End If
                Exit Sub
            End If
        Loop While LavorazioneON

    End Sub
    ''' <summary>
    ''' Returns True and sets SheetPositioningTransform only when all four edge points are found.
    ''' Returns False on stop or when fewer are found. Throws CNCException 5002 if the camera does
    ''' not answer within 8 seconds.
    ''' </summary>
    Private Function DetectsSheetPosition() As Boolean

        Dim PositionList As New List(Of System.Windows.Point)
        Dim PT As System.Windows.Point

        Dim LL As Double, LA As Double

        ' For multiple or nesting jobs on the left station, the material size comes from the job;
        ' otherwise it comes from MyPassP.
        If isMultipla(EnumClass.Stazioni.SX) Or isNesting(EnumClass.Stazioni.SX) Then
            LL = Lav._MatSizeSX.Width
            LA = Lav._MatSizeSX.Height

            'se valori letti da file di testo, uso quelli
            If isNesting(EnumClass.Stazioni.SX) And File.Exists(PathSettings & "\DimNesting\LNest.txt") Then
                ' The text is split on "-". For example, "3000-2000" gives LL = 3000 and LA =
                ' 2000, and text without a "-" fails on stmp(1).
                Dim stmp As String() = Split(System.IO.File.ReadAllText(PathSettings & "\DimNesting\LNest.txt"), "-")
                LL = stmp(0)
                LA = stmp(1)
            End If

        Else
            LL = MyPassP.Width
            LA = MyPassP.Height
        End If

        ' Four probe points sit 40 units in from the corners: two on the x = 0 edge and two on the
        ' y = 0 edge. With LL = 3000 and LA = 2000 they are (0,1960), (0,40), (40,0) and (2960,0).
        ' Indices 0–1 are read as "SX" and 2–3 as "BOTTOM".
        PositionList.Add(New System.Windows.Point(0, LA - 40))
        PositionList.Add(New System.Windows.Point(0, 40))
        PositionList.Add(New System.Windows.Point(40, 0))
        PositionList.Add(New System.Windows.Point(LL - 40, 0))

        'start webcam
        If System.Diagnostics.Process.GetProcessesByName(NOME_PROCESSO_WEBCAM).Length = 0 Then
            Dim appPath As String = My.Application.Info.DirectoryPath
            System.Diagnostics.Process.Start(appPath & "\cam\webcam.exe")
        End If


        SharedLuceTelecamera(True)
        'Sleep 0,4 sec
        Delay(0.4)
        CamAttiva = False
        'Attendi risposta durante timeout
        Dim startT As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        ' Sends TESTCAMISSTARTED about every 0.4 s until CamAttiva turns True or 8 s pass, which
        ' is roughly twenty tries.
        Do While startT.Elapsed.TotalSeconds < 8 And CamAttiva = False
            Utility.PipeMessageToServer("PipeServerCAM", "TESTCAMISSTARTED;PipeServerSC")
            'Sleep 0,4 sec
            Delay(0.4)
            If Not LavorazioneON Then
                Return False
            End If
        Loop

        ' A timeout throws instead of returning False, so LoadSheet does not retry the sheet.
        If CamAttiva = False Then
            ' devo alzare eccezione
            MsgMonitor("Operator action needed to restore machine.", True)
            Throw New CNCException(5002, "", "")
        End If

        Utility.PipeMessageToServer("PipeServerCAM", "TOPMOST")

        Dim BordiTrovati As New List(Of System.Windows.Point)
        Dim ret As New System.Windows.Point(-100, -100)
        Dim attemptcount As Integer = 0

        Dim CMS As New CropMarkSettings(PathSettings & "\settings\CropMark.xml")


        Dim sTmp2 As String = PathSettings & "\settings\ICsettings.xml"
        Dim ICSet As New ICSettings(sTmp2)

        ' Assigning to Long rounds the scaled speed. VB's implicit conversion rounds halves to
        ' even, so 2.5 becomes 2.
        Dim gospeed As Long = ICSet.SearchSpeedNext * MoltiplicatoreVelocità

        Dim BTOX As Double = 0
        Dim BTOY As Double = 0
        ' This running count exists only for the edge-reading log and grows with every reading
        ' since start.
        NumeroFoglioLetturaBordi += 1
        ScriviLogLetturaBordi(Date.Now.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "  Foglio " & NumeroFoglioLetturaBordi.ToString & " (dall'avvio di SmartCut)  unità " & VSettings.UM & "  dimensioni " & LL.ToString("0.000") & " x " & LA.ToString("0.000") & _
                              "  offset telecamera " & Machine.OffsetCamera.X.ToString("0.000") & "; " & Machine.OffsetCamera.Y.ToString("0.000") & _
                              "  inquadratura " & CMS.MMShotX.ToString("0.000") & " x " & CMS.MMShotY.ToString("0.000") & " mm su " & CMS.BMPResXpixel.ToString & " x " &
                              CMS.BMPResYpixel.ToString & " pixel  pausa prima della foto " & CMS.Delay.ToString("0.00") & " s")
        For corner As Integer = 0 To 3
            ' Subtracting the camera offset puts the camera, not the tool, over the probe point.
            G0XYConVelocità(PositionList.Item(corner).X - Machine.OffsetCamera.X, PositionList.Item(corner).Y - Machine.OffsetCamera.Y, gospeed)
            AttendiFineIstruzioni()
            'cerco bordo su 4 punti;in caso di uno vuoto, seleziono un nuovo punto e riprovo

            'indicazione log lettura bordi
            Dim logCorner As System.Windows.Point = PositionList.Item(corner)
            Dim logStartDate As DateTime = Date.Now


            attemptcount = 0
            ret = New System.Windows.Point(-100, -100)
            ' Up to five reads per corner. An X of -100 is the "not found" sentinel, which is
            ' reset before the loop.
            Do While attemptcount < 5
                ret = DetectsBorderRealPosition(If(corner < 2, "SX", "BOTTOM"), BTOX, BTOY)

                If Not LavorazioneON Then Return False
                'scrittura log lettura bordi
                ScriviLogLetturaBordi(RigaLogLetturaBordo(corner, If(corner < 2, "SX", "BOTTOM"), attemptcount, logCorner, logStartDate))
                If ret.X = -100 Then
                    'se non trovo il corner, provo a spostare il punto telecamera
                    'e rileggo l'angolo
                    Dim political As System.Windows.Point
                    ' Left-edge corners shift along X and bottom corners along Y. With MMShotX =
                    ' 50 the successive shifts are +20, +10, -2, then +OffsetCamera.X, always
                    ' measured from the original probe point and not cumulative.
                    Select Case attemptcount
                        Case 0
                            If corner < 2 Then
                                political = New System.Windows.Point(2 * (CMS.MMShotX / 5), 0)
                            Else
                                political = New System.Windows.Point(0, 2 * (CMS.MMShotY / 5))
                            End If
                        Case 1
                            If corner < 2 Then
                                political = New System.Windows.Point(CMS.MMShotX / 5, 0)
                            Else
                                political = New System.Windows.Point(0, CMS.MMShotY / 5)
                            End If
                        Case 2
                            If corner < 2 Then
                                political = New System.Windows.Point(-2, 0)
                            Else
                                political = New System.Windows.Point(0, 2)
                            End If
                        Case 3
                            If corner < 2 Then
                                political = New System.Windows.Point(Machine.OffsetCamera.X, 0)
                            Else
                                political = New System.Windows.Point(0, Machine.OffsetCamera.Y)
                            End If
                    End Select

                    If Not LavorazioneON Then Return False
                    'spostamento telecamera
                    If attemptcount < 4 Then
                        G0XYConVelocità(PositionList.Item(corner).X - Machine.OffsetCamera.X + political.X, PositionList.Item(corner).Y - Machine.OffsetCamera.Y + political.Y, gospeed)
                        AttendiFineIstruzioni()
                        'reinizializzo var log
                        logCorner = New Windows.Point(PositionList.Item(corner).X + political.X, PositionList.Item(corner).Y + political.Y)
                        logStartDate = Date.Now
                    End If

                    attemptcount += 1
                Else
                    ' memorizza e passa al prossimo angolo
                    BordiTrovati.Add(ret)
                    Exit Do
                End If
                ' A corner still unread after the last try ends the corner loop, so later corners are not visited.
                If ret.X = -100 AndAlso attemptcount >= 5 Then Exit For
                If Not LavorazioneON Then Return False
            Loop

            If Not LavorazioneON Then Return False
        Next

        ' Points are added in corner order, so CalcolaSheetTransform receives the two SX points
        ' first, then the two BOTTOM points.
        If BordiTrovati.Count < 4 Then
            ScriviLogLetturaBordi("  Lettura bordi non riuscita: trovati " & BordiTrovati.Count.ToString & " punti su 4")
            Return False
        Else
            'calcolo sheetpositiontranform
            SheetPositioningTransform = CalcolaSheetTransform(BordiTrovati(0), BordiTrovati(1), BordiTrovati(2), BordiTrovati(3))
            MinimizzaWebCam()
            Return True
        End If

    End Function
    ' minimizza la finestra webcam.exe
    Private Sub MinimizzaWebCam()

        ' The Win32 ShowWindow command value for minimizing a window.
        Const SW_MINIMIZE As Integer = 7

        ' Any exception is ignored, so failing to minimize never changes the result of
        ' DetectsSheetPosition.
        Try
            For Each processo As System.Diagnostics.Process In System.Diagnostics.Process.GetProcessesByName(NOME_PROCESSO_WEBCAM)
                ' Processes without a main window report a zero handle and are skipped.
                If processo.MainWindowHandle <> IntPtr.Zero Then
                    ShowWindow(processo.MainWindowHandle, SW_MINIMIZE)
                End If
            Next
        Catch ex As Exception
        End Try

    End Sub
End Class
