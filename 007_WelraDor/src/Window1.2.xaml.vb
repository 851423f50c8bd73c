' Drives the tool-correction and machine-settings pages of the main window. It filters the shared
' lstToolCorrections list into a grid and loads the editors for one tool, cut type and side. It
' hides the cut types and sides that actualTool cannot do, and opens AdjustmentWindow dialogs
' whose AdjustValue is added to axis and offset fields. It also picks folders, applies the
' language when grids load, and reorders the cut-type priority list. PopolaTextBoxToolCorr expects
' actualTool to be set and both cut-type and side combos to hold a selected ComboBoxItem before it
' runs.
Imports VStudioClass
Imports System.Environment
Imports System.Security
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Media.ImageSource

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Loads the correction editors from the first record whose ToolCode, CutTypeDescription and
    ''' CutSide all equal the arguments, or zeros them when none matches. It then limits the
    ''' cut-type and side combos to what actualTool supports.
    ''' </summary>
    Private Sub PopolaTextBoxToolCorr(ByVal Toolcode As String, ByVal CutType As String, ByVal CutSide As String)
        ' Starts False and is set only when a record matches, which is what picks the zero-fill
        ' branch below.
        Dim bFound As Boolean

        ' When the list is Nothing the method does nothing at all: the editors keep their old
        ' values and no combo items are hidden or shown.
        If Not lstToolCorrections Is Nothing Then

            For Each oCorrection As VStudioClass.ToolCorrections In lstToolCorrections

                ' Exit For below stops at the first match, so a later record with the same code,
                ' cut type and side is never shown. `And` evaluates all three comparisons for
                ' every record.
                If oCorrection.ToolCode = Toolcode And oCorrection.CutTypeDescription = CutType And oCorrection.CutSide = CutSide Then
                    bFound = True
                    updCorrectionEnd.Text = oCorrection.CorrectionEnd

                    updCorrectionStart.Text = oCorrection.CorrectionStart

                    updSizeX.Text = oCorrection.OpeningSizeCorrectionX
                    updSizeY.Text = oCorrection.OpeningSizeCorrectionY
                    updTipCorrectionT.Text = oCorrection.TipCorrection
                    updOAStart.Text = oCorrection.OpenAngleCorrectionStart
                    updOAEnd.Text = oCorrection.OpenAngleCorrectionEnd
                    updRetStart.Text = oCorrection.CorrectionStartReturnCut
                    updRetEnd.Text = oCorrection.CorrectionEndReturnCut


                    updOffsetZ.Text = oCorrection.OffsetZ
                    ' Only VCut and VGroove records allow editing the return-cut start and end
                    ' values. Other cut types leave those fields showing their stored value, but
                    ' disabled.
                    If oCorrection.CutTypeCode <> EnumClass.TypeOfCut.VCut And oCorrection.CutTypeCode <> EnumClass.TypeOfCut.VGroove Then


                        updRetEnd.IsEnabled = False
                        updRetStart.IsEnabled = False
                    Else
                        updRetEnd.IsEnabled = True
                        updRetStart.IsEnabled = True
                    End If


                    Exit For
                End If
            Next


            ' With no matching record every editor gets the Integer 0, which becomes the text "0".
            If Not bFound Then
                updCorrectionEnd.Text = 0
                updCorrectionStart.Text = 0

                updSizeX.Text = 0
                updSizeY.Text = 0
                updTipCorrectionT.Text = 0
                updOAStart.Text = 0
                updOAEnd.Text = 0
                updRetStart.Text = 0
                updRetEnd.Text = 0
                updOffsetZ.Text = 0
                ' With no record to read a cut type from, the combo position is used instead.
                ' Positions 9 and 2 match the codes GeEnumtCode returns for "VCut" and "V-Groove",
                ' so selecting position 2 enables the return fields.
                If cboCutTypeT.SelectedIndex <> 9 And cboCutTypeT.SelectedIndex <> 2 Then


                    updRetEnd.IsEnabled = False
                    updRetStart.IsEnabled = False
                Else
                    updRetEnd.IsEnabled = True
                    updRetStart.IsEnabled = True
                End If

            End If

            'Nascondiamo tagli non possibili
            For i As Integer = 0 To cboCutTypeT.Items.Count - 1
                ' Item position i is cast straight to TypeOfCut, so the combo items must stay in
                ' enum order. For example, item 5 is tested as the enum value 5.
                If VStudioClass.Utility.CanCut(actualTool, CType(i, EnumClass.TypeOfCut)) Then
                    CType(cboCutTypeT.Items(i), ComboBoxItem).Visibility = Windows.Visibility.Visible
                Else
                    CType(cboCutTypeT.Items(i), ComboBoxItem).Visibility = Windows.Visibility.Collapsed
                End If
            Next

            'selezioniamo il primo taglio valido
            If CType(cboCutTypeT.SelectedItem, ComboBoxItem).Visibility = Windows.Visibility.Collapsed Then
                For i As Integer = 0 To cboCutTypeT.Items.Count - 1
                    If CType(cboCutTypeT.Items(i), ComboBoxItem).Visibility = Windows.Visibility.Visible Then
                        cboCutTypeT.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If

            'Nascondiamo lati non possibili
            If actualTool.TopSideCut Then
                ' Side item 0 depends on TopSideCut and item 1 on ReverseCut; any further side
                ' items keep their current visibility.
                CType(cboSideT.Items(0), ComboBoxItem).Visibility = Windows.Visibility.Visible
            Else
                CType(cboSideT.Items(0), ComboBoxItem).Visibility = Windows.Visibility.Collapsed
            End If
            If actualTool.ReverseCut Then
                CType(cboSideT.Items(1), ComboBoxItem).Visibility = Windows.Visibility.Visible
            Else
                CType(cboSideT.Items(1), ComboBoxItem).Visibility = Windows.Visibility.Collapsed
            End If

            'selezioniamo il primo lato valido
            If CType(cboSideT.SelectedItem, ComboBoxItem).Visibility = Windows.Visibility.Collapsed Then
                For i As Integer = 0 To cboSideT.Items.Count - 1
                    If CType(cboSideT.Items(i), ComboBoxItem).Visibility = Windows.Visibility.Visible Then
                        cboSideT.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the correction grid from lstToolCorrections through three combo filters, where
    ''' position 0 of each combo means "no filter". A record must also have ToolEnabled true for its
    ''' code to be listed.
    ''' </summary>
    Private Sub PopolaGrigliaToolCorrections()

        ' A new list is built on every call, so the grid never holds records filtered out by an
        ' earlier filter choice.
        Dim lstToolsCorrections As New Generic.List(Of VStudioClass.ToolCorrections)


        ' An empty or missing source clears the grid and returns without setting a selected row.
        If lstToolCorrections Is Nothing OrElse lstToolCorrections.Count = 0 Then
            dgrdToolCorr.ItemsSource = Nothing
            DoEvents(Me.Dispatcher)
            Exit Sub
        End If

        For Each oCorrection As VStudioClass.ToolCorrections In lstToolCorrections
            Dim bCodeOk, bCutTypeOk, bCutSideOk As Boolean

            ' The tool filter compares the selected item's ToString with ToolCode, so the tool
            ' combo items must be plain code strings.
            If cboToolCode.SelectedIndex <> 0 Then
                bCodeOk = If(oCorrection.ToolCode = cboToolCode.SelectedItem.ToString(), True, False)
            Else
                bCodeOk = True
            End If

            If cboCutType.SelectedIndex <> 0 Then
                ' Position 0 is the "all" entry, so the combo sits one ahead of the code: position
                ' 3 keeps records whose CutTypeCode converts to 2.
                bCutTypeOk = If(CInt(oCorrection.CutTypeCode) = cboCutType.SelectedIndex - 1, True, False)
            Else
                bCutTypeOk = True
            End If

            If cboSide.SelectedIndex <> 0 Then
                DoEvents(Me.Dispatcher)
                ' The side filter reads the selected ComboBoxItem's Content through late binding
                ' and compares it with CutSide as text.
                bCutSideOk = If(oCorrection.CutSide = cboSide.SelectedItem.content, True, False)
            Else
                bCutSideOk = True
            End If

            ' `And` does not short-circuit, so ToolEnabled is called for every record, even ones
            ' already rejected by the combos.
            If bCodeOk And bCutTypeOk And bCutSideOk And ToolEnabled(oCorrection.ToolCode) Then

                lstToolsCorrections.Add(oCorrection)
            End If
        Next


        dgrdToolCorr.ItemsSource = lstToolsCorrections
        DoEvents(Me.Dispatcher)
        ' Selects the first filtered row, which lets the grid's selection handling load that
        ' record.
        dgrdToolCorr.SelectedIndex = 0

    End Sub


    ''' <summary>
    ''' One handler serves the enabled, disabled and all radio buttons. The current tool is saved
    ''' before PopolaGrigliaTools rebuilds the tool grid with the new filter.
    ''' </summary>
    Private Sub rbEnabled_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbEnabled.Click, rbDisabled.Click, rbAll.Click
        Try
            ' A failing save is reported and the tool grid is not refreshed, so the current edits
            ' stay on screen.
            Me.SaveActualTool()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try
        PopolaGrigliaTools()
    End Sub

    ''' <summary>
    ''' Focuses the X home field through three separate calls, each followed by DoEvents, then opens
    ''' the adjustment dialog tagged "HOMEX". Unless it is cancelled, AdjustValue is added to the
    ''' field: text "100" plus 0.5 becomes 100.5, formatted with MySettings.FormatString. The field
    ''' text must convert to Double.
    ''' </summary>
    Private Sub cmdCorr1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCorr1.Click
        updXAxisHome.Focus()
        DoEvents(Me.Dispatcher)
        Keyboard.Focus(updXAxisHome)
        DoEvents(Me.Dispatcher)
        updXAxisHome.internalFocus()
        DoEvents(Me.Dispatcher)

        Dim oclsSmartCut As New AdjustmentWindow

        oclsSmartCut.imgHelp1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/images/FasciaX-01.PNG", UriKind.Relative))
        oclsSmartCut.ApertoDa = "HOMEX"
        oclsSmartCut.ShowDialog()
        If Not oclsSmartCut.Canceled Then updXAxisHome.Text = Format(CType(updXAxisHome.Text, Double) + oclsSmartCut.AdjustValue, MySettings.FormatString)

    End Sub

    ''' <summary>
    ''' Same flow as the X home button, for the Y home field, with the Y help image and the "HOMEY"
    ''' tag.
    ''' </summary>
    Private Sub cmdcorr2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdcorr2.Click
        updYAxisHome.Focus()
        DoEvents(Me.Dispatcher)
        Keyboard.Focus(updYAxisHome)
        DoEvents(Me.Dispatcher)
        updYAxisHome.internalFocus()
        DoEvents(Me.Dispatcher)

        Dim oclsSmartCut As New AdjustmentWindow

        oclsSmartCut.imgHelp1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/images/FasciaY-01.PNG", UriKind.Relative))
        oclsSmartCut.ApertoDa = "HOMEY"
        oclsSmartCut.ShowDialog()
        If Not oclsSmartCut.Canceled Then updYAxisHome.Text = Format(CType(updYAxisHome.Text, Double) + oclsSmartCut.AdjustValue, MySettings.FormatString)

    End Sub


    ''' <summary>
    ''' Serves both blades: a sender whose Name ends in "_2" targets the blade-2 X offset. The name
    ''' is checked again after the dialog closes so the same field receives the result. Both blades
    ''' use the "TOOLOFFX" tag.
    ''' </summary>
    Private Sub cmdCorr3_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCorr3.Click, cmdCorr3_2.Click
        If sender.name.ToString.EndsWith("_2") Then
            updOffsetX_Blade2.Focus()
            DoEvents(Me.Dispatcher)
            Keyboard.Focus(updOffsetX_Blade2)
            DoEvents(Me.Dispatcher)
            updOffsetX_Blade2.internalFocus()
            DoEvents(Me.Dispatcher)
        Else
            updOffsetX.Focus()
            DoEvents(Me.Dispatcher)
            Keyboard.Focus(updOffsetX)
            DoEvents(Me.Dispatcher)
            updOffsetX.internalFocus()
            DoEvents(Me.Dispatcher)
        End If

        Dim oclsSmartCut As New AdjustmentWindow

        oclsSmartCut.imgHelp1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/images/FasciaX-01.PNG", UriKind.Relative))
        oclsSmartCut.ApertoDa = "TOOLOFFX"
        oclsSmartCut.ShowDialog()
        If Not oclsSmartCut.Canceled Then
            If sender.name.ToString.EndsWith("_2") Then
                updOffsetX_Blade2.Text = Format(CType(updOffsetX_Blade2.Text, Double) + oclsSmartCut.AdjustValue, MySettings.FormatString)
            Else
                updOffsetX.Text = Format(CType(updOffsetX.Text, Double) + oclsSmartCut.AdjustValue, MySettings.FormatString)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Y counterpart of the X offset handler: the "_2" suffix selects blade 2, and both blades use
    ''' the "TOOLOFFY" tag and the Y help image.
    ''' </summary>
    Private Sub cmdCorr4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCorr4.Click, cmdCorr4_2.Click
        If sender.name.ToString.EndsWith("_2") Then
            updOffsetY_Blade2.Focus()
            DoEvents(Me.Dispatcher)
            Keyboard.Focus(updOffsetY_Blade2)
            DoEvents(Me.Dispatcher)
            updOffsetY_Blade2.internalFocus()
            DoEvents(Me.Dispatcher)
        Else
            updOffsetY.Focus()
            DoEvents(Me.Dispatcher)
            Keyboard.Focus(updOffsetY)
            DoEvents(Me.Dispatcher)
            updOffsetY.internalFocus()
            DoEvents(Me.Dispatcher)
        End If

        Dim oclsSmartCut As New AdjustmentWindow

        oclsSmartCut.imgHelp1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/images/FasciaY-01.PNG", UriKind.Relative))
        oclsSmartCut.ApertoDa = "TOOLOFFY"
        oclsSmartCut.ShowDialog()
        If Not oclsSmartCut.Canceled Then
            If sender.name.ToString.EndsWith("_2") Then
                updOffsetY_Blade2.Text = Format(CType(updOffsetY_Blade2.Text, Double) + oclsSmartCut.AdjustValue, MySettings.FormatString)
            Else
                updOffsetY.Text = Format(CType(updOffsetY.Text, Double) + oclsSmartCut.AdjustValue, MySettings.FormatString)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Uses the Windows Forms folder dialog. Cancelling leaves the default path text unchanged.
    ''' </summary>
    Private Sub cmdSetVXMLPath_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSetVXMLPath.Click
        Dim oFolderDlg As New System.Windows.Forms.FolderBrowserDialog
        If oFolderDlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

            txtDefaultVXMLPath.Text = oFolderDlg.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Same as the default path button, but fills the deleted-files folder.
    ''' </summary>
    Private Sub cmdSetDeletedVXMLPath_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSetDeletedVXMLPath.Click
        Dim oFolderDlg As New System.Windows.Forms.FolderBrowserDialog
        If oFolderDlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

            txtDefaultDeletedVXMLPath.Text = oFolderDlg.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Adjusts the right-hand X home with its own image and "HOMEXDX" tag. The result is added to
    ''' the current value as in the other adjustment handlers.
    ''' </summary>
    Private Sub cmdCorrHomeDX_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCorrHomeDX.Click
        updXAxisHomeRight.Focus()
        DoEvents(Me.Dispatcher)
        Keyboard.Focus(updXAxisHomeRight)
        DoEvents(Me.Dispatcher)
        updXAxisHomeRight.internalFocus()
        DoEvents(Me.Dispatcher)

        Dim oclsSmartCut As New AdjustmentWindow

        oclsSmartCut.imgHelp1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/images/FasciaXRX-01.PNG", UriKind.Relative))
        oclsSmartCut.ApertoDa = "HOMEXDX"
        oclsSmartCut.ShowDialog()
        If Not oclsSmartCut.Canceled Then updXAxisHomeRight.Text = Format(CType(updXAxisHomeRight.Text, Double) + oclsSmartCut.AdjustValue, MySettings.FormatString)

    End Sub

    ''' <summary>
    ''' Shows the tip-correction help picture whenever that editor gains focus.
    ''' </summary>
    Private Sub updTipCorrection_GotFocus(sender As Object, e As Windows.RoutedEventArgs) Handles updTipCorrection.GotFocus
        imgHelp2.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/images/Tip_Correction-01.PNG", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' Second-head X offset uses the same "HOMEX" tag and image as the first X home button; only
    ''' the target field differs.
    ''' </summary>
    Private Sub cmdCorrOx2_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdCorrOx2.Click
        upd2HeadX.Focus()
        DoEvents(Me.Dispatcher)
        Keyboard.Focus(upd2HeadX)
        DoEvents(Me.Dispatcher)
        upd2HeadX.internalFocus()
        DoEvents(Me.Dispatcher)

        Dim oclsSmartCut As New AdjustmentWindow

        oclsSmartCut.imgHelp1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/images/FasciaX-01.PNG", UriKind.Relative))
        oclsSmartCut.ApertoDa = "HOMEX"
        oclsSmartCut.ShowDialog()
        If Not oclsSmartCut.Canceled Then upd2HeadX.Text = Format(CType(upd2HeadX.Text, Double) + oclsSmartCut.AdjustValue, MySettings.FormatString)
    End Sub

    ''' <summary>
    ''' Second-head Y offset uses the same "HOMEY" tag and image as the first Y home button.
    ''' </summary>
    Private Sub cmdCorrOy2_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdCorrOy2.Click
        upd2HeadY.Focus()
        DoEvents(Me.Dispatcher)
        Keyboard.Focus(upd2HeadY)
        DoEvents(Me.Dispatcher)
        upd2HeadY.internalFocus()
        DoEvents(Me.Dispatcher)

        Dim oclsSmartCut As New AdjustmentWindow

        oclsSmartCut.imgHelp1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/images/FasciaY-01.PNG", UriKind.Relative))
        oclsSmartCut.ApertoDa = "HOMEY"
        oclsSmartCut.ShowDialog()
        If Not oclsSmartCut.Canceled Then upd2HeadY.Text = Format(CType(upd2HeadY.Text, Double) + oclsSmartCut.AdjustValue, MySettings.FormatString)
    End Sub

    ''' <summary>
    ''' Several grids apply the language to the whole TabPreferences on their Loaded event, so it is
    ''' applied again each time one of them loads.
    ''' </summary>
    Private Sub Grid8_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Grid8.Loaded
        Lingua.ImpostaLingua(TabPreferences, Me.Title)
    End Sub

    Private Sub GridSVG_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles GridSVG.Loaded
        Lingua.ImpostaLingua(TabPreferences, Me.Title)
    End Sub

    Private Sub Grid9_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles grdSmartCutCut.Loaded, grdSmartCutPers.Loaded
        Lingua.ImpostaLingua(TabPreferences, Me.Title)
    End Sub

    ''' <summary>
    ''' Selecting this tree node switches the preferences tab to the tool settings page.
    ''' </summary>
    Private Sub TVISettingsTool_Selected(sender As Object, e As Windows.RoutedEventArgs) Handles TVISettingsTool.Selected
        TabPreferences.SelectedItem = TabItemCreateSettingsTool
    End Sub

    Private Sub grdToolCorr_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles grdToolCorr.Loaded
        ' Applies the language to the machine-settings tab control rather than TabPreferences.
        Lingua.ImpostaLingua(tabControlMachineSettings, Me.Title)
    End Sub

    Private Sub grdCRTools_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles grdCRTools.Loaded
        Lingua.ImpostaLingua(TabPreferences, Me.Title)
    End Sub

    Private Sub grdToolAcc_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles grdToolAcc.Loaded
        ' Only this grid's own content is translated here.
        Lingua.ImpostaLingua(grdToolAcc, Me.Title)
    End Sub

    ''' <summary>
    ''' Turns a cut-type name into its numeric code. The first three codes accept both the internal
    ''' and the display spelling: "V-Groove" and "VGroove" both give 2. Numeric text is converted
    ''' with CInt, which rounds, so "7" gives 7 and "2.5" gives 2. Any other text gives -1.
    ''' </summary>
    Private Function GeEnumtCode(ByVal name As String) As Integer
        Select Case name
            Case "normalCut", "Normal Cut"
                Return 0
            Case "ReverseCut", "Reverse Cut"
                Return 1
            Case "VGroove", "V-Groove"
                Return 2
            Case "Decor"
                Return 3
            Case "Creasing"
                Return 4
            Case "Debossing"
                Return 5
            Case "InnerCut"
                Return 6
            Case "HalfCut"
                Return 7
            Case "PerforatingCut"
                Return 8
            Case "VCut"
                Return 9
            Case "OscillatingCut"
                Return 10
            Case "BevelCut"
                Return 11
            Case "KissCut"
                Return 12
            Case "Drop"
                Return 13
            Case Else
                If IsNumeric(name) Then
                    Return CInt(name)
                Else
                    Return -1
                End If
        End Select
    End Function

    ''' <summary>
    ''' Inverse of GeEnumtCode: each string returned here has a matching case there. A TypeOfCut
    ''' value without a case falls out of the Select and the function returns Nothing.
    ''' </summary>
    Private Function GetCutTypeName(ByVal ToC As VStudioClass.EnumClass.TypeOfCut) As String
        Select Case ToC
            Case EnumClass.TypeOfCut.normalCut
                Return "Normal Cut"
            Case EnumClass.TypeOfCut.ReverseCut
                Return "Reverse Cut"
            Case EnumClass.TypeOfCut.VGroove
                Return "V-Groove"
            Case EnumClass.TypeOfCut.Decoration
                Return "Decor"
            Case EnumClass.TypeOfCut.Creasing
                Return "Creasing"
            Case EnumClass.TypeOfCut.Debossing
                Return "Debossing"
            Case EnumClass.TypeOfCut.InnerCut
                Return "InnerCut"
            Case EnumClass.TypeOfCut.HalfCut
                Return "HalfCut"
            Case EnumClass.TypeOfCut.PerforatingCut
                Return "PerforatingCut"
            Case EnumClass.TypeOfCut.VCut
                Return "VCut"
            Case EnumClass.TypeOfCut.OscillatingCut
                Return "OscillatingCut"
            Case EnumClass.TypeOfCut.BevelCut
                Return "BevelCut"
            Case EnumClass.TypeOfCut.KissCut
                Return "KissCut"
            Case EnumClass.TypeOfCut.Drop
                Return "Drop"
        End Select
    End Function

    ''' <summary>
    ''' Moves the selected entry up one place by rebuilding the list as strings. With [A,B,C,D] and
    ''' C selected (index 2), the list becomes [A,C,B,D] and index 1 is selected. The first entry,
    ''' or no selection, does nothing.
    ''' </summary>
    Private Sub cmdSu_Click(sender As Object, e As RoutedEventArgs) Handles cmdSu.Click
        Dim ItemList As New List(Of String)
        If lstTypeOfCutOrder.SelectedIndex > 0 Then

            Dim iIndex As Integer = lstTypeOfCutOrder.SelectedIndex

            ' Copies the items before the one being swapped. For index 1 the range 0 to -1 is
            ' empty.
            For i = 0 To lstTypeOfCutOrder.SelectedIndex - 2
                ItemList.Add(lstTypeOfCutOrder.Items(i).ToString)
            Next

            ItemList.Add(lstTypeOfCutOrder.SelectedItem.ToString)

            ItemList.Add(lstTypeOfCutOrder.Items(lstTypeOfCutOrder.SelectedIndex - 1).ToString)

            For i = lstTypeOfCutOrder.SelectedIndex + 1 To lstTypeOfCutOrder.Items.Count - 1
                ItemList.Add(lstTypeOfCutOrder.Items(i).ToString)
            Next
            ' Clear drops the selection, which is why iIndex was saved first. Entries go back as
            ' ToString text, not the original item objects.
            lstTypeOfCutOrder.Items.Clear()

            For i = 0 To ItemList.Count - 1
                lstTypeOfCutOrder.Items.Add(ItemList(i))
            Next

            lstTypeOfCutOrder.SelectedIndex = iIndex - 1
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected entry down one place. With [A,B,C,D] and B selected (index 1), the list
    ''' becomes [A,C,B,D] and index 2 is selected. The last entry, or no selection, does nothing.
    ''' </summary>
    Private Sub cmdgiu_Click(sender As Object, e As RoutedEventArgs) Handles MoveDownButton.Click
        Dim ItemList As New List(Of String)
        If lstTypeOfCutOrder.SelectedIndex <> -1 And lstTypeOfCutOrder.SelectedIndex < lstTypeOfCutOrder.Items.Count - 1 Then
            Dim iIndex As Integer = lstTypeOfCutOrder.SelectedIndex

            For i = 0 To lstTypeOfCutOrder.SelectedIndex - 1
                ItemList.Add(lstTypeOfCutOrder.Items(i).ToString)
            Next
            ItemList.Add(lstTypeOfCutOrder.Items(lstTypeOfCutOrder.SelectedIndex + 1).ToString)

            ItemList.Add(lstTypeOfCutOrder.SelectedItem.ToString)


            ' Copies everything after the swapped pair; when the pair is at the end, this range is
            ' empty.
            For i = lstTypeOfCutOrder.SelectedIndex + 2 To lstTypeOfCutOrder.Items.Count - 1
                ItemList.Add(lstTypeOfCutOrder.Items(i).ToString)
            Next
            lstTypeOfCutOrder.Items.Clear()

            For i = 0 To ItemList.Count - 1
                lstTypeOfCutOrder.Items.Add(ItemList(i))
            Next

            lstTypeOfCutOrder.SelectedIndex = iIndex + 1
        End If
    End Sub

End Class
