' Keeps the shared state of a cutting machine and turns actions such as moves, head, blade and
' clamp commands, feeds and homing into text commands for its controller. Nearly every action goes
' through OutCommand, which normalises the text, then either writes it to the ISO stream or sends
' it through CallTxCnc. It retries while the reply asks to wait and turns error replies into
' CNCException. Input and output readers parse PlcResponse straight after their own OutCommand.
' Caches such as Machine.lastSpeed, Machine.lastAcc and Last94 suppress repeated commands and are
' reset when the controller state changes behind them.
Imports System.IO
Imports System.Text
Imports VStudioClass
Imports dorvoNix
Public Class LavorazioneShared
    Public Const SeH_SERVER As Integer = 1000
    Public Shared TESTEEE As String
    ''' <summary>
    ''' Shared machine model read by nearly every method, OutCommand included, so it must be
    ''' assigned before any command is sent.
    ''' </summary>
    Public Shared Machine As MachineModel
    Public Shared EBSetting As EBSettings
    Public Shared CropSettings As CropMarkSettings
    ''' <summary>
    ''' Station used when a caller passes none: LayerFaceDown, MatCode and
    ''' RiempiListaLayerDaLavorare fall back to it. In the first two, any value other than Right
    ''' selects the left-station lists.
    ''' </summary>
    Public Shared StazioneAttiva As EnumClass.Stazioni = StazioneInesistente
    Public Const StazioneInesistente As EnumClass.Stazioni = EnumClass.Stazioni.Undefined
    ''' <summary>
    ''' Setting.SharingMode of the material list (015 frmMatDB): 0 not shared, 1 this machine shares
    ''' its list, 2 it downloads the shared list.
    ''' </summary>
    Public Enum eSharingMode
        None = 0
        Sharing = 1
        [Shared] = 2
    End Enum
    ''' <summary>
    ''' Searched by MDBCFinder; the order of its entries decides whether an exact or a wildcard
    ''' bit-code entry is returned.
    ''' </summary>
    Public Shared MatDBCorrectionsList As New List(Of MatDBCorrections)
    ''' <summary>
    ''' Scale applied to feed values as they are sent. SetVelocità multiplies the cached speed by
    ''' it, and Roxy and RoxyZ scale their searches with it, so 300 with a multiplier of 2 goes out
    ''' as 600.
    ''' </summary>
    Public Shared MoltiplicatoreVelocità As Integer = 1
    Public Shared MachinePreset As New HeadsConfig
    Public Shared WorkingConfigurations As New List(Of HeadsConfig)
    Public Shared WorkingConfigurationsSX As New List(Of HeadsConfig)
    Public Shared WorkingConfigurationsDX As New List(Of HeadsConfig)
    ''' <summary>
    ''' Head layout last used. UsoTesta2 clones it when no configuration is passed, and
    ''' LastConfigContiene compares a new layout against it.
    ''' </summary>
    Public Shared LastHeadsConfig As HeadsConfig
    Public Shared VSettings As Setting
    Public Shared ListaPassLeft As New List(Of WPassepartout)
    Public Shared ListaPassRight As New List(Of WPassepartout)
    Public Shared ListaToolsCorrections As New List(Of ToolCorrections)
    Public Shared FromDimaPieces As Integer = 1
    Public Shared ListaTools As New List(Of Tools)
    Public Shared listaMats As New List(Of Mat)
    Public Shared listaMatsDet As New List(Of CuttingParameter)
    Public Shared ListaToolAccessories As List(Of ToolAccessories)
    ''' <summary>
    ''' VB bounds are inclusive, so this is a 4 by 5 array.
    ''' </summary>
    Public Shared RisultatoOttimo(3, 4) As Single
    Public Shared lstTagliSquadraSX As New List(Of System.Windows.Media.LineGeometry)
    Public Shared lstTagliSquadraDX As New List(Of System.Windows.Media.LineGeometry)
    Public Shared SysInfo As New SystemInfo
    Public Shared inFile As String
    Public Shared LavorazioneON, FaseDiTaglio As Boolean
    Public Shared RoxyInCorso As Boolean
    Public Shared GestioneBarriere As Boolean
    Public Shared HExtDir As Integer
    Public Shared VExtDir As Integer
    Public Shared VacuumOFF As Boolean
    Public Shared VacuumNeeded As Boolean
    Public Shared CorrenteMotori As String
    Public Shared Stopped As Boolean = False
    ''' <summary>
    ''' Return code of the latest CallTxCnc made by OutCommand. OutCommand, InterpretaEmergenzeSeH
    ''' and AttendiFineIstruzioni test its low bits, bit 16 and bit 17.
    ''' </summary>
    Public Shared PlcRetVal As Long
    ''' <summary>
    ''' Reply of the latest OutCommand, shared by every caller. Ingresso, Uscita, LeggiVariabile and
    ''' LetturaQuota parse it right after their own command, so any command sent in between replaces
    ''' the text they read.
    ''' </summary>
    Public Shared PlcResponse As New StringBuilder(200)
    Public Shared MyPassP As WPassepartout
    Public Shared PathSettings As String
    Public Shared Controllo As EnumClass.PLC
    Public Shared ControlloBy As EnumClass.PLCBYCODE
    Public Shared BloccaggiOFF As Boolean
    Public Shared BarClampsON As Boolean
    ''' <summary>
    ''' These flags mirror controller modes switched by the matching Attiva/Disattiva helpers. A
    ''' disable call without Sempre sends nothing when the flag already records the mode as off.
    ''' </summary>
    Public Shared TangenzaAttiva As Boolean
    Public Shared G52ZAttivo As Boolean
    Public Shared DiscesaLentaAttiva As Boolean
    ''' <summary>
    ''' Last command passed to InviaAt94, kept so the same command is not sent twice in a row.
    ''' </summary>
    Public Shared Last94 As String
    Public Shared StartSoftware As Boolean
    Public Shared WriteFileIso As Boolean
    Public Shared listaDetTools As New List(Of ToolsDetail)
    Public Shared VirtualDXPresente As Boolean
    Public Shared Event EnableMainForm(ByVal t As Lavorazione, ByVal value As Boolean)
    Public Shared Event EccezioneCNC(ByVal myex As CNCException)
    Public Shared Event EccezioneGenerica(ByVal t As Lavorazione, ByVal ex As Exception)
    Public Shared Event EnableStart(ByVal t As Lavorazione, ByVal value As Boolean)
    Public Shared Event MessaggioAttesaVuoto(ByVal t As Lavorazione)
    Public Shared Event DoDoEvents()
    Public Shared Event PipeMessage(ByVal Message As String)
    Public Shared Event MachineStatusChanged(ByVal Status As Integer)
    Public Shared WPool As New Pool
    Public Shared fs As FileStream
    ''' <summary>
    ''' Target of OutCommand while WriteFileIso is set; it must be open then, because OutCommand
    ''' writes to it without checking.
    ''' </summary>
    Public Shared wfs As StreamWriter
    Public Shared Fucode As String = ""
    Public Shared Fpos1 As Double = -100
    Public Shared Fpos2 As Double = -100
    Public Shared Ppos1 As Double = -100
    Public Shared Ppos2 As Double = -100
    Public Shared AutoStart, AutoStartPezzi, AutoStartDone As Integer
    Public Shared GiaTastato As Boolean
    Public Shared BloccaggiDaAbbassare As Boolean
    Public Shared PEN_SIZE = 1.3
    Public Shared TipoTaglioToCut As EnumClass.TypeOfCut
    Public Shared PausaFinePezzo As Boolean
    Public Shared CurrentCuttingCycle As DataRecordingCuttingCycle
    ''' <summary>Sheet position found by the camera (002 cut/frmCutting), applied to the ISO file.</summary>
    Public Shared SheetPositioningTransform As MatrixTransform
    Public Shared LayerToCut As Integer
    Public Shared lstMessaggi As New List(Of MessaggioLavorazione)
    Public Shared lstMessaggiSX As New List(Of MessaggioLavorazione)
    Public Shared lstMessaggiDX As New List(Of MessaggioLavorazione)
    Public Shared MessaggiDisabilitati As Boolean = False
    Public Shared PreviousTool As Tools
    Public Shared Resumed As Boolean
    Public Shared ListaPassDaLavorare As New List(Of WPassepartout)
    ''' <summary>
    ''' Layer numbers to cut, rebuilt in ascending order by RiempiListaLayerDaLavorare;
    ''' MinCuttingLayer and MaxCuttingLayer read it.
    ''' </summary>
    Public Shared ListaLayerDaLavorare As New List(Of Integer)
    ''' <summary>
    ''' Per-layer flags and material codes for each station, indexed by layer number minus one, so
    ''' layer 1 is element 0.
    ''' </summary>
    Public Shared _LayerDaLavorareSX As New List(Of Boolean)
    Public Shared _LayerDaLavorareDX As New List(Of Boolean)
    Public Shared _LayerFaceDownSX As New List(Of Boolean)
    Public Shared _LayerFaceDownDX As New List(Of Boolean)
    Public Shared _MatCodeSX As New List(Of String)
    Public Shared _MatCodeDX As New List(Of String)

    ''' <summary>
    ''' Sends one command to the controller, or to the ISO stream when WriteFileIso is set and
    ''' IgnoraWriteFileISO is not, and checks the reply. It returns silently when the machine is
    ''' disconnected, unless a debugger is attached and WriteFileIso is on. It throws CNCException
    ''' for a pending stop or an error reply. On a normal reply, PlcRetVal and PlcResponse hold the
    ''' result for the caller.
    ''' </summary>
    Public Shared Sub OutCommand(ByVal c As String, Optional IgnoraWriteFileISO As Boolean = False)
        Dim tmp As String
        If Machine.Connected = False And Not (Debugger.IsAttached And WriteFileIso) Then Exit Sub
        ' Once Stopped is set, every further command throws, which unwinds whatever sequence is
        ' running.
        If Stopped Then Throw New CNCException(-1000)
        ' The BELDENO controller never receives the bare G52Z that G0 and G0Z send before each
        ' move.
        If Machine.PLCBy = PLCBYCODE.BELDENO And c = "G52Z" Then Exit Sub
        tmp = c
        ' Decimal commas become periods, so culture-formatted numbers reach the controller with a
        ' period; three command forms keep their commas. Afterwards '#' becomes a literal comma.
        ' For example, 'G04 F0,4' becomes 'G04 F0.4' and '@84#1' becomes '@84,1'.
        If InStr(tmp, "G68 O2,") = 0 And InStr(tmp, "&30,") = 0 And InStr(tmp, "G64,") = 0 Then tmp = tmp.Replace(",", ".")
        tmp = tmp.Replace("#", ",")
        ' Single-character commands such as Chr(23), '[' or ']' go out bare. Every other text, the
        ' empty string included, gets a trailing carriage return, so an empty command sends a lone
        ' CR.
        If Len(tmp) <> 1 Then tmp &= Chr(13)
        If WriteFileIso And Not IgnoraWriteFileISO Then
            ' In file mode a VVC command is replaced by its ISO text, looked up in a freshly built
            ' MachineModel; an unknown VVC is written as it stands.
            If c.StartsWith("VVC") Then
                Dim MachMod As New MachineModel(True)
                Dim Index As Long = MachMod.VirtualSelnovelCommandMask.FindIndex(Function(p) p.VVC = c)
                If Index >= 0 Then
                    tmp = MachMod.VirtualSelnovelCommandMask(Index).ISOCommand & vbCr
                End If
            End If

            ' File mode gets no reply, so PlcRetVal and PlcResponse keep their previous values and
            ' none of the error checks below run.
            wfs.Write(tmp)

            Exit Sub
        End If
        Dim I As Integer = 0
        ' The loop always sends at least once, because of I = 0. It keeps re-sending while the
        ' reply contains '?0-g01', checking the barriers and sleeping two seconds between
        ' attempts, and it has no retry limit.
        While PlcResponse.ToString.Contains("?0-g01") Or I = 0
            PlcRetVal = CallTxCnc(tmp, PlcResponse)
            I += 1
            If InStr(PlcResponse.ToString, "?0-g01") <> 0 Then
                VerificaPausaDaBarriere()
                Threading.Thread.Sleep(2000)
            End If
        End While
        Dim Allarmi As New StringBuilder(200)
        Dim Mess As New StringBuilder(200)
        Dim Speri As New StringBuilder(200)
        ' The checks run in order: first an underscore in the reply, then any of the low three
        ' return bits, then bit 16 (65536), which leads to the controller-specific alarm decoding.
        If InStr(PlcResponse.ToString, "_") <> 0 Then Throw New CNCException(1, PlcResponse.ToString)
        If (PlcRetVal And 7) <> 0 Then Throw New CNCException(2, PlcResponse.ToString)
        If (PlcRetVal And 65536) <> 0 Then
            If LavorazioneShared.Machine.PLCBy <> PLCBYCODE.BELDENO Then
                ' On non-BELDENO controllers InterpretaEmergenzeSeH queries the controller itself
                ' and throws the matching CNCException.
                InterpretaEmergenzeSeH(tmp)
                RaiseEvent EnableMainForm(New Lavorazione, True)
            Else
                ' The BELDENO alarm word is read with the same '%81 Q' query that LeggiVariabile
                ' uses, here for variable 0. After '$' is removed, the reply is split on '-':
                ' field 0 is a bit mask and field 1 a 'group/code' pair.
                CallTxCnc("%81 Q0", Allarmi)
                Allarmi = Allarmi.Replace("$", "")
                Dim Array() As String = Allarmi.ToString.Split(CChar("-"))
                ' A nonzero mask always throws. Bits are tested in the order written, so the first
                ' set bit in that order picks the code, and a mask with none of these bits throws
                ' -100. For example, bits 23 and 20 together give exception 15, because bit 23 is
                ' tested first. Only a zero mask goes on to the group/code decoding.
                Select Case CULng(Array(0))
                    Case 0
                    Case Else
                        If CULng(Array(0)) >> 23 And 1 Then Throw New CNCException(15, Allarmi.ToString) 'XSOFERR  
                        If CULng(Array(0)) >> 31 And 1 Then Throw New CNCException(5000, Allarmi.ToString) 'XPZASBPHIMA  
                        If CULng(Array(0)) >> 32 And 1 Then Throw New CNCException(5001, Allarmi.ToString) 'XPZASBPYMA  
                        If CULng(Array(0)) >> 34 And 1 Then Throw New CNCException(19, Allarmi.ToString) 'SXPZINP  
                        If CULng(Array(0)) >> 35 And 1 Then Throw New CNCException(35, Allarmi.ToString) 'PIOROSSO  
                        If CULng(Array(0)) >> 33 And 1 Then Throw New CNCException(20, Allarmi.ToString) 'DXPZINP  
                        If CULng(Array(0)) >> 24 And 1 Then Throw New CNCException(16, Allarmi.ToString) 'SPSHIFT  
                        If CULng(Array(0)) >> 25 And 1 Then Throw New CNCException(17, Allarmi.ToString) 'BGLIMIT  
                        If CULng(Array(0)) >> 26 And 1 Then Throw New CNCException(18, Allarmi.ToString) 'DXLIMIT  
                        If CULng(Array(0)) >> 20 And 1 Then Throw New CNCException(3, Allarmi.ToString) 'SX_INGIP  
                        If CULng(Array(0)) >> 21 And 1 Then Throw New CNCException(13, Allarmi.ToString) 'SXPZSHIFT  
                        If CULng(Array(0)) >> 16 And 1 Then Throw New CNCException(-10007, Allarmi.ToString) 'SXINR  
                        If CULng(Array(0)) >> 17 And 1 Then Throw New CNCException(-10007, Allarmi.ToString) 'DXINR  
                        If CULng(Array(0)) And 1 Then Throw New CNCException(10, Allarmi.ToString) 'SXX 
                        If CULng(Array(0)) >> 1 And 1 Then Throw New CNCException(11, Allarmi.ToString) 'SXY  
                        If (CULng(Array(0)) >> 2 And 1) Or (CULng(Array(0)) >> 3 And 1) Then Throw New CNCException(12, Allarmi.ToString) 'Z_ERR ,SXZ 
                        If CULng(Array(0)) >> 22 And 1 Then Throw New CNCException(14, Allarmi.ToString) 'DXPZSHIFT  
                        Throw New CNCException(-100, Allarmi.ToString)
                End Select
                ' For example, reply '$0-2/103' gives mask 0, group 2 and code 103, which throws
                ' exception 22. Every group and code path ends in a throw, with -100 for unlisted
                ' values.
                Dim Gruppo As ULong = CULng(Array(1).ToString.Split(CChar("/"))(0))
                Dim Codice As ULong = CULng(Array(1).ToString.Split(CChar("/"))(1))
                Select Case Gruppo
                    Case 2UL
                        Select Case Codice
                            Case 1UL : Throw New CNCException(21, Allarmi.ToString) 'Timeout Plugin
                            Case 103UL : Throw New CNCException(22, Allarmi.ToString) 'Parita' Errata                            
                            Case Else : Throw New CNCException(-100, Allarmi.ToString)
                        End Select
                    Case 3UL
                        Select Case Codice
                            Case 10UL : Throw New CNCException(23, Allarmi.ToString) 'XSOFERR  
                            Case 11UL : Throw New CNCException(24, Allarmi.ToString) 'XPZASBPHIMA  
                            Case 12UL : Throw New CNCException(25, Allarmi.ToString) 'XPZASBPYMA  
                            Case 13UL : Throw New CNCException(26, Allarmi.ToString) 'SXPZINP  
                            Case 14UL : Throw New CNCException(27, Allarmi.ToString) 'PIOROSSO  
                            Case 15UL : Throw New CNCException(28, Allarmi.ToString) 'DXPZINP  
                            Case 16UL : Throw New CNCException(29, Allarmi.ToString) 'SPSHIFT  
                            Case 17UL : Throw New CNCException(30, Allarmi.ToString) 'BGLIMIT  
                            Case 18UL : Throw New CNCException(31, Allarmi.ToString) 'DXLIMIT  
                            Case 19UL : Throw New CNCException(32, Allarmi.ToString) 'SX_INGIP  
                            Case 20UL : Throw New CNCException(33, Allarmi.ToString) 'SXPZSHIFT  
                            Case 21UL : Throw New CNCException(34, Allarmi.ToString) 'SXINR 
                            Case Else : Throw New CNCException(-100, Allarmi.ToString)
                        End Select
                    Case Else : Throw New CNCException(-100, Allarmi.ToString)
                End Select
            End If
        End If
    End Sub
   
    ''' <summary>
    ''' Decodes an error on the non-BELDENO controller and always throws. It gathers the positions
    ''' (%100), the alarm text (Chr(18)) and the axis registers (Chr(4)), then tests them in a fixed
    ''' order so the first match picks the exception. The positions, with '$' removed, travel with
    ''' most of the exceptions.
    ''' </summary>
    Private Shared Sub InterpretaEmergenzeSeH(ByVal LastCommand As String)
        Dim Allarmi As New StringBuilder(200)
        Dim Mess As New StringBuilder(200)
        Dim Speri As New StringBuilder(200)
        Dim Posizioni As New StringBuilder(200)

        Delay(0.8)
        CallTxCnc("%100" & vbCrLf, Posizioni)
        CallTxCnc(Chr(18), Allarmi)
        CallTxCnc(Chr(4), Mess)
        ' The same alarm marker maps to 3 or 5 on a two-head machine and to 4 or 6 on any other.
        If InStr(Allarmi.ToString, "?0-f51") <> 0 Then If LavorazioneShared.Machine.HeadsNumber = 2 Then Throw New CNCException(3, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) Else Throw New CNCException(4, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) '3=SHUTTLE 4 =  ALTRE TESTE
        If InStr(Allarmi.ToString, "?0-f52") <> 0 Then If LavorazioneShared.Machine.HeadsNumber = 2 Then Throw New CNCException(5, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) Else Throw New CNCException(6, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) '5=SHUTTLE 6 =  ALTRE TESTE
        If InStr(Allarmi.ToString, "?0-f53") <> 0 Then Throw New CNCException(7, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) 'bg limit
        If InStr(Allarmi.ToString, "?0-f54") <> 0 Then Throw New CNCException(8, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) 'dx limit
        If InStr(Allarmi.ToString, "?0-f55") <> 0 Then Throw New CNCException(9, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) 'Cag 1 Mancante (Manca la lama)
        If InStr(Allarmi.ToString, "?0-f56") <> 0 Then Throw New CNCException(15, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) 'Shift pezzo da vetro
        ' When value 4 is set in the X, Y and Z registers together, the code is -101, checked
        ' before the single-axis tests. ValoreRegistro returns 0 for an unreadable register, so a
        ' missing register never matches.
        If (ValoreRegistro("X", Mess.ToString) And 4) <> 0 AndAlso (ValoreRegistro("Y", Mess.ToString) And 4) <> 0 AndAlso (ValoreRegistro("Z", Mess.ToString) And 4) <> 0 Then Throw New CNCException(-101, PlcResponse.ToString, Posizioni.ToString.Replace("$", ""))
        If (ValoreRegistro("X", Mess.ToString) And 4) <> 0 Then Throw New CNCException(10, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) 'X
        If (ValoreRegistro("Y", Mess.ToString) And 4) <> 0 Then Throw New CNCException(11, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) 'Y
        If (ValoreRegistro("Z", Mess.ToString) And 4) <> 0 Then Throw New CNCException(12, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) 'Z
        ' Return-code bits 0, 1 and 3 are tested next. For bit 1 the exception carries the command
        ' that was sent rather than the reply.
        If (PlcRetVal And 1) <> 0 Then Throw New CNCException(37, PlcResponse.ToString, Posizioni.ToString.Replace("$", ""))     '   ?0-E0
        If (PlcRetVal And 2) <> 0 Then Throw New CNCException(38, LastCommand.ToString)     '   Timeout
        If (PlcRetVal And 8) <> 0 Then Throw New CNCException(39, PlcResponse.ToString, Posizioni.ToString.Replace("$", ""))     '   ?0-Allarmi Assi
        ' This is reached only when value 4 is clear in both X and Y, so the mask 36 can only
        ' react to its value 32 here.
        If (ValoreRegistro("X", Mess.ToString) And 36) <> 0 Then Throw New CNCException(-10007, "(X)")  '-10007--->INIBIZIONE RISPOSTA                                                 
        If (ValoreRegistro("Y", Mess.ToString) And 36) <> 0 Then Throw New CNCException(-10007, "(Y)")  '-10007--->INIBIZIONE RISPOSTA
        Throw New CNCException(-100, PlcResponse.ToString, Posizioni.ToString.Replace("$", "")) 'generico
    End Sub
    ''' <summary>
    ''' Low-level send used by OutCommand and by callers that need a private reply buffer; it does
    ''' no error checking. A VVC command is first translated to its ISO text, matched after line
    ''' breaks and outer spaces are stripped. The text then goes to the BELDENO transport or to
    ''' TxCnc, depending on Machine.PLCBy, and the transport's return code is passed back.
    ''' </summary>
    Public Shared Function CallTxCnc(ByVal Comando As String, ByRef Risposta As System.Text.StringBuilder) As Long
        If Comando.StartsWith("VVC") Then
            Dim MachMod As New MachineModel(True)
            Dim Index As Long = MachMod.VirtualSelnovelCommandMask.FindIndex(Function(p) p.VVC = Comando.Replace(vbNewLine, "").Trim)
            If Index >= 0 Then
                Comando = MachMod.VirtualSelnovelCommandMask(Index).ISOCommand
            End If
        End If
        If LavorazioneShared.Machine.PLCBy = PLCBYCODE.BELDENO Then
            Return beldenoISOClass.inTxCnc(Comando, Risposta)
        Else
            Return TxCnc(Comando, Risposta)
        End If

    End Function
    Public Shared Sub InviaAt94(ByVal cmd94 As String)
        ' Last94 is updated only after OutCommand returns, so a command that threw is sent again
        ' on the next call.
        If Last94 = cmd94 Then Exit Sub
        OutCommand(cmd94)
        Last94 = cmd94
    End Sub

    Public Shared Sub AttivaTangenza()
        OutCommand("G93 XYZ")
        ' The flag is set only after the command went out, so a throwing send leaves it unchanged.
        TangenzaAttiva = True
    End Sub

    Public Shared Sub DisattivaTangenza(Optional ByVal Sempre As Boolean = False)
        ' G94 is sent only when tangential mode is recorded as on; Sempre forces it regardless of
        ' the flag.
        If TangenzaAttiva = False And Not Sempre Then Exit Sub
        OutCommand("G94")
        TangenzaAttiva = False
    End Sub

    Public Shared Sub AttivaOffsetZTemp(ByVal valore As Double)
        ' The value is rounded to two decimals, and zero sends nothing. Str formats with a period
        ' whatever the culture, and Trim drops its leading sign space, so 1.234 gives 'G52 Z1.23'.
        valore = Math.Round(valore, 2)
        If valore <> 0 Then OutCommand("G52 Z" & Str(valore).ToString.Trim) : G52ZAttivo = True
    End Sub

    Public Shared Sub DisattivaOffsetZTemp(Optional ByVal Sempre As Boolean = False)
        ' Sempre sends G50 Z even when no temporary offset is recorded.
        If G52ZAttivo = False And Not Sempre Then Exit Sub
        OutCommand("G50 Z")
        G52ZAttivo = False
    End Sub

    ''' <summary>
    ''' valore is untyped, so it is compared and formatted late-bound. Values of zero or below send
    ''' nothing, which lets callers pass a zero wait to skip the dwell.
    ''' </summary>
    Public Shared Sub G04(ByVal valore)
        If valore > 0 Then OutCommand("G04 F" & valore.ToString)
    End Sub

    Public Shared Sub AttivaDiscesaLenta()
        OutCommand("M13")
        DiscesaLentaAttiva = True
    End Sub

    Public Shared Sub DisattivaDiscesaLenta(Optional ByVal Sempre As Boolean = False)
        ' Sempre sends M14 even when slow descent is recorded as off.
        If DiscesaLentaAttiva = False And Not Sempre Then Exit Sub
        OutCommand("M14")
        DiscesaLentaAttiva = False
    End Sub

    ''' <summary>
    ''' Matches on the base code only, so 'T5-A2' and 'T5' find the same tool; returns Nothing when
    ''' no tool has that code.
    ''' </summary>
    Public Shared Function GetToolByCode(ByVal ToolCode As String) As Tools
        ToolCode = ToolCodeBase(ToolCode)
        For Each T As Tools In ListaTools
            If T.ToolCode = ToolCode Then
                Return T
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the text before the first '-', or the whole code when it has no '-'.
    ''' </summary>
    Public Shared Function ToolCodeBase(ByVal tc As String) As String
        Return Split(tc, "-")(0)
    End Function

    ''' <summary>
    ''' Multiplies by VSettings.ConvertFactor and rounds through a four-decimal string, which VB
    ''' converts back to Double. For example, 2 with a factor of 25.4 gives 50.8.
    ''' </summary>
    Public Shared Function ConvertToMm(ByVal Value As Double) As Double
        Return (Format((Value * VSettings.ConvertFactor), "0.0000"))
    End Function

    ''' <summary>
    ''' Returns True when the figure is degenerate (zero width or height, measured on a clone inside
    ''' a new geometry) or when its last point differs from StartPoint. The figure's IsClosed flag
    ''' is not consulted. The last segment must be a LineSegment, or the cast throws, and a figure
    ''' without segments fails on the index.
    ''' </summary>
    Public Shared Function FiguraNonChiusa(ByVal f As System.Windows.Media.PathFigure) As Boolean
        Dim g As New System.Windows.Media.PathGeometry
        g.Figures.Add(f.Clone)
        If g.Bounds.Width = 0 Or g.Bounds.Height = 0 Then
            Return True
        End If
        If f.StartPoint = CType(f.Segments(f.Segments.Count - 1), System.Windows.Media.LineSegment).Point Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Moves to one of nine park points. X is 0, Width/2 + CenterParkPositionOffset, or Width. Y is
    ''' 3 at the front, 60% of Height + 5 in the centre, or Height - 20 at the back, and Z is always
    ''' 0. For example, a Height of 1200 gives a centre Y of 725. Any other ParkPosition moves
    ''' nothing.
    ''' </summary>
    Public Shared Sub GoToParkPosition()
        Select Case Machine.ParkPosition
            Case EnumClass.ParkPos.FrontLeft : G0(0, 3, 0, Machine.Velocità_G0_Park)
            Case EnumClass.ParkPos.FrontCenter : G0(Machine.Dimensione.Width / 2 + Machine.CenterParkPositionOffset, 3, 0, Machine.Velocità_G0_Park * MoltiplicatoreVelocità) 'G0 X184 Y11.5 Z0 F45000
            Case EnumClass.ParkPos.FrontRight : G0(Machine.Dimensione.Width, 3, 0, Machine.Velocità_G0_Park * MoltiplicatoreVelocità)
            Case EnumClass.ParkPos.CenterLeft : G0(0, Machine.Dimensione.Height * 60 / 100 + 5, 0, Machine.Velocità_G0_Park * MoltiplicatoreVelocità)
            Case EnumClass.ParkPos.CenterCenter : G0(Machine.Dimensione.Width / 2 + Machine.CenterParkPositionOffset, Machine.Dimensione.Height * 60 / 100 + 5, 0, Machine.Velocità_G0_Park * MoltiplicatoreVelocità)
            Case EnumClass.ParkPos.CenterRight : G0(Machine.Dimensione.Width, Machine.Dimensione.Height * 60 / 100 + 5, 0, Machine.Velocità_G0_Park * MoltiplicatoreVelocità)
            Case EnumClass.ParkPos.BackLeft : G0(0, Machine.Dimensione.Height - 20, 0, Machine.Velocità_G0_Park)
            Case EnumClass.ParkPos.BackCenter : G0(Machine.Dimensione.Width / 2 + Machine.CenterParkPositionOffset, Machine.Dimensione.Height - 20, 0, Machine.Velocità_G0_Park * MoltiplicatoreVelocità)
            Case EnumClass.ParkPos.BackRight : G0(Machine.Dimensione.Width, Machine.Dimensione.Height - 20, 0, Machine.Velocità_G0_Park * MoltiplicatoreVelocità)
        End Select
    End Sub

    ''' <summary>
    ''' Reads a controller variable through OutCommand and parses PlcResponse. A reply without '$'
    ''' gives 0, and so does a disconnected machine; '$12.5' returns 12.5.
    ''' </summary>
    Public Shared Function LeggiVariabile(varN As Integer) As Double
        If Machine.Connected = False Then Return 0
        OutCommand("%81 Q" & varN.ToString.Trim)
        If PlcResponse.ToString.Contains("$") Then
            Return CDbl(PlcResponse.ToString.Replace("$", ""))
        End If
        Return 0
    End Function
    Public Shared Sub PosizionaPerCambioTesta()
        Dim tmpZ As Double

        ' tmpZ is the Z correction last applied by RoxyZ (lastRoxyZ minus Z_ZeroPezzo), and it is
        ' subtracted from the head-change height. A lastRoxyZ of 0 counts as no correction. For
        ' example, Z_ZeroPezzo 50 and lastRoxyZ 52 give tmpZ 2.
        If LavorazioneShared.Machine.lastRoxyZ = 0 Then
            tmpZ = 0
        Else
            tmpZ = LavorazioneShared.Machine.lastRoxyZ - Machine.Z_ZeroPezzo
        End If

        ' In VB, the colon-chained statements after Then are all conditional, so both V0 and U0
        ' run only with PomelloneMotorizzato. DisattivaTangenza and SetVelocità, placed before the
        ' If, always run.
        DisattivaTangenza() : SetVelocità(EnumClass.Velocità.G0) : If Machine.PomelloneMotorizzato Then OutCommand("G0 V0") : OutCommand("G0 U0")
        If LavorazioneShared.Machine.HeadsNumber = 2 Then
            ' With a physical second head the machine moves, raises the head group and waits,
            ' selects head 1 with M38, and lowers the head only when head 2 has its own Z zeroing.
            ' With the virtual W axis, each head is selected in turn, moved to the same point and
            ' waited on.
            If Machine.VirtualWAx = False Then
                G0(LavorazioneShared.Machine.XY_HeadChangePosition.X, LavorazioneShared.Machine.XY_HeadChangePosition.Y, LavorazioneShared.Machine.Z_HeadChangePosition - tmpZ)
                AlzaGruppoTeste() : Delay(0.7) 'ATTESA SALITA DEL GRUPPO TESTE
                OutCommand("M38")
                ' Inside this branch HeadsNumber is 2, so the condition reduces to
                ' RoxyZIndipendenteTesta2 being True; both AbbassaTesta and the delay depend on
                ' it.
                If Not (LavorazioneShared.Machine.HeadsNumber = 2 And LavorazioneShared.Machine.RoxyZIndipendenteTesta2 = False) Then AbbassaTesta() : Delay(0.3)
            Else
                OutCommand("M39") 'VAx Head2
                G0(LavorazioneShared.Machine.XY_HeadChangePosition.X, LavorazioneShared.Machine.XY_HeadChangePosition.Y, LavorazioneShared.Machine.Z_HeadChangePosition - tmpZ)
                AttendiFineIstruzioni()
                OutCommand("M38") 'VAx Head1
                G0(LavorazioneShared.Machine.XY_HeadChangePosition.X, LavorazioneShared.Machine.XY_HeadChangePosition.Y, LavorazioneShared.Machine.Z_HeadChangePosition - tmpZ)
                AttendiFineIstruzioni()
            End If
        Else
            G0(LavorazioneShared.Machine.XY_HeadChangePosition.X, LavorazioneShared.Machine.XY_HeadChangePosition.Y, LavorazioneShared.Machine.Z_HeadChangePosition - tmpZ)
        End If
        ' -1 turns the tool-change current command off; any other value is sent for X, Y and Z
        ' alike.
        If Machine.CorrenteCambioUtensile <> -1 Then
            OutCommand("@12 X" & Machine.CorrenteCambioUtensile.ToString & "Y" & Machine.CorrenteCambioUtensile.ToString & "Z" & Machine.CorrenteCambioUtensile.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Re-zeroes Z for head 1, head 2 or both: Testa 0 does both, 1 only head 1 and 2 only head 2,
    ''' and head 2 also needs RoxyZIndipendenteTesta2. A vel of 0 means half of VelocitàZ. Each head
    ''' is searched with G51, moved to its zero plus Correction and set with G54 Z. Head 1's result
    ''' is kept in lastRoxyZ for PosizionaPerCambioTesta.
    ''' </summary>
    Public Shared Sub RoxyZ(ByVal Correction As Double, ByVal Testa As Integer, ByVal vel As Long)
        If Machine.Connected = False Then Exit Sub
        If vel = 0 Then vel = Machine.VelocitàZ / 2
        If Testa = 0 Or Testa = 1 Then
            DisattivaTangenza()
            OutCommand("@6Z1")
            ' The G51 search leaves the controller feed at the Roxy speed, so lastSpeed is set to
            ' it. SetVelocità(G0) then sends the G0 feed whenever it differs.
            OutCommand("G51 Z- F" & (10000 * MoltiplicatoreVelocità).ToString) : OutCommand("@6Z0") : OutCommand("G51 Z+ F" & Machine.Velocità_Roxy) : G04(0.4) : Machine.lastSpeed = Machine.Velocità_Roxy : SetVelocità(EnumClass.Velocità.G0)
            OutCommand("G0 Z" & (Machine.Z_ZeroPezzo + Correction) & " F" & vel.ToString)
            Machine.lastRoxyZ = Machine.Z_ZeroPezzo + Correction
            OutCommand("G54 Z")
            AttendiFIFOVuota() : AttendiFineIstruzioni()
        End If
        If Machine.RoxyZIndipendenteTesta2 = True And (Testa = 0 Or Testa = 2) Then
            AttendiFineIstruzioni()
            OutCommand("M39") 'Passo alla testa 2
            ' The temporary Z offset is cleared on head 2 before its search, so the new zero is
            ' not shifted by it.
            DisattivaOffsetZTemp() : OutCommand("G51 Z- F" & Machine.Velocità_Roxy.ToString) : AttendiFineIstruzioni()
            OutCommand("G0 Z" & (Machine.Z_ZeroPezzo_Testa2 + Correction) & " F" & vel.ToString)
            OutCommand("G54 Z") : AttendiFineIstruzioni()
            OutCommand("M38") 'Torno alla testa 1
        End If
        ' -1 stays in the cache so the next SetVelocità sends its feed for any other speed.
        Machine.lastSpeed = -1
    End Sub
    ''' <summary>
    ''' For each head in MachinePreset whose tool has TangenzaAuto, re-zeroes Z on the head the
    ''' preset assigns to that tool. It uses the tool's correction for that head and its
    ''' FixedSpeedZ, where 0 falls back to RoxyZ's default speed.
    ''' </summary>
    Public Shared Sub RoxyZPreset()
        For Each HC As HeadConfig In MachinePreset.HeadsConfiguration
            If GetToolByCode(HC.ToolCode).TangenzaAuto Then
                If UsoTesta2(HC.ToolCode, MachinePreset.clone) Then 'Se e Aps Usa Roxy Z Testa2
                    RoxyZ(GetToolByCode(HC.ToolCode).RoxyZCorrection2, 2, GetToolByCode(HC.ToolCode).FixedSpeedZ)
                Else
                    RoxyZ(GetToolByCode(HC.ToolCode).RoxyZCorrection, 1, GetToolByCode(HC.ToolCode).FixedSpeedZ)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' On two-head machines, first selects the head the cut will start from. It then moves to the
    ''' blade-change XY at the tool's own change height and waits; on a physical second head it
    ''' raises the group and lowers the head. Unlike PosizionaPerCambioTesta, no Z correction is
    ''' subtracted.
    ''' </summary>
    Public Shared Sub PosizionaPerCambioLama(ByVal ucode As String)
        Dim Tool As Tools = GetToolByCode(ucode)
        SetVelocità(EnumClass.Velocità.G0)
        If LavorazioneShared.Machine.HeadsNumber = 2 Then
            If UsoTesta2(ucode) Then
                'VIRTUAL W AXIS --- PASSO ALLA SECONDA TESTA
                OutCommand("M39") 'PASSIAMO ALLA TESTA DA CUI DOVRA' PARTIRE IL TAGLIO
            Else
                OutCommand("M38") 'PASSIAMO ALLA TESTA DA CUI DOVRA' PARTIRE IL TAGLIO
            End If
        End If
        G0(LavorazioneShared.Machine.XY_BladeChangePosition.X, LavorazioneShared.Machine.XY_BladeChangePosition.Y, Tool.Z_BladeChangePosition) : AttendiFineIstruzioni()
        If LavorazioneShared.Machine.HeadsNumber = 2 Then
            If Machine.VirtualWAx = False Then
                AlzaGruppoTeste() : Delay(0.3)
            End If
            If Machine.VirtualWAx = False Then AbbassaTesta() : Delay(3)
        End If
        If Machine.CorrenteCambioUtensile <> -1 Then
            OutCommand("@12 X" & Machine.CorrenteCambioUtensile.ToString & "Y" & Machine.CorrenteCambioUtensile.ToString & "Z" & Machine.CorrenteCambioUtensile.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Runs a one-shot parameter file: each line is sent with CR-LF through CallTxCnc, and the
    ''' replies are not checked. The file is deleted before the shutdown, so the next start does not
    ''' replay it. Any error is only shown in a message box, and nothing happens while disconnected.
    ''' </summary>
    Public Shared Sub EseguiFileComandiISO()
        Try
            If Machine.Connected = False Then Exit Sub
            ' Removing the trailing backslash and appending '\COMANDI_ISO.TXT' places the file
            ' directly in BaseDirectory.
            If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory.Remove(System.AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\COMANDI_ISO.TXT") Then
                Dim STX As New System.Text.StringBuilder(200)
                Dim sCommand() As String = File.ReadAllLines(System.AppDomain.CurrentDomain.BaseDirectory.Remove(System.AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\COMANDI_ISO.TXT")
                For i As Integer = 0 To sCommand.Length - 1
                    CallTxCnc(sCommand(i) & vbCrLf, STX)
                Next
                File.Delete(System.AppDomain.CurrentDomain.BaseDirectory.Remove(System.AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\COMANDI_ISO.TXT")
                MsgBox("PLC Parameters Updated. Restart needed...")
                System.Windows.Application.Current.Shutdown()
            End If
        Catch ex As Exception
            MsgBox(Err.Description & vbCr & vbCr & "(Error #" & Err.Number _
               & ")  (Source:" & Err.Source & ")", , "Error Sub EseguiFileComandiISO")
        End Try

    End Sub


    ''' <summary>
    ''' Rapid move in X, Y and Z. A Z of 360 is sent as 0, and G52Z goes first, which OutCommand
    ''' drops on BELDENO. X and Y are rounded to three decimals through a formatted string, while Z
    ''' is sent as given; F is added only when nonzero. For example, X 12.34567 is sent as 12.346.
    ''' </summary>
    Public Shared Sub G0(ByVal X As Double, ByVal Y As Double, ByVal Z As Double, Optional ByVal F As Long = 0)
        If Z = 360 Then Z = 0
        OutCommand("G52Z")
        X = Format(X, "0.000")
        Y = Format(Y, "0.000")
        Dim Comando As String = "G0 X" & X.ToString & " Y" & Y.ToString & " Z" & Z.ToString
        If F <> 0 Then Comando &= " F" & F.ToString.Trim
        OutCommand(Comando)
    End Sub
    ''' <summary>
    ''' XY-only rapid move: no G52Z, no Z word and no feed.
    ''' </summary>
    Public Shared Sub G0(ByVal X As Double, ByVal Y As Double)
        X = Format(X, "0.000")
        Y = Format(Y, "0.000")
        OutCommand("G0 X" & X.ToString & " Y" & Y.ToString)
    End Sub
    Public Shared Sub G0X(ByVal X As Double)
        X = Format(X, "0.000")
        OutCommand("G0 X" & X.ToString)
    End Sub
    Public Shared Sub G0Y(ByVal Y As Double)
        Y = Format(Y, "0.000")
        OutCommand("G0 Y" & Y.ToString)
    End Sub
    ''' <summary>
    ''' Same Z rules as the three-axis G0, without rounding.
    ''' </summary>
    Public Shared Sub G0Z(ByVal Z As Double)
        If Z = 360 Then Z = 0
        OutCommand("G52Z")
        OutCommand("G0 Z" & Z.ToString)

    End Sub

    Public Shared Sub G0V(ByVal V As Double)
        ' Str prints the value with a period as the decimal separator whatever the culture.
        V = Format(V, "0.000")
        OutCommand("G0 V" & Str(V))
    End Sub

    ''' <summary>
    ''' Reads all three positions and returns one. The reply is cut at the letters: X is the text
    ''' from character 2 up to 'Y', Y runs up to 'Z', and Z is the rest. Each part is read by Val,
    ''' which stops at the first non-numeric character. For example, 'X12.5Y30Z-4' gives 12.5, 30
    ''' and -4. An axis name other than X, Y or Z returns 0.
    ''' </summary>
    Public Shared Function LetturaQuota(ByVal Asse As String) As Single
        OutCommand("@71X3Y3Z3")
        OutCommand(Chr(23))
        Dim PosZ As Integer = InStr(PlcResponse.ToString, "Z")
        Dim PosY As Integer = InStr(PlcResponse.ToString, "Y")
        Dim x As Single = Val(Mid(PlcResponse.ToString, 2, PosY - 2))
        Dim y As Single = Val(Mid(PlcResponse.ToString, PosY + 1, PosZ - PosY - 1))
        Dim z As Single = Val(Mid(PlcResponse.ToString, PosZ + 1))
        Dim r As Single
        Select Case Asse
            Case "X" : r = x
            Case "Y" : r = y
            Case "Z" : r = z
            Case Else : r = 0
        End Select
        Return r
    End Function

    Public Shared Sub AbbassaGruppoTeste()
        ' A negative GRUPPO_TESTE turns both group commands off. Both drive the
        ' ABBASSA_BLOCCO_TESTE output and differ only in G67 versus G68.
        If Machine.GRUPPO_TESTE < 0 Then Exit Sub
        OutCommand("G67 P" & Machine.ABBASSA_BLOCCO_TESTE.ToString)
    End Sub

    Public Shared Sub AlzaGruppoTeste()
        If Machine.GRUPPO_TESTE < 0 Then Exit Sub
        OutCommand("G68 P" & Machine.ABBASSA_BLOCCO_TESTE.ToString)
    End Sub

    ''' <summary>
    ''' BELDENO takes the wait inside the command (G268 ... L). Other controllers get G68 and then a
    ''' separate G04 dwell, skipped when the wait is 0 or less. Testa 1 uses ABBASSA_LAMA, and any
    ''' other value uses ABBASSA_LAMA_2.
    ''' </summary>
    Public Shared Sub AbbassaLama(ByVal TempoAttesa As Double, Optional ByVal Testa As Integer = 1)
        If Machine.PLCBy = PLCBYCODE.BELDENO Then
            If Testa = 1 Then
                OutCommand("G268 P" & Machine.ABBASSA_LAMA.ToString & " L" & TempoAttesa.ToString)
            Else
                OutCommand("G268 P" & Machine.ABBASSA_LAMA_2.ToString & " L" & TempoAttesa.ToString)
            End If
        Else
            If Testa = 1 Then
                OutCommand("G68 P" & Machine.ABBASSA_LAMA.ToString)
            Else
                OutCommand("G68 P" & Machine.ABBASSA_LAMA_2.ToString)
            End If
            G04(TempoAttesa)
        End If
    End Sub

    ''' <summary>
    ''' Mirror of AbbassaLama, using G267 on BELDENO and G67 elsewhere.
    ''' </summary>
    Public Shared Sub AlzaLama(ByVal TempoAttesa As Double, Optional ByVal Testa As Integer = 1)
        If Machine.PLCBy = PLCBYCODE.BELDENO Then
            If Testa = 1 Then
                OutCommand("G267 P" & Machine.ABBASSA_LAMA.ToString & " L" & TempoAttesa.ToString)
            Else
                OutCommand("G267 P" & Machine.ABBASSA_LAMA_2.ToString & " L" & TempoAttesa.ToString)
            End If
        Else
            If Testa = 1 Then
                OutCommand("G67 P" & Machine.ABBASSA_LAMA.ToString)
            Else
                OutCommand("G67 P" & Machine.ABBASSA_LAMA_2.ToString)
            End If
            G04(TempoAttesa)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as AbbassaLama with the head outputs, using the machine's set head-down wait.
    ''' </summary>
    Public Shared Sub AbbassaTesta(Optional ByVal Testa As Integer = 1)
        If Machine.PLCBy = PLCBYCODE.BELDENO Then
            If Testa = 1 Then
                OutCommand("G268 P" & Machine.ABBASSA_TESTA.ToString & " L" & Machine.Tempo_Attesa_Testa_Bassa_Impostato.ToString)
            Else
                OutCommand("G268 P" & Machine.ABBASSA_TESTA_2.ToString & " L" & Machine.Tempo_Attesa_Testa_Bassa_Impostato.ToString)
            End If
        Else
            If Testa = 1 Then
                OutCommand("G68 P" & Machine.ABBASSA_TESTA.ToString)
            Else
                OutCommand("G68 P" & Machine.ABBASSA_TESTA_2.ToString)
            End If
            G04(Machine.Tempo_Attesa_Testa_Bassa_Impostato)
        End If
    End Sub

    ''' <summary>
    ''' Without a head number only M12 is sent, whatever the controller type.
    ''' </summary>
    Public Shared Sub AlzaTesta()
        OutCommand("M12")
    End Sub
    ''' <summary>
    ''' Mirror of AbbassaTesta with G267/G67 and the set head-up wait.
    ''' </summary>
    Public Shared Sub AlzaTesta(ByVal Testa As Integer)
        If Machine.PLCBy = PLCBYCODE.BELDENO Then
            If Testa = 1 Then
                OutCommand("G267 P" & Machine.ABBASSA_TESTA.ToString & " L" & Machine.Tempo_Attesa_Testa_Alta_Impostato.ToString)
            Else
                OutCommand("G267 P" & Machine.ABBASSA_TESTA_2.ToString & " L" & Machine.Tempo_Attesa_Testa_Alta_Impostato.ToString)
            End If
        Else
            If Testa = 1 Then
                OutCommand("G67 P" & Machine.ABBASSA_TESTA.ToString)
            Else
                OutCommand("G67 P" & Machine.ABBASSA_TESTA_2.ToString)
            End If
            G04(Machine.Tempo_Attesa_Testa_Alta_Impostato)
        End If
    End Sub

    Public Shared Sub SpengiPompa()
        ' M58 is sent only on BELDENO, and only when ACCENSIONE_POMPA is not -100.
        If Machine.ACCENSIONE_POMPA <> -100 AndAlso Machine.PLCBy = PLCBYCODE.BELDENO Then
            OutCommand("M58")
        End If
    End Sub

    ''' <summary>
    ''' Extra tools are addressed by index: the same index picks the output in
    ''' ABBASSA_LAMA_EXTRA_TOOLS and the tool code in ExtraNoTanToolcodes, whose blade waits are
    ''' used. An output of -100 skips the command.
    ''' </summary>
    Public Shared Sub AbbassaLamaExtraTool(ByVal NumExtraTool As Integer)
        Dim TC As Tools
        If Machine.ABBASSA_LAMA_EXTRA_TOOLS(NumExtraTool) = -100 Then Exit Sub
        TC = GetToolByCode(Machine.ExtraNoTanToolcodes(NumExtraTool))
        If Machine.PLCBy = PLCBYCODE.BELDENO Then
            OutCommand("G268 P" & Machine.ABBASSA_LAMA_EXTRA_TOOLS(NumExtraTool).ToString & " L" & TC.Tempo_Attesa_Lama_Bassa.ToString)
        Else
            OutCommand("G68 P" & Machine.ABBASSA_LAMA_EXTRA_TOOLS(NumExtraTool).ToString)
            G04(TC.Tempo_Attesa_Lama_Bassa)
        End If
    End Sub

    Public Shared Sub AlzaLamaExtraTool(ByVal NumExtraTool As Integer)
        Dim TC As Tools
        If Machine.ABBASSA_LAMA_EXTRA_TOOLS(NumExtraTool) = -100 Then Exit Sub
        TC = GetToolByCode(Machine.ExtraNoTanToolcodes(NumExtraTool))
        If Machine.PLCBy = PLCBYCODE.BELDENO Then
            OutCommand("G267 P" & Machine.ABBASSA_LAMA_EXTRA_TOOLS(NumExtraTool).ToString & " L" & TC.Tempo_Attesa_Lama_Alta.ToString)
        Else
            OutCommand("G67 P" & Machine.ABBASSA_LAMA_EXTRA_TOOLS(NumExtraTool).ToString)
            G04(TC.Tempo_Attesa_Lama_Alta)
        End If

    End Sub

    ''' <summary>
    ''' On non-BELDENO controllers the output state is read first, and nothing is sent if it is
    ''' already set; the BELDENO path always sends.
    ''' </summary>
    Public Shared Sub AbbassaTestaExtraTool(ByVal NumExtraTool As Integer, ByVal WaitToolDown As Single)
        If Machine.ABBASSA_TESTA_EXTRA_TOOLS(NumExtraTool) = -100 Then Exit Sub
        If LavorazioneShared.Machine.PLCBy = PLCBYCODE.BELDENO Then
            OutCommand("G268 P" & Machine.ABBASSA_TESTA_EXTRA_TOOLS(NumExtraTool).ToString & " L" & WaitToolDown.ToString)
        Else
            If TestaBassaExtraTool(Machine.ABBASSA_TESTA_EXTRA_TOOLS(NumExtraTool)) Then Exit Sub 'GIA' ABBASSATA 
            OutCommand("G68 P" & Machine.ABBASSA_TESTA_EXTRA_TOOLS(NumExtraTool).ToString)
            G04(WaitToolDown)
        End If
    End Sub

    ''' <summary>
    ''' Raises the extra head with the machine's head-up wait rather than a per-tool one; an output
    ''' of -100 skips it.
    ''' </summary>
    Public Shared Sub AlzaTestaExtraTool(ByVal NumExtraTool As Integer)
        If Machine.ABBASSA_TESTA_EXTRA_TOOLS(NumExtraTool) = -100 Then Exit Sub
        If LavorazioneShared.Machine.PLCBy = PLCBYCODE.BELDENO Then
            OutCommand("G267 P" & Machine.ABBASSA_TESTA_EXTRA_TOOLS(NumExtraTool).ToString & " L" & Machine.Tempo_Attesa_Testa_Alta.ToString)
        Else
            OutCommand("G67 P" & Machine.ABBASSA_TESTA_EXTRA_TOOLS(NumExtraTool).ToString)
            G04(Machine.Tempo_Attesa_Testa_Alta)
        End If

    End Sub

    ''' <summary>
    ''' Drives the clamp output of a station. It is skipped when clamps are off (unless Manuale) or
    ''' when TipoBloccaggi is 'NONE'. T64_RitiraOnStartPezzo sends G67, and any other state sends
    ''' G68. The right station uses BLOCCAGGIO_DX unless Virtual2Stations is on, in which case it
    ''' shares BLOCCAGGIO_SX; a missing VSettings counts as off. An output of -100 sends nothing.
    ''' </summary>
    Public Shared Sub Bloccaggio(ByVal stato As EnumClass.Bloccaggi, ByVal Stazione As EnumClass.Stazioni, Optional ByVal Manuale As Boolean = False)
        If (BloccaggiOFF = True And Manuale = False) Or Machine.TipoBloccaggi = "NONE" Then Exit Sub
        Dim Valore As Long
        Dim Sts
        If stato = EnumClass.Bloccaggi.T64_RitiraOnStartPezzo Then Sts = ("G67 P") Else Sts = ("G68 P")
        If Stazione = EnumClass.Stazioni.Right AndAlso (VSettings Is Nothing OrElse VSettings.Virtual2Stations = False) Then Valore = Machine.BLOCCAGGIO_DX Else Valore = Machine.BLOCCAGGIO_SX
        If Valore <> -100 Then OutCommand(Sts & Valore.ToString)
    End Sub
    ''' <summary>
    ''' ing is a bit mask, not a bit number. The input word is read with '%81 Q217' on BELDENO or
    ''' '%Q217' otherwise. The reply, minus its last character, is parsed as hex, and an empty reply
    ''' counts as 0. For example, reply '1A' plus CR gives 26, so Ingresso(8) is True and
    ''' Ingresso(4) is False. An ing of -100 returns False without a query.
    ''' </summary>
    Public Shared Function Ingresso(ByVal ing As Long) As Boolean
        Dim VAs As String
        Dim VA As Long
        If ing = -100 Then Return False
        If LavorazioneShared.Machine.PLCBy = PLCBYCODE.BELDENO Then OutCommand("%81 Q217") Else OutCommand("%Q217") 'INGRESSI
        If PlcResponse.Length = 0 Then
            VAs = 0
        Else
            VAs = Left(PlcResponse.ToString, PlcResponse.Length - 1).Trim
            If VAs = "" Then VAs = 0
        End If
        VA = CLng("&H" & VAs) 'INGRESSI
        If (VA And ing) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' U is 1-based: output U tests mask 2^(U-1), so U 1 tests 1 and U 4 tests 8. An empty reply
    ''' makes the cut fail; that failure is swallowed and read as 0. A disconnected machine returns
    ''' False.
    ''' </summary>
    Public Shared Function Uscita(ByVal U As Long) As Boolean
        Dim VAs As String = ""
        Dim VA As Long
        If LavorazioneShared.Machine.Connected = False Then Return False
        OutCommand("%81 Q218") 'USCITE
        If PlcResponse.Length = 0 Then System.Threading.Thread.Sleep(50)
        Try
            VAs = Left(PlcResponse.ToString, PlcResponse.Length - 1).Trim
        Catch ex As Exception
        End Try
        If VAs = "" Then VAs = 0
        VA = CLng("&H" & VAs) 'USCITE
        If (VA And (2 ^ (U - 1))) Then Return True
        Return False

    End Function
    ''' <summary>
    ''' The output number maps to bit U here, so U 5 tests mask 32, whereas Uscita uses bit U-1. An
    ''' empty reply counts as all outputs off.
    ''' </summary>
    Public Shared Function TestaBassaExtraTool(ByVal U As Long) As Boolean
        If LavorazioneShared.Machine.Connected = False Then Return False
        Dim VAs As String
        Dim VA As Long
        OutCommand("%81 Q218") 'USCITE
        VAs = If(PlcResponse.Length = 0, "", Left(PlcResponse.ToString, PlcResponse.Length - 1).Trim)
        If VAs = "" Then VAs = 0
        VA = CLng("&H" & VAs) 'USCITE
        If (VA And (2 ^ (U))) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Waits until the controller's instruction queue is drained. Each pass sends Chr(1) and reads
    ''' the number between the reply's first character and the first 'X'. The loop repeats while
    ''' that number has value 32 or 64 set, pumping UI events and checking barriers. An underscore
    ''' in the reply ends the wait. The method does nothing in ISO-file mode or when disconnected.
    ''' </summary>
    Public Shared Sub AttendiFIFOVuota()
        If WriteFileIso Then Exit Sub
        Dim Resp As New System.Text.StringBuilder(200)
        Dim Risposta As New System.Text.StringBuilder(200)
        If LavorazioneShared.Machine.Connected = False Then Exit Sub
        Dim R As Long
        Dim P As Integer
        Dim Limite As Long
        Do
            R = CallTxCnc(Chr(1), Risposta)
            ' Return bit 16, or a D register of 128 or more, is an alarm. Outside a machining run
            ' it just ends the wait. On SEH, InterpretaEmergenzeSeH decodes and throws it; any
            ' other controller throws -100.
            If (R And 65536) Or (ValoreRegistro("D", Risposta.ToString) >= 128) Then
                If LavorazioneON = False Then Exit Do
                If LavorazioneShared.Machine.PLCBy = PLCBYCODE.SEH Then
                    InterpretaEmergenzeSeH("^A")
                Else
                    Throw New CNCException(-100, Risposta.ToString)
                End If
            End If
            If InStr(Risposta.ToString, "_") <> 0 Then Exit Do
            P = InStr(Risposta.ToString, "X")
            ' For example, a number of 96 (64 + 32) keeps the loop waiting, while 0 ends it.
            Limite = CLng(Mid(Risposta.ToString, 2, P - 2))
            CallDoEvents()
            VerificaPausaDaBarriere()
            CallDoEvents()
        Loop While (Limite And 64) Or (Limite And 32)
    End Sub

    ''' <summary>
    ''' Copies the fourteen zero, offset and wait settings from a newly built MachineModel into the
    ''' shared Machine. Connection state and caches such as lastSpeed are left untouched.
    ''' </summary>
    Public Shared Sub UpdateMachine()
        Dim MM As New MachineModel(True)
        Machine.ZeroPezzo = MM.ZeroPezzo
        Machine.X_ZeroPezzoDX = MM.X_ZeroPezzoDX
        Machine.Z_ZeroPezzo = MM.Z_ZeroPezzo
        Machine.DistanzaBattutaCW = MM.DistanzaBattutaCW
        Machine.DistanzaBattutaCCW = MM.DistanzaBattutaCCW
        Machine.ZeroLama = MM.ZeroLama
        Machine.ProfonditàIncisione = MM.ProfonditàIncisione
        Machine.OffsetTesta2 = MM.OffsetTesta2
        Machine.OffsetCamera = MM.OffsetCamera
        Machine.Tempo_Attesa_Lama_Alta = MM.Tempo_Attesa_Lama_Alta
        Machine.Tempo_Attesa_Lama_Bassa = MM.Tempo_Attesa_Lama_Bassa
        Machine.Tempo_Attesa_Testa_Alta = MM.Tempo_Attesa_Testa_Alta
        Machine.Tempo_Attesa_Testa_Bassa = MM.Tempo_Attesa_Testa_Bassa
        Machine.Z_ZeroPezzo_Testa2 = MM.Z_ZeroPezzo_Testa2
    End Sub

    ''' <summary>
    ''' Writes one cell of the controller's E0 table. Valore is formatted by culture, and OutCommand
    ''' turns a decimal comma into a period, so (2, 2, 120.5) sends 'E0[2][2]=120.5'.
    ''' </summary>
    Public Shared Sub ScriviE0(ByVal Row As Integer, ByVal Column As Integer, ByVal Valore As Double)
        OutCommand("E0[" & Row & "][" & Column & "]=" & Valore)
    End Sub


    ''' <summary>
    ''' Full homing. It reloads the settings lists, refreshes the machine zeroes and disables the
    ''' main form. Every head, blade and extra tool is raised and the clamps are released; then all
    ''' axes search their home switches, move to the work zero and set it with G54. The machine
    ''' finally parks unless a start input is active. The closing steps run only when nothing threw:
    ''' re-enabling the form, clearing RoxyInCorso and reporting ready. An exception propagates to
    ''' the caller instead.
    ''' </summary>
    Public Shared Sub Roxy()
        RaiseEvent MachineStatusChanged(EnumClass.MachineStatus.Roxy)
        PausaBarriereOFF()
        Dim strZeroZ As String
        Dim strZeroX As String
        Dim strZeroY As String
        ' Tools, tool details, corrections, accessories, materials and cutting parameters are all
        ' reloaded, so homing works from the current files.
        ListaTools = Tools.LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)
        listaDetTools.Clear()
        listaDetTools = ToolsDetail.LoadToolsDetails(PathSettings & "\settings\toolsdetail.xml")
        ListaToolsCorrections = ToolCorrections.LoadFromFile(PathSettings & "\settings\toolcorrections.xml")
        ListaToolAccessories = ToolAccessories.LoadFromFile(PathSettings & "\settings\toolaccessories.xml", "")
        listaMats = Mat.LoadFromFile(PathSettings & "\settings\mats.xml", False)
        listaMatsDet.Clear()
        listaMatsDet = CuttingParameter.loadMatDet(PathSettings & "\settings\cuttingparameter.xml", "")
        UpdateMachine()
        Dim R As StringBuilder = New StringBuilder(200)
        RaiseEvent EnableMainForm(New Lavorazione, False)
        RoxyInCorso = True
        If Machine.PLCBy = PLCBYCODE.BELDENO Then
            ' On BELDENO the work-zero X and Y go into E0 cells [2][2] and [3][2].
            ScriviE0(2, 2, Machine.ZeroPezzo.X)
            ScriviE0(3, 2, Machine.ZeroPezzo.Y)
            If Machine.Caricatore = True Then
                OutCommand("M49")
            End If
        End If
        If LavorazioneShared.Machine.HeadsNumber = 2 Then OutCommand("M38")
        OutCommand("G50 X Y Z")  'reset G50/G54'azzeramento scala variabili globali E0
        OutCommand("&2")    'resetto parametri z in uscita
        ' The empty command sends a lone CR. Chr(12) goes through CallTxCnc with its reply
        ' ignored, and Chr(16) is a single character, so it goes out without CR.
        OutCommand("") 'ClS
        CallTxCnc(Chr(12), R)
        OutCommand(Chr(16))
        DisattivaTangenza()
        ' All four chained statements depend on the condition: select head 2, raise its blade and
        ' head, then return to head 1.
        If LavorazioneShared.Machine.HeadsNumber = 2 And Machine.VirtualWAx = False Then OutCommand("M39") : AlzaLama(Machine.Tempo_Attesa_Lama_Alta) : AlzaTesta() : OutCommand("M38") 'se c'e' un secondo sistema di teste in verticale alza anche quello
        If LavorazioneShared.Machine.HeadsNumber = 2 And Machine.VirtualWAx = True Then AlzaLama(Machine.Tempo_Attesa_Lama_Alta, 2) : AlzaTesta(2)
        If Machine.ExtraNoTanToolcodes.Count <> 0 Then
            For i As Integer = 0 To Machine.ExtraNoTanToolcodes.Count - 1
                AlzaLamaExtraTool(i)
                AlzaTestaExtraTool(i)
            Next
        End If
        If Machine.BILAMA_1_ABBASSA_LAMA_1 <> -100 And Machine.BILAMA_1_ABBASSA_LAMA_2 <> -100 Then
            If Machine.PLCBy = PLCBYCODE.BELDENO Then
                OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & " L0")
                OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & " L0")
            Else
                OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString)
                OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString)
            End If
        End If
        AlzaLama(Machine.Tempo_Attesa_Lama_Alta) : AlzaTesta()
        ' On the left station the clamps get T63 and then T64. With two stations, the right clamp
        ' is retracted and T6 is sent, both only in that case.
        Bloccaggio(EnumClass.Bloccaggi.T63_BloccaOnStartPezzo, EnumClass.Stazioni.Left, False)
        Bloccaggio(EnumClass.Bloccaggi.T64_RitiraOnStartPezzo, EnumClass.Stazioni.Left, False)
        If Machine.Stations = 2 Then Bloccaggio(EnumClass.Bloccaggi.T64_RitiraOnStartPezzo, EnumClass.Stazioni.Right, False) : OutCommand("T6")
        ' Sent directly, so Machine.lastAcc is set to it here; a later Accelerazione call then
        ' resends any other acceleration.
        OutCommand("@57 X400 Y400 Z350") : Machine.lastAcc = "@57 X400 Y400 Z350"
        OutCommand("@3X2Y2") : OutCommand("@4X2Y2")
        ' The axes first search in the + direction and then in the - direction, each search
        ' preceded by its own '@6' setting.
        OutCommand("@6X1Y1Z0")
        OutCommand("G51 X+ Y+ Z+ F" & Machine.Velocità_Roxy)   'INIZIO RICERCA ZERI FORZANDO L'HOME
        OutCommand("@6X0Y0Z1")
        OutCommand("G51 X- Y- Z- F" & Machine.Velocità_Roxy)
        If LavorazioneShared.Machine.LamaMotorizzata = True Then
            OutCommand("G1 W1 F500")
            OutCommand("G51 W- F250")
        End If
        If Machine.PomelloneMotorizzato Then
            OutCommand("G51 V- F" & Machine.Velocità_Roxy)
            If LavorazioneShared.Machine.HeadsNumber = 2 Then OutCommand("G51 U- F" & Machine.Velocità_Roxy)
        End If
        AttendiFineIstruzioni()
        ' A final slow search at 300 × MoltiplicatoreVelocità runs per axis. It heads in - when
        ' the home input is already active, otherwise in +.
        If Ingresso(Machine.HOME_X) Then
            OutCommand("@6X0") : OutCommand("G51 X- F" & (300 * MoltiplicatoreVelocità).ToString)
        Else
            OutCommand("@6X1") : OutCommand("G51 X+ F" & (300 * MoltiplicatoreVelocità).ToString)
        End If
        If Ingresso(Machine.HOME_Y) Then
            OutCommand("@6Y0") : OutCommand("G51 Y- F" & (300 * MoltiplicatoreVelocità).ToString)
        Else
            OutCommand("@6Y1") : OutCommand("G51 Y+ F" & (300 * MoltiplicatoreVelocità).ToString)
        End If
        If LavorazioneShared.Machine.PLCBy <> PLCBYCODE.BELDENO Then G04(0.4)
        strZeroZ = Machine.Z_ZeroPezzo.ToString
        ' lastRoxyZ is set to Z_ZeroPezzo, so PosizionaPerCambioTesta applies no extra Z
        ' correction after homing.
        Machine.lastRoxyZ = Machine.Z_ZeroPezzo
        strZeroX = Machine.ZeroPezzo.X.ToString
        strZeroY = Machine.ZeroPezzo.Y.ToString
        SetVelocità(EnumClass.Velocità.G2G3, EnumClass.TipoTratto.Rettilineo, Machine.Velocità_Roxy)
        ' Non-BELDENO moves all axes to the work zero, W too when the blade is motorized, and sets
        ' G54 on them. BELDENO re-zeroes only Z here, because its X and Y zero were written to E0
        ' above. It repeats the Z step on head 2 with the virtual W axis and moves the conveyor
        ' when there is a loader.
        If LavorazioneShared.Machine.PLCBy <> PLCBYCODE.BELDENO Then
            OutCommand("G0 X" & strZeroX & " Y" & strZeroY & " Z" & strZeroZ)
            If LavorazioneShared.Machine.LamaMotorizzata Then
                OutCommand("G0 W" & Machine.ZeroLama.ToString & " F400")
                OutCommand("G54 X Y Z W")
            Else
                OutCommand("G54 X Y Z")
            End If
        Else
            ' Half of VelocitàZ is used, the same default speed RoxyZ uses.
            Dim ZF As Long = Machine.VelocitàZ / 2
            OutCommand("G0 Z" & strZeroZ & " F" & ZF.ToString)
            OutCommand("G54 Z")
            If Machine.VirtualWAx Then
                AttendiFineIstruzioni()
                OutCommand("M39") 'Passo alla testa 2
                DisattivaOffsetZTemp() : OutCommand("G51 Z- F" & Machine.Velocità_Roxy.ToString) : AttendiFineIstruzioni()
                OutCommand("G0 Z" & (Machine.Z_ZeroPezzo_Testa2).ToString & " F" & ZF.ToString)
                OutCommand("G54 Z") : AttendiFineIstruzioni()
                OutCommand("M38") 'Torno alla testa 1
            End If
            If Machine.Caricatore = True Then
                OutCommand("M51 " & VSettings.ConveyorOffset.ToString)
                AttendiFineIstruzioni()
            End If
        End If
        AttendiFIFOVuota()
        If Machine.FineCorsaAVANTIAttivi = True Then OutCommand("@3X0Y0Z2")
        If Machine.FineCorsaDIETROAttivi = True Then OutCommand("@4X0Y0Z2")
        OutCommand("@6X2Y2")
        ' OutCommand turns the '#' into a comma, so this sends '@84,1'.
        If Machine.Stations = 2 Then OutCommand("@84#1") : OutCommand("T16")
        ' The machine parks only when neither start input is active.
        If Not Ingresso(Machine.START_SX) And Not Ingresso(Machine.START_DX) Then
            SetVelocità(EnumClass.Velocità.G0)
            GoToParkPosition()
            AttendiFineIstruzioni()
        End If
        If LavorazioneShared.Machine.HeadsNumber = 2 And Machine.VirtualWAx = False Then AbbassaGruppoTeste()
        ' A lastSpeed of 0 makes the next SetVelocità send its feed, unless that feed is also 0.
        Machine.lastSpeed = 0
        RaiseEvent EnableMainForm(Nothing, True)
        RoxyInCorso = False
        File.WriteAllText(PathSettings & "\_roxyneeded.dat", "0")
        RaiseEvent MachineStatusChanged(EnumClass.MachineStatus.ready)
    End Sub

    ''' <summary>
    ''' Picks the feed for the move type and sends 'F' times MoltiplicatoreVelocità only when the
    ''' unscaled value differs from Machine.lastSpeed, which caches the unscaled value. For example,
    ''' a G0 speed of 30000 with multiplier 2 sends F60000 and caches 30000, and a second G0 call
    ''' sends nothing. Value is used only for G2G3, and an unlisted G1 mode gives 0.
    ''' </summary>
    Public Shared Sub SetVelocità(ByVal V As EnumClass.Velocità, Optional ByVal Modo As EnumClass.TipoTratto = EnumClass.TipoTratto.Rettilineo, Optional ByVal Value As Long = Nothing)
        Dim newspeed As Long
        Select Case V
            Case EnumClass.Velocità.G0
                newspeed = Machine.Velocità_G0
            Case EnumClass.Velocità.G1
                Select Case Modo
                    Case EnumClass.TipoTratto.Rettilineo : newspeed = VSettings.CuttingSpeedStraightLines
                    Case EnumClass.TipoTratto.CoppiaRaggio : newspeed = VSettings.CuttingSpeedRadialCuts
                    Case EnumClass.TipoTratto.Diagonale : newspeed = VSettings.CuttingSpeedDiagonalLines
                End Select
            Case EnumClass.Velocità.G2G3
                newspeed = Value
            Case EnumClass.Velocità.Roxy
                newspeed = Machine.Velocità_Roxy
            Case EnumClass.Velocità.G0Park
                newspeed = Machine.Velocità_G0_Park
        End Select
        If newspeed <> Machine.lastSpeed Then
            OutCommand("F" & newspeed * MoltiplicatoreVelocità)
            Machine.lastSpeed = newspeed
        End If
    End Sub

    ''' <summary>
    ''' Reads the number that follows an axis letter in a status reply. For D and E the number ends
    ''' at 'X', for X at 'Y' and for Y at 'Z'; for Z it runs to the end minus the final character.
    ''' Any parse failure returns 0. For example, from 'D0X4Y0Z36' plus CR, X gives 4 and Z gives
    ''' 36.
    ''' </summary>
    Public Shared Function ValoreRegistro(ByVal asse As String, ByVal Registro As String) As Long
        Try
            Dim r As String = Registro
            Dim p As Integer = InStr(r, asse)
            r = Mid(r, p + 1)
            Select Case asse
                Case "D", "E" : p = InStr(r, "X") : r = Left(r, p - 1)
                Case "X" : p = InStr(r, "Y") : r = Left(r, p - 1)
                Case "Y" : p = InStr(r, "Z") : r = Left(r, p - 1)
                Case "Z" : r = Left(r, r.Length - 1)
            End Select
            Return CLng(r)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Waits until the controller reports all instructions executed. Once the queue is drained, G67
    ''' O1 is sent, and the loop runs at least once, until bit 17 (131072) of PlcRetVal is set.
    ''' PlcRetVal changes only when OutCommand sends something: the BELDENO branch resends G67 O1,
    ''' and the plain branch sends an empty command. With barrier handling on, the barrier check's
    ''' input query is what refreshes it.
    ''' </summary>
    Public Shared Sub AttendiFineIstruzioni()
        If WriteFileIso Then Exit Sub
        AttendiFIFOVuota()
        OutCommand("G67 O1")
        Dim FirstCycle As Boolean = True
        While (PlcRetVal And 131072) = 0 Or FirstCycle
            FirstCycle = False
            If LavorazioneShared.Machine.PLCBy = PLCBYCODE.BELDENO Then
                OutCommand("G67 O1")
                VerificaPausaDaBarriere()
            ElseIf GestioneBarriere Then
                VerificaPausaDaBarriere()
            Else
                OutCommand("")
            End If
            CallDoEvents()
        End While
    End Sub

    Public Shared Sub Torretta(ByVal Colore As Integer, ByVal Stato As Boolean)
        ' BELDENO only: sets signal Colore to 1 or 0 with an '&20' command.
        If Machine.PLCBy <> PLCBYCODE.BELDENO Then Exit Sub
        If Stato = True Then
            OutCommand("&20 T" & Colore.ToString & "=1")
        Else
            OutCommand("&20 T" & Colore.ToString & "=0")
        End If

    End Sub

    ''' <summary>
    ''' Checks whether every axis reports as homed, and runs Roxy when one does not or when the
    ''' forced-homing file asks for it. The Chr(1) status goes into its own buffer, so PlcResponse
    ''' is left as it was. An underscore, or any of the low three return bits, skips the whole
    ''' check.
    ''' </summary>
    Public Shared Sub AzzeramentoAssi()
        Dim rif As StringBuilder = New StringBuilder(200)
        Dim Risposta As New StringBuilder(200)
        Try
            If Machine.Connected = False Then Exit Sub
            Dim R As Long = CallTxCnc(Chr(1), Risposta)
            If InStr(Risposta.ToString, "_") <> 0 Then Exit Sub
            If (R And 7) <> 0 Then Exit Sub
            Dim p = InStr(Risposta.ToString, "X")
            Dim p1 = InStr(Risposta.ToString, "Y")
            Dim r1 As Long = CLng(Mid(Risposta.ToString, p + 1, p1 - p - 1).Trim)
            ' X and Y must both have value 32 set in their registers; ABC collects the result.
            Dim ABC = (r1 And 32) <> 0
            p = p1
            p1 = InStr(Risposta.ToString, "Z")
            r1 = CLng(Mid(Risposta.ToString, p + 1, p1 - p - 1).Trim)
            ABC = ABC And (r1 And 32) <> 0
            p = InStr(Risposta.ToString, "Z")
            ' Z, C, U and V count only when their letter appears, and W counts only with the
            ' virtual W axis. Each value is read from the digits that follow its letter.
            If p <> 0 Then
                For i As Integer = p + 1 To Len(Risposta.ToString) + 1
                    p1 += 1
                    If Not IsNumeric(Mid(Risposta.ToString, i, 1).ToString) Then Exit For
                Next
                r1 = CLng(Mid(Risposta.ToString, p + 1, p1 - p - 1).Trim)
                ABC = ABC And (r1 And 32) <> 0
            End If
            p = InStr(Risposta.ToString, "W")
            If p <> 0 Then
                For i As Integer = p + 1 To Len(Risposta.ToString) + 1
                    p1 += 1
                    If Not IsNumeric(Mid(Risposta.ToString, i, 1).ToString) Then Exit For
                Next
                r1 = CLng(Mid(Risposta.ToString, p + 1, p1 - p - 1).Trim)
                If Machine.VirtualWAx = True Then ABC = ABC And (r1 And 32) <> 0
            End If
            p = InStr(Risposta.ToString, "C")
            If p <> 0 Then
                For i As Integer = p + 1 To Len(Risposta.ToString) + 1
                    p1 += 1
                    If Not IsNumeric(Mid(Risposta.ToString, i, 1).ToString) Then Exit For
                Next
                r1 = CLng(Mid(Risposta.ToString, p + 1, p1 - p - 1).Trim)
                ABC = ABC And (r1 And 32) <> 0
            End If
            p = InStr(Risposta.ToString, "U")
            If p <> 0 Then
                For i As Integer = p + 1 To Len(Risposta.ToString) + 1
                    p1 += 1
                    If Not IsNumeric(Mid(Risposta.ToString, i, 1).ToString) Then Exit For
                Next
                r1 = CLng(Mid(Risposta.ToString, p + 1, p1 - p - 1).Trim)
                ABC = ABC And (r1 And 32) <> 0
            End If
            p = InStr(Risposta.ToString, "V")
            If p <> 0 Then
                For i As Integer = p + 1 To Len(Risposta.ToString) + 1
                    p1 += 1
                    If Not IsNumeric(Mid(Risposta.ToString, i, 1).ToString) Then Exit For
                Next
                r1 = CLng(Mid(Risposta.ToString, p + 1, p1 - p - 1).Trim)
                ABC = ABC And (r1 And 32) <> 0
            End If
            ' A "1" in this file forces homing even when all axes report homed. Roxy writes "0"
            ' back only after a complete run. If the file is missing, homing is not forced.
            If File.Exists(PathSettings & "\_roxyneeded.dat") AndAlso File.ReadAllText(PathSettings & "\_roxyneeded.dat") = "1" Then ABC = False
            If ABC = False Then
                Roxy()
                ' After homing, the fixed-tool presets are re-zeroed with the main form disabled,
                ' when AllowPresetFixedTool permits it.
                If Machine.AllowPresetFixedTool Then
                    RaiseEvent EnableMainForm(New Lavorazione, False)
                    RoxyZPreset()
                    RaiseEvent EnableMainForm(New Lavorazione, True)
                End If
            End If
        Catch ex As CNCException
            ' A 'Stopped' exception only clears Stopped, so later commands run again. Any other
            ' CNC error is first reported to the monitor, the pipe (when CicloAuto.FLG exists),
            ' the current cycle, Emergency.log and the status file. Then EccezioneCNC is raised.
            If ex.Description <> "Stopped" Then
                MsgMonitor(ex.Description, True)
                If File.Exists(PathSettings & "\CicloAuto.FLG") Then
                    CallPipeMessage("EMERGENZA")
                End If
                If Not CurrentCuttingCycle Is Nothing Then
                    CurrentCuttingCycle.EndMode = "EMERGENCY"
                End If
                Dim tmpPath As String = VSettings.DataRecordingPath & "\Emergency.log"
                ' The recording folder is created if missing before the log line is appended.
                Directory.CreateDirectory(VSettings.DataRecordingPath)
                File.AppendAllText(tmpPath, Now.ToShortDateString() & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString + vbNewLine)
                StatoMacchina(EnumClass.MachineStatus.Emergenza)
                RaiseEvent EccezioneCNC(ex)
            Else
                Stopped = False
            End If
        Catch ex As Exception
            ' Non-CNC errors are only passed on through EccezioneGenerica.
            RaiseEvent EccezioneGenerica(New Lavorazione(), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a relative pack URI of the form '/immagini/&lt;icon&gt;&lt;Modifier&gt;.ico'. An
    ''' unknown tool has an empty icon name, which leaves only the modifier.
    ''' </summary>
    Public Shared Function GetBitamImageFromTool(ByVal Fucode As String, ByVal Modifier As String) As System.Windows.Media.Imaging.BitmapImage
        Dim tmpImage As New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(Fucode) & Modifier & ".ico", UriKind.Relative))
        Return tmpImage
    End Function

    ''' <summary>
    ''' Writes one message to a file under the application folder, overwriting the previous one, and
    ''' prefixes alarms with '#'. Nothing is written when element 6 of Vkey().Moduli is '0', and
    ''' write errors are ignored.
    ''' </summary>
    Public Shared Sub MsgMonitor(ByVal s As String, ByVal Alarm As Boolean)
        If New Vkey().Moduli.ElementAt(6) = "0" Then Exit Sub
        If Alarm Then s = "#" & s
        Try
            Dim tmp2 As String = System.AppDomain.CurrentDomain.BaseDirectory.Remove(System.AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\CalvaDex\message.inf"
            IO.File.WriteAllText(tmp2, s)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Scrive lo stato di lavorazione del VStudio su File
    ''' </summary>
    ''' <param name="status"></param>
    ''' <remarks></remarks>
    Public Shared Sub StatoMacchina(ByVal status As EnumClass.MachineStatus)
        ' The event is raised before the file write. The file must already exist, because
        ' FileMode.Truncate does not create it and errors are swallowed; the old text is cleared so a
        ' shorter status does not leave the tail of a longer one. A status without a mapped text
        ' writes nothing.
        RaiseEvent MachineStatusChanged(CInt(status))
        Dim txStatus As String
        Try
            Select Case status
                Case Is = EnumClass.MachineStatus.readyold : txStatus = "UNKNOW"
                Case Is = EnumClass.MachineStatus.TaglioIntero : txStatus = "WORKING"
                Case Is = EnumClass.MachineStatus.barriere : txStatus = "OPERATOR ACTION NEEDED"
                Case Is = EnumClass.MachineStatus.Pause : txStatus = "PAUSE"
                Case Is = EnumClass.MachineStatus.ready : txStatus = "READY"
                Case Is = EnumClass.MachineStatus.Offline : txStatus = "OFF"
                Case Is = EnumClass.MachineStatus.Stop : txStatus = "SECURITY STOP"
                Case Is = EnumClass.MachineStatus.Emergenza : txStatus = "EMERGENCY"
            End Select
            Directory.CreateDirectory(VSettings.DataRecordingPath)
            ' Encoding.Default is the system's ANSI code page, and GetByteCount gives the exact
            ' number of bytes to write.
            Dim mydata As Byte() = Encoding.Default.GetBytes(txStatus)
            Dim fs As New FileStream(VSettings.DataRecordingPath & "\MachineStatus.Dat", FileMode.Truncate)
            fs.Write(mydata, 0, Encoding.Default.GetByteCount(txStatus))
            fs.Flush()
            fs.Close()
            fs.Dispose()
        Catch exc As Exception

        End Try
    End Sub

    ''' <summary>
    ''' On BELDENO, '%81 S3' is sent directly, and any reply not starting with '0' counts as active,
    ''' an empty one included. Other controllers use bit 0 of variable 106, which reads 0 when
    ''' disconnected.
    ''' </summary>
    Public Shared Function BarriereAttive() As Boolean
        If Machine.PLCBy = PLCBYCODE.BELDENO Then
            Dim tmp As New Text.StringBuilder(200)
            CallTxCnc("%81 S3" & vbCr, tmp)
            If tmp.ToString.StartsWith("0") Then
                Return False
            Else
                Return True
            End If
        Else
            Dim KK As Long = LeggiVariabile(106)
            If (KK And 1) <> 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' FixedTool is a ';'-separated list. An entry with an accessory matches an equal full code, or
    ''' the bare base code; an entry without one matches any code with that base. For example, with
    ''' 'T1-A;T2', both 'T1-A' and 'T1' match, 'T1-B' does not, and 'T2-X' does.
    ''' </summary>
    Public Shared Function isFixedTool(ByVal ToolC As String) As Boolean

        Dim RETURN_Bool As Boolean = False
        For Each tc As String In Machine.FixedTool.Split(";"c)
            If tc.Contains("-") Then
                If ToolC.Contains("-") Then
                    If ToolC = tc Then
                        RETURN_Bool = True : Exit For
                    End If
                Else
                    If ToolC = ToolCodeBase(tc) Then
                        RETURN_Bool = True : Exit For
                    End If
                End If
            Else
                If ToolCodeBase(ToolC) = tc Then RETURN_Bool = True : Exit For
            End If
        Next
        Return RETURN_Bool
    End Function
    ''' <summary>
    ''' Finds the first FixedTool entry that begins with the base code and returns it when it
    ''' carries an accessory; otherwise ToolC comes back unchanged. For example, with 'T1-A' listed,
    ''' both 'T1' and 'T1-B' return 'T1-A'.
    ''' </summary>
    Public Shared Function FixedToolFullCode(ByVal ToolC As String) As String
        Dim TCToSearch As String
        TCToSearch = ToolCodeBase(ToolC)
        For Each tc As String In Machine.FixedTool.Split(";"c)
            If tc.StartsWith(TCToSearch) Then
                If tc.Contains("-") Then
                    Return tc
                Else
                    Return ToolC
                End If
            End If
        Next
        Return ToolC
    End Function

    Public Shared Sub Accelerazione(ByVal Acc As EnumClass.Accelerazioni, Optional ByVal Modo As EnumClass.TipoTratto = EnumClass.TipoTratto.Rettilineo, Optional ByVal value As String = "")
        Dim ComandoAcc As String = Nothing
        Select Case Acc
            Case EnumClass.Accelerazioni.G0
                ComandoAcc = "@57 X" & Machine.AccelerazioneXY_G0 & " Y" & Machine.AccelerazioneXY_G0 & " Z" & Machine.AccelerazioneZ_G0
                If ComandoAcc <> Machine.lastAcc Then
                    OutCommand(ComandoAcc)
                    Machine.lastAcc = ComandoAcc
                End If
            Case EnumClass.Accelerazioni.G1
                Select Case Modo
                    Case EnumClass.TipoTratto.Rettilineo : ComandoAcc = "@57 X" & Machine.AccelerazioneXY_G1_Lineare & " Y" & Machine.AccelerazioneXY_G1_Lineare & " Z" & Machine.AccelerazioneZ_G1_Lineare
                    Case EnumClass.TipoTratto.CoppiaRaggio : ComandoAcc = "@57 X" & Machine.AccelerazioneXY_G1_Misto & " Y" & Machine.AccelerazioneXY_G1_Misto & " Z" & Machine.AccelerazioneZ_G1_Misto
                    Case EnumClass.TipoTratto.Diagonale : ComandoAcc = "@57 X" & Machine.AccelerazioneXY_G1_Obliqui & " Y" & Machine.AccelerazioneXY_G1_Obliqui & " Z" & Machine.AccelerazioneZ_G1_Obliqui
                End Select
                If ComandoAcc <> Machine.lastAcc Then
                    OutCommand(ComandoAcc)
                    Machine.lastAcc = ComandoAcc
                End If
            Case EnumClass.Accelerazioni.G0Park
                ComandoAcc = "@57 X" & Machine.AccelerazioneXY_Roxy & " Y" & Machine.AccelerazioneXY_Roxy & " Z" & Machine.AccelerazioneZ_Roxy
                If ComandoAcc <> Machine.lastAcc Then
                    OutCommand(ComandoAcc)
                    Machine.lastAcc = ComandoAcc
                End If
            Case EnumClass.Accelerazioni.T1
                ComandoAcc = "@57 " & value
                If ComandoAcc <> Machine.lastAcc Then
                    OutCommand(ComandoAcc)
                    Machine.lastAcc = ComandoAcc
                End If
        End Select
    End Sub

    ''' <summary>
    ''' True only when every head of hcnew has an entry in LastHeadsConfig with the same blade knob,
    ''' full tool code, head knob, head number and head type. An empty LastHeadsConfig, or an hcnew
    ''' without heads, gives False; extra heads in the last layout are ignored.
    ''' </summary>
    Public Shared Function LastConfigContiene(ByVal hcnew As HeadsConfig) As Boolean
        Dim found As Boolean
        If LastHeadsConfig.HeadsConfiguration.Count = 0 Then
            Return False
        Else
            For Each h As HeadConfig In hcnew.HeadsConfiguration
                found = False
                For Each VH As HeadConfig In LastHeadsConfig.HeadsConfiguration
                    If h.BladeKnobPosition = VH.BladeKnobPosition And h.FullToolCode = VH.FullToolCode And h.HeadKnobPosition = VH.HeadKnobPosition And h.HeadNumber = VH.HeadNumber And h.HeadType = VH.HeadType Then
                        found = True
                    End If
                Next
                ' The search stops at the first head without a match, leaving found False.
                If Not found Then Exit For
            Next
            Return found
        End If
    End Function

    ''' <summary>
    ''' Collects the distinct layer numbers in first-seen order; a passepartout with no apertures
    ''' yields the list [1].
    ''' </summary>
    Public Shared Function LayerPresentiPass(ByVal p As WPassepartout) As List(Of Integer)
        Dim res As New List(Of Integer)
        For Each ps As PassElement In p.PassElements
            For Each ap As Apertura In ps.Apertures
                Dim l As Integer = ap.Layer
                If Not res.Contains(l) Then res.Add(l)
            Next
        Next
        If res.Count = 0 Then res.Add(1)
        Return res
    End Function

    ''' <summary>
    ''' Returns the bit code of the first cutting parameter that matches, or '' when none does. A
    ''' match needs a material code equal to Mc and a tool code contained in UCode, both compared
    ''' ignoring case. Its bit code must be neither '-----' nor empty.
    ''' </summary>
    Public Shared Function CodLamaCartone(ByVal Mc As String, ByVal UCode As String) As String
        For Each ms As CuttingParameter In listaMatsDet
            If ms.MatCode.ToUpper = Mc.ToUpper And UCode.ToUpper.Contains(ms.ToolCode.ToUpper) Then
                If ms.BitCode <> "-----" And ms.BitCode <> "" Then
                    Return ms.BitCode
                End If
            End If
        Next
        Return ""
    End Function

    Public Shared Function MatCodePredefinito(ByVal Staz As EnumClass.Stazioni, ByVal L As Integer) As String
        Dim ElencoMats As New List(Of Mat)
        Dim Somma As Integer
        If VSettings.MatCode <> "-----" Then Return VSettings.MatCode
        Try
            Dim TX() As String = IO.File.ReadAllLines(PathSettings & "\RecentMats.dat")
            If Staz = EnumClass.Stazioni.Right Then Somma = 12
            If TX(L + Somma - 1) <> "-----" Then Return TX(L + Somma - 1)
            Return Mat.LoadFromFile(PathSettings & "\settings\mats.xml", False)(0).MatCode
        Catch ex As Exception
            Return Mat.LoadFromFile(PathSettings & "\settings\mats.xml", False)(0).MatCode
        End Try
    End Function

    ''' <summary>
    ''' BELDENO uses the single characters '[' and ']', sent without CR. Other controllers get M31
    ''' only with barrier handling on, while M32 is always sent.
    ''' </summary>
    Public Shared Sub PausaBarriereON()
        If Machine.PLCBy = PLCBYCODE.BELDENO Then
            OutCommand("[")
        Else
            If GestioneBarriere Then
                OutCommand("M31")
            End If
        End If
    End Sub
    Public Shared Sub PausaBarriereOFF()
        If Machine.PLCBy = PLCBYCODE.BELDENO Then
            OutCommand("]")
        Else
            OutCommand("M32")
        End If
    End Sub
    ''' <summary>
    ''' An existing saved multiple-passepartout file for the station marks the job as multiple.
    ''' </summary>
    Public Shared Function isMultipla(ByVal Stazione As EnumClass.Stazioni) As Boolean
        If Stazione = EnumClass.Stazioni.Right Then
            isMultipla = File.Exists(PathSettings & "\ActualWPassR.vds")
        Else
            isMultipla = File.Exists(PathSettings & "\ActualWPassL.vds")
        End If
    End Function
    ''' <summary>
    ''' Nesting means more than one passepartout on the station, with no such saved file.
    ''' </summary>
    Public Shared Function isNesting(ByVal Stazione As EnumClass.Stazioni) As Boolean
        If Stazione = EnumClass.Stazioni.Right Then
            If ListaPassRight.Count > 1 And File.Exists(PathSettings & "\ActualWPassR.vds") = False Then Return True
        Else
            If ListaPassLeft.Count > 1 And File.Exists(PathSettings & "\ActualWPassL.vds") = False Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Both layer bounds fall back to 1 when no layer is selected.
    ''' </summary>
    Public Shared Function MaxCuttingLayer() As Integer
        If ListaLayerDaLavorare.Count = 0 Then
            Return 1
        Else
            Return ListaLayerDaLavorare.Max
        End If
    End Function
    Public Shared Function MinCuttingLayer() As Integer
        If ListaLayerDaLavorare.Count = 0 Then
            Return 1
        Else
            Return ListaLayerDaLavorare.Min
        End If
    End Function
    ''' <summary>
    ''' Returns -1 when the list is empty.
    ''' </summary>
    Public Shared Function MaxNesting() As Integer
        Dim Temp As Integer = -1
        For Each p As WPassepartout In ListaPassDaLavorare
            If p.CodNesting > Temp Then
                Temp = p.CodNesting
            End If
        Next
        Return Temp
    End Function
    Public Shared Function MaxNestingStazione(ByVal stazione As EnumClass.Stazioni) As Integer
        If stazione = EnumClass.Stazioni.Left Then
            Dim Temp As Integer = -1
            For Each p As WPassepartout In ListaPassLeft
                If p.CodNesting > Temp Then
                    Temp = p.CodNesting
                End If
            Next
            Return Temp
        ElseIf stazione = EnumClass.Stazioni.Right Then
            Dim Temp As Integer = -1
            For Each p As WPassepartout In ListaPassRight
                If p.CodNesting > Temp Then
                    Temp = p.CodNesting
                End If
            Next
            Return Temp
        End If
    End Function
    ''' <summary>
    ''' True only when the tool is configured on head 2 and the machine has two heads. Any exception
    ''' during the lookup gives False.
    ''' </summary>
    Public Shared Function UsoTesta2(ByVal tc As String, Optional hconf As HeadsConfig = Nothing) As Boolean
        Dim risultato As Boolean
        Try
            If hconf Is Nothing Then hconf = LastHeadsConfig.clone
            If hconf.ConfigurazioneTool(tc).HeadNumber = 2 And Machine.HeadsNumber = 2 Then
                risultato = True
            Else
                risultato = False
            End If
        Catch ex As Exception
            risultato = False
        End Try
        Return risultato
    End Function

    ''' <summary>
    ''' Scans both stations and returns True at the first aperture whose tool needs vacuum; tools
    ''' are matched on their base code.
    ''' </summary>
    Public Shared Function VacuumRichiesto() As Boolean
        For Each P As WPassepartout In ListaPassLeft
            For Each ps As PassElement In P.PassElements
                For Each AP As Apertura In ps.Apertures
                    If GetToolByCode(AP.UtensileCode).VacuumNeeded Then Return True
                Next
            Next
        Next
        For Each P As WPassepartout In ListaPassRight
            For Each ps As PassElement In P.PassElements
                For Each AP As Apertura In ps.Apertures
                    If GetToolByCode(AP.UtensileCode).VacuumNeeded Then Return True
                Next
            Next
        Next
        Return False
    End Function
    ''' <summary>
    ''' Same scan as VacuumRichiesto, checking AspiratorNeeded.
    ''' </summary>
    Public Shared Function AspiratoreRichiesto() As Boolean
        For Each P As WPassepartout In ListaPassLeft
            For Each ps As PassElement In P.PassElements
                For Each AP As Apertura In ps.Apertures
                    If GetToolByCode(AP.UtensileCode).AspiratorNeeded Then Return True
                Next
            Next
        Next
        For Each P As WPassepartout In ListaPassRight
            For Each ps As PassElement In P.PassElements
                For Each AP As Apertura In ps.Apertures
                    If GetToolByCode(AP.UtensileCode).AspiratorNeeded Then Return True
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sets Machine.Pause when the barrier signal reports, raising EnableStart and the barrier
    ''' status once per pause. It is skipped while already paused (unless TastieraABordo) or when
    ''' disconnected. BELDENO asks with '^': a reply containing 'ON' pauses, and also raises
    ''' MessaggioAttesaVuoto when it contains 'ONV'. Any other BELDENO reply clears the pause. Other
    ''' controllers need GestioneBarriere, test input bit 31 (mask 2147483648) and never clear the
    ''' pause here.
    ''' </summary>
    Public Shared Sub VerificaPausaDaBarriere()
        Dim RetS As String
        Dim Answer As New System.Text.StringBuilder(200)
        If Machine.Pause = True And Not Machine.TastieraABordo Then Exit Sub
        If Not Machine.Connected Then Exit Sub
        If LavorazioneShared.Machine.PLCBy = PLCBYCODE.BELDENO Then
            CallTxCnc("^", Answer)
            RetS = Answer.ToString.ToUpper
            If RetS.Contains("ON") Or RetS.Contains("ONV") Then
                If Machine.Pause = False Then
                    If RetS.Contains("ONV") Then
                        RaiseEvent MessaggioAttesaVuoto(New Lavorazione)
                    End If
                    Threading.Thread.Sleep(100)
                    Machine.Pause = True
                    RaiseEvent EnableStart(New Lavorazione, True)
                    StatoMacchina(EnumClass.MachineStatus.barriere)
                End If
            Else
                Machine.Pause = False
            End If
            Exit Sub
        End If
        If Not GestioneBarriere Then Exit Sub
        If Ingresso(2147483648L) = True AndAlso Machine.Pause = False Then
            Machine.Pause = True
            RaiseEvent EnableStart(New Lavorazione, True)
            StatoMacchina(EnumClass.MachineStatus.barriere)
        End If
    End Sub

    ''' <summary>
    ''' l is the 1-based layer number. Without a station the active one is used, and any station
    ''' other than Right reads the left list.
    ''' </summary>
    Public Shared Function LayerFaceDown(ByVal l As Integer, Optional ByVal stazione As EnumClass.Stazioni = StazioneInesistente) As Boolean
        If stazione = StazioneInesistente Then
            If StazioneAttiva = EnumClass.Stazioni.Right Then
                Return _LayerFaceDownDX(l - 1)
            Else
                Return _LayerFaceDownSX(l - 1)
            End If
        Else
            If stazione = EnumClass.Stazioni.Right Then
                Return _LayerFaceDownDX(l - 1)
            Else
                Return _LayerFaceDownSX(l - 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' l is 1-based, and any active station other than Right reads the left list.
    ''' </summary>
    Public Shared Function MatCode(ByVal l As Integer) As String
        If StazioneAttiva = EnumClass.Stazioni.Right Then
            Return _MatCodeDX(l - 1)
        Else
            Return _MatCodeSX(l - 1)
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the layer list from the station's flags. Walking from the last flag down and then
    ''' reversing gives ascending numbers, so flags True, False, True give [1, 3]. The left station
    ''' wins when either the active station or Staz is Left; with neither set to a side, the list
    ''' stays empty.
    ''' </summary>
    Public Shared Sub RiempiListaLayerDaLavorare(Optional ByVal Staz As EnumClass.Stazioni = StazioneInesistente)
        ListaLayerDaLavorare.Clear()
        If StazioneAttiva = EnumClass.Stazioni.Left Or Staz = EnumClass.Stazioni.Left Then
            For K As Integer = _LayerDaLavorareSX.Count - 1 To 0 Step -1
                If _LayerDaLavorareSX(K) = True Then
                    ListaLayerDaLavorare.Add(K + 1)
                End If
            Next
        ElseIf StazioneAttiva = EnumClass.Stazioni.Right Or Staz = EnumClass.Stazioni.Right Then
            For K As Integer = _LayerDaLavorareDX.Count - 1 To 0 Step -1
                If _LayerDaLavorareDX(K) = True Then
                    ListaLayerDaLavorare.Add(K + 1)
                End If
            Next
        End If
        ListaLayerDaLavorare.Reverse()
    End Sub

    ''' <summary>
    ''' Returns '' for Nothing or for an unknown tool; any accessory suffix is ignored.
    ''' </summary>
    Public Shared Function GetToolIconName(ByVal ToolCode As String) As String
        If ToolCode Is Nothing Then Return ""
        ToolCode = ToolCode.Split(CChar("-"))(0)
        For Each T As Tools In ListaTools
            If T.ToolCode = ToolCode Then
                Return T.Icon
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' The accessory code is the text after the first '-'. It is searched in the accessory file,
    ''' reloaded on every call for the tool's base code. The result is Nothing when the code has no
    ''' '-' or no accessory matches.
    ''' </summary>
    Public Shared Function GetAccessoryByToolCode(ByVal ToolCode As String) As ToolAccessories
        If Not ToolCode.Contains("-") Then
            Return Nothing
        End If
        Dim AccCode As String = ToolCode.Substring(ToolCode.IndexOf("-") + 1)
        Dim AList As List(Of ToolAccessories) = ToolAccessories.LoadFromFile(PathSettings & "\settings\toolaccessories.xml", ToolCodeBase(ToolCode))
        Return AList.Find(Function(p) p.Code = AccCode)
    End Function

    ''' <summary>
    ''' Lets loops in this shared class pump UI messages through whichever handler is attached to
    ''' DoDoEvents; with no handler, RaiseEvent does nothing.
    ''' </summary>
    Public Shared Sub CallDoEvents()
        RaiseEvent DoDoEvents()
    End Sub
    Public Shared Sub CallPipeMessage(ByVal Message As String)
        RaiseEvent PipeMessage(Message)
    End Sub

    Public Shared Sub CallEccezioneCNC(ByVal myex As CNCException)
        RaiseEvent EccezioneCNC(myex)
    End Sub

    ''' <summary>
    ''' Stores a material code on the same line MatCodePredefinito reads: index L - 1 on the left, L
    ''' + 11 on the right. The file must already exist with enough lines, otherwise the call throws.
    ''' </summary>
    Public Shared Sub AggiornaRecentMats(ByVal MatCode As String, ByVal Staz As EnumClass.Stazioni, ByVal L As Integer)
        Dim Somma As Integer
        If Staz = EnumClass.Stazioni.Right Then Somma = 12
        Dim TX() As String = IO.File.ReadAllLines(PathSettings & "\RecentMats.dat")
        TX(Somma + L - 1) = MatCode
        IO.File.WriteAllLines(PathSettings & "\RecentMats.dat", TX)
    End Sub

    ''' <summary>
    ''' Appends the material's bit code as an accessory to each aperture that has none, so 'T1'
    ''' becomes 'T1-B3'. The material is the one of the aperture's layer on the active station,
    ''' through MatCode. Errors on the left station propagate, while on the right station they
    ''' silently end that pass.
    ''' </summary>
    Public Shared Sub SetAccessories()
        For Each p As WPassepartout In ListaPassLeft
            For Each ps As PassElement In p.PassElements
                For Each Ap As Apertura In ps.Apertures
                    If Not Ap.UtensileCode.Contains("-") Then
                        Dim Accessory As String = CodLamaCartone(MatCode(Ap.Layer), ToolCodeBase(Ap.UtensileCode))
                        If Accessory <> "" Then
                            Ap.UtensileCode &= "-" & Accessory
                        End If
                    End If
                Next
            Next
        Next
        Try
            For Each p As WPassepartout In ListaPassRight
                For Each ps As PassElement In p.PassElements
                    For Each Ap As Apertura In ps.Apertures
                        If Not Ap.UtensileCode.Contains("-") Then
                            Dim Accessory As String = CodLamaCartone(MatCode(Ap.Layer), ToolCodeBase(Ap.UtensileCode))
                            If Accessory <> "" Then
                                Ap.UtensileCode &= "-" & Accessory
                            End If
                        End If
                    Next
                Next
            Next
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Gives each aperture without an accessory the full tool code of the preset head that holds
    ''' its base tool. It marks the aperture so RemoveFixedToolAccessory can undo the change. On the
    ''' right station, apertures already marked are refreshed as well.
    ''' </summary>
    Public Shared Sub SetFixedToolAccessory()
        For Each p As WPassepartout In ListaPassLeft
            For Each ps As PassElement In p.PassElements
                For Each Ap As Apertura In ps.Apertures
                    If Not Ap.UtensileCode.Contains("-") Then
                        Dim HC As HeadConfig = MachinePreset.ConfigurazioneTool(ToolCodeBase(Ap.UtensileCode))
                        If HC IsNot Nothing Then
                            Ap.UtensileCode = HC.FullToolCode
                            Ap.OriginalWhitoutAccessoy = True
                        End If
                    End If
                Next
            Next
        Next
        For Each p As WPassepartout In ListaPassRight
            For Each ps As PassElement In p.PassElements
                For Each Ap As Apertura In ps.Apertures
                    If Not Ap.UtensileCode.Contains("-") Or Ap.OriginalWhitoutAccessoy = True Then
                        Dim HC As HeadConfig = MachinePreset.ConfigurazioneTool(ToolCodeBase(Ap.UtensileCode))
                        If HC IsNot Nothing Then
                            Ap.UtensileCode = HC.FullToolCode
                            Ap.OriginalWhitoutAccessoy = True
                        End If
                    End If
                Next
            Next
        Next
    End Sub
    Public Shared Sub RemoveFixedToolAccessory()
        'Rimuove Accessori Auto per Passaggi originariamente senza utensile e solo utensile fisso
        For Each p As WPassepartout In ListaPassLeft
            For Each ps As PassElement In p.PassElements
                For Each Ap As Apertura In ps.Apertures
                    If Ap.OriginalWhitoutAccessoy Then
                        Ap.UtensileCode = ToolCodeBase(Ap.UtensileCode)
                        Ap.OriginalWhitoutAccessoy = False
                    End If
                Next
            Next
        Next
        For Each p As WPassepartout In ListaPassRight
            For Each ps As PassElement In p.PassElements
                For Each Ap As Apertura In ps.Apertures
                    If Ap.OriginalWhitoutAccessoy Then
                        Ap.UtensileCode = ToolCodeBase(Ap.UtensileCode)
                        Ap.OriginalWhitoutAccessoy = False
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' An empty accessory becomes '-----'. The result is the first correction matching material,
    ''' tool, cut type and side, with either that bit code or the '-----' wildcard, so list order
    ''' decides between an exact and a wildcard entry. With no match, a new default MatDBCorrections
    ''' is returned instead of Nothing.
    ''' </summary>
    Public Shared Function MDBCFinder(ByVal Matcode As String, ByVal ToolCode As String, ByVal cutType As EnumClass.TypeOfCut, ByVal Side As String, ByVal AccessoryCode As String) As MatDBCorrections
        If AccessoryCode = "" Then AccessoryCode = "-----"
        Dim matDBC As MatDBCorrections = MatDBCorrectionsList.Find(Function(p) p.MatCode = Matcode And p.ToolCode = ToolCode And p.CutTypeCode = cutType And p.CutSide = Side And (p.BitCode = AccessoryCode Or p.BitCode = "-----"))
        If matDBC Is Nothing Then Return New MatDBCorrections() Else Return matDBC
    End Function

    ''' <summary>
    ''' Collects controller logs and settings into a timestamped folder under LOG. Automatic runs
    ''' delete the oldest zip in LOG_A (by creation time) when fifteen or more exist. They then zip
    ''' the folder as '&lt;Matricola&gt;_A_&lt;timestamp&gt;.ZIP' and delete it. Manual runs open
    ''' the LOG folder in the shell instead.
    ''' </summary>
    Public Shared Sub SaveLog(ByVal Auto As Boolean)
        Dim PathLog As String = ""

        If Auto = False Then
            If Not Directory.Exists(PathSettings & "\LOG") Then Directory.CreateDirectory(PathSettings & "\LOG")
        Else
            If Not Directory.Exists(PathSettings & "\LOG_A") Then Directory.CreateDirectory(PathSettings & "\LOG_A")
            Dim di1 As New DirectoryInfo(PathSettings & "\LOG_A")
            If di1.GetFiles("*_A_*.ZIP").Count >= 15 Then
                Dim OldestFile As FileInfo = di1.GetFiles("*_A_*.ZIP").OrderBy(Function(f) f.CreationTime).FirstOrDefault()
                If Not OldestFile Is Nothing Then
                    OldestFile.Delete()
                End If
            End If
        End If

        If LavorazioneShared.Machine.PLCBy = PLCBYCODE.BELDENO Then
            Dim Reply As New System.Text.StringBuilder(200)
            ' BELDENO first gets Chr(24), with its reply ignored. Its folder is built only when
            ' inReport exists. The timestamp joins day, month, year, hour, minute and second
            ' without padding.
            CallTxCnc(Chr(24), Reply)
            If Directory.Exists(PathSettings & "\inReport") Then
                PathLog = PathSettings & "\LOG\" & "inReport-" & Now.Day & "-" & Now.Month & "-" & Now.Year & "-" & Now.Hour & "-" & Now.Minute & "-" & Now.Second
                Try
                    Utility.DirectoryCopy(PathSettings & "\inReport", PathLog, True)
                Catch ex As Exception

                End Try
                If File.Exists(PathSettings & "\TEMP.ISO") Then
                    File.Copy(PathSettings & "\TEMP.ISO", PathLog & "\TEMP.ISO", True)
                End If
                If File.Exists(PathSettings & "\HPGL.TXT") Then
                    File.Copy(PathSettings & "\HPGL.TXT", PathLog & "\HPGL.TXT", True)
                End If
                If File.Exists(PathSettings & "\VDriver_Debug.txt") Then
                    File.Copy(PathSettings & "\VDriver_Debug.txt", PathLog & "\VDriver_Debug.txt", True)
                End If
                Try
                    Utility.DirectoryCopy(PathSettings & "\Settings", PathLog & "\Settings", True)
                Catch ex As Exception

                End Try
            End If
        Else
            PathLog = PathSettings & "\LOG\" & "SEHLOG-" & Now.Day & "-" & Now.Month & "-" & Now.Year & "-" & Now.Hour & "-" & Now.Minute & "-" & Now.Second
            If Not Directory.Exists(PathLog) Then Directory.CreateDirectory(PathLog)
            If File.Exists(PathSettings & "\COMCNC_T.LOG") Then File.Copy(PathSettings & "\COMCNC_T.LOG", PathLog & "\COMCNC_T.LOG", True)
            ' The port number is taken from text such as 'COM 3', which gives TXRX2.LOG.
            If File.Exists(PathSettings & "\TXRX" & CInt(VSettings.SerialComPort.Replace("COM ", "")) - 1 & ".LOG") Then
                File.Copy(PathSettings & "\TXRX" & CInt(VSettings.SerialComPort.Replace("COM ", "")) - 1 & ".LOG", PathLog & "\TXRX" & CInt(VSettings.SerialComPort.Replace("COM ", "")) - 1 & ".LOG", True)
            End If
            Try
                Utility.DirectoryCopy(PathSettings & "\Settings", PathLog & "\Settings", True)
            Catch ex As Exception

            End Try
        End If
        If Auto Then
            Dim exportedZip As String
            If Machine.PLCBy = PLCBYCODE.BELDENO Then
                ' Replacing the folder prefix turns LOG\inReport-<timestamp> into
                ' LOG_A\<Matricola>_A_<timestamp>.ZIP; the SEH branch does the same with SEHLOG-.
                exportedZip = PathLog.Replace("\LOG\" & "inReport-", "\LOG_A\" & Machine.Matricola.ToString & "_A_") & ".ZIP"
            Else
                exportedZip = PathLog.Replace("\LOG\" & "SEHLOG-", "\LOG_A\" & Machine.Matricola.ToString & "_A_") & ".ZIP"
            End If
            Utility.ZipCartella(PathLog, exportedZip)
            Directory.Delete(PathLog, True)
        Else
            Process.Start(PathSettings & "\LOG")
        End If
    End Sub

End Class
