' Handles node-level editing on the drawing canvas: clicking, dragging, dropping and right-click
' deleting of nodes, plus dragging a whole shape, along with tag generation, tag lookup and small
' drawing-state helpers. Each node handler gets an info string from its sender that packs a
' seven-character shape tag, a sixteen-character element tag and a node index. When adjacent
' elements share a node, several such entries are joined by '#'. FindShapeByTag and
' FindShapeElementByTag resolve these tags against Prj.Shapes. The Dragging flag is shared:
' NodeDrag sets it and pushes one undo snapshot per gesture, and NodeDrop clears it and commits
' the final position.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports VStudioClass
Imports VStudioClass.EnumClass

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Deletes the node named by the sender's info string after a Yes/No confirmation. Characters
    ''' 0-6 are the shape tag, 8-23 the element tag, and the node index starts at 25. The first
    ''' branch handles a node owned by one element only, unless it is an interior three-point arc.
    ''' Every other case, including nodes shared by two elements, goes to the second branch, which
    ''' also keeps neighbouring elements joined.
    ''' </summary>
    Private Sub NodeMouseRightButtonDown(sender As Object, e As RoutedEventArgs)
        Dim EleStr = sender.info.ToString.Split("#")
        Dim s As Shape = FindShapeByTag(EleStr(0).Substring(0, 7))
        Dim he As ShapeElement = FindShapeElementByTag(EleStr(0).Substring(8, 16))
        If EleStr.Count = 1 And (he.Type <> Modalità.BuildingThreePointsArc Or (s.ShapeElements.IndexOf(he) = 0 Or s.ShapeElements.IndexOf(he) = s.ShapeElements.Count - 1)) Then
            Dim sh As Shape = FindShapeByTag(EleStr(0).Substring(0, 7))
            Dim she As ShapeElement = FindShapeElementByTag(EleStr(0).Substring(8, 16))
            Dim shIndex As Integer = Prj.Shapes.IndexOf(sh)
            Dim sheIndex As Integer = sh.ShapeElements.IndexOf(she)
            Dim indice As Integer = Val(EleStr(0).Substring(25))
            If MsgBox(Lingua.MLingua(10, "*Procedere con eliminazione nodo?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The snapshot is taken after the user confirms and before any list changes, so
                ' undo restores the state before the deletion.
                AddUndo(False)
                Dim a As Boolean ' Settato se va fatta l'eliminazione dell'intera SHE
                ' Arcs, segments and two-point paths cannot lose a single node, so they are
                ' removed whole. A free polyline is removed whole only when it has fewer than
                ' three nodes, since dropping one would leave fewer than two.
                Select Case Prj.Shapes(shIndex).ShapeElements(sheIndex).Type
                    Case Modalità.BuildingThreePointsArc, Modalità.BuildingSegment, Modalità.BuildingTwoPointsPath
                        a = True
                    Case Modalità.BuildingFreePoly
                        If Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes.Count < 3 Then a = True
                End Select
                SelectedNode = ""
                If Not a Then
                    Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes.RemoveAt(indice)
                    DrawShape(Prj.Shapes(shIndex))
                    AdornShape(Prj.Shapes(shIndex), SelectedShapeElement)
                Else
                    Prj.Shapes(shIndex).ShapeElements.RemoveAt(sheIndex)
                    ' Removing the last element empties the shape, so the shape itself is dropped
                    ' and the whole project is redrawn instead of just this shape.
                    If Prj.Shapes(shIndex).ShapeElements.Count < 1 Then
                        Prj.Shapes.RemoveAt(shIndex)
                        DrawProject()
                    Else
                        DrawShape(Prj.Shapes(shIndex))
                        AdornShape(Prj.Shapes(shIndex), SelectedShapeElement)
                    End If
                End If
                ' The tree view lists shapes and elements, so it is rebuilt after any deletion.
                BuildTreeView()
            End If
        Else
            If MsgBox(Lingua.MLingua(10, "*Procedere con eliminazione nodo?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                AddUndo(False)

                Dim sh As Shape = FindShapeByTag(EleStr(0).Substring(0, 7))
                Dim she As ShapeElement = FindShapeElementByTag(EleStr(0).Substring(8, 16))
                Dim shIndex As Integer = Prj.Shapes.IndexOf(sh)
                Dim sheIndex As Integer = sh.ShapeElements.IndexOf(she)
                Dim indice As Integer = Val(EleStr(0).Substring(25))

                Try
                    Dim she2 As ShapeElement = FindShapeElementByTag(EleStr(1).Substring(8, 16))
                    Dim she2Index As Integer = sh.ShapeElements.IndexOf(she2)
                    Dim indice2 As Integer = Val(EleStr(1).Substring(25))

                Catch ex As Exception

                End Try

                Dim a As Boolean 'Settato se va fatta l'eliminazione dell'intera SHE 
                ' In this branch an arc is removed whole only when it appears with a single entry.
                ' If its node is shared, the arc is instead merged with the next element below.
                Select Case Prj.Shapes(shIndex).ShapeElements(sheIndex).Type
                    Case Modalità.BuildingTwoPointsPath
                        a = True
                    Case Modalità.BuildingThreePointsArc
                        If EleStr.Count = 1 Then a = True
                    Case Modalità.BuildingSegment
                        a = True
                    Case Modalità.BuildingFreePoly
                        If Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes.Count < 3 Then a = True
                End Select

                If Not a Then
                    'tolgo un nodo della SHE replicata o  SHE
                    Select Case Prj.Shapes(shIndex).ShapeElements(sheIndex).Type
                        Case Modalità.BuildingThreePointsArc
                            Dim pIndex As Integer
                            ' The next element is the one after this one, wrapping to index 0 from
                            ' the last, so the element list is treated as a ring.
                            If sheIndex <> sh.ShapeElements.Count - 1 Then
                                pIndex = sheIndex + 1
                            Else
                                pIndex = 0
                            End If
                            ' And binds tighter than Or here, so a free polyline qualifies only
                            ' with exactly two nodes, while segments, paths and arcs always
                            ' qualify; a qualifying next element is absorbed completely.
                            If Prj.Shapes(shIndex).ShapeElements(pIndex).Type = Modalità.BuildingSegment Or
                                Prj.Shapes(shIndex).ShapeElements(pIndex).Type = Modalità.BuildingTwoPointsPath Or
                                Prj.Shapes(shIndex).ShapeElements(pIndex).Type = Modalità.BuildingThreePointsArc Or
                                Prj.Shapes(shIndex).ShapeElements(pIndex).Type = Modalità.BuildingFreePoly And
                                Prj.Shapes(shIndex).ShapeElements(pIndex).Nodes.Count = 2 Then
                                ' p is the far end of the next element, which becomes the arc's
                                ' new end.
                                Dim p As System.Windows.Point = New System.Windows.Point(Prj.Shapes(shIndex).ShapeElements(pIndex).Nodes(Prj.Shapes(shIndex).ShapeElements(pIndex).Nodes.Count - 1).X,
                                Prj.Shapes(shIndex).ShapeElements(pIndex).Nodes(Prj.Shapes(shIndex).ShapeElements(pIndex).Nodes.Count - 1).Y)
                                Dim a01 As Boolean = False
                                If Prj.Shapes(shIndex).ShapeElements(sheIndex).Type = Modalità.BuildingThreePointsArc Then
                                    ' If the arc's first two nodes and p lie on one line, the
                                    ' three points cannot describe an arc, so the deletion is
                                    ' refused with a message.
                                    If FunzioniVarie.PuntiSuStessaRetta(Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes(0), Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes(1), p) = True Then
                                        a01 = True
                                    End If
                                End If
                                If Prj.Shapes(shIndex).ShapeElements(sheIndex).Type = Modalità.BuildingTwoPointsPath Then
                                    Dim v As New System.Windows.Vector(p.X - Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes(0).X, p.Y - Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes(0).Y)
                                    Dim a23 As Double = System.Windows.Vector.AngleBetween(New System.Windows.Vector(1, 0), v)
                                    If a23 Mod 90 = 0 Then
                                        a01 = True
                                    End If
                                End If
                                If a01 Then
                                    MsgBox(Lingua.MLingua(11, "*Could not delete this node"), MsgBoxStyle.Information)
                                Else
                                    ' Example: arc A,B,C followed by segment C,D becomes arc
                                    ' A,B,D, and the segment is removed.
                                    Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes(Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes.Count - 1) = New System.Windows.Point(p.X, p.Y)
                                    Prj.Shapes(shIndex).ShapeElements.RemoveAt(pIndex)
                                End If
                            Else
                                ' The next element is a longer polyline, so the arc takes that
                                ' polyline's second node as its end and the polyline drops its
                                ' first node: arc A,B,C plus poly C,D,E gives arc A,B,D plus poly
                                ' D,E.
                                Dim p As System.Windows.Point = New System.Windows.Point(Prj.Shapes(shIndex).ShapeElements(pIndex).Nodes(1).X,
                                                                                         Prj.Shapes(shIndex).ShapeElements(pIndex).Nodes(1).Y)
                                Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes(Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes.Count - 1) =
                                    New System.Windows.Point(p.X, p.Y)
                                Prj.Shapes(shIndex).ShapeElements(pIndex).Nodes.RemoveAt(0)
                                If Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes.Count = 0 Then Prj.Shapes(shIndex).ShapeElements.RemoveAt(sheIndex)
                            End If
                        Case Modalità.BuildingFreePoly
                            Dim pIndex As Integer
                            If sheIndex <> sh.ShapeElements.Count - 1 Then
                                pIndex = sheIndex + 1
                            Else
                                pIndex = 0
                            End If
                            ' The removed node is this polyline's shared end, so the next
                            ' element's start is pulled back to the node before it to keep both
                            ' joined. Example: P0,P1,P2 followed by an element starting at P2
                            ' becomes P0,P1, and the next element starts at P1. This step needs
                            ' indice to be at least 1.
                            Dim p As System.Windows.Point = New System.Windows.Point(Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes(indice - 1).X,
                                                                                      Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes(indice - 1).Y)
                            Prj.Shapes(shIndex).ShapeElements(pIndex).Nodes(0) = New System.Windows.Point(p.X, p.Y)
                            Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes.RemoveAt(indice)
                            If Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes.Count = 0 Then Prj.Shapes(shIndex).ShapeElements.RemoveAt(sheIndex)

                    End Select
                Else
                    ' With And binding tighter than Or, the polyline part needs more than two
                    ' nodes, which a polyline marked for whole removal never has, so in practice
                    ' this branch covers arcs.
                    If (Prj.Shapes(shIndex).ShapeElements(sheIndex).Type = Modalità.BuildingThreePointsArc Or
                        Prj.Shapes(shIndex).ShapeElements(sheIndex).Type = Modalità.BuildingFreePoly And
                        Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes.Count > 2) Then
                        ' For an interior arc, the previous element's end is moved onto the next
                        ' element's start to close the gap the arc leaves; a first or last arc is
                        ' simply removed.
                        If Not sheIndex = 0 And Not sheIndex = Prj.Shapes(shIndex).ShapeElements.Count - 1 Then
                            Dim p As System.Windows.Point = New System.Windows.Point(Prj.Shapes(shIndex).ShapeElements(sheIndex + 1).Nodes(0).X,
                                                                                      Prj.Shapes(shIndex).ShapeElements(sheIndex + 1).Nodes(0).Y)
                            Prj.Shapes(shIndex).ShapeElements(sheIndex - 1).Nodes(Prj.Shapes(shIndex).ShapeElements(sheIndex - 1).Nodes.Count - 1) = New System.Windows.Point(p.X, p.Y)
                        End If
                        Prj.Shapes(shIndex).ShapeElements.RemoveAt(sheIndex)
                    Else
                        ' This covers segments, two-point paths and short polylines. Unless this
                        ' is the first element, the next element (wrapping to 0) takes this
                        ' element's first node as its start: X→A, A→B, B→Y without A→B gives X→A,
                        ' A→Y.
                        Dim pIndex As Integer
                        If sheIndex <> sh.ShapeElements.Count - 1 Then
                            pIndex = sheIndex + 1
                        Else
                            pIndex = 0
                        End If
                        If sheIndex <> 0 Then
                            Dim p As System.Windows.Point = New System.Windows.Point(Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes(0).X,
                                                                                     Prj.Shapes(shIndex).ShapeElements(sheIndex).Nodes(0).Y)
                            Prj.Shapes(shIndex).ShapeElements(pIndex).Nodes(0) = New System.Windows.Point(p.X, p.Y)
                        End If
                        Prj.Shapes(shIndex).ShapeElements.RemoveAt(sheIndex)
                    End If
                End If
                SelectedNode = ""
                If Prj.Shapes(shIndex).ShapeElements.Count = 0 Then 'faccio cadere tutta la SHE e me scarto anke se fosse l'ultima di essa
                    Prj.Shapes.RemoveAt(shIndex)
                    DrawProject()
                Else
                    DrawShape(Prj.Shapes(shIndex))
                    AdornShape(Prj.Shapes(shIndex), SelectedShapeElement)
                End If
                BuildTreeView()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Selects a node. It halts auto-scroll and any pending scroll-view drag so the click does not
    ''' pan, paints the node red and records its info string in SelectedNode.
    ''' </summary>
    Private Sub NodeClick(sender As Object, e As RoutedEventArgs)
        ScrollView.StopScroll = True
        ScrollView.ExternalCancelDrug()
        sender.updatecolor(New SolidColorBrush(Colors.Red))
        SelectedNode = sender.info.ToString
        ' The selected shape is re-adorned with no element, but only if it is still among the
        ' project's shapes.
        For Each s As Shape In Prj.Shapes
            If s Is SelectedShape Then
                AdornShape(s, Nothing)
            End If
        Next
        CanvasPP.Focus()
    End Sub

    ''' <summary>
    ''' Commits a drag gesture and does nothing unless NodeDrag has set Dragging. Clearing the flag
    ''' here means the next NodeDrag pushes a fresh undo snapshot.
    ''' </summary>
    Private Sub NodeDrop(sender As Object, e As RoutedEventArgs)
        If Dragging = True Then
            Dragging = False
            ScrollView.StopScroll = False
            ' Whole-shape drags carry "DRAG", then the seven-character shape tag at offset 4, then
            ' the start coordinates as "x;y" from offset 12.
            If sender.info.ToString.StartsWith("DRAG") = True Then
                'Drag intero Shape
                Dim sh As Shape = FindShapeByTag(sender.info.ToString.Substring(4, 7))
                Dim StartCoord = sender.info.ToString.Substring(12).Split(";")
                Dim p As System.Windows.Point = ToRealCoord(SnapToGridPoint(Mouse.GetPosition(CanvasPP)))
                ' The offset is the snapped pointer in real coordinates minus the start, so start
                ' "10;20" and pointer (15,18) give dx 5 and dy -2 for every node. Val reads a
                ' leading number with '.' as the decimal separator whatever the culture.
                Dim dx As Double = p.X - Val(StartCoord(0))
                Dim dy As Double = p.Y - Val(StartCoord(1))
                For j = 0 To sh.ShapeElements.Count - 1
                    For k = 0 To sh.ShapeElements(j).Nodes.Count - 1
                        sh.ShapeElements(j).Nodes(k) = New System.Windows.Point(sh.ShapeElements(j).Nodes(k).X + dx, sh.ShapeElements(j).Nodes(k).Y + dy)
                    Next
                Next
                DrawShape(sh)
                AdornShape(sh, Nothing)
                Exit Sub
            End If
            ' Each '#' entry is one element owning the dragged node, so a shared node is moved in
            ' every element that uses it and they stay joined.
            Dim EleStr = sender.info.ToString.Split("#")
            For i = 0 To EleStr.Count - 1
                Dim indice As Integer = Val(EleStr(i).Substring(25))
                Dim she As ShapeElement = FindShapeElementByTag(EleStr(i).Substring(8, 16))
                Dim sh As Shape = FindShapeByTag(EleStr(i).Substring(0, 7))
                Dim a As System.Windows.Point = ToRealCoord(SnapToGridPoint(Mouse.GetPosition(CanvasPP)))
                she.Nodes(indice) = New System.Windows.Point(a.X, a.Y)
                RemoveTempShapeElement()
                DrawShape(sh)
                AdornShape(sh, SelectedShapeElement)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs on every move while a node or shape is dragged. Only the first call of a gesture pushes
    ''' an undo snapshot and sets Dragging; NodeDrop clears it again.
    ''' </summary>
    Private Sub NodeDrag(sender As Object, e As RoutedEventArgs)
        If Dragging = False Then
            AddUndo(False)
            Dragging = True
        End If
        ScrollView.StopScroll = True
        ScrollView.ExternalCancelDrug()
        If sender.info.ToString.StartsWith("DRAG") = True Then
            'Drag intero shape
            Dim sh As Shape = FindShapeByTag(sender.info.ToString.Substring(4, 7)).CreaTemp
            Dim StartCoord = sender.info.ToString.Substring(12).Split(";")
            Dim p As System.Windows.Point = ToRealCoord(SnapToGridPoint(Mouse.GetPosition(CanvasPP)))
            Dim dx As Double = p.X - Val(StartCoord(0))
            Dim dy As Double = p.Y - Val(StartCoord(1))
            ' On each move event, appends to aaa.txt in the application folder the start, pointer
            ' and offset, then the first node's position before and after the shift.
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\aaa.txt", StartCoord(0) & " " & StartCoord(1) & " " & p.X & " " & p.Y & " " & dx & " " & dy & vbCrLf)

            For j = 0 To sh.ShapeElements.Count - 1
                For k = 0 To sh.ShapeElements(j).Nodes.Count - 1
                    If j = 0 And k = 0 Then
                        System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\aaa.txt", sh.ShapeElements(j).Nodes(k).X & " " & sh.ShapeElements(j).Nodes(k).Y & " ")
                    End If
                    sh.ShapeElements(j).Nodes(k) = New System.Windows.Point(sh.ShapeElements(j).Nodes(k).X + dx, sh.ShapeElements(j).Nodes(k).Y + dy)
                    If j = 0 And k = 0 Then
                        System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\aaa.txt", sh.ShapeElements(j).Nodes(k).X & " " & sh.ShapeElements(j).Nodes(k).Y & vbCrLf)
                    End If
                Next
            Next
            DrawShape(sh)
            Exit Sub
        End If
        Dim EleStr = sender.info.ToString.Split("#")
        ' The previous temporary element is removed first, so only the current drag position is
        ' drawn.
        RemoveTempShapeElement()
        For i = 0 To EleStr.Count - 1
            Dim indice As Integer = Val(EleStr(i).Substring(25))
            Dim she As ShapeElement = FindShapeElementByTag(EleStr(i).Substring(8, 16))
            Dim sh As Shape = FindShapeByTag(EleStr(i).Substring(0, 7))
            Dim a As Windows.Point = ToRealCoord(SnapToGridPoint(Mouse.GetPosition(CanvasPP)))
            ' Unlike the whole-shape drag, the real element's node is updated on every move; the
            ' clone tagged TEMPSHEL is what gets drawn.
            she.Nodes(indice) = New System.Windows.Point(a.X, a.Y)
            tempShapeElement = she.clone
            tempShapeElement.Tag = "TEMPSHEL"
            ' Only the first entry passes True to DrawTempShapeElement; further entries for a
            ' shared node pass False.
            If i = 0 Then
                DrawTempShapeElement(True)
            Else
                DrawTempShapeElement(False)
            End If
        Next
        ' The info panel shows the mode of the last element cloned.
        ShowInfoPanelModalita(tempShapeElement.Type)
    End Sub

    ''' <summary>
    ''' Builds the next shape tag: the highest number after "SH_" plus one, padded to four digits.
    ''' SH_0003 and SH_0007 give SH_0008, and an empty project gives SH_0001. The fixed offsets used
    ''' on node info strings rely on this tag being seven characters.
    ''' </summary>
    Private Function ProgShape() As String
        Dim p As Double = 0
        For Each her As Shape In Prj.Shapes
            If CLng(Mid(her.Tag, 4)) > p Then p = CLng(Mid(her.Tag, 4))
        Next
        Return "SH_" & Format(p + 1, "0000")
    End Function

    ''' <summary>
    ''' Builds the next element tag for shape s and mode m: the shape number after "SHE_", the mode
    ''' as two digits, then one past the highest counter among all of the shape's elements, whatever
    ''' their mode. LastIndexOf is zero-based and Mid one-based, hence +2. With SHE_0004_03_0005
    ''' present, shape SH_0004 in mode 1 gives SHE_0004_01_0006.
    ''' </summary>
    Private Function ProgShapeElement(ByVal s As Shape, ByVal m As Modalità) As String
        Dim p As Double = 0
        For Each her As ShapeElement In s.ShapeElements
            If CLng(Mid(her.Tag, her.Tag.LastIndexOf("_") + 2)) > p Then p = CLng(Mid(her.Tag, her.Tag.LastIndexOf("_") + 2))
        Next
        Return s.Tag.Replace("SH_", "SHE_") & "_" & Format(CInt(m), "00") & "_" & Format(p + 1, "0000")
    End Function

    ''' <summary>
    ''' Adds the shape under construction to the project if it has at least one element and is not
    ''' already there. BuildingShape is then cleared in every case, so an empty shape is discarded.
    ''' </summary>
    Private Sub ChiusuraForzataBuildingShape()

        If Not BuildingShape Is Nothing AndAlso BuildingShape.ShapeElements.Count > 0 AndAlso Not Prj.Shapes.Contains(BuildingShape) Then
            Prj.Shapes.Add(BuildingShape)
        End If
        BuildingShape = Nothing
    End Sub

    ''' <summary>
    ''' Returns Nothing when no shape has the tag, as List.Find does.
    ''' </summary>
    Private Function FindShapeByTag(ByVal T As String) As Shape
        Return Prj.Shapes.Find(Function(x As Shape) x.Tag = T)
    End Function

    Private Function FindShapeElementByTag(ByVal T As String) As ShapeElement
        ' An element tag starts with "SHE_" plus the shape number, so turning "SHE" into "SH" in
        ' the first eight characters yields the owning shape's tag. Only that shape's elements are
        ' searched.
        Return Me.FindShapeByTag(T.Substring(0, 8).Replace("SHE", "SH")).ShapeElements.Find(Function(y As ShapeElement) y.Tag = T)
    End Function

    ''' <summary>
    ''' Resets the drawing in progress: clears collected nodes, removes temporary markers through
    ''' MarkerEllipse's sentinel point, empties the element being built, drops the temporary element
    ''' and restores the first-point prompt.
    ''' </summary>
    Private Sub CancelDrawing()

        DrawingElement = False
        lstNodes.Clear()
        MarkerEllipse(New Windows.Point(-1000, -1000))
        ' An exception from clearing the element being built is swallowed, so the rest of the
        ' reset still runs.
        Try
            BuildingShapeElement.Clear()
        Catch ex As Exception

        End Try
        RemoveTempShapeElement()
        dopGuide.Content = Lingua.MLingua(1, "* Click to set first point")

    End Sub

    Private Sub MarkerEllipse(ByVal p As System.Windows.Point)
        ' The point (-1000,-1000) is a sentinel that removes every Ellipse tagged TEMP instead of
        ' drawing one. Matches are collected first because Children cannot be modified while it is
        ' being enumerated.
        If p.X = -1000 And p.Y = -1000 Then
            Dim li As New List(Of System.Windows.UIElement)
            For Each b As System.Windows.UIElement In CanvasPP.Children
                If b.GetType.Name = "Ellipse" AndAlso DirectCast(b, System.Windows.Shapes.Ellipse).Tag = "TEMP" Then
                    li.Add(b)
                End If
            Next
            For Each l As System.Windows.UIElement In li
                CanvasPP.Children.Remove(l)
            Next
        Else
            ' The marker diameter shrinks as zoom grows: 6 below 2, 2 above 4, otherwise 4. Half
            ' of it is subtracted so the marker is centred on p; zoom 3 at (50,50) puts a 4-unit
            ' circle at left 48, top 48.
            Dim ssz As Integer
            Dim vp As Double = sldZoom.Value
            If vp < 2 Then
                ssz = 6
            ElseIf vp > 4 Then
                ssz = 2
            Else
                ssz = 4
            End If
            Dim el As New System.Windows.Shapes.Ellipse
            ' The TEMP tag lets the sentinel call find and remove this marker.
            el.Tag = "TEMP"
            el.Width = ssz
            el.Height = ssz
            el.Stroke = New System.Windows.Media.SolidColorBrush(Colors.Black)
            CanvasPP.Children.Add(el)
            Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), p.X - ssz / 2)
            Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), p.Y - ssz / 2)
        End If
    End Sub

    ''' <summary>
    ''' Clears the selection: the info panel returns to "P", no shape or element stays selected and
    ''' node adorners are removed from every canvas child. The swap command is disabled here and
    ''' re-enabled by SelectSHE.
    ''' </summary>
    Private Sub DeselectAll()
        ShowInfoPanel("P")
        SelectedShapeElement = Nothing
        SelectedShape = Nothing
        For Each u As System.Windows.UIElement In CanvasPP.Children
            RimuoviNodeAdorner(u)
        Next
        cmdSwap.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Selects an element. Adorners are first removed from every canvas child so only this shape's
    ''' adorners remain. The tree item (keyed as "SHE_" plus the element tag), adorners and info
    ''' panel then follow the new selection, and the swap command is enabled.
    ''' </summary>
    Private Sub SelectSHE(ByVal sh As Shape, ByVal she As ShapeElement)

        For Each u As System.Windows.UIElement In CanvasPP.Children
            RimuoviNodeAdorner(u)
        Next
        SelectedShape = sh
        SelectedShapeElement = she
        SelectTreeViewItem("SHE_" & SelectedShapeElement.Tag)
        AdornShape(sh, she)
        ShowInfoPanelModalita(she.Type)
        cmdSwap.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Highlights the toolbar button for mode m. All six buttons lose their effect, then the
    ''' matching one gets a zero-depth, blur-15 drop shadow that shows as a glow; any other mode
    ''' leaves no button highlighted.
    ''' </summary>
    Private Sub SelectedModeButtonEffect(ByVal m As Modalità)

        cmdElementP.Effect = Nothing
        cmdShapP.Effect = Nothing
        cmdSegment.Effect = Nothing
        cmdPoly.Effect = Nothing
        cmd3Point.Effect = Nothing
        cmd2Point.Effect = Nothing
        Dim g As New Effects.DropShadowEffect
        g.BlurRadius = 15
        Dim conv As New System.Windows.Media.ColorConverter
        g.Color = conv.ConvertFrom("#FFB0C81D")
        g.ShadowDepth = 0
        Select Case m
            Case Modalità.BuildingSegment
                cmdSegment.Effect = g
            Case Modalità.BuildingFreePoly
                cmdPoly.Effect = g
            Case Modalità.BuildingTwoPointsPath
                cmd2Point.Effect = g
            Case Modalità.BuildingThreePointsArc
                cmd3Point.Effect = g
            Case Modalità.BuildingPoly
                cmdShapP.Effect = g
            Case Modalità.Selection
                cmdElementP.Effect = g
        End Select
    End Sub
End Class
