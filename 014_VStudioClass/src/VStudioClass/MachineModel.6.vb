' Updates an existing XML file of machine settings in place from a list of MachineModel objects,
' then saves it back to the same path. The whole document is loaded once, and each machine is
' matched to a MachineModels element by the text of its Model child. Every listed child of that
' element is overwritten with the machine's current value. Scalars are written one by one, and
' collection properties are flattened into delimited strings. No elements are created or removed,
' so the file must already contain every child element for each model being written.
Imports System.Windows
Namespace VStudioClass
Partial Public Class MachineModel

    ''' <summary>
    ''' Each item in lstMachine is written only if the file already has a MachineModels element
    ''' whose Model text equals item.Model. Items with no match are skipped without any error and
    ''' add nothing to the file. If two items share a Model, the later one in the list overwrites
    ''' what the earlier one wrote.
    ''' </summary>
    Public Shared Sub WriteToXmlMachineList(ByVal filepath As String, ByVal lstMachine As List(Of MachineModel))
        ' The file is read completely into memory here and written back only by the Save at the
        ' end, so an exception anywhere in the loops leaves the file on disk unchanged.
        Dim doc As XDocument = XDocument.Load(filepath)

        ' Each machine rescans all MachineModels elements from the start, so the cost grows with
        ' the number of machines times the number of elements in the file.
        For Each item As MachineModel In lstMachine
            ' ThisTable is typed As Object, so every Element and SetValue call below is resolved
            ' by late binding at run time; a misspelled member is only caught when the line
            ' executes.
            For Each ThisTable As Object In doc.Descendants("MachineModels")
                ' The comparison is an exact, case-sensitive string match on the Model text. If an
                ' element has no Model child, Element returns Nothing and reading Value on it
                ' throws.
                If ThisTable.Element("Model").Value = item.Model Then
                    ' Every child name used below must exist under the matched element. Element
                    ' returns Nothing for a missing name, and calling SetValue on that throws,
                    ' which aborts the whole update before anything is saved.
                    ThisTable.Element("Selected").SetValue(item.Selected)
                    ' Str always uses a period as the decimal separator whatever the culture, and
                    ' it puts a leading space before non-negative numbers. For example, X=10.5 and
                    ' Y=-3 produce " 10.5,-3". The pair is written untrimmed, unlike the list
                    ' entries further down.
                    ThisTable.Element("ZeroPezzo").SetValue(Str(item.ZeroPezzo.X) & "," & Str(item.ZeroPezzo.Y))
                    ThisTable.Element("X_ZeroPezzoDX").SetValue(Str(item.X_ZeroPezzoDX))
                    ThisTable.Element("Z_ZeroPezzo").SetValue(Str(item.Z_ZeroPezzo))
                    ThisTable.Element("DistanzaBattutaCW").SetValue(Str(item.DistanzaBattutaCW))
                    ThisTable.Element("DistanzaBattutaCCW").SetValue(Str(item.DistanzaBattutaCCW))
                    ThisTable.Element("ZeroLama").SetValue(Str(item.ZeroLama))
                    ThisTable.Element("ProfonditàIncisione").SetValue(Str(item.ProfonditàIncisione))
                    ThisTable.Element("OffsetTesta2").SetValue(Str(item.OffsetTesta2.X) & "," & Str(item.OffsetTesta2.Y))
                    ThisTable.Element("OffsetCamera").SetValue(Str(item.OffsetCamera.X) & "," & Str(item.OffsetCamera.Y))
                    ThisTable.Element("Tempo_Attesa_Lama_Alta").SetValue(Str(item.Tempo_Attesa_Lama_Alta))
                    ThisTable.Element("Tempo_Attesa_Lama_Bassa").SetValue(Str(item.Tempo_Attesa_Lama_Bassa))
                    ThisTable.Element("Tempo_Attesa_Lama_Bassa_Corners").SetValue(Str(item.Tempo_Attesa_Lama_Bassa_Corners))
                    ThisTable.Element("Tempo_Attesa_Testa_Alta").SetValue(Str(item.Tempo_Attesa_Testa_Alta))
                    ThisTable.Element("Tempo_Attesa_Testa_Bassa").SetValue(Str(item.Tempo_Attesa_Testa_Bassa))
                    ThisTable.Element("Tempo_Attesa_Lama_Alta_Thin").SetValue(Str(item.Tempo_Attesa_Lama_Alta_Thin))
                    ThisTable.Element("Tempo_Attesa_Lama_Bassa_Thin").SetValue(Str(item.Tempo_Attesa_Lama_Bassa_Thin))
                    ThisTable.Element("Tempo_Attesa_Lama_Bassa_Corners_Thin").SetValue(Str(item.Tempo_Attesa_Lama_Bassa_Corners_Thin))
                    ThisTable.Element("Tempo_Attesa_Testa_Alta_Thin").SetValue(Str(item.Tempo_Attesa_Testa_Alta_Thin))
                    ThisTable.Element("Tempo_Attesa_Testa_Bassa_Thin").SetValue(Str(item.Tempo_Attesa_Testa_Bassa_Thin))
                    ThisTable.Element("Z_ZeroPezzo_Testa2").SetValue(Str(item.Z_ZeroPezzo_Testa2))
                    ThisTable.Element("GradiRotazioneCamera").SetValue(Str(item.GradiRotazioneCamera))
                    ThisTable.Element("StepRatioX").SetValue(Str(item.StepRatioX))
                    ThisTable.Element("StepRatioY").SetValue(Str(item.StepRatioY))
                    ' Values passed straight to SetValue, without Str, are formatted by LINQ to
                    ' XML itself. They get no leading space, and a Boolean is written as "true" or
                    ' "false".
                    ThisTable.Element("Caricatore").SetValue(item.Caricatore)
                    ThisTable.Element("Tastatore").SetValue(item.Tastatore)
                    ThisTable.Element("PomelloneMotorizzato").SetValue(item.PomelloneMotorizzato)
                    ThisTable.Element("XTastatore").SetValue(Str(item.XTastatore))
                    ThisTable.Element("YTastatore").SetValue(Str(item.YTastatore))
                    ThisTable.Element("OffsetTastatore").SetValue(Str(item.OffsetTastatore))
                    ThisTable.Element("StepRatioC").SetValue(Str(item.StepRatioC))
                    ThisTable.Element("StepRatioU").SetValue(Str(item.StepRatioU))
                    ThisTable.Element("StepRatioV").SetValue(Str(item.StepRatioV))
                    ThisTable.Element("Dimensione").SetValue(Str(item.Dimensione.Width) & "," & Str(item.Dimensione.Height))
                    ThisTable.Element("Stations").SetValue(item.Stations)
                    ThisTable.Element("LamaMotorizzata").SetValue(item.LamaMotorizzata)
                    ' CInt stores ParkPosition as its integer value rather than as a name, so
                    ' whatever reads this element back has to convert that number.
                    ThisTable.Element("ParkPosition").SetValue(CInt(item.ParkPosition))
                    ThisTable.Element("FineCorsaAVANTIAttivi").SetValue(item.FineCorsaAVANTIAttivi)
                    ThisTable.Element("FineCorsaDIETROAttivi").SetValue(item.FineCorsaDIETROAttivi)
                    ThisTable.Element("FixedTool").SetValue(item.FixedTool)
                    ThisTable.Element("HeadsNumber").SetValue(item.HeadsNumber)
                    ThisTable.Element("TastieraABordo").SetValue(item.TastieraABordo)
                    ThisTable.Element("VisualizzareTastieraSoftware").SetValue(item.VisualizzareTastieraSoftware)
                    ThisTable.Element("ExtraCorsaDestra").SetValue(Str(item.ExtraCorsaDestra))
                    ThisTable.Element("PLCModel").SetValue(CInt(item.PLCModel))
                    ThisTable.Element("ABBASSA_TESTA").SetValue(item.ABBASSA_TESTA)
                    ThisTable.Element("ABBASSA_LAMA").SetValue(item.ABBASSA_LAMA)
                    ThisTable.Element("ABBASSA_TESTA_2").SetValue(item.ABBASSA_TESTA_2)
                    ThisTable.Element("ABBASSA_LAMA_2").SetValue(item.ABBASSA_LAMA_2)
                    ThisTable.Element("ABBASSA_BLOCCO_TESTE").SetValue(item.ABBASSA_BLOCCO_TESTE)
                    ThisTable.Element("BLOCCAGGIO_SX").SetValue(item.BLOCCAGGIO_SX)
                    ThisTable.Element("BLOCCAGGIO_DX").SetValue(item.BLOCCAGGIO_DX)

                    ThisTable.Element("TESTA_BASSA_1").SetValue(item.TESTA_BASSA_1)
                    ThisTable.Element("TESTA_BASSA_2").SetValue(item.TESTA_BASSA_2)
                    ThisTable.Element("LAMA_BASSA_1").SetValue(item.LAMA_BASSA_1)
                    ThisTable.Element("LAMA_BASSA_2").SetValue(item.LAMA_BASSA_2)
                    ThisTable.Element("BLOC_BASSI").SetValue(item.BLOC_BASSI)
                    ThisTable.Element("BLOC_BASSI_DX").SetValue(item.BLOC_BASSI_DX)
                    ThisTable.Element("GRUPPO_TESTE").SetValue(item.GRUPPO_TESTE)

                    ThisTable.Element("START_DX").SetValue(item.START_DX)
                    ThisTable.Element("START_SX").SetValue(item.START_SX)
                    ThisTable.Element("HOME_X").SetValue(item.HOME_X)
                    ThisTable.Element("HOME_Y").SetValue(item.HOME_Y)

                    ThisTable.Element("Velocità_G0").SetValue(item.Velocità_G0)



                    ThisTable.Element("Velocità_Roxy").SetValue(item.Velocità_Roxy)
                    ThisTable.Element("AccelerazioneXY_Roxy").SetValue(item.AccelerazioneXY_Roxy)
                    ThisTable.Element("AccelerazioneXY_G1_Lineare").SetValue(item.AccelerazioneXY_G1_Lineare)
                    ThisTable.Element("AccelerazioneXY_G1_Misto").SetValue(item.AccelerazioneXY_G1_Misto)
                    ThisTable.Element("AccelerazioneXY_G1_Obliqui").SetValue(item.AccelerazioneXY_G1_Obliqui)
                    ThisTable.Element("AccelerazioneXY_G0").SetValue(item.AccelerazioneXY_G0)

                    ThisTable.Element("AccelerazioneZ_Roxy").SetValue(item.AccelerazioneZ_Roxy)
                    ThisTable.Element("AccelerazioneZ_G1_Lineare").SetValue(item.AccelerazioneZ_G1_Lineare)
                    ThisTable.Element("AccelerazioneZ_G1_Misto").SetValue(item.AccelerazioneZ_G1_Misto)
                    ThisTable.Element("AccelerazioneZ_G1_Obliqui").SetValue(item.AccelerazioneZ_G1_Obliqui)
                    ThisTable.Element("AccelerazioneZ_G0").SetValue(item.AccelerazioneZ_G0)

                    ThisTable.Element("LimiteVelocitàG1_Lineare").SetValue(item.LimiteVelocitàG1_Lineare)
                    ThisTable.Element("LimiteVelocitàG1_Misto").SetValue(item.LimiteVelocitàG1_Misto)
                    ThisTable.Element("LimiteVelocitàG1_Obliqui").SetValue(item.LimiteVelocitàG1_Obliqui)

                    ' The head-change position follows the same "X,Y" pattern built with Str as
                    ' ZeroPezzo. Its Z value on the next line goes to SetValue directly instead.
                    ThisTable.Element("XY_HeadChangePosition").SetValue(Str(item.XY_HeadChangePosition.X) & "," & Str(item.XY_HeadChangePosition.Y))
                    ThisTable.Element("Z_HeadChangePosition").SetValue(item.Z_HeadChangePosition)
                    ThisTable.Element("XY_BladeChangePosition").SetValue(Str(item.XY_BladeChangePosition.X) & "," & Str(item.XY_BladeChangePosition.Y))
                    ThisTable.Element("VelocitàZ").SetValue(item.VelocitàZ)

                    ThisTable.Element("DecelerationParmameter").SetValue(Str(item.DecelerationParmameter))
                    ThisTable.Element("RoxyZIndipendenteTesta2").SetValue(item.RoxyZIndipendenteTesta2)
                    ThisTable.Element("VirtualWAx").SetValue(item.VirtualWAx)

                    ThisTable.Element("PomelloRegolazione").SetValue(CInt(item.PomelloRegolazione))
                    ThisTable.Element("AllowPresetFixedTool").SetValue(item.AllowPresetFixedTool)
                    ThisTable.Element("UseSlowDropDown").SetValue(item.UseSlowDropDown)
                    ThisTable.Element("BladeChangeASHeadChange").SetValue(item.BladeChangeASHeadChange)
                    ThisTable.Element("ACCENSIONE_POMPA").SetValue(item.ACCENSIONE_POMPA)
                    ThisTable.Element("TaTaSuRoxy").SetValue(item.TaTaSuRoxy)

                    ThisTable.Element("RaggioMinValue").SetValue(Str(item.RaggioMinValue))
                    ThisTable.Element("ExtraCorsaSuperiore").SetValue(Str(item.ExtraCorsaSuperiore))
                    ThisTable.Element("PLCBy").SetValue(CInt(item.PLCBy))
                    ThisTable.Element("ACCENSIONE_VUOTO").SetValue(item.ACCENSIONE_VUOTO)
                    ThisTable.Element("CorrenteCambioUtensile").SetValue(Str(item.CorrenteCambioUtensile))
                    ThisTable.Element("Velocità_G0_Park").SetValue(item.Velocità_G0_Park)
                    ThisTable.Element("LUCE_TELECAMERA").SetValue(item.LUCE_TELECAMERA)
                    ThisTable.Element("TolleranzaIncisioni").SetValue(Str(item.TolleranzaIncisioni))
                    ThisTable.Element("TolleranzaAperture").SetValue(Str(item.TolleranzaAperture))
                    ThisTable.Element("ToolHolders").SetValue(Str(item.ToolHolders))
                    ThisTable.Element("BILAMA_1_ABBASSA_LAMA_1").SetValue(item.BILAMA_1_ABBASSA_LAMA_1)
                    ThisTable.Element("BILAMA_1_ABBASSA_LAMA_2").SetValue(item.BILAMA_1_ABBASSA_LAMA_2)
                    ThisTable.Element("GestioneResume").SetValue(item.GestioneResume)
                    ThisTable.Element("TipoBloccaggi").SetValue(item.TipoBloccaggi)
                    ThisTable.Element("At54Horizontal").SetValue(item.At54Horizontal)
                    ThisTable.Element("At12Horizontal").SetValue(item.At12Horizontal)
                    ThisTable.Element("At54Vertical").SetValue(item.At54Vertical)
                    ThisTable.Element("At12Vertical").SetValue(item.At12Vertical)
                    ThisTable.Element("At54Oblique").SetValue(item.At54Oblique)
                    ThisTable.Element("At12Oblique").SetValue(item.At12Oblique)

                    ' Each collection below is joined with separators placed only between entries,
                    ' so there is no leading or trailing delimiter. An empty collection writes an
                    ' empty string, which clears the element's text.
                    Dim strPosizioneBloccaggi As String = ""
                    For i As Integer = 0 To item.PosizioneBloccaggi.Count - 1
                        If i > 0 Then
                            strPosizioneBloccaggi &= ";"
                        End If
                        ' Each point becomes "X,Y" with Str's leading spaces trimmed. For example,
                        ' points (1,2) and (3.5,4) give "1,2;3.5,4".
                        strPosizioneBloccaggi &= Str(item.PosizioneBloccaggi(i).X).Trim & "," & Str(item.PosizioneBloccaggi(i).Y).Trim
                    Next
                    ThisTable.Element("PosizioneBloccaggi").SetValue(strPosizioneBloccaggi)
                    Dim strNumerazioneBloccaggi As String = ""
                    For i As Integer = 0 To item.NumerazioneBloccaggi.Count - 1
                        If i > 0 Then
                            strNumerazioneBloccaggi &= ";"
                        End If
                        ' The numbering values use the same trimmed Str formatting, so [1,2,3] is
                        ' written as "1;2;3".
                        strNumerazioneBloccaggi &= Str(item.NumerazioneBloccaggi(i)).Trim
                    Next
                    ThisTable.Element("NumerazioneBloccaggi").SetValue(strNumerazioneBloccaggi)
                    Dim strFixedToolsHead As String = ""
                    For i As Integer = 0 To item.FixedToolsHead.Count - 1
                        If i > 0 Then
                            strFixedToolsHead &= ";"
                        End If
                        strFixedToolsHead &= Str(item.FixedToolsHead(i)).Trim
                    Next
                    ThisTable.Element("FixedToolsHead").SetValue(strFixedToolsHead)
                    ' These entries are appended as they are, not through Str. Nothing is trimmed,
                    ' and any ";" inside an entry would be indistinguishable from the separator.
                    Dim ExtraNoTanToolcodes As String = ""
                    For i As Integer = 0 To item.ExtraNoTanToolcodes.Count - 1
                        If i > 0 Then
                            ExtraNoTanToolcodes &= ";"
                        End If
                        ExtraNoTanToolcodes &= item.ExtraNoTanToolcodes(i)
                    Next
                    ThisTable.Element("ExtraNoTanToolcodes").SetValue(ExtraNoTanToolcodes)
                    ' The same variable is reused for the next list, so it must be reset here.
                    ' Without the reset, the tool codes just written would be prefixed to the
                    ' ABBASSA_LAMA_EXTRA_TOOLS text.
                    ExtraNoTanToolcodes = ""
                    For i As Integer = 0 To item.ABBASSA_LAMA_EXTRA_TOOLS.Count - 1
                        If i > 0 Then
                            ExtraNoTanToolcodes &= ";"
                        End If
                        ExtraNoTanToolcodes &= Str(item.ABBASSA_LAMA_EXTRA_TOOLS(i)).Trim
                    Next
                    ThisTable.Element("ABBASSA_LAMA_EXTRA_TOOLS").SetValue(ExtraNoTanToolcodes)
                    ' The variable is reset again before it is reused for
                    ' ABBASSA_TESTA_EXTRA_TOOLS, for the same reason.
                    ExtraNoTanToolcodes = ""
                    For i As Integer = 0 To item.ABBASSA_TESTA_EXTRA_TOOLS.Count - 1
                        If i > 0 Then
                            ExtraNoTanToolcodes &= ";"
                        End If
                        ExtraNoTanToolcodes &= Str(item.ABBASSA_TESTA_EXTRA_TOOLS(i)).Trim
                    Next
                    ThisTable.Element("ABBASSA_TESTA_EXTRA_TOOLS").SetValue(ExtraNoTanToolcodes)
                    ' Each mask entry is written as its VVC and ISOCommand joined by "=", with
                    ' entries separated by ";". For example, two entries produce "v1=c1;v2=c2".
                    ' Neither part is escaped, so an "=" or ";" inside a value would break the
                    ' layout.
                    Dim VirtualSelnovelCommandMask As String = ""
                    For i As Integer = 0 To item.VirtualSelnovelCommandMask.Count - 1
                        If i > 0 Then
                            VirtualSelnovelCommandMask &= ";"
                        End If
                        VirtualSelnovelCommandMask &= item.VirtualSelnovelCommandMask(i).VVC & "=" & item.VirtualSelnovelCommandMask(i).ISOCommand
                    Next
                    ThisTable.Element("VirtualSelnovelCommandMask").SetValue(VirtualSelnovelCommandMask)

                    ' Tool_Head is a list of lists written with two levels of separators: "/"
                    ' between heads and ";" between the items of one head. For example,
                    ' [[a,b],[c]] becomes "a;b/c".
                    Dim strToolHead As String = ""
                    For i As Integer = 0 To item.Tool_Head.Count - 1
                        If i > 0 Then
                            strToolHead &= "/"
                        End If
                        ' An inner list with no items still produces its "/" slot, so [[a],[],[b]]
                        ' is written as "a//b". This keeps each head's position in the string.
                        For ii As Integer = 0 To item.Tool_Head(i).Count - 1
                            If ii > 0 Then
                                strToolHead &= ";"
                            End If
                            strToolHead &= item.Tool_Head(i).Item(ii)
                        Next
                    Next

                    ThisTable.Element("Tool_Head").SetValue(strToolHead)

                    ' Only the first matching element is updated. Leaving the inner loop here also
                    ' moves on to the next machine, so any later duplicate of the same Model in
                    ' the file keeps its old values.
                    Exit For
                End If
            Next
        Next

        ' Save rewrites the entire file at the original path, including elements that were never
        ' touched, and it runs only once, after every machine has been processed.
        doc.Save(filepath)
    End Sub

End Class

End Namespace
