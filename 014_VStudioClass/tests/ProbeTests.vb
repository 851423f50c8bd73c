Public Class ProbeTests
    <Fact>
    Public Sub Probe()
        Dim a = System.Reflection.Assembly.GetEntryAssembly()
        Console.WriteLine("ENTRY=" & If(a Is Nothing, "null", a.Location))
        Console.WriteLine("BASE=" & AppDomain.CurrentDomain.BaseDirectory)
        Console.WriteLine("IOMAP=" & Environment.GetEnvironmentVariable("MONO_IOMAP"))
        Dim d = Path.Combine(Path.GetTempPath(), "probe1")
        Directory.CreateDirectory(d & "/settings")
        File.WriteAllText(d & "/settings/x.xml", "<a/>")
        Console.WriteLine("BACKSLASH=" & File.Exists(d & "\settings\x.xml"))
        Throw New Exception("ENTRY=" & If(a Is Nothing, "null", a.Location) & " BASE=" & AppDomain.CurrentDomain.BaseDirectory & " BS=" & File.Exists(d & "\settings\x.xml"))
    End Sub
End Class
