' Lets the operator jog the machine's X and Y axes to a workpiece origin, then hands that origin
' and a station back through XPos, YPos and Stazione. Pressing an on-screen arrow, or holding a
' keyboard arrow that a timer polls, sends a rapid G0 move through CallTxCnc. Releasing it sends a
' single control character through the same call. OK stores the current axis readings, Reset
' stores zero and Close stores -100, and each of them stops the timer before closing.
Imports System.Windows
Imports System.Windows.Input
Imports VStudioWDLL.LavorazioneShared
Imports System.Text
Imports VStudioClass.EnumClass
Imports System.Windows.Threading

Public Class OriginSetupWindow
    ''' <summary>
    ''' Arrow key seen at the previous timer tick. The tick uses it to send a move only when a key
    ''' goes down and a stop only when it comes up.
    ''' </summary>
    Dim precTasto As Key
    Public Property XPos As Double
    Public Property YPos As Double
    Public Property Stazione As VStudioClass.EnumClass.Stazioni
    Dim tmrFrecce As New DispatcherTimer

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        GeneraFileLingua(Me, Title)
        ImpostaLingua(Me, Title)

        AzzeramentoAssi()

        ' The station radio buttons are shown only on two-station machines or when two virtual
        ' stations are configured.
        If Machine.Stations = 2 Or VSettings.Virtual2Stations Then
            optLeft.Visibility = Visibility.Visible
            optRight.Visibility = Visibility.Visible
        End If

        ' 100000 ticks of 100 ns each gives a 10 ms polling period.
        tmrFrecce.Interval = TimeSpan.FromTicks(CLng(100000))
        AddHandler tmrFrecce.Tick, AddressOf TimerFrecceTick
        tmrFrecce.Start()

    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        tmrFrecce.Stop()
    End Sub

    Private Sub cmdLeft_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdLeft.PreviewMouseLeftButtonDown
        If Machine.Connected Then

            ' Jog speed is a quarter of the G0 speed. For example, 8000 gives 2000, or 3000 with
            ' Ctrl held. CInt rounds to the nearest integer.
            Dim vel As Integer = CInt(Machine.Velocità_G0 / 4)
            If Keyboard.Modifiers = ModifierKeys.Control Then
                vel = CInt(vel * 1.5)
            End If

            '12/12/2017
            'voglio sempre andare verso il blocco
            Dim strInvio As String = "G0 X" & Str(-Machine.ZeroPezzo.X + 1) & "F" & vel & Chr(13)

            Dim sb As New StringBuilder(200)

            CallTxCnc(strInvio, sb)

        End If

    End Sub

    Private Sub cmdUp_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdUp.PreviewMouseLeftButtonDown
        If Machine.Connected Then

            Dim vel As Integer = CInt(Machine.Velocità_G0 / 4)

            If Keyboard.Modifiers = ModifierKeys.Control Then
                vel = CInt(vel * 1.5)
            End If

            ' The target is the full machine height, so the axis keeps moving toward that end
            ' until a release sends the stop character.
            Dim strInvio As String = "G0 Y" & Str(Machine.Dimensione.Height) & " F" & vel & Chr(13)

            Dim sb As New StringBuilder(200)

            CallTxCnc(strInvio, sb)

        End If

    End Sub

    Private Sub cmdRight_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdRight.PreviewMouseLeftButtonDown
        If Machine.Connected Then

            Dim vel As Integer = CInt(Machine.Velocità_G0 / 4)

            If Keyboard.Modifiers = ModifierKeys.Control Then
                vel = CInt(vel * 1.5)
            End If

            ' The target is the full machine width, which mirrors the Up button on the X axis.
            Dim strInvio As String = "G0 X" & Str(Machine.Dimensione.Width) & " F" & vel & Chr(13)

            Dim sb As New StringBuilder(200)

            CallTxCnc(strInvio, sb)

        End If

    End Sub

    Private Sub cmdDown_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdDown.PreviewMouseLeftButtonDown
        If Machine.Connected Then

            Dim vel As Integer = CInt(Machine.Velocità_G0 / 4)

            If Keyboard.Modifiers = ModifierKeys.Control Then
                vel = CInt(vel * 1.5)
            End If

            '12/12/2017
            'voglio sempre andare verso il blocco
            Dim strInvio As String = "G0 Y" & Str(-Machine.ZeroPezzo.Y + 1) & "F" & vel & Chr(13)

            Dim sb As New StringBuilder(200)

            CallTxCnc(strInvio, sb)

        End If

    End Sub

    ''' <summary>
    ''' One handler covers all four arrow releases. The timer also calls it with Nothing for e,
    ''' which the body never reads.
    ''' </summary>
    Private Sub cmdX_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles cmdDown.PreviewMouseLeftButtonUp,
                                                                                  cmdUp.PreviewMouseLeftButtonUp,
                                                                                  cmdRight.PreviewMouseLeftButtonUp,
                                                                                  cmdLeft.PreviewMouseLeftButtonUp
        If Machine.Connected Then

            ' Instead of a G-code line, only the character with code 16 is sent.
            Dim strInvio As String = ChrW(16)

            Dim sb As New StringBuilder(200)

            CallTxCnc(strInvio, sb)

        End If
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click
        ' Cancel sets -100 on both axes and leaves Stazione unchanged.
        XPos = -100
        YPos = -100
        tmrFrecce.Stop()

        Me.Close()
    End Sub

    Private Sub cmdreset_Click(sender As Object, e As RoutedEventArgs) Handles cmdReset.Click
        XPos = 0
        YPos = 0

        ' Anything other than a checked left option selects station 2.
        If optLeft.IsChecked Then
            Stazione = Stazioni.Stazione1
        Else
            Stazione = Stazioni.Stazione2
        End If

        tmrFrecce.Stop()
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        If Machine.Connected Then
            ' Formatting with FormatString and converting back rounds each reading to the
            ' configured precision. When the machine is not connected, the click does nothing and
            ' the window stays open.
            XPos = CDbl(Format(LetturaQuota("X"), VSettings.FormatString))
            YPos = CDbl(Format(LetturaQuota("Y"), VSettings.FormatString))

            If optLeft.IsChecked Then
                Stazione = Stazioni.Stazione1
            Else
                Stazione = Stazioni.Stazione2
            End If

            tmrFrecce.Stop()
            Me.Close()
        End If
    End Sub

    Private Sub TimerFrecceTick(sender As Object, e As EventArgs)
        ' Tasto keeps its default when no arrow is held, which clears precTasto at the end of the
        ' tick.
        Dim Tasto As Key
        ' Keys are checked in the order Down, Up, Left, Right. When several are held, the last one
        ' in that order ends up in precTasto.
        If Keyboard.IsKeyDown(Key.Down) Then
            If precTasto <> Key.Down Then
                Tasto = Key.Down
                cmdDown_MouseDown(Me, Nothing)
            Else
                Tasto = Key.Down
            End If
        Else
            If precTasto = Key.Down Then
                cmdX_MouseUp(Me, Nothing)
            End If
        End If

        If Keyboard.IsKeyDown(Key.Up) Then
            If precTasto <> Key.Up Then
                Tasto = Key.Up
                cmdUp_MouseDown(Me, Nothing)
            Else
                Tasto = Key.Up
            End If
        Else
            If precTasto = Key.Up Then
                cmdX_MouseUp(Me, Nothing)
            End If
        End If

        If Keyboard.IsKeyDown(Key.Left) Then
            If precTasto <> Key.Left Then
                Tasto = Key.Left
                cmdLeft_MouseDown(Me, Nothing)
            Else
                Tasto = Key.Left
            End If
        Else
            If precTasto = Key.Left Then
                cmdX_MouseUp(Me, Nothing)
            End If
        End If

        If Keyboard.IsKeyDown(Key.Right) Then
            If precTasto <> Key.Right Then
                Tasto = Key.Right
                cmdRight_MouseDown(Me, Nothing)
            Else
                Tasto = Key.Right
            End If
        Else
            If precTasto = Key.Right Then
                cmdX_MouseUp(Me, Nothing)
            End If
        End If

        ' Saving this tick's key is what makes the next tick skip repeated moves while the key
        ' stays held.
        precTasto = Tasto
    End Sub
End Class
