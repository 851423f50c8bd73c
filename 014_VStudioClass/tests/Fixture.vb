''' <summary>
''' Writes the small settings files the tests load, in a fresh folder per test.
''' </summary>
Public Class Fixture
    Implements IDisposable

    Public ReadOnly Dir As String

    ''' <summary>
    ''' upper: a folder under the current one whose path is all capitals, for the loaders that look for
    ''' an older file under the upper-cased path (those files are named in capitals too: Linux names
    ''' are case-sensitive).
    ''' </summary>
    Public Sub New(Optional upper As Boolean = False)
        Dir = If(upper, "VSC_" & Guid.NewGuid().ToString("N").ToUpper(), Path.Combine(Path.GetTempPath(), "vsc_" & Guid.NewGuid().ToString("N")))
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

    ''' <summary>The program's settings\settings.xml next to VStudioClass.dll, which unit conversion reads.</summary>
    Public Shared Sub AppSettings()
        Dim dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings")
        Directory.CreateDirectory(dir)
        Dim p = Path.Combine(dir, "settings.xml")
        If Not File.Exists(p) Then Doc("Settings", SettingTests.Base).Save(p)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class
