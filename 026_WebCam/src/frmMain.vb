' Shows a live webcam preview through the Dynamsoft DynamicDotNetTwain control, lets the user
' choose the camera, the rotation and the image settings, and saves captured stills as click.bmp
' in the application folder. The chosen camera index, the rotation and the image parameters
' persist in CamIndex.ini, rotated.ini and profile\_last_profile.camprofile next to the
' executable. A BackgroundWorker hosts the named pipe server "PipeServerCAM", which takes one
' message per connection into MessaggioRicevuto. Its completion handler parses that message on the
' UI thread and then starts a fresh worker, so the server listens again after each message.
' Replies such as "GO" go back to other pipe servers as a client, and ResX/ResY are shared by
' startup, camera selection, capture and CAPTURE messages.
Imports System.IO.Pipes
Imports System.Text
Imports Microsoft.Win32
Imports Dynamsoft.DotNet.TWAIN
Public Class frmMain
    Private PercorsoFileCatturato As String = My.Application.Info.DirectoryPath
    Private NomeFileCatturato As String = "click.bmp"
    ''' <summary>
    ''' Target capture size. It starts at 1024x768 and is replaced by the first of 1280x960,
    ''' 1024x768 and 640x480 that the camera lists. A CAPTURE message can also set it, and captures
    ''' that come out at another width are rescaled to ResX x ResY.
    ''' </summary>
    Private ResX As Integer = 1024
    Private ResY As Integer = 768
    Private designWidth As Integer
    ''' <summary>
    ''' Collapsed form width, fixed at the end of Load (575). cmdAdvanced_Click compares the current
    ''' width with it to tell whether the advanced panel is shown.
    ''' </summary>
    Private orgW As Double
    Private bw As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Index of the source that InitSelectedCamera last selected; -1 until a camera is opened. It
    ''' lets a selection change to the already open camera skip reinitialising it.
    ''' </summary>
    Private IndiceTelecameraAperta As Integer = -1
    Private pipeserver As NamedPipeServerStream
    ''' <summary>
    ''' Written by ProcessMessage on the worker thread and read by RecivedFromImageCut on the UI
    ''' thread only after the worker has completed, so the two never touch it at once.
    ''' </summary>
    Private MessaggioRicevuto As String
    ''' <summary>
    ''' Pipe name of the program that asked for the current capture. cmdCattura_click replies to it;
    ''' an empty value makes the reply go to both default servers.
    ''' </summary>
    Private ServerMittenteCattura As String = ""

    Public Sub New()
        InitializeComponent()
        ' The license and device type are set before Load uses the control. Reconnect sets the
        ' same two values on its replacement instance, so a change here has to be made there as
        ' well.
        Me.dynamicDotNetTwain1.LicenseKeys = "YOUR-DYNAMSOFT-LICENSE-KEY"
        Me.dynamicDotNetTwain1.SupportedDeviceType = Enums.EnumSupportedDeviceType.SDT_TWAINDSM
    End Sub



    Private Sub frmMain_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub


    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Same shutdown steps as cmdExit_Click. End then terminates the process at once, including
        ' the pipe worker blocked in WaitForConnection.
        System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\CamIndex.ini", cbxSources.SelectedIndex)
        Me.dynamicDotNetTwain1.CloseSource()
        Me.dynamicDotNetTwain1.Dispose()
        Me.dynamicDotNetTwain1 = Nothing
        End
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.cmdAdvanced.Image = My.Resources.eye_inv_icon_32
        Try
            designWidth = Me.Width
            Me.Width = designWidth

            ' The video container is attached before any source is opened, so the preview renders
            ' into PictureBoxWebCam.
            Me.dynamicDotNetTwain1.SetVideoContainer(Me.PictureBoxWebCam)
            ' The rotation list is still empty here, so SelectedIndex is -1 and the handler's
            ' guard skips all its work.
            cbxRotateType_SelectedIndexChanged(cbxRotateType, Nothing)
            Dim iSourceIndex As Short

            For iSourceIndex = 0 To Me.dynamicDotNetTwain1.SourceCount - 1
                Dim s As String = Me.dynamicDotNetTwain1.SourceNameItems(iSourceIndex)
                If s IsNot Nothing Then Me.cbxSources.Items.Add(s)
            Next
            ' With no camera source the application stops right after the message box; nothing
            ' below runs.
            If Me.cbxSources.Items.Count = 0 Then MsgBox("OptiCrop cannot be started: Cam missing", MsgBoxStyle.Critical) : End
            ' Fills the rotation list with the labels 0, 90, 180 and 270 in that order.
            ' cbxRotateType_SelectedIndexChanged parses the position (0-3) as EnumVideoRotateType,
            ' so this order must match the enum.
            For iSourceIndex = 0 To 3
                Dim v As String = (90 * iSourceIndex).ToString & System.Text.Encoding.Unicode.GetString(New Byte() {&HB0, 0})
                Me.cbxRotateType.Items.Add(v)
            Next
            Me.cbxRotateType.SelectedIndex = 0
            Dim IndexSource As Integer = 0
            If IO.File.Exists(My.Application.Info.DirectoryPath & "\CamIndex.ini") Then
                Dim iTemp As Integer = 0
                If Integer.TryParse(IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\CamIndex.ini").Trim, iTemp) Then
                    ' Rejects stale indexes. If the file holds "3" but only two cameras exist,
                    ' index 0 is used.
                    If iTemp >= 0 And iTemp < Me.cbxSources.Items.Count Then
                        IndexSource = iTemp
                    End If
                End If
            End If
            ' This assignment fires only the Handles-wired cbxSources_SelectedIndexChanged_1,
            ' which rewrites CamIndex.ini. The handler that reopens the camera is attached on the
            ' next line, so the explicit InitSelectedCamera(True) below is the single open.
            Me.cbxSources.SelectedIndex = IndexSource
            AddHandler cbxSources.SelectedIndexChanged, AddressOf cbxSources_SelectedIndexChanged
            InitSelectedCamera(True)


            ' Applies the saved rotation after InitSelectedCamera, which reset it to 0 and only
            ' restores 180. Values 90, 180 and 270 map to list positions 1, 2 and 3; any other
            ' number leaves 0. Non-numeric text makes CInt throw, and the Catch shows the message.
            If IO.File.Exists(My.Application.Info.DirectoryPath & "\rotated.ini") Then
                Select Case CInt(IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\rotated.ini"))
                    Case 90
                        Me.cbxRotateType.SelectedIndex = 1
                    Case 180
                        Me.cbxRotateType.SelectedIndex = 2
                    Case 270
                        Me.cbxRotateType.SelectedIndex = 3

                End Select


            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Me.Left = Screen.PrimaryScreen.WorkingArea.Width - 1024
        Me.Top = 50
        Me.Width = 575
        orgW = Me.Width

        FormOnTop(Me, True)

        ' Repeats InitSelectedCamera's preference for the current source. If the list offers
        ' 1280x960 and 640x480, ResX/ResY become 1280x960; if it offers none of the three, the
        ' previous values stay.
        Dim maxRes As WebCamera.CamResolution = Me.dynamicDotNetTwain1.ResolutionForCamList.Find(Function(p) p.Width = 1280 And p.Height = 960)
        If maxRes IsNot Nothing Then
            ResX = maxRes.Width
            ResY = maxRes.Height
        Else
            maxRes = Me.dynamicDotNetTwain1.ResolutionForCamList.Find(Function(p) p.Width = 1024 And p.Height = 768)
            If maxRes IsNot Nothing Then
                ResX = maxRes.Width
                ResY = maxRes.Height
            Else
                maxRes = Me.dynamicDotNetTwain1.ResolutionForCamList.Find(Function(p) p.Width = 640 And p.Height = 480)
                If maxRes IsNot Nothing Then
                    ResX = maxRes.Width
                    ResY = maxRes.Height
                End If

            End If
        End If
        ' A source whose upper-cased name equals this fixed string is forced to 1024x768, whatever
        ' its list offers.
        If Me.dynamicDotNetTwain1.CurrentSourceName.ToUpper = "TRUST WEBCAM" Then
            ResX = 1024
            ResY = 768

        End If

        Me.dynamicDotNetTwain1.ResolutionForCam = New WebCamera.CamResolution(ResX, ResY)
        My.Application.DoEvents()

        bw = New System.ComponentModel.BackgroundWorker
        My.Application.DoEvents()
        ' Worker handlers: DoWork blocks in CreateNamedPipeServer until one client has sent its
        ' message. RunWorkerCompleted then dispatches that message and starts the next worker.
        AddHandler bw.DoWork, New System.ComponentModel.DoWorkEventHandler(AddressOf CreateNamedPipeServer)
        AddHandler bw.RunWorkerCompleted, New System.ComponentModel.RunWorkerCompletedEventHandler(AddressOf Me.DoWorkCompleted)
        My.Application.DoEvents()

        Me.bw.RunWorkerAsync()
        My.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Attached with AddHandler only after Load has restored the index. It reopens a camera only
    ''' when the user picks a different one, and passes False so the saved profile is not reapplied.
    ''' </summary>
    Private Sub cbxSources_SelectedIndexChanged(sender As Object, e As EventArgs)
        If Me.cbxSources.SelectedIndex <> IndiceTelecameraAperta Then
            InitSelectedCamera(False)

        End If
    End Sub

    ''' <summary>
    ''' Opens the camera at cbxSources.SelectedIndex. It picks the resolution, resets the rotation
    ''' to 0 (which fires the rotation handler), sizes the preview and opens the source. When
    ''' reloadlastprofile is True it then applies the saved parameter profile. An index outside the
    ''' source list skips all of this, but the rotated.ini step at the end still runs.
    ''' </summary>
    Private Sub InitSelectedCamera(reloadlastprofile As Boolean)
        If Me.cbxSources.SelectedIndex >= 0 And Me.cbxSources.SelectedIndex < Me.dynamicDotNetTwain1.SourceCount Then
            Me.dynamicDotNetTwain1.SelectSourceByIndex(Me.cbxSources.SelectedIndex)
            IndiceTelecameraAperta = Me.cbxSources.SelectedIndex
            Dim maxRes As WebCamera.CamResolution = Me.dynamicDotNetTwain1.ResolutionForCamList.Find(Function(p) p.Width = 1280 And p.Height = 960)
            If maxRes IsNot Nothing Then
                ResX = maxRes.Width
                ResY = maxRes.Height
            Else
                maxRes = Me.dynamicDotNetTwain1.ResolutionForCamList.Find(Function(p) p.Width = 1024 And p.Height = 768)
                If maxRes IsNot Nothing Then
                    ResX = maxRes.Width
                    ResY = maxRes.Height
                Else
                    maxRes = Me.dynamicDotNetTwain1.ResolutionForCamList.Find(Function(p) p.Width = 640 And p.Height = 480)
                    If maxRes IsNot Nothing Then
                        ResX = maxRes.Width
                        ResY = maxRes.Height
                    End If

                End If
            End If
            If Me.dynamicDotNetTwain1.CurrentSourceName.ToUpper = "TRUST WEBCAM" Then
                ResX = 1024
                ResY = 768

            End If

            Me.dynamicDotNetTwain1.ResolutionForCam = New WebCamera.CamResolution(ResX, ResY)

            ' Setting index 0 raises cbxRotateType_SelectedIndexChanged, which rotates the video
            ' back to the first enum value before the source is opened.
            Me.cbxRotateType.SelectedIndex = 0
            If Me.cbxRotateType.SelectedIndex >= 0 Then
                ResizeVideoWindow(Me.cbxRotateType.SelectedIndex Mod 4)

                Me.dynamicDotNetTwain1.OpenSource()
                If reloadlastprofile Then
                    Try
                        ' Creates the profile folder first so that later saves of
                        ' _last_profile.camprofile have a folder to write to. A missing or
                        ' unreadable profile is ignored here.
                        IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\profile")
                        LoadParameterProfile(My.Application.Info.DirectoryPath & "\profile\_last_profile.camprofile")
                    Catch ex As Exception

                    End Try

                End If
            End If
        End If
        ' Only 180 is reapplied here, so a change of camera keeps a half-turn setting. Load itself
        ' maps 90 and 270 afterwards.
        If IO.File.Exists(My.Application.Info.DirectoryPath & "\rotated.ini") Then
            Dim iRotate As Integer = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\rotated.ini")
            If iRotate = 180 Then
                Me.cbxRotateType.SelectedIndex = 2
            End If

        End If
    End Sub

    Private Sub cbxRotateType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbxRotateType.SelectedIndexChanged
        If Me.cbxRotateType.SelectedIndex >= 0 Then
            ' Turns the list position into the enum through its text. Position 2 becomes "2",
            ' which parses to the member with value 2. The window is then resized for the new
            ' rotation.
            Me.dynamicDotNetTwain1.RotateVideo(System.Enum.Parse(GetType(Enums.EnumVideoRotateType), CStr(Val((Me.cbxRotateType.SelectedIndex)))))
            ResizeVideoWindow(Me.cbxRotateType.SelectedIndex Mod 4)
        End If
    End Sub
    ''' <summary>
    ''' Fits the preview height to the camera's aspect ratio at the picture box's width. With width
    ''' 267 and 1280x960, H = 267*960/1280 = 200.25, stored as 200. A missing or zero-sized
    ''' resolution leaves the window unchanged.
    ''' </summary>
    Private Sub ResizeVideoWindow(ByVal iRotate As Integer)
        Dim res As WebCamera.CamResolution
        res = Me.dynamicDotNetTwain1.ResolutionForCam
        If res IsNot Nothing Then
            If res.Width > 0 And res.Height > 0 Then
                Dim W As Integer = Me.PictureBoxWebCam.Width
                Dim H As Integer = Me.PictureBoxWebCam.Width * res.Height / res.Width
                Me.dynamicDotNetTwain1.ResizeVideoWindow(0, 0, W, H)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs for the Capture button and, with sender Me, for a pipe CAPTURE message. It reconnects
    ''' when the driver reports all brightness values as zero. It then acquires one frame into
    ''' click.bmp, rescales it to ResX x ResY when the camera width differs, and replies "GO" when
    ''' the capture is due one.
    ''' </summary>
    Private Sub cmdCattura_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCattura.Click
        Try
            ' Brightness, its default, its maximum and its minimum all reading zero is taken as a
            ' lost camera, and the control is rebuilt before acquiring.
            If Me.dynamicDotNetTwain1.Brightness = 0 And Me.dynamicDotNetTwain1.BrightnessDefaultValue = 0 And Me.dynamicDotNetTwain1.BrightnessMaxValue = 0 And Me.dynamicDotNetTwain1.BrightnessMinValue = 0 Then
                Reconnect()
            End If
            ' Empties the image buffer, so the frame saved at index 0 below is the one just
            ' acquired.
            Me.dynamicDotNetTwain1.RemoveAllImages()
            ' When the active width is not ResX, the three loops run in order 640, 1024, 1280.
            ' Each one found overwrites the previous, so the largest of those listed becomes
            ' active.
            If Me.dynamicDotNetTwain1.ResolutionForCam.Width <> ResX Then
                For Each r640 As WebCamera.CamResolution In Me.dynamicDotNetTwain1.ResolutionForCamList
                    If r640.Width = 640 And r640.Height = 480 Then
                        Me.dynamicDotNetTwain1.ResolutionForCam = r640
                        Exit For
                    End If
                Next
                For Each r1024 As WebCamera.CamResolution In Me.dynamicDotNetTwain1.ResolutionForCamList
                    If r1024.Width = 1024 And r1024.Height = 768 Then
                        Me.dynamicDotNetTwain1.ResolutionForCam = r1024
                        Exit For
                    End If
                Next
                For Each r1280 As WebCamera.CamResolution In Me.dynamicDotNetTwain1.ResolutionForCamList
                    If r1280.Width = 1280 And r1280.Height = 960 Then
                        Me.dynamicDotNetTwain1.ResolutionForCam = r1280
                        Exit For
                    End If
                Next
            End If

            If Me.dynamicDotNetTwain1.SourceCount > 0 Then
                ' The shutter sound plays only when DefinizioniFORMONTOP.Minimized is False.
                If Not DefinizioniFORMONTOP.Minimized Then
                    My.Computer.Audio.Play(My.Application.Info.DirectoryPath & "\sound.wav")


                End If


                Me.dynamicDotNetTwain1.AcquireImage()
                Me.dynamicDotNetTwain1.SaveAsBMP(My.Application.Info.DirectoryPath & "\click.bmp", 0)

                ' Example: CAPTURE;800;600 sets ResX to 800. A camera listing 1280x960 captures at
                ' 1280, and the saved file is redrawn onto an 800x600 bitmap.
                If Me.dynamicDotNetTwain1.ResolutionForCam.Width <> ResX Then
                    Dim g As Graphics
                    Dim output As Bitmap
                    Dim input As Bitmap
                    ' Loads the file through a MemoryStream of its bytes, so the Bitmap holds no
                    ' lock on click.bmp and the same path can be overwritten below.
                    input = New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes(My.Application.Info.DirectoryPath & "\click.bmp")))
                    output = New Bitmap(ResX, ResY)
                    g = Graphics.FromImage(output)
                    g.DrawImage(input, 0, 0, output.Width + 1, output.Height + 1)
                    g.Dispose()
                    input.Dispose()
                    ' Read and written through IO.File, as the other files of the program, so the path also works under Mono.
                    ' Saving a new Bitmap by name writes PNG data; the stream save keeps that.
                    Using f As IO.FileStream = IO.File.Create(My.Application.Info.DirectoryPath & "\click.bmp")
                        output.Save(f, Imaging.ImageFormat.Png)
                    End Using
                    output.Dispose()
                End If

                ' "GO" is sent when the call did not come from the button (a pipe CAPTURE) or when
                ' Ctrl is held during a button click. A plain button click has an empty
                ' ServerMittenteCattura, so the reply goes to both default servers.
                If sender IsNot Me.cmdCattura Or Keys.Control = (Control.ModifierKeys And Keys.Control) Then


                    RispondiAlMittente(ServerMittenteCattura, "GO")
                End If
            Else
                MessageBox.Show("No webcam source detected!")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        ' Returns the window to minimized after a capture when DefinizioniFORMONTOP.Minimized is
        ' set.
        If DefinizioniFORMONTOP.Minimized Then Me.WindowState = FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' Persists the camera index and releases the source, the same steps FormClosing takes, then
    ''' ends the process.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\CamIndex.ini", cbxSources.SelectedIndex)
        Me.dynamicDotNetTwain1.CloseSource()
        Me.dynamicDotNetTwain1.Dispose()
        Me.dynamicDotNetTwain1 = Nothing
        End
    End Sub
    Private Sub tmrScatta_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrScatta.Tick

    End Sub

    ''' <summary>
    ''' Toggles the advanced panel by width. From the collapsed 575 it grows in 200-pixel steps
    ''' until at least orgW+200 (one step, to 775). Collapsing turns AutoSize off so the form can
    ''' shrink, steps back down to orgW or below, and then turns AutoSize on again.
    ''' </summary>
    Private Sub cmdAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdvanced.Click
        If Me.Width = orgW Then
            While Me.Width < (orgW + 200)
                Me.Width = Me.Width + 200
                Application.DoEvents()
            End While
            Me.cmdAdvanced.Text = "Hide Advanced"
            Me.GroupBox1.Visible = True
            Me.cmdAdvanced.Image = My.Resources.invisible_revert_icon_32

        Else
            Me.AutoSize = False
            While Me.Width > orgW
                Me.Width = Me.Width - 200
            End While
            Me.GroupBox1.Visible = False
            Me.AutoSize = True
            Me.cmdAdvanced.Text = "Show Advanced"
            Me.cmdAdvanced.Image = My.Resources.eye_inv_icon_32
        End If
    End Sub

    Private Sub cmdAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAbout.Click
        ' The main form is hidden while the modal About dialog is open and shown again when it
        ' closes.
        Me.Visible = False
        Dim f As New about
        f.Left = Me.Left + 50
        f.Top = Me.Top
        f.ShowDialog()
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. The instance count of -1 allows any number of server instances
    ''' with this name. WaitForConnection blocks until a client connects, and ProcessMessage handles
    ''' exactly one exchange before the method returns and completes the worker.
    ''' </summary>
    Private Sub CreateNamedPipeServer()
        Me.pipeserver = New NamedPipeServerStream("PipeServerCAM",
                                             PipeDirection.InOut, -1)
        Me.pipeserver.WaitForConnection()
        ProcessMessage(Me.pipeserver)
        My.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Clears MessaggioRicevuto first, so a failed exchange leaves an empty message, which matches
    ''' no command. Any exception is swallowed, and the pipe is closed in every case.
    ''' </summary>
    Private Sub ProcessMessage(pipeserverloc As NamedPipeServerStream)
        Try
            MessaggioRicevuto = ""
            Dim sr As New StreamReadWriteToString(pipeserverloc)
            ' Handshake order: the server sends "SelnoVel" first and then reads exactly one string.
            ' PipeMessageToServer does the mirror image as a client. Both sides must keep this
            ' order, or each waits for the other.
            sr.WriteString("SelnoVel")
            Dim txt As String = sr.ReadString()
            MessaggioRicevuto = txt
        Catch ex As Exception
        End Try
        pipeserverloc.Close()
    End Sub
    ''' <summary>
    ''' Runs on the UI thread, because the worker was started from it, so RecivedFromImageCut may
    ''' touch controls. A new worker is started only after the message has been handled, and clients
    ''' that connect in between find no listening server.
    ''' </summary>
    Private Sub DoWorkCompleted()
        RecivedFromImageCut()

        Me.bw = New System.ComponentModel.BackgroundWorker
        AddHandler bw.DoWork, New System.ComponentModel.DoWorkEventHandler(AddressOf CreateNamedPipeServer)
        AddHandler bw.RunWorkerCompleted, New System.ComponentModel.RunWorkerCompletedEventHandler(AddressOf Me.DoWorkCompleted)
        My.Application.DoEvents()
        Me.bw.RunWorkerAsync()
        My.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Dispatches a ";"-separated message whose first field is the command and whose last field,
    ''' when it starts with "PipeServer", names the sender. Example: "CAPTURE;1280;960;PipeServerSC"
    ''' sets ResX=1280 and ResY=960, captures, and replies "GO" to PipeServerSC. An empty message
    ''' splits to one empty field and matches no case.
    ''' </summary>
    Private Sub RecivedFromImageCut()
        Dim pars() As String = Split(MessaggioRicevuto, ";")
        Dim FromApp As String = ""
        If pars(pars.Length - 1).Trim.StartsWith("PipeServer") Then FromApp = pars(pars.Length - 1).Trim
        Select Case pars(0)
            Case "MESSAGE"
                Try

                    ' "*" hides the text box. A leading "!" shows the rest in red, and a leading
                    ' "^" shows it in light gray; both bring the form forward and restore it when
                    ' minimized. Any other text is shown plainly in light gray.
                    Select Case pars(1)
                        Case "*"
                            txtMessage.Visible = False
                        Case Else
                            txtMessage.Visible = True
                    End Select
                    If pars(1).StartsWith("!") Then
                        txtMessage.ForeColor = Color.Red
                        txtMessage.Text = pars(1).Substring(1)
                        FormOnTop(Me, True)
                        If DefinizioniFORMONTOP.Minimized Then
                            Me.WindowState = Windows.Forms.FormWindowState.Normal
                            My.Application.DoEvents()
                        End If

                    ElseIf pars(1).StartsWith("^") Then
                        txtMessage.ForeColor = Color.LightGray
                        txtMessage.Text = pars(1).Substring(1)
                        FormOnTop(Me, True)
                        If DefinizioniFORMONTOP.Minimized Then
                            Me.WindowState = Windows.Forms.FormWindowState.Normal
                            My.Application.DoEvents()
                        End If
                    Else
                        txtMessage.Text = pars(1)
                        txtMessage.ForeColor = Color.LightGray
                    End If

                    Application.DoEvents()
                Catch ex As Exception

                End Try

            Case "CAPTURE"

                Try
                    ' The resolution is taken only when at least three fields exist.
                    ' "CAPTURE;PipeServerSC" keeps the current ResX/ResY. Non-numeric sizes throw
                    ' in the conversion, and the outer Catch then skips the capture.
                    If pars.Length > 2 Then
                        Dim res() As String = {pars(1), pars(2)}
                        ResX = res(0)
                        ResY = res(1)
                    End If
                    ' Set before the capture because cmdCattura_click reads it for the "GO" reply.
                    ' It is cleared afterwards so later button captures reply to the default
                    ' servers.
                    ServerMittenteCattura = FromApp
                    Try
                        cmdCattura_click(Me, Nothing)
                    Catch ex As Exception
                        Me.cmdCattura_click(Me, Nothing)

                    End Try

                Catch ex As Exception

                End Try
                ServerMittenteCattura = ""
            Case "RECONNECT"
                Try
                    Reconnect()
                Catch ex As Exception

                End Try

            Case "TESTCAMISSTARTED"
                ' Answers a liveness probe to the sender, or to both default servers when the
                ' message named none.
                RispondiAlMittente(FromApp, "CAMISSTARTED")

            Case "TOPMOST"
                Try
                    FormOnTop(Me, True)
                Catch ex As Exception

                End Try

        End Select
        My.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' An empty target sends the same reply to PipeServerICCAM and then to PipeServerSC. Each send
    ''' can wait through its own connect timeouts.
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
    ''' Client side of the handshake. It tries to connect to the local pipe for 1 s and then for 4 s
    ''' more, so an absent server can hold the caller up to about 5 s. If the server's first string
    ''' is not "SelnoVel", nothing is sent. Connect failures return silently; other errors are shown
    ''' in a message box.
    ''' </summary>
    Sub PipeMessageToServer(ByVal ServerName As String, ByVal mess As String)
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
                If pipeClient.IsConnected = False Then
                    Exit Sub
                End If
                Dim sr As StreamReadWriteToString = New StreamReadWriteToString(pipeClient)
                If sr.ReadString = "SelnoVel" Then
                    sr.WriteString(mess)
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub



    ''' <summary>
    ''' Cameras for which ProfiloCamera.TelecameraConGuadagniRgb is True get the frmRegolazioni
    ''' dialog, and the profile is saved only on OK. Any other camera gets the driver's property
    ''' page, and the profile is saved unconditionally once that call returns.
    ''' </summary>
    Private Sub cmdSettings_Click(sender As Object, e As EventArgs) Handles cmdSettings.Click
        If ProfiloCamera.TelecameraConGuadagniRgb(dynamicDotNetTwain1.CurrentSourceName) Then
            Dim f As New frmRegolazioni
            f.NomeTelecamera = dynamicDotNetTwain1.CurrentSourceName
            If f.ShowDialog(Me) = DialogResult.OK Then
                SaveParameterProfile(My.Application.Info.DirectoryPath & "\profile\_last_profile.camprofile")
            End If
            f.Dispose()
        Else
            Me.dynamicDotNetTwain1.DisplayPropertyPage()
            SaveParameterProfile(My.Application.Info.DirectoryPath & "\profile\_last_profile.camprofile")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the capture control from scratch. It removes and disposes the old one, sets the new
    ''' instance's properties, and re-sets the license and device type as the constructor does. It
    ''' then reattaches the preview container, applies ResX/ResY, selects the same list index, adds
    ''' the control back to the form and opens the source. It is called when capture sees all-zero
    ''' brightness and on a RECONNECT message.
    ''' </summary>
    Private Sub Reconnect()
        Me.Controls.Remove(Me.dynamicDotNetTwain1)
        Me.dynamicDotNetTwain1.CloseSource()
        Me.dynamicDotNetTwain1.Dispose()

        Me.dynamicDotNetTwain1 = New DynamicDotNetTwain
        Me.dynamicDotNetTwain1.AnnotationFillColor = System.Drawing.Color.Black
        Me.dynamicDotNetTwain1.AnnotationPen = Nothing
        Me.dynamicDotNetTwain1.AnnotationTextColor = System.Drawing.Color.Black
        Me.dynamicDotNetTwain1.AnnotationTextFont = Nothing
        Me.dynamicDotNetTwain1.BackColor = System.Drawing.Color.Black
        Me.dynamicDotNetTwain1.BackgroundColor = 0
        Me.dynamicDotNetTwain1.BackgroundFillColor = 0
        Me.dynamicDotNetTwain1.Enabled = False
        Me.dynamicDotNetTwain1.IfShowCancelDialogWhenImageTransfer = False
        Me.dynamicDotNetTwain1.IfShowPrintUI = False
        Me.dynamicDotNetTwain1.IfThrowException = False
        Me.dynamicDotNetTwain1.Location = New System.Drawing.Point(289, 57)
        Me.dynamicDotNetTwain1.LogLevel = 1
        Me.dynamicDotNetTwain1.Margin = New System.Windows.Forms.Padding(0)
        Me.dynamicDotNetTwain1.Name = "dynamicDotNetTwain1"
        Me.dynamicDotNetTwain1.PDFConvertMode = Enums.EnumPDFConvertMode.CM_RENDERALL
        Me.dynamicDotNetTwain1.PDFMarginBottom = 0UI
        Me.dynamicDotNetTwain1.PDFMarginLeft = 0UI
        Me.dynamicDotNetTwain1.PDFMarginRight = 0UI
        Me.dynamicDotNetTwain1.PDFMarginTop = 0UI
        Me.dynamicDotNetTwain1.PDFXConformance = 0UI
        Me.dynamicDotNetTwain1.ProductFamily = "Dynamic .NET TWAIN (.NET Framewor"
        Me.dynamicDotNetTwain1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.dynamicDotNetTwain1.Size = New System.Drawing.Size(267, 199)
        Me.dynamicDotNetTwain1.TabIndex = 13
        Me.dynamicDotNetTwain1.VScrollBar = False

        Me.dynamicDotNetTwain1.LicenseKeys = "YOUR-DYNAMSOFT-LICENSE-KEY"
        Me.dynamicDotNetTwain1.SupportedDeviceType = Enums.EnumSupportedDeviceType.SDT_TWAINDSM

        Me.dynamicDotNetTwain1.SetVideoContainer(Me.PictureBoxWebCam)
        Me.dynamicDotNetTwain1.ResolutionForCam = New WebCamera.CamResolution(ResX, ResY)
        Me.dynamicDotNetTwain1.SelectSourceByIndex(Me.cbxSources.SelectedIndex)
        Me.Controls.Add(Me.dynamicDotNetTwain1)
        dynamicDotNetTwain1.OpenSource()
    End Sub

    ''' <summary>
    ''' A missing file changes nothing. For cameras with RGB gains the whole set goes to
    ''' ProfiloCamera.ScriviProfilo; for others each property is written to the control.
    ''' </summary>
    Private Sub LoadParameterProfile(filename As String)
        If IO.File.Exists(filename) Then
            Dim ParSet As New ParameterSet
            ParSet.LoadParametersSet(filename)

            If ProfiloCamera.TelecameraConGuadagniRgb(dynamicDotNetTwain1.CurrentSourceName) Then
                ProfiloCamera.ScriviProfilo(dynamicDotNetTwain1.CurrentSourceName, ParSet)

            Else
                dynamicDotNetTwain1.BklightComp = ParSet.BklightComp
                dynamicDotNetTwain1.Brightness = ParSet.Brightness
                dynamicDotNetTwain1.Contrast = ParSet.Contrast
                dynamicDotNetTwain1.Gamma = ParSet.Gamma
                dynamicDotNetTwain1.Hue = ParSet.Hue
                dynamicDotNetTwain1.Saturation = ParSet.Saturation
                dynamicDotNetTwain1.Sharpness = ParSet.Sharpness
                dynamicDotNetTwain1.IfAutoBklightComp = ParSet.AutoBklightComp
                dynamicDotNetTwain1.IfAutoBright = ParSet.AutoBright
                dynamicDotNetTwain1.IfAutoContrast = ParSet.AutoContrast
                dynamicDotNetTwain1.IfAutoGamma = ParSet.AutoGamma
                dynamicDotNetTwain1.IfAutoHue = ParSet.AutoHue
                dynamicDotNetTwain1.IfAutoSaturation = ParSet.AutoSaturation
                dynamicDotNetTwain1.IfAutoSharpness = ParSet.AutoSharpness
                ' Exposure and white balance go through RegolazioneCamera when it reports
                ' Disponibile, and otherwise through the control's own properties. Each
                ' RegolazioneCamera is closed with Chiudi on both paths.
                Dim rEsposizione As New RegolazioneCamera(dynamicDotNetTwain1.CurrentSourceName, RegolazioneCamera.TipoRegolazione.Esposizione)
                If rEsposizione.Disponibile Then
                    rEsposizione.Imposta(ParSet.Exposure, ParSet.AutoExposure)
                Else
                    dynamicDotNetTwain1.Exposure = ParSet.Exposure
                    dynamicDotNetTwain1.IfAutoExposure = ParSet.AutoExposure
                End If
                rEsposizione.Chiudi()
                Dim rWhiteBalance As New RegolazioneCamera(dynamicDotNetTwain1.CurrentSourceName, RegolazioneCamera.TipoRegolazione.BilanciamentoBianco)
                If rWhiteBalance.Disponibile Then
                    rWhiteBalance.Imposta(ParSet.WhiteBalance, ParSet.AutoWhiteBalance)
                Else
                    dynamicDotNetTwain1.WhiteBalance = ParSet.WhiteBalance
                    dynamicDotNetTwain1.IfAutoWhiteBalance = ParSet.AutoWhiteBalance
                End If
                rWhiteBalance.Chiudi()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of LoadParameterProfile. For RGB-gain cameras the set is filled by
    ''' ProfiloCamera.LeggiProfilo; otherwise it is filled from the control's properties. Exposure
    ''' and white balance are read through RegolazioneCamera when Leggi succeeds.
    ''' </summary>
    Private Sub SaveParameterProfile(filename As String)
        Dim ParSet As New ParameterSet


        If ProfiloCamera.TelecameraConGuadagniRgb(dynamicDotNetTwain1.CurrentSourceName) Then
            ProfiloCamera.LeggiProfilo(dynamicDotNetTwain1.CurrentSourceName, ParSet)

            ParSet.SaveParametersSet(filename)
        Else
            ParSet.AutoBklightComp = dynamicDotNetTwain1.IfAutoBklightComp
            ParSet.AutoBright = dynamicDotNetTwain1.IfAutoBright
            ParSet.AutoContrast = dynamicDotNetTwain1.IfAutoContrast
            ParSet.AutoGamma = dynamicDotNetTwain1.IfAutoGamma
            ParSet.AutoHue = dynamicDotNetTwain1.IfAutoHue
            ParSet.AutoSaturation = dynamicDotNetTwain1.IfAutoSaturation
            ParSet.AutoSharpness = dynamicDotNetTwain1.IfAutoSharpness
            ParSet.BklightComp = dynamicDotNetTwain1.BklightComp
            ParSet.Brightness = dynamicDotNetTwain1.Brightness
            ParSet.Contrast = dynamicDotNetTwain1.Contrast
            ParSet.Gamma = dynamicDotNetTwain1.Gamma
            ParSet.Hue = dynamicDotNetTwain1.Hue
            ParSet.Saturation = dynamicDotNetTwain1.Saturation
            ParSet.Sharpness = dynamicDotNetTwain1.Sharpness
            Dim rEsposizione As New RegolazioneCamera(dynamicDotNetTwain1.CurrentSourceName, RegolazioneCamera.TipoRegolazione.Esposizione)
            Dim iExposure As Integer = 0
            Dim AutoExp As Boolean = False
            If rEsposizione.Leggi(iExposure, AutoExp) Then
                ParSet.Exposure = iExposure
                ParSet.AutoExposure = AutoExp
            Else
                ParSet.Exposure = dynamicDotNetTwain1.Exposure
                ParSet.AutoExposure = False
            End If
            rEsposizione.Chiudi()

            Dim rWhiteBalance As New RegolazioneCamera(dynamicDotNetTwain1.CurrentSourceName, RegolazioneCamera.TipoRegolazione.BilanciamentoBianco)
            Dim iWhiteBalance As Integer = 0
            Dim AutoWhiteBal As Boolean = False
            If rWhiteBalance.Leggi(iWhiteBalance, AutoWhiteBal) Then
                ParSet.WhiteBalance = iWhiteBalance
                ParSet.AutoWhiteBalance = AutoWhiteBal
            Else
                ParSet.WhiteBalance = dynamicDotNetTwain1.WhiteBalance
                ParSet.AutoWhiteBalance = False
            End If
            rWhiteBalance.Chiudi()
            ParSet.SaveParametersSet(filename)
        End If


    End Sub

    Private Sub cmdExport_Click(sender As Object, e As EventArgs) Handles cmdExport.Click
        Dim bkg As New SaveFileDialog
        bkg.InitialDirectory = My.Application.Info.DirectoryPath & "\profile"
        bkg.Filter = "Settings Camera Profile|*.camprofile"

        bkg.ShowDialog()
        ' A cancelled dialog leaves FileName empty, so nothing is written. The extension is
        ' appended only when missing: "cam1" becomes "cam1.camprofile", while "X.CAMPROFILE" is
        ' kept because the check is case-insensitive.
        If bkg.FileName <> "" Then
            SaveParameterProfile(bkg.FileName & If((bkg.FileName.ToLower.EndsWith(".camprofile")), "", ".camprofile"))
        End If
    End Sub

    Private Sub cmdImport_Click(sender As Object, e As EventArgs) Handles cmdImport.Click
        Dim bkg As New OpenFileDialog
        bkg.InitialDirectory = My.Application.Info.DirectoryPath & "\profile"
        bkg.Filter = "Settings Camera Profile|*.camprofile"

        bkg.ShowDialog()
        If bkg.FileName <> "" Then
            Try
                LoadParameterProfile(bkg.FileName)
                ' After a successful load the settings are also saved as _last_profile.camprofile,
                ' so the next start reapplies the imported values. Any failure in either step
                ' shows the same generic error.
                SaveParameterProfile(My.Application.Info.DirectoryPath & "\profile\_last_profile.camprofile")
            Catch ex As Exception
                MsgBox("Error reading cam profile file", MsgBoxStyle.Critical)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Wired with Handles, so it runs on every selection change, including Load's programmatic one.
    ''' It runs alongside the handler added with AddHandler and keeps CamIndex.ini in step with the
    ''' list.
    ''' </summary>
    Private Sub cbxSources_SelectedIndexChanged_1(sender As Object, e As EventArgs) Handles cbxSources.SelectedIndexChanged
        System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\CamIndex.ini", cbxSources.SelectedIndex)
    End Sub

End Class
