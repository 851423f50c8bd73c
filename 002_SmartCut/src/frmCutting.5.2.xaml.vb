' Builds the frmCutting window's setup and material-selection logic: it loads a color theme into
' the application resources, reads settings and the message-disable flag, and fills the twelve
' per-layer controls of each station with default material codes. SetLayer enables or clears those
' layer controls from a list of active layers and limits the cut-type combo boxes to the cut types
' used by the loaded passepartouts. The material buttons open a selection dialog, write the chosen
' code into one or all layers, then refresh the layer list, distances and accessories in a fixed
' order. DoWork runs the connection and the ISO command file while the cmdRoxy button is disabled
' and the wait cursor shows.
Imports VStudioWDLL.LavorazioneShared
Imports VStudioClass
Imports VStudioClass.SharedLingua
Imports VStudioClass.UtilityFunctions
Imports VStudioClass.SetMain
Imports VStudioClass.ClsFrame
Imports VStudioWDLL
Imports VStudioWDLL.SatHorizontalSheet
Imports System.Xml.Linq
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Threading
Partial Public Class frmCutting
    Inherits System.Windows.Window


#Region "Temi colore del programma"
    Private Sub CaricaTema()
        ' The setting is upper-cased, so the match ignores case; a value outside these five leaves
        ' the current merged dictionaries untouched.
        Select Case VStudioWDLL.LavorazioneShared.VSettings.ColorTheme.ToUpper
            Case "GREEN"
                ' Clearing first leaves exactly one theme dictionary merged, so resources from a
                ' previously loaded theme cannot linger beside the new one.
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim theme2 As New Uri("./DiscoveryGreen.Xaml", UriKind.RelativeOrAbsolute)
                Dim rd2 As New ResourceDictionary()
                rd2.Source = theme2
                Application.Current.Resources.MergedDictionaries.Add(rd2)
            Case "RED"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim theme As New Uri("./DiscoveryRed.Xaml", UriKind.RelativeOrAbsolute)
                Dim rd As New ResourceDictionary()
                rd.Source = theme
                Application.Current.Resources.MergedDictionaries.Add(rd)
            Case "WHITE"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim theme As New Uri("./DiscoveryWhite.Xaml", UriKind.RelativeOrAbsolute)
                Dim rd As New ResourceDictionary()
                rd.Source = theme
                Application.Current.Resources.MergedDictionaries.Add(rd)
            Case "BLUE"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim theme As New Uri("./DiscoveryBlue.Xaml", UriKind.RelativeOrAbsolute)
                Dim rd As New ResourceDictionary()
                rd.Source = theme
                Application.Current.Resources.MergedDictionaries.Add(rd)
            Case "YELLOW"
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim theme As New Uri("./DiscoveryYellow.Xaml", UriKind.RelativeOrAbsolute)
                Dim rd As New ResourceDictionary()
                rd.Source = theme
                Application.Current.Resources.MergedDictionaries.Add(rd)
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Its signature matches a RunWorkerCompleted handler. It flushes pending dispatcher work first
    ''' so the UI is current before the blocking calls below run on this thread.
    ''' </summary>
    Private Sub DoWork(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)

        DoEvents(Dispatcher)

        frmC.cmdRoxy.IsEnabled = False
        frmC.Cursor = Input.Cursors.Wait
        ' Connessione runs before EseguiFileComandiISO; the button and cursor are restored only
        ' after both return, and ConnessioneInCorso is cleared last.
        Connessione()
        EseguiFileComandiISO()
        frmC.Cursor = Input.Cursors.Arrow
        frmC.cmdRoxy.IsEnabled = True
        ConnessioneInCorso = False

    End Sub
    Private Sub Initialize()

        Dim vSettingsStr As String = PathSettings & "\settings\settings.xml"
        ' Replaces the shared settings object with one read from the settings folder. Everything
        ' below reads from this new instance, so this must run first.
        VStudioWDLL.LavorazioneShared.VSettings = New VStudioClass.Setting(vSettingsStr)
        VStudioWDLL.LavorazioneShared.VSettings.PrimaProfiloLMode = PrimaProfiloLModeSessione

        If VStudioWDLL.LavorazioneShared.VSettings.BackupMode = EnumClass.BackupMode.None Then
            ' A BackupMode of None is fatal: after the message, End terminates the whole process
            ' immediately.
            MsgBox(MLingua(76, "SET BACKUP MODE"), MsgBoxStyle.Critical)
            End
        End If

        MyTextBox.UserControl1.UM = VStudioWDLL.LavorazioneShared.VSettings.UM
        MyTextBox.UserControl1.UMIncrement = VStudioWDLL.LavorazioneShared.VSettings.UpDownIncrement
        MyTextBox.PowerTextBox.UM = VStudioWDLL.LavorazioneShared.VSettings.UM


        ' Layers are numbered 1 to 12 for both stations; each text box starts with that station's
        ' default material code for the same index.
        For i As Integer = 1 To 12
            LayerGetObject("TXTL", i, EnumClass.Stazioni.Sinistro).text = VStudioWDLL.LavorazioneShared.MatCodePredefinito(EnumClass.Stazioni.Sinistro, i)
            LayerGetObject("TXTL", i, EnumClass.Stazioni.DestroLivello1).text = VStudioWDLL.LavorazioneShared.MatCodePredefinito(EnumClass.Stazioni.DestroLivello1, i)
        Next

        inFile = "Temp.iso"

        Try
            ' Only the first node of DisableMessages.xml is read. If it is an element whose value
            ' is "true" in any letter case, messages are disabled.
            If CType(XDocument.Load(PathSettings & "\DisableMessages.xml").Nodes.ElementAtOrDefault(0), XElement).Value.ToUpper = "TRUE" Then
                MessaggiDisabilitati = True
            Else
                MessaggiDisabilitati = False
            End If
        Catch ex As Exception
            ' Any failure falls back to messages enabled: a missing or unreadable file, a first
            ' node that is not an element (the cast throws), or an empty document.
            MessaggiDisabilitati = False
        End Try

    End Sub
    ''' <summary>
    ''' Layers whose number is in listaLayerAttivi are enabled and checked; every other layer from 1
    ''' to 12 is disabled, unchecked and has its material text cleared.
    ''' </summary>
    Private Sub SetLayer(ByVal listaLayerAttivi As Generic.List(Of Integer), ByVal Station As VStudioClass.EnumClass.Stazioni)

        For i As Integer = 1 To 12
            If Not listaLayerAttivi.Contains(i) Then
                LayerGetObject("CBOLEN", i, Station).isenabled = False
                LayerGetObject("CBOLEN", i, Station).ischecked = False
                LayerGetObject("TXTL", i, Station).isenabled = False
                LayerGetObject("TXTL", i, Station).text = ""
                LayerGetObject("CMDMAT", i, Station).isenabled = False

                LayerGetObject("CMDMD", i, Station).isenabled = False
                LayerGetObject("CBOLREV", i, Station).isenabled = False
                LayerGetObject("CBOLREV", i, Station).ischecked = False
            Else
                LayerGetObject("CBOLEN", i, Station).isenabled = True
                LayerGetObject("CBOLEN", i, Station).ischecked = True
                LayerGetObject("TXTL", i, Station).isenabled = True
                ' An empty text gets MatCodeVXML if one is pending, else the station default. A
                ' filled text is overwritten only by a pending MatCodeVXML. Example: text "" with
                ' MatCodeVXML "" gets MatCodePredefinito(Station, i).
                If LayerGetObject("TXTL", i, Station).text = "" Then
                    If MatCodeVXML = "" Then
                        LayerGetObject("TXTL", i, Station).text = VStudioWDLL.LavorazioneShared.MatCodePredefinito(Station, i)
                    Else
                        LayerGetObject("TXTL", i, Station).text = MatCodeVXML
                    End If
                Else
                    If MatCodeVXML <> "" Then LayerGetObject("TXTL", i, Station).text = MatCodeVXML
                End If
                LayerGetObject("CMDMAT", i, Station).isenabled = True
                LayerGetObject("CMDMD", i, Station).isenabled = True
                LayerGetObject("CBOLREV", i, Station).isenabled = True

            End If
        Next
        ' MatCodeVXML is consumed once. Clearing it here stops the next SetLayer call from
        ' overwriting the texts again.
        MatCodeVXML = ""

        ' Every cut-type item is hidden first, then only the last two items plus those matching an
        ' aperture's CutType are shown again.
        For Each t As ComboBoxItem In cboCutOnlyL.Items
            t.Visibility = Visibility.Collapsed
        Next

        For Each t As ComboBoxItem In cboCutOnlyLBis.Items
            t.Visibility = Visibility.Collapsed
        Next

        For Each t As ComboBoxItem In cboCutOnlyR.Items
            t.Visibility = Visibility.Collapsed
        Next

        ' The last two items of each combo stay visible whatever apertures exist. With five items,
        ' indexes 3 and 4 always show.
        CType(cboCutOnlyL.Items(cboCutOnlyL.Items.Count - 1), ComboBoxItem).Visibility = Visibility.Visible
        CType(cboCutOnlyLBis.Items(cboCutOnlyLBis.Items.Count - 1), ComboBoxItem).Visibility = Visibility.Visible
        CType(cboCutOnlyR.Items(cboCutOnlyR.Items.Count - 1), ComboBoxItem).Visibility = Visibility.Visible

        CType(cboCutOnlyL.Items(cboCutOnlyL.Items.Count - 2), ComboBoxItem).Visibility = Visibility.Visible
        CType(cboCutOnlyLBis.Items(cboCutOnlyLBis.Items.Count - 2), ComboBoxItem).Visibility = Visibility.Visible
        CType(cboCutOnlyR.Items(cboCutOnlyR.Items.Count - 2), ComboBoxItem).Visibility = Visibility.Visible

        For Each passeptout As WPassepartout In ListaPassLeft
            For Each elPas As VStudioWDLL.PassElement In passeptout.PassElements
                For Each ap As VStudioWDLL.Apertura In elPas.Apertures
                    Try
                        ' CutType is used directly as an item index. A value outside the item
                        ' range throws and is swallowed, so that aperture simply reveals nothing.
                        ' The left passepartouts drive both left combos.
                        CType(cboCutOnlyL.Items(ap.CutType), ComboBoxItem).Visibility = Visibility.Visible
                        CType(cboCutOnlyLBis.Items(ap.CutType), ComboBoxItem).Visibility = Visibility.Visible
                    Catch ex As Exception

                    End Try
                Next
            Next
        Next
        For Each passeptout As WPassepartout In ListaPassRight
            For Each elPas As VStudioWDLL.PassElement In passeptout.PassElements
                For Each ap As VStudioWDLL.Apertura In elPas.Apertures
                    Try
                        CType(cboCutOnlyR.Items(ap.CutType), ComboBoxItem).Visibility = Visibility.Visible
                    Catch ex As Exception

                    End Try
                Next
            Next
        Next

        Try
            ' Selects the last item, which the code above has just made visible.
            cboCutOnlyL.SelectedIndex = cboCutOnlyL.Items.Count - 1
            cboCutOnlyLBis.SelectedIndex = cboCutOnlyLBis.Items.Count - 1
            cboCutOnlyR.SelectedIndex = cboCutOnlyR.Items.Count - 1
        Catch ex As Exception

        End Try

        ' Runs after the layer controls are updated, so it reads their final state.
        LayerSettingsToList()

    End Sub

