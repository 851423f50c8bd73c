' Builds groups of cut lines and shapes on the mat canvas, recomputes position fields when the
' user types a distance from the top or right edge, splits a shaped element into one element per
' figure, rotates the whole mat, and fills template parameters with values that center an opening.
' Each wizard starts by deselecting everything, then draws each new PassElement on CanvasPP and
' adds it to MyPassP.PassElements. It then selects the canvas child just added, so the final
' cmdGroup_Click groups exactly the new elements. The U and R handlers turn edge distances into Y
' and X values and apply them through updPosY_ButtonClick.
Imports System.Windows.Markup
Imports VB = Microsoft.VisualBasic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Printing
Imports System.Drawing.Printing
Imports System.Threading.Thread
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports System.Windows.Documents
Imports System.Windows.Threading
Imports System.Windows.Markup.XamlReader
Imports Shapes = System.Windows.Shapes
Imports Microsoft.Win32.Registry

Partial Public Class MainWindow
    Inherits Window

#Region "WIZARDS"

    ''' <summary>
    ''' Draws horizontal strip cuts spanning Ws plus a margin on each side, then a left and a right
    ''' vertical line framing them, and groups everything. When AlternateTool is set, odd and even
    ''' lines use ToolCode1 and ToolCode and are spaced apart by extra offsets; otherwise all lines
    ''' use ToolCode at a plain pitch of Hs.
    ''' </summary>
    Private Sub BuildStripsWizard(Ws As Double, Hs As Double, N As Integer, ToolCode As String, ToolCode1 As String, AlternateTool As Boolean, Tickness As Double, Rovescio As Boolean, Hmat As Double, TopB As Double, BottomB As Double)
        Dim TmpPS As New PathFigure()
        Dim TmpLS As LineSegment

        Dim margine As Double

        ' The 6 mm margin is converted to the current unit and is added on both sides horizontally
        ' and at the start vertically.
        margine = FunzioniGeneriche.ConvertUM("mm", 6)


        Dim MyTool As Tools = FunzioniGeneriche.GetToolByCode(ToolCode)
        Dim MyTool1 As Tools = FunzioniGeneriche.GetToolByCode(ToolCode1)

        Dim TranchéH As Double = 0
        Dim TranchéW As Double = 0
        Dim StartY As Double

        ' Base for the numbering of the horizontal lines; read before any new element is added, so
        ' every strip is numbered after the existing cuts.
        Dim cutIndex As Integer = Me.GetMaxCutIndex()

        ' Clears the selection so that only the elements created below are selected when
        ' cmdGroup_Click runs.
        DeselectAll()

#Region "STESSO UTENSILE"
        Dim startx As Double
        ' Centers the strip width, Ws plus two margins, inside the mat width.
        startx = (VariabiliGlobali.MyPassP.Width - Ws - 2 * margine) / 2

        Dim PathgeoC As PathGeometry
        Dim PageListDrawObjC As New List(Of PathGeometry)

        Dim geo1C As _0_WPFLibrary.V000
        Dim LayersC As New List(Of Short)
        Dim UtCutTypeC As New List(Of EnumClass.TypeOfCut)
        Dim UtCodeC As New List(Of String)
        Dim PelC As PassElement

        Dim maxlayer As Integer = FunzioniGeneriche.GetMaxLayer()
        Dim TranchéYT As Double
        Dim TranchéYTRes As Double
        Dim Stripé As Double
        Dim CodeTool As String

