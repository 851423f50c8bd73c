' Runs the start-up of the cutting window when it loads, in a fixed order that the rest of the
' window depends on. It records the command-line arguments to a file and makes sure only one copy
' of the program is running. Inside a single Try it resolves the settings folder, adjusts the
' window layout to the configured mode, and loads materials, tools, corrections and accessories.
' It then imports any pending passepartout handoff file into the left and/or right station, picks
' the tool icons, applies stored options and rebuilds the head preset. It ends by starting
' background workers, one of which hosts the named pipe server. The counter jj advances at each
' stage so the error message can show how far start-up got.
Imports System.ServiceModel
Imports System.Windows
Imports VStudioClass
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared

Partial Public Class frmCutting
    Inherits System.Windows.Window

    Private Sub frmCutInterface_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        DoEvents(Dispatcher)
        ' Subscribes to the shared events raised by LavorazioneShared, such as enabling the form,
        ' CNC and generic exceptions, start enabling, vacuum wait messages and pipe messages, so
        ' this window reacts to work started elsewhere.
        AddHandler LavorazioneShared.EnableMainForm, AddressOf MainFormEnable
        AddHandler LavorazioneShared.EccezioneCNC, AddressOf GestisciEccezioneCNC
        AddHandler LavorazioneShared.EccezioneGenerica, AddressOf GestisciEccezione
        AddHandler LavorazioneShared.EnableStart, AddressOf Start
        AddHandler LavorazioneShared.MessaggioAttesaVuoto, AddressOf MessAttesaVuoto
        AddHandler LavorazioneShared.DoDoEvents, AddressOf DoEv
        AddHandler LavorazioneShared.PipeMessage, AddressOf Utility.MessaggioAImageCut

        ' Attached as a routed event handler rather than through Handles, so a TextChanged raised
        ' by any TextBoxBase inside updSheets bubbles up to updSheets_TextChanged.
        updSheets.AddHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf updSheets_TextChanged))
        ' jj is a stage counter shown in the error box of the Catch at the end, so a failure
        ' report tells which block was running. Only the increments made before and inside the Try
        ' matter there, so the value shown ranges from 3 to 12; for example 7 means the failure
        ' came after the corrections and accessories were loaded and before the tool icons were
        ' chosen.
        Dim jj As Integer

        jj += 1

        Dim arguments() As String
        arguments = Environment.GetCommandLineArgs()

        ' The first argument is always the executable path, so a count above one means real
        ' arguments were passed; only then is the file rewritten.
        If arguments.Count > 1 Then

            ' The old file is deleted first so that the appends below leave only this launch's
            ' arguments in it. File.Delete does not fail when the file is absent.
            IO.File.Delete(My.Application.Info.DirectoryPath & "\commandlineargsCUT.dat")

            Dim argList As New List(Of String)

            ' Rejoins a "/p" argument whose value was split at spaces. Example: exe, "/pC:\My",
            ' "Docs\a.vds", "/x" becomes exe, "/pC:\My Docs\a.vds", "/x". The i <> 0 test
            ' short-circuits before argList is indexed, so the empty list is never read on the
            ' first pass.
            For i As Integer = 0 To arguments.Length - 1
                If i <> 0 AndAlso argList(argList.Count - 1).StartsWith("/p") And Not arguments(i).StartsWith("/") Then
                    argList(argList.Count - 1) = argList(argList.Count - 1) & " " & arguments(i)
                Else
                    argList.Add(arguments(i))
                End If
            Next

            ' Each rebuilt argument goes on its own CRLF-terminated line, with the executable path
            ' always as the first line.
            For Each arg As String In argList
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\commandlineargsCUT.dat", arg & vbCrLf)
            Next

        End If

        jj += 1

        Dim listaProcessi As New List(Of Process)

        Dim oCurProc As Process

        oCurProc = Process.GetCurrentProcess()

        ' Looks for other processes with the same name as this one. For each of them, AppActivate
        ' is tried by process id. If any activation succeeds, End terminates this new instance at
        ' once, and the already running copy keeps the focus.
        If Process.GetProcessesByName(oCurProc.ProcessName).Length > 1 Then
            For Each oProc As Process In Process.GetProcessesByName(oCurProc.ProcessName)
                If oProc.Id = oCurProc.Id Then Continue For
                Try
                    AppActivate(oProc.Id)

                    End

                Catch ex As Exception
                    ' AppActivate throws when the process has no window it can bring forward. Such
                    ' instances are only collected here and are killed after the loop, which is
                    ' reached only if no activation succeeded.
                    listaProcessi.Add(oProc)
                End Try
            Next
        End If

        For Each proc As Process In listaProcessi
            Try
                ' Kill failures, for example when the process has already exited or access is
                ' denied, are ignored so start-up goes on.
                proc.Kill()
            Catch ex As Exception

            End Try
        Next

        jj += 1

        ' Start-up stops with a warning while any process of this name is running, before any
        ' settings are touched.
        If Process.GetProcessesByName("FutureMatDesigner").Length > 0 Then
            MsgBox("Close FutureMatDesigner", MsgBoxStyle.Exclamation)

            End

        End If

        Try

            ' Publishes this window through frmC so code outside the form can reach it.
            frmC = Me

            ' With a debugger attached the settings root is three folders above the executable
            ' folder plus VirtualApplicationPath. Example: if the exe is in X\A\B\C, the three
            ' GetParent calls give B, A and X, so the root becomes X\VirtualApplicationPath.
            ' Otherwise it is the executable folder itself.
            If System.Diagnostics.Debugger.IsAttached Then
                PathSettings = IO.Directory.GetParent(IO.Directory.GetParent(IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
                PathSettings &= "\VirtualApplicationPath"
            Else
                PathSettings = My.Application.Info.DirectoryPath
            End If

            ' Start-up ends if the automatic backup of the settings folder reports failure, before
            ' anything is loaded from it.
            If Not BackupFiles.AutoBackupFile(PathSettings) Then
                End
            End If

            ' Initialize runs before the language and layout steps, so everything below works on
            ' controls it has prepared.
            Initialize()

            'Impostazione lingua 
            Lingua.ImpostaLingua(Me, Me.Title)
            Lingua.ImpostaLingua(Grid1, Me.Title)
            Lingua.ImpostaLingua(Grid6, Me.Title)

            ' Pad-only mode turns the window into a short fixed strip, 165 high and placed 300
            ' above the bottom edge of the screen bounds. The main grid is collapsed and the first
            ' row sizes to its content, and the first left layer box is filled with the default
            ' material code for left layer 1.
            If VSettings.SmartCutOnlyPadMode Then

                Dim bs As System.Drawing.Rectangle = My.Computer.Screen.Bounds

                Me.Top = bs.Height - 300
                grdMain.Visibility = Visibility.Collapsed
                grdPrincipale.RowDefinitions(0).Height = GridLength.Auto
                Me.MinHeight = 0
                Me.Height = 165
                txtL1Bis.Text = LavorazioneShared.MatCodePredefinito(EnumClass.Stazioni.Left, 1)

                Me.ResizeMode = ResizeMode.NoResize
                Me.WindowState = WindowState.Normal

                imgAdvanced.Visibility = Visibility.Visible

            ElseIf VSettings.SmartCutMaximized Then
                Dim bs As System.Drawing.Rectangle = My.Computer.Screen.Bounds
                Me.Width = bs.Width
                ' Sizes the window to the screen width and to the maximized work-area height
                ' adjusted by the caption and frame sizes, then pins it at the top-left corner.
                Me.Height = SystemParameters.MaximizedPrimaryScreenHeight - SystemParameters.WindowCaptionHeight + SystemParameters.FixedFrameHorizontalBorderHeight * 2
                Me.Left = 0
                Me.Top = 0
            End If

            CaricaTema()

            ' The window is shown and the dispatcher is pumped before the slower loading below, so
            ' the user sees the form while data loads.
            Me.Show()

            DoEvents(Dispatcher)

            HExtDir = VSettings.HExtCutsDirection
            VExtDir = VSettings.VExtCutsDirection

            ' Machine is created only if nothing has set it yet, so a model built earlier is kept.
            If Machine Is Nothing Then Machine = New VStudioClass.MachineModel(True)

            ' The second station tab stays visible only on two-station machines or when two
            ' virtual stations are enabled.
            If Machine.Stations = 1 And Not VSettings.Virtual2Stations Then
                TabItemStation2.Visibility = Windows.Visibility.Collapsed
            End If

            ' Bar clamps apply only to the clamp type "BOTTONI", compared case-insensitively. The
            ' feature turns on only if _barclamps.ini holds exactly "BC-ON"; a trailing newline or
            ' any other text leaves it off.
            If Machine.TipoBloccaggi.ToUpper = "BOTTONI" Then
                If IO.File.Exists(My.Application.Info.DirectoryPath & "\_barclamps.ini") AndAlso IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\_barclamps.ini") = "BC-ON" Then
                    Dim uriSource As New Uri("immagini\barc.ico", UriKind.Relative)
                    imgBc.Source = New System.Windows.Media.Imaging.BitmapImage(uriSource)
                    BarClampsON = True
                End If
            Else
                ' On other clamp types the button is hidden and the flag file is deleted, so a
                ' leftover flag cannot turn the feature on later.
                cmdBArClamp.Visibility = Windows.Visibility.Collapsed
                IO.File.Delete(My.Application.Info.DirectoryPath & "\_barclamps.ini")
            End If

            jj += 1

            ParametriMacchina.LoadMat()
            ParametriMacchina.loadMatDet()

            jj += 1

            ' ListaTools has to be filled here because the icon selection, the aperture scans and
            ' the head preset further down all look tools up by code.
            ListaTools = Tools.LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)
            ParametriMacchina.LoadDetTool()

            jj += 1

            ListaToolsCorrections = ToolCorrections.LoadFromFile(PathSettings & "\settings\toolcorrections.xml")
            ListaToolAccessories = ToolAccessories.LoadFromFile(PathSettings & "\settings\toolaccessories.xml", "")

            jj += 1

            ' The canvas size is computed after the materials and tools are loaded and before any
            ' passepartout is redrawn.
            CalcolaCanvasSize()

            DoEvents(Dispatcher)

            ' AppPass.vds is a passepartout handoff file. It is first moved to AppPass1.vds: the
            ' old copy is deleted first because File.Copy without overwrite throws when the target
            ' exists. Deleting the source means a new handoff written meanwhile is not mixed up
            ' with this one.
            If IO.File.Exists(PathSettings & "\AppPass.vds") Then

                '----------------------------------
                IO.File.Delete(PathSettings & "\AppPass1.vds")
                IO.File.Copy(PathSettings & "\AppPass.vds", PathSettings & "\AppPass1.vds")
                IO.File.Delete(PathSettings & "\AppPass.vds")
                '----------------------------------

                Dim StazioneDest As String = "L"

                'Trasferimento dei dati dell'appconfig precedente
                If Machine.Stations = 2 Or VSettings.Virtual2Stations Then

                    If IO.File.Exists(PathSettings & "\deststation.dat") Then
                        StazioneDest = IO.File.ReadAllText(PathSettings & "\deststation.dat")
                        IO.File.Delete(PathSettings & "\deststation.dat")
                    Else
                        If VSettings.UsaSoloStazione = EnumClass.Stazioni.Left Then
                            StazioneDest = "L"
                        ElseIf VSettings.UsaSoloStazione = EnumClass.Stazioni.Right Then
                            StazioneDest = "R"
                        Else
                            Dim FS As New frmStations
                            FS.ShowDialog()
                            If FS.stations Is Nothing Then
                                StazioneDest = "L"
                            Else
                                StazioneDest = FS.stations
                            End If
                        End If
                    End If

                End If

                ' The station string is read by the letters it contains. "LR" loads the file into
                ' both stations in one carica call and redraws both, while "L" or "R" alone loads
                ' and redraws that station only. A string with neither letter loads nothing, but
                ' the handoff file is still deleted below.
                If StazioneDest.Contains("R") And StazioneDest.Contains("L") Then

                    carica(PathSettings & "\AppPass1.vds", "LR")

                    RedrawAllPass(EnumClass.Stazioni.Left)
                    RedrawAllPass(EnumClass.Stazioni.Right)

                Else

                    If StazioneDest.Contains("L") And Not StazioneDest.Contains("R") Then

                        carica(PathSettings & "\AppPass1.vds", "L")

                        RedrawAllPass(EnumClass.Stazioni.Left)
                    End If

                    If StazioneDest.Contains("R") And Not StazioneDest.Contains("L") Then

                        carica(PathSettings & "\AppPass1.vds", "R")

                        RedrawAllPass(EnumClass.Stazioni.Right)
                    End If

                End If

                IO.File.Delete(PathSettings & "\AppPass1.vds")

            End If

            ' Activ is set only after the handoff import, and in maximized mode the Activated
            ' handler is called directly so its work also runs in that mode.
            Activ = True

            If VSettings.SmartCutMaximized Then
                frmCutting_Activated(Me, Nothing)
            End If

            jj += 1

            ' Every tool flagged IsDefault sets both outside-tool icons. There is no Exit For, so
            ' when several tools are flagged the last one in ListaTools wins.
            For Each utensile As Tools In ListaTools
                If utensile.IsDefault Then
                    imgOutsideTool.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & Utility.GetToolIconName(utensile.ToolCode) & ".ico", UriKind.Relative))
                    imgOutsideTool.ToolTip = utensile.ToolCode

                    imgOutsideTool1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & Utility.GetToolIconName(utensile.ToolCode) & ".ico", UriKind.Relative))
                    imgOutsideTool1.ToolTip = utensile.ToolCode
                End If
            Next

            Dim utensileCiccPresente As String = ""

            ' The first enabled tool flagged DefaultOutside overrides those icons for both
            ' stations, and its code is kept to skip the aperture scans below.
            For Each utensile As Tools In ListaTools
                If utensile.DefaultOutside = True And utensile.Enabled = True Then
                    imgOutsideTool.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & Utility.GetToolIconName(utensile.ToolCode) & ".ico", UriKind.Relative))
                    imgOutsideTool.ToolTip = utensile.ToolCode

                    imgOutsideTool1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & Utility.GetToolIconName(utensile.ToolCode) & ".ico", UriKind.Relative))
                    imgOutsideTool1.ToolTip = utensile.ToolCode

                    utensileCiccPresente = utensile.ToolCode

                    Exit For
                End If
            Next

            ' With no default outside tool, the left station's apertures are scanned for tools
            ' that can cut externally. If they all share one code, that tool's icon is used. Once
            ' two different codes are seen, the marker "TesteDiverse" is stored and the icon is
            ' left alone. Example: apertures using A, A, A give A; A, B give the marker.
            Dim utsnileRipetuto As String = ""
            If utensileCiccPresente = "" Then
                For Each pass As Passepartout In LavorazioneShared.ListaPassLeft

                    For Each per As PassElement In pass.PassElements

                        For Each ape As Apertura In per.Apertures

                            If GetToolByCode(ape.UtensileCode).CanCutExternal Then
                                If utsnileRipetuto = "" Then
                                    utsnileRipetuto = ape.UtensileCode
                                Else
                                    If ape.UtensileCode <> utsnileRipetuto Then
                                        utsnileRipetuto = "TesteDiverse"
                                        ' This Exit For leaves only the aperture loop; the outer
                                        ' loops go on, but the marker can no longer change back to
                                        ' a single code, because each later external code differs
                                        ' from it.
                                        Exit For
                                    End If
                                End If
                            End If
                        Next

                    Next

                Next
            End If

            If utsnileRipetuto <> "" And utsnileRipetuto <> "TesteDiverse" Then
                imgOutsideTool.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & Utility.GetToolIconName(utsnileRipetuto) & ".ico", UriKind.Relative))
                imgOutsideTool.ToolTip = utsnileRipetuto
            End If

            ' The result is reset so that the right station is judged only on its own apertures,
            ' and its result sets only imgOutsideTool1.
            utsnileRipetuto = ""

            If utensileCiccPresente = "" Then
                For Each pass As Passepartout In LavorazioneShared.ListaPassRight

                    For Each per As PassElement In pass.PassElements
                        For Each ape As Apertura In per.Apertures

                            If GetToolByCode(ape.UtensileCode).CanCutExternal Then
                                If utsnileRipetuto = "" Then
                                    utsnileRipetuto = ape.UtensileCode
                                Else
                                    If ape.UtensileCode <> utsnileRipetuto Then
                                        utsnileRipetuto = "TesteDiverse"
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    Next
                Next
            End If

            If utsnileRipetuto <> "" And utsnileRipetuto <> "TesteDiverse" Then
                imgOutsideTool1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & Utility.GetToolIconName(utsnileRipetuto) & ".ico", UriKind.Relative))
                imgOutsideTool1.ToolTip = utsnileRipetuto
            End If

            ' Sets the step of the material size spinners from the unit of measure: 10 for MM, 1
            ' for CM and 0.5 for INCH, compared case-insensitively. Any other unit keeps the
            ' controls' own step.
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

            ' This worker has a completion handler but no DoWork handler, so it finishes at once.
            ' The DoWork method then runs from RunWorkerCompleted on the UI thread, once this
            ' handler has returned and the dispatcher is free.
            Dim bwTread As New System.ComponentModel.BackgroundWorker
            AddHandler bwTread.RunWorkerCompleted, AddressOf DoWork
            bwTread.RunWorkerAsync()

            ' Maps the stored external-cut mode letter to the combo index for both stations: T=0,
            ' L=1, M=2, R=3, B=4. Any other letter leaves both selections as they were.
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

            If VSettings.BottomUp Then cbxBottomUp.IsChecked = True
            If VSettings.LeaveItClamped Then chkClamped.IsChecked = True

            ' Stacked is chosen only for "S". Any passepartout marked isFloat in either station
            ' then forces the automatic cycle, so for float work the stored "S" is overridden.
            If VSettings.StackedAutocicle = "S" Then
                rdbStacked.IsChecked = True
            Else
                rdbAuto.IsChecked = True
            End If

            For Each pass As Passepartout In LavorazioneShared.ListaPassLeft
                If pass.isFloat Then rdbAuto.IsChecked = True
            Next
            For Each pass As Passepartout In LavorazioneShared.ListaPassRight
                If pass.isFloat Then rdbAuto.IsChecked = True
            Next

            If VSettings.CutExternal = True Then
                cbxOutsidecut.IsChecked = True
                cbxOutsideCut1.IsChecked = True
            End If

            ' The test buttons are shown only under a debugger. Outside it only cmdProve is
            ' hidden, and cmdPreset keeps the visibility set in the markup.
            If Debugger.IsAttached Then
                cmdProve.Visibility = Windows.Visibility.Visible
                cmdPreset.Visibility = Windows.Visibility.Visible
            Else
                cmdProve.Visibility = Windows.Visibility.Hidden
            End If

            If VSettings.APMode Then
                lblApMode.Visibility = Visibility.Visible
            End If

            jj += 1

            ' The reversed layout swaps the vertical position of layer rows 1 and 9, 2 and 8, 3
            ' and 7, and 4 and 6 for both stations. The controls with the _2 suffix are the second
            ' station's copies. Row 5 is not touched, so the whole stack appears upside down. Each
            ' pair swaps only Margin.Top, and the left, right and bottom margins are kept.
            If VSettings.ReversedLayer Then
                ' The seven temporary variables keep row 1's top margins while row 1 takes row
                ' 9's. They are reused for every later pair, so the order inside each pair (save,
                ' overwrite the low row, then write the saved values to the high row) must be
                ' kept.
                Dim lbl1Top As Integer = lbl1.Margin.Top
                Dim txtL1Top As Integer = txtL1.Margin.Top
                Dim cmdMat1Top As Integer = cmdMat1.Margin.Top
                Dim cmdMDB1Top As Integer = cmdMDB1.Margin.Top
                Dim cbxEn1Top As Integer = cbxEn1.Margin.Top
                Dim cbxReverse1Top As Integer = cbxReverse1.Margin.Top
                Dim imgL1Top As Integer = imgL1.Margin.Top

                lbl1.Margin = New Thickness(lbl1.Margin.Left, lbl9.Margin.Top, lbl1.Margin.Right, lbl1.Margin.Bottom)
                txtL1.Margin = New Thickness(txtL1.Margin.Left, txtL9.Margin.Top, txtL1.Margin.Right, txtL1.Margin.Bottom)
                cmdMat1.Margin = New Thickness(cmdMat1.Margin.Left, cmdMat9.Margin.Top, cmdMat1.Margin.Right, cmdMat1.Margin.Bottom)
                cmdMDB1.Margin = New Thickness(cmdMDB1.Margin.Left, cmdMDB9.Margin.Top, cmdMDB1.Margin.Right, cmdMDB1.Margin.Bottom)
                cbxEn1.Margin = New Thickness(cbxEn1.Margin.Left, cbxEn9.Margin.Top, cbxEn1.Margin.Right, cbxEn1.Margin.Bottom)
                cbxReverse1.Margin = New Thickness(cbxReverse1.Margin.Left, cbxReverse9.Margin.Top, cbxReverse1.Margin.Right, cbxReverse1.Margin.Bottom)
                imgL1.Margin = New Thickness(imgL1.Margin.Left, imgL9.Margin.Top, imgL1.Margin.Right, imgL1.Margin.Bottom)

                lbl9.Margin = New Thickness(lbl9.Margin.Left, lbl1Top, lbl9.Margin.Right, lbl9.Margin.Bottom)
                txtL9.Margin = New Thickness(txtL9.Margin.Left, txtL1Top, txtL9.Margin.Right, txtL9.Margin.Bottom)
                cmdMat9.Margin = New Thickness(cmdMat9.Margin.Left, cmdMat1Top, cmdMat9.Margin.Right, cmdMat9.Margin.Bottom)
                cmdMDB9.Margin = New Thickness(cmdMDB9.Margin.Left, cmdMDB1Top, cmdMDB9.Margin.Right, cmdMDB9.Margin.Bottom)
                cbxEn9.Margin = New Thickness(cbxEn9.Margin.Left, cbxEn1Top, cbxEn9.Margin.Right, cbxEn9.Margin.Bottom)
                cbxReverse9.Margin = New Thickness(cbxReverse9.Margin.Left, cbxReverse1Top, cbxReverse9.Margin.Right, cbxReverse9.Margin.Bottom)
                imgL9.Margin = New Thickness(imgL9.Margin.Left, imgL1Top, imgL9.Margin.Right, imgL9.Margin.Bottom)

                lbl1Top = lbl1_2.Margin.Top
                txtL1Top = txtL1_2.Margin.Top
                cmdMat1Top = cmdMat1_2.Margin.Top
                cmdMDB1Top = cmdMDB1_2.Margin.Top
                cbxEn1Top = cbxEn1_2.Margin.Top
                cbxReverse1Top = cbxReverse1_2.Margin.Top
                imgL1Top = imgL1_2.Margin.Top

                lbl1_2.Margin = New Thickness(lbl1_2.Margin.Left, lbl9__2.Margin.Top, lbl1_2.Margin.Right, lbl1_2.Margin.Bottom)
                txtL1_2.Margin = New Thickness(txtL1_2.Margin.Left, txtL9_2.Margin.Top, txtL1_2.Margin.Right, txtL1_2.Margin.Bottom)
                cmdMat1_2.Margin = New Thickness(cmdMat1_2.Margin.Left, cmdMat9_2.Margin.Top, cmdMat1_2.Margin.Right, cmdMat1_2.Margin.Bottom)
                cmdMDB1_2.Margin = New Thickness(cmdMDB1_2.Margin.Left, cmdMDB9_2.Margin.Top, cmdMDB1_2.Margin.Right, cmdMDB1_2.Margin.Bottom)
                cbxEn1_2.Margin = New Thickness(cbxEn1_2.Margin.Left, cbxEn9_2.Margin.Top, cbxEn1_2.Margin.Right, cbxEn1_2.Margin.Bottom)
                cbxReverse1_2.Margin = New Thickness(cbxReverse1_2.Margin.Left, cbxReverse9_2.Margin.Top, cbxReverse1_2.Margin.Right, cbxReverse1_2.Margin.Bottom)
                imgL1_2.Margin = New Thickness(imgL1_2.Margin.Left, imgL9_2.Margin.Top, imgL1_2.Margin.Right, imgL1_2.Margin.Bottom)

                lbl9__2.Margin = New Thickness(lbl9__2.Margin.Left, lbl1Top, lbl9__2.Margin.Right, lbl9__2.Margin.Bottom)
                txtL9_2.Margin = New Thickness(txtL9_2.Margin.Left, txtL1Top, txtL9_2.Margin.Right, txtL9_2.Margin.Bottom)
                cmdMat9_2.Margin = New Thickness(cmdMat9_2.Margin.Left, cmdMat1Top, cmdMat9_2.Margin.Right, cmdMat9_2.Margin.Bottom)
                cmdMDB9_2.Margin = New Thickness(cmdMDB9_2.Margin.Left, cmdMDB1Top, cmdMDB9_2.Margin.Right, cmdMDB9_2.Margin.Bottom)
                cbxEn9_2.Margin = New Thickness(cbxEn9_2.Margin.Left, cbxEn1Top, cbxEn9_2.Margin.Right, cbxEn9_2.Margin.Bottom)
                cbxReverse9_2.Margin = New Thickness(cbxReverse9_2.Margin.Left, cbxReverse1Top, cbxReverse9_2.Margin.Right, cbxReverse9_2.Margin.Bottom)
                imgL9_2.Margin = New Thickness(imgL9_2.Margin.Left, imgL1Top, imgL9_2.Margin.Right, imgL9_2.Margin.Bottom)

                lbl1Top = lbl2.Margin.Top
                txtL1Top = txtL2.Margin.Top
                cmdMat1Top = cmdMat2.Margin.Top
                cmdMDB1Top = cmdMDB2.Margin.Top
                cbxEn1Top = cbxEn2.Margin.Top
                cbxReverse1Top = cbxReverse2.Margin.Top
                imgL1Top = imgL2.Margin.Top

                lbl2.Margin = New Thickness(lbl2.Margin.Left, lbl8.Margin.Top, lbl2.Margin.Right, lbl2.Margin.Bottom)
                txtL2.Margin = New Thickness(txtL2.Margin.Left, txtL8.Margin.Top, txtL2.Margin.Right, txtL2.Margin.Bottom)
                cmdMat2.Margin = New Thickness(cmdMat2.Margin.Left, cmdMat8.Margin.Top, cmdMat2.Margin.Right, cmdMat2.Margin.Bottom)
                cmdMDB2.Margin = New Thickness(cmdMDB2.Margin.Left, cmdMDB8.Margin.Top, cmdMDB2.Margin.Right, cmdMDB2.Margin.Bottom)
                cbxEn2.Margin = New Thickness(cbxEn2.Margin.Left, cbxEn8.Margin.Top, cbxEn2.Margin.Right, cbxEn2.Margin.Bottom)
                cbxReverse2.Margin = New Thickness(cbxReverse2.Margin.Left, cbxReverse8.Margin.Top, cbxReverse2.Margin.Right, cbxReverse2.Margin.Bottom)
                imgL2.Margin = New Thickness(imgL2.Margin.Left, imgL8.Margin.Top, imgL2.Margin.Right, imgL2.Margin.Bottom)

                lbl8.Margin = New Thickness(lbl8.Margin.Left, lbl1Top, lbl8.Margin.Right, lbl8.Margin.Bottom)
                txtL8.Margin = New Thickness(txtL8.Margin.Left, txtL1Top, txtL8.Margin.Right, txtL8.Margin.Bottom)
                cmdMat8.Margin = New Thickness(cmdMat8.Margin.Left, cmdMat1Top, cmdMat8.Margin.Right, cmdMat8.Margin.Bottom)
                cmdMDB8.Margin = New Thickness(cmdMDB8.Margin.Left, cmdMDB1Top, cmdMDB8.Margin.Right, cmdMDB8.Margin.Bottom)
                cbxEn8.Margin = New Thickness(cbxEn8.Margin.Left, cbxEn1Top, cbxEn8.Margin.Right, cbxEn8.Margin.Bottom)
                cbxReverse8.Margin = New Thickness(cbxReverse8.Margin.Left, cbxReverse1Top, cbxReverse8.Margin.Right, cbxReverse8.Margin.Bottom)
                imgL8.Margin = New Thickness(imgL8.Margin.Left, imgL1Top, imgL8.Margin.Right, imgL8.Margin.Bottom)

                lbl1Top = lbl2_2.Margin.Top
                txtL1Top = txtL2_2.Margin.Top
                cmdMat1Top = cmdMat2_2.Margin.Top
                cmdMDB1Top = cmdMDB2_2.Margin.Top
                cbxEn1Top = cbxEn2_2.Margin.Top
                cbxReverse1Top = cbxReverse2_2.Margin.Top
                imgL1Top = imgL2_2.Margin.Top

                lbl2_2.Margin = New Thickness(lbl2_2.Margin.Left, lbl8_2.Margin.Top, lbl2_2.Margin.Right, lbl2_2.Margin.Bottom)
                txtL2_2.Margin = New Thickness(txtL2_2.Margin.Left, txtL8_2.Margin.Top, txtL2_2.Margin.Right, txtL2_2.Margin.Bottom)
                cmdMat2_2.Margin = New Thickness(cmdMat2_2.Margin.Left, cmdMat8_2.Margin.Top, cmdMat2_2.Margin.Right, cmdMat2_2.Margin.Bottom)
                cmdMDB2_2.Margin = New Thickness(cmdMDB2_2.Margin.Left, cmdMDB8_2.Margin.Top, cmdMDB2_2.Margin.Right, cmdMDB2_2.Margin.Bottom)
                cbxEn2_2.Margin = New Thickness(cbxEn2_2.Margin.Left, cbxEn8_2.Margin.Top, cbxEn2_2.Margin.Right, cbxEn2_2.Margin.Bottom)
                cbxReverse2_2.Margin = New Thickness(cbxReverse2_2.Margin.Left, cbxReverse8_2.Margin.Top, cbxReverse2_2.Margin.Right, cbxReverse2_2.Margin.Bottom)
                imgL2_2.Margin = New Thickness(imgL2_2.Margin.Left, imgL8_2.Margin.Top, imgL2_2.Margin.Right, imgL2_2.Margin.Bottom)

                lbl8_2.Margin = New Thickness(lbl8_2.Margin.Left, lbl1Top, lbl8_2.Margin.Right, lbl8_2.Margin.Bottom)
                txtL8_2.Margin = New Thickness(txtL8_2.Margin.Left, txtL1Top, txtL8_2.Margin.Right, txtL8_2.Margin.Bottom)
                cmdMat8_2.Margin = New Thickness(cmdMat8_2.Margin.Left, cmdMat1Top, cmdMat8_2.Margin.Right, cmdMat8_2.Margin.Bottom)
                cmdMDB8_2.Margin = New Thickness(cmdMDB8_2.Margin.Left, cmdMDB1Top, cmdMDB8_2.Margin.Right, cmdMDB8_2.Margin.Bottom)
                cbxEn8_2.Margin = New Thickness(cbxEn8_2.Margin.Left, cbxEn1Top, cbxEn8_2.Margin.Right, cbxEn8_2.Margin.Bottom)
                cbxReverse8_2.Margin = New Thickness(cbxReverse8_2.Margin.Left, cbxReverse1Top, cbxReverse8_2.Margin.Right, cbxReverse8_2.Margin.Bottom)
                imgL8_2.Margin = New Thickness(imgL8_2.Margin.Left, imgL1Top, imgL8_2.Margin.Right, imgL8_2.Margin.Bottom)

                lbl1Top = lbl3.Margin.Top
                txtL1Top = txtL3.Margin.Top
                cmdMat1Top = cmdMat3.Margin.Top
                cmdMDB1Top = cmdMDB3.Margin.Top
                cbxEn1Top = cbxEn3.Margin.Top
                cbxReverse1Top = cbxReverse3.Margin.Top
                imgL1Top = imgL3.Margin.Top

                lbl3.Margin = New Thickness(lbl3.Margin.Left, lbl7.Margin.Top, lbl3.Margin.Right, lbl3.Margin.Bottom)
                txtL3.Margin = New Thickness(txtL3.Margin.Left, txtL7.Margin.Top, txtL3.Margin.Right, txtL3.Margin.Bottom)
                cmdMat3.Margin = New Thickness(cmdMat3.Margin.Left, cmdMat7.Margin.Top, cmdMat3.Margin.Right, cmdMat3.Margin.Bottom)
                cmdMDB3.Margin = New Thickness(cmdMDB3.Margin.Left, cmdMDB7.Margin.Top, cmdMDB3.Margin.Right, cmdMDB3.Margin.Bottom)
                cbxEn3.Margin = New Thickness(cbxEn3.Margin.Left, cbxEn7.Margin.Top, cbxEn3.Margin.Right, cbxEn3.Margin.Bottom)
                cbxReverse3.Margin = New Thickness(cbxReverse3.Margin.Left, cbxReverse7.Margin.Top, cbxReverse3.Margin.Right, cbxReverse3.Margin.Bottom)
                imgL3.Margin = New Thickness(imgL3.Margin.Left, imgL7.Margin.Top, imgL3.Margin.Right, imgL3.Margin.Bottom)

                lbl7.Margin = New Thickness(lbl7.Margin.Left, lbl1Top, lbl7.Margin.Right, lbl7.Margin.Bottom)
                txtL7.Margin = New Thickness(txtL7.Margin.Left, txtL1Top, txtL7.Margin.Right, txtL7.Margin.Bottom)
                cmdMat7.Margin = New Thickness(cmdMat7.Margin.Left, cmdMat1Top, cmdMat7.Margin.Right, cmdMat7.Margin.Bottom)
                cmdMDB7.Margin = New Thickness(cmdMDB7.Margin.Left, cmdMDB1Top, cmdMDB7.Margin.Right, cmdMDB7.Margin.Bottom)
                cbxEn7.Margin = New Thickness(cbxEn7.Margin.Left, cbxEn1Top, cbxEn7.Margin.Right, cbxEn7.Margin.Bottom)
                cbxReverse7.Margin = New Thickness(cbxReverse7.Margin.Left, cbxReverse1Top, cbxReverse7.Margin.Right, cbxReverse7.Margin.Bottom)
                imgL7.Margin = New Thickness(imgL7.Margin.Left, imgL1Top, imgL7.Margin.Right, imgL7.Margin.Bottom)

                lbl1Top = lbl3_2.Margin.Top
                txtL1Top = txtL3_2.Margin.Top
                cmdMat1Top = cmdMat3_2.Margin.Top
                cmdMDB1Top = cmdMDB3_2.Margin.Top
                cbxEn1Top = cbxEn3_2.Margin.Top
                cbxReverse1Top = cbxReverse3_2.Margin.Top
                imgL1Top = imgL3_2.Margin.Top

                lbl3_2.Margin = New Thickness(lbl3_2.Margin.Left, lbl7_2.Margin.Top, lbl3_2.Margin.Right, lbl3_2.Margin.Bottom)
                txtL3_2.Margin = New Thickness(txtL3_2.Margin.Left, txtL7_2.Margin.Top, txtL3_2.Margin.Right, txtL3_2.Margin.Bottom)
                cmdMat3_2.Margin = New Thickness(cmdMat3_2.Margin.Left, cmdMat7_2.Margin.Top, cmdMat3_2.Margin.Right, cmdMat3_2.Margin.Bottom)
                cmdMDB3_2.Margin = New Thickness(cmdMDB3_2.Margin.Left, cmdMDB7_2.Margin.Top, cmdMDB3_2.Margin.Right, cmdMDB3_2.Margin.Bottom)
                cbxEn3_2.Margin = New Thickness(cbxEn3_2.Margin.Left, cbxEn7_2.Margin.Top, cbxEn3_2.Margin.Right, cbxEn3_2.Margin.Bottom)
                cbxReverse3_2.Margin = New Thickness(cbxReverse3_2.Margin.Left, cbxReverse7_2.Margin.Top, cbxReverse3_2.Margin.Right, cbxReverse3_2.Margin.Bottom)
                imgL3_2.Margin = New Thickness(imgL3_2.Margin.Left, imgL7_2.Margin.Top, imgL3_2.Margin.Right, imgL3_2.Margin.Bottom)

                lbl7_2.Margin = New Thickness(lbl7_2.Margin.Left, lbl1Top, lbl7_2.Margin.Right, lbl7_2.Margin.Bottom)
                txtL7_2.Margin = New Thickness(txtL7_2.Margin.Left, txtL1Top, txtL7_2.Margin.Right, txtL7_2.Margin.Bottom)
                cmdMat7_2.Margin = New Thickness(cmdMat7_2.Margin.Left, cmdMat1Top, cmdMat7_2.Margin.Right, cmdMat7_2.Margin.Bottom)
                cmdMDB7_2.Margin = New Thickness(cmdMDB7_2.Margin.Left, cmdMDB1Top, cmdMDB7_2.Margin.Right, cmdMDB7_2.Margin.Bottom)
                cbxEn7_2.Margin = New Thickness(cbxEn7_2.Margin.Left, cbxEn1Top, cbxEn7_2.Margin.Right, cbxEn7_2.Margin.Bottom)
                cbxReverse7_2.Margin = New Thickness(cbxReverse7_2.Margin.Left, cbxReverse1Top, cbxReverse7_2.Margin.Right, cbxReverse7_2.Margin.Bottom)
                imgL7_2.Margin = New Thickness(imgL7_2.Margin.Left, imgL1Top, imgL7_2.Margin.Right, imgL7_2.Margin.Bottom)

                lbl1Top = lbl4.Margin.Top
                txtL1Top = txtL4.Margin.Top
                cmdMat1Top = cmdMat4.Margin.Top
                cmdMDB1Top = cmdMDB4.Margin.Top
                cbxEn1Top = cbxEn4.Margin.Top
                cbxReverse1Top = cbxReverse4.Margin.Top
                imgL1Top = imgL4.Margin.Top

                lbl4.Margin = New Thickness(lbl4.Margin.Left, lbl6.Margin.Top, lbl4.Margin.Right, lbl4.Margin.Bottom)
                txtL4.Margin = New Thickness(txtL4.Margin.Left, txtL6.Margin.Top, txtL4.Margin.Right, txtL4.Margin.Bottom)
                cmdMat4.Margin = New Thickness(cmdMat4.Margin.Left, cmdMat6.Margin.Top, cmdMat4.Margin.Right, cmdMat4.Margin.Bottom)
                cmdMDB4.Margin = New Thickness(cmdMDB4.Margin.Left, cmdMDB6.Margin.Top, cmdMDB4.Margin.Right, cmdMDB4.Margin.Bottom)
                cbxEn4.Margin = New Thickness(cbxEn4.Margin.Left, cbxEn6.Margin.Top, cbxEn4.Margin.Right, cbxEn4.Margin.Bottom)
                cbxReverse4.Margin = New Thickness(cbxReverse4.Margin.Left, cbxReverse6.Margin.Top, cbxReverse4.Margin.Right, cbxReverse4.Margin.Bottom)
                imgL4.Margin = New Thickness(imgL4.Margin.Left, imgL6.Margin.Top, imgL4.Margin.Right, imgL4.Margin.Bottom)

                lbl6.Margin = New Thickness(lbl6.Margin.Left, lbl1Top, lbl6.Margin.Right, lbl6.Margin.Bottom)
                txtL6.Margin = New Thickness(txtL6.Margin.Left, txtL1Top, txtL6.Margin.Right, txtL6.Margin.Bottom)
                cmdMat6.Margin = New Thickness(cmdMat6.Margin.Left, cmdMat1Top, cmdMat6.Margin.Right, cmdMat6.Margin.Bottom)
                cmdMDB6.Margin = New Thickness(cmdMDB6.Margin.Left, cmdMDB1Top, cmdMDB6.Margin.Right, cmdMDB6.Margin.Bottom)
                cbxEn6.Margin = New Thickness(cbxEn6.Margin.Left, cbxEn1Top, cbxEn6.Margin.Right, cbxEn6.Margin.Bottom)
                cbxReverse6.Margin = New Thickness(cbxReverse6.Margin.Left, cbxReverse1Top, cbxReverse6.Margin.Right, cbxReverse6.Margin.Bottom)
                imgL6.Margin = New Thickness(imgL6.Margin.Left, imgL1Top, imgL6.Margin.Right, imgL6.Margin.Bottom)

                lbl1Top = lbl4_2.Margin.Top
                txtL1Top = txtL4_2.Margin.Top
                cmdMat1Top = cmdMat4_2.Margin.Top
                cmdMDB1Top = cmdMDB4_2.Margin.Top
                cbxEn1Top = cbxEn4_2.Margin.Top
                cbxReverse1Top = cbxReverse4_2.Margin.Top
                imgL1Top = imgL4_2.Margin.Top

                lbl4_2.Margin = New Thickness(lbl4_2.Margin.Left, lbl6_2.Margin.Top, lbl4_2.Margin.Right, lbl4_2.Margin.Bottom)
                txtL4_2.Margin = New Thickness(txtL4_2.Margin.Left, txtL6_2.Margin.Top, txtL4_2.Margin.Right, txtL4_2.Margin.Bottom)
                cmdMat4_2.Margin = New Thickness(cmdMat4_2.Margin.Left, cmdMat6_2.Margin.Top, cmdMat4_2.Margin.Right, cmdMat4_2.Margin.Bottom)
                cmdMDB4_2.Margin = New Thickness(cmdMDB4_2.Margin.Left, cmdMDB6_2.Margin.Top, cmdMDB4_2.Margin.Right, cmdMDB4_2.Margin.Bottom)
                cbxEn4_2.Margin = New Thickness(cbxEn4_2.Margin.Left, cbxEn6_2.Margin.Top, cbxEn4_2.Margin.Right, cbxEn4_2.Margin.Bottom)
                cbxReverse4_2.Margin = New Thickness(cbxReverse4_2.Margin.Left, cbxReverse6_2.Margin.Top, cbxReverse4_2.Margin.Right, cbxReverse4_2.Margin.Bottom)
                imgL4_2.Margin = New Thickness(imgL4_2.Margin.Left, imgL6_2.Margin.Top, imgL4_2.Margin.Right, imgL4_2.Margin.Bottom)

                lbl6_2.Margin = New Thickness(lbl6_2.Margin.Left, lbl1Top, lbl6_2.Margin.Right, lbl6_2.Margin.Bottom)
                txtL6_2.Margin = New Thickness(txtL6_2.Margin.Left, txtL1Top, txtL6_2.Margin.Right, txtL6_2.Margin.Bottom)
                cmdMat6_2.Margin = New Thickness(cmdMat6_2.Margin.Left, cmdMat1Top, cmdMat6_2.Margin.Right, cmdMat6_2.Margin.Bottom)
                cmdMDB6_2.Margin = New Thickness(cmdMDB6_2.Margin.Left, cmdMDB1Top, cmdMDB6_2.Margin.Right, cmdMDB6_2.Margin.Bottom)
                cbxEn6_2.Margin = New Thickness(cbxEn6_2.Margin.Left, cbxEn1Top, cbxEn6_2.Margin.Right, cbxEn6_2.Margin.Bottom)
                cbxReverse6_2.Margin = New Thickness(cbxReverse6_2.Margin.Left, cbxReverse1Top, cbxReverse6_2.Margin.Right, cbxReverse6_2.Margin.Bottom)
                imgL6_2.Margin = New Thickness(imgL6_2.Margin.Left, imgL1Top, imgL6_2.Margin.Right, imgL6_2.Margin.Bottom)

            End If

            ' Runs after the optional row swap, so it sees the final layout.
            MatDimension()

            If Not VSettings.Pos = "LifeSaver" Then
                cmdLifeSaver.Visibility = Visibility.Collapsed
            End If

            If VSettings.ImportDaBarQRCodeParlante = False Then
                cmdReader.Visibility = Visibility.Collapsed
            End If

            ' Without a loader the vacuum button is hidden and the automatic cycle flag file is
            ' deleted, so a stale flag has no effect.
            If Not Machine.Caricatore Then
                cmdVuoto.Visibility = Windows.Visibility.Hidden
                IO.File.Delete(PathSettings & "\CicloAuto.flg")
            End If

            ' The hot folder is polled only when a folder is configured. The interval is
            ' 10,000,000 ticks of 100 ns, that is one second per CheckHotFolder call.
            If VSettings.HotFolder.Trim <> "" Then
                tmrHotFolder.Interval = New TimeSpan(10000000)
                AddHandler tmrHotFolder.Tick, AddressOf CheckHotFolder
                tmrHotFolder.Start()
            End If

            jj += 1

            ' With a saved preset file, the preset is read and then reconciled with the current
            ' machine. Machine.FixedTool is a semicolon list paired by index with FixedToolsHead,
            ' and the loop runs over the head list.
            If IO.File.Exists(My.Application.Info.DirectoryPath & "\machinepreset.xml") Then

                MachinePreset = HeadsConfig.ReadXML()

                If Machine.FixedTool <> "NOTOOL" Then
                    For k As Integer = 0 To Machine.FixedToolsHead.Count - 1
                        Dim tool As String = Machine.FixedTool.Split(";")(k)

                        ' A fixed head with no saved configuration is skipped. One that holds a
                        ' different tool has its entry replaced by a fixed ("F") entry built from
                        ' the tool's data. HeadOff and BladeOff become an offset of -1000, and
                        ' otherwise 0.
                        Dim conf As HeadConfig = MachinePreset.ConfigurazioneTesta(Machine.FixedToolsHead(k), True)
                        If conf Is Nothing Then Continue For
                        If conf.ToolCode <> tool Then
                            conf = MachinePreset.HeadsConfiguration.Find(Function(t) t.HeadNumber = Machine.FixedToolsHead(k))
                            MachinePreset.HeadsConfiguration.Remove(conf)
                            MachinePreset.HeadsConfiguration.Add(New HeadConfig(Machine.FixedToolsHead(k), "F", GetToolByCode(tool).ToolColor, tool, ToolCodeBase(tool), Utility.GetAccessoryCodeByToolCode(tool), GetToolByCode(tool).ToolDescription, IIf(GetToolByCode(tool).HeadOff, -1000, 0), IIf(GetToolByCode(tool).BladeOff, -1000, 0), False, False))
                        End If
                    Next
                End If

                ' Entries whose tool is disabled are gathered first and removed after the loop,
                ' because removing items from a List inside For Each over it raises an exception.
                Dim listDel As New List(Of HeadConfig)
                For Each mpc As HeadConfig In MachinePreset.HeadsConfiguration
                    If Not GetToolByCode(mpc.ToolCode).Enabled Then listDel.Add(mpc)
                Next

                For Each mpc As HeadConfig In listDel
                    MachinePreset.HeadsConfiguration.Remove(mpc)
                Next

                listDel.Clear()

                ' Head numbers are 1-based, so head n is checked against Tool_Head(n - 1). OrElse
                ' tests the head count first, so a head beyond ToolHolders is dropped without
                ' indexing past the array. Example: with 4 holders, a head 5 entry is removed, and
                ' a head 2 entry stays only if Tool_Head(1) contains its base tool code.
                For Each mpc As HeadConfig In MachinePreset.HeadsConfiguration
                    If mpc.HeadNumber > Machine.ToolHolders OrElse Not Machine.Tool_Head(mpc.HeadNumber - 1).Contains(ToolCodeBase(mpc.ToolCode)) Then listDel.Add(mpc)
                Next

                For Each mpc As HeadConfig In listDel
                    MachinePreset.HeadsConfiguration.Remove(mpc)
                Next

            Else
                ' Without a preset file, fixed tools build a new preset of "F" entries. Here the
                ' loop follows the tool list, each tool being placed on the head with the same
                ' index. This preset is kept in memory and not written to disk.
                If Machine.FixedTool <> "NOTOOL" Then
                    MachinePreset = New HeadsConfig()
                    For k As Integer = 0 To Machine.FixedTool.Split(";").Count - 1
                        Dim tool As String = Machine.FixedTool.Split(";")(k)
                        MachinePreset.HeadsConfiguration.Add(New HeadConfig(Machine.FixedToolsHead(k), "F", GetToolByCode(tool).ToolColor, tool, ToolCodeBase(tool), Utility.GetAccessoryCodeByToolCode(tool), GetToolByCode(tool).ToolDescription, IIf(GetToolByCode(tool).HeadOff, -1000, 0), IIf(GetToolByCode(tool).BladeOff, -1000, 0), False))
                    Next
                ElseIf IO.File.Exists(My.Application.Info.DirectoryPath & "\exFixedTool.dat") Then
                    ' Otherwise exFixedTool.dat, if present, has the form "tools/heads" with
                    ' semicolon lists matched by position. Example: "T1;T2/1;3" puts T1 on head 1
                    ' and T2 on head 3. These entries are marked "P". The file is deleted after
                    ' use and the new preset is saved with WriteXML.
                    Dim exFixedTools() As String = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\exFixedTool.dat").Split("/")
                    MachinePreset = New HeadsConfig()
                    For k As Integer = 0 To exFixedTools(0).Split(";").Count - 1
                        Dim tool As String = exFixedTools(0).Split(";")(k)
                        MachinePreset.HeadsConfiguration.Add(New HeadConfig(exFixedTools(1).Split(";")(k), "P", GetToolByCode(tool).ToolColor, tool, ToolCodeBase(tool), Utility.GetAccessoryCodeByToolCode(tool), GetToolByCode(tool).ToolDescription, IIf(GetToolByCode(tool).HeadOff, -1000, 0), IIf(GetToolByCode(tool).BladeOff, -1000, 0), False))
                    Next
                    IO.File.Delete(My.Application.Info.DirectoryPath & "\exFixedTool.dat")

                    MachinePreset.WriteXML()
                End If
            End If


            jj += 1

            ' The preset buttons are coloured only after MachinePreset has reached its final state
            ' above.
            cmdPresetColor()

            jj += 1
            ' The named pipe server runs in CreateNamedPipeServer on a background thread, so it
            ' does not block the UI. The worker is kept in the _backgroundWorker field, and
            ' DoWorkCompleted runs when the server routine returns.
            _backgroundWorker = New System.ComponentModel.BackgroundWorker
            AddHandler _backgroundWorker.DoWork, AddressOf CreateNamedPipeServer
            AddHandler _backgroundWorker.RunWorkerCompleted, AddressOf DoWorkCompleted
            _backgroundWorker.RunWorkerAsync()

        Catch ex As Exception
            ' Shows the stage counter, the message and the part of the stack trace after its last
            ' backslash, which is the file name and position. Mid is 1-based, so LastIndexOf + 2
            ' starts just after the backslash. If there is no backslash, the index is -1 and Mid
            ' starts at 1, so the whole trace is shown.
            MsgBox(jj & " - " & ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2))

        End Try
    End Sub

End Class
