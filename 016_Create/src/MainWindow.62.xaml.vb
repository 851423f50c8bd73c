' Builds cutting shapes on the drawing canvas and adds them to the current pass: a layered frame
' with an optional back cut, a protection corner with its flap lines, and a comb profile. Each
' builder follows the same order: build an open PathFigure from LineSegments, wrap it in a
' PathGeometry list, pair it with parallel lists of layer numbers, cut types and tool codes in a
' PassElement, draw it on CanvasPP, then append it to MyPassP.PassElements. Positions are centred
' using the material size parsed from updMatW and updMatH. The same file also toggles fill mode
' and fetches an order file over HTTP into a LifeSaver folder before importing it.
Option Strict Off
Imports System.IO
Imports System.Net
Imports System.Text

Imports System.Windows.Media.Imaging
Imports VStudioClass
Imports _0_WPFLibrary

Partial Public Class MainWindow
    Inherits System.Windows.Window


#Disable Warning IDE0051 ' Rimuovi membri privati inutilizzati
    ''' <summary>
    ''' Records one undo step up front, then holds UNDO False while several elements are added, and
    ''' restores it at the end. The front frame is built inset by R, and the back cut is built at
    ''' the full W by H size.
    ''' </summary>
    Private Sub BuildDocumentFrame(W As Double, H As Double, R As Double, BackTC As String, FrontTC As String, VG As Boolean)
        addStepToUndoRedoList(True)
        DeselectAll()
        UNDO = False
        Dim WW, HH, TX, TY, XX As Double
        '' Calcoli

        Dim PD As New List(Of Double)
        ' PD gets DefaultLayerNumber - 1 entries, each equal to LayerDistances, so S001 receives
        ' PD.Count + 1 layers. For example, DefaultLayerNumber 3 gives PD = {d, d} and a layer
        ' count of 3.
        For i = 1 To VSettings.DefaultLayerNumber - 1
            PD.Add(VSettings.LayerDistances)
        Next
        ' The front opening is smaller than the outer size by R. For example, W = 300 and R = 10
        ' give WW = 290.
        WW = W - R
        HH = H - R

        ' This centres the shape on the material. A material width of 500 and WW = 290 give TX =
        ' (500 - 290) / 2 = 105.
        TX = (CDbl(updMatW.Text) - WW) / 2.0
        TY = (CDbl(updMatH.Text) - HH) / 2.0

        Dim myROC1 As New S001(WW, HH, PD.Count + 1, PD, TX, TY)

        Dim TOC1 As New List(Of EnumClass.TypeOfCut)
        Dim LNList1 As New List(Of Int16)
        Dim TCL As New List(Of String)
        ' Fills one entry per layer in each of the three parallel lists. Layer numbers start at 2
        ' because layer 1 is used by the back cut below, so 3 layers get numbers 2, 3 and 4.
        For i = 0 To VSettings.DefaultLayerNumber - 1
            TOC1.Add(EnumClass.TypeOfCut.Standard)
            TCL.Add(FrontTC)
            LNList1.Add(2 + i)
        Next

        Dim PE As New PassElement(myROC1, LNList1, TOC1, TCL)


        PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

        MyPassP.PassElements.Add(PE)

        ' Draw has just added the element's shape to CanvasPP, so the last child is the one to
        ' select.
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
        ' With VG set, the back cut is split into two open paths on layer 1, so the left edge can
        ' carry its own cut type.
        If VG Then

            Dim PF_a As PathFigure
            Dim LS As LineSegment

            Dim PGG As New PathGeometry
            Dim LL4 As New List(Of PathGeometry)

            ' The offsets are recomputed for the full W by H outline, which is centred
            ' independently of the inset front frame.
            TX = (CDbl(updMatW.Text) - W) / 2.0
            TY = (CDbl(updMatH.Text) - H) / 2.0


            ' The path goes from bottom-left to bottom-right, then to top-right, then to top-left.
            ' The left edge is left open here and added separately below.
            PF_a = New PathFigure()
            PF_a.IsClosed = False
            PF_a.StartPoint = New Point(TX, (TY + H))

            LS = New LineSegment(New Point(TX + W, (TY + H)), True)
            PF_a.Segments.Add(LS)
            LS = New LineSegment(New Point(TX + W, TY), True)
            PF_a.Segments.Add(LS)

            LS = New LineSegment(New Point(TX, TY), True)
            PF_a.Segments.Add(LS)
            PGG.Figures.Add(PF_a)
            LL4.Add(PGG)

            Dim ROC4 As New V000(LL4)


            LNList1 = New List(Of Int16)
            LNList1.Add(1)
            TOC1 = New List(Of EnumClass.TypeOfCut)
            TCL = New List(Of String)
            TCL.Add(BackTC)
            TOC1.Add(EnumClass.TypeOfCut.Standard)

            PE = New PassElement(ROC4, LNList1, TOC1, TCL)


            PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

            MyPassP.PassElements.Add(PE)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

            ' This is the missing left edge, from top-left to bottom-left, cut as CornerCutFlap
            ' instead of Standard.
            PF_a = New PathFigure()
            PF_a.IsClosed = False
            PF_a.StartPoint = New Point(TX, TY)

            LS = New LineSegment(New Point(TX, TY + H), True)
            PF_a.Segments.Add(LS)

            PGG = New PathGeometry
            PGG.Figures.Add(PF_a)
            LL4 = New List(Of PathGeometry)
            LL4.Add(PGG)
            ROC4 = New V000(LL4)

            LNList1 = New List(Of Int16)
            LNList1.Add(1)

            TOC1 = New List(Of EnumClass.TypeOfCut)

            TCL = New List(Of String)
            TCL.Add(BackTC)

            TOC1.Add(EnumClass.TypeOfCut.CornerCutFlap)

            PE = New PassElement(ROC4, LNList1, TOC1, TCL)


            PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

            MyPassP.PassElements.Add(PE)

            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        Else
            ' Without VG, the back cut is one S001 shape at full size. An empty PD makes the layer
            ' count 1.
            PD = New List(Of Double)
            WW = W
            HH = H

            TX = (CDbl(updMatW.Text) - WW) / 2.0
            TY = (CDbl(updMatH.Text) - HH) / 2.0

            myROC1 = New S001(WW, HH, PD.Count + 1, PD, TX, TY)

            TOC1 = New List(Of EnumClass.TypeOfCut)
            TOC1.Add(EnumClass.TypeOfCut.Standard)

            LNList1 = New List(Of Int16)
            LNList1.Add(1)
            TCL = New List(Of String)
            TCL.Add(BackTC)

            PE = New PassElement(myROC1, LNList1, TOC1, TCL)


            PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

            MyPassP.PassElements.Add(PE)

            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        End If

        ' Runs the group command on the elements selected while they were added above.
        cmdGroup_Click(Me, Nothing)

        AggiornaInterfaccia()

        UNDO = True

    End Sub

    ''' <summary>
    ''' Swaps the toolbar icon and stores the mode in VSettings. The Unchecked handler below does
    ''' the reverse.
    ''' </summary>
    Private Sub cmdFillMode_Checked(sender As Object, e As RoutedEventArgs) Handles cmdFillMode.Checked
        Dim imgSrc As New Uri("immagini\fill.ico", UriKind.Relative)
        FilModeImage.Source = New BitmapImage(imgSrc)
        VSettings.FillMode = True
    End Sub

    Private Sub cmdFillMode_Unchecked(sender As Object, e As RoutedEventArgs) Handles cmdFillMode.Unchecked

        Dim imgSrc As New Uri("immagini\nofill.ico", UriKind.Relative)
        FilModeImage.Source = New BitmapImage(imgSrc)

        VSettings.FillMode = False
    End Sub
    ''' <summary>
    ''' An empty order code means the dialog was dismissed. A non-numeric code makes CInt throw
    ''' inside the Try, and any download failure does too, so both are reported as "file not found".
    ''' </summary>
    Private Sub mnuLifeSaver_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles mnuLifeSaver.Click

        Dim frmL As New frmLifeSaver()

        frmL.ShowDialog()

        If frmL.OrderCode = "" Then Exit Sub

        Try
            Me.Cursor = Input.Cursors.Wait
            ' Lets the dispatcher repaint so the wait cursor shows before the blocking download.
            DoEvents(Me.Dispatcher)

            ProcessRepositories(CInt(frmL.OrderCode))
        Catch ex As Exception
            Me.Cursor = Input.Cursors.Arrow
            MsgBox(MLingua(135, "File not found"), MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

        Me.Cursor = Input.Cursors.Arrow
        Dim sFile As String = VariabiliGlobali.VSettings.VXMLDefaultPAth & "\LifeSaver\" & CInt(frmL.OrderCode) & ".vxml"
        ' Checked again after the download, because the import below reads this exact path.
        If Not File.Exists(sFile) Then
            MsgBox(MLingua(135, "File not found"), MsgBoxStyle.Exclamation)
            Exit Sub

        End If

        ' When the pass already has elements, menuItem4_Click runs first. If it leaves
        ' NewPassCancelled set, nothing is imported.
        If MyPassP.PassElements.Count > 0 Then
            menuItem4_Click(Me, Nothing)
            If NewPassCancelled Then Exit Sub
        End If

        XMLImport(sFile)

    End Sub


    ''' <summary>
    ''' Downloads the order with the given id to LifeSaver\&lt;id&gt;.vxml under the VXML path,
    ''' creating the folder first. Exceptions are not caught here, so they reach mnuLifeSaver_Click.
    ''' </summary>
    Private Sub ProcessRepositories(framingOrderId As Integer)

        Dim sPath1 As String = VariabiliGlobali.VSettings.VXMLDefaultPAth & "\LifeSaver"
        If Not Directory.Exists(sPath1) Then Directory.CreateDirectory(sPath1)

        ' Inside this method the local name file hides System.IO.File, because VB names are
        ' case-insensitive.
        Dim file As String = VariabiliGlobali.VSettings.VXMLDefaultPAth & "\LifeSaver\" & framingOrderId & ".vxml"

        Dim username As String = "apiclient"
        Dim password As String = "YOUR_PASSWORD"
        ' This is the HTTP Basic scheme: "user:password" is encoded as ASCII, then Base64, and
        ' sent after "Basic ".
        Dim authorization As String = (username & ":") + password
        Dim binaryAuthorization As Byte() = ASCIIEncoding.ASCII.GetBytes(authorization)
        authorization = Convert.ToBase64String(binaryAuthorization)


        Using wc As New WebClient()
            wc.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
            wc.Headers(HttpRequestHeader.Authorization) = String.Format("Basic {0}", authorization)

            Dim Uri1 As String = "https://orders.example/MatCutterAPI/api/SelnovelCutMat/" & framingOrderId

            ' WebClient.DownloadFile writes the response to the target path and replaces any
            ' earlier download for the same order.
            wc.DownloadFile(Uri1, file)
        End Using


    End Sub

#Enable Warning IDE0051 ' Rimuovi membri privati inutilizzati

    Private Sub mnuItemPassSVG_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemPassSVG.Click
        OpenSVG(False, "", False)
    End Sub

    ''' <summary>
    ''' Builds a protection corner on the layer GetMaxLayer returns. First comes the outer contour
    ''' and a slot with CutTool, then the fold and score lines with CrTool and cut type CrCut. None
    ''' of these elements is selected.
    ''' </summary>
    Private Sub BuildProtectionCorner(A As Double, B As Double, G As Double, SP As Double, C As Double, L As Double, X1 As Double, Thick As Double, CutTool As String, CrTool As String, CrCut As Integer)

        Dim PF_a As PathFigure
        Dim LS As LineSegment

        Dim LL As New List(Of PathGeometry)
        Dim tG1 As Double

        Dim CutVT As VStudioClass.Tools = GetToolByCode(CutTool)
        Dim CrVT As VStudioClass.Tools = GetToolByCode(CrTool)

        Dim G1 As PathGeometry
        Dim ROC As V000
        Dim TL As Int32 = GetMaxLayer()

        Dim LL1 As New List(Of Int16)
        Dim TCL As New List(Of EnumClass.TypeOfCut)
        Dim TCD As New List(Of String)

        ' The slot depth is widened by half the tool thickness.
        SP = SP + Thick / 2.0
        tG1 = 0

        PF_a = New PathFigure()

        PF_a.IsClosed = False
        PF_a.StartPoint = New Point(tG1, 0)

        ' The notch on the x = 0 edge starts at (A - L) / 2 - 2 * Thick. For example, A = 100, L =
        ' 40 and Thick = 2 put it at y = 26. It then juts out to x = -SP - C over a span of L,
        ' with the slanted sides offset by X1.
        LS = New LineSegment(New Point(tG1, (A - L) / 2.0 - 2 * Thick), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1 - SP, (A - L) / 2.0 - X1 - 2 * Thick), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1 - SP - C, (A - L) / 2.0 - 2 * Thick), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1 - SP - C, (A - L) / 2.0 + L - 2 * Thick), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1 - SP, (A - L) / 2.0 + L + X1 - 2 * Thick), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1, (A - L) / 2.0 + L - 2 * Thick), True)
        PF_a.Segments.Add(LS)

        ' Continues to y = A + B, then out to x = -B - G. It climbs to 2A + B - G, bevels to (-B,
        ' 2A + B), and returns along the top. It then goes diagonally to (A, A + B), down to (A,
        ' 0), and back to the start, so the figure closes even though IsClosed is False.
        LS = New LineSegment(New Point(tG1, A + B), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1 - B - G, A + B), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1 - B - G, 2 * A + B - G), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1 - B, 2 * A + B), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1, 2 * A + B), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1 + A, A + B), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1 + A, 0), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(tG1, 0), True)
        PF_a.Segments.Add(LS)


        G1 = New PathGeometry()
        G1.Figures.Add(PF_a)
        LL.Add(G1)

        ROC = New V000(LL)

        ' With Option Strict Off, the Int32 layer from GetMaxLayer is narrowed into the Int16
        ' list.
        LL1.Add(TL)

        TCD.Add(CutTool)

        TCL.Add(EnumClass.TypeOfCut.Standard)

        Dim PE As New PassElement(ROC, LL1, TCL, TCD)

        PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

        MyPassP.PassElements.Add(PE)

        PF_a = New PathFigure()
        PF_a.IsClosed = False
        ' This is a three-sided slot of depth SP, open on the x = -B line, spanning L and centred
        ' in the flap between A + B and 2A + B.
        PF_a.StartPoint = New Point(-B, A + B + (A - L) / 2.0)

        LS = New LineSegment(New Point(-B - SP, A + B + (A - L) / 2.0), True)
        PF_a.Segments.Add(LS)
        LS = New LineSegment(New Point(-B - SP, A + B + (A - L) / 2.0 + L), True)
        PF_a.Segments.Add(LS)
        LS = New LineSegment(New Point(-B, A + B + (A - L) / 2.0 + L), True)
        PF_a.Segments.Add(LS)

        G1 = New PathGeometry
        G1.Figures.Add(PF_a)
        LL.Clear()
        LL.Add(G1)
        ROC = New V000(LL)

        PE = New PassElement(ROC, LL1, TCL, TCD)

        PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

        MyPassP.PassElements.Add(PE)

        '' LINEE DI CANCELLO ALETTE
        PF_a = New PathFigure()
        ' These two pieces of the x = -B line run above and below the slot, so the fold line skips
        ' the slot opening.
        PF_a.IsClosed = False
        PF_a.StartPoint = New Point(-B, A + B)

        LS = New LineSegment(New Point(-B, A + B + (A - L) / 2.0), True)
        PF_a.Segments.Add(LS)

        G1 = New PathGeometry
        G1.Figures.Add(PF_a)
        LL.Clear()
        LL.Add(G1)
        ROC = New V000(LL)
        ' From here on every element uses CrTool. CrCut is an Integer stored into the TypeOfCut
        ' list, which the implicit conversion under Option Strict Off allows.
        TCD.Clear()
        TCD.Add(CrTool)
        TCL.Clear()
        TCL.Add(CrCut)

        PE = New PassElement(ROC, LL1, TCL, TCD)
        PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

        MyPassP.PassElements.Add(PE)

        PF_a = New PathFigure()

        PF_a.IsClosed = False
        PF_a.StartPoint = New Point(-B, A + B + (A - L) / 2.0 + L)

        LS = New LineSegment(New Point(-B, 2 * A + B), True)
        PF_a.Segments.Add(LS)

        G1 = New PathGeometry
        G1.Figures.Add(PF_a)
        LL.Clear()
        LL.Add(G1)
        ROC = New V000(LL)

        PE = New PassElement(ROC, LL1, TCL, TCD)
        PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

        MyPassP.PassElements.Add(PE)

        PF_a = New PathFigure()

        PF_a.IsClosed = False
        ' This is a slanted line from (Thick / 2, A + B) to (0, 2A + B).
        PF_a.StartPoint = New Point(Thick / 2.0, A + B)

        LS = New LineSegment(New Point(0, 2 * A + B), True)
        PF_a.Segments.Add(LS)

        G1 = New PathGeometry
        G1.Figures.Add(PF_a)
        LL.Clear()
        LL.Add(G1)
        ROC = New V000(LL)

        PE = New PassElement(ROC, LL1, TCL, TCD)
        PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

        MyPassP.PassElements.Add(PE)


        PF_a = New PathFigure()

        PF_a.IsClosed = False
        ' These two horizontal lines span the width A, one just above y = A + B and one at A -
        ' Thick.
        PF_a.StartPoint = New Point(0, A + B + Thick / 2.0)

        LS = New LineSegment(New Point(A, A + B + Thick / 2.0), True)
        PF_a.Segments.Add(LS)

        G1 = New PathGeometry
        G1.Figures.Add(PF_a)
        LL.Clear()
        LL.Add(G1)
        ROC = New V000(LL)

        PE = New PassElement(ROC, LL1, TCL, TCD)
        PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

        MyPassP.PassElements.Add(PE)

        PF_a = New PathFigure()

        PF_a.IsClosed = False
        PF_a.StartPoint = New Point(0, A - Thick)

        LS = New LineSegment(New Point(A, A - Thick), True)
        PF_a.Segments.Add(LS)

        G1 = New PathGeometry
        G1.Figures.Add(PF_a)
        LL.Clear()
        LL.Add(G1)
        ROC = New V000(LL)

        PE = New PassElement(ROC, LL1, TCL, TCD)
        PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

        MyPassP.PassElements.Add(PE)

        PF_a = New PathFigure()

        PF_a.IsClosed = False
        ' This vertical line at x = 0 closes the notch opening, from (A - L) / 2 to (A - L) / 2 +
        ' L.
        PF_a.StartPoint = New Point(0, (A - L) / 2.0)

        LS = New LineSegment(New Point(0, (A - L) / 2.0 + L), True)
        PF_a.Segments.Add(LS)

        G1 = New PathGeometry
        G1.Figures.Add(PF_a)
        LL.Clear()
        LL.Add(G1)
        ROC = New V000(LL)

        PE = New PassElement(ROC, LL1, TCL, TCD)
        PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

        MyPassP.PassElements.Add(PE)


        PF_a = New PathFigure()

        PF_a.IsClosed = False
        ' This is a 45-degree line, because both deltas equal A - L. For example, A = 100 and L =
        ' 40 give a line from (40, 0) to (100, 60).
        PF_a.StartPoint = New Point(L, 0)

        LS = New LineSegment(New Point(A, A - L), True)
        PF_a.Segments.Add(LS)

        G1 = New PathGeometry
        G1.Figures.Add(PF_a)
        LL.Clear()
        LL.Add(G1)
        ROC = New V000(LL)

        PE = New PassElement(ROC, LL1, TCL, TCD)
        PE.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

        MyPassP.PassElements.Add(PE)
        DeselectAll()
    End Sub


