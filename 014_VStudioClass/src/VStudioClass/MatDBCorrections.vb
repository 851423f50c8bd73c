' Keeps correction records for cutting operations, each keyed by material, tool, cut type, side
' and bit code, and stores them in an XML file whose row elements are named MatDbCorrections.
' WriteToXml serializes a list through a DataSet. The two LoadFromFile overloads read it back with
' LINQ to XML, either as the whole list or as the single record matching a key. Before reading,
' both loaders do two things: if the file does not exist, they build it from the legacy
' cutting-parameter file through BuildFromOldMode, which also rewrites that legacy file; then they
' run AggiornaStruttura, which adds any of sixteen named elements a row lacks, so the parsing
' queries find them. The defaults of Steps and ConventionalCut, the values AggiornaStruttura
' inserts and the test in AllZero all share one notion of an empty correction.
Imports System.Data
Imports System.IO
Imports System.Xml.Linq

Namespace VStudioClass
''' <summary>
''' Each instance is a plain holder for one correction row: the setters accept any value without
''' checks, and all file handling sits in the Shared members below.
''' </summary>
Public Class MatDBCorrections

#Region "Properties"
    ''' <summary>
    ''' MatCode, ToolCode, CutTypeCode, CutSide and BitCode together form the key the filtered
    ''' LoadFromFile matches on; every other field is a correction value attached to that key.
    ''' </summary>
    Private _MatCode As String
    Private _ToolCode As String
    ''' <summary>
    ''' Held as the enum but written to XML as its Integer value, which is why the filtered loader
    ''' compares the element text against CInt(Lavorazione).ToString.
    ''' </summary>
    Private _CutTypeCode As EnumClass.TypeOfCut
    Private _CutTypeDescription As String
    ''' <summary>
    ''' The legacy conversion sets only "FaceUP" or "FaceDOWN" here, and the filtered loader
    ''' compares it with the Side argument as exact, case-sensitive text.
    ''' </summary>
    Private _CutSide As String
    ''' <summary>
    ''' KnobDepth and HeadKnobDepth are rounded to one decimal when loaded (Format "0.0"), so 2.36
    ''' in the file becomes 2.4 in memory, while most other doubles keep three decimals.
    ''' </summary>
    Private _KnobDepth As Double
    ''' <summary>
    ''' For reverse-cut records built from the legacy file, StartAdjustment and EndAdjustment hold
    ''' the legacy reverse values, not the ordinary ones.
    ''' </summary>
    Private _StartAdjustment As Double
    Private _EndAdjustment As Double
    ''' <summary>
    ''' Also rounded to one decimal on load, unlike the three-decimal adjustments around it.
    ''' </summary>
    Private _SpeedReduction As Double
    Private _InternalAdjustmentX As Double
    Private _InternalAdjustmentY As Double
    ''' <summary>
    ''' "-----" marks the record that does not depend on a bit. The legacy conversion always writes
    ''' it. The filtered loader turns an empty bit code into it, and falls back to it when a
    ''' specific bit code has no record.
    ''' </summary>
    Private _BitCode As String
    ''' <summary>
    ''' The legacy conversion fills this from the old VCutOffset value, and only for VCut records.
    ''' </summary>
    Private _TOffset As Double
    Private _TipCorrection As Double
    Private _HeadKnobDepth As Double
    Private _BladeExitRotation As Double
    Private _BottomOffset As Double
    ''' <summary>
    ''' The four Z offsets are copied straight from the legacy entry for both base and reverse-cut
    ''' records, and are rounded to three decimals on load.
    ''' </summary>
    Private _OffsetZCWCorner As Double
    Private _OffsetZCCWCorner As Double
    Private _OffsetZCWNoCorner As Double
    Private _OffsetZCCWNoCorner As Double
    Private _BreakthroughSpeed As Double
    Private _RotationSpeed As Double
    Private _StraightLineSpeed As Double
    Private _RadialSpeed As Double
    Private _DiagonalSpeed As Double
    ''' <summary>
    ''' Defaults to 1, the same value AggiornaStruttura writes for a missing Steps element and the
    ''' value AllZero treats as neutral, so a fresh instance counts as all-zero.
    ''' </summary>
    Private _Steps As Integer = 1
    ''' <summary>
    ''' Defaults to True for the same reason: AggiornaStruttura writes True for a missing element,
    ''' and AllZero counts this field as a change only when it is False.
    ''' </summary>
    Private _ConventionalCut As Boolean = True
    Private _LastStepThickness As Double
    Private _HeadDepthCorrection As Double
    ''' <summary>
    ''' Persisted, defaulted, cloned and checked by AllZero like the other values; nothing in this
    ''' class reads it beyond that.
    ''' </summary>
    Private _OffsetQuotaAria As Double
    Private _LASTStepStraightLineSpeed As Double
    Private _LASTStepRadialSpeed As Double
    Private _LASTStepDiagonalSpeed As Double
    Private _CleaningPassOffset As Double
    ''' <summary>
    ''' Like the other doubles it is read back with three decimals, so a stored 0.12345 loads as
    ''' 0.123.
    ''' </summary>
    Private _At94 As Double
    ''' <summary>
    ''' Last value in the row; it is written, defaulted and cloned like the others, so a new field
    ''' added after it must be added in those same places.
    ''' </summary>
    Private _CoilForce As Double

    ''' <summary>
    ''' Material Code
    ''' </summary>
    Public Property MatCode() As String
        Get
            Return _MatCode
        End Get
        Set(ByVal value As String)
            _MatCode = value
        End Set
    End Property

    ''' <summary>
    ''' Tool Code associated to the correction
    ''' </summary>
    Public Property ToolCode() As String
        Get
            Return _ToolCode
        End Get
        Set(ByVal value As String)
            _ToolCode = value
        End Set
    End Property

    ''' <summary>
    ''' Type of operation
    ''' </summary>
    Public Property CutTypeCode() As EnumClass.TypeOfCut
        Get
            Return _CutTypeCode
        End Get
        Set(ByVal value As EnumClass.TypeOfCut)
            _CutTypeCode = value
        End Set
    End Property

    ''' <summary>
    ''' Type of operation Description
    ''' </summary>
    Public Property CutTypeDescription() As String
        Get
            Return _CutTypeDescription
        End Get
        Set(ByVal value As String)
            _CutTypeDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Cutting side (FaceUP, FaceDOWN)
    ''' </summary>
    Public Property CutSide() As String
        Get
            Return _CutSide
        End Get
        Set(ByVal value As String)
            _CutSide = value
        End Set
    End Property

    ''' <summary>
    ''' Knob Depth
    ''' </summary>
    Public Property KnobDepth() As Double
        Get
            Return _KnobDepth
        End Get
        Set(ByVal value As Double)
            _KnobDepth = value
        End Set
    End Property

    ''' <summary>
    ''' Start Adjustment
    ''' </summary>
    Public Property StartAdjustment() As Double
        Get
            Return _StartAdjustment
        End Get
        Set(ByVal value As Double)
            _StartAdjustment = value
        End Set
    End Property

    ''' <summary>
    ''' End Adjustment
    ''' </summary>
    Public Property EndAdjustment() As Double
        Get
            Return _EndAdjustment
        End Get
        Set(ByVal value As Double)
            _EndAdjustment = value
        End Set
    End Property

    ''' <summary>
    ''' Speed reduction factor (%)
    ''' </summary>
    Public Property SpeedReduction() As Double
        Get
            Return _SpeedReduction
        End Get
        Set(ByVal value As Double)
            _SpeedReduction = value
        End Set
    End Property

    ''' <summary>
    ''' Internal Adjustment (Xs)
    ''' </summary>
    Public Property InternalAdjustmentX() As Double
        Get
            Return _InternalAdjustmentX
        End Get
        Set(ByVal value As Double)
            _InternalAdjustmentX = value
        End Set
    End Property

    ''' <summary>
    ''' Internal Adjustment (Ys)
    ''' </summary>
    Public Property InternalAdjustmentY() As Double
        Get
            Return _InternalAdjustmentY
        End Get
        Set(ByVal value As Double)
            _InternalAdjustmentY = value
        End Set
    End Property

    ''' <summary>
    ''' Bit Code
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
    ''' Oscillating Cut T Offset
    ''' </summary>
    Public Property TOffset() As Double
        Get
            Return _TOffset
        End Get
        Set(ByVal value As Double)
            _TOffset = value
        End Set
    End Property

    ''' <summary>
    ''' Tip Correction
    ''' </summary>
    Public Property TipCorrection() As Double
        Get
            Return _TipCorrection
        End Get
        Set(ByVal value As Double)
            _TipCorrection = value
        End Set
    End Property

    ''' <summary>
    ''' Knob Depth da usare con la testa...
    ''' </summary>
    Public Property HeadKnobDepth() As Double
        Get
            Return _HeadKnobDepth
        End Get
        Set(ByVal value As Double)
            _HeadKnobDepth = value
        End Set
    End Property

    ''' <summary>
    ''' Blade Exit Rotation (rad)
    ''' </summary>
    Public Property BladeExitRotation() As Double
        Get
            Return _BladeExitRotation
        End Get
        Set(ByVal value As Double)
            _BladeExitRotation = value
        End Set
    End Property

    ''' <summary>
    ''' Bottom Offset
    ''' </summary>
    Public Property BottomOffset() As Double
        Get
            Return _BottomOffset
        End Get
        Set(ByVal value As Double)
            _BottomOffset = value
        End Set
    End Property

    ''' <summary>
    ''' Offset Z (ZCW) on Corners
    ''' </summary>
    Public Property OffsetZCWCorner() As Double
        Get
            Return _OffsetZCWCorner
        End Get
        Set(ByVal value As Double)
            _OffsetZCWCorner = value
        End Set
    End Property

    ''' <summary>
    ''' Offset Z (ZCCW) on Corners
    ''' </summary>
    Public Property OffsetZCCWCorner() As Double
        Get
            Return _OffsetZCCWCorner
        End Get
        Set(ByVal value As Double)
            _OffsetZCCWCorner = value
        End Set
    End Property

    ''' <summary>
    ''' Offset Z (ZCW) on Line
    ''' </summary>
    Public Property OffsetZCWNoCorner() As Double
        Get
            Return _OffsetZCWNoCorner
        End Get
        Set(ByVal value As Double)
            _OffsetZCWNoCorner = value
        End Set
    End Property

    ''' <summary>
    ''' Offset Z (ZCCW) on Line
    ''' </summary>
    Public Property OffsetZCCWNoCorner() As Double
        Get
            Return _OffsetZCCWNoCorner
        End Get
        Set(ByVal value As Double)
            _OffsetZCCWNoCorner = value
        End Set
    End Property

    ''' <summary>
    ''' Speed when breakthrough
    ''' </summary>
    Public Property BreakthroughSpeed() As Double
        Get
            Return _BreakthroughSpeed
        End Get
        Set(ByVal value As Double)
            _BreakthroughSpeed = value
        End Set
    End Property

    ''' <summary>
    ''' Speed of the Head Rotation
    ''' </summary>
    Public Property RotationSpeed() As Double
        Get
            Return _RotationSpeed
        End Get
        Set(ByVal value As Double)
            _RotationSpeed = value
        End Set
    End Property

    ''' <summary>
    ''' Straight, normal cut Speed
    ''' </summary>
    Public Property StraightLineSpeed() As Double
        Get
            Return _StraightLineSpeed
        End Get
        Set(ByVal value As Double)
            _StraightLineSpeed = value
        End Set
    End Property

    ''' <summary>
    ''' Circular normal cut speed (R cut)
    ''' </summary>
    Public Property RadialSpeed() As Double
        Get
            Return _RadialSpeed
        End Get
        Set(ByVal value As Double)
            _RadialSpeed = value
        End Set
    End Property

    ''' <summary>
    ''' Diagonal Speed
    ''' </summary>
    Public Property DiagonalSpeed() As Double
        Get
            Return _DiagonalSpeed
        End Get
        Set(ByVal value As Double)
            _DiagonalSpeed = value
        End Set
    End Property

    ''' <summary>
    ''' Steps (default=1 = 1 pass...)
    ''' </summary>
    Public Property Steps() As Integer
        Get
            Return _Steps
        End Get
        Set(ByVal value As Integer)
            _Steps = value
        End Set
    End Property

    ''' <summary>
    ''' Conventional Cut (default=True)
    ''' </summary>
    Public Property ConventionalCut() As Boolean
        Get
            Return _ConventionalCut
        End Get
        Set(ByVal value As Boolean)
            _ConventionalCut = value
        End Set
    End Property

    ''' <summary>
    ''' Last cut step thickness to remove (if zero or null all equal).
    ''' </summary>
    Public Property LastStepThickness() As Double
        Get
            Return _LastStepThickness
        End Get
        Set(ByVal value As Double)
            _LastStepThickness = value
        End Set
    End Property

    ''' <summary>
    ''' Head depth correction
    ''' </summary>
    Public Property HeadDepthCorrection() As Double
        Get
            Return _HeadDepthCorrection
        End Get
        Set(ByVal value As Double)
            _HeadDepthCorrection = value
        End Set
    End Property

    Public Property OffsetQuotaAria() As Double
        Get
            Return _OffsetQuotaAria
        End Get
        Set(ByVal value As Double)
            _OffsetQuotaAria = value
        End Set
    End Property

    ''' <summary>
    ''' Speed of the Last STEP of the Straight, normal cut
    ''' </summary>
    Public Property LASTStepStraightLineSpeed() As Double
        Get
            Return _LASTStepStraightLineSpeed
        End Get
        Set(ByVal value As Double)
            _LASTStepStraightLineSpeed = value
        End Set
    End Property

    ''' <summary>
    ''' Speed of the Last STEP of the Radial, normal cut
    ''' </summary>
    Public Property LASTStepRadialSpeed() As Double
        Get
            Return _LASTStepRadialSpeed
        End Get
        Set(ByVal value As Double)
            _LASTStepRadialSpeed = value
        End Set
    End Property

    ''' <summary>
    ''' Speed of the Last STEP of the Diagonal, normal cut
    ''' </summary>
    Public Property LASTStepDiagonalSpeed() As Double
        Get
            Return _LASTStepDiagonalSpeed
        End Get
        Set(ByVal value As Double)
            _LASTStepDiagonalSpeed = value
        End Set
    End Property

    ''' <summary>
    ''' Cleaning Pass offset
    ''' </summary>
    Public Property CleaningPassOffset() As Double
        Get
            Return _CleaningPassOffset
        End Get
        Set(ByVal value As Double)
            _CleaningPassOffset = value
        End Set
    End Property

    ''' <summary>
    ''' Cutter angle (radiant)
    ''' </summary>
    Public Property At94() As Double
        Get
            Return _At94
        End Get
        Set(ByVal value As Double)
            _At94 = value
        End Set
    End Property

    ''' <summary>
    ''' Pressure for coil
    ''' </summary>
    Public Property CoilForce() As Double
        Get
            Return _CoilForce
        End Get
        Set(ByVal value As Double)
            _CoilForce = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Serializes the list through a one-table DataSet, so each record becomes a MatDbCorrections
    ''' element with one child per column. The column names must match the element names the loaders
    ''' and AggiornaStruttura look up. The file at NomeFile is created or overwritten, and an empty
    ''' list still produces a file that holds no row elements.
    ''' </summary>
    Public Shared Sub WriteToXml(ByVal NomeFile As String, ByVal ListaCorr As List(Of MatDBCorrections))
        Dim dsTemp As New DataSet()
        ' The table name becomes the element name of every row, so it has to stay
        ' "MatDbCorrections" for the Descendants queries to find the rows.
        Dim dtTemp As New DataTable("MatDbCorrections")
        dtTemp.Columns.Add("MatCode", GetType(String))
        dtTemp.Columns.Add("ToolCode", GetType(String))
        ' Stored as Integer rather than the enum, so the XML holds the numeric code; the loaders
        ' turn it back with Val.
        dtTemp.Columns.Add("CutTypeCode", GetType(Integer))
        dtTemp.Columns.Add("CutTypeDescription", GetType(String))
        dtTemp.Columns.Add("CutSide", GetType(String))
        dtTemp.Columns.Add("BitCode", GetType(String))
        dtTemp.Columns.Add("KnobDepth", GetType(Double))
        dtTemp.Columns.Add("HeadKnobDepth", GetType(Double))
        dtTemp.Columns.Add("StartAdjustment", GetType(Double))
        dtTemp.Columns.Add("EndAdjustment", GetType(Double))
        dtTemp.Columns.Add("SpeedReduction", GetType(Double))
        dtTemp.Columns.Add("InternalAdjustmentX", GetType(Double))
        dtTemp.Columns.Add("InternalAdjustmentY", GetType(Double))
        dtTemp.Columns.Add("TOffset", GetType(Double))
        dtTemp.Columns.Add("TipCorrection", GetType(Double))
        dtTemp.Columns.Add("BladeExitRotation", GetType(Double))
        dtTemp.Columns.Add("BottomOffset", GetType(Double))
        dtTemp.Columns.Add("OffsetZCWCorner", GetType(Double))
        dtTemp.Columns.Add("OffsetZCCWCorner", GetType(Double))
        dtTemp.Columns.Add("OffsetZCWNoCorner", GetType(Double))
        dtTemp.Columns.Add("OffsetZCCWNoCorner", GetType(Double))
        dtTemp.Columns.Add("BreakthroughSpeed", GetType(Double))
        dtTemp.Columns.Add("RotationSpeed", GetType(Double))
        dtTemp.Columns.Add("StraightLineSpeed", GetType(Double))
        dtTemp.Columns.Add("RadialSpeed", GetType(Double))
        dtTemp.Columns.Add("DiagonalSpeed", GetType(Double))
        dtTemp.Columns.Add("Steps", GetType(Integer))
        dtTemp.Columns.Add("ConventionalCut", GetType(Boolean))
        dtTemp.Columns.Add("LastStepThickness", GetType(Double))
        dtTemp.Columns.Add("HeadDepthCorrection", GetType(Double))
        dtTemp.Columns.Add("OffsetQuotaAria", GetType(Double))
        dtTemp.Columns.Add("LASTStepStraightLineSpeed", GetType(Double))
        dtTemp.Columns.Add("LASTStepRadialSpeed", GetType(Double))
        dtTemp.Columns.Add("LASTStepDiagonalSpeed", GetType(Double))
        dtTemp.Columns.Add("CleaningPassOffset", GetType(Double))
        dtTemp.Columns.Add("At94", GetType(Double))
        dtTemp.Columns.Add("CoilForce", GetType(Double))
        dsTemp.Tables.Add(dtTemp)
        ' Rows.Add() appends an empty row, and TblIndex tracks its position so the lines that
        ' follow fill the row just added; the two advance together, once per list item.
        Dim TblIndex As Integer = 0
        For Each CorrTemp As MatDBCorrections In ListaCorr
            dsTemp.Tables("MatDbCorrections").Rows.Add()
            ' If(x, String.Empty) turns a Nothing string into an empty one before storing it; the
            ' numeric and Boolean properties cannot be Nothing and go in directly.
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("MatCode") = If(CorrTemp.MatCode, String.Empty)
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("ToolCode") = If(CorrTemp.ToolCode, String.Empty)
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("CutTypeCode") = CorrTemp.CutTypeCode
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("CutTypeDescription") = If(CorrTemp.CutTypeDescription, String.Empty)
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("CutSide") = If(CorrTemp.CutSide, String.Empty)
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("BitCode") = If(CorrTemp.BitCode, String.Empty)
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("KnobDepth") = CorrTemp.KnobDepth
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("HeadKnobDepth") = CorrTemp.HeadKnobDepth
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("StartAdjustment") = CorrTemp.StartAdjustment
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("EndAdjustment") = CorrTemp.EndAdjustment
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("SpeedReduction") = CorrTemp.SpeedReduction
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("InternalAdjustmentX") = CorrTemp.InternalAdjustmentX
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("InternalAdjustmentY") = CorrTemp.InternalAdjustmentY
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("TOffset") = CorrTemp.TOffset
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("TipCorrection") = CorrTemp.TipCorrection
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("BladeExitRotation") = CorrTemp.BladeExitRotation
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("BottomOffset") = CorrTemp.BottomOffset
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("OffsetZCWCorner") = CorrTemp.OffsetZCWCorner
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("OffsetZCCWCorner") = CorrTemp.OffsetZCCWCorner
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("OffsetZCWNoCorner") = CorrTemp.OffsetZCWNoCorner
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("OffsetZCCWNoCorner") = CorrTemp.OffsetZCCWNoCorner
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("BreakthroughSpeed") = CorrTemp.BreakthroughSpeed
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("RotationSpeed") = CorrTemp.RotationSpeed
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("StraightLineSpeed") = CorrTemp.StraightLineSpeed
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("RadialSpeed") = CorrTemp.RadialSpeed
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("DiagonalSpeed") = CorrTemp.DiagonalSpeed
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("Steps") = CorrTemp.Steps
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("ConventionalCut") = CorrTemp.ConventionalCut
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("LastStepThickness") = CorrTemp.LastStepThickness
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("HeadDepthCorrection") = CorrTemp.HeadDepthCorrection
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("OffsetQuotaAria") = CorrTemp.OffsetQuotaAria
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("LASTStepStraightLineSpeed") = CorrTemp.LASTStepStraightLineSpeed
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("LASTStepRadialSpeed") = CorrTemp.LASTStepRadialSpeed
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("LASTStepDiagonalSpeed") = CorrTemp.LASTStepDiagonalSpeed
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("CleaningPassOffset") = CorrTemp.CleaningPassOffset
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("At94") = CorrTemp.At94
            dsTemp.Tables("MatDbCorrections").Rows(TblIndex).Item("CoilForce") = CorrTemp.CoilForce
            TblIndex += 1
        Next
        ' WriteXml(String) writes the data without an inline schema, in the element layout the
        ' LINQ queries below expect.
        dsTemp.WriteXml(NomeFile)
    End Sub

    ''' <summary>
    ''' Reads the file into a fresh DataSet and returns its first table, which stays attached to
    ''' that DataSet; a file written by WriteToXml yields one row per record.
    ''' </summary>
    Public Shared Function GetDataTable(ByVal NomeFile As String) As DataTable
        Dim dsTemp As New DataSet()
        dsTemp.ReadXmlSchema(NomeFile)
        dsTemp.ReadXml(NomeFile)
        Return dsTemp.Tables(0)
    End Function
    ''' <summary>
    ''' A DataTable can belong to only one DataSet, so a table still attached to another set, such
    ''' as the one GetDataTable returns, must be removed from it or copied before it is passed here.
    ''' The table's name becomes the row element name, so only a table named "MatDbCorrections" can
    ''' be read back by the loaders.
    ''' </summary>
    Public Shared Sub WriteDataTable(ByVal NomeFile As String, ByVal dt As DataTable)
        Dim ds As New DataSet()
        ds.Tables.Add(dt)
        ds.WriteXml(NomeFile)
    End Sub

    ''' <summary>
    ''' Load a MatDBCorrection
    ''' </summary>
    ''' <param name="NomeFile">Nome del File</param>
    Public Overloads Shared Function LoadFromFile(ByVal NomeFile As String) As List(Of MatDBCorrections)
        ' If the corrections file does not exist, it is built from the legacy cutting-parameter
        ' file and written out, so the rest of the method always has a file to load; building it
        ' also rewrites that legacy file in place.
        If Not System.IO.File.Exists(NomeFile) Then
            Dim ListDet As New List(Of MatDBCorrections)
            ' The path is upper-cased before the name is swapped, so the match does not depend on
            ' case: ...\MatDbCorrections.xml becomes ...\CUTTINGPARAMETER.XML. If that file is
            ' absent too, the list is empty and a file with no rows is written.
            ListDet = BuildFromOldMode(NomeFile.ToUpper.Replace("MATDBCORRECTIONS", "CUTTINGPARAMETER"))
            WriteToXml(NomeFile, ListDet)
        End If
        ' Has to run before the query below: it adds any of its sixteen elements that a row lacks
        ' and saves the file. Without it, mats.Element(...) would return Nothing for those names
        ' and .Value would throw.
        AggiornaStruttura(NomeFile)

        Dim LCorr As New List(Of MatDBCorrections)
        Try
            LCorr.Clear()
            Dim doc As XDocument = XDocument.Load(NomeFile)

            ' Every row element becomes one instance. Each number goes through Val, which reads
            ' the leading number with a period as separator and gives 0 for empty text. Format
            ' then rounds it to the decimals shown, and the resulting string is converted back to
            ' the property type. Example: "12.34567" gives 12.34567, which formats as "12.346" and
            ' is stored as 12.346.
            LCorr = (From mats In doc.Descendants("MatDbCorrections") _
            Select New MatDBCorrections With {.MatCode = mats.Element("MatCode").Value, _
            .ToolCode = mats.Element("ToolCode").Value, _
            .CutTypeCode = Val(mats.Element("CutTypeCode").Value), _
            .CutTypeDescription = mats.Element("CutTypeDescription").Value, _
            .CutSide = mats.Element("CutSide").Value, _
            .BitCode = mats.Element("BitCode").Value, _
            .KnobDepth = Format(Val(mats.Element("KnobDepth").Value), "0.0"), _
            .HeadKnobDepth = Format(Val(mats.Element("HeadKnobDepth").Value), "0.0"), _
            .StartAdjustment = Format(Val(mats.Element("StartAdjustment").Value), "0.000"), _
            .EndAdjustment = Format(Val(mats.Element("EndAdjustment").Value), "0.000"), _
            .SpeedReduction = Format(Val(mats.Element("SpeedReduction").Value), "0.0"), _
            .InternalAdjustmentX = Format(Val(mats.Element("InternalAdjustmentX").Value), "0.000"), _
            .InternalAdjustmentY = Format(Val(mats.Element("InternalAdjustmentY").Value), "0.000"), _
            .TOffset = Format(Val(mats.Element("TOffset").Value), "0.000"), _
            .BladeExitRotation = Format(Val(mats.Element("BladeExitRotation").Value), "0.000"), _
            .BottomOffset = Format(Val(mats.Element("BottomOffset").Value), "0.000"), _
            .OffsetZCWCorner = Format(Val(mats.Element("OffsetZCWCorner").Value), "0.000"), _
            .OffsetZCCWCorner = Format(Val(mats.Element("OffsetZCCWCorner").Value), "0.000"), _
            .OffsetZCWNoCorner = Format(Val(mats.Element("OffsetZCWNoCorner").Value), "0.000"), _
            .OffsetZCCWNoCorner = Format(Val(mats.Element("OffsetZCCWNoCorner").Value), "0.000"), _
            .BreakthroughSpeed = Format(Val(mats.Element("BreakthroughSpeed").Value), "0.000"), _
            .RotationSpeed = Format(Val(mats.Element("RotationSpeed").Value), "0.000"), _
            .StraightLineSpeed = Format(Val(mats.Element("StraightLineSpeed").Value), "0.000"), _
            .RadialSpeed = Format(Val(mats.Element("RadialSpeed").Value), "0.000"), _
            .DiagonalSpeed = Format(Val(mats.Element("DiagonalSpeed").Value), "0.000"), _
            .Steps = Format(Val(mats.Element("Steps").Value), "0"), _
            .ConventionalCut = CBool(mats.Element("ConventionalCut").Value), _
            .LastStepThickness = Format(Val(mats.Element("LastStepThickness").Value), "0.000"), _
            .HeadDepthCorrection = Format(Val(mats.Element("HeadDepthCorrection").Value), "0.000"), _
            .OffsetQuotaAria = Format(Val(mats.Element("OffsetQuotaAria").Value), "0.000"), _
            .LASTStepStraightLineSpeed = Format(Val(mats.Element("LASTStepStraightLineSpeed").Value), "0.000"), _
            .LASTStepRadialSpeed = Format(Val(mats.Element("LASTStepRadialSpeed").Value), "0.000"), _
            .LASTStepDiagonalSpeed = Format(Val(mats.Element("LASTStepDiagonalSpeed").Value), "0.000"), _
            .CleaningPassOffset = Format(Val(mats.Element("CleaningPassOffset").Value), "0.000"), _
            .At94 = Format(Val(mats.Element("At94").Value), "0.000"), _
            .CoilForce = Format(Val(mats.Element("CoilForce").Value), "0.000"), _
            .TipCorrection = Format(Val(mats.Element("TipCorrection").Value), "0.000")}).ToList()

        Catch ex As Exception
            ' Any failure lands here, for example a row without one of the elements read above.
            ' The user sees the message, and LCorr stays the empty list, because the assignment
            ' happens only when the whole query succeeds.
            MsgBox(ex.Message)
        End Try
        ' The returned list always contains a GHOST_MATERIAL / ROUTERBRONZE / HalfCut record: the
        ' file's own one if it has one, otherwise the built-in values below. Even a failed read
        ' therefore returns one element.
        Dim find As Boolean = False
        For Each item As MatDBCorrections In LCorr
            ' The material code is compared without regard to case here, the tool code and cut
            ' type exactly; side and bit code are not checked.
            If item.MatCode.ToUpper = "GHOST_MATERIAL" And item.ToolCode = "ROUTERBRONZE" And item.CutTypeCode = EnumClass.TypeOfCut.HalfCut Then
                find = True
                Exit For
            End If
        Next
        If Not find Then
            ' The built-in record uses the generic bit code and the face-up side, a small negative
            ' bottom offset and fixed speeds. Every other value keeps its default, so Steps is 1
            ' and ConventionalCut is True. It is only added to the returned list, never written to
            ' the file.
            Dim MD As New MatDBCorrections
            MD.MatCode = "GHOST_MATERIAL"
            MD.ToolCode = "ROUTERBRONZE"
            MD.CutTypeCode = EnumClass.TypeOfCut.HalfCut
            MD.CutTypeDescription = "HalfCut"
            MD.BitCode = "-----"
            MD.CutSide = "FaceUP"
            MD.BottomOffset = -0.2
            MD.StraightLineSpeed = 2000
            MD.RadialSpeed = 2000
            MD.DiagonalSpeed = 2000
            MD.RotationSpeed = 18000
            MD.BreakthroughSpeed = 150
            LCorr.Add(MD)
        End If

        Return LCorr
    End Function

    ''' <summary>
    ''' Load a MatDBCorrection
    ''' </summary>
    ''' <param name="NomeFile">Nome del File</param>
    ''' <param name="MatCode">Material Code</param>
    ''' <param name="ToolCode">Tool Code</param>
    ''' <param name="Lavorazione">Cut Type ID</param>
    Public Overloads Shared Function LoadFromFile(ByVal NomeFile As String, ByVal MatCode As String, ByVal ToolCode As String, ByVal Lavorazione As EnumClass.TypeOfCut, ByVal Side As String, ByVal BitCodice As String) As MatDBCorrections
        ' Same preparation as the list overload: create the file from the legacy one if needed,
        ' then complete its structure, before any lookup runs.
        If Not System.IO.File.Exists(NomeFile) Then
            Dim ListDet As New List(Of MatDBCorrections)
            ListDet = BuildFromOldMode(NomeFile.ToUpper.Replace("MATDBCORRECTIONS", "CUTTINGPARAMETER"))
            WriteToXml(NomeFile, ListDet)
        End If
        AggiornaStruttura(NomeFile)

        ' An empty bit code means the generic record "-----", the same marker the legacy
        ' conversion writes.
        If BitCodice = "" Then BitCodice = "-----"
        Dim MatCorr As MatDBCorrections
        Dim LCorr As New List(Of MatDBCorrections)
        Try
            LCorr.Clear()
            Dim doc As XDocument = XDocument.Load(NomeFile)
            ' Matches all five key parts exactly against the element texts. The cut type is
            ' compared as its integer text because that is how WriteToXml stores it. Several rows
            ' can match; only the first is used at the end.
            LCorr = (From mats In doc.Descendants("MatDbCorrections") _
            Where mats.Element("ToolCode") = ToolCode And mats.Element("MatCode") = MatCode And mats.Element("CutTypeCode") = CInt(Lavorazione).ToString And mats.Element("CutSide") = Side And mats.Element("BitCode") = BitCodice _
            Select New MatDBCorrections With {.MatCode = mats.Element("MatCode").Value, _
            .ToolCode = mats.Element("ToolCode").Value, _
            .CutTypeCode = Val(mats.Element("CutTypeCode").Value), _
            .CutTypeDescription = mats.Element("CutTypeDescription").Value, _
            .CutSide = mats.Element("CutSide").Value, _
            .BitCode = mats.Element("BitCode").Value, _
            .KnobDepth = Format(Val(mats.Element("KnobDepth").Value), "0.0"), _
            .HeadKnobDepth = Format(Val(mats.Element("HeadKnobDepth").Value), "0.0"), _
            .StartAdjustment = Format(Val(mats.Element("StartAdjustment").Value), "0.000"), _
            .EndAdjustment = Format(Val(mats.Element("EndAdjustment").Value), "0.000"), _
            .SpeedReduction = Format(Val(mats.Element("SpeedReduction").Value), "0.0"), _
            .InternalAdjustmentX = Format(Val(mats.Element("InternalAdjustmentX").Value), "0.000"), _
            .InternalAdjustmentY = Format(Val(mats.Element("InternalAdjustmentY").Value), "0.000"), _
            .TOffset = Format(Val(mats.Element("TOffset").Value), "0.000"), _
            .BladeExitRotation = Format(Val(mats.Element("BladeExitRotation").Value), "0.000"), _
            .BottomOffset = Format(Val(mats.Element("BottomOffset").Value), "0.000"), _
            .OffsetZCWCorner = Format(Val(mats.Element("OffsetZCWCorner").Value), "0.000"), _
            .OffsetZCCWCorner = Format(Val(mats.Element("OffsetZCCWCorner").Value), "0.000"), _
            .OffsetZCWNoCorner = Format(Val(mats.Element("OffsetZCWNoCorner").Value), "0.000"), _
            .OffsetZCCWNoCorner = Format(Val(mats.Element("OffsetZCCWNoCorner").Value), "0.000"), _
            .BreakthroughSpeed = Format(Val(mats.Element("BreakthroughSpeed").Value), "0.000"), _
            .RotationSpeed = Format(Val(mats.Element("RotationSpeed").Value), "0.000"), _
            .StraightLineSpeed = Format(Val(mats.Element("StraightLineSpeed").Value), "0.000"), _
            .RadialSpeed = Format(Val(mats.Element("RadialSpeed").Value), "0.000"), _
            .DiagonalSpeed = Format(Val(mats.Element("DiagonalSpeed").Value), "0.000"), _
            .Steps = Format(Val(mats.Element("Steps").Value), "0"), _
            .ConventionalCut = CBool(mats.Element("ConventionalCut").Value), _
            .LastStepThickness = Format(Val(mats.Element("LastStepThickness").Value), "0.000"), _
            .HeadDepthCorrection = Format(Val(mats.Element("HeadDepthCorrection").Value), "0.000"), _
            .OffsetQuotaAria = Format(Val(mats.Element("OffsetQuotaAria").Value), "0.000"), _
            .LASTStepStraightLineSpeed = Format(Val(mats.Element("LASTStepStraightLineSpeed").Value), "0.000"), _
            .LASTStepRadialSpeed = Format(Val(mats.Element("LASTStepRadialSpeed").Value), "0.000"), _
            .LASTStepDiagonalSpeed = Format(Val(mats.Element("LASTStepDiagonalSpeed").Value), "0.000"), _
            .CleaningPassOffset = Format(Val(mats.Element("CleaningPassOffset").Value), "0.000"), _
            .At94 = Format(Val(mats.Element("At94").Value), "0.000"), _
            .CoilForce = Format(Val(mats.Element("CoilForce").Value), "0.000"), _
            .TipCorrection = Format(Val(mats.Element("TipCorrection").Value), "0.000")}).ToList()
            ' Fallback for a specific bit code with no record: the same query is repeated with
            ' "-----". Example: asking for bit "X" on a material that has only a generic record
            ' returns the generic values. When the caller already asked for "-----", there is
            ' nothing further to try.
            If LCorr.Count = 0 And Not BitCodice = "-----" Then
                LCorr = (From mats In doc.Descendants("MatDbCorrections") _
                Where mats.Element("ToolCode") = ToolCode And mats.Element("MatCode") = MatCode And mats.Element("CutTypeCode") = CInt(Lavorazione).ToString And mats.Element("CutSide") = Side And mats.Element("BitCode") = "-----" _
                Select New MatDBCorrections With {.MatCode = mats.Element("MatCode").Value, _
                .ToolCode = mats.Element("ToolCode").Value, _
                .CutTypeCode = Val(mats.Element("CutTypeCode").Value), _
                .CutTypeDescription = mats.Element("CutTypeDescription").Value, _
                .CutSide = mats.Element("CutSide").Value, _
                .BitCode = mats.Element("BitCode").Value, _
                .KnobDepth = Format(Val(mats.Element("KnobDepth").Value), "0.0"), _
                .HeadKnobDepth = Format(Val(mats.Element("HeadKnobDepth").Value), "0.0"), _
                .StartAdjustment = Format(Val(mats.Element("StartAdjustment").Value), "0.000"), _
                .EndAdjustment = Format(Val(mats.Element("EndAdjustment").Value), "0.000"), _
                .SpeedReduction = Format(Val(mats.Element("SpeedReduction").Value), "0.0"), _
                .InternalAdjustmentX = Format(Val(mats.Element("InternalAdjustmentX").Value), "0.000"), _
                .InternalAdjustmentY = Format(Val(mats.Element("InternalAdjustmentY").Value), "0.000"), _
                .TOffset = Format(Val(mats.Element("TOffset").Value), "0.000"), _
                .BladeExitRotation = Format(Val(mats.Element("BladeExitRotation").Value), "0.000"), _
                .BottomOffset = Format(Val(mats.Element("BottomOffset").Value), "0.000"), _
                .OffsetZCWCorner = Format(Val(mats.Element("OffsetZCWCorner").Value), "0.000"), _
                .OffsetZCCWCorner = Format(Val(mats.Element("OffsetZCCWCorner").Value), "0.000"), _
                .OffsetZCWNoCorner = Format(Val(mats.Element("OffsetZCWNoCorner").Value), "0.000"), _
                .OffsetZCCWNoCorner = Format(Val(mats.Element("OffsetZCCWNoCorner").Value), "0.000"), _
                .BreakthroughSpeed = Format(Val(mats.Element("BreakthroughSpeed").Value), "0.000"), _
                .RotationSpeed = Format(Val(mats.Element("RotationSpeed").Value), "0.000"), _
                .StraightLineSpeed = Format(Val(mats.Element("StraightLineSpeed").Value), "0.000"), _
                .RadialSpeed = Format(Val(mats.Element("RadialSpeed").Value), "0.000"), _
                .DiagonalSpeed = Format(Val(mats.Element("DiagonalSpeed").Value), "0.000"), _
                .Steps = Format(Val(mats.Element("Steps").Value), "0"), _
                .ConventionalCut = CBool(mats.Element("ConventionalCut").Value), _
                .LastStepThickness = Format(Val(mats.Element("LastStepThickness").Value), "0.000"), _
                .HeadDepthCorrection = Format(Val(mats.Element("HeadDepthCorrection").Value), "0.000"), _
                .OffsetQuotaAria = Format(Val(mats.Element("OffsetQuotaAria").Value), "0.000"), _
                .LASTStepStraightLineSpeed = Format(Val(mats.Element("LASTStepStraightLineSpeed").Value), "0.000"), _
                .LASTStepRadialSpeed = Format(Val(mats.Element("LASTStepRadialSpeed").Value), "0.000"), _
                .LASTStepDiagonalSpeed = Format(Val(mats.Element("LASTStepDiagonalSpeed").Value), "0.000"), _
                .CleaningPassOffset = Format(Val(mats.Element("CleaningPassOffset").Value), "0.000"), _
                .At94 = Format(Val(mats.Element("At94").Value), "0.000"), _
                .CoilForce = Format(Val(mats.Element("CoilForce").Value), "0.000"), _
                .TipCorrection = Format(Val(mats.Element("TipCorrection").Value), "0.000")}).ToList()
            End If
        Catch ex As Exception
            ' On failure LCorr stays empty, so unless the ghost rule below applies, the caller
            ' receives a default instance.
            MsgBox(ex.Message)
        End Try
        ' The built-in record is supplied only when the caller asks for the ghost material, tool
        ' and cut type. The search below ignores side and bit code, so a FaceDOWN request with no
        ' matching row gets the FaceUP built-in record.
        If MatCode = "GHOST_MATERIAL" And ToolCode = "ROUTERBRONZE" And Lavorazione = EnumClass.TypeOfCut.HalfCut Then
            Dim find As Boolean = False
            For Each item As MatDBCorrections In LCorr
                If item.MatCode.ToUpper = "GHOST_MATERIAL" And item.ToolCode = "ROUTERBRONZE" And item.CutTypeCode = EnumClass.TypeOfCut.HalfCut Then
                    find = True
                    Exit For
                End If
            Next
            If Not find Then
                ' Same values as the built-in record in the list overload; the two copies have to
                ' be kept in step.
                Dim MD As New MatDBCorrections
                MD.MatCode = "GHOST_MATERIAL"
                MD.ToolCode = "ROUTERBRONZE"
                MD.CutTypeCode = EnumClass.TypeOfCut.HalfCut
                MD.CutTypeDescription = "HalfCut"
                MD.BitCode = "-----"
                MD.CutSide = "FaceUP"
                MD.BottomOffset = -0.2
                MD.StraightLineSpeed = 2000
                MD.RadialSpeed = 2000
                MD.DiagonalSpeed = 2000
                MD.RotationSpeed = 18000
                MD.BreakthroughSpeed = 150
                LCorr.Add(MD)
            End If
        End If
        ' With no match the method returns a fresh instance rather than Nothing: every value is
        ' zero except Steps 1 and ConventionalCut True, and the key strings are left as Nothing.
        ' AllZero on it is True.
        If LCorr.Count > 0 Then
            MatCorr = LCorr(0)
        Else
            MatCorr = New MatDBCorrections
        End If

        Return MatCorr
    End Function

    ''' <summary>
    ''' Converts the legacy cutting-parameter file into correction records and, as a side effect,
    ''' rewrites that file: face-down twins are merged, and the side suffixes are removed from keys
    ''' and descriptions. Each legacy entry can yield up to three records (base, reverse cut, VCut),
    ''' all with the generic bit code.
    ''' </summary>
    Private Shared Function BuildFromOldMode(ByVal CPFileName As String) As List(Of MatDBCorrections)
        Dim ListCuttingParameter As New List(Of CuttingParameter)
        Dim ListMatDBCorrection As New List(Of MatDBCorrections)
        ' Without a legacy file there is nothing to convert, and no file is touched.
        If Not System.IO.File.Exists(CPFileName) Then Return ListMatDBCorrection
        ListCuttingParameter = CuttingParameter.loadMatDet(CPFileName, "")
        For Each CPTemp As CuttingParameter In ListCuttingParameter
            ' The tool file is found with the same kind of name swap, CUTTINGPARAMETER to TOOLS.
            ' Entries whose tool cannot be loaded produce no records but still take part in the
            ' key rewriting below.
            Dim ToolTemp As Tools = Tools.LoadToolFromFile(CPFileName.ToUpper.Replace("CUTTINGPARAMETER", "TOOLS"), CPTemp.ToolCode)
            If Not ToolTemp Is Nothing Then
                ' The base record is built when any legacy adjustment is non-zero or the bit code
                ' is not generic. Its own bit code is then forced to "-----", so an entry that
                ' differs only in bit code yields an all-zero record, which the AllZero check
                ' drops.
                If Not CPTemp.StartAdjustment = 0 Or Not CPTemp.EndAdjustment = 0 Or Not CPTemp.KnobDepth = 0 Or _
                        Not CPTemp.HeadKnobDepth = 0 Or Not CPTemp.TipCorrection = 0 Or _
                        Not CPTemp.SpeedReduction = 0 Or Not CPTemp.InternalAdjustmentX = 0 Or Not CPTemp.InternalAdjustmentY = 0 Or _
                        Not CPTemp.BitCode = "-----" Or Not CPTemp.BladeExitRotation = 0 Or Not CPTemp.OffsetZCWCorner = 0 Or Not CPTemp.OffsetZCCWCorner = 0 Or Not CPTemp.OffsetZCWNoCorner = 0 Or Not CPTemp.OffsetZCCWNoCorner = 0 Then
                    Dim TempCor As New MatDBCorrections
                    ' The cut type is the first one the tool supports in the order normal,
                    ' creasing, debossing; if it supports none of them, the record falls back to
                    ' decoration.
                    If Utility.CanCut(ToolTemp, EnumClass.TypeOfCut.normalCut) Then
                        TempCor.CutTypeCode = EnumClass.TypeOfCut.normalCut
                    ElseIf Utility.CanCut(ToolTemp, EnumClass.TypeOfCut.Creasing) Then
                        TempCor.CutTypeCode = EnumClass.TypeOfCut.Creasing
                    ElseIf Utility.CanCut(ToolTemp, EnumClass.TypeOfCut.Debossing) Then
                        TempCor.CutTypeCode = EnumClass.TypeOfCut.Debossing
                    Else
                        TempCor.CutTypeCode = EnumClass.TypeOfCut.Decoration
                    End If
                    TempCor.ToolCode = CPTemp.ToolCode
                    TempCor.CutTypeDescription = GetCutTypeName(TempCor.CutTypeCode)
                    ' A key ending in "_R" marks a face-down entry; every other key, including one
                    ' ending in "_N", is treated as face-up.
                    If CPTemp.Key.EndsWith("_R") Then
                        TempCor.CutSide = "FaceDOWN"
                    Else
                        TempCor.CutSide = "FaceUP"
                    End If
                    TempCor.MatCode = CPTemp.MatCode
                    TempCor.StartAdjustment = CPTemp.StartAdjustment
                    TempCor.EndAdjustment = CPTemp.EndAdjustment
                    TempCor.KnobDepth = CPTemp.KnobDepth
                    TempCor.HeadKnobDepth = CPTemp.HeadKnobDepth
                    TempCor.TipCorrection = CPTemp.TipCorrection
                    TempCor.SpeedReduction = CPTemp.SpeedReduction
                    TempCor.InternalAdjustmentX = CPTemp.InternalAdjustmentX
                    TempCor.InternalAdjustmentY = CPTemp.InternalAdjustmentY
                    TempCor.BladeExitRotation = CPTemp.BladeExitRotation
                    TempCor.OffsetZCWCorner = CPTemp.OffsetZCWCorner
                    TempCor.OffsetZCCWCorner = CPTemp.OffsetZCCWCorner
                    TempCor.OffsetZCWNoCorner = CPTemp.OffsetZCWNoCorner
                    TempCor.OffsetZCCWNoCorner = CPTemp.OffsetZCCWNoCorner
                    TempCor.BitCode = "-----"
                    ' Records whose values all equal the defaults carry no correction and are not
                    ' returned.
                    If Not TempCor.AllZero Then
                        ListMatDBCorrection.Add(TempCor)
                    End If
                End If
                ' A reverse-cut record needs a non-zero reverse start or end adjustment and a tool
                ' that can reverse cut. Its start and end come from the reverse fields; the other
                ' values are copied as for the base record, except that the internal adjustments
                ' and the blade exit rotation are left at zero.
                If (Not CPTemp.StartAdjustmentReverse = 0 Or Not CPTemp.EndAdjustmentReverse = 0) And Utility.CanCut(ToolTemp, EnumClass.TypeOfCut.ReverseCut) Then
                    Dim TempCor As New MatDBCorrections
                    TempCor.CutTypeCode = EnumClass.TypeOfCut.ReverseCut
                    TempCor.ToolCode = CPTemp.ToolCode
                    TempCor.CutTypeDescription = GetCutTypeName(TempCor.CutTypeCode)
                    If CPTemp.Key.EndsWith("_R") Then
                        TempCor.CutSide = "FaceDOWN"
                    Else
                        TempCor.CutSide = "FaceUP"
                    End If
                    TempCor.MatCode = CPTemp.MatCode
                    TempCor.StartAdjustment = CPTemp.StartAdjustmentReverse
                    TempCor.EndAdjustment = CPTemp.EndAdjustmentReverse
                    TempCor.KnobDepth = CPTemp.KnobDepth
                    TempCor.HeadKnobDepth = CPTemp.HeadKnobDepth
                    TempCor.TipCorrection = CPTemp.TipCorrection
                    TempCor.SpeedReduction = CPTemp.SpeedReduction
                    TempCor.BitCode = "-----"
                    TempCor.OffsetZCWCorner = CPTemp.OffsetZCWCorner
                    TempCor.OffsetZCCWCorner = CPTemp.OffsetZCCWCorner
                    TempCor.OffsetZCWNoCorner = CPTemp.OffsetZCWNoCorner
                    TempCor.OffsetZCCWNoCorner = CPTemp.OffsetZCCWNoCorner
                    If Not TempCor.AllZero Then
                        ListMatDBCorrection.Add(TempCor)
                    End If
                End If
                ' A VCut record carries only the speed reduction and the old VCut offset, which
                ' goes into TOffset.
                If Not CPTemp.VCutOffset = 0 And Utility.CanCut(ToolTemp, EnumClass.TypeOfCut.VCut) Then
                    Dim TempCor As New MatDBCorrections
                    TempCor.CutTypeCode = EnumClass.TypeOfCut.VCut
                    TempCor.ToolCode = CPTemp.ToolCode
                    TempCor.CutTypeDescription = GetCutTypeName(TempCor.CutTypeCode)
                    If CPTemp.Key.EndsWith("_R") Then
                        TempCor.CutSide = "FaceDOWN"
                    Else
                        TempCor.CutSide = "FaceUP"
                    End If
                    TempCor.MatCode = CPTemp.MatCode
                    TempCor.SpeedReduction = CPTemp.SpeedReduction
                    TempCor.BitCode = "-----"
                    TempCor.TOffset = CPTemp.VCutOffset
                    If Not TempCor.AllZero Then
                        ListMatDBCorrection.Add(TempCor)
                    End If
                End If
            End If
        Next
        ' ListCP collects the entries to delete from the legacy XML; ListCPFaceDown collects the
        ' entries to keep and rename to a bare key.
        Dim ListCP As New List(Of CuttingParameter)
        Dim ListCPFaceDown As New List(Of CuttingParameter)
        ' A face-down "_R" entry is dropped below when its "_N" twin exists, so its face-down
        ' adjustments go to the twin, which keeps them under the bare key. loadMatDet has already
        ' moved a legacy "_R" entry's ExternalAdjustmentX/Y into the FDCut fields.
        For Each cp As CuttingParameter In ListCuttingParameter
            If cp.Key.EndsWith("_R") Then
                For Each CpN As CuttingParameter In ListCuttingParameter
                    If CpN.Key = cp.Key.Replace("_R", "_N") And CpN.MatCode = cp.MatCode Then
                        CpN.ExternalAdjustmentXFDCut = cp.ExternalAdjustmentXFDCut
                        ' The twin is matched on the key with "_R" replaced by "_N" and on the
                        ' same material code.
                        CpN.ExternalAdjustmentYFDCut = cp.ExternalAdjustmentYFDCut
                    End If
                Next
            End If
        Next
        ' Every "_N" entry is kept.
        For Each cp As CuttingParameter In ListCuttingParameter
            If cp.Key.EndsWith("_N") Then
                ListCPFaceDown.Add(cp)
            End If
        Next
        ' A non-"_N" entry is deleted when an "_N" twin with the same material exists, and kept
        ' otherwise. Example: "K_R" goes to ListCP when "K_N" exists, while "K_R" alone, or a
        ' plain "K", is kept.
        For Each ChildCuttingParameter As CuttingParameter In ListCuttingParameter
            If Not ChildCuttingParameter.Key.EndsWith("_N") Then
                Dim find As Boolean = False
                For Each CpFd As CuttingParameter In ListCPFaceDown
                    If CpFd.Key = ChildCuttingParameter.Key.Replace("_R", "_N") And CpFd.MatCode = ChildCuttingParameter.MatCode Then
                        find = True
                        Exit For
                    End If
                Next
                If find Then
                    ListCP.Add(ChildCuttingParameter)
                Else
                    ListCPFaceDown.Add(ChildCuttingParameter)
                End If
            End If
        Next

        ' ''aggiornamento cuttingParameter''''
        Dim query As XDocument = XDocument.Load(CPFileName)

        ' For each entry to delete, removes the first CuttingParameter element with the same key
        ' and material. Exit For ends the scan right after the removal, so only one element per
        ' entry is removed.
        For Each cp As CuttingParameter In ListCP
            For Each CpXml In query.Descendants("CuttingParameter")

                If CpXml.Element("Key").Value = cp.Key And CpXml.Element("MatCode").Value = cp.MatCode Then
                    CpXml.Element("Key").Parent.Remove()
                    Exit For
                End If
            Next
        Next

        ' In each kept entry's element, every "_N" and "_R" is removed from the key and the face
        ' suffixes are removed from the description, so "K_N" becomes "K". The element also
        ' receives the face-down adjustments gathered above.
        For Each cp As CuttingParameter In ListCPFaceDown
            For Each CpXml In query.Descendants("CuttingParameter")

                If CpXml.Element("Key").Value = cp.Key And CpXml.Element("MatCode").Value = cp.MatCode Then
                    ' Replace removes the marker anywhere in the key, not only at its end.
                    CpXml.Element("Key").Value = CpXml.Element("Key").Value.ToString.Replace("_N", "").Replace("_R", "")
                    CpXml.Element("Description").Value = CpXml.Element("Description").Value.ToString.Replace("_FaceUpCut", "").Replace("_FaceDownCut", "")
                    ' Str writes the number with a period as decimal separator whatever the
                    ' culture, and with a leading space for non-negative values.
                    CpXml.Element("ExternalAdjustmentXFDCut").SetValue(Str(cp.ExternalAdjustmentXFDCut))
                    CpXml.Element("ExternalAdjustmentYFDCut").SetValue(Str(cp.ExternalAdjustmentYFDCut))
                    Exit For
                End If
            Next
        Next
        ' Saved in place, so after the first conversion the legacy file holds only the merged,
        ' unsuffixed entries.
        query.Save(CPFileName)

        ' Only the correction records are returned; the caller writes them to the new corrections
        ' file.
        Return ListMatDBCorrection
    End Function

    ''' <summary>
    ''' Maps a cut type to the text stored in CutTypeDescription; any type not listed gives an empty
    ''' string. BuildFromOldMode asks only for the normal, creasing, debossing, decoration,
    ''' reverse-cut and VCut names.
    ''' </summary>
    Private Shared Function GetCutTypeName(ByVal ToC As EnumClass.TypeOfCut) As String
        Dim Line As String
        Select Case ToC
            Case EnumClass.TypeOfCut.normalCut
                Line = "Normal Cut"
            Case EnumClass.TypeOfCut.ReverseCut
                Line = "Reverse Cut"
            Case EnumClass.TypeOfCut.VGroove
                Line = "V-Groove"
            Case EnumClass.TypeOfCut.Decoration
                Line = "Decor"
            Case EnumClass.TypeOfCut.Creasing
                Line = "Creasing"
            Case EnumClass.TypeOfCut.Debossing
                Line = "Debossing"
            Case EnumClass.TypeOfCut.InnerCut
                Line = "InnerCut"
            Case EnumClass.TypeOfCut.HalfCut
                Line = "HalfCut"
            Case EnumClass.TypeOfCut.PerforatingCut
                Line = "PerforatingCut"
            Case EnumClass.TypeOfCut.VCut
                Line = "VCut"
            Case EnumClass.TypeOfCut.OscillatingCut
                Line = "OscillatingCut"
            Case EnumClass.TypeOfCut.BevelCut
                Line = "BevelCut"
            Case EnumClass.TypeOfCut.KissCut
                Line = "KissCut"
            Case EnumClass.TypeOfCut.Drop
                Line = "Drop"
            Case Else
                Line = ""
        End Select
        Return Line
    End Function

    ''' <summary>
    ''' Builds a new instance and copies every property one by one, so later assignments to the copy
    ''' leave the original unchanged. A property added to the class also needs a line here, a column
    ''' in WriteToXml, an entry in all three load queries and, if it should default, a block in
    ''' AggiornaStruttura.
    ''' </summary>
    Public Function Clone() As MatDBCorrections
        Dim CorTemp As New MatDBCorrections
        CorTemp.MatCode = MatCode
        CorTemp.ToolCode = ToolCode
        CorTemp.CutTypeCode = CutTypeCode
        CorTemp.CutTypeDescription = CutTypeDescription
        CorTemp.CutSide = CutSide
        CorTemp.KnobDepth = KnobDepth
        CorTemp.HeadKnobDepth = HeadKnobDepth
        CorTemp.StartAdjustment = StartAdjustment
        CorTemp.EndAdjustment = EndAdjustment
        CorTemp.SpeedReduction = SpeedReduction
        CorTemp.InternalAdjustmentX = InternalAdjustmentX
        CorTemp.InternalAdjustmentY = InternalAdjustmentY
        CorTemp.BitCode = BitCode
        CorTemp.TOffset = TOffset
        CorTemp.TipCorrection = TipCorrection
        CorTemp.BladeExitRotation = BladeExitRotation
        CorTemp.BottomOffset = BottomOffset
        CorTemp.OffsetZCWCorner = OffsetZCWCorner
        CorTemp.OffsetZCCWCorner = OffsetZCCWCorner
        CorTemp.OffsetZCWNoCorner = OffsetZCWNoCorner
        CorTemp.OffsetZCCWNoCorner = OffsetZCCWNoCorner
        CorTemp.BreakthroughSpeed = BreakthroughSpeed
        CorTemp.RotationSpeed = RotationSpeed
        CorTemp.StraightLineSpeed = StraightLineSpeed
        CorTemp.RadialSpeed = RadialSpeed
        CorTemp.DiagonalSpeed = DiagonalSpeed
        CorTemp.Steps = Steps
        CorTemp.ConventionalCut = ConventionalCut
        CorTemp.LastStepThickness = LastStepThickness
        CorTemp.HeadDepthCorrection = HeadDepthCorrection
        CorTemp.OffsetQuotaAria = OffsetQuotaAria
        CorTemp.LASTStepStraightLineSpeed = LASTStepStraightLineSpeed
        CorTemp.LASTStepRadialSpeed = LASTStepRadialSpeed
        CorTemp.LASTStepDiagonalSpeed = LASTStepDiagonalSpeed
        CorTemp.CleaningPassOffset = CleaningPassOffset
        CorTemp.At94 = At94
        CorTemp.CoilForce = CoilForce
        Return CorTemp
    End Function

    ''' <summary>
    ''' True when no correction value differs from its default: zero for the doubles, 1 for Steps
    ''' and True for ConventionalCut. The key strings and CutTypeCode are not checked, so records
    ''' with different keys can all be all-zero. Example: a record whose only change is Steps = 2
    ''' gives False; a fresh instance gives True.
    ''' </summary>
    Public Function AllZero() As Boolean
        Return Not (KnobDepth <> 0 Or HeadKnobDepth <> 0 Or StartAdjustment <> 0 Or EndAdjustment <> 0 Or SpeedReduction <> 0 Or _
               InternalAdjustmentX <> 0 Or InternalAdjustmentY <> 0 Or TOffset <> 0 Or TipCorrection <> 0 Or BladeExitRotation <> 0 Or _
               BottomOffset <> 0 Or OffsetZCWCorner <> 0 Or OffsetZCCWCorner <> 0 Or OffsetZCWNoCorner <> 0 Or OffsetZCCWNoCorner <> 0 Or _
               BreakthroughSpeed <> 0 Or RotationSpeed <> 0 Or StraightLineSpeed <> 0 Or RadialSpeed <> 0 Or _
               DiagonalSpeed <> 0 Or Steps <> 1 Or Not ConventionalCut Or LastStepThickness <> 0 Or _
               HeadDepthCorrection <> 0 Or OffsetQuotaAria <> 0 Or LASTStepStraightLineSpeed <> 0 Or LASTStepRadialSpeed <> 0 Or _
               LASTStepDiagonalSpeed <> 0 Or CleaningPassOffset <> 0 Or At94 <> 0 Or CoilForce <> 0)
    End Function

    ''' <summary>
    ''' Brings an existing file up to the structure the loaders expect: for each of sixteen element
    ''' names, every MatDbCorrections row that lacks it gets one with its default value. The file is
    ''' saved only if something was added.
    ''' </summary>
    Private Shared Sub AggiornaStruttura(ByVal Nomefile As String)
        Dim modificato As Boolean = False
        Dim doc As XDocument = XDocument.Load(Nomefile)
        Dim find As Boolean = False

        'aggiornamento velocità di rottura
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            ' The inner loop checks every child element's name. SetElementValue then appends the
            ' new element at the end of the row, which works because the loaders look elements up
            ' by name, not by position.
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "BreakthroughSpeed" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("BreakthroughSpeed", 0)
            Else
                find = False
            End If
        Next
        ' Each block that follows repeats the same pattern for one more element name. A new field
        ' needs another block with the value its property defaults to, so that loaded rows and
        ' fresh instances agree.
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "RotationSpeed" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("RotationSpeed", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "StraightLineSpeed" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("StraightLineSpeed", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "RadialSpeed" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("RadialSpeed", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "DiagonalSpeed" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("DiagonalSpeed", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "Steps" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                ' Steps gets 1 rather than 0, matching the property default, so a completed row
                ' loads as a single-pass correction.
                item.SetElementValue("Steps", 1)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "ConventionalCut" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                ' Written as the text "true", which CBool in the loaders reads back as True.
                item.SetElementValue("ConventionalCut", True)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "LastStepThickness" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("LastStepThickness", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "HeadDepthCorrection" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("HeadDepthCorrection", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "OffsetQuotaAria" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("OffsetQuotaAria", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "LASTStepStraightLineSpeed" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("LASTStepStraightLineSpeed", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "LASTStepRadialSpeed" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("LASTStepRadialSpeed", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "LASTStepDiagonalSpeed" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("LASTStepDiagonalSpeed", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "CleaningPassOffset" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("CleaningPassOffset", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "At94" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("At94", 0)
            Else
                find = False
            End If
        Next
        For Each item As XElement In doc.Descendants("MatDbCorrections")
            find = False
            Dim elements = item.Elements
            For Each child As XElement In elements
                If child.Name.ToString = "CoilForce" Then
                    find = True
                End If
            Next
            If Not find Then
                modificato = True
                item.SetElementValue("CoilForce", 0)
            Else
                find = False
            End If
        Next
        ' Saving only on change leaves an already complete file untouched; the loaders then read
        ' the file from disk again.
        If modificato Then
            doc.Save(Nomefile)
        End If
    End Sub

End Class
End Namespace
