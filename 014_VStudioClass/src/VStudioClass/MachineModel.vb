' Holds one machine's configuration and run state as plain values: descriptive settings, output
' numbers, motion speeds and accelerations, reference positions, step ratios, cycle wait times and
' fields for restoring status. Each public property reads and writes its private backing field
' directly. Getters and setters do no validation, conversion or change notification, so a caller
' gets back exactly what was last assigned. The class is Partial, and many private fields have no
' accessor here. No member calls another, so calls need no order, and every value holds its type
' default until it is assigned.
Imports System.ComponentModel
Imports VStudioClassTypes2006
Imports System.Windows
Imports System.Collections.Generic

Namespace VStudioClass
    Partial Public Class MachineModel
        ''' <summary>
        ''' A private string that nothing here assigns, so it stays Nothing unless other code in the
        ''' class sets it.
        ''' </summary>
        Private pathsettings As String

#Region "######## MODEL DESCRIPTION"
        '############################################################  MODEL
        Private _Model As String
        ''' <summary>
        ''' An unset model reads back as Nothing, not an empty string, so callers comparing or
        ''' trimming it must allow for Nothing.
        ''' </summary>
        Public Property Model() As String
            Get
                Return _Model
            End Get
            Set(ByVal value As String)
                _Model = value
            End Set
        End Property

        Private _Stations As Integer
        ''' <summary>
        ''' Starts at 0 and has no bounds check, so zero or negative station counts are stored as
        ''' given.
        ''' </summary>
        Public Property Stations() As Integer
            Get
                Return _Stations
            End Get
            Set(ByVal value As Integer)
                _Stations = value
            End Set
        End Property
        Private _HeadsNumber As Integer
        ''' <summary>
        ''' Kept apart from Stations, and nothing here makes the head count agree with the station
        ''' count.
        ''' </summary>
        Public Property HeadsNumber() As Integer
            Get
                Return _HeadsNumber
            End Get
            Set(ByVal value As Integer)
                _HeadsNumber = value
            End Set
        End Property
        Private _FixedTool As String
        ''' <summary>
        ''' A string stored unchanged, Nothing until assigned.
        ''' </summary>
        Public Property FixedTool() As String
            Get
                Return _FixedTool
            End Get
            Set(ByVal value As String)
                _FixedTool = value
            End Set
        End Property

        Private _TastieraABordo As Boolean
        ''' <summary>
        ''' Like every Boolean flag in this class, it is False until explicitly set.
        ''' </summary>
        Public Property TastieraABordo() As Boolean
            Get
                Return _TastieraABordo
            End Get
            Set(ByVal value As Boolean)
                _TastieraABordo = value
            End Set
        End Property

        Private _VisualizzareTastieraSoftware As Boolean
        Public Property VisualizzareTastieraSoftware() As Boolean
            Get
                Return _VisualizzareTastieraSoftware
            End Get
            Set(ByVal value As Boolean)
                _VisualizzareTastieraSoftware = value
            End Set
        End Property

        Private _ExtraCorsaDestra As Double
        ''' <summary>
        ''' A Double stored with no range check, so negative values, NaN or infinity are kept as
        ''' given. It starts at 0.0.
        ''' </summary>
        Public Property ExtraCorsaDestra() As Double
            Get
                Return _ExtraCorsaDestra
            End Get
            Set(ByVal value As Double)
                _ExtraCorsaDestra = value
            End Set
        End Property

        Private _ExtraCorsaSuperiore As Double
        ''' <summary>
        ''' Stored separately from ExtraCorsaDestra, with no link between the two values.
        ''' </summary>
        Public Property ExtraCorsaSuperiore() As Double
            Get
                Return _ExtraCorsaSuperiore
            End Get
            Set(ByVal value As Double)
                _ExtraCorsaSuperiore = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as Nothing, so a list must be assigned before anyone calls Add on
        ''' PosizioneBloccaggi.
        ''' </summary>
        Private _PosizioneBloccaggi As List(Of System.Windows.Point)
        ''' <summary>
        ''' The getter returns the list reference itself, so a caller who adds or removes points
        ''' changes the list held here. The setter keeps the caller's list instead of copying it.
        ''' Point is a structure, so an item read from the list is a copy. Changing its X alters
        ''' nothing until the copy is written back by index, for example list(0) = p.
        ''' </summary>
        Public Property PosizioneBloccaggi() As List(Of System.Windows.Point)
            Get
                Return _PosizioneBloccaggi
            End Get
            Set(ByVal value As List(Of System.Windows.Point))
                _PosizioneBloccaggi = value
            End Set
        End Property

        Private _TipoBloccaggi As String
        ''' <summary>
        ''' A free-form string with no check that it agrees with PosizioneBloccaggi.
        ''' </summary>
        Public Property TipoBloccaggi() As String
            Get
                Return _TipoBloccaggi
            End Get
            Set(ByVal value As String)
                _TipoBloccaggi = value
            End Set
        End Property

        Private _PLCModel As EnumClass.PLC
        ''' <summary>
        ''' Until set, it holds the PLC member whose underlying value is 0, or plain 0 if no member
        ''' has that value.
        ''' </summary>
        Public Property PLCModel() As EnumClass.PLC
            Get
                Return _PLCModel
            End Get
            Set(ByVal value As EnumClass.PLC)
                _PLCModel = value
            End Set
        End Property

        Private _PLCBy As EnumClass.PLCBYCODE
        ''' <summary>
        ''' Set apart from PLCModel, and nothing here checks that the two enum values fit together.
        ''' </summary>
        Public Property PLCBy() As EnumClass.PLCBYCODE
            Get
                Return _PLCBy
            End Get
            Set(ByVal value As EnumClass.PLCBYCODE)
                _PLCBy = value
            End Set
        End Property

        Private _Selected As Boolean
        ''' <summary>
        ''' A flag stored as given. Nothing here makes sure that only one instance has it set.
        ''' </summary>
        Public Property Selected() As Boolean
            Get
                Return _Selected
            End Get
            Set(ByVal value As Boolean)
                _Selected = value
            End Set
        End Property

        Private _LamaMotorizzata As Boolean
        Public Property LamaMotorizzata() As Boolean
            Get
                Return _LamaMotorizzata
            End Get
            Set(ByVal value As Boolean)
                _LamaMotorizzata = value
            End Set
        End Property

        Private _ParkPosition As EnumClass.ParkPos
        ''' <summary>
        ''' Defaults to the enum value 0 when unassigned, like every other enum field here.
        ''' </summary>
        Public Property ParkPosition() As EnumClass.ParkPos
            Get
                Return _ParkPosition
            End Get
            Set(ByVal value As EnumClass.ParkPos)
                _ParkPosition = value
            End Set
        End Property

        Private _FineCorsaAVANTIAttivi As Boolean
        ''' <summary>
        ''' A Boolean with a separate DIETRO counterpart. Both may be True or False at once, since
        ''' nothing links them.
        ''' </summary>
        Public Property FineCorsaAVANTIAttivi() As Boolean
            Get
                Return _FineCorsaAVANTIAttivi
            End Get
            Set(ByVal value As Boolean)
                _FineCorsaAVANTIAttivi = value
            End Set
        End Property

        Private _FineCorsaDIETROAttivi As Boolean
        Public Property FineCorsaDIETROAttivi() As Boolean
            Get
                Return _FineCorsaDIETROAttivi
            End Get
            Set(ByVal value As Boolean)
                _FineCorsaDIETROAttivi = value
            End Set
        End Property

        Private _UseSlowDropDown As Boolean
        ''' <summary>
        ''' A plain flag with no side effects when it changes.
        ''' </summary>
        Public Property UseSlowDropDown() As Boolean
            Get
                Return _UseSlowDropDown
            End Get
            Set(ByVal value As Boolean)
                _UseSlowDropDown = value
            End Set
        End Property

        Private _ExtraNoTanToolcodes As List(Of String)
        ''' <summary>
        ''' Starts as Nothing. Once assigned it is a List, so duplicate or empty codes are kept, and
        ''' the getter shares the list instead of copying it.
        ''' </summary>
        Public Property ExtraNoTanToolcodes() As List(Of String)
            Get
                Return _ExtraNoTanToolcodes
            End Get
            Set(ByVal value As List(Of String))
                _ExtraNoTanToolcodes = value
            End Set
        End Property
        Private _RaggioMinValue As Integer
        ''' <summary>
        ''' An Integer with no minimum check, so 0 or a negative value is accepted.
        ''' </summary>
        Public Property RaggioMinValue() As Integer
            Get
                Return _RaggioMinValue
            End Get
            Set(ByVal value As Integer)
                _RaggioMinValue = value
            End Set
        End Property
        Private _ABBASSA_TESTA As Integer
        ''' <summary>
        ''' Like the Integer properties after it, it stores a number with no range check. Nothing
        ''' stops two of these properties from holding the same value, so a clash between outputs
        ''' must be avoided by whoever fills them.
        ''' </summary>
        Public Property ABBASSA_TESTA() As Integer
            Get
                Return _ABBASSA_TESTA
            End Get
            Set(ByVal value As Integer)
                _ABBASSA_TESTA = value
            End Set
        End Property

        Private _ABBASSA_LAMA As Integer
        ''' <summary>
        ''' Stored apart from ABBASSA_TESTA, and it defaults to 0 like the others.
        ''' </summary>
        Public Property ABBASSA_LAMA() As Integer
            Get
                Return _ABBASSA_LAMA
            End Get
            Set(ByVal value As Integer)
                _ABBASSA_LAMA = value
            End Set
        End Property

        Private _BLOCCAGGIO_SX As Integer
        ''' <summary>
        ''' The SX and DX values are independent Integers and may be equal.
        ''' </summary>
        Public Property BLOCCAGGIO_SX() As Integer
            Get
                Return _BLOCCAGGIO_SX
            End Get
            Set(ByVal value As Integer)
                _BLOCCAGGIO_SX = value
            End Set
        End Property

        Private _BLOCCAGGIO_DX As Integer
        Public Property BLOCCAGGIO_DX() As Integer
            Get
                Return _BLOCCAGGIO_DX
            End Get
            Set(ByVal value As Integer)
                _BLOCCAGGIO_DX = value
            End Set
        End Property

        Private _ABBASSA_TESTA_2 As Integer
        ''' <summary>
        ''' The second-head value is kept separately, so setting ABBASSA_TESTA does not change it.
        ''' </summary>
        Public Property ABBASSA_TESTA_2() As Integer
            Get
                Return _ABBASSA_TESTA_2
            End Get
            Set(ByVal value As Integer)
                _ABBASSA_TESTA_2 = value
            End Set
        End Property

        Private _ABBASSA_LAMA_2 As Integer
        Public Property ABBASSA_LAMA_2() As Integer
            Get
                Return _ABBASSA_LAMA_2
            End Get
            Set(ByVal value As Integer)
                _ABBASSA_LAMA_2 = value
            End Set
        End Property

        Private _ABBASSA_BLOCCO_TESTE As Integer
        ''' <summary>
        ''' A plain Integer with the same 0 default and no range check.
        ''' </summary>
        Public Property ABBASSA_BLOCCO_TESTE() As Integer
            Get
                Return _ABBASSA_BLOCCO_TESTE
            End Get
            Set(ByVal value As Integer)
                _ABBASSA_BLOCCO_TESTE = value
            End Set
        End Property

        Private _ABBASSA_TESTA_EXTRA_TOOLS As List(Of Integer)
        ''' <summary>
        ''' Starts as Nothing. The getter hands out the list reference itself, so callers that
        ''' change it change this object's data, and duplicates are allowed.
        ''' </summary>
        Public Property ABBASSA_TESTA_EXTRA_TOOLS() As List(Of Integer)
            Get
                Return _ABBASSA_TESTA_EXTRA_TOOLS
            End Get
            Set(ByVal value As List(Of Integer))
                _ABBASSA_TESTA_EXTRA_TOOLS = value
            End Set
        End Property

        Private _ABBASSA_LAMA_EXTRA_TOOLS As List(Of Integer)
        ''' <summary>
        ''' Nothing ties its length to ABBASSA_TESTA_EXTRA_TOOLS, so the two lists may differ in
        ''' count.
        ''' </summary>
        Public Property ABBASSA_LAMA_EXTRA_TOOLS() As List(Of Integer)
            Get
                Return _ABBASSA_LAMA_EXTRA_TOOLS
            End Get
            Set(ByVal value As List(Of Integer))
                _ABBASSA_LAMA_EXTRA_TOOLS = value
            End Set
        End Property


        ' ------------------ CONSOLE ----------------------
        '*04/09/09: Aggiunta uscita Accensione Vuoto
        Private _ACCENSIONE_POMPA As Integer
        ''' <summary>
        ''' An Integer stored unchanged, 0 until assigned.
        ''' </summary>
        Public Property ACCENSIONE_POMPA() As Integer
            Get
                Return _ACCENSIONE_POMPA
            End Get
            Set(ByVal value As Integer)
                _ACCENSIONE_POMPA = value
            End Set
        End Property

        Private _ACCENSIONE_VUOTO As Integer
        ''' <summary>
        ''' Independent of ACCENSIONE_POMPA, and both may hold the same number.
        ''' </summary>
        Public Property ACCENSIONE_VUOTO() As Integer
            Get
                Return _ACCENSIONE_VUOTO
            End Get
            Set(ByVal value As Integer)
                _ACCENSIONE_VUOTO = value
            End Set
        End Property

        Private _LUCE_TELECAMERA As Integer
        ''' <summary>
        ''' A plain Integer with no range check.
        ''' </summary>
        Public Property LUCE_TELECAMERA() As Integer
            Get
                Return _LUCE_TELECAMERA
            End Get
            Set(ByVal value As Integer)
                _LUCE_TELECAMERA = value
            End Set
        End Property

        Private _TESTA_BASSA_1 As Integer
        ''' <summary>
        ''' One of a numbered pair. Each member of the pair is set on its own.
        ''' </summary>
        Public Property TESTA_BASSA_1() As Integer
            Get
                Return _TESTA_BASSA_1
            End Get
            Set(ByVal value As Integer)
                _TESTA_BASSA_1 = value
            End Set
        End Property
        Private _TESTA_BASSA_2 As Integer
        Public Property TESTA_BASSA_2() As Integer
            Get
                Return _TESTA_BASSA_2
            End Get
            Set(ByVal value As Integer)
                _TESTA_BASSA_2 = value
            End Set
        End Property
        Private _LAMA_BASSA_1 As Integer
        ''' <summary>
        ''' Stored apart from TESTA_BASSA_1 and TESTA_BASSA_2, with no link between them.
        ''' </summary>
        Public Property LAMA_BASSA_1() As Integer
            Get
                Return _LAMA_BASSA_1
            End Get
            Set(ByVal value As Integer)
                _LAMA_BASSA_1 = value
            End Set
        End Property
        Private _LAMA_BASSA_2 As Integer
        Public Property LAMA_BASSA_2() As Integer
            Get
                Return _LAMA_BASSA_2
            End Get
            Set(ByVal value As Integer)
                _LAMA_BASSA_2 = value
            End Set
        End Property

        '################################################################################
        'END MACHINE CONFIGURATION
        '################################################################################
        Private _BLOC_BASSI As Integer
        ''' <summary>
        ''' Like BLOC_BASSI_DX below, an Integer with default 0 and no check.
        ''' </summary>
        Public Property BLOC_BASSI() As Integer
            Get
                Return _BLOC_BASSI
            End Get
            Set(ByVal value As Integer)
                _BLOC_BASSI = value
            End Set
        End Property

        Private _BLOC_BASSI_DX As Integer
        Public Property BLOC_BASSI_DX() As Integer
            Get
                Return _BLOC_BASSI_DX
            End Get
            Set(ByVal value As Integer)
                _BLOC_BASSI_DX = value
            End Set
        End Property

        Private _GRUPPO_TESTE As Integer
        ''' <summary>
        ''' A plain Integer stored as given.
        ''' </summary>
        Public Property GRUPPO_TESTE() As Integer
            Get
                Return _GRUPPO_TESTE
            End Get
            Set(ByVal value As Integer)
                _GRUPPO_TESTE = value
            End Set
        End Property

        Private _START_DX As Long
        ''' <summary>
        ''' Long, unlike most Integer-typed values above, so it takes 64-bit values. It is stored as
        ''' given with no sign or range check.
        ''' </summary>
        Public Property START_DX() As Long
            Get
                Return _START_DX
            End Get
            Set(ByVal value As Long)
                _START_DX = value
            End Set
        End Property

        Private _START_SX As Long
        Public Property START_SX() As Long
            Get
                Return _START_SX
            End Get
            Set(ByVal value As Long)
                _START_SX = value
            End Set
        End Property

        Private _HOME_X As Long
        ''' <summary>
        ''' HOME_X and HOME_Y are separate Longs rather than a Point, so each coordinate must be set
        ''' on its own.
        ''' </summary>
        Public Property HOME_X() As Long
            Get
                Return _HOME_X
            End Get
            Set(ByVal value As Long)
                _HOME_X = value
            End Set
        End Property

        Private _HOME_Y As Long
        Public Property HOME_Y() As Long
            Get
                Return _HOME_Y
            End Get
            Set(ByVal value As Long)
                _HOME_Y = value
            End Set
        End Property

        '################################################################################
        'SETTAGGI DI MOVIMENTO
        '################################################################################

        'VELOCITA'

        '######### Roxy
        Private _Velocità_G0 As Long
        ''' <summary>
        ''' Long, like the motion values that follow. It starts at 0 and has no bounds check.
        ''' </summary>
        Public Property Velocità_G0() As Long
            Get
                Return _Velocità_G0
            End Get
            Set(ByVal value As Long)
                _Velocità_G0 = value
            End Set
        End Property


        Private _Velocità_Roxy As Long
        Public Property Velocità_Roxy() As Long
            Get
                Return _Velocità_Roxy
            End Get
            Set(ByVal value As Long)
                _Velocità_Roxy = value
            End Set
        End Property
        Private _AccelerazioneXY_Roxy As Long
        ''' <summary>
        ''' Each acceleration is stored separately for its own axis and mode. Nothing here derives
        ''' one from another or orders them.
        ''' </summary>
        Public Property AccelerazioneXY_Roxy() As Long
            Get
                Return _AccelerazioneXY_Roxy
            End Get
            Set(ByVal value As Long)
                _AccelerazioneXY_Roxy = value
            End Set
        End Property
        Private _AccelerazioneXY_G1_Lineare As Long
        Public Property AccelerazioneXY_G1_Lineare() As Long
            Get
                Return _AccelerazioneXY_G1_Lineare
            End Get
            Set(ByVal value As Long)
                _AccelerazioneXY_G1_Lineare = value
            End Set
        End Property
        Private _AccelerazioneXY_G1_Misto As Long
        Public Property AccelerazioneXY_G1_Misto() As Long
            Get
                Return _AccelerazioneXY_G1_Misto
            End Get
            Set(ByVal value As Long)
                _AccelerazioneXY_G1_Misto = value
            End Set
        End Property
        Private _AccelerazioneXY_G1_Obliqui As Long
        Public Property AccelerazioneXY_G1_Obliqui() As Long
            Get
                Return _AccelerazioneXY_G1_Obliqui
            End Get
            Set(ByVal value As Long)
                _AccelerazioneXY_G1_Obliqui = value
            End Set
        End Property
        Private _AccelerazioneXY_G0 As Long
        Public Property AccelerazioneXY_G0() As Long
            Get
                Return _AccelerazioneXY_G0
            End Get
            Set(ByVal value As Long)
                _AccelerazioneXY_G0 = value
            End Set
        End Property


        Private _AccelerazioneZ_Roxy As Long
        ''' <summary>
        ''' The Z accelerations are kept apart from the XY ones, so changing one axis leaves the
        ''' other untouched.
        ''' </summary>
        Public Property AccelerazioneZ_Roxy() As Long
            Get
                Return _AccelerazioneZ_Roxy
            End Get
            Set(ByVal value As Long)
                _AccelerazioneZ_Roxy = value
            End Set
        End Property

        Private _AccelerazioneZ_G1_Lineare As Long
        Public Property AccelerazioneZ_G1_Lineare() As Long
            Get
                Return _AccelerazioneZ_G1_Lineare
            End Get
            Set(ByVal value As Long)
                _AccelerazioneZ_G1_Lineare = value
            End Set
        End Property

        Private _AccelerazioneZ_G1_Misto As Long
        Public Property AccelerazioneZ_G1_Misto() As Long
            Get
                Return _AccelerazioneZ_G1_Misto
            End Get
            Set(ByVal value As Long)
                _AccelerazioneZ_G1_Misto = value
            End Set
        End Property

        Private _AccelerazioneZ_G1_Obliqui As Long
        Public Property AccelerazioneZ_G1_Obliqui() As Long
            Get
                Return _AccelerazioneZ_G1_Obliqui
            End Get
            Set(ByVal value As Long)
                _AccelerazioneZ_G1_Obliqui = value
            End Set
        End Property

        Private _AccelerazioneZ_G0 As Long
        Public Property AccelerazioneZ_G0() As Long
            Get
                Return _AccelerazioneZ_G0
            End Get
            Set(ByVal value As Long)
                _AccelerazioneZ_G0 = value
            End Set
        End Property

        Private _LimiteVelocitàG1_Lineare As Long
        ''' <summary>
        ''' Nothing here checks that a speed stays under this limit. A limit below Velocità_G0 or
        ''' Velocità_Roxy is stored as given.
        ''' </summary>
        Public Property LimiteVelocitàG1_Lineare() As Long
            Get
                Return _LimiteVelocitàG1_Lineare
            End Get
            Set(ByVal value As Long)
                _LimiteVelocitàG1_Lineare = value
            End Set
        End Property

        Private _LimiteVelocitàG1_Misto As Long
        Public Property LimiteVelocitàG1_Misto() As Long
            Get
                Return _LimiteVelocitàG1_Misto
            End Get
            Set(ByVal value As Long)
                _LimiteVelocitàG1_Misto = value
            End Set
        End Property

        Private _LimiteVelocitàG1_Obliqui As Long
        Public Property LimiteVelocitàG1_Obliqui() As Long
            Get
                Return _LimiteVelocitàG1_Obliqui
            End Get
            Set(ByVal value As Long)
                _LimiteVelocitàG1_Obliqui = value
            End Set
        End Property

        ''' <summary>
        ''' A Long field with no accessor in this class body.
        ''' </summary>
        Private _Velocità_G0_Park As Long

        'POSIZIONI CAMBIO TESTA E CAMBIO LAME
        Private _XY_HeadChangePosition As System.Windows.Point
        ''' <summary>
        ''' Z is held as a separate Double next to the XY Point. Reading the head change position
        ''' takes both fields.
        ''' </summary>
        Private _Z_HeadChangePosition As Double
        Private _XY_BladeChangePosition As System.Windows.Point

        'STEP RATIO DELLE ASSI X,Y,Z
        Private _StepRatioX As Double
        ''' <summary>
        ''' Step ratios are Doubles that start at 0.0 until assigned.
        ''' </summary>
        Private _StepRatioY As Double
        Private _StepRatioC As Double
        Private _CorrenteCambioUtensile As Double
        ''' <summary>
        ''' The two tolerances are separate Doubles with no check between them.
        ''' </summary>
        Private _TolleranzaIncisioni As Double
        Private _TolleranzaAperture As Double
        Private _StepRatioU As Double
        Private _StepRatioV As Double

        'ZERO PEZZO
        Private _ZeroPezzo As System.Windows.Point
        ''' <summary>
        ''' The right-side X offset is a single Double, kept apart from the ZeroPezzo Point.
        ''' </summary>
        Private _X_ZeroPezzoDX As Double
        Private _Z_ZeroPezzo As Double
        Private _DistanzaBattutaCW As Double
        Private _DistanzaBattutaCCW As Double
        ''' <summary>
        ''' System.Windows.Size starts as 0 by 0. It throws ArgumentException if a negative width or
        ''' height is assigned, so negative dimensions can never be stored here.
        ''' </summary>
        Private _Dimensione As System.Windows.Size
        Private _ZeroLama As Double
        Private _ProfonditàIncisione As Double

