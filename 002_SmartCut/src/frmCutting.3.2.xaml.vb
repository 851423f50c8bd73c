' Handles the closing of the cutting window. It refuses to close while a shared in-progress flag
' is set, and otherwise tears the session down. Teardown resets resume settings, closes the pipe
' server and removes marker files. It runs a machine-settings backup only when a flag file reads
' "1", then closes the CNC link through the path that matches the configured PLC type. Finally it
' ends every process whose name contains SMARTCUT, the current one last.
Option Strict Off
Option Explicit On

#Region "Imports"

Imports System
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO
Imports System.IO.Pipes
Imports System.Runtime.InteropServices
Imports System.Text

Imports System.Xml.XPath
Imports System.Xml.Serialization

Imports System.Windows.Threading



Imports VStudioClass
Imports VStudioWDLL
Imports ParamConfig
Imports System.Windows.Controls.Primitives
Imports System.ServiceModel
Imports VStudioClassFW4
Imports System.Windows.Input

#End Region

Partial Public Class frmCutting
    Inherits System.Windows.Window

    Private Sub frmCutting_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Cancelling the event keeps the window open, and none of the teardown below runs.
        If VStudioWDLL.LavorazioneShared.RoxyInCorso Then
            e.Cancel = True

        Else
            ' evento chiusura della finestra
            'Ripristino impostazione per relveg
            ResetResume()

            pipeserver.Close()
            File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\PoolOpend.flg")

            File.WriteAllText(LavorazioneShared.PathSettings & "\_connected.dat", 0)

            Dim n_macchine As String
            n_macchine = File.ReadAllText(LavorazioneShared.PathSettings & "\_parmodified.dat")

            ' The wait cursor and message tab are set first, and DoEvents pumps the dispatcher so
            ' the labels repaint before the blocking sync work.
            frmC.Cursor = System.Windows.Input.Cursors.Wait

            SetActiveMessageGrid(TabItemConnection)

            DoEvents(frmC.Dispatcher)
            frmC.lblConnect.Content = SharedLingua.MLingua(1, "Wait...")
            frmC.lblConnect2.Content = SharedLingua.MLingua(2, "Syncronizing machine settings")
            DoEvents(frmC.Dispatcher)

            ' Only the exact text "1" triggers the backup path; any other content skips it and
            ' leaves the file as it is.
            If n_macchine = "1" Then
                If LavorazioneShared.Machine.Connected Then
                    Dim rc As Long
                    rc = TxCnc("", New StringBuilder(200))
                    ' The backup runs only when bit &H10000 of the TxCnc return code is clear. For
                    ' example, rc = &H10001 skips it and rc = &H1 proceeds. The CNC is queried
                    ' here, so this must happen before the connection is closed below.
                    If (rc And &H10000) = 0 Then
                        'Backup
                        Try
                            Dim ris As Integer = SincroBackup.CreateBackup(LavorazioneShared.VSettings.BackupMode, ParametriMacchina.LeggiMatricola, LavorazioneShared.PathSettings)
                            ' A result of -1 shows nothing; any other result is used as a message
                            ' number, shown only when backup alerts are enabled.
                            If ris <> -1 And LavorazioneShared.VSettings.BackupAlertMessage Then MsgBox(SharedLingua.MLingua(ris, ""), MsgBoxStyle.Critical, )
                        Catch ex As Exception
                            MsgBox(ex.StackTrace, MsgBoxStyle.OkOnly, )
                        End Try
                    End If
                End If
                ' The flag is reset to "0" even when the backup was skipped or threw.
                File.WriteAllText(LavorazioneShared.PathSettings & "\_parmodified.dat", "0")
            End If

            frmC.Cursor = System.Windows.Input.Cursors.Arrow
            'Close CNC Connection
            If LavorazioneShared.Machine.PLCBy = EnumClass.PLCBYCODE.beldenoISO Then
                dorvoNix.beldenoISOClass.inCloseCnc()
            Else
                CloseCnc()
            End If


            If Directory.Exists(LavorazioneShared.PathSettings + "\DimNesting") Then Directory.Delete(LavorazioneShared.PathSettings + "\DimNesting", True)
            If (File.Exists(LavorazioneShared.PathSettings & "\CicloAuto.FLG")) Then
                ' If the auto-cycle flag file exists, EMERGENZA is sent over the pipe before the
                ' machine status is cleared.
                Utility.PipeMessageToServer("EMERGENZA")
            End If

            LavorazioneShared.StatoMacchina(EnumClass.MachineStatus.NONE)

            Try
                Dim cur As Process = Process.GetCurrentProcess()
                ' Other matching processes are killed first, and failures on each are ignored.
                ' Killing the current process ends this handler, so it comes last.
                For Each p As Process In Process.GetProcesses
                    If p.Id <> cur.Id AndAlso p.ProcessName.ToString.ToUpper.Contains("SMARTCUT") Then
                        Try
                            p.Kill()
                        Catch exKill As Exception
                        End Try
                    End If
                Next
                If cur.ProcessName.ToString.ToUpper.Contains("SMARTCUT") Then cur.Kill()

            Catch ex As Exception

            End Try

        End If

    End Sub

End Class
