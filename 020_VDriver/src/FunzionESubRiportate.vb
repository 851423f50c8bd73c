' Helpers that exchange commands with the controller through the shared PlcRetVal and PlcResponse
' state, run a statistics backup and record when it finished, convert lengths between units, and
' switch a camera light. The reading functions send a command, then read PlcResponse right after
' and cut it at a "$" or "." marker.
Option Explicit On
Imports dorvoNix
Imports VStudioWDLL
Imports VStudioClassFW4

Module FunzionESubRiportate
    Public Function LeggiMatricola() As String
        Try
            PlcRetVal = CallTxCnc("%81 Q200" & vbCr, PlcResponse)
            'Esegue la procedura di lettura della risposta
            Dim Pos As Integer = InStr(PlcResponse.ToString, "$")
            If Pos <> 0 Then
                Dim PosEnd As Integer = InStr(PlcResponse.ToString, ".")
                If PosEnd <> 0 Then
                    Return Left(PlcResponse.ToString, PosEnd - 1)
                Else
                    Return Left(PlcResponse.ToString, Pos - 1)
                End If
            Else
                Return "0"
            End If
        Catch ex As Exception
            Return "0"
        End Try
    End Function
    Public Function LeggiVersFWEstesa() As String
        Dim FWEstesa As New System.Text.StringBuilder(200)
        Dim ConvFW As Double
        ' On Smart001, on a nonzero PlcRetVal or with no "$" in the reply, nothing is returned, so
        ' the caller gets Nothing.
        If ControlloBy <> VStudioClass.EnumClass.PLCBYCODE.Smart001 Then
            OutCommand("%99", False)
            If PlcRetVal = 0 AndAlso InStr(PlcResponse.ToString, "$") <> 0 Then
                Dim Pos As String = InStr(PlcResponse.ToString, "$")
                ConvFW = CDbl(Pos)
                Return PlcResponse.ToString.Substring(0, CInt(ConvFW - 1))
            End If
        End If
    End Function
    Public Sub BackupStat()
        Try
            SincroBackup.CreateBackupStatistiche(VStudioClass.EnumClass.BackupMode.ModeAdvanced, Machine.Matricola, PathSettings)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub BackupStatFinished()
        Try
            ' The date is written as day/month/year without zero padding.
            IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\_statbkpdate.dat", Now.Day.ToString & "/" & Now.Month.ToString & "/" & Now.Year.ToString)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The result is rounded through Format with FormatString and parsed back; with ConvertFactor
    ''' 1, 2 inch gives 50.8. Unknown units return 0.
    ''' </summary>
    Public Function ConvertUM(ByVal UnitToConvert As String, ByVal Value As Double) As Double
        '==================================================================================================
        'DESCRIZIONE:
        '   Conversione tra unit di misura
        '==================================================================================================
        Select Case UnitToConvert.ToLower
            Case "inch"
                Return CDbl(Format((25.4 / VSettings.ConvertFactor) * Value, VSettings.FormatString))
            Case "mm"
                Return CDbl(Format((1 / VSettings.ConvertFactor) * Value, VSettings.FormatString))
            Case "cm", "Cm"
                Return CDbl(Format((10 / VSettings.ConvertFactor) * Value, VSettings.FormatString))
        End Select
    End Function
    Public Sub LuceTelecamera(ByVal Accesa As Boolean)
        'Funzione Accensione e spegnimento luce telecamera
        Try
            ' Commands go out only when LUCE_TELECAMERA is not -100, with G68 to switch on and G67
            ' to switch off.
            If Machine.LUCE_TELECAMERA <> -100 Then
                If Accesa Then
                    OutCommand("G68 P" & Machine.LUCE_TELECAMERA.ToString, False)
                Else
                    OutCommand("G67 P" & Machine.LUCE_TELECAMERA.ToString, False)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

End Module