#End Region
        ''' <summary>
        ''' Offsets are Points, so their X and Y are Doubles, and each read returns a copy of the
        ''' structure.
        ''' </summary>
        Private _OffsetTesta2 As System.Windows.Point
        Private _OffsetCamera As System.Windows.Point
        ''' <summary>
        ''' An Integer number of degrees, with no normalisation into any range.
        ''' </summary>
        Private _GradiRotazioneCamera As Integer

        ' GESTIONE TEMPI DI CICLO LAME
        Private _Tempo_Attesa_Lama_Bassa As Double
        ''' <summary>
        ''' Corner wait times are kept apart from the plain wait times, so each one must be set on
        ''' its own.
        ''' </summary>
        Private _Tempo_Attesa_Lama_Bassa_Corners As Double
        Private _Tempo_Attesa_Lama_Alta As Double

#Region "##### GESTIONE TEMPI DI CICLO TESTE"

        Private _Tempo_Attesa_Testa_Bassa As Double
        Private _Tempo_Attesa_Testa_Alta As Double
        ''' <summary>
        ''' The Thin fields mirror the normal wait times. Each is a separate value with no fallback
        ''' to its non-Thin counterpart.
        ''' </summary>
        Private _Tempo_Attesa_Lama_Bassa_Thin As Double
        Private _Tempo_Attesa_Lama_Bassa_Corners_Thin As Double
        Private _Tempo_Attesa_Lama_Alta_Thin As Double
        Private _Tempo_Attesa_Testa_Bassa_Thin As Double
        Private _Tempo_Attesa_Testa_Alta_Thin As Double
        ''' <summary>
        ''' Starts as Nothing. Nothing ties its count to the PosizioneBloccaggi list.
        ''' </summary>
        Private _NumerazioneBloccaggi As List(Of Integer)
