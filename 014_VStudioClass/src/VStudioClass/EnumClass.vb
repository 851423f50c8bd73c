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
    End Enum

    Public Enum PerforatingCutStates
        NoPerforatingCut
        PerforatingFirstCut
        PerforatingMidCut
        PerforatingLastCut
    End Enum

    Public Enum MultiPagesCutState
        None
        FirstPage
        MiddlePage
        LastPage
    End Enum

    Public Enum BackupMode
        None
        USBDongle
        LAN
        FTP
        DEMO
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
    End Enum

    Public Enum PosizioneBottoni
        VerticaleSinistra
        Orizzontale
        VerticaleDestra
    End Enum

    Public Enum TipoPomello
        TRADIZIONALE
        POMELLONE
        ENTRAMBI
    End Enum

    Public Enum TipoLicenza
        CUT
        SAVEONLY
        USOINTERNO
    End Enum

    ''' <summary>
    ''' G0 0, G1 1, CALCOLATA 2, Roxy 1000.
    ''' </summary>
    Public Enum Accelerazioni
        G0
        G1
        CALCOLATA
        Roxy = 1000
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
    End Enum

    ''' <summary>
    ''' Declared order differs from numeric order: APERTO 0, CHIUSO 1, SINISTRO 10, DESTRO 20.
    ''' </summary>
    Public Enum Bloccaggi
        APERTO
        CHIUSO
        DESTRO = 20
        SINISTRO = 10
    End Enum

    Public Enum ModoCicloAutomatico
        daQRCode
        daListaProgetti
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
    End Enum

    ''' <summary>
    ''' SINISTRA is 0, the default value, while NESSUNA is -100.
    ''' </summary>
    Public Enum Stazioni

        DESTRA = 1
        SINISTRA = 0
        ENTRAMBE = 2

        NESSUNA = -100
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
        Unknown21 = 1012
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
    End Enum
    Public Enum TipoTratto
        Lineare
        Misto = 1
        Obliquo = 1000
    End Enum



    Public Enum ArcDirection
        None
        CW
        CCW
    End Enum
    Public Enum TipoEsterna
        Tradizionale
        Lineare
        LMode
        LModeLT
        TradizionaleCCW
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
    End Enum

End Class
End Namespace
