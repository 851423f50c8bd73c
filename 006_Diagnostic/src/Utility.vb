' Opens a serial link to a machine controller, sends it text commands and parses the replies for a
' diagnostic window. It also zips the log folder and sends it by mail. Connessione finds a port
' and a driver that answer, records the driver family in Controllo and ControlloBy, and saves the
' working port to settings.xml. CallTxCnc then routes every later command through that same
' family, so Connessione has to succeed first. Most commands share the PlcResponse buffer and
' PlcRetVal, so callers read them right after the call they made. Long waits keep the WPF window
' responsive by running DoEvents on a form's Dispatcher.
Option Compare Text
Imports System.Text
Imports System.IO
Imports System.Windows
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports VStudioClass.EnumClass
Imports System.Net.Mail
Imports System.Net
Imports System.Threading
Imports Ionic.Utils.Zip
Imports VStudioWDLL
Module Utility
    'Variabili globali
#Region "Variabili e moduli globali"
    ''' <summary>
    ''' Root folder for settings\settings.xml, settings\Tools.xml, settings\ToolAccessories.xml, the
    ''' DIA-LOG folder and mail.ini.
    ''' </summary>
    Public PathSettings As String
    ''' <summary>
    ''' Window whose Dispatcher is pumped by Connessione and CallTxCnc, and whose cursor Connessione
    ''' puts back to the arrow.
    ''' </summary>
    Public frmS As frmDiagnostic
    Public macchina As VStudioClass.MachineModel
    Public MySettings As VStudioClass.Setting
    ''' <summary>
    ''' Set by Connessione: 1 when a port opened, 0 when none did or an exception occurred.
    ''' LeggiQuota returns 0 unless it is 1.
    ''' </summary>
    Public RisultatoConnessione As Integer
    Public Controllo As PLC
    ''' <summary>
    ''' Chooses the library CallTxCnc uses: NOCNCAPI sends through dorvoNix.beldenoISOClass, any
    ''' other value through comcnc.dll.
    ''' </summary>
    Public ControlloBy As PLCBYCODE
    ''' <summary>
    ''' Sender address, SMTP host and password, reloaded from mail.ini on every inviaMail call. The
    ''' sender address is also the login user name.
    ''' </summary>
    Private Da As String
    Private ServerSMTP As String
    Private PasswordMail As String
#End Region

    'chiamate in protetto sulla libreria della CNC
#Region "Chiamate in protetto alla libreria della CNC"

    ''' <summary>
    ''' Return code of the last open or send stored here: 0 after a successful open. LeggiMatricola
    ''' and AttendiFineIstruzioni read it right after their own calls.
    ''' </summary>
    Public PlcRetVal As Long

    ''' <summary>
    ''' Com is a zero-based port index (COM3 is passed as 2). CncType selects the driver variant
    ''' tried by Connessione.
    ''' </summary>
    <DllImport("comcnc.dll", EntryPoint:="OpenCnc")>
    Public Function OpenCnc(ByVal Com As Integer, ByVal CncType As Integer, ByVal mode As Integer, ByVal Debug1 As Integer) As Integer
    End Function
    <DllImport("comcnc.dll", EntryPoint:="CloseCnc")>
    Public Function CloseCnc() As Integer
    End Function
    ''' <summary>
    ''' Risposta is marshalled as a writable buffer that the library fills with the reply text.
    ''' </summary>
    <DllImport("comcnc.dll", EntryPoint:="TxCnc")>
    Public Function TxCnc(ByVal Comando As String, ByVal Risposta As StringBuilder) As Integer
    End Function
    <DllImport("comcnc.dll", EntryPoint:="TimeoutCnc")>
    Public Function TimeoutCnc(ByVal n As Integer) As Integer
    End Function
    Declare Function IsUserAnAdmin Lib "shell32" () As Long

    ''' <summary>
    ''' Shared reply buffer with capacity 200. Each CallTxCnc that gets it overwrites its contents.
    ''' </summary>
    Public PlcResponse As New StringBuilder(200)
