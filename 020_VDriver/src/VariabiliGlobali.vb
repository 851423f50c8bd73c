' Holds the process-wide state that the main window and the server threads share. There are three
' TCP channels, HPGL, Control and Monitor. Each has a listener, a current client, a status flag, a
' list of connected clients, and its own server and listening threads. Incoming HPGL text is
' gathered in HPGLBuffer, and the LED colour fields hold the light states shown in the UI. The vb
' status constants copy EnumClass.MachineStatus values so that status codes can be compared as
' Integers.
Imports System.Collections.Generic
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Media
Imports VStudioClass

Module VariabiliGlobali
    Public frmI As MainWindow

    ''' <summary>
    ''' Each of the three channels repeats this pattern. Its status flag starts as False, and its
    ''' client list is created empty.
    ''' </summary>
    Public ServerHPGL As TcpListener
    Public ClientHPGL As TcpClient
    Public ServerHPGLStatus As Boolean = False
    ''' <summary>
    ''' List(Of TcpClient) does no locking of its own, so threads that share it must coordinate
    ''' their access.
    ''' </summary>
    Public ClientsHPGL As New List(Of TcpClient)

    Public ServerControl As TcpListener
    Public ClientControl As TcpClient
    Public ServerControlStatus As Boolean = False
    Public ClientsControl As New List(Of TcpClient)

    Public ServerMonitor As TcpListener
    Public ClientMonitor As TcpClient
    Public ServerMonitorStatus As Boolean = False
    Public ClientsMonitor As New List(Of TcpClient)

    Public TcpServeConf As TCPServerConfig
    Public ServerHPGLThread As System.Threading.Thread
    Public ServerControlThread As System.Threading.Thread
    Public ServerMonitorThread As System.Threading.Thread
    Public ListeningControlThread As System.Threading.Thread
    Public ListeningHPGLThread As System.Threading.Thread
    Public ListeningMonitorThread As System.Threading.Thread
    Public CuttingThread As System.Threading.Thread

    Public MaterialThickness As Double

    Public HPGLBuffer As String
    Public ActiveFlushCommand As Boolean
    Public ResetDuringAutomaticRoxy As Boolean

    Public sapp As String
    Public Exceptions As String

    'Variabili per collegmento esterno/variabili visualizzate nella LedImage delle luci
    Public ellRedFillColor As System.Windows.Media.Color = Colors.LightGray 'rosso=errore
    Public ellGreenFillColor As System.Windows.Media.Color = Colors.LightGray 'verde = in taglio
    Public ellYellowFillColor As System.Windows.Media.Color = Colors.LightGray 'giallo =pronta
    Public imgCuttinThVisibility As System.Windows.Visibility = Visibility.Hidden

    'Stati ricevuti da LavorazioneShared.MachineStatusChanged (valori di EnumClass.MachineStatus)
    Public Const vbDisconnected As Integer = EnumClass.MachineStatus.Disconnected
    Public Const vbRunning As Integer = EnumClass.MachineStatus.Running
    Public Const vbstop As Integer = EnumClass.MachineStatus.Stop_
    Public Const vbPause As Integer = EnumClass.MachineStatus.Pausa
    Public Const vbIdle As Integer = EnumClass.MachineStatus.Idle
    Public Const vbEmergency As Integer = EnumClass.MachineStatus.Emergency
    Public Const vbPauseF As Integer = EnumClass.MachineStatus.PausaDaBarriere
    Public Const vbWaitforconfirm As Integer = EnumClass.MachineStatus.Waiting_for_confirm
    Public Const vbJogging As Integer = EnumClass.MachineStatus.Jogging


End Module
