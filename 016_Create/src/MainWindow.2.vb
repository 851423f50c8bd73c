' Fits the mat (MyPassP) to its content and provides horizontal snapping for dragged elements.
' AutoSize sets updMatW and updMatH to the bounds of the placed elements plus the four border
' boxes, then moves every Image on CanvasPP by the offset that puts those bounds at the left and
' bottom borders. Around the CalcolaCanvasSize call it stores guide lines in real units and
' remembers and restores the selection. If the last canvas child is a fan Path, it redraws that
' fan at the same offset with a new adorner. snapX and snapXORG test a dragged X against the AssiX
' and AssiXC axes and set one snap flag on the first hit.
Imports System.Windows.Media.Animation
Imports VB = Microsoft.VisualBasic
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Documents
Imports VStudioClass
Imports System.IO
Imports _0_WPFLibrary

Partial Public Class MainWindow
    Inherits System.Windows.Window








    ''' <summary>
    ''' Adorner layer read to detect an existing fan on the last canvas child; reassigned to the new
    ''' fan path's layer when AutoSize rebuilds the fan.
    ''' </summary>
    Private alayer As AdornerLayer
    ''' <summary>
    ''' True only while AutoSize runs, from after its early exits to its last line.
    ''' </summary>
    Private NonAggiornareSlideRotation As Boolean


    ''' <summary>
    ''' ForceTop makes the fit use the top-layer bounds even when VSettings.ReferencedLayer is not
    ''' "Top".
    ''' </summary>
    Private Sub AutoSize(Optional ForceTop As Boolean = False)
        SetZindex()
        Dim firstP, secondP As Point
        Dim thirdP As Point
        Dim fourthP As Point

        ' SetZindex has already run, so z-order is refreshed even when there is nothing to fit or
        ' dynamic resizing is off.
        If MyPassP.PassElements.Count = 0 Then Exit Sub
        If VSettings.DynamicOutside = False Then Exit Sub

        NonAggiornareSlideRotation = True

        Dim FanExist As Boolean = False
        Dim PointNumber As Integer = 3
        ' A fan is recognised only when the last child is a Path whose first adorner is a
        ' FanAdorner. Its points are copied into real units now, while the canvas still has its
        ' old size, so they can be remapped after the resize.
        If CanvasPP.Children(CanvasPP.Children.Count - 1).GetType().Name = "Path" AndAlso alayer.GetAdorners(CanvasPP.Children(CanvasPP.Children.Count - 1)) IsNot Nothing AndAlso alayer.GetAdorners(CanvasPP.Children(CanvasPP.Children.Count - 1))(0).GetType().Name = "FanAdorner" Then
            Dim myfanAdorner As Create.adorners.FanAdorner = CType(alayer.GetAdorners(CanvasPP.Children(CanvasPP.Children.Count - 1))(0), Create.adorners.FanAdorner)
            firstP = New Point(XReal(myfanAdorner.P1.X, CanvasPP, MyPassP.Width), YReal(myfanAdorner.P1.Y, CanvasPP, MyPassP.Height))
            secondP = New Point(XReal(myfanAdorner.P2.X, CanvasPP, MyPassP.Width), YReal(myfanAdorner.P2.Y, CanvasPP, MyPassP.Height))
            thirdP = New Point(XReal(myfanAdorner.P3.X, CanvasPP, MyPassP.Width), YReal(myfanAdorner.P3.Y, CanvasPP, MyPassP.Height))
            ' A P4.X of -100000 marks a fan without a fourth point, so PointNumber stays 3.
            If myfanAdorner.P4.X <> -100000 Then
                fourthP = New Point(XReal(myfanAdorner.P4.X, CanvasPP, MyPassP.Width), YReal(myfanAdorner.P4.Y, CanvasPP, MyPassP.Height))
                PointNumber = 4
            End If
            FanExist = True
        End If


        ' A border box whose text is not numeric counts as 0.
        Dim topb As Double = CType(IIf(IsNumeric(updTopB.Text), updTopB.Text, 0), Double)
        Dim bottomb As Double = CType(IIf(IsNumeric(updBottomB.Text), updBottomB.Text, 0), Double)
        Dim leftb As Double = CType(IIf(IsNumeric(updLeftB.Text), updLeftB.Text, 0), Double)
        Dim rightb As Double = CType(IIf(IsNumeric(updRightB.Text), updRightB.Text, 0), Double)

        ' The bounds are in real units, and they decide both the new mat size and the offset
        ' applied to images and the fan.
        Dim MyRect As Rect = Nothing
        If VSettings.ReferencedLayer = "Top" Or ForceTop Then
            MyRect = MultiSelectBoundReal(True)
        Else
            MyRect = MultiSelectBottomBoundReal(True)
        End If
        ' Example: bounds 300 wide with left and right borders of 20 give a mat width of 340,
        ' formatted with VSettings.FormatString.
        updMatW.Text = Format(MyRect.Width + leftb + rightb, VSettings.FormatString)
        updMatH.Text = Format(MyRect.Height + topb + bottomb, VSettings.FormatString)

        ' Each tagged Line is stored as its tag's first 13 characters followed by its position in
        ' real units. The position is converted on Y when the tag contains "T" or "B" and on X
        ' otherwise.
        ListOfGuideLines.Clear()


        For Each elemento As Object In CanvasPP.Children
            If TypeOf elemento Is Line AndAlso elemento.tag IsNot Nothing Then

                Dim elementtag As String
                If elemento.tag.ToString.Contains("T") Or elemento.tag.ToString.Contains("B") Then
                    ' Substring(13) needs the tag to be at least 13 characters long; the rest of
                    ' the tag must parse as a Double.
                    elementtag = elemento.tag.ToString.Substring(0, 13) & YReal(CType(elemento.tag.ToString.Substring(13), Double), CanvasPP, MyPassP.Height)
                Else
                    elementtag = elemento.tag.ToString.Substring(0, 13) & XReal(CType(elemento.tag.ToString.Substring(13), Double), CanvasPP, MyPassP.Width)
                End If

                ListOfGuideLines.Add(elementtag)
            End If
        Next

        ' The selection is copied here because DeselectAll runs before the same elements are
        ' selected again.
        Dim SelectedPERemeber As New List(Of PassElement)
        For Each mypassel As PassElement In SelectedPassElements
            SelectedPERemeber.Add(mypassel)
        Next

        CalcolaCanvasSize()

        Dim posizioneAudo As New Point
        For Each ui As UIElement In CanvasPP.Children
            If TypeOf ui Is Image Then

                Dim GM As New DrawingGroup
                ' A clone is used so that PenThick(GM, 0) strips the stroke only from the copy,
                ' giving bounds without pen width while the drawn image is left untouched.
                GM = DrGr(ui).Clone
                TrasformGeo.PenThick(GM, 0)


                posizioneAudo.X = XReal(GM.Bounds.Left, CanvasPP, MyPassP.Width)
                posizioneAudo.Y = YReal(GM.Bounds.Bottom, CanvasPP, MyPassP.Height)

                ' All three branches add leftb - MyRect.Left. Example: bounds left at 35 with
                ' leftb 10 moves the image 25 to the left, so the group's left edge lands on the
                ' border.
                If MyRect.Left < leftb Then
                    posizioneAudo.X += leftb - MyRect.Left
                ElseIf MyRect.Left > leftb Then
                    posizioneAudo.X -= (MyRect.Left - leftb)
                Else
                    posizioneAudo.X += leftb - MyRect.Left
                End If

                ' Vertically the bounds' Top is matched against the bottom border, using the same
                ' offset as on X.
                If MyRect.Top < bottomb Then
                    posizioneAudo.Y += bottomb - MyRect.Top
                ElseIf MyRect.Top > bottomb Then
                    posizioneAudo.Y -= (MyRect.Top - bottomb)
                Else
                    posizioneAudo.Y += bottomb - MyRect.Top
                End If


                PosizionaUiEl(ui, posizioneAudo)


            End If
        Next
        DeselectAll()


        ' Selects each image whose drawing contains a remembered element. The Contains check keeps
        ' an image that holds several remembered elements from being selected twice.
        For Each mypassel As PassElement In SelectedPERemeber
            For Each ui As UIElement In CanvasPP.Children
                If TypeOf ui Is Image Then
                    Dim mygeometry As DrawingGroup = DrGr(ui)
                    If UiElementContainsPassElement(mypassel, mygeometry) = True And selectedElements.Contains(ui) = False Then
                        SelectUIElement(ui, False)
                    End If
                End If
            Next
        Next

        AggiornaInterfaccia()
        SetBorder()
        UpdateRuler()
        DrawGuideLinesAfterPassepartoutResize()
        SetZindex()


        ' deltaX and deltaY equal the offsets already given to the images, so the fan stays
        ' aligned with the content it covers.
        If FanExist Then
            '################################   SPECCHIO AUTOSIZE FAN   ######################################
            Dim deltaX, deltaY As Double
            If MyRect.Left < leftb Then
                deltaX = leftb - MyRect.Left
            ElseIf MyRect.Left > leftb Then
                deltaX = -(MyRect.Left - leftb)
            Else
                deltaX = 0
            End If

            If MyRect.Top < bottomb Then
                deltaY = bottomb - MyRect.Top
            ElseIf MyRect.Top > bottomb Then
                deltaY = -(MyRect.Top - bottomb)
            Else
                deltaY = 0
            End If


            ' The shifted real points are turned back into canvas coordinates with the new mat
            ' size.
            Dim nP1 As New Point(XVideo(firstP.X + deltaX, CanvasPP, MyPassP.Width), YVideo(firstP.Y + deltaY, CanvasPP, MyPassP.Height))
            Dim nP3 As New Point(XVideo(thirdP.X + deltaX, CanvasPP, MyPassP.Width), YVideo(thirdP.Y + deltaY, CanvasPP, MyPassP.Height))
            Dim nP2 As New Point(XVideo(secondP.X + deltaX, CanvasPP, MyPassP.Width), YVideo(secondP.Y + deltaY, CanvasPP, MyPassP.Height))
            Dim nP4 As Point

            If PointNumber = 4 Then
                nP4 = New Point(XVideo(fourthP.X + deltaX, CanvasPP, MyPassP.Width), YVideo(fourthP.Y + deltaY, CanvasPP, MyPassP.Height))
            Else
                ' A three-point fan has no P4, so one is built from P2's X and P1's Y; sizeY then
                ' becomes P1.Y - P2.Y, the vertical distance from base to apex.
                nP4 = New Point(XVideo(secondP.X + deltaX, CanvasPP, MyPassP.Width), YVideo(firstP.Y + deltaY, CanvasPP, MyPassP.Height))
            End If


            Dim sizeX, sizeY As Double
            sizeX = nP3.X - nP1.X
            sizeY = nP4.Y - nP2.Y

            Dim pg As New PathGeometry
            Dim pf As New PathFigure
            Dim GGs As New DrawingGroup
            Dim upsideDown As Boolean
            ' A negative sizeY means a fan drawn upside down. Its base line goes at y=0 with the
            ' centre line running down to -sizeY; otherwise the base is at sizeY and the centre
            ' line rises to 0.
            If PointNumber = 3 Then
                If sizeY < 0 Then
                    '#################################**UPSIDEDOWN**#####################################' 
                    pf.StartPoint = New Point(0, 0)
                    pf.Segments.Add(New LineSegment(New Point(sizeX, 0), True))
                    pg.Figures.Add(pf)

                    pf = New PathFigure
                    pf.StartPoint = New Point(sizeX / 2, 0)
                    pf.Segments.Add(New LineSegment(New Point(sizeX / 2, -sizeY), True))
                    pg.Figures.Add(pf)
                    upsideDown = True
                Else
                    pf.StartPoint = New Point(0, sizeY)
                    pf.Segments.Add(New LineSegment(New Point(sizeX, sizeY), True))
                    pg.Figures.Add(pf)

                    pf = New PathFigure
                    pf.StartPoint = New Point(sizeX / 2, sizeY)
                    pf.Segments.Add(New LineSegment(New Point(sizeX / 2, 0), True))
                    pg.Figures.Add(pf)
                    upsideDown = False
                End If

            Else

                ' A four-point fan is drawn as a cross, with a horizontal line at half height and
                ' a vertical line at half width.
                pf.StartPoint = New Point(0, sizeY / 2)
                pf.Segments.Add(New LineSegment(New Point(sizeX, sizeY / 2), True))
                pg.Figures.Add(pf)

                pf = New PathFigure
                pf.StartPoint = New Point(sizeX / 2, sizeY)
                pf.Segments.Add(New LineSegment(New Point(sizeX / 2, 0), True))
                pg.Figures.Add(pf)

            End If

            Dim p As New Shapes.Path
            p.Stroke = New SolidColorBrush(Colors.Yellow)
            p.Fill = New SolidColorBrush(Colors.Transparent)
            p.Data = pg

            CanvasPP.Children.Add(p)
            ' The two branches differ only in Top: nP1.Y for an upside-down fan and nP2.Y
            ' otherwise.
            If upsideDown Then
                Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), nP1.X)
                Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), nP1.Y)
            Else
                Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), nP1.X)
                Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), nP2.Y)
            End If

            ' The new path is also left as the last child, which is where the fan check at the
            ' start of AutoSize looks on the next run.
            Panel.SetZIndex(CanvasPP.Children(CanvasPP.Children.Count - 1), 1000)

            alayer = AdornerLayer.GetAdornerLayer(CanvasPP.Children(CanvasPP.Children.Count - 1))
            Dim Myfan As New adorners.FanAdorner(CanvasPP.Children(CanvasPP.Children.Count - 1), PointNumber, upsideDown)
            ' Three-point fans resize through ResizeFan and four-point fans through
            ' ResizeEllipticalFan; both report completion to ResizeFanCompleted.
            If PointNumber = 3 Then
                AddHandler Myfan.Resize, AddressOf ResizeFan
            Else
                AddHandler Myfan.Resize, AddressOf ResizeEllipticalFan
            End If
            AddHandler Myfan.ResizeCompleted, AddressOf ResizeFanCompleted
            alayer.Add(Myfan)
            lblFanSize.Visibility = Visibility.Visible

        End If
        NonAggiornareSlideRotation = False
    End Sub


    ''' <summary>
    ''' Returns the correction in canvas units that would snap the dragged bounds to the nearest
    ''' axis, rounded through FormatString, or 0 when no axis is within tolerance. The flags tell a
    ''' real 0 correction from no snap.
    ''' </summary>
    Private Function snapX(ByVal X As Double) As Double

        SnapLeft = False
        SnapRight = False
        SnapCenterX = False

        ' Element bounds are refreshed first so the comparisons use current positions.
        For Each myP As PassElement In SelectedPassElements
            myP.UpdatePositionAndBounds()
        Next

        Dim mybound As New Rect

        ' Opacity 0.99 marks a drawing tied to a single element, found through its last child.
        ' That element's top or bottom real bounds are used unless its TemplateCode is "TESTO".
        If DrGr(selectedElement).Opacity = 0.99 Then
            Dim i As Integer = IndividuaPassElementInPassP(DrGr(selectedElement).Children(DrGr(selectedElement).Children.Count - 1))
            If MyPassP.PassElements(i).TemplateCode.ToUpper <> "TESTO" Then
                If VSettings.ReferencedLayer.ToUpper = "TOP" Then
                    mybound = MyPassP.PassElements(i).TopBoundsreal
                Else
                    mybound = MyPassP.PassElements(i).bottomBoundsreal
                End If
            Else
                mybound = MultiSelectBoundRealFromList(SelectedPassElements)
            End If

        Else
            If VSettings.ReferencedLayer.ToUpper = "TOP" Then
                mybound = MultiSelectBoundRealFromList(SelectedPassElements)
            Else
                mybound = MultiSelectBottomBoundRealFromList(SelectedPassElements)
            End If
        End If

        Dim modX As Double

        ' Real left edge after the move. Example: start 100, bound left 90, pointer at 150 gives
        ' modX 140. An axis at 141 then yields a correction of +1, converted back with XVideo.
        modX = XReal(X, CanvasPP, MyPassP.Width) - ((XReal(startPoint.X, CanvasPP, MyPassP.Width)) - mybound.Left)

        ' Left edge is tried first, then right edge, then centre, and the first axis within
        ' tolerance wins. The centre pass scans AssiXC before AssiX.
        For Each ass As Double In Enumerable.Concat(AssiX, AssiXC)
            If Math.Abs(XReal(ass, CanvasPP, MyPassP.Width) - modX) < ConvertUM("MM", TOLLERANZA_SNAP) Then
                SnapLeft = True
                Return Format(XVideo(XReal(ass, CanvasPP, MyPassP.Width) - modX, CanvasPP, MyPassP.Width), VSettings.FormatString)
            End If
        Next
        modX = XReal(X, CanvasPP, MyPassP.Width) + (mybound.Right - XReal(startPoint.X, CanvasPP, MyPassP.Width))

        For Each ass As Double In Enumerable.Concat(AssiX, AssiXC)
            If Math.Abs(XReal(ass, CanvasPP, MyPassP.Width) - modX) < ConvertUM("MM", TOLLERANZA_SNAP) Then
                SnapRight = True
                Return Format(XVideo(XReal(ass, CanvasPP, MyPassP.Width) - modX, CanvasPP, MyPassP.Width), VSettings.FormatString)
            End If
        Next


        modX = XReal(X, CanvasPP, MyPassP.Width) + (((mybound.Right + mybound.Left) / 2) - (XReal(startPoint.X, CanvasPP, MyPassP.Width)))
        For Each ass As Double In Enumerable.Concat(AssiXC, AssiX)
            If Math.Abs(XReal(ass, CanvasPP, MyPassP.Width) - modX) < ConvertUM("MM", TOLLERANZA_SNAP) Then
                SnapCenterX = True
                Return Format(XVideo(XReal(ass, CanvasPP, MyPassP.Width) - modX, CanvasPP, MyPassP.Width), VSettings.FormatString)
            End If
        Next


        Return 0

    End Function

    ''' <summary>
    ''' Same three-pass snap as snapX, but in canvas units with TOLLERANZA_SNAP used directly. The
    ''' selected drawing's Bounds serve as the reference unless a non-"TESTO" element's TopBounds or
    ''' bottomBounds apply.
    ''' </summary>
    Private Function snapXORG(ByVal X As Double) As Double

        SnapLeft = False
        SnapRight = False
        SnapCenterX = False

        For Each myP As PassElement In SelectedPassElements
            myP.UpdatePositionAndBounds()
        Next

        Dim mybound As New Rect

        If DrGr(selectedElement).Opacity = 0.99 Then
            Dim i As Integer = IndividuaPassElementInPassP(DrGr(selectedElement).Children(DrGr(selectedElement).Children.Count - 1))

            If MyPassP.PassElements(i).TemplateCode.ToUpper <> "TESTO" Then
                If VSettings.ReferencedLayer.ToUpper = "TOP" Then
                    mybound = MyPassP.PassElements(i).TopBounds
                Else
                    mybound = MyPassP.PassElements(i).bottomBounds
                End If
            Else
                mybound = DrGr(selectedElement).Bounds
            End If
        Else
            mybound = DrGr(selectedElement).Bounds
        End If

        Dim modX As Double

        ' PEN_SIZE / 2 is added to the left edge and taken from the right, so the edges are
        ' measured inside the stroke.
        modX = X - (startPoint.X - (mybound.Left + (PEN_SIZE / 2)))

        For Each ass As Double In Enumerable.Concat(AssiX, AssiXC)
            If Math.Abs(ass - modX) < TOLLERANZA_SNAP Then
                SnapLeft = True
                Return Format((ass - modX), VSettings.FormatString)
            End If
        Next
        modX = X + ((mybound.Right - (PEN_SIZE / 2)) - startPoint.X)

        For Each ass As Double In Enumerable.Concat(AssiX, AssiXC)
            If Math.Abs(ass - modX) < TOLLERANZA_SNAP Then
                SnapRight = True
                Return Format((ass - modX), VSettings.FormatString)
            End If
        Next


        modX = X + (((mybound.Right + mybound.Left) / 2) - startPoint.X)
        For Each ass As Double In Enumerable.Concat(AssiXC, AssiX)
            If Math.Abs(ass - modX) < TOLLERANZA_SNAP Then
                SnapCenterX = True
                Return Format((ass - modX), VSettings.FormatString)
            End If
        Next


        ' A 0 return with all three flags False means no axis was close enough.
        Return 0

    End Function

End Class
