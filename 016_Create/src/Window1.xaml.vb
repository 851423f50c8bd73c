' Handles three editing actions on the CanvasPP canvas: grouping or ungrouping selected images,
' inserting a new text element, and rebuilding the selected text element while its string is
' edited. Once past its input checks, each action calls addStepToUndoRedoList(True), sets UNDO to
' False while it removes and adds canvas children and PassElement entries, then sets UNDO back to
' True when it finishes. Grouping merges the selected images' drawings into one DrawingGroup image
' and tags every selected PassElement with a fresh group number. Ungrouping splits such an image
' into one image per child DrawingGroup and drops the last group number. Text insertion calls
' cmdGroup_Click in box mode, so the exploded figures end up as one group.
Imports System.Windows.Ink
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows

Imports VStudioClass
Imports _0_WPFLibrary
Imports System.Windows.Markup
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Linq
Imports SharpVectors.Converters

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' The Testo that txtText_TextChanged rebuilds; its position, initial size, current size and
    ''' font settings are copied into the replacement, and the handler does nothing while it is
    ''' Nothing.
    ''' </summary>
    Dim SelectedTest As Testo







    ''' <summary>
    ''' Chooses by selection size: with none it does nothing, with one image it splits it as a
    ''' group, and with two or more it merges them. The single-image branch assumes selectedElement
    ''' is an Image whose source is a DrawingImage holding a DrawingGroup, or the casts throw.
    ''' </summary>
    Private Sub cmdGroup_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdGroup.Click

        RimuoviFanAdorner()
        addStepToUndoRedoList(True)
        UNDO = False
        Select Case selectedElements.Count
            Case 0
                ' Nothing was changed, so the undo flag is restored before leaving.
                UNDO = True
                Exit Sub
            Case 1
                ' Opacity of exactly 0.99 marks a drawing that is left whole; the grouping branch
                ' below gives merged images opacity 100, so they never match this test.
                If CType(CType(CType(selectedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = 0.99 Then
                    'Se si preme pulsante UnGroup dopo aver effettuato un fanproduction non deve accadere nulla
                    Dim uri As New Uri("immagini\Igroup.ico", UriKind.Relative)
                    imgGroup.Source = New BitmapImage(uri)
                    UNDO = True
                    Exit Sub
                End If
                For Each pelem As PassElement In SelectedPassElements
                    ' Group numbers are appended when grouping, so removing the last entry undoes
                    ' the most recent grouping; e.g. Groups {2, 5} becomes {2} and the element
                    ' still belongs to group 2.
                    pelem.Groups.RemoveAt(pelem.Groups.Count - 1)
                Next
                'Eliminare grafica grezza
                Dim mydg As New List(Of DrawingGroup)
                ' Only direct DrawingGroup children are kept and each becomes a separate image;
                ' any other kind of drawing placed directly in the group is not re-added.
                For Each dr As Drawing In CType(CType(CType(selectedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Children
                    If TypeOf (dr) Is DrawingGroup Then
                        mydg.Add(CType(dr, DrawingGroup))
                    End If
                Next
                ' The old image is removed before the pieces are added, so the pieces end up as
                ' the last children of the canvas, which the reselection loop relies on.
                CanvasPP.Children.Remove(selectedElement)
                'Disegnare la grafica raffinata
                For i = 0 To mydg.Count - 1
                    Dim dg As New DrawingGroup
                    dg = mydg(i)

                    Dim img As New Image
                    Dim id As New DrawingImage
                    id.Drawing = dg
                    img.Source = id
                    CanvasPP.Children.Add(img)
                    ' A piece at opacity 0.99 refreshes the info label of only the first
                    ' PassElement found inside it; other pieces get a new adorner label sized from
                    ' the combined bounds of every PassElement they contain.
                    If DrGr(img).Opacity = 0.99 Then
                        For Each pxx As PassElement In MyPassP.PassElements
                            'verificare se il pelem appartiene all'img
                            If UiElementContainsPassElement(pxx, DrGr(img)) Then
                                pxx.RefreshInfoLabel(img)
                                Exit For
                            End If
                        Next
                    Else
                        'crea info label
                        If VSettings.ShowPelLabel Then
                            Dim L As New List(Of PassElement)
                            For Each pxx As PassElement In MyPassP.PassElements
                                'verificare se il pelem appartiene all'img
                                If UiElementContainsPassElement(pxx, DrGr(img)) Then
                                    L.Add(pxx)
                                End If
                            Next
                            Dim mylabel As New Label()
                            mylabel.Content = Format(MultiSelectBoundRealFromList(L).Width, VSettings.FormatString) & " X " & Format(MultiSelectBoundRealFromList(L).Height, VSettings.FormatString)
                            Dim myLabelAdorner As AdornerLayer = AdornerLayer.GetAdornerLayer(img)
                            Dim labelAdorner As New LabelAdorner.LAbelAdorner(img, mylabel)
                            myLabelAdorner.Add(labelAdorner)
                        End If
                    End If
                    img.BitmapEffect = Bevel(0, 250, 0, 0)
                    Dim p As New Point
                    ' The point MinXYGroup returns for this drawing, starting from (10000, 10000),
                    ' becomes the image's Canvas left and top.
                    p = MinXYGroup(dg, New Point(10000, 10000), True)

                    Canvas.SetLeft(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), p.X)
                    Canvas.SetTop(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), p.Y)
                Next

                DeselectAll()
                ' The pieces are the last mydg.Count children; e.g. with 10 children and 3 pieces,
                ' indexes 9, 8 and 7 are selected. If no DrawingGroup child was found, the loop
                ' does not run.
                For i As Integer = CanvasPP.Children.Count - 1 To CanvasPP.Children.Count - mydg.Count Step -1
                    SelectUIElement(CanvasPP.Children(i), False)
                Next
                AggiornaInterfaccia()
            Case Is > 1
                Dim uri As New Uri("immagini\Igroup.ico", UriKind.Relative)
                imgGroup.Source = New BitmapImage(uri)

                ' The new group number is one above the highest existing code; if the highest is
                ' 4, every selected PassElement gets 5 appended.
                Dim numgp As Integer = MaxCodeGroup(Nothing) + 1
                For Each pelem As PassElement In SelectedPassElements
                    pelem.Groups.Add(numgp)
                Next
                SetZindex()
                ' Sorting by ascending ZIndex before adding the drawings keeps the stacking order
                ' inside the merged image, since later children of a DrawingGroup are drawn over
                ' earlier ones.
                selectedElements.Sort(Function(ui1, ui2) Panel.GetZIndex(ui1).CompareTo(Panel.GetZIndex(ui2)))
                Dim dg As New DrawingGroup
                For j As Int64 = 0 To selectedElements.Count - 1
                    Dim myel As UIElement = selectedElements(j)
                    dg.Children.Add(CType(CType(myel, Image).Source, DrawingImage).Drawing)
                Next
                ' Opacity 100 differs from the 0.99 marker, so the single-selection branch can
                ' split this image again.
                dg.Opacity = 100
                For j As Int64 = 0 To selectedElements.Count - 1
                    Dim myel As UIElement = selectedElements(j)
                    CanvasPP.Children.Remove(myel)
                Next
                Dim img As New Image()
                Dim id As New DrawingImage()
                id.Drawing = dg
                img.Source = id

                img.BitmapEffect = Bevel(0, 250, 0, 0)

                CanvasPP.Children.Add(img)
                If VSettings.ShowPelLabel Then
                    Dim mylabel As New Label()
                    ' The bounds come from MultiSelectBoundReal while selectedElements still lists
                    ' the merged images, before DeselectAll runs.
                    mylabel.Content = Format(MultiSelectBoundReal(False).Width, VSettings.FormatString) & " X " & Format(MultiSelectBoundReal(False).Height, VSettings.FormatString)
                    Dim myLabelAdorner As AdornerLayer = AdornerLayer.GetAdornerLayer(img)
                    Dim labelAdorner As New LabelAdorner.LAbelAdorner(img, mylabel)
                    myLabelAdorner.Add(labelAdorner)
                End If
                Dim p As New Point
                p = MinXYGroup(dg, New Point(10000, 10000), True)
                Canvas.SetLeft(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), p.X)
                Canvas.SetTop(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), p.Y)
                DeselectAll()
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()

        End Select
        ' After either branch, z-indexes are reassigned and, in wireframe mode, everything is
        ' redrawn so the new images match.
        SetZindex()
        If WireFrame Then
            RedrawAllforWireFrame()
        End If
        UNDO = True
    End Sub
    '---------------------------------------------------------------------------------------------------------------
    'Inserisci Testo();
    '---------------------------------------------------------------------------------------------------------------
    Private Sub cmdText_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdText.Click
        txtText.Text = txtText.Text.Trim
        ' An empty entry inserts nothing; the box is refilled with the sample text ABC123 instead.
        If txtText.Text.Trim = "" Then
            txtText.Text = "ABC123"
            Exit Sub
        End If
        RimuoviFanAdorner()
        addStepToUndoRedoList(True)
        UNDO = False
        Dim MyText As Testo
        ' Font family 0 builds the text from a size, using 60 mm when the size box holds zero or
        ' less. Other families take outlines from SelnovelFontText at a 40 mm size, and family 2
        ' is marked not cuttable.
        If cboFontFamily.SelectedIndex = 0 Then
            If updTextSize.Text <= 0 Then
                MyText = New Testo(ConvertUM("mm", 60), updLeftB.Text, updBottomB.Text, txtText.Text, cboTextFont.Text, cboFontFamily.SelectedIndex, chkTextInternal.IsChecked)

            Else
                MyText = New Testo(updTextSize.Text, updLeftB.Text, updBottomB.Text, txtText.Text, cboTextFont.Text, cboFontFamily.SelectedIndex, chkTextInternal.IsChecked)
            End If
        Else
            Dim mypg As PathGeometry
            mypg = SelnovelFontText(txtText.Text, cboTextFont.Text)
            ' No outline figures means the text gave nothing to draw, so the sample text is
            ' restored and no element is added.
            If mypg.Figures.Count = 0 Then
                txtText.Text = "ABC123"
                Exit Sub
            Else
                MyText = New Testo(mypg, ConvertUM("mm", 40), updLeftB.Text, updBottomB.Text, txtText.Text, cboTextFont.Text, cboFontFamily.SelectedIndex, chkTextInternal.IsChecked)
                If cboFontFamily.SelectedIndex = 2 Then
                    MyText.Cuttable = False
                End If
            End If
        End If
        ' Unless DynamicOutside is set, auto-sized or outline text is fitted to the width between
        ' the left and right borders. Both factors reduce to MaxLetterWidth / Width, so the aspect
        ' ratio is kept: a 500 wide mat with borders of 50 and text 100 by 25 gives MaxLetterWidth
        ' 400, ratio 4, ScaleX = ScaleY = 4, result 400 by 100.
        If Not VSettings.DynamicOutside And (updTextSize.Text <= 0 Or cboFontFamily.SelectedIndex <> 0) Then
            Dim sc As New System.Windows.Media.ScaleTransform
            Dim MaxLetterWidth As Double = updMatW.Text - (CDbl(updLeftB.Text) + CDbl(updRightB.Text))
            Dim matw As Double = updMatW.Text
            Dim w As Double = updMatW.Text
            Dim h As Double = CDbl(updTopB.Text) + CDbl(updBottomB.Text)
            Dim ratio As Double = MyText.Width / MyText.Height
            sc.ScaleX = MaxLetterWidth / MyText.Width
            sc.ScaleY = (MaxLetterWidth / ratio) / MyText.Height
            MyText.Scale(sc)

        End If
        Dim mylayer As Integer = GetMaxLayer()
        Dim mylayers As New List(Of Short)
        mylayers.Add(mylayer)
        ' Text with two geometries gets a second layer entry on the same top layer, one entry per
        ' geometry.
        If MyText.PathGeo.Count = 2 Then
            mylayers.Add(mylayer)
        End If
        Dim mycuts As New List(Of VStudioClass.EnumClass.TypeOfCut)
        Dim myutils As New List(Of String)

        ' With two geometries, the first takes the internal cut and tool, or the external ones in
        ' box mode, and the second always takes the external cut and tool.
        If MyText.PathGeo.Count = 2 Then
            If MyPassP.isBox Then
                mycuts.Add(VSettings.TextCutModeExt)
                myutils.Add(VSettings.TextToolExt)
            Else
                mycuts.Add(VSettings.TextCutModeInt)
                myutils.Add(VSettings.TextToolInt)
            End If
            mycuts.Add(VSettings.TextCutModeExt)
            myutils.Add(VSettings.TextToolExt)

        Else
            mycuts.Add(VSettings.TextCutModeExt)
            myutils.Add(VSettings.TextToolExt)
            ' Single-geometry family 2 text falls back to cut_out with that cut type's default
            ' tool when the external mode is v_out_rs, v_out_rd or inchiostro.
            If cboFontFamily.SelectedIndex = 2 And (VSettings.TextCutModeExt = EnumClass.TypeOfCut.v_out_rs Or VSettings.TextCutModeExt = EnumClass.TypeOfCut.v_out_rd Or VSettings.TextCutModeExt = EnumClass.TypeOfCut.inchiostro) Then
                mycuts.Clear()
                myutils.Clear()
                mycuts.Add(EnumClass.TypeOfCut.cut_out)
                myutils.Add(GetToolDefaultPerTipoTaglio(EnumClass.TypeOfCut.cut_out))
            End If
        End If

        Dim myPassEl As New PassElement(MyText, mylayers, mycuts, myutils)
        myPassEl.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(myPassEl)
        ' The new text's image is taken as the last canvas child.
        SelectUIElement(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), True)
        AggiornaInterfaccia()
        AutoSize(False)
        UNDO = True
        ' DoEvents lets the dispatcher process pending work before focus returns to the text box
        ' with its contents selected for the next entry.
        DoEvents(Me.Dispatcher)
        txtText.Focus()
        txtText.SelectAll()
        If MyPassP.isBox Then
            ' In box mode the text is exploded into figures. Every child from the text image's old
            ' index to the end is selected and passed to cmdGroup_Click, which merges them into
            ' one image and records its own undo step.
            Dim countChildren As Integer = CanvasPP.Children.Count - 1
            esplodiFigurePerScatole()
            DeselectAll()
            For ix As Integer = countChildren To CanvasPP.Children.Count - 1
                SelectUIElement(CanvasPP.Children(ix), False)
            Next
            Me.cmdGroup_Click(Me, Nothing)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
            AggiornaInterfaccia()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the selected text element on each edit, keeping its position, font settings, layer,
    ''' cut types, tools and any resize the user applied.
    ''' </summary>
    Private Sub txtText_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtText.TextChanged
        ' Runs only when exactly one PassElement is selected and its TemplateCode is TESTO in any
        ' letter case.
        If SelectedPassElements.Count <> 1 OrElse SelectedPassElements.Item(0).TemplateCode.ToUpper <> "TESTO" Then Exit Sub
        If EnableTextChanged Then
            If SelectedTest Is Nothing Then Exit Sub
            addStepToUndoRedoList(True)
            UNDO = False
            Dim mytxt As Object
            ' A blank box is rebuilt as an underscore, so the element is never built from an empty
            ' string.
            If txtText.Text.Trim = "" Then
                mytxt = "_"
            Else
                mytxt = txtText.Text.Trim
            End If
            Dim oldPosition As Point = SelectedTest.Position
            Dim oldWidth As Double = SelectedTest.InitialWidth
            Dim oldHeight As Double = SelectedTest.InitialHeight
            Dim TextSize As Double = SelectedTest.DimensioneFont
            Dim TextFont As String = SelectedTest.NomeFont
            Dim TextFontFamily As Integer = SelectedTest.FontFamily
            Dim TextInternal As Integer = SelectedTest.InternalMode
            Dim NewCutType As EnumClass.TypeOfCut
            ' An element with two apertures keeps its first aperture's cut type for the inner
            ' geometry; otherwise the internal text default is used, in case the new string yields
            ' two geometries.
            If SelectedPassElements(0).Apertures.Count = 2 Then
                NewCutType = SelectedPassElements(0).Apertures(0).CutType
            Else
                NewCutType = VSettings.TextCutModeInt
            End If
            ' The old image and PassElement are removed before the replacement is drawn, so the
            ' new image is the last canvas child when it is selected.
            CanvasPP.Children.Remove(selectedElement)
            Dim oldLayer As Integer = SelectedPassElements(0).Apertures(0).Layer
            MyPassP.PassElements.Remove(SelectedPassElements(0))
            Dim NewText As Testo
            If TextFontFamily = 0 Then
                NewText = New Testo(TextSize, oldPosition.X, oldPosition.Y, mytxt, TextFont, TextFontFamily, TextInternal)
            Else
                Dim pg As PathGeometry = SelnovelFontText(CStr(mytxt), TextFont)
                NewText = New Testo(pg, ConvertUM("mm", 40), oldPosition.X, oldPosition.Y, CStr(mytxt), TextFont, TextFontFamily, TextInternal)
                If TextFontFamily = 2 Then NewText.Cuttable = False
            End If
            ' Reapplies the user's resize as the current size divided by the size at creation;
            ' e.g. InitialWidth 80 stretched to 120 gives ScaleX 1.5 on the new text.
            Dim sc As New System.Windows.Media.ScaleTransform(SelectedTest.Width / oldWidth, SelectedTest.Height / oldHeight)
            NewText.Scale(sc)

            Dim mylayers As New List(Of Short)
            mylayers.Add(oldLayer)
            If NewText.PathGeo.Count = 2 Then
                mylayers.Add(oldLayer)
            End If
            Dim mycuts As New List(Of VStudioClass.EnumClass.TypeOfCut)
            If NewText.PathGeo.Count = 2 Then
                mycuts.Add(NewCutType)
            End If
            ' The outer cut type and tool always come from the old element's last aperture.
            mycuts.Add(SelectedPassElements(0).Apertures(SelectedPassElements(0).Apertures.Count - 1).CutType)
            Dim myutils As New List(Of String)
            If NewText.PathGeo.Count = 2 Then
                If SelectedPassElements(0).Apertures.Count = 2 Then
                    myutils.Add(SelectedPassElements(0).Apertures(0).UtensileCode)
                Else
                    myutils.Add(VSettings.TextToolInt)
                End If
            End If

            myutils.Add(SelectedPassElements(0).Apertures(SelectedPassElements(0).Apertures.Count - 1).UtensileCode)
            Dim mypel As New PassElement(NewText, mylayers, mycuts, myutils)
            mypel.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            MyPassP.PassElements.Add(mypel)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
            ' The interface refresh is skipped while the box is blank or ends in a space.
            If txtText.Text.Trim <> "" And Not txtText.Text.EndsWith(" ") Then
                AggiornaInterfaccia()
            End If

            AutoSize(False)
            UNDO = True
        End If

    End Sub

End Class
