''' <summary>
''' Writes the small settings files the tests load, in a fresh temporary folder per test.
''' </summary>
Public Class Fixture
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "vsc_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Function PathOf(name As String) As String
        Return Path.Combine(Dir, name)
    End Function

    ''' <summary>Root element holding one child per entry, each with the given name=value fields.</summary>
    Public Shared Function Doc(entry As String, ParamArray fields As String()) As XDocument
        Dim root As New XElement("Root")
        For Each f In fields
            Dim el As New XElement(entry)
            For Each pair In f.Split("|"c)
                Dim kv = pair.Split(New Char() {"="c}, 2)
                el.Add(New XElement(kv(0), kv(1)))
            Next
            root.Add(el)
        Next
        Return New XDocument(root)
    End Function

    Public Function Write(name As String, d As XDocument) As String
        Dim p = PathOf(name)
        d.Save(p)
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class
