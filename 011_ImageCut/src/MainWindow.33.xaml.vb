' Reads sheet edges and registration marks through the camera and warps the cutting pass shown on
' CanvasPP to match them. BorderFound takes one photo per call and appends the edge point it
' finds, in machine coordinates, to lstBorderPointFU or lstBorderPointFD. The number of points
' already stored decides which edge the next call searches. RicalcolaPosizioneCrociniFoglioDaBordi
' turns four FD edge points into mark positions in lstPosiozioneCrociniRicalcolata.
' CorreggiGeometrieConCrocini maps the theoretical marks in listaPosTeoricheCrocini onto measured
' ones, rebuilds every element of MyPassP and ends the reading. RedrawPass repaints the elements,
' and PadON/PadOFF switch the tab set and the cmdFound/cmdFlash buttons.
Imports ZenviTroWDLL
Imports ZenviTroClass
Imports System.Xml.XPath
Imports System.IO
Imports Microsoft.Win32
Imports ZenviTroClass.EnumClass
Imports System.Math
Imports System.IO.Ports
Imports dorvoNix

Imports System.Windows.Media.Animation
Imports System.Windows
Imports System.Windows.Controls
Imports System.Runtime.InteropServices
Imports System.Windows.Threading
Imports OC_Library.NonAffineTransformDemo
Imports _0_WPFLibrary.Varie


Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region " Variabili "

#Region " Lettura Bordi Black "
#End Region

#Region " Controlli "
#End Region

#End Region

