' Handles a tick or untick on one of the nine numbered layer check boxes, then rebuilds and
' redraws the selected pass element to match. The click handler changes the layer rows in
' grdLayers, matching controls to a layer through their Tag. It then builds per-layer lists of
' codes, tools and cut types, hands them to ReBuild, redraws on CanvasPP and swaps the new visual
' in for the old selection. LayerGetObject turns a control-name prefix and a layer index into the
' matching named control, so that loops can address rows by number.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Interop
Imports VStudioClass
Imports System.IO.Directory
Imports System.Globalization.CultureInfo
Imports System.Net.Mail
Imports VStudioClass.EnumClass

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Ticking fills every row between the highest other ticked layer and the clicked one, while
    ''' unticking hides the clicked row and every row above it. Both paths then rebuild the last
    ''' element in SelectedPassElements.
    ''' </summary>
    Private Sub chkL_Click(sender As Object, e As RoutedEventArgs)
        ' Kept False while this handler changes combo boxes itself. It is set back to True after
        ' the rebuild, also when the rebuild fails.
        ScatenaSelectionChangedComboBox = False
        ' The undo step is stored before any row or drawing changes, and UNDO stays False until
        ' the rebuild ends in either branch of the Try.
        addStepToUndoRedoList(True)
        UNDO = False
        ' Records whether the layer was switched on, and is passed to ReBuildObjectTemplate.
        Dim vl As Boolean = False
        If CType(sender, CheckBox).IsChecked Then
            vl = True
            ' First pass: it finds kStart, the highest Tag among the other ticked check boxes. It
            ' also resets the clicked row's combo box to its first entry and shows that row's
            ' controls.
            Dim ch As Integer = VisualTreeHelper.GetChildrenCount(grdLayers)
            Dim kStart As Integer = 0
            Dim kText As Integer = 0
            For i = 0 To ch - 1
                Dim myvisual As FrameworkElement = VisualTreeHelper.GetChild(grdLayers, i)
                If TypeOf myvisual Is CheckBox Then
                    If CType(myvisual, CheckBox).IsChecked And CType(myvisual, CheckBox).Tag > kStart And CType(myvisual, CheckBox).Tag <> sender.tag Then kStart = CType(myvisual, CheckBox).Tag
                End If

                If myvisual.Tag = sender.tag And TypeOf myvisual Is ComboBox Then CType(myvisual, ComboBox).SelectedIndex = 0

                If myvisual.Tag = sender.tag And (TypeOf myvisual Is ComboBox Or TypeOf myvisual Is TextBox Or TypeOf myvisual Is Button Or TypeOf myvisual Is MyTextBox.UserControl1 Or myvisual.name.ToString.StartsWith("imgL")) Then myvisual.Visibility = Visibility.Visible
            Next
            ' kStart stays 0 when no other layer is ticked, and kText then stays 0. Otherwise the
            ' numbering continues from the text of layer kStart.
            If kStart > 0 Then kText = CType(LayerGetObject("txtL", kStart), TextBox).Text

            For i = 0 To ch - 1
                Dim myvisual As FrameworkElement = VisualTreeHelper.GetChild(grdLayers, i)
                ' Second pass: it fills rows kStart+1 up to the clicked Tag. For example, with
                ' kStart 2, txtL2 "10" and layer 5 clicked, layers 3, 4 and 5 get 11, 12 and 13.
                ' If kStart is above the clicked Tag, the range is empty and nothing changes.
                If TypeOf myvisual Is MyTextBox.UserControl1 And myvisual.Tag <= sender.tag And myvisual.Tag > kStart Then
                    LayerGetObject("txtL", myvisual.Tag).text = kText + (myvisual.Tag - kStart)
                    ' When the row below has a combo index of 2 to 5, the row copies that row's
                    ' number instead of counting up. The Tag > 1 check keeps the index at 1 or
                    ' more, because LayerGetObject returns Nothing for 0.
                    If myvisual.Tag > 1 AndAlso (LayerGetObject("cbol", myvisual.Tag - 1).selectedindex > 1 And LayerGetObject("cbol", myvisual.Tag - 1).selectedindex < 6) Then
                        LayerGetObject("txtL", myvisual.Tag).text = LayerGetObject("txtL", myvisual.Tag - 1).text
                    End If
                    ' Each newly filled row gets the default layer distance from VSettings.
                    LayerGetObject("updL", myvisual.Tag).text = VSettings.LayerDistances
                End If

                If myvisual.Tag <= sender.tag And myvisual.Tag > kStart Then myvisual.Visibility = Visibility.Visible

                ' Ticks the check boxes of the filled rows, so a later click sees them as ticked
                ' when it works out kStart.
                If TypeOf myvisual Is CheckBox AndAlso (CType(myvisual, CheckBox).Tag <= sender.tag And CType(myvisual, CheckBox).Tag > kStart) Then CType(myvisual, CheckBox).IsChecked = True

            Next

        Else
            ' Unticking clears the check boxes above the clicked layer and hides their controls.
            ' The clicked row is hidden too, but its own check box stays visible because check
            ' boxes are not in the hidden set.
            For i = 0 To VisualTreeHelper.GetChildrenCount(grdLayers) - 1
                Dim myvisual As FrameworkElement = VisualTreeHelper.GetChild(grdLayers, i)

                If TypeOf myvisual Is CheckBox AndAlso CType(myvisual, CheckBox).Tag > sender.tag Then CType(myvisual, CheckBox).IsChecked = False
                If myvisual.Tag >= sender.tag And (TypeOf myvisual Is ComboBox Or TypeOf myvisual Is Button Or TypeOf myvisual Is TextBox Or TypeOf myvisual Is MyTextBox.UserControl1 Or myvisual.name.ToString.StartsWith("imgL")) Then myvisual.Visibility = Visibility.Hidden

            Next


        End If
        Try
            ' With no selected element, or an element with no apertures, an exception is thrown
            ' here or below. The Catch shows the message and restores both flags.
            If isCornerLike(SelectedPassElements.Item(0)) Then RebuildCornersWithItsParameters(SelectedPassElements.Item(0))
            ReBuildObjectTemplate(SelectedPassElements.Item(SelectedPassElements.Count - 1).ObjTemplate, vl, -1, -1, -1, -1, False, Nothing)
            ' The template position is saved before the rebuild so that rotated or "V000" elements
            ' can be put back there after drawing.
            Dim tmpPos As Point = New Point(SelectedPassElements.Item(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements.Item(SelectedPassElements.Count - 1).ObjTemplate.position.y)

            Dim tmpCode As List(Of Int16) = New List(Of Int16)
            ' tmpCode sets the target length of the lists passed to ReBuild. The tool and cut
            ' lists are padded to this length.
            tmpCode = riempiListaLayer()
            Dim tmpTypeOfCut As List(Of TypeOfCut) = New List(Of TypeOfCut)
            tmpTypeOfCut = riempiListaTypeOfCut()
            Dim tmpUtensile As List(Of String) = New List(Of String)
            For i = 0 To SelectedPassElements.Item(SelectedPassElements.Count - 1).Apertures.Count - 1
                tmpUtensile.Add(SelectedPassElements.Item(SelectedPassElements.Count - 1).Apertures.Item(i).UtensileCode)
            Next
            Dim tmpU As String = SelectedPassElements.Item(SelectedPassElements.Count - 1).Apertures.Item(SelectedPassElements.Item(SelectedPassElements.Count - 1).Apertures.Count - 1).UtensileCode

            ' Extra layers reuse the last aperture's tool. For example, 3 apertures and 5 codes
            ' give [a0,a1,a2,a2,a2].
            For i = tmpUtensile.Count To tmpCode.Count - 1
                tmpUtensile.Add(tmpU)
            Next

            ' The list from riempiListaTypeOfCut is discarded and rebuilt from the apertures' own
            ' cut types.
            tmpTypeOfCut.Clear()
            For i = 0 To SelectedPassElements.Item(SelectedPassElements.Count - 1).Apertures.Count - 1
                tmpTypeOfCut.Add(SelectedPassElements.Item(SelectedPassElements.Count - 1).Apertures.Item(i).CutType)
            Next


            Dim tmpTO As TypeOfCut = SelectedPassElements.Item(SelectedPassElements.Count - 1).Apertures.Item(SelectedPassElements.Item(SelectedPassElements.Count - 1).Apertures.Count - 1).CutType
            ' The last aperture's cut type is dropped and then used as the padding value. With 3
            ' apertures and 5 codes the result is [c0,c1,c2,c2,c2]. With 3 apertures and 2 codes
            ' it stays [c0,c1], shorter than the tool list.
            tmpTypeOfCut.RemoveAt(tmpTypeOfCut.Count - 1)

            For i = tmpTypeOfCut.Count To tmpCode.Count - 1
                tmpTypeOfCut.Add(tmpTO)
            Next


            SelectedPassElements.Item(SelectedPassElements.Count - 1).ReBuild(SelectedPassElements.Item(SelectedPassElements.Count - 1).ObjTemplate, tmpCode, tmpTypeOfCut, tmpUtensile)

            ' The code after this call treats the last child of CanvasPP as the freshly drawn
            ' visual.
            SelectedPassElements.Item(SelectedPassElements.Count - 1).Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)

            ' For rotated elements and template "V000", the new visual is placed at the saved
            ' position and the element's bounds are refreshed.
            If SelectedPassElements.Item(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements.Item(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then

                PosizionaUiEl(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), tmpPos)
                SelectedPassElements.Item(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
            End If

            ' The old visual is removed, and the new last child becomes the selection.
            CanvasPP.Children.Remove(selectedElement)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)

            AggiornaInterfaccia()
            UpdateRuler()
            AutoSize(False)
            UNDO = True
            ScatenaSelectionChangedComboBox = True
        Catch ex As Exception
            ' Any failure in the rebuild is shown to the user. Changes already made to the rows
            ' and the canvas are left as they are.
            MsgBox(ex.Message)
            UNDO = True
            ScatenaSelectionChangedComboBox = True
        End Try
    End Sub

    ''' <summary>
    ''' Maps a prefix (txtL, updL, chkL, cboL, cmdL, imgL) and a layer index to the matching named
    ''' control, for example ("cbol", 3) to cboL3.
    ''' </summary>
    Private Function LayerGetObject(ByVal Oggetto As String, ByVal Index As Integer) As Object

        ' Matching is case-insensitive, so callers may pass "txtL" or "cbol".
        Select Case Oggetto.ToUpper
            Case "TXTL"
                ' Only indices 1 to 9 match. Any other index or an unknown prefix falls out of the
                ' Select, and the function returns Nothing.
                Select Case Index
                    Case 1
                        Return txtL1
                    Case 2
                        Return txtL2
                    Case 3
                        Return txtL3
                    Case 4
                        Return txtL4
                    Case 5
                        Return txtL5
                    Case 6
                        Return txtL6
                    Case 7
                        Return txtL7
                    Case 8
                        Return txtL8
                    Case 9
                        Return txtL9
                End Select
            Case "UPDL"
                Select Case Index
                    Case 1
                        Return updL1
                    Case 2
                        Return updL2
                    Case 3
                        Return updL3
                    Case 4
                        Return updL4
                    Case 5
                        Return updL5
                    Case 6
                        Return updL6
                    Case 7
                        Return updL7
                    Case 8
                        Return updL8
                    Case 9
                        Return updL9
                End Select
            Case "CHKL"
                Select Case Index
                    Case 1
                        Return chkL1
                    Case 2
                        Return chkL2
                    Case 3
                        Return chkL3
                    Case 4
                        Return chkL4
                    Case 5
                        Return chkL5
                    Case 6
                        Return chkL6
                    Case 7
                        Return chkL7
                    Case 8
                        Return chkL8
                    Case 9
                        Return chkL9
                End Select
            Case "CBOL"
                Select Case Index
                    Case 1
                        Return cboL1
                    Case 2
                        Return cboL2
                    Case 3
                        Return cboL3
                    Case 4
                        Return cboL4
                    Case 5
                        Return cboL5
                    Case 6
                        Return cboL6
                    Case 7
                        Return cboL7
                    Case 8
                        Return cboL8
                    Case 9
                        Return cboL9
                End Select
            Case "CMDL"
                Select Case Index
                    Case 1
                        Return cmdL1
                    Case 2
                        Return cmdL2
                    Case 3
                        Return cmdL3
                    Case 4
                        Return cmdL4
                    Case 5
                        Return cmdL5
                    Case 6
                        Return cmdL6
                    Case 7
                        Return cmdL7
                    Case 8
                        Return cmdL8
                    Case 9
                        Return cmdL9
                End Select
            Case "IMGL"
                Select Case Index
                    Case 1
                        Return imgL1
                    Case 2
                        Return imgL2
                    Case 3
                        Return imgL3
                    Case 4
                        Return imgL4
                    Case 5
                        Return imgL5
                    Case 6
                        Return imgL6
                    Case 7
                        Return imgL7
                    Case 8
                        Return imgL8
                    Case 9
                        Return imgL9
                End Select

        End Select
    End Function
End Class
