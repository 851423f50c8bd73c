' Prepares the main window when it loads, in a fixed order: InizializeVariables sets PathSettings
' and the settings objects, then tools, environment, theme and language are loaded, and timers and
' background workers are started. Most later steps read files under PathSettings or use VSettings
' and ICSetting, so InizializeVariables must run first. CaricaTema replaces the application's
' merged resource dictionaries with a single theme file. InitalizeAmbient sets up measurement
' units, default material sizes, the passepartout canvas and the selection options. The two wheel
' handlers share one zoom step.
Imports System.Windows.Threading
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Forms.Screen
Imports System.IO
Imports VStudioClass
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL.Passepartout
Imports VStudioWDLL.FunzioniESub
Imports System.Windows
Imports System.Xml
Imports System.Windows.Markup
Imports System.ComponentModel
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits Window

#Region " New "

    ''' <summary>
    ''' Runs the startup sequence once per load. ListaTool, LoadDetTool and InitalizeAmbient depend
    ''' on the PathSettings, VSettings and ICSetting values assigned by InizializeVariables.
    ''' </summary>
    Private Sub Selnovel_Designer_Suite_Loaded_1(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim tmpOC As MachineModel

        InizializeVariables()
        ListaTool = VStudioClass.Tools.LoadToolsFromFile(VStudioWDLL.LavorazioneShared.PathSettings & "\settings\tools.xml", False)
        LoadDetTool()
        InitalizeAmbient()
        ' tmrResize is created in InizializeVariables and is stopped here before the interface is
        ' first updated.
        tmrResize.Stop()
        SetBorder()
        AggiornaInterfaccia()

        ImpostaLingua(Me, Title)

        CaricaTema()

        AggiornaInterfaccia()

        cboL1.SelectedIndex = -1
        frmImg = Me
        ' File.Delete raises no error when the flag file is absent, so this clears any auto-cycle
        ' flag left over from an earlier run.
        File.Delete(PathSettings & "\CicloAuto.flg")

        'Creazione Timer
        tmrCorcini.Interval = New TimeSpan(1000000)
        ' The Interval set above is 1,000,000 ticks of 100 ns each, which is 100 ms.
        AddHandler tmrCorcini.Tick, AddressOf TimerCrociniTick
        ' 100,000 ticks is 10 ms. tmrPompaOff gets only a Tick handler here, with no interval.
        tmrFrecce.Interval = New TimeSpan(100000)
        AddHandler tmrFrecce.Tick, AddressOf TimerFrecceTick
        AddHandler tmrPompaOff.Tick, AddressOf SpengiPompa

        'inizializzo le dimensioni iniziali
        tmpOC = New MachineModel(True)

        ' Writes under the application directory, not PathSettings, so in debug mode this file
        ' goes to a different folder from the settings.
        IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\cam\Rotated.ini", tmpOC.GradiRotazioneCamera)

        ' Reads the crop mark settings first; the NostriCrocini check below then runs on those
        ' values.
        LeggiSettingCrocini(PathSettings & "\settings\CropMark.xml")
        If NostriCrocini Then
            cmdStartCutScript.IsEnabled = False
        End If

        lblMatThickness.Content = Format(0, VSettings.FormatString)
        ' Keeps the shot size from CRSettings as it stands at load time.
        InquadraturaOriginale = New Size(CRSettings.MMShotX, CRSettings.MMShotY)
        'acquisisco il form attuale
        frmI = Me
        'Se è in modalità debug apre i pulsanti di test
        If Debugger.IsAttached Or File.Exists(My.Application.Info.DirectoryPath & "\dbgButton.txt") Then
            Button2.Visibility = Windows.Visibility.Visible
            ButtonTest.Visibility = Windows.Visibility.Visible
        Else
            Button2.Visibility = Windows.Visibility.Hidden
            ButtonTest.Visibility = Windows.Visibility.Hidden
        End If
        'nascondere bottone auto se non c'è carico barre
        If tmpOC.Caricatore Then
            cmdAuto.Visibility = Windows.Visibility.Visible
            cmdPausaCiclo.Visibility = Windows.Visibility.Visible
            cmdTerminaCiclo.Visibility = Windows.Visibility.Visible
            cboAutoMode.Visibility = Windows.Visibility.Visible
            chkDualSheet.Visibility = Windows.Visibility.Visible
            'caricolista cicloauto
            Try
                ' Any exception while reading cicloauto.dat, including a missing file, is caught
                ' below and gives an empty list, so the grid still gets an item source.
                lstCicloAutomatico = CicloAutomatico.ReadFromFile(PathSettings & "\cicloauto.dat")
            Catch ex As Exception
                lstCicloAutomatico = New List(Of CicloAutomatico)
            End Try
            dgrdLstLav.ItemsSource = lstCicloAutomatico
        Else
            cmdAuto.Visibility = Windows.Visibility.Hidden
            cmdPausaCiclo.Visibility = Windows.Visibility.Hidden
            cmdTerminaCiclo.Visibility = Windows.Visibility.Hidden
            cboAutoMode.Visibility = Windows.Visibility.Hidden
            chkDualSheet.Visibility = Windows.Visibility.Hidden
            ' Without a loader the list tab is collapsed and the next tab, index 1, is selected
            ' instead.
            tabItemLstLAv.Visibility = Windows.Visibility.Collapsed
            TabControl1.SelectedIndex = 1
        End If

        ' A camera light value of exactly -100 disables the flash button; any other value leaves
        ' it enabled.
        If tmpOC.LUCE_TELECAMERA = -100 Then
            cmdFlash.IsEnabled = False
        End If
        dorvoNix.beldenoISOClass.InitCnc()

        ' Both named pipe servers run on worker threads so the UI thread is not blocked. Each
        ' worker has its own completion handler.
        bw = New BackgroundWorker
        AddHandler bw.DoWork, AddressOf CreateNamedPipeServer
        AddHandler bw.RunWorkerCompleted, AddressOf DoWorkCompleted
        bw.RunWorkerAsync()
        bwCam = New BackgroundWorker
        AddHandler bwCam.DoWork, AddressOf CreateNamedPipeServerCAM
        AddHandler bwCam.RunWorkerCompleted, AddressOf DoWorkCompletedCam
        bwCam.RunWorkerAsync()

    End Sub


    ''' <summary>
    ''' Late-bound on sender: after each dropdown closes, the box clears its selection and shows the
    ''' localized prompt text again, so it never stays on a chosen item.
    ''' </summary>
    Private Sub cboSelectCutType_DropDownClosed(sender As System.Object, e As System.EventArgs)
        sender.selectedindex = -1
        sender.text = SharedLingua.MLingua(12, "seleziona")

    End Sub

    ''' <summary>
    ''' LayoutUpdated fires on every layout pass. The proprietàtoDo1 flag limits the language pass
    ''' to runs while the first properties tab is selected, until one run succeeds.
    ''' </summary>
    Private Sub tabitemProp_LayoutUpdated(sender As Object, e As EventArgs) Handles tabitemProp.LayoutUpdated
        'chiamo procedura per modificare la  lingua all'interno di questa TabControlProprieta
        If proprietàtoDo1 = True And TabControlProprieta.SelectedIndex = 0 Then
            Try

                ' linguaOk is reset before the call, so the flag is cleared only when this run
                ' reports success. A failed or throwing run is retried on the next layout pass.
                linguaOk = False
                ImpostaLingua(TabControlProprieta, Me.Title)
                'aggionro variabile
                If linguaOk = True Then
                    proprietàtoDo1 = False
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub Grid1_Loaded(sender As Object, e As RoutedEventArgs) Handles Grid1.Loaded
        ImpostaLingua(TabControlProprieta, Me.Title)
    End Sub


    ''' <summary>
    ''' The comparison uses the upper-cased ColorTheme, so it ignores case. An unknown theme name
    ''' matches no case, which keeps the current dictionaries and zoom button colors.
    ''' </summary>
    Private Sub CaricaTema()
        'carica il tema
        Select Case VSettings.ColorTheme.ToUpper
            Case "GREEN"
                'carica il tema dello stile
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uriSource As New Uri("./DiscoveryGreen.Xaml", UriKind.RelativeOrAbsolute)
                Dim dictTemp As New ResourceDictionary
                dictTemp.Source = uriSource
                Application.Current.Resources.MergedDictionaries.Add(dictTemp)

                ' The three zoom buttons get their foreground set in code, outside the theme
                ' dictionary.
                cmdZoomM.Foreground = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
                cmdZoomP.Foreground = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
                cmdZoom.Foreground = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
            Case "RED"
                'carica il tema dello stile
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uriSource As New Uri("./DiscoveryRed.Xaml", UriKind.RelativeOrAbsolute)
                Dim dictTemp As New ResourceDictionary
                dictTemp.Source = uriSource
                Application.Current.Resources.MergedDictionaries.Add(dictTemp)

                cmdZoomM.Foreground = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
                cmdZoomP.Foreground = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
                cmdZoom.Foreground = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
            Case "WHITE"
                'carica il tema dello stile
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uriSource As New Uri("./DiscoveryWhite.Xaml", UriKind.RelativeOrAbsolute)
                Dim dictTemp As New ResourceDictionary
                dictTemp.Source = uriSource
                Application.Current.Resources.MergedDictionaries.Add(dictTemp)

                cmdZoomM.Foreground = New SolidColorBrush(Colors.White)
                cmdZoomP.Foreground = New SolidColorBrush(Colors.White)
                cmdZoom.Foreground = New SolidColorBrush(Colors.White)
            Case "BLUE"
                'carica il tema dello stile
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uriSource As New Uri("./DiscoveryBlue.Xaml", UriKind.RelativeOrAbsolute)
                Dim dictTemp As New ResourceDictionary
                dictTemp.Source = uriSource
                Application.Current.Resources.MergedDictionaries.Add(dictTemp)

                cmdZoomM.Foreground = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
                cmdZoomP.Foreground = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
                cmdZoom.Foreground = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
            Case "YELLOW"
                'carica il tema dello stile
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uriSource As New Uri("./DiscoveryYellow.Xaml", UriKind.RelativeOrAbsolute)
                Dim dictTemp As New ResourceDictionary
                dictTemp.Source = uriSource
                Application.Current.Resources.MergedDictionaries.Add(dictTemp)

                cmdZoomM.Foreground = New SolidColorBrush(Hex2RGB("#FFE0B509"))
                cmdZoomP.Foreground = New SolidColorBrush(Hex2RGB("#FFE0B509"))
                cmdZoom.Foreground = New SolidColorBrush(Hex2RGB("#FFE0B509"))
        End Select
    End Sub

    Private Sub InizializeVariables()
        ' With a debugger attached, settings come from a folder three levels above the executable.
        ' For example, C:\p\src\bin\Debug becomes C:\p\VirtualApplicationPath.
        If System.Diagnostics.Debugger.IsAttached Then
            PathSettings = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            PathSettings = PathSettings & "\VirtualApplicationPath"
        Else
            PathSettings = My.Application.Info.DirectoryPath
        End If

        ' End stops the process at once if the file structure check fails, before any settings
        ' file is opened.
        If BackupFiles.CheckFilesStructure(PathSettings) = False Then
            End
        End If


        VSettings = New Setting(PathSettings & "\settings\settings.xml")
        ICSetting = New ICSettings(PathSettings & "\settings\ICsettings.xml")
        tmrResize = New DispatcherTimer
        ' Sets a 500 ms tick for the resize timer. Loaded stops this timer straight after setup.
        tmrResize.Interval = TimeSpan.FromMilliseconds(500)
        AddHandler tmrResize.Tick, AddressOf timerTick
    End Sub

    ''' <summary>
    ''' inzializza l'ambinete delirante, dimensione default delle quote misure ecc!!
    ''' </summary>
    Private Sub InitalizeAmbient()
        Dim tmpDefMats As List(Of DefaultSizes)

        'imposto il formato
        MyTextBox.UserControl1.UM = VSettings.UM
        ' The unit and step are set on the shared UserControl1 and PowerTextBox members before any
        ' measurement is formatted.
        MyTextBox.UserControl1.UMIncrement = VSettings.UpDownIncrement

        'Imposta quote su power textbox
        MyTextBox.PowerTextBox.UM = VSettings.UM
        'Pulisco eventuale matrix dai falsi valori
        VSettings.DynamicOutside = False

        'controllo se abilitato il taglio locale altrimenti 
        'lo escludo
        If ICSetting.EnableLocalCutting = False Then
            cmdCutDir.Visibility = Windows.Visibility.Collapsed
        End If

        'inizializzo le dimensioni iniziali
        If lblMatWValue.Content = "Label" Then
            ' Applies only while the label still shows its designer text "Label": both sizes start
            ' at 300 mm, converted with ConvertUM and shown in the settings format.
            lblMatWValue.Content = Format(FunzioniGeneriche.ConvertUM("mm", 300), VSettings.FormatString)
            lblMatHValue.Content = Format(FunzioniGeneriche.ConvertUM("mm", 300), VSettings.FormatString)

        End If
        Try
            tmpDefMats = New List(Of DefaultSizes)
            ' Keeps MatSizes entries whose IsDefault element is true. Val reads the leading number
            ' of each size, so a non-numeric size becomes 0.
            tmpDefMats = (From mats In XDocument.Load(PathSettings & "\DefaultMats.xml").Descendants("MatSizes")
                          Where mats.Element("IsDefault")
                          Select New DefaultSizes With {.Description = mats.Element("Description").Value, .SizeX = Val(mats.Element("SizeX").Value),
                                                        .SizeY = Val(mats.Element("SizeY").Value), .Um = mats.Element("Um").Value, .IsDefault = mats.Element("IsDefault").Value}).ToList

            For Each tmpmat In tmpDefMats
                ' Each size is converted with ConvertUM using that entry's own Um value.
                tmpmat.SizeX = FunzioniGeneriche.ConvertUM(tmpmat.Um, tmpmat.SizeX)
                tmpmat.SizeY = FunzioniGeneriche.ConvertUM(tmpmat.Um, tmpmat.SizeY)
            Next

            ' Only the first default entry is used. If the list is empty, Item(0) throws, the
            ' catch swallows the error, and the 300 mm values stay.
            lblMatWValue.Content = tmpDefMats.Item(0).SizeX
            lblMatHValue.Content = tmpDefMats.Item(0).SizeY

        Catch ex As Exception
        End Try
        ' CalcolaCanvasSize runs before the passepartout is built from the label sizes and
        ' attached to CanvasPP.
        CalcolaCanvasSize()

        MyPassP = New WPassepartout(lblMatWValue.Content, lblMatHValue.Content)
        MyPassP.MyCanvas = CanvasPP
        MyPassP.isBox = True

        'imposto valori di precisionenmento della selezione e multiselezione
        chkPrecisionSelection.IsChecked = ICSetting.SelectionWithClick
        ' Precision S, M or L picks the matching radio button and click icon. Any other value
        ' leaves all three radio buttons as they are.
        Select Case ICSetting.Precision.ToUpper
            Case "S"
                rdbSmall.IsChecked = True
                Dim uriSource As New Uri("immagini\click3.ico", UriKind.Relative)
                imgSingleClick.Source = New BitmapImage(uriSource)
            Case "M"
                rdbMedium.IsChecked = True
                Dim uriSource As New Uri("immagini\click2.ico", UriKind.Relative)
                imgSingleClick.Source = New BitmapImage(uriSource)
            Case "L"
                Dim uriSource As New Uri("immagini\click1.ico", UriKind.Relative)
                imgSingleClick.Source = New BitmapImage(uriSource)
                rdbLarge.IsChecked = True

        End Select


        'imposto valori di multi selezione
        If ICSetting.ContainsOIntersect = "I" Then
            rdbIntersect.IsChecked = True
            Dim uriSource As New Uri("immagini\intersect.ico", UriKind.Relative)
            imgContainsInt.Source = New BitmapImage(uriSource)
        Else
            rdbContains.IsChecked = True
            Dim uriSource As New Uri("immagini\contains.ico", UriKind.Relative)
            imgContainsInt.Source = New BitmapImage(uriSource)
        End If
        ' When selection by click is on, the multi-selection group and the contains/intersect
        ' button are disabled.
        If chkPrecisionSelection.IsChecked Then
            grpMultipeSelection.IsEnabled = False
            cmdContainsInt.IsEnabled = False
        Else
            grpMultipeSelection.IsEnabled = True
            cmdContainsInt.IsEnabled = True
        End If

        ' Loads the message texts from the CSV for the language in VSettings.Language.
        SharedLingua.riempiTabLinguaMessaggi(PathSettings & "\lang\" & VSettings.Language & "\langImageCutMess.csv")
    End Sub

    Private Sub sldZoom_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles sldZoom.MouseWheel
        ' A standard wheel notch has a Delta of 120, so each notch moves the zoom by 0.12.
        ' Scrolling down, with a negative Delta, zooms out.
        sldZoom.Value += e.Delta / 1000
    End Sub

    Private Sub canvaspp_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles CanvasPP.MouseWheel
        ' Uses the same step as the slider, so scrolling over the canvas zooms exactly as
        ' scrolling over the slider does.
        sldZoom.Value += e.Delta / 1000
    End Sub

#End Region

#Region " Designer "

#End Region

End Class
