' Checks, without producing any machining output, that every cut planned for one station stays
' within the machine's axis travel and away from its clamps. It also collects the button clamps
' that some segment passes too close to. The station's passes and layers are copied into shared
' class state and ordered. The method then walks nesting levels, layers, depth passes, cutting
' groups, cut types, passes, cut indexes and tools, setting the shared "ToCut" fields that the
' generators read. Each layer gets an optional pre-profile outer-cut check, the opening checks and
' a final outer-cut check. A failing segment throws a CNCException; otherwise the clamp list is
' raised through GraficaBloccaggi.
Option Strict Off
Imports VStudioClass
Imports VStudioClass.Utility
Imports VStudioClass.EnumClass
Imports System.Math
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Partial Public Class Lavorazione

    ''' <summary>
    ''' Nothing is returned: the outcome is either a CNCException or the GraficaBloccaggi event. The
    ''' method writes class-level state (ListaPassDaLavorare, StazioneAttiva, LayerToCut,
    ''' CodNestingToCut, CuttingCounter, StepToCut, HFirstCut and the other ToCut fields), and after
    ''' it ends those fields hold the values of the last combination visited. Option Strict Off is
    ''' what lets the Object results of IIf go straight into Double variables and String arguments.
    ''' </summary>
    Public Sub ControlloLavorazione20(stazione As Stazioni)

        ' In APMode or ServerMode the method returns before any check and before the event, so no
        ' clamp list is published for that call.
        If VSettings.APMode Or ServerMode Then Exit Sub

        ' CuttingCounter is the key used to pick a HeadsConfigs entry from WorkingConfigurations
        ' whenever MachinePreset has no configuration for a tool. It restarts at zero so that the
        ' first counted pass looks up configuration code 0.
        CuttingCounter = 0

        ' Holds indexes into Machine.PosizioneBloccaggi for button clamps that some segment came
        ' closer to than its clearance threshold. Each index is stored once, in the order first
        ' found, and the list is passed to GraficaBloccaggi at the end. A clamp found too close is
        ' only recorded; it never aborts the check.
        Dim BloccaggiPerControlloLista As New List(Of Integer)

        ' These variables are shared by every block below. ListaTagliEsterni holds the current
        ' outer-cut segments. The three DBBloccaggi values are clearance thresholds recomputed for
        ' each segment. CorrecteOffsetBloccaggi holds the tool offset that is subtracted from, or
        ' added to, coordinates in the checks.
        Dim ListaTagliEsterni As List(Of LineGeometry)
        Dim DBBloccaggiTagliEsterni As Double
        Dim DBBloccaggiTagliEsterniLateral As Double
        Dim DBBloccaggiTagliEsterniLateralDX As Double
        Dim CorrecteOffsetBloccaggi As Point
        ' This is the extra margin added to some thresholds. It is assigned only in the outer-cut
        ' blocks: 5 in the pre-profile block, and 0 or 5 in the final block depending on the cut
        ' order. The opening checks therefore use whatever value an earlier outer-cut block left,
        ' or 0 if none has run yet.
        Dim CorreggiDBBloccaggi As Double
        ' Holds the head number of the tool cutting the current opening. A value of 2 shifts the
        ' lower axis edge by Machine.OffsetTesta2 in the opening checks.
        Dim CurToolStationX1 As Integer
        ' Holds the head number of the outer-cut tool. Its starting value of -1 never equals 2, so
        ' no head-2 shift is applied until a lookup succeeds.
        Dim FirstToolStationX1 As Integer = -1

        ' These are per-station copies of the cut order and of DistX and DistY, so the rest of the
        ' method reads the same way for either station. I20_ValStep counts depth passes and is
        ' always 1 or 2.
        Dim I20_CutOrder As Integer
        Dim I20_ValStep As Integer
        Dim I20_DistX As Double
        Dim I20_DistY As Double

        ' Any value other than Left, including Undefined, takes the Right branch. Both branches
        ' fill the same shared lists, so everything after this If works only on
        ' ListaPassDaLavorare and StazioneAttiva.
        If stazione = Stazioni.Left Then
            RiempiListaLayerDaLavorare(Stazioni.Left)

            ' The shared list is cleared before it is refilled, so passes left over from an
            ' earlier call, or from the other station, are not checked again.
            ListaPassDaLavorare.Clear()
            For Each pass In ListaPassLeft
                ListaPassDaLavorare.Add(pass)
            Next
            StazioneAttiva = Stazioni.Left
            IndividuaFirstToolEPositions()
            ' OutModeSelectedIndex is the left station's cut order. Orders 2 and 3 allow the
            ' pre-profile outer cut. Orders 0 and 4 remove the extra clamp margin in the final
            ' outer cut.
            I20_CutOrder = OutModeSelectedIndex
            I20_DistX = DistX
            I20_DistY = DistY

        Else
            ' The right station takes its cut order from OutMode1SelectedIndex and its distances
            ' from DistX1 and DistY1, instead of the left-station fields.
            RiempiListaLayerDaLavorare(Stazioni.Right)

            ListaPassDaLavorare.Clear()
            For Each pass In ListaPassRight
                ListaPassDaLavorare.Add(pass)
            Next
            StazioneAttiva = Stazioni.Right
            IndividuaFirstToolEPositions()
            I20_CutOrder = OutMode1SelectedIndex
            I20_DistX = DistX1
            I20_DistY = DistY1
        End If

        ' Passes are sorted by the straight-line distance of their Origin from the station zero.
        ' For a real right station that zero is at X = Machine.X_ZeroPezzoDX; otherwise it is at X
        ' = 0. Example: origins (100, 0) and (30, 40) give distances 100 and 50, so (30, 40) sorts
        ' first. VB evaluates Not before And, so this branch needs Right together with
        ' Virtual2Stations off.
        If StazioneAttiva = Stazioni.Right And Not VSettings.Virtual2Stations Then
            ListaPassDaLavorare.Sort(Function(ui1, ui2) (Math.Sqrt((ui1.Origin.X - Machine.X_ZeroPezzoDX) ^ 2 + (ui1.Origin.Y) ^ 2)).CompareTo(Math.Sqrt((ui2.Origin.X - Machine.X_ZeroPezzoDX) ^ 2 + (ui2.Origin.Y) ^ 2)))
        Else
            ' With Virtual2Stations on, the right station is measured from X = 0, the same as the
            ' left station.
            ListaPassDaLavorare.Sort(Function(ui1, ui2) (Math.Sqrt((ui1.Origin.X) ^ 2 + (ui1.Origin.Y) ^ 2)).CompareTo(Math.Sqrt((ui2.Origin.X) ^ 2 + (ui2.Origin.Y) ^ 2)))
        End If

        ' Reversing puts the farthest pass first. OrdinaPassDaTagliare then receives that list
        ' together with the active station, and the loops below walk ListaPassDaLavorare in
        ' whatever order it holds afterwards.
        ListaPassDaLavorare.Reverse()
        OrdinaPassDaTagliare(ListaPassDaLavorare, StazioneAttiva)

        ' The tools, cut types and cutting groups returned here drive the nested loops below, and
        ' an opening is checked once for each combination it matches. The New List objects created
        ' on these lines are replaced straight away by the returned lists.
        Dim I20_ToolUsed As New List(Of String)
        I20_ToolUsed = UtensiliUsati()

        Dim I20_CutType As New List(Of TypeOfCut)
        I20_CutType = LavorazioniUsate()

        ' The groups are sorted with String.CompareTo, which compares by culture. For example
        ' "G10" sorts before "G2", and that order fixes the sequence in which groups are checked
        ' and counted.
        Dim I20_CGUsed As List(Of String) = CuttingGroupUsati()
        I20_CGUsed.Sort(Function(s1, s2) s1.CompareTo(s2))

        ' Nesting levels run from the highest down to 0, so level 0 is handled last. The
        ' pre-profile outer cut only runs at level 0.
        For NumNesting As Integer = MaxNesting() To 0 Step -1

            ' Layers are visited top-down by default, from the last index to index 0, and
            ' bottom-up when _BottomUp is set. The stacked-layer tests below depend on which layer
            ' is visited first and which last. With an empty layer list neither direction runs
            ' even one iteration.
            Dim StartLayer As Integer = ListaLayerDaLavorare.Count - 1
            Dim EndLayer As Integer = 0
            Dim StepIter As Integer = -1

            If _BottomUp Then
                StartLayer = 0
                EndLayer = ListaLayerDaLavorare.Count - 1
                StepIter = 1
            End If

            ' CodNestingToCut is shared state. The outer-cut routines called below receive it, and
            ' the pre-profile test reads it.
            CodNestingToCut = NumNesting

            For IdxLayer As Integer = StartLayer To EndLayer Step StepIter

                ' LayerToCut is set before any of the three blocks runs. Its material code
                ' supplies board thickness, first-cut percentage and corrections for this layer.
                LayerToCut = ListaLayerDaLavorare(IdxLayer)

                'TAGLIO TAGLIO TAGLIO TAGLIO TAGLIO ESTERIORE PER I20
                If TagliaEsterna(stazione) And (Not Stacked() Or (LayerToCut = ListaLayerDaLavorare(0) And _BottomUp) Or (LayerToCut = ListaLayerDaLavorare(ListaLayerDaLavorare.Count - 1) And Not _BottomUp)) And (CodNestingToCut = 0 And (I20_CutOrder = 2 Or I20_CutOrder = 3) And GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).CuttingAngle = 90 And VSettings.PrimaProfiloLMode) Then

                    ' This block is reached only for a pre-profile outer cut. All of these must
                    ' hold: outer cutting is on for the station, nesting level is 0, cut order is
                    ' 2 or 3, the outer tool's cutting angle is 90 and PrimaProfiloLMode is on.
                    ' With stacked layers, only the first layer visited qualifies. The "P"
                    ' argument selects this profile. The final outer-cut block passes "I" under
                    ' exactly these same settings.
                    ListaTagliEsterni = DeterminaTagliEsterniTipoK2(CodNestingToCut, stazione, I20_CutOrder, I20_DistX, I20_DistY, "P")



                    ' An empty list skips the whole block, including the counting loops, so
                    ' CuttingCounter does not advance for this cut.
                    If ListaTagliEsterni.Count > 0 Then

                        Dim I20_ValNestingStep As Integer

                        ' Two depth passes are used only when the first pass cuts less than 100%
                        ' of the board and the layers are not stacked. Stacked layers always get
                        ' one pass here.
                        If PercPrimoTaglio(MatCode(LayerToCut)) <> 100 And Not Stacked Then
                            I20_ValStep = 2
                        Else
                            I20_ValStep = 1
                        End If

                        ' Extra depth steps come from the material correction record for the outer
                        ' tool, the layer face and the tool's accessory. They apply only to a
                        ' single, unstacked pass, and a Steps value of 0 or 1 keeps one step.
                        I20_ValNestingStep = 1

                        If Not Stacked() And I20_ValStep = 1 Then
                            Dim M_DBC As MatDBCorrections = MDBCFinder(MatCode(LayerToCut), ToolCodeBase(TestaPerEsterna(Stazioni.Undefined)), TypeOfCut.Undefined, IIf(LayerFaceDown(LayerToCut, Stazioni.Undefined), "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(TestaPerEsterna(Stazioni.Undefined)))

                            If M_DBC.Steps > 1 Then
                                I20_ValNestingStep = M_DBC.Steps
                            End If
                        End If

                        Dim CurToolConf As HeadConfig
                        ' CurTool is not read again in this block; every lookup below calls
                        ' GetToolByCode again.
                        Dim CurTool As Tools = GetToolByCode(TestaPerEsterna(Stazioni.Undefined))
                        Dim CurHeadsConf As HeadsConfig

                        ' These loops check no geometry. They advance CuttingCounter once per
                        ' depth pass and step, and they resolve FirstToolStationX1 for the head-2
                        ' shift. Example: two depth passes with one step each add 2 to the
                        ' counter, so the first opening after this block looks up configuration
                        ' code 2.
                        For Islip As Integer = 1 To I20_ValStep
                            HFirstCut = 0
                            If Islip < I20_ValStep Then
                                ' HFirstCut is the depth left uncut after a partial first pass,
                                ' and it is 0 on the last pass. Example: a board 5 thick with
                                ' PercPrimoTaglio 60 gives 5 - 5 × 60 / 100 = 2.
                                HFirstCut = SpessoreCartone(MatCode(LayerToCut)) - SpessoreCartone(MatCode(LayerToCut)) * PercPrimoTaglio(MatCode(LayerToCut)) / 100
                            End If

                            For StepIt As Integer = 1 To I20_ValNestingStep
                                StepToCut = StepIt

                                ' A fixed preset for the outer tool takes priority. Only when
                                ' there is none is the head read from the working configuration
                                ' whose code equals the current counter. If neither lookup finds
                                ' anything, FirstToolStationX1 keeps its previous value.
                                CurToolConf = MachinePreset.ConfigurazioneTool(TestaPerEsterna(Stazioni.Undefined))
                                If CurToolConf IsNot Nothing Then
                                    FirstToolStationX1 = CurToolConf.HeadNumber
                                Else
                                    CurHeadsConf = WorkingConfigurations.Find(Function(p) p.HeadsConfigCode = CuttingCounter)
                                    If CurHeadsConf IsNot Nothing Then FirstToolStationX1 = CurHeadsConf.ConfigurazioneTool(TestaPerEsterna(Stazioni.Undefined)).HeadNumber
                                End If
                                CuttingCounter += 1

                            Next

                        Next


                        ' This margin is added to the lateral thresholds in the button checks
                        ' below. It also stays in force for the opening checks of this layer and
                        ' later layers until another outer-cut block changes it.
                        CorreggiDBBloccaggi = 5

                        ' Segment coordinates are replaced in place with their ConvertToMm values.
                        ' Every comparison below, against clamp positions, machine dimensions and
                        ' zero lines, uses the converted coordinates.
                        For Each cut As LineGeometry In ListaTagliEsterni
                            cut.StartPoint = New Point(ConvertToMm(cut.StartPoint.X), ConvertToMm(cut.StartPoint.Y))
                            cut.EndPoint = New Point(ConvertToMm(cut.EndPoint.X), ConvertToMm(cut.EndPoint.Y))
                        Next
                        ' Button clamps are checked only while bar clamps are off; with bar clamps
                        ' on, the classic edge-distance branch runs instead. ToUpper makes the
                        ' type comparison case-insensitive. If the type is neither BOTTONI nor
                        ' CLASSICI and bar clamps are off, no clamp or travel check runs for these
                        ' segments.
                        If Machine.TipoBloccaggi.ToUpper = "BOTTONI" And Not BarClampsON Then


                            For i = 0 To ListaTagliEsterni.Count - 1

                                ' Each segment uses the outer tool's own offset. A two-blade tool
                                ' switches to its second blade's offset for segments pointing at
                                ' 0° or 360°.
                                CorrecteOffsetBloccaggi = New Point(GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetX, GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetY)

                                If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 0 Or Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 360 Then
                                    If GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).Bilama Then
                                        CorrecteOffsetBloccaggi = New Point(GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetX_Blade2, GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetY_Blade2)
                                    End If
                                    ' The three thresholds depend on the exact segment direction,
                                    ' and only the four axis directions assign them. At 0°, with
                                    ' BorderDistancesCW 10, DistanzaBattutaCW 3,
                                    ' BorderDistancesCCW 8, DistanzaBattutaCCW 2 and a margin of
                                    ' 5, LatoDX gets 13 while Centrale and LatoSX each get 15.
                                    ' Tool border distances are read for the station passed in,
                                    ' while the offsets above use Stazioni.Undefined.
                                    DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                    DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                    DBBloccaggiTagliEsterniLateralDX = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                End If

                                ' A 180° segment uses the CCW values for all three thresholds, and
                                ' adds the margin to the Centrale and LatoSX thresholds.
                                If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 180 Then
                                    DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                    DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                    DBBloccaggiTagliEsterniLateralDX = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                End If

                                ' A 270° segment puts the margin on the LatoDX threshold, gives
                                ' Centrale the CW values and gives LatoSX the plain CCW values.
                                If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 270 Then
                                    DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                    DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                    DBBloccaggiTagliEsterniLateralDX = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW

                                End If

                                ' A 90° segment mirrors 270°: LatoDX gets CCW values plus the
                                ' margin, Centrale gets plain CCW values and LatoSX gets CW
                                ' values.
                                If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 90 Then
                                    DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                    DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                    DBBloccaggiTagliEsterniLateralDX = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                End If

                                ' Each clamp is tested against the threshold of its position
                                ' class. Centrale uses DBBloccaggiTagliEsterniLateral, LatoDX uses
                                ' DBBloccaggiTagliEsterni and LatoSX uses
                                ' DBBloccaggiTagliEsterniLateralDX. A clamp whose position matches
                                ' none of the three is never recorded.
                                For j = 0 To Machine.PosizioneBloccaggi.Count - 1
                                    If PosizioneBottone(Machine.PosizioneBloccaggi(j)) = PosizioneBottoni.Centrale Then
                                        ' The distance is rounded to one decimal through Format
                                        ' and back through CDbl, and both use the current culture.
                                        ' Example: 12.34 becomes 12.3, which is not below a
                                        ' threshold of 12.3, so that clamp is not added.
                                        If CDbl(Format(FindDistanceToSegment(Machine.PosizioneBloccaggi(j), ListaTagliEsterni.Item(i).StartPoint, ListaTagliEsterni.Item(i).EndPoint, New Point(0, 0), 13, 13), "0.0")) < DBBloccaggiTagliEsterniLateral Then
                                            If Not BloccaggiPerControlloLista.Contains(j) Then
                                                BloccaggiPerControlloLista.Add(j)
                                            End If
                                        End If
                                    End If

                                    If PosizioneBottone(Machine.PosizioneBloccaggi(j)) = PosizioneBottoni.LatoDX Then
                                        If CDbl(Format(FindDistanceToSegment(Machine.PosizioneBloccaggi(j), ListaTagliEsterni.Item(i).StartPoint, ListaTagliEsterni.Item(i).EndPoint, New Point(0, 0), 13, 13), "0.0")) < DBBloccaggiTagliEsterni Then
                                            If Not BloccaggiPerControlloLista.Contains(j) Then
                                                BloccaggiPerControlloLista.Add(j)
                                            End If
                                        End If
                                    End If

                                    If PosizioneBottone(Machine.PosizioneBloccaggi(j)) = PosizioneBottoni.LatoSX Then
                                        If CDbl(Format(FindDistanceToSegment(Machine.PosizioneBloccaggi(j), ListaTagliEsterni.Item(i).StartPoint, ListaTagliEsterni.Item(i).EndPoint, New Point(0, 0), 13, 13), "0.0")) < DBBloccaggiTagliEsterniLateralDX Then
                                            If Not BloccaggiPerControlloLista.Contains(j) Then
                                                BloccaggiPerControlloLista.Add(j)
                                            End If
                                        End If
                                    End If
                                Next


                                'Bordo Assi
                                Dim BordoAssiX As Double = IIf(Machine.ZeroPezzo.X < 0, -1, -Machine.ZeroPezzo.X + 1)
                                Dim BordoAssiY As Double = IIf(Machine.ZeroPezzo.Y < 0, -1, -Machine.ZeroPezzo.Y + 1)

                                ' The lower travel edge is -1 when the part zero is negative, and
                                ' otherwise 1 minus the zero coordinate. For example ZeroPezzo.X =
                                ' 20 gives -19, while ZeroPezzo.X = -5 gives -1. Head 2 then moves
                                ' the edge by OffsetTesta2, and the tool offset is subtracted
                                ' next.
                                If FirstToolStationX1 = 2 Then
                                    BordoAssiX -= Machine.OffsetTesta2.X
                                    BordoAssiY -= Machine.OffsetTesta2.Y
                                End If

                                BordoAssiX -= CorrecteOffsetBloccaggi.X
                                BordoAssiY -= CorrecteOffsetBloccaggi.Y

                                ' DBBloccaggiPerControllo is the lowest X and Y a segment
                                ' coordinate may have; any point below it throws with a "-" sign.
                                Dim DBBloccaggiPerControllo As New Point(BordoAssiX, BordoAssiY)

                                'Controllo Deflessioni
                                If ListaTagliEsterni(i).EndPoint.Y + CorrecteOffsetBloccaggi.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Or ListaTagliEsterni(i).StartPoint.Y + CorrecteOffsetBloccaggi.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Then
                                    ' The upper Y check adds the tool offset and compares against
                                    ' Height plus ExtraCorsaSuperiore. Example: height 2000, extra
                                    ' travel 50 and offset 30 put a point at Y 2025 at 2055, which
                                    ' throws -10004 "+". Any throw ends the whole method, so
                                    ' GraficaBloccaggi is not raised.
                                    Throw New CNCException(-10004, "+ , (EC," & TestaPerEsterna(Stazioni.Undefined) & ")", "")
                                End If

                                ' The lower Y check compares the raw coordinates with the edge,
                                ' since the edge already has the tool offset subtracted.
                                If ListaTagliEsterni(i).EndPoint.Y < DBBloccaggiPerControllo.Y Or ListaTagliEsterni(i).StartPoint.Y < DBBloccaggiPerControllo.Y Then
                                    Throw New CNCException(-10004, "- , (EC," & TestaPerEsterna(Stazioni.Undefined) & ")", "")
                                End If


                                ' X is checked the same way, against Width plus ExtraCorsaDestra,
                                ' and throws code -10005.
                                If ListaTagliEsterni(i).EndPoint.X + CorrecteOffsetBloccaggi.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Or ListaTagliEsterni(i).StartPoint.X + CorrecteOffsetBloccaggi.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Then
                                    Throw New CNCException(-10005, "+ , (EC," & TestaPerEsterna(Stazioni.Undefined) & ")", "")
                                End If

                                If ListaTagliEsterni(i).EndPoint.X < DBBloccaggiPerControllo.X Or ListaTagliEsterni(i).StartPoint.X < DBBloccaggiPerControllo.X Then
                                    Throw New CNCException(-10005, "- , (EC," & TestaPerEsterna(Stazioni.Undefined) & ")", "")
                                End If
                            Next
                        ElseIf Machine.TipoBloccaggi.ToUpper = "CLASSICI" Or BarClampsON Then
                            ' Instead of testing individual clamp positions, this branch checks
                            ' each endpoint's rounded distance from three lines. Y = 0 throws
                            ' -10001 and X = 0 throws -10002. On two-station machines, X =
                            ' Machine.X_ZeroPezzoDX also applies and throws -10003. Every test
                            ' here throws rather than records a clamp.
                            For i = 0 To ListaTagliEsterni.Count - 1

                                CorrecteOffsetBloccaggi = New Point(GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetX, GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetY)

                                ' The second-blade offset applies at 0° and 360°. It affects only
                                ' the travel checks at the end of this loop, because the
                                ' edge-distance tests use the raw converted points.
                                If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 0 Or Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 360 Then
                                    If GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).Bilama Then
                                        CorrecteOffsetBloccaggi = New Point(GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetX_Blade2, GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetY_Blade2)
                                    End If
                                End If

                                ' For the Y = 0 test, directions 90 to 270 inclusive use the CW
                                ' values and all other directions use CCW.
                                If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) >= 90 And Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) <= 270 Then
                                    DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                Else
                                    DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                End If

                                ' The distance to (X, 0) is simply |Y|, rounded to one decimal.
                                ' For example Y = 12.96 rounds to 13.0 and passes a threshold of
                                ' 13.
                                If CDbl(Format(Distanza(ListaTagliEsterni(i).StartPoint, New Point(ListaTagliEsterni(i).StartPoint.X, 0)), "0.0")) < DBBloccaggiTagliEsterni Then
                                    Throw New CNCException(-10001, "", "")
                                End If

                                If CDbl(Format(Distanza(ListaTagliEsterni(i).EndPoint, New Point(ListaTagliEsterni(i).EndPoint.X, 0)), "0.0")) < DBBloccaggiTagliEsterni Then
                                    Throw New CNCException(-10001, "", "")
                                End If

                                ' VB evaluates And before Or, so this condition reads (at least
                                ' 180 and at most 360) or exactly 0. Any direction strictly
                                ' between 0 and 180 takes the CCW values for the X = 0 test.
                                If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) >= 180 And Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) <= 360 Or Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 0 Then
                                    DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                Else
                                    DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                End If

                                If CDbl(Format(Distanza(ListaTagliEsterni(i).StartPoint, New Point(0, ListaTagliEsterni(i).StartPoint.Y)), "0.0")) < DBBloccaggiTagliEsterni Then
                                    Throw New CNCException(-10002, "", "")
                                End If

                                If CDbl(Format(Distanza(ListaTagliEsterni(i).EndPoint, New Point(0, ListaTagliEsterni(i).EndPoint.Y)), "0.0")) < DBBloccaggiTagliEsterni Then
                                    Throw New CNCException(-10002, "", "")
                                End If

                                ' The right-station zero line is tested only when the machine has
                                ' two stations. Directions from 0 to 180 inclusive use the CW
                                ' values.
                                If Machine.Stations = 2 Then
                                    If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) >= 0 And Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) <= 180 Then
                                        DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                    Else
                                        DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                    End If

                                    ' The distance to (X_ZeroPezzoDX, Y) is |X − X_ZeroPezzoDX|,
                                    ' rounded to one decimal like the other edge tests.
                                    If CDbl(Format(Distanza(ListaTagliEsterni(i).StartPoint, New Point(Machine.X_ZeroPezzoDX, ListaTagliEsterni(i).StartPoint.Y)), "0.0")) < DBBloccaggiTagliEsterniLateral Then
                                        Throw New CNCException(-10003, "", "")
                                    End If

                                    If CDbl(Format(Distanza(ListaTagliEsterni(i).EndPoint, New Point(Machine.X_ZeroPezzoDX, ListaTagliEsterni(i).EndPoint.Y)), "0.0")) < DBBloccaggiTagliEsterniLateral Then
                                        Throw New CNCException(-10003, "", "")
                                    End If
                                End If


                                'Bordo Assi
                                Dim BordoAssiX As Double = IIf(Machine.ZeroPezzo.X < 0, -1, -Machine.ZeroPezzo.X + 1)
                                Dim BordoAssiY As Double = IIf(Machine.ZeroPezzo.Y < 0, -1, -Machine.ZeroPezzo.Y + 1)

                                ' After the edge-distance tests come the same axis-edge and travel
                                ' checks as in the button branch, with the edge rebuilt for each
                                ' segment.
                                If FirstToolStationX1 = 2 Then
                                    BordoAssiX -= Machine.OffsetTesta2.X
                                    BordoAssiY -= Machine.OffsetTesta2.Y
                                End If

                                BordoAssiX -= CorrecteOffsetBloccaggi.X
                                BordoAssiY -= CorrecteOffsetBloccaggi.Y

                                Dim DBBloccaggiPerControllo As New Point(BordoAssiX, BordoAssiY)

                                'Controllo Deflessioni
                                If ListaTagliEsterni(i).EndPoint.Y + CorrecteOffsetBloccaggi.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Or ListaTagliEsterni(i).StartPoint.Y + CorrecteOffsetBloccaggi.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Then
                                    Throw New CNCException(-10004, "+ , (EC," & TestaPerEsterna(Stazioni.Undefined) & ")", "")
                                End If

                                If ListaTagliEsterni(i).EndPoint.Y < DBBloccaggiPerControllo.Y Or ListaTagliEsterni(i).StartPoint.Y < DBBloccaggiPerControllo.Y Then
                                    Throw New CNCException(-10004, "- , (EC," & TestaPerEsterna(Stazioni.Undefined) & ")", "")
                                End If

                                If ListaTagliEsterni(i).EndPoint.X + CorrecteOffsetBloccaggi.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Or ListaTagliEsterni(i).StartPoint.X + CorrecteOffsetBloccaggi.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Then
                                    Throw New CNCException(-10005, "+ , (EC," & TestaPerEsterna(Stazioni.Undefined) & ")", "")
                                End If

                                If ListaTagliEsterni(i).EndPoint.X < DBBloccaggiPerControllo.X Or ListaTagliEsterni(i).StartPoint.X < DBBloccaggiPerControllo.X Then
                                    Throw New CNCException(-10005, "- , (EC," & TestaPerEsterna(Stazioni.Undefined) & ")", "")
                                End If
                            Next
                        End If

                    End If
                End If

                '____________________________________________________________

                If PercPrimoTaglio(MatCode(LayerToCut)) <> 100 Then
                    ' For openings, two depth passes are used whenever the first-pass percentage
                    ' is not 100, including stacked layers. This differs from the outer-cut
                    ' blocks.
                    I20_ValStep = 2
                Else
                    I20_ValStep = 1
                End If

                ' The loop order fixes the order in which CuttingCounter advances: depth pass,
                ' cutting group, cut type, pass, cut index, tool, depth step, then opening.
                ' Changing that order changes which working configuration each opening is matched
                ' with.
                For Islip As Integer = 1 To I20_ValStep
                    HFirstCut = 0
                    If Islip < I20_ValStep Then
                        ' The first of two passes leaves HFirstCut uncut and the last pass leaves
                        ' nothing. The value is shared state at the moment the opening generators
                        ' run.
                        HFirstCut = SpessoreCartone(MatCode(LayerToCut)) - SpessoreCartone(MatCode(LayerToCut)) * PercPrimoTaglio(MatCode(LayerToCut)) / 100
                    End If

                    For Requ As Integer = 0 To I20_CGUsed.Count - 1
                        ' Each loop level writes its own shared ToCut field before going deeper,
                        ' so the generators called inside see the current group, cut type, pass,
                        ' cut index and tool.
                        CuttingGroupToCut = I20_CGUsed(Requ)

                        For Each TipoTaglio As TypeOfCut In I20_CutType

                            TipoTaglioToCut = TipoTaglio
                            For IndexPass As Integer = 0 To ListaPassDaLavorare.Count - 1

                                PassToCut = ListaPassDaLavorare(IndexPass)
                                ' Only passes belonging to the nesting level being processed are
                                ' checked, so across the nesting loop each pass is handled once
                                ' per layer.
                                If ListaPassDaLavorare(IndexPass).CodNesting = NumNesting Then
                                    ' The opening filter below also accepts CutIndex 10000 under
                                    ' every index listed here, so such an opening is checked once
                                    ' per index of its pass.
                                    Dim IdxInt As List(Of Integer) = CutIndexUsatiPass(PassToCut)

                                    For CutIdx As Integer = 0 To IdxInt.Count - 1
                                        CutIdxToCut = IdxInt(CutIdx)

                                        For Each Rot As String In I20_ToolUsed
                                            ' ToolToCut is set before the tool test so that the
                                            ' exception messages below name the tool.
                                            ToolToCut = Rot


                                            ' On the second depth pass, a tool is skipped when it
                                            ' ignores head-depth messages and has no blade-adjust
                                            ' message; on the first pass every tool is checked.
                                            ' VB's Or evaluates all three terms every time.
                                            If GetToolByCode(ToolToCut).BladeAdjustMessage Or Not GetToolByCode(ToolToCut).IgnoreHeadDepthMessage Or Islip = 1 Then


                                                ' Depth steps come from the material corrections for
                                                ' this tool, cut type, face and accessory. They
                                                ' apply only with one depth pass, and not when
                                                ' layers are both stacked and processed bottom-up.
                                                Dim M_DBC As MatDBCorrections = MDBCFinder(MatCode(LayerToCut), ToolCodeBase(Rot), TipoTaglio, IIf(LayerFaceDown(LayerToCut, Stazioni.Undefined), "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(Rot))
                                                Dim I20_ValNestingStep As Integer = 1

                                                If M_DBC.Steps > 1 And I20_ValStep = 1 And (Not _BottomUp Or Not Stacked()) Then
                                                    I20_ValNestingStep = M_DBC.Steps
                                                End If


                                                For A As Integer = 1 To I20_ValNestingStep
                                                    ' StepToCut is shared and tells the generators which
                                                    ' step of I20_ValNestingStep is being prepared.
                                                    StepToCut = A

                                                    Dim ListaApPerCUT As New List(Of Apertura)
                                                    ' The openings for this pass and layer are generated
                                                    ' again in cutting order for every step, tool and
                                                    ' combination, and each one is cloned into
                                                    ' AperturaToCut before it is tested.
                                                    ListaApPerCUT = OrdinaApertureDaTagliare(ListaPassDaLavorare(IndexPass), LayerToCut, False, StazioneAttiva)

                                                    For Key As Integer = 0 To ListaApPerCUT.Count - 1
                                                        AperturaToCut = ListaApPerCUT(Key).Clone


                                                        ' An opening is checked when it uses this tool and
                                                        ' cutting group, carries this cut index or the
                                                        ' wildcard 10000, and has this cut type. Under the
                                                        ' Undefined type, openings flagged LVG or TEXT also
                                                        ' match. On a second depth pass only PDV, Undefined,
                                                        ' Slot and Ridge openings are checked again. For
                                                        ' example, a VCut opening is checked on the first
                                                        ' pass only.
                                                        If (AperturaToCut.UtensileCode = Rot And AperturaToCut.CuttingGroup = CuttingGroupToCut And (AperturaToCut.CutIndex = CutIdxToCut Or AperturaToCut.CutIndex = 10000) And (AperturaToCut.CutType = TipoTaglio Or (TipoTaglio = TypeOfCut.Undefined And (AperturaToCut.LVG Or AperturaToCut.TEXT))) And (I20_ValStep = 1 Or (I20_ValStep = 2 And (Islip = 1 Or (Islip = 2 And (AperturaToCut.CutType = TypeOfCut.PDV Or AperturaToCut.CutType = TypeOfCut.Undefined Or AperturaToCut.CutType = TypeOfCut.Slot Or AperturaToCut.CutType = TypeOfCut.Ridge)))))) Then


                                                            Dim CurToolConf1 As HeadConfig
                                                            Dim CurHeadsConf1 As HeadsConfig

                                                            ' Head resolution works as for the outer cut.
                                                            ' CuttingCounter advances once per matching opening
                                                            ' whether or not a head was found, and a miss leaves
                                                            ' CurToolStationX1 from the previous opening.
                                                            CurToolConf1 = MachinePreset.ConfigurazioneTool(AperturaToCut.UtensileCode)
                                                            If CurToolConf1 IsNot Nothing Then
                                                                CurToolStationX1 = CurToolConf1.HeadNumber
                                                            Else
                                                                CurHeadsConf1 = WorkingConfigurations.Find(Function(p) p.HeadsConfigCode = CuttingCounter)
                                                                If CurHeadsConf1 IsNot Nothing Then CurToolStationX1 = CurHeadsConf1.ConfigurazioneTool(AperturaToCut.UtensileCode).HeadNumber
                                                            End If
                                                            CuttingCounter += 1

                                                            ' Each figure of the opening's geometry is expanded
                                                            ' into machine segments and checked on its own.
                                                            ' CType throws InvalidCastException if
                                                            ' GeoDraw.Geometry is not a PathGeometry.
                                                            For i20_Rif As Integer = 0 To CType(AperturaToCut.GeoDraw.Geometry, PathGeometry).Figures.Count - 1
                                                                FiguraToCut = CType(AperturaToCut.GeoDraw.Geometry, PathGeometry).Figures(i20_Rif)

                                                                ' The figure is cloned before it is passed in. The
                                                                ' third argument is True on every depth step except
                                                                ' the last one.
                                                                PathLavorazione = GeneraPathLavorazione(AperturaToCut, FiguraToCut.Clone, StepToCut <> I20_ValNestingStep)

                                                                ' This is the button branch for openings. Unlike the
                                                                ' outer cut, its thresholds come from direction
                                                                ' ranges, so every direction assigns all three.
                                                                ' Clamp distances use endpoints passed through
                                                                ' pointSubtract with the offset, and they are not
                                                                ' rounded.
                                                                If Machine.TipoBloccaggi.ToUpper = "BOTTONI" And Not BarClampsON Then
                                                                    For i1 As Integer = 0 To PathLavorazione.Count - 1

                                                                        CorrecteOffsetBloccaggi = New Point(GetToolByCode(AperturaToCut.UtensileCode).OffsetX, GetToolByCode(AperturaToCut.UtensileCode).OffsetY)

                                                                        ' The second-blade offset is used at 0° or 360° for
                                                                        ' the clamp distances, but the travel check below
                                                                        ' switches to the second blade only at exactly 0°.
                                                                        If Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 0 Or Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 360 Then
                                                                            If GetToolByCode(AperturaToCut.UtensileCode).Bilama Then
                                                                                CorrecteOffsetBloccaggi = New Point(GetToolByCode(AperturaToCut.UtensileCode).OffsetX_Blade2, GetToolByCode(AperturaToCut.UtensileCode).OffsetY_Blade2)
                                                                            End If
                                                                        End If

                                                                        ' LatoDX uses CW values for 90 to 270 inclusive.
                                                                        ' Centrale uses them for 180 to 360 or exactly 0,
                                                                        ' and LatoSX uses them for 0 to 180. Everything else
                                                                        ' takes CCW values. Example at 45°: LatoDX gets CCW,
                                                                        ' Centrale gets CCW and LatoSX gets CW.
                                                                        If Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) >= 90 And Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) <= 270 Then
                                                                            DBBloccaggiTagliEsterni = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCW + Machine.DistanzaBattutaCW
                                                                        Else
                                                                            DBBloccaggiTagliEsterni = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                                                        End If

                                                                        If Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) >= 180 And Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) <= 360 Or Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 0 Then
                                                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCW + Machine.DistanzaBattutaCW
                                                                        Else
                                                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                                                        End If

                                                                        If Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) >= 0 And Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) <= 180 Then
                                                                            DBBloccaggiTagliEsterniLateralDX = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCW + Machine.DistanzaBattutaCW
                                                                        Else
                                                                            DBBloccaggiTagliEsterniLateralDX = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                                                        End If

                                                                        ' The margin is added only to segments lying on a
                                                                        ' zero line. A vertical segment touching Y = 0
                                                                        ' raises the LatoDX threshold, and a horizontal one
                                                                        ' touching X = 0 raises both lateral thresholds. The
                                                                        ' coordinates are compared for exact equality, so a
                                                                        ' value like 0.0001 does not count.
                                                                        If (Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 90 Or Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 270) And (PathLavorazione(i1).StartPoint.Y = 0 Or PathLavorazione(i1).EndPoint.Y = 0) Then
                                                                            DBBloccaggiTagliEsterni += CorreggiDBBloccaggi
                                                                        End If

                                                                        If (Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 0 Or Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 180 Or Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 360) And (PathLavorazione(i1).StartPoint.X = 0 Or PathLavorazione(i1).EndPoint.X = 0) Then
                                                                            DBBloccaggiTagliEsterniLateral += CorreggiDBBloccaggi
                                                                            DBBloccaggiTagliEsterniLateralDX += CorreggiDBBloccaggi
                                                                        End If

                                                                        ' This uses the same three-way clamp classification
                                                                        ' as the outer cuts, with each class tested against
                                                                        ' its own threshold.
                                                                        For j = 0 To Machine.PosizioneBloccaggi.Count - 1
                                                                            If PosizioneBottone(Machine.PosizioneBloccaggi(j)) = PosizioneBottoni.Centrale Then
                                                                                If FindDistanceToSegment(Machine.PosizioneBloccaggi(j), VStudioClass.Utility.pointSubtract(PathLavorazione(i1).StartPoint, CorrecteOffsetBloccaggi), VStudioClass.Utility.pointSubtract(PathLavorazione(i1).EndPoint, CorrecteOffsetBloccaggi), New Point(0, 0), 13, 13) < DBBloccaggiTagliEsterniLateral Then
                                                                                    If Not BloccaggiPerControlloLista.Contains(j) Then
                                                                                        BloccaggiPerControlloLista.Add(j)
                                                                                    End If
                                                                                End If
                                                                            End If

                                                                            If PosizioneBottone(Machine.PosizioneBloccaggi(j)) = PosizioneBottoni.LatoDX Then
                                                                                If FindDistanceToSegment(Machine.PosizioneBloccaggi(j), VStudioClass.Utility.pointSubtract(PathLavorazione(i1).StartPoint, CorrecteOffsetBloccaggi), VStudioClass.Utility.pointSubtract(PathLavorazione(i1).EndPoint, CorrecteOffsetBloccaggi), New Point(0, 0), 13, 13) < DBBloccaggiTagliEsterni Then
                                                                                    If Not BloccaggiPerControlloLista.Contains(j) Then
                                                                                        BloccaggiPerControlloLista.Add(j)
                                                                                    End If
                                                                                End If
                                                                            End If

                                                                            If PosizioneBottone(Machine.PosizioneBloccaggi(j)) = PosizioneBottoni.LatoSX Then
                                                                                If FindDistanceToSegment(Machine.PosizioneBloccaggi(j), VStudioClass.Utility.pointSubtract(PathLavorazione(i1).StartPoint, CorrecteOffsetBloccaggi), VStudioClass.Utility.pointSubtract(PathLavorazione(i1).EndPoint, CorrecteOffsetBloccaggi), New Point(0, 0), 13, 13) < DBBloccaggiTagliEsterniLateralDX Then
                                                                                    If Not BloccaggiPerControlloLista.Contains(j) Then
                                                                                        BloccaggiPerControlloLista.Add(j)
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        Next


                                                                        'Bordo Assi
                                                                        Dim BordoAssiX As Double = IIf(Machine.ZeroPezzo.X < 0, -1, -Machine.ZeroPezzo.X + 1)
                                                                        Dim BordoAssiY As Double = IIf(Machine.ZeroPezzo.Y < 0, -1, -Machine.ZeroPezzo.Y + 1)

                                                                        ' Unlike the outer-cut checks, this axis edge is not
                                                                        ' reduced by the tool offset; the offset is applied
                                                                        ' in the tests that follow instead.
                                                                        If CurToolStationX1 = 2 Then
                                                                            BordoAssiX -= Machine.OffsetTesta2.X
                                                                            BordoAssiY -= Machine.OffsetTesta2.Y
                                                                        End If

                                                                        Dim DBBloccaggiPerControllo As New Point(BordoAssiX, BordoAssiY)

                                                                        'Controllo Deflessioni
                                                                        Dim ToolOffX As Double = GetToolByCode(AperturaToCut.UtensileCode).OffsetX
                                                                        Dim ToolOffY As Double = GetToolByCode(AperturaToCut.UtensileCode).OffsetY
                                                                        ' RCorr and CCorr are V-cut corrections along X and
                                                                        ' Y, and they stay 0 for every other cut type.
                                                                        Dim RCorr As Double = 0
                                                                        Dim CCorr As Double = 0

                                                                        ' A two-blade tool uses its second blade's offsets
                                                                        ' in these tests only for segments at exactly 0°.
                                                                        If GetToolByCode(AperturaToCut.UtensileCode).Bilama Then
                                                                            If Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 0 Then
                                                                                ToolOffX = GetToolByCode(AperturaToCut.UtensileCode).OffsetX_Blade2
                                                                                ToolOffY = GetToolByCode(AperturaToCut.UtensileCode).OffsetY_Blade2
                                                                            End If
                                                                        End If

                                                                        Dim I20_ChVCut As Double
                                                                        ' VCutOffset returns a distance that is split into
                                                                        ' an X part (RCorr, from the cosine) and a Y part
                                                                        ' (CCorr, from the sine) of the segment direction,
                                                                        ' with signs chosen per quadrant. Example: an offset
                                                                        ' of 2 at 135° gives |2·cos 135°| = |2·sin 135°| ≈
                                                                        ' 1.414, so both corrections are 1.414.
                                                                        If AperturaToCut.CutType = TypeOfCut.VCut Then
                                                                            I20_ChVCut = VCutOffset(AperturaToCut.UtensileCode, MatCode(AperturaToCut.Layer), AperturaToCut.Layer, AperturaToCut.CutType)

                                                                            Dim cCorRR As Double = Abs(I20_ChVCut * Cos(Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) * PI / 180))
                                                                            Dim cCorC As Double = Abs(I20_ChVCut * Sin(Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) * PI / 180))

                                                                            Dim VDir As Double = Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint)

                                                                            ' At exact axis directions the full offset goes to a
                                                                            ' single axis. For example, 0° gives CCorr = -2 for
                                                                            ' an offset of 2, and 90° gives RCorr = -2.
                                                                            If VDir = 0 Then
                                                                                CCorr = -I20_ChVCut
                                                                            ElseIf VDir = 180 Then
                                                                                CCorr = I20_ChVCut
                                                                            ElseIf VDir = 90 Then
                                                                                RCorr = -I20_ChVCut
                                                                            ElseIf VDir = 270 Then
                                                                                RCorr = I20_ChVCut
                                                                                '90.001 e 179.999
                                                                            ElseIf VDir >= 90.001 And VDir <= 179.999 Then
                                                                                RCorr = cCorRR
                                                                                CCorr = cCorC
                                                                                '180.001 e 269.999
                                                                            ElseIf VDir >= 180.001 And VDir <= 269.999 Then
                                                                                RCorr = -cCorRR
                                                                                CCorr = cCorC
                                                                                '270.001 e 359.999
                                                                            ElseIf VDir >= 270.001 And VDir <= 359.999 Then
                                                                                RCorr = -cCorRR
                                                                                CCorr = -cCorC
                                                                                '0.001 e 89.999
                                                                            ElseIf VDir >= 0.001 And VDir <= 89.999 Then
                                                                                RCorr = cCorRR
                                                                                CCorr = -cCorC
                                                                            End If
                                                                        End If

                                                                        ' Y is tested twice. First, the point minus the tool
                                                                        ' offset and the V-cut correction must stay within 0
                                                                        ' to Height. Second, the raw point must stay between
                                                                        ' the axis edge and Height plus ExtraCorsaSuperiore.
                                                                        ' Example: Height 2000, offset Y 20, CCorr 0: a
                                                                        ' point at Y 2015 becomes 1995 and passes the first
                                                                        ' test.
                                                                        If PathLavorazione(i1).EndPoint.Y - ToolOffY - CCorr > Machine.Dimensione.Height Or PathLavorazione(i1).StartPoint.Y - ToolOffY - CCorr > Machine.Dimensione.Height Then
                                                                            Throw New CNCException(-10004, "+ , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.Y - ToolOffY - CCorr < 0 Or PathLavorazione(i1).StartPoint.Y - ToolOffY - CCorr < 0 Then
                                                                            Throw New CNCException(-10004, "- , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Or PathLavorazione(i1).StartPoint.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Then
                                                                            Throw New CNCException(-10004, "+ , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        ' The raw coordinate is compared with the axis edge,
                                                                        ' which for openings holds only the head-2 shift.
                                                                        If PathLavorazione(i1).EndPoint.Y < DBBloccaggiPerControllo.Y Or PathLavorazione(i1).StartPoint.Y < DBBloccaggiPerControllo.Y Then
                                                                            Throw New CNCException(-10004, "- , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        ' X goes through the same pair of tests, using
                                                                        ' Width, ExtraCorsaDestra, ToolOffX and RCorr, and
                                                                        ' throws code -10005. The messages name the cut type
                                                                        ' and the tool.
                                                                        If PathLavorazione(i1).EndPoint.X - ToolOffX - RCorr > Machine.Dimensione.Width Or PathLavorazione(i1).StartPoint.X - ToolOffX - RCorr > Machine.Dimensione.Width Then
                                                                            Throw New CNCException(-10005, "+ , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.X - ToolOffX - RCorr < 0 Or PathLavorazione(i1).StartPoint.X - ToolOffX - RCorr < 0 Then
                                                                            Throw New CNCException(-10005, "- , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Or PathLavorazione(i1).StartPoint.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Then
                                                                            Throw New CNCException(-10005, "+ , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.X < DBBloccaggiPerControllo.X Or PathLavorazione(i1).StartPoint.X < DBBloccaggiPerControllo.X Then
                                                                            Throw New CNCException(-10005, "- , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If
                                                                    Next
                                                                ElseIf Machine.TipoBloccaggi.ToUpper = "CLASSICI" Or BarClampsON Then
                                                                    ' This is the classic branch for openings. Its
                                                                    ' edge-distance tests use endpoints passed through
                                                                    ' pointSubtract with the tool offset and compare
                                                                    ' unrounded distances. The same travel and V-cut
                                                                    ' checks as in the button branch follow.
                                                                    For i1 As Integer = 0 To PathLavorazione.Count - 1

                                                                        CorrecteOffsetBloccaggi = New Point(GetToolByCode(AperturaToCut.UtensileCode).OffsetX, GetToolByCode(AperturaToCut.UtensileCode).OffsetY)

                                                                        If Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 0 Or Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 360 Then
                                                                            If GetToolByCode(AperturaToCut.UtensileCode).Bilama Then
                                                                                CorrecteOffsetBloccaggi = New Point(GetToolByCode(AperturaToCut.UtensileCode).OffsetX_Blade2, GetToolByCode(AperturaToCut.UtensileCode).OffsetY_Blade2)
                                                                            End If
                                                                        End If

                                                                        If Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) >= 90 And Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) <= 270 Then
                                                                            DBBloccaggiTagliEsterni = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCW + Machine.DistanzaBattutaCW
                                                                        Else
                                                                            DBBloccaggiTagliEsterni = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                                                        End If

                                                                        ' Because this distance is not rounded, a point at Y
                                                                        ' 12.96 against a threshold of 13 throws here, while
                                                                        ' the rounded outer-cut test would let it pass.
                                                                        If Distanza(VStudioClass.Utility.pointSubtract(PathLavorazione(i1).StartPoint, CorrecteOffsetBloccaggi), New Point(VStudioClass.Utility.pointSubtract(PathLavorazione(i1).StartPoint, CorrecteOffsetBloccaggi).X, 0)) < DBBloccaggiTagliEsterni Then
                                                                            Throw New CNCException(-10001, "", "")
                                                                        End If

                                                                        If Distanza(VStudioClass.Utility.pointSubtract(PathLavorazione(i1).EndPoint, CorrecteOffsetBloccaggi), New Point(VStudioClass.Utility.pointSubtract(PathLavorazione(i1).EndPoint, CorrecteOffsetBloccaggi).X, 0)) < DBBloccaggiTagliEsterni Then
                                                                            Throw New CNCException(-10001, "", "")
                                                                        End If

                                                                        If Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) >= 180 And Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) <= 360 Or Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 0 Then
                                                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCW + Machine.DistanzaBattutaCW
                                                                        Else
                                                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                                                        End If

                                                                        ' For the X = 0 test, CW values apply from 180 to
                                                                        ' 360 or at exactly 0, as in the outer cut.
                                                                        If Distanza(VStudioClass.Utility.pointSubtract(PathLavorazione(i1).StartPoint, CorrecteOffsetBloccaggi), New Point(0, VStudioClass.Utility.pointSubtract(PathLavorazione(i1).StartPoint, CorrecteOffsetBloccaggi).Y)) < DBBloccaggiTagliEsterniLateral Then
                                                                            Throw New CNCException(-10002, "", "")
                                                                        End If

                                                                        If Distanza(VStudioClass.Utility.pointSubtract(PathLavorazione(i1).EndPoint, CorrecteOffsetBloccaggi), New Point(0, VStudioClass.Utility.pointSubtract(PathLavorazione(i1).EndPoint, CorrecteOffsetBloccaggi).Y)) < DBBloccaggiTagliEsterniLateral Then
                                                                            Throw New CNCException(-10002, "", "")
                                                                        End If

                                                                        ' The right-station line test applies only on
                                                                        ' two-station machines, with CW values for
                                                                        ' directions 0 to 180.
                                                                        If Machine.Stations = 2 Then
                                                                            If Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) >= 0 And Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) <= 180 Then
                                                                                DBBloccaggiTagliEsterniLateral = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCW + Machine.DistanzaBattutaCW
                                                                            Else
                                                                                DBBloccaggiTagliEsterniLateral = GetToolByCode(AperturaToCut.UtensileCode).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                                                            End If

                                                                            If Distanza(VStudioClass.Utility.pointSubtract(PathLavorazione(i1).StartPoint, CorrecteOffsetBloccaggi), New Point(Machine.X_ZeroPezzoDX, VStudioClass.Utility.pointSubtract(PathLavorazione(i1).StartPoint, CorrecteOffsetBloccaggi).Y)) < DBBloccaggiTagliEsterniLateral Then
                                                                                Throw New CNCException(-10003, "", "")
                                                                            End If

                                                                            If Distanza(VStudioClass.Utility.pointSubtract(PathLavorazione(i1).EndPoint, CorrecteOffsetBloccaggi), New Point(Machine.X_ZeroPezzoDX, VStudioClass.Utility.pointSubtract(PathLavorazione(i1).EndPoint, CorrecteOffsetBloccaggi).Y)) < DBBloccaggiTagliEsterniLateral Then
                                                                                Throw New CNCException(-10003, "", "")
                                                                            End If
                                                                        End If


                                                                        'Bordo Assi
                                                                        Dim BordoAssiX As Double = IIf(Machine.ZeroPezzo.X < 0, -1, -Machine.ZeroPezzo.X + 1)
                                                                        Dim BordoAssiY As Double = IIf(Machine.ZeroPezzo.Y < 0, -1, -Machine.ZeroPezzo.Y + 1)

                                                                        ' As in the button branch, this axis edge holds only
                                                                        ' the head-2 shift and not the tool offset.
                                                                        If CurToolStationX1 = 2 Then
                                                                            BordoAssiX -= Machine.OffsetTesta2.X
                                                                            BordoAssiY -= Machine.OffsetTesta2.Y
                                                                        End If

                                                                        Dim DBBloccaggiPerControllo As New Point(BordoAssiX, BordoAssiY)

                                                                        'Controllo Deflessioni
                                                                        Dim ToolOffX As Double = GetToolByCode(AperturaToCut.UtensileCode).OffsetX
                                                                        Dim ToolOffY As Double = GetToolByCode(AperturaToCut.UtensileCode).OffsetY
                                                                        Dim RCorr As Double = 0
                                                                        Dim CCorr As Double = 0

                                                                        If GetToolByCode(AperturaToCut.UtensileCode).Bilama Then
                                                                            If Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) = 0 Then
                                                                                ToolOffX = GetToolByCode(AperturaToCut.UtensileCode).OffsetX_Blade2
                                                                                ToolOffY = GetToolByCode(AperturaToCut.UtensileCode).OffsetY_Blade2
                                                                            End If
                                                                        End If

                                                                        Dim I20_ChVCut As Double
                                                                        ' The V-cut split is the same as in the button
                                                                        ' branch. Without V-cuts, both corrections stay 0
                                                                        ' and the tests use only the tool offset.
                                                                        If AperturaToCut.CutType = TypeOfCut.VCut Then
                                                                            I20_ChVCut = VCutOffset(AperturaToCut.UtensileCode, MatCode(AperturaToCut.Layer), AperturaToCut.Layer, AperturaToCut.CutType)

                                                                            Dim cCorRR As Double = Abs(I20_ChVCut * Cos(Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) * PI / 180))
                                                                            Dim cCorC As Double = Abs(I20_ChVCut * Sin(Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint) * PI / 180))

                                                                            Dim VDir As Double = Direzione(PathLavorazione(i1).StartPoint, PathLavorazione(i1).EndPoint)

                                                                            If VDir = 0 Then
                                                                                CCorr = -I20_ChVCut
                                                                            ElseIf VDir = 180 Then
                                                                                CCorr = I20_ChVCut
                                                                            ElseIf VDir = 90 Then
                                                                                RCorr = -I20_ChVCut
                                                                            ElseIf VDir = 270 Then
                                                                                RCorr = I20_ChVCut
                                                                                '90.001 e 179.999
                                                                            ElseIf VDir >= 90.001 And VDir <= 179.999 Then
                                                                                RCorr = cCorRR
                                                                                CCorr = cCorC
                                                                                '180.001 e 269.999
                                                                            ElseIf VDir >= 180.001 And VDir <= 269.999 Then
                                                                                RCorr = -cCorRR
                                                                                CCorr = cCorC
                                                                                '270.001 e 359.999
                                                                            ElseIf VDir >= 270.001 And VDir <= 359.999 Then
                                                                                RCorr = -cCorRR
                                                                                CCorr = -cCorC
                                                                                '0.001 e 89.999
                                                                            ElseIf VDir >= 0.001 And VDir <= 89.999 Then
                                                                                RCorr = cCorRR
                                                                                CCorr = -cCorC
                                                                            End If
                                                                        End If

                                                                        ' Both Y tests and both X tests here are identical
                                                                        ' to the button branch, so a segment fails in the
                                                                        ' same way whichever clamp type is configured.
                                                                        If PathLavorazione(i1).EndPoint.Y - ToolOffY - CCorr > Machine.Dimensione.Height Or PathLavorazione(i1).StartPoint.Y - ToolOffY - CCorr > Machine.Dimensione.Height Then
                                                                            Throw New CNCException(-10004, "+ , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.Y - ToolOffY - CCorr < 0 Or PathLavorazione(i1).StartPoint.Y - ToolOffY - CCorr < 0 Then
                                                                            Throw New CNCException(-10004, "- , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Or PathLavorazione(i1).StartPoint.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Then
                                                                            Throw New CNCException(-10004, "+ , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.Y < DBBloccaggiPerControllo.Y Or PathLavorazione(i1).StartPoint.Y < DBBloccaggiPerControllo.Y Then
                                                                            Throw New CNCException(-10004, "- , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.X - ToolOffX - RCorr > Machine.Dimensione.Width Or PathLavorazione(i1).StartPoint.X - ToolOffX - RCorr > Machine.Dimensione.Width Then
                                                                            Throw New CNCException(-10005, "+ , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.X - ToolOffX - RCorr < 0 Or PathLavorazione(i1).StartPoint.X - ToolOffX - RCorr < 0 Then
                                                                            Throw New CNCException(-10005, "- , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Or PathLavorazione(i1).StartPoint.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Then
                                                                            Throw New CNCException(-10005, "+ , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If

                                                                        If PathLavorazione(i1).EndPoint.X < DBBloccaggiPerControllo.X Or PathLavorazione(i1).StartPoint.X < DBBloccaggiPerControllo.X Then
                                                                            Throw New CNCException(-10005, "- , (" & AperturaToCut.CutType.ToString & "," & ToolToCut & ")", "")
                                                                        End If
                                                                    Next
                                                                End If
                                                            Next
                                                        End If
                                                    Next

                                                Next


                                            End If
                                        Next
                                    Next

                                End If
                            Next

                        Next
                    Next

                Next


                'TAGLIO ESTERNO
                If TagliaEsterna(stazione) And (Not Stacked And Not VSettings.ExternalAutocicleAtEnd Or LayerToCut = ListaLayerDaLavorare(0) And Not _BottomUp Or LayerToCut = ListaLayerDaLavorare(ListaLayerDaLavorare.Count - 1) And _BottomUp) Then

                    ' This is the final outer-cut check. It runs on every layer when layers are
                    ' not stacked and ExternalAutocicleAtEnd is off. Otherwise it runs only on the
                    ' last layer visited: index 0 when top-down, the last index when bottom-up.
                    ' Two depth passes are used only when the layers are unstacked and the
                    ' percentage is not 100.
                    If PercPrimoTaglio(MatCode(LayerToCut)) <> 100 And Not Stacked Then
                        I20_ValStep = 2
                    Else
                        I20_ValStep = 1
                    End If

                    Dim I20_ValNestingStep As Integer = 1

                    ' Extra steps apply only to a single, unstacked pass, using the outer tool's
                    ' material corrections as in the pre-profile block.
                    If Not Stacked() And I20_ValStep = 1 Then
                        Dim M_DBC As MatDBCorrections = MDBCFinder(MatCode(LayerToCut), ToolCodeBase(TestaPerEsterna(Stazioni.Undefined)), TypeOfCut.Undefined, IIf(LayerFaceDown(LayerToCut, Stazioni.Undefined), "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(TestaPerEsterna(Stazioni.Undefined)))
                        If M_DBC.Steps > 1 Then
                            I20_ValNestingStep = M_DBC.Steps
                        End If
                    End If

                    For Islip As Integer = 1 To I20_ValStep
                        HFirstCut = 0
                        If Islip < I20_ValStep Then
                            ' HFirstCut is shared state, set before CalcolaTagliEsterni runs for
                            ' this depth pass.
                            HFirstCut = SpessoreCartone(MatCode(LayerToCut)) - SpessoreCartone(MatCode(LayerToCut)) * PercPrimoTaglio(MatCode(LayerToCut)) / 100
                        End If


                        ' "I" is passed exactly when the pre-profile settings hold: level 0, cut
                        ' order 2 or 3, a 90° outer tool and PrimaProfiloLMode on. Otherwise "T"
                        ' is passed. VB evaluates And before Or, so the two cut-order tests form a
                        ' single term.
                        Dim TOpen As String = "I"
                        If CodNestingToCut <> 0 Or I20_CutOrder <> 2 And I20_CutOrder <> 3 Or GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).CuttingAngle <> 90 Or Not VSettings.PrimaProfiloLMode Then TOpen = "T"

                        For StepIt As Integer = 1 To I20_ValNestingStep
                            StepToCut = StepIt

                            ' Cut orders 0 and 4 clear the margin, and orders 1 to 3 set it to 5.
                            ' Any other order leaves ListaTagliEsterni and CorreggiDBBloccaggi as
                            ' they were. The list is recomputed on every step, but only the last
                            ' step's list is checked below, once per depth pass.
                            Select Case I20_CutOrder
                                Case 0, 4
                                    ListaTagliEsterni = CalcolaTagliEsterni(CodNestingToCut, stazione, I20_CutOrder, I20_DistX, I20_DistY, TOpen)
                                    CorreggiDBBloccaggi = 0
                                Case 1
                                    ListaTagliEsterni = CalcolaTagliEsterni(CodNestingToCut, stazione, I20_CutOrder, I20_DistX, I20_DistY, TOpen)
                                    CorreggiDBBloccaggi = 5
                                Case 2, 3
                                    ListaTagliEsterni = CalcolaTagliEsterni(CodNestingToCut, stazione, I20_CutOrder, I20_DistX, I20_DistY, TOpen)
                                    CorreggiDBBloccaggi = 5
                            End Select

                            Dim CurToolConf As HeadConfig
                            Dim CurHeadsConf As HeadsConfig

                            ' The head lookup and the counter advance happen only for steps that
                            ' produced segments.
                            If ListaTagliEsterni.Count > 0 Then
                                CurToolConf = MachinePreset.ConfigurazioneTool(TestaPerEsterna(Stazioni.Undefined))
                                If CurToolConf IsNot Nothing Then
                                    FirstToolStationX1 = CurToolConf.HeadNumber
                                Else
                                    CurHeadsConf = WorkingConfigurations.Find(Function(p) p.HeadsConfigCode = CuttingCounter)
                                    If CurHeadsConf IsNot Nothing Then
                                        FirstToolStationX1 = CurHeadsConf.ConfigurazioneTool(TestaPerEsterna(Stazioni.Undefined)).HeadNumber
                                    End If
                                End If
                                CuttingCounter += 1

                            End If
                        Next

                        ' The conversion runs once per depth pass on the list just computed, after
                        ' the counting loop has finished.
                        If ListaTagliEsterni.Count > 0 Then
                            For Each cut As LineGeometry In ListaTagliEsterni
                                cut.StartPoint = New Point(ConvertToMm(cut.StartPoint.X), ConvertToMm(cut.StartPoint.Y))
                                cut.EndPoint = New Point(ConvertToMm(cut.EndPoint.X), ConvertToMm(cut.EndPoint.Y))
                            Next

                            ' Button clamps again apply only while bar clamps are off, and an
                            ' unknown clamp type with bar clamps off skips every check.
                            If Machine.TipoBloccaggi.ToUpper = "BOTTONI" And Not BarClampsON Then


                                For i = 0 To ListaTagliEsterni.Count - 1

                                    CorrecteOffsetBloccaggi = New Point(GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetX, GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetY)


                                    ' For cut orders 0 and 4 the thresholds follow the range rules
                                    ' used for openings, with no margin and no second-blade
                                    ' offset. Other orders use the exact-direction rules of the
                                    ' pre-profile block, where only axis directions assign values.
                                    If I20_CutOrder = 0 Or I20_CutOrder = 4 Then
                                        If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) >= 90 And Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) <= 270 Then
                                            DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                        Else
                                            DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                        End If

                                        If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) >= 180 And Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) <= 360 Or Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 0 Then
                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                        Else
                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                        End If

                                        If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) >= 0 And Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) <= 180 Then
                                            DBBloccaggiTagliEsterniLateralDX = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                        Else
                                            DBBloccaggiTagliEsterniLateralDX = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                        End If
                                    Else
                                        If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 0 Or Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 360 Then
                                            If GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).Bilama Then
                                                CorrecteOffsetBloccaggi = New Point(GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetX_Blade2, GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetY_Blade2)
                                            End If
                                            DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                            DBBloccaggiTagliEsterniLateralDX = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                        End If

                                        If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 180 Then
                                            DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                            DBBloccaggiTagliEsterniLateralDX = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                        End If

                                        If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 270 Then
                                            DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                            DBBloccaggiTagliEsterniLateralDX = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW

                                        End If

                                        If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 90 Then
                                            DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW + CorreggiDBBloccaggi
                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                            DBBloccaggiTagliEsterniLateralDX = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW

                                        End If
                                    End If
                                    ' Clamp distances are rounded to one decimal, as in the
                                    ' pre-profile block, and a clamp that is too close is recorded
                                    ' rather than thrown.
                                    For j = 0 To Machine.PosizioneBloccaggi.Count - 1
                                        If PosizioneBottone(Machine.PosizioneBloccaggi(j)) = PosizioneBottoni.Centrale Then
                                            If CDbl(Format(FindDistanceToSegment(Machine.PosizioneBloccaggi(j), ListaTagliEsterni.Item(i).StartPoint, ListaTagliEsterni.Item(i).EndPoint, New Point(0, 0), 13, 13), "0.0")) < DBBloccaggiTagliEsterniLateral Then
                                                If Not BloccaggiPerControlloLista.Contains(j) Then
                                                    BloccaggiPerControlloLista.Add(j)
                                                End If
                                            End If
                                        End If

                                        If PosizioneBottone(Machine.PosizioneBloccaggi(j)) = PosizioneBottoni.LatoDX Then
                                            If CDbl(Format(FindDistanceToSegment(Machine.PosizioneBloccaggi(j), ListaTagliEsterni.Item(i).StartPoint, ListaTagliEsterni.Item(i).EndPoint, New Point(0, 0), 13, 13), "0.0")) < DBBloccaggiTagliEsterni Then
                                                If Not BloccaggiPerControlloLista.Contains(j) Then
                                                    BloccaggiPerControlloLista.Add(j)
                                                End If
                                            End If
                                        End If

                                        If PosizioneBottone(Machine.PosizioneBloccaggi(j)) = PosizioneBottoni.LatoSX Then
                                            If CDbl(Format(FindDistanceToSegment(Machine.PosizioneBloccaggi(j), ListaTagliEsterni.Item(i).StartPoint, ListaTagliEsterni.Item(i).EndPoint, New Point(0, 0), 13, 13), "0.0")) < DBBloccaggiTagliEsterniLateralDX Then
                                                If Not BloccaggiPerControlloLista.Contains(j) Then
                                                    BloccaggiPerControlloLista.Add(j)
                                                End If
                                            End If
                                        End If
                                    Next


                                    'Bordo Assi
                                    Dim BordoAssiX As Double = IIf(Machine.ZeroPezzo.X < 0, -1, -Machine.ZeroPezzo.X + 1)
                                    Dim BordoAssiY As Double = IIf(Machine.ZeroPezzo.Y < 0, -1, -Machine.ZeroPezzo.Y + 1)

                                    ' FirstToolStationX1 holds the head found for the outer tool
                                    ' in the lookup above, or its previous value (-1 before any
                                    ' lookup succeeded) when none was found.
                                    If FirstToolStationX1 = 2 Then
                                        BordoAssiX -= Machine.OffsetTesta2.X
                                        BordoAssiY -= Machine.OffsetTesta2.Y
                                    End If

                                    ' The tool offset is subtracted from the edge, so the lower
                                    ' tests below compare raw coordinates against an edge that
                                    ' already includes it.
                                    BordoAssiX -= CorrecteOffsetBloccaggi.X
                                    BordoAssiY -= CorrecteOffsetBloccaggi.Y

                                    Dim DBBloccaggiPerControllo As New Point(BordoAssiX, BordoAssiY)

                                    'Controllo Deflessioni
                                    If ListaTagliEsterni(i).EndPoint.Y + CorrecteOffsetBloccaggi.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Or ListaTagliEsterni(i).StartPoint.Y + CorrecteOffsetBloccaggi.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Then
                                        ' The travel checks are the same as for the pre-profile
                                        ' cut, but these messages carry only the sign, not "EC" or
                                        ' the tool code.
                                        Throw New CNCException(-10004, "+", "")
                                    End If

                                    If ListaTagliEsterni(i).EndPoint.Y < DBBloccaggiPerControllo.Y Or ListaTagliEsterni(i).StartPoint.Y < DBBloccaggiPerControllo.Y Then
                                        Throw New CNCException(-10004, "-", "")
                                    End If


                                    If ListaTagliEsterni(i).EndPoint.X + CorrecteOffsetBloccaggi.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Or ListaTagliEsterni(i).StartPoint.X + CorrecteOffsetBloccaggi.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Then
                                        Throw New CNCException(-10005, "+", "")
                                    End If

                                    If ListaTagliEsterni(i).EndPoint.X < DBBloccaggiPerControllo.X Or ListaTagliEsterni(i).StartPoint.X < DBBloccaggiPerControllo.X Then
                                        Throw New CNCException(-10005, "-", "")
                                    End If

                                Next
                            ElseIf Machine.TipoBloccaggi.ToUpper = "CLASSICI" Or BarClampsON Then
                                ' Classic or bar clamps use the same rounded edge-distance tests
                                ' against Y = 0, X = 0 and the right-station line as the
                                ' pre-profile block, followed by the same travel checks.
                                For i = 0 To ListaTagliEsterni.Count - 1

                                    CorrecteOffsetBloccaggi = New Point(GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetX, GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetY)

                                    If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 0 Or Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 360 Then
                                        If GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).Bilama Then
                                            CorrecteOffsetBloccaggi = New Point(GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetX_Blade2, GetToolByCode(TestaPerEsterna(Stazioni.Undefined)).OffsetY_Blade2)
                                        End If
                                    End If

                                    If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) >= 90 And Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) <= 270 Then
                                        DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                    Else
                                        DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                    End If

                                    ' Distances are rounded to one decimal before comparison, so
                                    ' 12.96 counts as 13.0.
                                    If CDbl(Format(Distanza(ListaTagliEsterni(i).StartPoint, New Point(ListaTagliEsterni(i).StartPoint.X, 0)), "0.0")) < DBBloccaggiTagliEsterni Then
                                        Throw New CNCException(-10001, "", "")
                                    End If

                                    If CDbl(Format(Distanza(ListaTagliEsterni(i).EndPoint, New Point(ListaTagliEsterni(i).EndPoint.X, 0)), "0.0")) < DBBloccaggiTagliEsterni Then
                                        Throw New CNCException(-10001, "", "")
                                    End If

                                    If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) >= 180 And Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) <= 360 Or Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) = 0 Then
                                        DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                    Else
                                        DBBloccaggiTagliEsterni = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                    End If

                                    If CDbl(Format(Distanza(ListaTagliEsterni(i).StartPoint, New Point(0, ListaTagliEsterni(i).StartPoint.Y)), "0.0")) < DBBloccaggiTagliEsterni Then
                                        Throw New CNCException(-10002, "", "")
                                    End If

                                    If CDbl(Format(Distanza(ListaTagliEsterni(i).EndPoint, New Point(0, ListaTagliEsterni(i).EndPoint.Y)), "0.0")) < DBBloccaggiTagliEsterni Then
                                        Throw New CNCException(-10002, "", "")
                                    End If


                                    ' On two-station machines the right-station zero line adds a
                                    ' third edge test, with CW values for directions 0 to 180.
                                    If Machine.Stations = 2 Then
                                        If Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) >= 0 And Direzione(ListaTagliEsterni(i).StartPoint, ListaTagliEsterni(i).EndPoint) <= 180 Then
                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCW + Machine.DistanzaBattutaCW
                                        Else
                                            DBBloccaggiTagliEsterniLateral = GetToolByCode(TestaPerEsterna(stazione)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                                        End If

                                        If CDbl(Format(Distanza(ListaTagliEsterni(i).StartPoint, New Point(Machine.X_ZeroPezzoDX, ListaTagliEsterni(i).StartPoint.Y)), "0.0")) < DBBloccaggiTagliEsterniLateral Then
                                            Throw New CNCException(-10003, "", "")
                                        End If

                                        If CDbl(Format(Distanza(ListaTagliEsterni(i).EndPoint, New Point(Machine.X_ZeroPezzoDX, ListaTagliEsterni(i).EndPoint.Y)), "0.0")) < DBBloccaggiTagliEsterniLateral Then
                                            Throw New CNCException(-10003, "", "")
                                        End If
                                    End If


                                    'Bordo Assi
                                    Dim BordoAssiX As Double = IIf(Machine.ZeroPezzo.X < 0, -1, -Machine.ZeroPezzo.X + 1)
                                    Dim BordoAssiY As Double = IIf(Machine.ZeroPezzo.Y < 0, -1, -Machine.ZeroPezzo.Y + 1)

                                    ' FirstToolStationX1 comes from the counting loop of this
                                    ' block, or from earlier lookups if that loop found nothing.
                                    If FirstToolStationX1 = 2 Then
                                        BordoAssiX -= Machine.OffsetTesta2.X
                                        BordoAssiY -= Machine.OffsetTesta2.Y
                                    End If

                                    BordoAssiX -= CorrecteOffsetBloccaggi.X
                                    BordoAssiY -= CorrecteOffsetBloccaggi.Y

                                    Dim DBBloccaggiPerControllo As New Point(BordoAssiX, BordoAssiY)

                                    'Controllo Deflessioni
                                    If ListaTagliEsterni(i).EndPoint.Y + CorrecteOffsetBloccaggi.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Or ListaTagliEsterni(i).StartPoint.Y + CorrecteOffsetBloccaggi.Y > Machine.Dimensione.Height + Machine.ExtraCorsaSuperiore Then
                                        ' Messages here carry only the sign, matching the button
                                        ' branch of this block.
                                        Throw New CNCException(-10004, "+", "")
                                    End If

                                    If ListaTagliEsterni(i).EndPoint.Y < DBBloccaggiPerControllo.Y Or ListaTagliEsterni(i).StartPoint.Y < DBBloccaggiPerControllo.Y Then
                                        Throw New CNCException(-10004, "-", "")
                                    End If


                                    If ListaTagliEsterni(i).EndPoint.X + CorrecteOffsetBloccaggi.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Or ListaTagliEsterni(i).StartPoint.X + CorrecteOffsetBloccaggi.X > Machine.Dimensione.Width + Machine.ExtraCorsaDestra Then
                                        Throw New CNCException(-10005, "+", "")
                                    End If

                                    If ListaTagliEsterni(i).EndPoint.X < DBBloccaggiPerControllo.X Or ListaTagliEsterni(i).StartPoint.X < DBBloccaggiPerControllo.X Then
                                        Throw New CNCException(-10005, "-", "")
                                    End If
                                Next
                            End If
                        End If

                    Next

                End If
            Next
        Next

        ' This point is reached only when no check threw. The listener receives every clamp index
        ' found too close, across all layers and nesting levels, together with the station exactly
        ' as passed in, which may differ from StazioneAttiva when Undefined was given.
        RaiseEvent GraficaBloccaggi(Me, BloccaggiPerControlloLista, stazione)

    End Sub

End Class
