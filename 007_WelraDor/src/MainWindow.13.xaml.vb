' Drives part of the main window's preferences area. Tree-view items switch the visible
' TabPreferences page. The EB settings pages are filled from the shared MyEBSettings object and
' written back to it, and SalvaSettingsEB then persists it with WriteToXml.
' AggiornaInterfacciaEBSettings has to run before a save gives sensible results, because each tool
' image's Tag carries the tool code that the save reads back; the cmdEB tool handlers change that
' Tag through the SceltaTooldet picker dialog. Folder-browser buttons only put chosen paths into
' text boxes. A menu command connects to the machine, may reset its FMD parameters, and then
' closes the window.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports VStudioClass
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Asks for confirmation, then connects through Connessione and goes on only when
    ''' RisultatoConnessione equals 1. The reset write is sent only when the machine reports a
    ''' nonzero value in the first ten rows. Either way, after a successful connection the user is
    ''' told to restart and the window closes, so the restart message also appears when nothing was
    ''' written.
    ''' </summary>
    Private Sub MenuRestoreFMD_Click(sender As Object, e As RoutedEventArgs) Handles MenuRestoreFMD.Click
        If MsgBox("Are you sure to restore FMD parameters. Actual configuration will be lost", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then Exit Sub
        Connessione()
        If RisultatoConnessione = 1 Then 'inizializzazione variabili macchina
            Dim bRipristina As Boolean = False
            ' Scans LeggiE0 rows 0 to 9 in column 0 and stops at the first nonzero one. Val turns
            ' text that is not numeric into 0. Because of rounding to one decimal, 0.04 counts as
            ' zero, while 0.06 rounds to 0.1 and triggers the reset.
            For r = 0 To 9
                If Math.Round(Val(LeggiE0(r, 0)), 1) <> 0 Then
                    bRipristina = True
                    Exit For
                End If
            Next

            If bRipristina Then
                ' A single write with the arguments shown. It is skipped when every scanned value
                ' rounded to zero, so in that case the machine is not written to.
                ScriviE0(997, 2, 0)
            End If
            MsgBox("Settings must be restarted", MsgBoxStyle.Exclamation)
            Me.Close()
        Else
            MsgBox("Unable to connect", MsgBoxStyle.Critical)
        End If
    End Sub
#Region "IMPOSTAZIONI BANCO"

    ''' <summary>
    ''' TreeViewItem.Selected is a bubbling routed event, so selecting a child node such as the
    ''' border or tool item also raises it here. The IsSelected check stops this parent handler from
    ''' replacing the child's tab with the general tab after the child's handler has run.
    ''' </summary>
    Private Sub TVIEBSettings_Selected(sender As Object, e As RoutedEventArgs) Handles TVIEBSettings.Selected
        If TVIEBSettings.IsSelected Then
            TabPreferences.SelectedItem = TabItemEBSettings
        End If
    End Sub

    ''' <summary>
    ''' Each child node maps to exactly one TabPreferences page; the parent handler defers to this
    ''' choice through its IsSelected check.
    ''' </summary>
    Private Sub TVIEBSettingsborder_Selected(sender As Object, e As RoutedEventArgs) Handles TVIEBSettingsBorder.Selected
        TabPreferences.SelectedItem = TabItemEBSettingsBorder
    End Sub

    Private Sub TVIEBSettingsselection_Selected(sender As Object, e As RoutedEventArgs) Handles TVIEBSettingsSelection.Selected
        TabPreferences.SelectedItem = TabItemEBSettingsSelection
    End Sub

    Private Sub TVIEBSettingstool_Selected(sender As Object, e As RoutedEventArgs) Handles TVIEBSettingsTool.Selected
        TabPreferences.SelectedItem = TabItemEBSettingsTool
    End Sub

    ''' <summary>
    ''' Copies the fields of MyEBSettings into the EB settings controls. It is the inverse of
    ''' SalvaSettingsEB, and the two must be kept in step when a setting is added.
    ''' </summary>
    Private Sub AggiornaInterfacciaEBSettings()
        updEBBorderT.Text = MyEBSettings.TopBorder
        updEBBorderR.Text = MyEBSettings.RightBorder
        updEBBorderB.Text = MyEBSettings.BottomBorder
        updEBBorderL.Text = MyEBSettings.LeftBorder
        chkSingleClick.IsChecked = MyEBSettings.SelectionWithClick
        ' Precision is compared after ToUpper, so "s" and "S" both select the small option. Any
        ' other value matches no case and leaves the three radio buttons as they already were.
        Select Case MyEBSettings.Precision.ToUpper
            Case "S"
                rdbSmall.IsChecked = True
            Case "M"
                rdbMedium.IsChecked = True
            Case "L"
                rdbLarge.IsChecked = True
        End Select

        ' Only "C", in either case, selects containment. Every other value selects the intersect
        ' option, which SalvaSettingsEB then writes back as "I".
        If MyEBSettings.ContainsOIntersect.ToUpper = "C" Then
            rdbEBContain.IsChecked = True
        Else
            rdbEBInteresct.IsChecked = True
        End If

        txtM3Path.Text = MyEBSettings.M3Path
        txtImportPath.Text = MyEBSettings.ImportDefaultPath

        ' Each tool slot is rendered the same way. The icon comes from the relative URI
        ' /images/<name>.ico built with GetToolIconName, the tooltip shows code and description,
        ' and Tag stores the bare code. SalvaSettingsEB saves the Tag, while the picker handlers
        ' pass the tooltip as the old tool.
        imgEBCut.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.CutTool) & ".ico", UriKind.Relative))
        imgEBCut.ToolTip = MyEBSettings.CutTool & " - " & getToolDescriptionByCode(MyEBSettings.CutTool)
        imgEBCut.Tag = MyEBSettings.CutTool
        imgEBHalfCut.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.HalfCutTool) & ".ico", UriKind.Relative))
        imgEBHalfCut.ToolTip = MyEBSettings.HalfCutTool & " - " & getToolDescriptionByCode(MyEBSettings.HalfCutTool)
        imgEBHalfCut.Tag = MyEBSettings.HalfCutTool
        imgEBInnerCut.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.InnerCutTool) & ".ico", UriKind.Relative))
        imgEBInnerCut.ToolTip = MyEBSettings.InnerCutTool & " - " & getToolDescriptionByCode(MyEBSettings.InnerCutTool)
        imgEBInnerCut.Tag = MyEBSettings.InnerCutTool
        imgEBCreasing.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.CreasingTool) & ".ico", UriKind.Relative))
        imgEBCreasing.ToolTip = MyEBSettings.CreasingTool & " - " & getToolDescriptionByCode(MyEBSettings.CreasingTool)
        imgEBCreasing.Tag = MyEBSettings.CreasingTool
        imgEBDecor.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.DecorTool) & ".ico", UriKind.Relative))
        imgEBDecor.ToolTip = MyEBSettings.DecorTool & " - " & getToolDescriptionByCode(MyEBSettings.DecorTool)
        imgEBDecor.Tag = MyEBSettings.DecorTool
        imgEBPerforating.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.PerforatingCutTool) & ".ico", UriKind.Relative))
        imgEBPerforating.ToolTip = MyEBSettings.PerforatingCutTool & " - " & getToolDescriptionByCode(MyEBSettings.PerforatingCutTool)
        imgEBPerforating.Tag = MyEBSettings.PerforatingCutTool
        imgEBVCut.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.VCutTool) & ".ico", UriKind.Relative))
        imgEBVCut.ToolTip = MyEBSettings.VCutTool & " - " & getToolDescriptionByCode(MyEBSettings.VCutTool)
        imgEBVCut.Tag = MyEBSettings.VCutTool
        imgEBOsccillating.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.OscillatingCutTool) & ".ico", UriKind.Relative))
        imgEBOsccillating.ToolTip = MyEBSettings.OscillatingCutTool & " - " & getToolDescriptionByCode(MyEBSettings.OscillatingCutTool)
        imgEBOsccillating.Tag = MyEBSettings.OscillatingCutTool
        imgEBDebossing.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.DebossingTool) & ".ico", UriKind.Relative))
        imgEBDebossing.ToolTip = MyEBSettings.DebossingTool & " - " & getToolDescriptionByCode(MyEBSettings.DebossingTool)
        imgEBDebossing.Tag = MyEBSettings.DebossingTool
        imgEBReverse.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.ReverseCutTool) & ".ico", UriKind.Relative))
        imgEBReverse.ToolTip = MyEBSettings.ReverseCutTool & " - " & getToolDescriptionByCode(MyEBSettings.ReverseCutTool)
        imgEBReverse.Tag = MyEBSettings.ReverseCutTool
        imgEBBevel.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.BevelCutTool) & ".ico", UriKind.Relative))
        imgEBBevel.ToolTip = MyEBSettings.BevelCutTool & " - " & getToolDescriptionByCode(MyEBSettings.BevelCutTool)
        imgEBBevel.Tag = MyEBSettings.BevelCutTool
        imgEBKiss.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.KissCutTool) & ".ico", UriKind.Relative))
        imgEBKiss.ToolTip = MyEBSettings.KissCutTool & " - " & getToolDescriptionByCode(MyEBSettings.KissCutTool)
        imgEBKiss.Tag = MyEBSettings.KissCutTool
        imgEBDrop.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(MyEBSettings.DropTool) & ".ico", UriKind.Relative))
        imgEBDrop.ToolTip = MyEBSettings.DropTool & " - " & getToolDescriptionByCode(MyEBSettings.DropTool)
        imgEBDrop.Tag = MyEBSettings.DropTool
    End Sub

    ''' <summary>
    ''' Reads the controls back into MyEBSettings and persists them with WriteToXml. Tool codes come
    ''' from the image Tags, not from the tooltips, so a slot keeps whatever code
    ''' AggiornaInterfacciaEBSettings or a picker handler last put in its Tag.
    ''' </summary>
    Private Sub SalvaSettingsEB()
        MyEBSettings.TopBorder = updEBBorderT.Text
        MyEBSettings.RightBorder = updEBBorderR.Text
        MyEBSettings.BottomBorder = updEBBorderB.Text
        MyEBSettings.LeftBorder = updEBBorderL.Text
        MyEBSettings.SelectionWithClick = chkSingleClick.IsChecked
        ' The three checks are independent, so with none checked Precision keeps its earlier value
        ' instead of being cleared. An IsChecked of Nothing counts as False in these tests.
        If rdbSmall.IsChecked Then MyEBSettings.Precision = "S"
        If rdbMedium.IsChecked Then MyEBSettings.Precision = "M"
        If rdbLarge.IsChecked Then MyEBSettings.Precision = "L"

        If rdbEBContain.IsChecked Then
            MyEBSettings.ContainsOIntersect = "C"
        Else
            MyEBSettings.ContainsOIntersect = "I"
        End If

        MyEBSettings.M3Path = txtM3Path.Text
        MyEBSettings.ImportDefaultPath = txtImportPath.Text

        MyEBSettings.CutTool = imgEBCut.Tag
        MyEBSettings.HalfCutTool = imgEBHalfCut.Tag
        MyEBSettings.InnerCutTool = imgEBInnerCut.Tag
        MyEBSettings.CreasingTool = imgEBCreasing.Tag
        MyEBSettings.DecorTool = imgEBDecor.Tag
        MyEBSettings.PerforatingCutTool = imgEBPerforating.Tag
        MyEBSettings.VCutTool = imgEBVCut.Tag
        MyEBSettings.OscillatingCutTool = imgEBOsccillating.Tag
        MyEBSettings.ReverseCutTool = imgEBReverse.Tag
        MyEBSettings.DebossingTool = imgEBDebossing.Tag
        MyEBSettings.BevelCutTool = imgEBBevel.Tag
        MyEBSettings.KissCutTool = imgEBKiss.Tag
        MyEBSettings.DropTool = imgEBDrop.Tag

        ' Settings are persisted only at this point; edits made through the pickers or text boxes
        ' stay in memory until it runs.
        MyEBSettings.WriteToXml()
    End Sub

#Region "Gestione utensili"
    ''' <summary>
    ''' Picker flow shared by the tool buttons that follow. It gives the dialog a cut-type number
    ''' specific to the slot and the slot's current tooltip, shows the dialog modally, and updates
    ''' the slot only when a code was chosen. Only that number and the target image differ between
    ''' handlers.
    ''' </summary>
    Private Sub cmdEBCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdEBCut.Click
        Dim frm As New SceltaTooldet
        frm.TipoDiTaglio = 0
        frm.OldTool = imgEBCut.ToolTip
        ' A slot with no tooltip yet is turned into an empty string, so the dialog always receives
        ' text.
        If frm.OldTool Is Nothing Then frm.OldTool = ""
        If frm.TipoDiTaglio = "" Then Exit Sub
        frm.ShowDialog()

        ' An empty ChosenCode means no tool was picked, and the slot keeps its icon, tooltip and
        ' Tag.
        If frm.ChosenCode = "" Then Exit Sub

        imgEBCut.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(frm.ChosenCode) & ".ico", UriKind.Relative))
        ' Description may already contain "code - ", and every occurrence is removed before the
        ' prefix is added again, so the code is not doubled. For example, code A with description
        ' "A - Blade" or "Blade" gives the tooltip "A - Blade" either way.
        imgEBCut.ToolTip = frm.ChosenCode & " - " & frm.Description.Replace(frm.ChosenCode & " - ", "").Trim
        ' Tag must hold the bare code because SalvaSettingsEB saves it directly as the setting.
        imgEBCut.Tag = frm.ChosenCode
    End Sub

    ''' <summary>
    ''' Same flow as cmdEBCut_Click for the half-cut slot, with cut-type 7.
    ''' </summary>
    Private Sub cmdEBHalfCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdEBHalfCut.Click
        Dim frm As New SceltaTooldet
        frm.TipoDiTaglio = 7
        frm.OldTool = imgEBHalfCut.ToolTip
        If frm.OldTool Is Nothing Then frm.OldTool = ""
        If frm.TipoDiTaglio = "" Then Exit Sub
        frm.ShowDialog()
        If frm.ChosenCode = "" Then Exit Sub

        imgEBHalfCut.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(frm.ChosenCode) & ".ico", UriKind.Relative))
        imgEBHalfCut.ToolTip = frm.ChosenCode & " - " & frm.Description.Replace(frm.ChosenCode & " - ", "").Trim
        imgEBHalfCut.Tag = frm.ChosenCode
    End Sub

    ''' <summary>
    ''' Same flow for the inner-cut slot, with cut-type 6.
    ''' </summary>
    Private Sub cmdEBInnerCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdEBInnerCut.Click
        Dim frm As New SceltaTooldet
        frm.TipoDiTaglio = 6
        frm.OldTool = imgEBInnerCut.ToolTip
        If frm.OldTool Is Nothing Then frm.OldTool = ""
        If frm.TipoDiTaglio = "" Then Exit Sub
        frm.ShowDialog()
        If frm.ChosenCode = "" Then Exit Sub

        imgEBInnerCut.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(frm.ChosenCode) & ".ico", UriKind.Relative))
        imgEBInnerCut.ToolTip = frm.ChosenCode & " - " & frm.Description.Replace(frm.ChosenCode & " - ", "").Trim
        imgEBInnerCut.Tag = frm.ChosenCode
    End Sub

    ''' <summary>
    ''' Same flow for the creasing slot, with cut-type 4.
    ''' </summary>
    Private Sub cmdEBCreasing_Click(sender As Object, e As RoutedEventArgs) Handles cmdEBCreasing.Click
        Dim frm As New SceltaTooldet
        frm.TipoDiTaglio = 4
        frm.OldTool = imgEBCreasing.ToolTip
        If frm.OldTool Is Nothing Then frm.OldTool = ""
        If frm.TipoDiTaglio = "" Then Exit Sub
        frm.ShowDialog()
        If frm.ChosenCode = "" Then Exit Sub

        imgEBCreasing.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(frm.ChosenCode) & ".ico", UriKind.Relative))
        imgEBCreasing.ToolTip = frm.ChosenCode & " - " & frm.Description.Replace(frm.ChosenCode & " - ", "").Trim
        imgEBCreasing.Tag = frm.ChosenCode
    End Sub

    Private Sub cmdEBDecor_Click(sender As Object, e As RoutedEventArgs) Handles cmdEBDecor.Click
        Dim frm As New SceltaTooldet
        frm.TipoDiTaglio = 3
        frm.OldTool = imgEBDecor.ToolTip
        If frm.OldTool Is Nothing Then frm.OldTool = ""
        If frm.TipoDiTaglio = "" Then Exit Sub
        frm.ShowDialog()
        If frm.ChosenCode = "" Then Exit Sub

        imgEBDecor.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(frm.ChosenCode) & ".ico", UriKind.Relative))
        imgEBDecor.ToolTip = frm.ChosenCode & " - " & frm.Description.Replace(frm.ChosenCode & " - ", "").Trim
        imgEBDecor.Tag = frm.ChosenCode
    End Sub

    ''' <summary>
    ''' Same flow for the perforating slot, with cut-type 8.
    ''' </summary>
    Private Sub cmdEBPerforating_Click(sender As Object, e As RoutedEventArgs) Handles cmdEBPerforating.Click
        Dim frm As New SceltaTooldet
        frm.TipoDiTaglio = 8
        frm.OldTool = imgEBPerforating.ToolTip
        If frm.OldTool Is Nothing Then frm.OldTool = ""
        If frm.TipoDiTaglio = "" Then Exit Sub
        frm.ShowDialog()
        If frm.ChosenCode = "" Then Exit Sub

        imgEBPerforating.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(frm.ChosenCode) & ".ico", UriKind.Relative))
        imgEBPerforating.ToolTip = frm.ChosenCode & " - " & frm.Description.Replace(frm.ChosenCode & " - ", "").Trim
        imgEBPerforating.Tag = frm.ChosenCode
    End Sub

    Private Sub cmdEBVCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdEBVCut.Click
        Dim frm As New SceltaTooldet
        frm.TipoDiTaglio = 9
        frm.OldTool = imgEBVCut.ToolTip
        If frm.OldTool Is Nothing Then frm.OldTool = ""
        If frm.TipoDiTaglio = "" Then Exit Sub
        frm.ShowDialog()
        If frm.ChosenCode = "" Then Exit Sub

        imgEBVCut.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(frm.ChosenCode) & ".ico", UriKind.Relative))
        imgEBVCut.ToolTip = frm.ChosenCode & " - " & frm.Description.Replace(frm.ChosenCode & " - ", "").Trim
        imgEBVCut.Tag = frm.ChosenCode
    End Sub

    ''' <summary>
    ''' Same flow for the oscillating slot, with cut-type 10; the image control keeps its spelling
    ''' imgEBOsccillating.
    ''' </summary>
    Private Sub cmdEBOscillating_Click(sender As Object, e As RoutedEventArgs) Handles cmdEBOscillating.Click
        Dim frm As New SceltaTooldet
        frm.TipoDiTaglio = 10
        frm.OldTool = imgEBOsccillating.ToolTip
        If frm.OldTool Is Nothing Then frm.OldTool = ""
        If frm.TipoDiTaglio = "" Then Exit Sub
        frm.ShowDialog()
        If frm.ChosenCode = "" Then Exit Sub

        imgEBOsccillating.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(frm.ChosenCode) & ".ico", UriKind.Relative))
        imgEBOsccillating.ToolTip = frm.ChosenCode & " - " & frm.Description.Replace(frm.ChosenCode & " - ", "").Trim
        imgEBOsccillating.Tag = frm.ChosenCode
    End Sub

    Private Sub cmdEBDebossign_Click(sender As Object, e As RoutedEventArgs) Handles cmdEBDebossign.Click
        Dim frm As New SceltaTooldet
        frm.TipoDiTaglio = 5
        frm.OldTool = imgEBDebossing.ToolTip
        If frm.OldTool Is Nothing Then frm.OldTool = ""
        If frm.TipoDiTaglio = "" Then Exit Sub
        frm.ShowDialog()
        If frm.ChosenCode = "" Then Exit Sub

        imgEBDebossing.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(frm.ChosenCode) & ".ico", UriKind.Relative))
        imgEBDebossing.ToolTip = frm.ChosenCode & " - " & frm.Description.Replace(frm.ChosenCode & " - ", "").Trim
        imgEBDebossing.Tag = frm.ChosenCode
    End Sub

    ''' <summary>
    ''' Same flow for the reverse-cut slot, with cut-type 1.
    ''' </summary>
    Private Sub cmdEBReverseCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdEBReverseCut.Click
        Dim frm As New SceltaTooldet
        frm.TipoDiTaglio = 1
        frm.OldTool = imgEBReverse.ToolTip
        If frm.OldTool Is Nothing Then frm.OldTool = ""

        If frm.TipoDiTaglio = "" Then Exit Sub
        frm.ShowDialog()
        If frm.ChosenCode = "" Then Exit Sub

        imgEBReverse.Source = New BitmapImage(New Uri("/images/" & GetToolIconName(frm.ChosenCode) & ".ico", UriKind.Relative))
        imgEBReverse.ToolTip = frm.ChosenCode & " - " & frm.Description.Replace(frm.ChosenCode & " - ", "").Trim
        imgEBReverse.Tag = frm.ChosenCode
    End Sub
