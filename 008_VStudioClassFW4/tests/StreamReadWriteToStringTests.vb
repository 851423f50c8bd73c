Imports VStudioClassFW4

Public Class StreamReadWriteToStringTests
    <Fact>
    Public Sub WrittenStringsReadBackInOrder()
        Using ms As New MemoryStream()
            Dim w As New StreamReadWriteToString(ms)
            ' The return value counts bytes: 17 characters at 2 bytes each in UTF-16, plus the
            ' 2-byte length, makes 36.
            Assert.Equal(2 + 2 * 17, w.WriteString("CAPTURE;1920;1080"))
            ' à, è and € are each one UTF-16 unit, so this string also takes 2 bytes per
            ' character.
            w.WriteString("àè€ GO")
            ms.Position = 0
            ' Two bytes of length, high byte first, then UTF-16 LE.
            Assert.Equal({0, 34, AscW("C"c), 0}, ms.ToArray().Take(4).Select(Function(b) CInt(b)).ToArray())
            ' A second instance on the same stream reads from position 0, where the line above
            ' rewound it.
            Dim r As New StreamReadWriteToString(ms)
            Assert.Equal("CAPTURE;1920;1080", r.ReadString())
            Assert.Equal("àè€ GO", r.ReadString())
        End Using
    End Sub

    ' Delivers at most 8 bytes per Read, as a pipe may do.
    Private Class TrickleStream
        Inherits MemoryStream
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            ' Read may return fewer bytes than asked for, so ReadString has to keep reading until
            ' the whole length has arrived.
            Return MyBase.Read(buffer, offset, Math.Min(count, 8))
        End Function
    End Class

    <Fact>
    Public Sub StringsDeliveredInSmallChunksReadBackWhole()
        Using ms As New TrickleStream()
            Dim w As New StreamReadWriteToString(ms)
            ' 30 characters make 60 payload bytes, which takes eight reads of at most 8 bytes
            ' each.
            w.WriteString("CAPTURE;1920;1080;PipeServerSC")
            w.WriteString("GO")
            ms.Position = 0
            Dim r As New StreamReadWriteToString(ms)
            Assert.Equal("CAPTURE;1920;1080;PipeServerSC", r.ReadString())
            Assert.Equal("GO", r.ReadString())
        End Using
    End Sub

    <Fact>
    Public Sub OverlongStringIsCutAtWholeCharacters()
        Dim s As String = New String("a"c, 40000)
        Using ms As New MemoryStream()
            Dim w As New StreamReadWriteToString(ms)
            ' 40000 characters would take 80000 bytes, more than a 2-byte length can hold; the
            ' text is cut to 65534 bytes, an even number, so no UTF-16 unit is split.
            Assert.Equal(2 + 65534, w.WriteString(s))
            Assert.Equal(2 + 65534, ms.Length)
            ms.Position = 0
            Dim r As New StreamReadWriteToString(ms)
            ' 65534 bytes come back as 32767 whole characters.
            Assert.Equal(s.Substring(0, 32767), r.ReadString())
        End Using
    End Sub
End Class
