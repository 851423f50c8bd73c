' Works out, before cutting starts, the first non-fixed tool code (Fucode) and the Pomello and
' POMELLONE settings for the first non-fixed tool (Fpos1/Ppos1) and the first fixed tool
' (Fpos2/Ppos2), all kept in class fields. IndividuaFirstToolEPositions walks nesting cycles,
' layers, passes, cutting groups, cut types, passes, cut indexes, tools, steps and ordered
' openings, and stops once none of the four positions holds the sentinel -100. For stacked layers
' it calls the two Stack functions: one sums layer thicknesses for a manual Pomello, the other
' builds a POMELLONE value from head depth corrections. Each Stack function returns -100 when the
' machine's Pomello type does not match it.
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports System.Windows.Media
Imports System.Math

Partial Public Class Lavorazione

    'Sleeve per forature

    Public Sub IndividuaFirstToolEPositions()

        ' The tool, cut type and cutting group lists below drive the nested loops, so their order
        ' decides which opening counts as the first one.
        Dim toollist As New List(Of String)
        Dim taglioslist As New List(Of TypeOfCut)
        Dim layer As Integer
        Dim A As Apertura
        Dim cyclesCunt As Integer


        'Quest'inizializzazione farebbe pensare alla regolo non sul primo pomello ma sul secondo. Ciò succede nella PF15 norme CE e PF15 1,2

        toollist = UtensiliUsati()
        taglioslist = LavorazioniUsate()
        Dim cglist As List(Of String)
        cglist = CuttingGroupUsati()

        ' Clears Fucode and sets all four positions to -100, which the rest of the method treats
        ' as "not found yet". Each slot is filled only while it still holds -100.
        Fucode = ""
        'QUESTI COMANDI DOVREBBERO ESSERE MESSI QUI E NON ALLA FINE
        'MI HA IMPEDITO DI FARE LA PF15
        Fpos1 = -100
        Fpos2 = -100
        Ppos1 = -100
        Ppos2 = -100

        'metto esternaF e esternaP anche per i profili L
        'Anticipo del taglio esterna per i profili L in modalita Legno
        If VSettings.PrimaProfiloLMode And (ModoEsterna(StazioneAttiva) = TipoEsterna.ESTERNACORNICE2 _
        Or ModoEsterna(StazioneAttiva) = TipoEsterna.ESTERNACORNICE3) _
            And (TagliaEsterna(StazioneAttiva) And Stacked() AndAlso GetToolByCode(TestaPerEsterna).CuttingAngle = 90) Then

            'Vanno eseguite così come sono le stazioni attive
            LayerToCut = MaxCuttingLayer()
            ' Runs in L-profile mode only, for a stacked external cut of type ESTERNACORNICE2 or
            ' ESTERNACORNICE3 whose head cuts at 90 degrees. It fills the external head's slot
            ' before any opening is examined.
            Dim LineeUscita As List(Of LineGeometry)
            If StazioneAttiva = Stazioni.Stazione1 Then
                ' Station 1 and station 2 each keep their own nesting count, output mode and X/Y
                ' distances, so the external lines are built from the active station's values.
                LineeUscita = DeterminaTagliEsterniTipoK2(MaxNestingStazione(Stazioni.Stazione1), StazioneAttiva, OutModeSelectedIndex, DistX, DistY, "P")
            Else
                LineeUscita = DeterminaTagliEsterniTipoK2(MaxNestingStazione(Stazioni.Stazione2), StazioneAttiva, OutMode1SelectedIndex, DistX1, DistY1, "P")
            End If
            If LineeUscita.Count > 0 Then
                ' A fixed external head fills slot 2. Any other head fills slot 1 and also becomes
                ' Fucode. Either way the Pomello value is the stack position of the top cutting
                ' layer minus that of the layer below the lowest cutting layer.
                If isFixedTool(TestaPerEsterna) Then
                    If Fpos2 = -100 Then
                        Fpos2 = CalcolaPosizionePomelloStack(MaxCuttingLayer(), TestaPerEsterna) - CalcolaPosizionePomelloStack(MinCuttingLayer() - 1, TestaPerEsterna)
                        Ppos2 = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer(), TestaPerEsterna)
                    End If
                Else
                    If Fpos1 = -100 Then
                        Fucode = TestaPerEsterna()
                        Fpos1 = CalcolaPosizionePomelloStack(MaxCuttingLayer(), TestaPerEsterna) - CalcolaPosizionePomelloStack(MinCuttingLayer() - 1, TestaPerEsterna)
                        Ppos1 = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer(), TestaPerEsterna)
                    End If
                End If
            End If
        End If

        ' Scans nesting cycles from the highest down to 0, and checks each pass only in the cycle
        ' that matches its CodNesting.
        For cyclesCunt = MaxNesting() To 0 Step -1
            ' By default layers are visited from the last entry of ListaLayerDaLavorare to the
            ' first. With _BottomUp the order runs from first to last, so the first opening found
            ' depends on this direction.
            Dim min As Integer = ListaLayerDaLavorare.Count - 1
            Dim max As Integer = 0
            Dim stp As Integer = -1
            If _BottomUp Then
                min = 0
                max = ListaLayerDaLavorare.Count - 1
                stp = 1
            End If
            For layer1 = min To max Step stp
                layer = ListaLayerDaLavorare(layer1)
                LayerToCut = layer
                'Handling taglio esterna multilayer
                If cyclesCunt = 0 And VSettings.PrimaProfiloLMode And Not Stacked() And TagliaEsterna(StazioneAttiva) And (ModoEsterna(StazioneAttiva) = TipoEsterna.ESTERNACORNICE2 Or ModoEsterna(StazioneAttiva) = TipoEsterna.ESTERNACORNICE3) Then
                    If PercPrimoTaglio(MatCode(layer)) <> 100 Then
                        ' HFirstCut is the depth left after the first cut. For example, a
                        ' thickness of 4 with PercPrimoTaglio 60 gives 4 - 4*60/100 = 1.6.
                        HFirstCut = SpessoreCartone(MatCode(layer)) - SpessoreCartone(MatCode(layer)) * PercPrimoTaglio(MatCode(layer)) / 100
                    End If
                    StepToCut = 1
                    ' Slot 1 is taken only if external cut lines exist for the active station. The
                    ' Normal cut type is used for the layer's own material and face.
                    If Fpos1 = -100 AndAlso Not isFixedTool(TestaPerEsterna) Then
                        Dim LineeUscita As List(Of LineGeometry)
                        If StazioneAttiva = Stazioni.Stazione1 Then
                            LineeUscita = DeterminaTagliEsterniTipoK2(MaxNestingStazione(Stazioni.Stazione1), StazioneAttiva, OutModeSelectedIndex, DistX, DistY, "P")
                        Else
                            LineeUscita = DeterminaTagliEsterniTipoK2(MaxNestingStazione(Stazioni.Stazione2), StazioneAttiva, OutMode1SelectedIndex, DistX1, DistY1, "P")
                        End If
                        If LineeUscita.Count > 0 Then
                            Fucode = TestaPerEsterna()
                            Fpos1 = CalcolaPosizionePomello(TestaPerEsterna, MatCode(layer), LayerFaceDown(layer), TypeOfCut.Normal)
                            Ppos1 = CalcolaPosizionePOMELLONE(TestaPerEsterna, MatCode(layer), LayerFaceDown(layer), TypeOfCut.Normal)
                        End If
                    End If
                    If Fpos2 = -100 AndAlso isFixedTool(TestaPerEsterna) Then
                        Dim LineeUscita As List(Of LineGeometry)
                        If StazioneAttiva = Stazioni.Stazione1 Then
                            LineeUscita = DeterminaTagliEsterniTipoK2(MaxNestingStazione(Stazioni.Stazione1), StazioneAttiva, OutModeSelectedIndex, DistX, DistY, "P")
                        Else
                            LineeUscita = DeterminaTagliEsterniTipoK2(MaxNestingStazione(Stazioni.Stazione2), StazioneAttiva, OutMode1SelectedIndex, DistX1, DistY1, "P")
                        End If
                        If LineeUscita.Count > 0 Then
                            Fpos2 = CalcolaPosizionePomello(TestaPerEsterna, MatCode(layer), LayerFaceDown(layer), TypeOfCut.Normal)
                            Ppos2 = CalcolaPosizionePOMELLONE(TestaPerEsterna, MatCode(layer), LayerFaceDown(layer), TypeOfCut.Normal)
                        End If
                    End If
                End If
                Dim fp As Integer
                ' A PercPrimoTaglio other than 100 means the layer is cut in two passes, so the
                ' pass loop below runs twice.
                If PercPrimoTaglio(MatCode(layer)) <> 100 Then
                    fp = 2
                Else
                    fp = 1
                End If
                For Passate = 1 To fp
                    ' HFirstCut is reset on every pass and set only on the earlier pass of two, so
                    ' the final pass cuts at full depth (HFirstCut 0).
                    HFirstCut = 0
                    If Passate < fp Then
                        HFirstCut = SpessoreCartone(MatCode(layer)) - SpessoreCartone(MatCode(layer)) * PercPrimoTaglio(MatCode(layer)) / 100
                    End If
                    For ncg = 0 To cglist.Count - 1
                        ' The ...ToCut fields are set at each loop level, so they describe the
                        ' current cut context when the openings are ordered.
                        CuttingGroupToCut = cglist(ncg)
                        For Each tipotaglio2Cut As TypeOfCut In taglioslist
                            TipoTaglioToCut = tipotaglio2Cut
                            For n2 = 0 To ListaPassDaLavorare.Count - 1
                                Dim lctu2 As List(Of Integer) = CutIndexUsatiPass(ListaPassDaLavorare(n2))
                                ' lctu2 is built for every pass, but its cut indexes are used only
                                ' when the pass belongs to the current nesting cycle.
                                If ListaPassDaLavorare(n2).CodNesting = cyclesCunt Then
                                    For n3 = 0 To lctu2.Count - 1
                                        CutIdxToCut = lctu2(n3)
                                        For Each item As String In toollist
                                            ToolToCut = item
                                            ' A tool with IgnoreHeadDepthMessage set and
                                            ' BladeAdjustMessage unset is looked at only in the
                                            ' first pass.
                                            If GetToolByCode(ToolToCut).BladeAdjustMessage Or Not GetToolByCode(ToolToCut).IgnoreHeadDepthMessage Or Passate = 1 Then
                                                Dim steps As Integer = 1
                                                Try
                                                    ' Extra steps from the material correction database
                                                    ' apply only to single-pass layers. If the lookup
                                                    ' throws, the message is shown and steps stays at 1.
                                                    Dim mdbc As MatDBCorrections = MDBCFinder(MatCode(layer), ToolCodeBase(item), tipotaglio2Cut, IIf(LayerFaceDown(layer), "FaceDOWN", "FaceUP"), VStudioClass.Utility.GetAccessoryCodeByToolCode(item))
                                                    If mdbc.Steps > 1 And fp = 1 Then
                                                        steps = mdbc.Steps
                                                    End If
                                                Catch ex As Exception
                                                    MsgBox(ex.Message)
                                                End Try
                                                For Steps2 = 1 To steps
                                                    StepToCut = Steps2
                                                    Dim listaDiAperture As New List(Of Apertura)
                                                    listaDiAperture = OrdinaApertureDaTagliare(ListaPassDaLavorare(n2), layer, False, StazioneAttiva)
                                                    For ape As Integer = 0 To listaDiAperture.Count - 1
                                                        A = listaDiAperture(ape)
                                                        ' A clone goes into AperturaToCut, while A keeps the
                                                        ' listed opening for the position lookups below.
                                                        AperturaToCut = listaDiAperture(ape).Clone
                                                        ' The first opening with a non-fixed tool fixes
                                                        ' Fucode and slot 1. Once Fucode is set, later
                                                        ' openings never change slot 1 here.
                                                        If Not isFixedTool(A.UtensileCode) And Fucode = "" Then
                                                            Fucode = A.UtensileCode
                                                            ' Flat per-layer positions are used unless cutting
                                                            ' is bottom-up on stacked layers with an ESTERNA,
                                                            ' DISCOSTORDITO or SUCCO1NUOVO cut. In that case the
                                                            ' Pomello value is the stack position of the top
                                                            ' cutting layer minus that of the layer below the
                                                            ' opening's layer.
                                                            If Not (_BottomUp) Or (_BottomUp And Not Stacked()) Or (A.CutType <> TypeOfCut.ESTERNA And A.CutType <> TypeOfCut.DISCOSTORDITO And A.CutType <> TypeOfCut.SUCCO1NUOVO) Then
                                                                Fpos1 = CalcolaPosizionePomello(A.UtensileCode, MatCode(A.Layer), LayerFaceDown(A.Layer), A.CutType)
                                                                Ppos1 = CalcolaPosizionePOMELLONE(A.UtensileCode, MatCode(A.Layer), LayerFaceDown(A.Layer), A.CutType)
                                                            Else
                                                                Fpos1 = CalcolaPosizionePomelloStack(MaxCuttingLayer(), A.UtensileCode, A.CutType) - CalcolaPosizionePomelloStack(A.Layer - 1, A.UtensileCode, A.CutType)
                                                                If GetToolByCode(ToolCodeBase(A.UtensileCode)).BladeOff Then
                                                                    Ppos1 = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer(), A.UtensileCode, A.CutType)
                                                                Else
                                                                    Ppos1 = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer(), A.UtensileCode, A.CutType)
                                                                End If
                                                            End If
                                                        End If
                                                        ' The first opening that uses a fixed tool fills
                                                        ' slot 2. It is chosen by the same flat-or-stack
                                                        ' rule as slot 1.
                                                        If isFixedTool(A.UtensileCode) And Fpos2 = -100 Then
                                                            If Not (_BottomUp) Or (_BottomUp And Not Stacked()) Or (A.CutType <> TypeOfCut.ESTERNA And A.CutType <> TypeOfCut.DISCOSTORDITO And A.CutType <> TypeOfCut.SUCCO1NUOVO) Then
                                                                Fpos2 = CalcolaPosizionePomello(A.UtensileCode, MatCode(A.Layer), LayerFaceDown(A.Layer), A.CutType)
                                                                Ppos2 = CalcolaPosizionePOMELLONE(A.UtensileCode, MatCode(A.Layer), LayerFaceDown(A.Layer), A.CutType)
                                                            Else
                                                                Fpos2 = CalcolaPosizionePomelloStack(MaxCuttingLayer(), A.UtensileCode, A.CutType) - CalcolaPosizionePomelloStack(A.Layer - 1, A.UtensileCode, A.CutType)
                                                                If GetToolByCode(ToolCodeBase(A.UtensileCode)).BladeOff Then
                                                                    Ppos2 = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer(), A.UtensileCode, A.CutType)
                                                                Else
                                                                    Ppos2 = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer(), A.UtensileCode, A.CutType)
                                                                End If
                                                            End If
                                                        End If
                                                        ' Every enclosing loop repeats this test, so once
                                                        ' all four values are set the search unwinds
                                                        ' straight out of the whole nest.
                                                        If Fpos1 <> -100 And Fpos2 <> -100 And Ppos1 <> -100 And Ppos2 <> -100 Then
                                                            Exit For
                                                        End If
                                                    Next
                                                    If Fpos1 <> -100 And Fpos2 <> -100 And Ppos1 <> -100 And Ppos2 <> -100 Then
                                                        Exit For
                                                    End If
                                                Next
                                                If Fpos1 <> -100 And Fpos2 <> -100 And Ppos1 <> -100 And Ppos2 <> -100 Then Exit For
                                            End If
                                        Next
                                        If Fpos1 <> -100 And Fpos2 <> -100 And Ppos1 <> -100 And Ppos2 <> -100 Then Exit For
                                    Next
                                End If
                                If Fpos1 <> -100 And Fpos2 <> -100 And Ppos1 <> -100 And Ppos2 <> -100 Then Exit For
                            Next
                            If Fpos1 <> -100 And Fpos2 <> -100 And Ppos1 <> -100 And Ppos2 <> -100 Then Exit For
                        Next
                        If Fpos1 <> -100 And Fpos2 <> -100 And Ppos1 <> -100 And Ppos2 <> -100 Then Exit For
                    Next
                    If Fpos1 <> -100 And Fpos2 <> -100 And Ppos1 <> -100 And Ppos2 <> -100 Then Exit For
                Next
                ' After a layer's passes, an unstacked external cut falls back to the external
                ' head with cut type Normal for any slot that is still empty.
                If Not Stacked() And TagliaEsterna(StazioneAttiva) Then

                    If PercPrimoTaglio(MatCode(layer)) <> 100 Then
                        HFirstCut = SpessoreCartone(MatCode(layer)) - SpessoreCartone(MatCode(layer)) * PercPrimoTaglio(MatCode(layer)) / 100
                    End If
                    StepToCut = 1

                    If Fpos1 = -100 AndAlso Not isFixedTool(TestaPerEsterna) Then
                        Fucode = TestaPerEsterna()
                        Fpos1 = CalcolaPosizionePomello(TestaPerEsterna, MatCode(layer), LayerFaceDown(layer), TypeOfCut.Normal)
                        Ppos1 = CalcolaPosizionePOMELLONE(TestaPerEsterna, MatCode(layer), LayerFaceDown(layer), TypeOfCut.Normal)
                    End If
                    If Fpos2 = -100 AndAlso isFixedTool(TestaPerEsterna) Then
                        Fpos2 = CalcolaPosizionePomello(TestaPerEsterna, MatCode(layer), LayerFaceDown(layer), TypeOfCut.Normal)
                        Ppos2 = CalcolaPosizionePOMELLONE(TestaPerEsterna, MatCode(layer), LayerFaceDown(layer), TypeOfCut.Normal)
                    End If
                End If
                ' Reaching this point with all four values set ends the layer loop, and the check
                ' after it ends the cycle loop.
                If Fpos1 <> -100 And Fpos2 <> -100 And Ppos1 <> -100 And Ppos2 <> -100 Then Exit For
            Next
            If Fpos1 <> -100 And Fpos2 <> -100 And Ppos1 <> -100 And Ppos2 <> -100 Then Exit For
        Next
        'Anticipo del taglio esterna per i profili L

        If TagliaEsterna(StazioneAttiva) And Stacked() Then
            ' After the scan, a stacked external cut fills any slot still empty, using the stack
            ' difference between the top cutting layer and the layer below the lowest cutting
            ' layer.
            If isFixedTool(TestaPerEsterna) Then
                If Fpos2 = -100 Then
                    Fpos2 = CalcolaPosizionePomelloStack(MaxCuttingLayer(), TestaPerEsterna) - CalcolaPosizionePomelloStack(MinCuttingLayer() - 1, TestaPerEsterna)
                    Ppos2 = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer(), TestaPerEsterna)

                End If
            Else
                If Fpos1 = -100 Then
                    Fucode = TestaPerEsterna()
                    Fpos1 = CalcolaPosizionePomelloStack(MaxCuttingLayer(), TestaPerEsterna) - CalcolaPosizionePomelloStack(MinCuttingLayer() - 1, TestaPerEsterna)
                    Ppos1 = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer(), TestaPerEsterna)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns a whole-number Pomello setting for a manual Pomello, from the thickness of the stack
    ''' from MinCuttingLayer up to layer l, or -100 on other machines. Callers subtract two results.
    ''' If both are -100 the difference is 0, which no longer counts as the sentinel.
    ''' </summary>
    Function CalcolaPosizionePomelloStack(ByVal l As Integer, ByVal Ucode As String, Optional ByVal ct As TypeOfCut = TypeOfCut.ESTERNA) As Double
        ' The accessory code is read from the full tool code before it is cut down to its base
        ' code. A missing accessory leaves AccessoryLength at 0.
        Dim ec As String = VStudioClass.Utility.GetAccessoryCodeByToolCode(Ucode)
        Ucode = ToolCodeBase(Ucode)
        Dim AccessoryLength As Double
        Dim ta As ToolAccessories = ListaToolAccessories.Find(Function(x As ToolAccessories) x.Code = ec)
        If Not ta Is Nothing Then
            AccessoryLength = ta.Lenght
        End If
        Dim sum As Double = 0

        ' Applies only to POMELLOMANUALE and POMELLOMOTOCONMANUALE machines.
        If Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.POMELLOMANUALE Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.POMELLOMOTOCONMANUALE Then
            If MinCuttingLayer() = l Then
                ' When l is the lowest cutting layer, only that layer's thickness is used, and
                ' unlike the summed case below, BladeOffset is left out. Adding 0.99 before CInt
                ' pushes most fractions up. For example, 31.2 becomes 32.19 and then 32.
                Return CInt(SpessoreCartone(MatCode(l)) * 10 + GetToolByCode(Ucode).ZeroBlade - AccessoryLength + 0.99)
            ElseIf l <= 0 Then
                ' A layer index of 0 or less gives 0, so a stack difference taken from the first
                ' layer keeps the full value of the upper call.
                Return 0
            Else
                ' If l is below MinCuttingLayer but still positive, this loop runs zero times. The
                ' result then holds only the blade, accessory and offset terms, so subtracting it
                ' removes the ZeroBlade and accessory length already in the upper call.
                For i As Integer = MinCuttingLayer() To l
                    sum += SpessoreCartone(MatCode(i))
                Next

                ' Thicknesses are multiplied by 10 before the tool's ZeroBlade, the accessory
                ' length and the material BladeOffset are added.
                Return CInt(sum * 10 + GetToolByCode(Ucode).ZeroBlade - AccessoryLength + Me.BladeOffset(MatCode(l), Ucode) + 0.99)
            End If
        End If
        Return -100
    End Function

    ''' <summary>
    ''' Returns the POMELLONE setting for layer l on POMELLONEMOTORIZZATO or POMELLOMOTOCONMANUALE
    ''' machines, or -100 otherwise. The cut type ct selects the correction row in the material
    ''' database.
    ''' </summary>
    Function CalcolaPosizionePOMELLONEStack(ByVal l As Integer, ByVal Ucode As String, Optional ByVal ct As TypeOfCut = TypeOfCut.ESTERNA) As Double
        Dim AccessoryLength As Double

        Dim err As String
        Dim c As Integer
        ' A motorised POMELLONE divides the value by LIMITE_VELOCITA_LINEARE and keeps two
        ' decimals. Otherwise the divisor is 1 and the result is a whole number.
        If Machine.PomelloneMotorizzato Then
            err = "0.00"
            c = LIMITE_VELOCITA_LINEARE
        Else
            err = "0"
            c = 1
        End If

        If Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.POMELLONEMOTORIZZATO Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.POMELLOMOTOCONMANUALE Then
            Dim ta As ToolAccessories = ListaToolAccessories.Find(Function(x As ToolAccessories) x.Code = VStudioClass.Utility.GetAccessoryCodeByToolCode(Ucode))
            ' The accessory length is counted only when the base tool does not have
            ' BladeAdjustMessage set. Otherwise it stays 0.
            If Not ta Is Nothing And Not GetToolByCode(ToolCodeBase(Ucode)).BladeAdjustMessage Then
                AccessoryLength = ta.Lenght
            End If

            ' The head depth correction depends on material, base tool, cut type, the face (up or
            ' down) of layer l, and the accessory.
            Dim mdbc As MatDBCorrections = MDBCFinder(MatCode(l), ToolCodeBase(Ucode), ct, IIf(LayerFaceDown(l), "FaceDOWN", "FaceUP"), VStudioClass.Utility.GetAccessoryCodeByToolCode(Ucode))

            ' The sum of ProtectionThickness, accessory length minus ZeroHeadDepth,
            ' OffsetPOMELLONE and the correction is first rounded to an integer string, then
            ' divided by c and formatted again. For example, with c = 1 a sum of 123.4 becomes
            ' "123", then 123.
            Return Format(Format(VSettings.ProtectionThickness + (AccessoryLength - GetToolByCode(Ucode).ZeroHeadDepth) + Me.OffsetPOMELLONE(MatCode(l), Ucode) + mdbc.HeadDepthCorrection, "0") / c, err)

        End If

        ' Machines with only a manual Pomello get -100, which callers read as "not set".
        Return -100

    End Function

End Class