#End Region

    ''' <summary>
    ''' Writes the chosen folder into txtDefaultBoxPath. A cancelled dialog, or any result other
    ''' than OK, leaves the text box unchanged.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As RoutedEventArgs) Handles Button7.Click
        Dim frm As New System.Windows.Forms.FolderBrowserDialog
        If frm.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        txtDefaultBoxPath.Text = frm.SelectedPath
    End Sub

    ''' <summary>
    ''' Fills txtM3Path, which SalvaSettingsEB later saves as M3Path; cancelling leaves the old path
    ''' in place.
    ''' </summary>
    Private Sub Button8_Click(sender As Object, e As RoutedEventArgs) Handles Button8.Click
        Dim frm As New System.Windows.Forms.FolderBrowserDialog
        If frm.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        txtM3Path.Text = frm.SelectedPath
    End Sub
#End Region

#Region "IMPOSTAZIONI IMPORTCENTER"
    ''' <summary>
    ''' Same bubbling guard as TVIEBSettings_Selected. The parent reacts only when it is itself the
    ''' selected node, so it does not override the tabs chosen by its child nodes.
    ''' </summary>
    Private Sub TVIICSettings_Selected(sender As Object, e As RoutedEventArgs) Handles TVIICSettings.Selected
        If TVIICSettings.IsSelected Then
            TabPreferences.SelectedItem = tabitemICSettings
        End If
    End Sub

    Private Sub TVIICSettingsSelection_Selected(sender As Object, e As RoutedEventArgs) Handles TVIICSettingsSelection.Selected
        TabPreferences.SelectedItem = tabitemICSettingsSel
    End Sub

    Private Sub TVIICSettingsTool_Selected(sender As Object, e As RoutedEventArgs) Handles TVIICSettingsTool.Selected
        TabPreferences.SelectedItem = tabitemICSettingsTools
    End Sub

    Private Sub TVIICSettingsCropMark_Selected(sender As Object, e As RoutedEventArgs) Handles TVIICSettingsCropMark.Selected
        TabPreferences.SelectedItem = tabitemICSettingsCropMark
    End Sub

    ''' <summary>
    ''' Puts the selected folder into txtICExtSoftPath only when the dialog returns OK; nothing is
    ''' persisted by this handler.
    ''' </summary>
    Private Sub cmdExtSoftPath_Click(sender As Object, e As RoutedEventArgs) Handles cmdExtSoftPath.Click
        Dim frm As New System.Windows.Forms.FolderBrowserDialog
        If frm.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        txtICExtSoftPath.Text = frm.SelectedPath
    End Sub

#End Region


End Class
