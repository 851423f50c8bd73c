' Keeps tool correction values, one set per tool and cut type, and saves and loads lists of them
' as an XML file through a DataSet and LINQ to XML. LoadFromFile is the entry point. If the file
' is absent, it fills the file from the tool file through BuildFromOldMode and WriteToXml. It then
' lets AggiornaStruttura add any missing OffsetZ element and parses every record element. Records
' are elements named "ToolCorrections", which is also the table name WriteToXml uses, so that name
' ties writing and reading together. GetDataTable and WriteDataTable work on the same file as a
' table, and Clone and AllZero work on one instance.
Namespace VStudioClass
''' <summary>
''' Holds the values for one tool code, cut type and cut side; the string fields stay Nothing until
''' set, and WriteToXml writes them as empty text.
''' </summary>
Public Class ToolCorrections
    Private _ToolCode As String

    ''' <summary>
    ''' Saved as the enum's numeric value and read back through Val and CType, so a number with no
    ''' matching member is kept as it is rather than rejected.
    ''' </summary>
    Private _CutTypeCode As EnumClass.TypeOfCut
    ''' <summary>
    ''' Filled from GetCutTypeName only by BuildFromOldMode; the loader takes whatever text the file
    ''' holds and does not rebuild it from the cut type.
    ''' </summary>
    Private _CutTypeDescription As String

    ''' <summary>
    ''' BuildFromOldMode only ever sets "FaceUP"; any other value comes from the file as written.
    ''' </summary>
    Private _CutSide As String

    Private _CorrectionStart As Double 'correzzione Start
    Private _CorrectionEnd As Double 'correzione End
    Private _OpenAngleCorrectionStart As Double 'correzione Angolo
    Private _OpenAngleCorrectionEnd As Double 'correzione angolo End
    Private _TipCorrection As Double 'correzione punta

    Private _OpeningSizeCorrectionX As Double
    Private _OpeningSizeCorrectionY As Double

    ''' <summary>
    ''' For V-groove records BuildFromOldMode puts the tool's counter-clockwise values in these two
    ''' fields, while CorrectionStart and CorrectionEnd hold the clockwise ones.
    ''' </summary>
    Private _CorrectionStartReturnCut As Double
    Private _CorrectionEndReturnCut As Double

    ''' <summary>
    ''' Files written before this element existed lack it; AggiornaStruttura adds it with 0 before
    ''' loading.
    ''' </summary>
    Private _OffsetZ As Double

#Region "Get/Set"


    Property ToolCode() As String

        Get
            Return _ToolCode
        End Get
        Set(ByVal value As String)

            _ToolCode = value
        End Set
    End Property

    Property CutTypeCode() As EnumClass.TypeOfCut

        Get
            Return _CutTypeCode
        End Get
        Set(ByVal value As EnumClass.TypeOfCut)

            _CutTypeCode = value
        End Set
    End Property

    Property CutTypeDescription() As String

        Get
            Return _CutTypeDescription
        End Get
        Set(ByVal value As String)

            _CutTypeDescription = value
        End Set
    End Property

    Property CutSide() As String

        Get
            Return _CutSide
        End Get
        Set(ByVal value As String)

            _CutSide = value
        End Set
    End Property

    Property CorrectionStart() As Double

        Get
            Return _CorrectionStart
        End Get
        Set(ByVal value As Double)

            _CorrectionStart = value
        End Set
    End Property

    Property CorrectionEnd() As Double

        Get
            Return _CorrectionEnd
        End Get
        Set(ByVal value As Double)

            _CorrectionEnd = value
        End Set
    End Property


    Property OpenAngleCorrectionStart() As Double

        Get
            Return _OpenAngleCorrectionStart
        End Get
        Set(ByVal value As Double)

            _OpenAngleCorrectionStart = value
        End Set
    End Property

    Property OpenAngleCorrectionEnd() As Double

        Get
            Return _OpenAngleCorrectionEnd
        End Get
        Set(ByVal value As Double)

            _OpenAngleCorrectionEnd = value
        End Set
    End Property


    Property TipCorrection() As Double
        Get
            Return _TipCorrection
        End Get
        Set(ByVal value As Double)

            _TipCorrection = value
        End Set
    End Property


    Property OpeningSizeCorrectionX() As Double

        Get
            Return _OpeningSizeCorrectionX
        End Get
        Set(ByVal value As Double)

            _OpeningSizeCorrectionX = value
        End Set
    End Property

    Property OpeningSizeCorrectionY() As Double

        Get
            Return _OpeningSizeCorrectionY
        End Get
        Set(ByVal value As Double)

            _OpeningSizeCorrectionY = value
        End Set
    End Property

    Property CorrectionStartReturnCut() As Double

        Get
            Return _CorrectionStartReturnCut
        End Get
        Set(ByVal value As Double)

            _CorrectionStartReturnCut = value
        End Set
    End Property


    Property CorrectionEndReturnCut() As Double

        Get
            Return _CorrectionEndReturnCut
        End Get
        Set(ByVal value As Double)

            _CorrectionEndReturnCut = value
        End Set
    End Property


    Property OffsetZ() As Double

        Get
            Return _OffsetZ
        End Get
        Set(ByVal value As Double)

            _OffsetZ = value
        End Set
    End Property

#End Region

#Region "Funzioni di legame con il file XML"

    ''' <summary>
    ''' Builds a one-table DataSet and overwrites the file with it; the table name becomes each
    ''' record's element name, which LoadFromFile searches for, and an empty list gives a file with
    ''' no records.
    ''' </summary>
    Public Shared Sub WriteToXml(ByVal NomeFile As String, ByVal ListaCorr As List(Of ToolCorrections))

        Dim ds As New DataSet
        Dim dtTools As New DataTable("ToolCorrections")

        dtTools.Columns.Add("ToolCode", GetType(String))
        dtTools.Columns.Add("CutTypeCode", GetType(Integer))
        dtTools.Columns.Add("CutTypeDescription", GetType(String))
        dtTools.Columns.Add("CutSide", GetType(String))

        dtTools.Columns.Add("CorrectionStart", GetType(Double))
        dtTools.Columns.Add("CorrectionEnd", GetType(Double))
        dtTools.Columns.Add("OpenAngleCorrectionStart", GetType(Double))
        dtTools.Columns.Add("OpenAngleCorrectionEnd", GetType(Double))
        dtTools.Columns.Add("TipCorrection", GetType(Double))

        dtTools.Columns.Add("OpeningSizeCorrectionX", GetType(Double))
        dtTools.Columns.Add("OpeningSizeCorrectionY", GetType(Double))

        dtTools.Columns.Add("CorrectionStartReturnCut", GetType(Double))
        dtTools.Columns.Add("CorrectionEndReturnCut", GetType(Double))

        dtTools.Columns.Add("OffsetZ", GetType(Double))
        dtTools.Columns.Add("@94", GetType(Double))


        ds.Tables.Add(dtTools)

        Dim i As Integer = 0
        ' i is kept in step with Rows.Add so that Rows(i) is always the row just added.
        For Each Corr As ToolCorrections In ListaCorr

            ds.Tables("ToolCorrections").Rows.Add()

            ' Nothing becomes an empty string so the element is still written; LoadFromFile reads
            ' each element with .Value, and a missing one would end the whole load in its Catch.
            ds.Tables("ToolCorrections").Rows(i)("ToolCode") = If(Corr.ToolCode, String.Empty)
            ' The enum goes into an Integer column, so its underlying number is stored.
            ds.Tables("ToolCorrections").Rows(i)("CutTypeCode") = Corr.CutTypeCode
            ds.Tables("ToolCorrections").Rows(i)("CutTypeDescription") = If(Corr.CutTypeDescription, String.Empty)
            ds.Tables("ToolCorrections").Rows(i)("CutSide") = If(Corr.CutSide, String.Empty)

            ds.Tables("ToolCorrections").Rows(i)("CorrectionStart") = Corr.CorrectionStart
            ds.Tables("ToolCorrections").Rows(i)("CorrectionEnd") = Corr.CorrectionEnd
            ds.Tables("ToolCorrections").Rows(i)("OpenAngleCorrectionStart") = Corr.OpenAngleCorrectionStart
            ds.Tables("ToolCorrections").Rows(i)("OpenAngleCorrectionEnd") = Corr.OpenAngleCorrectionEnd
            ds.Tables("ToolCorrections").Rows(i)("TipCorrection") = Corr.TipCorrection

            ds.Tables("ToolCorrections").Rows(i)("OpeningSizeCorrectionX") = Corr.OpeningSizeCorrectionX
            ds.Tables("ToolCorrections").Rows(i)("OpeningSizeCorrectionY") = Corr.OpeningSizeCorrectionY

            ds.Tables("ToolCorrections").Rows(i)("CorrectionStartReturnCut") = Corr.CorrectionStartReturnCut
            ds.Tables("ToolCorrections").Rows(i)("CorrectionEndReturnCut") = Corr.CorrectionEndReturnCut

            ds.Tables("ToolCorrections").Rows(i)("OffsetZ") = Corr.OffsetZ

            i += 1
        Next

        ds.WriteXml(NomeFile)
    End Sub

    ''' <summary>
    ''' Since WriteToXml writes no inline schema, the column layout is taken from the elements found
    ''' in the file.
    ''' </summary>
    Public Shared Function GetDataTable(ByVal NomeFile As String) As DataTable

        Dim ds As New DataSet()

        ds.ReadXmlSchema(NomeFile)
        ds.ReadXml(NomeFile)

        ' A file with no records can give no table, so an empty table is returned, named so that
        ' WriteDataTable writes records LoadFromFile can find.
        If ds.Tables.Count = 0 Then
            Return New DataTable("ToolCorrections")
        End If
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Writes the rows of dt with no conversion to ToolCorrections; the next LoadFromFile parses
    ''' them, and AggiornaStruttura adds OffsetZ where the table had no such column.
    ''' </summary>
    Public Shared Sub WriteDataTable(ByVal NomeFile As String, ByVal dt As DataTable)

        Dim ds As New DataSet

        ' A copy of the table is added, so a table that already belongs to another DataSet, such
        ' as the one returned by GetDataTable, can be saved. The table name becomes the record
        ' element name, so LoadFromFile finds the rows only if the table is named "ToolCorrections".
        ds.Tables.Add(dt.Copy())
        ds.WriteXml(NomeFile)

    End Sub

    ''' <summary>
    ''' Returns every record in the file, or an empty list if parsing fails; errors from creating or
    ''' updating the file are not caught here.
    ''' </summary>
    Public Shared Function LoadFromFile(ByVal NomeFile As String) As List(Of ToolCorrections)

        ' A missing file is filled from the tool file whose path is this one upper-cased with
        ' "TOOLCORRECTIONS" replaced by "TOOLS", e.g. "data\ToolCorrections.xml" becomes
        ' "DATA\TOOLS.XML"; writing the result means the tool file is read only on that first
        ' load.
        If Not System.IO.File.Exists(NomeFile) Then
            Dim tmpList As New List(Of ToolCorrections)
            tmpList = ToolCorrections.BuildFromOldMode(NomeFile.ToUpper.Replace("TOOLCORRECTIONS", "TOOLS"))
            ToolCorrections.WriteToXml(NomeFile, tmpList)
        End If

        ' Must run before parsing so every record has an OffsetZ element; it loads the file itself
        ' and saves only when it added something.
        AggiornaStruttura(NomeFile)

        Dim ToolCorrList As New List(Of ToolCorrections)

        Try
            ToolCorrList.Clear()
            ' Each element named "ToolCorrections" at any depth becomes one object. Val gives 0
            ' for empty or non-numeric text, and Format rounds to three decimals before the value
            ' goes back into a Double, e.g. "1.23456" is stored as 1.235.
            ToolCorrList = (From mats In XDocument.Load(NomeFile).Descendants("ToolCorrections")
                            Select New ToolCorrections With {.ToolCode = mats.Element("ToolCode").Value,
                                                        .CutTypeCode = CType(Val(mats.Element("CutTypeCode").Value), EnumClass.TypeOfCut),
                                                        .CutTypeDescription = mats.Element("CutTypeDescription").Value,
                                                        .CutSide = mats.Element("CutSide").Value,
                                                        .CorrectionStart = Format(Val(mats.Element("CorrectionStart").Value), "0.000"),
                                                        .CorrectionEnd = Format(Val(mats.Element("CorrectionEnd").Value), "0.000"),
                                                        .OpenAngleCorrectionStart = Format(Val(mats.Element("OpenAngleCorrectionStart").Value), "0.000"),
                                                        .OpenAngleCorrectionEnd = Format(Val(mats.Element("OpenAngleCorrectionEnd").Value), "0.000"),
                                                        .TipCorrection = Format(Val(mats.Element("TipCorrection").Value), "0.000"),
                                                        .OpeningSizeCorrectionX = Format(Val(mats.Element("OpeningSizeCorrectionX").Value), "0.000"),
                                                        .OpeningSizeCorrectionY = Format(Val(mats.Element("OpeningSizeCorrectionY").Value), "0.000"),
                                                        .CorrectionStartReturnCut = Format(Val(mats.Element("CorrectionStartReturnCut").Value), "0.000"),
                                                        .OffsetZ = Format(Val(mats.Element("OffsetZ").Value), "0.000"),
                                                        .CorrectionEndReturnCut = Format(Val(mats.Element("CorrectionEndReturnCut").Value), "0.000")
                                                        }).ToList
        Catch ex As Exception
            ' Any failure, such as a record missing one of these elements, shows the message and
            ' leaves the list empty, because the assignment above never completes.
            MsgBox(ex.Message)
        End Try

        Return ToolCorrList

    End Function

    ''' <summary>
    ''' Turns each tool from the tool file into up to three records (normal cut, V-groove, reverse
    ''' cut), each made only when at least one of its source values is non-zero, so a tool with all
    ''' zeros adds nothing.
    ''' </summary>
    Private Shared Function BuildFromOldMode(ByVal ToolsFileName As String) As List(Of ToolCorrections)

        Dim ToolsList As New List(Of Tools)
        Dim ToolCorrList As New List(Of ToolCorrections)

        ToolsList = Tools.LoadToolsFromFile(ToolsFileName, False)

        For Each Tool As Tools In ToolsList

            ' The normal-cut record copies start, end, both opening-angle and tip corrections; the
            ' other numeric fields stay 0.
            If (Tool.CorrectionStart <> 0) Or (Tool.CorrectionEnd <> 0) Or (Tool.OpenAngleCorrection <> 0) Or (Tool.OpenAngleCorrectionEnd <> 0) Or (Tool.TipCorrection <> 0) Then
                Dim tmpToolCorr As New ToolCorrections
                tmpToolCorr.ToolCode = Tool.ToolCode
                tmpToolCorr.CutTypeCode = EnumClass.TypeOfCut.normalCut
                tmpToolCorr.CutTypeDescription = GetCutTypeName(EnumClass.TypeOfCut.normalCut)
                tmpToolCorr.CutSide = "FaceUP"
                tmpToolCorr.CorrectionStart = Tool.CorrectionStart
                tmpToolCorr.CorrectionEnd = Tool.CorrectionEnd
                tmpToolCorr.OpenAngleCorrectionStart = Tool.OpenAngleCorrection
                tmpToolCorr.OpenAngleCorrectionEnd = Tool.OpenAngleCorrectionEnd
                tmpToolCorr.TipCorrection = Tool.TipCorrection
                ToolCorrList.Add(tmpToolCorr)
            End If

            ' Clockwise values go to the start and end fields and counter-clockwise values to the
            ' return-cut fields of a single V-groove record.
            If (Tool.correctionStartVGCW <> 0) Or (Tool.CorrectionEndVGCW <> 0) Or (Tool.CorrectionStartVGCCW <> 0) Or (Tool.CorrectionEndVGCCW <> 0) Then
                Dim tmpToolCorrVG As New ToolCorrections
                tmpToolCorrVG.ToolCode = Tool.ToolCode
                tmpToolCorrVG.CutTypeCode = EnumClass.TypeOfCut.VGroove
                tmpToolCorrVG.CutTypeDescription = GetCutTypeName(EnumClass.TypeOfCut.VGroove)
                tmpToolCorrVG.CutSide = "FaceUP"
                tmpToolCorrVG.CorrectionStart = Tool.correctionStartVGCW
                tmpToolCorrVG.CorrectionEnd = Tool.CorrectionEndVGCW
                tmpToolCorrVG.CorrectionStartReturnCut = Tool.CorrectionStartVGCCW
                tmpToolCorrVG.CorrectionEndReturnCut = Tool.CorrectionEndVGCCW
                ToolCorrList.Add(tmpToolCorrVG)
            End If

            ' The reverse-cut record carries start, end and opening-angle corrections but no tip
            ' correction.
            If (Tool.CorrectionStartReverseCut <> 0) Or (Tool.CorrectionEndReverseCut <> 0) Or (Tool.OpenAngleCorrectionRevC <> 0) Or (Tool.OpenAngleCorrectionEndRevC <> 0) Then
                Dim tmpToolCorrRev As New ToolCorrections
                tmpToolCorrRev.ToolCode = Tool.ToolCode
                tmpToolCorrRev.CutTypeCode = EnumClass.TypeOfCut.ReverseCut
                tmpToolCorrRev.CutTypeDescription = GetCutTypeName(EnumClass.TypeOfCut.ReverseCut)
                tmpToolCorrRev.CutSide = "FaceUP"
                tmpToolCorrRev.CorrectionStart = Tool.CorrectionStartReverseCut
                tmpToolCorrRev.CorrectionEnd = Tool.CorrectionEndReverseCut
                tmpToolCorrRev.OpenAngleCorrectionStart = Tool.OpenAngleCorrectionRevC
                tmpToolCorrRev.OpenAngleCorrectionEnd = Tool.OpenAngleCorrectionEndRevC
                ToolCorrList.Add(tmpToolCorrRev)
            End If

        Next

        Return ToolCorrList

    End Function

    ''' <summary>
    ''' Maps a cut type to a fixed English label; any member not listed gives an empty string.
    ''' </summary>
    Private Shared Function GetCutTypeName(ByVal ToC As EnumClass.TypeOfCut) As String

        Dim Result As String

        Select Case ToC
            Case EnumClass.TypeOfCut.normalCut

                Result = "Normal Cut"

            Case EnumClass.TypeOfCut.ReverseCut

                Result = "Reverse Cut"

            Case EnumClass.TypeOfCut.VGroove

                Result = "V-Groove"

            Case EnumClass.TypeOfCut.Decoration

                Result = "Decor"

            Case EnumClass.TypeOfCut.Creasing

                Result = "Creasing"

            Case EnumClass.TypeOfCut.Debossing

                Result = "Debossing"
            Case EnumClass.TypeOfCut.InnerCut

                Result = "InnerCut"
            Case EnumClass.TypeOfCut.HalfCut

                Result = "HalfCut"
            Case EnumClass.TypeOfCut.PerforatingCut

                Result = "PerforatingCut"
            Case EnumClass.TypeOfCut.VCut

                Result = "VCut"
            Case EnumClass.TypeOfCut.OscillatingCut

                Result = "OscillatingCut"
            Case EnumClass.TypeOfCut.BevelCut

                Result = "BevelCut"
            Case EnumClass.TypeOfCut.KissCut

                Result = "KissCut"
            Case EnumClass.TypeOfCut.Drop

                Result = "Drop"
            Case Else

                Result = ""
        End Select

        Return Result
    End Function


#End Region

    ''' <summary>
    ''' Copies every property one by one; all are numbers, strings or an enum, so the copy can be
    ''' changed without touching the source, and a new field must be added here or clones will lose
    ''' it.
    ''' </summary>
    Public Function Clone() As ToolCorrections

        Dim TC As New ToolCorrections

        TC.CorrectionEnd = Me.CorrectionEnd
        TC.CorrectionStart = Me.CorrectionStart
        TC.OpeningSizeCorrectionX = Me.OpeningSizeCorrectionX
        TC.ToolCode = Me.ToolCode
        TC.CutTypeCode = Me.CutTypeCode
        TC.CutTypeDescription = Me.CutTypeDescription
        TC.CutSide = Me.CutSide
        TC.OpenAngleCorrectionStart = Me.OpenAngleCorrectionStart
        TC.OpenAngleCorrectionEnd = Me.OpenAngleCorrectionEnd
        TC.TipCorrection = Me.TipCorrection
        TC.OpeningSizeCorrectionY = Me.OpeningSizeCorrectionY
        TC.CorrectionStartReturnCut = Me.CorrectionStartReturnCut
        TC.CorrectionEndReturnCut = Me.CorrectionEndReturnCut
        TC.OffsetZ = Me.OffsetZ

        Return TC
    End Function

    ''' <summary>
    ''' True only when all ten numeric corrections are zero; the tool code, cut type, description
    ''' and side are not checked, e.g. OffsetZ 0.5 with every other value 0 gives False.
    ''' </summary>
    Public Function AllZero() As Boolean
        Return (Me.CorrectionEnd <> 0 Or
                    Me.CorrectionEndReturnCut <> 0 Or
                    Me.CorrectionStart <> 0 Or
                    Me.CorrectionStartReturnCut <> 0 Or
                    Me.OffsetZ <> 0 Or
                    Me.OpenAngleCorrectionEnd <> 0 Or
                    Me.OpenAngleCorrectionStart <> 0 Or
                    Me.OpeningSizeCorrectionX <> 0 Or
                    Me.OpeningSizeCorrectionY <> 0 Or
                    Me.TipCorrection <> 0) = False
    End Function

    ''' <summary>
    ''' Upgrades the file in place so each record has an OffsetZ child; files that already have it
    ''' are not rewritten, and a missing or malformed file throws to the caller.
    ''' </summary>
    Public Shared Sub AggiornaStruttura(ByVal path As String)

        Dim modificato As Boolean = False
        Dim Doc As XDocument = XDocument.Load(path)

        For Each Param As XElement In Doc.Descendants("ToolCorrections")
            Dim Trovato As Boolean = False
            ' Looks through every child of the record for one named exactly "OffsetZ".
            For Each Fig As XElement In Param.Elements
                If Fig.Name.ToString = "OffsetZ" Then
                    Trovato = True
                End If
            Next
            If Trovato = False Then
                modificato = True
                ' SetElementValue adds the element as the last child with text "0", which
                ' LoadFromFile reads back as 0.
                Param.SetElementValue("OffsetZ", 0)
            Else
                Trovato = False
            End If
        Next
        If modificato = True Then
            Doc.Save(path)
        End If
    End Sub
End Class
End Namespace
