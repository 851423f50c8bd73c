Imports System.Threading
Imports System.Threading.Thread
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Runtime.Remoting.Messaging
Imports System.Security.Permissions
Imports System.Reflection
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports VStudioWdll
Imports System.IO
Imports System.Windows.Threading

''' <summary>
''' Main window of the driver. It opens three TCP listeners (HPGL, control and monitor), each served
''' by a polling thread that reads text, splits it into commands and runs each command on its own
''' thread. Replies go back on the same socket. Events raised by Lav and LavorazioneShared are
''' turned into EVENT= and STATE= lines on the monitor socket.
''' </summary>
Public Class MainWindow

    ''' <summary>
    ''' Debug lines are queued here by Dbg from any thread, and tmrDebugTick moves them into
    ''' lstDebug on the UI thread.
    ''' </summary>
    Dim dbgstring As New List(Of String)

    ''' <summary>
    ''' Fires every 0.4 s (4,000,000 ticks of 100 ns) to empty dbgstring into the list and to show
    ''' or hide the exceptions icon.
    ''' </summary>
    Dim tmrDebug As New DispatcherTimer

    ''' <summary>
    ''' Declared WithEvents so the Handles Lav.* methods further down receive its events whenever an
    ''' instance is assigned to it.
    ''' </summary>
    Public WithEvents Lav As Lavorazione

    ''' <summary>
    ''' Fires every 0.5 s to copy the indicator colours, which the listening threads compute, onto
    ''' the ellipses, because only the UI thread may touch the controls.
    ''' </summary>
    Dim tmrListening As New DispatcherTimer

    ''' <summary>
    ''' Shutdown path: aborts the listening and cutting threads, stops both timers and disconnects
    ''' from the CNC if the connection succeeded. Each step has its own Try so that a thread that
    ''' was never created (Nothing) or has already ended cannot stop the remaining steps.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        ' Aborting raises ThreadAbortException inside ControlListening, which catches it and calls
        ' ResetAbort, so the loop method returns normally.
        Try
            ListeningControlThread.Abort()
        Catch ex As Exception

        End Try

        Try
            ListeningHPGLThread.Abort()
        Catch ex As Exception

        End Try

        Try
            ListeningMonitorThread.Abort()
        Catch ex As Exception

        End Try

        Try
            CuttingThread.Abort()
        Catch ex As Exception

        End Try

        Try


            tmrDebug.Stop()

        Catch ex As Exception

        End Try

        Try
            tmrListening.Stop()

        Catch ex As Exception

        End Try

        ' Disconnessione is called only when RisultatoConnessione is 1, the value
        ' MainWindow_ContentRendered also treats as a successful connection.
        If RisultatoConnessione = 1 Then
            Disconnessione()
        End If

    End Sub

    ''' <summary>
    ''' Startup, run before the window is first shown: enforces a single running instance, chooses
    ''' the settings folder, loads the machine model, TCP and general settings, hooks the shared
    ''' events, starts the two timers and builds MachinePreset, the head and tool configuration.
    ''' </summary>
    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' Collects other instances that could not be brought to the foreground; they are killed
        ' after the scan instead of during it.
        Dim Procassi As New List(Of Process)
        ' Get the current process.
        Dim currentProcess As Process = Process.GetCurrentProcess()
        ' Check how many total processes have the same name as the current one.
        If Process.GetProcessesByName(currentProcess.ProcessName).Length > 1 Then
            ' If there is more than one, then it is already running.

            For Each p In Process.GetProcessesByName(currentProcess.ProcessName)

                ' The current process is also returned by GetProcessesByName, so it is skipped
                ' here.
                If p.Id <> currentProcess.Id Then

                    ' If AppActivate succeeds, End terminates this new instance at once and leaves
                    ' the running one in front. If it throws, for example because that process has
                    ' no window to activate, the process is queued for killing.
                    Try
                        AppActivate(p.Id)
                        End

                    Catch ex As Exception
                        ' Killing happens in the later loop so that failures are ignored one
                        ' process at a time.
                        Procassi.Add(p)

                    End Try

                End If
            Next

        End If


        ' Kill errors such as access denied or an already exited process are swallowed, and
        ' startup continues either way.
        For Each pp In Procassi
            Try
                pp.Kill()
            Catch ex As Exception

            End Try
        Next

        Me.Title = Me.Title & " - " & My.Application.Info.Version.ToString

        ' Each run starts a fresh debug log; Dbg later appends to this same file when Debug_Mode
        ' is on.
        Try
            File.Delete(My.Application.Info.DirectoryPath & "\VDriver_Debug.txt")
        Catch ex As Exception
        End Try

        ' Stores this window in frmI so that code outside the class can reach the running
        ' instance.
        frmI = Me

        ' Under a debugger, settings are read from the VirtualApplicationPath folder three
        ' directories above the executable folder, and the test button is shown. Otherwise the
        ' executable folder itself is used.
        If Debugger.IsAttached Then
            ' Each GetParent climbs one level, for example C:\A\B\C\bin\Debug becomes C:\A\B,
            ' which then gets \VirtualApplicationPath appended.
            PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            PathSettings = PathSettings & "\VirtualApplicationPath"
            cmdTest.Visibility = Windows.Visibility.Visible


        Else
            PathSettings = My.Application.Info.DirectoryPath
            cmdTest.Visibility = Windows.Visibility.Hidden

        End If

        ' The machine model must be created before the preset code below, which reads FixedTool,
        ' FixedToolsHead, ToolHolders and Tool_Head from it.
        Machine = New VStudioClass.MachineModel(True)

        ' Provides the IP addresses and ports for the three listeners and the Debug_Mode flag that
        ' Dbg and the window size depend on.
        TcpServeConf = New TCPServerConfig(PathSettings & "\Settings\TCPServerConfig.xml")

        VSettings = New VStudioClass.Setting(PathSettings & "\settings\settings.xml")
        ' Numbers that VSettings formats are shown with three decimals, for example 12.5 becomes
        ' 12.500.
        VSettings.FormatString = "0.000"


        ' In debug mode the window is shrunk to a fixed 390 x 220.
        If TcpServeConf.Debug_Mode = True Then
            Me.Width = 390
            Me.Height = 220
        End If

        ' Connects events raised outside this window to local handlers. Lav events are wired
        ' separately through WithEvents and Handles.
        AddHandler DoDoEvents, AddressOf DoEv
        AddHandler LavorazioneShared.EccezioneCNC, AddressOf GestisciEccezioneCNC
        AddHandler LavorazioneShared.EccezioneGenerica, AddressOf GestisciEccezione
        AddHandler LavorazioneShared.MessaggioAttesaVuoto, AddressOf MessAttesaVuoto
        AddHandler LavorazioneShared.MachineStatusChanged, AddressOf StatoMacchinaCambiato

        ' TimeSpan(Long) counts 100 ns ticks, so 4,000,000 ticks is 0.4 s.
        tmrDebug.Interval = New TimeSpan(4000000)
        AddHandler tmrDebug.Tick, Sub() Me.tmrDebugTick()
        tmrDebug.Start()

        ' 5,000,000 ticks is 0.5 s, matching the 0.5 s blink step used by the listening threads.
        tmrListening.Interval = New TimeSpan(5000000)
        AddHandler tmrListening.Tick, AddressOf tmrListeningTick
        tmrListening.Start()

        inFile = "Temp.iso"

        ' Loads the tool catalogue that GetToolByCode and ToolCodeBase consult while building the
        ' head configurations below.
        ListaTools = VStudioClass.Tools.LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)


        ' With a saved preset file, the saved heads are loaded and then corrected. Without one, a
        ' preset is built from FixedTool or from exFixedTool.dat.
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\machinepreset.xml") Then

            ' Note that the check looks for machinepreset.xml in the executable folder, while
            ' HeadsConfig.ReadXML decides for itself where it reads from.
            MachinePreset = HeadsConfig.ReadXML()

            ' "NOTOOL" marks a machine with no fixed tools; otherwise FixedTool lists one tool
            ' code per head in FixedToolsHead, separated by semicolons.
            If Machine.FixedTool <> "NOTOOL" Then


                ' The index i pairs FixedToolsHead(i) with the i-th code of FixedTool. For
                ' example, FixedTool "A;B" with heads {1,2} puts A on head 1 and B on head 2.
                For i = 0 To Machine.FixedToolsHead.Count - 1

                    Dim SingleToolCode As String = Machine.FixedTool.Split(";")(i)


                    ' Heads with no saved configuration (Nothing) are left as they are.
                    Dim Testa As HeadConfig = MachinePreset.ConfigurazioneTesta(Machine.FixedToolsHead(i), True)

                    If Testa IsNot Nothing Then


                        ' When the saved tool differs from the fixed one, the saved entry for that
                        ' head is replaced by a new "F" entry built from the catalogue data of the
                        ' fixed tool.
                        If Testa.ToolCode <> SingleToolCode Then
                            Testa = MachinePreset.HeadsConfiguration.Find(Function(p) p.HeadNumber = Machine.FixedToolsHead(i))
                            MachinePreset.HeadsConfiguration.Remove(Testa)
                            MachinePreset.HeadsConfiguration.Add(New HeadConfig(Machine.FixedToolsHead(i), "F", GetToolByCode(SingleToolCode).ToolColor, SingleToolCode, ToolCodeBase(SingleToolCode), VStudioClass.Utility.GetAccessoryCodeByToolCode(SingleToolCode), GetToolByCode(SingleToolCode).ToolDescription, 0, 0, False, False))

                        End If

                    End If
                Next


            End If

            'Controllo che ogni codice tool sia associato a un codice tool base positivo
            Dim ToDelete As New List(Of HeadConfig)
            ' First pass: marks every configuration whose tool is disabled in the catalogue.
            ' Removal is deferred because changing a list inside its own For Each throws.
            For Each cnf In MachinePreset.HeadsConfiguration

                If GetToolByCode(cnf.ToolCode).Enabled = False Then
                    ToDelete.Add(cnf)
                End If


            Next

            For Each cnf In ToDelete
                MachinePreset.HeadsConfiguration.Remove(cnf)
            Next

            ' The same ToDelete list is reused for the second pass, so it is emptied first.
            ToDelete.Clear()

            ' Second pass: drops configurations for head numbers above ToolHolders, and those
            ' whose head does not accept the base code of their tool.
            For Each cnf In MachinePreset.HeadsConfiguration
                If cnf.HeadNumber <= Machine.ToolHolders Then
                    ' Tool_Head is zero based while HeadNumber starts at 1, hence the "- 1"; for
                    ' example, head 2 is checked against Tool_Head(1).
                    If Not Machine.Tool_Head(cnf.HeadNumber - 1).Contains(ToolCodeBase(cnf.ToolCode)) Then
                        ToDelete.Add(cnf)
                    End If

                Else
                    ToDelete.Add(cnf)
                End If

            Next

            For Each cnf In ToDelete
                MachinePreset.HeadsConfiguration.Remove(cnf)
            Next

        Else

            ' No preset file: with fixed tools, a new preset is made of one "F" entry per code in
            ' FixedTool, placed on the matching FixedToolsHead entry.
            If Machine.FixedTool <> "NOTOOL" Then


                MachinePreset = New HeadsConfig

                ' This loop runs over the codes in FixedTool, so FixedToolsHead needs at least
                ' that many entries.
                For i = 0 To Machine.FixedTool.Split(";").Count - 1

                    Dim SingleToolCode As String = Machine.FixedTool.Split(";")(i)


                    MachinePreset.HeadsConfiguration.Add(New HeadConfig(Machine.FixedToolsHead(i), "F", GetToolByCode(SingleToolCode).ToolColor, SingleToolCode, ToolCodeBase(SingleToolCode), VStudioClass.Utility.GetAccessoryCodeByToolCode(SingleToolCode), GetToolByCode(SingleToolCode).ToolDescription, 0, 0, False))

                Next

            Else

                ' exFixedTool.dat holds "codes/heads", each part separated by semicolons. For
                ' example, "T1;T2/1;2" gives T1 on head 1 and T2 on head 2, both marked "P".
                If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\exFixedTool.dat") Then

                    Dim RTeste() = File.ReadAllText(My.Application.Info.DirectoryPath & "\exFixedTool.dat").Split("/")

                    MachinePreset = New HeadsConfig

                    ' The i-th code is paired with the i-th head number from the part after the
                    ' slash.
                    For i = 0 To RTeste(0).Split(";").Count - 1

                        Dim SingleToolCode As String = RTeste(0).Split(";")(i)

                        MachinePreset.HeadsConfiguration.Add(New HeadConfig(RTeste(1).Split(";")(i), "P", GetToolByCode(SingleToolCode).ToolColor, SingleToolCode, ToolCodeBase(SingleToolCode), VStudioClass.Utility.GetAccessoryCodeByToolCode(SingleToolCode), GetToolByCode(SingleToolCode).ToolDescription, 0, 0, False))

                    Next

                    ' The file is deleted once it has been read, and the resulting preset is saved
                    ' with WriteXML, so this conversion runs only once.
                    File.Delete(My.Application.Info.DirectoryPath & "\exFixedTool.dat")

                    MachinePreset.WriteXML()

                End If

            End If


        End If

    End Sub


    ''' <summary>
    ''' Runs after the first render: connects to the CNC, checks the licence and, if all is well,
    ''' starts the three servers and their listening threads, then hides the window in the tray.
    ''' </summary>
    Private Sub MainWindow_ContentRendered(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ContentRendered

        ' The presence of avviaservercomunque.txt skips the connection attempt, yet still lets the
        ' servers start below.
        If Not File.Exists(My.Application.Info.DirectoryPath & "\avviaservercomunque.txt") Then
            Connessione()
        End If

        ' Lets pending UI work run so the window repaints before the licence checks.
        DoEvents(Me.Dispatcher)

        If RisultatoConnessione = 1 Or File.Exists(My.Application.Info.DirectoryPath & "\avviaservercomunque.txt") Then

            ' Matricola is read and stored before LicenzaOK runs.
            Machine.Matricola = LeggiMatricola()
            ' Negative results -1 to -5 each show the key icon with a reason in its tooltip and
            ' leave the servers stopped. Any other value starts them.
            Dim LicResult As Integer = LicenzaOK()

            Select Case LicResult
                Case -1
                    imgKey.Visibility = Windows.Visibility.Visible
                    imgKey.ToolTip = "Dongle not found"

                Case -2
                    imgKey.Visibility = Windows.Visibility.Visible
                    imgKey.ToolTip = "License is save-only"

                Case -3
                    imgKey.Visibility = Windows.Visibility.Visible
                    imgKey.ToolTip = "Machine serial number not correct"

                Case -4
                    imgKey.Visibility = Windows.Visibility.Visible
                    imgKey.ToolTip = "License expired"


                Case -5
                    imgKey.Visibility = Windows.Visibility.Visible
                    imgKey.ToolTip = "Clock altered"


                ' Each Start* thread only creates its TcpListener and then ends. The matching
                ' *Listening thread loops for the life of the window. All six are background
                ' threads, so they do not keep the process alive after the window closes.
                Case Else


                    Dbg("Connected to the machine")
                    ' The HPGL listener is started before its listening thread, because
                    ' HPGLListening reads ServerHPGL.Pending as soon as no client is connected.
                    ServerHPGLThread = New Thread(AddressOf StartServerHPGL)
                    ServerHPGLThread.IsBackground = True
                    ServerHPGLThread.Start()

                    ListeningHPGLThread = New Thread(AddressOf HPGLListening)
                    ListeningHPGLThread.IsBackground = True
                    ListeningHPGLThread.Start()

                    ServerControlThread = New Thread(AddressOf StartServerControl)
                    ServerControlThread.IsBackground = True
                    ServerControlThread.Start()

                    ListeningControlThread = New Thread(AddressOf ControlListening)
                    ListeningControlThread.IsBackground = True
                    ListeningControlThread.Start()

                    ServerMonitorThread = New Thread(AddressOf StartServerMonitor)
                    ServerMonitorThread.IsBackground = True
                    ServerMonitorThread.Start()

                    ListeningMonitorThread = New Thread(AddressOf MonitorListening)
                    ListeningMonitorThread.IsBackground = True
                    ListeningMonitorThread.Start()

                    Dbg("Server started")

                    ' After the servers are running, the window is minimized to the tray.
                    Delay.MinimizeToTray.Enable(Me)

                    Me.WindowState = System.Windows.WindowState.Minimized

            End Select

        Else
            ' Neither connection nor override file: no server is started and only a debug line is
            ' written.
            Dbg("Connection to the machine failed")

        End If

    End Sub

    ''' <summary>
    ''' Blocks the calling thread until the window dispatcher reaches an empty Background-priority
    ''' item. Work queued at higher priority, such as rendering and input, runs first, so this lets
    ''' the UI catch up.
    ''' </summary>
    Public Sub DoEvents(ByVal dispatch As System.Windows.Threading.Dispatcher)

        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background)

    End Sub
    ''' <summary>
    ''' Intentionally empty: it is only the item that DoEvents waits for.
    ''' </summary>
    Private Sub DoEventsHandler()

    End Sub

#Region "TCP_HPGL"

    ''' <summary>
    ''' Creates and starts the HPGL TcpListener on the configured address and port. ServerHPGLStatus
    ''' stops a second call from binding again; a failure is recorded and the status left False.
    ''' </summary>
    Private Sub StartServerHPGL()


        Dim PortToUse As Integer = TcpServeConf.Port_HPGL
        Dim IPToUse As IPAddress = IPAddress.Parse(TcpServeConf.IP_HPGL)


        ' Guard against a second start while a listener is already running.
        If Not ServerHPGLStatus Then

            Try

                ' IPAddress.Parse above throws on a malformed IP_HPGL value before this Try is
                ' reached.
                ServerHPGL = New TcpListener(IPToUse, PortToUse)
                ServerHPGL.Start()
                ServerHPGLStatus = True

            Catch ex As Exception
                RecordGenericException("TCP HPGL server can't start...(" & ex.Message & ")")
                ServerHPGLStatus = False
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Closes the connected HPGL client, if any, stops the listener and clears ServerHPGLStatus so
    ''' that StartServerHPGL can bind again.
    ''' </summary>
    Private Sub StopServerHPGL()

        If ServerHPGLStatus Then

            Try

                If Not ClientHPGL Is Nothing AndAlso ClientHPGL.Connected Then
                    ClientHPGL.Close()
                End If

                ServerHPGL.Stop()


                ServerHPGLStatus = False
            Catch ex As Exception
                StopServerHPGL()
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Endless loop on its own thread that keeps at most one HPGL client. It blinks the green
    ''' indicator, drops dead connections, accepts a new client when one is pending and parses each
    ''' read. The text is split at ESC characters: ESC;@: blocks carry dot-ended commands run by
    ''' RunEncapsulatedCommand, and other text is appended to HPGLBuffer for a later FLUSH.
    ''' </summary>
    Private Sub HPGLListening()

        Dim myStream As NetworkStream
        Dim Ris As String
        Dim IsInsideEncapsulatedCommand As Boolean
        Dim ListaPassaggi As New List(Of String)
        Dim ThisPassaggio As String
        ' Holds the last segment of a read whose command was not complete; it is placed in front
        ' of the text of the next read.
        Dim InComingCommand As String = ""

        Try


            ' T paces the dead-connection check and myTimer paces the indicator blink; both
            ' restart after each use.
            Dim T As DateTime = Now
            Dim myTimer As Double = DateAndTime.Timer
            Dim ColorToChange As System.Windows.Media.Color = Colors.LightGray

            While True

                ' Each pass waits here for the UI thread to go idle. With no Sleep in this loop,
                ' this wait is what paces it.
                DoEvents(Me.Dispatcher)

                ' Every half second the colour flips between LightGray and either Orange (client
                ' connected) or Green (no client), which gives the blink. tmrListeningTick applies
                ' it to the ellipse.
                If DateAndTime.Timer - myTimer > 0.5 Then

                    If ColorToChange = Colors.LightGray Then

                        If ClientHPGL IsNot Nothing Then
                            ColorToChange = Colors.Orange

                        Else
                            ColorToChange = Colors.Green

                        End If

                    Else

                        ColorToChange = Colors.LightGray

                    End If


                    ' Only a shared field is written here, because this thread may not touch WPF
                    ' controls.
                    ellGreenFillColor = ColorToChange

                    myTimer = DateAndTime.Timer

                End If

                ' Checks the connection at most about once every two seconds, since DateDiff
                ' counts whole seconds and must exceed 1.
                If ClientHPGL Is Nothing = False AndAlso DateDiff(DateInterval.Second, T, Now) > 1 Then

                    Try


                        If ClientHPGL IsNot Nothing AndAlso ClientHPGL.Client IsNot Nothing Then

                            ' Poll waits 10,000 microseconds (10 ms). A socket that is readable
                            ' but has 0 bytes available means the peer closed the connection, so
                            ' the client is dropped and the next pass can accept a new one.
                            If ClientHPGL.Client.Poll(10000, SelectMode.SelectRead) Then
                                If (ClientHPGL.Client.Available = 0) Then
                                    ClientHPGL.Close()
                                    ClientHPGL = Nothing

                                End If

                            End If

                        End If


                    Catch ex As Exception
                        ' Any error while checking also drops the client.
                        ClientHPGL.Close()
                        ClientHPGL = Nothing
                    End Try

                    T = Now

                End If


                ' A client whose Connected is False is cleared here; the accept and read steps
                ' wait for the next pass.
                If ClientHPGL Is Nothing = False AndAlso ClientHPGL.Connected = False Then
                    ClientHPGL = Nothing
                Else

                    ' With no client and no pending connection, the rest of the pass is skipped,
                    ' so AcceptTcpClient below is only reached when it can return at once.
                    If ClientHPGL Is Nothing Then
                        If Not ServerHPGL.Pending Then
                            Continue While
                        End If
                    End If

                    If ClientHPGL Is Nothing Then
                        ClientHPGL = ServerHPGL.AcceptTcpClient()
                        ' TCP keep-alive is turned on, then tuned by the IOControl call below.
                        ClientHPGL.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)

                        ' Three 4-byte unsigned values fill 12 bytes: on = 1, first probe after
                        ' 5000 ms of silence, then a probe every 5000 ms.
                        Dim dummy As Integer = 4
                        'Convert alla code into a byte
                        Dim inOptionValues(dummy * 3 - 1) As Byte
                        'Determine whether Is on or off, Value Is 1 Or 0.
                        System.Buffer.BlockCopy(System.BitConverter.GetBytes(CUInt(1)), 0, inOptionValues, 0, dummy)
                        'Detect after Milliseconds KeepAlive packet Is sent.
                        System.Buffer.BlockCopy(System.BitConverter.GetBytes(CUInt(5000)), 0, inOptionValues, dummy, dummy)
                        ' Specify the detection Interval.
                        System.Buffer.BlockCopy(System.BitConverter.GetBytes(CUInt(5000)), 0, inOptionValues, dummy * 2, dummy)
                        ClientHPGL.Client.IOControl(IOControlCode.KeepAliveValues, inOptionValues, Nothing)

                    End If


                    myStream = ClientHPGL.GetStream

                    ' DataAvailable lets the loop go on blinking and checking instead of blocking
                    ' in Read.
                    If myStream.DataAvailable Then

                        ' In VB the array bound is the last index, so the buffer is
                        ' ReceiveBufferSize + 1 bytes long; Read fills at most ReceiveBufferSize
                        ' of them.
                        Dim buffer(ClientHPGL.ReceiveBufferSize) As Byte

                        Dim BytesRead As Integer = myStream.Read(buffer, 0, ClientHPGL.ReceiveBufferSize)

                        ' Bytes are decoded as ASCII; the carried-over fragment from the previous
                        ' read comes first.
                        Ris = InComingCommand & System.Text.Encoding.ASCII.GetString(buffer, 0, BytesRead)

                        ' The carry-over is used up; it is set again below only if this read also
                        ' ends mid-command.
                        InComingCommand = ""


                        Dbg("FROM HPGL:  " & Ris)

                        ListaPassaggi.Clear()

                        ' Splitting on ESC (Chr 27) removes the separator. For example,
                        ' "PU0,0;<ESC>;@:QUERY." gives "PU0,0;" and ";@:QUERY.".
                        ListaPassaggi = Ris.Trim.Split(Chr(27)).ToList

                        For i = 0 To ListaPassaggi.Count - 1

                            ThisPassaggio = ListaPassaggi(i)

                            If ThisPassaggio <> "" Then

                                ' Every segment after the first began with ESC before the split,
                                ' so it is put back to keep the ";@:" prefix test working.
                                If i > 0 Then
                                    ThisPassaggio = Chr(27) & ThisPassaggio
                                End If

                                Dbg(">  parsed  " & ThisPassaggio)

                                'Me devo comportare in base al carattere sequenziale

                                If ThisPassaggio.StartsWith(Chr(27) & ";@:") Then

                                    ' Entering an encapsulated block; the client is sent READY and
                                    ' a blank line followed by the ">" prompt.
                                    IsInsideEncapsulatedCommand = True

                                    SendToHPGLClient("READY." & vbCrLf & vbCrLf & ">")

                                    'Se il messaggio termina con END. posso gestirlo perché termina il blocco.
                                    If ThisPassaggio.EndsWith("END.") Then

                                        ' A whole block in one segment, for example
                                        ' "<ESC>;@:QUERY.FLUSH.END.", becomes "QUERY.FLUSH." and
                                        ' splits into "QUERY", "FLUSH" and a trailing "". The loop
                                        ' below stops at Count - 2 to skip that empty last item.
                                        Dim CommandsToParse() As String = ThisPassaggio.Replace(Chr(27) & ";@:", "").Replace("END.", "").Replace(vbCrLf, "").Split(".")

                                        ' Each command gets its dot back and runs on a new thread,
                                        ' so the commands of one block can run at the same time
                                        ' and reply in any order.
                                        For ii = 0 To CommandsToParse.Count - 2

                                            Dim ThreadHpgl As New Thread(AddressOf RunEncapsulatedCommand)
                                            CommandsToParse(ii) = CommandsToParse(ii) & "."
                                            ThreadHpgl.Start(CommandsToParse(ii))

                                            IsInsideEncapsulatedCommand = False
                                        Next

                                    ElseIf ThisPassaggio.EndsWith(".") Then
                                        ' A block that is opened but not yet closed: every piece
                                        ' of the split is started on its own thread with a dot
                                        ' appended, and the block stays open for later reads.
                                        Dim CommandsToParse() As String = ThisPassaggio.Replace(Chr(27) & ";@:", "").Replace(vbCrLf, "").Split(".")

                                        For ii = 0 To CommandsToParse.Count - 1

                                            Dim ThreadHpgl As New Thread(AddressOf RunEncapsulatedCommand)

                                            CommandsToParse(ii) = CommandsToParse(ii) & "."

                                            ThreadHpgl.Start(CommandsToParse(ii))

                                        Next

                                    ElseIf ThisPassaggio = Chr(27) & ";@:" Then

                                    Else

                                        ' The segment does not end in a dot, so the last segment
                                        ' of this read is kept in InComingCommand for the next
                                        ' read.
                                        InComingCommand = ListaPassaggi(ListaPassaggi.Count - 1)

                                    End If

                                ElseIf ThisPassaggio = "END." Then

                                    ' A bare "END." segment closes the block, so later plain text
                                    ' goes to HPGLBuffer again.
                                    IsInsideEncapsulatedCommand = False

                                    ' Ci saranno anche i comandi gestiti dentro lo stream chiaramente....
                                ElseIf IsInsideEncapsulatedCommand Then


                                    ' Inside an open block, a segment without ESC is treated as
                                    ' more commands and run the same way as above.
                                    If ThisPassaggio.EndsWith(".") Then

                                        Dim CommandsToParse() As String = ThisPassaggio.Replace(vbCrLf, "").Split(".")

                                        For ii = 0 To CommandsToParse.Count - 1

                                            Dim ThreadHpgl As New Thread(AddressOf RunEncapsulatedCommand)

                                            CommandsToParse(ii) = CommandsToParse(ii) & "."

                                            ThreadHpgl.Start(CommandsToParse(ii))

                                        Next

                                    Else

                                        ' An unfinished command inside a block is carried over to
                                        ' the next read in the same way.
                                        InComingCommand = ListaPassaggi(ListaPassaggi.Count - 1)

                                    End If

                                Else


                                    ' Text outside any block is HPGL drawing data. It is
                                    ' accumulated until a FLUSH command hands it over for cutting.
                                    HPGLBuffer = HPGLBuffer & ThisPassaggio

                                End If


                            End If

                        Next

                    End If

                End If
            End While

        Catch ex As System.Threading.ThreadAbortException
            ' ResetAbort cancels the re-raise of ThreadAbortException at the end of the Catch, so
            ' the abort from MainWindow_Closed simply ends the thread.
            System.Threading.Thread.ResetAbort()
        End Try

    End Sub

    ''' <summary>
    ''' Runs on CuttingThread: converts the buffered HPGL text into MyPassP with SummaHPGLImport and
    ''' runs StartCut. CNC errors go to GestisciEccezioneCNC, other errors to
    ''' RecordGenericException.
    ''' </summary>
    Private Sub ParseHPGLCommand(ByVal p As Object)


        Dim HPGLCode As String = p.ToString

        Try

            ' An empty buffer does nothing.
            If HPGLCode.Length > 0 Then

                MyPassP = SummaHPGLImport(HPGLCode)


                StartCut()

            End If

        Catch ex As CNCException

            GestisciEccezioneCNC(ex)

        Catch ex As Exception
            RecordGenericException("11)" & ex.Message)
        End Try

        ' MyPassP is cleared after success or failure, so a later job never sees a leftover
        ' result.
        MyPassP = Nothing

    End Sub

    ''' <summary>
    ''' Runs one encapsulated HPGL command on its own thread. Text after "=" carries the arguments,
    ''' and most branches end by sending the "&gt;" prompt back to the HPGL client. A command name
    ''' that matches no Case gets no reply at all.
    ''' </summary>
    Private Sub RunEncapsulatedCommand(ByVal p As Object)

        ' Only the name before "=" is matched. For example, "MOVE_CAMERA=1234,5678." is matched as
        ' "MOVE_CAMERA", which is why such Cases carry no dot while argument-free ones like
        ' "QUERY." do.
        Dim DecapsulatedCommand As String = p.ToString.Split("=")(0)

        Select Case DecapsulatedCommand

            ' FLUSH starts cutting only when the buffered HPGL contains "LW101,6;"; otherwise it
            ' answers with the prompt at once.
            Case "FLUSH."

                If HPGLBuffer.Contains("LW101,6;") Then

                    ' RemoteStop sets ResetDuringAutomaticRoxy to True when RoxyInCorso, so
                    ' clearing it first lets a RESET that arrives during AzzeramentoAssi cancel
                    ' this job.
                    ResetDuringAutomaticRoxy = False

                    AzzeramentoAssi()

                    ' The cut starts only if no such reset happened during AzzeramentoAssi.
                    If Not ResetDuringAutomaticRoxy Then

                        ActiveFlushCommand = True

                        ' CuttingThread is kept in a field so that MainWindow_Closed can abort it.
                        CuttingThread = New Thread(AddressOf Me.ParseHPGLCommand)
                        CuttingThread.Start(HPGLBuffer)

                        HPGLBuffer = ""


                    End If

                Else

                    ' With ActiveFlushCommand False, FlushCommandResponse sends no later prompt.
                    SendToHPGLClient(vbCrLf & ">")
                    ActiveFlushCommand = False

                End If

            ' Replies with BMPResXpixel divided by MMShotX, formatted to five decimals, or "0" on
            ' any error.
            Case "CAMERA_RESOLUTION_0MM."

                Try
                    Dim VSettings2 As New VStudioClass.CropMarkSettings(PathSettings & "\settings\cropmark.xml")
                    Dim ResultX As Double
                    ' Read fresh from cropmark.xml on each request, so edits to that file show up
                    ' without a restart.
                    ResultX = VSettings2.BMPResXpixel / VSettings2.MMShotX

                    SendToHPGLClient(Str(Format(ResultX, "0.00000")).ToString & vbCrLf & vbCrLf & ">")
                Catch ex As CNCException
                    SendToHPGLClient("0" & vbCrLf & vbCrLf & ">")
                    GestisciEccezioneCNC(ex)
                Catch ex As Exception
                    SendToHPGLClient("0" & vbCrLf & vbCrLf & ">")
                    RecordGenericException("1) " & ex.Message & vbCrLf & ex.StackTrace)
                End Try


            ' Same reply as CAMERA_RESOLUTION_0MM, but divided by MMShotXThickMat.
            Case "CAMERA_RESOLUTION_5MM."

                Try
                    Dim VSettings2 As New VStudioClass.CropMarkSettings(PathSettings & "\settings\cropmark.xml")
                    Dim ResultX As Double
                    ResultX = VSettings2.BMPResXpixel / VSettings2.MMShotXThickMat

                    SendToHPGLClient(Str(Format(ResultX, "0.00000")).ToString & vbCrLf & vbCrLf & ">")
                Catch ex As CNCException
                    SendToHPGLClient("0" & vbCrLf & vbCrLf & ">")
                    GestisciEccezioneCNC(ex)
                Catch ex As Exception
                    SendToHPGLClient("0" & vbCrLf & vbCrLf & ">")
                    RecordGenericException("2) " & ex.Message & vbCrLf & ex.StackTrace)
                End Try


            Case "WORKING_AREA."

                ' VB Str puts a leading space before positive numbers, so a 1600 x 1000 area is
                ' sent as " 1600, 1000".
                SendToHPGLClient(Str(Machine.Dimensione.Width) & "," & Str(Machine.Dimensione.Height) & vbCrLf & vbCrLf & ">")


            ' Replies with three lines: the model name (with one substring replaced), a six-digit
            ' firmware code and this assembly's version.
            Case "QUERY."

                Try

                    Dim DriverVersion() As String
                    ' The version text is split into lines at LF; the fifth line (index 4) holds
                    ' the firmware version after its last colon.
                    DriverVersion = Split(dorvoNix.beldenoISOClass.GetVer, vbLf)

                    Dim ArrayVerseFirm() As String
                    ' For example, "Firmware: 1.2.15" gives {"1","2","15"}.
                    ArrayVerseFirm = DriverVersion(4).Substring(DriverVersion(4).LastIndexOf(":") + 1).Trim.Split(".")

                    ' Each part is left-padded to two digits, so 1.2.15 becomes "010215".
                    SendToHPGLClient(Machine.Model.Replace("Maximus", "Optima") & vbCrLf &
                                     Microsoft.VisualBasic.Right("00" & ArrayVerseFirm(0), 2) & Microsoft.VisualBasic.Right("00" & ArrayVerseFirm(1), 2) & Microsoft.VisualBasic.Right("00" & ArrayVerseFirm(2), 2) & vbCrLf &
                                     System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & vbCrLf & vbCrLf & ">")

                Catch ex As CNCException
                    ' On failure the reply is "Unknow" and "????", since Right("00?", 2) is "0?"…
                    ' each part gives "0?", so the code line reads "0?0?0?".
                    SendToHPGLClient("Unknow" & vbCrLf &
                                     Microsoft.VisualBasic.Right("00" & "?", 2) & Microsoft.VisualBasic.Right("00" & "?", 2) & Microsoft.VisualBasic.Right("00" & "?", 2) & vbCrLf & vbCrLf & ">")
                    GestisciEccezioneCNC(ex)
                Catch ex As Exception
                    SendToHPGLClient("Unknow" & vbCrLf &
                                     Microsoft.VisualBasic.Right("00" & "?", 2) & Microsoft.VisualBasic.Right("00" & "?", 2) & Microsoft.VisualBasic.Right("00" & "?", 2) & vbCrLf & vbCrLf & ">")
                    RecordGenericException("3) " & ex.Message & vbCrLf & ex.StackTrace)
                End Try

            ' Both spellings send LeggiMatricola, or "0000000" if reading it fails.
            Case "GET SERIAL_NUMBER.", "SERIAL_NUMBER." 'Non è un comando valido ma lo includo per comodità

                Try
                    SendToHPGLClient(LeggiMatricola() & vbCrLf & vbCrLf & ">")
                Catch ex As CNCException
                    SendToHPGLClient("0000000" & vbCrLf & vbCrLf & ">")
                    GestisciEccezioneCNC(ex)
                Catch ex As Exception
                    SendToHPGLClient("0000000" & vbCrLf & vbCrLf & ">")
                    RecordGenericException("4) " & ex.Message & vbCrLf & ex.StackTrace)
                End Try


            ' Moves so that the camera, not the tool, reaches the given point, then waits for the
            ' motion to finish before sending the prompt.
            Case "MOVE_CAMERA"

                Try

                    AzzeramentoAssi()

                    ' Arguments come as "X,Y." in hundredths. The dot ending the command is
                    ' removed from Y, so "1234,5678." gives X 12.34 and Y 56.78.
                    Dim XStringa As String = p.ToString.Split("=")(1).Split(",")(0)
                    Dim YStringa As String = p.ToString.Split("=")(1).Split(",")(1).Replace(".", "")

                    Dim X As Double = CDbl(XStringa) / 100

                    Dim Y As Double = CDbl(YStringa) / 100

                    ' After the camera offset is subtracted, each axis is clamped to at least 1 -
                    ' ZeroPezzo. For example, with ZeroPezzo.X = 10 and a result of -20, X becomes
                    ' -9.
                    Dim MinX As Double = -Machine.ZeroPezzo.X + 1
                    X = Math.Max(X - Machine.OffsetCamera.X, MinX)

                    Dim MinY As Double = -Machine.ZeroPezzo.Y + 1
                    Y = Math.Max(Y - Machine.OffsetCamera.Y, MinY)

                    ' G0 is followed by AttendiFineIstruzioni, so the prompt is sent only after
                    ' the motion has ended.
                    G0(X, Y)

                    AttendiFineIstruzioni()

                    SendToHPGLClient(vbCrLf & ">")

                Catch ex As CNCException
                    SendToHPGLClient(vbCrLf & ">")
                    GestisciEccezioneCNC(ex)
                Catch ex As Exception
                    SendToHPGLClient(vbCrLf & ">")
                    RecordGenericException("5) " & ex.Message & vbCrLf & ex.StackTrace)
                End Try

            ' PARK uses the same "X,Y." format in hundredths but applies no camera offset and no
            ' clamping.
            Case "PARK"

                Try

                    AzzeramentoAssi()

                    Dim XStringa As String = p.ToString.Split("=")(1).Split(",")(0)
                    Dim YStringa As String = p.ToString.Split("=")(1).Split(",")(1).Replace(".", "")

                    Dim X As Double = CDbl(XStringa) / 100

                    Dim Y As Double = CDbl(YStringa) / 100

                    ' Blade and head 1, then blade and head 2, are raised before the move; the
                    ' blade waits Tempo_Attesa_Lama_Alta first.
                    AlzaLama(Machine.Tempo_Attesa_Lama_Alta, 1)

                    AlzaTesta(1)

                    AlzaLama(Machine.Tempo_Attesa_Lama_Alta, 2)
                    AlzaTesta(2)

                    ' If the previous tool has a switch-off command, it is sent before moving.
                    If Not PreviousTool Is Nothing AndAlso PreviousTool.ComandoSpegnimento <> "" Then
                        OutCommand(PreviousTool.ComandoSpegnimento, False)
                    End If

                    G0(X, Y)

                    AttendiFineIstruzioni()

                    SendToHPGLClient(vbCrLf & ">")

                Catch ex As CNCException
                    SendToHPGLClient(vbCrLf & ">")
                    GestisciEccezioneCNC(ex)
                Catch ex As Exception
                    SendToHPGLClient(vbCrLf & ">")
                    RecordGenericException("5) " & ex.Message & vbCrLf & ex.StackTrace)
                End Try


            ' Reports the camera position: axis reading plus camera offset, times 100. For
            ' example, X 100.5 with offset 20 gives "12050".
            Case "CAMERA_POSITION."

                Try

                    ' Assigning the Double to a Long rounds it to a whole number of hundredths.
                    Dim Xatt As Long = (LetturaQuota("X") + Machine.OffsetCamera.X) * 100
                    Dim Yatt As Long = (LetturaQuota("Y") + Machine.OffsetCamera.Y) * 100

                    SendToHPGLClient(Xatt.ToString & "," & Yatt.ToString & vbCrLf & vbCrLf & ">")
                Catch ex As CNCException
                    SendToHPGLClient("0,0" & vbCrLf & vbCrLf & ">")
                    GestisciEccezioneCNC(ex)
                Catch ex As Exception
                    SendToHPGLClient("0,0" & vbCrLf & vbCrLf & ">")
                    RecordGenericException("CAMERA_POSITION " & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
                End Try

            ' Runs AzzeramentoAssi and then GoToParkPosition, then sends the prompt.
            Case "PARK_TOOL."
                Try

                    AzzeramentoAssi()

                    GoToParkPosition()

                    SendToHPGLClient(vbCrLf & ">")

                Catch ex As CNCException
                    SendToHPGLClient(vbCrLf & ">")
                    GestisciEccezioneCNC(ex)
                Catch ex As Exception
                    SendToHPGLClient(vbCrLf & ">")
                    RecordGenericException("6) " & ex.Message & vbCrLf & ex.StackTrace)
                End Try

            ' Reports the raw tool position in hundredths, without the camera offset. The values
            ' and the prompt go out as two separate writes.
            Case "OA."
                Try

                    ' CInt rounds, so 12.345 mm becomes 1234 or 1235 depending on the rounding of
                    ' 1234.5.
                    Dim Xposition As Integer = CInt(LetturaQuota("X") * 100)
                    Dim Yposition As Integer = CInt(LetturaQuota("Y") * 100)

                    SendToHPGLClient(Xposition.ToString & "," & Yposition.ToString & vbCrLf)
                    SendToHPGLClient(vbCrLf & ">")

                Catch ex As CNCException
                    SendToHPGLClient(vbCrLf & ">")
                    GestisciEccezioneCNC(ex)
                Catch ex As Exception
                    SendToHPGLClient(vbCrLf & ">")
                    RecordGenericException("OA " & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)

                End Try

            ' Sends the single control character Chr(16) through CallTxCnc and answers with the
            ' prompt; no exception is caught in this branch.
            Case "#."

                Dim iso As String = ""

                iso = Chr(16)
                Dim SB = New StringBuilder(200)

                CallTxCnc(iso, SB)


                SendToHPGLClient(vbCrLf & ">")

            Case "LOCAL_MOVE_CAMERA"


                Try
                    AzzeramentoAssi()

                    ' For example, "LOCAL_MOVE_CAMERA=J." gives the argument "J.".
                    Dim CommandParsed As String() = p.ToString.Split("=")

                    Dim VABis As String = CommandParsed(1)

                    Dim SB As StringBuilder

                    ' Inner errors go to GestisciEccezione, which also sends a CriticalStop state.
                    ' The outer Catch only reports the error and gets there mainly through
                    ' AzzeramentoAssi.
                    Select Case VABis

                        Case "J."
                            Try

                                Dim CncComand As String = "G6 X+ F4000" & Chr(13)
                                SB = New StringBuilder(200)

                                CallTxCnc(CncComand, SB)

                                SendToHPGLClient(vbCrLf & ">")

                            Catch ex As CNCException

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezioneCNC(ex)

                            Catch ex As Exception

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezione(Nothing, ex)

                            End Try

                        Case "N."

                            Try

                                Dim CncComand As String = "G6 X- F4000" & Chr(13)
                                SB = New StringBuilder(200)

                                CallTxCnc(CncComand, SB)

                                SendToHPGLClient(vbCrLf & ">")

                            Catch ex As CNCException

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezioneCNC(ex)

                            Catch ex As Exception

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezione(Nothing, ex)

                            End Try

                        Case "H."
                            Try

                                Dim CncComand As String = "G6 Y+ F4000" & Chr(13)
                                SB = New StringBuilder(200)

                                CallTxCnc(CncComand, SB)

                                SendToHPGLClient(vbCrLf & ">")

                            Catch ex As CNCException

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezioneCNC(ex)

                            Catch ex As Exception

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezione(Nothing, ex)

                            End Try

                        Case "L."

                            Try

                                Dim CncComand As String = "G6 Y- F4000" & Chr(13)
                                SB = New StringBuilder(200)

                                CallTxCnc(CncComand, SB)

                                SendToHPGLClient(vbCrLf & ">")

                            Catch ex As CNCException

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezioneCNC(ex)

                            Catch ex As Exception

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezione(Nothing, ex)

                            End Try

                        Case "I."
                            Try

                                Dim CncComand As String = "G6 X+ Y+ F4000" & Chr(13)
                                SB = New StringBuilder(200)

                                CallTxCnc(CncComand, SB)

                                SendToHPGLClient(vbCrLf & ">")

                            Catch ex As CNCException

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezioneCNC(ex)

                            Catch ex As Exception

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezione(Nothing, ex)

                            End Try

                        Case "K."
                            Try

                                Dim CncComand As String = "G6 X+Y- F4000" & Chr(13)
                                SB = New StringBuilder(200)

                                CallTxCnc(CncComand, SB)


                                SendToHPGLClient(vbCrLf & ">")

                            Catch ex As CNCException

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezioneCNC(ex)

                            Catch ex As Exception

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezione(Nothing, ex)

                            End Try

                        Case "O."
                            Try

                                Dim CncComand As String = "G6 X-Y+ F4000" & Chr(13)
                                SB = New StringBuilder(200)

                                CallTxCnc(CncComand, SB)

                                SendToHPGLClient(vbCrLf & ">")

                            Catch ex As CNCException

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezioneCNC(ex)

                            Catch ex As Exception

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezione(Nothing, ex)

                            End Try

                        Case "M."
                            Try

                                Dim CncComand As String = "G6 X-Y- F4000" & Chr(13)
                                SB = New StringBuilder(200)

                                CallTxCnc(CncComand, SB)

                                SendToHPGLClient(vbCrLf & ">")

                            Catch ex As CNCException

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezioneCNC(ex)

                            Catch ex As Exception

                                SendToHPGLClient(vbCrLf & ">")
                                GestisciEccezione(Nothing, ex)

                            End Try

                    End Select

                Catch ex As CNCException
                    SendToHPGLClient(vbCrLf & ">")
                    GestisciEccezioneCNC(ex)
                Catch ex As Exception
                    SendToHPGLClient(vbCrLf & ">")
                    RecordGenericException("7) " & ex.Message & vbCrLf & ex.StackTrace)
                End Try

            ' "CAMERA_LED=ON." switches the camera light on; any other argument switches it off.
            Case "CAMERA_LED"

                Dim CommandParsed As String() = p.ToString.Split("=")

                Dim VABis As String = CommandParsed(1)

                Try

                    ' Text without "=" throws at CommandParsed(1), outside this Try, so the thread
                    ' ends without a prompt.
                    If VABis = "ON." Then
                        LuceTelecamera(True)
                    Else
                        LuceTelecamera(False)
                    End If

                    SendToHPGLClient(vbCrLf & ">")

                Catch ex As CNCException
                    SendToHPGLClient(vbCrLf & ">")
                    GestisciEccezioneCNC(ex)
                Catch ex As Exception
                    SendToHPGLClient(vbCrLf & ">")
                    RecordGenericException("7) " & ex.Message & vbCrLf & ex.StackTrace)
                End Try

        End Select


    End Sub

    ''' <summary>
    ''' Writes ASCII text to the HPGL client and logs it. Text is silently dropped when no client is
    ''' connected or the write fails, so callers never see an error from this method.
    ''' </summary>
    Private Sub SendToHPGLClient(ByVal message As String)

        If Not ClientHPGL Is Nothing AndAlso ClientHPGL.Connected Then
            Try
                Dim myWriter As NetworkStream = ClientHPGL.GetStream()

                Dim Bytes = System.Text.Encoding.ASCII.GetBytes(message)

                myWriter.Write(Bytes, 0, Bytes.Length)

                Dbg("TO HPGL:  " & message)

            Catch ex As Exception

            End Try
        End If

    End Sub


#End Region

#Region "TCP_Control"
    'Controllo classe seriale
    'Alla chiusur dell'applicazione uccidere tutti i processi

    Private Sub StartServerControl()


        ' Creates and starts the control TcpListener, guarded by ServerControlStatus in the same
        ' way as StartServerHPGL.
        Dim PortToUse As Integer = TcpServeConf.Port_Control
        Dim IPToUse As IPAddress = IPAddress.Parse(TcpServeConf.IP_Control)


        If Not ServerControlStatus Then

            Try

                ServerControl = New TcpListener(IPToUse, PortToUse)
                ServerControl.Start()
                ServerControlStatus = True

            Catch ex As Exception
                RecordGenericException("TCP control server can't start...(" & ex.Message & ")")
                ServerControlStatus = False
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Closes the control client, stops the listener and clears ServerControlStatus so that
    ''' StartServerControl can run again.
    ''' </summary>
    Private Sub StopServerControl()



        If ServerControlStatus Then

            Try

                If Not ClientControl Is Nothing AndAlso ClientControl.Connected Then
                    ClientControl.Close()
                End If

                ServerControl.Stop()


                ServerControlStatus = False
            Catch ex As Exception
                StopServerControl()
            End Try

        End If


    End Sub
    ''' <summary>
    ''' Polling loop for the control socket, with the same blink, liveness check and single-client
    ''' accept as HPGLListening, but driving the yellow indicator. Each read is handled as a whole,
    ''' not split at ESC, and commands go to ParseControlCommand on new threads. Each pass ends with
    ''' a 100 ms sleep.
    ''' </summary>
    Private Sub ControlListening()

        Dim myStream As NetworkStream
        Dim Ris As String
        Dim IsInsideEncapsulatedCommand As Boolean

        Try

            Dim T As DateTime = Now
            Dim myTimer As Double = DateAndTime.Timer
            Dim ColorToChange As System.Windows.Media.Color = Colors.LightGray

            While True

                DoEvents(Me.Dispatcher)

                If DateAndTime.Timer - myTimer > 0.5 Then

                    If ColorToChange = Colors.LightGray Then

                        If ClientControl IsNot Nothing Then
                            ColorToChange = Colors.Orange

                        Else
                            ColorToChange = Colors.Green

                        End If

                    Else

                        ColorToChange = Colors.LightGray

                    End If


                    ellYellowFillColor = ColorToChange

                    myTimer = DateAndTime.Timer

                End If


                ' Liveness is checked about every two seconds, with a 5,000 microsecond (5 ms)
                ' poll.
                If ClientControl Is Nothing = False AndAlso DateDiff(DateInterval.Second, T, Now) > 1 Then

                    Try


                        If ClientControl IsNot Nothing AndAlso ClientControl.Client IsNot Nothing Then
                            If ClientControl.Client.Poll(5000, SelectMode.SelectRead) Then
                                If (ClientControl.Client.Available = 0) Then
                                    ClientControl.Close()
                                    ClientControl = Nothing
                                End If
                            End If

                        End If


                    Catch ex As Exception
                        ClientControl.Close()
                        ClientControl = Nothing
                    End Try

                    T = Now

                End If


                If ClientControl Is Nothing = False AndAlso ClientControl.Connected = False Then
                    ClientControl = Nothing
                Else
                    ' A new client is only accepted when one is pending, so AcceptTcpClient does
                    ' not block this loop.
                    If ClientControl IsNot Nothing OrElse ServerControl.Pending Then

                        If ClientControl Is Nothing Then


                            ClientControl = ServerControl.AcceptTcpClient()
                            ClientControl.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)

                            Dim dummy As Integer = 4
                            'Convert alla code into a byte
                            Dim inOptionValues(dummy * 3 - 1) As Byte
                            'Determine whether Is on or off, Value Is 1 Or 0.
                            System.Buffer.BlockCopy(System.BitConverter.GetBytes(CUInt(1)), 0, inOptionValues, 0, dummy)
                            'Detect after Milliseconds KeepAlive packet Is sent.
                            System.Buffer.BlockCopy(System.BitConverter.GetBytes(CUInt(5000)), 0, inOptionValues, dummy, dummy)
                            ' Specify the detection Interval.
                            System.Buffer.BlockCopy(System.BitConverter.GetBytes(CUInt(5000)), 0, inOptionValues, dummy * 2, dummy)
                            ClientControl.Client.IOControl(IOControlCode.KeepAliveValues, inOptionValues, Nothing)

                        End If


                        myStream = ClientControl.GetStream

                        ' Without data the pass falls through to the sleep below, so an idle
                        ' connection costs one wake-up every 100 ms.
                        If myStream.DataAvailable Then

                            Dim buffer(ClientControl.ReceiveBufferSize) As Byte

                            Dim BytesRead As Integer = myStream.Read(buffer, 0, ClientControl.ReceiveBufferSize)

                            Ris = System.Text.Encoding.ASCII.GetString(buffer, 0, BytesRead)

                            Dbg("FROM Control:  " & Ris)


                            ' The whole read must start with ESC;@:. A block whose parts arrive in
                            ' separate reads is handled by the branches below.
                            If Ris.StartsWith(Chr(27) & ";@:") Then

                                IsInsideEncapsulatedCommand = True
                                SendToControlClient("READY." & vbCrLf & vbCrLf & ">")

                                'Se il messaggio termina con END. posso gestirlo perché termina il blocco.
                                If Ris.EndsWith("END.") Then

                                    ' For example, "<ESC>;@:PAUSE.POLL.END." becomes "PAUSE.POLL."
                                    ' and splits into "PAUSE", "POLL" and "". The loop to Count -
                                    ' 2 skips the empty last item.
                                    Dim CommandsToParse() As String = Ris.Replace(Chr(27) & ";@:", "").Replace("END.", "").Replace(vbCrLf, "").Split(".")

                                    ' Each command gets its dot back and is parsed on its own
                                    ' thread.
                                    For i = 0 To CommandsToParse.Count - 2

                                        Dim ThreadCtrl As New Thread(AddressOf ParseControlCommand)
                                        CommandsToParse(i) = CommandsToParse(i) & "."
                                        ThreadCtrl.Start(CommandsToParse(i))
                                    Next

                                    ' A block that also ends in END. within the same read closes
                                    ' at once.
                                    IsInsideEncapsulatedCommand = False

                                End If

                            ElseIf Ris = "END." Then

                                ' A separate "END." closes the block and is answered with a bare
                                ' CRLF.
                                IsInsideEncapsulatedCommand = False

                                SendToControlClient(vbCrLf)

                            ElseIf IsInsideEncapsulatedCommand Then

                                ' Inside an open block, the whole read is passed as one command;
                                ' ParseControlCommand adds the dot if it is missing.
                                Dim ThreadCtrl As New Thread(AddressOf ParseControlCommand)

                                ThreadCtrl.Start(Ris)
                            End If

                        End If

                    End If
                    ' The UI is given a turn and the thread sleeps 100 ms, which keeps this loop
                    ' from spinning.
                    DoEvents(Me.Dispatcher)
                    System.Threading.Thread.Sleep(100)
                End If

            End While

        Catch ex As System.Threading.ThreadAbortException
            System.Threading.Thread.ResetAbort()
        End Try


    End Sub
    ''' <summary>
    ''' Runs one control command on its own thread. The text before "=" is upper-cased for matching
    ''' and given a trailing dot if needed. Known commands answer with a prompt or a test string.
    ''' Anything else goes to OutCommand.
    ''' </summary>
    Private Sub ParseControlCommand(ByVal p As Object)
        'lanciato in thread

        Dim Param() = p.ToString.Split("=")

        Dim CMD = Param(0)

        ' For example, "pause" becomes "pause." and matches "PAUSE." through ToUpper below.
        If Not CMD.EndsWith(".") Then CMD = CMD & "."

        Dim Pars As String = ""

        ' Text after "=" is kept in Pars; with no "=" Pars stays "".
        If Param.Count > 1 Then Pars = Param(1)

        Try

            Select Case CMD.ToUpper

                Case "REBOOT."

                    Try
                        ' A REBOOT is ignored while a job runs, but the prompt is still sent.
                        If LavorazioneON = False Then
                            RemoteRoxy()

                        End If

                        SendToControlClient(vbCrLf & ">")

                    Catch ex As CNCException
                        GestisciEccezioneCNC(ex)
                    Catch ex As Exception
                        RecordGenericException("8) " & ex.Message & vbCrLf & ex.StackTrace)
                    End Try

                ' RESET calls RemoteStop, which does nothing unless LavorazioneON is True.
                Case "RESET."
                    RemoteStop()
                    SendToControlClient(vbCrLf & ">")

                Case "RESUME."

                    RemoteStart()

                    SendToControlClient(vbCrLf & ">")


                Case "PAUSE."

                    RemotePause()

                    SendToControlClient(vbCrLf & ">")


                ' POLL resends the current state by feeding Machine.Status back through
                ' StatoMacchinaCambiato, which writes a STATE line to the monitor client.
                Case "POLL."
                    StatoMacchinaCambiato(Machine.Status)

                    SendToControlClient(vbCrLf & ">")


                ' CONFIRM acts on whichever message was last sent; see RemoteConfirm.
                Case "CONFIRM."
                    RemoteConfirm()

                    SendToControlClient(vbCrLf & ">")


                Case "IGNORE."
                    RemoteIgnore()

                    SendToControlClient(vbCrLf & ">")


                ' A running job is stopped before the heads are positioned for a change, then the
                ' prompt is sent.
                Case "CHANGE_TOOL."

                    AzzeramentoAssi()

                    If LavorazioneON Then

                        RemoteStop()


                    End If


                    PosizionaPerCambioTesta()


                    SendToControlClient(vbCrLf & ">")

                ' These three answer with fixed text and no prompt; TEST sets TESTEEE, which ROXY
                ' then includes in its reply.
                Case "ROXY."
                    Roxy()

                    SendToControlClient("ROXY COMPLETATO " & TESTEEE)

                Case "TEST."
                    TESTEEE = "TESTEEE"
                    SendToControlClient("TEST RICEVUTO")


                Case "TEST2."
                    SendToControlClient("TEST2 RICEVUTO")

                ' CMD keeps the caller's letter case and the dot added above; for example, "m18"
                ' is passed on as "m18.".
                Case Else
                    OutCommand(CMD, False)


            End Select


        Catch ex As CNCException
            GestisciEccezioneCNC(ex)
        Catch ex As Exception
            RecordGenericException("9) " & ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Writes ASCII text to the control client and drops it silently when no client is connected or
    ''' the write fails.
    ''' </summary>
    Private Sub SendToControlClient(ByVal message As String)

        If Not ClientControl Is Nothing AndAlso ClientControl.Connected Then
            Try
                Dim myWriter As NetworkStream = ClientControl.GetStream()

                Dim Bytes = System.Text.Encoding.ASCII.GetBytes(message)

                myWriter.Write(Bytes, 0, Bytes.Length)

            Catch ex As Exception

            End Try
        End If

    End Sub

#End Region

#Region "TCP_Monitor"
    'Controllo classe seriale
    'Alla chiusur dell'applicazione uccidere tutti i processi

    Private Sub StartServerMonitor()


        ' Creates and starts the monitor TcpListener, guarded by ServerMonitorStatus in the same
        ' way as the other two servers.
        Dim PortToUse As Integer = TcpServeConf.Port_Monitor
        Dim IPToUse As IPAddress = IPAddress.Parse(TcpServeConf.IP_Monitor)


        If Not ServerMonitorStatus Then

            Try

                ServerMonitor = New TcpListener(IPToUse, PortToUse)
                ServerMonitor.Start()
                ServerMonitorStatus = True

            Catch ex As Exception
                RecordGenericException("TCP Monitor server can't start...(" & ex.Message & ")")
                ServerMonitorStatus = False
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Closes the monitor client, stops the listener and clears ServerMonitorStatus.
    ''' </summary>
    Private Sub StopServerMonitor()

        If ServerMonitorStatus Then

            Try

                If Not ClientMonitor Is Nothing AndAlso ClientMonitor.Connected Then
                    ClientMonitor.Close()
                End If

                ServerMonitor.Stop()


                ServerMonitorStatus = False
            Catch ex As Exception
                StopServerMonitor()
            End Try

        End If


    End Sub
    ''' <summary>
    ''' Polling loop for the monitor socket, with the same pattern as ControlListening but driving
    ''' the red indicator. Every read, whatever its content, is passed whole to ParseMonitorCommand
    ''' on a new thread, with no ESC or block handling.
    ''' </summary>
    Private Sub MonitorListening()

        Dim myStream As NetworkStream
        Dim Ris As String

        Try

            Dim T As DateTime = Now
            Dim myTimer As Double = DateAndTime.Timer
            Dim ColorToChange As System.Windows.Media.Color = Colors.LightGray

            While True


                DoEvents(Me.Dispatcher)

                If DateAndTime.Timer - myTimer > 0.5 Then

                    If ColorToChange = Colors.LightGray Then

                        If ClientMonitor IsNot Nothing Then
                            ColorToChange = Colors.Orange

                        Else
                            ColorToChange = Colors.Green

                        End If

                    Else

                        ColorToChange = Colors.LightGray

                    End If


                    ellRedFillColor = ColorToChange

                    myTimer = DateAndTime.Timer

                End If


                ' The monitor connection is checked less often, only after more than 10 whole
                ' seconds.
                If ClientMonitor Is Nothing = False AndAlso DateDiff(DateInterval.Second, T, Now) > 10 Then

                    Try

                        If ClientMonitor IsNot Nothing AndAlso ClientMonitor.Client IsNot Nothing Then
                            If ClientMonitor.Client.Poll(5000, SelectMode.SelectRead) Then
                                If (ClientMonitor.Client.Available = 0) Then
                                    ClientMonitor.Close()
                                    ClientMonitor = Nothing
                                End If
                            End If
                        End If


                    Catch ex As Exception
                        ClientMonitor.Close()
                        ClientMonitor = Nothing
                    End Try

                    T = Now

                End If


                If ClientMonitor Is Nothing = False AndAlso ClientMonitor.Connected = False Then
                    ClientMonitor = Nothing
                Else
                    If ClientMonitor IsNot Nothing OrElse ServerMonitor.Pending Then

                        If ClientMonitor Is Nothing Then

                            ClientMonitor = ServerMonitor.AcceptTcpClient()
                            ClientMonitor.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)

                            Dim dummy As Integer = 4
                            'Convert alla code into a byte
                            Dim inOptionValues(dummy * 3 - 1) As Byte
                            'Determine whether Is on or off, Value Is 1 Or 0.
                            System.Buffer.BlockCopy(System.BitConverter.GetBytes(CUInt(1)), 0, inOptionValues, 0, dummy)
                            'Detect after Milliseconds KeepAlive packet Is sent.
                            System.Buffer.BlockCopy(System.BitConverter.GetBytes(CUInt(5000)), 0, inOptionValues, dummy, dummy)
                            ' Specify the detection Interval.
                            System.Buffer.BlockCopy(System.BitConverter.GetBytes(CUInt(5000)), 0, inOptionValues, dummy * 2, dummy)
                            ClientMonitor.Client.IOControl(IOControlCode.KeepAliveValues, inOptionValues, Nothing)

                        End If

                        myStream = ClientMonitor.GetStream

                        If myStream.DataAvailable Then

                            Dim buffer(ClientMonitor.ReceiveBufferSize) As Byte

                            Dim BytesRead As Integer = myStream.Read(buffer, 0, ClientMonitor.ReceiveBufferSize)

                            Ris = System.Text.Encoding.ASCII.GetString(buffer, 0, BytesRead)

                            Dbg("FROM Monitor:  " & Ris)

                            ' One thread per read: two commands arriving in the same read reach
                            ' ParseMonitorCommand as a single string.
                            Dim ThreadMon As New Thread(AddressOf ParseMonitorCommand)

                            ThreadMon.Start(Ris)

                        End If

                    End If

                    DoEvents(Me.Dispatcher)

                    System.Threading.Thread.Sleep(100)
                End If

            End While

        Catch ex As System.Threading.ThreadAbortException
            System.Threading.Thread.ResetAbort()

        End Try


    End Sub
    ''' <summary>
    ''' Handles text from the monitor client. ROXY, TEST and TEST2 are matched in any case and
    ''' without a dot; anything else is passed unchanged to OutCommand.
    ''' </summary>
    Private Sub ParseMonitorCommand(ByVal p As Object)
        'lanciato in thread

        Dim MonitorResponse As String = p.ToString

        Try


            ' Only the copy used for matching is upper-cased; the Case Else branch sends the
            ' original text.
            Dim CMD As String = MonitorResponse.ToUpper

            Select Case CMD


                Case "ROXY"
                    Roxy()

                    SendToMonitorClient("ROXY COMPLETATO " & TESTEEE)

                Case "TEST"
                    TESTEEE = "TESTEEE"
                    SendToMonitorClient("TEST RICEVUTO")


                Case "TEST2"
                    SendToMonitorClient("TEST2 RICEVUTO")

                Case Else

                    OutCommand(MonitorResponse, False)


            End Select


        Catch ex As CNCException
            GestisciEccezioneCNC(ex)
        Catch ex As Exception
            RecordGenericException("10) " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Sole writer to the monitor client, used by SendEventMessage, SendMachineStatus and
    ''' lstMessSource. Unlike the other two senders it encodes as UTF-8.
    ''' </summary>
    Private Sub SendToMonitorClient(ByVal message As String)

        If Not ClientMonitor Is Nothing AndAlso ClientMonitor.Connected Then
            Try
                Dim myWriter As NetworkStream = ClientMonitor.GetStream()

                Dim Bytes = System.Text.Encoding.UTF8.GetBytes(message)

                myWriter.Write(Bytes, 0, Bytes.Length)

                Dbg("TO Monitor:  " & message)

            Catch ex As Exception

            End Try
        End If

    End Sub

#End Region

#Region "VDriver"

    ''' <summary>
    ''' Handler for DoDoEvents, so code outside this class can give the window's UI a turn.
    ''' </summary>
    Private Sub DoEv()
        DoEvents(Me.Dispatcher)
    End Sub
    ''' <summary>
    ''' Maps a numeric machine state onto Machine.Status and, for most states, reports it to the
    ''' monitor client as a STATE= line.
    ''' </summary>
    Private Sub StatoMacchinaCambiato(ByVal Stato As Integer)

        DbgF("stato cambiato in..." & Stato.ToString)

        Select Case Stato
            ' Disconnected and Emergency update Machine.Status but send no STATE line.
            Case vbDisconnected
                Machine.Status = VStudioClass.EnumClass.MachineStatus.Disconnected

            Case vbRunning

                Machine.Status = VStudioClass.EnumClass.MachineStatus.Running


                SendMachineStatus(Status.Running)

            Case vbstop

                Machine.Status = VStudioClass.EnumClass.MachineStatus.Stop_


                SendMachineStatus(Status.Stop_)

            Case vbPause

                Machine.Status = VStudioClass.EnumClass.MachineStatus.Pausa


                SendMachineStatus(Status.Pause)

            Case vbIdle

                Machine.Status = VStudioClass.EnumClass.MachineStatus.Idle

                SendMachineStatus(Status.Idle)

            Case vbEmergency

                Machine.Status = VStudioClass.EnumClass.MachineStatus.Emergency


            ' vbPause and vbPauseF set different statuses (Pausa and Pause) yet both report
            ' Status.Pause.
            Case vbPauseF

                Machine.Status = VStudioClass.EnumClass.MachineStatus.Pause

                SendMachineStatus(Status.Pause)

            ' Waiting for confirmation is reported as CriticalStop.
            Case vbWaitforconfirm
                Machine.Status = VStudioClass.EnumClass.MachineStatus.Waiting_for_confirm

                SendMachineStatus(Status.CriticalStop)

            Case vbJogging
                Machine.Status = VStudioClass.EnumClass.MachineStatus.Jogging
                SendMachineStatus(Status.Jogging)

        End Select

    End Sub
    ''' <summary>
    ''' Handles Lav.GraficaBloccaggi and does nothing; per its comment, the clamp handling already
    ''' lives elsewhere.
    ''' </summary>
    Private Sub BloccaggiDaChiudere(ByVal l As Lavorazione, ByVal DaAbbassare As System.Collections.Generic.List(Of Integer), ByVal stazione As VStudioClass.EnumClass.Stazioni) Handles Lav.GraficaBloccaggi

        'non serve gestirlo. dentro open clampdown sta gia tutta la gestione con la barriera aperta.

    End Sub
    ''' <summary>
    ''' Handles generic errors from Lav: records the message plus the end of the stack trace, then
    ''' reports a CriticalStop state.
    ''' </summary>
    Private Sub GestisciEccezione(ByVal l As Lavorazione, ByVal myex As Exception) Handles Lav.EccezioneGenerica

        RecordGenericException("E:" & myex.Message & " " & Microsoft.VisualBasic.Mid(myex.StackTrace, myex.StackTrace.LastIndexOf("\") + 2))

        SendMachineStatus(Status.CriticalStop)

    End Sub
    ''' <summary>
    ''' Reports a CNC error as an Error_ event with a CONFIRM option and a CriticalStop state,
    ''' unless the Stopped flag is up.
    ''' </summary>
    Private Sub GestisciEccezioneCNC(ByVal myex As CNCException)

        ' RemoteStop raises Stopped when it interrupts a cut. The next CNC error, which that
        ' interruption can cause, is then only logged and the flag is lowered, so a user stop does
        ' not show as a critical error.
        If Stopped = False Then
            Machine.LastMessageType = VStudioClass.EnumClass.LastMesageTypeSent.CriticalStop
            ' LastMessageType is set first, so a CONFIRM from the monitor leads RemoteConfirm to
            ' RemoteResetEmergency.
            SendEventMessage(EventTypes.Error_, myex.Description & "#" & myex.Message, 0, "CONFIRM")

            SendMachineStatus(Status.CriticalStop)
        Else
            DbgF(Now.ToShortDateString & "-" & Now.ToShortTimeString & "  stopped...")
            Stopped = False
        End If


    End Sub

    ''' <summary>
    ''' Forwards Lav's miscellaneous text as an Info event with no options.
    ''' </summary>
    Private Sub ShowMessVarie(ByVal l As Lavorazione, ByVal m As String) Handles Lav.MessVarie
        SendEventMessage(EventTypes.Info, m, 0, "")
    End Sub
    ''' <summary>
    ''' Vacuum wait message: offers only CONFIRM, which RemoteConfirm turns into RemoteStart.
    ''' </summary>
    Private Sub MessAttesaVuoto(ByVal l As Lavorazione) Handles Lav.MessaggioAttesaVuoto
        Machine.LastMessageType = VStudioClass.EnumClass.LastMesageTypeSent.Vacuum

        SendEventMessage(EventTypes.Info, "*Waiting for Vacuum", 0, "CONFIRM")

    End Sub
    ''' <summary>
    ''' Vacuum needed: offers CONFIRM and IGNORE. IGNORE goes through RemoteIgnore, which sets
    ''' VacuumOFF and restarts.
    ''' </summary>
    Private Sub MessVuoto(ByVal l As Lavorazione) Handles Lav.MessaggioVuoto
        Machine.LastMessageType = VStudioClass.EnumClass.LastMesageTypeSent.IgnoreVacuum
        SendEventMessage(EventTypes.Info, "*Vacuum Needed", 0, "CONFIRM;IGNORE")

    End Sub
    ''' <summary>
    ''' A CONFIRM for this message sets Lav.AspiratoreOK through RemoteAspiratoreOK.
    ''' </summary>
    Private Sub VisualizzaMessaggioAspiratore(ByVal l As Lavorazione) Handles Lav.MessaggioAspiratore
        Machine.LastMessageType = VStudioClass.EnumClass.LastMesageTypeSent.AspiratoreOK

        SendEventMessage(EventTypes.Info, "*Aspirator Needed", 0, "CONFIRM")

    End Sub
    ''' <summary>
    ''' Turns a job message from Lav into monitor output according to its Type; types without a Case
    ''' send nothing.
    ''' </summary>
    Private Sub showMessageLav(ByVal l As Lavorazione, ByVal m As MessaggioLavorazione) Handles Lav.VisualizzaMessaggioLavorazione

        Select Case m.Type

            ' Types 2 and 7 pause with a CONFIRM option; the FPPause marker makes a later CONFIRM
            ' call RemoteStart.
            Case 2, 7

                Machine.LastMessageType = VStudioClass.EnumClass.LastMesageTypeSent.FPPause

                'Messaggio di fine ottimizzazione scheletro o default
                SendEventMessage(EventTypes.Info, m.lblMessVarie_C, 0, "CONFIRM")

                SendMachineStatus(Status.Pause)

            ' Types 3 and 4 are handed back to Lav.ShowToolMessage with a clone of the head
            ' configuration, so Lav works on its own copy.
            Case 3, 4

                Lav.ShowToolMessage(m.hc.clone, True)

            ' Type 8 shows the text without options and reports Running.
            Case 8

                SendEventMessage(EventTypes.Info, m.lblMessVarie_C, 0, "")

                SendMachineStatus(Status.Running)

        End Select

    End Sub

    ''' <summary>
    ''' Sends the head set-up that Lav asks for as one INSTALL_TOOL line on the monitor socket.
    ''' </summary>
    Private Sub lstMessSource(ByVal l As Lavorazione, ByVal hconf As HeadsConfig) Handles Lav.SetlstMessSource

        Dim stringa As String = ""

        For i As Integer = 0 To hconf.HeadsConfiguration.Count - 1
            Dim cnf As HeadConfig = hconf.HeadsConfiguration(i)
            Dim SingleAccCode As String
            ' An empty accessory code is sent as NONE.
            If cnf.AccessoryToolCode <> "" Then
                SingleAccCode = cnf.AccessoryToolCode
            Else
                SingleAccCode = "NONE"
            End If
            ' Only the first head carries the "INSTALL_TOOL=" prefix; each later head is added
            ' after ";". For example: "INSTALL_TOOL=1,T1,3,NONE,2;2,T2,0,A1,0".
            If i = 0 Then
                stringa = "INSTALL_TOOL=" & cnf.HeadNumber & "," & cnf.ToolCode & "," & cnf.HeadKnobPosition & "," & SingleAccCode & "," & cnf.BladeKnobPosition
            Else
                stringa = stringa & ";" & cnf.HeadNumber & "," & cnf.ToolCode & "," & cnf.HeadKnobPosition & "," & SingleAccCode & "," & cnf.BladeKnobPosition
            End If
        Next

        stringa = stringa

        ' Marks ChangeSources, so the CONFIRM that follows resumes the job through RemoteStart.
        Machine.LastMessageType = VStudioClass.EnumClass.LastMesageTypeSent.ChangeSources

        SendToMonitorClient(stringa)

    End Sub

    ''' <summary>
    ''' Sends the HPGL prompt that FLUSH held back, but only while ActiveFlushCommand is set;
    ''' RemoteStop calls it and then clears the flag.
    ''' </summary>
    Private Sub FlushCommandResponse(ByVal l As Lavorazione) Handles Lav.PromptFlushCommand

        If ActiveFlushCommand Then
            SendToHPGLClient(vbCrLf & ">")
        End If

    End Sub

    ''' <summary>
    ''' Lav's end-of-job signal runs the full RemoteStop sequence.
    ''' </summary>
    Private Sub EndSub(ByVal l As Lavorazione, ByVal v As Boolean) Handles Lav.CallEndSub

        RemoteStop()

    End Sub

    Private Sub RemoteRoxy()
        Roxy()
    End Sub
    ''' <summary>
    ''' Pause only while a job runs: sends Chr(2) to the CNC, sets Machine.Pause and records the
    ''' Pausa status.
    ''' </summary>
    Private Sub RemotePause()

        DoEvents(Me.Dispatcher)

        If LavorazioneON = True Then

            OutCommand(Chr(2), False)

            Machine.Pause = True

            StatoMacchina(VStudioClass.EnumClass.MachineStatus.Pausa)

        End If

    End Sub
    ''' <summary>
    ''' Resumes a paused job or starts a prepared one. Event messages are cleared only when not
    ''' resuming from a pause.
    ''' </summary>
    Private Sub RemoteStart()

        If Not Machine.Pause Then
            ClearEventMessages()
        End If

        DoEvents(Me.Dispatcher)


        ' Does nothing unless a job is active and at least one of the left and right pass lists
        ' holds entries.
        If LavorazioneON = True AndAlso Not (ListaPassLeft.Count = 0 And ListaPassRight.Count = 0) Then

            ' Resuming from a pause sends Chr(3), waits 400 ms and clears the flag; otherwise it
            ' raises StartSoftware.
            If Machine.Pause Then
                OutCommand(Chr(3), False)
                Thread.Sleep(400)
                Machine.Pause = False
            Else
                ' StartSoftware is only raised here; whatever reads it decides when the job
                ' proceeds.
                StartSoftware = True
            End If

            ' Any pause pending for the end of the current piece is cancelled.
            PausaFinePezzo = False

        End If

    End Sub
    ''' <summary>
    ''' Stops a running job and returns the machine to a rest state. It releases pause, clears
    ''' remembered settings, lifts blades and heads, opens the clamps of the active station, parks
    ''' (unless CicloAuto.FLG exists), reports Idle and clears messages. Only CNCException is caught
    ''' here; other errors reach the caller.
    ''' </summary>
    Private Sub RemoteStop()

        DoEvents(Me.Dispatcher)

        ' Checked even with no job running, so a FLUSH in progress during RoxyInCorso is cancelled
        ' (see RunEncapsulatedCommand).
        If RoxyInCorso Then ResetDuringAutomaticRoxy = True

        If LavorazioneON = True Then

            ' Cleared first, so a second RESET arriving while this sequence runs skips straight to
            ' the end.
            LavorazioneON = False

            Try

                RemoveFixedToolAccessory()

                'Se gli segnalo la barriera allora lo pause dopo lo finisco
                VerificaPausaDaBarriere()

                ' A paused CNC is released with Chr(3) and given 400 ms before the reset commands
                ' follow.
                If Machine.Pause Then
                    OutCommand(Chr(3), False)
                    Thread.Sleep(400)
                End If

                Machine.Pause = False
                PausaFinePezzo = False

                ' A FLUSH still waiting for its answer gets its prompt now, and the flag is
                ' cleared so no second prompt follows.
                If ActiveFlushCommand Then
                    FlushCommandResponse(Nothing)
                    ActiveFlushCommand = False
                End If

                ' With VSettings.MessaggiRidotti on, the last tool and knob positions are kept;
                ' otherwise they are reset to -100.
                If Not VSettings.MessaggiRidotti Then

                    Machine.lastTool = ""
                    Machine.lastBladePosition1 = -100
                    Machine.lastBladePosition2 = -100
                    Machine.lastHeadPosition1 = -100
                    Machine.lastHeadPosition2 = -100


                End If

                ' Speed, accessory and Last94 are reset on every stop, whatever the settings.
                Machine.lastSpeed = -100
                Machine.lastAcc = ""
                Last94 = 0


                ' For TAB2012 PLCs stopped mid-cut, M49 and Chr(2) are sent first and given 500
                ' ms, as the inline comments describe.
                If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.TAB2012 And FaseDiTaglio Then
                    'Comando per far scendere la lama 
                    OutCommand("M49", False)
                    'comando per far scendere la testa. Rimarrà giù fino a che il driver non mi (finta vac) manderà l'S dello SMART
                    OutCommand(Chr(2), False)
                    Thread.Sleep(500)
                End If

                'Riporto tutto a default
                OutCommand(Chr(16), False)
                OutCommand("&2", False)
                OutCommand(Chr(3), False)
                Thread.Sleep(400)
                OutCommand("M37", False)

                PausaBarriereOFF()

                If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.TAB2012 Then
                    OutCommand("@202#0", False)
                End If


                OutCommand("M18", False)

                ' Opens the clamps of whichever station is active; any value other than Station_1
                ' is treated as Station_2.
                If StazioneAttiva = VStudioClass.EnumClass.Stazioni.Station_1 Then
                    Bloccaggio(VStudioClass.EnumClass.Bloccaggi.Apri, VStudioClass.EnumClass.Stazioni.Station_1, False)
                Else
                    Bloccaggio(VStudioClass.EnumClass.Bloccaggi.Apri, VStudioClass.EnumClass.Stazioni.Station_2, False)
                End If


                ' On two-station machines, T15 is sent and completed before "&2" is sent again.
                If Machine.Stations = 2 Then

                    OutCommand("T15", False)

                    AttendiFineIstruzioni()

                    OutCommand("&2", False)

                End If

                AutoStart = 0
                AutoStartPezzi = 0
                AutoStartDone = 0

                ' Motorised knobs are driven to V0 and U0 and the move is completed before the
                ' heads are raised.
                If Machine.PomelloneMotorizzato Then
                    OutCommand("G0 V0", False)
                    OutCommand("G0 U0", False)
                    AttendiFineIstruzioni()
                End If

                AlzaLama(0, 1)

                AlzaTesta()

                ' On two-head machines with an independent Z for head 2, the head is raised again
                ' between M39 and M38.
                If Machine.HeadsNumber = 2 And Machine.RoxyZIndipendenteTesta2 Then

                    OutCommand("M39", False)
                    AlzaTesta()
                    OutCommand("M38", False)

                End If


                'effettua il roxy sugli extra tool NO TAN
                If Not Machine.ExtraNoTanToolcodes.Count = 0 Then
                    ' Every extra tool listed in ExtraNoTanToolcodes has its blade and head raised
                    ' by index.
                    For i As Integer = 0 To Machine.ExtraNoTanToolcodes.Count - 1
                        AlzaLamaExtraTool(i)
                        AlzaTestaExtraTool(i)
                    Next
                End If


                ' Runs only when both BILAMA values differ from -100. TAB2012 PLCs get G267 with
                ' L0; others get G67.
                If Not Machine.BILAMA_1_ABBASSA_LAMA_1 = -100 And Not Machine.BILAMA_1_ABBASSA_LAMA_2 = -100 Then
                    If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.TAB2012 Then
                        OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & " L0", False)
                        OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & " L0", False)
                    Else
                        OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString, False)
                        OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString, False)
                    End If
                End If

                If Not PreviousTool Is Nothing AndAlso PreviousTool.ComandoSpegnimento <> "" Then
                    OutCommand(PreviousTool.ComandoSpegnimento, False)
                End If


                ' Speed, acceleration and park move are skipped while CicloAuto.FLG exists in the
                ' settings folder.
                If Not IO.File.Exists(PathSettings & "\CicloAuto.FLG") Then

                    Accelerazione(VStudioClass.EnumClass.Accelerazioni.G0)

                    SetVelocità(VStudioClass.EnumClass.Velocità.G0)

                    GoToParkPosition()

                End If


                If Machine.HeadsNumber = 2 Then
                    AbbassaGruppoTeste()
                End If

                ' Two-station machines get T12 and T13; TAB2012 PLCs also get "}" and then T19 or
                ' T20 for the active station.
                If Machine.Stations = 2 Then

                    OutCommand("T12", False)
                    OutCommand("T13", False)

                    If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.TAB2012 Then
                        OutCommand("}", True)
                    End If

                    If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.TAB2012 Then
                        If StazioneAttiva = VStudioClass.EnumClass.Stazioni.Station_1 Then
                            OutCommand("T19", False)
                        Else
                            OutCommand("T20", False)

                        End If
                    End If

                End If


                ' Set only when a cut was interrupted, so GestisciEccezioneCNC stays silent for
                ' the next CNC error it causes.
                If FaseDiTaglio Then Stopped = True


                FaseDiTaglio = False

                ClearEventMessages()

                StatoMacchina(VStudioClass.EnumClass.MachineStatus.Idle)

            Catch ex As CNCException

            End Try

        End If

    End Sub
    ''' <summary>
    ''' Requests a pause at the end of the current piece; TAB2012 PLCs also receive Chr(6).
    ''' </summary>
    Private Sub RemotePauseFP()

        PausaFinePezzo = True

        If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.TAB2012 Then

            OutCommand(Chr(6), False)

        End If

    End Sub
    Private Sub RemoteTOLeft()


    End Sub
    Private Sub RemoteToRight()

    End Sub
    Private Sub RemoteToTop()


    End Sub
    Private Sub RemoteToBottom()

    End Sub
    Private Sub RemoteClamps()

    End Sub
    Private Sub RemoteClampsON_OFF(ByVal Stato As Boolean)


    End Sub
    Private Sub RemoteSliderChanged(ByVal Value As Integer)

    End Sub
    Private Sub RemoteBladeChange()

    End Sub
    Private Sub RemoteHeadChange()


    End Sub
    Private Sub RemoteVacuum()

    End Sub

    ''' <summary>
    ''' Resets the CNC emergency and, on success, sets Idle and clears the monitor's messages.
    ''' Errors are reported instead of thrown.
    ''' </summary>
    Private Sub RemoteResetEmergency()

        Try
            ResetCNCEmergency()
            Machine.Status = VStudioClass.EnumClass.MachineStatus.Idle
            ClearEventMessages()

        Catch ex As CNCException
            GestisciEccezioneCNC(ex)
        Catch ex As Exception
            RecordGenericException("12) " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Sets VacuumOFF, then resumes through RemoteStart.
    ''' </summary>
    Private Sub RemoteIgnoreVacuum()


        VacuumOFF = True


        RemoteStart()

    End Sub
    ''' <summary>
    ''' Sets AspiratoreOK on Lav, which must not be Nothing here, then clears the messages.
    ''' </summary>
    Private Sub RemoteAspiratoreOK()

        Lav.AspiratoreOK = True
        ClearEventMessages()

    End Sub

    ''' <summary>
    ''' Acts on CONFIRM according to the last message sent. Restarting cases call RemoteStart, a
    ''' critical stop resets the emergency, and the aspirator case acknowledges through Lav. With
    ''' None, or an unlisted type, nothing happens.
    ''' </summary>
    Private Sub RemoteConfirm()

        Select Case Machine.LastMessageType

            Case VStudioClass.EnumClass.LastMesageTypeSent.ChangeSources
                RemoteStart()
                ClearEventMessages()
            Case VStudioClass.EnumClass.LastMesageTypeSent.CriticalStop

                RemoteResetEmergency()

            Case VStudioClass.EnumClass.LastMesageTypeSent.FPPause
                RemoteStart()
                ClearEventMessages()

            Case VStudioClass.EnumClass.LastMesageTypeSent.IgnoreVacuum

                RemoteStart()
                ClearEventMessages()

            Case VStudioClass.EnumClass.LastMesageTypeSent.AspiratoreOK

                RemoteAspiratoreOK()
                ClearEventMessages()

            Case VStudioClass.EnumClass.LastMesageTypeSent.Vacuum

                RemoteStart()
                ClearEventMessages()


        End Select

    End Sub
    ''' <summary>
    ''' IGNORE clears the messages and always takes the ignore-vacuum path, whatever message was
    ''' last sent.
    ''' </summary>
    Private Sub RemoteIgnore()

        ClearEventMessages()
        RemoteIgnoreVacuum()

    End Sub
    Private Sub RemoteResume()

    End Sub

    ''' <summary>
    ''' Builds one "EVENT=type,text,id[,options]." line ending in CRLF and sends it to the monitor
    ''' client.
    ''' </summary>
    Private Sub SendEventMessage(ByVal EType As String, ByVal mess As String, ByVal Id As Long, Optional ByVal Feedback As String = "")

        ' Commas separate the fields, so they are removed from the text. For example, "Stop, check
        ' blade" becomes "Stop check blade".
        mess = mess.Replace(",", "")

        ' Options such as "CONFIRM;IGNORE" form a fourth field only when given; without them the
        ' line ends after the id.
        If Feedback <> "" Then Feedback = "," & Feedback

        ' For example, an id of 0 with CONFIRM gives "EVENT=<type>,*Waiting for Vacuum,0,CONFIRM."
        ' followed by CRLF.
        Dim Response As String = "EVENT=" & EType & "," & mess & "," & Id.ToString.Trim & Feedback & "." & vbCrLf

        SendToMonitorClient(Response)

    End Sub

    ''' <summary>
    ''' Sends "STATE=&lt;status&gt;." followed by CRLF to the monitor client.
    ''' </summary>
    Private Sub SendMachineStatus(ByVal Sta As String)

        Dim Response As String = "STATE=" & Sta & "." & vbCrLf

        SendToMonitorClient(Response)

    End Sub


    ''' <summary>
    ''' Resets LastMessageType to None, so a later CONFIRM does nothing, and sends a Warning event
    ''' whose text is just "_".
    ''' </summary>
    Private Sub ClearEventMessages()

        Machine.LastMessageType = VStudioClass.EnumClass.LastMesageTypeSent.None

        SendEventMessage(EventTypes.Warning, "_", 0)

    End Sub

#End Region

    ''' <summary>
    ''' Only in Debug_Mode: trims a message to its first 150 characters plus "...", appends it with
    ''' date and time to VDriver_Debug.txt, and queues it for the on-screen list.
    ''' </summary>
    Private Sub Dbg(ByVal message As String)

        If TcpServeConf.Debug_Mode Then

            Dim mess As String
            ' For example, a 200-character message is stored as 153 characters: 150 plus "...".
            If message.Length > 150 Then
                mess = message.Substring(0, 150) & "..."
            Else
                mess = message
            End If

            Try
                File.AppendAllText(My.Application.Info.DirectoryPath & "\VDriver_Debug.txt", Now.ToShortDateString & " " & Now.ToLongTimeString & " : " & mess & vbCrLf)
            Catch ex As Exception

            End Try

            ' The queued copy is shown by tmrDebugTick on the UI thread, since Dbg is called from
            ' worker threads.
            dbgstring.Add(mess)

        End If

    End Sub
    ''' <summary>
    ''' Runs on the UI thread: moves queued debug lines into lstDebug and shows the exceptions icon
    ''' while the Exceptions text is not empty.
    ''' </summary>
    Private Sub tmrDebugTick()

        Dim ItemToAdd As New List(Of String)

        ' The queue is copied and then emptied so lstDebug is filled from the copy.
        ItemToAdd.InsertRange(0, dbgstring)

        dbgstring.Clear()

        If ItemToAdd.Count > 0 Then

            For i = 0 To ItemToAdd.Count - 1
                ' Each line is inserted at the top, so within a batch the last queued line ends up
                ' first and the list reads newest first.
                lstDebug.Items.Insert(0, ItemToAdd(i))

            Next

            ItemToAdd.Clear()

        End If

        If Not Exceptions = "" Then
            imgExceptions.Visibility = Windows.Visibility.Visible
        Else
            imgExceptions.Visibility = Windows.Visibility.Hidden
        End If

    End Sub
    ''' <summary>
    ''' Test button, shown only under a debugger: imports a fixed HPGL file and cuts it the same way
    ''' a FLUSH does.
    ''' </summary>
    Private Sub cmdTest_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdTest.Click

        Dim HPGLCode As String = System.IO.File.ReadAllText("c:\selnovel\HPGLViscom.TXT")

        MyPassP = SummaHPGLImport(HPGLCode)

        StartCut()

    End Sub
    ''' <summary>
    ''' Opens the exceptions window from the warning icon that tmrDebugTick shows.
    ''' </summary>
    Private Sub imgExceptions_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgExceptions.MouseLeftButtonDown

        Dim frm As New frmExceptions
        frm.Open()

    End Sub
    ''' <summary>
    ''' Applies the indicator colours and the cutting-thread image visibility that the worker
    ''' threads store in shared fields.
    ''' </summary>
    Private Sub tmrListeningTick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ellRed.Fill = New SolidColorBrush(ellRedFillColor)
        ellYellow.Fill = New SolidColorBrush(ellYellowFillColor)
        ellgreen.Fill = New SolidColorBrush(ellGreenFillColor)
        imgCuttingTh.Visibility = imgCuttinThVisibility

        DoEvents(Me.Dispatcher)

    End Sub

    ''' <summary>
    ''' On closing, if _parmodified.dat reads "1", creates a backup while the machine is connected
    ''' and bit &amp;H10000 of a TxCnc("") result is clear, then writes "0" back. If the file is
    ''' missing, ReadAllText throws before any of this runs.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        If File.ReadAllText(PathSettings & "\_parmodified.dat") = "1" Then
            If Machine.Connected Then
                ' TxCnc is called with an empty command only so its returned flags can be tested.
                If (TxCnc("", New StringBuilder(200)) And &H10000) = 0 Then

                    Try
                        Dim ret As Integer = VStudioClassFW4.SincroBackup.CreateBackup(VSettings.BackupMode, LeggiMatricola, PathSettings)
                        ' A CreateBackup result other than -1 is shown as an error only when
                        ' BackupAlertMessage is on.
                        If ret <> -1 And VSettings.BackupAlertMessage Then
                            MsgBox("Create Backup Erroe, code:" & ret, MsgBoxStyle.Critical)

                        End If
                    Catch ex As Exception
                        MsgBox(ex.StackTrace, MsgBoxStyle.OkOnly)
                    End Try

                End If
            End If

            ' "0" is written whenever the flag was "1", even when no backup was made, so the
            ' backup is tried at most once per change.
            File.WriteAllText(PathSettings & "\_parmodified.dat", "0")

        End If

    End Sub

End Class
