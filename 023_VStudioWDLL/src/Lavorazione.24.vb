' Prompts the operator to mount a new head configuration, moves the machine so the change can be
' done, and then brings LastHeadsConfig up to date. There are two paths, chosen by WriteFileIso.
' When it is set, each prompt is built as a MessaggioLavorazione, stored in lstMessaggi and
' referenced by its index in the MSP and MSC commands. Otherwise the screen is driven through
' raised events and the code waits for the Start button. LastHeadsConfig is read throughout to
' find unchanged heads, tools to switch off and tools already in place, so it is replaced only in
' the last step.
Imports System.Windows
Imports VStudioClass.ToolsClass
Imports VStudioClass.SharedLingua
Imports VStudioClass.EnumClass
Imports VStudioClass.FileClass
Imports VStudioClass.DXFClass
Imports VStudioClass.DBClass
Imports VStudioClass.DXFManagement

Partial Public Class Lavorazione
    'Eventi richiamati dalla classe


    Public Sub ShowToolMessage(ByVal hConf As HeadsConfig, Optional ByVal DaMessaggioLavorazione As Boolean = False)
        ' The caller's own list is sorted in place by head number, so the caller sees the new
        ' order, and later loops and the shown message list follow ascending head numbers.
        hConf.HeadsConfiguration.Sort(Function(le1, le2) le1.HeadNumber.CompareTo(le2.HeadNumber))
        Dim msgLav As MessaggioLavorazione


        'Vuol dire che si faranno avanti solo gli utensili che non c'erano in precedenza
        If Not WriteFileIso Then
            ' Matching heads are collected first and removed afterwards, because removing inside
            ' the indexed loop would shift later entries. The comparison is by head number, not
            ' by list position. An entry that throws while being compared is kept and shown again.
            Dim conf As List(Of HeadConfig) = New List(Of HeadConfig)
            ' This filter runs only on the live path. When writing the ISO file, every head in
            ' hConf is prompted again, even if it matches the previous configuration.
            For i = 0 To hConf.HeadsConfiguration.Count - 1
                Try
                    For Each oldHead As HeadConfig In LastHeadsConfig.HeadsConfiguration
                        If oldHead.HeadNumber = hConf.HeadsConfiguration(i).HeadNumber AndAlso hConf.HeadsConfiguration(i).IsEquivalent(oldHead) Then
                            conf.Add(hConf.HeadsConfiguration(i))
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                End Try
            Next
            'Buttiamo via gli utensili che non devono venir avanti
            For Each item In conf
                hConf.HeadsConfiguration.Remove(item)
            Next
        End If

        ' If every head matched the previous configuration there is nothing to show, so the method
        ' returns without moving the machine or changing LastHeadsConfig.
        If hConf.HeadsConfiguration.Count = 0 Then Exit Sub
        msgLav = New MessaggioLavorazione
        ' Pending instructions are allowed to finish before blades and heads are lifted, so the
        ' lift is not mixed into earlier motion.
        AttendiFineIstruzioni()
        'Alza Lama generico
        'Alzo la lama anche delle altre teste
        AlzaLama(0R, 1)
        AlzaTesta()
        ' The second blade and head are lifted only when the machine has exactly two heads.
        If Machine.HeadsNumber = 2 Then
            AlzaLama(0R, 2)
            AlzaTesta(2)
        End If
        ' On the ISO path the visibility settings are stored on msgLav for later display instead
        ' of being applied to the screen now.
        If WriteFileIso Then
            msgLav.lblMessVarie_V = Visibility.Hidden
            msgLav.cmdStop_V = Visibility.Hidden
            msgLav.cmdStopFP_V = Visibility.Hidden
            msgLav.hc = hConf.clone
            ' When a tool is being mounted, each head's previously mounted tool is switched off
            ' first. The off command is sent only if that tool defines both an on and an off
            ' command, and heads with no previous configuration are skipped.
            If hConf.MontatoTool Then
                For Each H As HeadConfig In hConf.HeadsConfiguration
                    If Not LastHeadsConfig.ConfigurazioneTesta(H.HeadNumber, True) Is Nothing Then
                        If GetToolByCode(LastHeadsConfig.ConfigurazioneTesta(H.HeadNumber, True).ToolCode).ComandoAccensione <> "" And GetToolByCode(LastHeadsConfig.ConfigurazioneTesta(H.HeadNumber, True).ToolCode).ComandoSpegnimento <> "" Then
                            OutCommand(GetToolByCode(LastHeadsConfig.ConfigurazioneTesta(H.HeadNumber, True).ToolCode).ComandoSpegnimento)
                        End If
                    End If
                Next
                PosizionaPerCambioTesta()
            Else
                'Questo per far vedere gli utensi alzati all'operatore: vado in un punto molto centrale
                If StazioneAttiva = EnumClass.Stazioni.Sinistra Then
                    G0(50, 50)
                Else
                    G0(Machine.X_ZeroPezzoDX - 50, 50)
                End If
                ' Tangency is turned off before the Z move to the head-change height, in both the
                ' mount and no-mount branches.
                DisattivaTangenza()
                G0Z(Machine.Z_HeadChangePosition)
            End If
            ' The depth-alert flag is computed here from each head's knob positions and its tool's
            ' flags, using the rule explained below.
            Dim alertProf As Boolean = False
            For Each H As HeadConfig In hConf.HeadsConfiguration 'variante x mostrare l'alert_prof anche per teste virtuali
                Dim Tool As Tools = GetToolByCode(H.ToolCode)
                ' In VB, And binds tighter than Or, so this reads as (blade knob set and blade
                ' alert) or (head knob set and head alert). -1000 marks a knob position as not
                ' set. Once any head needs the alert, it stays visible for the later heads.
                If alertProf OrElse ((H.BladeKnobPosition <> -1000) And (Tool.BladeAdjustMessage AndAlso Tool.AlertProfondità) Or (H.HeadKnobPosition <> -1000) And (Not Tool.IgnoreHeadDepthMessage AndAlso Tool.AlertProfondità)) Then
                    alertProf = True
                    msgLav.grdAlertProf_V = Visibility.Visible
                Else
                    msgLav.grdAlertProf_V = Visibility.Collapsed
                End If
            Next
        Else
            RaiseEvent SetObjVisibility(Me, "lblMessVarie,cmdStop,cmdStopFP", Visibility.Hidden)
            ' When called from a work message, the switch-off, positioning and depth-alert steps
            ' are skipped on the live path. The message list source is still set.
            If Not DaMessaggioLavorazione Then
                If hConf.MontatoTool Then
                    For Each H As HeadConfig In hConf.HeadsConfiguration
                        If Not LastHeadsConfig.ConfigurazioneTesta(H.HeadNumber, True) Is Nothing Then
                            If GetToolByCode(LastHeadsConfig.ConfigurazioneTesta(H.HeadNumber, True).ToolCode).ComandoAccensione <> "" And GetToolByCode(LastHeadsConfig.ConfigurazioneTesta(H.HeadNumber, True).ToolCode).ComandoSpegnimento <> "" Then
                                OutCommand(GetToolByCode(LastHeadsConfig.ConfigurazioneTesta(H.HeadNumber, True).ToolCode).ComandoSpegnimento)
                            End If
                        End If
                    Next
                    PosizionaPerCambioTesta()
                Else
                    'Questo per far vedere gli utensi alzati all'operatore: vado in un punto molto centrale
                    If GestioneBarriere Then
                        PosizionaPerCambioTesta()
                    Else
                        If LetturaQuota("Y") > 400 Then
                            G0(Machine.XY_HeadChangePosition.X, Machine.XY_HeadChangePosition.Y)
                        End If
                    End If
                    DisattivaTangenza()
                    G0Z(Machine.Z_HeadChangePosition)
                End If
                Dim alertProf As Boolean = False
                For Each H As HeadConfig In hConf.HeadsConfiguration 'variante x mostrare l'alert_prof anche per teste virtuali
                    Dim Tool As Tools = GetToolByCode(H.ToolCode)
                    ' This is the same alert rule as on the ISO path, but here the grid's
                    ' visibility is raised directly as an event for each head.
                    If alertProf OrElse ((H.BladeKnobPosition <> -1000) And (Tool.BladeAdjustMessage AndAlso Tool.AlertProfondità) Or (H.HeadKnobPosition <> -1000) And (Not Tool.IgnoreHeadDepthMessage AndAlso Tool.AlertProfondità)) Then
                        alertProf = True
                        RaiseEvent SetObjVisibility(Me, "grdAlertProf", Visibility.Visible)
                    Else
                        RaiseEvent SetObjVisibility(Me, "grdAlertProf", Visibility.Collapsed)
                    End If
                Next
            End If
            RaiseEvent SetlstMessSource(Me, hConf)
        End If

        If WriteFileIso Then
            msgLav.Type = VStudioClass.EnumClass.TypeMsgLavorazione.mMontaTesta
            msgLav.SendMsgMonitor = True
            msgLav.Pausa = True
            ' This replaces the clone assigned earlier, so the stored message now holds hConf
            ' itself.
            msgLav.hc = hConf
            lstMessaggi.Add(msgLav)
            ' In VB the & operator binds looser than subtraction, so this sends "MSP " followed by
            ' Count - 1, the new message's index. For example, with three messages already in the
            ' list, the command is "MSP 3".
            OutCommand("MSP " & lstMessaggi.Count - 1)
            If msgLav.ZRoxyAfter Then
                ' A value of -1 means no tool-change current is set, so the @12 command is
                ' skipped.
                If Machine.CorrenteCambioUtensile <> -1 Then
                    OutCommand("@12 " & CorrenteMotori.ToString)
                End If
                ' The head group is lowered only on two-head machines without VirtualWAx.
                If Machine.HeadsNumber = 2 And (Not Machine.VirtualWAx) Then
                    AbbassaGruppoTeste()
                    AlzaTesta()
                End If
                For Each H As HeadConfig In hConf.HeadsConfiguration
                    If H.MontatoTool Then
                        ' pippo becomes True when the previous configuration already had this tool
                        ' on the same head. If the lookup throws, for example because the tool was
                        ' not mounted before, pippo stays False and the tool is treated as newly
                        ' mounted.
                        Dim pippo As Boolean = False
                        Try
                            If LastHeadsConfig.ConfigurazioneTool(H.ToolCode).HeadNumber = H.HeadNumber Then pippo = True
                        Catch ex As Exception
                        End Try
                        ' Z calibration runs only for tools with TangenzaAuto that were not
                        ' already on this head. The head argument passed is 2 or 1 when Z is
                        ' independent per head, and 0 otherwise.
                        If GetToolByCode(H.ToolCode).TangenzaAuto And Not pippo Then
                            If Machine.RoxyZIndipendenteTesta2 Then
                                If UsoTesta2(H.ToolCode, hConf.clone) Then
                                    RoxyZ(GetToolByCode(H.ToolCode).RoxyZCorrection2, 2, GetToolByCode(H.ToolCode).FixedSpeedZ)
                                Else
                                    RoxyZ(GetToolByCode(H.ToolCode).RoxyZCorrection, 1, GetToolByCode(H.ToolCode).FixedSpeedZ)
                                End If
                            Else
                                RoxyZ(GetToolByCode(H.ToolCode).RoxyZCorrection, 0, GetToolByCode(H.ToolCode).FixedSpeedZ)
                            End If
                        End If
                        ' Probing runs for every mounted probe tool, whether or not pippo is set,
                        ' and uses the head that UsoTesta2 reports.
                        If GetToolByCode(H.ToolCode).Tastatore Then
                            TastaTastatore(UsoTesta2(H.ToolCode, hConf.clone))
                        End If
                    End If
                Next
            End If
        Else 'Non WriteFileIso
            ' On the live path the operator is told an intervention is needed, and the code blocks
            ' until Start is pressed on the active station.
            MsgMonitor(MLingua(80, "necessario intervento operatore"), False)
            RaiseEvent SetObjVisibility(Me, "lstvMess", Visibility.Visible)
            AttendiPressioneStart(StazioneAttiva)
            CallDoEvents()
            ' As on the ISO path, calibration and probing run only when a tool is mounted. On this
            ' path they are also skipped when the call comes from a work message.
            If hConf.MontatoTool And Not DaMessaggioLavorazione Then
                If Machine.CorrenteCambioUtensile <> -1 Then
                    OutCommand("@12 " & CorrenteMotori.ToString)
                End If
                If Machine.HeadsNumber = 2 And (Not Machine.VirtualWAx) Then
                    AbbassaGruppoTeste()
                    AlzaTesta()
                    _Delay(0.5)
                End If

                For Each H As HeadConfig In hConf.HeadsConfiguration
                    If H.MontatoTool Then
                        Dim pippo As Boolean = False
                        Try
                            If LastHeadsConfig.ConfigurazioneTool(H.ToolCode).HeadNumber = H.HeadNumber Then pippo = True
                        Catch ex As Exception
                        End Try
                        If GetToolByCode(H.ToolCode).TangenzaAuto And Not pippo Then
                            ' The Roxy image is shown only while the Z calibration runs, and is
                            ' hidden again once it finishes.
                            RaiseEvent SetObjVisibility(Me, "imgRoxy", Visibility.Visible)
                            If Machine.RoxyZIndipendenteTesta2 Then
                                If UsoTesta2(H.ToolCode, hConf.clone) Then
                                    RoxyZ(GetToolByCode(H.ToolCode).RoxyZCorrection2, 2, GetToolByCode(H.ToolCode).FixedSpeedZ)
                                Else
                                    RoxyZ(GetToolByCode(H.ToolCode).RoxyZCorrection, 1, GetToolByCode(H.ToolCode).FixedSpeedZ)
                                End If
                            Else
                                RoxyZ(GetToolByCode(H.ToolCode).RoxyZCorrection, 0, GetToolByCode(H.ToolCode).FixedSpeedZ)
                            End If
                            RaiseEvent SetObjVisibility(Me, "imgRoxy", Visibility.Hidden)
                        End If
                        If GetToolByCode(H.ToolCode).Tastatore Then
                            TastaTastatore(UsoTesta2(H.ToolCode, hConf.clone))
                        End If
                    End If
                Next
            End If
            ' After the change, the message list and depth alert are hidden and the stop controls
            ' come back. The stop buttons are shown only when the machine has no onboard keyboard.
            RaiseEvent SetObjVisibility(Me, "lstvMess", Visibility.Hidden)
            RaiseEvent SetObjVisibility(Me, "grdAlertProf", Visibility.Collapsed)
            If Not Machine.TastieraABordo Then
                RaiseEvent SetObjVisibility(Me, "cmdStop,cmdStopFP", Visibility.Visible)
            End If
            RaiseEvent EnableStop(Me, True)
            RaiseEvent SetObjVisibility(Me, "lblMessVarie", Visibility.Visible)
            If Not Stopped Then RaiseEvent MessVarie(Me, MLingua(10, "Cutting..."))
        End If
        ' The cutting status is stored as a second, non-pausing message. MSC takes its index the
        ' same way MSP does.
        If WriteFileIso Then
            Dim MsgCut As New MessaggioLavorazione
            MsgCut.Type = VStudioClass.EnumClass.TypeMsgLavorazione.mCutting
            MsgCut.SendMsgMonitor = False
            If Not Machine.TastieraABordo Then
                MsgCut.cmdStop_V = Visibility.Visible
                MsgCut.cmdStopFP_V = Visibility.Visible
            End If
            MsgCut.lblMessVarie_V = Visibility.Visible
            MsgCut.lblMessVarie_C = MLingua(10, "cutting")
            MsgCut.Pausa = False
            lstMessaggi.Add(MsgCut)
            OutCommand("MSC " & lstMessaggi.Count - 1)
        Else
            RaiseEvent SetObjVisibility(Me, "lblMessVarie", Visibility.Visible)
            If Not Stopped Then RaiseEvent MessVarie(Me, MLingua(10, "Cutting..."))
        End If
        'Amministro le teste montate
        '-------------------------------------------------------------------------------------
        Dim lstHeadsToFinish As New List(Of HeadConfig)
        ' Heads from the previous configuration that are not in hConf are collected before
        ' LastHeadsConfig is overwritten. Heads removed at the start as unchanged are still in
        ' hConf, so they are not collected.
        For Each oldHead As HeadConfig In LastHeadsConfig.HeadsConfiguration
            If Not hConf.ContieneTesta(oldHead.HeadNumber) Then lstHeadsToFinish.Add(oldHead)
        Next
        ' The new configuration is stored as a clone, so later changes to hConf do not reach it.
        ' Old heads that are not in it are appended marked unused, so their entries stay in
        ' LastHeadsConfig and are carried forward.
        LastHeadsConfig = hConf.clone
        For Each oldHead As HeadConfig In lstHeadsToFinish
            oldHead.Used = False
            LastHeadsConfig.HeadsConfiguration.Add(oldHead)
        Next
        '-----------------------------------------------------------------------------------

    End Sub
End Class
