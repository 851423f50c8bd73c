' Runs a tray notifier that polls files in the application folder on a timer. The interval comes
' from WaitInSecond.ini, in seconds. Each tick shows the text of serial.inf in a label when that
' file exists. It also reads message.inf, restores the window, shows the text as an alarm (leading
' "#") or as a plain message, then deletes the file. The OK button and minimizing both shrink the
' form and hide it to the tray icon, so the next message opens it again.
Imports System.IO
Public Class Form1


    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        '****Nejprve vymaz soubory
        File.Delete(My.Application.Info.DirectoryPath & "\serial.inf")
        File.Delete(My.Application.Info.DirectoryPath & "\message.inf")
        '*******************************
        'TopMost
        DefinizioniFORMONTOP.FormOnTop(Me, True)

        Dim tempo As Integer = 0
        'Mette il tempo nel timer
        tempo = File.ReadAllText(My.Application.Info.DirectoryPath & "\WaitInSecond.ini")
        ' The interval is in milliseconds, so "5" gives 5000. Zero or a negative value is rejected
        ' by the Timer.
        Timer2.Interval = tempo * 1000
        Timer2.Start()
        Me.Visible = False
        NotifyIcon1.Visible = True
        'Legge il serial

        If File.Exists(My.Application.Info.DirectoryPath & "\serial.inf") = True Then
            Me.lblSerial.Visible = True
            Me.lblSerial.Text = File.ReadAllText(My.Application.Info.DirectoryPath & "\serial.inf")
        Else
            Me.lblSerial.Visible = False
        End If

    End Sub

    Private Sub form1_Resize(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Visible = False 'Hides the application from the taskbar.

            Me.NotifyIcon1.Visible = True 'Shows the notify icon
            ' Minimizing takes the same path as OK, so the form collapses and any alarm icons are
            ' cleared.
            cmdOk_Click(Me, Nothing)

        End If

    End Sub

    Private Sub NotifyIcon1_Click(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles NotifyIcon1.MouseClick
        ' A tray click toggles the window: it hides it when it is shown and normal, and otherwise
        ' brings it back.
        If Me.WindowState = FormWindowState.Normal AndAlso Me.Visible Then
            Me.Visible = False
            Me.NotifyIcon1.Visible = True
            Me.NotifyIcon1.Visible = True
        Else


            'You want to capture the single click to have the
            'form reappear when they click only once


            Me.Visible = True
            Me.WindowState = FormWindowState.Normal
            Me.NotifyIcon1.Visible = False

        End If

    End Sub

    Private Sub Timer2_Tick(sender As System.Object, e As System.EventArgs) Handles Timer2.Tick
        'Controlla il serial
        If File.Exists(My.Application.Info.DirectoryPath & "\serial.inf") = True Then
            Me.lblSerial.Visible = True
            Me.lblSerial.Text = File.ReadAllText(My.Application.Info.DirectoryPath & "\serial.inf")
        Else
            Me.lblSerial.Visible = False
        End If
        '**********************************************************
        'Controlla esistenza file messaggio
        Dim myMess As String
        myMess = My.Application.Info.DirectoryPath & "\message.inf"

        If File.Exists(myMess) = True Then
            Dim testo As String = File.ReadAllText(myMess)
            ' An empty file is left in place rather than deleted, so it is read again on every
            ' tick.
            If testo = "" Then
                Exit Sub
            End If

            ' A window in the tray is brought back: minimized, or hidden (Mono keeps no Minimized
            ' state on a hidden form).
            If Me.WindowState = FormWindowState.Minimized OrElse Not Me.Visible Then
                'Visualizza la finestra
                Me.Visible = True
                Me.WindowState = FormWindowState.Normal
                Me.NotifyIcon1.Visible = False
            End If
            ' 286 is the expanded height that shows the message area. cmdOk_Click collapses it
            ' back to 115.
            Me.Height = 286
            ' Lets the window repaint at its new size before the labels change.
            My.Application.DoEvents()

            If testo.StartsWith("#") Then
                ' Every "#" is removed, not only the leading one, so "#Fire at #2" becomes "Fire
                ' at 2".
                testo = testo.Replace("#", "")
                Me.lblMess.Text = testo
                Me.lblMess.ForeColor = Color.OrangeRed
                Me.pbAlarm1.Visible = True
                Me.pbAlarm2.Visible = True
                Me.pbMsg1.Visible = False
                Me.pbMsg2.Visible = False
            Else
                Me.lblMess.Text = testo
                Me.lblMess.ForeColor = Color.Gainsboro
                Me.pbAlarm1.Visible = False
                Me.pbAlarm2.Visible = False
                Me.pbMsg1.Visible = True
                Me.pbMsg2.Visible = True
            End If
            ' Deleting the file marks the message as shown, so later ticks don't show it again
            ' until a new file appears.
            File.Delete(myMess)



        End If


    End Sub

    Private Sub cmdOk_Click(sender As Object, e As System.EventArgs) Handles cmdOk.Click
        Me.Height = 115
        Me.lblMess.ForeColor = Color.Black
        Me.pbAlarm1.Visible = False
        Me.pbAlarm2.Visible = False
        Me.pbMsg1.Visible = False
        Me.pbMsg2.Visible = False

        Me.Visible = False
        Me.WindowState = FormWindowState.Minimized
        Me.NotifyIcon1.Visible = True
        Me.NotifyIcon1.Visible = True



    End Sub


End Class
