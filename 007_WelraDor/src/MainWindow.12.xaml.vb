' Event handlers for a settings window, working through controls declared in the window's markup.
' Tool-picker buttons open a SceltaTooldet dialog with a cut-type value and the current tool, then
' copy the chosen code into an image's Source, ToolTip and Tag. The Tag is read again when a
' default-cut combo box changes, to warn about an incompatible cut type. Loaded handlers pass a
' container and the window title to VStudioClass.Lingua and set initial focus. KeyDown handlers
' map F1 to help page indices, and folder buttons copy a picked path into a text box.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Principal
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls.ToolBar
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Xml.XPath
Imports System.Windows.Markup
Imports VStudioClass
Imports VStudioClassFW4
Imports IFW4 = WelraDor.Utility
Imports IX = VStudioClass.XMLData

Imports System.Windows.Threading
Imports System.Windows.Interop
Imports vb = Microsoft.VisualBasic
Imports MC = VStudioClass.MachineConfiguration


Partial Public Class MainWindow
	Inherits Window

#Region "Cutting Type"
	''' <summary>
	''' Each tool button in this region follows the same steps: build a SceltaTooldet, give it a
	''' fixed TipoDiTaglio and the image's current ToolTip as OldTool, show it modally, then update
	''' that image only if a code came back. The handlers differ only in the TipoDiTaglio value and
	''' the image they update.
	''' </summary>
	Private Sub cmdCRVCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdCRVCut.Click
		Dim szt As New SceltaTooldet
		szt.TipoDiTaglio = 9
		szt.OldTool = imgCRVCut.ToolTip
		' ToolTip is Nothing until a tool has been chosen, so OldTool is set to an empty string
		' rather than left null when the dialog opens.
		If szt.OldTool Is Nothing Then
			szt.OldTool = ""
		End If

		' The dialog is shown only when TipoDiTaglio compares unequal to an empty string.
		If szt.TipoDiTaglio <> "" Then
			szt.ShowDialog()
			' An empty ChosenCode after the modal dialog closes means nothing was picked, so the
			' image keeps its previous icon, tooltip and tag.
			If szt.ChosenCode <> "" Then
				' The icon is a relative URI built as "/images/" plus the name
				' IFW4.GetToolIconName returns for the code, plus ".ico".
				imgCRVCut.Source = (New BitmapImage(New Uri("/images/" & IFW4.GetToolIconName(szt.ChosenCode) & ".ico", UriKind.Relative)))
				' Any "code - " prefix already in Description is removed before the code is
				' prepended, so it is not doubled. For example, code "T5" with Description "T5 -
				' Blade" gives "Blade" and then the tooltip "T5 - Blade".
				imgCRVCut.ToolTip = szt.ChosenCode & " - " & szt.Description.Replace(szt.ChosenCode & " - ", "").Trim
				' Tag keeps the bare code. The tooltip text holds the description as well, and the
				' next OldTool is taken from it.
				imgCRVCut.Tag = szt.ChosenCode
			End If
		End If
	End Sub

	''' <summary>
	''' Same steps as the handler above, with TipoDiTaglio 10 and the imgCROsccillating image.
	''' </summary>
	Private Sub cmdCROscillating_Click(sender As Object, e As RoutedEventArgs) Handles cmdCROscillating.Click
		Dim szt As New SceltaTooldet
		szt.TipoDiTaglio = 10
		szt.OldTool = imgCROsccillating.ToolTip
		If szt.OldTool Is Nothing Then
			szt.OldTool = ""
		End If

		If szt.TipoDiTaglio <> "" Then
			szt.ShowDialog()
			If szt.ChosenCode <> "" Then
				imgCROsccillating.Source = (New BitmapImage(New Uri("/images/" & IFW4.GetToolIconName(szt.ChosenCode) & ".ico", UriKind.Relative)))
				imgCROsccillating.ToolTip = szt.ChosenCode & " - " & szt.Description.Replace(szt.ChosenCode & " - ", "").Trim
				imgCROsccillating.Tag = szt.ChosenCode
			End If
		End If
	End Sub

	''' <summary>
	''' Same steps with TipoDiTaglio 2, updating imgCRVGroove.
	''' </summary>
	Private Sub cmdCRVGroove_Click(sender As Object, e As RoutedEventArgs) Handles cmdCRVGroove.Click
		Dim szt As New SceltaTooldet
		szt.TipoDiTaglio = 2
		szt.OldTool = imgCRVGroove.ToolTip
		If szt.OldTool Is Nothing Then
			szt.OldTool = ""
		End If

		If szt.TipoDiTaglio <> "" Then
			szt.ShowDialog()
			If szt.ChosenCode <> "" Then
				imgCRVGroove.Source = (New BitmapImage(New Uri("/images/" & IFW4.GetToolIconName(szt.ChosenCode) & ".ico", UriKind.Relative)))
				imgCRVGroove.ToolTip = szt.ChosenCode & " - " & szt.Description.Replace(szt.ChosenCode & " - ", "").Trim
				imgCRVGroove.Tag = szt.ChosenCode
			End If
		End If
	End Sub

	''' <summary>
	''' TipoDiTaglio 11 is also used by the cmdICBevel and cmdEBBevel handlers. The three bevel
	''' images are picked from the same cut type but each keeps its own tool.
	''' </summary>
	Private Sub cmdCRBevel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCRBevel.Click
		Dim szt As New SceltaTooldet
		szt.TipoDiTaglio = 11
		szt.OldTool = imgCRBevel.ToolTip
		If szt.OldTool Is Nothing Then
			szt.OldTool = ""
		End If

		If szt.TipoDiTaglio <> "" Then
			szt.ShowDialog()
			If szt.ChosenCode <> "" Then
				imgCRBevel.Source = (New BitmapImage(New Uri("/images/" & IFW4.GetToolIconName(szt.ChosenCode) & ".ico", UriKind.Relative)))
				imgCRBevel.ToolTip = szt.ChosenCode & " - " & szt.Description.Replace(szt.ChosenCode & " - ", "").Trim
				imgCRBevel.Tag = szt.ChosenCode
			End If
		End If
	End Sub


	''' <summary>
	''' Same steps as cmdCRBevel_Click with TipoDiTaglio 11, but updates imgICBevel.
	''' </summary>
	Private Sub cmdICBevel_Click(sender As Object, e As RoutedEventArgs) Handles cmdICBevel.Click
		Dim szt As New SceltaTooldet
		szt.TipoDiTaglio = 11
		szt.OldTool = imgICBevel.ToolTip
		If szt.OldTool Is Nothing Then
			szt.OldTool = ""
		End If

		If szt.TipoDiTaglio <> "" Then
			szt.ShowDialog()
			If szt.ChosenCode <> "" Then
				imgICBevel.Source = (New BitmapImage(New Uri("/images/" & IFW4.GetToolIconName(szt.ChosenCode) & ".ico", UriKind.Relative)))
				imgICBevel.ToolTip = szt.ChosenCode & " - " & szt.Description.Replace(szt.ChosenCode & " - ", "").Trim
				imgICBevel.Tag = szt.ChosenCode
			End If
		End If
	End Sub

	''' <summary>
	''' Same steps with TipoDiTaglio 11, updating imgEBBevel.
	''' </summary>
	Private Sub cmdEBBevel_Click(sender As Object, e As RoutedEventArgs) Handles cmdEBBevel.Click
		Dim szt As New SceltaTooldet
		szt.TipoDiTaglio = 11
		szt.OldTool = imgEBBevel.ToolTip
		If szt.OldTool Is Nothing Then
			szt.OldTool = ""
		End If

		If szt.TipoDiTaglio <> "" Then
			szt.ShowDialog()
			If szt.ChosenCode <> "" Then
				imgEBBevel.Source = (New BitmapImage(New Uri("/images/" & IFW4.GetToolIconName(szt.ChosenCode) & ".ico", UriKind.Relative)))
				imgEBBevel.ToolTip = szt.ChosenCode & " - " & szt.Description.Replace(szt.ChosenCode & " - ", "").Trim
				imgEBBevel.Tag = szt.ChosenCode
			End If
		End If
	End Sub

	''' <summary>
	''' Same steps with TipoDiTaglio 5, updating imgCRDebossing.
	''' </summary>
	Private Sub cmdCRDebossign_Click(sender As Object, e As RoutedEventArgs) Handles cmdCRDebossign.Click
		Dim szt As New SceltaTooldet
		szt.TipoDiTaglio = 5
		szt.OldTool = imgCRDebossing.ToolTip
		If szt.OldTool Is Nothing Then
			szt.OldTool = ""
		End If

		If szt.TipoDiTaglio <> "" Then
			szt.ShowDialog()
			If szt.ChosenCode <> "" Then
				imgCRDebossing.Source = (New BitmapImage(New Uri("/images/" & IFW4.GetToolIconName(szt.ChosenCode) & ".ico", UriKind.Relative)))
				imgCRDebossing.ToolTip = szt.ChosenCode & " - " & szt.Description.Replace(szt.ChosenCode & " - ", "").Trim
				imgCRDebossing.Tag = szt.ChosenCode
			End If
		End If
	End Sub

	''' <summary>
	''' Same steps with TipoDiTaglio 1, updating imgCRReverse.
	''' </summary>
	Private Sub cmdCRReverseCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdCRReverseCut.Click
		Dim szt As New SceltaTooldet
		szt.TipoDiTaglio = 1
		szt.OldTool = imgCRReverse.ToolTip
		If szt.OldTool Is Nothing Then
			szt.OldTool = ""
		End If

		If szt.TipoDiTaglio <> "" Then
			szt.ShowDialog()
			If szt.ChosenCode <> "" Then
				imgCRReverse.Source = (New BitmapImage(New Uri("/images/" & IFW4.GetToolIconName(szt.ChosenCode) & ".ico", UriKind.Relative)))
				imgCRReverse.ToolTip = szt.ChosenCode & " - " & szt.Description.Replace(szt.ChosenCode & " - ", "").Trim
				imgCRReverse.Tag = szt.ChosenCode

			End If
		End If
	End Sub

