Imports System.IO.Pipes
Imports System.Threading
Imports VStudioClassFW4

''' <summary>
''' Starts webcam.exe (with the camera stand-in) under Xvfb and talks to it over its pipe PipeServerCAM as 011 and
''' 002 do: the program parses each command and answers on the pipe named in the command's last field.
''' </summary>
Public Class PipeCommandTests
    Implements IDisposable

    Private ReadOnly Cartella As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly Schermo As Process
    Private ReadOnly Programma As Process

    Public Sub New()
        File.Delete(Path.Combine(Cartella, "click.bmp"))
        ' A last profile is loaded at start through the camera settings (no DirectShow here: not available).
        Directory.CreateDirectory(Path.Combine(Cartella, "profile"))
        Call New WebCam.ParameterSet().SaveParametersSet(Path.Combine(Cartella, "profile", "_last_profile.camprofile"))
        ' A display of its own: Xvfb prints the number it took.
        Schermo = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1280x1024x24") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim Riga = Schermo.StandardOutput.ReadLineAsync()
        If Not Riga.Wait(20000) Then Schermo.Kill() : Schermo.WaitForExit(5000) : Throw New TimeoutException("Xvfb gave no display")
        Dim Numero As String = Riga.Result
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Cartella, "webcam.exe") & """") With {.WorkingDirectory = Cartella, .UseShellExecute = False}
        psi.EnvironmentVariables("DISPLAY") = ":" & Numero
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Programma = Process.Start(psi)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Programma.HasExited Then Programma.Kill()
        Programma.WaitForExit(10000)
        Schermo.Kill()
        Schermo.WaitForExit(10000)
    End Sub

    ' Sends one command to PipeServerCAM and returns what the program then writes to the pipe named rispostaA.
    ' With primaVuoto, a client first connects to PipeServerCAM and leaves at once, sending nothing.
    Private Function Invia(comando As String, rispostaA As String, Optional primaVuoto As Boolean = False) As String
        Dim risposta As String = Nothing
        Dim server As New Thread(Sub()
                                     Using s As New NamedPipeServerStream(rispostaA, PipeDirection.InOut, -1)
                                         s.WaitForConnection()
                                         Dim rw As New StreamReadWriteToString(s)
                                         rw.WriteString("SelnoVel")
                                         risposta = rw.ReadString()
                                     End Using
                                 End Sub)
        server.IsBackground = True
        server.Start()
        If primaVuoto Then
            Using vuoto As New NamedPipeClientStream(".", "PipeServerCAM", PipeDirection.InOut)
                vuoto.Connect(60000)
            End Using
            ' The program listens again only once it has handled that connection.
            Thread.Sleep(2000)
        End If
        Using client As New NamedPipeClientStream(".", "PipeServerCAM", PipeDirection.InOut)
            client.Connect(60000)
            Dim rw As New StreamReadWriteToString(client)
            Assert.Equal("SelnoVel", rw.ReadString())
            rw.WriteString(comando)
        End Using
        Assert.True(server.Join(30000), "no answer to " & comando)
        Return risposta
    End Function

    <Fact>
    Public Sub AnswersTestAndCaptureOnTheSendersPipe()
        Assert.Equal("CAMISSTARTED", Invia("TESTCAMISSTARTED;PipeServerTestCam", "PipeServerTestCam"))
        Assert.Equal("GO", Invia("CAPTURE; 1280; 960;PipeServerTestCam", "PipeServerTestCam"))
        Dim bmp = File.ReadAllBytes(Path.Combine(Cartella, "click.bmp"))
        Assert.Equal("BM", Text.Encoding.ASCII.GetString(bmp, 0, 2))
        Assert.Equal({1280, 960}, {BitConverter.ToInt32(bmp, 18), BitConverter.ToInt32(bmp, 22)})
        ' A size the camera does not give: the picture is stretched to it.
        Assert.Equal("GO", Invia("CAPTURE; 640; 480;PipeServerTestCam", "PipeServerTestCam"))
        Using b As New Drawing.Bitmap(New MemoryStream(File.ReadAllBytes(Path.Combine(Cartella, "click.bmp"))))
            Assert.Equal({640, 480}, {b.Width, b.Height})
        End Using
        ' Without a sender field the answer goes to 011's pipe, then to 002's.
        Assert.Equal("CAMISSTARTED", Invia("TESTCAMISSTARTED", "PipeServerSC"))
    End Sub

    <Fact>
    Public Sub AClientThatSendsNothingRepeatsNoEarlierCommand()
        Assert.Equal("CAMISSTARTED", Invia("TESTCAMISSTARTED;PipeServerTestCam", "PipeServerTestCam"))
        ' The first answer after the empty connection is the capture's, not a second CAMISSTARTED.
        Assert.Equal("GO", Invia("CAPTURE; 1280; 960;PipeServerTestCam", "PipeServerTestCam", True))
    End Sub
End Class
