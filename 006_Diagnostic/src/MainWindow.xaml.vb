' Builds the diagnostic window that reports the installed software, the connected machine, the
' controller's versions, its I/O, its usage counters and the license dongle. Window_Loaded drives
' everything in a fixed order. It enforces a single instance, resolves the settings folder and
' loads settings and theme. It then connects, reads the machine data and only after that the
' versions and firmware. The window shares its state with code outside it through members such as
' PathSettings, MySettings, RisultatoConnessione, ControlloBy, macchina and frmS. Under the
' BELDENO control, versioniBeldeno must be filled before LeggiVersioni and LeggiFirmware index
' into it. Option Compare Text makes every string = and Select Case in this file case-insensitive.
Option Compare Text

Imports VStudioClass
Imports VStudioWDLL
Imports VStudioWDLL.VstudioWDll


Imports Ionic.Zip
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Text
Imports dorvoNix.beldenoISOClass
Imports System.Management
Imports System.Data.Common
Imports System.Windows.Threading
Imports System.Security.Cryptography
Imports System.Xml
Imports System.ComponentModel
Imports System.Xml.Linq


Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

#Region " Variabili Form "

    ''' <summary>
    ''' Set to True only as the last step of a Window_Loaded run that throws nothing. Any exception
    ''' caught by its outer Catch leaves it False.
    ''' </summary>
    Dim Initialized As Boolean = False

    ''' <summary>
    ''' Its interval and Tick handler are assigned in Window_Loaded.
    ''' </summary>
    Dim tmrMachineStatus As New System.Windows.Threading.DispatcherTimer

    'var per versioni beldeno
    Dim versioniBeldeno As String()

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmDiagnostic_IsStylusCapturedChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Utility.CloseCnc()
    End Sub

#Region " Finestra "

    ''' <summary>
    ''' Each step below feeds the next. Settings must exist before the theme and connection, and the
    ''' connection result gates machine data, versions, I/O and statistics. Any exception not
    ''' handled by an inner Try skips every remaining step.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try


            ' TimeSpan ticks are 100 ns, so 20,000,000 ticks is a 2-second interval.
            tmrMachineStatus.Interval = New TimeSpan(20000000)
            AddHandler tmrMachineStatus.Tick, AddressOf timerTick


            Dim instanza As Process = Process.GetCurrentProcess()

            ' When another process with this executable's name is running, it is brought to the
            ' foreground and this instance ends immediately through End.
            If Process.GetProcessesByName(instanza.ProcessName).Length > 1 Then
                For Each isa As Process In Process.GetProcessesByName(instanza.ProcessName)
                    If isa.Id <> instanza.Id Then
                        AppActivate(isa.Id)
                        End
                    End If
                Next

            End If

            ' Startup is refused while a process with this name is running.
            If Process.GetProcessesByName("FutureMatDesigner").Length > 0 Then
                MsgBox("Close Future Mat Designer", MsgBoxStyle.Exclamation)
                End
            End If

            ' The wait cursor is set first, and DoEvents lets the dispatcher draw it before the
            ' blocking work that follows.
            Me.Cursor = Cursors.Wait
            DoEvents(Me.Dispatcher)


            ' Under the debugger, settings come from three folder levels above the executable. For
            ' example, C:\a\b\c\d yields C:\a\VirtualApplicationPath.
            If System.Diagnostics.Debugger.IsAttached Then
                PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
                PathSettings += "\VirtualApplicationPath"
            Else
                PathSettings = My.Application.Info.DirectoryPath
            End If

            ' A failed structure check opens the restore dialog modally, and the program then ends
            ' whatever the dialog's outcome.
            If Not (BackupFiles.CheckFilesStructure(PathSettings)) Then
                Dim App As New frmRestoreFromMirror
                App.ShowDialog()
                End
            End If

            txtExportPath.Text = System.Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

            ' MySettings must be loaded before CaricaTema, which reads its ColorTheme.
            MySettings = New VStudioClass.Setting(PathSettings + "\settings\settings.xml")



            'legge il file per i parametri di invio mail 
            Dim testo() As String = IO.File.ReadAllLines(PathSettings + "\mail.ini")
            ' The recipient is the fifth line of mail.ini. A file with fewer than five lines
            ' throws, and the outer Catch then aborts the rest of the load.
            txtInviaA.Text = testo(4)

            CaricaTema()

            'legge lo stato della macchina
            stbItemConnected.Content = MLingua(11, "Connecting...")
            stbItemConnected.Foreground = New SolidColorBrush(Colors.Gainsboro)

            ' The window is stored in frmS before Connessione runs.
            frmS = Me
            Connessione()

            ' A result of 1 means connected, and 0 or 2 means disconnected. Any other value leaves
            ' the "Connecting..." text in place.
            If RisultatoConnessione = 1 Then
                stbItemConnected.Content = MLingua(12, "CONNECTED")
                stbItemConnected.Foreground = New SolidColorBrush(Colors.LightGreen)

            End If

            If RisultatoConnessione = 0 Or RisultatoConnessione = 2 Then
                stbItemConnected.Content = MLingua(13, "DISCONNECTED")
                stbItemConnected.Foreground = New SolidColorBrush(Colors.Red)
            End If
            '-------------------------------------------------------------

            'dati macchina
            '-------------------------------------------------------------
            LeggiDatiMacchina()
            '-------------------------------------------------------------

            'crea la macchina
            macchina = New MachineModel(True)

            'Versioni beldeno

            If ControlloBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO And RisultatoConnessione = 1 Then

                ' The reply is split on LF and later indexed by line. When BELDENO is not connected,
                ' versioniBeldeno stays Nothing, and the BELDENO branch of LeggiVersioni throws into
                ' its own Catch.
                Dim ver As String = GetVer()
                versioniBeldeno = Split(ver, vbLf)

            End If

            'legge le versioni
            LeggiVersioni()

            'legge le versioni firmware
            LeggiFirmware()

            'legge le velocita
            LeggiVelocità()


            ' Only a connected machine gets live I/O and usage history. Both history files are
            ' named after the serial shown in lblVSerial, so serial 1234567 reads
            ' StatisticRecord1234567.Csv.
            If RisultatoConnessione = 1 Then
                macchina.Connected = True

                LeggiIngressi()
                leggiUscite()
                SettaLabeIO()

                'carica lo storico
                If IO.File.Exists(PathSettings + "\StatisticRecord" & lblVSerial.Content & ".Csv") Then
                    lstCounter = VStudioClass.UsageCounter.LoadFromFile(PathSettings + "\StatisticRecord" & lblVSerial.Content & ".Csv")
                End If

                If File.Exists(PathSettings + "\ResetCounterValues" & lblVSerial.Content & ".Csv") Then
                    ' Only the first record of the reset file is kept as the baseline.
                    ResetCounterValues = VStudioClass.UsageCounter.LoadFromFile(PathSettings + "\ResetCounterValues" & lblVSerial.Content & ".Csv")(0)
                End If
                'imposta i valori
                UpdateStatistic()

            Else

                ' Without a connection, the tabs that need live machine data are collapsed.
                tabItemSatatus.Visibility = Windows.Visibility.Collapsed
                tabItemTerm.Visibility = Windows.Visibility.Collapsed
                tabItemStat.Visibility = Windows.Visibility.Collapsed
                tabItemCalibra.Visibility = Windows.Visibility.Collapsed
            End If
            ' Dongle errors are swallowed here so that the rest of the load still runs.
            Try

                Dim vkey As New Vkey

                ' A missing serial is shown as seven zeros.
                If vkey.Matricola IsNot Nothing Then
                    lblMatricolaDongle.Content = vkey.Matricola
                Else
                    lblMatricolaDongle.Content = "0000000"
                End If

                If vkey.TipoLicenza IsNot Nothing Then

                    Dim tipoLic As String = vkey.TipoLicenza

                    ' tipoLic is a String compared against numeric cases, so "1" matches Case 1. A
                    ' value outside 0 to 2 leaves the label as it was. A non-numeric value throws
                    ' into the inner Catch and skips the module list.
                    Select Case tipoLic
                        Case 0
                            lblTipoLic.Content = "Cut"
                        Case 1
                            lblTipoLic.Content = "Save Only"
                        Case 2
                            lblTipoLic.Content = "Internal Use"

                    End Select

                Else

                    lblTipoLic.Content = "Demo"

                End If

                ' Each active module adds one bold green entry. The shown name can differ from the
                ' module key, for example key "CUT" is listed as "SMART CUT".
                If vkey.Moduli IsNot Nothing Then

                    If vkey.ModuloAttivo("CREATE") Then
                        Dim li As New ListViewItem
                        li.FontSize = 10
                        li.FontWeight = FontWeights.Bold
                        li.Foreground = New SolidColorBrush(Colors.LimeGreen)
                        li.Content = "CREATE"

                        lstModuli.Items.Add(li)

                    End If

                    If vkey.ModuloAttivo("CUT") Then
                        Dim li As New ListViewItem
                        li.FontSize = 10
                        li.FontWeight = FontWeights.Bold
                        li.Foreground = New SolidColorBrush(Colors.LimeGreen)
                        li.Content = "SMART CUT"

                        lstModuli.Items.Add(li)

                    End If

                    If vkey.ModuloAttivo("BOX") Then
                        Dim li As New ListViewItem
                        li.FontSize = 10
                        li.FontWeight = FontWeights.Bold
                        li.Foreground = New SolidColorBrush(Colors.LimeGreen)
                        li.Content = "EASY BOX"

                        lstModuli.Items.Add(li)

                    End If

                    If vkey.ModuloAttivo("SCONTORNO") Then
                        Dim li As New ListViewItem
                        li.FontSize = 10
                        li.FontWeight = FontWeights.Bold
                        li.Foreground = New SolidColorBrush(Colors.LimeGreen)
                        li.Content = "IMAGE CUT"

                        lstModuli.Items.Add(li)

                    End If

                    If vkey.ModuloAttivo("CROCINI") Then
                        Dim li As New ListViewItem
                        li.FontSize = 10
                        li.FontWeight = FontWeights.Bold
                        li.Foreground = New SolidColorBrush(Colors.LimeGreen)
                        li.Content = "Opticrop"

                        lstModuli.Items.Add(li)

                    End If

                    If vkey.ModuloAttivo("VXML") Then
                        Dim li As New ListViewItem
                        li.FontSize = 10
                        li.FontWeight = FontWeights.Bold
                        li.Foreground = New SolidColorBrush(Colors.LimeGreen)
                        li.Content = "VXML"

                        lstModuli.Items.Add(li)

                    End If

                End If

            Catch ex As Exception

            End Try

            ' For BELDENO, some controls are hidden or relabelled, including the X, Y and Z speed
            ' readouts, and the two library version labels are renamed.
            If ControlloBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO Then
                chkEV2.Visibility = Windows.Visibility.Hidden
                lblComCNC.Content = "inDLL:"

                lblintrp32.Content = "Biarc:"

                'velocita
                lblVX.Visibility = Windows.Visibility.Hidden
                lblVVX.Visibility = Windows.Visibility.Hidden

                lblVY.Visibility = Windows.Visibility.Hidden
                lblVVY.Visibility = Windows.Visibility.Hidden

                lblVZ.Visibility = Windows.Visibility.Hidden
                lblVVZ.Visibility = Windows.Visibility.Hidden

                ' Under BELDENO, the sensor group is shown only for PLC models 101, 102 and 103.
                If Not macchina.PLCModel = EnumClass.PLC.T1600 And Not macchina.PLCModel = EnumClass.PLC.EI400 And Not macchina.PLCModel = EnumClass.PLC.EI800 Then
                    grpSensor.Visibility = Windows.Visibility.Hidden
                End If

            End If

            ' A final flush of the dispatcher queue runs before the window is marked as
            ' initialized.
            DoEvents(Me.Dispatcher)
            Initialized = True

        Catch ex As Exception
            ' The message shows both the error text and its stack trace. Every step after the
            ' failing one is skipped.
            MsgBox(ex.Message + "   " + ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Clears all merged dictionaries and then adds a single theme file, so only one theme is ever
    ''' merged. An unrecognized ColorTheme leaves the current resources untouched.
    ''' </summary>
    Private Sub CaricaTema()
        Select Case MySettings.ColorTheme.ToUpper
            Case "GREEN"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uri As New Uri("./DiscoveryGreen.Xaml", UriKind.RelativeOrAbsolute)
                Dim resDict As New ResourceDictionary()
                resDict.Source = uri
                Application.Current.Resources.MergedDictionaries.Add(resDict)
            Case "RED"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uri As New Uri("./DiscoveryRed.Xaml", UriKind.RelativeOrAbsolute)
                Dim resDict As New ResourceDictionary()
                resDict.Source = uri
                Application.Current.Resources.MergedDictionaries.Add(resDict)
            Case "WHITE"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uri As New Uri("./DiscoveryWhite.Xaml", UriKind.RelativeOrAbsolute)
                Dim resDict As New ResourceDictionary()
                resDict.Source = uri
                Application.Current.Resources.MergedDictionaries.Add(resDict)
            Case "BLUE"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uri As New Uri("./DiscoveryBlue.Xaml", UriKind.RelativeOrAbsolute)
                Dim resDict As New ResourceDictionary()
                resDict.Source = uri
                Application.Current.Resources.MergedDictionaries.Add(resDict)

            Case "YELLOW"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uri As New Uri("./DiscoveryYellow.Xaml", UriKind.RelativeOrAbsolute)
                Dim resDict As New ResourceDictionary()
                resDict.Source = uri
                Application.Current.Resources.MergedDictionaries.Add(resDict)
        End Select

    End Sub

    ''' <summary>
    ''' The language is applied to the whole tab control once the info grid has loaded, keyed by the
    ''' window title.
    ''' </summary>
    Private Sub grdInfo_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles grdInfo.Loaded
        ImpostaLingua(tabControlMain, Me.Title)
    End Sub

    ''' <summary>
    ''' Invoke is synchronous, and the empty handler is queued at Background priority. The call
    ''' returns only after the dispatcher has processed the higher-priority work already queued,
    ''' such as layout and rendering, so pending UI changes appear.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' The body is empty; only its position in the dispatcher queue matters.
    ''' </summary>
    Private Shared Sub DoEventsHandler()
    End Sub

