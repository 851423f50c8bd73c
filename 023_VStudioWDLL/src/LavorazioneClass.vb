' Decides, for each machining step, which machine head carries a tool and where its head knob and
' blade knob must be set, and records each head setup as a HeadsConfig in WorkingConfigurations.
' ConfigurazioneTeste reads and rewrites the running head state passed as _lastconfig. It first
' computes target knob positions from the layer and the stacking mode. It then reuses the tool's
' current head, fits the tool into a free or freed head, or opens a new configuration keyed by
' Counter. MessaggisticaTeste later looks a configuration up by that same code and hands a copy to
' ShowToolMessage. A knob position of -1000 marks a knob whose adjustment is not to be reported.
Imports System.Math
Imports VStudioClass

Partial Public Class Lavorazione

#Region " Messaggistica Teste "

    ''' <summary>
    ''' Places ToolCode for step Counter. A negative Lay means an external autocycle on layer
    ''' Abs(Lay). _lastconfig and WorkingConfigurations are changed in place. It throws CNCException
    ''' 36 when an external tool fits no head.
    ''' </summary>
    Private Sub ConfigurazioneTeste(ByVal Counter As Integer, ByVal ToolCode As String, ByVal Lay As Integer, ByVal CutType As VStudioClass.EnumClass.TypeOfCut, ByVal _lastconfig As HeadsConfig)

        'Calcolo Profondità e Altezza lama in base all'ordine di lavorazione
        Dim _ExternalAutocicle As Boolean = False
        ' The sign of Lay carries the external-autocycle flag, so Lay must be made positive before
        ' it is used as a layer index.
        If Lay < 0 Then
            _ExternalAutocicle = True
            Lay = Abs(Lay)
        End If
        Dim HeadNumber As Integer = -100

        ' The test inside does not use i, so it acts as one lookup. With an empty
        ' HeadsConfiguration it is skipped and HeadNumber stays -100, which later counts as "tool
        ' not on any head".
        For i = 0 To _lastconfig.HeadsConfiguration.Count - 1
            If _lastconfig.ContieneTool(ToolCode) Then
                HeadNumber = _lastconfig.ConfigurazioneTool(ToolCode).HeadNumber
                ' From here on ToolCode holds the full code from the head entry, and every later
                ' GetToolByCode, ToolCodeBase and new HeadConfig uses it.
                ToolCode = _lastconfig.ConfigurazioneTool(ToolCode).FullToolCode
                Exit For
            End If
        Next

        Dim PosHeadKnob As Double
        Dim PosBladeKnob As Double
        Dim CartoneSpesso As Double

        ' For an external autocycle on a stacked job, or with ExternalAutocicleAtEnd, the knobs
        ' follow the whole stack rather than the single layer.
        If _ExternalAutocicle Then
            If Stacked() Or VSettings.ExternalAutocicleAtEnd Then

                ' Adds up the thickness of the layers below the first cutting layer, that is
                ' layers 1 to MinCuttingLayer()-1.
                For j As Integer = 1 To MinCuttingLayer() - 1
                    CartoneSpesso += SpessoreCartone(MatCode(j))
                Next
                If CartoneSpesso > 0 Then
                    ' Scales by ten and rounds up. A sum of 1.23 gives 12.3+0.99=13.29, so 13. A
                    ' sum of exactly 1.2 gives 12.99, also 13, so an exact tenth still moves up by
                    ' one.
                    CartoneSpesso = CInt(CartoneSpesso * 10 + 0.99)
                End If
                ' The blade knob is lowered by the thickness of the uncut layers. The head knob
                ' keeps the stack position of the top cutting layer.
                PosBladeKnob = CalcolaPosizionePomelloStack(MaxCuttingLayer(), ToolCode, VStudioClass.EnumClass.TypeOfCut.Normal) - CartoneSpesso
                PosHeadKnob = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer(), ToolCode, VStudioClass.EnumClass.TypeOfCut.Normal)

            Else
                ' Without stacking, the external cycle uses the per-layer positions of layer Lay,
                ' like a normal cut.
                PosHeadKnob = CalcolaPosizionePOMELLONE(ToolCode, MatCode(Lay), LayerFaceDown(Lay, StazioneInesistente), CutType, False)
                PosBladeKnob = CalcolaPosizionePomello(ToolCode, MatCode(Lay), LayerFaceDown(Lay, StazioneInesistente), CutType, False)
            End If
        Else

            ' VB Or/And evaluate both sides, and And binds tighter than Or. Stack positions are
            ' used only for a bottom-up stacked job with a Normal, Scoring or Perforation cut;
            ' every other case takes the per-layer positions.
            If _BottomUp = False Or (_BottomUp = True And Not Stacked()) Or (CutType <> VStudioClass.EnumClass.TypeOfCut.Normal And CutType <> VStudioClass.EnumClass.TypeOfCut.Scoring And CutType <> VStudioClass.EnumClass.TypeOfCut.Perforation) Then
                PosHeadKnob = CalcolaPosizionePOMELLONE(ToolCode, MatCode(Lay), LayerFaceDown(Lay, StazioneInesistente), CutType, False)
                PosBladeKnob = CalcolaPosizionePomello(ToolCode, MatCode(Lay), LayerFaceDown(Lay, StazioneInesistente), CutType, False)
            Else
                ' _dist is the thickness of the layers from MinCuttingLayer() up to just below
                ' Lay. It stays 0 for Lay 0 or for Lay at or below the first cutting layer.
                Dim _dist As Double
                If Lay > 0 Then

                    Dim minlayer As Integer = MinCuttingLayer()

                    For j As Integer = minlayer To Lay - 1
                        _dist += SpessoreCartone(MatCode(j))

                    Next
                End If

                If _dist > 0 Then
                    _dist = CInt(_dist * 10 + 0.99)
                End If

                ' The blade knob is offset by _dist, rounded as above. For example, a sum of 0.45
                ' gives 4.5+0.99=5.49, so 5, and the blade knob becomes the stack position minus
                ' 5.
                PosBladeKnob = CalcolaPosizionePomelloStack(MaxCuttingLayer(), ToolCode, CutType) - _dist
                ' For a BladeOff tool, the head knob moves the opposite way by the same amount.
                ' With the 0.45 example, that is the stack position plus 5.
                If GetToolByCode(ToolCodeBase(ToolCode)).BladeOff Then
                    PosHeadKnob = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer(), ToolCode, CutType) + _dist
                Else
                    PosHeadKnob = CalcolaPosizionePOMELLONEStack(MaxCuttingLayer(), ToolCode, CutType)
                End If

            End If
        End If

        ' CheckPDA set to True means the final block below must open a new configuration for this
        ' step.
        Dim CheckPDA As Boolean = False
        'Controllo se il tool e' montato su una testa
        If HeadNumber > 0 Then
            ' The tool is already mounted on head HeadNumber, so this step is not treated as an
            ' external autocycle.
            _ExternalAutocicle = False
            'Controllo se devo eseguire il check della posizione dei pomelli
            'Elimino il pomello dalla macchina
            '#18 OPT
            Dim _tool As Tools = GetToolByCode(ToolCode)

            ' The head knob is blanked to -1000 when its message is suppressed by the tool or the
            ' settings, when the machine has no adjustment knob, or when the big knob is
            ' motorized.
            If _tool.IgnoreHeadDepthMessage Or VSettings.IgnoreHeadDepthMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Nessuno Or Machine.PomelloneMotorizzato Then
                PosHeadKnob = -1000
            End If

            ' The blade knob is blanked when the tool asks for no blade message, or when the knob
            ' is motor-driven.
            If Not _tool.BladeAdjustMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Motore Then
                PosBladeKnob = -1000
            End If

            'Aggiunto per #661
            If PosHeadKnob <> _lastconfig.ConfigurazioneTesta(HeadNumber, True).HeadKnobPosition And Not GetToolByCode(ToolCode).IgnoreHeadDepthMessage And Not VSettings.IgnoreHeadDepthMessage And Not Machine.PomelloneMotorizzato Then
                ' The head knob target differs from the value stored for this head, and neither
                ' the tool, the settings nor a motorized knob suppresses it.
                CheckPDA = True
            End If

            ' The same comparison for the blade knob, applied only when the tool wants blade
            ' adjustment messages.
            If PosBladeKnob <> _lastconfig.ConfigurazioneTesta(HeadNumber, True).BladeKnobPosition And GetToolByCode(ToolCode).BladeAdjustMessage Then
                CheckPDA = True
            End If

            ' A knob change on a head not yet Used in the current state can be absorbed without a
            ' new configuration. If the head is already Used, CheckPDA stays True and the final
            ' block handles it.
            If CheckPDA Then

                'controllo che il nuovo comando non abbia posizionato il pomelloneche è già stato allineato da un altro tool
                If _lastconfig.ConfigurazioneTesta(HeadNumber, True).Used = False Then
                    ' With at least one configuration open, the new positions are merged into the
                    ' last one rather than starting a new step.
                    If WorkingConfigurations.Count > 0 Then

                        'Modificata in $ModRev025
                        CheckPDA = False

                        'Bug #1274 Modificato posizionamento Pomello per contiunare a lavorare
                        'Modificato in $ModRev025b
                        _lastconfig.ConfigurazioneTesta(HeadNumber, False).BladeKnobPosition = PosBladeKnob
                        ' The stored head entry is updated and flagged Used, so a later tool on
                        ' this head within the same setup triggers a new configuration.
                        _lastconfig.ConfigurazioneTesta(HeadNumber, False).HeadKnobPosition = PosHeadKnob
                        _lastconfig.ConfigurazioneTesta(HeadNumber, False).Used = True
                        ' The updated head is appended to the newest working configuration so that
                        ' it carries the knob change.
                        WorkingConfigurations(WorkingConfigurations.Count - 1).HeadsConfiguration.Add(New _
                            HeadConfig(HeadNumber, _lastconfig.ConfigurazioneTesta(HeadNumber, True).HeadType, _tool.ToolColor, ToolCode, ToolCodeBase(ToolCode), _
                                       VStudioClass.Utility.GetAccessoryCodeByToolCode(ToolCode), _tool.ToolDescription, PosHeadKnob, PosBladeKnob, _ExternalAutocicle))

                    Else
                        'Creo la prima configurazione
                        Dim cfg As New HeadConfig(HeadNumber, _
                                                  _lastconfig.ConfigurazioneTesta(HeadNumber, True).HeadType, _tool.ToolColor, ToolCode, ToolCodeBase(ToolCode), VStudioClass.Utility.GetAccessoryCodeByToolCode(ToolCode), _tool.ToolDescription, PosHeadKnob, PosBladeKnob, False)
                        ' No configuration exists yet, so this one becomes the first, keyed by
                        ' Counter.
                        Dim Conf As New HeadsConfig
                        Conf.HeadsConfigCode = Counter
                        Conf.HeadsConfiguration.Add(cfg)


                        ' Rebuilds _lastconfig with the new head first. Any old entry with the
                        ' same head number is left out, so cfg replaces it.
                        Dim _tmpclist As New List(Of HeadConfig)

                        For Each h As HeadConfig In _lastconfig.HeadsConfiguration
                            If Not Conf.ContieneTesta(h.HeadNumber) Then
                                _tmpclist.Add(h)
                            End If
                        Next

                        'inserisci prima quelle settate

                        _lastconfig.HeadsConfiguration.Clear()

                        ' The configured head goes first so that it leads the running state.
                        _lastconfig.HeadsConfiguration.Add(cfg)

                        For Each h As HeadConfig In _tmpclist
                            ' Every other head is reset to not Used, because the new configuration
                            ' starts a fresh setup.
                            h.Used = False
                            _lastconfig.HeadsConfiguration.Add(h)

                        Next


                        'Aggiungo la configurazione a quelle da eseguire
                        WorkingConfigurations.Add(Conf)
                        ' The configuration has already been recorded here, so the final block
                        ' must not add another.
                        CheckPDA = False
                    End If
                End If
            End If


        Else
            ' The tool is on no head, so it is handled as an external autocycle unless a head is
            ' found for it below.
            _ExternalAutocicle = True
            'Controllo se posso usare un altra testa
            Dim _exists As Boolean = False
            'Bug #1258
            If WorkingConfigurations.Count = 0 Then
                ' With no configuration yet, the final block creates the first one through its
                ' external-autocycle path.
                CheckPDA = True
            Else
                ' With exactly two configurations, the code first tries to fit the tool into the
                ' first one (index 0).
                If WorkingConfigurations.Count = 2 Then
                    Dim ToolHeadIndex As Integer = -1
                    Dim ToolHeadCounter As Boolean = False
                    Dim _tp1 As Boolean
                    ' A head counts as taken when configuration 0 has it Used, or when it is a
                    ' fixed-tools head. The fixed check sits inside the For Each, so it applies
                    ' only when configuration 0 has at least one entry.
                    For j As Integer = 1 To Machine.ToolHolders

                        For Each h2 As HeadConfig In WorkingConfigurations(0).HeadsConfiguration
                            If h2.HeadNumber = j And h2.Used Or Machine.FixedToolsHead.Contains(j) Then _tp1 = True
                        Next

                        If Not _tp1 Then
                            ' Records that at least one untaken head exists, even if it cannot
                            ' hold this tool. This is what enables the relocation attempt below.
                            ToolHeadCounter = True
                            ' Heads are numbered from 1 while Tool_Head is zero-based. The head
                            ' must accept the tool's base code and must not be in MachinePreset.
                            If Machine.Tool_Head(j - 1).Contains(ToolCodeBase(ToolCode)) Then
                                If Not MachinePreset.ContieneTesta(j) Then
                                    ToolHeadIndex = j
                                    Exit For
                                End If
                            End If
                        End If
                        ' Reset for the next head, because _tp1 is declared outside the loop.
                        _tp1 = False
                    Next

                    ' The chosen head must also be absent from the running state, otherwise it
                    ' would hold two entries.
                    If ToolHeadIndex <> -1 And Not _lastconfig.ContieneTesta(ToolHeadIndex) Then

                        'Bug #1274: Modificato calcolo posizione testa
                        Dim _tool As Tools = GetToolByCode(ToolCode)

                        If _tool.IgnoreHeadDepthMessage Or VSettings.IgnoreHeadDepthMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Nessuno Or Machine.PomelloneMotorizzato Then
                            PosHeadKnob = -1000
                        End If

                        If Not _tool.BladeAdjustMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Motore Then
                            PosBladeKnob = -1000
                        End If

                        ' The same new head entry goes into both the running state and
                        ' configuration 0, keeping the two in step.
                        _lastconfig.HeadsConfiguration.Add(New HeadConfig(ToolHeadIndex, "I", _tool.ToolColor, ToolCode, ToolCodeBase(ToolCode), VStudioClass.Utility.GetAccessoryCodeByToolCode(ToolCode), _
                                                                   _tool.ToolDescription, PosHeadKnob, PosBladeKnob, _ExternalAutocicle))
                        WorkingConfigurations(0).HeadsConfiguration.Add(New HeadConfig(ToolHeadIndex, "I", _tool.ToolColor, ToolCode, ToolCodeBase(ToolCode), VStudioClass.Utility.GetAccessoryCodeByToolCode(ToolCode), _
                                                                                              _tool.ToolDescription, PosHeadKnob, PosBladeKnob, _ExternalAutocicle))
                        _exists = True
                    ElseIf ToolHeadCounter Then
                        ' No free head can take the tool directly. The code tries to move a tool
                        ' that sits on a suitable head to a free one, then puts the new tool on
                        ' the vacated head.
                        Dim free As New List(Of Integer)
                        For j As Integer = 1 To Machine.ToolHolders
                            'Bug #1274 Modificata logica di determinazione delle teste libere
                            If Not WorkingConfigurations(0).ContieneTesta(j) And Not _lastconfig.ContieneTesta(j) And Not Machine.FixedToolsHead.Contains(j) Then free.Add(j)
                        Next
                        For j As Integer = 1 To Machine.ToolHolders
                            For Each h2 As HeadConfig In WorkingConfigurations(0).HeadsConfiguration
                                If h2.HeadNumber = j And Not Machine.FixedToolsHead.Contains(j) Then
                                    ' Only "I" type, non-fixed heads able to hold the new tool's
                                    ' base code are candidates to be vacated.
                                    If Machine.Tool_Head(j - 1).Contains(ToolCodeBase(ToolCode)) And h2.HeadType = "I" Then
                                        For k As Integer = 0 To free.Count - 1
                                            ' The free head must accept the code of the tool being
                                            ' moved, here checked against h2.ToolCode.
                                            If Machine.Tool_Head(free(k) - 1).Contains(h2.ToolCode) Then
                                                ' HeadNumber is changed before clone, so the copy
                                                ' added carries the new number while the original
                                                ' entry is removed.
                                                h2.HeadNumber = free(k)
                                                WorkingConfigurations(0).HeadsConfiguration.Add(h2.clone)
                                                ' This changes the list that the enclosing For Each
                                                ' walks. The Exit For on every enclosing loop that
                                                ' follows at once stops the walk before it can
                                                ' continue over the changed list.
                                                WorkingConfigurations(0).HeadsConfiguration.Remove(h2)
                                                Dim _Hc As HeadConfig = _lastconfig.ConfigurazioneTesta(j, False)
                                                ' The running state's entry for the vacated head is
                                                ' renumbered too, so both lists agree on where the
                                                ' moved tool sits.
                                                If Not _Hc Is Nothing Then _Hc.HeadNumber = free(k)

                                                'Bug #1817 In caso di riposizionamento ricalcolare la lunghezza utensile
                                                Dim _tool As Tools = GetToolByCode(ToolCode)
                                                ' Knob positions are blanked again for the tool now
                                                ' placed on the vacated head j.
                                                If _tool.IgnoreHeadDepthMessage Or VSettings.IgnoreHeadDepthMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Nessuno Or Machine.PomelloneMotorizzato Then
                                                    PosHeadKnob = -1000
                                                End If
                                                If Not _tool.BladeAdjustMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Motore Then
                                                    PosBladeKnob = -1000
                                                End If

                                                _lastconfig.HeadsConfiguration.Add(New HeadConfig(j, "I", _tool.ToolColor, _
                                                            ToolCode, ToolCodeBase(ToolCode), VStudioClass.Utility.GetAccessoryCodeByToolCode(ToolCode), _tool.ToolDescription, PosHeadKnob, PosBladeKnob, _ExternalAutocicle))
                                                WorkingConfigurations(0).HeadsConfiguration.Add(New HeadConfig(j, "I", _tool.ToolColor, ToolCode, ToolCodeBase(ToolCode), VStudioClass.Utility.GetAccessoryCodeByToolCode(ToolCode), _
                                                                                                      _tool.ToolDescription, PosHeadKnob, PosBladeKnob, _ExternalAutocicle))
                                                ' A successful move ends every loop and skips the
                                                ' fallback search below.
                                                _exists = True
                                                CheckPDA = False
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                                If _exists Then Exit For
                            Next
                            If _exists Then Exit For
                        Next
                    End If
                End If
                ' Fallback, reached when the count of configurations is not two or when the
                ' two-configuration attempt failed. The same search runs against the running
                ' state, and results go into the last configuration.
                If Not _exists Then
                    Dim ToolHeadIndex As Integer = -1
                    Dim ToolHeadCounter As Boolean = False
                    Dim _tp1 As Boolean
                    ' Same taken/free test as above, but checked against _lastconfig instead of
                    ' configuration 0.
                    For j As Integer = 1 To Machine.ToolHolders

                        For Each h2 As HeadConfig In _lastconfig.HeadsConfiguration
                            If h2.HeadNumber = j And h2.Used Or Machine.FixedToolsHead.Contains(j) Then _tp1 = True
                        Next

                        If Not _tp1 Then
                            ToolHeadCounter = True
                            If Machine.Tool_Head(j - 1).Contains(ToolCodeBase(ToolCode)) Then
                                If Not MachinePreset.ContieneTesta(j) Then
                                    ToolHeadIndex = j
                                    Exit For
                                End If
                            End If
                        End If
                        _tp1 = False
                    Next
                    ' A suitable free head was found, so the tool is placed there without a new
                    ' configuration.
                    If ToolHeadIndex <> -1 Then
                        'Bug #1274: Modificato calcolo posizione testa
                        Dim _tool As Tools = GetToolByCode(ToolCode)

                        If _tool.IgnoreHeadDepthMessage Or VSettings.IgnoreHeadDepthMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Nessuno Or Machine.PomelloneMotorizzato Then
                            PosHeadKnob = -1000
                        End If

                        If Not _tool.BladeAdjustMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Motore Then
                            PosBladeKnob = -1000
                        End If

                        _lastconfig.HeadsConfiguration.Add(New HeadConfig(ToolHeadIndex, "I", _tool.ToolColor, _
                                                                          ToolCode, ToolCodeBase(ToolCode), _
                                                                          VStudioClass.Utility.GetAccessoryCodeByToolCode(ToolCode), _tool.ToolDescription, PosHeadKnob, PosBladeKnob, _ExternalAutocicle))
                        ' The new entry joins the newest configuration, not configuration 0.
                        WorkingConfigurations(WorkingConfigurations.Count - 1).HeadsConfiguration.Add(New HeadConfig(ToolHeadIndex, "I", _tool.ToolColor, ToolCode, ToolCodeBase(ToolCode), VStudioClass.Utility.GetAccessoryCodeByToolCode(ToolCode), _
                                                                                                                               _tool.ToolDescription, PosHeadKnob, PosBladeKnob, _ExternalAutocicle))
                    Else
                        ' No direct fit was found. A new configuration is needed unless the
                        ' relocation below succeeds.
                        CheckPDA = True

                        If ToolHeadCounter Then
                            Dim free As New List(Of Integer)
                            ' Free heads here are those absent from the running state and not
                            ' fixed. Configuration 0 is not consulted.
                            For j As Integer = 1 To Machine.ToolHolders
                                'Bug #1274 Modificata logica di determinazione delle teste libere
                                If Not _lastconfig.ContieneTesta(j) And Not Machine.FixedToolsHead.Contains(j) Then free.Add(j)
                            Next
                            For j As Integer = 1 To Machine.ToolHolders
                                For Each h2 As HeadConfig In _lastconfig.HeadsConfiguration
                                    If h2.HeadNumber = j And Not Machine.FixedToolsHead.Contains(j) Then
                                        If Machine.Tool_Head(j - 1).Contains(ToolCodeBase(ToolCode)) And h2.HeadType = "I" Then
                                            For k As Integer = 0 To free.Count - 1
                                                If Machine.Tool_Head(free(k) - 1).Contains(h2.ToolCode) Then
                                                    ' Renumber, add the copy, then remove the original,
                                                    ' as in the two-configuration case. The exits that
                                                    ' follow stop the For Each over this same list.
                                                    h2.HeadNumber = free(k)
                                                    _lastconfig.HeadsConfiguration.Add(h2.clone)
                                                    _lastconfig.HeadsConfiguration.Remove(h2)

                                                    'Bug #1817 In caso di riposizionamento ricalcolare la lunghezza utensile
                                                    Dim _tool As Tools = GetToolByCode(ToolCode)
                                                    If _tool.IgnoreHeadDepthMessage Or VSettings.IgnoreHeadDepthMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Nessuno Or Machine.PomelloneMotorizzato Then
                                                        PosHeadKnob = -1000
                                                    End If
                                                    If Not _tool.BladeAdjustMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Motore Then
                                                        PosBladeKnob = -1000
                                                    End If


                                                    _lastconfig.HeadsConfiguration.Add(New HeadConfig(j, "I", _tool.ToolColor, _
                                                            ToolCode, ToolCodeBase(ToolCode), VStudioClass.Utility.GetAccessoryCodeByToolCode(ToolCode), _tool.ToolDescription, PosHeadKnob, PosBladeKnob, _ExternalAutocicle))
                                                    WorkingConfigurations(WorkingConfigurations.Count - 1).HeadsConfiguration.Add(New HeadConfig(j, "I", _tool.ToolColor, ToolCode, ToolCodeBase(ToolCode), VStudioClass.Utility.GetAccessoryCodeByToolCode(ToolCode), _
                                                                                                                               _tool.ToolDescription, PosHeadKnob, PosBladeKnob, _ExternalAutocicle))
                                                    ' Relocation worked, so no new configuration is
                                                    ' needed.
                                                    CheckPDA = False
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' CheckPDA doubles as the success flag that breaks out of the
                                    ' nested loops.
                                    If Not CheckPDA Then Exit For
                                Next


                                If Not CheckPDA Then Exit For
                            Next
                        End If
                    End If
                End If
            End If

        End If

        ' Opens a new configuration for this step, either for the mounted head whose knobs must
        ' change or for an external tool.
        If CheckPDA Then
            'Messaggio eliminazione dalla macchina
            Dim _conf As HeadsConfig
            ' HeadNumber > 0 here, so the head entry comes from _lastconfig and is found.
            If Not _ExternalAutocicle Then
                Dim _Head As HeadConfig
                For Each t As HeadConfig In _lastconfig.HeadsConfiguration
                    If t.HeadNumber = HeadNumber Then
                        ' A copy is taken so the new configuration and the rebuilt running state
                        ' share this entry, not the old one.
                        _Head = t.clone
                        Exit For
                    End If
                Next
                'Bug #1921
                Dim _tool As Tools = GetToolByCode(ToolCode)
                If _tool.IgnoreHeadDepthMessage Or VSettings.IgnoreHeadDepthMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Nessuno Or Machine.PomelloneMotorizzato Then
                    PosHeadKnob = -1000
                End If
                If Not _tool.BladeAdjustMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Motore Then
                    PosBladeKnob = -1000
                End If
                _Head.HeadKnobPosition = PosHeadKnob
                _Head.BladeKnobPosition = PosBladeKnob
                ' MontatoTool takes the external flag, which is False on this path.
                _Head.MontatoTool = _ExternalAutocicle

                ' The configuration holds only this head and is keyed by Counter, which is the key
                ' MessaggisticaTeste searches.
                _conf = New HeadsConfig
                _conf.HeadsConfigCode = Counter
                _conf.HeadsConfiguration.Add(_Head)

                'undo list#23
                Dim _tmpclist As New List(Of HeadConfig)

                ' Rebuilds the running state with this head first and all others reset to not
                ' Used, as in the first-configuration case.
                For Each h As HeadConfig In _lastconfig.HeadsConfiguration
                    If Not _conf.ContieneTesta(h.HeadNumber) Then
                        _tmpclist.Add(h)
                    End If
                Next


                'inserisci prima quelle settate

                _lastconfig.HeadsConfiguration.Clear()

                _lastconfig.HeadsConfiguration.Add(_Head)

                For Each h As HeadConfig In _tmpclist
                    h.Used = False
                    _lastconfig.HeadsConfiguration.Add(h)

                Next

                ' The new configuration is appended, so the newest one is always last.
                WorkingConfigurations.Add(_conf)

            Else
                ' Picks the first head that accepts the base code and is not in MachinePreset.
                ' Unlike the earlier scans, it ignores Used flags and fixed heads.
                Dim ToolHeadIndex As Integer = -1
                For j As Integer = 1 To Machine.ToolHolders
                    If Machine.Tool_Head(j - 1).Contains(ToolCodeBase(ToolCode)) Then
                        If Not MachinePreset.ContieneTesta(j) Then
                            ToolHeadIndex = j
                            Exit For
                        End If
                    End If
                Next

                ' ToolHeadIndex stays -1 when no head qualifies, and that leads to the exception
                ' below.
                If ToolHeadIndex > 0 Then

                    'Bug #1274: Modificato calcolo posizione testa
                    Dim _tool As Tools = GetToolByCode(ToolCode)

                    If _tool.IgnoreHeadDepthMessage Or VSettings.IgnoreHeadDepthMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Nessuno Or Machine.PomelloneMotorizzato Then
                        PosHeadKnob = -1000
                    End If

                    If Not _tool.BladeAdjustMessage Or Machine.PomelloRegolazione = VStudioClass.EnumClass.TipoPomello.Motore Then
                        PosBladeKnob = -1000
                    End If

                    ' The external tool's head entry is built with the blanked knob positions and
                    ' the external flag.
                    Dim ExternalAutocicleHead As New HeadConfig(ToolHeadIndex, "I", _tool.ToolColor, _
                                                                ToolCode, ToolCodeBase(ToolCode), _
                                                                VStudioClass.Utility.GetAccessoryCodeByToolCode(ToolCode), _tool.ToolDescription, PosHeadKnob, PosBladeKnob, _ExternalAutocicle)
                    _conf = New HeadsConfig
                    _conf.HeadsConfigCode = Counter
                    _conf.HeadsConfiguration.Add(ExternalAutocicleHead)


                    Dim _tmpclist As New List(Of HeadConfig)

                    For Each h As HeadConfig In _lastconfig.HeadsConfiguration
                        If Not _conf.ContieneTesta(h.HeadNumber) Then
                            _tmpclist.Add(h)
                        End If
                    Next


                    'inserisci prima quelle settate

                    _lastconfig.HeadsConfiguration.Clear()

                    ' Any existing entry for this head number was left out above, so this entry
                    ' replaces it.
                    _lastconfig.HeadsConfiguration.Add(ExternalAutocicleHead)

                    For Each h As HeadConfig In _tmpclist
                        h.Used = False
                        _lastconfig.HeadsConfiguration.Add(h)

                    Next
                    ' The external tool's configuration becomes the newest one.
                    WorkingConfigurations.Add(_conf)


                Else
                    ' No head on the machine accepts this tool, so the step cannot be set up and
                    ' error 36 is raised with the tool code.
                    Throw New CNCException(36, ToolCode, "")

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the tool message for the configuration recorded under code count.
    ''' </summary>
    Private Sub MessaggisticaTeste(ByVal count As Integer)
        'Controllo se è necessario visualizzare il messaggio 
        Dim confindex As Integer = WorkingConfigurations.FindIndex(Function(conf1 As HeadsConfig) (conf1.HeadsConfigCode = count))

        ' Skips both "not found" (-1) and the first configuration (index 0), so only later
        ' configurations produce a message.
        If confindex > 0 Then

            ' A copy is passed so ShowToolMessage cannot alter the stored configuration.
            ShowToolMessage(WorkingConfigurations(confindex).clone, False)

        End If

    End Sub

#End Region

End Class
