' Edits one material's cutting-parameter corrections, its display colours and the on-screen help
' for this window. Switching tabs commits the correction being edited: leaving the corrections
' page for TabItem3 stores it through SaveActualMatDBCorrection. The shared flags DaPagCorrections
' and DaSave and the list lstMatDBCorrections connect the tab handler, Save and Copy. Copy and
' Paste pass one correction record between materials through CopiedMDBC. The colour buttons edit
' listaColori through the modal frmEditColor dialog and refresh the grid bound to it; Save writes
' that list to disk.
Imports VStudioClass
Imports VStudioClass.GText
Partial Public Class frmEditMat
    Inherits System.Windows.Window

#Region "Page Cutting Parameters"
    ''' <summary>
    ''' SelectionChanged is a bubbling routed event, so selection changes in nested selectors such
    ''' as combo boxes also arrive here. The checks read the tab control's SelectedItem, so a repeat
    ''' while TabItem4 stays selected only sets the flag again.
    ''' </summary>
    Private Sub tabCuttingP_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles tabCuttingP.SelectionChanged
        If tabCuttingP.SelectedItem Is TabItem4 Then
            ' The corrections page is marked as pending only when DaSave is False.
            If DaSave = False Then
                DaPagCorrections = True
            End If
        ElseIf tabCuttingP.SelectedItem Is TabItem3 Then
            ' A pending correction is saved only when moving to TabItem3. Moving to any other tab
            ' clears the flag without saving.
            If DaPagCorrections = True Then
                DaPagCorrections = False
                SaveActualMatDBCorrection()
            End If
            DaPagCorrections = False
        Else
            DaPagCorrections = False
        End If
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSave.Click
        ' CDbl throws on text that is not numeric. Nothing here catches it, so the save steps
        ' below are skipped and canClose stays unchanged.
        updThickness.Text = Millimetri(CDbl(updThicknessUM.Text))
        ' The on-screen correction is stored first, then SaveDet(True) runs, then the colours for
        ' the current material code are written to settings\MatColors.xml under
        ' Lingua.pathSettings. canClose becomes True only if every step returns without throwing.
        SaveActualMatDBCorrection()
        SaveDet(True)
        VStudioClass.MatColors.WriteToXml(Lingua.pathSettings & "\settings\MatColors.xml", listaColori, CurrentMat.MatCode)
        canClose = True
    End Sub
    Private Sub cmdCopyMDBC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCopyMDBC.Click
        ' Saving first makes the list entry reflect any unsaved edits on screen before it is
        ' cloned.
        SaveActualMatDBCorrection()
        For Each MDBC As MatDBCorrections In lstMatDBCorrections
            ' A record matches on material code, tool code, and the displayed cut type, side and
            ' blade code text. And is used rather than AndAlso, so all five comparisons are
            ' evaluated. Only the first match is cloned; if none matches, the previous copy is
            ' kept.
            If CurrentCutPar.MatCode = MDBC.MatCode And
               CurrentCutPar.ToolCode = MDBC.ToolCode And
               cboCutTypeT.Text = MDBC.CutTypeDescription And
               cboSideT.Text = MDBC.CutSide And
               cbxBladeCode.Text = MDBC.BitCode Then
                Varie.CopiedMDBC = MDBC.Clone
                Exit For
            End If
        Next
    End Sub

    Private Sub cmdPasteMDBC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPasteMDBC.Click
        ' If nothing has been copied, CopiedMDBC is Nothing and the first line throws. The empty
        ' Catch then leaves the form unchanged. If a later assignment throws, the fields already
        ' set keep their pasted values.
        Try
            ' Numeric properties are assigned straight to Text, which relies on implicit
            ' conversion to String.
            updStartAdjustment.Text = CopiedMDBC.StartAdjustment
            updEndAdjustment.Text = CopiedMDBC.EndAdjustment
            updBottomOffset.Text = CopiedMDBC.BottomOffset
            updBladeExitRotation.Text = CopiedMDBC.BladeExitRotation
            updHeadKnobDepth.Text = CopiedMDBC.HeadKnobDepth
            updInternalAdjustmentX.Text = CopiedMDBC.InternalAdjustmentX
            updInternalAdjustmentY.Text = CopiedMDBC.InternalAdjustmentY
            updKnobDepth.Text = CopiedMDBC.KnobDepth
            updSpeedReduction.Text = CopiedMDBC.SpeedReduction
            updTipCorrection.Text = CopiedMDBC.TipCorrection
            updVCut.Text = CopiedMDBC.TOffset

            updOffsetZCWCorner.Text = CopiedMDBC.OffsetZCWCorner
            updOffsetZCCWCorner.Text = CopiedMDBC.OffsetZCCWCorner
            updOffsetZCWNoCorner.Text = CopiedMDBC.OffsetZCWNoCorner
            updOffsetZCCWNoCorner.Text = CopiedMDBC.OffsetZCCWNoCorner

            updVelSfonda.Text = CopiedMDBC.BreakthroughSpeed
            updVelRotaz.Text = CopiedMDBC.RotationSpeed
            updVelLinear.Text = CopiedMDBC.StraightLineSpeed
            updVelMisto.Text = CopiedMDBC.RadialSpeed
            updVelObliqui.Text = CopiedMDBC.DiagonalSpeed
            updPassaggi.Text = CopiedMDBC.Steps
            ' Setting IsChecked to a different value raises Checked or Unchecked, which sets
            ' modified.
            chkConventional.IsChecked = CopiedMDBC.ConventionalCut
            updLastThick.Text = CopiedMDBC.LastStepThickness
            updHeadCorrection.Text = CopiedMDBC.HeadDepthCorrection
            updOffsetQuotaAria.Text = CopiedMDBC.OffsetQuotaAria
            updLastLinear.Text = CopiedMDBC.LASTStepStraightLineSpeed
            updLastRadial.Text = CopiedMDBC.LASTStepRadialSpeed
            updLastDiagonal.Text = CopiedMDBC.LASTStepDiagonalSpeed
            updCleanOffset.Text = CopiedMDBC.CleaningPassOffset
            updAt94.Text = CopiedMDBC.At94
            updCoilForce.Text = CopiedMDBC.CoilForce
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Both Checked and Unchecked are handled here, so any change of state marks the material as
    ''' modified.
    ''' </summary>
    Private Sub chkConventional_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkConventional.Unchecked, chkConventional.Checked
        modified = True
    End Sub

    Private Sub grdFeeder_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdFeeder.Loaded
        ' Applies the language texts to TabMain, using the window title.
        ImpostaLingua(TabMain, Me.Title)
    End Sub

    Private Sub updHeadCorrection_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updHeadCorrection.GotFocus
        imgHelp3.Source = New BitmapImage(New Uri("/immagini/Head Offset_Mdb-01.png", UriKind.Relative))
    End Sub

    Private Sub grdAdj_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdAdj.Loaded, grdSpeed.Loaded, grdSet.Loaded
        ' Any of the three grids loading re-applies the language texts to tabGroup.
        ImpostaLingua(tabGroup, Me.Title)
    End Sub

    Private Sub updBladeDepthOffset_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updBladeDepthOffset.GotFocus
        imgHelp.Source = New BitmapImage(New Uri("/immagini/Blade_Offset-01.PNG", UriKind.Relative))
    End Sub

    Private Sub updPassaggi_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updPassaggi.GotFocus
        imgHelp3.Source = New BitmapImage(New Uri("/immagini/newhelpimg/Multi_Pass_Steps.png", UriKind.Relative))
    End Sub

    Private Sub updLastThick_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updLastThick.GotFocus
        imgHelp3.Source = New BitmapImage(New Uri("/immagini/newhelpimg/Multi_Pass_Thickness.png", UriKind.Relative))
    End Sub

    Private Sub updOffsetQuotaAria_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updOffsetQuotaAria.GotFocus
        imgHelp3.Source = New BitmapImage(New Uri("/immagini/newhelpimg/Exit_Quota.png", UriKind.Relative))
    End Sub

    Private Sub updVelSfonda_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updVelSfonda.GotFocus
        imgHelp3.Source = New BitmapImage(New Uri("/immagini/newhelpimg/Plungerate.png", UriKind.Relative))
    End Sub

    Private Sub updVelRotaz_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updVelRotaz.GotFocus
        imgHelp3.Source = New BitmapImage(New Uri("/immagini/newhelpimg/RPM.png", UriKind.Relative))
    End Sub

    Private Sub updVelLinear_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updVelLinear.GotFocus, updVelMisto.GotFocus, updVelObliqui.GotFocus, updLastLinear.GotFocus, updLastRadial.GotFocus, updLastDiagonal.GotFocus
        imgHelp3.Source = New BitmapImage(New Uri("/immagini/newhelpimg/Feedrate.png", UriKind.Relative))
    End Sub

    Private Sub updCleanOffset_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updCleanOffset.GotFocus
        ' The comparison is an exact, case-sensitive match on the displayed cut type text. Any
        ' other value shows the normal multi-pass image.
        If cboCutTypeT.Text = "Drop" Then
            imgHelp3.Source = New BitmapImage(New Uri("/immagini/newhelpimg/Fresa_Multi_Pass_DROP.png", UriKind.Relative))
        Else
            imgHelp3.Source = New BitmapImage(New Uri("/immagini/newhelpimg/Fresa_Multi_Pass_NORM.png", UriKind.Relative))
        End If
    End Sub

    Private Sub updBottomOffset_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updBottomOffset.GotFocus
        imgHelp3.Source = New BitmapImage(New Uri("/immagini/newhelpimg/Bottom_offset.png", UriKind.Relative))
    End Sub

    Private Sub updAt94_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles updAt94.GotFocus
        imgHelp3.Source = New BitmapImage(New Uri("/immagini/newhelpimg/Lift_up_Angle.png", UriKind.Relative))
    End Sub

    Private Sub cmdPlus_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPlus.Click
        ' A new entry starts as opaque white (#FFFFFFFF) and is tagged with the current material
        ' code before the dialog opens.
        Dim color As VStudioClass.MatColors = New VStudioClass.MatColors("#FFFFFFFF")
        color.MatCode = CurrentMat.MatCode
        Dim f As frmEditColor = New frmEditColor()
        f.MatColor = color
        f.Owner = Me
        f.ShowDialog()
        ' If MatColor is Nothing after the modal dialog closes, the entry is not added.
        If f.MatColor IsNot Nothing Then
            listaColori.Add(f.MatColor)
            dgrdLstCol.Items.Refresh()
            DoEvents(Me.Dispatcher)
        End If
    End Sub

    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdEdit.Click
        Dim idx As Integer = dgrdLstCol.SelectedIndex
        If idx < 0 Then Return
        ' The dialog works on a clone, so the list item stays untouched unless the edit is
        ' accepted.
        Dim color As VStudioClass.MatColors = CType(dgrdLstCol.SelectedItem, VStudioClass.MatColors).clone()
        Dim f As frmEditColor = New frmEditColor()
        f.MatColor = color
        f.Owner = Me
        f.ShowDialog()
        If f.MatColor IsNot Nothing Then
            ' Removing and inserting at the same index keeps the list order. This assumes the
            ' grid's SelectedIndex matches the list index.
            listaColori.RemoveAt(idx)
            listaColori.Insert(idx, color)
            ' Refresh makes the grid re-read listaColori. DoEvents is then called with the
            ' window's dispatcher.
            dgrdLstCol.Items.Refresh()
            DoEvents(Me.Dispatcher)
        End If
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDelete.Click
        Dim idx As Integer = dgrdLstCol.SelectedIndex
        If idx < 0 Then Return
        ' The confirmation text comes from Lingua.MLingua with key 17 and the given default. Only
        ' Yes removes the entry.
        If MsgBox(Lingua.MLingua(17, "*Delete current color?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            listaColori.RemoveAt(idx)
            dgrdLstCol.Items.Refresh()
            DoEvents(Me.Dispatcher)

        End If
    End Sub

#End Region

End Class