#Region "Button Set of Material "
    Private Sub cmdMat1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdMat1.Click, cmdMat2.Click, cmdMat3.Click, cmdMat4.Click, cmdMat5.Click, cmdMat6.Click,
                                                                                                     cmdMat7.Click, cmdMat8.Click, cmdMat9.Click, cmdMat10.Click, cmdMat11.Click, cmdMat12.Click
        Dim f As New MaterialSelectionWindow()
        f.ShowDialog()

        If Not f.MatSel Is Nothing Then
            ' Only cmdMat1 ends in "t1" (cmdMat11 ends in "11"). It applies to all layers when
            ' layers 2 to 12 are either empty or equal to layer 1; otherwise it changes layer 1
            ' alone.
            If Right(sender.name, 2) = "t1" Then
                Dim controllo As Boolean = True
                For p As Integer = 2 To 12
                    If LayerGetObject("TXTL", p, EnumClass.Stazioni.Sinistra).text <> "" AndAlso LayerGetObject("TXTL", p, EnumClass.Stazioni.Sinistra).text <> LayerGetObject("TXTL", 1, EnumClass.Stazioni.Sinistra).text Then
                        controllo = False
                    End If
                Next

                If controllo Then
                    For p As Integer = 1 To 12
                        ' Only non-empty layers receive the code, so disabled or cleared layers
                        ' stay empty and each changed layer is recorded in AggiornaRecentMats.
                        If LayerGetObject("TXTL", p, EnumClass.Stazioni.Sinistra).text <> "" Then
                            LayerGetObject("TXTL", p, EnumClass.Stazioni.Sinistra).text = f.MatSel.MatCode
                            AggiornaRecentMats(f.MatSel.MatCode, EnumClass.Stazioni.Sinistra, p)
                        End If
                    Next

                Else
                    LayerGetObject("TXTL", 1, EnumClass.Stazioni.Sinistra).text = f.MatSel.MatCode
                    AggiornaRecentMats(f.MatSel.MatCode, EnumClass.Stazioni.Sinistra, 1)
                End If
            Else
                ' The layer number comes from the button name. cmdMat12 gives "12". cmdMat5 gives
                ' "t5", which is not numeric, so the last character "5" is used. The string is
                ' passed on as the layer index.
                Dim mia As String = Right(sender.name, 2)
                If Not IsNumeric(mia) Then mia = Right(sender.name, 1)
                LayerGetObject("TXTL", mia, EnumClass.Stazioni.Sinistra).text = f.MatSel.MatCode
                AggiornaRecentMats(f.MatSel.MatCode, EnumClass.Stazioni.Sinistra, mia)
            End If

            ' updDistX_ButtonClick runs once with zeroed distances before ImpostaDistanzeEsterna
            ' and once after it, so the final call sees whatever state ImpostaDistanzeEsterna
            ' leaves. Accessories are recomputed and checked last.
            LayerSettingsToList()
            updDistX.Text = 0
            updDistY.Text = 0
            updDistX_ButtonClick(Me, Nothing)
            ImpostaDistanzeEsterna(EnumClass.Stazioni.Sinistra)
            updDistX_ButtonClick(Me, Nothing)
            VStudioWDLL.LavorazioneShared.SetAccessories()
            SegnalaIncongruenzaAccessories()
        End If
    End Sub

    Private Sub cmdMat1_2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdMat1_2.Click, cmdMat2_2.Click, cmdMat3_2.Click, cmdMat4_2.Click, cmdMat5_2.Click, cmdMat6_2.Click, cmdMat7_2.Click,
                                                                                                  cmdMat8_2.Click, cmdMat9_2.Click, cmdMat10_2.Click, cmdMat11_2.Click, cmdMat12_2.Click
        ' Unlike the left-station handler, this one calls ResetResume before the dialog opens,
        ' even if the user then cancels.
        ResetResume()
        Dim f As New MaterialSelectionWindow()
        f.ShowDialog()

        If Not f.MatSel Is Nothing Then
            ' Only cmdMat1_2 ends in "t1_2" (cmdMat11_2 ends in "11_2"). Its all-layers rule
            ' matches the left station's, applied to Destra.
            If Right(sender.name, 4) = "t1_2" Then
                Dim controllo As Boolean = True
                For p As Integer = 2 To 12
                    If LayerGetObject("TXTL", p, EnumClass.Stazioni.Destra).text <> "" AndAlso LayerGetObject("TXTL", p, EnumClass.Stazioni.Destra).text <> LayerGetObject("TXTL", 1, EnumClass.Stazioni.Destra).text Then
                        controllo = False
                    End If
                Next

                If controllo Then
                    For p As Integer = 1 To 12
                        If LayerGetObject("TXTL", p, EnumClass.Stazioni.Destra).text <> "" Then
                            LayerGetObject("TXTL", p, EnumClass.Stazioni.Destra).text = f.MatSel.MatCode
                            AggiornaRecentMats(f.MatSel.MatCode, EnumClass.Stazioni.Destra, p)
                        End If
                    Next

                Else
                    LayerGetObject("TXTL", 1, EnumClass.Stazioni.Destra).text = f.MatSel.MatCode
                    AggiornaRecentMats(f.MatSel.MatCode, EnumClass.Stazioni.Destra, 1)
                End If
            Else
                ' Removing "cmdMat" leaves "5_2" or "12_2". The first two characters give "5_" or
                ' "12", and dropping "_" yields "5" or "12".
                Dim mia As String = sender.name.ToString.Replace("cmdMat", "").Substring(0, 2).Replace("_", "")
                LayerGetObject("TXTL", mia, EnumClass.Stazioni.Destra).text = f.MatSel.MatCode
                AggiornaRecentMats(f.MatSel.MatCode, EnumClass.Stazioni.Destra, mia)
            End If

            ' Follows the same refresh order as the left station, using the right-station distance
            ' fields and ImpostaDistanzeEsterna for Destra.
            LayerSettingsToList()
            updDistX1.Text = 0
            updDistY1.Text = 0
            updDistX1_ButtonClick(Me, Nothing)
            ImpostaDistanzeEsterna(EnumClass.Stazioni.Destra)
            updDistX1_ButtonClick(Me, Nothing)
            VStudioWDLL.LavorazioneShared.SetAccessories()
            SegnalaIncongruenzaAccessories()
        End If
    End Sub

#End Region

End Class
