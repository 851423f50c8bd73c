' Handles the window's Closing event by shutting down the machine link and then the application.
' Unless RoxyInCorso blocks the close, it closes the pipe and resets the connection flag files. If
' the settings were flagged as modified, it backs them up. It then closes the CNC link, deletes
' temporary nesting data and kills every SMARTCUT process. DoEvents calls let the wait cursor and
' status labels repaint before the blocking steps, and the kill comes last because it can end this
' process too.
Imports VStudioClassFW4
Imports VStudioWDLL.LavorazioneShared
Imports System.IO
Imports System.IO.Pipes
Imports System.Windows.Threading
Imports System.Text
Imports System.Runtime.InteropServices
Imports VStudioClass
Imports System.Windows
Imports System.Windows.Input

Partial Public Class frmCutting
    Inherits System.Windows.Window

    Private Sub frmCutting_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' While RoxyInCorso is set, the close is cancelled before any teardown happens.
        If RoxyInCorso Then
            e.Cancel = True
            Exit Sub
        End If
        ResetResume()
        pipeserver.Close()
        File.Delete(PathSettings & "\PoolOpend.flg")
        File.WriteAllText(PathSettings & "\_connected.dat", 0)


        ' Read before the block below rewrites it to "0". Only the exact text "1" leads to a
        ' backup.
        Dim sIsModified As String = File.ReadAllText(PathSettings & "\_parmodified.dat")

        frmC.Cursor = Cursors.Wait
        SetActiveMessageGrid(TabItemConnection)

        DoEvents(frmC.Dispatcher)
        frmC.lblConnect.Content = SharedLingua.MLingua(1, "Wait...")
        frmC.lblConnect2.Content = SharedLingua.MLingua(2, "Syncronizing machine settings")

        DoEvents(frmC.Dispatcher)

        If sIsModified = "1" Then


            If Machine.Connected Then
                ' The backup runs only when bit &H10000 of TxCnc's return value is clear.
                If (TxCnc("", New StringBuilder(200)) And &H10000) = 0 Then

                    Try
                        Dim risultatoBackup As Integer = SincroBackup.CreateBackup(VSettings.BackupMode, ParametriMacchina.LeggiMatricola(), PathSettings)
                        ' A result of -1 shows nothing. Any other result is used as a message
                        ' index and is shown only when alerts are enabled.
                        If risultatoBackup <> -1 And VSettings.BackupAlertMessage Then MsgBox(SharedLingua.MLingua(risultatoBackup, ""), MsgBoxStyle.Critical)
                    Catch ex As Exception
                        MsgBox(ex.StackTrace)
                    End Try
                End If

            End If
            ' Cleared even when the machine is disconnected or the backup is skipped or throws.
            File.WriteAllText(PathSettings & "\_parmodified.dat", "0")

        End If


        frmC.Cursor = Cursors.Arrow

        ' FANUCGE machines close through dorvoNix.beldenoISOClass, and all others through
        ' CloseCnc.
        If Machine.PLCBy = EnumClass.PLCBYCODE.FANUCGE Then
            dorvoNix.beldenoISOClass.inCloseCnc()
        Else
            CloseCnc()
        End If


        If System.IO.Directory.Exists(PathSettings & "\DimNesting") Then
            System.IO.Directory.Delete(PathSettings & "\DimNesting", True)
        End If
        ' An automatic-cycle flag file still present at close sends an EMERGENZA message.
        If File.Exists(PathSettings & "\CicloAuto.FLG") Then
            Utility.MessaggioAImageCut("EMERGENZA")
        End If


        StatoMacchina(EnumClass.MachineStatus.SPENTA)

        Try
            ' An exception on one process skips it, and the loop goes on to the remaining matches.
            ' This process is killed last.
            Dim cur As Process = Process.GetCurrentProcess()
            For Each p As Process In Process.GetProcesses
                Try
                    If p.Id <> cur.Id AndAlso p.ProcessName.ToString.ToUpper().Contains("SMARTCUT") Then
                        p.Kill()

                    End If
                Catch ex As Exception
                End Try


            Next
            ' Runs only if this executable's own name contains SMARTCUT. Otherwise the handler
            ' returns and the window closes normally.
            If cur.ProcessName.ToString.ToUpper().Contains("SMARTCUT") Then cur.Kill()
        Catch ex As Exception

        End Try
    End Sub

End Class
