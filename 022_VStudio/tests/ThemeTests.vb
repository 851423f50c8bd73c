''' <summary>
''' Checks that Theme takes ColorTheme from the given settings XML; both sides are compared
''' upper-cased, so the stored case does not matter.
''' </summary>
Public Class ThemeTests
    <Fact>
    Public Sub ThemeComesFromSettingsXml()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        File.WriteAllText(path, "<Root><Settings><Language>English</Language><ColorTheme>Green</ColorTheme><UM>mm</UM></Settings></Root>")
        Try
            Assert.Equal("GREEN", New VStudio.Theme(path).ColorTheme.ToUpper)
        Finally
            File.Delete(path)
        End Try
    End Sub
End Class
