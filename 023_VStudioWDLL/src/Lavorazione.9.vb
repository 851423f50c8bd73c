' Turns one figure's prepared cut path into machine motion and then closes that figure's cut.
' LavorazioneFigura picks a feed and acceleration for each segment of PathLavorazione from its
' length and angle. It then moves along it and lifts, repositions and lowers the blade or head
' wherever the next segment does not start where the current one ends. FineLavorazioneFigura runs
' the closing sequence for the aperture in AperturaToCut: it waits on the controller, resets
' tangency and acceleration, and raises tools. It also handles the end-of-piece pause, and in
' ISO-file mode it writes the closing markers. Both methods share class state such as
' AperturaToCut, FiguraToCut, PathLavorazione, PausaFinePezzo, LastPoint and DaAlzareLama, and the
' closing method reads the last segment of PathLavorazione, so that path must not be empty when it
' runs.
Option Explicit On
Option Strict On
Imports System.Windows
Imports System.Windows.Media
Imports VStudioClass

Partial Public Class Lavorazione

    Private Sub LavorazioneFigura()

        Dim AperturaCorrente As Apertura

        Dim UtensileCorrente As Tools

        AperturaCorrente = AperturaToCut
        UtensileCorrente = GetToolByCode(AperturaCorrente.UtensileCode)

        Dim PrimoAng As Long

        ' The first-angle value is kept for the slanted weld-only case below, where a result of
        ' -100 triggers the head change sequence between the outward and return passes.
        PrimoAng = PrimoAngolo(FiguraToCut)

        Dim UsoTesta2Anteprima As Boolean
        ' Decides once, for the whole figure, whether blade and head commands address head 2 or
        ' head 1.
        UsoTesta2Anteprima = UsoTesta2(UtensileCorrente.ToolCode, Nothing)

        Dim RiduzioneVelocità As Double
        ' A percentage that every fallback speed below is cut by, as value - value * reduction /
        ' 100.
        RiduzioneVelocità = Me.RiduzioneVelocità(MatCode(AperturaCorrente.Layer),
                                                 AperturaCorrente.UtensileCode,
                                                 AperturaCorrente.CutType)

        Dim VelocitàCurve As Double

        VelocitàCurve = VelocitàDaMateriale(
         MatCode(AperturaCorrente.Layer),
         AperturaCorrente.UtensileCode,
         AperturaCorrente.CutType,
         EnumClass.TipoTratto.Curva, StepToCut)

        ' Fallback chain: a zero material speed falls back to the tool's safe radial speed, and a
        ' still-zero result falls back to the global setting, both reduced by the same percentage.
        ' Example: SAFE_RadialSpeed 1000 with a 20 percent reduction gives 1000 - 200 = 800.
        If VelocitàCurve = 0 Then

            VelocitàCurve = UtensileCorrente.SAFE_RadialSpeed -
                                     ((UtensileCorrente.SAFE_RadialSpeed * RiduzioneVelocità) / 100)
        End If

        If VelocitàCurve = 0 Then

            VelocitàCurve = VSettings.CuttingSpeedRadialCuts -
                                 ((VSettings.CuttingSpeedRadialCuts * RiduzioneVelocità) / 100)

        End If

        Dim VelocitàLinee As Double

        VelocitàLinee = VelocitàDaMateriale(
         MatCode(AperturaCorrente.Layer),
         AperturaCorrente.UtensileCode,
         AperturaCorrente.CutType,
         EnumClass.TipoTratto.Linea, StepToCut)

        If VelocitàLinee = 0 Then

            VelocitàLinee = UtensileCorrente.SAFE_StraightLineSpeed -
                                     ((UtensileCorrente.SAFE_StraightLineSpeed * RiduzioneVelocità) / 100)
        End If

        If VelocitàLinee = 0 Then

            VelocitàLinee = VSettings.CuttingSpeedStraightLines -
                                     ((VSettings.CuttingSpeedStraightLines * RiduzioneVelocità) / 100)

        End If


        Dim VelocitàDiagonali As Double

        VelocitàDiagonali = VelocitàDaMateriale(
         MatCode(AperturaCorrente.Layer),
         AperturaCorrente.UtensileCode,
         AperturaCorrente.CutType, EnumClass.TipoTratto.Diagonale, StepToCut)

        If VelocitàDiagonali = 0 Then

            VelocitàDiagonali = UtensileCorrente.SAFE_DiagonalSpeed -
                                     ((UtensileCorrente.SAFE_DiagonalSpeed * RiduzioneVelocità) / 100)
        End If

        If VelocitàDiagonali = 0 Then

            VelocitàDiagonali = VSettings.CuttingSpeedDiagonalLines -
                                     ((VSettings.CuttingSpeedDiagonalLines * RiduzioneVelocità) / 100)

        End If

        ' In server mode the aperture's own speed replaces the straight-line speed, and the curve
        ' and diagonal speeds keep the global settings' ratios to it. Example: Velocità 600 with
        ' radial 400 and straight 800 gives curves 600 * 400 / 800 = 300.
        If ServerMode Then


            VelocitàLinee = AperturaToCut.Velocità
            VelocitàCurve = VelocitàLinee * VSettings.CuttingSpeedRadialCuts / VSettings.CuttingSpeedStraightLines
            VelocitàDiagonali = VelocitàLinee * VSettings.CuttingSpeedDiagonalLines / VSettings.CuttingSpeedStraightLines

        End If

        Dim Tratto As LineGeometry
        Dim NextTratto As LineGeometry
        Dim IstruzioneCambioTest As Boolean
        Dim CurrentVC As Long
        Dim A_XY_TEMP As Integer
        Dim A_Z_TEMP As Integer

        For IndexLavorazione As Integer = 0 To PathLavorazione.Count - 1
            Tratto = PathLavorazione.Item(IndexLavorazione)

            If IndexLavorazione < PathLavorazione.Count - 1 Then

                NextTratto = PathLavorazione.Item(IndexLavorazione + 1)

            Else

                NextTratto = Nothing

            End If

            ' Segments shorter than 10 use the curve speed and the mixed accelerations, unless the
            ' cut is IntagliAVento on a tool able to cut IntagliInclinatiSaldati. The operators
            ' And and Or do not short-circuit, so CanCut is evaluated for every segment.
            If VSTudioClass.Utility.Distanza(Tratto.StartPoint, Tratto.EndPoint) < 10 And
                 (AperturaCorrente.CutType <> EnumClass.TypeOfCut.IntagliAVento Or
                CanCut(UtensileCorrente, EnumClass.TypeOfCut.IntagliInclinatiSaldati) = False) Then

                CurrentVC = CLng(VelocitàCurve)
                A_XY_TEMP = CInt(Machine.AccelerazioneXY_G1_Misto)
                A_Z_TEMP = CInt(Machine.AccelerazioneZ_G1_Misto)

            Else

                Dim Deg As Double

                Deg = Direzione(Tratto.StartPoint, Tratto.EndPoint)

                ' Angles within 10 degrees of an axis count as straight. Example: 95 gives 95 Mod
                ' 90 = 5 and takes the straight speed, 352 gives 82 and is also straight, and 135
                ' gives 45 and takes the diagonal speed.
                If (Deg Mod 90) < 10 Or (Deg Mod 90) > 80 Then

                    CurrentVC = CLng(VelocitàLinee)

                    A_XY_TEMP = CInt(Machine.AccelerazioneXY_G1_Lineare)
                    A_Z_TEMP = CInt(Machine.AccelerazioneZ_G1_Lineare)

                Else

                    CurrentVC = CLng(VelocitàDiagonali)

                    A_XY_TEMP = CInt(Machine.AccelerazioneXY_G1_Obliqui)
                    A_Z_TEMP = CInt(Machine.AccelerazioneZ_G1_Obliqui)

                End If

            End If

            ' A tool's fixed speed overrides the segment-based choice but still takes the
            ' percentage reduction, and a fixed acceleration replaces both XY and Z values.
            If UtensileCorrente.FixedSpeed > 0 Then

                CurrentVC = CLng(UtensileCorrente.FixedSpeed -
                                 ((UtensileCorrente.FixedSpeed * RiduzioneVelocità) / 100))

            End If


            If UtensileCorrente.FixedAccel > 0 Then

                A_XY_TEMP = CInt(UtensileCorrente.FixedAccel)
                A_Z_TEMP = CInt(UtensileCorrente.FixedAccel)

            End If

            Accelerazione(EnumClass.Accelerazioni.G1_Misto, EnumClass.TipoTratto.Linea,
                          "X" & A_XY_TEMP.ToString & " Y" & A_XY_TEMP.ToString & " Z" & A_Z_TEMP.ToString)

            SetVelocità(EnumClass.Velocità.G1_Misto, EnumClass.TipoTratto.Linea, CurrentVC)

            ' A two-blade tool only cuts at direction 0, which activates it with 2, or at
            ' direction 270, which activates it with 1. Any other direction aborts the whole
            ' figure with CNCException -102, before the G1 move is emitted.
            If UtensileCorrente.Bilama = True Then

                If Direzione(Tratto.StartPoint, Tratto.EndPoint) = 0 Then

                    AttivazioneBilama(UtensileCorrente, 2)

                ElseIf Direzione(Tratto.StartPoint, Tratto.EndPoint) = 270 Then

                    AttivazioneBilama(UtensileCorrente, 1)

                Else

                    Throw New CNCException(-102, "", "")

                End If

            End If

            ' Every cutting and rapid target is shifted by the second-head offset.
            G1(Tratto.EndPoint.X + Offset_Seconda_Testa.X, Tratto.EndPoint.Y + Offset_Seconda_Testa.Y)

            If UtensileCorrente.Bilama = True Then

                AttivazioneBilama(UtensileCorrente, 0)

            End If

            IstruzioneCambioTest = False

            ' In weld-only slanted cuts, the segment at index TrattiAndataIncisione - 1 ends the
            ' outward pass. The temporary Z offset is switched off and re-applied with the value
            ' computed for the return pass plus the second-head Z offset.
            If AperturaCorrente.CutType = EnumClass.TypeOfCut.IntagliInclinatiSoloSaldatura AndAlso
                IndexLavorazione = TrattiAndataIncisione - 1 Then

                DisattivaOffsetZTemp(False)

                AttivaOffsetZTemp(OffsetZ(FiguraToCut, AperturaCorrente, True) + OffsetZ_Seconda_Testa)

                If PrimoAng = -100 Then

                    IstruzioneCambioTest = True

                End If

            End If

            ' Repositioning only happens when a following segment exists and starts away from the
            ' current end point, so connected segments run as one continuous cut.
            If IsNothing(NextTratto) = False Then

                If Tratto.EndPoint <> NextTratto.StartPoint Then

                    ' Gaps longer than 15 switch speed and acceleration to the linear diagonal
                    ' settings for the travel move.
                    If VSTudioClass.Utility.Distanza(Tratto.EndPoint, NextTratto.StartPoint) > 15 Then

                        SetVelocità(EnumClass.Velocità.Lineare, EnumClass.TipoTratto.Diagonale, 0)
                        Accelerazione(EnumClass.Accelerazioni.Lineare, EnumClass.TipoTratto.Diagonale, "")

                    End If


                    ' Blades without automatic tangency must be lifted for the travel move. Tools
                    ' listed in ExtraNoTanToolcodes are addressed by their index in that list, and
                    ' the others by the head chosen earlier.
                    If UtensileCorrente.TangenzaAuto = False Then

                        If Machine.ExtraNoTanToolcodes.Contains(ToolCodeBase(UtensileCorrente.ToolCode)) Then

                            AlzaLamaExtraTool(Machine.ExtraNoTanToolcodes.IndexOf(ToolCodeBase(UtensileCorrente.ToolCode)))

                        Else

                            If UsoTesta2Anteprima Then

                                AlzaLama(UtensileCorrente.Tempo_Attesa_Lama_Alta, 2)

                            Else
                                AlzaLama(UtensileCorrente.Tempo_Attesa_Lama_Alta, 1)
                            End If

                        End If

                    End If

                    ' The head change sequence runs only at the end of the outward pass with the
                    ' -100 first angle. It turns tangency off, lifts the head, rapids to the next
                    ' segment with the angle 360 minus that segment's direction, lowers the head,
                    ' sets the Z feed, and then turns tangency back on.
                    If IstruzioneCambioTest = True Then

                        DisattivaTangenza(False)

                        If UsoTesta2Anteprima Then

                            AlzaTesta(2)

                        Else

                            AlzaTesta(1)

                        End If

                    End If

                    If IstruzioneCambioTest = True Then

                        SetVelocità(EnumClass.Velocità.GO, EnumClass.TipoTratto.Linea, 0)
                        G0(NextTratto.StartPoint.X + Offset_Seconda_Testa.X,
                           NextTratto.StartPoint.Y + Offset_Seconda_Testa.Y, 360 - Direzione(NextTratto.StartPoint, NextTratto.EndPoint), 0)

                    Else

                        G0(NextTratto.StartPoint.X + Offset_Seconda_Testa.X,
                           NextTratto.StartPoint.Y + Offset_Seconda_Testa.Y)

                    End If


                    If IstruzioneCambioTest = True Then

                        If UsoTesta2Anteprima Then

                            AbbassaTesta(2)

                        Else

                            AbbassaTesta(1)

                        End If

                        ' The Z feed goes out as "@202#" with the tool's fixed Z speed, or 0, on
                        ' FastCNC. Other controllers get an F word that uses the fixed Z speed, or
                        ' else the machine Z speed, multiplied by MoltiplicatoreVelocità.
                        If Machine.PLCBy = EnumClass.PLCBYCODE.FastCNC Then

                            If UtensileCorrente.FixedSpeedZ <> 0 Then

                                OutCommand("@202#" & UtensileCorrente.FixedSpeedZ.ToString, False)

                            Else

                                OutCommand("@202#" & "0", False)

                            End If

                        Else
                            If UtensileCorrente.FixedSpeedZ <> 0 Then

                                OutCommand("F" & (UtensileCorrente.FixedSpeedZ * MoltiplicatoreVelocità).ToString, False)

                            Else

                                OutCommand("F" & (Machine.VelocitàZ * MoltiplicatoreVelocità).ToString, False)

                            End If

                        End If

                        AttivaTangenza()

                    End If

                    ' Lowering mirrors the earlier lift, but a tool marked BladeOff never gets its
                    ' blade lowered.
                    If UtensileCorrente.TangenzaAuto = False Then

                        If Machine.ExtraNoTanToolcodes.Contains(ToolCodeBase(UtensileCorrente.ToolCode)) Then

                            AbbassaLamaExtraTool(Machine.ExtraNoTanToolcodes.IndexOf(ToolCodeBase(UtensileCorrente.ToolCode)))

                        Else

                            If UsoTesta2Anteprima Then

                                If UtensileCorrente.BladeOff = False Then
                                    AbbassaLama(Machine.Tempo_Attesa_Lama_Bassa_Impostato, 2)

                                End If

                            Else

                                If UtensileCorrente.BladeOff = False Then

                                    AbbassaLama(Machine.Tempo_Attesa_Lama_Bassa_Impostato, 1)

                                End If

                            End If

                        End If

                    End If


                End If

            End If

        Next IndexLavorazione

        ' When writing an ISO file, progress is reported once per figure, after the whole path has
        ' been emitted.
        If WriteFileIso Then RaiseEvent RefreshProgBar(Me)

        CallDoEvents()
    End Sub

    Private Sub FineLavorazioneFigura()

        Dim UtensileCorrente As Tools

        ' The two incomplete or double initial engraving states skip every closing step here,
        ' including storing PreviousTool.
        Select Case PerforatingCutState(AperturaToCut, FiguraToCut, NextAperturaToCut, PreviousAperturaToCut)

            Case EnumClass.PerforatingCutStates.IncisioneIncompleta, EnumClass.PerforatingCutStates.IncisioneInizialeDoppia

                'non effettuato fine lavorazione, gestita in lavorazioneForo

            Case Else

                UtensileCorrente = GetToolByCode(AperturaToCut.UtensileCode)

                PreviousTool = UtensileCorrente

                ' FastCNC waits until all queued instructions have run and its FIFO is empty
                ' before the closing commands. Other controllers only check for a barrier pause.
                If Machine.PLCBy = EnumClass.PLCBYCODE.FastCNC Then

                    AttendiFineIstruzioni()
                    AttendiFIFOVuota()

                Else

                    VerificaPausaDaBarriere()

                End If

                If Machine.PLCBy = EnumClass.PLCBYCODE.FastCNC Then

                    ' Resets the Z feed that the head change sequence may have set with "@202#".
                    OutCommand("@202#0", False)

                End If

                DisattivaTangenza(False)

                Accelerazione(EnumClass.Accelerazioni.Disattivato, EnumClass.TipoTratto.Linea, "")

                ' M53 is sent only for tools that use the work and air height handling.
                If UtensileCorrente.GestioneQuoteLavoroAria Then OutCommand("M53", False)

                ' Oscillating tools lift the head, dwell for the head-up wait, and send their own
                ' switch-off command when one is defined.
                If UtensileCorrente.OscillatingMode Then

                    AlzaTesta()
                    G04(Machine.Tempo_Attesa_Testa_Alta)

                    If UtensileCorrente.ComandoSpegnimento <> "" Then
                        OutCommand(UtensileCorrente.ComandoSpegnimento, False)
                    End If

                Else

                    Dim LastTango As Boolean
                    LastTango = True

                    ' Without automatic tangency the blade lift is deferred. LastPoint records the
                    ' end of the path's last segment and DaAlzareLama marks the blade as still
                    ' down. Automatic tangency sets LastPoint to a fixed point and clears the
                    ' flag. Both branches index the last path item, so an empty path throws here.
                    If UtensileCorrente.TangenzaAuto = False Then

                        LastTango = False
                        LastPoint = New Point(PathLavorazione.Item(PathLavorazione.Count - 1).EndPoint.X,
                                          PathLavorazione.Item(PathLavorazione.Count - 1).EndPoint.Y)
                        DaAlzareLama = True

                    Else

                        LastTango = True
                        LastPoint = New Point(10000, 10000)
                        DaAlzareLama = False

                    End If

                    If Machine.ExtraNoTanToolcodes.Contains(ToolCodeBase(UtensileCorrente.ToolCode)) Then

                        ' The blade is raised now if tangency is automatic or an end-of-piece
                        ' pause is pending. BladeOff tools skip the blade lift but still get the
                        ' head raised.
                        If LastTango Or PausaFinePezzo Then
                            AlzaLamaExtraTool(Machine.ExtraNoTanToolcodes.IndexOf(ToolCodeBase(UtensileCorrente.ToolCode)))
                        End If

                    Else

                        If LastTango Or PausaFinePezzo Then

                            If UtensileCorrente.BladeOff = False Then


                                If UsoTesta2(UtensileCorrente.ToolCode, Nothing) Then

                                    AlzaLama(UtensileCorrente.Tempo_Attesa_Lama_Alta, 2)

                                Else
                                    AlzaLama(UtensileCorrente.Tempo_Attesa_Lama_Alta, 1)
                                End If

                            End If

                            AlzaTesta()

                        End If

                    End If


                End If

                ' FastCNC closes with M45 and "@201#0#0", preceded by M43 when the tool has
                ' HeadOff set.
                If Machine.PLCBy = EnumClass.PLCBYCODE.FastCNC Then

                    If UtensileCorrente.HeadOff Then

                        OutCommand("M43", False)

                    End If

                    OutCommand("M45", False)
                    OutCommand("@201#0#0", False)

                End If

                ' A pending end-of-piece pause on a live machine is consumed once. The method
                ' waits for the queue to drain, raises the event, and then blocks this thread,
                ' polling every 100 ms until Machine.Pause is cleared.
                If PausaFinePezzo And WriteFileIso = False Then

                    PausaFinePezzo = False

                    AttendiFineIstruzioni()
                    AttendiFIFOVuota()

                    RaiseEvent PausaFinePezzoEvent(Me)

                    While Machine.Pause
                        System.Threading.Thread.Sleep(100)
                    End While

                End If

                ' In an ISO file the figure ends with "FP", followed by "(IP)" when the machine
                ' supports resume.
                If WriteFileIso Then

                    OutCommand("FP", False)


                    If Machine.GestioneResume Then
                        OutCommand("(IP)", False)

                    End If

                End If

        End Select


    End Sub


End Class
