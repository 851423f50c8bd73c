' Turns closed outlines and per-material settings into machine commands and coordinates the run of
' a cutting job with the PLC. Before a job, VerificaPreliminareLavorazione checks each station's
' configurations. Each layer is bracketed by InizioLavorazioneLayer and FineLavorazioneLayer, and
' the latter may add external cuts. In file mode a layer's start queues a MessaggioLavorazione in
' lstMessaggi and sends its index with "MSC". AvanzamentoLavoro later polls the PLC, reads that
' index back from "M<id>" replies and pauses or resumes on it. The material and tool lookups read
' the shared lists listaMats, listaMatsDet and ListaToolsCorrections.
Imports System.Windows
Imports System.Windows.Media
Imports VStudioClass
Imports VStudioClass.EnumClass

Imports System.Threading
Imports VStudioClass.SharedLingua



Partial Public Class Lavorazione


    ''' <summary>
    ''' Raised by VerificaPreliminareLavorazione after the clamp wait, when a job is running.
    ''' </summary>
    Public Shared Event SelectTabItemMessLav As SelectTabItemMessLavEventHandler
    ''' <summary>
    ''' Returns the index of the first segment whose end point is a real corner, judged by the
    ''' direction change between its incoming and outgoing segments. It returns -1 both for an open
    ''' figure or one with fewer than two segments and for a real corner at StartPoint, so callers
    ''' cannot tell these apart. Every segment must be a LineSegment or the casts throw.
    ''' </summary>
    Public Function PrimoAngolo(ByVal pf As PathFigure) As Long
        ' -100 means no corner was seen. A corner that has an edge of 0.2 or less is kept here
        ' only as a fallback, while the search goes on for one with two longer edges.
        Dim DirAng As Double, DirAngPrec As Double, AngoloTrovato As Long = -100
        If FiguraNonChiusa(pf) Or pf.Segments.Count < 2 Then Return -1
        DirAng = Direzione(pf.StartPoint, DirectCast(pf.Segments.Item(0), LineSegment).Point)
        DirAngPrec = Direzione(DirectCast(pf.Segments.Item(pf.Segments.Count - 2), LineSegment).Point, DirectCast(pf.Segments.Item(pf.Segments.Count - 1), LineSegment).Point)
        ' Tests the corner at StartPoint, from the closing segment into the first. Differences
        ' above 360 - ANG_CONT_TRATTO count as straight so that headings near 0 and near 360
        ' match: 359 against 1 gives 358.
        If Not (Math.Abs(DirAng - DirAngPrec) <= ANG_CONT_TRATTO Or Math.Abs(DirAng - DirAngPrec) > 360 - ANG_CONT_TRATTO) Then
            If Utility.Distanza(pf.StartPoint, DirectCast(pf.Segments.Item(0), LineSegment).Point) > 0.2 And Utility.Distanza(DirectCast(pf.Segments.Item(pf.Segments.Count - 2), LineSegment).Point, DirectCast(pf.Segments.Item(pf.Segments.Count - 1), LineSegment).Point) > 0.2 Then
                Return -1
            Else
                AngoloTrovato = -1
            End If
        End If
        ' For each imp, the corner sits at Segments(imp).Point, between the segment ending there
        ' and the one leading to Segments(imp + 1).
        For imp As Integer = 0 To pf.Segments.Count - 2
            DirAng = Direzione(DirectCast(pf.Segments.Item(imp), LineSegment).Point, DirectCast(pf.Segments.Item(imp + 1), LineSegment).Point)
            Dim DistPrec As Double
            If imp = 0 Then
                DirAngPrec = Direzione(pf.StartPoint, DirectCast(pf.Segments.Item(0), LineSegment).Point)
                DistPrec = Utility.Distanza(pf.StartPoint, DirectCast(pf.Segments.Item(0), LineSegment).Point)
            Else
                DirAngPrec = Direzione(DirectCast(pf.Segments.Item(imp - 1), LineSegment).Point, DirectCast(pf.Segments.Item(imp), LineSegment).Point)
                DistPrec = Utility.Distanza(DirectCast(pf.Segments.Item(imp - 1), LineSegment).Point, DirectCast(pf.Segments.Item(imp), LineSegment).Point)
            End If

            If Not (Math.Abs(DirAng - DirAngPrec) <= ANG_CONT_TRATTO Or Math.Abs(DirAng - DirAngPrec) > 360 - ANG_CONT_TRATTO) Then
                If Utility.Distanza(DirectCast(pf.Segments.Item(imp), LineSegment).Point, DirectCast(pf.Segments.Item(imp + 1), LineSegment).Point) > 0.2 And DistPrec > 0.2 Then
                    Return imp
                Else
                    ' Later short-edged corners overwrite earlier ones, so the fallback returned
                    ' is the last one found.
                    AngoloTrovato = imp
                End If
            End If
        Next imp
        Return AngoloTrovato
    End Function
#Region "Correzioni Utensile"
    ''' <summary>
    ''' Moves StartPoint by Correzione along the segment's own heading, so a positive value moves it
    ''' toward EndPoint. DY takes the negated sine, so its sign is opposite to the sine of the
    ''' heading.
    ''' </summary>
    Private Sub CorreggiPartenza(ByRef s As LineGeometry, ByVal Correzione As Double)
        Dim Angolo As Double = Direzione(s.StartPoint, s.EndPoint)
        Dim DX As Double = Correzione * Math.Cos((Angolo * Math.PI / 180))
        Dim DY As Double = -Correzione * Math.Sin((Angolo * Math.PI / 180))
        Select Case Angolo
            ' At exact axis headings only one coordinate is shifted, so rounding in cos or sin,
            ' such as cos 90° not being exactly zero, cannot nudge the other coordinate.
            Case 0
                s.StartPoint = New Point(s.StartPoint.X + DX, s.StartPoint.Y)
            Case 90
                s.StartPoint = New Point(s.StartPoint.X, s.StartPoint.Y + DY)
            Case 180
                s.StartPoint = New Point(s.StartPoint.X + DX, s.StartPoint.Y)
            Case 270
                s.StartPoint = New Point(s.StartPoint.X, s.StartPoint.Y + DY)
            Case Is > 0 And Angolo < 90
                s.StartPoint = New Point(s.StartPoint.X + DX, s.StartPoint.Y + DY)
            Case Is > 90 And Angolo < 180
                s.StartPoint = New Point(s.StartPoint.X + DX, s.StartPoint.Y + DY)
            Case Is > 180 And Angolo < 270
                s.StartPoint = New Point(s.StartPoint.X + DX, s.StartPoint.Y + DY)
            Case Is > 270
                s.StartPoint = New Point(s.StartPoint.X + DX, s.StartPoint.Y + DY)
        End Select
    End Sub
    ''' <summary>
    ''' Same shift as CorreggiPartenza, applied to EndPoint. A positive Correzione pushes the end
    ''' further along the heading and lengthens the segment.
    ''' </summary>
    Private Sub CorreggiArrivo(ByRef s As LineGeometry, ByVal Correzione As Double)
        Dim Angolo As Double = Direzione(s.StartPoint, s.EndPoint)
        Dim DX As Double = Correzione * Math.Cos((Angolo * Math.PI / 180))
        Dim DY As Double = -Correzione * Math.Sin((Angolo * Math.PI / 180))
        Select Case Angolo
            Case 0
                s.EndPoint = New Point(s.EndPoint.X + DX, s.EndPoint.Y)
            Case 90
                s.EndPoint = New Point(s.EndPoint.X, s.EndPoint.Y + DY)
            Case 180
                s.EndPoint = New Point(s.EndPoint.X + DX, s.EndPoint.Y)
            Case 270
                s.EndPoint = New Point(s.EndPoint.X, s.EndPoint.Y + DY)
            Case Is > 0 And Angolo < 90
                s.EndPoint = New Point(s.EndPoint.X + DX, s.EndPoint.Y + DY)
            Case Is > 90 And Angolo < 180
                s.EndPoint = New Point(s.EndPoint.X + DX, s.EndPoint.Y + DY)
            Case Is > 180 And Angolo < 270
                s.EndPoint = New Point(s.EndPoint.X + DX, s.EndPoint.Y + DY)
            Case Is > 270
                s.EndPoint = New Point(s.EndPoint.X + DX, s.EndPoint.Y + DY)
        End Select
    End Sub
