' Draws and edits shapes on a canvas. BuildShapeElement turns user clicks into line, quarter-arc
' and three-point-arc elements of the shape under construction. DrawShape renders each element of
' a shape as its own cropped Image on CanvasPP. AdornShape overlays clickable node markers and a
' central drag handle on those images, and RimuoviNodeAdorner removes the markers again and resets
' the selection. The methods share Prj, the building shape and SelectedNode, and clicked points
' stay in video coordinates until an element is complete, when they are converted to real
' coordinates for storage and converted back for drawing.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data.OleDb
Imports System.Windows.Threading

Imports Microsoft.Win32

Imports VStudioClass

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Documents


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Current drawing mode; BuildShapeElement branches on it, and any mode it does not handle
    ''' makes a click do nothing.
    ''' </summary>
    Private SelectedMode As EnumClass.Modalità
    Private LastPoint As Point
    ''' <summary>
    ''' True while an element is being drawn, set again after a line or quarter arc so the next
    ''' element chains from the last click.
    ''' </summary>
    Private DrawingElement As Boolean
    Private BuildingShape As Shape
    ''' <summary>
    ''' Scratch element: it is cloned into BuildingShape and then cleared, so the stored copy is
    ''' never the object that gets reset.
    ''' </summary>
    Private BuildingShapeElement As ShapeElement

    ''' <summary>
    ''' Points clicked for the element in progress, in video coordinates until ListTorealCoord
    ''' converts them at completion.
    ''' </summary>
    Private lstNodes As List(Of Point)

    Private Prj As Project
    ''' <summary>
    ''' Composite name of the selected node in the same format AdornShape builds; a matching marker
    ''' is drawn red, and an empty value matches none.
    ''' </summary>
    Private SelectedNode As String




