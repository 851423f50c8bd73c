' Connects the cutting application to its motion controller and holds module-wide helpers for the
' cutting form. Connessione probes serial ports and controller types through the comcnc.dll entry
' points or the dorvoNix plugin. It records the controller it finds in LavorazioneShared, pushes
' machine limits and step ratios to it, and ends with ReadSystemInfo, which gathers component
' versions through LeggiVersProgPLCEstesa and LeggiVersFWEstesa. The routines read and write
' controls on frmC and pump its dispatcher through DoEvents, so frmC must be assigned and the
' calls made on its UI thread. DividiCartone and DividiCartoneSenzaRuotare work out how many parts
' fit on a sheet and leave the layout in LavorazioneShared.RisultatoOttimo as four blocks, each
' holding two counts, a rotation flag and two offsets.
Option Explicit On
Imports System.Text
Imports System.Data.SqlClient
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.IO
Imports System.Windows
Imports System.Runtime.InteropServices
Imports System.Math
Imports VStudioWDLL

Module Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_
    ''' <summary>
    ''' The cutting form that the routines below read and write. It has to be assigned before
    ''' Connessione, TestaPerEsterna, LayerGetObject or Delay runs, because they dereference it
    ''' without a check.
    ''' </summary>
    Public frmC As frmCutting
    Public MessaggioRicevuto As String

    ''' <summary>
    ''' Connessione treats a return of 0 as a successful open. Any other value counts as a failed
    ''' attempt and sends it on to the next controller type or port.
    ''' </summary>
    <DllImport("comcnc.dll", EntryPoint:="OpenCnc")>
    Public Function OpenCnc(ByVal Com As Integer, ByVal CncType As Integer, ByVal mode As Integer, ByVal Debug1 As Integer) As Integer
    End Function

    <DllImport("comcnc.dll", EntryPoint:="CloseCnc")>
    Public Function CloseCnc() As Integer
    End Function

    ''' <summary>
    ''' Sends one command and writes the controller's reply into the caller's StringBuilder. The
    ''' code in this module goes through LavorazioneShared.CallTxCnc and never calls TxCnc directly.
    ''' </summary>
    <DllImport("comcnc.dll", EntryPoint:="TxCnc")>
    Public Function TxCnc(ByVal Comando As String, ByVal Risposta As StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' Connessione calls this with 500 only after a successful connection, and only when the
    ''' controller was opened through comcnc.dll and not through the plugin.
    ''' </summary>
    <DllImport("comcnc.dll", EntryPoint:="TimeoutCnc")>
    Public Function TimeoutCnc(ByVal n As Integer) As Integer
    End Function

#Region "interfaccia3"
    Public ConnessioneInCorso As Boolean = True
#End Region

    Public UtenteHaFattoMultiplaL As Boolean = False
    Public UtenteHaFattoMultiplaR As Boolean = False

    Public FeederConfig As New VStudioClass.FeederSettings

    ''' <summary>
    ''' Holds the value for this session. Connessione copies it into VSettings.PrimaProfiloLMode
    ''' after a successful connection. The copy happens after VSettings.WriteToXml, so that save
    ''' does not include it.
    ''' </summary>
    Public PrimaProfiloLModeSessione As Boolean = False