#End Region

#Region "Funzioni per lettura da macchina collegata"

    ''' <summary>
    ''' Each executable found in the application directory gets "V " plus its file version, and a
    ''' missing file leaves its label unchanged. The folder used here is always the executable's
    ''' own, even when PathSettings points elsewhere under the debugger. A single Try covers the
    ''' method, so an exception silently skips every remaining label.
    ''' </summary>
    Private Sub LeggiVersioni()
        Try

            If IO.File.Exists(My.Application.Info.DirectoryPath + "\Create.exe") Then
                lblVCreate.Content = "V " + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\Create.exe").FileVersion
            End If

            If IO.File.Exists(My.Application.Info.DirectoryPath + "\SmartCut.exe") Then
                lblVSmartCut.Content = "V " + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\SmartCut.exe").FileVersion
            End If

            If IO.File.Exists(My.Application.Info.DirectoryPath + "\EasyBox.exe") Then
                lblVEasyBox.Content = "V " + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\EasyBox.exe").FileVersion
            End If

            If IO.File.Exists(My.Application.Info.DirectoryPath + "\ImageCut.exe") Then
                lblVImageCut.Content = "V " + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\ImageCut.exe").FileVersion
            End If

            If IO.File.Exists(My.Application.Info.DirectoryPath + "\Diagnostic.exe") Then
                lblVDiagnostic.Content = "V " + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\Diagnostic.exe").FileVersion
            End If

            If IO.File.Exists(My.Application.Info.DirectoryPath + "\MatDB.exe") Then
                lblVMatDB.Content = "V " + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\MatDB.exe").FileVersion
            End If

            If IO.File.Exists(My.Application.Info.DirectoryPath + "\WelraDor.exe") Then
                lblVSetting.Content = "V " + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\WelraDor.exe").FileVersion
            End If

            If IO.File.Exists(My.Application.Info.DirectoryPath + "\VDriver.exe") Then
                lblVVDriver.Content = "V " + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\VDriver.exe").FileVersion
            End If
            If IO.File.Exists(My.Application.Info.DirectoryPath + "\Vstudio.exe") Then
                lblVVstudio.Content = "V " + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\Vstudio.exe").FileVersion
            End If
            'si deve solo leggere le versioni dalla macchina collegata


            If ControlloBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO Then
                'BELDENO
                lblVComCNC.Content = versioniBeldeno(2).Substring(versioniBeldeno(2).LastIndexOf(":") + 1).Trim
                ' Under BELDENO, the comcnc and Biarc versions are the third and fourth lines of the
                ' GetVer reply, taking the text after the last colon.
                lblVintrp32.Content = versioniBeldeno(3).Substring(versioniBeldeno(3).LastIndexOf(":") + 1).Trim
            Else
                'tutte le altre macchine leggo le versioni delle dll
                If IO.File.Exists(My.Application.Info.DirectoryPath + "\comcnc.dll") Then
                    ' Non-BELDENO controls report the file versions of the two libraries beside
                    ' the executable.
                    lblVComCNC.Content = "V " + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\comcnc.dll").FileVersion
                End If

                If IO.File.Exists(My.Application.Info.DirectoryPath + "\INTRP32.DLL") Then
                    lblVintrp32.Content = "V " + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\INTRP32.DLL").FileVersion
                End If

            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs only when connected. A 7- or 8-character serial selects the model and PLC in
    ''' machinemodels.xml, rebuilds macchina, fills the mail subject and reads the mirror flag. Any
    ''' other serial length stops after showing the serial.
    ''' </summary>
    Private Sub LeggiDatiMacchina()

        Try
            If RisultatoConnessione = 1 Then

                'legge la matricola
                lblVSerial.Content = LeggiMatricola()

                If lblVSerial.Content.ToString.Length = 7 Or lblVSerial.Content.ToString.Length = 8 Then

                    'legge il modello
                    lblVModello.Content = MachineModel.CodStringaModello(lblVSerial.Content.ToString.Substring(0, lblVSerial.Content.ToString.Length - 5))

                    ' The order matters: the model is selected first, so that the PLC value is
                    ' then written onto the newly selected entry rather than the old one.
                    SettaMacchinaCollegataDiDefault(lblVModello.Content)
                    SettaControloSuMacchinaCollegata(Controllo)

                    ' macchina is rebuilt after both XML writes.
                    macchina = New MachineModel(True)

                    txtSubject.Text = lblVSerial.Content & " - " & lblVModello.Content

                    ' Exactly 1234 marks the machine as mirrored. Any other value shows it as not
                    ' mirrored.
                    Dim mirror As Double = LeggiE0(995, 2)

                    If mirror = 1234 Then
                        lblMirror.Content = "- MIRRORED -"
                        lblMirror.Foreground = New SolidColorBrush(Colors.LightGreen)
                    Else
                        lblMirror.Content = "- NOT MIRRORED -"
                        lblMirror.Foreground = New SolidColorBrush(Colors.Red)
                    End If
                End If

            Else
                ' Without a connection, serial and model show "?".
                lblVSerial.Content = "?"
                lblVModello.Content = "?"
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Writes the PLC value into the first MachineModels entry whose Selected text converts to
    ''' True, saves, and stops. If no entry is selected, nothing is saved. A missing Selected
    ''' element throws to the caller's Catch.
    ''' </summary>
    Private Sub SettaControloSuMacchinaCollegata(ByVal Controllo As VStudioClass.EnumClass.PLC)
        Dim doc As XDocument = XDocument.Load(PathSettings + "\settings\machinemodels.xml")

        For Each element In doc.Descendants("MachineModels")

            If element.Element("Selected").Value Then
                element.Element("PLCModel").SetValue(Controllo)
                doc.Save(PathSettings + "\settings\machinemodels.xml")
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Works in two passes over machinemodels.xml, and each pass saves the file. The first pass
    ''' clears the first selected entry, and after a reload the second pass selects the first entry
    ''' whose Model matches.
    ''' </summary>
    Private Sub SettaMacchinaCollegataDiDefault(ByVal MachineModel As String)

        Dim findModel As Boolean = False

        'prima carica il documento
        Dim doc As XDocument = XDocument.Load(PathSettings + "\settings\machinemodels.xml")

        For Each element In doc.Descendants("MachineModels")

            If element.Element("Selected").Value Then
                element.Element("Selected").SetValue(False)
                doc.Save(PathSettings + "\settings\machinemodels.xml")
                Exit For
            End If
        Next

        doc = XDocument.Load(PathSettings + "\settings\machinemodels.xml")
        For Each element In doc.Descendants("MachineModels")

            ' Because of Option Compare Text, the model name match ignores case.
            If element.Element("Model").Value = MachineModel Then
                element.Element("Selected").SetValue(True)
                doc.Save(PathSettings + "\settings\machinemodels.xml")
                findModel = True
                Exit For
            End If
        Next

        ' By this point the first pass's change is already saved to disk. The program ends after
        ' the critical message.
        If Not findModel Then

            MsgBox("Critical error. Machine " + MachineModel + " non found in file MachineModel.xml." + vbCr + vbLf + "Vstudio Upgrade is needed.", MsgBoxStyle.Critical)
            End
        End If

    End Sub

    ''' <summary>
    ''' Fills the PLC, firmware and MIR labels: from the GetVer lines under BELDENO, or from direct
    ''' controller queries otherwise. Without a connection, all three show "?".
    ''' </summary>
    Private Sub LeggiFirmware()
        Try

            If RisultatoConnessione = 1 Then

                If ControlloBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO Then
                    lblVPLC.Content = ""
                    lblPLC.Visibility = Windows.Visibility.Hidden

                    ' Under BELDENO, firmware and the MIR version are the fifth and tenth reply
                    ' lines. Null characters are stripped from the latter.
                    lblVFW.Content = versioniBeldeno(4).Substring(versioniBeldeno(4).LastIndexOf(":") + 1).Trim
                    lblVMIR.Content = versioniBeldeno(9).Substring(versioniBeldeno(9).LastIndexOf(":") + 1).Replace(vbNullChar, "").Trim
                Else
                    lblVPLC.Content = LeggiVersProgPLCEstesa()
                    lblVFW.Content = LeggiVersFWEstesa()

                    ' The reply is read from PlcResponse after SendCommand returns, with every "$"
                    ' removed.
                    SendCommand("%81 Q105")
                    lblVMIR.Content = PlcResponse.ToString.Replace("$", "")
                End If

            Else
                lblVPLC.Content = "?"
                lblVFW.Content = "?"
                lblVMIR.Content = "?"
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Sends "M30" and then repeats CR until the call returns 65536 or the reply contains "_". It
    ''' then sends Chr(18) and parses the reply that follows.
    ''' </summary>
    Public Function LeggiVersProgPLCEstesa() As String
        Dim risp As New StringBuilder(200)
        Dim l As Long
        Dim pos1 As Integer
        Dim pos2 As Integer
        Dim resp1 As String
        Dim resp2 As String

        ' BELDENO controls skip the exchange and fall through to return Nothing.
        If ControlloBy <> VStudioClass.EnumClass.PLCBYCODE.BELDENO Then
            l = CallTxCnc("M30" & vbCr, risp)

            ' The loop ends on either condition, so a reply without "_" keeps polling until the
            ' call returns 65536.
            Do While Not l = 65536 And InStr(risp.ToString, "_") = 0
                l = CallTxCnc(Chr(13), risp)
            Loop

            l = CallTxCnc(Chr(18), risp)

            ' The version is the text after the "?0-w30" marker, up to the first "$", with CRLFs
            ' removed. For "ab?0-w30V12$x", pos1 is 3, Mid gives "V12$x", pos2 is 4, and the
            ' result is "V12".
            pos1 = InStr(risp.ToString, "?0-w30")

            If pos1 <> 0 Then
                resp2 = Mid(risp.ToString, pos1 + 6).Replace(vbCrLf, "")
                ' When no "$" follows the marker, pos2 is 0 and Substring throws, which the
                ' caller's Catch absorbs.
                pos2 = InStr(resp2, "$")
                resp1 = resp2.Substring(0, pos2 - 1)

                Return resp1
            Else
                ' When the marker is absent, the method returns "unknown" instead of throwing.
                Return "unknown"
            End If
        End If
        ' BELDENO controllers get Nothing here; their versions come from GetVer instead.
        Return Nothing
    End Function

#End Region

End Class
