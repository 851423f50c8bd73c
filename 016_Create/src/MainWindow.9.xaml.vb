' Handles edits to the selected pass element's layers and opening size in the main window, and
' rebuilds that element whenever one of them changes. Each handler follows the same path. It
' rebuilds the object template from the interface values and collects per-aperture lists of
' layers, cut types and tool codes. It then calls ReBuild on the last selected pass element and
' draws it as a new child on CanvasPP. Next it restores the element's position when the element is
' rotated or uses template V000. Finally it removes the previously selected canvas element and
' selects the new last child. The size handlers wrap this in an undo step, with UNDO cleared
' during the rebuild, while the cut-type handler first checks that the layer's tool suits the
' chosen cut and asks for another tool when needed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Xps.Packaging
Imports System.Data.OleDb
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports _0_WPFLibrary
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Markup
Imports System.Security.Cryptography
Imports WPFLibrary.Classi
Imports VStudioClass

Partial Public Class MainWindow
    Inherits Window

#Region "Fields"

#End Region

#Region "UiEvents"

    ''' <summary>
    ''' Runs for any of the nine layer cut-type combo boxes. The combo's Tag holds its layer number,
    ''' used as kk, and kk-1 indexes the matching aperture. Nothing happens while
    ''' ScatenaSelectionChangedComboBox is False, so selection changes made in that state cause no
    ''' rebuild.
    ''' </summary>
    Private Sub cboL_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboL1.SelectionChanged, cboL9.SelectionChanged, cboL8.SelectionChanged, cboL7.SelectionChanged, cboL6.SelectionChanged, cboL5.SelectionChanged, cboL4.SelectionChanged, cboL3.SelectionChanged, cboL2.SelectionChanged
        If ScatenaSelectionChangedComboBox = True Then
            Dim kk As Integer = sender.tag
            Dim i As Integer

            ' For selected indices 2 to 5 on any layer but the first, this layer copies the
            ' previous layer's txtL value, and every later checked layer's txtL drops by one. For
            ' example, changing layer 3 with layers 4 and 5 checked at 4 and 5 gives layer 3 the
            ' value of layer 2, and layers 4 and 5 become 3 and 4.
            If (CType(sender, ComboBox).SelectedIndex = 2 Or CType(sender, ComboBox).SelectedIndex = 3 Or CType(sender, ComboBox).SelectedIndex = 4 Or CType(sender, ComboBox).SelectedIndex = 5) AndAlso kk <> 1 Then

                LayerGetObject("txtL", kk).text = LayerGetObject("txtL", kk - 1).text

                For i = kk + 1 To 9
                    If CType(LayerGetObject("chkL", i), CheckBox).IsChecked Then
                        LayerGetObject("txtL", i).text = LayerGetObject("txtL", i).text - 1
                    End If

                Next

            End If

            ' Holds the replacement tool code for this layer; it stays empty when the current tool
            ' already suits the chosen cut.
            Dim ss As String = ""

            Try


                ' The current tool is the UtensileCode of aperture kk-1 of the last selected
                ' element, checked against the cut type that GeEnumtCode derives from the combo
                ' item's Tag.
                If IsCorrectTypeOfCut(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(kk - 1).UtensileCode, GeEnumtCode(LayerGetObject("CBOL", kk).selecteditem.tag)) = False Then
                    ss = ToolForTypeOfCut(GeEnumtCode(LayerGetObject("CBOL", kk).selecteditem.tag))
                    ' An empty answer from ToolForTypeOfCut only shows the warning; ss stays
                    ' empty, so the rebuild keeps the aperture's existing tool.
                    If ss = "" Then
                        MsgBox(Lingua.MLingua(76, "This type of cut is not correct with this utensile"))
                    End If
                    ' A "?" answer lets the user pick: SceltaTool is shown modally with the old
                    ' tool, read from the layer image's tooltip, and the cut type, and its
                    ' ChosenCode becomes ss.
                    If ss = "?" Then
                        Dim ChangeTool As New SceltaTool
                        ChangeTool.OldTool = LayerGetObject("IMGL", kk).tooltip
                        ChangeTool.TipoDiTaglio = LayerGetObject("CBOL", kk).selecteditem.tag
                        ChangeTool.ShowDialog()
                        ss = ChangeTool.ChosenCode

                        ' If nothing is chosen in the dialog, the warning is shown and the default
                        ' tool code is used instead.
                        If ss = "" Then
                            MsgBox(Lingua.MLingua(76, "This type of cut is not correct with this utensile"))
                            ss = GetDefautlToolCode()
                        End If
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Sub
            End Try

            ' Any exception in the tool check is reported and the rebuild below is skipped.
            Try
                ' The template position is saved before the rebuild so that a rotated or V000
                ' element can be put back there after redrawing.
                Dim o As New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)
                ReBuildObjectTemplate(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, True, -1, -1, -1, -1, False, Nothing)
                Dim layerList As New List(Of Short)
                layerList = RiempiListaLayer()
                Dim Typelist As New List(Of EnumClass.TypeOfCut)

                Typelist = riempiListaTypeOfCut()
                Dim UtensileCodeList As New List(Of String)
                ' Tool codes are listed in aperture order, so index kk-1 lines up with the changed
                ' layer.
                For ii = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    UtensileCodeList.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(ii).UtensileCode)

                Next
                ' Only a non-empty ss replaces the changed layer's tool; every other aperture
                ' keeps its current code.
                If ss <> "" Then
                    UtensileCodeList(kk - 1) = ss
                End If

                SelectedPassElements(SelectedPassElements.Count - 1).ReBuild(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, layerList, Typelist, UtensileCodeList)

                ' The code after this treats the canvas's last child as the drawing just produced
                ' by Draw.
                SelectedPassElements(SelectedPassElements.Count - 1).Draw(Me.CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    PosizionaUiEl(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), o)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                ' The old drawing, still referenced by selectedElement, is removed and the new
                ' last child becomes the selection, so the old and new drawings do not both stay
                ' on the canvas.
                Me.CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Sub
            End Try
            ' SetZindex is reached only when both try blocks complete, because each catch exits
            ' the handler.
            SetZindex()
        End If
    End Sub