#End Region
#Region "Lavorazione"

    ''' <summary>
    ''' Format returns a string that is converted back to Double, which rounds to three decimals.
    ''' Double.ToString then drops trailing zeros, so X 12.3456 and Y 5 are sent as "G1 X12.346 Y5".
    ''' </summary>
    Public Sub G1(ByVal X As Double, ByVal Y As Double)
        X = Format(X, "0.000")
        Y = Format(Y, "0.000")
        OutCommand("G1 X" & X.ToString & " Y" & Y.ToString, False)
    End Sub

    Public Sub G1X(ByVal X As Double)
        X = Format(X, "0.000")
        OutCommand("G1 X" & X.ToString, False)
    End Sub

    Public Sub G1Y(ByVal Y As Double)
        Y = Format(Y, "0.000")
        OutCommand("G1 Y" & Y.ToString, False)
    End Sub
    ''' <summary>
    ''' Used only when the machine is driven by PLCBYCODE.HMACHINE. Otherwise, or when paused or
    ''' disconnected, it returns at once.
    ''' </summary>
    Public Sub AvanzamentoLavoro()
        If Machine.Pause OrElse Not Machine.Connected Then Exit Sub
        If Machine.PLCBy = PLCBYCODE.HMACHINE Then

            ' This polls the PLC every 100 ms. The loop ends when a message of type 6
            ' arrives or the machine disconnects; a stop ends it through OutCommand's exception.
            Do
                CallDoEvents()
                If Not Machine.Connected Then Exit Do
                OutCommand("~", False)

                ' The reply carries the index that InizioLavorazioneLayer sent with "MSC". For
                ' "M<3>", Left keeps "M<3" and Replace leaves "3", which selects lstMessaggi(3).
                If PlcResponse.ToString.ToUpper.Contains("M<") Then
                    Dim Id As Integer = Left(PlcResponse.ToString.ToUpper, PlcResponse.ToString.ToUpper.LastIndexOf(">")).Replace("M<", "")
                    Dim m As MessaggioLavorazione = lstMessaggi.Item(Id)
                    ' Type 6 ends the loop before any display event, so that message is never
                    ' shown through VisualizzaMessaggioLavorazione.
                    If m.Type = 6 Then
                        MsgMonitor(MLingua(81, "lavorazione completata"), False)
                        Exit Do
                    End If
                    RaiseEvent VisualizzaMessaggioLavorazione(Me, m)
                    If m.Pausa Then
                        Torretta(11, True)
                        If m.SendMsgMonitor Then
                            MsgMonitor(MLingua(80, "necessario intervento operatore"), False)
                        End If
                        ' Types 3 and 4 handle the Start press themselves, so the generic wait is
                        ' skipped for them.
                        If (m.Type <> 3 And m.Type <> 4) Then
                            AttendiPressioneStart(StazioneAttiva)
                        End If
                        Select Case m.Type
                            'M.Type=7 per Bordatura
                            Case 2 'CambioToolcmdStart
                                RaiseEvent EnableObj(Me, "cmdToLeft,cmdToRight", False)
                                If Not _Clamped Then
                                    If StazioneAttiva = Stazioni.STAZIONE_SX Then
                                        Bloccaggio(Bloccaggi.VISPA_POSTERIORE, Stazioni.STAZIONE_SX, False)
                                    Else
                                        Bloccaggio(Bloccaggi.VISPA_POSTERIORE, Stazioni.STAZIONE_DX, False)
                                    End If
                                End If
                                ' Waits until vacuum is confirmed. While Start is not enabled it
                                ' sends Chr(2), sets Pause and enables Start, so the operator can
                                ' act before the next wait.
                                While Not VacuumOK() 'In attesa dello start
                                    If Not _cmdStartEnabled Then
                                        OutCommand(Chr(2), False)
                                        Machine.Pause = True
                                        RaiseEvent EnableStart(Me, True)
                                    End If
                                    AttendiPressioneStart(StazioneAttiva)
                                End While
                                If Not Stopped Then RaiseEvent MessVarie(Me, MLingua(LIMITE_VELOCITA_LINEARE, "Cutting..."))

                            Case 7
                                While Not VacuumOK()
                                    AttendiPressioneStart(StazioneAttiva)
                                End While
                                If Not Stopped Then RaiseEvent MessVarie(Me, MLingua(LIMITE_VELOCITA_LINEARE, "Cutting..."))

                            Case 3, 4 'Tasto Start premuto
                                RaiseEvent SetObjVisibility(Me, "lstvMess", Visibility.Hidden)
                                RaiseEvent SetObjVisibility(Me, "grdAlertProf", Visibility.Collapsed)
                                If Not Machine.TastieraABordo Then RaiseEvent SetObjVisibility(Me, "cmdStop,cmdStopFP", Visibility.Visible)
                                RaiseEvent EnableStop(Me, True)
                                RaiseEvent SetObjVisibility(Me, "lblMessVarie", Visibility.Visible)
                                If Not Stopped Then RaiseEvent MessVarie(Me, MLingua(LIMITE_VELOCITA_LINEARE, "Cutting..."))
                        End Select
                        ' Sent only after a pausing message has been fully handled, including any
                        ' vacuum wait.
                        OutCommand(Chr(3), False)
                    End If
                End If
                ' A "PFP" reply sets the missing-photocell status and pauses the machine, and
                ' Start is enabled so the operator can resume.
                If PlcResponse.ToString.ToUpper.Contains("PFP") Then 'Manca il PFP
                    StatoMacchina(MachineStatus.MANCA_FOTOCELLULA)
                    Machine.Pause = True
                    RaiseEvent EnableStart(Me, True)
                End If
                VerificaPausaDaBarriere()
                Thread.Sleep(100)
            Loop

        End If

    End Sub
    ''' <summary>
    ''' Always returns True.
    ''' </summary>
    Public Function GestitaDiscesaLenta() As Boolean
        GestitaDiscesaLenta = True
    End Function
#End Region

    ''' <summary>
    ''' WorkingConfigurations is one shared list and is reloaded for each station before its check,
    ''' so the checks must run in this order. Afterwards it holds the DX set whenever the second
    ''' station was checked.
    ''' </summary>
    Public Sub VerificaPreliminareLavorazione()
        WorkingConfigurations.Clear()
        WorkingConfigurations.AddRange(WorkingConfigurationsSX)
        ControlloLavorazione20(Stazioni.STAZIONE_SX)

        If Machine.Stations = 2 Or VSettings.Virtual2Stations Then
            WorkingConfigurations.Clear()
            WorkingConfigurations.AddRange(WorkingConfigurationsDX)
            ControlloLavorazione20(Stazioni.STAZIONE_DX)
        End If


        If BloccaggiDaAbbassare Then
            RaiseEvent MessaggioBloccaggi(Me)
            ' Busy-waits with DoEvents until BloccaggiDaAbbassare is cleared elsewhere, most
            ' likely by the UI that handles MessaggioBloccaggi, so the thread stays here until
            ' then.
            While BloccaggiDaAbbassare
                CallDoEvents()
            End While

            If LavorazioneON Then
                RaiseEvent SelectTabItemMessLav(Me)
                CallDoEvents()
            End If
        End If


        ' Leaves no station selected once the checks are done.
        StazioneAttiva = StazioneInesistente
    End Sub
    Private Sub InizioLavorazioneLayer(ByVal l As Integer)
        ' In file mode the UI state is not applied now but queued as a type 1 message. The PLC
        ' later echoes its index, and AvanzamentoLavoro shows it at the right point in the run.
        If WriteFileIso Then
            Dim m As New MessaggioLavorazione
            m.Type = 1
            If ReverseCut(l) Then
                m.lblRev1_V = Visibility.Visible
                m.lblRev2_V = Visibility.Visible
            Else
                m.lblRev1_V = Visibility.Hidden
                m.lblRev2_V = Visibility.Hidden
            End If

            m.lblPressione_C = PressioneCartone(MatCode(l)) & " mPa"
            lstMessaggi.Add(m)
            OutCommand("MSC " & lstMessaggi.Count - 1, False) 'Comando che trasporta sulla seriale l'ID dell'istruzione da visualizzare
        Else

            ' In direct mode it waits for earlier instructions to finish before the labels change,
            ' so the display matches the layer actually being cut.
            AttendiFineIstruzioni()
            If ReverseCut(l) Then
                RaiseEvent SetObjVisibility(Me, "lblRev1", Visibility.Visible)
                RaiseEvent SetObjVisibility(Me, "lblRev2", Visibility.Visible)
            Else
                RaiseEvent SetObjVisibility(Me, "lblRev1", Visibility.Hidden)
                RaiseEvent SetObjVisibility(Me, "lblRev2", Visibility.Hidden)
            End If
            RaiseEvent Pressione(Me, PressioneCartone(MatCode(l)) & " mPa")
        End If
        ' Start-of-layer handling is skipped for exactly one layer. With layers {3, 5, 8},
        ' bottom-up skips layer 3 and top-down skips layer 8.
        If (l <> ListaLayerDaLavorare(0) Or Not _BottomUp) And (l <> ListaLayerDaLavorare(ListaLayerDaLavorare.Count - 1) Or _BottomUp) Then
            GestioneMessaggiInizioLayer()
        End If
    End Sub
    Private Sub FineLavorazioneLayer(ByVal l As Integer)

        'Aggiunto Controllo esterne solo alla fine del controllo
        If TagliaEsterna(StazioneAttiva) And (Not Stacked() And Not VSettings.ExternalAutocicleAtEnd Or (l = ListaLayerDaLavorare(0) And Not _BottomUp Or l = ListaLayerDaLavorare(ListaLayerDaLavorare.Count - 1) And _BottomUp)) Then
            Dim PF As Integer
            ' Two passes are made when the material has a partial first pass and the job is
            ' unstacked. The default of 100 gives a single full-depth pass.
            If PercPrimoTaglio(MatCode(l)) <> 100 And Not Stacked() Then
                PF = 2
            Else
                PF = 1
            End If
            Dim PassaggiEsterne As Integer = 1
            ' Extra step passes from the correction table are used only for an unstacked
            ' single-pass cut.
            If Not Stacked() And PF = 1 Then
                Dim MDBC As MatDBCorrections = MDBCFinder(MatCode(l), ToolCodeBase(TestaPerEsterna(StazioneInesistente)), TypeOfCut.CD, IIf(LayerFaceDown(l, StazioneInesistente), "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(TestaPerEsterna(StazioneInesistente)))
                If MDBC.Steps > 1 Then
                    PassaggiEsterne = MDBC.Steps
                End If
            End If
            For p As Integer = 1 To PF
                ' Pass 1 always runs. Later passes run only if the tool asks for a blade
                ' adjustment message or does not ignore the head depth message.
                If GetToolByCode(TestaPerEsterna(StazioneInesistente)).BladeAdjustMessage Or Not GetToolByCode(TestaPerEsterna(StazioneInesistente)).IgnoreHeadDepthMessage Or p = 1 Then 'messaggio solo 1 volta
                    HFirstCut = 0

                    If p < PF Then
                        ' Every pass before the last leaves material uncut. With thickness 2.0 and
                        ' FirstPassPercent 60, HFirstCut is 2.0 - 1.2 = 0.8. On the last pass it
                        ' is 0, so that pass cuts to full depth.
                        HFirstCut = SpessoreCartone(MatCode(l)) - (SpessoreCartone(MatCode(l)) * PercPrimoTaglio(MatCode(l)) / 100)
                    End If
                    For jj As Integer = 1 To PassaggiEsterne
                        ' TagliaEsterni reads the current step from the shared StepToCut, so it is
                        ' set before each call.
                        StepToCut = jj
                        TagliaEsterni("I", False, Nothing)
                    Next

                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Blocks the calling thread for sec seconds, and the UI too if this is the UI thread. The
    ''' fractional millisecond value is converted to Integer for Thread.Sleep.
    ''' </summary>
    Private Sub _Delay(ByVal sec As Double)
        Thread.Sleep(sec * 1000)
    End Sub
    ''' <summary>
    ''' A layer is cut in reverse when it lies face down.
    ''' </summary>
    Public Function ReverseCut(ByVal l As Integer) As Boolean
        ReverseCut = LayerFaceDown(l, StazioneInesistente)
    End Function

    ''' <summary>
    ''' In server mode one MaterialThickness applies to every material. Otherwise the first
    ''' case-insensitive code match is used, and 0 is returned when none matches.
    ''' </summary>
    Public Function SpessoreCartone(ByVal Mc As String) As Double
        If ServerMode Then
            SpessoreCartone = MaterialThickness
        Else
            For Each m As Mat In listaMats
                If m.MatCode.ToUpper = Mc.ToUpper Then
                    SpessoreCartone = m.Thickness
                    Exit Function
                End If
            Next
            SpessoreCartone = 0
        End If
    End Function

    ''' <summary>
    ''' A stacked job needs the flag and more than one layer. A single layer never counts as
    ''' stacked.
    ''' </summary>
    Public Function Stacked() As Boolean
        Return _Stacked And ListaLayerDaLavorare.Count > 1
    End Function

    ''' <summary>
    ''' Defaults to 100 when the code is not found, which FineLavorazioneLayer treats as a single
    ''' full-depth pass.
    ''' </summary>
    Public Function PercPrimoTaglio(ByVal Mc As String) As Double
        For Each m As Mat In listaMats
            If m.MatCode.ToUpper = Mc.ToUpper Then
                PercPrimoTaglio = m.FirstPassPercent
                Exit Function
            End If
        Next
        Return 100
    End Function
    Public Function TempoLamaCartone(ByVal Mc As String) As Double
        For Each m As Mat In listaMats
            If m.MatCode.ToUpper = Mc.ToUpper Then
                TempoLamaCartone = m.BladeTimingDelay
                Exit Function
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The value is shown with " mPa" appended by InizioLavorazioneLayer. An unknown material gives
    ''' 0.
    ''' </summary>
    Public Function PressioneCartone(ByVal Mc As String) As Double
        For Each m As Mat In listaMats
            If m.MatCode.ToUpper = Mc.ToUpper Then
                PressioneCartone = m.HeadPressure
                Exit Function
            End If
        Next
        Return 0
    End Function
#Region "CARATTERISTICHE UTENSILI PER MATERIALE"
    ''' <summary>
    ''' Matches the material exactly, ignoring case, and matches the tool when its code is contained
    ''' in Ucode. The first row wins, so with tool codes "T1" and "T12" a row for "T1" also matches
    ''' Ucode "T12" if it comes first. Returns 0 when no row matches.
    ''' </summary>
    Public Function PosizionePomellone(ByVal Mc As String, ByVal Ucode As String) As Integer
        For Each m As CuttingParameter In listaMatsDet
            If m.MatCode.ToUpper = Mc.ToUpper And Ucode.ToUpper.Contains(m.ToolCode.ToUpper) Then
                PosizionePomellone = m.HeadKnobDepth
                Exit Function
            End If
        Next
        Return 0
    End Function

    Public Function OffsetPOMELLONE(ByVal Mc As String, ByVal Ucode As String) As Integer
        For Each m As CuttingParameter In listaMatsDet
            If m.MatCode.ToUpper = Mc.ToUpper And Ucode.ToUpper.Contains(m.ToolCode.ToUpper) Then
                OffsetPOMELLONE = m.HeadDepthOffset
                Exit Function
            End If
        Next
        Return 0
    End Function

    Public Function BladeOffset(ByVal Mc As String, ByVal Ucode As String) As Integer
        For Each m As CuttingParameter In listaMatsDet
            If m.MatCode.ToUpper = Mc.ToUpper And Ucode.ToUpper.Contains(m.ToolCode.ToUpper) Then
                BladeOffset = m.BladeDepthOffset
                Exit Function
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Adds the material and tool correction from MDBCFinder to the first matching tool correction
    ''' for this cut type and face side. For (0.1, 0.2) plus (0.05, -0.1) the result is (0.15, 0.1).
    ''' With no matching tool row, only the table value is used.
    ''' </summary>
    Public Function CorrezioneSize(ByVal Mc As String, ByVal Ucode As String, ByVal Reverse As Boolean, ByVal CutType As TypeOfCut) As Point
        Dim MDBC As MatDBCorrections = MDBCFinder(Mc, ToolCodeBase(Ucode), CutType, IIf(Reverse, "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(Ucode))
        CorrezioneSize = New Point(0, 0)
        CorrezioneSize = New Point(MDBC.InternalAdjustmentX, MDBC.InternalAdjustmentY)
        Dim CorrezioneLato As New Point(0, 0)
        For Each TC As ToolCorrections In ListaToolsCorrections
            If Ucode.ToUpper.Contains(TC.ToolCode.ToUpper) And TC.CutTypeCode = CutType And ((Reverse And TC.CutSide = "FaceDOWN") Or (Not Reverse And TC.CutSide = "FaceUP")) Then
                CorrezioneLato = New Point(TC.OpeningSizeCorrectionX, TC.OpeningSizeCorrectionY)
                Exit For
            End If
        Next
        Return New Point(CorrezioneSize.X + CorrezioneLato.X, CorrezioneSize.Y + CorrezioneLato.Y)
    End Function

    Public Function CorrezioneSizeEsterna(ByVal Mc As String, ByVal Ucode As String) As Point

        ' The face side comes from MaxCuttingLayer, not from a parameter, so it follows the layer
        ' data at the time of the call.
        Dim Reverse As Boolean = LayerFaceDown(MaxCuttingLayer(), StazioneInesistente)
        CorrezioneSizeEsterna = New Point(0, 0)
        ' The loop does not stop at a match, so unlike the other lookups the last matching row
        ' wins.
        For Each m As CuttingParameter In listaMatsDet
            If m.MatCode.ToUpper = Mc.ToUpper And Ucode.ToUpper.Contains(m.ToolCode.ToUpper) Then
                If Reverse Then
                    CorrezioneSizeEsterna = New Point(m.ExternalAdjustmentXFDCut, m.ExternalAdjustmentYFDCut)
                Else
                    CorrezioneSizeEsterna = New Point(m.ExternalAdjustmentX, m.ExternalAdjustmentY)
                End If

            End If
        Next

        ' The tool's own external adjustment is always added on top of any material value.
        Dim UT As Tools = GetToolByCode(Ucode)
        Return New Point(CorrezioneSizeEsterna.X + UT.ExternalAdjustmentX, CorrezioneSizeEsterna.Y + UT.ExternalAdjustmentY)

    End Function

    Public Function StepPerforating(ByVal Mc As String, ByVal Ucode As String) As Point


        Dim Reverse As Boolean = LayerFaceDown(MaxCuttingLayer(), StazioneInesistente)
        StepPerforating = New Point(0, 0)
        ' As in CorrezioneSizeEsterna, the last matching row wins. X holds the cut length and Y
        ' the gap.
        For Each m As CuttingParameter In listaMatsDet
            If m.MatCode.ToUpper = Mc.ToUpper And Ucode.ToUpper.Contains(m.ToolCode.ToUpper) Then

                StepPerforating = New Point(m.PerforatingCutL, m.PerforatingSpaceL)

            End If
        Next

        ' If either length is zero, including when no row matched, the fallback (3, 1) is used so
        ' perforation never has a zero step.
        If StepPerforating.X = 0 Or StepPerforating.Y = 0 Then
            StepPerforating = New Point(3, 1)
        End If

    End Function

    ''' <summary>
    ''' The face side is taken from the shared LayerToCut, so the result depends on which layer is
    ''' current when this is called.
    ''' </summary>
    Public Function RiduzioneVelocità(ByVal Mc As String, ByVal Ucode As String, ByVal TipoLav As TypeOfCut) As Double
        Return MDBCFinder(Mc, ToolCodeBase(Ucode), TipoLav, IIf(LayerFaceDown(LayerToCut, StazioneInesistente), "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(Ucode)).SpeedReduction
    End Function

#End Region

End Class
