' Part of the main editing window: it holds the window's selection, clipboard, undo and resize
' state, and runs startup and activation. On Loaded it stops if another copy of the process is
' running, then resolves the settings folder (InizializeVariables) before anything reads files
' from it, loads the tools, and applies the default mat, borders, selection options, language and
' colour theme (InitalizeAmbient, CaricaTema). On every activation it looks for hand-off files in
' the settings or program folder: a settings-changed marker that triggers a reload, an argument
' file naming a drawing to open, and a fixed PLT file to import. Mouse-wheel handlers on the
' canvas and on the slider both drive the same zoom value.
Imports System
Imports Microsoft.Win32
Imports System.IO
Imports System.Xml
Imports System.Threading
Imports System.Printing
Imports System.Windows.Annotations
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.ComponentModel

Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Xml.Serialization



Partial Public Class MainWindow
    Inherits System.Windows.Window


    Private PelForArray As New PassElement 'passepartout di prova per l'array




#Region "Variabili a Livello di Finestra"
    Dim ListOfGuideLines As New List(Of String)
    Private CreateGroupForMultipleSelect As Boolean = False
    Private ScatenaSelectionChangedComboBox As Boolean = True
    Dim selectedElement As New System.Windows.UIElement 'Memorizza l'ultimo elemento selezionato
    Private SelectedPassElements As New List(Of PassElement) 'Passepartout per usata per memorizzare la lista degli elementi selezionati
    Dim selected As Boolean = False
    Dim GestitoMouseDownd As Boolean = False
    Dim CopiedPassElements As New List(Of PassElement) 'lista di passelement per copiare e incollare 
    Dim GroupsToPaste As New List(Of Integer) 'lista di gruppi da incollare (è necessaria per controllare che sposti insieme tutti gli elementi

    Private tmrResize As New DispatcherTimer() 'timer usato per verificare che il ridimensionamento sia stato completato per ridisegnare gli elementi dell'interfaccia