#End Region

        ' TranchéH is a fixed 0.5 mm shift added before each even line after the first. TranchéW
        ' is an extra gap added before each odd line; it stays 0 unless Rovescio is set.
        If AlternateTool Then
            TranchéH = FunzioniGeneriche.ConvertUM("mm", 0.5)
            If Rovescio Then
                ' The gap is the thickness scaled by KResizingDiritto/10 and divided by the
                ' tangent of the tool's cutting angle, which is converted from degrees to radians.
                TranchéW = Tickness * (MyTool1.KResizingDiritto / 10) / Math.Tan(MyTool1.CuttingAngle * Math.PI / 180)
            End If
            ' Starts at minus TranchéH so that the first even line (i = 0) adds it back and sits
            ' at offset 0.
            TranchéYT = -TranchéH
            If N = 0 Then
                ' With no count given, N is the usable height divided by one full period, floored
                ' by Int. Example: Hmat 500, TopB 50, BottomB 50 and 2*margine 12 leave 388; with
                ' Hs 100 and no offsets, N = Int(3.88) = 3, so four lines are drawn.
                N = Int(((Hmat - TopB - BottomB) - (2 * margine)) / (TranchéH + TranchéW + Hs))
                StartY = BottomB
            Else
                ' When a count is given, the block of N pitches plus two margins is centered
                ' vertically on the mat.
                StartY = (VariabiliGlobali.MyPassP.Height - N * Hs - 2 * margine) / 2
            End If
            ' Runs from 0 to N inclusive, so N+1 lines are drawn.
            For i As Integer = 0 To N
                ' The Integer result of i Mod 2 is used as a Boolean, so odd i takes this branch.
                ' Trace: i=0 at offset 0, i=1 at Hs+W, i=2 at 2Hs+H+W, i=3 at 3Hs+H+2W, where H is
                ' TranchéH and W is TranchéW.
                If i Mod 2 Then
                    TranchéYTRes = TranchéYTRes + TranchéW
                    TmpPS = New PathFigure()
                    TmpPS.IsClosed = False
                    ' Both branches draw from the right end to the left end.
                    TmpPS.StartPoint = New Point(startx + Ws + 2 * margine, StartY + margine + i * Hs + TranchéYT + TranchéYTRes)
                    TmpLS = New LineSegment(New Point(startx, StartY + margine + i * Hs + TranchéYT + TranchéYTRes), True)
                    TmpPS.Segments.Add(TmpLS)
                    CodeTool = ToolCode1
                Else
                    TranchéYT = TranchéYT + TranchéH
                    TmpPS = New PathFigure()
                    TmpPS.IsClosed = False
                    TmpPS.StartPoint = New Point(startx + Ws + 2 * margine, StartY + margine + i * Hs + TranchéYT + TranchéYTRes)
                    TmpLS = New LineSegment(New Point(startx, StartY + margine + i * Hs + TranchéYT + TranchéYTRes), 1)
                    TmpPS.Segments.Add(TmpLS)
                    CodeTool = ToolCode
                End If

                PathgeoC = New PathGeometry()
                PathgeoC.Figures.Add(TmpPS)
                PageListDrawObjC = New List(Of PathGeometry)
                PageListDrawObjC.Add(PathgeoC)
                geo1C = New _0_WPFLibrary.V000(PageListDrawObjC)
                LayersC = New List(Of Short)
                LayersC.Add(maxlayer)
                UtCutTypeC = New List(Of EnumClass.TypeOfCut)
                UtCodeC = New List(Of String)
                UtCodeC.Add(CodeTool)
                UtCutTypeC.Add(TypeOfCut.SimpleCut)
                PelC = New PassElement(geo1C, LayersC, UtCutTypeC, UtCodeC)
                PelC.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                ' CUTINDEX is the same variable as cutIndex, because names are case-insensitive.
                ' Odd lines get 1000 added, so every ToolCode1 line numbers above the ToolCode
                ' lines of the same run.
                PelC.CutIndex = CUTINDEX + i + 1 + ((i Mod 2) * 1000)
                VariabiliGlobali.MyPassP.PassElements.Add(PelC)


                ' The element just drawn is the last canvas child; it is added to the selection
                ' without clearing it, so the selection builds up for grouping.
                Me.SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)



            Next

        Else
            If N = 0 Then
                ' Same as the alternate case but with a period of Hs alone.
                N = Int(((Hmat - TopB - BottomB) - (2 * margine)) / Hs)
                StartY = BottomB
            Else
                StartY = (VariabiliGlobali.MyPassP.Height - N * Hs - 2 * margine) / 2
            End If

            For i As Integer = 0 To N
                TmpPS = New PathFigure()
                TmpPS.IsClosed = False
                TmpPS.StartPoint = New Point(startx, StartY + margine + i * Hs)
                ' In this mode the lines run left to right.
                TmpLS = New LineSegment(New Point(startx + Ws + 2 * margine, StartY + margine + i * Hs), True)
                TmpPS.Segments.Add(TmpLS)

                PathgeoC = New PathGeometry()
                PathgeoC.Figures.Add(TmpPS)
                PageListDrawObjC = New List(Of PathGeometry)
                PageListDrawObjC.Add(PathgeoC)
                geo1C = New _0_WPFLibrary.V000(PageListDrawObjC)
                LayersC = New List(Of Short)
                LayersC.Add(maxlayer)
                UtCutTypeC = New List(Of EnumClass.TypeOfCut)
                UtCodeC = New List(Of String)
                UtCodeC.Add(ToolCode)
                UtCutTypeC.Add(TypeOfCut.SimpleCut)
                PelC = New PassElement(geo1C, LayersC, UtCutTypeC, UtCodeC)
                PelC.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                ' Strips are numbered in order after the existing cuts.
                PelC.CutIndex = cutIndex + i + 1
                VariabiliGlobali.MyPassP.PassElements.Add(PelC)

                Me.SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

            Next
        End If

        'linea left
        TmpPS = New PathFigure()
        TmpPS.IsClosed = False
        TmpPS.StartPoint = New Point(startx + margine, StartY)
        ' The vertical line spans N pitches plus two margins plus the accumulated odd-line gap,
        ' starting at StartY.
        TmpLS = New LineSegment(New Point(startx + margine, StartY + N * Hs + 2 * margine + TranchéYTRes), True)
        TmpPS.Segments.Add(TmpLS)
        PathgeoC = New PathGeometry()
        PathgeoC.Figures.Add(TmpPS)
        PageListDrawObjC = New List(Of PathGeometry)
        PageListDrawObjC.Add(PathgeoC)
        geo1C = New _0_WPFLibrary.V000(PageListDrawObjC)
        LayersC = New List(Of Short)
        LayersC.Add(maxlayer)
        UtCutTypeC = New List(Of EnumClass.TypeOfCut)
        UtCodeC = New List(Of String)
        UtCodeC.Add(ToolCode)

        UtCutTypeC.Add(TypeOfCut.SimpleCut)
        PelC = New PassElement(geo1C, LayersC, UtCutTypeC, UtCodeC)
        PelC.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        ' Taken after the strips were added to PassElements, so this frame line numbers after all
        ' of them; the right line below then numbers one higher.
        PelC.CutIndex = GetMaxCutIndex() + 1
        VariabiliGlobali.MyPassP.PassElements.Add(PelC)

        Me.SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        'linea right
        TmpPS = New PathFigure()
        TmpPS.IsClosed = False
        ' Sits at startx + Ws + margine, mirroring the left line at startx + margine; together
        ' they bound the Ws span between the margins.
        TmpPS.StartPoint = New Point(startx + Ws + margine, StartY)
        TmpLS = New LineSegment(New Point(startx + Ws + margine, StartY + N * Hs + 2 * margine + TranchéYTRes), True)
        TmpPS.Segments.Add(TmpLS)
        PathgeoC = New PathGeometry()
        PathgeoC.Figures.Add(TmpPS)
        PageListDrawObjC = New List(Of PathGeometry)
        PageListDrawObjC.Add(PathgeoC)
        geo1C = New _0_WPFLibrary.V000(PageListDrawObjC)
        LayersC = New List(Of Short)
        LayersC.Add(maxlayer)
        UtCutTypeC = New List(Of EnumClass.TypeOfCut)
        UtCodeC = New List(Of String)
        UtCodeC.Add(ToolCode)
        UtCutTypeC.Add(TypeOfCut.SimpleCut)
        PelC = New PassElement(geo1C, LayersC, UtCutTypeC, UtCodeC)
        PelC.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        PelC.CutIndex = GetMaxCutIndex() + 1
        VariabiliGlobali.MyPassP.PassElements.Add(PelC)

        Me.SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        'grouping the elements
        cmdGroup_Click(Me, Nothing)



        ' The new lines have been grouped by the preceding cmdGroup_Click call; the interface is
        ' then refreshed and the canvas resized with AutoSize(False).
        AggiornaInterfaccia()
        AutoSize(False)

    End Sub

    ''' <summary>
    ''' Creates N nested S001 shapes flagged LargeVG, each larger than the previous one, then groups
    ''' them and resizes the canvas. The same four list objects (cut types, tool codes, layers,
    ''' widths) are passed to every element. If N is 0 or less, no shapes are created, but grouping
    ''' and resizing still run.
    ''' </summary>
    Private Sub BuildLVGsWizard(Ws As Double, Hs As Double, N As Integer, ToolCode As String, LVGW As Double, MatCode As String, LVGDistU As Double, LVGDistR As Double, LVGDistB As Double, LVGDistL As Double)
        Dim TmpPS As New PathFigure()
        Dim MyTool As Tools = FunzioniGeneriche.GetToolByCode(ToolCode)
        Dim cutIndex As Integer = Me.GetMaxCutIndex()
        DeselectAll()
        Dim PathgeoC As New List(Of PathGeometry)
        Dim LayersC As New List(Of Short)
        Dim UtCutTypeC As New List(Of EnumClass.TypeOfCut)
        Dim UtCodeC As New List(Of String)
        Dim CutW As New List(Of Double)
        Dim maxlayer As Integer = FunzioniGeneriche.GetMaxLayer()
        Dim PelC As PassElement

        Dim vgDistU1 As Double
        Dim vgDistR As Double
        Dim vgDistB As Double
        Dim vgDistL As Double
        ' Each element has two entries, an LVG cut and a simple cut, both with ToolCode and both
        ' on a new layer one above the current maximum.
        UtCutTypeC.Add(EnumClass.TypeOfCut.LVG)
        UtCutTypeC.Add(EnumClass.TypeOfCut.SimpleCut)

        UtCodeC.Add(ToolCode)
        LayersC.Add(FunzioniGeneriche.GetMaxLayer() + 1)
        UtCodeC.Add(ToolCode)
        CutW.Add(LVGW)
        LayersC.Add(FunzioniGeneriche.GetMaxLayer() + 1)

        For i As Integer = 0 To N - 1
            ' Ring i is pushed out by i times (spacing + LVGW) on each side. Example: with spacing
            ' 10 and LVGW 5, ring 2 is 30 larger on each side, so it measures Ws+60 by Hs+60 and
            ' its origin is at (-30, -30).
            vgDistU1 = i * LVGDistU + (i * LVGW)
            vgDistR = i * LVGDistR + (i * LVGW)
            vgDistB = i * LVGDistB + (i * LVGW)
            vgDistL = i * LVGDistL + (i * LVGW)


            ' The width grows by the left and right offsets and the height by the bottom and top
            ' offsets. The negative left and bottom offsets move the origin so each ring stays
            ' around the first one.
            Dim geolargevg As New _0_WPFLibrary.S001(Ws + vgDistR + vgDistL, Hs + vgDistB + vgDistU1, 2, CutW, -vgDistL, -vgDistB)
            geolargevg.LargeVG = True
            PelC = New PassElement(geolargevg, LayersC, UtCutTypeC, UtCodeC)
            PelC.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)

            VariabiliGlobali.MyPassP.PassElements.Add(PelC)

            Me.SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        Next


        'grouping the elements
        cmdGroup_Click(Me, Nothing)

        AggiornaInterfaccia()
        ' DynamicOutside is forced True only for this AutoSize(True) call and then restored to the
        ' user's setting.
        Dim tmpautosize As Boolean = VariabiliGlobali.VSettings.DynamicOutside
        VariabiliGlobali.VSettings.DynamicOutside = True
        AutoSize(True)
        VariabiliGlobali.VSettings.DynamicOutside = tmpautosize
    End Sub

