' Runs the whole start-up of the cutting window from its Loaded event, in a fixed order. It hooks
' shared LavorazioneShared events and saves this launch's command-line arguments to a file. It
' keeps one running instance and resolves the settings folder that every later file load uses. It
' then loads materials, tools, corrections and accessories, may import a handed-over pass file
' into one or both stations, and applies display, unit and mode settings. It reconciles the head
' preset configuration last, then starts a background worker that runs the named pipe server.
' Progresso counts completed stages so the Catch message shows where start-up stopped.
Imports System.IO
Imports System.IO.Pipes
Imports VStudioWDLL
Imports System.ComponentModel
Imports VStudioClass
Imports System.Windows

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' Everything here runs on the UI thread, and later blocks depend on earlier ones. Tools must
    ''' be loaded before any tool is looked up by code. Passes must be loaded before the float
    ''' check. Machine must exist before its properties are read.
    ''' </summary>
    Private Sub frmCutInterface_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        DoEvents(Dispatcher)
        ' These subscriptions are added each time Loaded fires and are not removed here.
        ' PipeMessage is routed to a shared Utility method rather than to a handler on this
        ' window.
        AddHandler LavorazioneShared.EnableMainForm, AddressOf MainFormEnable
        AddHandler LavorazioneShared.EccezioneCNC, AddressOf GestisciEccezioneCNC
        AddHandler LavorazioneShared.EccezioneGenerica, AddressOf GestisciEccezione
        AddHandler LavorazioneShared.EnableStart, AddressOf Start
        AddHandler LavorazioneShared.MessaggioAttesaVuoto, AddressOf MessAttesaVuoto
        AddHandler LavorazioneShared.DoDoEvents, AddressOf DoEv
        AddHandler LavorazioneShared.PipeMessage, AddressOf Utility.PipeMessageToServer

        ' Progresso is prefixed to the error text in the Catch, so the number tells which block
        ' failed. LoadMat runs with Progresso = 4, so a failure there reports "4 - ...". The tool
        ' file is read at 5 and the AppPass import at 7. The head preset block reports 10.
        Dim Progresso As Integer
        ' Index 0 is the program's own path, so a count above 1 means real arguments were passed.
        Dim args = Environment.GetCommandLineArgs

        Progresso += 1

        ' This block runs before the Try, so an I/O error here is not caught by the handler below.
        ' The file is deleted first so it holds only this launch's arguments. File.Delete does not
        ' fail when the file is simply absent.
        If args.Count > 1 Then
            File.Delete(My.Application.Info.DirectoryPath & "\commandlineargsCUT.dat")

            Dim lista As New List(Of String)

            For i = 0 To args.Length - 1
                ' A token that does not start with "/" is glued, with a space, onto a preceding
                ' entry that starts with "/p". This rejoins a path that was split at its spaces.
                ' For example, exe, "/pC:\My", "Jobs\a.vds", "/x" becomes exe, "/pC:\My
                ' Jobs\a.vds", "/x". Further plain tokens keep appending, because the last entry
                ' still starts with "/p". The i <> 0 AndAlso test short-circuits, so lista is
                ' never indexed while it is empty.
                If i <> 0 AndAlso lista(lista.Count - 1).StartsWith("/p") And Not args(i).StartsWith("/") Then
                    lista(lista.Count - 1) = lista(lista.Count - 1) & " " & args(i)
                Else
                    lista.Add(args(i))
                End If
            Next

            For Each a In lista
                ' Each entry is written on its own CRLF-terminated line, in the merged order.
                File.AppendAllText(My.Application.Info.DirectoryPath & "\commandlineargsCUT.dat", a & vbCrLf)
            Next
        End If
        Progresso += 1
        Dim otherProcess As New List(Of Process)

        Dim currProcess As Process = Process.GetCurrentProcess
        ' Single-instance rule. For each other process with this name, AppActivate brings it to
        ' the front and End terminates this instance at once. When activation throws, that process
        ' is collected and killed below instead.
        If Process.GetProcessesByName(currProcess.ProcessName).Length > 1 Then

            For Each a As Process In Process.GetProcessesByName(currProcess.ProcessName)
                If a.Id <> currProcess.Id Then
                    Try
                        AppActivate(a.Id)
                        End
                    Catch ex As Exception
                        otherProcess.Add(a)
                    End Try
                End If
            Next
        End If

        For Each a In otherProcess
            Try
                ' Kill errors are swallowed, so an instance that cannot be killed leaves start-up
                ' running.
                a.Kill()
            Catch ex As Exception

            End Try
        Next
        Progresso += 1

        ' Start-up refuses to continue while a process with this name is running. The user is told
        ' to close it, and End stops this instance.
        If Process.GetProcessesByName("FutureMatDesigner").Length > 0 Then
            MsgBox("Close FutureMatDesigner", MsgBoxStyle.Exclamation)
            End
        End If

        Try
            frmC = Me
            ''NUOVO 07/05/2020
            If Debugger.IsAttached Then
                ' Under a debugger the settings root is three folders above the executable folder,
                ' plus VirtualApplicationPath. For example, C:\Src\App\bin\Debug goes up to
                ' C:\Src, giving C:\Src\VirtualApplicationPath. Otherwise the executable folder
                ' itself is used. Every settings file below is read relative to this path.
                LavorazioneShared.PathSettings = IO.Directory.GetParent(IO.Directory.GetParent(IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
                LavorazioneShared.PathSettings += "\VirtualApplicationPath"
            Else
                LavorazioneShared.PathSettings = My.Application.Info.DirectoryPath
            End If

            ' A False result from the automatic backup ends the program before Initialize or any
            ' settings file is read.
            If BackupFiles.AutoBackupFile(LavorazioneShared.PathSettings) = False Then End

            Initialize()

            ' The language is applied to the window and to two grids, each keyed by the window
            ' title.
            Lingua.ImpostaLingua(Me, Me.Title)
            Lingua.ImpostaLingua(Grid1, Me.Title)
            Lingua.ImpostaLingua(Grid6, Me.Title)

            'Gerarchia di prioritŕ per definire modalitŕ visualizzazione Cut//PadOnly//SCVisualMode

            If VSettings.SmartCutOnlyPadMode Then
                Dim w As System.Drawing.Rectangle = My.Computer.Screen.Bounds
                Me.Top = w.Height - 300
                grdMain.Visibility = Windows.Visibility.Collapsed

                grdPrincipale.RowDefinitions(0).Height = GridLength.Auto
                Me.MinHeight = 0
                Me.Height = 165
                ' Pad mode shows only the first left-station material box, so it is pre-filled
                ' with the default material code for station L, slot 1.
                txtL1Bis.Text = MatCodePredefinito(EnumClass.Stazioni.L, 1)


                ResizeMode = Windows.ResizeMode.NoResize
                WindowState = Windows.WindowState.Normal

                imgAdvanced.Visibility = Windows.Visibility.Visible

            ElseIf VSettings.SmartCutMaximized Then
                Dim w As System.Drawing.Rectangle = My.Computer.Screen.Bounds
                Me.Width = w.Width

                ' The height is the maximized primary-screen height minus the caption height plus
                ' two horizontal frame borders, so the window fills the screen from the top-left
                ' corner.
                Me.Height = SystemParameters.MaximizedPrimaryScreenHeight - SystemParameters.WindowCaptionHeight + SystemParameters.FixedFrameHorizontalBorderHeight * 2
                Me.Left = 0
                Me.Top = 0
            End If

            ' The theme is applied before the window is first shown.
            CaricaTema()
            Me.Show()

            DoEvents(Dispatcher)
            HExtDir = VSettings.HExtCutsDirection
            VExtDir = VSettings.VExtCutsDirection

            ' Machine is created only if nothing has set it yet. The rest of this method reads its
            ' Stations, TipoBloccaggi, Caricatore and fixed-tool data.
            If Machine Is Nothing Then Machine = New MachineModel(True)

            ' The second-station tab is hidden only for a one-station machine that is not set to
            ' act as two virtual stations.
            If Machine.Stations = 1 And VSettings.Virtual2Stations = False Then TabItemStation2.Visibility = Windows.Visibility.Collapsed

            ' The clamp type is compared case-insensitively with "BOTTONI". Any other type hides
            ' the bar-clamp button and deletes its saved state file. Otherwise a state file whose
            ' text is exactly "BC-ON" restores the on icon and flag. Any other content, including
            ' a trailing newline, leaves clamps off.
            If Machine.TipoBloccaggi.ToUpper <> "BOTTONI" Then
                cmdBArClamp.Visibility = Windows.Visibility.Collapsed
                File.Delete(My.Application.Info.DirectoryPath & "\_barclamps.ini")
            Else
                If File.Exists(My.Application.Info.DirectoryPath & "\_barclamps.ini") Then
                    If File.ReadAllText(My.Application.Info.DirectoryPath & "\_barclamps.ini") = "BC-ON" Then
                        Dim uriSource As New Uri("immagini\barc.ico", UriKind.Relative)
                        imgBc.Source = New System.Windows.Media.Imaging.BitmapImage(uriSource)
                        BarClampsON = True
                    End If

                End If
            End If
            Progresso += 1
            LoadMat()
            loadMatDet()

            Progresso += 1
            ' The tool list is loaded before LoadDetTool and before the default-tool and
            ' head-preset blocks that look tools up by code.
            ListaTools = Tools.LoadToolsFromFile(LavorazioneShared.PathSettings & "\settings\tools.xml", False)

            LoadDetTool()

            Progresso += 1
            ListaToolsCorrections = ToolCorrections.LoadFromFile(LavorazioneShared.PathSettings & "\settings\toolcorrections.xml")
            ListaToolAccessories = ToolAccessories.LoadFromFile(LavorazioneShared.PathSettings & "\settings\toolaccessories.xml", "")


            Progresso += 1

            ' The canvas size is computed before any pass is redrawn by the import below.
            CalcolaCanvasSize()

            DoEvents(Dispatcher)

            ' A handed-over pass file is consumed once. It is copied to AppPass1.vds, and the
            ' original is deleted so a later start does not import it again. The copy is loaded
            ' and then deleted.
            If IO.File.Exists(LavorazioneShared.PathSettings & "\AppPass.vds") Then
                File.Delete(LavorazioneShared.PathSettings & "\AppPass1.vds")
                File.Copy(LavorazioneShared.PathSettings & "\AppPass.vds", LavorazioneShared.PathSettings & "\AppPass1.vds")
                File.Delete(LavorazioneShared.PathSettings & "\AppPass.vds")
                ' A one-station machine always loads into L. With two real or virtual stations the
                ' target comes, in order, from deststation.dat (which is consumed), then the
                ' UsaSoloStazione setting, then the station dialog. "L" is the fallback when the
                ' dialog returns Nothing.
                Dim indicate As String = "L"
                If Machine.Stations = 2 Or VSettings.Virtual2Stations Then
                    If File.Exists(LavorazioneShared.PathSettings & "\deststation.dat") Then
                        indicate = File.ReadAllText(LavorazioneShared.PathSettings & "\deststation.dat")
                        File.Delete(LavorazioneShared.PathSettings & "\deststation.dat")
                    Else
                        If VSettings.UsaSoloStazione = EnumClass.Stazioni.L Then
                            indicate = "L"
                        ElseIf VSettings.UsaSoloStazione = EnumClass.Stazioni.R Then
                            indicate = "R"
                        Else
                            Dim f As New frmStations
                            f.ShowDialog()
                            If f.stations IsNot Nothing Then
                                indicate = f.stations
                            Else
                                indicate = "L"
                            End If

                        End If

                    End If
                End If
                ' The check is case-sensitive. A target of "RL" or "LR" loads both stations, "R"
                ' loads only the right one, and text with neither letter loads nothing, though the
                ' temporary file is still deleted.
                If indicate.Contains("R") And indicate.Contains("L") Then
                    carica(LavorazioneShared.PathSettings & "\AppPass1.vds", "LR")
                    RedrawAllPass(EnumClass.Stazioni.L)
                    RedrawAllPass(EnumClass.Stazioni.R)

                Else
                    If indicate.Contains("L") And Not indicate.Contains("R") Then
                        carica(LavorazioneShared.PathSettings & "\AppPass1.vds", "L")
                        RedrawAllPass(EnumClass.Stazioni.L)
                    End If

                    If indicate.Contains("R") And Not indicate.Contains("L") Then
                        carica(LavorazioneShared.PathSettings & "\AppPass1.vds", "R")
                        RedrawAllPass(EnumClass.Stazioni.R)
                    End If
                End If
                File.Delete(LavorazioneShared.PathSettings & "\AppPass1.vds")
            End If

            ''PROGRESSEBAR
            Activ = True
            ' In maximized mode the activation handler is run directly once, after Activ is set.
            If VSettings.SmartCutMaximized Then frmCutting_Activated(Me, Nothing)
            Progresso += 1
            Dim OutSideTool As String = ""
            ' The icon is set for every default tool with no early exit, so the last default tool
            ' in the list wins. The next loop then overrides it with the first enabled
            ' DefaultOutside tool and remembers that tool's code.
            For Each a As VStudioClass.Tools In LavorazioneShared.ListaTools
                If a.IsDefault Then
                    imgOutsideTool.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(a.ToolCode) & ".ico", UriKind.Relative))
                    imgOutsideTool.ToolTip = a.ToolCode
                    imgOutsideTool1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(a.ToolCode) & ".ico", UriKind.Relative))
                    imgOutsideTool1.ToolTip = a.ToolCode


                End If
            Next

            For Each a As VStudioClass.Tools In LavorazioneShared.ListaTools
                If a.DefaultOutside = True And a.Enabled Then
                    imgOutsideTool.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(a.ToolCode) & ".ico", UriKind.Relative))
                    imgOutsideTool.ToolTip = a.ToolCode
                    imgOutsideTool1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(a.ToolCode) & ".ico", UriKind.Relative))
                    imgOutsideTool1.ToolTip = a.ToolCode
                    OutSideTool = a.ToolCode
                    Exit For
                End If
            Next

            Dim OutsideToolST1 As String = ""

            ' The pass scan runs only when no enabled DefaultOutside tool exists. It collects the
            ' tool of each aperture whose tool can cut externally. If they all match, that code
            ' sets the left icon. If two differ, the marker "TesteDiverse" leaves the icon as set
            ' above. For example, apertures T1, T1, T2 give the marker. Exit For leaves only the
            ' aperture loop, but later different codes keep the marker.
            If OutSideTool = "" Then
                For Each p In LavorazioneShared.ListaPassLeft
                    For Each pe In p.PassElements
                        For Each a In pe.Apertures
                            If LavorazioneShared.GetToolByCode(a.UtensileCode).CanCutExternal Then
                                If OutsideToolST1 = "" Then
                                    OutsideToolST1 = a.UtensileCode
                                Else
                                    If a.UtensileCode <> OutsideToolST1 Then
                                        OutsideToolST1 = "TesteDiverse"
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    Next
                Next
            End If

            If OutsideToolST1 <> "" And OutsideToolST1 <> "TesteDiverse" Then
                imgOutsideTool.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(OutsideToolST1) & ".ico", UriKind.Relative))
                imgOutsideTool.ToolTip = OutsideToolST1
            End If

            ' Same scan for the right station, which drives the second icon.
            Dim OutsideToolST2 As String = ""

            If OutSideTool = "" Then
                For Each p In LavorazioneShared.ListaPassRight
                    For Each pe In p.PassElements
                        For Each a In pe.Apertures
                            If LavorazioneShared.GetToolByCode(a.UtensileCode).CanCutExternal Then
                                If OutsideToolST2 = "" Then
                                    OutsideToolST2 = a.UtensileCode
                                Else
                                    If a.UtensileCode <> OutsideToolST2 Then
                                        OutsideToolST2 = "TesteDiverse"
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    Next
                Next
            End If

            If OutsideToolST2 <> "" And OutsideToolST2 <> "TesteDiverse" Then
                imgOutsideTool1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(OutsideToolST2) & ".ico", UriKind.Relative))
                imgOutsideTool1.ToolTip = OutsideToolST2
            End If

            ' The up-down step follows the unit: 10 for MM, 1 for CM, 0.5 for INCH. Any other unit
            ' keeps the XAML step.
            Select Case VSettings.UM.ToUpper
                Case "MM"
                    updMatSizeX1.StepValue = 10
                    updMatSizeX2.StepValue = 10
                    updMatSizeY1.StepValue = 10
                    updMatSizeY2.StepValue = 10
                Case "CM"
                    updMatSizeX1.StepValue = 1
                    updMatSizeX2.StepValue = 1
                    updMatSizeY1.StepValue = 1
                    updMatSizeY2.StepValue = 1
                Case "INCH"
                    updMatSizeX1.StepValue = 0.5
                    updMatSizeX2.StepValue = 0.5
                    updMatSizeY1.StepValue = 0.5
                    updMatSizeY2.StepValue = 0.5
            End Select

            ' This worker has no DoWork handler, so it finishes at once. Its completion event then
            ' runs this window's DoWork method. BackgroundWorker raises completion on the creating
            ' UI thread, so DoWork runs after the rest of this handler returns.
            Dim bg As New BackgroundWorker
            AddHandler bg.RunWorkerCompleted, AddressOf DoWork
            bg.RunWorkerAsync()

            ' The external-mode letter maps to the same combo index on both stations: T 0, L 1, M
            ' 2, R 3, B 4. An unknown letter leaves the XAML selection.
            Select Case VSettings.SmarCutExternalMode.ToUpper
                Case "T"
                    cboOutMode.SelectedIndex = 0
                    cboOutMode1.SelectedIndex = 0
                Case "L"
                    cboOutMode.SelectedIndex = 1
                    cboOutMode1.SelectedIndex = 1
                Case "M"
                    cboOutMode.SelectedIndex = 2
                    cboOutMode1.SelectedIndex = 2
                Case "R"
                    cboOutMode.SelectedIndex = 3
                    cboOutMode1.SelectedIndex = 3
                Case "B"
                    cboOutMode.SelectedIndex = 4
                    cboOutMode1.SelectedIndex = 4
            End Select

            ' These two settings only ever tick their boxes, never clear them.
            If VSettings.BottomUp Then cbxBottomUp.IsChecked = True
            If VSettings.LeaveItClamped Then chkClamped.IsChecked = True

            ' Stacked mode from settings is overridden by auto mode if any pass in either station
            ' is floating. This check runs after the import so that imported passes count.
            If VSettings.StackedAutocicle = "S" Then
                rdbStacked.IsChecked = True
            Else
                rdbAuto.IsChecked = True
            End If

            For Each a In LavorazioneShared.ListaPassLeft
                If a.isFloat Then rdbAuto.IsChecked = True
            Next

            For Each a In LavorazioneShared.ListaPassRight
                If a.isFloat Then rdbAuto.IsChecked = True
            Next

            If VSettings.CutExternal Then
                cbxOutsidecut.IsChecked = True
                cbxOutsideCut1.IsChecked = True
            End If

            ' Outside a debugger cmdProve is hidden, but cmdPreset keeps whatever visibility the
            ' XAML gives it.
            If Debugger.IsAttached Then
                cmdProve.Visibility = Windows.Visibility.Visible
                cmdPreset.Visibility = Windows.Visibility.Visible
            Else
                cmdProve.Visibility = Windows.Visibility.Hidden
            End If


            If VSettings.APMode Then lblApMode.Visibility = Windows.Visibility.Visible

            Progresso += 1
            ' Reversed layering mirrors the rows vertically. Rows 1↔9, 2↔8, 3↔7 and 4↔6 swap their
            ' top margins for the label, text box, two buttons, two checkboxes and image, and row
            ' 5 stays put. The "_2" block does the same for the second layout of the same rows.
            ' Each first row's tops are saved in posy1..posy7 before they are overwritten. The
            ' saved tops are held as Integer, so a fractional margin is rounded, with 12.5
            ' becoming 12.
            If VSettings.ReversedLayer Then
                Dim posy1 As Integer = lbl1.Margin.Top
                Dim posy2 As Integer = txtL1.Margin.Top
                Dim posy3 As Integer = cmdMat1.Margin.Top
                Dim posy4 As Integer = cmdMDB1.Margin.Top
                Dim posy5 As Integer = cbxEn1.Margin.Top
                Dim posy6 As Integer = cbxReverse1.Margin.Top
                Dim posy7 As Integer = imgL1.Margin.Top

                lbl1.Margin = New Thickness(lbl1.Margin.Left, lbl9.Margin.Top, lbl1.Margin.Right, lbl1.Margin.Bottom)
                txtL1.Margin = New Thickness(txtL1.Margin.Left, txtL9.Margin.Top, txtL1.Margin.Right, txtL1.Margin.Bottom)
                cmdMat1.Margin = New Thickness(cmdMat1.Margin.Left, cmdMat9.Margin.Top, cmdMat1.Margin.Right, cmdMat1.Margin.Bottom)
                cmdMDB1.Margin = New Thickness(cmdMDB1.Margin.Left, cmdMDB9.Margin.Top, cmdMDB1.Margin.Right, cmdMDB1.Margin.Bottom)
                cbxEn1.Margin = New Thickness(cbxEn1.Margin.Left, cbxEn9.Margin.Top, cbxEn1.Margin.Right, cbxEn1.Margin.Bottom)
                cbxReverse1.Margin = New Thickness(cbxReverse1.Margin.Left, cbxReverse9.Margin.Top, cbxReverse1.Margin.Right, cbxReverse1.Margin.Bottom)
                imgL1.Margin = New Thickness(imgL1.Margin.Left, imgL9.Margin.Top, imgL1.Margin.Right, imgL1.Margin.Bottom)

                lbl9.Margin = New Thickness(lbl9.Margin.Left, posy1, lbl9.Margin.Right, lbl9.Margin.Bottom)
                txtL9.Margin = New Thickness(txtL9.Margin.Left, posy2, txtL9.Margin.Right, txtL9.Margin.Bottom)
                cmdMat9.Margin = New Thickness(cmdMat9.Margin.Left, posy3, cmdMat9.Margin.Right, cmdMat9.Margin.Bottom)
                cmdMDB9.Margin = New Thickness(cmdMDB9.Margin.Left, posy4, cmdMDB9.Margin.Right, cmdMDB9.Margin.Bottom)
                cbxEn9.Margin = New Thickness(cbxEn9.Margin.Left, posy5, cbxEn9.Margin.Right, cbxEn9.Margin.Bottom)
                cbxReverse9.Margin = New Thickness(cbxReverse9.Margin.Left, posy6, cbxReverse9.Margin.Right, cbxReverse9.Margin.Bottom)
                imgL9.Margin = New Thickness(imgL9.Margin.Left, posy7, imgL9.Margin.Right, imgL9.Margin.Bottom)

                '''' STAZIONE LEFT (5 ZONE)
                posy1 = lbl1_2.Margin.Top
                posy2 = txtL1_2.Margin.Top
                posy3 = cmdMat1_2.Margin.Top
                posy4 = cmdMDB1_2.Margin.Top
                posy5 = cbxEn1_2.Margin.Top
                posy6 = cbxReverse1_2.Margin.Top
                posy7 = imgL1_2.Margin.Top

                lbl1_2.Margin = New Thickness(lbl1_2.Margin.Left, lbl9__2.Margin.Top, lbl1_2.Margin.Right, lbl1_2.Margin.Bottom)
                txtL1_2.Margin = New Thickness(txtL1_2.Margin.Left, txtL9_2.Margin.Top, txtL1_2.Margin.Right, txtL1_2.Margin.Bottom)
                cmdMat1_2.Margin = New Thickness(cmdMat1_2.Margin.Left, cmdMat9_2.Margin.Top, cmdMat1_2.Margin.Right, cmdMat1_2.Margin.Bottom)
                cmdMDB1_2.Margin = New Thickness(cmdMDB1_2.Margin.Left, cmdMDB9_2.Margin.Top, cmdMDB1_2.Margin.Right, cmdMDB1_2.Margin.Bottom)
                cbxEn1_2.Margin = New Thickness(cbxEn1_2.Margin.Left, cbxEn9_2.Margin.Top, cbxEn1_2.Margin.Right, cbxEn1_2.Margin.Bottom)
                cbxReverse1_2.Margin = New Thickness(cbxReverse1_2.Margin.Left, cbxReverse9_2.Margin.Top, cbxReverse1_2.Margin.Right, cbxReverse1_2.Margin.Bottom)
                imgL1_2.Margin = New Thickness(imgL1_2.Margin.Left, imgL9_2.Margin.Top, imgL1_2.Margin.Right, imgL1_2.Margin.Bottom)

                lbl9__2.Margin = New Thickness(lbl9__2.Margin.Left, posy1, lbl9__2.Margin.Right, lbl9__2.Margin.Bottom)
                txtL9_2.Margin = New Thickness(txtL9_2.Margin.Left, posy2, txtL9_2.Margin.Right, txtL9_2.Margin.Bottom)
                cmdMat9_2.Margin = New Thickness(cmdMat9_2.Margin.Left, posy3, cmdMat9_2.Margin.Right, cmdMat9_2.Margin.Bottom)
                cmdMDB9_2.Margin = New Thickness(cmdMDB9_2.Margin.Left, posy4, cmdMDB9_2.Margin.Right, cmdMDB9_2.Margin.Bottom)
                cbxEn9_2.Margin = New Thickness(cbxEn9_2.Margin.Left, posy5, cbxEn9_2.Margin.Right, cbxEn9_2.Margin.Bottom)
                cbxReverse9_2.Margin = New Thickness(cbxReverse9_2.Margin.Left, posy6, cbxReverse9_2.Margin.Right, cbxReverse9_2.Margin.Bottom)
                imgL9_2.Margin = New Thickness(imgL9_2.Margin.Left, posy7, imgL9_2.Margin.Right, imgL9_2.Margin.Bottom)

                posy1 = lbl2.Margin.Top
                posy2 = txtL2.Margin.Top
                posy3 = cmdMat2.Margin.Top
                posy4 = cmdMDB2.Margin.Top
                posy5 = cbxEn2.Margin.Top
                posy6 = cbxReverse2.Margin.Top
                posy7 = imgL2.Margin.Top

                lbl2.Margin = New Thickness(lbl2.Margin.Left, lbl8.Margin.Top, lbl2.Margin.Right, lbl2.Margin.Bottom)
                txtL2.Margin = New Thickness(txtL2.Margin.Left, txtL8.Margin.Top, txtL2.Margin.Right, txtL2.Margin.Bottom)
                cmdMat2.Margin = New Thickness(cmdMat2.Margin.Left, cmdMat8.Margin.Top, cmdMat2.Margin.Right, cmdMat2.Margin.Bottom)
                cmdMDB2.Margin = New Thickness(cmdMDB2.Margin.Left, cmdMDB8.Margin.Top, cmdMDB2.Margin.Right, cmdMDB2.Margin.Bottom)
                cbxEn2.Margin = New Thickness(cbxEn2.Margin.Left, cbxEn8.Margin.Top, cbxEn2.Margin.Right, cbxEn2.Margin.Bottom)
                cbxReverse2.Margin = New Thickness(cbxReverse2.Margin.Left, cbxReverse8.Margin.Top, cbxReverse2.Margin.Right, cbxReverse2.Margin.Bottom)
                imgL2.Margin = New Thickness(imgL2.Margin.Left, imgL8.Margin.Top, imgL2.Margin.Right, imgL2.Margin.Bottom)

                lbl8.Margin = New Thickness(lbl8.Margin.Left, posy1, lbl8.Margin.Right, lbl8.Margin.Bottom)
                txtL8.Margin = New Thickness(txtL8.Margin.Left, posy2, txtL8.Margin.Right, txtL8.Margin.Bottom)
                cmdMat8.Margin = New Thickness(cmdMat8.Margin.Left, posy3, cmdMat8.Margin.Right, cmdMat8.Margin.Bottom)
                cmdMDB8.Margin = New Thickness(cmdMDB8.Margin.Left, posy4, cmdMDB8.Margin.Right, cmdMDB8.Margin.Bottom)
                cbxEn8.Margin = New Thickness(cbxEn8.Margin.Left, posy5, cbxEn8.Margin.Right, cbxEn8.Margin.Bottom)
                cbxReverse8.Margin = New Thickness(cbxReverse8.Margin.Left, posy6, cbxReverse8.Margin.Right, cbxReverse8.Margin.Bottom)
                imgL8.Margin = New Thickness(imgL8.Margin.Left, posy7, imgL8.Margin.Right, imgL8.Margin.Bottom)

                ''' STAZIONE SX NUOVE VISUALIZZAZIONI
                posy1 = lbl2_2.Margin.Top
                posy2 = txtL2_2.Margin.Top
                posy3 = cmdMat2_2.Margin.Top
                posy4 = cmdMDB2_2.Margin.Top
                posy5 = cbxEn2_2.Margin.Top
                posy6 = cbxReverse2_2.Margin.Top
                posy7 = imgL2_2.Margin.Top

                lbl2_2.Margin = New Thickness(lbl2_2.Margin.Left, lbl8_2.Margin.Top, lbl2_2.Margin.Right, lbl2_2.Margin.Bottom)

                txtL2_2.Margin = New Thickness(txtL2_2.Margin.Left, txtL8_2.Margin.Top, txtL2_2.Margin.Right, txtL2_2.Margin.Bottom)
                cmdMat2_2.Margin = New Thickness(cmdMat2_2.Margin.Left, cmdMat8_2.Margin.Top, cmdMat2_2.Margin.Right, cmdMat2_2.Margin.Bottom)
                cmdMDB2_2.Margin = New Thickness(cmdMDB2_2.Margin.Left, cmdMDB8_2.Margin.Top, cmdMDB2_2.Margin.Right, cmdMDB2_2.Margin.Bottom)
                cbxEn2_2.Margin = New Thickness(cbxEn2_2.Margin.Left, cbxEn8_2.Margin.Top, cbxEn2_2.Margin.Right, cbxEn2_2.Margin.Bottom)
                cbxReverse2_2.Margin = New Thickness(cbxReverse2_2.Margin.Left, cbxReverse8_2.Margin.Top, cbxReverse2_2.Margin.Right, cbxReverse2_2.Margin.Bottom)
                imgL2_2.Margin = New Thickness(imgL2_2.Margin.Left, imgL8_2.Margin.Top, imgL2_2.Margin.Right, imgL2_2.Margin.Bottom)

                lbl8_2.Margin = New Thickness(lbl8_2.Margin.Left, posy1, lbl8_2.Margin.Right, lbl8_2.Margin.Bottom)
                txtL8_2.Margin = New Thickness(txtL8_2.Margin.Left, posy2, txtL8_2.Margin.Right, txtL8_2.Margin.Bottom)
                cmdMat8_2.Margin = New Thickness(cmdMat8_2.Margin.Left, posy3, cmdMat8_2.Margin.Right, cmdMat8_2.Margin.Bottom)
                cmdMDB8_2.Margin = New Thickness(cmdMDB8_2.Margin.Left, posy4, cmdMDB8_2.Margin.Right, cmdMDB8_2.Margin.Bottom)
                cbxEn8_2.Margin = New Thickness(cbxEn8_2.Margin.Left, posy5, cbxEn8_2.Margin.Right, cbxEn8_2.Margin.Bottom)
                cbxReverse8_2.Margin = New Thickness(cbxReverse8_2.Margin.Left, posy6, cbxReverse8_2.Margin.Right, cbxReverse8_2.Margin.Bottom)
                imgL8_2.Margin = New Thickness(imgL8_2.Margin.Left, posy7, imgL8_2.Margin.Right, imgL8_2.Margin.Bottom)


                posy1 = lbl3.Margin.Top
                posy2 = txtL3.Margin.Top
                posy3 = cmdMat3.Margin.Top
                posy4 = cmdMDB3.Margin.Top
                posy5 = cbxEn3.Margin.Top
                posy6 = cbxReverse3.Margin.Top
                posy7 = imgL3.Margin.Top

                lbl3.Margin = New Thickness(lbl3.Margin.Left, lbl7.Margin.Top, lbl3.Margin.Right, lbl3.Margin.Bottom)
                txtL3.Margin = New Thickness(txtL3.Margin.Left, txtL7.Margin.Top, txtL3.Margin.Right, txtL3.Margin.Bottom)
                cmdMat3.Margin = New Thickness(cmdMat3.Margin.Left, cmdMat7.Margin.Top, cmdMat3.Margin.Right, cmdMat3.Margin.Bottom)
                cmdMDB3.Margin = New Thickness(cmdMDB3.Margin.Left, cmdMDB7.Margin.Top, cmdMDB3.Margin.Right, cmdMDB3.Margin.Bottom)
                cbxEn3.Margin = New Thickness(cbxEn3.Margin.Left, cbxEn7.Margin.Top, cbxEn3.Margin.Right, cbxEn3.Margin.Bottom)
                cbxReverse3.Margin = New Thickness(cbxReverse3.Margin.Left, cbxReverse7.Margin.Top, cbxReverse3.Margin.Right, cbxReverse3.Margin.Bottom)
                imgL3.Margin = New Thickness(imgL3.Margin.Left, imgL7.Margin.Top, imgL3.Margin.Right, imgL3.Margin.Bottom)

                lbl7.Margin = New Thickness(lbl7.Margin.Left, posy1, lbl7.Margin.Right, lbl7.Margin.Bottom)
                txtL7.Margin = New Thickness(txtL7.Margin.Left, posy2, txtL7.Margin.Right, txtL7.Margin.Bottom)
                cmdMat7.Margin = New Thickness(cmdMat7.Margin.Left, posy3, cmdMat7.Margin.Right, cmdMat7.Margin.Bottom)
                cmdMDB7.Margin = New Thickness(cmdMDB7.Margin.Left, posy4, cmdMDB7.Margin.Right, cmdMDB7.Margin.Bottom)
                cbxEn7.Margin = New Thickness(cbxEn7.Margin.Left, posy5, cbxEn7.Margin.Right, cbxEn7.Margin.Bottom)
                cbxReverse7.Margin = New Thickness(cbxReverse7.Margin.Left, posy6, cbxReverse7.Margin.Right, cbxReverse7.Margin.Bottom)
                imgL7.Margin = New Thickness(imgL7.Margin.Left, posy7, imgL7.Margin.Right, imgL7.Margin.Bottom)

                '' STAZIONE SX NUOVE VISUALIZZAZIONI
                posy1 = lbl3_2.Margin.Top
                posy2 = txtL3_2.Margin.Top
                posy3 = cmdMat3_2.Margin.Top
                posy4 = cmdMDB3_2.Margin.Top
                posy5 = cbxEn3_2.Margin.Top
                posy6 = cbxReverse3_2.Margin.Top
                posy7 = imgL3_2.Margin.Top

                lbl3_2.Margin = New Thickness(lbl3_2.Margin.Left, lbl7_2.Margin.Top, lbl3_2.Margin.Right, lbl3_2.Margin.Bottom)
                txtL3_2.Margin = New Thickness(txtL3_2.Margin.Left, txtL7_2.Margin.Top, txtL3_2.Margin.Right, txtL3_2.Margin.Bottom)
                cmdMat3_2.Margin = New Thickness(cmdMat3_2.Margin.Left, cmdMat7_2.Margin.Top, cmdMat3_2.Margin.Right, cmdMat3_2.Margin.Bottom)
                cmdMDB3_2.Margin = New Thickness(cmdMDB3_2.Margin.Left, cmdMDB7_2.Margin.Top, cmdMDB3_2.Margin.Right, cmdMDB3_2.Margin.Bottom)
                cbxEn3_2.Margin = New Thickness(cbxEn3_2.Margin.Left, cbxEn7_2.Margin.Top, cbxEn3_2.Margin.Right, cbxEn3_2.Margin.Bottom)
                cbxReverse3_2.Margin = New Thickness(cbxReverse3_2.Margin.Left, cbxReverse7_2.Margin.Top, cbxReverse3_2.Margin.Right, cbxReverse3_2.Margin.Bottom)
                imgL3_2.Margin = New Thickness(imgL3_2.Margin.Left, imgL7_2.Margin.Top, imgL3_2.Margin.Right, imgL3_2.Margin.Bottom)


                lbl7_2.Margin = New Thickness(lbl7_2.Margin.Left, posy1, lbl7_2.Margin.Right, lbl7_2.Margin.Bottom)
                txtL7_2.Margin = New Thickness(txtL7_2.Margin.Left, posy2, txtL7_2.Margin.Right, txtL7_2.Margin.Bottom)
                cmdMat7_2.Margin = New Thickness(cmdMat7_2.Margin.Left, posy3, cmdMat7_2.Margin.Right, cmdMat7_2.Margin.Bottom)
                cmdMDB7_2.Margin = New Thickness(cmdMDB7_2.Margin.Left, posy4, cmdMDB7_2.Margin.Right, cmdMDB7_2.Margin.Bottom)
                cbxEn7_2.Margin = New Thickness(cbxEn7_2.Margin.Left, posy5, cbxEn7_2.Margin.Right, cbxEn7_2.Margin.Bottom)
                cbxReverse7_2.Margin = New Thickness(cbxReverse7_2.Margin.Left, posy6, cbxReverse7_2.Margin.Right, cbxReverse7_2.Margin.Bottom)
                imgL7_2.Margin = New Thickness(imgL7_2.Margin.Left, posy7, imgL7_2.Margin.Right, imgL7_2.Margin.Bottom)

                posy1 = lbl4.Margin.Top
                posy2 = txtL4.Margin.Top
                posy3 = cmdMat4.Margin.Top
                posy4 = cmdMDB4.Margin.Top
                posy5 = cbxEn4.Margin.Top
                posy6 = cbxReverse4.Margin.Top
                posy7 = imgL4.Margin.Top

                lbl4.Margin = New Thickness(lbl4.Margin.Left, lbl6.Margin.Top, lbl4.Margin.Right, lbl4.Margin.Bottom)
                txtL4.Margin = New Thickness(txtL4.Margin.Left, txtL6.Margin.Top, txtL4.Margin.Right, txtL4.Margin.Bottom)
                cmdMat4.Margin = New Thickness(cmdMat4.Margin.Left, cmdMat6.Margin.Top, cmdMat4.Margin.Right, cmdMat4.Margin.Bottom)
                cmdMDB4.Margin = New Thickness(cmdMDB4.Margin.Left, cmdMDB6.Margin.Top, cmdMDB4.Margin.Right, cmdMDB4.Margin.Bottom)
                cbxEn4.Margin = New Thickness(cbxEn4.Margin.Left, cbxEn6.Margin.Top, cbxEn4.Margin.Right, cbxEn4.Margin.Bottom)
                cbxReverse4.Margin = New Thickness(cbxReverse4.Margin.Left, cbxReverse6.Margin.Top, cbxReverse4.Margin.Right, cbxReverse4.Margin.Bottom)
                imgL4.Margin = New Thickness(imgL4.Margin.Left, imgL6.Margin.Top, imgL4.Margin.Right, imgL4.Margin.Bottom)

                lbl6.Margin = New Thickness(lbl6.Margin.Left, posy1, lbl6.Margin.Right, lbl6.Margin.Bottom)
                txtL6.Margin = New Thickness(txtL6.Margin.Left, posy2, txtL6.Margin.Right, txtL6.Margin.Bottom)
                cmdMat6.Margin = New Thickness(cmdMat6.Margin.Left, posy3, cmdMat6.Margin.Right, cmdMat6.Margin.Bottom)
                cmdMDB6.Margin = New Thickness(cmdMDB6.Margin.Left, posy4, cmdMDB6.Margin.Right, cmdMDB6.Margin.Bottom)
                cbxEn6.Margin = New Thickness(cbxEn6.Margin.Left, posy5, cbxEn6.Margin.Right, cbxEn6.Margin.Bottom)
                cbxReverse6.Margin = New Thickness(cbxReverse6.Margin.Left, posy6, cbxReverse6.Margin.Right, cbxReverse6.Margin.Bottom)
                imgL6.Margin = New Thickness(imgL6.Margin.Left, posy7, imgL6.Margin.Right, imgL6.Margin.Bottom)

                posy1 = lbl4_2.Margin.Top
                posy2 = txtL4_2.Margin.Top
                posy3 = cmdMat4_2.Margin.Top
                posy4 = cmdMDB4_2.Margin.Top
                posy5 = cbxEn4_2.Margin.Top
                posy6 = cbxReverse4_2.Margin.Top
                posy7 = imgL4_2.Margin.Top

                lbl4_2.Margin = New Thickness(lbl4_2.Margin.Left, lbl6_2.Margin.Top, lbl4_2.Margin.Right, lbl4_2.Margin.Bottom)
                txtL4_2.Margin = New Thickness(txtL4_2.Margin.Left, txtL6_2.Margin.Top, txtL4_2.Margin.Right, txtL4_2.Margin.Bottom)
                cmdMat4_2.Margin = New Thickness(cmdMat4_2.Margin.Left, cmdMat6_2.Margin.Top, cmdMat4_2.Margin.Right, cmdMat4_2.Margin.Bottom)
                cmdMDB4_2.Margin = New Thickness(cmdMDB4_2.Margin.Left, cmdMDB6_2.Margin.Top, cmdMDB4_2.Margin.Right, cmdMDB4_2.Margin.Bottom)
                cbxEn4_2.Margin = New Thickness(cbxEn4_2.Margin.Left, cbxEn6_2.Margin.Top, cbxEn4_2.Margin.Right, cbxEn4_2.Margin.Bottom)
                cbxReverse4_2.Margin = New Thickness(cbxReverse4_2.Margin.Left, cbxReverse6_2.Margin.Top, cbxReverse4_2.Margin.Right, cbxReverse4_2.Margin.Bottom)
                imgL4_2.Margin = New Thickness(imgL4_2.Margin.Left, imgL6_2.Margin.Top, imgL4_2.Margin.Right, imgL4_2.Margin.Bottom)

                lbl6_2.Margin = New Thickness(lbl6_2.Margin.Left, posy1, lbl6_2.Margin.Right, lbl6_2.Margin.Bottom)
                txtL6_2.Margin = New Thickness(txtL6_2.Margin.Left, posy2, txtL6_2.Margin.Right, txtL6_2.Margin.Bottom)
                cmdMat6_2.Margin = New Thickness(cmdMat6_2.Margin.Left, posy3, cmdMat6_2.Margin.Right, cmdMat6_2.Margin.Bottom)
                cmdMDB6_2.Margin = New Thickness(cmdMDB6_2.Margin.Left, posy4, cmdMDB6_2.Margin.Right, cmdMDB6_2.Margin.Bottom)
                cbxEn6_2.Margin = New Thickness(cbxEn6_2.Margin.Left, posy5, cbxEn6_2.Margin.Right, cbxEn6_2.Margin.Bottom)
                cbxReverse6_2.Margin = New Thickness(cbxReverse6_2.Margin.Left, posy6, cbxReverse6_2.Margin.Right, cbxReverse6_2.Margin.Bottom)
                imgL6_2.Margin = New Thickness(imgL6_2.Margin.Left, posy7, imgL6_2.Margin.Right, imgL6_2.Margin.Bottom)
            End If
            ' Material dimensions are applied after any row swap.
            MatDimension()
            ' The LifeSaver button stays only when Pos is exactly "LifeSaver", and the reader
            ' button only when QR-code import is enabled.
            If VSettings.Pos <> "LifeSaver" Then
                cmdLifeSaver.Visibility = Windows.Visibility.Collapsed
            End If

            If Not VSettings.ImportDaBarQRCodeParlante Then
                cmdReader.Visibility = Windows.Visibility.Collapsed
            End If

            ' Without a loader the vacuum button is hidden but keeps its layout space, and any
            ' leftover auto-cycle flag file is removed.
            If Machine.Caricatore = False Then
                cmdVuoto.Visibility = Windows.Visibility.Hidden
                File.Delete(LavorazioneShared.PathSettings & "\CicloAuto.flg")
            End If

            If VSettings.HotFolder.Trim <> "" Then
                ' The interval is 10,000,000 ticks of 100 ns, so the hot folder is polled once per
                ' second. Polling starts only when a non-blank folder is configured.
                tmrHotFolder.Interval = New TimeSpan(10000000)
                AddHandler tmrHotFolder.Tick, AddressOf CheckHotFolder
                tmrHotFolder.Start()
            End If

            Progresso += 1


            ' The head preset ends in one of three cases. A saved preset file is read and cleaned.
            ' Otherwise fixed tools from the machine build a new preset. Otherwise a one-shot
            ' exFixedTool.dat builds one and saves it. This existence check uses the executable
            ' folder, not PathSettings.
            If IO.File.Exists(My.Application.Info.DirectoryPath & "\machinepreset.xml") Then

                MachinePreset = HeadsConfig.ReadXML

                If Machine.FixedTool <> "NOTOOL" Then
                    ' FixedTool is a ";"-separated list paired by index with FixedToolsHead. For
                    ' example, "T1;T2" with heads 3 and 5 means T1 is fixed on head 3 and T2 on
                    ' head 5.
                    For i = 0 To Machine.FixedToolsHead.Count - 1
                        Dim ToolToCh = Machine.FixedTool.Split(";")(i)
                        Dim cfgG = MachinePreset.ConfigurazioneTesta(Machine.FixedToolsHead(i), True)
                        ' A head whose saved tool differs from its fixed tool is replaced by a new
                        ' "F" entry built from the tool's data. HeadOff and BladeOff become -1000,
                        ' otherwise 0. When no configuration exists for that head, nothing is
                        ' added here.
                        If cfgG IsNot Nothing AndAlso cfgG.ToolCode <> ToolToCh Then
                            cfgG = MachinePreset.HeadsConfiguration.Find(Function(x) x.HeadNumber = Machine.FixedToolsHead(i))
                            MachinePreset.HeadsConfiguration.Remove(cfgG)
                            MachinePreset.HeadsConfiguration.Add(New HeadConfig(Machine.FixedToolsHead(i), "F", GetToolByCode(ToolToCh).ToolColor, ToolToCh, ToolCodeBase(ToolToCh), Utility.GetAccessoryCodeByToolCode(ToolToCh), GetToolByCode(ToolToCh).ToolDescription, IIf(GetToolByCode(ToolToCh).HeadOff = True, -1000, 0), IIf(GetToolByCode(ToolToCh).BladeOff = True, -1000, 0), False, False))
                        End If
                    Next
                End If

                ' Entries are collected first and removed afterwards, because removing from a List
                ' while For Each walks it throws InvalidOperationException.
                Dim liIng As New List(Of HeadConfig)

                For Each u In MachinePreset.HeadsConfiguration
                    ' Heads whose tool is disabled are dropped from the preset.
                    If GetToolByCode(u.ToolCode).Enabled = False Then
                        liIng.Add(u)
                    End If
                Next
                For Each fg In liIng
                    MachinePreset.HeadsConfiguration.Remove(fg)
                Next
                liIng.Clear()

                For Each u In MachinePreset.HeadsConfiguration
                    ' OrElse keeps the Tool_Head index in range, since head numbers are 1-based.
                    ' With 4 tool holders, head 5 is dropped unchecked. Head 2 is kept only if
                    ' Tool_Head(1) contains its tool's base code.
                    If u.HeadNumber > Machine.ToolHolders OrElse Not Machine.Tool_Head(u.HeadNumber - 1).Contains(ToolCodeBase(u.ToolCode)) Then
                        liIng.Add(u)
                    End If
                Next
                For Each fg In liIng
                    MachinePreset.HeadsConfiguration.Remove(fg)
                Next
            Else
                ' Without a saved preset, fixed tools produce a fresh preset of "F" heads, counted
                ' from the FixedTool list. This branch does not write the preset to disk.
                If Machine.FixedTool <> "NOTOOL" Then
                    MachinePreset = New HeadsConfig
                    For i = 0 To Machine.FixedTool.Split(";").Count - 1
                        Dim ToolToCh = Machine.FixedTool.Split(";")(i)
                        MachinePreset.HeadsConfiguration.Add(New HeadConfig(Machine.FixedToolsHead(i), "F", GetToolByCode(ToolToCh).ToolColor, ToolToCh, ToolCodeBase(ToolToCh), Utility.GetAccessoryCodeByToolCode(ToolToCh), GetToolByCode(ToolToCh).ToolDescription, IIf(GetToolByCode(ToolToCh).HeadOff = True, -1000, 0), IIf(GetToolByCode(ToolToCh).BladeOff = True, -1000, 0), False))
                    Next
                Else
                    If IO.File.Exists(My.Application.Info.DirectoryPath & "\exFixedTool.dat") Then
                        ' The file holds two ";"-lists split by "/": tool codes first, then head
                        ' numbers, paired by index. For example, "T1;T2/3;5" adds "P" heads with
                        ' T1 on 3 and T2 on 5. The file is then deleted and the preset saved, so
                        ' it applies once.
                        Dim Fixed = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\exFixedTool.dat").Split("/")
                        MachinePreset = New HeadsConfig
                        For i = 0 To Fixed(0).Split(";").Count - 1
                            Dim ToolToCh = Fixed(0).Split(";")(i)

                            MachinePreset.HeadsConfiguration.Add(New HeadConfig(Fixed(1).Split(";")(i), "P", GetToolByCode(ToolToCh).ToolColor, ToolToCh, ToolCodeBase(ToolToCh), Utility.GetAccessoryCodeByToolCode(ToolToCh), GetToolByCode(ToolToCh).ToolDescription, IIf(GetToolByCode(ToolToCh).HeadOff = True, -1000, 0), IIf(GetToolByCode(ToolToCh).BladeOff = True, -1000, 0), False))
                        Next
                        File.Delete(My.Application.Info.DirectoryPath & "\exFixedTool.dat")
                        MachinePreset.WriteXML()
                    End If
                End If
            End If

            Progresso += 1

            ' Preset button colours are set only after the preset is final.
            cmdPresetColor()
            Progresso += 1

            ' The pipe server is started last, on a worker thread, so incoming messages find the
            ' tools, passes and preset already loaded. DoWorkCompleted runs when
            ' CreateNamedPipeServer returns.
            _backgroundWorker = New BackgroundWorker

            AddHandler _backgroundWorker.DoWork, AddressOf CreateNamedPipeServer
            AddHandler _backgroundWorker.RunWorkerCompleted, AddressOf DoWorkCompleted
            _backgroundWorker.RunWorkerAsync()
        Catch ex As Exception
            ' The message shows the stage number, the error text and the stack trace from just
            ' after its last backslash. LastIndexOf is 0-based and Mid is 1-based, so + 2 starts
            ' at the character after the backslash. A trace with no backslash is shown whole. Any
            ' step after the failure is skipped, including the pipe server.
            MsgBox(Progresso & " - " & ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2))
        End Try

    End Sub

End Class
