Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Delay
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Net
Imports System.Threading.Thread

Partial Public Class MainWindow

    ''' <summary>
    ''' Set only from the first command-line argument in MainWindow_Loaded; when True, every
    ''' launcher that checks it starts its program with the "runas" verb, so Windows asks to run
    ''' that program elevated.
    ''' </summary>
    Private SuperUser As Boolean = False
    ''' <summary>
    ''' One SOAP client shared by all calls to Credenziali; each call to Credenziali makes its own
    ''' round trip through it.
    ''' </summary>
    Private Shared Servizio As New WSGetKey.Service1SoapClient
    ''' <summary>
    ''' Encode and Decode turn chiave and iv into the Rijndael key and IV through ASCII, so each
    ''' character gives one byte; with BlockSize 128 the IV must come to exactly 16 bytes, and the
    ''' key must be 16, 24 or 32 bytes.
    ''' </summary>
    Private Shared chiave As String = "KEY_PLACEHOLDER_"
    Private Shared iv As String = "IV__PLACEHOLDER_"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub


    ''' <summary>
    ''' Only minimizes; MainWindow_Activated sets the state back to Normal whenever the window is
    ''' activated again.
    ''' </summary>
    Private Sub Button10_Click(sender As Object, e As RoutedEventArgs) Handles Button10.Click
        Me.WindowState = System.Windows.WindowState.Minimized
    End Sub

    ''' <summary>
    ''' Any activation restores the window, including the AppActivate call a second instance makes
    ''' in MainWindow_Loaded, so a minimized launcher comes back at normal size.
    ''' </summary>
    Private Sub MainWindow_Activated(sender As System.Object, e As System.EventArgs) Handles Me.Activated
        Me.WindowState = System.Windows.WindowState.Normal
    End Sub

    ''' <summary>
    ''' A second copy of the launcher brings the existing copy forward and ends. End stops the
    ''' process at once, so nothing below runs in that copy. When the count is exactly 1, only this
    ''' process has the name and the loop is skipped.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim pro As Process = Process.GetCurrentProcess()
        If Process.GetProcessesByName(pro.ProcessName).Length > 1 Then
            For Each p As Process In Process.GetProcessesByName(pro.ProcessName)

                If p.Id <> pro.Id Then
                    AppActivate(p.Id)
                    End
                End If
            Next
        End If

        ' The VDriver button and its label stay hidden unless CheckGoPro finds the registered
        ' executable on disk.
        If CheckGoPro() Then
            cmdVDriver.Visibility = Visibility.Visible
            lblVdriver.Visibility = Visibility.Visible
        End If

        ' Index 0 is the executable path, so only the first real argument is read. Any text
        ' containing "SU" in any case turns SuperUser on, e.g. "/su" or "-SuperUser".
        If System.Environment.GetCommandLineArgs.Length > 1 Then
            If System.Environment.GetCommandLineArgs(1).ToString.ToUpper.Contains("SU") Then SuperUser = True
        End If


        MinimizeToTray.Enable(Me)

        ' Starts from a default Theme, so a missing or unreadable settings.xml leaves the default
        ' in place and the load error is ignored.
        Dim tema As New Theme
        Try
            tema = New Theme(My.Application.Info.DirectoryPath & "\settings\settings.xml")
        Catch ex As Exception

        End Try

        ' The five names are compared exactly after upper-casing, so at most one block runs. Each
        ' block replaces all merged dictionaries with one theme file and sets Rectangle1's border
        ' to a matching colour. A name that matches none leaves the current resources and stroke
        ' as they are.
        If tema.ColorTheme.ToUpper = "BLUE" Then
            System.Windows.Application.Current.Resources.MergedDictionaries.Clear()
            Dim uri As New Uri("./DiscoveryBlue.xaml", UriKind.RelativeOrAbsolute)
            Dim resources As New ResourceDictionary()

            resources.Source = uri
            System.Windows.Application.Current.Resources.MergedDictionaries.Add(resources)
            ' Hex2RGB reads "#FF00ADFF" as alpha FF, red 00, green AD, blue FF: an opaque light
            ' blue.
            Rectangle1.Stroke = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
        End If
        If tema.ColorTheme.ToUpper = "GREEN" Then
            System.Windows.Application.Current.Resources.MergedDictionaries.Clear()
            Dim uri As New Uri("./DiscoveryGreen.xaml", UriKind.RelativeOrAbsolute)
            Dim resources As New ResourceDictionary()

            resources.Source = uri
            System.Windows.Application.Current.Resources.MergedDictionaries.Add(resources)
            Rectangle1.Stroke = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
        End If
        If tema.ColorTheme.ToUpper = "RED" Then
            System.Windows.Application.Current.Resources.MergedDictionaries.Clear()
            Dim uri As New Uri("./DiscoveryRed.xaml", UriKind.RelativeOrAbsolute)
            Dim resources As New ResourceDictionary()

            resources.Source = uri
            System.Windows.Application.Current.Resources.MergedDictionaries.Add(resources)
            Rectangle1.Stroke = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
        End If
        If tema.ColorTheme.ToUpper = "WHITE" Then
            System.Windows.Application.Current.Resources.MergedDictionaries.Clear()
            Dim uri As New Uri("./DiscoveryWhite.xaml", UriKind.RelativeOrAbsolute)
            Dim resources As New ResourceDictionary()

            resources.Source = uri
            System.Windows.Application.Current.Resources.MergedDictionaries.Add(resources)
            Rectangle1.Stroke = New SolidColorBrush(Colors.White)
        End If
        If tema.ColorTheme.ToUpper = "YELLOW" Then
            System.Windows.Application.Current.Resources.MergedDictionaries.Clear()
            Dim uri As New Uri("./DiscoveryYellow.xaml", UriKind.RelativeOrAbsolute)
            Dim resources As New ResourceDictionary()

            resources.Source = uri
            System.Windows.Application.Current.Resources.MergedDictionaries.Add(resources)
            Rectangle1.Stroke = New SolidColorBrush(Hex2RGB("#FFE0B509"))
        End If

        ' Update check. The server's version.txt overwrites the local copy, and its text is then
        ' compared with the running version. If the download, the file read or the comparison
        ' throws, the Catch below swallows it and startup goes on without the dialog. The local
        ' file is then not read at all.
        Try
            DownloadVersionFileFTP()
            Dim Attiva As Boolean = False

            Dim versione As String = System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\version.txt")

            If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\_VersionIgnored.txt") Then
                Dim versioniIngorate() As String
                versioniIngorate = System.IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\_VersionIgnored.txt")

                ' The match is exact and covers the whole string: all of version.txt, including
                ' any trailing line break, must equal one line of _VersionIgnored.txt for the
                ' dialog to be suppressed.
                If versioniIngorate.Contains(versione) Then
                    Attiva = True
                End If
            End If

            If Not Attiva Then
                ' Any difference from the CreaStringaVersioni string opens the Version dialog
                ' modally, and Loaded waits until it is closed.
                If versione <> CreaStringaVersioni() Then
                    Dim Version As New Version
                    Version.ShowDialog()
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lets the user drag the borderless window from anywhere except Image1. DragMove needs the
    ''' left button held, which this event ensures.
    ''' </summary>
    Private Sub MainWindow_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        If e.Source IsNot Me.Image1 Then DragMove()
    End Sub


    Private Sub cmdExit_Click(sender As Object, e As RoutedEventArgs) Handles cmdExit.Click
        If MsgBox("Confirm exit ?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then Me.Close()
    End Sub

    ''' <summary>
    ''' Launcher pattern used by most buttons: disable the button, pump the dispatcher so the
    ''' disabled look paints, start the program, then block the UI thread with Sleep. The DoEvents
    ''' after Sleep handles clicks queued during the wait while the button is still disabled, so
    ''' they start no extra copies. Create is first checked by process name and brought forward
    ''' instead of being started twice.
    ''' </summary>
    Private Sub cmdDesigner_Click(sender As Object, e As RoutedEventArgs) Handles cmdDesigner.Click
        cmdDesigner.IsEnabled = False
        DoEvents(Dispatcher)

        If Process.GetProcessesByName("Create").Length > 0 Then
            cmdDesigner.IsEnabled = True
            AppActivate("Create")
            Exit Sub
        End If

        Dim Processo As New Process
        Processo.StartInfo = New ProcessStartInfo(My.Application.Info.DirectoryPath & "\Create.exe")
        If SuperUser Then Processo.StartInfo.Verb = "runas"
        Processo.Start()
        DoEvents(Dispatcher)

        Sleep(2000)
        DoEvents(Dispatcher)

        cmdDesigner.IsEnabled = True
        DoEvents(Dispatcher)


    End Sub

    ''' <summary>
    ''' Unlike cmdDesigner, no running-copy check, so each click after the 1500 ms wait starts
    ''' another SmartCut.
    ''' </summary>
    Private Sub cmdCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdCut.Click
        cmdCut.IsEnabled = False
        DoEvents(Dispatcher)

        Dim Processo As New Process
        Processo.StartInfo = New ProcessStartInfo(My.Application.Info.DirectoryPath & "\SmartCut.exe")
        If SuperUser Then Processo.StartInfo.Verb = "runas"
        Processo.Start()
        DoEvents(Dispatcher)

        Sleep(1500)
        DoEvents(Dispatcher)

        cmdCut.IsEnabled = True
        DoEvents(Dispatcher)

    End Sub

    Private Sub cmdMatDB_Click(sender As Object, e As RoutedEventArgs) Handles cmdMatDB.Click
        cmdMatDB.IsEnabled = False
        DoEvents(Dispatcher)

        Dim Processo As New Process
        Processo.StartInfo = New ProcessStartInfo(My.Application.Info.DirectoryPath & "\MatDB.exe")
        If SuperUser Then Processo.StartInfo.Verb = "runas"
        Processo.Start()
        DoEvents(Dispatcher)

        Sleep(1000)
        DoEvents(Dispatcher)

        cmdMatDB.IsEnabled = True
        DoEvents(Dispatcher)

    End Sub

    Private Sub cmdSetting_Click(sender As Object, e As RoutedEventArgs) Handles cmdSetting.Click
        cmdSetting.IsEnabled = False
        DoEvents(Dispatcher)

        Dim Processo As New Process
        Processo.StartInfo = New ProcessStartInfo(My.Application.Info.DirectoryPath & "\WelraDor.exe")
        If SuperUser Then Processo.StartInfo.Verb = "runas"
        Processo.Start()
        DoEvents(Dispatcher)

        Sleep(1000)
        DoEvents(Dispatcher)

        cmdSetting.IsEnabled = True
        DoEvents(Dispatcher)

    End Sub

    ''' <summary>
    ''' AppActivate with a string looks for a window by title and throws when none matches. In that
    ''' case, every process named ImageCut is killed and a fresh copy is started below.
    ''' </summary>
    Private Sub cmdContour_Click(sender As Object, e As RoutedEventArgs) Handles cmdContour.Click
        cmdContour.IsEnabled = False
        DoEvents(Dispatcher)

        Try
            If Process.GetProcessesByName("ImageCut").Length > 0 Then
                AppActivate("ImageCut")
                cmdContour.IsEnabled = True
                Exit Sub
            End If
        Catch ex As Exception
            If Process.GetProcessesByName("ImageCut").Length > 0 Then
                For Each sProcess1 As Process In Process.GetProcessesByName("ImageCut")
                    sProcess1.Kill()
                Next
            End If
        End Try

        Dim Processo As New Process
        Processo.StartInfo = New ProcessStartInfo(My.Application.Info.DirectoryPath & "\ImageCut.exe")
        If SuperUser Then Processo.StartInfo.Verb = "runas"
        Processo.Start()
        DoEvents(Dispatcher)

        Sleep(2000)
        DoEvents(Dispatcher)

        cmdContour.IsEnabled = True
        DoEvents(Dispatcher)

    End Sub

    ''' <summary>
    ''' Same running-copy check as cmdDesigner, but for Diagnostic, with a 1000 ms wait after
    ''' launch.
    ''' </summary>
    Private Sub cmdDia_Click(sender As Object, e As RoutedEventArgs) Handles cmdDia.Click
        cmdDia.IsEnabled = False
        DoEvents(Dispatcher)

        If Process.GetProcessesByName("Diagnostic").Length > 0 Then
            AppActivate("Diagnostic")
            cmdDia.IsEnabled = True
            Exit Sub
        End If

        Dim Processo As New Process
        Processo.StartInfo = New ProcessStartInfo(My.Application.Info.DirectoryPath & "\Diagnostic.exe")
        If SuperUser Then Processo.StartInfo.Verb = "runas"
        Processo.Start()
        DoEvents(Dispatcher)

        Sleep(1000)
        DoEvents(Dispatcher)

        cmdDia.IsEnabled = True
        DoEvents(Dispatcher)
    End Sub

    ''' <summary>
    ''' Starts tv.exe directly: no disable, no wait, no running-copy check, and SuperUser is not
    ''' applied.
    ''' </summary>
    Private Sub cmdInfo_Click(sender As Object, e As RoutedEventArgs) Handles cmdInfo.Click
        Process.Start(My.Application.Info.DirectoryPath & "\tv.exe")
    End Sub

    ''' <summary>
    ''' Same kill-and-restart fallback as cmdContour, applied to EasyBox.
    ''' </summary>
    Private Sub cmdBox_Click(sender As Object, e As RoutedEventArgs) Handles cmdBox.Click
        cmdBox.IsEnabled = False
        DoEvents(Dispatcher)

        Try
            If Process.GetProcessesByName("EasyBox").Length > 0 Then
                AppActivate("EasyBox")
                cmdBox.IsEnabled = True
                Exit Sub
            End If
        Catch ex As Exception
            If Process.GetProcessesByName("EasyBox").Length > 0 Then
                For Each sProcess1 As Process In Process.GetProcessesByName("EasyBox")
                    sProcess1.Kill()
                Next
            End If
        End Try

        Dim Processo As New Process
        Processo.StartInfo = New ProcessStartInfo(My.Application.Info.DirectoryPath & "\EasyBox.exe")
        If SuperUser Then Processo.StartInfo.Verb = "runas"
        Processo.Start()
        DoEvents(Dispatcher)

        Sleep(2000)
        DoEvents(Dispatcher)

        cmdBox.IsEnabled = True
        DoEvents(Dispatcher)

    End Sub

    ''' <summary>
    ''' ColorConverter accepts forms such as "#AARRGGBB" and throws on text it cannot parse.
    ''' </summary>
    Public Function Hex2RGB(ByVal hex As String) As Color
        Dim converter As New ColorConverter()
        Return CType(converter.ConvertFrom(hex), Color)
    End Function

    ''' <summary>
    ''' Invoke on the UI thread waits until the empty handler runs at Background priority. Because
    ''' input, layout and render work have higher priority, they are all processed first, so pending
    ''' repaints such as an IsEnabled change show up before the method returns.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Left empty on purpose; it only gives DoEvents something to queue.
    ''' </summary>
    Private Shared Sub DoEventsHandler()

    End Sub

    Private Sub Image1_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Image1.MouseLeftButtonDown
    End Sub

    ''' <summary>
    ''' Fetches the user name and password through two separate service calls, then downloads
    ''' version.txt over FTP. FileMode.Create truncates the local file once the response arrives.
    ''' Errors are not caught here, so they reach the Catch in MainWindow_Loaded. KeepAlive False
    ''' closes the FTP control connection after this single transfer.
    ''' </summary>
    Private Shared Sub DownloadVersionFileFTP()

        Dim di As String = My.Application.Info.DirectoryPath & "\version.txt"

        Dim ftpusr As String = Credenziali("USER")
        Dim ftppsw As String = Credenziali("PSW")


        Dim fileUrl As String = "ftp://ftp.updates.example/updates.example/_VstudioCurrentVersion/version.txt"
        Dim requestObj As FtpWebRequest = DirectCast(FtpWebRequest.Create(fileUrl), FtpWebRequest)
        requestObj.KeepAlive = False
        requestObj.Method = WebRequestMethods.Ftp.DownloadFile
        requestObj.Credentials = New NetworkCredential(ftpusr, ftppsw)

        Using responseObj As FtpWebResponse = DirectCast(requestObj.GetResponse(), FtpWebResponse)

            Using responseStream As Stream = responseObj.GetResponseStream()

                Using localFileStream As New FileStream(di, FileMode.Create)
                    responseStream.CopyTo(localFileStream)

                    responseStream.Close()
                    responseStream.Dispose()
                    responseObj.Close()

                    localFileStream.Flush()
                    localFileStream.Close()
                    localFileStream.Dispose()
                End Using
            End Using
        End Using

        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' The main window is hidden while the modal Info dialog is open and shown again after it
    ''' closes. Setting Owner ties the dialog to this window.
    ''' </summary>
    Private Sub cmdVersion_Click(sender As Object, e As RoutedEventArgs) Handles cmdVersion.Click
        Visibility = Windows.Visibility.Hidden

        Dim Version As New Info
        Version.Owner = Me
        Version.ShowDialog()

        Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub cmdTrace_Click(sender As Object, e As RoutedEventArgs) Handles cmdTrace.Click
        cmdTrace.IsEnabled = False
        DoEvents(Dispatcher)

        Dim Processo As New Process
        Processo.StartInfo = New ProcessStartInfo(My.Application.Info.DirectoryPath & "\Trace.exe")
        If SuperUser Then Processo.StartInfo.Verb = "runas"
        Processo.Start()
        DoEvents(Dispatcher)

        Sleep(1000)
        DoEvents(Dispatcher)

        cmdTrace.IsEnabled = True
        DoEvents(Dispatcher)
    End Sub

    ''' <summary>
    ''' The decrypted service text must split on '~' into exactly two parts, e.g. "u1~p1" gives "u1"
    ''' for USER and "p1" for PSW. One part, or three parts because the password contains '~', gives
    ''' "" for both modes. If Decode fails it returns the raw service text, so a plain "u1~p1" reply
    ''' is parsed the same way.
    ''' </summary>
    Public Shared Function Credenziali(mode As String) As String
        Dim Codificato As String = Servizio.GetFTP("", "SERVICE_KEY_PLACEHOLDER")
        Dim Decodificato As String = Decode(Codificato)

        Dim Stringheerr() As String
        Stringheerr = Decodificato.Split("~"c)

        If Stringheerr.Count <> 2 Then Return ""
        If mode = "USER" Then Return Stringheerr(0)
        If mode = "PSW" Then Return Stringheerr(1)
        Return ""
    End Function

    ''' <summary>
    ''' UTF-8 bytes are encrypted with the RijndaelManaged defaults (CBC mode, PKCS7 padding) and
    ''' then Base64-encoded. A 5-byte input is padded to one 16-byte block, which gives 24 Base64
    ''' characters.
    ''' </summary>
    Private Shared Function Encode(S As String) As String
        Dim R As New System.Security.Cryptography.RijndaelManaged
        R.KeySize = 128 : R.BlockSize = 128
        R.Key = System.Text.Encoding.ASCII.GetBytes(chiave)
        R.IV = System.Text.Encoding.ASCII.GetBytes(iv)
        Dim B() As Byte = System.Text.Encoding.UTF8.GetBytes(S)
        Dim Q() As Byte = R.CreateEncryptor.TransformFinalBlock(B, 0, B.Length)
        Return Convert.ToBase64String(Q)
    End Function

    ''' <summary>
    ''' Reverses Encode with the same key and IV. Invalid Base64, a wrong padding or a bad length
    ''' throws inside the Try, and the input is then returned unchanged.
    ''' </summary>
    Private Shared Function Decode(S) As String
        Dim R As New System.Security.Cryptography.RijndaelManaged
        R.KeySize = 128 : R.BlockSize = 128
        R.Key = System.Text.Encoding.ASCII.GetBytes(chiave)
        R.IV = System.Text.Encoding.ASCII.GetBytes(iv)
        Try
            Dim B() As Byte = Convert.FromBase64String(S)
            Dim Q() As Byte = R.CreateDecryptor.TransformFinalBlock(B, 0, B.Length)
            Return System.Text.Encoding.UTF8.GetString(Q)
        Catch ex As Exception
            Return S
        End Try
    End Function

    ''' <summary>
    ''' Same launch-and-wait pattern with a 1000 ms wait. The button is only visible when CheckGoPro
    ''' returned True at load.
    ''' </summary>
    Private Sub cmdVDriver_Click(sender As Object, e As RoutedEventArgs) Handles cmdVDriver.Click

        cmdVDriver.IsEnabled = False
        DoEvents(Dispatcher)

        Dim Processo As New Process
        Processo.StartInfo = New ProcessStartInfo(My.Application.Info.DirectoryPath & "\VDriver.exe")
        If SuperUser Then Processo.StartInfo.Verb = "runas"
        Processo.Start()
        DoEvents(Dispatcher)

        Sleep(1000)
        DoEvents(Dispatcher)

        cmdVDriver.IsEnabled = True
        DoEvents(Dispatcher)

    End Sub

    ''' <summary>
    ''' Reads the default value of a shell open command key, which is expected to look like
    ''' "\"C:\Dir\App.exe\" \"%1\"". Splitting on the quote character (34) puts the path at index 1,
    ''' and the result is whether that file exists. A value with no quotes splits into one part, so
    ''' index 1 throws and the Catch returns False. A missing key or value gives Nothing, which also
    ''' means False.
    ''' </summary>
    Private Function CheckGoPro() As Boolean
        Dim Esiste As Boolean = False

        Try

            Dim o As Object = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Classes\Summa GoProduce Flatbed Edition\shell\open\command", "", Nothing)

            If o <> Nothing Then
                Dim percorso As String = o.ToString.Split(Convert.ToChar(34))(1)
                Esiste = File.Exists(percorso)
            Else
                Esiste = False
            End If

            Return Esiste
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
