' Polls a serially connected PLC for a hexadecimal status word and shows its low seven bits on
' seven sensor indicators in the diagnostic window. The command is sent first, and the reply is
' then read from Utility.PlcResponse. Its last character is dropped and the rest is parsed as hex.
' Each bit sets one ellipse to LimeGreen with label 1, or DarkGreen with label 0.
Option Compare Text

Imports System.Management
Imports System.Windows.Threading
Imports VStudioClass
Imports System.ServiceModel
Imports System.Security.Cryptography
Imports System.Windows.Media

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

    Private Sub LeggiSensori()
        ' The method does nothing for non-serial or simulated PLCs, so the indicators keep
        ' whatever state they already had.
        If Utility.macchina.PLCBy = EnumClass.PLCBYCODE.Serial AndAlso Utility.macchina.PLCModel <> EnumClass.PLC.Simulated Then
            Utility.SendCommand("%81 Q219")
            Dim e As String
            ' An empty reply, or one that is blank after trimming, becomes "0", which turns all
            ' seven indicators off.
            If Utility.PlcResponse.Length = 0 Then
                e = CStr(0)
            Else
                ' The final character of the reply is removed before trimming, so only the
                ' characters before it are parsed.
                e = Utility.PlcResponse.ToString.Substring(0, Utility.PlcResponse.Length - 1).Trim
                If e = "" Then
                    e = CStr(0)
                End If
            End If
            ' Example: a reply of "2D" plus one trailing character gives 45 = 32+8+4+1, so S0, S2,
            ' S3 and S5 light up while S1, S4 and S6 stay dark.
            If (CLng("&H" & e) And 1L) <> 0L Then
                EllipseS0.Fill = New SolidColorBrush(Colors.LimeGreen)
                lblS0.Content = 1
            Else
                EllipseS0.Fill = New SolidColorBrush(Colors.DarkGreen)
                lblS0.Content = 0
            End If
            If (CLng("&H" & e) And 2L) <> 0L Then
                EllipseS1.Fill = New SolidColorBrush(Colors.LimeGreen)
                lblS1.Content = 1
            Else
                EllipseS1.Fill = New SolidColorBrush(Colors.DarkGreen)
                lblS1.Content = 0
            End If
            If (CLng("&H" & e) And 4L) <> 0L Then
                EllipseS2.Fill = New SolidColorBrush(Colors.LimeGreen)
                lblS2.Content = 1
            Else
                EllipseS2.Fill = New SolidColorBrush(Colors.DarkGreen)
                lblS2.Content = 0
            End If
            If (CLng("&H" & e) And 8L) <> 0L Then
                EllipseS3.Fill = New SolidColorBrush(Colors.LimeGreen)
                lblS3.Content = 1
            Else
                EllipseS3.Fill = New SolidColorBrush(Colors.DarkGreen)
                lblS3.Content = 0
            End If
            If (CLng("&H" & e) And 16L) <> 0L Then
                EllipseS4.Fill = New SolidColorBrush(Colors.LimeGreen)
                lblS4.Content = 1
            Else
                EllipseS4.Fill = New SolidColorBrush(Colors.DarkGreen)
                lblS4.Content = 0
            End If
            If (CLng("&H" & e) And 32L) <> 0L Then
                EllipseS5.Fill = New SolidColorBrush(Colors.LimeGreen)
                lblS5.Content = 1
            Else
                EllipseS5.Fill = New SolidColorBrush(Colors.DarkGreen)
                lblS5.Content = 0
            End If
            ' Bit 64 maps to S6, and any higher bits of the value are ignored.
            If (CLng("&H" & e) And 64L) <> 0L Then
                EllipseS6.Fill = New SolidColorBrush(Colors.LimeGreen)
                lblS6.Content = 1
            Else
                EllipseS6.Fill = New SolidColorBrush(Colors.DarkGreen)
                lblS6.Content = 0
            End If
        End If
    End Sub

End Class
