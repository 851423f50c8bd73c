' Handles the preferences side of the main window: it writes machine model values back into an XML
' structure file, resets default folder paths, and restores factory settings files. It also makes
' timestamped restore point copies and maps tree view selections to tab pages. Tree items switch
' pages in TabPreferences or tabControlMachineSettings, and changing the TabPreferences page
' toggles the save buttons. The settings files sit under PathSettings, mostly in its settings
' subfolder, and the restore and restore point handlers copy whole files there rather than editing
' them.
Imports System.Windows
Imports System.IO
Imports VStudioClass
Imports dorvoNix

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Save Upg Machine List"
    ''' <summary>
    ''' For each machine in the list, finds the MachineModels element whose Model child equals the
    ''' machine's Model and overwrites its children with the machine's values. Numbers go through
    ''' Str, which always uses a period as the decimal separator and puts a leading space before
    ''' non-negative values, so a point of (12.5, 3) is stored as " 12.5, 3". Machines with no
    ''' matching element are skipped silently.
    ''' </summary>
    Private Sub SaveUpgMachineList(lstMachine As List(Of MachineModel), StructurePath As String, ValuePath As String)
        ' The whole file is loaded once and edited in memory; each matched element must already
        ' have every child written below, otherwise the late-bound Element call yields Nothing and
        ' SetValue throws.
        Dim StructureXML As XDocument = XDocument.Load(StructurePath)

        For Each m As MachineModel In lstMachine
            ' The loop variable is Object, so Element and SetValue are resolved at run time; each
            ' element named MachineModels is treated as one model record.
            For Each u As Object In StructureXML.Descendants("MachineModels")
                ' Only the first element with a matching Model is updated, because both branches
                ' below leave the inner loop after the first match.
                If u.Element("Model").Value = m.Model Then
                    u.Element("Selected").SetValue(m.Selected)
                    ' Points are stored as "X,Y" with a comma; this only parses back cleanly
                    ' because Str never writes a comma as the decimal separator.
                    u.Element("ZeroPezzo").SetValue(Str(m.ZeroPezzo.X) & "," & Str(m.ZeroPezzo.Y))
                    u.Element("X_ZeroPezzoDX").SetValue(Str(m.X_ZeroPezzoDX))
                    u.Element("Z_ZeroPezzo").SetValue(Str(m.Z_ZeroPezzo))
                    u.Element("DistanzaBattutaCW").SetValue(Str(m.DistanzaBattutaCW))
                    u.Element("DistanzaBattutaCCW").SetValue(Str(m.DistanzaBattutaCCW))
                    u.Element("ZeroLama").SetValue(Str(m.ZeroLama))
                    u.Element("ProfonditàIncisione").SetValue(Str(m.ProfonditàIncisione))
                    u.Element("OffsetTesta2").SetValue(Str(m.OffsetTesta2.X) & "," & Str(m.OffsetTesta2.Y))
                    u.Element("OffsetCamera").SetValue(Str(m.OffsetCamera.X) & "," & Str(m.OffsetCamera.Y))
                    u.Element("Tempo_Attesa_Lama_Alta").SetValue(Str(m.Tempo_Attesa_Lama_Alta))
                    u.Element("Tempo_Attesa_Lama_Bassa").SetValue(Str(m.Tempo_Attesa_Lama_Bassa))
                    u.Element("Tempo_Attesa_Testa_Alta").SetValue(Str(m.Tempo_Attesa_Testa_Alta))
                    u.Element("Tempo_Attesa_Testa_Bassa").SetValue(Str(m.Tempo_Attesa_Testa_Bassa))
                    ' The file is saved after every matched machine, so machines already processed
                    ' stay on disk even if a later one throws.
                    StructureXML.Save(StructurePath)

                    ' The values are already saved at this point; when X and Y of the zero point,
                    ' X_ZeroPezzoDX and DistanzaBattutaCCW are all zero, a line with the current
                    ' time (slashes turned into dashes) is appended to ZeroCheck.log in the
                    ' application folder.
                    If m.ZeroPezzo.X = 0 And m.ZeroPezzo.Y = 0 And m.X_ZeroPezzoDX = 0 And m.DistanzaBattutaCCW = 0 Then
                        File.AppendAllText(My.Application.Info.DirectoryPath & "\ZeroCheck.log", "SaveUpgMachine - " & Now.ToString.Replace("/", "-") & Environment.NewLine)
                        Exit For
                    End If
                    Exit For
                End If
            Next
        Next
    End Sub

#End Region

#Region "ButtonCommand"

    ''' <summary>
    ''' Only fills the path text boxes; nothing is written to disk until the settings are saved. Any
    ''' answer other than No proceeds, which with a Yes/No box means Yes.
    ''' </summary>
    Private Sub cmdResetPathToDefault_Click(sender As Object, e As RoutedEventArgs) Handles cmdResetPathToDefault.Click
        If MsgBox(Lingua.MLingua(7, "Reset paths's default values?"), vbQuestion + vbYesNo) <> vbNo Then
            txtDefaultPasspartoutPath.Text = "C:\Selnovel\Vstudio\passepartout"
            txtDefaultPLTPath.Text = "C:\Selnovel\Vstudio\Clipart"
            txtDefaultBoxPath.Text = "C:\Selnovel\Vstudio\Clipart"
            txtDefaultVXMLPath.Text = "C:\Selnovel\Vstudio\VXML"
            txtDefaultDeletedVXMLPath.Text = "C:\Selnovel\Vstudio\VXML\DELETED"
            txtDefaultCornerPath.Text = "C:\Selnovel\Vstudio\f-corner"
            txtDefaultTracePath.Text = "C:\Selnovel\Vstudio\Trace"
        End If
    End Sub

    ''' <summary>
    ''' All four initial files are checked before anything is copied, so a missing one stops the
    ''' restore with no file touched.
    ''' </summary>
    Private Sub MenuRestoreInitial_Click(sender As Object, e As RoutedEventArgs) Handles MenuRestoreInitial.Click
        If Not File.Exists(PathSettings & "\settings\initialsettings.xml") Then
            MsgBox(Lingua.MLingua(8, "Can't found InitialSettings.xml. Restore is impossibile"), MsgBoxStyle.Critical)
            Exit Sub
        End If
        If Not File.Exists(PathSettings & "\settings\initialtools.xml") Then
            MsgBox(Lingua.MLingua(8, "Can't found initialtools.xml. Restore is impossibile"), MsgBoxStyle.Critical)
            Exit Sub
        End If
        If Not File.Exists(PathSettings & "\settings\InitialToolsDetail.xml") Then
            MsgBox(Lingua.MLingua(8, "Can't found initialtoolsdetails.xml. Restore is impossibile"), MsgBoxStyle.Critical)
            Exit Sub
        End If
        If Not File.Exists(PathSettings & "\settings\initialmachinemodels.xml") Then
            MsgBox(Lingua.MLingua(8, "Can't found initialmachinemodels.xml. Restore is impossibile"), MsgBoxStyle.Critical)
            Exit Sub
        End If
        If MsgBox(Lingua.MLingua(9, "Restore Settings to initial configuration?"), vbYesNo + vbQuestion) = vbYes Then
            ' Each live file is first copied to a -old backup and then overwritten by its initial
            ' counterpart; overwrite is True, so earlier backups are replaced. A missing live file
            ' makes File.Copy throw and stops the remaining copies.
            File.Copy(PathSettings & "\settings\settings.xml", PathSettings & "\settings\settings-old.xml", True)
            File.Copy(PathSettings & "\settings\initialsettings.xml", PathSettings & "\settings\settings.xml", True)
            File.Copy(PathSettings & "\settings\tools.xml", PathSettings & "\settings\tools-old.xml", True)
            File.Copy(PathSettings & "\settings\initialtools.xml", PathSettings & "\settings\tools.xml", True)
            File.Copy(PathSettings & "\settings\ToolsDetail.xml", PathSettings & "\settings\ToolsDetail-old.xml", True)
            File.Copy(PathSettings & "\settings\InitialToolsDetail.xml", PathSettings & "\settings\ToolsDetail.xml", True)
            File.Copy(PathSettings & "\settings\MachineModels.xml", PathSettings & "\settings\MachineModels-old.xml", True)
            File.Copy(PathSettings & "\settings\initialmachinemodels.xml", PathSettings & "\settings\MachineModels.xml", True)
            ' Tool corrections are optional: any failure is ignored, and if the backup copy fails
            ' the initial file is not copied either.
            Try
                File.Copy(PathSettings & "\settings\ToolCorrections.xml", PathSettings & "\settings\ToolCorrections-old.xml", True)
                File.Copy(PathSettings & "\settings\initialToolCorrections.xml", PathSettings & "\settings\ToolCorrections.xml", True)
            Catch ex As Exception
            End Try
            MsgBox(Lingua.MLingua(10, "Settings restored. The program will be closed automaticatly!"), vbInformation)
            ' The window closes right after the restore, so the restored files are not reloaded
            ' into this window.
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Starts matdb.exe from the application folder; Process.Start throws if the file is not there.
    ''' </summary>
    Private Sub MenuMatDB_Click(sender As Object, e As RoutedEventArgs) Handles MenuMatDB.Click
        Dim dsiProcesso As New ProcessStartInfo
        dsiProcesso.FileName = My.Application.Info.DirectoryPath & "\matdb.exe"
        Process.Start(dsiProcesso)
    End Sub


