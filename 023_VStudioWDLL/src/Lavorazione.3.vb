' Generates the machine commands for the outer cuts of the layer being cut. TagliaEsterni checks
' the cut kind against the active station's settings and gets its segments from
' CalcolaTagliEsterni. In preanalysis it only records a head configuration; otherwise it sets up
' messages, times, Z offsets and head position. It then cuts each segment with G1, lifting and
' lowering the tool or just rapiding between segments that do not join. Offset_Seconda_Testa and
' OffsetZ_Seconda_Testa are set here and added to every XY move, so they must be assigned before
' the first G0.
Imports VStudioClass
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.ComponentModel.ProgressChangedEventArgs
Imports System.ComponentModel.AsyncCompletedEventArgs
Imports System.ComponentModel.RunWorkerCompletedEventArgs
Imports System.Math

Imports System.Data.SqlClient
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL.FunzioniESub
Imports System.Windows.Documents
Imports System.Drawing

Imports System.Windows
Imports System.Windows.Media
Imports VStudioWDLL.myW

Partial Public Class Lavorazione
#Region "Settings"
#Region "Membri"

#End Region
#End Region

#Region "TagliaEsterni"
    ''' <summary>
    ''' Quali selects the kind of outer cut: "P" may skip the whole routine and "I" may fall back to
    ''' "T". _lastconfig is only passed to ConfigurazioneTeste in preanalysis.
    ''' </summary>
    Private Sub TagliaEsterni(ByVal Quali As String, ByVal SoloSimulazionePerPreanalisi As Boolean, Optional ByVal _lastconfig As HeadsConfig = Nothing)
        Dim Ut As Tools
        Dim Tagli As List(Of LineGeometry)
        Dim CurrentLineGeometry As LineGeometry
        Dim TipoLavoro As Integer
        Dim AltezzaZIniziale As Double
        Dim Offset As System.Windows.Point
        Dim QuotaPomellone As Double
        Dim Velocita As Long

        ' The tool is fetched first because the "P"/"I" checks below read its CuttingAngle.
        Ut = GetToolByCode(TestaPerEsterna)

        If StazioneAttiva = EnumClass.Stazioni.Sopra Then
            ' "P" cuts are produced only when all of these hold: nesting code 0, output mode 2 or
            ' 3, a 90 degree cutting angle, and PrimaProfiloLMode on. If any one fails, nothing is
            ' emitted.
            If Quali = "P" And (CodNestingToCut <> 0 Or (OutModeSelectedIndex <> 2 And OutModeSelectedIndex <> 3) Or (Not Ut.CuttingAngle = 90) Or Not VSettings.PrimaProfiloLMode) Then
                Exit Sub
            End If
            ' The same conditions turn an "I" request into "T" instead of skipping it.
            If Quali = "I" And (CodNestingToCut <> 0 Or (OutModeSelectedIndex <> 2 And OutModeSelectedIndex <> 3) Or (Not Ut.CuttingAngle = 90) Or Not VSettings.PrimaProfiloLMode) Then
                Quali = "T"
            End If

            ' The upper station uses OutModeSelectedIndex with DistX/DistY; the other branch
            ' applies identical rules with OutMode1SelectedIndex and DistX1/DistY1.
            Tagli = CalcolaTagliEsterni(CodNestingToCut, StazioneAttiva, OutModeSelectedIndex, DistX, DistY, Quali)
        Else
            If Quali = "P" And (CodNestingToCut <> 0 Or (OutMode1SelectedIndex <> 2 And OutMode1SelectedIndex <> 3) Or (Not Ut.CuttingAngle = 90) Or Not VSettings.PrimaProfiloLMode) Then
                Exit Sub
            End If
            If Quali = "I" And (CodNestingToCut <> 0 Or (OutMode1SelectedIndex <> 2 And OutMode1SelectedIndex <> 3) Or (Not Ut.CuttingAngle = 90) Or Not VSettings.PrimaProfiloLMode) Then
                Quali = "T"
            End If

            Tagli = CalcolaTagliEsterni(CodNestingToCut, StazioneAttiva, OutMode1SelectedIndex, DistX1, DistY1, Quali)
        End If

        ' With no segments the routine returns before any counter changes or any command is
        ' output.
        If Tagli.Count = 0 Then
            Exit Sub
        End If

        ' In preanalysis only the head configuration is registered, with the layer passed negated.
        ' ConfigCounter advances, and no motion is generated.
        If SoloSimulazionePerPreanalisi Then
            ConfigurazioneTeste(ConfigCounter, TestaPerEsterna, -LayerToCut, EnumClass.TypeOfCut.Normal, _lastconfig)

            ConfigCounter += 1
            Exit Sub
        End If

        GestioneMessaggiEsterna()

        ' The message uses CuttingCounter before it is incremented.
        MessaggisticaTeste(CuttingCounter)

        CuttingCounter += 1

        ImpostaTempi(LayerToCut, Nothing, TestaPerEsterna)

        ' The segments are converted in place, so every later coordinate, offset sum and the
        ' distance threshold of 8 work on converted values.
        For Each CurrentLineGeometry In Tagli
            CurrentLineGeometry.StartPoint = New System.Windows.Point(ConvertToMm(CurrentLineGeometry.StartPoint.X), ConvertToMm(CurrentLineGeometry.StartPoint.Y))
            CurrentLineGeometry.EndPoint = New System.Windows.Point(ConvertToMm(CurrentLineGeometry.EndPoint.X), ConvertToMm(CurrentLineGeometry.EndPoint.Y))
        Next

        ' A mode index of 0 requests Z offset type 0; any other index requests VARIABLE.
        TipoLavoro = IIf(StazioneAttiva = EnumClass.Stazioni.Sopra, OutModeSelectedIndex, OutMode1SelectedIndex)
        AltezzaZIniziale = OffsetZEsterna(TestaPerEsterna, IIf(TipoLavoro = 0, 0, EnumClass.TypeOfCut.VARIABLE), MatCode(LayerToCut), LayerFaceDown(LayerToCut))

        '       REM ===========================================================
        '       REM == Selezione lama per accensione lama
        '       REM ===========================================================
        If UsoTesta2(TestaPerEsterna, Nothing) Then
            'REM ===========================================================
            'REM == Momentaneamente spostiamo la testa 2 in alto (zero roxy) 
            'REM == prima di abbassare la testa
            'REM ===========================================================


            If Machine.lastRoxyZ = 0 And Not Machine.RoxyZIndipendenteTesta2 Then
                ' This is called only when the last recorded RoxyZ is 0 and head 2's Z is not
                ' independent.
                RoxyZ(0, 0, 0)
            End If

            '                REM ===========================================================
            '                REM == PLC: Abbassa lama da comando (il PLC comunque alzerà la 
            '                REM ===========================================================
            OutCommand("M39")

            If Machine.RoxyZIndipendenteTesta2 Then
                OffsetZ_Seconda_Testa = 0
            Else
                ' Example: RoxyZCorrection 5, lastRoxyZ 30 and Z_ZeroPezzo 20 give 5 - (30 - 20) =
                ' -5, which is added to AltezzaZIniziale below.
                OffsetZ_Seconda_Testa = Ut.RoxyZCorrection - (Machine.lastRoxyZ - Machine.Z_ZeroPezzo)
            End If

            Offset_Seconda_Testa = Machine.OffsetTesta2
            ' Any previous temporary Z offset is cleared before the new one is activated.
            DisattivaOffsetZTemp(False)
            If Not Machine.RoxyZIndipendenteTesta2 Then
                AttivaOffsetZTemp(AltezzaZIniziale + OffsetZ_Seconda_Testa)
            Else
                AttivaOffsetZTemp(AltezzaZIniziale)
            End If
        Else
            ' M38 is sent only on two-head machines.
            If Machine.HeadsNumber = 2 Then
                OutCommand("M38")
            End If

            DisattivaOffsetZTemp(False)
            AttivaOffsetZTemp(AltezzaZIniziale)

            ' Without head 2 both second-head corrections are zero, so the move sums below reduce
            ' to tool offsets.
            OffsetZ_Seconda_Testa = 0
            Offset_Seconda_Testa = New System.Windows.Size(0, 0)

        End If

        'REM ===========================================================
        'REM == Disattiva Tangenza
        'REM ===========================================================

        DisattivaTangenza()

        '        REM ===========================================================
        '        REM == Vado al punto di partenza del taglio. Gli eventuali offset
        '        REM == del bilama vengono gestiti nel taglio stesso (mando le
        '        REM == coordinate in G1)
        '        REM ===========================================================

        Offset = New System.Windows.Point(Ut.OffsetX, Ut.OffsetY)

        ' On a twin-blade tool, the first segment's direction picks the approach offset: 0 uses
        ' blade 2 offsets and 270 uses blade 1 offsets. Any other direction aborts with
        ' CNCException(-102).
        If Ut.Bilama Then
            If Direzione(Tagli(0).StartPoint, Tagli(0).EndPoint) = 0 Then
                Offset = New System.Windows.Point(Ut.OffsetX_Blade2, Ut.OffsetY_Blade2)
            ElseIf Direzione(Tagli(0).StartPoint, Tagli(0).EndPoint) = 270 Then
                Offset = New System.Windows.Point(Ut.OffsetX, Ut.OffsetY)
            Else
                Throw New CNCException(-102)
            End If
        End If

        'REM ===========================================================
        'REM == Setta accelerazione e velocità
        'REM ===========================================================
        Accelerazione(EnumClass.Accelerazioni.G0)

        SetVelocità(EnumClass.Velocità.G0)

        '        REM ===========================================================
        '        REM == Vado alla partenza x e y del taglio
        '        REM ===========================================================
        If Machine.PLCBy = EnumClass.PLCBYCODE.BYCN Then
            ' When the PLC is driven by the CN, a bare line feed is sent before the rapid move.
            OutCommand(vbLf)
        End If

        If Ut.TangenzaAuto Then
            ' The third value is the tangential angle, 360 minus the segment direction. For
            ' example, a direction of 270 gives 90 and a direction of 0 gives 360.
            G0(Tagli(0).StartPoint.X + Offset_Seconda_Testa.X + Offset.X, Tagli(0).StartPoint.Y + Offset_Seconda_Testa.Y + Offset.Y, 360 - Direzione(Tagli(0).StartPoint, Tagli(0).EndPoint))

        Else
            G0(Tagli(0).StartPoint.X + Offset_Seconda_Testa.X + Offset.X, Tagli(0).StartPoint.Y + Offset_Seconda_Testa.Y + Offset.Y)
        End If

        ' The motorized knob is positioned only if the tool neither manages air heights nor
        ' ignores the depth message. The stack calculation is used when stacked or when the
        ' external autocycle runs at the end.
        If Machine.PomelloneMotorizzato And Not Ut.GestioneQuoteLavoroAria And Not Ut.IgnoreHeadDepthMessage Then
            If Stacked() Or VSettings.ExternalAutocicleAtEnd Then
                QuotaPomellone = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer, TestaPerEsterna)
            Else
                QuotaPomellone = CalcolaPosizionePOMELLONE(TestaPerEsterna, MatCode(LayerToCut), LayerFaceDown(LayerToCut), EnumClass.TypeOfCut.Normal)
            End If

            G0V(QuotaPomellone)
        End If

        If Ut.TangenzaAuto Then
            ' An empty ComandoAccensione sends nothing.
            If Not Ut.ComandoAccensione = "" Then
                OutCommand(Ut.ComandoAccensione)
            End If
            'REM se Testa <> 0 dobbiamo abbassare gruppo teste
            If Machine.HeadsNumber = 2 And Not Machine.VirtualWAx Then
                ' On a two-head machine without a virtual W axis, the head group is lowered before
                ' tangency is activated.
                AbbassaGruppoTeste()
            End If

            ' Z feed: with a CN-driven PLC it is sent as "@202#" plus the tool's fixed Z speed, or
            ' 0. Otherwise it is sent as F times MoltiplicatoreVelocità, using the tool's fixed Z
            ' speed or the machine's Z speed. Example: FixedSpeedZ 50 with a multiplier of 60
            ' emits "F3000".
            If Machine.PLCBy = EnumClass.PLCBYCODE.BYCN Then
                If Not Ut.FixedSpeedZ = 0 Then
                    OutCommand("@202#" & Ut.FixedSpeedZ.ToString)
                Else
                    OutCommand("@202#0")
                End If
            Else
                If Not Ut.FixedSpeedZ = 0 Then
                    OutCommand("F" & (Ut.FixedSpeedZ * MoltiplicatoreVelocità).ToString)
                Else
                    OutCommand("F" & (Machine.VelocitàZ * MoltiplicatoreVelocità).ToString)
                End If
            End If

            ' Tangency is activated before the blade codes, and M11/M17 or M10/M18 depend only on
            ' BladeOff.
            AttivaTangenza()
            If Ut.BladeOff Then
                OutCommand("M11")
                OutCommand("M17")
            Else
                OutCommand("M10")
                OutCommand("M18")
            End If

            'REM se PLC legge M19
            If Machine.PLCBy = EnumClass.PLCBYCODE.BYCN Then
                If Ut.HeadOff Then
                    OutCommand("M42")
                Else
                    OutCommand("M43")
                End If
            End If
            '-----------------------------------------------------------------------------------
        Else
            'REM Se PLC legge M19 devo gestire le teste M42/M43 prima di abbassare il gruppo
            If Machine.PLCBy = EnumClass.PLCBYCODE.BYCN Then
                ' With a CN-driven PLC, the head and blade codes are sent before the group is
                ' lowered.
                If Ut.HeadOff Then
                    OutCommand("M42")
                Else
                    OutCommand("M43")
                End If
                If Ut.BladeOff Then
                    OutCommand("M17")
                Else
                    OutCommand("M18")
                End If

            End If

            ' With HeadsBlockUp on a two-head machine without virtual W, the group is raised and
            ' blade 1 is lowered after 0.6. AbbassaTesta is not called on this path.
            If Ut.HeadsBlockUp And Machine.HeadsNumber = 2 And Not Machine.VirtualWAx Then
                AlzaGruppoTeste()
                _Delay(0.6)
                AbbassaLama(Ut.Tempo_Attesa_Lama_Bassa_Corners, 1)
            Else
                If Machine.HeadsNumber = 2 And Not Machine.VirtualWAx Then
                    AbbassaGruppoTeste()
                End If

                ' UsoTesta2 decides whether head and blade 2 or head and blade 1 are lowered.
                ' HeadOff and BladeOff each suppress their own step.
                If UsoTesta2(Ut.ToolCode, Nothing) Then
                    If Not Ut.HeadOff Then
                        AbbassaTesta(2)
                    End If

                    If Not Ut.BladeOff Then
                        'REM ===============================================
                        'REM == Aspetta che la lama sia completamente a
                        'REM == regime prima di andare in tangenza e tagliare
                        'REM ===============================================

                        AbbassaLama(Ut.Tempo_Attesa_Lama_Bassa_Corners, 2)
                    End If
                Else
                    If Not Ut.HeadOff Then
                        AbbassaTesta(1)
                    End If

                    If Not Ut.BladeOff Then
                        'REM ===============================================
                        'REM == Aspetta che la lama sia completamente a
                        'REM == regime prima di andare in tangenza e tagliare
                        'REM ===============================================

                        AbbassaLama(Ut.Tempo_Attesa_Lama_Bassa_Corners, 1)
                    End If
                End If
            End If
            ' This dwell after lowering applies only to the non-tangential start; the tangential
            ' path has no dwell.
            G04(Ut.WaitToolDown)

        End If 'If ut.TangenzaAuto Then

        'REM ======================================================================
        'REM == Gestione parametro "Usa slow drop down"
        'REM ======================================================================
        If Machine.UseSlowDropDown Then
            ' Slow drop down is switched off once, before the cutting loop.
            DisattivaDiscesaLenta()
        End If

        Dim IndiceTaglio As Integer
        Dim CurrentLineGeo As LineGeometry
        Dim NextLineGeo As LineGeometry
        Dim RampsAccel As Integer
        Dim RampsZAccel As Integer
        Dim RampsCorrectionPerc As Double
        For IndiceTaglio = 0 To Tagli.Count - 1
            CurrentLineGeo = Tagli(IndiceTaglio)

            ' The last segment has no successor, so no repositioning follows the final cut.
            If IndiceTaglio < Tagli.Count - 1 Then
                NextLineGeo = Tagli(IndiceTaglio + 1)
            Else
                NextLineGeo = Nothing
            End If

            ' Accelerations are reloaded from the machine on every segment and then may be
            ' overridden by the tool's FixedAccel.
            RampsAccel = CInt(Machine.AccelerazioneXY_G1_Lineare)
            RampsZAccel = CInt(Machine.AccelerazioneZ_G1_Lineare)

            ' RiduzioneVelocitàEsterna returns a percentage used to reduce the fallback and fixed
            ' speeds.
            RampsCorrectionPerc = RiduzioneVelocitàEsterna()

            Velocita = VelocitàDaMateriale(MatCode(LayerToCut), TestaPerEsterna, TypeOfCut.Normal, TipoTratto.Rettilineo, StepToCut)

            ' The fallback order is material speed, then the tool's SAFE speed, then the settings'
            ' straight-line speed. The reduction applies only on fallback. Example: SAFE speed
            ' 1000 with 10% gives 1000 - 100 = 900, while a non-zero material speed is used
            ' unreduced.
            If Velocita = 0 Then
                Velocita = GetToolByCode(TestaPerEsterna).SAFE_StraightLineSpeed

                If Velocita = 0 Then
                    Velocita = VSettings.CuttingSpeedStraightLines
                End If

                Velocita -= Velocita * RampsCorrectionPerc / 100
            End If

            ' A positive FixedSpeed replaces any speed found above, also reduced. Example: 2000
            ' with 10% gives 1800.
            If Ut.FixedSpeed > 0 Then
                Velocita = Ut.FixedSpeed - (Ut.FixedSpeed * RampsCorrectionPerc / 100)


            End If
            If Ut.FixedAccel > 0 Then
                RampsAccel = Ut.FixedAccel
                RampsZAccel = Ut.FixedAccel
            End If

            ' Example: RampsAccel 500 and RampsZAccel 200 build "X500 Y500 Z200".
            Accelerazione(EnumClass.Accelerazioni.G1, , "X" & RampsAccel.ToString & " Y" & RampsAccel.ToString & " Z" & RampsZAccel.ToString)
            SetVelocità(EnumClass.Velocità.G1, , Velocita)


            ' The twin-blade tool selects its blade per segment: direction 0 activates blade 2
            ' with its offsets, 270 activates blade 1. Other directions throw CNCException(-102).
            If Ut.Bilama Then
                If Direzione(CurrentLineGeo.StartPoint, CurrentLineGeo.EndPoint) = 0 Then
                    AttivazioneBilama(Ut, 2)
                    Offset = New System.Windows.Point(Ut.OffsetX_Blade2, Ut.OffsetY_Blade2)

                ElseIf Direzione(CurrentLineGeo.StartPoint, CurrentLineGeo.EndPoint) = 270 Then
                    AttivazioneBilama(Ut, 1)
                    Offset = New System.Windows.Point(Ut.OffsetX, Ut.OffsetY)
                Else
                    Throw New CNCException(-102)
                End If
            Else
                Offset = New System.Windows.Point(Ut.OffsetX, Ut.OffsetY)
            End If
            ' Only the end point is sent; the start is assumed to be where the previous move left
            ' the tool.
            G1(CurrentLineGeo.EndPoint.X + Offset_Seconda_Testa.X + Offset.X, CurrentLineGeo.EndPoint.Y + Offset_Seconda_Testa.Y + Offset.Y)

            If Ut.Bilama Then
                ' The twin-blade selection is reset to 0 after each segment and chosen again on
                ' the next pass.
                AttivazioneBilama(Ut, 0)
            End If

            ' Repositioning happens when the next segment does not start where this one ended. On
            ' a twin-blade tool it also happens when the direction changes, even at the same
            ' point; that gives a distance of 0 and only the short G0 at the end.
            If (Not NextLineGeo Is Nothing AndAlso ((CurrentLineGeo.EndPoint <> NextLineGeo.StartPoint) Or (Ut.Bilama And Not Direzione(CurrentLineGeo.StartPoint, CurrentLineGeo.EndPoint) = Direzione(NextLineGeo.StartPoint, NextLineGeo.EndPoint)))) Then

                ' The offset is chosen for the next segment's blade, so the approach lands where
                ' that blade will cut.
                If Ut.Bilama Then
                    If Direzione(NextLineGeo.StartPoint, NextLineGeo.EndPoint) = 0 Then
                        Offset = New System.Windows.Point(Ut.OffsetX_Blade2, Ut.OffsetY_Blade2)

                    ElseIf Direzione(NextLineGeo.StartPoint, NextLineGeo.EndPoint) = 270 Then
                        Offset = New System.Windows.Point(Ut.OffsetX, Ut.OffsetY)

                    Else
                        Throw New CNCException(-102)
                    End If

                Else
                    Offset = New System.Windows.Point(Ut.OffsetX, Ut.OffsetY)

                End If


                ' Gaps over 8 units after conversion get a full lift, rapid and re-lower sequence.
                ' Shorter gaps are bridged by a plain G0 with no lift, leaving the tool in its
                ' current state.
                If Utility.Distanza(CurrentLineGeo.EndPoint, NextLineGeo.StartPoint) > 8 Then

                    If Not Ut.HeadOff Then
                        AlzaTesta()
                    End If

                    ' Tangency is off during the rapid move and is reactivated only on the
                    ' tangential path.
                    DisattivaTangenza()
                    SetVelocità(EnumClass.Velocità.G0)
                    ' This replays the initial lowering sequence for the next segment, including
                    ' the Z feed, tangency and M codes, or the group/head/blade lowering followed
                    ' by the WaitToolDown dwell.
                    If Ut.TangenzaAuto Then
                        G0(NextLineGeo.StartPoint.X + Offset_Seconda_Testa.X + Offset.X, NextLineGeo.StartPoint.Y + Offset_Seconda_Testa.Y + Offset.Y, 360 - Direzione(NextLineGeo.StartPoint, NextLineGeo.EndPoint))
                        If Machine.PLCBy = EnumClass.PLCBYCODE.BYCN Then
                            If Not Ut.FixedSpeedZ = 0 Then
                                OutCommand("@202#" & Ut.FixedSpeedZ.ToString)
                            Else
                                OutCommand("@202#0")
                            End If
                        Else
                            If Not Ut.FixedSpeedZ = 0 Then
                                OutCommand("F" & (Ut.FixedSpeedZ * MoltiplicatoreVelocità).ToString)
                            Else
                                OutCommand("F" & (Machine.VelocitàZ * MoltiplicatoreVelocità).ToString)
                            End If
                        End If
                        AttivaTangenza()
                        If Ut.BladeOff Then
                            OutCommand("M11")
                            OutCommand("M17")
                        Else
                            OutCommand("M10")
                            OutCommand("M18")
                        End If
                        If Machine.PLCBy = EnumClass.PLCBYCODE.BYCN Then
                            If Ut.HeadOff Then
                                OutCommand("M42")
                            Else
                                OutCommand("M43")
                            End If
                        End If
                    Else
                        G0(NextLineGeo.StartPoint.X + Offset_Seconda_Testa.X + Offset.X, NextLineGeo.StartPoint.Y + Offset_Seconda_Testa.Y + Offset.Y)
                        If Ut.HeadsBlockUp And Machine.HeadsNumber = 2 And Not Machine.VirtualWAx Then
                            AlzaGruppoTeste()
                            Delay(0.6)
                            AbbassaLama(Ut.Tempo_Attesa_Lama_Bassa_Corners, 1)
                        Else
                            If Machine.HeadsNumber = 2 And Not Machine.VirtualWAx Then
                                AbbassaGruppoTeste()
                            End If

                            If UsoTesta2(Ut.ToolCode, Nothing) Then
                                If Not Ut.HeadOff Then
                                    AbbassaTesta(2)
                                End If

                                If Not Ut.BladeOff Then
                                    'REM ===============================================
                                    'REM == Aspetta che la lama sia completamente a
                                    'REM == regime prima di andare in tangenza e tagliare
                                    'REM ===============================================

                                    AbbassaLama(Ut.Tempo_Attesa_Lama_Bassa_Corners, 2)
                                End If
                            Else
                                If Not Ut.HeadOff Then
                                    AbbassaTesta(1)
                                End If

                                If Not Ut.BladeOff Then
                                    'REM ===============================================
                                    'REM == Aspetta che la lama sia completamente a
                                    'REM == regime prima di andare in tangenza e tagliare
                                    'REM ===============================================

                                    AbbassaLama(Ut.Tempo_Attesa_Lama_Bassa_Corners, 1)
                                End If
                            End If
                        End If
                        G04(Ut.WaitToolDown)

                    End If
                Else
                    ' A short gap is crossed at G0 speed, and the next pass resets the G1
                    ' acceleration and speed.
                    G0(NextLineGeo.StartPoint.X + Offset_Seconda_Testa.X + Offset.X, NextLineGeo.StartPoint.Y + Offset_Seconda_Testa.Y + Offset.Y)
                End If
            End If

        Next

        ' After the last segment, the temporary Z offset is cleared before tangency is disabled
        ' and the tool is raised.
        DisattivaOffsetZTemp(False)

        DisattivaTangenza()

        ' Oscillating mode only raises the head and waits the machine's raised-head time.
        ' Otherwise blade 1 and the head are raised unless BladeOff or HeadOff suppress them.
        If Ut.OscillatingMode Then
            AlzaTesta()

            G04(Machine.Tempo_Attesa_Testa_Alta)
        Else
            If Not Ut.BladeOff Then
                AlzaLama(Ut.Tempo_Attesa_Lama_Alta, 1)
            End If

            If Not Ut.HeadOff Then
                AlzaTesta()
            End If
        End If

        ' An empty ComandoSpegnimento sends nothing.
        If Not Ut.ComandoSpegnimento = "" Then
            OutCommand(Ut.ComandoSpegnimento)
        End If
    End Sub

#End Region
End Class
