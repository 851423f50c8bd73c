''' <summary>
''' Loads a settings.xml written from Base, which lacks many newer elements, and checks that Setting
''' adds them to the file itself, fixes some values at load, and keeps edited fields through
''' WriteToXml and a reload. A second test checks that a missing file raises an IO exception instead
''' of producing defaults.
''' </summary>
Public Class SettingTests
    Friend Const Base As String = "Language=English|UM=mm|ConvertFactor=1|FormatString=0.0|UpDownIncrement=0.5|ColorTheme=Blue|" &
        "DynamicOutside=False|SnapToBorder=True|ReferencedLayer=1|DefaultLayerNumber=2|LayerDistances=3|TopBorder=10|RightBorder=11|" &
        "BottomBorder=12|LeftBorder=13|RatioPLTUI=40|DefaultPasspartoutPath=p|DefaultFigurePath=f|DefaultCornerPath=|DefaultPLTPath=plt|" &
        "SerialComPort=|MatCode=M1|CuttingSpeedStraightLines=100|CuttingSpeedRadialCuts=50|CuttingSpeedDiagonalLines=70|" &
        "VGrooveWidthOffsetCW=0.1|VGrooveWidthOffsetCCW=0.2|SelectionMode=S|DefFontFamily=1|TextCutModeInt=0|TextCutModeExt=0|" &
        "TextCutInternal=False|TextToolInt=T90GREY|TextToolExt=T90GREY|DefSLFont=0|DefVFont=0|DefTTFFont=0"

    <Fact>
    Public Sub OldFileIsCompletedThenLoadsAndSaves()
        Using f As New Fixture
            ' Base leaves SerialComPort and DefaultCornerPath empty, so the empty-value handling
            ' at load is exercised.
            Dim p = f.Write("settings.xml", Fixture.Doc("Settings", Base))
            Dim s As New Setting(p)
            ' Elements an old file lacks are added with their defaults before the load.
            Assert.Equal("S", s.StackedAutocicle)
            Assert.Equal("H", s.InstallationMode)
            Assert.NotNull(XDocument.Load(p).Root.Element("Settings").Element("SharingCode"))
            ' Load-time fixes: empty COM port and the cut order keys 11-13.
            Assert.Equal("1", s.SerialComPort)
            Assert.Contains("13", s.TypeOfCutOrder)
            ' Base has no BoxPath; the expected plt is its DefaultPLTPath value.
            Assert.Equal("plt", s.BoxPath)
            s.Language = "Italiano"
            s.ConvertFactor = 25.4
            s.UpDownIncrement = 0.25
            s.LeftBorder = 7.5
            s.BackupMode = EnumClass.BackupMode.LAN
            s.WriteToXml()
            Dim r As New Setting(p)
            Assert.Equal("Italiano", r.Language)
            Assert.Equal(25.4, r.ConvertFactor)
            Assert.Equal(0.25, r.UpDownIncrement)
            Assert.Equal(7.5, r.LeftBorder)
            ' Both sides go through CInt so the enum values are compared as numbers.
            Assert.Equal(CInt(EnumClass.BackupMode.LAN), CInt(r.BackupMode))
            ' FormatString was not edited and must come back unchanged after the save.
            Assert.Equal("0.0", r.FormatString)
        End Using
    End Sub

    <Fact>
    Public Sub MissingFileThrows()
        Using f As New Fixture
            ' ThrowsAny also accepts derived exceptions such as FileNotFoundException.
            Assert.ThrowsAny(Of IOException)(Sub()
                                                 Dim s As New Setting(f.PathOf("settings.xml"))
                                             End Sub)
        End Using
    End Sub
End Class
