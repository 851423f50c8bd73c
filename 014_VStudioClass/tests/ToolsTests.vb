''' <summary>
''' Writes an old tools.xml whose entries carry only the fields in Campi and checks that the Tools
''' loaders complete every entry, filter disabled tools on request, move the default flag off a
''' disabled tool, and return Nothing for an unknown code. The last test edits one tool through its
''' own WriteToXml and then the whole list through WriteToXmlToolsList, reloading after each write.
''' </summary>
Public Class ToolsTests
    ' The fields an old tools.xml entry has; AggiornaStruttura adds the others.
    Friend Const Campi As String = "ToolDescription=|Icon=|TypesOfCut=0,1|IsDefault=False|VGrooveOffsetA=0|VGrooveOffsetR=0|BorderDistancesCW=0|" &
        "BorderDistancesCCW=0|Index=0|OvercutActivationHeight=0|StopAnticipatoOvercut=0|RoxyZCorrection=0|ZeroBlade=0|KResizingDiritto=0|" &
        "KResizingRovescio=0|CorrectionStart=0|CorrectionEnd=0|CorrectionStartVGCW=0|CorrectionEndVGCW=0|CorrectionStartVGCCW=0|" &
        "CorrectionEndVGCCW=0|OffsetX=0|IsBase=0|ReverseCut=False|TopSideCut=False|CanCutExternal=False|CutOrder=0|CuttingAngle=0|" &
        "OpenAngleCorrection=0|TipCorrection=0|InvertCutFaceDown=False|TangenzaAuto=False|BladeOff=False|WaitToolDown=0|HeadsBlockUp=False|" &
        "FixedSpeed=0|FixedAccel=0|DefaultOutside=False|ToolCorrectionStart=0|ToolCorrectionEnd=0|BladeAdjustMessage=False|" &
        "Z_BladeChangePosition=0|UIExternalResize=0|RelativeExternalResize=0|OffsetY=0"

    Private Shared Function ToolsFile(f As Fixture) As String
        ' Three entries in this order: T90GREY and TPENGOLD enabled, T45RED disabled.
        Return f.Write("tools.xml", Fixture.Doc("Tools",
            "ToolCode=T90GREY|Enabled=True|" & Campi,
            "ToolCode=T45RED|Enabled=False|" & Campi,
            "ToolCode=TPENGOLD|Enabled=True|" & Campi))
    End Function

    <Fact>
    Public Sub OldFileIsCompletedAndLoads()
        Using f As New Fixture
            Dim p = ToolsFile(f)
            Dim all = Tools.LoadToolsFromFile(p)
            Assert.Equal(3, all.Count)
            ' With True only the two entries marked Enabled=True are expected.
            Assert.Equal(2, Tools.LoadToolsFromFile(p, True).Count)
            ' Single throws unless exactly one entry has this code, so a duplicated tool would
            ' also fail here.
            Dim red = all.Single(Function(t) t.ToolCode = "T45RED")
            ' Defaults of the added settings, per tool where the code sets one.
            Assert.Equal(-1, red.PenCode)
            Assert.Equal(100, red.RaggioMINValue)
            Assert.Equal("#FFff0000", red.ToolColor)
            Assert.True(red.CanBeSetAsFixedTool)
            ' The colour is per tool: TPENGOLD expects a different default from T45RED.
            Assert.Equal("#FFffd700", Tools.LoadToolFromFile(p, "TPENGOLD").ToolColor)
        End Using
    End Sub

    <Fact>
    Public Sub DisabledDefaultLeavesAnEnabledToolDefault()
        Using f As New Fixture
            ' Only the disabled T45RED is marked default.
            Dim p = f.Write("tools.xml", Fixture.Doc("Tools",
                "ToolCode=T45RED|Enabled=False|" & Campi.Replace("IsDefault=False", "IsDefault=True"),
                "ToolCode=T90GREY|Enabled=True|" & Campi))
            ' The default is expected to move to the enabled T90GREY.
            Assert.True(Tools.LoadToolsFromFile(p).Single(Function(t) t.ToolCode = "T90GREY").IsDefault)
        End Using
    End Sub

    <Fact>
    Public Sub UnknownToolGivesNothing()
        Using f As New Fixture
            ' An unknown code gives Nothing rather than an exception.
            Assert.Null(Tools.LoadToolFromFile(ToolsFile(f), "TNOTHERE"))
        End Using
    End Sub

    <Fact>
    Public Sub WriteOneAndWriteListKeepEachSetting()
        Using f As New Fixture
            Dim p = ToolsFile(f)
            Dim t = Tools.LoadToolFromFile(p, "T90GREY")
            t.OpenAngleCorrectionRevC = 1.5
            t.OpenAngleCorrectionEndRevC = 2.5
            t.CorrectionStart = 0.75
            ' Writes back this single tool only; the other two entries must remain readable.
            t.WriteToXml(p)
            Dim r = Tools.LoadToolFromFile(p, "T90GREY")
            Assert.Equal(1.5, r.OpenAngleCorrectionRevC)
            Assert.Equal(2.5, r.OpenAngleCorrectionEndRevC)
            Assert.Equal(0.75, r.CorrectionStart)
            Dim l = Tools.LoadToolsFromFile(p)
            ' Index 2 is TPENGOLD only because the list keeps the file's order, which the reload
            ' by code below confirms.
            l(2).ZeroBlade = 3.25
            l(2).OpenAngleCorrectionEndRevC = 4
            ' The list write has to persist fields such as OpenAngleCorrectionEndRevC that the old
            ' file lacked.
            Tools.WriteToXmlToolsList(p, l)
            Dim pen = Tools.LoadToolFromFile(p, "TPENGOLD")
            Assert.Equal(3.25, pen.ZeroBlade)
            Assert.Equal(4.0, pen.OpenAngleCorrectionEndRevC)
        End Using
    End Sub
End Class
