Imports System.IO
Imports VStudioClass

''' <summary>
''' Start-up (MainWindow InizializeVariables) reads the program's settings\EBsettings.xml through EBSettings;
''' the file shipped with EasyBox must load with the values the window is set from.
''' </summary>
Public Class StartSettingsTests
    <Fact>
    Public Sub ShippedEBSettingsLoads()
        Dim src As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings", "EBsettings.xml")
        Dim copy As String = Path.Combine(Path.GetTempPath(), "EBsettings_" & Guid.NewGuid.ToString("N") & ".xml")
        File.Copy(src, copy)
        Try
            Dim eb As New EBSettings(copy)
            Assert.True(eb.SelectionWithClick)
            Assert.Equal("S", eb.Precision)
            Assert.Equal("C", eb.ContainsOIntersect)
            Assert.Equal(0.0, eb.TopBorder)
        Finally
            File.Delete(copy)
        End Try
    End Sub
End Class
