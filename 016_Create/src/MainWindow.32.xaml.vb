' Works out vertical snapping for a selection dragged on CanvasPP and rebuilds the guide lists it
' snaps to. AggiornaListeAssi collects guide positions in real units from the border fields, from
' other images' bounds and from tagged lines, then converts all four lists to canvas units. snapY
' converts each guide back to real units and tests the selection's bottom, top and centre, in that
' order, against a millimetre tolerance; snapYORG makes the same tests directly in canvas units.
' The SnapTop, SnapBottom and SnapCenterY flags are shared state that both functions reset on each
' call.
Imports System.Math
Imports System.Windows
Imports System.Windows.Resources
Imports System.Printing
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media.Effects
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits System.Windows.Window

    'LAvoro aree

    Private Function snapY(ByVal Y As Double) As Double
        ' All three flags are cleared first, so afterwards at most one of them is set, naming the
        ' edge that produced the returned offset.
        SnapTop = False
        SnapBottom = False
        SnapCenterY = False
        Dim myRect As New Rect
        ' An opacity of exactly 0.99 selects the single-element path, where the pass element is
        ' found from the group's last child. "TESTO" elements and every other selection use the
        ' combined real bounds instead.
        If DrGr(selectedElement).Opacity = 0.99 Then
            Dim I As Integer = IndividuaPassElementInPassP(DrGr(selectedElement).Children(DrGr(selectedElement).Children.Count - 1))
            If MyPassP.PassElements(I).TemplateCode.ToUpper <> "TESTO" Then
                If VSettings.ReferencedLayer.ToUpper = "TOP" Then
                    myRect = MyPassP.PassElements(I).TopBoundsreal
                Else
                    myRect = MyPassP.PassElements(I).bottomBoundsreal
                End If
            Else
                myRect = MultiSelectBoundRealFromList(SelectedPassElements)
            End If
        Else
            If VSettings.ReferencedLayer.ToUpper = "TOP" Then
                myRect = MultiSelectBoundRealFromList(SelectedPassElements)
            Else
                myRect = MultiSelectBottomBoundRealFromList(SelectedPassElements)
            End If
        End If
        Dim myY As Double
        ' The pointer's real travel is applied to the bottom edge. For example, pointer 120,
        ' startPoint 100 and Bottom 40 give 120 + (40 − 100) = 60.
        myY = YReal(Y, CanvasPP, MyPassP.Height) + (myRect.Bottom - YReal(startPoint.Y, CanvasPP, MyPassP.Height))
        For Each MyAsse As Double In AssiY.Concat(AssiYC)
            ' The guides are stored in canvas units, so each one is turned back into real units
            ' first. TOLLERANZA_SNAP is read as millimetres and converted.
            If Abs(YReal(MyAsse, CanvasPP, MyPassP.Height) - myY) < ConvertUM("MM", TOLLERANZA_SNAP) Then
                SnapBottom = True
                ' The first guide within tolerance wins. The real gap (edge minus guide) goes
                ' through YVideoTop and Format, and the resulting text is converted back to Double
                ' on return.
                Return Format(YVideoTop(myY - YReal(MyAsse, CanvasPP, MyPassP.Height), CanvasPP, MyPassP.Height), VSettings.FormatString)
            End If
        Next
        ' Same pointer travel, applied this time to the top edge of the bounds.
        myY = YReal(Y, CanvasPP, MyPassP.Height) - (YReal(startPoint.Y, CanvasPP, MyPassP.Height) - myRect.Top)
        For Each MyAsse As Double In AssiY.Concat(AssiYC)
            If Abs(YReal(MyAsse, CanvasPP, MyPassP.Height) - myY) < ConvertUM("MM", TOLLERANZA_SNAP) Then
                SnapTop = True
                Return Format(YVideoTop(myY - YReal(MyAsse, CanvasPP, MyPassP.Height), CanvasPP, MyPassP.Height), VSettings.FormatString)
            End If
        Next
        myY = YReal(Y, CanvasPP, MyPassP.Height) + ((myRect.Bottom + myRect.Top) / 2 - YReal(startPoint.Y, CanvasPP, MyPassP.Height))
        ' AssiYC is scanned before AssiY here, so for the centre test the centre guides are tried
        ' first.
        For Each MyAsse As Double In AssiYC.Concat(AssiY)
            If Abs(YReal(MyAsse, CanvasPP, MyPassP.Height) - myY) < ConvertUM("MM", TOLLERANZA_SNAP) Then
                SnapCenterY = True
                Return Format(YVideoTop(myY - YReal(MyAsse, CanvasPP, MyPassP.Height), CanvasPP, MyPassP.Height), VSettings.FormatString)
            End If
        Next
        ' 0 is returned when no edge is within tolerance of any guide, and all three flags stay
        ' False.
        Return 0
    End Function
    ''' <summary>
    ''' This variant compares canvas coordinates directly with the raw TOLLERANZA_SNAP. It takes its
    ''' bounds from TopBounds, bottomBounds or the drawing's Bounds. It returns guide minus edge,
    ''' the opposite sign to snapY.
    ''' </summary>
    Private Function snapYORG(ByVal Y As Double) As Double
        SnapTop = False
        SnapBottom = False
        SnapCenterY = False
        Dim myRect As New Rect
        If DrGr(selectedElement).Opacity = 0.99 Then
            Dim I As Integer = IndividuaPassElementInPassP(DrGr(selectedElement).Children(DrGr(selectedElement).Children.Count - 1))
            If MyPassP.PassElements(I).TemplateCode.ToUpper <> "TESTO" Then
                If UCase(VSettings.ReferencedLayer) = "TOP" Then
                    myRect = MyPassP.PassElements(I).TopBounds
                Else
                    myRect = MyPassP.PassElements(I).bottomBounds
                End If
            Else
                myRect = DrGr(selectedElement).Bounds
            End If
        Else
            myRect = DrGr(selectedElement).Bounds
        End If

        ' Bottom is narrowed by half of PEN_SIZE. For example, Y 200, startPoint 180, Bottom 50.5
        ' and PEN_SIZE 1 give 200 − (180 − 50) = 70. A match in this pass sets SnapTop.
        Dim myY As Double = Y - (startPoint.Y - (myRect.Bottom - PEN_SIZE / 2))
        For Each MyAsse As Double In AssiY.Concat(AssiYC)
            If Abs(MyAsse - myY) < TOLLERANZA_SNAP Then
                SnapTop = True
                Return Format(MyAsse - myY, VSettings.FormatString)
            End If
        Next
        ' The top coordinate is widened by half of PEN_SIZE, and a match in this pass sets
        ' SnapBottom.
        myY = Y + ((myRect.Top + PEN_SIZE / 2) - startPoint.Y)
        For Each MyAsse As Double In AssiY.Concat(AssiYC)
            If Abs(MyAsse - myY) < TOLLERANZA_SNAP Then
                SnapBottom = True
                Return Format(MyAsse - myY, VSettings.FormatString)
            End If
        Next
        myY = Y + ((myRect.Top + myRect.Bottom) / 2.0 - startPoint.Y)
        For Each MyAsse As Double In AssiYC.Concat(AssiY)
            If Abs(MyAsse - myY) < TOLLERANZA_SNAP Then
                SnapCenterY = True
                Return Format(MyAsse - myY, VSettings.FormatString)
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Rebuilds the lists from scratch. Values stay in real units until the final loops convert
    ''' every list to canvas units, the form that snapY and snapYORG read.
    ''' </summary>
    Private Sub AggiornaListeAssi()
        ' Every pass element's position and bounds are refreshed before any bounds are read below.
        For Each MyPasselement As PassElement In MyPassP.PassElements
            MyPasselement.UpdatePositionAndBounds()
        Next
        AssiX.Clear()
        AssiY.Clear()
        AssiXC.Clear()
        AssiYC.Clear()
        ' A border adds a line only if it is numeric and positive. The top line is measured down
        ' from MyPassP.Height because real Y grows upward from the bottom.
        If cmdSnapToBorder.IsChecked Then
            If IsNumeric(updLeftB.Text) AndAlso updLeftB.Text > 0 Then AssiX.Add(updLeftB.Text)
            If IsNumeric(updRightB.Text) AndAlso updRightB.Text > 0 Then AssiX.Add(MyPassP.Width - updRightB.Text)
            If IsNumeric(updTopB.Text) AndAlso updTopB.Text > 0 Then AssiY.Add(MyPassP.Height - updTopB.Text)
            If IsNumeric(updBottomB.Text) AndAlso updBottomB.Text > 0 Then AssiY.Add(updBottomB.Text)
            ' Centre of the opening between the side borders, e.g. left 50, right 30, width 500
            ' gives (50 + 470) / 2 = 260. Unlike the border lines, this is added even when a
            ' border is zero; a non-numeric border adds no centre line either.
            If IsNumeric(updLeftB.Text) AndAlso IsNumeric(updRightB.Text) Then AssiX.Add((updLeftB.Text + (updMatW.Text - updRightB.Text)) / 2)
            ' Vertical centre of the opening, e.g. bottom 40, top 60, height 400 gives (40 + 340)
            ' / 2 = 190. The height is taken from updMatH, not MyPassP.Height.
            If IsNumeric(updBottomB.Text) AndAlso IsNumeric(updTopB.Text) Then AssiY.Add((updBottomB.Text + (updMatH.Text - updTopB.Text)) / 2)
            ' The centre values also go into the centre lists, so snapY's centre pass finds them
            ' first.
            If IsNumeric(updLeftB.Text) AndAlso IsNumeric(updRightB.Text) Then AssiXC.Add((updLeftB.Text + (updMatW.Text - updRightB.Text)) / 2)
            If IsNumeric(updBottomB.Text) AndAlso IsNumeric(updTopB.Text) Then AssiYC.Add((updBottomB.Text + (updMatH.Text - updTopB.Text)) / 2)
        End If
        For Each MyUiElement As UIElement In CanvasPP.Children
            ' Images tagged "R" are skipped. The selected and moving elements are skipped too, so
            ' a dragged selection never snaps to itself.
            If TypeOf MyUiElement Is Image AndAlso CType(MyUiElement, Image).Tag <> "R" Then

                If cmdSnapToBorder.IsChecked AndAlso (Not MyUiElement Is selectedElement And Not MyUiElement Is movingElement) Then
                    If DrGr(MyUiElement).Opacity = 0.99 Then
                        Dim I As Integer = IndividuaPassElementInPassP(DrGr(MyUiElement).Children(DrGr(MyUiElement).Children.Count - 1))
                        ' Bottom bounds are used only for non-"TESTO" elements on the bottom
                        ' layer. Every other case, including "TESTO" on the bottom layer, uses the
                        ' top bounds.
                        If VSettings.ReferencedLayer.ToUpper = "BOTTOM" And MyPassP.PassElements(I).TemplateCode.ToUpper <> "TESTO" Then
                            AssiX.Add(MyPassP.PassElements(I).bottomBoundsreal.Left)
                            AssiX.Add(MyPassP.PassElements(I).bottomBoundsreal.Right)
                            AssiXC.Add((MyPassP.PassElements(I).bottomBoundsreal.Right + MyPassP.PassElements(I).bottomBoundsreal.Left) / 2)
                            AssiY.Add(MyPassP.PassElements(I).bottomBoundsreal.Top)
                            AssiY.Add(MyPassP.PassElements(I).bottomBoundsreal.Bottom)
                            AssiYC.Add((MyPassP.PassElements(I).bottomBoundsreal.Top + MyPassP.PassElements(I).bottomBoundsreal.Bottom) / 2)
                        Else
                            AssiX.Add(MyPassP.PassElements(I).TopBoundsreal.Left)
                            AssiX.Add(MyPassP.PassElements(I).TopBoundsreal.Right)
                            AssiXC.Add((MyPassP.PassElements(I).TopBoundsreal.Right + MyPassP.PassElements(I).TopBoundsreal.Left) / 2)
                            AssiY.Add(MyPassP.PassElements(I).TopBoundsreal.Top)
                            AssiY.Add(MyPassP.PassElements(I).TopBoundsreal.Bottom)
                            AssiYC.Add((MyPassP.PassElements(I).TopBoundsreal.Top + MyPassP.PassElements(I).TopBoundsreal.Bottom) / 2)
                        End If
                    Else
                        ' A group without the 0.99 opacity contributes the combined real bounds of
                        ' all the pass elements it holds. The bound is recomputed for each of the
                        ' six values.
                        AssiX.Add(MultiSelectBoundRealFromList(GetListPassElementInUiElement(MyUiElement)).Left)
                        AssiX.Add(MultiSelectBoundRealFromList(GetListPassElementInUiElement(MyUiElement)).Right)
                        AssiXC.Add((MultiSelectBoundRealFromList(GetListPassElementInUiElement(MyUiElement)).Left + MultiSelectBoundRealFromList(GetListPassElementInUiElement(MyUiElement)).Right) / 2)
                        AssiY.Add(MultiSelectBoundRealFromList(GetListPassElementInUiElement(MyUiElement)).Top)
                        AssiY.Add(MultiSelectBoundRealFromList(GetListPassElementInUiElement(MyUiElement)).Bottom)
                        AssiYC.Add((MultiSelectBoundRealFromList(GetListPassElementInUiElement(MyUiElement)).Top + MultiSelectBoundRealFromList(GetListPassElementInUiElement(MyUiElement)).Bottom) / 2)
                    End If
                End If
            ElseIf TypeOf MyUiElement Is Line AndAlso CType(MyUiElement, Line).Tag IsNot Nothing Then
                ' Tagged lines are added whether or not snapping to borders is on. Their endpoints
                ' are converted from canvas to real units so that they match the other values
                ' before the shared conversion below.
                Dim Myline As Line = CType(MyUiElement, Line)
                AssiX.Add(XReal(Myline.X1, CanvasPP, MyPassP.Width))
                AssiX.Add(XReal(Myline.X2, CanvasPP, MyPassP.Width))
                AssiXC.Add(XReal(Myline.X1, CanvasPP, MyPassP.Width))
                AssiXC.Add(XReal(Myline.X2, CanvasPP, MyPassP.Width))
                AssiY.Add(YReal(Myline.Y1, CanvasPP, MyPassP.Height))
                AssiY.Add(YReal(Myline.Y2, CanvasPP, MyPassP.Height))
                AssiYC.Add(YReal(Myline.Y1, CanvasPP, MyPassP.Height))
                AssiYC.Add(YReal(Myline.Y2, CanvasPP, MyPassP.Height))
            End If
        Next
        ' The conversion runs last, once per list, so each entry is converted exactly once. Adding
        ' a value after these loops would leave it in real units.
        For K As Integer = 0 To AssiX.Count - 1
            AssiX(K) = XVideo(AssiX(K), CanvasPP, MyPassP.Width)
        Next
        For K As Integer = 0 To AssiXC.Count - 1
            AssiXC(K) = XVideo(AssiXC(K), CanvasPP, MyPassP.Width)
        Next
        For K As Integer = 0 To AssiY.Count - 1
            AssiY(K) = YVideo(AssiY(K), CanvasPP, MyPassP.Height)
        Next
        For K As Integer = 0 To AssiYC.Count - 1
            AssiYC(K) = YVideo(AssiYC(K), CanvasPP, MyPassP.Height)
        Next
    End Sub

End Class
