''' <summary>
''' Checks how material and tool corrections are read from older installation files and kept in the
''' newer correction files. OldFiles writes a legacy TOOLS.XML and CUTTINGPARAMETER.XML named in
''' capitals. Tests that use Fixture(True) put them in an all-capital folder, so loaders that look
''' for the older file under an upper-cased path can find them. MatDBCorrections.LoadFromFile and
''' ToolCorrections.LoadFromFile then build their own files from that data. Several tests edit a
''' loaded row, write the list back and load it again to prove the values survive the round trip.
''' </summary>
Public Class CorrectionsTests
    ''' <summary>
    ''' CP holds every correction field at zero, and tests make one value non-zero with
    ''' String.Replace, so the exact "Name=0" text being replaced must stay in this string or the
    ''' replacement silently does nothing.
    ''' </summary>
    Friend Const CP As String = "Icon=i|Description=d|EndAdjustment=0|InternalAdjustmentX=0|InternalAdjustmentY=0|KnobDepth=0|" &
        "OffsetZCCWCorner=0|OffsetZCCWNoCorner=0|OffsetZCWCorner=0|OffsetZCWNoCorner=0|SpeedReduction=0|BladeExitRotation=0|ExternalAdjustmentX=0|ExternalAdjustmentY=0"

    ''' <summary>An old installation: tools.xml with corrections on the tools and cuttingparameter.xml per material.</summary>
    Private Shared Sub OldFiles(f As Fixture)
        ' Only T90GREY gets CorrectionStart raised from 0 to 0.5, which
        ' ToolCorrectionsAreBuiltFromOldToolsThenSaved expects back; T45RED keeps the all-zero
        ' Campi fields.
        f.Write("TOOLS.XML", Fixture.Doc("Tools",
            "ToolCode=T90GREY|Enabled=True|" & ToolsTests.Campi.Replace("CorrectionStart=0", "CorrectionStart=0.5"),
            "ToolCode=T45RED|Enabled=True|" & ToolsTests.Campi))
        ' The first entry's BitCode "12-5" is expected to read back as "12.5"; the second entry's
        ' key ends in _R and its KnobDepth 1.5 is what the FaceDOWN lookup in
        ' MaterialCorrectionsAreBuiltFromOldFilesThenFound finds.
        f.Write("CUTTINGPARAMETER.XML", Fixture.Doc("CuttingParameter",
            "Key=M1_T90GREY|MatCode=M1|ToolCode=T90GREY|StartAdjustment=0.25|BitCode=12-5|" & CP,
            "Key=M1_T45RED_R|MatCode=M1|ToolCode=T45RED|StartAdjustment=0|" & CP.Replace("KnobDepth=0", "KnobDepth=1.5")))
    End Sub

    <Fact>
    Public Sub CuttingParametersLoadWithDefaultsAndGhostMaterial()
        Using f As New Fixture
            OldFiles(f)
            ' The asserts below expect three loader defaults: StartAdjustmentReverse, missing from
            ' the file, reads as 0; a missing BitCode reads as "-----"; and a ROUTERBRONZE row for
            ' GHOST_MATERIAL is added though the file has none.
            Dim l = CuttingParameter.loadMatDet(f.PathOf("CUTTINGPARAMETER.XML"))
            Dim g = l.Single(Function(c) c.Key = "M1_T90GREY")
            Assert.Equal(0.25, g.StartAdjustment)
            Assert.Equal("12.5", g.BitCode)
            Assert.Equal(0.0, g.StartAdjustmentReverse)
            Assert.Equal("-----", l.Single(Function(c) c.Key = "M1_T45RED_R").BitCode)
            Assert.Contains(l, Function(c) c.MatCode = "GHOST_MATERIAL" AndAlso c.ToolCode = "ROUTERBRONZE")
        End Using
    End Sub

    <Fact>
    Public Sub MaterialCorrectionsAreBuiltFromOldFilesThenFound()
        Using f As New Fixture(True)
            OldFiles(f)
            Dim p = f.PathOf("MatdbCorrections.xml")
            Dim l = MatDBCorrections.LoadFromFile(p)
            Assert.True(File.Exists(p))
            ' Two M1 rows, one from each legacy CUTTINGPARAMETER entry.
            Assert.Equal(2, l.Where(Function(c) c.MatCode = "M1").Count())
            ' The router's half cut on the ghost material is always there.
            Assert.Contains(l, Function(c) c.MatCode = "GHOST_MATERIAL" AndAlso c.CutTypeCode = EnumClass.TypeOfCut.HalfCut)
            ' The lookup takes material, tool, cut type and face; the legacy _R entry is the one
            ' returned for FaceDOWN, and a material with no entry (M2) returns an object whose
            ' AllZero is true rather than Nothing.
            Dim red = MatDBCorrections.LoadFromFile(p, "M1", "T45RED", EnumClass.TypeOfCut.normalCut, "FaceDOWN", "")
            Assert.Equal(1.5, red.KnobDepth)
            Dim none = MatDBCorrections.LoadFromFile(p, "M2", "T45RED", EnumClass.TypeOfCut.normalCut, "FaceUP", "")
            Assert.True(none.AllZero())
            red.StartAdjustment = 0.75
            ' The list passed holds only the edited M1 row; reloading must find exactly one M1 row
            ' carrying 0.75 instead of 0.
            MatDBCorrections.WriteToXml(p, {red}.ToList())
            Assert.Equal(0.75, MatDBCorrections.LoadFromFile(p).Single(Function(c) c.MatCode = "M1").StartAdjustment)
        End Using
    End Sub

    <Fact>
    Public Sub FaceDownAdjustmentsOfAMergedEntryAreKept()
        Using f As New Fixture(True)
            OldFiles(f)
            ' Overwrites the legacy file with an _R and an _N entry for the same material and
            ' tool: _R has ExternalAdjustmentX 0.5 and Y -0.25, _N has X 0.125.
            f.Write("CUTTINGPARAMETER.XML", Fixture.Doc("CuttingParameter",
                "Key=M1_T45RED_R|MatCode=M1|ToolCode=T45RED|StartAdjustment=0|" & CP.Replace("ExternalAdjustmentX=0", "ExternalAdjustmentX=0.5").Replace("ExternalAdjustmentY=0", "ExternalAdjustmentY=-0.25"),
                "Key=M1_T45RED_N|MatCode=M1|ToolCode=T45RED|StartAdjustment=0|" & CP.Replace("ExternalAdjustmentX=0", "ExternalAdjustmentX=0.125")))
            ' Its returned list is not used; the legacy file is read again afterwards, and the
            ' asserts expect it to hold one merged M1 row.
            MatDBCorrections.LoadFromFile(f.PathOf("MatdbCorrections.xml"))
            ' The face-down and face-up entries of one material and tool become one entry.
            Dim merged = CuttingParameter.loadMatDet(f.PathOf("CUTTINGPARAMETER.XML")).Single(Function(c) c.MatCode = "M1")
            Assert.Equal("M1_T45RED", merged.Key)
            ' The merged key drops the suffix, the _N value 0.125 fills the plain field, and the
            ' _R values 0.5 and -0.25 go to the FDCut fields.
            Assert.Equal(0.125, merged.ExternalAdjustmentX)
            Assert.Equal(0.5, merged.ExternalAdjustmentXFDCut)
            Assert.Equal(-0.25, merged.ExternalAdjustmentYFDCut)
        End Using
    End Sub

    <Fact>
    Public Sub MaterialCorrectionsFileIsMadeWithoutOldFiles()
        Using f As New Fixture(True)
            Dim p = f.PathOf("MatdbCorrections.xml")
            ' First run, no legacy cuttingparameter.xml: only the built-in ghost entry, and the file is made.
            Assert.All(MatDBCorrections.LoadFromFile(p), Sub(c) Assert.Equal("GHOST_MATERIAL", c.MatCode))
            Assert.True(File.Exists(p))
        End Using
    End Sub

    <Fact>
    Public Sub ToolCorrectionsSaveUnnamedRows()
        Using f As New Fixture
            Dim p = f.PathOf("toolcorrections.xml")
            ' The row has only CorrectionStart set and no tool or material code, yet it must save
            ' and reload with 0.5.
            ToolCorrections.WriteToXml(p, {New ToolCorrections With {.CorrectionStart = 0.5}}.ToList())
            Assert.Equal(0.5, ToolCorrections.LoadFromFile(p).Single().CorrectionStart)
        End Using
    End Sub

    <Fact>
    Public Sub ToolCorrectionsAreBuiltFromOldToolsThenSaved()
        Using f As New Fixture(True)
            OldFiles(f)
            Dim p = f.PathOf("toolcorrections.xml")
            Dim l = ToolCorrections.LoadFromFile(p)
            ' Single: of the two legacy tools only T90GREY, the one with CorrectionStart 0.5,
            ' yields a correction row.
            Dim c = l.Single()
            Assert.Equal("T90GREY", c.ToolCode)
            Assert.Equal(EnumClass.TypeOfCut.normalCut, c.CutTypeCode)
            Assert.Equal(0.5, c.CorrectionStart)
            c.OffsetZ = 0.125
            c.CorrectionEnd = -0.25
            ToolCorrections.WriteToXml(p, l)
            ' OffsetZ and CorrectionEnd are set after the build, so reading them back proves
            ' WriteToXml stores edits and not just the legacy values.
            Dim r = ToolCorrections.LoadFromFile(p).Single()
            Assert.Equal(0.125, r.OffsetZ)
            Assert.Equal(-0.25, r.CorrectionEnd)
        End Using
    End Sub
End Class
