' Opens and closes the serial link to the machine controller and keeps the connection state in
' module fields that the rest of the program reads. Connessione first tries the COM port saved in
' settings with the driver that matches the configured model. If that fails, it walks every COM
' port, trying each controller type in a fixed order, and keeps the first port whose open call
' returns 0. That port is then written back to settings. Disconnessione closes the link and resets
' the same fields, and both routines use DoEvents so the status images and labels repaint while
' the blocking driver calls run.
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports System.Runtime.InteropServices
Imports ZenviTroClass.SharedLingua
Imports ZenviTroClass.Help
Imports ZenviTroClass.ClassUtility
Imports ZenviTroWDLL.LavorazioneShared
Imports System.Reflection
Imports System.Windows.Threading
Imports dorvoNix.beldenoISOClass

Module Connection

    ''' <summary>
    ''' Connessione reads and sets the Cursor of this window, so it must be assigned before the
    ''' first connection attempt.
    ''' </summary>
    Public frmImg As MainWindow
    ''' <summary>
    ''' After a failed search, Controllo and Controlloby hold the type of the last attempt, not a
    ''' connected controller.
    ''' </summary>
    Public Controllo As ZenviTroClass.EnumClass.PLC
    ''' <summary>
    ''' PLC marks links opened through comcnc.dll's OpenCnc, and PC marks links opened through
    ''' inOpenCnc; Disconnessione and the post-connect commands branch on this.
    ''' </summary>
    Public Controlloby As ZenviTroClass.EnumClass.PLCBYCODE

    ''' <summary>
    ''' 1 means connected and 0 means not; Connessione does nothing while it is 1, so a second call
    ''' on a live link costs nothing.
    ''' </summary>
    Public RisultatoConnessione As Integer

    ''' <summary>
    ''' 0 means the open call succeeded; on the saved-port attempt, -5 is kept apart from other
    ''' failures.
    ''' </summary>
    Public PlcRetVal As Long

    ''' <summary>
    ''' The Com argument is built as 1000 + port number - 1, so COM3 becomes 1002. CncType is 3 for
    ''' Goya, 7 for Botticelli, 4 for Rubens and Rubens 3, and 5 for Rubens 6.
    ''' </summary>
    <DllImport("comcnc.dll", EntryPoint:="OpenCnc")>
    Public Function OpenCnc(ByVal Com As Integer, ByVal CncType As Integer, ByVal mode As Integer, ByVal Debug1 As Integer) As Integer
    End Function

    <DllImport("comcnc.dll", EntryPoint:="CloseCnc")>
    Public Function CloseCnc() As Integer
    End Function

    ''' <summary>
    ''' The StringBuilder is marshalled as a writable buffer that receives the reply, so its
    ''' capacity must fit the longest answer.
    ''' </summary>
    <DllImport("comcnc.dll", EntryPoint:="TxCnc")>
    Public Function TxCnc(ByVal Comando As String, ByVal Risposta As StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' Called only with 500, and only for PLC-type links after a successful connect.
    ''' </summary>
    <DllImport("comcnc.dll", EntryPoint:="TimeoutCnc")>
    Public Function TimeoutCnc(ByVal n As Integer) As Integer
    End Function

    ' Commands exchanged with PLC
    Public PlcResponse As New StringBuilder(200)

    Public Sub Connessione()
        ' The whole routine is skipped when RisultatoConnessione is already 1.
        If RisultatoConnessione <> 1 Then
            frmImg.Cursor = Cursors.Wait
            DoEvents(frmImg.Dispatcher)

            ' Loaded up front so the winning port can be saved back into the same file at the end.
            Dim Settings As New ZenviTroClass.Setting(PathSettings & "\settings\settings.xml")

            ' Closes any comcnc.dll session before any new open is attempted.
            CloseCnc()

            frmI.imgConnected.Visibility = Visibility.Hidden
            frmI.imgDisconnected.Visibility = Visibility.Hidden
            frmI.imgConnecting.Visibility = Visibility.Visible

            Try
                'USB 
                Dim COMs As New List(Of Integer)
                ' The saved port goes first, so it is the one tried by model below. Both "COM4"
                ' and "4" parse to 4. A non-numeric value makes CInt throw, and the Catch then
                ' marks the link as disconnected.
                COMs.Add(CInt(Settings.SerialComPort.Replace("COM", "")))

                ' Other ports are appended after the saved one. Duplicates, names that are not
                ' numeric after "COM" is removed, and COM0 are skipped.
                For Each sname As String In My.Computer.Ports.SerialPortNames
                    If IsNumeric(sname.Replace("COM", "")) Then
                        If Not COMs.Contains(CInt(sname.Replace("COM", ""))) AndAlso sname.Replace("COM", "").Trim <> "0" Then
                            COMs.Add(CInt(sname.Replace("COM", "")))
                        End If

                    End If

                    DoEvents(frmImg.Dispatcher)

                Next

                frmI.lblConnection1.Visibility = Visibility.Visible
                frmI.lblConnection2.Visibility = Visibility.Visible
                MainWindow.DoEvents(frmI.Dispatcher)

                Dim model As New ZenviTroClass.MachineModel(True)

                ' Only COMs(0) is tried here. If PLCModel matches no case, no open is attempted,
                ' and the check below uses whatever PlcRetVal already held.
                Select Case model.PLCModel

                    Case ZenviTroClass.EnumClass.PLC.Goya
                        frmI.lblConnection1.Content = "COM" & COMs(0)
                        frmI.lblConnection2.Content = "GOYA"
                        MainWindow.DoEvents(frmI.Dispatcher)
                        PlcRetVal = OpenCnc(1000 + COMs(0) - 1, 3, 2, 1)
                        Controllo = ZenviTroClass.EnumClass.PLC.Goya
                        Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PLC

                    Case ZenviTroClass.EnumClass.PLC.Botticelli
                        frmI.lblConnection1.Content = "COM" & COMs(0)
                        frmI.lblConnection2.Content = "BOTTICELLI"
                        MainWindow.DoEvents(frmI.Dispatcher)
                        PlcRetVal = OpenCnc(1000 + COMs(0) - 1, 7, 2, 1)
                        Controllo = ZenviTroClass.EnumClass.PLC.Botticelli
                        Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PLC

                    Case ZenviTroClass.EnumClass.PLC.Rubens
                        frmI.lblConnection1.Content = "COM" & COMs(0)
                        frmI.lblConnection2.Content = "RUBENS"
                        MainWindow.DoEvents(frmI.Dispatcher)
                        PlcRetVal = OpenCnc(1000 + COMs(0) - 1, 4, 2, 1)
                        Controllo = ZenviTroClass.EnumClass.PLC.Rubens
                        Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PLC

                    Case ZenviTroClass.EnumClass.PLC.T1100
                        frmI.lblConnection1.Content = "COM" & COMs(0)
                        frmI.lblConnection2.Content = "T1100"
                        MainWindow.DoEvents(frmI.Dispatcher)
                        ' inOpenCnc takes the port minus one with no 1000 offset, so COM3 gives 2.
                        ' Codes 100 to 103 select T1100, T1006, EI400 and EI800.
                        PlcRetVal = inOpenCnc(COMs(0) - 1, 100, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                        Controllo = ZenviTroClass.EnumClass.PLC.T1100
                        Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PC

                    Case ZenviTroClass.EnumClass.PLC.T1006
                        frmI.lblConnection1.Content = "COM" & COMs(0)
                        frmI.lblConnection2.Content = "T1006"
                        MainWindow.DoEvents(frmI.Dispatcher)
                        PlcRetVal = inOpenCnc(COMs(0) - 1, 101, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                        Controllo = ZenviTroClass.EnumClass.PLC.T1006
                        Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PC

                    Case ZenviTroClass.EnumClass.PLC.EI400
                        frmI.lblConnection1.Content = "COM" & COMs(0)
                        frmI.lblConnection2.Content = "EI400"
                        MainWindow.DoEvents(frmI.Dispatcher)
                        PlcRetVal = inOpenCnc(COMs(0) - 1, 102, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                        Controllo = ZenviTroClass.EnumClass.PLC.EI400
                        Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PC

                    Case ZenviTroClass.EnumClass.PLC.EI800
                        frmI.lblConnection1.Content = "COM" & COMs(0)
                        frmI.lblConnection2.Content = "EI800"
                        MainWindow.DoEvents(frmI.Dispatcher)
                        PlcRetVal = inOpenCnc(COMs(0) - 1, 103, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                        Controllo = ZenviTroClass.EnumClass.PLC.EI800
                        Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PC

                End Select

                Dim NumeroPorta As Integer = -1

                ' A full scan runs only when the saved-port attempt returned something other than
                ' 0 or -5.
                If Not (PlcRetVal = 0) And Not (PlcRetVal = -5) Then

                    ' The scan tries each port in list order, the saved one again first. On each
                    ' port the order is Rubens 6, Rubens 3, Goya, Botticelli, T1100, T1006, EI400
                    ' and EI800, and each step runs only if the previous one failed. Example: if
                    ' COM3 answers only to Goya, the labels show Rubens 6, Rubens 3, then Goya,
                    ' PlcRetVal becomes 0, and NumeroPorta becomes 3.
                    For Each cnum As Integer In COMs

                        'RUBENS 6
                        frmI.lblConnection1.Content = "COM" & cnum
                        frmI.lblConnection2.Content = "RUBENS 6"
                        MainWindow.DoEvents(frmI.Dispatcher)
                        Controllo = ZenviTroClass.EnumClass.PLC.Rubens
                        Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PLC
                        PlcRetVal = OpenCnc(1000 + cnum - 1, 5, 2, 1)


                        If PlcRetVal <> 0 Then

                            'RUBENS 3
                            frmI.lblConnection1.Content = "COM" & cnum
                            frmI.lblConnection2.Content = "RUBENS 3"
                            MainWindow.DoEvents(frmI.Dispatcher)
                            Controllo = ZenviTroClass.EnumClass.PLC.Rubens
                            Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PLC
                            PlcRetVal = OpenCnc(1000 + cnum - 1, 4, 2, 1)

                            If PlcRetVal <> 0 Then
                                'GOYA
                                frmI.lblConnection1.Content = "COM" & cnum
                                frmI.lblConnection2.Content = "GOYA"
                                MainWindow.DoEvents(frmI.Dispatcher)
                                Controllo = ZenviTroClass.EnumClass.PLC.Goya
                                Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PLC
                                PlcRetVal = OpenCnc(1000 + cnum - 1, 3, 2, 1)

                                If PlcRetVal <> 0 Then
                                    'BOTTICELLI
                                    frmI.lblConnection1.Content = "COM" & cnum
                                    frmI.lblConnection2.Content = "BOTTICELLI"
                                    MainWindow.DoEvents(frmI.Dispatcher)
                                    Controllo = ZenviTroClass.EnumClass.PLC.Botticelli
                                    Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PLC
                                    PlcRetVal = OpenCnc(1000 + cnum - 1, 7, 2, 1)

                                    ' From Botticelli on, a -5 result ends the chain for this
                                    ' port. Because the check below accepts only 0, the scan then
                                    ' moves to the next port.
                                    If (PlcRetVal <> 0) And Not (PlcRetVal = -5) Then
                                        frmI.lblConnection1.Content = "COM" & cnum
                                        frmI.lblConnection2.Content = "T1100"
                                        MainWindow.DoEvents(frmI.Dispatcher)
                                        Controllo = ZenviTroClass.EnumClass.PLC.T1100
                                        Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PC
                                        PlcRetVal = inOpenCnc(cnum - 1, 100, 0, 1, My.Application.Info.DirectoryPath & "\", True)

                                        If (PlcRetVal <> 0) And Not (PlcRetVal = -5) Then
                                            frmI.lblConnection1.Content = "COM" & cnum
                                            frmI.lblConnection2.Content = "T1006"
                                            MainWindow.DoEvents(frmI.Dispatcher)
                                            Controllo = ZenviTroClass.EnumClass.PLC.T1006
                                            Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PC
                                            PlcRetVal = inOpenCnc(cnum - 1, 101, 0, 1, My.Application.Info.DirectoryPath & "\", True)

                                            If (PlcRetVal <> 0) And Not (PlcRetVal = -5) Then
                                                frmI.lblConnection1.Content = "COM" & cnum
                                                frmI.lblConnection2.Content = "EI400"
                                                MainWindow.DoEvents(frmI.Dispatcher)
                                                Controllo = ZenviTroClass.EnumClass.PLC.EI400
                                                Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PC
                                                PlcRetVal = inOpenCnc(cnum - 1, 102, 0, 1, My.Application.Info.DirectoryPath & "\", True)

                                                If (PlcRetVal <> 0) And Not (PlcRetVal = -5) Then
                                                    frmI.lblConnection1.Content = "COM" & cnum
                                                    frmI.lblConnection2.Content = "EI800"
                                                    MainWindow.DoEvents(frmI.Dispatcher)
                                                    Controllo = ZenviTroClass.EnumClass.PLC.EI800
                                                    Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PC
                                                    PlcRetVal = inOpenCnc(cnum - 1, 103, 0, 1, My.Application.Info.DirectoryPath & "\", True)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' The first port that returns 0 wins; the shared Controllo and Controlloby
                        ' keep the type that succeeded.
                        If PlcRetVal = 0 Then
                            NumeroPorta = cnum
                            Exit For
                        End If

                    Next

                Else
                    ' NumeroPorta stays -1 on this path, so the check below takes the
                    ' failed-connection branch and sets RisultatoConnessione to 0.
                    If PlcRetVal = -5 Then
                        'non fa niente, perchè la connessione c'è già
                    Else
                        ' The saved port opened on the first attempt, so no scan was needed.
                        NumeroPorta = COMs(0)
                    End If
                End If

                frmI.lblConnection1.Visibility = Visibility.Hidden
                frmI.lblConnection2.Visibility = Visibility.Hidden
                frmI.imgConnecting.Visibility = Visibility.Hidden

                ' -1 means no port returned 0.
                If NumeroPorta = -1 Then

                    RisultatoConnessione = 0

                    frmI.imgConnected.Visibility = Visibility.Hidden
                    frmI.imgDisconnected.Visibility = Visibility.Visible
                    MainWindow.DoEvents(frmI.Dispatcher)

                    ' Passes message number 17 with its English text to MLingua.
                    MLingua(17, "Connection failed. Try to close SmartCut/Settings")

                Else

                    frmI.imgConnected.Visibility = Visibility.Visible
                    frmI.imgDisconnected.Visibility = Visibility.Hidden
                    MainWindow.DoEvents(frmI.Dispatcher)

                    RisultatoConnessione = 1

                    ' TimeoutCnc belongs to comcnc.dll, so it is skipped for links opened through
                    ' inOpenCnc.
                    If Controlloby <> ZenviTroClass.EnumClass.PLCBYCODE.PC Then
                        TimeoutCnc(500)
                    End If

                    ' Both commands run on every successful connect, for either driver group, and
                    ' their replies overwrite PlcResponse.
                    CallTxCncNoEme("M15" & vbCr, PlcResponse)
                    CallTxCncNoEme(vbFormFeed, PlcResponse)

                    ' Sent only when the model has VisualizzareTastieraSoftware set.
                    If model.VisualizzareTastieraSoftware = True Then
                        CallTxCncNoEme("&30,100" & vbCr, PlcResponse)
                    End If

                    ' For PLC-type links only: if the reply to "%80" starts with "0",
                    ' MoltiplicatoreVelocità becomes 2. Any other reply leaves it unchanged rather
                    ' than resetting it.
                    If Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PLC Then
                        CallTxCnc("%80" & vbCr, PlcResponse)
                        If Left(PlcResponse.ToString, 1) = "0" Then
                            MoltiplicatoreVelocità = 2
                        End If
                    End If

                    ' Stores the bare number, such as "3", which the parsing at the top accepts on
                    ' the next connect.
                    Settings.SerialComPort = CStr(NumeroPorta)
                    Settings.WriteToXml()

                End If

                frmImg.Cursor = Cursors.Arrow
            Catch ex As Exception

                ' Any exception, whether from the settings file, the port parsing or a driver
                ' call, ends here with RisultatoConnessione set to 0 and the disconnected image
                ' shown.
                frmI.imgConnected.Visibility = Visibility.Hidden
                frmI.imgDisconnected.Visibility = Visibility.Visible
                MainWindow.DoEvents(frmI.Dispatcher)
                RisultatoConnessione = 0
                frmImg.Cursor = Cursors.Arrow

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Sempre forces the close; otherwise the link is closed only when CicloAutoOn is False.
    ''' </summary>
    Public Sub Disconnessione(ByVal Sempre As Boolean, Optional ByVal LocalCuttingToo As Boolean = False)

        ' With local cutting enabled, the routine returns at once unless LocalCuttingToo is True.
        If ICSetting.EnableLocalCutting = True And Not LocalCuttingToo Then Exit Sub

        If Sempre = True Or CicloAutoOn = False Then

            Dim model As New ZenviTroClass.MachineModel(True)

            ' This decides from the configured model's PLCBy and from the Controlloby found at
            ' connect time. CloseCnc runs in every case.
            If model.PLCBy = ZenviTroClass.EnumClass.PLCBYCODE.PC OrElse Controlloby = ZenviTroClass.EnumClass.PLCBYCODE.PC Then
                inCloseCnc()
            End If
            CloseCnc()

            ' Resetting this lets the next Connessione call run in full again.
            RisultatoConnessione = 0

            frmI.imgConnected.Visibility = Visibility.Hidden
            frmI.imgDisconnected.Visibility = Visibility.Visible
            DoEvents(frmI.Dispatcher)

        End If

    End Sub
    ''' <summary>
    ''' Invokes an empty handler at Background priority and waits for it. On the UI thread this lets
    ''' queued higher-priority work, such as layout, rendering and input, run first, so the status
    ''' changes made just before appear on screen.
    ''' </summary>
    Public Sub DoEvents(ByVal dispatch As Dispatcher)

        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)

    End Sub

    ''' <summary>
    ''' Empty on purpose; only its place in the dispatcher queue matters.
    ''' </summary>
    Private Sub DoEventsHandler()
        ' Do nothing
    End Sub

End Module
