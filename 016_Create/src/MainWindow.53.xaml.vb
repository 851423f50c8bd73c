' Builds the cutting passes for an outline Ew wide and Eh high, split into two parts or four
' parts. Each pass is drawn on CanvasPP and appended to MyPassP.PassElements in the same order.
' The BT tool's cutting angle, and whether BT equals OT or ET or both, pick one of four layouts
' per part: one closed outline, an ET path plus an OT path with the division cut carried by one of
' them, or ET and OT paths plus two separate BT pieces. Part offsets come from Ew, Eh and the gap
' l, and open path ends run w past the edges they meet. Parts with several passes are grouped by
' the sequence DeselectAll, then Draw, Add and SelectUIElement for each pass, then cmdGroup_Click,
' and that order has to be kept.
Imports System.Windows
Imports System.Windows.Media
Imports _0_WPFLibrary
Imports VStudioClass

Partial Public Class MainWindow
    Inherits Window

#Region " Disegna Cartone "

    ''' <summary>
    ''' Takes no arguments and returns nothing. Its effect is the shapes left on CanvasPP, the
    ''' PassElements added to MyPassP and, in all but the all-codes-equal layout, the groups made
    ''' through cmdGroup_Click. A part is drawn only when .Parts.Contains its digit: "1" and "2" for
    ''' a two-part division, "1" to "4" otherwise. Parts are handled in ascending order. If Parts
    ''' holds none of these, nothing is drawn and nothing is grouped. The method never clears
    ''' CanvasPP or PassElements, so each call appends to what is already there.
    ''' </summary>
    Private Sub DisegnaCartoneMaxi()
        ' Every size and tool code below is read from this instance through the With block, and
        ' nothing in the method assigns to its members.
        Dim MyMat As New MaxyMatParameter
        ' l spaces the parts apart: the second column starts at x = Ew/2 + l and the second row at
        ' y = Eh/2 + l. With UpDownIncrement 5, l is 50, so for Ew 1000 the second column starts
        ' at 550, a 50-unit gap after the first column's side at 500. The worked numbers below use
        ' Ew 1000, Eh 800, Bw 100, Bh 100, Ow 800, Oh 600, l 50 and w 4.
        Dim l As Double = VSettings.UpDownIncrement * 10 ' incremeto per disegnare i divisori
        ' w is the value ConvertUM gives for "mm" and 4. Open paths extend their free ends by w
        ' beyond the edge or line they reach, so two passes that meet at a corner run w past each
        ' other instead of touching at a single point. The single closed-outline layout does not
        ' use w at all.
        Dim w As Double = ConvertUM("mm", 4)
        With MyMat
            ' The first layout group needs the BT tool's CuttingAngle to be exactly 90 and BT to
            ' match OT or ET. Then the division-side cut rides on the OT or ET pass and no
            ' separate BT pieces are drawn. If the angle differs, or BT matches neither code,
            ' control drops to the Division test further down, where each part gets two extra
            ' straight BT passes. Inside each layout Division is checked on its own: "2" gives two
            ' parts and any other value, empty included, gives four.
            If GetToolByCode(.BT).CuttingAngle = 90 And (.BT = .OT Or .BT = .ET) Then
                ' All three codes are equal here, so each part is one closed PathFigure cut with
                ' .OT. A single pass per part needs no grouping, and this layout calls neither
                ' DeselectAll, SelectUIElement nor cmdGroup_Click.
                If .BT = .OT And .BT = .ET Then
                    '(Divisione Parallela A Testa Lato Libero) Cartone Maxi
                    If .Division = "2" Then

                        ' Part 1 is the left part, x from 0 to Ew/2 and y from 0 to Eh. Its
                        ' outline follows the x = Ew/2 side only from 0 to Bh and from Eh - Bh to
                        ' Eh. Between those it detours in to x = Bw, leaving an opening that
                        ' starts Bw in from the x = 0 side and is open on the x = Ew/2 side.
                        If .Parts.Contains("1") Then
                            ' Each pass builds its own List(Of PathGeometry) holding one
                            ' PathGeometry with one PathFigure. V000 is constructed from that
                            ' list, and PassElement from the V000.
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' With the example sizes the points are (500,800), (500,700),
                            ' (100,700), (100,100), (500,100), (500,0), (0,0), (0,800) and back to
                            ' (500,800). That is a 500 by 800 outline with a 400 by 600 opening on
                            ' the x = 500 side.
                            l_pathFig.StartPoint = New Point(.Ew / 2, .Eh)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, .Eh - .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Eh - .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, .Eh), True))
                            ' The last segment returns to StartPoint explicitly. IsClosed keeps
                            ' its default False on this figure, so dropping this segment would
                            ' leave the y = Eh edge from x 0 to Ew/2 out of the outline.
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, .Eh), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            ' The finished list goes into V000 only after the figure holds all its
                            ' segments, so the pass is built from the whole outline.
                            Dim tmpPel As New V000(l_PathGeometry)


                            ' Every pass in this method uses pass list {1} and normalCut. Only
                            ' the tool code in the last list tells the passes apart.
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            ' Draw renders the element on CanvasPP using MyPassP's Width and
                            ' Height and the label setting. The element is then appended to
                            ' PassElements, so canvas shapes and pass entries are added in
                            ' matching order. The grouping layouts below select
                            ' CanvasPP.Children(Count - 1) right after Draw, which depends on Draw
                            ' having placed its shape last.
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)

                        End If

                        ' Part 2 mirrors part 1. Its outer side is at x = pel_distx + Ew/2, and
                        ' its opening ends Bw short of that side and is open towards x =
                        ' pel_distx.
                        If .Parts.Contains("2") Then
                            Dim pel_distx As Double
                            ' Only in this layout does part 2 slide to x 0 when part 1 is not
                            ' requested, so a lone part 2 starts at the origin instead of after an
                            ' empty slot. With part 1, pel_distx is 500 + 50 = 550; without it, 0.
                            ' The other layouts keep the fixed offset Ew/2 + l.
                            If .Parts.Contains("1") Then
                                pel_distx = .Ew / 2 + l
                            Else
                                pel_distx = 0
                            End If
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' With pel_distx 550 the points are (1050,800), (1050,0), (550,0),
                            ' (550,100), (950,100), (950,700), (550,700), (550,800) and back to
                            ' the start. The opening spans x 550 to 950, ending Bw short of the
                            ' outer side at 1050. With pel_distx 0 every x drops by 550.
                            l_pathFig.StartPoint = New Point(.Ew / 2 + pel_distx, .Eh)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + pel_distx, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2 - .Bw, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2 - .Bw, .Eh - .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, .Eh - .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, .Eh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + pel_distx, .Eh), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)


                            Dim tmpPel As New V000(l_PathGeometry)

                            ' In this layout .OT equals .ET and .BT, so naming .OT rather than one
                            ' of the others does not change the tool code stored in the pass.
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)

                        End If

                    Else
                        ' This is the four-part layout, where each part is Ew/2 wide and Eh/2
                        ' high. Parts 1 and 2 sit at y offset Eh/2 + l and parts 3 and 4 at y 0.
                        ' Parts 2 and 3 sit at x offset Ew/2 + l and parts 1 and 4 at x 0. These
                        ' offsets are fixed, so a missing part leaves its slot empty. Each part's
                        ' opening faces the two sides that border the neighbouring parts.
                        If .Parts.Contains("1") Then
                            ' pel_disty and pel_distx are declared again in each part block,
                            ' because a Dim inside an If is scoped to that block. With Eh 800 and
                            ' l 50, pel_disty is 450.
                            Dim pel_disty As Double = .Eh / 2 + l
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' With pel_disty 450 the points are (500,850), (500,750), (100,750),
                            ' (100,450), (0,450), (0,850) and back to (500,850). The opening at x
                            ' 100 to 500, y 450 to 750 is open along x = 500 and along y = 450.
                            ' The outline has no segment on y = 450 between x 100 and 500.
                            l_pathFig.StartPoint = New Point(.Ew / 2, pel_disty + .Eh / 2)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, pel_disty + .Eh / 2 - .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, pel_disty + .Eh / 2 - .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, pel_disty), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, pel_disty), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, pel_disty + .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, pel_disty + .Eh / 2), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)

                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)

                        End If

                        ' Part 2 is shifted in both x and y.
                        If .Parts.Contains("2") Then
                            Dim pel_disty As Double = .Eh / 2 + l
                            Dim pel_distx As Double = .Ew / 2 + l
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' With pel_distx 550 and pel_disty 450 the outline runs (1050,850),
                            ' (1050,450), (950,450), (950,750), (550,750), (550,850) and back. Its
                            ' opening at x 550 to 950, y 450 to 750 is open along x = 550 and
                            ' along y = 450.
                            l_pathFig.StartPoint = New Point(.Ew / 2 + pel_distx, pel_disty + .Eh / 2)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + pel_distx, pel_disty), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2 - .Bw, pel_disty), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2 - .Bw, pel_disty + .Eh / 2 - .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, pel_disty + .Eh / 2 - .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, pel_disty + .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + pel_distx, pel_disty + .Eh / 2), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)


                            Dim tmpPel As New V000(l_PathGeometry)

                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)

                        End If

                        ' Part 3 uses x offset pel_distx and y 0.
                        If .Parts.Contains("3") Then
                            Dim y As Double = .Eh / 2
                            Dim pel_distx As Double = .Ew / 2 + l
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' With the example sizes the points are (1050,400), (1050,0), (550,0),
                            ' (550,100), (950,100), (950,400) and back. The opening at x 550 to
                            ' 950, y 100 to 400 is open along x = 550 and along y = 400.
                            l_pathFig.StartPoint = New Point(pel_distx + .Ew / 2, .Eh / 2)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2 - .Bw, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2 - .Bw, .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, .Eh / 2), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)

                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)

                        End If

                        ' Part 4 sits at the origin.
                        If .Parts.Contains("4") Then
                            Dim y As Double = .Eh / 2
                            Dim x As Double = .Ew / 2
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' This outline starts at (Bw, Eh/2), which is a corner of the opening
                            ' rather than an outer corner. The points are (100,400), (100,100),
                            ' (500,100), (500,0), (0,0), (0,400) and back. That leaves x 100 to
                            ' 500, y 100 to 400 open along x = 500 and along y = 400.
                            l_pathFig.StartPoint = New Point(.Bw, .Eh / 2)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Eh / 2), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)

                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)

                        End If


                    End If
                ' BT equals OT but ET differs. Each part gets an ET path over its outer sides and
                ' an OT path that follows the division side and cuts the opening, so the division
                ' cut travels with the OT pass. The two shapes are grouped per part.
                ElseIf .BT = .OT Then
                    '(Divisione Perpendicolare A Testa Lato Libero) Cartone Maxi
                    If .Division = "2" Then

                        If .Parts.Contains("1") Then
                            ' Clearing the selection first means that, when cmdGroup_Click runs
                            ' below, only the two shapes selected in this block are selected.
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' This ET path covers the three outer sides of the left part and stays
                            ' open on x = Ew/2. Both ends go w past that side, where the OT path
                            ' runs, so the two cuts cross there. Example: (504,0), (0,0), (0,800),
                            ' (504,800).
                            l_pathFig.StartPoint = New Point(.Ew / 2 + w, 0)
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, .Eh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + w, .Eh), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            ' Selects the shape just drawn, taken as the last child of CanvasPP.
                            ' This must run before the next Draw, because after that Count - 1
                            ' points at the next shape.
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            ' The geometry list is cleared, and new PathGeometry and PathFigure
                            ' objects are made. That way the next pass's segments are not added to
                            ' the figure already handed to the ET pass.
                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' This OT path runs along x = Ew/2 from y -w to Eh + w, stepping in to
                            ' x = Bw between y Bh and Bh + Oh. Example: (500,-4), (500,100),
                            ' (100,100), (100,700), (500,700), (500,804). The opening's far edge
                            ' here is Bh + Oh, where the closed outline used Eh - Bh; with Oh 600
                            ' both give 700.
                            l_pathFig.StartPoint = New Point(.Ew / 2, -w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Bh + .Oh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, .Bh + .Oh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, .Eh + w), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Calls the group button handler directly, with Me as sender and
                            ' Nothing as event data, while the ET and OT shapes are selected. It
                            ' has to come after the second SelectUIElement, or the OT shape would
                            ' not be selected when it runs.
                            cmdGroup_Click(Me, Nothing)
                        End If

                        If .Parts.Contains("2") Then
                            ' In this layout part 2 stays at x = Ew/2 + l whether or not part 1 is
                            ' drawn.
                            Dim pel_distx As Double = .Ew / 2 + l
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' This ET path covers the three outer sides on the right and stays
                            ' open on x = pel_distx, with both ends w back past it. Example:
                            ' (546,800), (1050,800), (1050,0), (546,0).
                            l_pathFig.StartPoint = New Point(pel_distx - w, .Eh)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, .Eh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx - w, 0), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' This OT path runs along x = pel_distx from Eh + w to -w, and its
                            ' opening reaches pel_distx + Ow/2 between y Bh + Oh and Bh. Example:
                            ' (550,804), (550,700), (950,700), (950,100), (550,100), (550,-4).
                            l_pathFig.StartPoint = New Point(pel_distx, .Eh + w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, .Bh + .Oh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, .Bh + .Oh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, -w), True))


                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Groups part 2's ET and OT shapes in the same way as part 1's.
                            cmdGroup_Click(Me, Nothing)

                        End If

                    Else
                        '(Divisione Perpendicolare A Testa Lato Libero) Cartone Maxi
                        If .Parts.Contains("1") Then
                            ' Part 1 of four sits at y offset pel_disty. Its ET path covers only
                            ' the x = 0 side and the y = pel_disty + Eh/2 side. The sides on y =
                            ' pel_disty and x = Ew/2 border other parts and are cut by the OT
                            ' path.
                            Dim x As Double = .Ew / 2
                            Dim pel_disty As Double = .Eh / 2 + l
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' With pel_disty 450 the points are (0,446), (0,850), (504,850). The
                            ' path starts w before y = 450 and ends w past x = 500.
                            l_pathFig.StartPoint = New Point(0, pel_disty - w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, pel_disty + .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + w, pel_disty + .Eh / 2), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' This OT path starts w before x = 0 and runs along y = pel_disty to
                            ' Bw. It then goes in to pel_disty + Oh/2, across to x = Ew/2, and
                            ' along that side to w past the far edge. Example: (-4,450),
                            ' (100,450), (100,750), (500,750), (500,854).
                            l_pathFig.StartPoint = New Point(-w, pel_disty)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, pel_disty), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, pel_disty + .Oh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, pel_disty + .Oh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, pel_disty + .Eh / 2 + w), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)


                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Groups part 1's ET and OT shapes.
                            cmdGroup_Click(Me, Nothing)
                        End If

                        If .Parts.Contains("2") Then
                            ' Part 2 of four is offset in both x and y, and its ET path covers the
                            ' far x and far y sides.
                            Dim pel_distx As Double = .Ew / 2 + l
                            Dim pel_disty As Double = .Eh / 2 + l
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' With pel_distx 550 and pel_disty 450 the ET points are (546,850),
                            ' (1050,850), (1050,446).
                            l_pathFig.StartPoint = New Point(pel_distx - w, pel_disty + .Eh / 2)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, pel_disty + .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, pel_disty - w), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' This OT path runs along x = pel_distx from w past the far y edge to
                            ' pel_disty + Oh/2, then out to pel_distx + Ow/2. It goes on to
                            ' pel_disty and along y = pel_disty to w past the far x side. Example:
                            ' (550,854), (550,750), (950,750), (950,450), (1054,450).
                            l_pathFig.StartPoint = New Point(pel_distx, pel_disty + .Eh / 2 + w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, pel_disty + .Oh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, pel_disty + .Oh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, pel_disty), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2 + w, pel_disty), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Groups part 2's ET and OT shapes.
                            cmdGroup_Click(Me, Nothing)

                        End If

                        If .Parts.Contains("3") Then
                            ' Part 3 of four sits at x offset pel_distx and y 0. Its ET path
                            ' covers the far x side and the y = 0 side.
                            Dim pel_distx As Double = .Ew / 2 + l
                            Dim y As Double = .Eh / 2
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' Example ET points: (1050,404), (1050,0), (546,0).
                            l_pathFig.StartPoint = New Point(pel_distx + .Ew / 2, .Eh / 2 + w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx - w, 0), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' This OT path runs along x = pel_distx from -w to Bh, then out to
                            ' pel_distx + Ow/2. It goes on to y = Eh/2 and along that side to w
                            ' past the far x side. Example: (550,-4), (550,100), (950,100),
                            ' (950,400), (1054,400).
                            l_pathFig.StartPoint = New Point(pel_distx, -w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2 + w, .Eh / 2), True))


                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)


                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Groups part 3's ET and OT shapes.
                            cmdGroup_Click(Me, Nothing)

                        End If

                        If .Parts.Contains("4") Then
                            ' Part 4 of four sits at the origin, and its ET path covers the y = 0
                            ' and x = 0 sides.
                            Dim x As Double = .Ew / 2
                            Dim y As Double = .Eh / 2
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' Example ET points: (504,0), (0,0), (0,404).
                            l_pathFig.StartPoint = New Point(.Ew / 2 + w, 0)
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, .Eh / 2 + w), True))


                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)


                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' This OT path runs along x = Ew/2 from -w to Bh, in to Bw, on to y =
                            ' Eh/2, and then along that side to w before x = 0. Example: (500,-4),
                            ' (500,100), (100,100), (100,400), (-4,400).
                            l_pathFig.StartPoint = New Point(.Ew / 2, -w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(-w, .Eh / 2), True))


                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Groups part 4's two shapes, the last grouping in this layout.
                            cmdGroup_Click(Me, Nothing)

                        End If
                    End If
                ' BT equals ET but OT differs. The ET path takes the outer sides plus the
                ' stretches of the division side outside the opening, each ending w inside the
                ' opening's edge. The OT path cuts only the opening's inner edges and runs w past
                ' the division side at both ends.
                ElseIf .BT = .ET Then
                    If .Division = "2" Then

                        If .Parts.Contains("1") Then
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' Part 1's ET path starts on x = Ew/2 at w past Bh, goes round the
                            ' three outer sides, and ends on x = Ew/2 at w before Eh - Bh.
                            ' Example: (500,104), (500,0), (0,0), (0,800), (500,800), (500,696).
                            ' The stretch of x = 500 from 104 to 696 is left to the opening.
                            l_pathFig.StartPoint = New Point(.Ew / 2, .Bh + w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, .Eh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, .Eh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, .Eh - .Bh - w), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' This OT path cuts the opening's three inner edges. It runs from w
                            ' past x = Ew/2 at y Bh, in to Bw, on to Eh - Bh, and back out w past
                            ' Ew/2. Example: (504,100), (100,100), (100,700), (504,700). The ET
                            ' stubs end at 104 and 696, so they cross these edges at y 100 and
                            ' 700.
                            l_pathFig.StartPoint = New Point(.Ew / 2 + w, .Bh)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Eh - .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + w, .Eh - .Bh), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Groups part 1's ET and OT shapes.
                            cmdGroup_Click(Me, Nothing)
                        End If

                        If .Parts.Contains("2") Then
                            ' Part 2 sits at pel_distx = Ew/2 + l whether or not part 1 is drawn.
                            Dim pel_distx As Double = .Ew / 2 + l
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' This ET path starts on x = pel_distx at w before Eh - Bh, goes round
                            ' the outer sides, and ends on x = pel_distx at w past Bh. Example:
                            ' (550,696), (550,800), (1050,800), (1050,0), (550,0), (550,104).
                            l_pathFig.StartPoint = New Point(pel_distx, .Eh - .Bh - w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, .Eh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, .Eh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, .Bh + w), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' Example OT points: (546,700), (950,700), (950,100), (546,100). The
                            ' opening reaches pel_distx + Ew/2 - Bw, which is Bw short of the
                            ' outer side, as in the closed outline for part 2.
                            l_pathFig.StartPoint = New Point(pel_distx - w, .Eh - .Bh)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2 - .Bw, .Eh - .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2 - .Bw, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx - w, .Bh), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Groups part 2's ET and OT shapes.
                            cmdGroup_Click(Me, Nothing)

                        End If

                    Else
                        If .Parts.Contains("1") Then
                            ' Part 1 of four sits at y offset pel_disty.
                            Dim x As Double = .Ew / 2
                            Dim pel_disty As Double = .Eh / 2 + l
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' This ET path runs along y = pel_disty from w past Bw to 0, round the
                            ' two outer sides, and then along x = Ew/2 to w before pel_disty +
                            ' Oh/2. Example: (104,450), (0,450), (0,850), (500,850), (500,746).
                            l_pathFig.StartPoint = New Point(.Bw + w, pel_disty)
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, pel_disty), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, pel_disty + .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, pel_disty + .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, pel_disty + .Oh / 2 - w), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' This OT path cuts two edges of the opening. It runs from w before y
                            ' = pel_disty along x = Bw to pel_disty + Oh/2, then across to w past
                            ' x = Ew/2. Example: (100,446), (100,750), (504,750).
                            l_pathFig.StartPoint = New Point(.Bw, pel_disty - w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, pel_disty + .Oh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + w, pel_disty + .Oh / 2), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Groups part 1's ET and OT shapes.
                            cmdGroup_Click(Me, Nothing)
                        End If

                        If .Parts.Contains("2") Then
                            ' Part 2 of four is offset in both x and y.
                            Dim pel_distx As Double = .Ew / 2 + l
                            Dim pel_disty As Double = .Eh / 2 + l
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' This ET path runs along x = pel_distx from w before pel_disty +
                            ' Oh/2, round the far y and far x sides, and then along y = pel_disty
                            ' to w before pel_distx + Ow/2. Example: (550,746), (550,850),
                            ' (1050,850), (1050,450), (946,450).
                            l_pathFig.StartPoint = New Point(pel_distx, pel_disty + .Oh / 2 - w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, pel_disty + .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, pel_disty + .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, pel_disty), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2 - w, pel_disty), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' Example OT points: (546,750), (950,750), (950,446).
                            l_pathFig.StartPoint = New Point(pel_distx - w, pel_disty + .Oh / 2)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, pel_disty + .Oh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, pel_disty - w), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Groups part 2's ET and OT shapes.
                            cmdGroup_Click(Me, Nothing)

                        End If

                        If .Parts.Contains("3") Then
                            ' Part 3 of four sits at x offset pel_distx and y 0.
                            Dim pel_distx As Double = .Ew / 2 + l
                            Dim y As Double = .Eh / 2
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' This ET path runs along y = Eh/2 from w before pel_distx + Ow/2 to
                            ' the far x side, along that side to y 0, and across to pel_distx. It
                            ' then runs along x = pel_distx to w past Bh. Example: (946,400),
                            ' (1050,400), (1050,0), (550,0), (550,104).
                            l_pathFig.StartPoint = New Point(pel_distx + .Ow / 2 - w, .Eh / 2)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, .Bh + w), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' Example OT points: (950,404), (950,100), (546,100).
                            l_pathFig.StartPoint = New Point(pel_distx + .Ow / 2, .Eh / 2 + w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx - w, .Bh), True))

                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Groups part 3's ET and OT shapes.
                            cmdGroup_Click(Me, Nothing)
                        End If

                        If .Parts.Contains("4") Then
                            ' Part 4 of four sits at the origin.
                            Dim x As Double = .Ew / 2
                            Dim y As Double = .Eh / 2
                            DeselectAll()
                            Dim l_PathGeometry As New List(Of PathGeometry)
                            Dim l_pathGeo As New PathGeometry
                            Dim l_pathFig As New PathFigure

                            ' Example ET points: (500,104), (500,0), (0,0), (0,400), (104,400).
                            ' The division stubs on x = Ew/2 and y = Eh/2 each end w inside the
                            ' opening.
                            l_pathFig.StartPoint = New Point(.Ew / 2, .Bh + w)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, 0), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(0, .Eh / 2), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw + w, .Eh / 2), True))


                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            Dim tmpPel As New V000(l_PathGeometry)
                            Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                            l_PathGeometry.Clear()
                            l_pathGeo = New PathGeometry
                            l_pathFig = New PathFigure

                            ' Example OT points: (504,100), (100,100), (100,404).
                            l_pathFig.StartPoint = New Point(.Ew / 2 + w, .Bh)
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Bh), True))
                            l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Eh / 2 + w), True))


                            l_pathGeo.Figures.Add(l_pathFig)
                            l_PathGeometry.Add(l_pathGeo)

                            tmpPel = New V000(l_PathGeometry)

                            t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                            t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                            MyPassP.PassElements.Add(t)
                            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                            ' Groups part 4's two shapes, the last grouping in this layout.
                            cmdGroup_Click(Me, Nothing)
                        End If

                    End If


                End If
            ' Reached when the BT tool's CuttingAngle is not 90, or BT matches neither OT nor ET,
            ' and Division is "2". Each part gets four passes grouped together: ET over the outer
            ' sides, OT over the opening's inner edges, and two straight BT pieces on the division
            ' side outside the opening.
            ElseIf .Division = "2" Then
                '(Divisione Parallela A Lato Libero) Cartone Maxi
                If .Parts.Contains("1") Then
                    ' Part 1 of two.
                    Dim x As Double = .Ew / 2
                    Dim y As Double = .Eh / 2
                    DeselectAll()
                    Dim l_PathGeometry As New List(Of PathGeometry)
                    Dim l_pathGeo As New PathGeometry
                    Dim l_pathFig As New PathFigure

                    ' Example ET points: (504,0), (0,0), (0,800), (504,800), the same as in the
                    ' layout where BT equals OT.
                    l_pathFig.StartPoint = New Point(.Ew / 2 + w, 0)
                    l_pathFig.Segments.Add(New LineSegment(New Point(0, 0), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(0, .Eh), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + w, .Eh), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel As New V000(l_PathGeometry)
                    Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                    t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' This OT path cuts the opening's inner edges, with both ends w past x = Ew/2.
                    ' Example: (504,100), (100,100), (100,700), (504,700).
                    l_pathFig.StartPoint = New Point(.Ew / 2 + w, .Bh)
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Bh), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Bh + .Oh), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + w, .Bh + .Oh), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    ' tmpPel2 and t2 are separate names, but they go through the same Draw, Add
                    ' and SelectUIElement steps as t.
                    Dim tmpPel2 As New V000(l_PathGeometry)
                    Dim t2 = New PassElement(tmpPel2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                    t2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)

                    MyPassP.PassElements.Add(t2)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' The first BT piece lies on x = Ew/2, from w past the y = Eh edge to w inside
                    ' the opening's edge at Bh + Oh: (500,804) to (500,696).
                    l_pathFig.StartPoint = New Point(.Ew / 2, .Eh + w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, .Bh + .Oh - w), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line1 As New V000(l_PathGeometry)
                    ' Both straight pieces carry .BT, the code whose angle or mismatch sent
                    ' control to this layout.
                    Dim t_Line1 = New PassElement(tmpPel_Line1, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line1.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)

                    MyPassP.PassElements.Add(t_Line1)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' The second BT piece runs from w inside the opening's edge at Bh to w past y
                    ' = 0: (500,104) to (500,-4). Between y 104 and 696 the division side gets no
                    ' BT cut, because the opening lies there.
                    l_pathFig.StartPoint = New Point(.Ew / 2, .Bh + w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, 0 - w), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line2 As New V000(l_PathGeometry)
                    Dim t_Line2 = New PassElement(tmpPel_Line2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t_Line2)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                    ' Groups the four shapes selected since DeselectAll.
                    cmdGroup_Click(Me, Nothing)
                End If

                If .Parts.Contains("2") Then
                    ' Part 2 of two.
                    Dim pel_distx As Double = .Ew / 2 + l
                    Dim y As Double = .Eh / 2
                    DeselectAll()
                    Dim l_PathGeometry As New List(Of PathGeometry)
                    Dim l_pathGeo As New PathGeometry
                    Dim l_pathFig As New PathFigure

                    ' Example ET points: (546,800), (1050,800), (1050,0), (546,0).
                    l_pathFig.StartPoint = New Point(pel_distx - w, .Eh)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, .Eh), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, 0), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx - w, 0), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel As New V000(l_PathGeometry)
                    Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                    t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)

                    MyPassP.PassElements.Add(t)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' Example OT points: (546,700), (950,700), (950,100), (546,100), with the
                    ' opening out to pel_distx + Ew/2... measured as pel_distx + Ow/2.
                    l_pathFig.StartPoint = New Point(pel_distx - w, .Bh + .Oh)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, .Bh + .Oh), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, .Bh), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx - w, .Bh), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel2 As New V000(l_PathGeometry)
                    Dim t2 = New PassElement(tmpPel2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                    t2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)

                    MyPassP.PassElements.Add(t2)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' The BT pieces on x = pel_distx are (550,104) to (550,-4) here and (550,804)
                    ' to (550,696) next. They cover the same stretches as part 1's pieces, in
                    ' reverse order.
                    l_pathFig.StartPoint = New Point(pel_distx, .Bh + w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, -w), True))


                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line1 As New V000(l_PathGeometry)
                    Dim t_Line1 = New PassElement(tmpPel_Line1, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line1.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)

                    MyPassP.PassElements.Add(t_Line1)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    l_pathFig.StartPoint = New Point(pel_distx, .Eh + w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, .Bh + .Oh - w), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line2 As New V000(l_PathGeometry)
                    Dim t_Line2 = New PassElement(tmpPel_Line2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t_Line2)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                    ' Groups part 2's four shapes.
                    cmdGroup_Click(Me, Nothing)
                End If

            Else
                '(Divisione Perpendicolare A Lato Libero) Cartone Maxi
                If .Parts.Contains("1") Then
                    ' Part 1 of four. Its two BT pieces lie on the sides that border neighbouring
                    ' parts, x = Ew/2 and y = pel_disty.
                    Dim x As Double = .Ew / 2
                    Dim pel_disty As Double = .Eh / 2 + l
                    DeselectAll()
                    Dim l_PathGeometry As New List(Of PathGeometry)
                    Dim l_pathGeo As New PathGeometry
                    Dim l_pathFig As New PathFigure

                    ' Example ET points: (0,446), (0,850), (504,850).
                    l_pathFig.StartPoint = New Point(0, pel_disty - w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(0, pel_disty + .Eh / 2), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + w, pel_disty + .Eh / 2), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel As New V000(l_PathGeometry)
                    Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                    t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' Example OT points: (100,446), (100,750), (504,750).
                    l_pathFig.StartPoint = New Point(.Bw, pel_disty - w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, pel_disty + .Oh / 2), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2 + w, pel_disty + .Oh / 2), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel2 As New V000(l_PathGeometry)
                    Dim t2 = New PassElement(tmpPel2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                    t2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t2)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' This BT piece lies on x = Ew/2, from w past the far edge to w inside the
                    ' opening: (500,854) to (500,746).
                    l_pathFig.StartPoint = New Point(.Ew / 2, pel_disty + .Eh / 2 + w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, pel_disty + .Oh / 2 - w), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line1 As New V000(l_PathGeometry)
                    Dim t_Line1 = New PassElement(tmpPel_Line1, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line1.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t_Line1)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' This BT piece lies on y = pel_disty, from w inside the opening to w past x =
                    ' 0: (104,450) to (-4,450).
                    l_pathFig.StartPoint = New Point(.Bw + w, pel_disty)
                    l_pathFig.Segments.Add(New LineSegment(New Point(0 - w, pel_disty), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line2 As New V000(l_PathGeometry)
                    Dim t_Line2 = New PassElement(tmpPel_Line2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t_Line2)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                    ' Groups part 1's four shapes.
                    cmdGroup_Click(Me, Nothing)
                End If

                If .Parts.Contains("2") Then
                    ' Part 2 of four, offset in both x and y.
                    Dim pel_distx As Double = .Ew / 2 + l
                    Dim pel_disty As Double = .Eh / 2 + l
                    DeselectAll()
                    Dim l_PathGeometry As New List(Of PathGeometry)
                    Dim l_pathGeo As New PathGeometry
                    Dim l_pathFig As New PathFigure

                    ' Example ET points: (546,850), (1050,850), (1050,446).
                    l_pathFig.StartPoint = New Point(pel_distx - w, pel_disty + .Eh / 2)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, pel_disty + .Eh / 2), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, pel_disty - w), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel As New V000(l_PathGeometry)
                    Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                    t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' Example OT points: (546,750), (950,750), (950,446).
                    l_pathFig.StartPoint = New Point(pel_distx - w, pel_disty + .Oh / 2)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, pel_disty + .Oh / 2), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, pel_disty - w), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel2 As New V000(l_PathGeometry)
                    Dim t2 = New PassElement(tmpPel2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                    t2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t2)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' This BT piece lies on x = pel_distx: (550,854) to (550,746).
                    l_pathFig.StartPoint = New Point(pel_distx, pel_disty + .Eh / 2 + w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, pel_disty + .Oh / 2 - w), True))


                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line1 As New V000(l_PathGeometry)
                    Dim t_Line1 = New PassElement(tmpPel_Line1, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line1.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t_Line1)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' This BT piece lies on y = pel_disty: (1054,450) to (946,450).
                    l_pathFig.StartPoint = New Point(pel_distx + .Ew / 2 + w, pel_disty)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2 - w, pel_disty), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line2 As New V000(l_PathGeometry)
                    Dim t_Line2 = New PassElement(tmpPel_Line2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t_Line2)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                    ' Groups part 2's four shapes.
                    cmdGroup_Click(Me, Nothing)
                End If

                If .Parts.Contains("3") Then
                    ' Part 3 of four, at x offset pel_distx and y 0.
                    Dim pel_distx As Double = .Ew / 2 + l
                    Dim y As Double = .Eh / 2
                    DeselectAll()
                    Dim l_PathGeometry As New List(Of PathGeometry)
                    Dim l_pathGeo As New PathGeometry
                    Dim l_pathFig As New PathFigure

                    ' Example ET points: (1050,404), (1050,0), (546,0).
                    l_pathFig.StartPoint = New Point(pel_distx + .Ew / 2, .Eh / 2 + w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ew / 2, 0), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx - w, 0), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel As New V000(l_PathGeometry)
                    Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                    t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' Example OT points: (950,404), (950,100), (546,100).
                    l_pathFig.StartPoint = New Point(pel_distx + .Ow / 2, .Eh / 2 + w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2, .Bh), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx - w, .Bh), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel2 As New V000(l_PathGeometry)
                    Dim t2 = New PassElement(tmpPel2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                    t2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t2)

                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' This BT piece lies on y = Eh/2: (1054,400) to (946,400).
                    l_pathFig.StartPoint = New Point(pel_distx + .Ew / 2 + w, .Eh / 2)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx + .Ow / 2 - w, .Eh / 2), True))
                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line1 As New V000(l_PathGeometry)
                    Dim t_Line1 = New PassElement(tmpPel_Line1, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line1.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t_Line1)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' This BT piece lies on x = pel_distx: (550,104) to (550,-4).
                    l_pathFig.StartPoint = New Point(pel_distx, .Bh + w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(pel_distx, -w), True))
                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line2 As New V000(l_PathGeometry)
                    Dim t_Line2 = New PassElement(tmpPel_Line2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t_Line2)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                    ' Groups part 3's four shapes.
                    cmdGroup_Click(Me, Nothing)
                End If

                If .Parts.Contains("4") Then
                    ' Part 4 of four, at the origin.
                    Dim x As Double = .Ew / 2
                    Dim y As Double = .Eh / 2
                    DeselectAll()
                    Dim l_PathGeometry As New List(Of PathGeometry)
                    Dim l_pathGeo As New PathGeometry
                    Dim l_pathFig As New PathFigure

                    ' Example ET points: (504,0), (0,0), (0,404).
                    l_pathFig.StartPoint = New Point(.Ew / 2 + w, 0)
                    l_pathFig.Segments.Add(New LineSegment(New Point(0, 0), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(0, .Eh / 2 + w), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel As New V000(l_PathGeometry)
                    Dim t = New PassElement(tmpPel, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.ET}))
                    t.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t)
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' Example OT points: (504,100), (100,100), (100,404).
                    l_pathFig.StartPoint = New Point(.Ew / 2 + w, .Bh)
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Bh), True))
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Bw, .Eh / 2 + w), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel2 As New V000(l_PathGeometry)
                    Dim t2 = New PassElement(tmpPel2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.OT}))
                    t2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t2)

                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' This BT piece lies on y = Eh/2: (104,400) to (-4,400).
                    l_pathFig.StartPoint = New Point(.Bw + w, .Eh / 2)
                    l_pathFig.Segments.Add(New LineSegment(New Point(0 - w, .Eh / 2), True))

                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line1 As New V000(l_PathGeometry)
                    Dim t_Line1 = New PassElement(tmpPel_Line1, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line1.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t_Line1)


                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

                    l_PathGeometry.Clear()
                    l_pathGeo = New PathGeometry
                    l_pathFig = New PathFigure

                    ' This BT piece lies on x = Ew/2: (500,104) to (500,-4).
                    l_pathFig.StartPoint = New Point(.Ew / 2, .Bh + w)
                    l_pathFig.Segments.Add(New LineSegment(New Point(.Ew / 2, -w), True))
                    l_pathGeo.Figures.Add(l_pathFig)
                    l_PathGeometry.Add(l_pathGeo)

                    Dim tmpPel_Line2 As New V000(l_PathGeometry)
                    Dim t_Line2 = New PassElement(tmpPel_Line2, New List(Of Short)({1S}), New List(Of EnumClass.TypeOfCut)({EnumClass.TypeOfCut.normalCut}), New List(Of String)({.BT}))
                    t_Line2.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(t_Line2)

                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
                    ' Groups part 4's four shapes. When part 4 is drawn, this is the last change
                    ' the method makes.
                    cmdGroup_Click(Me, Nothing)
                End If

            End If
        End With
    End Sub

#End Region

End Class
