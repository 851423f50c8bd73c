' Draws a drawing project onto the WPF canvas CanvasPP, converts points between page units and
' canvas pixels, snaps pointer positions to nodes and grid points, and switches the side info
' panels. Shape elements keep their nodes in page units with Y growing upward; ToVideoCoord scales
' them to the canvas and flips Y, and ToRealCoord undoes that. Both conversions read
' CanvasPP.Width and Height, which CalcolaCanvasSize sets from the work area while clearing the
' canvas, so a full redraw through DrawProject has to follow it. Grid dots and the temporary
' preview are found again later by their Tag text.
Imports System.Xml.Serialization
Imports VStudioClass.EnumClass
Imports System.Windows.Media.Animation
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits System.Windows.Window


#Region "Form Cariche"

    'Shape caricata dall'utente

    Private Sub DrawShapeElement(ByVal se As ShapeElement, ByVal c As Color)
        ' Every element becomes one open PathFigure made only of straight LineSegments, with arcs
        ' approximated by short chords. The figure is wrapped in a GeometryDrawing inside a
        ' DrawingImage, and the Image is added to CanvasPP at ZIndex 10 with hit testing off.
        Dim Geom As New PathGeometry
        Dim PFig As New PathFigure

        Select Case se.Type
            Case Modalità.Arc2P

                ' Built from the page-unit nodes, so Y grows upward here. Its direction picks
                ' which quarter ellipse joins node 0 to node 1.
                Dim ArcVector As New Vector((se.Nodes(1).X - se.Nodes(0).X), (se.Nodes(1).Y - se.Nodes(0).Y))
                Dim startVector As New Vector(1, 0)   'questo é il punto 0° del cerchio
                Dim lstVideoCoordinatesForArc As New List(Of Point)
                lstVideoCoordinatesForArc = ListToVideoCoord(se.Nodes)
                Dim VectorAngle As Double
                Dim startAngle As Double  ' 90: Arco a PI/2, 180: Arco per 2PI, 270 Arco a 3PI/2 ...
                Dim endAngle As Double
                Dim strtangDirection As Integer
                Dim startPoint As Point
                ' AngleBetween gives signed degrees, and adding 360 maps them to 0 to 360. For
                ' example, (3,-3) gives -45, which becomes 315.
                VectorAngle = Vector.AngleBetween(startVector, ArcVector)
                If VectorAngle < 0 Then VectorAngle += 360
                '0°-90
                If VectorAngle >= 0.0001 AndAlso VectorAngle <= 89.9999 Then
                    ' Each quadrant branch picks startPoint as one of the two corners of the box
                    ' spanned by the nodes that is not a node itself. The vertices are startPoint
                    ' offset by EllipsPointAtV at each whole degree from startAngle to endAngle. A
                    ' direction of -1 walks the degrees down and +1 walks them up.
                    If se.ArcMode = ArcDirection.CounterClockWise Then
                        'se sono in senso antiorario disegno l'arco a partire dal punto più a sinistra e salgo in senso antiorario
                        strtangDirection = -1
                        startAngle = 180
                        endAngle = 90
                        startPoint = New Point(lstVideoCoordinatesForArc(1).X, lstVideoCoordinatesForArc(0).Y)
                    Else
                        strtangDirection = 1
                        startAngle = 270
                        endAngle = 360
                        startPoint = New Point(lstVideoCoordinatesForArc(0).X, lstVideoCoordinatesForArc(1).Y)
                    End If
                    '90-180
                ElseIf VectorAngle >= 90.0001 AndAlso VectorAngle <= 179.9999 Then
                    If se.ArcMode = ArcDirection.CounterClockWise Then
                        strtangDirection = -1
                        startAngle = 270
                        endAngle = 180
                        startPoint = New Point(lstVideoCoordinatesForArc(0).X, lstVideoCoordinatesForArc(1).Y)
                    Else
                        strtangDirection = 1
                        startAngle = 0
                        endAngle = 90
                        startPoint = New Point(lstVideoCoordinatesForArc(1).X, lstVideoCoordinatesForArc(0).Y)
                    End If
                    '180-270
                ElseIf VectorAngle >= 180.0001 AndAlso VectorAngle <= 269.9999 Then
                    If se.ArcMode = ArcDirection.CounterClockWise Then
                        strtangDirection = -1
                        startAngle = 360
                        endAngle = 270
                        startPoint = New Point(lstVideoCoordinatesForArc(1).X, lstVideoCoordinatesForArc(0).Y)
                    Else
                        strtangDirection = 1
                        startAngle = 90
                        endAngle = 180
                        startPoint = New Point(lstVideoCoordinatesForArc(0).X, lstVideoCoordinatesForArc(1).Y)
                    End If
                    '270-360
                ElseIf VectorAngle >= 270.0001 AndAlso VectorAngle <= 359.9999 Then
                    If se.ArcMode = ArcDirection.CounterClockWise Then
                        strtangDirection = -1
                        startAngle = 90
                        endAngle = 0
                        startPoint = New Point(lstVideoCoordinatesForArc(0).X, lstVideoCoordinatesForArc(1).Y)
                    Else
                        strtangDirection = 1
                        startAngle = 180
                        endAngle = 270
                        startPoint = New Point(lstVideoCoordinatesForArc(1).X, lstVideoCoordinatesForArc(0).Y)
                    End If
                ElseIf VectorAngle = 0 OrElse VectorAngle = 90 OrElse VectorAngle = 180 OrElse _
                       VectorAngle = 270 OrElse VectorAngle = 360 Then
                    ' A vector lying exactly on an axis gets the sentinel endAngle -1000.
                    startAngle = 0
                    endAngle = -1000
                Else
                    ' Angles in the tiny gaps between the ranges, such as 89.99995, also get the
                    ' sentinel. No vertices are generated, and a figure with no segments is still
                    ' added to the canvas.
                    startAngle = 0
                    endAngle = -1000
                End If
                If endAngle <> -1000 Then
                    ' Axis lengths are twice the box sides. Nodes 100 and 60 pixels apart give nAx
                    ' 200 and nAy 120.
                    Dim nAx As Double = 2 * Math.Abs(lstVideoCoordinatesForArc(0).X - lstVideoCoordinatesForArc(1).X)
                    Dim nAy As Double = 2 * Math.Abs(lstVideoCoordinatesForArc(0).Y - lstVideoCoordinatesForArc(1).Y)

                    PFig.StartPoint = Point.Add(startPoint, CType(FunzioniVarie.EllipsPointAtV(nAx, nAy, startAngle), Vector))
                    Dim i As Integer = 1
                    ' The loop runs 90 times for a quarter. From 180 to 90 with step -1, curAngle
                    ' goes 180 down to 91 and i from 1 to 90, so the last vertex is at exactly 90
                    ' degrees.
                    For curAngle As Integer = startAngle To endAngle - strtangDirection Step strtangDirection
                        PFig.Segments.Add(New LineSegment(Point.Add(startPoint, CType(FunzioniVarie.EllipsPointAtV(nAx, nAy, startAngle + strtangDirection * i), Vector)), True))
                        i += 1
                    Next
                End If
            Case Modalità.Arc3P
                Dim startVector As New Vector(1, 0)
                ' Needs the first and third nodes to differ in X or Y. If they coincide,
                ' CancelDrawing is called and the figure stays empty.
                If Not se.Nodes(0).X = se.Nodes(2).X Or Not se.Nodes(0).Y = se.Nodes(2).Y Then
                    Dim centralPoint As Point
                    Dim radius As Double
                    FunzioniVarie.ArcoPer3Punti(se.Nodes(0), se.Nodes(1), se.Nodes(2), centralPoint, radius) 'questo mi ritorna radius e centralPoint
                    ' disegno un arco dagli estremi
                    Dim lstCW As New List(Of Point)
                    ' The node list is copied, so appending the closing node does not change
                    ' se.Nodes. A clockwise result steps the angle by -3 degrees, otherwise by +3.
                    lstCW.InsertRange(0, se.Nodes)
                    lstCW.Add(se.Nodes(0))  'Per il controllo di CW mi serve un'altra coordinata
                    Dim direzione As Integer
                    If FunzioniVarie.RotazioneOraria(lstCW) Then
                        direzione = -3
                    Else
                        direzione = 3
                    End If
                    Dim angleArc1 As Double
                    Dim angleArc2 As Double
                    Dim Arco1 As New Vector(se.Nodes(0).X - centralPoint.X, se.Nodes(0).Y - centralPoint.Y)
                    Dim Arco2 As Vector
                    ' Both end angles are measured from the centre in page units and mapped to 0
                    ' to 360.
                    angleArc1 = Vector.AngleBetween(startVector, Arco1)
                    If angleArc1 < 0 Then angleArc1 += 360
                    Arco2 = New Vector(se.Nodes(2).X - centralPoint.X, se.Nodes(2).Y - centralPoint.Y)
                    angleArc2 = Vector.AngleBetween(startVector, Arco2)
                    If angleArc2 < 0 Then angleArc2 += 360
                    ' Unwrapping makes the sweep reach the end angle in the chosen direction.
                    ' Counterclockwise from 350 to 20 turns the start into -10. Clockwise from 20
                    ' to 350 turns the end into -10.
                    If direzione > 0 And angleArc2 < angleArc1 Then angleArc1 -= 360
                    If direzione < 0 And angleArc2 > angleArc1 Then angleArc2 -= 360
                    ' Unlike the two-point arc, the points are computed in page units and only
                    ' each result goes through ToVideoCoord.
                    PFig.StartPoint = ToVideoCoord(FunzioniVarie.getPointAtAngle(centralPoint, radius, angleArc1))
                    Dim i As Integer = 1
                    ' The sweep from -10 to 20 with step 3 runs ang over -10, -7, ..., 17, which
                    ' is 10 passes. It adds points at -7 up to 20.
                    For ang As Double = angleArc1 To angleArc2 - direzione Step direzione
                        Dim newPoint As Point = ToVideoCoord(FunzioniVarie.getPointAtAngle(centralPoint, radius, angleArc1 + direzione * i))
                        PFig.Segments.Add(New LineSegment(newPoint, True))
                        i += 1
                    Next
                    ' Appending node 2 exactly ends the arc on the third node even when the sweep
                    ' is not a multiple of 3 degrees.
                    PFig.Segments.Add(New LineSegment(ToVideoCoord(se.Nodes(2)), True))
                Else
                    CancelDrawing()
                End If
            ' Consecutive nodes are joined in canvas coordinates. At least one node is needed for
            ' StartPoint.
            Case Modalità.Rectangle, Modalità.Polyline
                Dim listPointA As New List(Of Point)
                listPointA = ListToVideoCoord(se.Nodes)
                PFig.StartPoint = listPointA(0)
                For i As Integer = 1 To (listPointA.Count - 1)
                    PFig.Segments.Add(New LineSegment(listPointA(i), True))
                Next
        End Select
        ' No closing segment is added, so an outline looks closed only if its node list returns to
        ' the first point.
        PFig.IsClosed = False
        Geom.Figures.Add(PFig)
        Dim g As New GeometryDrawing
        ' The fill is transparent and the outline uses a 1 pixel pen in the requested colour.
        g.Brush = New SolidColorBrush(Colors.Transparent)
        g.Pen = New Pen(New SolidColorBrush(c), 1)
        g.Geometry = Geom
        Dim d As New DrawingImage
        d.Drawing = g
        Dim tempPath As New Image
        tempPath.Source = d
        ' The element's Tag lets later code find this image. RemoveTempShapeElement does so by
        ' matching the tag text TEMPSHEL.
        tempPath.Tag = se.Tag
        tempPath.Focusable = False
        tempPath.IsHitTestVisible = False
        Panel.SetZIndex(tempPath, 10)
        CanvasPP.Children.Add(tempPath)
        ' A DrawingImage shows only its drawing's bounding box, so placing the Image at
        ' g.Bounds.Left and Top puts every vertex back at its canvas coordinate.
        Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), g.Bounds.Left)
        Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), g.Bounds.Top)
    End Sub

    Private Sub DrawTempShapeElement(Optional ByVal RemoveOtherTemp As Boolean = True)
        ' Nothing is drawn for a missing or empty temporary element. Otherwise the previous
        ' preview is removed first by default, so only one light green preview stays on the
        ' canvas.
        If Not (tempShapeElement Is Nothing) AndAlso Not tempShapeElement.IsEmpty Then
            If RemoveOtherTemp Then RemoveTempShapeElement()
            DrawShapeElement(tempShapeElement, Colors.LightGreen)
        End If
    End Sub

    Private Sub RemoveTempShapeElement()
        ' Only the first child whose tag text is TEMPSHEL is removed. Removal happens after the
        ' loop so the children collection is not changed while it is being enumerated. Exceptions
        ' are swallowed.
        If Not (tempShapeElement Is Nothing) Then

            Dim rTemp As Object
            Try
                For Each R In CanvasPP.Children
                    If R.tag.ToString = "TEMPSHEL" Then
                        rTemp = R
                        Exit For
                    End If
                Next
                If Not (rTemp Is Nothing) Then CanvasPP.Children.Remove(rTemp)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Full redraw in a fixed order: clear the canvas, add the background image, add the grid, then
    ''' draw each project shape. The add order sets the stacking of children that share a ZIndex.
    ''' </summary>
    Public Sub DrawProject()
        'At first I remove all disiplayed shapes
        CanvasPP.Children.Clear()
        'Verifico se c'è l'immagine la disegno
        If Not (Me.BackImage Is Nothing) Then
            BackImage.Width = FunzioniVarie.XVideo(PageSize.Width, CanvasPP, PageSize.Width)
            BackImage.Height = FunzioniVarie.YVideoTop(PageSize.Height, CanvasPP, PageSize.Height)
            CanvasPP.Children.Add(BackImage)
            ' The background is centred on the canvas. An 800 pixel canvas with a 600 pixel image
            ' gives a left offset of 100.
            Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), (CanvasPP.Width - BackImage.Width) / 2)
            Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), (CanvasPP.Height - BackImage.Height) / 2)
        End If
        DrawGrid()
        Try
            ' An exception from any shape stops the loop silently, so later shapes are not drawn.
            For Each obj As Shape In Prj.Shapes
                DrawShape(obj)
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' All six panels are collapsed and the one named by the code is shown; an unknown code leaves
    ''' all of them hidden. Values come from SelectedShapeElement, formatted with
    ''' VSettings.FormatString. If there is no selection or too few nodes, the error is swallowed
    ''' and the panel shows its previous text.
    ''' </summary>
    Public Sub ShowInfoPanel(ByVal Pan As String)
        'Nascondo tutto
        DockPanelPageInfo.Visibility = Windows.Visibility.Collapsed
        DockPanelSegmentInfo.Visibility = Windows.Visibility.Collapsed
        DockPanelLineInfo.Visibility = Windows.Visibility.Collapsed
        DockPanel2PArcInfo.Visibility = Windows.Visibility.Collapsed
        DockPanel3PArcInfo.Visibility = Windows.Visibility.Collapsed
        DockPanelPLInfo.Visibility = Windows.Visibility.Collapsed
        Select Case Pan
            Case "P"
                DockPanelPageInfo.Visibility = Windows.Visibility.Visible
            Case "S"
                DockPanelSegmentInfo.Visibility = Windows.Visibility.Visible
                Try

                    ' Width and height are signed node differences in page units. Nodes (10,5) and
                    ' (4,9) show -6 and 4.
                    updSegW.Text = Format$(SelectedShapeElement.Nodes(1).X - SelectedShapeElement.Nodes(0).X, VariabiliGlobali.VSettings.FormatString)
                    updSegH.Text = Format$(SelectedShapeElement.Nodes(1).Y - SelectedShapeElement.Nodes(0).Y, VariabiliGlobali.VSettings.FormatString)

                Catch ex As Exception
                End Try
            Case "2PA"
                DockPanel2PArcInfo.Visibility = Windows.Visibility.Visible
                Try
                    upd2PArcW.Text = Format$(SelectedShapeElement.Nodes(1).X - SelectedShapeElement.Nodes(0).X, VariabiliGlobali.VSettings.FormatString)
                    upd2PArcH.Text = Format$(SelectedShapeElement.Nodes(1).Y - SelectedShapeElement.Nodes(0).Y, VariabiliGlobali.VSettings.FormatString)
                Catch ex As Exception
                End Try
            Case "3PA"
                DockPanel3PArcInfo.Visibility = Windows.Visibility.Visible
                Try
                    ' Shows two steps: node 0 to node 1 and node 1 to node 2.
                    upd3PArcW.Text = Format$(SelectedShapeElement.Nodes(1).X - SelectedShapeElement.Nodes(0).X, VariabiliGlobali.VSettings.FormatString)
                    upd3PArcH.Text = Format$(SelectedShapeElement.Nodes(1).Y - SelectedShapeElement.Nodes(0).Y, VariabiliGlobali.VSettings.FormatString)
                    upd3PArcW2.Text = Format$(SelectedShapeElement.Nodes(2).X - SelectedShapeElement.Nodes(1).X, VariabiliGlobali.VSettings.FormatString)
                    upd3PArcH2.Text = Format$(SelectedShapeElement.Nodes(2).Y - SelectedShapeElement.Nodes(1).Y, VariabiliGlobali.VSettings.FormatString)
                Catch ex As Exception
                End Try
            Case "PL"
                DockPanelPLInfo.Visibility = Windows.Visibility.Visible
                Try
                    ' Only the polyline panel reads the element's Width and Height instead of node
                    ' differences.
                    updPLW.Text = Format$(SelectedShapeElement.Width, VariabiliGlobali.VSettings.FormatString)
                    updPLH.Text = Format$(SelectedShapeElement.Height, VariabiliGlobali.VSettings.FormatString)
                Catch ex As Exception
                End Try
        End Select

    End Sub

    Public Sub ShowInfoPanelModalita(ByVal m As VStudioClass.EnumClass.Modalità)
        'Nascondo tutto
        DockPanelPageInfo.Visibility = Windows.Visibility.Collapsed
        DockPanelSegmentInfo.Visibility = Windows.Visibility.Collapsed
        DockPanelLineInfo.Visibility = Windows.Visibility.Collapsed
        DockPanel2PArcInfo.Visibility = Windows.Visibility.Collapsed
        DockPanel3PArcInfo.Visibility = Windows.Visibility.Collapsed
        DockPanelPLInfo.Visibility = Windows.Visibility.Collapsed
        Select Case m
            ' Maps the drawing mode to a panel code. Line mode matches no code, so every panel,
            ' DockPanelLineInfo included, stays collapsed.
            Case VStudioClass.EnumClass.Modalità.Free, VStudioClass.EnumClass.Modalità.Nothing
                ShowInfoPanel("P")
            Case VStudioClass.EnumClass.Modalità.Rectangle
                ShowInfoPanel("S")
            Case VStudioClass.EnumClass.Modalità.Polyline
                ShowInfoPanel("PL")
            Case VStudioClass.EnumClass.Modalità.Arc2P
                ShowInfoPanel("2PA")
            Case VStudioClass.EnumClass.Modalità.Arc3P
                ShowInfoPanel("3PA")
            Case VStudioClass.EnumClass.Modalità.Line
        End Select

    End Sub
    Private Sub CalcolaCanvasSize()   'e setta canvaspp

        ' Fits the canvas inside the work area minus a 40 pixel margin while keeping the page
        ' aspect ratio. A 297 by 210 page in a 1040 by 640 area gives tW 1000 and tH 600. Width
        ' 1000 would need height 707, which is over 600, so the height becomes 600 and the width
        ' 848.6.
        Try
            Dim w As Single = CType(PageSize.Width, Single)
            Dim h As Single = CType(PageSize.Height, Single)
            Dim tW As Double
            Dim tH As Double
            tH = DockPanelAreaLavoro.ActualHeight - 40
            tW = DockPanelAreaLavoro.ActualWidth - 40
            If w > h Then
                CanvasPP.Width = tW
                CanvasPP.Height = tW * h / w
                If CanvasPP.Height >= tH Then
                    CanvasPP.Height = tH
                    CanvasPP.Width = tH * w / h
                End If
            End If
            If w < h Then
                CanvasPP.Height = tH
                CanvasPP.Width = tH * w / h
                If CanvasPP.Width >= tW Then
                    CanvasPP.Width = tW
                    CanvasPP.Height = tW * h / w
                End If
            End If
            ' A square page gets a square canvas on the shorter available side.
            If w = h Then
                CanvasPP.Height = Math.Min(tW, tH)
                CanvasPP.Width = CanvasPP.Height
            End If
            CanvasPP.InvalidateMeasure()
            CanvasPP.InvalidateArrange()
            CanvasPP.InvalidateVisual()
            ' Clearing the canvas removes everything drawn, so DrawProject must run again
            ' afterwards.
            CanvasPP.Children.Clear()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Scales each axis by canvas size over page size, then flips Y because page Y grows upward and
    ''' canvas Y grows downward. With a 200 by 100 page on an 800 by 400 canvas, (10,20) becomes
    ''' (40,80) and then (40,320).
    ''' </summary>
    Private Function ToVideoCoord(ByVal p As Point) As Point   ' da calcolatrice
        Dim xfact As Double = CanvasPP.Width / PageSize.Width
        Dim yfact As Double = CanvasPP.Height / PageSize.Height
        Dim transform As New Matrix(xfact, 0, 0, yfact, 0, 0)
        p = Point.Multiply(p, transform)
        p = New Point(p.X, CanvasPP.Height - p.Y)
        Return p
    End Function

    ''' <summary>
    ''' This is the exact inverse of ToVideoCoord. With the same sizes, (40,320) scales to (10,80)
    ''' and flips back to (10,20).
    ''' </summary>
    Private Function ToRealCoord(ByVal p As Point) As Point
        Dim xfact As Double = PageSize.Width / CanvasPP.Width
        Dim yfact As Double = PageSize.Height / CanvasPP.Height
        Dim transform As New Matrix(xfact, 0, 0, yfact, 0, 0)
        p = Point.Multiply(p, transform)
        p = New Point(p.X, PageSize.Height - p.Y)
        Return p
    End Function

    Private Function ListToVideoCoord(ByVal l As List(Of Point)) As List(Of Point)
        Dim ol As New List(Of Point)
        ' Builds a new list in the same order and leaves the input list unchanged.
        For K As Integer = 0 To l.Count - 1
            ol.Add(ToVideoCoord(l(K)))
        Next
        Return ol
    End Function

    Private Function ListTorealCoord(ByVal l As List(Of Point)) As List(Of Point)
        Dim ol As New List(Of Point)
        ' Same element-wise mapping in the other direction.
        For K As Integer = 0 To l.Count - 1
            ol.Add(ToRealCoord(l(K)))
        Next
        Return ol
    End Function

    Private Function SnapToFirstNode(ByVal p As Point) As Point
        Try
            Dim firstNode As Point = New Point(-100000, -1000000)
            ' Works in canvas pixels. The reference is the first node of the shape being built,
            ' else the first node of the element being built. Otherwise lstNodes(0) is used as it
            ' is, without conversion. In polyline mode that last case is moved far off the canvas
            ' so nothing snaps.
            If BuildingShape.ShapeElements.Count > 0 Then
                firstNode = ToVideoCoord(BuildingShape.ShapeElements(0).Nodes(0))
            ElseIf Not BuildingShapeElement Is Nothing AndAlso BuildingShapeElement.Nodes.Count > 0 Then
                firstNode = ToVideoCoord(BuildingShapeElement.Nodes(0))
            Else
                firstNode = lstNodes(0)
                If SelectedMode = Modalità.Polyline Then firstNode = New Point(-1000000, -1000000)
            End If
            Dim currentPoint As Point = New Point(p.X, p.Y)
            ' The snap radius shrinks as zoom grows and is rounded by CInt. Zoom 2 gives 5 pixels,
            ' zoom 0.5 gives 20, and zoom 3 gives 3.
            Dim snapdist As Integer = CInt(10 / sldZoom.Value)
            If FunzioniVarie.Distanza(firstNode, currentPoint) < snapdist Then p = New Point(firstNode.X, firstNode.Y)
            Return p

        Catch ex As Exception

        End Try

    End Function
    Private Function SnapToLastNode(ByVal p As Point) As Boolean
        'True viene fissato su una shape, False no e modifico p
        If System.Windows.Input.Keyboard.IsKeyDown(Key.LeftCtrl) Then
            Return False
        End If
        ' The reference is the node at index Node - 1 of the last element of BuildingShape. The
        ' result only reports whether the point lies within the snap radius.
        Dim lastNode As Point = ToVideoCoord(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Node - 1))
        Dim currentPoint As Point = New Point(p.X, p.Y)
        Dim snapdist As Integer = CInt(10 / sldZoom.Value)
        If FunzioniVarie.Distanza(lastNode, currentPoint) < snapdist Then
            p = New Point(lastNode.X, lastNode.Y)
            Return True
        End If
        Return False
    End Function

    Private Function SnapToOtherShapeLastNode(ByVal p As Point) As Shape
        If System.Windows.Input.Keyboard.IsKeyDown(Key.LeftCtrl) Then
            Return Nothing
        End If
        Dim s As Shape = Nothing
        ' Returns the first other shape whose final node, the last node of its last element, is
        ' within the snap radius, or Nothing. Every shape needs at least one element with one
        ' node.
        For Each S1 As Shape In Prj.Shapes
            If S1 Is BuildingShape Then Continue For
            Dim lastNode As Point = ToVideoCoord(S1.ShapeElements(S1.ShapeElements.Count - 1).Nodes(S1.ShapeElements(S1.ShapeElements.Count - 1).Nodes.Count - 1))
            Dim currentPoint As Point = New Point(p.X, p.Y)
            Dim snapdist As Integer = CInt(10 / sldZoom.Value)
            If FunzioniVarie.Distanza(lastNode, currentPoint) < snapdist Then
                p = New Point(lastNode.X, lastNode.Y)
                s = S1
                Exit For
            End If
        Next
        Return s
    End Function

    Private Function SnapToOtherShapeExtremeNode(ByVal p As Point) As Point
        If System.Windows.Input.Keyboard.IsKeyDown(Key.LeftCtrl) Then
            Return New Point(p.X, p.Y)
        End If
        'Guardo se p é elemento finale di una shape
        'Per cui se verifico in prima posizione so già che c'è continuità con la shape
        For Each Shp As Shape In Prj.Shapes
            Dim lastNode As Point = ToVideoCoord(Shp.ShapeElements(Shp.ShapeElements.Count - 1).Nodes(Shp.ShapeElements(Shp.ShapeElements.Count - 1).Nodes.Count - 1))
            Dim firstnode As Point = ToVideoCoord(Shp.ShapeElements(0).Nodes(0))
            Dim currentPoint As Point = New Point(p.X, p.Y)
            Dim snapdist As Integer = CInt(10 / sldZoom.Value)
            If FunzioniVarie.Distanza(lastNode, currentPoint) < snapdist Then
                Return New Point(lastNode.X, lastNode.Y)
            End If
            If FunzioniVarie.Distanza(firstnode, currentPoint) < snapdist Then
                Return New Point(firstnode.X, firstnode.Y)
            End If
        Next
        Return New Point(p.X, p.Y)
    End Function
    Public Function SnapToGridPoint(ByVal p As Point) As Point
        ' Linear scan for the nearest grid point. An empty grid returns p unchanged, and ties keep
        ' the earlier point.
        If Not SnapToGrid Then Return New Point(p.X, p.Y)
        Dim nearestPoint As Point = p
        Dim distMin As Double = 1000000000
        For Each P1 As Point In Griglia.Points
            Dim dist As Double = FunzioniVarie.Distanza(p, P1)
            If dist < distMin Then
                distMin = dist
                nearestPoint = P1
            End If
        Next
        Return New Point(nearestPoint.X, nearestPoint.Y)
    End Function

    Private Sub DrawGrid()
        ' Old dots are removed first so repeated calls never stack grids. With ShowGrid off, the
        ' call only removes them.
        RemoveGrid()
        If Not ShowGrid Then
            Exit Sub
        End If
        ' Grid points are used directly as canvas positions. Each dot is a 1 pixel ellipse tagged
        ' Grid with its top-left corner on the point.
        For Each P2 As Point In Griglia.Points
            Dim m As New Ellipse
            m.Height = 1
            m.Width = 1
            m.Tag = "Grid"
            m.Fill = New SolidColorBrush(Colors.Black)
            m.Stroke = New SolidColorBrush(Colors.Black)
            m.StrokeThickness = 2
            CanvasPP.Children.Add(m)
            Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), P2.X)
            Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), P2.Y)
        Next
    End Sub

    Private Sub RemoveGrid()
        Try
            ' Matches are collected first and removed in a second loop, since removing children
            ' while enumerating them would break the enumeration. An exception while collecting
            ' leaves the whole grid in place.
            Dim lstGrid As New List(Of Object)
            For Each R As Object In CanvasPP.Children
                If R.tag.ToString = "Grid" Then
                    lstGrid.Add(R)
                End If
            Next
            For Each obj As Object In lstGrid
                CanvasPP.Children.Remove(obj)
            Next
        Catch ex As Exception
        End Try

    End Sub


#End Region


End Class
