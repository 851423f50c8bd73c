Imports VStudioClass

''' <summary>
''' Start-up (MainWindow Loaded: InizializeVariables, LeggiSettingCrocini) reads the program's settings\ICsettings.xml
''' and settings\CropMark.xml through 014's ICSettings and CropMarkSettings; the files shipped with ImageCut must load
''' with the values the window and the crop-mark reading are set from.
''' </summary>
Public Class StartSettingsTests
    Private Shared Function Copia(nome As String) As String
        Dim src As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings", nome)
        Dim copy As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & "_" & nome)
        File.Copy(src, copy)
        Return copy
    End Function

    <Fact>
    Public Sub ShippedSettingsLoad()
        Dim ic As String = Copia("ICsettings.xml")
        Dim cm As String = Copia("CropMark.xml")
        Try
            Dim s As New ICSettings(ic)
            Assert.Equal("M", s.Precision)
            Assert.Equal("C", s.ContainsOIntersect)
            Dim c As New CropMarkSettings(cm)
            Assert.Equal("S", c.CropMarkType)
            Assert.Equal(5.0, c.CropMarkDimensionMM)
            Assert.Equal(40.0, c.MMShotX)
            Assert.False(c.UseIntegrateCropMark)
        Finally
            File.Delete(ic)
            File.Delete(cm)
        End Try
    End Sub
End Class
