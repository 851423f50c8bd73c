' Handles the context-menu mirror command and the Home tab's align and center commands for the
' elements selected on the CanvasPP canvas, plus two small UI handlers. Each editing handler first
' records an undo step with addStepToUndoRedoList(True) and holds UNDO at False until its changes
' are done. Target coordinates come from the union bounds of the selection, taken from the top or
' bottom layer according to VSettings.ReferencedLayer, and XVideo, XReal, YReal and YRealTop
' convert values between screen and real units. The align and mirror handlers move elements
' through PosizionaUiEl, then rebuild the selection and refresh the interface. The center handlers
' instead write the new position into the position text boxes and then call a position box's click
' handler.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports pco
Imports pco.CommonTypes
Imports VStudioClass
Imports _0_WPFLibrary
Imports MyTextBox

Partial Class MainWindow

    Inherits System.Windows.Window

#Region "rightClickMenu"

    ''' <summary>
    ''' Flips every selected element about the vertical line through the right edge of the
    ''' selection's screen bounds. The pass elements inside each element then get their real-unit
    ''' aperture geometry and position rebuilt.
    ''' </summary>
    Private Sub cmdMirrO_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdMirrO.Click
        ' mirror per specchio verticale

        addStepToUndoRedoList(True)
        ' UNDO is set False only after the undo step has been recorded, and it goes back to True
        ' as the handler's last step; every editing handler below keeps this order.
        UNDO = False

        Dim m As Double
        Dim mirrAx As Double

        ' mirrAx is converted to screen units to match DrGr(uie).Bounds and Canvas.SetLeft, which
        ' work on the drawn geometry.
        mirrAx = XVideo(MultiSelectBound(False).Right, CanvasPP, VariabiliGlobali.MyPassP.Width)
        m = XVideo((MultiSelectBound(False).Right + MultiSelectBound(False).Left) / 2, CanvasPP, VariabiliGlobali.MyPassP.Width)

        ' Copy of the selection, taken before anything moves, so the same elements can be selected
        ' again after DeselectAll.
        Dim a As New List(Of UIElement)

        For Each uie In selectedElements
            a.Add(uie)
        Next


        For Each uie In selectedElements
            ' m is recomputed for each element as the mirrored position of its right edge, which
            ' becomes its new Left.
            m = mirrAx - (DrGr(uie).Bounds.Right - mirrAx)
            ' Bounds.Right is read into m before this call because the mirror changes Bounds.
            ' Example: with axis 400 and an element whose right edge is 350, the new Left is 450.
            TrasformGeo.Mirror(DrGr(uie), mirrAx, "Orizzontale")

            Canvas.SetLeft(uie, m)

            ' PosizionaUiEl runs once for each matching pass element, in list order, so an element
            ' holding several of them is positioned several times.
            For Each pe In MyPassP.PassElements
                If UiElementContainsPassElement(pe, DrGr(uie)) Then
                    For i As Integer = 0 To pe.Apertures.Count - 1
                        ' Real-unit geometry is rebuilt from the on-screen GeoDrawVideo, scaled by
                        ' the panel's width and height.
                        pe.Apertures(i).GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(pe.Apertures(i).GeoDrawVideo.Geometry, CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height)
                        ' ToUpper makes the match on V000 case-insensitive. For that template, the
                        ' template's path at the same index is also replaced so it matches the
                        ' aperture.
                        If pe.TemplateCode.ToUpper = "V000" Then
                            pe.ObjTemplate.pathgeo(i) = pe.Apertures(i).GeoDraw.Geometry
                        End If
                    Next
                    pe.UpdatePositionAndBounds()
                    ' The flag is toggled rather than set to True, so mirroring twice returns it
                    ' to its starting value.
                    pe.OMirrored = Not pe.OMirrored

                    PosizionaUiEl(uie, pe.Position)
                End If
            Next
        Next

        ' Rebuilding the selection from the saved copy selects the same elements again at their
        ' new places.
        DeselectAll()

        For Each uie In a
            SelectUIElement(uie, False)
        Next

        AggiornaInterfaccia()
        AutoSize(False)

        UNDO = True
    End Sub

    ''' <summary>
    ''' Only F1 calls OpenHelp. e.Handled is never set, so every key still routes normally.
    ''' </summary>
    Private Sub updSpacing_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updSpacing.KeyDown

        ' open help on spacing textbox
        If e.Key = Key.F1 Then
            OpenHelp(7)
        End If
    End Sub

