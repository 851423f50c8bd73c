' Builds a machine description from the entry flagged Selected in settings\machinemodels.xml, and
' saves calibration values back to that file. The Boolean constructor finds the settings folder
' and checks the file, rebuilding its structure when the check throws. It parses every selected
' MachineModels element into a temporary instance, then copies the first one field by field into
' Me, normalising FixedTool and Tool_Head and filling a few fallbacks on the way. WriteToXml
' relies on the pathsettings the constructor sets: it clears the first Selected flag, then marks
' the element whose Model equals this Model and rewrites its calibration fields.
Namespace VStudioClass
Partial Public Class MachineModel
    ' What only the alternates MachineModel.3.vb (Tool_Head, New(def)) and MachineModel.5.vb (the
    ' instance WriteToXml) add to the property version in MachineModel.vb and .2; those two files
    ' stay out of the build.

    Public Tool_Head As New List(Of List(Of String))

    ''' <summary>
    ''' The def argument is not read; every call loads the Selected entry from the file. A failure
    ''' to read or parse that entry reaches the caller as an exception after a message box.
    ''' </summary>
    Public Sub New(def As Boolean) 'per macchina di default, uso questo costruttore solo qua e ora per costruire una macchina a 1 attacco anche se è per 2
        ' Under a debugger the settings root is three folders above the executable's folder plus
        ' VirtualApplicationPath, e.g. ...\Proj\bin\Debug\net48 gives
        ' ...\Proj\VirtualApplicationPath; otherwise it is the executable's own folder.
        pathsettings = If(Debugger.IsAttached, IO.Directory.GetParent(IO.Directory.GetParent(IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName, My.Application.Info.DirectoryPath)
        If Debugger.IsAttached Then pathsettings += "\VirtualApplicationPath"
        Try
            ' Any exception from Check is taken as a structure mismatch, and AggiornaStruttura
            ' runs on the same file before it is read; an exception thrown by AggiornaStruttura
            ' itself is not caught here.
            Check(pathsettings & "\settings\machinemodels.xml", False)
        Catch ex As Exception 'xsd non corretto
            AggiornaStruttura(pathsettings & "\settings\machinemodels.xml")
        End Try
        ' The list starts empty, so a Count of zero after the query means no element passed the
        ' Selected filter.
        Dim list As New List(Of MachineModel)
        ' Every child element named in the query must exist, because Element returns Nothing for a
        ' missing one and reading its Value then throws. Fields read with Val become 0 on blank
        ' text and stop at the first non-numeric character (Val("12abc") is 12), whereas the
        ' Double.Parse fields throw.
        Try

            ' Each MachineModels descendant whose Selected text converts to True becomes a new
            ' MachineModel; text other than true or false throws and is caught below. The Thin
            ' times use IIf, which evaluates both branches, so the normal and the Thin elements
            ' must both be present; when AggiuntiTempiThin is True the Thin times copy the normal
            ' ones. FixedToolsHead keeps only the entries that parse as integers, e.g. "1;x;3"
            ' gives {1, 3}.
            list = (From tdet In XDocument.Load(pathsettings & "\settings\machinemodels.xml").Descendants("MachineModels") Where tdet.Element("Selected").Value Select New MachineModel With {.Model = tdet.Element("Model").Value,
                    .Dimensione = getSize(tdet.Element("Dimensione").Value),
                    .Selected = tdet.Element("Selected").Value,
                    .Stations = tdet.Element("Stations").Value,
                    .PosizioneBloccaggi = getListOfPoint(tdet.Element("PosizioneBloccaggi").Value),
                    .NumerazioneBloccaggi = getListOfInteger(tdet.Element("NumerazioneBloccaggi").Value),
                    .LamaMotorizzata = tdet.Element("LamaMotorizzata").Value,
                    .ParkPosition = CType(tdet.Element("ParkPosition").Value, EnumClass.ParkPos),
                    .FineCorsaAVANTIAttivi = tdet.Element("FineCorsaAVANTIAttivi").Value,
                    .FineCorsaDIETROAttivi = tdet.Element("FineCorsaDIETROAttivi").Value,
                    .HeadsNumber = Val(tdet.Element("HeadsNumber").Value),
                    .FixedTool = tdet.Element("FixedTool").Value,
                    .TastieraABordo = tdet.Element("TastieraABordo").Value,
                    .VisualizzareTastieraSoftware = tdet.Element("VisualizzareTastieraSoftware").Value,
                    .ExtraCorsaDestra = Double.Parse(tdet.Element("ExtraCorsaDestra").Value, System.Globalization.CultureInfo.InvariantCulture),
                    .PLCModel = CType(tdet.Element("PLCModel").Value, EnumClass.PLC),
                    .ABBASSA_TESTA = tdet.Element("ABBASSA_TESTA").Value,
                    .ABBASSA_LAMA = tdet.Element("ABBASSA_LAMA").Value,
                    .ABBASSA_TESTA_2 = tdet.Element("ABBASSA_TESTA_2").Value,
                    .ABBASSA_LAMA_2 = tdet.Element("ABBASSA_LAMA_2").Value,
                    .ABBASSA_BLOCCO_TESTE = tdet.Element("ABBASSA_BLOCCO_TESTE").Value,
                    .BLOCCAGGIO_SX = tdet.Element("BLOCCAGGIO_SX").Value,
                    .BLOCCAGGIO_DX = tdet.Element("BLOCCAGGIO_DX").Value,
                    .TESTA_BASSA_1 = tdet.Element("TESTA_BASSA_1").Value,
                    .TESTA_BASSA_2 = tdet.Element("TESTA_BASSA_2").Value,
                    .LAMA_BASSA_1 = tdet.Element("LAMA_BASSA_1").Value,
                    .LAMA_BASSA_2 = tdet.Element("LAMA_BASSA_2").Value,
                    .BLOC_BASSI = tdet.Element("BLOC_BASSI").Value,
                    .BLOC_BASSI_DX = tdet.Element("BLOC_BASSI_DX").Value,
                    .GRUPPO_TESTE = tdet.Element("GRUPPO_TESTE").Value,
                    .START_DX = tdet.Element("START_DX").Value,
                    .START_SX = tdet.Element("START_SX").Value,
                    .HOME_X = tdet.Element("HOME_X").Value,
                    .HOME_Y = tdet.Element("HOME_Y").Value,
                    .Velocità_G0 = tdet.Element("Velocità_G0").Value,
                    .Velocità_Roxy = tdet.Element("Velocità_Roxy").Value,
                    .AccelerazioneXY_Roxy = tdet.Element("AccelerazioneXY_Roxy").Value,
                    .AccelerazioneXY_G1_Lineare = tdet.Element("AccelerazioneXY_G1_Lineare").Value,
                    .AccelerazioneXY_G1_Misto = tdet.Element("AccelerazioneXY_G1_Misto").Value,
                    .AccelerazioneXY_G1_Obliqui = tdet.Element("AccelerazioneXY_G1_Obliqui").Value,
                    .AccelerazioneXY_G0 = tdet.Element("AccelerazioneXY_G0").Value,
                    .AccelerazioneZ_Roxy = tdet.Element("AccelerazioneZ_Roxy").Value,
                    .AccelerazioneZ_G1_Lineare = tdet.Element("AccelerazioneZ_G1_Lineare").Value,
                    .AccelerazioneZ_G1_Misto = tdet.Element("AccelerazioneZ_G1_Misto").Value,
                    .AccelerazioneZ_G1_Obliqui = tdet.Element("AccelerazioneZ_G1_Obliqui").Value,
                    .AccelerazioneZ_G0 = tdet.Element("AccelerazioneZ_G0").Value,
                    .LimiteVelocitàG1_Lineare = tdet.Element("LimiteVelocitàG1_Lineare").Value,
                    .LimiteVelocitàG1_Misto = tdet.Element("LimiteVelocitàG1_Misto").Value,
                    .LimiteVelocitàG1_Obliqui = tdet.Element("LimiteVelocitàG1_Obliqui").Value,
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
                    .RoxyZIndipendenteTesta2 = tdet.Element("RoxyZIndipendenteTesta2").Value,
                    .Z_ZeroPezzo_Testa2 = Val(tdet.Element("Z_ZeroPezzo_Testa2").Value),
                    .VirtualWAx = tdet.Element("VirtualWAx").Value,
                    .FixedToolsHead = (From str In tdet.Element("FixedToolsHead").Value.Split(";"c).ToList Where Integer.TryParse(str, 0) Select Integer.Parse(str)).ToList,
                    .PomelloRegolazione = CType(tdet.Element("PomelloRegolazione").Value, EnumClass.TipoPomello),
                    .AllowPresetFixedTool = tdet.Element("AllowPresetFixedTool").Value,
                    .UseSlowDropDown = tdet.Element("UseSlowDropDown").Value,
                    .ExtraNoTanToolcodes = getListOfString(tdet.Element("ExtraNoTanToolcodes").Value),
                    .ABBASSA_TESTA_EXTRA_TOOLS = getListOfInteger(tdet.Element("ABBASSA_TESTA_EXTRA_TOOLS").Value),
                    .ABBASSA_LAMA_EXTRA_TOOLS = getListOfInteger(tdet.Element("ABBASSA_LAMA_EXTRA_TOOLS").Value),
                    .GradiRotazioneCamera = Val(tdet.Element("GradiRotazioneCamera").Value),
                    .BladeChangeASHeadChange = tdet.Element("BladeChangeASHeadChange").Value,
                    .StepRatioX = Val(tdet.Element("StepRatioX").Value),
                    .StepRatioY = Val(tdet.Element("StepRatioY").Value),
                    .ACCENSIONE_POMPA = tdet.Element("ACCENSIONE_POMPA").Value,
                    .TaTaSuRoxy = tdet.Element("TaTaSuRoxy").Value,
                    .Caricatore = tdet.Element("Caricatore").Value,
                    .RaggioMinValue = Val(tdet.Element("RaggioMinValue").Value),
                    .ExtraCorsaSuperiore = Double.Parse(tdet.Element("ExtraCorsaSuperiore").Value, System.Globalization.CultureInfo.InvariantCulture),
                    .PLCBy = CType(tdet.Element("PLCBy").Value, EnumClass.PLCBYCODE),
                    .Tastatore = tdet.Element("Tastatore").Value,
                    .PomelloneMotorizzato = tdet.Element("PomelloneMotorizzato").Value,
                    .XTastatore = Val(tdet.Element("XTastatore").Value),
                    .YTastatore = Val(tdet.Element("YTastatore").Value),
                    .OffsetTastatore = Val(tdet.Element("OffsetTastatore").Value),
                    .ACCENSIONE_VUOTO = tdet.Element("ACCENSIONE_VUOTO").Value,
                    .VirtualSelnovelCommandMask = getListOfVVC(tdet.Element("VirtualSelnovelCommandMask").Value),
                    .StepRatioC = Val(tdet.Element("StepRatioC").Value),
                    .CorrenteCambioUtensile = Val(tdet.Element("CorrenteCambioUtensile").Value),
                    .Velocità_G0_Park = tdet.Element("Velocità_G0_Park").Value,
                    .LUCE_TELECAMERA = tdet.Element("LUCE_TELECAMERA").Value,
                    .TolleranzaIncisioni = Val(tdet.Element("TolleranzaIncisioni").Value),
                    .TolleranzaAperture = Val(tdet.Element("TolleranzaAperture").Value),
                    .Tool_Head_Str = tdet.Element("Tool_Head").Value,
                    .ToolHolders = Val(tdet.Element("ToolHolders").Value),
                    .StepRatioU = Val(tdet.Element("StepRatioU").Value),
                    .StepRatioV = Val(tdet.Element("StepRatioV").Value),
                    .BILAMA_1_ABBASSA_LAMA_1 = tdet.Element("BILAMA_1_ABBASSA_LAMA_1").Value,
                    .BILAMA_1_ABBASSA_LAMA_2 = tdet.Element("BILAMA_1_ABBASSA_LAMA_2").Value,
                    .GestioneResume = tdet.Element("GestioneResume").Value,
                    .At54Horizontal = tdet.Element("At54Horizontal").Value,
                    .At12Horizontal = tdet.Element("At12Horizontal").Value,
                    .At54Vertical = tdet.Element("At54Vertical").Value,
                    .At12Vertical = tdet.Element("At12Vertical").Value,
                    .At54Oblique = tdet.Element("At54Oblique").Value,
                    .At12Oblique = tdet.Element("At12Oblique").Value,
                    .CenterParkPositionOffset = Double.Parse(tdet.Element("CenterParkPositionOffset").Value, System.Globalization.CultureInfo.InvariantCulture),
                    .TipoBloccaggi = tdet.Element("TipoBloccaggi").Value}).ToList
        Catch ex As Exception
            ' After the message the original exception is passed on to the caller.
            MsgBox("New Machine : " & ex.Message, MsgBoxStyle.Critical)
            Throw
        End Try
        ' Throws a clear error when nothing passed the filter, instead of failing on list(0)
        ' below.
        If list.Count = 0 Then Throw New InvalidOperationException("New Machine : no machine marked Selected in machinemodels.xml")
        ' With several elements flagged Selected, only the first in document order is used.
        Dim newmachine As MachineModel = list(0)
        'prima versione visual studio non memorizza la macchina con l'offset della telecamera, ne la corse della macchina ... array
        Me.Model = newmachine.Model
        ' The parsed instance is discarded after this copy, so this sequence decides which parsed
        ' values reach Me.
        Me.Dimensione = newmachine.Dimensione
        Me.Stations = newmachine.Stations
        Me.PosizioneBloccaggi = newmachine.PosizioneBloccaggi
        Me.NumerazioneBloccaggi = newmachine.NumerazioneBloccaggi
        Me.TipoBloccaggi = newmachine.TipoBloccaggi
        Me.LamaMotorizzata = newmachine.LamaMotorizzata
        Me.ParkPosition = newmachine.ParkPosition
        Me.FineCorsaAVANTIAttivi = newmachine.FineCorsaAVANTIAttivi
        Me.FineCorsaDIETROAttivi = newmachine.FineCorsaDIETROAttivi
        Me.HeadsNumber = newmachine.HeadsNumber
        Me.FixedTool = newmachine.FixedTool
        ' FixedTool is a ';'-separated list. Each entry without a '-' gets a suffix chosen by its
        ' upper-cased name, while the original spelling is kept. For example
        ' "T90Grey;TPenGold-PEN001;X" becomes "T90Grey-L100;TPenGold-PEN001;X": the second entry
        ' already has a dash and the third matches no case.
        Dim newfix() As String = Me.FixedTool.Split(";"c)
        For indx = 0 To newfix.Count - 1
            If Not newfix(indx).Contains("-") Then
                Select Case newfix(indx).ToUpper
                    Case "T90GREY", "T90TANGREY", "T90XGREY"
                        newfix(indx) += "-L100"
                    Case "TOSCBLACK", "TOSCXBLACK"
                        newfix(indx) += "-TC10"
                    Case "TPLOTGOLD"
                        newfix(indx) += "-PLO"
                    Case "TPENGOLD"
                        newfix(indx) += "-PEN001"
                End Select
            End If
        Next
        ' FixedTool must be emptied before the loop because the loop appends to it; otherwise the
        ' rebuilt list would be added after the old text. An empty FixedTool splits into one empty
        ' entry and comes back as "".
        Me.FixedTool = "" 'NON ELIMINARE NON TOCCARE ATTENZIONE
        For indx = 0 To newfix.Count - 1
            ' The separator goes before every entry except the first, so no leading or trailing
            ' ';' appears.
            If indx <> 0 Then Me.FixedTool += ";"
            Me.FixedTool += newfix(indx)
        Next

        Me.TastieraABordo = newmachine.TastieraABordo
        Me.VisualizzareTastieraSoftware = newmachine.VisualizzareTastieraSoftware
        Me.ExtraCorsaDestra = newmachine.ExtraCorsaDestra
        Me.PLCModel = newmachine.PLCModel
        Me.ABBASSA_TESTA = newmachine.ABBASSA_TESTA
        Me.ABBASSA_LAMA = newmachine.ABBASSA_LAMA
        Me.ABBASSA_TESTA_2 = newmachine.ABBASSA_TESTA_2
        Me.ABBASSA_LAMA_2 = newmachine.ABBASSA_LAMA_2
        Me.ABBASSA_BLOCCO_TESTE = newmachine.ABBASSA_BLOCCO_TESTE
        Me.BLOCCAGGIO_SX = newmachine.BLOCCAGGIO_SX
        Me.BLOCCAGGIO_DX = newmachine.BLOCCAGGIO_DX
        Me.TESTA_BASSA_1 = newmachine.TESTA_BASSA_1
        Me.TESTA_BASSA_2 = newmachine.TESTA_BASSA_2
        Me.LAMA_BASSA_1 = newmachine.LAMA_BASSA_1
        Me.LAMA_BASSA_2 = newmachine.LAMA_BASSA_2
        Me.BLOC_BASSI = newmachine.BLOC_BASSI
        Me.BLOC_BASSI_DX = newmachine.BLOC_BASSI_DX
        Me.GRUPPO_TESTE = newmachine.GRUPPO_TESTE
        Me.START_DX = newmachine.START_DX
        Me.START_SX = newmachine.START_SX
        Me.HOME_X = newmachine.HOME_X
        Me.HOME_Y = newmachine.HOME_Y
        Me.Velocità_G0 = newmachine.Velocità_G0
        Me.Velocità_Roxy = newmachine.Velocità_Roxy
        Me.AccelerazioneXY_Roxy = newmachine.AccelerazioneXY_Roxy
        Me.AccelerazioneXY_G1_Lineare = newmachine.AccelerazioneXY_G1_Lineare
        Me.AccelerazioneXY_G1_Misto = newmachine.AccelerazioneXY_G1_Misto
        Me.AccelerazioneXY_G1_Obliqui = newmachine.AccelerazioneXY_G1_Obliqui
        Me.AccelerazioneXY_G0 = newmachine.AccelerazioneXY_G0
        Me.AccelerazioneZ_Roxy = newmachine.AccelerazioneZ_Roxy
        Me.AccelerazioneZ_G1_Lineare = newmachine.AccelerazioneZ_G1_Lineare
        Me.AccelerazioneZ_G1_Misto = newmachine.AccelerazioneZ_G1_Misto
        Me.AccelerazioneZ_G1_Obliqui = newmachine.AccelerazioneZ_G1_Obliqui
        Me.AccelerazioneZ_G0 = newmachine.AccelerazioneZ_G0
        Me.LimiteVelocitàG1_Lineare = newmachine.LimiteVelocitàG1_Lineare
        Me.LimiteVelocitàG1_Misto = newmachine.LimiteVelocitàG1_Misto
        Me.LimiteVelocitàG1_Obliqui = newmachine.LimiteVelocitàG1_Obliqui
        Me.XY_HeadChangePosition = newmachine.XY_HeadChangePosition
        Me.Z_HeadChangePosition = newmachine.Z_HeadChangePosition
        Me.XY_BladeChangePosition = newmachine.XY_BladeChangePosition
        Me.ZeroPezzo = newmachine.ZeroPezzo
        Me.X_ZeroPezzoDX = newmachine.X_ZeroPezzoDX
        Me.Z_ZeroPezzo = newmachine.Z_ZeroPezzo
        Me.DistanzaBattutaCW = newmachine.DistanzaBattutaCW
        Me.DistanzaBattutaCCW = newmachine.DistanzaBattutaCCW
        Me.ZeroLama = newmachine.ZeroLama
        Me.ProfonditàIncisione = newmachine.ProfonditàIncisione
        Me.OffsetTesta2 = newmachine.OffsetTesta2
        Me.OffsetCamera = newmachine.OffsetCamera
        Me.Tempo_Attesa_Lama_Bassa = newmachine.Tempo_Attesa_Lama_Bassa
        Me.Tempo_Attesa_Lama_Alta = newmachine.Tempo_Attesa_Lama_Alta
        Me.Tempo_Attesa_Testa_Bassa = newmachine.Tempo_Attesa_Testa_Bassa
        Me.Tempo_Attesa_Testa_Alta = newmachine.Tempo_Attesa_Testa_Alta
        Me.Tempo_Attesa_Lama_Bassa_Corners = newmachine.Tempo_Attesa_Lama_Bassa_Corners
        ' A corner wait of 0, which Val also gives for blank text, falls back to
        ' Tempo_Attesa_Lama_Bassa, e.g. 0 and 0.3 give 0.3. Both branches overwrite the assignment
        ' just above.
        If Me.Tempo_Attesa_Lama_Bassa_Corners = 0.0 Then
            Me.Tempo_Attesa_Lama_Bassa_Corners = newmachine.Tempo_Attesa_Lama_Bassa
        Else
            Me.Tempo_Attesa_Lama_Bassa_Corners = newmachine.Tempo_Attesa_Lama_Bassa_Corners
        End If
        ' The Thin values arrive already resolved by the IIf choice in the query, so no zero
        ' fallback is applied to them.
        Me.Tempo_Attesa_Lama_Bassa_Thin = newmachine.Tempo_Attesa_Lama_Bassa_Thin
        Me.Tempo_Attesa_Lama_Alta_Thin = newmachine.Tempo_Attesa_Lama_Alta_Thin
        Me.Tempo_Attesa_Testa_Bassa_Thin = newmachine.Tempo_Attesa_Testa_Bassa_Thin
        Me.Tempo_Attesa_Testa_Alta_Thin = newmachine.Tempo_Attesa_Testa_Alta_Thin
        Me.Tempo_Attesa_Lama_Bassa_Corners_Thin = newmachine.Tempo_Attesa_Lama_Bassa_Corners_Thin
        Me.VelocitàZ = newmachine.VelocitàZ
        ' A VelocitàZ of 0, including a blank element read by Val, is replaced by Velocità_G0,
        ' e.g. 0 and 3000 give 3000.
        If Me.VelocitàZ = 0 Then Me.VelocitàZ = newmachine.Velocità_G0
        Me.DecelerationParmameter = newmachine.DecelerationParmameter
        Me.RoxyZIndipendenteTesta2 = newmachine.RoxyZIndipendenteTesta2
        Me.Z_ZeroPezzo_Testa2 = newmachine.Z_ZeroPezzo_Testa2
        Me.VirtualWAx = newmachine.VirtualWAx
        Me.FixedToolsHead = newmachine.FixedToolsHead
        Me.PomelloRegolazione = newmachine.PomelloRegolazione
        Me.AllowPresetFixedTool = newmachine.AllowPresetFixedTool
        Me.UseSlowDropDown = newmachine.UseSlowDropDown
        Me.ExtraNoTanToolcodes = newmachine.ExtraNoTanToolcodes
        Me.ABBASSA_LAMA_EXTRA_TOOLS = newmachine.ABBASSA_LAMA_EXTRA_TOOLS
        Me.ABBASSA_TESTA_EXTRA_TOOLS = newmachine.ABBASSA_TESTA_EXTRA_TOOLS
        Me.GradiRotazioneCamera = newmachine.GradiRotazioneCamera
        Me.BladeChangeASHeadChange = newmachine.BladeChangeASHeadChange
        Me.StepRatioX = newmachine.StepRatioX
        Me.StepRatioY = newmachine.StepRatioY
        Me.ACCENSIONE_POMPA = newmachine.ACCENSIONE_POMPA
        Me.TaTaSuRoxy = newmachine.TaTaSuRoxy
        Me.Caricatore = newmachine.Caricatore
        Me.RaggioMinValue = newmachine.RaggioMinValue
        Me.ExtraCorsaSuperiore = newmachine.ExtraCorsaSuperiore
        Me.PLCBy = newmachine.PLCBy
        Me.Tastatore = newmachine.Tastatore
        Me.PomelloneMotorizzato = newmachine.PomelloneMotorizzato
        Me.XTastatore = newmachine.XTastatore
        Me.YTastatore = newmachine.YTastatore
        Me.OffsetTastatore = newmachine.OffsetTastatore
        Me.ACCENSIONE_VUOTO = newmachine.ACCENSIONE_VUOTO
        Me.VirtualSelnovelCommandMask = newmachine.VirtualSelnovelCommandMask
        Me.StepRatioC = newmachine.StepRatioC
        Me.CorrenteCambioUtensile = newmachine.CorrenteCambioUtensile
        ' These are not read from the file: Pause, lastTool and the four last positions get the
        ' same fixed start values on every construction.
        Me.Pause = False
        Me.lastTool = ""
        Me.lastBladePosition1 = -100
        Me.lastBladePosition2 = -100
        Me.lastHeadPosition1 = -100
        Me.lastHeadPosition2 = -100
        Me.Velocità_G0_Park = newmachine.Velocità_G0_Park
        ' Tool_Head_Str is split on '/' into groups and each group on ';' into a list, e.g.
        ' "A;B/C" gives [[A, B], [C]], and an empty string gives one list holding one empty
        ' string. Tool_Head is appended to and starts empty from its field initializer, so one
        ' construction fills it once.
        Dim strs() As String = newmachine.Tool_Head_Str.Split(CChar("/"))
        For ind = 0 To strs.Count - 1
            Me.Tool_Head.Add(strs(ind).Split(";"c).ToList)
        Next
        Me.ToolHolders = newmachine.ToolHolders
        Me.LUCE_TELECAMERA = newmachine.LUCE_TELECAMERA
        Me.TolleranzaAperture = newmachine.TolleranzaAperture
        Me.TolleranzaIncisioni = newmachine.TolleranzaIncisioni
        Me.StepRatioU = newmachine.StepRatioU
        Me.StepRatioV = newmachine.StepRatioV
        Me.BILAMA_1_ABBASSA_LAMA_1 = newmachine.BILAMA_1_ABBASSA_LAMA_1
        Me.BILAMA_1_ABBASSA_LAMA_2 = newmachine.BILAMA_1_ABBASSA_LAMA_2
        Me.GestioneResume = newmachine.GestioneResume
        Me.At54Horizontal = newmachine.At54Horizontal
        Me.At12Horizontal = newmachine.At12Horizontal
        Me.At54Vertical = newmachine.At54Vertical
        Me.At12Vertical = newmachine.At12Vertical
        Me.At54Oblique = newmachine.At54Oblique
        Me.At12Oblique = newmachine.At12Oblique
        ' Read with Double.Parse, so a blank CenterParkPositionOffset element throws instead of
        ' giving 0.
        Me.CenterParkPositionOffset = newmachine.CenterParkPositionOffset
    End Sub


    ''' <summary>
    ''' Saves this instance's calibration values into the element whose Model matches and moves the
    ''' Selected flag to it, so the next Boolean construction loads this machine. The file path
    ''' comes from pathsettings, which must already be set.
    ''' </summary>
    Public Sub WriteToXml()

        ' First pass: only the first element flagged Selected is cleared, and the file is saved at
        ' once, before the target element is looked up.
        Dim xmlfile As XDocument = XDocument.Load(pathsettings & "\settings\machinemodels.xml")

        For Each xmlNode As Object In xmlfile.Descendants("MachineModels")
            ' xmlNode is declared As Object, so Element is late bound; the Selected text is
            ' converted to Boolean here, and text other than true or false throws.
            If xmlNode.Element("Selected").Value Then
                ' SetValue(False) stores "false", which the same Boolean conversion reads back as
                ' False on the next load.
                xmlNode.Element("Selected").SetValue(False)
                xmlfile.Save(pathsettings & "\settings\machinemodels.xml")
                Exit For
            End If
        Next

        ' The file is loaded again so the second pass starts from the saved state. If no element's
        ' Model equals this Model, nothing matches, the cleared flag is already on disk and no
        ' element is Selected, so the next Boolean construction throws InvalidOperationException.
        xmlfile = XDocument.Load(pathsettings & "\settings\machinemodels.xml")

        For Each xmlNode As Object In xmlfile.Descendants("MachineModels")
            If xmlNode.Element("Model").Value = Model Then
                xmlNode.Element("Selected").SetValue(True)


                ' Str always writes a '.' decimal point and a leading space for non-negative
                ' numbers, e.g. Str(12.5) & "," & Str(3) gives " 12.5, 3". The single-number
                ' fields below are read back with Val, which skips those spaces.
                xmlNode.Element("ZeroPezzo").SetValue(Str(ZeroPezzo.X) & "," & Str(ZeroPezzo.Y))
                xmlNode.Element("X_ZeroPezzoDX").SetValue(Str(X_ZeroPezzoDX))
                xmlNode.Element("Z_ZeroPezzo").SetValue(Str(Z_ZeroPezzo))

                xmlNode.Element("DistanzaBattutaCW").SetValue(Str(DistanzaBattutaCW))
                xmlNode.Element("DistanzaBattutaCCW").SetValue(Str(DistanzaBattutaCCW))
                xmlNode.Element("ZeroLama").SetValue(Str(ZeroLama))
                xmlNode.Element("ProfonditàIncisione").SetValue(Str(ProfonditàIncisione))

                xmlNode.Element("OffsetTesta2").SetValue(Str(OffsetTesta2.X) & "," & Str(OffsetTesta2.Y))
                xmlNode.Element("OffsetCamera").SetValue(Str(OffsetCamera.X) & "," & Str(OffsetCamera.Y))

                xmlNode.Element("Tempo_Attesa_Lama_Alta").SetValue(Str(Tempo_Attesa_Lama_Alta))
                xmlNode.Element("Tempo_Attesa_Lama_Bassa").SetValue(Str(Tempo_Attesa_Lama_Bassa))
                ' The corner wait is written as held, so a value that fell back at load time is
                ' saved as that fallback: 0 loaded with Lama_Bassa 0.3 is stored as Str(0.3), "
                ' .3", which Val reads back as 0.3.
                xmlNode.Element("Tempo_Attesa_Lama_Bassa_Corners").SetValue(Str(Tempo_Attesa_Lama_Bassa_Corners))

                xmlNode.Element("Tempo_Attesa_Testa_Alta").SetValue(Str(Tempo_Attesa_Testa_Alta))
                xmlNode.Element("Tempo_Attesa_Testa_Bassa").SetValue(Str(Tempo_Attesa_Testa_Bassa))

                xmlNode.Element("Tempo_Attesa_Lama_Alta_Thin").SetValue(Str(Tempo_Attesa_Lama_Alta_Thin))
                xmlNode.Element("Tempo_Attesa_Lama_Bassa_Thin").SetValue(Str(Tempo_Attesa_Lama_Bassa_Thin))
                xmlNode.Element("Tempo_Attesa_Lama_Bassa_Corners_Thin").SetValue(Str(Tempo_Attesa_Lama_Bassa_Corners_Thin))

                xmlNode.Element("Tempo_Attesa_Testa_Alta_Thin").SetValue(Str(Tempo_Attesa_Testa_Alta_Thin))
                xmlNode.Element("Tempo_Attesa_Testa_Bassa_Thin").SetValue(Str(Tempo_Attesa_Testa_Bassa_Thin))

                xmlNode.Element("Z_ZeroPezzo_Testa2").SetValue(Str(Z_ZeroPezzo_Testa2))
                xmlNode.Element("GradiRotazioneCamera").SetValue(Str(GradiRotazioneCamera))

                xmlNode.Element("StepRatioX").SetValue(Str(StepRatioX))
                xmlNode.Element("StepRatioY").SetValue(Str(StepRatioY))

                ' These three are passed to SetValue as held, without Str, so their stored text
                ' follows SetValue's own conversion of the value's type.
                xmlNode.Element("Caricatore").SetValue(Caricatore)
                xmlNode.Element("Tastatore").SetValue(Tastatore)
                xmlNode.Element("PomelloneMotorizzato").SetValue(PomelloneMotorizzato)

                xmlNode.Element("XTastatore").SetValue(Str(XTastatore))
                xmlNode.Element("YTastatore").SetValue(Str(YTastatore))
                xmlNode.Element("OffsetTastatore").SetValue(Str(OffsetTastatore))

                xmlNode.Element("StepRatioC").SetValue(Str(StepRatioC))
                xmlNode.Element("StepRatioU").SetValue(Str(StepRatioU))
                xmlNode.Element("StepRatioV").SetValue(Str(StepRatioV))

                ' VelocitàZ itself is not written here, so a VelocitàZ that is 0 in the file keeps
                ' falling back to the Velocità_G0 saved on this line.
                xmlNode.Element("Velocità_G0").SetValue(Str(Velocità_G0))

                ' The file is saved only after the Selected flag and every calibration field are
                ' set on the match; Exit For stops at the first element with that Model, so later
                ' duplicates are left unchanged.
                xmlfile.Save(pathsettings & "\settings\machinemodels.xml")
                Exit For
            End If
        Next

    End Sub

End Class
End Namespace
