' Code-behind for the main window: its startup, activation and shutdown handlers, and the one-time
' translation of tab pages. The Loaded handler rewrites the process arguments into
' commandlineargs.dat, hands off to an already running copy and ends if one exists, then
' initialises tools, settings, language and theme, acts on the arguments and starts the autosave
' timer. The Activated handler only acts on arguments once Activ is set at the end of Loaded. It
' rereads commandlineargs.dat, so a second launch can pass its arguments to the running window.
' Closing offers to save, writes a status code in SpecialitySoftMode and removes the autosave
' file.
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports Microsoft.Win32
Imports SharpVectors
Imports SharpVectors.Converters
Imports SharpVectors.Dom
Imports SharpVectors.Renderers
Imports VStudioClass.Tools 'librereria che gestisce gli utensili.'
Imports System.Threading
Imports PassepartoutClass
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Windows.Markup
Imports System.Windows.Media.Media3D
Imports Create.CTextBox
Imports pco
Imports System.Printing
Imports PassepartoutClass.Passepartout
Imports VStudioClass.MyOpening.MyRect 'libreria che gestisce i file pwp dell'utensile x.'


Imports System.Windows.Xps.Serialization

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Metodo(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

    End Sub

    ''' <summary>
    ''' The command bound to Metodo is enabled or disabled by the menuAttivo field alone.
    ''' </summary>
    Private Sub CanExecuteMetodo(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = menuAttivo
    End Sub


#Region "Variabili Globali"
    ''' <summary>
    ''' Stays False until the last steps of the Loaded handler, so the argument handling in
    ''' MainWindow_Activated cannot run before initialisation is done.
    ''' </summary>
    Private Activ As Boolean = False
    Private Property listaDistanze As List(Of Double)
    Public PelForArray As New PassElement
    Public pelForArrayL As New List(Of PassElement)
    Public ListOfGuideLines As New List(Of String)
    Public ResizingElement As System.Windows.UIElement = New UIElement
    Public CreateGroupForMultipleSelect As Boolean = False
    Public ScatenaSelectionChangedComboBox As Boolean = True
    Public DefaultMatSizes As New List(Of DefaultSizes)
    Public DefaultOpeningSizes As New List(Of DefaultSizes)
    Public selectedElement As UIElement = New UIElement
    Public SelectedPassElements As New List(Of PassElement)
    Dim SelRec As New System.Windows.Shapes.Rectangle
    Dim startPoint As New Windows.Point()
    Dim currentPoint As New Windows.Point()
    Dim isDragging As Boolean = False
    Dim isDown As Boolean = False
    Dim movingElement As New Controls.Image
    Dim fillColor As New SolidColorBrush
    Dim borderColor As New SolidColorBrush
    Dim selectFillColor As New SolidColorBrush
    Dim selectBorderColor As New SolidColorBrush
    Dim selected As Boolean = False
    Dim GestitoMouseDownd As Boolean = False
    Dim EnableTextChanged As Boolean = False
    Public CopiedPassElements As New List(Of PassElement)
    Public GroupsToPaste As New List(Of Integer)
    Public ElaboratedGroup As New List(Of Integer)
    Dim tmrResize As New DispatcherTimer
#End Region

#Region "Varabili undoredo"
    Public ListForUndoRedo As New List(Of Passepartout)
    Dim MaxUndoRedo As Integer = 50
    Dim ActualUndoStep As Integer = -1000
    Dim AfterUndo As Boolean = False
    Dim AfterRedo As Boolean = False
#End Region

#Region "Variabili Dettagli"
    Dim ListaDetTool As New List(Of VStudioClass.ToolsDetail)
    Dim InibitFontEvent As Boolean = False
    Dim TuttoTesto As Boolean = True
#End Region

#Region "Variabili Fan Cut"
    Private ListaDeltaPerFan As New List(Of Double)
    Private ListaWPerFan As New List(Of Double)
    Private ListaHPerFan As New List(Of Double)
    Private ListaPosPerFan As New List(Of Double)
    ''' <summary>
    ''' Read by CanExecuteMetodo to enable or disable the bound command.
    ''' </summary>
    Dim menuAttivo As Boolean = True
#End Region

#Region "Variabili Lingue"
    ''' <summary>
    ''' One-shot flags for the LayoutUpdated handlers below. Each one is cleared once its tab
    ''' control has been translated, so the translation is not repeated on every layout pass.
    ''' </summary>
    Dim strumentitoDo1 As Boolean = True
    Dim strumentitoDo2 As Boolean = True
    Dim strumentitoDo3 As Boolean = True
    Dim strumentitoDo4 As Boolean = True
    Dim strumentitoDo6 As Boolean = True
    ''' <summary>
    ''' Same one-shot role as the strumentitoDo flags, for the tabs of TabControlProprieta.
    ''' </summary>
    Dim proprietàtoDo1 As Boolean = True
    Dim proprietàtoDo2 As Boolean = True
    Dim proprietàtoDo3 As Boolean = True
    Dim proprietàtoDo4 As Boolean = True
    Dim proprietàtoDo5 As Boolean = True
    Dim ClickatoNelVuoto As Boolean = False
    Dim DisegnatoRettangolo As Boolean = False
#End Region

#Region "Variabili Resize"
    Dim ResizeStart As Boolean = True
    Dim AssiX As New List(Of Double)
    Dim AssiY As New List(Of Double)
    Dim AssiYC As New List(Of Double)
    Dim AssiXC As New List(Of Double)
    Dim SnapTop As Boolean = False
    Dim SnapBottom As Boolean = False
    Dim SnapLeft As Boolean = False
    Dim SnapRight As Boolean = False
    Dim SnapCenterX As Boolean = False
    Dim SnapCenterY As Boolean = False
#End Region

#Region "Variabili Cut"
    Dim pos As Boolean = False
    Dim pt As New Windows.Point
#End Region

#Region "Ritorna alla posizione"
    Dim tmrSpecialitySoftForExit As New DispatcherTimer
    ''' <summary>
    ''' A bound of 11 gives twelve elements, indices 0 through 11.
    ''' </summary>
    Dim lstUtensiliSVG(11) As String
#End Region

    Dim strumentitoDo5 As Boolean = True


    Public ListaPassPool As New List(Of PassElement)

    Private Sub MainWindow_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        ' Pumps the dispatcher queue so pending layout and rendering finish before the checks
        ' below.
        DoEvents(Me.Dispatcher)

        ' SettingChanged.ok acts as a marker file. When present, it is deleted first so the reload
        ' runs once, then settings, default mat and opening sizes and tools are reread from disk.
        If File.Exists(PathSettings & "\SettingChanged.ok") Then
            File.Delete(PathSettings & "\SettingChanged.ok")
            VariabiliGlobali.VSettings = New VStudioClass.Setting(PathSettings & "\settings\settings.xml")
            LoadDefMatSizes()
            LoadDefOpeningSizes()
            ListaTool = LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)
            ' The mat size combo is rebuilt from the freshly loaded DefaultMatSizes, one item per
            ' Description. The opening size combo only has its text reset here.
            cboDefMatSize.Text = "Standard Sizes"
            cboDefOpenSizes.Text = "Standard Sizes"
            cboDefMatSize.Items.Clear()
            For Each MyD As DefaultSizes In DefaultMatSizes
                cboDefMatSize.Items.Add(MyD.Description)
            Next
        End If

        DoEvents(Me.Dispatcher)

        ' NonMassimizzare works as a one-shot switch. If set, this activation leaves the window
        ' state alone and clears the flag. Otherwise the window is maximised and activated again.
        If VariabiliGlobali.NonMassimizzare Then
            VariabiliGlobali.NonMassimizzare = False
        Else
            WindowState = WindowState.Maximized
            Activate()
        End If
        DoEvents(Me.Dispatcher)

        If Activ Then

            ' The file holds arguments written by the Loaded handler, possibly by a second launch
            ' that then ended. Deleting it right after reading makes each set of arguments take
            ' effect only once.
            If File.Exists(My.Application.Info.DirectoryPath & "\commandlineargs.dat") Then
                Dim args As String() = File.ReadAllLines(My.Application.Info.DirectoryPath & "\commandlineargs.dat")
                File.Delete(My.Application.Info.DirectoryPath & "\commandlineargs.dat")
                ' Only the exact entries "/m=p" or "/m=P" select SpecialitySoftMode. Other
                ' spellings such as "/M=p" fall through to the other branches.
                If (Array.IndexOf(args, "/m=p") <> -1) Or (Array.IndexOf(args, "/m=P") <> -1) Then
                    SpecialitySoftMode = True
                    For Each arg As String In args
                        ' "/p=" is matched case-insensitively and the rest of the entry is kept as
                        ' the file name. LeggiFU2 only runs when that name ends in .FU2, in any
                        ' case.
                        If arg.ToLower.StartsWith("/p=") Then
                            VariabiliGlobali.Fu2FileName = arg.Substring(3)
                            If VariabiliGlobali.Fu2FileName.ToUpper.EndsWith(".FU2") Then LeggiFU2(VariabiliGlobali.Fu2FileName)
                        End If
                    Next
                    For Each arg As String In args
                        If arg.ToLower.StartsWith("/s=") Then
                            ' The "/s=" value is taken relative to the application directory. For
                            ' example "/s=stat.txt" becomes the application directory plus
                            ' "\stat.txt".
                            VariabiliGlobali.statusFileName = My.Application.Info.DirectoryPath & "\" & arg.Substring(3)
                        End If
                    Next

                    ' Ticks every 10 seconds. The handler is removed before it is added because
                    ' Activated can fire many times, and a second AddHandler would make
                    ' timerSpeciality run twice per tick.
                    VariabiliGlobali.tmrSpecialitySoft.Interval = TimeSpan.FromMilliseconds(10000)
                    RemoveHandler VariabiliGlobali.tmrSpecialitySoft.Tick, AddressOf timerSpeciality
                    AddHandler VariabiliGlobali.tmrSpecialitySoft.Tick, AddressOf timerSpeciality
                    VariabiliGlobali.tmrSpecialitySoft.Start()
                    cmdRetPos.Visibility = Windows.Visibility.Visible
                ElseIf args(1).StartsWith("/FR:") Then

                    Dim imageSource As New Uri("immagini\FRLogo.png", UriKind.Relative)
                    Me.imgRetPos.Source = New Imaging.BitmapImage(imageSource)
                    cmdRetPos.Visibility = Windows.Visibility.Visible
                    Dim parts As String() = args(1).Replace("/FR:", "").Split("|"c)
                    VariabiliGlobali.FrameReadyOrder = parts(0)
                    ' "EMPTY" only sizes the mat. "VDS" loads the file named after the order from
                    ' PosCommonPath, or calls menuItem4_Click when that file is absent. Any other
                    ' mode is taken as a template name.
                    Select Case parts(1)
                        Case "EMPTY"
                            menuItem4_Click(Me, Nothing)
                            updMatW.Text = parts(2)
                            updMatH.Text = parts(3)
                            CalcolaCanvasSize()
                        Case "VDS"
                            If File.Exists(VariabiliGlobali.VSettings.PosCommonPath & "\" & parts(0) & ".VDS") Then
                                carica(VariabiliGlobali.VSettings.PosCommonPath & "\" & parts(0) & ".VDS")
                                SetZindex()
                                AggiornaInterfaccia()
                            Else
                                menuItem4_Click(Me, Nothing)
                            End If

                        Case Else
                            ' Val reads the leading number and gives 0 for text that does not
                            ' start with one. The mat size is applied through its button handler
                            ' before the template is drawn, and the opening size is applied after
                            ' it. All elements are then selected and centred.
                            updMatW.Text = Val(parts(2))
                            updMatH.Text = Val(parts(3))
                            updMatW_ButtonClick(Me, Nothing)
                            DrawChosenTemplate(parts(1), -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
                            updOpeningW.Text = Val(parts(4))
                            updOpeningH.Text = Val(parts(5))
                            updOpeningW_ButtonClick(Me, Nothing)
                            selectAll()
                            cmdCenter_Click(Me, Nothing)

                    End Select

                Else
                    SpecialitySoftMode = False
                    cmdRetPos.Visibility = Windows.Visibility.Hidden
                    ' Here menuItem4_Click runs before each load. When it leaves NewPassCancelled
                    ' set, the handler exits without opening the file.
                    If args(1).ToUpper.EndsWith(".VDS") And File.Exists(args(1)) Then
                        menuItem4_Click(Me, Nothing)
                        If NewPassCancelled Then Exit Sub
                        carica(args(1))
                        SetZindex()
                        AggiornaInterfaccia()
                    End If

                    If args(1).ToUpper.EndsWith(".VXML") And File.Exists(args(1)) Then
                        menuItem4_Click(Me, Nothing)
                        If NewPassCancelled Then Exit Sub
                        XMLImport(args(1))
                        SetZindex()
                        AggiornaInterfaccia()
                    End If

                    ' SVG, DXF, CF2 and XML files all go through OpenSVG.
                    If (args(1).ToUpper.EndsWith(".SVG") Or args(1).ToUpper.EndsWith(".DXF") Or args(1).ToUpper.EndsWith(".CF2") Or args(1).ToUpper.EndsWith(".XML")) And File.Exists(args(1)) Then
                        Dim viewIt As Boolean = True
                        ' A third argument "/p" clears viewIt. The empty Catch covers the case
                        ' where there is no third argument and args(2) is out of range.
                        Try
                            If args(2).ToLower = "/p" Then viewIt = False
                        Catch ex As Exception

                        End Try
                        OpenSVG(False, args(1), viewIt)
                    End If

                End If
            End If
            DoEvents(Me.Dispatcher)

        End If

    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' A False result from CheckFilesStructure ends the process at once, with no save prompt
        ' and without the clean-up below.
        If VStudioClass.BackupFiles.CheckFilesStructure(PathSettings) = False Then End
        ' Cancel stops the close. No skips saving. Yes tries to save.
        Dim YNC As Integer = MsgBox(MLingua(79, "Save the current passepartout?"), MsgBoxStyle.YesNoCancel)
        If YNC = MsgBoxResult.Cancel Then
            e.Cancel = True
            Exit Sub
        End If
        If YNC = MsgBoxResult.Yes Then
            ' The dongle is checked on each save attempt. Without a key only a message is shown,
            ' and the close goes on without saving.
            Dongle = New Vkey
            If Dongle.NoKeyFound Then
                MsgBox(MLingua(80, "Dongle not found. DEMO LICENSE CAN'T SAVE"), vbExclamation)
            Else
                ' An empty Path means the document has never been saved, so a save dialog asks for
                ' a name. Dismissing that dialog cancels the close.
                If MyPassP.Path = "" Then
                    Dim SaveDialog As New SaveFileDialog
                    SaveDialog.InitialDirectory = VariabiliGlobali.VSettings.DefaultPasspartoutPath
                    SaveDialog.Filter = "Passepartout files (.vds)|*.vds"

                    If SaveDialog.ShowDialog Then
                        Salva(SaveDialog.FileName)
                    Else
                        e.Cancel = True
                        Exit Sub
                    End If
                Else
                    ' For a file that already has a path, answering No to the overwrite question
                    ' cancels the whole close rather than only skipping the save.
                    If MsgBox(MLingua(78, "Sure to save and overwrite the file?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = vbYes Then
                        Salva(MyPassP.Path)
                    Else
                        e.Cancel = True
                        Exit Sub
                    End If
                End If
            End If

        End If

        ' This check comes after the save prompt. While cut-index registration is active, the
        ' window stays open and EndSetCutIndex is called instead.
        If SettingCutIndex Then ''If register cutting index is active''
            e.Cancel = True
            EndSetCutIndex()
            Exit Sub
        End If

        ' "STATUS=8" is written to the status file named by "/s=" only while the SpecialitySoft
        ' timer is running.
        If tmrSpecialitySoft.IsEnabled Then File.WriteAllText(statusFileName, "STATUS=8")

        ' Removing the autosave on a normal close means a leftover AutoSaved.vds at the next start
        ' marks a session that did not close through this handler.
        File.Delete(My.Application.Info.DirectoryPath & "\AutoSaved.vds")
    End Sub

    Private Sub Selnovel_Designer_Suite_Loaded_1(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Thread.Sleep(300)
        DoEvents(Me.Dispatcher)
        ' GetCommandLineArgs returns the executable path as entry 0, so a count above 1 means real
        ' arguments were given.
        Dim args As String() = Environment.GetCommandLineArgs

        If args.Count > 1 Then
            File.Delete(My.Application.Info.DirectoryPath & "\commandlineargs.dat")
            Dim arguments As New List(Of String)

            ' Entries after a "/p" entry that do not start with "/" are joined to it with a space.
            ' This rebuilds a path that was split at its spaces. For example "/p=C:\My" "Job.FU2"
            ' "/s=x" becomes "/p=C:\My Job.FU2" and "/s=x". At i = 0 the list is still empty, and
            ' the AndAlso keeps it from being indexed.
            For i As Integer = 0 To args.Length - 1
                If i <> 0 AndAlso arguments.Item(arguments.Count - 1).StartsWith("/p") = True And args(i).StartsWith("/") = False Then
                    arguments.Item(arguments.Count - 1) = arguments.Item(arguments.Count - 1) & " " & args(i)
                Else
                    arguments.Add(args(i))
                End If
            Next

            ' Each argument goes on its own line, matching the ReadAllLines calls that read the
            ' file back.
            For Each a In arguments
                File.AppendAllText(My.Application.Info.DirectoryPath & "\commandlineargs.dat", a & vbNewLine)
            Next
        End If

        Dim p As Process = Process.GetCurrentProcess()
        ' When another process with the same name is running, that process is activated and this
        ' one ends. The arguments written above are left in commandlineargs.dat, where the running
        ' window's Activated handler picks them up.
        If Process.GetProcessesByName(p.ProcessName).Length > 1 Then
            For Each proc As Process In Process.GetProcessesByName(p.ProcessName)
                If proc.Id <> p.Id Then
                    AppActivate(proc.Id)
                    End
                End If
            Next
        End If

        ' All nine chkL check boxes share the same chkL_Click handler.
        AddHandler chkL1.Click, AddressOf chkL_Click
        AddHandler chkL2.Click, AddressOf chkL_Click
        AddHandler chkL3.Click, AddressOf chkL_Click
        AddHandler chkL4.Click, AddressOf chkL_Click
        AddHandler chkL5.Click, AddressOf chkL_Click
        AddHandler chkL6.Click, AddressOf chkL_Click
        AddHandler chkL7.Click, AddressOf chkL_Click
        AddHandler chkL8.Click, AddressOf chkL_Click
        AddHandler chkL9.Click, AddressOf chkL_Click

        InizializeVariables()
        ' Tools are loaded before LoadDetTool and InitalizeAmbient run. Language and theme are
        ' applied after the interface is first refreshed, and the refresh is repeated after that.
        ListaTool = LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)
        LoadDetTool()
        InitalizeAmbient()
        UpdatePreferiteTemplates()
        tmrResize.Stop()
        SetBorder()
        AggiornaInterfaccia()
        Lingua.ImpostaLingua(Me, Me.Title)
        CaricaTema()

        AggiornaInterfaccia()
        ' Publishes this window through VariabiliGlobali.frmM so code outside the class can reach
        ' it.
        VariabiliGlobali.frmM = Me

        ' The arguments are read back from the file written above and deleted at once. Activated
        ' does not act on them, because Activ is still False at this point.
        If File.Exists(My.Application.Info.DirectoryPath & "\commandlineargs.dat") Then
            Dim fileArgs As String() = File.ReadAllLines(My.Application.Info.DirectoryPath & "\commandlineargs.dat")
            File.Delete(My.Application.Info.DirectoryPath & "\commandlineargs.dat")
            If (Array.IndexOf(fileArgs, "/m=p") <> -1) Or (Array.IndexOf(fileArgs, "/m=P") <> -1) Then
                SpecialitySoftMode = True
                For Each arg As String In fileArgs
                    If arg.ToLower.StartsWith("/p=") Then
                        VariabiliGlobali.Fu2FileName = arg.Substring(3)
                        If VariabiliGlobali.Fu2FileName.ToUpper.EndsWith(".FU2") Then LeggiFU2(VariabiliGlobali.Fu2FileName)
                    End If
                Next
                For Each arg As String In fileArgs
                    If arg.ToLower.StartsWith("/s=") Then
                        VariabiliGlobali.statusFileName = My.Application.Info.DirectoryPath & "\" & arg.Substring(3)
                    End If
                Next

                VariabiliGlobali.tmrSpecialitySoft.Interval = TimeSpan.FromMilliseconds(10000)
                AddHandler VariabiliGlobali.tmrSpecialitySoft.Tick, AddressOf timerSpeciality
                VariabiliGlobali.tmrSpecialitySoft.Start()
                cmdRetPos.Visibility = Windows.Visibility.Visible
            ElseIf fileArgs(1).StartsWith("/FR:") Then

                Dim imageSource As New Uri("immagini\FRLogo.png", UriKind.Relative)
                Me.imgRetPos.Source = New Imaging.BitmapImage(imageSource)
                cmdRetPos.Visibility = Windows.Visibility.Visible
                Dim parts As String() = fileArgs(1).Replace("/FR:", "").Split("|"c)
                VariabiliGlobali.FrameReadyOrder = parts(0)
                Select Case parts(1)
                    Case "EMPTY"
                        updMatW.Text = parts(2)
                        updMatH.Text = parts(3)
                        CalcolaCanvasSize()
                    Case "VDS"
                        If File.Exists(VariabiliGlobali.VSettings.PosCommonPath & "\" & parts(0) & ".VDS") Then
                            carica(VariabiliGlobali.VSettings.PosCommonPath & "\" & parts(0) & ".VDS")
                            SetZindex()
                            AggiornaInterfaccia()
                        End If

                    Case Else
                        updMatW.Text = Val(parts(2))
                        updMatH.Text = Val(parts(3))
                        updMatW_ButtonClick(Me, Nothing)
                        DrawChosenTemplate(parts(1), -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
                        updOpeningW.Text = Val(parts(4))
                        updOpeningH.Text = Val(parts(5))
                        updOpeningW_ButtonClick(Me, Nothing)
                        selectAll()
                        cmdCenter_Click(Me, Nothing)

                End Select

            Else
                SpecialitySoftMode = False
                cmdRetPos.Visibility = Windows.Visibility.Hidden
                If fileArgs(1).ToUpper.EndsWith(".VDS") And File.Exists(fileArgs(1)) Then
                    carica(fileArgs(1))
                    SetZindex()
                    AggiornaInterfaccia()
                End If

                If fileArgs(1).ToUpper.EndsWith(".VXML") And File.Exists(fileArgs(1)) Then
                    XMLImport(fileArgs(1))
                    SetZindex()
                    AggiornaInterfaccia()
                End If

                If (fileArgs(1).ToUpper.EndsWith(".SVG") Or fileArgs(1).ToUpper.EndsWith(".DXF") Or fileArgs(1).ToUpper.EndsWith(".CF2") Or fileArgs(1).ToUpper.EndsWith(".XML")) And File.Exists(fileArgs(1)) Then
                    Dim viewIt As Boolean = True
                    Try
                        If fileArgs(2).ToLower = "/p" Then viewIt = False
                    Catch ex As Exception

                    End Try
                    OpenSVG(False, fileArgs(1), viewIt)
                End If

            End If
        Else
            SpecialitySoftMode = False
            cmdRetPos.Visibility = Windows.Visibility.Hidden
        End If

        DoEvents(Me.Dispatcher)
        ' The text tab is selected with a dispatcher pump before switching to the position tab.
        ' This makes the TabControl build the text tab's content before the position tab is shown.
        TabStrumenti.SelectedItem = tabitemText
        DoEvents(Me.Dispatcher)
        TabStrumenti.SelectedItem = tabitemPosit
        Activ = True

        ' cmdProve is visible only when a debugger is attached.
        If Debugger.IsAttached Then
            cmdProve.Visibility = Windows.Visibility.Visible
        Else
            cmdProve.Visibility = Windows.Visibility.Hidden
        End If

        ' A leftover autosave is offered for recovery and then deleted whatever the answer.
        If File.Exists(My.Application.Info.DirectoryPath & "\AutoSaved.vds") Then
            If MsgBox("*Automatic saved  project available. Do you want to try to recover the saved project?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                carica(My.Application.Info.DirectoryPath & "\AutoSaved.vds")
            End If
            File.Delete(My.Application.Info.DirectoryPath & "\AutoSaved.vds")
        End If

        ' The timer is a local variable, but a running DispatcherTimer is kept referenced by its
        ' dispatcher, so it keeps ticking after this method returns.
        Dim tmrAutoSave As New DispatcherTimer

        If VariabiliGlobali.VSettings.AutoSaveDelay > 0 Then
            ' A TimeSpan tick is 100 ns, so 600,000,000 ticks equal 60 seconds and AutoSaveDelay
            ' counts minutes. For example 5 gives 3,000,000,000 ticks, which is 5 minutes. The
            ' Long literal keeps the product from overflowing Integer. A delay of 0 or less leaves
            ' autosave off.
            Dim loTSInt As Long = 600000000L * VariabiliGlobali.VSettings.AutoSaveDelay
            tmrAutoSave.Interval = New TimeSpan(loTSInt)
            AddHandler tmrAutoSave.Tick, AddressOf timerAutoSaveTick
            tmrAutoSave.Start()
        End If
    End Sub

    ''' <summary>
    ''' Focus is set twice, with pumps in between, so it lands on the mat width field after the tab
    ''' has rendered. Focus() is followed by the control's own internalFocus.
    ''' </summary>
    Private Sub tabitemMP_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles tabitemMP.Loaded
        DoEvents(Me.Dispatcher)
        updMatW.Focus()
        DoEvents(Me.Dispatcher)
        updMatW.internalFocus()
        DoEvents(Me.Dispatcher)
    End Sub

#Region "TabItems Menu LayoutUpdate"
    ''' <summary>
    ''' LayoutUpdated fires on every layout pass. Translation runs only while the flag is set and
    ''' this tab's index is selected. linguaOk is reset first, and the flag is cleared only if
    ''' ImpostaLingua sets it back to True. A failure or exception leaves the flag set, so the
    ''' translation is tried again on a later pass.
    ''' </summary>
    Private Sub tabitemOpenings_LayoutUpdated(sender As Object, e As System.EventArgs) Handles tabitemOpenings.LayoutUpdated
        If strumentitoDo1 = True Then
            If TabStrumenti.SelectedIndex = 1 Then
                Try
                    linguaOk = False
                    Lingua.ImpostaLingua(TabStrumenti, Me.Title)
                    If linguaOk = True Then strumentitoDo1 = False
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same one-time translation pattern as the openings tab, for index 2 of TabStrumenti.
    ''' </summary>
    Private Sub tabitemAdvance_LayoutUpdated(sender As Object, e As System.EventArgs) Handles tabitemAdvance.LayoutUpdated
        If strumentitoDo2 = True Then
            If TabStrumenti.SelectedIndex = 2 Then
                Try
                    linguaOk = False
                    Lingua.ImpostaLingua(TabStrumenti, Me.Title)
                    If linguaOk = True Then strumentitoDo2 = False
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for index 3 of TabStrumenti.
    ''' </summary>
    Private Sub tabItemArray_LayoutUpdated(sender As Object, e As System.EventArgs) Handles tabItemArray.LayoutUpdated
        If strumentitoDo3 = True Then
            If TabStrumenti.SelectedIndex = 3 Then
                Try
                    linguaOk = False
                    Lingua.ImpostaLingua(TabStrumenti, Me.Title)
                    If linguaOk = True Then strumentitoDo3 = False
                Catch ex As Exception

                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same pattern, applied to TabStrumenti2 when its index 1 is selected.
    ''' </summary>
    Private Sub tabItemtext_LayoutUpdated(sender As Object, e As System.EventArgs) Handles tabitemText.LayoutUpdated
        If strumentitoDo4 = True Then
            If TabStrumenti2.SelectedIndex = 1 Then
                Try
                    linguaOk = False
                    Lingua.ImpostaLingua(TabStrumenti2, Me.Title)
                    If linguaOk = True Then strumentitoDo4 = False
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for index 2 of TabStrumenti2.
    ''' </summary>
    Private Sub tabItemtrasp_LayoutUpdated(sender As Object, e As System.EventArgs) Handles tabitemTrasp.LayoutUpdated
        If strumentitoDo6 = True Then
            If TabStrumenti2.SelectedIndex = 2 Then
                Try
                    linguaOk = False
                    Lingua.ImpostaLingua(TabStrumenti2, Me.Title)
                    If linguaOk = True Then strumentitoDo6 = False
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern, applied to TabControlProprieta when its index 0 is selected.
    ''' </summary>
    Private Sub tabitemProp_LayoutUpdated(sender As Object, e As System.EventArgs) Handles tabitemProp.LayoutUpdated
        If proprietàtoDo1 = True Then
            If TabControlProprieta.SelectedIndex = 0 Then
                Try
                    linguaOk = False
                    Lingua.ImpostaLingua(TabControlProprieta, Me.Title)
                    If linguaOk = True Then proprietàtoDo1 = False
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for index 1 of TabControlProprieta.
    ''' </summary>
    Private Sub tabitemPar_LayoutUpdated(sender As Object, e As System.EventArgs) Handles tabitemPar.LayoutUpdated
        If proprietàtoDo2 = True Then
            If TabControlProprieta.SelectedIndex = 1 Then
                Try
                    linguaOk = False
                    Lingua.ImpostaLingua(TabControlProprieta, Me.Title)
                    If linguaOk = True Then proprietàtoDo2 = False
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for index 2 of TabControlProprieta.
    ''' </summary>
    Private Sub tabitemCutPro_LayoutUpdated(sender As Object, e As System.EventArgs) Handles tabitemCutPro.LayoutUpdated
        If proprietàtoDo3 = True Then
            If TabControlProprieta.SelectedIndex = 2 Then
                Try
                    linguaOk = False
                    Lingua.ImpostaLingua(TabControlProprieta, Me.Title)
                    If linguaOk = True Then proprietàtoDo3 = False
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

#End Region

End Class
