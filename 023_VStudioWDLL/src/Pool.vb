' Lays out copies of passepartout pieces on a sheet of Widht by Height, less BorderX and BorderY.
' It can also nest copies inside straight rectangular openings of copies already placed.
' GeneraPiazzamento sorts ListaWPassBase by decreasing area, then fills each piece's quantity
' through AnnidaInFinestra (nest in a recorded window) and PiazzaSulCartone (dock on the sheet),
' in an order set by PriorityToNest. Every placed copy is built by CreaPiazzato, appended to
' ListaWPassDef and passed to RegistraFinestre, which turns its qualifying openings into entries
' of ListaFinestre. CentraAnnidati then recentres the contents of obstacle-free windows.
Imports VStudioClass
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports _0_WPFLibrary

Public Class Pool

    '********************************************************************************************
    'Nuova implementazione ottimizzata ad angolo
    '********************************************************************************************
    Public Property ListaWPassBase As New List(Of WPassepartout)
    ''' <summary>
    ''' Output list of placed copies, each with its sheet position in Origin. Every docking and
    ''' measuring routine (DockPoint, MaxYPool, MaxYAtPosX and the others) reads it as occupied
    ''' space. Nested copies are added here too, inside their host's rectangle.
    ''' </summary>
    Public Property ListaWPassDef As New List(Of WPassepartout)

    ''' <summary>
    ''' Sheet size; the usable area runs from 0 to Widht - BorderX and from 0 to Height - BorderY.
    ''' No border is subtracted on the left or top side.
    ''' </summary>
    Public Property Widht As Double
    Public Property Height As Double

    ''' <summary>
    ''' Gap kept around nested copies inside a window. Sheet docking reads
    ''' LavorazioneShared.WPool.Spacing rather than this property.
    ''' </summary>
    Public Property Spacing As Double

    ''' <summary>
    ''' When True, RettangoloSulCartone and RettangoloLocale mirror X across the piece width when
    ''' converting opening bounds between piece and sheet coordinates.
    ''' </summary>
    Public Property FaceDown As Boolean

    ''' <summary>
    ''' When True, CreaPiazzato appends an engraved label carrying JobPool to every placed copy.
    ''' </summary>
    Public Property matStylus As Boolean

    Public Property SendingToCutNow As Boolean = False

    Public Property BorderX As Double
    Public Property BorderY As Double

    ''' <summary>
    ''' Reference canvas sized to the sheet aspect ratio by CalcolaCanvasSize; CreaPiazzato passes
    ''' it to XVideo and YVideoTop when a copy is rotated.
    ''' </summary>
    Dim canvasPP As New Canvas()

    ''' <summary>
    ''' Chooses the fill order in GeneraPiazzamento: True tries window nesting before sheet docking
    ''' for each copy; False docks everything it can on the sheet first and nests the rest
    ''' afterwards.
    ''' </summary>
    Public PriorityToNest As Boolean = True

    'Struttura di appoggio per gestire la finestra cliente
    Private ListaFinestre As New List(Of FinestraPool)

#Region "Funzioni di supporto"

    ''' <summary>
    ''' Counts copies still to place by summing QtaPool - DonePool over the base list. Example:
    ''' pieces at 5 requested with 3 done and 2 requested with 2 done give 2.
    ''' </summary>
    Public Function RimanenzaTotale() As Integer
        Dim wp As WPassepartout
        RimanenzaTotale = 0

        For Each wp In ListaWPassBase
            RimanenzaTotale += wp.QtaPool - wp.DonePool
        Next
    End Function

#End Region

#Region "Attribuzione Coordinate"
    ''' <summary>
    ''' CalcolaCanvasSize runs first because CreaPiazzato relies on canvasPP when it rotates a copy.
    ''' </summary>
    Public Sub GeneraPiazzamento()

        Dim WpBaseAng As WPassepartout

        CalcolaCanvasSize()

        'Preordino la lista dei passepartout in base area decrescente
        ListaWPassBase.Sort(Function(wp1, wp2) (wp1.Width * wp1.Height).CompareTo(wp2.Width * wp2.Height))
        ' Sort orders by ascending width times height, and Reverse turns that into descending, so
        ' the largest pieces claim space first. List.Sort is not stable, so the relative order of
        ' equal-area pieces is not fixed.
        ListaWPassBase.Reverse()

        ' Windows are rebuilt for each run; copies already in ListaWPassDef from an earlier run
        ' still occupy the sheet but offer no windows.
        ListaFinestre.Clear()

        If (PriorityToNest) Then    'Annidamento prioritario

            'Ciclo per piazzare i ripari nelle finestre già definite
            For Each WpBaseAng In ListaWPassBase
                ' Each successful placement raises DonePool through CreaPiazzato, which is what
                ' ends the loop. Exit Do stops it when neither a window nor the sheet has room,
                ' leaving the rest of the quantity unplaced.
                Do While WpBaseAng.DonePool < WpBaseAng.QtaPool
                    If Not AnnidaInFinestra(WpBaseAng) Then
                        If Not PiazzaSulCartone(WpBaseAng) Then
                            Exit Do
                        End If
                    End If
                Loop
            Next

        Else        'Annidamento non prioritario, passo piazzandoli sul cartone e poi annidando quei passepartout che posso

            'Ciclo per piazzare quanti più passepartout possibili sul cartone
            For Each WpBaseAng In ListaWPassBase
                ' First phase: dock as many copies as fit on the sheet, piece by piece, largest
                ' first.
                Do While WpBaseAng.DonePool < WpBaseAng.QtaPool
                    If Not PiazzaSulCartone(WpBaseAng) Then
                        Exit Do
                    End If
                Loop
            Next

            'Passo a riempire le finestre
            For Each WpBaseAng In ListaWPassBase
                ' Second phase: leftover copies go into windows, which now include every window
                ' registered by copies docked in the first phase.
                Do While WpBaseAng.DonePool < WpBaseAng.QtaPool
                    If Not AnnidaInFinestra(WpBaseAng) Then
                        Exit Do
                    End If
                Loop
            Next
        End If

        'Giustificazione
        CentraAnnidati()

    End Sub

    ''' <summary>
    ''' Piazza sul cartone un passepartout
    ''' </summary>
    ''' <param name="WpBase">Passepartout base</param>
    ''' <returns>Ritorna False se non ci sono posti</returns>
    ''' <remarks></remarks>
    Private Function PiazzaSulCartone(WpBase As WPassepartout) As Boolean
        ' PtPosto holds (-1,-1) while no place is found, since DockPoint returns that on failure.
        ' Each later stage runs only while X is still -1, so the first stage that succeeds decides
        ' the position.
        Dim PtPosto As Point
        Dim Ruotato As Boolean

        ' Upper limits of the 50 mm probing scans below; they match the usable area DockPoint
        ' checks against.
        Dim ConsentitoH As Double = Widht - BorderX
        Dim ConsentitoV As Double = Height - BorderY

        ' Starting offset from the sheet edge and extra gap beyond the current extremes.
        Dim distSpacing As Double = ConvertUM("mm", 5)

        ' nY lies below the lowest bottom edge of all placed copies and nX right of the rightmost
        ' edge. With nothing placed, both equal distSpacing.
        Dim nY As Double = MaxYPool() + distSpacing      'Fondo del cartone
        Dim nX As Double = MaxXPool() + distSpacing      'Fondo del cartone

        'Muovo il punto di definizione nella posizione più in basso e a sinistra
        '===========================================================================================================================================
        PtPosto = DockPoint(New Point(distSpacing, nY), New Size(WpBase.Width, WpBase.Height))            'Verifico che non posso farlo entrare in fondo non ruotato
        ' Candidate order: below everything, right of everything, a 50 mm scan along X, a 50 mm
        ' scan along Y. The same four are then tried with width and height swapped, so an
        ' unrotated fit is always preferred over a rotated one.
        Ruotato = False
        ' The bottom row is full, so try a column to the right of all placed copies.
        If PtPosto.X = -1 Then
            PtPosto = DockPoint(New Point(nX, distSpacing), New Size(WpBase.Width, WpBase.Height))            'Verifico che non posso farlo entrare a destra non ruotato
        End If

        'Provo a trovare un posto a partire da un oggetto definito a sinistra
        '===========================================================================================================================================
        If PtPosto.X = -1 Then
            ' Probes X every 50 mm. The release point sits just under the lowest copy crossing
            ' that X; MaxYAtPosX already adds Spacing, and distSpacing is added again. DockPoint
            ' then derives the actual position from the copies around that point.
            For nnX As Double = ConvertUM("mm", 50) To ConsentitoH Step ConvertUM("mm", 50)
                Dim PointReleas As New Point(nnX, MaxYAtPosX(nnX) + distSpacing)
                PtPosto = DockPoint(PointReleas, New Size(WpBase.Width, WpBase.Height))
                If PtPosto.X <> -1 Then
                    Exit For
                End If
            Next
        End If

        'Provo a trovare un posto a partire da un oggetto definito alto
        '===========================================================================================================================================
        If PtPosto.X = -1 Then
            ' Same probing along Y, with the release point just right of the rightmost copy
            ' crossing that Y.
            For nnY As Double = ConvertUM("mm", 50) To ConsentitoV Step ConvertUM("mm", 50)
                Dim PointReleas As New Point(MaxXAtPosY(nnY) + distSpacing, nnY)
                PtPosto = DockPoint(PointReleas, New Size(WpBase.Width, WpBase.Height))
                If PtPosto.X <> -1 Then
                    Exit For
                End If
            Next
        End If

        'Verifica del piazzamento ruotato
        '===========================================================================================================================================
        If PtPosto.X = -1 Then
            ' Ruotato is set before the result is known. It matters only when a place is found,
            ' and from here on every candidate uses swapped dimensions.
            PtPosto = DockPoint(New Point(distSpacing, nY), New Size(WpBase.Height, WpBase.Width))            'Verifico che non posso farlo entrare in fondo ruotato di 90°
            Ruotato = True
        End If

        If PtPosto.X = -1 Then
            PtPosto = DockPoint(New Point(nX, distSpacing), New Size(WpBase.Height, WpBase.Width))            'Verifico che non posso farlo entrare a destra ruotato di 90°
            Ruotato = True
        End If


        If PtPosto.X = -1 Then
            For nnX As Double = ConvertUM("mm", 50) To ConsentitoH Step ConvertUM("mm", 50)
                Dim PointReleas As New Point(nnX, MaxYAtPosX(nnX) + distSpacing)
                PtPosto = DockPoint(PointReleas, New Size(WpBase.Height, WpBase.Width))            'Piazzo in alto a sinistra ruotato
                If PtPosto.X <> -1 Then
                    Ruotato = True
                    Exit For
                End If
            Next
        End If

        If PtPosto.X = -1 Then
            For nnY As Double = ConvertUM("mm", 50) To ConsentitoV Step ConvertUM("mm", 50)
                Dim PointReleas As New Point(MaxXAtPosY(nnY) + distSpacing, nnY)
                PtPosto = DockPoint(PointReleas, New Size(WpBase.Height, WpBase.Width))            'Piazzo in alto a sinistra ruotato
                If PtPosto.X <> -1 Then
                    Ruotato = True
                    Exit For
                End If
            Next
        End If

        'Verifico che ci sia un posto
        '===========================================================================================================================================
        If PtPosto.X = -1 Then
            ' DonePool is left unchanged, so the caller's loop ends for this piece.
            Return False
        Else
            'Piazzo sul cartone
            Dim NewWp As WPassepartout = CreaPiazzato(WpBase, Ruotato, PtPosto, 0)
            ' Adding the copy here makes it occupied space for every later DockPoint call.
            ' CreaPiazzato has already counted it in DonePool.
            ListaWPassDef.Add(NewWp)

            'Calcolo delle finestre libere
            RegistraFinestre(NewWp)

            Return True
        End If

    End Function

    ''' <summary>
    ''' Cerca se ci sono finestre dove annidare
    ''' </summary>
    ''' <param name="WpBase">Passepartout Base</param>
    ''' <returns>False solo quando non trova finestre</returns>
    ''' <remarks></remarks>
    Private Function AnnidaInFinestra(WpBase As WPassepartout) As Boolean

        ' Best-fit search over windows: among those where CercaPosto finds room, the one with the
        ' smallest remaining free area wins.
        Dim FinestraPiazzato As FinestraPool = Nothing		'Finestra dentro la quale ho piazzato il ripap
        Dim Origine As New Point			'Nuova origina del ripa piazzato
        Dim Ruotato As Boolean				'Segnala se è ruotato
        ' The free area is compared before CercaPosto runs, so windows not smaller than the
        ' current best are skipped without searching. With the strict <, the first of equally free
        ' windows is kept. Example: fitting windows with 400 and 250 free give the 250 one,
        ' whatever the list order.
        Dim SpazioMinimo As Double = Double.MaxValue	'Spazio minimo per migliorare la ricerca

        'Analizzo tutte le finestre cercando dove piazzare il ripa
        For Each fin As FinestraPool In ListaFinestre
            Dim NewPosto As New Point
            Dim NewRuotato As Boolean = False

            'Utilizzo una finestra solo se il suo spazio iniziale è minore di quello minimo
            If SpazioLibero(fin) < SpazioMinimo Then

                'Quando ho trovato un piazzamento libero 
                If CercaPosto(fin, WpBase, NewPosto, NewRuotato) Then
                    'Verifico se è il più conveniente
                    FinestraPiazzato = fin
                    Origine = NewPosto
                    Ruotato = NewRuotato
                    SpazioMinimo = SpazioLibero(fin)

                End If
            End If
        Next

        If FinestraPiazzato Is Nothing Then
            'Se non ho trovato una finestra libera
            Return False
        Else
            'Piazzo nella finestra così trovata
            Dim CodNest As Integer = 0
            ' When NestingMode is "N", a nested copy gets one more than its host's CodNesting. A
            ' copy inside a copy that is itself inside a sheet-docked copy therefore gets 2;
            ' otherwise the code stays 0.
            If (LavorazioneShared.VSettings.NestingMode = "N") Then
                CodNest = FinestraPiazzato.Ospite.CodNesting + 1
            End If

            Dim WpNew As WPassepartout = CreaPiazzato(WpBase, Ruotato, Origine, CodNest)
            ' Registering the copy in the window's Annidati makes later searches in this window
            ' avoid it, and lets CentraAnnidati and Sposta move it with the window.
            FinestraPiazzato.Annidati.Add(WpNew)
            ListaWPassDef.Add(WpNew)

            'Calcolo delle finestre libere
            RegistraFinestre(WpNew)

            Return True
        End If
    End Function

    ''' <summary>
    ''' DonePool of the base piece is raised before the copy is built and then copied to it, so each
    ''' copy carries its own 1-based ordinal. Example: the third copy gets DonePool 3.
    ''' </summary>
    Private Function CreaPiazzato(WpBase As WPassepartout, Ruotato As Boolean, Origine As Point, CodNest As Integer) As WPassepartout

        'Genero il nuovo passepartout
        WpBase.DonePool += 1
        ' The copy's geometry is loaded from a .VDS file under PathSettings\POOL, named from
        ' JobPool through Utility.FileNameValido, not taken from WpBase.
        Dim WpNew As New WPassepartout(LavorazioneShared.PathSettings & "\POOL\" & Utility.FileNameValido(WpBase.JobPool) & ".VDS")

        'Ruoto se devo
        If Ruotato Then
            ' For rotation, a canvas sized from WpBase's width and height is scaled through XVideo
            ' and YVideoTop against canvasPP and the WPool sheet size, then handed to the copy
            ' before Ruota(-90). The placement search used Height by Width for this case.
            Dim NewCanvasPP As New Canvas()
            Dim wPP As Double = XVideo(Utility.ConvertUM(WpBase.UM, WpBase.Width), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.WPool.Widht))
            Dim hPP As Double = YVideoTop(Utility.ConvertUM(WpBase.UM, WpBase.Height), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.WPool.Height))
            NewCanvasPP.Width = wPP
            NewCanvasPP.Height = hPP
            WpNew.MyCanvas = NewCanvasPP
            WpNew.Ruota(-90)
        End If

        ' This runs before the optional label is added, so the label's layer below is read after
        ' every aperture has been set to 1. Both branches there yield 1.
        For Each pellPool As PassElement In WpNew.PassElements		'Riporto ai layer vecchi.
            For Each apPool As Apertura In pellPool.Apertures
                apPool.Layer = 1
            Next
        Next

        'Imposto le proprietà
        WpNew.Origin = New Point(Origine.X, Origine.Y)
        WpNew.CodNesting = CodNest
        WpNew.JobPool = WpBase.JobPool
        WpNew.QtaPool = WpBase.QtaPool
        WpNew.DonePool = WpBase.DonePool

        'Scrivo il numero di pool se richiesto
        If matStylus Then
            ' The label is sized against the copy's own Width and Height, so its placement and
            ' mirroring follow the piece's dimensions.
            Dim Lay As Integer
            If WpNew.PassElements.Count = 0 OrElse WpNew.PassElements(0).Apertures.Count = 0 Then
                Lay = 1
            Else
                Lay = WpNew.PassElements(0).Apertures(0).Layer
            End If
            WpNew.PassElements.Add(GeneraLabel(WpNew.JobPool, Lay, WpNew.Width, WpNew.Height))
        End If

        Return WpNew
    End Function

