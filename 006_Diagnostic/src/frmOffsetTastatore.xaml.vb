' Runs a probe-offset calibration: the operator jogs X/Y with press-and-release buttons, steps the
' V axis in fixed increments, records the V height, probes, and saves the sum as the machine's
' probe offset. Saving then enables a step that shifts the head depth of every non-probe tool in
' the tools file by the change in offset. QuotaAttuale carries the V position from the step
' buttons to the recorded height and into the probe sum. PrevOffset holds the offset the tool
' depths currently match. Control enabling enforces the order: Next enables probing, Save enables
' the tool adjustment, and restart returns to the first step.
Imports System.Text
Imports System.Windows.Input
Imports System.Windows.Media
Imports VStudioClass

Public Class frmOffsetTastatore

    ''' <summary>
    ''' V position as tracked by this window; it is read from the machine on load, on Next and on
    ''' restart, and the step buttons change it locally in between.
    ''' </summary>
    Dim QuotaAttuale As Double
    ''' <summary>
    ''' Offset the tool depths correspond to: it is read on load and replaced after each tool
    ''' adjustment, so repeated adjustments only apply the increment.
    ''' </summary>
    Dim PrevOffset As Double


    ''' <summary>
    ''' Pressing starts a move and releasing is handled by cmdZPiu_MouseUp; the other three jog
    ''' handlers follow the same pattern with a different axis and direction.
    ''' </summary>
    Private Sub cmdLeft_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdLeft.PreviewMouseLeftButtonDown

        ' Nothing is sent unless RisultatoConnessione is exactly 1, and the release handler checks
        ' the same value.
        If RisultatoConnessione <> 1 Then Exit Sub

        Dim sb As New StringBuilder(200)
        Dim fead As Integer = 4000
        ' The feed doubles only when Control is the sole modifier, so 4000 becomes 8000;
        ' Ctrl+Shift keeps 4000.
        If Keyboard.Modifiers = ModifierKeys.Control Then
            fead *= 2
        End If

        ' The machine model is rebuilt on every press, so PLCBy is read fresh each time. Gantry
        ' machines get a G6 directional command and the others an absolute G0 move.
        If New MachineModel(True).PLCBy = EnumClass.PLCBYCODE.GANTRY_PROGRESSIVO Then
            Dim comando As String
            comando = "G6 X- F" & fead & vbCr
            Dim linea As New StringBuilder(200)
            CallTxCnc(comando, linea)
        Else
            ' Moves toward the X0 edge. The right button targets Dimensione.Width, and the up and
            ' down buttons target Dimensione.Height and Y0.
            CallTxCnc("G0 X0 F" & fead & vbCr, sb)
        End If

    End Sub

    Private Sub cmdUp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdUp.PreviewMouseLeftButtonDown

        If RisultatoConnessione <> 1 Then Exit Sub

        Dim sb As New StringBuilder(200)
        Dim fead As Integer = 4000
        If Keyboard.Modifiers = ModifierKeys.Control Then
            fead *= 2
        End If

        If New MachineModel(True).PLCBy = EnumClass.PLCBYCODE.GANTRY_PROGRESSIVO Then
            Dim comando As String
            comando = "G6 Y+ F" & fead & vbCr
            Dim linea As New StringBuilder(200)
            CallTxCnc(comando, linea)
        Else
            CallTxCnc("G0 Y" & macchina.Dimensione.Height & " F" & fead & vbCr, sb)
        End If
       
    End Sub

    Private Sub cmdRight_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdRight.PreviewMouseLeftButtonDown

        If RisultatoConnessione <> 1 Then Exit Sub

        Dim sb As New StringBuilder(200)
        Dim fead As Integer = 4000
        If Keyboard.Modifiers = ModifierKeys.Control Then
            fead *= 2
        End If

        If New MachineModel(True).PLCBy = EnumClass.PLCBYCODE.GANTRY_PROGRESSIVO Then
            Dim comando As String
            comando = "G6 X+ F" & fead & vbCr
            Dim linea As New StringBuilder(200)
            CallTxCnc(comando, linea)
        Else
            CallTxCnc("G0 X" & macchina.Dimensione.Width & " F" & fead & vbCr, sb)
        End If
    

    End Sub

    Private Sub cmdDown_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdDown.PreviewMouseLeftButtonDown

        If RisultatoConnessione <> 1 Then Exit Sub

        Dim sb As New StringBuilder(200)
        Dim fead As Integer = 4000
        If Keyboard.Modifiers = ModifierKeys.Control Then
            fead *= 2
        End If

        If New MachineModel(True).PLCBy = EnumClass.PLCBYCODE.GANTRY_PROGRESSIVO Then
            Dim comando As String
            comando = "G6 Y- F" & fead & vbCr
            Dim linea As New StringBuilder(200)
            CallTxCnc(comando, linea)
        Else
            CallTxCnc("G0 Y0 F" & fead & vbCr, sb)
        End If
        

    End Sub

    ''' <summary>
    ''' One handler serves the release of all four jog buttons and sends the same single control
    ''' character whichever axis was moving.
    ''' </summary>
    Private Sub cmdZPiu_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdDown.PreviewMouseLeftButtonUp, cmdUp.PreviewMouseLeftButtonUp, cmdRight.PreviewMouseLeftButtonUp, cmdLeft.PreviewMouseLeftButtonUp

        If RisultatoConnessione <> 1 Then Exit Sub

        Dim sb As New StringBuilder(200)
        CallTxCnc(Chr(&H10), sb)

    End Sub

    ''' <summary>
    ''' Sends M38, reads the V position and shows the saved probe offset. That offset also seeds
    ''' PrevOffset for the first tool adjustment.
    ''' </summary>
    Private Sub frmCorrezione_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        SendCommand("M38")
        QuotaAttuale = LeggiQuota("V")
        Dim temp As New MachineModel(True)
        lblPrevV.Content = temp.OffsetTastatore
        PrevOffset = temp.OffsetTastatore
    End Sub

    ''' <summary>
    ''' The step size comes from the button's caption through late-bound Val, so a caption of "0.3"
    ''' with QuotaAttuale 10 sends V to 10.3. A caption that does not start with a number adds 0.
    ''' </summary>
    Private Sub cmd5U_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmd5U.Click, cmd1U.Click, cmd03U.Click, cmd01U.Click
        QuotaAttuale += Val(sender.content)
        ' Str always uses a period as the decimal separator and puts a leading space before a
        ' positive value, so the text is "G0 V 10.3" whatever the regional settings.
        SendCommand("G0 V" & Str(QuotaAttuale))
    End Sub

    Private Sub cmd5D_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmd5D.Click, cmd1D.Click, cmd03D.Click, cmd01D.Click
        QuotaAttuale -= Val(sender.content)
        SendCommand("G0 V" & Str(QuotaAttuale))
    End Sub

    ''' <summary>
    ''' Records the current V as the plane height, then locks the step grid and enables probing.
    ''' </summary>
    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdNext.Click
        cmdNext.IsEnabled = False
        QuotaAttuale = LeggiQuota("V")
        ' The height is shown scaled by 10, the same scaling the probe sum applies to it.
        lblQuotaPianoV.Content = (QuotaAttuale * 10)
        lbl2.Foreground = New SolidColorBrush(Colors.LightGreen)
        cmdTasta.IsEnabled = True
        grd1.IsEnabled = False

        imgOk1.Visibility = Windows.Visibility.Visible

        Exit Sub
    End Sub

    Private Sub cmdTasta_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdTasta.Click
        Dim RisTast As Double

        ' A positive result counts as a valid probe; zero or less is shown as "EMERGENCY" with the
        ' value, which Save and the tool adjustment then reject.
        RisTast = TastaTastatore(1, Me, "")
        If RisTast > 0 Then
            ' The offset is the probe result plus the recorded V, both scaled by 10. For example,
            ' 1.25 and 0.50 give 12.50 + 5.00 = 17.50.
            txtValue.Text = Format((RisTast * 10) + QuotaAttuale * 10, "0.00")
            lblQuotaTAstV.Content = Format(RisTast * 10, "0.00")
            imgOk2.Visibility = Windows.Visibility.Visible
        Else
            txtValue.Text = "EMERGENCY " & RisTast.ToString
        End If

    End Sub

    ''' <summary>
    ''' Sends G67 with the ABBASSA_TESTA parameter, then returns V to 0 before closing. Both replies
    ''' go to the shared PlcResponse buffer.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdClose.Click
        CallTxCnc("G67 P" & macchina.ABBASSA_TESTA.ToString & vbCr, PlcResponse)
        CallTxCnc("G0 V0" & Chr(13), PlcResponse)

        Me.Close()
        
    End Sub

    ''' <summary>
    ''' Returns the window to its first step. It repeats the M38 sent on load, moves Z to 0 and
    ''' re-reads V.
    ''' </summary>
    Private Sub cmdrestartButton1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdrestartButton1.Click
        SendCommand("M38")
        SendCommand("G0 Z0")
        QuotaAttuale = LeggiQuota("V")
        txtValue.Text = "..."
        lblQuotaPianoV.Content = "-"
        lblQuotaTAstV.Content = "-"
        cmdNext.IsEnabled = True
        lbl2.Foreground = New SolidColorBrush(Colors.Red)
        cmdTasta.IsEnabled = False
        grd1.IsEnabled = True
        imgOk1.Visibility = Windows.Visibility.Hidden
        imgOk2.Visibility = Windows.Visibility.Hidden
        imgOk3.Visibility = Windows.Visibility.Hidden
        ' A new Save is required before tools can be adjusted again.
        cmdAutoAdj.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Sends G68 with the same ABBASSA_TESTA parameter that Close sends with G67.
    ''' </summary>
    Private Sub cmdH_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdH.Click
        CallTxCnc("G68 P" & macchina.ABBASSA_TESTA.ToString & vbCr, PlcResponse)

    End Sub

    Private Sub cmdAutoAdj_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAutoAdj.Click
        ' After Save a later probe can still turn the box into "EMERGENCY", which is no offset.
        If Not IsNumeric(txtValue.Text) Then Exit Sub
        If MsgBox("ATTENZIONE! Questa operazione potrebbe cambiare completamente la configurazione della macchina!" & vbCrLf & "WARNING! This operation could change completely the machine calibration!" & vbCrLf & vbCrLf & "Sei sicuro di voler applicare permanentemente queste modifiche ? / Are you sure you want to permanently apply these changes ?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.Critical, "Warning") = MsgBoxResult.No Then Exit Sub

        ' confermato
        'aggiungo ErrOffset a tutti gli utensili non a tastatore
        Dim ErrOffset As Double
        ' PrevOffset is the offset the tools were last adjusted to (at first the value read when
        ' the window loaded), so the correction is the change from that value. Example: previous
        ' 12.50 and new 12.80 give -0.30, which is added to every non-probe tool.
        ErrOffset = PrevOffset - CDbl(txtValue.Text)

        ' The tools file is loaded once, and the same path is written back for each tool changed
        ' below.
        Dim l_tools As New List(Of Tools)
        l_tools = Tools.LoadToolsFromFile(PathSettings & "\Settings\" & "Tools.xml", True)

        For u = 0 To l_tools.Count - 1
            ' aggiungo a tutti gli utensili l'errore di correzione
            If Not l_tools(u).Tastatore Then
                l_tools(u).ZeroHeadDepth += ErrOffset
                l_tools(u).WriteToXml(PathSettings & "\Settings\" & "Tools.xml")
            End If
        Next
        ' Later adjustments are measured from the offset just applied.
        PrevOffset = CDbl(txtValue.Text)

        MsgBox("Correzioni completate / Adjustment completed", MsgBoxStyle.OkOnly + MsgBoxStyle.Information)

        ' Stays disabled until the next Save, so one saved offset is applied to the tools at most
        ' once.
        cmdAutoAdj.IsEnabled = False

    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSave.Click

        ' Before probing the box holds "...", and after a failed probe "EMERGENCY"; neither is saved.
        If Not IsNumeric(txtValue.Text) Then Exit Sub

        ' Writes only the probe offset into the machine settings; the tool depths are unchanged
        ' until the adjustment step runs.
        Dim MSettings As New MachineModel(True)
        With MSettings
            .OffsetTastatore = CDbl(txtValue.Text)
            .WriteToXml()
        End With

        cmdAutoAdj.IsEnabled = True
        imgOk3.Visibility = Windows.Visibility.Visible
        
        Exit Sub
    End Sub
End Class
