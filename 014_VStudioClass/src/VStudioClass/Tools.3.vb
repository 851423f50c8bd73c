' Updates an XML tool file in place from a list of Tools objects. Each object is matched to an
' existing Tools element by its ToolCode child, and that element's child values are then
' overwritten. The whole document is loaded once, edited in memory, and saved back to the same
' path only after every list entry has been handled, so an exception partway through leaves the
' file as it was. Child elements are reached through late-bound calls on Object, which compile
' only with Option Strict off.
Imports System.Math

Namespace VStudioClass
Partial Public Class Tools


	''' <summary>
	''' The file must exist and hold well-formed XML, and every matched Tools element must already
	''' contain each child named below. A list entry whose ToolCode matches no element is skipped
	''' silently, because no new element is ever appended.
	''' </summary>
	Public Shared Sub WriteToXmlToolsList(ByVal NomeFile As String, ByVal lstTools As List(Of Tools))
		Dim xmlDoc As XDocument = XDocument.Load(NomeFile)
		' Each list entry rescans the Tools elements from the start, so the work grows with list
		' length times element count.
		For Each Utensile As Tools In lstTools
			' Descendants finds Tools elements at any depth. Because u is typed Object, member
			' names are resolved case-insensitively at run time, which is why the lowercase
			' element and setvalue calls below work.
			For Each u As Object In xmlDoc.Descendants("Tools")
				' Value is the child's text and is compared as a string, so " T1" with a leading
				' space does not match "T1". If the element has no ToolCode child, Element returns
				' Nothing and reading Value throws a NullReferenceException.
				If u.Element("ToolCode").Value = Utensile.ToolCode Then
					u.element("ToolCode").setvalue(Utensile.ToolCode)
					u.element("ToolDescription").setvalue(Utensile.ToolDescription)
					u.element("Icon").setvalue(Utensile.Icon)
					u.element("TypesOfCut").setvalue(Utensile.TypesOfCut)
					u.element("IsDefault").setvalue(Utensile.IsDefault)
					u.element("Enabled").setvalue(Utensile.Enabled)
					' Str always uses a period as the decimal separator, whatever the culture, and
					' puts a leading space before non-negative numbers. For example, Str(2.5)
					' gives " 2.5" and Str(-0.75) gives "-0.75", so non-negative values are stored
					' with that space.
					u.element("VGrooveOffsetA").setvalue(Str(Utensile.VGrooveOffsetA))
					u.element("VGrooveOffsetR").setvalue(Str(Utensile.VGrooveOffsetR))
					u.element("BorderDistancesCW").setvalue(Str(Utensile.BorderDistancesCW))
					u.element("BorderDistancesCCW").setvalue(Str(Utensile.BorderDistancesCCW))
					u.element("Index").setvalue(Str(Utensile.Index))
					u.element("OvercutActivationHeight").setvalue(Str(Utensile.OvercutActivationHeight))
					u.element("StopAnticipatoOvercut").setvalue(Str(Utensile.StopAnticipatoOvercut))
					u.element("RoxyZCorrection").setvalue(Str(Utensile.RoxyZCorrection))
					u.element("ZeroBlade").setvalue(Str(Utensile.ZeroBlade))
					u.element("KResizingDiritto").setvalue(Str(Utensile.KResizingDiritto))
					u.element("KResizingRovescio").setvalue(Str(Utensile.KResizingRovescio))
					u.element("CorrectionStart").setvalue(Str(Utensile.CorrectionStart))
					u.element("CorrectionEnd").setvalue(Str(Utensile.CorrectionEnd))
					u.element("CorrectionStartVGCW").setvalue(Str(Utensile.correctionStartVGCW))
					u.element("CorrectionEndVGCW").setvalue(Str(Utensile.CorrectionEndVGCW))
					u.element("CorrectionStartVGCCW").setvalue(Str(Utensile.CorrectionStartVGCCW))
					u.element("CorrectionEndVGCCW").setvalue(Str(Utensile.CorrectionEndVGCCW))
					u.element("OffsetX").setvalue(Str(Utensile.OffsetX))
					' Values not wrapped in Str go to SetValue unchanged, and SetValue does the
					' formatting: a Boolean is written as lowercase true or false, and a string is
					' written as is. If a named child is absent, Element returns Nothing, the call
					' throws, and the save never happens.
					u.element("IsBase").setvalue(Utensile.IsBase)
					u.element("ReverseCut").setvalue(Utensile.ReverseCut)
					u.element("TopSideCut").setvalue(Utensile.TopSideCut)
					u.element("CanCutExternal").setvalue(Utensile.CanCutExternal)
					u.element("CutOrder").setvalue(Utensile.CutOrder)
					u.element("CuttingAngle").setvalue(Str(Utensile.CuttingAngle))
					u.element("OpenAngleCorrection").setvalue(Str(Utensile.OpenAngleCorrection))
					u.element("TipCorrection").setvalue(Str(Utensile.TipCorrection))
					u.element("InvertCutFaceDown").setvalue(Utensile.InvertCutFaceDown)
					u.element("TangenzaAuto").setvalue(Utensile.TangenzaAuto)
					u.element("BladeOff").setvalue(Utensile.BladeOff)
					u.element("WaitToolDown").setvalue(Str(Utensile.WaitToolDown))
					u.element("HeadsBlockUp").setvalue(Utensile.HeadsBlockUp)
					u.element("FixedSpeed").setvalue(Str(Utensile.FixedSpeed))
					u.element("FixedAccel").setvalue(Str(Utensile.FixedAccel))
					u.element("DefaultOutside").setvalue(Utensile.DefaultOutside)
					u.element("ToolCorrectionStart").setvalue(Str(Utensile.ToolCorrectionStart))
					u.element("ToolCorrectionEnd").setvalue(Str(Utensile.ToolCorrectionEnd))
					u.element("BladeAdjustMessage").setvalue(Utensile.BladeAdjustMessage)
					u.element("Z_BladeChangePosition").setvalue(Str(Utensile.Z_BladeChangePosition))
					u.element("UIExternalResize").setvalue(Str(Utensile.UIExternalResize))
					u.element("PenCode").setvalue(Str(Utensile.PenCode))
					u.element("RecutAtEnd").setvalue(Str(Utensile.RecutAtEnd))
					u.element("CorrectionStartReverseCut").setvalue(Str(Utensile.CorrectionStartReverseCut))
					u.element("CorrectionEndReverseCut").setvalue(Str(Utensile.CorrectionEndReverseCut))
					u.element("OpenAngleCorrectionEnd").setvalue(Str(Utensile.OpenAngleCorrectionEnd))
					u.element("RelativeExternalResize").setvalue(Str(Utensile.RelativeExternalResize))
					u.element("VCutOffset").setvalue(Str(Utensile.VCutOffset))
					u.element("CalibrationThickness").setvalue(Str(Utensile.CalibrationThickness))
					u.element("OscillatingMode").setvalue(Utensile.OscillatingMode)
					u.element("RoxyZCorrection2").setvalue(Str(Utensile.RoxyZCorrection2))
					u.element("OpenAngleCorrectionRevC").setvalue(Str(Utensile.OpenAngleCorrectionRevC))
					u.element("OpenAngleCorrectionEndRevC").setvalue(Str(Utensile.OpenAngleCorrectionEndRevC))
					u.element("RaggioMINValue").setvalue(Str(Utensile.RaggioMINValue))
					u.element("ZeroHeadDepth").setvalue(Str(Utensile.ZeroHeadDepth))
					u.element("Tempo_Attesa_Lama_Alta").setvalue(Str(Utensile.Tempo_Attesa_Lama_Alta))
					u.element("Tempo_Attesa_Lama_Bassa").setvalue(Str(Utensile.Tempo_Attesa_Lama_Bassa))
					u.element("Tempo_Attesa_Lama_Bassa_Corners").setvalue(Str(Utensile.Tempo_Attesa_Lama_Bassa_Corners))
					u.element("ExternalAdjustmentX").setvalue(Str(Utensile.ExternalAdjustmentX))
					u.element("ExternalAdjustmentY").setvalue(Str(Utensile.ExternalAdjustmentY))
					u.element("BitCode").setvalue(Utensile.BitCode)
					u.element("InvertCutFaceUp").setvalue(Utensile.InvertCutFaceUp)
					u.element("ToolCorrectionStartBevelSide").setvalue(Str(Utensile.ToolCorrectionStartBevelSide))
					u.element("ToolCorrectionEndBevelSide").setvalue(Str(Utensile.ToolCorrectionEndBevelSide))
					u.element("HeadOff").setvalue(Utensile.HeadOff)
					u.element("DefaultSideCut").setvalue(Utensile.DefaultSideCut)
					u.element("IgnoreHeadDepthMessage").setvalue(Utensile.IgnoreHeadDepthMessage)
					u.element("EntrataLama").setvalue(Utensile.EntrataLama)
					u.element("BladeAngle").setvalue(Str(Utensile.BladeAngle))
					u.element("AlertProfondità").setvalue(Utensile.AlertProfondità)
					u.element("FixedSpeedZ").setvalue(Str(Utensile.FixedSpeedZ))
					u.element("UsaMachineRaggioMinValue").setvalue(Utensile.UsaMachineRaggioMinValue)
					u.element("Tastatore").setvalue(Utensile.Tastatore)
					u.element("GestioneQuoteLavoroAria").setvalue(Utensile.GestioneQuoteLavoroAria)
					u.element("ComandoAccensione").setvalue(Utensile.ComandoAccensione)
					u.element("ComandoSpegnimento").setvalue(Utensile.ComandoSpegnimento)
					u.element("VacuumNeeded").setvalue(Utensile.VacuumNeeded)
					u.element("AspiratorNeeded").setvalue(Utensile.AspiratorNeeded)
					u.element("CanBeSetAsFixedTool").setvalue(Utensile.CanBeSetAsFixedTool)
					u.element("ToolColor").setvalue(Utensile.ToolColor)
					u.element("Bilama").setvalue(Utensile.Bilama)
					u.element("OffsetX_Blade2").setvalue(Str(Utensile.OffsetX_Blade2))
					u.element("OffsetY_Blade2").setvalue(Str(Utensile.OffsetY_Blade2))
					u.element("SAFE_BreakthroughSpeed").setvalue(Str(Utensile.SAFE_BreakthroughSpeed))
					u.element("SAFE_StraightLineSpeed").setvalue(Str(Utensile.SAFE_StraightLineSpeed))
					u.element("SAFE_RadialSpeed").setvalue(Str(Utensile.SAFE_RadialSpeed))
					u.element("SAFE_DiagonalSpeed").setvalue(Str(Utensile.SAFE_DiagonalSpeed))
					u.element("SAFE_RotationSpeed").setvalue(Str(Utensile.SAFE_RotationSpeed))
					u.element("OffsetY").setvalue(Str(Utensile.OffsetY))
					' This leaves only the inner loop, so only the first element with this code in
					' document order is updated. If the list holds the same code twice, the later
					' entry's values win, since both overwrite that same element.
					Exit For
				End If
			Next
		Next
		' Save runs once, after all updates, and rewrites the file even when the list is empty or
		' nothing matched.
		xmlDoc.Save(NomeFile)
	End Sub

End Class
End Namespace
