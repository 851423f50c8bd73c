' Adapts a base processing message so it can be applied to a cut panel. The constructor copies
' each listed base field into the new object, and Show then pushes only the group of fields that
' matches the message's Type onto the panel's controls. After any update, Show pumps the panel
' dispatcher. The object must therefore be built from the received message first, and then Show is
' called with the target frmCutPanel.
Imports VStudioWDLL

Public Class WMessaggioLavorazione
  Inherits VStudioWDLL.MessaggioLavorazione

  ''' <summary>
  ''' Fields are copied one by one. Any base member not assigned here keeps the value the base
  ''' constructor gives it. A field added to the base class only reaches Show if it is also copied
  ''' here.
  ''' </summary>
  Public Sub New(ByVal origmess As VStudioWDLL.MessaggioLavorazione)
    Type = origmess.Type
    SendMsgMonitor = origmess.SendMsgMonitor
    Pausa = origmess.Pausa
    ZRoxyAfter = origmess.ZRoxyAfter

    lblRev1_C = origmess.lblRev1_C
    lblRev1_V = origmess.lblRev1_V
    lblRev2_C = origmess.lblRev2_C
    lblRev2_V = origmess.lblRev2_V
    lblPressione_C = origmess.lblPressione_C

    lblLayDx_C = origmess.lblLayDx_C
    lblLayDx_V = origmess.lblLayDx_V
    lblLaySx_C = origmess.lblLaySx_C
    lblLaySx_V = origmess.lblLaySx_V
    lblMessVarie_C = origmess.lblMessVarie_C
    lblMessVarie_V = origmess.lblMessVarie_V
    cmdToLeft_E = origmess.cmdToLeft_E
    cmdToRight_E = origmess.cmdToRight_E

    cmdStop_V = origmess.cmdStop_V
    cmdStopFP_V = origmess.cmdStopFP_V

    lblMessTool_V = origmess.lblMessTool_V
    lblMessTool_C = origmess.lblMessTool_C
    imgMessTool_V = origmess.imgMessTool_V
    imgMessTool2_V = origmess.imgMessTool2_V

    imgMessTool_S = origmess.imgMessTool_S
    imgMessTool2_S = origmess.imgMessTool2_S

    imgColorH1_V = origmess.imgColorH1_V
    imgColorH2_V = origmess.imgColorH2_V

    imgColorH1_S = origmess.imgColorH1_S
    imgColorH2_S = origmess.imgColorH2_S

    imgMessBlade1_V = origmess.imgMessBlade1_V
    imgMessBlade1_S = origmess.imgMessBlade1_S
    imgMessBlade2_V = origmess.imgMessBlade2_V
    imgMessBlade2_S = origmess.imgMessBlade2_S
    imgMessBlade3_V = origmess.imgMessBlade3_V
    imgMessBlade3_S = origmess.imgMessBlade3_S

    lblMessBlade1_V = origmess.lblMessBlade1_V
    lblMessBlade1_C = origmess.lblMessBlade1_C
    lblMessBlade2_V = origmess.lblMessBlade2_V
    lblMessBlade2_C = origmess.lblMessBlade2_C
    lblMessBlade3_V = origmess.lblMessBlade3_V
    lblMessBlade3_C = origmess.lblMessBlade3_C

    grdAlertProf_V = origmess.grdAlertProf_V

    imgMessHead1_V = origmess.imgMessHead1_V
    imgMessHead2_V = origmess.imgMessHead2_V
    imgMessHead3_V = origmess.imgMessHead3_V

    lblMessHead1_V = origmess.lblMessHead1_V
    lblMessHead1_C = origmess.lblMessHead1_C
    lblMessHead2_V = origmess.lblMessHead2_V
    lblMessHead2_C = origmess.lblMessHead2_C
    lblMessHead3_V = origmess.lblMessHead3_V
    lblMessHead3_C = origmess.lblMessHead3_C

    posR1 = origmess.posR1
    posR2 = origmess.posR2
    posP1 = origmess.posP1
    posP2 = origmess.posP2

    lastTool = origmess.lastTool

    lblCounterPezziL_C = origmess.lblCounterPezziL_C
    lblCounterPezziR_C = origmess.lblCounterPezziR_C

    hc = origmess.hc
  End Sub

  ''' <summary>
  ''' Because this method is Shadows, calling Show through a variable typed as the base
  ''' MessaggioLavorazione runs the base version, not this one. Type picks the control group to
  ''' update. For example, Type 7 updates the same layout labels and arrow buttons as Type 2, while
  ''' a Type that no case matches (such as 5) changes no controls.
  ''' </summary>
  Public Shadows Sub Show(ByVal frmC As frmCutPanel)
    Select Case Type
      Case 1
        frmC.lblRev1.Visibility = lblRev1_V
        frmC.lblRev2.Visibility = lblRev2_V
        frmC.lblPressione.Content = lblPressione_C
      Case 2, 7
        frmC.lblLayDx.Content = lblLayDx_C
        frmC.lblLayDx.Visibility = lblLayDx_V
        frmC.lblLaySx.Content = lblLaySx_C
        frmC.lblLaySx.Visibility = lblLaySx_V
        frmC.lblMessVarie.Content = lblMessVarie_C
        frmC.lblMessVarie.Visibility = lblMessVarie_V
        frmC.cmdToLeft.IsEnabled = cmdToLeft_E
        frmC.cmdToRight.IsEnabled = cmdToRight_E
      Case 3, 4
        ' Types 3 and 4 hand all display work to the panel's Lav.ShowToolMessage. They pass the
        ' result of hc.clone instead of applying any of the tool, blade or head fields copied
        ' above.
        frmC.Lav.ShowToolMessage(hc.clone, True)
      Case 8
        frmC.cmdStop.Visibility = cmdStop_V
        frmC.cmdStopFP.Visibility = cmdStopFP_V
        frmC.lblMessVarie.Content = lblMessVarie_C
        frmC.lblMessVarie.Visibility = lblMessVarie_V
    End Select
    ' This runs for every Type, including ones that no case matched, so events are pumped after
    ' each call to Show.
    Connection.DoEvents(frmC.Dispatcher)
  End Sub
End Class
