' Holds one set of cutting settings per entry and loads such entries from an XML file. The
' settings are string codes, double-valued offsets, adjustments and wait times, and two boolean
' flags. The shared loadMatDet first upgrades the file in place. For every CuttingParameter
' element it adds each missing newer child with a default value, moves ExternalAdjustment X and Y
' values into the FDCut fields for keys ending in "_R", and saves the document back to the same
' path. It then reloads that file, builds one CuttingParameter per element (optionally for one
' MatCode only), turns dashes in BitCode into dots, and may append a built-in ROUTERBRONZE entry.
' The upgrade must run before the projection, because the projection reads .Value from every child
' element and a missing one raises NullReferenceException.
Imports System.Xml
Imports System.Xml.Linq

Namespace VStudioClass
Public Class CuttingParameter
    ''' <summary>
    ''' Every field backs the property of the same name, and loadMatDet fills it from the child
    ''' element with that name. The fields from _Key through _ExternalAdjustmentY get no default
    ''' when their element is missing. Each CuttingParameter element in the file must already carry
    ''' those elements, or the projection throws.
    ''' </summary>
    Private _Key As String
    Private _Description As String
    Private _ToolCode As String
    Private _Icon As String
    Private _MatCode As String
    Private _OffsetZCWCorner As Double
    Private _OffsetZCCWCorner As Double
    Private _OffsetZCWNoCorner As Double
    Private _OffsetZCCWNoCorner As Double
    Private _KnobDepth As Double
    Private _BladeExitRotation As Double
    Private _StartAdjustment As Double
    Private _EndAdjustment As Double
    Private _SpeedReduction As Double
    Private _InternalAdjustmentX As Double
    Private _InternalAdjustmentY As Double
    Private _ExternalAdjustmentX As Double
    Private _ExternalAdjustmentY As Double
    ''' <summary>
    ''' loadMatDet adds these two when they are missing. They get 0, or, for keys ending in "_R",
    ''' they take over the ExternalAdjustmentX or ExternalAdjustmentY value.
    ''' </summary>
    Private _ExternalAdjustmentXFDCut As Double
    Private _ExternalAdjustmentYFDCut As Double
    ''' <summary>
    ''' From here down, loadMatDet gives each field a default when its element is missing: 0 for the
    ''' doubles, False for the two booleans and "-----" for _BitCode.
    ''' </summary>
    Private _StartAdjustmentReverse As Double
    Private _EndAdjustmentReverse As Double
    Private _HeadDepthOffset As Double
    Private _BitCode As String
    Private _TempoAttesaLamaBASSA As Double
    Private _TempoAttesaLamaALTA As Double
    Private _TempoAttesaTestaBASSA As Double
    Private _TempoAttesaTestaALTA As Double
    Private _UseSlowDropDownSquare As Boolean
    Private _DisableSlowDropDownCircle As Boolean
    Private _VCutOffset As Double
    Private _TipCorrection As Double
    Private _TempoAttesaLamaBASSACorner As Double
    Private _HeadKnobDepth As Double
    Private _PerforatingCutL As Double
    Private _PerforatingSpaceL As Double
    Private _BladeDepthOffset As Double

    ''' <summary>
    ''' During loading, a Key ending in "_R" decides whether the ExternalAdjustmentX and Y values
    ''' migrate into the FDCut fields. The added built-in entry also uses "ROUTERBRONZE" as its Key.
    ''' </summary>
    Public Property Key() As String
        Get
            Key = _Key
        End Get
        Set(ByVal value As String)
            _Key = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Description = _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    ''' <summary>
    ''' loadMatDet looks for an entry with ToolCode "ROUTERBRONZE" under MatCode "GHOST_MATERIAL" to
    ''' decide whether to append its built-in entry, using exact string comparison.
    ''' </summary>
    Public Property ToolCode() As String
        Get
            ToolCode = _ToolCode
        End Get
        Set(ByVal value As String)
            _ToolCode = value
        End Set
    End Property

    Public Property Icon() As String
        Get
            Icon = _Icon
        End Get
        Set(ByVal value As String)
            _Icon = value
        End Set
    End Property

    ''' <summary>
    ''' This is the value loadMatDet filters on when its MatCode argument is not empty. An entry
    ''' whose MatCode element is missing never matches that filter.
    ''' </summary>
    Public Property MatCode() As String
        Get
            MatCode = _MatCode
        End Get
        Set(ByVal value As String)
            _MatCode = value
        End Set
    End Property

    Public Property OffsetZCWCorner() As Double
        Get
            OffsetZCWCorner = _OffsetZCWCorner
        End Get
        Set(ByVal value As Double)
            _OffsetZCWCorner = value
        End Set
    End Property

    Public Property OffsetZCCWCorner() As Double
        Get
            OffsetZCCWCorner = _OffsetZCCWCorner
        End Get
        Set(ByVal value As Double)
            _OffsetZCCWCorner = value
        End Set
    End Property

    Public Property OffsetZCWNoCorner() As Double
        Get
            OffsetZCWNoCorner = _OffsetZCWNoCorner
        End Get
        Set(ByVal value As Double)
            _OffsetZCWNoCorner = value
        End Set
    End Property

    Public Property OffsetZCCWNoCorner() As Double
        Get
            OffsetZCCWNoCorner = _OffsetZCCWNoCorner
        End Get
        Set(ByVal value As Double)
            _OffsetZCCWNoCorner = value
        End Set
    End Property

    Public Property KnobDepth() As Double
        Get
            KnobDepth = _KnobDepth
        End Get
        Set(ByVal value As Double)
            _KnobDepth = value
        End Set
    End Property

    Public Property BladeExitRotation() As Double
        Get
            BladeExitRotation = _BladeExitRotation
        End Get
        Set(ByVal value As Double)
            _BladeExitRotation = value
        End Set
    End Property

    Public Property StartAdjustment() As Double
        Get
            StartAdjustment = _StartAdjustment
        End Get
        Set(ByVal value As Double)
            _StartAdjustment = value
        End Set
    End Property

    Public Property EndAdjustment() As Double
        Get
            EndAdjustment = _EndAdjustment
        End Get
        Set(ByVal value As Double)
            _EndAdjustment = value
        End Set
    End Property

    Public Property SpeedReduction() As Double
        Get
            SpeedReduction = _SpeedReduction
        End Get
        Set(ByVal value As Double)
            _SpeedReduction = value
        End Set
    End Property

    Public Property InternalAdjustmentX() As Double
        Get
            InternalAdjustmentX = _InternalAdjustmentX
        End Get
        Set(ByVal value As Double)
            _InternalAdjustmentX = value
        End Set
    End Property

    Public Property InternalAdjustmentY() As Double
        Get
            InternalAdjustmentY = _InternalAdjustmentY
        End Get
        Set(ByVal value As Double)
            _InternalAdjustmentY = value
        End Set
    End Property

    Public Property ExternalAdjustmentX() As Double
        Get
            ExternalAdjustmentX = _ExternalAdjustmentX
        End Get
        Set(ByVal value As Double)
            _ExternalAdjustmentX = value
        End Set
    End Property

    Public Property ExternalAdjustmentY() As Double
        Get
            ExternalAdjustmentY = _ExternalAdjustmentY
        End Get
        Set(ByVal value As Double)
            _ExternalAdjustmentY = value
        End Set
    End Property

    ''' <summary>
    ''' Filled during loading for entries that lack it. For a "_R" key, the migration in loadMatDet
    ''' moves the old ExternalAdjustmentX value here and sets that field to 0.
    ''' </summary>
    Public Property ExternalAdjustmentXFDCut() As Double
        Get
            ExternalAdjustmentXFDCut = _ExternalAdjustmentXFDCut
        End Get
        Set(ByVal value As Double)
            _ExternalAdjustmentXFDCut = value
        End Set
    End Property

    Public Property ExternalAdjustmentYFDCut() As Double
        Get
            ExternalAdjustmentYFDCut = _ExternalAdjustmentYFDCut
        End Get
        Set(ByVal value As Double)
            _ExternalAdjustmentYFDCut = value
        End Set
    End Property


    Public Property StartAdjustmentReverse() As Double
        Get
            StartAdjustmentReverse = _StartAdjustmentReverse
        End Get
        Set(ByVal value As Double)
            _StartAdjustmentReverse = value
        End Set
    End Property
    Public Property EndAdjustmentReverse() As Double
        Get
            EndAdjustmentReverse = _EndAdjustmentReverse
        End Get
        Set(ByVal value As Double)
            _EndAdjustmentReverse = value
        End Set
    End Property
    Public Property HeadDepthOffset() As Double
        Get
            HeadDepthOffset = _HeadDepthOffset
        End Get
        Set(ByVal value As Double)
            _HeadDepthOffset = value
        End Set
    End Property


    ''' <summary>
    ''' The file holds BitCode with dashes. loadMatDet returns it with every "-" replaced by ".",
    ''' unless it is exactly the placeholder "-----", which is also the default written for entries
    ''' that lack a BitCode. The added ROUTERBRONZE entry leaves it Nothing.
    ''' </summary>
    Public Property BitCode() As String
        Get
            BitCode = _BitCode
        End Get
        Set(ByVal value As String)
            _BitCode = value
        End Set
    End Property

    Public Property TempoAttesaLamaBASSA() As Double
        Get
            TempoAttesaLamaBASSA = _TempoAttesaLamaBASSA
        End Get
        Set(ByVal value As Double)
            _TempoAttesaLamaBASSA = value
        End Set
    End Property

    Public Property TempoAttesaLamaALTA() As Double
        Get
            TempoAttesaLamaALTA = _TempoAttesaLamaALTA
        End Get
        Set(ByVal value As Double)
            _TempoAttesaLamaALTA = value
        End Set
    End Property


    Public Property TempoAttesaTestaBASSA() As Double
        Get
            TempoAttesaTestaBASSA = _TempoAttesaTestaBASSA
        End Get
        Set(ByVal value As Double)
            _TempoAttesaTestaBASSA = value
        End Set
    End Property
    Public Property TempoAttesaTestaALTA() As Double
        Get
            TempoAttesaTestaALTA = _TempoAttesaTestaALTA
        End Get
        Set(ByVal value As Double)
            _TempoAttesaTestaALTA = value
        End Set
    End Property


    ''' <summary>
    ''' Both boolean properties are loaded with CBool from the element text, so the file must hold
    ''' text CBool accepts, such as "true" or "false". The default loadMatDet writes is False, saved
    ''' as "false".
    ''' </summary>
    Public Property UseSlowDropDownSquare() As Boolean
        Get
            UseSlowDropDownSquare = _UseSlowDropDownSquare
        End Get
        Set(ByVal value As Boolean)
            _UseSlowDropDownSquare = value
        End Set
    End Property

    Public Property DisableSlowDropDownCircle() As Boolean
        Get
            Return _DisableSlowDropDownCircle
        End Get
        Set(ByVal value As Boolean)
            _DisableSlowDropDownCircle = value
        End Set
    End Property

    Public Property VCutOffset() As Double
        Get
            VCutOffset = _VCutOffset
        End Get
        Set(ByVal value As Double)
            _VCutOffset = value
        End Set
    End Property


    Public Property TipCorrection() As Double
        Get
            TipCorrection = _TipCorrection
        End Get
        Set(ByVal value As Double)
            _TipCorrection = value
        End Set
    End Property

    Public Property TempoAttesaLamaBASSACorner() As Double
        Get
            TempoAttesaLamaBASSACorner = _TempoAttesaLamaBASSACorner
        End Get
        Set(ByVal value As Double)
            _TempoAttesaLamaBASSACorner = value
        End Set
    End Property


    Public Property HeadKnobDepth() As Double
        Get
            HeadKnobDepth = _HeadKnobDepth
        End Get
        Set(ByVal value As Double)
            _HeadKnobDepth = value
        End Set
    End Property

    Public Property PerforatingCutL() As Double
        Get
            PerforatingCutL = _PerforatingCutL
        End Get
        Set(ByVal value As Double)
            _PerforatingCutL = value
        End Set
    End Property

    Public Property PerforatingSpaceL() As Double
        Get
            PerforatingSpaceL = _PerforatingSpaceL
        End Get
        Set(ByVal value As Double)
            _PerforatingSpaceL = value
        End Set
    End Property
    Public Property BladeDepthOffset() As Double
        Get
            BladeDepthOffset = _BladeDepthOffset
        End Get
        Set(ByVal value As Double)
            _BladeDepthOffset = value
        End Set
    End Property

    ''' <summary>
    ''' Reads nomefile, rewrites it with missing elements filled in, and returns a new list of
    ''' entries. A non-empty MatCode keeps only entries with exactly that MatCode. The file must
    ''' exist and be writable, since it is saved back on every call even when nothing was added.
    ''' Errors from reading, parsing, saving or CBool are not caught here and reach the caller.
    ''' </summary>
    Shared Function loadMatDet(nomefile As String, Optional MatCode As String = "") As List(Of CuttingParameter)
        Dim MATSList = New List(Of CuttingParameter)

        MATSList.Clear()

        ' The same settings serve both loads below. DTDs are parsed, but with XmlResolver set to
        ' Nothing no external DTD or entity is fetched, and entity expansion is capped at
        ' 10,000,000 characters. IgnoreWhitespace drops whitespace-only text nodes, so the saved
        ' file is laid out by XDocument.Save rather than keeping its original layout.
        Dim impostazioni As New XmlReaderSettings()
        impostazioni.DtdProcessing = DtdProcessing.Parse
        impostazioni.XmlResolver = Nothing
        impostazioni.MaxCharactersFromEntities = 10000000
        impostazioni.IgnoreWhitespace = True

        Dim XDO As XDocument
        ' The Using block closes the reader, and so releases the file, before XDO.Save writes to
        ' the same path. Saving while the reader still held the file open could fail with a
        ' sharing error.
        Using lettore As XmlReader = XmlReader.Create(nomefile, impostazioni)
            XDO = XDocument.Load(lettore)
        End Using
        Dim elementi As XElement
        ' Descendants matches CuttingParameter elements at any depth that have no namespace. An
        ' element in a namespace has a different XName and is skipped here and in both
        ' projections.
        For Each elementi In XDO.Descendants("CuttingParameter")
            ' trovato must be False before each scan below. Each block resets it in its Else
            ' branch, and when the element was not found it is already False, so every following
            ' scan starts clean.
            Dim trovato As Boolean
            trovato = False
            Dim presente As XElement
            ' Each scan walks all direct children and sets trovato on a name match, without
            ' examining grandchildren. Name.ToString includes any namespace in braces, so only an
            ' unqualified child with exactly this name counts.
            For Each presente In elementi.Elements

                If presente.Name.ToString = "StartAdjustmentReverse" Then trovato = True
            Next
            If trovato = False Then

                ' SetElementValue appends a new child at the end of the element when the name is
                ' absent. The integer 0 is stored as the text "0", which Val later reads back as
                ' 0.
                elementi.SetElementValue("StartAdjustmentReverse", 0)
            Else
                trovato = False
            End If
            For Each presente In elementi.Elements
                If presente.Name.ToString = "EndAdjustmentReverse" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("EndAdjustmentReverse", 0)
            Else
                trovato = False
            End If

            For Each presente In elementi.Elements
                If presente.Name.ToString = "HeadDepthOffset" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("HeadDepthOffset", 0)
            Else
                trovato = False
            End If
            For Each presente In elementi.Elements
                If presente.Name.ToString = "BitCode" Then trovato = True
            Next
            If trovato = False Then
                ' BitCode defaults to the placeholder "-----" rather than 0, and the dash-to-dot
                ' pass after loading leaves that exact string untouched.
                elementi.SetElementValue("BitCode", "-----")
            Else
                trovato = False
            End If
            For Each presente In elementi.Elements
                If presente.Name.ToString = "TempoAttesaLamaBASSA" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("TempoAttesaLamaBASSA", 0)
            Else
                trovato = False
            End If
            For Each presente In elementi.Elements
                If presente.Name.ToString = "TempoAttesaLamaALTA" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("TempoAttesaLamaALTA", 0)
            Else
                trovato = False
            End If
            For Each presente In elementi.Elements
                If presente.Name.ToString = "TempoAttesaTestaBASSA" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("TempoAttesaTestaBASSA", 0)
            Else
                trovato = False
            End If
            For Each presente In elementi.Elements
                If presente.Name.ToString = "TempoAttesaTestaALTA" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("TempoAttesaTestaALTA", 0)
            Else
                trovato = False
            End If

            For Each presente In elementi.Elements
                If presente.Name.ToString = "UseSlowDropDownSquare" Then trovato = True
            Next
            If trovato = False Then
                ' The Boolean False is written as "false", which CBool in the projection parses
                ' back to False.
                elementi.SetElementValue("UseSlowDropDownSquare", False)
            Else
                trovato = False
            End If
            For Each presente In elementi.Elements
                If presente.Name.ToString = "DisableSlowDropDownCircle" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("DisableSlowDropDownCircle", False)
            Else
                trovato = False
            End If


            For Each presente In elementi.Elements
                If presente.Name.ToString = "VCutOffset" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("VCutOffset", 0)
            Else
                trovato = False
            End If

            For Each presente In elementi.Elements
                If presente.Name.ToString = "TipCorrection" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("TipCorrection", 0)
            Else
                trovato = False
            End If

            For Each presente In elementi.Elements
                If presente.Name.ToString = "TempoAttesaLamaBASSACorner" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("TempoAttesaLamaBASSACorner", 0)
            Else
                trovato = False
            End If
            For Each presente In elementi.Elements
                If presente.Name.ToString = "HeadKnobDepth" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("HeadKnobDepth", 0)
            Else
                trovato = False
            End If
            For Each presente In elementi.Elements
                If presente.Name.ToString = "PerforatingCutL" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("PerforatingCutL", 0)
            Else
                trovato = False
            End If
            For Each presente In elementi.Elements
                If presente.Name.ToString = "PerforatingSpaceL" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("PerforatingSpaceL", 0)
            Else
                trovato = False
            End If
            For Each presente In elementi.Elements
                If presente.Name.ToString = "ExternalAdjustmentXFDCut" Then trovato = True
            Next
            If trovato = False Then
                ' Migration for entries that predate the FDCut fields. For keys ending in "_R",
                ' the old ExternalAdjustmentX value moves into ExternalAdjustmentXFDCut, and
                ' ExternalAdjustmentX becomes 0. For example, X=1.5 on "ABC_R" becomes XFDCut=1.5,
                ' X=0. Other keys keep X and get XFDCut=0. Key must exist here, because EndsWith
                ' on a missing Key raises NullReferenceException.
                If elementi.<Key>.Value.EndsWith("_R") Then
                    elementi.SetElementValue("ExternalAdjustmentXFDCut", elementi.<ExternalAdjustmentX>.Value)
                    elementi.SetElementValue("ExternalAdjustmentX", 0)
                Else elementi.SetElementValue("ExternalAdjustmentXFDCut", 0)
                End If
            Else
                trovato = False
            End If

            For Each presente In elementi.Elements
                If presente.Name.ToString = "ExternalAdjustmentYFDCut" Then trovato = True
            Next
            If trovato = False Then
                ' Same migration as for the X pair, decided separately. A file that already has
                ' ExternalAdjustmentXFDCut but lacks ExternalAdjustmentYFDCut migrates only the Y
                ' value.
                If elementi.<Key>.Value.EndsWith("_R") Then
                    elementi.SetElementValue("ExternalAdjustmentYFDCut", elementi.<ExternalAdjustmentY>.Value)
                    elementi.SetElementValue("ExternalAdjustmentY", 0)
                Else elementi.SetElementValue("ExternalAdjustmentYFDCut", 0)
                End If
            Else
                trovato = False
            End If

            ' Last of the upgrade checks. Any element the projections read that has no such block
            ' here must already be present in the file.
            For Each presente In elementi.Elements
                If presente.Name.ToString = "BladeDepthOffset" Then trovato = True
            Next
            If trovato = False Then
                elementi.SetElementValue("BladeDepthOffset", 0)
            Else
                trovato = False
            End If
        Next
        ' Saves every upgraded element back over nomefile on each call, even when no element was
        ' added. The file on disk therefore matches what the projection reads next.
        XDO.Save(nomefile)
        Dim XDOR As XDocument
        ' The projection works on this freshly read copy of the saved file rather than on XDO, so
        ' it sees exactly the text that was written.
        Using lettore As XmlReader = XmlReader.Create(nomefile, impostazioni)
            XDOR = XDocument.Load(lettore)
        End Using

        ' In VB string comparison Nothing equals "", so passing Nothing for MatCode also returns
        ' every entry. The two branches build identical objects, and the second only adds the
        ' MatCode filter. There, CType on the XElement yields Nothing for a missing MatCode
        ' element, so such entries are dropped instead of throwing.
        If MatCode = "" Then

            ' Builds one object per element. Val parses the leading number with a period as
            ' decimal separator whatever the culture, and gives 0 for empty text: "1.5" gives 1.5,
            ' "1,5" gives 1 and "abc" gives 0. CBool throws InvalidCastException on text it cannot
            ' read as a Boolean. A missing element that got no default makes .Value throw
            ' NullReferenceException.
            MATSList = (From tdet In XDOR.Descendants("CuttingParameter")
                        Select New CuttingParameter With {.Key = tdet.Element("Key").Value,
                                                          .Description = tdet.Element("Description").Value,
                                                          .ToolCode = tdet.Element("ToolCode").Value,
                                                          .Icon = tdet.Element("Icon").Value,
                                                          .MatCode = tdet.Element("MatCode").Value,
                                                          .OffsetZCWCorner = Val(tdet.Element("OffsetZCWCorner").Value),
                                                          .OffsetZCCWCorner = Val(tdet.Element("OffsetZCCWCorner").Value),
                                                          .OffsetZCWNoCorner = Val(tdet.Element("OffsetZCWNoCorner").Value),
                                                          .OffsetZCCWNoCorner = Val(tdet.Element("OffsetZCCWNoCorner").Value),
                                                          .KnobDepth = Val(tdet.Element("KnobDepth").Value),
                                                          .BladeExitRotation = Val(tdet.Element("BladeExitRotation").Value),
                                                          .StartAdjustment = Val(tdet.Element("StartAdjustment").Value),
                                                          .EndAdjustment = Val(tdet.Element("EndAdjustment").Value),
                                                          .StartAdjustmentReverse = Val(tdet.Element("StartAdjustmentReverse").Value),
                                                          .EndAdjustmentReverse = Val(tdet.Element("EndAdjustmentReverse").Value),
                                                          .SpeedReduction = Val(tdet.Element("SpeedReduction").Value),
                                                          .InternalAdjustmentX = Val(tdet.Element("InternalAdjustmentX").Value),
                                                          .InternalAdjustmentY = Val(tdet.Element("InternalAdjustmentY").Value),
                                                          .ExternalAdjustmentX = Val(tdet.Element("ExternalAdjustmentX").Value),
                                                          .ExternalAdjustmentXFDCut = Val(tdet.Element("ExternalAdjustmentXFDCut").Value),
                                                          .ExternalAdjustmentYFDCut = Val(tdet.Element("ExternalAdjustmentYFDCut").Value),
                                                          .HeadDepthOffset = Val(tdet.Element("HeadDepthOffset").Value),
                                                          .BitCode = tdet.Element("BitCode").Value,
                                                          .TempoAttesaLamaALTA = Val(tdet.Element("TempoAttesaLamaALTA").Value),
                                                          .TempoAttesaLamaBASSA = Val(tdet.Element("TempoAttesaLamaBASSA").Value),
                                                          .TempoAttesaTestaALTA = Val(tdet.Element("TempoAttesaTestaALTA").Value),
                                                          .TempoAttesaTestaBASSA = Val(tdet.Element("TempoAttesaTestaBASSA").Value),
                                                          .UseSlowDropDownSquare = CBool(tdet.Element("UseSlowDropDownSquare").Value),
                                                            .DisableSlowDropDownCircle = CBool(tdet.Element("DisableSlowDropDownCircle").Value),
                                                          .VCutOffset = Val(tdet.Element("VCutOffset").Value),
                                                          .TipCorrection = Val(tdet.Element("TipCorrection").Value),
                                                          .TempoAttesaLamaBASSACorner = Val(tdet.Element("TempoAttesaLamaBASSACorner").Value),
                                                          .HeadKnobDepth = Val(tdet.Element("HeadKnobDepth").Value),
                                                          .PerforatingCutL = Val(tdet.Element("PerforatingCutL").Value),
                                                          .PerforatingSpaceL = Val(tdet.Element("PerforatingSpaceL").Value),
                                                          .BladeDepthOffset = Val(tdet.Element("BladeDepthOffset").Value),
                                                          .ExternalAdjustmentY = Val(tdet.Element("ExternalAdjustmentY").Value)
                           }).ToList

        Else
            'MatCode spefificato

            MATSList = (From tdet In XDOR.Descendants("CuttingParameter") Where CType(tdet.Element("MatCode"), String) = MatCode
                        Select New CuttingParameter With {.Key = tdet.Element("Key").Value,
                                                          .Description = tdet.Element("Description").Value,
                                                          .ToolCode = tdet.Element("ToolCode").Value,
                                                          .Icon = tdet.Element("Icon").Value,
                                                          .MatCode = tdet.Element("MatCode").Value,
                                                          .OffsetZCWCorner = Val(tdet.Element("OffsetZCWCorner").Value),
                                                          .OffsetZCCWCorner = Val(tdet.Element("OffsetZCCWCorner").Value),
                                                          .OffsetZCWNoCorner = Val(tdet.Element("OffsetZCWNoCorner").Value),
                                                          .OffsetZCCWNoCorner = Val(tdet.Element("OffsetZCCWNoCorner").Value),
                                                          .KnobDepth = Val(tdet.Element("KnobDepth").Value),
                                                          .BladeExitRotation = Val(tdet.Element("BladeExitRotation").Value),
                                                          .StartAdjustment = Val(tdet.Element("StartAdjustment").Value),
                                                          .EndAdjustment = Val(tdet.Element("EndAdjustment").Value),
                                                          .StartAdjustmentReverse = Val(tdet.Element("StartAdjustmentReverse").Value),
                                                          .EndAdjustmentReverse = Val(tdet.Element("EndAdjustmentReverse").Value),
                                                          .SpeedReduction = Val(tdet.Element("SpeedReduction").Value),
                                                          .InternalAdjustmentX = Val(tdet.Element("InternalAdjustmentX").Value),
                                                          .InternalAdjustmentY = Val(tdet.Element("InternalAdjustmentY").Value),
                                                          .ExternalAdjustmentX = Val(tdet.Element("ExternalAdjustmentX").Value),
                                                          .ExternalAdjustmentXFDCut = Val(tdet.Element("ExternalAdjustmentXFDCut").Value),
                                                          .ExternalAdjustmentYFDCut = Val(tdet.Element("ExternalAdjustmentYFDCut").Value),
                                                          .HeadDepthOffset = Val(tdet.Element("HeadDepthOffset").Value),
                                                          .BitCode = tdet.Element("BitCode").Value,
                                                          .TempoAttesaLamaALTA = Val(tdet.Element("TempoAttesaLamaALTA").Value),
                                                          .TempoAttesaLamaBASSA = Val(tdet.Element("TempoAttesaLamaBASSA").Value),
                                                          .TempoAttesaTestaALTA = Val(tdet.Element("TempoAttesaTestaALTA").Value),
                                                          .TempoAttesaTestaBASSA = Val(tdet.Element("TempoAttesaTestaBASSA").Value),
                                                          .UseSlowDropDownSquare = CBool(tdet.Element("UseSlowDropDownSquare").Value),
                                                            .DisableSlowDropDownCircle = CBool(tdet.Element("DisableSlowDropDownCircle").Value),
                                                          .VCutOffset = Val(tdet.Element("VCutOffset").Value),
                                                          .TipCorrection = Val(tdet.Element("TipCorrection").Value),
                                                          .TempoAttesaLamaBASSACorner = Val(tdet.Element("TempoAttesaLamaBASSACorner").Value),
                                                          .HeadKnobDepth = Val(tdet.Element("HeadKnobDepth").Value),
                                                          .PerforatingCutL = Val(tdet.Element("PerforatingCutL").Value),
                                                          .PerforatingSpaceL = Val(tdet.Element("PerforatingSpaceL").Value),
                                                          .BladeDepthOffset = Val(tdet.Element("BladeDepthOffset").Value),
                                                          .ExternalAdjustmentY = Val(tdet.Element("ExternalAdjustmentY").Value)
                           }).ToList

        End If
        ' Rewrites BitCode in memory only, so the file keeps its dashes. For example, "3-2-1"
        ' becomes "3.2.1" while "-----" stays as is, but "----" becomes "....". The ROUTERBRONZE
        ' entry added below is not in the list yet, so its Nothing BitCode never reaches Replace.
        For Each cp As CuttingParameter In MATSList
            If cp.BitCode <> "-----" Then cp.BitCode = cp.BitCode.Replace("-", ".")
        Next




        ' The built-in entry is considered only when the list can contain GHOST_MATERIAL entries,
        ' that is, with no filter or with a filter on exactly that code.
        If MatCode = "GHOST_MATERIAL" Or MatCode = "" Then

            Dim Existe = False
            For Each cp As CuttingParameter In MATSList
                ' A match needs both MatCode GHOST_MATERIAL and ToolCode ROUTERBRONZE. The Key is
                ' not checked, so an entry with that pair under any key suppresses the added one.
                If cp.MatCode = "GHOST_MATERIAL" And cp.ToolCode = "ROUTERBRONZE" Then
                    Existe = True
                    Exit For
                End If

            Next
            If Not Existe Then
                ' The added entry sets only Key, ToolCode, Description, MatCode and Icon, so every
                ' numeric field stays 0, both flags False and BitCode Nothing. It is never written
                ' to the file, so it is rebuilt on each call while the file lacks a matching
                ' entry.
                Dim cp = New CuttingParameter
                cp.Key = "ROUTERBRONZE"
                cp.ToolCode = "ROUTERBRONZE"
                cp.Description = "ROUTERBRONZE"
                cp.MatCode = "GHOST_MATERIAL"
                cp.Icon = "bronze"
                MATSList.Add(cp)
            End If

        End If
        ' Each call returns a new list of new objects, and changing them does not update the file.
        Return MATSList
    End Function
End Class
End Namespace
