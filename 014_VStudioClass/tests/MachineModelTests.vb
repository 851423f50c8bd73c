''' <summary>
''' The machine list in settings\machinemodels.xml. New MachineModel(True) reads it from the folder of the
''' program (here the test output folder), so those tests run one at a time.
''' </summary>
<Collection("AppFolder")>
Public Class MachineModelTests
    ''' <summary>
    ''' Two machines: only the second is selected, with two heads split
    ''' "T90GREY;TPENGOLD/TOSCBLACK", ZeroPezzo "10,20", a corners wait and a Z speed of 0,
    ''' ParkPosition 4 and PLCModel 100, which the tests expect as CENTROYCENTRO and T1110.
    ''' </summary>
    Private Shared Function Machines() As XDocument
        Return Fixture.Doc("MachineModels",
            "Model=Maximus 80|Selected=False|Stations=1|HeadsNumber=1|Tool_Head=T90GREY",
            "Model=Optima 160 V|Selected=True|Stations=2|HeadsNumber=2|FixedTool=T90GREY;TOSCBLACK-TC20|Tool_Head=T90GREY;TPENGOLD/TOSCBLACK|" &
            "ZeroPezzo=10,20|Tempo_Attesa_Lama_Bassa=0.3|Tempo_Attesa_Lama_Bassa_Corners=0|VelocitàZ=0|Velocità_G0=5000|ParkPosition=4|PLCModel=100")
    End Function

    <Fact>
    Public Sub ListLoadAddsMissingElementsAndSplitsHeads()
        Using f As New Fixture
            Dim p = f.Write("machinemodels.xml", Machines())
            ' The folder is passed here, while other tests pass the file path; GetMachineList is
            ' expected to accept both.
            Dim l = MachineModel.GetMachineList(f.Dir)
            Assert.Equal(2, l.Count)
            Dim m = l(1)
            Assert.Equal("Optima 160 V", m.Model)
            Assert.True(m.Selected)
            Assert.Equal(New Windows.Point(10, 20), m.ZeroPezzo)
            Assert.Equal(EnumClass.ParkPos.CENTROYCENTRO, m.ParkPosition)
            Assert.Equal(EnumClass.PLC.T1110, m.PLCModel)
            Assert.Equal(2, m.Tool_Head.Count)
            ' '/' separates heads and ';' separates the tools of one head, so head 0 holds T90GREY
            ' and TPENGOLD, and SelectedMachineLoadsFromProgramFolder finds TOSCBLACK alone in
            ' head 1.
            Assert.Equal({"T90GREY", "TPENGOLD"}, m.Tool_Head(0).ToArray())
            ' AggiornaStruttura wrote every element the loaders read; thin waits copy the normal ones.
            Dim e = XDocument.Load(p).Root.Elements("MachineModels").Last()
            Assert.Equal("0,0", e.Element("OffsetCamera").Value)
            Assert.Equal("0.3", e.Element("Tempo_Attesa_Lama_Bassa_Thin").Value)
            Assert.Equal(0.3, m.Tempo_Attesa_Lama_Bassa_Thin)
            ' Reading the rewritten file back with Check must still find both machines.
            Assert.Equal(2, MachineModel.Check(p).Count)
        End Using
    End Sub

    <Fact>
    Public Sub DecimalDistancesReadAlikeInACommaCulture()
        Dim c = Threading.Thread.CurrentThread.CurrentCulture
        Using f As New Fixture
            Try
                ' it-IT uses a comma for decimals; the values are written with a period, one with
                ' a leading space, and must still read as 12.5 and 2.5.
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
                Dim p = f.Write("machinemodels.xml", Fixture.Doc("MachineModels",
                    "Model=Maximus 80|Selected=True|Stations=1|HeadsNumber=1|Tool_Head=T90GREY|ExtraCorsaDestra= 12.5|Z_HeadChangePosition=2.5"))
                Dim m = MachineModel.GetMachineList(p).Single()
                Assert.Equal(12.5, m.ExtraCorsaDestra)
                Assert.Equal(2.5, m.Z_HeadChangePosition)
                Assert.Equal(12.5, MachineModel.Check(p).Single().ExtraCorsaDestra)
            Finally
                ' The thread culture is restored even when an assert fails, so later tests run
                ' under the culture they started with.
                Threading.Thread.CurrentThread.CurrentCulture = c
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ListWriteKeepsCalibration()
        Using f As New Fixture
            Dim p = f.Write("machinemodels.xml", Machines())
            Dim l = MachineModel.GetMachineList(p)
            l(0).ZeroPezzo = New Windows.Point(1.5, -2)
            l(0).StepRatioX = 12.25
            ' Both edited calibration values, including a negative Y in ZeroPezzo, must come back
            ' unchanged through Check.
            MachineModel.WriteToXmlMachineList(p, l)
            Dim r = MachineModel.Check(p)
            Assert.Equal(New Windows.Point(1.5, -2), r(0).ZeroPezzo)
            Assert.Equal(12.25, r(0).StepRatioX)
        End Using
    End Sub

    <Fact>
    Public Sub ModelCodesRoundTrip()
        Dim m As New MachineModel With {.Model = "Optima 160 V"}
        ' "Optima 160 V" maps to 37 and back to its name; 0, which no model maps to, gives
        ' "Unknown".
        Assert.Equal(37, m.CodNumericoModello())
        Assert.Equal("Optima 160 V", MachineModel.CodStringaModello(m.CodNumericoModello()))
        Assert.Equal("V1630-Integra", MachineModel.CodStringaModello(New MachineModel With {.Model = "V1630-Integra"}.CodNumericoModello()))
        Assert.Equal("Unknown", MachineModel.CodStringaModello(0))
    End Sub

    <Fact>
    Public Sub SelectedMachineLoadsFromProgramFolder()
        ' New MachineModel(True) reads this fixed file under the test output folder, so the
        ' Finally deletes it for the other AppFolder tests.
        Dim dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings")
        Directory.CreateDirectory(dir)
        Dim p = Path.Combine(dir, "machinemodels.xml")
        Try
            Machines().Save(p)
            Dim m As New MachineModel(True)
            Assert.Equal("Optima 160 V", m.Model)
            ' Legacy fixed tool codes get their default accessory.
            Assert.Equal("T90GREY-L100;TOSCBLACK-TC20", m.FixedTool)
            ' A corners wait and a Z speed of 0 fall back to the blade wait and the G0 speed.
            Assert.Equal(0.3, m.Tempo_Attesa_Lama_Bassa_Corners)
            Assert.Equal(5000, m.VelocitàZ)
            Assert.Equal({"TOSCBLACK"}, m.Tool_Head(1).ToArray())
            ' After loading, lastHeadPosition1 is expected to start at -100.
            Assert.Equal(-100, m.lastHeadPosition1)
            ' The instance save marks its model selected and stores its calibration there.
            m.Model = "Maximus 80"
            m.ZeroLama = 4.5
            ' The instance save writes to the program-folder file that Check then reads by path;
            ' the model name now points at the first entry.
            m.WriteToXml()
            Dim r = MachineModel.Check(p)
            Assert.True(r(0).Selected)
            Assert.False(r(1).Selected)
            Assert.Equal(4.5, r(0).ZeroLama)
        Finally
            File.Delete(p)
        End Try
    End Sub
End Class
