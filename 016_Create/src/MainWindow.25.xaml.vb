' Collects per-row layer settings from the layer grid, manages the selection of images on
' CanvasPP, and computes bounding rectangles of the drawings behind those images. selectedElements
' holds the selected images and SelectedPassElements holds the pass elements read from their
' DrawingGroups. Selection code keeps both lists in step, and the bound functions read
' selectedElements. DeselectAll clears this shared state and is called by SelectUIElement first
' when a single selection is asked for. The wireframe and normal modes differ in whether adorners
' are built and whether the canvas is redrawn.
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Markup
Imports _0_WPFLibrary
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports System.Windows.Documents
Imports Create.VariabiliGlobali
Imports System.Math
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports System.Threading.Thread

Partial Public Class MainWindow
    Inherits Window

#Region "layer"

    ''' <summary>
    ''' Builds one distance per checked layer row but reads only rows 2 to 9, so row 1 never adds an
    ''' entry. Text that does not convert to Double is stored as 0 instead of failing. With rows 1,
    ''' 2 and 4 checked, the list has two entries, from rows 2 and 4, which is one fewer than
    ''' RiempiListaLayer returns.
    ''' </summary>
    Private Function RiempiListaDistanze() As List(Of Double)
        Dim temp As New List(Of Double)
        Dim childcount As Integer = VisualTreeHelper.GetChildrenCount(grdLayers)

        For i As Integer = 2 To 9
            ' IsChecked is a nullable Boolean, so an indeterminate (Nothing) state fails the If
            ' test and the row is skipped.
            If CType(LayerGetObject("CHKL", i), CheckBox).IsChecked Then
                Try
                    temp.Add(CDbl(CType(LayerGetObject("UPDL", i), MyTextBox.UserControl1).Text))
                Catch ex As Exception
                    temp.Add(0)
                End Try

            End If
        Next

        Return temp
    End Function

    ''' <summary>
    ''' Counts layers as a contiguous run starting at row 1, stopping at the first unchecked row
    ''' from 2 upward and returning the row before it. With rows 2 and 3 checked and row 4 unchecked
    ''' it returns 3, even if rows 5 to 9 are checked. It returns 9 when all rows are checked and 1
    ''' when row 2 is unchecked.
    ''' </summary>
    Private Function NumeroLayerAttivi() As Integer

        Dim childcount As Integer = VisualTreeHelper.GetChildrenCount(grdLayers)

        For i As Integer = 2 To 9
            If Not CType(LayerGetObject("CHKL", i), CheckBox).IsChecked Then
                Return i - 1
            End If
        Next

        Return 9
    End Function
    ''' <summary>
    ''' Collects the layer code of each checked row from 1 to 9, in row order, so entries line up by
    ''' index with riempiListaTypeOfCut. CShort raises an exception on text that is not a number in
    ''' Short range, and nothing here catches it.
    ''' </summary>
    Private Function RiempiListaLayer() As List(Of Short)
        Dim temp As New List(Of Short)
        Dim childcount As Integer = VisualTreeHelper.GetChildrenCount(grdLayers)

        For i As Integer = 1 To 9
            If CType(LayerGetObject("CHKL", i), CheckBox).IsChecked Then

                temp.Add(CShort(CType(LayerGetObject("TXTL", i), TextBox).Text))

            End If
        Next

        Return temp
    End Function

    ''' <summary>
    ''' Maps each checked row's combo box position straight to a TypeOfCut value, so the combo items
    ''' must stay in the enum's order. A row with nothing selected yields -1 cast to TypeOfCut.
    ''' </summary>
    Private Function riempiListaTypeOfCut() As List(Of TypeOfCut)
        Dim temp As New List(Of TypeOfCut)
        Dim childcount As Integer = VisualTreeHelper.GetChildrenCount(grdLayers)

        For i As Integer = 1 To 9
            If CType(LayerGetObject("CHKL", i), CheckBox).IsChecked Then
                temp.Add(CType(CType(LayerGetObject("CBOL", i), ComboBox).SelectedIndex, TypeOfCut))
            End If
        Next

        Return temp
    End Function


#End Region
#Region "FunzioniSelezione"

    ''' <summary>
    ''' Clears the whole selection: the fan adorner, both selection lists, the selected flag and the
    ''' resizing adorner on each canvas child. Failures while removing adorners are swallowed. Only
    ''' the wireframe branch resets isSelected and redraws.
    ''' </summary>
    Private Sub DeselectAll()
        If WireFrame Then
            RimuoviFanAdorner()
            ' Flags are reset before SelectedPassElements is cleared, because after the Clear the
            ' elements can no longer be reached through the list.
            For Each el As PassElement In SelectedPassElements
                el.isSelected = False
            Next
            VariabiliGlobali.selectedElements.Clear()
            SelectedPassElements.Clear()
            selected = False

            Try


                For Each el As UIElement In CanvasPP.Children

                    RimuoviResizingAdorner(el, False)

                Next
            Catch ex As Exception

            End Try

            ' The redraw comes last so the wireframe reflects the cleared isSelected flags.
            RedrawAllforWireFrame()
        Else
            RimuoviFanAdorner()
            VariabiliGlobali.selectedElements.Clear()
            SelectedPassElements.Clear()
            selected = False
            Try
                For Each el As UIElement In CanvasPP.Children
                    RimuoviResizingAdorner(el, False)
                Next


            Catch ex As Exception

            End Try

        End If
    End Sub
    ''' <summary>
    ''' Adds an image to the selection, dropping the previous selection first when SingleSelect is
    ''' True. Whenever an element is added, SelectedPassElements is rebuilt from every selected
    ''' image rather than appended to, which keeps the two lists consistent.
    ''' </summary>
    Private Sub SelectUIElement(ByVal SelectedUiElement As UIElement, ByVal SingleSelect As Boolean)
        If WireFrame Then
            If SingleSelect Then
                DeselectAll()
            End If
            selectedElement = SelectedUiElement
            selectedElements.Add(selectedElement)
            selected = True
            SelectedPassElements.Clear()
            ' Each selected element is cast to Image, and RiempiSelectedPassElemets reads the
            ' DrawingGroup behind its DrawingImage.
            For Each el As Image In selectedElements
                RiempiSelectedPassElemets(CType(CType(el.Source, DrawingImage).Drawing, DrawingGroup))
            Next

            AggiornaStatusBar()
            RedrawAfterSelectionWireFrame()
        Else
            If SingleSelect Then
                DeselectAll()
            End If
            ' When misurino ends up True, nothing is added. An image tagged "MISURINO" cannot join
            ' a non-empty selection. Nothing can join a selection whose single element's first
            ' pass element has template code S999 or S998.
            Dim misurino As Boolean = False

            If selectedElements.Count >= 1 Then
                If CType(SelectedUiElement, Image).Tag = "MISURINO" Then
                    misurino = True
                End If
            End If

            If selectedElements.Count = 1 Then
                If SelectedPassElements.Item(0).TemplateCode = "S999" Or SelectedPassElements.Item(0).TemplateCode = "S998" Then
                    misurino = True
                End If

            End If

            If Not misurino Then


                ' Only the first element of a new selection is marked as the spacing reference,
                ' and AsSpacingReference passes that mark on to the adorner.
                If selectedElements.Count = 0 Then

                    DrawingGroupExtendedProperty.SetAsSpacingReference(SelectedUiElement, True)

                End If


                selectedElement = SelectedUiElement
                selectedElements.Add(selectedElement)

                ' The adorner layer is kept in alayer. It receives a ResizingAdorner wired with
                ' the axis lists just refreshed by AggiornaListeAssi and with the canvas. The
                ' adorner's Resize and ResizeCompleted events are routed to this window.
                alayer = AdornerLayer.GetAdornerLayer(selectedElement)

                Dim ra As New adorners.ResizingAdorner(selectedElement, AsSpacingReference(SelectedUiElement))

                AggiornaListeAssi()
                ra.assix = AssiX
                ra.assixc = AssiXC
                ra.assiy = AssiY
                ra.assiyc = AssiYC
                ra.canv = CanvasPP

                AddHandler ra.Resize, AddressOf ResizeFromAdorner
                AddHandler ra.ResizeCompleted, AddressOf ResizeFromAdornerCompleted
                alayer.Add(ra)

                selected = True
                SelectedPassElements.Clear()
                For Each el As Image In selectedElements
                    RiempiSelectedPassElemets(CType(CType(el.Source, DrawingImage).Drawing, DrawingGroup))
                Next
                ' With several pass elements selected, the rotation slider and text are reset to
                ' 0, unless NonAggiornareSlideRotation is set. ScatenaSelectionChangedComboBox is
                ' False during the reset and True again afterwards, so handlers that check it can
                ' tell the change came from here.
                If SelectedPassElements.Count > 1 And Not NonAggiornareSlideRotation Then
                    ScatenaSelectionChangedComboBox = False
                    sldRotate.Value = 0
                    updrotate.Text = 0
                    ScatenaSelectionChangedComboBox = True
                End If
                AggiornaStatusBar()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Searches a drawing tree recursively for the pass element's drawing. A group with Opacity
    ''' exactly 0.99 is a leaf, and it matches when the first child of its last child is the same
    ''' object as the first aperture's GeoDrawVideo. Any other group is searched through its
    ''' children, which must all be DrawingGroups for the loop's cast to succeed.
    ''' </summary>
    Private Function UiElementContainsPassElement(ByRef Pelem As PassElement, ByRef Uielem As DrawingGroup) As Boolean
        If Uielem.Opacity = 0.99 Then
            If Pelem.Apertures.Item(0).GeoDrawVideo Is CType(Uielem.Children(Uielem.Children.Count - 1), DrawingGroup).Children(0) Then
                Return True
            Else
                Return False
            End If
        Else
            For Each dchild As DrawingGroup In Uielem.Children
                If UiElementContainsPassElement(Pelem, dchild) Then
                    Return True
                End If
            Next
            Return False
        End If

    End Function

    ''' <summary>
    ''' intemp refers to the same list object, so the sort and the Reverse both act on the caller's
    ''' list in place, ordering it by bounds area with the largest first. For example, areas 4, 10
    ''' and 6 sort to 4, 6, 10 and reverse to 10, 6, 4.
    ''' </summary>
    Private Sub OrdinaDG(ByRef lista As List(Of DrawingGroup))
        Dim intemp = lista
        intemp.Sort(Function(ui1, ui2) (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo(ui2.Bounds.Width * ui2.Bounds.Height))
        lista.Reverse()
    End Sub

    ''' <summary>
    ''' Wraps the given drawings into one new image with a bevel effect on CanvasPP. An empty list
    ''' adds nothing.
    ''' </summary>
    Private Sub CreateGroup(ByVal lista As List(Of DrawingGroup))
        If lista.Count = 0 Then Exit Sub
        Dim GrTemp As New DrawingGroup

        ' The largest drawings go in first, and a DrawingGroup renders its children in order, so
        ' smaller drawings are drawn over larger ones.
        OrdinaDG(lista)


        For i As Long = 0 To lista.Count - 1
            GrTemp.Children.Add(lista(i))
        Next
        ' Any Opacity other than 0.99 makes UiElementContainsPassElement search this group's
        ' children instead of treating it as a leaf.
        GrTemp.Opacity = 100

        Dim img As New Image

        Dim dis As New DrawingImage

        dis.Drawing = GrTemp

        img.Source = dis

        img.BitmapEffect = Bevel(0, 250, 0, 0)

        CanvasPP.Children.Add(img)

        ' The size label shows MultiSelectBoundReal rather than a value computed from this group,
        ' so that field must be set before the call.
        If VariabiliGlobali.VSettings.ShowPelLabel Then
            Dim ll As New Label()
            ll.Content = Format(MultiSelectBoundReal.Width, VariabiliGlobali.VSettings.FormatString) + " X " + Format(MultiSelectBoundReal.Height, VariabiliGlobali.VSettings.FormatString)
            Dim padorn As AdornerLayer = AdornerLayer.GetAdornerLayer(img)
            Dim ad As New LabelAdorner.LAbelAdorner(img, ll)
            padorn.Add(ad)
        End If

        ' The new image is the last canvas child, so it is placed at the group's smallest X and Y
        ' as found by TrasformGeo.MinXYGroup.
        Dim mp As Point = Nothing
        mp = TrasformGeo.MinXYGroup(GrTemp, New Point(10000, 10000), True)

        Canvas.SetLeft(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), mp.X)
        Canvas.SetTop(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), mp.Y)

    End Sub

    ''' <summary>
    ''' Gathers the distinct group codes used by the given elements, sorted ascending. For example,
    ''' elements with groups {3, 1} and {1, 5} give 1, 3, 5.
    ''' </summary>
    Private Sub FillGroupsToPaste(ByVal ListaPel As List(Of PassElement))
        GroupsToPaste.Clear()
        For Each p As PassElement In ListaPel
            For Each gr As Integer In p.Groups
                If Not GroupsToPaste.Contains(gr) Then
                    GroupsToPaste.Add(gr)
                End If
            Next
        Next
        GroupsToPaste.Sort()
    End Sub
    ''' <summary>
    ''' Returns the largest group code, reading only the last entry of each element's Groups. With
    ''' no list, every pass element of MyPassP is scanned. Elements without groups are skipped, and
    ''' 0 is returned when none has any.
    ''' </summary>
    Private Function MaxCodeGroup(Optional ByVal ListaPel As List(Of PassElement) = Nothing) As Integer
        Dim temp As Integer = 0
        If ListaPel Is Nothing Then
            For Each p As PassElement In VariabiliGlobali.MyPassP.PassElements
                If p.Groups.Count <> 0 Then
                    If p.Groups.Item(p.Groups.Count - 1) > temp Then
                        temp = p.Groups.Item(p.Groups.Count - 1)
                    End If
                End If
            Next
            Return temp
        End If

        For Each p As PassElement In ListaPel
            If p.Groups.Count <> 0 Then
                If p.Groups.Item(p.Groups.Count - 1) > temp Then
                    temp = p.Groups.Item(p.Groups.Count - 1)
                End If
            End If
        Next
        Return temp


    End Function


    ''' <summary>
    ''' Computes the bounding rectangle of the selected images, or of every Image on CanvasPP when
    ''' AllChildren is True, converted to real units by XReal and YReal. The Y values are paired
    ''' crosswise. The Min point takes the smallest X with the largest value of MinY minus PEN_SIZE
    ''' plus height. The Max point takes the largest X with the smallest value of MaxY minus height
    ''' plus PEN_SIZE. For MinY 20, height 30 and PEN_SIZE 1, the first candidate is 49.
    ''' </summary>
    Private Function MultiSelectBound(Optional AllChildren As Boolean = False) As Rect
        ' The X sentinels start at plus and minus one million. The Min point's Y starts at 0 and
        ' the Max point's Y at one million, because its min Y is searched as a maximum and its max
        ' Y as a minimum. With nothing to measure, these sentinels go unchanged into the
        ' conversion.
        Dim OrigBoundMin As New Point(1000 * 1000, 0)
        Dim OrigBoundMax As New Point(-1000 * 1000, 1000 * 1000)

        Dim ElBounds As DrawingGroup
        Dim Min As Point

        If Not AllChildren Then
            For Each childimage As Image In selectedElements
                ElBounds = CType(CType(childimage.Source, DrawingImage).Drawing, DrawingGroup)
                Min = TrasformGeo.MinXYGroup(ElBounds, New Point(1000000, 1000000))
                If Min.X < OrigBoundMin.X Then OrigBoundMin.X = Min.X
                If Min.Y - CostantiGlobali.PEN_SIZE + CType(CType(childimage.Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height > OrigBoundMin.Y Then OrigBoundMin.Y = Min.Y - CostantiGlobali.PEN_SIZE + CType(CType(childimage.Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height
            Next
            Min = New Point
            For Each childimage As Image In selectedElements
                ElBounds = CType(CType(childimage.Source, DrawingImage).Drawing, DrawingGroup)
                Min = TrasformGeo.MaxXYGroup(ElBounds, New Point(-1000000, -1000000))
                If Min.X > OrigBoundMax.X Then OrigBoundMax.X = Min.X
                If Min.Y - CType(CType(childimage.Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height + CostantiGlobali.PEN_SIZE < OrigBoundMax.Y Then OrigBoundMax.Y = Min.Y - CType(CType(childimage.Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height + CostantiGlobali.PEN_SIZE
            Next
        Else
            For Each childimage As UIElement In CanvasPP.Children
                If TypeOf childimage Is Image Then
                    ElBounds = CType(CType(CType(childimage, Image).Source, DrawingImage).Drawing, DrawingGroup)
                    Min = TrasformGeo.MinXYGroup(ElBounds, New Point(1000000, 1000000))
                    If Min.X < OrigBoundMin.X Then OrigBoundMin.X = Min.X
                    If Min.Y - CostantiGlobali.PEN_SIZE + CType(CType(CType(childimage, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height > OrigBoundMin.Y Then OrigBoundMin.Y = Min.Y - CostantiGlobali.PEN_SIZE + CType(CType(CType(childimage, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height
                End If
            Next
            Min = New Point
            For Each childimage As UIElement In CanvasPP.Children
                If TypeOf childimage Is Image Then
                    ElBounds = CType(CType(CType(childimage, Image).Source, DrawingImage).Drawing, DrawingGroup)
                    Min = TrasformGeo.MaxXYGroup(ElBounds, New Point(-1000000, -1000000))
                    If Min.X > OrigBoundMax.X Then OrigBoundMax.X = Min.X
                    If Min.Y - CType(CType(CType(childimage, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height + CostantiGlobali.PEN_SIZE < OrigBoundMax.Y Then OrigBoundMax.Y = Min.Y - CType(CType(CType(childimage, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height + CostantiGlobali.PEN_SIZE
                End If
            Next
        End If
        ' Each coordinate is formatted with FormatString and converted back to Double, which
        ' rounds it to the displayed precision before the Rect is built.
        OrigBoundMin.X = Format(FunzioniGrafiche.XReal(OrigBoundMin.X, CanvasPP, VariabiliGlobali.MyPassP.Width), VariabiliGlobali.VSettings.FormatString)
        OrigBoundMin.Y = Format(FunzioniGrafiche.YReal(OrigBoundMin.Y, CanvasPP, VariabiliGlobali.MyPassP.Height), VariabiliGlobali.VSettings.FormatString)
        OrigBoundMax.X = Format(FunzioniGrafiche.XReal(OrigBoundMax.X, CanvasPP, VariabiliGlobali.MyPassP.Width), VariabiliGlobali.VSettings.FormatString)
        OrigBoundMax.Y = Format(FunzioniGrafiche.YReal(OrigBoundMax.Y, CanvasPP, VariabiliGlobali.MyPassP.Height), VariabiliGlobali.VSettings.FormatString)
        ' A Rect built from two points spans both points whatever their order, so the crosswise Y
        ' pairing still gives a non-negative size.
        Return New Rect(OrigBoundMin, OrigBoundMax)

    End Function
    ''' <summary>
    ''' Computes the plain canvas-coordinate envelope of the selected images, or of all Images when
    ''' AllChildren is True. It pairs the smallest X and Y with the largest X and Y, with no
    ''' pen-size or height adjustment and no unit conversion. With nothing to measure, the Rect
    ''' spans from minus to plus one million on both axes.
    ''' </summary>
    Private Function MultiSelectBoundVideo(Optional AllChildren As Boolean = False) As Rect
        Dim OrigBoundMin As New Point(1000 * 1000, 1000 * 1000)
        Dim OrigBoundMax As New Point(-1000 * 1000, -1000 * 1000)

        Dim ElBounds As DrawingGroup
        Dim Minr As Point
        If Not AllChildren Then
            For Each childimage As Image In selectedElements
                ElBounds = CType(CType(childimage.Source, DrawingImage).Drawing, DrawingGroup)
                Minr = TrasformGeo.MinXYGroup(ElBounds, New Point(1000000, 1000000), False)
                If Minr.X < OrigBoundMin.X Then OrigBoundMin.X = Minr.X
                If Minr.Y < OrigBoundMin.Y Then OrigBoundMin.Y = Minr.Y

            Next
            Minr = New Point
            For Each childimage As Image In selectedElements
                ElBounds = CType(CType(childimage.Source, DrawingImage).Drawing, DrawingGroup)
                Minr = TrasformGeo.MaxXYGroup(ElBounds, New Point(-1000000, -1000000), False)
                If Minr.X > OrigBoundMax.X Then OrigBoundMax.X = Minr.X
                If Minr.Y > OrigBoundMax.Y Then OrigBoundMax.Y = Minr.Y

            Next
        Else

            For Each childimage As UIElement In CanvasPP.Children
                If TypeOf childimage Is Image Then
                    ElBounds = CType(CType(CType(childimage, Image).Source, DrawingImage).Drawing, DrawingGroup)
                    Minr = TrasformGeo.MinXYGroup(ElBounds, New Point(1000000, 1000000), False)
                    If Minr.X < OrigBoundMin.X Then OrigBoundMin.X = Minr.X
                    If Minr.Y < OrigBoundMin.Y Then OrigBoundMin.Y = Minr.Y
                End If
            Next
            Minr = New Point
            For Each childimage As UIElement In CanvasPP.Children
                If TypeOf childimage Is Image Then
                    ElBounds = CType(CType(CType(childimage, Image).Source, DrawingImage).Drawing, DrawingGroup)
                    Minr = TrasformGeo.MaxXYGroup(ElBounds, New Point(-1000000, -1000000), False)
                    If Minr.X > OrigBoundMax.X Then OrigBoundMax.X = Minr.X
                    If Minr.Y > OrigBoundMax.Y Then OrigBoundMax.Y = Minr.Y
                End If
            Next

        End If

        Return New Rect(OrigBoundMin, OrigBoundMax)

    End Function
    ''' <summary>
    ''' Computes the same envelope for one element, which must be an Image holding a DrawingImage of
    ''' a DrawingGroup. The sentinels only matter for coordinates beyond one million.
    ''' </summary>
    Private Function SingleElementBoundVideo(ByVal Uiel As UIElement) As Rect
        Dim OrigBoundMin As New Point(1000 * 1000, 1000 * 1000)
        Dim OrigBoundMax As New Point(-1000 * 1000, -1000 * 1000)

        Dim ElBounds As DrawingGroup
        Dim Minr As Point
        ElBounds = CType(CType(CType(Uiel, Image).Source, DrawingImage).Drawing, DrawingGroup)
        Minr = TrasformGeo.MinXYGroup(ElBounds, New Point(1000000, 1000000), False)
        If Minr.X < OrigBoundMin.X Then OrigBoundMin.X = Minr.X
        If Minr.Y < OrigBoundMin.Y Then OrigBoundMin.Y = Minr.Y
        Minr = New Point
        ElBounds = CType(CType(CType(Uiel, Image).Source, DrawingImage).Drawing, DrawingGroup)
        Minr = TrasformGeo.MaxXYGroup(ElBounds, New Point(-1000000, -1000000), False)
        If Minr.X > OrigBoundMax.X Then OrigBoundMax.X = Minr.X
        If Minr.Y > OrigBoundMax.Y Then OrigBoundMax.Y = Minr.Y


        Return New Rect(OrigBoundMin, OrigBoundMax)

    End Function

    ''' <summary>
    ''' Performs the same computation as SingleElementBoundVideo but takes an Image directly, so no
    ''' cast from UIElement is needed.
    ''' </summary>
    Private Function BoundVideo(ByVal uiel As Image) As Rect
        Dim OrigBoundMin As New Point(1000 * 1000, 1000 * 1000)
        Dim OrigBoundMax As New Point(-1000 * 1000, -1000 * 1000)

        Dim ElBounds As DrawingGroup
        Dim Minr As Point
        ElBounds = CType(CType(uiel.Source, DrawingImage).Drawing, DrawingGroup)
        Minr = TrasformGeo.MinXYGroup(ElBounds, New Point(1000000, 1000000), False)
        If Minr.X < OrigBoundMin.X Then OrigBoundMin.X = Minr.X
        If Minr.Y < OrigBoundMin.Y Then OrigBoundMin.Y = Minr.Y
        Minr = New Point
        ElBounds = CType(CType(uiel.Source, DrawingImage).Drawing, DrawingGroup)
        Minr = TrasformGeo.MaxXYGroup(ElBounds, New Point(-1000000, -1000000), False)
        If Minr.X > OrigBoundMax.X Then OrigBoundMax.X = Minr.X
        If Minr.Y > OrigBoundMax.Y Then OrigBoundMax.Y = Minr.Y


        Return New Rect(OrigBoundMin, OrigBoundMax)
    End Function


#End Region
End Class
