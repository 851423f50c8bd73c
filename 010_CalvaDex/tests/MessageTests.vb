' Form1 is shown as the program shows it; its timer then reads serial.inf and message.inf from the program
' folder (the files 002, 011 and 023 write) and the test checks what the window shows.
Public Class MessageTests
    Implements IClassFixture(Of XvfbFixture)

    ''' <summary>
    ''' Form1 reads its files from the folder of the CalvaDex assembly, so the tests write them
    ''' there.
    ''' </summary>
    Private Shared ReadOnly Dir As String = CalvaDex.My.MyProject.Application.Info.DirectoryPath

    Private Shared Function ShowMessage(testo As String) As CalvaDex.Form1
        ' WaitInSecond.ini is written before the form is created, so the form finds it from the
        ' start.
        File.WriteAllText(Path.Combine(Dir, "WaitInSecond.ini"), "1")
        Dim frm As New CalvaDex.Form1()
        frm.Show()
        ' serial.inf is written after Show, so the form's timer picks it up on a later tick
        ' together with the message.
        File.WriteAllText(Path.Combine(Dir, "serial.inf"), "12345678")
        WriteMessage(testo)
        Return frm
    End Function

    ' Writes message.inf as 011/023 do and lets the form run until its timer has taken the file.
    Private Shared Sub WriteMessage(testo As String)
        File.WriteAllText(Path.Combine(Dir, "message.inf"), testo)
        Dim sw = Stopwatch.StartNew()
        ' The test holds the UI thread, so DoEvents lets the form's timer run; the wait stops
        ' after 10 seconds even if the file is never taken.
        While File.Exists(Path.Combine(Dir, "message.inf")) AndAlso sw.ElapsedMilliseconds < 10000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.False(File.Exists(Path.Combine(Dir, "message.inf")), "message.inf was not taken")
    End Sub

    <Fact>
    Public Sub HashMessage_IsShownAsAlarm()
        ' A message wrapped in '#' is shown as an alarm with the hashes removed, so "#Alarm:
        ' vacuum#" shows "Alarm: vacuum" in OrangeRed.
        Using frm = ShowMessage("#Alarm: vacuum#")
            Assert.Equal("Alarm: vacuum", frm.lblMess.Text)
            Assert.Equal(Color.OrangeRed, frm.lblMess.ForeColor)
            Assert.True(frm.pbAlarm1.Visible AndAlso frm.pbAlarm2.Visible)
            Assert.False(frm.pbMsg1.Visible OrElse frm.pbMsg2.Visible)
            Assert.True(frm.lblSerial.Visible)
            Assert.Equal("12345678", frm.lblSerial.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PlainMessage_IsShownAsInfo()
        ' Text with no '#' is an info message in Gainsboro, with the message icons shown and the
        ' alarm icons hidden.
        Using frm = ShowMessage("Cut finished")
            Assert.Equal("Cut finished", frm.lblMess.Text)
            Assert.Equal(Color.Gainsboro, frm.lblMess.ForeColor)
            Assert.True(frm.pbMsg1.Visible AndAlso frm.pbMsg2.Visible)
            Assert.False(frm.pbAlarm1.Visible OrElse frm.pbAlarm2.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Ok_HidesToTray_AndNextMessageShowsItAgain()
        ' Using disposes the form at the end of each test, so every test starts with a new Form1.
        Using frm = ShowMessage("#Alarm")
            Assert.True(frm.Visible)
            ' OK hides the window and leaves the tray icon showing, and the next message written
            ' brings the window back.
            frm.cmdOk.PerformClick()
            Assert.False(frm.Visible)
            Assert.True(frm.NotifyIcon1.Visible)
            WriteMessage("Cut finished")
            Assert.True(frm.Visible)
            Assert.Equal("Cut finished", frm.lblMess.Text)
        End Using
    End Sub

End Class
