Option Compare Text

Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

    ''' <summary>
    ''' Handles the output sliders 18 to 31 together and takes the output number from the control
    ''' name: ToLower turns "sldOut25" into "sldout25", and removing "sldout" leaves "25", which
    ''' converts to 25. Because sender is typed Object, every member access here is late-bound.
    ''' </summary>
    Private Sub sldOut_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut18.ValueChanged, sldOut19.ValueChanged, sldOut20.ValueChanged, sldOut21.ValueChanged, sldOut22.ValueChanged, sldOut23.ValueChanged, sldOut24.ValueChanged, sldOut25.ValueChanged, sldOut26.ValueChanged, sldOut27.ValueChanged, sldOut28.ValueChanged, sldOut29.ValueChanged, sldOut30.ValueChanged, sldOut31.ValueChanged
        Dim tmp As Integer = CType(sender.name.ToString.ToLower.Replace("sldout", ""), Integer)
        ' This rounds the slider to a whole number. If the value changes, WPF raises ValueChanged
        ' again, so the handler can run once nested with the rounded value (for example 0.6
        ' becomes 1) before this outer call goes on.
        sender.Value = CInt(sender.Value)
        ' Polling is paused while the output is written and read back, so the status timer cannot
        ' run between these steps. The timer restarts only at the end, so an exception in the
        ' steps that follow leaves it stopped.
        tmrMachineStatus.Stop()
        ' Only a rounded value of exactly 0 resets the output. Every other value sets it.
        If sender.Value = 0 Then
            ResettaUscita(tmp)
        Else
            SettaUscita(tmp)
        End If
        ' The code waits briefly before leggiUscite so that the read-back reflects the output just
        ' changed.
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    ''' <summary>
    ''' Outputs 2 to 17 each have their own handler with the number hard-coded, but the sequence
    ''' matches the shared handler above: round, pause polling, set or reset, wait, re-read, resume.
    ''' </summary>
    Private Sub sldOut2_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut2.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(2)
        Else
            SettaUscita(2)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut3_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut3.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(3)
        Else
            SettaUscita(3)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut4_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut4.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(4)
        Else
            SettaUscita(4)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut5_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut5.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(5)
        Else
            SettaUscita(5)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut6_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut6.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(6)
        Else
            SettaUscita(6)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut7_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut7.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(7)
        Else
            SettaUscita(7)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut8_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut8.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(8)
        Else
            SettaUscita(8)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut9_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut9.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(9)
        Else
            SettaUscita(9)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut10_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut10.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(10)
        Else
            SettaUscita(10)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut11_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut11.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(11)
        Else
            SettaUscita(11)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut12_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut12.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(12)
        Else
            SettaUscita(12)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut13_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut13.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(13)
        Else
            SettaUscita(13)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut14_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut14.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(14)
        Else
            SettaUscita(14)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut15_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut15.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(15)
        Else
            SettaUscita(15)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    Private Sub sldOut16_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut16.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(16)
        Else
            SettaUscita(16)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    ''' <summary>
    ''' This is the last of the per-output copies. Any change to the set/reset sequence has to be
    ''' repeated in each copy and in the shared 18–31 handler.
    ''' </summary>
    Private Sub sldOut17_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldOut17.ValueChanged
        sender.Value = CInt(sender.Value)
        tmrMachineStatus.Stop()
        If sender.Value = 0 Then
            ResettaUscita(17)
        Else
            SettaUscita(17)
        End If
        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    ''' <summary>
    ''' Ticking the box sends M13, and unticking it (next handler) sends M14. Both send only while
    ''' RisultatoConnessione is 1; otherwise the tick changes the check box and nothing else.
    ''' </summary>
    Private Sub cmdEV2_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkEV2.Checked
        If RisultatoConnessione = 1 Then
            ' The reply buffer is filled by CallTxCnc, but this handler never reads it.
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("M13" & vbCr, resp)
        End If
    End Sub

    Private Sub cmdEV2_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkEV2.Unchecked
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("M14" & vbCr, resp)
        End If
    End Sub

    ''' <summary>
    ''' The jog buttons act on press through the Preview (tunnelling) event. The matching
    ''' PreviewMouseLeftButtonUp handlers send Chr(16) on release.
    ''' </summary>
    Private Sub cmdLeft_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdLeft.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            ' A new MachineModel is built on every press only to read PLCBy. For the PLC type
            ' tested here the button sends an incremental G6 jog in the button's direction; for
            ' every other type it sends an absolute G0 move to that axis's limit.
            Dim tmp As VStudioClass.MachineModel = New VStudioClass.MachineModel(True)
            If (tmp.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO) Then
                Dim tmpcmd As String = "G6 X- F4000" & vbCr
                Dim resp2 As New System.Text.StringBuilder(200)
                CallTxCnc(tmpcmd, resp2)
            Else
                ' X0 is the lower X limit used by the absolute-move branch. The right button
                ' mirrors this with the machine width.
                CallTxCnc("G0 X0 F4000" & vbCr, resp)
            End If
        End If
    End Sub
    Private Sub cmdUp_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdUp.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            Dim tmp As VStudioClass.MachineModel = New VStudioClass.MachineModel(True)
            If (tmp.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO) Then
                Dim tmpcmd As String = "G6 Y+ F4000" & vbCr
                Dim resp2 As New System.Text.StringBuilder(200)
                CallTxCnc(tmpcmd, resp2)
            Else
                ' Up moves to Y equal to the machine's Dimensione height, the opposite end from
                ' the Y0 used by the down button.
                CallTxCnc("G0 Y" & macchina.Dimensione.Height() & " F4000" & vbCr, resp)
            End If
        End If
    End Sub

    Private Sub cmdRight_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdRight.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            Dim tmp As VStudioClass.MachineModel = New VStudioClass.MachineModel(True)
            If (tmp.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO) Then
                Dim tmpcmd As String = "G6 X+ F4000" & vbCr
                Dim resp2 As New System.Text.StringBuilder(200)
                CallTxCnc(tmpcmd, resp2)
            Else
                CallTxCnc("G0 X" & macchina.Dimensione.Width() & " F4000" & vbCr, resp)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each Z and V jog is preceded by M38. The W and U buttons send the same Z and V jogs preceded
    ''' by M39 instead, so the M code sent first is the only difference between the paired buttons.
    ''' </summary>
    Private Sub cmdZPiu_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdZPiu.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("M38" & vbCr, resp)
            CallTxCnc("G6 Z+ F4000" & vbCr, resp)
        End If
    End Sub

    Private Sub cmdZMeno_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdZMeno.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("M38" & vbCr, resp)
            CallTxCnc("G6 Z- F4000" & vbCr, resp)
        End If
    End Sub

    ''' <summary>
    ''' U jogs drive the V axis at F800 after M39. V jogs use the same axis and feed after M38.
    ''' </summary>
    Private Sub cmdUPiu_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdUPiu.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("M39" & vbCr, resp)
            CallTxCnc("G6 V+ F800" & vbCr, resp)
        End If
    End Sub

    Private Sub cmdUMeno_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdUmeno.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("M39" & vbCr, resp)
            CallTxCnc("G6 V- F800" & vbCr, resp)
        End If
    End Sub

    Private Sub cmdVPiu_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdVPiu.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("M38" & vbCr, resp)
            CallTxCnc("G6 V+ F800" & vbCr, resp)
        End If
    End Sub

    Private Sub cmdVMeno_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdVMeno.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("M38" & vbCr, resp)
            CallTxCnc("G6 V- F800" & vbCr, resp)
        End If
    End Sub

    ''' <summary>
    ''' W jogs drive the Z axis at F4000 after M39. Their release handler also resends M39 after
    ''' stopping.
    ''' </summary>
    Private Sub cmdWPiu_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdWPiu.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("M39" & vbCr, resp)
            CallTxCnc("G6 Z+ F4000" & vbCr, resp)
        End If
    End Sub

    Private Sub cmdWMeno_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdWMeno.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("M39" & vbCr, resp)
            CallTxCnc("G6 Z- F4000" & vbCr, resp)
        End If
    End Sub

    ''' <summary>
    ''' C-axis jogs send no M code before the G6 command.
    ''' </summary>
    Private Sub cmdCPiu_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdCPiu.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("G6 C+ F4000" & vbCr, resp)
        End If
    End Sub

    Private Sub cmdCMeno_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdCMeno.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc("G6 C- F4000" & vbCr, resp)
        End If
    End Sub

    ''' <summary>
    ''' Down mirrors the up button: an incremental Y- jog for the tested PLC type, otherwise an
    ''' absolute move to Y0.
    ''' </summary>
    Private Sub cmdDown_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cmdDown.PreviewMouseLeftButtonDown
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            Dim tmp As VStudioClass.MachineModel = New VStudioClass.MachineModel(True)
            If (tmp.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO) Then
                Dim tmpcmd As String = "G6 Y- F4000" & vbCr
                Dim resp2 As New System.Text.StringBuilder(200)
                CallTxCnc(tmpcmd, resp2)
            Else
                CallTxCnc("G0 Y0 F4000" & vbCr, resp)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releasing any of these twelve jog buttons sends the single character Chr(16) with no line
    ''' terminator. W+ and W- are excluded because their release also needs the trailing M39.
    ''' </summary>
    Private Sub cmdZPiu_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles cmdUp.PreviewMouseLeftButtonUp, cmdLeft.PreviewMouseLeftButtonUp, cmdRight.PreviewMouseLeftButtonUp, cmdCPiu.PreviewMouseLeftButtonUp, cmdCMeno.PreviewMouseLeftButtonUp, cmdDown.PreviewMouseLeftButtonUp, cmdUPiu.PreviewMouseLeftButtonUp, cmdUmeno.PreviewMouseLeftButtonUp, cmdZPiu.PreviewMouseLeftButtonUp, cmdZMeno.PreviewMouseLeftButtonUp, cmdVPiu.PreviewMouseLeftButtonUp, cmdVMeno.PreviewMouseLeftButtonUp
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc(Chr(16), resp)
        End If
    End Sub

    ''' <summary>
    ''' After Chr(16) the code resends M39. The U buttons also sent M39 on press, but their release
    ''' (above) sends only Chr(16).
    ''' </summary>
    Private Sub cmdWPiu_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles cmdWPiu.PreviewMouseLeftButtonUp, cmdWMeno.PreviewMouseLeftButtonUp
        If RisultatoConnessione = 1 Then
            Dim resp As New System.Text.StringBuilder(200)
            CallTxCnc(Chr(16), resp)
            CallTxCnc("M39" & vbCr, resp)
        End If
    End Sub


    ''' <summary>
    ''' No Handles clause is present, so the click must be attached elsewhere. Process.Start raises
    ''' an exception if tv.exe is not in the PathSettings folder, and nothing here catches it.
    ''' </summary>
    Private Sub cmdRemoteSupport_Click(sender As Object, e As RoutedEventArgs)
        System.Diagnostics.Process.Start(PathSettings & "\tv.exe")
    End Sub

    ''' <summary>
    ''' On close, if CheckFilesStructure fails, End terminates the process at once, so the flag file
    ''' is not written and the CNC is not closed.
    ''' </summary>
    Private Sub frmDiagnostic_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If VStudioClass.BackupFiles.CheckFilesStructure(PathSettings) = False Then
                End
            End If
            ' This overwrites the flag file with "1" on each normal close.
            System.IO.File.WriteAllText(PathSettings & "\_roxyneeded.dat", "1")
            ' For the tested PLC type, or when ControlloBy is NOCNCAPI, the extra close call runs
            ' before the common CloseCnc.
            If macchina.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO OrElse ControlloBy = VStudioClass.EnumClass.PLCBYCODE.NOCNCAPI Then
                dorvoNix.beldenoISOClass.inCloseCnc()
            End If
            CloseCnc()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' With Option Compare Text, the = comparison is already case-insensitive. The text is not
    ''' trimmed here, so surrounding spaces keep the mirroring command from matching, and the text
    ''' is then sent to the CNC as an ordinary command.
    ''' </summary>
    Private Sub cmdInvio_Click(sender As Object, e As RoutedEventArgs) Handles cmdInvio.Click
        If txtCommand.Text.ToUpper = "RESETMIRRORING" Then
            ResetMirroring()
            Exit Sub
        End If
        ' Empty or whitespace-only input is ignored, and the text box keeps its contents.
        If txtCommand.Text.Trim <> "" Then
            imgWait.Visibility = Windows.Visibility.Visible
            Dim item As New ListBoxItem
            item.Foreground = New SolidColorBrush(Colors.LightGreen)
            item.Content = txtCommand.Text.ToUpper
            lstTerminal.Items.Add(item)
            ' The UI is pumped so the green echo and the wait image appear before the blocking
            ' send below.
            DoEvents(Me.Dispatcher)
            Delay(0.3)
            ' Terminal commands end with CR+LF, unlike the buttons, which end with CR only. The
            ' reply arrives in the shared PlcResponse and is shown in red.
            CallTxCnc(txtCommand.Text.ToUpper & vbCrLf, PlcResponse)
            Dim item2 As New ListBoxItem
            item2.Foreground = New SolidColorBrush(Colors.Red)
            item2.Content = PlcResponse
            lstTerminal.Items.Add(item2)
            ' This keeps the raw text, not the upper-cased form, for Alt+R to recall.
            lastcommand = txtCommand.Text
            imgWait.Visibility = Windows.Visibility.Hidden
            txtCommand.Clear()
            txtCommand.Focus()
        End If
    End Sub

    Private Sub txtCommand_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtCommand.PreviewKeyDown
        ' Return sends the command, but the event is not marked handled, so the key still reaches
        ' the TextBox after the send.
        If e.Key = Key.Return Then
            cmdInvio_Click(Me, Nothing)
        End If
        ' Any key pressed with Alt alone exits here. Only Alt+R acts, by refilling the box with
        ' the last command sent.
        If System.Windows.Input.Keyboard.Modifiers = ModifierKeys.Alt Then
            If e.KeyboardDevice.IsKeyDown(Key.R) Then
                txtCommand.Text = lastcommand
            End If
            Exit Sub
        End If
        ' The match requires Control exactly, so Ctrl+Shift and similar combinations fall through
        ' and do nothing.
        If System.Windows.Input.Keyboard.Modifiers = ModifierKeys.Control Then
            ' Keys whose virtual-key code is below 64 (digits, Return, Space and so on) and the
            ' left Ctrl key itself send nothing.
            If e.Key = Key.LeftCtrl OrElse KeyInterop.VirtualKeyFromKey(e.Key) < 64 Then
                Exit Sub
            End If
            Dim item As New ListBoxItem
            item.Foreground = New SolidColorBrush(Colors.LightGreen)
            item.Content = "^" & Chr(KeyInterop.VirtualKeyFromKey(e.Key)).ToString.ToUpper
            lstTerminal.Items.Add(item)
            ' The control character is the virtual-key code minus 64. For example, Ctrl+C has VK
            ' 67, so Chr(3) is sent and "^C" is echoed.
            CallTxCnc(Chr(KeyInterop.VirtualKeyFromKey(e.Key) - 64), PlcResponse)
            Dim item2 As New ListBoxItem
            item2.Foreground = New SolidColorBrush(Colors.Red)
            item2.Content = PlcResponse
            lstTerminal.Items.Add(item2)
        End If
    End Sub

    Private Sub cmdClear_Click(sender As Object, e As RoutedEventArgs) Handles cmdClear.Click
        lstTerminal.Items.Clear()
        txtCommand.Focus()
    End Sub

    ''' <summary>
    ''' This reapplies the language to the whole tab control, titled after the window. A grid's
    ''' Loaded can fire more than once, so this can run repeatedly.
    ''' </summary>
    Private Sub grdTerminal_Loaded(sender As Object, e As RoutedEventArgs) Handles grdTerminal.Loaded
        Lingua.ImpostaLingua(tabControlMain, Me.Title)
    End Sub

    Private Sub grdStat_Loaded(sender As Object, e As RoutedEventArgs) Handles grdStat.Loaded
        Lingua.ImpostaLingua(tabControlMain, Me.Title)
    End Sub

    ''' <summary>
    ''' Not attached by a Handles clause. The repair refuses to start until a serial number other
    ''' than "0" is stored.
    ''' </summary>
    Private Sub cmdKeyRep_Click(sender As Object, e As RoutedEventArgs)
        If LeggiMatricola() = "0" Then
            MsgBox("Impostare matricola prima di riparazione chiave / Set serial number before key repair", MsgBoxStyle.Critical)
            Exit Sub
        End If
        Dim DongleError As Boolean = False
        ' SDX_Find returning 0 or a negative value is treated as no key present.
        Dim tmp As Integer = SDX.SDX_Find()
        If tmp <= 0 Then
            MsgBox("Error key not found")
            Exit Sub
        End If
        'setting and variable
        Const HASP_FILEID_READONLY As Integer = 1
        Dim fid As Integer = Val("-715411607")
        Dim txID As Integer

        ' SDX return codes follow one convention: a negative value is an error shown in hex, and a
        ' non-negative value from SDX_Open is the handle used afterwards.
        tmp = SDX.SDX_Open(HASP_FILEID_READONLY, fid, txID)

        If tmp < 0 Then
            MsgBox("Error: " & Hex(tmp))
            Exit Sub
        End If
        Dim hid As Integer = tmp
        ' The read buffer is pre-sized to 512 null characters before SDX_Read fills it.
        Dim memchk As String = New String(vbNullChar, 512)
        tmp = SDX.SDX_Read(hid, 0, memchk)

        If tmp < 0 Then
            MsgBox("Error: " & Hex(tmp))
            Exit Sub
        End If

        Dim Lic As String
        Try
            ' A record starts with a 3-digit prefix equal to the payload length plus 42, and the
            ' payload follows from index 3. For example, a prefix of "092" means 50 characters.
            ' Any parsing failure marks the key as damaged.
            Lic = memchk.Substring(3, CInt(Microsoft.VisualBasic.Left(memchk, 3)) - 42)
        Catch ex As Exception
            DongleError = True
        End Try
        If DongleError = False Then
            ' If the stored record decodes to a numeric 15-character prefix, the key is judged
            ' intact and the repair stops.
            If Not IsNumeric(CLng(Sicurezza.Decode(Lic).Substring(0, 15))) Then DongleError = True
            If DongleError = False Then
                MsgBox("Demaged dongle not found", MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End If
        ' The web service counts as reachable only if HelloWorld returns exactly "Hello World !".
        ' Any exception counts as offline.
        Dim connecthere As Boolean = True
        Try
            If Servizio.HelloWorld() <> "Hello World !" Then
                connecthere = False
            End If
        Catch ex As Exception
            connecthere = False
        End Try
        Try
            Dim tmpstr As String
            ' Both flags must be true to fetch the repair code online. Otherwise the code reads
            ' and decodes KeyRepair.KRF from the application folder.
            If RisultatoConnessione = 1 And connecthere = True Then
                tmpstr = Servizio.GetRepairCode(LeggiMatricola(), "REPAIR_SERVICE_KEY")
            Else
                tmpstr = Sicurezza.Decode(IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\KeyRepair.KRF"))
            End If
            ' The repair string holds '@'-separated fields: the serial number, a start date and a
            ' stop date. Each date has the day in characters 1–2, the month in 3–4 and the year in
            ' the last 4. Fewer than three fields raises an exception, which the Catch reports.
            Dim arr() As String = tmpstr.Split(CChar("@"))
            Dim skstart As Date = DateSerial(Microsoft.VisualBasic.Right(arr(1), 4), Mid(arr(1), 3, 2), Microsoft.VisualBasic.Left(arr(1), 2))
            Dim skstop As Date = DateSerial(Microsoft.VisualBasic.Right(arr(2), 4), Mid(arr(2), 3, 2), Microsoft.VisualBasic.Left(arr(2), 2))
            Dim DueDateDiff As DateInterval = DateInterval.Day
            ' The start date must lie within 2 days of today in either direction. A start 3 days
            ' away gives |3| > 2 and is rejected.
            If Math.Abs(DateDiff(DueDateDiff, Now.Date, skstart)) > 2 Then
                MsgBox("Error: File expired or invalid PC date", MsgBoxStyle.Critical)
                Exit Sub
            End If
            ' The serial is left-padded with zeros to 15 characters. "1234" becomes eleven zeros
            ' followed by 1234, and a longer serial keeps only its last 15 characters.
            Dim Matr As String = Microsoft.VisualBasic.Right("000000000000000" & arr(0), 15)
            Dim Key As String = "00"
            Dim Itm As String = "00000000000000000000"
            Dim Opt As String = "11110000000000000000"
            Dim pwd As String = Sicurezza.Encode(Matr & Key & Itm & Opt)
            ' The new record uses the same framing the read step parses. An encoded length of 50
            ' gives 92, which is written as "092".
            pwd = Microsoft.VisualBasic.Right("000" & (pwd.Length + 42), 3) & pwd

            'cerca altri dongle
            'setting and variable
            tmp = SDX.SDX_Find()
            If tmp < 0 Then MsgBox("Error searching dongle") : Exit Sub
            If tmp = 0 Then MsgBox("Dongle not found") : Exit Sub

            fid = Val("-715411607")

            tmp = SDX.SDX_Open(HASP_FILEID_READONLY, fid, txID)
            If tmp < 0 Then MsgBox("Error: " & Hex(tmp)) : Exit Sub
            hid = tmp
            ' The rebuilt record is written at position 0, the same position read earlier, and the
            ' handle is closed afterwards.
            tmp = SDX.SDX_Write(hid, 0, pwd)
            If tmp < 0 Then MsgBox("Error: " & Hex(tmp)) : Exit Sub
            SDX.SDX_Close(hid)

            ' The second record combines the stop date and a start five days before today, both
            ' formatted as MM/dd/yyyy, followed by "00" and ":000". It is encoded and framed the
            ' same way, with a length+42 prefix.
            Dim skstop1 As String = Format(skstop, "MM/dd/yyyy")
            Dim skstart1 As String = Format(Now.Date.AddDays(-5), "MM/dd/yyyy")
            Dim licChecksum1 As String = skstop1 & skstart1 & "00" & ":000"
            licChecksum1 = Sicurezza.Encode(licChecksum1)
            licChecksum1 = Format(licChecksum1.Length + 42, "000") & licChecksum1

            tmp = SDX.SDX_Find()
            If tmp < 0 Then MsgBox("Error searching dongle") : Exit Sub
            If tmp = 0 Then MsgBox("Dongle not found") : Exit Sub
            'setting and variable
            fid = Val("-715411607")

            tmp = SDX.SDX_Open(HASP_FILEID_READONLY, fid, txID)
            If tmp < 0 Then MsgBox("Error: " & Hex(tmp)) : Exit Sub
            hid = tmp
            ' This record goes to position 1 rather than 0.
            tmp = SDX.SDX_Write(hid, 1, licChecksum1)
            If tmp < 0 Then MsgBox("Error: " & Hex(tmp)) : Exit Sub
            SDX.SDX_Close(hid)

            MsgBox("OK", MsgBoxStyle.Information)
        Catch ex As Exception
            ' Any failure after the connectivity check, such as a missing KRF file, a malformed
            ' date or a service error, ends the repair with the exception message. Writes that
            ' succeeded before the failure stay on the key.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub
End Class
