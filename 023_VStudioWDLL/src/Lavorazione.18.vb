' Computes the output positions of two knob adjusters for a tool and cut type, and drives the
' operator messages and station handling when a job starts and when each layer starts.
' CalcolaPosizionePomello and CalcolaPosizionePOMELLONE both separate the accessory code from the
' tool code and fetch a record through MDBCFinder. Each derives a step descent from StepToCut,
' applies a formula chosen by cut type, and returns -100 when the machine lacks the matching knob
' type. The message routines either queue a MessaggioLavorazione and emit an MSP command when
' WriteFileIso is set, or raise GUI events and block on AttendiPressioneStart and VacuumOK. They
' share class state such as StepToCut, LayerToCut, StazioneAttiva, _Clamped, _BottomUp and
' GiaTastato.
Imports System.Windows
Imports VStudioClass
Imports VStudioClass.Utility
Imports VStudioClass.SharedLingua
Imports VStudioWDLL.LavorazioneShared
Partial Public Class Lavorazione

    ''' <summary>
    ''' Returns a whole-number output for the motorized knob, or -100 when
    ''' Machine.PomelloRegolazione is neither motorizzato nor entrambi. A nonzero KnobDepth wins
    ''' outright. Otherwise the value combines the board thickness less HFirstCut and BottomOffset
    ''' scaled by 10, the tool's ZeroBlade and BladeOffset, minus the accessory Lenght and the step
    ''' descent hStep. Cut types without a case below, such as None, return 0.
    ''' </summary>
    Public Function CalcolaPosizionePomello(Ucode As String, Mc As String, Facedown As Boolean, ct As EnumClass.TypeOfCut, Optional IgnoraStep As Boolean = False) As Double
        Dim vOutCmd As Double
        Dim sLenght As Double
        Dim hStep As Double
        Dim hLenght As Double
        Dim iOut As Integer
        'QUESTO METODO MI DEVE DARE IL VALORE DI USCITA DELL'ACCESSORIO COMPLETO DETTO NEI PARAMETRI

        Dim ToolAccCode As String
        ' The accessory code must be read from the full code before the next line reduces Ucode to
        ' its base, since every later lookup uses the base code.
        ToolAccCode = GetAccessoryCodeByToolCode(Ucode)
        Ucode = ToolCodeBase(Ucode)

        If Machine.PomelloRegolazione = EnumClass.TipoPomello.motorizzato Or Machine.PomelloRegolazione = EnumClass.TipoPomello.entrambi Then
            Dim mdbc = MDBCFinder(Mc, ToolCodeBase(Ucode), ct, IIf(Facedown, "FaceDOWN", "FaceUP"), ToolAccCode)

            ' In server mode the record's BottomOffset is overwritten with AperturaToCut's, so
            ' every formula below uses that value.
            If ServerMode Then mdbc.BottomOffset = AperturaToCut.BottomOffset

            ' Descent applies only with more than one step, IgnoraStep off and PercPrimoTaglio at
            ' 100; otherwise hStep stays 0 and the full depth is used.
            If mdbc.Steps > 1 And Not IgnoraStep And PercPrimoTaglio(Mc) = 100 Then
                'Se gestisco gradini, allora devo scendere
                Select Case ct
                    Case EnumClass.TypeOfCut.PartialCut, EnumClass.TypeOfCut.VerticalCut, EnumClass.TypeOfCut.PattingGroove, EnumClass.TypeOfCut.PattingGrooveFD, EnumClass.TypeOfCut.Nesting, EnumClass.TypeOfCut.InternalCorner
                        If mdbc.LastStepThickness > 0 Then
                            If StepToCut = mdbc.Steps Then
                                hStep = 0
                            Else
                                ' LastStepThickness is held back until the final step, and the
                                ' rest is split over the other steps. Example: thickness 2.0,
                                ' BottomOffset 0.2, LastStepThickness 0.4, Steps 3 gives 4 +
                                ' 10*1.4*1/2 = 11 at StepToCut 1, 4 at StepToCut 2 and 0 at
                                ' StepToCut 3. Steps is above 1 here, so Steps - 1 is never zero.
                                hStep = ((10 * mdbc.LastStepThickness) + (10 * ((SpessoreCartone(Mc) - mdbc.BottomOffset - mdbc.LastStepThickness) * (mdbc.Steps - 1 - StepToCut) / (mdbc.Steps - 1))))
                            End If
                        Else
                            ' Even split of thickness minus BottomOffset: thickness 2.0,
                            ' BottomOffset 0.2, Steps 3, StepToCut 1 gives 10*1.8*2/3 = 12,
                            ' falling to 0 on the last step.
                            hStep = 10 * ((SpessoreCartone(Mc) - mdbc.BottomOffset) * (mdbc.Steps - StepToCut) / mdbc.Steps)
                        End If
                    Case EnumClass.TypeOfCut.Tracciatura
                        If mdbc.BottomOffset <> 0 Then
                            hStep = 10 * ((SpessoreCartone(Mc) - mdbc.BottomOffset) * (mdbc.Steps - StepToCut) / mdbc.Steps)
                        Else
                            ' With no BottomOffset the scoring steps split half the board
                            ' thickness; thickness 2.0, Steps 2, StepToCut 1 gives 10*1.0*1/2 = 5.
                            hStep = 10 * ((SpessoreCartone(Mc) - (SpessoreCartone(Mc) / 2)) * (mdbc.Steps - StepToCut) / mdbc.Steps)
                        End If
                End Select
            End If

            ' When no accessory matches, hLenght stays 0 and nothing is subtracted for it.
            Dim ta = ListaToolAccessories.Find(Function(x) (x.Code = ToolAccCode))
            If Not ta Is Nothing Then
                hLenght = ta.Lenght
            End If


            If mdbc.KnobDepth <> 0 Then
                ' A configured KnobDepth bypasses thickness, steps and blade offsets and is only
                ' rounded by CInt.
                vOutCmd = CInt(mdbc.KnobDepth)
                Return vOutCmd
            Else
                Select Case ct
                    Case EnumClass.TypeOfCut.KissCut
                        ' KissCut ignores the board thickness and starts from a fixed 8 plus the
                        ' blade zero and offset.
                        vOutCmd = CInt(8 + GetToolByCode(Ucode).ZeroBlade - hLenght + BladeOffset(Mc, Ucode))
                    Case EnumClass.TypeOfCut.PartialCut, EnumClass.TypeOfCut.VerticalCut, EnumClass.TypeOfCut.PattingGroove, EnumClass.TypeOfCut.PattingGrooveFD, EnumClass.TypeOfCut.DrillingTool, EnumClass.TypeOfCut.Nesting
                        ' The added 0.99 shifts the CInt rounding upward: a raw 12.3 becomes 13.29
                        ' and returns 13, and a raw 12.6 becomes 13.59 and returns 14.
                        vOutCmd = CInt((SpessoreCartone(Mc) - HFirstCut - mdbc.BottomOffset) * 10 - hStep + GetToolByCode(Ucode).ZeroBlade - hLenght + BladeOffset(Mc, Ucode) + 0.99)
                    Case EnumClass.TypeOfCut.TopGroove
                        vOutCmd = CInt((SpessoreCartone(Mc) - HFirstCut - mdbc.BottomOffset) * 10 + GetToolByCode(Ucode).ZeroBlade - hLenght + BladeOffset(Mc, Ucode) + 0.99)
                    Case EnumClass.TypeOfCut.HorizontalCut
                        vOutCmd = CInt(GetToolByCode(Ucode).ZeroBlade - hLenght + BladeOffset(Mc, Ucode))
                    Case EnumClass.TypeOfCut.BorderKissCut
                        ' A border kiss cut takes the partial-cut formula when the tool can do
                        ' partial cuts, otherwise the horizontal-cut one.
                        If CanCut(GetToolByCode(Ucode), EnumClass.TypeOfCut.PartialCut) Then
                            vOutCmd = CInt((SpessoreCartone(Mc) - HFirstCut - mdbc.BottomOffset) * 10 - hStep + GetToolByCode(Ucode).ZeroBlade - hLenght + BladeOffset(Mc, Ucode) + 0.99)
                        Else
                            vOutCmd = CInt(GetToolByCode(Ucode).ZeroBlade - hLenght + BladeOffset(Mc, Ucode))
                        End If
                    Case EnumClass.TypeOfCut.SideJoin, EnumClass.TypeOfCut.ImmediateJoin
                        vOutCmd = CInt(GetToolByCode(Ucode).ZeroBlade - hLenght + BladeOffset(Mc, Ucode))
                    Case EnumClass.TypeOfCut.Tracciatura
                        'correzione se profondità di passata maggiore dello spessore cartone
                        Dim BottomOffSetTtortuosa As Double
                        ' Without a configured offset the scoring line keeps the smaller of 0.7
                        ' and half the thickness: 0.7 for a 2.0 board, 0.5 for a 1.0 board.
                        BottomOffSetTtortuosa = If(Not mdbc.BottomOffset = 0, mdbc.BottomOffset, Math.Min(0.7, SpessoreCartone(Mc) / 2))
                        vOutCmd = CInt((SpessoreCartone(Mc) - BottomOffSetTtortuosa) * 10 - hStep + GetToolByCode(Ucode).ZeroBlade - hLenght + BladeOffset(Mc, Ucode) + 0.99)
                    Case EnumClass.TypeOfCut.InternalCorner
                        'correzione se profondità di passata maggiore dello spessore cartone
                        Dim BottomOffset As Double
                        ' The fallback is capped at 0.5 and otherwise scales with thickness
                        ' through TRATTO_MINIMO_CORREZIONE_PARTENZA_ARRIVO; this case subtracts
                        ' neither HFirstCut nor hStep.
                        BottomOffset = If(Not mdbc.BottomOffset = 0, mdbc.BottomOffset, Math.Min(0.5, SpessoreCartone(Mc) * TRATTO_MINIMO_CORREZIONE_PARTENZA_ARRIVO))

                        vOutCmd = CInt((SpessoreCartone(Mc) - BottomOffset) * 10 + GetToolByCode(Ucode).ZeroBlade - hLenght + BladeOffset(Mc, Ucode) + 0.99)
                End Select
            End If

        Else
            ' -100 is returned as a marker when the machine has no motorized knob.
            vOutCmd = -100
        End If
        Return vOutCmd


    End Function

    ''' <summary>
    ''' Returns the head knob output, or -100 when PomelloRegolazione is neither pneumatico nor
    ''' entrambi. Each cut type adds ProtectionThickness, accessory length minus ZeroHeadDepth,
    ''' OffsetPOMELLONE and HeadDepthCorrection to its own mix of BottomOffset, HFirstCut, thickness
    ''' and step terms, scaled by 10. The result is then rounded and divided according to
    ''' PomelloneMotorizzato.
    ''' </summary>
    Public Function CalcolaPosizionePOMELLONE(Ucode As String, Mc As String, Facedown As Boolean, ct As EnumClass.TypeOfCut, Optional IgnoraStep As Boolean = False) As Double
        'qui dovrebbe calcolare *10
        Dim vOutCmd As Double
        Dim StepOfLayer As Double
        Dim sLenght As Double
        Dim hLenght As Double
        Dim iOut As Integer


        Dim hSpHMotorizzato As String
        Dim hSpHPneumatico As Integer


        ' hSpHMotorizzato is the Format pattern and hSpHPneumatico the final divisor. Format
        ' returns text that is converted back to Double on assignment, so the pattern decides the
        ' rounding: two decimals when motorized, whole numbers otherwise.
        If Machine.PomelloneMotorizzato = True Then hSpHMotorizzato = "0.00" : hSpHPneumatico = 10 Else hSpHMotorizzato = "0" : hSpHPneumatico = 1




        'GIA DIVISO 10

        'QUESTO METODO MI DEVE DARE IL VALORE DI USCITA DELL'ACCESSORIO COMPLETO DETTO NEI PARAMETRI
        Dim ToolAccCode As String
        ToolAccCode = GetAccessoryCodeByToolCode(Ucode)
        Ucode = ToolCodeBase(Ucode)
        '*************************PRIMA TESTA (Head1=OFF - CON POMELLO PNEUMATICO)******************************

        'NUOVA GESTIONE CON PROF TESTA MINIMA
        'Trovo l'accessorio che mi serve
        Dim mdbc = MDBCFinder(Mc, ToolCodeBase(Ucode), ct, IIf(Facedown, "FaceDOWN", "FaceUP"), ToolAccCode)

        If ServerMode Then mdbc.BottomOffset = AperturaToCut.BottomOffset

        ' HFirstCut enters only the partial-cut family of formulas, scaled by 10.
        Dim LaminaTastatore As Double = HFirstCut

        Dim UtEntrambe As Boolean
        UtEntrambe = (GetToolByCode(Ucode).BladeAdjustMessage)

        ' When the tool's BladeAdjustMessage is set, BottomOffset, step descent and accessory
        ' length all stay 0 and LaminaTastatore is cleared, so only the fixed and thickness-based
        ' terms remain.
        If UtEntrambe = False Then

            'Sottraggo BottomOffset
            sLenght = mdbc.BottomOffset
            'Devo tener conto anche della lunghezza della punta perchè la lunghezza del tastatore viene calcolata alla massima lunghezza

            If mdbc.Steps > 1 And Not IgnoraStep And PercPrimoTaglio(Mc) = 100 Then
                'Se gestisco gradini, allora devo scendere
                Select Case ct
                    Case EnumClass.TypeOfCut.PartialCut, EnumClass.TypeOfCut.VerticalCut, EnumClass.TypeOfCut.PattingGroove, EnumClass.TypeOfCut.PattingGrooveFD, EnumClass.TypeOfCut.Nesting, EnumClass.TypeOfCut.InternalCorner
                        If mdbc.LastStepThickness > 0 Then
                            If StepToCut = mdbc.Steps Then
                                StepOfLayer = 0
                            Else
                                ' Same split as in CalcolaPosizionePomello: LastStepThickness is
                                ' kept in reserve until StepToCut equals Steps, where the descent
                                ' is 0.
                                StepOfLayer = ((10 * mdbc.LastStepThickness) + (10 * ((SpessoreCartone(Mc) - mdbc.BottomOffset - mdbc.LastStepThickness) * (mdbc.Steps - 1 - StepToCut) / (mdbc.Steps - 1))))
                            End If
                        Else
                            StepOfLayer = 10 * ((SpessoreCartone(Mc) - mdbc.BottomOffset) * (mdbc.Steps - StepToCut) / mdbc.Steps)
                        End If
                    Case EnumClass.TypeOfCut.Tracciatura
                        'qui dovrei solo scendere del'equivalente di una metà foglio, ma essendo così poco interessante lo faccio in modalità più semplice'
                        If mdbc.BottomOffset <> 0 Then
                            StepOfLayer = 10 * ((SpessoreCartone(Mc) - mdbc.BottomOffset) * (mdbc.Steps - StepToCut) / mdbc.Steps)
                        Else
                            ' With no BottomOffset the descent splits half the thickness;
                            ' thickness 3.0, Steps 3, StepToCut 2 gives 10*1.5*1/3 = 5.
                            StepOfLayer = 10 * ((SpessoreCartone(Mc) - (SpessoreCartone(Mc) / 2)) * (mdbc.Steps - StepToCut) / mdbc.Steps)
                        End If
                End Select
            End If

            ' The accessory is looked up only in this branch, so its length never counts for a
            ' BladeAdjustMessage tool.
            Dim ta = ListaToolAccessories.Find(Function(x) (x.Code = ToolAccCode))
            If Not ta Is Nothing Then
                'SOLO UNO O L'ALTRO PERCHè L'ACCESSORIO SONO SEMPRE LO STESSO
                hLenght = ta.Lenght
            End If
        Else
            LaminaTastatore = 0

        End If
        If Machine.PomelloRegolazione = EnumClass.TipoPomello.pneumatico Or Machine.PomelloRegolazione = EnumClass.TipoPomello.entrambi Then
            'calcolo l'uscita del pomello
            If mdbc.HeadKnobDepth <> 0 Then
                ' A configured HeadKnobDepth is only formatted, not divided by hSpHPneumatico like
                ' the computed values.
                vOutCmd = Format(mdbc.HeadKnobDepth, hSpHMotorizzato)
            Else
                Dim hPartzRagg As Double
                Select Case ct
                    Case EnumClass.TypeOfCut.KissCut
                        hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection, hSpHMotorizzato)
                    Case EnumClass.TypeOfCut.PartialCut, EnumClass.TypeOfCut.VerticalCut, EnumClass.TypeOfCut.PattingGroove, EnumClass.TypeOfCut.PattingGrooveFD, EnumClass.TypeOfCut.DrillingTool, EnumClass.TypeOfCut.Nesting
                        ' StepOfLayer is added here, so a larger descent raises the output.
                        ' Example: ProtectionThickness 2, accessory 30, ZeroHeadDepth 20, sLenght
                        ' 0.2, LaminaTastatore 0.5, offsets 0, StepOfLayer 12 gives 2 + 10 + 2 + 5
                        ' + 12 = 31, later 3.1 when motorized.
                        hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + (sLenght * 10) + (LaminaTastatore * 10) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection + StepOfLayer, hSpHMotorizzato)
                    Case EnumClass.TypeOfCut.TopGroove
                        'PER ORA LA GESTISCO UGUALE SPERO CI SIANO PROBLEMI *******************(MDBC - Riq)
                        hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + (sLenght * 10) + (LaminaTastatore * 10) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection, hSpHMotorizzato)
                    Case EnumClass.TypeOfCut.HorizontalCut
                        ' Horizontal cuts use the full board thickness instead of BottomOffset and
                        ' HFirstCut.
                        hPartzRagg = Format(hLenght - GetToolByCode(Ucode).ZeroHeadDepth + VSettings.ProtectionThickness + (SpessoreCartone(Mc) * 10) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection, hSpHMotorizzato)
                    Case EnumClass.TypeOfCut.BorderKissCut
                        'stessa gestione di partial kiss su questa
                        If CanCut(GetToolByCode(Ucode), EnumClass.TypeOfCut.PartialCut) Then
                            hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + (sLenght * 10) + (LaminaTastatore * 10) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection + StepOfLayer, hSpHMotorizzato)
                        Else
                            'on più può succedere presumo
                            hPartzRagg = Format(hLenght - GetToolByCode(Ucode).ZeroHeadDepth + VSettings.ProtectionThickness + (sLenght * 10) + (SpessoreCartone(Mc) * 10) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection, hSpHMotorizzato)
                        End If
                    Case EnumClass.TypeOfCut.SideJoin, EnumClass.TypeOfCut.ImmediateJoin
                        hPartzRagg = Format(hLenght - GetToolByCode(Ucode).ZeroHeadDepth + VSettings.ProtectionThickness + (sLenght * 10) + (SpessoreCartone(Mc) * 10) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection, hSpHMotorizzato)
                    Case EnumClass.TypeOfCut.Tracciatura
                        If sLenght <> 0 Then
                            ' Scoring uses BottomOffset when set and otherwise half the thickness,
                            ' matching the step split above.
                            hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + sLenght * 10 + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection + StepOfLayer, hSpHMotorizzato)
                        Else
                            hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + (SpessoreCartone(Mc) * 10 / 2) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection + StepOfLayer, hSpHMotorizzato)
                        End If

                    Case EnumClass.TypeOfCut.InternalCorner
                        'mdbc.BottomOffset è gestito a parte (sottatto all'analogica)
                        If Machine.PomelloRegolazione = EnumClass.TipoPomello.entrambi Then
                            If GetToolByCode(Ucode).BladeAdjustMessage Then
                                ' UtEntrambe comes from this same BladeAdjustMessage flag, so
                                ' LaminaTastatore is already 0 here and that term adds nothing.
                                hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + (LaminaTastatore * 10) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection, hSpHMotorizzato)
                            Else
                                If sLenght <> 0 Then
                                    ' The BottomOffset term is added outside the Format call,
                                    ' after the rest is rounded; with no offset a fixed 5 is added
                                    ' instead.
                                    hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection, hSpHMotorizzato) + sLenght * 10
                                Else
                                    hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection, hSpHMotorizzato) + 5
                                End If
                            End If
                        Else
                            'MUTUALMENTE ESCLUSIVI IN QUELLO PNEUMATICO
                            If sLenght <> 0 Then
                                hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection, hSpHMotorizzato) + (sLenght * 10)
                            Else
                                hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + OffsetPOMELLONE(Mc, Ucode) + mdbc.HeadDepthCorrection, hSpHMotorizzato) + 5
                            End If
                        End If
                    Case EnumClass.TypeOfCut.None
                        ' None carries no depth terms; cut types without a case leave hPartzRagg
                        ' at 0.
                        hPartzRagg = Format(VSettings.ProtectionThickness + (hLenght - GetToolByCode(Ucode).ZeroHeadDepth) + OffsetPOMELLONE(Mc, Ucode), hSpHMotorizzato)
                End Select
                ' Example: a motorized hPartzRagg of 123.456 was stored as 123.46, and 12.346 then
                ' rounds to 12.35; a pneumatic 123.456 becomes 123 and stays 123.
                vOutCmd = Format(hPartzRagg / hSpHPneumatico, hSpHMotorizzato)
            End If
        Else
            vOutCmd = -100
        End If
        Return vOutCmd '(RAGGIO IN MM CHE VOGLIO QUI DEVO TORNARE /10 )
    End Function

    ''' <summary>
    ''' Runs after the first start. It updates the reverse-cut labels and pressure for the layer
    ''' being cut and shows either a tool message or the cutting state. It then probes the probe
    ''' tools in use, but only while GiaTastato is False, which it then sets.
    ''' </summary>
    Public Sub GestioneMessaggiDopoPrimoStart()
        'GESTIONE MESSAGGI ECC. DI UNA FIGURA
        Dim msgLav As MessaggioLavorazione
        Dim iOut As Integer

        ' With two heads and VirtualWAx the M38 command is sent before waiting for the queued
        ' instructions to finish.
        If Machine.HeadsNumber = 2 And Machine.VirtualWAx Then OutCommand("M38", False)

        AttendiFineIstruzioni()


        'Label da Trattini a "Lavorazione in Corso"
        If _BottomUp Then
            ' Bottom-up work looks at the lowest cutting layer, otherwise the highest; both the
            ' reverse labels and the material pressure come from that layer.
            If ReverseCut(MinCuttingLayer) Then
                RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Visible)
                RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Visible)
            Else
                RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Hidden)
                RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Hidden)
            End If
            RaiseEvent Pressione(Me, PressioneCartone(MatCode(MinCuttingLayer)) & " mPa")
        Else
            If ReverseCut(MaxCuttingLayer) Then
                RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Visible)
                RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Visible)
            Else
                RaiseEvent SetObjVisibility(Me, "lblRev1", Windows.Visibility.Hidden)
                RaiseEvent SetObjVisibility(Me, "lblRev2", Windows.Visibility.Hidden)
            End If
            RaiseEvent Pressione(Me, PressioneCartone(MatCode(MaxCuttingLayer)) & " mPa")
        End If
        'forse questo si può fare anche prima!?
        If WorkingConfigurations.Count > 0 AndAlso Not LastConfigContiene(WorkingConfigurations(0)) Then
            ShowToolMessage(WorkingConfigurations(0).clone, False)
        Else
            RaiseEvent SetObjVisibility(Me, "grdAlertProf", Windows.Visibility.Collapsed)
            RaiseEvent SetObjVisibility(Me, "lblMessVarie", Windows.Visibility.Visible)

            ' Stop buttons are made visible only without an on-board keyboard, but stop is enabled
            ' either way.
            If Not Machine.TastieraABordo Then RaiseEvent SetObjVisibility(Me, "cmdStop,cmdStopFP", Visibility.Visible)
            RaiseEvent EnableStop(Me, True)
            If Not Stopped Then RaiseEvent MessVarie(Me, MLingua(10, "Cutting..."))
        End If

        If Not GiaTastato Then
            Dim listaut As New List(Of String)
            listaut = UtensiliUsati()
            'guarda tutte le teste e vede che utensili ci sono
            For i As Integer = 0 To MachinePreset.HeadsConfiguration.Count - 1
                'SOLO SE È UN TASTATORE e se è in uso lo tasto
                If GetToolByCode(MachinePreset.HeadsConfiguration(i).ToolCode).Tastatore AndAlso listaut.Contains(MachinePreset.HeadsConfiguration(i).FullToolCode) Then
                    ' Only heads whose tool is a probe and whose full tool code appears in
                    ' UtensiliUsati are probed.
                    TastaTastatore(UsoTesta2(MachinePreset.HeadsConfiguration(i).ToolCode, MachinePreset))
                End If
            Next
            GiaTastato = True
        End If

    End Sub


    ''' <summary>
    ''' Throws CNCException -10006 when the work is not stacked, more than one layer is to be cut,
    ''' some pass is nested and some pass spans more than one layer. The two flags are gathered over
    ''' all passes, so they may come from different passes.
    ''' </summary>
    Private Sub VerificaPreliminareLavorazioneStazione()
        Dim HaNesting, iHaUnico As Boolean
        'occhio che questo controllo deve avvenire su tutto il materiale
        For Each p In ListaPassDaLavorare
            If LayerPresentiPass(p).Count > 1 Then iHaUnico = True
            If p.CodNesting <> 0 Then HaNesting = True
        Next
        If HaNesting And iHaUnico And Stacked() = False And ListaLayerDaLavorare.Count > 1 Then
            Throw New CNCException(-10006, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Has no body; calling it does nothing.
    ''' </summary>
    Private Sub GestioneMessaggiInizioFigura()

        'Con i messaggi intelligenti non ci dovrebbero essere + casi speciali


    End Sub
    ''' <summary>
    ''' Prepares each layer. It shows the layer number on the sides that have passes, then either
    ''' raises blades and heads after a stacked top-down cut or unclamps for a new mat, and parks
    ''' before asking the operator. With WriteFileIso the request is queued as a message with an MSP
    ''' command; otherwise the method blocks until Start is pressed and vacuum holds.
    ''' </summary>
    Private Sub GestioneMessaggiInizioLayer()
        Dim msgLav As New MessaggioLavorazione


        ' The layer labels are set on msgLav, the same object queued further down; when the work
        ' is stacked and bottom-up nothing is queued.
        If WriteFileIso Then
            msgLav.lblLayDx_V = Windows.Visibility.Visible
            msgLav.lblLaySx_V = Windows.Visibility.Visible
            ' A single-station machine shows the right label even with no right passes, unless
            ' VSettings.Virtual2Stations is set.
            If ListaPassRight.Count > 0 Or (Machine.Stations = 1 And Not VSettings.Virtual2Stations) Then
                msgLav.lblLayDx_C = LayerToCut
            End If
            If ListaPassLeft.Count > 0 Then
                msgLav.lblLaySx_C = LayerToCut
            End If

        Else

            AttendiFineIstruzioni()
            RaiseEvent SetLayerLableVisibility(Me, Visibility.Visible)        'Forse lo gestisce la GUI
            If ListaPassRight.Count > 0 Or (Machine.Stations = 1 And Not VSettings.Virtual2Stations) Then
                ' The right-side call passes -1 first and LayerToCut second; the left-side call
                ' below swaps them.
                RaiseEvent SetLayerLable(Me, -1, LayerToCut)
            End If
            If ListaPassLeft.Count > 0 Then
                RaiseEvent SetLayerLable(Me, LayerToCut, -1)
            End If
        End If

        ' Stacked work needs blade and head lifting only when cutting top-down; stacked bottom-up
        ' layers pass through with no message.
        If Stacked() Then
            If Not _BottomUp Then
                'Alzo nuovamente (prima aveva fatto sempre taglio ribassato - dopo cambia layer ho 2 lame (gruppi) alzati con MOV A
                'TAGLIO NORMALE PRIMA TAGLIATO RIBASSATO
                AlzaLama(Machine.Tempo_Attesa_Lama_Alta, 1)
                'Ed Alzo tutte le teste che sono Normally con MOV A
                AlzaTesta()
                ' The second blade group and head are raised only on two-head machines.
                If Machine.HeadsNumber = 2 Then
                    'Ed Alzo tutte le teste che sono Normally con MOV A
                    AlzaLama(Machine.Tempo_Attesa_Lama_Alta, 2)
                    AlzaTesta(2)

                End If
                SetVelocità(EnumClass.Velocità.Bassa, EnumClass.TipoTratto.Normale, 0)
                GoToParkPosition()
                If WriteFileIso Then
                    msgLav.Type = VStudioClass.EnumClass.TypeMsgLavorazione.NoBlockingPanel_SolaScelta
                    msgLav.SendMsgMonitor = True
                    msgLav.lblMessVarie_V = Windows.Visibility.Visible
                    msgLav.lblMessVarie_C = MLingua(11, "Remove scrap cut-outs")
                    msgLav.Pausa = True
                    'ciclo msg
                    lstMessaggi.Add(msgLav)
                    ' The MSP argument is the index of the message just added: a list of 2 grows
                    ' to 3 and sends MSP 2.
                    OutCommand("MSP " & lstMessaggi.Count - 1, False)
                Else
                    AttendiFineIstruzioni()
                    'deve scomparire dopo diversi Comandi
                    RaiseEvent SetObjVisibility(Me, "lblMessVarie", Windows.Visibility.Visible)
                    RaiseEvent MessVarie(Me, MLingua(11, "Remove scrap cut-outs"))
                    MsgMonitor(MLingua(80, "necessario intervento operatore"), False)
                    'tutti i messaggi formattihanno gli stessi effetti collaterali

                    'se non ha premuto ancora start la prima volta
                    AttendiPressioneStart(StazioneAttiva)
                    'se ha premuto start aspetto il vuoto
                    Do While Not VacuumOK()
                        ' Start is awaited again on each pass until VacuumOK reports vacuum, so
                        ' the method cannot return without it.
                        AttendiPressioneStart(StazioneAttiva)
                    Loop
                End If
            End If

        Else
            ' When _Clamped is set the clamps are left as they are. Otherwise station BTSX
            ' releases the left station's clamps and any other station the right's.
            If Not _Clamped Then
                If StazioneAttiva = EnumClass.Stazioni.BTSX Then
                    Bloccaggio(EnumClass.Bloccaggi.Scollegato, EnumClass.Stazioni.Sinistra, False)
                Else
                    Bloccaggio(EnumClass.Bloccaggi.Scollegato, EnumClass.Stazioni.Destra, False)
                End If
            End If
            ' Parking comes after the clamps are released and before the operator is asked to
            ' place the mat.
            GoToParkPosition()
            If WriteFileIso Then
                msgLav.Type = VStudioClass.EnumClass.TypeMsgLavorazione.NoBlockingPanel_UnicaScelta
                msgLav.SendMsgMonitor = True
                msgLav.lblMessVarie_V = Windows.Visibility.Visible
                msgLav.lblMessVarie_C = MLingua(12, "Place next mat")
                ' This message enables both transfer buttons, unlike the stacked one.
                msgLav.cmdToLeft_E = True
                msgLav.cmdToRight_E = True
                msgLav.Pausa = True
                'ciclo msg
                lstMessaggi.Add(msgLav)
                OutCommand("MSP " & lstMessaggi.Count - 1, False)
            Else
                AttendiFineIstruzioni()
                RaiseEvent SetObjVisibility(Me, "lblMessVarie", Windows.Visibility.Visible)
                RaiseEvent MessVarie(Me, MLingua(12, "Place next mat"))
                ' The left and right buttons stay enabled only while waiting for Start and vacuum
                ' and are disabled again before clamping.
                RaiseEvent EnableObj(Me, "cmdToLeft,cmdToRight", True)
                MsgMonitor(MLingua(80, "necessario intervento operatore"), False)

                'se non ha premuto ancora start la prima volta
                AttendiPressioneStart(StazioneAttiva)
                'se ha premuto start aspetto il vuoto
                Do While Not VacuumOK()
                    AttendiPressioneStart(StazioneAttiva)
                Loop
                'finche non c'è vuoto 
                RaiseEvent EnableObj(Me, "cmdToLeft,cmdToRight", False)

                ' The station released above is clamped again here; in ISO mode this method leaves
                ' the clamps released.
                If Not _Clamped Then
                    If StazioneAttiva = EnumClass.Stazioni.BTSX Then
                        Bloccaggio(EnumClass.Bloccaggi.Bloccata, EnumClass.Stazioni.Sinistra, False)
                    Else
                        Bloccaggio(EnumClass.Bloccaggi.Bloccata, EnumClass.Stazioni.Destra, False)
                    End If
                End If
            End If
        End If
    End Sub

    'Esterne alla lavorazione (inizializzazione e distruzione dei dati e loro passaggio dalla MacchinaDB)
    Private Sub GestioneMessaggiEsterna()

    End Sub
End Class
