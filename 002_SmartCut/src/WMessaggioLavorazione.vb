' Copies a MessaggioLavorazione into this subclass and applies it to a window passed as a
' late-bound Object. The constructor copies the base members one by one, and Show then branches on
' Type. Standby and LoggedIn set the general message label. MBlade and MHead hand a clone of hc to
' frmc.Lav.ShowToolMessage, and MStop sets both stop buttons and the message label. Any other
' Type, including MPause, changes nothing before DoEvents runs. frmc must expose lblMessVarie,
' cmdStop, cmdStopFP, Lav and Dispatcher, because those names are resolved only at run time.
Imports VStudioWDLL

Public Class WMessaggioLavorazione
    Inherits VStudioWDLL.MessaggioLavorazione

    ''' <summary>
    ''' Only the members assigned below are taken from origmess; any other base member keeps the
    ''' value MyBase.New gives it.
    ''' </summary>
    Sub New(ByVal origmess As MessaggioLavorazione)
        MyBase.new
        Me.Type = origmess.Type
        Me.SendMsgMonitor = origmess.SendMsgMonitor
        Me.Pausa = origmess.Pausa
        Me.ZRoxyAfter = origmess.ZRoxyAfter
        Me.lblRev1_C = origmess.lblRev1_C
        Me.lblRev1_V = origmess.lblRev1_V
        Me.lblRev2_C = origmess.lblRev2_C
        Me.lblRev2_V = origmess.lblRev2_V
        Me.lblPressione_C = origmess.lblPressione_C

        Me.lblLayDx_C = origmess.lblLayDx_C
        Me.lblLayDx_V = origmess.lblLayDx_V


        Me.lblLaySx_C = origmess.lblLaySx_C
        Me.lblLaySx_V = origmess.lblLaySx_V
        Me.lblMessVarie_C = origmess.lblMessVarie_C
        Me.lblMessVarie_V = origmess.lblMessVarie_V
        Me.cmdToLeft_E = origmess.cmdToLeft_E
        Me.cmdToRight_E = origmess.cmdToRight_E
        Me.cmdStop_V = origmess.cmdStop_V
        Me.cmdStopFP_V = origmess.cmdStopFP_V
        Me.lblMessTool_V = origmess.lblMessTool_V
        Me.lblMessTool_C = origmess.lblMessTool_C
        Me.imgMessTool_V = origmess.imgMessTool_V
        Me.imgMessTool2_V = origmess.imgMessTool2_V
        Me.imgMessTool_S = origmess.imgMessTool_S
        Me.imgMessTool2_S = origmess.imgMessTool2_S
        Me.imgColorH1_V = origmess.imgColorH1_V
        Me.imgColorH2_V = origmess.imgColorH2_V
        Me.imgColorH1_S = origmess.imgColorH1_S
        Me.imgColorH2_S = origmess.imgColorH2_S
        
        Me.imgMessBlade1_V = origmess.imgMessBlade1_V
        Me.imgMessBlade1_S = origmess.imgMessBlade1_S
        Me.imgMessBlade2_V = origmess.imgMessBlade2_V
        Me.imgMessBlade2_S = origmess.imgMessBlade2_S
        Me.imgMessBlade3_V = origmess.imgMessBlade3_V
        Me.imgMessBlade3_S = origmess.imgMessBlade3_S
        Me.lblMessBlade1_V = origmess.lblMessBlade1_V
        Me.lblMessBlade1_C = origmess.lblMessBlade1_C
        Me.lblMessBlade2_V = origmess.lblMessBlade2_V
        Me.lblMessBlade2_C = origmess.lblMessBlade2_C
        Me.lblMessBlade3_V = origmess.lblMessBlade3_V
        Me.lblMessBlade3_C = origmess.lblMessBlade3_C

        Me.grdAlertProf_V = origmess.grdAlertProf_V

        Me.imgMessHead1_V = origmess.imgMessHead1_V
        Me.imgMessHead2_V = origmess.imgMessHead2_V
        Me.imgMessHead3_V = origmess.imgMessHead3_V

        Me.lblMessHead1_V = origmess.lblMessHead1_V
        Me.lblMessHead1_C = origmess.lblMessHead1_C
        Me.lblMessHead2_V = origmess.lblMessHead2_V
        Me.lblMessHead2_C = origmess.lblMessHead2_C
        Me.lblMessHead3_V = origmess.lblMessHead3_V
        Me.lblMessHead3_C = origmess.lblMessHead3_C

        Me.posR1 = origmess.posR1
        Me.posR2 = origmess.posR2
        Me.posP1 = origmess.posP1
        Me.posP2 = origmess.posP2
        Me.lastTool = origmess.lastTool
        Me.lblCounterPezziL_C = origmess.lblCounterPezziL_C 
        Me.lblCounterPezziR_C = origmess.lblCounterPezziR_C 
        ' hc is assigned as is here, and Show passes on a clone of it.
        Me.hc = origmess.hc
    End Sub

    Sub Show(ByVal frmc As Object)
        ' frmc is typed Object, so each property access on it is late-bound and a missing member
        ' fails only when this branch runs.
        If Me.Type = VStudioWDLL.Enumerations.TiposMM.Standby OrElse Me.Type = VStudioWDLL.Enumerations.TiposMM.LoggedIn Then
            frmc.lblMessVarie.Content = Me.lblMessVarie_C
            frmc.lblMessVarie.Visibility = Me.lblMessVarie_V
        ElseIf Me.Type = VStudioWDLL.Enumerations.TiposMM.MBlade OrElse Me.Type = VStudioWDLL.Enumerations.TiposMM.MHead Then
            frmc.Lav.ShowToolMessage(Me.hc.clone)
        Else
            If Me.Type = VStudioWDLL.Enumerations.TiposMM.MStop Then
                frmc.cmdStop.Visibility = Me.cmdStop_V
                frmc.cmdStopFP.Visibility = Me.cmdStopFP_V
                frmc.lblMessVarie.Content = Me.lblMessVarie_C
                frmc.lblMessVarie.Visibility = Me.lblMessVarie_V
            ElseIf Me.Type = VStudioWDLL.Enumerations.TiposMM.MPause Then
            End If
        End If
        ' Runs for every Type, including those that changed nothing on the window.
        DoEvents(frmc.Dispatcher)
    End Sub

End Class
