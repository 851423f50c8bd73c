' Shows a modal message window to the operator and reports the choice back through ReturnValue: 0
' to continue, -1 to stop. The caller sets Mess, and optionally PosizionaCambioTesta, then calls
' ApriPerEmergenza or ApriPerWarning. Each of these sends a notification, chooses which buttons
' are visible and blocks in ShowDialog until a button closes the window. Loading calls
' StartTempoPompaOFF and closing calls StopTempoPompaOFF, so the two stay paired.
Imports System.Windows
Imports System.Windows.Controls.Image
Imports ZenviTroWDLL.FunzioniGeneriche
Partial Public Class frmMessaggiCaricatore
    Public Mess As String ' message to display'
    ''' <summary>
    ''' If the window is closed without a button, this stays at its default of 0, the same as
    ''' continue.
    ''' </summary>
    Public ReturnValue As Integer
    ''' <summary>
    ''' Read only in Window_Loaded, so it must be set before the dialog is shown.
    ''' </summary>
    Public PosizionaCambioTesta As Boolean
    '*************************************************************************************************************
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
        ' Mess is copied to the label only at load time.
        lblErr1.Content = Mess

        If PosizionaCambioTesta = True Then
            FrmI.PipeMessageToServer("PipeServerSC", "POSIZIONAPERCAMBIOTESTA")
        End If
        StartTempoPompaOFF()

    End Sub

    '*************************************************************************************************************
    Private Sub frmMessaggiCaricatore_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        StopTempoPompaOFF()
    End Sub
    Private Sub cmdReset_Click(sender As Object, e As RoutedEventArgs) Handles cmdReset.Click
        Try
            ' Any exception from sending Chr(16) is swallowed, so the window still closes with -1.
            FrmI.OutCommand(Chr(16)) ' tto -> interrompi'
        Catch ex As Exception
        End Try
        Me.ReturnValue = -1
        Me.Close()
    End Sub
    Private Sub cmdProsegui_Click(sender As Object, e As RoutedEventArgs) Handles cmdProsegui.Click
        Me.ReturnValue = 0 '  proseguii '
        Me.Close()
    End Sub

    Private Sub cmdInterrompi_Click(sender As Object, e As RoutedEventArgs) Handles cmdInterrompi.Click
        Me.ReturnValue = -1 ' Interrompi'
        Me.Close()
    End Sub
    '*************************************************************************************************************
    Public Sub ApriPerEmergenza()
        MailAlReperibile("Human intervenction required to restore machine.")
        MsgMonitor(Mess, True)
        ' Only the emergency path appends a date, time and message line to Emergency.log under
        ' DataRecordingPath.
        System.IO.File.AppendAllText(ZenviTroWDLL.LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString() & " " & Now.ToLongTimeString() & " - " & Mess & vbCrLf)
        cmdReset.Visibility = Visibility.Visible
        ' Only Reset is offered here, so an emergency can only end with -1.
        cmdProsegui.Visibility = Visibility.Hidden
        cmdInterrompi.Visibility = Visibility.Hidden
        Me.ShowDialog()
    End Sub
    Public Sub ApriPerWarning(Optional ShoeHeadChange As Boolean = False)

        MailAlReperibile("Human intervenction required to restore machine.")
        MsgMonitor(Mess, True)
        cmdReset.Visibility = Visibility.Hidden
        cmdProsegui.Visibility = Visibility.Visible
        cmdInterrompi.Visibility = Visibility.Visible
        If ShoeHeadChange = True Then
            ' Shown only on request.
            cmdCambioTesta2.Visibility = Visibility.Visible
        End If
        Me.ShowDialog()
    End Sub

    Private Sub cmdCambioTesta2_Click(sender As Object, e As RoutedEventArgs) Handles cmdCambioTesta2.Click
        ' These pipe commands leave the window open and ReturnValue unchanged.
        FrmI.PipeMessageToServer("PipeServerSC", "POSIZIONAPERCAMBIOTESTA") ' posiziona per aggancio nuova testina'
    End Sub

    Private Sub cmdVuoto_Click(sender As Object, e As RoutedEventArgs) Handles cmdVuoto.Click
        FrmI.PipeMessageToServer("PipeServerSC", "ONOFFVUOTO")
    End Sub

    Private Sub cmdToLeft2_Click(sender As Object, e As RoutedEventArgs) Handles cmdToLeft2.Click
        FrmI.PipeMessageToServer("PipeServerSC", "TOLEFT")
    End Sub

    Private Sub cmdToRight2_Click(sender As Object, e As RoutedEventArgs) Handles cmdToRight2.Click
        FrmI.PipeMessageToServer("PipeServerSC", "TORIGHT")
    End Sub
End Class
