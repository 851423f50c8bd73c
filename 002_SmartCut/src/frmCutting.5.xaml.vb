' Ends a cutting job, starts and closes the window, connects to the machine, picks the outside
' tool and lists the layers used at a station. cmdEndSub sends the machine a fixed sequence of
' commands: stop, release the clamps, raise the tools, switch off the tool and park. It then
' resets shared job state (Machine caches, autostart counters, FaseDiTaglio) and re-enables the
' window's controls. SourceInitialized sets PathSettings and loads VSettings before anything else
' runs, and cmdEndSub depends on that path to find the CicloAuto.FLG flag file. Many methods guard
' against VSettings being Nothing, because a settings load failure is swallowed.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports MyTextBox
Imports VStudioClass
Imports SmartCut.Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_
Imports VStudioWDLL.LavorazioneShared

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Variabili generali"


#End Region

    Sub cmdEndSub(Automatico As Boolean)
        RemoveFixedToolAccessory()
        VerificaPausaDaBarriere()
        Machine.Pause = False
        PausaFinePezzo = False
        LavorazioneON = False

        ' The cached tool and positions are reset to -100 only when full messages are in use (no
        ' settings, or MessaggiRidotti off) and the CicloAuto.FLG file is absent.
        If (VSettings Is Nothing OrElse VSettings.MessaggiRidotti = False) And File.Exists(PathSettings & "\CicloAuto.FLG") = False Then
            Machine.lastTool = ""
            Machine.lastBladePosition1 = -100
            Machine.lastBladePosition2 = -100
            Machine.lastHeadPosition1 = -100
            Machine.lastHeadPosition2 = -100
        End If

        ' The speed and acceleration caches are always cleared, unlike the tool and position
        ' caches above.
        Machine.lastSpeed = -100
        Machine.lastAcc = ""
        Last94 = 0

        ' Runs only for a SIEX PLC while a cut is in progress: it sends M49, passes "EMERGENZA" to
        ' Utility.MessaggioAImageCut if the flag file exists, then sends Chr(2) and waits half a
        ' second.
        If Machine.PLCBy = EnumClass.PLCBYCODE.SIEX And FaseDiTaglio Then
            OutCommand("M49")
            If File.Exists(PathSettings & "\CicloAuto.FLG") = True Then
                Utility.MessaggioAImageCut("EMERGENZA")
            End If
            OutCommand(Chr(2))
            Delay(0.5)

        End If
        ' The control bytes and "&2", followed by a 0.4 s pause, are sent for every PLC type
        ' before M37.
        OutCommand(Chr(16))
        OutCommand("&2")
        OutCommand(Chr(3))
        Delay(0.4)
        OutCommand("M37")
        PausaBarriereOFF()
        If Machine.PLCBy = 1 And Automatico = False Then OutCommand("@202#0")
        OutCommand("M18")

        ' The clamps are released on the active station: station 0 gives Bloccaggio(0, 0), and any
        ' other value gives Bloccaggio(0, 1).
        If StazioneAttiva = 0 Then
            Bloccaggio(0, 0)
        Else
            Bloccaggio(0, 1)
        End If

        ' T15 must finish, via AttendiFineIstruzioni, before "&2" is sent.
        If Machine.Stations = 2 Then
            OutCommand("T15")
            AttendiFineIstruzioni()
            OutCommand("&2")
        End If

        AutoStart = 0
        AutoStartPezzi = 0
        AutoStartDone = 0
        Fucode = ""
        Fpos1 = -100
        Fpos2 = -100

        ' The motorised knob returns the V axis and then the U axis to 0, and the code waits for
        ' both moves to finish.
        If Machine.PomelloneMotorizzato = True Then
            OutCommand("G0 V0")
            OutCommand("G0 U0")
            AttendiFineIstruzioni()
        End If

        If Automatico = False Then
            AlzaLama()
            AlzaTesta()
        End If

        ' AlzaTesta is bracketed by M39 and M38. Unlike the raises above, this runs even for an
        ' automatic end.
        If Machine.HeadsNumber = 2 And Machine.RoxyZIndipendenteTesta2 = True Then
            OutCommand("M39")
            AlzaTesta()
            OutCommand("M38")
        End If

        ' Extra tools are raised by index from 0 to Count - 1. An empty list skips the loop.
        If Machine.ExtraNoTanToolcodes.Count <> 0 And Automatico = False Then
            For i = 0 To Machine.ExtraNoTanToolcodes.Count - 1
                AlzaLamaExtraTool(i)
                AlzaTestaExtraTool(i)
            Next
        End If


        ' Both ids must differ from -100. For ids 5 and 6, SIEX receives "G267 P5 L0" and "G267 P6
        ' L0", while other PLCs receive "G67 P5" and "G67 P6".
        If Machine.BILAMA_1_ABBASSA_LAMA_1 <> -100 And Machine.BILAMA_1_ABBASSA_LAMA_2 <> -100 Then
            If Machine.PLCBy = EnumClass.PLCBYCODE.SIEX Then
                OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & " L0")
                OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & " L0")
            Else
                OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString)
                OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString)
            End If
        End If

        ' The previous tool's switch-off command is sent only when a tool exists and its command
        ' is not empty.
        If PreviousTool IsNot Nothing Then
            If PreviousTool.ComandoSpegnimento <> "" Then
                OutCommand(PreviousTool.ComandoSpegnimento)
            End If
        End If

        ' Acceleration, speed and parking are skipped while the automatic-cycle flag file exists.
        If File.Exists(PathSettings & "\CicloAuto.FLG") = False Then
            Accelerazione()
            SetVelocità()
            GoToParkPosition()
        End If

        If Machine.HeadsNumber = 2 Then AbbassaGruppoTeste()


        ' Two-station machines always get T12 and T13. PLCBy 1 also gets "}" and then T19 for
        ' station 0 or T20 for any other station.
        If Machine.Stations = 2 Then
            OutCommand("T12")
            OutCommand("T13")
            If Machine.PLCBy = 1 Then OutCommand("}", True)
            If Machine.PLCBy = 1 Then
                If StazioneAttiva = 0 Then
                    OutCommand("T19")
                Else
                    OutCommand("T20")
                End If
            End If
        End If
        ' Stopped must be set before FaseDiTaglio is cleared on the next line, because it is true
        ' only if a cut was under way.
        If FaseDiTaglio Then Stopped = True
        FaseDiTaglio = False


        grdAlertCaricatore.Visibility = Visibility.Collapsed

        SetActiveMessageGrid(TabItemIniLav)

        tabcontrolLayer.IsEnabled = True
        grpCuttingProperty.IsEnabled = True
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
        ' With QR import on, focus goes to the QR box. Otherwise it goes to the start button, both
        ' as logical focus and as keyboard focus.
        If VSettings IsNot Nothing AndAlso VSettings.ImportDaBarQRCodeParlante Then
            cmdReader.Visibility = Visibility.Visible
            txtQR.Focus()
        Else
            cmdStartCut.Focus()
            Keyboard.Focus(cmdStartCut)
        End If

        cmdCreate.IsEnabled = True
        cmdEasyBox.IsEnabled = True
        cmdImageCut.IsEnabled = True
        cmdSettings.IsEnabled = True

        ' Each process check has its own Try. A failing lookup leaves that button's visibility
        ' unchanged and does not stop the other checks.
        Try
            If Process.GetProcessesByName("Create").Length > 0 Then
                cmdCreate.Visibility = Visibility.Visible
            Else
                cmdCreate.Visibility = Visibility.Hidden
            End If
        Catch ex As Exception
        End Try
        Try
            If Process.GetProcessesByName("EasyBox").Length > 0 Then
                cmdEasyBox.Visibility = Visibility.Visible
            Else
                cmdEasyBox.Visibility = Visibility.Hidden
            End If
        Catch ex As Exception
        End Try
        Try
            If Process.GetProcessesByName("ImageCut").Length > 0 Then
                cmdImageCut.Visibility = Visibility.Visible
            Else
                cmdImageCut.Visibility = Visibility.Hidden
            End If
        Catch ex As Exception
        End Try
        Try
            If Process.GetProcessesByName("WelraDor").Length > 0 Then
                cmdSettings.Visibility = Visibility.Visible
            Else
                cmdSettings.Visibility = Visibility.Hidden
            End If
        Catch ex As Exception
        End Try

        cmdSettings.IsEnabled = True

        ' The hot-folder timer restarts only for a non-blank folder path.
        If VSettings IsNot Nothing AndAlso VSettings.HotFolder.Trim <> "" Then
            tmrHotFolder.Start()
        End If


        StatoMacchina(EnumClass.MachineStatus.Reset)

        ' With button-style clamps that are not on, every Ellipse on frmC.canvasPP is filled with
        ' the theme colour. The theme is matched in upper case, so "blue" gives #FF00ADFF.
        If VSettings IsNot Nothing AndAlso Machine.TipoBloccaggi.ToUpper = "BOTTONI" And BarClampsON = False Then
            Dim Etendicolore = ""
            Select Case VSettings.ColorTheme.ToUpper
                Case "RED"
                    Etendicolore = "#FFFF5E00"
                Case "BLUE"
                    Etendicolore = "#FF00ADFF"
                Case "GREEN"
                    Etendicolore = "#FFB0C81D"
                Case "WHITE"
                    Etendicolore = "#FFFFFFFF"
                Case "YELLOW"
                    Etendicolore = "#FFE0B509"
            End Select
            For Each c As UIElement In frmC.canvasPP.Children
                If c.GetType.Name.ToUpper = "ELLIPSE" Then
                    CType(c, System.Windows.Shapes.Ellipse).Fill = New SolidColorBrush(Utility.Hex2RGB(Etendicolore))
                End If
            Next

        End If
        ' The stop button's tag is cleared and its icon reset to the pause image.
        cmdStopFF.Tag = ""
        imgStopFF.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("immagini\PauseFF.ico", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' After cmdEndSub(False), the tool and position caches are cleared unconditionally, whereas
    ''' inside cmdEndSub that reset depends on settings. With QR import on, focus moves to the QR
    ''' box between two DoEvents calls, and the mouse-up is marked handled.
    ''' </summary>
    Public Sub cmdEnd_PreviewMouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdEnd.PreviewMouseLeftButtonUp
        cmdEndSub(False)
        Machine.lastTool = ""
        Machine.lastBladePosition1 = -100
        Machine.lastBladePosition2 = -100
        Machine.lastHeadPosition1 = -100
        Machine.lastHeadPosition2 = -100
        If VSettings IsNot Nothing AndAlso VSettings.ImportDaBarQRCodeParlante Then
            DoEvents(Me.Dispatcher)
            txtQR.Focus()
            DoEvents(Me.Dispatcher)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The dialog is opened for the outside head, with the current tooltip as the old tool. An
    ''' empty ChosenCode leaves everything as it was.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs)
        Dim sdet As New SceltaToolDet With {.SceltaPerTestaEsterna = True, .OldTool = imgOutsideTool.ToolTip}
        sdet.ShowDialog()
        If sdet.ChosenCode <> "" Then
            imgOutsideTool.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" + Utility.GetToolIconName(sdet.ChosenCode) + ".ico", UriKind.Relative))
            imgOutsideTool.ToolTip = sdet.ChosenCode
            updDistX.Text = 0
            updDistY.Text = 0
            ' For a Bilama tool, the outside direction offsets are zeroed.
            If GetToolByCode(sdet.ChosenCode).Bilama Then
                HExtDir = 0
                VExtDir = 0
            End If
            ' The distance handler runs both before and after ImpostaDistanzeEsterna.
            updDistX_ButtonClick(Me, Nothing)

            ImpostaDistanzeEsterna()

            updDistX_ButtonClick(Me, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Initializing stays True while settings are applied. With a debugger attached, the settings
    ''' root is three directories above the executable, so C:\P\src\bin\Debug becomes
    ''' C:\P\VirtualApplicationPath.
    ''' </summary>
    Private Sub frmCutting_SourceInitialized(sender As System.Object, e As System.EventArgs) Handles Me.SourceInitialized
        Initializing = True

        If Debugger.IsAttached Then
            PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            PathSettings &= "\VirtualApplicationPath"
        Else
            PathSettings = My.Application.Info.DirectoryPath
        End If

        ' Any error reading settings.xml is swallowed, so VSettings may stay Nothing and the
        ' layout keeps its defaults.
        Try
            Dim strFile = PathSettings & "\settings\settings.xml"

            VSettings = New VStudioClass.Setting(strFile)

            PrimaProfiloLModeSessione = VSettings.PrimaProfiloLMode
            chkTrimFirstL.IsChecked = PrimaProfiloLModeSessione
            chkTrimFirstR.IsChecked = PrimaProfiloLModeSessione

            LetturaBordiSessione = VSettings.LetturaBordi
            ' Pad-only mode shrinks the window to a 165 px strip placed 300 px above the screen
            ' bottom, with the main grid hidden and resizing disabled. Maximized mode instead
            ' covers the full screen width from the top-left corner.
            If VSettings.SmartCutOnlyPadMode = True Then
                Me.Top = My.Computer.Screen.Bounds.Height - 300
                grdMain.Visibility = Visibility.Collapsed
                grdPrincipale.RowDefinitions(0).Height = GridLength.Auto
                Me.MinHeight = 0
                Me.Height = 165
                txtL1Bis.Text = MatCodePredefinito(EnumClass.Stazioni.Left, 1)
                ResizeMode = Windows.ResizeMode.NoResize
                WindowState = Windows.WindowState.Normal
            ElseIf VSettings.SmartCutMaximized = True Then
                Me.Width = My.Computer.Screen.Bounds.Width
                Me.Height = SystemParameters.MaximizedPrimaryScreenHeight - SystemParameters.WindowCaptionHeight + SystemParameters.FixedFrameHorizontalBorderHeight * 2
                Me.Left = 0
                Me.Top = 0
            End If

        Catch ex As Exception
        End Try

        Initializing = False

        DoEvents(Me.Dispatcher)

        ' The Activated handler is called directly with Nothing as its event arguments, after
        ' pending dispatcher work has run.
        frmCutting_Activated(Me, Nothing)

    End Sub

    ''' <summary>
    ''' The CNC link is closed through the SIEX class or through CloseCnc, followed by a 2 s delay.
    ''' </summary>
    Private Sub frmCutting_Unloaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        If Machine.PLCBy = EnumClass.PLCBYCODE.SIEX Then
            dorvoNix.beldenoISOClass.inCloseCnc()
        Else
            CloseCnc()
        End If
        Delay(2)
    End Sub

    Private Sub cmdConnect_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdConnect.Click

        ' The Roxy button is disabled through frmC while the connection is made and the ISO
        ' command file runs.
        frmC.cmdRoxy.IsEnabled = False

        Connessione()
        EseguiFileComandiISO()

        frmC.cmdRoxy.IsEnabled = True

        If VSettings IsNot Nothing AndAlso VSettings.ImportDaBarQRCodeParlante Then
            DoEvents(Me.Dispatcher)
            txtQR.Focus()
            DoEvents(Me.Dispatcher)
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Station 0 reads ListaPassLeft and station 1 reads ListaPassRight, and any other value
    ''' returns an empty list. Layers keep first-seen order without duplicates, so passes with {1,3}
    ''' and {3,2} give {1,3,2}.
    ''' </summary>
    Private Function ListaLayerPresentiStazione(ByVal stazione As EnumClass.Stazioni) As List(Of Integer)
        Dim result As New List(Of Integer)

        If stazione = 0 Then
            For Each p As VStudioWDLL.WPassepartout In ListaPassLeft
                Dim listaLayer As New List(Of Integer)
                listaLayer = LayerPresentiPass(p)
                For Each l In listaLayer
                    If Not result.Contains(l) Then result.Add(l)
                Next
            Next
        End If
        If stazione = 1 Then
            For Each p As VStudioWDLL.WPassepartout In ListaPassRight
                Dim listaLayer As New List(Of Integer)
                listaLayer = LayerPresentiPass(p)
                For Each l In listaLayer
                    If Not result.Contains(l) Then result.Add(l)
                Next
            Next
        End If

        Return result
    End Function

End Class
