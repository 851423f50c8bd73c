' Code behind for the main window that rebuilds the shape tree and maps tree selections back to
' shapes on the canvas. It keeps undo and redo stacks of cloned projects, each holding at most 12
' entries, saves and opens .ptp project files, moves selected nodes with the arrow keys, and opens
' and closes the CanvasFMD drawing panel. These parts share Prj, BuildingShape, SelectedShape, the
' two stacks and the txtX/txtY boxes. Undo, Redo, saving and closing the panel call
' ChiusuraForzataBuildingShape before they touch the project. After a project is replaced,
' DrawProject runs and then BuildTreeView, so the tree matches what is drawn.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Linq
Imports System.IO
Imports System.Xml.Serialization
Imports VStudioClass.EnumClass

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Rebuilds the shape part of TreeViewStruct from Prj. Each shape gets a top-level item tagged
    ''' "SH_" plus its tag, and each of its elements gets a child item tagged "SHE_" plus the
    ''' element tag. TreeViewItemSelected relies on these prefixes.
    ''' </summary>
    Private Sub BuildTreeView()
        'first of all build a list of the existing elements
        Dim toBeRemved As New List(Of TreeViewItem)
        ' Only top-level items whose tag begins with "SH" are removed, so any other top-level
        ' items stay. They are collected first because removing items from Items inside a For Each
        ' over it would break the enumeration.
        For Each tv As TreeViewItem In TreeViewStruct.Items
            If tv.Tag.ToString.StartsWith("SH") Then toBeRemved.Add(tv)
        Next

        'then remove the elements
        For Each tv As TreeViewItem In toBeRemved
            TreeViewStruct.Items.Remove(tv)
        Next
        'add existing shapes except building shape
        For it As Integer = 0 To Prj.Shapes.Count - 1
            ' The building shape is skipped here so it is listed only once, at the end of the
            ' tree.
            If Prj.Shapes(it) Is BuildingShape Then Continue For

            Dim newShape As New TreeViewItem With {.Tag = "SH_" & Prj.Shapes(it).Tag, .Header = Prj.Shapes(it).Tag, .IsExpanded = True}
            AddHandler newShape.Selected, AddressOf TreeViewItemSelected

            For ise As Integer = 0 To Prj.Shapes(it).ShapeElements.Count - 1
                Dim newSE As New TreeViewItem With {.Tag = "SHE_" & Prj.Shapes(it).ShapeElements(ise).Tag, _
                                                    .Header = ModalitaToString(Prj.Shapes(it).ShapeElements(ise).Type) & "(" & _
                                                    Prj.Shapes(it).ShapeElements(ise).Tag & ")"}
                AddHandler newSE.Selected, AddressOf TreeViewItemSelected
                newShape.Items.Add(newSE)
            Next

            TreeViewStruct.Items.Add(newShape)
        Next

        ' The shape being built is added last even when it is not yet in Prj.Shapes, but only
        ' after it has at least one element.
        If BuildingShape IsNot Nothing AndAlso BuildingShape.ShapeElements.Count > 0 Then
            Dim newBSHape As New TreeViewItem With {.Header = BuildingShape.Tag, .IsExpanded = True, .Tag = "SH_" & BuildingShape.Tag}
            AddHandler newBSHape.Selected, AddressOf TreeViewItemSelected
            For it As Integer = 0 To BuildingShape.ShapeElements.Count - 1
                Dim newshapeE As New TreeViewItem With {.Header = ModalitaToString(BuildingShape.ShapeElements(it).Type) & "(" & BuildingShape.ShapeElements(it).Tag & ")" _
                , .Tag = "SHE_" & BuildingShape.ShapeElements(it).Tag}
                AddHandler newshapeE.Selected, AddressOf TreeViewItemSelected
                newBSHape.Items.Add(newshapeE)
            Next
            TreeViewStruct.Items.Add(newBSHape)
        End If

    End Sub
    ''' <summary>
    ''' Turns an element type into the label used in tree headers. Any value not listed returns
    ''' Nothing, which the &amp; operator treats as empty, so the header is then just "(tag)".
    ''' </summary>
    Private Function ModalitaToString(ByVal m As VStudioClass.EnumClass.Modalità) As String
        Select Case m
            Case Modalità.Segment
                Return "Segment"
            Case Modalità.Arc_3P
                Return "3 Point Arc"
            Case Modalità.Arc_2P
                Return "2 Point Arc"
            Case Modalità.Polyline
                Return "Polyline"
            Case Modalità.ShapeElementPointer
                Return "Shape Element Pointer"
            Case Modalità.ShapePointer
                Return "Shape Pointer"
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Handles Selected for every tree item. Any shape under construction is closed first, and then
    ''' the matching shape, or the element and its shape, is selected and adorned on the canvas.
    ''' </summary>
    Private Sub TreeViewItemSelected(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If BuildingShape IsNot Nothing Then ChiusuraForzataBuildingShape()

        ' Element tags start with "SHE_", whose third character is not "_", so they never fall
        ' into this branch.
        If CType(sender, TreeViewItem).Tag.ToString.StartsWith("SH_") Then
            DeselectAll()
            Dim Stag As String = CType(sender, TreeViewItem).Tag.ToString.Substring(3)
            SelectedShape = Prj.Shapes.Find(Function(s As Shape) s.Tag = Stag)
            AdornShape(SelectedShape, Nothing)
            SelectedShape = SelectedShape
        Else 'element
            DeselectAll()
            ' After "SHE_" is stripped, characters 5 to 8 of the element tag are read as the
            ' owning shape's id, and the shape tag is rebuilt as "SH_" plus those four characters.
            ' This only finds the shape if element tags embed that id at that position.
            Dim Stag As String = "SH_" & Mid(CType(sender, TreeViewItem).Tag.ToString.Substring(4), 5, 4)
            SelectedShape = Prj.Shapes.Find(Function(s As Shape) s.Tag = Stag)
            SelectedShapeElement = SelectedShape.ShapeElements.Find(Function(se As ShapeElement) se.Tag = CType(sender, TreeViewItem).Tag.ToString.Substring(4))
            AdornShape(SelectedShape, SelectedShapeElement)
            Me.ShowInfoPanelModalita(SelectedShapeElement.Type)
            cmdSwap.IsEnabled = True
            ' Selected bubbles up to the parent shape item, which has this same handler. Marking
            ' it handled stops the parent from replacing the element selection with a whole-shape
            ' selection.
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Selects the first item whose tag equals t, looking at top-level items and then at their
    ''' direct children only. Deeper levels are never searched.
    ''' </summary>
    Public Sub SelectTreeViewItem(ByVal t As String)
        Dim found As Boolean = False
        For Each tv As TreeViewItem In TreeViewStruct.Items
            If tv.Tag = t Then
                tv.IsSelected = True
                found = True

            Else
                For Each stv As TreeViewItem In tv.Items
                    If stv.Tag = t Then
                        ' Lets queued dispatcher work above Background priority finish before the
                        ' child item is selected.
                        DoEvents(Me.Dispatcher)
                        stv.IsSelected = True
                        found = True
                        Exit For
                    End If
                Next
            End If
            If found Then Exit For
        Next
    End Sub
    ''' <summary>
    ''' Pushes a clone of the current project onto the front of the undo stack. Any user action
    ''' clears redo, but Redo passes Redoing so the redo stack survives.
    ''' </summary>
    Public Sub AddUndo(Optional ByVal Redoing As Boolean = False)
        'A new action will void the redo buffer
        If Not Redoing Then
            lstRedo.Clear()
            cmdRedo.IsEnabled = False
        End If
        ' Once the stack holds 12 entries, the oldest one, at the end of the list, is dropped, so
        ' it never grows past 12.
        If lstUndo.Count = 12 Then lstUndo.RemoveAt(lstUndo.Count - 1)
        'add to undo stack
        Dim clonePRJ As Project = Prj.Clone
        ' A shape still being built that is not yet in Prj.Shapes is cloned into the snapshot, so
        ' undoing brings back the partly drawn shape too.
        If (Not BuildingShape Is Nothing) AndAlso (BuildingShape.ShapeElements.Count > 0) AndAlso Not Prj.Shapes.Contains(BuildingShape) Then clonePRJ.Shapes.Add(BuildingShape.clone)
        lstUndo.Insert(0, clonePRJ)
        cmdUndo.IsEnabled = True
        PrjChanged = True
    End Sub
    ''' <summary>
    ''' Swaps the current project with the newest undo snapshot and pushes the current state onto
    ''' redo. It then redraws and, if the drawing panel is open, resumes drawing.
    ''' </summary>
    Public Sub Undo()
        'check to see I can undo at all
        If lstUndo.Count = 0 Then
            MsgBox(MLingua(12, "* Can't Undo"))
            Exit Sub
        End If

        ' Runs before the current project is cloned to redo, so the redo state is taken after the
        ' shape under construction has been closed.
        ChiusuraForzataBuildingShape()

        'add the current state to the redo stack
        AddRedo(Prj.Clone)

        'set the new project
        Prj = CType(lstUndo(0), Project)
        ' The snapshot object itself becomes the current project, not a copy of it, and it leaves
        ' the stack.
        lstUndo.RemoveAt(0)

        'if no more object into the lstundo, disable further undo
        If lstUndo.Count = 0 Then cmdUndo.IsEnabled = False

        'redraw Project
        DrawProject()
        ' The tree is rebuilt from the restored project, so items that point at the replaced
        ' project's shapes disappear.
        BuildTreeView()
        If CanvasFMD.Visibility = Visibility.Visible Then
            ' Drawing resumes from the last node of the last shape, when there is one. That shape
            ' needs an element and a node, or the indexing throws.
            If Prj.Shapes.Count > 0 Then
                BuildingShape = Prj.Shapes(Prj.Shapes.Count - 1)
                Dim p As Point = New Point(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes.Count - 1).X, BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes.Count - 1).Y)

                ' The last node is turned into canvas coordinates through XVideo and YVideo,
                ' against the canvas and page size, in the same way cmdFMD_Click does it. The next
                ' element then starts from that point.
                LastPoint = New Point(XVideo(p.X, CanvasPP, PageSize.Width), YVideo(p.Y, CanvasPP, PageSize.Height))
                lstNodes = New List(Of Point)
                lstNodes.Add(LastPoint) 'First element
                DrawingElement = True
            Else
                ' No shape to continue: the panel goes back to Start Element, as cmdClose_Click
                ' leaves it, so no direction button runs without a building shape.
                DrawingElement = False
                For Each B As UIElement In CanvasFMD.Children
                    If B.GetType.Name = "Button" Then B.IsEnabled = False
                Next
                cmdStartP.IsEnabled = True : cmdClose.IsEnabled = True
            End If


            ' The coordinate boxes are hidden, the pressed-button effect is cleared, and no
            ' drawing mode is selected, so the user must pick a direction again.
            txtX.Visibility = Visibility.Hidden : txtY.Visibility = Visibility.Hidden
            cmdPressed.Effect = Nothing
            SelectedMode = Modalità.Nessuna

            CanvasPP.Children.Add(txtX) : CanvasPP.Children.Add(txtY)

        End If
    End Sub
    ''' <summary>
    ''' The mirror of Undo. The current state goes back onto the undo stack, and the newest redo
    ''' snapshot becomes the project.
    ''' </summary>
    Public Sub Redo()
        'check to see I can redo at all
        If lstRedo.Count = 0 Then
            MsgBox(MLingua(13, "* Can't Redo"))
            Exit Sub
        End If

        ChiusuraForzataBuildingShape()

        ' Redoing is True, so AddUndo pushes the current state without emptying the redo stack
        ' being consumed.
        AddUndo(True)

        'set the new current project
        Prj = CType(lstRedo(0), Project)
        lstRedo.RemoveAt(0)

        'if no more object into the lstredo, disable further redo
        If lstRedo.Count = 0 Then cmdRedo.IsEnabled = False

        'redraw Project
        DrawProject()
        BuildTreeView()
        ' As in Undo, drawing resumes from the last node of the last element of the last shape.
        If CanvasFMD.Visibility = Visibility.Visible Then
            BuildingShape = Prj.Shapes(Prj.Shapes.Count - 1)
            Dim p As Point = New Point(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes.Count - 1).X, BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes.Count - 1).Y)

            LastPoint = New Point(XVideo(p.X, CanvasPP, PageSize.Width), YVideo(p.Y, CanvasPP, PageSize.Height))
            lstNodes = New List(Of Point)
            lstNodes.Add(LastPoint) 'First element
            DrawingElement = True

            txtX.Visibility = Visibility.Hidden : txtY.Visibility = Visibility.Hidden
            cmdPressed.Effect = Nothing
            SelectedMode = Modalità.Nessuna

            CanvasPP.Children.Add(txtX) : CanvasPP.Children.Add(txtY)

        End If
    End Sub
    ''' <summary>
    ''' Puts p at the front of the redo stack and drops the oldest entry once 12 are held. It also
    ''' marks the project as changed.
    ''' </summary>
    Public Sub AddRedo(ByVal p As Object)
        If lstRedo.Count = 12 Then lstRedo.RemoveAt(lstRedo.Count - 1)
        lstRedo.Insert(0, p)
        cmdRedo.IsEnabled = True
        PrjChanged = True
    End Sub

    ''' <summary>
    ''' Writes the project to disk. With Saveas it asks for a file name; otherwise it writes to
    ''' CurrentProjectPath.
    ''' </summary>
    Private Sub SalvaProgetto(ByVal Saveas As Boolean)
        Dim pt As String
        If Saveas Then
            Dim SFD As Microsoft.Win32.SaveFileDialog
            ' Any failure to create the default folder is ignored, and the dialog still opens.
            If Not Directory.Exists(VSettings.TraceDefaultPath) Then
                Try
                    Directory.CreateDirectory(VSettings.TraceDefaultPath)
                Catch ex As Exception
                End Try
            End If
            SFD = New Microsoft.Win32.SaveFileDialog
            SFD.InitialDirectory = VSettings.TraceDefaultPath
            SFD.Filter = "Path Trace Project (.ptp)|*.ptp"
            ' ShowDialog returns a nullable Boolean whose Value is False when the dialog is
            ' cancelled.
            If Not SFD.ShowDialog().Value Then Exit Sub
            ' The folder of the chosen file, everything before its last backslash, becomes the
            ' default for the next dialog.
            VSettings.TraceDefaultPath = SFD.FileName.Substring(0, SFD.FileName.LastIndexOf("\"))
            ' The extension check is case-insensitive. For example, "plan" becomes "plan.PTP",
            ' while "plan.ptp" is left unchanged.
            If Not SFD.FileName.ToUpper.EndsWith(".PTP") Then SFD.FileName = SFD.FileName & ".PTP"

            pt = SFD.FileName
            ' Answering No to the overwrite question cancels the whole save, and nothing is
            ' written.
            If File.Exists(pt) Then
                If MsgBox(MLingua(14, "* Sure to save and overwrite the file?"), MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If
        Else
            pt = CurrentProjectPath
        End If

        ' The shape under construction is closed before writing, so the saved file reflects the
        ' same state the user sees.
        ChiusuraForzataBuildingShape()

        ' The current page size is stored in the project, so ApriProgetto can restore it when the
        ' file is opened again.
        Prj.PageWidth = PageSize.Width : Prj.PageHeight = PageSize.Height
        Prj.WriteXML(pt)
        CurrentProjectPath = pt
        ' Once saved elsewhere, the autosave copy is no longer needed and the project is no longer
        ' changed. File.Delete does nothing if it is missing.
        If pt <> My.Application.Info.DirectoryPath & "\AutoSaved.ptp" Then
            File.Delete(My.Application.Info.DirectoryPath & "\AutoSaved.ptp")
            PrjChanged = False
        End If


    End Sub

    ''' <summary>
    ''' Loads a .ptp project, either from path or, when path is empty, from a file chosen in a
    ''' dialog. It discards the current drawing state and redraws everything from the file.
    ''' </summary>
    Private Sub ApriProgetto(Optional ByVal path As String = "")
        If Not Directory.Exists(VSettings.TraceDefaultPath) Then
            Try
                Directory.CreateDirectory(VSettings.TraceDefaultPath)
            Catch ex As Exception
            End Try
        End If
        Dim ofd As New Microsoft.Win32.OpenFileDialog
        Dim bApriFile As Boolean
        ofd.Filter = "Path Trace Project|*.ptp"
        ofd.InitialDirectory = VSettings.TraceDefaultPath
        If path = "" Then
            bApriFile = ofd.ShowDialog().Value
        Else
            ' A path passed in skips the dialog and does not change the default folder.
            bApriFile = True : ofd.FileName = path
        End If

        If bApriFile Then
            'update the VSettings .TraceDefaultPath
            If path = "" Then VSettings.TraceDefaultPath = ofd.FileName.Substring(0, ofd.FileName.LastIndexOf("\"))
            ' An empty name or one not ending in .ptp, in any case, stops here, before anything in
            ' the current project is cleared.
            If ofd.FileName = "" Or Not ofd.FileName.ToUpper.EndsWith(".PTP") Then Exit Sub

            'kill current Project
            CanvasPP.Children.Clear()
            BackImage = Nothing
            Me.BuildingShape = Nothing

            ' Either list may be Nothing when no element is being built, so the resulting
            ' exception is swallowed.
            Try
                BuildingShapeElement.Clear()
                lstNodes.Clear()
            Catch ex As Exception
            End Try
            Me.BuildingShapeElement = Nothing

            DrawingElement = False

            ' The path and changed flag are reset before reading, and the real path is set only
            ' after the project has been read and drawn.
            CurrentProjectPath = ""
            PrjChanged = False

            Prj = Project.ReadXML(ofd.FileName)


            ' Page size is restored from the file before CalcolaCanvasSize, DrawProject and
            ' DrawGrid run.
            PageSize = New Size(Prj.PageWidth, Prj.PageHeight)
            CalcolaCanvasSize()
            DrawProject()
            BuildTreeView()

            DrawGrid()
            CurrentProjectPath = ofd.FileName
            'remove AutoSaved Ptp
            If Not String.Equals(ofd.FileName, My.Application.Info.DirectoryPath & "\AutoSaved.ptp", StringComparison.OrdinalIgnoreCase) Then
                File.Delete(My.Application.Info.DirectoryPath & "\AutoSaved.ptp")
            Else
                ' Recovered work counts as unsaved, so closing offers to save it elsewhere.
                PrjChanged = True
            End If
        End If

    End Sub
    ''' <summary>
    ''' Arrow keys move every selected node, and Delete is passed on to the tree's delete handling.
    ''' </summary>
    Private Sub CanvasPP_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles CanvasPP.KeyDown

        Select Case e.Key
            Case Key.Left, Key.Right, Key.Up, Key.Down
                ' SelectedNode is empty when no node is selected, and then the arrows do nothing.
                If SelectedNode = "" Then Exit Select
                Dim dMove As Double
                ' Modifiers must match exactly, so Shift+Ctrl falls through to the default step.
                If Keyboard.Modifiers = ModifierKeys.Shift Then
                    dMove = ConvertUM("mm", 1)
                ElseIf Keyboard.Modifiers = ModifierKeys.Control Then
                    dMove = ConvertUM("mm", 5)
                Else
                    ' The default step is one canvas pixel in page units. For example, a page 200
                    ' wide on a canvas 800 wide gives 200 / 800 = 0.25.
                    dMove = PageSize.Width / CanvasPP.Width
                End If
                Dim pMove As New Point
                ' Up adds to Y, so page Y grows upward, opposite to screen coordinates.
                If e.Key = Key.Up Then
                    pMove.Y = dMove
                End If
                If e.Key = Key.Down Then
                    pMove.Y = -dMove
                End If
                If e.Key = Key.Right Then
                    pMove.X = dMove
                End If
                If e.Key = Key.Left Then
                    pMove.X = -dMove
                End If

                'esegui le operazioni di spostamento di tutti i vertici
                Dim v() As String = SelectedNode.Split(New Char() {CChar("#")})
                ' SelectedNode holds node keys separated by "#". In each key, characters 0 to 6
                ' are the shape tag, 8 to 23 are the element tag, and the node index starts at
                ' character 25.
                For i As Integer = 0 To v.Count - 1
                    ' Val reads the leading digits of the index part and returns 0 if there are
                    ' none.
                    Dim n As Integer = CType(Val(v(i).Substring(25)), Integer)

                    Dim SE As ShapeElement = FindShapeElementByTag(v(i).Substring(8, 16))
                    Dim sh As Shape = FindShapeByTag(v(i).Substring(0, 7))
                    Dim p As New Point(SE.Nodes(n).X, SE.Nodes(n).Y)

                    Dim pUpdated As New Point(p.X + pMove.X, p.Y + pMove.Y)
                    SE.Nodes(n) = pUpdated
                    ' After each node moves, the temporary element is removed and the owning shape
                    ' is redrawn and adorned again.
                    RemoveTempShapeElement()
                    DrawShape(sh)
                    AdornShape(sh, SelectedShapeElement)
                Next

            Case Key.Delete
                ' Delete acts only when a shape or an element is selected, and it reuses
                ' TreeViewStruct_KeyDown.
                If (SelectedShape IsNot Nothing) Or (SelectedShapeElement IsNot Nothing) Then
                    Me.TreeViewStruct_KeyDown(Me, e)
                End If

        End Select
    End Sub

    Private Sub cmdElimina_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdElimina.Click

        ' Builds a Delete key event with timestamp 0 and calls the handler directly, so the button
        ' follows exactly the same path as the Delete key.
        CanvasPP_KeyDown(Me, New KeyEventArgs(System.Windows.Input.Keyboard.PrimaryDevice, System.Windows.Input.Keyboard.PrimaryDevice.ActiveSource, 0, Key.Delete))

    End Sub
    ''' <summary>
    ''' Calls an empty handler synchronously at Background priority. It returns only after the
    ''' dispatcher has processed queued work of higher priority, such as layout and rendering.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As System.Windows.Threading.Dispatcher)

        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)

    End Sub

    Private Shared Sub DoEventsHandler()

    End Sub
#Region "Code for FMD"
    ''' <summary>
    ''' Opens the CanvasFMD drawing panel. If a shape is selected, drawing continues from its last
    ''' node; otherwise only Start Element and Close stay usable, as cmdClose_Click left them.
    ''' </summary>
    Private Sub cmdFMD_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFMD.Click
        If DrawingElement Then CancelDrawing()

        If SelectedShape IsNot Nothing Then
            Dim p As Point
            BuildingShape = SelectedShape
            ' This assumes the selected shape has at least one element, and that its last element
            ' has at least one node.
            p = New Point(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes.Count - 1).X, _
                                  BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes(BuildingShape.ShapeElements(BuildingShape.ShapeElements.Count - 1).Nodes.Count - 1).Y)
            LastPoint = New Point(XVideo(p.X, CanvasPP, PageSize.Width), YVideo(p.Y, CanvasPP, PageSize.Height))
            lstNodes = New List(Of Point)
            lstNodes.Add(LastPoint) 'First element
            DrawingElement = True

            For Each el As UIElement In CanvasFMD.Children
                If el.GetType.Name = "Button" Then el.IsEnabled = True
            Next

            ' A continued shape already has a start point, so every panel button is enabled except
            ' Start Element.
            cmdStartP.IsEnabled = False
        End If

        DeselectAll()
        cmdFMD.Visibility = Visibility.Hidden
        CanvasFMD.Visibility = Visibility.Visible
        ' New coordinate boxes are created and wired on each opening. cmdClose_Click removes them
        ' from the canvas again.
        txtX = New TextBox : txtY = New TextBox
        txtY.Name = "txtY" : txtX.Name = "txtX"
        txtX.Width = 70 : txtY.Width = 70
        txtX.Visibility = Visibility.Hidden : txtY.Visibility = Visibility.Hidden
        AddHandler txtX.KeyDown, AddressOf txt_KeyDown
        AddHandler txtX.GotFocus, AddressOf txt_GotFocus
        AddHandler txtY.KeyDown, AddressOf txt_KeyDown
        AddHandler txtY.GotFocus, AddressOf txt_GotFocus

        CanvasPP.Children.Add(txtX) : CanvasPP.Children.Add(txtY)

        ' The other drawing modes and the tree are disabled while the panel is open, so selections
        ' cannot change the shape being built.
        cmdShapP.IsEnabled = False
        cmdElementP.IsEnabled = False
        cmdSegment.IsEnabled = False : cmdPoly.IsEnabled = False
        cmd2Point.IsEnabled = False : cmd3Point.IsEnabled = False
        TreeViewStruct.IsEnabled = False

        lblInfoX.Visibility = Visibility.Hidden : lblInfoY.Visibility = Visibility.Hidden
        SelectedModeButtonEffect(Modalità.Nessuna)

    End Sub
    ''' <summary>
    ''' Leaves the drawing panel. It cancels any element in progress, closes the building shape, and
    ''' puts the buttons back as they are before the panel opens.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdClose.Click
        ' Any error from CancelDrawing is ignored, so closing always goes ahead.
        Try
            CancelDrawing()
        Catch ex As Exception

        End Try

        ChiusuraForzataBuildingShape()

        CanvasPP.Children.Remove(txtX) : CanvasPP.Children.Remove(txtY)

        cmdFMD.Visibility = Windows.Visibility.Visible
        CanvasFMD.Visibility = Windows.Visibility.Hidden
        SelectedMode = Modalità.Nessuna
        dopGuide.Content = ""
        lblMode.Content = ""
        CanvasPP.Cursor = System.Windows.Input.Cursors.Arrow
        ' All panel buttons are disabled and then Start Element and Close are enabled again. The
        ' next opening therefore starts in that state unless a shape is selected.
        For Each B As UIElement In CanvasFMD.Children
            If B.GetType.Name = "Button" Then
                DirectCast(B, Button).IsEnabled = False
            End If
        Next
        cmdStartP.IsEnabled = True
        cmdClose.IsEnabled = True

        cmdShapP.IsEnabled = True : cmdElementP.IsEnabled = True
        cmdSegment.IsEnabled = True : cmdPoly.IsEnabled = True
        cmd2Point.IsEnabled = True : cmd3Point.IsEnabled = True
        TreeViewStruct.IsEnabled = True

        ' Clears the highlight effect from every direction button, so no direction appears
        ' selected the next time the panel opens.
        cmdNW2.Effect = Nothing : cmdNW1.Effect = Nothing : cmdNW.Effect = Nothing
        cmdN.Effect = Nothing : cmdNE.Effect = Nothing : cmdNE1.Effect = Nothing : cmdNE2.Effect = Nothing
        cmdW.Effect = Nothing : cmdStartP.Effect = Nothing : cmdE.Effect = Nothing
        cmdSW2.Effect = Nothing : cmdSW1.Effect = Nothing : cmdSW.Effect = Nothing
        cmdS.Effect = Nothing : cmdSE.Effect = Nothing : cmdSE1.Effect = Nothing : cmdSE2.Effect = Nothing


    End Sub


#End Region
End Class
