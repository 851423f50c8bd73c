Imports VStudioClassFW4

Public Class StreamReadWriteToStringTests
    <Fact>
    Public Sub WrittenStringsReadBackInOrder()
        Using ms As New MemoryStream()
            Dim w As New StreamReadWriteToString(ms)
            Assert.Equal(2 + 2 * 17, w.WriteString("CAPTURE;1920;1080"))
            w.WriteString("àè€ GO")
            ms.Position = 0
            ' Two bytes of length, high byte first, then UTF-16 LE.
            Assert.Equal({0, 34, AscW("C"c), 0}, ms.ToArray().Take(4).Select(Function(b) CInt(b)).ToArray())
            Dim r As New StreamReadWriteToString(ms)
            Assert.Equal("CAPTURE;1920;1080", r.ReadString())
            Assert.Equal("àè€ GO", r.ReadString())
        End Using
    End Sub
End Class
