' Drives the machine's numeric controller by reading the current XY position, sending rapid G0
' moves held inside the machine's travel, parking the head, and reading an identifier string from
' the controller. Position, move and park commands go through CallTxCnc. CallTxCnc and
' CallTxCncNoEme first swap a "VVC" command for its mapped ISO text, then pick the BELDENO or the
' other transport by Controlloby. On BELDENO, CallTxCnc turns an error flag in the return code
' into a CNCException by decoding a status query. Both send nothing and return 0 while
' RisultatoConnessione is 0.
Imports System.Printing
Imports System.Text
Imports System.Windows
Imports System.Windows.Markup
Imports System.Xaml
Imports System.Windows.Media.Effects

Imports ImageCut.VariabiliGlobali
Imports ImageCut.FunzioniGeneriche
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioWDLL
Imports VStudioWDLL.Connection
Imports dorvoNix.beldenoISOClass
Imports ICCommand


Module FunzioniMacchina

    Public Function MachinePosition(Optional ByVal LeggiSempre As Boolean = False) As Point
        Dim ly, indiceX As Integer

        ' Point is a structure, so Return Nothing yields (0,0), and a caller cannot tell a skipped
        ' read from the origin.
        If letturaInCorso = False And LeggiSempre = False Then Return Nothing

        Dim bufShowPos As New StringBuilder(200)
        ' The query is followed by ChrW(23), and both replies accumulate in the same buffer that
        ' is parsed below.
        CallTxCnc("@71X3Y3" & vbCr, bufShowPos)
        CallTxCnc(ChrW(23), bufShowPos)

        ' Both indices are 1-based positions for Mid. X is read from position 2 up to just before
        ' "Y", and Y from just after "Y" up to just before "Z". For "X12.5Y30Z…", ly=6 gives
        ' Mid(s,2,4)="12.5" and indiceX=9 gives Mid(s,7,2)="30".
        indiceX = bufShowPos.ToString.IndexOf("Z") + 1
        ly = bufShowPos.ToString.IndexOf("Y") + 1
        ' A reply with no "Y" (ly=0), or one starting with "Y" (ly=1), has no X field to read.
        If ly < 2 Then Return Nothing
        Dim px As Double = ConvertUM("mm", Val(Mid(bufShowPos.ToString, 2, ly - 2)))
        Dim py As Double = ConvertUM("mm", Val(Mid(bufShowPos.ToString, ly + 1, indiceX - ly - 1)))

        Return New Point(px, py)

    End Function

    Public Sub GoToPosition(ByVal pos As Point, Optional ByVal Z As Double = -10000)
        Dim bufGotoPos As New StringBuilder(200)
        Dim mch As New MachineModel(True)

        ' pos is passed by value, so clamping changes only the local copy. X and Y are raised to
        ' at least one unit above the negated part zero. For example, with ZeroPezzo.X=3, a target
        ' X of -5 becomes -2. Only Y also has an upper bound, the table height plus its extra
        ' upper travel.
        If pos.X < -mch.ZeroPezzo.X + 1 Then pos.X = -mch.ZeroPezzo.X + 1
        If pos.Y < -mch.ZeroPezzo.Y + 1 Then pos.Y = -mch.ZeroPezzo.Y + 1
        If pos.Y > (mch.Dimensione.Height + mch.ExtraCorsaSuperiore) Then pos.Y = (mch.Dimensione.Height + mch.ExtraCorsaSuperiore)

        ' -10000 is the "no Z" sentinel. With it the Z word is left out, so only X and Y are
        ' commanded.
        If Z = -10000 Then
            ' Str always formats with a period as the decimal separator and puts a leading space
            ' before non-negative numbers, which Trim removes. The feed is the search speed scaled
            ' by the global speed multiplier.
            CallTxCnc("G0" & " X" & Str(pos.X).Trim & " Y" & Str(pos.Y).Trim & " F" & CStr(ICSetting.SearchSpeedNext * MoltiplicatoreVelocità) & vbCr, bufGotoPos)
        Else
            CallTxCnc("G0" & " X" & Str(pos.X).Trim & " Y" & Str(pos.Y).Trim & " Z" & Str(Z).Trim & " F" & CStr(ICSetting.SearchSpeedNext * MoltiplicatoreVelocità) & vbCr, bufGotoPos)
        End If
    End Sub

    Public Sub WaitEndOfPositioning()
        AttendiFineIstruzioni()
    End Sub

    ''' <summary>
    ''' Sends a command to the controller and returns its code; 0 without sending anything when not
    ''' connected. On BELDENO, a return code with bit 16 set makes this query the controller status
    ''' and throw a CNCException. Otherwise rc is returned unchanged.
    ''' </summary>
    Public Function CallTxCnc(ByVal Comando As String, ByRef Risposta As StringBuilder) As Long

        If RisultatoConnessione = 0 Then Return 0

        ' Only an exact match of the whole command against a VVC entry in the machine model's mask
        ' list is replaced by its ISO command. A VVC command with no match is sent unchanged.
        Dim VVCFind = Comando
        If VVCFind.StartsWith("VVC") Then
            Dim mch As New MachineModel(True)
            Dim res As Long = mch.VirtualSelnovelCommandMask.FindIndex(Function(p) p.VVC = VVCFind)
            If (res >= 0) Then Comando = mch.VirtualSelnovelCommandMask(res).ISOCommand
        End If


        If Controlloby = PLCBYCODE.BELDENO Then

            Dim rc As Long = inTxCnc(Comando, Risposta)

            ' The status query writes into its own buffer, so the reply to the original command in
            ' Risposta is kept. A throw happens only when the reply splits on "-" into at least
            ' two parts and the first is numeric. Otherwise rc is returned even though the flag is
            ' set.
            If CBool(rc And &H10000L) Then

                ' eventuale recupero asse in emergenza
                Dim sb0 As New StringBuilder(200)
                Dim rc2 As Long = inTxCnc("%81 Q0", sb0)
                sb0 = sb0.Replace("$", "")

                Dim s() As String = sb0.ToString.Split("-")
                If s.Count >= 2 Then
                    If IsNumeric(s(0)) Then
                        Dim stat As ULong = CULng(s(0))

                        ' A nonzero first field is a bit set. Bits are tested in the order
                        ' written, and the first set bit chooses the code, so bit 23 wins over bit
                        ' 0 when both are set. Bits 2 and 3 share one code, and a value with none
                        ' of the listed bits still throws -103.
                        If stat <> 0 Then

                            If CBool((stat >> 23) And 1) Then Throw New CNCException(1015, sb0.ToString) 'move disk
                            If CBool((stat >> 31) And 1) Then Throw New CNCException(5000, sb0.ToString) 'HasHardwareError
                            If CBool((stat >> 32) And 1) Then Throw New CNCException(5001, sb0.ToString) 'HasOverCorrectionError
                            If CBool((stat >> 34) And 1) Then Throw New CNCException(1019, sb0.ToString) 'HasPencilDeviceError
                            If CBool((stat >> 35) And 1) Then Throw New CNCException(1021, sb0.ToString) 'HasDragToolDeviceError

                            If CBool((stat >> 24) And 1) Then Throw New CNCException(1016, sb0.ToString) 'HasTrasparentError 
                            If CBool((stat >> 25) And 1) Then Throw New CNCException(1017, sb0.ToString) 'HasNotEnemyError 
                            If CBool((stat >> 26) And 1) Then Throw New CNCException(1018, sb0.ToString) 'HasComControlError

                            If CBool((stat >> 20) And 1) Then Throw New CNCException(1003, sb0.ToString) 'HasAxeInMovement 
                            If CBool((stat >> 21) And 1) Then Throw New CNCException(1013, sb0.ToString) 'HasErrorOnOutput

                            If CBool((stat >> 16) And 1) Then Throw New CNCException(-10007, sb0.ToString) 'SCARICO POSTERIORE ERRORE
                            If CBool((stat >> 17) And 1) Then Throw New CNCException(-10007, sb0.ToString) 'SCARICO ANTERIORE ERRORE

                            If CBool((stat >> 0) And 1) Then Throw New CNCException(1010, sb0.ToString) 'MOTOR ERR X
                            If CBool((stat >> 1) And 1) Then Throw New CNCException(1011, sb0.ToString) 'MOTOR ERR Y
                            If CBool((stat >> 2) And 1) Or CBool((stat >> 3) And 1) Then Throw New CNCException(1012, sb0.ToString) 'MOTOR ERR Z TESTA ERR Z INDUTTANZA

                            If CBool((stat >> 22) And 1) Then Throw New CNCException(1014, sb0.ToString) 'CUFFIA ERRORE GUASTA
                            If CBool((stat >> 63) And 1) Then Throw New CNCException(-103, sb0.ToString) 'Fermo tutto per errore generico

                            Throw New CNCException(-103, sb0.ToString)
                        Else

                            ' When the bit set is 0, the second field has the form "group/number".
                            ' Group 2 maps numbers 1 and 103. Group 3 maps numbers 10–21 to codes
                            ' 1024–1035, number plus 1014; "0-3/12" throws 1026. Anything else
                            ' throws -103.
                            Dim eme() As String = s(1).ToString.Split("/")
                            Dim de As ULong = CULng(eme(0)) 'numero errore differente
                            Dim d As ULong = CULng(eme(1)) 'numero errore
                            Select Case de
                                Case &H2 'ERRORE PLC

                                    Select Case d
                                        Case 1
                                            Throw New CNCException(2022, sb0.ToString)
                                        Case 103
                                            Throw New CNCException(2023, sb0.ToString)
                                        Case Else
                                            Throw New CNCException(-103, sb0.ToString)
                                    End Select


                                Case &H3 'ERRORE SOFT limiti

                                    Select Case d
                                        Case 10
                                            Throw New CNCException(1024, sb0.ToString)

                                        Case 11
                                            Throw New CNCException(1025, sb0.ToString)
                                        Case 12
                                            Throw New CNCException(1026, sb0.ToString)
                                        Case 13
                                            Throw New CNCException(1027, sb0.ToString)
                                        Case 14
                                            Throw New CNCException(1028, sb0.ToString)
                                        Case 15
                                            Throw New CNCException(1029, sb0.ToString)
                                        Case 16
                                            Throw New CNCException(1030, sb0.ToString)
                                        Case 17
                                            Throw New CNCException(1031, sb0.ToString)
                                        Case 18
                                            Throw New CNCException(1032, sb0.ToString)
                                        Case 19
                                            Throw New CNCException(1033, sb0.ToString)
                                        Case 20
                                            Throw New CNCException(1034, sb0.ToString)
                                        Case 21
                                            Throw New CNCException(1035, sb0.ToString)

                                        Case Else
                                            Throw New CNCException(-103, sb0.ToString) 'errore non identificato
                                    End Select

                                Case Else

                                    Throw New CNCException(-103, sb0.ToString) 'errore non identificato
                            End Select

                        End If

                    End If
                End If
            End If

            Return rc
        Else
            Return TxCnc(Comando, Risposta)
        End If

    End Function

    ''' <summary>
    ''' Does the same VVC translation and transport choice as CallTxCnc but never decodes the error
    ''' flag. The raw return code comes back even when bit 16 is set.
    ''' </summary>
    Public Function CallTxCncNoEme(ByVal Comando As String, ByRef Risposta As StringBuilder) As Long

        If RisultatoConnessione = 0 Then Return 0

        Dim VVCFind = Comando
        If VVCFind.StartsWith("VVC") Then
            Dim mch As New MachineModel(True)
            Dim res As Long = mch.VirtualSelnovelCommandMask.FindIndex(Function(p) p.VVC = VVCFind)
            If (res >= 0) Then Comando = mch.VirtualSelnovelCommandMask(res).ISOCommand
        End If

        If Controlloby = PLCBYCODE.BELDENO Then
            Return inTxCnc(Comando, Risposta)
        Else
            Return TxCnc(Comando, Risposta)
        End If
    End Function


    Public Sub MessageToWebCamApp(ByVal msg As String)

        ' The text goes to the pipe named "PipeServerCAM" prefixed with "MESSAGE;", so a message
        ' "ok" is sent as "MESSAGE;ok".
        VariabiliGlobali.frmI.PipeMessageToServer("PipeServerCAM", "MESSAGE" + ";" + msg)

    End Sub

#Region "Park Position"
    Public Sub GoToParkPosition()
        Dim mch As New MachineModel(True)

        ' Each spot is a point on the table, lowered with Z=0. Front is Y=3, the middle row is Y =
        ' 60% of height + 5, and back is Y = height - 20. Centre columns use X = width/2 + 5. For
        ' a 1000×500 table, Center goes to (505,305). GoToPosition's clamps still apply, and an
        ' enum value not listed causes no move.
        Select Case mch.ParkPosition
            Case ParkPos.FrontLeft
                GoToPosition(New Point(0, 3), 0)

            Case ParkPos.FrontCenter
                GoToPosition(New Point(mch.Dimensione.Width / 2 + 5, 3), 0)

            Case ParkPos.FrontRight
                GoToPosition(New Point(mch.Dimensione.Width, 3), 0)

            Case ParkPos.CenterLeft
                GoToPosition(New Point(0, mch.Dimensione.Height * 60 / 100 + 5), 0)
            Case ParkPos.Center
                GoToPosition(New Point(mch.Dimensione.Width / 2 + 5, mch.Dimensione.Height * 60 / 100 + 5), 0)
            Case ParkPos.CenterRight
                GoToPosition(New Point(mch.Dimensione.Width, mch.Dimensione.Height * 60 / 100 + 5), 0)

            Case ParkPos.BackLeft
                GoToPosition(New Point(0, mch.Dimensione.Height - 20), 0)
            Case ParkPos.BackCenter
                GoToPosition(New Point(mch.Dimensione.Width / 2 + 5, mch.Dimensione.Height - 20), 0)
            Case ParkPos.BackRight
                GoToPosition(New Point(mch.Dimensione.Width, mch.Dimensione.Height - 20), 0)

        End Select
    End Sub
#End Region

    Public Function LeggiMatricola() As String
        ' The reply is read from the shared PlcRetVal and PlcResponse after OutCommand returns,
        ' not from a value passed back by the call.
        LavorazioneShared.OutCommand("%81 Q200", False)
        If PlcRetVal = 0 Then

            ' InStr is 1-based, so Left(s, pos-1) keeps the text before the marker. "." is
            ' searched across the whole reply and takes precedence, so "12345.0$" and "12345$"
            ' both give "12345".
            Dim posDollaro = InStr(PlcResponse.ToString(), "$")
            If posDollaro <> 0 Then

                Dim posPunto = InStr(PlcResponse.ToString(), ".")
                If posPunto <> 0 Then
                    Return Left(PlcResponse.ToString(), posPunto - 1)
                Else
                    Return Left(PlcResponse.ToString(), posDollaro - 1)
                End If

            End If
        Else

            ' A nonzero controller code yields the text "0", while a zero code with no "$" in the
            ' reply falls through to Nothing.
            Return "0"

        End If

        Return Nothing

    End Function

End Module
