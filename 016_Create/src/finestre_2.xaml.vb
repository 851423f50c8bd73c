' Builds and edits cutting elements on the pass canvas and handles the editor's zoom, hover glow
' and per-layer tool buttons. Geometry is built as WPF PathGeometry figures and wrapped in V000 or
' other template objects. Each wrapper is placed in a PassElement with its layer, cut-type and
' tool lists, drawn onto CanvasPP and appended to MyPassP.PassElements. Most builders then select
' the newest canvas child, which relies on Draw adding its visual as the last child. Tool buttons
' write the chosen code into the apertures of SelectedPassElements, and the zoom slider rescales
' CanvasPP and scrolls toward the mouse.
Imports System.IO
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls.Canvas
Imports System.Windows.Media.Imaging
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Forms.DialogResult
Imports System.Math
Imports System.Windows.Media.Effects
Imports System.Xml
Imports System.Windows.Input
Imports Create.MouseGestures
Imports System.Windows.Shapes.Path
Imports VStudioClass
Imports System.Windows.Documents
Imports Microsoft.Win32
Imports Create.Utility
Imports _0_WPFLibrary
Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub BuildWOWizard(ByVal width As Double, ByVal height As Double, ByVal toolCodeO As String, ByVal toolCodeP As String, ByVal LGap As Double)

        ' Centres a width by height rectangle on the pass. For example, a 1000x800 pass and a
        ' 600x400 rectangle give offsets 200 and 200, so the rectangle spans from (200,200) to
        ' (800,600).
        Dim MatOffsetX As Double = MyPassP.Width / 2 - width / 2
        Dim MatOffsetY As Double = MyPassP.Height / 2 - height / 2
        Dim PFig1 As PathFigure
        Dim myvg As V000
        ' One layer list (layer 1) is passed to both elements built below.
        Dim lstLayer As New List(Of Short)
        Dim myTypeOfCutContour As New List(Of EnumClass.TypeOfCut) : myTypeOfCutContour.Add(EnumClass.TypeOfCut.Cut)
        Dim myToolListContour As New List(Of String)
        myToolListContour.Add(toolCodeO)

        Dim myTypeOfCutPointing As New List(Of EnumClass.TypeOfCut) : myTypeOfCutPointing.Add(EnumClass.TypeOfCut.PerFojratura)
        Dim myToolListPointing As New List(Of String)
        myToolListPointing.Add(toolCodeP)

        Dim MyGeoSet1 As New List(Of System.Windows.Media.PathGeometry)

        Dim MyPEl As PassElement
        Dim MyPg As PathGeometry

        ' Clears the selection first so that the grouping at the end joins only the two elements
        ' created here.
        DeselectAll()

        lstLayer.Clear()
        lstLayer.Add(1)
        PFig1 = New PathFigure
        PFig1.IsClosed = True
        ' The first element is the gap segment on the right edge, running upward from height-LGap
        ' to LGap. With the numbers above and LGap 50, it runs from (800,550) to (800,250) and
        ' gets the perforating cut type and toolCodeP.
        PFig1.StartPoint = New Point(MatOffsetX + width, MatOffsetY + height - LGap)
        PFig1.Segments.Add(New LineSegment(New Point(MatOffsetX + width, MatOffsetY + LGap), True))

        MyPg = New PathGeometry
        MyPg.Figures.Add(PFig1)
        MyGeoSet1.Clear()
        MyGeoSet1.Add(MyPg)
        myvg = New V000(MyGeoSet1)
        MyPEl = New PassElement(myvg, lstLayer, myTypeOfCutPointing, myToolListPointing)

        ' CDbl throws if the material width or height box holds non-numeric text.
        MyPEl.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(MyPEl)
        ' Adds the element just drawn, taken as the last canvas child, to the selection.
        SelectUIElement(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), False)


        PFig1 = New PathFigure
        PFig1.IsClosed = False
        ' The second element is an open contour that starts where the gap ends. It goes around the
        ' top, left and bottom edges and stops at the gap's start, so the two elements together
        ' trace the whole rectangle. It uses the Cut type and toolCodeO.
        PFig1.StartPoint = New Point(MatOffsetX + width, MatOffsetY + LGap)
        PFig1.Segments.Add(New LineSegment(New Point(MatOffsetX + width, MatOffsetY), True))
        PFig1.Segments.Add(New LineSegment(New Point(MatOffsetX, MatOffsetY), True))
        PFig1.Segments.Add(New LineSegment(New Point(MatOffsetX, MatOffsetY + height), True))
        PFig1.Segments.Add(New LineSegment(New Point(MatOffsetX + width, MatOffsetY + height), True))
        PFig1.Segments.Add(New LineSegment(New Point(MatOffsetX + width, MatOffsetY + height - LGap), True))
        MyPg = New PathGeometry
        MyPg.Figures.Add(PFig1)
        MyGeoSet1.Clear()
        MyGeoSet1.Add(MyPg)
        myvg = New V000(MyGeoSet1)
        MyPEl = New PassElement(myvg, lstLayer, myTypeOfCutContour, myToolListContour)

        MyPEl.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(MyPEl)
        SelectUIElement(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), False)


        ' Groups the two selected elements into one.
        cmdGroup_Click(Me, Nothing)

    End Sub


    ''' <summary>
    ''' Shared hover handler for the ten canP canvases. It maps the colour theme,
    ''' case-insensitively, to a hex colour and applies an outer glow of size 10 to the control
    ''' under the mouse. Any exception leaves the control without a glow.
    ''' </summary>
    Private Sub canP1_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles canP1.MouseEnter, canP2.MouseEnter, canP3.MouseEnter, canP4.MouseEnter, canP5.MouseEnter, canP6.MouseEnter, canP7.MouseEnter, canP8.MouseEnter, canP9.MouseEnter, canP10.MouseEnter
        Dim txtcolor As String
        Try
            'Aggiungi Outglow
            Select Case VSettings.ColorTheme.ToUpper
                Case Is = "RED"
                    txtcolor = "#FFFF5E00"
                Case Is = "BLUE"
                    txtcolor = "#FF00ADFF"
                Case Is = "GREEN"
                    txtcolor = "#FFB0C81D"
                Case Is = "WHITE"
                    txtcolor = "#FFFFFFFF"
                Case Is = "YELLOW"
                    txtcolor = "#FFE0B509"
            End Select
            Dim myOg As New OuterGlowBitmapEffect
            myOg.GlowColor = FunzioniGrafiche.Hex2RGB(txtcolor)
            myOg.GlowSize = 10
            sender.BitmapEffect = myOg
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub
    Private Sub canP1_Mouseleave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles canP1.MouseLeave, canP2.MouseLeave, canP3.MouseLeave, canP4.MouseLeave, canP5.MouseLeave, canP6.MouseLeave, canP7.MouseLeave, canP8.MouseLeave, canP9.MouseLeave, canP10.MouseLeave
        ' Removes the glow that MouseEnter added.
        sender.BitmapEffect = Nothing
    End Sub

    ''' <summary>
    ''' Handles all nine layer tool buttons. The last character of the button's name (1 to 9) is
    ''' used as the layer number. It finds the matching IMGL icon and CBOL combo, and also picks the
    ''' aperture index, which is that digit minus 1.
    ''' </summary>
    Private Sub cmdL1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdL9.Click, cmdL8.Click, cmdL7.Click, cmdL6.Click, cmdL5.Click, cmdL4.Click, cmdL3.Click, cmdL2.Click, cmdL1.Click
        ' Records an undo step, then holds UNDO False while the change is made. It is set back to
        ' True on both exit paths.
        addStepToUndoRedoList(True)
        UNDO = False

        Dim SceltaTool As New SceltaTool
        SceltaTool.OldTool = LayerGetObject("IMGL", Microsoft.VisualBasic.Right(sender.name, 1)).tooltip
        SceltaTool.TipoDiTaglio = LayerGetObject("CBOL", Microsoft.VisualBasic.Right(sender.name, 1)).text
        ' A layer with no cut type selected gets no tool dialog.
        If SceltaTool.TipoDiTaglio = "" Then
            UNDO = True
            Exit Sub
        End If
        NonMassimizzare = True
        SceltaTool.ShowDialog()

        If SceltaTool.ChosenCode <> "" Then


            LayerGetObject("IMGL", Microsoft.VisualBasic.Right(sender.name, 1)).source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(SceltaTool.ChosenCode) & ".ico", UriKind.Relative))
            ' Strips a leading "code - " from the description so the prefix is not doubled. For
            ' example, code T1 with description "T1 - Knife" gives the tooltip "T1 - Knife".
            LayerGetObject("IMGL", Microsoft.VisualBasic.Right(sender.name, 1)).tooltip = SceltaTool.ChosenCode & " - " & SceltaTool.Description.Replace(SceltaTool.ChosenCode + " - ", "").Trim
            ' Needs at least one selected element. When the first one is a Testo with more than
            ' one aperture, the icons of layers 1 and 2 get the chosen tool too.
            If TypeOf (SelectedPassElements.Item(0).ObjTemplate) Is Testo = True AndAlso SelectedPassElements.Item(0).Apertures.Count > 1 Then
                LayerGetObject("IMGL", 1).source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(SceltaTool.ChosenCode) & ".ico", UriKind.Relative))
                LayerGetObject("IMGL", 1).tooltip = SceltaTool.ChosenCode & " - " & SceltaTool.Description.Replace(SceltaTool.ChosenCode + " - ", "").Trim
                LayerGetObject("IMGL", 2).source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(SceltaTool.ChosenCode) & ".ico", UriKind.Relative))
                LayerGetObject("IMGL", 2).tooltip = SceltaTool.ChosenCode & " - " & SceltaTool.Description.Replace(SceltaTool.ChosenCode + " - ", "").Trim
            End If
            Dim iconName As String = FunzioniGeneriche.GetToolIconName(SceltaTool.ChosenCode)

            ' Assigns the tool to the clicked layer's aperture in every selected element. For
            ' Testo elements with several apertures, it also assigns it to apertures 0 and 1,
            ' which keeps the two layers in step.
            For Each myObj As PassElement In SelectedPassElements
                myObj.Apertures.Item(Microsoft.VisualBasic.Right(sender.name, 1) - 1).UtensileCode = SceltaTool.ChosenCode
                If TypeOf (myObj.ObjTemplate) Is Testo = True AndAlso myObj.Apertures.Count > 1 Then
                    myObj.Apertures.Item(0).UtensileCode = SceltaTool.ChosenCode
                    myObj.Apertures.Item(1).UtensileCode = SceltaTool.ChosenCode
                End If



            Next
        End If
        UNDO = True

    End Sub


    ''' <summary>
    ''' Returns the default tool code held in settings for each cut type. A type not listed here,
    ''' such as None, falls through the Select and the function returns Nothing.
    ''' </summary>
    Private Function ToolForTypeOfCutMulti(ByVal TipoTaglio As VStudioClass.EnumClass.TypeOfCut) As String

        Select Case TipoTaglio
            Case EnumClass.TypeOfCut.Cut
                Return VSettings.CutTool
            Case EnumClass.TypeOfCut.Inciso
                Return VSettings.InnerCutTool
            Case EnumClass.TypeOfCut.Cordonatura
                Return VSettings.CreasingTool
            Case EnumClass.TypeOfCut.Ptofratura
                Return VSettings.DecorTool
            Case EnumClass.TypeOfCut.Scanalatura
                Return VSettings.OscillatingCutTool
            Case EnumClass.TypeOfCut.VGroove
                Return VSettings.VCutTool
            Case EnumClass.TypeOfCut.PerFojratura
                Return VSettings.PerforatingCutTool
            Case EnumClass.TypeOfCut.Mezzotaglio
                Return VSettings.HalfCutTool
            Case EnumClass.TypeOfCut.Debossing
                Return VSettings.DebossingTool
            Case EnumClass.TypeOfCut.CutRev
                Return VSettings.ReverseCutTool
            Case EnumClass.TypeOfCut.Voolgroove
                Return VSettings.VGrooveTool
            Case EnumClass.TypeOfCut.Bevel
                Return VSettings.BevelCutTool
            Case EnumClass.TypeOfCut.Kiss_Cut
                Return VSettings.KissCutTool
            Case EnumClass.TypeOfCut.Drop
                Return VSettings.DropTool
        End Select
    End Function
    ''' <summary>
    ''' Replaces the tool detail list with the content of settings\toolsdetail.xml under
    ''' PathSettings.
    ''' </summary>
    Private Sub LoadDetTool()
        ListaDetTool.Clear()
        ListaDetTool = VStudioClass.ToolsDetail.LoadToolsDetails(PathSettings & "\settings\toolsdetail.xml")

    End Sub


    ''' <summary>
    ''' RoL "R" builds an S999 template and any other value builds an S998, both with the same size,
    ''' position and an empty start list.
    ''' </summary>
    Private Sub DrawMisurino(ByVal RoL As String, ByVal W As Double, ByVal H As Double, ByVal X As Double, ByVal Y As Double)


        Dim k As Object
        Dim myKStart As New List(Of Double)
        If RoL = "R" Then
            k = New S999(W, H, 1, myKStart, X, Y)
        Else
            k = New S998(W, H, 1, myKStart, X, Y)
        End If

        Dim myLayers As New List(Of Short) : myLayers.Add(1)
        ' Cut type None with tool T40GREEN.
        Dim myTypeOfCut As New List(Of EnumClass.TypeOfCut) : myTypeOfCut.Add(EnumClass.TypeOfCut.None)
        Dim myToolName As New List(Of String) : myToolName.Add("T40GREEN")


        Dim SecondElement As New PassElement(k, myLayers, myTypeOfCut, myToolName)
        ' Uses MyPassP's own width and height rather than the material text boxes.
        SecondElement.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, False, True)
        ' A Z-index of 10000 keeps this element above the other canvas children.
        Panel.SetZIndex(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), 10000)
        MyPassP.PassElements.Add(SecondElement)
        SelectUIElement(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), True)

        AggiornaInterfaccia()


    End Sub

    ''' <summary>
    ''' Smooths the first figure of the first aperture of the first pass element and adds the result
    ''' as a new element. Every segment of that figure must be a LineSegment, because each one is
    ''' cast directly.
    ''' </summary>
    Private Sub ProvaBezier()
        ' d is the path length that must build up before another vertex is kept as a spline knot.
        Dim d As Double = 10
        Dim MyPath As System.Windows.Media.PathGeometry = MyPassP.PassElements(0).Apertures(0).GeoDraw.Geometry

        Dim lst As New List(Of Point)
        Dim lstToDraw As New List(Of System.Windows.Point)
        Dim myCurrentDistance As Double
        Dim dl As Double
        FunzioniGrafiche.ConvertiRotazionePositiva(MyPath.Figures.Item(0))
        lst.Add(MyPath.Figures(0).StartPoint)

        For i As Integer = 0 To MyPath.Figures(0).Segments.Count - 1
            If i = 0 Then
                ' dl is the length of segment i, measured from the previous vertex (or from the
                ' start point for segment 0).
                dl = FunzioniGeneriche.Distanza(CType(MyPath.Figures(0).Segments(i), LineSegment).Point, lst.Item(0))
            Else
                dl = FunzioniGeneriche.Distanza(CType(MyPath.Figures(0).Segments(i), LineSegment).Point, CType(MyPath.Figures(0).Segments(i - 1), LineSegment).Point)
            End If
            myCurrentDistance = myCurrentDistance + dl
            ' A segment longer than 2, or the last segment, closes the current run of knots.
            ' Shorter segments are treated as part of a curve.
            If dl > 2 Or i = MyPath.Figures(0).Segments.Count - 1 Then
                If lst.Count > 2 Then
                    If i = MyPath.Figures(0).Segments.Count - 1 Then
                        ' The run ends at the last vertex, or otherwise at the start of the long
                        ' segment. The long segment itself is rebuilt as the straight jump from
                        ' this run's end to the next run's first point.
                        lst.Add(CType(MyPath.Figures(0).Segments(i), LineSegment).Point)
                    Else
                        lst.Add(CType(MyPath.Figures(0).Segments(i - 1), LineSegment).Point)
                    End If
                    Dim controlPoint1() As System.Windows.Point
                    Dim controlPoint2() As System.Windows.Point
                    ' Fills one pair of control points for each pair of neighbouring knots, so
                    ' index j-1 covers the curve from knot j-1 to knot j.
                    tallalin.BezierSpline.GetCurveControlPoints(lst.ToArray, controlPoint1, controlPoint2)
                    For j As Integer = 1 To lst.Count - 1
                        Dim curve As New List(Of System.Windows.Point)
                        curve.Add(lst.Item(j - 1))
                        curve.Add(controlPoint1(j - 1))
                        curve.Add(controlPoint2(j - 1))
                        curve.Add(lst.Item(j))
                        Dim interval As Integer = 10
                        ' Samples each cubic at t = 0, 0.1 … 1, which gives 11 points per curve.
                        For k As Integer = 0 To interval
                            lstToDraw.Add(PointOnCubicBezier(curve, k / interval))
                        Next

                    Next

                Else
                    ' Runs of two points or fewer are copied unchanged, with no smoothing.
                    lstToDraw.AddRange(lst)
                End If
                myCurrentDistance = 0
                lst.Clear()
                lst.Add(CType(MyPath.Figures(0).Segments(i), LineSegment).Point)
            ElseIf myCurrentDistance > d Then
                lst.Add(CType(MyPath.Figures(0).Segments(i), LineSegment).Point)
                myCurrentDistance = 0
            End If
        Next
        Dim PFig1 As New PathFigure
        ' The samples become a polyline. If no samples were produced, lstToDraw(0) throws.
        PFig1.StartPoint = lstToDraw(0)
        For i As Integer = 1 To lstToDraw.Count - 1
            PFig1.Segments.Add(New LineSegment(lstToDraw(i), True))
        Next
        Dim MyPg As New PathGeometry
        MyPg.Figures.Add(PFig1)
        Dim MyGeoSet1 As New List(Of System.Windows.Media.PathGeometry)
        MyGeoSet1.Add(MyPg)
        Dim myvg As New V000(MyGeoSet1)
        ' The smoothed copy goes on the highest layer, with the default tool and the Cut type.
        Dim maxlayer As Integer = FunzioniGeneriche.GetMaxLayer()
        Dim lstLayer As New List(Of Short)
        lstLayer.Add(maxlayer)
        Dim myTypeOfCutContour As New List(Of EnumClass.TypeOfCut)
        Dim myToolListContour As New List(Of String)
        myToolListContour.Add(FunzioniGeneriche.GetDefautlToolCode())
        myTypeOfCutContour.Add(EnumClass.TypeOfCut.Cut)
        Dim MyPEl As New PassElement(myvg, lstLayer, myTypeOfCutContour, myToolListContour)
        MyPEl.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(MyPEl)
    End Sub

    ''' <summary>
    ''' Draws three test frames straight onto CanvasPP; they are not added to PassElements. Each one
    ''' starts from a clone of the 500x700 rectangle at (100,100), so geo itself is never changed.
    ''' </summary>
    Private Sub cmdProve_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdProve.Click
        Dim geo As Geometry = New RectangleGeometry(New Rect(100, 100, 500, 700))
        Dim geo1 As Geometry = geo.Clone
        Dim rect As RectangleGeometry = New RectangleGeometry(New Rect(300, 300, 100, 300))
        ' First frame: the outer rectangle with a 100x300 hole cut out at (300,300).
        geo1 = Geometry.Combine(geo1, rect, GeometryCombineMode.Exclude, Nothing)
        Dim myPath As New System.Windows.Shapes.Path
        myPath.Data = geo1
        myPath.Fill = New SolidColorBrush(Colors.Gray)
        myPath.Stroke = New SolidColorBrush(Colors.White)
        myPath.StrokeThickness = 1
        CanvasPP.Children.Add(myPath)

        Dim geo2 As Geometry = geo.Clone
        rect = New RectangleGeometry(New Rect(200, 200, 300, 500))

        ' Removing (200,200,300,500) leaves a frame 100 units wide.
        geo2 = Geometry.Combine(geo2, rect, GeometryCombineMode.Exclude, Nothing)

        Dim rect2 As Geometry = New RectangleGeometry(New Rect(220, 220, 260, 460))
        ' A ring 30 units wide, set 20 units inside the inner edge of the 100-wide frame, which is
        ' then joined to that frame.
        rect2 = Geometry.Combine(rect2, New RectangleGeometry(New Rect(250, 250, 200, 400)), GeometryCombineMode.Exclude, Nothing)


        geo2 = Geometry.Combine(geo2, rect2, GeometryCombineMode.Union, Nothing)


        Dim myPath2 As New System.Windows.Shapes.Path
        myPath2.Data = geo2
        myPath2.Fill = New SolidColorBrush(Colors.DimGray)
        myPath2.Stroke = New SolidColorBrush(Colors.White)
        myPath2.StrokeThickness = 1
        CanvasPP.Children.Add(myPath2)

        Dim geo3 As Geometry = geo.Clone
        Dim rect3 As Geometry = New RectangleGeometry(New Rect(150, 150, 400, 600))
        ' Third frame: removing (150,150,400,600) leaves a border 50 units wide.
        geo3 = Geometry.Combine(geo3, rect3, GeometryCombineMode.Exclude, Nothing)
        Dim myPath3 As New System.Windows.Shapes.Path
        myPath3.Data = geo3
        myPath3.Fill = New SolidColorBrush(Colors.LightGray)
        myPath3.Stroke = New SolidColorBrush(Colors.White)
        myPath3.StrokeThickness = 1
        CanvasPP.Children.Add(myPath3)

    End Sub

    ''' <summary>
    ''' Returns the distance from pt to the segment p1-p2 and sets closest to the nearest point on
    ''' the segment. The offset is added to X but subtracted from Y before measuring. dx, dy and t
    ''' are held as Single.
    ''' </summary>
    Private Function FindDistanceToSegment( _
     pt As Point, p1 As Point, p2 As Point, _
     ByRef closest As Point, Optional ByVal OffsetX As Double = 0, Optional ByVal OffsetY As Double = 0) As Double
        pt = New Point(pt.X + OffsetX, pt.Y - OffsetY)
        Dim dx As Single = p2.X - p1.X
        Dim dy As Single = p2.Y - p1.Y

        ' A segment of zero length reduces to the distance between two points.
        If (dx = 0) AndAlso (dy = 0) Then
            ' It's a point not a line segment.
            closest = p1
            dx = pt.X - p1.X
            dy = pt.Y - p1.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End If
        ' Calculate the t that minimizes the distance.
        Dim t As Single = ((pt.X - p1.X) * dx + _
            (pt.Y - p1.Y) * dy) / (dx * dx + dy * dy)
        ' See if this represents one of the segment's endpoints or a point in the middle.
        If t < 0 Then
            ' For t < 0 the projection lies before p1. For example, p1 (0,0), p2 (10,0) and pt
            ' (-4,3) give t = -0.4, so closest is p1 and the distance is 5.
            closest = New Point(p1.X, p1.Y)
            dx = pt.X - p1.X
            dy = pt.Y - p1.Y
        ElseIf t > 1 Then
            closest = New Point(p2.X, p2.Y)
            dx = pt.X - p2.X
            dy = pt.Y - p2.Y
        Else
            ' For 0 ≤ t ≤ 1 the foot of the perpendicular lies on the segment. For example, pt
            ' (5,3) gives t = 50/100 = 0.5, so closest is (5,0) and the distance is 3.
            closest = New Point(p1.X + t * dx, p1.Y + t * dy)
            dx = pt.X - closest.X
            dy = pt.Y - closest.Y
        End If
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    Private Sub sldZoom_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldZoom.ValueChanged
        Try


            ' Only an exact value of 1 restores the unscaled view. It shows the four rulers,
            ' clears the layout transform and resets pos and Zooming.
            If sender.value = 1 Then
                pos = False
                Zooming = False
                BottomRuler.Visibility = Visibility.Visible
                TopRuler.Visibility = Visibility.Visible
                leftRuler.Visibility = Visibility.Visible
                RightRuler.Visibility = Visibility.Visible
                setBevel(True)
                CanvasPP.LayoutTransform = Nothing

            Else


                ' Any other value hides the rulers and scales the canvas through LayoutTransform,
                ' which also changes the scroll extents.
                Zooming = True
                BottomRuler.Visibility = Visibility.Hidden
                TopRuler.Visibility = Visibility.Hidden
                leftRuler.Visibility = Visibility.Hidden
                RightRuler.Visibility = Visibility.Hidden
                setBevel(False)
                Dim myST As New ScaleTransform(sender.value, sender.value)
                CanvasPP.LayoutTransform = myST


                ' Stores the mouse position as a percentage of the viewport. For example, X 300 in
                ' a 600-wide viewport gives 50, so the view scrolls to half of ScrollableWidth.
                PercentX = Mouse.GetPosition(ScrollView).X / ScrollView.ViewportWidth * 100
                PercentY = Mouse.GetPosition(ScrollView).Y / ScrollView.ViewportHeight * 100


                ScrollView.ScrollToVerticalOffset(ScrollView.ScrollableHeight * PercentY / 100)
                ScrollView.ScrollToHorizontalOffset(ScrollView.ScrollableWidth * PercentX / 100)


            End If
            ' The tooltip shows the zoom as a whole percentage. For example, 1.5 shows as "150 %".
            sldZoom.ToolTip = Microsoft.VisualBasic.Format(sldZoom.Value * 100, "0") & " %"

        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    Private Sub cmdZoomM_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdZoomM.Click
        ' Changing the slider value raises ValueChanged, which applies the zoom. The slider keeps
        ' the value within its Minimum and Maximum.
        sldZoom.Value -= 0.1
        sldZoom.ToolTip = Microsoft.VisualBasic.Format(sldZoom.Value * 100, "0") & " %"
    End Sub


    Private Sub cmdZoomP_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdZoomP.Click
        ' Steps the zoom up by 0.1, which is 10 percentage points, through the same ValueChanged
        ' path.
        sldZoom.Value += 0.1
        sldZoom.ToolTip = Microsoft.VisualBasic.Format(sldZoom.Value * 100, "0") & " %"
    End Sub
End Class
