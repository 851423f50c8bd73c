Imports System.Text

' Reads or writes a Unicode string on the stream, preceded by its length in bytes (two bytes, high byte first)
Public Class StreamReadWriteToString

Private ioStream As IO.Stream
Private streamEncoding As UnicodeEncoding

    Public Sub New(ByVal ioStream As IO.Stream)
        Me.ioStream = ioStream
        streamEncoding = New UnicodeEncoding
    End Sub


    Public Function ReadString() As String
        Dim len As Integer
        len = 0

        Try

            ' The length prefix is read high byte first, so the bytes 1 and 44 give 1*256+44 = 300
            ' bytes to read.
            len = Me.ioStream.ReadByte * 256
            len = len + Me.ioStream.ReadByte
            Dim inBuffer(len - 1) As Byte
            Dim offset As Integer = 0
            ' Read may return fewer bytes than asked for, so the loop keeps filling the buffer
            ' until all len bytes have arrived; a return of zero means the stream ended early.
            Do While offset < len
                Dim n As Integer = Me.ioStream.Read(inBuffer, offset, len - offset)
                If n <= 0 Then Throw New IO.EndOfStreamException()
                offset += n
            Loop

            Return streamEncoding.GetString(inBuffer)

        Catch ex As Exception

        End Try

        ' This is reached only when reading or decoding threw, so callers get an empty string
        ' instead of an exception.
        Return ""
    End Function


    Public Function WriteString(ByVal outString As String) As Integer
        Dim outBuffer() As Byte
        Dim lenght As Integer

        outBuffer = streamEncoding.GetBytes(outString)
        lenght = outBuffer.Length
        ' Two bytes hold at most 65535, so a longer encoding is cut to its first 65534 bytes.
        If lenght > UInt16.MaxValue Then
            lenght = UInt16.MaxValue - 1
        End If
        ' With 300 bytes, this writes 300\256 = 1 and then 300 And 255 = 44.
        Me.ioStream.WriteByte(CByte(lenght \ 256))
        Me.ioStream.WriteByte(CByte(lenght And 255))
        Me.ioStream.Write(outBuffer, 0, lenght)
        Me.ioStream.Flush()

        ' The count includes the two prefix bytes.
        Return lenght + 2
    End Function

End Class
