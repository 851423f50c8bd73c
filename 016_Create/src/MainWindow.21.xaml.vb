' Sets the enabled state of the main window's toolbar commands, menu items and layer checkboxes
' from the current selection, and decides whether the fan and array operations are allowed. The
' shared state read here is selectedElements, the template codes in SelectedPassElements, and the
' DrawingGroup that DrGr returns for an element, whose Opacity is compared with exactly 0.99 in
' several places. These routines only read that state and set IsEnabled or Tag, so they can run
' again after any selection change.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "SUBS MENU COMUNI"

    ''' <summary>
    ''' Sets every center, align, mirror, group, order and outline control in one of three branches
    ''' keyed on the selection count. Only one branch can match, so each control ends in a defined
    ''' state whatever it was before.
    ''' </summary>
    Private Sub AttivazioneMenu()

        'attivo i menu se c'è almeno un elemento selezionato
        If selectedElements.Count = 0 Then ' se non ho elementi selezionati

            cmdCenter.IsEnabled = False
            cmdCenterO.IsEnabled = False
            cmdCenterV.IsEnabled = False
            cmdCentertlr.IsEnabled = False

            cmdAlignBot.IsEnabled = False
            cmdAlignLeft.IsEnabled = False
            cmdAlignO.IsEnabled = False
            cmdAlignRight.IsEnabled = False
            cmdAlignTop.IsEnabled = False
            cmdAlignV.IsEnabled = False

            cmdMirrO.IsEnabled = False
            cmdMirrV.IsEnabled = False

            mnuCenter.IsEnabled = False
            mnuCenterHorizAx.IsEnabled = False
            mnuCenterVertAx.IsEnabled = False
            mnuCenterLTR.IsEnabled = False

            mnuAlignRight.IsEnabled = False
            mnuAlignLeft.IsEnabled = False
            mnuAlignTop.IsEnabled = False
            mnuAlignBottom.IsEnabled = False
            mnuAlignVert.IsEnabled = False
            mnuAlignHoriz.IsEnabled = False

            mnuGroup.IsEnabled = False
            mnuUngroup.IsEnabled = False

            mnuSendBottom.IsEnabled = False
            mnuSendTop.IsEnabled = False
            mnuOutline.IsEnabled = False

        End If

        ' With exactly one element, centering, mirroring, send to top or bottom, and outline are
        ' enabled. All alignment controls and Group stay disabled; they become available only from
        ' two elements upward.
        If selectedElements.Count = 1 Then ' se c'è un elemento SELEZIONATO

            cmdCenter.IsEnabled = True
            cmdCenterO.IsEnabled = True
            cmdCenterV.IsEnabled = True
            cmdCentertlr.IsEnabled = True

            cmdAlignBot.IsEnabled = False
            cmdAlignLeft.IsEnabled = False
            cmdAlignO.IsEnabled = False
            cmdAlignRight.IsEnabled = False
            cmdAlignTop.IsEnabled = False
            cmdAlignV.IsEnabled = False
            cmdMirrO.IsEnabled = True
            cmdMirrV.IsEnabled = True

            mnuCenter.IsEnabled = True
            mnuCenterHorizAx.IsEnabled = True
            mnuCenterVertAx.IsEnabled = True
            mnuCenterLTR.IsEnabled = True

            mnuAlignRight.IsEnabled = False
            mnuAlignLeft.IsEnabled = False
            mnuAlignTop.IsEnabled = False
            mnuAlignBottom.IsEnabled = False
            mnuAlignVert.IsEnabled = False
            mnuAlignHoriz.IsEnabled = False

            mnuGroup.IsEnabled = False

            ' Ungroup depends on this element's DrawingGroup: an opacity other than exactly 0.99
            ' enables it, and 0.99 disables it. The test is an exact floating-point equality.
            Dim e As DrawingGroup = DrGr(selectedElements(0))
            If e.Opacity <> 0.99 Then

                mnuUngroup.IsEnabled = True

            Else

                mnuUngroup.IsEnabled = False

            End If

            mnuSendBottom.IsEnabled = True
            mnuSendTop.IsEnabled = True
            mnuOutline.IsEnabled = True

        End If

        ' With two or more elements every control here is enabled except Ungroup, which this
        ' branch always turns off.
        If selectedElements.Count > 1 Then ' se  c'è più di un elemento SELEZIONATO

            cmdCenter.IsEnabled = True
            cmdCenterO.IsEnabled = True
            cmdCenterV.IsEnabled = True
            cmdCentertlr.IsEnabled = True

            cmdAlignBot.IsEnabled = True
            cmdAlignLeft.IsEnabled = True
            cmdAlignO.IsEnabled = True
            cmdAlignRight.IsEnabled = True
            cmdAlignTop.IsEnabled = True
            cmdAlignV.IsEnabled = True

            cmdMirrO.IsEnabled = True
            cmdMirrV.IsEnabled = True

            mnuCenter.IsEnabled = True
            mnuCenterHorizAx.IsEnabled = True
            mnuCenterVertAx.IsEnabled = True
            mnuCenterLTR.IsEnabled = True

            mnuAlignRight.IsEnabled = True
            mnuAlignLeft.IsEnabled = True
            mnuAlignTop.IsEnabled = True
            mnuAlignBottom.IsEnabled = True
            mnuAlignVert.IsEnabled = True
            mnuAlignHoriz.IsEnabled = True

            mnuGroup.IsEnabled = True
            mnuUngroup.IsEnabled = False

            mnuSendBottom.IsEnabled = True
            mnuSendTop.IsEnabled = True
            mnuOutline.IsEnabled = True

        End If

    End Sub
#Region "CHANGE TEMPLATE"

    ''' <summary>
    ''' Refreshes the multi-edit buttons only while TabControlProprieta has index 3 selected; on
    ''' other tabs the buttons keep their previous state.
    ''' </summary>
    Private Sub AttivazioneCmdMulti()

        If Me.TabControlProprieta.SelectedIndex = 3 Then
            Select Case selectedElements.Count

                Case 0

                    cmdChangeLayerMulti.IsEnabled = False
                    cmdChangeTemplateMulti.IsEnabled = False
                    cmdChangeCutPropertyMulti.IsEnabled = False
                    cmdChangeDimensionMulti.IsEnabled = False
                    cmdChangeToolMulti.IsEnabled = False

                Case Is > 0

                    cmdChangeLayerMulti.IsEnabled = False
                    cmdChangeTemplateMulti.IsEnabled = False
                    cmdChangeCutPropertyMulti.IsEnabled = False
                    cmdChangeDimensionMulti.IsEnabled = False
                    cmdChangeToolMulti.IsEnabled = False

                    ' A single element qualifies only if the DrawingGroup of selectedElement has
                    ' an opacity other than 0.99, while any selection of two or more qualifies.
                    ' selectedElement is a separate member from the selectedElements list.
                    If DrGr(selectedElement).Opacity <> 0.99 Or selectedElements.Count > 1 Then

                        'controllo se ho tutti cliparts
                        Dim allV000 As Boolean = True, allCliparts As Boolean = True, Testo As Boolean = False, allText As Boolean = True

                        ' Despite its name, allV000 ends True only when no entry has the code
                        ' V000, and this comparison is case-sensitive.
                        For Each entry As PassElement In SelectedPassElements
                            If entry.TemplateCode = "V000" Then
                                allV000 = False
                                Exit For
                            End If
                        Next

                        ' allCliparts stays True only when every upper-cased code equals V000. If
                        ' SelectedPassElements were empty, all the all-flags would keep their
                        ' initial True.
                        For Each entry As PassElement In SelectedPassElements
                            If entry.TemplateCode.ToUpper <> "V000" Then
                                allCliparts = False
                                Exit For
                            End If
                        Next

                        'controllo se ho testo
                        For Each entry As PassElement In SelectedPassElements
                            If entry.TemplateCode.ToUpper = "TESTO" Then
                                Testo = True
                                Exit For
                            End If
                        Next

                        For Each entry As PassElement In SelectedPassElements
                            If entry.TemplateCode.ToUpper <> "TESTO" Then
                                allText = False
                                Exit For
                            End If
                        Next

                        cmdChangeToolMulti.IsEnabled = True
                        cmdChangeCutPropertyMulti.IsEnabled = True

                        ' Example: two V000 entries give allV000 False, allCliparts True and Testo
                        ' False. Tool and Cut Property are enabled, Template and Dimension stay
                        ' off, and Layer is enabled with the tag MultiClipArt.
                        If allV000 And Testo = False Then
                            cmdChangeTemplateMulti.IsEnabled = True
                        End If

                        If allV000 Then
                            cmdChangeDimensionMulti.IsEnabled = True
                        End If

                        If allCliparts Then
                            cmdChangeLayerMulti.IsEnabled = True
                            cmdChangeLayerMulti.Tag = "MultiClipArt"
                        Else
                            ' A mix of TESTO and other codes leaves Layer disabled. A selection
                            ' that is all TESTO gets the MultiTesto tag, and any mix without TESTO
                            ' gets Multi.
                            If Testo = False Then
                                cmdChangeLayerMulti.IsEnabled = True
                                cmdChangeLayerMulti.Tag = "Multi"
                            Else
                                If allText Then
                                    cmdChangeLayerMulti.IsEnabled = True
                                    cmdChangeLayerMulti.Tag = "MultiTesto"
                                End If
                            End If
                        End If
                    End If
            End Select

        End If

    End Sub

#End Region
#Region "LAYER"

    ''' <summary>
    ''' Locks or unlocks the checkboxes that LayerGetObject returns for the prefix chkl and indices
    ''' 2 through 9. Indices outside that range are never touched.
    ''' </summary>
    Private Sub bloccaSbloccaCheckBox(ByVal blocca As Boolean)

        If blocca = True Then

            For i As Integer = 2 To 9

                Dim c As CheckBox = LayerGetObject("chkl", i)
                c.IsEnabled = False

            Next i

        Else

            For i As Integer = 2 To 9

                Dim c As CheckBox = LayerGetObject("chkl", i)
                c.IsEnabled = True

            Next i

        End If

    End Sub

#End Region


#End Region

#Region "FUNZIONI MENU"

    ''' <summary>
    ''' Allows the fan operation only when three or more elements are selected, every one has a
    ''' DrawingGroup opacity of exactly 0.99, and the selection is not entirely TESTO elements with
    ''' at least one rotated.
    ''' </summary>
    Private Function Canfan() As Boolean

        For Each sel As UIElement In selectedElements
            If DrGr(sel).Opacity <> 0.99 Then
                Return False
            End If
        Next

        Dim allText As Boolean = True
        Dim RotationElement As Boolean = False
        For Each PassElem As PassElement In SelectedPassElements
            If PassElem.TemplateCode.ToUpper() <> "TESTO" Then
                allText = False
            End If
            If PassElem.RotationAngle <> 0 Then
                RotationElement = True
            End If
        Next

        ' Example: three TESTO elements, one with a nonzero RotationAngle, return False. Swapping
        ' one of them for another template code leaves the decision to the count check.
        If allText = True And RotationElement = True Then Return False

        ' An empty selection passes the earlier checks, with allText True and no rotation, and is
        ' rejected here by the count.
        If selectedElements.Count > 2 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Allows the array operation only when the canvas holds exactly one Image child and no element
    ''' of the whole pass has the template code S999 or S998. The check covers every element, not
    ''' just the selection, and the codes are compared case-sensitively.
    ''' </summary>
    Private Function CanArray() As Boolean

        Dim ImageList As New List(Of UIElement)
        For Each item As UIElement In CanvasPP.Children
            If TypeOf item Is Image Then
                ImageList.Add(item)
            End If
        Next
        For Each PassElem As PassElement In VariabiliGlobali.MyPassP.PassElements
            If PassElem.TemplateCode = "S999" Or PassElem.TemplateCode = "S998" Then Return False
        Next
        ' Zero images and two or more images both return False. Children of CanvasPP that are not
        ' Image are not counted.
        If ImageList.Count = 1 Then
            Return True
        Else
            Return False
        End If

    End Function



#End Region


End Class
