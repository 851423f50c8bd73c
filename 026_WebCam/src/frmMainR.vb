Imports System.IO
Imports System.ComponentModel
Imports System.IO.Pipes

Imports Dynamsoft.DotNet.TWAIN
Imports Dynamsoft.DotNet.TWAIN.Enums

''' <summary>
''' Hosts a webcam capture window: it picks a video source, previews it rotated in a picture box,
''' saves a still to click.bmp on request, and keeps the chosen camera index and image-adjustment
''' profile between runs. At startup frmMain_Load fills the source and rotation lists, restores the
''' saved camera through InitSelectedCamera, chooses a capture resolution and starts a
''' BackgroundWorker that serves one connection on the named pipe PipeServerCAM. The worker stores
''' each connection's text in MessaggioRicevuto; when it completes, RecivedFromImageCut acts on that
''' text on the form's thread and a fresh worker is started for the next connection. A CAPTURE
''' command runs the same path as the capture button and answers GO over a client pipe through
''' RispondiAlMittente. ResX and ResY are shared by startup, source changes, pipe commands, capture
''' and Reconnect.
''' </summary>
Public Class frmMainR
    Dim PercorsoFileCatturato As String = My.Application.Info.DirectoryPath
    Dim NomeFileCatturato As String = "click.bmp"

    ''' <summary>
    ''' Preferred capture size. It is replaced by the first of 1280x960, 1024x768 or 640x480 the
    ''' source offers, or by the two values of a CAPTURE message. At capture time it is compared
    ''' with the active width to decide whether the saved still is redrawn.
    ''' </summary>
    Dim ResX As Integer = 1024
    Dim ResY As Integer = 768

    Dim designWidth As Integer
    ''' <summary>
    ''' Collapsed form width (510 after load); cmdAdvanced_Click expands and shrinks the form
    ''' relative to this value.
    ''' </summary>
    Dim orgW As Double

    ''' <summary>
    ''' Worker that waits for one pipe connection; DoWorkCompleted replaces it with a new instance
    ''' after each completion.
    ''' </summary>
    Dim bw As BackgroundWorker
    ''' <summary>
    ''' Index of the source last selected and opened, -1 until InitSelectedCamera succeeds; used to
    ''' ignore selection events that re-pick the same camera.
    ''' </summary>
    Dim IndiceTelecameraAperta As Integer = -1
    Dim pipeserver As NamedPipeServerStream
    ''' <summary>
    ''' Text read from the last pipe client; written on the worker thread and read in
    ''' RecivedFromImageCut after the worker completes.
    ''' </summary>
    Dim MessaggioRicevuto As String
    ''' <summary>
    ''' Reply pipe name of the CAPTURE being served. It is empty outside that call, and an empty
    ''' value makes RispondiAlMittente send to both fixed pipes.
    ''' </summary>
    Dim ServerMittenteCattura As String = ""

    Public Sub New()
        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        dynamicDotNetTwain1.LicenseKeys = "YOUR-LICENSE-KEY"
        ' Device types the component enumerates; Reconnect sets the same value on its new
        ' instance.
        dynamicDotNetTwain1.SupportedDeviceType = EnumSupportedDeviceType.TWAINDSM_WIA

    End Sub

    Private Sub frmMainR_Activated(sender As System.Object, e As System.EventArgs) Handles Me.Activated

    End Sub

    ''' <summary>
    ''' Saves the selected camera index to CamIndex.ini for the next start and releases the source;
    ''' End then stops the process at once.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        File.WriteAllText(My.Application.Info.DirectoryPath + "\CamIndex.ini", cbxSources.SelectedIndex)
        dynamicDotNetTwain1.CloseSource()
        dynamicDotNetTwain1.Dispose()
        dynamicDotNetTwain1 = Nothing
        End
    End Sub

    Private Sub frmMain_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        cmdAdvanced.Image = My.Resources.eye_inv_icon_32
        Try
            designWidth = Me.Width
            Me.Width = designWidth
            ' Preview frames are drawn into PictureBoxWebCam; Reconnect must repeat this call for
            ' a new component instance.
            dynamicDotNetTwain1.SetVideoContainer(PictureBoxWebCam)

            ' Applies the current rotate entry; the handler acts only when an entry is selected.
            cbxRotateType_SelectedIndexChanged(cbxRotateType, Nothing)

            'setup source list
            Dim idice As Short = 0
            ' Null names are skipped, so combo positions match source indices only while every
            ' name is non-null; InitSelectedCamera passes the combo index straight to
            ' SelectSourceByIndex.
            For idice = 0 To dynamicDotNetTwain1.SourceCount - 1
                Dim sorgente As String = dynamicDotNetTwain1.SourceNameItems(idice)
                If sorgente IsNot Nothing Then
                    cbxSources.Items.Add(sorgente)
                End If
            Next idice
            ' With no usable source the message is shown and End stops the application before the
            ' pipe or camera is started.
            If cbxSources.Items.Count = 0 Then
                MsgBox("OptiCrop cannot be started: Cam missing", vbCritical)
                End
            End If

            ' Entries 0 to 3 show 0, 90, 180 and 270, each followed by a fixed two-byte suffix;
            ' the rotate handler uses the entry index as the rotate enum value.
            For idice = 0 To 3
                Dim resolutionstring As String = (90 * idice).ToString() + System.Text.Encoding.Unicode.GetString(New Byte(1) {&HB0, &H0})
                cbxRotateType.Items.Add(resolutionstring)
            Next idice

            cbxRotateType.SelectedIndex = 0
            Dim comboindex As Integer = 0
            ' A saved index is used only if it parses and falls inside the list; otherwise the
            ' first camera is selected. For example, a file holding 3 with two cameras gives 0.
            If File.Exists(My.Application.Info.DirectoryPath + "\CamIndex.ini") Then
                Dim idicesalvato As Integer = 0
                If Integer.TryParse(File.ReadAllText(My.Application.Info.DirectoryPath + "\CamIndex.ini").Trim(), idicesalvato) Then
                    If idicesalvato >= 0 And idicesalvato < cbxSources.Items.Count Then
                        comboindex = idicesalvato
                    End If
                End If

            End If
            cbxSources.SelectedIndex = comboindex

            ' Wired only after the initial selection, so setting SelectedIndex above does not open
            ' the camera a second time; the Handles-wired _1 handler still fires and rewrites
            ' CamIndex.ini.
            AddHandler cbxSources.SelectedIndexChanged, AddressOf cbxSources_SelectedIndexChanged
            ' Opens the chosen camera and reloads the last saved adjustment profile.
            InitSelectedCamera(True)
            ' rotated.ini holding 90, 180 or 270 selects that entry, which rotates the preview
            ' through the rotate handler. Any other number leaves entry 0, and non-numeric text
            ' throws into the catch below.
            If File.Exists(My.Application.Info.DirectoryPath + "\rotated.ini") Then
                Select Case CInt(File.ReadAllText(My.Application.Info.DirectoryPath + "\rotated.ini"))
                    Case 90
                        cbxRotateType.SelectedIndex = 1
                    Case 180
                        cbxRotateType.SelectedIndex = 2
                    Case 270
                        cbxRotateType.SelectedIndex = 3
                End Select

            End If

        Catch ewv As Exception
            MessageBox.Show(ewv.Message)

        End Try

        ' Places the form 1024 pixels left of the right edge of the primary working area and keeps
        ' it above other windows.
        Me.Left = Screen.PrimaryScreen.WorkingArea.Width - 1024
        Me.Top = 50
        FormOnTop(Me, True)

        ' Collapsed width; it is stored in orgW as the reference for the advanced panel toggle.
        Me.Width = 510

        orgW = Me.Width
        ' Preference order is 1280x960, then 1024x768, then 640x480. If none is listed, ResX and
        ' ResY keep their previous values, which are 1024x768 at start.
        Dim resolutionList As List(Of WebCamera.CamResolution) = dynamicDotNetTwain1.ResolutionForCamList
        Dim res As Dynamsoft.DotNet.TWAIN.WebCamera.CamResolution
        res = resolutionList.Find(Function(p) p.Width = 1280 And p.Height = 960)
        If Not res Is Nothing Then
            ResX = res.Width
            ResY = res.Height
        Else
            res = resolutionList.Find(Function(p) p.Width = 1024 And p.Height = 768)
            If Not res Is Nothing Then
                ResX = res.Width
                ResY = res.Height
            Else
                res = resolutionList.Find(Function(p) p.Width = 640 And p.Height = 480)
                If Not res Is Nothing Then
                    ResX = res.Width
                    ResY = res.Height
                End If
            End If
        End If

        ' This one source name is always forced to 1024x768, whatever resolutions it lists.
        If dynamicDotNetTwain1.CurrentSourceName.ToUpper = "TRUST WEBCAM" Then
            ResX = 1024
            ResY = 768
        End If


        dynamicDotNetTwain1.ResolutionForCam = New WebCamera.CamResolution(ResX, ResY)

        ' The worker blocks in WaitForConnection off the UI thread. Its completion handler, raised
        ' back on the form's thread, processes the message and starts the next worker.
        bw = New BackgroundWorker
        My.Application.DoEvents()
        AddHandler bw.DoWork, AddressOf CreateNamedPipeServer
        AddHandler bw.RunWorkerCompleted, AddressOf DoWorkCompleted
        My.Application.DoEvents()
        bw.RunWorkerAsync()
        My.Application.DoEvents()

    End Sub


    ''' <summary>
    ''' Reopens the camera only when a different one is picked, and does so without reloading the
    ''' profile.
    ''' </summary>
    Private Sub cbxSources_SelectedIndexChanged(sender As System.Object, e As System.EventArgs)
        If cbxSources.SelectedIndex <> IndiceTelecameraAperta Then InitSelectedCamera(False)
    End Sub

    ''' <summary>
    ''' Selects and opens the combo's camera, picks its resolution with the same preference as
    ''' frmMain_Load, and resets rotation to entry 0. When reloadlastprofile is True, the profile
    ''' folder is created if needed and _last_profile.camprofile is applied; any failure there is
    ''' ignored.
    ''' </summary>
    Private Sub InitSelectedCamera(reloadlastprofile As Boolean)
        If cbxSources.SelectedIndex >= 0 And cbxSources.SelectedIndex < dynamicDotNetTwain1.SourceCount Then
            dynamicDotNetTwain1.SelectSourceByIndex(cbxSources.SelectedIndex)
            IndiceTelecameraAperta = cbxSources.SelectedIndex
            Dim resolutionList As List(Of WebCamera.CamResolution) = dynamicDotNetTwain1.ResolutionForCamList

            Dim rr As Dynamsoft.DotNet.TWAIN.WebCamera.CamResolution
            rr = resolutionList.Find(Function(p) p.Width = 1280 And p.Height = 960)
            If Not rr Is Nothing Then
                ResX = rr.Width
                ResY = rr.Height
            Else
                rr = resolutionList.Find(Function(p) p.Width = 1024 And p.Height = 768)
                If Not rr Is Nothing Then
                    ResX = rr.Width
                    ResY = rr.Height
                Else
                    rr = resolutionList.Find(Function(p) p.Width = 640 And p.Height = 480)
                    If Not rr Is Nothing Then
                        ResX = rr.Width
                        ResY = rr.Height
                    End If
                End If
            End If
            If dynamicDotNetTwain1.CurrentSourceName.ToUpper = "TRUST WEBCAM" Then
                ResX = 1024
                ResY = 768
            End If

            dynamicDotNetTwain1.ResolutionForCam = New WebCamera.CamResolution(ResX, ResY)
            ' Setting entry 0 raises cbxRotateType_SelectedIndexChanged, so the preview is
            ' unrotated before the source opens.
            cbxRotateType.SelectedIndex = 0
            If cbxRotateType.SelectedIndex >= 0 Then

                ResizeVideoWindow(cbxRotateType.SelectedIndex Mod 4)
                dynamicDotNetTwain1.OpenSource()

                If reloadlastprofile Then
                    Try
                        Directory.CreateDirectory(My.Application.Info.DirectoryPath + "\profile")
                        LoadParameterProfile(My.Application.Info.DirectoryPath + "\profile\_last_profile.camprofile")
                    Catch eee As Exception

                    End Try
                End If
            End If
        End If

        ' After opening, only a saved 180 is re-applied here; 90 and 270 are restored only by
        ' frmMain_Load.
        If File.Exists(My.Application.Info.DirectoryPath + "\rotated.ini") Then
            Dim angolarerot As Integer = CInt(File.ReadAllText(My.Application.Info.DirectoryPath + "\rotated.ini"))
            If angolarerot = 180 Then
                cbxRotateType.SelectedIndex = 2
            End If
        End If
    End Sub

    ''' <summary>
    ''' The rotate entry index is used as the numeric value of EnumVideoRotateType (for example,
    ''' entry 2 parses as value 2); the video window is then resized.
    ''' </summary>
    Private Sub cbxRotateType_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cbxRotateType.SelectedIndexChanged
        If cbxRotateType.SelectedIndex >= 0 Then
            dynamicDotNetTwain1.RotateVideo(CType([Enum].Parse(GetType(EnumVideoRotateType), Val(cbxRotateType.SelectedIndex)), EnumVideoRotateType))
            ResizeVideoWindow(cbxRotateType.SelectedIndex Mod 4)
        End If
    End Sub

    ''' <summary>
    ''' Places the video window at the container's top-left, at the container's full height with a
    ''' width of three quarters of that height; for example, height 400 gives 300x400. Nothing is
    ''' done while ResolutionForCam is missing or has a zero dimension.
    ''' </summary>
    Private Sub ResizeVideoWindow(iRotate As Integer)

        Dim CamR As WebCamera.CamResolution = dynamicDotNetTwain1.ResolutionForCam
        If CamR IsNot Nothing Then
            If CamR.Width > 0 And CamR.Height > 0 Then
                Dim h As Integer = PictureBoxWebCam.Height
                Dim w As Integer = CInt(PictureBoxWebCam.Height * 0.75)
                dynamicDotNetTwain1.ResizeVideoWindow(0, 0, w, h)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Captures one still to click.bmp. Both the button and pipe CAPTURE commands land here; pipe
    ''' commands pass the form as sender, so a GO reply is sent for them.
    ''' </summary>
    Private Sub cmdCattura_click(sender As Object, e As EventArgs) Handles cmdCattura.Click
        Try
            ' A source that reports zero for its brightness and for the brightness default,
            ' maximum and minimum is treated as lost and rebuilt by Reconnect before capturing.
            If dynamicDotNetTwain1.Brightness = 0 And
                dynamicDotNetTwain1.BrightnessDefaultValue = 0 And
                dynamicDotNetTwain1.BrightnessMaxValue = 0 And
                dynamicDotNetTwain1.BrightnessMinValue = 0 Then
                Reconnect()
            End If
            dynamicDotNetTwain1.RemoveAllImages()

            ' When the active width differs from ResX, the three scans run from smallest to
            ' largest, so the largest of 640x480, 1024x768 and 1280x960 that the source offers
            ' ends up active.
            If dynamicDotNetTwain1.ResolutionForCam.Width <> ResX Then
                For Each camr As WebCamera.CamResolution In dynamicDotNetTwain1.ResolutionForCamList
                    If camr.Width = 640 And camr.Height = 480 Then
                        dynamicDotNetTwain1.ResolutionForCam = camr
                        Exit For
                    End If
                Next
                For Each camr As WebCamera.CamResolution In dynamicDotNetTwain1.ResolutionForCamList
                    If camr.Width = 1024 And camr.Height = 768 Then
                        dynamicDotNetTwain1.ResolutionForCam = camr
                        Exit For
                    End If
                Next
                For Each camr As WebCamera.CamResolution In dynamicDotNetTwain1.ResolutionForCamList
                    If camr.Width = 1280 And camr.Height = 960 Then
                        dynamicDotNetTwain1.ResolutionForCam = camr
                        Exit For
                    End If
                Next
            End If

            If dynamicDotNetTwain1.SourceCount > 0 Then
                If Not Minimized Then My.Computer.Audio.Play(My.Application.Info.DirectoryPath + "\sound.wav")
                dynamicDotNetTwain1.AcquireImage()
                ' Writes the acquired image at index 0 as BMP, replacing any earlier click.bmp.
                dynamicDotNetTwain1.SaveAsBMP(My.Application.Info.DirectoryPath + "\click.bmp", 0)
                ' If the active width still differs from ResX, the file is reloaded, redrawn into
                ' a bitmap ResY wide and ResX high, and saved over itself. For example, ResX 640
                ' and ResY 480 from a CAPTURE message give a 480x640 image.
                If dynamicDotNetTwain1.ResolutionForCam.Width <> ResX Then
                    Dim bmp As New Bitmap(My.Application.Info.DirectoryPath + "\click.bmp")
                    Dim bmp2 As New Bitmap(ResY, ResX)
                    Dim g As Graphics = Graphics.FromImage(bmp2)
                    g.DrawImage(bmp, 0, 0, bmp2.Width + 1, bmp2.Height + 1)
                    g.Dispose()
                    ' The source bitmap is disposed before saving because a Bitmap loaded from a
                    ' file keeps that file open.
                    bmp.Dispose()
                    bmp2.Save(My.Application.Info.DirectoryPath + "\click.bmp")
                    bmp2.Dispose()

                End If
                ' riabilita la cattura da locale e da speech con control-cattura; 
                If sender IsNot cmdCattura Or (Control.ModifierKeys And Keys.Control) = Keys.Control Then RispondiAlMittente(ServerMittenteCattura, "GO")
            Else
                MessageBox.Show("No webcam source detected!")

            End If
        Catch exc As Exception
            MessageBox.Show(exc.Message)

        End Try
        ' Returns the window to minimized after the capture when Minimized is set.
        If Minimized Then Me.WindowState = FormWindowState.Minimized
    End Sub


    Private Sub tmrScatta_Tick(sender As Object, e As System.EventArgs) Handles tmrScatta.Tick

    End Sub

    ''' <summary>
    ''' Expands the form in steps of 200 until it is at least orgW+200 and shows GroupBox1, or
    ''' shrinks it in steps of 200 until it is at most orgW and hides the group box; with orgW at
    ''' 510, one step goes to 710 and back. Expansion runs only when the width equals orgW exactly.
    ''' </summary>
    Private Sub cmdAdvanced_Click(sender As System.Object, e As System.EventArgs) Handles cmdAdvanced.Click

        If Me.Width = orgW Then
            While (Me.Width < (orgW + 200))
                Me.Width = Me.Width + 200
                Application.DoEvents()
            End While
            cmdAdvanced.Text = "Hide Advanced"
            GroupBox1.Visible = True
            cmdAdvanced.Image = My.Resources.invisible_revert_icon_32


        Else
            AutoSize = False
            While Me.Width > orgW
                Me.Width = Me.Width - 200
            End While
            GroupBox1.Visible = False
            AutoSize = True
            cmdAdvanced.Text = "Show Advanced"
            cmdAdvanced.Image = My.Resources.eye_inv_icon_32
        End If

    End Sub

    ''' <summary>
    ''' Hides this form while the modal about box is open, placing the box 50 pixels to its right.
    ''' </summary>
    Private Sub cmdAbout_Click(sender As Object, e As EventArgs) Handles cmdAbout.Click
        Me.Visible = False
        Dim ffAbout As New about()

        ffAbout.Left = Me.Left + 50
        ffAbout.Top = Me.Top
        ffAbout.ShowDialog()
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. One server instance is created, blocks until a client connects,
    ''' exchanges a single message and is closed; -1 allows any number of server instances for the
    ''' name.
    ''' </summary>
    Private Sub CreateNamedPipeServer()
        pipeserver = New NamedPipeServerStream("PipeServerCAM", PipeDirection.InOut, -1)
        pipeserver.WaitForConnection()
        ProcessMessage(pipeserver)
        My.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Handshake: the server writes SelnoVel first and then reads one string as the command;
    ''' PipeMessageToServer is the client side of the same exchange. A read error leaves
    ''' MessaggioRicevuto empty, and the pipe is closed either way.
    ''' </summary>
    Private Sub ProcessMessage(pipeserverloc As NamedPipeServerStream)
        Try
            MessaggioRicevuto = ""
            Dim srw As StreamReadWriteToString = New StreamReadWriteToString(pipeserverloc)
            srw.WriteString("SelnoVel")
            MessaggioRicevuto = srw.ReadString()
        Catch ex As Exception
        End Try

        pipeserverloc.Close()

    End Sub

    ''' <summary>
    ''' Handles the message from the finished worker, then starts a new worker so the pipe accepts
    ''' its next client; messages are therefore handled one connection at a time.
    ''' </summary>
    Private Sub DoWorkCompleted()
        RecivedFromImageCut()
        bw = New BackgroundWorker
        AddHandler bw.DoWork, AddressOf CreateNamedPipeServer
        AddHandler bw.RunWorkerCompleted, AddressOf DoWorkCompleted
        My.Application.DoEvents()
        bw.RunWorkerAsync()
        My.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Commands are semicolon-separated: the first field names the command, and a last field
    ''' starting with PipeServer names the pipe to reply to. For example,
    ''' CAPTURE;480;640;PipeServerX sets ResY to 480 and ResX to 640, captures, and answers GO to
    ''' PipeServerX. An empty message gives one empty field and matches no case.
    ''' </summary>
    Private Sub RecivedFromImageCut()
        Dim msgvett As String() = Split(MessaggioRicevuto, ";")
        Dim ServerMittente As String = ""
        If msgvett(msgvett.Length - 1).Trim.StartsWith("PipeServer") Then ServerMittente = msgvett(msgvett.Length - 1).Trim
        Select Case msgvett(0)
            Case "MESSAGE"
                Try
                    Dim msg As String = msgvett(1)

                    ' A * hides the text box. A leading ! shows the rest in red; a leading ^ shows
                    ' it in light gray and brings the form on top; both restore a minimized
                    ' window. A MESSAGE with no second field throws and is ignored.
                    If msg = "*" Then
                        txtMessage.Visible = False
                    Else
                        txtMessage.Visible = True
                    End If
                    If msg.StartsWith("!") Then
                        txtMessage.ForeColor = Color.Red
                        txtMessage.Text = msg.Substring(1)
                        If Minimized Then
                            Me.WindowState = FormWindowState.Normal
                            My.Application.DoEvents()
                        End If
                    ElseIf msg.StartsWith("^") Then
                        txtMessage.ForeColor = Color.LightGray
                        txtMessage.Text = msg.Substring(1)
                        FormOnTop(Me, True)
                        If Minimized Then
                            Me.WindowState = FormWindowState.Normal
                            My.Application.DoEvents()
                        End If

                    Else
                        txtMessage.Text = msg
                        txtMessage.ForeColor = Color.LightGray

                    End If
                    Application.DoEvents()
                Catch ee As Exception

                End Try
            Case "CAPTURE"
                Try

                    ' Only with more than two fields are fields 1 and 2 taken as the new ResY and
                    ' ResX. Non-numeric values throw into the outer catch, and no capture happens.
                    If msgvett.Length > 2 Then
                        'vecchio formato ax;ay;bx;by 
                        Dim coord As String() = {msgvett(1), msgvett(2)}

                        ResX = coord(1)
                        ResY = coord(0)
                    End If
                    ServerMittenteCattura = ServerMittente
                    ' A failed capture is tried once more; a second failure is swallowed by the
                    ' outer handler.
                    Try
                        cmdCattura_click(Me, Nothing)
                    Catch eccc As Exception
                        cmdCattura_click(Me, Nothing)
                    End Try
                Catch ee As Exception

                End Try
                ' Cleared so that later button captures reply to the fixed pipes again.
                ServerMittenteCattura = ""
            Case "RECONNECT"
                Try
                    Reconnect()

                Catch ex As Exception

                End Try
            ' Answers CAMISSTARTED to the sender's pipe, or to both fixed pipes when no sender was
            ' named.
            Case "TESTCAMISSTARTED"
                RispondiAlMittente(ServerMittente, "CAMISSTARTED")
            Case "TOPMOST"
                Try
                    FormOnTop(Me, True)
                Catch ee As Exception

                End Try

        End Select
        My.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' With a named sender, only that pipe gets the reply; otherwise the reply goes to
    ''' PipeServerICCAM and then to PipeServerSC.
    ''' </summary>
    Private Sub RispondiAlMittente(ServerMittente As String, Risposta As String)
        If ServerMittente <> "" Then

            PipeMessageToServer(ServerMittente, Risposta)
        Else

            PipeMessageToServer("PipeServerICCAM", Risposta)
            PipeMessageToServer("PipeServerSC", Risposta)
        End If
    End Sub
    ''' <summary>
    ''' Client side of the SelnoVel handshake: connects to the local pipe, waiting 1 second and then
    ''' 4 more, and writes mess only if the server's first string is SelnoVel. A pipe that cannot be
    ''' reached is skipped silently; other errors are shown in a message box.
    ''' </summary>
    Public Sub PipeMessageToServer(ByVal ServerName As String, ByVal mess As String)
        Try

            Using pipeClient As New NamedPipeClientStream(".", ServerName, PipeDirection.InOut, _
                                                        PipeOptions.None, System.Security.Principal.TokenImpersonationLevel.Identification)

                Try
                    pipeClient.Connect(1000)

                Catch
                    Try
                        pipeClient.Connect(4000)

                    Catch ex As Exception
                        Exit Sub

                    End Try

                End Try
                If pipeClient.IsConnected = False Then Exit Sub
                Dim srw As New StreamReadWriteToString(pipeClient)

                If srw.ReadString() = "SelnoVel" Then srw.WriteString(mess)
            End Using
        Catch exx As Exception
            MsgBox(exx.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same shutdown as FormClosing: saves the camera index, releases the source and ends the
    ''' process.
    ''' </summary>
    Private Sub cmdExit_Click_1(sender As Object, e As EventArgs) Handles cmdExit.Click

        File.WriteAllText(My.Application.Info.DirectoryPath + "\CamIndex.ini", cbxSources.SelectedIndex)
        dynamicDotNetTwain1.CloseSource()
        dynamicDotNetTwain1.Dispose()
        dynamicDotNetTwain1 = Nothing
        End

    End Sub

    ''' <summary>
    ''' Cameras for which TelecameraConGuadagniRgb holds use frmRegolazioni, and the profile is
    ''' saved only on OK. Other cameras get the driver's property page, and the profile is always
    ''' saved afterwards.
    ''' </summary>
    Private Sub cmdSettings_Click(sender As Object, e As EventArgs) Handles cmdSettings.Click
        If TelecameraConGuadagniRgb(dynamicDotNetTwain1.CurrentSourceName) Then
            Dim ff As New frmRegolazioni With {.NomeTelecamera = dynamicDotNetTwain1.CurrentSourceName}
            If ff.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                ' Writes into the profile folder, which InitSelectedCamera(True) creates at
                ' startup.
                SaveParameterProfile(My.Application.Info.DirectoryPath + "\profile\_last_profile.camprofile")
            End If
            ff.Dispose()
        Else

            dynamicDotNetTwain1.DisplayPropertyPage()
            SaveParameterProfile(My.Application.Info.DirectoryPath + "\profile\_last_profile.camprofile")
        End If
    End Sub

    ''' <summary>
    ''' Replaces the TWAIN component with a fresh instance. The old one is removed, closed and
    ''' disposed; the new one gets fixed display properties, the license, the device types and the
    ''' video container again, is set to ResX by ResY and the combo's source, is added back and
    ''' opened. Every later use of dynamicDotNetTwain1 sees the new instance.
    ''' </summary>
    Private Sub Reconnect()
        Me.Controls.Remove(dynamicDotNetTwain1)
        dynamicDotNetTwain1.CloseSource()
        dynamicDotNetTwain1.Dispose()
        dynamicDotNetTwain1 = New Dynamsoft.DotNet.TWAIN.DynamicDotNetTwain()
        dynamicDotNetTwain1.AnnotationFillColor = System.Drawing.Color.Black
        dynamicDotNetTwain1.AnnotationPen = Nothing
        dynamicDotNetTwain1.AnnotationTextColor = System.Drawing.Color.Black
        dynamicDotNetTwain1.AnnotationTextFont = Nothing
        dynamicDotNetTwain1.BackColor = System.Drawing.Color.Black
        dynamicDotNetTwain1.BackgroundColor = 0
        dynamicDotNetTwain1.BackgroundFillColor = 0
        dynamicDotNetTwain1.Enabled = False
        dynamicDotNetTwain1.IfShowCancelDialogWhenImageTransfer = False
        dynamicDotNetTwain1.IfShowPrintUI = False
        dynamicDotNetTwain1.IfThrowException = False
        dynamicDotNetTwain1.Location = New System.Drawing.Point(297, 57)
        dynamicDotNetTwain1.LogLevel = CShort(1)
        dynamicDotNetTwain1.Margin = New System.Windows.Forms.Padding(0)
        dynamicDotNetTwain1.Name = "dynamicDotNetTwain1"
        dynamicDotNetTwain1.PDFConvertMode = EnumPDFConvertMode.PDFT_TEXT_IMAGE_SEPERATED_MODE
        dynamicDotNetTwain1.PDFMarginBottom = CType(0, UInteger)
        dynamicDotNetTwain1.PDFMarginLeft = CType(0, UInteger)
        dynamicDotNetTwain1.PDFMarginRight = CType(0, UInteger)
        dynamicDotNetTwain1.PDFMarginTop = CType(0, UInteger)
        dynamicDotNetTwain1.PDFXConformance = CType(0, UInteger)
        dynamicDotNetTwain1.ProductFamily = "Dynamic .NET TWAIN (.NET Framewor"
        dynamicDotNetTwain1.RightToLeft = System.Windows.Forms.RightToLeft.No
        dynamicDotNetTwain1.Size = New System.Drawing.Size(199, 267)
        dynamicDotNetTwain1.TabIndex = 13
        dynamicDotNetTwain1.VScrollBar = False
        dynamicDotNetTwain1.LicenseKeys = "YOUR-LICENSE-KEY"
        dynamicDotNetTwain1.SupportedDeviceType = EnumSupportedDeviceType.TWAINDSM_WIA
        dynamicDotNetTwain1.SetVideoContainer(PictureBoxWebCam)
        dynamicDotNetTwain1.ResolutionForCam = New WebCamera.CamResolution(ResX, ResY)
        ' The source is chosen by the combo index, so the same camera reopens;
        ' IndiceTelecameraAperta is left unchanged.
        dynamicDotNetTwain1.SelectSourceByIndex(cbxSources.SelectedIndex)
        Me.Controls.Add(dynamicDotNetTwain1)

        dynamicDotNetTwain1.OpenSource()
    End Sub

    ''' <summary>
    ''' A missing file changes nothing. For cameras matched by TelecameraConGuadagniRgb, the whole
    ''' set goes to ScriviProfilo. Otherwise each value and auto flag is written to the component,
    ''' with exposure and white balance going through RegolazioneCamera when Disponibile reports it
    ''' usable.
    ''' </summary>
    Private Sub LoadParameterProfile(filename As String)
        If File.Exists(filename) Then
            Dim ps As New ParameterSet()
            ps.LoadParametersSet(filename)
            If TelecameraConGuadagniRgb(dynamicDotNetTwain1.CurrentSourceName) Then
                ScriviProfilo(dynamicDotNetTwain1.CurrentSourceName, ps)
            Else
                dynamicDotNetTwain1.BklightComp = CInt(ps.BklightComp)
                dynamicDotNetTwain1.Brightness = ps.Brightness
                dynamicDotNetTwain1.Contrast = ps.Contrast
                dynamicDotNetTwain1.Gamma = CInt(ps.Gamma)
                dynamicDotNetTwain1.Hue = CInt(ps.Hue)
                dynamicDotNetTwain1.Saturation = CInt(ps.Saturation)
                dynamicDotNetTwain1.Sharpness = CInt(ps.Sharpness)

                dynamicDotNetTwain1.IfAutoBklightComp = ps.AutoBklightComp
                dynamicDotNetTwain1.IfAutoBright = ps.AutoBright
                dynamicDotNetTwain1.IfAutoContrast = ps.AutoContrast
                dynamicDotNetTwain1.IfAutoGamma = ps.AutoGamma
                dynamicDotNetTwain1.IfAutoHue = ps.AutoHue
                dynamicDotNetTwain1.IfAutoSaturation = ps.AutoSaturation
                dynamicDotNetTwain1.IfAutoSharpness = ps.AutoSharpness

                Dim rcEsp As New RegolazioneCamera(dynamicDotNetTwain1.CurrentSourceName, RegolazioneCamera.TipoRegolazione.Esposizione)
                If rcEsp.Disponibile Then
                    rcEsp.Imposta(CInt(ps.Exposure), ps.AutoExposure)
                Else
                    dynamicDotNetTwain1.Exposure = CInt(ps.Exposure)
                    dynamicDotNetTwain1.IfAutoExposure = ps.AutoExposure
                End If
                ' Each RegolazioneCamera is closed with Chiudi once its setting is applied, on
                ' both branches.
                rcEsp.Chiudi()
                Dim rcbb As New RegolazioneCamera(dynamicDotNetTwain1.CurrentSourceName, RegolazioneCamera.TipoRegolazione.BilanciamentoBianco)
                If rcbb.Disponibile Then
                    rcbb.Imposta(CInt(ps.WhiteBalance), ps.AutoWhiteBalance)
                Else
                    dynamicDotNetTwain1.WhiteBalance = CInt(ps.WhiteBalance)
                    dynamicDotNetTwain1.IfAutoWhiteBalance = ps.AutoWhiteBalance
                End If
                rcbb.Chiudi()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of LoadParameterProfile: gathers the current values into a ParameterSet and writes it
    ''' to filename. When Leggi cannot read exposure or white balance, the component's value is
    ''' stored with its auto flag False, so a later load turns that automatic mode off.
    ''' </summary>
    Private Sub SaveParameterProfile(filename As String)
        Dim ps As New ParameterSet()


        If TelecameraConGuadagniRgb(dynamicDotNetTwain1.CurrentSourceName) Then
            LeggiProfilo(dynamicDotNetTwain1.CurrentSourceName, ps)
            ps.SaveParametersSet(filename)
            Exit Sub
        End If

        ps.AutoBklightComp = dynamicDotNetTwain1.IfAutoBklightComp
        ps.AutoBright = dynamicDotNetTwain1.IfAutoBright
        ps.AutoContrast = dynamicDotNetTwain1.IfAutoContrast
        ps.AutoGamma = dynamicDotNetTwain1.IfAutoGamma
        ps.AutoHue = dynamicDotNetTwain1.IfAutoHue
        ps.AutoSaturation = dynamicDotNetTwain1.IfAutoSaturation
        ps.AutoSharpness = dynamicDotNetTwain1.IfAutoSharpness

        ps.BklightComp = dynamicDotNetTwain1.BklightComp
        ps.Brightness = dynamicDotNetTwain1.Brightness
        ps.Contrast = dynamicDotNetTwain1.Contrast
        ps.Gamma = dynamicDotNetTwain1.Gamma
        ps.Hue = dynamicDotNetTwain1.Hue
        ps.Saturation = dynamicDotNetTwain1.Saturation
        ps.Sharpness = dynamicDotNetTwain1.Sharpness

        Dim rcEsp As New RegolazioneCamera(dynamicDotNetTwain1.CurrentSourceName, RegolazioneCamera.TipoRegolazione.Esposizione)
        Dim valore As Integer = 0, auto As Boolean = False
        If rcEsp.Leggi(valore, auto) Then
            ps.Exposure = valore
            ps.AutoExposure = auto
        Else
            ps.Exposure = dynamicDotNetTwain1.Exposure
            ps.AutoExposure = False
        End If
        rcEsp.Chiudi()

        Dim rcBb As New RegolazioneCamera(dynamicDotNetTwain1.CurrentSourceName, RegolazioneCamera.TipoRegolazione.BilanciamentoBianco)
        ' Reset so that a failed white-balance read cannot carry over the exposure values.
        valore = 0 : auto = False
        If rcBb.Leggi(valore, auto) Then
            ps.WhiteBalance = valore
            ps.AutoWhiteBalance = auto
        Else
            ps.WhiteBalance = dynamicDotNetTwain1.WhiteBalance
            ps.AutoWhiteBalance = False
        End If
        rcBb.Chiudi()
        ps.SaveParametersSet(filename)
    End Sub

    ''' <summary>
    ''' Appends .camprofile unless the name already ends with it in any letter case; for example,
    ''' a.CAMPROFILE is kept as is. A cancelled dialog leaves FileName empty, and nothing is saved.
    ''' </summary>
    Private Sub cmdExport_Click(sender As Object, e As EventArgs) Handles cmdExport.Click
        Dim dlg As New SaveFileDialog With {.InitialDirectory = My.Application.Info.DirectoryPath + "\profile",
        .Filter = "Settings Camera Profile|*.camprofile"}
        dlg.ShowDialog()
        If dlg.FileName <> "" Then
            SaveParameterProfile(dlg.FileName + If(dlg.FileName.ToLower.EndsWith(".camprofile"), "", ".camprofile"))
        End If

    End Sub

    ''' <summary>
    ''' An imported profile is applied and then copied to _last_profile.camprofile, so it is also
    ''' reloaded on the next start; any error shows one message box.
    ''' </summary>
    Private Sub cmdImport_Click(sender As Object, e As EventArgs) Handles cmdImport.Click
        Dim dlg As New OpenFileDialog With {.InitialDirectory = My.Application.Info.DirectoryPath + "\profile",
        .Filter = "Settings Camera Profile|*.camprofile"}
        dlg.ShowDialog()
        If dlg.FileName <> "" Then
            Try

                LoadParameterProfile(dlg.FileName)
                SaveParameterProfile(My.Application.Info.DirectoryPath + "\profile\_last_profile.camprofile")
            Catch ecx As Exception
                MsgBox("Error reading cam profile file", vbCritical)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Fires on every selection change, including the one made in frmMain_Load, keeping
    ''' CamIndex.ini in step with the combo.
    ''' </summary>
    Private Sub cbxSources_SelectedIndexChanged_1(sender As System.Object, e As System.EventArgs) Handles cbxSources.SelectedIndexChanged
        File.WriteAllText(My.Application.Info.DirectoryPath + "\CamIndex.ini", cbxSources.SelectedIndex)
    End Sub


End Class