#Region "comcnc32 DLL"
    ''' <summary>
    ''' DOEVENTS
    ''' </summary>
    Public Sub DoEvents(dispatch As System.Windows.Threading.Dispatcher)
        ' Invoke runs the empty handler synchronously at Background priority, which is lower than
        ' input and render priority. The call therefore returns only after the dispatcher has
        ' worked off queued layout, painting and input, which keeps the window responsive between
        ' the long blocking controller calls.
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), Windows.Threading.DispatcherPriority.Background, New Object() {})
    End Sub


    ''' <summary>
    ''' Empty on purpose in effect: DoEvents needs only a callback to queue, and the waiting happens
    ''' inside the dispatcher.
    ''' </summary>
    Private Sub DoEventsHandler()
    End Sub


    ''' <summary>
    ''' CONNESSIONE
    ''' </summary>
    Public Sub Connessione()
        ' Called before any OpenCnc or plugin open, so every probe below starts from the driver's
        ' closed state. The same holds when the user presses Connect again after a failure.
        CloseCnc()
        Try
            ' Applies the current language to the tab and message areas before any status text is
            ' written into them.
            frmC.BoldToSelectedTabs()
            Lingua.ImpostaLingua(frmC.tabcontrolLayer, frmC.Title)
            Lingua.ImpostaLingua(frmC.TabControlRightMULTIEXT, frmC.Title)
            Lingua.ImpostaLingua(frmC.TabControlLeftMULTIEXT, frmC.Title)
            Lingua.ImpostaLingua(frmC.grdAreaMessaggi, frmC.Title)
            Lingua.ImpostaLingua(frmC.grdRighelli, frmC.Title)

            ' The button stays disabled while probing. Each failure path, including both Catch
            ' blocks and the Mirror exit, enables it again. The success path leaves it disabled.
            frmC.cmdConnect.IsEnabled = False
            frmC.SetActiveMessageGrid(frmC.TabItemConnection)

            frmC.lblConnect.Content = VStudioClass.SharedLingua.MLingua(8, "Connecting...")
            frmC.lblConnect.Foreground = New SolidColorBrush(Colors.White)
            frmC.lblConnect2.Visibility = Windows.Visibility.Visible
            ' Pumped here so that the "Connecting..." text and the second label are painted before
            ' the blocking port probes start.
            DoEvents(frmC.Dispatcher)
            ' In Mirror backup mode no hardware is touched. The machine is marked disconnected,
            ' the flag file gets "0", and the Sub returns from inside the Try. That return skips
            ' the tab-header relabelling and connessioneeseguita at the end.
            If (LavorazioneShared.VSettings.BackupMode = VStudioClass.EnumClass.BackupMode.Mirror) Then
                LavorazioneShared.Machine.Connected = False
                frmC.cmdConnect.IsEnabled = True
                frmC.lblConnect.Content = VStudioClass.SharedLingua.MLingua(9, "Unable to connect") & " - MIRROR = DEMO"
                frmC.lblConnect.Foreground = New SolidColorBrush(Colors.Red)
                frmC.lblConnect2.Visibility = Windows.Visibility.Collapsed
                DoEvents(frmC.Dispatcher)
                ' WriteAllText with the integer 0 writes the text "0". _connected.dat gets "0" on
                ' each failure path and "1" only once setup has reached the end of the success
                ' branch.
                System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\_connected.dat", 0)
                Exit Sub
            End If

            Dim Com As New List(Of Integer)
            Dim Esc As Boolean = False
            ' PlcRetVal starts at -1 so that, when no model-specific attempt runs, the test below
            ' sees a failure and falls through to the probe over all ports.
            LavorazioneShared.PlcRetVal = -1

            ' With no serial ports and a debugger attached, Esc is set and Com stays empty. No
            ' open is attempted, the loop over Com runs zero times, Musbyte stays -1 and the
            ' failure branch runs.
            If My.Computer.Ports.SerialPortNames.Count = 0 And Debugger.IsAttached Then
                Esc = True
            Else
                ' Com(0) is always the saved port with any "COM" prefix removed; the string is
                ' converted to Integer as it is added. The other ports follow in the order the
                ' system lists them. Example: saved "COM3" and system ports COM1, COM3 and COM4
                ' give Com = {3, 1, 4}.
                Com.Add(LavorazioneShared.VSettings.SerialComPort.Replace("COM", ""))
                For Each puerto As String In My.Computer.Ports.SerialPortNames

                    ' A port name is added only if its number is numeric, not already in the list
                    ' and not "0", so the saved port is never tried twice.
                    If IsNumeric(puerto.Replace("COM", "")) AndAlso Com.Contains(CInt(puerto.Replace("COM", ""))) = False Then
                        If puerto.Replace("COM", "").Trim <> "0" Then Com.Add(puerto.Replace("COM", ""))
                    End If
                Next
            End If
            ' The machine model built here names the controller to try first on the saved port,
            ' which avoids the slow probe over every type when the saved setup is still right.
            Dim FWModel As New VStudioClass.MachineModel(True)
            If Not Esc Then

                ' Only Com(0) is tried in this Select. If PLCModel matches none of the cases,
                ' PlcRetVal stays -1 and the probe over all ports takes over.
                Select Case FWModel.PLCModel
                    Case VStudioClass.EnumClass.PLC.Goya
                        ' The comcnc driver gets the port index plus 1000 together with a
                        ' controller type code. The Beldeno plugin calls take the bare index. Both
                        ' use Com(0) - 1.
                        LavorazioneShared.PlcRetVal = OpenCnc(1000 + Com(0) - 1, 3, 2, 1)
                        ' Subtraction binds tighter than &, so the label shows the adjusted
                        ' number. For Com(0) = 3 it reads "COM2 Goya".
                        frmC.lblConnect2.Content = "COM" & Com(0) - 1 & " Goya"
                        LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.Goya
                        LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.Rubens
                        ' The Escape key is polled after each blocking open. Once Esc is set, the
                        ' probe below skips every remaining attempt.
                        If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                    Case VStudioClass.EnumClass.PLC.Botticelli
                        LavorazioneShared.PlcRetVal = OpenCnc(1000 + Com(0) - 1, 7, 2, 1)
                        frmC.lblConnect2.Content = "COM" & Com(0) - 1 & " Botticelli"
                        LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.Botticelli
                        LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.Rubens
                        If Keyboard.IsKeyDown(Key.Escape) Then Esc = True

                    Case VStudioClass.EnumClass.PLC.Rubens3
                        LavorazioneShared.PlcRetVal = OpenCnc(1000 + Com(0) - 1, 5, 2, 1)
                        frmC.lblConnect2.Content = "COM" & Com(0) - 1 & " Rubens 6"
                        ' Two codes are tried in turn on the same port, and the label follows
                        ' whichever was tried last. Controllo is Rubens3 whether the first or the
                        ' second open succeeded.
                        If LavorazioneShared.PlcRetVal <> 0 Then
                            LavorazioneShared.PlcRetVal = OpenCnc(1000 + Com(0) - 1, 4, 2, 1)
                            frmC.lblConnect2.Content = "COM" & Com(0) - 1 & " Rubens 3"
                        End If
                        LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.Rubens3
                        LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.Rubens
                        If Keyboard.IsKeyDown(Key.Escape) Then Esc = True

                    Case VStudioClass.EnumClass.PLC.Beldeno1100
                        ' The Beldeno plugin also receives the application folder, with a trailing
                        ' backslash.
                        LavorazioneShared.PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(Com(0) - 1, 100, 0, 1, My.Application.Info.DirectoryPath & "\")
                        frmC.lblConnect2.Content = "COM" & Com(0) - 1 & " T1100"
                        LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.Beldeno1100
                        LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.DorvoNix
                        If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                    Case VStudioClass.EnumClass.PLC.Beldeno1600
                        LavorazioneShared.PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(Com(0) - 1, 101, 0, 1, My.Application.Info.DirectoryPath & "\")
                        frmC.lblConnect2.Content = "COM" & Com(0) - 1 & " T1600"
                        LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.Beldeno1600
                        LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.DorvoNix
                        If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                    Case VStudioClass.EnumClass.PLC.BeldenoEI400_86HD_C0V15
                        LavorazioneShared.PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(Com(0) - 1, 102, 0, 1, My.Application.Info.DirectoryPath & "\")
                        frmC.lblConnect2.Content = "COM" & Com(0) - 1 & " EI400"
                        LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.BeldenoEI400_86HD_C0V15
                        LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.DorvoNix
                        If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                    Case VStudioClass.EnumClass.PLC.BeldenoEI800_Flopy_C0V15
                        LavorazioneShared.PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(Com(0) - 1, 103, 0, 1, My.Application.Info.DirectoryPath & "\")
                        frmC.lblConnect2.Content = "COM" & Com(0) - 1 & " EI800"
                        LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.BeldenoEI800_Flopy_C0V15
                        LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.DorvoNix
                        If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                End Select
            End If
            ' Musbyte ends as the port number that answered, taken from Com and not adjusted, or
            ' -1 when nothing answered. That value decides between the failure and success
            ' branches and is saved to VSettings.
            Dim Musbyte As Integer = -1
            ' Reached when the model-specific open failed or never ran. Each port in Com order
            ' gets the full sequence: Botticelli, Rubens3, Goya, Rubens 6, then the four plugin
            ' types T1100, T1600, EI400 and EI800. Each step runs only if the previous one failed
            ' and Escape was not pressed.
            If LavorazioneShared.PlcRetVal <> 0 Then

                For Each k As Integer In Com
                    If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                    ' Controllo and ControlloBy are set before each attempt, not after it. When an
                    ' open returns 0, they already describe the controller that answered. The
                    ' "Rubens 6" attempt is recorded as Rubens3.
                    LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.Botticelli
                    LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.Rubens
                    frmC.lblConnect2.Content = "COM" & k - 1 & " Botticelli"
                    DoEvents(frmC.Dispatcher)

                    ' Once Esc is set, no further open runs, PlcRetVal keeps its last nonzero
                    ' value and each remaining port is passed over without a probe.
                    If Esc = False Then LavorazioneShared.PlcRetVal = OpenCnc(1000 + k - 1, 7, 2, 1)
                    If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                    If LavorazioneShared.PlcRetVal <> 0 And Not Esc Then
                        LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.Rubens3
                        LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.Rubens
                        frmC.lblConnect2.Content = "COM" & k - 1 & " Rubens 3"
                        DoEvents(frmC.Dispatcher)
                        LavorazioneShared.PlcRetVal = OpenCnc(1000 + k - 1, 4, 2, 1)
                        If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                        If LavorazioneShared.PlcRetVal <> 0 And Not Esc Then
                            LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.Goya
                            LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.Rubens
                            frmC.lblConnect2.Content = "COM" & k - 1 & " Goya"
                            DoEvents(frmC.Dispatcher)
                            LavorazioneShared.PlcRetVal = OpenCnc(1000 + k - 1, 3, 2, 1)
                            If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                            If LavorazioneShared.PlcRetVal <> 0 And Not Esc Then
                                LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.Rubens3
                                LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.Rubens
                                frmC.lblConnect2.Content = "COM" & k - 1 & " Rubens 6"
                                DoEvents(frmC.Dispatcher)
                                LavorazioneShared.PlcRetVal = OpenCnc(1000 + k - 1, 5, 2, 1)
                                If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                                If LavorazioneShared.PlcRetVal <> 0 And Not Esc Then
                                    LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.Beldeno1100
                                    LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.DorvoNix
                                    frmC.lblConnect2.Content = "COM" & k - 1 & " T1100"
                                    DoEvents(frmC.Dispatcher)
                                    LavorazioneShared.PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(k - 1, 100, 0, 1, My.Application.Info.DirectoryPath & "\")
                                    If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                                    If LavorazioneShared.PlcRetVal <> 0 And Not Esc Then
                                        LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.Beldeno1600
                                        LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.DorvoNix
                                        frmC.lblConnect2.Content = "COM" & k - 1 & " T1600"
                                        DoEvents(frmC.Dispatcher)
                                        LavorazioneShared.PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(k - 1, 101, 0, 1, My.Application.Info.DirectoryPath & "\")
                                        If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                                        If LavorazioneShared.PlcRetVal <> 0 And Not Esc Then
                                            LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.BeldenoEI400_86HD_C0V15
                                            LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.DorvoNix
                                            frmC.lblConnect2.Content = "COM" & k - 1 & " EI400"
                                            DoEvents(frmC.Dispatcher)
                                            LavorazioneShared.PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(k - 1, 102, 0, 1, My.Application.Info.DirectoryPath & "\")
                                            If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                                            If LavorazioneShared.PlcRetVal <> 0 And Not Esc Then
                                                LavorazioneShared.Controllo = VStudioClass.EnumClass.PLC.BeldenoEI800_Flopy_C0V15
                                                LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.DorvoNix
                                                frmC.lblConnect2.Content = "COM" & k - 1 & " EI800"
                                                DoEvents(frmC.Dispatcher)
                                                LavorazioneShared.PlcRetVal = dorvoNix.beldenoISOClass.inOpenCnc(k - 1, 103, 0, 1, My.Application.Info.DirectoryPath & "\")
                                                If Keyboard.IsKeyDown(Key.Escape) Then Esc = True
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        End If

                    End If


                    ' The first port whose last attempt returned 0 wins and the loop stops. The
                    ' remaining ports in Com are not probed.
                    If LavorazioneShared.PlcRetVal = 0 Then
                        Musbyte = k

                        Exit For
                    End If
                Next
            Else
                ' The model-specific open on the saved port succeeded, so that port is used
                ' without probing the others.
                Musbyte = Com(0)
            End If


            ' No controller answered on any port, or Escape stopped the probe.
            If Musbyte = -1 Then
                'Errore Connessione
                LavorazioneShared.Machine.Connected = False
                frmC.cmdConnect.IsEnabled = True
                frmC.lblConnect.Content = VStudioClass.SharedLingua.MLingua(9, "Unable to connect")
                frmC.lblConnect.Foreground = New SolidColorBrush(Colors.Red)
                frmC.lblConnect2.Visibility = Windows.Visibility.Collapsed
                DoEvents(frmC.Dispatcher)
                ' The machine state is set to Fermo here, but not on the Mirror exit or in the
                ' Catch blocks.
                LavorazioneShared.StatoMacchina(VStudioClass.EnumClass.MachineStatus.Fermo)
                System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\_connected.dat", 0)
            Else
                DoEvents(frmC.Dispatcher)
                ' Copies the controller found into the shared Machine object before any command is
                ' sent, because the branches below test Machine.PLCBy.
                LavorazioneShared.Machine.PLCModel = LavorazioneShared.Controllo
                LavorazioneShared.Machine.PLCBy = LavorazioneShared.ControlloBy
                LavorazioneShared.Machine.Connected = True

                If LavorazioneShared.Machine.PLCBy <> VStudioClass.EnumClass.PLCBYCODE.DorvoNix Then
                    TimeoutCnc(500)
                End If
                ' sModello stays empty when the model reply holds no "$". The CInt conversion
                ' below then throws, and the inner Catch reports the error and lets the setup go
                ' on.
                Dim sModello = ""

                Try
                    Dim Posp As Integer
                    Dim Posp2 As Integer
                    ' Queries the model code. The reply is used only when it contains "$".
                    ' sModello is the text before the first "." if there is one, otherwise the
                    ' text before the "$".
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%81 Q200" & vbCr, LavorazioneShared.PlcResponse)

                    Posp = InStr(LavorazioneShared.PlcResponse.ToString(), "$")
                    If Posp <> 0 Then
                        Posp2 = InStr(LavorazioneShared.PlcResponse.ToString(), ".")
                        If Posp2 <> 0 Then
                            ' Example: a reply of "1234567.8$" gives sModello = "1234567".
                            sModello = Left(LavorazioneShared.PlcResponse.ToString(), Posp2 - 1)
                        Else
                            sModello = Left(LavorazioneShared.PlcResponse.ToString(), Posp - 1)
                        End If
                    End If

                    ' The controller is recorded before the model is parsed. A failure in the
                    ' model conversion on the next line therefore still leaves the controller
                    ' setting in place.
                    ParametriMacchina.SettaControloSuMacchinaCollegata(LavorazioneShared.Controllo, LavorazioneShared.ControlloBy)
                    ' The last five characters are dropped, keeping at least one. "1234567"
                    ' becomes "12". A one-character "7" keeps "7". An empty string throws and is
                    ' caught below.
                    ParametriMacchina.SettaMacchinaCollegataDiDefault(VStudioClass.MachineModel.CodStringaModello(CInt(sModello.Substring(0, Math.Max(sModello.Length - 5, 1)))))

                Catch ex As Exception
                    ' Only the message is shown. Connection setup continues with the default
                    ' machine left unchanged.
                    MsgBox(ex.Message)
                End Try

                ' The machine state is set to InAttesa before the setup commands are sent, so
                ' anything that reads the state sees it waiting during synchronisation.
                LavorazioneShared.StatoMacchina(VStudioClass.EnumClass.MachineStatus.InAttesa)
                If LavorazioneShared.Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.Rubens Then
                    ' The version line is sent with a ";" prefix to the Rubens family and with a
                    ' "*" prefix to the plugin controllers. The rest of the text is the same.
                    LavorazioneShared.CallTxCnc(";SmartCut version " & My.Application.Info.Version.ToString, LavorazioneShared.PlcResponse)
                Else
                    LavorazioneShared.CallTxCnc("*SmartCut version " & My.Application.Info.Version.ToString, LavorazioneShared.PlcResponse)
                End If

                LavorazioneShared.CallTxCnc(Chr(12), LavorazioneShared.PlcResponse) 'Cancella Display
                ' Sent only when the machine has exactly two stations.
                If LavorazioneShared.Machine.Stations = 2 Then LavorazioneShared.CallTxCnc("T11" & vbCr, LavorazioneShared.PlcResponse)
                If LavorazioneShared.Machine.VisualizzareTastieraSoftware Then LavorazioneShared.CallTxCnc("&30,100" & vbCr, LavorazioneShared.PlcResponse)

                If LavorazioneShared.Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.Rubens Then
                    LavorazioneShared.CallTxCnc("%80" & vbCr, LavorazioneShared.PlcResponse)
                    ' Only the first character of the "%80" reply is used. "0" sets
                    ' MoltiplicatoreVelocità to 2; any other reply, empty or not numeric,
                    ' leaves the current value.
                    If Left(LavorazioneShared.PlcResponse.ToString(), 1) = "0" Then
                        LavorazioneShared.MoltiplicatoreVelocità = 2
                    End If
                End If
                ' Sends the deceleration parameter through OutCommand with False, unlike most
                ' setup lines here, which go straight to CallTxCnc.
                LavorazioneShared.OutCommand("G57#" & LavorazioneShared.Machine.DecelerationParmameter.ToString, False)
                LavorazioneShared.CallTxCnc("Q100=40000" & vbCr, LavorazioneShared.PlcResponse)

                ' For comcnc controllers Chr(16) is sent here, before M15 and the settings sync.
                ' For plugin controllers the same byte is sent only at the very end, after the
                ' flag file has been written.
                If LavorazioneShared.Machine.PLCBy <> VStudioClass.EnumClass.PLCBYCODE.DorvoNix Then LavorazioneShared.CallTxCnc(Chr(16), LavorazioneShared.PlcResponse)
                LavorazioneShared.CallTxCnc("M15" & vbCr, LavorazioneShared.PlcResponse)
                frmC.lblConnect2.Content = VStudioClass.SharedLingua.MLingua(2, "Synchronizing machine settings")
                DoEvents(frmC.Dispatcher)
                ' Reads the machine parameters back from the controller after the label has been
                ' updated, so the user sees what the pause is for.
                ParametriMacchina.AggiornaParametriMacchinaDaPLC()
                frmC.SetActiveMessageGrid(frmC.TabItemIniLav)

                ' The port number that answered is stored without "COM". On the next run the
                ' Replace("COM", "") in the port list leaves it unchanged, so it stays Com(0)
                ' there.
                LavorazioneShared.VSettings.SerialComPort = Musbyte
                LavorazioneShared.VSettings.WriteToXml()
                LavorazioneShared.VSettings.PrimaProfiloLMode = PrimaProfiloLModeSessione

                If LavorazioneShared.Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.DorvoNix Then

                    LavorazioneShared.CallTxCnc("RESETRESUME", LavorazioneShared.PlcResponse)
                    ' Travel limits for the plugin controllers are size plus extra travel. Replace
                    ' turns a decimal comma into a point, so 1200,5 is sent as "FC 1=1200.5"
                    ' whatever the regional settings.
                    LavorazioneShared.CallTxCnc("FC 1=" & (LavorazioneShared.Machine.Dimensione.Width + LavorazioneShared.Machine.ExtraCorsaDestra).ToString.Replace(",", "."), LavorazioneShared.PlcResponse)
                    LavorazioneShared.CallTxCnc("FC 2=" & (LavorazioneShared.Machine.Dimensione.Height + LavorazioneShared.Machine.ExtraCorsaSuperiore).ToString.Replace(",", "."), LavorazioneShared.PlcResponse)
                    ' A positive workpiece zero X of 10 is sent as "FC 3=-9" (negated plus one).
                    ' Zero or negative values send the fixed -5. FC 4 does the same with Y.
                    If LavorazioneShared.Machine.ZeroPezzo.X > 0 Then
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


                ' The barrier check is evaluated once at connection time and cached in
                ' GestioneBarriere.
                LavorazioneShared.GestioneBarriere = LavorazioneShared.BarriereAttive()

                '''''''''' Fattore ROXY
                If LavorazioneShared.Machine.StepRatioX <> -1 And LavorazioneShared.Machine.StepRatioY <> -1 Then
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%51 XYZ" & vbCr, LavorazioneShared.PlcResponse)
                    ' Strips "$" and "X", then turns the "Y" and "Z" markers into "/" separators.
                    ' Example: "$X80,2Y80,2Z100,3" becomes {"80,2", "80,2", "100,3"}, so vStep(0)
                    ' gives value 80 and decimals 2.
                    Dim vStep() As String = LavorazioneShared.PlcResponse.ToString.Replace("$", "").Replace("X", "").Replace("Y", "/").Replace("Z", "/").Split("/")
                    Dim TempValX As Double = Val(vStep(0).Split(",")(0))
                    Dim TempDecX As Double = Val(vStep(0).Split(",")(1))
                    Dim TempValY As Double = Val(vStep(1).Split(",")(0))
                    Dim TempDecY As Double = Val(vStep(1).Split(",")(1))
                    ' Any mismatch in either axis triggers the write. The values are compared as
                    ' Double after Val, so "80" and 80.0 match.
                    If Not (TempValX = LavorazioneShared.Machine.StepRatioX) Or Not (TempValY = LavorazioneShared.Machine.StepRatioY) Then
                        ' Format to "0.00" and back to Double rounds the ratio to two decimals
                        ' before it is written.
                        Dim XStep As Double = Format(LavorazioneShared.Machine.StepRatioX, "0.00")
                        Dim YStep As Double = Format(LavorazioneShared.Machine.StepRatioY, "0.00")
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)
                        ' The write is wrapped in "&2" before and after, with "@99" after the
                        ' "@51" line. The same wrapping is used for C, V, U and the At commands
                        ' below. Str always writes a point as the decimal separator plus a leading
                        ' space, and Trim removes the space.
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@51 X" & Trim(Str(Format(XStep, "0.00"))) & "," & Trim(Str(Format(TempDecX, "0"))) & " Y" & Trim(Str(Format(YStep, "0.00"))) & "," & Trim(Str(Format(TempDecY, "0"))) & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@99" & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)
                        ' This marker file is written only when the X/Y ratios were changed. The
                        ' C, V and U writes below do not create it.
                        System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\_roxyneeded.dat", "1")

                    End If

                End If

                '''''''''' Fattore CARICATORE
                If LavorazioneShared.Machine.Caricatore Then
                    ' The C step ratio is used only on machines with a loader, and it is written
                    ' every time without comparing it first with the controller's value.
                    If LavorazioneShared.Machine.StepRatioC <> -1 Then
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%51 C" & vbCr, LavorazioneShared.PlcResponse)
                        Dim sStep As String = LavorazioneShared.PlcResponse.ToString.Replace("$", "")
                        ' Everything after the first comma of the "%51 C" reply is taken as the
                        ' decimals field. With no comma, InStr gives 0 and Mid starts at 1, so the
                        ' whole reply is used.
                        Dim PosVirgola As Integer = InStr(sStep, ",")
                        Dim Decimali As Double = Format(Val(Mid(sStep, PosVirgola + 1)), "0.00")

                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)
                        ' Sends the machine file's C ratio with the controller's own decimals
                        ' field. For example, 12.5 and decimals 3 give "@51 C12.5,3".
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@51 C" & Trim(Str(Format(LavorazioneShared.Machine.StepRatioC, "0.00"))) & "," & Trim(Str(Format(Decimali, "0"))) & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@99" & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)

                    End If
                End If

                '''''''''' Fattore INCISIONE (DISEGNO)
                If LavorazioneShared.Machine.PomelloneMotorizzato Then
                    If LavorazioneShared.Machine.StepRatioV <> -1 Then
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%51 V" & vbCr, LavorazioneShared.PlcResponse)
                        Dim sStep As String = LavorazioneShared.PlcResponse.ToString.Replace("$", "")
                        Dim PosVirgola As Integer = InStr(sStep, ",")
                        Dim Decimali As Double = Format(Val(Mid(sStep, PosVirgola + 1)), "0.00")
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@51 V" & Trim(Str(Format(LavorazioneShared.Machine.StepRatioV, "0.00"))) & "," & Trim(Str(Format(Decimali, "0"))) & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@99" & vbCr, LavorazioneShared.PlcResponse)
                        LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)

                    End If
                    ' The U axis ratio is synced only on two-head machines, and only within the
                    ' motorised-knob branch.
                    If LavorazioneShared.Machine.HeadsNumber = 2 Then
                        If LavorazioneShared.Machine.StepRatioU <> -1 Then
                            LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%51 U" & vbCr, LavorazioneShared.PlcResponse)
                            Dim sStep As String = LavorazioneShared.PlcResponse.ToString.Replace("$", "")
                            Dim PosVirgola As Integer = InStr(sStep, ",")
                            Dim Decimali As Double = Format(Val(Mid(sStep, PosVirgola + 1)), "0.00")
                            LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)
                            LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@51 U" & Trim(Str(Format(LavorazioneShared.Machine.StepRatioU, "0.00"))) & "," & Trim(Str(Format(Decimali, "0"))) & vbCr, LavorazioneShared.PlcResponse)
                            LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@99" & vbCr, LavorazioneShared.PlcResponse)
                            LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("&2" & vbCr, LavorazioneShared.PlcResponse)

                        End If
                    End If
                End If

                Dim At54 As String
                Dim At12 As String
                ' InstallationMode "H" picks the horizontal strings, "V" the vertical ones, and
                ' any other value, including empty, the oblique pair.
                If LavorazioneShared.VSettings.InstallationMode = "H" Then
                    At54 = LavorazioneShared.Machine.At54Horizontal
                    At12 = LavorazioneShared.Machine.At12Horizontal
                ElseIf LavorazioneShared.VSettings.InstallationMode = "V" Then
                    At54 = LavorazioneShared.Machine.At54Vertical
                    At12 = LavorazioneShared.Machine.At12Vertical
                Else
                    ' sistema in obliquo
                    At54 = LavorazioneShared.Machine.At54Oblique
                    At12 = LavorazioneShared.Machine.At12Oblique
                End If
                ' Each non-empty At string is sent as a raw command. A single "@99" follows when
                ' at least one was sent, so nothing is sent when both are empty.
                Dim NeedReset = False
                If At12 <> "" Then
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc(At12 & vbCr, LavorazioneShared.PlcResponse)
                    NeedReset = True
                End If
                If At54 <> "" Then
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc(At54 & vbCr, LavorazioneShared.PlcResponse)
                    NeedReset = True
                End If
                If NeedReset = True Then LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("@99" & vbCr, LavorazioneShared.PlcResponse)
                ' The motor current is read only when a tool-change current is configured. The
                ' reply is stored as text with its "$" removed.
                If LavorazioneShared.Machine.CorrenteCambioUtensile <> -1 Then
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%12 XYZ" & vbCr, LavorazioneShared.PlcResponse)
                    LavorazioneShared.CorrenteMotori = LavorazioneShared.PlcResponse.ToString.Replace("$", "")
                End If

                ' The canvas is resized and the panel enabled only after the controller settings
                ' are in place.
                frmC.CalcolaCanvasSize()
                frmC.lblMachineName.Content = LavorazioneShared.Machine.Model
                If LavorazioneShared.Machine.VisualizzareTastieraSoftware = False Then frmC.cmdTastierino.IsEnabled = False

                If LavorazioneShared.Machine.AllowPresetFixedTool = False Then
                    frmC.cmdPreset.Visibility = Windows.Visibility.Hidden
                Else
                    frmC.cmdPreset.Visibility = Windows.Visibility.Visible
                End If

                frmC.cmdStartCut.Visibility = Windows.Visibility.Visible

                ' "1" is written only here, after all setup commands have been sent. An exception
                ' before this point leaves "0" from a Catch block.
                System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\_connected.dat", 1)

                If LavorazioneShared.Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.DorvoNix Then LavorazioneShared.CallTxCnc(Chr(16), LavorazioneShared.PlcResponse)

                Try
                    ' The serial number file is best effort: any failure, such as a missing
                    ' CalvaDex folder, is swallowed and the connection still counts as made.
                    System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\CalvaDex\serial.inf", ParametriMacchina.LeggiMatricola())

                Catch ex As Exception
                End Try

                ' Called last so that the version queries in ReadSystemInfo use the controller
                ' type recorded above.
                ReadSystemInfo()

            End If

        Catch CncEx As CNCException
            ' A controller exception shows its Description as the main text and its Message in the
            ' second label. Like the generic Catch, it leaves the Connect button enabled and the
            ' flag file at "0".
            LavorazioneShared.Machine.Connected = False
            frmC.cmdConnect.IsEnabled = True
            frmC.lblConnect.Content = CncEx.Description
            frmC.lblConnect.Foreground = New SolidColorBrush(Colors.Red)
            frmC.lblConnect2.Visibility = Windows.Visibility.Visible
            frmC.lblConnect2.Content = CncEx.Message
            DoEvents(frmC.Dispatcher)
            System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\_connected.dat", 0)


        Catch ex As Exception
            LavorazioneShared.Machine.Connected = False
            frmC.cmdConnect.IsEnabled = True
            frmC.lblConnect.Content = VStudioClass.SharedLingua.MLingua(9, "Unable to connect")
            frmC.lblConnect.Foreground = New SolidColorBrush(Colors.Red)
            frmC.lblConnect2.Visibility = Windows.Visibility.Visible
            frmC.lblConnect2.Content = ex.Message & " " & Mid(ex.StackTrace, (ex.StackTrace.LastIndexOf("\") + 2))
            DoEvents(frmC.Dispatcher)
            System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\_connected.dat", 0)
            ' Appends one line per failure to Sincro.log. "/" and ":" in the timestamp are
            ' replaced, so 12/03/2024 10:05:00 is logged as "12-03-2024 10 05 00".
            System.IO.File.AppendAllText(LavorazioneShared.PathSettings & "\Sincro.log", "CUT - Errore sincronizzazione " & Now.ToString.Replace("/", "-").Replace(":", " ") & " " & ex.Message & vbCrLf)

        End Try
        ' This point is reached after success or either Catch, but not after the Mirror exit,
        ' which returned from inside the Try.
        DoEvents(frmC.Dispatcher)

        Dim lbl1 As New Label
        lbl1.Foreground = New SolidColorBrush(Colors.LightGray)
        lbl1.FontWeight = FontWeights.Bold
        lbl1.Content = VStudioClass.SharedLingua.MLingua(3, "Outside Cut")

        Dim lbl2 As New Label
        lbl2.Foreground = New SolidColorBrush(Colors.DarkGray)
        lbl2.FontWeight = FontWeights.Normal
        lbl2.Content = VStudioClass.SharedLingua.MLingua(4, "Multiple Cut")
        ' TabControlLeftMULTIEXT must have at least two items. The bold light label goes on the
        ' first header and the plain dark one on the second.
        CType(frmC.TabControlLeftMULTIEXT.Items(0), TabItem).Header = lbl1
        CType(frmC.TabControlLeftMULTIEXT.Items(1), TabItem).Header = lbl2
        DoEvents(frmC.Dispatcher)

        ' Set on each path that reaches here, failed connections included. It records that a
        ' connection attempt finished, not that a controller answered.
        frmC.connessioneeseguita = True


    End Sub

    Public Function TestaPerEsterna(Optional stazione As VStudioClass.EnumClass.Stazioni = VStudioClass.EnumClass.Stazioni.NESSUNA) As String
        Dim Tool As String
        ' With no station given, the active station decides. Station ss2 reads the tooltip of
        ' imgOutsideTool1, and every other station reads imgOutsideTool. An explicit station
        ' argument follows the same split.
        If stazione = VStudioClass.EnumClass.Stazioni.NESSUNA Then
            If LavorazioneShared.StazioneAttiva = VStudioClass.EnumClass.Stazioni.ss2 Then
                Tool = frmC.imgOutsideTool1.ToolTip
            Else
                Tool = frmC.imgOutsideTool.ToolTip
            End If
        Else
            If stazione = VStudioClass.EnumClass.Stazioni.ss2 Then
                Tool = frmC.imgOutsideTool1.ToolTip
            Else
                Tool = frmC.imgOutsideTool.ToolTip
            End If

        End If

        ' A fixed tool is turned into its full code. Any other tooltip text is returned unchanged.
        If LavorazioneShared.isFixedTool(Tool) Then
            TestaPerEsterna = LavorazioneShared.FixedToolFullCode(Tool)
        Else
            TestaPerEsterna = Tool
        End If
    End Function


    ''' <summary>
    ''' Maps a control group name (case-insensitive) and a 1-based index to a form control. SINISTRA (left)
    ''' gets the plain controls, every other station the "_2" ones. Unmatched names or indexes
    ''' return Nothing, except CBOLREV, which returns cbxReverse1 for any index outside 1 to 12. The
    ''' dispatcher is pumped before the lookup.
    ''' </summary>
    Public Function LayerGetObject(Oggetto As String, Index As Integer, station As VStudioClass.EnumClass.Stazioni) As Object
        DoEvents(frmC.Dispatcher)
        If station = VStudioClass.EnumClass.Stazioni.SINISTRA Then
            ' ToUpper makes the name case-insensitive. ("cbolen", 3, SINISTRA) returns cbxEn3. The
            ' same call with any other station returns cbxEn3_2.
            Select Case Oggetto.ToUpper
                Case "CBOLEN"
                    Select Case Index
                        Case 1
                            Return frmC.cbxEn1
                        Case 2
                            Return frmC.cbxEn2
                        Case 3
                            Return frmC.cbxEn3
                        Case 4
                            Return frmC.cbxEn4
                        Case 5
                            Return frmC.cbxEn5
                        Case 6
                            Return frmC.cbxEn6
                        Case 7
                            Return frmC.cbxEn7
                        Case 8
                            Return frmC.cbxEn8
                        Case 9
                            Return frmC.cbxEn9
                        Case 10
                            Return frmC.cbxEn10
                        Case 11
                            Return frmC.cbxEn11
                        Case 12
                            Return frmC.cbxEn12
                    End Select
                Case "TXTL"
                    Select Case Index
                        Case 1
                            Return frmC.txtL1
                        Case 2
                            Return frmC.txtL2
                        Case 3
                            Return frmC.txtL3
                        Case 4
                            Return frmC.txtL4
                        Case 5
                            Return frmC.txtL5
                        Case 6
                            Return frmC.txtL6
                        Case 7
                            Return frmC.txtL7
                        Case 8
                            Return frmC.txtL8
                        Case 9
                            Return frmC.txtL9
                        Case 10
                            Return frmC.txtL10
                        Case 11
                            Return frmC.txtL11
                        Case 12
                            Return frmC.txtL12
                    End Select
                Case "CMDMAT"
                    Select Case Index
                        Case 1
                            Return frmC.cmdMat1
                        Case 2
                            Return frmC.cmdMat2
                        Case 3
                            Return frmC.cmdMat3
                        Case 4
                            Return frmC.cmdMat4
                        Case 5
                            Return frmC.cmdMat5
                        Case 6
                            Return frmC.cmdMat6
                        Case 7
                            Return frmC.cmdMat7
                        Case 8
                            Return frmC.cmdMat8
                        Case 9
                            Return frmC.cmdMat9
                        Case 10
                            Return frmC.cmdMat10
                        Case 11
                            Return frmC.cmdMat11
                        Case 12
                            Return frmC.cmdMat12
                    End Select
                Case "CMDMD"
                    Select Case Index
                        Case 1
                            Return frmC.cmdMDB1
                        Case 2
                            Return frmC.cmdMDB2
                        Case 3
                            Return frmC.cmdMDB3
                        Case 4
                            Return frmC.cmdMDB4
                        Case 5
                            Return frmC.cmdMDB5
                        Case 6
                            Return frmC.cmdMDB6
                        Case 7
                            Return frmC.cmdMDB7
                        Case 8
                            Return frmC.cmdMDB8
                        Case 9
                            Return frmC.cmdMDB9
                        Case 10
                            Return frmC.cmdMDB10
                        Case 11
                            Return frmC.cmdMDB11
                        Case 12
                            Return frmC.cmdMDB12
                    End Select

                Case "CBOLREV"
                    Select Case Index
                        Case 1
                            Return frmC.cbxReverse1
                        Case 2
                            Return frmC.cbxReverse2
                        Case 3
                            Return frmC.cbxReverse3
                        Case 4
                            Return frmC.cbxReverse4
                        Case 5
                            Return frmC.cbxReverse5
                        Case 6
                            Return frmC.cbxReverse6
                        Case 7
                            Return frmC.cbxReverse7
                        Case 8
                            Return frmC.cbxReverse8
                        Case 9
                            Return frmC.cbxReverse9
                        Case 10
                            Return frmC.cbxReverse10
                        Case 11
                            Return frmC.cbxReverse11
                        Case 12
                            Return frmC.cbxReverse12
                        Case Else
                            Return frmC.cbxReverse1
                    End Select
                Case "IMG"
                    Select Case Index
                        Case 1
                            Return frmC.imgL1
                        Case 2
                            Return frmC.imgL2
                        Case 3
                            Return frmC.imgL3
                        Case 4
                            Return frmC.imgL4
                        Case 5
                            Return frmC.imgL5
                        Case 6
                            Return frmC.imgL6
                        Case 7
                            Return frmC.imgL7
                        Case 8
                            Return frmC.imgL8
                        Case 9
                            Return frmC.imgL9

                    End Select

            End Select
        Else
            Select Case Oggetto.ToUpper
                Case "CBOLEN"
                    Select Case Index
                        Case 1
                            Return frmC.cbxEn1_2
                        Case 2
                            Return frmC.cbxEn2_2
                        Case 3
                            Return frmC.cbxEn3_2
                        Case 4
                            Return frmC.cbxEn4_2
                        Case 5
                            Return frmC.cbxEn5_2
                        Case 6
                            Return frmC.cbxEn6_2
                        Case 7
                            Return frmC.cbxEn7_2
                        Case 8
                            Return frmC.cbxEn8_2
                        Case 9
                            Return frmC.cbxEn9_2
                        Case 10
                            Return frmC.cbxEn10_2
                        Case 11
                            Return frmC.cbxEn11_2
                        Case 12
                            Return frmC.cbxEn12_2
                    End Select
                Case "TXTL"
                    Select Case Index
                        Case 1
                            Return frmC.txtL1_2
                        Case 2
                            Return frmC.txtL2_2
                        Case 3
                            Return frmC.txtL3_2
                        Case 4
                            Return frmC.txtL4_2
                        Case 5
                            Return frmC.txtL5_2
                        Case 6
                            Return frmC.txtL6_2
                        Case 7
                            Return frmC.txtL7_2
                        Case 8
                            Return frmC.txtL8_2
                        Case 9
                            Return frmC.txtL9_2
                        Case 10
                            Return frmC.txtL10_2
                        Case 11
                            Return frmC.txtL11_2
                        Case 12
                            Return frmC.txtL12_2
                    End Select
                Case "CMDMAT"
                    Select Case Index
                        Case 1
                            Return frmC.cmdMat1_2
                        Case 2
                            Return frmC.cmdMat2_2
                        Case 3
                            Return frmC.cmdMat3_2
                        Case 4
                            Return frmC.cmdMat4_2
                        Case 5
                            Return frmC.cmdMat5_2
                        Case 6
                            Return frmC.cmdMat6_2
                        Case 7
                            Return frmC.cmdMat7_2
                        Case 8
                            Return frmC.cmdMat8_2
                        Case 9
                            Return frmC.cmdMat9_2
                        Case 10
                            Return frmC.cmdMat10_2
                        Case 11
                            Return frmC.cmdMat11_2
                        Case 12
                            Return frmC.cmdMat12_2
                    End Select
                Case "CMDMD"
                    Select Case Index
                        Case 1
                            Return frmC.cmdMDB1_2
                        Case 2
                            Return frmC.cmdMDB2_2
                        Case 3
                            Return frmC.cmdMDB3_2
                        Case 4
                            Return frmC.cmdMDB4_2
                        Case 5
                            Return frmC.cmdMDB5_2
                        Case 6
                            Return frmC.cmdMDB6_2
                        Case 7
                            Return frmC.cmdMDB7_2
                        Case 8
                            Return frmC.cmdMDB8_2
                        Case 9
                            Return frmC.cmdMDB9_2
                        Case 10
                            Return frmC.cmdMDB10_2
                        Case 11
                            Return frmC.cmdMDB11_2
                        Case 12
                            Return frmC.cmdMDB12_2
                    End Select

                Case "CBOLREV"
                    Select Case Index
                        Case 1
                            Return frmC.cbxReverse1_2
                        Case 2
                            Return frmC.cbxReverse2_2
                        Case 3
                            Return frmC.cbxReverse3_2
                        Case 4
                            Return frmC.cbxReverse4_2
                        Case 5
                            Return frmC.cbxReverse5_2
                        Case 6
                            Return frmC.cbxReverse6_2
                        Case 7
                            Return frmC.cbxReverse7_2
                        Case 8
                            Return frmC.cbxReverse8_2
                        Case 9
                            Return frmC.cbxReverse9_2
                        Case 10
                            Return frmC.cbxReverse10_2
                        Case 11
                            Return frmC.cbxReverse11_2
                        Case 12
                            Return frmC.cbxReverse12_2
                        Case Else
                            Return frmC.cbxReverse1
                    End Select
                Case "IMG"
                    Select Case Index
                        Case 1
                            Return frmC.imgL1_2
                        Case 2
                            Return frmC.imgL2_2
                        Case 3
                            Return frmC.imgL3_2
                        Case 4
                            Return frmC.imgL4_2
                        Case 5
                            Return frmC.imgL5_2
                        Case 6
                            Return frmC.imgL6_2
                        Case 7
                            Return frmC.imgL7_2
                        Case 8
                            Return frmC.imgL8_2
                        Case 9
                            Return frmC.imgL9_2
                    End Select

            End Select
        End If

    End Function


    ''' <summary>
    ''' DELAY
    ''' </summary>
    Public Sub Delay(ByVal sec As Double)
        ' Waits for sec seconds while pumping the dispatcher, so the UI keeps painting.
        ' Fractions work because the elapsed time is measured in seconds with a fractional part.
        ' A short sleep between pumps keeps the CPU from spinning.
        Dim tempo As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        ' Elapsed is measured from StartNew, so time spent inside DoEvents counts towards sec. A
        ' sec of zero or less returns without pumping.
        Do While tempo.Elapsed.TotalSeconds < sec
            DoEvents(frmC.Dispatcher)
            System.Threading.Thread.Sleep(1)
        Loop
    End Sub

    ''' <summary>
    ''' Dispone su uno o più fogli
    ''' </summary>
    Public Sub DividiCartoneSenzaRuotare(ByVal XC As Single, ByVal YC As Single, ByVal XP As Single, ByVal YP As Single, ByVal DistBX As Single, ByVal DistBY As Single, ByVal DistBRX As Single, ByVal DistBRY As Single, ByVal DistInt As Single, Optional ByVal DaAlto As Boolean = True)
        ' XC = lunghezza cartone  : YC = larghezza cartone
        ' XP = lunghezza particolare : YP = larghezza particolare
        ' DistBX = distanza dal bordo laterale
        ' DistBRX = distanza ripresa dal bordo laterale
        ' DistBY = distanza  dal bordo in alto
        ' DistBRY = distanza ripresa dal bordo in alto
        ' DistBX > DistBRX
        ' DistBY > DistBRY
        ' DistInt = distanza tra due particolari su un foglio di cartone
        ' DaAlto = false se si mette il profilo sul lato corto (90° in subroutine chiamante)

        Dim NQiX As Integer
        Dim NqiY As Integer

        Dim NQX As Single
        Dim NQy As Single
        Dim NQRX As Single
        Dim NQRY As Single

        ' Counts parts in a plain grid, where n parts need n·XP + (n−1)·DistInt, so one gap is
        ' added back before dividing. XC=100, DistBX=10, XP=20, DistInt=5 gives Fix(95/25) = 3,
        ' which fills 60 + 10 + 10 = 80 of the 100.
        NQiX = Fix((XC + DistInt - DistBX) / (XP + DistInt))
        NqiY = Fix((YC + DistInt - DistBY) / (YP + DistInt))

        ' Only block 0 is filled: the unrotated grid, rotation flag 0 and offsets 0. Blocks 1 to 3
        ' are cleared, so readers of the four blocks see a single grid.
        LavorazioneShared.RisultatoOttimo(0, 0) = NQiX
        LavorazioneShared.RisultatoOttimo(0, 1) = NqiY
        LavorazioneShared.RisultatoOttimo(0, 2) = 0
        LavorazioneShared.RisultatoOttimo(0, 3) = 0
        LavorazioneShared.RisultatoOttimo(0, 4) = 0

        LavorazioneShared.RisultatoOttimo(1, 0) = 0
        LavorazioneShared.RisultatoOttimo(1, 1) = 0
        LavorazioneShared.RisultatoOttimo(1, 2) = 0
        LavorazioneShared.RisultatoOttimo(1, 3) = 0
        LavorazioneShared.RisultatoOttimo(1, 4) = 0

        LavorazioneShared.RisultatoOttimo(2, 0) = 0
        LavorazioneShared.RisultatoOttimo(2, 1) = 0
        LavorazioneShared.RisultatoOttimo(2, 2) = 0
        LavorazioneShared.RisultatoOttimo(2, 3) = 0
        LavorazioneShared.RisultatoOttimo(2, 4) = 0

        LavorazioneShared.RisultatoOttimo(3, 0) = 0
        LavorazioneShared.RisultatoOttimo(3, 1) = 0
        LavorazioneShared.RisultatoOttimo(3, 2) = 0
        LavorazioneShared.RisultatoOttimo(3, 3) = 0
        LavorazioneShared.RisultatoOttimo(3, 4) = 0

        ' A block with a zero or negative count in either direction is cleared in both, so a 3 × 0
        ' grid becomes 0 × 0 and never counts as parts.
        For i = 0 To 3
            If LavorazioneShared.RisultatoOttimo(i, 1) <= 0 Then
                LavorazioneShared.RisultatoOttimo(i, 1) = 0
                LavorazioneShared.RisultatoOttimo(i, 0) = 0
            End If
            If LavorazioneShared.RisultatoOttimo(i, 0) <= 0 Then
                LavorazioneShared.RisultatoOttimo(i, 1) = 0
                LavorazioneShared.RisultatoOttimo(i, 0) = 0
            End If
        Next

        ' With DaAlto False, each non-empty block's offsets are measured from the opposite corner:
        ' sheet size minus (offset + parts + gaps + border).
        If DaAlto = False Then

            For i = 0 To 3
                If LavorazioneShared.RisultatoOttimo(i, 1) > 0 And LavorazioneShared.RisultatoOttimo(i, 0) > 0 Then
                    If LavorazioneShared.RisultatoOttimo(i, 2) = 0 Then
                        NQX = XP
                        NQy = YP
                    Else
                        NQX = YP
                        NQy = XP
                    End If
                    ' Example: XC=100, offset 0, three parts of 20 and DistInt 5 give 100 − (0 +
                    ' 60 + 10 + 10) = 20.
                    LavorazioneShared.RisultatoOttimo(i, 3) = XC - (LavorazioneShared.RisultatoOttimo(i, 3) + (NQX * LavorazioneShared.RisultatoOttimo(i, 0)) + (DistInt * (LavorazioneShared.RisultatoOttimo(i, 0) - 1)) + DistBX)
                    LavorazioneShared.RisultatoOttimo(i, 4) = YC - (LavorazioneShared.RisultatoOttimo(i, 4) + (NQy * LavorazioneShared.RisultatoOttimo(i, 1)) + (DistInt * (LavorazioneShared.RisultatoOttimo(i, 1) - 1)) + DistBY)
                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' divisione Cartone (Table X1)
    ''' </summary>
    Public Sub DividiCartone(ByVal XC As Single, ByVal YC As Single, ByVal XP As Single, ByVal YP As Single, ByVal DistBX As Single, ByVal DistBY As Single, ByVal DistBRX As Single, ByVal DistBRY As Single, ByVal DistInt As Single, Optional ByVal DaAlto As Boolean = True)
        ' XC = lunghezza cartone  : YC = larghezza cartone
        ' XP = lunghezza particolare : YP = larghezza particolare
        ' DistBX = distanza dal bordo laterale
        ' DistBRX = distanza ripresa dal bordo laterale
        ' DistBY = distanza  dal bordo in alto
        ' DistBRY = distanza ripresa dal bordo in alto
        ' DistBX > DistBRX
        ' DistBY > DistBRY
        ' DistInt = distanza tra due particolari su un foglio di cartone
        ' DaAlto = false se si mette il profilo sul lato corto (90° in subroutine chiamante)

        ' NQiX = n di particolari in direzione X in modalita iniziale (in alto)
        ' NQiY = n di particolari in direzione Y in modalita iniziale (in alto)
        ' NQX = n di particolari in direzione X nella modalita ruotata (a 90°)
        ' NQY = n di particolari in direzione Y nella modalita ruotata (a 90°)
        ' NQRX = n di particolari in direzione X in modalita ripresa
        ' NQRY = n di particolari in direzione Y in modalita ripresa


        Dim Continua As Integer
        ' Passo holds the part count along the first strip while TUP and TDN are built. It is then
        ' reused as the TmpMatrice row index for the lower candidates.
        Dim Passo As Integer
        Dim MigliorRes As Integer   ' miglior numero di particolari trovato

        ' Each TUP or TDN row is one candidate. Column 0 is the strip count, column 1 is 0 when
        ' the strip holds unrotated parts and 1 when it is rotated, column 2 is the count fitted
        ' in the remainder, column 3 is the opposite flag, and column 4 is the width left over.
        Dim TUP(120, 5) As Single   ' matrice risultato parziale
        Dim TDN(120, 5) As Single   ' matrice risultato parziale
        Dim TOrUP(10, 5) As Single   ' matrice risultato parziale ordinato in ordine crescente su offset Y
        Dim TOrDN(10, 5) As Single   ' matrice risultato parziale ordinato in ordine crescente su offset Y
        Dim DistY(120) As Single

        ' Index 1 is the candidate row and index 2 the block 0 to 3. Index 3 follows the
        ' RisultatoOttimo layout: count X, count Y, rotation flag, offset X, offset Y.
        Dim TmpMatrice(120, 4, 4) As Single  ' matrice parziale dei risultati passo per passo

        Dim i As Integer
        Dim NQiX As Integer
        Dim NqiY As Integer
        Dim NQX As Integer
        Dim NQy As Integer
        Dim NQRX As Integer
        Dim NQRY As Integer
        Dim NQDN As Integer
        Dim NQRXRuot As Integer
        Dim NQRYRuot As Integer
        Dim NQx1 As Integer
        Dim NQy1 As Integer
        Dim NQy2 As Integer
        Dim PR As Integer

        Dim RisX As Double
        Dim RisY As Double
        Dim ResX As Double
        Dim ResY As Double
        Dim Zpx As Double
        Dim Zpy As Double
        Dim LatoX As Single
        Dim LatoY As Single

        Dim bUP As Integer
        Dim YU As Double
        Dim YD As Double
        Dim bYU As Double
        Dim bYD As Double
        Dim IndiceMin As Double
        Dim en As Integer
        Dim nu As Integer
        Dim AreaCartone As Double
        Dim OccAreaProfila As Double
        Dim OccAreaRipresa As Double


        ' Any runtime error jumps to the message at the end. RisultatoOttimo keeps whatever had
        ' been written by then.
        On Error GoTo ErrHandler
        ' The incoming ripresa margins are overwritten with zero, so the DistBR terms below add
        ' nothing whatever the caller passes.
        DistBRX = 0
        DistBRY = 0

        ' Clearing first means the early Exit Sub below, taken when no candidate exists, leaves an
        ' all-zero result rather than the previous layout.
        Array.Clear(LavorazioneShared.RisultatoOttimo, 0, LavorazioneShared.RisultatoOttimo.Length)

        ' These starting values come from fresh arrays and an unset Continua. bYU, bYD, YD and
        ' both OccArea values are computed again once TUP and TDN are filled.
        bYD = TDN(0, 4)
        bYU = TUP(0, 4)
        YD = Continua - 1


        ' The usable area is the sheet minus the side and top borders. It is used only to bound
        ' the best possible count in en.
        AreaCartone = ((XC - DistBX) * (YC - DistBY))
        nu = 0
        MigliorRes = 0
        OccAreaProfila = bYU * YP
        OccAreaRipresa = bYD * XP


        ' The last part needs no trailing gap, so the remainder is compared with XP alone. 90
        ' usable, XP=20, DistInt=5: 90 − 75 = 15 < 20 gives 3. 95 usable: 95 − 75 = 20 ≥ 20 gives
        ' 4.
        If (XC - DistBX) - (Int((XC - DistBX) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
            NQiX = Int((XC - DistBX) / (XP + DistInt)) + 1
        Else
            NQiX = Int((XC - DistBX) / (XP + DistInt))
        End If

        ' Tries every strip length from the longest down to one, with the remainder filled by
        ' rotated parts. XC=100, DistBX=10, XP=20, YP=10, DistInt=5: three parts leave 20, which
        ' takes one rotated part with 5 left; two parts leave 45, which takes three with 0 left.
        For i = 0 To NQiX - 1
            Passo = NQiX - i
            RisX = XC - DistBX - ((Passo * XP) + ((Passo - 1) * DistInt))
            ' DistInt is taken off first because the rotated parts need a gap after the last
            ' unrotated one.
            NqiY = Int((RisX - DistInt) / (YP + DistInt))
            If RisX - ((YP + DistInt) * NqiY) >= YP + DistInt Then
                NQRY = NqiY + 1
            Else
                NQRY = NqiY
            End If

            ' When one part cannot fit in the usable sheet height at all, no rotated part is
            ' counted and the whole remainder is recorded as leftover.
            If NQRY < 0 Or XP > (YC - DistBY) Then
                ResY = RisX
                NQRY = 0
            Else
                If NQRY > 0 Then
                    ResY = XC - DistBX - (Passo * XP) - ((Passo - 1) * DistInt) - (NQRY * YP) - (NQRY * DistInt)
                Else
                    ResY = XC - DistBX - (Passo * XP) - ((Passo - 1) * DistInt)
                End If
            End If
            TUP(i, 0) = Passo
            TUP(i, 1) = 0
            TUP(i, 2) = NQRY
            TUP(i, 3) = 1
            TUP(i, 4) = ResY

        Next

        ' After the loop, i equals NQiX, so the rotated-start candidates are appended right after
        ' the unrotated ones in TUP.
        Continua = i

        ' Counts rotated parts across the usable width with the same rule of no trailing gap. 90
        ' usable with YP=10 and DistInt=5 gives 6.
        If (XC - DistBX) - (Int((XC - DistBX) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
            NQRY = (Int((XC - DistBX) / (YP + DistInt)) + 1)
        Else
            NQRY = (Int((XC - DistBX) / (YP + DistInt)))
        End If
        If XP > (YC - DistBY) Then NQRY = 0

        For i = 0 To NQRY - 1
            Passo = NQRY - i
            RisY = XC - DistBX - ((Passo * YP) + ((Passo - 1) * DistInt))
            NQiX = Int((RisY - DistInt) / (XP + DistInt))
            If RisY - ((XP + DistInt) * NQiX) >= XP + DistInt Then
                NQRX = NQiX + 1
            Else
                NQRX = NQiX
            End If
            If NQRX < 0 Then
                ResX = RisY
                NQRX = 0

            Else
                If NQRX > 0 Then
                    ResX = XC - DistBX - (Passo * YP) - ((Passo - 1) * DistInt) - (NQRX * XP) - (NQRX * DistInt)
                Else
                    ResX = XC - DistBX - (Passo * YP) - ((Passo - 1) * DistInt)
                End If

            End If
            TUP(Continua, 2) = NQRX
            TUP(Continua, 1) = 1
            TUP(Continua, 0) = Passo
            TUP(Continua, 3) = 0
            TUP(Continua, 4) = ResX
            Continua = Continua + 1
        Next

        ' YU is the index of the last TUP row, so 0 To YU covers all candidates that start from
        ' the top edge.
        YU = Continua - 1

        ' TDN repeats the search along the usable height, YC − DistBY, as candidates that start
        ' from the other side. With YC=60, DistBY=10, YP=10 and DistInt=5, 50 − 45 = 5 < 10 gives
        ' 3 strips.
        If (YC - DistBY) - (Int((YC - DistBY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
            NQDN = (Int((YC - DistBY) / (YP + DistInt)) + 1)
        Else
            NQDN = (Int((YC - DistBY) / (YP + DistInt)))
        End If

        For i = 0 To NQDN - 1
            Passo = NQDN - i
            RisY = YC - DistBY - ((Passo * YP) + ((Passo - 1) * DistInt))
            NQiX = Int((RisY - DistInt) / (XP + DistInt))
            If (RisY - ((XP + DistInt) * NQiX)) >= XP + DistInt Then
                NQRX = NQiX + 1
            Else
                NQRX = NQiX
            End If
            If NQRY < 0 Or YP > (XC - DistBRX) Then
                ResX = RisY
                NQRY = 0
            Else
                If NQRY > 0 Then
                    ResX = YC - DistBY - (Passo * YP) - ((Passo - 1) * DistInt) - (NQRX * XP) - (NQRX * DistInt)
                Else
                    ResX = YC - DistBY - (Passo * YP) - ((Passo - 1) * DistInt)
                End If
            End If
            TDN(i, 0) = Passo
            TDN(i, 1) = 0
            TDN(i, 2) = NQRX
            TDN(i, 3) = 1
            TDN(i, 4) = ResX
        Next

        ' As with TUP, the second group of TDN rows starts right after the first.
        Continua = i
        If (YC - DistBY) - (Int((YC - DistBY) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
            NQRX = (Int((YC - DistBY) / (XP + DistInt)) + 1)
        Else
            NQRX = (Int((YC - DistBY) / (XP + DistInt)))
        End If
        If YP > (XC - DistBX) Then NQRX = 0


        For i = 0 To NQRX - 1
            Passo = NQRX - i

            RisX = YC - DistBY - ((Passo * XP) + ((Passo - 1) * DistInt))
            NQiX = Int((RisX - DistInt) / (YP + DistInt))
            If RisX - ((YP + DistInt) * NQiX) >= YP + DistInt Then
                NQDN = NQiX + 1

            Else
                NQDN = NQiX

            End If
            If NQDN < 0 Then
                ResX = RisX
                NQDN = 0
            Else
                If NQDN > 0 Then

                    ResX = YC - DistBY - (Passo * XP) - ((Passo - 1) * DistInt) - (NQDN * YP) - (NQDN * DistInt)
                Else
                    ResX = YC - DistBY - (Passo * XP) - ((Passo - 1) * DistInt)
                End If
            End If

            TDN(Continua, 2) = NQDN
            TDN(Continua, 1) = 1
            TDN(Continua, 0) = Passo
            TDN(Continua, 3) = 0
            TDN(Continua, 4) = ResX
            Continua = Continua + 1
        Next

        YD = Continua - 1

        ' With no candidate on either side the Sub returns and RisultatoOttimo stays all zero from
        ' the clear above.
        If YU < 0 Or YD < 0 Then Exit Sub

        ' minimo offset Y dei TUP
        bYU = TUP(0, 4)
        ' bYU and bYD become the smallest leftover width among the TUP and TDN candidates.
        For i = 0 To YU - 1
            If TUP(i + 1, 4) < bYU Then bYU = TUP(i + 1, 4)
        Next

        ' minimo offset Y dei TDN
        bYD = TDN(0, 4)
        For i = 0 To YD - 1
            If TDN(i + 1, 4) < bYD Then bYD = TDN(i + 1, 4)
        Next

        ' The narrowest leftover strips, multiplied by the part width, estimate the area that
        ' cannot be used. en is the part count the remaining area could hold at best.
        OccAreaProfila = bYU * YP
        OccAreaRipresa = bYD * XP

        ' Example: usable area 90 × 50 = 4500, a part of 20 × 10 = 200, and both minimum leftovers
        ' 0 give en = Int(4500 / 200) = 22. A candidate that reaches en stops the search.
        en = Int((AreaCartone - OccAreaProfila - OccAreaRipresa) / (XP * YP))

        '''''''''''''''''''''''''''''' DISPOSIZIONE PROFILO ALTO'''''''''''''''''''''''''''''

        nu = 0

        ' The leftover widths are copied so that picked entries can be marked without changing
        ' TUP.
        For i = 0 To YU
            DistY(i) = TUP(i, 4)
        Next
        bYU = DistY(0)
        ' A selection pass picks the smallest leftover ten times. Because the test is <=, a tie
        ' picks the later index.
        While nu < 10
            For i = 0 To YU
                If DistY(i) <= bYU Then
                    bYU = DistY(i)
                    IndiceMin = i
                End If
            Next
            TOrUP(nu, 0) = TUP(IndiceMin, 0)
            TOrUP(nu, 1) = TUP(IndiceMin, 1)
            TOrUP(nu, 2) = TUP(IndiceMin, 2)
            TOrUP(nu, 3) = TUP(IndiceMin, 3)
            TOrUP(nu, 4) = TUP(IndiceMin, 4)
            ' The large value excludes a candidate already taken from the next passes, while
            ' smaller ones remain.
            DistY(IndiceMin) = 10000000
            nu = nu + 1
            bYU = DistY(0)
        End While

        ' ordinamento matrici TDN in ordine crescente per offset Y

        For i = 0 To YD
            ' The same selection of the ten smallest leftovers is run on TDN into TOrDN.
            DistY(i) = TDN(i, 4)
        Next
        nu = 0
        bYD = DistY(0)
        While nu < 10
            For i = 0 To YD
                If DistY(i) <= bYD Then
                    bYD = DistY(i)
                    IndiceMin = i
                End If
            Next


            TOrDN(nu, 0) = TDN(IndiceMin, 0)
            TOrDN(nu, 1) = TDN(IndiceMin, 1)
            TOrDN(nu, 2) = TDN(IndiceMin, 2)
            TOrDN(nu, 3) = TDN(IndiceMin, 3)
            TOrDN(nu, 4) = TDN(IndiceMin, 4)
            DistY(IndiceMin) = 10000000

            nu = nu + 1
            bYD = DistY(0)
        End While

        MigliorRes = 0

        ' Each sorted top candidate is turned into a four-block layout. A main grid and a rotated
        ' grid come from the candidate, each with a fill block in the space they leave. TOrUP(10)
        ' was never filled by the sort, so that pass runs with zero counts.
        For i = 0 To 10
            ' For an unrotated start, NQX is the strip length and NQy the rotated count. A rotated
            ' start swaps them, so NQX always counts unrotated parts across.
            If TOrUP(i, 1) = 0 Then
                NQX = CInt(TOrUP(i, 0))
                NQy = CInt(TOrUP(i, 2))

            Else
                NQX = CInt(TOrUP(i, 2))
                NQy = CInt(TOrUP(i, 0))
            End If
            ' NQRY counts unrotated rows down the usable height, again without a trailing gap. The
            ' main grid then holds NQX × NQRY parts.
            If (YC - DistBY) - (Int((YC - DistBY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                NQRY = (Int((YC - DistBY) / (YP + DistInt)) + 1)
            Else
                NQRY = (Int((YC - DistBY) / (YP + DistInt)))
            End If
            ' An unrotated start puts the main grid in block 0. A rotated start puts it in block
            ' 2, shifted right by the width of the rotated columns.
            If TOrUP(i, 1) = 0 Then
                TmpMatrice(i, 0, 0) = NQX
                TmpMatrice(i, 0, 1) = NQRY
                TmpMatrice(i, 0, 2) = 0
                TmpMatrice(i, 0, 3) = 0
                TmpMatrice(i, 0, 4) = 0
            Else
                TmpMatrice(i, 2, 0) = NQX
                TmpMatrice(i, 2, 1) = NQRY
                TmpMatrice(i, 2, 2) = 0
                TmpMatrice(i, 2, 3) = NQy * (YP + DistInt)
                TmpMatrice(i, 2, 4) = 0
            End If

            ' ResX is the height left below the main grid. A negative value is lifted by DistInt
            ' because the last row's gap is not needed.
            ResX = YC - DistBX - NQRY * (YP + DistInt)
            If ResX < 0 Then ResX = DistInt + ResX
            If TOrUP(i, 1) = 0 Then
                ResY = NQX * (XP + DistInt)
            Else
                ResY = NQX * XP + TOrUP(i, 4)
            End If
            If TOrUP(i, 1) = 0 Then
                Zpx = YP
            Else
                Zpx = YP + DistBRY
            End If
            ' The fill under the main grid is counted only if the space left holds one part in
            ' both directions.
            If ResX >= XP + DistBRX And ResY >= Zpx Then
                If ResX - DistBRX - (Int((ResX - DistBRX) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                    NQx1 = (Int((ResX - DistBRX) / (XP + DistInt)) + 1)
                Else
                    NQx1 = (Int((ResX - DistBRX) / (XP + DistInt)))
                End If
                If ResY - DistBRY - (Int((ResY - DistBRY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                    NQRX = (Int((ResY - DistBRY) / (YP + DistInt)) + 1)
                Else
                    NQRX = (Int((ResY - DistBRY) / (YP + DistInt)))
                End If
                NQy1 = NQx1 * NQRX
            Else
                NQy1 = 0
            End If
            ' The fill block's counts and offset go to block 1 for an unrotated start and block 3
            ' for a rotated one. Its Y offset is the height of the NQRY rows above it.
            If TOrUP(i, 1) = 0 Then

                If Int((ResY - DistBRY) / YP) < 0 Then
                    TmpMatrice(i, 1, 0) = 0
                Else
                    If ResY - DistBRY - (Int((ResY - DistBRY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                        NQRX = Int((ResY - DistBRY) / (YP + DistInt)) + 1
                    Else
                        NQRX = Int((ResY - DistBRY) / (YP + DistInt))
                    End If

                    TmpMatrice(i, 1, 0) = NQRX

                End If

                If Int((ResX - DistBRX) / XP) < 0 Then
                    TmpMatrice(i, 1, 1) = 0

                Else
                    If ResX - DistBRX - (Int((ResX - DistBRX) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                        NQx1 = (Int((ResX - DistBRX) / (XP + DistInt)) + 1)
                    Else
                        NQx1 = (Int((ResX - DistBRX) / (XP + DistInt)))
                    End If

                    TmpMatrice(i, 1, 1) = NQx1

                End If
                TmpMatrice(i, 1, 2) = 1
                TmpMatrice(i, 1, 3) = 0
                TmpMatrice(i, 1, 4) = NQRY * (YP + DistInt)
            Else
                If Int((ResY - DistBRY) / YP) < 0 Then
                    TmpMatrice(i, 3, 0) = 0
                Else
                    If ResY - DistBRY - (Int((ResY - DistBRY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                        NQRX = Int((ResY - DistBRY) / (YP + DistInt)) + 1
                    Else
                        NQRX = Int((ResY - DistBRY) / (YP + DistInt))

                    End If
                    TmpMatrice(i, 3, 0) = NQRX
                End If

                If Int((ResX - DistBRX) / XP) < 0 Then
                    TmpMatrice(i, 3, 1) = 0
                Else
                    If ResX - DistBRX - (Int((ResX - DistBRX) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                        NQx1 = (Int((ResX - DistBRX) / (XP + DistInt)) + 1)
                    Else
                        NQx1 = (Int((ResX - DistBRX) / (XP + DistInt)))

                    End If

                    TmpMatrice(i, 3, 1) = NQx1

                End If


                TmpMatrice(i, 3, 2) = 1
                TmpMatrice(i, 3, 3) = NQy * (YP + DistInt)
                TmpMatrice(i, 3, 4) = NQRY * (YP + DistInt)
            End If
            ' NQRXRuot counts rotated rows down the usable height. The rotated grid holds NQy
            ' columns × NQRXRuot rows.
            If (YC - DistBY) - (Int((YC - DistBY) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                NQRXRuot = Int((YC - DistBY) / (XP + DistInt)) + 1
            Else
                NQRXRuot = Int((YC - DistBY) / (XP + DistInt))
            End If
            ' Example: candidate (2, 0, 3, 1, 0) gives NQX=2, NQy=3. Three unrotated rows give
            ' block 0 = 2 × 3. Two rotated rows give block 2 = 3 × 2 at X offset 2 × 25 = 50.
            If TOrUP(i, 1) = 0 Then
                TmpMatrice(i, 2, 0) = NQy
                TmpMatrice(i, 2, 1) = NQRXRuot
                TmpMatrice(i, 2, 2) = 1
                TmpMatrice(i, 2, 3) = NQX * (XP + DistInt)
                TmpMatrice(i, 2, 4) = 0
            Else
                TmpMatrice(i, 0, 0) = NQy
                TmpMatrice(i, 0, 1) = NQRXRuot
                TmpMatrice(i, 0, 2) = 1
                TmpMatrice(i, 0, 3) = 0
                TmpMatrice(i, 0, 4) = 0
            End If

            ' The height left under the rotated rows, lifted by DistInt when negative as for ResX
            ' above.
            ResY = YC - DistBX - NQRXRuot * (XP + DistInt)
            If ResY < 0 Then ResY = DistInt + ResY


            ' inizio nuovo inserimento 18/03/2010
            If TOrUP(i, 1) = 0 Then

                ' For an unrotated start the rotated columns span NQy·YP plus the gaps between
                ' them plus the candidate's leftover. That span is the width available to the fill
                ' under them.
                If NQy > 0 Then
                    ResX = NQy * YP + ((NQy - 1) * DistInt) + TOrUP(i, 4)
                Else
                    ResX = NQy * YP + TOrUP(i, 4)
                End If
            Else
                ResX = NQy * (YP + DistInt)
            End If

            If TOrUP(i, 1) = 0 Then
                Zpy = XP + DistBX
            Else
                Zpy = XP
            End If


            ' The second fill is counted only when the space under the rotated grid holds one part
            ' plus the top border and, for an unrotated start, one part plus the side border.
            If ResY >= YP + DistBY And ResX >= Zpy Then
                NQx1 = Int((ResY - DistBY) / YP)
                If TOrUP(i, 1) = 0 Then
                    If ResX - DistBX - (Int((ResX - DistBX) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                        NQRX = Int((ResX - DistBX) / (XP + DistInt)) + 1
                    Else
                        NQRX = Int((ResX - DistBX) / (XP + DistInt))
                    End If
                Else
                    If ResX - (Int(ResX / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                        NQRX = Int(ResX / (XP + DistInt)) + 1
                    Else
                        NQRX = Int(ResX / (XP + DistInt))
                    End If
                End If

                NQy2 = NQx1 * NQRX
            Else
                NQy2 = 0
            End If
            ' The second fill goes to block 3 for an unrotated start and block 1 for a rotated
            ' one. Its rotation flag is 0 and its offsets place it under the rotated rows.
            If TOrUP(i, 1) = 0 Then

                If Int((ResX - DistBX) / XP) < 0 Then
                    TmpMatrice(i, 3, 0) = 0
                Else
                    If ResX - DistBX - (Int((ResX - DistBX) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                        NQRX = Int((ResX - DistBX) / (XP + DistInt)) + 1
                    Else
                        NQRX = Int((ResX - DistBX) / (XP + DistInt))

                    End If

                    TmpMatrice(i, 3, 0) = NQRX

                End If

                If Int((ResY - DistBY) / YP) < 0 Then
                    TmpMatrice(i, 3, 1) = 0
                Else
                    If ResY - DistBY - (Int((ResY - DistBY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                        NQx1 = Int((ResY - DistBY) / (YP + DistInt)) + 1
                    Else
                        NQx1 = Int((ResY - DistBY) / (YP + DistInt))

                    End If

                    TmpMatrice(i, 3, 1) = NQx1

                End If

                TmpMatrice(i, 3, 2) = 0
                TmpMatrice(i, 3, 3) = NQX * (XP + DistInt)
                TmpMatrice(i, 3, 4) = NQRXRuot * (XP + DistInt)
            Else
                If Int(ResX / XP) < 0 Then
                    TmpMatrice(i, 1, 0) = 0
                Else
                    TmpMatrice(i, 1, 0) = Int(ResX / (XP + DistInt))
                End If


                If Int((ResY - DistBY) / YP) < 0 Then
                    TmpMatrice(i, 1, 1) = 0
                Else
                    TmpMatrice(i, 1, 1) = Int((ResY - DistBY) / YP)
                End If
                TmpMatrice(i, 1, 2) = 0
                TmpMatrice(i, 1, 3) = 0
                TmpMatrice(i, 1, 4) = NQRXRuot * (XP + DistInt)

            End If

            ' fine nuovo inserimento 18/03/2010

            PR = NQRY * NQX + NQy1 + (NQRXRuot * NQy) + NQy2

            ' PR adds the main grid, the first fill, the rotated grid and the second fill. In the
            ' 2 × 3 example it is 6 + 0 + 6 + 0 = 12. A candidate equal to en cannot be beaten, so
            ' it is taken and bUP stops both loops.
            If PR = en Then
                LavorazioneShared.RisultatoOttimo(0, 0) = TmpMatrice(i, 0, 0)
                LavorazioneShared.RisultatoOttimo(0, 1) = TmpMatrice(i, 0, 1)
                LavorazioneShared.RisultatoOttimo(0, 2) = TmpMatrice(i, 0, 2)
                LavorazioneShared.RisultatoOttimo(0, 3) = TmpMatrice(i, 0, 3)
                LavorazioneShared.RisultatoOttimo(0, 4) = TmpMatrice(i, 0, 4)

                LavorazioneShared.RisultatoOttimo(1, 0) = TmpMatrice(i, 1, 0)
                LavorazioneShared.RisultatoOttimo(1, 1) = TmpMatrice(i, 1, 1)
                LavorazioneShared.RisultatoOttimo(1, 2) = TmpMatrice(i, 1, 2)
                LavorazioneShared.RisultatoOttimo(1, 3) = TmpMatrice(i, 1, 3)
                LavorazioneShared.RisultatoOttimo(1, 4) = TmpMatrice(i, 1, 4)

                LavorazioneShared.RisultatoOttimo(2, 0) = TmpMatrice(i, 2, 0)
                LavorazioneShared.RisultatoOttimo(2, 1) = TmpMatrice(i, 2, 1)
                LavorazioneShared.RisultatoOttimo(2, 2) = TmpMatrice(i, 2, 2)
                LavorazioneShared.RisultatoOttimo(2, 3) = TmpMatrice(i, 2, 3)
                LavorazioneShared.RisultatoOttimo(2, 4) = TmpMatrice(i, 2, 4)

                LavorazioneShared.RisultatoOttimo(3, 0) = TmpMatrice(i, 3, 0)
                LavorazioneShared.RisultatoOttimo(3, 1) = TmpMatrice(i, 3, 1)
                LavorazioneShared.RisultatoOttimo(3, 2) = TmpMatrice(i, 3, 2)
                LavorazioneShared.RisultatoOttimo(3, 3) = TmpMatrice(i, 3, 3)
                LavorazioneShared.RisultatoOttimo(3, 4) = TmpMatrice(i, 3, 4)

                bUP = 1
                Exit For
            End If

            ' Otherwise only a strictly larger total replaces the best. Ties keep the earlier
            ' candidate, which has the smaller leftover.
            If PR > MigliorRes Then

                LavorazioneShared.RisultatoOttimo(0, 0) = TmpMatrice(i, 0, 0)
                LavorazioneShared.RisultatoOttimo(0, 1) = TmpMatrice(i, 0, 1)
                LavorazioneShared.RisultatoOttimo(0, 2) = TmpMatrice(i, 0, 2)
                LavorazioneShared.RisultatoOttimo(0, 3) = TmpMatrice(i, 0, 3)
                LavorazioneShared.RisultatoOttimo(0, 4) = TmpMatrice(i, 0, 4)

                LavorazioneShared.RisultatoOttimo(1, 0) = TmpMatrice(i, 1, 0)
                LavorazioneShared.RisultatoOttimo(1, 1) = TmpMatrice(i, 1, 1)
                LavorazioneShared.RisultatoOttimo(1, 2) = TmpMatrice(i, 1, 2)
                LavorazioneShared.RisultatoOttimo(1, 3) = TmpMatrice(i, 1, 3)
                LavorazioneShared.RisultatoOttimo(1, 4) = TmpMatrice(i, 1, 4)

                LavorazioneShared.RisultatoOttimo(2, 0) = TmpMatrice(i, 2, 0)
                LavorazioneShared.RisultatoOttimo(2, 1) = TmpMatrice(i, 2, 1)
                LavorazioneShared.RisultatoOttimo(2, 2) = TmpMatrice(i, 2, 2)
                LavorazioneShared.RisultatoOttimo(2, 3) = TmpMatrice(i, 2, 3)
                LavorazioneShared.RisultatoOttimo(2, 4) = TmpMatrice(i, 2, 4)

                LavorazioneShared.RisultatoOttimo(3, 0) = TmpMatrice(i, 3, 0)
                LavorazioneShared.RisultatoOttimo(3, 1) = TmpMatrice(i, 3, 1)
                LavorazioneShared.RisultatoOttimo(3, 2) = TmpMatrice(i, 3, 2)
                LavorazioneShared.RisultatoOttimo(3, 3) = TmpMatrice(i, 3, 3)
                LavorazioneShared.RisultatoOttimo(3, 4) = TmpMatrice(i, 3, 4)
                MigliorRes = PR
            End If

        Next

        ''''''''''''''''''''''''''''''''' DISPOSIZIONE PROFILO BASSO'''''''''''''''''''''''''''''
        Passo = i - 1


        ' Passo picks up from the upper loop's last row, 10 after a full pass, as the TmpMatrice
        ' row index for the lower candidates. MigliorRes carries over, so a lower layout must beat
        ' the best upper one.
        For i = 0 To 10


            ' Set only when an upper candidate reached en. In that case no lower candidate is
            ' tried.
            If bUP = 1 Then Exit For
            ' Same normalisation as above: NQX is the unrotated count along the height and NQy the
            ' rotated count.
            If TOrDN(i, 1) = 0 Then
                NQX = CInt(TOrDN(i, 0))
                NQy = CInt(TOrDN(i, 2))
            Else
                NQX = CInt(TOrDN(i, 2))
                NQy = CInt(TOrDN(i, 0))
            End If

            ' In the lower layouts the main grid counts parts across the usable width, NQRY of
            ' them, with NQX rows. The X and Y roles are swapped compared with the upper loop.
            If (XC - DistBX) - (Int((XC - DistBX) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                NQRY = (Int((XC - DistBX) / (XP + DistInt)) + 1)
            Else
                NQRY = (Int((XC - DistBX) / (XP + DistInt)))
            End If

            ' An unrotated start puts the main grid in block 0. A rotated start puts it in block
            ' 1, shifted down by the height of the rotated rows.
            If TOrDN(i, 1) = 0 Then
                TmpMatrice(Passo, 0, 0) = NQRY
                TmpMatrice(Passo, 0, 1) = NQX
                TmpMatrice(Passo, 0, 2) = 0
                TmpMatrice(Passo, 0, 3) = 0
                TmpMatrice(Passo, 0, 4) = 0
            Else
                TmpMatrice(Passo, 1, 0) = NQRY
                TmpMatrice(Passo, 1, 1) = NQX
                TmpMatrice(Passo, 1, 2) = 0
                TmpMatrice(Passo, 1, 3) = 0

                TmpMatrice(Passo, 1, 4) = NQy * (XP + DistInt)
            End If

            ' Width left beside the main grid, lifted by DistInt when negative.
            ResX = XC - DistBX - NQRY * (XP + DistInt)
            If ResX < 0 Then ResX = DistInt + ResX
            If TOrDN(i, 1) = 0 Then
                ResY = NQX * (YP + DistInt)
            Else
                If NQX > 0 Then
                    ResY = NQX * YP + ((NQX - 1) * DistInt) + TOrDN(i, 4)
                Else
                    ResY = NQX * YP + TOrDN(i, 4)
                End If

            End If
            If TOrDN(i, 1) = 0 Then
                Zpx = XP
            Else
                Zpx = XP + DistBRX
            End If

            ' The fill beside the main grid is counted only if the leftover width holds one
            ' rotated part and the height holds one part.
            If ResX >= YP + DistBRY And ResY >= Zpx Then
                If ResX - DistBRY - (Int((ResX - DistBRY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                    NQx1 = (Int((ResX - DistBRY) / (YP + DistInt)) + 1)
                Else
                    NQx1 = (Int((ResX - DistBRY) / (YP + DistInt)))
                End If

                If ResY - (Int(ResY / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                    NQRX = (Int(ResY / (XP + DistInt)) + 1)
                Else
                    NQRX = (Int(ResY / (XP + DistInt)))
                End If
                NQy1 = NQx1 * NQRX
            Else
                NQy1 = 0
            End If

            If TOrDN(i, 1) = 0 Then

                If Int((ResX - DistBRY) / YP) < 0 Then
                    TmpMatrice(Passo, 2, 0) = 0
                Else
                    If ResX - DistBRY - (Int((ResX - DistBRY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                        NQRX = Int((ResX - DistBRY) / (YP + DistInt)) + 1
                    Else
                        NQRX = Int((ResX - DistBRY) / (YP + DistInt))
                    End If
                    TmpMatrice(Passo, 2, 0) = NQRX
                End If

                If Int(ResY / XP) < 0 Then
                    TmpMatrice(Passo, 2, 1) = 0
                Else
                    If ResY - (Int(ResY / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                        NQRX = Int(ResY / (XP + DistInt)) + 1
                    Else
                        NQRX = Int(ResY / (XP + DistInt))
                    End If
                    TmpMatrice(Passo, 2, 1) = NQRX
                End If
                TmpMatrice(Passo, 2, 2) = 1
                TmpMatrice(Passo, 2, 3) = NQRY * (XP + DistInt)
                TmpMatrice(Passo, 2, 4) = 0
            Else
                If Int((ResX - DistBRY) / YP) < 0 Then
                    TmpMatrice(Passo, 3, 0) = 0
                Else
                    If ResX - DistBRY - (Int((ResX - DistBRY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                        NQRX = Int((ResX - DistBRY) / (YP + DistInt)) + 1
                    Else
                        NQRX = Int((ResX - DistBRY) / (YP + DistInt))
                    End If
                    TmpMatrice(Passo, 3, 0) = NQRX
                End If

                If Int(ResY / XP) < 0 Then
                    TmpMatrice(Passo, 3, 1) = 0
                Else
                    If ResY - (Int(ResY / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                        NQRX = Int(ResY / (XP + DistInt)) + 1
                    Else
                        NQRX = Int(ResY / (XP + DistInt))
                    End If
                    TmpMatrice(Passo, 3, 1) = NQRX
                End If
                TmpMatrice(Passo, 3, 2) = 1
                TmpMatrice(Passo, 3, 3) = NQRY * (XP + DistInt)
                TmpMatrice(Passo, 3, 4) = NQy * (XP + DistInt)
            End If

            ' NQRYRuot counts rotated parts across the usable width. Together with NQy rows they
            ' form the rotated grid.
            If (XC - DistBX) - (Int((XC - DistBX) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                NQRYRuot = (Int((XC - DistBX) / (YP + DistInt)) + 1)
            Else
                NQRYRuot = (Int((XC - DistBX) / (YP + DistInt)))
            End If

            If TOrDN(i, 1) = 0 Then
                TmpMatrice(Passo, 1, 0) = NQRYRuot
                TmpMatrice(Passo, 1, 1) = NQy
                TmpMatrice(Passo, 1, 2) = 1
                TmpMatrice(Passo, 1, 3) = 0
                TmpMatrice(Passo, 1, 4) = NQX * (YP + DistInt)
            Else
                TmpMatrice(Passo, 0, 0) = NQRYRuot
                TmpMatrice(Passo, 0, 1) = NQy
                TmpMatrice(Passo, 0, 2) = 1
                TmpMatrice(Passo, 0, 3) = 0
                TmpMatrice(Passo, 0, 4) = 0
            End If
            ' Width left beside the rotated grid, lifted by DistInt when negative.
            ResY = XC - DistBX - NQRYRuot * (YP + DistInt)
            If ResY < 0 Then ResY = DistInt + ResY
            If TOrDN(i, 1) = 0 Then
                If NQy > 0 Then
                    ResX = NQy * XP + ((NQy - 1) * DistInt)
                Else
                    ResX = NQy * XP
                End If
            Else
                ResX = NQy * (XP + DistInt)
            End If
            If TOrDN(i, 1) = 0 Then
                Zpy = YP + DistBY
            Else
                Zpy = YP
            End If

            If ResY >= XP + DistBX And ResX >= Zpy Then
                If ResY - DistBX - (Int((ResY - DistBX) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                    NQx1 = (Int((ResY - DistBX) / (XP + DistInt)) + 1)
                Else
                    NQx1 = (Int((ResY - DistBX) / (XP + DistInt)))
                End If
                If ResX - DistBY - (Int((ResX - DistBY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                    NQRX = (Int((ResX - DistBY) / (YP + DistInt)) + 1)
                Else
                    NQRX = (Int((ResX - DistBY) / (YP + DistInt)))
                End If
                NQy2 = NQRX * NQx1
            Else
                NQy2 = 0
            End If
            If TOrDN(i, 1) = 0 Then

                If Int((ResY - DistBX) / XP) < 0 Then
                    TmpMatrice(Passo, 3, 0) = 0
                Else
                    If ResY - DistBX - (Int((ResY - DistBX) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                        NQRX = Int((ResY - DistBX) / (XP + DistInt)) + 1
                    Else
                        NQRX = Int((ResY - DistBX) / (XP + DistInt))
                    End If
                    TmpMatrice(Passo, 3, 0) = NQRX
                End If

                If Int((ResX - DistBY) / YP) < 0 Then
                    TmpMatrice(Passo, 3, 1) = 0
                Else
                    If ResX - DistBY - (Int((ResX - DistBY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                        NQRX = Int((ResX - DistBY) / (YP + DistInt)) + 1
                    Else
                        NQRX = Int((ResX - DistBY) / (YP + DistInt))
                    End If
                    TmpMatrice(Passo, 3, 1) = NQRX
                End If

                TmpMatrice(Passo, 3, 2) = 0
                TmpMatrice(Passo, 3, 3) = NQRYRuot * (YP + DistInt)
                TmpMatrice(Passo, 3, 4) = NQX * (YP + DistInt)
            Else
                If Int((ResY - DistBX) / XP) < 0 Then
                    TmpMatrice(Passo, 2, 0) = 0
                Else
                    If ResY - DistBX - (Int((ResY - DistBX) / (XP + DistInt)) * (XP + DistInt)) >= XP Then
                        NQRX = Int((ResY - DistBX) / (XP + DistInt)) + 1
                    Else
                        NQRX = Int((ResY - DistBX) / (XP + DistInt))
                    End If
                    TmpMatrice(Passo, 2, 0) = NQRX
                End If

                If Int((ResX - DistBY) / YP) < 0 Then
                    TmpMatrice(Passo, 2, 1) = 0
                Else
                    If ResX - DistBY - (Int((ResX - DistBY) / (YP + DistInt)) * (YP + DistInt)) >= YP Then
                        NQRX = Int((ResX - DistBY) / (YP + DistInt)) + 1
                    Else
                        NQRX = Int((ResX - DistBY) / (YP + DistInt))
                    End If
                    TmpMatrice(Passo, 2, 1) = NQRX
                End If

                TmpMatrice(Passo, 2, 2) = 0
                TmpMatrice(Passo, 2, 3) = NQRYRuot * (YP + DistInt)
                TmpMatrice(Passo, 2, 4) = 0
            End If
            ' The same four-part total as in the upper loop, with the lower grids.
            PR = NQRY * NQX + NQy1 + (NQRYRuot * NQy) + NQy2


            ' Reaching en takes this layout and stops, as in the upper loop.
            If PR = en Then
                LavorazioneShared.RisultatoOttimo(0, 0) = TmpMatrice(Passo, 0, 0)
                LavorazioneShared.RisultatoOttimo(0, 1) = TmpMatrice(Passo, 0, 1)
                LavorazioneShared.RisultatoOttimo(0, 2) = TmpMatrice(Passo, 0, 2)
                LavorazioneShared.RisultatoOttimo(0, 3) = TmpMatrice(Passo, 0, 3)
                LavorazioneShared.RisultatoOttimo(0, 4) = TmpMatrice(Passo, 0, 4)

                LavorazioneShared.RisultatoOttimo(1, 0) = TmpMatrice(Passo, 1, 0)
                LavorazioneShared.RisultatoOttimo(1, 1) = TmpMatrice(Passo, 1, 1)
                LavorazioneShared.RisultatoOttimo(1, 2) = TmpMatrice(Passo, 1, 2)
                LavorazioneShared.RisultatoOttimo(1, 3) = TmpMatrice(Passo, 1, 3)
                LavorazioneShared.RisultatoOttimo(1, 4) = TmpMatrice(Passo, 1, 4)

                LavorazioneShared.RisultatoOttimo(2, 0) = TmpMatrice(Passo, 2, 0)
                LavorazioneShared.RisultatoOttimo(2, 1) = TmpMatrice(Passo, 2, 1)
                LavorazioneShared.RisultatoOttimo(2, 2) = TmpMatrice(Passo, 2, 2)
                LavorazioneShared.RisultatoOttimo(2, 3) = TmpMatrice(Passo, 2, 3)
                LavorazioneShared.RisultatoOttimo(2, 4) = TmpMatrice(Passo, 2, 4)

                LavorazioneShared.RisultatoOttimo(3, 0) = TmpMatrice(Passo, 3, 0)
                LavorazioneShared.RisultatoOttimo(3, 1) = TmpMatrice(Passo, 3, 1)
                LavorazioneShared.RisultatoOttimo(3, 2) = TmpMatrice(Passo, 3, 2)
                LavorazioneShared.RisultatoOttimo(3, 3) = TmpMatrice(Passo, 3, 3)
                LavorazioneShared.RisultatoOttimo(3, 4) = TmpMatrice(Passo, 3, 4)

                Exit For
            End If
            ' A lower candidate replaces the best, including the best from the upper loop, only
            ' with a strictly larger total.
            If PR > MigliorRes Then

                LavorazioneShared.RisultatoOttimo(0, 0) = TmpMatrice(Passo, 0, 0)
                LavorazioneShared.RisultatoOttimo(0, 1) = TmpMatrice(Passo, 0, 1)
                LavorazioneShared.RisultatoOttimo(0, 2) = TmpMatrice(Passo, 0, 2)
                LavorazioneShared.RisultatoOttimo(0, 3) = TmpMatrice(Passo, 0, 3)
                LavorazioneShared.RisultatoOttimo(0, 4) = TmpMatrice(Passo, 0, 4)

                LavorazioneShared.RisultatoOttimo(1, 0) = TmpMatrice(Passo, 1, 0)
                LavorazioneShared.RisultatoOttimo(1, 1) = TmpMatrice(Passo, 1, 1)
                LavorazioneShared.RisultatoOttimo(1, 2) = TmpMatrice(Passo, 1, 2)
                LavorazioneShared.RisultatoOttimo(1, 3) = TmpMatrice(Passo, 1, 3)
                LavorazioneShared.RisultatoOttimo(1, 4) = TmpMatrice(Passo, 1, 4)

                LavorazioneShared.RisultatoOttimo(2, 0) = TmpMatrice(Passo, 2, 0)
                LavorazioneShared.RisultatoOttimo(2, 1) = TmpMatrice(Passo, 2, 1)
                LavorazioneShared.RisultatoOttimo(2, 2) = TmpMatrice(Passo, 2, 2)
                LavorazioneShared.RisultatoOttimo(2, 3) = TmpMatrice(Passo, 2, 3)
                LavorazioneShared.RisultatoOttimo(2, 4) = TmpMatrice(Passo, 2, 4)

                LavorazioneShared.RisultatoOttimo(3, 0) = TmpMatrice(Passo, 3, 0)
                LavorazioneShared.RisultatoOttimo(3, 1) = TmpMatrice(Passo, 3, 1)
                LavorazioneShared.RisultatoOttimo(3, 2) = TmpMatrice(Passo, 3, 2)
                LavorazioneShared.RisultatoOttimo(3, 3) = TmpMatrice(Passo, 3, 3)
                LavorazioneShared.RisultatoOttimo(3, 4) = TmpMatrice(Passo, 3, 4)
                MigliorRes = PR
            End If
            ' Each lower candidate gets its own TmpMatrice row, so blocks written by earlier
            ' candidates do not leak into it.
            Passo = Passo + 1

        Next

        ' Clears any block with a zero or negative count in either direction, so later readers can
        ' test one count to skip a block.
        For i = 0 To 3
            If LavorazioneShared.RisultatoOttimo(i, 1) <= 0 Then
                LavorazioneShared.RisultatoOttimo(i, 1) = 0
                LavorazioneShared.RisultatoOttimo(i, 0) = 0
            End If
            If LavorazioneShared.RisultatoOttimo(i, 0) <= 0 Then
                LavorazioneShared.RisultatoOttimo(i, 1) = 0
                LavorazioneShared.RisultatoOttimo(i, 0) = 0
            End If
        Next

        ' Mirrors the offsets as in DividiCartoneSenzaRuotare. LatoX and LatoY swap when the
        ' block's rotation flag is set, so a rotated block is measured with YP across.
        If DaAlto = False Then

            For i = 0 To 3
                If LavorazioneShared.RisultatoOttimo(i, 1) > 0 And LavorazioneShared.RisultatoOttimo(i, 0) > 0 Then
                    If LavorazioneShared.RisultatoOttimo(i, 2) = 0 Then
                        LatoX = XP
                        LatoY = YP
                    Else
                        LatoX = YP
                        LatoY = XP
                    End If
                    ' Example: a rotated block (flag 1) with 2 parts, offset 50, XC=100, YP=10,
                    ' DistInt=5 and DistBX=10 gets 100 − (50 + 20 + 5 + 10) = 15.
                    LavorazioneShared.RisultatoOttimo(i, 3) = XC - (LavorazioneShared.RisultatoOttimo(i, 3) + (LatoX * LavorazioneShared.RisultatoOttimo(i, 0)) + (DistInt * (LavorazioneShared.RisultatoOttimo(i, 0) - 1)) + DistBX)
                    LavorazioneShared.RisultatoOttimo(i, 4) = YC - (LavorazioneShared.RisultatoOttimo(i, 4) + (LatoY * LavorazioneShared.RisultatoOttimo(i, 1)) + (DistInt * (LavorazioneShared.RisultatoOttimo(i, 1) - 1)) + DistBY)
                End If
            Next

        End If

        ' Exit Sub keeps normal completion from falling into the error handler.
        Exit Sub

ErrHandler:
        ' The error is only shown. RisultatoOttimo is left as written before the failure.
        MsgBox(Err.Description & vbCr & vbCr & "(Error #" & Err.Number & ")" & "  " & "(Source:" & Err.Source & ")", MsgBoxStyle.OkOnly, "Error in DispSuCartone: Sub DividiCartone")
    End Sub

    ''' <summary>
    ''' Read System Info
    ''' </summary>
    ''' 
    Public Sub ReadSystemInfo()
        ' Each component's file version is stored as "V " plus FileVersion, and only when the file
        ' exists in the application folder. A missing file leaves the field as it was.
        Dim VInfo As FileVersionInfo     '' File Version Info

        Try
            If File.Exists(My.Application.Info.DirectoryPath & "\" & "Create.exe") Then
                VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "Create.exe")
                LavorazioneShared.SysInfo.CreateVersion = "V " & VInfo.FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath & "\" & "SmartCut.exe") Then
                VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "SmartCut.exe")
                LavorazioneShared.SysInfo.SmartCutVersion = "V " & VInfo.FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath & "\" & "EasyBox.exe") Then
                VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "EasyBox.exe")
                LavorazioneShared.SysInfo.EasyBoxVersion = "V " & VInfo.FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath & "\" & "ImageCut.exe") Then
                VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "ImageCut.exe")
                LavorazioneShared.SysInfo.ImagecutVersion = "V " & VInfo.FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath & "\" & "Diagnostic.exe") Then
                VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "Diagnostic.exe")
                LavorazioneShared.SysInfo.DiagVersion = "V " & VInfo.FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath & "\" & "MatDB.exe") Then
                VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "MatDB.exe")
                LavorazioneShared.SysInfo.MatdbVersion = "V " & VInfo.FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath & "\" & "WelraDor.exe") Then
                VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "WelraDor.exe")
                LavorazioneShared.SysInfo.VSettingsVersion = "V " & VInfo.FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath & "\" & "Vstudio.exe") Then
                VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "Vstudio.exe")
                LavorazioneShared.SysInfo.VStudioMenuVersion = "V " & VInfo.FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath & "\" & "VStudioClass.dll") Then
                VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "VStudioClass.dll")
                LavorazioneShared.SysInfo.VStudioClassVersion = "V " & VInfo.FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath & "\" & "VStudioClassFW4.dll") Then
                VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "VStudioClassFW4.dll")
                LavorazioneShared.SysInfo.VStudioClassFW4Version = "V " & VInfo.FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath & "\" & "0 WPFLibrary.dll") Then
                VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "0 WPFLibrary.dll")
                LavorazioneShared.SysInfo.ZeroWpfVersion = "V " & VInfo.FileVersion
            End If

            ' Plugin controllers report their versions in one text block. comcnc controllers have
            ' their DLL versions read from disk and their program and firmware versions queried.
            If LavorazioneShared.ControlloBy = VStudioClass.EnumClass.PLCBYCODE.DorvoNix Then
                Dim tmpINFO As String() = Split(dorvoNix.beldenoISOClass.GetVer, vbLf)
                LavorazioneShared.SysInfo.DorvoNixVersion = tmpINFO(1).Substring(tmpINFO(1).LastIndexOf(":") + 1).Trim
                LavorazioneShared.SysInfo.InDLLVersion = tmpINFO(2).Substring(tmpINFO(2).LastIndexOf(":") + 1).Trim
                LavorazioneShared.SysInfo.BiarcVersion = tmpINFO(3).Substring(tmpINFO(3).LastIndexOf(":") + 1).Trim
                LavorazioneShared.SysInfo.FWVersionBeldeno = tmpINFO(4).Substring(tmpINFO(4).LastIndexOf(":") + 1).Trim
                ' NUL characters are removed from this field before trimming.
                LavorazioneShared.SysInfo.DatiBeldeno = tmpINFO(9).Substring(tmpINFO(9).LastIndexOf(":") + 1).Replace(Chr(0), "").Trim
            Else
                If File.Exists(My.Application.Info.DirectoryPath & "\" & "comcnc.dll") Then
                    VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "comcnc.dll")
                    LavorazioneShared.SysInfo.ComcncVersion = "V " & VInfo.FileVersion
                End If
                If File.Exists(My.Application.Info.DirectoryPath & "\" & "INTRP32.DLL") Then
                    VInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\" & "INTRP32.DLL")
                    LavorazioneShared.SysInfo.Intrp32Version = "V " & VInfo.FileVersion
                End If

                ' The program version, then the firmware version, then the "%81 Q105" reply with
                ' "$" removed. Each query is sent to the controller in this order.
                LavorazioneShared.SysInfo.PlcVersionSeh = LeggiVersProgPLCEstesa()
                LavorazioneShared.SysInfo.FWVersionSeh = LeggiVersFWEstesa()
                LavorazioneShared.OutCommand("%81 Q105", False)
                LavorazioneShared.SysInfo.MIRVersionSeh = LavorazioneShared.PlcResponse.ToString.Replace("$", "")
            End If
            ' Set only after every read above succeeded. Any exception skips this line, so
            ' Inizialized shows whether the full set was collected.
            LavorazioneShared.SysInfo.Inizialized = True

        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Ricava versione programma PLC
    ''' </summary>
    ''' 
    Public Function LeggiVersProgPLCEstesa() As String

        ' Capacity 200 is the reply buffer size handed through CallTxCnc for the replies read
        ' here.
        Dim risp As New System.Text.StringBuilder(200)
        Dim prv As Long
        Dim Posp As Integer

        ' Plugin controllers skip the query, and the function returns Nothing.
        If LavorazioneShared.ControlloBy <> VStudioClass.EnumClass.PLCBYCODE.DorvoNix Then
            prv = LavorazioneShared.CallTxCnc("M30" & vbCr, risp)
            ' After "M30", carriage returns are sent until the return value is &H10000 or the
            ' reply contains "_". No count limits this loop.
            Do Until prv = &H10000 Or InStr(risp.ToString(), "_") <> 0
                prv = LavorazioneShared.CallTxCnc(vbCr, risp)
            Loop
            prv = LavorazioneShared.CallTxCnc(Chr(18), risp)
            ' The version follows the six-character marker "?0-w30". Posp + 6 is the first
            ' character after it, because Mid is one-based.
            Posp = InStr(risp.ToString(), "?0-w30")
            If Posp <> 0 Then
                Dim RitVal = Mid(risp.ToString(), Posp + 6).Replace(vbCrLf, "")
                Dim c = InStr(RitVal, "$")
                ' Cuts at the first "$". "xx?0-w30V1.2$" gives Posp = 3, RitVal = "V1.2$", c = 5
                ' and result "V1.2". A reply without "$" makes c = 0 and Substring throws, which
                ' ReadSystemInfo's Catch absorbs.
                LeggiVersProgPLCEstesa = RitVal.Substring(0, c - 1)
            Else
                LeggiVersProgPLCEstesa = "unknown"
            End If
        End If
    End Function
    ''' <summary>
    ''' Ricava versione FW
    ''' </summary>
    ''' 
    Public Function LeggiVersFWEstesa() As String
        ' Returns the "%99" reply up to its "$". When PlcRetVal is nonzero, or for plugin
        ' controllers, or for a reply without "$", the result is Nothing.
        Dim risp As New System.Text.StringBuilder(200)
        Dim RitVal As String, Posp As String, retval As String

        If LavorazioneShared.ControlloBy <> VStudioClass.EnumClass.PLCBYCODE.DorvoNix Then
            LavorazioneShared.OutCommand("%99", False)
            ' Example: a reply of "2.10$" gives "2.10". The reply is read from
            ' LavorazioneShared.PlcResponse, which OutCommand is expected to fill, and not from
            ' the local risp.
            If LavorazioneShared.PlcRetVal = 0 AndAlso InStr(LavorazioneShared.PlcResponse.ToString(), "$") <> 0 Then
                Posp = InStr(LavorazioneShared.PlcResponse.ToString(), "$")
                RitVal = LavorazioneShared.PlcResponse.ToString.Substring(0, Posp - 1)
                retval = RitVal

            End If
            LeggiVersFWEstesa = retval
        End If
    End Function

#End Region

#Region "Lettura bordi (telecamera)"
    ''' <summary>
    ''' Edge reading with the camera for this session (from VSettings.LetturaBordi at start).
    ''' </summary>
    Public LetturaBordiSessione As Boolean = False

    ''' <summary>
    ''' Switches the camera light output (Machine.LUCE_TELECAMERA) on or off, as the vacuum output is.
    ''' </summary>
    Public Sub SharedLuceTelecamera(accesa As Boolean)
        ' Does nothing while disconnected or when LUCE_TELECAMERA is -100. Otherwise "G68 P" plus
        ' the output number switches it on and "G67 P" switches it off.
        If Not Machine.Connected OrElse Machine.LUCE_TELECAMERA = -100 Then Exit Sub
        If accesa Then
            LavorazioneShared.OutCommand("G68 P" & Machine.LUCE_TELECAMERA.ToString, False)
        Else
            LavorazioneShared.OutCommand("G67 P" & Machine.LUCE_TELECAMERA.ToString, False)
        End If
    End Sub

    ''' <summary>
    ''' Rapid XY move (as LavorazioneShared.G0(X, Y)) at feed F; F = 0 sends no feed word.
    ''' </summary>
    Public Sub G0XYConVelocità(ByVal X As Double, ByVal Y As Double, ByVal F As Long)
        ' Formatting and assigning back to Double rounds to three decimals: 12.34567 becomes
        ' 12.346. ToString then writes it with the current culture's decimal separator.
        X = Format(X, "0.000")
        Y = Format(Y, "0.000")
        Dim Comando As String = "G0 X" & X.ToString & " Y" & Y.ToString
        ' Example: X 12.346, Y 5 and F 1500 give "G0 X12.346 Y5 F1500". F 0 gives "G0 X12.346 Y5".
        If F <> 0 Then Comando &= " F" & F.ToString.Trim
        LavorazioneShared.OutCommand(Comando)
    End Sub

    ''' <summary>
    ''' The machine's present X, Y position.
    ''' </summary>
    Public Function PositioneMacchina() As Point
        ' Reads X and then Y in two separate controller queries, so both come from the controller
        ' and not from a cached position.
        Return New Point(LavorazioneShared.LetturaQuota("X"), LavorazioneShared.LetturaQuota("Y"))
    End Function
#End Region

    ''' <summary>
    ''' Outside-cut output modes by item index of cboOutMode/cboOutMode1 (Around, Linear, L Mode,
    ''' L Mode Top, Bevelled = 0-4): the two L modes, the only ones whose profile-first pass
    ''' (PrimaProfiloLMode) Lavorazione cuts.
    ''' </summary>
    Public Enum ModOutput
        MOOpenPath = 2
        MOCloseOpenPath = 3
    End Enum

End Module
