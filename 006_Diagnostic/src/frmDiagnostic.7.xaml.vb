' Diagnostic window code that exchanges text commands with the controller through CallTxCnc, which
' puts the reply in the shared PlcResponse and the status in PlcRetVal. Queries use the "%51" and
' "%81" prefixes, and each answer is parsed by finding separator characters in the reply. An
' advanced tab opens after a key chord and a password and shows enable states that AggiornaStati
' reads. Each toggle button picks the value to write from the label text AggiornaStati set, then
' calls AggiornaStati again so the labels follow the controller. Two controller families are
' handled, and the branch taken changes which variables are read and which buttons stay usable.
Option Compare Text
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

    ''' <summary>
    ''' Reads two X/Y values and two counts from the reply to "%51 XYZ". The values go into the text
    ''' boxes, and the counts are kept in GiriX and GiriY for cmdScriviMSR_Click to send back.
    ''' Worked trace: the reply "X12.5,3Y7.25,1Z..." puts "12.50" in txtMSRX and 3 in GiriX, then
    ''' "7.25" in txtMSRY and 1 in GiriY.
    ''' </summary>
    Private Sub cmdLeggiMSR_Click(sender As Object, e As RoutedEventArgs) Handles cmdLeggiMSR.Click

        Dim TmpStr As String
        Dim TmpLen As Integer
        Dim kk As Integer


        PlcRetVal = CallTxCnc("%51 XYZ" + vbCr, PlcResponse)
        ' A failed command leaves the boxes as they were, as the axis speeds do.
        If PlcRetVal <> 0 Then Exit Sub
        TmpStr = PlcResponse.ToString
        ' The first comma ends the X value. Mid from position 2 skips the leading axis letter, so
        ' the value spans TmpLen - 2 characters; in the example the comma at 6 gives Mid(TmpStr,
        ' 2, 4), which is "12.5".
        TmpLen = InStr(TmpStr, ",", vbTextCompare)
        txtMSRX.Text = Format(Val(Mid(TmpStr, 2, TmpLen - 2)), "0.00")

        kk = InStr(TmpStr, "Y", vbTextCompare)
        ' The count sits between the comma and the "Y". In the example the comma at 6 and the Y at
        ' 8 give Mid(TmpStr, 7, 1), which is "3".
        GiriX = Val(Mid(TmpStr, TmpLen + 1, kk - (TmpLen + 1)))

        TmpLen = kk
        ' Cutting the string at the "Y" lets the same comma-based parsing run again for the Y
        ' pair, with positions now counted from that "Y".
        TmpStr = Mid(TmpStr, TmpLen)
        TmpLen = InStr(TmpStr, ",", vbTextCompare)
        txtMSRY.Text = Format(Val(Mid(TmpStr, 2, TmpLen - 2)), "0.00")

        kk = InStr(TmpStr, "Z", vbTextCompare)
        GiriY = Val(Mid(TmpStr, TmpLen + 1, kk - (TmpLen + 1)))

        ' "&2" is sent after the read, as cmdScriviMSR_Click also does before and after its write.
        ' Its reply and status are not checked.
        PlcRetVal = CallTxCnc("&2" + vbCr, PlcResponse)

    End Sub

    ''' <summary>
    ''' Writes the edited values and the stored counts in the same layout that cmdLeggiMSR_Click
    ''' reads. It relies on an earlier read having set GiriX and GiriY.
    ''' </summary>
    Private Sub cmdScriviMSR_Click(sender As Object, e As RoutedEventArgs) Handles cmdScriviMSR.Click

        Dim PosX As Double
        Dim PosY As Double

        ' Format returns text, which is converted back into the Double, so the value is rounded to
        ' two decimals before it is sent.
        PosX = Format(CDbl(txtMSRX.Text), "0.00")
        PosY = Format(CDbl(txtMSRY.Text), "0.00")

        PlcRetVal = CallTxCnc("&2" + vbCr, PlcResponse)

        ' Builds "@51 X<value>,<count> Y<value>,<count>" followed by a carriage return. Trim drops
        ' the leading space that Str puts before non-negative numbers.
        PlcRetVal = CallTxCnc("@51 X" & Trim(Str(Format(PosX, "0.00"))) & "," & _
        Trim(Str(Format(GiriX, "0"))) & " Y" & Trim(Str(Format(PosY, "0.00"))) & "," & _
        Trim(Str(Format(GiriY, "0"))) & vbCr, PlcResponse)
        ' Salva anche le macro
        PlcRetVal = CallTxCnc("@99" + vbCr, PlcResponse)

        ' Replacing the values with "SAVED" shows that the write was sent; no reply status is
        ' checked.
        txtMSRX.Text = "SAVED"
        txtMSRY.Text = "SAVED"

        PlcRetVal = CallTxCnc("&2" + vbCr, PlcResponse)

    End Sub

    ''' <summary>
    ''' Returns the text of element E0[Row][Column] as read from the controller, or "0" when that
    ''' text can't be used, so callers can always pass the result to Val.
    ''' </summary>
    Public Function LeggiE0(ByVal Row As Integer, ByVal Column As Integer) As String
        Dim Index As Integer
        Dim ValueString As String
        'NON ESISTE PIU L'inizializzazione alla macro 0 
        PlcRetVal = CallTxCnc("%81 E0[" & Row & "][" & Column & "]" + vbCr, PlcResponse)
        ' The value ends at the first "$". When there is no "$", a "_" is taken as the end marker,
        ' and with neither the result is "0".
        Index = InStr(PlcResponse.ToString, "$", vbTextCompare)
        If Index = 0 Then Index = InStr(PlcResponse.ToString, "_", vbTextCompare)
        If Index Then
            ' Any reply containing "E-" gives "0", so a value printed in exponent notation with a
            ' negative exponent reads as zero.
            If PlcResponse.ToString.ToUpper.Contains("E-") Then
                LeggiE0 = "0"
            Else
                ValueString = Strings.Left(PlcResponse.ToString, Index - 1)
                If Not IsNumeric(ValueString) Then
                    ' A non-numeric prefix is logged together with the full reply to Sincro.log
                    ' under PathSettings before "0" is returned.
                    File.AppendAllText(PathSettings + "\Sincro.log", " SETTINGS Leggi E0 PLCRESPONSE " & PlcResponse.ToString & vbCrLf)
                    File.AppendAllText(PathSettings + "\Sincro.log", " SETTINGS Leggi E0 di " & ValueString & " Risultato " & IsNumeric(ValueString).ToString & vbCrLf)
                    LeggiE0 = "0"
                Else
                    LeggiE0 = Strings.Left(PlcResponse.ToString, Index - 1)
                End If

            End If
        Else
            LeggiE0 = "0"
        End If
    End Function

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' attiva / disattiva tabItemAdv
        Dim pwd As String
        ' Left Shift plus Left Ctrl plus A opens a password prompt. A matching password shows the
        ' advanced tab, refreshes its states and selects it.
        If Keyboard.IsKeyDown(Key.LeftShift) And Keyboard.IsKeyDown(Key.LeftCtrl) And e.Key = Key.A Then

            pwd = InputBox("PASSWORD:", "Insert password")
            If pwd = "1815" Then
                tabItemAdv.Visibility = Visibility.Visible
                AggiornaStati()
                tabControlMain.SelectedItem = tabItemAdv
            End If
            ' The key is marked handled whether or not the password matched, so the chord never
            ' reaches the focused control.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Fills the advanced tab from the controller. Each state is a label showing ON or OFF and a
    ''' button offering the opposite action. The toggle handlers read these labels to choose what to
    ''' write, so this must run before them and again after each change.
    ''' </summary>
    Private Sub AggiornaStati()

        Dim TmpStr As Long
        ' VERIFICA SE L'INTERFACCIA E' CON ROMA O CON TRENTO
        If ControlloBy = VStudioClass.EnumClass.PLCBYCODE.BYROMACONTROLLO Then

            cmdNOC.Visibility = Visibility.Hidden
            lblNOC.Visibility = Visibility.Hidden
            ' ABILITA VENTOSA

            PlcRetVal = CallTxCnc("%81 S3" + vbCr, PlcResponse)
            If PlcResponse.ToString.StartsWith("0") Then
                lblOnOffB.Foreground = New SolidColorBrush(Colors.Red)
                lblOnOffB.Content = "OFF"
                cmdOnOffB.Content = "Abilita / Enable"
                cmdOnOffB.Foreground = New SolidColorBrush(Colors.LightGreen)
            Else
                lblOnOffB.Foreground = New SolidColorBrush(Colors.LightGreen)
                lblOnOffB.Content = "ON"
                cmdOnOffB.Content = "Disbilita / Disable"
                cmdOnOffB.Foreground = New SolidColorBrush(Colors.Red)
            End If

            'ABILITA TAVOLA
            PlcRetVal = CallTxCnc("%81 S4" + vbCr, PlcResponse)
            If PlcResponse.ToString.StartsWith("0") Then
                lblOnOffT.Foreground = New SolidColorBrush(Colors.Red)
                lblOnOffT.Content = "OFF"
                cmdOnOffT.Content = "Abilita / Enable"
                cmdOnOffT.Foreground = New SolidColorBrush(Colors.LightGreen)
            Else
                lblOnOffT.Foreground = New SolidColorBrush(Colors.LightGreen)
                lblOnOffT.Content = "ON"
                cmdOnOffT.Content = "Disbilita / Disable"
                cmdOnOffT.Foreground = New SolidColorBrush(Colors.Red)
            End If

            'ABILITA H1
            PlcRetVal = CallTxCnc("%81 S1" + vbCr, PlcResponse)
            If PlcResponse.ToString.StartsWith("0") Then
                lblOnOffH1.Foreground = New SolidColorBrush(Colors.Red)
                lblOnOffH1.Content = "OFF"
                cmdOnOffH1.Content = "Abilita / Enable"
                cmdOnOffH1.Foreground = New SolidColorBrush(Colors.LightGreen)
            Else
                lblOnOffH1.Foreground = New SolidColorBrush(Colors.LightGreen)
                lblOnOffH1.Content = "ON"
                cmdOnOffH1.Content = "Disbilita / Disable"
                cmdOnOffH1.Foreground = New SolidColorBrush(Colors.Red)
            End If
            'ABILITA H2
            PlcRetVal = CallTxCnc("%81 S2" + vbCr, PlcResponse)
            If PlcResponse.ToString.StartsWith("0") Then
                lblOnOffH2.Foreground = New SolidColorBrush(Colors.Red)
                lblOnOffH2.Content = "OFF"
                cmdOnOffH2.Content = "Abilita / Enable"
                cmdOnOffH2.Foreground = New SolidColorBrush(Colors.LightGreen)
            Else
                lblOnOffH2.Foreground = New SolidColorBrush(Colors.LightGreen)
                lblOnOffH2.Content = "ON"
                cmdOnOffH2.Content = "Disbilita / Disable"
                cmdOnOffH2.Foreground = New SolidColorBrush(Colors.Red)
            End If
            'ABILITA SISTEMA
            PlcRetVal = CallTxCnc("%81 S5" + vbCr, PlcResponse)
            If PlcResponse.ToString.StartsWith("0") Then
                lblOnOffSist.Foreground = New SolidColorBrush(Colors.Red)
                lblOnOffSist.Content = "OFF"
                cmdOnOffSist.Content = "Abilita / Enable"
                cmdOnOffSist.Foreground = New SolidColorBrush(Colors.LightGreen)
            Else
                lblOnOffSist.Foreground = New SolidColorBrush(Colors.LightGreen)
                lblOnOffSist.Content = "ON"
                cmdOnOffSist.Content = "Disbilita / Disable"
                cmdOnOffSist.Foreground = New SolidColorBrush(Colors.Red)
            End If

            'ABILITA CONTROLLO FRESA
            PlcRetVal = CallTxCnc("%81 S6" + vbCr, PlcResponse)
            If PlcResponse.ToString.StartsWith("0") Then
                lblOnOffFresa.Foreground = New SolidColorBrush(Colors.Red)
                lblOnOffFresa.Content = "OFF"
                cmdOnOffFresa.Content = "Abilita / Enable"
                cmdOnOffFresa.Foreground = New SolidColorBrush(Colors.LightGreen)
            Else
                lblOnOffFresa.Foreground = New SolidColorBrush(Colors.LightGreen)
                lblOnOffFresa.Content = "ON"
                cmdOnOffFresa.Content = "Disbilita / Disable"
                cmdOnOffFresa.Foreground = New SolidColorBrush(Colors.Red)
            End If

            'DOPPIA
            PlcRetVal = CallTxCnc("%81 S7" + vbCr, PlcResponse)
            If PlcResponse.ToString.StartsWith("0") Then
                lblDoppiaOnOff.Foreground = New SolidColorBrush(Colors.Red)
                lblDoppiaOnOff.Content = "OFF"
                cmdDoppia.Content = "Abilita / Enable"
                cmdDoppia.Foreground = New SolidColorBrush(Colors.LightGreen)
            Else
                lblDoppiaOnOff.Foreground = New SolidColorBrush(Colors.LightGreen)
                lblDoppiaOnOff.Content = "ON"
                cmdDoppia.Content = "Disbilita / Disable"
                cmdDoppia.Foreground = New SolidColorBrush(Colors.Red)
            End If

        Else
            ' With the other family, only the table state and the NO/NC setting come from the
            ' controller; the other rows show "---" in grey.
            lblOnOffB.Foreground = New SolidColorBrush(Colors.Gray)
            lblOnOffB.Content = "---"
            cmdOnOffB.Content = "---"
            cmdOnOffB.Foreground = New SolidColorBrush(Colors.Gray)
            cmdOnOffB.IsEnabled = False

            'TAVOLA OK
            PlcRetVal = CallTxCnc("%81 Q106" + vbCr, PlcResponse)
            ' The last character of the reply is dropped before CLng. Bit 0 of the number gives
            ' the table state and bit 1 gives NO/NC; for example, a value of 3 shows the table ON
            ' and "(NC)", with the button offering "Set NO".
            TmpStr = CLng(PlcResponse.ToString.Substring(0, PlcResponse.ToString.Length - 1))
            If CBool(TmpStr And 1) Then
                lblOnOffT.Foreground = New SolidColorBrush(Colors.LightGreen)
                lblOnOffT.Content = "ON"
                cmdOnOffT.Content = "Disbilita / Disable"
                cmdOnOffT.Foreground = New SolidColorBrush(Colors.Red)
            Else
                lblOnOffT.Foreground = New SolidColorBrush(Colors.Red)
                lblOnOffT.Content = "OFF"
                cmdOnOffT.Content = "Abilita / Enable"
                cmdOnOffT.Foreground = New SolidColorBrush(Colors.LightGreen)
            End If
            If CBool(TmpStr And 2) Then  ' NO
                lblNOC.Content = "(NC)"
                cmdNOC.Content = "Imposta NO / Set NO"
            Else
                lblNOC.Content = "(NO)"
                cmdNOC.Content = "Imposta NC / Set NC"
            End If


            lblOnOffH1.Foreground = New SolidColorBrush(Colors.Gray)
            lblOnOffH1.Content = "---"
            cmdOnOffH1.Content = "---"
            cmdOnOffH1.Foreground = New SolidColorBrush(Colors.Gray)
            cmdOnOffH1.IsEnabled = False

            lblOnOffH2.Foreground = New SolidColorBrush(Colors.Gray)
            lblOnOffH2.Content = "---"
            cmdOnOffH2.Content = "---"
            cmdOnOffH2.Foreground = New SolidColorBrush(Colors.Gray)
            cmdOnOffH2.IsEnabled = False

            lblOnOffSist.Foreground = New SolidColorBrush(Colors.Gray)
            lblOnOffSist.Content = "---"
            cmdOnOffSist.Content = "---"
            cmdOnOffSist.Foreground = New SolidColorBrush(Colors.Gray)

            lblDoppiaOnOff.Foreground = New SolidColorBrush(Colors.Gray)
            lblDoppiaOnOff.Content = "---"
            cmdDoppia.Content = "---"
            cmdDoppia.Foreground = New SolidColorBrush(Colors.Gray)

            lblOnOffFresa.Foreground = New SolidColorBrush(Colors.Gray)
            lblOnOffFresa.Content = "---"
            cmdOnOffFresa.Content = "---"
            cmdOnOffFresa.Foreground = New SolidColorBrush(Colors.Gray)
            cmdOnOffFresa.IsEnabled = False
        End If


    End Sub

    ''' <summary>
    ''' Toggles the feature read from S3. The branch is chosen by macchina.PLCBy, while
    ''' AggiornaStati chooses its branch by ControlloBy.
    ''' </summary>
    Private Sub cmdOnOffB_Click(sender As Object, e As RoutedEventArgs) Handles cmdOnOffB.Click

        'ABILITA VENTOSA/BRUCIATORE
        ' S3

        If macchina.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BYROMACONTROLLO Then


            If lblOnOffB.Content = "ON" Then
                PlcRetVal = CallTxCnc("&20 S3=0" + vbCr, PlcResponse)
            Else
                PlcRetVal = CallTxCnc("&20 S3=1" + vbCr, PlcResponse)
            End If
            ' A Delay gives the controller time to apply the write before AggiornaStati reads the
            ' states back.
            Delay(1)
            AggiornaStati()

        Else

            ' In this branch the whole Q106 value is written as 0 or 1, chosen from the first
            ' character of the reply, while cmdOnOffT_Click flips only bit 0. "@99,1" follows
            ' either write.
            PlcRetVal = CallTxCnc("%81 Q106" + vbCr, PlcResponse)
            If PlcResponse.ToString.StartsWith("1") Then
                PlcRetVal = CallTxCnc("Q106=0" + vbCr, PlcResponse)
                PlcRetVal = CallTxCnc("@99,1" + vbCr, PlcResponse)
            Else
                PlcRetVal = CallTxCnc("Q106=1" + vbCr, PlcResponse)
                PlcRetVal = CallTxCnc("@99,1" + vbCr, PlcResponse)
            End If

            Delay(1)
            AggiornaStati()
        End If

    End Sub

    ''' <summary>
    ''' The value written is the opposite of what the label shows, so the label must be current.
    ''' AggiornaStati refreshes it after the pause.
    ''' </summary>
    Private Sub cmdOnOffH1_Click(sender As Object, e As RoutedEventArgs) Handles cmdOnOffH1.Click
        'ABILITA H1
        ' S1
        If lblOnOffH1.Content = "ON" Then
            PlcRetVal = CallTxCnc("&20 S1=0" + vbCr, PlcResponse)
        Else
            PlcRetVal = CallTxCnc("&20 S1=1" + vbCr, PlcResponse)
        End If
        Delay(1)
        AggiornaStati()
    End Sub

    Private Sub cmdOnOffH2_Click(sender As Object, e As RoutedEventArgs) Handles cmdOnOffH2.Click
        'ABILITA H2
        ' S2
        If lblOnOffH2.Content = "ON" Then
            PlcRetVal = CallTxCnc("&20 S2=0" + vbCr, PlcResponse)
        Else
            PlcRetVal = CallTxCnc("&20 S2=1" + vbCr, PlcResponse)
        End If
        Delay(1)
        AggiornaStati()
    End Sub

    ''' <summary>
    ''' Prepares a new conversion in order: checks that stored parameters exist, renames the backup
    ''' files for this machine's serial number and stops WelraDor. It then clears E0[995][2], the
    ''' last-backup marker and the backup settings.
    ''' </summary>
    Private Sub ResetMirroring()
        Dim Value = True
        Dim SerialNum As String
        Dim kk As Integer


        ' CONTROLLO QUALCHE VARIABILE
        For kk = 0 To 9
            ' Reads E0[0..9][2] until one is non-zero; if all ten are zero, the reset is refused.
            If Val(LeggiE0(kk, 2)) <> 0 Then
                Value = False
                Exit For
            End If
        Next
        If Value Then
            MsgBox("Can't restore to VStudio 1.2.x. Parameters all zero.", MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' RINONIMA FILES NON MIRRORED
        SerialNum = LeggiMatricola()
        ' An empty or "0" serial number stops the reset before anything is renamed.
        If SerialNum = "" Or SerialNum = "0" Then
            MsgBox("Can't read machine serial number", MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Only the rename that matches the configured backup mode runs; with NON_DEFINITO or any
        ' other mode, nothing is renamed.
        If Utility.MySettings.BackupMode = VStudioClass.EnumClass.BackupMode.BackupFtp Then
            VStudioClassFW4.SincroBackup.RenameFileOnFTP(SerialNum)
        End If
        If Utility.MySettings.BackupMode = VStudioClass.EnumClass.BackupMode.BackupLan Then
            VStudioClassFW4.SincroBackup.RenameFileOnLAN(SerialNum, Utility.MySettings.LanBackupPath)
        End If
        If Utility.MySettings.BackupMode = VStudioClass.EnumClass.BackupMode.BackupUSB Then
            VStudioClassFW4.SincroBackup.RenameFileOnUSB(SerialNum)
        End If

        ' Only the first matching process is killed. After the pause, any WelraDor still running
        ' stops the reset, and the renames above stay done.
        If Process.GetProcessesByName("WelraDor").Length > 0 Then Process.GetProcessesByName("WelraDor")(0).Kill()
        Delay(2)

        If Process.GetProcessesByName("WelraDor").Length > 0 Then
            MsgBox("Close WelraDor and Retry", MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' AGGIORNA VALORI

        CallTxCnc("E0[995][2]=0" & Chr(13), PlcResponse)


        ' "EMPTY" replaces the content of _LastBackup.dat. The backup mode and LAN path are then
        ' cleared and saved, so backups must be set up again.
        File.WriteAllText(Utility.PathSettings + "\" + "_LastBackup.dat", "EMPTY")

        Utility.MySettings.BackupMode = VStudioClass.EnumClass.BackupMode.NON_DEFINITO
        Utility.MySettings.LanBackupPath = ""
        Utility.MySettings.WriteToXml()

    End Sub


    Private Sub Button3_Click(sender As Object, e As RoutedEventArgs) Handles Button3.Click

        ' ResetMirroring runs only when the user answers Yes.
        If MsgBox("Attenzione! Usare questo comando solo nel caso si voglia procedere con una nuova conversione da VStudio 1.2.x o precedente (no mirroring) " & _
                  "a Vstudio 1.3.x o superiore (mirroring)." & vbCrLf & _
                  "Warning! Use this command only if you want to proceed with a new conversion from V-Studio 1.2.x or earlier (before mirroring) " & _
                  "to V-Studio 1.3.x or higher (after mirroring)." & vbCrLf & _
                  "Procedere / Proceed ?" _
                  , MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ResetMirroring()
        End If

    End Sub

    ''' <summary>
    ''' Toggles the table state. The branch is chosen by macchina.PLCBy, as in cmdOnOffB_Click.
    ''' </summary>
    Private Sub cmdOnOffT_Click(sender As Object, e As RoutedEventArgs) Handles cmdOnOffT.Click
        'ABILITA TAVOLA
        ' S4

        If macchina.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BYROMACONTROLLO Then

            If lblOnOffT.Content = "ON" Then
                PlcRetVal = CallTxCnc("&20 S4=0" + vbCr, PlcResponse)
            Else
                PlcRetVal = CallTxCnc("&20 S4=1" + vbCr, PlcResponse)
            End If
            Delay(1)
            AggiornaStati()
        Else
            'TAVOLA OK
            Dim TmpStr As Long
            PlcRetVal = CallTxCnc("%81 Q106" + vbCr, PlcResponse)
            ' Parses Q106 the same way as AggiornaStati. XOR clears bit 0 and OR sets it, keeping
            ' other bits such as the NO/NC bit; for example, 3 becomes 2 and 2 becomes 3.
            TmpStr = CLng(PlcResponse.ToString.Substring(0, PlcResponse.ToString.Length - 1))
            If CBool(TmpStr And 1) Then
                TmpStr = (TmpStr Xor 1)
                PlcRetVal = CallTxCnc("Q106=" & TmpStr.ToString.Trim & vbCr, PlcResponse)
                PlcRetVal = CallTxCnc("@99,1" + vbCr, PlcResponse)
            Else
                TmpStr = (TmpStr Or 1)
                PlcRetVal = CallTxCnc("Q106=" & TmpStr.ToString.Trim & vbCr, PlcResponse)
                PlcRetVal = CallTxCnc("@99,1" + vbCr, PlcResponse)
            End If

            Delay(1)
            AggiornaStati()
        End If


    End Sub

    ''' <summary>
    ''' Handles cmdOnOffSist despite its name and toggles S5 the same way as the H1 and H2 handlers.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles cmdOnOffSist.Click
        ' ABILITA SISTEMA
        ' S5

        If lblOnOffSist.Content = "ON" Then
            PlcRetVal = CallTxCnc("&20 S5=0" + vbCr, PlcResponse)
        Else
            PlcRetVal = CallTxCnc("&20 S5=1" + vbCr, PlcResponse)
        End If
        Delay(1)
        AggiornaStati()
    End Sub

    Private Sub cmdTasta_Click(sender As Object, e As RoutedEventArgs) Handles cmdTasta.Click
        ' The dialog is modal, so ShowDialog returns only once it closes.
        Dim Dialog As New frmTastaPer0Head
        Dialog.ShowDialog()

    End Sub

    ''' <summary>
    ''' The probe buttons are enabled or disabled from Utility.AssiAzzerati each time the advanced
    ''' tab becomes the selected item. SelectionChanged also bubbles up from selectors inside the
    ''' tab, which just re-runs the same check.
    ''' </summary>
    Private Sub tabControlMain_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles tabControlMain.SelectionChanged

        If tabControlMain.SelectedItem Is tabItemAdv Then
            If Utility.AssiAzzerati Then
                cmdTasta.IsEnabled = True
                cmdOffsetTast.IsEnabled = True
            Else
                cmdTasta.IsEnabled = False
                cmdOffsetTast.IsEnabled = False
            End If
        End If


    End Sub

    Private Sub cmdOffsetTast_Click(sender As Object, e As RoutedEventArgs) Handles cmdOffsetTast.Click
        ' Opened modally, like the probe dialog.
        Dim Dialog As New frmOffsetTastatore
        Dialog.ShowDialog()
    End Sub


    Private Sub cmdM52_Click(sender As Object, e As RoutedEventArgs) Handles cmdM52.Click
        ' Sends "M52" and ignores the reply and the status.
        CallTxCnc("M52" + vbCr, PlcResponse)
    End Sub

End Class
