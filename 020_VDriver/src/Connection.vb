' Opens a serial link to a machine controller, finds a port and controller type that answer, then
' pushes setup commands and records the result in shared state, settings and marker files.
' Connessione drives the flow: it builds a list of candidate ports, tries the type stored in the
' machine model on the first port, and if that fails walks a fixed cascade of types over every
' port. On success it calls AggiornaParametriMacchinaDaPLC, SettaControloSuMacchinaCollegata and
' SettaMacchinaCollegataDiDefault, then sends configuration commands through
' LavorazioneShared.CallTxCnc. RisultatoConnessione is shared state: 1 makes Connessione return at
' once, and 0 makes CallTxCncNoEme return 0 without sending. DoEvents runs after each UI change so
' the status images and labels repaint while the blocking native calls run.
Imports System.Windows.Threading
Imports System.Windows.Input
Imports VStudioClass
Imports VStudioWDLL
Imports dorvoNix

''' <summary>
''' Module-level state is shared by every caller. RisultatoConnessione is the flag the connect,
''' disconnect and send routines all read or set.
''' </summary>
Module Connection
    Public frmImg As MainWindow
    ''' <summary>
    ''' Set to 1 only by a successful Connessione and to 0 by a failed one, by the exception handler
    ''' or by Disconnessione; it starts at 0.
    ''' </summary>
    Public RisultatoConnessione As Integer