#End Region


#Region "######## ROXY"
        '##########################################################################################
        'NEW MACHINE FIELDS
        '##########################################################################################

        Private _VelocitàZ As Integer

        ' GESTIONE DECELERAZIONE DELLE TESTE MOBILI
        Private _DecelerationParmameter As Double

        ''' <summary>
        ''' Both flags start False.
        ''' </summary>
        Private _RoxyZIndipendenteTesta2 As Boolean
        Private _VirtualWAx As Boolean

        'ZERO PEZZO TESTA 2
        Private _Z_ZeroPezzo_Testa2 As Double

        ''' <summary>
        ''' A list field that is Nothing until assigned.
        ''' </summary>
        Private _FixedToolsHead As List(Of Integer)
#End Region

        ' Pomello Regolazione/Movimentazione
        Private _PomelloRegolazione As EnumClass.TipoPomello

        Private _AllowPresetFixedTool As Boolean

        ' Abilitazione cambio lama contemporaneo al cambio testa
        Private _BladeChangeASHeadChange As Boolean

        Private _TaTaSuRoxy As Boolean

        Private _Caricatore As Boolean
        Private _PomelloneMotorizzato As Boolean
        Private _Tastatore As Boolean
        Private _XTastatore As Double
        Private _YTastatore As Double
        Private _OffsetTastatore As Double
        ''' <summary>
        ''' A list of VVCMask that starts as Nothing.
        ''' </summary>
        Private _VirtualSelnovelCommandMask As List(Of VVCMask)
        Private _CenterParkPositionOffset As Double

        ''' <summary>
        ''' These are public fields, not properties. Callers read and write them directly, and tools
        ''' that work only on properties, such as WPF data binding or a PropertyGrid, do not see
        ''' them.
        ''' </summary>
        Public Tool_Head_Str As String
        Public ToolHolders As Integer

        Private _Connected As Boolean
        ''' <summary>
        ''' _lastAcc is a String, while the acceleration settings above are Longs. Moving a value
        ''' between them needs an explicit conversion.
        ''' </summary>
        Private _lastSpeed As Long
        Private _lastAcc As String
        Private _lastRoxyZ As Double

