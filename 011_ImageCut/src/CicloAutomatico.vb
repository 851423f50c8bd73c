''' <summary>
''' Holds one automatic-cycle entry (number, file path, quantity and done count) and stores lists of
''' them as text, one entry per line as N;Path;Qty;Done. WriteToFile and ReadFromFile share that
''' layout and must change together.
''' </summary>
Public Class CicloAutomatico


    Public Property N As Integer
    Public Property Path As String
    Public Property Qty As Integer
    Public Property Done As Integer

    Sub New()

    End Sub


    Public ReadOnly Property FileName As String
        Get
            Try
                ' Takes the text after the last backslash, so "C:\img\a.png" gives "a.png". With
                ' no backslash, LastIndexOf gives -1, so +1 makes 0 and the whole path is
                ' returned.
                Return Path.Substring(Path.LastIndexOf("\") + 1)
            Catch ex As Exception
                Return Path
            End Try

        End Get
    End Property

    Public Shared Sub WriteToFile(path As String, lista As List(Of CicloAutomatico))

        ' Lines are appended one at a time, so the old file is deleted first. An empty list leaves
        ' no file, which ReadFromFile reads back as an empty list.
        IO.File.Delete(path)
        Dim line As String
        For i As Integer = 0 To lista.Count - 1
            line = lista(i).N & ";" & lista(i).Path & ";" & lista(i).Qty & ";" & lista(i).Done & vbCrLf
            IO.File.AppendAllText(path, line)
        Next
    End Sub

    Public Shared Function ReadFromFile(path As String) As List(Of CicloAutomatico)
        Dim temp As New List(Of CicloAutomatico)
        If IO.File.Exists(path) Then
            Dim fileContent As String() = IO.File.ReadAllLines(path)
            Dim x As String()
            Dim c As CicloAutomatico
            For i As Integer = 0 To fileContent.Count - 1
                x = Split(fileContent(i), ";")
                c = New CicloAutomatico
                c.N = x(0)
                c.Path = x(1)
                c.Qty = x(2)
                c.Done = x(3)
                temp.Add(c)
            Next
        End If
        Return temp
    End Function

    Public Function Clone() As CicloAutomatico
        Return New CicloAutomatico With {.N = N,
                                         .Path = Path,
                                         .Qty = Qty,
                                         .Done = Done}
    End Function

End Class
