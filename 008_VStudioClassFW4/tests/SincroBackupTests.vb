Imports VStudioClass.EnumClass
Imports VStudioClassFW4

''' <summary>
''' Each test builds its own temporary tree with NuovaCartella and deletes it in Finally, so no test
''' sees another's files.
''' </summary>
Public Class SincroBackupTests
    ' Every field the VStudioClass.Setting constructor reads; "0" serves for text, numbers and flags alike.
    Private Shared ReadOnly Campi As String() = {"Language", "UM", "ConvertFactor", "FormatString", "UpDownIncrement", "ColorTheme",
        "DynamicOutside", "SnapToBorder", "ReferencedLayer", "DefaultLayerNumber", "LayerDistances", "TopBorder", "RightBorder",
        "BottomBorder", "LeftBorder", "RatioPLTUI", "DefaultPasspartoutPath", "DefaultFigurePath", "DefaultCornerPath",
        "DefaultPLTPath", "SerialComPort", "MatCode", "CuttingSpeedStraightLines", "CuttingSpeedRadialCuts",
        "CuttingSpeedDiagonalLines", "VGrooveWidthOffsetCW", "VGrooveWidthOffsetCCW", "SelectionMode", "DefFontFamily",
        "TextCutModeInt", "TextCutModeExt", "TextCutInternal", "TextToolInt", "TextToolExt", "DefSLFont", "DefVFont",
        "DefTTFFont", "BoxPath", "QuickCutMode", "SmarCutExternalMode", "NestingMode", "StackedAutocicle", "LeaveItClamped",
        "BottomUp", "CutExternal", "ShowPelLabel", "MultipleW", "MultipleH", "MultipleSpace", "AutoEnter", "ReversedLayer",
        "AutoZIndex", "ProtectionThickness", "SmartCutOnlyPadMode", "VXMLAutoDeleteFile", "VXMLDeletedDefaultPath",
        "VXMLDefaultPAth", "SmartCutMaximized", "MaxTransparency", "RectStartPoint", "APMode", "IgnoreHeadDepthMessage",
        "AutoEllipseStartPoint", "InnerCutTool", "TypeOfCutOrder", "BackupMode", "BackupAlertMessage", "HExtCutsDirection",
        "VExtCutsDirection", "FillMode", "PrimaProfiloLMode", "Pos", "HotFolder", "UsaSoloStazione", "UnioneTracciatiAuto",
        "IgnoraCuttingGroup", "MessaggiRidotti", "FineLavorazioneOgniPezzo", "MinutiOFFPompa", "ExternalAutocicleAtEnd",
        "OvalOvercutLenght", "OpenFileStandard", "PosCommonPath", "InvertedVGroove", "ConveyorOffset", "AutoSaveDelay",
        "TraceDefaultPath", "ImportDaBarQRCodeParlante", "InstallationMode", "ChiusuraOggettiAuto", "SharingMode", "SharingCode"}

    ' Makes <root>\settings\settings.xml pointing the LAN backup at <root>\lan, and <root>\settings\tools.xml.
    Private Shared Function NuovaCartella(lanPath As String) As String
        ' The "N" format gives 32 hex digits with no hyphens, so each call gets a folder name of
        ' its own.
        Dim root = Path.Combine(Path.GetTempPath(), "fw4_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "settings"))
        Directory.CreateDirectory(Path.Combine(root, "datarecording"))
        ' The code names the folder both "settings" and "Settings"; on a case-sensitive file system both must lead to it.
        Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("ln", "-s settings Settings") With {
                                  .WorkingDirectory = root, .UseShellExecute = False}).WaitForExit()
        ' Each name in Campi becomes one element, so "Language" is written as
        ' <Language>0</Language> inside Settings.
        Dim xml As New Text.StringBuilder("<Root><Settings>")
        For Each c In Campi
            xml.Append("<" & c & ">0</" & c & ">")
        Next
        ' The caller cannot know the generated root, so it passes "{root}" and it is replaced
        ' here; Path.Combine("{root}", "lan") becomes <root>/lan.
        xml.Append("<LanBackupPath>" & lanPath.Replace("{root}", root) & "</LanBackupPath>")
        ' The standard folder is named but not created; the test that needs it makes a subfolder
        ' itself.
        xml.Append("<LanStandardSettingsPath>" & Path.Combine(root, "standard") & "</LanStandardSettingsPath>")
        xml.Append("<DataRecordingPath>" & Path.Combine(root, "datarecording") & "</DataRecordingPath>")
        xml.Append("</Settings></Root>")
        File.WriteAllText(Path.Combine(root, "settings", "settings.xml"), xml.ToString())
        ' The text "before" is the marker the tests read back to tell whether the settings were
        ' restored or left as they were.
        File.WriteAllText(Path.Combine(root, "settings", "tools.xml"), "<Tools>before</Tools>")
        Return root
    End Function

    <Fact>
    Public Sub LanBackupThenRestoreBringsBackTheSettings()
        ' The LAN folder is created on the next line; without it CreateBackup returns 1004, as
        ' BadSerialAndMissingPathGiveTheirCodes shows.
        Dim root = NuovaCartella(Path.Combine("{root}", "lan"))
        Directory.CreateDirectory(Path.Combine(root, "lan"))
        Try
            ' -1 is the success code; the archive, named after the serial plus .gz, goes into the
            ' LAN folder and not into settings.
            Assert.Equal(-1, SincroBackup.CreateBackup(BackupMode.LAN, "4202001", root))
            Assert.True(File.Exists(Path.Combine(root, "lan", "4202001.gz")))
            Assert.False(File.Exists(Path.Combine(root, "settings", "4202001.gz")))
            ' _LastBackup.dat is written in the root, and its third line (index 2) holds the
            ' serial of the last backup.
            Assert.Equal("4202001", File.ReadAllLines(Path.Combine(root, "_LastBackup.dat"))(2))

            ' One file is changed and one is added, so the restore has to overwrite the first and
            ' remove the second.
            File.WriteAllText(Path.Combine(root, "settings", "tools.xml"), "<Tools>after</Tools>")
            File.WriteAllText(Path.Combine(root, "settings", "extra.xml"), "<Extra/>")

            Assert.Equal(-1, SincroBackup.RestoreBackup(BackupMode.LAN, "4202001", root))
            Assert.Equal("<Tools>before</Tools>", File.ReadAllText(Path.Combine(root, "settings", "tools.xml")))
            ' extra.xml vanishing shows that the restore replaces the whole settings folder
            ' instead of copying files over it.
            Assert.False(File.Exists(Path.Combine(root, "settings", "extra.xml")))
            ' The settings found before the restore are kept as PreviousSettings.gz.
            Assert.True(File.Exists(Path.Combine(root, "settings", "PreviousSettings.gz")))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub BadSerialAndMissingPathGiveTheirCodes()
        ' The "nolan" folder is never created, so every call with a valid serial reaches the
        ' missing-path case.
        Dim root = NuovaCartella(Path.Combine("{root}", "nolan"))
        Try
            ' DISABLED gives 1000 even though the serial is valid.
            Assert.Equal(1000, SincroBackup.CreateBackup(BackupMode.DISABLED, "4202001", root))
            ' Empty, non-numeric and "0" serials all give 1001, for create, restore and hard
            ' restore alike.
            Assert.Equal(1001, SincroBackup.CreateBackup(BackupMode.LAN, "", root))
            Assert.Equal(1001, SincroBackup.CreateBackup(BackupMode.LAN, "abc", root))
            Assert.Equal(1001, SincroBackup.RestoreBackup(BackupMode.LAN, "", root))
            Assert.Equal(1001, SincroBackup.RestoreBackupHard(BackupMode.LAN, "0", root, root))
            ' The LAN folder does not exist: no backup, and the settings stay as they were.
            Assert.Equal(1004, SincroBackup.CreateBackup(BackupMode.LAN, "4202001", root))
            ' A failed backup leaves no _LastBackup.dat behind.
            Assert.False(File.Exists(Path.Combine(root, "_LastBackup.dat")))
            Assert.Equal(1004, SincroBackup.RestoreBackup(BackupMode.LAN, "4202001", root))
            Assert.Equal("<Tools>before</Tools>", File.ReadAllText(Path.Combine(root, "settings", "tools.xml")))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub RestoreHardFromMissingLanPathPutsTheSettingsBack()
        Dim root = NuovaCartella(Path.Combine("{root}", "lan"))
        Try
            ' The last argument is the LAN folder for a hard restore, and here it points to a path
            ' that does not exist.
            Assert.Equal(1004, SincroBackup.RestoreBackupHard(BackupMode.LAN, "4202001", root, Path.Combine(root, "missing")))
            Assert.Equal("<Tools>before</Tools>", File.ReadAllText(Path.Combine(root, "settings", "tools.xml")))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub RestoreWithNoStandardFolderForTheSerialPutsTheSettingsBack()
        Dim root = NuovaCartella(Path.Combine("{root}", "lan"))
        Directory.CreateDirectory(Path.Combine(root, "lan"))
        ' The standard folder holds only "99", with no entry for serial 4202001, and the restore
        ' gives 1006.
        Directory.CreateDirectory(Path.Combine(root, "standard", "99"))
        Try
            Assert.Equal(1006, SincroBackup.RestoreBackup(BackupMode.LAN, "4202001", root))
            Assert.Equal("<Tools>before</Tools>", File.ReadAllText(Path.Combine(root, "settings", "tools.xml")))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub RestoreHardWithNoBackupOnTheLanPutsTheSettingsBack()
        Dim root = NuovaCartella(Path.Combine("{root}", "lan"))
        Directory.CreateDirectory(Path.Combine(root, "lan"))
        Try
            ' The LAN folder exists but holds no archive for this serial, and the result is also
            ' 1006.
            Assert.Equal(1006, SincroBackup.RestoreBackupHard(BackupMode.LAN, "4202001", root, Path.Combine(root, "lan")))
            Assert.Equal("<Tools>before</Tools>", File.ReadAllText(Path.Combine(root, "settings", "tools.xml")))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub StatisticsGoToLanAndComeBack()
        Dim root = NuovaCartella(Path.Combine("{root}", "lan"))
        Directory.CreateDirectory(Path.Combine(root, "lan"))
        ' Three statistics sources: storicocicli.xml and Statistic<serial>.csv in the root, and
        ' MachineStatus.Dat under datarecording.
        File.WriteAllText(Path.Combine(root, "storicocicli.xml"), "<Cicli>10</Cicli>")
        File.WriteAllText(Path.Combine(root, "Statistic4202001.csv"), "a;1")
        File.WriteAllText(Path.Combine(root, "datarecording", "MachineStatus.Dat"), "READY")
        Try
            Assert.Equal(-1, SincroBackup.CreateBackupStatistiche(BackupMode.LAN, "4202001", root))
            ' The statistics archive is named statistic_<serial>.gz, apart from the settings
            ' archive <serial>.gz.
            Assert.True(File.Exists(Path.Combine(root, "lan", "statistic_4202001.gz")))
            ' Each source is changed or deleted, so the asserts after the restore prove that every
            ' one came back from the archive.
            File.WriteAllText(Path.Combine(root, "storicocicli.xml"), "<Cicli>0</Cicli>")
            File.Delete(Path.Combine(root, "Statistic4202001.csv"))
            File.Delete(Path.Combine(root, "datarecording", "MachineStatus.Dat"))

            Assert.Equal(-1, SincroBackup.RestoreBackupStatistiche(BackupMode.LAN, "4202001", root))
            Assert.Equal("<Cicli>10</Cicli>", File.ReadAllText(Path.Combine(root, "storicocicli.xml")))
            Assert.Equal("a;1", File.ReadAllText(Path.Combine(root, "Statistic4202001.csv")))
            Assert.Equal("READY", File.ReadAllText(Path.Combine(root, "datarecording", "MachineStatus.Dat")))
            ' A serial with no statistics on the LAN path.
            Assert.Equal(1006, SincroBackup.RestoreBackupStatistiche(BackupMode.LAN, "4202002", root))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    ' The modes 002, 011 and 020 back up with (AdminUser, AutoBkp, AzzeraImporta, ModeAdvanced) leave the archive
    ' beside the settings; 006 restores it with Restore.
    <Fact>
    Public Sub StatisticsBackedUpByTheCallersComeBackWithRestore()
        Dim root = NuovaCartella(Path.Combine("{root}", "lan"))
        File.WriteAllText(Path.Combine(root, "storicocicli.xml"), "<Cicli>10</Cicli>")
        File.WriteAllText(Path.Combine(root, "datarecording", "MachineStatus.Dat"), "READY")
        Try
            ' No LAN folder is created in this test, and the AutoBkp backup still succeeds.
            Assert.Equal(-1, SincroBackup.CreateBackupStatistiche(BackupMode.AutoBkp, "4202001", root))
            File.WriteAllText(Path.Combine(root, "storicocicli.xml"), "<Cicli>0</Cicli>")
            File.Delete(Path.Combine(root, "datarecording", "MachineStatus.Dat"))

            ' The fourth argument is passed as an empty string.
            Assert.Equal(-1, SincroBackup.RestoreBackupStatistiche(BackupMode.Restore, "4202001", root, ""))
            Assert.Equal("<Cicli>10</Cicli>", File.ReadAllText(Path.Combine(root, "storicocicli.xml")))
            Assert.Equal("READY", File.ReadAllText(Path.Combine(root, "datarecording", "MachineStatus.Dat")))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub StatisticsWithNoDataRecordingFolderStillMakeTheArchive()
        Dim root = NuovaCartella(Path.Combine("{root}", "lan"))
        Directory.CreateDirectory(Path.Combine(root, "lan"))
        ' DataRecordingPath now names a folder that does not exist, and the archive is still made
        ' from storicocicli.xml alone.
        Directory.Delete(Path.Combine(root, "datarecording"))
        File.WriteAllText(Path.Combine(root, "storicocicli.xml"), "<Cicli>10</Cicli>")
        Try
            Assert.Equal(-1, SincroBackup.CreateBackupStatistiche(BackupMode.LAN, "4202001", root))
            Assert.True(File.Exists(Path.Combine(root, "lan", "statistic_4202001.gz")))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub LanHousekeepingRenamesTheBackupAndKeepsItsDate()
        Dim root = NuovaCartella(Path.Combine("{root}", "lan"))
        Dim lan = Path.Combine(root, "lan")
        Directory.CreateDirectory(lan)
        Try
            ' One second of slack on either side lets the stored backup time match despite the
            ' time that passes during the call.
            Dim prima = Now.AddSeconds(-1)
            Assert.Equal(-1, SincroBackup.CreateBackup(BackupMode.LAN, "4202001", root))
            Assert.InRange(CDate(SincroBackup.LastBackupDateTime()), prima, Now.AddSeconds(1))
            ' After the rename the plain <serial>.gz is gone, and exactly one file ends in
            ' _<serial>.gz.
            SincroBackup.RenameFileOnLAN("4202001", lan)
            Assert.False(File.Exists(Path.Combine(lan, "4202001.gz")))
            Assert.Single(Directory.GetFiles(lan, "*_4202001.gz"))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub
End Class
