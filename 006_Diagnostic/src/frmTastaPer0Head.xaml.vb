' Runs a measurement through TastaTastatore for head 1 or 2 and shows the result. Ticking the
' offset checkbox unlocks the head choice, the tool picker and the measure button. The tool code
' kept in ToolC goes both to the measurement and back to the picker. On closing, CNC commands are
' sent for whichever head is checked.
Option Compare Text

Imports System.Math
Imports System.ComponentModel

Partial Public Class frmTastaPer0Head
    ''' <summary>
    ''' Holds the tool code picked in the tool dialog; it is empty until a tool is chosen.
    ''' </summary>
    Dim ToolC As String = ""
    Private Sub cmdTasta_Click(sender As Object, e As RoutedEventArgs) Handles cmdTasta.Click
        Dim MyMacch As New VStudioClass.MachineModel(True)
        Dim ris As Double
        txtValue.Text = "..."
        ' Disables both buttons while the call runs, so a second measurement can't be started and
        ' the close button can't be used mid-call.
        cmdClose.IsEnabled = False
        cmdTasta.IsEnabled = False
        ris = TastaTastatore(IIf(rbH1.IsChecked = True, 1, 2), Me, ToolC)
        ' A positive result is multiplied by 10 and OffsetTastatore is subtracted: 12.345 with
        ' offset 3 shows 120.45. Zero or a negative value is shown as an emergency code.
        If ris > 0 Then
            txtValue.Text = Format((ris * 10) - MyMacch.OffsetTastatore, "0.00")
        Else
            txtValue.Text = "EMERGENCY " & ris.ToString
        End If
        cmdClose.IsEnabled = True
        cmdTasta.IsEnabled = True
    End Sub

    Private Sub frmTastaPer0Head_Closed(sender As Object, e As EventArgs) Handles Me.Closed

    End Sub

    ''' <summary>
    ''' Every close sends the lowering programs for the checked head, then a G0 move of that head's
    ''' axis to 0 (V for head 1, U for head 2).
    ''' </summary>
    Private Sub frmTastaPer0Head_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If rbH1.IsChecked Then
            CallTxCnc("G67 P" & macchina.ABBASSA_LAMA.ToString & vbCr, PlcResponse)
            CallTxCnc("G67 P" & macchina.ABBASSA_TESTA.ToString & vbCr, PlcResponse)
            CallTxCnc("G0 V0" & vbCr, PlcResponse)
        Else
            CallTxCnc("G67 P" & macchina.ABBASSA_LAMA_2.ToString & vbCr, PlcResponse)
            CallTxCnc("G67 P" & macchina.ABBASSA_TESTA_2.ToString & vbCr, PlcResponse)
            CallTxCnc("G0 U0" & vbCr, PlcResponse)
        End If
    End Sub

    Private Sub frmTastaPer0Pezzo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub chkOffset_Checked(sender As Object, e As RoutedEventArgs) Handles chkOffset.Checked, chkOffset.Unchecked
        ' One handler serves both check and uncheck, so the four controls always follow the
        ' checkbox state.
        If (sender.ischecked) = True Then
            rbH1.IsEnabled = True
            rbH2.IsEnabled = True
            cmdTasta.IsEnabled = True
            cmdL1.IsEnabled = True
        Else
            rbH1.IsEnabled = False
            rbH2.IsEnabled = False
            cmdTasta.IsEnabled = False
            cmdL1.IsEnabled = False
        End If
    End Sub

    Private Sub cmdL1_Click(sender As Object, e As RoutedEventArgs) Handles cmdL1.Click
        Dim F As New SceltaToolDet
        F.AllowNoAccessoriesSelect = False
        ' The picker receives the current tool as its previous choice; an empty ChosenCode leaves
        ' the label and ToolC unchanged.
        F.OldTool = ToolC
        F.ShowDialog()
        If F.ChosenCode <> "" Then
            lblTool.Content = F.ChosenCode
            ToolC = F.ChosenCode
        End If
    End Sub
End Class