#Region "Calcolo delle finestre libere"

    ''' <summary>
    ''' Millimetre margin, converted through DaMm. It shrinks each window inward and grows each
    ''' obstacle outward, keeping nested copies this far from existing cut paths.
    ''' </summary>
    Private Const MargineFinestraMM As Double = 4.0

    ''' <summary>
    ''' Classifica le finestre libere all'interno del passepartout indicato
    ''' </summary>
    ''' <param name="WpOspite">Passepartout annidato</param>
    ''' <remarks></remarks>
    Private Sub RegistraFinestre(WpOspite As WPassepartout)

        'Verifico se ci sono nuove finestre libere
        Dim MargineFinestra As Double = DaMm(MargineFinestraMM)
        ' Each PassElement whose first aperture passes FinestraAnnidabile yields at most one
        ' window, spanning that aperture's bounding box.
        For Each pPool_Ospite As PassElement In WpOspite.PassElements

            'Verifico se l'elemento è annidabile
            If FinestraAnnidabile(pPool_Ospite) Then

                'Verifico l'area occupata dalla figura
                Dim Area As Rect = RettangoloSulCartone(WpOspite, pPool_Ospite.Apertures(0).GeoDraw.Geometry.Bounds)
                ' The opening's bounds, now in sheet coordinates, shrink by the margin on every
                ' side. Example: a 100 by 80 mm opening becomes a 92 by 72 mm window. If a side is
                ' 8 mm or less, Inflate yields an empty Rect, which the next test rejects.
                Area.Inflate(-MargineFinestra, -MargineFinestra)

                'Se l'area ha spazio
                If Not Area.IsEmpty AndAlso Area.Width > 0 AndAlso Area.Height > 0 Then
                    'Creo nuova finestra
                    Dim NewFin As New FinestraPool
                    ' A new window starts with no nested copies; Ospite links it to its host so
                    ' Sposta can move it along with that piece.
                    NewFin.Area = Area
                    NewFin.Ospite = WpOspite

                    'Area che include anche lo spessore del taglio
                    Dim AreaCut As Rect = RettangoloLocale(WpOspite, Area)
                    ' Shrinking and then regrowing by the same margin brings AreaCut back to
                    ' roughly the opening's bounds in piece coordinates. Any other contour
                    ' reaching into that box becomes an obstacle.
                    AreaCut.Inflate(MargineFinestra, MargineFinestra)

                    'Verifico gli ingombri dentro l'area
                    For Each pPool_AperturaIsole As PassElement In WpOspite.PassElements

                        'Ogni isola occupa
                        For Each pApIsola As Apertura In pPool_AperturaIsole.Apertures

                            'Verifico se il tracciato tocca l'area
                            If pApIsola IsNot pPool_Ospite.Apertures(0) AndAlso TracciatoTocca(pApIsola.GeoDraw.Geometry, AreaCut) Then
                                'Calcolo ingombro
                                Dim Ingombro As Rect = RettangoloSulCartone(WpOspite, pApIsola.GeoDraw.Geometry.Bounds)
                                ' The obstacle is the whole bounding box of the touching contour,
                                ' in sheet coordinates and grown by the margin. The opening's own
                                ' aperture is excluded by the IsNot test above.
                                Ingombro.Inflate(MargineFinestra, MargineFinestra)
                                NewFin.Ingombri.Add(Ingombro)
                            End If

                        Next
                    Next

                    'Aggiungo la finestra alla lista
                    ListaFinestre.Add(NewFin)
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Definisce l'idoneità della larghezza
    ''' </summary>
    ''' <param name="pel">Figura da verificare</param>
    ''' <returns>True se è idonea, basandosi su tutte regole</returns>
    ''' <remarks></remarks>
    Private Function FinestraAnnidabile(pel As PassElement) As Boolean

        'Verifico se ha apertura
        If pel.Apertures.Count = 0 Then
            Return False
        End If

        ' Only the first aperture's cut type counts. The four listed types qualify, and only if
        ' their outline is an axis-aligned rectangle.
        Select Case pel.Apertures(0).CutType
            Case EnumClass.TypeOfCut.R_CopriMaterasso, EnumClass.TypeOfCut.R_CopriSottomaterasso, Is = EnumClass.TypeOfCut.R_Lavello, Is = EnumClass.TypeOfCut.R_StessaForma
                Return IsRettangoloDritto(pel.Apertures(0).GeoDraw.Geometry)
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Accepts only a single-figure PathGeometry made solely of LineSegments. Steps: collect
    ''' vertices, require the path to return to its start, drop collinear points, require exactly
    ''' four vertices, place each on a distinct corner of the bounds, and require every side to be
    ''' axis-parallel.
    ''' </summary>
    Private Function IsRettangoloDritto(geo As Geometry) As Boolean

        Dim pg As PathGeometry = TryCast(geo, PathGeometry)
        If pg Is Nothing OrElse pg.Figures.Count <> 1 Then
            Return False
        End If

        ' Every coordinate comparison below uses a 0.01 mm tolerance.
        Dim tol As Double = DaMm(0.01)

        Dim fig As PathFigure = pg.Figures(0)
        Dim verts As New List(Of Point)
        verts.Add(fig.StartPoint)

        For Each ps In fig.Segments
            If Not TypeOf ps Is LineSegment Then
                Return False
            End If

            Dim endPt As Point = DirectCast(ps, LineSegment).Point
            ' Points within tolerance of the previous vertex are skipped, so zero-length segments
            ' add no vertices.
            If Not StessoPunto(endPt, verts(verts.Count - 1), tol) Then
                verts.Add(endPt)
            End If
        Next

        ' The last explicit point must coincide with the start. A figure closed only through its
        ' IsClosed flag, without a final segment back to the start, is rejected here.
        If verts.Count < 2 OrElse Not StessoPunto(verts(verts.Count - 1), verts(0), tol) Then
            Return False
        End If

        ' Drops the closing copy of the start point so each corner appears once.
        verts.RemoveAt(verts.Count - 1)

        Dim i As Integer = 0
        ' A vertex is removed when it and both neighbours share X, or share Y, and the direction
        ' carries on the same way (product > 0). The scan restarts at 0 after each removal and
        ' stops at four vertices. Example: (0,0),(5,0),(10,0),(10,8),(0,8) loses (5,0).
        Do While verts.Count > 4 AndAlso i < verts.Count
            Dim prev As Point = verts((i + verts.Count - 1) Mod verts.Count)
            Dim curr As Point = verts(i)
            Dim [next] As Point = verts((i + 1) Mod verts.Count)

            Dim horiz As Boolean = Math.Abs(prev.X - curr.X) <= tol AndAlso Math.Abs(curr.X - [next].X) <= tol AndAlso (curr.Y - prev.Y) * ([next].Y - curr.Y) > 0
            Dim vert As Boolean = Math.Abs(prev.Y - curr.Y) <= tol AndAlso Math.Abs(curr.Y - [next].Y) <= tol AndAlso (curr.X - prev.X) * ([next].X - curr.X) > 0
            If horiz OrElse vert Then
                verts.RemoveAt(i)
                i = 0
            Else
                i += 1
            End If
        Loop

        ' Fewer than four vertices is a degenerate shape; more than four means a non-rectangular
        ' outline such as an L shape.
        If verts.Count <> 4 Then
            Return False
        End If

        Dim b As Rect = pg.Bounds
        If b.IsEmpty OrElse b.Width <= tol OrElse b.Height <= tol Then
            Return False
        End If

        Dim corners As New List(Of Integer)
        For Each v As Point In verts
            ' Each vertex must sit on a different corner of the bounding box. This rejects, for
            ' example, a square turned 45 degrees, whose vertices fall mid-side of its bounds.
            Dim idx As Integer = AngoloIngombro(v, b, tol)
            If idx < 0 OrElse corners.Contains(idx) Then
                Return False
            End If
            corners.Add(idx)
        Next

        ' Each consecutive pair must share X or Y. With four distinct corners, this rejects a
        ' crossing order such as NW, SE, NE, SW, where NW to SE is diagonal.
        For j As Integer = 0 To 3
            Dim a As Point = verts(j)
            Dim c As Point = verts((j + 1) Mod 4)
            If Math.Abs(a.X - c.X) > tol AndAlso Math.Abs(a.Y - c.Y) > tol Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' In quale angolo dell'ingombro cade un vertice (0=NW, 1=NE, 2=SE, 3=SW), -1 se non è un angolo.
    ''' </summary>
    Private Function AngoloIngombro(p As Point, r As Rect, tol As Double) As Integer
        Dim sx As Boolean = Math.Abs(p.X - r.Left) <= tol
        Dim ex As Boolean = Math.Abs(p.X - r.Right) <= tol
        Dim sy As Boolean = Math.Abs(p.Y - r.Top) <= tol
        Dim ey As Boolean = Math.Abs(p.Y - r.Bottom) <= tol

        If sx AndAlso sy Then Return 0
        If ex AndAlso sy Then Return 1
        If ex AndAlso ey Then Return 2
        If sx AndAlso ey Then Return 3
        Return -1
    End Function

    Private Function StessoPunto(p1 As Point, p2 As Point, tol As Double) As Boolean
        Return Math.Abs(p1.X - p2.X) <= tol AndAlso Math.Abs(p1.Y - p2.Y) <= tol
    End Function

    ''' <summary>
    ''' Converts millimetres to the working unit by taking ConvertUM's result for 1000 mm and
    ''' scaling linearly, so fractions of a millimetre use the same factor.
    ''' </summary>
    Private Function DaMm(mm As Double) As Double
        Return ConvertUM("mm", 1000) / 1000 * mm
    End Function

    ''' <summary>
    ''' Verifico se l'elemento tocca l'area
    ''' </summary>
    ''' <param name="geo">Geometria del taglio</param>
    ''' <param name="r">RettangoloLocale</param>
    ''' <returns>True se la toca</returns>
    ''' <remarks></remarks>
    Private Function TracciatoTocca(geo As Geometry, r As Rect) As Boolean

        ' A cheap bounding-box rejection comes first. Only geometries whose bounds meet the
        ' rectangle are flattened and tested edge by edge.
        If geo Is Nothing OrElse Not geo.Bounds.IntersectsWith(r) Then
            Return False
        End If

        ' Flattening with an absolute 0.05 mm tolerance turns curves into straight pieces, so only
        ' line and polyline segments need handling. pStart then carries each segment's end into
        ' the next test.
        Dim flat As PathGeometry = geo.GetFlattenedPathGeometry(DaMm(0.05), ToleranceType.Absolute)
        For Each figure In flat.Figures
            Dim pStart As Point = figure.StartPoint
            If r.Contains(pStart) Then
                Return True
            End If

            For Each s In figure.Segments
                Dim pts As New List(Of Point)
                If TypeOf s Is LineSegment Then
                    pts.Add(DirectCast(s, LineSegment).Point)
                ElseIf TypeOf s Is PolyLineSegment Then
                    pts.AddRange(DirectCast(s, PolyLineSegment).Points)
                End If

                For Each pEnd In pts
                    If SegmentoTocca(pStart, pEnd, r) Then
                        Return True
                    End If

                    pStart = pEnd
                Next
            Next

            ' A closed figure's implicit last edge, back to its start point, is tested too.
            If figure.IsClosed AndAlso SegmentoTocca(pStart, figure.StartPoint, r) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Clips segment a to b against the rectangle using a parameter interval [t0,t1] along the
    ''' segment; each of the four edges may narrow it, and an empty interval means no contact.
    ''' Example: a=(-5,5), b=(5,5) with r=(0,0,10,10) gives t0=0.5 and t1=1, so it touches.
    ''' </summary>
    Private Function SegmentoTocca(a As Point, b As Point, r As Rect) As Boolean

        Dim t0 As Double = 0
        Dim t1 As Double = 1

        Dim dx As Double = b.X - a.X
        Dim dy As Double = b.Y - a.Y

        Dim p() As Double = {-dx, dx, -dy, dy}
        Dim q() As Double = {a.X - r.Left, r.Right - a.X, a.Y - r.Top, r.Bottom - a.Y}

        For i As Integer = 0 To 3
            ' p=0 means the segment is parallel to that edge; it misses if it starts on the outer
            ' side (q<0).
            If p(i) = 0 Then
                If q(i) < 0 Then Return False
            Else
                Dim t As Double = q(i) / p(i)
                If p(i) < 0 Then
                    If t > t1 Then Return False
                    If t > t0 Then t0 = t
                Else
                    If t < t0 Then Return False
                    If t < t1 Then t1 = t
                End If
            End If
        Next

        Return True
    End Function

