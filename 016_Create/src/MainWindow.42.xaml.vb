' Event handlers and helpers for the main window's drawing canvas. The fan command first lines up
' three or more selected shapes on a shared top edge and spaces them evenly by width. It then puts
' a yellow cross-shaped path with a FanAdorner between the centres of the first and last shape,
' and passes the converted points to EllipticalFan; RimuoviFanAdorner takes that path away again.
' The other helpers remove single adorner types through the shared alayer, rebuild every pass
' element with its layers aligned to the highest layer, block wheel zoom-in at slider value 5,
' refill the font list by category and enable cut-type choices by template.
Imports System.IO
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports SharpVectors.Converters
Imports Create.drawing
Imports Create.MeasureLabelAdorner
Imports Create.drawing.drawingTools.DrawOrthogonal
Imports Create.drawing.drawingTools.DrawDimension
Imports System.Windows.Media.Effects
Imports Create.drawing.drawingTools.DrawDimension.DrawLinearDimension
Imports Create.drawing.drawingTools.DrawDimension.DrawAngularDimension
Imports VStudioClass.EnumClass
Imports Create.LabelAdorner
Imports Create.MyUtility_NS
Imports VStudioClass

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Goes on only when every selected element's drawing group has an opacity of exactly 0.99. Any
    ''' other value exits at once, after the earlier fan has already been removed.
    ''' </summary>
    Private Sub cmdEllFanOp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdEllFanOp.Click
        ' Removes any fan left by an earlier call, so the fan path this method adds is the only
        ' one at the end of CanvasPP.
        RimuoviFanAdorner()

        For Each uie In selectedElements
            If DrGr(uie).Opacity <> 0.99 Then Exit Sub
        Next

        ' rimuovo rotazioni
        For Each pe In SelectedPassElements
            ' Rotations are undone first, so the Bounds used below for alignment and spacing
            ' belong to unrotated shapes.
            If pe.RotationAngle <> 0 Then
                pe.Rotate(-pe.RotationAngle)
                pe.RotationAngle = 0
            End If
        Next

        Dim rsx As Double, rsy As Double, rex As Double, rey As Double, rcx As Double, rcy As Double, mcx As Double, mcy As Double
        Dim dmc As Double, dms As Double
        Dim startPoint As Point, endPoint As Point, centerPoint As Point
        Dim bb As Rect
        Dim dstart As Double
        ' With fewer than three elements nothing more happens, although rotations have already
        ' been reset. An undo step is saved before any move, and UNDO stays False until the end so
        ' the moves below are not recorded one by one.
        If selectedElements.Count > 2 Then
            addStepToUndoRedoList(True)
            UNDO = False
            SpaziaFigure(1, 0)

            ' riallineamento su bounding box media 
            bb = MultiSelectBound(False)
            ' dstart is the top of the combined box. Each element keeps its own left edge
            ' (converted by XReal, plus half the pen width) and gets dstart as its y.
            dstart = bb.Top
            Dim tl As New List(Of UIElement) 'lista temp
            For Each ui In selectedElements
                tl.Add(ui)

                bb = DrGr(ui).Bounds
                rsx = XReal(bb.Left + CostantiGlobali.PEN_SIZE / 2, CanvasPP, MyPassP.Width)
                rsy = (Format(dstart, VSettings.FormatString))
                PosizionaUiEl(ui, New Point(rsx, rsy))
            Next


            ' distanza pari a tutte
            bb = MultiSelectBound(False)
            ' stotel sums each element's width minus the pen size, converted by XReal and rounded
            ' through VSettings.FormatString.
            Dim stotel As Double

            For Each ui In selectedElements
                stotel += Format(XReal(DrGr(ui).Bounds.Width - CostantiGlobali.PEN_SIZE, CanvasPP, MyPassP.Width), VSettings.FormatString)
            Next

            Dim dist As Double
            ' The gap is the free width shared among count-1 spaces, for example a box 100 wide
            ' with widths adding up to 60 and three elements gives (100-60)/2 = 20. The count is
            ' at least three here, so the divisor is never zero.
            dist = Format((bb.Width - stotel) / (selectedElements.Count - 1), VSettings.FormatString)

            ' Sorting by left edge makes z-1 the left neighbour. The leftmost element is not moved
            ' and anchors the row.
            selectedElements.Sort(Function(ui1, ui2) DrGr(ui1).Bounds.Left.CompareTo(DrGr(ui2).Bounds.Left))
            With selectedElements

                For z = 1 To selectedElements.Count - 1
                    ' Because the loop runs left to right, the neighbour has already been moved.
                    ' Each element is placed at that neighbour's right edge plus the gap, and
                    ' keeps its own bottom as y. Both values are rounded as text and converted
                    ' back to Double.
                    rsx = Format(XReal(DrGr(selectedElements(z - 1)).Bounds.Right - CostantiGlobali.PEN_SIZE / 2, CanvasPP, MyPassP.Width) + dist, VSettings.FormatString)
                    rsy = Format(YReal(DrGr(selectedElements(z)).Bounds.Bottom - CostantiGlobali.PEN_SIZE / 2, CanvasPP, MyPassP.Height), VSettings.FormatString)

                    PosizionaUiEl(selectedElements(z), New Point(rsx, rsy))
                Next
            End With


            ' Centres of the first and last element in canvas coordinates become the start and end
            ' of the fan.
            mcx = (DrGr(selectedElements(0)).Bounds.Left + DrGr(selectedElements(0)).Bounds.Right) / 2
            mcy = (DrGr(selectedElements(0)).Bounds.Bottom + DrGr(selectedElements(0)).Bounds.Top) / 2
            startPoint = New Point(mcx, mcy)

            mcx = (DrGr(selectedElements(selectedElements.Count - 1)).Bounds.Left + DrGr(selectedElements(selectedElements.Count - 1)).Bounds.Right) / 2
            mcy = (DrGr(selectedElements(selectedElements.Count - 1)).Bounds.Bottom + DrGr(selectedElements(selectedElements.Count - 1)).Bounds.Top) / 2
            endPoint = New Point(mcx, mcy)

            ' dmc is the horizontal span between the centres. centerPoint lies dmc/2 above the
            ' midpoint and centerPoint2 dmc/2 below it, so start (100,200) and end (300,200) give
            ' (200,100) and (200,300).
            dmc = endPoint.X - startPoint.X
            centerPoint = New Point((startPoint.X + endPoint.X) / 2, startPoint.Y - dmc / 2)
            Dim centerPoint2 As New Point((startPoint.X + endPoint.X) / 2, startPoint.Y + dmc / 2)
            Dim mypath As New PathGeometry
            Dim mpf As New PathFigure
            Dim mdg As New DrawingGroup
            Dim myLine As LineSegment

            ' The geometry is a cross inside a dmc-by-dmc square: one horizontal line at half
            ' height and one vertical line at half width.
            mpf.StartPoint = New Point(0, dmc / 2)
            myLine = New LineSegment(New Point(dmc, dmc / 2), True)
            mpf.Segments.Add(myLine)
            mypath.Figures.Add(mpf)

            mpf = New PathFigure()
            mpf.StartPoint = New Point(dmc / 2, dmc)
            myLine = New LineSegment(New Point(dmc / 2, 0), True)
            mpf.Segments.Add(myLine)
            mypath.Figures.Add(mpf)

            Dim elp As New Shapes.Path
            elp.Stroke = New SolidColorBrush(Colors.Yellow)
            elp.Fill = New SolidColorBrush(Colors.Transparent)

            elp.Data = mypath

            CanvasPP.Children.Add(elp)

            ' With its top-left at (startPoint.X, centerPoint.Y), the cross centre falls on the
            ' midpoint between the two centres. In the example the square covers 100..300 on both
            ' axes and the cross meets at (200,200).
            Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), startPoint.X)
            Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), centerPoint.Y)
            ' A ZIndex of 1000 draws the path above the shapes. Children.Add has already made it
            ' the last child, which is where RimuoviFanAdorner looks for it.
            Panel.SetZIndex(CanvasPP.Children(CanvasPP.Children.Count - 1), 1000)

            ' The shared alayer field is reset to this path's adorner layer, and the removal
            ' helpers below also use it.
            alayer = AdornerLayer.GetAdornerLayer(CanvasPP.Children(CanvasPP.Children.Count - 1))

            ' Resizing through the FanAdorner is handled by ResizeEllipticalFan while dragging and
            ' by ResizeFanCompleted at the end.
            Dim rsa As New adorners.FanAdorner(CanvasPP.Children(CanvasPP.Children.Count - 1), 4, False)
            AddHandler rsa.Resize, AddressOf ResizeEllipticalFan
            AddHandler rsa.ResizeCompleted, AddressOf ResizeFanCompleted
            alayer.Add(rsa)

            ' The start, top, end and bottom points are converted to real units. dms and dmc are
            ' reused to hold the bottom point.
            rcx = XReal(startPoint.X, CanvasPP, MyPassP.Width)
            rcy = YReal(startPoint.Y, CanvasPP, MyPassP.Height)
            rsx = XReal(centerPoint.X, CanvasPP, MyPassP.Width)
            rsy = YReal(centerPoint.Y, CanvasPP, MyPassP.Height)
            rex = XReal(endPoint.X, CanvasPP, MyPassP.Width)
            rey = YReal(endPoint.Y, CanvasPP, MyPassP.Height)
            dms = XReal(centerPoint2.X, CanvasPP, MyPassP.Width)
            dmc = YReal(centerPoint2.Y, CanvasPP, MyPassP.Height)
            EllipticalFan(New Point(rcx, rcy), New Point(rsx, rsy), New Point(rex, rey), New Point(dms, dmc), True)

            lblFanSize.Visibility = Windows.Visibility.Visible
            ' Lets the dispatcher process pending work before AutoSize runs and before UNDO
            ' recording starts again.
            DoEvents(Dispatcher)
            AutoSize(False)
            UNDO = True
        End If
    End Sub

    ''' <summary>
    ''' Removes every ResizingAdorner on el. Unless IgnoraSpacingReference is set, it also clears
    ''' el's spacing-reference mark. GetAdorners returns Nothing when el has no adorners, hence the
    ''' check.
    ''' </summary>
    Private Sub RimuoviResizingAdorner(ByVal el As UIElement, Optional IgnoraSpacingReference As Boolean = False)
        If Not IgnoraSpacingReference Then
            DrawingGroupExtendedProperty.SetAsSpacingReference(el, False)
        End If
        Dim adl = alayer.GetAdorners(el)
        If adl IsNot Nothing Then
            For Each drg In adl
                If TypeOf drg Is adorners.ResizingAdorner Then
                    alayer.Remove(drg)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as above, but it removes only LAbelAdorner instances.
    ''' </summary>
    Private Sub RimuoviLabelAdorner(ByVal el As UIElement)
        Dim adl = alayer.GetAdorners(el)
        If adl IsNot Nothing Then
            For Each drg In adl
                If TypeOf drg Is Create.LabelAdorner.LAbelAdorner Then
                    alayer.Remove(drg)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same pattern again, limited to MeasureLabelAdorner instances.
    ''' </summary>
    Private Sub RimuoviMeasureLabelAdorner(ByVal el As UIElement)
        Dim adl = alayer.GetAdorners(el)
        If adl IsNot Nothing Then
            For Each drg In adl
                If TypeOf drg Is Create.MeasureLabelAdorner.MeasureLabelAdorner Then
                    alayer.Remove(drg)
                End If
            Next
        End If
    End Sub

    Private Sub RimuoviFanAdorner()
        ' The last child is removed only if it is a Path whose first adorner is a FanAdorner,
        ' which is the shape cmdEllFanOp_Click adds. Type names are compared as strings. The size
        ' label is hidden in every case.
        If CanvasPP.Children.Count > 0 AndAlso CanvasPP.Children(CanvasPP.Children.Count - 1).GetType.Name = "Path" AndAlso alayer.GetAdorners(CanvasPP.Children(CanvasPP.Children.Count - 1)) IsNot Nothing AndAlso alayer.GetAdorners(CanvasPP.Children(CanvasPP.Children.Count - 1))(0).GetType.Name = "FanAdorner" Then
            CanvasPP.Children.RemoveAt(CanvasPP.Children.Count - 1)
        End If
        lblFanSize.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ScrollView_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles ScrollView.PreviewKeyDown
        ' Running in the preview stage, arrow-key movement is handled before the ScrollView sees
        ' the key.
        SpostamentoFrecce()
    End Sub

    ''' <summary>
    ''' Removes the Image children, then rebuilds and redraws each pass element with its aperture
    ''' layers shifted so that its highest layer equals the highest layer over all elements.
    ''' </summary>
    Private Sub Redraw()
        UNDO = False
        ' ripristino pelli
        Dim imgList As New List(Of Image)
        ' Images are gathered first and removed afterwards, because removing from Children inside
        ' a For Each over it would break the enumeration.
        For Each uies As UIElement In CanvasPP.Children
            If TypeOf uies Is Image Then
                imgList.Add(uies)
            End If
        Next
        For Each imgitem As Image In imgList
            CanvasPP.Children.Remove(imgitem)
        Next

        ' calcolo layer massimo
        Dim slayer As Integer = 0
        For Each pe As PassElement In MyPassP.PassElements
            For Each apr As Apertura In pe.Apertures
                If apr.Layer > slayer Then slayer = apr.Layer
            Next
        Next
        ' porto tutti i layer di tutti gli elementi allo stesso valore

        For Each pe As PassElement In MyPassP.PassElements
            Dim layerL As New List(Of Short)
            Dim hlayer As Integer = 0
            For Each apr As Apertura In pe.Apertures
                If apr.Layer > hlayer Then hlayer = apr.Layer
                layerL.Add(apr.Layer)
            Next

            layerL.Sort()
            For i = 0 To layerL.Count - 1
                ' Each layer is shifted by the same amount, for example a global maximum of 5 and
                ' layers 1,3 give 3,5.
                layerL(i) += slayer - hlayer

            Next

            ' applicare le variazioni
            Dim w As Double, h As Double
            w = pe.ObjTemplate.width
            h = pe.ObjTemplate.height

            Dim tools As New List(Of EnumClass.TypeOfCut)
            Dim utensils As New List(Of String)
            Dim distances As New List(Of Double)

            For Each apr As Apertura In pe.Apertures
                utensils.Add(apr.UtensileCode)
                tools.Add(apr.CutType)
            Next
            For Each dst As Double In pe.ObjTemplate.distances
                distances.Add(dst)
            Next

            ' The template is replaced by its position member before ReBuild uses it.
            pe.ObjTemplate = pe.ObjTemplate.position

            ' Cut types and utensil codes are passed in aperture order, and the sorted, shifted
            ' layers go with them.
            pe.ReBuild(pe.ObjTemplate, layerL, tools, utensils)
            pe.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)

        Next
        AggiornaInterfaccia()
    End Sub

    Private Sub ScrollView_MouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs) Handles ScrollView.MouseWheel
        ' At slider value 5, wheel-up is marked handled so the ScrollView does not act on it. The
        ' preview handler below applies the same rule during tunnelling.
        If sldZoom.Value = 5 And e.Delta > 0 Then e.Handled = True
    End Sub

    Private Sub ScrollView_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs) Handles ScrollView.PreviewMouseWheel
        If sldZoom.Value = 5 And e.Delta > 0 Then e.Handled = True
    End Sub

    Private Sub cboFontFamily_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboFontFamily.SelectionChanged
        ' The flag stays up for the whole refill. The Catch guarantees it is lowered again
        ' even if loading fails.
        InibitFontEvent = True
        Try
            ' The index is read late-bound from sender. Index 0 lists installed fonts, while 1 and
            ' 2 list entry names from folders under PathSettings.
            Select Case sender.selectedindex
                Case 0
                    ' The family names come from System.Drawing's installed font collection, using
                    ' language index 0 of each name.
                    Dim lsf = New System.Drawing.Text.InstalledFontCollection
                    Dim lst As New List(Of String)
                    For Each f In lsf.Families
                        lst.Add(f.GetName(0))
                    Next
                    cboTextFont.ItemsSource = lst

                    ' The names are read back from Items, then the binding is dropped, because
                    ' Items cannot be changed by hand while ItemsSource is set.
                    Dim itemsValues = New List(Of String)

                    'Parse every item in cboTextFont.Items into a list
                    For Each itm As Object In cboTextFont.Items
                        itemsValues.Add(CStr(itm))
                    Next

                    ' This removes the bindings
                    cboTextFont.ItemsSource = Nothing

                    'Then clear the items so none appear
                    cboTextFont.Items.Clear()

                    ' Now generate a new font ComboBoxItem 
                    For Each fnt In itemsValues
                        ' Each entry shows its name in its own typeface, so the list previews the
                        ' fonts.
                        Dim cbItem = New ComboBoxItem With {
                            .Content = fnt,
                            .FontFamily = New FontFamily(fnt),
                            .FontSize = 14,
                            .Width = 250
                        }

                        cboTextFont.Items.Add(cbItem)
                    Next

                    cboTextFont.SelectedIndex = VSettings.DefTTFFont
                    chkTextInternal.IsEnabled = True
                    updTextSize.IsEnabled = True
                Case 1
                    cboTextFont.ItemsSource = Nothing
                    cboTextFont.Items.Clear()
                    ' GetFileSystemEntries returns full paths of files and subfolders. The
                    ' Substring after the last backslash keeps only the name. A missing folder
                    ' throws and ends up in the message box.
                    Dim lst = Directory.GetFileSystemEntries(PathSettings & "\fonts\selnovelfonts\").ToList

                    For i = 0 To lst.Count - 1
                        lst(i) = lst(i).Substring(lst(i).LastIndexOf("\") + 1)
                    Next
                    cboTextFont.ItemsSource = lst
                    cboTextFont.SelectedIndex = VSettings.DefVFont
                    chkTextInternal.IsEnabled = True
                    updTextSize.IsEnabled = False
                Case 2
                    cboTextFont.ItemsSource = Nothing
                    cboTextFont.Items.Clear()
                    Dim lst = Directory.GetFileSystemEntries(PathSettings & "\fonts\singlelinefonts\").ToList

                    For i = 0 To lst.Count - 1
                        lst(i) = lst(i).Substring(lst(i).LastIndexOf("\") + 1)
                    Next
                    cboTextFont.ItemsSource = lst
                    cboTextFont.SelectedIndex = VSettings.DefSLFont
                    ' For single-line fonts the internal option is both disabled and unchecked, so
                    ' no earlier tick stays active.
                    chkTextInternal.IsEnabled = False
                    chkTextInternal.IsChecked = False
                    updTextSize.IsEnabled = False
            End Select
        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try

        InibitFontEvent = False
    End Sub

    ''' <summary>
    ''' One handler serves all nine cut-type boxes, and it checks only the first selected pass
    ''' element. Items 0 and 1 are cast to ComboBoxItem. The Else branch enables them again so a
    ''' disable from an earlier opening does not persist.
    ''' </summary>
    Private Sub cboL1_DropDownOpened(sender As Object, e As System.EventArgs) Handles cboL1.DropDownOpened, cboL9.DropDownOpened, cboL8.DropDownOpened, cboL7.DropDownOpened, cboL6.DropDownOpened, cboL5.DropDownOpened, cboL4.DropDownOpened, cboL3.DropDownOpened, cboL2.DropDownOpened
        ' A template that cannot be cut is not offered the first two cut types (normal and reverse cut).
        If SelectedPassElements(0).ObjTemplate.cuttable = False Then
            CType(CType(sender, ComboBox).Items(0), ComboBoxItem).IsEnabled = False
            CType(CType(sender, ComboBox).Items(1), ComboBoxItem).IsEnabled = False
        Else
            CType(CType(sender, ComboBox).Items(0), ComboBoxItem).IsEnabled = True
            CType(CType(sender, ComboBox).Items(1), ComboBoxItem).IsEnabled = True
        End If
    End Sub

End Class
