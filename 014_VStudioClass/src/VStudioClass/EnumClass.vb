Namespace VStudioClass
''' <summary>
''' The numeric values of these enums are used as stored codes, so adding members in the middle or
''' renumbering changes their meaning.
''' </summary>
Public Class EnumClass

    Public Enum MachineStatus
        NonDisponibile
        Pronta
        Spenta
        InterventoOperatoreRichiesto
        Pausa
        InLavorazione
        PausaDaBarriere
        Emergenza
        Jogging
        ' Members other parts use that have no match above (new values).
        Connected = 10
        IN_STAND_BY = 12
        MANCA_FOTOCELLULA = 14
        Reset = 15
        Roxy = 16
        SECURITY_STOP = 17
        StandBy = 18
        [Stop] = 19
        Stop_ = 20
        inAttesaStart = 22
        readyold = 23
        ' Other names the parts use for the members above (aliases).
        Cutting = InLavorazione
        Disconnected = NonDisponibile
        EMERGENCY = Emergenza
        INATTIVA = Spenta
        Idle = Pronta
        InPausa = Pausa
        Lavorazione = InLavorazione
        Libero = Pronta
        Machine_Status_Emergency = Emergenza
        NONE = NonDisponibile
        OFF = Spenta
        OPERATOR_ACTION_NEEDED = InterventoOperatoreRichiesto
        Offline = NonDisponibile
        PAUSE = Pausa
        READY = Pronta
        Running = InLavorazione
        UNKNOW = NonDisponibile
        WORKING = InLavorazione
        Waiting_for_confirm = InterventoOperatoreRichiesto
        barriere = PausaDaBarriere
        pronto = Pronta
        TaglioIntero = InLavorazione
        InAttesa = Pronta
        Fermo = Spenta
        Allarme = Emergenza
    End Enum

    Public Enum PerforatingCutStates
        NoPerforatingCut
        PerforatingFirstCut
        PerforatingMidCut
        PerforatingLastCut
        ' Members other parts use that have no match above (new values).
        IncisioneIncompleta = 4
        IncisioneInizialeDoppia = 5
        PastePerforation2Head = 6
        PastePerforation3Head = 7
        ' Other names the parts use for the members above (aliases).
        FirstFig = PerforatingFirstCut
        LastFig = PerforatingLastCut
        NoPerforating = NoPerforatingCut
        TransizionePerforazione = PerforatingMidCut
    End Enum

    Public Enum MultiPagesCutState
        None
        FirstPage
        MiddlePage
        LastPage
        ' Members other parts use that have no match above (new values).
        previewAutostart = 4
        ' Other names the parts use for the members above (aliases).
        NotDefined = None
    End Enum

    Public Enum BackupMode
        None
        USBDongle
        LAN
        FTP
        DEMO
        ' Members other parts use that have no match above (new values).
        AdminUser = 5
        AutoBkp = 6
        AzzeraImporta = 7
        ModeAdvanced = 9
        Restore = 10
        ' Other names the parts use for the members above (aliases).
        BackupFtp = FTP
        BackupLan = LAN
        BackupUSB = USBDongle
        DISABLED = None
        LOCAL_USB = USBDongle
        NON_DEFINITO = None
        Mirror = DEMO
    End Enum

    Public Enum LastMesageTypeSent
        ClearMessages
        CNCEmergency
        GenericException
        WaitingAspirator
        VacuumNeeded
        ChangeSetTool
        WaitingForVacuun
        StartNewLayer
        ' Members other parts use that have no match above (new values).
        AspiratoreOK = 8
        ChangeSources = 9
        CriticalStop = 10
        IgnoreVacuum = 11
        FPPause = 12
        ' Other names the parts use for the members above (aliases).
        NonSpecificato = ClearMessages
        None = ClearMessages
        Vacuum = VacuumNeeded
    End Enum

    ''' <summary>
    ''' Values run Rubens 0, Goya 1, Botticelli 7, then T1110 100, T1600 101, EI400 102, EI800 103.
    ''' </summary>
    Public Enum PLC
        Rubens
        Goya
        Botticelli = 7
        T1110 = 100
        T1600
        EI400
        EI800
        ' Members other parts use that have no match above (new values).
        AlphaCNC = 104
        CMX100 = 105
        CMX100DX = 106
        CMXFMD = 107
        CONDOR = 108
        CW500_D2E1 = 109
        CW500_D2E_TS = 110
        Simulated = 114
        TS09 = 119
        TS12 = 120
        TS14THIN = 121
        TSRED = 122
        VolkmannP = 123
        ' Other names the parts use for the members above (aliases).
        Beldeno1100 = T1110
        Beldeno1600 = T1600
        BeldenoEI400_86HD_C0V15 = EI400
        BeldenoEI800_Flopy_C0V15 = EI800
        Rubens3 = Rubens
        T1006 = T1600
        T1100 = T1110
        GSK = Botticelli
        StihlaNC = T1110
        StihlaCNC = T1600
        StihlaCNCX = EI400
        StihlaCNCX_A = EI800
        ROXY10 = T1110
        ROXY6 = T1600
    End Enum

    Public Enum PosizioneBottoni
        VerticaleSinistra
        Orizzontale
        VerticaleDestra
        ' Other names the parts use for the members above (aliases).
        Centrale = Orizzontale
        Destra = VerticaleDestra
        LatoDX = VerticaleDestra
        LatoSX = VerticaleSinistra
        Sinistra = VerticaleSinistra
    End Enum

    Public Enum TipoPomello
        TRADIZIONALE
        POMELLONE
        ENTRAMBI
        ' Members other parts use that have no match above (new values).
        Automatico = 3
        ConRitorno = 4
        Motore = 5
        Nessuno = 6
        UpDown = 7
        motorizzato = 8
        pneumatico = 9
        ' Other names the parts use for the members above (aliases).
        NoPot = Nessuno
        POMELLOMANUALE = TRADIZIONALE
        POMELLOMOTOCONMANUALE = ENTRAMBI
        POMELLONEMOTORIZZATO = POMELLONE
        no_pomello = Nessuno
    End Enum

    Public Enum TipoLicenza
        CUT
        SAVEONLY
        USOINTERNO
        ' Other names the parts use for the members above (aliases).
        FullSviluppo = USOINTERNO
        LicenzaIntelligente = CUT
    End Enum

    ''' <summary>
    ''' G0 0, G1 1, CALCOLATA 2, Roxy 1000.
    ''' </summary>
    Public Enum Accelerazioni
        G0
        G1
        CALCOLATA
        Roxy = 1000
        ' Members other parts use that have no match above (new values).
        AutomaticoTavola = 1001
        Disattivato = 1002
        ' Other names the parts use for the members above (aliases).
        G0Park = Roxy
        G1_Misto = G1
        Lineare = G1
        Rapida = G0
        T1 = CALCOLATA
    End Enum

    ''' <summary>
    ''' Same numbering as Accelerazioni, plus G0_Park 3.
    ''' </summary>
    Public Enum Velocità
        G0
        G1
        CALCOLATA
        G0_Park
        Roxy = 1000
        ' Members other parts use that have no match above (new values).
        Bassa = 1001
        Linerazione = 1002
        NO_Modal = 1003
        RapidoDaPennaBarriere = 1004
        ' Other names the parts use for the members above (aliases).
        Fast = G0
        G0Park = G0_Park
        G1_Misto = G1
        G2G3 = CALCOLATA
        GO = G0
        Lineare = G1
        Rapida = G0
        Trav = G0
        Veloce = G0
        Velocità_Rapido = G0
        Velocità_Roxy = Roxy
        Velocità_Taglio = G1
        None = 1005
    End Enum

    ''' <summary>
    ''' Declared order differs from numeric order: APERTO 0, CHIUSO 1, SINISTRO 10, DESTRO 20.
    ''' </summary>
    Public Enum Bloccaggi
        APERTO
        CHIUSO
        DESTRO = 20
        SINISTRO = 10
        ' Members other parts use that have no match above (new values).
        ALZA_POSIZIONE_SICUREZZA = 21
        Both = 22
        CIRCOLARI = 23
        Scollegato = 24
        T63_BloccaOnStartPezzo = 25
        T64_RitiraOnStartPezzo = 26
        Telescopiche = 27
        VISPA_POSTERIORE = 28
        ' Other names the parts use for the members above (aliases).
        Apri = APERTO
        Blocca = CHIUSO
        Bloccaggio = CHIUSO
        Bloccata = CHIUSO
        Bloccato = CHIUSO
        Off = APERTO
        [On] = CHIUSO
        Sbloccato = APERTO
    End Enum

    Public Enum ModoCicloAutomatico
        daQRCode
        daListaProgetti
        ' Members other parts use that have no match above (new values).
        Ignora = 2
        MacchinaPadPassepartout = 3
        ' Other names the parts use for the members above (aliases).
        DoYou = daQRCode
        Foglio = daQRCode
        CicloContinuo = daListaProgetti
    End Enum

    ''' <summary>
    ''' Only negative members exist, so any value of 0 or more cast to this type has no name.
    ''' </summary>
    Public Enum FirstAngle
        NoAngleFound = -100
        FirstAngleInStartPoint = -1

    End Enum

    Public Enum PLCBYCODE
        SEH
        BELDENO
        ' Members other parts use that have no match above (new values).
        Atlas = 2
        Auriga = 3
        BYCN = 4
        BYPROGRAM = 5
        BYROMACONTROLLO = 6
        CNCAPI = 7
        FAGOR = 8
        FANUCGE = 9
        FastCNC = 10
        GANTRY_PROGRESSIVO = 11
        HMACHINE = 12
        IFA = 13
        IPC = 14
        Keba = 16
        LASY = 17
        MACCHINEGENERALSTATUS = 18
        MITSUBISHI = 19
        PLCBYCODE = 21
        PLCBYMW = 22
        PLCBYVB = 23
        PPC = 24
        PentaDS = 25
        Pilz = 26
        Rear2 = 27
        S7 = 29
        SCAT = 30
        SIEX = 31
        SITMECOSPAInterBase = 32
        Serial = 33
        Siemens = 34
        Smart001 = 35
        TAB2012 = 36
        rotink = 37
        ' Other names the parts use for the members above (aliases).
        ByBELDENO = BELDENO
        CODE = SEH
        DorvoNix = BELDENO
        PC = BELDENO
        beldenoISO = BELDENO
        PLC = SEH
        NOCNCAPI = BELDENO
        ISO = BELDENO
        Rubens = SEH
    End Enum

    ''' <summary>
    ''' SINISTRA is 0, the default value, while NESSUNA is -100.
    ''' </summary>
    Public Enum Stazioni

        DESTRA = 1
        SINISTRA = 0
        ENTRAMBE = 2

        NESSUNA = -100
        ' Members other parts use that have no match above (new values).
        BiPassX = 3
        Mannerino = 7
        SmartCut = 9
        Taglio = 11
        ' Other names the parts use for the members above (aliases).
        AMBEDUE = ENTRAMBE
        BTSX = SINISTRA
        Both = ENTRAMBE
        DX = DESTRA
        DestroLivello1 = DESTRA
        L = SINISTRA
        LEFT = SINISTRA
        LeftStation = SINISTRA
        Off = NESSUNA
        R = DESTRA
        RIGHT = DESTRA
        RightStation = DESTRA
        STAZIONE_DX = DESTRA
        STAZIONE_SX = SINISTRA
        SX = SINISTRA
        Sinistro = SINISTRA
        Station_1 = SINISTRA
        Station_2 = DESTRA
        Stazione1 = SINISTRA
        Stazione2 = DESTRA
        StazioneDX = DESTRA
        StazioneSX = SINISTRA
        Stazione_Sinistra = SINISTRA
        TestaSx = SINISTRA
        Tutte = ENTRAMBE
        Undefined = NESSUNA
        nessuno = NESSUNA
        ssRight = DESTRA
        station1 = SINISTRA
        AB = SINISTRA
        CD = DESTRA
        ss2 = DESTRA
        Elite = SINISTRA
        Senza = ENTRAMBE
        SingolaStazione = SINISTRA
        Sopra = SINISTRA
        Generica = NESSUNA
    End Enum


    Public Enum ParkPos
        SINISTRA
        CENTRO
        DESTRA
        CENTROYSX
        CENTROYCENTRO
        CENTROYDX
        ALTOSX
        ALTOCENTRO
        ALTODX
        ' Other names the parts use for the members above (aliases).
        BackCenter = ALTOCENTRO
        BackLeft = ALTOSX
        BackRight = ALTODX
        Center = CENTRO
        CenterCenter = CENTROYCENTRO
        CenterLeft = CENTROYSX
        CenterRight = CENTROYDX
        FrontCenter = CENTRO
        FrontLeft = SINISTRA
        FrontRight = DESTRA
    End Enum


    ''' <summary>
    ''' This number is what FloatMat writes to and reads from its text, so changing a value makes
    ''' saved records read back as another cut.
    ''' </summary>
    Public Enum TypeOfCut
        ''' <summary>
        ''' Indefinito is -1, so a new variable defaults to normalCut, not Indefinito.
        ''' </summary>
        Indefinito = -1
        normalCut = 0 ' Corresponds to 'TA' in Python
        ReverseCut = 1 ' Corresponds to 'TI' in Python
        VGroove = 2 ' Corresponds to 'V' in Python
        Decoration = 3 ' Corresponds to 'D' in Python
        Creasing = 4 ' Corresponds to 'C' in Python
        Debossing = 5 ' Corresponds to 'DMP' in Python
        InnerCut = 6 ' Corresponds to 'TF' in Python
        HalfCut = 7 ' Corresponds to 'HC' in Python
        PerforatingCut = 8 ' Corresponds to 'TP' in Python
        VCut = 9 ' Corresponds to 'TD' in Python
        OscillatingCut = 10 ' Corresponds to 'TO' in Python
        BevelCut = 11 ' Corresponds to 'TSM' in Python
        KissCut = 12
        Drop = 13
        Virtual = 100
        Unknown1 = 1001
        Unknown2 = 1002
        Unknown3 = 1003
        Unknown4 = 1004
        Unknown5 = 1005
        Unknown6 = 1006
        Unknown7 = 1007
        Unknown8 = 1008
        Unknown9 = 1009
        Unknown10 = 1010
        Unknown11 = 1011
        Unknown12 = 1012
        Unknown13 = 1013
        Unknown14 = 1014
        Unknown15 = 1015
        Unknown16 = 1016
        Unknown17 = 1017
        Unknown18 = 1018
        Unknown19 = 1019
        Unknown20 = 1020

        ''' <summary>
        ''' Kept far above the 1001 to 1020 range.
        ''' </summary>
        CropMark = 10000
        ' Members other parts use that have no match above (new values).
        AdjustPerforating = 10002
        Angolo_Frame = 10003
        ArrayLine = 10004
        AssistedPerforating = 10005
        Balconette = 10006
        BorderKissCut = 10009
        CD = 10011
        CICLO1 = 10013
        CICLO3 = 10014
        CICLO4 = 10015
        CICLO5 = 10016
        CICLO6 = 10017
        CaveOdRing = 10019
        Circular = 10020
        ClockCut = 10021
        ColoredPen = 10022
        ContinuosCut = 10023
        Contour = 10024
        Conturo = 10025
        Convex_Slitting = 10026
        CornerCutFlap = 10027
        CornerStop = 10028
        Cuff = 10029
        CutAndCrease = 10030
        CutArancio = 10031
        CutCiano = 10032
        CutFD = 10033
        CutGiallo = 10034
        CutGrigio = 10035
        CutIndaco = 10036
        CutMagenta = 10037
        CutMarrone = 10038
        CutNero = 10039
        CutRosa = 10040
        CutRosso = 10041
        CutRosso2 = 10042
        CutTS = 10043
        CutVerde = 10044
        CutViola = 10045
        Cutblu = 10046
        CuttingExecutionAssistedPerforating = 10047
        CuttingLeft = 10048
        CuttingRight = 10049
        Cutting_Slitting = 10050
        DISCOSTORDITO = 10052
        DragKniefendControlledXY = 10053
        DrawLine = 10054
        Drilling = 10055
        E0013010 = 10056
        E0013020 = 10057
        ESTERNA = 10060
        ExtOvalCut = 10061
        ExternalContinue = 10062
        ExternalHead = 10063
        ExternalNative = 10064
        ExternalNormal = 10065
        ExternalOvercut = 10066
        FoldingCut = 10067
        Freccia = 10068
        FreeHand = 10069
        Generica = 10070
        Ghost = 10071
        Ghost_Slitting = 10072
        GravuraBorso = 10073
        Grazing = 10075
        Grooving = 10077
        HalfCut45 = 10078
        HorizontalCut = 10079
        HorizontalNoPow = 10080
        ImmediateJoin = 10084
        IncisioneConV = 10085
        IntOvalCut = 10087
        IntagliAVento = 10088
        IntagliInclinatiSaldati = 10089
        IntagliInclinatiSoloSaldatura = 10090
        InternalCorner = 10091
        InternalNative = 10092
        InternalOvercut = 10093
        Laser = 10094
        LaserMarking = 10095
        Lavorazione = 10096
        Leather_Cut = 10097
        Line = 10098
        MarkingPencil = 10101
        MicroDepth = 10102
        Mill = 10103
        MillCircleG1 = 10104
        MillCircleG2 = 10105
        MillCircleG3 = 10106
        MillHLineG41 = 10107
        MillHLineG42 = 10108
        MillRectangleG4 = 10109
        MillRectangleG42 = 10110
        MillVLineG1 = 10111
        Moving = 10112
        MySpecies = 10113
        Native = 10115
        Nesting = 10116
        NotFoundUser = 10117
        Notch = 10118
        Opening45 = 10119
        OutRing = 10121
        OutWard = 10122
        Overcut = 10123
        PDV = 10124
        PattingGroove = 10125
        PattingGrooveFD = 10126
        Pencil = 10127
        PerforantedPart = 10128
        PerforantedZipper = 10129
        PerforatedFolding = 10130
        Plotter = 10132
        Pocket = 10133
        Printing_Carving = 10134
        Punta = 10135
        ROUTER = 10136
        Raschiatura = 10137
        RefilePocket = 10140
        Rettilineo = 10141
        RevCutBrown = 10142
        ReverseBevel = 10143
        Ridge = 10144
        Rilievo = 10145
        SAS_Create = 10146
        SUCCO1NUOVO = 10147
        Scanalatura = 10148
        ScanalaturaIncrociInterno = 10149
        Scoring = 10150
        Scrap = 10151
        Scrapw = 10152
        Segna = 10153
        Selection = 10154
        SideJoin = 10155
        Siperimpose = 10156
        Slot = 10157
        SlotCut = 10158
        Straight = 10159
        StraightLf = 10160
        TEXT = 10176
        TP2PRIMO = 10177
        TagliaNotTemplated = 10178
        TaglioCrossCutLineTransfert = 10179
        TaglioCrossCutOvalBox = 10180
        TaglioIncrocioFine = 10181
        TaglioIncrocioInterno = 10182
        TaglioIncrocioScarto = 10183
        Tang = 10184
        TangentialBlade = 10185
        TgtOpen = 10186
        TipoTaglioEsterno = 10187
        Tmark = 10188
        Tondino = 10189
        TondinoConV = 10190
        TopGroove = 10191
        Tracciatura = 10192
        VARIABLE = 10194
        VLine = 10195
        VerticalCut = 10196
        VerticalNoPow = 10197
        Voolgroove = 10199
        _new = 10201
        arc = 10202
        bridging = 10203
        cappello = 10204
        carta = 10205
        cartaL = 10206
        curva = 10207
        cut_out = 10208
        degra = 10209
        grove = 10210
        inchiostro = 10211
        itemsCut1 = 10212
        itemsCut2 = 10213
        itemsCut3 = 10214
        l_Bevel = 10215
        mensola = 10216
        movePointTo = 10217
        noTaglio = 10218
        paraurti = 10219
        punto = 10220
        smallMotion = 10221
        solapp = 10222
        targa = 10223
        v_out_rd = 10224
        v_out_rs = 10225
        water = 10226
        Bordatura = 10227
        CutOut_Origine = 10228
        Dipp = 10229
        Drill_Engraving = 10230
        ExternalAunite = 10231
        ExternalAunite_Compensated = 10232
        Farfalla = 10233
        Ink = 10234
        Ink2 = 10235
        Ink3 = 10236
        Ink4 = 10237
        Ink5 = 10238
        Intagli = 10239
        Laser_Cut = 10240
        LavClienteInterno = 10241
        MicroDrill = 10242
        MoveMentroZ = 10243
        N_Tool = 10244
        NDrill = 10245
        Pause = 10246
        prg = 10247
        R_CopriMaterasso = 10248
        R_CopriSottomaterasso = 10249
        R_Lavello = 10250
        R_StessaForma = 10251
        Router_Marcatura = 10252
        SetOut = 10253
        Slope = 10254
        Smooth = 10255
        Stop_Cut = 10256
        Taglio1 = 10257
        Taglio2 = 10258
        Taglio_Source = 10259
        TaglioAuto = 10260
        TaglioSfrido = 10261
        TaglioSfridoSource = 10262
        TaglioSource = 10263
        Tangenziale = 10264
        ' Other names the parts use for the members above (aliases).
        Bevel = BevelCut
        Cordonatura = Creasing
        Crease = Creasing
        CreasingCut = Creasing
        Cut = normalCut
        CutRev = ReverseCut
        Decor = Decoration
        DefaultCut = normalCut
        DrillingTool = Drilling
        Esterno = ESTERNA
        Gravura = Engraving
        INCIDI = Engraving
        INCISIONE = Engraving
        Inciso = Engraving
        Internal = InnerCut
        InternalNormal = InnerCut
        Kiss_Cut = KissCut
        LVG = VGroove
        LineV = VGroove
        Mezzotaglio = HalfCut
        NONE = Indefinito
        NoDefinedYet = Indefinito
        Normal = normalCut
        NotFound = Indefinito
        PartCut = HalfCut
        PartialCut = HalfCut
        PerFojratura = PerforatingCut
        Perforating = PerforatingCut
        Perforation = PerforatingCut
        Ptofratura = PerforatingCut
        RevCutting = ReverseCut
        SimpleCut = normalCut
        Standard = normalCut
        Taglio = normalCut
        TaglioNormale = normalCut
        Taglio_Esterno = ESTERNA
        Undefined = Indefinito
        UnknowCut = Indefinito
        Unknown = Indefinito
        UnknownCut = Indefinito
        VGrooveCut = VGroove
        externalcut = ESTERNA
        internalcut = InnerCut
        CuttingPerforation = PerforatingCut
        Engrave = Engraving
        Oscillating = OscillatingCut
        OscillatingTool = OscillatingCut
        TC_PEN0 = normalCut
        TC_PEN1 = ReverseCut
        TC_PEN2 = VGroove
        TC_PEN3 = Decoration
        TC_PEN4 = Creasing
        TC_PEN5 = Debossing
        TC_PEN6 = InnerCut
        TC_PEN7 = HalfCut
        TC_PEN8 = PerforatingCut
        TC_PEN9 = VCut
        TC_PEN10 = OscillatingCut
        TC_PEN11 = BevelCut
        TC_PEN12 = KissCut
        TC_PEN13 = Drop
        Black = normalCut
        Brown = ReverseCut
        Orange = VGroove
        Blue = Decoration
        Red = Creasing
        Magenta = Debossing
        Green = InnerCut
        Yellow = HalfCut
        Indigo = PerforatingCut
        Cyan = VCut
        Pink = OscillatingCut
        Violet = BevelCut
        Gray = KissCut
        Red2 = Drop
        NOCUT = normalCut
        CUTTING = Creasing
        MARKING = InnerCut
        ENGRAVING = Decoration
        COMPRA = HalfCut
        DRILL = ReverseCut
        TAGLIO_INCIDE_AG_DISC = VCut
        INCISIONE_AG_DISC = Debossing
        ENGRAVING_INC_TG = VGroove
        INNER_CUT_SPONCES = PerforatingCut
        INNER_CUT_QUOTES = BevelCut
        CHAMFER = KissCut
        AGGRESSIVE_CUT = Drop
        Unknow1 = Unknown1
        BlackPen = Unknown
        Forbici = Cut
        Goffrato = Slope
        Markeris = Smooth
        Pressione = Pause
        Spazzola = SetOut
        Velocita = MoveMentroZ
        Voltaggio = Engrave
        Rotella = Ink2
        Lama = Ink
    End Enum
    Public Enum TipoTratto
        Lineare
        Misto = 1
        Obliquo = 1000
        ' Members other parts use that have no match above (new values).
        ApertureNonTaglio = 1001
        G0 = 1002
        NON_LAVORO = 1003
        Runout = 1004
        Veloce = 1005
        ' Other names the parts use for the members above (aliases).
        CoppiaRaggio = Misto
        Curva = Misto
        Diagonale = Obliquo
        Dritto = Lineare
        Linea = Lineare
        Normale = Lineare
        Radiale = Misto
        Rettilineo = Lineare
        normal = Lineare
    End Enum



    Public Enum ArcDirection
        None
        CW
        CCW
        ' Other names the parts use for the members above (aliases).
        Clockwise = CW
        CounterClockWise = CCW
        Dx = CW
        Sx = CCW
    End Enum
    Public Enum TipoEsterna
        Tradizionale
        Lineare
        LMode
        LModeLT
        TradizionaleCCW
        ' Members other parts use that have no match above (new values).
        Alto = 5
        Basso = 6
        ESTERNACORNICE2 = 7
        ESTERNACORNICE3 = 8
        Esterno = 9
        Passepartout = 10
        ' Other names the parts use for the members above (aliases).
        Standard = Tradizionale
    End Enum

    Public Enum Modalità
        None
        SHE_Pointer
        ElementPointer
        Segment
        PolyLine
        Point3Arc
        Point2Arc
        SH_Pointer
        Start_P
        ' Members other parts use that have no match above (new values).
        Circle = 11
        Ellipse = 17
        Spline = 23
        ' Other names the parts use for the members above (aliases).
        ARCO = Point2Arc
        Arc = Point2Arc
        DRAWSHAPE = SH_Pointer
        DRAWSHAPEARC90 = Point2Arc
        DRAWSHAPEARCTREE = Point3Arc
        DRAWSHAPEELEMENT = Segment
        DRAWSHAPEELEMENTRIGHT = PolyLine
        FREE = Start_P
        POL_EDIT = SHE_Pointer
        POL_VIEW = SH_Pointer
        Rectangle = Segment
        Selection = SHE_Pointer
        AR2 = Point2Arc
        AR3 = Point3Arc
        ARCO3PTS = Point3Arc
        Arc2P = Point2Arc
        Arc3P = Point3Arc
        Arc_2P = Point2Arc
        Arc_3P = Point3Arc
        BuildingFreePoly = PolyLine
        BuildingPoly = SH_Pointer
        BuildingSegment = Segment
        BuildingThreePointsArc = Point3Arc
        BuildingTwoPointsPath = Point2Arc
        LINEA = Segment
        Line = Segment
        Nessuna = None
        [Nothing] = None
        Null = None
        POL = PolyLine
        POLILINEA = PolyLine
        Poly = PolyLine
        SEG = Segment
        SELECTSHAPEELEMENT = SHE_Pointer
        Segmento = Segment
        SetPrimoPunto = Start_P
        ShapeElementPointer = SHE_Pointer
        ShapePointer = SH_Pointer
    End Enum

    Public Enum TxCnCError
        Err_None = 0
        Riconnessione = -1
    End Enum

    Public Enum TypeMsgLavorazione
        PassCompleto = 5
        FinaleDiLavorazione = 6
        NoBlockingPanel_SolaScelta = 2
        NoBlockingPanel_UnicaScelta = 7
        mMontaTesta = 3
        mCutting = 8
    End Enum

End Class
End Namespace
