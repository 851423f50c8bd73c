' Implements a manual-control keypad window for a CNC machine; every action becomes a text command
' sent through CallTxCnc with a fresh 200-character reply buffer. cmdMan toggles manual mode, and
' the checked state of rdbMan is the shared flag that every other handler tests together with
' Machine.Connected before sending anything. On/off buttons read the current output states with
' Uscita, which decodes a hexadecimal bit mask, and then send either G67 P<n> or G68 P<n> for the
' same output number. Jog buttons send a move when pressed and Chr(16) when released. The speed
' slider converts between its position and a value sent with the &30 command.
Imports System.Windows.Media
Imports VStudioWDLL.LavorazioneShared

Public Class KeypadWindow

    ''' <summary>
    ''' Re-entrancy flag for sldSpeedControl_ValueChanged: while it is False, a nested ValueChanged
    ''' raised during sending is ignored.
    ''' </summary>
    Private GestioneChange As Boolean = True


    ''' <summary>
    ''' Toggles manual mode; the branch is chosen from rdbMan before the click, and rdbMan is
    ''' flipped only at the end, after all commands have been sent.
    ''' </summary>
    Private Sub cmdMan_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdMan.Click
        If Machine.Connected Then
            ' Entering manual mode: for each configured output a G67 command is sent and its
            ' button is enabled, then the jog, Z and speed controls are enabled.
            If Not rdbMan.IsChecked Then
                ' A value of -100 skips that output, so neither the command nor the button
                ' enabling happens for it.
                If Machine.ABBASSA_LAMA <> -100 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_LAMA.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBlade1.IsEnabled = True
                End If
                If Machine.ABBASSA_TESTA <> -100 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_TESTA.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdHead1.IsEnabled = True
                End If

                ' The second-head blade and head need HeadsNumber > 1, and the right clamp below
                ' needs Stations > 1; VB's And evaluates both operands but has no side effects
                ' here.
                If Machine.ABBASSA_LAMA_2 <> -100 And Machine.HeadsNumber > 1 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_LAMA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBlade2.IsEnabled = True
                End If
                If Machine.ABBASSA_TESTA_2 <> -100 And Machine.HeadsNumber > 1 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_TESTA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdHead2.IsEnabled = True
                End If

                If Machine.BLOCCAGGIO_SX <> -100 Then
                    CallTxCnc("G67 P" & Machine.BLOCCAGGIO_SX.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBlocL.IsEnabled = True
                End If
                If Machine.BLOCCAGGIO_DX <> -100 And Machine.Stations > 1 Then
                    CallTxCnc("G67 P" & Machine.BLOCCAGGIO_DX.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBlocR.IsEnabled = True
                End If

                ' This output is tested with > 0 rather than against -100, so zero or any negative
                ' number skips it.
                If Machine.ABBASSA_BLOCCO_TESTE > 0 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_BLOCCO_TESTE.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdHeadGroup.IsEnabled = True
                End If

                cmdEV2.IsEnabled = True

                ' The oscillation button is enabled only when a VVC_OSC_ON mask entry exists; its
                ' VVC_OSC_OFF ISO command is sent first.
                If Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_ON") IsNot Nothing Then
                    CallTxCnc(Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_OFF").ISOCommand & Chr(13), New System.Text.StringBuilder(200))
                    cmdOsc.IsEnabled = True
                End If

                ' Only element 0 of each extra-tools array is handled by this window.
                If Machine.ABBASSA_TESTA_EXTRA_TOOLS(0) <> -100 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_TESTA_EXTRA_TOOLS(0).ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdETH.IsEnabled = True
                End If
                If Machine.ABBASSA_LAMA_EXTRA_TOOLS(0) <> -100 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_LAMA_EXTRA_TOOLS(0).ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdETB.IsEnabled = True
                End If
                If Machine.BILAMA_1_ABBASSA_LAMA_2 <> -100 Then
                    CallTxCnc("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBILAMA0.IsEnabled = True
                End If
                If Machine.BILAMA_1_ABBASSA_LAMA_1 <> -100 Then
                    CallTxCnc("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBilama90.IsEnabled = True
                End If

                cmdLeft.IsEnabled = True
                cmdRight.IsEnabled = True
                cmdUp.IsEnabled = True
                cmdDown.IsEnabled = True


                cmdZMeno.IsEnabled = True
                cmdZPiu.IsEnabled = True
                ' The Z2 jog buttons are enabled only when there is more than one head.
                If Machine.HeadsNumber > 1 Then
                    cmdZ2Meno.IsEnabled = True
                    cmdZ2Piu.IsEnabled = True
                End If
                sldSpeedControl.IsEnabled = True
            Else
                ' Leaving manual mode mirrors the branch above output by output, sending the same
                ' G67 commands but disabling the buttons; the four Z buttons are disabled whatever
                ' the head count.
                If Machine.ABBASSA_LAMA <> -100 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_LAMA.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBlade1.IsEnabled = False
                End If
                If Machine.ABBASSA_TESTA <> -100 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_TESTA.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdHead1.IsEnabled = False
                End If

                If Machine.ABBASSA_LAMA_2 <> -100 And Machine.HeadsNumber > 1 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_LAMA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBlade2.IsEnabled = False
                End If
                If Machine.ABBASSA_TESTA_2 <> -100 And Machine.HeadsNumber > 1 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_TESTA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdHead2.IsEnabled = False
                End If

                If Machine.BLOCCAGGIO_SX <> -100 Then
                    CallTxCnc("G67 P" & Machine.BLOCCAGGIO_SX.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBlocL.IsEnabled = False
                End If
                If Machine.BLOCCAGGIO_DX <> -100 And Machine.Stations > 1 Then
                    CallTxCnc("G67 P" & Machine.BLOCCAGGIO_DX.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBlocR.IsEnabled = False
                End If

                If Machine.ABBASSA_BLOCCO_TESTE > 0 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_BLOCCO_TESTE.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdHeadGroup.IsEnabled = False
                End If

                cmdEV2.IsEnabled = False
                If Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_ON") IsNot Nothing Then
                    CallTxCnc(Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_OFF").ISOCommand & Chr(13), New System.Text.StringBuilder(200))
                    cmdOsc.IsEnabled = False
                End If

                If Machine.ABBASSA_TESTA_EXTRA_TOOLS(0) <> -100 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_TESTA_EXTRA_TOOLS(0).ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdETH.IsEnabled = False
                End If
                If Machine.ABBASSA_LAMA_EXTRA_TOOLS(0) <> -100 Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_LAMA_EXTRA_TOOLS(0).ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdETB.IsEnabled = False
                End If
                If Machine.BILAMA_1_ABBASSA_LAMA_2 <> -100 Then
                    CallTxCnc("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBILAMA0.IsEnabled = False
                End If
                If Machine.BILAMA_1_ABBASSA_LAMA_1 <> -100 Then
                    CallTxCnc("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & Chr(13), New System.Text.StringBuilder(200))
                    cmdBilama90.IsEnabled = False
                End If

                cmdLeft.IsEnabled = False
                cmdRight.IsEnabled = False
                cmdUp.IsEnabled = False
                cmdDown.IsEnabled = False

                cmdZ2Piu.IsEnabled = False
                cmdZMeno.IsEnabled = False
                cmdZPiu.IsEnabled = False
                cmdZ2Meno.IsEnabled = False
                sldSpeedControl.IsEnabled = False

            End If
            ' Sent after either branch; M38 follows only when HeadsNumber is exactly 2.
            CallTxCnc("&2" & Chr(13), New System.Text.StringBuilder(200))
            If Machine.HeadsNumber = 2 Then CallTxCnc("M38" & Chr(13), New System.Text.StringBuilder(200))
            rdbMan.IsChecked = Not rdbMan.IsChecked
        End If

    End Sub
    ''' <summary>
    ''' Disabling rdbMan while the pointer is over it keeps it from taking clicks, so its checked
    ''' state changes only through cmdMan_Click; MouseLeave re-enables it.
    ''' </summary>
    Private Sub rdbMan_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles rdbMan.MouseEnter
        rdbMan.IsEnabled = False
    End Sub

    Private Sub rdbMan_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles rdbMan.MouseLeave
        rdbMan.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Runs the MAN toggle before the window goes when manual mode is on, so manual mode is left.
    ''' The handler never reads e, so Nothing is accepted.
    ''' </summary>
    Private Sub frmTastierino_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If rdbMan.IsChecked Then cmdMan_Click(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Applies the window language, reads the machine variable Q241 to place the speed slider, and
    ''' hides the head-group button on single-head machines.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        'Uso questo metodo per creare il file lingua
        Lingua.GeneraFileLingua(Me, Me.Title)
        ' Runs after GeneraFileLingua, so the language is applied to the window after the language
        ' file has been generated for it.
        Lingua.ImpostaLingua(Me, Me.Title)
        Dim HeadStringData As System.Text.StringBuilder = New System.Text.StringBuilder(200)

        'inizializzo il controllo della velocita a seconda della variabile macchina Q241

        CallTxCnc("%81 Q241" & Chr(13), HeadStringData)
        Dim DBLspecialVar As Double
        ' The reply is used only when it contains "$", which is stripped before CDbl; a reply such
        ' as "25$" gives 25. Any other reply, including an empty one, gives 0.
        If HeadStringData.ToString.Contains("$") Then
            DBLspecialVar = CDbl(HeadStringData.ToString.Replace("$", ""))
        Else
            DBLspecialVar = 0
        End If
        ' Maps the variable onto the slider: -99 gives 0, 0 gives CInt(4.97) = 5, and 100 gives
        ' 10. Changing Value here raises ValueChanged, which sends the matching &30 command.
        sldSpeedControl.Value = CInt((DBLspecialVar + 99) * 10 / 199)

        ' Hidden, unlike Collapsed, keeps the button's layout space.
        If Machine.HeadsNumber = 1 Then cmdHeadGroup.Visibility = Windows.Visibility.Hidden


    End Sub

    ''' <summary>
    ''' Sends the speed for the new slider position. The Finally restores GestioneChange even when
    ''' sending throws; otherwise every later change would be ignored.
    ''' </summary>
    Private Sub sldSpeedControl_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldSpeedControl.ValueChanged
        If GestioneChange Then
            GestioneChange = False

            Try
                ' Inverse of the mapping in Window_Loaded: 10 gives 199 - 99 = 100, 0 gives -99,
                ' and 5 gives CInt(0.5) = 0 because CInt rounds halves to even.
                CallTxCnc("&30," & CInt((sldSpeedControl.Value * 199 / 10) - 99) & Chr(13), New System.Text.StringBuilder(200))
            Finally
                GestioneChange = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The guard reads as "manual mode on And connected"; every click handler below uses the same
    ''' test. This handler toggles head 1 up or down according to its current output bit.
    ''' </summary>
    Private Sub cmdHead1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdHead1.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            ' With VirtualWAx the shared AlzaTesta/AbbassaTesta routines act on head 1; otherwise
            ' raw commands are sent.
            If Machine.VirtualWAx Then
                If Uscita(Machine.TESTA_BASSA_1) Then
                    AlzaTesta(1)
                Else
                    AbbassaTesta(1)
                End If
            Else
                ' M38 goes out before the head command; the Z jog handlers send M38 for head-1
                ' buttons and M39 for head-2 buttons.
                CallTxCnc("M38" & Chr(13), New System.Text.StringBuilder(200))
                If Uscita(Machine.TESTA_BASSA_1) Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_TESTA.ToString & Chr(13), New System.Text.StringBuilder(200))
                Else
                    CallTxCnc("G68 P" & Machine.ABBASSA_TESTA.ToString & Chr(13), New System.Text.StringBuilder(200))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles blade 1 in the same way as cmdHead1_Click, with one extra condition on the
    ''' raw-command path.
    ''' </summary>
    Private Sub cmdBlade1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdBlade1.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If Machine.VirtualWAx Then
                If Uscita(Machine.LAMA_BASSA_1) Then
                    AlzaLama(0, 1)
                Else
                    AbbassaLama(0, 1)
                End If
            Else
                CallTxCnc("M38" & Chr(13), New System.Text.StringBuilder(200))
                ' With the blade bit set, G67 is sent. Otherwise G68 goes out only when the head-1
                ' bit is set, so with both bits clear nothing follows the M38.
                If Uscita(Machine.LAMA_BASSA_1) Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_LAMA.ToString & Chr(13), New System.Text.StringBuilder(200))
                ElseIf Uscita(Machine.TESTA_BASSA_1) Then

                    CallTxCnc("G68 P" & Machine.ABBASSA_LAMA.ToString & Chr(13), New System.Text.StringBuilder(200))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles the left clamp from the BLOC_BASSI bit; the P parameter is BLOCCAGGIO_SX, which is
    ''' not the number that was tested.
    ''' </summary>
    Private Sub cmdBlocL_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdBlocL.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If Uscita(Machine.BLOC_BASSI) Then
                CallTxCnc("G67 P" & Machine.BLOCCAGGIO_SX.ToString & Chr(13), New System.Text.StringBuilder(200))
            Else
                CallTxCnc("G68 P" & Machine.BLOCCAGGIO_SX.ToString & Chr(13), New System.Text.StringBuilder(200))
            End If
        End If
    End Sub

    Private Sub cmdLeft_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdLeft.PreviewMouseLeftButtonDown
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            ' The target is one unit inside the negative side of the part zero: ZeroPezzo.X = 50
            ' gives "G0 X-49 F...". Str puts a leading space before non-negative numbers.
            CallTxCnc("G0 X" & Str(-Machine.ZeroPezzo.X + 1) & " F" & (4000 * MoltiplicatoreVelocità).ToString & Chr(13), New System.Text.StringBuilder(200))
        End If
    End Sub

    ''' <summary>
    ''' Moves to the top of the travel: Height 2000 with ExtraCorsaSuperiore 50 gives "G0 Y 2050
    ''' F…", with the space added by Str. The feed is 4000 times MoltiplicatoreVelocità.
    ''' </summary>
    Private Sub cmdUp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdUp.PreviewMouseLeftButtonDown
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            CallTxCnc("G0 Y" & Str(Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore) & " F" & (4000 * MoltiplicatoreVelocità).ToString & Chr(13), New System.Text.StringBuilder(200))
        End If
    End Sub

    ''' <summary>
    ''' Same pattern on X: Width 3000 with ExtraCorsaDestra 100 gives "G0 X 3100 F…".
    ''' </summary>
    Private Sub cmdRight_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdRight.PreviewMouseLeftButtonDown
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            CallTxCnc("G0 X" & Str(Machine.Dimensione.Width + Machine.ExtraCorsaDestra) & " F" & (4000 * MoltiplicatoreVelocità).ToString & Chr(13), New System.Text.StringBuilder(200))
        End If
    End Sub

    ''' <summary>
    ''' Handles a press on either Z+ button. On two-head machines it first sends M39 or M38,
    ''' according to the sender, and then the G6 Z+ move.
    ''' </summary>
    Private Sub cmdZPiu_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdZ2Piu.PreviewMouseLeftButtonDown, cmdZPiu.PreviewMouseLeftButtonDown
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If Machine.HeadsNumber = 2 Then
                ' sender is Object, so .name is resolved by late binding. Any button whose name
                ' contains "Z2" counts as head 2.
                If sender.name.ToString.Contains("Z2") Then
                    CallTxCnc("M39" & Chr(13), New System.Text.StringBuilder(200))
                Else
                    CallTxCnc("M38" & Chr(13), New System.Text.StringBuilder(200))
                End If
            End If
            CallTxCnc("G6 Z+ F" & (4000 * MoltiplicatoreVelocità).ToString & Chr(13), New System.Text.StringBuilder(200))
        End If
    End Sub

    ''' <summary>
    ''' Mirrors cmdLeft on Y: ZeroPezzo.Y = 30 gives "G0 Y-29F…", with no space before F.
    ''' </summary>
    Private Sub cmdDown_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdDown.PreviewMouseLeftButtonDown
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            CallTxCnc("G0 Y" & Str(-Machine.ZeroPezzo.Y + 1) & "F" & (4000 * MoltiplicatoreVelocità).ToString & Chr(13), New System.Text.StringBuilder(200))
        End If
    End Sub

    ''' <summary>
    ''' Release handler for both Z2 buttons. It sends Chr(16) with no carriage return and, on
    ''' two-head machines, M39.
    ''' </summary>
    Private Sub cmdZ2Meno_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdZ2Piu.PreviewMouseLeftButtonUp, cmdZ2Meno.PreviewMouseLeftButtonUp
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            CallTxCnc(Chr(16), New System.Text.StringBuilder(200))
            If Machine.HeadsNumber = 2 Then CallTxCnc("M39" & Chr(13), New System.Text.StringBuilder(200))
        End If
    End Sub

    ''' <summary>
    ''' Press on either Z- button. The head selection is the same as in cmdZPiu_MouseDown, followed
    ''' by "G6 Z- F…".
    ''' </summary>
    Private Sub cmdZMeno_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdZ2Meno.PreviewMouseLeftButtonDown, cmdZMeno.PreviewMouseLeftButtonDown
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If Machine.HeadsNumber = 2 Then
                If sender.name.ToString.Contains("Z2") Then
                    CallTxCnc("M39" & Chr(13), New System.Text.StringBuilder(200))
                Else
                    CallTxCnc("M38" & Chr(13), New System.Text.StringBuilder(200))
                End If
            End If
            CallTxCnc("G6 Z-" & " F" & (4000 * MoltiplicatoreVelocità).ToString & Chr(13), New System.Text.StringBuilder(200))
        End If
    End Sub

    ''' <summary>
    ''' Shared release handler for the X, Y and head-1 Z buttons. It sends only Chr(16), paired with
    ''' the move sent by each press handler.
    ''' </summary>
    Private Sub cmdZPiu_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdLeft.PreviewMouseLeftButtonUp, cmdUp.PreviewMouseLeftButtonUp, cmdRight.PreviewMouseLeftButtonUp, cmdZPiu.PreviewMouseLeftButtonUp, cmdDown.PreviewMouseLeftButtonUp, cmdZMeno.PreviewMouseLeftButtonUp
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            CallTxCnc(Chr(16), New System.Text.StringBuilder(200))
        End If
    End Sub

    ''' <summary>
    ''' Also requires GRUPPO_TESTE &gt;= 0, because that value is the bit number read by Uscita. The
    ''' P parameter is ABBASSA_BLOCCO_TESTE.
    ''' </summary>
    Private Sub cmdHeadGroup_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdHeadGroup.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected Or Machine.GRUPPO_TESTE < 0) Then
            If Uscita(Machine.GRUPPO_TESTE) Then
                CallTxCnc("G67 P" & Machine.ABBASSA_BLOCCO_TESTE.ToString & Chr(13), New System.Text.StringBuilder(200))
            Else
                CallTxCnc("G68 P" & Machine.ABBASSA_BLOCCO_TESTE.ToString & Chr(13), New System.Text.StringBuilder(200))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns whether output bit U is set, using the hexadecimal mask returned for variable Q218.
    ''' It returns False without querying when disconnected.
    ''' </summary>
    Private Function Uscita(ByVal U As Long) As Boolean
        Dim Stringvar As String
        If Not Machine.Connected Then
            Uscita = False
        Else


            Dim HeadStringData As System.Text.StringBuilder = New System.Text.StringBuilder(200)
            CallTxCnc("%81 Q218" & Chr(13), HeadStringData)
            ' Drops the reply's last character and trims the rest. An empty reply becomes "0", so
            ' every bit reads as clear.
            Stringvar = If(HeadStringData.Length = 0, "", Strings.Left(HeadStringData.ToString, HeadStringData.Length - 1).Trim)
            If Stringvar = "" Then
                Stringvar = CStr(0)
            End If
            ' Bit U-1 of the parsed value is tested. For a reply giving "5" (binary 101), U=1 and
            ' U=3 return True and U=2 returns False. The And result is a Long, and any nonzero
            ' result counts as True.
            If CLng("&H" & Stringvar) And CLng(2 ^ (U - 1)) Then
                Uscita = True
            Else
                Uscita = False
            End If
        End If
    End Function

    ''' <summary>
    ''' The EV2 state lives only in the button's Tag, not in a machine reply. Any Tag other than
    ''' "ON", including an unset one, counts as off, so the first click sends M13 and colours the
    ''' text light green.
    ''' </summary>
    Private Sub cmdEV2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdEV2.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If cmdEV2.Tag = "ON" Then
                cmdEV2.Tag = "OFF"
                cmdEV2.Foreground = New SolidColorBrush(Colors.Gainsboro)
                CallTxCnc("M14" & Chr(13), New System.Text.StringBuilder(200))
            Else
                cmdEV2.Tag = "ON"
                cmdEV2.Foreground = New SolidColorBrush(Colors.LightGreen)
                CallTxCnc("M13" & Chr(13), New System.Text.StringBuilder(200))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Head-2 counterpart of cmdHead1_Click; M39 precedes the raw command.
    ''' </summary>
    Private Sub cmdHead2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdHead2.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If Machine.VirtualWAx Then
                If Uscita(Machine.TESTA_BASSA_2) Then
                    AlzaTesta(2)
                Else
                    AbbassaTesta(2)
                End If
            Else
                CallTxCnc("M39" & Chr(13), New System.Text.StringBuilder(200))
                If Uscita(Machine.TESTA_BASSA_2) Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_TESTA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
                Else
                    CallTxCnc("G68 P" & Machine.ABBASSA_TESTA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Head-2 counterpart of cmdBlade1_Click. The raw G68 is sent only when the head-2 bit is set.
    ''' </summary>
    Private Sub cmdBlade2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdBlade2.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If Machine.VirtualWAx Then
                If Uscita(Machine.LAMA_BASSA_2) Then
                    AlzaLama(0, 2)
                Else
                    AbbassaLama(0, 2)
                End If
            Else
                CallTxCnc("M39" & Chr(13), New System.Text.StringBuilder(200))
                If Uscita(Machine.LAMA_BASSA_2) Then
                    CallTxCnc("G67 P" & Machine.ABBASSA_LAMA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
                ElseIf Uscita(Machine.TESTA_BASSA_2) Then

                    CallTxCnc("G68 P" & Machine.ABBASSA_LAMA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles the right clamp from the BLOC_BASSI_DX bit, with BLOCCAGGIO_DX as the P parameter.
    ''' </summary>
    Private Sub cmdBlocR_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdBlocR.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If Uscita(Machine.BLOC_BASSI_DX) Then
                CallTxCnc("G67 P" & Machine.BLOCCAGGIO_DX.ToString & Chr(13), New System.Text.StringBuilder(200))
            Else
                CallTxCnc("G68 P" & Machine.BLOCCAGGIO_DX.ToString & Chr(13), New System.Text.StringBuilder(200))
            End If
        End If
    End Sub


    ''' <summary>
    ''' Toggles oscillation using the ISO commands stored in the VVC_OSC_ON and VVC_OSC_OFF mask
    ''' entries.
    ''' </summary>
    Private Sub cmdOsc_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOsc.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            Dim LastOscCmd = Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_ON")
            Dim OSCOffCMd = Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_OFF")
            ' The last character of the ON command must be a digit n, or CInt throws. Uscita(n +
            ' 1) then tests bit n; a command ending in "3" tests bit 3 (value 8).
            Dim LastOscNumber = CInt(LastOscCmd.ISOCommand.Substring(LastOscCmd.ISOCommand.Length - 1, 1))
            If Uscita(LastOscNumber + 1) Then
                CallTxCnc(OSCOffCMd.ISOCommand & Chr(13), New System.Text.StringBuilder(200))
            Else
                CallTxCnc(LastOscCmd.ISOCommand & Chr(13), New System.Text.StringBuilder(200))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Here the output number n is both the P parameter and, through Uscita(n + 1), bit n of the
    ''' mask. For n = 5 that is the bit of value 32.
    ''' </summary>
    Private Sub cmdBILAMA0_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdBILAMA0.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If Uscita(Machine.BILAMA_1_ABBASSA_LAMA_2 + 1) Then
                CallTxCnc("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
            Else
                CallTxCnc("G68 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & Chr(13), New System.Text.StringBuilder(200))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same scheme as cmdBILAMA0_Click for BILAMA_1_ABBASSA_LAMA_1.
    ''' </summary>
    Private Sub cmdBilama90_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdBilama90.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If Uscita(Machine.BILAMA_1_ABBASSA_LAMA_1 + 1) Then
                CallTxCnc("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & Chr(13), New System.Text.StringBuilder(200))
            Else
                CallTxCnc("G68 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & Chr(13), New System.Text.StringBuilder(200))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same bit-n scheme for the first extra-tools head output. G67 is sent when the bit is set and
    ''' G68 when it is clear.
    ''' </summary>
    Private Sub cmdETH_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdETH.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If Uscita(Machine.ABBASSA_TESTA_EXTRA_TOOLS(0) + 1) Then
                CallTxCnc("G67 P" & Machine.ABBASSA_TESTA_EXTRA_TOOLS(0).ToString & Chr(13), New System.Text.StringBuilder(200))
            Else
                CallTxCnc("G68 P" & Machine.ABBASSA_TESTA_EXTRA_TOOLS(0).ToString & Chr(13), New System.Text.StringBuilder(200))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same scheme for the first extra-tools blade output.
    ''' </summary>
    Private Sub cmdETB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdETB.Click
        If Not (Not rdbMan.IsChecked() Or Not Machine.Connected) Then
            If Uscita(Machine.ABBASSA_LAMA_EXTRA_TOOLS(0) + 1) Then
                CallTxCnc("G67 P" & Machine.ABBASSA_LAMA_EXTRA_TOOLS(0).ToString & Chr(13), New System.Text.StringBuilder(200))
            Else
                CallTxCnc("G68 P" & Machine.ABBASSA_LAMA_EXTRA_TOOLS(0).ToString & Chr(13), New System.Text.StringBuilder(200))
            End If
        End If
    End Sub
End Class
