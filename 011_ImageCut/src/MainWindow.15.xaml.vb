' Builds a lined-box cutting template on the passepartout sheet from the sizes and tools chosen in
' a dialog. The click handler reads the box sizes A, B and C, the material thickness and three
' tool/cut-type pairs, and derives offsets from the thickness. It then resizes the sheet and
' creates straight-line PassElements in three groups: fold lines with tool P, corner cuts with
' tool A and outer flap edges with tool B. Every element is drawn on CanvasPP using the sheet's
' final width and height and added to MyPassP.PassElements, so the sheet must be sized before the
' first element is made. The CutIndex given to each element sets the cutting order, and the Vlungo
' option both reorders the groups and lengthens the fold lines across the flaps.
#Region "Imports"

Imports VStudioClass
Imports VStudioWDLL
Imports VStudioWDLL.GestioneXML
Imports QRCodeEncoderDecoderLibrary
Imports dorvoNix
Imports System.Windows
Imports System
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports VStudioWDLL.UtilityGrafica
Imports _0_WPFLibrary
Imports System.Printing
Imports System.Windows.Xps.Serialization
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Drawing.Printing
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Windows.Xps.Writing
Imports VStudioWDLL.GestioneEventi
Imports VStudioWDLL.AggiornamentoInterfaccia
Imports VStudioWDLL.Generatori
Imports VStudioWDLL.FunzioniGrafiche
Imports VStudioWDLL.PassepartoutFunction
#End Region
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Runs only when the dialog returns positive A, B and C; otherwise the sheet is left
    ''' unchanged. All coordinates are canvas units, with y growing downwards. The base rectangle
    ''' spans x from Scorr + C + Y_Start_Buco to that value plus B + 2*XStart, and y from Scorr + C
    ''' + Y_Start_Buco to that value plus A + 2*MaxY. Flaps of depth C + Y_Start_Buco surround it,
    ''' and Scorr is a margin around the whole outline.
    ''' </summary>
    Private Sub mnuItemIntern_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemIntern.Click
        Dim frmES As New frmTemplateInternoScatola
        Dim A As Double
        Dim B As Double
        Dim C As Double
        Dim ToolA As String
        Dim ToolP As String
        Dim ToolB As String
        Dim LavA As EnumClass.TypeOfCut
        Dim LavP As EnumClass.TypeOfCut
        Dim lavB As EnumClass.TypeOfCut

        Dim Spessore As Double
        Dim Scorr As Double

        Dim Y_Start_Buco As Double = 0
        Dim XStart As Double = 0
        Dim MaxY As Double = 0

        ' ShowDialog blocks until the dialog closes; its return value is not read, so the size
        ' test below alone decides whether the template is built.
        frmES.ShowDialog()


        ' And evaluates all three tests; a zero or negative value in any size skips the whole
        ' build, including the clearing of the current sheet.
        If frmES.A > 0 And frmES.B > 0 And frmES.C > 0 Then


            ' A and B become the vertical and horizontal sides of the base rectangle and C the
            ' flap depth, as the coordinates below show.
            A = frmES.A
            B = frmES.B
            C = frmES.C
            '
            ToolA = frmES.ToolA
            ToolP = frmES.ToolP
            ToolB = frmES.ToolB

            LavA = frmES.LavA
            LavP = frmES.LavP
            lavB = frmES.lavB
            '
            Spessore = frmES.Thick
            ' Scorr is a 25 mm margin converted to the current unit; every position below is
            ' measured from it, and it appears twice in each sheet dimension.
            Scorr = ConvertUM("mm", 25)

            XStart = 0
            MaxY = 0
            Y_Start_Buco = 0

            'determino lo scorrimenti delle fustelle sopra e sotto al passepartout
            If frmES.MisureInterne = True Then

                ' With inner measures the outline grows by the thickness: a CutAndCrease fold
                ' takes half of it for each offset, any other cut type the full thickness. Example
                ' with thickness 2: crease gives Y_Start_Buco = XStart = MaxY = 1, otherwise all
                ' three are 2.
                If LavP = EnumClass.TypeOfCut.CutAndCrease Then
                    Y_Start_Buco = Spessore / 2
                    XStart = Spessore / 2
                    MaxY = Spessore / 2
                Else

                    XStart = Spessore 'Lo scorrimento sopra dell'A è proprio il suo spessore
                    MaxY = Spessore
                    Y_Start_Buco = Spessore

                End If

            Else

                ' With outer measures a crease pulls the outline inwards: thickness 2 gives
                ' Y_Start_Buco = -1 and XStart = MaxY = -2. Any other fold type leaves all three
                ' at 0, so the entered sizes are used unchanged.
                If LavP = EnumClass.TypeOfCut.CutAndCrease Then
                    Y_Start_Buco = -Spessore / 2
                    XStart = -Spessore
                    MaxY = -Spessore
                Else

                    XStart = 0
                    MaxY = 0
                    Y_Start_Buco = 0

                End If

            End If

            ' The undo history is emptied and its step counter reset before the sheet is replaced,
            ' so no earlier step can be replayed onto the new template.
            ListForUndoRedo.Clear()
            ActualUndoStep = -1000
            '
            'pulisco il passepartout
            CanvasPP.Children.Clear()
            ' The sheet is emptied both on screen and in its element list, and its path, displayed
            ' name and the listaPosTeoricheCrocini list are reset.
            MyPassP.PassElements.Clear()
            MyPassP.Path = ""
            dopNamePass.Content = ""
            listaPosTeoricheCrocini.Clear()

            'pulisco il passepartout
            CanvasPP.Children.Clear()
            ' The width below adds B, two flap depths C, twice Y_Start_Buco, twice XStart and
            ' twice Scorr. Example with A = 100, B = 80, C = 50, thickness 2 (inner measures, no
            ' crease, so all offsets 2) and Scorr taken as 25: 100 + 4 + 80 + 4 + 50 = 238.
            MyPassP.PassElements.Clear()


            'Dimensiono il passepartout
            MyPassP.Width = (2 * C) + (2 * Y_Start_Buco) + B + (2 * XStart) + (2 * Scorr)

            ' Height for the same example: 100 + 4 + 100 + 4 + 50 = 258. Width and height are set
            ' before any element is drawn, because every Draw call below receives them.
            MyPassP.Height = A + (2 * MaxY) + (2 * C) + (2 * Y_Start_Buco) + (2 * Scorr)

            ' The computed sheet size is shown in the two labels before CalcolaCanvasSize refits
            ' the canvas to it.
            lblMatWValue.Content = MyPassP.Width
            lblMatHValue.Content = MyPassP.Height

            'Aggiornamento Grafico
            'Adatta Canvas
            CalcolaCanvasSize()

            Dim pf As New PathFigure
            Dim ls As LineSegment
            Dim p As PathGeometry
            Dim lista As New List(Of PathGeometry)
            Dim curve As V000
            ' CxCutIndex, CxCutType and CxTool are passed to every PassElement constructor below.
            ' CxCutIndex keeps one entry, the current highest layer, for the whole method, while
            ' the tool and cut-type lists are refilled for each group: P first, then A, then B.
            Dim CxCutIndex As New List(Of Int16)
            Dim CxCutType As New List(Of EnumClass.TypeOfCut)
            Dim CxTool As New List(Of String)
            Dim PassE As PassElement
            ' GetMaxLayer runs once, so every element of this template is given the same layer
            ' value.
            Dim MaxLayer As Integer = GetMaxLayer()

            Dim YOffsetCrocini As Double  'Offset dinamico.. mi serve perche il datasend tagliato di 1 mm non venga disegnato sul passe



            ' YOffsetCrocini pushes the fold and corner lines outside the base rectangle. It is
            ' the thickness when both the A and P tools cut at 90 degrees, minus the thickness
            ' when only A does, and 0 otherwise. With thickness 2 and both tools at 90, each
            ' horizontal fold line gains 2 units at each end.
            If GetToolByCode(ToolA).CuttingAngle = 90 And _
               GetToolByCode(ToolP).CuttingAngle = 90 Then

                YOffsetCrocini = Spessore 'passe - passe - fustella + margine
            ElseIf GetToolByCode(ToolA).CuttingAngle = 90 And _
                   GetToolByCode(ToolP).CuttingAngle <> 90 Then
                YOffsetCrocini = -Spessore 'passe - fustella - cawww + Margine
            Else
                YOffsetCrocini = 0
            End If

            'Aggiungo a Lista Utensi PAsseElement il mio utensile
            CxCutIndex.Add(MaxLayer)
            ' Group one uses tool P with cut type LavP and makes the four fold lines around the
            ' base rectangle.
            CxTool.Add(ToolP)
            CxCutType.Add(LavP)

            'utilizzo un dummy passElement per dargli la giusta disposizione di elementi
            If frmES.Vlungo = True Then 'la disposizione sul passe a rotolamento avviene diversamente


                ' With Vlungo the fold lines cross the flaps to their outer outline with a further
                ' 5 mm overshoot, reduced by Y_Start_Buco and, on horizontal lines, widened by
                ' YOffsetCrocini. They take cut order 9 to 12 in CuttingGroup 2, after the corner
                ' cuts.
                p = New PathGeometry

                pf = New PathFigure
                pf.IsClosed = False
                ' Right fold line, vertical at the right side of the base rectangle, drawn upwards
                ' from below the bottom flap to above the top flap.
                pf.StartPoint = New Point(B + C + Scorr + (2 * XStart) + Y_Start_Buco, A + (2 * MaxY) + (2 * C) + Y_Start_Buco + Scorr + ConvertUM("mm", 5))
                ls = New LineSegment(New Point(B + C + Scorr + (2 * XStart) + Y_Start_Buco, Y_Start_Buco + Scorr - ConvertUM("mm", 5)), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)
                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ' Draw receives the final sheet size computed above; CutIndex and CuttingGroup are
                ' assigned after the element is drawn.
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)

                PassE.CutIndex = 9
                ' Apertures(0) is indexed directly, so this relies on the constructor having
                ' produced at least one aperture from the curve.
                PassE.Apertures(0).CuttingGroup = 2
                MyPassP.PassElements.Add(PassE)

                p = New PathGeometry

                pf = New PathFigure
                pf.IsClosed = False
                ' Top fold line, horizontal at the top side of the base rectangle, drawn right to
                ' left and extended by YOffsetCrocini plus 5 mm at both ends.
                pf.StartPoint = New Point(B + (2 * C) + Scorr + (2 * XStart) + Y_Start_Buco + YOffsetCrocini + ConvertUM("mm", 5), C + Y_Start_Buco + Scorr)
                ls = New LineSegment(New Point(Y_Start_Buco + Scorr - YOffsetCrocini - ConvertUM("mm", 5), C + Y_Start_Buco + Scorr), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = 10
                PassE.Apertures(0).CuttingGroup = 2
                MyPassP.PassElements.Add(PassE)


                p = New PathGeometry

                pf = New PathFigure
                pf.IsClosed = False
                ' Left fold line, drawn top to bottom, which is the reverse direction of the right
                ' one.
                pf.StartPoint = New Point(C + Y_Start_Buco + Scorr, Y_Start_Buco + Scorr - ConvertUM("mm", 5))
                ls = New LineSegment(New Point(C + Y_Start_Buco + Scorr, A + (2 * MaxY) + (2 * C) + Y_Start_Buco + Scorr + ConvertUM("mm", 5)), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = 11
                PassE.Apertures(0).CuttingGroup = 2
                MyPassP.PassElements.Add(PassE)


                p = New PathGeometry

                pf = New PathFigure
                pf.IsClosed = False
                ' Bottom fold line, drawn left to right, so the four lines run in the sequence
                ' right, top, left, bottom.
                pf.StartPoint = New Point(Y_Start_Buco + Scorr - YOffsetCrocini - ConvertUM("mm", 5), A + (2 * MaxY) + C + Y_Start_Buco + Scorr)
                ls = New LineSegment(New Point(B + (2 * C) + Scorr + (2 * XStart) + Y_Start_Buco + YOffsetCrocini + ConvertUM("mm", 5), A + (2 * MaxY) + C + Y_Start_Buco + Scorr), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = 12
                PassE.Apertures(0).CuttingGroup = 2
                MyPassP.PassElements.Add(PassE)


            Else

                ' Without Vlungo the fold lines stay on the base rectangle and are cut first, as
                ' order 1 to 4, with no CuttingGroup assigned.
                p = New PathGeometry

                pf = New PathFigure
                pf.IsClosed = False
                ' Right fold line, from the bottom-right corner to the top-right corner of the
                ' base rectangle.
                pf.StartPoint = New Point(B + C + Scorr + (2 * XStart) + Y_Start_Buco, A + (2 * MaxY) + C + Y_Start_Buco + Scorr) 'start point
                ls = New LineSegment(New Point(B + C + Scorr + (2 * XStart) + Y_Start_Buco, C + Y_Start_Buco + Scorr), True) 'end point
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = 1 'Ordine di taglio
                MyPassP.PassElements.Add(PassE)

                p = New PathGeometry

                pf = New PathFigure
                pf.IsClosed = False
                ' Top fold line, right to left; only this line and the bottom fold line are
                ' lengthened, by YOffsetCrocini at each end.
                pf.StartPoint = New Point(B + C + Scorr + (2 * XStart) + Y_Start_Buco + YOffsetCrocini, C + Y_Start_Buco + Scorr)
                ls = New LineSegment(New Point(C + Y_Start_Buco + Scorr - YOffsetCrocini, C + Y_Start_Buco + Scorr), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)


                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = 2
                MyPassP.PassElements.Add(PassE)

                p = New PathGeometry

                pf = New PathFigure
                pf.IsClosed = False
                ' Left fold line, from the top-left corner down to the bottom-left corner.
                pf.StartPoint = New Point(C + Y_Start_Buco + Scorr, C + Y_Start_Buco + Scorr)
                ls = New LineSegment(New Point(C + Y_Start_Buco + Scorr, A + (2 * MaxY) + C + Y_Start_Buco + Scorr), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)


                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = 3
                MyPassP.PassElements.Add(PassE)


                p = New PathGeometry

                pf = New PathFigure
                pf.IsClosed = False
                ' Bottom fold line, left to right, carrying the same YOffsetCrocini extension as
                ' the top line.
                pf.StartPoint = New Point(C + Y_Start_Buco + Scorr - YOffsetCrocini, A + (2 * MaxY) + C + Y_Start_Buco + Scorr)
                ls = New LineSegment(New Point(B + C + Scorr + (2 * XStart) + Y_Start_Buco + YOffsetCrocini, A + (2 * MaxY) + C + Y_Start_Buco + Scorr), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)


                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = 4
                MyPassP.PassElements.Add(PassE)

            End If

            'disegno linee lato APERTURA
            Dim myToolA As Tools
            Dim XDiffToolCorrectionAllaApertura As Double

            myToolA = GetToolByCode(ToolA)
            ' Thickness correction for tool A: thickness times KResizingDiritto/10, divided by the
            ' tangent of the cutting angle. Example: thickness 2, KResizingDiritto 10 and angle 45
            ' give 2 * 1 / 1 = 2. At 90 degrees the tangent is huge, so the value is practically
            ' 0.
            XDiffToolCorrectionAllaApertura = Spessore * (myToolA.KResizingDiritto / 10) / Math.Tan(myToolA.CuttingAngle * Math.PI / 180)


            ' The shared tool and cut-type lists now describe tool A, while CxCutIndex keeps its
            ' single layer entry.
            CxTool.Clear()
            CxCutType.Clear()
            CxTool.Add(ToolA)
            CxCutType.Add(LavA)

            Dim ValoreDibaseDDestraUP As Double

            ' Corner and edge cuts run 10 mm beyond the flap outline into the Scorr margin; with
            ' Scorr at 25 mm, 15 mm of margin remain outside them.
            ValoreDibaseDDestraUP = ConvertUM("mm", 10)

            ' When tool A cuts at 90 degrees, the eight corner cuts lie on the base rectangle
            ' sides shifted outward by YOffsetCrocini. At any other angle the second branch keeps
            ' them on the rectangle sides themselves.
            If myToolA.CuttingAngle = 90 Then  'se l'utensile A è a 90

                Dim Ordine As Integer
                Dim Asterisk As String

                ' Order example: with Vlungo the A cuts take 1 to 8, the folds 9 to 12 and the B
                ' edges 13 to 16. Without Vlungo the folds take 1 to 4 and the A cuts 5 to 12,
                ' followed by the same 13 to 16. Asterisk becomes the CuttingGroup of each A cut.
                If frmES.Vlungo = True Then
                    Ordine = 1
                    Asterisk = "1"
                Else
                    Ordine = 5
                    Asterisk = ""
                End If


                ''punto d iappoggio per gli angoli
                Dim CorrAng As Double
                ' CorrAng is 0, so each + CorrAng and - CorrAng below leaves its coordinate
                ' unchanged.
                CorrAng = 0

                'estremita ang 1 destra  per layer 1 = DATASEND_ANGOLO1DX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Bottom-right corner, vertical cut: from 10 mm past the bottom flap outline up to
                ' the bottom side of the base rectangle, along its shifted right side.
                pf.StartPoint = New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco + YOffsetCrocini + CorrAng, A + (2 * MaxY) + (2 * C) + (2 * Y_Start_Buco) + Scorr + ValoreDibaseDDestraUP)
                ls = New LineSegment(New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco + YOffsetCrocini + CorrAng, A + (2 * MaxY) + C + Y_Start_Buco + Scorr), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)

                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine
                ' CuttingGroup receives the Asterisk string here, whereas the fold lines above
                ' were given the number 2.
                PassE.Apertures(0).CuttingGroup = Asterisk
                MyPassP.PassElements.Add(PassE)

                'estremita ang 1 sinistra  per layer 1 = DATASEND_ANGOLO1SX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Bottom-right corner, horizontal cut: along the bottom side, from the shifted
                ' right side out to 10 mm past the right flap outline. Together with the previous
                ' line it frames the corner square of the flaps.
                pf.StartPoint = New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco + YOffsetCrocini, A + (2 * MaxY) + C + Y_Start_Buco + Scorr + CorrAng) 'start point
                ls = New LineSegment(New Point(B + (2 * XStart) + Scorr + (2 * C) + (2 * Y_Start_Buco) + ValoreDibaseDDestraUP, A + (2 * MaxY) + C + Y_Start_Buco + Scorr + CorrAng), True) 'end point
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 1
                PassE.Apertures(0).CuttingGroup = Asterisk
                MyPassP.PassElements.Add(PassE)

                'estremita ang 2 sinistra  per layer 1 = DATASEND_ANGOLO2SX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Top-right corner, horizontal cut, drawn inward from the same x where the
                ' previous cut ended, 10 mm beyond the right outline.
                pf.StartPoint = New Point(B + (2 * XStart) + Scorr + (2 * C) + (2 * Y_Start_Buco) + ValoreDibaseDDestraUP, C + Y_Start_Buco + Scorr - CorrAng)
                ls = New LineSegment(New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco + YOffsetCrocini, C + Y_Start_Buco + Scorr - CorrAng), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 2
                PassE.Apertures(0).CuttingGroup = Asterisk

                MyPassP.PassElements.Add(PassE)

                'estremita ang 2 destra  per layer 1 = DATASEND_ANGOLO2DX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Top-right corner, vertical cut, from the top side up to 10 mm beyond the top
                ' flap outline at y = Scorr.
                pf.StartPoint = New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco + YOffsetCrocini + CorrAng, C + Y_Start_Buco + Scorr) 'start point
                ls = New LineSegment(New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco + YOffsetCrocini + CorrAng, Scorr - ValoreDibaseDDestraUP), True) 'end point
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 3
                PassE.Apertures(0).CuttingGroup = Asterisk
                MyPassP.PassElements.Add(PassE)

                'estremita ang 3 destra  per layer 1 = DATASEND_ANGOLO3DX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Top-left corner, vertical cut, starting at the same height, Scorr less 10 mm,
                ' where the previous cut ended.
                pf.StartPoint = New Point(Scorr + C + Y_Start_Buco - YOffsetCrocini - CorrAng, Scorr - ValoreDibaseDDestraUP)
                ls = New LineSegment(New Point(Scorr + C + Y_Start_Buco - YOffsetCrocini - CorrAng, Scorr + C + Y_Start_Buco), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 4
                PassE.Apertures(0).CuttingGroup = Asterisk
                MyPassP.PassElements.Add(PassE)

                'estremita ang 3 sinistra  per layer 1 = DATASEND_ANGOLO3SX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Top-left corner, horizontal cut, from the shifted left side out to 10 mm beyond
                ' the left outline.
                pf.StartPoint = New Point(Scorr + C + Y_Start_Buco - YOffsetCrocini, Scorr + C + Y_Start_Buco - CorrAng)
                ls = New LineSegment(New Point(Scorr - ValoreDibaseDDestraUP, Scorr + C + Y_Start_Buco - CorrAng), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 5
                PassE.Apertures(0).CuttingGroup = Asterisk
                MyPassP.PassElements.Add(PassE)


                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Bottom-left corner, horizontal cut, starting at the same x, Scorr less 10 mm,
                ' and running inward to the shifted left side.
                pf.StartPoint = New Point(Scorr - ValoreDibaseDDestraUP, Scorr + C + Y_Start_Buco + A + (2 * MaxY) + CorrAng) 'start point
                ls = New LineSegment(New Point(Scorr + C + Y_Start_Buco - YOffsetCrocini, Scorr + C + Y_Start_Buco + A + (2 * MaxY) + CorrAng), True) 'end point
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 6
                PassE.Apertures(0).CuttingGroup = Asterisk
                MyPassP.PassElements.Add(PassE)


                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Bottom-left corner, vertical cut, down to 10 mm past the bottom outline. It
                ' completes the round of right, top, left and bottom corners that began at the
                ' bottom-right corner.
                pf.StartPoint = New Point(Scorr + C + Y_Start_Buco - YOffsetCrocini - CorrAng, Scorr + C + Y_Start_Buco + A + (2 * MaxY)) 'start point
                ls = New LineSegment(New Point(Scorr + C + Y_Start_Buco - YOffsetCrocini - CorrAng, Scorr + (2 * C) + (2 * Y_Start_Buco) + A + (2 * MaxY) + ValoreDibaseDDestraUP), True) 'end point
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 7
                PassE.Apertures(0).CuttingGroup = Asterisk
                MyPassP.PassElements.Add(PassE)

            Else

                ' The offset is set to 0 here, so the XDiffToolCorrectionAllaApertura terms below
                ' add nothing and the cuts lie exactly on the base rectangle sides, without
                ' YOffsetCrocini.
                XDiffToolCorrectionAllaApertura = 0

                Dim Ordine As Integer
                ' Uses the same order numbers as the 90 degree branch, but these cuts are given no
                ' CuttingGroup.
                If frmES.Vlungo = True Then
                    Ordine = 1
                Else
                    Ordine = 5
                End If

                'estremita ang 1 destra  per layer 1 = DATASEND_ANGOLO1DX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Bottom-right corner, vertical cut; the eight lines of this branch follow the
                ' same corners, directions and CutIndex sequence as the 90 degree branch.
                pf.StartPoint = New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco - XDiffToolCorrectionAllaApertura, A + (2 * MaxY) + (2 * C) + (2 * Y_Start_Buco) + Scorr + ValoreDibaseDDestraUP)
                ls = New LineSegment(New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco - XDiffToolCorrectionAllaApertura, A + (2 * MaxY) + C + Y_Start_Buco + Scorr), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine
                MyPassP.PassElements.Add(PassE)

                'estremita ang 1 sinistra  per layer 1 = DATASEND_ANGOLO1SX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Bottom-right corner, horizontal cut, out to 10 mm beyond the right outline.
                pf.StartPoint = New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco, A + (2 * MaxY) + C + Y_Start_Buco + Scorr - XDiffToolCorrectionAllaApertura) 'start point
                ls = New LineSegment(New Point(B + (2 * XStart) + Scorr + (2 * C) + (2 * Y_Start_Buco) + ValoreDibaseDDestraUP, A + (2 * MaxY) + C + Y_Start_Buco + Scorr - XDiffToolCorrectionAllaApertura), True) 'end point
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 1
                MyPassP.PassElements.Add(PassE)

                'estremita ang 2 sinistra  per layer 1 = DATASEND_ANGOLO2SX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Top-right corner, horizontal cut, drawn inward from beyond the right outline.
                pf.StartPoint = New Point(B + (2 * XStart) + Scorr + (2 * C) + (2 * Y_Start_Buco) + ValoreDibaseDDestraUP, C + Y_Start_Buco + Scorr + XDiffToolCorrectionAllaApertura)
                ls = New LineSegment(New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco, C + Y_Start_Buco + Scorr + XDiffToolCorrectionAllaApertura), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 2
                MyPassP.PassElements.Add(PassE)


                'estremita ang 2 destra  per layer 1 = DATASEND_ANGOLO2DX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Top-right corner, vertical cut, up to 10 mm beyond the top outline.
                pf.StartPoint = New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco - XDiffToolCorrectionAllaApertura, C + Y_Start_Buco + Scorr) 'start point
                ls = New LineSegment(New Point(B + (2 * XStart) + Scorr + C + Y_Start_Buco - XDiffToolCorrectionAllaApertura, Scorr - ValoreDibaseDDestraUP), True) 'end point
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 3
                MyPassP.PassElements.Add(PassE)

                'estremita ang 3 destra  per layer 1 = DATASEND_ANGOLO3DX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Top-left corner, vertical cut, down from beyond the top outline to the top side.
                pf.StartPoint = New Point(Scorr + C + Y_Start_Buco + XDiffToolCorrectionAllaApertura, Scorr - ValoreDibaseDDestraUP)
                ls = New LineSegment(New Point(Scorr + C + Y_Start_Buco + XDiffToolCorrectionAllaApertura, Scorr + C + Y_Start_Buco), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 4
                MyPassP.PassElements.Add(PassE)

                'estremita ang 3 sinistra  per layer 1 = DATASEND_ANGOLO3SX
                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Top-left corner, horizontal cut, out to 10 mm beyond the left outline.
                pf.StartPoint = New Point(Scorr + C + Y_Start_Buco, Scorr + C + Y_Start_Buco + XDiffToolCorrectionAllaApertura) 'start point
                ls = New LineSegment(New Point(Scorr - ValoreDibaseDDestraUP, Scorr + C + Y_Start_Buco + XDiffToolCorrectionAllaApertura), True) 'end point
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 5
                MyPassP.PassElements.Add(PassE)

                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Bottom-left corner, horizontal cut, inward from beyond the left outline to the
                ' left side.
                pf.StartPoint = New Point(Scorr - ValoreDibaseDDestraUP, Scorr + C + Y_Start_Buco + A + (2 * MaxY) - XDiffToolCorrectionAllaApertura) 'start point
                ls = New LineSegment(New Point(Scorr + C + Y_Start_Buco, Scorr + C + Y_Start_Buco + A + (2 * MaxY) - XDiffToolCorrectionAllaApertura), True)
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 6
                MyPassP.PassElements.Add(PassE)


                p = New PathGeometry
                pf = New PathFigure
                pf.IsClosed = False
                ' Bottom-left corner, vertical cut, down to 10 mm beyond the bottom outline.
                pf.StartPoint = New Point(Scorr + C + Y_Start_Buco + XDiffToolCorrectionAllaApertura, Scorr + C + Y_Start_Buco + A + (2 * MaxY)) 'start point
                ls = New LineSegment(New Point(Scorr + C + Y_Start_Buco + XDiffToolCorrectionAllaApertura, Scorr + (2 * C) + (2 * Y_Start_Buco) + A + (2 * MaxY) + ValoreDibaseDDestraUP), True) 'end point
                pf.Segments.Add(ls)
                p.Figures.Add(pf)
                lista.Clear()
                lista.Add(p)
                curve = New V000(lista)

                PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
                ''Disegno sul Canvas il PassElement precedentemente creato
                PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                ''Parametrizzo le te caratteristiche del disegno
                PassE.CutIndex = Ordine + 7
                MyPassP.PassElements.Add(PassE)

            End If

            'faccio lo stesso operiamo con la lama
            Dim myToolB As Tools
            Dim XDiffToolCorrectionB As Double


            myToolB = GetToolByCode(ToolB)
            ' Uses the same thickness formula for tool B, and the result moves each outer flap
            ' edge inward. Example: thickness 2, KResizingDiritto 10 and angle 60 give 2 * 1 /
            ' 1.732, which is about 1.15.
            XDiffToolCorrectionB = Spessore * (myToolB.KResizingDiritto / 10) / Math.Tan(myToolB.CuttingAngle * Math.PI / 180)

            lista.Clear()
            CxTool.Clear()
            CxCutType.Clear()
            CxTool.Add(ToolB)
            CxCutType.Add(lavB)

            Dim Valore As String 'aggiungo uno o tre asterischi nella ripetizione dell'utensile B

            ' Valore becomes the CuttingGroup of the four B edges: "3" with Vlungo, empty
            ' otherwise.
            If frmES.Vlungo = True Then
                Valore = "3"
            Else
                Valore = ""
            End If

            'disegno fustella verticale sinistra
            p = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Right flap edge: vertical at the outline's right x less XDiffToolCorrectionB. It
            ' spans the right flap from 10 mm beyond the bottom side of the base rectangle to 10
            ' mm beyond its top side, with cut order 14.
            pf.StartPoint = New Point(Scorr + (2 * C) + (2 * Y_Start_Buco) + B + (2 * XStart) - XDiffToolCorrectionB, Scorr + C + Y_Start_Buco + A + (2 * MaxY) + ValoreDibaseDDestraUP)
            ls = New LineSegment(New Point(Scorr + (2 * C) + (2 * Y_Start_Buco) + B + (2 * XStart) - XDiffToolCorrectionB, Scorr + C + Y_Start_Buco - ValoreDibaseDDestraUP), True)
            pf.Segments.Add(ls)
            p.Figures.Add(pf)
            lista.Clear()
            lista.Add(p)
            curve = New V000(lista)

            PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)

            ''Disegno sul Canvas il PassElement precedentemente creato
            PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            ''Parametrizzo le te caratteristiche del disegno
            PassE.CutIndex = 14
            PassE.Apertures(0).CuttingGroup = Valore
            MyPassP.PassElements.Add(PassE)

            'dritta a partire dal punto di apertuar con datasnd
            p = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Top flap edge at y = Scorr + XDiffToolCorrectionB, drawn right to left across the
            ' top flap and extended by YOffsetCrocini plus 10 mm at each end, with order 15.
            pf.StartPoint = New Point(Scorr + C + Y_Start_Buco + B + (2 * XStart) + YOffsetCrocini + ValoreDibaseDDestraUP, Scorr + XDiffToolCorrectionB) 'start point
            ls = New LineSegment(New Point(Scorr + C + Y_Start_Buco - YOffsetCrocini - ValoreDibaseDDestraUP, Scorr + XDiffToolCorrectionB), True) 'end point
            pf.Segments.Add(ls)
            p.Figures.Add(pf)
            lista.Clear()
            lista.Add(p)
            curve = New V000(lista)

            PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
            ''Disegno sul Canvas il PassElement precedentemente creato
            PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            ''Parametrizzo le te caratteristiche del disegno
            PassE.CutIndex = 15
            PassE.Apertures(0).CuttingGroup = Valore
            MyPassP.PassElements.Add(PassE)


            'dritta a partire dal punto di apertuar con datasound
            p = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Left flap edge at x = Scorr + XDiffToolCorrectionB, drawn top to bottom across the
            ' left flap with a 10 mm overshoot at each end, with order 16.
            pf.StartPoint = New Point(Scorr + XDiffToolCorrectionB, Scorr + C + Y_Start_Buco - ValoreDibaseDDestraUP) 'start point
            ls = New LineSegment(New Point(Scorr + XDiffToolCorrectionB, Scorr + C + Y_Start_Buco + A + (2 * MaxY) + ValoreDibaseDDestraUP), True) 'end point
            pf.Segments.Add(ls)
            p.Figures.Add(pf)
            lista.Clear()
            lista.Add(p)
            curve = New V000(lista)

            PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
            ''Disegno sul Canvas il PassElement precedentemente creato
            PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            ''Parametrizzo le te caratteristiche del disegno
            PassE.CutIndex = 16
            PassE.Apertures(0).CuttingGroup = Valore
            MyPassP.PassElements.Add(PassE)

            p = New PathGeometry
            pf = New PathFigure
            pf.IsClosed = False
            ' Bottom flap edge, drawn left to right and moved upward by XDiffToolCorrectionB. Its
            ' order 13 makes it the first B cut even though it is created last, so the B edges are
            ' cut in the sequence bottom, right, top, left.
            pf.StartPoint = New Point(Scorr + C + Y_Start_Buco - YOffsetCrocini - ValoreDibaseDDestraUP, Scorr + (2 * C) + (2 * Y_Start_Buco) + A + (2 * MaxY) - XDiffToolCorrectionB) 'start point
            ls = New LineSegment(New Point(Scorr + C + Y_Start_Buco + B + (2 * XStart) + YOffsetCrocini + ValoreDibaseDDestraUP, Scorr + (2 * C) + (2 * Y_Start_Buco) + A + (2 * MaxY) - XDiffToolCorrectionB), True) 'end point
            pf.Segments.Add(ls)
            p.Figures.Add(pf)
            lista.Clear()
            lista.Add(p)
            curve = New V000(lista)

            PassE = New PassElement(curve, CxCutIndex, CxCutType, CxTool, True, Nothing)
            ''Disegno sul Canvas il PassElement precedentemente creato
            PassE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            ''Parametrizzo le te caratteristiche del disegno
            PassE.CutIndex = 13
            PassE.Apertures(0).CuttingGroup = Valore
            MyPassP.PassElements.Add(PassE)

            ' The finished template is flagged to be cut face down and given its display label.
            MyPassP.FaceDownCut = True
            MyPassP.Info = "Lined Box Template"


            'Dima=False serve a non ridisegnare tutto
            Dima = False
            ' The interface and the cut-type selector are refreshed last, once every element is in
            ' MyPassP.
            AggiornaInterfaccia()
            AggiornacboSelectCutType()
        End If


    End Sub


End Class
