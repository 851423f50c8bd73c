' Generates a machine program file for one station, left or right, by running that station's
' passes through nested loops. The loops go by nesting code, layer, cutting phase, cutting group,
' cut type, pass, cut index, tool, step, opening and figure. The file stream is opened first. The
' station's layer and pass lists are then filled, sorted and ordered before any command is
' emitted. Shared fields such as LayerToCut, ToolToCut, AperturaToCut and HFirstCut hold the
' current loop position for the helper methods that emit commands through OutCommand. Messages
' collect in lstMessaggi, are referenced in the file by index through "MSC n" commands, and are
' copied into the station's message list at the end.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class Lavorazione


#Region "Generazione file ISO"



    ''' <summary>
    ''' WriteFileIso stays True for the whole generation and is set back to False only after the
    ''' streams are closed and the messages are copied.
    ''' </summary>
    Public Sub CreaFileISO(ByVal stazione As VStudioClass.EnumClass.Stazioni)

        ' Restarts the counter that is passed to MessaggisticaTeste and incremented once for every
        ' opening that matches the current cutting parameters.
        CuttingCounter = 0
        WriteFileIso = True
        Dim NomeFile As String


        ' Any station value other than Left is treated as the right station, both here and in
        ' every later station test.
        If stazione = VStudioClass.EnumClass.Stazioni.Left Then
            NomeFile = "_SX_"
        Else
            NomeFile = "_DX_"
        End If

        ' Removes one character at the last backslash of the base directory, normally its trailing
        ' one, then adds a backslash, the station prefix and inFile. For example, "X:\dir\"
        ' becomes "X:\dir\_SX_" & inFile. FileMode.Create overwrites an existing file.
        fs = New IO.FileStream(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\" & NomeFile & inFile, FileMode.Create)
        wfs = New IO.StreamWriter(fs)

        ' RiempiListaLayerDaLavorare runs while the active station is still StazioneInesistente.
        ' IndividuaFirstToolEPositions runs only after the real station is set.
        StazioneAttiva = StazioneInesistente

        'Riempimento listapassAttivi
        If stazione = VStudioClass.EnumClass.Stazioni.Left Then
            RiempiListaLayerDaLavorare(VStudioClass.EnumClass.Stazioni.Left)
            ListaPassDaLavorare.Clear()
            ' Copies the station's passes into the working list, so the sort and Reverse below
            ' reorder only ListaPassDaLavorare and not ListaPassLeft.
            For Each PassToCut As WPassepartout In ListaPassLeft
                ListaPassDaLavorare.Add(PassToCut)
            Next
            StazioneAttiva = VStudioClass.EnumClass.Stazioni.Left
            IndividuaFirstToolEPositions()
        Else
            RiempiListaLayerDaLavorare(VStudioClass.EnumClass.Stazioni.RIght)
            ListaPassDaLavorare.Clear()
            For Each PassToCut As WPassepartout In ListaPassRight
                ListaPassDaLavorare.Add(PassToCut)
            Next
            StazioneAttiva = VStudioClass.EnumClass.Stazioni.RIght
            IndividuaFirstToolEPositions()
        End If

        ' Despite its name, LayerVuoto becomes True once a figure has been cut or a pass has no
        ' elements. It then decides whether the start message is written for the next layer and
        ' the end message for the current one.
        Dim LayerVuoto As Boolean
        LayerVuoto = False


        Dim FaseCounter As Integer


        ' A right station without Virtual2Stations measures distance from (X_ZeroPezzoDX, 0). For
        ' example, with X_ZeroPezzoDX = 1000 and an origin at (700, 400), the distance is
        ' Sqrt(300² + 400²) = 500. Every other case measures distance from (0, 0).
        If StazioneAttiva = VStudioClass.EnumClass.Stazioni.RIght And Not LavorazioneShared.VSettings.Virtual2Stations Then ' destra
            'Ordinamento ListaPassAttivi per dà vicino dà lontano
            ListaPassDaLavorare.Sort(Function(ui1, ui2) Math.Sqrt((ui1.Origin.X - Machine.X_ZeroPezzoDX) ^ 2 + ui1.Origin.Y ^ 2).CompareTo(Math.Sqrt((ui2.Origin.X - Machine.X_ZeroPezzoDX) ^ 2 + ui2.Origin.Y ^ 2)))
        Else
            ListaPassDaLavorare.Sort(Function(ui1, ui2) Math.Sqrt(ui1.Origin.X ^ 2 + ui1.Origin.Y ^ 2).CompareTo(Math.Sqrt(ui2.Origin.X ^ 2 + ui2.Origin.Y ^ 2)))
        End If
        'ordinamento ListaPassAttivi distanza reversed
        ListaPassDaLavorare.Reverse()

        ' Reverse puts the farthest pass first, and OrdinaPassDaTagliare then applies its own
        ' ordering to that result.
        OrdinaPassDaTagliare(ListaPassDaLavorare, StazioneAttiva)

        'Dichiarazione e compilazione ListeUtili
        Dim UtensiliUsatiList As New List(Of String)
        ' These lists set the loop order: cutting groups sorted with String.CompareTo, then cut
        ' types, then tools.
        UtensiliUsatiList = UtensiliUsati()
        Dim LavorazioniUsateList As New List(Of VStudioClass.EnumClass.TypeOfCut)
        LavorazioniUsateList = LavorazioniUsate()
        Dim CuttingGroupUsatiList As List(Of String)
        CuttingGroupUsatiList = CuttingGroupUsati()
        CuttingGroupUsatiList.Sort(Function(s1, s2) s1.CompareTo(s2))


        ' M36 is written once before all nesting codes and once after them.
        Outcommand("M36", False)


        ' Nesting codes run from highest to 0. A pass is worked only in the iteration whose code
        ' equals its CodNesting.
        For CodNesting As Integer = MaxNesting() To 0 Step -1

            ' The default is top-down, from the last layer index to 0, and _BottomUp reverses it.
            ' With no layers, both settings give a range the loop never enters.
            Dim StartIdxLayerDaLavorare As Integer = ListaLayerDaLavorare.Count - 1
            Dim EndIdxLayerDaLavorare As Integer = 0
            Dim StepIdxLayerDaLavorare As Integer = -1

            If _BottomUp = True Then
                StartIdxLayerDaLavorare = 0
                EndIdxLayerDaLavorare = ListaLayerDaLavorare.Count - 1
                StepIdxLayerDaLavorare = 1
            End If

            ' Exposes the current nesting code to the helper methods.
            CodNestingToCut = CodNesting

            For idxLayerDaLavorare As Integer = StartIdxLayerDaLavorare To EndIdxLayerDaLavorare Step StepIdxLayerDaLavorare

                LayerToCut = ListaLayerDaLavorare.Item(idxLayerDaLavorare)
                ' The start message is written only after a layer that cut something, when every
                ' pass is empty, or on an outside-cut-only station. For either station that last
                ' case also needs the first layer of the loop or a non-stacked job.
                If LayerVuoto = True Or TuttiPassVuoti() = True Or (StazioneAttiva = VStudioClass.EnumClass.Stazioni.Left And CutOnlyL = "None (OutsideCut)" And (idxLayerDaLavorare = StartIdxLayerDaLavorare Or Stacked() = False)) Or (StazioneAttiva = VStudioClass.EnumClass.Stazioni.RIght And CutOnlyR = "None (OutsideCut)" And (idxLayerDaLavorare = StartIdxLayerDaLavorare Or Stacked() = False)) Then
                    InizioLavorazioneLayer(LayerToCut)
                End If ' messaggio lavorazione

                ' The pump and vacuum selectors are called with False before each layer and with
                ' True after it.
                SelettoriPompaEVuoto(False)

                TagliaEsterniProfilo(False, Nothing)

                ' Reset after the start-message test, so that from here on it reflects only this
                ' layer's cutting.
                LayerVuoto = False


                ' A first-cut percentage other than 100 splits the layer into two phases: a
                ' partial-depth pass, then a full pass.
                If PercPrimoTaglio(MatCode(LayerToCut)) <> 100 Then
                    FaseCounter = 2
                Else
                    FaseCounter = 1
                End If



                For Fase As Integer = 1 To FaseCounter


                    ' Reset for every phase, so the last phase always runs with HFirstCut = 0.
                    HFirstCut = 0

                    If Fase < FaseCounter Then
                        ' HFirstCut is the thickness left uncut in the first phase. For example,
                        ' with a thickness of 2.0 and 60 percent, it is 2.0 - 1.2 = 0.8.
                        HFirstCut = SpessoreCartone(MatCode(LayerToCut)) - ((SpessoreCartone(MatCode(LayerToCut)) * PercPrimoTaglio(MatCode(LayerToCut))) / 100)
                    End If


                    'CicloSuCuttingGroup
                    For cuttingGrpCount As Integer = 0 To CuttingGroupUsatiList.Count - 1
                        CuttingGroupToCut = CuttingGroupUsatiList(cuttingGrpCount)

                        For Each LavorazioneInCorso As VStudioClass.EnumClass.TypeOfCut In LavorazioniUsateList
                            TipoTaglioToCut = LavorazioneInCorso
                            'CICLO SU PASS ASCENDENTE
                            For PassCount As Integer = 0 To ListaPassDaLavorare.Count - 1
                                PassToCut = ListaPassDaLavorare(PassCount)
                                If ListaPassDaLavorare(PassCount).CodNesting = CodNesting Then
                                    InizioLavorazionePass()
                                    Dim CutIndexList As List(Of Integer) = CutIndexUsatiPass(PassToCut)
                                    For CutIdxCount As Integer = 0 To CutIndexList.Count - 1
                                        CutIdxToCut = CutIndexList(CutIdxCount)
                                        For Each UtensileInCorso As String In UtensiliUsatiList
                                            ToolToCut = UtensileInCorso


                                            ' In phase 2 a tool is skipped when BladeAdjustMessage
                                            ' is False and IgnoreHeadDepthMessage is True. In
                                            ' phase 1 every tool is processed.
                                            If GetToolByCode(ToolToCut).BladeAdjustMessage = True Or GetToolByCode(ToolToCut).IgnoreHeadDepthMessage = False Or Fase = 1 Then
                                                'Read MDBC
                                                Dim MDBC As VStudioClass.MatDBCorrections = MDBCFinder(MatCode(LayerToCut), ToolCodeBase(UtensileInCorso), LavorazioneInCorso, IIf(LayerFaceDown(LayerToCut), "FaceDOWN", "FaceUP"), VStudioClass.Utility.GetAccessoryCodeByToolCode(UtensileInCorso))

                                                'ciclo su esecuzioni
                                                Dim StepFinalizer As Integer = 1
                                                ' Repeated steps come from MDBC.Steps only in
                                                ' single-phase mode and when the job is not both
                                                ' bottom-up and stacked. For example, Steps = 3 with
                                                ' _BottomUp False gives three step iterations;
                                                ' otherwise there is one.
                                                If MDBC.Steps > 1 And FaseCounter = 1 And (_BottomUp = False Or Stacked() = False) Then StepFinalizer = MDBC.Steps

                                                For StepIndex As Integer = 1 To StepFinalizer
                                                    StepToCut = StepIndex
                                                    Dim ApSort As List(Of Apertura) = New List(Of Apertura)
                                                    ' The openings are reordered for every step of the
                                                    ' current pass and layer.
                                                    ApSort = OrdinaApertureDaTagliare(ListaPassDaLavorare(PassCount), LayerToCut, False, StazioneAttiva)
                                                    'CicloSuAperture
                                                    For apCount As Integer = 0 To ApSort.Count - 1


                                                        ' Works on the Clone result, while the next and
                                                        ' previous neighbours below reference the sorted
                                                        ' list items directly. Each neighbour is Nothing at
                                                        ' its end of the list.
                                                        AperturaToCut = ApSort.Item(apCount).Clone
                                                        If apCount < ApSort.Count - 1 Then
                                                            NextAperturaToCut = ApSort.Item(apCount + 1)
                                                        Else
                                                            NextAperturaToCut = Nothing
                                                        End If

                                                        If apCount > 0 Then
                                                            PreviousAperturaToCut = ApSort.Item(apCount - 1)
                                                        Else
                                                            PreviousAperturaToCut = Nothing
                                                        End If

                                                        'Check Cutting Parameters
                                                        If AperturaToCut.UtensileCode = UtensileInCorso And AperturaToCut.CuttingGroup = CuttingGroupToCut And (AperturaToCut.CutIndex = CutIdxToCut Or AperturaToCut.CutIndex = 10000) And ((AperturaToCut.CutType = LavorazioneInCorso) Or (LavorazioneInCorso = VStudioClass.EnumClass.TypeOfCut.Normal And (AperturaToCut.LVG Or AperturaToCut.TEXT))) And (FaseCounter = 1 Or (FaseCounter = 2 And (Fase = 1 Or (Fase = 2 And (AperturaToCut.CutType = VStudioClass.EnumClass.TypeOfCut.ReverseCut Or AperturaToCut.CutType = VStudioClass.EnumClass.TypeOfCut.Normal Or AperturaToCut.CutType = VStudioClass.EnumClass.TypeOfCut.internalcut Or AperturaToCut.CutType = VStudioClass.EnumClass.TypeOfCut.Drop))))) Then
                                                            ' Reached only when the opening matches the current
                                                            ' tool, cutting group and cut index (an index of
                                                            ' 10000 matches any index). Its cut type must also
                                                            ' match, with LVG and TEXT openings handled under
                                                            ' Normal. In two-phase mode, phase 2 accepts only
                                                            ' ReverseCut, Normal, internalcut and Drop.
                                                            MessaggisticaTeste(CuttingCounter)
                                                            CuttingCounter += +1
                                                            ' Breaking the path for perforation applies only to
                                                            ' tools able to make Normal cuts and not in
                                                            ' ServerMode. The step values are converted to mm
                                                            ' first.
                                                            If (VStudioClass.Utility.CanCut(LavorazioneShared.GetToolByCode(AperturaToCut.UtensileCode), VStudioClass.EnumClass.TypeOfCut.Normal)) And Not ServerMode Then
                                                                Dim StepCut = StepPerforating(MatCode(AperturaToCut.Layer), AperturaToCut.UtensileCode)
                                                                AperturaToCut.BrakePerforating(VStudioClass.Utility.ConvertUM("mm", StepCut.X), VStudioClass.Utility.ConvertUM("mm", StepCut.Y))
                                                            End If
                                                            'CICLO SU FIGURE APERTURA
                                                            For FiguraCount As Integer = 0 To CType(AperturaToCut.GeoDraw.Geometry, PathGeometry).Figures.Count - 1
                                                                ' The geometry is cast to PathGeometry, and each of
                                                                ' its figures becomes its own tool path.
                                                                FiguraToCut = CType(AperturaToCut.GeoDraw.Geometry, PathGeometry).Figures.Item(FiguraCount)
                                                                ' The last argument is True on every step except the
                                                                ' final one.
                                                                PathLavorazione = GeneraPathLavorazione(AperturaToCut, FiguraToCut.Clone, StepToCut <> StepFinalizer)
                                                                InizioLavorazioneFigura()
                                                                LavorazioneFigura()
                                                                ' On a non-final step the figure's closing is
                                                                ' skipped only when this is the sole opening. With
                                                                ' more than one opening it is always written.
                                                                If StepIndex = StepFinalizer Or ApSort.Count > 1 Then FineLavorazioneFigura()
                                                                LayerVuoto = True
                                                            Next
                                                        End If
                                                    Next
                                                    'Alzo utensile extra prima di uscire dalla Tool
                                                    If DaAlzareLama Then
                                                        ' Tools listed in ExtraNoTanToolcodes are lifted by
                                                        ' their index in that list. Other tools use head 2
                                                        ' when UsoTesta2 says so, and the default head
                                                        ' otherwise.
                                                        If Machine.ExtraNoTanToolcodes.Contains(ToolCodeBase(GetToolByCode(UtensileInCorso).ToolCode)) Then
                                                            AlzaLamaExtraTool(Machine.ExtraNoTanToolcodes.IndexOf(ToolCodeBase(GetToolByCode(UtensileInCorso).ToolCode)))
                                                        Else
                                                            If UsoTesta2(GetToolByCode(UtensileInCorso).ToolCode) = True Then
                                                                AlzaLama(GetToolByCode(ToolToCut).Tempo_Attesa_Lama_Alta, 2)
                                                                AlzaTesta(2)
                                                            Else
                                                                AlzaLama(GetToolByCode(ToolToCut).Tempo_Attesa_Lama_Alta)
                                                                AlzaTesta()
                                                            End If
                                                        End If
                                                        ' Cleared so that the blade is lifted once per step,
                                                        ' not once per opening.
                                                        DaAlzareLama = False
                                                    End If
                                                    ' Tools able to make Moving cuts get a head lift
                                                    ' after every step, and CoilMode tools get G503.
                                                    If VStudioClass.Utility.CanCut(LavorazioneShared.GetToolByCode(UtensileInCorso), VStudioClass.EnumClass.TypeOfCut.Moving) Then AlzaTesta()
                                                    If (LavorazioneShared.GetToolByCode(UtensileInCorso).CoilMode) Then OutCommand("G503", False)
                                                    If Machine.ExtraNoTanToolcodes.Contains(ToolCodeBase(UtensileInCorso)) Then
                                                        AlzaTestaExtraTool(Machine.ExtraNoTanToolcodes.IndexOf(ToolCodeBase(ToolCodeBase(UtensileInCorso))))
                                                    End If
                                                Next
                                            End If
                                        Next
                                    Next
                                    ' Closes the pass after all of its cut indices and tools are
                                    ' done. A pass with no elements counts as cut, so the
                                    ' end-of-layer message is still written.
                                    FineLavorazionePass()
                                    If ListaPassDaLavorare(PassCount).PassElements.Count < 1 Then
                                        LayerVuoto = True
                                    End If
                                End If 'Check Pass nesting
                            Next 'ciclo su pass
                        Next
                    Next
                Next ' FASI

                SelettoriPompaEVuoto(True)

                ' Unlike the start test, an outside-cut-only station always gets the end message,
                ' whatever the layer index or stacking.
                If LayerVuoto = True Or TuttiPassVuoti() = True Or (StazioneAttiva = VStudioClass.EnumClass.Stazioni.Left And CutOnlyL = "None (OutsideCut)") Or (StazioneAttiva = VStudioClass.EnumClass.Stazioni.RIght And CutOnlyR = "None (OutsideCut)") Then
                    FineLavorazioneLayer(LayerToCut)
                End If ' messaggio lavorazione

            Next 'cicloSuLayer

            'spegni tutto


            For Each utensile In LastHeadsConfig.HeadsConfiguration
                ' After every nesting code, each tool in the last head configuration that has a
                ' non-empty shutdown command gets that command written.
                If GetToolByCode(utensile.ToolCode).ComandoSpegnimento <> "" Then
                    OutCommand(GetToolByCode(utensile.ToolCode).ComandoSpegnimento, False)
                End If

            Next


            Dim FineMsg As MessaggioLavorazione = New MessaggioLavorazione

            ' The pass-complete message carries the count of the active station's passes.
            FineMsg.Type = VStudioClass.EnumClass.TypeMsgLavorazione.PassCompleto
            If StazioneAttiva = VStudioClass.EnumClass.Stazioni.Left Then
                FineMsg.lblCounterPezziL_C = ListaPassLeft.Count
            Else
                FineMsg.lblCounterPezziR_C = ListaPassRight.Count
            End If

            lstMessaggi.Add(FineMsg)
            ' The MSC argument is the message's index in lstMessaggi. For example, it is "MSC 2"
            ' after the third message is added.
            OutCommand("MSC " & lstMessaggi.Count - 1, False)

        Next 'cicloSuCodNesting

        OutCommand("M36", False)

        Dim FinaleMsg As MessaggioLavorazione = New MessaggioLavorazione

        FinaleMsg.Type = VStudioClass.EnumClass.TypeMsgLavorazione.FinaleDiLavorazione
        ' Only the final message has SendMsgMonitor set here.
        FinaleMsg.SendMsgMonitor = True

        lstMessaggi.Add(FinaleMsg)



        OutCommand("MSC " & lstMessaggi.Count - 1, False)

        ' The writer is closed before the stream it writes to.
        wfs.Close()
        fs.Close()

        ' Replaces the station's message list with the messages referenced by the MSC commands.
        ' lstMessaggi itself is not cleared here.
        If stazione = VStudioClass.EnumClass.Stazioni.Left Then
            lstMessaggiSX.Clear()
            lstMessaggiSX.InsertRange(0, lstMessaggi)
        Else
            lstMessaggiDX.Clear()
            lstMessaggiDX.InsertRange(0, lstMessaggi)
        End If

        WriteFileIso = False
    End Sub

#End Region


End Class
