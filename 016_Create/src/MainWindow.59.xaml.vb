' Builds cutting passes for a cove-shaped layout on the main window's canvas, resolves a default
' tool code per cut type, and resets stored pen colours. BuildCoveWizard derives tool offsets from
' the sheet thickness and draws an outer rectangle. It then draws relief outlines on all four
' sides, either as one three-segment path per side with a single tool, or as separate corner
' diagonals and straight edges with two tools. Each element is drawn on CanvasPP, appended to
' MyPassP.PassElements and selected, and cmdGroup_Click runs once all of them exist.
' GetToolDefaultPerTipoTaglioSVG falls back from a fixed mapping to a per-cut-type cache and then
' to a user dialog, while the pen-colour menu handler deletes the pen settings files after
' confirmation.
Imports System.Math
Imports System.IO
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports _0_WPFLibrary
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Printing

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Draws the base rectangle (BaseX by BaseY) and the relief flaps around it. B is the flap
    ''' depth and D enters only the margin hd. ToolCodeI cuts the rectangle, ToolCodeE cuts the
    ''' relief lines, and ToolCodeJ cuts the corner diagonals when it differs from the E tool.
    ''' Tickness is the sheet thickness used to scale each tool's offset.
    ''' </summary>
    Private Sub BuildCoveWizard(ByVal BaseX As Double, ByVal BaseY As Double, ByVal B As Double, ByVal D As Double, ByVal ToolCodeI As String, ByVal ToolCodeE As String, ByVal ToolCodeJ As String, ByVal Tickness As Double)
        ' The margin hd is the hypotenuse of B and D, for example B=3 and D=4 give hd=5. The base
        ' rectangle's corner sits at (hd, hd), so each flap has hd of room towards the coordinate
        ' origin.
        Dim hd As Double = Sqrt(B ^ 2 + D ^ 2)

        Dim Dist As Double
        Dim VecE, VecI, VecJ As Tools
        Dim KExt, Kint, KJoin As Double
        Dim Distext, Distint As Double
        Dim Dimensione As Double = ConvertUM("mm", 6)

        ' Each tool code must resolve to a Tools object, because its CalibrationThickness,
        ' KResizingDiritto, CuttingAngle and ToolCode are read below without a check.
        VecE = GetToolByCode(ToolCodeE)
        VecI = GetToolByCode(ToolCodeI)
        VecJ = GetToolByCode(ToolCodeJ)

        ' Offset = (thickness − calibration thickness in mm) × (K/10) ÷ tan(cutting angle). For
        ' example, Tickness 3, calibration 2, K 10 and a 45° angle give (3−2)×1÷1 = 1. A thickness
        ' below calibration makes the offset negative. An angle of 0 divides a Double by zero,
        ' giving Infinity or NaN rather than an exception.
        Kint = (Tickness - ConvertUM("mm", VecI.CalibrationThickness)) * (VecI.KResizingDiritto / 10) / Math.Tan(VecI.CuttingAngle * Math.PI / 180)
        Dist = (Tickness - ConvertUM("mm", VecE.CalibrationThickness)) * (VecE.KResizingDiritto / 10) / Math.Tan(VecE.CuttingAngle * Math.PI / 180)
        KJoin = (Tickness - ConvertUM("mm", VecJ.CalibrationThickness)) * (VecJ.KResizingDiritto / 10) / Math.Tan(VecJ.CuttingAngle * Math.PI / 180)

        ' Distext, taken from the E tool, shifts the single-tool outlines. Distint, taken from the
        ' J tool, shifts every line in the two-tool branch.
        Distext = Dist
        Distint = KJoin

        'rect 1
        DeselectAll()

        Dim Figure1 As System.Windows.Media.PathFigure
        Dim Segm1 As System.Windows.Media.LineSegment
        Dim geometria1 As System.Windows.Media.PathGeometry
        Dim Geometrie As New List(Of System.Windows.Media.PathGeometry)
        Dim disegno200 As V000
        Dim NL As New List(Of Short)
        Dim ST As New List(Of TypeOfCut)
        Dim Utensili As New List(Of String)

        Dim Elemento As PassElement

        ' All elements created here share this one layer number.
        Dim Layer As Integer = GetMaxLayer()


        '==== Taglio esterno ====

        Figure1 = New System.Windows.Media.PathFigure()
        Figure1.IsClosed = False
        ' The rectangle is an open figure whose last segment returns to the start point. With
        ' hd=5, BaseX=100 and BaseY=50 it visits (5,5), (5,55), (105,55), (105,5) and back to
        ' (5,5).
        Figure1.StartPoint = New System.Windows.Point(hd, hd)

        Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd, hd + BaseY), True)
        Figure1.Segments.Add(Segm1)

        Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX, hd + BaseY), True)
        Figure1.Segments.Add(Segm1)

        Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX, hd), True)
        Figure1.Segments.Add(Segm1)

        Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd, hd), True)
        Figure1.Segments.Add(Segm1)

        geometria1 = New System.Windows.Media.PathGeometry
        geometria1.Figures.Add(Figure1)


        Geometrie.Add(geometria1)
        ' V000 is built from the Geometrie list, which holds one PathGeometry per element in every
        ' case here.
        disegno200 = New _0_WPFLibrary.V000(Geometrie)

        ' NL receives the layer once and is never cleared. Every PassElement below is constructed
        ' with this same list.
        NL.Add(Layer)
        Utensili.Add(ToolCodeI)
        ' Only the rectangle is cut with ToolCodeI as TypeOfCut.Esterno. Every later element is
        ' TypeOfCut.Rilievo.
        ST.Add(TypeOfCut.Esterno)

        Elemento = New PassElement(disegno200, NL, ST, Utensili)
        Dim ouCanvas As Canvas = CanvasPP
        ' Draw gets a local Canvas reference, and CanvasPP is reassigned from that reference
        ' afterwards. The material width and height are passed as the raw text of the updMatW and
        ' updMatH controls.
        Elemento.Draw(ouCanvas, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        CanvasPP = ouCanvas
        ' The rectangle takes the next cut index after the current maximum, so it orders after
        ' passes that already exist.
        Elemento.CutIndex = GetMaxCutIndex() + 1
        MyPassP.PassElements.Add(Elemento)
        ' Selects the canvas child added last, expecting Draw to have appended this element's
        ' visual at the end of Children.
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        ' When the E and J tools share a code, each side becomes one continuous relief path.
        ' Otherwise the corner diagonals and the straight edge go to separate elements so they can
        ' use different tools.
        If VecE.ToolCode = VecJ.ToolCode Then

            'rect 2
            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' One path for the x = hd side: from just off the corner, out to x = Distext, along
            ' that line, and back to the opposite corner. With hd=5, Distext=1, B=3 and BaseY=50
            ' the points are (5,4), (1,1), (1,59), (5,56).
            Figure1.StartPoint = New System.Windows.Point(hd, hd - Distext)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(Distext, hd - B - Distext), True)
            Figure1.Segments.Add(Segm1)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(Distext, hd + BaseY + B + Distext), True)
            Figure1.Segments.Add(Segm1)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd, hd + BaseY + Distext), True)
            Figure1.Segments.Add(Segm1)


            geometria1 = New System.Windows.Media.PathGeometry
            geometria1.Figures.Add(Figure1)

            ' Geometrie, Utensili and ST are emptied and refilled for each element, so each
            ' element is built with exactly one geometry, one tool and one cut type.
            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeE)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            ' These relief elements do not set CutIndex, unlike the rectangle and the J-tool
            ' elements.
            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

            'rect 3
            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' The y = hd+BaseY side: its outer line lies at y = 2·hd+BaseY−Distext and extends
            ' B+Distext past each end of the base. With the numbers above that line is at y = 59.
            Figure1.StartPoint = New System.Windows.Point(hd - Distext, hd + BaseY)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd - Distext - B, hd + BaseY + hd - Distext), True)
            Figure1.Segments.Add(Segm1)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX + B + Distext, hd + BaseY + hd - Distext), True)
            Figure1.Segments.Add(Segm1)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX + Distext, hd + BaseY), True)
            Figure1.Segments.Add(Segm1)

            geometria1 = New System.Windows.Media.PathGeometry
            geometria1.Figures.Add(Figure1)

            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeE)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas2 As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas2, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas2
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

            'rect 4
            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' The x = hd+BaseX side: its outer line lies at x = 2·hd+BaseX−Distext, mirroring the
            ' x = hd side.
            Figure1.StartPoint = New System.Windows.Point(hd + BaseX, hd + BaseY + Distext)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX + hd - Distext, hd + BaseY + B + Distext), True)
            Figure1.Segments.Add(Segm1)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX + hd - Distext, hd - B - Distext), True)
            Figure1.Segments.Add(Segm1)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX, hd - Distext), True)
            Figure1.Segments.Add(Segm1)

            geometria1 = New System.Windows.Media.PathGeometry
            geometria1.Figures.Add(Figure1)

            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeE)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas3 As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas3, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas3
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

            'rect 5
            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' The y = hd side: its outer line lies at y = Distext, and the path returns to
            ' (hd−Distext, hd).
            Figure1.StartPoint = New System.Windows.Point(hd + BaseX + Distext, hd)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX + B + Distext, Distext), True)
            Figure1.Segments.Add(Segm1)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd - B - Distext, Distext), True)
            Figure1.Segments.Add(Segm1)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd - Distext, hd), True)
            Figure1.Segments.Add(Segm1)

            geometria1 = New System.Windows.Media.PathGeometry
            geometria1.Figures.Add(Figure1)

            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeE)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas4 As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas4, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas4
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        Else

            ' Each side is split into two elements. One geometry holds the two corner diagonals as
            ' separate open figures and is cut with ToolCodeJ. A single straight line joining the
            ' diagonals' outer ends is cut with ToolCodeE.
            geometria1 = New System.Windows.Media.PathGeometry()

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' The two diagonals of the x = hd side run from each base corner out to x = Distint.
            ' They sit in one PathGeometry, so one PassElement carries both.
            Figure1.StartPoint = New System.Windows.Point(hd, hd - Distint)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(Distint, hd - B - Distint), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            Figure1.StartPoint = New System.Windows.Point(Distint, hd + BaseY + B + Distint)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd, hd + BaseY + Distint), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)


            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeJ)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas5 As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas5, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas5
            ' Each J-tool diagonal element takes a fresh cut index from the current maximum, which
            ' already includes the rectangle's index.
            Elemento.CutIndex = GetMaxCutIndex() + 1
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

            geometria1 = New System.Windows.Media.PathGeometry()

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' The straight edge for the x = hd side runs along x = Distint between the diagonals'
            ' outer ends, from y = hd−B−Distint to y = hd+BaseY+B+Distint.
            Figure1.StartPoint = New System.Windows.Point(Distint, hd - B - Distint)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(Distint, hd + BaseY + B + Distint), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)

            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeE)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas6 As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas6, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas6
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)


            geometria1 = New System.Windows.Media.PathGeometry()

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' The diagonals for the y = hd+BaseY side end on the line y = 2·hd+BaseY−Distint.
            Figure1.StartPoint = New System.Windows.Point(hd - Distint, hd + BaseY)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd - Distint - B, hd + BaseY + hd - Distint), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            Figure1.StartPoint = New System.Windows.Point(hd + BaseX + B + Distint, hd + BaseY + hd - Distint)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX + Distint, hd + BaseY), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)


            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeJ)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas7 As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas7, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas7
            Elemento.CutIndex = GetMaxCutIndex() + 1
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)


            geometria1 = New System.Windows.Media.PathGeometry()

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' This straight edge joins those diagonal ends along y = 2·hd+BaseY−Distint, spanning
            ' from x = hd−Distint−B to x = hd+BaseX+B+Distint.
            Figure1.StartPoint = New System.Windows.Point(hd - Distint - B, hd + BaseY + hd - Distint)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX + B + Distint, hd + BaseY + hd - Distint), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)

            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeE)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas8 As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas8, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas8
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)


            geometria1 = New System.Windows.Media.PathGeometry()

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' The diagonals for the x = hd+BaseX side end on x = 2·hd+BaseX−Distint.
            Figure1.StartPoint = New System.Windows.Point(hd + BaseX, hd + BaseY + Distint)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX + hd - Distint, hd + BaseY + B + Distint), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            Figure1.StartPoint = New System.Windows.Point(hd + BaseX + hd - Distint, hd - B - Distint)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX, hd - Distint), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)


            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeJ)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas9 As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas9, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas9
            Elemento.CutIndex = GetMaxCutIndex() + 1
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

            geometria1 = New System.Windows.Media.PathGeometry()

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' This straight edge runs along x = 2·hd+BaseX−Distint between the two diagonal ends.
            Figure1.StartPoint = New System.Windows.Point(hd + BaseX + hd - Distint, hd - B - Distint)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX + hd - Distint, hd + BaseY + B + Distint), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)

            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeE)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas10 As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas10, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas10
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

            geometria1 = New System.Windows.Media.PathGeometry()

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' The diagonals for the y = hd side end on the line y = Distint.
            Figure1.StartPoint = New System.Windows.Point(hd + BaseX + Distint, hd)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX + B + Distint, Distint), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            Figure1.StartPoint = New System.Windows.Point(hd - B - Distint, Distint)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd - Distint, hd), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)


            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeJ)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas11 As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas11, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas11
            Elemento.CutIndex = GetMaxCutIndex() + 1
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

            geometria1 = New System.Windows.Media.PathGeometry()

            Figure1 = New System.Windows.Media.PathFigure()
            Figure1.IsClosed = False
            ' This closing straight edge runs along y = Distint. It has no CutIndex assignment,
            ' like the other E-tool edges in this branch.
            Figure1.StartPoint = New System.Windows.Point(hd - B - Distint, Distint)

            Segm1 = New System.Windows.Media.LineSegment(New System.Windows.Point(hd + BaseX + B + Distint, Distint), True)
            Figure1.Segments.Add(Segm1)

            geometria1.Figures.Add(Figure1)

            Geometrie.Clear()
            Geometrie.Add(geometria1)
            disegno200 = New _0_WPFLibrary.V000(Geometrie)

            Utensili.Clear()
            Utensili.Add(ToolCodeE)

            ST.Clear()
            ST.Add(TypeOfCut.Rilievo)

            Elemento = New PassElement(disegno200, NL, ST, Utensili)
            Dim ouxCanvas12 As Canvas = CanvasPP
            Elemento.Draw(ouxCanvas12, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
            CanvasPP = ouxCanvas12
            MyPassP.PassElements.Add(Elemento)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        End If


        ' Invokes the Group command's handler directly with no event arguments, once all new
        ' elements have been drawn and selected.
        cmdGroup_Click(Me, Nothing)

        ' Refreshes the interface and resizes the view after the elements were added.
        AggiornaInterfaccia()
        AutoSize(False)

    End Sub

    ''' <summary>
    ''' Returns the tool code for a cut type by trying three sources in turn: ToolForTypeOfCut
    ''' first, then the lstUtensiliSVG cache, then a SceltaTool dialog. The result is stored through
    ''' the function name.
    ''' </summary>
    Public Function GetToolDefaultPerTipoTaglioSVG(ByVal tipoTaglio As TypeOfCut) As String

        GetToolDefaultPerTipoTaglioSVG = ToolForTypeOfCut(tipoTaglio)

        ' "?" from ToolForTypeOfCut means no fixed tool is set for this cut type, so the cache and
        ' the dialog are consulted.
        If GetToolDefaultPerTipoTaglioSVG = "?" Then

            ' lstUtensiliSVG is indexed by the cut type. A non-empty entry is reused, so the user
            ' is asked at most once per cut type until the entry is cleared.
            If lstUtensiliSVG(tipoTaglio) <> "" Then
                GetToolDefaultPerTipoTaglioSVG = lstUtensiliSVG(tipoTaglio)
            Else

                ' The dialog opens with the default tool preselected as OldTool and knows which
                ' cut type it is choosing for. ShowDialog blocks until the user closes it.
                Dim FrmScelta As New SceltaTool()

                FrmScelta.OldTool = GetDefautlToolCode()
                FrmScelta.TipoDiTaglio = tipoTaglio

                FrmScelta.ShowDialog()

                GetToolDefaultPerTipoTaglioSVG = FrmScelta.ChosenCode

                ' An empty ChosenCode, for example when the dialog is closed without a choice,
                ' falls back to the default tool code.
                If GetToolDefaultPerTipoTaglioSVG = "" Then
                    GetToolDefaultPerTipoTaglioSVG = GetDefautlToolCode()
                End If

                ' Caches the result, including the fallback, so later calls for the same cut type
                ' return it without showing the dialog.
                lstUtensiliSVG(tipoTaglio) = GetToolDefaultPerTipoTaglioSVG

            End If

        End If

    End Function

    ''' <summary>
    ''' After a Yes to the localized confirmation, deletes the twelve per-colour pen files from the
    ''' application folder, removing the stored pen colour settings.
    ''' </summary>
    Private Sub mnuItemRestorePenColor_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemRestorePenColor.Click
        If MsgBox(MLingua(130, "Sure to delete pen color configuration?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then

            ' File.Delete raises no error when a file is already missing, so a colour that was
            ' never saved does not stop the remaining deletions.
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenBlack.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenRed.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenGreen.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenBlue.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenYellow.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenBrown.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenCyan.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenMagenta.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenOrange.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenPink.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenIndigo.ini")
            File.Delete(My.Application.Info.DirectoryPath & "\" & "PenViolet.ini")

        End If
    End Sub

End Class
