' Ends a cutting session and returns the machine and the window to idle, starts the window from
' its settings file, connects to and disconnects from the CNC, and gathers the layer numbers used
' by a station's passes. cmdEndSub is the shared stop routine. The End button calls it with
' Automatico False and then clears the last-tool and position caches itself. It reads and clears
' shared flags such as FaseDiTaglio, LavorazioneON and the Machine caches. SourceInitialized sets
' PathSettings before the settings load, and cmdEndSub later uses that path to look for
' CicloAuto.FLG.
Imports VStudioWDLL.LavorazioneShared
Imports dorvoNix
Imports VStudioClass.EnumClass
Imports System
Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Tools"

    Public Sub cmdEndSub(Automatico As Boolean)
        VStudioWDLL.LavorazioneShared.RemoveFixedToolAccessory()

        VStudioWDLL.LavorazioneShared.VerificaPausaDaBarriere()


        Machine.Pause = False
        PausaFinePezzo = False
        LavorazioneON = False
        ' The tool and position caches are reset here only when no settings are loaded or
        ' MessaggiRidotti is off. -100 is the same value the code uses below for an unconfigured
        ' blade setting.
        If VSettings Is Nothing OrElse VSettings.MessaggiRidotti = False Then
            Machine.lastTool = ""
            Machine.lastBladePosition1 = -100
            Machine.lastBladePosition2 = -100
            Machine.lastHeadPosition1 = -100
            Machine.lastHeadPosition2 = -100
        End If
        ' Speed, acceleration and Last94 are reset whatever MessaggiRidotti says.
        Machine.lastSpeed = -100
        Machine.lastAcc = ""
        Last94 = 0

        ' On BELDENO this block runs only while a cut is in progress, and it depends on FaseDiTaglio
        ' still being True, which is cleared near the end of this method. M49 and Chr(2) are
        ' followed by a half-second wait before the common stop sequence.
        If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO And FaseDiTaglio Then

            VStudioWDLL.LavorazioneShared.OutCommand("M49")
            If System.IO.File.Exists(VStudioWDLL.LavorazioneShared.PathSettings & "\CicloAuto.FLG") Then
                Utility.PipeMessageToServer("EMERGENZA")
            End If
            VStudioWDLL.LavorazioneShared.OutCommand(Chr(2))
            Delay(0.5)

        End If

        ' This stop sequence is sent for every PLC type, with a 0.4 s wait before M37.
        VStudioWDLL.LavorazioneShared.OutCommand(Chr(16))
        VStudioWDLL.LavorazioneShared.OutCommand("&2")
        VStudioWDLL.LavorazioneShared.OutCommand(Chr(3))
        Delay(0.4)
        VStudioWDLL.LavorazioneShared.OutCommand("M37")
        VStudioWDLL.LavorazioneShared.PausaBarriereOFF()

        ' On BELDENO, @202#0 is sent only when the session is ended by hand.
        If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO And Automatico = False Then

            VStudioWDLL.LavorazioneShared.OutCommand("@202#0")

        End If

        '*******  AZZERA TUTTO

        VStudioWDLL.LavorazioneShared.OutCommand("M18")
        ' Releases the circular clamps of the active station: AB releases AB, and any other value
        ' releases CD.
        If StazioneAttiva = Stazioni.AB Then VStudioWDLL.LavorazioneShared.Bloccaggio(Bloccaggi.CIRCOLARI, Stazioni.AB, False) Else VStudioWDLL.LavorazioneShared.Bloccaggio(Bloccaggi.CIRCOLARI, Stazioni.CD, False)
        ' On two-station machines, T15 must finish executing before &2 is sent.
        If Machine.Stations = 2 Then

            VStudioWDLL.LavorazioneShared.OutCommand("T15")
            VStudioWDLL.LavorazioneShared.AttendiFineIstruzioni()
            VStudioWDLL.LavorazioneShared.OutCommand("&2")

        End If

        ' Clears the auto-start counters and the F-code state, with -100 again marking the
        ' positions as unknown.
        AutoStart = 0
        AutoStartPezzi = 0
        AutoStartDone = 0
        Fucode = ""
        Fpos1 = -100
        Fpos2 = -100
        ' A motorised knob sends the V and U axes to 0 and waits until both moves are done.
        If Machine.PomelloneMotorizzato Then
            OutCommand("G0 V0")
            OutCommand("G0 U0")
            AttendiFineIstruzioni()
        End If
        ' Only a manual end raises the blade and the head.
        If Not Automatico Then
            AlzaLama(0, 1)
            AlzaTesta()
        End If
        ' With two heads and an independent Z on head 2, a second raise is sent between M39 and
        ' M38.
        If Machine.HeadsNumber = 2 And Machine.RoxyZIndipendenteTesta2 Then
            OutCommand("M39")
            AlzaTesta()
            OutCommand("M38")
        End If

        ' Each index of ExtraNoTanToolcodes, in order, gets a blade raise and a head raise. This
        ' is skipped on an automatic end.
        If Machine.ExtraNoTanToolcodes.Count <> 0 And Not Automatico Then
            For ETC As Integer = 0 To Machine.ExtraNoTanToolcodes.Count - 1
                AlzaLamaExtraTool(ETC)
                AlzaTestaExtraTool(ETC)
            Next
        End If
        ' -100 means the setting is not configured. Both blade numbers must be set before either
        ' one is sent. BELDENO takes G267 with L0, and other PLCs take G67.
        If Machine.BILAMA_1_ABBASSA_LAMA_1 <> -100 And Machine.BILAMA_1_ABBASSA_LAMA_2 <> -100 Then
            If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO Then
                OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & " L0")
                OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & " L0")
            Else
                OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString)
                OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString)
            End If
        End If
        ' Sends the shut-off command of the previously used tool, if there is one and its command
        ' is not blank.
        If PreviousTool IsNot Nothing Then
            If PreviousTool.ComandoSpegnimento <> "" Then
                VStudioWDLL.LavorazioneShared.OutCommand(PreviousTool.ComandoSpegnimento)
            End If
        End If
        ' Parking at rapid acceleration and speed happens only when CicloAuto.FLG is absent. The
        ' same flag sends EMERGENZA to the pipe server in the BELDENO block.
        If System.IO.File.Exists(VStudioWDLL.LavorazioneShared.PathSettings & "\CicloAuto.FLG") = False Then
            VStudioWDLL.LavorazioneShared.Accelerazione(Accelerazioni.Rapida, TipoTratto.NON_LAVORO, "")
            VStudioWDLL.LavorazioneShared.SetVelocità(Velocità.Rapida, TipoTratto.NON_LAVORO, 0)
            VStudioWDLL.LavorazioneShared.GoToParkPosition()
        End If

        ' Two-head machines lower the head group after the optional park.
        If Machine.HeadsNumber = 2 Then
            AbbassaGruppoTeste()
        End If
        ' On BELDENO two-station machines, T12 and T13 are followed by Chr(125) with True, then
        ' T19 when AB is active and T20 otherwise.
        If Machine.Stations = 2 Then
            OutCommand("T12")
            OutCommand("T13")

            If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO Then OutCommand(Chr(125), True)

            If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO Then
                If VStudioWDLL.LavorazioneShared.StazioneAttiva = Stazioni.AB Then
                    OutCommand("T19")
                Else
                    OutCommand("T20")
                End If
            End If


        End If
        ' Stopped is set only if a cut was in progress, which is why this check comes before
        ' FaseDiTaglio is cleared.
        If FaseDiTaglio Then Stopped = True
        FaseDiTaglio = False
        ' Shows the start-of-work message tab and enables the layer tabs, the cutting properties
        ' and the command buttons again.
        SetActiveMessageGrid(TabItemIniLav)
        tabcontrolLayer.IsEnabled = True
        grpCuttingProperty.IsEnabled = True
        '###################################### ABILITA COMANDI 

        cmdOpen.IsEnabled = True
        cmdRoxy.IsEnabled = True
        cmdWizard.IsEnabled = True
        cmdOrigin.IsEnabled = True
        cmdBArClamp.IsEnabled = True
        cmdBarCode.IsEnabled = True
        cmdPreset.IsEnabled = True
        cmdBArClamp.IsEnabled = True
        cmdProtezione.IsEnabled = True
        cmdOrigin.IsEnabled = True
        cmdExtDir.IsEnabled = True
        cmdTagli.IsEnabled = True
        Button7.IsEnabled = True
        cmdLifeSaver.IsEnabled = True
        cmdPool.IsEnabled = True
        ' In QR import mode the reader button is shown and the QR box takes focus. Otherwise the
        ' start button gets both logical and keyboard focus.
        If VSettings IsNot Nothing AndAlso VSettings.ImportDaBarQRCodeParlante Then
            cmdReader.Visibility = Windows.Visibility.Visible
            txtQR.Focus()
        Else
            cmdStartCut.Focus()
            Keyboard.Focus(cmdStartCut)

        End If
        cmdCreate.IsEnabled = True
        cmdEasyBox.IsEnabled = True
        cmdImageCut.IsEnabled = True
        cmdSettings.IsEnabled = True

        ' Each companion button is visible only while a process with that name is running. If the
        ' process lookup throws, the exception is swallowed and the button keeps its previous
        ' visibility.
        Try
            If Process.GetProcessesByName("Create").Length > 0 Then cmdCreate.Visibility = Windows.Visibility.Visible Else cmdCreate.Visibility = Windows.Visibility.Hidden

        Catch ex As Exception

        End Try
        Try
            If Process.GetProcessesByName("EasyBox").Length > 0 Then cmdEasyBox.Visibility = Windows.Visibility.Visible Else cmdEasyBox.Visibility = Windows.Visibility.Hidden

        Catch ex As Exception

        End Try

        Try
            If Process.GetProcessesByName("ImageCut").Length > 0 Then cmdImageCut.Visibility = Windows.Visibility.Visible Else cmdImageCut.Visibility = Windows.Visibility.Hidden

        Catch ex As Exception

        End Try
        Try
            If Process.GetProcessesByName("WelraDor").Length > 0 Then cmdSettings.Visibility = Windows.Visibility.Visible Else cmdSettings.Visibility = Windows.Visibility.Hidden

        Catch ex As Exception

        End Try
        cmdSettings.IsEnabled = True

        ' The hot-folder timer restarts only when a non-blank HotFolder is set.
        If VSettings IsNot Nothing AndAlso VSettings.HotFolder.Trim <> "" Then

            tmrHotFolder.Start()
        End If


        VStudioWDLL.LavorazioneShared.StatoMacchina(MachineStatus.INATTIVA)
        ' With button clamps and bar clamps off, every Ellipse on canvasPP is painted in the theme
        ' colour. For example, "BLUE" gives #FF00ADFF.
        If VSettings IsNot Nothing AndAlso Machine.TipoBloccaggi.ToUpper = "BOTTONI" And VStudioWDLL.LavorazioneShared.BarClampsON = False Then
            Dim C As String = ""
            Select Case VStudioWDLL.LavorazioneShared.VSettings.ColorTheme.ToUpper
                Case "RED"
                    C = "#FFFF5E00"
                Case "BLUE"
                    C = "#FF00ADFF"
                Case "GREEN"
                    C = "#FFB0C81D"
                Case "WHITE"
                    C = "#FFFFFFFF"
                Case "YELLOW"
                    C = "#FFE0B509"
            End Select
            For Each O As UIElement In frmC.canvasPP.Children
                ' Elements are matched by their upper-cased type name, so the TryCast only runs on
                ' Ellipse shapes.
                If O.GetType().Name.ToUpper = "ELLIPSE" Then
                    TryCast(O, Shapes.Ellipse).Fill = New SolidColorBrush(Utility.Hex2RGB(C))
                End If
            Next

        End If

        ' Clears the stop-FF button's Tag and restores its pause icon.
        cmdStopFF.Tag = ""
        imgStopFF.Source = New BitmapImage(New Uri("immagini\PauseFF.ico", UriKind.Relative))

    End Sub

    ''' <summary>
    ''' The caches are cleared again after cmdEndSub(False) so they are reset even when
    ''' MessaggiRidotti made cmdEndSub skip them. In QR mode, DoEvents on both sides of Focus lets
    ''' pending dispatcher work run, and Handled stops later handlers on the mouse-up route.
    ''' </summary>
    Public Sub cmdEnd_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdEnd.PreviewMouseLeftButtonUp
        cmdEndSub(False)
        Machine.lastTool = ""
        Machine.lastBladePosition1 = -100
        Machine.lastBladePosition2 = -100
        Machine.lastHeadPosition1 = -100
        Machine.lastHeadPosition2 = -100
        If VStudioWDLL.LavorazioneShared.VSettings IsNot Nothing AndAlso VStudioWDLL.LavorazioneShared.VSettings.ImportDaBarQRCodeParlante Then
            DoEvents(Me.Dispatcher)
            txtQR.Focus()
            DoEvents(Me.Dispatcher)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the tool chooser for the outside head, seeded with the current code kept in the image
    ''' ToolTip. A non-empty choice sets the icon from the tool's icon name, stores the code in the
    ''' ToolTip and zeroes both distances. A Bilama tool also zeroes HExtDir and VExtDir. The
    ''' distance handler runs both before and after the left-station distances are set.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button2.Click


        Dim FDet As New SceltaToolDet
        FDet.SceltaPerTestaEsterna = True
        FDet.OldTool = imgOutsideTool.ToolTip
        FDet.ShowDialog()
        If FDet.ChosenCode <> "" Then
            imgOutsideTool.Source = New BitmapImage(New Uri("/immagini/" & Utility.GetToolIconName(FDet.ChosenCode) & ".ico", UriKind.Relative))
            imgOutsideTool.ToolTip = FDet.ChosenCode
            updDistX.Text = 0
            updDistY.Text = 0
            If GetToolByCode(FDet.ChosenCode).Bilama Then
                HExtDir = 0
                VExtDir = 0
            End If

            updDistX_ButtonClick(Me, Nothing)
            ImpostaDistanzeEsterna(EnumClass.Stazioni.Sinistra)
            updDistX_ButtonClick(Me, Nothing)


        End If
    End Sub

