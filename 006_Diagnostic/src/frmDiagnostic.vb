' Event handlers for a WPF diagnostic window. They refresh or filter the statistics, save counter
' baselines to a CSV file named after the serial shown in lblVSerial, and flip controller flags by
' sending CallTxCnc commands followed by Delay and AggiornaStati. They also swap in a milling
' setup before handing over to SmartCut and shutting down, restore a statistics backup, and
' generate a right-border vxml job for Create.exe. PathSettings, lblVSerial and the in-memory
' ResetCounterValues are shared across handlers. Option Compare Text makes every string comparison
' below case-insensitive, including the button-name dispatch and the "ON" label tests.
Option Compare Text

Imports System.IO
Imports System.Xml
Imports System.Threading
Imports System.Collections.Generic
Imports VStudioClass
Imports VStudioWDLL
Imports System.ServiceModel
Imports VStudioClassFW4
Imports dorvoNix
Imports System.Management
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window


#Region "Eventi"


    ''' <summary>
    ''' Shared by three buttons: the date range is cleared before UpdateStatistic runs, so the
    ''' recomputation sees empty From and To fields.
    ''' </summary>
    Private Sub Button1_Click_1(sender As Object, e As RoutedEventArgs) Handles Button1.Click, cmdRestart2.Click, cmdRestart3.Click
        dtpFrom.Text = ""
        dtpTo.Text = ""
        UpdateStatistic()
    End Sub

    ''' <summary>
    ''' Unlike the restart buttons, this leaves the date fields as the user typed them before
    ''' calling UpdateStatistic.
    ''' </summary>
    Private Sub cmdFilter_Click(sender As Object, e As RoutedEventArgs) Handles cmdFilter.Click, cmdFilter2.Click, cmdFilter3.Click
        UpdateStatistic()
    End Sub

    ''' <summary>
    ''' One handler for every reset button: the clicked button's name picks which counter's current
    ''' total becomes its new baseline, then the whole baseline set is saved.
    ''' </summary>
    Private Sub cmdResetDone_Click(sender As Object, e As RoutedEventArgs) Handles cmdResetDone.Click, cmdResetTime.Click, cmdResetXYDist.Click, cmdResetXDist.Click,
        cmdResetYDist.Click, cmdResetZDist.Click, cmdResetWDist.Click, cmdResetVDist.Click, cmdResetUDist.Click, cmdResetCDist.Click, cmdResetXYDistH2.Click,
        cmdResetYV1.Click, cmdResetYV2.Click, cmdResetYV3.Click, cmdResetYV4.Click, cmdResetYV5.Click, cmdResetYV6.Click, cmdResetYV7.Click,
        cmdResetYV8.Click, cmdResetYV9.Click, cmdResetYV10.Click, cmdResetYV11.Click, cmdResetYV12.Click, cmdResetYV13.Click, cmdResetYV14.Click,
        cmdResetYV15.Click, cmdResetYV16.Click, cmdResetYV17.Click, cmdResetYV18.Click, cmdResetYV19.Click, cmdResetYV20.Click, cmdResetYV21.Click, cmdResetYV22.Click, cmdResetYV23.Click, cmdResetYV24.Click, cmdResetYV25.Click, cmdResetYV26.Click,
        cmdResetYV27.Click, cmdResetYV28.Click, cmdResetYV29.Click, cmdResetYV30.Click, cmdResetYV31.Click, cmdResetYV32.Click
        Dim ss As String

        ' The CType cast succeeds because every event listed above comes from a Button. A name
        ' with no matching branch still rewrites the file with the unchanged values.
        Dim sbutton As String = CType(sender, System.Windows.Controls.Button).Name
        If sbutton = "cmdResetDone" Then
            ResetCounterValues.Pieces = lblDoneTC.Content
        ElseIf sbutton = "cmdResetTime" Then
            ResetCounterValues.CuttingTime = lblTimeTC.Content
        ElseIf sbutton = "cmdResetXYDist" Then
            ResetCounterValues.XYSpaceH1 = lblXYTC.Content
        ElseIf sbutton = "cmdResetXYDistH2" Then
            ResetCounterValues.XYSpaceH2 = lblXYTCH2.Content
        ElseIf sbutton = "cmdResetXDist" Then
            ResetCounterValues.XG0Space = lblXTC.Content
        ElseIf sbutton = "cmdResetYDist" Then
            ResetCounterValues.YG0Space = lblYTC.Content

        ElseIf sbutton = "cmdResetZDist" Then
            ResetCounterValues.ZG0Space = lblZTC.Content
        ElseIf sbutton = "cmdResetWDist" Then
            ResetCounterValues.WG0Space = lblWTC.Content
        ElseIf sbutton = "cmdResetVDist" Then
            ResetCounterValues.VG0Space = lblVTC.Content
        ElseIf sbutton = "cmdResetUDist" Then
            ResetCounterValues.UG0Space = lblUTC.Content
        ElseIf sbutton = "cmdResetCDist" Then
            ResetCounterValues.CG0Space = lblCTC.Content

        ElseIf sbutton = "cmdResetYV1" Then
            ResetCounterValues.YV1Counter = lblYV1TC.Content
        ElseIf sbutton = "cmdResetYV2" Then
            ResetCounterValues.YV2Counter = lblYV2TC.Content
        ElseIf sbutton = "cmdResetYV3" Then
            ResetCounterValues.YV3Counter = lblYV3TC.Content
        ElseIf sbutton = "cmdResetYV4" Then
            ResetCounterValues.YV4Counter = lblYV4TC.Content
        ElseIf sbutton = "cmdResetYV5" Then
            ResetCounterValues.YV5Counter = lblYV5TC.Content
        ElseIf sbutton = "cmdResetYV6" Then
            ResetCounterValues.YV6Counter = lblYV6TC.Content
        ElseIf sbutton = "cmdResetYV7" Then
            ResetCounterValues.YV7Counter = lblYV7TC.Content
        ElseIf sbutton = "cmdResetYV8" Then
            ResetCounterValues.YV8Counter = lblYV8TC.Content
        ElseIf sbutton = "cmdResetYV9" Then
            ResetCounterValues.YV9Counter = lblYV9TC.Content
        ElseIf sbutton = "cmdResetYV10" Then
            ResetCounterValues.YV10Counter = lblYV10TC.Content
        ElseIf sbutton = "cmdResetYV11" Then
            ResetCounterValues.YV11Counter = lblYV11TC.Content
        ElseIf sbutton = "cmdResetYV12" Then
            ResetCounterValues.YV12Counter = lblYV12TC.Content
        ElseIf sbutton = "cmdResetYV13" Then
            ResetCounterValues.YV13Counter = lblYV13TC.Content
        ElseIf sbutton = "cmdResetYV14" Then
            ResetCounterValues.YV14Counter = lblYV14TC.Content
        ElseIf sbutton = "cmdResetYV15" Then
            ResetCounterValues.YV15Counter = lblYV15TC.Content
        ElseIf sbutton = "cmdResetYV16" Then
            ResetCounterValues.YV16Counter = lblYV16TC.Content
        ElseIf sbutton = "cmdResetYV17" Then
            ResetCounterValues.YV17Counter = lblYV17TC.Content
        ElseIf sbutton = "cmdResetYV18" Then
            ResetCounterValues.YV18Counter = lblYV18TC.Content
        ElseIf sbutton = "cmdResetYV19" Then
            ResetCounterValues.YV19Counter = lblYV19TC.Content
        ElseIf sbutton = "cmdResetYV20" Then
            ResetCounterValues.YV20Counter = lblYV20TC.Content
        ElseIf sbutton = "cmdResetYV21" Then
            ResetCounterValues.YV21Counter = lblYV21TC.Content
        ElseIf sbutton = "cmdResetYV22" Then
            ResetCounterValues.YV22Counter = lblYV22TC.Content
        ElseIf sbutton = "cmdResetYV23" Then
            ResetCounterValues.YV23Counter = lblYV23TC.Content
        ElseIf sbutton = "cmdResetYV24" Then
            ResetCounterValues.YV24Counter = lblYV24TC.Content
        ElseIf sbutton = "cmdResetYV25" Then
            ResetCounterValues.YV25Counter = lblYV25TC.Content
        ElseIf sbutton = "cmdResetYV26" Then
            ResetCounterValues.YV26Counter = lblYV26TC.Content
        ElseIf sbutton = "cmdResetYV27" Then
            ResetCounterValues.YV27Counter = lblYV27TC.Content
        ElseIf sbutton = "cmdResetYV28" Then
            ResetCounterValues.YV28Counter = lblYV28TC.Content
        ElseIf sbutton = "cmdResetYV29" Then
            ResetCounterValues.YV29Counter = lblYV29TC.Content
        ElseIf sbutton = "cmdResetYV30" Then
            ResetCounterValues.YV30Counter = lblYV30TC.Content
        ElseIf sbutton = "cmdResetYV31" Then
            ResetCounterValues.YV31Counter = lblYV31TC.Content
        ElseIf sbutton = "cmdResetYV32" Then
            ResetCounterValues.YV32Counter = lblYV32TC.Content
        End If


        ' Builds a 44-field row: the date as dd-MM-yyyy, Pieces, CuttingTime, XYSpaceH1,
        ' XYSpaceH2, the seven X to C G0 spaces, then YV1 to YV32. Str always uses a period for
        ' decimals and puts a space before non-negative numbers, so Pieces = 120 appears as "
        ' 120".
        ss = Format(Now.Date, "dd-MM-yyyy") + "," + Str(ResetCounterValues.Pieces) + "," + Str(ResetCounterValues.CuttingTime) + "," + Str(ResetCounterValues.XYSpaceH1) + "," + Str(ResetCounterValues.XYSpaceH2) + "," + Str(ResetCounterValues.XG0Space) + "," + Str(ResetCounterValues.YG0Space) + "," + Str(ResetCounterValues.ZG0Space) + "," + Str(ResetCounterValues.WG0Space) + "," + Str(ResetCounterValues.VG0Space) + "," + Str(ResetCounterValues.UG0Space) + "," + Str(ResetCounterValues.CG0Space) + "," +
        Str(ResetCounterValues.YV1Counter) + "," + Str(ResetCounterValues.YV2Counter) + "," + Str(ResetCounterValues.YV3Counter) + "," + Str(ResetCounterValues.YV4Counter) + "," + Str(ResetCounterValues.YV5Counter) + "," + Str(ResetCounterValues.YV6Counter) + "," + Str(ResetCounterValues.YV7Counter) + "," + Str(ResetCounterValues.YV8Counter) + "," + Str(ResetCounterValues.YV9Counter) + "," + Str(ResetCounterValues.YV10Counter) + "," + Str(ResetCounterValues.YV11Counter) + "," + Str(ResetCounterValues.YV12Counter) + "," +
        Str(ResetCounterValues.YV13Counter) + "," + Str(ResetCounterValues.YV14Counter) + "," + Str(ResetCounterValues.YV15Counter) + "," + Str(ResetCounterValues.YV16Counter) + "," + Str(ResetCounterValues.YV17Counter) + "," + Str(ResetCounterValues.YV18Counter) + "," + Str(ResetCounterValues.YV19Counter) + "," + Str(ResetCounterValues.YV20Counter) + "," + Str(ResetCounterValues.YV21Counter) + "," + Str(ResetCounterValues.YV22Counter) + "," + Str(ResetCounterValues.YV23Counter) + "," + Str(ResetCounterValues.YV24Counter) + "," +
        Str(ResetCounterValues.YV25Counter) + "," + Str(ResetCounterValues.YV26Counter) + "," + Str(ResetCounterValues.YV27Counter) + "," + Str(ResetCounterValues.YV28Counter) + "," + Str(ResetCounterValues.YV29Counter) + "," + Str(ResetCounterValues.YV30Counter) + "," + Str(ResetCounterValues.YV31Counter) + "," + Str(ResetCounterValues.YV32Counter) + vbCrLf
        ' WriteAllText replaces the file with only the header, so after each click the file holds
        ' exactly one row. Baselines for the counters not clicked survive only through the values
        ' ResetCounterValues already holds in memory.
        File.WriteAllText(PathSettings & "\ResetCounterValues" & lblVSerial.Content & ".Csv", "ResetValues" & vbCrLf)
        File.AppendAllText(PathSettings & "\ResetCounterValues" & lblVSerial.Content & ".Csv", ss)
        ' Recomputes afterwards so the statistics reflect the new baseline.
        UpdateStatistic()
    End Sub

    Private Sub cmdFresaturaPiano_Click(sender As Object, e As RoutedEventArgs) Handles cmdFresaturaPiano.Click
        ' Stays Nothing when no running process matches the name test below.
        Dim SigSmartCut As Process = Nothing

        Try
            ' Runs before any file work. If a later step throws, the outer Catch shows the message
            ' and the application keeps running with this call already made.
            beldenoISOClass.inCloseCnc()
            Me.Cursor = System.Windows.Input.Cursors.Wait
            Delay(4)

            ' The serial minus its last five characters selects the model. For example,
            ' "ABC1234567" becomes "ABC12". File.Copy overwrites an AppPass.vds that already
            ' exists.
            System.IO.File.Copy(PathSettings & "\MDFMilling\MDFMilling_" & MachineModel.CodStringaModello(lblVSerial.Content.ToString.Substring(0, lblVSerial.Content.ToString.Length - 5)) & "_" & MySettings.UM & ".VDS", PathSettings & "\AppPass.vds", True)
            ' File.Delete does not throw when the file is absent. The loop then recreates it with
            ' 25 identical lines (0 To 24).
            System.IO.File.Delete(PathSettings & "\RecentMats.Dat")
            For i As Integer = 0 To 24
                System.IO.File.AppendAllText(PathSettings & "\RecentMats.Dat", "GHOST_MATERIAL" & vbCrLf)
            Next

            Try
                ' Every process is scanned and the last one whose upper-cased name contains
                ' SMARTCUT wins.
                For Each clsProcess As Process In Process.GetProcesses()
                    If clsProcess.ProcessName.ToString.ToUpper.Contains("SMARTCUT") Then
                        SigSmartCut = clsProcess
                    End If
                Next
                ' With no match, reading Id on Nothing throws and the Catch launches SmartCut.exe
                ' from the application folder. An AppActivate failure also ends up there.
                AppActivate(SigSmartCut.Id)
            Catch ex As Exception
                Process.Start(My.Application.Info.DirectoryPath & "\SmartCut.exe")
            End Try

            ' Events are pumped before and after the 1.5 s pause, then this application shuts down
            ' whether or not SmartCut has come up.
            DoEvents(Me.Dispatcher)
            Thread.Sleep(1500)
            DoEvents(Me.Dispatcher)
            Application.Current.Shutdown()
        Catch ex As Exception
            MsgBox(ex.Message, , )
        End Try
    End Sub

    Private Sub cmdDoppia_Click(sender As Object, e As RoutedEventArgs) Handles cmdDoppia.Click
        ' Any label text other than "ON" (in any case) sends S7=1. The return code in PlcRetVal is
        ' not checked.
        If lblDoppiaOnOff.Content = "ON" Then
            PlcRetVal = CallTxCnc("&20 S7=0" & Chr(13), PlcResponse)
        Else
            PlcRetVal = CallTxCnc("&20 S7=1" & Chr(13), PlcResponse)
        End If
        ' AggiornaStati runs only after the Delay(1) pause that follows the command.
        Delay(1)
        AggiornaStati()
    End Sub

    Private Sub cmdNOC_Click(sender As Object, e As RoutedEventArgs) Handles cmdNOC.Click
        Dim retvar As Long

        ' Only PPC machines do anything here. Other machines get no command and no AggiornaStati
        ' call.
        If macchina.PLCBy = EnumClass.PLCBYCODE.PPC Then
            PlcRetVal = CallTxCnc("%81 Q106" & Chr(13), PlcResponse)
            ' A failed command, or a reply with nothing before its last character, leaves Q106 and
            ' the states as they were.
            If PlcRetVal <> 0 OrElse PlcResponse.Length < 2 Then Exit Sub
            ' Drops the reply's last character and converts the rest to Long. For example, "6"
            ' plus one trailing character gives 6.
            retvar = PlcResponse.ToString.Substring(0, PlcResponse.ToString.Length - 1)

            If retvar And 2 = 2 Then
                ' Xor 2 flips the bit worth 2. For example, 6 becomes 4 and "Q106=4" is written.
                retvar = retvar Xor 2

                ' The new Q106 value is sent first, then "@99,1". Each reply overwrites PlcRetVal
                ' and PlcResponse without being checked.
                PlcRetVal = CallTxCnc("Q106=" & retvar.ToString.Trim & Chr(13), PlcResponse)

                PlcRetVal = CallTxCnc("@99,1" & Chr(13), PlcResponse)
            Else
                ' Or 2 sets the bit worth 2. For example, 0 becomes 2 and "Q106=2" is sent.
                retvar = retvar Or 2

                PlcRetVal = CallTxCnc("Q106=" & retvar.ToString.Trim & Chr(13), PlcResponse)

                PlcRetVal = CallTxCnc("@99,1" & Chr(13), PlcResponse)
            End If

            Delay(1)
            AggiornaStati()
        End If
    End Sub

    Private Sub cmdOnOffFresa_Click(sender As Object, e As RoutedEventArgs) Handles cmdOnOffFresa.Click
        ' Same toggle pattern as cmdDoppia_Click, using flag S6 and lblOnOffFresa.
        If lblOnOffFresa.Content = "ON" Then
            PlcRetVal = CallTxCnc("&20 S6=0" & Chr(13), PlcResponse)
        Else
            PlcRetVal = CallTxCnc("&20 S6=1" & Chr(13), PlcResponse)
        End If
        Delay(1)
        AggiornaStati()
    End Sub

    Private Sub cmdRestoreStatistiche_Click(sender As Object, e As RoutedEventArgs) Handles cmdRestoreStatistiche.Click
        ' The restore runs for any answer other than No, which in a YesNo box means only Yes.
        If MsgBox("ATTENZIONE, il ripristino delle statistiche sovrascrive in modo definitivo le registrazione attualmente presenti sul PC." & vbCrLf &
             "ATTENTION, statistics  restoring overwrites definitively the recordings currently present on the PC." & vbCrLf &
              "Procedere / Proceed ?", MsgBoxStyle.YesNo) <> MsgBoxResult.No Then
            SincroBackup.RestoreBackupStatistiche(EnumClass.BackupMode.Restore, lblVSerial.Content, PathSettings, "")
        End If
    End Sub

    Private Sub CreaVXMLBattutaDestra()
        ' Builds a 26-line template in which the indices are significant: 4 is Width, 5 is Height,
        ' 17 is Geometry and 18 is ToolCode. Those lines are overwritten below, so adding or
        ' removing a template line shifts those targets.
        Dim sl As New List(Of String)
        sl.Add("<?xml version=""1.0"" standalone=""yes""?>")
        sl.Add("<SELNOVEL-EXPORT-FILE>")
        sl.Add("  <GLOBAL>")
        sl.Add("    <IsBox>False</IsBox>")
        sl.Add("    <Width> 300</Width>")
        sl.Add("    <Height> 400</Height>")
        sl.Add("    <UM>mm</UM>")
        sl.Add("    <MaterialCode>-</MaterialCode>")
        sl.Add("    <CustomerID>-</CustomerID>")
        sl.Add("    <CustomerName>-</CustomerName>")
        sl.Add("    <Address>-</Address>")
        sl.Add("    <OrderID>-</OrderID>")
        sl.Add("    <OrderDate>11/09/2025 00:00:00</OrderDate>")
        sl.Add("    <DueDate>11/09/2025 00:00:00</DueDate>")
        sl.Add("    <Notes />")
        sl.Add("  </GLOBAL>")
        sl.Add("  <ELEMENT-0001>")
        sl.Add("    <Geometry>150;0#150;350#</Geometry>")
        sl.Add("    <ToolCode>T40GREEN</ToolCode>")
        sl.Add("    <TypeOfCut>0</TypeOfCut>")
        sl.Add("    <Layer>1</Layer>")
        sl.Add("    <Text>0,000 X 300,000</Text>")
        sl.Add("    <CutIndex>1</CutIndex>")
        sl.Add("    <OvalOvercut>50</OvalOvercut>")
        sl.Add("  </ELEMENT-0001>")
        sl.Add("</SELNOVEL-EXPORT-FILE>")

        ' All three values go through ConvertUM with "mm", the same unit string as the template's
        ' fixed UM element.
        Dim w As Double = VStudioClass.Utility.ConvertUM("mm", macchina.Dimensione.Width)
        Dim h As Double = VStudioClass.Utility.ConvertUM("mm", macchina.Dimensione.Height)
        Dim x0 As Double = VStudioClass.Utility.ConvertUM("mm", macchina.X_ZeroPezzoDX)

        ' Str's leading space for positive values matches the template's "<Width> 300" layout.
        ' Only the indentation of these two lines is lost.
        sl(4) = "<Width> " & Str(w) & "</Width>"
        sl(5) = "<Height> " & Str(h) & "</Height>"
        ' Draws a vertical segment from (x0, 0) to (x0, h). For example, x0 = 150 and h = 400 give
        ' "<Geometry> 150;0# 150; 400#</Geometry>".
        sl(17) = "    <Geometry>" & Str(x0) & ";0#" & Str(x0) & ";" & Str(h) & "#</Geometry>"
        Dim lutensil = VStudioClass.Tools.LoadToolsFromFile(Utility.PathSettings & "\settings\Tools.xml", True)
        ' The first tool in file order with a 90 degree cutting angle that can cut externally
        ' replaces T40GREEN. If no tool qualifies, T40GREEN stays.
        Dim lutensil_taglio_dx = (From t In lutensil Where t.CuttingAngle = 90 And t.CanCutExternal = True).ToList
        If lutensil_taglio_dx.Count > 0 Then
            sl(18) = "    <ToolCode>" & lutensil_taglio_dx(0).ToolCode & "</ToolCode>"
        End If
        ' Overwrites any earlier rightBorder.vxml in the application folder.
        IO.File.WriteAllLines(My.Application.Info.DirectoryPath & "\rightBorder.vxml", sl)

        ' Create.exe receives only the bare file name, and Process.Start returns without waiting
        ' for it to finish.
        Process.Start("Create.exe", "rightBorder.vxml")

    End Sub

    Private Sub cmdBattutaDestra_Click(sender As Object, e As RoutedEventArgs) Handles cmdBattutaDestra.Click

        ' All the work happens in CreaVXMLBattutaDestra, so the file can also be produced without
        ' the button.
        CreaVXMLBattutaDestra()

    End Sub

#End Region

End Class