#End Region


#Region "Updown Events"

    ''' <summary>
    ''' Enter or Tab converts the typed distance from the top (U) into a Y value and applies it. Tab
    ''' then moves focus to the X field of the same side (top or bottom).
    ''' </summary>
    Private Sub updPosU_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles updPosUBottom.KeyDown, updPosU.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Or e.Key = System.Windows.Input.Key.Tab Then
            If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                ' Y is measured from the bottom, so Y = mat height minus U minus the selection
                ' height. Example: height 800, U 100 and selection height 200 give Y = 500.
                updPosY.Text = Format(VariabiliGlobali.MyPassP.Height - CDbl(updPosU.Text) - MultiSelectBoundReal(False).Height, VariabiliGlobali.VSettings.FormatString)
            Else
                ' The bottom side uses the bottom fields and MultiSelectBottomBoundReal; each
                ' branch here computes the value with the same formula.
                If VariabiliGlobali.selectedElements.Count = 1 Then
                    If SelectedPassElements.Count = 1 Then
                        updPosYBottom.Text = Format(VariabiliGlobali.MyPassP.Height - CDbl(updPosUBottom.Text) - MultiSelectBottomBoundReal(False).Height, VariabiliGlobali.VSettings.FormatString)
                    Else
                        updPosYBottom.Text = Format(VariabiliGlobali.MyPassP.Height - CDbl(updPosUBottom.Text) - MultiSelectBottomBoundReal(False).Height, VariabiliGlobali.VSettings.FormatString)
                    End If
                Else
                    updPosYBottom.Text = Format(VariabiliGlobali.MyPassP.Height - CDbl(updPosUBottom.Text) - MultiSelectBottomBoundReal(False).Height, VariabiliGlobali.VSettings.FormatString)
                End If
            End If
            ' The computed Y is applied to the selection through the Y field's button handler.
            Me.updPosY_ButtonClick(Me, Nothing)

            If e.Key = System.Windows.Input.Key.Tab Then
                Select Case sender.name.ToString
                    Case "updPosU"
                        ' The dispatcher is pumped between the focus steps so each one is
                        ' processed before the next. e.Handled stops the default Tab navigation
                        ' from moving focus again.
                        DoEvents(Me.Dispatcher)
                        updPosX.Focus()
                        DoEvents(Me.Dispatcher)
                        updPosX.internalFocus()
                        DoEvents(Me.Dispatcher)
                        e.Handled = True
                    Case "updPosUBottom"
                        DoEvents(Me.Dispatcher)
                        updPosXBottom.Focus()
                        DoEvents(Me.Dispatcher)
                        updPosXBottom.internalFocus()
                        DoEvents(Me.Dispatcher)
                        e.Handled = True
                End Select
            End If
        End If

        If e.Key = System.Windows.Input.Key.F1 Then Lingua.OpenHelp(5)
    End Sub

    ''' <summary>
    ''' Same conversion as the Enter key path above, triggered by the field's button.
    ''' </summary>
    Private Sub updPosU_ButtonClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles updPosUBottom.ButtonClick, updPosU.ButtonClick
        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
            updPosY.Text = Format(VariabiliGlobali.MyPassP.Height - CDbl(updPosU.Text) - MultiSelectBoundReal(False).Height, VariabiliGlobali.VSettings.FormatString)
        Else
            If VariabiliGlobali.selectedElements.Count = 1 Then
                If SelectedPassElements.Count = 1 Then
                    updPosYBottom.Text = Format(VariabiliGlobali.MyPassP.Height - CDbl(updPosUBottom.Text) - MultiSelectBottomBoundReal(False).Height, VariabiliGlobali.VSettings.FormatString)
                Else
                    updPosYBottom.Text = Format(VariabiliGlobali.MyPassP.Height - CDbl(updPosUBottom.Text) - MultiSelectBottomBoundReal(False).Height, VariabiliGlobali.VSettings.FormatString)
                End If
            Else
                updPosYBottom.Text = Format(VariabiliGlobali.MyPassP.Height - CDbl(updPosUBottom.Text) - MultiSelectBottomBoundReal(False).Height, VariabiliGlobali.VSettings.FormatString)
            End If
        End If
        Me.updPosY_ButtonClick(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Converts the distance from the right edge (R) into X = mat width minus R minus the selection
    ''' width. Tab then moves focus to the U field of the same side.
    ''' </summary>
    Private Sub updPosR_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles updPosRBottom.KeyDown, updPosR.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Or e.Key = System.Windows.Input.Key.Tab Then
            If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
                updPosX.Text = Format(VariabiliGlobali.MyPassP.Width - CDbl(updPosR.Text) - MultiSelectBoundReal(False).Width, VariabiliGlobali.VSettings.FormatString)
            Else
                If VariabiliGlobali.selectedElements.Count = 1 Then
                    If SelectedPassElements.Count = 1 Then
                        updPosXBottom.Text = Format(VariabiliGlobali.MyPassP.Width - CDbl(updPosRBottom.Text) - MultiSelectBottomBoundReal(False).Width, VariabiliGlobali.VSettings.FormatString)
                    Else
                        updPosXBottom.Text = Format(VariabiliGlobali.MyPassP.Width - CDbl(updPosRBottom.Text) - MultiSelectBottomBoundReal(False).Width, VariabiliGlobali.VSettings.FormatString)
                    End If
                Else
                    updPosXBottom.Text = Format(VariabiliGlobali.MyPassP.Width - CDbl(updPosRBottom.Text) - MultiSelectBottomBoundReal(False).Width, VariabiliGlobali.VSettings.FormatString)
                End If
            End If
            ' Applies the new value through updPosY_ButtonClick, the same handler used by the U
            ' fields.
            Me.updPosY_ButtonClick(Me, Nothing)

            If e.Key = System.Windows.Input.Key.Tab Then
                Select Case sender.name.ToString
                    Case "updPosR"
                        DoEvents(Me.Dispatcher)
                        updPosU.Focus()
                        DoEvents(Me.Dispatcher)
                        updPosU.internalFocus()
                        DoEvents(Me.Dispatcher)
                        e.Handled = True
                    Case "updPosRBottom"
                        DoEvents(Me.Dispatcher)
                        updPosUBottom.Focus()
                        DoEvents(Me.Dispatcher)
                        updPosUBottom.internalFocus()
                        DoEvents(Me.Dispatcher)
                        e.Handled = True
                End Select
            End If
        End If

        If e.Key = System.Windows.Input.Key.F1 Then Lingua.OpenHelp(5)
    End Sub

    ''' <summary>
    ''' Button version of the R-to-X conversion above.
    ''' </summary>
    Private Sub updPosR_ButtonClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles updPosRBottom.ButtonClick, updPosR.ButtonClick
        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then
            updPosX.Text = Format(VariabiliGlobali.MyPassP.Width - CDbl(updPosR.Text) - MultiSelectBoundReal(False).Width, VariabiliGlobali.VSettings.FormatString)
        Else
            If VariabiliGlobali.selectedElements.Count = 1 Then
                If SelectedPassElements.Count = 1 Then
                    updPosXBottom.Text = Format(VariabiliGlobali.MyPassP.Width - CDbl(updPosRBottom.Text) - MultiSelectBottomBoundReal(False).Width, VariabiliGlobali.VSettings.FormatString)
                Else
                    updPosXBottom.Text = Format(VariabiliGlobali.MyPassP.Width - CDbl(updPosRBottom.Text) - MultiSelectBottomBoundReal(False).Width, VariabiliGlobali.VSettings.FormatString)
                End If
            Else
                updPosXBottom.Text = Format(VariabiliGlobali.MyPassP.Width - CDbl(updPosRBottom.Text) - MultiSelectBottomBoundReal(False).Width, VariabiliGlobali.VSettings.FormatString)
            End If
        End If
        Me.updPosY_ButtonClick(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Replaces the first selected PassElement with separate elements, one per figure of each of
    ''' its apertures. It runs only when the selected element's drawing has opacity exactly 0.99,
    ''' and when the element has more than one aperture or a first aperture with more than one
    ''' figure. A single element with a single figure is left as is.
    ''' </summary>
    Private Sub esplodiFigure()
        If (FunzioniGrafiche.DrGr(selectedElement)).Opacity = 0.99 Then
            'se il passo ha già la sua forma espansa esci
            If (SelectedPassElements(0).Apertures.Count <> 1 OrElse (CType(SelectedPassElements(0).Apertures(0).GeoDraw.Geometry, PathGeometry)).Figures.Count <> 1) Then
                ' Bounds and template geometry are refreshed first, so the apertures read below
                ' hold current geometry.
                SelectedPassElements(0).UpdatePositionAndBounds()

                SelectedPassElements(0).UpdateTemplateGeometry()
                ' Each new element copies its aperture's layer, tool code and cut type.
                For Each A As Apertura In SelectedPassElements(0).Apertures
                    Dim geo As PathGeometry = A.GeoDraw.Geometry
                    For Each pf As PathFigure In geo.Figures

                        Dim newGeo As New PathGeometry
                        Dim newPF As New PathFigure
                        newPF.StartPoint = pf.StartPoint

                        For j As Integer = 0 To pf.Segments.Count - 1
                            ' Every segment is cast to LineSegment and rebuilt as a stroked line;
                            ' any other segment type makes the CType throw.
                            newPF.Segments.Add(New LineSegment(CType(pf.Segments(j), LineSegment).Point, True))
                        Next

                        newGeo.Figures.Add(newPF)
                        Dim GeoPage As New _0_WPFLibrary.V000(New List(Of PathGeometry) From {newGeo})

                        Dim Lay As Integer = A.Layer
                        Dim newLay As New List(Of Short)
                        newLay.Add(Lay)

                        Dim UtenCode As New List(Of String)
                        UtenCode.Add(A.UtensileCode)

                        Dim UtenCut As New List(Of TypeOfCut)
                        UtenCut.Add(A.CutType)

                        ' The new elements are drawn but not selected, so the selection still
                        ' holds only the original when cmdElimina_Click runs below.
                        Dim PEl As New PassElement(GeoPage, newLay, UtenCut, UtenCode)

                        PEl.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)

                        VariabiliGlobali.MyPassP.PassElements.Add(PEl)
                    Next
                Next
                cmdElimina_Click(Me, Nothing)

                RedrawAllforWireFrame()
            End If
        End If
    End Sub

    Private Sub updCutIndex_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles updCutIndex.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Or e.Key = System.Windows.Input.Key.Tab Then
            ' Needs at least one selected element. The text is converted implicitly to the
            ' property's type, so non-numeric text throws.
            SelectedPassElements(0).CutIndex = updCutIndex.Text
        End If
    End Sub

    Private Sub updCutIndex_ButtonClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles updCutIndex.ButtonClick
        SelectedPassElements(0).CutIndex = updCutIndex.Text
    End Sub

    ''' <summary>
    ''' Same pattern as the cut index field: the text goes to OvalOvercut of the first selected
    ''' element.
    ''' </summary>
    Private Sub updOvalOvercut_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles updOvalOvercut.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Or e.Key = System.Windows.Input.Key.Tab Then
            SelectedPassElements(0).OvalOvercut = updOvalOvercut.Text
        End If
    End Sub

    Private Sub updOvalOvercut_ButtonClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles updOvalOvercut.ButtonClick
        SelectedPassElements(0).OvalOvercut = updOvalOvercut.Text
    End Sub

