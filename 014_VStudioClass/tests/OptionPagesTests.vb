''' <summary>
''' Checks that the option-page settings classes read a file built by Fixture.Doc from the
''' name=value lists below, complete the fields it lacks, and keep edits through WriteToXml and a
''' fresh load. The AppFolder xUnit collection keeps these tests from running in parallel with the
''' other classes marked the same way.
''' </summary>
<Collection("AppFolder")>
Public Class OptionPagesTests
    ''' <summary>
    ''' CropMark has no trailing pipe, so the thick-mat test starts its extra pairs with one; EB and
    ''' IC end with a pipe so Tools8 can be appended directly.
    ''' </summary>
    Friend Const CropMark As String = "UseIntegrateCropMark=True|CropMarkDimensionMM=5|CropMarkType=Q|" &
        "BMPResXpixel=640|BMPResYpixel=480|MMShotX=20|MMShotY=15|BlackTreshold=100|BlackTolerance=10|CircleTolerancePixel=3|SquareTolerancePixel=4"
    Friend Const EB As String = "TopBorder=1|RightBorder=2|BottomBorder=3|LeftBorder=4|SelectionWithClick=True|Precision=0.1|"
    Friend Const IC As String = "SelectionWithClick=False|Precision=0.1|SearchSpeed=10|SearchSpeedNext=20|ExternalSoftwarePath=x|DriverCameraPath=y|"
    Friend Const Tools8 As String = "CutTool=TPENGOLD-001|HalfCutTool=T90GREY|CreasingTool=T40GREEN|PerforatingCutTool=T90GREY|" &
        "OscillatingCutTool=TOSCBLACK|VCutTool=TVCYAN|InnerCutTool=T90GREY|DecorTool=T90GREY"

    <Fact>
    Public Sub CropMarkPageCompletesLoadsAndSaves()
        Using f As New Fixture
            Dim p = f.Write("CropMark.xml", Fixture.Doc("Settings", CropMark))
            Dim c As New CropMarkSettings(p)
            Assert.Equal(640, c.BMPResXpixel)
            ' The file has no Delay entry, so 1.3 is the value the class supplies for it.
            Assert.Equal(1.3, c.Delay)
            c.CropMarkDimensionMM = 7.5
            c.WriteToXml()
            Dim r As New CropMarkSettings(p)
            Assert.Equal(7.5, r.CropMarkDimensionMM)
            ' MMShotY was never edited; 15 shows the save rewrote untouched fields too.
            Assert.Equal(15.0, r.MMShotY)
        End Using
    End Sub

    <Fact>
    Public Sub CropMarkPageAddsTheOnlyMissingThickMatShot()
        Using f As New Fixture
            Dim p = f.Write("CropMark.xml", Fixture.Doc("Settings", CropMark & "|SVGDefaultPath=s|MMShotYThickMat=0|Delay=1|DelayFoto=0.2|FastDetection=N|ReversedColor=N"))
            ' Every other field is present, MMShotYThickMat even as 0; the expected 20 equals the
            ' file's MMShotX.
            Assert.Equal(20.0, New CropMarkSettings(p).MMShotXThickMat)
        End Using
    End Sub

    <Fact>
    Public Sub EasyBoxAndImageCutPagesConvertToolCodesAndSave()
        Using f As New Fixture
            Dim pe = f.Write("EBSettings.xml", Fixture.Doc("Settings", EB & Tools8))
            Dim e As New EBSettings(pe)
            ' The file has no DropTool; the expected T40GREEN is its CreasingTool value.
            Assert.Equal("TPENGOLD-PEN001", e.CutTool)
            Assert.Equal("T40GREEN", e.DropTool)
            e.LeftBorder = 9.5
            e.WriteToXml()
            Assert.Equal(9.5, New EBSettings(pe).LeftBorder)
            Dim pi = f.Write("ICSettings.xml", Fixture.Doc("Settings", IC & Tools8))
            Dim i As New ICSettings(pi)
            Assert.Equal("TPENGOLD-PEN001", i.CutTool)
            i.SearchSpeedNext = 35
            i.WriteToXml()
            Assert.Equal(35, New ICSettings(pi).SearchSpeedNext)
        End Using
    End Sub

    <Fact>
    Public Sub FeederSettingsFileRoundTripAndOldFile()
        ' FeederSettings takes no path, so the file sits in the base directory; Finally deletes it
        ' even when an assert fails.
        Dim p = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FeederSettings.dat")
        Try
            ' An old file with only the first values: the MDB flags follow the plain ones.
            File.WriteAllLines(p, {"False", "3", "4", "a@b.example", "True"})
            Dim o As New FeederSettings
            Assert.False(o.FeederBasculaMDB)
            Assert.True(o.FoglioSeparatoreMDB)
            o.MailTo = "c@d.example"
            o.ExtraCorsaScarico = True
            o.WriteToFile()
            Dim r As New FeederSettings
            Assert.Equal("c@d.example", r.MailTo)
            Assert.True(r.ExtraCorsaScarico)
            Assert.Equal(4, r.WasteTolerance)
        Finally
            File.Delete(p)
        End Try
    End Sub
End Class
