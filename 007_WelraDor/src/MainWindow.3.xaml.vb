' Applies a colour theme, converts size fields when the unit of measure changes, saves settings
' and restores them from restore-point files. Unit conversion runs from the combo handler through
' ConvertUMText into ConvertUM, using the previous factor still held in txtConvertFactor. Saving
' always writes the EB, IC and CR settings before the main settings, then refreshes the last
' status bar item. Restoring first copies the current XML files to "-old" backups, then copies or
' merges every restore-point file that shares the selected point's last 23 characters, and closes
' the window. RestoreTools merges saved per-tool values onto the current tool list rather than
' replacing it.
Imports System.IO
Imports System.Xml
Imports VStudioClass
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading



Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Picks the theme dictionary by the upper-cased ColorTheme, so "green" and "Green" match
    ''' alike; a name outside the five cases leaves the current dictionaries untouched.
    ''' </summary>
    Private Sub CaricaTema()
        Select Case Me.MySettings.ColorTheme.ToUpper
            Case "GREEN"
                ' Clear drops every merged dictionary, not only an earlier theme, so after this
                ' the chosen theme is the only merged dictionary.
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim myResourceDictionaryUri As New Uri("./DiscoveryGreen.Xaml", UriKind.RelativeOrAbsolute)
                Dim myResourceDictionary As New ResourceDictionary
                myResourceDictionary.Source = myResourceDictionaryUri
                Application.Current.Resources.MergedDictionaries.Add(myResourceDictionary)
            Case "RED"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim myResourceDictionaryUri As New Uri("./DiscoveryRed.Xaml", UriKind.RelativeOrAbsolute)
                Dim myResourceDictionary As New ResourceDictionary
                myResourceDictionary.Source = myResourceDictionaryUri
                Application.Current.Resources.MergedDictionaries.Add(myResourceDictionary)
            Case "WHITE"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim myResourceDictionaryUri As New Uri("./DiscoveryWhite.Xaml", UriKind.RelativeOrAbsolute)
                Dim myResourceDictionary As New ResourceDictionary
                myResourceDictionary.Source = myResourceDictionaryUri
                Application.Current.Resources.MergedDictionaries.Add(myResourceDictionary)
            Case "BLUE"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim myResourceDictionaryUri As New Uri("./DiscoveryBlue.Xaml", UriKind.RelativeOrAbsolute)
                Dim myResourceDictionary As New ResourceDictionary
                myResourceDictionary.Source = myResourceDictionaryUri
                Application.Current.Resources.MergedDictionaries.Add(myResourceDictionary)
            Case "YELLOW"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim myResourceDictionaryUri As New Uri("./DiscoveryYellow.Xaml", UriKind.RelativeOrAbsolute)
                Dim myResourceDictionary As New ResourceDictionary
                myResourceDictionary.Source = myResourceDictionaryUri
                Application.Current.Resources.MergedDictionaries.Add(myResourceDictionary)
        End Select
    End Sub

    
    ''' <summary>
    ''' Converts each border and distance field from the old unit to the new one, keeping the
    ''' numeric size the same in millimetres.
    ''' </summary>
    Private Sub cboUm_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboUm.SelectionChanged
        Dim Form As String
        Try
            ' OldConv must be read before the factor text is overwritten below, otherwise old and
            ' new factors would be equal and nothing would convert. A non-numeric factor or a
            ' missing selection throws here and goes to the Catch.
            Dim OldConv As Double = CDbl(txtConvertFactor.Text)
            Dim NewConv As Double
            Select Case cboUm.SelectedItem.content.ToString.ToUpper
                Case "MM"
                    ' The factor is millimetres per unit (mm 1, cm 10, inch 25.4); the increment
                    ' is the step used for the up/down fields in that unit.
                    txtConvertFactor.Text = 1 'fattore
                    txtUpDownIncrement.Text = 1 'updowd
                    Form = "0.0"
                Case "INCH"
                    txtConvertFactor.Text = 25.4 'fattore
                    txtUpDownIncrement.Text = 0.125 'updowd
                    Form = "0.000"
                Case "CM"
                    txtConvertFactor.Text = 10 'fattore
                    txtUpDownIncrement.Text = 0.1 'updowd
                    Form = "0.00"
                Case Else
                    txtConvertFactor.Text = 1 'fattore
                    txtUpDownIncrement.Text = 1 'updowd
            End Select
            ' Example: switching from MM to INCH with 254 in a field gives OldConv 1 and NewConv
            ' 25.4, so the field becomes (1 / 25.4) * 254 = 10.
            NewConv = CDbl(txtConvertFactor.Text)
            ' Fields holding non-numeric text, such as an empty box, keep their text unchanged
            ' through ConvertUMText.
            updTopBorder.Text = ConvertUMText(updTopBorder.Text, OldConv, NewConv, Form)
            updBottomBorder.Text = ConvertUMText(updBottomBorder.Text, OldConv, NewConv, Form)
            updRightBorder.Text = ConvertUMText(updRightBorder.Text, OldConv, NewConv, Form)
            updLeftBorder.Text = ConvertUMText(updLeftBorder.Text, OldConv, NewConv, Form)
            updLayerDistances.Text = ConvertUMText(updLayerDistances.Text, OldConv, NewConv, Form)

            updEBBorderT.Text = ConvertUMText(updEBBorderT.Text, OldConv, NewConv, Form)
            updEBBorderR.Text = ConvertUMText(updEBBorderR.Text, OldConv, NewConv, Form)
            updEBBorderB.Text = ConvertUMText(updEBBorderB.Text, OldConv, NewConv, Form)
            updEBBorderL.Text = ConvertUMText(updEBBorderL.Text, OldConv, NewConv, Form)
        Catch ex As Exception
            ' On any failure the factor and increment fall back to the millimetre values, and the
            ' fields keep their current text, so the next change treats them as millimetres.
            txtConvertFactor.Text = 1
            txtUpDownIncrement.Text = 1
        End Try
    End Sub

    ''' <summary>
    ''' Scales Value by OldConv / NewConv, then Format rounds it to the decimals in formatString.
    ''' The formatted text is turned back into a Double, so only the rounding survives and trailing
    ''' zeros are lost. Example: 2 inches to cm gives (25.4 / 10) * 2 = 5.08 with "0.00".
    ''' </summary>
    Public Function ConvertUM(ByVal Value As Double, ByVal OldConv As Double, ByVal NewConv As Double, ByVal formatString As String) As Double
        'vecchia conversione/nuova conversione*valore
        Return Format((OldConv / NewConv) * Value, formatString)
    End Function

    ''' <summary>
    ''' Wraps ConvertUM for text boxes: only text that IsNumeric accepts is converted, and the
    ''' result comes back as a plain CStr string.
    ''' </summary>
    Private Function ConvertUMText(ByVal Value As String, ByVal OldConv As Double, ByVal NewConv As Double, ByVal formatString As String) As String
        If Not IsNumeric(Value) Then
            Return Value
        End If
        Return CStr(ConvertUM(CDbl(Value), OldConv, NewConv, formatString))
    End Function

    ''' <summary>
    ''' When no backup mode has been set yet, saving is blocked until the user picks one and its
    ''' target is ready. Passing that check unlocks the settings areas. After that the settings are
    ''' written, confirmed and the connection state is shown again.
    ''' </summary>
    Private Sub cmdSaveSettings_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSaveSettings.Click
        If Me.MySettings.BackupMode = EnumClass.BackupMode.None Then
            If Me.cboBackupMode.SelectedIndex = -1 Then
                'utente non seleziona il tipo di backup
                MsgBox(Lingua.MLingua(34, "NEED TO SET BACKUPMODE"), MsgBoxStyle.Critical)
                Exit Sub
            Else

                Dim UsbInit As Boolean = False
                ' Any removable drive with Vstudio.ini in its root counts as an initialised USB
                ' key; the loop checks every drive and does not stop at the first match.
                For Each dr As IO.DriveInfo In My.Computer.FileSystem.Drives
                    If dr.DriveType = IO.DriveType.Removable Then
                        If System.IO.File.Exists(dr.RootDirectory.FullName & "\Vstudio.ini") = True Then
                            UsbInit = True
                        End If
                    End If
                Next
                ' Index 0 is the USB choice and index 1 the network folder choice; each exits
                ' before anything is saved if its target is not ready.
                If Me.cboBackupMode.SelectedIndex = 0 And UsbInit = False Then
                    'utente seleziona USB e non è inizializzata la usb
                    MsgBox(Lingua.MLingua(35, "NEED TO INIT USB KEY"), MsgBoxStyle.Critical)
                    Exit Sub
                ElseIf Me.cboBackupMode.SelectedIndex = 1 And Me.txtLanPAth.Text.Trim = "" Then
                    'utente seleziona cartella di rete e non è avvalorata
                    MsgBox(Lingua.MLingua(36, "NEED TO INIT LAN PATH"), MsgBoxStyle.Critical)
                    Exit Sub
                End If
                ' These areas are enabled only after a valid first choice of backup mode.
                Me.trvPreferences.IsEnabled = True
                Me.TabItemMachineSettings.IsEnabled = True
                Me.TabItemUser.IsEnabled = True
                Me.grpLanguagesEMeasurement.IsEnabled = True
                Me.grpPos.IsEnabled = True
                Me.cmdSaveExit.IsEnabled = True
            End If
        End If
        ' DoEvents runs around each visibility change so the dispatcher can draw the saving label
        ' before the saves below run on this thread.
        DoEvents(Me.Dispatcher)
        Me.lblSaveSetting.Visibility = Windows.Visibility.Visible
        DoEvents(Me.Dispatcher)
        ' The same order of the four saves is used in cmdSaveExit_Click.
        SalvaSettingsEB() 'compresso
        SalvaSettingsIC() 'compresso
        SalvaSettingsCR() 'compresso
        SalvaSetting()
        MsgBox(Lingua.MLingua(3, "Settings saved!"), MsgBoxStyle.Information)
        DoEvents(Me.Dispatcher)
        Me.lblSaveSetting.Visibility = Windows.Visibility.Hidden
        DoEvents(Me.Dispatcher)
        ' Only the last item in StatusBar.Items is updated; a value other than 0, 1 or 2 leaves
        ' its text and colour as they were.
        Select Case RisultatoConnessione
            'RISULTATO CONNESSIONE '0 --> disconnesso, '1--> connesso, 2--> batchmode
            Case 0
                CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Content = "DISCONNECTED"
                CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Foreground = New SolidColorBrush(Colors.Red)
            Case 1
                CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Content = "CONNECTED"
                CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Foreground = New SolidColorBrush(Colors.Green)
            Case 2
                CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Content = "BATCH MODE"
                CType(StatusBar.Items(StatusBar.Items.Count - 1), System.Windows.Controls.Primitives.StatusBarItem).Foreground = New SolidColorBrush(Colors.LightBlue)
        End Select

    End Sub

    ''' <summary>
    ''' Saves in the same order as cmdSaveSettings_Click, but without the backup-mode check, the
    ''' message or the status bar refresh, then closes.
    ''' </summary>
    Private Sub cmdSaveExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSaveExit.Click
        SalvaSettingsEB()
        SalvaSettingsIC()
        SalvaSettingsCR()
        SalvaSetting()
        Me.Close()
    End Sub

    Private Sub cmdRestorePoint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdRestorePoint.Click
        ' Only an explicit No cancels; a Yes continues to the overwrite below.
        Dim Answ1 As Integer = MsgBox(Lingua.MLingua(4, "Sure to restore selected point? If yes, current settings being overwrited"), MsgBoxStyle.YesNo + MsgBoxStyle.Question)
        If Answ1 = MsgBoxResult.No Then
            Exit Sub
        End If
        ' With no selection, SelectedItem adds nothing to the path, so a path ending in a
        ' backslash means no item was chosen.
        Dim sFileToCopy As String = PathSettings & "\RestorePoint\" & lstRestorePoint.SelectedItem
        If sFileToCopy.EndsWith("\") Then
            'nessuna voce selezionata
            MsgBox(Lingua.MLingua(5, "No restore point selected!"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' A ToolAccessories restore point is a single file: the current file is backed up and
        ' replaced, and none of the other settings are touched.
        If CType(lstRestorePoint.SelectedItem, String).ToUpper.StartsWith("TOOLACCESSORIES-") Then
            File.Copy(PathSettings & "\settings\ToolAccessories.xml", PathSettings & "\settings\ToolAccessories-old.xml", True)
            File.Copy(sFileToCopy, PathSettings & "\settings\ToolAccessories.xml", True)
            MsgBox(Lingua.MLingua(6, "Settings restored. Application will be closed!"), MsgBoxStyle.Information)
            Me.Close()
            Exit Sub
        End If

        ' Each current file is copied to a "-old" backup before anything is overwritten. These
        ' copies sit outside any Try, so a missing file throws and stops the restore before any
        ' restore file is applied.
        File.Copy(PathSettings & "\settings\settings.xml", PathSettings & "\settings\settings-old.xml", True)
        File.Copy(PathSettings & "\settings\tools.xml", PathSettings & "\settings\tools-old.xml", True)
        File.Copy(PathSettings & "\settings\toolsdetail.xml", PathSettings & "\settings\toolsdetail-old.xml", True)
        File.Copy(PathSettings & "\settings\machinemodels.xml", PathSettings & "\settings\machinemodels-old.xml", True)
        File.Copy(PathSettings & "\defaultmats.xml", PathSettings & "\defaultmats-old.xml", True)
        File.Copy(PathSettings & "\defaultopenings.xml", PathSettings & "\defaultopenings-old.xml", True)
        File.Copy(PathSettings & "\settings\cropmark.xml", PathSettings & "\settings\cropmark-old.xml", True)
        File.Copy(PathSettings & "\settings\ebsettings.xml", PathSettings & "\settings\ebsettings-old.xml", True)
        File.Copy(PathSettings & "\settings\icsettings.xml", PathSettings & "\settings\icsettings-old.xml", True)
        Dim dtime As String
        Try
            ' These two files may be absent, so a failed copy is ignored. Each copy is attempted
            ' on its own.
            File.Copy(PathSettings & "\settings\ToolCorrections.xml", PathSettings & "\settings\ToolCorrections-old.xml", True)
        Catch ex As Exception

        End Try
        Try
            File.Copy(PathSettings & "\settings\ToolAccessories.xml", PathSettings & "\settings\ToolAccessories-old.xml", True)
        Catch ex As Exception

        End Try

        ' The last 23 characters of the selected file name act as the key shared by every file of
        ' the same restore point, and the loop below applies every file whose path contains it.
        dtime = Microsoft.VisualBasic.Right(sFileToCopy, 23)
        For Each itm As String In System.IO.Directory.GetFiles(PathSettings & "\RestorePoint")
            Dim f1 As New FileInfo(itm)
            If f1.FullName.Contains(dtime) Then

                ' The match on "Settings-" is case-sensitive, and EBSettings- and ICSettings- file
                ' names contain it too, so they are excluded here and handled by their own cases
                ' below.
                If f1.FullName.Contains("Settings-") AndAlso Not f1.FullName.ToLower.Contains("ebsettings-") AndAlso Not f1.FullName.ToLower.Contains("icsettings-") Then
                    File.Copy(f1.FullName, PathSettings & "\settings\settings.xml", True)
                End If
                ' Tool files are merged into the current tools.xml through RestoreTools instead of
                ' being copied over it.
                If f1.FullName.Contains("Tools-") Then
                    RestoreTools(PathSettings & "\settings\tools.xml", f1.FullName)
                End If
                If f1.FullName.Contains("ToolsDetail-") Then
                    File.Copy(f1.FullName, PathSettings & "\settings\ToolsDetail.xml", True)
                End If
                If f1.FullName.Contains("MachineModels-") Then

                    ' Machine models are likewise passed to RestoreMachines with the current file
                    ' path first and the restore file path second, not copied directly.
                    RestoreMachines(PathSettings & "\settings\MachineModels.xml", f1.FullName)

                End If
                If f1.FullName.ToLower.Contains("defaultmats-") Then
                    File.Copy(f1.FullName, PathSettings & "\defaultmats.xml", True)
                End If
                If f1.FullName.ToLower.Contains("defaultopenings-") Then
                    File.Copy(f1.FullName, PathSettings & "\defaultopenings.xml", True)
                End If
                If f1.FullName.ToLower.Contains("cropmark-") Then
                    File.Copy(f1.FullName, PathSettings & "\settings\CropMark.xml", True)
                End If
                If f1.FullName.ToLower.Contains("ebsettings-") Then
                    File.Copy(f1.FullName, PathSettings & "\settings\EBSettings.xml", True)
                End If
                If f1.FullName.ToLower.Contains("icsettings-") Then
                    File.Copy(f1.FullName, PathSettings & "\settings\ICSettings.xml", True)
                End If
                ' ToolCorrections and ToolAccessories may be missing from older restore points, so
                ' any failure copying them is ignored.
                Try
                    If f1.FullName.ToLower.Contains("toolcorrections-") Then
                        File.Copy(f1.FullName, PathSettings & "\settings\ToolCorrections.xml", True)
                    End If
                    If f1.FullName.ToLower.Contains("toolaccessories-") Then
                        File.Copy(f1.FullName, PathSettings & "\settings\ToolAccessories.xml", True)
                    End If
                Catch ex As Exception

                End Try
            End If
        Next
        ' The application closes after the restore so the replaced files are read again at the
        ' next start.
        MsgBox(Lingua.MLingua(6, "Settings restored. Application will be closed!"), MsgBoxStyle.Information)
        Me.Close()

    End Sub

    ''' <summary>
    ''' Loads the current tools file as the structure and the restore file as the values. For each
    ''' restored tool it copies the listed fields onto the current tool with the same ToolCode.
    ''' Restored tools with no match are dropped, and current tools with no match keep their values,
    ''' so the set of tools always comes from the current file.
    ''' </summary>
    Private Sub RestoreTools(ByVal StructurePath As String, ByVal ValuePath As String)
        Dim OldTools As List(Of VStudioClass.Tools)
        Dim ValueTools As List(Of VStudioClass.Tools)
        OldTools = VStudioClass.Tools.LoadToolsFromFile(StructurePath, False)
        ValueTools = VStudioClass.Tools.LoadToolsFromFile(ValuePath, False)
        For Each it As VStudioClass.Tools In ValueTools
            For Each its As VStudioClass.Tools In OldTools
                If it.ToolCode = its.ToolCode Then
                    its.IsDefault = it.IsDefault
                    its.Enabled = it.Enabled
                    its.VGrooveOffsetA = it.VGrooveOffsetA
                    its.VGrooveOffsetR = it.VGrooveOffsetR
                    its.BorderDistancesCW = it.BorderDistancesCW
                    its.BorderDistancesCCW = it.BorderDistancesCCW
                    its.OvercutActivationHeight = it.OvercutActivationHeight
                    its.StopAnticipatoOvercut = it.StopAnticipatoOvercut
                    its.RoxyZCorrection = it.RoxyZCorrection
                    its.RoxyZCorrection2 = it.RoxyZCorrection2
                    its.ZeroBlade = it.ZeroBlade
                    its.KResizingDiritto = it.KResizingDiritto
                    its.KResizingRovescio = it.KResizingRovescio
                    its.CorrectionStart = it.CorrectionStart
                    its.CorrectionEnd = it.CorrectionEnd
                    its.correctionStartVGCW = it.correctionStartVGCW
                    its.correctionStartVGCW = it.correctionStartVGCW
                    its.CorrectionEndVGCW = it.CorrectionEndVGCW
                    its.CorrectionStartVGCCW = it.CorrectionStartVGCCW
                    its.CorrectionEndVGCCW = it.CorrectionEndVGCCW
                    its.OffsetX = it.OffsetX
                    its.OffsetY = it.OffsetY
                    its.WaitToolDown = it.WaitToolDown
                    its.OpenAngleCorrection = it.OpenAngleCorrection
                    its.DefaultOutside = it.DefaultOutside
                    its.BladeAdjustMessage = it.BladeAdjustMessage
                    its.TipCorrection = it.TipCorrection
                    its.CorrectionStartReverseCut = it.CorrectionStartReverseCut
                    its.CorrectionEndReverseCut = it.CorrectionEndReverseCut
                    its.OpenAngleCorrectionEnd = it.OpenAngleCorrectionEnd
                    its.OpenAngleCorrectionRevC = it.OpenAngleCorrectionRevC
                    its.OpenAngleCorrectionEndRevC = it.OpenAngleCorrectionEndRevC
                    its.VCutOffset = it.VCutOffset
                    its.ZeroHeadDepth = it.ZeroHeadDepth
                    its.BitCode = it.BitCode
                    its.Tempo_Attesa_Lama_Alta = it.Tempo_Attesa_Lama_Alta
                    its.Tempo_Attesa_Lama_Bassa = it.Tempo_Attesa_Lama_Bassa
                    its.Tempo_Attesa_Lama_Bassa_Corners = it.Tempo_Attesa_Lama_Bassa_Corners
                    its.ExternalAdjustmentX = it.ExternalAdjustmentX
                    its.ExternalAdjustmentY = it.ExternalAdjustmentY
                    ' Only the first current tool with a matching ToolCode is updated; a later
                    ' duplicate code in OldTools keeps its own values.
                    Exit For
                End If
            Next
        Next
        ' The merged current list is saved with both the structure and value paths passed to
        ' SaveUpgToolsList.
        SaveUpgToolsList(OldTools, StructurePath, ValuePath)

    End Sub

End Class
