' Handles the main drawing window's lifecycle: startup configuration, keyboard cancellation or
' completion of the shape being drawn, redraw on resize, and save handling on close. Loading sets
' up settings, units, page size, a new project, the canvas, the initial command and the tree view,
' then offers autosave recovery and starts the autosave timer. Closing offers to save unsaved
' changes and then removes the autosave file.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports CadEditor.Toolbox
Imports System.Windows.Threading
Imports System.IO
Imports Trace.VStudioClass
Imports Trace.VStudioClass.DLNA.Functions
Imports System.Xml
Partial Public Class MainWindow
    Dim DrawingShape As Boolean
    Dim tempShapeElement As ShapeElement
    Dim Griglia As New Grid
    Dim SnapToGrid, ShowGrid As Boolean
    Dim lstUndo As New List(Of Object)
    Dim lstRedo As New List(Of Object)
    Dim cmdPressed As Button
    Dim lastclick As Point
    Dim Dragging As Boolean = False
    Dim GestitoTreeviewSelected As Boolean

    Dim txtX As TextBox 'text box per inserire il valore di un nodo da tastiera invece di cliccare col mouse
    Dim txtY As TextBox 'text box per inserire il valore di un nodo da tastiera invece di cliccare col mouse


#Region "Form Gestione"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Every activation forces the window back to maximized.
        WindowState = Windows.WindowState.Maximized
        Activate()
    End Sub


    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        If PrjChanged Then
            Dim Sc As MsgBoxResult = MsgBox(MLingua(6, "* Save current change?"), MsgBoxStyle.YesNoCancel)
            If Sc = MsgBoxResult.Cancel Then
                e.Cancel = True
                Exit Sub
            ElseIf Sc = MsgBoxResult.Yes Then
                ' The argument is True when the project has no path yet or its path is the
                ' autosave file.
                SalvaProgetto(CurrentProjectPath = "" Or CurrentProjectPath = My.Application.Info.DirectoryPath & "\AutoSaved.ptp")
            End If
        End If
        ' Runs on every close that is not cancelled, including when the user declines to save, so
        ' the autosave file is discarded.
        File.Delete(My.Application.Info.DirectoryPath & "\AutoSaved.ptp")
    End Sub

    Private Sub MainWindow_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = System.Windows.Input.Key.Escape Then 'Se si preme ESC cancella elemento in disegno
            ' While CanvasFMD is visible, Escape only triggers its cancel handler and leaves any
            ' drawing untouched.
            If CanvasFMD.Visibility = Windows.Visibility.Visible Then
                cmdCanceW_Click(Me, Nothing)
                Exit Sub
            End If
            If DrawingElement Then
                ' A poly with at least two collected nodes is kept as a finished element. Any
                ' other element in progress is discarded by CancelDrawing.
                If tempShapeElement.Type = EnumClass.Modalità.Poly And lstNodes.Count > 1 Then
                    'Termino il poly 
                    AddUndo(False)
                    ' Nodes are stored in grid coordinates while drawing and must be converted to
                    ' real millimetres before the element is built.
                    lstNodes = ListTorealCoord(lstNodes) 'Converto la lista coord griglia in mm reali
                    BuildingShapeElement = New ShapeElement(ProgShapeElement(BuildingShape, EnumClass.Modalità.Poly), BuildingShape.Tag, EnumClass.Modalità.Poly, lstNodes.Count, lstNodes)
                    BuildingShapeElement.ParentShapeTag = BuildingShape.Tag
                    BuildingShape.ShapeElements.Add(BuildingShapeElement.clone)
                    RemoveTempShapeElement()
                    DrawShape(BuildingShape) 'Disegno la fase appena terminata
                    DrawingElement = False
                    lstNodes.Clear()
                    BuildingShapeElement = New ShapeElement 'reset
                    BuildTreeView() 'Ricostruisco treeview
                    ChiusuraForzataBuildingShape()
                    dopGuide.Content = MLingua(1, "* Click to set first point")
                Else
                    CancelDrawing()
                End If
            End If

        End If
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim SettingsPath As String
        If Diagnostics.Debugger.IsAttached Then
            ' Goes up three parent directories from the executable folder and then into
            ' VirtualApplicationPath, so a debug run reads settings from the source tree.
            PathSettings = IO.Directory.GetParent(IO.Directory.GetParent(IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            PathSettings &= "\VirtualApplicationPath"
            cmdNone.Visibility = Windows.Visibility.Visible
        Else
            PathSettings = My.Application.Info.DirectoryPath
        End If
        SettingsPath = PathSettings & "\settings\settings.xml"
        VSettings = New Setting(SettingsPath)

        'Imposto Form iniziale
        Dim thisProcess As Process = Process.GetCurrentProcess()
        ' Single-instance guard. If another process with the same name exists, it is activated and
        ' End terminates this one. Settings have already been read by this point.
        If Process.GetProcessesByName(thisProcess.ProcessName).Length > 1 Then
            'http://msdn.microsoft.com/en-us/library/system.diagnostics.process.aspx
            For Each p As Process In Process.GetProcessesByName(thisProcess.ProcessName)
                If p.Id <> thisProcess.Id Then
                    AppActivate(p.Id)
                    End
                End If
            Next p
        End If

        ImpostaLingua(Me, Title)
        MyTextBox.UserControl1.UM = VSettings.UM
        MyTextBox.UserControl1.UMIncrement = VSettings.UpDownIncrement
        MyTextBox.PowerTextBox.UM = VSettings.UM

        ' Page and grid sizes are defined in millimetres (210 x 290 page, 10 mm grid step) and
        ' converted to the configured unit.
        PageSize = New Size(ConvertUM("mm", 210), ConvertUM("mm", 290))
        updGridStep.Text = ConvertUM("mm", 10)
        Griglia.Passo = ConvertUM("mm", 10)

        Prj = New Project

        CalcolaCanvasSize()

        cmdShapP_Click(Me, Nothing) 'Seleziona comando iniziale

        BuildTreeView()

        'Apre l'autosave
        If File.Exists(My.Application.Info.DirectoryPath & "\AutoSaved.ptp") Then
            ' Yes loads the autosaved project. No deletes the file, so the prompt does not return
            ' on the next start.
            If MsgBox("*Automatic saved  project available. Do you want to try to recover the saved project?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ApriProgetto(My.Application.Info.DirectoryPath & "\AutoSaved.ptp")
            Else
                File.Delete(My.Application.Info.DirectoryPath & "\AutoSaved.ptp")
            End If
        End If

        Dim mainTimer As New DispatcherTimer
        If VariabiliGlobali.VSettings.AutoSaveDelay > 0 Then
            ' TimeSpan ticks are 100 ns, so 600000000 ticks equal one minute. A delay of 5 gives
            ' 3000000000 ticks, which is 5 minutes. A delay of 0 or less starts no timer.
            mainTimer.Interval = New TimeSpan(600000000L * VariabiliGlobali.VSettings.AutoSaveDelay)
            AddHandler mainTimer.Tick, AddressOf timerAutoSaveTick
            mainTimer.Start()
        End If
    End Sub

    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' The selection is cleared before the canvas is resized, and the grid is drawn before the
        ' project so the shapes are redrawn over it.
        DeselectAll()
        CalcolaCanvasSize()
        DrawGrid()
        DrawProject()
    End Sub

#End Region

End Class
