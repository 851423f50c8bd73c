' Event handlers for the main window's settings area. Most of them maintain the in-memory list
' lstToolCorrections, in which each entry is keyed by tool code, cut type and cut side, and keep
' it mirrored in Settings\ToolCorrections.xml. Adding, editing, deleting and saving from the
' per-tool text boxes all follow the same sequence: change the list, sort it with CompareToolCorr,
' refill the grid with PopolaGrigliaToolCorrections, write the XML, then call
' SincroBackup.CreateBackup when RisultatoConnessione is 1 or write _parmodified.dat when it is 2.
' The other handlers restore the default cut order, swap help images as correction fields gain and
' lose focus, and drive the backup-mode buttons and restore from backup.
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioClassFW4
Imports MyTextBox
Imports System.IO
Imports System.Xml.XPath
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Forms

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub cmdRipristina_Click(sender As Object, e As RoutedEventArgs) Handles cmdRipristina.Click
        ' Overwrites the stored order with a fixed default before the list box is rebuilt from it,
        ' so the setting and the displayed list agree.
        MySettings.TypeOfCutOrder = "2;9;5;3;4;8;7;12;6;1;0;13;10;11"

        Dim arrSet() As String = Split(MySettings.TypeOfCutOrder, ";")

        lstTypeOfCutOrder.Items.Clear()
        ' Each semicolon-separated code becomes one list item in the stored order, shown by the
        ' name GetCutTypeName returns for it.
        For x As Integer = 0 To arrSet.Count - 1
            lstTypeOfCutOrder.Items.Add(GetCutTypeName(arrSet(x)))
        Next
    End Sub
    Private Sub trvToolCorrections_Selected(sender As Object, e As RoutedEventArgs) Handles trvToolCorrections.Selected
        ' Selecting this tree node switches the settings tab control to the tab at index 2.
        tabControlMachineSettings.SelectedIndex = 2
    End Sub
    Private Sub cboToolCode_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboToolCode.SelectionChanged, _
                                                                                                                                    cboCutType.SelectionChanged, _
                                                                                                                                    cboSide.SelectionChanged
        ' A change to any of the tool, cut type or side filters refills the grid, so the grid
        ' always reflects all three filter combos together.
        PopolaGrigliaToolCorrections()
    End Sub
    Private Sub cmdClearFilter_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdClearFilter.Click
        ' Each assignment that actually changes an index raises that combo's SelectionChanged,
        ' which refills the grid through cboToolCode_SelectionChanged.
        cboToolCode.SelectedIndex = 0
        cboSide.SelectedIndex = 0
        cboCutType.SelectedIndex = 0
    End Sub
    Private Sub cmdNewCorr_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdNewCorr.Click
        Dim frmCreate As New frmNewCorr
        frmCreate.ShowDialog()

        ' Cancelling the first dialog leaves the list and the file untouched.
        If Not frmCreate.Canceled Then
            Dim esisteGia As Boolean = False
            Dim corrToModify As ToolCorrections

            ' An existing entry with the same tool code, cut type description and side is edited
            ' instead of a second one being added for that key.
            For Each Corr As ToolCorrections In lstToolCorrections
                If Corr.ToolCode = frmCreate.ChosenToolCode And Corr.CutTypeDescription = frmCreate.ChosenCutType And Corr.CutSide = frmCreate.ChosenSide Then
                    esisteGia = True
                    ' Cloning keeps the dialog's edits off the list item until the dialog is
                    ' confirmed and the item is replaced.
                    corrToModify = Corr.Clone
                    Exit For
                End If
            Next

            Dim frmNewCorr As New frmGestioneCorrezioni
            frmNewCorr.Owner = Me

            If esisteGia Then
                frmNewCorr.InitialCorrections = corrToModify
            Else
                ' A new entry starts with only its key fields set; CutTypeCode is derived from the
                ' chosen description with GeEnumtCode, and that code is what CompareToolCorr sorts
                ' on.
                corrToModify = New ToolCorrections
                corrToModify.ToolCode = frmCreate.ChosenToolCode
                corrToModify.CutTypeDescription = frmCreate.ChosenCutType
                corrToModify.CutTypeCode = GeEnumtCode(frmCreate.ChosenCutType)
                corrToModify.CutSide = frmCreate.ChosenSide

                frmNewCorr.InitialCorrections = corrToModify

            End If

            frmNewCorr.ShowDialog()

            If Not frmNewCorr.Canceled Then
                If esisteGia Then
                    'Cerca indice per ordinare nella giusta posizione
                    Dim indice As Integer
                    Dim CorrDaRimuovere As ToolCorrections
                    ' The final key is looked up again so the old entry can be replaced at its own
                    ' position. If nothing matches, indice stays 0, Remove removes nothing and the
                    ' result is inserted at the head before the sort.
                    For Each Corr As ToolCorrections In lstToolCorrections
                        If Corr.ToolCode = frmNewCorr.FinalCorrections.ToolCode And Corr.CutTypeDescription = frmNewCorr.FinalCorrections.CutTypeDescription And Corr.CutSide = frmNewCorr.FinalCorrections.CutSide Then
                            indice = lstToolCorrections.IndexOf(Corr)
                            CorrDaRimuovere = Corr
                            Exit For
                        End If
                    Next

                    lstToolCorrections.Remove(CorrDaRimuovere)
                    lstToolCorrections.Insert(indice, frmNewCorr.FinalCorrections.Clone)
                Else
                    lstToolCorrections.Add(frmNewCorr.FinalCorrections.Clone)
                End If
                ' Sorting after every change keeps the list in CompareToolCorr order, which the
                ' grid and the XML file then follow.
                lstToolCorrections.Sort(AddressOf CompareToolCorr)
                PopolaGrigliaToolCorrections()


                ' Reselects the saved row by side, cut type code and tool code; if the current
                ' filters hide it, this loop selects nothing.
                For i = 0 To dgrdToolCorr.Items.Count - 1
                    If CType(dgrdToolCorr.Items(i), ToolCorrections).CutSide = frmNewCorr.FinalCorrections.CutSide And CType(dgrdToolCorr.Items(i), ToolCorrections).CutTypeCode = frmNewCorr.FinalCorrections.CutTypeCode And CType(dgrdToolCorr.Items(i), ToolCorrections).ToolCode = frmNewCorr.FinalCorrections.ToolCode Then
                        dgrdToolCorr.SelectedIndex = i
                        Exit For
                    End If
                Next

                ' The XML file is rewritten from the whole list, not just the changed entry.
                ToolCorrections.WriteToXml(PathSettings & "\Settings\ToolCorrections.xml", lstToolCorrections)
                ' With RisultatoConnessione 1 a backup is made, and any result other than -1 is
                ' shown as a Lingua.MLingua message when BackupAlertMessage is set. With 2,
                ' _parmodified.dat is written and holds the text "1".
                If RisultatoConnessione = 1 Then
                    Dim Res As Integer = SincroBackup.CreateBackup(MySettings.BackupMode, MatricolaBackup, PathSettings)
                    If Not Res = -1 And MySettings.BackupAlertMessage Then
                        MsgBox(Lingua.MLingua(Res), MsgBoxStyle.Critical)
                        Return
                    End If
                ElseIf RisultatoConnessione = 2 Then
                    'modificato parametri
                    File.WriteAllText(PathSettings & "\_parmodified.dat", 1)
                End If
            End If

        End If
    End Sub

    Private Sub cmdEditCorr_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdEditCorr.Click
        ' Nothing happens when no row is selected.
        If dgrdToolCorr.SelectedIndex <> -1 Then

            ' The dialog works on a clone, so cancelling leaves the grid item unchanged.
            Dim corrToModify As ToolCorrections = CType(dgrdToolCorr.SelectedItem, ToolCorrections).Clone
            Dim frmNewCorr As New frmGestioneCorrezioni
            frmNewCorr.Owner = Me

            frmNewCorr.InitialCorrections = corrToModify
            frmNewCorr.ShowDialog()


            If Not frmNewCorr.Canceled Then

                Dim indice As Integer
                'Cerca indice per ordinare nella giusta posizione
                Dim CorrDaRimuovere As ToolCorrections
                ' The row index is captured before the refill so the same grid position can be
                ' selected again afterwards.
                Dim selezionato = dgrdToolCorr.SelectedIndex
                For Each Corr As ToolCorrections In lstToolCorrections
                    If Corr.ToolCode = frmNewCorr.FinalCorrections.ToolCode And Corr.CutTypeDescription = frmNewCorr.FinalCorrections.CutTypeDescription And Corr.CutSide = frmNewCorr.FinalCorrections.CutSide Then
                        indice = lstToolCorrections.IndexOf(Corr)
                        CorrDaRimuovere = Corr
                        Exit For
                    End If
                Next

                ' Replace-then-sort, as in cmdNewCorr_Click: the entry keeps its index, and the
                ' sort restores the key order.
                lstToolCorrections.Remove(CorrDaRimuovere)
                lstToolCorrections.Insert(indice, frmNewCorr.FinalCorrections.Clone)
                lstToolCorrections.Sort(AddressOf CompareToolCorr)
                PopolaGrigliaToolCorrections()
                dgrdToolCorr.SelectedIndex = selezionato
                ToolCorrections.WriteToXml(PathSettings & "\Settings\ToolCorrections.xml", lstToolCorrections)
                If RisultatoConnessione = 1 Then
                    Dim Res As Integer = SincroBackup.CreateBackup(MySettings.BackupMode, MatricolaBackup, PathSettings)
                    If Not Res = -1 And MySettings.BackupAlertMessage Then
                        MsgBox(Lingua.MLingua(Res), MsgBoxStyle.Critical)
                    End If
                ElseIf RisultatoConnessione = 2 Then
                    'modificato parametri
                    File.WriteAllText(PathSettings & "\_parmodified.dat", 1)
                End If
                ' If a tool is loaded in the per-tool panel, its text boxes are reloaded for the
                ' current cut type and side, so they show the values just saved.
                If Not actualTool Is Nothing Then PopolaTextBoxToolCorr(actualTool.ToolCode, cboCutTypeT.Text, cboSideT.Text)
            End If

        End If
    End Sub

    Private Sub dgrdToolCorr_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dgrdToolCorr.MouseDoubleClick
        ' Double-click reuses the edit handler, which reads nothing from its arguments, so passing
        ' Nothing is enough.
        cmdEditCorr_Click(Me, Nothing)
    End Sub

    Private Sub cmdDelCorr_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdDelCorr.Click
        If dgrdToolCorr.SelectedIndex <> -1 Then
            ' The confirmation text comes from Lingua.MLingua, and the call also receives the
            ' English string.
            If MsgBox(Lingua.MLingua(20, "Sure to delete selected item?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim correzione As ToolCorrections = CType(dgrdToolCorr.SelectedItem, ToolCorrections).Clone
                Dim correzioneToModify As ToolCorrections
                ' The selected grid item is matched back to its list entry by the same three-part
                ' key, and that entry is removed before the shared save sequence runs.
                For Each CorUser As ToolCorrections In lstToolCorrections
                    If CorUser.ToolCode = correzione.ToolCode And CorUser.CutTypeDescription = correzione.CutTypeDescription And CorUser.CutSide = correzione.CutSide Then
                        correzioneToModify = CorUser
                        Exit For
                    End If
                Next
                lstToolCorrections.Remove(correzioneToModify)
                PopolaGrigliaToolCorrections()
                ToolCorrections.WriteToXml(PathSettings & "\Settings\ToolCorrections.xml", lstToolCorrections)
                If RisultatoConnessione = 1 Then
                    Dim Res As Integer = SincroBackup.CreateBackup(MySettings.BackupMode, MatricolaBackup, PathSettings)
                    If Not Res = -1 And MySettings.BackupAlertMessage Then
                        MsgBox(Lingua.MLingua(Res), MsgBoxStyle.Critical)

                    End If
                ElseIf RisultatoConnessione = 2 Then
                    'modificato parametri
                    File.WriteAllText(PathSettings & "\_parmodified.dat", 1)
                End If
            End If
            ' The per-tool text boxes are reloaded whenever a row is selected, including when the
            ' deletion was declined.
            If Not actualTool Is Nothing Then PopolaTextBoxToolCorr(actualTool.ToolCode, cboCutTypeT.Text, cboSideT.Text)
        End If
    End Sub
    Private Sub cmdLanPath_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdLanPath.Click
        Dim frm As New FolderBrowserDialog
        If frm.ShowDialog() = Global.System.Windows.Forms.DialogResult.OK Then
            ' The chosen folder becomes the LAN path that cmdRestoreMirror passes to
            ' SincroBackup.RestoreBackup.
            txtLanPAth.Text = frm.SelectedPath
        End If
    End Sub

    Private Sub cboBackupMode_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboBackupMode.SelectionChanged
        ' Mode 0 looks for Vstudio.ini at the root of every removable drive. With none found, only
        ' the key-initialisation button is shown; with one, only the restore button. Every other
        ' mode shows restore and hides initialisation.
        If cboBackupMode.SelectedIndex = 0 Then
            Dim trovato As Boolean = False
            For Each RemovableDrive As System.IO.DriveInfo In My.Computer.FileSystem.Drives
                If RemovableDrive.DriveType = DriveType.Removable Then
                    If File.Exists(RemovableDrive.RootDirectory.FullName & "\" & "Vstudio.ini") Then
                        'trovato file configurazione
                        trovato = True
                    End If
                End If
            Next

            If Not trovato Then
                cmdInitUsbKey.Visibility = Windows.Visibility.Visible
                cmdRestoreMirror.Visibility = Windows.Visibility.Hidden
            Else
                cmdRestoreMirror.Visibility = Windows.Visibility.Visible
                cmdInitUsbKey.Visibility = Windows.Visibility.Hidden
            End If

        Else
            cmdInitUsbKey.Visibility = Windows.Visibility.Hidden
            cmdRestoreMirror.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    Private Sub cmdInitUsbKey_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdInitUsbKey.Click

        Dim frmInitUsbKey As New frmSceltaUsbKey
        frmInitUsbKey.ShowDialog()

        ' After the selection dialog closes, the drives are scanned again, so the initialisation
        ' button disappears once a removable drive carries Vstudio.ini.
        Dim trovato As Boolean = False
        For Each RemovableDrive As System.IO.DriveInfo In My.Computer.FileSystem.Drives
            If RemovableDrive.DriveType = DriveType.Removable Then
                If File.Exists(RemovableDrive.RootDirectory.FullName & "\" & "Vstudio.ini") Then
                    'trovato file configurazione
                    trovato = True
                End If
            End If
        Next

        If Not trovato Then
            cmdInitUsbKey.Visibility = Windows.Visibility.Visible
        Else
            cmdInitUsbKey.Visibility = Windows.Visibility.Hidden
        End If

    End Sub


    Private Sub Button10_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdRestoreMirror.Click
        ' A restore is attempted only when RisultatoConnessione is 1; any other value shows the
        ' not-connected message.
        If RisultatoConnessione = 1 Then
            If MsgBox(Lingua.MLingua(31, "RESTORE FROM BACKUP?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                ' The backup mode passed is the combo index plus one (index 0 gives 1), together
                ' with the trimmed path from txtLanPAth.
                Dim Ris As Integer = SincroBackup.RestoreBackup(cboBackupMode.SelectedIndex + 1, MatricolaBackup, PathSettings, txtLanPAth.Text.Trim)
                ' A result of -1 is the success case; any other value is used as the message index
                ' for Lingua.MLingua.
                If Not Ris = -1 Then
                    MsgBox(Lingua.MLingua(Ris), MsgBoxStyle.Critical)
                    Return
                Else
                    ' After this message, the End statement terminates the whole application, not
                    ' only this window.
                    MsgBox(Lingua.MLingua(32, "RESTORED, SETTINGS WILL BE CLOSE"), MsgBoxStyle.Information)
                    End
                End If
            End If
        Else
            MsgBox(Lingua.MLingua(33, "Machine Not Connected, Can't restore"), MsgBoxStyle.Critical)
        End If
    End Sub

    Private Sub cboCutTypeT_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboSideT.SelectionChanged, _
                                                                                                                                     cboCutTypeT.SelectionChanged
        ' Any exception in this block, such as actualTool or a SelectedItem being Nothing, is
        ' caught and discarded, and the controls stay as they were at that point.
        Try
            ' The save must run before PopolaTextBoxToolCorr, which refills the text boxes and
            ' would otherwise overwrite the values being saved. The save reads the combos' Text,
            ' which in a WPF SelectionChanged handler can still hold the previous choice. The
            ' reload below reads SelectedItem.Content, the new choice.
            SaveActualToolCorrection()
            PopolaTextBoxToolCorr(actualTool.ToolCode, CType(cboCutTypeT.SelectedItem, ComboBoxItem).Content, CType(cboSideT.SelectedItem, ComboBoxItem).Content)


            ' The return-cut fields updRetStart and updRetEnd can be edited only when the cut type
            ' code is 9 or 2.
            If GeEnumtCode(cboCutTypeT.SelectedItem.content) <> 9 And GeEnumtCode(cboCutTypeT.SelectedItem.content) <> 2 Then
                updRetEnd.IsEnabled = False
                updRetStart.IsEnabled = False
            Else
                updRetEnd.IsEnabled = True
                updRetStart.IsEnabled = True
            End If


        Catch ex As Exception

        End Try

    End Sub

    Private Sub updOffsetZ_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles _
                                                                           updOffsetZ.LostFocus, _
                                                                           updCorrectionStart.LostFocus, _
                                                                           updCorrectionEnd.LostFocus, _
                                                                           updRetStart.LostFocus, _
                                                                           updRetEnd.LostFocus, _
                                                                           updOAStart.LostFocus, _
                                                                           updOAEnd.LostFocus, _
                                                                           updTipCorrectionT.LostFocus, _
                                                                           updSizeX.LostFocus, _
                                                                           updSizeY.LostFocus

        ' Leaving any of these fields clears the help picture, so a picture shows only while its
        ' field has focus.
        imgHelp5.Source = Nothing
    End Sub

    Private Sub updOffsetZ_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles updOffsetZ.GotFocus
        ' The help image path is built from the cut type index, the tool's EntrataLama value, a
        ' field code and FU when side index is 0, otherwise FD. For example, cut type index 3,
        ' EntrataLama 1 and side index 0 give /images/newhelpimg/3-1-Z-XX-FU.PNG.
        Dim FileImage As String = "/images/newhelpimg/" & cboCutTypeT.SelectedIndex & "-" & actualTool.EntrataLama & "-Z-XX-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp5.Source = New BitmapImage(New Uri(FileImage, UriKind.Relative))
    End Sub
    Private Sub updSizeX_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles updSizeX.GotFocus
        ' The opening-size help pictures are fixed and do not depend on cut type, side or tool.
        Dim FileImage As String = "/images/" & "OpeningW-01.PNG"

        imgHelp5.Source = New BitmapImage(New Uri(FileImage, UriKind.Relative))
    End Sub
    Private Sub updSizeY_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles updSizeY.GotFocus
        Dim FileImage As String = "/images/" & "OpeningH-01.PNG"
        imgHelp5.Source = New BitmapImage(New Uri(FileImage, UriKind.Relative))
    End Sub
    Private Sub updCorrectionStart_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles updCorrectionStart.GotFocus
        ' Same scheme as updOffsetZ; only the middle code changes: P-BI and A-BI for correction
        ' start and end, P-BE and A-BE for opening-angle start and end, T-XX for the tip
        ' correction.
        Dim FileImage As String = "/images/newhelpimg/" & cboCutTypeT.SelectedIndex & "-" & actualTool.EntrataLama & "-P-BI-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp5.Source = New BitmapImage(New Uri(FileImage, UriKind.Relative))
    End Sub
    Private Sub updCorrectionEnd_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles updCorrectionEnd.GotFocus
        Dim FileImage As String = "/images/newhelpimg/" & cboCutTypeT.SelectedIndex & "-" & actualTool.EntrataLama & "-A-BI-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp5.Source = New BitmapImage(New Uri(FileImage, UriKind.Relative))
    End Sub
    Private Sub updRetStart_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles updRetStart.GotFocus
        ' The return-cut help pictures depend only on the tool's InvertCutFaceUp flag, not on cut
        ' type or side.
        If actualTool.InvertCutFaceUp Then
            imgHelp5.Source = New BitmapImage(New Uri("/images/VGEn_Lf_Inv-01.PNG", UriKind.Relative))
        Else
            imgHelp5.Source = New BitmapImage(New Uri("/images/VGEn_Lf-01.PNG", UriKind.Relative))
        End If


    End Sub
    Private Sub updRetEnd_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles updRetEnd.GotFocus
        If actualTool.InvertCutFaceUp Then
            imgHelp5.Source = New BitmapImage(New Uri("/images/VGEx_Lf_Inv-01.PNG", UriKind.Relative))
        Else
            imgHelp5.Source = New BitmapImage(New Uri("/images/VGEx_Lf-01.PNG", UriKind.Relative))
        End If
    End Sub
    Private Sub updOAStart_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles updOAStart.GotFocus
        Dim FileImage As String = "/images/newhelpimg/" & cboCutTypeT.SelectedIndex & "-" & actualTool.EntrataLama & "-P-BE-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp5.Source = New BitmapImage(New Uri(FileImage, UriKind.Relative))
    End Sub
    Private Sub updOAEnd_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles updOAEnd.GotFocus
        Dim FileImage As String = "/images/newhelpimg/" & cboCutTypeT.SelectedIndex & "-" & actualTool.EntrataLama & "-A-BE-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp5.Source = New BitmapImage(New Uri(FileImage, UriKind.Relative))

    End Sub
    Private Sub updTipCorrectionT_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles updTipCorrectionT.GotFocus
        Dim FileImage As String = "/images/newhelpimg/" & cboCutTypeT.SelectedIndex & "-" & actualTool.EntrataLama & "-T-XX-" & IIf(cboSideT.SelectedIndex = 0, "FU", "FD") & ".PNG"
        imgHelp5.Source = New BitmapImage(New Uri(FileImage, UriKind.Relative))
    End Sub
    Private Sub SaveActualToolCorrection()

        ' Builds a correction from the panel's current tool, the two combo texts and ten numeric
        ' text boxes, then merges it into the list under its three-part key.
        If Not lstToolCorrections Is Nothing Then
            Dim corrToModify1 As New ToolCorrections
            ' If any text box fails CDbl, or actualTool is Nothing, the method returns before the
            ' list or the file is touched.
            Try

                corrToModify1.ToolCode = actualTool.ToolCode
                corrToModify1.CutTypeDescription = cboCutTypeT.Text
                corrToModify1.CutTypeCode = GeEnumtCode(cboCutTypeT.Text)
                corrToModify1.CutSide = cboSideT.Text
                corrToModify1.CorrectionEnd = CDbl(updCorrectionEnd.Text)
                corrToModify1.CorrectionEndReturnCut = CDbl(updRetEnd.Text)
                corrToModify1.CorrectionStart = CDbl(updCorrectionStart.Text)
                corrToModify1.CorrectionStartReturnCut = CDbl(updRetStart.Text)
                corrToModify1.OffsetZ = CDbl(updOffsetZ.Text)
                corrToModify1.OpenAngleCorrectionEnd = CDbl(updOAEnd.Text)
                corrToModify1.OpenAngleCorrectionStart = CDbl(updOAStart.Text)
                corrToModify1.OpeningSizeCorrectionX = CDbl(updSizeX.Text)
                corrToModify1.OpeningSizeCorrectionY = CDbl(updSizeY.Text)
                corrToModify1.TipCorrection = CDbl(updTipCorrectionT.Text)

            Catch ex As Exception
                Return

            End Try

            Dim Cercato As Integer = -1
            Dim corrToModify As ToolCorrections
            ' Cercato stays -1 when no entry has this key; otherwise it holds that entry's index
            ' for the reinsertion.
            For Each Correzione As ToolCorrections In lstToolCorrections
                If Correzione.ToolCode = corrToModify1.ToolCode And Correzione.CutTypeDescription = corrToModify1.CutTypeDescription And Correzione.CutSide = corrToModify1.CutSide Then
                    Cercato = lstToolCorrections.IndexOf(Correzione)
                    corrToModify = Correzione
                    Exit For
                End If
            Next

            ' When AllZero is True, the values are not added as a new entry, and an existing entry
            ' for the key is removed without a replacement.
            If Cercato = -1 Then
                If Not corrToModify1.AllZero Then
                    lstToolCorrections.Add(corrToModify1.Clone)
                    lstToolCorrections.Sort(AddressOf CompareToolCorr)
                End If
            Else
                lstToolCorrections.Remove(corrToModify)
                If Not corrToModify1.AllZero Then
                    lstToolCorrections.Insert(Cercato, corrToModify1.Clone)
                End If
                lstToolCorrections.Sort(AddressOf CompareToolCorr)
            End If

            ' The grid refill, XML write and backup step run whenever all values parsed, even if
            ' they equal the stored entry.
            PopolaGrigliaToolCorrections()
            ToolCorrections.WriteToXml(PathSettings & "\Settings\ToolCorrections.xml", lstToolCorrections)

            If RisultatoConnessione = 1 Then
                Dim Res As Integer = SincroBackup.CreateBackup(MySettings.BackupMode, MatricolaBackup, PathSettings)
                If Not Res = -1 And MySettings.BackupAlertMessage Then
                    MsgBox(Lingua.MLingua(Res), MsgBoxStyle.Critical)

                End If
            ElseIf RisultatoConnessione = 2 Then
                'modificato parametri
                File.WriteAllText(PathSettings & "\_parmodified.dat", 1)
            End If
        End If
    End Sub

    Private Sub Grid701_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Grid701.Loaded
        Lingua.ImpostaLingua(TabControl1, Me.Title)
    End Sub
    ''' <summary>
    ''' Orders tool corrections by tool code, then by cut type code, then by cut side text.
    ''' </summary>
    Public Function CompareToolCorr(ByVal x As ToolCorrections, ByVal y As ToolCorrections) As Integer
        Dim temp As Integer
        ' String.Compare places Nothing before any string. For example, keys ("A1", 3, "X") and
        ' ("A1", 5, "X") tie on tool code, 3.CompareTo(5) is negative, so x sorts first and the
        ' side is never consulted.
        temp = String.Compare(x.ToolCode, y.ToolCode)
        If temp = 0 Then temp = (x.CutTypeCode).CompareTo(y.CutTypeCode)
        If temp = 0 Then
            Return String.Compare(x.CutSide, y.CutSide)
        Else
            Return temp
        End If
    End Function

End Class
