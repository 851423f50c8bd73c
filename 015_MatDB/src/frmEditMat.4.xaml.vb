' Edits the material-specific cutting corrections held in lstMatDBCorrections, which are keyed by
' material, tool, cut type, side and bit code. A change in any of the three combos first saves the
' fields under the key being left (SaveActualMatDBCorrection). It then loads the fields for the
' newly chosen key (PopolaTextBoxMatDBCorr). Each save rewrites MatDbCorrections.xml and refreshes
' the grid of entries for the current tool and material. InibisciComboSelChanged and
' InibisciCbxBladeChange stop the shared selection handler from re-entering while code itself sets
' the combos.
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports VStudioClass
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class frmEditMat
    Inherits System.Windows.Window

    ''' <summary>
    ''' Fills the editor from the first entry matching tool, cut type, side, bit code and
    ''' CurrentCutPar.MatCode, or from defaults when none matches. It then shows only the cut types
    ''' and sides the tool supports. If lstMatDBCorrections is Nothing, neither the fields nor the
    ''' combos are touched.
    ''' </summary>
    Private Sub PopolaTextBoxMatDBCorr(ByVal Toolcode As String, ByVal CutType As String, ByVal CutSide As String, ByVal BitCode As String)

        ' Blade combo changes raised while this runs are ignored by the selection handler. The
        ' Finally block clears the flag even if an exception escapes.
        InibisciCbxBladeChange = True
        Try
        Dim Ut As Tools = GetToolByCode(Toolcode)
        If Not lstMatDBCorrections Is Nothing Then

            Dim bFound As Boolean
            For Each f As MatDBCorrections In lstMatDBCorrections


                ' The same five-part key is used by SaveActualMatDBCorrection to find the entry to
                ' replace, so the two must stay in step.
                If f.ToolCode = Toolcode And f.CutTypeDescription = CutType And f.CutSide = CutSide And f.BitCode = BitCode _
                            And f.MatCode = CurrentCutPar.MatCode _
                                Then

                    bFound = True
                    ' Numeric properties are assigned to Text through implicit conversion.
                    updStartAdjustment.Text = f.StartAdjustment
                    updEndAdjustment.Text = f.EndAdjustment
                    updBottomOffset.Text = f.BottomOffset
                    updBladeExitRotation.Text = f.BladeExitRotation
                    updHeadKnobDepth.Text = f.HeadKnobDepth
                    updInternalAdjustmentX.Text = f.InternalAdjustmentX
                    updInternalAdjustmentY.Text = f.InternalAdjustmentY
                    updKnobDepth.Text = f.KnobDepth
                    updSpeedReduction.Text = f.SpeedReduction
                    updTipCorrection.Text = f.TipCorrection

                    updVCut.Text = f.TOffset

                    updOffsetZCWCorner.Text = f.OffsetZCWCorner
                    updOffsetZCCWCorner.Text = f.OffsetZCCWCorner
                    updOffsetZCWNoCorner.Text = f.OffsetZCWNoCorner
                    updOffsetZCCWNoCorner.Text = f.OffsetZCCWNoCorner

                    updVelSfonda.Text = f.BreakthroughSpeed
                    updVelRotaz.Text = f.RotationSpeed
                    updVelLinear.Text = f.StraightLineSpeed
                    updVelMisto.Text = f.RadialSpeed
                    updVelObliqui.Text = f.DiagonalSpeed
                    updPassaggi.Text = f.Steps
                    chkConventional.IsChecked = f.ConventionalCut
                    updLastThick.Text = f.LastStepThickness
                    updHeadCorrection.Text = f.HeadDepthCorrection
                    updOffsetQuotaAria.Text = f.OffsetQuotaAria

                    updLastLinear.Text = f.LASTStepStraightLineSpeed
                    updLastRadial.Text = f.LASTStepRadialSpeed
                    updLastDiagonal.Text = f.LASTStepDiagonalSpeed

                    updCleanOffset.Text = f.CleaningPassOffset
                    updAt94.Text = f.At94

                    updCoilForce.Text = f.CoilForce
                    Exit For

                End If
            Next

            ' Unmatched keys get zeros everywhere except one step and a conventional cut.
            If Not bFound Then

                updStartAdjustment.Text = 0
                updEndAdjustment.Text = 0
                updBottomOffset.Text = 0
                updBladeExitRotation.Text = 0
                updHeadKnobDepth.Text = 0
                updInternalAdjustmentX.Text = 0
                updInternalAdjustmentY.Text = 0
                updKnobDepth.Text = 0
                updSpeedReduction.Text = 0
                updTipCorrection.Text = 0

                updVCut.Text = 0

                updOffsetZCWCorner.Text = 0
                updOffsetZCCWCorner.Text = 0
                updOffsetZCWNoCorner.Text = 0
                updOffsetZCCWNoCorner.Text = 0

                updVelSfonda.Text = 0
                updVelRotaz.Text = 0
                updVelLinear.Text = 0
                updVelMisto.Text = 0
                updVelObliqui.Text = 0
                updPassaggi.Text = 1
                chkConventional.IsChecked = True
                updLastThick.Text = 0
                updHeadCorrection.Text = 0
                updOffsetQuotaAria.Text = 0

                updLastLinear.Text = 0
                updLastRadial.Text = 0
                updLastDiagonal.Text = 0
                updCleanOffset.Text = 0
                updAt94.Text = 0
                updCoilForce.Text = 0
            End If

            If Not Ut Is Nothing Then

                ' Item position i is passed to Utility.CanCut as the cut type index, so the XAML
                ' order of cboCutTypeT items must match that index meaning.
                For i = 0 To cboCutTypeT.Items.Count - 1
                    If Utility.CanCut(Ut, i) Then
                        CType(cboCutTypeT.Items.Item(i), System.Windows.Controls.ComboBoxItem).Visibility = Windows.Visibility.Visible
                    Else
                        CType(cboCutTypeT.Items.Item(i), System.Windows.Controls.ComboBoxItem).Visibility = Windows.Visibility.Collapsed
                    End If

                Next

                ' If the selected cut type has just been hidden, the first visible one is
                ' selected. If none is visible, the selection stays as it is.
                If cboCutTypeT.SelectedItem IsNot Nothing AndAlso CType(cboCutTypeT.SelectedItem, System.Windows.Controls.ComboBoxItem).Visibility = Windows.Visibility.Collapsed Then
                    For i = 0 To cboCutTypeT.Items.Count - 1
                        If CType(cboCutTypeT.Items.Item(i), System.Windows.Controls.ComboBoxItem).Visibility = Windows.Visibility.Visible Then
                            cboCutTypeT.SelectedIndex = i
                            Exit For
                        End If

                    Next
                End If

                ' Side item 0 is offered only for tools with TopSideCut and item 1 only with
                ' ReverseCut; this assumes cboSideT has at least two items.
                If Ut.TopSideCut Then
                    CType(cboSideT.Items.Item(0), System.Windows.Controls.ComboBoxItem).Visibility = Windows.Visibility.Visible
                Else
                    CType(cboSideT.Items.Item(0), System.Windows.Controls.ComboBoxItem).Visibility = Windows.Visibility.Collapsed
                End If

                If Ut.ReverseCut Then
                    CType(cboSideT.Items.Item(1), System.Windows.Controls.ComboBoxItem).Visibility = Windows.Visibility.Visible
                Else
                    CType(cboSideT.Items.Item(1), System.Windows.Controls.ComboBoxItem).Visibility = Windows.Visibility.Collapsed
                End If

                If CType(cboSideT.SelectedItem, System.Windows.Controls.ComboBoxItem).Visibility = Windows.Visibility.Collapsed Then
                    For i = 0 To cboSideT.Items.Count - 1
                        If CType(cboSideT.Items.Item(i), System.Windows.Controls.ComboBoxItem).Visibility = Windows.Visibility.Visible Then
                            cboSideT.SelectedIndex = i
                            Exit For
                        End If

                    Next
                End If
            Else
                ' With no tool found, all three combos go back to their first item. The blade
                ' combo's resulting change is ignored because of the flag set above.
                cboCutTypeT.SelectedIndex = 0

                cboSideT.SelectedIndex = 0

                cbxBladeCode.SelectedIndex = 0

            End If
        End If
        Finally
            InibisciCbxBladeChange = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds a record from the current combos and fields, then adds it or replaces the matching
    ''' entry. It keeps the list sorted, rewrites the whole XML file and refreshes the grid. DaSave
    ''' is set while this runs.
    ''' </summary>
    Private Sub SaveActualMatDBCorrection()
        DaSave = True
        If Not lstMatDBCorrections Is Nothing Then

            Dim bUpd As New MatDBCorrections
            ' If any field text fails to convert, the whole save is abandoned silently, leaving
            ' the list and file unchanged.
            Try
                bUpd.MatCode = CurrentCutPar.MatCode
                bUpd.ToolCode = CurrentCutPar.ToolCode

                ' The key is taken from each combo's Text, so it must match the descriptions read
                ' back by PopolaTextBoxMatDBCorr.
                bUpd.CutTypeDescription = cboCutTypeT.Text
                ' CutTypeCode is derived from the description only so that CompareMatDBCorr can
                ' order the list.
                bUpd.CutTypeCode = GeEnumtCode(cboCutTypeT.Text)
                bUpd.CutSide = cboSideT.Text
                bUpd.BitCode = cbxBladeCode.Text

                bUpd.StartAdjustment = updStartAdjustment.Text
                bUpd.EndAdjustment = updEndAdjustment.Text
                bUpd.BottomOffset = updBottomOffset.Text
                bUpd.BladeExitRotation = updBladeExitRotation.Text
                bUpd.HeadKnobDepth = updHeadKnobDepth.Text
                bUpd.InternalAdjustmentX = updInternalAdjustmentX.Text
                bUpd.InternalAdjustmentY = updInternalAdjustmentY.Text
                bUpd.KnobDepth = updKnobDepth.Text
                bUpd.SpeedReduction = updSpeedReduction.Text
                bUpd.TipCorrection = updTipCorrection.Text

                bUpd.TOffset = updVCut.Text

                bUpd.OffsetZCWCorner = updOffsetZCWCorner.Text
                bUpd.OffsetZCCWCorner = updOffsetZCCWCorner.Text
                bUpd.OffsetZCWNoCorner = updOffsetZCWNoCorner.Text
                bUpd.OffsetZCCWNoCorner = updOffsetZCCWNoCorner.Text

                bUpd.BreakthroughSpeed = updVelSfonda.Text
                bUpd.RotationSpeed = updVelRotaz.Text
                bUpd.StraightLineSpeed = updVelLinear.Text
                bUpd.RadialSpeed = updVelMisto.Text
                bUpd.DiagonalSpeed = updVelObliqui.Text
                bUpd.Steps = updPassaggi.Text
                bUpd.ConventionalCut = chkConventional.IsChecked
                bUpd.LastStepThickness = updLastThick.Text
                bUpd.HeadDepthCorrection = updHeadCorrection.Text
                bUpd.OffsetQuotaAria = updOffsetQuotaAria.Text

                bUpd.LASTStepStraightLineSpeed = updLastLinear.Text
                bUpd.LASTStepRadialSpeed = updLastRadial.Text
                bUpd.LASTStepDiagonalSpeed = updLastDiagonal.Text

                bUpd.CleaningPassOffset = updCleanOffset.Text
                bUpd.At94 = updAt94.Text
                bUpd.CoilForce = updCoilForce.Text
            Catch ex As Exception
                Exit Sub
            End Try

            Dim ind As Integer = -1
            Dim bFound As MatDBCorrections
            For Each f As MatDBCorrections In lstMatDBCorrections

                If bUpd.MatCode = f.MatCode And bUpd.ToolCode = f.ToolCode _
                    And bUpd.CutTypeDescription = f.CutTypeDescription And bUpd.CutSide = f.CutSide _
                    And bUpd.BitCode = f.BitCode Then
                    ind = lstMatDBCorrections.IndexOf(f)
                    bFound = f
                    Exit For
                End If
            Next


            ' For a new key, an all-zero record is not stored at all.
            If ind = -1 Then
                If Not bUpd.AllZero Then
                    lstMatDBCorrections.Add(bUpd.Clone)
                    lstMatDBCorrections.Sort(AddressOf CompareMatDBCorr)
                End If


            Else
                ' For an existing key, the old entry is removed. If the new values are all zero,
                ' nothing is reinserted, which deletes the correction. Otherwise the record is
                ' reinserted at the old position before the list is resorted.
                lstMatDBCorrections.Remove(bFound)
                If Not bUpd.AllZero Then
                    lstMatDBCorrections.Insert(ind, bUpd.Clone)
                End If

                lstMatDBCorrections.Sort(AddressOf CompareMatDBCorr)
            End If

            ' The file is written even when the list did not change.
            MatDBCorrections.WriteToXml(pathSettings & "\Settings\MatDbCorrections.xml", lstMatDBCorrections)

            PopolaGrigliaMatDBCorrections()
            DaSave = False
        End If

    End Sub


    ''' <summary>
    ''' Sort comparer ordering by CutTypeCode and then by the CutSide string. For example, code 1
    ''' against code 0 returns 1 whatever the sides. Entries with the same type and side compare as
    ''' equal, and List.Sort does not keep their relative order.
    ''' </summary>
    Public Function CompareMatDBCorr(ByVal x As MatDBCorrections, ByVal y As MatDBCorrections) As Integer
        Dim temp As Integer
        temp = (x.CutTypeCode).CompareTo(y.CutTypeCode)
        If temp = 0 Then
            Return x.CutSide.CompareTo(y.CutSide)
        Else
            Return temp
        End If
    End Function

    ''' <summary>
    ''' Maps a cut type name, in either identifier or display form, to its code 0 to 13. For
    ''' example, "Normal Cut" and "normalCut" both give 0 and "V-Groove" gives 2. Numeric text is
    ''' returned converted, so "7" gives 7; any other text gives -1.
    ''' </summary>
    Private Function GeEnumtCode(ByVal name As String) As Integer
        Select Case name
            Case "normalCut", "Normal Cut" : Return 0
            Case "ReverseCut", "Reverse Cut" : Return 1
            Case "VGroove", "V-Groove" : Return 2
            Case "Decor" : Return 3
            Case "Creasing" : Return 4
            Case "Debossing" : Return 5
            Case "InnerCut" : Return 6
            Case "HalfCut" : Return 7
            Case "PerforatingCut" : Return 8
            Case "VCut" : Return 9
            Case "OscillatingCut" : Return 10
            Case "BevelCut" : Return 11
            Case "KissCut" : Return 12
            Case "Drop" : Return 13
            Case Else
                If IsNumeric(name) Then
                    Return name
                Else
                    Return -1
                End If
        End Select

    End Function

    ''' <summary>
    ''' Shows only the entries for the current tool and material in dgrdToolCorr. An empty or
    ''' missing list clears the grid.
    ''' </summary>
    Private Sub PopolaGrigliaMatDBCorrections()
        Dim ForGrid As New List(Of MatDBCorrections)

        If lstMatDBCorrections Is Nothing OrElse lstMatDBCorrections.Count = 0 Then
            dgrdToolCorr.ItemsSource = Nothing
            DoEvents(Me.Dispatcher)
            Exit Sub
        End If


        For Each f As MatDBCorrections In lstMatDBCorrections
            If f.ToolCode = CurrentCutPar.ToolCode And f.MatCode = CurrentCutPar.MatCode Then
                ForGrid.Add(f)
            End If

        Next


        dgrdToolCorr.ItemsSource = ForGrid
        ' Pumps the dispatcher so the grid takes the new rows before the first one is selected.
        DoEvents(Me.Dispatcher)
        dgrdToolCorr.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Copies every entry of the old material and tool pair, matched without regard to case, under
    ''' the new codes. The copies are gathered in a separate list first because adding to
    ''' lstMatDBCorrections while enumerating it would throw. The appended copies are not sorted.
    ''' </summary>
    Private Sub DuplicaMatDBCorr(ByVal OldMatCode As String, ByVal OldToolCode As String, ByVal NewMatCode As String, ByVal NewToolCode As String)

        Dim NewMatDBCorr As New List(Of MatDBCorrections)

        'Cerco Vecchi codici Mat e Tool
        For Each CustCorr In lstMatDBCorrections
            If CustCorr.MatCode.ToUpper = OldMatCode.ToUpper And CustCorr.ToolCode.ToUpper = OldToolCode.ToUpper Then
                'Trovati, duplico aggiornando i codici
                Dim ForCorr = CustCorr.Clone()
                ForCorr.ToolCode = NewToolCode
                ForCorr.MatCode = NewMatCode
                NewMatDBCorr.Add(ForCorr)

            End If
        Next

        For Each ForCorr In NewMatDBCorr
            lstMatDBCorrections.Add(ForCorr)
        Next
        'Salvo file
        MatDBCorrections.WriteToXml(pathSettings & "\Settings\MatDbCorrections.xml", lstMatDBCorrections)

    End Sub
    ''' <summary>
    ''' Removes every entry for the material and tool, matched without regard to case, and rewrites
    ''' the file. Matches are collected first so the list is not changed while being enumerated.
    ''' </summary>
    Private Sub DeleteMatDBCorr(ByVal MatCode As String, ByVal ToolCode As String)
        'Cerco elementi da eliminare
        Dim ForDelete As New List(Of MatDBCorrections)

        For Each MatToRemove As MatDBCorrections In lstMatDBCorrections
            If MatToRemove.MatCode.ToUpper = MatCode.ToUpper And MatToRemove.ToolCode.ToUpper = ToolCode.ToUpper Then
                ForDelete.Add(MatToRemove)
            End If
        Next
        'Elimino
        For Each MatToDelete As MatDBCorrections In ForDelete
            lstMatDBCorrections.Remove(MatToDelete)

        Next
        'Salvo file
        MatDBCorrections.WriteToXml(pathSettings & "\Settings\MatDbCorrections.xml", lstMatDBCorrections)
    End Sub

    ''' <summary>
    ''' Although hooked to MouseLeftButtonDown, this acts only on the second click of a held left
    ''' button.
    ''' </summary>
    Private Sub dgrdToolCorr_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgrdToolCorr.MouseLeftButtonDown

        If dgrdToolCorr.Items.Count = 0 Then Exit Sub
        If e.ClickCount < 2 Then Exit Sub
        If e.LeftButton = MouseButtonState.Released Then Exit Sub

        ' The selected row's cut type, side and bit are copied into the combos while
        ' InibisciComboSelChanged is set. This stops each combo change from saving and reloading;
        ' the fields are then loaded once, and tab 3 is shown.
        Dim ActualMatDBCorr = CType(dgrdToolCorr.SelectedItem, MatDBCorrections).Clone()
        InibisciComboSelChanged = True
        cboCutTypeT.Text = ActualMatDBCorr.CutTypeDescription
        cboSideT.Text = ActualMatDBCorr.CutSide
        cbxBladeCode.Text = ActualMatDBCorr.BitCode

        PopolaTextBoxMatDBCorr(CurrentCutPar.ToolCode, cboCutTypeT.Text, cboSideT.Text, cbxBladeCode.Text)
        tabCuttingP.SelectedIndex = 3
        DoEvents(Me.Dispatcher)
        InibisciComboSelChanged = False
        ' Marks the click handled so it does not travel further.
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Shared by the three combos. The save reads each combo's Text, which in WPF still holds the
    ''' previous choice during SelectionChanged, so the edited values are stored under the key being
    ''' left. The reload below reads SelectedItem, which is already the new choice.
    ''' </summary>
    Private Sub cboCutTypeT_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboCutTypeT.SelectionChanged, _
        cboSideT.SelectionChanged, cbxBladeCode.SelectionChanged

        If InibisciComboSelChanged Then Exit Sub
        ' Blade combo changes are ignored while PopolaTextBoxMatDBCorr is repopulating.
        If InibisciCbxBladeChange And CType(sender, System.Windows.Controls.ComboBox).Name = "cbxBladeCode" Then Exit Sub
        Try

            SaveActualMatDBCorrection()

            ' Only V-Groove uses the counter-clockwise Z offsets, so for other cut types they are
            ' zeroed and locked. This runs after the save, so the entry being left keeps its
            ' values.
            If CType(sender, System.Windows.Controls.ComboBox).Name = "cboCutTypeT" Then 'Per non avere problemi di conversion error
                If Not CType(cboCutTypeT.SelectedItem, System.Windows.Controls.ComboBoxItem).Content.ToString = "V-Groove" Then
                    updOffsetZCCWCorner.Text = 0
                    updOffsetZCCWCorner.IsEnabled = False
                    updOffsetZCCWNoCorner.Text = 0
                    updOffsetZCCWNoCorner.IsEnabled = False
                Else
                    updOffsetZCCWCorner.IsEnabled = True
                    updOffsetZCCWNoCorner.IsEnabled = True

                End If
            End If

            ' Reloads the fields for the new key. All three combos need a selected ComboBoxItem
            ' here; any exception from the save or reload is swallowed by the empty Catch.
            PopolaTextBoxMatDBCorr(CurrentCutPar.ToolCode, CType(cboCutTypeT.SelectedItem, System.Windows.Controls.ComboBoxItem).Content.ToString, _
                                    CType(cboSideT.SelectedItem, System.Windows.Controls.ComboBoxItem).Content.ToString, _
                                        CType(cbxBladeCode.SelectedItem, System.Windows.Controls.ComboBoxItem).Content.ToString)

        Catch ex As Exception

        End Try

    End Sub

End Class
