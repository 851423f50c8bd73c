' Closes one cutting cycle at the active station, waits for the operator or an automatic start
' before the next one, and orders pieces for cutting. FineLavorazione adds finished pieces to
' CurrentCuttingCycle, calls Bloccaggio, raises the heads, and then either hands control to the
' other station, parks, or runs the Roxy sequence. It then resets StazioneAttiva to
' StazioneInesistente, refreshes layer labels and advances the sheet counter for automatic
' loading. AttesaStart and AttendiPressioneStart poll the start inputs every 100 ms and set
' StazioneAttiva again, so they must run between two FineLavorazione calls.
Imports System.Windows
Imports System.IO
Imports System.Threading
Imports VStudioClass

Partial Public Class Lavorazione

#Region "Events"

  ''' <summary>
  ''' Shared events are raised for every instance and are handled at class level; UpdateSheetCounter
  ''' passes the counter first and the sender second.
  ''' </summary>
  Public Shared Event PromptFlushCommand As PromptFlushCommandEventHandler
  Public Shared Event UpdateSheetCounter As UpdateSheetCounterEventHandler
  Public Shared Event VerifyBreak As VerifyBreakEventHandler

#End Region

#Region "Proprietà"

#End Region

#Region "Funzioni"

  Public Sub FineLavorazione()
    Dim HC As HeadConfig
    Dim Lista As List(Of WPassepartout)
    ' Only the pieces of the station that has just finished are counted.
    If StazioneAttiva = EnumClass.Stazioni.Sinistra Then Lista = ListaPassLeft Else Lista = ListaPassRight
    For Each Pass In Lista
      ' Records are matched by Pass.Info, so several pieces with the same Info add FromDimaPieces
      ' again and again to one shared record.
      Dim DataProject As DataRecordingProject = CurrentCuttingCycle.Projects.Find(Function(f) f.Name = Pass.Info)
      If DataProject Is Nothing Then
        DataProject = New DataRecordingProject()
        DataProject.Name = Pass.Info
        DataProject.Done = FromDimaPieces
        CurrentCuttingCycle.Projects.Add(DataProject)
      Else
        DataProject.Done += FromDimaPieces
      End If
    Next

    ' Outside "V" mode Bloccaggio runs before the heads are raised; in "V" mode the same block
    ' runs later, after FineLavorazione1 has been raised.
    If VSettings.InstallationMode <> "V" Then
      If StazioneAttiva = EnumClass.Stazioni.Sinistra Then
        If Not VirtualDXPresente Then Bloccaggio(EnumClass.Bloccaggi.Bloccaggio, EnumClass.Stazioni.Sinistra, False)
        If Machine.Stations = 2 Or VSettings.Virtual2Stations Then
          ' The right station is also passed to Bloccaggio when the job is wider than half the
          ' machine; for example, a width of 3000 gives 1500 available, and a job of 1600 after
          ' Millimetri exceeds it.
          Dim DimDisponibile = Machine.Dimensione.Width / 2
          Dim [dim] = DimensioneComplessivaLavorazione(StazioneAttiva)
          If Millimetri([dim].Width) > DimDisponibile Then Bloccaggio(EnumClass.Bloccaggi.Bloccaggio, EnumClass.Stazioni.Destra, False)
        End If
      Else
        Bloccaggio(EnumClass.Bloccaggi.Bloccaggio, EnumClass.Stazioni.Destra, False)
      End If
    End If
    If Machine.UseSlowDropDown Then DisattivaDiscesaLenta(False)
    DisattivaTangenza(False)
    AlzaTesta()
    ' Each extra tool index gets both AlzaLamaExtraTool and AlzaTestaExtraTool, in that order.
    If Machine.ExtraNoTanToolcodes.Count <> 0 Then
      For i = 0 To Machine.ExtraNoTanToolcodes.Count - 1
        AlzaLamaExtraTool(i)
        AlzaTestaExtraTool(i)
      Next
    End If
    OutCommand("G50 X Y Z", False)
    If Machine.Stations = 2 Then
      If StazioneAttiva = EnumClass.Stazioni.Sinistra Then
        OutCommand("T12", False)
      Else
        OutCommand("T13", False)
      End If
    End If
    SetVelocità(EnumClass.Velocità.RapidoDaPennaBarriere, EnumClass.TipoTratto.ApertureNonTaglio, 0)

    Dim CambiaPezzo As Boolean
    ' A zero _RoxyOgni disables the Roxy step and also avoids Mod by zero; with _RoxyOgni = 5, a
    ' count of 10 gives CambiaPezzo True, while 12 gives False.
    If _RoxyOgni = 0 Then
      CambiaPezzo = False
    Else
      CambiaPezzo = ContaPezzi(EnumClass.Stazioni.Tutte) Mod _RoxyOgni = 0
    End If

    AttendiFineIstruzioni()
    RaiseEvent EnableStop(Me, False)
    If Not CambiaPezzo Then
      If Machine.Stations = 2 Or VSettings.Virtual2Stations Then
        If StazioneAttiva = EnumClass.Stazioni.Sinistra Then
          ' Hand-off: if the other station is already waiting, the method returns early and skips
          ' parking, the end events, the labels and the sheet counter.
          If Ingresso(Machine.START_DX) Or VirtualDXPresente Then
            If Machine.Stations = 2 Then
              OutCommand("T19", False)
            End If
            StazioneAttiva = StazioneInesistente
            Exit Sub
          End If
        Else
          ' VirtualDXPresente is cleared when the right station finishes, so a virtual right start
          ' is used only once.
          VirtualDXPresente = False
          If Ingresso(Machine.START_SX) Then
            If Machine.Stations = 2 Then
              OutCommand("T20", False)
            End If
            StazioneAttiva = StazioneInesistente
            Exit Sub
          End If
        End If
      End If
      ' Parking and the later "G54 Z" are skipped when CicloAuto.FLG exists in PathSettings or
      ' automatic loading is on.
      If Not File.Exists(PathSettings & "\CicloAuto.FLG") And Not CaricamentoAutomatico Then
        GoToParkPosition()
      End If
      If Machine.PLCBy = EnumClass.PLCBYCODE.rotink Then
        AttendiFineIstruzioni()
        OutCommand("" & Chr(16), False)
      End If
      PausaBarriereOFF()

      If Not File.Exists(PathSettings & "\CicloAuto.FLG") And Not CaricamentoAutomatico Then
        OutCommand("G54 Z", False)
      End If
      ' The FIFO must be empty before FaseDiTaglio is cleared.
      AttendiFIFOVuota()
      FaseDiTaglio = False
    Else
      ' Before Roxy, the head moves to a Z taken from Machine.Z_ZeroPezzo and the RoxyZCorrection
      ' of the opening's tool.
      If Not AperturaToCut Is Nothing Then
        Dim Utensile = GetToolByCode(AperturaToCut.UtensileCode)
        G0(5, 5, -Machine.Z_ZeroPezzo + Utensile.RoxyZCorrection, 0)
      End If
      AttendiFineIstruzioni()
      If Machine.PLCBy = EnumClass.PLCBYCODE.rotink Then
        OutCommand("" & Chr(16), False)
      End If
      Roxy()

      ' Each head in LastHeadsConfig gets RoxyZ with its own tool's correction and its
      ' FixedSpeedZ.
      For Each HC In LastHeadsConfig.HeadsConfiguration
        RoxyZ(GetToolByCode(HC.ToolCode).RoxyZCorrection, HC.HeadNumber, GetToolByCode(HC.ToolCode).FixedSpeedZ)
      Next
      ' The main form is disabled only while RoxyZPreset runs.
      If Machine.AllowPresetFixedTool Then
        RaiseEvent EnableMainForm(Me, False)
        RoxyZPreset()
        RaiseEvent EnableMainForm(Me, True)
      End If
    End If

    ' UnlockIsEnabled is set before FineLavorazione1 is raised, so handlers already see it.
    UnlockIsEnabled = True
    RaiseEvent FineLavorazione1(Me)

    AttendiFineIstruzioni()
    If VSettings.InstallationMode = "V" Then
      If StazioneAttiva = EnumClass.Stazioni.Sinistra Then
        If Not VirtualDXPresente Then Bloccaggio(EnumClass.Bloccaggi.Bloccaggio, EnumClass.Stazioni.Sinistra, False)
        If Machine.Stations = 2 Or VSettings.Virtual2Stations Then
          Dim DimDisponibile = Machine.Dimensione.Width / 2
          Dim [dim] = DimensioneComplessivaLavorazione(StazioneAttiva)
          If Millimetri([dim].Width) > DimDisponibile Then Bloccaggio(EnumClass.Bloccaggi.Bloccaggio, EnumClass.Stazioni.Destra, False)
        End If
      Else
        Bloccaggio(EnumClass.Bloccaggi.Bloccaggio, EnumClass.Stazioni.Destra, False)
      End If
    End If
    ' The station-specific command here is the same one the hand-off branch sends for that
    ' station.
    If Machine.Stations = 2 Then
      If StazioneAttiva = EnumClass.Stazioni.Sinistra Then
        OutCommand("T19", False)
      Else
        OutCommand("T20", False)
      End If
    End If

    ' With no active station left, the next AttendiPressioneStart chooses it again from the start
    ' that is pressed.
    StazioneAttiva = StazioneInesistente

    ' The start prompt appears only outside per-piece end, multi-page cutting other than preview
    ' autostart, server mode and automatic loading.
    If Not VSettings.FineLavorazioneOgniPezzo And (MultiPagesState = EnumClass.MultiPagesCutState.None Or MultiPagesState = EnumClass.MultiPagesCutState.previewAutostart) And (ServerMode = False) And Not CaricamentoAutomatico Then
      RaiseEvent MessVarie(Me, SharedLingua.MLingua(7, "Press start to cut..."))
    End If

    ' On a single real station, both labels come from the left list; on two stations, -1 marks the
    ' side that is not updated.
    If Machine.Stations = 1 And Not VSettings.Virtual2Stations Then 'ROT-3009
      If ListaPassLeft.Count = 0 Then
        RaiseEvent SetLayerLable(Me, 0, 0)
      Else
        RiempiListaLayerDaLavorare(EnumClass.Stazioni.Sinistra)
        ' If Min or Max throws, for example on an empty layer list, the label falls back to 0.
        Try
          If _BottomUp Then
            RaiseEvent SetLayerLable(Me, ListaLayerDaLavorare.Min, ListaLayerDaLavorare.Min)
          Else
            RaiseEvent SetLayerLable(Me, ListaLayerDaLavorare.Max, ListaLayerDaLavorare.Max)
          End If
        Catch ex As Exception
          RaiseEvent SetLayerLable(Me, 0, 0)
        End Try
      End If
    Else
      ' The left and right labels are filled one after the other, each from its own piece list.
      If ListaPassLeft.Count = 0 Then
        RaiseEvent SetLayerLable(Me, 0, -1)
      Else
        RiempiListaLayerDaLavorare(EnumClass.Stazioni.Sinistra)
        Try
          If _BottomUp Then
            RaiseEvent SetLayerLable(Me, ListaLayerDaLavorare.Min, -1)
          Else
            RaiseEvent SetLayerLable(Me, ListaLayerDaLavorare.Max, -1)
          End If
        Catch ex As Exception
          RaiseEvent SetLayerLable(Me, 0, -1)
        End Try
      End If
      If ListaPassRight.Count = 0 Then
        RaiseEvent SetLayerLable(Me, -1, 0)
      Else
        RiempiListaLayerDaLavorare(EnumClass.Stazioni.Destra)
        Try
          If _BottomUp Then
            RaiseEvent SetLayerLable(Me, -1, ListaLayerDaLavorare.Min)
          Else
            RaiseEvent SetLayerLable(Me, -1, ListaLayerDaLavorare.Max)
          End If
        Catch ex As Exception
          RaiseEvent SetLayerLable(Me, -1, 0)
        End Try
      End If
    End If

    RaiseEvent SetLayerLableVisibility(Me, Windows.Visibility.Visible)

    ' With automatic loading, the equality test comes first, so the last sheet never triggers
    ' VerifyBreak; with VerifyBreakSet = 3, the break comes after sheets 3, 6, 9 and so on.
    Try
      If CaricamentoAutomatico Then
        ContatoreFogliTagliati += 1
        RaiseEvent UpdateSheetCounter(ContatoreFogliTagliati, Me)
        If ContatoreFogliTagliati = FogliDaTagliare Then
          PlcRetVal = CallTxCnc("M47 1" & vbNewLine, PlcResponse)
          AttendiFineIstruzioni()
          RaiseEvent CallEndSub(Me, True)
          ' The main window state changes only when no piece left to cut has a JobPool.
          If ListaPassDaLavorare.Find(Function(t) Not t.JobPool Is Nothing) Is Nothing Then RaiseEvent MainWindowsState(Me, 1)
          CurrentCuttingCycle.EndMode = "COMPLETED"
          Stopped = False
        ElseIf (VerifyBreakSet > 0 AndAlso ContatoreFogliTagliati Mod VerifyBreakSet = 0) Or _PausaFF Then
          RaiseEvent VerifyBreak(Me)
          ' VerifyBreak handlers can end the job; LoadSheet is then not raised.
          If Not LavorazioneON Then Exit Sub
          RaiseEvent LoadSheet(Me)
        Else
          RaiseEvent LoadSheet(Me)
        End If
      Else
        ' Without automatic loading, the cycle is closed here only in per-piece or server mode;
        ' otherwise it stays open for the next start.
        If VSettings.FineLavorazioneOgniPezzo Or ServerMode Then
          RaiseEvent PromptFlushCommand(Me)
          RaiseEvent CallEndSub(Me, True)
          ' With CicloAuto.FLG a pipe message is sent instead of "M47 1", which is sent only when
          ' ScaricareFoglio is set.
          If File.Exists(PathSettings & "\CicloAuto.FLG") Then
            CallPipeMessage("COMPLETATO")
          Else
            If ScaricareFoglio Then PlcRetVal = CallTxCnc("M47 1" & vbNewLine, PlcResponse)
          End If
          If ListaPassDaLavorare.Find(Function(t) Not t.JobPool Is Nothing) Is Nothing Then RaiseEvent MainWindowsState(Me, 1)
          CurrentCuttingCycle.EndMode = "COMPLETED"
          Stopped = False
        End If

      End If
    Catch ex As Exception
      'per ora questo errore lo lascio visualizzato con messsagge box
      MsgBox(ex.Message & vbNewLine & ex.Source & vbNewLine & ex.StackTrace)
    End Try
  End Sub

  ''' <summary>
  ''' Decides how the next cycle starts: it returns at once, waits for a start, or starts by itself
  ''' after a delay.
  ''' </summary>
  Public Sub AttesaStart()
    AttendiFineIstruzioni()
    If Machine.TastieraABordo = False Then
      RaiseEvent EnableStop(Me, False)
      RaiseEvent EnableStart(Me, True)
    End If

    ' In these modes no start is awaited; the left station is chosen when none is active.
    If CaricamentoAutomatico Or (VSettings.MessaggiRidotti And VSettings.FineLavorazioneOgniPezzo And MultiPagesState = EnumClass.MultiPagesCutState.None) Then
      RaiseEvent EnableStart(Me, False)
      RaiseEvent EnableStop(Me, True)
      If StazioneAttiva = StazioneInesistente Then StazioneAttiva = EnumClass.Stazioni.Sinistra
      Exit Sub
    End If

    ' A delayed self-start is used while AutoStart is non-zero and the AutoStartPezzi limit, if
    ' positive, has not been reached; with AutoStartPezzi = 3, the first three calls self-start
    ' and the fourth waits.
    If (AutoStart = 0) Or
      (AutoStartPezzi > 0 And AutoStartDone >= AutoStartPezzi) Then
      AttendiPressioneStart()
    Else
      CallDoEvents()
      _Delay(AutoStart)
      StazioneAttiva = EnumClass.Stazioni.Sinistra
      AutoStartDone += 1
    End If

    ' Removing the last backslash and adding "\DEMO.FLG" points to the file in the application
    ' directory; its first line sets AutoStart and an optional second line sets AutoStartPezzi for
    ' later calls, and CInt throws on non-numeric text.
    If File.Exists(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\DEMO.FLG") Then
      Dim elementi() As String = File.ReadAllLines(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\DEMO.FLG")
      AutoStart = CInt(elementi(0))
      If elementi.Count > 1 Then AutoStartPezzi = CInt(elementi(1))
    End If
  End Sub
  ''' <summary>
  ''' The wait ends on either physical start, a software start, a pending virtual right start,
  ''' Stopped, or LavorazioneON turning off.
  ''' </summary>
  Public Sub AttendiPressioneStart()
    StatoMacchina(EnumClass.MachineStatus.inAttesaStart)
    StartSoftware = False

    AttendiFineIstruzioni()
    RaiseEvent EnableStart(Me, True)

    Dim Inizio As Date = Now
    Dim SpegnimentoChiaveFatto As Boolean
    Dim StartSX, StartDX As Boolean
    StartSX = False
    StartDX = False

    If Machine.TastieraABordo Then
      StartSX = Ingresso(Machine.START_SX)
      StartDX = Ingresso(Machine.START_DX)
    End If

    Do While Not StartSX And Not StartDX And Not StartSoftware And Not VirtualDXPresente And Not Stopped And LavorazioneON

      CallDoEvents()
      If Machine.TastieraABordo Then
        StartSX = Ingresso(Machine.START_SX)
        StartDX = Ingresso(Machine.START_DX)
      Else
        OutCommand("", False)
      End If
      ' The pump is switched off once, after MinutiOFFPompa minutes of waiting; zero disables
      ' this.
      If Not SpegnimentoChiaveFatto And VSettings.MinutiOFFPompa > 0 Then
        If DateDiff(DateInterval.Minute, Inizio, Now) >= VSettings.MinutiOFFPompa Then
          SpengiPompa()
          SpegnimentoChiaveFatto = True
        End If
      End If
      If Stopped Then Exit Sub
      Thread.Sleep(100)
    Loop

    ' A pending virtual right start is used up here and becomes a right start.
    If VirtualDXPresente Then
      StartSoftware = True
      VirtualDXPresente = False
      StartDX = True
    Else
      ' With virtual two stations, the left side goes first if it has pieces, and
      ' VirtualDXPresente queues the right side so that the next wait returns at once for it.
      If VSettings.Virtual2Stations Then
        If ListaPassLeft.Count > 0 Then
          StartSX = True
          If ListaPassRight.Count > 0 Then VirtualDXPresente = True
        Else
          If ListaPassRight.Count > 0 Then
            StartDX = True
          Else
            StartSX = True
          End If
        End If
      End If
    End If

    ' An already active station is kept; otherwise a right start selects the right station and
    ' anything else selects the left one.
    If StazioneAttiva = StazioneInesistente Then
      If StartDX Then
        StazioneAttiva = EnumClass.Stazioni.Destra
      Else
        StazioneAttiva = EnumClass.Stazioni.Sinistra
      End If
    End If
    ' The method does not return while both start inputs are held together, unless a software
    ' start was given.
    Do While Ingresso(Machine.START_SX) And Ingresso(Machine.START_DX) And Not StartSoftware
      Thread.Sleep(100)
    Loop
    StartSoftware = False
    StatoMacchina(EnumClass.MachineStatus.pronto)
  End Sub

  ''' <summary>
  ''' Single-station overload: it ignores LavorazioneON and VirtualDXPresente and sets the ready
  ''' state only if not stopped.
  ''' </summary>
  Public Sub AttendiPressioneStart(ByVal stazione As EnumClass.Stazioni)
    StatoMacchina(EnumClass.MachineStatus.inAttesaStart)
    StartSoftware = False
    'Attendo pressione start
    AttendiFineIstruzioni()
    RaiseEvent EnableStart(Me, True)

    Dim Inizio As Date = Now
    Dim SpegnimentoChiaveFatto As Boolean
    Dim Start As Boolean
    If stazione = EnumClass.Stazioni.Sinistra Then
      Start = Ingresso(Machine.START_SX)
    Else
      Start = Ingresso(Machine.START_DX)
    End If
    Do While Not Start And Not StartSoftware And Not Stopped
      CallDoEvents()
      If stazione = EnumClass.Stazioni.Sinistra Then
        Start = Ingresso(Machine.START_SX)
      Else
        Start = Ingresso(Machine.START_DX)
      End If

      If Not SpegnimentoChiaveFatto And VSettings.MinutiOFFPompa > 0 Then
        If DateDiff(DateInterval.Minute, Inizio, Now) >= VSettings.MinutiOFFPompa Then
          SpengiPompa()
          SpegnimentoChiaveFatto = True
        End If
      End If
      If Stopped Then Exit Sub
      Thread.Sleep(100)
    Loop

    Do While Ingresso(Machine.START_SX) And Ingresso(Machine.START_DX) And Not StartSoftware
      Thread.Sleep(100)
    Loop
    StartSoftware = False
    If Not Stopped Then StatoMacchina(EnumClass.MachineStatus.pronto)
  End Sub

  ''' <summary>
  ''' Pieces with a CutOrder above 0 come first, in ascending CutOrder. The rest are sorted by X and
  ''' reversed, so the left station ends with descending X and the right station with ascending X.
  ''' These pieces are then grouped by X, and the Y order alternates from group to group.
  ''' </summary>
  Private Sub OrdinaPassDaTagliare(ByRef ListaP As List(Of WPassepartout), ByVal stazione As EnumClass.Stazioni)
    Dim ListaDainserireTutta As New List(Of WPassepartout)
    Dim ListaDainserire As New List(Of WPassepartout)

    'Tolgo i pass ordinati
    ListaP.Sort(Function(ui1, ui2) ui1.CutOrder.CompareTo(ui2.CutOrder))
    For i As Integer = 0 To ListaP.Count - 1
      If ListaP(i).CutOrder > 0 Then
        ListaDainserireTutta.Add(ListaP(i))
      Else
        ListaDainserire.Add(ListaP(i))
      End If
    Next
    'ordino per X
    If stazione = EnumClass.Stazioni.Destra Then
      ListaDainserire.Sort(Function(ui1, ui2) ui2.Origin.X.CompareTo(ui1.Origin.X))
    Else
      ListaDainserire.Sort(Function(ui1, ui2) ui1.Origin.X.CompareTo(ui2.Origin.X))
    End If
    'Ordinarli a gruppi di X
    ListaDainserire.Reverse()
    Dim Prima As Integer
    Dim Prossima As Integer
    Dim Sotto As Boolean
    Dim ListaOrdinata As New List(Of WPassepartout)
    While Prima < ListaDainserire.Count
      ListaOrdinata.Clear()
      If Not ListaDainserireTutta.Contains(ListaDainserire(Prima)) Then
        ListaOrdinata.Add(ListaDainserire(Prima))
        Prossima = Prima + 1
        ' A piece joins a group while its X is within 0.5 of the group's first piece; for left X
        ' values 50, 10.3 and 10, the groups are {50} and {10.3, 10}.
        While Prossima < ListaDainserire.Count AndAlso Math.Abs(ListaDainserire(Prima).Origin.X - ListaDainserire(Prossima).Origin.X) < 0.5
          ListaOrdinata.Add(ListaDainserire(Prossima))
          Prossima += 1
        End While
      End If

      ListaOrdinata.Sort(Function(ui1, ui2) ui2.Origin.Y.CompareTo(ui1.Origin.Y))

      ' Every second group is reversed, so Y runs descending, then ascending, and so on.
      If Sotto Then ListaOrdinata.Reverse()
      Sotto = Not Sotto
      For i As Integer = 0 To ListaOrdinata.Count - 1
        ListaDainserireTutta.Add(ListaOrdinata(i))
      Next
      Prima = Prossima
    End While

    ' The caller's list object is emptied and refilled in the new order.
    ListaP.Clear()
    For i As Integer = 0 To ListaDainserireTutta.Count - 1
      ListaP.Add(ListaDainserireTutta(i))
    Next
  End Sub

#End Region

End Class
