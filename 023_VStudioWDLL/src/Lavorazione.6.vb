' Runs a complete machining cycle for the active station. It first orders the pieces to cut, then
' works through nesting levels, layers, first-cut steps, cutting groups, cut types, pieces, cut
' indices and tools, and executes the tool path of every figure of each opening that matches the
' current combination. The parameterless helpers such as InizioLavorazionePass and
' LavorazioneFigura read the current position from shared fields like LayerToCut, PassToCut,
' ToolToCut, AperturaToCut and StepToCut, so those fields are always assigned before the calls.
' The cycle is bracketed by M36 and M37, and each layer by a pump/vacuum selector switch and a
' start/end pair.
Imports System.Xml.Serialization
Imports System.IO.Ports
Imports VstudioClass.BagInfo
Imports VstudioClass.DXFLib
Imports VstudioClass.Flag
Imports VstudioClass.Files
Imports VstudioClass.HPGLLib
Imports System.Web
Imports System.threading.Monitor
Imports System.Windows.Threading
Imports System.Windows.Interop
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports VstudioClass.DecDatabase
Imports System.Drawing.Printing
Imports VStudioClass.syringes
Imports VStudioClass.dxf
Partial Public Class Lavorazione

    Sub CicloLavorazione()

        ' Counts matched openings across the whole cycle, not per layer; the value is passed to
        ' MessaggisticaTeste before it is incremented, so the first opening reports 0.
        CuttingCounter = 0

        ' Becomes True once a figure has been processed or a piece without elements is met. At the
        ' next layer a True value alone triggers InizioLavorazioneLayer, and the flag is then
        ' cleared for that layer.
        Dim EmptyLayer As Boolean = False 'Specifica che non ci sono pass in nessun layer
        UnlockIsEnabled = False
        ' On the right station of a real two-station machine, distance is measured from
        ' Machine.X_ZeroPezzoDX along X; otherwise it is measured from 0,0. For example, origin
        ' (1200, 500) with X_ZeroPezzoDX 1500 gives sqrt(300² + 500²) ≈ 583.
        If StazioneAttiva = Stazioni.RIGHT And VSettings.Virtual2Stations = False Then

            ListaPassDaLavorare.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout)
                                         Return Math.Sqrt(Math.Pow(ui1.Origin.X - Machine.X_ZeroPezzoDX, 2) + Math.Pow(ui1.Origin.Y, 2)).CompareTo(Math.Sqrt(Math.Pow(ui2.Origin.X - Machine.X_ZeroPezzoDX, 2) + Math.Pow(ui2.Origin.Y, 2)))
                                     End Function)

        Else
            ListaPassDaLavorare.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout)
                                         Return Math.Sqrt(Math.Pow(ui1.Origin.X, 2) + Math.Pow(ui1.Origin.Y, 2)).CompareTo(Math.Sqrt(Math.Pow(ui2.Origin.X, 2) + Math.Pow(ui2.Origin.Y, 2)))
                                     End Function)

        End If

        ' After the ascending sort, reversing puts the farthest piece first before
        ' OrdinaPassDaTagliare applies its own station-specific ordering.
        ListaPassDaLavorare.Reverse()
        OrdinaPassDaTagliare(ListaPassDaLavorare, StazioneAttiva)
        Dim NumSteps As Integer

        Dim listaUtensili As New List(Of String)
        listaUtensili = UtensiliUsati()
        Dim listaLavorazioni As New List(Of VStudioClass.EnumClass.TypeOfCut)
        listaLavorazioni = LavorazioniUsate()

        Dim listacuttinggroup As List(Of String)
        listacuttinggroup = CuttingGroupUsati()
        ' Plain string comparison, so a group named "10" is processed before "2".
        listacuttinggroup.Sort(Function(s1, s2)
                                   Return s1.CompareTo(s2)
                               End Function)
        OutCommand("M36", False)
        For CodNesting As Integer = MaxNesting() To 0 Step -1

            ' By default layers go from the last index down to 0; with _BottomUp they go from 0 up
            ' to the last index. Lay is always the first layer visited and laystart the last.
            Dim lay As Integer = ListaLayerDaLavorare.Count - 1
            Dim laystart As Integer = 0
            Dim intainc As Integer = -1
            If _BottomUp = True Then
                lay = 0
                laystart = ListaLayerDaLavorare.Count - 1 : intainc = 1
            End If
            CodNestingToCut = CodNesting
            For LayerIdx = lay To laystart Step intainc

                LayerToCut = ListaLayerDaLavorare(LayerIdx)

                ' The layer start is also issued when every piece is empty, or when the active
                ' station's cut mode is "None (OutsideCut)" and this is the first layer visited or
                ' the pieces are not stacked.
                If EmptyLayer Or TuttiPassVuoti() Or (StazioneAttiva = Stazioni.LEFT And CutOnlyL = "None (OutsideCut)" And (LayerIdx = lay Or Not Stacked)) Or (StazioneAttiva = Stazioni.RIGHT And CutOnlyR = "None (OutsideCut)" And (LayerIdx = lay Or Not Stacked)) Then
                    InizioLavorazioneLayer(LayerToCut)
                End If


                ' Paired with SelettoriPompaEVuoto(True) after all cuts of this layer.
                SelettoriPompaEVuoto(False)

                TagliaEsterniProfilo(False, Nothing)

                EmptyLayer = False 'Specifica che non ci sono pass nel layer

                ' Any percentage other than 100 splits the material into a partial first pass and
                ' a full-depth second pass.
                If PercPrimoTaglio(MatCode(LayerToCut)) <> 100 Then
                    NumSteps = 2
                Else
                    NumSteps = 1
                End If

                For NumPrimiTagli As Integer = 1 To NumSteps
                    HFirstCut = 0
                    If NumPrimiTagli < NumSteps Then
                        ' HFirstCut is the material left uncut by the first pass. For example,
                        ' thickness 2.0 and 60 percent give 2.0 - 2.0*60/100 = 0.8. On the last
                        ' step it stays 0.
                        HFirstCut = SpessoreCartone(MatCode(LayerToCut)) - SpessoreCartone(MatCode(LayerToCut)) * PercPrimoTaglio(MatCode(LayerToCut)) / 100
                    End If

                    For ncutgrp = 0 To listacuttinggroup.Count - 1
                        CuttingGroupToCut = listacuttinggroup(ncutgrp)
                        For Each cutType In listaLavorazioni
                            TipoTaglioToCut = cutType
                            For PassIdx = 0 To ListaPassDaLavorare.Count - 1
                                PassToCut = ListaPassDaLavorare(PassIdx)
                                If ListaPassDaLavorare(PassIdx).CodNesting = CodNesting Then ' Controllo se il pass appartiene alla sessione di lavorazione che può avere più pass impilati (bridges?!) tutti con specifico CodNesting, dal piu alto al piu basso
                                    InizioLavorazionePass()
                                    Dim CutIndexUsed As List(Of Integer) = CutIndexUsatiPass(PassToCut)
                                    For i = 0 To CutIndexUsed.Count - 1
                                        CutIdxToCut = CutIndexUsed.Item(i)
                                        For Each tl In listaUtensili
                                            ToolToCut = tl
                                            ' On the second step of a two-step cut, a tool is
                                            ' skipped when it has IgnoreHeadDepthMessage set and
                                            ' no BladeAdjustMessage.
                                            If GetToolByCode(ToolToCut).BladeAdjustMessage Or Not GetToolByCode(ToolToCut).IgnoreHeadDepthMessage Or NumPrimiTagli = 1 Then
                                                'per determinare il coprilama non uso sharedclass.matcode ma determino il coprilama in base al tooltip selezionato, che prende il coprilama qui in base alla zona in cui vado a tagliare
                                                Dim Mdbc As MatDBCorrections = MDBCFinder(MatCode(LayerToCut), ToolCodeBase(tl), cutType, IIf(LayerFaceDown(LayerToCut, StazioneInesistente), "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(tl))
                                                Dim NumIterator As Integer = 1
                                                ' Repeated passes from the material corrections
                                                ' apply only when the layer is cut in a single step
                                                ' and the cycle is not both bottom-up and stacked.
                                                ' Otherwise each opening is cut once.
                                                If Mdbc.Steps > 1 And NumSteps = 1 And (Not _BottomUp Or Not Stacked) Then NumIterator = Mdbc.Steps
                                                For idx = 1 To NumIterator
                                                    StepToCut = idx

                                                    Dim SortedListapass As New List(Of Apertura)

                                                    SortedListapass = OrdinaApertureDaTagliare(ListaPassDaLavorare(PassIdx), LayerToCut, False, StazioneAttiva)
                                                    For AperturaIdx = 0 To SortedListapass.Count - 1
                                                        ' The clone receives BrakePerforating changes, while
                                                        ' the previous and next openings are taken directly
                                                        ' from the sorted list.
                                                        AperturaToCut = SortedListapass(AperturaIdx).Clone

                                                        If AperturaIdx < SortedListapass.Count - 1 Then
                                                            NextAperturaToCut = SortedListapass(AperturaIdx + 1)
                                                        Else
                                                            NextAperturaToCut = Nothing
                                                        End If

                                                        If AperturaIdx > 0 Then
                                                            PreviousAperturaToCut = SortedListapass(AperturaIdx - 1)
                                                        Else
                                                            PreviousAperturaToCut = Nothing
                                                        End If
                                                        ' An opening is cut only if tool, cutting group and
                                                        ' cut index match, where CutIndex 10000 matches any
                                                        ' index. LVG and TEXT openings are also taken during
                                                        ' the internal-cut pass. In the second step of a
                                                        ' two-step cut only external, internal, TEXT and
                                                        ' Grazing openings qualify.
                                                        If AperturaToCut.UtensileCode = tl And AperturaToCut.CuttingGroup = CuttingGroupToCut And (AperturaToCut.CutIndex = CutIdxToCut Or AperturaToCut.CutIndex = 10000) And (AperturaToCut.CutType = cutType Or (cutType = TypeOfCut.internalcut And (AperturaToCut.LVG Or AperturaToCut.TEXT))) And (NumSteps = 1 Or (NumSteps = 2 And (NumPrimiTagli = 1 Or NumPrimiTagli = 2 And (AperturaToCut.CutType = TypeOfCut.externalcut Or AperturaToCut.CutType = TypeOfCut.internalcut Or AperturaToCut.CutType = TypeOfCut.TEXT Or AperturaToCut.CutType = TypeOfCut.Grazing)))) Then
                                                            MessaggisticaTeste(CuttingCounter)
                                                            CuttingCounter += 1
                                                            ' Skipped in ServerMode. StepPerforating gives two
                                                            ' values that are converted from "mm" before being
                                                            ' applied to the opening.
                                                            If Utility.CanCut(GetToolByCode(AperturaToCut.UtensileCode), TypeOfCut.internalcut) And Not ServerMode Then
                                                                Dim first As Windows.Point = StepPerforating(MatCode(AperturaToCut.Layer), AperturaToCut.UtensileCode)
                                                                AperturaToCut.BrakePerforating(Utility.ConvertUM("mm", first.X), Utility.ConvertUM("mm", first.Y))
                                                            End If
                                                            For FiguraIdx = 0 To (CType(AperturaToCut.GeoDraw.Geometry, Media.PathGeometry)).Figures.Count - 1

                                                                FiguraToCut = (CType(AperturaToCut.GeoDraw.Geometry, Media.PathGeometry)).Figures.Item(FiguraIdx)
                                                                ' The last argument is True for every repetition
                                                                ' except the final one, where StepToCut equals
                                                                ' NumIterator.
                                                                PathLavorazione = GeneraPathLavorazione(AperturaToCut, FiguraToCut.Clone, Not (StepToCut = NumIterator))

                                                                InizioLavorazioneFigura()

                                                                LavorazioneFigura()
                                                                ' With a single opening repeated several times, the
                                                                ' figure end is issued only after the last
                                                                ' repetition. When the sorted list holds more than
                                                                ' one opening, it is issued every time.
                                                                If idx = NumIterator Or SortedListapass.Count > 1 Then 'Preso solo al termine dell'ultima esecuzione di AperturaToCut e se i tagli di tipo lvg e grazing sono eseguiti nella routine originale
                                                                    FineLavorazioneFigura()
                                                                End If
                                                                EmptyLayer = True 'Specifica che c 'è almeno un pass nel layer
                                                            Next
                                                        End If
                                                    Next


                                                    ' DaAlzareLama is read and cleared here. Extra tools
                                                    ' without tangential control use their own lift by
                                                    ' index, and other tools lift blade and head 1 or 2
                                                    ' according to UsoTesta2.
                                                    If DaAlzareLama Then
                                                        If Machine.ExtraNoTanToolcodes.Contains(ToolCodeBase(GetToolByCode(tl).ToolCode)) Then
                                                            AlzaLamaExtraTool(Machine.ExtraNoTanToolcodes.IndexOf(ToolCodeBase(GetToolByCode(tl).ToolCode)))
                                                        Else
                                                            If UsoTesta2(GetToolByCode(tl).ToolCode, Nothing) Then
                                                                AlzaLama(GetToolByCode(ToolToCut).Tempo_Attesa_Lama_Alta, 2)
                                                                AlzaTesta(2)
                                                            Else
                                                                AlzaLama(GetToolByCode(ToolToCut).Tempo_Attesa_Lama_Alta, 1)
                                                                AlzaTesta()
                                                            End If
                                                        End If
                                                        DaAlzareLama = False
                                                    End If

                                                    If Utility.CanCut(GetToolByCode(tl), TypeOfCut.AdjustPerforating) Then

                                                        AlzaTesta() 'Alza la testa perchè il ciclo di lavoro prevede un esecuzione tagli e poi un aggiustaggio profondità
                                                    End If

                                                    ' Extra tools also lift their own head after each
                                                    ' repetition, in addition to any blade lift above.
                                                    If Machine.ExtraNoTanToolcodes.Contains(ToolCodeBase(tl)) Then
                                                        AlzaTestaExtraTool(Machine.ExtraNoTanToolcodes.IndexOf(ToolCodeBase(ToolCodeBase(tl))))
                                                    End If

                                                Next

                                            End If
                                        Next
                                    Next

                                    ' Called once per piece of the current nesting level, after
                                    ' all its cut indices and tools, even when no opening matched.
                                    FineLavorazionePass()


                                    ' A piece with no elements still counts as content, so the
                                    ' layer end below is issued.
                                    If ListaPassDaLavorare.Item(PassIdx).PassElements.Count < 1 Then
                                        EmptyLayer = True 'Specifica che c 'è almeno un pass nel layer
                                    End If
                                End If

                                ' Runs for every piece index, including pieces skipped because of
                                ' a different CodNesting.
                                AttendiFineIstruzioni()


                            Next
                        Next
                    Next
                Next
                SelettoriPompaEVuoto(True)

                ' Unlike the start condition, the "None (OutsideCut)" case ends every layer
                ' regardless of stacking or position.
                If EmptyLayer Or TuttiPassVuoti() Or (StazioneAttiva = Stazioni.LEFT And CutOnlyL = "None (OutsideCut)") Or (StazioneAttiva = Stazioni.RIGHT And CutOnlyR = "None (OutsideCut)") Then
                    FineLavorazioneLayer(LayerToCut)
                End If

            Next
            ' After each nesting level, every configured head whose tool defines a switch-off
            ' command sends it. Tools with an empty command are skipped.
            For Each head As HeadConfig In LastHeadsConfig.HeadsConfiguration
                If Not GetToolByCode(head.ToolCode).ComandoSpegnimento = "" Then
                    OutCommand(GetToolByCode(head.ToolCode).ComandoSpegnimento, False)
                End If
            Next
            ' The whole left or right pass list is counted once, after the last nesting level, and
            ' the event reports the same amount that is added.
            If CodNesting = 0 Then
                If StazioneAttiva = Stazioni.LEFT Then
                    RaiseEvent AggiornaContaPezzi(Me, ListaPassLeft.Count)
                    ContaPezziSX += ListaPassLeft.Count
                Else
                    RaiseEvent AggiornaContaPezzi(Me, ListaPassRight.Count)
                    ContaPezziDX += ListaPassRight.Count
                End If
            End If

        Next

        ' Closes the M36 sent before the nesting loop, then shows the completion message.
        OutCommand("M37", False)
        MsgMonitor(MLingua(81, "lavorazione completata"), False)

    End Sub

End Class
