' Partial MainWindow for the settings program: on load it sets up the settings folder, runs as a
' single instance, checks the folder structure, requires a login, connects to the PLC, reloads the
' settings files and fills every page; on close it runs an automatic backup. PathSettings is set
' first and every later step reads from it, so the order matters. The PLC sync runs before the
' settings files are read again, so the pages show the synced values.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports VStudioClass

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Built from the application folder, not PathSettings; MainWindow_Loaded replaces it once the
    ''' connection step has run.
    ''' </summary>
    Private MySettings As Setting = New Setting(My.Application.Info.DirectoryPath & "\settings\settings.xml")
    Private listaMatCode As New List(Of MatCode)
    Private ListaMats As New List(Of DefaultSizes)
    ''' <summary>
    ''' Starts as an empty instance, so it is not Nothing before anything is selected.
    ''' </summary>
    Private MatSel As New DefaultSizes
    Private ListaOpen As New List(Of DefaultSizes)
    Private OpenSel As New DefaultSizes
    
    Private listaDetTools As New List(Of ToolsDetail)
    Private CurrentMachine As New MachineModel(True)
    Private lstMach As New List(Of MachineModel)

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Start of the program: paths, single instance, structure check, login, connection with the
    ''' PLC sync and the ISO command file, then the fill of every page.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If System.Diagnostics.Debugger.IsAttached Then
                ' Under the debugger the folder is three levels above the executable's folder:
                ' C:\src\proj\bin\Debug gives C:\src, then C:\src\VirtualApplicationPath.
                PathSettings = IO.Directory.GetParent(IO.Directory.GetParent(IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
                PathSettings += "\VirtualApplicationPath"
            Else
                PathSettings = My.Application.Info.DirectoryPath
            End If

            Dim instanza As Process = Process.GetCurrentProcess()
            ' If another process has the same name, that window is brought forward and this
            ' process ends at once.
            If Process.GetProcessesByName(instanza.ProcessName).Length > 1 Then
                For Each isa As Process In Process.GetProcessesByName(instanza.ProcessName)
                    If isa.Id <> instanza.Id Then
                        AppActivate(isa.Id)
                        End
                    End If
                Next
            End If

            ' A failed structure check always ends the program after the restore dialog closes,
            ' whatever the dialog did.
            If Not (BackupFiles.CheckFilesStructure(PathSettings)) Then
                Dim App As New frmRestoreFromMirror
                App.ShowDialog()
                End
            End If

            ParametriMacchina.frmS = Me

            Dim frmLogIn As New LogIn
            frmLogIn.ShowDialog()
            ' LogIn closes itself only on a valid user (its Exit ends the program): closing the
            ' dialog any other way leaves no user and ends the program too.
            If Sicurezza.utente.UserName Is Nothing Then End

            ' The wait cursor is set and the dispatcher pumped so the cursor shows before the
            ' connection blocks the UI thread.
            Me.Cursor = Cursors.Wait
            DoEvents(Me.Dispatcher)
            Connessione()
            ' The PLC sync and the ISO commands run only for result 1; results 0 and 2 skip them
            ' and go on with the files on disk.
            If RisultatoConnessione = 1 Then
                AggiornaParametriMacchinaDaPLC()
                EseguiFileComandiISO()
                VelocitàMaxG0 = LeggiVelocitàMassimaXY()
            End If
            Select Case RisultatoConnessione
                Case 0
                    ' The last status bar item shows the connection state; any result other than
                    ' 0, 1 or 2 leaves its text unchanged.
                    CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Content = "DISCONNECTED"
                    CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Foreground = New SolidColorBrush(Colors.Red)
                Case 1
                    CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Content = "CONNECTED"
                    CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Foreground = New SolidColorBrush(Colors.Green)
                Case 2
                    CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Content = "BATCH MODE"
                    CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Foreground = New SolidColorBrush(Colors.LightBlue)
            End Select

            ' The sync may have rewritten the settings files: they are read again here.
            MySettings = New Setting(PathSettings & "\settings\settings.xml")
            ' Unlike the settings objects that follow, this one is built only when it is still
            ' Nothing, so an existing instance is kept.
            If MyCrSettings Is Nothing Then MyCrSettings = New CropMarkSettings(PathSettings + "\settings\cropmark.xml")
            MyEBSettings = New VStudioClass.EBSettings(PathSettings & "\settings\EBSettings.xml")
            MyICSettings = New VStudioClass.ICSettings(PathSettings & "\settings\ICSettings.xml")
            lstToolCorrections = ToolCorrections.LoadFromFile(PathSettings & "\settings\ToolCorrections.xml")
            lstToolAccessories = ToolAccessories.LoadFromFile(PathSettings & "\settings\ToolAccessories.xml")
            ' FindResource throws if a style key is missing, which ends the load through the Catch
            ' below.
            ConnectToolAccColumnStyles(FindResource("ToolAccEditStyle"), FindResource("ToolAccDeleteStyle"), FindResource("ToolAccAdvancedStyle"))

            CaricaTema()
            CaricaSettingsTextBox()
            ' Tool filters of the corrections and accessories grids (index 0 = All).
            For Each t As Tools In ParametriMacchina.listaTools
                cboToolCode.Items.Add(t.ToolCode)
                cboToolCodeA.Items.Add(New ComboBoxItem With {.Content = t.ToolCode})
            Next
            LoadMachineParam()
            PopolaGrigliaTools()
            LoadDefMatInGridFromFile()
            LoadDefOpenInGridFromFile()
            AggiornaInterfacciaEBSettings()
            AggiornaInterfacciaICSettings()
            AggiornaInterfacciaCRSettings()
            PopolaGrigliaToolCorrections()
            PopolaGrigliaToolAccessories()
            CaricaUtenti()

            ' Velocità G0 of the selected machine model (saved back by SalvaVelocitàG0).
            Dim macchina As New MachineModel(True)
            updSpeedG0.Text = macchina.Velocità_G0
            updSpeedG0Park.Text = macchina.Velocità_G0_Park

            ' Until a backup mode is saved only the backup settings can be used (cmdSaveSettings
            ' enables the rest).
            If Me.MySettings.BackupMode = EnumClass.BackupMode.None Then
                Me.trvPreferences.IsEnabled = False
                Me.TabItemMachineSettings.IsEnabled = False
                Me.TabItemUser.IsEnabled = False
                Me.grpLanguagesEMeasurement.IsEnabled = False
                Me.grpPos.IsEnabled = False
                Me.cmdSaveExit.IsEnabled = False
            End If

            Lingua.GeneraFileLingua(Me, Me.Title)
            Lingua.ImpostaLingua(Me, Me.Title)
        Catch ex As Exception
            ' Any exception skips the remaining fill steps and leaves the window open with only
            ' the pages filled so far.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
        ' Outside the Try, so the wait cursor is cleared after a failure as well.
        Me.Cursor = Nothing
    End Sub
    
    Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        
        Try
            ' When the window is activated while minimized it is restored as maximized; errors
            ' here are ignored.
            If Me.WindowState = WindowState.Minimized Then
                DoEvents(Me.Dispatcher)
                Me.WindowState = WindowState.Maximized
                Me.Activate()
                DoEvents(Me.Dispatcher)
            End If
        Catch ex As Exception
            
        End Try
        
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' When AutoBackupFile returns False, the process ends on the spot instead of finishing the
        ' normal close.
        If Not BackupFiles.AutoBackupFile(PathSettings) Then
            End
        End If

        
    End Sub

   
End Class
