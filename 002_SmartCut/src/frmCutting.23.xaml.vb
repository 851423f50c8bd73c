' Connects the cutting window to the processing run in the VStudioWDLL library.
' NewLavorazioneClass copies the current control values into a Lavorazione, and the handlers below
' react to events raised by Processing. Most handlers receive that Lavorazione as their first
' argument but ignore it and act only on this form's controls and on frmC. The Start, End, Stop
' and manual-movement buttons are switched off and on in step with the InizioLavorazione1/2/3,
' PremutoStart and FineLavorazione1 events. Many handlers call DoEvents so the screen redraws
' while processing is still running, and error events move the window to the error tab and enable
' it again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Lavorazione"

    ''' <summary> Crea e ritorna un oggetto Lavorazione che verrà passato alla classe lavorazione della dll </summary>
    Private Function NewLavorazioneClass() As VStudioWDLL.Lavorazione
        ' Text-box values are assigned as strings and converted to whatever type each Lavorazione
        ' property declares.
        Dim myLav As New VStudioWDLL.Lavorazione
        myLav.OutModeSelectedIndex = cboOutMode.SelectedIndex
        myLav.OutMode1SelectedIndex = cboOutMode1.SelectedIndex
        myLav.DistX = updDistX.Text
        myLav.DistX1 = updDistX1.Text
        myLav.DistY = updDistY.Text
        myLav.DistY1 = updDistY1.Text
        myLav.UnlockIsEnabled = cmdUnlock.IsEnabled
        myLav.CutOnlyL = cboCutOnlyL.Text
        myLav.CutOnlyR = cboCutOnlyR.Text
        myLav.beldenoFile = VStudioWDLL.LavorazioneShared.inFile

        ' These four flags come from controls on frmC, not from this window.
        myLav._BottomUp = frmC.cbxBottomUp.IsChecked
        myLav._TagliaEsternaSX = frmC.cbxOutsidecut.IsChecked
        myLav._TagliaEsternaDX = frmC.cbxOutsideCut1.IsChecked
        myLav._Clamped = chkClamped.IsChecked
        ' TestaPerEsterna is called once with no station and once for each of SX and DX, filling
        ' three separate properties.
        myLav._TestaPerEsterna = TestaPerEsterna()
        myLav._TestaPerEsternaSX = TestaPerEsterna(VStudioClass.EnumClass.Stazioni.SX)
        myLav._TestaPerEsternaDX = TestaPerEsterna(VStudioClass.EnumClass.Stazioni.DX)

        ' .Value on these nullable IsChecked results throws if a control is in the indeterminate
        ' state.
        myLav._Stacked = rdbStacked.IsChecked.Value
        myLav._MoltiplicatoreTempi = updMoltTempi.Text
        myLav._RoxyOgni = updRoxyOgni.Text
        myLav._RifiloSX = cbxRifiloL.IsChecked.Value
        myLav._RifiloDX = cbxRifiloR.IsChecked.Value
        ' The Size constructor takes Doubles, so the strings are converted here, and non-numeric
        ' text raises InvalidCastException.
        myLav._MatSizeSX = New Size(updMatSizeX1.Text, updMatSizeY1.Text)
        myLav._MatSizeDX = New Size(updMatSizeX2.Text, updMatSizeY2.Text)
        myLav._cutOnlyIDSX = cboCutOnlyL.SelectedIndex
        myLav._cutOnlyIDDX = cboCutOnlyR.SelectedIndex
        myLav._UgualeSX = rdbUgualeL.IsChecked.Value
        myLav._UgualeDX = rdbUgualeR.IsChecked.Value
        myLav._DiversoSX = rdbDiversoL.IsChecked.Value
        myLav._DiversoDX = rdbDiversoR.IsChecked.Value

        ' GetValueOrDefault treats an indeterminate check box as unchecked. When it is unchecked,
        ' none of the automatic-loading fields are set and keep their defaults. When it is
        ' checked, FeederConfig is replaced by a new FeederSettings on every call, and VerifyBreak
        ' is read from that new object.
        If (chkCaricaAuto.IsChecked.GetValueOrDefault = True) Then
            FeederConfig = New VStudioClass.FeederSettings
            myLav.CaricamentoAutomatico = True
            myLav.ContatoreFogliTagliati = 0
            myLav.FogliDaTagliare = updSheets.Text
            myLav.VerifyBreakSet = FeederConfig.VerifyBreak
        End If
        Return myLav
    End Function
    ''' <summary> Aggiorna il contatore fogli dopo ogni foglio caricato </summary>
    Private Sub UpdateSheetCounter(ByVal n As Integer, ByVal l As VStudioWDLL.Lavorazione) Handles Processing.UpdateSheetCounter
        ' Shows the count exactly as the event supplies it, rather than adding to the previous
        ' value.
        lblSheetsC.Content = n
    End Sub

    ''' <summary> Carica le info del foglio e aspetta che il caricamento sia terminato </summary>
    Private Sub LoadSheet(ByVal l As VStudioWDLL.Lavorazione) Handles Processing.LoadSheet
        cmdEnd.IsEnabled = True

        ' A result of 0 means loading is still under way. Each retry is followed by DoEvents so
        ' the window stays responsive. For example, results 0, 0, 1 make three calls and then
        ' return normally. Only -1 and -2 end the run, and any other non-zero value simply leaves
        ' the loop.
        Dim ris As Integer = CaricamentoFoglio()

        While ris = 0
            ris = CaricamentoFoglio()
            DoEvents(Me.Dispatcher)
        End While

        If ris = -1 Or ris = -2 Then
            cmdEndSub(True)
        End If
    End Sub

    Private Sub VerifyBrk(ByVal l As VStudioWDLL.Lavorazione) Handles Processing.VerifyBreak
        ' Torretta 11 is switched on before the warning window and off after it. If the window's
        ' ReturnValue is -1, the run ends.
        Torretta(11, True)
        Dim newFrm As New frmMessaggiCaricatore With {.Mess = MLingua(118, "*Verify Break"), .PosizionaCambioTesta = True}
        newFrm.ApriPerWarning(True)
        Torretta(11, False)
        If newFrm.ReturnValue = -1 Then
            cmdEndSub(True)
        End If
    End Sub

    Private Sub ColoraBloccaggi(ByVal l As VStudioWDLL.Lavorazione, ByVal DaAbbassare As List(Of Integer), ByVal stazione As VStudioClass.EnumClass.Stazioni) Handles Processing.GraficaBloccaggi
        ' The flag is cleared first, so it stays False when clamps are not "BOTTONI" or when bar
        ' clamps are on.
        BloccaggiDaAbbassare = False
        If Machine.TipoBloccaggi.ToUpper = "BOTTONI" And BarClampsON = False Then
            Dim BrushColor As String = ""
            ' Selects the highlight colour for the current theme. It is used to reset ellipses
            ' that are not being lowered.
            Select Case Vsettings.ColorTheme.ToUpper
                Case "RED" : BrushColor = "#FFFF5E00"
                Case "BLUE" : BrushColor = "#FF00ADFF"
                Case "GREEN" : BrushColor = "#FFB0C81D"
                Case "WHITE" : BrushColor = "#FFFFFFFF"
                Case "YELLOW" : BrushColor = "#FFE0B509"
            End Select

            For Each obj As UIElement In frmC.canvasPP.Children
                If obj.GetType.Name.ToUpper = "ELLIPSE" Then
                    ' An ellipse whose Tag is in the list turns red. Other ellipses are reset to
                    ' the theme colour only for the SX station, so for DX they keep their earlier
                    ' fill.
                    If DaAbbassare.Contains(CType(obj, System.Windows.Shapes.Ellipse).Tag) Then
                        CType(obj, System.Windows.Shapes.Ellipse).Fill = New SolidColorBrush(System.Windows.Media.Colors.Red)
                    ElseIf stazione = VStudioClass.EnumClass.Stazioni.SX Then
                        CType(obj, System.Windows.Shapes.Ellipse).Fill = New SolidColorBrush(Utility.Hex2RGB(BrushColor))
                    End If
                End If

                If obj.GetType.Name.ToUpper = "IMAGE" Then
                    ' Image tags lose their "N" before the lookup. For example, tag "N5" becomes
                    ' "5" and matches 5 in the list. A matched image gets a black pen, and for SX
                    ' the others get a transparent one.
                    If DaAbbassare.Contains(CType(obj, Image).Tag.ToString.Replace("N", "")) Then
                        Dim img As Image = CType(obj, Image)
                        ' The cast chain expects each image to be a DrawingImage whose first child
                        ' group holds a GeometryDrawing first. A different structure throws an
                        ' InvalidCastException.
                        CType(CType(CType(CType(img.Source, DrawingImage).Drawing, DrawingGroup).Children(0), DrawingGroup).Children(0), GeometryDrawing).Pen = New Pen(New SolidColorBrush(Colors.Black), 1)
                    ElseIf stazione = VStudioClass.EnumClass.Stazioni.SX Then
                        Dim img As Image = CType(obj, Image)
                        CType(CType(CType(CType(img.Source, DrawingImage).Drawing, DrawingGroup).Children(0), DrawingGroup).Children(0), GeometryDrawing).Pen = New Pen(New SolidColorBrush(Colors.Transparent), 1)
                    End If
                End If
            Next

            ' Set to True when at least one clamp is to be lowered.
            If DaAbbassare.Count > 0 Then BloccaggiDaAbbassare = True
        End If
    End Sub

    Private Sub RimuoviNumeroBloccaggi()
        ' Hides the outline of every image whose tag starts with "N", whatever list was last
        ' applied.
        For Each obj As UIElement In frmC.canvasPP.Children
            If obj.GetType.Name.ToUpper = "IMAGE" Then
                If CType(obj, Image).Tag.ToString.StartsWith("N") Then
                    Dim img As Image = CType(obj, Image)
                    CType(CType(CType(CType(img.Source, DrawingImage).Drawing, DrawingGroup).Children(0), DrawingGroup).Children(0), GeometryDrawing).Pen = New Pen(New SolidColorBrush(Colors.Transparent), 1)
                End If
            End If
        Next
    End Sub

    Private Sub lstMessSource(ByVal l As VStudioWDLL.Lavorazione, ByVal hconf As VStudioWDLL.HeadsConfig) Handles Processing.SetlstMessSource
        frmC.lstvMess.ItemsSource = hconf.HeadsConfiguration
    End Sub

    Private Sub AggiornaPezzi(ByVal l As VStudioWDLL.Lavorazione, ByVal n As Integer) Handles Processing.AggiornaContaPezzi
        ' Adds n to the active station's counter. CInt needs the label to hold a number; for
        ' example, "3" plus 2 shows 5.
        If StazioneAttiva = VStudioClass.EnumClass.Stazioni.SX Then
            lblCounterPezziL.Content = CInt(lblCounterPezziL.Content) + n
        Else
            lblCounterPezziR.Content = CInt(lblCounterPezziR.Content) + n
        End If
    End Sub

    Private Sub RefreshProgBar(ByVal l As VStudioWDLL.Lavorazione) Handles Processing.RefreshProgBar
        ' Appends ".." on each event until the text reaches 80 characters, then starts again from
        ' "..". For example, after 40 events the text is 80 long and the next event resets it.
        If lblBar.Content.ToString.Length >= 80 Then
            lblBar.Content = ".."
        Else
            lblBar.Content = lblBar.Content & ".."
        End If
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub PausaFP(ByVal l As VStudioWDLL.Lavorazione) Handles Processing.PausaFinePezzoEvent
        ' Pausing at the end of a piece reuses frmC's stop-button handler, passing cmdStop as the
        ' sender.
        frmC.cmdStop_Click(cmdStop, Nothing)
    End Sub

    Private Sub VisualizzaMessaggioAspiratore(ByVal l As VStudioWDLL.Lavorazione) Handles Processing.MessaggioAspiratore
        SetActiveMessageGrid(TabItemAspiratore)
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub VisualizzaTabitemMessaggi(ByVal l As VStudioWDLL.Lavorazione) Handles Processing.SelectTabItemMessLav
        SetActiveMessageGrid(TabItemMessLav)
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub GestisciEccezioneCNC(ByVal myex As VStudioWDLL.CNCException)
        ' Shows a CNC error as a description plus a message on two lines and enables the window
        ' again. No Handles clause connects this method to an event.
        SetActiveMessageGrid(TabItemError)
        lblErr1.Content = myex.Description
        lblErr2.Content = myex.Message
        lblErr2.Visibility = Windows.Visibility.Visible
        Me.IsEnabled = True
    End Sub

    Private Sub GestisciEccezione(ByVal l As VStudioWDLL.Lavorazione, ByVal myex As System.Exception) Handles Processing.EccezioneGenerica
        SetActiveMessageGrid(TabItemError)
        ' Mid is 1-based, so starting at LastIndexOf + 2 keeps the text just after the last
        ' backslash. For example, a backslash at index 10 means starting at character 12. With no
        ' backslash, LastIndexOf gives -1, Mid starts at 1, and the whole trace is shown.
        lblErr1.Content = myex.Message & " " & Mid(myex.StackTrace, myex.StackTrace.LastIndexOf("\") + 2)
        lblErr1.FontSize = 12
        ' Generic errors use one line at a smaller font and hide lblErr2. GestisciEccezioneCNC
        ' shows lblErr2 again but does not set the font size back.
        lblErr2.Visibility = Windows.Visibility.Hidden
        Me.IsEnabled = True
    End Sub

    Private Sub IniLav1(ByVal l As VStudioWDLL.Lavorazione) Handles Processing.InizioLavorazione1
        ' Start and End stay disabled from this event until InizioLavorazione3 re-enables them.
        grdAlertProf.Visibility = Windows.Visibility.Collapsed
        lblMessVarie.Visibility = Windows.Visibility.Visible
        cmdStart.IsEnabled = False
        cmdEnd.IsEnabled = False
    End Sub

    Private Sub IniLav2(ByVal l As VStudioWDLL.Lavorazione) Handles Processing.InizioLavorazione2
        lblMessVarie.Content = MLingua(75, "wait...")
    End Sub

    Private Sub setLayerlbl(ByVal l As VStudioWDLL.Lavorazione, ByVal sxval As Integer, ByVal dxval As Integer) Handles Processing.SetLayerLable
        ' A negative value leaves that side's label unchanged, so one event can update a single
        ' side.
        If sxval >= 0 Then lblLaySx.Content = sxval
        If dxval >= 0 Then lblLayDx.Content = dxval
        CallDoEvents()
    End Sub

    Private Sub setLayerLblVis(ByVal l As VStudioWDLL.Lavorazione, ByVal value As System.Windows.Visibility) Handles Processing.SetLayerLableVisibility
        lblLayDx.Visibility = value
        lblLaySx.Visibility = value
        CallDoEvents()
    End Sub

    Private Sub SetsldSpeed(ByVal l As VStudioWDLL.Lavorazione, ByVal value As Integer) Handles Processing.SetsldSpeedValue
        frmC.sldSpeedControl.Value = value
        CallDoEvents()
    End Sub

    Private Sub IniLav3(ByVal l As VStudioWDLL.Lavorazione) Handles Processing.InizioLavorazione3
        cmdStart.IsEnabled = True
        cmdEnd.IsEnabled = True
    End Sub

    Private Sub StartP(ByVal l As VStudioWDLL.Lavorazione) Handles Processing.PremutoStart
        ' Locks the manual movement and tool-change buttons during the run. FineLav1 unlocks the
        ' same six buttons.
        cmdCambioTesta.IsEnabled = False
        cmdChangeBlade.IsEnabled = False
        cmdToLeft.IsEnabled = False
        cmdToRight.IsEnabled = False
        cmdTo0Y.IsEnabled = False
        cmdUpY.IsEnabled = False
    End Sub

    Private Sub StopEnab(ByVal l As VStudioWDLL.Lavorazione, ByVal v As Boolean) Handles Processing.EnableStop
        ' The button gets both logical focus and keyboard focus, so the keyboard acts on Stop.
        If v = True Then
            cmdStop.IsEnabled = True
            cmdStopFP.IsEnabled = True
            cmdStop.Focus()
            System.Windows.Input.Keyboard.Focus(cmdStop)
        Else
            cmdStop.IsEnabled = False
            cmdStopFP.IsEnabled = False
        End If
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub Start(ByVal l As VStudioWDLL.Lavorazione, ByVal v As Boolean) Handles Processing.EnableStart
        If v = True Then
            cmdStart.IsEnabled = True
            ' The dispatcher is pumped between the two focus calls, after the button has been
            ' enabled.
            cmdStart.Focus()
            DoEvents(Me.Dispatcher)
            System.Windows.Input.Keyboard.Focus(cmdStart)
        Else
            cmdStart.IsEnabled = False
        End If
        DoEvents(Me.Dispatcher)
    End Sub


    Private Sub MainFormEnable(ByVal l As VStudioWDLL.Lavorazione, ByVal v As Boolean) Handles Processing.EnableMainForm
        Me.IsEnabled = v
    End Sub

    Private Sub FineLav1(ByVal l As VStudioWDLL.Lavorazione) Handles Processing.FineLavorazione1
        cmdCambioTesta.IsEnabled = True
        cmdChangeBlade.IsEnabled = True
        cmdToLeft.IsEnabled = True
        cmdToRight.IsEnabled = True
        cmdTo0Y.IsEnabled = True
        cmdUpY.IsEnabled = True
    End Sub

    Private Sub ShowMessVarie(ByVal l As VStudioWDLL.Lavorazione, ByVal m As String) Handles Processing.MessVarie
        lblMessVarie.Content = m
    End Sub

    Private Sub EndSub(ByVal l As VStudioWDLL.Lavorazione, ByVal v As Boolean) Handles Processing.CallEndSub
        cmdEndSub(v)
    End Sub

    Private Sub setMeState(ByVal l As VStudioWDLL.Lavorazione, ByVal value As Integer) Handles Processing.MainWindowsState
        ' The integer is converted to the WindowState enumeration.
        Me.WindowState = value
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub setRoxyInCorso(ByVal l As VStudioWDLL.Lavorazione, ByVal value As Integer) Handles Processing.RoxyInCorso
        RoxyInCorso = value
    End Sub

    Private Sub showMessageLav(ByVal l As VStudioWDLL.Lavorazione, ByVal m As VStudioWDLL.MessaggioLavorazione) Handles Processing.VisualizzaMessaggioLavorazione
        Dim newWin As New WMessaggioLavorazione(m) : newWin.Show(Me)
    End Sub

    Private Sub EnableObj(ByVal l As VStudioWDLL.Lavorazione, ByVal objNames As String, ByVal v As Boolean) Handles Processing.EnableObj
        ' The names are split on commas and not trimmed, so they must not contain spaces. Names
        ' that are not found are skipped, and IsEnabled is set by late binding on whatever object
        ' FindName returns.
        Dim objSplit() As String = objNames.Split(",")
        Dim tmp As Object
        For i = 0 To objSplit.Count - 1
            tmp = Me.FindName(objSplit(i))
            If tmp IsNot Nothing Then
                tmp.IsEnabled = v
                DoEvents(Me.Dispatcher)
            End If
        Next
    End Sub

    Private Sub TabItemSelection(ByVal l As VStudioWDLL.Lavorazione, ByVal tc As String, ByVal ti As String)
        ' No Handles clause connects this method to an event. If the tab control name is not
        ' found, the assignment throws.
        Dim wTabControl As System.Windows.Controls.TabControl = Me.FindName(tc)
        Dim wTabItem As System.Windows.Controls.TabItem = Me.FindName(ti)
        wTabControl.SelectedItem = wTabItem
    End Sub

    Private Sub ObjVisibility(ByVal l As VStudioWDLL.Lavorazione, ByVal objNames As String, ByVal v As Windows.Visibility) Handles Processing.SetObjVisibility
        ' Works like EnableObj but sets Visibility instead of IsEnabled, with the same
        ' comma-separated name rules.
        Dim objSplit() As String = objNames.Split(",")
        Dim tmp As Object
        For i = 0 To objSplit.Count - 1
            tmp = Me.FindName(objSplit(i))
            If tmp IsNot Nothing Then
                tmp.Visibility = v
                DoEvents(Me.Dispatcher)
            End If
        Next
    End Sub

#End Region

End Class