#Region "Sub- Disegna line e polyline"

    ''' <summary>
    ''' Adds node markers for one shape (sh), or for all shapes when sh is Nothing, optionally
    ''' limited to a single element (she). When she is Nothing, shared joints get a single marker;
    ''' when she is given, both ends of that element are marked.
    ''' </summary>
    Private Sub AdornShape(ByVal sh As Shape, Optional ByVal she As ShapeElement = Nothing)

        ' Shape tags already handled, so a shape whose elements produced several canvas images is
        ' adorned only once, on the first image found.
        Dim guida As New List(Of String)

        For Each el In CanvasPP.Children

            ' Maps a canvas child's tag to its shape tag by taking four characters from position
            ' 5. An element image tagged with "SHE_" and a four-character id thus yields "SH_"
            ' plus the same id.
            Dim NomeForma As String = "SH_" & Mid(el.tag, 5, 4)
            If Not guida.Contains(NomeForma) Then
                guida.Add(NomeForma)
                Dim osh As Shape = Prj.Shapes.Find(Function(ss) ss.Tag = NomeForma)
                If Not osh Is Nothing Then

                    If sh Is Nothing OrElse osh.Tag = sh.Tag Then
                        Dim first As Boolean = False
                        For idx_she As Integer = 0 To osh.ShapeElements.Count - 1
                            If she Is Nothing OrElse she.Tag = osh.ShapeElements(idx_she).Tag Then
                                For idx_punto As Integer = 0 To osh.ShapeElements(idx_she).Nodes.Count - 1
                                    ' When the whole shape is adorned, node 0 of every element
                                    ' after the first is skipped. It is the same joint as the
                                    ' previous element's last node, which the third branch below
                                    ' marks with a combined name.
                                    If idx_punto <> 0 Or idx_she = 0 Or Not she Is Nothing Then

                                        ' Garantisco lo switch tra il primo ed ultimo punto all'interno di ogni shapeelement 
                                        Dim aLayer As System.Windows.Documents.AdornerLayer = System.Windows.Documents.AdornerLayer.GetAdornerLayer(el)
                                        Dim pdg As GeometryDrawing = CType(CType(CType(el, Image).Source, DrawingImage).Drawing, GeometryDrawing)
                                        ' Node positions are converted to video coordinates and
                                        ' then shifted by the image's drawing bounds. DrawShape
                                        ' places each image at Bounds.Left/Top, so adorner
                                        ' positions must be relative to that origin.
                                        Dim pp As Point = ToVideoCoord(osh.ShapeElements(idx_she).Nodes(idx_punto))
                                        pp = New Point(pp.X - pdg.Bounds.Left, pp.Y - pdg.Bounds.Top)
                                        Dim strNodeName As String

                                        Dim adOrn As adorners.NodesAdorner = Nothing
                                        ' Start of a chosen element that is not the first: the
                                        ' marker name joins the previous element's last node and
                                        ' this node with "#". Node 0 of element 2 after an element
                                        ' 1 with 3 nodes becomes "shape:elem1:2#shape:elem2:0".
                                        If Not she Is Nothing And idx_punto = 0 And idx_she <> 0 Then
                                            Dim cc As SolidColorBrush
                                            strNodeName = osh.Tag & ":" & osh.ShapeElements(idx_she - 1).Tag & ":" & osh.ShapeElements(idx_she - 1).Nodes.Count - 1 & "#" & osh.Tag & ":" & osh.ShapeElements(idx_she).Tag & ":" & idx_punto
                                            If (strNodeName = SelectedNode) Then
                                                cc = New SolidColorBrush(Colors.Red)
                                            Else
                                                cc = New SolidColorBrush(Colors.Green)
                                            End If
                                            adOrn = New adorners.NodesAdorner(el, osh.Tag & ":" & osh.ShapeElements(idx_she - 1).Tag & ":" & osh.ShapeElements(idx_she - 1).Nodes.Count - 1 & "#" & osh.Tag & ":" & osh.ShapeElements(idx_she).Tag & ":" & idx_punto, pp, cc)

                                        ElseIf Not she Is Nothing And idx_punto = 0 And idx_she = 0 And osh.IsClosed Then
                                            Dim cc As SolidColorBrush
                                            strNodeName = osh.Tag & ":" & osh.ShapeElements(osh.ShapeElements.Count - 1).Tag & ":" & osh.ShapeElements(osh.ShapeElements.Count - 1).Nodes.Count - 1 & "#" & osh.Tag & ":" & osh.ShapeElements(idx_she).Tag & ":" & idx_punto
                                            If (strNodeName = SelectedNode) Then
                                                cc = New SolidColorBrush(Colors.Red)
                                            Else
                                                If idx_she = 0 And idx_punto = 0 Then
                                                    cc = New SolidColorBrush(Colors.Green)
                                                Else
                                                    cc = New SolidColorBrush(Colors.Black)
                                                End If
                                            End If
                                            adOrn = New adorners.NodesAdorner(el, osh.Tag & ":" & osh.ShapeElements(osh.ShapeElements.Count - 1).Tag & ":" & osh.ShapeElements(osh.ShapeElements.Count - 1).Nodes.Count - 1 & "#" & osh.Tag & ":" & osh.ShapeElements(idx_she).Tag & ":" & idx_punto, pp, cc)

                                        ElseIf idx_punto = osh.ShapeElements(idx_she).Nodes.Count - 1 And Not idx_she = osh.ShapeElements.Count - 1 Then
                                            Dim cc As SolidColorBrush
                                            strNodeName = osh.Tag & ":" & osh.ShapeElements(idx_she).Tag & ":" & idx_punto & "#" & osh.Tag & ":" & osh.ShapeElements(idx_she + 1).Tag & ":" & 0
                                            If (strNodeName = SelectedNode) Then
                                                cc = New SolidColorBrush(Colors.Red)
                                            Else
                                                cc = New SolidColorBrush(Colors.Black)
                                            End If
                                            adOrn = New adorners.NodesAdorner(el, osh.Tag & ":" & osh.ShapeElements(idx_she).Tag & ":" & idx_punto & "#" & osh.Tag & ":" & osh.ShapeElements(idx_she + 1).Tag & ":" & 0, pp, cc)

                                        ElseIf idx_punto = osh.ShapeElements(idx_she).Nodes.Count - 1 And idx_she = osh.ShapeElements.Count - 1 And osh.IsClosed Then
                                            Dim cc As SolidColorBrush
                                            strNodeName = osh.Tag & ":" & osh.ShapeElements(idx_she).Tag & ":" & idx_punto & "#" & osh.Tag & ":" & osh.ShapeElements(0).Tag & ":" & 0
                                            If (strNodeName = SelectedNode) Then
                                                cc = New SolidColorBrush(Colors.Red)
                                            Else
                                                cc = New SolidColorBrush(Colors.Black)
                                            End If
                                            adOrn = New adorners.NodesAdorner(el, osh.Tag & ":" & osh.ShapeElements(idx_she).Tag & ":" & idx_punto & "#" & osh.Tag & ":" & osh.ShapeElements(0).Tag & ":" & 0, pp, cc)

                                        Else
                                            Dim cc As SolidColorBrush
                                            strNodeName = osh.Tag & ":" & osh.ShapeElements(idx_she).Tag & ":" & idx_punto
                                            If (strNodeName = SelectedNode) Then
                                                cc = New SolidColorBrush(Colors.Red)
                                            Else
                                                If idx_she = 0 And idx_punto = 0 Then
                                                    cc = New SolidColorBrush(Colors.Green)
                                                Else
                                                    cc = New SolidColorBrush(Colors.Black)
                                                End If
                                            End If
                                            adOrn = New adorners.NodesAdorner(el, osh.Tag & ":" & osh.ShapeElements(idx_she).Tag & ":" & idx_punto, pp, cc)

                                            If idx_punto = 0 And idx_she = 0 And she Is Nothing Then
                                                first = True
                                            End If
                                        End If
                                        ' Every node marker gets click, drop, drag and right-click
                                        ' handlers; the drag handle created below gets only drop
                                        ' and drag.
                                        If Not adOrn Is Nothing Then
                                            aLayer.Add(adOrn)
                                            AddHandler adOrn.Click, AddressOf NodeClick
                                            AddHandler adOrn.ResizeCompleted, AddressOf NodeDrop
                                            AddHandler adOrn.Drag, AddressOf NodeDrag
                                            AddHandler adOrn.MouseRightButton, AddressOf NodeMouseRightButtonDown
                                        End If

                                        ' Computes the bounding box of the whole shape and puts a
                                        ' drag handle at its centre, once per shape.
                                        If first Then
                                            Dim midPoint As Point
                                            ' Start extents far outside any expected coordinate:
                                            ' ti and tx track the minimum and maximum X, ty and tb
                                            ' the minimum and maximum Y.
                                            Dim ti As Double = 10000000
                                            Dim tx As Double = -10000000
                                            Dim ty As Double = 10000000
                                            Dim tb As Double = -10000000
                                            ' Trovo un punto medio di riferimento, ovvero il centro della figura
                                            For idxSH As Integer = 0 To osh.ShapeElements.Count - 1
                                                Dim list_pt As New List(Of Point)
                                                ' Lines and polylines contribute their nodes
                                                ' directly, while arcs contribute points sampled
                                                ' along the curve, so a bulging arc widens the box.
                                                Select Case osh.ShapeElements(idxSH).type
                                                    Case EnumClass.Modalità.LINEA, EnumClass.Modalità.POLILINEA
                                                        list_pt.InsertRange(0, osh.ShapeElements(idxSH).Nodes)

                                                    Case EnumClass.Modalità.ARCO
                                                        list_pt = FunzioniVarie.ListaPuntiArco90Gradi(osh.ShapeElements(idxSH).Nodes(0), osh.ShapeElements(idxSH).Nodes(1), osh.ShapeElements(idxSH).ArcMode)

                                                    Case EnumClass.Modalità.ARCO3PTS
                                                        list_pt = FunzioniVarie.ListaPuntiArcoPer3Punti(osh.ShapeElements(idxSH).Nodes(0), osh.ShapeElements(idxSH).Nodes(1), osh.ShapeElements(idxSH).Nodes(2))


                                                End Select

                                                For idx_p As Integer = 0 To list_pt.Count - 1
                                                    ti = Math.Min(ti, list_pt(idx_p).X)
                                                    tx = Math.Max(tx, list_pt(idx_p).X)
                                                    ty = Math.Min(ty, list_pt(idx_p).Y)
                                                    tb = Math.Max(tb, list_pt(idx_p).Y)
                                                Next
                                            Next

                                            ' Centre of the box in real coordinates: points
                                            ' spanning (0,0) to (10,4) give a midpoint of (5,2).
                                            midPoint = New Point((ti + tx) / 2.0, (ty + tb) / 2.0)
                                            Dim MidPointVideoCoord As Point = New Point(ToVideoCoord(midPoint).X - pdg.Bounds.Left, ToVideoCoord(midPoint).Y - pdg.Bounds.Top)


                                            ' The handle's name carries the shape tag and the
                                            ' real-coordinate midpoint after "|" and ";". Str
                                            ' leaves a leading space before non-negative numbers,
                                            ' so anything parsing the name must tolerate it.
                                            Dim dragAdorner As adorners.NodesAdorner = New adorners.NodesAdorner(el, "DRAG" & osh.Tag & "|" & Str(midPoint.X) & ";" & Str(midPoint.Y), MidPointVideoCoord, Nothing)
                                            aLayer.Add(dragAdorner)

                                            AddHandler dragAdorner.ResizeCompleted, AddressOf NodeDrop
                                            AddHandler dragAdorner.Drag, AddressOf NodeDrag
                                            dragAdorner = Nothing

                                            first = False
                                        End If

                                    End If
                                Next

                            End If

                        Next

                    End If


                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Removes only NodesAdorner instances from the element's adorner layer, leaving other adorners
    ''' in place, and clears the selection so no node stays red when markers are rebuilt.
    ''' </summary>
    Private Sub RimuoviNodeAdorner(el As UIElement)
        Dim ala As System.Windows.Documents.AdornerLayer = System.Windows.Documents.AdornerLayer.GetAdornerLayer(el)
        Dim adorns() As System.Windows.Documents.Adorner = ala.GetAdorners(el)
        If Not adorns Is Nothing Then
            For Each ave As Adorner In adorns
                If TypeOf ave Is adorners.NodesAdorner Then
                    ala.Remove(ave)
                End If
            Next
        End If
        SelectedNode = ""
    End Sub

    ''' <summary>
    ''' Handles a click in the current drawing mode. A line completes on its second point, a quarter
    ''' arc on its second point if not axis-aligned, and a three-point arc on its third
    ''' non-collinear point; a polyline only accumulates points here.
    ''' </summary>
    Public Sub BuildShapeElement(ByVal p As Point, Optional ArcDir As EnumClass.ArcDirection = EnumClass.ArcDirection.CCW)
        'The figure will considered completed at the second click


        Select Case SelectedMode

            Case EnumClass.Modalità.LINEA
                ' An undo point is recorded before the shape changes.
                AddUndo(False)
                lstNodes.Add(p)
                ' The list now holds the previous point and this click; both are converted to real
                ' coordinates before being stored in the element.
                lstNodes = ListTorealCoord(lstNodes)
                BuildingShapeElement = New ShapeElement(ProgShapeElement(BuildingShape, EnumClass.Modalità.LINEA), BuildingShape.Tag, EnumClass.Modalità.LINEA, 2, lstNodes)
                BuildingShapeElement.ParentShapeTag = BuildingShape.Tag
                ' Stores a clone, so clearing BuildingShapeElement and lstNodes below does not
                ' empty the stored element.
                BuildingShape.ShapeElements.Add(BuildingShapeElement.clone)
                DrawingElement = False

                lstNodes.Clear()
                BuildingShapeElement.Clear()
                ' The temporary preview element is removed and the shape is redrawn from its
                ' stored elements.
                RemoveTempShapeElement()

                DrawShape(BuildingShape)

                ' With CanvasFMD hidden, each element becomes a complete shape on its own;
                ' otherwise this click becomes the first point of the next chained element.
                If CanvasFMD.Visibility = Windows.Visibility.Hidden Then
                    'Chiudo forzatamente 
                    ChiusuraForzataBuildingShape()
                    dopGuide.Content = Lingua.MLingua(1, "* Click to set first point")
                Else
                    LastPoint = New Point(p.X, p.Y)
                    ' A fresh list is created because lstNodes now refers to the list returned by
                    ' ListTorealCoord.
                    lstNodes = New List(Of Point)
                    lstNodes.Add(LastPoint)
                    DrawingElement = True
                End If


            Case EnumClass.Modalità.POLILINEA
                lstNodes.Add(p)

            Case EnumClass.Modalità.ARCO3PTS
                ' The third point is accepted only if it is not on the line through the first two,
                ' since a circle cannot pass through three collinear points; such a click is
                ' ignored.
                If lstNodes.Count = 2 Then
                    If Not FunzioniVarie.PuntiSuStessaRetta(lstNodes(0), lstNodes(1), p) Then
                        lstNodes.Add(p)
                    End If
                Else
                    lstNodes.Add(p)
                End If

                If lstNodes.Count = 2 Then
                    ' The marker shows the second (middle) point while the user picks the third.
                    MarkerEllipse(p)
                End If

                dopGuide.Content = Lingua.MLingua(8, "* Click to set last point point, ESC to abort")

                If lstNodes.Count = 3 Then
                    'Chiusura forzata della polilinea
                    AddUndo(False)
                    lstNodes = ListTorealCoord(lstNodes)
                    BuildingShapeElement = New ShapeElement(ProgShapeElement(BuildingShape, EnumClass.Modalità.ARCO3PTS), BuildingShape.Tag, EnumClass.Modalità.ARCO3PTS, 3, lstNodes)

                    BuildingShapeElement.ParentShapeTag = BuildingShape.Tag
                    BuildingShape.ShapeElements.Add(BuildingShapeElement.clone)
                    DrawingElement = False

                    lstNodes.Clear()
                    BuildingShapeElement.Clear()
                    RemoveTempShapeElement()

                    DrawShape(BuildingShape)
                    ' Moves the marker to (-1000,-1000), off the visible canvas, instead of
                    ' removing it.
                    MarkerEllipse(New Point(-1000, -1000))

                    ' A three-point arc always completes the shape on its own, unlike lines and
                    ' quarter arcs, whatever CanvasFMD's visibility.
                    ChiusuraForzataBuildingShape()
                    Dim el As Shape = Prj.Shapes(Prj.Shapes.Count - 1)
                    dopGuide.Content = Lingua.MLingua(1, "* Click to set first point")
                End If

            Case EnumClass.Modalità.ARCO
                AddUndo(False)
                ' Vector from the first point to the click, both in video coordinates.
                Dim vtc As New Vector(p.X - lstNodes(0).X, p.Y - lstNodes(0).Y)
                Dim vx As New Vector(1, 0)

                ' AngleBetween gives degrees in the range -180 to 180. Mod 90 is zero exactly when
                ' the vector is horizontal or vertical. From (0,0), a click at (10,0) gives 0 and
                ' is ignored, because a quarter ellipse would have zero height; (10,5) gives about
                ' 26.6 and is accepted.
                Dim ang As Double = Vector.AngleBetween(vx, vtc) Mod 90

                If ang <> 0 Then

                    'Inserisco il secondo punto
                    lstNodes.Add(p)
                    lstNodes = ListTorealCoord(lstNodes)

                    ' Unlike the other modes, the quarter-arc element also stores ArcDir, which
                    ' DrawShape uses to pick which quarter of the ellipse to draw.
                    BuildingShapeElement = New ShapeElement(ProgShapeElement(BuildingShape, EnumClass.Modalità.ARCO), BuildingShape.Tag, EnumClass.Modalità.ARCO, ArcDir, 2, lstNodes)

                    BuildingShapeElement.ParentShapeTag = BuildingShape.Tag
                    BuildingShape.ShapeElements.Add(BuildingShapeElement.clone)
                    DrawingElement = False

                    lstNodes.Clear()
                    BuildingShapeElement.Clear()
                    RemoveTempShapeElement()

                    DrawShape(BuildingShape)

                    If CanvasFMD.Visibility = Windows.Visibility.Hidden Then
                        'Chiusra forzatamente 
                        ChiusuraForzataBuildingShape()
                        dopGuide.Content = Lingua.MLingua(9, "* Click to set first point, press SHIFT to CCW Arc")
                    Else
                        LastPoint = New Point(p.X, p.Y)
                        lstNodes = New List(Of Point)
                        lstNodes.Add(LastPoint)
                        DrawingElement = True
                    End If

                End If
            ' Any other mode ignores the click.
            Case Else
                Return

        End Select

    End Sub


    ''' <summary>
    ''' Redraws one shape: it deletes the shape's existing element images, then adds one Image per
    ''' element. Each image's Tag is the element's tag, which is what AdornShape and the removal
    ''' step match on.
    ''' </summary>
    Private Sub DrawShape(ByVal s As Shape)

        Dim PathGeom As New PathGeometry

        If s Is Nothing Then Exit Sub

        'Rimuove le eventuali canvas esistenti
        Dim OO As New List(Of UIElement)
        For Each c As UIElement In CanvasPP.Children
            ' Element images are found by tag prefix. A shape tag of "SH_" plus an id becomes
            ' "SHE_" plus the same id, so images of other shapes are left alone.
            If (c.GetType.Name = "Image" AndAlso CType(c, Image).Tag.ToString.StartsWith(s.Tag.Replace("SH", "SHE"))) Then
                OO.Add(c)
            End If
        Next
        ' Removal happens after the scan, because removing from Children inside the For Each would
        ' change the collection being iterated.
        For idx As Integer = 0 To OO.Count - 1
            CanvasPP.Children.Remove(OO(idx))
        Next


        For idx_SE As Integer = 0 To s.shapeElements.Count - 1
            Dim she As ShapeElement = s.ShapeElements(idx_SE)
            'Azzera la geometria
            PathGeom = New PathGeometry

            'Definizione path per la generazione della geometria
            Dim PathFig As New PathFigure



            Select Case she.Type
                Case EnumClass.Modalità.ARCO
                    ' Chord from the first to the second node in real coordinates; its direction
                    ' decides which quarter of the ellipse is drawn.
                    Dim vtc As New Vector(she.Nodes.Item(1).X - she.Nodes.Item(0).X, she.Nodes.Item(1).Y - she.Nodes.Item(0).Y)
                    Dim vx As New Vector(1, 0)

                    Dim Ang_iniziale As Double
                    Dim Ang_finale As Double
                    Dim nIncremento As Integer
                    Dim p0 As Point
                    Dim C_VideoNodes As New List(Of Point)
                    C_VideoNodes = ListToVideoCoord(she.Nodes)

                    ' The angle is normalised to 0–360 so each quadrant maps to one Case range.
                    Dim Angolo_iniziale As Double = Vector.AngleBetween(vx, vtc)
                    If Angolo_iniziale < 0 Then
                        Angolo_iniziale += 360
                    End If
                    ' In each quadrant, the arc direction chooses the start and end angles and the
                    ' ellipse centre p0. The centre is one of the two other corners of the
                    ' rectangle spanned by the nodes: (x1,y0) or (x0,y1) in video coordinates.
                    Select Case Angolo_iniziale
                        Case 0.0001 To 89.9999
                            If she.ArcMode = EnumClass.ArcDirection.CCW Then
                                nIncremento = -3
                                Ang_iniziale = 180
                                Ang_finale = 90
                                p0 = New Point(C_VideoNodes(1).X, C_VideoNodes(0).Y)
                            Else
                                nIncremento = 3
                                Ang_iniziale = 270
                                Ang_finale = 360
                                p0 = New Point(C_VideoNodes(0).X, C_VideoNodes(1).Y)
                            End If
                        Case 90.0001 To 179.9999
                            If she.ArcMode = EnumClass.ArcDirection.CCW Then
                                nIncremento = -3
                                Ang_iniziale = 270
                                Ang_finale = 180
                                p0 = New Point(C_VideoNodes(0).X, C_VideoNodes(1).Y)
                            Else
                                nIncremento = 3
                                Ang_iniziale = 0
                                Ang_finale = 90
                                p0 = New Point(C_VideoNodes(1).X, C_VideoNodes(0).Y)
                            End If
                        Case 180.0001 To 269.9999
                            If she.ArcMode = EnumClass.ArcDirection.CCW Then
                                nIncremento = -3
                                Ang_iniziale = 360
                                Ang_finale = 270
                                p0 = New Point(C_VideoNodes(1).X, C_VideoNodes(0).Y)
                            Else
                                nIncremento = 3
                                Ang_iniziale = 90
                                Ang_finale = 180
                                p0 = New Point(C_VideoNodes(0).X, C_VideoNodes(1).Y)
                            End If
                        Case 270.0001 To 359.9999
                            If she.ArcMode = EnumClass.ArcDirection.CCW Then
                                nIncremento = -3
                                Ang_iniziale = 90
                                Ang_finale = 0
                                p0 = New Point(C_VideoNodes(0).X, C_VideoNodes(1).Y)
                            Else
                                nIncremento = 3
                                Ang_iniziale = 180
                                Ang_finale = 270
                                p0 = New Point(C_VideoNodes(1).X, C_VideoNodes(0).Y)
                            End If
                        ' Axis-aligned chords, and angles falling in the tiny gaps between the
                        ' ranges, set Ang_finale to the -1000 sentinel. In that case no arc is
                        ' drawn and the figure stays empty.
                        Case 0, 90, 180, 270, 360
                            Ang_iniziale = 0
                            Ang_finale = -1000
                        Case Else
                            Ang_iniziale = 0
                            Ang_finale = -1000
                    End Select

                    If Ang_finale <> -1000 Then

                        ' The values passed for the semi-axes are twice the horizontal and
                        ' vertical node distances in video coordinates.
                        Dim semiasseX As Double = 2 * Math.Abs(C_VideoNodes(0).X - C_VideoNodes(1).X)
                        Dim semiasseY As Double = 2 * Math.Abs(C_VideoNodes(0).Y - C_VideoNodes(1).Y)

                        PathFig.StartPoint = Point.Add(p0, FunzioniVarie.EllipsPointAtV(semiasseX, semiasseY, Ang_iniziale))
                        Dim ct As Integer = 1
                        ' Steps of 3 degrees. The loop ends one step before Ang_finale and each
                        ' point is taken at Ang_iniziale + 3·ct, so the last point lands exactly
                        ' on Ang_finale. For example, 270 to 360 gives 30 segments, ending at 360.
                        For iAngolo As Integer = CInt(Ang_iniziale) To CInt(Ang_finale - nIncremento) Step nIncremento
                            Dim p1 As Point = Point.Add(p0, FunzioniVarie.EllipsPointAtV(semiasseX, semiasseY, Ang_iniziale + nIncremento * (ct)))
                            PathFig.Segments.Add(New LineSegment(p1, True))

                            ct += 1
                        Next
                    End If

                Case EnumClass.Modalità.ARCO3PTS
                    Dim vx As New Vector(1, 0)
                    ' An arc whose first and last nodes coincide is skipped and yields an empty
                    ' figure.
                    If she.Nodes(0).X <> she.Nodes(2).X Or she.Nodes(0).Y <> she.Nodes(2).Y Then
                        Try
                            Dim pCentro As Point
                            Dim Radius As Double
                            FunzioniVarie.ArcoPer3Punti(she.Nodes(0), she.Nodes(1), she.Nodes(2), pCentro, Radius)


                            ' An infinite centre, as returned for collinear points, is drawn as a
                            ' straight segment from the first node to the last.
                            If Double.IsInfinity(pCentro.X) Or Double.IsInfinity(pCentro.Y) Then
                                PathFig.StartPoint = ToVideoCoord(she.Nodes(0))
                                PathFig.Segments.Add(New LineSegment(ToVideoCoord(she.Nodes(2)), True))
                            Else
                                Dim nInc As Integer
                                Dim lstp As New List(Of Point)
                                ' The three nodes are closed into a triangle to test their
                                ' winding. Clockwise order walks the angle down (-3), otherwise up
                                ' (+3), so the arc passes through the middle node.
                                lstp.InsertRange(0, she.Nodes)
                                lstp.Add(she.Nodes(0))
                                If FunzioniVarie.RotazioneOraria(lstp) Then
                                    nInc = -3
                                Else
                                    nInc = 3
                                End If

                                Dim vtc As New Vector(she.Nodes(0).X - pCentro.X, she.Nodes(0).Y - pCentro.Y)
                                Dim Angolo1 As Double = Vector.AngleBetween(vx, vtc)
                                If Angolo1 < 0 Then
                                    Angolo1 += 360
                                End If

                                vtc = New Vector(she.Nodes(2).X - pCentro.X, she.Nodes(2).Y - pCentro.Y)
                                Dim Angolo2 As Double = Vector.AngleBetween(vx, vtc)
                                If Angolo2 < 0 Then
                                    Angolo2 += 360
                                End If

                                ' The angles are unwrapped so the sweep is monotonic in the chosen
                                ' direction. For increasing steps from 350 to 20, the start
                                ' becomes -10 and the sweep runs -10 to 20; for decreasing steps
                                ' from 20 to 350, the end becomes -10.
                                If nInc > 0 And Angolo2 < Angolo1 Then
                                    Angolo1 = Angolo1 - 360
                                End If
                                If nInc < 0 And Angolo2 > Angolo1 Then
                                    Angolo2 = Angolo2 - 360
                                End If

                                PathFig.StartPoint = ToVideoCoord(FunzioniVarie.getPointAtAngle(pCentro, Radius, Angolo1))
                                Dim ct As Integer = 1
                                ' Points are taken every 3 degrees from the start; the final
                                ' segment to the exact last node covers any remainder when the
                                ' sweep is not a multiple of 3.
                                For xAngolo As Double = Angolo1 To (Angolo2 - nInc) Step nInc
                                    Dim ptx As Point = ToVideoCoord(FunzioniVarie.getPointAtAngle(pCentro, Radius, Angolo1 + nInc * ct))

                                    PathFig.Segments.Add(New LineSegment(ptx, True))
                                    ct += 1

                                Next
                                PathFig.Segments.Add(New LineSegment(ToVideoCoord(she.Nodes(2)), True))

                            End If
                        Catch exc As Exception

                        End Try

                    End If

                ' Lines and polylines are straight segments through all their nodes, converted to
                ' video coordinates.
                Case EnumClass.Modalità.POLILINEA, EnumClass.Modalità.LINEA
                    Dim C_VideoNodes As New List(Of Point)
                    C_VideoNodes = ListToVideoCoord(she.Nodes)
                    PathFig.StartPoint = C_VideoNodes(0)
                    For idx_Nodi As Integer = 1 To C_VideoNodes.Count - 1
                        PathFig.Segments.Add(New LineSegment(C_VideoNodes(idx_Nodi), True))
                    Next


            End Select

            ' Every element is an open figure; a closed shape is closed by its last element ending
            ' on the first element's start node.
            PathFig.IsClosed = False
            PathGeom.Figures.Add(PathFig)

            'Si disegna la figura

            Dim geomDrawing As New GeometryDrawing
            geomDrawing.Brush = New SolidColorBrush(Colors.Transparent)
            geomDrawing.Pen = New Pen(New SolidColorBrush(Colors.Red), 1)
            geomDrawing.Geometry = PathGeom

            ' A DrawingImage is cropped to its drawing's bounds. Setting Canvas Left/Top to those
            ' bounds puts the geometry back at its true canvas position, and AdornShape subtracts
            ' the same bounds when placing markers.
            Dim drawImage As New DrawingImage
            drawImage.Drawing = geomDrawing
            Dim Image As New Image
            Image.Source = drawImage
            Image.Tag = she.Tag
            Panel.SetZIndex(Image, 10)

            CanvasPP.Children.Add(Image)
            Canvas.SetLeft(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), geomDrawing.Bounds.Left)
            Canvas.SetTop(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), geomDrawing.Bounds.Top)
        Next

    End Sub

#End Region

End Class
