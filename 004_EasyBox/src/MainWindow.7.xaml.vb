' Keeps the pass layout on CanvasPP in step with its PassElement model and drives the tool and
' zoom controls. AutoSize measures the current selection plus the margins typed by the user and
' shows the resulting mat size. It then moves both the drawn Image children and the model elements
' so the selection starts at the margins, and selects the same elements again. The layer tool
' buttons open a tool chooser and write the chosen code to the layer icon, to the selected
' elements and to the global default for that layer's cut type. Zoom scales the canvas through a
' LayoutTransform, hiding the rulers and removing bevel effects while zoomed and restoring them at
' 100%.
Imports System.Data.OleDb
Imports System.Xml
Imports System.IO
Imports System.Printing
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports VStudioClass.VariabiliGlobali


Partial Public Class MainWindow
    Inherits System.Windows.Window

    'find the last element selected

    Private Sub AutoSize(Optional ByVal Force As Boolean = False)
        ' Resizes the mat around the selection and moves everything so the selection sits at the
        ' margins; without Force it returns early when the computed size already equals the pass
        ' size.
        SetZindex()
        Dim pippo As Boolean
        Dim ptilu As Point
        Dim ptild As Point
        Dim ptiru As Point
        Dim ptird As Point
        Dim eatt As Integer
        ' With no pass or no elements there is nothing to measure, so the method returns before
        ' touching the canvas.
        If (MyPassP Is Nothing) OrElse (MyPassP.PassElements.Count = 0) Then Exit Sub
        pippo = False
        eatt = 3
        ' A margin box whose text is not numeric counts as zero, so "abc" in the top box gives a
        ' top margin of 0.
        Dim Ttopm As Double = IIf(IsNumeric(updTopB.Text), updTopB.Text, 0)
        Dim Tbotm As Double = IIf(IsNumeric(updBottomB.Text), updBottomB.Text, 0)
        Dim Tlftem As Double = IIf(IsNumeric(updLeftB.Text), updLeftB.Text, 0)
        Dim Trgtm As Double = IIf(IsNumeric(updRightB.Text), updRightB.Text, 0)
        Dim rec As New Rect
        rec = MultiSelectBoundReal(True)

        ' Mat size is the selection size plus both margins: a selection 100 wide with left 10 and
        ' right 15 gives 125, formatted with VSettings.FormatString.
        lblMatWValue.Content = Format(rec.Width + Tlftem + Trgtm, VSettings.FormatString)
        lblMatHValue.Content = Format(rec.Height + Ttopm + Tbotm, VSettings.FormatString)

        ' The check uses the formatted label text, so a size change smaller than the format's
        ' rounding counts as no change unless Force is set.
        If (MyPassP.Width = lblMatWValue.Content) And (MyPassP.Height = lblMatHValue.Content) And (Force) = False Then Exit Sub
        ' The selection is copied because DeselectAll below clears it, and the copy is what drives
        ' the reselection afterwards.
        Dim selectionCopy As New List(Of PassElement)
        For Each Ele As PassElement In SelectedPassElements
            selectionCopy.Add(Ele)
        Next
        ' Real-unit shift that puts the selection's left edge on the left margin: rec.Left 40 with
        ' margin 10 gives 30, and each element moves by -30. Y uses the bottom margin value in the
        ' same way.
        Dim shiftX As Double = rec.Left - Tlftem
        Dim shiftY As Double = rec.Top - Tbotm
        ' Canvas size is recomputed before the screen offsets below, which are computed from
        ' CanvasPP and the pass size.
        CalcolaCanvasSize()

        Dim varoff As Double
        ' Screen-space horizontal distance from the selection's current left edge to where the
        ' left margin maps on the canvas; images move left by this amount.
        varoff = MultiSelectBoundVideo(True).Left - XVideo(Tlftem, CanvasPP, MyPassP.Width)

        Dim varofft As Double

        ' Screen-space vertical distance from the selection's bottom edge to the screen position
        ' of height minus the bottom margin; it is added to each image's Top.
        varofft = YVideoTop(MyPassP.Height - Tbotm, CanvasPP, MyPassP.Height) - MultiSelectBoundVideo(True).Bottom
        For Each obj As UIElement In CanvasPP.Children
            If TypeOf obj Is Image Then
                Canvas.SetLeft(obj, Canvas.GetLeft(obj) - varoff)
                Canvas.SetTop(obj, Canvas.GetTop(obj) + varofft)

                ' The geometry inside each image is moved by the same screen offset. The cast
                ' chain expects Image, then DrawingImage, then DrawingGroup, then a first child
                ' DrawingGroup whose first child is a GeometryDrawing; any other shape throws
                ' here.
                AddValToPoint(CType(CType(CType(CType(CType(obj, Image).Source, DrawingImage).Drawing, DrawingGroup).Children(0), DrawingGroup).Children(0), GeometryDrawing).Geometry, -varoff, varofft)

            End If
        Next
        ' The model is moved in real units, then each element's position, bounds and template
        ' geometry are rebuilt from the new coordinates.
        For Each Ele As PassElement In MyPassP.PassElements
            Ele.Shift(-shiftX, -shiftY)
            Ele.UpdatePositionAndBounds()
            Ele.UpdateTemplateGeometry()
        Next

        DeselectAll()
        ' Each copied element is matched to the images whose drawing group contains it; the
        ' Contains check stops an image holding several copied elements from being selected twice.
        For Each ele As PassElement In selectionCopy
            For Each obj As UIElement In CanvasPP.Children
                If TypeOf obj Is Image Then
                    Dim Dr As DrawingGroup = DrGr(obj)

                    If (UiElementContainsPassElement(ele, Dr) And Not selectedElements.Contains(obj)) Then
                        SelectUIElement(obj, False, False)
                    End If
                End If
            Next
        Next
        AggiornaStatusBar()
        AggiornaInterfaccia()

        SetBorder()
        Try

            ' The rulers mark the drawing bounds of the primary selected image; when
            ' selectedElement is not an Image or is Nothing, the exception is swallowed and the
            ' rulers stay as they were.
            TopRuler.MarkPosition(DirectCast(DirectCast(selectedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing.Bounds.TopLeft.X)
            BottomRuler.MarkPosition(DirectCast(DirectCast(selectedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing.Bounds.BottomRight.X)
            leftRuler.MarkPosition(DirectCast(DirectCast(selectedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing.Bounds.TopLeft.Y)
            RightRuler.MarkPosition(DirectCast(DirectCast(selectedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing.Bounds.BottomRight.Y)
        Catch ex As Exception

        End Try
        SetZindex()
        If pippo Then

            Dim varxI As Double
            If rec.Left < Tlftem Then
                varxI = Tlftem - rec.Left
            ElseIf rec.Left > Tlftem Then
                varxI = (rec.Left - Tlftem) * -1
            Else
                varxI = 0
            End If

            Dim varyI As Double
            If rec.Top < Tbotm Then
                varyI = Tbotm - rec.Top
            ElseIf rec.Top > Tbotm Then
                varyI = (rec.Top - Tbotm) * -1
            Else
                varyI = 0
            End If
            Dim ptilum As New Point(XVideo(ptilu.X + varxI, CanvasPP, MyPassP.Width), YVideo(ptilu.Y + varyI, CanvasPP, MyPassP.Height))
            Dim ptirum As New Point(XVideo(ptiru.X + varxI, CanvasPP, MyPassP.Width), YVideo(ptiru.Y + varyI, CanvasPP, MyPassP.Height))
            Dim ptilm As New Point(XVideo(ptild.X + varxI, CanvasPP, MyPassP.Width), YVideo(ptild.Y + varyI, CanvasPP, MyPassP.Height))
            Dim ptirm As Point
            If eatt = 4 Then
                ptirm = New Point(XVideo(ptird.X + varxI, CanvasPP, MyPassP.Width), YVideo(ptird.Y + varyI, CanvasPP, MyPassP.Height))
            Else
                ptirm = New Point(XVideo(ptild.X + varxI, CanvasPP, MyPassP.Width), YVideo(ptilu.Y + varyI, CanvasPP, MyPassP.Height))
            End If


            Dim pathGeo As New PathGeometry()
            Dim figura As New PathFigure()
            Dim lSegment As LineSegment

            Dim drGroup As New DrawingGroup
            Dim vRect As Double = ptirum.X - ptilum.X
            Dim hRect As Double = ptirm.Y - ptilm.Y

            If eatt = 3 Then
                figura.StartPoint = New Point(0, hRect)
                lSegment = New LineSegment(New Point(vRect, hRect), True)
                figura.Segments.Add(lSegment)
                pathGeo.Figures.Add(figura)
                figura = New PathFigure()
                figura.StartPoint = New Point(vRect / 2, hRect)
                lSegment = New LineSegment(New Point(vRect / 2, 0), True)
                figura.Segments.Add(lSegment)
                pathGeo.Figures.Add(figura)
            Else
                figura.StartPoint = New Point(0, hRect / 2)
                lSegment = New LineSegment(New Point(vRect, hRect / 2), True)
                figura.Segments.Add(lSegment)
                pathGeo.Figures.Add(figura)
                figura = New PathFigure()
                figura.StartPoint = New Point(vRect / 2, hRect)
                lSegment = New LineSegment(New Point(vRect / 2, 0), True)
                figura.Segments.Add(lSegment)
                pathGeo.Figures.Add(figura)
            End If

            Dim DrawingPath As New System.Windows.Shapes.Path()
            DrawingPath.Stroke = New SolidColorBrush(Colors.Yellow)
            DrawingPath.Fill = New SolidColorBrush(Colors.Transparent)
            DrawingPath.Data = pathGeo
            CanvasPP.Children.Add(DrawingPath)

            Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), ptilum.X)
            Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), ptilm.Y)
            Canvas.SetZIndex(CanvasPP.Children(CanvasPP.Children.Count - 1), 1000)
        End If

    End Sub

    ''' <summary>
    ''' The layer number comes from the last character of the button name: cmdL1 gives "1", which
    ''' picks IMGL1 and CBOL1.
    ''' </summary>
    Private Sub cmdL1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdL1.Click
        ' An undo step is recorded before any change, and UNDO stays False until the handler ends;
        ' both exit paths set it back to True.
        addStepToUndoRedoList(True)
        UNDO = False
        Dim sdt As New SceltaTool
        sdt.OldTool = LayerGetObject("IMGL", Right(sender.name, 1)).tooltip
        sdt.TipoDiTaglio = LayerGetObject("CBOL", Right(sender.name, 1)).text
        ' A layer with no cut type selected opens no dialog.
        If sdt.TipoDiTaglio = "" Then
            UNDO = True
            Exit Sub
        End If

        sdt.ShowDialog()
        ' An empty ChosenCode means the dialog closed without a choice, so nothing is changed.
        If sdt.ChosenCode <> "" Then

            LayerGetObject("IMGL", Right(sender.name, 1)).source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(sdt.ChosenCode) & ".ico", UriKind.Relative))
            ' The tooltip becomes "code - description", with any leading copy of "code - " removed
            ' from the description first, so code T1 with description "T1 - Knife" still gives "T1
            ' - Knife".
            LayerGetObject("IMGL", Right(sender.name, 1)).tooltip = sdt.ChosenCode & " - " & sdt.Description.Replace(sdt.ChosenCode & " - ", "").Trim
            Me.lblToolCode.Content = sdt.ChosenCode.ToUpper
            GetToolIconName(sdt.ChosenCode)
            For Each AP As PassElement In SelectedPassElements
                ' Only the first aperture of each selected element receives the new tool.
                AP.Apertures(0).UtensileCode = sdt.ChosenCode
            Next
            ' The chosen code also becomes the global default tool for the layer's cut type; a cut
            ' type not listed here leaves the settings unchanged.
            Select Case GeEnumtCode(sdt.TipoDiTaglio)
                Case VStudioClass.EnumClass.TypeOfCut.BevelCut
                    VariabiliGlobali.EBSetting.BevelCutTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.Creasing
                    VariabiliGlobali.EBSetting.CreasingTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.Debossing
                    VariabiliGlobali.EBSetting.DebossingTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.Decor
                    VariabiliGlobali.EBSetting.DecorTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.Drop
                    VariabiliGlobali.EBSetting.DropTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.HalfCut
                    VariabiliGlobali.EBSetting.HalfCutTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.InnerCut
                    VariabiliGlobali.EBSetting.InnerCutTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.KissCut
                    VariabiliGlobali.EBSetting.KissCutTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.NormalCut
                    VariabiliGlobali.EBSetting.CutTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.OscillatingCut
                    VariabiliGlobali.EBSetting.OscillatingCutTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.PerforatingCut
                    VariabiliGlobali.EBSetting.PerforatingCutTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.ReverseCut
                    VariabiliGlobali.EBSetting.ReverseCutTool = sdt.ChosenCode
                Case VStudioClass.EnumClass.TypeOfCut.VCut
                    VariabiliGlobali.EBSetting.VCutTool = sdt.ChosenCode
            End Select
        End If


        UNDO = True
        Exit Sub

    End Sub
    Private Function IsCorrectTypeOfCut(ByVal ToolCode As String, ByVal TipoTaglio As VStudioClass.EnumClass.TypeOfCut) As Boolean
        ' Only the text before the first "-" is compared, so "T12-A" is looked up as "T12"; the
        ' first tool with that code decides the result, and an unknown code gives False.
        ToolCode = ToolCode.Split("-")(0)
        For Each t As VStudioClass.Tools In ListaTool
            If t.ToolCode = ToolCode Then

                If VStudioClass.Utility.CanCut(t, TipoTaglio) Then Return True
                Return False
            End If
        Next

        Return False
    End Function
    Private Sub LoadDetTool()
        ListaDetTool.Clear()
        ListaDetTool = VStudioClass.ToolsDetail.LoadToolsDetails(PathSettings & "\settings\toolsdetail.xml")
    End Sub


    Private Sub sldZoom_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sldZoom.ValueChanged
        Try

            ' A value of 1 (100%) restores the rulers and bevel effects and removes the transform;
            ' any other value hides the rulers, strips the bevels and scales the canvas by the
            ' slider value. Errors in either branch are swallowed.
            If sender.value = 1 Then
                pos = False
                Zooming = False
                BottomRuler.Visibility = Windows.Visibility.Visible
                TopRuler.Visibility = Windows.Visibility.Visible
                leftRuler.Visibility = Windows.Visibility.Visible
                RightRuler.Visibility = Windows.Visibility.Visible
                setBevel(True)
                CanvasPP.LayoutTransform = Nothing
            Else
                Zooming = True
                BottomRuler.Visibility = Windows.Visibility.Hidden
                TopRuler.Visibility = Windows.Visibility.Hidden
                leftRuler.Visibility = Windows.Visibility.Hidden
                RightRuler.Visibility = Windows.Visibility.Hidden
                setBevel(False)
                Dim trasf As ScaleTransform
                trasf = New ScaleTransform(sender.value, sender.value)
                CanvasPP.LayoutTransform = trasf
                ' The mouse position is taken as a percentage of the viewport and the view scrolls
                ' to the same percentage of the scrollable extent: a mouse at 300 of a 600-wide
                ' viewport scrolls to half the scrollable width.
                PercentX = Mouse.GetPosition(ScrollView).X / ScrollView.ViewportWidth * 100
                PercentY = Mouse.GetPosition(ScrollView).Y / ScrollView.ViewportHeight * 100
                ScrollView.ScrollToVerticalOffset(ScrollView.ScrollableHeight * PercentY / 100)
                ScrollView.ScrollToHorizontalOffset(ScrollView.ScrollableWidth * PercentX / 100)
            End If

            sldZoom.ToolTip = Format(sldZoom.Value * 100, "0") & " %"


        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdZoomM_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdZoomM.Click

        ' Changing Value raises ValueChanged, so the zoom handler above applies the new scale; the
        ' slider keeps the value within its own minimum and maximum.
        sldZoom.Value -= 0.1

        sldZoom.ToolTip = Format(sldZoom.Value * 100, "0") & " %"
    End Sub

    Private Sub cmdZoomP_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdZoomP.Click

        ' A step of 0.1 adds 10% of zoom per click.
        sldZoom.Value += 0.1

        sldZoom.ToolTip = Format(sldZoom.Value * 100, "0") & " %"
    End Sub

    ''' <summary>
    ''' Each Image gets an outer bevel. Drawing groups with opacity 0.99 act as a marker: the
    ''' children of a marked group get an inner bevel, and for unmarked groups the search continues
    ''' through setBevelRec. When enabling, existing effects are kept rather than replaced.
    ''' </summary>
    Private Sub setBevel(setBevel As Boolean)
        For Each obj As UIElement In CanvasPP.Children
            If TypeOf obj Is Image Then
                If setBevel Then
                    If obj.BitmapEffect Is Nothing Then
                        obj.BitmapEffect = Bevel(0, 250, 0, 0)
                    End If
                Else
                    obj.BitmapEffect = Nothing
                End If
                If DrGr(obj).Opacity = 0.99 Then
                    For Each dg As DrawingGroup In DrGr(obj).Children
                        If setBevel Then
                            If dg.BitmapEffect Is Nothing Then
                                dg.BitmapEffect = Bevel(1.2, 250, 0.12, 0.5)
                            End If
                        Else
                            dg.BitmapEffect = Nothing
                        End If
                    Next
                Else
                    setBevelRec(DrGr(obj), setBevel)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Walks down nested groups until it reaches one marked with opacity 0.99, skipping other
    ''' drawings. Every child of that group must be a DrawingGroup, or the For Each cast throws.
    ''' </summary>
    Private Sub setBevelRec(el As DrawingGroup, setBevel As Boolean)
        If el.Opacity = 0.99 Then

            For Each dg As DrawingGroup In el.Children
                If setBevel Then
                    If dg.BitmapEffect Is Nothing Then
                        dg.BitmapEffect = Bevel(1.2, 250, 0.12, 0.5)
                    End If
                Else
                    dg.BitmapEffect = Nothing
                    dg.BitmapEffect = Nothing
                    dg.BitmapEffect = Nothing
                End If
            Next
        Else
            ' Drawings that are not groups cannot hold a marked group and are skipped.
            For Each dg As Drawing In el.Children
                If TypeOf dg Is DrawingGroup Then
                    setBevelRec(DirectCast(dg, DrawingGroup), setBevel)
                End If
            Next
        End If

    End Sub

    Private Sub cmdZoom_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdZoom.Click
        ' Resetting to 1 runs the 100% branch of the zoom handler, which restores the rulers and
        ' bevels.
        sldZoom.Value = 1

    End Sub

    Private Function GetToolByCode(ByVal ToolCode As String) As VStudioClass.Tools
        For Each t As VStudioClass.Tools In VariabiliGlobali.ListaTool
            ' The input is reduced with ToolCodeBase before comparing; the first matching tool is
            ' returned, and Nothing when none matches.
            If t.ToolCode = ToolCodeBase(ToolCode) Then Return t
        Next
        Return Nothing
    End Function

    Private Sub txtL1_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Selecting all text on focus lets typing replace the whole value.
        CType(sender, TextBox).SelectAll()
    End Sub

End Class
