' Stores the machine settings edited in this window into settings\machinemodels.xml and handles
' the window's save, model-change, close, focus and tool-picker events. A save click is refused
' while any process whose name contains SMARTCUT is running. Otherwise SaveMachineParam checks
' every numeric field, clears the Selected flag on the model that had it, and writes the edited
' values into the node whose Model matches txtMachineModel.Text, marking that node Selected.
' VariabiliGlobali.RisultatoConnessione then decides what follows: a backup when it is 1, a marker
' file when it is 2, and the status bar text. Six tool buttons share one pattern: each opens
' SceltaTooldet and keeps the chosen code in the matching image's Tag and ToolTip.
#Region "Imports"

Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports VStudioClassFW4

#End Region

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Works in two passes over the same file. It loads the file, clears and saves the old
    ''' selection, then reloads the file before writing the new values, so every write goes to disk
    ''' through xmlDoc.Save.
    ''' </summary>
    Private Sub SaveMachineParam()


        ' This path is loaded, saved and reloaded again below, and it must stay the same in every
        ' place.
        Dim xmlDoc As XDocument = XDocument.Load(VariabiliGlobali.PathSettings & "\settings\machinemodels.xml")

        ' Nothing is cleared or saved unless every entry below converts and a node carries the
        ' model name.
        If Not IsNumeric(updXAxisHome.Text) Or Not IsNumeric(updYAxisHome.Text) Or Not IsNumeric(updXAxisHomeRight.Text) Or _
            Not IsNumeric(updZAxisHome.Text) Or Not IsNumeric(updZAxisHome2.Text) Or _
            Not IsNumeric(updMinBorderDistCW.Text) Or Not IsNumeric(updMinBorderDistCCW.Text) Or _
            Not IsNumeric(updBladeDepth.Text) Or Not IsNumeric(updVGrooveDepth.Text) Or _
            Not IsNumeric(upd2HeadX.Text) Or Not IsNumeric(upd2HeadY.Text) Or Not IsNumeric(updCameraX.Text) Or Not IsNumeric(updCameraY.Text) Or _
            Not IsNumeric(updHeadUp.Text) Or Not IsNumeric(updHeadDown.Text) Or _
            Not IsNumeric(updHeadChPosX.Text) Or Not IsNumeric(updHeadChPosY.Text) Or Not IsNumeric(updBladeChPosX.Text) Or Not IsNumeric(updBladeChPosY.Text) Or _
            Not IsNumeric(updStepRatioX.Text) Or Not IsNumeric(updStepRatioY.Text) Or Not IsNumeric(updOffsetTast.Text) Or _
            Not IsNumeric(updStepRatioC.Text) Or Not IsNumeric(updStepRatioU.Text) Or Not IsNumeric(updStepRatioV.Text) Or _
            Not IsNumeric(cboCameraOrient.Text) Or _
            Not xmlDoc.Descendants("MachineModels").Any(Function(n) n.Element("Model").Value = txtMachineModel.Text) Then
            MsgBox(Lingua.MLingua(41, "*Invalid values"))
            Exit Sub
        End If

        ' The nodes are typed as Object, so Element and SetValue are bound at run time. Only the
        ' first node whose Selected flag is set gets cleared; if no node has it, nothing is saved
        ' in this pass.
        For Each foundedNode As Object In xmlDoc.Descendants("MachineModels")
            ' The element text, such as "true" or "false", is converted to Boolean for the test,
            ' and SetValue(False) below writes "false" back.
            If foundedNode.Element("Selected").Value Then
                foundedNode.Element("Selected").SetValue(False)
                ' The clear is saved before the model is searched; the check above has made sure
                ' that a model matches txtMachineModel.Text and that every value converts.
                xmlDoc.Save(VariabiliGlobali.PathSettings & "\settings\machinemodels.xml")
                Exit For
            End If
        Next


        ' Reading the file again gives the second pass the state that was just saved, including
        ' the cleared flag.
        xmlDoc = XDocument.Load(VariabiliGlobali.PathSettings & "\settings\machinemodels.xml")

        ' Only the first node whose Model text equals txtMachineModel.Text is written, because of
        ' the Exit For further down.
        For Each foundedNode As Object In xmlDoc.Descendants("MachineModels")
            If foundedNode.Element("Model").Value = txtMachineModel.Text Then

                foundedNode.Element("Selected").SetValue(True)
                ' Str writes a period as the decimal separator and puts a leading space before
                ' non-negative numbers, so the comma between the two coordinates stays
                ' unambiguous. For example, X 10.5 and Y 20 are stored as " 10.5, 20".
                foundedNode.Element("ZeroPezzo").SetValue(Str(CDbl(updXAxisHome.Text)) & "," & Str(CDbl(updYAxisHome.Text)))
                foundedNode.Element("X_ZeroPezzoDX").SetValue(Str(CDbl(updXAxisHomeRight.Text)))
                foundedNode.Element("Z_ZeroPezzo").SetValue(Str(CDbl(updZAxisHome.Text)))
                foundedNode.Element("Z_ZeroPezzo_Testa2").SetValue(Str(CDbl(updZAxisHome2.Text)))

                foundedNode.Element("DistanzaBattutaCW").SetValue(Str(CDbl(updMinBorderDistCW.Text)))
                foundedNode.Element("DistanzaBattutaCCW").SetValue(Str(CDbl(updMinBorderDistCCW.Text)))

                foundedNode.Element("ZeroLama").SetValue(Str(CDbl(updBladeDepth.Text)))
                foundedNode.Element("ProfonditàIncisione").SetValue(Str(CDbl(updVGrooveDepth.Text)))

                ' Paired values are written as "x,y" in the same way as ZeroPezzo, while the
                ' single values below are written as one Str result each.
                foundedNode.Element("OffsetTesta2").SetValue(Str(CDbl(upd2HeadX.Text)) & "," & Str(CDbl(upd2HeadY.Text)))
                foundedNode.Element("OffsetCamera").SetValue(Str(CDbl(updCameraX.Text)) & "," & Str(CDbl(updCameraY.Text)))

                foundedNode.Element("Tempo_Attesa_Testa_Alta").SetValue(Str(CDbl(updHeadUp.Text)))
                foundedNode.Element("Tempo_Attesa_Testa_Bassa").SetValue(Str(CDbl(updHeadDown.Text)))

                foundedNode.Element("XY_HeadChangePosition").SetValue(Str(CDbl(updHeadChPosX.Text)) & "," & Str(CDbl(updHeadChPosY.Text)))
                foundedNode.Element("XY_BladeChangePosition").SetValue(Str(CDbl(updBladeChPosX.Text)) & "," & Str(CDbl(updBladeChPosY.Text)))

                foundedNode.Element("StepRatioX").SetValue(Str(CDbl(updStepRatioX.Text)))
                foundedNode.Element("StepRatioY").SetValue(Str(CDbl(updStepRatioY.Text)))
                foundedNode.Element("OffsetTastatore").SetValue(Str(CDbl(updOffsetTast.Text)))
                foundedNode.Element("StepRatioC").SetValue(Str(CDbl(updStepRatioC.Text)))
                foundedNode.Element("StepRatioU").SetValue(Str(CDbl(updStepRatioU.Text)))
                foundedNode.Element("StepRatioV").SetValue(Str(CDbl(updStepRatioV.Text)))

                ' The first checked radio button among ParkPositionRadio0 to 8 sets ParkPosition. If none is
                ' checked, the stored value is kept.
                For i As Integer = 0 To 8
                    ' The radio buttons are found by their XAML names, ParkPositionRadio0 to
                    ' ParkPositionRadio8. IsChecked is a nullable Boolean, and an unset value
                    ' counts as not checked.
                    Dim MyCurrRdb As RadioButton = DirectCast(Me.FindName("ParkPositionRadio" & i), RadioButton)
                    If MyCurrRdb.IsChecked Then
                        ' The stored value is the index with Str's leading space, so the fourth
                        ' button gives " 3".
                        foundedNode.Element("ParkPosition").SetValue(Str(i))
                        Exit For
                    End If
                Next

                ' CInt rounds to the nearest integer, and a halfway value goes to the even one, so
                ' a text of "90.5" is stored as " 90".
                foundedNode.Element("GradiRotazioneCamera").SetValue(Str(CInt(cboCameraOrient.Text)))
                xmlDoc.Save(VariabiliGlobali.PathSettings & "\settings\machinemodels.xml")

                ' Each text is compared with the number 0 after conversion, so "0" and "0.0" both
                ' match. When all four are zero, a timestamped line is added to ZeroCheck.log next
                ' to the program. Slashes in the date are swapped for dashes.
                If updXAxisHome.Text = 0 And updYAxisHome.Text = 0 And updXAxisHomeRight.Text = 0 And updMinBorderDistCCW.Text = 0 Then
                    File.AppendAllText(My.Application.Info.DirectoryPath & "\ZeroCheck.log", "SaveMachineParam - " & Now.ToString.Replace("/", "-") & Environment.NewLine)
                End If

                Exit For
            End If
        Next

        ' When the state is 1, a backup is made with the settings' mode. A result of -1 shows
        ' nothing, and any other result is used as the message number when BackupAlertMessage is
        ' on. When the state is 2, only the _parmodified.dat marker is written. When it is 0, no
        ' further step follows.
        If VariabiliGlobali.RisultatoConnessione = 1 Then
            Dim res As Integer = SincroBackup.CreateBackup(Me.MySettings.BackupMode, VariabiliGlobali.MatricolaBackup, VariabiliGlobali.PathSettings)
            If res <> -1 And Me.MySettings.BackupAlertMessage Then
                MsgBox(Lingua.MLingua(res, ""), MsgBoxStyle.Critical)
            End If
        ElseIf VariabiliGlobali.RisultatoConnessione = 2 Then
            File.WriteAllText(VariabiliGlobali.PathSettings & "\_parmodified.dat", "1")
        End If

    End Sub

    ''' <summary>
    ''' Handles both save buttons. The process check is skipped while a debugger is attached.
    ''' </summary>
    Private Sub cmdSalva_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSalva.Click, cmdSalva2.Click

        If Not Debugger.IsAttached Then
            Dim p As Process() = Process.GetProcesses
            For Each mp As Process In p
                ' The match is case-insensitive and partial: any process name containing SMARTCUT
                ' blocks the save, and no settings are written.
                If mp.ProcessName.ToString.ToUpper.Contains("SMARTCUT") Then
                    MsgBox(Lingua.MLingua(19, "Close Cut Interface before save"), MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            Next
        End If

        ' The DoEvents calls before and after each change of the label let the "saving" label be
        ' drawn and removed around the save, which runs on the UI thread.
        DoEvents(Me.Dispatcher)
        lblSaveMachine.Visibility = Visibility.Visible
        DoEvents(Me.Dispatcher)
        Call SaveMachineParam()
        DoEvents(Me.Dispatcher)
        lblSaveMachine.Visibility = Visibility.Hidden
        DoEvents(Me.Dispatcher)


        ' SaveMachineParam returns no result, so this marker file is written even when that method
        ' stopped early because of invalid values.
        Call File.WriteAllText(VariabiliGlobali.PathSettings & "\_roxyneeded.dat", "1")
        ' The last item in the status bar shows the connection state. A value other than 0, 1 or 2
        ' leaves it unchanged.
        Select Case VariabiliGlobali.RisultatoConnessione
            Case 0
                CType(Me.StatusBar.Items(Me.StatusBar.Items.Count - 1), StatusBarItem).Content = "DISCONNECTED"
                CType(Me.StatusBar.Items(Me.StatusBar.Items.Count - 1), StatusBarItem).Foreground = New SolidColorBrush(Colors.Red)
            Case 1
                CType(Me.StatusBar.Items(Me.StatusBar.Items.Count - 1), StatusBarItem).Content = "CONNECTED"
                CType(Me.StatusBar.Items(Me.StatusBar.Items.Count - 1), StatusBarItem).Foreground = New SolidColorBrush(Colors.Green)

            Case 2
                CType(Me.StatusBar.Items(Me.StatusBar.Items.Count - 1), StatusBarItem).Content = "BATCH MODE"
                CType(Me.StatusBar.Items(Me.StatusBar.Items.Count - 1), StatusBarItem).Foreground = New SolidColorBrush(Colors.LightBlue)
        End Select

    End Sub

    ''' <summary>
    ''' Changing the model is refused when the state is 2. When it is 1, the connection is tried
    ''' again first, and Connessione may change RisultatoConnessione, so the value is tested again
    ''' right after the call.
    ''' </summary>
    Private Sub cmdChangeMachineModel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdChangeMachineModel.Click

        If VariabiliGlobali.RisultatoConnessione = 2 Then
            MsgBox(Lingua.MLingua(25, "In batch mode non si può cambiare il modello macchina"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        If VariabiliGlobali.RisultatoConnessione = 1 Then
            ParametriMacchina.Connessione()
            If VariabiliGlobali.RisultatoConnessione = 1 Then       ' se era connesso
                ' When the picker is confirmed, the program ends at once through End. Closing it
                ' without confirming returns with no change.
                Dim dlg As New MachineModelPicker()
                dlg.ShowDialog()

                If dlg.Confirmed Then
                    MsgBox(Lingua.MLingua(28, "WelraDor necessita di essere riavviato"), MsgBoxStyle.Exclamation)
                    End
                End If
            Else        ' se la connessione non è più disponibile
                ' Because this branch exits, a connection that drops to 0 here never reaches the
                ' disconnected path below.
                MsgBox(Lingua.MLingua(26, "Connessiona non riuscita. Impossibile cambiare il modello macchina."), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End If

        ' Reached when the state was 0 from the start, or when it was 1, the connection held and
        ' the picker was not confirmed. In that second case this test is false, so nothing more
        ' happens.
        If VariabiliGlobali.RisultatoConnessione = 0 Then
            Dim dlg As New MachineModelPicker()
            dlg.ShowDialog()

            If dlg.Confirmed Then
                MsgBox(Lingua.MLingua(28, "WelraDor necessita di essere riavviato"), MsgBoxStyle.Exclamation)
                End
            End If
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub cboRatioPltUi_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboRatioPltUi.SelectionChanged
        ' Index 0 shows the older Corel Draw versions, and any other index, including -1 when
        ' nothing is selected, shows the newer list.
        If cboRatioPltUi.SelectedIndex = 0 Then
            lblCorelVersion.Content = "Corel Draw V.: 8,9"
        Else
            lblCorelVersion.Content = "Corel Draw V.: 10,11,12,X3,X4,..."
        End If
    End Sub

    ''' <summary>
    ''' When each tab or group loads, its first control is focused, both as logical focus and as
    ''' keyboard focus.
    ''' </summary>
    Private Sub TabItemLanguages_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles TabItemLanguages.Loaded
        cboUm.Focus()
        Keyboard.Focus(cboUm)
    End Sub


    Private Sub grpEditor_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        cboThemeColors.Focus()
        Keyboard.Focus(cboThemeColors)
    End Sub

    Private Sub grpLayersSettings_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The cast calls UIElement.Focus on the control, and internalFocus is called after it.
        CType(updDefLayer, UIElement).Focus()
        updDefLayer.internalFocus()
    End Sub

    ''' <summary>
    ''' The six tool handlers differ only in the TipoDiTaglio number and the image they update. The
    ''' image's current ToolTip is passed in as OldTool, using an empty string when no tool has been
    ''' set yet.
    ''' </summary>
    Private Sub cmdCRCut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCRCut.Click
        Dim dlg As New SceltaTooldet
        dlg.TipoDiTaglio = 0
        dlg.OldTool = imgCRCut.ToolTip
        If dlg.OldTool Is Nothing Then
            dlg.OldTool = ""
        End If

        If dlg.TipoDiTaglio <> "" Then
            dlg.ShowDialog()
            ' An empty ChosenCode leaves the image unchanged. When a code is chosen, the icon file
            ' name comes from Utility.GetToolIconName and is loaded from the relative /images
            ' folder.
            If dlg.ChosenCode <> "" Then
                imgCRCut.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(dlg.ChosenCode) & ".ico", UriKind.Relative))
                ' The code prefix is removed from Description and then added back once, so code
                ' "T1" with description "T1 - Blade" gives "T1 - Blade". Tag holds only the bare
                ' code.
                imgCRCut.ToolTip = dlg.ChosenCode & " - " & dlg.Description.Replace(dlg.ChosenCode & " - ", "").Trim()
                imgCRCut.Tag = dlg.ChosenCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the cut handler, with its own TipoDiTaglio and the imgCRHalfCut image.
    ''' </summary>
    Private Sub cmdCRHalfCut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCRHalfCut.Click
        Dim dlg As New SceltaTooldet
        dlg.TipoDiTaglio = 7
        dlg.OldTool = imgCRHalfCut.ToolTip
        If dlg.OldTool Is Nothing Then
            dlg.OldTool = ""
        End If

        If dlg.TipoDiTaglio <> "" Then
            dlg.ShowDialog()
            If dlg.ChosenCode <> "" Then
                imgCRHalfCut.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(dlg.ChosenCode) & ".ico", UriKind.Relative))
                imgCRHalfCut.ToolTip = dlg.ChosenCode & " - " & dlg.Description.Replace(dlg.ChosenCode & " - ", "").Trim()
                imgCRHalfCut.Tag = dlg.ChosenCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow, with the imgCRInnerCut image holding the chosen code and text.
    ''' </summary>
    Private Sub cmdCRInnerCut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCRInnerCut.Click
        Dim dlg As New SceltaTooldet
        dlg.TipoDiTaglio = 6
        dlg.OldTool = imgCRInnerCut.ToolTip
        If dlg.OldTool Is Nothing Then
            dlg.OldTool = ""
        End If

        If dlg.TipoDiTaglio <> "" Then
            dlg.ShowDialog()
            If dlg.ChosenCode <> "" Then
                imgCRInnerCut.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(dlg.ChosenCode) & ".ico", UriKind.Relative))
                imgCRInnerCut.ToolTip = dlg.ChosenCode & " - " & dlg.Description.Replace(dlg.ChosenCode & " - ", "").Trim()
                imgCRInnerCut.Tag = dlg.ChosenCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow, with the imgCRCreasing image holding the chosen code and text.
    ''' </summary>
    Private Sub cmdCRCreasing_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCRCreasing.Click
        Dim dlg As New SceltaTooldet
        dlg.TipoDiTaglio = 4
        dlg.OldTool = imgCRCreasing.ToolTip
        If dlg.OldTool Is Nothing Then
            dlg.OldTool = ""
        End If

        If dlg.TipoDiTaglio <> "" Then
            dlg.ShowDialog()
            If dlg.ChosenCode <> "" Then
                imgCRCreasing.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(dlg.ChosenCode) & ".ico", UriKind.Relative))
                imgCRCreasing.ToolTip = dlg.ChosenCode & " - " & dlg.Description.Replace(dlg.ChosenCode & " - ", "").Trim()
                imgCRCreasing.Tag = dlg.ChosenCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow, with the imgCRDecor image holding the chosen code and text.
    ''' </summary>
    Private Sub cmdCRDecor_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCRDecor.Click
        Dim dlg As New SceltaTooldet
        dlg.TipoDiTaglio = 3
        dlg.OldTool = imgCRDecor.ToolTip
        If dlg.OldTool Is Nothing Then
            dlg.OldTool = ""
        End If

        If dlg.TipoDiTaglio <> "" Then
            dlg.ShowDialog()
            If dlg.ChosenCode <> "" Then
                imgCRDecor.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(dlg.ChosenCode) & ".ico", UriKind.Relative))
                imgCRDecor.ToolTip = dlg.ChosenCode & " - " & dlg.Description.Replace(dlg.ChosenCode & " - ", "").Trim()
                imgCRDecor.Tag = dlg.ChosenCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow, with the imgCRPerforating image holding the chosen code and text.
    ''' </summary>
    Private Sub cmdCRPerforating_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCRPerforating.Click
        Dim dlg As New SceltaTooldet
        dlg.TipoDiTaglio = 8
        dlg.OldTool = imgCRPerforating.ToolTip
        If dlg.OldTool Is Nothing Then
            dlg.OldTool = ""
        End If

        If dlg.TipoDiTaglio <> "" Then
            dlg.ShowDialog()
            If dlg.ChosenCode <> "" Then
                imgCRPerforating.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(dlg.ChosenCode) & ".ico", UriKind.Relative))
                imgCRPerforating.ToolTip = dlg.ChosenCode & " - " & dlg.Description.Replace(dlg.ChosenCode & " - ", "").Trim()
                imgCRPerforating.Tag = dlg.ChosenCode
            End If
        End If
    End Sub

End Class