#End Region

#Region "Treeview Selection"

    ''' <summary>
    ''' Regenerates the language file for the tab control on every page change. The materials page
    ''' has no save buttons, so Cancel is relabelled Exit there; cmdCancel only closes the window
    ''' either way.
    ''' </summary>
    Private Sub TabPreferences_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabPreferences.SelectionChanged
        GeneraFileLingua(TabPreferences, Me.Title)
        If TabPreferences.SelectedItem Is TabItemDefMatSizes Then 'Materials
            cmdSaveSettings.Visibility = Visibility.Hidden
            cmdSaveExit.Visibility = Visibility.Hidden
            cmdCancel.Content = Lingua.MLingua(1, "Exit")
        Else
            cmdSaveSettings.Visibility = Visibility.Visible
            cmdSaveExit.Visibility = Visibility.Visible
            cmdCancel.Content = Lingua.MLingua(2, "Exit Without Saving")
        End If
    End Sub

    ''' <summary>
    ''' Invoke runs synchronously at Background priority, so it returns only after the dispatcher
    ''' has worked through pending work of higher priority such as input and rendering; this lets
    ''' the UI repaint during a long loop on the UI thread.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler),
                        System.Windows.Threading.DispatcherPriority.Background)
    End Sub
    ''' <summary>
    ''' The empty body is intended; only the queueing at Background priority matters.
    ''' </summary>
    Private Shared Sub DoEventsHandler()
        ' do nothing
    End Sub

    Private Sub trvLanguages_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvLanguages.Selected
        TabPreferences.SelectedItem = TabItemLanguages
    End Sub

    ''' <summary>
    ''' Selected is a bubbling routed event, so it also fires when a child item is selected; the
    ''' IsSelected test makes the tab switch only for this item itself.
    ''' </summary>
    Private Sub trvEditor_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvEditor.Selected
        If trvEditor.IsSelected Then
            TabPreferences.SelectedItem = TabItemEditor
        End If
    End Sub

    Private Sub trvLayers_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvLayers.Selected
        TabPreferences.SelectedItem = TabItemLayers
    End Sub

    Private Sub trvBorders_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvBorders.Selected
        TabPreferences.SelectedItem = TabItemBorders
    End Sub

    Private Sub trvDefMatSizes_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvDefMatSizes.Selected
        TabPreferences.SelectedItem = TabItemDefMatSizes
    End Sub

    Private Sub trvClipArt_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvClipArt.Selected
        TabPreferences.SelectedItem = TabItemClipArt
    End Sub

    Private Sub trvPaths_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvPaths.Selected
        TabPreferences.SelectedItem = TabItemPath
    End Sub

    ''' <summary>
    ''' Same IsSelected test as the editor item, so selecting a child item does not jump to the
    ''' cuttings tab.
    ''' </summary>
    Private Sub TreeViewItem1_Selected(sender As Object, e As System.Windows.RoutedEventArgs) Handles TreeViewItem1.Selected
        If TreeViewItem1.IsSelected Then
            TabPreferences.SelectedItem = TabItemCuttings
        End If
    End Sub

    Private Sub trvCutting_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvCutting.Selected
        TabPreferences.SelectedItem = tabitemSmartCutCut
    End Sub

    Private Sub trvPoolPreferences_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvPers.Selected
        TabPreferences.SelectedItem = tabitemSmartCutPers
    End Sub

    Private Sub trvSCPreferences_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvSCPreferences.Selected
        TabPreferences.SelectedItem = tabitemSmartCutPref
    End Sub

    ''' <summary>
    ''' Machine settings pages are picked by index (0, 1 and 4 here), so reordering the tabs in the
    ''' markup changes which page each tree item opens.
    ''' </summary>
    Private Sub trvToolParameters_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvToolParameters.Selected
        tabControlMachineSettings.SelectedIndex = 0
    End Sub

    Private Sub trvMachParam_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvMachineParameters.Selected
        ' Any exception from selecting page 1 is swallowed and the current page stays.
        Try
            tabControlMachineSettings.SelectedIndex = 1
        Catch ex As Exception
        End Try
    End Sub

    Private Sub trvMachineTiming_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvMachineTiming.Selected
        tabControlMachineSettings.SelectedIndex = 4
    End Sub

    Private Sub trvText_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvText.Selected
        TabPreferences.SelectedItem = TabItemText
    End Sub

    Private Sub SVGSettings_Selected(sender As Object, e As RoutedEventArgs) Handles SVGSettings.Selected
        TabPreferences.SelectedItem = tabitemSVG
    End Sub