#End Region '

	''' <summary>
	''' Calling both Focus and Keyboard.Focus puts keyboard input on the ratio combo box as soon as
	''' it is loaded.
	''' </summary>
	Private Sub cboRatioPltUi_Loaded(sender As Object, e As RoutedEventArgs) Handles cboRatioPltUi.Loaded
		cboRatioPltUi.Focus()
		Keyboard.Focus(cboRatioPltUi)
	End Sub


#Region "Grdtiming"
	''' <summary>
	''' This handler has no Handles clause, so it runs only if the markup wires it.
	''' grpDefaultPath_Loaded_1 separately handles the same group's Loaded event for language setup.
	''' </summary>
	Private Sub grpDefaultPath_Loaded(sender As Object, e As RoutedEventArgs)
		txtDefaultPasspartoutPath.Focus()
		txtDefaultPasspartoutPath.internalFocus()
	End Sub

	''' <summary>
	''' This handler has no Handles clause. grpCuttings_Loaded_1 sets the same focus and also
	''' applies the language.
	''' </summary>
	Private Sub grpCuttings_Loaded(sender As Object, e As RoutedEventArgs)
		cboSerialComPort.Focus()
		Keyboard.Focus(cboSerialComPort)
	End Sub

#End Region '


#Region "instaling subroutine of UGetTimingTexts"

	''' <summary>
	''' On each tab change, the tab control and the window title are passed to
	''' Lingua.GeneraFileLingua. TabEsterno_SelectionChanged below does the same for the outer tab
	''' control.
	''' </summary>
	Private Sub tabControlMachineSettings_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabControlMachineSettings.SelectionChanged
		Lingua.GeneraFileLingua(tabControlMachineSettings, Me.Title)
	End Sub

	Private Sub TabEsterno_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabEsterno.SelectionChanged
		Lingua.GeneraFileLingua(TabEsterno, Me.Title)
	End Sub


	''' <summary>
	''' Each group Loaded handler below passes the whole TabPreferences control, not only the group
	''' that raised the event. A group that loads later therefore causes the language to be applied
	''' to the entire tab control again.
	''' </summary>
	Private Sub grpLanguagesEMeasurement_Loaded(sender As Object, e As RoutedEventArgs) Handles grpLanguagesEMeasurement.Loaded

		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)

	End Sub

	''' <summary>
	''' The language is applied first, then keyboard focus moves to the referenced-layer combo box.
	''' </summary>
	Private Sub grpEditor_Loaded_1(sender As Object, e As RoutedEventArgs) Handles grpEditor.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
		cboReferencedLayer.Focus()
		Keyboard.Focus(cboReferencedLayer)
	End Sub

	Private Sub grpLayersSettings_Loaded_1(sender As Object, e As RoutedEventArgs) Handles grpLayersSettings.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	Private Sub grpM3Path_Loaded(sender As Object, e As RoutedEventArgs) Handles grpM3Path.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	Private Sub grpEBBorder_Loaded(sender As Object, e As RoutedEventArgs) Handles grpEBBorder.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	Private Sub grpSelection_Loaded(sender As Object, e As RoutedEventArgs) Handles grpSelection.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	Private Sub grpEBTools_Loaded(sender As Object, e As RoutedEventArgs) Handles grpEBTools.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	Private Sub grpImageCutSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles grpImageCutSettings.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	Private Sub grpICSelection_Loaded(sender As Object, e As RoutedEventArgs) Handles grpICSelection.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	Private Sub grpICTools_Loaded(sender As Object, e As RoutedEventArgs) Handles grpICTools.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	''' <summary>
	''' After the language is set, focus goes to the top border field through its own internalFocus
	''' method.
	''' </summary>
	Private Sub grpBorders_Loaded(sender As Object, e As RoutedEventArgs) Handles grpBorders.Loaded

		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
		updTopBorder.Focus()
		updTopBorder.internalFocus()
	End Sub

	Private Sub grpDefMatSize_Loaded(sender As Object, e As RoutedEventArgs) Handles grpDefMatSize.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	Private Sub grpDefOpenSize_Loaded(sender As Object, e As RoutedEventArgs) Handles grpDefOpenSize.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	Private Sub grpClipArts_Loaded(sender As Object, e As RoutedEventArgs) Handles grpClipArts.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	Private Sub grpDefaultPath_Loaded_1(sender As Object, e As RoutedEventArgs) Handles grpDefaultPath.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	''' <summary>
	''' This is the handler for grpCuttings that has a Handles clause. It applies the language and
	''' then focuses the serial port combo box.
	''' </summary>
	Private Sub grpCuttings_Loaded_1(sender As Object, e As RoutedEventArgs) Handles grpCuttings.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
		cboSerialComPort.Focus()
		Keyboard.Focus(cboSerialComPort)
	End Sub

	Private Sub grpCropMark_Loaded_1(sender As Object, e As RoutedEventArgs) Handles grpCropMark.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	Private Sub grpRestorePoint_Loaded(sender As Object, e As RoutedEventArgs) Handles grpRestorePoint.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabPreferences, Me.Title)
	End Sub

	''' <summary>
	''' The machine-settings grids pass tabControlMachineSettings, while Grid2 passes the whole
	''' window.
	''' </summary>
	Private Sub Grid1_Loaded(sender As Object, e As RoutedEventArgs) Handles Grid1.Loaded
		VStudioClass.Lingua.ImpostaLingua(tabControlMachineSettings, Me.Title)
	End Sub

	''' <summary>
	''' Besides setting the language, this picks the help picture from the numeric model code of a
	''' new MachineModel(True).
	''' </summary>
	Private Sub GrdMachineP_Loaded(sender As Object, e As RoutedEventArgs) Handles GrdMachineP.Loaded
		VStudioClass.Lingua.ImpostaLingua(tabControlMachineSettings, Me.Title)
		Select Case (New VStudioClass.MachineModel(True)).CodNumericoModello
			' Codes 23 and 43 select the Geminus image.
			Case 23, 43
				imgHelpTeste.Source = (New BitmapImage(New Uri("/images/Tavolo_Geminus-01.png", UriKind.Relative)))
			' For example, code 50 lands here and shows Tavolo_Optima-01.png.
			Case 37, 39, 50
				imgHelpTeste.Source = (New BitmapImage(New Uri("/images/Tavolo_Optima-01.png", UriKind.Relative)))
			Case 47, 48, 51, 52, 53, 54
				imgHelpTeste.Source = (New BitmapImage(New Uri("/images/Tavolo_Maximus-01.png", UriKind.Relative)))
			' Any code not listed, such as 40, falls through to the Ultra image.
			Case Else
				imgHelpTeste.Source = (New BitmapImage(New Uri("/images/Tavolo_Ultra-01.png", UriKind.Relative)))
		End Select

	End Sub

	Private Sub grdTiming_Loaded(sender As Object, e As RoutedEventArgs) Handles grdTiming.Loaded
		VStudioClass.Lingua.ImpostaLingua(tabControlMachineSettings, Me.Title)

	End Sub

	Private Sub Grid2_Loaded(sender As Object, e As RoutedEventArgs) Handles Grid2.Loaded
		VStudioClass.Lingua.ImpostaLingua(Me, Me.Title)

	End Sub

	Private Sub Grid3_Loaded(sender As Object, e As RoutedEventArgs) Handles Grid3.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabEsterno, Me.Title)

	End Sub

	Private Sub grdTextPref_Loaded(sender As Object, e As RoutedEventArgs) Handles grdTextPref.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabEsterno, Me.Title)

	End Sub

#End Region '

	''' <summary>Sel. tool for int. cuts in enginnering params
	''' </summary>
	Private Sub cmdL1_Click(sender As Object, e As RoutedEventArgs) Handles cmdL1.Click
		Dim szt As New SceltaTooldet
		' Unlike the fixed values in the Cutting Type region, the cut type here is the combo box's
		' SelectedIndex. That is -1 when nothing is selected, and it is passed on as is.
		szt.TipoDiTaglio = cboDefIntCut.SelectedIndex
		szt.OldTool = imgIntTool.ToolTip
		If szt.OldTool Is Nothing Then
			szt.OldTool = ""
		End If

		If szt.TipoDiTaglio <> "" Then
			szt.ShowDialog()
			If szt.ChosenCode <> "" Then
				imgIntTool.Source = (New BitmapImage(New Uri("/images/" & IFW4.GetToolIconName(szt.ChosenCode) & ".ico", UriKind.Relative)))
				imgIntTool.ToolTip = szt.ChosenCode & " - " & szt.Description.Replace(szt.ChosenCode & " - ", "").Trim
				imgIntTool.Tag = szt.ChosenCode
			End If
		End If

	End Sub

	''' <summary>Select tool for ext. cut in enginnering params
	''' </summary>
	Private Sub Button3_Click(sender As Object, e As RoutedEventArgs) Handles Button3.Click
		Dim szt As New SceltaTooldet
		' Same steps as cmdL1_Click, but driven by cboDefExtCut and updating imgExtTool.
		szt.TipoDiTaglio = cboDefExtCut.SelectedIndex
		szt.OldTool = imgExtTool.ToolTip
		If szt.OldTool Is Nothing Then
			szt.OldTool = ""
		End If

		If szt.TipoDiTaglio <> "" Then
			szt.ShowDialog()
			If szt.ChosenCode <> "" Then
				imgExtTool.Source = (New BitmapImage(New Uri("/images/" & IFW4.GetToolIconName(szt.ChosenCode) & ".ico", UriKind.Relative)))
				imgExtTool.ToolTip = szt.ChosenCode & " - " & szt.Description.Replace(szt.ChosenCode & " - ", "").Trim
				imgExtTool.Tag = szt.ChosenCode
			End If
		End If

	End Sub

	''' <summary>
	''' Both default-cut combo boxes share this handler. It checks whether the tool already chosen
	''' for that cut is compatible with the new selected index. It only warns and leaves the
	''' selection unchanged.
	''' </summary>
	Private Sub cboDefExtCut_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboDefIntCut.SelectionChanged, cboDefExtCut.SelectionChanged
		' The sender is told apart by name through late binding. "cboDefExtCut" in upper case
		' contains "EXT" and checks imgExtTool, while "cboDefIntCut" does not and goes to the Else
		' branch, which checks imgIntTool.
		If (sender.name).toupper.contains("EXT") Then
			' Any exception raised during the check is caught and discarded, so no message appears
			' and the selection change still completes.
			Try
				' No check is made until a tool has been picked and stored in Tag by
				' Button3_Click.
				If imgExtTool.Tag <> "" Then
					If Not IFW4.IsCorrectTypeOfCut(imgExtTool.Tag, sender.selectedindex) Then

						MsgBox(Lingua.MLingua(23, "This type of cut is not correct with this utensile"))
					End If

				End If
			Catch ex As Exception

			End Try

		Else
			' Mirror of the branch above for the internal cut, using the Tag set by cmdL1_Click.
			Try
				If imgIntTool.Tag <> "" Then
					If Not IFW4.IsCorrectTypeOfCut(imgIntTool.Tag, sender.selectedindex) Then
						MsgBox(Lingua.MLingua(23, "This type of cut is not correct with this utensile"))
					End If

				End If
			Catch ex As Exception

			End Try

		End If

	End Sub


	''' <summary>
	''' This has no Handles clause, but updTopBorder_KeyDown also handles updLeftBorder.KeyDown, for
	''' F1 only.
	''' </summary>
	Private Sub updLeftBorder_KeyDown(sender As Object, e As KeyEventArgs)
		If e.Key = Key.Tab Then
			' Pressing Tab sends focus to the top border field, with DoEvents called on this
			' window's dispatcher before and after the move.
			DoEvents(Me.Dispatcher)
			updTopBorder.Focus()
			updTopBorder.internalFocus()
			DoEvents(Me.Dispatcher)
			' Marking the key handled stops WPF's default Tab navigation from moving focus again
			' after the explicit move.
			e.Handled = True
		End If
	End Sub

	''' <summary>
	''' Help for the selected TabPreferences page opens only when focus is on none of the three
	''' listed control kinds, or nowhere. Those controls get their own F1 help through the KeyDown
	''' handlers below.
	''' </summary>
	Private Sub help()
		' The test compares the runtime type's short name in upper case, so only controls whose
		' class is exactly TextBox, TabItem or ComboBox are excluded.
		If System.Windows.Input.Keyboard.FocusedElement Is Nothing OrElse (System.Windows.Input.Keyboard.FocusedElement.GetType.Name.ToString.ToUpper <> "TEXTBOX" AndAlso System.Windows.Input.Keyboard.FocusedElement.GetType.Name.ToString.ToUpper <> "TABITEM" AndAlso System.Windows.Input.Keyboard.FocusedElement.GetType.Name.ToString.ToUpper <> "COMBOBOX") Then
			' The checks run in order and the first matching tab item opens its page and exits.
			' Pages 18 to 23 cover the six tab items listed.
			If TabPreferences.SelectedItem Is TabItemEBSettingsTool Then
				VStudioClass.Lingua.OpenHelp(18)
				Exit Sub
			End If
			If TabPreferences.SelectedItem Is TabItemEBSettingsSelection Then
				VStudioClass.Lingua.OpenHelp(19)
				Exit Sub
			End If
			If TabPreferences.SelectedItem Is tabitemICSettings Then
				VStudioClass.Lingua.OpenHelp(20)
				Exit Sub
			End If
			If TabPreferences.SelectedItem Is tabitemICSettingsSel Then
				VStudioClass.Lingua.OpenHelp(21)
				Exit Sub
			End If
			If TabPreferences.SelectedItem Is tabitemICSettingsTools Then
				VStudioClass.Lingua.OpenHelp(22)
				Exit Sub
			End If
			If TabPreferences.SelectedItem Is tabitemICSettingsCropMark Then
				VStudioClass.Lingua.OpenHelp(23)
				Exit Sub
			End If
			' Reached when the selected tab matches none of the six, so help page 1 is the
			' fallback.
			VStudioClass.Lingua.OpenHelp(1)
		End If
	End Sub

	''' <summary>
	''' Each F1 handler from here on maps a set of controls to one help page index and ignores every
	''' other key.
	''' </summary>
	Private Sub cboUm_KeyDown(sender As Object, e As KeyEventArgs) Handles cboUm.KeyDown, cboFormatString.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(2)
		End If
	End Sub

	Private Sub txtConvertFactor_KeyDown(sender As Object, e As KeyEventArgs) Handles txtConvertFactor.KeyDown, txtUpDownIncrement.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(2)
		End If
	End Sub

	Private Sub cboThemeColors_KeyDown(sender As Object, e As KeyEventArgs) Handles cboThemeColors.KeyDown, cboReferencedLayer.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(3)
		End If
	End Sub

	Private Sub updDefLayer_KeyDown(sender As Object, e As KeyEventArgs) Handles updDefLayer.KeyDown, updLayerDistances.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(4)
		End If
	End Sub

	Private Sub updTopBorder_KeyDown(sender As Object, e As KeyEventArgs) Handles updLeftBorder.KeyDown, updRightBorder.KeyDown, updTopBorder.KeyDown, updBottomBorder.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(5)
		End If
	End Sub

	Private Sub txtDefOpenSizeY_KeyDown(sender As Object, e As KeyEventArgs) Handles txtDefOpenSizeY.KeyDown, txtDefMatDescr.KeyDown, txtDefMatSizeX.KeyDown, txtDefMatSizeY.KeyDown, txtDefOpenDescr.KeyDown, txtDefOpenSizeX.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(6)
		End If
	End Sub

	Private Sub cboRatioPltUi_KeyDown(sender As Object, e As KeyEventArgs) Handles cboRatioPltUi.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(7)
		End If
	End Sub

	Private Sub txtDefaultPLTPath_KeyDown(sender As Object, e As KeyEventArgs) Handles txtDefaultPLTPath.KeyDown, TabItemPath.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(8)
		End If
	End Sub

	Private Sub updVGrooveWidthOffseteCCW_KeyDown(sender As Object, e As KeyEventArgs) Handles updVGrooveWidthOffseteCW.KeyDown, updVGrooveWidthOffseteCCW.KeyDown, updCuttingSpeedStraightLines.KeyDown, updCuttingSpeedRadialCuts.KeyDown, updCuttingSpeedDiagonalLines.KeyDown, updSpeedG0.KeyDown, updSpeedG0Park.KeyDown, updProtection.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(9)
		End If
	End Sub

	''' <summary>
	''' Shares help index 9 with the speed and offset handler above, so the material code and serial
	''' port combo boxes open the same page.
	''' </summary>
	Private Sub cboMatCode_KeyDown(sender As Object, e As KeyEventArgs) Handles cboMatCode.KeyDown, cboSerialComPort.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(9)
		End If
	End Sub

	Private Sub cboDefSLFont_KeyDown(sender As Object, e As KeyEventArgs) Handles cboDefSLFont.KeyDown, cboDefVFont.KeyDown, cboDefTTFFont.KeyDown, cboDefFontFamily.KeyDown, cboDefIntCut.KeyDown, cboDefExtCut.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(15)
		End If
	End Sub


	Private Sub txtUserUser_KeyDown(sender As Object, e As KeyEventArgs) Handles txtPwdSuperUser.KeyDown, txtPwdAdmin.KeyDown, txtPwdUser.KeyDown, txtUserAdmin.KeyDown, txtUserSuperUser.KeyDown, txtUserUser.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(14)
		End If
	End Sub

	''' <summary>
	''' The fifteen offset, zero and overcut fields listed all open help page 13.
	''' </summary>
	Private Sub updOffsetY_KeyDown(sender As Object, e As KeyEventArgs) Handles updBordrerDistancesCCW.KeyDown, updBordrerDistancesCW.KeyDown, updVgrooveOffsetR.KeyDown, updVgrooveOffsetA.KeyDown, updOffsetY.KeyDown, updOffsetX.KeyDown, updRoxyZ2.KeyDown, updRoxyZ.KeyDown, updZeroBlade.KeyDown, updZeroH.KeyDown, updOvercutActH.KeyDown, updStopOvercut.KeyDown, updKResDritto.KeyDown, updKResRovescio.KeyDown, updWaitToolDown.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(13)
		End If
	End Sub

	Private Sub updZAxisHome_KeyDown(sender As Object, e As KeyEventArgs) Handles updYAxisHome.KeyDown, updXAxisHomeRight.KeyDown, updXAxisHome.KeyDown, updZAxisHome2.KeyDown, updZAxisHome.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(10)
		End If
	End Sub

	Private Sub updCameraY_KeyDown(sender As Object, e As KeyEventArgs) Handles updVGrooveDepth.KeyDown, updMinBorderDistCCW.KeyDown, updMinBorderDistCW.KeyDown, updCameraY.KeyDown, updCameraX.KeyDown, upd2HeadY.KeyDown, upd2HeadX.KeyDown, updBladeDepth.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(11)
		End If
	End Sub

	Private Sub updHeadUp_KeyDown(sender As Object, e As KeyEventArgs) Handles updHeadUp.KeyDown, updHeadDown.KeyDown
		If e.Key = Key.F1 Then
			VStudioClass.Lingua.OpenHelp(12)
		End If
	End Sub

	Private Sub Button4_Click(sender As Object, e As RoutedEventArgs) Handles Button4.Click
		' A Windows Forms folder dialog is used from this WPF window. Any result other than OK
		' leaves the path text box unchanged.
		Dim fd As New System.Windows.Forms.FolderBrowserDialog
		If fd.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub

		txtDefaultPasspartoutPath.Text = fd.SelectedPath
	End Sub

	Private Sub Button5_Click(sender As Object, e As RoutedEventArgs) Handles Button5.Click
		Dim fd As New System.Windows.Forms.FolderBrowserDialog
		If fd.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub

		txtDefaultPLTPath.Text = fd.SelectedPath
	End Sub

	''' <summary>
	''' Same pattern as Button4_Click and Button5_Click, filling the default corner path.
	''' </summary>
	Private Sub cmdCornerPath_Click(sender As Object, e As RoutedEventArgs) Handles cmdCornerPath.Click
		Dim fd As New System.Windows.Forms.FolderBrowserDialog
		If fd.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub

		txtDefaultCornerPath.Text = fd.SelectedPath
	End Sub

	''' <summary>
	''' Grid4, Grid5 and Grid6 each apply the language to all of TabControl1 when they load.
	''' </summary>
	Private Sub Grid4_Loaded(sender As Object, e As RoutedEventArgs) Handles Grid4.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabControl1, Me.Title)

	End Sub

	Private Sub Grid5_Loaded(sender As Object, e As RoutedEventArgs) Handles Grid5.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabControl1, Me.Title)

	End Sub

	Private Sub Grid6_Loaded(sender As Object, e As RoutedEventArgs) Handles Grid6.Loaded
		VStudioClass.Lingua.ImpostaLingua(TabControl1, Me.Title)

	End Sub

End Class
