' Copies the tool-editing controls into the selected tool object, then writes it back to both the
' in-memory tool list and the tools.xml settings file. Before that write, when the tool is flagged
' as default or default-outside, the flag is cleared on one flagged node in the XML and on every
' other tool in the list. The XML file is loaded and saved again for each step, so the final
' update of the tool's own node starts from the file already holding any flag clearing. Changing
' either Roxy Z correction also drops a marker file in the settings folder.
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.IO
Imports VStudioClass
Imports System.Windows.Threading
Imports System.Windows

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Does nothing when no tool is selected. Control text is assigned straight to the tool's
    ''' properties, relying on Visual Basic's implicit conversion.
    ''' </summary>
    Private Sub SaveActualTool()
        If (Not actualTool Is Nothing) Then
            With actualTool
                .ToolCode = lblToolCodeDescr.Content
                .IsDefault = cbxToolDefault.IsChecked
                .Enabled = cbxToolEnabled.IsChecked
                .VGrooveOffsetA = updVgrooveOffsetA.Text
                .VGrooveOffsetR = updVgrooveOffsetR.Text
                .BorderDistancesCW = updBordrerDistancesCW.Text
                .BorderDistancesCCW = updBordrerDistancesCCW.Text
                .OvercutActivationHeight = updOvercutActH.Text
                .StopAnticipatoOvercut = updStopOvercut.Text
                ' This comparison must run before the new values are assigned below, since
                ' afterwards it would always find them equal. The marker is written with "1" only
                ' when at least one stored value differs from the entered text.
                If .RoxyZCorrection <> updRoxyZ.Text Or .RoxyZCorrection2 <> updRoxyZ2.Text Then
                    IO.File.WriteAllText(PathSettings & "\_roxyneeded.dat", "1")
                End If
                .RoxyZCorrection = updRoxyZ.Text
                .RoxyZCorrection2 = updRoxyZ2.Text
                .ZeroBlade = updZeroBlade.Text
                .KResizingDiritto = updKResDritto.Text
                .KResizingRovescio = updKResRovescio.Text
                .OffsetX = updOffsetX.Text
                .OffsetY = updOffsetY.Text
                .WaitToolDown = updWaitToolDown.Text
                .DefaultOutside = cbxDefaultOutside.IsChecked
                .TipCorrection = updTipCorrection.Text
                .ZeroHeadDepth = updZeroH.Text
                .BitCode = cbxBladeCode.Text
                .Tempo_Attesa_Lama_Alta = updBladeUp.Text
                .Tempo_Attesa_Lama_Bassa = updBladeDown.Text
                .Tempo_Attesa_Lama_Bassa_Corners = updBladeDownCorners.Text
                .ExternalAdjustmentX = updExternalAdjustmentX.Text
                .ExternalAdjustmentY = updExternalAdjustmentY.Text
                .IgnoreHeadDepthMessage = chkIgnoreHeadMess.IsChecked
                ' Index 0 gives "FU"; any other index, including -1 when nothing is selected,
                ' gives "FD".
                If cboDefCutSide.SelectedIndex = 0 Then
                    .DefaultSideCut = "FU"
                Else
                    .DefaultSideCut = "FD"
                End If
                .OffsetX_Blade2 = updOffsetX_Blade2.Text
                .OffsetY_Blade2 = updOffsetY_Blade2.Text
            End With
            ' The XML pass and the list pass below differ in reach. In the file only the first
            ' node whose IsDefault reads true is cleared, and the file is saved only if such a
            ' node exists. In the list every other tool with the flag is cleared.
            If actualTool.IsDefault Then
                Dim doc As XDocument = XDocument.Load(PathSettings & "\settings\tools.xml")
                For Each Tool As Object In doc.Descendants("Tools")
                    ' The element text is converted to Boolean. It may be this same tool's node,
                    ' which is rewritten with its real value further down.
                    If Tool.Element("IsDefault").Value Then
                        Tool.Element("IsDefault").SetValue("False")
                        doc.Save(PathSettings & "\settings\tools.xml")
                        Exit For
                    End If
                Next
                ' Tools are told apart by ToolCode, so an entry sharing the edited tool's code
                ' keeps its flag.
                For Each Tool As Tools In ParametriMacchina.listaTools
                    If Tool.IsDefault And Tool.ToolCode <> actualTool.ToolCode Then
                        Tool.IsDefault = False
                    End If
                Next
            End If
            ' Same single-owner handling as for IsDefault, applied to the DefaultOutside flag.
            If actualTool.DefaultOutside Then
                Dim doc As XDocument = XDocument.Load(PathSettings & "\settings\tools.xml")
                For Each Tool As Object In doc.Descendants("Tools")
                    If Tool.Element("DefaultOutside").Value Then
                        Tool.Element("DefaultOutside").SetValue("False")
                        doc.Save(PathSettings & "\settings\tools.xml")
                        Exit For
                    End If
                Next
                For Each Tool As Tools In ParametriMacchina.listaTools
                    If Tool.DefaultOutside And Tool.ToolCode <> actualTool.ToolCode Then
                        Tool.DefaultOutside = False
                    End If
                Next
            End If
            ' Every entry with a matching ToolCode is swapped for the actualTool object itself.
            ' RemoveAt then Insert at the same index keeps the count and order unchanged, so the
            ' loop bound fixed at the start stays valid.
            For i As Integer = 0 To ParametriMacchina.listaTools.Count - 1
                If ParametriMacchina.listaTools(i).ToolCode = actualTool.ToolCode Then
                    ParametriMacchina.listaTools.RemoveAt(i)
                    ParametriMacchina.listaTools.Insert(i, actualTool)
                End If
            Next

            ' The file is reloaded so that any flag clearing saved above is not overwritten by an
            ' older copy.
            Dim dox As XDocument = XDocument.Load(PathSettings & "\settings\tools.xml")
            For Each Tool As Object In dox.Descendants("Tools")
                ' Only the first node with a matching ToolCode is updated. If none matches,
                ' nothing is saved and the file keeps its old values for this tool.
                If Tool.Element("ToolCode").Value = actualTool.ToolCode Then
                    Tool.Element("ToolCode").SetValue(actualTool.ToolCode)
                    Tool.Element("IsDefault").SetValue(actualTool.IsDefault)
                    Tool.Element("Enabled").SetValue(actualTool.Enabled)
                    ' Str formats numbers with a period as the decimal separator and a leading
                    ' space for non-negative values, for example 1.5 becomes " 1.5", whatever the
                    ' current culture is.
                    Tool.Element("VGrooveOffsetA").SetValue(Str(actualTool.VGrooveOffsetA))
                    Tool.Element("VGrooveOffsetR").SetValue(Str(actualTool.VGrooveOffsetR))
                    Tool.Element("BorderDistancesCW").SetValue(Str(actualTool.BorderDistancesCW))
                    Tool.Element("BorderDistancesCCW").SetValue(Str(actualTool.BorderDistancesCCW))
                    Tool.Element("OvercutActivationHeight").SetValue(Str(actualTool.OvercutActivationHeight))
                    Tool.Element("StopAnticipatoOvercut").SetValue(Str(actualTool.StopAnticipatoOvercut))
                    Tool.Element("RoxyZCorrection").SetValue(Str(actualTool.RoxyZCorrection))
                    Tool.Element("RoxyZCorrection2").SetValue(Str(actualTool.RoxyZCorrection2))
                    Tool.Element("ZeroBlade").SetValue(Str(actualTool.ZeroBlade))
                    Tool.Element("KResizingDiritto").SetValue(Str(actualTool.KResizingDiritto))
                    Tool.Element("KResizingRovescio").SetValue(Str(actualTool.KResizingRovescio))
                    ' The correction and angle fields here have no control in this method; they
                    ' are written back with whatever the tool object already held.
                    Tool.Element("CorrectionStart").SetValue(Str(actualTool.CorrectionStart))
                    Tool.Element("CorrectionEnd").SetValue(Str(actualTool.CorrectionEnd))
                    Tool.Element("CorrectionStartVGCW").SetValue(Str(actualTool.correctionStartVGCW))
                    Tool.Element("CorrectionEndVGCW").SetValue(Str(actualTool.CorrectionEndVGCW))
                    Tool.Element("CorrectionStartVGCCW").SetValue(Str(actualTool.CorrectionStartVGCCW))
                    Tool.Element("CorrectionEndVGCCW").SetValue(Str(actualTool.CorrectionEndVGCCW))
                    Tool.Element("OffsetX").SetValue(Str(actualTool.OffsetX))
                    Tool.Element("OffsetY").SetValue(Str(actualTool.OffsetY))
                    Tool.Element("WaitToolDown").SetValue(Str(actualTool.WaitToolDown))
                    Tool.Element("OpenAngleCorrection").SetValue(Str(actualTool.OpenAngleCorrection))
                    ' Booleans passed to SetValue are written as "true" or "false", which the
                    ' Boolean conversion in the flag passes above can read back.
                    Tool.Element("DefaultOutside").SetValue(actualTool.DefaultOutside)
                    Tool.Element("BladeAdjustMessage").SetValue(actualTool.BladeAdjustMessage)
                    Tool.Element("TipCorrection").SetValue(Str(actualTool.TipCorrection))
                    Tool.Element("CorrectionStartReverseCut").SetValue(Str(actualTool.CorrectionStartReverseCut))
                    Tool.Element("CorrectionEndReverseCut").SetValue(Str(actualTool.CorrectionEndReverseCut))
                    Tool.Element("OpenAngleCorrectionEnd").SetValue(Str(actualTool.OpenAngleCorrectionEnd))
                    Tool.Element("OpenAngleCorrectionRevC").SetValue(Str(actualTool.OpenAngleCorrectionRevC))
                    Tool.Element("OpenAngleCorrectionEndRevC").SetValue(Str(actualTool.OpenAngleCorrectionEndRevC))
                    Tool.Element("VCutOffset").SetValue(Str(actualTool.VCutOffset))
                    Tool.Element("ZeroHeadDepth").SetValue(Str(actualTool.ZeroHeadDepth))
                    Tool.Element("BitCode").SetValue(actualTool.BitCode)
                    Tool.Element("Tempo_Attesa_Lama_Alta").SetValue(Str(actualTool.Tempo_Attesa_Lama_Alta))
                    Tool.Element("Tempo_Attesa_Lama_Bassa").SetValue(Str(actualTool.Tempo_Attesa_Lama_Bassa))
                    Tool.Element("Tempo_Attesa_Lama_Bassa_Corners").SetValue(Str(actualTool.Tempo_Attesa_Lama_Bassa_Corners))
                    Tool.Element("ExternalAdjustmentX").SetValue(Str(actualTool.ExternalAdjustmentX))
                    Tool.Element("ExternalAdjustmentY").SetValue(Str(actualTool.ExternalAdjustmentY))
                    Tool.Element("IgnoreHeadDepthMessage").SetValue(actualTool.IgnoreHeadDepthMessage)
                    Tool.Element("OffsetX_Blade2").SetValue(Str(actualTool.OffsetX_Blade2))
                    Tool.Element("OffsetY_Blade2").SetValue(Str(actualTool.OffsetY_Blade2))
                    Tool.Element("DefaultSideCut").SetValue(actualTool.DefaultSideCut)
                    ' Saving inside the match and exiting at once keeps the write to a single save
                    ' per call.
                    dox.Save(PathSettings & "\settings\tools.xml")
                    Exit For
                End If
            Next
        End If
    End Sub

End Class