#End Region
#Region "Variabili a Livello di Module"

    Dim ListForUndoRedo As New List(Of Passepartout) 'usata x undo e redo
    Dim MaxUndoRedo As Integer = 50 'numero max di undo salvabile
    Dim ActualUndoStep As Integer = -1000 'secondo me non serve più. 
    Dim AfterUndo As Boolean = False 'indica se si è fatto precedentemente un undo annullabile con redo
    Dim AfterRedo As Boolean = False 'indica se si è appena fatto un redo non annullabile con undo
    Private ListaDetTool As New List(Of VStudioClass.ToolsDetail)
    Dim menuAttivo As Boolean = True

    ''' <summary>
    ''' Plain pass-through to _listaDistanze with no checks, so Nothing can be stored and read back
    ''' unchanged.
    ''' </summary>
    Private Property listaDistanze As List(Of Double)
        Get
            Return _listaDistanze
        End Get
        Set(ByVal value As List(Of Double))
            _listaDistanze = value
        End Set
    End Property


    Private Sub Metodo(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Commands routed to this handler are enabled only while menuAttivo is True; WPF reads it
    ''' again only when it re-queries command state, so changing the field takes effect at the next
    ''' re-query.
    ''' </summary>
    Private Sub CanExecuteMetodo(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Posso eseguire il metodo se menuAttivo = True..
        e.CanExecute = menuAttivo
    End Sub

    Dim strumentitoDo1 As Boolean = True
    Dim strumentitoDo2 As Boolean = True
    Dim strumentitoDo3 As Boolean = True
    Dim strumentitoDo4 As Boolean = True

    ''' <summary>
    ''' proprietàtoDo1 is a one-shot flag: tabitemProp_LayoutUpdated keeps retrying the translation
    ''' of the properties tab while it is True and clears it after the first success.
    ''' </summary>
    Dim proprietàtoDo1 As Boolean = True
    Dim proprietàtoDo2 As Boolean = True
    Dim proprietàtoDo3 As Boolean = True
    Dim proprietàtoDo4 As Boolean = True


    Dim ClickatoNelVuoto As Boolean = False

    Dim selrec As New Rectangle
    Dim startpoint As New Point
    Dim DisegnatoRettangolo As Boolean = False
    Dim pos As Boolean = False
    Dim pt As New Point

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Eventi della Finestra"

    ''' <summary>
    ''' Activated fires every time the window gains focus, so each check below looks for a file and
    ''' deletes or moves it, making each hand-off run once.
    ''' </summary>
    Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        DoEvents(Me.Dispatcher)
        ' The marker is deleted before reloading so a second activation does not reload again
        ' unless the marker is written anew.
        If File.Exists(VariabiliGlobali.PathSettings & "\SettingChanged.ok") Then
            File.Delete(VariabiliGlobali.PathSettings & "\SettingChanged.ok")
            ' The 13 tool assignments are copied out of the current EBSetting, EBSetting is
            ' rebuilt from EBsettings.xml, and the copies are written back, so tool choices made
            ' in this session survive while every other EB setting comes from disk.
            Dim savedTools As VStudioClass.EBSettings
            VariabiliGlobali.VSettings = New VStudioClass.Setting(VariabiliGlobali.PathSettings & "\settings\settings.xml")
            savedTools = New VStudioClass.EBSettings()
            savedTools.BevelCutTool = VariabiliGlobali.EBSetting.BevelCutTool
            savedTools.CreasingTool = VariabiliGlobali.EBSetting.CreasingTool
            savedTools.CutTool = VariabiliGlobali.EBSetting.CutTool
            savedTools.DebossingTool = VariabiliGlobali.EBSetting.DebossingTool
            savedTools.DecorTool = VariabiliGlobali.EBSetting.DecorTool
            savedTools.DropTool = VariabiliGlobali.EBSetting.DropTool
            savedTools.HalfCutTool = VariabiliGlobali.EBSetting.HalfCutTool
            savedTools.InnerCutTool = VariabiliGlobali.EBSetting.InnerCutTool
            savedTools.KissCutTool = VariabiliGlobali.EBSetting.KissCutTool
            savedTools.OscillatingCutTool = VariabiliGlobali.EBSetting.OscillatingCutTool
            savedTools.PerforatingCutTool = VariabiliGlobali.EBSetting.PerforatingCutTool
            savedTools.ReverseCutTool = VariabiliGlobali.EBSetting.ReverseCutTool
            savedTools.VCutTool = VariabiliGlobali.EBSetting.VCutTool
            VariabiliGlobali.EBSetting = New VStudioClass.EBSettings(VariabiliGlobali.PathSettings & "\settings\EBsettings.xml")
            VariabiliGlobali.EBSetting.BevelCutTool = savedTools.BevelCutTool
            VariabiliGlobali.EBSetting.CreasingTool = savedTools.CreasingTool
            VariabiliGlobali.EBSetting.CutTool = savedTools.CutTool
            VariabiliGlobali.EBSetting.DebossingTool = savedTools.DebossingTool
            VariabiliGlobali.EBSetting.DecorTool = savedTools.DecorTool
            VariabiliGlobali.EBSetting.DropTool = savedTools.DropTool
            VariabiliGlobali.EBSetting.HalfCutTool = savedTools.HalfCutTool
            VariabiliGlobali.EBSetting.InnerCutTool = savedTools.InnerCutTool
            VariabiliGlobali.EBSetting.KissCutTool = savedTools.KissCutTool
            VariabiliGlobali.EBSetting.OscillatingCutTool = savedTools.OscillatingCutTool
            VariabiliGlobali.EBSetting.PerforatingCutTool = savedTools.PerforatingCutTool
            VariabiliGlobali.EBSetting.ReverseCutTool = savedTools.ReverseCutTool
            VariabiliGlobali.EBSetting.VCutTool = savedTools.VCutTool
            VariabiliGlobali.ListaTool = VStudioClass.Tools.LoadToolsFromFile(VariabiliGlobali.PathSettings & "\settings\tools.xml", False)
        End If

        ' The file is read and then deleted at once; its second line (index 1) is taken as the
        ' path of the drawing to open.
        If File.Exists(My.Application.Info.DirectoryPath & "\commandlineargsIMG.dat") Then
            Dim argLines() As String = File.ReadAllLines(My.Application.Info.DirectoryPath & "\commandlineargsIMG.dat")
            File.Delete(My.Application.Info.DirectoryPath & "\commandlineargsIMG.dat")
            ' The extension test is case-insensitive because of ToUpper, and nothing is cleared
            ' unless the file exists and has one of the listed extensions.
            If (argLines(1).ToUpper.EndsWith(".VXML") Or argLines(1).ToUpper.EndsWith(".SVG") Or argLines(1).ToUpper.EndsWith(".DXF") Or argLines(1).ToUpper.EndsWith(".CF2") Or argLines(1).ToUpper.EndsWith(".XML") Or argLines(1).ToUpper.EndsWith(".PLT") Or argLines(1).ToUpper.EndsWith(".PDF")) And File.Exists(argLines(1)) Then
                ' The canvas, the element list, the stored path and the shown name are reset
                ' before the import, so the new drawing never mixes with the previous one.
                CanvasPP.Children.Clear()
                VariabiliGlobali.MyPassP.PassElements.Clear()
                VariabiliGlobali.MyPassP.Path = ""
                CalcolaCanvasSize()
                dopNamePass.Content = ""
                ' VXML goes to XMLImport and PLT to CaricaClipArt; SVG, DXF, CF2, XML and PDF all
                ' go to OpenSVG.
                If argLines(1).ToUpper.EndsWith(".VXML") Then
                    XMLImport(argLines(1))
                ElseIf argLines(1).ToUpper.EndsWith(".PLT") Then
                    CanvasPP.Children.Clear()
                    VariabiliGlobali.MyPassP.PassElements.Clear()
                    CalcolaCanvasSize()
                    CaricaClipArt(argLines(1).ToUpper)
                    SetZindex()
                    AggiornaInterfaccia()
                    addTo10Recent(argLines(1).ToUpper)
                    ' InStrRev gives the 1-based position of the last backslash, which as a
                    ' 0-based Substring start skips the backslash itself; for "C:\A\B.PLT" it
                    ' returns 5 and Substring(5) is "B.PLT". With no backslash it returns 0 and
                    ' the whole path is shown.
                    dopNamePass.Content = argLines(1).ToUpper.ToString.Substring(InStrRev(argLines(1).ToUpper.ToString, "\"))
                Else
                    OpenSVG(False, argLines(1))
                End If
            End If
        End If

        ' m3box.plt is renamed to m3boxapp.plt before loading, so it is imported once per
        ' appearance; the old m3boxapp.plt is deleted first because File.Move fails when the
        ' target already exists.
        If File.Exists(My.Application.Info.DirectoryPath & "\m3box.plt") Then
            File.Delete(My.Application.Info.DirectoryPath & "\m3boxapp.plt")
            File.Move(My.Application.Info.DirectoryPath & "\m3box.plt", My.Application.Info.DirectoryPath & "\m3boxapp.plt")
            CanvasPP.Children.Clear()
            VariabiliGlobali.MyPassP.PassElements.Clear()
            CalcolaCanvasSize()
            CaricaClipArt(My.Application.Info.DirectoryPath & "\m3boxapp.plt")
            SetZindex()
            AggiornaInterfaccia()
            addTo10Recent(My.Application.Info.DirectoryPath & "\m3boxapp.plt")
            dopNamePass.Content = (My.Application.Info.DirectoryPath & "\m3boxapp.plt").ToUpper.ToString.Substring(InStrRev((My.Application.Info.DirectoryPath & "\m3boxapp.plt").ToUpper.ToString, "\"))
        End If

        ' Pumping the dispatcher lets the imports above render before the window is maximized and
        ' brought to the front.
        DoEvents(Me.Dispatcher)
        WindowState = WindowState.Maximized
        Activate()
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' If the settings folder fails the structure check, End stops the process at once instead
        ' of letting the window close normally.
        If Not VStudioClass.BackupFiles.CheckFilesStructure(VariabiliGlobali.PathSettings) Then
            End
        End If
    End Sub

    Private Sub MainWindow_LayoutUpdated(sender As Object, e As EventArgs) Handles Me.LayoutUpdated
    End Sub

    ''' <summary>
    ''' Thread.Sleep blocks the UI thread for 300 ms before the first dispatcher pump.
    ''' </summary>
    Private Sub Selnovel_Designer_Suite_Loaded_1(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Thread.Sleep(300)
        DoEvents(Me.Dispatcher)
        If Debugger.IsAttached Then
            Button2.Visibility = Visibility.Visible
        End If

        ' When another process with the same name is running, focus moves to it and this process
        ' ends before any settings are loaded.
        Dim currentProcess As Process = Process.GetCurrentProcess
        If Process.GetProcessesByName(currentProcess.ProcessName).Length > 1 Then
            For Each otherProcess As Process In Process.GetProcessesByName(currentProcess.ProcessName)
                If otherProcess.Id <> currentProcess.Id Then
                    AppActivate(otherProcess.Id)
                    End
                End If
            Next
        End If

        ' Order matters: InizializeVariables sets PathSettings, VSettings and EBSetting, which the
        ' tools path, LoadDetTool and InitalizeAmbient all read.
        InizializeVariables()
        VariabiliGlobali.ListaTool = VStudioClass.Tools.LoadToolsFromFile(VariabiliGlobali.PathSettings & "\settings\tools.xml", False)
        LoadDetTool()
        InitalizeAmbient()
        tmrResize.Stop()
        SetBorder()
        ' AggiornaInterfaccia runs both before and after the language and theme are applied, so
        ' the interface is refreshed against the final texts and resources.
        AggiornaInterfaccia()
        Lingua.ImpostaLingua(Me, Title)
        CaricaTema()
        AggiornaInterfaccia()
        ' Setting the index to -1 leaves the layer combo with no selection after startup.
        LayerComboBox.SelectedIndex = -1
    End Sub

    Private Sub tabitemProp_LayoutUpdated(sender As Object, e As EventArgs) Handles tabitemProp.LayoutUpdated
        ' LayoutUpdated fires on every layout pass, so the check on the flag keeps the translation
        ' from repeating after it succeeds, and it only runs while the first properties tab is
        ' shown.
        If proprietàtoDo1 And TabControlProprieta.SelectedIndex = 0 Then
            Try
                Lingua.linguaOk = False
                Lingua.ImpostaLingua(TabControlProprieta, Title)
                If Lingua.linguaOk Then
                    proprietàtoDo1 = False
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub Grid1_Loaded(sender As Object, e As RoutedEventArgs) Handles Grid1.Loaded
        Lingua.ImpostaLingua(TabControlProprieta, Title)
    End Sub

    Private Sub CaricaTema()
        ' The theme name is compared in upper case, so "green" and "Green" pick the same theme; an
        ' unknown name changes nothing and keeps the current dictionaries.
        Select Case VariabiliGlobali.VSettings.ColorTheme.ToUpper
            Case "GREEN"
                ' Clearing before adding ensures only one theme dictionary is merged at a time;
                ' the three zoom buttons are then given the colour that matches that theme.
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim themeUri As New Uri("./DiscoveryGreen.Xaml", UriKind.RelativeOrAbsolute)
                Dim themeDictionary As New ResourceDictionary
                themeDictionary.Source = themeUri
                Application.Current.Resources.MergedDictionaries.Add(themeDictionary)
                cmdZoomM.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdZoomP.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                cmdZoom.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
            Case "RED"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim themeUri As New Uri("./DiscoveryRed.Xaml", UriKind.RelativeOrAbsolute)
                Dim themeDictionary As New ResourceDictionary
                themeDictionary.Source = themeUri
                Application.Current.Resources.MergedDictionaries.Add(themeDictionary)
                cmdZoomM.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdZoomP.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                cmdZoom.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
            Case "WHITE"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim themeUri As New Uri("./DiscoveryWhite.Xaml", UriKind.RelativeOrAbsolute)
                Dim themeDictionary As New ResourceDictionary
                themeDictionary.Source = themeUri
                Application.Current.Resources.MergedDictionaries.Add(themeDictionary)
                cmdZoomM.Foreground = New SolidColorBrush(Colors.White)
                cmdZoomP.Foreground = New SolidColorBrush(Colors.White)
                cmdZoom.Foreground = New SolidColorBrush(Colors.White)
            Case "BLUE"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim themeUri As New Uri("./DiscoveryBlue.Xaml", UriKind.RelativeOrAbsolute)
                Dim themeDictionary As New ResourceDictionary
                themeDictionary.Source = themeUri
                Application.Current.Resources.MergedDictionaries.Add(themeDictionary)
                cmdZoomM.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdZoomP.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                cmdZoom.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
            Case "YELLOW"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim themeUri As New Uri("./DiscoveryYellow.Xaml", UriKind.RelativeOrAbsolute)
                Dim themeDictionary As New ResourceDictionary
                themeDictionary.Source = themeUri
                Application.Current.Resources.MergedDictionaries.Add(themeDictionary)
                cmdZoomM.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdZoomP.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
                cmdZoom.Foreground = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))
        End Select
    End Sub

