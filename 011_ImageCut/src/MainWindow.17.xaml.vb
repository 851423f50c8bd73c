' Builds a box cutting layout from a menu command: the handler reads box dimensions, tool codes
' and cut types from a modal dialog, sizes the material, and redraws the canvas as eighteen
' straight cut lines. Each line becomes a one-segment PathGeometry, is wrapped in a V000 and a
' PassElement, is drawn on CanvasPP, and is added to MyPassP with its own CutIndex. The lines fall
' into four groups that reuse shared tool and cut-type lists. Six ToolP lines trace the base and
' fold lines, eight ToolA lines are offset into the flaps, two ToolB lines mark the top and bottom
' walls, and two lines from the configured cut tool mark the side walls. The previous elements and
' undo history are cleared first, and the pass width and height are set before any Draw call,
' because every Draw receives them.
Imports System.IO
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Xps.Packaging
Imports Microsoft.Win32
Imports VStudioClass
Imports VStudioWDLL
Imports _0_WPFLibrary
Imports System.Math


Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' This runs only after the modal dialog closes. If any of A, B, C or D is zero or negative,
    ''' the whole body is skipped and the canvas, pass and undo history stay as they were. Because
    ''' this uses And rather than AndAlso, all four properties are read even when an earlier test
    ''' already fails.
    ''' </summary>
    Private Sub mnuItemJapan_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemJapan.Click
        Dim frm As New frmTemplateScatolaJapan
        frm.ShowDialog()
        If frm.A > 0 And frm.B > 0 And frm.C > 0 And frm.D > 0 Then

            Dim A As Double = frm.A
            Dim B As Double = frm.B
            Dim C As Double = frm.C
            Dim D As Double = frm.D

            ' The three tool codes are resolved later through GetToolByCode. The side-wall tool is
            ' not chosen in the dialog; it is taken from ICSetting.CutTool.
            Dim ToolA As String = frm.ToolA
            Dim ToolP As String = frm.ToolP
            Dim ToolB As String = frm.ToolB
            Dim ToolLaterale As String = ICSetting.CutTool

            Dim LavA As EnumClass.TypeOfCut = frm.LavA
            Dim LavP As EnumClass.TypeOfCut = frm.LavP
            ' Visual Basic names are case-insensitive, so lavB is the same local as the LavB used
            ' for the top and bottom walls, and it is used again for the side walls.
            Dim lavB As EnumClass.TypeOfCut = frm.lavB

            Dim Thick As Double = frm.Thick
            ' bleed is the margin that offsets every coordinate below from the sheet edge. It is
            ' added twice to each overall dimension.
            Dim bleed As Double = ConvertUM("mm", 30)

            Dim AggA As Double = 0
            Dim AggP As Double = 0
            Dim AggB As Double = 0
            ' When MisureInterne is set, each Agg term equals Thick, so the wall positions and
            ' sheet size below grow by the material thickness. Otherwise the dimensions are used
            ' exactly as entered.
            If frm.MisureInterne = True Then
                AggA = Thick
                AggP = Thick
                AggB = Thick
            Else
                AggA = 0
                AggP = 0
                AggB = 0
            End If

            Dim ActualLayer As Integer
            Dim DeltaAngolo As Double
            Dim elemento As PassElement
            Dim pg As PathGeometry
            Dim pf As PathFigure
            Dim ls As LineSegment

            Dim ToolFondo As Tools
            Dim XFondo As Double

            Dim ToolAppoggio As Tools
            Dim XAppoggio As Double
            ' Clearing the list and resetting ActualUndoStep starts a new history, so undo cannot
            ' step back into the layout that is about to be discarded.
            ListForUndoRedo.Clear()
            ActualUndoStep = -1000

            'pulisco i canvas
            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()
            MyPassP.Path = ""
            dopNamePass.Content = ""

            ' This list is emptied along with the canvas and pass elements, so positions from the
            ' previous layout do not carry over.
            listaPosTeoricheCrocini.Clear()
            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()
            ' myPassP is the same member as MyPassP. Example: A=100, B=50, C=30 and MisureInterne
            ' off give Width = 160 + 2·bleed and Height = 100 + 60 + 2·bleed.
            myPassP.Width = 2 * frm.C + 2 * AggB + 2 * frm.B + 2 * AggA + 2 * bleed
            myPassP.Height = frm.A + AggP + 2 * frm.C + AggB + 2 * bleed
            lblMatWValue.Content = MyPassP.Width
            lblMatHValue.Content = MyPassP.Height

            CalcolaCanvasSize()

            pf = New PathFigure
            Dim pfs As New List(Of PathGeometry)
            Dim wpFl As _0_WPFLibrary.V000
            Dim LayersList As New List(Of Short)
            Dim TipiTaglioList As New List(Of EnumClass.TypeOfCut)
            Dim ListaCodTools As New List(Of String)
            ' Every element goes on this single layer. LayersList holds only this value and is
            ' never cleared, so all eighteen cuts share it.
            ActualLayer = GetMaxLayer()

            ' DeltaAngolo widens or narrows the horizontal base cuts 2, 4, 15 and 16 at both ends.
            ' With Thick=2: if both tools cut at 90°, each end extends by 2. If ToolA is at 90°
            ' and ToolP is not, each end shrinks by 2. If ToolA is not at 90°, the value is 0
            ' whatever ToolP is.
            If GetToolByCode(ToolA).CuttingAngle = 90 And GetToolByCode(ToolP).CuttingAngle = 90 Then
                DeltaAngolo = Thick
            ElseIf GetToolByCode(ToolA).CuttingAngle = 90 And Not GetToolByCode(ToolP).CuttingAngle = 90 Then
                DeltaAngolo = -Thick
            Else
                DeltaAngolo = 0
            End If

            ' This is the first group: six ToolP cuts with cut type LavP. Each of cuts 1 to 4
            ' starts where the previous one ended, shifted only by DeltaAngolo. Cut 1 runs up the
            ' base's right edge, 2 left along its top, 3 down its left edge and 4 right along its
            ' bottom. Cuts 5 and 6 are further vertical lines to the right, drawn in opposite
            ' directions.
            LayersList.Add(CShort(ActualLayer))
            ListaCodTools.Add(ToolP)
            TipiTaglioList.Add(LavP)
            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Example with Agg 0, A=100, B=50, C=30, D=5: the start is x = 75 + bleed, y = 130 +
            ' bleed, and the cut rises to y = 30 + bleed, the base's top edge.
            pf.StartPoint = New Point(B + C + bleed + AggA * 2 + AggB - D, A + 2 * AggP + C + AggB + bleed)
            ls = New LineSegment(New Point(B + C + bleed + AggA * 2 + AggB - D, C + AggB + bleed), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            ' A new PathGeometry and PathFigure are created for each cut. The single pfs list is
            ' cleared and refilled so that it holds only the current geometry when the V000 is
            ' built.
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            ' Every PassElement is given the same LayersList, TipiTaglioList and ListaCodTools
            ' objects. The code clears and refills the last two between tool groups.
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            ' Draw receives the pass size set above. CutIndex is assigned after drawing, and its
            ' numbers do not follow the order in which elements are added.
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 1
            MyPassP.PassElements.Add(elemento)


            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Both ends move outward by DeltaAngolo: the start lies past the base's right edge and
            ' the end lies past its left edge.
            pf.StartPoint = New Point(B + C + bleed + AggA * 2 + AggB + DeltaAngolo - D, C + AggB + bleed)
            ls = New LineSegment(New Point(C + AggB + bleed - DeltaAngolo - D, C + AggB + bleed), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 2
            MyPassP.PassElements.Add(elemento)


            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Cut 3 runs down the left edge at x = C + AggB + bleed - D and ends at the
            ' bottom-left corner where cut 4 begins.
            pf.StartPoint = New Point(C + AggB + bleed - D, C + AggB + bleed)
            ls = New LineSegment(New Point(C + AggB + bleed - D, A + 2 * AggP + C + AggB + bleed), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 3
            MyPassP.PassElements.Add(elemento)


            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            pf.StartPoint = New Point(C + AggB + bleed - DeltaAngolo - D, A + 2 * AggP + C + AggB + bleed)
            ls = New LineSegment(New Point(B + C + 2 * AggA + AggB + bleed + DeltaAngolo - D, A + 2 * AggP + C + AggB + bleed), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 4
            MyPassP.PassElements.Add(elemento)


            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' With MisureInterne on, the 2·AggP term moves this line right by twice the thickness.
            ' With Agg 0 and the example values, x = 105 + bleed.
            pf.StartPoint = New Point(B + 2 * C + bleed + 2 * AggA + AggB - D + 2 * AggP, A + 2 * AggP + C + AggB + bleed)
            ls = New LineSegment(New Point(B + 2 * C + bleed + 2 * AggA + AggB - D + 2 * AggP, C + AggB + bleed), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 5
            MyPassP.PassElements.Add(elemento)


            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' With Agg 0 and the example values, x = 2·50 + 2·30 - 5 = 155 + bleed, and the line
            ' runs downward.
            pf.StartPoint = New Point(2 * B + 2 * C + bleed + 4 * AggA + AggB - D + 2 * AggP, C + AggB + bleed)
            ls = New LineSegment(New Point(2 * B + 2 * C + bleed + 4 * AggA + AggB - D + 2 * AggP, A + 2 * AggP + C + AggB + bleed), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 6
            MyPassP.PassElements.Add(elemento)


            ToolFondo = GetToolByCode(ToolA)
            ' XFondo is the inset of the ToolA flap cuts, computed as Thick × K/10 ÷ tan(angle).
            ' Example: Thick=2, KResizingDiritto=10 and 45° give 2. At 90° the tangent of PI/2 is
            ' enormous in Double, so XFondo is about 0. At 0° the tangent is 0 and the division
            ' gives an infinite Double instead of throwing.
            XFondo = Thick * (ToolFondo.KResizingDiritto / 10) / Tan(ToolFondo.CuttingAngle * PI / 180)


            ' In the second group the tool and cut-type lists now hold only ToolA and LavA.
            ' LayersList is untouched.
            ListaCodTools.Clear()
            TipiTaglioList.Clear()

            ListaCodTools.Add(ToolA)
            TipiTaglioList.Add(LavA)

            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Cuts 10, 9, 8 and 7 work around the right-hand corners of the base. The vertical
            ' ones sit XFondo left of the base's right edge and run from the base edge line to the
            ' outer panels. The horizontal ones sit XFondo inside the base's bottom and top edges
            ' and run to the right.
            pf.StartPoint = New Point(B + 2 * AggA + bleed + C + AggB - XFondo - D, A + 2 * AggP + 2 * C + 2 * AggB + bleed + AggP)
            ls = New LineSegment(New Point(B + 2 * AggA + bleed + C + AggB - XFondo - D, A + 2 * AggP + C + AggB + bleed), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 10
            MyPassP.PassElements.Add(elemento)


            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Cut 9 lies XFondo above the base's bottom edge and runs right to x = 2B + 2C + bleed
            ' (plus Agg terms).
            pf.StartPoint = New Point(B + 2 * AggA + bleed + C + AggB - D, A + 2 * AggP + C + AggB + bleed - XFondo)
            ls = New LineSegment(New Point(2 * B + 4 * AggA + bleed + 2 * C + 2 * AggB + 2 * AggP, A + 2 * AggP + C + AggB + bleed - XFondo), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 9
            MyPassP.PassElements.Add(elemento)

            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Cut 8 is the top counterpart of cut 9. It lies XFondo below the base's top edge and
            ' is drawn right to left, so it ends near where cut 7 begins.
            pf.StartPoint = New Point(2 * B + 4 * AggA + bleed + 2 * C + 2 * AggB + 2 * AggP, C + AggB + bleed + XFondo)
            ls = New LineSegment(New Point(B + 2 * AggA + bleed + C + AggB - D, C + AggB + bleed + XFondo), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 8
            MyPassP.PassElements.Add(elemento)

            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            pf.StartPoint = New Point(B + 2 * AggA + bleed + C + AggB - XFondo - D, C + AggB + bleed)
            ls = New LineSegment(New Point(B + 2 * AggA + bleed + C + AggB - XFondo - D, bleed), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 7
            MyPassP.PassElements.Add(elemento)

            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Cuts 14, 13, 12 and 11 mirror the previous four around the left corners. They are
            ' inset XFondo right of the left edge and XFondo inside the top and bottom edges, and
            ' the horizontal ones reach x = bleed.
            pf.StartPoint = New Point(bleed + C + AggB + XFondo - D, bleed)
            ls = New LineSegment(New Point(bleed + C + AggB + XFondo - D, bleed + C + AggB), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 14
            MyPassP.PassElements.Add(elemento)


            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            pf.StartPoint = New Point(bleed + C + AggB - D, bleed + C + AggB + XFondo)
            ls = New LineSegment(New Point(bleed, bleed + C + AggB + XFondo), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 13
            MyPassP.PassElements.Add(elemento)

            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            pf.StartPoint = New Point(bleed, bleed + C + AggB + A + 2 * AggP - XFondo)
            ls = New LineSegment(New Point(bleed + C + AggB - D, bleed + C + AggB + A + 2 * AggP - XFondo), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 12
            MyPassP.PassElements.Add(elemento)

            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            pf.StartPoint = New Point(bleed + C + AggB + XFondo - D, bleed + C + AggB + A + 2 * AggP)
            ls = New LineSegment(New Point(bleed + C + AggB + XFondo - D, bleed + 2 * C + 2 * AggB + A + 2 * AggP + AggP), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 11
            MyPassP.PassElements.Add(elemento)

            'Parete Esterna
            ToolAppoggio = GetToolByCode(ToolB)
            ' The offset uses the same formula as XFondo, with ToolB's factor and angle, so the
            ' 90° and 0° cases behave the same way.
            XAppoggio = Thick * (ToolAppoggio.KResizingDiritto / 10) / Tan(ToolAppoggio.CuttingAngle * PI / 180)
            pfs.Clear()
            ListaCodTools.Clear()
            TipiTaglioList.Clear()

            ' The outer top and bottom walls take ToolB and LavB. Their inset comes from the ToolB
            ' offset computed just above.
            ListaCodTools.Add(ToolB)
            TipiTaglioList.Add(LavB)

            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Cut 15 lies at y = bleed + XAppoggio - AggP: the tool offset moves it down, and
            ' MisureInterne moves it up by the thickness. Like cut 2, its span is widened by
            ' DeltaAngolo.
            pf.StartPoint = New Point(bleed + C + AggB + B + 2 * AggA + DeltaAngolo - D, bleed + XAppoggio - AggP)
            ls = New LineSegment(New Point(bleed + C + AggB - DeltaAngolo - D, bleed + XAppoggio - AggP), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 15
            MyPassP.PassElements.Add(elemento)


            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' This is the bottom counterpart of cut 15. With Agg 0 and the example values, y = 160
            ' + bleed - XAppoggio.
            pf.StartPoint = New Point(bleed + C + AggB - DeltaAngolo - D, bleed + 2 * C + 2 * AggB + A + 2 * AggP - XAppoggio + AggP)
            ls = New LineSegment(New Point(bleed + C + AggB + B + 2 * AggA + DeltaAngolo - D, bleed + 2 * C + 2 * AggB + A + 2 * AggP - XAppoggio + AggP), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 16
            MyPassP.PassElements.Add(elemento)

            'parete esterna laterale
            ToolAppoggio = GetToolByCode(ToolLaterale)
            ' XAppoggio is recomputed from the side tool, overwriting ToolB's value. Cuts 15 and
            ' 16 must therefore be built before this line.
            XAppoggio = Thick * (ToolAppoggio.KResizingDiritto / 10) / Tan(ToolAppoggio.CuttingAngle * PI / 180)
            pfs.Clear()
            ListaCodTools.Clear()
            TipiTaglioList.Clear()

            ListaCodTools.Add(ToolLaterale)
            ' The side walls reuse the top and bottom walls' cut type. Only the tool differs.
            TipiTaglioList.Add(lavB)

            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Cut 17 runs up the far right side, inset XAppoggio from x = bleed + 2C + 2B (plus
            ' Agg terms). With the example values, x = 160 + bleed - XAppoggio.
            pf.StartPoint = New Point(bleed + 2 * C + 2 * AggB + 2 * B + 4 * AggA - XAppoggio + AggP * 2, bleed + C + AggB + A + 2 * AggP)
            ls = New LineSegment(New Point(bleed + 2 * C + 2 * AggB + 2 * B + 4 * AggA - XAppoggio + AggP * 2, bleed + C + AggB), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 17
            MyPassP.PassElements.Add(elemento)

            pg = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Cut 18 mirrors cut 17 on the left, inset XAppoggio from the bleed, and runs top to
            ' bottom over the base height.
            pf.StartPoint = New Point(bleed + XAppoggio, bleed + C + AggB)
            ls = New LineSegment(New Point(bleed + XAppoggio, bleed + C + AggB + A + 2 * AggP), True)
            pf.Segments.Add(ls)
            pg.Figures.Add(pf)
            pfs.Clear()
            pfs.Add(pg)
            wpFl = New _0_WPFLibrary.V000(pfs)
            elemento = New PassElement(wpFl, LayersList, TipiTaglioList, ListaCodTools, True, Nothing)
            elemento.Draw(CanvasPP, (MyPassP.Width), MyPassP.Height, True)
            elemento.CutIndex = 18
            MyPassP.PassElements.Add(elemento)
            ' FaceDownCut is set only after all eighteen elements have been added.
            MyPassP.FaceDownCut = True

            ' The interface refresh runs once the pass is complete, so it sees every element. Info
            ' and Dima are set only after it.
            AggiornaInterfaccia()
            MyPassP.Info = "Jewellery Case"
            Dima = False
        End If
    End Sub


End Class
