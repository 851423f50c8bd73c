' A window that shows a CNC emergency message, records it, and lets the operator reset. On load it
' shows the message, sends it to the monitor and appends it to Emergency.log. Reset sends two
' commands to the CNC, stops any reading in progress, ends a running automatic cycle, saves the
' log and closes.
Imports System.Windows
Imports VStudioWDLL
Imports ImageCut.PLC
Imports System.IO

Public Class frmEmergenza
    Public Mess As String

    Private Sub cmdReset_Click(sender As Object, e As RoutedEventArgs) Handles cmdReset.Click

        PlcRetVal = CallTxCncNoEme(Chr(16), PlcResponse)
        PlcRetVal = CallTxCncNoEme(Chr(12), PlcResponse)
        frmI.AbortLetturaDaEmergenza()
        If CicloAutoOn Then
            frmI.TerminaCicloAuto("N")
        End If
        LavorazioneShared.SaveLog(True)
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim compl() As String
        Dim mess2 As String
        ' The message is split on carriage returns. Only the first two parts are shown and logged.
        compl = Mess.Split(Chr(13))
        If compl.Count = 1 Then
            lblErr1.Content = Mess
            lblErr2.Visibility = Visibility.Hidden
            mess2 = Mess
        Else
            lblErr1.Content = compl(0)
            lblErr2.Content = compl(1)
            lblErr2.Visibility = Visibility.Visible
            mess2 = compl(0) & " - " & compl(1)
        End If
        MsgMonitor(mess2, True)
        ' The folder is created first so that AppendAllText can create the log file when it is
        ' missing.
        Directory.CreateDirectory(LavorazioneShared.VSettings.DataRecordingPath)
        File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & mess2 & Chr(13) & Chr(10))
    End Sub
End Class
