' Polls the machine controller on each timer tick while the tab at index 1 is selected, and turns
' the replies into the status lamp colour, reset button visibility, manual/automatic label and
' emergency cause text. timerTick picks one of two query paths by Utility.ControlloBy: one path
' sends "%81 Q0" and reads the numeric reply as a bit mask, and the other sends Chr(4) and Chr(18)
' and searches the reply text for cause codes and per-axis register bits. After the status it
' calls LeggiIngressi, LeggiSensori, leggiUscite, LeggiQuote and ConfermaUscite in that order,
' flips the data lamp colour and restarts the timer. Option Compare Text makes plain string
' comparisons in this file, such as the "0" test, ignore case.
Option Compare Text

Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Text

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

    Private Sub timerTick()
        ' The timer is stopped at entry and started again only at the end of a completed tick, so
        ' ticks never overlap. If the tab is not at index 1, or RisultatoConnessione is not 1, the
        ' method leaves with the timer stopped and polling halts until other code starts it again.
        tmrMachineStatus.Stop()
        If tabControlMain.SelectedIndex <> 1 Then
            tmrMachineStatus.Stop()
            Exit Sub
        End If
        If Utility.RisultatoConnessione = 1 Then
            ' In this mode the status comes from one "%81 Q0" request. The manual/automatic label
            ' is hidden because only the other path fills it.
            If Utility.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.PLCBYCODE Then
                lblVManual.Visibility = Windows.Visibility.Hidden

                Dim STRConvert As String
                Utility.PlcRetVal = Utility.CallTxCnc("%81 Q0", Utility.PlcResponse)
                ' "$" characters are removed before the reply is compared or parsed. A reply of
                ' exactly "0" then counts as no emergency.
                Utility.PlcResponse = Utility.PlcResponse.Replace("$", "")
                STRConvert = ""
                If Utility.PlcResponse.ToString = "0" Then
                    lblVStatus.Content = Lingua.MLingua(8, "OK ")
                    ElliStatus.Fill = New SolidColorBrush(Colors.LimeGreen)
                    cmdReset.Visibility = Windows.Visibility.Hidden
                Else
                    STRConvert = ""
                    Dim MACCHNO As Long
                    ' The response is read as a number up to the first "-" and used as a bit mask.
                    ' A non-numeric value there makes CLng throw, and MACCHNO then falls back
                    ' to 0, so no cause is decoded.
                    Try
                        MACCHNO = CLng(Utility.PlcResponse.ToString.Split("-"c)(0))
                    Catch ex As Exception
                        MACCHNO = 0
                    End Try
                    ' The bits are tested in a fixed priority and the first match wins, so only
                    ' one cause is shown. For example, a mask of &H2800000 has both the &H800000
                    ' and &H2000000 bits set and shows "THERMAL SWITCH", never "EMERGENCY BUTTON".
                    If (MACCHNO And &H800000L) <> 0L Then
                        STRConvert = "THERMAL SWITCH"
                    ElseIf (MACCHNO And &H1000000L) <> 0L Then
                        STRConvert = "AIR EMERGENCY"
                    ElseIf (MACCHNO And &H2000000L) <> 0L Then
                        STRConvert = "EMERGENCY BUTTON"
                    ElseIf (MACCHNO And &H4000000L) <> 0L Then
                        STRConvert = "POWER ON"
                    ElseIf (MACCHNO And &H100000L) <> 0L Then
                        STRConvert = "SQ6"
                    ElseIf (MACCHNO And &H200000L) <> 0L Then
                        STRConvert = "SQ7"
                    ElseIf (MACCHNO And 1L) <> 0L Then
                        STRConvert = "X CARD"
                    ElseIf (MACCHNO And &H2L) <> 0L Then
                        STRConvert = "Y CARD"
                    ElseIf (MACCHNO And 3L Or MACCHNO And 4L) <> 0L Then
                        STRConvert = "Z CARD"
                    Else
                        STRConvert = ""
                    End If
                    ' The label joins the localized emergency word, the cleaned reply with CR/LF
                    ' removed, and the decoded cause. The emergency is still shown when the cause
                    ' text is empty.
                    lblVStatus.Content = (Lingua.MLingua(7, "EMERGENCY ") & " " + Utility.PlcResponse.ToString.Replace(vbCrLf, "") & " " & STRConvert.Replace(vbCrLf, ""))
                    ElliStatus.Fill = New SolidColorBrush(Colors.Red)
                    cmdReset.Visibility = Windows.Visibility.Visible
                End If

            Else
                ' The other path sends Chr(4) and reads AP from the characters between the first
                ' character of the reply and the first "X". InStr is 1-based, so an "X" at
                ' position 4 gives Substring(1, 2). For a reply like "A12X...", AP = 12. With no
                ' "X", InStr returns 0 and the length becomes -2, so Substring throws and AP stays
                ' 0. An "X" at position 1 also throws.
                Utility.PlcRetVal = Utility.CallTxCnc(Chr(4), Utility.PlcResponse)
                Dim AP As Long
                AP = 0
                Try
                    AP = CLng(Utility.PlcResponse.ToString.Substring(1, InStr(Utility.PlcResponse.ToString, "X", CompareMethod.Text) - 2))
                Catch ex As Exception
                    AP = 0
                End Try

                ' The mode label depends only on whether the same Chr(4) reply contains an
                ' underscore: with one it reads Manual, without one Automatic.
                If Utility.PlcResponse.ToString.Contains("_") Then
                    lblVManual.Content = Lingua.MLingua(9, "Manual")
                Else
                    lblVManual.Content = Lingua.MLingua(10, "Automatic")
                End If

                ' Masking with -1 keeps every bit, so this test is simply AP <> 0. Any nonzero
                ' value is treated as an emergency, and a value that failed to parse is reported
                ' as OK.
                If (AP And -1L) <> 0L Then
                    Dim Ritorno As New StringBuilder(200)
                    Dim StringToReturn As New StringBuilder(200)
                    Dim STRConvert As String
                    ' Two more queries are sent for the emergency details. The Chr(18) reply is
                    ' searched for cause codes, and a fresh Chr(4) reply supplies the per-axis
                    ' register values below.
                    Utility.CallTxCnc(Chr(18), Ritorno)
                    Utility.CallTxCnc(Chr(4), StringToReturn)
                    STRConvert = ""
                    ' The InStr checks ignore case, and the first code found wins. f51 and f52 map
                    ' to different SQ names depending on whether the machine has two heads. For
                    ' example, "?0-f52" gives "SQ8" with two heads and "SQ6" otherwise.
                    If (InStr(Ritorno.ToString, "?0-f51", CompareMethod.Text)) <> 0 Then
                        If Utility.macchina.HeadsNumber = 2 Then
                            STRConvert = "SQ6"
                        Else
                            STRConvert = "SQ7"
                        End If

                    ElseIf (InStr(Ritorno.ToString, "?0-f52", CompareMethod.Text)) <> 0 Then
                        If Utility.macchina.HeadsNumber = 2 Then
                            STRConvert = "SQ8"
                        Else
                            STRConvert = "SQ6"
                        End If

                    ElseIf (InStr(Ritorno.ToString, "?0-f53", CompareMethod.Text)) <> 0 Then
                        STRConvert = "SQ7"
                    ElseIf (InStr(Ritorno.ToString, "?0-f54", CompareMethod.Text)) <> 0 Then
                        STRConvert = "SQ9"
                    ElseIf (InStr(Ritorno.ToString, "?0-f55", CompareMethod.Text)) <> 0 Then
                        STRConvert = "SQ10"
                    ElseIf (InStr(Ritorno.ToString, "?0-f56", CompareMethod.Text)) <> 0 Then
                        STRConvert = "TERMIC"
                    Else
                        ' With no known code, the 4 bit of the value ValoreRegistro returns for
                        ' each of X, Y and Z decides the cause. If all three axes have that bit
                        ' set, the raw Chr(18) reply is shown instead of a card name. Otherwise
                        ' the first axis with the bit set, in X, Y, Z order, is named. If none has
                        ' it, the raw reply is shown.
                        If (ValoreRegistro("X", StringToReturn.ToString) And 4L) <> 0L AndAlso (ValoreRegistro("Y", StringToReturn.ToString) And 4L) <> 0L AndAlso (ValoreRegistro("Z", StringToReturn.ToString) And 4L) <> 0L Then
                            STRConvert = " " + Ritorno.ToString
                        ElseIf (ValoreRegistro("X", StringToReturn.ToString) And 4L) <> 0L Then
                            STRConvert = "X CARD"
                        ElseIf (ValoreRegistro("Y", StringToReturn.ToString) And 4L) <> 0L Then
                            STRConvert = "Y CARD"
                        ElseIf (ValoreRegistro("Z", StringToReturn.ToString) And 4L) <> 0L Then
                            STRConvert = "Z CARD"
                        Else
                            STRConvert = " " + Ritorno.ToString
                        End If

                    End If
                    ' This emergency text has the same layout as the other path, but the reply
                    ' shown is the first Chr(4) reply held in PlcResponse, not the second Chr(4)
                    ' reply or the Chr(18) one.
                    lblVStatus.Content = (Lingua.MLingua(7, "EMERGENCY ") & " " + Utility.PlcResponse.ToString.Replace(vbCrLf, "") & " " & STRConvert.Replace(vbCrLf, ""))
                    ElliStatus.Fill = New SolidColorBrush(Colors.Red)
                    cmdReset.Visibility = Windows.Visibility.Visible
                Else
                    lblVStatus.Content = Lingua.MLingua(8, "OK ")
                    ElliStatus.Fill = New SolidColorBrush(Colors.LimeGreen)
                    cmdReset.Visibility = Windows.Visibility.Hidden
                End If
            End If
            ' The dispatcher is given a turn after the status update, before the slower refresh of
            ' inputs, sensors, outputs and positions.
            DoEvents(Me.Dispatcher)

            LeggiIngressi()
            LeggiSensori()
            leggiUscite()
            LeggiQuote()
            ConfermaUscite()
            ' elliData.Tag holds a 0/1 toggle, so the lamp switches between yellow and orange on
            ' every tick that completes. A lamp that stops changing means ticks have stopped
            ' reaching this point.
            If elliData.Tag = 0 Then
                elliData.Tag = 1
                elliData.Fill = New SolidColorBrush(Colors.Yellow)
            Else
                elliData.Tag = 0
                elliData.Fill = New SolidColorBrush(Colors.Orange)
            End If

            ' The timer is restarted only here, at the end of the connected branch.
            tmrMachineStatus.Start()

        End If
    End Sub
    ''' <summary>
    ''' Each input index lights its ellipse bright green and shows 1 when set, and dark green with 0
    ''' when clear, for the inputs 0 to 31.
    ''' </summary>
    Private Sub LeggiIngressi()
        ' Each block reads one input through Ingresso and writes both the lamp colour and a
        ' numeric 0/1 label, so the two always agree. After each of inputs 0 to 25 the dispatcher
        ' is given a turn, which lets the lamps update while the method is still running.
        If Ingresso(0) Then
            Ellipse0.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV0.Content = 1
        Else
            Ellipse0.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV0.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(1) Then
            Ellipse1.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV1.Content = 1
        Else
            Ellipse1.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV1.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(2) Then
            Ellipse2.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV2.Content = 1
        Else
            Ellipse2.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV2.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(3) Then
            Ellipse3.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV3.Content = 1
        Else
            Ellipse3.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV3.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(4) Then
            Ellipse4.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV4.Content = 1
        Else
            Ellipse4.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV4.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(5) Then
            Ellipse5.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV5.Content = 1
        Else
            Ellipse5.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV5.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(6) Then
            Ellipse6.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV6.Content = 1
        Else
            Ellipse6.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV6.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(7) Then
            Ellipse7.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV7.Content = 1
        Else
            Ellipse7.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV7.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(8) Then
            Ellipse8.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV8.Content = 1
        Else
            Ellipse8.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV8.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(9) Then
            Ellipse9.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV9.Content = 1
        Else
            Ellipse9.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV9.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(10) Then
            Ellipse10.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV10.Content = 1
        Else
            Ellipse10.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV10.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(11) Then
            Ellipse11.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV11.Content = 1
        Else
            Ellipse11.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV11.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(12) Then
            Ellipse12.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV12.Content = 1
        Else
            Ellipse12.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV12.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(13) Then
            Ellipse13.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV13.Content = 1
        Else
            Ellipse13.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV13.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(14) Then
            Ellipse14.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV14.Content = 1
        Else
            Ellipse14.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV14.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(15) Then
            Ellipse15.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV15.Content = 1
        Else
            Ellipse15.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV15.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(16) Then
            Ellipse16.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV16.Content = 1
        Else
            Ellipse16.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV16.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(17) Then
            Ellipse17.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV17.Content = 1
        Else
            Ellipse17.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV17.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(18) Then
            Ellipse18.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV18.Content = 1
        Else
            Ellipse18.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV18.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(19) Then
            Ellipse19.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV19.Content = 1
        Else
            Ellipse19.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV19.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(20) Then
            Ellipse20.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV20.Content = 1
        Else
            Ellipse20.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV20.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(21) Then
            Ellipse21.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV21.Content = 1
        Else
            Ellipse21.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV21.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(22) Then
            Ellipse22.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV22.Content = 1
        Else
            Ellipse22.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV22.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(23) Then
            Ellipse23.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV23.Content = 1
        Else
            Ellipse23.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV23.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(24) Then
            Ellipse24.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV24.Content = 1
        Else
            Ellipse24.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV24.Content = 0
        End If
        DoEvents(Me.Dispatcher)
        If Ingresso(25) Then
            Ellipse25.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV25.Content = 1
        Else
            Ellipse25.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV25.Content = 0
        End If
        ' Inputs 26 to 31 are painted without a dispatcher call between them. Their changes show
        ' together after the final call at the end of the method.
        If Ingresso(26) Then
            Ellipse26.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV26.Content = 1
        Else
            Ellipse26.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV26.Content = 0
        End If
        If Ingresso(27) Then
            Ellipse27.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV27.Content = 1
        Else
            Ellipse27.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV27.Content = 0
        End If
        If Ingresso(28) Then
            Ellipse28.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV28.Content = 1
        Else
            Ellipse28.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV28.Content = 0
        End If

        If Ingresso(29) Then
            Ellipse29.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV29.Content = 1
        Else
            Ellipse29.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV29.Content = 0
        End If
        If Ingresso(30) Then
            Ellipse30.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV30.Content = 1
        Else
            Ellipse30.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV30.Content = 0
        End If
        If Ingresso(31) Then
            Ellipse31.Fill = New SolidColorBrush(Colors.LimeGreen)
            lblINV31.Content = 1
        Else
            Ellipse31.Fill = New SolidColorBrush(Colors.DarkGreen)
            lblINV31.Content = 0
        End If
        DoEvents(Me.Dispatcher)
    End Sub

End Class