#Region "############ TEMPI DI CICLO IMPOSTATI PER ROXY"
        ' GESTIONE TEMPI DI CICLO LAME Impostati
        Private _Tempo_Attesa_Lama_Bassa_Impostato As Double
        Private _Tempo_Attesa_Lama_Bassa_Impostato_Corners As Double
        Private _Tempo_Attesa_Lama_Alta_Impostato As Double

        ' GESTIONE TEMPI DI CICLO TESTE Impostati
        Private _Tempo_Attesa_Testa_Bassa_Impostato As Double
        Private _Tempo_Attesa_Testa_Alta_Impostato As Double

#End Region

#Region "#######  GESTIONE RIPRISTINO STATUS"
        ''' <summary>
        ''' A Long with default 0.
        ''' </summary>
        Private _Matricola As Long

        ''' <summary>
        ''' The last-known fields hold one snapshot per object. They default to False, Nothing and
        ''' 0.0 until assigned.
        ''' </summary>
        Private _Pause As Boolean
        Private _lastTool As String
        Private _lastBladePosition1 As Double
        Private _lastBladePosition2 As Double
        Private _lastHeadPosition1 As Double
        Private _lastHeadPosition2 As Double
        ''' <summary>
        ''' Both enum fields default to underlying value 0 until assigned.
        ''' </summary>
        Private _Status As EnumClass.MachineStatus
        Private _LastMessageType As EnumClass.LastMesageTypeSent
#End Region

        ''' <summary>
        ''' Two Integers with default 0 and no check against the other Integer values.
        ''' </summary>
        Private _BILAMA_1_ABBASSA_LAMA_1 As Integer
        Private _BILAMA_1_ABBASSA_LAMA_2 As Integer
        Private _GestioneResume As Boolean
        ''' <summary>
        ''' Six strings grouped by the At54/At12 prefix and orientation. Each starts as Nothing and
        ''' is set on its own.
        ''' </summary>
        Private _At54Vertical As String
        Private _At12Vertical As String
        Private _At54Horizontal As String
        Private _At12Horizontal As String
        Private _At54Oblique As String
        Private _At12Oblique As String

        ''' <summary>
        ''' Shared, so a single value is seen by every MachineModel instance. A change made through
        ''' one instance is visible in all the others.
        ''' </summary>
        Private Shared AggiuntiTempiThin As Boolean
    End Class

End Namespace
