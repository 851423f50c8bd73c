' Handles the cutting window's operator actions and the processing object's events, mostly by
' switching which message panel is shown. It also recalculates the outside-cut X/Y clearance
' fields for the left or right station and resumes a stopped job by reloading settings before
' calling Processing.Cut. It drives the sheet feeder by sending PLC commands and polling
' PlcResponse until a result code arrives. The code shares the Processing object, the frmC
' controls, ListaPassDaLavorare and PlcResponse. SetActiveMessageGrid is the single point that
' makes one panel visible. When it moves to the start panel, it also asks the PLC whether a resume
' is possible.
#Region "Imports"

Imports System.Windows
Imports System.Threading
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.IO
Imports System.Xml.Serialization
Imports VStudioClass
Imports System.Windows.Media.Animation
Imports System.Windows.Input
Imports System.Media
Imports VStudioClass.NativeMethods

#End Region

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Private Method"

    ''' <summary>
    ''' Mirrors the start button's enabled state into the processing object. Changes made while
    ''' Processing is Nothing are not recorded, so the flag only starts tracking once a processing
    ''' object exists.
    ''' </summary>
    Private Sub cmdStart_IsEnabledChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles cmdStart.IsEnabledChanged
        If Processing IsNot Nothing Then
            Processing._cmdStartEnabled = cmdStart.IsEnabled
        End If
    End Sub

    ''' <summary>
    ''' Pumps the dispatcher both before and after switching to the clamp-lowering panel, so pending
    ''' UI work runs on each side of the panel change.
    ''' </summary>
    Private Sub MessBloccaggi(ByVal l As Lavorazione) Handles Processing.MessaggioBloccaggi
        DoEvents(Me.Dispatcher)
        SetActiveMessageGrid(TabItemAbbassa)
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Shows the pressure text from the processing event as received, with no conversion or
    ''' formatting.
    ''' </summary>
    Private Sub VisualizzaPressione(ByVal l As Lavorazione, ByVal v As String) Handles Processing.Pressione
        frmC.lblPressione.Content = v
    End Sub

    ''' <summary>
    ''' Same dispatcher-pump-then-switch pattern as the clamp message, here for the panel shown
    ''' while waiting for vacuum.
    ''' </summary>
    Private Sub MessAttesaVuoto(ByVal l As Lavorazione) Handles Processing.MessaggioAttesaVuoto
        DoEvents(Me.Dispatcher)
        SetActiveMessageGrid(TabItemAttesaVuoto)
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Same pattern again, for the vacuum panel.
    ''' </summary>
    Private Sub MessVuoto(ByVal l As Lavorazione) Handles Processing.MessaggioVuoto
        DoEvents(Me.Dispatcher)
        SetActiveMessageGrid(TabItemVuoto)
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Lets dispatcher pumping be called without passing the dispatcher.
    ''' </summary>
    Private Sub DoEv()
        DoEvents(Me.Dispatcher)
    End Sub


    ''' <summary>
    ''' staz 0 selects the left station; any other value takes the right-station branch. The X and
    ''' Y fields are only changed when outside cut is checked, and are only calculated for modes 0
    ''' and 4; any other mode sets them to 0.
    ''' </summary>
    Public Sub ImpostaDistanzeEsterna(ByVal staz As EnumClass.Stazioni)
        ' With no frmC there are no controls to read or fill. In that case the working pass list
        ' and the layer list are left untouched too.
        If frmC Is Nothing Then Exit Sub
        ' RadiusS1 and RadiusS are always overwritten for each line before use. yWaste and XWaste
        ' start at 0 and keep the largest shortfall found over every line of every nesting level.
        Dim RadiusS1 As Double = 100000
        Dim RadiusS As Double = 100000
        Dim yWaste As Double = 0
        Dim XWaste As Double = 0
        If staz = 0 Then
            'calcolo sx
            TipoTaglioToCut = -1
            ' Fills the layer list for station 0, then rebuilds the working pass list from the
            ' left passes before any cut lines are asked for.
            LavorazioneShared.RiempiListaLayerDaLavorare(0)

            ListaPassDaLavorare.Clear()
            For Each p As WPassepartout In ListaPassLeft
                ListaPassDaLavorare.Add(p)
            Next


            If frmC.cbxOutsidecut.IsChecked Then
                If frmC.cboOutMode.Items.Count > 0 AndAlso (frmC.cboOutMode.SelectedIndex = 0 Or frmC.cboOutMode.SelectedIndex = 4) Then
                    ' Walks the nesting levels from MaxNesting down to 0. LayerToCut is reset to
                    ' MaxCuttingLayer before each request for that level's outside cut lines on
                    ' station 0 with the selected mode.
                    For nesting As Integer = MaxNesting() To 0 Step -1
                        LavorazioneShared.LayerToCut = LavorazioneShared.MaxCuttingLayer()
                        Dim lstL As List(Of System.Windows.Media.LineGeometry) = NewLavorazioneClass.DeterminaTagliEsterniTradizionali(nesting, 0, frmC.cboOutMode.SelectedIndex)
                        For isb As Integer = 0 To lstL.Count - 1
                            ' Both endpoints are passed through Utility.Millimetri and written
                            ' back into the geometry objects of the returned list before they are
                            ' compared with tool and stop distances.
                            lstL(isb).StartPoint = New Point(Utility.Millimetri(lstL(isb).StartPoint.X), Utility.Millimetri(lstL(isb).StartPoint.Y))
                            lstL(isb).EndPoint = New Point(Utility.Millimetri(lstL(isb).EndPoint.X), Utility.Millimetri(lstL(isb).EndPoint.Y))
                            ' For the Y check, a direction from 90 to 270 inclusive uses the CW
                            ' border distance plus the CW stop distance; any other direction uses
                            ' the CCW pair. Example: clearance 12 and StartPoint.Y 5 give a yWaste
                            ' of at least 7.
                            If VStudioClass.Utility.Direzione(lstL(isb).StartPoint, lstL(isb).EndPoint) >= 90 And VStudioClass.Utility.Direzione(lstL(isb).StartPoint, lstL(isb).EndPoint) <= 270 Then
                                RadiusS1 = GetToolByCode(TestaPerEsterna(0)).BorderDistancesCW + Machine.DistanzaBattutaCW
                            Else
                                RadiusS1 = GetToolByCode(TestaPerEsterna(0)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                            End If

                            If lstL(isb).StartPoint.Y < RadiusS1 Then
                                yWaste = Math.Max(yWaste, RadiusS1 - lstL(isb).StartPoint.Y)
                            End If
                            If lstL(isb).EndPoint.Y < RadiusS1 Then
                                yWaste = Math.Max(yWaste, RadiusS1 - lstL(isb).EndPoint.Y)
                            End If

                            ' For the X check, the CW pair applies when the direction is from 180
                            ' to 360 or exactly 0. Example: RadiusS 12 and EndPoint.X 3 raise
                            ' XWaste to at least 9.
                            If (VStudioClass.Utility.Direzione(lstL(isb).StartPoint, lstL(isb).EndPoint) >= 180 And VStudioClass.Utility.Direzione(lstL(isb).StartPoint, lstL(isb).EndPoint) <= 360) Or VStudioClass.Utility.Direzione(lstL(isb).StartPoint, lstL(isb).EndPoint) = 0 Then
                                RadiusS = GetToolByCode(TestaPerEsterna(0)).BorderDistancesCW + Machine.DistanzaBattutaCW
                            Else
                                RadiusS = GetToolByCode(TestaPerEsterna(0)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                            End If
                            If lstL(isb).StartPoint.X < RadiusS Then
                                XWaste = Math.Max(XWaste, RadiusS - lstL(isb).StartPoint.X)
                            End If
                            If lstL(isb).EndPoint.X < RadiusS Then
                                XWaste = Math.Max(XWaste, RadiusS - lstL(isb).EndPoint.X)
                            End If
                        Next
                    Next



                    ' Each shown value is never below the CW clearance, even when no line fell
                    ' short. Example: yWaste 0 with clearance 12 shows 12. The value is converted
                    ' from mm and formatted with VSettings.FormatString.
                    frmC.updDistY.Text = Format(Utility.ConvertUM("mm", Math.Max(yWaste, GetToolByCode(TestaPerEsterna(0)).BorderDistancesCW + Machine.DistanzaBattutaCW)), VSettings.FormatString)
                    frmC.updDistX.Text = Format(Utility.ConvertUM("mm", Math.Max(XWaste, GetToolByCode(TestaPerEsterna(0)).BorderDistancesCW + Machine.DistanzaBattutaCW)), VSettings.FormatString)
                Else
                    ' An empty mode list, or any mode other than 0 and 4, zeroes both distance
                    ' fields.
                    frmC.updDistX.Text = 0
                    frmC.updDistY.Text = 0
                End If
            End If


        Else
            'calcolo dx
            TipoTaglioToCut = -1
            ' The right station follows the same steps as the left with station index 1, the right
            ' pass list, cboOutMode1 and TestaPerEsterna(1).
            LavorazioneShared.RiempiListaLayerDaLavorare(1)
            ListaPassDaLavorare.Clear()
            For Each p As WPassepartout In ListaPassRight
                ListaPassDaLavorare.Add(p)
            Next


            If frmC.cbxOutsideCut1.IsChecked Then
                If frmC.cboOutMode1.Items.Count > 0 AndAlso (frmC.cboOutMode1.SelectedIndex = 0 Or frmC.cboOutMode1.SelectedIndex = 4) Then
                    For nesting As Integer = MaxNesting() To 0 Step -1
                        LavorazioneShared.LayerToCut = LavorazioneShared.MaxCuttingLayer()
                        Dim lstL As List(Of System.Windows.Media.LineGeometry) = NewLavorazioneClass.DeterminaTagliEsterniTradizionali(nesting, 1, frmC.cboOutMode1.SelectedIndex)
                        For isb As Integer = 0 To lstL.Count - 1
                            lstL(isb).StartPoint = New Point(Utility.Millimetri(lstL(isb).StartPoint.X), Utility.Millimetri(lstL(isb).StartPoint.Y))
                            lstL(isb).EndPoint = New Point(Utility.Millimetri(lstL(isb).EndPoint.X), Utility.Millimetri(lstL(isb).EndPoint.Y))
                            If VStudioClass.Utility.Direzione(lstL(isb).StartPoint, lstL(isb).EndPoint) >= 90 And VStudioClass.Utility.Direzione(lstL(isb).StartPoint, lstL(isb).EndPoint) <= 270 Then
                                RadiusS1 = GetToolByCode(TestaPerEsterna(1)).BorderDistancesCW + Machine.DistanzaBattutaCW
                            Else
                                RadiusS1 = GetToolByCode(TestaPerEsterna(1)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                            End If
                            If lstL(isb).StartPoint.Y < RadiusS1 Then
                                yWaste = Math.Max(yWaste, RadiusS1 - lstL(isb).StartPoint.Y)
                            End If
                            If lstL(isb).EndPoint.Y < RadiusS1 Then
                                yWaste = Math.Max(yWaste, RadiusS1 - lstL(isb).EndPoint.Y)
                            End If
                            ' On the right, a direction from 0 to 180 selects the CW pair. The X
                            ' gap is measured back from Machine.X_ZeroPezzoDX. Example: zero 3000,
                            ' x 2995, RadiusS 12 gives a gap of 5, so XWaste becomes at least 7.
                            If (VStudioClass.Utility.Direzione(lstL(isb).StartPoint, lstL(isb).EndPoint) >= 0 And VStudioClass.Utility.Direzione(lstL(isb).StartPoint, lstL(isb).EndPoint) <= 180) Then
                                RadiusS = GetToolByCode(TestaPerEsterna(1)).BorderDistancesCW + Machine.DistanzaBattutaCW
                            Else
                                RadiusS = GetToolByCode(TestaPerEsterna(1)).BorderDistancesCCW + Machine.DistanzaBattutaCCW
                            End If
                            If Machine.X_ZeroPezzoDX - lstL(isb).StartPoint.X < RadiusS Then
                                XWaste = Math.Max(XWaste, RadiusS - (Machine.X_ZeroPezzoDX - lstL(isb).StartPoint.X))
                            End If
                            If Machine.X_ZeroPezzoDX - lstL(isb).EndPoint.X < RadiusS Then
                                XWaste = Math.Max(XWaste, RadiusS - (Machine.X_ZeroPezzoDX - lstL(isb).EndPoint.X))
                            End If
                        Next
                    Next


                    ' Uses the same CW lower bound as the left station, but the format is the
                    ' fixed "0.00" rather than VSettings.FormatString.
                    frmC.updDistY1.Text = Format(Utility.ConvertUM("mm", Math.Max(yWaste, GetToolByCode(TestaPerEsterna(1)).BorderDistancesCW + Machine.DistanzaBattutaCW)), "0.00")
                    frmC.updDistX1.Text = Format(Utility.ConvertUM("mm", Math.Max(XWaste, GetToolByCode(TestaPerEsterna(1)).BorderDistancesCW + Machine.DistanzaBattutaCW)), "0.00")

                Else
                    frmC.updDistX1.Text = 0
                    frmC.updDistY1.Text = 0
                End If
            End If

        End If
        ' Runs for both stations, including when outside cut is unchecked.
        frmC.ImpostaTipoTaglioEsterno()
    End Sub
    ''' <summary>
    ''' Snapshots the 12 layers' enable, face-down and material-code controls for each station into
    ''' six lists, where index 0 holds layer 1. Each list is cleared first so repeated calls do not
    ''' append a second set.
    ''' </summary>
    Private Sub LayerSettingsToList()
        _LayerDaLavorareSX.Clear()
        _LayerDaLavorareDX.Clear()
        _LayerFaceDownSX.Clear()
        _LayerFaceDownDX.Clear()
        _MatCodeSX.Clear()
        _MatCodeDX.Clear()
        For ila As Integer = 1 To 12
            _LayerDaLavorareSX.Add(LayerGetObject("CBOLEN", ila, 0).ischecked)
            _LayerDaLavorareDX.Add(LayerGetObject("CBOLEN", ila, 1).ischecked)
            _LayerFaceDownDX.Add(LayerGetObject("CBOLREV", ila, 1).ischecked)
            _LayerFaceDownSX.Add(LayerGetObject("CBOLREV", ila, 0).ischecked)
            _MatCodeSX.Add(LayerGetObject("TXTL", ila, 0).text)
            _MatCodeDX.Add(LayerGetObject("TXTL", ila, 1).text)
        Next
    End Sub
    Private Sub cmdResume_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdResume.Click
        ' Axes are zeroed before the reload. Tools, corrections, accessories, materials and
        ' machine data are then reloaded from the settings folder in this order.
        LavorazioneShared.AzzeramentoAssi()
        ' Any failure while reloading tools, materials or machine data is shown to the operator,
        ' and the resume does not continue.
        Try
            ListaTools = Tools.LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)
            ParametriMacchina.LoadDetTool()
            ListaToolsCorrections = ToolCorrections.LoadFromFile(PathSettings & "\settings\toolcorrections.xml")
            ListaToolAccessories = ToolAccessories.LoadFromFile(PathSettings & "\settings\toolaccessories.xml", "")
            ParametriMacchina.LoadMat()
            ParametriMacchina.loadMatDet()
            UpdateMachine()
            If SysInfo.Inizialized Then
                ' System info is written back only when it has been initialized.
                SysInfo.WriteXML(PathSettings & "\settings\SystemInfo.xml")
            End If
            SetFixedToolAccessory()

        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try

        ' These values are set only after a successful reload. Vacuum need is recomputed, the
        ' vacuum-off and probing flags are cleared, and the job is marked resumed and not stopped
        ' before the processing panel is shown and Cut is called.
        VacuumNeeded = LavorazioneShared.VacuumRichiesto()
        VacuumOFF = False
        GiaTastato = False

        Resumed = True
        Stopped = False


        SetActiveMessageGrid(TabItemMessLav)
        Processing.Cut()

    End Sub
    ''' <summary>
    ''' Hides the resume button. The PLC is only told to reset the resume when PLCBy is 1. Errors
    ''' from that command are ignored, so the button stays hidden either way.
    ''' </summary>
    Private Sub ResetResume()
        cmdResume.Visibility = Windows.Visibility.Hidden
        If Machine.PLCBy = 1 Then
            Try
                OutCommand("RESETRESUME", False)
            Catch ex As Exception

            End Try
        End If
    End Sub
    Private Sub cmdBArClamp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdBArClamp.Click
        ' The current state is read from the button image. A source containing "button.ico" means
        ' clamps are off, so this click turns them on.
        Dim btnsrc As System.Windows.Controls.Image = CType(CType(sender, System.Windows.Controls.Button).Content, System.Windows.Controls.Image)
        If btnsrc.Source.ToString.Contains("button.ico") Then
            Dim uri As New System.Uri("immagini\barc.ico", UriKind.Relative)
            imgBc.Source = New BitmapImage(uri)
            BarClampsON = True
            ' The state is kept as BC-ON or BC-OFF in _barclamps.ini beside the executable. Only
            ' switching on calls RimuoviNumeroBloccaggi, while switching off asks the operator to
            ' remove the pin clamps.
            IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\_barclamps.ini", "BC-ON")
            RimuoviNumeroBloccaggi()
        Else
            Dim uri As New System.Uri("immagini\button.ico", UriKind.Relative)
            imgBc.Source = New BitmapImage(uri)
            BarClampsON = False
            IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\_barclamps.ini", "BC-OFF")
            MsgBox(SharedLingua.MLingua(105, "*Remove all pin clamps"))

        End If
        ' Toggling clamps changes the usable area, so the canvas size, the outside cut type, both
        ' stations' distances and every pass drawing are recomputed in this order.
        CalcolaCanvasSize()
        ImpostaTipoTaglioEsterno()
        ImpostaDistanzeEsterna(EnumClass.Stazioni.Sinistra)
        ImpostaDistanzeEsterna(EnumClass.Stazioni.Destra)
        RedrawAllPass(2)

    End Sub

    Private Sub lblErr2_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblErr2.MouseDoubleClick
        ' Double-clicking the error label copies its text to the clipboard.
        System.Windows.Clipboard.SetText(lblErr2.Content.ToString())
    End Sub

    ''' <summary>
    ''' Ritorna 1 se la procedura va a buon fine
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CaricamentoFoglio() As Integer
        ' Sends Chr(16) and zeroes the axes before building the load command.
        OutCommand(Chr(16), False)
        AzzeramentoAssi()
        Dim codicecaricatot As String = ""
        ' Builds "M46 a b", where a is 1 when FeederBasculaMDB is set and b is 1 when
        ' ExtraCorsaScarico is set. Example: both set gives "M46 1 1".
        If FeederConfig.FeederBasculaMDB Then
            codicecaricatot = "M46 1"
        Else
            codicecaricatot = "M46 0"
        End If
        If FeederConfig.ExtraCorsaScarico Then
            codicecaricatot = codicecaricatot & " 1"
        Else
            codicecaricatot = codicecaricatot & " 0"
        End If


        OutCommand(codicecaricatot, False)

        ' Each "|" polls the PLC. The loop repeats while the reply, with "$" removed and read by
        ' Val, is 0. Each pass waits, pumps the dispatcher and polls again, and returns 1 at once
        ' if LavorazioneON turns false.
        OutCommand("|", False)

        While Val(PlcResponse.ToString.ToUpper.Replace("$", "")) = 0
            Delay(1)
            If Not LavorazioneON Then
                Return 1
            End If
            DoEvents(Me.Dispatcher)

            OutCommand("|", False)
        End While
        ' Code 1 returns 1. Codes 2, -2, -3 and -9 open a warning dialog and return its
        ' ReturnValue, and only code 2 maps -1 to -2. Codes -1, -4, -5 and -6 throw CNCException
        ' 41 with a localized text. Any other nonzero code matches no case, so the function
        ' returns Integer's default 0.
        Select Case Val(PlcResponse.ToString.ToUpper.Replace("$", ""))
            Case 1 'RITTO
                Return 1
            Case 2 ' manca carta
                Dim frm As New frmMessaggiCaricatore
                frm.Mess = SharedLingua.MLingua(110, "Mancanza Carta")
                frm.ApriPerWarning(False)
                If frm.ReturnValue = -1 Then Return -2

                Return frm.ReturnValue ' 1 arrivato, 0 uscito
            Case -1 'emergenza FC
                Throw New CNCException(41, "", SharedLingua.MLingua(111, "Emergenza FC superiore"))
            Case -2 ' troppa carta
                Dim frm As New frmMessaggiCaricatore
                frm.Mess = SharedLingua.MLingua(112, "Troppa Carta")
                frm.ApriPerWarning(False)
                Return frm.ReturnValue ' 1 arrivato, 0 uscito
            Case -3 'caricatore in manuale
                Dim frm As New frmMessaggiCaricatore
                frm.Mess = SharedLingua.MLingua(113, "Caricatore in manuale")
                frm.ApriPerWarning(False)
                Return frm.ReturnValue ' 1 arrivato, 0 uscito
            Case -4 'timeout
                Throw New CNCException(41, "", SharedLingua.MLingua(114, "Timeout"))
            Case -5 'perdita foglio
                'In questo caso ricevo un -5 se il foglio determinato come buono è caduto dopo il lavaggio. Cmq vado in discarico.
                'ora alzo una eccezione..
                Throw New CNCException(41, "", SharedLingua.MLingua(115, "Perdita Foglio"))
            Case -6
                Throw New CNCException(41, "", SharedLingua.MLingua(116, "Emergenza Esterna Ciclo Carico"))
            Case -9
                Dim frm As New frmMessaggiCaricatore
                frm.Mess = SharedLingua.MLingua(117, "*Pompa spenta")
                frm.ApriPerWarning(False)
                Return frm.ReturnValue ' 1 arrivato, 0 uscito
        End Select
    End Function

    ''' <summary>
    ''' Turning automatic loading on shows the feeder configuration and pause buttons and enables
    ''' the sheet count. Marking the event handled stops it from routing further.
    ''' </summary>
    Private Sub chkCaricaAuto_Checked(sender As Object, e As RoutedEventArgs) Handles chkCaricaAuto.Checked
        cmdConfigFeeder.Visibility = Windows.Visibility.Visible
        updSheets.IsEnabled = True
        cmdStopFF.Visibility = Windows.Visibility.Visible
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Turning it off disables the sheet count. The pause button is collapsed and frees its layout
    ''' space, while the configuration button is only hidden and keeps its space.
    ''' </summary>
    Private Sub chkCaricaAuto_UnChecked(sender As Object, e As RoutedEventArgs) Handles chkCaricaAuto.Unchecked
        updSheets.IsEnabled = False
        cmdConfigFeeder.Visibility = Windows.Visibility.Hidden
        cmdStopFF.Visibility = Windows.Visibility.Collapsed
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Leaves exactly one panel visible by collapsing all nine and then showing gr. firstseton is
    ''' true only when the start panel was collapsed before this call.
    ''' </summary>
    Public Sub SetActiveMessageGrid(ByVal gr As System.Windows.Controls.Grid)
        Dim firstseton As Boolean = False
        If TabItemIniLav.Visibility = Windows.Visibility.Collapsed Then firstseton = True
        TabItemIniLav.Visibility = Windows.Visibility.Collapsed
        TabItemMessLav.Visibility = Windows.Visibility.Collapsed
        TabItemError.Visibility = Windows.Visibility.Collapsed
        TabItemConnection.Visibility = Windows.Visibility.Collapsed
        TabItemAbbassa.Visibility = Windows.Visibility.Collapsed
        TabItemVuoto.Visibility = Windows.Visibility.Collapsed
        TabItemAspiratore.Visibility = Windows.Visibility.Collapsed
        TabItemAttesaVuoto.Visibility = Windows.Visibility.Collapsed
        TabItemSplash.Visibility = Windows.Visibility.Collapsed
        gr.Visibility = Windows.Visibility.Visible

        ' The resume query runs only on a change to the start panel, not when the start panel is
        ' requested while already visible.
        If gr Is TabItemIniLav And firstseton Then
            Try
                If Machine.GestioneResume Then
                    ' With GestioneResume on, the PLC is asked with "%81 Q243". A reply above 0,
                    ' after removing "$", shows the resume button. Any exception, including a
                    ' reply CInt cannot parse, hides the button.
                    PlcRetVal = CallTxCnc("%81 Q243" & vbCr, PlcResponse)
                    If CInt(PlcResponse.ToString.Replace("$", "")) > 0 Then
                        cmdResume.Visibility = Windows.Visibility.Visible
                    Else
                        cmdResume.Visibility = Windows.Visibility.Hidden
                    End If
                Else
                    cmdResume.Visibility = Windows.Visibility.Hidden
                End If
            Catch ex As Exception
                cmdResume.Visibility = Windows.Visibility.Hidden
            End Try

        End If
    End Sub
    Private Function IsActiveMessageGrid(ByVal gr As System.Windows.Controls.Grid) As Boolean
        ' Hidden and Collapsed both count as not active.
        Return CBool(gr.Visibility = Windows.Visibility.Visible)
    End Function
    Private Sub cmdConfigFeeder_Click(sender As Object, e As RoutedEventArgs) Handles cmdConfigFeeder.Click
        ' Opens the feeder configuration modally and does not read any result afterwards.
        Dim frm As New frmConfigCaricatore
        frm.ShowDialog()
    End Sub
    Private Sub cmdStopFF_Click(sender As Object, e As RoutedEventArgs) Handles cmdStopFF.Click
        ' The Tag records the pause state: "" means not paused and "ON" means paused. Each click
        ' swaps the Tag and the icon and passes the new state to Processing.PausaFF.
        If cmdStopFF.Tag = "" Then
            cmdStopFF.Tag = "ON"
            Dim uri As New System.Uri("immagini\PauseFF_ON.ico", UriKind.Relative)
            imgStopFF.Source = New BitmapImage(uri)
            Processing.PausaFF(True)

        Else
            cmdStopFF.Tag = ""
            Dim uri As New System.Uri("immagini\PauseFF.ico", UriKind.Relative)
            imgStopFF.Source = New BitmapImage(uri)
            Processing.PausaFF(False)

        End If
    End Sub

#End Region


#Region "Public Property"
#End Region

End Class
