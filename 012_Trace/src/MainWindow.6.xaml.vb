' Lets the user trace a path on the CanvasPP canvas one piece at a time, and merges traced paths
' that touch. A compass button sets SelectedMode and remembers itself in cmdPressed. It then
' places the txtX/txtY length boxes next to LastPoint. Confirming with the OK button or Enter
' turns the typed lengths into a canvas point and passes it to BuildShapeElement, then refreshes
' the tree with BuildTreeView. A direction button must be clicked before confirming, because
' cmdOKW_Click and cmdCanceW_Click both read cmdPressed. Other handlers close the path back to its
' first node, reverse the selected element, and join shapes whose ends coincide.
Imports System.Data.OleDb
Imports System.Math
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Trace.FunzioniVarie
Imports System.Windows.Input
Imports DelaunayTriangulation
Imports VStudioClass.EnumClass

Partial Public Class MainWindow

    ''' <summary>
    ''' One handler serves all seventeen start and direction buttons. Every button's Effect is
    ''' cleared first, so only the button just pressed keeps the blue glow.
    ''' </summary>
    Private Sub cmdStartP_Click(sender As Object, e As RoutedEventArgs) Handles cmdStartP.Click, cmdE.Click, cmdW.Click, cmdS.Click, cmdN.Click, cmdNW.Click, cmdSW.Click, cmdNE.Click, cmdSE.Click, cmdNW1.Click, cmdNW2.Click, cmdSW1.Click, cmdSW2.Click, cmdNE1.Click, cmdNE2.Click, cmdSE1.Click, cmdSE2.Click
        'Evidenzia button premutto
        cmdNW2.Effect = Nothing : cmdNW1.Effect = Nothing : cmdNW.Effect = Nothing
        cmdN.Effect = Nothing : cmdNE.Effect = Nothing : cmdNE1.Effect = Nothing : cmdNE2.Effect = Nothing
        cmdW.Effect = Nothing : cmdStartP.Effect = Nothing : cmdE.Effect = Nothing
        cmdSW2.Effect = Nothing : cmdSW1.Effect = Nothing : cmdSW.Effect = Nothing
        cmdS.Effect = Nothing : cmdSE.Effect = Nothing : cmdSE1.Effect = Nothing : cmdSE2.Effect = Nothing

        ' A zero ShadowDepth centres the blur on the button instead of offsetting it, so the
        ' shadow reads as a glow around the whole button.
        Dim dropShadowEffect As New System.Windows.Media.Effects.DropShadowEffect()
        dropShadowEffect.BlurRadius = 12 : Dim MyColorConverter As ColorConverter = New ColorConverter()
        dropShadowEffect.Color = MyColorConverter.ConvertFrom("#FF0000FF") : dropShadowEffect.ShadowDepth = 0
        CType(sender, Button).Effect = dropShadowEffect

        ' The pressed button is stored so cmdOKW_Click can later tell, from its Name, which
        ' direction and arc suffix the typed lengths belong to.
        cmdPressed = sender

        'Pannello per immissione coordinate
        lblInfoX.Visibility = Windows.Visibility.Hidden
        lblInfoY.Visibility = Windows.Visibility.Hidden
        ' Pure north/south buttons show only txtY, pure east/west buttons show only txtX, and
        ' diagonal segments and arcs show both boxes.
        Select Case CType(sender, Button).name
            Case "cmdStartP"
                'SET PRIMO PUNTO TRACCIATO
                ChiusuraForzataBuildingShape()
                BuildingShape = New Shape(ProgShape())
                SelectedMode = Modalità.SetPrimoPunto
                lblMode.Content = ""
                dopGuide.Content = Lingua.MLingua(1, "* Click to set first point")
                CanvasPP.Cursor = Cursors.Cross
            Case "cmdN"
                'Segmento verso N
                Canvas.SetLeft(txtY, LastPoint.X - (txtX.Width / 2))
                Canvas.SetTop(txtY, LastPoint.Y - 20 - (txtY.ActualHeight))
                txtY.Visibility = Windows.Visibility.Visible
                txtX.Visibility = Windows.Visibility.Hidden
                txtY.Focus()
                SelectedMode = Modalità.Segmento
            Case "cmdE"
                'Segmento verso E
                Canvas.SetLeft(txtX, LastPoint.X + 20)
                Canvas.SetTop(txtX, LastPoint.Y - (txtX.ActualHeight / 2))
                txtY.Visibility = Windows.Visibility.Hidden
                txtX.Visibility = Windows.Visibility.Visible
                txtX.Focus()
                SelectedMode = Modalità.Segmento
            Case "cmdW"
                'Segmento verso W
                Canvas.SetLeft(txtX, LastPoint.X - 20 - (txtX.ActualWidth))
                Canvas.SetTop(txtX, LastPoint.Y - (txtX.ActualHeight / 2))
                txtY.Visibility = Windows.Visibility.Hidden
                txtX.Visibility = Windows.Visibility.Visible
                txtX.Focus()
                SelectedMode = Modalità.Segmento
            Case "cmdS"
                'Segmento verso S
                Canvas.SetLeft(txtY, LastPoint.X - (txtX.ActualWidth / 2))
                ' A south box sits 20 px below LastPoint, mirroring the north offset without
                ' needing the box height.
                Canvas.SetTop(txtY, LastPoint.Y + 20)
                txtY.Visibility = Windows.Visibility.Visible
                txtX.Visibility = Windows.Visibility.Hidden
                txtY.Focus()
                SelectedMode = Modalità.Segmento
            Case "cmdNW"
                'Segmento verso NW
                Canvas.SetLeft(txtY, LastPoint.X - (txtX.ActualWidth / 2))
                Canvas.SetTop(txtY, LastPoint.Y - 20 - (txtY.ActualHeight))
                Canvas.SetLeft(txtX, LastPoint.X - 20 - (txtX.ActualWidth))
                Canvas.SetTop(txtX, LastPoint.Y - (txtX.ActualHeight / 2))
                txtY.Visibility = Windows.Visibility.Visible
                txtX.Visibility = Windows.Visibility.Visible
                txtY.Focus()
                SelectedMode = Modalità.Segmento
            Case "cmdNW1", "cmdNW2"
                'Arco verso NW
                Canvas.SetLeft(txtY, LastPoint.X - (txtX.ActualWidth / 2))
                Canvas.SetTop(txtY, LastPoint.Y - 20 - (txtY.ActualHeight))
                Canvas.SetLeft(txtX, LastPoint.X - 20 - (txtX.ActualWidth))
                Canvas.SetTop(txtX, LastPoint.Y - (txtX.ActualHeight / 2))
                txtY.Visibility = Windows.Visibility.Visible
                txtX.Visibility = Windows.Visibility.Visible
                txtY.Focus()
                SelectedMode = Modalità.Arco
            Case "cmdSW"
                'Segmento verso SW
                Canvas.SetLeft(txtY, LastPoint.X - (txtX.ActualWidth / 2))
                Canvas.SetTop(txtY, LastPoint.Y + 20)
                Canvas.SetLeft(txtX, LastPoint.X - 20 - (txtX.ActualWidth))
                Canvas.SetTop(txtX, LastPoint.Y - (txtX.ActualHeight / 2))
                txtY.Visibility = Windows.Visibility.Visible
                txtX.Visibility = Windows.Visibility.Visible
                txtY.Focus()
                SelectedMode = Modalità.Segmento
            Case "cmdSW1", "cmdSW2"
                'Arco verso SW
                Canvas.SetLeft(txtY, LastPoint.X - (txtX.ActualWidth / 2))
                Canvas.SetTop(txtY, LastPoint.Y + 20)
                Canvas.SetLeft(txtX, LastPoint.X - 20 - (txtX.ActualWidth))
                Canvas.SetTop(txtX, LastPoint.Y - (txtX.ActualHeight / 2))
                txtY.Visibility = Windows.Visibility.Visible
                txtX.Visibility = Windows.Visibility.Visible
                txtY.Focus()
                SelectedMode = Modalità.Arco
            Case "cmdNE"
                'Segmento verso NE
                Canvas.SetLeft(txtY, LastPoint.X - (txtX.ActualWidth / 2))
                Canvas.SetTop(txtY, LastPoint.Y - 20 - (txtY.ActualHeight))
                Canvas.SetLeft(txtX, LastPoint.X + 20)
                Canvas.SetTop(txtX, LastPoint.Y - (txtX.ActualHeight / 2))
                txtY.Visibility = Windows.Visibility.Visible
                txtX.Visibility = Windows.Visibility.Visible
                txtY.Focus()
                SelectedMode = Modalità.Segmento
            Case "cmdNE1", "cmdNE2"
                'Arco verso NE
                Canvas.SetLeft(txtY, LastPoint.X - (txtX.ActualWidth / 2))
                Canvas.SetTop(txtY, LastPoint.Y - 20 - (txtY.ActualHeight))
                Canvas.SetLeft(txtX, LastPoint.X + 20)
                Canvas.SetTop(txtX, LastPoint.Y - (txtX.ActualHeight / 2))
                txtY.Visibility = Windows.Visibility.Visible
                txtX.Visibility = Windows.Visibility.Visible
                txtY.Focus()
                SelectedMode = Modalità.Arco
            Case "cmdSE"
                'Segmento verso SE
                Canvas.SetLeft(txtY, LastPoint.X - (txtX.ActualWidth / 2))
                Canvas.SetTop(txtY, LastPoint.Y + 20)
                Canvas.SetLeft(txtX, LastPoint.X + 20)
                Canvas.SetTop(txtX, LastPoint.Y - (txtX.ActualHeight / 2))
                txtY.Visibility = Windows.Visibility.Visible
                txtX.Visibility = Windows.Visibility.Visible
                txtY.Focus()
                SelectedMode = Modalità.Segmento
            Case "cmdSE1", "cmdSE2"
                'Arco verso SE
                Canvas.SetLeft(txtY, LastPoint.X - (txtX.ActualWidth / 2))
                Canvas.SetTop(txtY, LastPoint.Y + 20)
                Canvas.SetLeft(txtX, LastPoint.X + 20)
                Canvas.SetTop(txtX, LastPoint.Y - (txtX.ActualHeight / 2))
                txtY.Visibility = Windows.Visibility.Visible
                txtX.Visibility = Windows.Visibility.Visible
                txtY.Focus()
                SelectedMode = Modalità.Arco
        End Select
    End Sub

    ''' <summary>
    ''' Builds the end point of the new piece in canvas coordinates. The sign of each offset comes
    ''' from the button, so the typed values are lengths, not signed coordinates. North subtracts
    ''' from Y because canvas Y grows downward. bst records which boxes the chosen direction uses,
    ''' so only those boxes are validated.
    ''' </summary>
    Private Sub cmdOKW_Click(sender As Object, e As RoutedEventArgs) Handles cmdOKW.Click
        Dim Inizio As New Point
        Dim arcm As Integer = 0
        Dim bst As String = ""
        ' Converting non-numeric text with CType throws, and the Catch then leaves silently with
        ' the boxes still open for correction. An unset cmdPressed also lands here.
        Try
            Select Case cmdPressed.Name
                Case "cmdN"
                    ' Y lengths go through YVideoTop, while the absolute position in
                    ' cmdCloseTrac_Click uses YVideo.
                    Inizio = New Point(LastPoint.X, LastPoint.Y - YVideoTop(CType(txtY.Text, Double), CanvasPP, PageSize.Height))
                    bst += "Y"
                Case "cmdE"
                    Inizio = New Point(LastPoint.X + XVideo(CType(txtX.Text, Double), CanvasPP, PageSize.Width), LastPoint.Y)
                    bst += "X"
                Case "cmdS"
                    Inizio = New Point(LastPoint.X, LastPoint.Y + YVideoTop(CType(txtY.Text, Double), CanvasPP, PageSize.Height))
                    bst += "Y"
                Case "cmdW"
                    Inizio = New Point(LastPoint.X - XVideo(CType(txtX.Text, Double), CanvasPP, PageSize.Width), LastPoint.Y)
                    bst += "X"
                Case "cmdNW", "cmdNW1", "cmdNW2"
                    Inizio = New Point(LastPoint.X - XVideo(CType(txtX.Text, Double), CanvasPP, PageSize.Width), LastPoint.Y - YVideoTop(CType(txtY.Text, Double), CanvasPP, PageSize.Height))
                    bst += "XY"
                Case "cmdNE", "cmdNE1", "cmdNE2"
                    Inizio = New Point(LastPoint.X + XVideo(CType(txtX.Text, Double), CanvasPP, PageSize.Width), LastPoint.Y - YVideoTop(CType(txtY.Text, Double), CanvasPP, PageSize.Height))
                    bst += "XY"
                Case "cmdSW", "cmdSW1", "cmdSW2"
                    Inizio = New Point(LastPoint.X - XVideo(CType(txtX.Text, Double), CanvasPP, PageSize.Width), LastPoint.Y + YVideoTop(CType(txtY.Text, Double), CanvasPP, PageSize.Height))
                    bst += "XY"
                Case "cmdSE", "cmdSE1", "cmdSE2"
                    Inizio = New Point(LastPoint.X + XVideo(CType(txtX.Text, Double), CanvasPP, PageSize.Width), LastPoint.Y + YVideoTop(CType(txtY.Text, Double), CanvasPP, PageSize.Height))
                    bst += "XY"
            End Select

        Catch ex As Exception
            Exit Sub
        End Try
        ' Goes on only if every box named in bst holds a number greater than zero. For example,
        ' cmdNE with txtX "5" and txtY "0" fails on Y, so nothing is built and both boxes stay
        ' visible. OrElse keeps CType from running on non-numeric text.
        If Not ((bst.Contains("X") And (Not IsNumeric(txtX.Text) OrElse CType(txtX.Text, Double) <= 0)) Or (bst.Contains("Y") And (Not IsNumeric(txtY.Text) OrElse CType(txtY.Text, Double) <= 0))) Then
            'Salvataggio direzione arco
            If cmdPressed.Name.EndsWith("2") Then
                arcm = 2
            ElseIf cmdPressed.Name.EndsWith("1") Then
                arcm = 1
            End If
            ' The boxes are hidden only after validation passes, so rejected input stays on
            ' screen.
            txtX.Visibility = Windows.Visibility.Hidden
            txtY.Visibility = Windows.Visibility.Hidden
            ' MarkerEllipse is given a point far outside the visible canvas before the new element
            ' is added.
            MarkerEllipse(New Point(-1000, -1000))
            ' The new element is built first so that BuildTreeView can list it.
            BuildShapeElement(Inizio, CType(arcm, ArcDirection))
            BuildTreeView()
        End If
    End Sub

    ''' <summary>
    ''' Selecting all text on focus makes typing replace the previous length instead of appending to
    ''' it.
    ''' </summary>
    Private Sub txt_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        'Selezione testo al click in una TextBox
        CType(sender, TextBox).SelectAll()
    End Sub

    Private Sub txt_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' cmdOKW_Click never reads its sender or event arguments, so passing Me and Nothing
            ' works the same as a real click.
            cmdOKW_Click(Me, Nothing)
            e.Handled = True
        End If
        ' Tab only toggles between the two length boxes. Marking it handled stops WPF's normal tab
        ' navigation from moving focus to other controls.
        If e.Key = Key.Tab Then
            If CType(sender, TextBox).name = "txtX" Then
                txtY.Focus()
            Else
                txtX.Focus()
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Closes the path with a straight segment back to its very first node. The stored first node
    ''' is converted to canvas position with XVideo/YVideo before being passed as the end point.
    ''' BuildingShape must already hold at least one element with a node, or the indexing throws.
    ''' </summary>
    Private Sub cmdCloseTrac_Click(sender As Object, e As RoutedEventArgs) Handles cmdCloseTrac.Click
        'Chiusura con segmento rettilineo del tracciato in fase di immissione
        Dim ptp As Point = New Point(XVideo(BuildingShape.ShapeElements(0).Nodes(0).X, CanvasPP, PageSize.Width), YVideo(BuildingShape.ShapeElements(0).Nodes(0).Y, CanvasPP, PageSize.Height))
        ' Segmento is forced so the closing piece is straight whichever button was last pressed.
        ' The Dx value passed with it goes with a segment, not an arc.
        SelectedMode = Modalità.Segmento
        BuildShapeElement(ptp, ArcDirection.Dx)
        BuildTreeView()
    End Sub

    ''' <summary>
    ''' Cancel hides both boxes and resets the mode. It expects cmdPressed to have been set by an
    ''' earlier button click, since it clears that button's glow.
    ''' </summary>
    Private Sub cmdCanceW_Click(sender As Object, e As RoutedEventArgs) Handles cmdCanceW.Click
        txtX.Visibility = Windows.Visibility.Hidden
        txtY.Visibility = Windows.Visibility.Hidden
        SelectedMode = Modalità.Nessuna
        cmdPressed.Effect = Nothing
    End Sub

    ''' <summary>
    ''' Reverses the selected element in place. For arcs, Sx/Dx is flipped along with the node
    ''' order, the same pairing UnioneTracciati uses when it reverses elements. The adorner is then
    ''' redrawn on the element's parent shape, found through ParentShapeTag.
    ''' </summary>
    Private Sub cmdSwap_Click(sender As Object, e As RoutedEventArgs) Handles cmdSwap.Click
        'Inverte orientamento elemento di forma corrente
        If SelectedShapeElement Is Nothing Then Exit Sub
        SelectedShapeElement.Nodes.Reverse()
        'Inverte direzione arco
        If SelectedShapeElement.Type = Modalità.Arco Then
            If SelectedShapeElement.ArcMode = ArcDirection.Sx Then
                SelectedShapeElement.ArcMode = ArcDirection.Dx
            Else
                SelectedShapeElement.ArcMode = ArcDirection.Sx
            End If
        End If
        AdornShape(FindShapeByTag(SelectedShapeElement.ParentShapeTag), SelectedShapeElement)
    End Sub

    ''' <summary>
    ''' Repeatedly merges pairs of project shapes whose ends coincide within a tolerance of 3 in
    ''' EquivalentPoint. Each merge moves shp_2's elements into shp_1 and removes shp_2. The scan
    ''' then restarts from the beginning, because removal shifts indices. Every merge lowers the
    ''' shape count by one, so the loop ends after at most Count - 1 merges.
    ''' </summary>
    Private Sub UnioneTracciati()

        Dim ok As Boolean = False
        Dim i As Integer = 0 : Dim j As Integer = 0
        ' An undo step is recorded before any shape is changed, so the merge can be undone as a
        ' whole.
        AddUndo(False)
        DeselectAll()

        ' ok stays True only when a full pass over all pairs finds nothing to join, which ends the
        ' While loop.
        While Not ok
            ok = True
            For i = 0 To Prj.Shapes.Count - 1
                Dim shp_1 As Shape = Prj.Shapes.Item(i)
                For j = i + 1 To Prj.Shapes.Count - 1
                    Dim shp_2 As Shape = Prj.Shapes.Item(j)
                    'Caso 1: stesso punto iniziale
                    If EquivalentPoint(shp_1.ShapeElements(0).Nodes(0), shp_2.ShapeElements(0).Nodes(0), 3) Then
                        'Elementi shp_2 con orientamento opposto
                        For Each se As ShapeElement In shp_2.ShapeElements
                            ' Each element's nodes are reversed and arc sides flipped, as in
                            ' cmdSwap_Click, so every piece runs the other way.
                            se.Nodes.Reverse()
                            'Inversione direzione dell'arco
                            If se.Type = Modalità.Arco Then
                                If se.ArcMode = ArcDirection.Sx Then
                                    se.ArcMode = ArcDirection.Dx
                                Else
                                    se.ArcMode = ArcDirection.Sx
                                End If
                            End If
                            ' Moved elements must point at their new owner, or a lookup by
                            ' ParentShapeTag would find the removed shape.
                            se.ParentShapeTag = shp_1.Tag
                        Next
                        ' Reversing the element list as well as each element's nodes is needed.
                        ' Without it, the element that touched A would come first instead of last.
                        shp_2.ShapeElements.Reverse()
                        'Inserisco shp_2 in shp_1
                        shp_1.ShapeElements.InsertRange(0, shp_2.ShapeElements)
                        'Ricalcolo il tag
                        For k As Integer = 0 To shp_1.ShapeElements.Count - 1
                            ' Tags are renumbered from position 1 because insertion shifts every
                            ' index. For example, a type-2 element first in shape tag "SH_7"
                            ' becomes "SHE_7_02_0001". Replace changes every "SH_" in the shape
                            ' tag.
                            shp_1.ShapeElements(k).Tag = shp_1.Tag.Replace("SH_", "SHE_") + "_" + Format(CType(shp_1.ShapeElements(k).Type, Integer), "00") + "_" + Format(k + 1, "0000")
                        Next
                        Prj.Shapes.Remove(shp_2)
                        ok = False
                        ' After Remove, the indices of shp_2 and later shapes are stale, so the
                        ' inner loop stops here and the outer loop stops at the check below.
                        Exit For
                        'Caso 2: punto iniziale di shp_1 coincidente con punto finale di shp_2
                    ElseIf EquivalentPoint(shp_1.ShapeElements(0).Nodes(0), shp_2.ShapeElements(shp_2.ShapeElements.Count - 1).Nodes(shp_2.ShapeElements(shp_2.ShapeElements.Count - 1).Nodes.Count - 1), 3) Then
                        For Each se As ShapeElement In shp_2.ShapeElements
                            se.ParentShapeTag = shp_1.Tag
                        Next
                        'Inserisco shp_2 in shp_1
                        shp_1.ShapeElements.InsertRange(0, shp_2.ShapeElements)
                        'Ricalcolo il tag
                        For k As Integer = 0 To shp_1.ShapeElements.Count - 1
                            shp_1.ShapeElements(k).Tag = shp_1.Tag.Replace("SH_", "SHE_") + "_" + Format(CType(shp_1.ShapeElements(k).Type, Integer), "00") + "_" + Format(k + 1, "0000")
                        Next
                        Prj.Shapes.Remove(shp_2)
                        ok = False
                        Exit For
                        'Caso 3: punto finale di shp_1 coincidente con punto iniziale di shp_2
                    ElseIf EquivalentPoint(shp_1.ShapeElements(shp_1.ShapeElements.Count - 1).Nodes(shp_1.ShapeElements(shp_1.ShapeElements.Count - 1).Nodes.Count - 1), shp_2.ShapeElements(0).Nodes(0), 3) Then
                        For Each se As ShapeElement In shp_2.ShapeElements
                            se.ParentShapeTag = shp_1.Tag
                        Next
                        'Inserisco shp_2 in shp_1
                        shp_1.ShapeElements.InsertRange(shp_1.ShapeElements.Count, shp_2.ShapeElements)
                        'Ricalcolo il tag
                        For k As Integer = 0 To shp_1.ShapeElements.Count - 1
                            shp_1.ShapeElements(k).Tag = shp_1.Tag.Replace("SH_", "SHE_") + "_" + Format(CType(shp_1.ShapeElements(k).Type, Integer), "00") + "_" + Format(k + 1, "0000")
                        Next
                        Prj.Shapes.Remove(shp_2)
                        ok = False
                        Exit For
                        'Caso 4: stesso punto finale
                    ElseIf EquivalentPoint(shp_1.ShapeElements(shp_1.ShapeElements.Count - 1).Nodes(shp_1.ShapeElements(shp_1.ShapeElements.Count - 1).Nodes.Count - 1), shp_2.ShapeElements(shp_2.ShapeElements.Count - 1).Nodes(shp_2.ShapeElements(shp_2.ShapeElements.Count - 1).Nodes.Count - 1), 3) Then
                        'Elementi shp_2 con orientamento opposto
                        For Each se As ShapeElement In shp_2.ShapeElements
                            se.Nodes.Reverse()
                            'Inversione direzione dell'arco
                            If se.Type = Modalità.Arco Then
                                If se.ArcMode = ArcDirection.Sx Then
                                    se.ArcMode = ArcDirection.Dx
                                Else
                                    se.ArcMode = ArcDirection.Sx
                                End If
                            End If
                            se.ParentShapeTag = shp_1.Tag
                        Next
                        shp_2.ShapeElements.Reverse()
                        'Inserisco shp_2 in shp_1
                        shp_1.ShapeElements.InsertRange(shp_1.ShapeElements.Count, shp_2.ShapeElements)
                        'Ricalcolo il tag
                        For k As Integer = 0 To shp_1.ShapeElements.Count - 1
                            shp_1.ShapeElements(k).Tag = shp_1.Tag.Replace("SH_", "SHE_") + "_" + Format(CType(shp_1.ShapeElements(k).Type, Integer), "00") + "_" + Format(k + 1, "0000")
                        Next
                        Prj.Shapes.Remove(shp_2)
                        ok = False
                        Exit For
                    End If
                Next
                ' Breaks out of the outer loop too, so the While loop starts a fresh pass over the
                ' changed list.
                If Not ok Then Exit For
            Next

        End While
        ' The whole project is redrawn and the tree rebuilt once, after all merges are done.
        DrawProject()
        BuildTreeView()

    End Sub

    ''' <summary>
    ''' The button only delegates, so the merge logic can also be run without a click.
    ''' </summary>
    Private Sub cmdUnione_Click(sender As Object, e As RoutedEventArgs) Handles cmdUnione.Click
        UnioneTracciati()
    End Sub
End Class