#End Region

    ''' <summary>
    ''' The undo step is recorded before any change, then UNDO is held False while the rotation
    ''' runs.
    ''' </summary>
    Private Sub cmdRotatePAss_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdRotatePAss.Click
        addStepToUndoRedoList(True)
        VariabiliGlobali.UNDO = False
        RuotaPass()
        VariabiliGlobali.UNDO = True
    End Sub

    ''' <summary>
    ''' Rotates every element by -90 degrees about the mat, swaps the mat width and height, and
    ''' rebuilds the canvas size and interface.
    ''' </summary>
    Private Sub RuotaPass()
        VariabiliGlobali.UNDO = False
        DeselectAll()

        ' Selections and canvas children are cleared first, so no stale visual or selection refers
        ' to pre-rotation geometry.
        SelectedPassElements.Clear()
        VariabiliGlobali.selectedElements.Clear()
        CanvasPP.Children.Clear()


        Dim tmpCutIndex As Integer
        Dim tmpOC As Double
        For Each el As PassElement In VariabiliGlobali.MyPassP.PassElements
            ' CutIndex and OvalOvercut are saved before RotatePassepartout and written back after,
            ' so each element keeps its values through the rotation.
            tmpCutIndex = el.CutIndex
            tmpOC = el.OvalOvercut
            el.RotatePassepartout(-90, VariabiliGlobali.MyPassP)
            el.CutIndex = tmpCutIndex
            el.OvalOvercut = tmpOC
        Next
        ' Width and height are swapped after the elements are rotated, then copied to the size
        ' fields. Example: 700x500 becomes 500x700.
        Dim tmpW As Double = VariabiliGlobali.MyPassP.Width
        VariabiliGlobali.MyPassP.Width = VariabiliGlobali.MyPassP.Height
        VariabiliGlobali.MyPassP.Height = tmpW
        updMatW.Text = VariabiliGlobali.MyPassP.Width
        updMatH.Text = VariabiliGlobali.MyPassP.Height

        ' UNDO is set False again before each later call and returns to True only at the end.
        VariabiliGlobali.UNDO = False
        CalcolaCanvasSize()
        VariabiliGlobali.UNDO = False
        AutoSize(False)
        AggiornaInterfaccia()
        AggiornaStatusBar()
        VariabiliGlobali.UNDO = True


    End Sub