#End Region

    Public lstCounter As New List(Of VStudioClass.UsageCounter)
    Public ResetCounterValues As New VStudioClass.UsageCounter
    Public Servizio As New WSGetKey.Service1SoapClient
    ''' <summary>
    ''' TLS switch read from the fourth line of mail.ini. Only "S" turns TLS on.
    ''' </summary>
    Private SSLSIoNo As String = "N"
    ''' <summary>
    ''' Closes any open link, builds a list of candidate ports with the saved port first, and opens
    ''' the driver that the machine model names. If that fails, it tries every port with every
    ''' driver.
    ''' </summary>
    Public Sub Connessione()
        DoEvents(frmS.Dispatcher)
        Dim setting As New VStudioClass.Setting(PathSettings & "\settings\settings.xml")
        ' Releases a link left open by an earlier call before a port is opened again.
        CloseCnc()

        Try
            Dim ComPorts As New List(Of Integer)
            ' The saved port comes first, as a number without the "COM" prefix. A value that is
            ' not numeric throws here, and the Catch reports no connection.
            ComPorts.Add(setting.SerialComPort.Replace("COM", ""))

            ' Adds every other numeric port the system reports, skipping duplicates and port 0.
            ' For example, saved COM3 plus system COM1 and COM3 gives the list 3, 1.
            For Each s In My.Computer.Ports.SerialPortNames
                If IsNumeric(s.Replace("COM", "")) Then
                    ' ComPorts holds integers, so the stripped port name is converted to a number
                    ' for the lookup.
                    If Not ComPorts.Contains(s.Replace("COM", "")) Then
                        If Not (s.Replace("COM", "").Trim = "0") Then
                            ComPorts.Add(s.Replace("COM", ""))
                        End If
                    End If
                End If
                DoEvents(frmS.Dispatcher)
            Next

            ' Only the first port in the list is tried here. If the model matches none of these
            ' cases, PlcRetVal keeps its previous value, and that value decides whether the port
            ' scan below runs.
            Select Case (New VStudioClass.MachineModel(True)).PLCModel

                Case PLC.AlphaCNC
                    ' Port numbers are shifted to zero-based indexes: COM3 is opened as 2.
                    PlcRetVal = OpenCnc(ComPorts(0) - 1, 3, 2, 1)
                    Controllo = PLC.AlphaCNC
                    ControlloBy = PLCBYCODE.CNCAPI
                Case PLC.GSK
                    PlcRetVal = OpenCnc(ComPorts(0) - 1, 7, 2, 1)
                    Controllo = PLC.GSK
                    ControlloBy = PLCBYCODE.CNCAPI
                Case PLC.VolkmannP
                    PlcRetVal = OpenCnc(ComPorts(0) - 1, 4, 2, 1)
                    Controllo = PLC.VolkmannP
                    ControlloBy = PLCBYCODE.CNCAPI
                Case PLC.StihlaNC
                    PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(ComPorts(0) - 1, 100, 0, 1, My.Application.Info.DirectoryPath & "\")
                    Controllo = PLC.StihlaNC
                    ControlloBy = PLCBYCODE.NOCNCAPI
                Case PLC.StihlaCNC
                    PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(ComPorts(0) - 1, 101, 0, 1, My.Application.Info.DirectoryPath & "\")
                    Controllo = PLC.StihlaCNC
                    ControlloBy = PLCBYCODE.NOCNCAPI
                Case PLC.StihlaCNCX
                    PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(ComPorts(0) - 1, 102, 0, 1, My.Application.Info.DirectoryPath & "\")
                    Controllo = PLC.StihlaCNCX
                    ControlloBy = PLCBYCODE.NOCNCAPI
                Case PLC.StihlaCNCX_A
                    PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(ComPorts(0) - 1, 103, 0, 1, My.Application.Info.DirectoryPath & "\")
                    Controllo = PLC.StihlaCNCX_A
                    ControlloBy = PLCBYCODE.NOCNCAPI
            End Select

            Dim ComVp As Integer = -1
            ' When the first open fails, every port in the list is tried with each driver type in
            ' turn: 5, 4, 3 and 7 through comcnc.dll, then 100 to 103 through the misafen. The
            ' first port that returns 0 is kept.
            If PlcRetVal <> 0 Then
                For Each s As Integer In ComPorts
                    ' Controllo and ControlloBy are set before each attempt, so after a success
                    ' they describe the driver that opened. After a full failure they are left at
                    ' StihlaCNCX_A and NOCNCAPI.
                    Controllo = PLC.VolkmannP
                    ControlloBy = PLCBYCODE.CNCAPI
                    PlcRetVal = OpenCnc(s - 1, 5, 2, 1)
                    If PlcRetVal <> 0 Then
                        Controllo = PLC.VolkmannP
                        ControlloBy = PLCBYCODE.CNCAPI
                        PlcRetVal = OpenCnc(s - 1, 4, 2, 1)
                        If PlcRetVal <> 0 Then
                            Controllo = PLC.AlphaCNC
                            ControlloBy = PLCBYCODE.CNCAPI
                            PlcRetVal = OpenCnc(s - 1, 3, 2, 1)
                            If PlcRetVal <> 0 Then
                                Controllo = PLC.GSK
                                ControlloBy = PLCBYCODE.CNCAPI
                                PlcRetVal = OpenCnc(s - 1, 7, 2, 1)
                                If PlcRetVal <> 0 Then
                                    Controllo = PLC.StihlaNC
                                    ControlloBy = PLCBYCODE.NOCNCAPI
                                    PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(s - 1, 100, 0, 1, My.Application.Info.DirectoryPath & "\")
                                    If PlcRetVal <> 0 Then
                                        Controllo = PLC.StihlaCNC
                                        ControlloBy = PLCBYCODE.NOCNCAPI
                                        PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(s - 1, 101, 0, 1, My.Application.Info.DirectoryPath & "\")
                                        If PlcRetVal <> 0 Then
                                            Controllo = PLC.StihlaCNCX
                                            ControlloBy = PLCBYCODE.NOCNCAPI
                                            PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(s - 1, 102, 0, 1, My.Application.Info.DirectoryPath & "\")
                                            If PlcRetVal <> 0 Then
                                                Controllo = PLC.StihlaCNCX_A
                                                ControlloBy = PLCBYCODE.NOCNCAPI
                                                PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(s - 1, 103, 0, 1, My.Application.Info.DirectoryPath & "\")
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' The first port with a zero return ends the scan. Later ports are not tried.
                    If PlcRetVal = 0 Then
                        ComVp = s
                        Exit For
                    End If

                Next
            Else
                ' The initial open succeeded, so the saved port is kept.
                ComVp = ComPorts(0)
            End If

            ' ComVp stays -1 only when the scan found no port that answered.
            If ComVp = -1 Then
                RisultatoConnessione = 0
            Else
                RisultatoConnessione = 1
                ' The 500 timeout is set only for the comcnc.dll path. The other library gets no
                ' timeout call.
                If ControlloBy <> PLCBYCODE.NOCNCAPI Then
                    TimeoutCnc(500)
                End If
                ' Two control characters are sent right after the open, through the library just
                ' chosen. Their replies land in PlcResponse.
                CallTxCnc(Chr(12), PlcResponse)
                CallTxCnc(Chr(16), PlcResponse)
                ' The working port is saved, so the next Connessione tries it first.
                setting.SerialComPort = ComVp
                setting.WriteToXml()
            End If

            frmS.Cursor = Input.Cursors.Arrow

        Catch ex As Exception
            ' Any exception reports no connection and restores the cursor. PlcRetVal and Controllo
            ' keep whatever values they had reached.
            RisultatoConnessione = 0
            frmS.Cursor = Input.Cursors.Arrow
        End Try
    End Sub
    ''' <summary>
    ''' Effetua una chiamata alla funzione TxCnc in relazione al tipo di plc utilizzato
    ''' </summary>
    ''' <param name="Comando"></param>
    ''' <param name="Risposta"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CallTxCnc(Comando As String, ByRef Risposta As StringBuilder) As Long
        ' The window is pumped before every send, so repeated calls in polling loops still let the
        ' UI repaint.
        DoEvents(frmS.Dispatcher)
        ' ControlloBy must match the library that opened the port. Commands go to the misafen
        ' after inOpenCnc and to comcnc.dll after OpenCnc.
        If ControlloBy = PLCBYCODE.NOCNCAPI Then
            CallTxCnc = dorvoNix.beldenoISOClass.inTxCnc(Comando, Risposta)
        Else
            CallTxCnc = TxCnc(Comando, Risposta)
        End If
    End Function
    ''' <summary>
    ''' Questa funzione legge la matricola dal controllo
    ''' Restituisce una stringa
    ''' </summary>
    Public Function LeggiMatricola() As String
        ' Reply handling: up to the first "." if there is one, otherwise up to "$". For "12345.0$"
        ' this gives "12345", and for "12345$" it also gives "12345".
        SendCommand("%81 Q200")
        If PlcRetVal = 0 Then
            Dim N1 As Integer
            N1 = InStr(PlcResponse.ToString, "$", CompareMethod.Text)
            ' When the reply has no "$", no assignment is made and the function returns Nothing. A
            ' failed send returns "0".
            If N1 Then
                Dim N2 As Integer = InStr(PlcResponse.ToString, ".", CompareMethod.Text)
                If N2 <> 0 Then
                    LeggiMatricola = Left(PlcResponse.ToString, N2 - 1)
                Else
                    LeggiMatricola = Left(PlcResponse.ToString, N1 - 1)
                End If

            End If
        Else
            LeggiMatricola = "0"
        End If
    End Function
    Public Sub SendCommand(ByVal command As String)
        ' A carriage return ends each command. The return code goes to PlcRetVal and the reply to
        ' PlcResponse, for the caller to read.
        PlcRetVal = CallTxCnc(command & Chr(13), PlcResponse)
    End Sub

#Region "DoEvents"
    Public Sub DoEvents(dispatch As System.Windows.Threading.Dispatcher)
        ' Invoke at Background priority blocks until the dispatcher has handled higher-priority
        ' queued work such as input and rendering, then runs the empty handler.
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Left empty: only the queued call matters, not what it does.
    ''' </summary>
    Private Sub DoEventsHandler()
    End Sub
#End Region

    Function createZip(ByVal DestinationPath As String) As String
        Dim Path As String = PathSettings & "\DIA-LOG"
        Dim zip As New ZipFile

        ' Adds the contents of DIA-LOG at the root of the archive, without a parent folder.
        zip.AddDirectory(Path, "")

        ' Date and time parts are not padded: day 5, month 3, 14:07:09 gives
        ' "VStudioDiagnostic_5_3-<year> at 14_7_9". Names repeat only within the same second.
        Dim ZipName As String = "VStudioDiagnostic_" & Now.Day & "_" & Now.Month & "-" & Now.Year & " at " & Now.Hour & "_" & Now.Minute & "_" & Now.Second
        ' Removes a same-named archive from the same second before saving.
        If IO.File.Exists(DestinationPath & "\" & ZipName & ".zip") Then
            IO.File.Delete(DestinationPath & "\" & ZipName & ".zip")
        End If
        zip.Save(DestinationPath & "\" & ZipName & ".zip")
        ' Returns the full path of the saved archive, ready to be passed to inviaMail as the
        ' attachment.
        Return DestinationPath & "\" & ZipName & ".zip"
    End Function

    ''' <summary>
    ''' Returns 1 when the SMTP server accepted the message and 0 on any exception inside the Try.
    ''' </summary>
    Function inviaMail(ByVal Allegato As String, ByVal Corpo As String, InviaA As String, ByVal oggetto As String) As Integer
        ' mail.ini needs at least four lines: sender, SMTP host, password and TLS flag. These
        ' reads sit outside the Try, so a missing file or a short file throws to the caller.
        Dim strFile() As String = System.IO.File.ReadAllLines(PathSettings & "\mail.ini")
        Da = strFile(0)
        ServerSMTP = strFile(1)
        PasswordMail = strFile(2)
        SSLSIoNo = strFile(3)
        Try
            Dim ObjMessaggio As New MailMessage
            ObjMessaggio.IsBodyHtml = False
            ObjMessaggio.From = New MailAddress(Da)
            InviaA = InviaA.Trim
            ' Recipients are separated by ";". Empty entries are skipped, so "a@x;;b@y;" adds two
            ' addresses.
            For Each indirizzo As String In Split(InviaA, ";")
                If indirizzo <> "" Then ObjMessaggio.To.Add(indirizzo)
            Next
            ObjMessaggio.Subject = oggetto
            ObjMessaggio.SubjectEncoding = System.Text.Encoding.ASCII

            If Allegato <> "" Then ObjMessaggio.Attachments.Add(New System.Net.Mail.Attachment(Allegato))
            ObjMessaggio.Body = Corpo
            Dim Emailclient As New SmtpClient(ServerSMTP)
            Emailclient.Credentials = New System.Net.NetworkCredential(Da, PasswordMail)
            ' Option Compare Text makes this test case-insensitive, so "s" also enables TLS.
            If SSLSIoNo = "S" Then 'Gestione del sistema TLS
                Emailclient.EnableSsl = True
            Else
                Emailclient.EnableSsl = False
            End If
            Emailclient.Send(ObjMessaggio)
            If Allegato <> "" Then
                ' Disposing the attachments releases the open handle on the attached file.
                ObjMessaggio.Attachments.Dispose()
            End If
            Return 1
        Catch ex As Exception
            Return 0
        End Try


    End Function

    ''' <summary>
    ''' toolc has the form "tool-accessory", split at the first "-": "T12-A3" gives tool T12 and
    ''' accessory A3. Tool and accessory offsets shift the probe position. The function moves the
    ''' head there, runs the probing cycle, polls until a nonzero reading arrives, parks the head
    ''' and returns that reading.
    ''' </summary>
    Public Function TastaTastatore(ByVal Head As Integer, ByVal form As Object, ByVal toolc As String) As Double
        Dim XOffsetT As Double = 0
        Dim YOffsetT As Double = 0
        Dim Tool As VStudioClass.Tools = Nothing
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim dZ As Double = 0
        If toolc <> "" Then
            Try
                Tool = VStudioClass.Tools.LoadToolFromFile(PathSettings & "\Settings\Tools.xml", toolc.Split("-")(0).Trim)
                ' The accessory is the one whose Code matches the text after the first "-" among
                ' the accessories loaded for that tool code.
                Dim ToolAcc As VStudioClass.ToolAccessories = VStudioClass.ToolAccessories.LoadFromFile(PathSettings & "\Settings\ToolAccessories.xml", toolc.Split("-")(0).Trim).Find(Function(p As VStudioClass.ToolAccessories) p.Code = toolc.Substring(toolc.IndexOf("-") + 1).Trim)
                YOffsetT = ToolAcc.OffsetL
                XOffsetT = ToolAcc.Offset
                dX = Tool.TouchingProbeOffset_X
                dY = Tool.TouchingProbeOffset_Y
                dZ = Tool.TouchingProbeOffset_Z
                ' LavorazioneShared is given the current machine before RoxyZ if it has none yet.
                ' RoxyZ uses the correction for the chosen head: RoxyZCorrection for head 1,
                ' RoxyZCorrection2 otherwise.
                If LavorazioneShared.Machine Is Nothing Then LavorazioneShared.Machine = macchina
                LavorazioneShared.RoxyZ(If(Head = 1, Tool.RoxyZCorrection, Tool.RoxyZCorrection2), Head, CLng(Tool.FixedSpeedZ))
            Catch ex As Exception
                ' A failed load only shows the message. Offsets assigned before the failure keep
                ' their values, and the rest stay 0.
                MsgBox(ex.Message)
            End Try

        End If
        ' A negative XTastatore uses straight offsets with Z at dZ. Otherwise the tool offsets are
        ' swapped between X and Y and Z is dZ + 90.
        If macchina.XTastatore < 0 Then
            If Head = 1 Then
                CallTxCnc("M38" & Chr(13), PlcResponse)
                CallTxCnc("G0 V0" & Chr(13), PlcResponse)
                CallTxCnc("G67 P" & macchina.ABBASSA_LAMA.ToString & Chr(13), PlcResponse)
                CallTxCnc("G67 P" & macchina.ABBASSA_TESTA.ToString & Chr(13), PlcResponse)
                ' Str always writes "." as the decimal mark and a leading space for non-negative
                ' values. With XTastatore 100, YTastatore 50, dX 2, dY 3, XOffsetT 1 and YOffsetT
                ' 4, this gives X 101 and Y 57.
                CallTxCnc("G0 X" & Str(macchina.XTastatore + dX - XOffsetT) & " Y" & Str(macchina.YTastatore + dY + YOffsetT) & " Z" & Str(dZ).Trim & " F" & macchina.Velocità_G0.ToString & Chr(13), PlcResponse)
            Else
                CallTxCnc("M39" & Chr(13), PlcResponse)
                CallTxCnc("G0 V0" & Chr(13), PlcResponse)
                CallTxCnc("G67 P" & macchina.ABBASSA_LAMA_2.ToString & Chr(13), PlcResponse)
                CallTxCnc("G67 P" & macchina.ABBASSA_TESTA_2.ToString & Chr(13), PlcResponse)
                ' Head 2 uses the same sums as head 1 plus OffsetTesta2 on X and Y.
                CallTxCnc("G0 X" & Str(macchina.XTastatore + dX + macchina.OffsetTesta2.X - XOffsetT) & " Y" & Str(macchina.YTastatore + dY + macchina.OffsetTesta2.Y + YOffsetT) & " Z" & Str(dZ).Trim & " F" & macchina.Velocità_G0.ToString & Chr(13), PlcResponse)
            End If
        Else
            If Head = 1 Then
                CallTxCnc("M38" & Chr(13), PlcResponse)
                CallTxCnc("G0 V0" & Chr(13), PlcResponse)
                CallTxCnc("G67 P" & macchina.ABBASSA_LAMA.ToString & Chr(13), PlcResponse)
                CallTxCnc("G67 P" & macchina.ABBASSA_TESTA.ToString & Chr(13), PlcResponse)
                ' With the same sample values, X = 100 - 3 - 4 = 93 and Y = 50 + 2 - 1 = 51.
                CallTxCnc("G0 X" & Str(macchina.XTastatore - dY - YOffsetT) & " Y" & Str(macchina.YTastatore + dX - XOffsetT) & " Z" & Str(dZ + 90).Trim & " F" & macchina.Velocità_G0.ToString & Chr(13), PlcResponse)
            Else
                CallTxCnc("M39" & Chr(13), PlcResponse)
                CallTxCnc("G0 V0" & Chr(13), PlcResponse)
                CallTxCnc("G67 P" & macchina.ABBASSA_LAMA_2.ToString & Chr(13), PlcResponse)
                CallTxCnc("G67 P" & macchina.ABBASSA_TESTA_2.ToString & Chr(13), PlcResponse)
                CallTxCnc("G0 X" & Str(macchina.XTastatore - dY + macchina.OffsetTesta2.X - YOffsetT) & " Y" & Str(macchina.YTastatore + dX + macchina.OffsetTesta2.Y - XOffsetT) & " Z" & Str(dZ + 90).Trim & " F" & macchina.Velocità_G0.ToString & Chr(13), PlcResponse)
            End If
        End If
        ' Blocks until the controller reports the move finished, so the probing commands that
        ' follow start from the target.
        AttendiFineIstruzioni(form)
        Dim revOFF As Boolean = False
        If toolc <> "" Then
            ' HeadOff selects the ABBASSA_LAMA value instead of ABBASSA_TESTA for the G68 step.
            ' With no tool code, the TESTA value is used.
            revOFF = Tool.HeadOff
        End If
        If Head = 1 Then
            If revOFF = True Then
                CallTxCnc("G68 P" & macchina.ABBASSA_LAMA.ToString & Chr(13), PlcResponse)
            Else
                CallTxCnc("G68 P" & macchina.ABBASSA_TESTA.ToString & Chr(13), PlcResponse)
            End If
        Else
            If revOFF = True Then
                CallTxCnc("G68 P" & macchina.ABBASSA_LAMA_2.ToString & Chr(13), PlcResponse)
            Else
                CallTxCnc("G68 P" & macchina.ABBASSA_TESTA_2.ToString & Chr(13), PlcResponse)
            End If

        End If
        ' "|" is then polled once a second. The "$" is stripped and the rest parsed with Val.
        CallTxCnc("M50 1" & Chr(13), PlcResponse)
        CallTxCnc("|" & Chr(13), PlcResponse)
        ' The loop ends only when a nonzero number comes back, so a reading of exactly 0 keeps it
        ' polling.
        Do Until Val(PlcResponse.ToString.ToUpper.Replace("$", "")) <> 0
            Thread.Sleep(1000)
            DoEvents(form.Dispatcher)
            CallTxCnc("|" & Chr(13), PlcResponse)
        Loop
        Dim Trov As Double = 0
        ' The loop guarantees a nonzero reading here, so one of these branches always assigns
        ' Trov.
        If Val(PlcResponse.ToString.ToUpper.Replace("$", "")) > 0 Then
            Trov = PlcResponse.ToString.ToUpper.Replace("$", "")
        ElseIf Val(PlcResponse.ToString.ToUpper.Replace("$", "")) < 0 Then
            Trov = PlcResponse.ToString.ToUpper.Replace("$", "")
        End If
        ' Parks the head: G67 with the head's ABBASSA_TESTA value, then V0 for head 1 or U0 for
        ' head 2, then M38 for either head.
        If Head = 1 Then CallTxCnc("G67 P" & macchina.ABBASSA_TESTA.ToString & Chr(13), PlcResponse) Else CallTxCnc("G67 P" & macchina.ABBASSA_TESTA_2.ToString & Chr(13), PlcResponse)
        If Head = 1 Then CallTxCnc("G0 V0" & Chr(13), PlcResponse) Else CallTxCnc("G0 U0" & Chr(13), PlcResponse)
        CallTxCnc("M38" & Chr(13), PlcResponse)
        Return Trov
    End Function

    ''' <summary>
    ''' Sends "G67 O1", then polls until the 131072 bit is set in the return code. There is no sleep
    ''' between polls, only a DoEvents.
    ''' </summary>
    Public Sub AttendiFineIstruzioni(ByVal form As Object)
        DoEvents(form.Dispatcher)
        PlcRetVal = CallTxCnc("G67 O1" & Chr(13), PlcResponse)
        Dim F As Boolean = True
        ' F forces at least one poll after the first send, even when that first return code
        ' already has the bit set.
        Do While (PlcRetVal And 131072) = 0 Or F
            If F = True Then
                F = False
            End If

            ' Takes the library choice from macchina.PLCBy, not ControlloBy. NOCNCAPI repeats "G67
            ' O1", and any other value sends only a carriage return.
            If macchina.PLCBy = PLCBYCODE.NOCNCAPI Then
                PlcRetVal = CallTxCnc("G67 O1" & Chr(13), PlcResponse)
            Else
                PlcRetVal = CallTxCnc(Chr(13), PlcResponse)
            End If
            DoEvents(form.Dispatcher)
        Loop
    End Sub
    ''' <summary>
    ''' Returns True only when the status reply has no "_", the low three bits of the return code
    ''' are clear, and each axis value found has the &amp;H20 bit set. The W axis counts only when
    ''' VirtualWAx is set.
    ''' </summary>
    Public Function AssiAzzerati() As Boolean
        Dim Temp As New StringBuilder(200)
        Dim Risultato As New StringBuilder(200)
        Dim VALORE As Long
        Dim iX As Integer
        Dim iY As Integer

        ' Uses its own buffer, so PlcResponse is left untouched.
        VALORE = CallTxCnc(Chr(1), Risultato)
        If InStr(Risultato.ToString, "_", CompareMethod.Text) Then
            Return False
        End If
        If (VALORE And &H7) Then
            Return False
        End If
        iX = InStr(Risultato.ToString, "X", CompareMethod.Text)
        iY = InStr(Risultato.ToString, "Y", CompareMethod.Text)

        ' X is read between the "X" and "Y" letters and Y between "Y" and "Z". "33" gives 33 And
        ' &H20 = 32, which is True, and "17" gives 0, which is False.
        VALORE = Mid(Risultato.ToString, iX + 1, iY - iX - 1).Trim
        AssiAzzerati = VALORE And &H20
        iX = iY
        iY = InStr(Risultato.ToString, "Z", CompareMethod.Text)
        VALORE = Mid(Risultato.ToString, iX + 1, iY - iX - 1).Trim
        AssiAzzerati = AssiAzzerati And (VALORE And &H20)

        ' From here each letter's value runs to the first non-digit. iY enters each block holding
        ' the previous block's stop position, and this equals iX only when the letter directly
        ' follows the previous value. For "Z33W..." with Z at position 7, iY reaches 10, so "33"
        ' is read.
        iX = InStr(Risultato.ToString, "Z", CompareMethod.Text)
        If iX Then
            For Kk As Integer = iX + 1 To Len(Risultato.ToString)
                iY = iY + 1
                If Not IsNumeric(Mid(Risultato.ToString, Kk, 1).ToString) Then Exit For
            Next
            VALORE = Mid(Risultato.ToString, iX + 1, iY - iX - 1).Trim
            AssiAzzerati = AssiAzzerati And (VALORE And &H20)
        End If

        iX = InStr(Risultato.ToString, "W", CompareMethod.Text)
        If iX Then
            For Kk As Integer = iX + 1 To Len(Risultato.ToString)
                iY = iY + 1
                If Not IsNumeric(Mid(Risultato.ToString, Kk, 1).ToString) Then Exit For
            Next
            VALORE = Mid(Risultato.ToString, iX + 1, iY - iX - 1).Trim
            ' W is parsed anyway, so iY advances even when VirtualWAx leaves it out of the result.
            If macchina.VirtualWAx Then AssiAzzerati = AssiAzzerati And (VALORE And &H20)
        End If

        iX = InStr(Risultato.ToString, "C", CompareMethod.Text)
        If iX Then
            For Kk As Integer = iX + 1 To Len(Risultato.ToString)
                iY = iY + 1
                If Not IsNumeric(Mid(Risultato.ToString, Kk, 1).ToString) Then Exit For
            Next
            VALORE = Mid(Risultato.ToString, iX + 1, iY - iX - 1).Trim
            AssiAzzerati = AssiAzzerati And (VALORE And &H20)
        End If

        iX = InStr(Risultato.ToString, "U", CompareMethod.Text)
        If iX Then
            For Kk As Integer = iX + 1 To Len(Risultato.ToString)
                iY = iY + 1
                If Not IsNumeric(Mid(Risultato.ToString, Kk, 1).ToString) Then Exit For
            Next
            VALORE = Mid(Risultato.ToString, iX + 1, iY - iX - 1).Trim
            AssiAzzerati = AssiAzzerati And (VALORE And &H20)
        End If

        iX = InStr(Risultato.ToString, "V", CompareMethod.Text)
        If iX Then
            For Kk As Integer = iX + 1 To Len(Risultato.ToString)
                iY = iY + 1
                If Not IsNumeric(Mid(Risultato.ToString, Kk, 1).ToString) Then Exit For
            Next
            VALORE = Mid(Risultato.ToString, iX + 1, iY - iX - 1).Trim
            AssiAzzerati = AssiAzzerati And (VALORE And &H20)
        End If
        If Not AssiAzzerati = True Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when no connection is open, and also for an axis letter not listed below. The
    ''' reply is read into a local buffer, not PlcResponse.
    ''' </summary>
    Public Function LeggiQuota(ByVal Asse As String) As Double
        Dim Temp As New StringBuilder(200)
        If RisultatoConnessione <> 1 Then Return 0
        CallTxCnc("@71 X2Y2Z2" & Chr(13), Temp)
        CallTxCnc(Chr(23) & Chr(13), Temp)
        Dim XZ As Integer = InStr(Temp.ToString, "Z", CompareMethod.Text)
        Dim XY As Integer = InStr(Temp.ToString, "Y", CompareMethod.Text)
        ' XV holds the position of "W" and XW the position of "V". The mapping below matches: valW
        ' comes from XV and valV from XW.
        Dim XV As Integer = InStr(Temp.ToString, "W", CompareMethod.Text)
        Dim XC As Integer = InStr(Temp.ToString, "C", CompareMethod.Text)
        Dim XU As Integer = InStr(Temp.ToString, "U", CompareMethod.Text)
        Dim XW As Integer = InStr(Temp.ToString, "V", CompareMethod.Text)
        ' X is read from the second character onward, which assumes the reply begins with the X
        ' letter. "X120.5Y-30Z10" gives X 120.5, Y -30 and Z 10.
        Dim xX As Double = EstraiNumericPart(Mid(Temp.ToString, 2))
        Dim valY As Double
        Dim valZ As Double
        Dim valW As Double
        Dim valC As Double
        Dim valU As Double
        Dim valV As Double
        If XY <> 0 Then
            ' Y is read between "Y" and "Z", so it depends on the Z letter being found.
            valY = Val(Mid(Temp.ToString, XY + 1, XZ - XY - 1))
        End If
        If XZ <> 0 Then
            valZ = EstraiNumericPart(Mid(Temp.ToString, XZ + 1))
        End If
        If XV <> 0 Then
            valW = EstraiNumericPart(Mid(Temp.ToString, XV + 1))
        End If
        If XC <> 0 Then
            valC = EstraiNumericPart(Mid(Temp.ToString, XC + 1))
        End If
        If XW <> 0 Then
            valV = EstraiNumericPart(Mid(Temp.ToString, XW + 1))
        End If
        If XU <> 0 Then
            valU = EstraiNumericPart(Mid(Temp.ToString, XU + 1))
        End If
        Select Case Asse.ToUpper
            Case "X"
                Return xX
            Case "Y"
                Return valY
            Case "Z"
                Return valZ
            Case "W"
                Return valW
            Case "C"
                Return valC
            Case "U"
                Return valU
            Case "V"
                Return valV
        End Select
    End Function

    ''' <summary>
    ''' Keeps the leading run of digits, "." and "-", then parses it with Val: "12.5Y3" gives 12.5.
    ''' An empty string or a lone "-" gives 0.
    ''' </summary>
    Public Function EstraiNumericPart(ByVal s As String) As Double
        Dim Risultato As String = ""
        For jj As Integer = 1 To s.Length
            If Not (IsNumeric(Mid(s, jj, 1)) Or Mid(s, jj, 1) = "." Or Mid(s, jj, 1) = "-") Then Exit For
            Risultato = Risultato & Mid(s, jj, 1)
        Next
        ' Val stops at the first character it cannot use, so "1-2" gives 1.
        Return Val(Risultato)
    End Function
End Module
