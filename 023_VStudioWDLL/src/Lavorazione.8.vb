' Emits the command sequence that prepares the machine before one opening of a figure is cut,
' written through OutCommand, G0 and the other motion helpers of Lavorazione. It reads the shared
' cutting state (AperturaToCut, FiguraToCut, LayerToCut, PathLavorazione, PreviousTool, LastPoint)
' and in turn stores the head offsets and DaAlzareLama. The order of steps is fixed: switch off
' the old tool, pick the head, set the @94 angle and the temporary Z offset, lift if needed, send
' probe or coil parameters, then do the rapid move, spindle start and lowering. It ends with the
' slow-descent choice and the tolerance and radius settings. Offset_Seconda_Testa must be set here
' before any G0 to the path start, because each later move adds it to the coordinates.
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioWDLL.LavorazioneShared
Imports System.Windows.Media
Imports System.Math
Imports System.Windows
Imports m = VStudioClass.MathModule
Imports System.IO

Partial Public Class Lavorazione


#Region "Variables"

#End Region

#Region "Variables Declaration"

    'se = 1    allora sto lavorando con la prima macro per il layer altrimenti c'è una seconda macro

    'apertura che andrò a lavorare

    'che quest'ultima sia effettivamente lavorata subito dopo la corrente
    '            che quest'ultima sia effettivamente lavorata subito prima della corrente

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Called once per opening before its path is cut; PathLavorazione(0) must exist, since its
    ''' start point is the target of every approach move.
    ''' </summary>
    Private Sub InizioLavorazioneFigura()

        Dim offsetz As Double
        ' The perforating state depends on the current, next and previous openings. In the two
        ' paste states the method only moves rapidly to the path start and skips all tool setup,
        ' using whatever head offset an earlier call left in Offset_Seconda_Testa.
        Dim PerfCutState = PerforatingCutState(AperturaToCut, FiguraToCut, NextAperturaToCut, PreviousAperturaToCut)

        If PerfCutState = PerforatingCutStates.PastePerforation2Head Or PerfCutState = PerforatingCutStates.PastePerforation3Head Then
            G0(PathLavorazione(0).StartPoint.X + Offset_Seconda_Testa.X, PathLavorazione(0).StartPoint.Y + Offset_Seconda_Testa.Y)
            Exit Sub
        End If


        ' T is the tool of the current opening; every on/off, lift, lower and speed decision below
        ' reads its flags.
        Dim T As Tools = GetToolByCode(AperturaToCut.UtensileCode)

        'spegne l'utensile eventualmente precedente
        If IsNothing(PreviousTool) = False Then
            ' The old tool's off command is sent only when the tool code changes and the command
            ' is not empty; with no previous tool nothing is sent.
            If T.ToolCode <> PreviousTool.ToolCode Then
                If PreviousTool.ComandoSpegnimento <> "" Then
                    OutCommand(PreviousTool.ComandoSpegnimento)
                End If
            End If
        End If

        'invia a0 eventuali messaggi 
        GestioneMessaggiInizioFigura()


        ' Times are tracked per layer, figure and tool code of this opening.
        ImpostaTempi(LayerToCut, FiguraToCut, AperturaToCut.UtensileCode)


        'gestione correttori
        Dim offSetUtensileX As Double
        Dim OffsetLaterale As Double
        ' On Pilz controllers the tool corrections come from the accessory whose Code matches the
        ' tool's accessory code. If none matches, both values stay 0 and "@201#0#0" is sent. With
        ' Offset 1.5 and OffsetL 0.2 it sends "@201#1.5#0.2".
        If Machine.PLCBy = PLCBYCODE.Pilz Then
            Dim unTA As ToolAccessories = ListaToolAccessories.Find(Function(item) item.Code = GetAccessoryCodeByToolCode(AperturaToCut.UtensileCode))
            If unTA IsNot Nothing Then
                offSetUtensileX = unTA.Offset
                OffsetLaterale = unTA.OffsetL

            End If

            OutCommand("@201#" & offSetUtensileX.ToString() & "#" & OffsetLaterale.ToString())

        End If

        'correttori in questa apertura
        Dim unaMatDBC As MatDBCorrections = MDBCFinder(MatCode(AperturaToCut.Layer), ToolCodeBase(AperturaToCut.UtensileCode), AperturaToCut.CutType, IIf(LayerFaceDown(AperturaToCut.Layer, Stazioni.nessuno), "FaceDOWN", "FaceUP"), GetAccessoryCodeByToolCode(AperturaToCut.UtensileCode))


        'gestione seconda testa
        If UsoTesta2(AperturaToCut.UtensileCode) Then

            ' With the second head and a Z that is not independent, RoxyZ is reset to 0 first when
            ' its last value is 0.
            If Machine.lastRoxyZ = 0.0 And Machine.RoxyZIndipendenteTesta2 = False Then
                RoxyZ(0.0, 0, 0)
            End If

            ' Queued instructions must finish before M39 switches to head 2, so the switch does
            ' not overlap pending moves.
            AttendiFineIstruzioni()
            OutCommand("M39")

            If (Machine.RoxyZIndipendenteTesta2 = True) Then
                OffsetZ_Seconda_Testa = 0
            Else
                ' The second head's Z offset is the tool's RoxyZCorrection minus how far the last
                ' RoxyZ sits above part zero, e.g. correction 2, lastRoxyZ 10, Z_ZeroPezzo 7 gives
                ' 2 - (10 - 7) = -1.
                OffsetZ_Seconda_Testa = T.RoxyZCorrection - (Machine.lastRoxyZ - Machine.Z_ZeroPezzo)
            End If


            Offset_Seconda_Testa = Machine.OffsetTesta2
        Else
            ' A head-1 tool on a two-head machine waits for the queue and sends M38. The offsets
            ' are zeroed, so later moves and AttivaOffsetZTemp are not shifted.
            If Machine.HeadsNumber = 2 Then
                AttendiFineIstruzioni()
                OutCommand("M38")

            End If
            OffsetZ_Seconda_Testa = 0
            Offset_Seconda_Testa = New Size(0, 0)
        End If


        ' The angles are strings with defaults 8.0 and 30.0. Each later source overrides the
        ' earlier one: database At94 when above 0, then the posted BladeUpAngle in server mode,
        ' then the @94.dat file.
        Dim angolo As String = "8.0"
        Dim angolo1 As String = "30.0"

        If unaMatDBC.At94 > 0 Then
            angolo = unaMatDBC.At94
            angolo1 = unaMatDBC.At94
        End If

        'se sono nel server devo leggere il parametro che è postato e che passo poi a tutti gli altri oggetti
        'non altero il database locale
        If ServerMode Then
            angolo = AperturaToCut.BladeUpAngle
            angolo1 = AperturaToCut.BladeUpAngle

        End If


        ' Removing the last backslash and adding "\@94.dat" points into BaseDirectory itself, e.g.
        ' "C:\App\" becomes "C:\App\@94.dat". Line one sets angolo and an optional line two sets
        ' angolo1.
        If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\@94.dat") Then
            ' The file must hold at least one line; the second line, when present, sets angolo1.
            Dim valueAngle = File.ReadAllLines(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\@94.dat")
            angolo = valueAngle(0)
            If valueAngle.Length > 1 Then angolo1 = valueAngle(1)
        End If

        ' Box passes with one of the listed cut types send angolo with a positive exit rotation.
        ' The other branches negate the rotation and send either 1 (LiftBlade) or angolo1. Pilz
        ' always follows with "@95#30".
        If ListaPassDaLavorare(0).isBox AndAlso (AperturaToCut.CutType = TypeOfCut.Taglio Or AperturaToCut.CutType = TypeOfCut.TaglioIncrocioFine Or AperturaToCut.CutType = TypeOfCut.TaglioIncrocioScarto Or AperturaToCut.CutType = TypeOfCut.ScanalaturaIncrociInterno Or AperturaToCut.CutType = TypeOfCut.TaglioCrossCutOvalBox Or AperturaToCut.CutType = TypeOfCut.TaglioCrossCutLineTransfert) Then


            InviaAt94("@94#" & angolo & "#" & RotazioneUscita(AperturaToCut.UtensileCode, MatCode(AperturaToCut.Layer), AperturaToCut.CutType).ToString())

            If Machine.PLCBy = PLCBYCODE.Pilz Then
                OutCommand("@95#30")

            End If

        Else
            If AperturaToCut.LiftBlade = True Then
                InviaAt94("@94#1#" & -RotazioneUscita(AperturaToCut.UtensileCode, MatCode(AperturaToCut.Layer), AperturaToCut.CutType).ToString())

                If Machine.PLCBy = PLCBYCODE.Pilz Then
                    OutCommand("@95#30")

                End If
            Else
                InviaAt94("@94#" & angolo1 & "#" & -RotazioneUscita(AperturaToCut.UtensileCode, MatCode(AperturaToCut.Layer), AperturaToCut.CutType).ToString())
                If Machine.PLCBy = PLCBYCODE.Pilz Then
                    OutCommand("@95#30")

                End If
            End If
        End If


        ' The temporary Z offset is cleared, then rebuilt from this opening's offset plus the
        ' second-head Z offset, so it must come after the head selection above.
        DisattivaTangenza()

        DisattivaOffsetZTemp()
        AttivaOffsetZTemp(Me.OffsetZ(FiguraToCut, AperturaToCut, False) + OffsetZ_Seconda_Testa)

        ' Tools without automatic tangency lift only when DaAlzareLama is set and the gap from
        ' LastPoint to the path start exceeds TRATTO_MINIMO_CORREZIONE_PARTENZA_ARRIVO. Extra
        ' tools lift by their index in ExtraNoTanToolcodes, and head-2 tools pass head number 2.
        If T.TangenzaAuto = False Then
            If Distanza(LastPoint, New Point(PathLavorazione(0).StartPoint.X, PathLavorazione(0).StartPoint.Y)) > TRATTO_MINIMO_CORREZIONE_PARTENZA_ARRIVO And DaAlzareLama Then
                If Machine.ExtraNoTanToolcodes.Contains(ToolCodeBase(T.ToolCode)) Then
                    AlzaLamaExtraTool(Machine.ExtraNoTanToolcodes.IndexOf(ToolCodeBase(T.ToolCode)))
                ElseIf UsoTesta2(T.ToolCode) Then
                    AlzaLama(T.Tempo_Attesa_Lama_Alta, 2)
                    If CanCut(T, TypeOfCut.Segna) = False And T.GestioneQuoteLavoroAria = False And T.CoilMode = False Then AlzaTesta(2)
                Else
                    AlzaLama(T.Tempo_Attesa_Lama_Alta)
                    If CanCut(T, TypeOfCut.Segna) = False And T.GestioneQuoteLavoroAria = False And T.CoilMode = False Then AlzaTesta()
                End If
                ' Clearing the flag lets the lowering block further down run for this opening.
                DaAlzareLama = False
            End If
        End If

        ' Rapid acceleration and speed are set before the probe and approach commands.
        Accelerazione(EnumClass.Accelerazioni.G0)
        SetVelocità(EnumClass.Velocità.G0)


        If Machine.PLCBy = PLCBYCODE.Pilz Then OutCommand(vbLf)

        ' In server mode the posted speeds and air offset overwrite the in-memory correction
        ' record, so the S and G501 commands below use them.
        If ServerMode Then
            unaMatDBC.RotationSpeed = AperturaToCut.VelocitàRotazione
            unaMatDBC.BreakthroughSpeed = AperturaToCut.VelocitàSfondamento
            unaMatDBC.OffsetQuotaAria = AperturaToCut.OffsetQuotaAria

        End If


        ' G501 gets L as the air height (probe position computed with the extra flag, plus
        ' OffsetTastatore/10, board thickness and air offset, default 3) and K without those
        ' extras. Example: position 5, OffsetTastatore 20, thickness 0.4, air 3 gives L10.4. Str
        ' writes a period decimal and a leading space for positives, which Trim removes.
        If Machine.Tastatore = True And T.Tastatore = True And T.GestioneQuoteLavoroAria = True Then
            'routine nuova del tastatore

            'carica i parametri particolari per l'utensile su db postati nel layer

            Dim OffsetQuotaAria As Double = 3
            If Not (unaMatDBC Is Nothing) AndAlso unaMatDBC.OffsetQuotaAria <> 0 Then
                OffsetQuotaAria = unaMatDBC.OffsetQuotaAria
            End If

            Dim T1010, t1011 As Double

            'velocità custom
            Dim velocitàCustom As Double = unaMatDBC.BreakthroughSpeed
            ' A breakthrough speed of 0 in the record falls back to the tool's SAFE value.
            If velocitàCustom = 0 Then
                velocitàCustom = T.SAFE_BreakthroughSpeed
            End If


            'passo g501 allineamento lavoro aria custom
            T1010 = CalcolaPosizionePOMELLONE(AperturaToCut.UtensileCode, MatCode(LayerToCut), LayerFaceDown(LayerToCut), AperturaToCut.CutType, True) + Machine.OffsetTastatore / 10 + SpessoreCartone(MatCode(AperturaToCut.Layer)) + OffsetQuotaAria
            t1011 = CalcolaPosizionePOMELLONE(AperturaToCut.UtensileCode, MatCode(LayerToCut), LayerFaceDown(LayerToCut), AperturaToCut.CutType) + Machine.OffsetTastatore / 10
            OutCommand("G501" & " " & "L" & Str(T1010).Trim & " " & "K" & Str(t1011).Trim & " " & "F" & velocitàCustom.ToString)


        ElseIf Machine.PLCBy = PLCBYCODE.Pilz Then
            ' A Pilz controller without the probe routine still gets a bare G500.
            OutCommand("G500")
        End If

        ' In coil mode the upper height is ProtectionThickness/10 plus board thickness plus air
        ' offset, and the lower one omits the air offset. Example: 5, 0.3 and 3 give L3.8 and
        ' P0.8.
        If T.CoilMode = True Then
            Dim OffsetQuotaAria As Double = 3
            If Not (unaMatDBC Is Nothing) AndAlso unaMatDBC.OffsetQuotaAria <> 0 Then
                OffsetQuotaAria = unaMatDBC.OffsetQuotaAria
            End If
            Dim quotaCoilSU = VSettings.ProtectionThickness / 10 + SpessoreCartone(MatCode(AperturaToCut.Layer)) + OffsetQuotaAria
            Dim quotaCoilGIU = VSettings.ProtectionThickness / 10 + SpessoreCartone(MatCode(AperturaToCut.Layer))
            'passo g503 
            OutCommand("G503 L" & Str(quotaCoilSU).Trim & " P" & Str(quotaCoilGIU).Trim & " F" & Str(unaMatDBC.CoilForce).Trim)

        ElseIf Machine.PLCBy = PLCBYCODE.Pilz Then
            OutCommand("G503")
        End If

        Accelerazione(EnumClass.Accelerazioni.G0)
        SetVelocità(EnumClass.Velocità.G0)


        ' With automatic tangency the rapid to the start also sets the angle to 360 minus the
        ' first segment's direction. Blade state, spindle, height and Z feed follow, and only then
        ' is tangency switched on.
        If T.TangenzaAuto Then 'se è tangenzia auto si fa prima la correzione e poi lo spegnimento
            G0(PathLavorazione(0).StartPoint.X + Offset_Seconda_Testa.X, PathLavorazione(0).StartPoint.Y + Offset_Seconda_Testa.Y, 360 - Direzione(PathLavorazione(0).StartPoint, PathLavorazione(0).EndPoint))

            If T.BladeOff Then
                OutCommand("M11")

                OutCommand("M17")
            Else
                OutCommand("M10")


                OutCommand("M18")
            End If

            'M13 serve per comandare eventuali mototlini 
            If Not T.ComandoAccensione = "" Then
                ' The spindle speed comes from the record when nonzero, otherwise from the tool's
                ' SAFE speed, and is sent before the tool's on command.
                If unaMatDBC.RotationSpeed <> 0 Then
                    OutCommand("S" & unaMatDBC.RotationSpeed.ToString.Trim)

                Else
                    OutCommand("S" & T.SAFE_RotationSpeed.ToString.Trim)
                End If
                OutCommand(T.ComandoAccensione)
            End If

            ' The motorized height move is skipped for tools that manage air heights themselves or
            ' ignore the head depth message.
            If Machine.PomelloneMotorizzato = True And Not T.GestioneQuoteLavoroAria = True And Not T.IgnoreHeadDepthMessage Then
                G0V(CalcolaPosizionePOMELLONE(AperturaToCut.UtensileCode, MatCode(LayerToCut), LayerFaceDown(LayerToCut), AperturaToCut.CutType) + offsetz)
            End If

            If Machine.PLCBy = PLCBYCODE.Pilz Then


                ' Pilz takes the Z speed as "@202#" with the tool's fixed value or 0. Other
                ' controllers get an F word from the tool's fixed speed, or the machine Z speed,
                ' times MoltiplicatoreVelocità.
                If T.FixedSpeedZ <> 0 Then
                    OutCommand("@202#" & T.FixedSpeedZ.ToString())

                Else
                    OutCommand("@202#0")

                End If

            Else
                If T.FixedSpeedZ <> 0 Then
                    OutCommand("F" & (T.FixedSpeedZ * MoltiplicatoreVelocità).ToString)

                Else
                    OutCommand("F" & (Machine.VelocitàZ * MoltiplicatoreVelocità).ToString)

                End If


            End If

            AttivaTangenza()


            ' The head group is lowered only on two-head machines without a virtual W axis.
            If Machine.HeadsNumber = 2 And Machine.VirtualWAx = False Then
                AbbassaGruppoTeste()

            End If



            If Machine.PLCBy = PLCBYCODE.Pilz Then

                ' Pilz gets M42 or M43 depending on T.HeadOff.
                If T.HeadOff Then
                    OutCommand("M42")
                Else
                    OutCommand("M43")
                End If
            End If

        Else 'altrimenti prima si spegne e poi si corregge e abbassa
            ' Without automatic tangency, Pilz receives the head and blade states before any
            ' movement.
            If Machine.PLCBy = PLCBYCODE.Pilz Then

                If T.HeadOff Then
                    OutCommand("M42")
                Else
                    OutCommand("M43")
                End If
                If T.BladeOff Then
                    OutCommand("M17")
                Else
                    OutCommand("M18")
                End If

            End If

            ' Extra tools go to the start, set height and spindle, send M40 on Pilz, then lower
            ' head and blade using their index in ExtraNoTanToolcodes.
            If Machine.ExtraNoTanToolcodes.Contains(ToolCodeBase(T.ToolCode)) Then
                G0(PathLavorazione(0).StartPoint.X + Offset_Seconda_Testa.X, PathLavorazione(0).StartPoint.Y + Offset_Seconda_Testa.Y)

                If Machine.PomelloneMotorizzato = True And Not T.GestioneQuoteLavoroAria = True And Not T.IgnoreHeadDepthMessage Then
                    G0V(CalcolaPosizionePOMELLONE(AperturaToCut.UtensileCode, MatCode(LayerToCut), LayerFaceDown(LayerToCut), AperturaToCut.CutType) + offsetz)
                End If
                'M13 serve per comandare eventuali mototlini 
                If Not T.ComandoAccensione = "" Then
                    If unaMatDBC.RotationSpeed <> 0 Then
                        OutCommand("S" & unaMatDBC.RotationSpeed.ToString.Trim)

                    Else
                        OutCommand("S" & T.SAFE_RotationSpeed.ToString.Trim)
                    End If
                    OutCommand(T.ComandoAccensione)
                End If
                If Machine.PLCBy = PLCBYCODE.Pilz Then
                    OutCommand("M40")
                End If
                AbbassaTestaExtraTool(Machine.ExtraNoTanToolcodes.IndexOf(ToolCodeBase(T.ToolCode)), T.WaitToolDown)
                AbbassaLamaExtraTool(Machine.ExtraNoTanToolcodes.IndexOf(ToolCodeBase(T.ToolCode)))

            Else


                If Machine.PLCBy = PLCBYCODE.Pilz Then
                    ' On Pilz with a motorized head, from the second step on, a path whose offset
                    ' start equals its end triggers M60 before the rapid.
                    If StepToCut > 1 And Machine.PomelloneMotorizzato = True Then
                        Dim unPUNTO As New Point(PathLavorazione(0).StartPoint.X + Offset_Seconda_Testa.X, PathLavorazione(0).StartPoint.Y + Offset_Seconda_Testa.Y)
                        Dim unPUNTO1 As New Point(PathLavorazione.Last.EndPoint.X + Offset_Seconda_Testa.X, PathLavorazione.Last.EndPoint.Y + Offset_Seconda_Testa.Y)

                        If PointsEqual(unPUNTO, unPUNTO1) Then
                            OutCommand("M60")

                        End If
                    End If
                End If
                G0(PathLavorazione(0).StartPoint.X + Offset_Seconda_Testa.X, PathLavorazione(0).StartPoint.Y + Offset_Seconda_Testa.Y)
                If Machine.PomelloneMotorizzato = True And Not T.GestioneQuoteLavoroAria = True And Not T.IgnoreHeadDepthMessage Then
                    G0V(CalcolaPosizionePOMELLONE(AperturaToCut.UtensileCode, MatCode(LayerToCut), LayerFaceDown(LayerToCut), AperturaToCut.CutType) + offsetz)
                End If
                'M13 serve per comandare eventuali mototlini 
                If Not T.ComandoAccensione = "" Then
                    If unaMatDBC.RotationSpeed <> 0 Then
                        OutCommand("S" & unaMatDBC.RotationSpeed.ToString.Trim)

                    Else
                        OutCommand("S" & T.SAFE_RotationSpeed.ToString.Trim)
                    End If
                    OutCommand(T.ComandoAccensione)
                End If
                ' If DaAlzareLama is still set (no lift was done above), nothing is lowered here.
                If DaAlzareLama = False Then

                    ' With HeadsBlockUp on two active heads, the group is raised and a 0.6 delay
                    ' follows before the blade alone is lowered, unless BladeOff is set.
                    If T.HeadsBlockUp And Machine.HeadsNumber = 2 And Machine.VirtualWAx = False Then
                        AlzaGruppoTeste()
                        _Delay(0.6)
                        If Not T.BladeOff Then
                            AbbassaLama(Machine.Tempo_Attesa_Lama_Bassa_Impostato)
                        End If
                    Else

                        If Machine.HeadsNumber = 2 And Machine.VirtualWAx = False Then AbbassaGruppoTeste()

                        ' Otherwise the head and blade are lowered on the tool's own head, each
                        ' skipped by its HeadOff or BladeOff flag.
                        If UsoTesta2(T.ToolCode) Then
                            If T.HeadOff = False Then AbbassaTesta(2)
                            If T.BladeOff = False Then AbbassaLama(Machine.Tempo_Attesa_Lama_Bassa_Impostato, 2)
                        Else
                            'qua andrebbe messo il gruppo testa...ma non serve...non rallenta mai...dal manuale

                            If T.HeadOff = False Then AbbassaTesta()
                            If T.BladeOff = False Then AbbassaLama(Machine.Tempo_Attesa_Lama_Bassa_Impostato)
                        End If
                    End If
                End If
                ' This dwell runs on every path of the non-extra branch, even when nothing was
                ' lowered.
                G04(T.WaitToolDown)

            End If
        End If

        ' Slow descent needs a closed figure, a tool that can cut and a listed cut type. The first
        ' angle must be -100 with slow descent not disabled, or any other value with corner slow
        ' descent enabled; And binds tighter than Or inside the parentheses.
        If Machine.UseSlowDropDown Then
            If Not FiguraNonChiusa(FiguraToCut) And (PrimoAngolo(FiguraToCut) = -100 And Not DisabilitaDiscesaLenta(AperturaToCut.Layer, AperturaToCut.UtensileCode) Or Not PrimoAngolo(FiguraToCut) = -100 And DiscesaLentaPerAngoli(AperturaToCut.Layer, AperturaToCut.UtensileCode)) And CanCut(T, TypeOfCut.Taglio) And (AperturaToCut.CutType = TypeOfCut.Taglio Or AperturaToCut.CutType = TypeOfCut.TaglioCrossCutLineTransfert Or AperturaToCut.CutType = TypeOfCut.TaglioIncrocioInterno Or AperturaToCut.CutType = TypeOfCut.TaglioIncrocioFine) Then
                AttivaDiscesaLenta()
            Else
                DisattivaDiscesaLenta()
            End If
        End If


        'comandi custom su apertura corrente
        If Machine.PLCBy <> PLCBYCODE.Pilz Then

            ' Non-Pilz controllers get comment lines: the tolerance for engravings or for other
            ' openings, then the minimum radius.
            If AperturaToCut.CutType = TypeOfCut.Incisione Then
                OutCommand(";TOLLERANZA=" & Str(Machine.TolleranzaIncisioni))

            Else
                OutCommand(";TOLLERANZA=" & Str(Machine.TolleranzaAperture))

            End If

            Dim RaggioVAL As Integer
            ' The machine radius wins only when it is not -100 and the tool asks for it. Example:
            ' machine 3, flag off, tool 5 gives RAGGIOMIN=5; the Integer variable rounds
            ' fractional values.
            If Machine.RaggioMinValue <> -100 Then
                If T.UsaMachineRaggioMinValue Then
                    RaggioVAL = Machine.RaggioMinValue
                Else
                    RaggioVAL = T.RaggioMINValue

                End If
            Else
                RaggioVAL = T.RaggioMINValue

            End If

            OutCommand(";RAGGIOMIN=" & RaggioVAL.ToString())


        Else
            ' Pilz instead gets M44 for a zero tool radius, otherwise M45, then M56 for marking
            ' cuts and M57 for all others.
            If T.RaggioMINValue = 0 Then
                OutCommand("M44")

            Else
                OutCommand("M45")


            End If

            If AperturaToCut.CutType = TypeOfCut.Segna Then
                OutCommand("M56")

            Else
                OutCommand("M57")

            End If
        End If


    End Sub

#End Region

End Class
