' Handles three groups of main-window commands: rebuilding selected text elements when a font is
' picked, rotating the selection, and drawing margin guides on CanvasPP. A font change removes
' each affected text PassElement from MyPassP and builds a new Testo that keeps its position,
' scale, layer, cut types and tool codes. The new PassElement is drawn onto CanvasPP and then
' selected as the canvas's last child. The rotation buttons and text box only write
' sldRotate.Value, so every rotation runs through the slider handler. The border fields feed
' SetBorder, and each border handler then calls AutoSize(False).
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports System.Windows.Threading
Imports System.Windows.Media.Effects
Imports _0_WPFLibrary.CentroenT
Imports System.Windows.Shapes


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Selecting a font takes one of two paths. With exactly one selected element, it is rebuilt
    ''' only if its template is TESTO. With any other count, the Else branch loops over every
    ''' selected element and rebuilds each TESTO one.
    ''' </summary>
    Private Sub cboTextFont_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTextFont.SelectionChanged
        If InibitFontEvent = False Then  'VISUAL_INHIBIT_COMBO - Usato per inibire RIK che e in conflitto con il VisualUpdating
            ' A count other than one, including zero, goes to the Else branch. There the canvas
            ' clean-up and UNDO = True run even if no text element was found.
            If SelectedPassElements.Count = 1 Then
                If SelectedPassElements.Item(0).TemplateCode.ToUpper = "TESTO" Then

                    If EnableTextChanged = True Then
                        If SelectedTest IsNot Nothing Then
                            ' An undo step is recorded before anything changes. UNDO is held False
                            ' during the rebuild and set back to True only on the normal path at
                            ' the end.
                            addStepToUndoRedoList(True)
                            UNDO = False

                            ' An empty text box is filled with a placeholder before it is used as
                            ' the new element's string, so the rebuilt Testo always has characters
                            ' to draw.
                            If txtText.Text = "" Then txtText.Text = "ABC123"
                            Dim pos As Point
                            ' Position and initial size are read from the old Testo before its
                            ' PassElement is removed, because the new object has to reproduce
                            ' them.
                            pos = SelectedTest.Position

                            Dim iniW, iniH As Double
                            iniW = SelectedTest.InitialWidth
                            iniH = SelectedTest.InitialHeight

                            Dim sizeText, fontNew As String

                            Dim size As Double = SelectedTest.DimensioneFont

                            ' The selected item is either a ComboBoxItem, whose Content holds the
                            ' font name, or a plain item whose ToString is the name. Both cases
                            ' are handled here.
                            If TypeOf (cboTextFont.SelectedItem) Is ComboBoxItem Then
                                sizeText = cboTextFont.SelectedItem.content.ToString
                            Else
                                sizeText = cboTextFont.SelectedItem.ToString
                            End If
                            Dim Internalmode As Integer = SelectedTest.InternalMode
                            Dim fontFamily As Integer = SelectedTest.FontFamily
                            fontNew = sizeText

                            ' The old visual leaves the canvas before the rebuild. The layer of
                            ' the first aperture is read before the PassElement is removed,
                            ' because the new element is placed on that same row.
                            CanvasPP.Children.Remove(selectedElement)
                            Dim Row As Integer = SelectedPassElements.Item(0).Apertures.Item(0).Layer
                            MyPassP.PassElements.Remove(SelectedPassElements.Item(0))
                            Dim MyObj_ As _0_WPFLibrary.Testo

                            ' Family 0 is built from the font size. Other families are built from
                            ' the geometry returned by SelnovelFontText at ConvertUM("mm", 40).
                            If fontFamily = 0 Then
                                MyObj_ = New _0_WPFLibrary.Testo(size, pos.X, pos.Y, txtText.Text, fontNew, fontFamily, Internalmode)
                            Else
                                Dim oPathGeometry As System.Windows.Media.PathGeometry
                                oPathGeometry = SelnovelFontText(txtText.Text, fontNew)
                                MyObj_ = New _0_WPFLibrary.Testo(oPathGeometry, ConvertUM("mm", 40), pos.X, pos.Y, txtText.Text, fontNew, fontFamily, Internalmode)
                                ' Family 2 text is built like other non-zero families but is
                                ' marked as not cuttable.
                                If fontFamily = 2 Then
                                    MyObj_.Cuttable = False
                                End If
                            End If
                            ' Scale is the ratio of current to initial size, applied so the new
                            ' object matches what the user resized. For example, width 60 with
                            ' initial width 40 gives ScaleX 1.5. A zero initial size gives an
                            ' infinite or NaN factor, because this is Double division.
                            Dim Scale As System.Windows.Media.ScaleTransform = New System.Windows.Media.ScaleTransform() With {.ScaleX = SelectedTest.Width / iniW, .ScaleY = SelectedTest.Height / iniH}
                            MyObj_.Scale(Scale)
                            ' There is one row entry per path. A two-path text gets the same layer
                            ' twice.
                            Dim Rows As New List(Of Short)
                            Rows.Add(CShort(Row))
                            If MyObj_.PathGeo.Count = 2 Then
                                Rows.Add(CShort(Row))
                            End If
                            Dim type As New List(Of TypeOfCut)

                            ' Cut types are listed one per path. Two paths with two apertures copy
                            ' each aperture's type. Two paths with one aperture use the inner then
                            ' outer text cut modes from VSettings, unless that aperture is
                            ' CaveOdRing or Tmark, in which case its type is duplicated.
                            If MyObj_.PathGeo.Count = 2 Then
                                If SelectedPassElements.Item(0).Apertures.Count = 2 Then
                                    type.Add(SelectedPassElements.Item(0).Apertures.Item(0).CutType)
                                    type.Add(SelectedPassElements.Item(0).Apertures.Item(1).CutType)
                                Else
                                    If SelectedPassElements.Item(0).Apertures.Item(0).CutType <> TypeOfCut.CaveOdRing And SelectedPassElements.Item(0).Apertures.Item(0).CutType <> TypeOfCut.Tmark Then   'Per gestire due incisioni come Modello di Testo Completo con taglio diverso tra OD e ID 
                                        type.Add(VSettings.TextCutModeInt)
                                        type.Add(VSettings.TextCutModeExt)
                                    Else
                                        type.Add(SelectedPassElements.Item(0).Apertures.Item(0).CutType)
                                        type.Add(SelectedPassElements.Item(0).Apertures.Item(0).CutType)
                                    End If
                                End If
                            Else
                                ' With a single path and two apertures, the second aperture's type
                                ' decides the result. It yields TextCutModeExt, or the first
                                ' aperture's type when the second is CaveOdRing or Tmark.
                                If SelectedPassElements.Item(0).Apertures.Count = 2 Then
                                    If SelectedPassElements.Item(0).Apertures.Item(1).CutType <> TypeOfCut.CaveOdRing And SelectedPassElements.Item(0).Apertures.Item(1).CutType <> TypeOfCut.Tmark Then   'Per gestire due incisioni come Modello di Testo Completo con taglio diverso tra OD e ID 
                                        type.Add(VSettings.TextCutModeExt)
                                    Else
                                        type.Add(SelectedPassElements.Item(0).Apertures.Item(0).CutType)
                                    End If
                                Else
                                    type.Add(SelectedPassElements.Item(0).Apertures.Item(0).CutType)
                                End If
                            End If
                            ' Tool codes run parallel to the cut-type list. The first aperture's
                            ' code is always added, and a second path takes the second aperture's
                            ' code or repeats the first.
                            Dim sUtensili As New List(Of String)
                            sUtensili.Add(SelectedPassElements.Item(0).Apertures.Item(0).UtensileCode)
                            If MyObj_.PathGeo.Count = 2 Then
                                If SelectedPassElements.Item(0).Apertures.Count = 2 Then
                                    sUtensili.Add(SelectedPassElements.Item(0).Apertures.Item(1).UtensileCode)
                                Else
                                    sUtensili.Add(SelectedPassElements.Item(0).Apertures.Item(0).UtensileCode)

                                End If
                            End If
                            ' CDbl on the material width and height fields throws on non-numeric
                            ' text, and nothing here catches it.
                            Dim MyPassE As New PassElement(MyObj_, Rows, type, sUtensili)
                            MyPassE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(MyPassE)
                            ' Selecting the last canvas child relies on Draw having appended the
                            ' new element's visual at the end of CanvasPP.Children.
                            SelectUIElement(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), True)
                            AggiornaInterfaccia()
                            AutoSize(False)
                            UNDO = True
                            Exit Sub
                        End If
                    End If
                End If
            Else


                ' New visuals are collected here. The old ones are removed from the canvas only
                ' after every element has been rebuilt.
                Dim NewSelectedElement As New List(Of UIElement)
                For Each passel As PassElement In SelectedPassElements
                    If passel.TemplateCode.ToUpper = "TESTO" Then
                        ' An early Exit Sub here or on the next check leaves any text elements
                        ' already rebuilt in this loop without the canvas clean-up, reselection
                        ' and UNDO = True below.
                        If EnableTextChanged = False Then Exit Sub
                        Dim MySelectedTest As _0_WPFLibrary.Testo = passel.ObjTemplate
                        If MySelectedTest Is Nothing Then Exit Sub
                        ' An undo step is recorded for each text element, so one font change on
                        ' several texts adds several steps.
                        addStepToUndoRedoList(True)
                        UNDO = False
                        ' The placeholder affects only txtText. Each rebuilt element keeps the
                        ' string from its own stored Testo.
                        If txtText.Text = "" Then txtText.Text = "ABC123"
                        Dim pos As Point
                        pos = MySelectedTest.Position

                        Dim iniW, iniH As Double
                        iniW = MySelectedTest.InitialWidth
                        iniH = MySelectedTest.InitialHeight

                        Dim sizeText, fontNew As String

                        Dim size As Double = MySelectedTest.DimensioneFont
                        Dim Internalmode As Integer = MySelectedTest.InternalMode
                        Dim fontFamily As Integer = MySelectedTest.FontFamily
                        ' Unlike the single-selection path, the item kind is chosen by font
                        ' family. Family 0 expects a ComboBoxItem, and other families expect a
                        ' plain item.
                        If fontFamily = 0 Then
                            sizeText = cboTextFont.SelectedItem.content.ToString
                        Else
                            sizeText = cboTextFont.SelectedItem.ToString
                        End If

                        fontNew = sizeText

                        Dim Row As Integer = passel.Apertures.Item(0).Layer

                        ' Only the PassElement is removed here. Its visual stays on the canvas
                        ' until the selectedElements sweep after the loop.
                        MyPassP.PassElements.Remove(passel)
                        Dim MyObj_ As _0_WPFLibrary.Testo

                        If fontFamily = 0 Then
                            MyObj_ = New _0_WPFLibrary.Testo(size, pos.X, pos.Y, MySelectedTest.Testo, fontNew, fontFamily, Internalmode)
                        Else
                            Dim oPathGeometry As System.Windows.Media.PathGeometry
                            oPathGeometry = SelnovelFontText(MySelectedTest.Testo, fontNew)
                            ' Non-zero families use the same fixed 40 mm conversion as the
                            ' single-selection path.
                            MyObj_ = New _0_WPFLibrary.Testo(oPathGeometry, ConvertUM("mm", 40), pos.X, pos.Y, MySelectedTest.Testo, fontNew, fontFamily, Internalmode)
                            If fontFamily = 2 Then
                                MyObj_.Cuttable = False
                            End If
                        End If

                        Dim Scale As System.Windows.Media.ScaleTransform = New System.Windows.Media.ScaleTransform() With {.ScaleX = MySelectedTest.Width / iniW, .ScaleY = MySelectedTest.Height / iniH}

                        MyObj_.Scale(Scale)
                        Dim Rows As New List(Of Short)
                        Rows.Add(CShort(Row))
                        If MyObj_.PathGeo.Count = 2 Then
                            Rows.Add(CShort(Row))
                        End If
                        Dim type As New List(Of TypeOfCut)

                        If MyObj_.PathGeo.Count = 2 Then
                            If passel.Apertures.Count = 2 Then
                                type.Add(passel.Apertures.Item(0).CutType)
                                type.Add(passel.Apertures.Item(1).CutType)
                            Else
                                If passel.Apertures.Item(0).CutType <> TypeOfCut.CaveOdRing And passel.Apertures.Item(0).CutType <> TypeOfCut.Tmark Then    'Per gestire due incisioni come Modello di Testo Completo con taglio diverso tra OD e ID 
                                    type.Add(VSettings.TextCutModeInt)
                                    type.Add(VSettings.TextCutModeExt)
                                Else
                                    type.Add(passel.Apertures.Item(0).CutType)
                                    type.Add(passel.Apertures.Item(0).CutType)
                                End If
                            End If
                        Else
                            If passel.Apertures.Count = 2 Then
                                If passel.Apertures.Item(1).CutType <> TypeOfCut.CaveOdRing And passel.Apertures.Item(1).CutType <> TypeOfCut.Tmark Then   'Per gestire due incisioni come Modello di Testo Completo con taglio diverso tra OD e ID 
                                    type.Add(VSettings.TextCutModeExt)
                                Else
                                    type.Add(passel.Apertures.Item(0).CutType)
                                End If
                            Else
                                type.Add(passel.Apertures.Item(0).CutType)
                            End If
                        End If

                        Dim sUtensili As New List(Of String)
                        sUtensili.Add(passel.Apertures.Item(0).UtensileCode)
                        If MyObj_.PathGeo.Count = 2 Then
                            If passel.Apertures.Count = 2 Then
                                sUtensili.Add(passel.Apertures.Item(1).UtensileCode)
                            Else
                                sUtensili.Add(passel.Apertures.Item(0).UtensileCode)
                            End If
                        End If
                        Dim MyPassE As New PassElement(MyObj_, Rows, type, sUtensili)
                        MyPassE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)
                        MyPassP.PassElements.Add(MyPassE)

                        ' The new visual is taken as the last canvas child, the same way as in the
                        ' single-selection path.
                        NewSelectedElement.Add(CanvasPP.Children.Item(CanvasPP.Children.Count - 1))
                    End If
                Next

                ' Every element in selectedElements is removed from the canvas, including any
                ' non-text ones. The selection is then replaced by the new text visuals.
                For Each el As UIElement In selectedElements
                    CanvasPP.Children.Remove(el)
                Next
                DeselectAll()

                For Each el As UIElement In NewSelectedElement
                    SelectUIElement(el, False)
                Next
                AggiornaInterfaccia()
                AutoSize(False)


                UNDO = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Rotates the selection to the slider's absolute value. The buttons and the updrotate box
    ''' reach here only by setting sldRotate.Value.
    ''' </summary>
    Private Sub Slider1_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldRotate.ValueChanged
        RimuoviFanAdorner()
        ' The value is rounded to one decimal through Format and CDbl. For example, 12.34 gives
        ' "12.3", then 12.3. Both steps use the current culture.
        Dim r As Double = CDbl(Format(sender.value, "0.0"))

        ' ScatenaSelectionChangedComboBox acts as a reentry guard while the text box and grouping
        ' are updated. Both flags are restored only at the end of the Try block, and the empty
        ' Catch leaves them as set.
        If ScatenaSelectionChangedComboBox = True Then
            ScatenaSelectionChangedComboBox = False
            NonAggiornareSlideRotation = True
            updrotate.Text = Format(sender.value, "0.0")
            Try
                Dim gReRotate As Boolean = False
                ' With several elements selected, cmdGroup_Click runs before the rotation and is
                ' called a second time afterwards.
                If selectedElements.Count > 1 Then
                    cmdGroup_Click(Me, Nothing)
                    gReRotate = True
                End If

                Dim X1 As Double
                ' The pivot is the centre of the selected Image's drawing bounds. For example,
                ' Left 10 and Right 50 give X1 = 30. If selectedElement is not an Image with a
                ' DrawingImage source, the cast throws and the Catch swallows it.
                X1 = (CType(CType(selectedElement, Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing.Bounds.Right + CType(CType(selectedElement, Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing.Bounds.Left) / 2
                Dim Y1 As Double
                Y1 = (CType(CType(selectedElement, Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing.Bounds.Bottom + CType(CType(selectedElement, Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing.Bounds.Top) / 2
                Ruota(r, New Point(X1, Y1))
                If gReRotate = True Then
                    cmdGroup_Click(Me, Nothing)
                End If
                PreviousRotation = r
                ScatenaSelectionChangedComboBox = True
                NonAggiornareSlideRotation = False

                AutoSize(False)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Enter or Tab pushes the typed value into the slider, and the implicit string-to-Double
    ''' conversion throws on non-numeric text. F1 opens help topic 13.
    ''' </summary>
    Private Sub updrotate_KeyDown(sender As Object, e As KeyEventArgs) Handles updrotate.KeyDown
        If e.Key = Windows.Input.Key.Enter Or e.Key = Windows.Input.Key.Tab Then
            sldRotate.Value = updrotate.Text
        End If
        If e.Key = Windows.Input.Key.F1 Then Lingua.OpenHelp(13)

    End Sub

    Private Sub updrotate_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updrotate.ButtonClick
        sldRotate.Value = updrotate.Text
    End Sub
    Private Sub cmdRotate90_Click(sender As Object, e As RoutedEventArgs) Handles cmdRotate90.Click
        ' If the slider already holds this value, WPF raises no ValueChanged event and nothing
        ' rotates.
        sldRotate.Value = 90
    End Sub

    Private Sub cmdRotate180_Click(sender As Object, e As RoutedEventArgs) Handles cmdRotate180.Click
        sldRotate.Value = 180
    End Sub
    Private Sub cmdRotate270_Click(sender As Object, e As RoutedEventArgs) Handles cmdRotate270.Click
        ' The 270 button sets -90, which is the same orientation expressed as a negative angle.
        sldRotate.Value = -90
    End Sub
    ''' <summary>
    ''' Redraws the margin guides. It first removes every canvas Line whose Tag is Nothing, so
    ''' guides from a previous call are cleared, while tagged lines stay. It then adds four dashed
    ''' green margin lines and two faint centre lines. The empty Catch hides conversion failures
    ''' from the text fields.
    ''' </summary>
    Private Sub SetBorder()
        Try
            Dim ToRemove As New List(Of UIElement)
            For Each o As UIElement In CanvasPP.Children
                If TypeOf (o) Is Line Then
                    If CType(o, Line).Tag Is Nothing Then
                        ToRemove.Add(o)
                    End If
                End If
            Next
            For Each i As UIElement In ToRemove
                CanvasPP.Children.Remove(i)
            Next
            Dim myLineDash As New DoubleCollection
            myLineDash.Add(8)
            myLineDash.Add(8)

            Dim l As New Line
            ' A margin of zero or less hides its line instead of skipping it, so four margin lines
            ' are added on every successful call.
            If updTopB.Text <= 0 Then l.Visibility = Windows.Visibility.Hidden
            l.X1 = 0
            l.X2 = XVideo(updMatW.Text, CanvasPP, updMatW.Text)
            ' The top guide is placed at material height minus the top margin. For example, height
            ' 100 and top 5 give 95, which is passed to YVideo. The bottom guide below uses its
            ' margin value directly.
            l.Y1 = YVideo(updMatH.Text - updTopB.Text, CanvasPP, updMatH.Text)
            l.Y2 = YVideo(updMatH.Text - updTopB.Text, CanvasPP, updMatH.Text)
            l.Opacity = 0.4
            l.StrokeThickness = 1
            l.Stroke = New SolidColorBrush(Colors.Green)
            l.StrokeDashArray = myLineDash
            l.StrokeDashCap = PenLineCap.Square

            CanvasPP.Children.Add(l)

            l = New Line
            If updBottomB.Text <= 0 Then l.Visibility = Windows.Visibility.Hidden
            l.X1 = 0
            l.X2 = XVideo(updMatW.Text, CanvasPP, updMatW.Text)
            l.Y1 = YVideo(updBottomB.Text, CanvasPP, updMatH.Text)
            l.Y2 = YVideo(updBottomB.Text, CanvasPP, updMatH.Text)
            l.Opacity = 0.5
            l.StrokeThickness = 1
            l.Stroke = New SolidColorBrush(Colors.Green)
            l.StrokeDashArray = myLineDash
            l.StrokeDashCap = PenLineCap.Square

            CanvasPP.Children.Add(l)

            l = New Line
            If updLeftB.Text <= 0 Then l.Visibility = Windows.Visibility.Hidden
            l.Y1 = 0
            l.Y2 = YVideoTop(updMatH.Text, CanvasPP, updMatH.Text)
            l.X1 = XVideo(updLeftB.Text, CanvasPP, updMatW.Text)
            l.X2 = XVideo(updLeftB.Text, CanvasPP, updMatW.Text)
            l.Opacity = 0.5
            l.StrokeThickness = 1
            l.Stroke = New SolidColorBrush(Colors.Green)
            l.StrokeDashArray = myLineDash
            l.StrokeDashCap = PenLineCap.Square

            CanvasPP.Children.Add(l)

            l = New Line
            If updRightB.Text <= 0 Then l.Visibility = Windows.Visibility.Hidden
            l.Y1 = 0
            l.Y2 = YVideoTop(updMatH.Text, CanvasPP, updMatH.Text)
            l.X1 = XVideo(updMatW.Text - updRightB.Text, CanvasPP, updMatW.Text)
            l.X2 = XVideo(updMatW.Text - updRightB.Text, CanvasPP, updMatW.Text)
            l.Opacity = 0.5
            l.StrokeThickness = 1
            l.Stroke = New SolidColorBrush(Colors.Green)
            l.StrokeDashArray = myLineDash
            l.StrokeDashCap = PenLineCap.Square
            CanvasPP.Children.Add(l)


            Dim llv As New Line
            llv.Y1 = YVideoTop(updTopB.Text, CanvasPP, updMatH.Text)
            llv.Y2 = YVideoTop(updMatH.Text - updBottomB.Text, CanvasPP, updMatH.Text)
            ' The vertical centre line lies midway between the left margin and the right edge
            ' minus the right margin. For example, W 200, left 10, right 30 give (10 + 170) / 2 =
            ' 90.
            llv.X1 = XVideo((CDbl(updLeftB.Text) + (CDbl(updMatW.Text) - CDbl(updRightB.Text))) / 2, CanvasPP, updMatW.Text)
            llv.X2 = XVideo((CDbl(updLeftB.Text) + (CDbl(updMatW.Text) - CDbl(updRightB.Text))) / 2, CanvasPP, updMatW.Text)
            llv.Opacity = 0.2
            llv.StrokeThickness = 1
            llv.Stroke = New SolidColorBrush(Colors.Green)
            CanvasPP.Children.Add(llv)
            ' A ZIndex of -10 draws the centre lines behind the canvas's other children.
            Panel.SetZIndex(llv, -10)


            Dim llo As New Line
            ' The horizontal centre line lies midway between the top margin and the height minus
            ' the bottom margin, converted with YVideoTop.
            llo.Y1 = YVideoTop((CDbl(updTopB.Text) + (updMatH.Text - CDbl(updBottomB.Text))) / 2, CanvasPP, updMatH.Text)
            llo.Y2 = YVideoTop((CDbl(updTopB.Text) + (updMatH.Text - CDbl(updBottomB.Text))) / 2, CanvasPP, updMatH.Text)
            llo.X1 = YVideoTop(updLeftB.Text, CanvasPP, updMatH.Text)
            llo.X2 = XVideo(updMatW.Text - CDbl(updRightB.Text), CanvasPP, updMatW.Text)
            llo.Opacity = 0.2
            llo.StrokeThickness = 1
            llo.Stroke = New SolidColorBrush(Colors.Green)
            CanvasPP.Children.Add(llo)
            Panel.SetZIndex(llo, -10)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Enter or Tab in the top field copies its value to the bottom, left and right fields before
    ''' redrawing. A uniform margin can therefore be set from one field. F1 opens help topic 18.
    ''' </summary>
    Private Sub updTopB_KeyDown(sender As Object, e As KeyEventArgs) Handles updTopB.KeyDown
        If e.Key = Windows.Input.Key.Enter Or e.Key = Windows.Input.Key.Tab Then
            updBottomB.Text = updTopB.Text
            updLeftB.Text = updTopB.Text
            updRightB.Text = updTopB.Text
            SetBorder()
            AutoSize(False)
        End If
        If e.Key = Windows.Input.Key.F1 Then Lingua.OpenHelp(18)

    End Sub

    Private Sub updTopB_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updTopB.ButtonClick
        updBottomB.Text = updTopB.Text
        updLeftB.Text = updTopB.Text
        updRightB.Text = updTopB.Text
        SetBorder()
        AutoSize(False)
    End Sub

    ''' <summary>
    ''' This handler is shared by the bottom, left and right fields. It redraws without copying any
    ''' values.
    ''' </summary>
    Private Sub updBottomB_KeyDown(sender As Object, e As KeyEventArgs) Handles updBottomB.KeyDown, updLeftB.KeyDown, updRightB.KeyDown
        If e.Key = Windows.Input.Key.Enter Or e.Key = Windows.Input.Key.Tab Then
            SetBorder()
            AutoSize(False)
            ' Tab from the right field moves focus to the material width field. DoEvents between
            ' the steps lets the dispatcher finish pending work, and Handled stops the default Tab
            ' navigation.
            If e.Key = Windows.Input.Key.Tab And sender.name.ToString.ToUpper.Contains("RIGHT") Then
                DoEvents(Dispatcher)
                DirectCast(updMatW, UIElement).Focus()
                DoEvents(Dispatcher)
                updMatW.internalFocus()

                DoEvents(Dispatcher)
                e.Handled = True
            End If
        End If
        If e.Key = Windows.Input.Key.F1 Then Lingua.OpenHelp(18)

    End Sub

    Private Sub updBottomB_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updBottomB.ButtonClick, updLeftB.ButtonClick, updRightB.ButtonClick
        SetBorder()
        AutoSize(False)
    End Sub

    ''' <summary>
    ''' Leaving the top field also copies its value to all other sides. Each time focus leaves it,
    ''' any separately edited bottom, left or right margin is overwritten.
    ''' </summary>
    Private Sub updTopB_LostFocus(sender As Object, e As RoutedEventArgs) Handles updTopB.LostFocus
        updBottomB.Text = updTopB.Text
        updLeftB.Text = updTopB.Text
        updRightB.Text = updTopB.Text
        SetBorder()
        AutoSize(False)
    End Sub

    ''' <summary>
    ''' Losing focus on the other side fields only redraws the guides and resizes.
    ''' </summary>
    Private Sub updBottomB_LostFocus(sender As Object, e As RoutedEventArgs) Handles updBottomB.LostFocus, updLeftB.LostFocus, updRightB.LostFocus
        SetBorder()
        AutoSize(False)
    End Sub


End Class
