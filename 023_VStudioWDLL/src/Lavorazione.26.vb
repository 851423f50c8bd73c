' Declares the callback signatures that a Lavorazione uses to report state to its host, and adds
' helpers used while machining. AttivazioneBilama turns a blade selection into G-code lines passed
' to OutCommand, and the form of those lines depends on Machine.PLCBy. TagliaEsterna and
' TestaPerEsterna read separate left and right fields chosen by station. PerforatingCutState
' classifies one figure of an opening's geometry for assisted perforating, looking at the previous
' and next openings in the sequence. The reset and pause methods only overwrite flags that other
' members read.
Imports System.Convert
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Documents
Imports VStudioClass

Partial Public Class Lavorazione

#Region "Eventi"
    ''' <summary>
    ''' Each delegate's first parameter is the Lavorazione raising the callback, so one handler can
    ''' serve several instances.
    ''' </summary>
    Public Delegate Sub AggiornaContaPezziEventHandler(t As Lavorazione, n As Integer)
    Public Delegate Sub CallEndSubEventHandler(t As Lavorazione, value As Boolean)
    Public Delegate Sub EccezioneGenericaEventHandler(t As Lavorazione, ex As Exception)
    Public Delegate Sub EnableMainFormEventHandler(t As Lavorazione, value As Boolean)
    Public Delegate Sub EnableObjEventHandler(t As Lavorazione, objNames As String, value As Boolean)
    Public Delegate Sub EnableStartEventHandler(t As Lavorazione, value As Boolean)
    Public Delegate Sub EnableStopEventHandler(t As Lavorazione, value As Boolean)
    Public Delegate Sub FineLavorazione1EventHandler(t As Lavorazione)
    Public Delegate Sub GraficaBloccaggiEventHandler(t As Lavorazione, DaAbbassare As List(Of Integer), stazione As EnumClass.Stazioni)
    Public Delegate Sub InizioLavorazione1EventHandler(t As Lavorazione)
    Public Delegate Sub InizioLavorazione2EventHandler(t As Lavorazione)
    Public Delegate Sub InizioLavorazione3EventHandler(t As Lavorazione)
    Public Delegate Sub LoadSheetEventHandler(t As Lavorazione)
    Public Delegate Sub MainWindowsStateEventHandler(t As Lavorazione, value As Integer)
    Public Delegate Sub MessVarieEventHandler(t As Lavorazione, mess As String)
    Public Delegate Sub MessaggioAspiratoreEventHandler(t As Lavorazione)
    Public Delegate Sub MessaggioAttesaVuotoEventHandler(t As Lavorazione)
    Public Delegate Sub MessaggioBloccaggiEventHandler(t As Lavorazione)
    Public Delegate Sub MessaggioVuotoEventHandler(t As Lavorazione)
    Public Delegate Sub PausaFinePezzoEventEventHandler(t As Lavorazione)
    Public Delegate Sub PremutoStartEventHandler(t As Lavorazione)
    Public Delegate Sub PressioneEventHandler(t As Lavorazione, value As String)
    Public Delegate Sub PromptFlushCommandEventHandler(t As Lavorazione)
    Public Delegate Sub RefreshProgBarEventHandler(t As Lavorazione)
    Public Delegate Sub RoxyInCorsoEventHandler(t As Lavorazione, value As Integer)
    Public Delegate Sub SelectTabItemMessLavEventHandler(t As Lavorazione)
    Public Delegate Sub SetLayerLableEventHandler(t As Lavorazione, sxvalue As Integer, dxvalue As Integer)
    Public Delegate Sub SetLayerLableVisibilityEventHandler(t As Lavorazione, value As Visibility)
    Public Delegate Sub SetObjVisibilityEventHandler(t As Lavorazione, objNames As String, value As Visibility)
    Public Delegate Sub SetlstMessSourceEventHandler(t As Lavorazione, hC As HeadsConfig)
    Public Delegate Sub SetsldSpeedValueEventHandler(t As Lavorazione, value As Integer)
    ''' <summary>
    ''' Unlike the other signatures, the instance comes second here, after the counter value.
    ''' </summary>
    Public Delegate Sub UpdateSheetCounterEventHandler(sheetcounter As Integer, t As Lavorazione)
    Public Delegate Sub VerifyBreakEventHandler(t As Lavorazione)
    Public Delegate Sub VisualizzaMessaggioLavorazioneEventHandler(t As Lavorazione, m As MessaggioLavorazione)
#End Region

#Region "Variabili"




#End Region

#Region "Proprieta'"


    'Utilizzato per preventivi o ordine elementi
#End Region

#Region "Metodi"
    ''' <summary>
    ''' Nothing is emitted unless neither blade output number in Machine equals -100. A Lama value
    ''' other than 0, 1 or 2 also emits nothing.
    ''' </summary>
    Private Sub AttivazioneBilama(T As Tools, Lama As Integer)
        If Machine.BILAMA_1_ABBASSA_LAMA_1 <> -100 And Machine.BILAMA_1_ABBASSA_LAMA_2 <> -100 Then
            Select Case Lama
                ' T is only tested for Nothing, and that decides whether a wait follows the
                ' command. On IPC the wait goes in the L parameter of G267. Otherwise a separate
                ' G04 is issued after both G67 lines.
                Case 0 'attive entrambe
                    If T Is Nothing Then
                        ' With no tool, IPC still gets an explicit L0, while other PLCs get no G04
                        ' at all.
                        If Machine.PLCBy = EnumClass.PLCBYCODE.IPC Then
                            OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & " L0", False)
                            OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & " L0", False)
                        Else
                            OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString, False)
                            OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString, False)
                        End If
                    Else
                        If Machine.PLCBy = EnumClass.PLCBYCODE.IPC Then
                            OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & " L" & Machine.Tempo_Attesa_Testa_Alta_Impostato.ToString, False)
                            OutCommand("G267 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & " L" & Machine.Tempo_Attesa_Testa_Alta_Impostato.ToString, False)
                        Else
                            OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString, False)
                            OutCommand("G67 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString, False)
                            G04(Machine.Tempo_Attesa_Testa_Alta_Impostato)
                        End If
                    End If
                ' Cases 1 and 2 act on a single output with G268 or G68 and use the low-head wait
                ' time, where case 0 uses the high-head wait time.
                Case 1
                    If Machine.PLCBy = EnumClass.PLCBYCODE.IPC Then
                        OutCommand("G268 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString & " L" & Machine.Tempo_Attesa_Testa_Bassa_Impostato.ToString, False)
                    Else
                        OutCommand("G68 P" & Machine.BILAMA_1_ABBASSA_LAMA_1.ToString, False)
                        G04(Machine.Tempo_Attesa_Testa_Bassa_Impostato)
                    End If
                Case 2
                    If Machine.PLCBy = EnumClass.PLCBYCODE.IPC Then
                        OutCommand("G268 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString & " L" & Machine.Tempo_Attesa_Testa_Bassa_Impostato.ToString, False)
                    Else
                        OutCommand("G68 P" & Machine.BILAMA_1_ABBASSA_LAMA_2.ToString, False)
                        G04(Machine.Tempo_Attesa_Testa_Bassa_Impostato)
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Any station other than SX, not only DX, returns the right-hand value.
    ''' </summary>
    Public Function TagliaEsterna(stazione As EnumClass.Stazioni) As Boolean
        If stazione = EnumClass.Stazioni.SX Then
            Return _TagliaEsternaSX
        Else
            Return _TagliaEsternaDX
        End If
    End Function
    Public Sub ResetBloccaggiDaAbbassare()
        BloccaggiDaAbbassare = False
    End Sub
    Public Sub ResetAspiratoreRichiesto()
        AspiratoreOK = True
    End Sub
    Public Sub PausaFF(mode As Boolean)
        _PausaFF = mode
    End Sub
    ''' <summary>
    ''' Uses the active station when no station is given, then the stored head for that side.
    ''' </summary>
    Private Function TestaPerEsterna(Optional stazione As EnumClass.Stazioni = StazioneInesistente) As String
        Dim testa As String
        If stazione = StazioneInesistente Then   '-stazione attiva
            If StazioneAttiva = EnumClass.Stazioni.DX Then
                testa = _TestaPerEsternaDX
            Else
                testa = _TestaPerEsternaSX
            End If
        Else
            If stazione = EnumClass.Stazioni.DX Then
                testa = _TestaPerEsternaDX
            Else
                testa = _TestaPerEsternaSX
            End If
        End If

        If testa Is Nothing Then
            ' The loop has no exit, so when several tools have DefaultOutside set, the last one in
            ' ListaTools wins.
            For Each T As Tools In ListaTools
                If T.DefaultOutside Then
                    testa = T.ToolCode
                End If
            Next
        End If

        ' A fixed tool's code is expanded to its full code, and any other code is returned
        ' unchanged.
        If isFixedTool(testa) Then
            Return FixedToolFullCode(testa)
        Else
            Return testa
        End If
    End Function

    ''' <summary>
    ''' Returns NoPerforating, FirstFig, LastFig or TransizionePerforazione. A middle figure, which
    ''' is neither first nor last, keeps the initial TransizionePerforazione. For a three-figure
    ''' geometry the result is FirstFig, then TransizionePerforazione, then LastFig, unless a
    ''' neighbouring opening changes the first or last result.
    ''' </summary>
    Private Function PerforatingCutState(currentAp As Apertura, currentFig As System.Windows.Media.PathFigure, nextAp As Apertura, previousAp As Apertura) As EnumClass.PerforatingCutStates


        Dim toReturn As EnumClass.PerforatingCutStates

        toReturn = EnumClass.PerforatingCutStates.TransizionePerforazione

        ' Or is not short-circuiting, so GetToolByCode and CanCut run even when the cut type
        ' already fails the test.
        If currentAp.CutType <> EnumClass.TypeOfCut.AssistedPerforating _
            Or Not Utility.CanCut(GetToolByCode(currentAp.UtensileCode), EnumClass.TypeOfCut.CuttingExecutionAssistedPerforating) Then
            ' Assigning the function name and then Exit Function returns NoPerforating without any
            ' figure checks.
            PerforatingCutState = EnumClass.PerforatingCutStates.NoPerforating

            Exit Function
        End If

        '- se e' l ultima figura della geometria currentap
        If currentFig Is CType(currentAp.GeoDraw.Geometry, PathGeometry).Figures.Last Then
            toReturn = EnumClass.PerforatingCutStates.LastFig
        End If
        '- se e' la prima figura della geometria currentap
        If currentFig Is CType(currentAp.GeoDraw.Geometry, PathGeometry).Figures.First Then
            toReturn = EnumClass.PerforatingCutStates.FirstFig
        End If

        '- se lastfig controllo se nextap e' una perforazione assistita e BilamaMobile Then
        If toReturn = EnumClass.PerforatingCutStates.LastFig Then
            If Not nextAp Is Nothing Then
                If nextAp.CutType = EnumClass.TypeOfCut.AssistedPerforating _
                  And Utility.CanCut(GetToolByCode(nextAp.UtensileCode), EnumClass.TypeOfCut.CuttingExecutionAssistedPerforating) Then
                    ' The end point is taken from the last segment of the last figure, cast to
                    ' LineSegment. Both points are converted with Millimetri before the distance
                    ' is measured.
                    Dim fig As PathFigure = CType(currentAp.GeoDraw.Geometry, PathGeometry).Figures.Last
                    Dim figf As PathFigure = CType(nextAp.GeoDraw.Geometry, PathGeometry).Figures.First
                    Dim i As New Point(Millimetri(figf.StartPoint.X), Millimetri(figf.StartPoint.Y))
                    Dim fe As New Point(Millimetri(CType(fig.Segments.Last, LineSegment).Point.X), Millimetri(CType(fig.Segments.Last, LineSegment).Point.Y))
                    ' The limit is inclusive, so a distance of exactly 20 still counts as a
                    ' continuous transition.
                    If Utility.Distanza(i, fe) <= 20 Then
                        '- se per un tratto sovrapposto perforazione assistita
                        toReturn = EnumClass.PerforatingCutStates.TransizionePerforazione
                    End If
                End If
            End If
        End If

        '- se firstfig controllo se prevap e' una perforazione assistita e BilamaMobile Then
        If toReturn = EnumClass.PerforatingCutStates.FirstFig Then
            ' Only checked while the result is still FirstFig. It compares the start of this
            ' opening's first figure with the end of the previous opening's last line segment,
            ' using the same inclusive limit of 20.
            If Not previousAp Is Nothing Then
                If previousAp.CutType = EnumClass.TypeOfCut.AssistedPerforating _
                  And Utility.CanCut(GetToolByCode(previousAp.UtensileCode), EnumClass.TypeOfCut.CuttingExecutionAssistedPerforating) Then

                    Dim fig As PathFigure = CType(currentAp.GeoDraw.Geometry, PathGeometry).Figures.First
                    Dim figf As PathFigure = CType(previousAp.GeoDraw.Geometry, PathGeometry).Figures.Last
                    Dim i As New Point(Millimetri(fig.StartPoint.X), Millimetri(fig.StartPoint.Y))
                    Dim fe As New Point(Millimetri(CType(figf.Segments.Last, LineSegment).Point.X), Millimetri(CType(figf.Segments.Last, LineSegment).Point.Y))
                    If Utility.Distanza(fe, i) <= 20 Then
                        '- se per un tratto sovrapposto perforazione assistita
                        toReturn = EnumClass.PerforatingCutStates.TransizionePerforazione
                    End If
                End If
            End If
        End If

        ' The result is returned through the function name, as in the early exit above.
        PerforatingCutState = toReturn
    End Function

#End Region


End Class