#Disable Warning IDE0051 ' Rimuovi membri privati inutilizzati
    ''' <summary>
    ''' CreateDirectory does nothing if the folder already exists. The file is overwritten with p
    ''' each time.
    ''' </summary>
    Private Sub RegistraLastLoaded(p As String)
        Directory.CreateDirectory(VariabiliGlobali.VSettings.DataRecordingPath)
        File.WriteAllText(VariabiliGlobali.VSettings.DataRecordingPath & "\LastLoaded.Dat", p)
    End Sub


    ''' <summary>
    ''' Builds a comb: a rectangle pA wide and pB high whose bottom edge carries teeth pE tall, pC
    ''' wide and spaced pD apart. It is drawn as one element on the layer GetMaxLayer returns, then
    ''' selected.
    ''' </summary>
    Private Sub BuildPettine(pA As Double, pB As Double, pC As Double, pD As Double, pE As Double, pF As Double, Tc As String)

        Dim PF_a As New PathFigure()

        Dim LS As LineSegment

        DeselectAll()

        Dim G1 As New PathGeometry


        PF_a = New PathFigure()

        PF_a.IsClosed = False
        PF_a.StartPoint = New Point(pA, pB)

        LS = New LineSegment(New Point(0, pB), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(0, 0), True)
        PF_a.Segments.Add(LS)

        Dim d As Double = 0
        ' The teeth are laid at a pitch of pC + pD while the next pitch still fits before pA. For
        ' example, pA = 100 and pC = pD = 10 give d = 0, 20, 40 and 60, so the teeth cover 10-20,
        ' 30-40, 50-60 and 70-80. The last segment then runs to 100.
        Do While d < pA - (pC + pD)

            LS = New LineSegment(New Point(d + pD, 0), True)
            PF_a.Segments.Add(LS)

            LS = New LineSegment(New Point(d + pD, pE), True)
            PF_a.Segments.Add(LS)

            LS = New LineSegment(New Point(d + pD + pC, pE), True)
            PF_a.Segments.Add(LS)

            LS = New LineSegment(New Point(d + pD + pC, 0), True)
            PF_a.Segments.Add(LS)

            d = d + pC + pD
        Loop

        LS = New LineSegment(New Point(pA, 0), True)
        PF_a.Segments.Add(LS)

        LS = New LineSegment(New Point(pA, pB), True)
        PF_a.Segments.Add(LS)

        ' inverte
        Dim segments As New List(Of LineSegment)
        ' Reverses the direction of travel. Taking every segment except the last, in reverse
        ' order, makes the endpoints run from (pA, 0) back to (0, pB). The start point (pA, pB)
        ' stays, and the segment re-added below closes the path at it.
        For i = PF_a.Segments.Count - 2 To 0 Step -1
            segments.Add(PF_a.Segments(i))
        Next


        PF_a.Segments.Clear()

        For i = 0 To segments.Count - 1
            PF_a.Segments.Add(segments(i))
        Next

        LS = New LineSegment(New Point(pA, pB), True)
        PF_a.Segments.Add(LS)

        G1.Figures.Add(PF_a)

        Dim LL As New List(Of PathGeometry)

        LL.Add(G1)
        Dim ROC As New V000(LL)


        Dim TL As Int32 = GetMaxLayer()

        Dim LL1 As New List(Of Int16)
        LL1.Add(TL)

        Dim TCL As New List(Of EnumClass.TypeOfCut)
        Dim TCD As New List(Of String)
        TCD.Add(Tc)

        ' Uses MicroDepth when the tool lists it among its cut types, and Standard otherwise.
        If GetToolByCode(Tc).TypesOfCut.Contains(EnumClass.TypeOfCut.MicroDepth) Then
            TCL.Add(EnumClass.TypeOfCut.MicroDepth)
        Else
            TCL.Add(EnumClass.TypeOfCut.Standard)
        End If


        Dim PassEl As New PassElement(ROC, LL1, TCL, TCD)

        PassEl.Draw(CanvasPP, CDbl(updMatW.Text), CDbl(updMatH.Text), VSettings.ShowPelLabel, True)

        MyPassP.PassElements.Add(PassEl)

        ' The element just drawn is the last canvas child, so it becomes the selection.
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        AggiornaInterfaccia()
        AutoSize(False)
    End Sub
#Enable Warning IDE0051 ' Rimuovi membri privati inutilizzati
End Class
