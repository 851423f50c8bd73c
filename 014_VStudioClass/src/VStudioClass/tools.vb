' Holds one tool's settings as a plain set of values. Each Private field backs exactly one Public
' property with the same name minus the leading underscore. Each Get returns the field and each
' Set stores the given value unchanged, so nothing is computed, checked or linked between members,
' and writing one property never changes another. A new instance starts from the language
' defaults: Nothing for strings except the two command strings, 0 for numbers and False for flags.
' Code that reads the object before filling it gets those values, and callers own all validation
' and any order of assignments.
Namespace VStudioClass
Partial Public Class Tools
    ''' <summary>
    ''' String fields such as _ToolCode start as Nothing. A caller that reads ToolCode.Length on a
    ''' fresh instance before assigning it gets a NullReferenceException; String.IsNullOrEmpty
    ''' covers both the unset case and the empty case.
    ''' </summary>
    Private _ToolCode As String
    Private _ToolDescription As String
    Private _Icon As String
    Private _TypesOfCut As String
    ''' <summary>
    ''' Boolean fields default to False, so a new Tools reads IsDefault = False and Enabled = False
    ''' until a caller sets them.
    ''' </summary>
    Private _IsDefault As Boolean
    Private _Enabled As Boolean
    ''' <summary>
    ''' Double fields default to 0.0 and accept any Double, including negative values, NaN and
    ''' infinities, because no setter below checks a range. Each value is stored and returned
    ''' exactly as assigned.
    ''' </summary>
    Private _VGrooveOffsetA As Double
    Private _VGrooveOffsetR As Double
    Private _BorderDistancesCW As Double
    Private _BorderDistancesCCW As Double
    ''' <summary>
    ''' _Index is a String, not a number, so sorting or comparing tools by it follows string rules
    ''' unless a caller converts it. Under ordinal comparison, for example, "10" sorts before "9".
    ''' </summary>
    Private _Index As String
    Private _OvercutActivationHeight As Double
    Private _StopAnticipatoOvercut As Double
    Private _RoxyZCorrection As Double
    Private _ZeroBlade As Double
    Private _KResizingDiritto As Double
    Private _KResizingRovescio As Double
    ''' <summary>
    ''' Each Start field here has a matching End field, and nothing in this class keeps them in
    ''' order. Start may exceed End or equal it, so callers must not assume a relationship between
    ''' the two.
    ''' </summary>
    Private _CorrectionStart As Double
    Private _CorrectionEnd As Double
    ''' <summary>
    ''' The CW and CCW start/end values are four separate fields. Setting one direction never copies
    ''' to the other, so a caller wanting both directions alike must assign both.
    ''' </summary>
    Private _CorrectionStartVGCW As Double
    Private _CorrectionEndVGCW As Double
    Private _CorrectionStartVGCCW As Double
    Private _CorrectionEndVGCCW As Double
    Private _OffsetX As Double
    Private _OffsetY As Double
    Private _ReverseCut As Boolean
    Private _TopSideCut As Boolean
    Private _IsBase As Boolean
    Private _CanCutExternal As Boolean
    ''' <summary>
    ''' _CutOrder, like _PenCode and _RaggioMINValue, is an Integer. With Option Strict Off,
    ''' assigning a Double to its property rounds half to even (2.5 becomes 2, 3.5 becomes 4). A
    ''' value outside the Int32 range throws OverflowException at the assignment.
    ''' </summary>
    Private _CutOrder As Integer
    Private _CuttingAngle As Double
    Private _OpenAngleCorrection As Double
    Private _TipCorrection As Double
    Private _InvertCutFaceDown As Boolean
    Private _InvertCutFaceUp As Boolean
    Private _TangenzaAuto As Boolean
    Private _BladeOff As Boolean
    Private _WaitToolDown As Double
    Private _HeadsBlockUp As Boolean
    Private _FixedSpeed As Double
    Private _FixedAccel As Double
    Private _ToolCorrectionStart As Double
    Private _ToolCorrectionEnd As Double
    Private _ToolCorrectionStartBevelSide As Double
    Private _ToolCorrectionEndBevelSide As Double
    Private _DefaultOutside As Boolean
    Private _BladeAdjustMessage As Boolean
    Private _Z_BladeChangePosition As Double
    Private _UIExternalResize As Double
    Private _RelativeExternalResize As Double
    Private _PenCode As Integer
    Private _RecutAtEnd As Double
    Private _CorrectionStartReverseCut As Double
    Private _CorrectionEndReverseCut As Double
    Private _OpenAngleCorrectionEnd As Double
    Private _OpenAngleCorrectionRevC As Double
    Private _OpenAngleCorrectionEndRevC As Double
    Private _VCutOffset As Double
    Private _CalibrationThickness As Double
    ''' <summary>
    ''' _RaggioMINValue and the Boolean _UsaMachineRaggioMinValue are stored independently. The
    ''' integer keeps whatever was assigned regardless of the flag's state, and changing the flag
    ''' does not reset it.
    ''' </summary>
    Private _RaggioMINValue As Integer
    Private _OscillatingMode As Boolean
    ''' <summary>
    ''' _RoxyZCorrection2 is a separate field from _RoxyZCorrection; neither is derived from or
    ''' updated by the other.
    ''' </summary>
    Private _RoxyZCorrection2 As Double
    Private _ZeroHeadDepth As Double
    Private _BitCode As String
    Private _ExternalAdjustmentX As Double
    Private _ExternalAdjustmentY As Double
    Private _Tempo_Attesa_Lama_Bassa As Double
    Private _Tempo_Attesa_Lama_Bassa_Corners As Double
    Private _Tempo_Attesa_Lama_Alta As Double
    Private _HeadOff As Boolean
    Private _DefaultSideCut As String
    Private _IgnoreHeadDepthMessage As Boolean
    Private _EntrataLama As String
    Private _BladeAngle As Double
    ''' <summary>
    ''' The accented letter is valid in a Visual Basic identifier. The source encoding must keep it
    ''' intact so that this name and every caller's spelling of AlertProfondità stay identical.
    ''' </summary>
    Private _AlertProfondità As Boolean
    Private _FixedSpeedZ As Double
    Private _UsaMachineRaggioMinValue As Boolean
    Private _Tastatore As Boolean

    Private _GestioneQuoteLavoroAria As Boolean
    ''' <summary>
    ''' _ComandoAccensione and _ComandoSpegnimento are the only fields with an initializer, so on a
    ''' new instance their properties return an empty String rather than Nothing. A caller can still
    ''' store Nothing through the setter, after which these two behave like the other strings.
    ''' </summary>
    Private _ComandoAccensione As String = ""
    Private _ComandoSpegnimento As String = ""
    Private _VacuumNeeded As Boolean
    Private _AspiratorNeeded As Boolean
    Private _CanBeSetAsFixedTool As Boolean
    ''' <summary>
    ''' The five SAFE_ speed fields are independent Doubles that start at 0. Nothing here clamps one
    ''' against another or against _FixedSpeed and _FixedSpeedZ.
    ''' </summary>
    Private _SAFE_BreakthroughSpeed As Double
    Private _SAFE_StraightLineSpeed As Double
    Private _SAFE_RadialSpeed As Double
    Private _SAFE_DiagonalSpeed As Double
    Private _SAFE_RotationSpeed As Double
    Private _CoilMode As Boolean
    Private _ToolColor As String
    ''' <summary>
    ''' The Blade2 offsets are kept apart from _OffsetX and _OffsetY, and _Bilama does not gate
    ''' them. OffsetX_Blade2 returns its stored value whether Bilama is True or False.
    ''' </summary>
    Private _OffsetX_Blade2 As Double
    Private _OffsetY_Blade2 As Double
    Private _Bilama As Boolean
    ''' <summary>
    ''' The three probe offsets are separate Doubles, and _Tastatore does not gate them. They keep
    ''' their values while the flag is False.
    ''' </summary>
    Private _TouchingProbeOffset_X As Double
    Private _TouchingProbeOffset_Y As Double
    Private _TouchingProbeOffset_Z As Double

    ''' <summary>
    ''' Every property from here on is a pass-through: Get returns the backing field and Set assigns
    ''' value with no conversion, event or side effect. Reading right after writing gives exactly
    ''' what was written; for example, setting OpenAngleCorrection to -0.25 reads back -0.25.
    ''' </summary>
    Public Property OpenAngleCorrection() As Double
        Get
            Return _OpenAngleCorrection
        End Get
        Set(ByVal value As Double)
            _OpenAngleCorrection = value
        End Set
    End Property
    Public Property TipCorrection() As Double
        Get
            Return _TipCorrection
        End Get
        Set(ByVal value As Double)
            _TipCorrection = value
        End Set
    End Property
    Public Property InvertCutFaceDown() As Boolean
        Get
            Return _InvertCutFaceDown
        End Get
        Set(ByVal value As Boolean)
            _InvertCutFaceDown = value
        End Set
    End Property
    Public Property InvertCutFaceUp() As Boolean
        Get
            Return _InvertCutFaceUp
        End Get
        Set(ByVal value As Boolean)
            _InvertCutFaceUp = value
        End Set
    End Property
    Public Property TangenzaAuto() As Boolean
        Get
            Return _TangenzaAuto
        End Get
        Set(ByVal value As Boolean)
            _TangenzaAuto = value
        End Set
    End Property
    Public Property BladeOff() As Boolean
        Get
            Return _BladeOff
        End Get
        Set(ByVal value As Boolean)
            _BladeOff = value
        End Set
    End Property
    Public Property WaitToolDown() As Double
        Get
            Return _WaitToolDown
        End Get
        Set(ByVal value As Double)
            _WaitToolDown = value
        End Set
    End Property
    Public Property HeadsBlockUp() As Boolean
        Get
            Return _HeadsBlockUp
        End Get
        Set(ByVal value As Boolean)
            _HeadsBlockUp = value
        End Set
    End Property
    Public Property FixedSpeed() As Double
        Get
            Return _FixedSpeed
        End Get
        Set(ByVal value As Double)
            _FixedSpeed = value
        End Set
    End Property
    Public Property FixedAccel() As Double
        Get
            Return _FixedAccel
        End Get
        Set(ByVal value As Double)
            _FixedAccel = value
        End Set
    End Property
    ''' <summary>
    ''' The four ToolCorrection values are stored apart. Setting ToolCorrectionStart does not update
    ''' ToolCorrectionStartBevelSide, and the End values are likewise independent of the Start
    ''' values.
    ''' </summary>
    Public Property ToolCorrectionStart() As Double
        Get
            Return _ToolCorrectionStart
        End Get
        Set(ByVal value As Double)
            _ToolCorrectionStart = value
        End Set
    End Property
    Public Property ToolCorrectionEnd() As Double
        Get
            Return _ToolCorrectionEnd
        End Get
        Set(ByVal value As Double)
            _ToolCorrectionEnd = value
        End Set
    End Property
    Public Property ToolCorrectionStartBevelSide() As Double
        Get
            Return _ToolCorrectionStartBevelSide
        End Get
        Set(ByVal value As Double)
            _ToolCorrectionStartBevelSide = value
        End Set
    End Property
    Public Property ToolCorrectionEndBevelSide() As Double
        Get
            Return _ToolCorrectionEndBevelSide
        End Get
        Set(ByVal value As Double)
            _ToolCorrectionEndBevelSide = value
        End Set
    End Property
    Public Property DefaultOutside() As Boolean
        Get
            Return _DefaultOutside
        End Get
        Set(ByVal value As Boolean)
            _DefaultOutside = value
        End Set
    End Property
    Public Property BladeAdjustMessage() As Boolean
        Get
            Return _BladeAdjustMessage
        End Get
        Set(ByVal value As Boolean)
            _BladeAdjustMessage = value
        End Set
    End Property
    Public Property Z_BladeChangePosition() As Double
        Get
            Return _Z_BladeChangePosition
        End Get
        Set(ByVal value As Double)
            _Z_BladeChangePosition = value
        End Set
    End Property
    ''' <summary>
    ''' UIExternalResize and RelativeExternalResize are two stored Doubles; neither is computed from
    ''' the other, so changing one leaves the other as last assigned.
    ''' </summary>
    Public Property UIExternalResize() As Double
        Get
            Return _UIExternalResize
        End Get
        Set(ByVal value As Double)
            _UIExternalResize = value
        End Set
    End Property
    Public Property RelativeExternalResize() As Double
        Get
            Return _RelativeExternalResize
        End Get
        Set(ByVal value As Double)
            _RelativeExternalResize = value
        End Set
    End Property
    ''' <summary>
    ''' Any Int32, negative or zero included, is kept as given; no range or set of allowed codes is
    ''' checked here.
    ''' </summary>
    Public Property PenCode() As Integer
        Get
            Return _PenCode
        End Get
        Set(ByVal value As Integer)
            _PenCode = value
        End Set
    End Property
    Public Property RecutAtEnd() As Double
        Get
            Return _RecutAtEnd
        End Get
        Set(ByVal value As Double)
            _RecutAtEnd = value
        End Set
    End Property
    Public Property CorrectionStartReverseCut() As Double
        Get
            Return _CorrectionStartReverseCut
        End Get
        Set(ByVal value As Double)
            _CorrectionStartReverseCut = value
        End Set
    End Property
    Public Property CorrectionEndReverseCut() As Double
        Get
            Return _CorrectionEndReverseCut
        End Get
        Set(ByVal value As Double)
            _CorrectionEndReverseCut = value
        End Set
    End Property
    ''' <summary>
    ''' OpenAngleCorrectionEnd, OpenAngleCorrectionRevC and OpenAngleCorrectionEndRevC are not
    ''' derived from OpenAngleCorrection. A caller that wants them to match must set each one
    ''' explicitly.
    ''' </summary>
    Public Property OpenAngleCorrectionEnd() As Double
        Get
            Return _OpenAngleCorrectionEnd
        End Get
        Set(ByVal value As Double)
            _OpenAngleCorrectionEnd = value
        End Set
    End Property
    Public Property OpenAngleCorrectionRevC() As Double
        Get
            Return _OpenAngleCorrectionRevC
        End Get
        Set(ByVal value As Double)
            _OpenAngleCorrectionRevC = value
        End Set
    End Property
    Public Property OpenAngleCorrectionEndRevC() As Double
        Get
            Return _OpenAngleCorrectionEndRevC
        End Get
        Set(ByVal value As Double)
            _OpenAngleCorrectionEndRevC = value
        End Set
    End Property
    Public Property VCutOffset() As Double
        Get
            Return _VCutOffset
        End Get
        Set(ByVal value As Double)
            _VCutOffset = value
        End Set
    End Property
    Public Property CalibrationThickness() As Double
        Get
            Return _CalibrationThickness
        End Get
        Set(ByVal value As Double)
            _CalibrationThickness = value
        End Set
    End Property
    ''' <summary>
    ''' The Integer is stored without a lower or upper bound. A value of 0 or below is accepted just
    ''' like any positive one.
    ''' </summary>
    Public Property RaggioMINValue() As Integer
        Get
            Return _RaggioMINValue
        End Get
        Set(ByVal value As Integer)
            _RaggioMINValue = value
        End Set
    End Property
    Public Property OscillatingMode() As Boolean
        Get
            Return _OscillatingMode
        End Get
        Set(ByVal value As Boolean)
            _OscillatingMode = value
        End Set
    End Property
    Public Property RoxyZCorrection2() As Double
        Get
            Return _RoxyZCorrection2
        End Get
        Set(ByVal value As Double)
            _RoxyZCorrection2 = value
        End Set
    End Property
    Public Property ZeroHeadDepth() As Double
        Get
            Return _ZeroHeadDepth
        End Get
        Set(ByVal value As Double)
            _ZeroHeadDepth = value
        End Set
    End Property
    ''' <summary>
    ''' BitCode starts as Nothing like the other unset strings, and any text assigned is kept
    ''' unchanged, including an empty String.
    ''' </summary>
    Public Property BitCode() As String
        Get
            Return _BitCode
        End Get
        Set(ByVal value As String)
            _BitCode = value
        End Set
    End Property
    ''' <summary>
    ''' ExternalAdjustmentX and ExternalAdjustmentY are independent of OffsetX, OffsetY and the
    ''' Blade2 offsets. No sum or combination of these is formed in this class.
    ''' </summary>
    Public Property ExternalAdjustmentX() As Double
        Get
            Return _ExternalAdjustmentX
        End Get
        Set(ByVal value As Double)
            _ExternalAdjustmentX = value
        End Set
    End Property
    Public Property ExternalAdjustmentY() As Double
        Get
            Return _ExternalAdjustmentY
        End Get
        Set(ByVal value As Double)
            _ExternalAdjustmentY = value
        End Set
    End Property
    ''' <summary>
    ''' The three Tempo_ values are separate Doubles that start at 0. Assigning one, for example
    ''' Tempo_Attesa_Lama_Bassa = 1.5, leaves Tempo_Attesa_Lama_Bassa_Corners at its own value.
    ''' </summary>
    Public Property Tempo_Attesa_Lama_Bassa() As Double
        Get
            Return _Tempo_Attesa_Lama_Bassa
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Lama_Bassa = value
        End Set
    End Property
    Public Property Tempo_Attesa_Lama_Bassa_Corners() As Double
        Get
            Return _Tempo_Attesa_Lama_Bassa_Corners
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Lama_Bassa_Corners = value
        End Set
    End Property
    Public Property Tempo_Attesa_Lama_Alta() As Double
        Get
            Return _Tempo_Attesa_Lama_Alta
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Lama_Alta = value
        End Set
    End Property
    Public Property HeadOff() As Boolean
        Get
            Return _HeadOff
        End Get
        Set(ByVal value As Boolean)
            _HeadOff = value
        End Set
    End Property
    ''' <summary>
    ''' DefaultSideCut takes any String, including Nothing or an empty one, since the setter does
    ''' not restrict it to a fixed set of values.
    ''' </summary>
    Public Property DefaultSideCut() As String
        Get
            Return _DefaultSideCut
        End Get
        Set(ByVal value As String)
            _DefaultSideCut = value
        End Set
    End Property
    Public Property IgnoreHeadDepthMessage() As Boolean
        Get
            Return _IgnoreHeadDepthMessage
        End Get
        Set(ByVal value As Boolean)
            _IgnoreHeadDepthMessage = value
        End Set
    End Property
    ''' <summary>
    ''' EntrataLama is a free String like DefaultSideCut, stored and returned exactly as assigned.
    ''' </summary>
    Public Property EntrataLama() As String
        Get
            Return _EntrataLama
        End Get
        Set(ByVal value As String)
            _EntrataLama = value
        End Set
    End Property
    Public Property BladeAngle() As Double
        Get
            Return _BladeAngle
        End Get
        Set(ByVal value As Double)
            _BladeAngle = value
        End Set
    End Property
    Public Property AlertProfondità() As Boolean
        Get
            Return _AlertProfondità
        End Get
        Set(ByVal value As Boolean)
            _AlertProfondità = value
        End Set
    End Property
    Public Property FixedSpeedZ() As Double
        Get
            Return _FixedSpeedZ
        End Get
        Set(ByVal value As Double)
            _FixedSpeedZ = value
        End Set
    End Property
    Public Property UsaMachineRaggioMinValue() As Boolean
        Get
            Return _UsaMachineRaggioMinValue
        End Get
        Set(ByVal value As Boolean)
            _UsaMachineRaggioMinValue = value
        End Set
    End Property
    Public Property Tastatore() As Boolean
        Get
            Return _Tastatore
        End Get
        Set(ByVal value As Boolean)
            _Tastatore = value
        End Set
    End Property

    Public Property GestioneQuoteLavoroAria() As Boolean
        Get
            Return _GestioneQuoteLavoroAria
        End Get
        Set(ByVal value As Boolean)
            _GestioneQuoteLavoroAria = value
        End Set
    End Property
    ''' <summary>
    ''' On a new instance this returns an empty String because of the field initializer;
    ''' ComandoSpegnimento behaves the same way.
    ''' </summary>
    Public Property ComandoAccensione() As String
        Get
            Return _ComandoAccensione
        End Get
        Set(ByVal value As String)
            _ComandoAccensione = value
        End Set
    End Property
    Public Property ComandoSpegnimento() As String
        Get
            Return _ComandoSpegnimento
        End Get
        Set(ByVal value As String)
            _ComandoSpegnimento = value
        End Set
    End Property
    Public Property VacuumNeeded() As Boolean
        Get
            Return _VacuumNeeded
        End Get
        Set(ByVal value As Boolean)
            _VacuumNeeded = value
        End Set
    End Property
    Public Property AspiratorNeeded() As Boolean
        Get
            Return _AspiratorNeeded
        End Get
        Set(ByVal value As Boolean)
            _AspiratorNeeded = value
        End Set
    End Property
    Public Property CanBeSetAsFixedTool() As Boolean
        Get
            Return _CanBeSetAsFixedTool
        End Get
        Set(ByVal value As Boolean)
            _CanBeSetAsFixedTool = value
        End Set
    End Property
    Public Property SAFE_BreakthroughSpeed() As Double
        Get
            Return _SAFE_BreakthroughSpeed
        End Get
        Set(ByVal value As Double)
            _SAFE_BreakthroughSpeed = value
        End Set
    End Property
    Public Property SAFE_StraightLineSpeed() As Double
        Get
            Return _SAFE_StraightLineSpeed
        End Get
        Set(ByVal value As Double)
            _SAFE_StraightLineSpeed = value
        End Set
    End Property
    Public Property SAFE_RadialSpeed() As Double
        Get
            Return _SAFE_RadialSpeed
        End Get
        Set(ByVal value As Double)
            _SAFE_RadialSpeed = value
        End Set
    End Property
    Public Property SAFE_DiagonalSpeed() As Double
        Get
            Return _SAFE_DiagonalSpeed
        End Get
        Set(ByVal value As Double)
            _SAFE_DiagonalSpeed = value
        End Set
    End Property
    Public Property SAFE_RotationSpeed() As Double
        Get
            Return _SAFE_RotationSpeed
        End Get
        Set(ByVal value As Double)
            _SAFE_RotationSpeed = value
        End Set
    End Property
    Public Property CoilMode() As Boolean
        Get
            Return _CoilMode
        End Get
        Set(ByVal value As Boolean)
            _CoilMode = value
        End Set
    End Property
    Public Property ToolColor() As String
        Get
            Return _ToolColor
        End Get
        Set(ByVal value As String)
            _ToolColor = value
        End Set
    End Property
    Public Property OffsetX_Blade2() As Double
        Get
            Return _OffsetX_Blade2
        End Get
        Set(ByVal value As Double)
            _OffsetX_Blade2 = value
        End Set
    End Property
    Public Property OffsetY_Blade2() As Double
        Get
            Return _OffsetY_Blade2
        End Get
        Set(ByVal value As Double)
            _OffsetY_Blade2 = value
        End Set
    End Property
    ''' <summary>
    ''' Bilama only stores the flag. It does not switch which offsets the other properties return.
    ''' </summary>
    Public Property Bilama() As Boolean
        Get
            Return _Bilama
        End Get
        Set(ByVal value As Boolean)
            _Bilama = value
        End Set
    End Property
    Public Property TouchingProbeOffset_X() As Double
        Get
            Return _TouchingProbeOffset_X
        End Get
        Set(ByVal value As Double)
            _TouchingProbeOffset_X = value
        End Set
    End Property
    Public Property TouchingProbeOffset_Y() As Double
        Get
            Return _TouchingProbeOffset_Y
        End Get
        Set(ByVal value As Double)
            _TouchingProbeOffset_Y = value
        End Set
    End Property
    Public Property TouchingProbeOffset_Z() As Double
        Get
            Return _TouchingProbeOffset_Z
        End Get
        Set(ByVal value As Double)
            _TouchingProbeOffset_Z = value
        End Set
    End Property
    Public Property CuttingAngle() As Double
        Get
            Return _CuttingAngle
        End Get
        Set(ByVal value As Double)
            _CuttingAngle = value
        End Set
    End Property
    ''' <summary>
    ''' CutOrder values are not checked for uniqueness, because a Tools instance has no view of
    ''' other instances; two tools may hold the same order.
    ''' </summary>
    Public Property CutOrder() As Integer
        Get
            Return _CutOrder
        End Get
        Set(ByVal value As Integer)
            _CutOrder = value
        End Set
    End Property
    Public Property CanCutExternal() As Boolean
        Get
            Return _CanCutExternal
        End Get
        Set(ByVal value As Boolean)
            _CanCutExternal = value
        End Set
    End Property
    Public Property ReverseCut() As Boolean
        Get
            Return _ReverseCut
        End Get
        Set(ByVal value As Boolean)
            _ReverseCut = value
        End Set
    End Property
    Public Property TopSideCut() As Boolean
        Get
            Return _TopSideCut
        End Get
        Set(ByVal value As Boolean)
            _TopSideCut = value
        End Set
    End Property
    Public Property IsBase() As Boolean
        Get
            Return _IsBase
        End Get
        Set(ByVal value As Boolean)
            _IsBase = value
        End Set
    End Property
    ''' <summary>
    ''' ToolCode accepts Nothing, an empty String or a duplicate of another instance's code, since
    ''' the setter performs no check.
    ''' </summary>
    Public Property ToolCode() As String
        Get
            Return _ToolCode
        End Get
        Set(ByVal value As String)
            _ToolCode = value
        End Set
    End Property
    Public Property ToolDescription() As String
        Get
            Return _ToolDescription
        End Get
        Set(ByVal value As String)
            _ToolDescription = value
        End Set
    End Property
    Public Property Icon() As String
        Get
            Return _Icon
        End Get
        Set(ByVal value As String)
            _Icon = value
        End Set
    End Property
    Public Property TypesOfCut() As String
        Get
            Return _TypesOfCut
        End Get
        Set(ByVal value As String)
            _TypesOfCut = value
        End Set
    End Property
    ''' <summary>
    ''' Each instance holds its own IsDefault flag with no link to other instances, so nothing here
    ''' stops several tools from being marked True at once.
    ''' </summary>
    Public Property IsDefault() As Boolean
        Get
            Return _IsDefault
        End Get
        Set(ByVal value As Boolean)
            _IsDefault = value
        End Set
    End Property
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property
    Public Property VGrooveOffsetA() As Double
        Get
            Return _VGrooveOffsetA
        End Get
        Set(ByVal value As Double)
            _VGrooveOffsetA = value
        End Set
    End Property
    Public Property VGrooveOffsetR() As Double
        Get
            Return _VGrooveOffsetR
        End Get
        Set(ByVal value As Double)
            _VGrooveOffsetR = value
        End Set
    End Property
    Public Property BorderDistancesCW() As Double
        Get
            Return _BorderDistancesCW
        End Get
        Set(ByVal value As Double)
            _BorderDistancesCW = value
        End Set
    End Property
    Public Property BorderDistancesCCW() As Double
        Get
            Return _BorderDistancesCCW
        End Get
        Set(ByVal value As Double)
            _BorderDistancesCCW = value
        End Set
    End Property
    ''' <summary>
    ''' Index is exposed as the same String it stores, so comparisons made by callers follow string
    ''' semantics rather than numeric ones.
    ''' </summary>
    Public Property Index() As String
        Get
            Return _Index
        End Get
        Set(ByVal value As String)
            _Index = value
        End Set
    End Property
    Public Property OvercutActivationHeight() As Double
        Get
            Return _OvercutActivationHeight
        End Get
        Set(ByVal value As Double)
            _OvercutActivationHeight = value
        End Set
    End Property
    Public Property StopAnticipatoOvercut() As Double
        Get
            Return _StopAnticipatoOvercut
        End Get
        Set(ByVal value As Double)
            _StopAnticipatoOvercut = value
        End Set
    End Property
    Public Property RoxyZCorrection() As Double
        Get
            Return _RoxyZCorrection
        End Get
        Set(ByVal value As Double)
            _RoxyZCorrection = value
        End Set
    End Property
    Public Property ZeroBlade() As Double
        Get
            Return _ZeroBlade
        End Get
        Set(ByVal value As Double)
            _ZeroBlade = value
        End Set
    End Property
    Public Property KResizingDiritto() As Double
        Get
            Return _KResizingDiritto
        End Get
        Set(ByVal value As Double)
            _KResizingDiritto = value
        End Set
    End Property
    Public Property KResizingRovescio() As Double
        Get
            Return _KResizingRovescio
        End Get
        Set(ByVal value As Double)
            _KResizingRovescio = value
        End Set
    End Property
    Public Property CorrectionStart() As Double
        Get
            Return _CorrectionStart
        End Get
        Set(ByVal value As Double)
            _CorrectionStart = value
        End Set
    End Property
    Public Property CorrectionEnd() As Double
        Get
            Return _CorrectionEnd
        End Get
        Set(ByVal value As Double)
            _CorrectionEnd = value
        End Set
    End Property
    ''' <summary>
    ''' The property is declared as correctionStartVGCW with a lowercase first letter. Visual Basic
    ''' also resolves CorrectionStartVGCW to it, but reflection lookups with default binding flags
    ''' match names case-sensitively and see the lowercase spelling.
    ''' </summary>
    Public Property correctionStartVGCW() As Double
        Get
            Return _CorrectionStartVGCW
        End Get
        Set(ByVal value As Double)
            _CorrectionStartVGCW = value
        End Set
    End Property
    Public Property CorrectionEndVGCW() As Double
        Get
            Return _CorrectionEndVGCW
        End Get
        Set(ByVal value As Double)
            _CorrectionEndVGCW = value
        End Set
    End Property
    Public Property CorrectionStartVGCCW() As Double
        Get
            Return _CorrectionStartVGCCW
        End Get
        Set(ByVal value As Double)
            _CorrectionStartVGCCW = value
        End Set
    End Property
    Public Property CorrectionEndVGCCW() As Double
        Get
            Return _CorrectionEndVGCCW
        End Get
        Set(ByVal value As Double)
            _CorrectionEndVGCCW = value
        End Set
    End Property
    ''' <summary>
    ''' OffsetX and OffsetY are the primary offsets, stored independently of OffsetX_Blade2,
    ''' OffsetY_Blade2 and the external adjustments.
    ''' </summary>
    Public Property OffsetX() As Double
        Get
            Return _OffsetX
        End Get
        Set(ByVal value As Double)
            _OffsetX = value
        End Set
    End Property
    Public Property OffsetY() As Double
        Get
            Return _OffsetY
        End Get
        Set(ByVal value As Double)
            _OffsetY = value
        End Set
    End Property

End Class
End Namespace
