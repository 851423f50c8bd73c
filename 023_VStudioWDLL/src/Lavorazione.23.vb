' Pre-analyses a cutting job for one station and also holds the helpers that job control needs.
' The job's passepartouts are copied into ListaPassDaLavorare and ordered, and the tools, cut
' types and cutting groups they use are collected. The code then walks nesting level, layer,
' cutting pass, group, cut type, passepartout, cut index, tool and step in a fixed order. At each
' opening that matches the current combination it calls ConfigurazioneTeste with a running
' ConfigCounter. Fields such as LayerToCut, PassToCut, ToolToCut, StepToCut and AperturaToCut are
' assigned before each ConfigurazioneTeste or TagliaEsterni call. Other helpers touch off the
' probe, check or switch vacuum and pump outputs, and map UI indexes to enum values.
Imports System.Windows
Imports System.IO.File
Imports System.Math
Imports System.Windows.Threading
Imports VStudioClass
Imports VStudioClass.MathUtility
Imports VStudioWDLL.LavorazioneNester
Imports System.IO.Ports
Partial Public Class Lavorazione

#Region "Variables"

#End Region


#Region "Procedures"
    ''' <summary>
    ''' Collects the distinct cut types of every opening in ListaPassDaLavorare, in order of first
    ''' appearance, then filters and orders them by the active station's "cut only" setting unless
    ''' ServerMode is on.
    ''' </summary>
    Function LavorazioniUsate() As List(Of EnumClass.TypeOfCut)
        Dim temp As New List(Of EnumClass.TypeOfCut)
        For Each Pass As WPassepartout In ListaPassDaLavorare
            For Each PassEl As PassElement In Pass.PassElements
                For Each campanatura As Apertura In PassEl.Apertures
                    If Not (temp.Contains(campanatura.CutType)) Then
                        temp.Add(campanatura.CutType)
                    End If
                Next
            Next
        Next
        ' In ServerMode the per-station filters and the TypeOfCutOrder ordering are skipped, so
        ' the types come back in discovery order.
        If ServerMode Then
            Return temp
        Else
            Dim TempList As New List(Of EnumClass.TypeOfCut)

            If StazioneAttiva = EnumClass.Stazioni.Sinistra Then
                ' With the "uguale" flag set and a specific type chosen, only that type is
                ' returned, even when no opening uses it.
                If _UgualeSX Then
                    If CutOnlyL <> "All" And CutOnlyL <> "None (OutsideCut)" Then
                        TempList.Add(Me._cutOnlyIDSX)
                        Return TempList
                    End If
                Else
                    ' With the flag clear, the chosen type is excluded instead; Remove does
                    ' nothing if the type is not in the list.
                    If CutOnlyL <> "All" And CutOnlyL <> "None (OutsideCut)" Then
                        temp.Remove(Me._cutOnlyIDSX)
                    End If
                End If

            Else
                If _UgualeDX Then
                    If CutOnlyR <> "All" And CutOnlyR <> "None (OutsideCut)" Then
                        TempList.Add(Me._cutOnlyIDDX)
                        Return TempList
                    End If
                Else
                    If CutOnlyR <> "All" And CutOnlyR <> "None (OutsideCut)" Then
                        temp.Remove(Me._cutOnlyIDDX)
                    End If

                End If
            End If


            ' "None (OutsideCut)" with the uguale flag, or "All" with the diverso flag, means no
            ' inner cut types, so an empty list is returned.
            If StazioneAttiva = EnumClass.Stazioni.Sinistra Then
                If (_UgualeSX And CutOnlyL = "None (OutsideCut)") Or (_DiversoSX And CutOnlyL = "All") Then
                    TempList.Clear()
                    Return TempList
                End If
            Else
                If (_UgualeDX And CutOnlyR = "None (OutsideCut)") Or (_DiversoDX And CutOnlyR = "All") Then
                    TempList.Clear()
                    Return TempList
                End If
            End If

            ' TypeOfCutOrder holds integer codes separated by semicolons, and each entry must
            ' convert with CInt. Only used types named in it survive, in its order. For example,
            ' with "3;1;2" and used codes {1, 3}, the result is [3, 1]. A used type missing from
            ' the string is dropped.
            Dim splitargs() As String = Split(VSettings.TypeOfCutOrder, ";")
            For i = 0 To splitargs.Count - 1
                If temp.Contains(CInt(splitargs(i))) Then
                    If Not TempList.Contains(CInt(splitargs(i))) Then
                        TempList.Add(CInt(splitargs(i)))
                    End If
                End If
            Next
            Return TempList
        End If
    End Function

    ''' <summary>
    ''' True when no passepartout in ListaPassDaLavorare has any element, including when the list
    ''' itself is empty.
    ''' </summary>
    Private Function TuttiPassVuoti() As Boolean
        Dim ritorno As Boolean
        ritorno = True
        For Each Pass As WPassepartout In ListaPassDaLavorare
            If Pass.PassElements.Count > 0 Then
                ritorno = False
                Exit For
            End If
        Next
        Return ritorno
    End Function
    ''' <summary>
    ''' A Y of exactly 13 means centre. Otherwise X above half the machine width means right, and X
    ''' at or below half means left.
    ''' </summary>
    Private Function PosizioneBottone(ByVal posBottone As Point) As EnumClass.PosizioneBottoni
        If posBottone.Y = 13 Then
            Return EnumClass.PosizioneBottoni.Centrale
        Else
            If posBottone.X > Machine.Dimensione.Width / 2 Then
                Return EnumClass.PosizioneBottoni.Destra
            Else
                Return EnumClass.PosizioneBottoni.Sinistra
            End If
        End If
    End Function
    ''' <summary>
    ''' Maps selected index 0..4 to a TipoEsterna, reading OutModeSelectedIndex for the left station
    ''' and OutMode1SelectedIndex for any other. Any other index falls out of the Select and returns
    ''' the enum's default value.
    ''' </summary>
    Public Function ModoEsterna(ByVal stazione As EnumClass.Stazioni) As EnumClass.TipoEsterna
        If stazione = EnumClass.Stazioni.Sinistra Then
            Select Case OutModeSelectedIndex
                Case 0
                    Return EnumClass.TipoEsterna.Standard
                Case 1
                    Return EnumClass.TipoEsterna.Esterno
                Case 2
                    Return EnumClass.TipoEsterna.Alto
                Case 3
                    Return EnumClass.TipoEsterna.Basso
                Case 4
                    Return EnumClass.TipoEsterna.Passepartout
            End Select
        Else
            Select Case OutMode1SelectedIndex
                Case 0
                    Return EnumClass.TipoEsterna.Standard
                Case 1
                    Return EnumClass.TipoEsterna.Esterno
                Case 2
                    Return EnumClass.TipoEsterna.Alto
                Case 3
                    Return EnumClass.TipoEsterna.Basso
                Case 4
                    Return EnumClass.TipoEsterna.Passepartout
            End Select
        End If

    End Function

    ''' <summary>
    ''' Does nothing unless the machine has a probe. The selected head is raised and moved to the
    ''' probe position, with head 2 shifted by its offset. The head is lowered only after motion
    ''' finishes, then "M50 0" is sent and the head is raised again.
    ''' </summary>
    Public Sub TastaTastatore(ByVal Testa2 As Boolean)
        If Machine.Tastatore Then
            If Testa2 Then
                OutCommand("M39", False)
                AlzaTesta(2)
                G0(Machine.XTastatore + Machine.OffsetTesta2.X, Machine.YTastatore + Machine.OffsetTesta2.Y)
                CallTxCnc("G0 V0", PlcResponse)
            Else
                OutCommand("M38", False)
                AlzaTesta(1)
                G0(Machine.XTastatore, Machine.YTastatore)
                CallTxCnc("G0 V0", PlcResponse)
            End If
            ' Waiting here keeps the head from lowering while the rapid move to the probe is still
            ' running.
            AttendiFineIstruzioni()
            If Testa2 Then
                AbbassaTesta(2)
            Else
                AbbassaTesta(1)
            End If
            OutCommand("M50 0", False)
            ' The second wait lets the M50 cycle complete before the head is lifted.
            AttendiFineIstruzioni()
            If Testa2 Then
                AlzaTesta(2)
            Else
                AlzaTesta(1)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Fails and raises MessaggioVuoto only when vacuum is not switched off, vacuum is needed, and
    ''' a checked output (pump or vacuum) reads off. An output whose number is -100 is left out of
    ''' the check; AndAlso keeps Uscita from being called with it.
    ''' </summary>
    Public Function VacuumOK() As Boolean
        If Not VacuumOFF And VacuumNeeded And ((Machine.ACCENSIONE_POMPA <> -100 AndAlso Not Uscita(Machine.ACCENSIONE_POMPA)) Or (Machine.ACCENSIONE_VUOTO <> -100 AndAlso Not Uscita(Machine.ACCENSIONE_VUOTO))) Then
            RaiseEvent MessaggioVuoto(Me)
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Acts only on Rear2 PLC machines that need vacuum and have at least one of the two outputs
    ''' set. It sends M55 when activating and M54 when deactivating, and sends nothing otherwise.
    ''' </summary>
    Private Sub SelettoriPompaEVuoto(ByVal Attivazione As Boolean)
        If Attivazione Then
            If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.Rear2 And VacuumNeeded Then
                If Machine.ACCENSIONE_VUOTO <> -100 Or Machine.ACCENSIONE_POMPA <> -100 Then
                    OutCommand("M55", False)
                End If
            End If
        Else
            If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.Rear2 And VacuumNeeded Then
                If Machine.ACCENSIONE_VUOTO <> -100 Or Machine.ACCENSIONE_POMPA <> -100 Then
                    OutCommand("M54", False)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the station's work lists and replays the full cutting order, recording each head
    ''' configuration through ConfigurazioneTeste. It does not cut anything directly here.
    ''' </summary>
    Public Sub PreanalisiLavorazione(ByVal _lastconfig As HeadsConfig, ByVal Stazione As EnumClass.Stazioni)
        ConfigCounter = 0
        If Stazione = EnumClass.Stazioni.Sinistra Then
            RiempiListaLayerDaLavorare(EnumClass.Stazioni.Sinistra)
            ListaPassDaLavorare.Clear()
            For Each Pass In ListaPassLeft
                ListaPassDaLavorare.Add(Pass)
            Next
            ' StazioneAttiva must be set before IndividuaFirstToolEPositions and LavorazioniUsate
            ' run, because both depend on the active station.
            StazioneAttiva = EnumClass.Stazioni.Sinistra
            IndividuaFirstToolEPositions()
        Else
            RiempiListaLayerDaLavorare(EnumClass.Stazioni.Destra)
            ListaPassDaLavorare.Clear()

            For Each Pass In ListaPassRight
                ListaPassDaLavorare.Add(Pass)
            Next
            StazioneAttiva = EnumClass.Stazioni.Destra
            IndividuaFirstToolEPositions()
        End If

        WorkingConfigurations.Clear()

        ' ordinamento dei pass da partendo da senistra
        If Stazione = EnumClass.Stazioni.Destra And Not VSettings.Virtual2Stations Then
            ' Sorts by distance of the origin from the station zero: X_ZeroPezzoDX for a real
            ' right station, (0,0) otherwise. For example, origins (100,0) and (300,400) give 100
            ' and 500; after the Reverse below, (300,400) comes first.
            ListaPassDaLavorare.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout)
                                         Return Sqrt((ui1.Origin.X - Machine.X_ZeroPezzoDX) ^ 2 + ui1.Origin.Y ^ 2).CompareTo(Sqrt((ui2.Origin.X - Machine.X_ZeroPezzoDX) ^ 2 + ui2.Origin.Y ^ 2))
                                     End Function)
        Else
            ListaPassDaLavorare.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout)
                                         Return Sqrt((ui1.Origin.X) ^ 2 + ui1.Origin.Y ^ 2).CompareTo(Sqrt((ui2.Origin.X) ^ 2 + ui2.Origin.Y ^ 2))
                                     End Function)
        End If
        ' Reverse puts the farthest passepartout first before OrdinaPassDaTagliare applies its own
        ' ordering.
        ListaPassDaLavorare.Reverse()
        OrdinaPassDaTagliare(ListaPassDaLavorare, StazioneAttiva)

        Dim ListaUtensili As New List(Of String)
        ListaUtensili = UtensiliUsati()
        Dim ListaLavorazioni As New List(Of EnumClass.TypeOfCut)
        ' Must follow the pass list rebuild, since the used cut types are read from
        ' ListaPassDaLavorare.
        ListaLavorazioni = LavorazioniUsate()
        Dim ListaGruppi As List(Of String) = CuttingGroupUsati() 'This is referred to the actual Pass layer 
        ' String.CompareTo is culture-sensitive, so group names sort alphabetically under the
        ' current culture.
        ListaGruppi.Sort(Function(s1 As String, s2 As String) s1.CompareTo(s2))
        ' Nesting levels run from the highest down to 0. Each passepartout is handled only in the
        ' round matching its CodNesting.
        For NestingIndex = MaxNesting() To 0 Step -1
            Dim layerindex As Integer
            Dim layerlimit As Integer
            Dim layerstep As Integer
            layerindex = ListaLayerDaLavorare.Count - 1
            layerlimit = 0
            layerstep = -1
            ' By default layers run from the last index to 0; _BottomUp reverses this to 0 up to
            ' the last.
            If _BottomUp Then
                layerindex = 0
                layerlimit = ListaLayerDaLavorare.Count - 1
                layerstep = 1
            End If
            CodNestingToCut = NestingIndex
            For LayerIdx = layerindex To layerlimit Step layerstep
                LayerToCut = ListaLayerDaLavorare(LayerIdx)
                TagliaEsterniProfilo(True, _lastconfig)

                Dim NumeroPassate As Integer

                ' Any first-cut percentage other than 100 splits the layer into two passes. The
                ' first pass leaves HFirstCut of material, and the second finishes the cut.
                If Not PercPrimoTaglio(MatCode(LayerToCut)) = 100 Then
                    NumeroPassate = 2
                Else
                    NumeroPassate = 1
                End If


                For i = 1 To NumeroPassate 'in caso che ci sia stepcut
                    '                        Prima passata rifilo

                    HFirstCut = 0
                    If i < NumeroPassate Then
                        ' Remaining depth is thickness × (1 − perc/100). For example, thickness
                        ' 2.0 and 60% give 2.0 − 1.2 = 0.8. The final pass keeps HFirstCut at 0.
                        HFirstCut = SpessoreCartone(MatCode(LayerToCut)) - SpessoreCartone(MatCode(LayerToCut)) * PercPrimoTaglio(MatCode(LayerToCut)) / 100
                    End If
                    For CuttingGroupcount = 0 To ListaGruppi.Count - 1
                        CuttingGroupToCut = ListaGruppi(CuttingGroupcount)

                        'per ogni tipo di lavorazione
                        For Each TipoLav In ListaLavorazioni
                            TipoTaglioToCut = TipoLav


                            For Index As Integer = 0 To ListaPassDaLavorare.Count - 1
                                PassToCut = ListaPassDaLavorare(Index)
                                'verifichiamo che il nesting sia quello della pass che stiamo tagliando
                                If ListaPassDaLavorare(Index).CodNesting = NestingIndex Then

                                    'tagliamo tutte le aperture appartenenti al layer corrente 
                                    Dim ListacutIndex As List(Of Integer) = CutIndexUsatiPass(PassToCut)

                                    For cutIndexCount = 0 To ListacutIndex.Count - 1
                                        CutIdxToCut = ListacutIndex(cutIndexCount)


                                        For Each UtensileCode In ListaUtensili  'cerchiamo per ogni vettore di Lavorazione che abbia almeno una apertura associata da lavorare, e la tagliamo
                                            ToolToCut = UtensileCode

                                            ' On the second pass, a tool without
                                            ' BladeAdjustMessage but with IgnoreHeadDepthMessage
                                            ' is skipped; the label jumps straight to the next
                                            ' tool.
                                            If Not GetToolByCode(ToolToCut).BladeAdjustMessage And GetToolByCode(ToolToCut).IgnoreHeadDepthMessage And i = 2 Then GoTo SkipOver

                                            Dim CorrezioniMateriale As VStudioClass.MatDBCorrections = MDBCFinder(MatCode(LayerToCut), ToolCodeBase(UtensileCode), TipoTaglioToCut, IIf(LayerFaceDown(LayerToCut, EnumClass.Stazioni.Off), "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(UtensileCode))
                                            Dim StepCount As Integer = 1
                                            ' Multi-step depth from the material corrections
                                            ' applies only to single-pass layers, and is not used
                                            ' when the job is both bottom-up and stacked.
                                            If CorrezioniMateriale.Steps > 1 And NumeroPassate = 1 And (Not _BottomUp Or Not Stacked) Then
                                                StepCount = CorrezioniMateriale.Steps
                                            End If

                                            For StepLoop = 1 To StepCount
                                                StepToCut = StepLoop

                                                'cerchiamo le aperture che abbiano questo utensile nella VectorList
                                                'e prepariamo la lista delle aperture da tagliare in ciascun pass per ogni layer, pulendo la lista e
                                                'riposizionando le aperture fantasma, e ritiriamo il risultato
                                                Dim ListaOrdineTaglioSingolaPass As New List(Of Apertura)
                                                ' The cutting order is recomputed for every step and
                                                ' tool, from the current passepartout and layer.
                                                ListaOrdineTaglioSingolaPass = OrdinaApertureDaTagliare(ListaPassDaLavorare(Index), LayerToCut, False, StazioneAttiva)

                                                For IndexPass As Integer = 0 To ListaOrdineTaglioSingolaPass.Count - 1
                                                    ' The current opening is a clone, while the
                                                    ' neighbours kept in Next/PreviousAperturaToCut are
                                                    ' the list entries themselves. Both neighbours are
                                                    ' Nothing at the ends of the list.
                                                    AperturaToCut = ListaOrdineTaglioSingolaPass(IndexPass).Clone
                                                    If IndexPass < ListaOrdineTaglioSingolaPass.Count - 1 Then
                                                        NextAperturaToCut = ListaOrdineTaglioSingolaPass(IndexPass + 1)
                                                    Else
                                                        NextAperturaToCut = Nothing
                                                    End If
                                                    If IndexPass > 0 Then
                                                        PreviousAperturaToCut = ListaOrdineTaglioSingolaPass(IndexPass - 1)
                                                    Else
                                                        PreviousAperturaToCut = Nothing
                                                    End If

                                                    ' An opening matches when tool, group and cut index
                                                    ' agree, and cut index 10000 matches every index
                                                    ' round. The cut type must also agree, except that
                                                    ' the Standard round also takes LVG and TEXT
                                                    ' openings.
                                                    If AperturaToCut.UtensileCode = UtensileCode And AperturaToCut.CuttingGroup = CuttingGroupToCut And (AperturaToCut.CutIndex = CutIdxToCut Or AperturaToCut.CutIndex = 10000) And (AperturaToCut.CutType = TipoTaglioToCut Or (TipoTaglioToCut = EnumClass.TypeOfCut.Standard And (AperturaToCut.LVG Or AperturaToCut.TEXT))) Then
                                                        ' On the second of two passes, only OutWard,
                                                        ' Standard, OutRing and LineV openings are
                                                        ' configured again.
                                                        If NumeroPassate = 1 Or (NumeroPassate = 2 And (i = 1 Or (i = 2 And (AperturaToCut.CutType = VStudioClass.EnumClass.TypeOfCut.OutWard Or AperturaToCut.CutType = VStudioClass.EnumClass.TypeOfCut.Standard Or AperturaToCut.CutType = VStudioClass.EnumClass.TypeOfCut.OutRing Or AperturaToCut.CutType = VStudioClass.EnumClass.TypeOfCut.LineV)))) Then

                                                            ' ConfigCounter gives each matched opening the next
                                                            ' sequence number across the whole analysis, since
                                                            ' it is reset only at the start.
                                                            ConfigurazioneTeste(ConfigCounter, AperturaToCut.UtensileCode, LayerToCut, AperturaToCut.CutType, _lastconfig)
                                                            ConfigCounter += 1
                                                        End If
                                                    End If
                                                Next
                                            Next
SkipOver:
                                        Next
                                    Next
                                End If
                            Next
                        Next
                    Next
                Next

                'qui tagliamo i fori esterni
                If TagliaEsterna(Stazione) And ((Not Stacked() And Not VSettings.ExternalAutocicleAtEnd) Or (LayerToCut = ListaLayerDaLavorare(0) And Not _BottomUp) Or (LayerToCut = ListaLayerDaLavorare(ListaLayerDaLavorare.Count - 1) And _BottomUp)) Then

                    ' External holes run after each layer, but in stacked mode or with
                    ' ExternalAutocicleAtEnd only after the last layer visited: index 0 top-down,
                    ' the last index bottom-up. Stacked jobs always cut the external in one pass.
                    If Not PercPrimoTaglio(MatCode(LayerToCut)) = 100 And Not Stacked Then
                        NumeroPassate = 2
                    Else
                        NumeroPassate = 1
                    End If
                    Dim StepCount As Integer = 1
                    If Not Stacked And NumeroPassate = 1 Then
                        ' External step count comes from the corrections of the external tool with
                        ' a Standard cut type, and applies only to unstacked single-pass cuts.
                        Dim CorrezioniEsterna As VStudioClass.MatDBCorrections = MDBCFinder(MatCode(LayerToCut), ToolCodeBase(TestaPerEsterna(EnumClass.Stazioni.Off)), EnumClass.TypeOfCut.Standard, IIf(LayerFaceDown(LayerToCut, EnumClass.Stazioni.Off), "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(TestaPerEsterna(EnumClass.Stazioni.Off)))
                        If CorrezioniEsterna.Steps > 1 Then
                            StepCount = CorrezioniEsterna.Steps
                        End If
                    End If
                    For i = 1 To NumeroPassate 'in caso che ci sia stepcut
                        '                        Prima passata rifilo

                        If Not GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Off)).BladeAdjustMessage And GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Off)).IgnoreHeadDepthMessage And i = 2 Then GoTo SkipExternalOver

                        ' Same remaining-depth rule as the inner openings: non-zero only on the
                        ' first of two passes.
                        HFirstCut = 0
                        If i < NumeroPassate Then
                            HFirstCut = SpessoreCartone(MatCode(LayerToCut)) - SpessoreCartone(MatCode(LayerToCut)) * PercPrimoTaglio(MatCode(LayerToCut)) / 100
                        End If
                        ' Each step calls TagliaEsterni with StepToCut set to the current step
                        ' number.
                        For ciclostep = 1 To StepCount
                            StepToCut = ciclostep
                            TagliaEsterni("I", True, _lastconfig)

                        Next
SkipExternalOver:
                    Next
                End If

            Next
        Next

    End Sub


#End Region
End Class
