' Lets the user assign a tool to each tool holder of the machine and saves that assignment as the
' machine preset. On load it reads the tool, correction, accessory and material settings and
' refreshes the machine. It then builds one unassigned entry per tool holder and overlays the
' saved preset entries by head number before binding the list. EditPreset edits the selected entry
' in a dialog. OK writes every entry with a real tool code back into the preset, saves it and
' calls RoxyZPreset.
Imports System.ComponentModel
Imports System.Windows
Imports VStudioWDLL

Public Class frmPreset
    ''' <summary>
    ''' True only while OK is saving; during that time any attempt to close the window is cancelled.
    ''' </summary>
    Private OKPremuto As Boolean

    Private Sub frmPreset_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        If OKPremuto = True Then
            e.Cancel = True
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Counts completed loading stages so the error message shows where loading failed; for
        ' example, a trailing 3 means it failed while building the placeholder entries.
        Dim passo As Integer
        Dim Hc As HeadConfig
        Dim headCongs As HeadsConfig
        Dim nHT As Integer
        Try
            ' Load Tools and Materials
            LavorazioneShared.ListaTools = VStudioClass.Tools.LoadToolsFromFile(LavorazioneShared.PathSettings & "\settings\tools.xml", False)
            ParametriMacchina.LoadDetTool()
            LavorazioneShared.ListaToolsCorrections = VStudioClass.ToolCorrections.LoadFromFile(LavorazioneShared.PathSettings & "\settings\toolcorrections.xml")
            LavorazioneShared.ListaToolAccessories = VStudioClass.ToolAccessories.LoadFromFile(LavorazioneShared.PathSettings & "\settings\toolaccessories.xml", "")
            passo += 1
            ParametriMacchina.LoadMat()
            ParametriMacchina.loadMatDet()
            passo += 1
            LavorazioneShared.UpdateMachine()
            passo += 1

            headCongs = New HeadsConfig  ' one entry per tool holder
            For nHT = 1 To LavorazioneShared.Machine.ToolHolders
                ' Unassigned placeholder for holder nHT; holders without a preset entry keep it.
                Hc = New HeadConfig(nHT, "I", System.Windows.Media.Colors.Black.ToString, "", "-----", "-----", "-----", 0, 0, False, False)
                headCongs.HeadsConfiguration.Add(Hc)    ' full configuration
            Next
            passo += 1
            For Each item As HeadConfig In LavorazioneShared.MachinePreset.HeadsConfiguration   ' fill the full configuration with the preset config
                ' HeadNumber is 1-based, so head 3 replaces index 2. A number outside 1 to
                ' ToolHolders throws, and the error is shown with stage 4. Cloning keeps edits
                ' away from the preset until OK.
                headCongs.HeadsConfiguration(item.HeadNumber - 1) = item.clone
            Next
            passo += 1
            lstvmConfig.ItemsSource = headCongs.HeadsConfiguration  ' binding listviewmodel to full heads configuration
        Catch ex As Exception
            MsgBox(ex.Message & " " & passo.ToString)
        End Try
    End Sub

    Private Sub EditPreset()    ' edit item in listviewmodel
        Dim frm1 As New frmSetFixedTool
        Dim Hc As HeadConfig = lstvmConfig.SelectedItem
        frm1.HeadConfig = Hc
        frm1.ShowDialog()
        ' The dialog changes Hc in place, so the list must be refreshed to show the change.
        lstvmConfig.Items.Refresh()
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        ' Disabling both buttons and pumping the dispatcher shows the disabled state before the
        ' save starts and blocks a second click.
        cmdCancel.IsEnabled = False
        cmdOk.IsEnabled = False
        DoEvents(Me.Dispatcher)
        Dim HC As HeadConfig
        OKPremuto = True
        ' The preset is rebuilt from scratch, so entries still marked "-----" (unassigned holders)
        ' are not saved.
        LavorazioneShared.MachinePreset.HeadsConfiguration.Clear()  ' reset config
        For Each HC In lstvmConfig.Items     ' build the whole heads config
            If HC.ToolCode <> "-----" Then
                LavorazioneShared.MachinePreset.HeadsConfiguration.Add(HC.clone)
            End If
        Next
        LavorazioneShared.MachinePreset.WriteXML()  ' write xml file
        If LavorazioneShared.MachinePreset.HeadsConfiguration.Count > 0 Then
            imgRoxy.Visibility = Windows.Visibility.Visible
        End If
        LavorazioneShared.LastHeadsConfig = LavorazioneShared.MachinePreset.clone   ' save global preset
        LavorazioneShared.RoxyZPreset() ' update roxy
        ' Must be cleared before Close, or the Closing handler would cancel it.
        OKPremuto = False
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
End Class