#Region " Public Sub "

    ''' <summary>
    ''' Rebuilds the pass drawing: every Image on CanvasPP is removed, each PassElement of MyPassP
    ''' draws itself again at the pass size, and then the interface and status bar are refreshed.
    ''' Canvas children that are not Images stay in place.
    ''' </summary>
    Private Sub RedrawPass()
        'Images
        Dim lstImages As New List(Of Image)
        ' Images are gathered first and removed in a second loop, because removing children while
        ' enumerating CanvasPP.Children would break the enumeration.
        For Each ui As UIElement In CanvasPP.Children
            If TypeOf ui Is Image Then
                lstImages.Add(ui)
            End If
        Next
        'Clear the trashy Images
        For Each img As Image In lstImages
            CanvasPP.Children.Remove(img)
        Next
        'Redraw start
        For Each pElement As PassElement In MyPassP.PassElements
            pElement.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
        Next
        AggiornaInterfaccia()
        AggiornaStatusBar()
    End Sub

    ''' <summary>
    ''' Controlli
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PadON()
        ' Shows only the pad tab and selects it; cmdFound is enabled and cmdFlash disabled while
        ' the pad is active.
        TabItemSelection.Visibility = Windows.Visibility.Collapsed
        TabItemStruct.Visibility = Windows.Visibility.Collapsed
        TabItemPad.Visibility = Windows.Visibility.Visible
        TabSelection.SelectedItem = TabItemPad

        cmdFound.IsEnabled = True
        cmdFlash.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Controlli
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PadOFF()
        ' Restores the selection and structure tabs and hides the pad tab; only cmdFlash is
        ' re-enabled here, so cmdFound keeps whatever state it already had.
        TabItemSelection.Visibility = Windows.Visibility.Visible
        TabItemStruct.Visibility = Windows.Visibility.Visible
        TabItemPad.Visibility = Windows.Visibility.Collapsed
        TabSelection.SelectedItem = TabItemSelection
        cmdFlash.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Takes one photo and looks for a sheet edge in it. When an edge is found, the real machine
    ''' position of that point is appended to lstBorderPointFU when Lato is "FU" and to
    ''' lstBorderPointFD for any other value. Because the stored count picks the edge to search,
    ''' repeated calls walk around the sheet.
    ''' </summary>
    Private Sub BorderFound(ByVal Lato As String)


        Dim CutterM As New ZenviTroClass.MachineModel(True)

        Dim XImage As New OC_Library.OCBitmapParser(dimCrocino, TipoCrocino, RisoluzioneBMP, CRSettings.FastDetection, CRSettings.ReversedColor, sogliaNero, scartoNero, PixelTolleranzaRiconoscimentoQuadrato, PixelTolleranzaRiconoscimentoCerchio, AreaInquadrataMM, VSettings.UM, CutterM.OffsetCamera)

        '?Prendo gli ultimi valori cmq dovrebbe essere +-0
        XImage.AngoloFoglio = AngoloFoglio

        Dim Pout As Point


        Dim SENSO As String
        ' For FU, counts 0-1 search the left edge (SX), 2-3 the bottom and 4 or more the right
        ' (DX); e.g. with three points stored the next shot searches BOTTOM. The other side only
        ' tells left (0-1) from bottom (2 or more).
        If Lato = "FU" Then
            If lstBorderPointFU.Count < 2 Then
                SENSO = "SX" ' "UP"
            ElseIf lstBorderPointFU.Count > 3 Then
                SENSO = "DX" '"DOWN"
            Else
                SENSO = "BOTTOM"
            End If
        Else
            If lstBorderPointFD.Count < 2 Then
                SENSO = "SX" 'UP
            Else
                SENSO = "BOTTOM"
            End If
        End If

        'metto a fuoco creo una nuova foto e la analizzo
        PipeMessageToServer("PipeServerCAM", "CAPTURE" & ";" & Str(RisoluzioneBMP.Width) & ";" & Str(RisoluzioneBMP.Height))
        ' Asks the camera server for a capture at the configured bitmap resolution and waits for
        ' it; if reading was switched off during the wait, the method stops without analysing
        ' anything.
        Try
            AspettaFoto()
            If LetturaBordiON = False Then Exit Sub
        Catch ex As CNCException
            ' A CNCException shows the emergency form modally and appends a timestamped line to
            ' Emergency.log under the data recording path before giving up on this point.
            Dim nFM As New frmEmergenza With {.Mess = ex.Description}
            nFM.ShowDialog()
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", (Now.ToShortDateString + " " + Now.ToLongTimeString) + " - " + ex.Description.ToString + " | " + ex.Message.ToString + vbNewLine)
            Exit Sub
        Catch ex As Exception
            ' Any other failure is only reported to the webcam app with a leading "!", and no
            ' point is stored.
            MessageToWebCamApp("!" & ex.Message)
            Exit Sub
        End Try
        Delay(SecondiRitardoFoto)

        MessageToWebCamApp(SharedLingua.MLingua(90, "Analisi immagine acquisita bordo..."))


        ' cmdFound is disabled while ParseBitmapBordo runs, so the search cannot be started again
        ' during the parse.
        cmdFound.IsEnabled = False
        Pout = XImage.ParseBitmapBordo(SENSO, "")
        cmdFound.IsEnabled = True
        'Aggiorno le variabili Principali
        KAngolo = XImage.KAngolo
        ' The parser's angle values are copied back to the shared fields, so the next call's
        ' parser starts from the updated sheet angle.
        AngoloFoglio = XImage.AngoloFoglio
        ' The machine position is read after the photo so that RealPositionBorders can turn the
        ' image point Pout into machine coordinates.
        posMacchina1 = MachinePosition(False)
        Dim posTemp22 As Point = XImage.RealPositionBorders(posMacchina1, Pout)

        Dim sideText As String

        ' Only a result with both coordinates negative counts as not found; a point with just one
        ' negative coordinate is stored like any other.
        If Pout.X < 0 And Pout.Y < 0 Then 'Non ha trovato il riferimento
            'click
            File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
            Dim t As Integer
            If Lato = "FU" Then
                t = lstBorderPointFU.Count
            Else
                t = lstBorderPointFD.Count
            End If

            ' The label names the edge and end being searched, taken from the stored count; e.g.
            ' two stored points give "BOTTOM SIDE, LEFT". Counts above 5 leave sideText unset, so
            ' the message carries no label.
            Select Case t
                Case 0
                    sideText = " (LEFT SIDE, UPPER) "
                Case 1
                    sideText = " (LEFT SIDE, LOWER) "
                Case 2
                    sideText = " (BOTTOM SIDE, LEFT) "
                Case 3
                    sideText = " (BOTTOM SIDE, RIGHT) "
                Case 4
                    sideText = " (RIGHT SIDE, LOWER) "
                Case 5
                    sideText = " (RIGHT SIDE, UPPER) "
            End Select
            MessageToWebCamApp("!" & SharedLingua.MLingua(91, "* Bordo non trovato, ripetere lettura") & sideText)

            ' After a miss the turret, delay and discard check run and no point is added, so the
            ' next call searches the same edge again.
            Torretta(10, True)

            Delay(SecondiRitardo)
            VerificaSeScartareFoglio()


        Else 'Lo ha trovato
            ' A found point goes to the list chosen by Lato, which moves the edge choice on for
            ' the next call.
            If Lato = "FU" Then
                lstBorderPointFU.Add(New Point(posTemp22.X, posTemp22.Y))
            Else
                lstBorderPointFD.Add(New Point(posTemp22.X, posTemp22.Y))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds mark positions from the first four points of lstBorderPointFD: points 0-1 define one
    ''' border line and points 2-3 the other, and their crossing is the theoretical corner. FD only
    ''' selects which entries of CrociniPosizioneRelativaAdAngoli supply the offsets; the border
    ''' points come from lstBorderPointFD in both cases. Results are appended to
    ''' lstPosiozioneCrociniRicalcolata, which is not cleared here.
    ''' </summary>
    Private Sub RicalcolaPosizioneCrociniFoglioDaBordi(ByVal FD As Boolean)

        Dim RigaSU = RettaPerDuePunti(lstBorderPointFD(0), lstBorderPointFD(1))
        Dim RigaGiu = RettaPerDuePunti(lstBorderPointFD(2), lstBorderPointFD(3))

        ' The corner where the two border lines meet is the reference point for the side tests
        ' below.
        Dim posTheorIntersezioneFoglio = IntersezioneTraDueRette(RigaSU(3), RigaSU(4), RigaGiu(3), RigaGiu(4))


        Dim CrocSX As Point
        Dim CrocUP As Point
        Dim CrocDwn As Point
        Dim CrocDX As Point

        ' For FD the offsets are read from indices 0-3, otherwise from 5, 4, 7 and 6. The groups
        ' are appended below in the order UP, SX, DX, Dwn.
        If FD Then
            CrocSX = CrociniPosizioneRelativaAdAngoli(0)
            CrocUP = CrociniPosizioneRelativaAdAngoli(1)
            CrocDwn = CrociniPosizioneRelativaAdAngoli(2)
            CrocDX = CrociniPosizioneRelativaAdAngoli(3)
        Else
            CrocSX = CrociniPosizioneRelativaAdAngoli(5)
            CrocUP = CrociniPosizioneRelativaAdAngoli(4)
            CrocDwn = CrociniPosizioneRelativaAdAngoli(7)
            CrocDX = CrociniPosizioneRelativaAdAngoli(6)
        End If

        Dim m1, q11, q111 As Double
        Dim m2, q22, q222 As Double

        Dim p1 As Point
        Dim p2 As Point
        Dim p3 As Point
        Dim p4 As Point

        Dim l As Point
        Dim r As Point

        ' l is the first point of the first border line and r the last point of the second;
        ' together with the corner they bound the region a candidate must lie in.
        l = lstBorderPointFD(0)
        r = lstBorderPointFD(3)

        ' Reading RigaSU(0..2) as a, b, c of a*x + b*y + c = 0, m1 is the slope -a/b, and q11 and
        ' q111 are the intercepts of the two parallels at distance CrocUP.X on either side.
        ' Shifting c by ±d*sqrt(a²+b²) moves the line by d. The other border is treated the same
        ' way with CrocUP.Y.
        m1 = (-RigaSU(0) / RigaSU(1))
        q11 = (-((RigaSU(2)) + CrocUP.X * Math.Sqrt(Math.Pow(RigaSU(0), 2) + Math.Pow(RigaSU(1), 2))) / (RigaSU(1)))
        q111 = (-((RigaSU(2)) - CrocUP.X * Math.Sqrt(Math.Pow(RigaSU(0), 2) + Math.Pow(RigaSU(1), 2))) / (RigaSU(1)))

        m2 = (-RigaGiu(0) / RigaGiu(1))
        q22 = (-((RigaGiu(2)) + CrocUP.Y * Math.Sqrt(Math.Pow(RigaGiu(0), 2) + Math.Pow(RigaGiu(1), 2))) / (RigaGiu(1)))
        q222 = (-((RigaGiu(2)) - CrocUP.Y * Math.Sqrt(Math.Pow(RigaGiu(0), 2) + Math.Pow(RigaGiu(1), 2))) / (RigaGiu(1)))

        ' The four crossings p1-p4 are the candidate mark positions, one for each combination of
        ' sides of the two borders.
        p1 = IntersezioneTraDueRette(m1, q11, m2, q22)
        p2 = IntersezioneTraDueRette(m1, q11, m2, q222)
        p3 = IntersezioneTraDueRette(m1, q111, m2, q22)
        p4 = IntersezioneTraDueRette(m1, q111, m2, q222)

        ' pmm is the cross product of (l - p) and (corner - l), and its sign tells which side of
        ' the line from l to the corner the candidate is on; pmmDx does the same for r. E.g. with
        ' l=(0,10), corner=(0,0), r=(10,0) and p=(5,5), pmm=50 and pmmDx=-50, so a point inside
        ' the corner's angle passes (pmm >= 0 and pmmDx <= 0).
        Dim pmm As Double = (l.X - p1.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p1.Y) * (posTheorIntersezioneFoglio.X - l.X)
        Dim pmmDx As Double = (r.X - p1.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p1.Y) * (posTheorIntersezioneFoglio.X - r.X)

        ' Candidates are tested in turn p1, p2, p3; when p3's test fails too, the last branch adds
        ' p4.
        If pmm < 0 Or pmmDx > 0 Then
            pmm = (l.X - p2.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p2.Y) * (posTheorIntersezioneFoglio.X - l.X)
            pmmDx = (r.X - p2.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p2.Y) * (posTheorIntersezioneFoglio.X - r.X)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p1)
        End If

        If pmm < 0 Or pmmDx > 0 Then
            pmm = (l.X - p3.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p3.Y) * (posTheorIntersezioneFoglio.X - l.X)
            pmmDx = (r.X - p3.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p3.Y) * (posTheorIntersezioneFoglio.X - r.X)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p2)
        End If

        If pmm < 0 Or pmmDx > 0 Then
            lstPosiozioneCrociniRicalcolata.Add(p4)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p3)
        End If



        ' Same construction for the SX offsets, reusing the border lines, l, r and the corner.
        m1 = (-RigaSU(0) / RigaSU(1))
        q11 = (-((RigaSU(2)) + CrocSX.X * Math.Sqrt(Math.Pow(RigaSU(0), 2) + Math.Pow(RigaSU(1), 2))) / (RigaSU(1)))
        q111 = (-((RigaSU(2)) - CrocSX.X * Math.Sqrt(Math.Pow(RigaSU(0), 2) + Math.Pow(RigaSU(1), 2))) / (RigaSU(1)))

        m2 = (-RigaGiu(0) / RigaGiu(1))
        q22 = (-((RigaGiu(2)) + CrocSX.Y * Math.Sqrt(Math.Pow(RigaGiu(0), 2) + Math.Pow(RigaGiu(1), 2))) / (RigaGiu(1)))
        q222 = (-((RigaGiu(2)) - CrocSX.Y * Math.Sqrt(Math.Pow(RigaGiu(0), 2) + Math.Pow(RigaGiu(1), 2))) / (RigaGiu(1)))

        p1 = IntersezioneTraDueRette(m1, q11, m2, q22)
        p2 = IntersezioneTraDueRette(m1, q11, m2, q222)
        p3 = IntersezioneTraDueRette(m1, q111, m2, q22)
        p4 = IntersezioneTraDueRette(m1, q111, m2, q222)

        pmm = (l.X - p1.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p1.Y) * (posTheorIntersezioneFoglio.X - l.X)
        pmmDx = (r.X - p1.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p1.Y) * (posTheorIntersezioneFoglio.X - r.X)

        If pmm < 0 Or pmmDx > 0 Then
            pmm = (l.X - p2.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p2.Y) * (posTheorIntersezioneFoglio.X - l.X)
            pmmDx = (r.X - p2.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p2.Y) * (posTheorIntersezioneFoglio.X - r.X)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p1)
        End If

        If pmm < 0 Or pmmDx > 0 Then
            pmm = (l.X - p3.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p3.Y) * (posTheorIntersezioneFoglio.X - l.X)
            pmmDx = (r.X - p3.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p3.Y) * (posTheorIntersezioneFoglio.X - r.X)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p2)
        End If

        If pmm < 0 Or pmmDx > 0 Then
            lstPosiozioneCrociniRicalcolata.Add(p4)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p3)
        End If


        ' Same construction for the DX offsets.
        m1 = (-RigaSU(0) / RigaSU(1))
        q11 = (-((RigaSU(2)) + CrocDX.X * Math.Sqrt(Math.Pow(RigaSU(0), 2) + Math.Pow(RigaSU(1), 2))) / (RigaSU(1)))
        q111 = (-((RigaSU(2)) - CrocDX.X * Math.Sqrt(Math.Pow(RigaSU(0), 2) + Math.Pow(RigaSU(1), 2))) / (RigaSU(1)))

        m2 = (-RigaGiu(0) / RigaGiu(1))
        q22 = (-((RigaGiu(2)) + CrocDX.Y * Math.Sqrt(Math.Pow(RigaGiu(0), 2) + Math.Pow(RigaGiu(1), 2))) / (RigaGiu(1)))
        q222 = (-((RigaGiu(2)) - CrocDX.Y * Math.Sqrt(Math.Pow(RigaGiu(0), 2) + Math.Pow(RigaGiu(1), 2))) / (RigaGiu(1)))

        p1 = IntersezioneTraDueRette(m1, q11, m2, q22)
        p2 = IntersezioneTraDueRette(m1, q11, m2, q222)
        p3 = IntersezioneTraDueRette(m1, q111, m2, q22)
        p4 = IntersezioneTraDueRette(m1, q111, m2, q222)

        pmm = (l.X - p1.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p1.Y) * (posTheorIntersezioneFoglio.X - l.X)
        pmmDx = (r.X - p1.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p1.Y) * (posTheorIntersezioneFoglio.X - r.X)

        If pmm < 0 Or pmmDx > 0 Then
            pmm = (l.X - p2.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p2.Y) * (posTheorIntersezioneFoglio.X - l.X)
            pmmDx = (r.X - p2.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p2.Y) * (posTheorIntersezioneFoglio.X - r.X)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p1)
        End If

        If pmm < 0 Or pmmDx > 0 Then
            pmm = (l.X - p3.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p3.Y) * (posTheorIntersezioneFoglio.X - l.X)
            pmmDx = (r.X - p3.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p3.Y) * (posTheorIntersezioneFoglio.X - r.X)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p2)
        End If

        If pmm < 0 Or pmmDx > 0 Then
            lstPosiozioneCrociniRicalcolata.Add(p4)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p3)
        End If


        ' Same construction for the Dwn offsets, the last group appended.
        m1 = (-RigaSU(0) / RigaSU(1))
        q11 = (-((RigaSU(2)) + CrocDwn.X * Math.Sqrt(Math.Pow(RigaSU(0), 2) + Math.Pow(RigaSU(1), 2))) / (RigaSU(1)))
        q111 = (-((RigaSU(2)) - CrocDwn.X * Math.Sqrt(Math.Pow(RigaSU(0), 2) + Math.Pow(RigaSU(1), 2))) / (RigaSU(1)))

        m2 = (-RigaGiu(0) / RigaGiu(1))
        q22 = (-((RigaGiu(2)) + CrocDwn.Y * Math.Sqrt(Math.Pow(RigaGiu(0), 2) + Math.Pow(RigaGiu(1), 2))) / (RigaGiu(1)))
        q222 = (-((RigaGiu(2)) - CrocDwn.Y * Math.Sqrt(Math.Pow(RigaGiu(0), 2) + Math.Pow(RigaGiu(1), 2))) / (RigaGiu(1)))

        p1 = IntersezioneTraDueRette(m1, q11, m2, q22)
        p2 = IntersezioneTraDueRette(m1, q11, m2, q222)
        p3 = IntersezioneTraDueRette(m1, q111, m2, q22)
        p4 = IntersezioneTraDueRette(m1, q111, m2, q222)

        pmm = (l.X - p1.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p1.Y) * (posTheorIntersezioneFoglio.X - l.X)
        pmmDx = (r.X - p1.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p1.Y) * (posTheorIntersezioneFoglio.X - r.X)

        If pmm < 0 Or pmmDx > 0 Then
            pmm = (l.X - p2.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p2.Y) * (posTheorIntersezioneFoglio.X - l.X)
            pmmDx = (r.X - p2.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p2.Y) * (posTheorIntersezioneFoglio.X - r.X)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p1)
        End If

        If pmm < 0 Or pmmDx > 0 Then
            pmm = (l.X - p3.X) * (posTheorIntersezioneFoglio.Y - l.Y) - (l.Y - p3.Y) * (posTheorIntersezioneFoglio.X - l.X)
            pmmDx = (r.X - p3.X) * (posTheorIntersezioneFoglio.Y - r.Y) - (r.Y - p3.Y) * (posTheorIntersezioneFoglio.X - r.X)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p2)
        End If

        If pmm < 0 Or pmmDx > 0 Then
            lstPosiozioneCrociniRicalcolata.Add(p4)
        Else
            lstPosiozioneCrociniRicalcolata.Add(p3)
        End If
    End Sub

    ''' <summary>
    ''' Warps every pass element so that the theoretical mark layout lands on the measured marks in
    ''' posCrocini. It does this with a projective map that takes the rectangle between the first
    ''' and third theoretical marks onto the quadrilateral of the four measured marks. Needs at
    ''' least two entries in listaPosTeoricheCrocini and four in posCrocini. Afterwards the pass is
    ''' resized, the theoretical list is cleared and the reading is closed.
    ''' </summary>
    Private Sub CorreggiGeometrieConCrocini(ByVal posCrocini As List(Of Point))

        'Scegli il crocino come sistema di riferimento
        Dim CrocinoCongelato As Point = listaPosTeoricheCrocini(0)
        ' Each stored theoretical position is shifted by half of dimCrocino to give the mark
        ' centre.
        CrocinoCongelato = New Point(CrocinoCongelato.X + dimCrocino / 2, CrocinoCongelato.Y + dimCrocino / 2)

        Dim crocinoAltro1 As Point = listaPosTeoricheCrocini(1)
        crocinoAltro1 = New Point(crocinoAltro1.X + dimCrocino / 2, crocinoAltro1.Y + dimCrocino / 2)

        Dim crocinoAltro2 As Point
        Dim CrocinoFW2SX As Point
        ' With only two theoretical marks, a third is made by offsetting the second in Y by
        ' scarto, so a rectangle can still be formed.
        If listaPosTeoricheCrocini.Count = 2 Then
            Dim CrocinoAltro As Point
            Dim scarto As Double
            scarto = FunzioniGeneriche.ConvertUM("mm", MyPassP.Height - (FunzioniGeneriche.ConvertUM("mm", 20)))
            CrocinoAltro = New Point(crocinoAltro1.X, crocinoAltro1.Y + scarto)
            CrocinoFW2SX = New Point(CrocinoCongelato.X, CrocinoAltro.Y)
            crocinoAltro2 = CrocinoAltro
        ElseIf listaPosTeoricheCrocini.Count = 3 Then
            crocinoAltro2 = listaPosTeoricheCrocini(2)
            crocinoAltro2 = New Point(crocinoAltro2.X + dimCrocino / 2, crocinoAltro2.Y + dimCrocino / 2)
            CrocinoFW2SX = New Point(listaPosTeoricheCrocini(0).X + dimCrocino / 2, listaPosTeoricheCrocini(2).Y + dimCrocino / 2)
        Else
            crocinoAltro2 = listaPosTeoricheCrocini(2)
            crocinoAltro2 = New Point(crocinoAltro2.X + dimCrocino / 2, crocinoAltro2.Y + dimCrocino / 2)
            CrocinoFW2SX = listaPosTeoricheCrocini(3)
            CrocinoFW2SX = New Point(CrocinoFW2SX.X + dimCrocino / 2, CrocinoFW2SX.Y + dimCrocino / 2)
        End If
        'C1 Crocino Foglio Teorico(congelato) - C2 Punto teorico sfasato sullo stesso 
        Dim C1 As Point = CrocinoCongelato
        ' C1 and C2 are opposite corners of the theoretical rectangle; C1 is also the origin that
        ' all points are measured from.
        Dim C2 As Point = crocinoAltro2

        Dim P0Above As Point = posCrocini(0)
        Dim P0Below As Point = posCrocini(1)

        ' Measured marks are shifted into the frame with C1 at the origin, matching the -C1 shift
        ' applied to the geometry below.
        P0Above = New Point(P0Above.X - C1.X, P0Above.Y - C1.Y)
        P0Below = New Point(P0Below.X - C1.X, P0Below.Y - C1.Y)
        Dim P0Above2 As Point = posCrocini(2)
        Dim P0Below2 As Point = posCrocini(3)

        P0Above2 = New Point(P0Above2.X - C1.X, P0Above2.Y - C1.Y)
        P0Below2 = New Point(P0Below2.X - C1.X, P0Below2.Y - C1.Y)

        Dim bb As Rect = New Rect(C1, C2)
        Dim m As MatrixNA
        Dim w As Double
        Dim h As Double
        w = bb.Width
        h = bb.Height

        ' m scales the theoretical rectangle to the unit square, so C1 and C2 must differ in both
        ' X and Y.
        m = New MatrixNA(1 / w, 0, 0, 0, 1 / h, 0, 0, 0, 1)

        ' m3 maps the unit square's origin and axes onto posCrocini(0) and the vectors to
        ' posCrocini(1) and posCrocini(3). Its translation sits in the last row, so points are
        ' treated as row vectors.
        Dim ox As Double = P0Above.X
        Dim oy As Double = P0Above.Y
        Dim a11 As Double = P0Below.X - ox
        Dim a12 As Double = P0Below.Y - oy
        Dim a21 As Double = P0Below2.X - ox
        Dim a22 As Double = P0Below2.Y - oy

        Dim m3 As New MatrixNA(a11, a12, 0, a21, a22, 0, ox, oy, 1)

        ' a and b are the coordinates of posCrocini(2) in that axis pair, found by Cramer's rule;
        ' det is zero when the three measured marks used as origin and axes are collinear.
        Dim det As Double = a11 * a22 - a12 * a21
        Dim a As Double = ((a22 * P0Above2.X - a21 * P0Above2.Y + a21 * oy - a22 * ox) / det)
        Dim b As Double = ((a11 * P0Above2.Y - a12 * P0Above2.X + a12 * ox - a11 * oy) / det)

        ' sa, sb and the Tx, Ty column add the perspective term that sends the square's fourth
        ' corner to posCrocini(2). If the marks form a parallelogram, a = b = 1, so sa = sb = 1,
        ' Tx = Ty = 0 and m4 is the identity. a + b must differ from 1.
        Dim sa As Double = (a / (a + b - 1))
        Dim sb As Double = (b / (a + b - 1))

        Dim Tx As Double
        Dim Ty As Double
        Tx = sa - 1
        Ty = sb - 1
        Dim m4 As New MatrixNA(sa, 0, Tx, 0, sb, Ty, 0, 0, 1)


        ' In row-vector order the chain first scales to the unit square, then applies the
        ' perspective step, then maps onto the measured marks.
        Dim FinalMatrix As MatrixNA = m * m4 * m3


        'eliminargli i taaaactticcc
        Dim PList As List(Of PassElement)
        ' Elements whose CutIndex is -100 are dropped by rebuilding the collection from the others
        ' before any transform.
        PList = New List(Of PassElement)
        For i = 0 To MyPassP.PassElements.Count - 1
            If Not (MyPassP.PassElements(i).CutIndex = -100) Then
                PList.Add(MyPassP.PassElements(i))
            End If
        Next
        MyPassP.PassElements.Clear()

        For i = 0 To PList.Count - 1
            MyPassP.PassElements.Add(PList(i))
        Next
        CanvasPP.Children.Clear()

        MyPassP.Path = ""
        dopNamePass.Content = ""

        Machine = New ZenviTroClass.MachineModel(True)
        For Each p As PassElement In MyPassP.PassElements

            Dim Lay As New List(Of Short)
            Dim Ctt As New List(Of TypeOfCut)
            Dim uti As New List(Of String)
            Dim gN As String = p.Apertures(0).CuttingGroup
            Lay.Clear()
            Ctt.Clear()
            uti.Clear()
            Dim gg As Windows.Media.PathGeometry
            ' Layer, cut type and tool code are copied from one aperture per path geometry so that
            ' ReBuild can reapply them. The cutting group of aperture 0 is saved and put back
            ' after ReBuild.
            For i = 0 To p.ObjTemplate.pathgeo.count - 1
                Lay.Add(p.Apertures(i).Layer)
                Ctt.Add(p.Apertures(i).CutType)
                uti.Add(p.Apertures(i).UtensileCode)
            Next

            ' Only the first figure of the first path geometry is transformed: it is cloned, moved
            ' into the C1-origin frame, warped as a polygon and moved back. That single figure
            ' becomes the element's new geometry.
            gg = CType(p.ObjTemplate, _0_WPFLibrary.V000).PathGeo.Item(0).Clone
            gg = TrasformGeo.AddValToPoint(gg, -C1.X, -C1.Y)

            Dim MyPoly As Windows.Shapes.Polygon
            MyPoly = ZenviTroWDLL.FunzioniESub.fromPfigureToPolygon(gg.Figures(0))

            Dim primo As New NonAffinePolygonTransformer
            primo.Polygons.Clear() 'Here I add as many polygons as I want
            primo.Polygons.Add(MyPoly)
            primo.Matrix = FinalMatrix
            Dim MyOutputPoly2 As Windows.Media.PathFigure
            MyOutputPoly2 = ZenviTroWDLL.FunzioniESub.fromPolygonToPathfigure(primo.TransformedPolygon.Item(0))
            gg.Figures.Clear()
            gg.Figures.Add(MyOutputPoly2)
            gg = TrasformGeo.AddValToPoint(gg, C1.X, C1.Y)

            Dim gpo As New _0_WPFLibrary.V000(New List(Of Windows.Media.PathGeometry) From {gg})
            p.ReBuild(gpo.clone(False), Lay, Ctt, uti, True)
            p.Apertures(0).CuttingGroup = gN
            p.UpdatePositionAndBounds()
        Next
        '-----------------------------------------------------------------------------

        '++++++++++++++++++++++++++++++++++++++
        'Calcola Dimensioni
        MyPassP.Width = CDbl(Format(MyPassP.GetGlobalBounds.Width * 1.3, "0.00"))
        ' The pass size is the global bounds enlarged by 30% and rounded to two decimals; e.g. a
        ' bounds height of 200 gives 260.00.
        MyPassP.Height = CDbl(Format(MyPassP.GetGlobalBounds.Height * 1.3, "0.00"))
        lblMatWValue.Content = MyPassP.Width
        lblMatHValue.Content = MyPassP.Height
        CalcolaCanvasSize()
        DoEvents(Me.Dispatcher)

        ' Reading state is reset and the theoretical mark list is cleared so the next reading
        ' starts from scratch; then the camera light is switched off.
        ripartireDaSecondoCrocino = False
        listaPosTeoricheCrocini.Clear()

        LuceTelecamera(False)

        If CicloAutoOn Then AbortLettura(False) Else AbortLettura(True)
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub ButtonTest_Click(sender As Object, e As RoutedEventArgs) Handles ButtonTest.Click

    End Sub
#End Region

End Class
