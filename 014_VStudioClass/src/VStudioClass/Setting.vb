Imports System.IO
Namespace VStudioClass
''' <summary>
''' Holds one snapshot of the application settings, which live as child elements of a single
''' Settings element in an XML file. The constructor migrates that file in place and then loads
''' every value. Callers change the public fields and properties, then call WriteToXml to save them
''' back to the same path. Doubles go through Str and Val, Booleans through CBool, most integers
''' through CInt, and most tool codes through Utility.ConvertiToolCode. A new setting must be added
''' in three places (UpdateFileStructure, the constructor and WriteToXml), with its element name
''' spelled the same in each.
''' </summary>
Public Class Setting
    ''' <summary>
    ''' Path of the file this instance was built from. WriteToXml takes both its table layout and
    ''' its output location from this path, so the file must still be readable here when saving.
    ''' </summary>
    Public pathV As String
    ''' <summary>
    ''' The fields from Language down to DefSLFont are never added by the migration. A file that
    ''' lacks any of them fails to load with a missing-column error.
    ''' </summary>
    Public Language As String
    Public UM As String
    ''' <summary>
    ''' Every Double setting here is read with Val and saved with Str, and both use a dot as decimal
    ''' separator whatever the machine culture. A value of 2.5 is stored as " 2.5", because Str adds
    ''' a leading space for non-negative numbers, and Val reads it back as 2.5, skipping the space.
    ''' </summary>
    Public ConvertFactor As Double
    Public FormatString As String
    Public UpDownIncrement As Double
    Public ColorTheme As String
    ''' <summary>
    ''' Boolean settings are read with CBool from the element text, which accepts the words True and
    ''' False in any case as well as numbers. So "false" and "0" both load as False and "1" loads as
    ''' True; the migration writes defaults in both forms.
    ''' </summary>
    Public DynamicOutside As Boolean
    Public SnapToBorder As Boolean
    Public ReferencedLayer As String
    ''' <summary>
    ''' Integer settings like this one are loaded with CInt from the element text and saved by
    ''' assigning the integer directly, which puts its plain digits in the file.
    ''' </summary>
    Public DefaultLayerNumber As Integer
    Public LayerDistances As Double
    ''' <summary>
    ''' The four border values are Doubles that round-trip through Str and Val like ConvertFactor.
    ''' </summary>
    Public TopBorder As Double
    Public RightBorder As Double
    Public BottomBorder As Double
    Public LeftBorder As Double
    Public RatioPLTUI As Double
    Public DefaultPasspartoutPath As String
    Public DefaultFigurePath As String
    ''' <summary>
    ''' A blank or whitespace-only value from the file is replaced in memory by a fixed local folder
    ''' at the end of the constructor.
    ''' </summary>
    Public DefaultCornerPath As String
    Public DefaultPLTPath As String
    ''' <summary>
    ''' A blank or whitespace-only value is replaced with "1" when loading. The file changes only on
    ''' the next WriteToXml.
    ''' </summary>
    Public SerialComPort As String
    Public MatCode As String
    Public CuttingSpeedStraightLines As Integer
    Public CuttingSpeedRadialCuts As Integer
    Public CuttingSpeedDiagonalLines As Integer
    ''' <summary>
    ''' Both offsets are Doubles saved with Str and loaded with Val, so negative values keep their
    ''' minus sign and get no leading space.
    ''' </summary>
    Public VGrooveWidthOffsetCW As Double
    Public VGrooveWidthOffsetCCW As Double
    Public SelectionMode As String
    Public DefFontFamily As Integer
    Public TextCutModeInt As Integer
    Public TextCutModeExt As Integer
    Public TextToolInt As String
    Public TextToolExt As String
    Public TextCutInternal As Boolean
    Public DefTTFFont As Integer
    Public DefVFont As Integer
    Public DefSLFont As Integer
    ''' <summary>
    ''' The migration creates this element empty, and the constructor then copies DefaultPLTPath
    ''' into it. After the first save the file holds that path instead of the blank.
    ''' </summary>
    Public BoxPath As String
    Public QuickCutMode As String
    ''' <summary>
    ''' The element key strings in UpdateFileStructure, the constructor and WriteToXml spell this
    ''' name exactly as shown. Any rename must be made in all three, because XML element names are
    ''' matched case-sensitively.
    ''' </summary>
    Public SmarCutExternalMode As String
    Public NestingMode As String
    ''' <summary>
    ''' Added with the value "S" when an older file lacks it, and otherwise kept as the raw string
    ''' from the file.
    ''' </summary>
    Public StackedAutocicle As String
    Public LeaveItClamped As Boolean
    Public BottomUp As Boolean
    Public CutExternal As Boolean
    Public ExternalAutocicleAtEnd As Boolean
    Public ShowPelLabel As Boolean
    ''' <summary>
    ''' MultipleW, MultipleH and MultipleSpace default to "0" on migration and go through Val and
    ''' Str like the other Doubles. A blank element would also load as 0, because Val returns 0 for
    ''' empty text.
    ''' </summary>
    Public MultipleW As Double
    Public MultipleH As Double
    Public MultipleSpace As Double
    Public AutoEnter As Boolean
    Public AutoZIndex As Boolean
    Public ReversedLayer As Boolean
    Public SmartCutOnlyPadMode As Boolean
    ''' <summary>
    ''' The migration seeds 0 when the element is absent.
    ''' </summary>
    Public ProtectionThickness As Double
    Public VXMLAutoDeleteFile As Boolean
    ''' <summary>
    ''' Note the "PAth" casing. The key string must match it in all three places, because the
    ''' migration compares element names with case-sensitive string equality and would otherwise add
    ''' a second, differently cased element.
    ''' </summary>
    Public VXMLDefaultPAth As String
    Public VXMLDeletedDefaultPath As String
    Public SmartCutMaximized As Boolean
    Public LetturaBordi As Boolean
    ''' <summary>
    ''' The migration seeds 100; WriteToXml saves it through Str as " 100".
    ''' </summary>
    Public MaxTransparency As Double
    Public RectStartPoint As Integer
    Public APMode As Boolean
    Public IgnoreHeadDepthMessage As Boolean
    Public AutoEllipseStartPoint As Boolean
    ''' <summary>
    ''' PrimaProfiloLMode, UnioneTracciatiAuto and InvertedVGroove are plain fields like those above
    ''' but are loaded later in the constructor. Where a field is declared has no effect on the
    ''' order in which it is loaded.
    ''' </summary>
    Public PrimaProfiloLMode As Boolean
    Public UnioneTracciatiAuto As Boolean
    Public InvertedVGroove As Boolean
    ''' <summary>
    ''' Each property here is a plain pass-through to the private backing field of the same name
    ''' with a leading underscore. Nothing is validated or converted on get or set, so any
    ''' conversion happens in the constructor before assignment.
    ''' </summary>
    Public Property CutTool As String
        Get
            Return _CutTool
        End Get
        Set(value As String)
            _CutTool = value
        End Set
    End Property
    Public Property HalfCutTool As String
        Get
            Return _HalfCutTool
        End Get
        Set(value As String)
            _HalfCutTool = value
        End Set
    End Property
    Public Property CreasingTool As String
        Get
            Return _CreasingTool
        End Get
        Set(value As String)
            _CreasingTool = value
        End Set
    End Property
    Public Property PerforatingCutTool As String
        Get
            Return _PerforatingCutTool
        End Get
        Set(value As String)
            _PerforatingCutTool = value
        End Set
    End Property
    Public Property OscillatingCutTool As String
        Get
            Return _OscillatingCutTool
        End Get
        Set(value As String)
            _OscillatingCutTool = value
        End Set
    End Property
    Public Property VCutTool As String
        Get
            Return _VCutTool
        End Get
        Set(value As String)
            _VCutTool = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other tool properties, the constructor stores this one exactly as read, without
    ''' passing it through ConvertiToolCode, and WriteToXml saves it unchanged.
    ''' </summary>
    Public Property InnerCutTool As String
        Get
            Return _InnerCutTool
        End Get
        Set(value As String)
            _InnerCutTool = value
        End Set
    End Property
    Public Property DecorTool As String
        Get
            Return _DecorTool
        End Get
        Set(value As String)
            _DecorTool = value
        End Set
    End Property
    Public Property ReverseCutTool As String
        Get
            Return _ReverseCutTool
        End Get
        Set(value As String)
            _ReverseCutTool = value
        End Set
    End Property
    Public Property DebossingTool As String
        Get
            Return _DebossingTool
        End Get
        Set(value As String)
            _DebossingTool = value
        End Set
    End Property
    Public Property VGrooveTool As String
        Get
            Return _VGrooveTool
        End Get
        Set(value As String)
            _VGrooveTool = value
        End Set
    End Property
    Public Property BevelCutTool As String
        Get
            Return _BevelCutTool
        End Get
        Set(value As String)
            _BevelCutTool = value
        End Set
    End Property
    Public Property KissCutTool As String
        Get
            Return _KissCutTool
        End Get
        Set(value As String)
            _KissCutTool = value
        End Set
    End Property
    Public Property DropTool As String
        Get
            Return _DropTool
        End Get
        Set(value As String)
            _DropTool = value
        End Set
    End Property
    ''' <summary>
    ''' Semicolon-separated list of codes. The constructor appends ";11", ";12" and ";13" when the
    ''' text does not already contain each one, so the value in memory and on the next save can be
    ''' longer than what the file held.
    ''' </summary>
    Public Property TypeOfCutOrder As String
        Get
            Return _TypeOfCutOrder
        End Get
        Set(value As String)
            _TypeOfCutOrder = value
        End Set
    End Property
    ''' <summary>
    ''' Kept in the file as an integer. The constructor converts the element text with CInt and an
    ''' implicit conversion to the enum, WriteToXml writes CInt(BackupMode), and the migration seeds
    ''' 0.
    ''' </summary>
    Public Property BackupMode As EnumClass.BackupMode
        Get
            Return _BackupMode
        End Get
        Set(value As EnumClass.BackupMode)
            _BackupMode = value
        End Set
    End Property
    Public Property LanBackupPath As String
        Get
            Return _LanBackupPath
        End Get
        Set(value As String)
            _LanBackupPath = value
        End Set
    End Property
    ''' <summary>
    ''' A blank value is replaced at load with a fixed network folder. The migration creates the
    ''' element blank, so a newly migrated file holds that folder after its first save.
    ''' </summary>
    Public Property LanStandardSettingsPath As String
        Get
            Return _LanStandardSettingsPath
        End Get
        Set(value As String)
            _LanStandardSettingsPath = value
        End Set
    End Property
    Public Property BackupAlertMessage As Boolean
        Get
            Return _BackupAlertMessage
        End Get
        Set(value As Boolean)
            _BackupAlertMessage = value
        End Set
    End Property
    Public Property CustomCornerPath As String
        Get
            Return _CustomCornerPath
        End Get
        Set(value As String)
            _CustomCornerPath = value
        End Set
    End Property
    ''' <summary>
    ''' HExtCutsDirection and VExtCutsDirection are plain integers seeded with 0 by the migration.
    ''' Nothing in this class limits their range.
    ''' </summary>
    Public Property HExtCutsDirection As Integer
        Get
            Return _HExtCutsDirection
        End Get
        Set(value As Integer)
            _HExtCutsDirection = value
        End Set
    End Property
    Public Property VExtCutsDirection As Integer
        Get
            Return _VExtCutsDirection
        End Get
        Set(value As Integer)
            _VExtCutsDirection = value
        End Set
    End Property
    ''' <summary>
    ''' The migration seeds True for FillMode, unlike most flags, which start as False.
    ''' </summary>
    Public Property FillMode As Boolean
        Get
            Return _FillMode
        End Get
        Set(value As Boolean)
            _FillMode = value
        End Set
    End Property
    ''' <summary>
    ''' The migration seeds "-----" when absent; otherwise the value is kept as read.
    ''' </summary>
    Public Property Pos As String
        Get
            Return _Pos
        End Get
        Set(value As String)
            _Pos = value
        End Set
    End Property
    Public Property PosCommonPath As String
        Get
            Return _PosCommonPath
        End Get
        Set(value As String)
            _PosCommonPath = value
        End Set
    End Property
    Public Property HotFolder As String
        Get
            Return _HotFolder
        End Get
        Set(value As String)
            _HotFolder = value
        End Set
    End Property
    ''' <summary>
    ''' Enum kept in the file as its integer value, read with CInt and written with CInt; the
    ''' migration seeds 2.
    ''' </summary>
    Public Property UsaSoloStazione As EnumClass.Stazioni
        Get
            Return _UsaSoloStazione
        End Get
        Set(value As EnumClass.Stazioni)
            _UsaSoloStazione = value
        End Set
    End Property
    Public Property FineLavorazioneOgniPezzo As Boolean
        Get
            Return _FineLavorazioneOgniPezzo
        End Get
        Set(value As Boolean)
            _FineLavorazioneOgniPezzo = value
        End Set
    End Property
    Public Property MessaggiRidotti As Boolean
        Get
            Return _MessaggiRidotti
        End Get
        Set(value As Boolean)
            _MessaggiRidotti = value
        End Set
    End Property
    Public Property IgnoraCuttingGroup As Boolean
        Get
            Return _IgnoraCuttingGroup
        End Get
        Set(value As Boolean)
            _IgnoraCuttingGroup = value
        End Set
    End Property
    ''' <summary>
    ''' Whole-number setting read with CInt and seeded with 0 by the migration.
    ''' </summary>
    Public Property MinutiOFFPompa As Integer
        Get
            Return _MinutiOFFPompa
        End Get
        Set(value As Integer)
            _MinutiOFFPompa = value
        End Set
    End Property
    ''' <summary>
    ''' The "Lenght" spelling is the element name used by every read, write and migration check, so
    ''' it must stay the same in all of them. The migrated default is 50.
    ''' </summary>
    Public Property OvalOvercutLenght As Double
        Get
            Return _OvalOvercutLenght
        End Get
        Set(value As Double)
            _OvalOvercutLenght = value
        End Set
    End Property
    Public Property OpenFileStandard As Boolean
        Get
            Return _OpenFileStandard
        End Get
        Set(value As Boolean)
            _OpenFileStandard = value
        End Set
    End Property
    Public Property DataRecordingPath As String
        Get
            Return _DataRecordingPath
        End Get
        Set(value As String)
            _DataRecordingPath = value
        End Set
    End Property
    Public Property Virtual2Stations As Boolean
        Get
            Return _Virtual2Stations
        End Get
        Set(value As Boolean)
            _Virtual2Stations = value
        End Set
    End Property
    ''' <summary>
    ''' Double that round-trips through Str and Val; the migration seeds 0.
    ''' </summary>
    Public Property ConveyorOffset As Double
        Get
            Return _ConveyorOffset
        End Get
        Set(value As Double)
            _ConveyorOffset = value
        End Set
    End Property
    Public Property InstallationMode As String
        Get
            Return _InstallationMode
        End Get
        Set(value As String)
            _InstallationMode = value
        End Set
    End Property
    Public Property ImportDaBarQRCodeParlante As Boolean
        Get
            Return _ImportDaBarQRCodeParlante
        End Get
        Set(value As Boolean)
            _ImportDaBarQRCodeParlante = value
        End Set
    End Property
    Public Property TraceDefaultPath As String
        Get
            Return _TraceDefaultPath
        End Get
        Set(value As String)
            _TraceDefaultPath = value
        End Set
    End Property
    ''' <summary>
    ''' Read with Val, which returns a Double, and narrowed implicitly into this Integer property. A
    ''' stored "2.5" becomes 2 (ties round to even) and "abc" becomes 0. WriteToXml saves the
    ''' integer directly.
    ''' </summary>
    Public Property AutoSaveDelay As Integer
        Get
            Return _AutoSaveDelay
        End Get
        Set(value As Integer)
            _AutoSaveDelay = value
        End Set
    End Property
    ''' <summary>
    ''' Loaded through Val with the same implicit narrowing as AutoSaveDelay, but saved with Str.
    ''' The file therefore holds values such as " 1" with a leading space, which Val skips when
    ''' reading back.
    ''' </summary>
    Public Property SharingMode As Integer
        Get
            Return _SharingMode
        End Get
        Set(value As Integer)
            _SharingMode = value
        End Set
    End Property
    ''' <summary>
    ''' Plain string, seeded blank by the last migration block.
    ''' </summary>
    Public Property SharingCode As String
        Get
            Return _SharingCode
        End Get
        Set(value As String)
            _SharingCode = value
        End Set
    End Property

    ''' <summary>
    ''' Backing storage for the properties above. The class reads and writes these only through the
    ''' properties.
    ''' </summary>
    Private _CutTool As String
    Private _HalfCutTool As String
    Private _CreasingTool As String
    Private _PerforatingCutTool As String
    Private _OscillatingCutTool As String
    Private _VCutTool As String
    Private _InnerCutTool As String
    Private _DecorTool As String
    Private _ReverseCutTool As String
    Private _DebossingTool As String
    Private _VGrooveTool As String
    Private _BevelCutTool As String
    Private _KissCutTool As String
    Private _DropTool As String
    Private _TypeOfCutOrder As String
    Private _BackupMode As EnumClass.BackupMode
    Private _LanBackupPath As String
    Private _LanStandardSettingsPath As String
    Private _BackupAlertMessage As Boolean
    Private _CustomCornerPath As String
    Private _HExtCutsDirection As Integer
    Private _VExtCutsDirection As Integer
    Private _FillMode As Boolean
    Private _Pos As String
    Private _PosCommonPath As String
    Private _HotFolder As String
    Private _UsaSoloStazione As EnumClass.Stazioni
    Private _FineLavorazioneOgniPezzo As Boolean
    Private _MessaggiRidotti As Boolean
    Private _IgnoraCuttingGroup As Boolean
    Private _MinutiOFFPompa As Integer
    Private _OvalOvercutLenght As Double
    Private _OpenFileStandard As Boolean
    Private _DataRecordingPath As String
    Private _Virtual2Stations As Boolean
    Private _ConveyorOffset As Double
    Private _InstallationMode As String
    Private _ImportDaBarQRCodeParlante As Boolean
    Private _TraceDefaultPath As String
    Private _AutoSaveDelay As Integer
    Private _SharingMode As Integer
    Private _SharingCode As String
    ''' <summary>
    ''' Plain public field declared after the backing fields. It is loaded and saved like the other
    ''' Booleans and seeded False by the migration.
    ''' </summary>
    Public ChiusuraOggettiAuto As Boolean

    ''' <summary>
    ''' Loads the settings from the XML file at path. The argument is never reassigned, so passing
    ''' it ByRef leaves the caller's variable as it was. A malformed file, a missing column or text
    ''' that CBool or CInt cannot convert raises an exception out of the constructor, possibly after
    ''' the migration has already rewritten the file.
    ''' </summary>
    Public Sub New(ByRef path As String)
        ' Must run before ReadXml. It adds each element it checks for, with a default value, and
        ' saves the file, so the Item lookups below find a column for every key it covers. Keys it
        ' does not cover, such as Language or UM, must already be in the file.
        UpdateFileStructure(path)
        pathV = path
        ' ReadXml with no schema infers the layout from the file. The lookups below expect a table
        ' named Settings whose columns are the child element names and whose cells hold the
        ' element text.
        Dim ds As New DataSet
        ds.ReadXml(path)

        ' Every value comes from Rows(0), so if the file produces more than one Settings row, only
        ' the first is loaded.
        Language = CStr(ds.Tables("Settings").Rows(0).Item("Language"))
        UM = CStr(ds.Tables("Settings").Rows(0).Item("UM"))
        ' Val stops at the first character it cannot parse, so "1.5" gives 1.5 but "1,5" gives 1,
        ' and an empty element gives 0 instead of an error.
        ConvertFactor = Val(ds.Tables("Settings").Rows(0).Item("ConvertFactor"))
        FormatString = CStr(ds.Tables("Settings").Rows(0).Item("FormatString"))
        UpDownIncrement = Val(ds.Tables("Settings").Rows(0).Item("UpDownIncrement"))
        ColorTheme = CStr(ds.Tables("Settings").Rows(0).Item("ColorTheme"))
        ' CBool throws InvalidCastException when the text is neither a Boolean word nor a number,
        ' for example "yes".
        DynamicOutside = CBool(ds.Tables("Settings").Rows(0).Item("DynamicOutside"))
        SnapToBorder = CBool(ds.Tables("Settings").Rows(0).Item("SnapToBorder"))
        ReferencedLayer = CStr(ds.Tables("Settings").Rows(0).Item("ReferencedLayer"))
        ' Unlike Val, CInt rounds decimal text and throws InvalidCastException on text that is not
        ' numeric.
        DefaultLayerNumber = CInt(ds.Tables("Settings").Rows(0).Item("DefaultLayerNumber"))
        LayerDistances = Val(ds.Tables("Settings").Rows(0).Item("LayerDistances"))
        TopBorder = Val(ds.Tables("Settings").Rows(0).Item("TopBorder"))
        RightBorder = Val(ds.Tables("Settings").Rows(0).Item("RightBorder"))
        BottomBorder = Val(ds.Tables("Settings").Rows(0).Item("BottomBorder"))
        LeftBorder = Val(ds.Tables("Settings").Rows(0).Item("LeftBorder"))
        RatioPLTUI = Val(ds.Tables("Settings").Rows(0).Item("RatioPLTUI"))
        DefaultPasspartoutPath = CStr(ds.Tables("Settings").Rows(0).Item("DefaultPasspartoutPath"))
        DefaultFigurePath = CStr(ds.Tables("Settings").Rows(0).Item("DefaultFigurePath"))
        DefaultCornerPath = CStr(ds.Tables("Settings").Rows(0).Item("DefaultCornerPath"))
        DefaultPLTPath = CStr(ds.Tables("Settings").Rows(0).Item("DefaultPLTPath"))
        SerialComPort = CStr(ds.Tables("Settings").Rows(0).Item("SerialComPort"))
        MatCode = CStr(ds.Tables("Settings").Rows(0).Item("MatCode"))
        CuttingSpeedStraightLines = CInt(ds.Tables("Settings").Rows(0).Item("CuttingSpeedStraightLines"))
        CuttingSpeedRadialCuts = CInt(ds.Tables("Settings").Rows(0).Item("CuttingSpeedRadialCuts"))
        CuttingSpeedDiagonalLines = CInt(ds.Tables("Settings").Rows(0).Item("CuttingSpeedDiagonalLines"))
        VGrooveWidthOffsetCW = Val(ds.Tables("Settings").Rows(0).Item("VGrooveWidthOffsetCW"))
        VGrooveWidthOffsetCCW = Val(ds.Tables("Settings").Rows(0).Item("VGrooveWidthOffsetCCW"))
        SelectionMode = CStr(ds.Tables("Settings").Rows(0).Item("SelectionMode"))
        DefFontFamily = CInt(ds.Tables("Settings").Rows(0).Item("DefFontFamily"))
        TextCutModeInt = CInt(ds.Tables("Settings").Rows(0).Item("TextCutModeInt"))
        TextCutModeExt = CInt(ds.Tables("Settings").Rows(0).Item("TextCutModeExt"))
        TextCutInternal = CBool(ds.Tables("Settings").Rows(0).Item("TextCutInternal"))
        TextToolInt = CStr(ds.Tables("Settings").Rows(0).Item("TextToolInt"))
        TextToolExt = CStr(ds.Tables("Settings").Rows(0).Item("TextToolExt"))
        DefSLFont = CInt(ds.Tables("Settings").Rows(0).Item("DefSLFont"))
        DefVFont = CInt(ds.Tables("Settings").Rows(0).Item("DefVFont"))
        DefTTFFont = CInt(ds.Tables("Settings").Rows(0).Item("DefTTFFont"))
        BoxPath = CStr(ds.Tables("Settings").Rows(0).Item("BoxPath"))
        ' The fallback reads DefaultPLTPath, so that value must be loaded before this line. Moving
        ' this check above it would copy Nothing into BoxPath.
        If BoxPath = "" Then BoxPath = DefaultPLTPath
        QuickCutMode = CStr(ds.Tables("Settings").Rows(0).Item("QuickCutMode"))
        SmarCutExternalMode = CStr(ds.Tables("Settings").Rows(0).Item("SmarCutExternalMode"))
        NestingMode = CStr(ds.Tables("Settings").Rows(0).Item("NestingMode"))
        StackedAutocicle = CStr(ds.Tables("Settings").Rows(0).Item("StackedAutocicle"))
        LeaveItClamped = CBool(ds.Tables("Settings").Rows(0).Item("LeaveItClamped"))
        BottomUp = CBool(ds.Tables("Settings").Rows(0).Item("BottomUp"))
        CutExternal = CBool(ds.Tables("Settings").Rows(0).Item("CutExternal"))
        ShowPelLabel = CBool(ds.Tables("Settings").Rows(0).Item("ShowPelLabel"))
        MultipleW = Val(ds.Tables("Settings").Rows(0).Item("MultipleW"))
        MultipleH = Val(ds.Tables("Settings").Rows(0).Item("MultipleH"))
        MultipleSpace = Val(ds.Tables("Settings").Rows(0).Item("MultipleSpace"))
        AutoEnter = CBool(ds.Tables("Settings").Rows(0).Item("AutoEnter"))
        ReversedLayer = CBool(ds.Tables("Settings").Rows(0).Item("ReversedLayer"))
        AutoZIndex = CBool(ds.Tables("Settings").Rows(0).Item("AutoZIndex"))
        ProtectionThickness = Val(ds.Tables("Settings").Rows(0).Item("ProtectionThickness"))
        SmartCutOnlyPadMode = CBool(ds.Tables("Settings").Rows(0).Item("SmartCutOnlyPadMode"))
        VXMLAutoDeleteFile = CBool(ds.Tables("Settings").Rows(0).Item("VXMLAutoDeleteFile"))
        VXMLDeletedDefaultPath = CStr(ds.Tables("Settings").Rows(0).Item("VXMLDeletedDefaultPath"))
        VXMLDefaultPAth = CStr(ds.Tables("Settings").Rows(0).Item("VXMLDefaultPAth"))
        SmartCutMaximized = CBool(ds.Tables("Settings").Rows(0).Item("SmartCutMaximized"))
        LetturaBordi = CBool(ds.Tables("Settings").Rows(0).Item("LetturaBordi"))
        MaxTransparency = Val(ds.Tables("Settings").Rows(0).Item("MaxTransparency"))
        RectStartPoint = CInt(ds.Tables("Settings").Rows(0).Item("RectStartPoint"))
        APMode = CBool(ds.Tables("Settings").Rows(0).Item("APMode"))
        IgnoreHeadDepthMessage = CBool(ds.Tables("Settings").Rows(0).Item("IgnoreHeadDepthMessage"))
        AutoEllipseStartPoint = CBool(ds.Tables("Settings").Rows(0).Item("AutoEllipseStartPoint"))
        ' tooling 
        CutTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("CutTool")))
        ' CutTool, on the line above, and these tool settings pass their text through
        ' Utility.ConvertiToolCode and keep its result. WriteToXml saves that result, so after the
        ' first save the file holds the converted codes.
        HalfCutTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("HalfCutTool")))
        CreasingTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("CreasingTool")))
        PerforatingCutTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("PerforatingCutTool")))
        OscillatingCutTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("OscillatingCutTool")))
        VCutTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("VCutTool")))
        ' Stored exactly as read, without ConvertiToolCode.
        InnerCutTool = CStr(ds.Tables("Settings").Rows(0).Item("InnerCutTool"))
        DecorTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("DecorTool")))
        DebossingTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("DebossingTool")))
        ReverseCutTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("ReverseCutTool")))
        VGrooveTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("VGrooveTool")))
        ' The order list is read raw here and extended at the end of the constructor.
        TypeOfCutOrder = CStr(ds.Tables("Settings").Rows(0).Item("TypeOfCutOrder"))
        'backups
        BackupMode = CInt(ds.Tables("Settings").Rows(0).Item("BackupMode"))
        ' BackupMode, on the line above, reaches the enum property through CInt and an implicit
        ' conversion. Any integer in the file is accepted, even one that names no enum member.
        LanBackupPath = CStr(ds.Tables("Settings").Rows(0).Item("LanBackupPath"))
        LanStandardSettingsPath = CStr(ds.Tables("Settings").Rows(0).Item("LanStandardSettingsPath"))
        BackupAlertMessage = CBool(ds.Tables("Settings").Rows(0).Item("BackupAlertMessage"))
        HExtCutsDirection = CInt(ds.Tables("Settings").Rows(0).Item("HExtCutsDirection"))
        VExtCutsDirection = CInt(ds.Tables("Settings").Rows(0).Item("VExtCutsDirection"))
        FillMode = CBool(ds.Tables("Settings").Rows(0).Item("FillMode"))
        PrimaProfiloLMode = CBool(ds.Tables("Settings").Rows(0).Item("PrimaProfiloLMode"))
        ' BevelCutTool, KissCutTool and DropTool are converted the same way as the tools above,
        ' even though they are read further down.
        BevelCutTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("BevelCutTool")))
        Pos = CStr(ds.Tables("Settings").Rows(0).Item("Pos"))
        HotFolder = CStr(ds.Tables("Settings").Rows(0).Item("HotFolder"))
        ' Same integer-to-enum conversion as BackupMode, with no check that the number is a
        ' defined member.
        UsaSoloStazione = CInt(ds.Tables("Settings").Rows(0).Item("UsaSoloStazione"))
        UnioneTracciatiAuto = CBool(ds.Tables("Settings").Rows(0).Item("UnioneTracciatiAuto"))
        IgnoraCuttingGroup = CBool(ds.Tables("Settings").Rows(0).Item("IgnoraCuttingGroup"))
        MessaggiRidotti = CBool(ds.Tables("Settings").Rows(0).Item("MessaggiRidotti"))
        FineLavorazioneOgniPezzo = CBool(ds.Tables("Settings").Rows(0).Item("FineLavorazioneOgniPezzo"))
        MinutiOFFPompa = CInt(ds.Tables("Settings").Rows(0).Item("MinutiOFFPompa"))
        KissCutTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("KissCutTool")))
        DropTool = VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("DropTool")))
        ExternalAutocicleAtEnd = CBool(ds.Tables("Settings").Rows(0).Item("ExternalAutocicleAtEnd"))
        ' Read with Val, so the migrated text "50" arrives as 50.0.
        OvalOvercutLenght = Val(ds.Tables("Settings").Rows(0).Item("OvalOvercutLenght"))
        OpenFileStandard = CBool(ds.Tables("Settings").Rows(0).Item("OpenFileStandard"))
        PosCommonPath = CStr(ds.Tables("Settings").Rows(0).Item("PosCommonPath"))
        InvertedVGroove = CBool(ds.Tables("Settings").Rows(0).Item("InvertedVGroove"))
        DataRecordingPath = CStr(ds.Tables("Settings").Rows(0).Item("DataRecordingPath"))
        Virtual2Stations = CBool(ds.Tables("Settings").Rows(0).Item("Virtual2Stations"))
        ConveyorOffset = Val(ds.Tables("Settings").Rows(0).Item("ConveyorOffset"))
        ' Val returns a Double that is narrowed into the Integer property, so "30" gives 30 and
        ' "2.5" gives 2.
        AutoSaveDelay = Val(ds.Tables("Settings").Rows(0).Item("AutoSaveDelay"))
        TraceDefaultPath = CStr(ds.Tables("Settings").Rows(0).Item("TraceDefaultPath"))
        ImportDaBarQRCodeParlante = CBool(ds.Tables("Settings").Rows(0).Item("ImportDaBarQRCodeParlante"))
        InstallationMode = CStr(ds.Tables("Settings").Rows(0).Item("InstallationMode"))
        ChiusuraOggettiAuto = CBool(ds.Tables("Settings").Rows(0).Item("ChiusuraOggettiAuto"))
        ' Same narrowing as AutoSaveDelay. The text may carry the leading space that Str adds on
        ' save, which Val ignores.
        SharingMode = Val(ds.Tables("Settings").Rows(0).Item("SharingMode"))
        SharingCode = CStr(ds.Tables("Settings").Rows(0).Item("SharingCode"))

        ' Each fallback here replaces only the value in memory, and Trim makes whitespace-only
        ' text count as blank. The file keeps its blank until WriteToXml runs. This one sets a
        ' fixed network share.
        If LanStandardSettingsPath.Trim = "" Then LanStandardSettingsPath = "\\fileserver.example\dati\SHARE\soft_doc\V-Studio\ParametriMacchine\ParametriStandard"
        ' A blank corner path becomes a fixed local folder.
        If DefaultCornerPath.Trim = "" Then DefaultCornerPath = "C:\Selnovel\VStudio\Custom Corners"
        'vecchie keys cut order
        If Not TypeOfCutOrder.Contains("11") Then TypeOfCutOrder = TypeOfCutOrder + ";11"
        ' These checks make sure codes 11, 12 and 13 are in older order lists, appending each
        ' after a semicolon when missing. On the migrated default "2;9;5;3;4;8;7;6;1;0;10", none
        ' of "11", "12" or "13" occurs, so the list becomes "2;9;5;3;4;8;7;6;1;0;10;11;12;13". The
        ' test is a substring match on the whole text, not on whole codes.
        If Not TypeOfCutOrder.Contains("12") Then TypeOfCutOrder = TypeOfCutOrder + ";12"
        If Not TypeOfCutOrder.Contains("13") Then TypeOfCutOrder = TypeOfCutOrder + ";13"
        ' A blank COM port becomes "1"; the replacement reaches the file only on the next
        ' WriteToXml.
        If SerialComPort.Trim = "" Then SerialComPort = "1"
    End Sub

    ''' <summary>
    ''' Saves the current values to pathV by building a new one-row table and overwriting the file.
    ''' Only the layout is read from the existing file, so every column assigned here must already
    ''' exist there, which holds for a file that has passed through UpdateFileStructure. A column
    ''' the file has but that no line here assigns stays empty, and WriteXml leaves it out, so that
    ''' element disappears from the saved file.
    ''' </summary>
    Public Sub WriteToXml()
        Dim ds As New DataSet
        ' ReadXmlSchema takes the table and column layout from the current file without its
        ' values. The saved file therefore has the same element names, in the same column order,
        ' as the file on disk.
        ds.ReadXmlSchema(pathV)
        ' Adds a row with every column empty. Rows(0) below refers to it because the schema-only
        ' DataSet starts with no rows.
        ds.Tables("Settings").Rows.Add() 'prepare the row before modifying
        ds.Tables("Settings").Rows(0).Item("Language") = Language
        ds.Tables("Settings").Rows(0).Item("UM") = UM
        ' Str writes with a dot decimal separator and a leading space for non-negative values, so
        ' 2.5 becomes " 2.5", which is the form Val expects on load.
        ds.Tables("Settings").Rows(0).Item("ConvertFactor") = Str(ConvertFactor)
        ds.Tables("Settings").Rows(0).Item("FormatString") = FormatString
        ds.Tables("Settings").Rows(0).Item("UpDownIncrement") = Str(UpDownIncrement)
        ds.Tables("Settings").Rows(0).Item("ColorTheme") = ColorTheme
        ' Booleans are assigned into a text column and stored as True or False, which CBool reads
        ' back.
        ds.Tables("Settings").Rows(0).Item("DynamicOutside") = DynamicOutside
        ds.Tables("Settings").Rows(0).Item("SnapToBorder") = SnapToBorder
        ds.Tables("Settings").Rows(0).Item("ReferencedLayer") = ReferencedLayer
        ' Integers are stored as plain digits and read back with CInt.
        ds.Tables("Settings").Rows(0).Item("DefaultLayerNumber") = DefaultLayerNumber
        ds.Tables("Settings").Rows(0).Item("LayerDistances") = Str(LayerDistances)
        ds.Tables("Settings").Rows(0).Item("TopBorder") = Str(TopBorder)
        ds.Tables("Settings").Rows(0).Item("RightBorder") = Str(RightBorder)
        ds.Tables("Settings").Rows(0).Item("BottomBorder") = Str(BottomBorder)
        ds.Tables("Settings").Rows(0).Item("LeftBorder") = Str(LeftBorder)
        ds.Tables("Settings").Rows(0).Item("RatioPLTUI") = Str(RatioPLTUI)

        ' Path strings are written as they are, including any fallback the constructor applied.
        ds.Tables("Settings").Rows(0).Item("DefaultPasspartoutPath") = DefaultPasspartoutPath
        ds.Tables("Settings").Rows(0).Item("DefaultFigurePath") = DefaultFigurePath
        ds.Tables("Settings").Rows(0).Item("DefaultCornerPath") = DefaultCornerPath
        ds.Tables("Settings").Rows(0).Item("DefaultPLTPath") = DefaultPLTPath
        ds.Tables("Settings").Rows(0).Item("SerialComPort") = SerialComPort
        ds.Tables("Settings").Rows(0).Item("MatCode") = MatCode
        ds.Tables("Settings").Rows(0).Item("CuttingSpeedStraightLines") = CuttingSpeedStraightLines
        ds.Tables("Settings").Rows(0).Item("CuttingSpeedRadialCuts") = CuttingSpeedRadialCuts
        ds.Tables("Settings").Rows(0).Item("CuttingSpeedDiagonalLines") = CuttingSpeedDiagonalLines
        ds.Tables("Settings").Rows(0).Item("VGrooveWidthOffsetCW") = Str(VGrooveWidthOffsetCW)
        ds.Tables("Settings").Rows(0).Item("VGrooveWidthOffsetCCW") = Str(VGrooveWidthOffsetCCW)
        ds.Tables("Settings").Rows(0).Item("SelectionMode") = SelectionMode
        ds.Tables("Settings").Rows(0).Item("DefFontFamily") = DefFontFamily
        ds.Tables("Settings").Rows(0).Item("TextCutModeInt") = TextCutModeInt
        ds.Tables("Settings").Rows(0).Item("TextCutModeExt") = TextCutModeExt
        ds.Tables("Settings").Rows(0).Item("TextCutInternal") = TextCutInternal
        ds.Tables("Settings").Rows(0).Item("TextToolInt") = TextToolInt
        ds.Tables("Settings").Rows(0).Item("TextToolExt") = TextToolExt
        ds.Tables("Settings").Rows(0).Item("DefSLFont") = DefSLFont
        ds.Tables("Settings").Rows(0).Item("DefVFont") = DefVFont
        ds.Tables("Settings").Rows(0).Item("DefTTFFont") = DefTTFFont

        ' Saves BoxPath together with its DefaultPLTPath fallback, so from here on the file no
        ' longer holds the blank left by the migration.
        ds.Tables("Settings").Rows(0).Item("BoxPath") = BoxPath
        ds.Tables("Settings").Rows(0).Item("QuickCutMode") = QuickCutMode
        ds.Tables("Settings").Rows(0).Item("SmarCutExternalMode") = SmarCutExternalMode
        ds.Tables("Settings").Rows(0).Item("NestingMode") = NestingMode
        ds.Tables("Settings").Rows(0).Item("StackedAutocicle") = StackedAutocicle
        ds.Tables("Settings").Rows(0).Item("LeaveItClamped") = LeaveItClamped
        ds.Tables("Settings").Rows(0).Item("BottomUp") = BottomUp
        ds.Tables("Settings").Rows(0).Item("CutExternal") = CutExternal
        ds.Tables("Settings").Rows(0).Item("ShowPelLabel") = ShowPelLabel
        ds.Tables("Settings").Rows(0).Item("MultipleW") = Str(MultipleW)
        ds.Tables("Settings").Rows(0).Item("MultipleH") = Str(MultipleH)
        ds.Tables("Settings").Rows(0).Item("MultipleSpace") = Str(MultipleSpace)
        ds.Tables("Settings").Rows(0).Item("AutoEnter") = AutoEnter
        ds.Tables("Settings").Rows(0).Item("ReversedLayer") = ReversedLayer
        ds.Tables("Settings").Rows(0).Item("AutoZIndex") = AutoZIndex
        ds.Tables("Settings").Rows(0).Item("ProtectionThickness") = Str(ProtectionThickness)
        ds.Tables("Settings").Rows(0).Item("SmartCutOnlyPadMode") = SmartCutOnlyPadMode
        ds.Tables("Settings").Rows(0).Item("VXMLAutoDeleteFile") = VXMLAutoDeleteFile
        ds.Tables("Settings").Rows(0).Item("VXMLDeletedDefaultPath") = VXMLDeletedDefaultPath
        ds.Tables("Settings").Rows(0).Item("VXMLDefaultPAth") = VXMLDefaultPAth
        ds.Tables("Settings").Rows(0).Item("SmartCutMaximized") = SmartCutMaximized
        ds.Tables("Settings").Rows(0).Item("LetturaBordi") = LetturaBordi
        ds.Tables("Settings").Rows(0).Item("MaxTransparency") = Str(MaxTransparency)
        ds.Tables("Settings").Rows(0).Item("RectStartPoint") = RectStartPoint
        ds.Tables("Settings").Rows(0).Item("APMode") = APMode
        ds.Tables("Settings").Rows(0).Item("IgnoreHeadDepthMessage") = IgnoreHeadDepthMessage
        ds.Tables("Settings").Rows(0).Item("AutoEllipseStartPoint") = AutoEllipseStartPoint
        'tooling
        ds.Tables("Settings").Rows(0).Item("CutTool") = CutTool
        ' Tool settings are saved as held in memory, after ConvertiToolCode ran on load. The raw
        ' text that was in the file before is not kept.
        ds.Tables("Settings").Rows(0).Item("HalfCutTool") = HalfCutTool
        ds.Tables("Settings").Rows(0).Item("CreasingTool") = CreasingTool
        ds.Tables("Settings").Rows(0).Item("PerforatingCutTool") = PerforatingCutTool
        ds.Tables("Settings").Rows(0).Item("OscillatingCutTool") = OscillatingCutTool
        ds.Tables("Settings").Rows(0).Item("VCutTool") = VCutTool
        ' Written as read, because this tool was never converted.
        ds.Tables("Settings").Rows(0).Item("InnerCutTool") = InnerCutTool
        ds.Tables("Settings").Rows(0).Item("DecorTool") = DecorTool
        ds.Tables("Settings").Rows(0).Item("DebossingTool") = DebossingTool
        ds.Tables("Settings").Rows(0).Item("ReverseCutTool") = ReverseCutTool
        ds.Tables("Settings").Rows(0).Item("VGrooveTool") = VGrooveTool
        ' Saves the order list including any 11, 12 and 13 appended at load.
        ds.Tables("Settings").Rows(0).Item("TypeOfCutOrder") = TypeOfCutOrder
        'backups
        ds.Tables("Settings").Rows(0).Item("BackupMode") = CInt(BackupMode)
        ' BackupMode, on the line above, is written as its integer value, the same form the
        ' constructor reads.
        ds.Tables("Settings").Rows(0).Item("LanBackupPath") = LanBackupPath
        ds.Tables("Settings").Rows(0).Item("LanStandardSettingsPath") = LanStandardSettingsPath
        ds.Tables("Settings").Rows(0).Item("BackupAlertMessage") = BackupAlertMessage
        ds.Tables("Settings").Rows(0).Item("HExtCutsDirection") = HExtCutsDirection
        ds.Tables("Settings").Rows(0).Item("VExtCutsDirection") = VExtCutsDirection
        ds.Tables("Settings").Rows(0).Item("FillMode") = FillMode
        ds.Tables("Settings").Rows(0).Item("PrimaProfiloLMode") = PrimaProfiloLMode
        ds.Tables("Settings").Rows(0).Item("BevelCutTool") = BevelCutTool
        ds.Tables("Settings").Rows(0).Item("Pos") = Pos
        ds.Tables("Settings").Rows(0).Item("HotFolder") = HotFolder
        ' The enum is saved as its integer, matching the CInt read in the constructor.
        ds.Tables("Settings").Rows(0).Item("UsaSoloStazione") = CInt(UsaSoloStazione)
        ds.Tables("Settings").Rows(0).Item("UnioneTracciatiAuto") = UnioneTracciatiAuto
        ds.Tables("Settings").Rows(0).Item("IgnoraCuttingGroup") = IgnoraCuttingGroup
        ds.Tables("Settings").Rows(0).Item("MessaggiRidotti") = MessaggiRidotti
        ds.Tables("Settings").Rows(0).Item("FineLavorazioneOgniPezzo") = FineLavorazioneOgniPezzo
        ds.Tables("Settings").Rows(0).Item("MinutiOFFPompa") = MinutiOFFPompa
        ds.Tables("Settings").Rows(0).Item("KissCutTool") = KissCutTool
        ds.Tables("Settings").Rows(0).Item("DropTool") = DropTool
        ds.Tables("Settings").Rows(0).Item("ExternalAutocicleAtEnd") = ExternalAutocicleAtEnd
        ' Double saved through Str, so the migrated 50 becomes " 50".
        ds.Tables("Settings").Rows(0).Item("OvalOvercutLenght") = Str(OvalOvercutLenght)
        ds.Tables("Settings").Rows(0).Item("OpenFileStandard") = OpenFileStandard
        ds.Tables("Settings").Rows(0).Item("InvertedVGroove") = InvertedVGroove
        ds.Tables("Settings").Rows(0).Item("PosCommonPath") = PosCommonPath
        ds.Tables("Settings").Rows(0).Item("DataRecordingPath") = DataRecordingPath
        ds.Tables("Settings").Rows(0).Item("Virtual2Stations") = Virtual2Stations
        ds.Tables("Settings").Rows(0).Item("ConveyorOffset") = Str(ConveyorOffset)
        ds.Tables("Settings").Rows(0).Item("ImportDaBarQRCodeParlante") = ImportDaBarQRCodeParlante
        ' Saved without Str, so the integer is stored as plain digits; Val loads either form.
        ds.Tables("Settings").Rows(0).Item("AutoSaveDelay") = AutoSaveDelay
        ds.Tables("Settings").Rows(0).Item("TraceDefaultPath") = TraceDefaultPath
        ds.Tables("Settings").Rows(0).Item("InstallationMode") = InstallationMode
        ds.Tables("Settings").Rows(0).Item("ChiusuraOggettiAuto") = ChiusuraOggettiAuto
        ' Saved through Str, which gives text such as " 0"; Val skips the space on the next load.
        ds.Tables("Settings").Rows(0).Item("SharingMode") = Str(SharingMode)
        ds.Tables("Settings").Rows(0).Item("SharingCode") = SharingCode
        ' Replaces the whole file at pathV. Nothing from the previous content survives except what
        ' was assigned above.
        ds.WriteXml(pathV)
    End Sub


    ''' <summary>
    ''' Migrates the XML file at path by adding each setting element that older files lack, with a
    ''' fixed default value, under every Settings element in the document. Each key gets its own
    ''' block with the same shape: scan the direct children by name, and only when none matches, add
    ''' the element with SetElementValue. Values that are already present are left unchanged, and
    ''' the file is saved only if at least one element was added.
    ''' </summary>
    Public Sub UpdateFileStructure(ByVal path As String)
        ' Set by any block that adds an element; it decides whether the document is written back.
        Dim changeMade As Boolean = False
        ' XDocument.Load throws if the file is missing or is not well-formed XML, and that
        ' exception also ends the constructor.
        Dim xdoc As XDocument = XDocument.Load(path)
        'adding StackedAutocicle
        For Each el As XElement In xdoc.Descendants("Settings")
            ' Reset to False for each Settings element because it is declared with an initializer
            ' inside the loop. True means the element is already present.
            Dim tempFlag As Boolean = False
            ' Only direct children are checked, so a matching element nested deeper does not count
            ' as present. The scan continues after a match, which does not change the result.
            For Each x As XElement In el.Elements
                If x.Name.ToString = "StackedAutocicle" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' SetElementValue adds a child named StackedAutocicle holding "S" at the end of
                ' the Settings element. Element order does not matter to the DataSet read that
                ' follows.
                el.SetElementValue("StackedAutocicle", "S")
            Else
                tempFlag = False
            End If
        Next
        'adding LeaveItClamped
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "LeaveItClamped" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Defaults given as the string "0" load as False through CBool, the same as
                ' defaults given as the Boolean False.
                el.SetElementValue("LeaveItClamped", "0")
            Else
                tempFlag = False
            End If
        Next
        'adding BottomUp
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "BottomUp" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("BottomUp", "0")
            Else
                tempFlag = False
            End If
        Next
        'adding CutExternal
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "CutExternal" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("CutExternal", "0")
            Else
                tempFlag = False
            End If
        Next
        'adding BoxPath
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "BoxPath" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Blank default, which the constructor replaces in memory with DefaultPLTPath.
                el.SetElementValue("BoxPath", "")
            Else
                tempFlag = False
            End If
        Next
        'adding QuickCutMode
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "QuickCutMode" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("QuickCutMode", "A")
            Else
                tempFlag = False
            End If
        Next
        'adding SmarCutExternalMode
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "SmarCutExternalMode" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("SmarCutExternalMode", "T")
            Else
                tempFlag = False
            End If
        Next
        'adding NestingMode
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "NestingMode" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("NestingMode", "N")
            Else
                tempFlag = False
            End If
        Next
        'adding ShowPelLabel
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "ShowPelLabel" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' LINQ to XML writes a Boolean value as the lower-case text "false", which CBool
                ' reads as False.
                el.SetElementValue("ShowPelLabel", False)
            Else
                tempFlag = False
            End If
        Next
        'adding MultipleW
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "MultipleW" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("MultipleW", "0")
            Else
                tempFlag = False
            End If
        Next
        'adding MultipleH
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "MultipleH" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("MultipleH", "0")
            Else
                tempFlag = False
            End If
        Next
        'adding MultipleSpace
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "MultipleSpace" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("MultipleSpace", "0")
            Else
                tempFlag = False
            End If
        Next
        'adding AutoEnter
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "AutoEnter" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("AutoEnter", False)
            Else
                tempFlag = False
            End If
        Next
        'adding AutoZIndex
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "AutoZIndex" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' AutoZIndex defaults to True, unlike most flags here.
                el.SetElementValue("AutoZIndex", True)
            Else
                tempFlag = False
            End If
        Next
        'adding ReversedLayer
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "ReversedLayer" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("ReversedLayer", False)
            Else
                tempFlag = False
            End If
        Next
        'adding ProtectionThickness
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "ProtectionThickness" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' The integer default is stored as "0", which Val loads as 0.0.
                el.SetElementValue("ProtectionThickness", 0)
            Else
                tempFlag = False
            End If
        Next
        'adding  SmartCutOnlyPadMode
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "SmartCutOnlyPadMode" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("SmartCutOnlyPadMode", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  VXMLAutoDeleteFile
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "VXMLAutoDeleteFile" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("VXMLAutoDeleteFile", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  VXMLDefaultPAth
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "VXMLDefaultPAth" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Seeds a fixed local folder. The key keeps the "PAth" casing used by the
                ' constructor and WriteToXml.
                el.SetElementValue("VXMLDefaultPAth", "C:\Selnovel\VStudio\VXML")
            Else
                tempFlag = False
            End If
        Next
        'adding  VXMLDeletedDefaultPath
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "VXMLDeletedDefaultPath" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("VXMLDeletedDefaultPath", "C:\Selnovel\VStudio\VXML\DELETED")
            Else
                tempFlag = False
            End If
        Next
        'adding  SmartCutMaximized
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "SmartCutMaximized" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("SmartCutMaximized", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  LetturaBordi
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "LetturaBordi" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("LetturaBordi", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  MaxTransparency
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "MaxTransparency" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' MaxTransparency defaults to 100 and is read through Val.
                el.SetElementValue("MaxTransparency", 100)
            Else
                tempFlag = False
            End If
        Next
        'adding  RectStartPoint
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "RectStartPoint" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("RectStartPoint", 0)
            Else
                tempFlag = False
            End If
        Next
        'adding  APMode
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "APMode" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("APMode", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  IgnoreHeadDepthMessage
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "IgnoreHeadDepthMessage" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' IgnoreHeadDepthMessage defaults to True.
                el.SetElementValue("IgnoreHeadDepthMessage", True)
            Else
                tempFlag = False
            End If
        Next
        'adding  AutoEllipseStartPoint
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "AutoEllipseStartPoint" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("AutoEllipseStartPoint", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  CutTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "CutTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Tool defaults are stored as these literal codes and pass through
                ' ConvertiToolCode when the constructor loads them.
                el.SetElementValue("CutTool", "T40GREEN")
            Else
                tempFlag = False
            End If
        Next
        'adding  HalfCutTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "HalfCutTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("HalfCutTool", "T90GREY")
            Else
                tempFlag = False
            End If
        Next
        'adding  CreasingTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "CreasingTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("CreasingTool", "TEMBVIOLET")
            Else
                tempFlag = False
            End If
        Next
        'adding  PerforatingCutTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "PerforatingCutTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' HalfCutTool, PerforatingCutTool, OscillatingCutTool, InnerCutTool and
                ' KissCutTool all receive the same default code.
                el.SetElementValue("PerforatingCutTool", "T90GREY")
            Else
                tempFlag = False
            End If
        Next
        'adding  OscillatingCutTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "OscillatingCutTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("OscillatingCutTool", "T90GREY")
            Else
                tempFlag = False
            End If
        Next
        'adding  VCutTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "VCutTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("VCutTool", "T45BLUE")
            Else
                tempFlag = False
            End If
        Next
        'adding  InnerCutTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "InnerCutTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' This default stays exactly as written, because InnerCutTool is not converted on
                ' load.
                el.SetElementValue("InnerCutTool", "T90GREY")
            Else
                tempFlag = False
            End If
        Next
        'adding  DecorTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "DecorTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("DecorTool", "TPENGOLD")
            Else
                tempFlag = False
            End If
        Next
        'adding  ReverseCutTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "ReverseCutTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("ReverseCutTool", "T40GREEN")
            Else
                tempFlag = False
            End If
        Next
        'adding  DebossingTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "DebossingTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("DebossingTool", "TEMBVIOLET")
            Else
                tempFlag = False
            End If
        Next
        'adding  VGrooveTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "VGrooveTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("VGrooveTool", "T40GREEN")
            Else
                tempFlag = False
            End If
        Next
        'adding  TypeOfCutOrder
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "TypeOfCutOrder" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Default order list. The constructor then appends 11, 12 and 13, because none of
                ' them occurs in this text.
                el.SetElementValue("TypeOfCutOrder", "2;9;5;3;4;8;7;6;1;0;10")
            Else
                tempFlag = False
            End If
        Next
        'adding  BackupMode
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "BackupMode" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Stored as 0 and converted to the enum by the constructor.
                el.SetElementValue("BackupMode", 0)
            Else
                tempFlag = False
            End If
        Next
        'adding  LanStandardSettingsPath
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "LanStandardSettingsPath" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Blank default; the constructor substitutes a network folder in memory.
                el.SetElementValue("LanStandardSettingsPath", "")
            Else
                tempFlag = False
            End If
        Next
        'adding  LanBackupPath
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "LanBackupPath" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("LanBackupPath", "")
            Else
                tempFlag = False
            End If
        Next
        'adding  BackupAlertMessage
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "BackupAlertMessage" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' BackupAlertMessage defaults to True.
                el.SetElementValue("BackupAlertMessage", True)
            Else
                tempFlag = False
            End If
        Next
        'adding  HExtCutsDirection
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "HExtCutsDirection" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("HExtCutsDirection", 0)
            Else
                tempFlag = False
            End If
        Next
        'adding  VExtCutsDirection
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "VExtCutsDirection" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("VExtCutsDirection", 0)
            Else
                tempFlag = False
            End If
        Next
        'adding  FillMode
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "FillMode" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("FillMode", True)
            Else
                tempFlag = False
            End If
        Next
        'adding  PrimaProfiloLMode
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "PrimaProfiloLMode" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("PrimaProfiloLMode", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  BevelCutTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "BevelCutTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("BevelCutTool", "TVCYAN")
            Else
                tempFlag = False
            End If
        Next
        'adding  Pos
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "Pos" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Seeds the placeholder text "-----".
                el.SetElementValue("Pos", "-----")
            Else
                tempFlag = False
            End If
        Next
        'adding  HotFolder
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "HotFolder" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("HotFolder", "")
            Else
                tempFlag = False
            End If
        Next
        'adding  UsaSoloStazione
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "UsaSoloStazione" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Defaults to the integer 2, which the constructor converts to the enum on load.
                el.SetElementValue("UsaSoloStazione", 2)
            Else
                tempFlag = False
            End If
        Next
        'adding  UnioneTracciatiAuto
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "UnioneTracciatiAuto" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' UnioneTracciatiAuto and IgnoraCuttingGroup both default to True.
                el.SetElementValue("UnioneTracciatiAuto", True)
            Else
                tempFlag = False
            End If
        Next
        'adding  IgnoraCuttingGroup
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "IgnoraCuttingGroup" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("IgnoraCuttingGroup", True)
            Else
                tempFlag = False
            End If
        Next
        'adding  FineLavorazioneOgniPezzo
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "FineLavorazioneOgniPezzo" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("FineLavorazioneOgniPezzo", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  MessaggiRidotti
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "MessaggiRidotti" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("MessaggiRidotti", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  MinutiOFFPompa
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "MinutiOFFPompa" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("MinutiOFFPompa", 0)
            Else
                tempFlag = False
            End If
        Next
        'adding  KissCutTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "KissCutTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("KissCutTool", "T90GREY")
            Else
                tempFlag = False
            End If
        Next
        'adding  DropTool
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "DropTool" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("DropTool", "T40GREEN")
            Else
                tempFlag = False
            End If
        Next
        'adding  ExternalAutocicleAtEnd
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "ExternalAutocicleAtEnd" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("ExternalAutocicleAtEnd", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  OvalOvercutLength
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                ' Checks for, and adds, the "Lenght" spelling that the constructor and WriteToXml
                ' use; the comment above this block spells it differently.
                If x.Name.ToString = "OvalOvercutLenght" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Stored as "50" and read with Val.
                el.SetElementValue("OvalOvercutLenght", 50)
            Else
                tempFlag = False
            End If
        Next
        'adding  OpenFileStandard
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "OpenFileStandard" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("OpenFileStandard", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  InvertedVGroove
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "InvertedVGroove" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("InvertedVGroove", False)
            Else
                tempFlag = False
            End If
        Next
        'adding  PosCommonPath
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "PosCommonPath" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("PosCommonPath", "")
            Else
                tempFlag = False
            End If
        Next
        'adding  DataRecordingPAth
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "DataRecordingPath" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Default folder written in lower case, which makes no difference because Windows
                ' paths are not case-sensitive.
                el.SetElementValue("DataRecordingPath", "c:\selnovel\vstudio\datarecording")
            Else
                tempFlag = False
            End If
        Next
        'adding Virtual2Stations
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "Virtual2Stations" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("Virtual2Stations", False)
            Else
                tempFlag = False
            End If
        Next
        'adding ConveyorOffset
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "ConveyorOffset" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("ConveyorOffset", 0)
            Else
                tempFlag = False
            End If
        Next
        'adding ImportDaBarQRCodeParlante
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "ImportDaBarQRCodeParlante" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("ImportDaBarQRCodeParlante", False)
            Else
                tempFlag = False
            End If
        Next
        'adding AutoSaveDelay 
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "AutoSaveDelay" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' A 0 default, read back through Val into the Integer property.
                el.SetElementValue("AutoSaveDelay", 0)
            Else
                tempFlag = False
            End If
        Next
        'adding TraceDefaultPath
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "TraceDefaultPath" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Seeds a fixed local folder for TraceDefaultPath.
                el.SetElementValue("TraceDefaultPath", "c:\Selnovel\VStudio\Trace")
            Else
                tempFlag = False
            End If
        Next
        'adding  InstallationMode
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "InstallationMode" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Seeds the text "H".
                el.SetElementValue("InstallationMode", "H")
            Else
                tempFlag = False
            End If
        Next
        'adding  ChiusuraOggettiAuto 
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "ChiusuraOggettiAuto" Then
                    tempFlag = True
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("ChiusuraOggettiAuto", False)
            Else
                tempFlag = False
            End If
        Next
        'adding SharingMode
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "SharingMode" Then
                    ' Exit For stops the scan at the first match; the result is the same as the
                    ' full scans in the blocks above.
                    tempFlag = True : Exit For
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                el.SetElementValue("SharingMode", 0)
            Else
                tempFlag = False
            End If
        Next
        'adding SharingCode
        For Each el As XElement In xdoc.Descendants("Settings")
            Dim tempFlag As Boolean = False
            For Each x As XElement In el.Elements
                If x.Name.ToString = "SharingCode" Then
                    tempFlag = True : Exit For
                End If
            Next
            If Not tempFlag Then
                changeMade = True
                ' Last key checked, seeded blank.
                el.SetElementValue("SharingCode", "")
            Else
                tempFlag = False
            End If
        Next
        ' Saving only when something changed leaves an up-to-date file untouched, so building the
        ' object repeatedly does not rewrite it.
        If changeMade Then
            ' Writes the migrated document back to the same path before the constructor's ReadXml
            ' opens it.
            xdoc.Save(path)
        End If
    End Sub
End Class
End Namespace