#End Region

#Region "Menu"

    Private Sub MenuSave_Click(sender As Object, e As RoutedEventArgs) Handles MenuSave.Click
        SalvaSetting()
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Copies the current settings, tools, machine models, materials, openings and related files
    ''' into the RestorePoint folder. Each copy gets a name stamped with month, day, year, hour and
    ''' minute, so a restore point is unique per minute.
    ''' </summary>
    Private Sub MenuCreatePoint_Click(sender As Object, e As RoutedEventArgs) Handles MenuCreatePoint.Click
        Dim Mese As String
        Dim Giorno As String
        Dim Ora As String
        Dim Minuti As String
        If MsgBox(Lingua.MLingua(11, "Sure to create a restore point with this settings?"), vbYesNo + vbQuestion) = vbNo Then Exit Sub
        ' Windows paths are case-insensitive, so the lowercase check and the capitalised create
        ' refer to the same folder.
        If Not Directory.Exists(PathSettings & "\restorepoint") Then
            Directory.CreateDirectory(PathSettings & "\RestorePoint")
        End If
        '*****GESTIONE SETTINGS*****
        If Now.Month.ToString.Length = 1 Then
            ' Month, day, hour and minute are padded to two digits so names sort and compare
            ' consistently.
            Mese = "0" & Now.Month
        Else
            Mese = Now.Month
        End If
        If Now.Day.ToString.Length = 1 Then
            Giorno = "0" & Now.Day
        Else
            Giorno = Now.Day
        End If
        If Now.Hour.ToString.Length = 1 Then
            Ora = "0" & Now.Hour
        Else
            Ora = Now.Hour
        End If
        If Now.Minute.ToString.Length = 1 Then
            Minuti = "0" & Now.Minute
        Else
            Minuti = Now.Minute
        End If
        ' For month 3, day 5, hour 9 and minute 7 this gives "Settings-03-05-<year> at 09 07.xml".
        Dim pathXml = PathSettings & "\RestorePoint\Settings-" & Mese & "-" & Giorno & "-" & Now.Year & " at " & Ora & " " & Minuti & ".xml"
        ' Only the settings copy is checked for an existing name; finding it aborts before any
        ' file is copied.
        If File.Exists(pathXml) Then
            MsgBox(Lingua.MLingua(12, "The file already exists! You can create a restore point for a minute"), vbExclamation)
            Exit Sub
        Else
            ' Every copy uses overwrite False, so File.Copy throws if a target with the same
            ' minute stamp already exists or a source file is missing.
            File.Copy(PathSettings & "\settings\settings.xml", pathXml, False)
        End If
        '*****GESTIONE UTENSILI*****
        pathXml = PathSettings & "\RestorePoint\Tools-" & Mese & "-" & Giorno & "-" & Now.Year & " at " & Ora & " " & Minuti & ".xml"
        File.Copy(PathSettings & "\settings\Tools.xml", pathXml, False)
        pathXml = PathSettings & "\RestorePoint\ToolsDetail-" & Mese & "-" & Giorno & "-" & Now.Year & " at " & Ora & " " & Minuti & ".xml"
        File.Copy(PathSettings & "\settings\ToolsDetail.xml", pathXml, False)
        pathXml = PathSettings & "\RestorePoint\MachineModels-" & Mese & "-" & Giorno & "-" & Now.Year & " at " & Ora & " " & Minuti & ".xml"
        File.Copy(PathSettings & "\settings\MachineModels.xml", pathXml, False)
        pathXml = PathSettings & "\RestorePoint\DefaultMats-" & Mese & "-" & Giorno & "-" & Now.Year & " at " & Ora & " " & Minuti & ".xml"
        ' DefaultMats.xml and DefaultOpenings.xml are read from the PathSettings root, not from
        ' its settings subfolder.
        File.Copy(PathSettings & "\DefaultMats.xml", pathXml, False)
        pathXml = PathSettings & "\RestorePoint\DefaultOpenings-" & Mese & "-" & Giorno & "-" & Now.Year & " at " & Ora & " " & Minuti & ".xml"
        File.Copy(PathSettings & "\DefaultOpenings.xml", pathXml, False)
        pathXml = PathSettings & "\RestorePoint\CropMark-" & Mese & "-" & Giorno & "-" & Now.Year & " at " & Ora & " " & Minuti & ".xml"
        File.Copy(PathSettings & "\settings\CropMark.xml", pathXml, False)
        pathXml = PathSettings & "\RestorePoint\EBSettings-" & Mese & "-" & Giorno & "-" & Now.Year & " at " & Ora & " " & Minuti & ".xml"
        File.Copy(PathSettings & "\settings\EBSettings.xml", pathXml, False)
        pathXml = PathSettings & "\RestorePoint\ICSettings-" & Mese & "-" & Giorno & "-" & Now.Year & " at " & Ora & " " & Minuti & ".xml"
        File.Copy(PathSettings & "\settings\ICSettings.xml", pathXml, False)
        ' Tool corrections and accessories are optional; a failure on the first copy also skips
        ' the second, and the error is discarded.
        Try
            pathXml = PathSettings & "\RestorePoint\ToolCorrections-" & Mese & "-" & Giorno & "-" & Now.Year & " at " & Ora & " " & Minuti & ".xml"
            File.Copy(PathSettings & "\settings\ToolCorrections.xml", pathXml, False)
            pathXml = PathSettings & "\RestorePoint\ToolAccessories-" & Mese & "-" & Giorno & "-" & Now.Year & " at " & Ora & " " & Minuti & ".xml"
            File.Copy(PathSettings & "\settings\ToolAccessories.xml", pathXml, False)

        Catch ex As Exception
        End Try
        ' The list refresh and the confirmation message appear only while the restore point page
        ' is open; otherwise the point is created silently.
        If TabPreferences.SelectedItem Is TabItemRestorePoint Then
            loadRestorePointInList("Settings-")
            MsgBox(Lingua.MLingua(13, "Restore point created!"), MsgBoxStyle.Information)
        End If
    End Sub

    Private Sub MenuRestorePoint_Click(sender As Object, e As RoutedEventArgs) Handles MenuRestorePoint.Click
        ' Fills the restore point list with the files whose names start with "Settings-".
        loadRestorePointInList("Settings-")
    End Sub

    Private Sub MenuInfo_Click(sender As Object, e As RoutedEventArgs) Handles MenuInfo.Click
        ' Shows the file version of WelraDor.exe in the application folder, not the version of the
        ' running assembly.
        Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\WelraDor.exe")
        ' FileVersion may be Nothing if the executable has no version resource; concatenation then
        ' shows only "WelraDor V.".
        Dim productVersion As String = versionInfo.FileVersion
        MsgBox("WelraDor V." & productVersion)
    End Sub

    Private Sub MenuExit_Click(sender As Object, e As RoutedEventArgs) Handles MenuExit.Click
        Me.Close()
    End Sub

#End Region

End Class
