Namespace VStudioClass
Partial Public Class MachineModel

    ''' <summary>
    ''' Each setting the loaders read from a MachineModels entry (except Model), with the value
    ''' written when an older file lacks it.
    ''' </summary>
    Private Shared ReadOnly CampiStruttura As String(,) = { _
        {"Dimensione", "0,0"}, {"Selected", "False"}, {"Stations", "0"}, {"PosizioneBloccaggi", ""}, _
        {"NumerazioneBloccaggi", "0"}, {"LamaMotorizzata", "False"}, {"ParkPosition", "0"}, _
        {"FineCorsaAVANTIAttivi", "False"}, {"FineCorsaDIETROAttivi", "False"}, {"HeadsNumber", "0"}, _
        {"FixedTool", ""}, {"TastieraABordo", "False"}, {"VisualizzareTastieraSoftware", "False"}, _
        {"ExtraCorsaDestra", "0"}, {"PLCModel", "0"}, {"ABBASSA_TESTA", "0"}, {"ABBASSA_LAMA", "0"}, _
        {"ABBASSA_TESTA_2", "0"}, {"ABBASSA_LAMA_2", "0"}, {"ABBASSA_BLOCCO_TESTE", "0"}, _
        {"BLOCCAGGIO_SX", "0"}, {"BLOCCAGGIO_DX", "0"}, {"TESTA_BASSA_1", "0"}, {"TESTA_BASSA_2", "0"}, _
        {"LAMA_BASSA_1", "0"}, {"LAMA_BASSA_2", "0"}, {"BLOC_BASSI", "0"}, {"BLOC_BASSI_DX", "0"}, _
        {"GRUPPO_TESTE", "0"}, {"START_DX", "0"}, {"START_SX", "0"}, {"HOME_X", "0"}, {"HOME_Y", "0"}, _
        {"Velocità_G0", "0"}, {"Velocità_Roxy", "0"}, {"AccelerazioneXY_Roxy", "0"}, _
        {"AccelerazioneXY_G1_Lineare", "0"}, {"AccelerazioneXY_G1_Misto", "0"}, _
        {"AccelerazioneXY_G1_Obliqui", "0"}, {"AccelerazioneXY_G0", "0"}, {"AccelerazioneZ_Roxy", "0"}, _
        {"AccelerazioneZ_G1_Lineare", "0"}, {"AccelerazioneZ_G1_Misto", "0"}, _
        {"AccelerazioneZ_G1_Obliqui", "0"}, {"AccelerazioneZ_G0", "0"}, {"LimiteVelocitàG1_Lineare", "0"}, _
        {"LimiteVelocitàG1_Misto", "0"}, {"LimiteVelocitàG1_Obliqui", "0"}, {"XY_HeadChangePosition", "0,0"}, _
        {"Z_HeadChangePosition", "0"}, {"XY_BladeChangePosition", "0,0"}, {"ZeroPezzo", "0,0"}, _
        {"X_ZeroPezzoDX", "0"}, {"Z_ZeroPezzo", "0"}, {"DistanzaBattutaCW", "0"}, {"DistanzaBattutaCCW", "0"}, _
        {"ZeroLama", "0"}, {"ProfonditàIncisione", "0"}, {"OffsetTesta2", "0,0"}, {"OffsetCamera", "0,0"}, _
        {"Tempo_Attesa_Lama_Bassa", "0"}, {"Tempo_Attesa_Lama_Bassa_Corners", "0"}, _
        {"Tempo_Attesa_Lama_Alta", "0"}, {"Tempo_Attesa_Testa_Bassa", "0"}, {"Tempo_Attesa_Testa_Alta", "0"}, _
        {"VelocitàZ", "0"}, {"DecelerationParmameter", "0"}, {"RoxyZIndipendenteTesta2", "False"}, _
        {"Z_ZeroPezzo_Testa2", "0"}, {"VirtualWAx", "False"}, {"FixedToolsHead", ""}, _
        {"PomelloRegolazione", "0"}, {"AllowPresetFixedTool", "False"}, {"UseSlowDropDown", "False"}, _
        {"ExtraNoTanToolcodes", ""}, {"ABBASSA_TESTA_EXTRA_TOOLS", "0"}, {"ABBASSA_LAMA_EXTRA_TOOLS", "0"}, _
        {"GradiRotazioneCamera", "0"}, {"BladeChangeASHeadChange", "False"}, {"StepRatioX", "0"}, _
        {"StepRatioY", "0"}, {"ACCENSIONE_POMPA", "0"}, {"TaTaSuRoxy", "False"}, {"Caricatore", "False"}, _
        {"RaggioMinValue", "0"}, {"ExtraCorsaSuperiore", "0"}, {"PLCBy", "0"}, {"Tastatore", "False"}, _
        {"PomelloneMotorizzato", "False"}, {"XTastatore", "0"}, {"YTastatore", "0"}, {"OffsetTastatore", "0"}, _
        {"ACCENSIONE_VUOTO", "0"}, {"VirtualSelnovelCommandMask", ""}, {"StepRatioC", "0"}, _
        {"CorrenteCambioUtensile", "0"}, {"Velocità_G0_Park", "0"}, {"LUCE_TELECAMERA", "0"}, _
        {"TolleranzaIncisioni", "0"}, {"TolleranzaAperture", "0"}, {"Tool_Head", ""}, {"ToolHolders", "0"}, _
        {"StepRatioU", "0"}, {"StepRatioV", "0"}, {"BILAMA_1_ABBASSA_LAMA_1", "0"}, _
        {"BILAMA_1_ABBASSA_LAMA_2", "0"}, {"GestioneResume", "False"}, {"At54Horizontal", ""}, _
        {"At12Horizontal", ""}, {"At54Vertical", ""}, {"At12Vertical", ""}, {"At54Oblique", ""}, _
        {"At12Oblique", ""}, {"CenterParkPositionOffset", "0"}, {"TipoBloccaggi", ""}}

    ''' <summary>
    ''' Adds to every MachineModels entry each setting it lacks, so that the loaders find every
    ''' element, and saves the file only when something was added. A missing thin-mat wait time
    ''' takes the normal wait time, and the loaders then copy the normal times (AggiuntiTempiThin).
    ''' Existing values are left as they are.
    ''' </summary>
    Public Shared Sub AggiornaStruttura(ByVal NomeFile As String)
        ' Modificato turns True on the first insertion in any entry and is never reset, so it
        ' records whether the document differs from the file on disk.
        Dim Modificato As Boolean = False
        ' Load throws when the file is missing or is not well-formed XML.
        Dim xmlMachines As XDocument = XDocument.Load(NomeFile)
        ' Each MachineModels element at any depth is handled on its own. A document with no such
        ' element is left unchanged and is not saved.
        For Each elemAttr As XElement In xmlMachines.Descendants("MachineModels")
            ' Column 0 of each row is the element name and column 1 its default text, so adding a
            ' row here is enough to make older files gain that element on their next repair.
            For i As Integer = 0 To CampiStruttura.GetUpperBound(0)
                ' Only an absent element counts as missing. An element that is present but blank
                ' is kept, so a loader that parses it with Double.Parse or an implicit conversion
                ' still meets the blank text.
                If elemAttr.Element(CampiStruttura(i, 0)) Is Nothing Then
                    Modificato = True
                    ' With a name that is not yet a child, SetElementValue appends a new child at
                    ' the end of the entry, so a missing HeadsNumber becomes
                    ' <HeadsNumber>0</HeadsNumber>.
                    elemAttr.SetElementValue(CampiStruttura(i, 0), CampiStruttura(i, 1))
                End If
            Next
            ' These five base names are also rows of CampiStruttura, and the loop above has
            ' already added any that were absent, so Element(tempo).Value below never meets
            ' Nothing. Running this loop first would fail on an entry lacking a base time.
            For Each tempo In {"Tempo_Attesa_Lama_Bassa", "Tempo_Attesa_Lama_Bassa_Corners", "Tempo_Attesa_Lama_Alta", "Tempo_Attesa_Testa_Bassa", "Tempo_Attesa_Testa_Alta"}
                ' The _Thin names have no row in CampiStruttura, so only this loop adds them.
                If elemAttr.Element(tempo & "_Thin") Is Nothing Then
                    Modificato = True
                    ' This method only ever sets the shared flag to True. With it set, the
                    ' New(def) loader fills the thin times from the normal times for every entry
                    ' instead of reading the _Thin elements.
                    AggiuntiTempiThin = True
                    ' The current text of the normal time is copied, so Tempo_Attesa_Lama_Alta 0.4
                    ' gives Tempo_Attesa_Lama_Alta_Thin 0.4. A base time added just above gives
                    ' "0".
                    elemAttr.SetElementValue(tempo & "_Thin", elemAttr.Element(tempo).Value)
                End If
            Next
        Next
        ' The file is saved back to the same path it was read from. A failure here propagates to
        ' the caller, which in New(def) is its Catch block.
        If Modificato Then xmlMachines.Save(NomeFile)
    End Sub

End Class
End Namespace
