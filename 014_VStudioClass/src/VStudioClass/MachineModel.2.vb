Imports System.Windows

Namespace VStudioClass
Partial Public Class MachineModel

    ''' <summary>
    ''' The value is stored and returned as a 64-bit Long with no range check, so zero or a negative
    ''' number comes back unchanged. Under Option Strict, a Double must be converted before it is
    ''' assigned, and CLng rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Public Property Velocità_G0_Park() As Long
        Get
            Return _Velocità_G0_Park
        End Get
        Set(ByVal value As Long)
            _Velocità_G0_Park = value
        End Set
    End Property

    ''' <summary>
    ''' System.Windows.Point is a structure of two Doubles, so the getter returns a copy. VB rejects
    ''' model.XY_HeadChangePosition.X = 10 at compile time. To move this position, build a new Point
    ''' and assign the whole value.
    ''' </summary>
    Public Property XY_HeadChangePosition() As Point
        Get
            Return _XY_HeadChangePosition
        End Get
        Set(ByVal value As Point)
            _XY_HeadChangePosition = value
        End Set
    End Property

    ''' <summary>
    ''' The Z coordinate is kept apart from the XY Point above, so a full head change position is
    ''' read from two properties. The setter accepts any Double, including NaN and infinities,
    ''' without a check.
    ''' </summary>
    Public Property Z_HeadChangePosition() As Double
        Get
            Return _Z_HeadChangePosition
        End Get
        Set(ByVal value As Double)
            _Z_HeadChangePosition = value
        End Set
    End Property

    ''' <summary>
    ''' This has the same copy behaviour as XY_HeadChangePosition. Changing X or Y on a value read
    ''' from here does not change what is stored, so assign a whole new Point.
    ''' </summary>
    Public Property XY_BladeChangePosition() As Point
        Get
            Return _XY_BladeChangePosition
        End Get
        Set(ByVal value As Point)
            _XY_BladeChangePosition = value
        End Set
    End Property

    ''' <summary>
    ''' StepRatioX, StepRatioY, StepRatioC, StepRatioU and StepRatioV are five independent Doubles.
    ''' Setting one never touches another, so a caller that changes several axes must set each of
    ''' them.
    ''' </summary>
    Public Property StepRatioX() As Double
        Get
            Return _StepRatioX
        End Get
        Set(ByVal value As Double)
            _StepRatioX = value
        End Set
    End Property

    Public Property StepRatioY() As Double
        Get
            Return _StepRatioY
        End Get
        Set(ByVal value As Double)
            _StepRatioY = value
        End Set
    End Property

    Public Property StepRatioC() As Double
        Get
            Return _StepRatioC
        End Get
        Set(ByVal value As Double)
            _StepRatioC = value
        End Set
    End Property

    ''' <summary>
    ''' This is a plain Double with no validation. Negative or zero values are kept exactly as
    ''' assigned.
    ''' </summary>
    Public Property CorrenteCambioUtensile() As Double
        Get
            Return _CorrenteCambioUtensile
        End Get
        Set(ByVal value As Double)
            _CorrenteCambioUtensile = value
        End Set
    End Property

    ''' <summary>
    ''' TolleranzaIncisioni and TolleranzaAperture are separate values, and no order is enforced
    ''' between them. Either one may be larger, zero or negative after a set.
    ''' </summary>
    Public Property TolleranzaIncisioni() As Double
        Get
            Return _TolleranzaIncisioni
        End Get
        Set(ByVal value As Double)
            _TolleranzaIncisioni = value
        End Set
    End Property

    Public Property TolleranzaAperture() As Double
        Get
            Return _TolleranzaAperture
        End Get
        Set(ByVal value As Double)
            _TolleranzaAperture = value
        End Set
    End Property

    Public Property StepRatioU() As Double
        Get
            Return _StepRatioU
        End Get
        Set(ByVal value As Double)
            _StepRatioU = value
        End Set
    End Property

    Public Property StepRatioV() As Double
        Get
            Return _StepRatioV
        End Get
        Set(ByVal value As Double)
            _StepRatioV = value
        End Set
    End Property

    ''' <summary>
    ''' ZeroPezzo holds X and Y in one Point, while X_ZeroPezzoDX and Z_ZeroPezzo are standalone
    ''' Doubles. None of these setters reads or updates the others, so the caller must keep the
    ''' three consistent.
    ''' </summary>
    Public Property ZeroPezzo() As Point
        Get
            Return _ZeroPezzo
        End Get
        Set(ByVal value As Point)
            _ZeroPezzo = value
        End Set
    End Property

    Public Property X_ZeroPezzoDX() As Double
        Get
            Return _X_ZeroPezzoDX
        End Get
        Set(ByVal value As Double)
            _X_ZeroPezzoDX = value
        End Set
    End Property

    Public Property Z_ZeroPezzo() As Double
        Get
            Return _Z_ZeroPezzo
        End Get
        Set(ByVal value As Double)
            _Z_ZeroPezzo = value
        End Set
    End Property

    ''' <summary>
    ''' DistanzaBattutaCW and DistanzaBattutaCCW are two separate Doubles. Setting one leaves the
    ''' other as it was, and no sign or symmetry between them is enforced.
    ''' </summary>
    Public Property DistanzaBattutaCW() As Double
        Get
            Return _DistanzaBattutaCW
        End Get
        Set(ByVal value As Double)
            _DistanzaBattutaCW = value
        End Set
    End Property

    Public Property DistanzaBattutaCCW() As Double
        Get
            Return _DistanzaBattutaCCW
        End Get
        Set(ByVal value As Double)
            _DistanzaBattutaCCW = value
        End Set
    End Property

    ''' <summary>
    ''' System.Windows.Size throws ArgumentException when Width or Height is set negative, so a
    ''' negative size fails in the caller before it reaches this setter. Size.Empty, whose Width and
    ''' Height are negative infinity, can still be stored and returned.
    ''' </summary>
    Public Property Dimensione() As System.Windows.Size
        Get
            Return _Dimensione
        End Get
        Set(ByVal value As System.Windows.Size)
            _Dimensione = value
        End Set
    End Property

    ''' <summary>
    ''' The value is stored as given. Nothing in this class part derives it from, or applies it to,
    ''' ProfonditàIncisione or any Z value.
    ''' </summary>
    Public Property ZeroLama() As Double
        Get
            Return _ZeroLama
        End Get
        Set(ByVal value As Double)
            _ZeroLama = value
        End Set
    End Property

    Public Property ProfonditàIncisione() As Double
        Get
            Return _ProfonditàIncisione
        End Get
        Set(ByVal value As Double)
            _ProfonditàIncisione = value
        End Set
    End Property

    ''' <summary>
    ''' OffsetTesta2 and OffsetCamera are Point structures, so they are copied on read and must be
    ''' replaced whole. An offset of (0, 0) is stored like any other value.
    ''' </summary>
    Public Property OffsetTesta2() As Point
        Get
            Return _OffsetTesta2
        End Get
        Set(ByVal value As Point)
            _OffsetTesta2 = value
        End Set
    End Property

    Public Property OffsetCamera() As Point
        Get
            Return _OffsetCamera
        End Get
        Set(ByVal value As Point)
            _OffsetCamera = value
        End Set
    End Property

    ''' <summary>
    ''' Only whole degrees are stored because this is an Integer. No wrap to a 0 to 359 range is
    ''' applied, so 450 stays 450 rather than becoming 90, and -90 stays negative.
    ''' </summary>
    Public Property GradiRotazioneCamera() As Integer
        Get
            Return _GradiRotazioneCamera
        End Get
        Set(ByVal value As Integer)
            _GradiRotazioneCamera = value
        End Set
    End Property

    ''' <summary>
    ''' There are fifteen Tempo_Attesa properties in this file, and each is a separate Double with
    ''' its own field. No setter copies its value into the matching _Thin or _Impostato variant, so
    ''' each set must be written and read on its own.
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

    Public Property Tempo_Attesa_Testa_Bassa() As Double
        Get
            Return _Tempo_Attesa_Testa_Bassa
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Testa_Bassa = value
        End Set
    End Property

    Public Property Tempo_Attesa_Testa_Alta() As Double
        Get
            Return _Tempo_Attesa_Testa_Alta
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Testa_Alta = value
        End Set
    End Property


    ''' <summary>
    ''' These five _Thin properties match the five above one for one. Code that picks a set by a
    ''' condition can map each name by appending _Thin.
    ''' </summary>
    Public Property Tempo_Attesa_Lama_Bassa_Thin() As Double
        Get
            Return _Tempo_Attesa_Lama_Bassa_Thin
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Lama_Bassa_Thin = value
        End Set
    End Property

    Public Property Tempo_Attesa_Lama_Bassa_Corners_Thin() As Double
        Get
            Return _Tempo_Attesa_Lama_Bassa_Corners_Thin
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Lama_Bassa_Corners_Thin = value
        End Set
    End Property

    Public Property Tempo_Attesa_Lama_Alta_Thin() As Double
        Get
            Return _Tempo_Attesa_Lama_Alta_Thin
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Lama_Alta_Thin = value
        End Set
    End Property

    Public Property Tempo_Attesa_Testa_Bassa_Thin() As Double
        Get
            Return _Tempo_Attesa_Testa_Bassa_Thin
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Testa_Bassa_Thin = value
        End Set
    End Property

    Public Property Tempo_Attesa_Testa_Alta_Thin() As Double
        Get
            Return _Tempo_Attesa_Testa_Alta_Thin
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Testa_Alta_Thin = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands out the live list reference, so Add, Remove or Clear on the result changes
    ''' the model directly. The setter replaces the reference, and assigning Nothing means later
    ''' readers get Nothing instead of the empty list made in Sub New. Duplicate numbers are
    ''' allowed.
    ''' </summary>
    Public Property NumerazioneBloccaggi() As List(Of Integer)
        Get
            Return _NumerazioneBloccaggi
        End Get
        Set(ByVal value As List(Of Integer))
            _NumerazioneBloccaggi = value
        End Set
    End Property

    ''' <summary>
    ''' VelocitàZ is an Integer while Velocità_G0_Park is a Long. Converting a Long above 2147483647
    ''' with CInt to store it here throws OverflowException.
    ''' </summary>
    Public Property VelocitàZ() As Integer
        Get
            Return _VelocitàZ
        End Get
        Set(ByVal value As Integer)
            _VelocitàZ = value
        End Set
    End Property

    ''' <summary>
    ''' The value is kept exactly as assigned. No limits or defaults are applied by this property.
    ''' </summary>
    Public Property DecelerationParmameter() As Double
        Get
            Return _DecelerationParmameter
        End Get
        Set(ByVal value As Double)
            _DecelerationParmameter = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this flag, or any other Boolean in this file, changes nothing else. No setter here
    ''' raises a notification or recomputes another property.
    ''' </summary>
    Public Property RoxyZIndipendenteTesta2() As Boolean
        Get
            Return _RoxyZIndipendenteTesta2
        End Get
        Set(ByVal value As Boolean)
            _RoxyZIndipendenteTesta2 = value
        End Set
    End Property


    Public Property VirtualWAx() As Boolean
        Get
            Return _VirtualWAx
        End Get
        Set(ByVal value As Boolean)
            _VirtualWAx = value
        End Set
    End Property

    ''' <summary>
    ''' This is independent of Z_ZeroPezzo. Neither value is derived from the other, so changing one
    ''' leaves the other as it was.
    ''' </summary>
    Public Property Z_ZeroPezzo_Testa2() As Double
        Get
            Return _Z_ZeroPezzo_Testa2
        End Get
        Set(ByVal value As Double)
            _Z_ZeroPezzo_Testa2 = value
        End Set
    End Property

    ''' <summary>
    ''' This works like NumerazioneBloccaggi: the getter returns the stored reference, so changes to
    ''' the list's items are shared with every holder of that reference.
    ''' </summary>
    Public Property FixedToolsHead() As List(Of Integer)
        Get
            Return _FixedToolsHead
        End Get
        Set(ByVal value As List(Of Integer))
            _FixedToolsHead = value
        End Set
    End Property

    ''' <summary>
    ''' A VB enum property accepts any value of the enum's underlying type through CType, and this
    ''' setter does no check. A number that matches no named member of TipoPomello can therefore be
    ''' stored and read back.
    ''' </summary>
    Public Property PomelloRegolazione() As EnumClass.TipoPomello
        Get
            Return _PomelloRegolazione
        End Get
        Set(ByVal value As EnumClass.TipoPomello)
            _PomelloRegolazione = value
        End Set
    End Property

    Public Property AllowPresetFixedTool() As Boolean
        Get
            Return _AllowPresetFixedTool
        End Get
        Set(ByVal value As Boolean)
            _AllowPresetFixedTool = value
        End Set
    End Property

    Public Property BladeChangeASHeadChange() As Boolean
        Get
            Return _BladeChangeASHeadChange
        End Get
        Set(ByVal value As Boolean)
            _BladeChangeASHeadChange = value
        End Set
    End Property

    Public Property TaTaSuRoxy() As Boolean
        Get
            Return _TaTaSuRoxy
        End Get
        Set(ByVal value As Boolean)
            _TaTaSuRoxy = value
        End Set
    End Property

    Public Property Caricatore() As Boolean
        Get
            Return _Caricatore
        End Get
        Set(ByVal value As Boolean)
            _Caricatore = value
        End Set
    End Property

    Public Property PomelloneMotorizzato() As Boolean
        Get
            Return _PomelloneMotorizzato
        End Get
        Set(ByVal value As Boolean)
            _PomelloneMotorizzato = value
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

    ''' <summary>
    ''' XTastatore and YTastatore are two separate Doubles rather than one Point, unlike ZeroPezzo.
    ''' They are read and replaced one coordinate at a time, with no copy issue.
    ''' </summary>
    Public Property XTastatore() As Double
        Get
            Return _XTastatore
        End Get
        Set(ByVal value As Double)
            _XTastatore = value
        End Set
    End Property

    Public Property YTastatore() As Double
        Get
            Return _YTastatore
        End Get
        Set(ByVal value As Double)
            _YTastatore = value
        End Set
    End Property

    ''' <summary>
    ''' This is a single Double with no link to XTastatore or YTastatore. Applying it to them is
    ''' left to the code that reads these values.
    ''' </summary>
    Public Property OffsetTastatore() As Double
        Get
            Return _OffsetTastatore
        End Get
        Set(ByVal value As Double)
            _OffsetTastatore = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored list reference, so items added through it are seen by every
    ''' reader. Reassigning it drops the list built in Sub New.
    ''' </summary>
    Public Property VirtualSelnovelCommandMask() As List(Of VVCMask)
        Get
            Return _VirtualSelnovelCommandMask
        End Get
        Set(ByVal value As List(Of VVCMask))
            _VirtualSelnovelCommandMask = value
        End Set
    End Property

    Public Property CenterParkPositionOffset() As Double
        Get
            Return _CenterParkPositionOffset
        End Get
        Set(ByVal value As Double)
            _CenterParkPositionOffset = value
        End Set
    End Property

    ''' <summary>
    ''' Connected holds whatever value was last assigned. It is not computed from any connection
    ''' object here.
    ''' </summary>
    Public Property Connected() As Boolean
        Get
            Return _Connected
        End Get
        Set(ByVal value As Boolean)
            _Connected = value
        End Set
    End Property

    ''' <summary>
    ''' lastSpeed is a Long, lastAcc a String and lastRoxyZ a Double. A numeric acceleration must be
    ''' turned into text before it can be stored in lastAcc.
    ''' </summary>
    Public Property lastSpeed() As Long
        Get
            Return _lastSpeed
        End Get
        Set(ByVal value As Long)
            _lastSpeed = value
        End Set
    End Property

    Public Property lastAcc() As String
        Get
            Return _lastAcc
        End Get
        Set(ByVal value As String)
            _lastAcc = value
        End Set
    End Property

    Public Property lastRoxyZ() As Double
        Get
            Return _lastRoxyZ
        End Get
        Set(ByVal value As Double)
            _lastRoxyZ = value
        End Set
    End Property


    ''' <summary>
    ''' These five _Impostato values are kept apart from the plain Tempo_Attesa properties.
    ''' Assigning one does not change its plain counterpart, and the reverse is also true.
    ''' </summary>
    Public Property Tempo_Attesa_Lama_Bassa_Impostato() As Double
        Get
            Return _Tempo_Attesa_Lama_Bassa_Impostato
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Lama_Bassa_Impostato = value
        End Set
    End Property


    Public Property Tempo_Attesa_Lama_Bassa_Impostato_Corners() As Double
        Get
            Return _Tempo_Attesa_Lama_Bassa_Impostato_Corners
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Lama_Bassa_Impostato_Corners = value
        End Set
    End Property

    Public Property Tempo_Attesa_Lama_Alta_Impostato() As Double
        Get
            Return _Tempo_Attesa_Lama_Alta_Impostato
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Lama_Alta_Impostato = value
        End Set
    End Property

    Public Property Tempo_Attesa_Testa_Bassa_Impostato() As Double
        Get
            Return _Tempo_Attesa_Testa_Bassa_Impostato
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Testa_Bassa_Impostato = value
        End Set
    End Property

    Public Property Tempo_Attesa_Testa_Alta_Impostato() As Double
        Get
            Return _Tempo_Attesa_Testa_Alta_Impostato
        End Get
        Set(ByVal value As Double)
            _Tempo_Attesa_Testa_Alta_Impostato = value
        End Set
    End Property


    ''' <summary>
    ''' Matricola is numeric, so leading zeros are not kept: CLng("00123") stores 123, and reading
    ''' it back as text gives "123".
    ''' </summary>
    Public Property Matricola() As Long
        Get
            Return _Matricola
        End Get
        Set(ByVal value As Long)
            _Matricola = value
        End Set
    End Property

    ''' <summary>
    ''' Pause is a plain flag. Setting it only stores the value and does not stop or start anything
    ''' by itself.
    ''' </summary>
    Public Property Pause() As Boolean
        Get
            Return _Pause
        End Get
        Set(ByVal value As Boolean)
            _Pause = value
        End Set
    End Property

    Public Property lastTool() As String
        Get
            Return _lastTool
        End Get
        Set(ByVal value As String)
            _lastTool = value
        End Set
    End Property


    ''' <summary>
    ''' The four last position Doubles are independent. Updating the blade 1 value does not move the
    ''' blade 2 or head values.
    ''' </summary>
    Public Property lastBladePosition1() As Double
        Get
            Return _lastBladePosition1
        End Get
        Set(ByVal value As Double)
            _lastBladePosition1 = value
        End Set
    End Property

    Public Property lastBladePosition2() As Double
        Get
            Return _lastBladePosition2
        End Get
        Set(ByVal value As Double)
            _lastBladePosition2 = value
        End Set
    End Property

    Public Property lastHeadPosition1() As Double
        Get
            Return _lastHeadPosition1
        End Get
        Set(ByVal value As Double)
            _lastHeadPosition1 = value
        End Set
    End Property

    Public Property lastHeadPosition2() As Double
        Get
            Return _lastHeadPosition2
        End Get
        Set(ByVal value As Double)
            _lastHeadPosition2 = value
        End Set
    End Property

    ''' <summary>
    ''' Like PomelloRegolazione, this enum property can hold any underlying number that is passed
    ''' through CType, because the setter does not validate it.
    ''' </summary>
    Public Property Status() As EnumClass.MachineStatus
        Get
            Return _Status
        End Get
        Set(ByVal value As EnumClass.MachineStatus)
            _Status = value
        End Set
    End Property

    ''' <summary>
    ''' Any value of the enum's underlying type can be stored here, whether or not it is a named
    ''' member.
    ''' </summary>
    Public Property LastMessageType() As EnumClass.LastMesageTypeSent
        Get
            Return _LastMessageType
        End Get
        Set(ByVal value As EnumClass.LastMesageTypeSent)
            _LastMessageType = value
        End Set
    End Property

    ''' <summary>
    ''' BILAMA_1_ABBASSA_LAMA_1 and BILAMA_1_ABBASSA_LAMA_2 are two separate Integers that are
    ''' stored unchanged. No range is checked.
    ''' </summary>
    Public Property BILAMA_1_ABBASSA_LAMA_1() As Integer
        Get
            Return _BILAMA_1_ABBASSA_LAMA_1
        End Get
        Set(ByVal value As Integer)
            _BILAMA_1_ABBASSA_LAMA_1 = value
        End Set
    End Property

    Public Property BILAMA_1_ABBASSA_LAMA_2() As Integer
        Get
            Return _BILAMA_1_ABBASSA_LAMA_2
        End Get
        Set(ByVal value As Integer)
            _BILAMA_1_ABBASSA_LAMA_2 = value
        End Set
    End Property

    Public Property GestioneResume() As Boolean
        Get
            Return _GestioneResume
        End Get
        Set(ByVal value As Boolean)
            _GestioneResume = value
        End Set
    End Property

    ''' <summary>
    ''' The six At properties combine two prefixes with three orientations. No lookup by orientation
    ''' exists here, so a caller must pick the matching property itself.
    ''' </summary>
    Public Property At54Vertical() As String
        Get
            Return _At54Vertical
        End Get
        Set(ByVal value As String)
            _At54Vertical = value
        End Set
    End Property


    Public Property At12Vertical() As String
        Get
            Return _At12Vertical
        End Get
        Set(ByVal value As String)
            _At12Vertical = value
        End Set
    End Property

    Public Property At54Horizontal() As String
        Get
            Return _At54Horizontal
        End Get
        Set(ByVal value As String)
            _At54Horizontal = value
        End Set
    End Property

    Public Property At12Horizontal() As String
        Get
            Return _At12Horizontal
        End Get
        Set(ByVal value As String)
            _At12Horizontal = value
        End Set
    End Property


    Public Property At54Oblique() As String
        Get
            Return _At54Oblique
        End Get
        Set(ByVal value As String)
            _At54Oblique = value
        End Set
    End Property

    Public Property At12Oblique() As String
        Get
            Return _At12Oblique
        End Get
        Set(ByVal value As String)
            _At12Oblique = value
        End Set
    End Property

    ''' <summary>
    ''' Only these four collections are created here. FixedToolsHead and every String property start
    ''' as Nothing, so a caller must assign them before reading their members or calling methods on
    ''' them.
    ''' </summary>
    Sub New()

        PosizioneBloccaggi = New List(Of Point)
        ' These two assignments go through the setters above, so each list starts empty. Count is
        ' 0, and a For Each over it runs zero times right after construction.
        NumerazioneBloccaggi = New List(Of Integer)
        VirtualSelnovelCommandMask = New List(Of VVCMask)
        Tool_Head = New List(Of List(Of String))

    End Sub

End Class
End Namespace
