' Modal operator message for the loader, opened through ApriPerEmergenza or ApriPerWarning. Set
' Mess, and PosizionaCambioTesta if needed, first, because Loaded reads them. Emergency mode logs
' the message and offers only Reset. Warning mode offers Continue or Interrupt and can also offer
' a head-change button. ReturnValue is 0 for continue and -1 for reset or interrupt. While the
' window is open, a timer can switch the pump off after a set number of minutes. Other buttons
' forward to handlers on frmC.
Imports System.Windows
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL
Imports VStudioClass.SharedLingua
Imports VStudioClass

Public Class frmMessaggiCaricatore
    Dim tmrPompaOff As New Windows.Threading.DispatcherTimer

    Public Mess As String
    Public ReturnValue As Integer
    Public PosizionaCambioTesta As Boolean

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
        lblErr1.Content = Mess
        If PosizionaCambioTesta Then VStudioWDLL.LavorazioneShared.PosizionaPerCambioTesta()


        ' The handler fires on every tick until the timer is stopped when the window closes.
        AddHandler tmrPompaOff.Tick, Sub()
                                         SpengiPompa()
                                     End Sub
        ' A setting of zero or less disables the automatic pump shutdown.
        If VSettings.MinutiOFFPompa > 0 Then
            ' TimeSpan counts 100 ns ticks, which is 10,000,000 per second. For example, 5 minutes
            ' gives 5*60*10000000 = 3,000,000,000 ticks. The Long literals keep that product from
            ' overflowing Integer.
            tmrPompaOff.Interval = New TimeSpan(VSettings.MinutiOFFPompa * 60L * 10000000L)
            tmrPompaOff.Start()
        End If

    End Sub

    Private Sub frmMessaggiCaricatore_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        tmrPompaOff.Stop()
    End Sub

    Private Sub cmdReset_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdReset.Click
        ' Any send failure is ignored, so Reset still closes the window with -1.
        Try
            'Reset
            LavorazioneShared.OutCommand(Chr(16), False)
        Catch ex As Exception
        End Try
        ReturnValue = -1
        Me.Close()
    End Sub

    Private Sub cmdProsegui_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdProsegui.Click
        ReturnValue = 0
        Me.Close()
    End Sub

    Private Sub cmdInterrompi_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdInterrompi.Click
        ReturnValue = -1
        Me.Close()
    End Sub

    Public Sub ApriPerEmergenza()
        VStudioWDLL.LavorazioneShared.MsgMonitor(Mess, True)
        ' The folder is created first so that appending to Emergency.log cannot fail on a missing
        ' path.
        IO.Directory.CreateDirectory(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath)
        IO.File.AppendAllText(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & Mess & vbCrLf)
        cmdReset.Visibility = Windows.Visibility.Visible
        cmdProsegui.Visibility = Windows.Visibility.Hidden
        cmdInterrompi.Visibility = Windows.Visibility.Hidden
        ' ShowDialog blocks until the window closes, so ReturnValue is ready when this returns.
        Me.ShowDialog()
    End Sub

    Public Sub ApriPerWarning(Optional ShoeHeadChange As Boolean = False)
        VStudioWDLL.LavorazioneShared.MsgMonitor(Mess, True)
        cmdReset.Visibility = Windows.Visibility.Hidden
        cmdProsegui.Visibility = Windows.Visibility.Visible
        cmdInterrompi.Visibility = Windows.Visibility.Visible
        If ShoeHeadChange Then cmdCambioTesta2.Visibility = Windows.Visibility.Visible
        Me.ShowDialog()
    End Sub

    Private Sub cmdCambioTesta2_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdCambioTesta2.Click
        VStudioWDLL.LavorazioneShared.PosizionaPerCambioTesta()
    End Sub


    Private Sub cmdVuoto_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdVuoto.Click
        ' The event arguments are passed as Nothing, so the frmC handler must not depend on them.
        frmC.cmdVuoto_Click(Me, Nothing)
    End Sub

    Private Sub cmdToLeft2_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdToLeft2.Click
        frmC.cmdToLeft_PreviewMouseLeftButtonUp(Me, Nothing)

    End Sub

    Private Sub cmdToRight2_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdToRight2.Click
        frmC.cmdToRight_PreviewMouseLeftButtonUp(Me, Nothing)
    End Sub
End Class
