' Runs a one-shot upgrade of the VStudio installation from a WPF window. The Continue handler
' stops if any listed program is running or if an installed binary is newer than the packaged one.
' Otherwise it backs up the installed folder on a worker thread, merges installed tool and machine
' settings into the package's XML files, copies the package over the installation, runs accessory
' programs and ends the process. VStudioPath, SelnovelPath and LocalPath are set at the start of
' the Continue handler, and every later step reads them, while PlcMod carries the PLC model from
' the machine merge to the pum.exe decision in CopiaFile. All work except the backup runs on the
' UI thread, with DoEvents keeping the window painted, and the steps must stay in order because
' the file copy deletes the package folders the earlier steps read.
Imports System.IO
Imports VStudioClass.EnumClass
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media

Class MainWindow
    ''' <summary>
    ''' VStudioPath is the installed folder, SelnovelPath is its parent with a trailing backslash,
    ''' and LocalPath is the folder this setup runs from, which holds the package's "vstudio" and
    ''' "accessories" subfolders and the upgTools.ini and upgMachines.ini lists.
    ''' </summary>
    Private VStudioPath, SelnovelPath, LocalPath As String
    ''' <summary>
    ''' Milliseconds that aggiornaInterfaccia sleeps per progress tick. It starts at 150 and
    ''' CopyDirectory sets it to 1; nothing sets it back, so every tick after the first directory
    ''' copy is short.
    ''' </summary>
    Private delay As Integer
    ''' <summary>
    ''' Set by aggiornaMacchina only when upgMachines.ini does not list "1" and a matching installed
    ''' machine is selected. Otherwise it keeps its initial default, and CopiaFile compares whatever
    ''' value it holds against the three PLC models.
    ''' </summary>
    Private PlcMod As PLC

    ''' <summary>
    ''' delay is set before InitializeComponent, so any progress tick during startup already has its
    ''' value.
    ''' </summary>
    Public Sub New()
        delay = 150
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' ShowDialog blocks until the disclaimer window closes. Its result is not read, so the main
    ''' window stays usable however the disclaimer was closed.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        lblTitle.Content = "Welcome to" & vbNewLine & "VStudio Upgrade Setup"
        Dim disclaimerWin As New DisclaimerWindow
        disclaimerWin.ShowDialog()
    End Sub
    ''' <summary>
    ''' Entry point of the backup thread; it reads SelnovelPath and VStudioPath, which the UI thread
    ''' sets before starting it. Only ThreadAbortException is caught here, so any other exception
    ''' leaves the worker thread unhandled, and .NET ends the process in that case.
    ''' </summary>
    Private Sub DoWork()
        Try
            CreateVstudioBackupFolder()

        Catch ex As ThreadAbortException
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole upgrade inside this click handler on the UI thread. Both the success path and
    ''' the catch end the application with End, so the window is never reused for a second run.
    ''' </summary>
    Private Sub cmdContinue_Click(sender As Object, e As RoutedEventArgs) Handles cmdContinue.Click
        ' Returns before the buttons are disabled, so the user can close the named programs and
        ' press Continue again.
        If VStudioAttivo() Then
            lblTitle.Content = "Close all " & vbNewLine & "VStudio programs"
            lblTitle.Foreground = New SolidColorBrush(Colors.Red)
            Exit Sub
        End If
        lblTitle.Foreground = New SolidColorBrush(Colors.DimGray)
        lblTitle.Content = "Please Wait..."
        MainProgressBar.Visibility = Visibility.Visible
        ' Both buttons are disabled before the first DoEvents. DoEvents processes pending input,
        ' so a second click could otherwise re-enter this handler while it is still running.
        cmdCancel.IsEnabled = False
        cmdContinue.IsEnabled = False
        Try
            ' Lets the red-to-grey label change and the progress bar become visible on screen
            ' before the blocking steps start.
            DoEvents(Dispatcher)

            ' The folder of the running executable. CopiaFile and the merge steps expect the
            ' package layout under it.
            LocalPath = My.Application.Info.DirectoryPath
            ' SystemRoot is upper-cased and "WINDOWS" is removed, so "C:\Windows" gives
            ' "C:\SELNOVEL\VSTUDIO" here and "C:\SELNOVEL\" below. VStudioPath has no trailing
            ' backslash and SelnovelPath has one, and every concatenation below relies on that.
            VStudioPath = Environment.GetEnvironmentVariable("SystemRoot").ToUpper.Replace("WINDOWS", "") & "SELNOVEL\VSTUDIO"
            SelnovelPath = Environment.GetEnvironmentVariable("SystemRoot").ToUpper.Replace("WINDOWS", "") & "SELNOVEL\"


            'verifica che non sia già installata una versione più recente
            If CheckDowngrade() = False Then
                ' Nothing has been changed on disk at this point, so the buttons are enabled again
                ' and the user may cancel or retry.
                lblTitle.Content = "A newer version of Vstudio" & vbNewLine & "is installed on your PC. "
                lblTitle.Foreground = New SolidColorBrush(Colors.Red)
                cmdCancel.IsEnabled = True
                cmdContinue.IsEnabled = True
                Exit Sub
            End If


            lblMess.Visibility = Visibility.Visible
            lblMess.Content = "Creating Backup, operation may take a few minutes..."
            DoEvents(Dispatcher)
            ' The backup runs on its own thread so the UI thread can keep animating the progress
            ' bar. CreateVstudioBackupFolder touches no controls, which is why it can run off the
            ' UI thread.
            Dim BackupThread As New Thread(AddressOf DoWork)
            BackupThread.Start()
            DoEvents(Dispatcher)
            Thread.Sleep(500)
            DoEvents(Dispatcher)
            ' Polls the worker. Each pass advances the bar by one and sleeps delay ms (150 here),
            ' so a 30-second backup gives about 200 ticks, with the bar wrapping at its maximum.
            While BackupThread.IsAlive
                aggiornaInterfaccia()
            End While
            DoEvents(Dispatcher)
            lblMess.Content = "Starting..."
            DoEvents(Dispatcher)

            'scompone i singoli parametri
            aggiornaTools()
            ' Must run before CopiaFile, because it sets PlcMod, which CopiaFile uses to decide
            ' whether pum.exe runs.
            aggiornaMacchina()


            ' Runs after aggiornaTools because it reloads the package tools.xml that aggiornaTools
            ' has just written.
            SpostaParametriFromMachineToTools()
            'copia tutti i file e termina
            CopiaFile()
            ' Any step above that throws jumps to the catch below. No earlier step is rolled back,
            ' and the backup folder made by the worker thread stays on disk.
            MainProgressBar.Visibility = Visibility.Hidden
            DoEvents(Dispatcher)

            ' End stops the process right after the message box closes, so nothing after this line
            ' in the handler runs.
            MsgBox("Setup Completed", MsgBoxStyle.Information, "")
            End
        Catch exc As Exception
            ' Catches failures from CheckDowngrade, the merges, the file copy and the accessory
            ' runs alike. It shows only the exception message and then ends the application.
            MsgBox(exc.Message, MsgBoxStyle.Critical, "")
            End
        End Try

    End Sub

    ''' <summary>
    ''' Copies the whole installed folder into a timestamped sibling under SelnovelPath. It then
    ''' places a shortcut to that copy's Vstudio.exe in a "VStudioPreviousVersion" folder on the
    ''' desktop.
    ''' </summary>
    Private Sub CreateVstudioBackupFolder()

        Dim strDesktop As String
        'crea la  cartella di backup
        Dim strTime As String = Now.ToString.Replace("/", "-").Replace(":", "_")
        ' Two runs within the same second produce the same name. In that case the older copy is
        ' deleted first, so the backup holds only the current installation.
        If Directory.Exists(SelnovelPath & "VStudio" & strTime) Then
            Directory.Delete(SelnovelPath & "VStudio" & strTime, True)
        End If
        Directory.CreateDirectory(SelnovelPath & "VStudio" & strTime)
        ' The overwrite flag is True. An error here, such as a locked file, is not caught in this
        ' method and surfaces on the backup thread.
        My.Computer.FileSystem.CopyDirectory(VStudioPath, SelnovelPath & "VStudio" & strTime, True)

        ' crea la cartella per la versione precedente
        strDesktop = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\"
        ' Errors while preparing the desktop folder or the shortcut are ignored, so a missing
        ' shortcut does not count as a failed backup.
        Try


            ' The desktop folder is rebuilt on every run, so it only ever holds the shortcut to
            ' the newest backup.
            If Directory.Exists(strDesktop & "VStudioPreviousVersion") Then
                Directory.Delete(strDesktop & "VStudioPreviousVersion", True)
            End If
            Directory.CreateDirectory(strDesktop & "VStudioPreviousVersion")
            CreateShortCut(SelnovelPath & "VStudio" & strTime & "\Vstudio.exe", strDesktop & "VStudioPreviousVersion", "VstudioPreviousVersion")

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Uses the WScript.Shell COM object through late binding to write
    ''' ShortCutPath\ShortCutName.lnk pointing at TargetName. WindowStyle 1 asks the shell to open
    ''' the target in a normal window. Any COM or file error is swallowed, and the only caller
    ''' ignores the returned value.
    ''' </summary>
    Private Function CreateShortCut(ByVal TargetName As String, ByVal ShortCutPath As String, ByVal ShortCutName As String) As Boolean
        Try
            Dim WsShell As Object = CreateObject("WScript.Shell")
            Dim Shortcut As Object
            Shortcut = WsShell.CreateShortcut(ShortCutPath & "\" & ShortCutName & ".lnk")
            Shortcut.TargetPath = TargetName
            Shortcut.WindowStyle = 1
            Shortcut.Save()

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Checks the ten process names in turn and returns True at the first one with at least one
    ''' running instance. GetProcessesByName takes the name without the ".exe" extension.
    ''' </summary>
    Private Function VStudioAttivo() As Boolean
        If Process.GetProcessesByName("Create").Length > 0 Then Return True
        If Process.GetProcessesByName("SmartCut").Length > 0 Then Return True
        If Process.GetProcessesByName("EasyBox").Length > 0 Then Return True
        If Process.GetProcessesByName("ImageCut").Length > 0 Then Return True
        If Process.GetProcessesByName("Diagnostic").Length > 0 Then Return True
        If Process.GetProcessesByName("MatDB").Length > 0 Then Return True
        If Process.GetProcessesByName("WelraDor").Length > 0 Then Return True
        If Process.GetProcessesByName("VStudio").Length > 0 Then Return True
        If Process.GetProcessesByName("VDriver").Length > 0 Then Return True
        If Process.GetProcessesByName("PatternCut").Length > 0 Then Return True

        Return False
    End Function
    ''' <summary>
    ''' Confirms with the user and then ends the process at once with End. Nothing has been changed
    ''' on disk if this is pressed before Continue.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        If MsgBox("Close VStudio Upgrade Setup?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Exit Setup") = MsgBoxResult.Yes Then End
    End Sub

    ''' <summary>
    ''' Merges tool settings into the package. For each installed tool, the package tool with the
    ''' same ToolCode takes the installed value of every numbered parameter that upgTools.ini does
    ''' NOT list. A listed number keeps the package's new value. UpdateFieldsException.CSV rows then
    ''' copy chosen properties by name, and the package list is written back to the package
    ''' tools.xml.
    ''' </summary>
    Private Sub aggiornaTools()
        ' Holds a property value between the read loop and the write loop of each exception row.
        Dim value As Object
        ' Clears IsDefault, Enabled and DefaultOutside in the package file before the list is
        ' loaded below. Package tools with no installed counterpart therefore keep these flags
        ' False, while matched tools get the installed flags unless "0", "1" or "23" is listed.
        ImpostaTuttiToolsDefaulteEnabledAFalse()
        'Aggiorna solo i parametri scelti

        Dim lstSelectedParams() As String = File.ReadAllLines(LocalPath & "\upgTools.ini")
        ' The package list: it is edited in place and written back at the end.
        Dim lstToolsOld As List(Of VStudioClass.Tools) = VStudioClass.Tools.LoadToolsFromFile(LocalPath & "\vstudio\settings\tools.xml", False)
        ' The installed list, used as the source of values; it is never written.
        Dim fileTools As List(Of VStudioClass.Tools) = VStudioClass.Tools.LoadToolsFromFile(VStudioPath & "\settings\tools.xml", False)
        'legge tutti i tool
        For Each toolF In fileTools
            'legge tutti i tool
            For Each toolO In lstToolsOld
                If toolF.ToolCode = toolO.ToolCode Then
                    aggiornaInterfaccia()
                    DoEvents(Dispatcher)
                    lblMess.Content = "Updating tool " & toolO.ToolCode
                    DoEvents(Dispatcher)

                    ' Contains matches whole lines of the ini file exactly, so "2 " with a
                    ' trailing space does not match "2". For example, an ini with the lines "2"
                    ' and "3" keeps the package's VGrooveOffsetA and VGrooveOffsetR and copies
                    ' every other parameter from the installed tool.
                    If Not lstSelectedParams.Contains("0") Then toolO.IsDefault = toolF.IsDefault
                    If Not lstSelectedParams.Contains("1") Then toolO.Enabled = toolF.Enabled

                    If Not lstSelectedParams.Contains("2") Then toolO.VGrooveOffsetA = toolF.VGrooveOffsetA
                    If Not lstSelectedParams.Contains("3") Then toolO.VGrooveOffsetR = toolF.VGrooveOffsetR

                    If Not lstSelectedParams.Contains("4") Then toolO.BorderDistancesCW = toolF.BorderDistancesCW
                    If Not lstSelectedParams.Contains("5") Then toolO.BorderDistancesCCW = toolF.BorderDistancesCCW
                    If Not lstSelectedParams.Contains("6") Then toolO.OvercutActivationHeight = toolF.OvercutActivationHeight
                    If Not lstSelectedParams.Contains("7") Then toolO.StopAnticipatoOvercut = toolF.StopAnticipatoOvercut

                    If Not lstSelectedParams.Contains("8") Then toolO.RoxyZCorrection = toolF.RoxyZCorrection
                    If Not lstSelectedParams.Contains("9") Then toolO.ZeroBlade = toolF.ZeroBlade

                    If Not lstSelectedParams.Contains("10") Then toolO.KResizingDiritto = toolF.KResizingDiritto
                    If Not lstSelectedParams.Contains("11") Then toolO.KResizingRovescio = toolF.KResizingRovescio

                    If Not lstSelectedParams.Contains("12") Then toolO.CorrectionStart = toolF.CorrectionStart
                    If Not lstSelectedParams.Contains("13") Then toolO.CorrectionEnd = toolF.CorrectionEnd
                    If Not lstSelectedParams.Contains("14") Then toolO.correctionStartVGCW = toolF.correctionStartVGCW
                    If Not lstSelectedParams.Contains("15") Then toolO.correctionStartVGCW = toolF.correctionStartVGCW

                    If Not lstSelectedParams.Contains("16") Then toolO.CorrectionEndVGCW = toolF.CorrectionEndVGCW
                    If Not lstSelectedParams.Contains("17") Then toolO.CorrectionStartVGCCW = toolF.CorrectionStartVGCCW
                    If Not lstSelectedParams.Contains("18") Then toolO.CorrectionEndVGCCW = toolF.CorrectionEndVGCCW

                    If Not lstSelectedParams.Contains("19") Then toolO.OffsetX = toolF.OffsetX
                    If Not lstSelectedParams.Contains("20") Then toolO.OffsetY = toolF.OffsetY
                    If Not lstSelectedParams.Contains("21") Then toolO.WaitToolDown = toolF.WaitToolDown

                    If Not lstSelectedParams.Contains("22") Then toolO.OpenAngleCorrection = toolF.OpenAngleCorrection
                    If Not lstSelectedParams.Contains("23") Then toolO.DefaultOutside = toolF.DefaultOutside

                    If Not lstSelectedParams.Contains("25") Then toolO.TipCorrection = toolF.TipCorrection

                    If Not lstSelectedParams.Contains("26") Then toolO.CorrectionStartReverseCut = toolF.CorrectionStartReverseCut
                    If Not lstSelectedParams.Contains("27") Then toolO.CorrectionEndReverseCut = toolF.CorrectionEndReverseCut
                    If Not lstSelectedParams.Contains("28") Then toolO.OpenAngleCorrectionEnd = toolF.OpenAngleCorrectionEnd

                    If Not lstSelectedParams.Contains("29") Then toolO.VCutOffset = toolF.VCutOffset
                    If Not lstSelectedParams.Contains("30") Then toolO.RoxyZCorrection2 = toolF.RoxyZCorrection2
                    If Not lstSelectedParams.Contains("31") Then toolO.OpenAngleCorrectionEndRevC = toolF.OpenAngleCorrectionEndRevC

                    If Not lstSelectedParams.Contains("32") Then toolO.OpenAngleCorrectionRevC = toolF.OpenAngleCorrectionRevC
                    If Not lstSelectedParams.Contains("33") Then toolO.ZeroHeadDepth = toolF.ZeroHeadDepth
                    If Not lstSelectedParams.Contains("34") Then toolO.BitCode = toolF.BitCode

                    If Not lstSelectedParams.Contains("35") Then toolO.Tempo_Attesa_Lama_Alta = toolF.Tempo_Attesa_Lama_Alta
                    If Not lstSelectedParams.Contains("36") Then toolO.Tempo_Attesa_Lama_Bassa = toolF.Tempo_Attesa_Lama_Bassa
                    If Not lstSelectedParams.Contains("37") Then toolO.Tempo_Attesa_Lama_Bassa_Corners = toolF.Tempo_Attesa_Lama_Bassa_Corners
                    If Not lstSelectedParams.Contains("38") Then toolO.ExternalAdjustmentX = toolF.ExternalAdjustmentX
                    If Not lstSelectedParams.Contains("39") Then toolO.ExternalAdjustmentY = toolF.ExternalAdjustmentY
                    If Not lstSelectedParams.Contains("40") Then toolO.DefaultSideCut = toolF.DefaultSideCut
                    If Not lstSelectedParams.Contains("41") Then toolO.IgnoreHeadDepthMessage = toolF.IgnoreHeadDepthMessage

                    If Not lstSelectedParams.Contains("42") Then toolO.OffsetX_Blade2 = toolF.OffsetX_Blade2
                    If Not lstSelectedParams.Contains("43") Then toolO.OffsetY_Blade2 = toolF.OffsetY_Blade2


                    'Legge le eccezioni nella definizione del campo
                    If Not File.Exists(VStudioPath & "\settings\UpdateFieldsException.CSV") Then Exit For
                    ' The file is re-read for every matched tool. If it is absent, Exit For ends
                    ' the search through package tools for this installed tool, the same effect as
                    ' the Exit For after the rows are applied.
                    Dim FieldExceptionLines() As String = File.ReadAllLines(VStudioPath & "\settings\UpdateFieldsException.CSV")

                    'per ogni linea 

                    For Each FieldLine As String In FieldExceptionLines
                        'divide la linea in campi (usando ";") 1=category 2=code 3=field
                        Dim LineFields() As String = FieldLine.Split(CChar(";"))
                        'verifica che il primo campo sia del file da modificare
                        If LineFields(0).ToUpper.Trim = "TOOLS" AndAlso (LineFields(1).Trim = "*" Or toolF.ToolCode.ToUpper = LineFields(1).ToUpper) Then
                            '-verifica che il secondo campo sia * o corrisponda al codice
                            Dim painf As Reflection.PropertyInfo
                            'legge il campo

                            For Each painf In toolF.GetType().GetProperties()

                                ' Property names are compared in upper case after trimming the
                                ' third field. Category and property are checked only after the
                                ' first field equals TOOLS, and because Or does not short-circuit,
                                ' a TOOLS row with fewer than three fields throws
                                ' IndexOutOfRangeException into the catch of the Continue handler.
                                If painf.Name.ToUpper = LineFields(2).ToUpper.Trim Then
                                    value = painf.GetValue(toolF, Nothing)
                                End If
                            Next
                            'scrive il campo
                            Dim pa As Reflection.PropertyInfo
                            For Each pa In toolO.GetType().GetProperties()

                                If pa.Name.ToUpper = LineFields(2).ToUpper.Trim Then
                                    ' The row overrides the ini list. For example, a row
                                    ' "TOOLS;*;OffsetX" copies the installed OffsetX into every
                                    ' matched tool even when upgTools.ini lists "19". Both objects
                                    ' are Tools, so a name found on one is found on the other.
                                    pa.SetValue(toolO, value, Nothing)
                                End If

                            Next
                        End If
                    Next
                    ' ToolCodes are treated as unique: after the first match, the next installed
                    ' tool is taken.
                    Exit For
                End If
            Next

        Next


        ' Only the package list is written. An installed tool with no package counterpart is
        ' therefore dropped, and a package-only tool keeps its package values.
        VStudioClass.Tools.WriteToXmlToolsList(LocalPath & "\vstudio\settings\tools.xml", lstToolsOld)
    End Sub

    ''' <summary>
    ''' Machine counterpart of aggiornaTools. Package machines take installed values, matched by
    ''' Model, for every parameter number that upgMachines.ini does not list. Exception rows with
    ''' category MACHINEMODELS are then applied, and the package list is written back.
    ''' </summary>
    Private Sub aggiornaMacchina()
        Dim value As Object
        ' Run before the package list is loaded, so a package machine stays unselected unless a
        ' matching installed machine passes its Selected flag across under parameter 1.
        SettaTutteMacchineSelectedFalse()
        'Aggiorna solo i parametri scelti in upgMachines.INI

        'legge le macchine (base e upgrade)
        Dim lstBase As List(Of VStudioClass.MachineModel) = VStudioClass.MachineModel.GetMachineList(LocalPath & "\vstudio\settings")
        Dim lstDst As List(Of VStudioClass.MachineModel) = VStudioClass.MachineModel.GetMachineList(VStudioPath & "\settings")
        'legge le impostazioni da aggiornare
        Dim lstSelectedParams() As String = File.ReadAllLines(LocalPath & "\upgMachines.ini")
        For Each machineD In lstDst
            For Each machineS In lstBase
                If machineS.Model = machineD.Model Then
                    aggiornaInterfaccia()
                    DoEvents(Dispatcher)
                    lblMess.Content = "Updating machine " & machineD.Model
                    DoEvents(Dispatcher)
                    ' Parameter 1 covers both Selected and PLCModel. If "1" is listed, the package
                    ' keeps Selected False from the reset and PlcMod is left unchanged.
                    If Not lstSelectedParams.Contains("1") Then
                        machineS.Selected = machineD.Selected
                        If machineD.Selected Then
                            ' If several installed machines are selected, PlcMod ends up with the
                            ' last one found in installed-list order.
                            PlcMod = machineD.PLCModel
                            machineS.PLCModel = PlcMod
                        End If
                    End If

                    If Not lstSelectedParams.Contains("2") Then machineS.ZeroPezzo = machineD.ZeroPezzo
                    If Not lstSelectedParams.Contains("3") Then machineS.X_ZeroPezzoDX = machineD.X_ZeroPezzoDX
                    If Not lstSelectedParams.Contains("4") Then machineS.Z_ZeroPezzo = machineD.Z_ZeroPezzo
                    If Not lstSelectedParams.Contains("5") Then machineS.DistanzaBattutaCW = machineD.DistanzaBattutaCW
                    If Not lstSelectedParams.Contains("6") Then machineS.DistanzaBattutaCCW = machineD.DistanzaBattutaCCW
                    If Not lstSelectedParams.Contains("7") Then machineS.ZeroLama = machineD.ZeroLama
                    If Not lstSelectedParams.Contains("8") Then machineS.ProfonditàIncisione = machineD.ProfonditàIncisione

                    If Not lstSelectedParams.Contains("9") Then machineS.OffsetTesta2 = machineD.OffsetTesta2
                    If Not lstSelectedParams.Contains("10") Then machineS.OffsetCamera = machineD.OffsetCamera
                    If Not lstSelectedParams.Contains("11") Then machineS.Tempo_Attesa_Lama_Alta = machineD.Tempo_Attesa_Lama_Alta
                    If Not lstSelectedParams.Contains("12") Then machineS.Tempo_Attesa_Lama_Bassa = machineD.Tempo_Attesa_Lama_Bassa
                    If Not lstSelectedParams.Contains("13") Then machineS.Tempo_Attesa_Testa_Alta = machineD.Tempo_Attesa_Testa_Alta
                    If Not lstSelectedParams.Contains("14") Then machineS.Tempo_Attesa_Testa_Bassa = machineD.Tempo_Attesa_Testa_Bassa
                    If Not lstSelectedParams.Contains("15") Then machineS.Tempo_Attesa_Lama_Bassa_Corners = machineD.Tempo_Attesa_Lama_Bassa_Corners

                    If Not lstSelectedParams.Contains("16") Then machineS.Z_ZeroPezzo_Testa2 = machineD.Z_ZeroPezzo_Testa2
                    If Not lstSelectedParams.Contains("17") Then machineS.Tempo_Attesa_Lama_Bassa_Corners_Thin = machineD.Tempo_Attesa_Lama_Bassa_Corners_Thin
                    If Not lstSelectedParams.Contains("18") Then machineS.Tempo_Attesa_Lama_Bassa_Thin = machineD.Tempo_Attesa_Lama_Bassa_Thin
                    If Not lstSelectedParams.Contains("19") Then machineS.Tempo_Attesa_Lama_Alta_Thin = machineD.Tempo_Attesa_Lama_Alta_Thin
                    If Not lstSelectedParams.Contains("20") Then machineS.Tempo_Attesa_Testa_Bassa_Thin = machineD.Tempo_Attesa_Testa_Bassa_Thin
                    If Not lstSelectedParams.Contains("21") Then machineS.Tempo_Attesa_Testa_Alta_Thin = machineD.Tempo_Attesa_Testa_Alta_Thin

                    If Not lstSelectedParams.Contains("22") Then machineS.ParkPosition = machineD.ParkPosition
                    If Not lstSelectedParams.Contains("23") Then machineS.XY_HeadChangePosition = machineD.XY_HeadChangePosition
                    If Not lstSelectedParams.Contains("24") Then machineS.XY_BladeChangePosition = machineD.XY_BladeChangePosition
                    If Not lstSelectedParams.Contains("25") Then machineS.GradiRotazioneCamera = machineD.GradiRotazioneCamera

                    If Not lstSelectedParams.Contains("26") Then machineS.StepRatioX = machineD.StepRatioX
                    If Not lstSelectedParams.Contains("27") Then machineS.StepRatioY = machineD.StepRatioY
                    If Not lstSelectedParams.Contains("28") Then machineS.StepRatioC = machineD.StepRatioC

                    If Not lstSelectedParams.Contains("29") Then machineS.OffsetTastatore = machineD.OffsetTastatore
                    If Not lstSelectedParams.Contains("30") Then machineS.FixedTool = machineD.FixedTool

                    If Not lstSelectedParams.Contains("31") Then machineS.StepRatioU = machineD.StepRatioU
                    If Not lstSelectedParams.Contains("32") Then machineS.StepRatioV = machineD.StepRatioV

                    If Not lstSelectedParams.Contains("33") Then machineS.Velocità_G0 = machineD.Velocità_G0

                    'Legge le eccezioni nella definizione del campo
                    If File.Exists(VStudioPath & "\settings\UpdateFieldsException.CSV") Then
                        ' A MACHINEMODELS row applies when its second field is "*" or the
                        ' installed machine is selected. The second field is otherwise not
                        ' compared with the model, so any non-"*" code applies only to the
                        ' selected machine. Field names are matched in upper case, as in
                        ' aggiornaTools.
                        Dim FieldExceptionLines() As String = File.ReadAllLines(VStudioPath & "\settings\UpdateFieldsException.CSV")

                        'per ogni linea 

                        For Each FieldLine As String In FieldExceptionLines
                            'divide la linea in campi (usando ";") 1=category 2=code 3=field
                            Dim LineFields() As String = FieldLine.Split(CChar(";"))
                            'verifica che il primo campo sia del file da modificare
                            If LineFields(0).ToUpper.Trim = "MACHINEMODELS" AndAlso (LineFields(1).Trim = "*" Or machineD.Selected) Then
                                '-verifica che il secondo campo sia * o corrisponda al codice
                                Dim painf As Reflection.PropertyInfo
                                'legge il campo

                                For Each painf In machineD.GetType().GetProperties()

                                    If painf.Name.ToUpper = LineFields(2).ToUpper.Trim Then
                                        value = painf.GetValue(machineD, Nothing)
                                    End If
                                Next
                                'scrive il campo
                                Dim pa As Reflection.PropertyInfo
                                For Each pa In machineS.GetType().GetProperties()

                                    If pa.Name.ToUpper = LineFields(2).ToUpper.Trim Then
                                        ' Overrides the ini list in the same way as the tool rows:
                                        ' the named installed property is copied even if its
                                        ' number is listed.
                                        pa.SetValue(machineS, value, Nothing)
                                    End If

                                Next
                            End If
                        Next
                    End If

                    ' Copied for every matched machine whatever the ini or exception rows say, and
                    ' after them, so nothing can keep the package value.
                    machineS.TipoBloccaggi = machineD.TipoBloccaggi


                    Exit For
                End If
            Next

        Next

        ' As with tools, only package machines are written; installed-only models do not reach the
        ' new file.
        VStudioClass.MachineModel.WriteToXmlMachineList(LocalPath & "\vstudio\settings\MachineModels.xml", lstBase)
    End Sub
    ''' <summary>
    ''' Writes each machine's values into the element of the package machinemodels.xml whose Model
    ''' child matches, and saves the file once per matched machine. Str always uses "." as the
    ''' decimal separator and puts a space before non-negative numbers, so Str(2.5) &amp; "," &amp;
    ''' Str(-1) stores " 2.5,-1". xe is late-bound, so a missing child element fails with
    ''' NullReferenceException on SetValue.
    ''' </summary>
    Private Sub SaveUpgMachineList(ByVal lstMachine As List(Of VStudioClass.MachineModel))
        'salva solo quelli scelti
        Dim xmlDoc As XDocument = XDocument.Load(LocalPath & "\vstudio\settings\machinemodels.xml")

        For Each mac In lstMachine
            ' Each machine record is an element named "MachineModels" with a "Model" child; the
            ' first element whose Model matches is updated.
            For Each xe As Object In xmlDoc.Descendants("MachineModels")

                If xe.Element("Model").Value = mac.Model Then
                    DoEvents(Dispatcher)

                    lblMess.Content = "Saving machine " & mac.Model
                    DoEvents(Dispatcher)
                    xe.Element("Selected").SetValue(mac.Selected)

                    xe.Element("ZeroPezzo").SetValue(Str(mac.ZeroPezzo.X) & "," & Str(mac.ZeroPezzo.Y))
                    xe.Element("X_ZeroPezzoDX").SetValue(Str(mac.X_ZeroPezzoDX))
                    xe.Element("Z_ZeroPezzo").SetValue(Str(mac.Z_ZeroPezzo))
                    xe.Element("DistanzaBattutaCW").SetValue(Str(mac.DistanzaBattutaCW))
                    xe.Element("DistanzaBattutaCCW").SetValue(Str(mac.DistanzaBattutaCCW))
                    xe.Element("ZeroLama").SetValue(Str(mac.ZeroLama))
                    xe.Element("ProfonditàIncisione").SetValue(Str(mac.ProfonditàIncisione))

                    xe.Element("OffsetTesta2").SetValue(Str(mac.OffsetTesta2.X) & "," & Str(mac.OffsetTesta2.Y))
                    xe.Element("OffsetCamera").SetValue(Str(mac.OffsetCamera.X) & "," & Str(mac.OffsetCamera.Y))
                    xe.Element("Tempo_Attesa_Lama_Alta").SetValue(Str(mac.Tempo_Attesa_Lama_Alta))
                    xe.Element("Tempo_Attesa_Lama_Bassa").SetValue(Str(mac.Tempo_Attesa_Lama_Bassa))
                    xe.Element("Tempo_Attesa_Testa_Alta").SetValue(Str(mac.Tempo_Attesa_Testa_Alta))
                    xe.Element("Tempo_Attesa_Testa_Bassa").SetValue(Str(mac.Tempo_Attesa_Testa_Bassa))
                    xe.Element("Tempo_Attesa_Lama_Bassa_Corners").SetValue(Str(mac.Tempo_Attesa_Lama_Bassa_Corners))

                    'thin
                    xe.Element("Z_ZeroPezzo_Testa2").SetValue(Str(mac.Z_ZeroPezzo_Testa2))
                    xe.Element("Tempo_Attesa_Lama_Alta_Thin").SetValue(Str(mac.Tempo_Attesa_Lama_Alta_Thin))
                    xe.Element("Tempo_Attesa_Lama_Bassa_Thin").SetValue(Str(mac.Tempo_Attesa_Lama_Bassa_Thin))
                    xe.Element("Tempo_Attesa_Testa_Alta_Thin").SetValue(Str(mac.Tempo_Attesa_Testa_Alta_Thin))
                    xe.Element("Tempo_Attesa_Testa_Bassa_Thin").SetValue(Str(mac.Tempo_Attesa_Testa_Bassa_Thin))
                    xe.Element("Tempo_Attesa_Lama_Bassa_Corners_Thin").SetValue(Str(mac.Tempo_Attesa_Lama_Bassa_Corners_Thin))
                    'thin

                    xe.Element("ParkPosition").SetValue(CInt(mac.ParkPosition))
                    xe.Element("XY_HeadChangePosition").SetValue(Str(mac.XY_HeadChangePosition.X) & "," & Str(mac.XY_HeadChangePosition.Y))
                    xe.Element("XY_BladeChangePosition").SetValue(Str(mac.XY_BladeChangePosition.X) & "," & Str(mac.XY_BladeChangePosition.Y))
                    xe.Element("GradiRotazioneCamera").SetValue(mac.GradiRotazioneCamera)

                    xe.Element("StepRatioX").SetValue(Str(mac.StepRatioX))
                    xe.Element("StepRatioY").SetValue(Str(mac.StepRatioY))
                    xe.Element("StepRatioC").SetValue(Str(mac.StepRatioC))

                    xe.Element("OffsetTastatore").SetValue(Str(mac.OffsetTastatore))
                    xe.Element("FixedTool").SetValue(mac.FixedTool)

                    ' Saving inside the loop rewrites the whole file after every matched machine,
                    ' so ten matches mean ten saves.
                    xmlDoc.Save(LocalPath & "\vstudio\settings\machinemodels.xml")
                    aggiornaInterfaccia()

                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Loads the package machinemodels.xml, sets the Selected child of every machine record to
    ''' False and saves it. A record without a Selected child makes the late-bound call throw.
    ''' </summary>
    Private Sub SettaTutteMacchineSelectedFalse()
        Dim xmlDoc As XDocument = XDocument.Load(LocalPath & "\vstudio\settings\machinemodels.xml")
        For Each xe As Object In xmlDoc.Descendants("MachineModels")
            xe.Element("Selected").SetValue(False)
        Next
        xmlDoc.Save(LocalPath & "\vstudio\settings\machinemodels.xml")
    End Sub
    ''' <summary>
    ''' Writes each tool's values into the package tools.xml element whose ToolCode matches and
    ''' saves after each one. Some values pass through Str (period decimal, leading space when
    ''' non-negative), while others go straight to SetValue, which XElement formats in XML form,
    ''' such as "true" for booleans. Elements not set here, such as OffsetX_Blade2, keep whatever
    ''' the file already held.
    ''' </summary>
    Public Sub SaveUpgToolsList(ByVal lstTools As List(Of VStudioClass.Tools))
        Dim xmlDoc As XDocument = XDocument.Load(LocalPath & "\vstudio\settings\tools.xml")
        For Each tool In lstTools
            For Each xe As Object In xmlDoc.Descendants("Tools")
                If xe.Element("ToolCode").Value = tool.ToolCode Then
                    With tool
                        DoEvents(Dispatcher)
                        lblMess.Content = "Saving tool " & tool.ToolCode
                        DoEvents(Dispatcher)
                        xe.Element("ToolCode").SetValue(.ToolCode)
                        xe.Element("IsDefault").SetValue(.IsDefault)
                        xe.Element("Enabled").SetValue(.Enabled)
                        xe.Element("VGrooveOffsetA").SetValue(Str(tool.VGrooveOffsetA))
                        xe.Element("VGrooveOffsetR").SetValue(Str(tool.VGrooveOffsetR))
                        xe.Element("BorderDistancesCW").SetValue(Str(tool.BorderDistancesCW))
                        xe.Element("BorderDistancesCCW").SetValue(Str(tool.BorderDistancesCCW))
                        xe.Element("OvercutActivationHeight").SetValue(Str(tool.OvercutActivationHeight))
                        xe.Element("StopAnticipatoOvercut").SetValue(Str(tool.StopAnticipatoOvercut))
                        xe.Element("RoxyZCorrection").SetValue(Str(tool.RoxyZCorrection))
                        xe.Element("ZeroBlade").SetValue(Str(tool.ZeroBlade))
                        xe.Element("KResizingDiritto").SetValue(Str(tool.KResizingDiritto))
                        xe.Element("KResizingRovescio").SetValue(Str(tool.KResizingRovescio))
                        xe.Element("CorrectionStart").SetValue(Str(tool.CorrectionStart))
                        xe.Element("CorrectionEnd").SetValue(Str(tool.CorrectionEnd))
                        xe.Element("CorrectionStartVGCW").SetValue(Str(tool.correctionStartVGCW))
                        xe.Element("CorrectionEndVGCW").SetValue(Str(tool.CorrectionEndVGCW))
                        xe.Element("CorrectionStartVGCCW").SetValue(Str(tool.CorrectionStartVGCCW))
                        xe.Element("CorrectionEndVGCCW").SetValue(Str(tool.CorrectionEndVGCCW))
                        xe.Element("OffsetX").SetValue(Str(tool.OffsetX))
                        xe.Element("OffsetY").SetValue(Str(tool.OffsetY))
                        xe.Element("WaitToolDown").SetValue(Str(tool.WaitToolDown))

                        xe.Element("OpenAngleCorrection").SetValue(Str(tool.OpenAngleCorrection))
                        xe.Element("DefaultOutside").SetValue(.DefaultOutside)
                        xe.Element("TipCorrection").SetValue(.TipCorrection)
                        xe.Element("CorrectionStartReverseCut").SetValue(.CorrectionStartReverseCut)
                        xe.Element("CorrectionEndReverseCut").SetValue(.CorrectionEndReverseCut)
                        xe.Element("OpenAngleCorrectionEnd").SetValue(.OpenAngleCorrectionEnd)


                        xe.Element("VCutOffset").SetValue(.VCutOffset)
                        xe.Element("RoxyZCorrection2").SetValue(.RoxyZCorrection2)
                        xe.Element("OpenAngleCorrectionEndRevC").SetValue(.OpenAngleCorrectionEndRevC)

                        xe.Element("OpenAngleCorrectionRevC").SetValue(.OpenAngleCorrectionRevC)
                        xe.Element("ZeroHeadDepth").SetValue(.ZeroHeadDepth)
                        xe.Element("BitCode").SetValue(.BitCode)

                        xe.Element("Tempo_Attesa_Lama_Alta").SetValue(.Tempo_Attesa_Lama_Alta)
                        xe.Element("Tempo_Attesa_Lama_Bassa").SetValue(.Tempo_Attesa_Lama_Bassa)
                        xe.Element("Tempo_Attesa_Lama_Bassa_Corners").SetValue(.Tempo_Attesa_Lama_Bassa_Corners)

                        xe.Element("ExternalAdjustmentX").SetValue(Str(tool.ExternalAdjustmentX))
                        xe.Element("ExternalAdjustmentY").SetValue(Str(tool.ExternalAdjustmentY))
                        xe.Element("DefaultSideCut").SetValue(.DefaultSideCut)
                        xe.Element("IgnoreHeadDepthMessage").SetValue(.IgnoreHeadDepthMessage)
                    End With
                    ' The file is saved per matched tool, so the number of saves equals the number
                    ' of matched tools.
                    xmlDoc.Save(LocalPath & "\vstudio\settings\tools.xml")
                    aggiornaInterfaccia()
                    Exit For
                End If
            Next

        Next
    End Sub
    ''' <summary>
    ''' Clears IsDefault, Enabled and DefaultOutside on every Tools element of the package
    ''' tools.xml, so that aggiornaTools starts from all flags off.
    ''' </summary>
    Public Sub ImpostaTuttiToolsDefaulteEnabledAFalse()
        Dim xmlDoc As XDocument = XDocument.Load(LocalPath & "\vstudio\settings\tools.xml")
        For Each xe As Object In xmlDoc.Descendants("Tools")
            xe.Element("IsDefault").SetValue(False)
            xe.Element("Enabled").SetValue(False)
            xe.Element("DefaultOutside").SetValue(False)
        Next
        xmlDoc.Save(LocalPath & "\vstudio\settings\tools.xml")
    End Sub

    ''' <summary>
    ''' Fills in blade wait times for package tools that have no wait times of their own. It uses
    ''' the first machine marked Selected in the installed settings, not in the merged package, and
    ''' copies its three blade wait times onto every tool that has all three set to -1000.
    ''' </summary>
    Private Sub SpostaParametriFromMachineToTools()
        Dim curMach As VStudioClass.MachineModel

        Dim tools As List(Of VStudioClass.Tools) = VStudioClass.Tools.LoadToolsFromFile(LocalPath & "\vstudio\settings\tools.xml", False)
        Dim machines As List(Of VStudioClass.MachineModel) = VStudioClass.MachineModel.GetMachineList(VStudioPath & "\settings")
        For Each mac In machines
            If mac.Selected Then
                curMach = mac
                Exit For
            End If
        Next
        ' curMach is only assigned inside the loop, so it is Nothing when no installed machine is
        ' selected, and the tools are left unchanged.
        If curMach Is Nothing Then Exit Sub
        For Each tool In tools
            ' All three must be -1000. A tool with -1000, -1000, -1000 and a machine with 200,
            ' 150, 300 ends with 200, 150, 300, but a tool with only one of them at -1000 keeps
            ' all three.
            If tool.Tempo_Attesa_Lama_Alta = -1000 And tool.Tempo_Attesa_Lama_Bassa = -1000 And tool.Tempo_Attesa_Lama_Bassa_Corners = -1000 Then
                tool.Tempo_Attesa_Lama_Alta = curMach.Tempo_Attesa_Lama_Alta
                tool.Tempo_Attesa_Lama_Bassa = curMach.Tempo_Attesa_Lama_Bassa
                tool.Tempo_Attesa_Lama_Bassa_Corners = curMach.Tempo_Attesa_Lama_Bassa_Corners
            End If
        Next
        ' The tools are the merged package list that aggiornaTools saved, so this keeps its result.
        SaveUpgToolsList(tools)
    End Sub
    ''' <summary>
    ''' Copies five installed settings files into the package, copies the package tree over the
    ''' installation, refreshes and runs the accessory programs, may run pum.exe, and finally
    ''' deletes the package folders.
    ''' </summary>
    Private Sub CopiaFile()
        Dim num As Integer = 1
        lblMess.Content = "Copying files"
        DoEvents(Dispatcher)

        LocalPath = My.Application.Info.DirectoryPath
        VStudioPath = Environment.GetEnvironmentVariable("SystemRoot").ToUpper.Replace("WINDOWS", "") & "SELNOVEL\VSTUDIO"
        ' Copying these installed files into the package first means the package copy below writes
        ' them back unchanged, so these settings survive the upgrade. A file missing from the
        ' installation is simply skipped.
        If File.Exists(VStudioPath & "\Settings\EBsettings.XML") Then
            File.Copy(VStudioPath & "\Settings\EBsettings.XML", LocalPath & "\VSTUDIO\Settings\EBsettings.XML", True)
        End If
        If File.Exists(VStudioPath & "\Settings\ICsettings.XML") Then
            File.Copy(VStudioPath & "\Settings\ICsettings.XML", LocalPath & "\VSTUDIO\Settings\ICsettings.XML", True)
        End If
        If File.Exists(VStudioPath & "\Settings\CropMark.XML") Then
            File.Copy(VStudioPath & "\Settings\CropMark.XML", LocalPath & "\VSTUDIO\Settings\CropMark.XML", True)
        End If
        If File.Exists(VStudioPath & "\T1110.INI") Then
            File.Copy(VStudioPath & "\T1110.INI", LocalPath & "\VSTUDIO\T1110.INI", True)
        End If
        If File.Exists(VStudioPath & "\T1110.CFG") Then
            File.Copy(VStudioPath & "\T1110.CFG", LocalPath & "\VSTUDIO\T1110.CFG", True)
        End If

        ' Overwrites files that exist in both trees. Installed files with no package counterpart
        ' are left in place.
        CopyDirectory(LocalPath & "\VSTUDIO", VStudioPath)

        '      ACCESSORI

        Dim VBoxDestPath As String = Environment.GetEnvironmentVariable("SystemRoot").ToUpper.Replace("WINDOWS", "") & "SELNOVEL\ACCESSORIES"

        'carica la lista degli accessori
        Dim atlList() As String = File.ReadAllLines(LocalPath & "\accessories\atl.ini")
        ' Each non-empty line of atl.ini is a file name inside the package accessories folder. A
        ' line of spaces is not skipped and makes File.Copy fail.
        Dim applicazione As String

        'aggiorna le aplicazioni che vengono lanciare prima della copia dei file
        For Each applicazione In atlList

            'sovrascrive i file accessori
            If applicazione <> "" Then
                ' File.Copy does not create folders, so the SELNOVEL\ACCESSORIES folder must
                ' already exist or the copy throws into the catch of the Continue handler.
                File.Copy(LocalPath & "\ACCESSORIES\" & applicazione, VBoxDestPath & "\" & applicazione, True)

            End If
        Next
        ' A second pass runs the listed programs in file order from their copied location. Each
        ' one must exit before the next starts, and ShellandWait swallows launch errors, so one
        ' failing program does not stop setup.
        For Each applicazione In atlList

            If applicazione <> "" Then
                ShellandWait(VBoxDestPath & "\" & applicazione)
            End If
        Next

        'Copia manualmente PumSimulator

        Dim PumDestPath As String = Environment.GetEnvironmentVariable("SystemRoot").ToUpper.Replace("WINDOWS", "") & "SELNOVEL\ACCESSORIES"
        ' Copies pum.exe on its own before the whole accessories folder is copied with overwrite.
        ' Unlike File.Copy, CopyDirectory creates the destination folder when it is missing.
        File.Copy(LocalPath & "\ACCESSORIES\pum.exe", PumDestPath & "\pum.exe", True)
        My.Computer.FileSystem.CopyDirectory(LocalPath & "\ACCESSORIES", VBoxDestPath, True)

        Dim SimulatorUpdate As String = File.ReadAllText(LocalPath & "\accessories\pumNeeded.ini").ToUpper

        ' VB's And binds tighter than Or. pum.exe runs when the file says "S", or "BELDENO" with one
        ' of the three PLC models, or "SEH" with none of them. The text is upper-cased but not
        ' trimmed, so a trailing line break matches none of these.
        If SimulatorUpdate = "S" Or SimulatorUpdate = "BELDENO" And (PlcMod = PLC.CONDOR Or PlcMod = PLC.CW500_D2E1 Or PlcMod = PLC.CW500_D2E_TS) Or SimulatorUpdate = "SEH" And PlcMod <> PLC.CONDOR And PlcMod <> PLC.CW500_D2E1 And PlcMod <> PLC.CW500_D2E_TS Then
            ' Not inside a Try, so a missing pum.exe ends the setup through the outer catch. Setup
            ' waits here until pum.exe exits.
            Dim pumProcess As Process = Process.Start(PumDestPath & "\pum.exe")
            pumProcess.WaitForExit()
        End If

        'crea il file LastBackup se non esiste
        If Not File.Exists(VStudioPath & "\_LastBackup.DAT") Then File.WriteAllText(VStudioPath & "\_LastBackup.DAT", "EMPTY")


        ' The package folders are removed only when no debugger is attached, so a debugging run
        ' leaves the package in place for the next attempt.
        If Not Debugger.IsAttached Then
            Directory.Delete(LocalPath & "\VSTUDIO", True)
            Directory.Delete(LocalPath & "\ACCESSORIES", True)
        End If


    End Sub
    ''' <summary>
    ''' Recursive copy with overwrite. It creates each destination folder as needed, copies files
    ''' before descending into subfolders, and advances the progress bar once per file. Setting
    ''' delay to 1 means 500 files cost about half a second of sleep instead of 75 seconds at 150
    ''' ms, and the lower delay stays in effect afterwards.
    ''' </summary>
    Private Sub CopyDirectory(ByVal sourcePath As String, ByVal destPath As String)
        delay = 1
        If Not Directory.Exists(destPath) Then
            Directory.CreateDirectory(destPath)
        End If

        For Each sourceFile As String In Directory.GetFiles(sourcePath)
            Dim dest As String = Path.Combine(destPath, Path.GetFileName(sourceFile))
            File.Copy(sourceFile, dest, True)
            aggiornaInterfaccia()
        Next

        For Each folder As String In Directory.GetDirectories(sourcePath)
            Dim dest As String = Path.Combine(destPath, Path.GetFileName(folder))
            CopyDirectory(folder, dest)
        Next
    End Sub
    ''' <summary>
    ''' Invokes an empty delegate synchronously at Background priority. Invoke returns only after
    ''' the dispatcher has handled queued work of higher priority, including input and rendering, so
    ''' the window repaints before the caller continues. It blocks if called off the UI thread.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background, New Object() {})
    End Sub

    Private Shared Sub DoEventsHandler()
    End Sub

    ''' <summary>
    ''' Repeats aggiornaInterfaccia with no exit condition, so it returns only if an exception
    ''' leaves the loop.
    ''' </summary>
    Private Sub AggiornaInterfacciaCiclo()
        While True
            aggiornaInterfaccia()
        End While
    End Sub

    ''' <summary>
    ''' One progress tick: pump, sleep delay ms on the calling thread, advance, pump again. The bar
    ''' wraps, so with a maximum of 100 the values run 99, 100, 1, 2; 0 is never shown after the
    ''' first wrap.
    ''' </summary>
    Private Sub aggiornaInterfaccia()
        DoEvents(Dispatcher)
        Thread.Sleep(delay)
        If MainProgressBar.Value = MainProgressBar.Maximum Then MainProgressBar.Value = 0
        MainProgressBar.Value += 1

        DoEvents(Dispatcher)
    End Sub
    ''' <summary>
    ''' Starts the program and blocks the calling thread, here the UI thread, until it exits. Any
    ''' failure to start or wait is swallowed and the method returns normally.
    ''' </summary>
    Public Sub ShellandWait(ByVal ProcessPath As String)
        Try
            'Set ProcessInfo to the ProcessStartInfo of the Process

            Dim p As New Process

            'Startup Information for the process [In this case the application]
            p.StartInfo.FileName = ProcessPath
            ' Only takes effect when the OS shell is used to start the program.
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal


            'Start the process
            p.Start()

            'Wait for user to finish then continue
            p.WaitForExit()
            ' Releases the process handle after exit.
            p.Close()

        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Returns False at the first of thirteen executables or libraries whose installed FileVersion
    ''' is higher than the packaged one, and True if none is. A file is compared only when it exists
    ''' in both places. A file without a version string, or with a non-numeric last part, throws
    ''' into the catch of the Continue handler.
    ''' </summary>
    Private Function CheckDowngrade() As Boolean

        'SmartCut
        If File.Exists(VStudioPath & "\SmartCut.exe") AndAlso File.Exists(LocalPath & "\vstudio\SmartCut.exe") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\SmartCut.exe").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\SmartCut.exe").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If
        'VBox
        If File.Exists(VStudioPath & "\Create.exe") AndAlso File.Exists(LocalPath & "\vstudio\Create.exe") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\Create.exe").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\Create.exe").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If
        'Ebox
        If File.Exists(VStudioPath & "\EasyBox.exe") AndAlso File.Exists(LocalPath & "\vstudio\EasyBox.exe") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\EasyBox.exe").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\EasyBox.exe").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If

        'Imagecut

        If File.Exists(VStudioPath & "\ImageCut.exe") AndAlso File.Exists(LocalPath & "\vstudio\ImageCut.exe") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\ImageCut.exe").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\ImageCut.exe").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If
        ''diagnostic
        If File.Exists(VStudioPath & "\Diagnostic.exe") AndAlso File.Exists(LocalPath & "\vstudio\Diagnostic.exe") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\Diagnostic.exe").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\Diagnostic.exe").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If
        '' Selnovel Settings
        If File.Exists(VStudioPath & "\WelraDor.exe") AndAlso File.Exists(LocalPath & "\vstudio\WelraDor.exe") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\WelraDor.exe").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\WelraDor.exe").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If
        ''matdb
        If File.Exists(VStudioPath & "\MatDB.exe") AndAlso File.Exists(LocalPath & "\vstudio\MatDB.exe") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\MatDB.exe").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\MatDB.exe").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If
        ''VDriver
        If File.Exists(VStudioPath & "\VDriver.exe") AndAlso File.Exists(LocalPath & "\vstudio\VDriver.exe") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\VDriver.exe").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\VDriver.exe").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If

        '' Trace.exe
        If File.Exists(VStudioPath & "\Trace.exe") AndAlso File.Exists(LocalPath & "\vstudio\Trace.exe") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\Trace.exe").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\Trace.exe").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If

        ' VSTUDIOWDLL
        If File.Exists(VStudioPath & "\VStudioWDLL.dll") AndAlso File.Exists(LocalPath & "\vstudio\VStudioWDLL.dll") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\VStudioWDLL.dll").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\VStudioWDLL.dll").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If
        'VStudioClassFW4.dll
        If File.Exists(VStudioPath & "\VStudioClassFW4.dll") AndAlso File.Exists(LocalPath & "\vstudio\VStudioClassFW4.dll") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\VStudioClassFW4.dll").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\VStudioClassFW4.dll").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If

        'VStudioClass.dll
        If File.Exists(VStudioPath & "\VStudioClass.dll") AndAlso File.Exists(LocalPath & "\vstudio\VStudioClass.dll") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\VStudioClass.dll").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\VStudioClass.dll").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If

        'WPFLibrary.dll
        If File.Exists(VStudioPath & "\0 WPFLibrary.dll") AndAlso File.Exists(LocalPath & "\vstudio\0 WPFLibrary.dll") Then
            Dim actualVersion As String = FileVersionInfo.GetVersionInfo(VStudioPath & "\0 WPFLibrary.dll").FileVersion
            Dim newVersion As String = FileVersionInfo.GetVersionInfo(LocalPath & "\vstudio\0 WPFLibrary.dll").FileVersion

            If CInt(actualVersion.Split(CChar(".")).Last) < 100 Then
                Dim v_ac As New System.Version(actualVersion)
                Dim v_new As New System.Version(newVersion)
                If v_ac > v_new Then Return False
            End If
        End If

        ' Reached only when no compared file is newer in the installation, including when none of
        ' the files exist in both places.
        Return True


    End Function

End Class
