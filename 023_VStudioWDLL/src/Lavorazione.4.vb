' Plans the external cutting of a mat. One routine decides how many passes and depth steps to run
' for the current layer and calls TagliaEsterni for each. The others build the ordered list of
' apertures to cut for a layer. Apertures are filtered by the shared selection fields CutIdxToCut,
' CuttingGroupToCut, ToolToCut and TipoTaglioToCut, and each one receives its element's speed and
' blade settings. They are then ordered by a greedy nearest-start-point walk from a corner chosen
' by station and face orientation, and this walk also rewrites the figure order inside each
' aperture's PathGeometry.
Imports VStudioClass.EnumClass
Imports System.Windows.Media
Imports System.Windows

Partial Public Class Lavorazione

#Region "TagliaEsterni"
#End Region
    'tagliaesterni
    Public Sub TagliaEsterniProfilo(ByVal SoloSimulazionePerPreanalisi As Boolean, Optional ByVal _lastconfig As HeadsConfig = Nothing)
        ' And binds tighter than Or, so the test requires external cutting on the active station
        ' and then any one of three cases: not stacked, or the layer is the first listed when
        ' bottom-up, or the last listed when not bottom-up. A stacked job therefore runs this
        ' profile only on its end layer.
        If TagliaEsterna(LavorazioneShared.StazioneAttiva) And (Not Stacked() Or LayerToCut = ListaLayerDaLavorare(0) And _BottomUp Or LayerToCut = ListaLayerDaLavorare(ListaLayerDaLavorare.Count - 1) And Not _BottomUp) Then
            Dim CutLim As Integer
            Dim CutLay As Integer
            ' Two passes, a partial first cut and then a full one, are used only when the
            ' material's first-cut percentage is not 100 and the job is not stacked.
            If PercPrimoTaglio(MatCode(LayerToCut)) <> 100 And Not Stacked() Then
                CutLim = 2
            Else
                CutLim = 1
            End If
            CutLay = 1
            ' Only a single unstacked pass consults the material correction record for the generic
            ' cut on this face to get its step count. With two passes CutLay stays 1, so passes
            ' and steps are never combined.
            If Not Stacked() And CutLim = 1 Then
                Dim MDBC As VStudioClass.MatDBCorrections = MDBCFinder(MatCode(LayerToCut), ToolCodeBase(TestaPerEsterna(Stazioni.Generica)), TypeOfCut.Generica, CStr(IIf(LayerFaceDown(LayerToCut, Stazioni.Generica), "FaceDOWN", "FaceUP")), VStudioClass.Utility.GetAccessoryCodeByToolCode(TestaPerEsterna(Stazioni.Generica)))
                If MDBC.Steps > 1 Then
                    CutLay = MDBC.Steps
                End If
            End If
            For i As Integer = 1 To CutLim
                ' The first pass always runs. A later pass is skipped when the tool has no
                ' blade-adjust message and ignores the head-depth message.
                If GetToolByCode(TestaPerEsterna(Stazioni.Generica)).BladeAdjustMessage Or Not GetToolByCode(TestaPerEsterna(Stazioni.Generica)).IgnoreHeadDepthMessage Or i = 1 Then
                    HFirstCut = 0
                    If i < CutLim Then
                        ' Each pass before the last leaves HFirstCut as the uncut depth. For
                        ' example, thickness 2.0 at 60 percent gives 2.0 - 2.0*60/100 = 0.8. The
                        ' last pass keeps HFirstCut at 0.
                        HFirstCut = SpessoreCartone(MatCode(LayerToCut)) - SpessoreCartone(MatCode(LayerToCut)) * PercPrimoTaglio(MatCode(LayerToCut)) / 100
                    End If
                    For y As Integer = 1 To CutLay
                        ' StepToCut is shared state holding the current step, 1 to CutLay, and it
                        ' is set before each TagliaEsterni call.
                        StepToCut = y
                        TagliaEsterni("P", SoloSimulazionePerPreanalisi, _lastconfig)
                    Next
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the apertures of layer Lay that match the selection fields, in cutting order, or an
    ''' empty list when the mat has no elements. The matching Apertura objects are changed in place.
    ''' </summary>
    Public Function OrdinaApertureDaTagliare(ByVal p As WPassepartout, ByVal Lay As Integer, ByVal PartiDaOrigine As Boolean, ByVal Station As Stazioni) As List(Of Apertura)
        If p.PassElements.Count = 0 Then Return New List(Of Apertura)
        ' In APMode or server mode apertures come back in element order, unsorted, and without the
        ' cutting-group filter.
        If VSettings.APMode Or ServerMode Then
            Dim AperturaList As New List(Of Apertura)
            For Each p1 As PassElement In p.PassElements
                For Each ap As Apertura In p1.Apertures
                    ' A -1 cut index or cut type and the tool "TUTTI" act as wildcards, and an
                    ' aperture with cut index 10000 matches any index. A Generica request also
                    ' takes VCut and Lavorazione apertures.
                    If ap.Layer = Lay And (ap.CutIndex = CutIdxToCut Or CutIdxToCut = -1 Or ap.CutIndex = 10000) AndAlso (ap.UtensileCode = ToolToCut Or ToolToCut = "TUTTI") AndAlso (ap.CutType = TipoTaglioToCut Or CInt(TipoTaglioToCut) = -1 Or (ap.CutType = TypeOfCut.VCut Or ap.CutType = TypeOfCut.Lavorazione) And (TipoTaglioToCut = TypeOfCut.Generica)) Then
                        ap.Speed = p1.Speed
                        ap.Acceleration = p1.Acceleration
                        ap.LiftBlade = p1.LiftBlade
                        ' Copying the element's values replaces the aperture's own CutIndex, so an
                        ' aperture that matched as 10000 leaves carrying its element's index.
                        ap.CutIndex = p1.CutIndex
                        ap.OvalOvercut = p1.OvalOvercut
                        ap.VCutAlignment = p1.VCutAlignment
                        AperturaList.Add(ap)
                    End If
                Next
            Next
            Return AperturaList
        Else
            Dim LVGList As New List(Of Apertura)
            For Each p1 As PassElement In p.PassElements
                ' LargeVG elements with more than one aperture are collected as a group that is
                ' cut last. A LargeVG element with a single aperture is handled as ordinary below.
                If p1.ObjTemplate.LargeVG = True Then
                    If p1.Apertures.Count > 1 Then
                        For Each ap As Apertura In p1.Apertures
                            ' Here only a Generica or -1 request selects anything, and it then
                            ' accepts VCut, Lavorazione and Generica apertures alike.
                            If ap.Layer = Lay And (ap.CutIndex = CutIdxToCut Or CutIdxToCut = -1 Or ap.CutIndex = 10000) AndAlso (ap.CuttingGroup = CuttingGroupToCut Or CuttingGroupToCut = "TUTTI") AndAlso (ap.UtensileCode = ToolToCut Or ToolToCut = "TUTTI") AndAlso ((TipoTaglioToCut = TypeOfCut.Generica Or CInt(TipoTaglioToCut) = -1) AndAlso (ap.CutType = TypeOfCut.VCut Or ap.CutType = TypeOfCut.Lavorazione Or ap.CutType = TypeOfCut.Generica)) Then
                                ap.Speed = p1.Speed
                                ap.Acceleration = p1.Acceleration
                                ap.LiftBlade = p1.LiftBlade
                                ap.CutIndex = p1.CutIndex
                                ap.VCutAlignment = p1.VCutAlignment
                                ap.OvalOvercut = p1.OvalOvercut
                                ap.LVG = True
                                ' Once gathered, LVGList is sorted by bounding-box width,
                                ' narrowest first.
                                LVGList.Add(ap)
                            End If
                        Next
                    End If
                End If
            Next
            'ordino gruppoLargeVG
            LVGList.Sort(Function(Ap1, ApB) Ap1.GeoDraw.Geometry.Bounds.Width.CompareTo(ApB.GeoDraw.Geometry.Bounds.Width))

            'gestione testi

            Dim L1Fig As New List(Of Apertura)
            Dim L2Fig As New List(Of Apertura)
            Dim TestiOrdinati As New List(Of Apertura)

            For Each p1 As PassElement In p.PassElements
                ' For text elements (TemplateCode TESTO, in any case) only the first two matching
                ' apertures of each element are gathered. The first goes into L1Fig and the second
                ' into L2Fig.
                If p1.TemplateCode.ToUpper = "TESTO" Then
                    Dim num As Integer = 0
                    For Each ap As Apertura In p1.Apertures
                        If ap.Layer = Lay And (ap.CutIndex = CutIdxToCut Or CutIdxToCut = -1 Or ap.CutIndex = 10000) AndAlso (ap.CuttingGroup = CuttingGroupToCut Or CuttingGroupToCut = "TUTTI") AndAlso (ap.UtensileCode = ToolToCut Or ToolToCut = "TUTTI") AndAlso ((TipoTaglioToCut = ap.CutType Or CInt(TipoTaglioToCut) = -1) AndAlso (ap.CutType = TypeOfCut.VCut Or ap.CutType = TypeOfCut.Lavorazione Or ap.CutType = TypeOfCut.Generica)) Then
                            ap.Speed = p1.Speed
                            ap.Acceleration = p1.Acceleration
                            ap.LiftBlade = p1.LiftBlade
                            ap.CutIndex = p1.CutIndex
                            ap.VCutAlignment = p1.VCutAlignment
                            ap.OvalOvercut = p1.OvalOvercut
                            ap.TEXT = True
                            If num = 0 Then L1Fig.Add(ap)
                            If num = 1 Then L2Fig.Add(ap)
                            num += 1
                        End If
                    Next
                End If
            Next
            Dim LFig As New List(Of Apertura)
            If L1Fig.Count > 0 Then
                ' Both text groups are ordered from the origin corner, and every first aperture is
                ' placed before every second aperture.
                LFig = OrdinaListaAperturePerPosizione(L1Fig, True, p, Lay, Station)
            End If
            Dim LFig2 As New List(Of Apertura)
            If L2Fig.Count > 0 Then
                LFig2 = OrdinaListaAperturePerPosizione(L2Fig, True, p, Lay, Station)
            End If

            For kk As Integer = 0 To LFig.Count - 1
                TestiOrdinati.Add(LFig.Item(kk))
            Next
            For kk As Integer = 0 To LFig2.Count - 1
                TestiOrdinati.Add(LFig2.Item(kk))
            Next

            Dim AperturaList As New List(Of Apertura)

            For Each p1 As PassElement In p.PassElements
                ' Ordinary apertures cover everything except multi-aperture LargeVG elements. They
                ' need an exact cut-type match or the -1 wildcard.
                If (p1.ObjTemplate.LargeVG = False Or (p1.ObjTemplate.LargeVG = True And p1.Apertures.Count = 1)) Then
                    For Each ap As Apertura In p1.Apertures
                        ' Text apertures of these types were already placed in TestiOrdinati; skipping them
                        ' here keeps them from being cut twice.
                        If p1.TemplateCode.ToUpper = "TESTO" And (ap.CutType = TypeOfCut.Generica Or ap.CutType = TypeOfCut.Lavorazione Or ap.CutType = TypeOfCut.VCut) Then Continue For
                        If ap.Layer = Lay And (ap.CutIndex = CutIdxToCut Or CutIdxToCut = -1 Or ap.CutIndex = 10000) AndAlso (ap.CuttingGroup = CuttingGroupToCut Or CuttingGroupToCut = "TUTTI") AndAlso (ap.UtensileCode = ToolToCut Or ToolToCut = "TUTTI") AndAlso (ap.CutType = TipoTaglioToCut Or CInt(TipoTaglioToCut) = -1) Then
                            ap.Speed = p1.Speed
                            ap.Acceleration = p1.Acceleration
                            ap.LiftBlade = p1.LiftBlade
                            ap.CutIndex = p1.CutIndex
                            ap.VCutAlignment = p1.VCutAlignment
                            ap.OvalOvercut = p1.OvalOvercut
                            AperturaList.Add(ap)
                        End If
                    Next
                End If
            Next

            Dim ultimo As Boolean = False
            Dim passaggioDisponibile As New List(Of PathFigure)
            Dim FineFigura As Point
            Dim pfin As PathFigure
            Dim distmin As Single
            ' From the origin the walk starts at (0,0), or at (Width,0) when the layer is face
            ' down. Otherwise it starts on y = Height: x is 0 for Mannerino face up and for other
            ' stations face down, and x is Width in the remaining two cases.
            If PartiDaOrigine Then
                If LayerFaceDown(Lay) Then
                    FineFigura = New Point(p.Width, 0)
                Else
                    FineFigura = New Point(0, 0)
                End If
            Else
                If Station = Stazioni.Mannerino Then
                    If LayerFaceDown(Lay) Then
                        FineFigura = New Point(p.Width, p.Height)
                    Else
                        FineFigura = New Point(0, p.Height)
                    End If
                Else
                    If LayerFaceDown(Lay) Then
                        FineFigura = New Point(0, p.Height)
                    Else
                        FineFigura = New Point(p.Width, p.Height)
                    End If
                End If
            End If

            ' Each aperture's figures are reordered greedily: repeatedly take the unused figure
            ' whose start point has the smallest Distanza from the current point, then move to the
            ' end of its last segment. That segment must be a LineSegment or the cast fails.
            ' FineFigura is not reset between apertures, so each aperture continues from where the
            ' previous one ended.
            For Each ap As Apertura In AperturaList
                While ultimo = False

