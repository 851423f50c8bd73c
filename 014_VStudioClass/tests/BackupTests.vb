''' <summary>Automatic backup of the settings folder and repair of a broken settings file from it.</summary>
Public Class BackupTests
    ''' <summary>
    ''' Writes a complete, well-formed settings folder, so the backup has every file to archive;
    ''' each document is built with Fixture.Doc from field strings shared with the other test
    ''' classes.
    ''' </summary>
    Private Shared Sub HealthySettings(f As Fixture)
        Directory.CreateDirectory(f.PathOf("settings"))
        f.Write("settings/settings.xml", Fixture.Doc("Settings", SettingTests.Base))
        f.Write("settings/ebsettings.xml", Fixture.Doc("Settings", OptionPagesTests.EB & OptionPagesTests.Tools8))
        f.Write("settings/icsettings.xml", Fixture.Doc("Settings", OptionPagesTests.IC & OptionPagesTests.Tools8))
        f.Write("settings/CropMark.xml", Fixture.Doc("Settings", OptionPagesTests.CropMark))
        f.Write("settings/tools.xml", Fixture.Doc("Tools", "ToolCode=T90GREY|Enabled=True|" & ToolsTests.Campi))
        f.Write("settings/MachineModels.xml", Fixture.Doc("MachineModels", "Model=Maximus 80|Selected=True"))
        f.Write("settings/Blades.xml", Fixture.Doc("Blades", "BladeCode=L100|BladeDescription=d|BladeLenght=100"))
        f.Write("settings/mats.xml", Fixture.Doc("Mats", "MatCode=M1"))
        f.Write("settings/cuttingparameter.xml", Fixture.Doc("CuttingParameter", "Key=M1_T90GREY|MatCode=M1|ToolCode=T90GREY|StartAdjustment=0|" & CorrectionsTests.CP))
    End Sub

    <Fact>
    Public Sub BrokenSettingsFileIsRestoredFromAutoBackup()
        Using f As New Fixture
            HealthySettings(f)
            ' The backup runs before the damage; the asserts expect a settings.gz archive and no
            ' settings.bkb in the autobackup folder.
            Assert.True(BackupFiles.AutoBackupFile(f.Dir))
            Assert.True(File.Exists(f.PathOf("settings/autobackup/settings.gz")))
            Assert.False(File.Exists(f.PathOf("settings/autobackup/settings.bkb")))
            ' Unclosed elements leave settings.xml unparsable.
            File.WriteAllText(f.PathOf("settings/settings.xml"), "<Root><Settings><Language>")
            ' Repair runs on the damaged folder; afterwards the language reads as English again
            ' and the log names the restored file.
            Assert.True(BackupFiles.CheckFilesStructure(f.Dir))
            Assert.Equal("English", New Setting(f.PathOf("settings/settings.xml")).Language)
            Assert.Contains("RESTORED SETTINGS.XML", File.ReadAllText(f.PathOf("AutoBakup.log")))
        End Using
    End Sub
End Class
