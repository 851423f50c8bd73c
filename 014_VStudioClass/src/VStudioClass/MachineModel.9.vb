Namespace VStudioClass
Partial Public Class MachineModel


#Region "EventHandler"


#End Region


    ''' <summary>
    ''' Reads every machine model entry from the XML file into a list of MachineModel objects.
    ''' Percorso may be either the XML file itself or the folder that contains machinemodels.xml.
    ''' </summary>
    Public Shared Function Check(Percorso As String, Optional AggStruct As Boolean = True) As List(Of MachineModel)
        ' The returned list is built entirely by the query at the end of the function. Each field
        ' is read with Element(name).Value, which throws a NullReferenceException when that child
        ' element is absent, so one missing tag in any MachineModels element makes the whole call
        ' fail and no models are returned. The five _Thin wait times go through IIf, which
        ' evaluates both of its arguments; because the condition is False, each value always comes
        ' from its _Thin element. FixedToolsHead splits on ';' and keeps only the pieces that
        ' parse as integers, so "1;;x;3" gives {1, 3} and empty text gives an empty list.
        Dim Tutti As List(Of MachineModel) = New List(Of MachineModel)
        ' The extension check ignores case, so "Models.Xml" is taken as a file. Any other value is
        ' treated as a folder, and the fixed file name is appended: "C:\cfg" becomes
        ' "C:\cfg\machinemodels.xml". Percorso must not be Nothing, because ToUpper is called on
        ' it.
        If Not Percorso.ToUpper.EndsWith(".XML") Then
            ' Percorso is passed ByVal, so this change stays inside the function and the caller's
            ' variable keeps its original value. AggiornaStruttura and XDocument.Load both receive
            ' the completed path.
            Percorso += "\machinemodels.xml"
        End If
        ' This is called with the already resolved file path and before XDocument.Load, so the
        ' load reads the file as it stands after the update. Passing AggStruct = False reads the
        ' file unchanged.
        If AggStruct Then AggiornaStruttura(Percorso)
        ' Each element named MachineModels, found at any depth, becomes one model, in document
        ' order. If the file has no such element, the result is an empty list. The file is read
        ' here, once, after any structure update.
        Dim XMLEnum = From tdet In XDocument.Load(Percorso).Descendants("MachineModels")
        ' Val and CBool/CInt/CLng treat the same text differently. Val always reads '.' as
        ' the decimal point, stops at the first character it cannot use and gives 0 for text that
        ' is not a number, so Val("12,5") is 12. The C-conversions follow the current culture and
        ' throw on text they cannot convert. The decimal fields read with Double.Parse use '.' as
        ' Val does, whatever the culture, because the writers store them that way.
        Return (From tdet In XMLEnum
                Select New MachineModel With {.Model = tdet.Element("Model").Value,
                                                .Dimensione = getSize(tdet.Element("Dimensione").Value),
                                                .Selected = CBool(tdet.Element("Selected").Value),
                                                .Stations = CInt(tdet.Element("Stations").Value),
                                              .PosizioneBloccaggi = getListOfPoint(tdet.Element("PosizioneBloccaggi").Value),
                                              .NumerazioneBloccaggi = getListOfInteger(tdet.Element("NumerazioneBloccaggi").Value),
                                              .LamaMotorizzata = CBool(tdet.Element("LamaMotorizzata").Value),
                                              .ParkPosition = CInt(tdet.Element("ParkPosition").Value),
                                              .FineCorsaAVANTIAttivi = CBool(tdet.Element("FineCorsaAVANTIAttivi").Value),
                                              .FineCorsaDIETROAttivi = CBool(tdet.Element("FineCorsaDIETROAttivi").Value),
                                              .HeadsNumber = CInt(Val(tdet.Element("HeadsNumber").Value)),
                                              .FixedTool = tdet.Element("FixedTool").Value,
                                              .TastieraABordo = CBool(tdet.Element("TastieraABordo").Value),
                                              .VisualizzareTastieraSoftware = CBool(tdet.Element("VisualizzareTastieraSoftware").Value),
                                              .ExtraCorsaDestra = Double.Parse(tdet.Element("ExtraCorsaDestra").Value, System.Globalization.CultureInfo.InvariantCulture),
                                              .PLCModel = CInt(tdet.Element("PLCModel").Value),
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
                                              .Tempo_Attesa_Lama_Bassa_Thin = IIf(False, Val(tdet.Element("Tempo_Attesa_Lama_Bassa").Value), Val(tdet.Element("Tempo_Attesa_Lama_Bassa_Thin").Value)),
                                              .Tempo_Attesa_Lama_Bassa_Corners_Thin = IIf(False, Val(tdet.Element("Tempo_Attesa_Lama_Bassa_Corners").Value), Val(tdet.Element("Tempo_Attesa_Lama_Bassa_Corners_Thin").Value)),
                                              .Tempo_Attesa_Lama_Alta_Thin = IIf(False, Val(tdet.Element("Tempo_Attesa_Lama_Alta").Value), Val(tdet.Element("Tempo_Attesa_Lama_Alta_Thin").Value)),
                                              .Tempo_Attesa_Testa_Bassa_Thin = IIf(False, Val(tdet.Element("Tempo_Attesa_Testa_Bassa").Value), Val(tdet.Element("Tempo_Attesa_Testa_Bassa_Thin").Value)),
                                              .Tempo_Attesa_Testa_Alta_Thin = IIf(False, Val(tdet.Element("Tempo_Attesa_Testa_Alta").Value), Val(tdet.Element("Tempo_Attesa_Testa_Alta_Thin").Value)),
                                              .VelocitàZ = Val(tdet.Element("VelocitàZ").Value),
                                              .DecelerationParmameter = Val(tdet.Element("DecelerationParmameter").Value),
                                              .RoxyZIndipendenteTesta2 = CBool(tdet.Element("RoxyZIndipendenteTesta2").Value),
                                              .Z_ZeroPezzo_Testa2 = Val(tdet.Element("Z_ZeroPezzo_Testa2").Value),
                                              .VirtualWAx = CBool(tdet.Element("VirtualWAx").Value),
                                              .FixedToolsHead = (From str As String In tdet.Element("FixedToolsHead").Value.Split(";"c).ToList Where Integer.TryParse(str, 0) Select Integer.Parse(str)).ToList,
                                              .PomelloRegolazione = CInt(tdet.Element("PomelloRegolazione").Value),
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
                                              .RaggioMinValue = Val(tdet.Element("RaggioMinValue").Value),
                                              .ExtraCorsaSuperiore = Double.Parse(tdet.Element("ExtraCorsaSuperiore").Value, System.Globalization.CultureInfo.InvariantCulture),
                                              .PLCBy = CInt(tdet.Element("PLCBy").Value),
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
                                              .ToolHolders = Val(tdet.Element("ToolHolders").Value),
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
                                              .TipoBloccaggi = tdet.Element("TipoBloccaggi").Value
                                              }).ToList()
    End Function
End Class
End Namespace
