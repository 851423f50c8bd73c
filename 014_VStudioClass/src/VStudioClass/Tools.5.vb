' Reads a single tool definition out of an XML file and picks a tool code for a given pen code.
' LoadToolFromFile first calls AggiornaStruttura on the file, then loads it with XDocument, keeps
' the "Tools" elements whose ToolCode child matches, and builds a Tools object from each child
' element, returning a result only when exactly one element matches. GetTolCodeFromPenCode works
' on a list already in memory: it prefers an enabled tool with the requested pen code and falls
' back to the tool flagged as default. Both methods are Shared and keep no state between calls.
Namespace VStudioClass
Partial Public Class Tools

    Public Shared Function LoadToolFromFile(NomeFile As String, ToolCode As String) As Tools

        ' AggiornaStruttura runs before the XML is read, so the document loaded below is whatever
        ' the file holds once that call returns.
        AggiornaStruttura(NomeFile)

        Dim ReturnValue As Tools

        ' The list starts empty, so if loading or parsing throws, Count stays 0 and the method
        ' returns Nothing.
        Dim ListaMaterialiTemp As List(Of Tools) = New List(Of Tools)

        Try
            Dim document As XDocument = XDocument.Load(NomeFile)
            ' Descendants finds "Tools" elements at any depth. If one of them has no ToolCode
            ' child, Element returns Nothing and reading .Value throws a NullReferenceException,
            ' which the Catch below handles.
            Dim xmlTools As IEnumerable(Of XElement) = document.Descendants("Tools").Where(Function(search) search.Element("ToolCode").Value = ToolCode)

            ListaMaterialiTemp.Clear()
            ' The query is deferred, so every error appears here at ToList, still inside the Try,
            ' and the variable is assigned only if the whole list builds. A missing child element
            ' throws. Numeric fields go through Val, which reads only the leading number with "."
            ' as the decimal separator, so "12.5mm" gives 12.5, "1,5" gives 1 and "abc" gives 0.
            ' The remaining fields take the raw string through implicit conversion, so a value
            ' such as "yes" assigned to a Boolean property throws instead.
            ListaMaterialiTemp = xmlTools.Select(Function(mats) New Tools With {.ToolCode = mats.Element("ToolCode").Value, .ToolDescription = mats.Element("ToolDescription").Value, .Icon = mats.Element("Icon").Value, .TypesOfCut = mats.Element("TypesOfCut").Value, .IsDefault = mats.Element("IsDefault").Value, .Enabled = mats.Element("Enabled").Value, .VGrooveOffsetA = Val(mats.Element("VGrooveOffsetA").Value), .VGrooveOffsetR = Val(mats.Element("VGrooveOffsetR").Value), .BorderDistancesCW = Val(mats.Element("BorderDistancesCW").Value), .BorderDistancesCCW = Val(mats.Element("BorderDistancesCCW").Value), .Index = Val(mats.Element("Index").Value), .OvercutActivationHeight = Val(mats.Element("OvercutActivationHeight").Value), .StopAnticipatoOvercut = Val(mats.Element("StopAnticipatoOvercut").Value), .RoxyZCorrection = Val(mats.Element("RoxyZCorrection").Value), .ZeroBlade = Val(mats.Element("ZeroBlade").Value), .KResizingDiritto = Val(mats.Element("KResizingDiritto").Value), .KResizingRovescio = Val(mats.Element("KResizingRovescio").Value), .CorrectionStart = Val(mats.Element("CorrectionStart").Value), .CorrectionEnd = Val(mats.Element("CorrectionEnd").Value), .correctionStartVGCW = Val(mats.Element("CorrectionStartVGCW").Value), .CorrectionEndVGCW = Val(mats.Element("CorrectionEndVGCW").Value), .CorrectionStartVGCCW = Val(mats.Element("CorrectionStartVGCCW").Value), .CorrectionEndVGCCW = Val(mats.Element("CorrectionEndVGCCW").Value), .OffsetX = Val(mats.Element("OffsetX").Value), .IsBase = Val(mats.Element("IsBase").Value), .ReverseCut = mats.Element("ReverseCut").Value, .TopSideCut = mats.Element("TopSideCut").Value, .CanCutExternal = mats.Element("CanCutExternal").Value, .CutOrder = mats.Element("CutOrder").Value, .CuttingAngle = Val(mats.Element("CuttingAngle").Value), .OpenAngleCorrection = Val(mats.Element("OpenAngleCorrection").Value), .TipCorrection = Val(mats.Element("TipCorrection").Value), .InvertCutFaceDown = mats.Element("InvertCutFaceDown").Value, .TangenzaAuto = mats.Element("TangenzaAuto").Value, .BladeOff = mats.Element("BladeOff").Value, .WaitToolDown = Val(mats.Element("WaitToolDown").Value), .HeadsBlockUp = mats.Element("HeadsBlockUp").Value, .FixedSpeed = Val(mats.Element("FixedSpeed").Value), .FixedAccel = Val(mats.Element("FixedAccel").Value), .DefaultOutside = mats.Element("DefaultOutside").Value, .ToolCorrectionStart = Val(mats.Element("ToolCorrectionStart").Value), .ToolCorrectionEnd = Val(mats.Element("ToolCorrectionEnd").Value), .BladeAdjustMessage = mats.Element("BladeAdjustMessage").Value, .Z_BladeChangePosition = Val(mats.Element("Z_BladeChangePosition").Value), .UIExternalResize = Val(mats.Element("UIExternalResize").Value), .PenCode = Val(mats.Element("PenCode").Value), .RecutAtEnd = Val(mats.Element("RecutAtEnd").Value), .CorrectionStartReverseCut = Val(mats.Element("CorrectionStartReverseCut").Value), .CorrectionEndReverseCut = Val(mats.Element("CorrectionEndReverseCut").Value), .OpenAngleCorrectionEnd = Val(mats.Element("OpenAngleCorrectionEnd").Value), .RelativeExternalResize = Val(mats.Element("RelativeExternalResize").Value), .VCutOffset = Val(mats.Element("VCutOffset").Value), .CalibrationThickness = Val(mats.Element("CalibrationThickness").Value), .OscillatingMode = mats.Element("OscillatingMode").Value, .RoxyZCorrection2 = Val(mats.Element("RoxyZCorrection2").Value), .OpenAngleCorrectionRevC = Val(mats.Element("OpenAngleCorrectionRevC").Value), .OpenAngleCorrectionEndRevC = Val(mats.Element("OpenAngleCorrectionEndRevC").Value), .RaggioMINValue = Val(mats.Element("RaggioMINValue").Value), .ZeroHeadDepth = Val(mats.Element("ZeroHeadDepth").Value), .Tempo_Attesa_Lama_Alta = Val(mats.Element("Tempo_Attesa_Lama_Alta").Value), .Tempo_Attesa_Lama_Bassa = Val(mats.Element("Tempo_Attesa_Lama_Bassa").Value), .Tempo_Attesa_Lama_Bassa_Corners = Val(mats.Element("Tempo_Attesa_Lama_Bassa_Corners").Value), .ExternalAdjustmentX = Val(mats.Element("ExternalAdjustmentX").Value), .ExternalAdjustmentY = Val(mats.Element("ExternalAdjustmentY").Value), .BitCode = mats.Element("BitCode").Value, .InvertCutFaceUp = mats.Element("InvertCutFaceUp").Value, .ToolCorrectionStartBevelSide = Val(mats.Element("ToolCorrectionStartBevelSide").Value), .ToolCorrectionEndBevelSide = Val(mats.Element("ToolCorrectionEndBevelSide").Value), .HeadOff = mats.Element("HeadOff").Value, .DefaultSideCut = mats.Element("DefaultSideCut").Value, .IgnoreHeadDepthMessage = mats.Element("IgnoreHeadDepthMessage").Value, .EntrataLama = mats.Element("EntrataLama").Value, .BladeAngle = Val(mats.Element("BladeAngle").Value), .AlertProfondità = mats.Element("AlertProfondità").Value, .FixedSpeedZ = Val(mats.Element("FixedSpeedZ").Value), .UsaMachineRaggioMinValue = mats.Element("UsaMachineRaggioMinValue").Value, .Tastatore = mats.Element("Tastatore").Value, .GestioneQuoteLavoroAria = mats.Element("GestioneQuoteLavoroAria").Value, .ComandoAccensione = mats.Element("ComandoAccensione").Value, .ComandoSpegnimento = mats.Element("ComandoSpegnimento").Value, .VacuumNeeded = mats.Element("VacuumNeeded").Value, .AspiratorNeeded = mats.Element("AspiratorNeeded").Value, .CanBeSetAsFixedTool = mats.Element("CanBeSetAsFixedTool").Value, .ToolColor = mats.Element("ToolColor").Value, .Bilama = mats.Element("Bilama").Value, .OffsetX_Blade2 = Val(mats.Element("OffsetX_Blade2").Value), .OffsetY_Blade2 = Val(mats.Element("OffsetY_Blade2").Value), .SAFE_BreakthroughSpeed = Val(mats.Element("SAFE_BreakthroughSpeed").Value), .SAFE_StraightLineSpeed = Val(mats.Element("SAFE_StraightLineSpeed").Value), .SAFE_RadialSpeed = Val(mats.Element("SAFE_RadialSpeed").Value), .SAFE_DiagonalSpeed = Val(mats.Element("SAFE_DiagonalSpeed").Value), .SAFE_RotationSpeed = Val(mats.Element("SAFE_RotationSpeed").Value), .TouchingProbeOffset_X = Val(mats.Element("TouchingProbeOffset_X").Value), .TouchingProbeOffset_Y = Val(mats.Element("TouchingProbeOffset_Y").Value), .TouchingProbeOffset_Z = Val(mats.Element("TouchingProbeOffset_Z").Value), .CoilMode = mats.Element("CoilMode").Value, .OffsetY = Val(mats.Element("OffsetY").Value)}).ToList()

        Catch ex As Exception
            ' The error is only shown to the user and is not rethrown. Execution then continues
            ' with the empty list, so the caller simply receives Nothing.
            MsgBox(ex.Message)
        End Try

        ' No match and duplicate entries for the same ToolCode both produce Nothing, and the
        ' caller cannot tell which case occurred.
        If ListaMaterialiTemp.Count = 1 Then
            ' Dashes become dots, so "1-2-3" becomes "1.2.3". The exact value "-----" is left
            ' unchanged.
            If ListaMaterialiTemp(0).BitCode <> "-----" Then ListaMaterialiTemp(0).BitCode = ListaMaterialiTemp(0).BitCode.Replace("-", ".")
            ReturnValue = ListaMaterialiTemp(0)
        Else
            ReturnValue = Nothing
        End If
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Walks the entire list without stopping early, so if several enabled tools share the pen
    ''' code, the last one wins; likewise the last tool with IsDefault set. The default does not
    ''' need to be enabled. Example: A (PenCode 3, disabled), B (PenCode 3, enabled), C (IsDefault).
    ''' Pen code 3 returns B's code, and pen code 5 returns C's. A Nothing list throws at the For
    ''' Each.
    ''' </summary>
    Public Shared Function GetTolCodeFromPenCode(pencode As Integer, lt As List(Of Tools)) As String

        Dim TolCodeDefault As String = ""
        Dim TolCodeByPenCode As String = ""
        For Each lt0 In lt
            If lt0.PenCode = pencode And lt0.Enabled Then
                TolCodeByPenCode = lt0.ToolCode
            End If
            If lt0.IsDefault Then
                TolCodeDefault = lt0.ToolCode
            End If
        Next

        ' The default is used only when no enabled tool matched the pen code. If no tool is marked
        ' default either, the initial empty string is returned.
        If TolCodeByPenCode <> "" Then
            Return TolCodeByPenCode
        Else
            Return TolCodeDefault
        End If

    End Function

End Class
End Namespace