#End Region

#Region "tabHome"


#Region "allinea"

    ''' <summary>
    ''' Aligns the selection on one line: each element's position y becomes the reference value
    ''' minus its own height. With fewer than two elements there is nothing to align against, so no
    ''' undo step is recorded.
    ''' </summary>
    Private Sub cmdAlignTop_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAlignTop.Click

        If selectedElements.Count <= 1 Then Exit Sub

        addStepToUndoRedoList(True)
        UNDO = False

        Dim usc As Double
        Dim usx As Double
        Dim usy As Double

        ' In Top mode the reference is the Bottom of MultiSelectBound. Otherwise it is the Bottom
        ' of the bottom-layer union in real units.
        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

            usc = MultiSelectBound(False).Bottom

        Else
            usc = MultiSelectBottomBoundReal(False).Bottom
        End If

        Dim a As New List(Of UIElement)

        For Each uie In selectedElements
            a.Add(uie)

            If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

                usx = XReal(SingleElementBoundVideo(uie).Left, CanvasPP, VariabiliGlobali.MyPassP.Width)

                ' Format rounds to VSettings.FormatString, and the resulting string is converted
                ' back to Double on assignment. Example: reference 500 and a real height of 120
                ' give 380.
                usy = Format(usc - YRealTop(SingleElementBoundVideo(uie).Height, CanvasPP, VariabiliGlobali.MyPassP.Height), VariabiliGlobali.VSettings.FormatString)
            Else

                ' bp is the bottom-layer union and tp the top-layer union of this element's pass
                ' elements. The position is given in top-layer terms, so the gap between the
                ' layers is folded into the target.
                Dim bp As Rect = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(uie))
                Dim tp As Rect = MultiSelectBoundRealFromList(GetListPassElementInUiElement(uie))

                usx = Format(tp.Left, VariabiliGlobali.VSettings.FormatString)

                ' Example: usc 500, bp.Bottom 210, tp.Bottom 200 and tp.Height 80 give 500 - 10 -
                ' 80 = 410.
                usy = Format(usc - (bp.Bottom - tp.Bottom) - tp.Height, VariabiliGlobali.VSettings.FormatString)

            End If

            PosizionaUiEl(uie, New Point(usx, usy))
        Next

        ' Reselecting, then AggiornaInterfaccia, SetBorder and AutoSize(False) run in this same
        ' order in every align handler.
        DeselectAll()

        For Each uie In a
            SelectUIElement(uie, False)
        Next

        AggiornaInterfaccia()
        SetBorder()
        AutoSize(False)

        UNDO = True

    End Sub

    ''' <summary>
    ''' Right-aligns the selection: each element's position x becomes the shared right edge minus
    ''' its own width. y is rebuilt from the element's current screen bottom, so it stays put.
    ''' </summary>
    Private Sub cmdAlignRight_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAlignRight.Click

        If selectedElements.Count <= 1 Then Exit Sub

        addStepToUndoRedoList(True)
        UNDO = False

        Dim ulx As Double
        Dim usx As Double
        Dim usy As Double

        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

            ulx = MultiSelectBound(False).Right
        Else

            ulx = MultiSelectBottomBoundReal(False).Right
        End If

        Dim a As New List(Of UIElement)

        For Each uie In selectedElements
            a.Add(uie)

            If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

                usx = Format(ulx - XReal(SingleElementBoundVideo(uie).Width, CanvasPP, VariabiliGlobali.MyPassP.Width), VariabiliGlobali.VSettings.FormatString)

                usy = Format(YReal(SingleElementBoundVideo(uie).Bottom, CanvasPP, VariabiliGlobali.MyPassP.Height), VariabiliGlobali.VSettings.FormatString)

            Else

                Dim bp As Rect = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(uie))
                Dim tp As Rect = MultiSelectBoundRealFromList(GetListPassElementInUiElement(uie))

                ' Example: ulx 900, bp.Right 905, tp.Right 900 and tp.Width 150 give 900 - 5 - 150
                ' = 745.
                usx = Format(ulx - (bp.Right - tp.Right) - tp.Width, VariabiliGlobali.VSettings.FormatString)

                usy = Format(tp.Top, VariabiliGlobali.VSettings.FormatString)

            End If

            PosizionaUiEl(uie, New Point(usx, usy))
        Next

        DeselectAll()

        For Each uie In a
            SelectUIElement(uie, False)
        Next

        AggiornaInterfaccia()
        SetBorder()
        AutoSize(False)

        UNDO = True

    End Sub

    ''' <summary>
    ''' Left-aligns on the Left of the chosen layer's real-unit union. Each element keeps its
    ''' current y.
    ''' </summary>
    Private Sub cmdAlignLeft_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAlignLeft.Click

        If selectedElements.Count <= 1 Then Exit Sub

        addStepToUndoRedoList(True)
        UNDO = False

        Dim ulx As Double
        Dim usx As Double
        Dim usy As Double

        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

            ulx = MultiSelectBoundReal(False).Left
        Else

            ulx = MultiSelectBottomBoundReal(False).Left
        End If

        Dim a As New List(Of UIElement)

        For Each uie In selectedElements
            a.Add(uie)
            If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

                usx = Format(ulx, VariabiliGlobali.VSettings.FormatString)

                usy = Format(YReal(SingleElementBoundVideo(uie).Bottom, CanvasPP, VariabiliGlobali.MyPassP.Height), VariabiliGlobali.VSettings.FormatString)
            Else
                Dim bp As Rect = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(uie))
                Dim tp As Rect = MultiSelectBoundRealFromList(GetListPassElementInUiElement(uie))

                ' Subtracting the layer gap offsets the target by it. Example: ulx 100, bp.Left
                ' 130 and tp.Left 120 give 90.
                usx = Format(ulx - (bp.Left - tp.Left), VariabiliGlobali.VSettings.FormatString)

                usy = Format(tp.Top, VariabiliGlobali.VSettings.FormatString)

            End If

            PosizionaUiEl(uie, New Point(usx, usy))
        Next

        DeselectAll()

        For Each uie In a
            SelectUIElement(uie, False)
        Next

        AggiornaInterfaccia()
        SetBorder()
        AutoSize(False)

        UNDO = True

    End Sub

    ''' <summary>
    ''' Sets every element's position y to Rect.Top of the chosen layer's real-unit union, which is
    ''' the union's smallest y. Each element's x is kept.
    ''' </summary>
    Private Sub cmdAlignBot_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAlignBot.Click

        If selectedElements.Count <= 1 Then Exit Sub

        addStepToUndoRedoList(True)
        UNDO = False

        Dim ulc As Double
        Dim usx As Double
        Dim usy As Double

        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

            ulc = MultiSelectBoundReal(False).Top
        Else

            ulc = MultiSelectBottomBoundReal(False).Top
        End If

        Dim a As New List(Of UIElement)

        For Each uie In selectedElements
            a.Add(uie)

            If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

                usx = XReal(SingleElementBoundVideo(uie).Left, CanvasPP, VariabiliGlobali.MyPassP.Width)

                usy = Format(ulc, VariabiliGlobali.VSettings.FormatString)
            Else
                Dim bp As Rect = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(uie))
                Dim tp As Rect = MultiSelectBoundRealFromList(GetListPassElementInUiElement(uie))

                usx = Format(tp.Left, VariabiliGlobali.VSettings.FormatString)

                ' Example: ulc 50, bp.Top 62 and tp.Top 60 give 48.
                usy = Format(ulc - (bp.Top - tp.Top), VariabiliGlobali.VSettings.FormatString)
            End If

            PosizionaUiEl(uie, New Point(usx, usy))
        Next

        DeselectAll()

        For Each uie In a
            SelectUIElement(uie, False)
        Next

        AggiornaInterfaccia()
        SetBorder()
        AutoSize(False)

        UNDO = True

    End Sub

    ''' <summary>
    ''' Centers the selection on the line through the middle of the union. Example: Top 100 and
    ''' Bottom 300 give ulc 200.
    ''' </summary>
    Private Sub cmdAlignO_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAlignO.Click

        If selectedElements.Count <= 1 Then Exit Sub

        addStepToUndoRedoList(True)
        UNDO = False

        Dim ulc As Double
        Dim usx As Double
        Dim usy As Double

        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

            ulc = (MultiSelectBoundReal(False).Bottom - MultiSelectBoundReal(False).Top) / 2 + MultiSelectBoundReal(False).Top
        Else

            ulc = (MultiSelectBottomBoundReal(False).Bottom - MultiSelectBottomBoundReal(False).Top) / 2 + MultiSelectBottomBoundReal(False).Top
        End If

        Dim a As New List(Of UIElement)

        For Each uie In selectedElements
            a.Add(uie)

            If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

                usx = XReal(SingleElementBoundVideo(uie).Left, CanvasPP, VariabiliGlobali.MyPassP.Width)

                ' Half the element's real height is taken off the center line. Example: with ulc
                ' 200, a height of 60 gives y 170.
                usy = Format(ulc - YRealTop(SingleElementBoundVideo(uie).Height, CanvasPP, VariabiliGlobali.MyPassP.Height) / 2, VariabiliGlobali.VSettings.FormatString)
            Else

                Dim bp As Rect = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(uie))
                Dim tp As Rect = MultiSelectBoundRealFromList(GetListPassElementInUiElement(uie))

                usx = Format(tp.Left, VariabiliGlobali.VSettings.FormatString)

                ' In Bottom mode, half of bp.Height is used, after the same layer-gap offset as in
                ' the other align handlers.
                usy = Format(ulc - (bp.Top - tp.Top) - bp.Height / 2, VariabiliGlobali.VSettings.FormatString)
            End If

            PosizionaUiEl(uie, New Point(usx, usy))
        Next

        DeselectAll()

        For Each uie In a
            SelectUIElement(uie, False)
        Next

        AggiornaInterfaccia()
        SetBorder()
        AutoSize(False)

        UNDO = True

    End Sub

    ''' <summary>
    ''' Centers the selection on the vertical line through the middle of the union.
    ''' </summary>
    Private Sub cmdAlignV_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAlignV.Click

        If selectedElements.Count <= 1 Then Exit Sub

        addStepToUndoRedoList(True)
        UNDO = False

        Dim ulc As Double
        Dim usx As Double
        Dim usy As Double

        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

            ulc = MultiSelectBoundReal(False).Left + (MultiSelectBoundReal(False).Right - MultiSelectBoundReal(False).Left) / 2
        Else

            ulc = MultiSelectBottomBoundReal(False).Left + (MultiSelectBottomBoundReal(False).Right - MultiSelectBottomBoundReal(False).Left) / 2
        End If

        Dim a As New List(Of UIElement)

        For Each uie In selectedElements
            a.Add(uie)

            If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

                ' Example: Left 100 and Right 500 give ulc 300, and an element 80 wide gets x 260.
                usx = Format(ulc - XReal(SingleElementBoundVideo(uie).Width, CanvasPP, VariabiliGlobali.MyPassP.Width) / 2, VariabiliGlobali.VSettings.FormatString)

                usy = Format(YReal(SingleElementBoundVideo(uie).Bottom, CanvasPP, VariabiliGlobali.MyPassP.Height), VariabiliGlobali.VSettings.FormatString)
            Else

                Dim bp As Rect = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(uie))
                Dim tp As Rect = MultiSelectBoundRealFromList(GetListPassElementInUiElement(uie))

                ' Bottom mode uses the bottom-layer width bp.Width and the left-edge gap between
                ' the layers.
                usx = Format(ulc - (bp.Left - tp.Left) - bp.Width / 2, VariabiliGlobali.VSettings.FormatString)

                usy = Format(tp.Top, VariabiliGlobali.VSettings.FormatString)
            End If

            PosizionaUiEl(uie, New Point(usx, usy))
        Next

        DeselectAll()

        For Each uie In a
            SelectUIElement(uie, False)
        Next

        AggiornaInterfaccia()
        SetBorder()
        AutoSize(False)

        UNDO = True

    End Sub