#Region "generazione mati interi"
    ''' <summary>
    ''' For templates M012 and M018, P5 is set to half the difference between the template width and
    ''' p1, which is the margin that centers p1 in the width. The value is then applied through
    ''' UpdP1_ButtonClick. Other templates are ignored.
    ''' </summary>
    Private Sub cmdP5_Click(sender As Object, e As RoutedEventArgs) Handles cmdP5.Click
        Dim sender1 As PassElement = SelectedPassElements(0)

        Select Case sender1.TemplateCode
            Case "M012", "M018"
                Dim v As Double
                ' Format rounds to the configured pattern, and the string is converted back to
                ' Double. Example: width 400 and p1 300 give 50.
                v = Format((sender1.ObjTemplate.width - sender1.ObjTemplate.p1) / 2, VariabiliGlobali.VSettings.FormatString)
                UpdP5.Text = v
                UpdP1_ButtonClick(Me, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' For M018 only, P6 is set to half of (height minus p2) and applied the same way, centering p2
    ''' vertically.
    ''' </summary>
    Private Sub cmdP6_Click(sender As Object, e As RoutedEventArgs) Handles cmdP6.Click
        Dim sender1 As PassElement = SelectedPassElements(0)

        Select Case sender1.TemplateCode
            Case "M018"
                Dim v As Double
                v = Format((sender1.ObjTemplate.height - sender1.ObjTemplate.p2) / 2, VariabiliGlobali.VSettings.FormatString)
                UpdP6.Text = v
                UpdP1_ButtonClick(Me, Nothing)
        End Select

    End Sub
#End Region


End Class