#End Region


    Private Sub frmCutting_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        ' Initializing is True while controls are filled from settings. It is cleared even when
        ' loading fails, because the Try swallows the exception.
        Initializing = True
        If System.Diagnostics.Debugger.IsAttached Then
            ' Under a debugger the path goes three folders up and then into
            ' VirtualApplicationPath. For example, X\A\B\C becomes X\VirtualApplicationPath.
            PathSettings = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            PathSettings &= "\VirtualApplicationPath"
        Else
            PathSettings = My.Application.Info.DirectoryPath
        End If

        Try
            ' If the constructor throws, VSettings keeps its earlier value and none of the layout
            ' below is applied.
            VSettings = New VStudioClass.Setting(PathSettings & "\settings\settings.xml")

            PrimaProfiloLModeSessione = VSettings.PrimaProfiloLMode

            Me.chkTrimFirstL.IsChecked = PrimaProfiloLModeSessione
            Me.chkTrimFirstR.IsChecked = PrimaProfiloLModeSessione
            LetturaBordiSessione = VSettings.LetturaBordi
            ' Pad mode makes a fixed-size window 165 high, placed 300 px above the bottom of the
            ' screen, with the main grid collapsed. Maximized mode fills the screen width at 0,0,
            ' with its height taken from the maximized primary height minus the caption plus two
            ' frame borders.
            If VSettings.SmartCutOnlyPadMode Then
                Me.Top = My.Computer.Screen.Bounds.Height - 300
                grdMain.Visibility = System.Windows.Visibility.Collapsed
                grdPrincipale.RowDefinitions(0).Height = GridLength.Auto

                Me.MinHeight = 0
                Me.Height = 165
                txtL1Bis.Text = MatCodePredefinito(Stazioni.AB, 1)
                ResizeMode = Windows.ResizeMode.NoResize
                WindowState = Windows.WindowState.Normal
            ElseIf VSettings.SmartCutMaximized Then
                Me.Width = My.Computer.Screen.Bounds.Width
                Me.Height = (SystemParameters.MaximizedPrimaryScreenHeight - SystemParameters.WindowCaptionHeight) + (SystemParameters.FixedFrameHorizontalBorderHeight * 2)
                Me.Left=0
                Me.Top=0
            End If
        Catch ex As Exception

        End Try

        Initializing = False


        ' Pending dispatcher work runs first, then the Activated handler is invoked directly.
        DoEvents(Me.Dispatcher)
        frmCutting_Activated(Me, Nothing)

    End Sub

    Private Sub frmCutting_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' BELDENO closes through the plugin, and every other PLC uses CloseCnc. The 2 s delay runs
        ' on the UI thread.
        If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BELDENO Then dorvoNix.beldenoISOClass.inCloseCnc() Else CloseCnc()
        Delay(2)

    End Sub

    ''' <summary>
    ''' cmdRoxy stays disabled while the connection and the ISO command file run. The QR focus
    ''' handling is the same as on the End button.
    ''' </summary>
    Private Sub cmdConnect_Click(sender As Object, e As RoutedEventArgs) Handles cmdConnect.Click
        frmC.cmdRoxy.IsEnabled = False
        Connessione()
        VStudioWDLL.LavorazioneShared.EseguiFileComandiISO()
        frmC.cmdRoxy.IsEnabled = True
        If VSettings IsNot Nothing AndAlso VSettings.ImportDaBarQRCodeParlante Then
            DoEvents(Me.Dispatcher)
            txtQR.Focus()
            DoEvents(Me.Dispatcher)
            e.Handled = True
        End If
    End Sub



    ''' <summary>
    ''' Builds the union of the layers in each pass of the station, in first-seen order and without
    ''' duplicates. AB uses the left passes, CD uses the right passes, and any other station gives
    ''' an empty list. For example, passes with layers [1,3] and [3,2] give [1,3,2].
    ''' </summary>
    Private Function ListaLayerPresentiStazione(ByVal stazione As Stazioni) As List(Of Integer)
        Dim ret As New List(Of Integer)
        If stazione = Stazioni.AB Then

            For Each P In ListaPassLeft
                Dim LayersPass As New List(Of Integer) : LayersPass = LayerPresentiPass(P)

                For Each l In LayersPass
                    If Not ret.Contains(l) Then ret.Add(l)
                Next
            Next
        End If
        If stazione = Stazioni.CD Then

            For Each P In ListaPassRight
                Dim LayersPass As New List(Of Integer) : LayersPass = LayerPresentiPass(P)

                For Each l In LayersPass
                    If Not ret.Contains(l) Then ret.Add(l)
                Next
            Next
        End If

        Return ret
    End Function
End Class
