' Updates the stored record for this tool inside an XML file. WriteToXml loads the whole document,
' looks through the Tools elements for the one whose ToolCode text equals this instance's
' ToolCode, and overwrites that element's children with the current property values. It then saves
' the file back to the same path. If no element matches, nothing is written.
Namespace VStudioClass
Partial Public Class Tools

#Region "Metodi aggiuntivi Tabella Tools"
    ''' <summary>
    ''' NomeFile is both read and overwritten. Only existing child elements are updated, so the
    ''' file's Tools entries must already contain every element name used below.
    ''' </summary>
    Public Sub WriteToXml(ByVal NomeFile As String)
        ' The whole file is loaded into memory. The changes reach disk only through the Save call
        ' inside the loop.
        Dim xDoc As XDocument = XDocument.Load(NomeFile)

        ' The loop variable is typed Object, so Element, Value and SetValue are resolved at run
        ' time through late binding. Descendants also finds Tools elements nested at any depth.
        For Each elemento As Object In xDoc.Descendants("Tools")
            ' The ToolCode text is compared with the property. If a Tools entry lacks a ToolCode
            ' child, Element returns Nothing and reading Value raises an exception before any
            ' later entry is checked.
            If elemento.Element("ToolCode").Value = Me.ToolCode Then
                With Me
                    elemento.Element("ToolCode").SetValue(.ToolCode)
                    elemento.Element("IsDefault").SetValue(.IsDefault)
                    elemento.Element("Enabled").SetValue(.Enabled)
                    ' Str writes numbers with a period as the decimal separator and a leading
                    ' space for non-negative values, whatever the culture. For example, 1.5
                    ' becomes " 1.5" and -2 becomes "-2". Any code that reads these values back
                    ' must accept that leading space.
                    elemento.Element("VGrooveOffsetA").SetValue(Str(.VGrooveOffsetA))
                    elemento.Element("VGrooveOffsetR").SetValue(Str(.VGrooveOffsetR))
                    elemento.Element("BorderDistancesCW").SetValue(Str(.BorderDistancesCW))
                    elemento.Element("BorderDistancesCCW").SetValue(Str(.BorderDistancesCCW))
                    elemento.Element("OvercutActivationHeight").SetValue(Str(.OvercutActivationHeight))
                    elemento.Element("StopAnticipatoOvercut").SetValue(Str(.StopAnticipatoOvercut))
                    elemento.Element("RoxyZCorrection").SetValue(Str(.RoxyZCorrection))
                    elemento.Element("ZeroBlade").SetValue(Str(.ZeroBlade))
                    elemento.Element("KResizingDiritto").SetValue(Str(.KResizingDiritto))
                    elemento.Element("KResizingRovescio").SetValue(Str(.KResizingRovescio))
                    elemento.Element("CorrectionStart").SetValue(Str(.CorrectionStart))
                    elemento.Element("CorrectionEnd").SetValue(Str(.CorrectionEnd))
                    elemento.Element("CorrectionStartVGCW").SetValue(Str(.correctionStartVGCW))  'cambiato correct_Start
                    elemento.Element("CorrectionEndVGCW").SetValue(Str(.CorrectionEndVGCW))
                    elemento.Element("CorrectionStartVGCCW").SetValue(Str(.CorrectionStartVGCCW))  'cambiato correct_Start
                    elemento.Element("CorrectionEndVGCCW").SetValue(Str(.CorrectionEndVGCCW))
                    elemento.Element("OffsetX").SetValue(Str(.OffsetX))
                    elemento.Element("OffsetY").SetValue(Str(.OffsetY))
                    elemento.Element("WaitToolDown").SetValue(Str(.WaitToolDown))
                    elemento.Element("OpenAngleCorrection").SetValue(Str(.OpenAngleCorrection))
                    ' Values written without Str go through SetValue's own conversion. A Boolean,
                    ' for example, is stored as "true" or "false".
                    elemento.Element("DefaultOutside").SetValue(.DefaultOutside)
                    elemento.Element("BladeAdjustMessage").SetValue(.BladeAdjustMessage)
                    elemento.Element("RecutAtEnd").SetValue(.RecutAtEnd)
                    elemento.Element("TipCorrection").SetValue(Str(.TipCorrection))
                    elemento.Element("CorrectionStartReverseCut").SetValue(Str(.CorrectionStartReverseCut))
                    elemento.Element("CorrectionEndReverseCut").SetValue(Str(.CorrectionEndReverseCut))
                    elemento.Element("OpenAngleCorrectionEnd").SetValue(Str(.OpenAngleCorrectionEnd))
                    elemento.Element("VCutOffset").SetValue(Str(.VCutOffset))
                    elemento.Element("CalibrationThickness").SetValue(Str(.CalibrationThickness))
                    elemento.Element("OscillatingMode").SetValue(.OscillatingMode)
                    elemento.Element("RoxyZCorrection2").SetValue(Str(.RoxyZCorrection2))
                    elemento.Element("OpenAngleCorrectionRevC").SetValue(Str(.OpenAngleCorrectionRevC))
                    elemento.Element("OpenAngleCorrectionEndRevC").SetValue(Str(.OpenAngleCorrectionEndRevC))
                    elemento.Element("ZeroHeadDepth").SetValue(Str(.ZeroHeadDepth))
                    elemento.Element("Tempo_Attesa_Lama_Alta").SetValue(Str(.Tempo_Attesa_Lama_Alta))
                    elemento.Element("Tempo_Attesa_Lama_Bassa").SetValue(Str(.Tempo_Attesa_Lama_Bassa))
                    elemento.Element("Tempo_Attesa_Lama_Bassa_Corners").SetValue(Str(.Tempo_Attesa_Lama_Bassa_Corners))
                    elemento.Element("ExternalAdjustmentX").SetValue(Str(.ExternalAdjustmentX))
                    elemento.Element("ExternalAdjustmentY").SetValue(Str(.ExternalAdjustmentY))
                    elemento.Element("IgnoreHeadDepthMessage").SetValue(.IgnoreHeadDepthMessage)
                    elemento.Element("BitCode").SetValue(.BitCode)
                    elemento.Element("OffsetX_Blade2").SetValue(Str(.OffsetX_Blade2))
                    elemento.Element("OffsetY_Blade2").SetValue(Str(.OffsetY_Blade2))
                    elemento.Element("DefaultSideCut").SetValue(.DefaultSideCut)
                End With
                ' Saving and leaving at the first match means only one entry is updated, even when
                ' several share the same ToolCode. It also stops the enumeration before it
                ' continues over the document that was just written.
                xDoc.Save(NomeFile)
                Exit Sub
            End If
        Next
    End Sub
#End Region
End Class
End Namespace
