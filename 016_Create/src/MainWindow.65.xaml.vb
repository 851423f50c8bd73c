' Imports DXF drawings into the cutting panel, checks pass elements against the sheet edges,
' redraws the canvas and handles the spacing toolbar. LoadDXF clears the panel and sizes it to the
' drawing bounds plus borders. It turns each importable entity into a one-figure PathGeometry
' wrapped in a PassElement, draws it on CanvasPP and selects it. The spacing handlers act on
' selectedElements: each records an undo step first, keeps UNDO False while SpaziaFigure or
' SpaziaFigure20 moves the figures, then calls AutoSize. cboSpacingMode drives both the spacing
' handlers and the adorner colouring through AsSpacingReference.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports _0_WPFLibrary
Imports System.Windows.Threading
Imports System.Windows.Documents
Imports VStudioClass
Imports System.Globalization.CultureInfo
Imports System.Linq
Imports Create.uctls
Imports Create.UndoRedoEngine
Imports System.Windows.Shapes
Imports Create.adorners
Imports System.Windows.Xps.Packaging
Imports HA
Imports System.Printing
Imports System.Windows.Xps

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "IMPORTAZIONE VETTORIALE"

    ''' <summary>
    ''' Replaces the whole panel content with the entities of the given DXF file; every coordinate
    ''' is passed through ConvertUM from the file's unit and shifted by the border corrections
    ''' below.
    ''' </summary>
    Private Sub LoadDXF(ByVal nomefile As String)
        Dim myNewDxf As New DXFDocument(nomefile)
        DeselectAll()
        MyPassP.PassElements.Clear()
        CanvasPP.Children.Clear()
        Dim NewFigure As PathFigure
        Dim sb As LineSegment
        Dim am As PathGeometry
        Dim divisore As Double
        Dim divisoreLw As Double
        Dim Gruppo As New List(Of PathGeometry)
        Dim P As PassElement
        Dim strarr As _0_WPFLibrary.V000
        Dim layers As New List(Of Short)
        Dim cuttypes As New List(Of EnumClass.TypeOfCut)
        Dim tools As New List(Of String)
        ' Every imported figure goes on the layer returned by GetMaxLayer, read once before the
        ' loop.
        Dim CurrentLayer As Integer = GetMaxLayer()
        Dim ent As DXFEntitie
        '  Ridimensionamento pannello---------------------------------
        MyPassP.Width = ConvertUM(myNewDxf.Um, myNewDxf.Bounds.Width) + VSettings.LeftBorder + VSettings.RightBorder
        MyPassP.Height = ConvertUM(myNewDxf.Um, myNewDxf.Bounds.Height) + VSettings.TopBorder + VSettings.BottomBorder
        ' Shifts X so the drawing's left bound lands on LeftBorder: with Bounds.Left 20 and
        ' LeftBorder 10 the correction is -10, so a point at 20 is placed at 10.
        Dim leftcorrection As Double = VSettings.LeftBorder - ConvertUM(myNewDxf.Um, myNewDxf.Bounds.Left)
        ' The Y shift is BottomBorder minus the converted top bound and is added to every Y in the
        ' same way.
        Dim topcorrection As Double = VSettings.BottomBorder - ConvertUM(myNewDxf.Um, myNewDxf.Bounds.Top)
        updMatH.Text = Format(MyPassP.Height, VSettings.FormatString)
        updMatW.Text = Format(MyPassP.Width, VSettings.FormatString)
        ' The canvas is resized and the dispatcher pumped before any figure is drawn, so drawing
        ' uses the new panel size.
        Me.CalcolaCanvasSize()
        DoEvents(Me.Dispatcher)
        For i As Integer = 0 To myNewDxf.Entities.Count - 1
            ent = myNewDxf.Entities(i)
            ' An entity whose layer is not in the layer list is imported; only a found layer with
            ' ToImport False excludes it.
            Dim cl As DXFLayer = myNewDxf.Layers.Find(Function(o) o.LayerName = ent.Layer)
            Dim toimport As Boolean = True
            If Not cl Is Nothing Then toimport = cl.ToImport
            If toimport Then
                '  Aggiunta alla canvas------------------------------------
                Select Case ent.EntitieType
                    ' Arcs arrive from DXFDocument as point lists and become an open chain of
                    ' straight segments.
                    Case "ARC"
                        NewFigure = New PathFigure
                        NewFigure.IsClosed = False
                        NewFigure.StartPoint = New Point(ConvertUM(myNewDxf.Um, ent.Arc.Points(0).X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.Arc.Points(0).Y) + topcorrection)
                        For l As Integer = 1 To ent.Arc.Points.Count - 1
                            sb = New LineSegment(New Point(ConvertUM(myNewDxf.Um, ent.Arc.Points(l).X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.Arc.Points(l).Y) + topcorrection), True)
                            NewFigure.Segments.Add(CType(sb, PathSegment))
                        Next
                    Case "LINE"
                        NewFigure = New PathFigure
                        NewFigure.IsClosed = False
                        NewFigure.StartPoint = New Point(ConvertUM(myNewDxf.Um, ent.Line.StartPoint.X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.Line.StartPoint.Y) + topcorrection)
                        sb = New LineSegment(New Point(ConvertUM(myNewDxf.Um, ent.Line.EndPoint.X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.Line.EndPoint.Y) + topcorrection), True)
                        NewFigure.Segments.Add(CType(sb, PathSegment))
                        ' Fusione polilinee convertite in polilineee nel DXF originario
                    Case "POLYLINE"
                        NewFigure = New PathFigure
                        NewFigure.IsClosed = False
                        NewFigure.StartPoint = New Point(ConvertUM(myNewDxf.Um, ent.PolyLine.Vertex(0).X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.PolyLine.Vertex(0).Y) + topcorrection)
                        divisore = 0
                        For l As Integer = 1 To ent.PolyLine.Vertex.Count - 1
                            Dim di As Double = Distanza(ent.PolyLine.Vertex(l), ent.PolyLine.Vertex(l - 1))
                            ' Short steps are dropped to thin dense polylines: a vertex is kept if
                            ' its step exceeds 0.1 mm, if the skipped length so far exceeds 0.5
                            ' mm, or if the polyline has only two vertices. With steps of 0.05 mm,
                            ' eleven vertices are skipped (running total 0.55) and the twelfth is
                            ' kept, resetting the total.
                            If di > ConvertUM("mm", 0.1) Or divisore > ConvertUM("mm", 0.5) Or ent.PolyLine.Vertex.Count = 2 Then
                                divisore = 0
                                sb = New LineSegment(New Point(ConvertUM(myNewDxf.Um, ent.PolyLine.Vertex(l).X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.PolyLine.Vertex(l).Y) + topcorrection), True)
                                NewFigure.Segments.Add(CType(sb, PathSegment))
                            Else
                                divisore += di
                            End If
                        Next
                        ' The thinned figure is handed to EliminaPuntiIntermediLineeOrtogonali and
                        ' replaced by its result.
                        NewFigure = EliminaPuntiIntermediLineeOrtogonali(NewFigure)
                    Case "LWPOLYLINE"
                        NewFigure = New PathFigure
                        NewFigure.IsClosed = False
                        NewFigure.StartPoint = New Point(ConvertUM(myNewDxf.Um, ent.LwPolyLine.Vertex(0).X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.LwPolyLine.Vertex(0).Y) + topcorrection)
                        ' Uses the same thinning rule as POLYLINE, with its own running total.
                        divisoreLw = 0
                        For l As Integer = 1 To ent.LwPolyLine.Vertex.Count - 1
                            Dim di As Double = Distanza(ent.LwPolyLine.Vertex(l), ent.LwPolyLine.Vertex(l - 1))
                            If di > ConvertUM("mm", 0.1) Or divisoreLw > ConvertUM("mm", 0.5) Or ent.LwPolyLine.Vertex.Count = 2 Then
                                divisoreLw = 0
                                sb = New LineSegment(New Point(ConvertUM(myNewDxf.Um, ent.LwPolyLine.Vertex(l).X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.LwPolyLine.Vertex(l).Y) + topcorrection), True)
                                NewFigure.Segments.Add(CType(sb, PathSegment))
                            Else
                                divisoreLw += di
                            End If
                        Next
                        NewFigure = EliminaPuntiIntermediLineeOrtogonali(NewFigure)
                    ' Circles and ellipses are also point lists but produce closed figures.
                    Case "CIRCLE"
                        NewFigure = New PathFigure
                        NewFigure.IsClosed = True
                        NewFigure.StartPoint = New Point(ConvertUM(myNewDxf.Um, ent.Circle.Points(0).X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.Circle.Points(0).Y) + topcorrection)
                        For l As Integer = 1 To ent.Circle.Points.Count - 1
                            sb = New LineSegment(New Point(ConvertUM(myNewDxf.Um, ent.Circle.Points(l).X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.Circle.Points(l).Y) + topcorrection), True)
                            NewFigure.Segments.Add(CType(sb, PathSegment))
                        Next

                    Case "ELLIPSE"
                        NewFigure = New PathFigure
                        NewFigure.IsClosed = True
                        NewFigure.StartPoint = New Point(ConvertUM(myNewDxf.Um, ent.Ellipse.Points(0).X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.Ellipse.Points(0).Y) + topcorrection)
                        For l As Integer = 1 To ent.Ellipse.Points.Count - 1
                            sb = New LineSegment(New Point(ConvertUM(myNewDxf.Um, ent.Ellipse.Points(l).X) + leftcorrection, ConvertUM(myNewDxf.Um, ent.Ellipse.Points(l).Y) + topcorrection), True)
                            NewFigure.Segments.Add(CType(sb, PathSegment))
                        Next
                End Select
                ' A figure is kept only if it has at least two segments, or a single segment
                ' longer than 0.01 mm; degenerate zero-length entities add no pass element.
                If ((NewFigure.Segments.Count > 1 OrElse (NewFigure.Segments.Count > 0 AndAlso Distanza(NewFigure.StartPoint, CType(NewFigure.Segments(0), LineSegment).Point) > ConvertUM("mm", 0.01)))) Then
                    am = New PathGeometry()
                    am.Figures.Add(NewFigure)
                    Gruppo = New List(Of PathGeometry)
                    Gruppo.Add(am)
                    strarr = New V000(Gruppo)
                    layers = New List(Of Short) From {CShort(CurrentLayer)}
                    ' A missing colour defaults to black and is then normalised through Hex2RGB,
                    ' so the colour lookup below always gets a parsed colour.
                    If ent.Color = "" Then ent.Color = "#000000"
                    ent.Color = Hex2RGB(ent.Color).ToString
                    ' The entity colour selects the cut type; the tool is that cut type's default.
                    Dim matchingtype As EnumClass.TypeOfCut = ConvertColorCodeInTypeOfCut(Hex2RGB(ent.Color))
                    If matchingtype = TypeOfCut.NONE Then
                        ' A colour with no matching cut type ends the whole import at this entity:
                        ' later entities are not read and AggiornaInterfaccia is not called.
                        Exit Sub
                    Else
                        MyPassP.isBox = True
                        cuttypes = New List(Of EnumClass.TypeOfCut) From {matchingtype}
                        tools = New List(Of String) From {GetToolDefaultPerTipoTaglio(matchingtype)}
                    End If
                    ' Each pass element holds exactly one geometry, one layer, one cut type and
                    ' one tool.
                    P = New PassElement(strarr, layers, cuttypes, tools)
                    P.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(P)
                    ' Selects the last canvas child, expecting it to be the visual Draw has just
                    ' added.
                    Me.SelectUIElement(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), False)
                    ' Pumps the dispatcher after each figure so the canvas shows figures as they
                    ' are added.
                    DoEvents(Me.Dispatcher)
                End If
            End If
        Next
        ' Refreshes the interface once the loop over all entities has finished.
        AggiornaInterfaccia()
    End Sub

#End Region
    ''' <summary>
    ''' Returns the pass elements whose bottomBoundsreal leaves the 0..Width by 0..Height sheet on
    ''' any side: on a 1000 wide panel, an element whose Right is 1002 is listed.
    ''' </summary>
    Private Function CheckOutSheet() As List(Of PassElement)
        Dim outsideSheetPel As New List(Of PassElement)
        For i As Integer = 0 To MyPassP.PassElements.Count - 1
            If MyPassP.PassElements.Item(i).bottomBoundsreal.Left < 0 Or MyPassP.PassElements.Item(i).bottomBoundsreal.Right > MyPassP.Width Or MyPassP.PassElements.Item(i).bottomBoundsreal.Top < 0 Or MyPassP.PassElements.Item(i).bottomBoundsreal.Bottom > MyPassP.Height Then outsideSheetPel.Add(MyPassP.PassElements.Item(i))
        Next
        Return outsideSheetPel
    End Function

    ''' <summary>
    ''' Ridisegna tutti gli elementi della canvas
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RedrawPass()
        ' Images are collected first and removed afterwards, because removing them from Children
        ' while iterating over it would break the For Each.
        Dim images As New List(Of Image) ' Lista di appoggi per cancellazione di tutte le immagini png che diventa comodo tenere staccate dalla lista degli elementi di passata
        For Each ui As UIElement In CanvasPP.Children
            If TypeOf ui Is Image Then images.Add(ui)
        Next
        For Each im As Image In images
            CanvasPP.Children.Remove(im)
        Next
        ' Only the images are removed; each pass element then redraws itself with the last Draw
        ' argument False, whereas LoadDXF passes True.
        For Each pel As PassElement In MyPassP.PassElements
            pel.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, False)
        Next
        AggiornaInterfaccia()
        AggiornaStatusBar()
    End Sub

    ''' <summary>
    ''' True only when the element carries the spacing-reference flag and a justaposition mode
    ''' (index above 0) is chosen; in mode 0 no element counts as a reference.
    ''' </summary>
    Private Function AsSpacingReference(ByVal ui As UIElement) As Boolean
        If DrawingGroupExtendedProperty.GetAsSpacingReference(ui) And cboSpacingMode.SelectedIndex > 0 Then Return True Else Return False
    End Function

    Private Sub cboSpacingMode_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboSpacingMode.SelectionChanged
        ' Adorners are recoloured on every mode change, because AsSpacingReference depends on the
        ' selected index.
        RefreshResizingAdorner()
        If cboSpacingMode.SelectedIndex = 0 Then
            ' The spacing value box only matters for modes 1 and 2, so it is disabled in mode 0.
            updSpacing.IsEnabled = False
        Else
            updSpacing.IsEnabled = True
        End If
        ' The tooltip is read late-bound from the selected item's tooltip member.
        cboSpacingMode.ToolTip = cboSpacingMode.SelectedItem.tooltip
    End Sub

    ''' <summary>
    ''' Horizontal spacing: mode 0 spreads the selection evenly, and modes 1 and 2 call
    ''' SpaziaFigure20 with the typed spacing. Every branch needs at least two selected elements.
    ''' </summary>
    Private Sub cmdHSpacing_Click(sender As Object, e As RoutedEventArgs) Handles cmdHSpacing.Click
        Select Case cboSpacingMode.SelectedIndex
            Case 0
                If selectedElements.Count > 1 Then
                    Dim totlength As Double
                    Dim totalwidth As Double
                    Dim newinterval As Double
                    ' The undo step is recorded before anything moves, and UNDO stays False while
                    ' the figures move.
                    addStepToUndoRedoList(True)
                    UNDO = False
                    If VSettings.ReferencedLayer = "Top" Then
                        ' Top reference: the span is the multi-selection width and each element's
                        ' width is its drawing bounds minus PEN_SIZE, converted to real units by
                        ' XReal.
                        totlength = MultiSelectBoundReal(False).Width
                        For Each ui As UIElement In selectedElements
                            totalwidth += Format(XReal(DrGr(ui).Bounds.Width - PEN_SIZE, CanvasPP, MyPassP.Width), VSettings.FormatString)
                        Next
                        ' Gap = (span - sum of widths) / (count - 1): three elements spanning 100
                        ' with widths of 20 each give (100 - 60) / 2 = 20. Format rounds to
                        ' FormatString and the string is converted back to Double.
                        newinterval = Format((totlength - totalwidth) / (selectedElements.Count - 1), VSettings.FormatString)
                    Else
                        ' Any other reference uses the bottom bounds of the pass elements inside
                        ' each selected element.
                        totlength = MultiSelectBottomBoundReal(False).Width
                        For Each ui As UIElement In selectedElements
                            Dim bottomBounds As Rect = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(ui))
                            totalwidth += Format(bottomBounds.Width, VSettings.FormatString)
                        Next
                        newinterval = Format((totlength - totalwidth) / (selectedElements.Count - 1), VSettings.FormatString)
                    End If
                    ' The gap goes in the horizontal argument; -1 is passed for the vertical one.
                    SpaziaFigure(newinterval, -1)
                    AutoSize(False)
                    UNDO = True
                End If
            Case 1
                'Giustapposizione Orizzontale
                If selectedElements.Count > 1 Then
                    addStepToUndoRedoList(True)
                    UNDO = False
                    ' A non-numeric spacing text becomes -1. The horizontal button passes the
                    ' typed value as the first SpaziaFigure20 argument, and the last argument is 0
                    ' here, 1 in mode 2.
                    Dim myown As Double = IIf(IsNumeric(updSpacing.Text), updSpacing.Text, -1)
                    Dim otherones As Double = -1
                    SpaziaFigure20(myown, otherones, 0)
                    AutoSize(False)
                    UNDO = True
                End If
            Case 2
                'Giustapposizione Verticale
                If selectedElements.Count > 1 Then
                    addStepToUndoRedoList(True)
                    UNDO = False
                    Dim myown As Double = IIf(IsNumeric(updSpacing.Text), updSpacing.Text, -1)
                    Dim otherones As Double = -1
                    SpaziaFigure20(myown, otherones, 1)
                    AutoSize(False)
                    UNDO = True
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Vertical counterpart of cmdHSpacing_Click: same modes, with heights instead of widths and
    ''' the spacing passed in the other argument position.
    ''' </summary>
    Private Sub cmdVSpacing_Click(sender As Object, e As RoutedEventArgs) Handles cmdVSpacing.Click

        Select Case cboSpacingMode.SelectedIndex
            Case 0
                If selectedElements.Count > 1 Then
                    Dim totlength As Double
                    Dim totalwidth As Double
                    Dim newinterval As Double
                    addStepToUndoRedoList(True)
                    UNDO = False
                    If VSettings.ReferencedLayer = "Top" Then
                        'Distribuzione Verticale Basata su estremo superiore
                        totlength = MultiSelectBoundReal(False).Height
                        For Each ui As UIElement In selectedElements
                            ' Each element's height comes from its drawing bounds minus PEN_SIZE,
                            ' converted by YRealTop.
                            totalwidth += Format(YRealTop(DrGr(ui).Bounds.Height - PEN_SIZE, CanvasPP, MyPassP.Height), VSettings.FormatString)
                        Next
                        newinterval = Format((totlength - totalwidth) / (selectedElements.Count - 1), VSettings.FormatString)
                    Else
                        'Distribuzione verticale Basata su estermi inferiori
                        totlength = MultiSelectBottomBoundReal(False).Height
                        For Each ui As UIElement In selectedElements
                            Dim bottomBounds As Rect = MultiSelectBottomBoundRealFromList(GetListPassElementInUiElement(ui))
                            totalwidth += Format(bottomBounds.Height, VSettings.FormatString)
                        Next
                        newinterval = Format((totlength - totalwidth) / (selectedElements.Count - 1), VSettings.FormatString)
                    End If
                    ' The vertical gap goes in the second argument and -1 in the first; (span -
                    ' sum of heights) / (count - 1) works the same way as for widths.
                    SpaziaFigure(-1, newinterval)
                    AutoSize(False)
                    UNDO = True
                End If

            Case 1
                'Giustapposizione Orizzontale
                If selectedElements.Count > 1 Then
                    addStepToUndoRedoList(True)
                    UNDO = False
                    Dim myown As Double = -1
                    ' Unlike the horizontal button, the typed spacing goes in the second
                    ' SpaziaFigure20 argument and -1 in the first.
                    Dim otherones As Double = IIf(IsNumeric(updSpacing.Text), updSpacing.Text, -1)
                    SpaziaFigure20(myown, otherones, 0)
                    AutoSize(False)
                    UNDO = True
                End If
            Case 2
                'Giustapposizione Verticale
                If selectedElements.Count > 1 Then
                    addStepToUndoRedoList(True)
                    UNDO = False
                    Dim myown As Double = -1
                    Dim otherones As Double = IIf(IsNumeric(updSpacing.Text), updSpacing.Text, -1)
                    SpaziaFigure20(myown, otherones, 1)
                    AutoSize(False)
                    UNDO = True
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Recolours the ResizingAdorner of each selected element according to whether it is currently
    ''' a spacing reference; an element with no adorners is skipped.
    ''' </summary>
    Private Sub RefreshResizingAdorner()
        For Each ui As UIElement In selectedElements
            Dim adorners As Adorner() = alayer.GetAdorners(ui)
            If adorners IsNot Nothing Then
                For Each adorner As Adorner In adorners
                    If TypeOf (adorner) Is ResizingAdorner Then CType(adorner, ResizingAdorner).ReColor(AsSpacingReference(ui))
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every branch returns the same ObjTemplate instance typed as Object, so the casts do not
    ''' change what the caller receives.
    ''' </summary>
    Private Function pelObjTemplate(ByVal pel As PassElement) As Object
        If TypeOf (pel.ObjTemplate) Is C000 Then

            Return CType(pel.ObjTemplate, C000)
        ElseIf TypeOf (pel.ObjTemplate) Is P014 Then
            Return CType(pel.ObjTemplate, P014)
        ElseIf TypeOf (pel.ObjTemplate) Is P015 Then
            Return CType(pel.ObjTemplate, P015)
        Else
            Return pel.ObjTemplate
        End If
    End Function
    ''' <summary>
    ''' True when the template is a C000, P014 or P015, the same three types checked in
    ''' pelObjTemplate.
    ''' </summary>
    Private Function isCornerLike(ByVal pel As PassElement) As Boolean
        If TypeOf (pel.ObjTemplate) Is C000 Or TypeOf (pel.ObjTemplate) Is P014 Or TypeOf (pel.ObjTemplate) Is P015 Then Return True Else Return False
    End Function
End Class