#End Region

#Region "center"

    ''' <summary>
    ''' Centers the selection's union box on the panel along both axes. One element is enough, and
    ''' an empty selection does nothing.
    ''' </summary>
    Private Sub cmdCenter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCenter.Click

        If selectedElements.Count = 0 Then Exit Sub

        addStepToUndoRedoList(True)
        UNDO = False

        Dim usx As Double
        Dim usy As Double


        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

            ' Example: panel width 1000 and union width 300 give x 350. The values only go into
            ' the chosen layer's text boxes; no element is moved here.
            usx = (VariabiliGlobali.MyPassP.Width - MultiSelectBoundReal(False).Width) / 2
            usy = (VariabiliGlobali.MyPassP.Height - MultiSelectBoundReal(False).Height) / 2
            updPosX.Text = usx
            updPosY.Text = usy
        Else

            usx = (VariabiliGlobali.MyPassP.Width - MultiSelectBottomBoundReal(False).Width) / 2
            usy = (VariabiliGlobali.MyPassP.Height - MultiSelectBottomBoundReal(False).Height) / 2
            updPosXBottom.Text = usx
            updPosYBottom.Text = usy
        End If

        ' updPosY_ButtonClick is called with Nothing as its event arguments, so it must not depend
        ' on them.
        updPosY_ButtonClick(Me, Nothing)

        SetBorder()
        AutoSize(False)

        UNDO = True

    End Sub

    ''' <summary>
    ''' Writes the same centered x into both the X and U boxes of the chosen layer, then hands off
    ''' to updPosU_ButtonClick.
    ''' </summary>
    Private Sub cmdCentertlr_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCentertlr.Click

        If selectedElements.Count = 0 Then Exit Sub

        addStepToUndoRedoList(True)
        UNDO = False

        Dim usx As Double

        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

            usx = (VariabiliGlobali.MyPassP.Width - MultiSelectBoundReal(False).Width) / 2
            updPosX.Text = usx
            updPosU.Text = usx

        Else

            usx = (VariabiliGlobali.MyPassP.Width - MultiSelectBottomBoundReal(False).Width) / 2
            updPosXBottom.Text = usx
            updPosUBottom.Text = usx

        End If

        updPosU_ButtonClick(Me, Nothing)

        SetBorder()
        AutoSize(False)

        UNDO = True

    End Sub

    ''' <summary>
    ''' Centers only vertically: the new y goes into the chosen layer's Y box, and the X box keeps
    ''' its value.
    ''' </summary>
    Private Sub cmdCenterO_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCenterO.Click

        If selectedElements.Count = 0 Then Exit Sub

        addStepToUndoRedoList(True)
        UNDO = False

        Dim usy As Double

        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

            usy = (VariabiliGlobali.MyPassP.Height - MultiSelectBoundReal(False).Height) / 2
            updPosY.Text = usy
        Else

            usy = (VariabiliGlobali.MyPassP.Height - MultiSelectBottomBoundReal(False).Height) / 2
            updPosYBottom.Text = usy
        End If

        updPosY_ButtonClick(Me, Nothing)

        SetBorder()
        AutoSize(False)

        UNDO = True

    End Sub

    ''' <summary>
    ''' Centers only horizontally, writing just the chosen layer's X box before calling
    ''' updPosY_ButtonClick.
    ''' </summary>
    Private Sub cmdCenterV_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCenterV.Click

        If selectedElements.Count = 0 Then Exit Sub

        addStepToUndoRedoList(True)
        UNDO = False

        Dim usx As Double

        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then

            usx = (VariabiliGlobali.MyPassP.Width - MultiSelectBoundReal(False).Width) / 2
            updPosX.Text = usx
        Else

            usx = (VariabiliGlobali.MyPassP.Width - MultiSelectBottomBoundReal(False).Width) / 2
            updPosXBottom.Text = usx
        End If

        updPosY_ButtonClick(Me, Nothing)

        SetBorder()
        AutoSize(False)

        UNDO = True

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Shared by both size combo boxes. sender is typed Object, so SelectedIndex and Text are
    ''' reached by late binding.
    ''' </summary>
    Private Sub ComboBox1_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs) Handles cboDefOpenSizes.DropDownClosed, cboDefMatSize.DropDownClosed
        ' Clearing the selection after every close lets the same entry be picked again, since WPF
        ' raises SelectionChanged only when the selected item changes. The caption is then written
        ' back as the text.
        sender.selectedindex = -1

        sender.text = "Standard Sizes"
    End Sub


End Class
