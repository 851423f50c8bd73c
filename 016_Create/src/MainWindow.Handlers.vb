Imports System.Windows.Shapes
Imports _0_WPFLibrary

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Canvas mouse"

    ''' <summary>
    ''' Starts what MouseMove and MouseLeftButtonUp finish. A press on bare canvas (or on an image
    ''' outside its drawing) starts the rectangle selection, clearing the selection unless Ctrl is
    ''' held or precision selection is on. A press on a guideline selects it for the context menu.
    ''' A press on an element selects it (Ctrl adds it) and captures the mouse, so that MouseMove
    ''' drags the selection. While zooming the press only records the start point for the pan.
    ''' </summary>
    Private Sub CanvasPP_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles CanvasPP.MouseLeftButtonDown
        GestitoMouseDownd = True
        startPoint = e.GetPosition(CanvasPP)
        If VariabiliGlobali.Zooming Then Exit Sub
        Dim AddToSelection As Boolean = (Keyboard.Modifiers = ModifierKeys.Control)

        If TypeOf e.Source Is Line AndAlso CStr(CType(e.Source, Line).Tag) Like "Guideline*" Then
            SelectedGuideLine = CType(e.Source, Line).Tag
            ClickatoNelVuoto = False
            Exit Sub
        End If
        SelectedGuideLine = ""

        Dim img As Image = TryCast(e.Source, Image)
        If img IsNot Nothing AndAlso TypeOf img.Source Is DrawingImage Then
            If Not TrasformGeo.EnumDrawingGroup(DrGr(img), e.GetPosition(CanvasPP)) Then img = Nothing
        Else
            img = Nothing
        End If

        If img Is Nothing Then
            ClickatoNelVuoto = True
            If Not AddToSelection AndAlso Not cmdPrecisionSelection.IsChecked Then
                DeselectAll()
                AggiornaInterfaccia()
            End If
            Exit Sub
        End If

        ClickatoNelVuoto = False
        If Not VariabiliGlobali.selectedElements.Contains(img) Then
            SelectUIElement(img, Not AddToSelection)
        End If
        selectedElement = img
        isDown = True
        CanvasPP.CaptureMouse()
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' A right press selects the element under the mouse when it is not selected yet (a
    ''' guideline when on one) and builds the context menu that opens on release.
    ''' </summary>
    Private Sub CanvasPP_MouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles CanvasPP.MouseRightButtonDown
        If TypeOf e.Source Is Line AndAlso CStr(CType(e.Source, Line).Tag) Like "Guideline*" Then
            SelectedGuideLine = CType(e.Source, Line).Tag
        Else
            SelectedGuideLine = ""
            Dim img As Image = TryCast(e.Source, Image)
            If img IsNot Nothing AndAlso TypeOf img.Source Is DrawingImage AndAlso Not VariabiliGlobali.selectedElements.Contains(img) Then
                If TrasformGeo.EnumDrawingGroup(DrGr(img), e.GetPosition(CanvasPP)) Then
                    SelectUIElement(img, Keyboard.Modifiers <> ModifierKeys.Control)
                    AggiornaInterfaccia()
                End If
            End If
        End If
        costruisciMenuContestuale()
    End Sub

#End Region

#Region "Parameters and corners"

    ''' <summary>
    ''' The arrow buttons of the parameter boxes apply the parameters, as Enter or Tab does.
    ''' </summary>
    Private Sub UpdP1_ButtonClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles UpdP1.ButtonClick, UpdP2.ButtonClick, UpdP3.ButtonClick, UpdP4.ButtonClick, UpdP5.ButtonClick, UpdP6.ButtonClick, UpdP7.ButtonClick, UpdP8.ButtonClick, UpdP9.ButtonClick, updP10.ButtonClick
        If SelectedPassElements.Count = 0 Then Exit Sub
        GestioneVariazioneParametri()
    End Sub

    ''' <summary>
    ''' Entering a corner box makes that corner the active one.
    ''' </summary>
    Private Sub txtC1_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles txtC1.GotFocus, txtC2.GotFocus, txtC3.GotFocus, txtC4.GotFocus
        If SelectedPassElements.Count = 0 Then Exit Sub
        UpdActiveCorner.Text = CornerNumber(sender)
        UpdActiveCorner_ButtonClick(UpdActiveCorner, Nothing)
    End Sub

    ''' <summary>
    ''' Picks the corner shape of a corner from the CORNERS page of SceltaTemplate and rebuilds the
    ''' element with it.
    ''' </summary>
    Private Sub cmdC1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdC1.Click, cmdC2.Click, cmdC3.Click, cmdC4.Click
        If SelectedPassElements.Count = 0 Then Exit Sub
        Dim n As Integer = CornerNumber(sender)
        Dim frm As New SceltaTemplate
        frm.SoloCorner = True
        frm.ShowDialog()
        If frm.TemplateScelto <> "" Then
            CType(FindName("txtC" & n), TextBox).Text = frm.TemplateScelto
            UpdActiveCorner.Text = n
            GestioneVariazioneParametri()
            Parameters(SelectedPassElements(0))
        End If
    End Sub

    ''' <summary>
    ''' Removes the corner shape of a corner: a blank corner box makes the corner square.
    ''' </summary>
    Private Sub cmdDelC1_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdDelC1.Click, cmdDelC2.Click, cmdDelC3.Click, cmdDelC4.Click
        If SelectedPassElements.Count = 0 Then Exit Sub
        Dim n As Integer = CornerNumber(sender)
        CType(FindName("txtC" & n), TextBox).Text = ""
        UpdActiveCorner.Text = n
        GestioneVariazioneParametri()
        Parameters(SelectedPassElements(0))
    End Sub

    ''' <summary>
    ''' The corner number is the last digit of the control's name (txtC3, cmdC3, cmdDelC3).
    ''' </summary>
    Private Function CornerNumber(ByVal sender As Object) As Integer
        Dim nome As String = CType(sender, FrameworkElement).Name
        Return CInt(nome.Substring(nome.Length - 1))
    End Function

    ''' <summary>
    ''' Rebuilds the corners of a C000, P014 or P015 element with their own codes and parameters
    ''' for the layers and distances now set in the layer panel.
    ''' </summary>
    Private Sub RebuildCornersWithItsParameters(ByVal pel As PassElement)
        Dim DistanceList As List(Of Double) = RiempiListaDistanze()
        Dim AbsVertLines As Integer = NumeroLayerAttivi()
        Dim t As Object = pelObjTemplate(pel)
        t.C1 = CornerForLayers(t.C1, AbsVertLines, DistanceList)
        t.C2 = CornerForLayers(t.C2, AbsVertLines, DistanceList)
        t.C3 = CornerForLayers(t.C3, AbsVertLines, DistanceList)
        t.C4 = CornerForLayers(t.C4, AbsVertLines, DistanceList)
    End Sub

    Private Function CornerForLayers(ByVal c As C999, ByVal NLayer As Integer, ByVal Distances As List(Of Double)) As C999
        If c Is Nothing Then Return Nothing
        Return New C999(c.CornerCode, NLayer, Distances, c.P1, c.P2, c.P3, c.P4, c.P5, c.P6, c.P7, c.P8, c.P9, c.P10)
    End Function

#End Region

#Region "Layers"

    ''' <summary>
    ''' A layer number box selects its text on entry, so typing replaces it.
    ''' </summary>
    Private Sub txtL1_GotFocus(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles txtL1.GotFocus, txtL2.GotFocus, txtL3.GotFocus, txtL4.GotFocus, txtL5.GotFocus, txtL6.GotFocus, txtL7.GotFocus, txtL8.GotFocus, txtL9.GotFocus
        CType(sender, TextBox).SelectAll()
    End Sub

#End Region

End Class
