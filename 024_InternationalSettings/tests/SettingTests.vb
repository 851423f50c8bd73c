''' <summary>
''' Round-trips a settings XML through Setting: four fields are changed and written back, and every
''' field must read back as expected.
''' </summary>
Public Class SettingTests
    <Fact>
    Public Sub LoadAndSaveKeepsEveryField()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        ' FormatString, UpDownIncrement and the four borders are never set, so reading them back
        ' shows WriteToXml keeps fields it was not asked to change.
        File.WriteAllText(path, "<Root><Settings><Language>English</Language><UM>mm</UM><ConvertFactor>1</ConvertFactor>" &
            "<FormatString>0.0</FormatString><UpDownIncrement>0.5</UpDownIncrement><LayerDistances>3</LayerDistances>" &
            "<TopBorder>10</TopBorder><RightBorder>11</RightBorder><BottomBorder>12</BottomBorder><LeftBorder>13</LeftBorder></Settings></Root>")
        Try
            Dim s As New InternationalSettings.Setting(path)
            s.Language = "Italiano"
            s.UM = "inch"
            s.ConvertFactor = 25.4
            s.LayerDistances = 2.5
            s.WriteToXml()
            ' A second Setting on the same path, so the values come from the written file rather
            ' than from s.
            Dim r As New InternationalSettings.Setting(path)
            Assert.Equal("Italiano", r.Language)
            Assert.Equal("inch", r.UM)
            Assert.Equal(25.4, r.ConvertFactor)
            Assert.Equal("0.0", r.FormatString)
            Assert.Equal(0.5, r.UpDownIncrement)
            Assert.Equal(2.5, r.LayerDistances)
            Assert.Equal({10.0, 11.0, 12.0, 13.0}, {r.TopBorder, r.RightBorder, r.BottomBorder, r.LeftBorder})
        Finally
            File.Delete(path)
        End Try
    End Sub
End Class