#Region "DLL"


    ''' <summary>
    ''' Native open of the non-ISO channel. The first argument is the zero-based port number, with
    ''' 1000 added for the GOYA and BOTTICELLI types. The second is a controller type code. The
    ''' result is compared with TxCnCError.Err_None.
    ''' </summary>
    Public Declare Function OpenCnc Lib "comcnc.dll" (ByVal Com As Integer, ByVal CncType As Integer, ByVal mode As Integer, ByVal Debug1 As Integer) As Integer
    Public Declare Function CloseCnc Lib "comcnc.dll" () As Integer
    ''' <summary>
    ''' Sends one command string and fills the StringBuilder with the controller's reply; callers
    ''' then parse the reply text before a "$" marker.
    ''' </summary>
    Public Declare Function TxCnc Lib "comcnc.dll" (ByVal Comando As String, ByVal Risposta As System.Text.StringBuilder) As Integer
    Public Declare Function TimeoutCnc Lib "comcnc.dll" (ByVal n As Integer) As Integer
#End Region

    ''' <summary>
    ''' Connects only when not already connected. It always ends with the status images showing
    ''' connected or disconnected and the cursor restored, unless AggiornaParametriMacchinaDaPLC
    ''' ends the process.
    ''' </summary>
    Sub Connessione()
        ' A second call after a successful connection does nothing, so the open channel is not
        ' closed and reopened.
        If RisultatoConnessione = 1 Then Exit Sub
        ' The wait cursor is reset to Arrow on the normal path and in the Catch, but not on this
        ' early exit because it is set after it.
        VariabiliGlobali.frmI.Cursor = Cursors.Wait
        DoEvents(VariabiliGlobali.frmI.Dispatcher)
        If LavorazioneShared.VSettings Is Nothing Then
            ' Settings are loaded lazily here because COMList(0) below reads SerialComPort from
            ' them.
            LavorazioneShared.VSettings = New VStudioClass.Setting(LavorazioneShared.PathSettings & "\settings\settings.xml")
        End If

        ' Closes any non-ISO channel left open by an earlier attempt before a new OpenCnc is
        ' issued.
        CloseCnc()

        VariabiliGlobali.frmI.imgConnected.Visibility = Windows.Visibility.Hidden
        VariabiliGlobali.frmI.imgDisconnected.Visibility = Windows.Visibility.Hidden
        VariabiliGlobali.frmI.imgConnecting.Visibility = Windows.Visibility.Visible
        DoEvents(VariabiliGlobali.frmI.Dispatcher)
        Try
            Dim COMList As New List(Of Integer)
            ' The stored port goes first so it is tried before any other; "COM3" becomes 3 through
            ' implicit conversion to Integer.
            COMList.Add(LavorazioneShared.VSettings.SerialComPort.Replace("COM", ""))
            Dim SerialPort As String
            For Each SerialPort In My.Computer.Ports.SerialPortNames
                ' Adds each other port whose name reduces to a number, is not already listed and
                ' is not 0. Example: stored COM3 with ports COM1 and COM3 gives the list {3, 1}.
                If IsNumeric(SerialPort.Replace("COM", "")) AndAlso
                    Not COMList.Contains(SerialPort.Replace("COM", "")) AndAlso
                    Not SerialPort.Replace("COM", "").Trim = "0" Then COMList.Add(CInt(SerialPort.Replace("COM", "")))
                DoEvents(VariabiliGlobali.frmI.Dispatcher)
            Next

            Dim ComTrovata As Integer
            VariabiliGlobali.frmI.lblConnection1.Visibility = Windows.Visibility.Visible
            VariabiliGlobali.frmI.lblConnection2.Visibility = Windows.Visibility.Visible
            ' The Select below uses the PLCModel of a freshly loaded MachineModel and tries only
            ' COMList(0). It also sets Controllo and ControlloBy, which are copied to Machine if
            ' the open succeeds.
            DoEvents(VariabiliGlobali.frmI.Dispatcher)

            '0 - CUT (rubens 4) / 1 - ZERO (GOYA 3) / 3 - CERAM (cut riduttore) / 5 - CUT2 (rubens 6 - doppia testa)
            Select Case New VStudioClass.MachineModel(True).PLCModel
                Case EnumClass.PLC.GOYA
                    VariabiliGlobali.frmI.lblConnection1.Content = "COM" & COMList(0).ToString
                    VariabiliGlobali.frmI.lblConnection2.Content = "GOYA"
                    DoEvents(VariabiliGlobali.frmI.Dispatcher)
                    ' The port argument is 1000 + port - 1, so COM3 becomes 1002; type code 3.
                    LavorazioneShared.PlcRetVal = OpenCnc(1000 + COMList(0) - 1, 3, 2, 1)
                    LavorazioneShared.Controllo = EnumClass.PLC.GOYA
                    LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.CODE
                Case EnumClass.PLC.BOTTICELLI
                    VariabiliGlobali.frmI.lblConnection1.Content = "COM" & COMList(0).ToString
                    VariabiliGlobali.frmI.lblConnection2.Content = "BOTTICELLI"
                    DoEvents(VariabiliGlobali.frmI.Dispatcher)
                    ' Same offset rule as the GOYA branch, with type code 7.
                    LavorazioneShared.PlcRetVal = OpenCnc(1000 + COMList(0) - 1, 7, 2, 1)
                    LavorazioneShared.Controllo = EnumClass.PLC.BOTTICELLI
                    LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.CODE
                Case EnumClass.PLC.RUBENS
                    VariabiliGlobali.frmI.lblConnection1.Content = "COM" & COMList(0).ToString
                    VariabiliGlobali.frmI.lblConnection2.Content = "RUBENS"
                    DoEvents(VariabiliGlobali.frmI.Dispatcher)
                    ' No 1000 offset here, so COM3 becomes 2. Type 5 is tried first and type 4
                    ' only if type 5 fails.
                    LavorazioneShared.PlcRetVal = OpenCnc(COMList(0) - 1, 5, 2, 1)
                    If LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Err_None Then
                        LavorazioneShared.PlcRetVal = OpenCnc(COMList(0) - 1, 4, 2, 1)
                    End If
                    LavorazioneShared.Controllo = EnumClass.PLC.RUBENS
                    LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.CODE
                Case EnumClass.PLC.ROXY10
                    VariabiliGlobali.frmI.lblConnection1.Content = "COM" & COMList(0).ToString
                    VariabiliGlobali.frmI.lblConnection2.Content = "T1100"
                    DoEvents(VariabiliGlobali.frmI.Dispatcher)
                    ' ISO controllers open through beldenoISOClass with type codes 100 to 103 and no
                    ' 1000 offset. The last path argument is the application folder with a
                    ' trailing backslash.
                    LavorazioneShared.PlcRetVal = beldenoISOClass.inOpenCnc(COMList(0) - 1, 100, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                    LavorazioneShared.Controllo = EnumClass.PLC.ROXY10
                    LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.ISO
                Case EnumClass.PLC.ROXY6
                    VariabiliGlobali.frmI.lblConnection1.Content = "COM" & COMList(0).ToString
                    VariabiliGlobali.frmI.lblConnection2.Content = "T1006"
                    DoEvents(VariabiliGlobali.frmI.Dispatcher)
                    LavorazioneShared.PlcRetVal = beldenoISOClass.inOpenCnc(COMList(0) - 1, 101, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                    LavorazioneShared.Controllo = EnumClass.PLC.ROXY6
                    LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.ISO
                Case EnumClass.PLC.EI400
                    VariabiliGlobali.frmI.lblConnection1.Content = "COM" & COMList(0).ToString
                    VariabiliGlobali.frmI.lblConnection2.Content = "EI400"
                    DoEvents(VariabiliGlobali.frmI.Dispatcher)
                    LavorazioneShared.PlcRetVal = beldenoISOClass.inOpenCnc(COMList(0) - 1, 102, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                    LavorazioneShared.Controllo = EnumClass.PLC.EI400
                    LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.ISO
                Case EnumClass.PLC.EI800
                    VariabiliGlobali.frmI.lblConnection1.Content = "COM" & COMList(0).ToString
                    VariabiliGlobali.frmI.lblConnection2.Content = "EI800"
                    DoEvents(VariabiliGlobali.frmI.Dispatcher)
                    LavorazioneShared.PlcRetVal = beldenoISOClass.inOpenCnc(COMList(0) - 1, 103, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                    LavorazioneShared.Controllo = EnumClass.PLC.EI800
                    LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.ISO
            End Select

            ' -1 marks "no port found" and stays that way unless a branch below assigns a real
            ' port number.
            ComTrovata = -1      'COM non trovata 
            ' The cascade runs only if the model-based attempt neither succeeded nor returned
            ' Riconnessione.
            If LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Err_None And LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Riconnessione Then
                ' For each port in list order it tries types 5 and 4, then GOYA (3) and BOTTICELLI
                ' (7) with the 1000 offset, then ISO types 100 to 103. Controllo, ControlloBy and
                ' the labels are set before each attempt, so after a success they describe the
                ' type that opened.
                For Each i In COMList
                    VariabiliGlobali.frmI.lblConnection1.Content = "COM" & i.ToString
                    VariabiliGlobali.frmI.lblConnection2.Content = "RUBENS 6"
                    DoEvents(VariabiliGlobali.frmI.Dispatcher)
                    LavorazioneShared.Controllo = EnumClass.PLC.RUBENS
                    LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.CODE
                    LavorazioneShared.PlcRetVal = OpenCnc(i - 1, 5, 2, 1)
                    If LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Err_None Then
                        VariabiliGlobali.frmI.lblConnection1.Content = "COM" & i.ToString
                        VariabiliGlobali.frmI.lblConnection2.Content = "RUBENS 3"
                        DoEvents(VariabiliGlobali.frmI.Dispatcher)
                        LavorazioneShared.Controllo = EnumClass.PLC.RUBENS
                        LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.CODE
                        LavorazioneShared.PlcRetVal = OpenCnc(i - 1, 4, 2, 1)
                        If LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Err_None Then
                            VariabiliGlobali.frmI.lblConnection1.Content = "COM" & i.ToString
                            VariabiliGlobali.frmI.lblConnection2.Content = "GOYA"
                            DoEvents(VariabiliGlobali.frmI.Dispatcher)
                            LavorazioneShared.Controllo = EnumClass.PLC.GOYA
                            LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.CODE
                            LavorazioneShared.PlcRetVal = OpenCnc(1000 + i - 1, 3, 2, 1)
                            If LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Err_None Then
                                VariabiliGlobali.frmI.lblConnection1.Content = "COM" & i.ToString
                                VariabiliGlobali.frmI.lblConnection2.Content = "BOTTICELLI"
                                DoEvents(VariabiliGlobali.frmI.Dispatcher)
                                LavorazioneShared.Controllo = EnumClass.PLC.BOTTICELLI
                                LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.CODE
                                LavorazioneShared.PlcRetVal = OpenCnc(1000 + i - 1, 7, 2, 1)
                                ' From here on a Riconnessione result also stops the cascade for
                                ' this port. Because it is not zero, the loop then moves on to the
                                ' next port.
                                If LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Err_None And LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Riconnessione Then
                                    VariabiliGlobali.frmI.lblConnection1.Content = "COM" & i.ToString
                                    VariabiliGlobali.frmI.lblConnection2.Content = "T1100"
                                    DoEvents(VariabiliGlobali.frmI.Dispatcher)
                                    LavorazioneShared.Controllo = EnumClass.PLC.ROXY10
                                    LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.ISO
                                    LavorazioneShared.PlcRetVal = beldenoISOClass.inOpenCnc(i - 1, 100, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                                    If LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Err_None And LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Riconnessione Then
                                        VariabiliGlobali.frmI.lblConnection1.Content = "COM" & i.ToString
                                        VariabiliGlobali.frmI.lblConnection2.Content = "T1006"
                                        DoEvents(VariabiliGlobali.frmI.Dispatcher)
                                        LavorazioneShared.Controllo = EnumClass.PLC.ROXY6
                                        LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.ISO
                                        LavorazioneShared.PlcRetVal = beldenoISOClass.inOpenCnc(i - 1, 101, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                                        If LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Err_None And LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Riconnessione Then
                                            VariabiliGlobali.frmI.lblConnection1.Content = "COM" & i.ToString
                                            VariabiliGlobali.frmI.lblConnection2.Content = "EI400"
                                            DoEvents(VariabiliGlobali.frmI.Dispatcher)
                                            LavorazioneShared.Controllo = EnumClass.PLC.EI400
                                            LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.ISO
                                            LavorazioneShared.PlcRetVal = beldenoISOClass.inOpenCnc(i - 1, 102, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                                            If LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Err_None And LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Riconnessione Then
                                                VariabiliGlobali.frmI.lblConnection1.Content = "COM" & i.ToString
                                                VariabiliGlobali.frmI.lblConnection2.Content = "EI800"
                                                DoEvents(VariabiliGlobali.frmI.Dispatcher)
                                                LavorazioneShared.Controllo = EnumClass.PLC.EI800
                                                LavorazioneShared.ControlloBy = EnumClass.PLCBYCODE.ISO
                                                LavorazioneShared.PlcRetVal = beldenoISOClass.inOpenCnc(i - 1, 103, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Only a zero return marks the port found. The loop stops at the first such
                    ' port, so earlier ports in COMList win.
                    If LavorazioneShared.PlcRetVal = 0 Then
                        ComTrovata = i
                        Exit For
                    End If
                Next
            ElseIf LavorazioneShared.PlcRetVal <> VStudioClass.EnumClass.TxCnCError.Riconnessione Then
                ' Reached when the first attempt returned Err_None. A Riconnessione result from
                ' that attempt leaves ComTrovata at -1, and the code below handles it as a failed
                ' connection.
                ComTrovata = COMList(0)           'COM trovata
            End If

            ' Progress labels and the connecting image are hidden on both outcomes before the
            ' result images are shown.
            VariabiliGlobali.frmI.lblConnection1.Visibility = Windows.Visibility.Hidden
            VariabiliGlobali.frmI.lblConnection2.Visibility = Windows.Visibility.Hidden
            VariabiliGlobali.frmI.imgConnecting.Visibility = Windows.Visibility.Hidden
            DoEvents(VariabiliGlobali.frmI.Dispatcher)

            ' Failure path: the flag, Machine.Connected and the machine status all say
            ' disconnected. The cursor is restored after the If.
            If ComTrovata = -1 Then
                RisultatoConnessione = 0
                LavorazioneShared.Machine.Connected = False
                VariabiliGlobali.frmI.imgConnected.Visibility = Windows.Visibility.Hidden
                VariabiliGlobali.frmI.imgDisconnected.Visibility = Windows.Visibility.Visible
                DoEvents(VariabiliGlobali.frmI.Dispatcher)
                LavorazioneShared.StatoMacchina(VStudioClass.EnumClass.MachineStatus.Disconnected)


            Else
                ' Success path. The flag and Machine fields are set before
                ' AggiornaParametriMacchinaDaPLC runs, because DaSincronazzare reads
                ' Machine.Connected.
                VariabiliGlobali.frmI.imgConnected.Visibility = Windows.Visibility.Visible
                VariabiliGlobali.frmI.imgDisconnected.Visibility = Windows.Visibility.Hidden
                DoEvents(VariabiliGlobali.frmI.Dispatcher)
                RisultatoConnessione = 1
                ' Copies the type found by the probe into the shared machine, so later sends route
                ' by Machine.PLCBy.
                LavorazioneShared.Machine.PLCModel = LavorazioneShared.Controllo
                LavorazioneShared.Machine.PLCBy = LavorazioneShared.ControlloBy
                LavorazioneShared.Machine.Connected = True

                ' This call can end the process, for example after a backup restore or when backup
                ' mode is not set.
                AggiornaParametriMacchinaDaPLC()

                Try
                    Dim StrModel As String = ""
                    Dim ci, cl As Integer
                    ' The model code is the reply before the first ".", or before "$" if there is
                    ' no ".". Example: "123456.0$" gives "123456", and Substring keeps length - 5
                    ' characters with a minimum of 1, so CInt gives 1. A reply without "$" leaves
                    ' StrModel empty, and Substring then throws into the Catch below.
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%81 Q200" & vbCr, LavorazioneShared.PlcResponse)
                    ci = InStr(LavorazioneShared.PlcResponse.ToString, "$")
                    If ci Then
                        cl = InStr(LavorazioneShared.PlcResponse.ToString, ".")
                        If cl Then
                            StrModel = Strings.Left(LavorazioneShared.PlcResponse.ToString, cl - 1)
                        Else
                            StrModel = Strings.Left(LavorazioneShared.PlcResponse.ToString, ci - 1)
                        End If

                    End If
                    ' The controller type is written to the entry that is currently selected. Only
                    ' then is the selection moved to the model read from the controller, so the
                    ' order decides which entry receives PLCModel and PLCBy.
                    SettaControloSuMacchinaCollegata(LavorazioneShared.Controllo, LavorazioneShared.ControlloBy)
                    SettaMacchinaCollegataDiDefault(VStudioClass.MachineModel.CodStringaModello(CInt(StrModel.Substring(0, Math.Max(StrModel.Length - 5, 1)))))
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

                ' Status becomes Connected even if the model lookup above failed and showed a
                ' message.
                LavorazioneShared.StatoMacchina(VStudioClass.EnumClass.MachineStatus.Connected)

                ' The version text is prefixed with ";" for CODE controllers and "*" for ISO ones;
                ' no vbCr is appended to either.
                If LavorazioneShared.Machine.PLCBy = EnumClass.PLCBYCODE.CODE Then
                    LavorazioneShared.CallTxCnc(";SmartCut version " & My.Application.Info.Version.ToString, LavorazioneShared.PlcResponse)
                Else
                    LavorazioneShared.CallTxCnc("*SmartCut version " & My.Application.Info.Version.ToString, LavorazioneShared.PlcResponse)
                End If


                ' A bare control character is sent for every controller type before the optional
                ' commands below.
                LavorazioneShared.CallTxCnc(Chr(12), LavorazioneShared.PlcResponse)

                If LavorazioneShared.Machine.Stations = 2 Then
                    'full screen secondo lavor
                    LavorazioneShared.CallTxCnc("T11" & vbCr, LavorazioneShared.PlcResponse)
                End If

                If LavorazioneShared.Machine.VisualizzareTastieraSoftware = True Then
                    LavorazioneShared.CallTxCnc("&30,100" & vbCr, LavorazioneShared.PlcResponse)
                End If

                Dim Risposta As String
                If LavorazioneShared.Machine.PLCBy = EnumClass.PLCBYCODE.CODE Then

                    ' "%80" is queried only on CODE controllers, and only the first character of
                    ' its reply is used.
                    LavorazioneShared.CallTxCnc("%80" & vbCr, LavorazioneShared.PlcResponse)
                    Risposta = Strings.Left(LavorazioneShared.PlcResponse.ToString, 1)

                    ' Only a reply starting with 0 sets the multiplier; an empty or other first
                    ' character leaves it unchanged.
                    If Risposta = "0" Then
                        'Cut o Zero singola testa
                        LavorazioneShared.MoltiplicatoreVelocità = 2
                    End If
                End If

                ' The deceleration parameter is sent through OutCommand rather than CallTxCnc, so
                ' it follows whatever path OutCommand uses.
                LavorazioneShared.OutCommand("G57#" & LavorazioneShared.Machine.DecelerationParmameter.ToString, False)
                LavorazioneShared.CallTxCnc("Q100=40000" & vbCr, LavorazioneShared.PlcResponse)
                ' Chr(16) is sent here only for non-ISO controllers; ISO controllers receive it as
                ' the last step of the success path instead.
                If LavorazioneShared.Machine.PLCBy <> VStudioClass.EnumClass.PLCBYCODE.ISO Then LavorazioneShared.CallTxCnc(Chr(16), LavorazioneShared.PlcResponse)
                LavorazioneShared.CallTxCnc("M15" & vbCr, LavorazioneShared.PlcResponse)

                ' Storing the port that answered makes the next Connessione try it first through
                ' COMList(0).
                LavorazioneShared.VSettings.SerialComPort = ComTrovata
                LavorazioneShared.VSettings.WriteToXml()

                ' ISO only: the FC values are sent as text with "," replaced by ".", so a comma
                ' decimal separator from the current culture does not reach the controller.
                If LavorazioneShared.Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.ISO Then

                    LavorazioneShared.CallTxCnc("RESETRESUME", LavorazioneShared.PlcResponse)
                    LavorazioneShared.CallTxCnc("FC 1=" & (LavorazioneShared.Machine.Dimensione.Width + LavorazioneShared.Machine.ExtraCorsaDestra).ToString.Replace(",", "."), LavorazioneShared.PlcResponse)
                    LavorazioneShared.CallTxCnc("FC 2=" & (LavorazioneShared.Machine.Dimensione.Height + LavorazioneShared.Machine.ExtraCorsaSuperiore).ToString.Replace(",", "."), LavorazioneShared.PlcResponse)
                    If LavorazioneShared.Machine.ZeroPezzo.X > 0 Then
                        ' Example: ZeroPezzo.X = 10 sends "FC 3=-9". A zero or negative X sends
                        ' the fixed -5 below.
                        LavorazioneShared.CallTxCnc("FC 3=" & (-LavorazioneShared.Machine.ZeroPezzo.X + 1).ToString.Replace(",", "."), LavorazioneShared.PlcResponse)
                    Else
                        LavorazioneShared.CallTxCnc("FC 3=-5", LavorazioneShared.PlcResponse)
                    End If
                    If LavorazioneShared.Machine.ZeroPezzo.Y > 0 Then
                        LavorazioneShared.CallTxCnc("FC 4=" & (-LavorazioneShared.Machine.ZeroPezzo.Y + 1).ToString.Replace(",", "."), LavorazioneShared.PlcResponse)
                    Else
                        LavorazioneShared.CallTxCnc("FC 4=-5", LavorazioneShared.PlcResponse)
                    End If
                End If

                ' GestioneBarriere is refreshed from BarriereAttive now that the controller link
                ' is open.
                LavorazioneShared.GestioneBarriere = LavorazioneShared.BarriereAttive()

                ' -1 means a ratio is not configured; both X and Y must be configured for the
                ' roller check to run.
                If LavorazioneShared.Machine.StepRatioX <> -1 And LavorazioneShared.Machine.StepRatioY <> -1 Then
                    ' lettura asse rullo
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%51 XYZ" & vbCr, LavorazioneShared.PlcResponse)
                    Dim StrAppoggio() As String
                    ' After "$" and "X" are removed, "Y" and "Z" become "/" separators. Example:
                    ' "X10.00,3Y20.00,4Z1,0$" splits into "10.00,3", "20.00,4" and "1,0", giving
                    ' X=10, Xa=3, Y=20, Ya=4. A reply without the expected commas makes the Split
                    ' index throw into the outer Catch.
                    StrAppoggio = LavorazioneShared.PlcResponse.ToString.Replace("$", "").Replace("X", "").Replace("Y", "/").Replace("Z", "/").Split(CChar("/"))


                    Dim X As Double = Val(StrAppoggio(0).Split(","c)(0))
                    Dim Xa As Double = Val(StrAppoggio(0).Split(","c)(1))
                    Dim Y As Double = Val(StrAppoggio(1).Split(","c)(0))
                    Dim Ya As Double = Val(StrAppoggio(1).Split(","c)(1))

                    ' The ratios are rewritten only when either differs from the configured one.
                    ' The second value read from the controller is sent back unchanged, rounded to
                    ' an integer.
                    If X <> LavorazioneShared.Machine.StepRatioX Or Y <> LavorazioneShared.Machine.StepRatioY Then

                        ' cambio
                        Dim Xrull As Double = CDbl(Format(LavorazioneShared.Machine.StepRatioX, "0.00"))
                        ' Both configured ratios are rounded to two decimals before being sent.
                        Dim Yrull As Double = CDbl(Format(LavorazioneShared.Machine.StepRatioY, "0.00"))
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)
                        ' Every axis write in this method uses the same sequence: "&2", then "@51"
                        ' with the new value, then "@99", then "&2" again.
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@51 X" & Trim(Str(Format(Xrull, "0.00"))) & "," & Trim(Str(Format(Xa, "0"))) & " Y" & Trim(Str(Format(Yrull, "0.00"))) & "," & Trim(Str(Format(Ya, "0"))) & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@99" & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)

                        ' The marker file records that the X/Y ratios were rewritten on this
                        ' connection.
                        System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\_roxyneeded.dat", "1")


                    End If
                End If


                ' Unlike X/Y, the loader C ratio is written on every connection without comparing
                ' it to the current value. Ca is the text after the first comma; for example
                ' "$12.50,400" gives 400.
                If LavorazioneShared.Machine.Caricatore = True AndAlso LavorazioneShared.Machine.StepRatioC <> -1 Then
                    ' lettura asse rullo
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%51 C" & vbCr, LavorazioneShared.PlcResponse)
                    Dim StrAppoggio As String
                    StrAppoggio = LavorazioneShared.PlcResponse.ToString.Replace("$", "")
                    Dim i As Integer
                    i = InStr(StrAppoggio, ",")
                    Dim Ca As Double = CDbl(Format(Val(Mid(StrAppoggio, i + 1)), "0.00"))

                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@51 C" & Trim(Str(Format(LavorazioneShared.Machine.StepRatioC, "0.00"))) & "," & Trim(Str(Format(Ca, "0"))) & vbCr, LavorazioneShared.PlcResponse)
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@99" & vbCr, LavorazioneShared.PlcResponse)
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)
                End If

                ' V and U ratios are handled only on machines with the motorised knob; U also
                ' needs two heads.
                If LavorazioneShared.Machine.PomelloneMotorizzato = True Then
                    If LavorazioneShared.Machine.StepRatioV <> -1 Then
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%51 V" & vbCr, LavorazioneShared.PlcResponse)
                        Dim StrAppoggio As String
                        StrAppoggio = LavorazioneShared.PlcResponse.ToString.Replace("$", "")
                        Dim i As Integer
                        i = InStr(StrAppoggio, ",")
                        ' Same parsing as the C axis: the text after the first comma, rounded.
                        Dim VAc As Double = CDbl(Format(Val(Mid(StrAppoggio, i + 1)), "0.00"))


                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@51 V" & Trim(Str(Format(LavorazioneShared.Machine.StepRatioV, "0.00"))) & "," & Trim(Str(Format(VAc, "0"))) & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@99" & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)

                    End If

                    If LavorazioneShared.Machine.HeadsNumber = 2 _
                               AndAlso LavorazioneShared.Machine.StepRatioU <> -1 Then
                        'lettura asse rullo
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%51 U" & vbCr, LavorazioneShared.PlcResponse)
                        Dim sa As String
                        Dim i As Integer
                        sa = LavorazioneShared.PlcResponse.ToString.Replace("$", "")
                        i = InStr(sa, ",")
                        Dim Uac As Double = CDbl(Format(Val(Mid(sa, i + 1)), "0.00"))
                        ' Here the first "&2" is sent after the read, but the resulting sequence
                        ' matches the other axes.
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)

                        ' cambio
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@51 U" & Trim(Str(Format(LavorazioneShared.Machine.StepRatioU, "0.00"))) & "," & Trim(Str(Format(Uac, "0"))) & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@99" & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)

                    End If
                End If
                ' The motor current reply is stored with "$" removed and is not otherwise parsed
                ' here.
                If LavorazioneShared.Machine.CorrenteCambioUtensile <> -1 Then
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%12 XYZ" & vbCr, LavorazioneShared.PlcResponse)
                    LavorazioneShared.CorrenteMotori = LavorazioneShared.PlcResponse.ToString.Replace("$", "")
                End If
                Dim Gruppo As String
                Dim Singolo As String
                ' "H" and "V" select their own strings; any other installation mode uses the
                ' oblique ones.
                If LavorazioneShared.VSettings.InstallationMode = "H" Then
                    Gruppo = LavorazioneShared.Machine.At54Horizontal
                    Singolo = LavorazioneShared.Machine.At12Horizontal
                ElseIf LavorazioneShared.VSettings.InstallationMode = "V" Then
                    Gruppo = LavorazioneShared.Machine.At54Vertical
                    Singolo = LavorazioneShared.Machine.At12Vertical
                Else
                    Gruppo = LavorazioneShared.Machine.At54Oblique
                    Singolo = LavorazioneShared.Machine.At12Oblique
                End If
                ' "@99" is sent once, after Singolo then Gruppo, and only if at least one of them
                ' was non-empty.
                Dim BadAtSetted As Boolean = False
                If Singolo <> "" Then
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc(Singolo & vbCr, LavorazioneShared.PlcResponse)
                    BadAtSetted = True
                End If
                If Gruppo <> "" Then
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc(Gruppo & vbCr, LavorazioneShared.PlcResponse)
                    BadAtSetted = True
                End If
                If BadAtSetted = True Then LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@99" & vbCr, LavorazioneShared.PlcResponse)
                ' The marker file holds 1 while connected; Disconnessione overwrites it with 0.
                System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\_connected.dat", 1)
                ' ISO controllers get Chr(16) only here, after all configuration has been sent.
                If LavorazioneShared.Machine.PLCBy = EnumClass.PLCBYCODE.ISO Then LavorazioneShared.CallTxCnc(Chr(16), LavorazioneShared.PlcResponse)


            End If

            ' Cursor restore for both the connected and not-connected outcomes.
            VariabiliGlobali.frmI.Cursor = Cursors.Arrow
        Catch ex As Exception

            ' Any exception in the connect sequence leaves the UI and flags in the disconnected
            ' state. StatoMacchina is not updated on this path.
            VariabiliGlobali.frmI.imgConnected.Visibility = Windows.Visibility.Hidden
            VariabiliGlobali.frmI.imgDisconnected.Visibility = Windows.Visibility.Visible
            DoEvents(VariabiliGlobali.frmI.Dispatcher)
            RisultatoConnessione = 0
            LavorazioneShared.Machine.Connected = False
            VariabiliGlobali.frmI.Cursor = Cursors.Arrow
        End Try

    End Sub


    ''' <summary>
    ''' Resets RisultatoConnessione so the next Connessione runs in full and CallTxCncNoEme stops
    ''' sending.
    ''' </summary>
    Sub Disconnessione()

        ' The ISO channel is closed based on the stored model's PLCBy and the live ControlloBy.
        ' CloseCnc always runs.
        If New VStudioClass.MachineModel(True).PLCBy = VStudioClass.EnumClass.PLCBYCODE.ISO OrElse LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.ISO Then beldenoISOClass.inCloseCnc()
        CloseCnc()
        RisultatoConnessione = 0
        VariabiliGlobali.frmI.imgConnected.Visibility = Windows.Visibility.Hidden
        VariabiliGlobali.frmI.imgDisconnected.Visibility = Windows.Visibility.Visible
        DoEvents(VariabiliGlobali.frmI.Dispatcher)
        ' Writes 0 over the marker that the success path of Connessione sets to 1.
        System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\_connected.dat", 0)

    End Sub
    ''' <summary>
    ''' Dispatcher.Invoke at Background priority waits until higher-priority work such as rendering
    ''' and input has been processed. This is the usual WPF way to let the UI repaint in the middle
    ''' of a long method on the UI thread.
    ''' </summary>
    Sub DoEvents(ByVal dispatch As Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' The empty body is intentional: only the wait for the queued call matters.
    ''' </summary>
    Private Sub DoEventsHandler()
    End Sub

#Region "Funzioni di lettura scrittura su PLC"


    ''' <summary>
    ''' Returns 0 without sending when not connected. Otherwise it sends through the ISO class or
    ''' the native TxCnc depending on ControlloBy.
    ''' </summary>
    Public Function CallTxCncNoEme(ByVal Comando As String, ByRef Risposta As System.Text.StringBuilder) As Long
        Dim ReturnValue As Long

        If RisultatoConnessione = 0 Then Return 0

        If Comando.StartsWith("VVC") Then
            Dim machinemodel As New VStudioClass.MachineModel(True)
            ' Commands starting with "VVC" are looked up by exact match in the model's mask table
            ' and replaced by their ISO command. An unmatched command passes through unchanged. A
            ' new MachineModel is built on each such call.
            Dim trovato As Long = machinemodel.VirtualSelnovelCommandMask.FindIndex(Function(p) p.VVC = Comando)
            If trovato >= 0 Then
                Comando = machinemodel.VirtualSelnovelCommandMask(trovato).ISOCommand
            End If

        End If

        If LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.ISO Then
            ReturnValue = beldenoISOClass.inTxCnc(Comando, Risposta)
        Else
            ReturnValue = TxCnc(Comando, Risposta)
        End If


        Return ReturnValue
    End Function

    ''' <summary>
    ''' Works in two passes over machinemodels.xml. The first clears the first entry whose Selected
    ''' is true and saves; the second reloads the file, selects the first entry whose Model matches
    ''' and saves. The "true"/"false" text of Selected is converted to Boolean through late binding.
    ''' </summary>
    Public Sub SettaMacchinaCollegataDiDefault(ByVal MachineModel As String)
        Dim attr As Boolean = False
        Dim appdoc As XDocument = XDocument.Load(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")

        For Each machine As Object In appdoc.Descendants("MachineModels")

            If machine.Element("Selected").Value Then
                machine.Element("Selected").SetValue(False)
                appdoc.Save(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")
                Exit For
            End If
        Next

        ' Reloading picks up the file just saved by the first pass before the second pass searches
        ' it.
        appdoc = XDocument.Load(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")
        For Each machine As Object In appdoc.Descendants("MachineModels")
            If machine.Element("Model").Value = MachineModel Then
                machine.Element("Selected").SetValue(True)
                appdoc.Save(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")
                attr = True
                Exit For
            End If
        Next


        ' When no entry matches, the first pass has already cleared the selection. The message is
        ' then shown and End terminates the process.
        If attr = False Then
            MsgBox("Critical error. Machine " & MachineModel & " non found in file MachineModel.xml." & vbCrLf & "Vstudio Upgrade is needed.", MsgBoxStyle.Critical)

            End

        End If
    End Sub

    ''' <summary>
    ''' Writes the enum values as integers into the first entry whose Selected is true. With no
    ''' selected entry, nothing is written or saved.
    ''' </summary>
    Public Sub SettaControloSuMacchinaCollegata(Controllo As EnumClass.PLC, controlloby As EnumClass.PLCBYCODE)

        Dim appdoc As XDocument = XDocument.Load(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")
        For Each machine As Object In appdoc.Descendants("MachineModels")
            If machine.Element("Selected").Value Then
                machine.Element("PLCModel").SetValue(CInt(Controllo))
                machine.Element("PLCBy").SetValue(CInt(controlloby))
                appdoc.Save(LavorazioneShared.PathSettings & "\settings\machinemodels.xml")
                Exit For
            End If
        Next


    End Sub

    ''' <summary>
    ''' Loads settings, crop marks and tools, then checks the controller's E0 table. It returns
    ''' normally only when E0[997][2] is 9999 or all checked rows are zero and DaSincronazzare
    ''' returns False. Every other outcome shows a message and ends the process, including a
    ''' successful restore.
    ''' </summary>
    Sub AggiornaParametriMacchinaDaPLC()

        If LavorazioneShared.VSettings Is Nothing Then LavorazioneShared.VSettings = New VStudioClass.Setting(LavorazioneShared.PathSettings & "\settings\settings.xml")
        LavorazioneShared.CropSettings = New VStudioClass.CropMarkSettings(LavorazioneShared.PathSettings & "\settings\cropmark.xml")

        LavorazioneShared.ListaTools = VStudioClass.Tools.LoadToolsFromFile(LavorazioneShared.PathSettings & "\settings\tools.xml", False)


        ' verifica se e0 della cut è tutto zero oppure no

        If Val(LeggiE0(997, 2)) = 9999 Or TuttiZeri() = True Then
            ' DaSincronazzare returns True for an "EMPTY" backup file, so the check just below
            ' stops the process in that case.
            If DaSincronazzare() Then
                If System.IO.File.ReadAllText(LavorazioneShared.PathSettings & "\_LastBackup.dat").ToString.ToUpper = "EMPTY" Then
                    MsgBox(SharedLingua.MLingua(76, "SET BACKUP MODE"), MsgBoxStyle.Critical)
                    End
                    Exit Sub
                End If


                ' CDbl cannot fail here because LeggiE0 returns either a numeric string or "0".
                If CDbl(LeggiE0(995, 2)) <> 1234 And TuttiZeri() = False Then
                    MsgBox("Incopatible sofrware version. Start Settings to begin conversion", MsgBoxStyle.Exclamation)
                    End
                End If


                Dim retval As Integer
                ' An exception from the restore becomes -100, so it follows the failure branch
                ' below after its own message.
                Try
                    ' restore backup
                    retval = VStudioClassFW4.SincroBackup.RestoreBackup(LavorazioneShared.VSettings.BackupMode, FunzionESubRiportate.LeggiMatricola, LavorazioneShared.PathSettings, "")
                Catch ex As Exception
                    retval = -100
                    MsgBox(ex.Message & " - " & ex.StackTrace)
                End Try

                ' -1 means success; any other value is used as a message index for
                ' SharedLingua.MLingua. Both branches end the process, and ISO controllers also
                ' receive "&22" first.
                If retval <> -1 Then

                    MsgBox(SharedLingua.MLingua(retval, ""), MsgBoxStyle.Critical)
                    End
                    Exit Sub
                Else
                    MsgBox("Settings restored, VDriver needs to be restarted", MsgBoxStyle.Information)
                    If LavorazioneShared.Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.ISO Then LavorazioneShared.OutCommand("&22", False)

                    End
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        Else
            MsgBox(SharedLingua.MLingua(76, "SET BACKUP MODE"), MsgBoxStyle.Critical)
            End
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Returns True when _LastBackup.dat reads "EMPTY". Otherwise it returns True when its third
    ''' line differs from LeggiMatricola while the machine is connected. Under a debugger it first
    ''' offers a restore, which ends the process whatever the result.
    ''' </summary>
    Private Function DaSincronazzare() As Boolean
        If System.IO.File.ReadAllText(LavorazioneShared.PathSettings & "\_LastBackup.dat").ToString.ToUpper = "EMPTY" Then

            Return True
            Exit Function
        Else
            If System.Diagnostics.Debugger.IsAttached Then

                If MsgBox("RESTORE ?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical) = MsgBoxResult.Yes Then
                    Dim retval As Integer
                    retval = VStudioClassFW4.SincroBackup.RestoreBackup(LavorazioneShared.VSettings.BackupMode, FunzionESubRiportate.LeggiMatricola, LavorazioneShared.PathSettings, "")
                    If retval <> -1 Then

                        MsgBox(SharedLingua.MLingua(retval, "Restore doesn't work"), MsgBoxStyle.Critical)
                        End
                    Else
                        MsgBox(SharedLingua.MLingua(77, "Settings restored, VDriver will be closed"), MsgBoxStyle.Information)
                        If LavorazioneShared.Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.ISO Then LavorazioneShared.OutCommand("&22", False)
                        End
                    End If
                Else
                    ' Declining the restore under the debugger skips the serial comparison below.
                    Return False
                    Exit Function
                End If

            End If
            ' ReadAllLines(...)(2) needs at least three lines in the file; otherwise the exception
            ' propagates to the caller.
            Dim s As String = System.IO.File.ReadAllLines(LavorazioneShared.PathSettings & "\_LastBackup.dat")(2)
            If FunzionESubRiportate.LeggiMatricola <> s And LavorazioneShared.Machine.Connected = True Then
                Return True
                Exit Function
            Else
                Return False
            End If

        End If
    End Function

    ''' <summary>
    ''' Returns False at once when E0[997][2] is 9999. Otherwise it returns True only if column 2 of
    ''' rows 0 to 9 are all zero, and the first nonzero row returns False.
    ''' </summary>
    Private Function TuttiZeri() As Boolean
        If Val(LeggiE0(997, 2)) = 9999 Then Return False

        For i = 0 To 9      '9=Controllo.Stations-1
            If Val(LeggiE0(i, 2)) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Sends "%81 E0[Row][Column]" and returns the reply text before "$", or before "_" if there is
    ''' no "$". Example: "12.5$" gives "12.5". A reply containing "E-", a non-numeric value or no
    ''' marker at all returns "0"; only the non-numeric case is written to Sincro.log.
    ''' </summary>
    Function LeggiE0(ByVal Row As Integer, ByVal Column As Integer) As String
        Dim j As Integer
        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%81 E0[" & Row & "][" & Column & "]" & vbCr, LavorazioneShared.PlcResponse)
        j = InStr(LavorazioneShared.PlcResponse.ToString, "$")
        If j = 0 Then j = InStr(LavorazioneShared.PlcResponse.ToString, "_")

        If j Then
            If LavorazioneShared.PlcResponse.ToString.ToUpper.Contains("E-") Then
                LeggiE0 = "0"
                Exit Function

            End If
            Dim StrValore As String
            StrValore = Strings.Left(LavorazioneShared.PlcResponse.ToString, j - 1)
            If Not IsNumeric(StrValore) Then
                IO.File.AppendAllText(LavorazioneShared.PathSettings & "\Sincro.log", " CUT Leggi E0 PLCRESPONSE " & LavorazioneShared.PlcResponse.ToString & vbCrLf)
                IO.File.AppendAllText(LavorazioneShared.PathSettings & "\Sincro.log", " CUT Leggi E0 di " & StrValore & " Risultato " & IsNumeric(StrValore).ToString & vbCrLf)
                LeggiE0 = "0"
            Else
                LeggiE0 = Strings.Left(LavorazioneShared.PlcResponse.ToString, j - 1)
            End If
        Else
            LeggiE0 = "0"
        End If

    End Function


#End Region

End Module
