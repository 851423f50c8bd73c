' Manual-control keypad window that drives a connected CNC machine by sending text commands
' through FunzioniMacchina.CallTxCnc, most of them ending in a carriage return. cmdMan_Click
' toggles manual mode. The rdbMan check state it flips is the gate that every toggle and jog
' handler tests, together with Machine.Connected, before sending anything. Toggle buttons choose
' between a G67 and a G68 command by reading the machine's output word through Uscita. Jog buttons
' send a move on mouse press and the Chr(16) character on release. Output numbers, head and
' station counts and command masks come from LavorazioneShared.Machine, and the speed slider is
' read from the machine at load and written back on each change.
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports VStudioWDLL

Class frmTastierino
    ''' <summary>
    ''' Re-entrancy flag for sldSpeedControl_ValueChanged. It is cleared while a speed command is
    ''' being sent and set back afterwards, so a ValueChanged raised in between sends nothing. It
    ''' starts True, so the slider assignment in Window_Loaded also sends a speed command when it
    ''' changes the value.
    ''' </summary>
    Private GestioneChange As Boolean = True

    ''' <summary>
    ''' Toggles manual mode and does nothing while the machine is disconnected. The branch is chosen
    ''' from rdbMan before it is flipped at the end: unchecked means entering manual mode and
    ''' enabling controls, checked means leaving it and disabling them. Both branches send the same
    ''' G67 command for each configured output, so the same set of commands goes out either way.
    ''' Closing the window reuses this method with Nothing for e.
    ''' </summary>
    Private Sub cmdMan_Click(sender As Object, e As RoutedEventArgs) Handles cmdMan.Click
        Dim TxBuff As StringBuilder
        If LavorazioneShared.Machine.Connected = True Then
            If Not rdbMan.IsChecked Then
                ' An entry equal to -100 is skipped along with its button, which keeps whatever
                ' enabled state it had. Each remaining output gets its G67 command before its
                ' button changes state.
                If LavorazioneShared.Machine.ABBASSA_LAMA <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_LAMA.ToString & vbCr
                    ' Each command gets a fresh StringBuilder of capacity 200 as the reply buffer;
                    ' this method never reads the reply.
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBlade1.IsEnabled = True
                End If
                If LavorazioneShared.Machine.ABBASSA_TESTA <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_TESTA.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdHead1.IsEnabled = True
                End If
                ' The second-head entries also require HeadsNumber above 1. And evaluates both
                ' sides, which is harmless here since both are plain reads.
                If Not LavorazioneShared.Machine.ABBASSA_LAMA_2 = -100 And LavorazioneShared.Machine.HeadsNumber > 1 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_LAMA_2.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBlade2.IsEnabled = True
                End If
                If Not LavorazioneShared.Machine.ABBASSA_TESTA_2 = -100 And LavorazioneShared.Machine.HeadsNumber > 1 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_TESTA_2.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdHead2.IsEnabled = True
                End If
                If LavorazioneShared.Machine.BLOCCAGGIO_SX <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.BLOCCAGGIO_SX.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBlocL.IsEnabled = True
                End If
                ' The right clamp is used only when the machine has more than one station.
                If Not LavorazioneShared.Machine.BLOCCAGGIO_DX = -100 And LavorazioneShared.Machine.Stations > 1 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.BLOCCAGGIO_DX.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBlocR.IsEnabled = True
                End If

                ' This entry is tested with > 0 rather than <> -100, so zero or any negative value
                ' skips it.
                If LavorazioneShared.Machine.ABBASSA_BLOCCO_TESTE > 0 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_BLOCCO_TESTE.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdHeadGroup.IsEnabled = True

                End If

                ' cmdEV2 has no configuration check and is enabled in every case; its ON/OFF state
                ' lives in its Tag, which this method does not touch.
                cmdEV2.IsEnabled = True

                ' The oscillation button is offered only when the command mask holds a VVC_OSC_ON
                ' entry, yet the command sent here is the ISO text of the VVC_OSC_OFF entry.
                If Not (LavorazioneShared.Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_ON") Is Nothing) Then
                    Dim sString As String = LavorazioneShared.Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_OFF").ISOCommand & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdOsc.IsEnabled = True
                End If

                ' Only the first element of each extra-tools array is used anywhere in this
                ' window.
                If LavorazioneShared.Machine.ABBASSA_TESTA_EXTRA_TOOLS(0) <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_TESTA_EXTRA_TOOLS(0).ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdETH.IsEnabled = True
                End If

                If LavorazioneShared.Machine.ABBASSA_LAMA_EXTRA_TOOLS(0) <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_LAMA_EXTRA_TOOLS(0).ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdETB.IsEnabled = True
                End If

                If LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_2 <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBILAMA0.IsEnabled = True
                End If

                If LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_1 <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBilama90.IsEnabled = True
                End If

                ' Jog controls and the speed slider are enabled without any configuration check;
                ' the second Z pair is enabled only with more than one head.
                cmdLeft.IsEnabled = True
                cmdRight.IsEnabled = True
                cmdUp.IsEnabled = True
                cmdDown.IsEnabled = True
                cmdZMeno.IsEnabled = True
                cmdZPiu.IsEnabled = True
                If LavorazioneShared.Machine.HeadsNumber > 1 Then
                    cmdZ2Meno.IsEnabled = True
                    cmdZ2Piu.IsEnabled = True
                End If
                sldSpeedControl.IsEnabled = True
            Else
                If LavorazioneShared.Machine.ABBASSA_LAMA <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_LAMA.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBlade1.IsEnabled = False
                End If
                If LavorazioneShared.Machine.ABBASSA_TESTA <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_TESTA.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdHead1.IsEnabled = False
                End If
                If Not LavorazioneShared.Machine.ABBASSA_LAMA_2 = -100 And LavorazioneShared.Machine.HeadsNumber > 1 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_LAMA_2.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBlade2.IsEnabled = False
                End If
                If Not LavorazioneShared.Machine.ABBASSA_TESTA_2 = -100 And LavorazioneShared.Machine.HeadsNumber > 1 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_TESTA_2.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdHead2.IsEnabled = False
                End If
                If LavorazioneShared.Machine.BLOCCAGGIO_SX <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.BLOCCAGGIO_SX.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBlocL.IsEnabled = False
                End If
                If Not LavorazioneShared.Machine.BLOCCAGGIO_DX = -100 And LavorazioneShared.Machine.Stations > 1 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.BLOCCAGGIO_DX.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBlocR.IsEnabled = False
                End If
                If LavorazioneShared.Machine.ABBASSA_BLOCCO_TESTE > 0 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_BLOCCO_TESTE.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdHeadGroup.IsEnabled = False
                End If

                cmdEV2.IsEnabled = False

                If Not (LavorazioneShared.Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_ON") Is Nothing) Then
                    Dim sString As String = LavorazioneShared.Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_OFF").ISOCommand & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdOsc.IsEnabled = False
                End If

                If LavorazioneShared.Machine.ABBASSA_TESTA_EXTRA_TOOLS(0) <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_TESTA_EXTRA_TOOLS(0).ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdETH.IsEnabled = False
                End If

                If LavorazioneShared.Machine.ABBASSA_LAMA_EXTRA_TOOLS(0) <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_LAMA_EXTRA_TOOLS(0).ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdETB.IsEnabled = False
                End If

                If LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_2 <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBILAMA0.IsEnabled = False
                End If

                If LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_1 <> -100 Then
                    Dim sString As String = "G67 P" & LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & vbCr
                    TxBuff = New StringBuilder(200)
                    FunzioniMacchina.CallTxCnc(sString, TxBuff)
                    cmdBilama90.IsEnabled = False
                End If

                ' On leaving, all jog controls are disabled, including the second Z pair, even on
                ' a single-head machine where they were never enabled.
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
            ' After either branch, "&2" is sent, followed by M38 on a two-head machine. These go
            ' out before rdbMan flips, so the old mode is still shown while they are sent.
            Dim _str As String = "&2" & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_str, TxBuff)
            If LavorazioneShared.Machine.HeadsNumber = 2 Then
                Dim _str1 As String = "M38" & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_str1, TxBuff)
            End If
            ' Flipping the check state last is what records the new mode; every handler below
            ' reads rdbMan.IsChecked as the manual-mode flag.
            rdbMan.IsChecked = Not rdbMan.IsChecked
        End If
    End Sub

    ''' <summary>
    ''' The radio button is disabled while the pointer is over it and re-enabled on leave, so a
    ''' click on it does not toggle it; its state changes only through cmdMan_Click.
    ''' </summary>
    Private Sub rdbMan_MouseEnter(sender As Object, e As MouseEventArgs) Handles rdbMan.MouseEnter
        rdbMan.IsEnabled = False
    End Sub

    Private Sub rdbMan_MouseLeave(sender As Object, e As MouseEventArgs) Handles rdbMan.MouseLeave
        rdbMan.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Runs the MAN toggle on close when manual mode is on, so a window closed in manual mode sends
    ''' the leave-manual sequence. The handler never reads e, which is why Nothing is passed.
    ''' </summary>
    Private Sub frmTastierino_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If rdbMan.IsChecked Then cmdMan_Click(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Applies the language resources, then reads the machine speed with the %81 Q241 query and
    ''' converts it to the slider scale.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Lingua.GeneraFileLingua(Me, Me.Title)

        Lingua.ImpostaLingua(Me, Me.Title)

        Dim TxBuff As New StringBuilder(200)

        FunzioniMacchina.CallTxCnc("%81 Q241" & vbCr, TxBuff)
        Dim VelocitàMacchina As Double

        ' A reply containing "$" has every "$" removed and the rest converted to Double. Any other
        ' reply, including an empty one, gives 0.
        If TxBuff.ToString.Contains("$") Then
            ' The String-to-Double conversion is implicit and follows the current culture's number
            ' format.
            VelocitàMacchina = TxBuff.ToString.Replace("$", "")
        Else
            VelocitàMacchina = 0
        End If

        ' Maps machine speed to the slider with slider = CInt((speed + 99) * 10 / 199), the
        ' inverse of the formula in sldSpeedControl_ValueChanged. For speed 0 this gives 99 * 10 /
        ' 199 = 4.97, rounded to 5. Setting Value raises ValueChanged when it differs, which sends
        ' it back: 5 * 199 / 10 - 99 = 0.5, which CInt rounds to even, 0.
        Me.sldSpeedControl.Value = CInt((VelocitàMacchina + 99) * 10 / 199)

        ' Hidden rather than Collapsed keeps the head-group button's space in the layout on
        ' single-head machines.
        If LavorazioneShared.Machine.HeadsNumber = 1 Then
            cmdHeadGroup.Visibility = Windows.Visibility.Hidden
        End If

    End Sub

    ''' <summary>
    ''' Sends "&amp;30," followed by the machine speed, computed as CInt(slider * 199 / 10 - 99).
    ''' Slider 0 gives -99 and slider 10 gives 199 - 99 = 100. Unlike the buttons, this handler
    ''' checks neither the connection nor manual mode.
    ''' </summary>
    Private Sub sldSpeedControl_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldSpeedControl.ValueChanged
        If GestioneChange Then
            GestioneChange = False
            Dim TxBuff As StringBuilder

            Dim BaseSTR As String = "&30," & CInt(Me.sldSpeedControl.Value * 199 / 10 - 99) & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(BaseSTR, TxBuff)
            GestioneChange = True

        End If
    End Sub

    ''' <summary>
    ''' Toggles head 1. With VirtualWAx set, the shared AlzaTesta or AbbassaTesta routine does the
    ''' work, chosen by whether the TESTA_BASSA_1 output bit is set. Otherwise M38 is sent first
    ''' (the second-head handlers send M39), then G67 when that bit is set or G68 when it is clear,
    ''' both on ABBASSA_TESTA.
    ''' </summary>
    Private Sub cmdHead1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdHead1.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If LavorazioneShared.Machine.VirtualWAx Then
            If True = Uscita(LavorazioneShared.Machine.TESTA_BASSA_1) Then
                LavorazioneShared.AlzaTesta(1)
            Else
                LavorazioneShared.AbbassaTesta(1)
            End If
        Else
            Dim _string As String = "M38" & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
            If True = Uscita(LavorazioneShared.Machine.TESTA_BASSA_1) Then
                _string = "G67 P" & LavorazioneShared.Machine.ABBASSA_TESTA.ToString & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)
            Else
                _string = "G68 P" & LavorazioneShared.Machine.ABBASSA_TESTA.ToString & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Toggles blade 1 like cmdHead1_Click, except that in the direct path G68 is sent only while
    ''' the TESTA_BASSA_1 bit is set. With neither the blade bit nor the head bit set, only M38 goes
    ''' out. Each Uscita call queries the machine again, so up to two queries precede the command.
    ''' </summary>
    Private Sub cmdBlade1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdBlade1.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If LavorazioneShared.Machine.VirtualWAx Then
            If True = Uscita(LavorazioneShared.Machine.LAMA_BASSA_1) Then
                LavorazioneShared.AlzaLama(0, 1)
            Else
                LavorazioneShared.AbbassaLama(0, 1)
            End If
        Else
            Dim _string As String = "M38" & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)

            If True = Uscita(LavorazioneShared.Machine.LAMA_BASSA_1) Then
                _string = "G67 P" & LavorazioneShared.Machine.ABBASSA_LAMA.ToString & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)
            ElseIf True = Uscita(LavorazioneShared.Machine.TESTA_BASSA_1) Then
                _string = "G68 P" & LavorazioneShared.Machine.ABBASSA_LAMA.ToString & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Toggles the left clamp: the BLOC_BASSI output bit chooses between G67 and G68 on
    ''' BLOCCAGGIO_SX. There is no VirtualWAx path and no M38/M39 step.
    ''' </summary>
    Private Sub cmdBlocL_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdBlocL.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If True = Uscita(LavorazioneShared.Machine.BLOC_BASSI) Then
            Dim _string As String = "G67 P" & LavorazioneShared.Machine.BLOCCAGGIO_SX.ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        Else
            Dim _string As String = "G68 P" & LavorazioneShared.Machine.BLOCCAGGIO_SX.ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        End If

    End Sub

    ''' <summary>
    ''' Press sends a rapid X move toward 1 - ZeroPezzo.X at 4000 times MoltiplicatoreVelocità, and
    ''' release sends Chr(16) from cmdZPiu_MouseUp. Str puts a leading space before non-negative
    ''' numbers and always uses a period, so ZeroPezzo.X = 50 gives "G0 X-49" and ZeroPezzo.X = 0
    ''' gives "G0 X 1". Preview events are used because a Button marks the bubbling left-button
    ''' events as handled.
    ''' </summary>
    Private Sub cmdLeft_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdLeft.PreviewMouseLeftButtonDown
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        Dim _string As String = "G0 X" & Str(-LavorazioneShared.Machine.ZeroPezzo.X + 1) & " F" & (4000 * MoltiplicatoreVelocità).ToString & vbCr
        TxBuff = New StringBuilder(200)
        FunzioniMacchina.CallTxCnc(_string, TxBuff)
    End Sub

    ''' <summary>
    ''' Rapid Y move to Dimensione.Height plus ExtraCorsaSuperiore; for example, height 3000 and
    ''' extra 50 give "G0 Y 3050" before the feed part.
    ''' </summary>
    Private Sub cmdUp_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdUp.PreviewMouseLeftButtonDown
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        Dim _string As String = "G0 Y" & Str(LavorazioneShared.Machine.Dimensione.Height + LavorazioneShared.Machine.ExtraCorsaSuperiore) & " F" & (4000 * MoltiplicatoreVelocità).ToString & vbCr
        TxBuff = New StringBuilder(200)
        FunzioniMacchina.CallTxCnc(_string, TxBuff)
    End Sub

    ''' <summary>
    ''' Rapid X move to Dimensione.Width plus ExtraCorsaDestra, built like cmdUp_MouseDown.
    ''' </summary>
    Private Sub cmdRight_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdRight.PreviewMouseLeftButtonDown
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        Dim _string As String = "G0 X" & Str(LavorazioneShared.Machine.Dimensione.Width + LavorazioneShared.Machine.ExtraCorsaDestra) & " F" & (4000 * MoltiplicatoreVelocità).ToString & vbCr
        TxBuff = New StringBuilder(200)
        FunzioniMacchina.CallTxCnc(_string, TxBuff)
    End Sub

    ''' <summary>
    ''' Shared by cmdZPiu and cmdZ2Piu. On a two-head machine, the sender's name chooses M39 (name
    ''' contains "Z2") or M38, which is sent before "G6 Z+"; on a single-head machine only the jog
    ''' text is sent. sender is late-bound, so reading .name depends on Option Strict being off.
    ''' </summary>
    Private Sub cmdZPiu_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdZPiu.PreviewMouseLeftButtonDown, cmdZ2Piu.PreviewMouseLeftButtonDown
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If LavorazioneShared.Machine.HeadsNumber = 2 Then
            If sender.name.ToString.Contains("Z2") Then
                Dim _string As String = "M39" & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)
            Else
                Dim _string As String = "M38" & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)
            End If
        End If
        Dim _str As String = "G6 Z+" & " F" & (4000 * MoltiplicatoreVelocità).ToString & vbCr
        TxBuff = New StringBuilder(200)
        FunzioniMacchina.CallTxCnc(_str, TxBuff)
    End Sub

    ''' <summary>
    ''' Rapid Y move toward 1 - ZeroPezzo.Y, mirroring cmdLeft_MouseDown on the other axis.
    ''' </summary>
    Private Sub cmdDown_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdDown.PreviewMouseLeftButtonDown
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        Dim _string As String = "G0 Y" & Str(-LavorazioneShared.Machine.ZeroPezzo.Y + 1) & "F" & (4000 * MoltiplicatoreVelocità).ToString & vbCr
        TxBuff = New StringBuilder(200)
        FunzioniMacchina.CallTxCnc(_string, TxBuff)
    End Sub

    ''' <summary>
    ''' Release handler for both second-head Z buttons: sends Chr(16) and then, on a two-head
    ''' machine, M39. The other jog buttons use cmdZPiu_MouseUp, which sends Chr(16) alone.
    ''' </summary>
    Private Sub cmdZ2Meno_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdZ2Piu.PreviewMouseLeftButtonUp, cmdZ2Meno.PreviewMouseLeftButtonUp
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        Dim _str As String = Chr(16)
        TxBuff = New StringBuilder(200)
        FunzioniMacchina.CallTxCnc(_str, TxBuff)
        If LavorazioneShared.Machine.HeadsNumber = 2 Then
            Dim _string As String = "M39" & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        End If
    End Sub

    ''' <summary>
    ''' Mirror of cmdZPiu_MouseDown for Z-, shared with cmdZ2Meno and using the same M39/M38 choice
    ''' by sender name.
    ''' </summary>
    Private Sub cmdZMeno_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdZMeno.PreviewMouseLeftButtonDown, cmdZ2Meno.PreviewMouseLeftButtonDown
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If LavorazioneShared.Machine.HeadsNumber = 2 Then
            If sender.name.ToString.Contains("Z2") Then
                Dim _string As String = "M39" & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)
            Else
                Dim _string As String = "M38" & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)
            End If
        End If
        Dim _str As String = "G6 Z-" & " F" & (4000 * MoltiplicatoreVelocità).ToString & vbCr
        TxBuff = New StringBuilder(200)
        FunzioniMacchina.CallTxCnc(_str, TxBuff)
    End Sub

    ''' <summary>
    ''' Release handler for the X, Y and first-head Z buttons. It sends the single character Chr(16)
    ''' with no carriage return, unlike every other command in this window.
    ''' </summary>
    Private Sub cmdZPiu_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdLeft.PreviewMouseLeftButtonUp, cmdUp.PreviewMouseLeftButtonUp, cmdRight.PreviewMouseLeftButtonUp, cmdZPiu.PreviewMouseLeftButtonUp, cmdDown.PreviewMouseLeftButtonUp, cmdZMeno.PreviewMouseLeftButtonUp
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        Dim _str As String = Chr(16)
        TxBuff = New StringBuilder(200)
        FunzioniMacchina.CallTxCnc(_str, TxBuff)
    End Sub

    ''' <summary>
    ''' Toggles the head group. Besides the usual checks, it exits when GRUPPO_TESTE is negative,
    ''' then chooses G67 or G68 on ABBASSA_BLOCCO_TESTE from the GRUPPO_TESTE output bit.
    ''' </summary>
    Private Sub cmdHeadGroup_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdHeadGroup.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked OrElse LavorazioneShared.Machine.GRUPPO_TESTE < 0 Then Exit Sub

        If True = Uscita(LavorazioneShared.Machine.GRUPPO_TESTE) Then
            Dim _string As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_BLOCCO_TESTE.ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        Else
            Dim _string As String = "G68 P" & LavorazioneShared.Machine.ABBASSA_BLOCCO_TESTE.ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        End If
    End Sub

    ''' <summary>
    ''' Reports whether output U, counted from 1, is set. It returns False without a query when
    ''' disconnected. Otherwise it sends "%81 Q218", drops the last character of the reply, trims it
    ''' and reads it as hexadecimal. A reply "0005" gives 5, so U = 1 tests mask 1 (True) and U = 2
    ''' tests mask 2 (False).
    ''' </summary>
    Private Function Uscita(ByVal U As Long) As Boolean

        Dim _F As String
        Dim TxBuff As StringBuilder

        If Not LavorazioneShared.Machine.Connected Then
            Uscita = False
            Exit Function
        End If


        TxBuff = New StringBuilder(200)
        FunzioniMacchina.CallTxCnc("%81 Q218" & vbCr, TxBuff)

        ' Math.Max keeps Left from getting a negative length when the reply is empty.
        _F = Strings.Left(TxBuff.ToString, Math.Max(TxBuff.Length - 1, 0)).Trim

        ' Assigning 0 to the String stores "0", so an empty reply becomes "&H0" below rather than
        ' "&H" and reads every output as clear.
        If _F = "" Then _F = 0

        ' The mask is 2 ^ (U - 1), so U = 4 tests value 8. Every call queries the machine afresh,
        ' so two calls in one handler may see different states.
        If (CLng("&H" & _F) And (2 ^ (U - 1))) <> 0 Then
            Uscita = True
        Else
            Uscita = False
        End If

    End Function


    ''' <summary>
    ''' Toggles by its own Tag rather than by a machine query. "ON" switches to OFF, grey text and
    ''' M14; any other Tag, including none, switches to ON, light green and M13. The Tag therefore
    ''' mirrors only the last click.
    ''' </summary>
    Private Sub cmdEV2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdEV2.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub

        If cmdEV2.Tag = "ON" Then
            cmdEV2.Tag = "OFF"
            cmdEV2.Foreground = New SolidColorBrush(Colors.Gainsboro)
            Dim _string As String = "M14" & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        Else
            cmdEV2.Tag = "ON"
            cmdEV2.Foreground = New SolidColorBrush(Colors.LightGreen)
            Dim _string As String = "M13" & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        End If

    End Sub

    ''' <summary>
    ''' Head 2 counterpart of cmdHead1_Click, using M39, the TESTA_BASSA_2 bit and ABBASSA_TESTA_2.
    ''' </summary>
    Private Sub cmdHead2_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdHead2.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If LavorazioneShared.Machine.VirtualWAx Then
            If True = Uscita(LavorazioneShared.Machine.TESTA_BASSA_2) Then
                LavorazioneShared.AlzaTesta(2)
            Else
                LavorazioneShared.AbbassaTesta(2)
            End If
        Else
            Dim _string As String = "M39" & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
            If True = Uscita(LavorazioneShared.Machine.TESTA_BASSA_2) Then
                _string = "G67 P" & LavorazioneShared.Machine.ABBASSA_TESTA_2.ToString & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)
            Else
                _string = "G68 P" & LavorazioneShared.Machine.ABBASSA_TESTA_2.ToString & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blade 2 counterpart of cmdBlade1_Click: G68 goes out only while TESTA_BASSA_2 is set. With
    ''' neither bit set, only M39 is sent.
    ''' </summary>
    Private Sub cmdBlade2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdBlade2.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If LavorazioneShared.Machine.VirtualWAx Then
            If True = Uscita(LavorazioneShared.Machine.LAMA_BASSA_2) Then
                LavorazioneShared.AlzaLama(0, 2)
            Else
                LavorazioneShared.AbbassaLama(0, 2)
            End If
        Else
            Dim _string As String = "M39" & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
            If True = Uscita(LavorazioneShared.Machine.LAMA_BASSA_2) Then
                _string = "G67 P" & LavorazioneShared.Machine.ABBASSA_LAMA_2.ToString & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)

            ElseIf True = Uscita(LavorazioneShared.Machine.TESTA_BASSA_2) Then
                _string = "G68 P" & LavorazioneShared.Machine.ABBASSA_LAMA_2.ToString & vbCr
                TxBuff = New StringBuilder(200)
                FunzioniMacchina.CallTxCnc(_string, TxBuff)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Right clamp counterpart of cmdBlocL_Click, reading BLOC_BASSI_DX and sending on
    ''' BLOCCAGGIO_DX.
    ''' </summary>
    Private Sub cmdBlocR_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdBlocR.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If True = Uscita(LavorazioneShared.Machine.BLOC_BASSI_DX) Then
            Dim _string As String = "G67 P" & LavorazioneShared.Machine.BLOCCAGGIO_DX.ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        Else
            Dim _string As String = "G68 P" & LavorazioneShared.Machine.BLOCCAGGIO_DX.ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        End If

    End Sub

    ''' <summary>
    ''' Derives the output to read from the last character of the VVC_OSC_ON command, taken as a
    ''' digit: a command ending in "3" gives Uscita(4), which tests mask 8. When that output is set,
    ''' the VVC_OSC_OFF text is sent; otherwise the VVC_OSC_ON text is sent. cmdMan_Click enables
    ''' this button only when a VVC_OSC_ON entry exists.
    ''' </summary>
    Private Sub cmdOsc_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOsc.Click
        Dim TxBuff As StringBuilder
        Dim oscON As VStudioClass.VVCMask
        Dim oscOFF As VStudioClass.VVCMask
        Dim Pos As Integer
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        oscON = LavorazioneShared.Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_ON")
        oscOFF = LavorazioneShared.Machine.VirtualSelnovelCommandMask.Find(Function(p As VStudioClass.VVCMask) p.VVC = "VVC_OSC_OFF")

        Pos = CInt(oscON.ISOCommand.Substring(oscON.ISOCommand.Length - 1, 1))
        If True = Uscita(Pos + 1) Then
            Dim _string As String = oscOFF.ISOCommand & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        Else
            Dim _string As String = oscON.ISOCommand & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the head and blade buttons, the bit read here comes from the command number itself.
    ''' Uscita(n + 1) tests bit n, so BILAMA_1_ABBASSA_LAMA_2 = 5 reads mask 32 and then sends G67
    ''' P5 or G68 P5.
    ''' </summary>
    Private Sub cmdBILAMA0_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdBILAMA0.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If True = Uscita(LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_2 + 1) Then
            Dim _string As String = "G67 P" & LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        Else
            Dim _string As String = "G68 P" & LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern with BILAMA_1_ABBASSA_LAMA_1: its own number selects both the bit read and the
    ''' P value sent.
    ''' </summary>
    Private Sub cmdBilama90_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdBilama90.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If True = Uscita(LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_1 + 1) Then
            Dim _string As String = "G67 P" & LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        Else
            Dim _string As String = "G68 P" & LavorazioneShared.Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern on the first extra-tools head entry; the other array elements are never read.
    ''' </summary>
    Private Sub cmdETH_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdETH.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If True = Uscita(LavorazioneShared.Machine.ABBASSA_TESTA_EXTRA_TOOLS(0) + 1) Then
            Dim _string As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_TESTA_EXTRA_TOOLS(0).ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        Else
            Dim _string As String = "G68 P" & LavorazioneShared.Machine.ABBASSA_TESTA_EXTRA_TOOLS(0).ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern on the first extra-tools blade entry, reading bit n for entry value n.
    ''' </summary>
    Private Sub cmdETB_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdETB.Click
        Dim TxBuff As StringBuilder
        If Not LavorazioneShared.Machine.Connected OrElse Not rdbMan.IsChecked Then Exit Sub
        If True = Uscita(LavorazioneShared.Machine.ABBASSA_LAMA_EXTRA_TOOLS(0) + 1) Then
            Dim _string As String = "G67 P" & LavorazioneShared.Machine.ABBASSA_LAMA_EXTRA_TOOLS(0).ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        Else
            Dim _string As String = "G68 P" & LavorazioneShared.Machine.ABBASSA_LAMA_EXTRA_TOOLS(0).ToString & vbCr
            TxBuff = New StringBuilder(200)
            FunzioniMacchina.CallTxCnc(_string, TxBuff)
        End If
    End Sub

End Class