#End Region
#Region "Sub/Functions Di Inizializzazione"


    Private Sub InizializeVariables()


        ' Under the debugger the settings folder is three levels above the executable's folder
        ' plus VirtualApplicationPath: for "C:\src\app\bin\Debug" it becomes
        ' "C:\src\VirtualApplicationPath".
        If Debugger.IsAttached Then
            VariabiliGlobali.PathSettings = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            VariabiliGlobali.PathSettings &= "\VirtualApplicationPath"
        Else
            VariabiliGlobali.PathSettings = My.Application.Info.DirectoryPath
        End If

        ' The folder is checked before any settings file is opened; on failure the process ends.
        If Not VStudioClass.BackupFiles.CheckFilesStructure(VariabiliGlobali.PathSettings) Then
            End
        End If

        VariabiliGlobali.VSettings = New VStudioClass.Setting(VariabiliGlobali.PathSettings & "\settings\settings.xml")
        VariabiliGlobali.EBSetting = New VStudioClass.EBSettings(VariabiliGlobali.PathSettings & "\settings\EBsettings.xml")

        ' TimeSpan(Long) counts 100 ns ticks, so 500 * 1000 ticks gives a 50 ms interval between
        ' timerTick calls.
        tmrResize.Interval = New TimeSpan(500 * 1000)
        AddHandler tmrResize.Tick, AddressOf timerTick

    End Sub
    Private Sub InitalizeAmbient()

        MyTextBox.UserControl1.UM = VariabiliGlobali.VSettings.UM
        MyTextBox.UserControl1.UMIncrement = VariabiliGlobali.VSettings.UpDownIncrement
        MyTextBox.PowerTextBox.UM = VariabiliGlobali.VSettings.UM

        ' DynamicOutside is forced to True on each start, whatever the settings file holds.
        VariabiliGlobali.VSettings.DynamicOutside = True

        ' The 300 mm fallback is applied only while the labels still hold their design-time
        ' "Label" text.
        If lblMatWValue.Content = "Label" Then
            lblMatWValue.Content = FunzioniGeneriche.ConvertUM("mm", 300)
            lblMatHValue.Content = FunzioniGeneriche.ConvertUM("mm", 300)
        End If

        Try

            Dim defaultList As New List(Of DefaultSizes)
            ' Only MatSizes rows whose IsDefault reads as true are kept, and the first one is
            ' used; Val reads the leading number, so a SizeX of "210mm" gives 210.
            defaultList = (From mats In XDocument.Load(VariabiliGlobali.PathSettings & "\DefaultMats.xml").Descendants("MatSizes") Where CType(mats.Element("IsDefault"), Boolean?) Select New DefaultSizes With {
.Description = mats.Element("Description").Value,
.SizeX = Val(mats.Element("SizeX").Value),
.SizeY = Val(mats.Element("SizeY").Value),
.UnitOfMeasure = mats.Element("Um").Value,
.IsDefault = mats.Element("IsDefault").Value
}).ToList

            lblMatWValue.Content = FunzioniGeneriche.ConvertUM(defaultList.Item(0).UnitOfMeasure, defaultList.Item(0).SizeX)
            lblMatHValue.Content = FunzioniGeneriche.ConvertUM(defaultList.Item(0).UnitOfMeasure, defaultList.Item(0).SizeY)


        Catch ex As Exception

        End Try



        CalcolaCanvasSize()
        ' The Passepartout is built from the mat sizes now in the labels, so it must come after
        ' the default-mat lookup above.
        VariabiliGlobali.MyPassP = New Passepartout(lblMatWValue.Content, lblMatHValue.Content)
        VariabiliGlobali.MyPassP.MyCanvas = CanvasPP
        VariabiliGlobali.MyPassP.isBox = True


        updBottomB.Text = Format(VariabiliGlobali.EBSetting.BottomBorder, VariabiliGlobali.VSettings.FormatString)
        updTopB.Text = Format(VariabiliGlobali.EBSetting.TopBorder, VariabiliGlobali.VSettings.FormatString)
        updLeftB.Text = Format(VariabiliGlobali.EBSetting.LeftBorder, VariabiliGlobali.VSettings.FormatString)
        updRightB.Text = Format(VariabiliGlobali.EBSetting.RightBorder, VariabiliGlobali.VSettings.FormatString)

        chkPrecisionSelection.IsChecked = VariabiliGlobali.EBSetting.SelectionWithClick
        ' Precision "S", "M" or "L" picks the matching radio button and click icon; any other
        ' value leaves them untouched.
        Select Case VariabiliGlobali.EBSetting.Precision.ToUpper
            Case "S"
                rdbSmall.IsChecked = True
                Dim UriSource2 As New Uri("immagini\click3.ico", UriKind.Relative)
                imgSingleClick.Source = New BitmapImage(UriSource2)
            Case "M"
                rdbMedium.IsChecked = True
                Dim UriSource2 As New Uri("immagini\click2.ico", UriKind.Relative)
                imgSingleClick.Source = New BitmapImage(UriSource2)
            Case "L"
                Dim UriSource2 As New Uri("immagini\click1.ico", UriKind.Relative)
                imgSingleClick.Source = New BitmapImage(UriSource2)
                rdbLarge.IsChecked = True
        End Select


        ' Only "I" selects intersect mode; any other value, empty included, falls back to
        ' contains.
        If VariabiliGlobali.EBSetting.ContainsOIntersect = "I" Then
            rdbIntersect.IsChecked = True
            Dim UriSource3 As New Uri("immagini\intersect.ico", UriKind.Relative)
            imgContainsInt.Source = New BitmapImage(UriSource3)
        Else
            rdbContains.IsChecked = True
            Dim UriSource3 As New Uri("immagini\contains.ico", UriKind.Relative)
            imgContainsInt.Source = New BitmapImage(UriSource3)
        End If

        ' IsChecked is Boolean?, so comparing with True treats an undefined state as unchecked;
        ' precise click selection disables the multiple-selection options.
        If chkPrecisionSelection.IsChecked = True Then
            grpMultipeSelection.IsEnabled = False
            cmdContainsInt.IsEnabled = False
        Else
            grpMultipeSelection.IsEnabled = True
            cmdContainsInt.IsEnabled = True
        End If

    End Sub

#End Region
#Region "Funzioni Varie dell'interfaccia"


    Private Sub sldZoom_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles sldZoom.MouseWheel
        ' A standard wheel notch has a Delta of 120, so each notch moves the zoom by 0.12; the
        ' slider keeps the value within its own Minimum and Maximum.
        sldZoom.Value += e.Delta / 1000
    End Sub

    Private Sub canvaspp_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles CanvasPP.MouseWheel
        ' Scrolling over the canvas uses the same step as scrolling over the slider, so both zoom
        ' alike.
        sldZoom.Value += e.Delta / 1000
    End Sub
#End Region
End Class