#Region "ricerca dell'apertura con attacco più vicno al punto di partenza"
                    ultimo = True
                    pfin = Nothing
                    distmin = 1000000
                    For Each fig As PathFigure In CType(ap.GeoDraw.Geometry, PathGeometry).Figures
                        If passaggioDisponibile.Contains(fig) = False Then
                            ultimo = False
                            If VStudioClass.Utility.Distanza(FineFigura, fig.StartPoint) < distmin Then
                                distmin = VStudioClass.Utility.Distanza(FineFigura, fig.StartPoint)
                                pfin = fig
                            End If
                        End If
                    Next
                    ' The loop ends once every figure of the aperture is in passaggioDisponibile.
                    If pfin IsNot Nothing Then
                        passaggioDisponibile.Add(pfin)
                        FineFigura = CType(pfin.Segments(pfin.Segments.Count - 1), LineSegment).Point
                    End If
#End Region

                End While
                ' The aperture's geometry is rebuilt in the new order, so afterwards Figures(0) is
                ' the figure chosen first. The Lave2 walk below measures from that figure.
                CType(ap.GeoDraw.Geometry, PathGeometry).Figures.Clear()
                For Each fig As PathFigure In passaggioDisponibile
                    CType(ap.GeoDraw.Geometry, PathGeometry).Figures.Add(fig)
                Next
                passaggioDisponibile.Clear()
                ultimo = False
            Next
            ' List.Sort is not stable, so apertures sharing a CutIndex may swap places. After
            ' sorting, nonzero indices go to Lave1 in index order and index 0 goes to Lave2.
            AperturaList.Sort(Function(le1 As Apertura, le2 As Apertura) le1.CutIndex.CompareTo(le2.CutIndex))
            Dim Lave1 As New List(Of Apertura)
            Dim Lave2 As New List(Of Apertura)

            'spezzo AperturaList in due blocchi L1 L2 , stacco tutto quello con val cutindex 0 e lo metto in L2
            ' Ordino i gruppi per distanza via via più vicini al primo punto utile
            For Each av As Apertura In AperturaList
                If av.CutIndex <> 0 Then
                    Lave1.Add(av)
                Else
                    Lave2.Add(av)
                End If
            Next

            'ordino Lave2
            If PartiDaOrigine Then
                If LayerFaceDown(Lay) Then
                    FineFigura = New Point(p.Width, 0)
                Else
                    FineFigura = New Point(0, 0)
                End If
            Else
                If Station = Stazioni.Mannerino Then
                    If LayerFaceDown(Lay) Then
                        FineFigura = New Point(p.Width, p.Height)
                    Else
                        FineFigura = New Point(0, p.Height)
                    End If
                Else
                    If LayerFaceDown(Lay) Then
                        FineFigura = New Point(0, p.Height)
                    Else
                        FineFigura = New Point(p.Width, p.Height)
                    End If
                End If
            End If
            ' The walk for Lave2 restarts from the same corner rules used above.
            ultimo = False
            Dim ap2 As Apertura = Nothing
            ' Index-0 apertures are appended to Lave1 in nearest-start order, and Lave1 doubles as
            ' the visited set. The point then moves to the end of the last segment of the chosen
            ' aperture's last figure.
            While ultimo = False

                ultimo = True
                ap2 = Nothing
                distmin = 1000000
                For Each ap As Apertura In Lave2
                    If Lave1.Contains(ap) = False Then
                        ultimo = False
                        If VStudioClass.Utility.Distanza(FineFigura, CType(ap.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint) < distmin Then
                            distmin = VStudioClass.Utility.Distanza(FineFigura, CType(ap.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint)
                            ap2 = ap
                        End If
                    End If
                Next
                If ap2 IsNot Nothing Then
                    Lave1.Add(ap2)
                    Dim pathfig As PathFigure = CType(ap2.GeoDraw.Geometry, PathGeometry).Figures(CType(ap2.GeoDraw.Geometry, PathGeometry).Figures.Count - 1)
                    FineFigura = New Point(CType(pathfig.Segments(pathfig.Segments.Count - 1), LineSegment).Point.X, CType(pathfig.Segments(pathfig.Segments.Count - 1), LineSegment).Point.Y)
                End If
            End While

            ' The final order is texts, then apertures by CutIndex, then index-0 apertures by
            ' proximity, then LargeVG groups by width.
            Dim LaivaEsterniOrdinati2 As New List(Of Apertura)

            For ff As Integer = 0 To TestiOrdinati.Count - 1
                LaivaEsterniOrdinati2.Add(TestiOrdinati.Item(ff))
            Next
            For ff As Integer = 0 To Lave1.Count - 1
                LaivaEsterniOrdinati2.Add(Lave1.Item(ff))
            Next
            For ff As Integer = 0 To LVGList.Count - 1
                LaivaEsterniOrdinati2.Add(LVGList.Item(ff))
            Next

            Return LaivaEsterniOrdinati2

        End If
    End Function
    ''' <summary>
    ''' Orders l3 greedily from the chosen corner, comparing the start point of each aperture's
    ''' first figure. Unlike the walks above, the point then moves to the start, not the end, of the
    ''' chosen aperture's last figure. l3 itself is left unchanged.
    ''' </summary>
    Private Function OrdinaListaAperturePerPosizione(ByVal l3 As List(Of Apertura), ByVal PartiDaOrigine As Boolean, ByVal p As WPassepartout, ByVal lay As Integer, ByVal station As Stazioni) As List(Of Apertura)
        Dim FineFigura As New Point
        If PartiDaOrigine Then
            If LayerFaceDown(lay) Then
                FineFigura = New Point(p.Width, 0)
            Else
                FineFigura = New Point(0, 0)
            End If
        Else
            If station = Stazioni.Mannerino Then
                If LayerFaceDown(lay) Then
                    FineFigura = New Point(p.Width, p.Height)
                Else
                    FineFigura = New Point(0, p.Height)
                End If
            Else
                If LayerFaceDown(lay) Then
                    FineFigura = New Point(0, p.Height)
                Else
                    FineFigura = New Point(p.Width, p.Height)
                End If
            End If
        End If
        Dim ultimo As Boolean = False
        Dim ap2 As Apertura = Nothing
        Dim distmin As Double
        Dim LFiga As New List(Of Apertura)
        While ultimo = False
            ultimo = True
            ap2 = Nothing
            distmin = 1000000
            For Each ap As Apertura In l3
                ' LFiga serves as the visited set, so an aperture listed twice in l3 is returned
                ' only once. The loop stops when no unvisited aperture remains.
                If LFiga.Contains(ap) = False Then
                    ultimo = False
                    If VStudioClass.Utility.Distanza(FineFigura, CType(ap.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint) < distmin Then
                        distmin = VStudioClass.Utility.Distanza(FineFigura, CType(ap.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint)
                        ap2 = ap
                    End If
                End If
            Next
            If ap2 IsNot Nothing Then
                LFiga.Add(ap2)
                FineFigura = New Point(CType(ap2.GeoDraw.Geometry, PathGeometry).Figures(CType(ap2.GeoDraw.Geometry, PathGeometry).Figures.Count - 1).StartPoint.X, CType(ap2.GeoDraw.Geometry, PathGeometry).Figures(CType(ap2.GeoDraw.Geometry, PathGeometry).Figures.Count - 1).StartPoint.Y)
            End If
        End While
        Return LFiga
    End Function

End Class
