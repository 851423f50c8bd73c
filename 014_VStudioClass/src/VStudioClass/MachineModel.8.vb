' Reads machine model definitions from an XML file and turns them into a list of MachineModel
' objects. GetMachineList first resolves the path, then calls AggiornaStruttura on it, then loads
' the document and maps every MachineModels element to a new model in one LINQ query. The query
' converts each child element's text with CBool, CInt, CLng, Val, Double.Parse and the get...
' converters. Any failure in that stage goes to a message box and leaves the list empty. A second
' pass over the result turns each model's Tool_Head text into nested lists of strings.
Imports System.Xml.Serialization
Namespace VStudioClass
Partial Public Class MachineModel
    ''' <summary>
    ''' Percorso may name the XML file itself or the folder that holds it. The result is never
    ''' Nothing: it is either the empty list created below or the list built by the query. Most
    ''' errors are shown to the user in a message box rather than thrown. A Nothing path is an
    ''' exception, because ToUpper runs before the Try and its exception reaches the caller. An
    ''' exception from the Tool_Head pass after the Try also reaches the caller.
    ''' </summary>
    Public Shared Function GetMachineList(ByVal Percorso As String) As List(Of MachineModel)
        ' This empty list is what the caller gets when anything inside the Try fails. The query's
        ' result is assigned only after ToList has built every model, so a failure partway through
        ' never leaves a partial list here.
        Dim machines As New List(Of MachineModel)
        ' The extension test ignores case because both sides are upper-case, so "Models.xml" and
        ' "MODELS.XML" are both taken as file paths. Any other ending, including a different
        ' extension, is treated as a folder.
        If Not (Percorso.ToUpper.EndsWith(".XML")) Then
            ' A separator is always added, so "C:\cfg" becomes "C:\cfg\machinemodels.xml". A
            ' folder passed with a trailing backslash, such as "C:\cfg\", becomes
            ' "C:\cfg\\machinemodels.xml" with two backslashes.
            Percorso &= "\machinemodels.xml"
        End If
        ' The Try covers AggiornaStruttura, XDocument.Load and the whole query. A missing file,
        ' malformed XML, a missing child element or an unconvertible value all end in the same
        ' handler.
        Try
            ' AggiornaStruttura runs with the already resolved path and before the document is
            ' loaded. If it throws, the load and the query are skipped and the method returns an
            ' empty list.
            AggiornaStruttura(Percorso)

            ' Every MachineModels element at any depth becomes a model. Each listed child element
            ' must exist, because Element(...).Value on a missing one throws. The whole query runs
            ' in ToList, so one bad model discards all of them. CBool, CInt and CLng throw
            ' on text they cannot convert, and they read numbers with the current culture's
            ' separators. Val always treats "." as the decimal point, stops at the first character
            ' it cannot read, and gives 0 for non-numeric text, so fields read with Val never
            ' throw on bad text. The enum casts do not check that the number is a defined member.
            ' IIf evaluates both branches, so each _Thin element must be present even when
            ' AggiuntiTempiThin copies the normal wait time. FixedToolsHead silently drops entries
            ' that are not integers, so "1;;2;x" gives {1, 2}.
            machines = (From tdet In System.Xml.Linq.XDocument.Load(Percorso).Descendants("MachineModels") Select New MachineModel() With {.Model = tdet.Element("Model").Value,
                                               .Dimensione = getSize(tdet.Element("Dimensione").Value),
                                               .Selected = CBool(tdet.Element("Selected").Value),
                                               .Stations = CInt(tdet.Element("Stations").Value),
                                               .PosizioneBloccaggi = getListOfPoint(tdet.Element("PosizioneBloccaggi").Value),
                                               .NumerazioneBloccaggi = getListOfInteger(tdet.Element("NumerazioneBloccaggi").Value),
                                               .LamaMotorizzata = CBool(tdet.Element("LamaMotorizzata").Value),
                                               .ParkPosition = CType(CInt(tdet.Element("ParkPosition").Value), EnumClass.ParkPos),
                                               .FineCorsaAVANTIAttivi = CBool(tdet.Element("FineCorsaAVANTIAttivi").Value),
                                               .FineCorsaDIETROAttivi = CBool(tdet.Element("FineCorsaDIETROAttivi").Value),
                                               .HeadsNumber = (Val(tdet.Element("HeadsNumber").Value)),
                                               .FixedTool = (tdet.Element("FixedTool").Value),
                                               .TastieraABordo = CBool(tdet.Element("TastieraABordo").Value),
                                               .VisualizzareTastieraSoftware = CBool(tdet.Element("VisualizzareTastieraSoftware").Value),
                                               .ExtraCorsaDestra = Double.Parse(tdet.Element("ExtraCorsaDestra").Value, System.Globalization.CultureInfo.InvariantCulture),
                                               .PLCModel = CType(CInt(tdet.Element("PLCModel").Value), EnumClass.PLC),
                                               .ABBASSA_TESTA = CInt(tdet.Element("ABBASSA_TESTA").Value),
                                               .ABBASSA_LAMA = CInt(tdet.Element("ABBASSA_LAMA").Value),
                                               .ABBASSA_TESTA_2 = CInt(tdet.Element("ABBASSA_TESTA_2").Value),
                                               .ABBASSA_LAMA_2 = CInt(tdet.Element("ABBASSA_LAMA_2").Value),
                                               .ABBASSA_BLOCCO_TESTE = CInt(tdet.Element("ABBASSA_BLOCCO_TESTE").Value),
                                               .BLOCCAGGIO_SX = CInt(tdet.Element("BLOCCAGGIO_SX").Value),
                                               .BLOCCAGGIO_DX = CInt(tdet.Element("BLOCCAGGIO_DX").Value),
                                               .TESTA_BASSA_1 = CInt(tdet.Element("TESTA_BASSA_1").Value),
                                               .TESTA_BASSA_2 = CInt(tdet.Element("TESTA_BASSA_2").Value),
                                               .LAMA_BASSA_1 = CInt(tdet.Element("LAMA_BASSA_1").Value),
                                               .LAMA_BASSA_2 = CInt(tdet.Element("LAMA_BASSA_2").Value),
                                               .BLOC_BASSI = CInt(tdet.Element("BLOC_BASSI").Value),
                                               .BLOC_BASSI_DX = CInt(tdet.Element("BLOC_BASSI_DX").Value),
                                               .GRUPPO_TESTE = CInt(tdet.Element("GRUPPO_TESTE").Value),
                                               .START_DX = CLng(tdet.Element("START_DX").Value),
                                               .START_SX = CLng(tdet.Element("START_SX").Value),
                                               .HOME_X = CLng(tdet.Element("HOME_X").Value),
                                               .HOME_Y = CLng(tdet.Element("HOME_Y").Value),
                                               .Velocità_G0 = CLng(tdet.Element("Velocità_G0").Value),
                                               .Velocità_Roxy = CLng(tdet.Element("Velocità_Roxy").Value),
                                               .AccelerazioneXY_Roxy = CLng(tdet.Element("AccelerazioneXY_Roxy").Value),
                                               .AccelerazioneXY_G1_Lineare = CLng(tdet.Element("AccelerazioneXY_G1_Lineare").Value),
                                               .AccelerazioneXY_G1_Misto = CLng(tdet.Element("AccelerazioneXY_G1_Misto").Value),
                                               .AccelerazioneXY_G1_Obliqui = CLng(tdet.Element("AccelerazioneXY_G1_Obliqui").Value),
                                               .AccelerazioneXY_G0 = CLng(tdet.Element("AccelerazioneXY_G0").Value),
                                               .AccelerazioneZ_Roxy = CLng(tdet.Element("AccelerazioneZ_Roxy").Value),
                                               .AccelerazioneZ_G1_Lineare = CLng(tdet.Element("AccelerazioneZ_G1_Lineare").Value),
                                               .AccelerazioneZ_G1_Misto = CLng(tdet.Element("AccelerazioneZ_G1_Misto").Value),
                                               .AccelerazioneZ_G1_Obliqui = CLng(tdet.Element("AccelerazioneZ_G1_Obliqui").Value),
                                               .AccelerazioneZ_G0 = CLng(tdet.Element("AccelerazioneZ_G0").Value),
                                               .LimiteVelocitàG1_Lineare = CLng(tdet.Element("LimiteVelocitàG1_Lineare").Value),
                                               .LimiteVelocitàG1_Misto = CLng(tdet.Element("LimiteVelocitàG1_Misto").Value),
                                               .LimiteVelocitàG1_Obliqui = CLng(tdet.Element("LimiteVelocitàG1_Obliqui").Value),
                                               .XY_HeadChangePosition = getPoint(tdet.Element("XY_HeadChangePosition").Value),
                                               .Z_HeadChangePosition = Double.Parse(tdet.Element("Z_HeadChangePosition").Value, System.Globalization.CultureInfo.InvariantCulture),
                                               .XY_BladeChangePosition = getPoint(tdet.Element("XY_BladeChangePosition").Value),
                                               .ZeroPezzo = getPoint(tdet.Element("ZeroPezzo").Value),
                                               .X_ZeroPezzoDX = Val(tdet.Element("X_ZeroPezzoDX").Value),
                                               .Z_ZeroPezzo = Val(tdet.Element("Z_ZeroPezzo").Value),
                                               .DistanzaBattutaCW = Val(tdet.Element("DistanzaBattutaCW").Value),
                                               .DistanzaBattutaCCW = Val(tdet.Element("DistanzaBattutaCCW").Value),
                                               .ZeroLama = Val(tdet.Element("ZeroLama").Value),
                                               .ProfonditàIncisione = Val(tdet.Element("ProfonditàIncisione").Value),
                                               .OffsetTesta2 = getPoint(tdet.Element("OffsetTesta2").Value),
                                               .OffsetCamera = getPoint(tdet.Element("OffsetCamera").Value),
                                               .Tempo_Attesa_Lama_Bassa = Val(tdet.Element("Tempo_Attesa_Lama_Bassa").Value),
                                               .Tempo_Attesa_Lama_Bassa_Corners = Val(tdet.Element("Tempo_Attesa_Lama_Bassa_Corners").Value),
                                               .Tempo_Attesa_Lama_Alta = Val(tdet.Element("Tempo_Attesa_Lama_Alta").Value),
                                               .Tempo_Attesa_Testa_Bassa = Val(tdet.Element("Tempo_Attesa_Testa_Bassa").Value),
                                               .Tempo_Attesa_Testa_Alta = Val(tdet.Element("Tempo_Attesa_Testa_Alta").Value),
                                               .Tempo_Attesa_Lama_Bassa_Thin = IIf(AggiuntiTempiThin, Val(tdet.Element("Tempo_Attesa_Lama_Bassa").Value), Val(tdet.Element("Tempo_Attesa_Lama_Bassa_Thin").Value)),
                                               .Tempo_Attesa_Lama_Bassa_Corners_Thin = IIf(AggiuntiTempiThin, Val(tdet.Element("Tempo_Attesa_Lama_Bassa_Corners").Value), Val(tdet.Element("Tempo_Attesa_Lama_Bassa_Corners_Thin").Value)),
                                               .Tempo_Attesa_Lama_Alta_Thin = IIf(AggiuntiTempiThin, Val(tdet.Element("Tempo_Attesa_Lama_Alta").Value), Val(tdet.Element("Tempo_Attesa_Lama_Alta_Thin").Value)),
                                               .Tempo_Attesa_Testa_Bassa_Thin = IIf(AggiuntiTempiThin, Val(tdet.Element("Tempo_Attesa_Testa_Bassa").Value), Val(tdet.Element("Tempo_Attesa_Testa_Bassa_Thin").Value)),
                                               .Tempo_Attesa_Testa_Alta_Thin = IIf(AggiuntiTempiThin, Val(tdet.Element("Tempo_Attesa_Testa_Alta").Value), Val(tdet.Element("Tempo_Attesa_Testa_Alta_Thin").Value)),
                                               .VelocitàZ = Val(tdet.Element("VelocitàZ").Value),
                                               .DecelerationParmameter = Val(tdet.Element("DecelerationParmameter").Value),
                                               .RoxyZIndipendenteTesta2 = CBool(tdet.Element("RoxyZIndipendenteTesta2").Value),
                                               .Z_ZeroPezzo_Testa2 = Val(tdet.Element("Z_ZeroPezzo_Testa2").Value),
                                               .VirtualWAx = CBool(tdet.Element("VirtualWAx").Value),
                                               .FixedToolsHead = (From str As String In tdet.Element("FixedToolsHead").Value.Split(";"c).ToList() Where Integer.TryParse(str, Nothing) Select Integer.Parse(str)).ToList(),
                                               .PomelloRegolazione = CType(CInt(tdet.Element("PomelloRegolazione").Value), EnumClass.TipoPomello),
                                               .AllowPresetFixedTool = CBool(tdet.Element("AllowPresetFixedTool").Value),
                                               .UseSlowDropDown = CBool(tdet.Element("UseSlowDropDown").Value),
                                               .ExtraNoTanToolcodes = getListOfString(tdet.Element("ExtraNoTanToolcodes").Value),
                                               .ABBASSA_TESTA_EXTRA_TOOLS = getListOfInteger(tdet.Element("ABBASSA_TESTA_EXTRA_TOOLS").Value),
                                               .ABBASSA_LAMA_EXTRA_TOOLS = getListOfInteger(tdet.Element("ABBASSA_LAMA_EXTRA_TOOLS").Value),
                                               .GradiRotazioneCamera = CInt(tdet.Element("GradiRotazioneCamera").Value),
                                               .BladeChangeASHeadChange = CBool(tdet.Element("BladeChangeASHeadChange").Value),
                                               .StepRatioX = Val(tdet.Element("StepRatioX").Value),
                                               .StepRatioY = Val(tdet.Element("StepRatioY").Value),
                                               .ACCENSIONE_POMPA = CInt(tdet.Element("ACCENSIONE_POMPA").Value),
                                               .TaTaSuRoxy = CBool(tdet.Element("TaTaSuRoxy").Value),
                                               .Caricatore = CBool(tdet.Element("Caricatore").Value),
                                               .RaggioMinValue = (Val(tdet.Element("RaggioMinValue").Value)),
                                               .ExtraCorsaSuperiore = Double.Parse(tdet.Element("ExtraCorsaSuperiore").Value, System.Globalization.CultureInfo.InvariantCulture),
                                               .PLCBy = CType(CInt(tdet.Element("PLCBy").Value), EnumClass.PLCBYCODE),
                                               .Tastatore = CBool(tdet.Element("Tastatore").Value),
                                               .PomelloneMotorizzato = CBool(tdet.Element("PomelloneMotorizzato").Value),
                                               .XTastatore = Val(tdet.Element("XTastatore").Value),
                                               .YTastatore = Val(tdet.Element("YTastatore").Value),
                                               .OffsetTastatore = Val(tdet.Element("OffsetTastatore").Value),
                                               .ACCENSIONE_VUOTO = CInt(tdet.Element("ACCENSIONE_VUOTO").Value),
                                               .VirtualSelnovelCommandMask = getListOfVVC(tdet.Element("VirtualSelnovelCommandMask").Value),
                                               .StepRatioC = Val(tdet.Element("StepRatioC").Value),
                                               .CorrenteCambioUtensile = Val(tdet.Element("CorrenteCambioUtensile").Value),
                                               .Velocità_G0_Park = CLng(tdet.Element("Velocità_G0_Park").Value),
                                               .LUCE_TELECAMERA = CInt(tdet.Element("LUCE_TELECAMERA").Value),
                                               .TolleranzaIncisioni = Val(tdet.Element("TolleranzaIncisioni").Value),
                                               .TolleranzaAperture = Val(tdet.Element("TolleranzaAperture").Value),
                                               .Tool_Head_Str = tdet.Element("Tool_Head").Value,
                                               .ToolHolders = (Val(tdet.Element("ToolHolders").Value)),
                                               .StepRatioU = Val(tdet.Element("StepRatioU").Value),
                                               .StepRatioV = Val(tdet.Element("StepRatioV").Value),
                                               .BILAMA_1_ABBASSA_LAMA_1 = CInt(tdet.Element("BILAMA_1_ABBASSA_LAMA_1").Value),
                                               .BILAMA_1_ABBASSA_LAMA_2 = CInt(tdet.Element("BILAMA_1_ABBASSA_LAMA_2").Value),
                                               .GestioneResume = CBool(tdet.Element("GestioneResume").Value),
                                               .At54Horizontal = tdet.Element("At54Horizontal").Value,
                                               .At12Horizontal = tdet.Element("At12Horizontal").Value,
                                               .At54Vertical = tdet.Element("At54Vertical").Value,
                                               .At12Vertical = tdet.Element("At12Vertical").Value,
                                               .At54Oblique = tdet.Element("At54Oblique").Value,
                                               .At12Oblique = tdet.Element("At12Oblique").Value,
                                               .CenterParkPositionOffset = Double.Parse(tdet.Element("CenterParkPositionOffset").Value, System.Globalization.CultureInfo.InvariantCulture),
                                               .TipoBloccaggi = tdet.Element("TipoBloccaggi").Value}).ToList()

        Catch ex As Exception
            ' The message box is modal, so the call does not return until the user dismisses it.
            ' Only ex.Message is shown. The caller gets no exception and cannot tell a failed read
            ' from a file with no MachineModels elements, because both return an empty list.
            MsgBox("MachineModel: error in GetMachineList : " & ex.Message, MsgBoxStyle.Critical)

        End Try
        ' This pass runs outside the Try and after it, whether or not loading succeeded. On an
        ' empty list it does nothing. The loop only appends to each model's Tool_Head and never
        ' creates it, so Tool_Head has to exist on a new MachineModel before this point.
        For Each m As MachineModel In machines
            ' Tool_Head_Str comes from XElement.Value, which returns an empty string for an empty
            ' element rather than Nothing, so Split always has text to work on. "/" separates
            ' groups. For example, "1;2/3" gives the two parts "1;2" and "3".
            Dim p = m.Tool_Head_Str.Split("/"c)
            ' Split always returns at least one element, so every model gets at least one
            ' Tool_Head entry. An empty Tool_Head_Str gives one part, the empty string.
            For i = 0 To p.Count - 1
                ' Each group becomes a List(Of String) split on ";". The values stay as text, and
                ' empty pieces are kept. For example, "1;2/3" adds {"1","2"} and {"3"}, "4;;5"
                ' adds {"4","","5"}, and an empty string adds a single list holding "".
                m.Tool_Head.Add(p(i).Split(";"c).ToList)
            Next
        Next
        ' The models come back in the document order of the MachineModels elements, with
        ' duplicates kept. The method does not check whether two entries share the same Model
        ' value.
        Return machines


    End Function


End Class
End Namespace
