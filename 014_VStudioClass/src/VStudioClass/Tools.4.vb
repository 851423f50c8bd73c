' Reads a tool table from an XML file into a list of Tools objects, then normalizes that list
' before returning it. Every element named Tools, at any depth in the document, becomes one
' object. Each property is read from a child element with a fixed name and is either converted
' with Val, CBool or CInt or kept as text. An optional flag keeps only enabled entries. After
' loading, every BitCode is overwritten, a default tool is chosen when no enabled tool is already
' flagged as default, and large StopAnticipatoOvercut values are reset, so callers get a list that
' is ready to use. A load or conversion failure is reported in a message box and gives an empty
' list instead of an exception.
Namespace VStudioClass
Partial Public Class Tools
    ''' <summary>
    ''' Returns the tools in file order. When SoloAbilitate is True, only entries whose Enabled
    ''' element converts to True are kept. The returned list is never Nothing, but it can be empty.
    ''' The method may change the IsDefault, BitCode and StopAnticipatoOvercut values it read, so
    ''' the result is not a faithful copy of the file.
    ''' </summary>
    Public Shared Function LoadToolsFromFile(ByVal NomeFile As String, Optional ByVal SoloAbilitate As Boolean = False) As List(Of Tools)

        ' AggiornaStruttura receives the same path and runs before the document is loaded. The
        ' projections below read every child element with no null check, so the file must contain
        ' all of those elements by the time XDocument.Load runs. A single missing element in any
        ' tool makes the whole load fail.
        AggiornaStruttura(NomeFile)

        ' The list is created outside the Try so the method still has a non-null list to return
        ' when loading or conversion throws.
        Dim mcbResult As List(Of Tools) = New List(Of Tools)

        Try
            mcbResult.Clear()
            ' XDocument.Load parses the whole file at once. A missing file, a locked file or
            ' malformed XML goes straight to the Catch, and mcbResult stays empty.
            Dim _xmlDocument As XDocument = XDocument.Load(NomeFile)
            ' The two branches differ only in their Where clause. Any field added to or removed
            ' from one projection must be changed identically in the other, or the list will
            ' depend on the SoloAbilitate argument.
            If SoloAbilitate Then

                ' The Where clause uses the Enabled XElement itself as the condition, which relies
                ' on XElement's Boolean conversion: true or false in any letter case, or 1 and 0.
                ' In both projections, Element returns Nothing for an absent child, and reading
                ' .Value on it throws. Because ToList builds the whole list before the assignment,
                ' one bad tool element throws away every tool parsed before it, not just the
                ' faulty one.
                mcbResult = (From mats As XElement In _xmlDocument.Descendants("Tools") Where mats.Element("Enabled") Select New Tools With {
                                 .ToolCode = mats.Element("ToolCode").Value,
                                 .ToolDescription = mats.Element("ToolDescription").Value,
                                 .Icon = mats.Element("Icon").Value,
                                 .TypesOfCut = mats.Element("TypesOfCut").Value,
                                 .IsDefault = CBool(mats.Element("IsDefault").Value),
                                 .Enabled = CBool(mats.Element("Enabled").Value),
                                 .VGrooveOffsetA = Val(mats.Element("VGrooveOffsetA").Value),
                                 .VGrooveOffsetR = Val(mats.Element("VGrooveOffsetR").Value),
                                 .BorderDistancesCW = Val(mats.Element("BorderDistancesCW").Value),
                                 .BorderDistancesCCW = Val(mats.Element("BorderDistancesCCW").Value),
                                 .Index = CStr(Val(mats.Element("Index").Value)),
                                 .OvercutActivationHeight = Val(mats.Element("OvercutActivationHeight").Value),
                                 .StopAnticipatoOvercut = Val(mats.Element("StopAnticipatoOvercut").Value),
                                 .RoxyZCorrection = Val(mats.Element("RoxyZCorrection").Value),
                                 .ZeroBlade = Val(mats.Element("ZeroBlade").Value),
                                 .KResizingDiritto = Val(mats.Element("KResizingDiritto").Value),
                                 .KResizingRovescio = Val(mats.Element("KResizingRovescio").Value),
                                 .CorrectionStart = Val(mats.Element("CorrectionStart").Value),
                                 .CorrectionEnd = Val(mats.Element("CorrectionEnd").Value),
                                 .correctionStartVGCW = Val(mats.Element("CorrectionStartVGCW").Value),
                                 .CorrectionEndVGCW = Val(mats.Element("CorrectionEndVGCW").Value),
                                 .CorrectionStartVGCCW = Val(mats.Element("CorrectionStartVGCCW").Value),
                                 .CorrectionEndVGCCW = Val(mats.Element("CorrectionEndVGCCW").Value),
                                 .OffsetX = Val(mats.Element("OffsetX").Value),
                                 .IsBase = Val(mats.Element("IsBase").Value) <> 0,
                                 .ReverseCut = CBool(mats.Element("ReverseCut").Value),
                                 .TopSideCut = CBool(mats.Element("TopSideCut").Value),
                                 .CanCutExternal = CBool(mats.Element("CanCutExternal").Value),
                                 .CutOrder = CInt(mats.Element("CutOrder").Value),
                                 .CuttingAngle = Val(mats.Element("CuttingAngle").Value),
                                 .OpenAngleCorrection = Val(mats.Element("OpenAngleCorrection").Value),
                                 .TipCorrection = Val(mats.Element("TipCorrection").Value),
                                 .InvertCutFaceDown = CBool(mats.Element("InvertCutFaceDown").Value),
                                 .TangenzaAuto = CBool(mats.Element("TangenzaAuto").Value),
                                 .BladeOff = CBool(mats.Element("BladeOff").Value),
                                 .WaitToolDown = Val(mats.Element("WaitToolDown").Value),
                                 .HeadsBlockUp = CBool(mats.Element("HeadsBlockUp").Value),
                                 .FixedSpeed = Val(mats.Element("FixedSpeed").Value),
                                 .FixedAccel = Val(mats.Element("FixedAccel").Value),
                                 .DefaultOutside = CBool(mats.Element("DefaultOutside").Value),
                                 .ToolCorrectionStart = Val(mats.Element("ToolCorrectionStart").Value),
                                 .ToolCorrectionEnd = Val(mats.Element("ToolCorrectionEnd").Value),
                                 .BladeAdjustMessage = CBool(mats.Element("BladeAdjustMessage").Value),
                                 .Z_BladeChangePosition = Val(mats.Element("Z_BladeChangePosition").Value),
                                 .UIExternalResize = Val(mats.Element("UIExternalResize").Value),
                                 .PenCode = CInt(Val(mats.Element("PenCode").Value)),
                                 .RecutAtEnd = Val(mats.Element("RecutAtEnd").Value),
                                 .CorrectionStartReverseCut = Val(mats.Element("CorrectionStartReverseCut").Value),
                                 .CorrectionEndReverseCut = Val(mats.Element("CorrectionEndReverseCut").Value),
                                 .OpenAngleCorrectionEnd = Val(mats.Element("OpenAngleCorrectionEnd").Value),
                                 .RelativeExternalResize = Val(mats.Element("RelativeExternalResize").Value),
                                 .VCutOffset = Val(mats.Element("VCutOffset").Value),
                                 .CalibrationThickness = Val(mats.Element("CalibrationThickness").Value),
                                 .OscillatingMode = CBool(mats.Element("OscillatingMode").Value),
                                 .RoxyZCorrection2 = Val(mats.Element("RoxyZCorrection2").Value),
                                 .OpenAngleCorrectionRevC = Val(mats.Element("OpenAngleCorrectionRevC").Value),
                                 .OpenAngleCorrectionEndRevC = Val(mats.Element("OpenAngleCorrectionEndRevC").Value),
                                 .RaggioMINValue = CInt(Val(mats.Element("RaggioMINValue").Value)),
                                 .ZeroHeadDepth = Val(mats.Element("ZeroHeadDepth").Value),
                                 .Tempo_Attesa_Lama_Alta = Val(mats.Element("Tempo_Attesa_Lama_Alta").Value),
                                 .Tempo_Attesa_Lama_Bassa = Val(mats.Element("Tempo_Attesa_Lama_Bassa").Value),
                                 .Tempo_Attesa_Lama_Bassa_Corners = Val(mats.Element("Tempo_Attesa_Lama_Bassa_Corners").Value),
                                 .ExternalAdjustmentX = Val(mats.Element("ExternalAdjustmentX").Value),
                                 .ExternalAdjustmentY = Val(mats.Element("ExternalAdjustmentY").Value),
                                 .BitCode = mats.Element("BitCode").Value,
                                 .InvertCutFaceUp = CBool(mats.Element("InvertCutFaceUp").Value),
                                 .ToolCorrectionStartBevelSide = Val(mats.Element("ToolCorrectionStartBevelSide").Value),
                                 .ToolCorrectionEndBevelSide = Val(mats.Element("ToolCorrectionEndBevelSide").Value),
                                 .HeadOff = CBool(mats.Element("HeadOff").Value),
                                .DefaultSideCut = mats.Element("DefaultSideCut").Value,
                                .IgnoreHeadDepthMessage = CBool(mats.Element("IgnoreHeadDepthMessage").Value),
                                .EntrataLama = mats.Element("EntrataLama").Value,
                                .BladeAngle = Val(mats.Element("BladeAngle").Value),
                                .AlertProfondità = CBool(mats.Element("AlertProfondità").Value),
                             .FixedSpeedZ = Val(mats.Element("FixedSpeedZ").Value),
                             .UsaMachineRaggioMinValue = CBool(mats.Element("UsaMachineRaggioMinValue").Value),
                                .Tastatore = CBool(mats.Element("Tastatore").Value),
                                .GestioneQuoteLavoroAria = CBool(mats.Element("GestioneQuoteLavoroAria").Value),
                                .ComandoAccensione = mats.Element("ComandoAccensione").Value,
                                .ComandoSpegnimento = mats.Element("ComandoSpegnimento").Value,
                                .VacuumNeeded = CBool(mats.Element("VacuumNeeded").Value),
                                .AspiratorNeeded = CBool(mats.Element("AspiratorNeeded").Value),
                                .CanBeSetAsFixedTool = CBool(mats.Element("CanBeSetAsFixedTool").Value),
                                 .ToolColor = mats.Element("ToolColor").Value,
                                 .Bilama = CBool(mats.Element("Bilama").Value),
                                 .OffsetX_Blade2 = Val(mats.Element("OffsetX_Blade2").Value),
                                 .OffsetY_Blade2 = Val(mats.Element("OffsetY_Blade2").Value),
                                 .SAFE_BreakthroughSpeed = Val(mats.Element("SAFE_BreakthroughSpeed").Value),
                                 .SAFE_StraightLineSpeed = Val(mats.Element("SAFE_StraightLineSpeed").Value),
                                 .SAFE_RadialSpeed = Val(mats.Element("SAFE_RadialSpeed").Value),
                                 .SAFE_DiagonalSpeed = Val(mats.Element("SAFE_DiagonalSpeed").Value),
                                 .SAFE_RotationSpeed = Val(mats.Element("SAFE_RotationSpeed").Value),
                                  .TouchingProbeOffset_X = Val(mats.Element("TouchingProbeOffset_X").Value),
                                 .TouchingProbeOffset_Y = Val(mats.Element("TouchingProbeOffset_Y").Value),
                                 .TouchingProbeOffset_Z = Val(mats.Element("TouchingProbeOffset_Z").Value),
                                 .CoilMode = CBool(mats.Element("CoilMode").Value),
                                 .OffsetY = Val(mats.Element("OffsetY").Value)
                                 }).ToList()


            Else
                ' The conversions behave differently on bad text. Val never throws; it reads a
                ' leading number with a period as the decimal mark, so "12.5" gives 12.5, "3,5"
                ' gives 3 and "" or "abc" gives 0. CBool accepts True/False or numeric text ("0"
                ' gives False, "2" gives True) and throws on anything else. Index goes through Val
                ' and back to text, so "007" becomes "7". IsBase is True only for nonzero numeric
                ' text, so "True" gives False. CInt(Val(...)) rounds halves to even: "2.5" gives
                ' 2, "3.5" gives 4.
                mcbResult = (From mats As XElement In _xmlDocument.Descendants("Tools") Select New Tools With {
                                 .ToolCode = mats.Element("ToolCode").Value,
                                 .ToolDescription = mats.Element("ToolDescription").Value,
                                 .Icon = mats.Element("Icon").Value,
                                 .TypesOfCut = mats.Element("TypesOfCut").Value,
                                 .IsDefault = CBool(mats.Element("IsDefault").Value),
                                 .Enabled = CBool(mats.Element("Enabled").Value),
                                 .VGrooveOffsetA = Val(mats.Element("VGrooveOffsetA").Value),
                                 .VGrooveOffsetR = Val(mats.Element("VGrooveOffsetR").Value),
                                 .BorderDistancesCW = Val(mats.Element("BorderDistancesCW").Value),
                                 .BorderDistancesCCW = Val(mats.Element("BorderDistancesCCW").Value),
                                 .Index = CStr(Val(mats.Element("Index").Value)),
                                 .OvercutActivationHeight = Val(mats.Element("OvercutActivationHeight").Value),
                                 .StopAnticipatoOvercut = Val(mats.Element("StopAnticipatoOvercut").Value),
                                 .RoxyZCorrection = Val(mats.Element("RoxyZCorrection").Value),
                                 .ZeroBlade = Val(mats.Element("ZeroBlade").Value),
                                 .KResizingDiritto = Val(mats.Element("KResizingDiritto").Value),
                                 .KResizingRovescio = Val(mats.Element("KResizingRovescio").Value),
                                 .CorrectionStart = Val(mats.Element("CorrectionStart").Value),
                                 .CorrectionEnd = Val(mats.Element("CorrectionEnd").Value),
                                 .correctionStartVGCW = Val(mats.Element("CorrectionStartVGCW").Value),
                                 .CorrectionEndVGCW = Val(mats.Element("CorrectionEndVGCW").Value),
                                 .CorrectionStartVGCCW = Val(mats.Element("CorrectionStartVGCCW").Value),
                                 .CorrectionEndVGCCW = Val(mats.Element("CorrectionEndVGCCW").Value),
                                 .OffsetX = Val(mats.Element("OffsetX").Value),
                                 .IsBase = Val(mats.Element("IsBase").Value) <> 0,
                                 .ReverseCut = CBool(mats.Element("ReverseCut").Value),
                                 .TopSideCut = CBool(mats.Element("TopSideCut").Value),
                                 .CanCutExternal = CBool(mats.Element("CanCutExternal").Value),
                                 .CutOrder = CInt(mats.Element("CutOrder").Value),
                                 .CuttingAngle = Val(mats.Element("CuttingAngle").Value),
                                 .OpenAngleCorrection = Val(mats.Element("OpenAngleCorrection").Value),
                                 .TipCorrection = Val(mats.Element("TipCorrection").Value),
                                 .InvertCutFaceDown = CBool(mats.Element("InvertCutFaceDown").Value),
                                 .TangenzaAuto = CBool(mats.Element("TangenzaAuto").Value),
                                 .BladeOff = CBool(mats.Element("BladeOff").Value),
                                 .WaitToolDown = Val(mats.Element("WaitToolDown").Value),
                                 .HeadsBlockUp = CBool(mats.Element("HeadsBlockUp").Value),
                                 .FixedSpeed = Val(mats.Element("FixedSpeed").Value),
                                 .FixedAccel = Val(mats.Element("FixedAccel").Value),
                                 .DefaultOutside = CBool(mats.Element("DefaultOutside").Value),
                                 .ToolCorrectionStart = Val(mats.Element("ToolCorrectionStart").Value),
                                 .ToolCorrectionEnd = Val(mats.Element("ToolCorrectionEnd").Value),
                                 .BladeAdjustMessage = CBool(mats.Element("BladeAdjustMessage").Value),
                                 .Z_BladeChangePosition = Val(mats.Element("Z_BladeChangePosition").Value),
                                 .UIExternalResize = Val(mats.Element("UIExternalResize").Value),
                                 .PenCode = CInt(Val(mats.Element("PenCode").Value)),
                                 .RecutAtEnd = Val(mats.Element("RecutAtEnd").Value),
                                 .CorrectionStartReverseCut = Val(mats.Element("CorrectionStartReverseCut").Value),
                                 .CorrectionEndReverseCut = Val(mats.Element("CorrectionEndReverseCut").Value),
                                 .OpenAngleCorrectionEnd = Val(mats.Element("OpenAngleCorrectionEnd").Value),
                                 .RelativeExternalResize = Val(mats.Element("RelativeExternalResize").Value),
                                 .VCutOffset = Val(mats.Element("VCutOffset").Value),
                                 .CalibrationThickness = Val(mats.Element("CalibrationThickness").Value),
                                 .OscillatingMode = CBool(mats.Element("OscillatingMode").Value),
                                 .RoxyZCorrection2 = Val(mats.Element("RoxyZCorrection2").Value),
                                 .OpenAngleCorrectionRevC = Val(mats.Element("OpenAngleCorrectionRevC").Value),
                                 .OpenAngleCorrectionEndRevC = Val(mats.Element("OpenAngleCorrectionEndRevC").Value),
                                 .RaggioMINValue = CInt(Val(mats.Element("RaggioMINValue").Value)),
                                 .ZeroHeadDepth = Val(mats.Element("ZeroHeadDepth").Value),
                                 .Tempo_Attesa_Lama_Alta = Val(mats.Element("Tempo_Attesa_Lama_Alta").Value),
                                 .Tempo_Attesa_Lama_Bassa = Val(mats.Element("Tempo_Attesa_Lama_Bassa").Value),
                                 .Tempo_Attesa_Lama_Bassa_Corners = Val(mats.Element("Tempo_Attesa_Lama_Bassa_Corners").Value),
                                 .ExternalAdjustmentX = Val(mats.Element("ExternalAdjustmentX").Value),
                                 .ExternalAdjustmentY = Val(mats.Element("ExternalAdjustmentY").Value),
                                 .BitCode = mats.Element("BitCode").Value,
                                 .InvertCutFaceUp = CBool(mats.Element("InvertCutFaceUp").Value),
                                 .ToolCorrectionStartBevelSide = Val(mats.Element("ToolCorrectionStartBevelSide").Value),
                                 .ToolCorrectionEndBevelSide = Val(mats.Element("ToolCorrectionEndBevelSide").Value),
                                 .HeadOff = CBool(mats.Element("HeadOff").Value),
                                .DefaultSideCut = mats.Element("DefaultSideCut").Value,
                                .IgnoreHeadDepthMessage = CBool(mats.Element("IgnoreHeadDepthMessage").Value),
                                .EntrataLama = mats.Element("EntrataLama").Value,
                                .BladeAngle = Val(mats.Element("BladeAngle").Value),
                                .AlertProfondità = CBool(mats.Element("AlertProfondità").Value),
                             .FixedSpeedZ = Val(mats.Element("FixedSpeedZ").Value),
                             .UsaMachineRaggioMinValue = CBool(mats.Element("UsaMachineRaggioMinValue").Value),
                                .Tastatore = CBool(mats.Element("Tastatore").Value),
                                .GestioneQuoteLavoroAria = CBool(mats.Element("GestioneQuoteLavoroAria").Value),
                                .ComandoAccensione = mats.Element("ComandoAccensione").Value,
                                .ComandoSpegnimento = mats.Element("ComandoSpegnimento").Value,
                                .VacuumNeeded = CBool(mats.Element("VacuumNeeded").Value),
                                .AspiratorNeeded = CBool(mats.Element("AspiratorNeeded").Value),
                                .CanBeSetAsFixedTool = CBool(mats.Element("CanBeSetAsFixedTool").Value),
                                 .ToolColor = mats.Element("ToolColor").Value,
                                 .Bilama = CBool(mats.Element("Bilama").Value),
                                 .OffsetX_Blade2 = Val(mats.Element("OffsetX_Blade2").Value),
                                 .OffsetY_Blade2 = Val(mats.Element("OffsetY_Blade2").Value),
                                 .SAFE_BreakthroughSpeed = Val(mats.Element("SAFE_BreakthroughSpeed").Value),
                                 .SAFE_StraightLineSpeed = Val(mats.Element("SAFE_StraightLineSpeed").Value),
                                 .SAFE_RadialSpeed = Val(mats.Element("SAFE_RadialSpeed").Value),
                                 .SAFE_DiagonalSpeed = Val(mats.Element("SAFE_DiagonalSpeed").Value),
                                 .SAFE_RotationSpeed = Val(mats.Element("SAFE_RotationSpeed").Value),
                                  .TouchingProbeOffset_X = Val(mats.Element("TouchingProbeOffset_X").Value),
                                 .TouchingProbeOffset_Y = Val(mats.Element("TouchingProbeOffset_Y").Value),
                                 .TouchingProbeOffset_Z = Val(mats.Element("TouchingProbeOffset_Z").Value),
                                 .CoilMode = CBool(mats.Element("CoilMode").Value),
                                 .OffsetY = Val(mats.Element("OffsetY").Value)
                                 }).ToList()

            End If

        Catch ex As Exception
            ' The error text is shown to the user and execution carries on. The assignment to
            ' mcbResult never completed, so the steps below run on the empty list, and the caller
            ' receives an empty list rather than an exception.
            MsgBox(ex.Message)
        End Try
        ' Runs on whatever the Try produced, including an empty list after a failure.
        For Each linea In mcbResult
            ' Every tool's BitCode is replaced with "-----", whatever the BitCode element in the
            ' file contained.
            linea.BitCode = "-----"
        Next

        '############## GESTIONE DEGLI UTENSILI DEFAULT da CN o meno  ###################
        '        1- se non ci sono utensili classificati come Default
        '        2- Diversamente analizza tutti gli utensili 
        '       1-se non ne trova almeno 1 seleziona il primo della lista come default
        '       2-se ne trova > 1 prende il primo in lista
        Dim defaultnotfound As Boolean = True
        ' Checks only whether at least one tool is both flagged default and enabled. Existing
        ' IsDefault flags are never cleared, so several enabled tools flagged in the file all keep
        ' the flag. A disabled tool flagged default also keeps its flag, even when another tool is
        ' chosen below.
        For Each linea In mcbResult
            ' A tool flagged default but disabled does not count. If it is the only flagged tool,
            ' the search below still runs and picks another one.
            If linea.IsDefault And linea.Enabled Then
                ' One qualifying tool is enough, so the loop stops at the first match.
                defaultnotfound = False
                Exit For
            End If
        Next
        ' A default is chosen only when the file marks no enabled tool. An enabled cutting tool is preferred,
        ' then any enabled tool. If no tool is enabled, or the list is empty, the list is returned
        ' with no default.
        If defaultnotfound Then
            ' Starts as False, so the fallback loop runs unless a cutting tool is found below.
            Dim TroveUtensileDefaultTaglio As Boolean
            For Each linea In mcbResult  'in cerca degli utensili taglio abilitati
                Dim arrayTC() As String
                ' Splits TypesOfCut on commas with no trimming. For example, "2,10" gives
                ' {"2","10"}, while "2, 10" gives {"2"," 10"}.
                arrayTC = Split(linea.TypesOfCut, ",")
                ' The codes are compared as whole tokens. "10" matches the token "10" but not
                ' "100", and a token with a space before it never matches. The first enabled tool
                ' in file order that lists any of the four codes becomes the default.
                If linea.Enabled = True And (arrayTC.Contains("0") Or arrayTC.Contains("1") Or arrayTC.Contains("6") Or arrayTC.Contains("10")) Then
                    ' Only this one tool is flagged. The loop exits right away, so later tools
                    ' that also match are left unchanged.
                    linea.IsDefault = True
                    TroveUtensileDefaultTaglio = True
                    Exit For
                End If
            Next
            ' Fallback when no enabled tool lists one of the cut codes: the first enabled tool in
            ' file order becomes the default. With SoloAbilitate every entry is enabled, so this
            ' picks the first entry. If no tool is enabled, nothing is flagged.
            If Not TroveUtensileDefaultTaglio Then
                For Each linea In mcbResult   'in cerca degli utensili abilitati
                    ' Disabled tools are skipped, so a list of only disabled tools comes back with
                    ' no new default.
                    If linea.Enabled = True Then
                        linea.IsDefault = True
                        Exit For
                    End If
                Next
            End If


        End If

        'Il valore dell'helper si è reso incoerente
        For Each Tool In mcbResult
            ' Values above 5 are forced to 1, for example 7 becomes 1. Values of 5 or less, zero
            ' and negative values are kept as they are.
            If Tool.StopAnticipatoOvercut > 5 Then
                Tool.StopAnticipatoOvercut = 1
            End If

            If Tool.BitCode <> "-----" Then Tool.BitCode = Tool.BitCode.Replace("-", ".")

        Next


        ' Returns the same list instance that was built and then changed above, in file order. It
        ' is empty when loading failed, and it never holds a tool from a partly read file.
        Return mcbResult
    End Function

End Class
End Namespace
