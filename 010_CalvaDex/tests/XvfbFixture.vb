' Gives the tests an X display (Windows Forms under Mono needs one): a private Xvfb when DISPLAY is unset.
Public Class XvfbFixture
    Implements IDisposable

    Private ReadOnly xvfb As Process

    Public Sub New()
        If Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then Return
        Dim psi As New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24 -nolisten tcp")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        xvfb = Process.Start(psi)
        Dim riga = xvfb.StandardOutput.ReadLineAsync()
        If Not riga.Wait(20000) Then Dispose() : Throw New TimeoutException("Xvfb gave no display")
        Environment.SetEnvironmentVariable("DISPLAY", ":" & riga.Result.Trim())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If xvfb IsNot Nothing AndAlso Not xvfb.HasExited Then xvfb.Kill() : xvfb.WaitForExit(10000)
    End Sub
End Class
