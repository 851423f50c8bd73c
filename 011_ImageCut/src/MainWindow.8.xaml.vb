' Handles the main window's figure canvas: re-anchoring the figures and guide lines, choosing a
' layer's tool, checking a tool against a cut type, reloading tool details, and zooming with bevel
' effects. AutoSize works on the Image children of CanvasPP together with MyPassP and the current
' selection. It recalculates the canvas, shifts every figure, and then rebuilds the selection and
' the rulers, in that order. Zoom at value 1 shows the rulers and restores the bevels. Any other
' zoom value hides the rulers, strips the bevels and scales CanvasPP. setBevel and setBevelRec
' walk each figure's DrawingGroup tree.
Imports System.Linq
Imports System.Printing
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports VStudioWDLL
Imports VStudioClass
Imports ImageCut.WPFDemo
Imports System.Windows.Shapes
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Automation

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Does nothing unless Forced is True, and returns after SetZindex when MyPassP has no
    ''' elements.
    ''' </summary>
    Private Sub AutoSize(Optional ByVal Forced As Boolean = False) 'Funzioni che cambia la dimensione delle figure (non crea elementi)

        If Forced = True Then

            SetZindex()

            If MyPassP.PassElements.Count <> 0 Then 'Devo vedere se ci sono figure, altrimenti return niente


                Dim Invertito As Boolean = False
                Dim Pt1, Pt2, Pt3, Pt4 As New Point

                Dim recEL As Rect
                ' Value 3 makes the guide-line block below take the column layout and builds its
                ' fourth point from Pt3.X and Pt1.Y.
                Dim tipoTg As Integer = 3 'Colonna o orizonale

                'Ritorno della dimensione del Canvas degli elementi
                Dim Top, Left, bottom, right As Double

                recEL = New Rect()

                ' Real-unit bounding box of the figures. The labels below add the margins to its
                ' width and height, and those margins stay 0 because nothing assigns them.
                recEL = MultiSelectBoundReal(True)

                lblMatWValue.Content = Format(recEL.Width + Left + right, VSettings.FormatString)
                lblMatHValue.Content = Format(recEL.Height + Top + bottom, VSettings.FormatString)

                Dim AxLinea As String

                'Aggiornamento delle linee guide ------------------------------

                ListOfGuideLines.Clear()

                ' Rebuilds ListOfGuideLines from the Line children. A tag keeps its first 13
                ' characters, and the rest is converted from screen to real units. A tag
                ' containing "T" or "B" is read as horizontal and converted with YReal; any other
                ' tag is read as vertical and converted with XReal. A tag shorter than 13
                ' characters makes Substring throw.
                For Each item In CanvasPP.Children

                    If (TypeOf item Is Line) Then

                        If item.tag IsNot Nothing Then

                            If item.tag.ToString.Contains("T") Or item.tag.ToString.Contains("B") Then
                                'Orizontale

                                AxLinea = item.tag.ToString.Substring(0, 13) & YReal(item.tag.ToString.Substring(13), CanvasPP, MyPassP.Height)

                            Else
                                'Verticale
                                AxLinea = item.tag.ToString.Substring(0, 13) & XReal(item.tag.ToString.Substring(13), CanvasPP, MyPassP.Width)

                            End If

                            ListOfGuideLines.Add(AxLinea)


                        End If

                    End If

                Next


                ' Copies the selected elements before the selection is changed, so DeselectAll
                ' below does not lose which elements to reselect.
                Dim Elements As New List(Of PassElement)


                'Salvo in una list temp tutti gli Elementi che sono selezionati
                For Each el In SelectedPassElements

                    Elements.Add(el)

                Next

                'inizio il ricalcolo della dimensione del Canvas
                CalcolaCanvasSize()



                Dim OffSet As New Point

                ' Moves each figure so the bounding box's left edge lands on Left and its top on
                ' Top. The three branches all give dgx + (Left - recEL.Left). For example, with
                ' recEL.Left = 5 and Left = 0, OffSet.X = dgx - 5.
                For Each el As UIElement In CanvasPP.Children

                    If TypeOf el Is Image Then

                        Dim dg As New DrawingGroup
                        ' The stroke thickness is zeroed on a clone, so the displayed drawing
                        ' keeps its pen while its Bounds are read.
                        dg = FunzioniGrafiche.DrGr(el).Clone
                        PenThick(dg, 0)
                        Dim dgx As Double = XReal(dg.Bounds.Left, CanvasPP, MyPassP.Width)
                        Dim dgy As Double = YReal(dg.Bounds.Bottom, CanvasPP, MyPassP.Height)

                        If recEL.Left < Left Then
                            OffSet.X = dgx + (Left - recEL.Left)
                        ElseIf recEL.Left > Left Then
                            OffSet.X = dgx - (recEL.Left - Left)
                        Else
                            OffSet.X = dgx
                        End If

                        If recEL.Top < Top Then
                            OffSet.Y = dgy + (Top - recEL.Top)
                        ElseIf recEL.Top > Top Then
                            OffSet.Y = dgy - (recEL.Top - Top)
                        Else
                            OffSet.Y = dgy
                        End If

                        PosizionaUiEl(el, OffSet)

                    End If

                Next

                DeselectAll()


                ' Reselects each Image whose drawing contains one of the saved elements. The
                ' selectedElements check stops an image matching several saved elements from being
                ' selected twice.
                For Each el As PassElement In Elements

                    For Each element As UIElement In CanvasPP.Children

                        If TypeOf element Is Image Then

                            If UiElementContainsPassElement(el, FunzioniGrafiche.DrGr(element)) And Not selectedElements.Contains(element) Then

                                SelectUIElement(element, False, False)

                            End If

                        End If

                    Next

                Next

                AggiornaStatusBar()

                AggiornaInterfaccia()

                SetBorder()
                ' The ruler marks are set only when selectedElement is an Image. With nothing
                ' selected, the marks are left as they are.
                If TypeOf selectedElement Is Image Then
                    TopRuler.MarkPosition(CType(DirectCast(selectedElement, Image).Source, DrawingImage).Drawing.Bounds.TopLeft.X)
                    BottomRuler.MarkPosition(CType(DirectCast(selectedElement, Image).Source, DrawingImage).Drawing.Bounds.BottomRight.X)
                    leftRuler.MarkPosition(CType(DirectCast(selectedElement, Image).Source, DrawingImage).Drawing.Bounds.TopLeft.Y)
                    RightRuler.MarkPosition(CType(DirectCast(selectedElement, Image).Source, DrawingImage).Drawing.Bounds.BottomRight.Y)
                End If


                SetZindex()

                'Disegno la linea di orizontalità o verticalità lungo tutta la figura
                If Invertito = True Then

                    Dim dx As Double

                    ' Uses the same shift as the figure loop, so the guide drawing stays aligned
                    ' with the moved figures.
                    If recEL.Left < Left Then  'lT=left,Top
                        dx = Left - recEL.Left
                    ElseIf recEL.Left > Left Then   'lT=left,Top
                        dx = -(recEL.Left - Left)
                    Else
                        dx = 0
                    End If

                    Dim dy As Double

                    If recEL.Top < Top Then  'lT=left,Top
                        dy = Top - recEL.Top
                    ElseIf recEL.Top > Top Then   'lT=left,Top
                        dy = -(recEL.Top - Top)
                    Else
                        dy = 0
                    End If

                    Dim VPt1 As New Point(XVideo(Pt1.X + dx, CanvasPP, MyPassP.Width), YVideo(Pt1.Y + dy, CanvasPP, MyPassP.Height))
                    Dim VPt2 As New Point(XVideo(Pt2.X + dx, CanvasPP, MyPassP.Width), YVideo(Pt2.Y + dy, CanvasPP, MyPassP.Height))
                    Dim VPt3 As New Point(XVideo(Pt3.X + dx, CanvasPP, MyPassP.Width), YVideo(Pt3.Y + dy, CanvasPP, MyPassP.Height))
                    Dim VPt4 As Point

                    If tipoTg = 4 Then

                        VPt4 = New Point(XVideo(Pt4.X + dx, CanvasPP, MyPassP.Width), YVideo(Pt4.Y + dy, CanvasPP, MyPassP.Height))

                    Else

                        VPt4 = New Point(XVideo(Pt3.X + dx, CanvasPP, MyPassP.Width), YVideo(Pt1.Y + dy, CanvasPP, MyPassP.Height))

                    End If


                    Dim FIGRIF As Double
                    Dim FICONF1 As Double

                    ' FIGRIF is the on-screen width from VPt1 to VPt2, and FICONF1 is the height
                    ' from VPt3 to VPt4.
                    FIGRIF = VPt2.X - VPt1.X 'width
                    FICONF1 = VPt4.Y - VPt3.Y 'Height

                    Dim pthg As New PathGeometry

                    Dim fg As New PathFigure

                    Dim drgrcon As New DrawingGroup

                    ' For a column, the horizontal line runs along the bottom at y = FICONF1.
                    ' Otherwise it runs through the middle. Both layouts add a vertical line at
                    ' mid-width. For example, width 100 and height 40 give (0,40)-(100,40) and
                    ' (50,40)-(50,0) for a column.
                    If tipoTg = 3 Then 'Colonna
                        'orizontale
                        fg.StartPoint = New Point(0, FICONF1)
                        fg.Segments.Add(New LineSegment(New Point(FIGRIF, FICONF1), True))
                        pthg.Figures.Add(fg)

                        'Verticale
                        fg = New PathFigure
                        fg.StartPoint = New Point(FIGRIF / 2, FICONF1)
                        fg.Segments.Add(New LineSegment(New Point(FIGRIF / 2, 0), True))

                        pthg.Figures.Add(fg)

                    Else


                        fg.StartPoint = New Point(0, FICONF1 / 2)

                        fg.Segments.Add(New LineSegment(New Point(FIGRIF, FICONF1 / 2), True))

                        pthg.Figures.Add(fg)


                        fg = New PathFigure


                        fg.StartPoint = New Point(FIGRIF / 2, FICONF1)

                        fg.Segments.Add(New LineSegment(New Point(FIGRIF / 2, 0), True))

                        pthg.Figures.Add(fg)

                    End If

                    Dim pth As New Path

                    pth.Stroke = New SolidColorBrush(Colors.Yellow)

                    pth.Fill = New SolidColorBrush(Colors.Transparent)

                    pth.Data = pthg

                    CanvasPP.Children.Add(pth)
                    ' The path was just appended, so the last child is the path itself. It is
                    ' placed at the figure's screen origin and given Z-index 1000 to sit above the
                    ' figures.
                    Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), VPt1.X)
                    Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), VPt3.Y)
                    Panel.SetZIndex(CanvasPP.Children(CanvasPP.Children.Count - 1), 1000)

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Records an undo step first and keeps UNDO False while the layer's tool changes, then sets it
    ''' back to True on every path out. The layer is picked by the last character of the sender's
    ''' name, so "cmdL1" addresses IMGL1 and CBOL1.
    ''' </summary>
    Private Sub cmdL1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdL1.Click

        addStepToUndoRedoList(True)
        UNDO = False

        Dim sceltt As New SceltaTool

        sceltt.OldTool = LayerGetObject("IMGL", Right(sender.name, 1)).tooltip

        sceltt.TipoDiTaglio = LayerGetObject("CBOL", Right(sender.name, 1)).text

        ' The tool dialog opens only when the layer has a cut type. A blank ChosenCode after the
        ' dialog means nothing is changed.
        If sceltt.TipoDiTaglio <> "" Then
            sceltt.ShowDialog()

            If sceltt.ChosenCode <> "" Then

                LayerGetObject("IMGL", Right(sender.name, 1)).source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(sceltt.ChosenCode) & ".ico", UriKind.Relative))
                ' Strips a leading "code - " from the description before prepending it again. For
                ' example, code "T1" with description "T1 - Blade" gives "T1 - Blade" rather than
                ' "T1 - T1 - Blade".
                LayerGetObject("IMGL", Right(sender.name, 1)).tooltip = sceltt.ChosenCode & " - " & sceltt.Description.Replace(sceltt.ChosenCode & " - ", "").Trim
                lblToolCode.Content = sceltt.ChosenCode.ToUpper

                Dim ImageName As String = FunzioniGeneriche.GetToolIconName(sceltt.ChosenCode)

                For Each pe In SelectedPassElements
                    ' Requires every selected element to have at least one aperture; only the
                    ' first aperture gets the new tool.
                    pe.Apertures(0).UtensileCode = sceltt.ChosenCode
                Next
                ' Stores the chosen code as the default tool for the layer's cut type. A cut type
                ' with no Case here leaves ICSetting unchanged.
                Select Case FunzioniGeneriche.GeEnumtCode(sceltt.TipoDiTaglio)
                    Case EnumClass.TypeOfCut.BevelCut
                        ICSetting.BevelCutTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.Creasing
                        ICSetting.CreasingTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.Debossing
                        ICSetting.DebossingTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.Decor
                        ICSetting.DecorTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.Drop
                        ICSetting.DropTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.HalfCut
                        ICSetting.HalfCutTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.InnerCut
                        ICSetting.InnerCutTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.Kisscut
                        ICSetting.KissCutTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.Cut
                        ICSetting.CutTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.Oscillating
                        ICSetting.OscillatingCutTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.Perforating
                        ICSetting.PerforatingCutTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.ReverseCut
                        ICSetting.ReverseCutTool = sceltt.ChosenCode

                    Case EnumClass.TypeOfCut.VCut
                        ICSetting.VCutTool = sceltt.ChosenCode

                End Select
            End If

        End If
        UNDO = True
    End Sub

    ''' <summary>
    ''' Returns what CanCut reports for the first tool in ListaTool whose code matches. If no tool
    ''' matches, it returns False.
    ''' </summary>
    Private Function IsCorrectTypeOfCut(ToolCode As String, TipoTaglio As EnumClass.TypeOfCut) As Boolean

        ' Only the text before the first "-" is compared, so "T12-3" is looked up as "T12".
        Dim ToolCodeOnly As String = ToolCode.Split("-")(0)

        For Each tt In ListaTool

            If tt.ToolCode = ToolCodeOnly Then

                If VStudioClass.Utility.CanCut(tt, TipoTaglio) Then

                    Return True

                Else

                    Return False

                End If

            End If

        Next

        Return False

    End Function

    Private Sub LoadDetTool()

        ListaDetTool.Clear()

        ' Replaces ListaDetTool with a fresh list read from settings\toolsdetail.xml under
        ' PathSettings.
        ListaDetTool = VStudioClass.ToolsDetail.LoadToolsDetails(PathSettings & "\settings\toolsdetail.xml")

    End Sub

    Private Sub sldZoom_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldZoom.ValueChanged
        Dim myScaleTransform As ScaleTransform
        Try
            ' A value of 1 means 100 %. At that value the transform is removed, the rulers come
            ' back and the bevels are restored. Any other value hides the rulers and strips the
            ' bevels before scaling.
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
                myScaleTransform = New ScaleTransform(sender.value, sender.value)

                CanvasPP.LayoutTransform = myScaleTransform
                ' Keeps the point under the mouse in view by scrolling to the same fraction of the
                ' scrollable range. For example, a mouse at 30 % of the viewport width scrolls to
                ' 30 % of ScrollableWidth.
                PercentX = (Mouse.GetPosition(ScrollView).X / ScrollView.ViewportWidth) * 100
                PercentY = (Mouse.GetPosition(ScrollView).Y / ScrollView.ViewportHeight) * 100

                ScrollView.ScrollToVerticalOffset(ScrollView.ScrollableHeight * PercentY / 100)
                ScrollView.ScrollToHorizontalOffset(ScrollView.ScrollableWidth * PercentX / 100)

            End If
            sldZoom.ToolTip = Format(sldZoom.Value * 100, "0") & " %"


        Catch ex As Exception

        End Try

    End Sub

    Private Sub cmdZoomM_Click(sender As Object, ByVal e As RoutedEventArgs) Handles cmdZoomM.Click

        ' Changing the value raises sldZoom_ValueChanged, which applies the new scale.
        sldZoom.Value -= 0.1
        sldZoom.ToolTip = Format(sldZoom.Value * 100, "0") & " %"

    End Sub

    Private Sub cmdZoomP_Click(sender As Object, ByVal e As RoutedEventArgs) Handles cmdZoomP.Click

        sldZoom.Value += 0.1
        sldZoom.ToolTip = Format(sldZoom.Value * 100, "0") & " %"

    End Sub

    ''' <summary>
    ''' Adds the bevel to each Image and its drawing when setBevel is True, or removes it when
    ''' False. An existing effect is never replaced. A drawing group with Opacity exactly 0.99 gets
    ''' the effect on each of its child groups. Any other group is searched by setBevelRec.
    ''' </summary>
    Private Sub setBevel(setBevel As Boolean)
        For Each el As UIElement In CanvasPP.Children
            If TypeOf el Is Image Then
                If setBevel Then
                    If el.BitmapEffect Is Nothing Then
                        el.BitmapEffect = Bevel(0, 250, 0, 0)
                    End If
                Else
                    el.BitmapEffect = Nothing
                End If
                If FunzioniGrafiche.DrGr(el).Opacity = 0.99 Then
                    ' Each child of such a group is cast to DrawingGroup, so a child of any other
                    ' Drawing type raises an InvalidCastException.
                    For Each el1 As DrawingGroup In FunzioniGrafiche.DrGr(el).Children
                        If setBevel Then
                            If el1.BitmapEffect Is Nothing Then
                                el1.BitmapEffect = Bevel(1.2, 250, 0.12, 0.5)
                            End If
                        Else
                            el1.BitmapEffect = Nothing
                        End If
                    Next
                Else
                    setBevelRec(FunzioniGrafiche.DrGr(el), setBevel)
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Descends through groups whose Opacity is not 0.99 and skips children that are not
    ''' DrawingGroups. At a group with Opacity 0.99 it stops descending and sets or clears the bevel
    ''' on that group's direct children.
    ''' </summary>
    Private Sub setBevelRec(el As DrawingGroup, setBevel As Boolean)
        If el.Opacity = 0.99 Then
            For Each el1 As DrawingGroup In el.Children
                If setBevel Then
                    If el1.BitmapEffect Is Nothing Then
                        el1.BitmapEffect = Bevel(1.2, 250, 0.12, 0.5)
                    End If
                Else
                    el1.BitmapEffect = Nothing
                    el1.BitmapEffect = Nothing
                    el1.BitmapEffect = Nothing
                End If
            Next
        Else
            For Each el1 As Drawing In el.Children

                If TypeOf el1 Is DrawingGroup Then
                    setBevelRec(DirectCast(el1, DrawingGroup), setBevel)
                End If

            Next
        End If
    End Sub

    Private Sub cmdZoom_Click(sender As Object, ByVal e As RoutedEventArgs) Handles cmdZoom.Click
        ' Setting 1 goes through sldZoom_ValueChanged only if the value actually changes.
        sldZoom.Value = 1
    End Sub

    ''' <summary>
    ''' Selects all the text when the box gets focus, so typing replaces the old value.
    ''' </summary>
    Private Sub txtL1_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        CType(sender, TextBox).SelectAll()
    End Sub

End Class