#End Region

#Region "Calcolo della ricollocazione"

    ''' <summary>
    ''' Piece to sheet coordinates. With FaceDown, the X offset is measured from the piece's right
    ''' edge. Example: piece width 500, rect X=50 and width 100 give offset 500-150=350.
    ''' </summary>
    Private Function RettangoloSulCartone(Wp As WPassepartout, r As Rect) As Rect
        Dim OffsetX As Double = r.X
        If FaceDown Then
            OffsetX = Wp.Width - r.Right
        End If
        Return New Rect(Wp.Origin.X + OffsetX, Wp.Origin.Y + r.Y, r.Width, r.Height)
    End Function

    ''' <summary>
    ''' Inverse of RettangoloSulCartone. Example: a sheet rect at Origin.X+350 with width 100 under
    ''' FaceDown maps back to 500-(350+100)=50.
    ''' </summary>
    Private Function RettangoloLocale(Wp As WPassepartout, r As Rect) As Rect
        Dim OffsetX As Double = r.X - Wp.Origin.X
        If FaceDown Then
            OffsetX = Wp.Width - (OffsetX + r.Width)
        End If
        Return New Rect(OffsetX, r.Y - Wp.Origin.Y, r.Width, r.Height)
    End Function

#End Region

#Region "Calcolo dello spazio utile"

    ''' <summary>
    ''' Verifica se ho un posto libero sulla finestra
    ''' </summary>
    ''' <param name="fin">Finestra base</param>
    ''' <param name="WpBase">Passepartout base</param>
    ''' <param name="Posto">Posto libero</param>
    ''' <returns>True se ho trovato posto libero (ritorno in Posto)</returns>
    ''' <remarks></remarks>
    Private Function CercaPosto(fin As FinestraPool, WpBase As WPassepartout, ByRef Posto As Point, ByRef Ruotato As Boolean) As Boolean

        'Controllo se ci mette, come è
        If CercaPostoDritto(fin, WpBase.Width, WpBase.Height, Posto) Then
            ' The copy is tried as it is first; only if no spot exists is it tried with width and
            ' height swapped. Posto and Ruotato mean something only when True is returned.
            Ruotato = False
            Return True
        End If

        'Controllo se ci mette, ruotato
        If CercaPostoDritto(fin, WpBase.Height, WpBase.Width, Posto) Then
            Ruotato = True
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Candidate positions combine every X from the window's left edge, nested copies' right edges
    ''' plus Spacing and obstacles' right edges with every Y built the same way. Each pair is tested
    ''' and the smallest Y wins, then the smallest X.
    ''' </summary>
    Private Function CercaPostoDritto(fin As FinestraPool, w As Double, h As Double, ByRef Posto As Point) As Boolean

        'Creo le coordinate candidate
        Dim ListX As New List(Of Double)
        Dim ListY As New List(Of Double)

        'Aggiungo origine area
        ListX.Add(fin.Area.X)
        ListY.Add(fin.Area.Y)

        'Aggiungo i lati a destra e in basso dei passepartouts annidati
        For Each wp As WPassepartout In fin.Annidati
            ' Example: window at (10,10), one nested 30 by 20 copy at (10,10), Spacing 2: X
            ' candidates {10,42}, Y candidates {10,32}. (10,10) overlaps, so (42,10) beats (10,32)
            ' if it is free.
            ListX.Add(wp.Origin.X + wp.Width + Spacing)
            ListY.Add(wp.Origin.Y + wp.Height + Spacing)
        Next

        'Aggiungo i lati a destra e in basso degli ingombri presenti nell'area
        For Each ingombro As Rect In fin.Ingombri
            ListX.Add(ingombro.Right)
            ListY.Add(ingombro.Bottom)
        Next

        'Cerco l'angolo più basso, e poi il più a sinistra
        Dim Trovato As Boolean = False

        For Each nY As Double In ListY
            For Each nX As Double In ListX
                ' PostoLibero is called only when the candidate would beat the best spot found so
                ' far.
                If Not Trovato OrElse nY < Posto.Y OrElse (nY = Posto.Y AndAlso nX < Posto.X) Then
                    If PostoLibero(fin, New Rect(nX, nY, w, h)) Then
                        Posto = New Point(nX, nY)
                        Trovato = True
                    End If
                End If
            Next
        Next

        Return Trovato

    End Function

    Private Function PostoLibero(fin As FinestraPool, r As Rect) As Boolean

        ' The tiny tolerance lets a candidate touch the window edge or an obstacle exactly without
        ' being rejected.
        Dim eps As Double = DaMm(0.001)

        'Verifico se è all'interno
        If r.X < fin.Area.X - eps OrElse r.Y < fin.Area.Y - eps OrElse r.Right > fin.Area.Right + eps OrElse r.Bottom > fin.Area.Bottom + eps Then
            Return False
        End If

        'Verifico se non ci finisce nulla dentro
        For Each pAnnidato As WPassepartout In fin.Annidati
            ' Each nested copy is grown by Spacing on every side, so new copies keep that gap from
            ' it.
            Dim rAnnidato As New Rect(pAnnidato.Origin.X - Spacing, pAnnidato.Origin.Y - Spacing, pAnnidato.Width + 2 * Spacing, pAnnidato.Height + 2 * Spacing)
            If Sovrapposti(r, rAnnidato, eps) Then
                Return False
            End If
        Next

        'Verifico che non ci sia ingombro
        For Each ingombro As Rect In fin.Ingombri
            If Sovrapposti(r, ingombro, eps) Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Strict overlap test with each far edge pulled in by eps, so rectangles that only share an
    ''' edge do not count as overlapping.
    ''' </summary>
    Private Function Sovrapposti(r1 As Rect, r2 As Rect, eps As Double) As Boolean
        Return r1.X < r2.Right - eps AndAlso r2.X < r1.Right - eps AndAlso r1.Y < r2.Bottom - eps AndAlso r2.Y < r1.Bottom - eps
    End Function

    ''' <summary>
    ''' Example: a 100 by 50 window holding one 30 by 20 copy gives 5000 - 600 = 4400.
    ''' AnnidaInFinestra uses this for best-fit choice.
    ''' </summary>
    Private Function SpazioLibero(fin As FinestraPool) As Double
        'Calcolo lo spazio libero iniziale
        SpazioLibero = fin.Area.Width * fin.Area.Height
        For Each wpAnnidato As WPassepartout In fin.Annidati
            SpazioLibero -= wpAnnidato.Width * wpAnnidato.Height
        Next
    End Function

#End Region

    ''' <summary>
    ''' Giustifica il piazzamento
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CentraAnnidati()

        ' Windows are listed in registration order, so a host's window always comes before windows
        ' of copies nested in it. An outer window is therefore centred first, carrying inner
        ' windows along through Sposta before they are centred themselves.
        For Each fin As FinestraPool In ListaFinestre

            'Se ho annidato e non ho ingombri centro l'area libera
            If fin.Annidati.Count > 0 AndAlso fin.Ingombri.Count = 0 Then

                'Cerco l'occupazione geometrica corrente
                Dim MinX As Double = Double.MaxValue
                Dim MinY As Double = Double.MaxValue
                Dim MaxX As Double = Double.MinValue
                Dim MaxY As Double = Double.MinValue

                For Each wpAnnidato As WPassepartout In fin.Annidati
                    MinX = Math.Min(MinX, wpAnnidato.Origin.X)
                    MinY = Math.Min(MinY, wpAnnidato.Origin.Y)
                    MaxX = Math.Max(MaxX, wpAnnidato.Origin.X + wpAnnidato.Width)
                    MaxY = Math.Max(MaxY, wpAnnidato.Origin.Y + wpAnnidato.Height)
                Next

                'Calcolo lo spostamento per centrare
                Dim dX As Double = fin.Area.X + (fin.Area.Width - (MaxX - MinX)) / 2 - MinX
                Dim dY As Double = fin.Area.Y + (fin.Area.Height - (MaxY - MinY)) / 2 - MinY

                'Muovo gli annidati
                For Each wpAnnidato As WPassepartout In fin.Annidati
                    Sposta(wpAnnidato, dX, dY)
                Next
            End If

        Next

    End Sub

    ''' <summary>
    ''' Moves a copy together with every window it hosts, their obstacles and, recursively, every
    ''' copy nested in them, so a whole nested group keeps its relative layout.
    ''' </summary>
    Private Sub Sposta(wp As WPassepartout, dx As Double, dy As Double)
        'Sposto il passepartout
        wp.Origin = New Point(wp.Origin.X + dx, wp.Origin.Y + dy)

        'Sposto l'area con le sue aree libere
        For Each fin As FinestraPool In ListaFinestre

            If fin.Ospite Is wp Then
                fin.Area = New Rect(fin.Area.X + dx, fin.Area.Y + dy, fin.Area.Width, fin.Area.Height)

                'Gli ingombri
                For i As Integer = 0 To fin.Ingombri.Count - 1
                    Dim rIngombro As Rect = fin.Ingombri(i)
                    ' Rect is a structure, so an element of the list must be replaced; changing a
                    ' copy read from the list would leave the stored value unchanged.
                    fin.Ingombri(i) = New Rect(rIngombro.X + dx, rIngombro.Y + dy, rIngombro.Width, rIngombro.Height)
                Next

                'Gli annidati e tutti i loro spostamenti
                For Each wpAnnidato As WPassepartout In fin.Annidati
                    Sposta(wpAnnidato, dx, dy)
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds an engraving label: outlines come from SelnovelFontText, are wrapped in a Testo and
    ''' redrawn at 7 mm height, then turned into a one-aperture PassElement whose points are
    ''' mirrored across w and rebuilt for cutting.
    ''' </summary>
    Private Function GeneraLabel(ByVal t As String, Layer As Integer, w As Double, h As Double) As PassElement

        Dim pg As PathGeometry = SelnovelFontText(t, "SL_Machine Tool Gothic")

        Dim mytext As New Testo(pg, ConvertUM("mm", 10), ConvertUM("mm", 5), ConvertUM("mm", 5), t, "SL_Machine Tool Gothic", 2, -1)

        ' The width to height ratio keeps the glyph proportions when the height is fixed at 7 mm.
        ' Example: text 40 wide and 10 high gives 4, so a 28 mm wide label.
        Dim XscaleFact As Double = mytext.Width / mytext.Height

        ' The third and fourth arguments come from the piece size less the scaled label width and
        ' fixed 10 and 15 mm margins.
        mytext.Redraw(ConvertUM("mm", 7) * XscaleFact, ConvertUM("mm", 7), w - ConvertUM("mm", 7) * XscaleFact - ConvertUM("mm", 10), h - ConvertUM("mm", 15))

        '1) Creazione del nuovo PassElement

        '1.1 Generazione lista layer
        Dim laylist As New List(Of Int16)
        ' Layer, cut type and tool lists are matched by index, so each must hold exactly one entry
        ' for the single label aperture.
        laylist.Add(Layer)

        '1.2 Generazione lista CutType
        Dim ctlist As New List(Of EnumClass.TypeOfCut)
        Dim mtlist As New List(Of String)
        ctlist.Add(EnumClass.TypeOfCut.INCISIONE)
        mtlist.Add("TPENGOLD")

        '1.3 Creazione del PassElement
        Dim newTmp As New PassElement(mytext, laylist, ctlist, mtlist, False, Nothing)

        'Gestione della specchiatura
        For i As Integer = newTmp.Apertures.Count - 1 To 0 Step -1
            ' Mirrors every point across the piece width (x becomes w - x). Example: w=500 and
            ' x=30 give 470. The casts require every segment to be a LineSegment.
            Dim Ap As Apertura = newTmp.Apertures(i)
            For j As Integer = 0 To CType(Ap.GeoDraw.Geometry, PathGeometry).Figures.Count - 1
                'Creo la specchiatura
                CType(Ap.GeoDraw.Geometry, PathGeometry).Figures(j).StartPoint = New System.Windows.Point(w - CType(Ap.GeoDraw.Geometry, PathGeometry).Figures(j).StartPoint.X, CType(Ap.GeoDraw.Geometry, PathGeometry).Figures(j).StartPoint.Y)
                For k As Integer = 0 To CType(Ap.GeoDraw.Geometry, PathGeometry).Figures(j).Segments.Count - 1
                    CType(CType(Ap.GeoDraw.Geometry, PathGeometry).Figures(j).Segments(k), LineSegment).Point = New System.Windows.Point(w - CType(CType(Ap.GeoDraw.Geometry, PathGeometry).Figures(j).Segments(k), LineSegment).Point.X, CType(CType(Ap.GeoDraw.Geometry, PathGeometry).Figures(j).Segments(k), LineSegment).Point.Y)
                Next
            Next
        Next

        ' Rebuilding after the mirroring makes the cut data, positions and drawn template reflect
        ' the mirrored points.
        newTmp.ReBuildForCut(mytext, laylist, ctlist, mtlist)
        newTmp.UpdatePositionAndBounds()    'Aggiorno le proprietà PosizioneTF
        newTmp.UpdateTemplateGeometry()     'Aggiorno la geometria da disegnare

        Return newTmp
    End Function

    ''' <summary>
    ''' Turns text into one PathGeometry by reading one glyph file per character. Listed punctuation
    ''' maps to named files, A to Z to the letter plus "_U.ff", and digits and lowercase letters to
    ''' the character plus ".ff". Any other character gets a placeholder name and is skipped when no
    ''' such file exists.
    ''' </summary>
    Private Function SelnovelFontText(ByVal t As String, font As String) As PathGeometry
        Dim i, h As Integer
        Dim c As String
        Dim x1, y1, x2, y2, x0, y0 As Double
        Dim f As String
        Dim txt As String
        Dim tx0 As Single
        Dim space As Boolean
        ' Gap added after each glyph; a space advances the pen by three times this amount.
        Dim delta As Double = ConvertUM("mm", 5)

        Dim rapporto1 As Single
        Dim New_Figure As PathFigure

        SelnovelFontText = New PathGeometry()

        rapporto1 = LavorazioneShared.VSettings.ConvertFactor * LavorazioneShared.VSettings.RatioPLTUI

        For i = 1 To Len(t)
            c = Mid(t, i, 1)
            ' Character code 32 is a space: it moves the pen and reads no file.
            If Asc(c) = 32 Then
                tx0 = tx0 + 3 * CSng(delta)
                space = True
            Else
                space = False
                Select Case c
                    Case "!"
                        f = "escl.ff"
                    Case "$"
                        f = "dollar.ff"
                    Case "%"
                        f = "perc.ff"
                    Case "&"
                        f = "ec.ff"
                    Case "/"
                        f = "slash.ff"
                    Case "("
                        f = "open.ff"
                    Case ")"
                        f = "close.ff"
                    Case "="
                        f = "uguale.ff"
                    Case "?"
                        f = "int.ff"
                    Case "€"
                        f = "euro.ff"
                    Case "+"
                        f = "plus.ff"
                    Case "'"
                        f = "apice.ff"
                    Case "@"
                        f = "at.ff"
                    Case "#"
                        f = "canc.ff"
                    Case ","
                        f = "comma.ff"
                    Case ";"
                        f = "pv.ff"
                    Case ":"
                        f = "2p.ff"
                    Case "."
                        f = "dot.ff"
                    Case "-"
                        f = "minus.ff"
                    Case "_"
                        f = "und.ff"
                    Case "<"
                        f = "min.ff"
                    Case ">"
                        f = "mag.ff"
                    Case Else
                        If Asc(c) >= 65 And Asc(c) <= 90 Then
                            f = c + "_U.ff"
                        ElseIf Asc(c) >= 48 And Asc(c) <= 57 Or Asc(c) >= 97 And Asc(c) <= 122 Then
                            f = c + ".ff"
                        Else
                            f = "xxxxx"
                        End If
                End Select
            End If

            If Not space Then
                ' Fonts whose name starts with "SL_" are read from the single-line folder, all
                ' others from the other fonts folder.
                If font.StartsWith("SL_") Then
                    f = LavorazioneShared.PathSettings & "\fonts\singlelinefonts\" & font & "\" & f
                Else
                    f = LavorazioneShared.PathSettings & "\fonts\selnovelfonts\" & font & "\" & f
                End If

                ' A missing file adds nothing and leaves the pen where it was, so the next glyph
                ' takes this one's place.
                If IO.File.Exists(f) Then
                    h = FreeFile()
                    FileOpen(h, f, OpenMode.Input, OpenAccess.Default)
                    Do While Not EOF(h)
                        txt = ""
                        ' Each figure in a file starts after a "<begin>" line, then lists a
                        ' comment, an angle, a scale factor and another comment, all read and
                        ' ignored. Then come the start X and Y and further X,Y pairs until
                        ' "<end>".
                        Do While txt <> "<begin>" 'lettura del commento iniziale
                            txt = LineInput(h)
                        Loop

                        New_Figure = New PathFigure()

                        'lettura dei valori
                        txt = LineInput(h) 'commento angolo_rototraslazione
                        txt = LineInput(h) 'valore angolo_rototraslazione
                        txt = LineInput(h)   'valore fattore di scala
                        txt = LineInput(h)  'commento punto iniziale
                        txt = LineInput(h)  'x del punto iniziale
                        ' File values are multiplied by 25.4, passed through ConvertUM as
                        ' millimetres and shifted right by the pen position tx0.
                        x0 = ConvertUM("mm", Val(txt) * 25.4)
                        txt = LineInput(h)
                        y0 = ConvertUM("mm", Val(txt) * 25.4)
                        x1 = x0 : y1 = y0
                        New_Figure.StartPoint = New Point(x0 + tx0, y0)

                        Do While txt <> "<end>"

                            txt = LineInput(h)
                            If txt <> "<end>" Then
                                x2 = ConvertUM("mm", Val(txt) * 25.4)
                                txt = LineInput(h)
                                y2 = ConvertUM("mm", Val(txt) * 25.4)

                                New_Figure.Segments.Add(New LineSegment(New Point(x2 + tx0, y2), True))
                            End If
                        Loop

                        ' Fonts outside the "SL_" family get a closing segment back to the
                        ' figure's start; single-line strokes stay open.
                        If Not font.StartsWith("SL_") Then
                            New_Figure.Segments.Add(New LineSegment(New Point(x1 + tx0, y1), True))
                        End If

                        SelnovelFontText.Figures.Add(New_Figure)
                    Loop
                    FileClose(h)

                    ' The next glyph starts delta right of the right edge of everything drawn so
                    ' far, not of this glyph alone.
                    tx0 = SelnovelFontText.Bounds.Right + delta
                End If
            Else
                space = False
            End If
        Next
    End Function

