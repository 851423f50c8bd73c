' Builds a complete cutting layout for a window-style piece on CanvasPP in one call, from outer
' and opening sizes, a flap inclination, a thickness and three tool codes. BuildSFWizard creates
' ten PassElement objects in a fixed order: a closed outer contour, eight straight notch lines
' numbered by CutIndex 1 to 8, and a centred opening numbered 9. Each element is drawn on
' CanvasPP, added to MyPassP.PassElements and selected. Only after all ten are selected does it
' invoke cmdGroup_Click and then AggiornaInterfaccia. Every element receives the same one-entry
' oTools list holding GetMaxLayer's value.
Imports System.Windows.Media.Animation
Imports _0_WPFLibrary
Imports System.Threading.Thread
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.Windows.Controls.Primitives
Imports VStudioClass.EnumClass
Imports VStudioClass
Imports System.Windows
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Progetto sfinestre"
    ''' <summary>
    ''' Coordinates use L = ExtH / 3 + 15 mm as the width of each side flap. The central panel spans
    ''' x from L to L + ExtW and y from 0 to ExtH, the left flap spans x 0..L, and the right flap
    ''' spans x L + ExtW..2L + ExtW. Tickness sets the notch spacing and the strip at y ExtH..ExtH +
    ''' 4·Tickness, which lies between the panel and a second panel of height ExtH. Oval picks S002
    ''' instead of S001 for the opening.
    ''' </summary>
    Private Sub BuildSFWizard(ByVal ExtW As Double, ByVal ExtH As Double, ByVal OpenW As Double, ByVal OpenH As Double, ByVal Inclinazione As Double, ByVal Tickness As Double, ByVal OpToolCode As String, ByVal ExtToolCode As String, ByVal VToolCode As String, ByVal Oval As Boolean)
        Dim oPathFig As New PathFigure
        Dim oPG As PathGeometry
        Dim Geom As New List(Of PathGeometry)
        Dim LSeg As LineSegment
        Dim oStr As _0_WPFLibrary.V000
        Dim oTools As New List(Of Short)
        Dim oTypeCuts As New List(Of TypeOfCut)
        Dim oPCodes As New List(Of String)
        Dim oPE As PassElement
        Dim MaxLayer As Integer
        ' Read once. oTools is never cleared afterwards, so all ten elements share this value.
        MaxLayer = GetMaxLayer()
        Dim TolBF As Double
        ' Narrows the second panel by a further 2 mm on each side beyond the Tickness inset.
        TolBF = ConvertUM("mm", 2)
        Dim Dy As Double
        Dim ThickBlade As Double
        Dim Dx As Double
        ' Vertical drop of each flap's sloped edges over the flap width L, so those edges lie at
        ' Inclinazione degrees to the x axis. Example: ExtH 300 mm gives L = 115 mm; at 45° Dy =
        ' 115 mm, which leaves a straight flap end from y 115 to 185.
        Dy = (ExtH / 3 + ConvertUM("mm", 15)) * Math.Tan(Inclinazione * Math.PI / 180)
        ThickBlade = ConvertUM("mm", GetToolByCode(ExtToolCode).CalibrationThickness)
        ' A 90° cutting angle is handled separately because tan(90°) would make Dx enormous.
        ' Otherwise Dx is Tickness minus the blade's calibration thickness, times the tangent of
        ' the angle. Example: Tickness 20, blade 3 and 45° give Dx = 17.
        If GetToolByCode(ExtToolCode).CuttingAngle = 90 Then
            Dx = 0
        Else
            Dx = (Tickness - ThickBlade) * Math.Tan(GetToolByCode(ExtToolCode).CuttingAngle * Math.PI / 180)
        End If
        ' The outer contour starts at a corner of the second panel, goes round the right flap,
        ' along the bottom edge at y 0, round the left flap, and back up the second panel's other
        ' side. Dx is subtracted from right-hand x and top y values and added to left-hand x and
        ' bottom y values, which insets the path by the bevel offset.
        oPathFig = New PathFigure
        oPathFig.IsClosed = True
        oPathFig.StartPoint = New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW - Tickness - Dx - TolBF, 2 * ExtH + 4 * Tickness - Dx)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW - Tickness - Dx - TolBF, ExtH + 4 * Tickness), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW - Dx, ExtH + 4 * Tickness - Dx), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW - Dx, ExtH - Dx), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(2 * (ExtH / 3) + 2 * ConvertUM("mm", 15) + ExtW - Dx, ExtH - Dy - Dx), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(2 * (ExtH / 3) + 2 * ConvertUM("mm", 15) + ExtW - Dx, Dy + Dx), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW - Dx, 0 + Dx), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + Dx, 0 + Dx), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(0 + Dx, Dy + Dx), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(0 + Dx, ExtH - Dy - Dx), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + Dx, ExtH - Dx), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + Dx, ExtH + 4 * Tickness - Dx), True)
        oPathFig.Segments.Add(LSeg)
        ' The second panel's sides sit Tickness + TolBF inside the central panel's edges. Its foot
        ' at y ExtH + 4·Tickness keeps the full width, so the contour forms a step here.
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + Tickness + Dx + TolBF, ExtH + 4 * Tickness), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + Tickness + Dx + TolBF, 2 * ExtH + 4 * Tickness - Dx), True)
        oPathFig.Segments.Add(LSeg)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW - Tickness - Dx - TolBF, 2 * ExtH + 4 * Tickness - Dx), True)
        oPathFig.Segments.Add(LSeg)
        ' Geom holds exactly one geometry per element. It is cleared and refilled before each
        ' later V000 is built.
        oPG = New PathGeometry
        oPG.Figures.Add(oPathFig)
        Geom.Add(oPG)
        oStr = New _0_WPFLibrary.V000(Geom)
        oTools.Add(MaxLayer)
        oPCodes.Add(ExtToolCode)
        ' The outer contour is a full Cut with ExtToolCode. Only this element gets LiftBlade set.
        oTypeCuts.Add(TypeOfCut.Cut)
        oPE = New PassElement(oStr, oTools, oTypeCuts, oPCodes)
        oPE.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        oPE.LiftBlade = True
        MyPassP.PassElements.Add(oPE)
        ' Relies on the element just drawn being the last child of CanvasPP, so all ten elements
        ' end up selected before cmdGroup_Click runs.
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        oPathFig = New PathFigure
        oPathFig.IsClosed = False
        ' First notch line: horizontal at y ExtH + Tickness, running across the panel width from x
        ' L to L + ExtW.
        oPathFig.StartPoint = New Point(ExtH / 3 + ConvertUM("mm", 15), ExtH + Tickness)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW, ExtH + Tickness), True)
        oPathFig.Segments.Add(LSeg)
        oPG = New PathGeometry
        oPG.Figures.Add(oPathFig)
        Geom.Clear()
        Geom.Add(oPG)
        oStr = New _0_WPFLibrary.V000(Geom)
        ' Tool code and cut type switch to VToolCode and Notch here. They stay unchanged for
        ' CutIndex 1 through 8.
        oPCodes.Clear()
        oPCodes.Add(VToolCode)
        oTypeCuts.Clear()
        oTypeCuts.Add(TypeOfCut.Notch)
        oPE = New PassElement(oStr, oTools, oTypeCuts, oPCodes)
        oPE.CutIndex = 1
        oPE.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(oPE)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        oPathFig = New PathFigure
        oPathFig.IsClosed = False
        ' The second horizontal notch, at y ExtH + 3·Tickness, runs back from right to left. The
        ' vertical lines that follow also alternate direction within CutIndex 3–5 and within
        ' CutIndex 6–8.
        oPathFig.StartPoint = New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW, ExtH + 3 * Tickness)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15), ExtH + 3 * Tickness), True)
        oPathFig.Segments.Add(LSeg)
        oPG = New PathGeometry
        oPG.Figures.Add(oPathFig)
        Geom.Clear()
        Geom.Add(oPG)
        oStr = New _0_WPFLibrary.V000(Geom)
        oPE = New PassElement(oStr, oTools, oTypeCuts, oPCodes)
        oPE.CutIndex = 2
        oPE.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(oPE)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        oPathFig = New PathFigure
        oPathFig.IsClosed = False
        oPathFig.StartPoint = New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW, ExtH)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW, 0), True)
        oPathFig.Segments.Add(LSeg)
        oPG = New PathGeometry
        oPG.Figures.Add(oPathFig)
        Geom.Clear()
        Geom.Add(oPG)
        oStr = New _0_WPFLibrary.V000(Geom)
        oPE = New PassElement(oStr, oTools, oTypeCuts, oPCodes)
        oPE.CutIndex = 3
        oPE.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(oPE)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        oPathFig = New PathFigure
        oPathFig.IsClosed = False
        oPathFig.StartPoint = New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW + 3 * Tickness, 0)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) + ExtW + 3 * Tickness, ExtH), True)
        oPathFig.Segments.Add(LSeg)
        oPG = New PathGeometry
        oPG.Figures.Add(oPathFig)
        Geom.Clear()
        Geom.Add(oPG)
        oStr = New _0_WPFLibrary.V000(Geom)
        oPE = New PassElement(oStr, oTools, oTypeCuts, oPCodes)
        oPE.CutIndex = 4
        oPE.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(oPE)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        oPathFig = New PathFigure
        oPathFig.IsClosed = False
        oPathFig.StartPoint = New Point(ExtH / 3 + 2 * ConvertUM("mm", 15) + ExtW + 3 * Tickness, ExtH)
        LSeg = New LineSegment(New Point(ExtH / 3 + 2 * ConvertUM("mm", 15) + ExtW + 3 * Tickness, 0), True)
        oPathFig.Segments.Add(LSeg)
        oPG = New PathGeometry
        oPG.Figures.Add(oPathFig)
        Geom.Clear()
        Geom.Add(oPG)
        oStr = New _0_WPFLibrary.V000(Geom)
        oPE = New PassElement(oStr, oTools, oTypeCuts, oPCodes)
        oPE.CutIndex = 5
        oPE.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(oPE)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        oPathFig = New PathFigure
        oPathFig.IsClosed = False
        oPathFig.StartPoint = New Point(ExtH / 3 + ConvertUM("mm", 15), ExtH)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15), 0), True)
        oPathFig.Segments.Add(LSeg)
        oPG = New PathGeometry
        oPG.Figures.Add(oPathFig)
        Geom.Clear()
        Geom.Add(oPG)
        oStr = New _0_WPFLibrary.V000(Geom)
        oPE = New PassElement(oStr, oTools, oTypeCuts, oPCodes)
        oPE.CutIndex = 6
        oPE.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(oPE)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        oPathFig = New PathFigure
        oPathFig.IsClosed = False
        oPathFig.StartPoint = New Point(ExtH / 3 + ConvertUM("mm", 15) - 3 * Tickness, 0)
        LSeg = New LineSegment(New Point(ExtH / 3 + ConvertUM("mm", 15) - 3 * Tickness, ExtH), True)
        oPathFig.Segments.Add(LSeg)
        oPG = New PathGeometry
        oPG.Figures.Add(oPathFig)
        Geom.Clear()
        Geom.Add(oPG)
        oStr = New _0_WPFLibrary.V000(Geom)
        oPE = New PassElement(oStr, oTools, oTypeCuts, oPCodes)
        oPE.CutIndex = 7
        oPE.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(oPE)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        oPathFig = New PathFigure
        oPathFig.IsClosed = False
        oPathFig.StartPoint = New Point(ExtH / 3 - 3 * Tickness, ExtH)
        LSeg = New LineSegment(New Point(ExtH / 3 - 3 * Tickness, 0), True)
        oPathFig.Segments.Add(LSeg)
        oPG = New PathGeometry
        oPG.Figures.Add(oPathFig)
        Geom.Clear()
        Geom.Add(oPG)
        oStr = New _0_WPFLibrary.V000(Geom)
        oPE = New PassElement(oStr, oTools, oTypeCuts, oPCodes)
        oPE.CutIndex = 8
        oPE.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(oPE)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        Dim Punto As Point
        ' Top-left corner of the opening, placed so the opening is centred in the central panel.
        ' Example: L 115, ExtW 400, OpenW 200, ExtH 300 and OpenH 150 give (215, 75).
        Punto = New Point(ExtH / 3 + ConvertUM("mm", 15) + (ExtW - OpenW) / 2, (ExtH - OpenH) / 2)
        ' The shared lists are cleared first so the notch settings do not carry over. The opening
        ' is then a plain Cut with OpToolCode.
        oPCodes.Clear()
        oPCodes.Add(OpToolCode)
        oTypeCuts.Clear()
        oTypeCuts.Add(TypeOfCut.Cut)
        ' Both branches pass the same size, the factor 1, an empty list and the corner point; only
        ' the class differs.
        If Oval Then
            Dim oGeo As New S002(OpenW, OpenH, 1, New List(Of Double), Punto.X, Punto.Y)
            oPE = New PassElement(oGeo, oTools, oTypeCuts, oPCodes)
            oPE.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        Else
            Dim oGeo As New S001(OpenW, OpenH, 1, New List(Of Double), Punto.X, Punto.Y)
            oPE = New PassElement(oGeo, oTools, oTypeCuts, oPCodes)
            oPE.Draw(CanvasPP, updMatW.Text, updMatH.Text, VSettings.ShowPelLabel, True)
        End If
        ' CutIndex is assigned after Draw here, whereas the notch lines set it before drawing. The
        ' value 9 makes the opening the last numbered pass.
        oPE.CutIndex = 9
        MyPassP.PassElements.Add(oPE)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)


        ' Invoked directly with Nothing as the event arguments, once all ten elements are
        ' selected. AggiornaInterfaccia runs last.
        cmdGroup_Click(Me, Nothing)
        AggiornaInterfaccia()
    End Sub
#End Region

End Class