#End Region


#Region "Definizioni settabili da interfaccia"

    ''' <summary>
    ''' Runs when the spin button of the opening width, the opening height or any layer value is
    ''' clicked. For templates other than S999 and S998, a checked cbxSingleProportional makes the
    ''' other opening dimension follow the template's current aspect ratio.
    ''' </summary>
    Private Sub updOpeningW_ButtonClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles updOpeningW.ButtonClick, updOpeningH.ButtonClick, updL1.ButtonClick, updL2.ButtonClick, updL3.ButtonClick, updL4.ButtonClick, updL5.ButtonClick, updL6.ButtonClick, updL7.ButtonClick, updL8.ButtonClick, updL9.ButtonClick
        If SelectedPassElements(0).TemplateCode <> "S999" AndAlso SelectedPassElements(0).TemplateCode <> "S998" Then
            If cbxSingleProportional.IsChecked = True Then
                ' Only a sender whose name contains "W" keeps the width and derives the height;
                ' every other sender, the layer buttons included, derives the width from the
                ' height. For example, a 200 by 100 template gives a ratio of 2, so a new width of
                ' 300 sets the height to 150.
                If sender.name.contains("W") Then
                    Dim RotationType As Double
                    RotationType = (SelectedPassElements(0).ObjTemplate.width / SelectedPassElements(0).ObjTemplate.height)
                    updOpeningH.Text = updOpeningW.Text / RotationType
                Else
                    Dim RotationType As Double
                    RotationType = (SelectedPassElements(0).ObjTemplate.height / SelectedPassElements(0).ObjTemplate.width)
                    updOpeningW.Text = updOpeningH.Text / RotationType
                End If
            End If
        End If
        ' The undo step is recorded before any change, and UNDO stays False until the rebuild and
        ' redraw finish.
        addStepToUndoRedoList(True)
        UNDO = False
        ReBuildObjectTemplate(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
        ' Here the position is read after the template rebuild, and it is reapplied to the new
        ' drawing when the element is rotated or uses V000.
        Dim PosOrigineFine As New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)
        Dim layerList As New List(Of Short)
        layerList = RiempiListaLayer()
        Dim Typelist As New List(Of EnumClass.TypeOfCut)

        Typelist = riempiListaTypeOfCut()
        Dim UtensileCodeList As New List(Of String)
        For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
            UtensileCodeList.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)

        Next
        SelectedPassElements(SelectedPassElements.Count - 1).ReBuild(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, layerList, Typelist, UtensileCodeList)

        SelectedPassElements(SelectedPassElements.Count - 1).Draw(Me.CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
            PosizionaUiEl(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), PosOrigineFine)
            SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
            ' A V000 whose first path holds one figure with one segment has its RotationAngle
            ' reset to 0 after repositioning.
            If SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode = "V000" AndAlso CType(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, V000).PathGeo(0).Figures.Count = 1 AndAlso CType(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, V000).PathGeo(0).Figures(0).Segments.Count = 1 Then
                SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle = 0
            End If
        End If

        Me.CanvasPP.Children.Remove(selectedElement)
        SelectUIElement(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), True)
        AggiornaInterfaccia()
        UpdateRuler()
        AutoSize(False)
        UNDO = True
    End Sub

    ''' <summary>
    ''' Applies the same rebuild as the spin-button handler when Return or Tab is pressed in any of
    ''' these boxes; any other key only reaches the F1 help check.
    ''' </summary>
    Private Sub updOpeningW_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles updOpeningW.KeyDown, updOpeningH.KeyDown, updL1.KeyDown, updL2.KeyDown, updL3.KeyDown, updL4.KeyDown, updL5.KeyDown, updL6.KeyDown, updL7.KeyDown, updL8.KeyDown, updL9.KeyDown
        If e.Key = Key.Return Or e.Key = Key.Tab Then

            ' For a TESTO template, a zero opening width or height stops the handler before any
            ' undo step is recorded.
            If SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.GetType.Name.ToUpper = "TESTO" And (updOpeningW.Text = 0 Or updOpeningH.Text = 0) Then Exit Sub
            addStepToUndoRedoList(True)
            UNDO = False

            ' Uses the same aspect-ratio rule as the spin-button handler, but only after the undo
            ' step is taken.
            If SelectedPassElements(0).TemplateCode <> "S999" AndAlso SelectedPassElements(0).TemplateCode <> "S998" Then
                If cbxSingleProportional.IsChecked = True Then
                    If sender.name.contains("W") Then
                        Dim RotationType As Double
                        RotationType = (SelectedPassElements(0).ObjTemplate.width / SelectedPassElements(0).ObjTemplate.height)
                        updOpeningH.Text = updOpeningW.Text / RotationType
                    Else
                        Dim RotationType As Double
                        RotationType = (SelectedPassElements(0).ObjTemplate.height / SelectedPassElements(0).ObjTemplate.width)
                        updOpeningW.Text = updOpeningH.Text / RotationType
                    End If
                End If
            End If

            ReBuildObjectTemplate(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
            Dim PosOrigineFine As New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)
            Dim layerList As New List(Of Short)
            layerList = RiempiListaLayer()
            Dim Typelist As New List(Of EnumClass.TypeOfCut)
            Typelist = riempiListaTypeOfCut()
            Dim UtensileCodeList As New List(Of String)
            For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                UtensileCodeList.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)

            Next
            SelectedPassElements(SelectedPassElements.Count - 1).ReBuild(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, layerList, Typelist, UtensileCodeList)

            SelectedPassElements(SelectedPassElements.Count - 1).Draw(Me.CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                PosizionaUiEl(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), PosOrigineFine)
                SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                If SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode = "V000" AndAlso CType(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, V000).PathGeo(0).Figures.Count = 1 AndAlso CType(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate, V000).PathGeo(0).Figures(0).Segments.Count = 1 Then
                    SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle = 0
                End If
            End If
            Me.CanvasPP.Children.Remove(selectedElement)
            SelectUIElement(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), True)

            AggiornaInterfaccia()
            UpdateRuler()
            AutoSize(False)
            UNDO = True
            ' Selecting all of the text lets the next typed value replace the one just applied.
            CType(sender, MyTextBox.UserControl1).SelectAll()

            ' Among the handled boxes, only updOpeningH has an uppercase "H" in its name. Tab from
            ' it moves focus to updMatW and marks the key handled, so WPF's own Tab navigation
            ' does not move focus again.
            If sender.name.ToString.Contains("H") And e.Key = Key.Tab Then
                CType(updMatW, UIElement).Focus()
                updMatW.internalFocus()
                e.Handled = True
            End If

        End If
        ' F1 opens help topic 21 regardless of the branch above.
        If e.Key = Key.F1 Then Lingua.OpenHelp(21)
    End Sub

#End Region

End Class