#Region "Valorizzazione Parametri"

    ''' <summary>
    ''' Largest bottom edge (Y plus height) over all placed copies, or 0 when none are placed.
    ''' </summary>
    Private Function MaxYPool() As Double
        MaxYPool = 0
        For Each p As WPassepartout In ListaWPassDef
            If p.Origin.Y + p.Height >= MaxYPool Then
                MaxYPool = p.Origin.Y + p.Height
            End If
        Next
    End Function

    Private Function MaxXPool() As Double
        MaxXPool = 0
        For Each p As WPassepartout In ListaWPassDef
            If p.Origin.X + p.Width >= MaxXPool Then
                MaxXPool = p.Origin.X + p.Width
            End If
        Next
    End Function

    ''' <summary>
    ''' Definisce l'altezza massima ad una data posizione
    ''' </summary>
    ''' <param name="PointX">Ascissa del punto da verificare</param>
    ''' <returns>Altezza Massima</returns>
    ''' <remarks></remarks>
    Private Function MaxYAtPosX(ByVal PointX As Double) As Double
        Dim TempPos As Double = MaxYPool() + ConvertUM("mm", 5)
        MaxYAtPosX = 0
        For Each p As WPassepartout In ListaWPassDef
            If (p.Origin.X <= PointX AndAlso (p.Origin.X + p.Width) >= PointX) And p.Origin.Y < TempPos Then
                If (p.Origin.Y + p.Height) > MaxYAtPosX Then
                    MaxYAtPosX = p.Origin.Y + p.Height
                End If
            End If
        Next
        MaxYAtPosX += LavorazioneShared.WPool.Spacing
    End Function

    ''' <summary>
    ''' Definisce la larghezza massima ad a data altezza
    ''' </summary>
    ''' <param name="PointY">Ordinata del punto da verificare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MaxXAtPosY(ByVal PointY As Double) As Double
        ' Mirror of MaxYAtPosY's logic: largest right edge among copies whose vertical span
        ' contains PointY, plus WPool Spacing.
        Dim TempPos As Double = MaxXPool() + ConvertUM("mm", 5)
        MaxXAtPosY = 0
        For Each p As WPassepartout In ListaWPassDef
            If (p.Origin.Y <= PointY AndAlso (p.Origin.Y + p.Height) >= PointY) And p.Origin.X < TempPos Then
                If (p.Origin.X + p.Width) > MaxXAtPosY Then
                    MaxXAtPosY = p.Origin.X + p.Width
                End If
            End If
        Next
        MaxXAtPosY += LavorazioneShared.WPool.Spacing
    End Function

#End Region

#Region "Verifica Posto su Pool"

    ''' <summary>
    ''' PointRelease only chooses which copies the candidate leans against. XPos becomes the right
    ''' edge of copies left of it in its row, YPos the bottom edge of copies above it in its column.
    ''' The returned point is that docked corner, not the release point. Example: with nothing
    ''' placed, the result is (0,0).
    ''' </summary>
    Private Function DockPoint(ByVal PointRelease As Point, Dimension As Size) As Point
        Dim XPos As Double = 0
        Dim YPos As Double = 0
        Dim BoundX As Double = Widht - BorderX
        Dim BoundY As Double = Height - BorderY

        Dim r As Rect
        For Each p As WPassepartout In ListaWPassDef
            ' A copy counts as lying to the left only if its vertical span contains the release Y
            ' and it starts left of the release X; the rightmost such edge wins.
            If (p.Origin.Y <= PointRelease.Y AndAlso (p.Origin.Y + p.Height) >= PointRelease.Y) And p.Origin.X < PointRelease.X Then
                If p.Origin.X + p.Width > XPos Then
                    XPos = p.Origin.X + p.Width
                End If
            End If

            If (p.Origin.X <= PointRelease.X AndAlso (p.Origin.X + p.Width) >= PointRelease.X) And p.Origin.Y < PointRelease.Y Then
                If (p.Origin.Y + p.Height) > YPos Then
                    YPos = p.Origin.Y + p.Height
                End If
            End If
        Next

        'Se non mi sono appoggiato a nessun passepartout
        If XPos = 0 And YPos = 0 Then
            ' With nothing to the left or above, the candidate drops below every placed copy,
            ' keeping X at 0.
            For Each p As WPassepartout In ListaWPassDef
                If (p.Origin.Y + p.Height) > YPos Then
                    YPos = p.Origin.Y + p.Height
                End If
            Next
        End If

        'Se è verso sin o fondo devo aggiungere lo spacing
        If XPos > 0 Then XPos += LavorazioneShared.WPool.Spacing
        ' Spacing is added only on sides that lean against a copy, so a candidate on the sheet
        ' edge touches it directly.
        If YPos > 0 Then YPos += LavorazioneShared.WPool.Spacing

        ' Shrinking the candidate by 0.001 raw units on each side lets it touch neighbours exactly
        ' without IntersectsWith reporting an overlap.
        r = New Rect(XPos + 0.001, YPos + 0.001, Dimension.Width - 0.002, Dimension.Height - 0.002)

        For Each p As WPassepartout In ListaWPassDef

            ' Any overlap with a placed copy, or a candidate past the usable area, returns
            ' (-1,-1), which PiazzaSulCartone treats as no place.
            If r.IntersectsWith(New Rect(p.Origin.X, p.Origin.Y, p.Width, p.Height)) Then
                Return New Point(-1, -1)
            End If
        Next

        If r.Right > BoundX Then
            Return New Point(-1, -1)
        End If

        If r.Bottom > BoundY Then
            Return New Point(-1, -1)
        End If

        'OK
        Return New Point(XPos, YPos)

    End Function

#End Region

#End Region

    ''' <summary>
    ''' One nesting window: Area is the usable opening in sheet coordinates, already shrunk by the
    ''' margin. Ospite is the copy whose opening it is, Annidati the copies placed inside, Ingombri
    ''' the grown bounding boxes of other contours reaching into it.
    ''' </summary>
    Private Class FinestraPool
        Public Area As Rect
        Public Ospite As WPassepartout
        Public Annidati As New List(Of WPassepartout)
        Public Ingombri As New List(Of Rect)
    End Class

    ''' <summary>
    ''' Fits the WPool sheet's aspect ratio into a 1200 by 620 box by shortening one side. Example:
    ''' a 3000 by 1000 sheet (ratio 3) against a box ratio of about 1.94 keeps width 1200 and sets
    ''' height to 400.
    ''' </summary>
    Private Sub CalcolaCanvasSize()
        Try
            Dim ratio As Double
            Dim ratioTmp As Double

            canvasPP.Width = 1200
            canvasPP.Height = 620

            ratio = canvasPP.Width / canvasPP.Height
            ratioTmp = LavorazioneShared.WPool.Widht / LavorazioneShared.WPool.Height

            If ratio > ratioTmp Then
                canvasPP.Width = canvasPP.Height * ratioTmp
            Else
                canvasPP.Height = canvasPP.Width / ratioTmp
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
