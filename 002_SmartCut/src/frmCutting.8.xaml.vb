' Handles the cutting window's external-cut clamp distances, layer settings, resuming a cut, bar
' clamps, the sheet feeder and the message panels. ImpostaDistanzeEsterna fills the shared work
' lists for one station and measures how far the external cut lines fall inside the tool's
' required border. It writes the resulting X/Y distances into frmC's fields and then calls
' frmC.ImpostaTipoTaglioEsterno. Sheet loading talks to the PLC through
' LavorazioneShared.OutCommand and polls PlcResponse until it holds a nonzero code. The
' sheet-count recalculation button depends on RicalcoloFogliPossibile, FogliScrittiDaCodice and
' the auto-load checkbox, which SetActiveMessageGrid, the checkbox handlers and the updSheets
' handlers keep in step.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports VStudioWDLL
Imports VStudioClass
Partial Public Class frmCutting
    Inherits Window

    ''' <summary>
    ''' Computes the minimum clamp distances for one station's external cut and writes them, in the
    ''' display unit, into frmC's X/Y fields. It returns at once if frmC is Nothing. If the
    ''' outside-cut checkbox is off, the fields stay unchanged. If the mode is neither index 0 nor
    ''' 4, they are set to 0.
    ''' </summary>
    Public Sub ImpostaDistanzeEsterna(staz As EnumClass.Stazioni)
        Dim lineGeoms As List(Of LineGeometry)
        Dim distAssY, distAssY1, distAssX, distAssX1 As Double
        If frmC Is Nothing Then Return

        ' The 100000 starting values are replaced for every line before they are compared.
        ' distAssY1 and distAssX1 start at 0 and only grow, so they hold the largest shortfall
        ' across all nesting levels and lines.
        distAssY = 100000
        distAssX = 100000
        distAssY1 = 0
        distAssX1 = 0
        ' Only Sinistra takes this branch. Every other value, including Entrambe, computes only the
        ' right station.
        If staz = EnumClass.Stazioni.Sinistra Then

            ' Resetting the cut type and refilling the layer and passepartout lists prepares the
            ' shared state used when the external cuts are computed below.
            LavorazioneShared.TipoTaglioToCut = EnumClass.TypeOfCut.NONE
            LavorazioneShared.RiempiListaLayerDaLavorare(EnumClass.Stazioni.Sinistra)
            LavorazioneShared.ListaPassDaLavorare.Clear()
            For Each p As WPassepartout In LavorazioneShared.ListaPassLeft
                LavorazioneShared.ListaPassDaLavorare.Add(p)
            Next

            If frmC.cbxOutsidecut.IsChecked Then
                If frmC.cboOutMode.Items.Count > 0 AndAlso (frmC.cboOutMode.SelectedIndex = 0 Or frmC.cboOutMode.SelectedIndex = 4) Then ' solo se il criterio esterno è sul perimetro
                    ' Visits each nesting level from MaxNesting down to 0. LayerToCut is reset to
                    ' MaxCuttingLayer and a new Lavorazione object is created before each call.
                    For n As Integer = LavorazioneShared.MaxNesting To 0 Step -1 'il layer 0 ora e' quello piu alto
                        LavorazioneShared.LayerToCut = LavorazioneShared.MaxCuttingLayer
                        lineGeoms = NewLavorazioneClass().DeterminaTagliEsterniTradizionali(n, EnumClass.Stazioni.Sinistra, frmC.cboOutMode.SelectedIndex)
                        For i As Integer = 0 To lineGeoms.Count - 1
                            ' Coordinates pass through Utility.Millimetri before any comparison,
                            ' so the thresholds and shortfalls below are in millimetres.
                            lineGeoms(i).StartPoint = New Point(Utility.Millimetri(lineGeoms(i).StartPoint.X), Utility.Millimetri(lineGeoms(i).StartPoint.Y))
                            lineGeoms(i).EndPoint = New Point(Utility.Millimetri(lineGeoms(i).EndPoint.X), Utility.Millimetri(lineGeoms(i).EndPoint.Y))
                            ' For Y, a line whose direction is 90 to 270 degrees uses the tool's
                            ' CW border distance plus the machine's CW stop distance. Every other
                            ' direction uses the CCW pair.
                            If VStudioClass.Utility.Direzione(lineGeoms(i).StartPoint, lineGeoms(i).EndPoint) >= 90 And VStudioClass.Utility.Direzione(lineGeoms(i).StartPoint, lineGeoms(i).EndPoint) <= 270 Then
                                distAssY = LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Sinistra)).BorderDistancesCW + LavorazioneShared.Machine.DistanzaBattutaCW
                            Else
                                distAssY = LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Sinistra)).BorderDistancesCCW + LavorazioneShared.Machine.DistanzaBattutaCCW
                            End If
                            ' The shortfall is how far an endpoint sits below the required
                            ' distance from the Y origin. Example: with a threshold of 15,
                            ' StartPoint.Y = 3 gives 12 and EndPoint.Y = -8 gives 23, so distAssY1
                            ' becomes 23.
                            If lineGeoms(i).StartPoint.Y < distAssY Then
                                distAssY1 = Math.Max(distAssY1, distAssY - lineGeoms(i).StartPoint.Y)
                            End If
                            If lineGeoms(i).EndPoint.Y < distAssY Then
                                distAssY1 = Math.Max(distAssY1, distAssY - lineGeoms(i).EndPoint.Y)
                            End If

                            ' For X on the left station, directions from 180 to 360 and exactly 0
                            ' use the CW pair. The rest use the CCW pair.
                            If (VStudioClass.Utility.Direzione(lineGeoms(i).StartPoint, lineGeoms(i).EndPoint) >= 180 And VStudioClass.Utility.Direzione(lineGeoms(i).StartPoint, lineGeoms(i).EndPoint) <= 360) Or VStudioClass.Utility.Direzione(lineGeoms(i).StartPoint, lineGeoms(i).EndPoint) = 0 Then
                                distAssX = LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Sinistra)).BorderDistancesCW + LavorazioneShared.Machine.DistanzaBattutaCW
                            Else
                                distAssX = LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Sinistra)).BorderDistancesCCW + LavorazioneShared.Machine.DistanzaBattutaCCW
                            End If
                            If lineGeoms(i).StartPoint.X < distAssX Then
                                distAssX1 = Math.Max(distAssX1, distAssX - lineGeoms(i).StartPoint.X)
                            End If
                            If lineGeoms(i).EndPoint.X < distAssX Then
                                distAssX1 = Math.Max(distAssX1, distAssX - lineGeoms(i).EndPoint.X)
                            End If
                        Next

                    Next
                    ' The shown value is the larger of the accumulated shortfall and the CW
                    ' baseline, so it never drops below CW border plus CW stop distance. Example:
                    ' with a baseline of 15, a shortfall of 23 shows 23 and a shortfall of 12
                    ' shows 15. The left fields use VSettings.FormatString; the right fields use a
                    ' fixed "0.00".
                    frmC.updDistY.Text = Format(Utility.ConvertUM("mm", Math.Max(distAssY1, LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Sinistra)).BorderDistancesCW + LavorazioneShared.Machine.DistanzaBattutaCW)), LavorazioneShared.VSettings.FormatString)
                    frmC.updDistX.Text = Format(Utility.ConvertUM("mm", Math.Max(distAssX1, LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Sinistra)).BorderDistancesCW + LavorazioneShared.Machine.DistanzaBattutaCW)), LavorazioneShared.VSettings.FormatString)
                Else
                    ' Reached when the outside mode list is empty or its selected index is neither
                    ' 0 nor 4.
                    frmC.updDistX.Text = 0
                    frmC.updDistY.Text = 0
                End If
            End If
        Else
            ' Same preparation as the left branch, but using the right station's layers and
            ' ListaPassRight.
            LavorazioneShared.TipoTaglioToCut = EnumClass.TypeOfCut.NONE
            LavorazioneShared.RiempiListaLayerDaLavorare(EnumClass.Stazioni.Destra)
            LavorazioneShared.ListaPassDaLavorare.Clear()
            For Each p As WPassepartout In LavorazioneShared.ListaPassRight
                LavorazioneShared.ListaPassDaLavorare.Add(p)
            Next

            If frmC.cbxOutsideCut1.IsChecked Then
                If frmC.cboOutMode1.Items.Count > 0 AndAlso (frmC.cboOutMode1.SelectedIndex = 0 Or frmC.cboOutMode1.SelectedIndex = 4) Then 'solo se il criterio esterno e' sul perimetro
                    For n As Integer = LavorazioneShared.MaxNesting To 0 Step -1 'il layer 0 ora e' quello piu alto
                        LavorazioneShared.LayerToCut = LavorazioneShared.MaxCuttingLayer
                        lineGeoms = NewLavorazioneClass().DeterminaTagliEsterniTradizionali(n, EnumClass.Stazioni.Destra, frmC.cboOutMode1.SelectedIndex)
                        For i As Integer = 0 To lineGeoms.Count - 1
                            lineGeoms(i).StartPoint = New Point(Utility.Millimetri(lineGeoms(i).StartPoint.X), Utility.Millimetri(lineGeoms(i).StartPoint.Y))
                            lineGeoms(i).EndPoint = New Point(Utility.Millimetri(lineGeoms(i).EndPoint.X), Utility.Millimetri(lineGeoms(i).EndPoint.Y))
                            If VStudioClass.Utility.Direzione(lineGeoms(i).StartPoint, lineGeoms(i).EndPoint) >= 90 And VStudioClass.Utility.Direzione(lineGeoms(i).StartPoint, lineGeoms(i).EndPoint) <= 270 Then
                                distAssY = LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Destra)).BorderDistancesCW + LavorazioneShared.Machine.DistanzaBattutaCW
                            Else
                                distAssY = LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Destra)).BorderDistancesCCW + LavorazioneShared.Machine.DistanzaBattutaCCW
                            End If
                            If lineGeoms(i).StartPoint.Y < distAssY Then
                                distAssY1 = Math.Max(distAssY1, distAssY - lineGeoms(i).StartPoint.Y)
                            End If
                            If lineGeoms(i).EndPoint.Y < distAssY Then
                                distAssY1 = Math.Max(distAssY1, distAssY - lineGeoms(i).EndPoint.Y)
                            End If

                            ' On the right station the X rule differs: directions from 0 to 180
                            ' use the CW pair, and the others use the CCW pair.
                            If (VStudioClass.Utility.Direzione(lineGeoms(i).StartPoint, lineGeoms(i).EndPoint) >= 0 And VStudioClass.Utility.Direzione(lineGeoms(i).StartPoint, lineGeoms(i).EndPoint) <= 180) Then
                                distAssX = LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Destra)).BorderDistancesCW + LavorazioneShared.Machine.DistanzaBattutaCW
                            Else
                                distAssX = LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Destra)).BorderDistancesCCW + LavorazioneShared.Machine.DistanzaBattutaCCW
                            End If
                            ' X is measured from the right-hand workpiece zero, as X_ZeroPezzoDX
                            ' minus the point's X. Example: zero at 1000, point at 990 and
                            ' threshold 15 give a distance of 10 and a shortfall of 5.
                            If (LavorazioneShared.Machine.X_ZeroPezzoDX - lineGeoms(i).StartPoint.X) < distAssX Then
                                distAssX1 = Math.Max(distAssX1, distAssX - (LavorazioneShared.Machine.X_ZeroPezzoDX - lineGeoms(i).StartPoint.X))
                            End If
                            If (LavorazioneShared.Machine.X_ZeroPezzoDX - lineGeoms(i).EndPoint.X) < distAssX Then
                                distAssX1 = Math.Max(distAssX1, distAssX - (LavorazioneShared.Machine.X_ZeroPezzoDX - lineGeoms(i).EndPoint.X))
                            End If
                        Next

                    Next
                    frmC.updDistY1.Text = Format(Utility.ConvertUM("mm", Math.Max(distAssY1, LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Destra)).BorderDistancesCW + LavorazioneShared.Machine.DistanzaBattutaCW)), "0.00")
                    frmC.updDistX1.Text = Format(Utility.ConvertUM("mm", Math.Max(distAssX1, LavorazioneShared.GetToolByCode(TestaPerEsterna(EnumClass.Stazioni.Destra)).BorderDistancesCW + LavorazioneShared.Machine.DistanzaBattutaCW)), "0.00")
                Else
                    frmC.updDistX1.Text = 0
                    frmC.updDistY1.Text = 0
                End If
            End If
        End If
        ' Runs on every path once frmC exists, including when the outside-cut checkbox is off.
        frmC.ImpostaTipoTaglioEsterno()
    End Sub

    ''' <summary>
    ''' Rebuilds the six shared per-station lists from the 12 layer controls of each station: the
    ''' enable checkbox, the face-down checkbox and the material code text. List index 0 holds layer
    ''' 1. The ischecked and text members are reached late-bound, so they are resolved at run time.
    ''' </summary>
    Private Sub LayerSettingsToList()
        LavorazioneShared._LayerDaLavorareSX.Clear()
        LavorazioneShared._LayerDaLavorareDX.Clear()
        LavorazioneShared._LayerFaceDownSX.Clear()
        LavorazioneShared._LayerFaceDownDX.Clear()
        LavorazioneShared._MatCodeSX.Clear()
        LavorazioneShared._MatCodeDX.Clear()
        For i As Integer = 1 To 12
            LavorazioneShared._LayerDaLavorareSX.Add(LayerGetObject("CBOLEN", i, EnumClass.Stazioni.Sinistra).ischecked)
            LavorazioneShared._LayerDaLavorareDX.Add(LayerGetObject("CBOLEN", i, EnumClass.Stazioni.Destra).ischecked)
            LavorazioneShared._LayerFaceDownDX.Add(LayerGetObject("CBOLREV", i, EnumClass.Stazioni.Destra).ischecked)
            LavorazioneShared._LayerFaceDownSX.Add(LayerGetObject("CBOLREV", i, EnumClass.Stazioni.Sinistra).ischecked)
            LavorazioneShared._MatCodeSX.Add(LayerGetObject("TXTL", i, EnumClass.Stazioni.Sinistra).text)
            LavorazioneShared._MatCodeDX.Add(LayerGetObject("TXTL", i, EnumClass.Stazioni.Destra).text)
        Next
    End Sub

    ''' <summary>
    ''' Zeroes the axes and reloads tools, tool corrections, accessories, materials and the machine
    ''' settings from the settings folder. It then restarts cutting as a resumed run.
    ''' </summary>
    Private Sub cmdResume_Click(sender As Object, e As RoutedEventArgs) Handles cmdResume.Click
        LavorazioneShared.AzzeramentoAssi()
        Try
            ' A failure at any load step skips the remaining steps, reports the error and does
            ' not resume the cut.
            LavorazioneShared.ListaTools = Tools.LoadToolsFromFile(LavorazioneShared.PathSettings + "\settings\tools.xml", False)
            ParametriMacchina.LoadDetTool()
            LavorazioneShared.ListaToolsCorrections = ToolCorrections.LoadFromFile(LavorazioneShared.PathSettings + "\settings\toolcorrections.xml")
            LavorazioneShared.ListaToolAccessories = ToolAccessories.LoadFromFile(LavorazioneShared.PathSettings + "\settings\toolaccessories.xml", "")
            ParametriMacchina.LoadMat()
            ParametriMacchina.loadMatDet()
            LavorazioneShared.UpdateMachine()
            If LavorazioneShared.SysInfo.Inizialized Then LavorazioneShared.SysInfo.WriteXML(LavorazioneShared.PathSettings + "\settings\SystemInfo.xml")
            LavorazioneShared.SetFixedToolAccessory()
        Catch ex As Exception
            MsgBox(ex.Message)
            Return
        End Try
        ' Run state is set only after every load step has succeeded. The vacuum need is
        ' recomputed, VacuumOFF and GiaTastato are cleared, and Resumed is set before Lav.Cut
        ' starts.
        LavorazioneShared.VacuumNeeded = LavorazioneShared.VacuumRichiesto()
        LavorazioneShared.VacuumOFF = False
        LavorazioneShared.GiaTastato = False
        LavorazioneShared.Resumed = True
        LavorazioneShared.Stopped = False
        SetActiveMessageGrid(TabItemMessLav)
        Lav.Cut()
    End Sub

    ''' <summary>
    ''' Hides the resume button and, on LASY-type PLCs only, sends RESETRESUME to the controller. A
    ''' failing send is ignored, so the button stays hidden either way.
    ''' </summary>
    Private Sub ResetResume()
        cmdResume.Visibility = Visibility.Hidden
        If LavorazioneShared.Machine.PLCBy = EnumClass.PLCBYCODE.LASY Then
            Try
                LavorazioneShared.OutCommand("RESETRESUME", False)
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Toggles the bar clamps. The current state is read from the button image's source: if it
    ''' names button.ico, the clamps are off and get switched on. Renaming either icon would change
    ''' which branch runs.
    ''' </summary>
    Private Sub cmdBArClamp_Click(sender As Object, e As RoutedEventArgs) Handles cmdBArClamp.Click
        If CType(CType(sender, Button).Content, Image).Source.ToString.Contains("button.ico") Then
            Dim periodicUriSource As New Uri("immagini\barc.ico", UriKind.Relative)
            imgBc.Source = New BitmapImage(periodicUriSource)
            LavorazioneShared.BarClampsON = True
            ' The state is also stored as BC-ON or BC-OFF in _barclamps.ini in the application
            ' directory.
            System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\_barclamps.ini", "BC-ON")
            RimuoviNumeroBloccaggi()
        Else
            Dim periodicUriSource As New Uri("immagini\button.ico", UriKind.Relative)
            imgBc.Source = New BitmapImage(periodicUriSource)
            LavorazioneShared.BarClampsON = False
            System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\_barclamps.ini", "BC-OFF")
            MsgBox(SharedLingua.MLingua(105, "*Remove all pin clamps"))
        End If
        ' A change in clamp state triggers a recompute of the canvas size, the cut type, both
        ' stations' distances and all drawings. Each station is passed separately because
        ' ImpostaDistanzeEsterna handles one station per call.
        CalcolaCanvasSize()
        ImpostaTipoTaglioEsterno()
        ImpostaDistanzeEsterna(EnumClass.Stazioni.Sinistra)
        ImpostaDistanzeEsterna(EnumClass.Stazioni.Destra)
        RedrawAllPass(EnumClass.Stazioni.Entrambe)
    End Sub

    Private Sub lblErr2_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lblErr2.MouseDoubleClick
        Clipboard.SetText(lblErr2.Content.ToString)
    End Sub
    ''' <summary>
    ''' Runs one automatic sheet-load cycle on the PLC and returns a code. It returns 1 when the
    ''' sheet is loaded or when cutting stops while waiting. It returns -2 when the bent-sheet
    ''' dialog returns -1, and otherwise the value chosen in an operator dialog. Fatal feeder states
    ''' throw CNCException 41.
    ''' </summary>
    Private Function CaricamentoFoglio() As Integer
        LavorazioneShared.OutCommand(Chr(16), False)
        LavorazioneShared.AzzeramentoAssi()
        Dim comm As String
        ' The M46 command carries two 0/1 flags from FeederConfig. For example, tilting on and
        ' extra stroke off sends "M46 1 0".
        If FeederConfig.FeederBasculaMDB Then comm = "M46 1" Else comm = "M46 0"
        If FeederConfig.ExtraCorsaScarico Then comm = comm & " 1" Else comm = comm & " 0"
        LavorazioneShared.OutCommand(comm, False)
        LavorazioneShared.OutCommand("|", False)
        ' Sends "|" repeatedly until PlcResponse parses to nonzero. Val reads the leading number
        ' once "$" is removed, so "$2" gives 2 and non-numeric text gives 0, which keeps the loop
        ' waiting. DoEvents keeps the window responsive, and the loop returns 1 if LavorazioneON
        ' turns false.
        While Val(LavorazioneShared.PlcResponse.ToString.ToUpper.Replace("$", "")) = 0
            Delay(1)

            If Not LavorazioneShared.LavorazioneON Then Return 1

            DoEvents(Me.Dispatcher) ' modificato 14/03/2014
            LavorazioneShared.OutCommand("|", False)
        End While
        ' Codes 2, -2, -3 and -9 open frmMessaggiCaricatore and return its ReturnValue; codes -1,
        ' -4, -5 and -6 throw. Any other nonzero code reaches the end of the function, which
        ' returns Integer's default 0.
        Select Case Val(LavorazioneShared.PlcResponse.ToString.ToUpper.Replace("$", ""))
            Case 1
                Return 1
            Case 2 ' Foglio caricato Ma piegato - selezionare cosa fare
                Dim frm As New frmMessaggiCaricatore
                frm.Mess = SharedLingua.MLingua(110, "Mancanza Carta")
                frm.ApriPerWarning(False)
                If frm.ReturnValue = -1 Then
                    Return -2
                Else
                    Return frm.ReturnValue
                End If
            Case -1 ' Emergenza FC superiore
                Throw New CNCException(41, "", SharedLingua.MLingua(111, "Emergenza FC superiore"))
            Case -2 ' TROPPA CARTA
                Dim frm As New frmMessaggiCaricatore
                frm.Mess = SharedLingua.MLingua(112, "Troppa Carta")
                frm.ApriPerWarning(False)
                Return frm.ReturnValue
            Case -3 ' Manuale
                Dim frm As New frmMessaggiCaricatore
                frm.Mess = SharedLingua.MLingua(113, "Caricatore in manuale")
                frm.ApriPerWarning(False)
                Return frm.ReturnValue
            Case -4 ' Timeout
                Throw New CNCException(41, "", SharedLingua.MLingua(114, "Timeout"))
            Case -5 'Perdita Foglio
                Throw New CNCException(41, "", SharedLingua.MLingua(115, "Perdita Foglio"))
            Case -6 'Emergenza Esterna
                Throw New CNCException(41, "", SharedLingua.MLingua(116, "Emergenza Esterna Ciclo Carico"))
            Case -9 'Pompa
                Dim frm As New frmMessaggiCaricatore
                frm.Mess = SharedLingua.MLingua(117, "*Pompa spenta")
                frm.ApriPerWarning(False)
                Return frm.ReturnValue
        End Select
    End Function

    ''' <summary>
    ''' When auto-loading is turned on, shows the feeder configuration and pause buttons and enables
    ''' the sheet count. Any exception here is discarded.
    ''' </summary>
    Private Sub chkCaricaAuto_Checked(sender As Object, e As RoutedEventArgs) Handles chkCaricaAuto.Checked
        Try
            cmdConfigFeeder.Visibility = Windows.Visibility.Visible
            updSheets.IsEnabled = True
            cmdStopFF.Visibility = Windows.Visibility.Visible
            AggiornaIconaRicalcoloFogli()
            e.Handled = True
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The config button is hidden but the pause button is collapsed, so only the pause button
    ''' gives up its layout space.
    ''' </summary>
    Private Sub chkCaricaAuto_UnChecked(sender As Object, e As RoutedEventArgs) Handles chkCaricaAuto.Unchecked
        updSheets.IsEnabled = False
        cmdConfigFeeder.Visibility = Windows.Visibility.Hidden
        cmdStopFF.Visibility = Windows.Visibility.Collapsed
        AggiornaIconaRicalcoloFogli()
        e.Handled = True
    End Sub
    ''' <summary>
    ''' The recalculation button copies updSheets' visibility. It is usable only while a
    ''' recalculation is pending and auto-loading is checked, with opacity 0.8 or 0.3 showing which.
    ''' </summary>
    Private Sub AggiornaIconaRicalcoloFogli()
        cmdRicalcolaFogli.Visibility = updSheets.Visibility
        If RicalcoloFogliPossibile And chkCaricaAuto.IsChecked Then
            cmdRicalcolaFogli.IsEnabled = True
            imgRicalcolaFogli.Opacity = 0.8
        Else
            cmdRicalcolaFogli.IsEnabled = False
            imgRicalcolaFogli.Opacity = 0.3
        End If
    End Sub

    ''' <summary>
    ''' Sets the sheet count to the sheets still to cut, raised to updSheets' minimum. Example: 10
    ''' to cut with 7 cut gives 3; 12 cut gives -2, which is raised to the minimum. It works once
    ''' per pending recalculation, since it clears RicalcoloFogliPossibile.
    ''' </summary>
    Private Sub cmdRicalcolaFogli_Click(sender As Object, e As RoutedEventArgs) Handles cmdRicalcolaFogli.Click
        If Lav IsNot Nothing Then
            If Lav.CaricamentoAutomatico AndAlso Lav.ContatoreFogliTagliati > 0 Then
                Dim val As Integer = Lav.FogliDaTagliare - Lav.ContatoreFogliTagliati
                Dim minimo As Integer = CInt(updSheets.MinValue)
                If val < minimo Then val = minimo
                ' FogliScrittiDaCodice marks this write as coming from code, so
                ' updSheets_TextChanged does not treat it as an operator edit.
                FogliScrittiDaCodice = True
                updSheets.Text = val
                FogliScrittiDaCodice = False
                RicalcoloFogliPossibile = False
                AggiornaIconaRicalcoloFogli()
            End If
        End If
    End Sub


    ''' <summary>
    ''' An operator edit of the sheet count cancels a pending recalculation. Writes made by
    ''' cmdRicalcolaFogli_Click are skipped through FogliScrittiDaCodice.
    ''' </summary>
    Private Sub updSheets_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not FogliScrittiDaCodice AndAlso RicalcoloFogliPossibile Then
            RicalcoloFogliPossibile = False
            AggiornaIconaRicalcoloFogli()
        End If
    End Sub

    ''' <summary>
    ''' Collapses all nine message panels and then shows only the given one.
    ''' </summary>
    Public Sub SetActiveMessageGrid(gr As Grid)
        Dim FirstTime As Boolean = False
        ' FirstTime is read before the panels are collapsed, so it is true only when the start
        ' panel was hidden beforehand. The resume check below therefore runs only when the start
        ' panel goes from hidden to shown.
        If TabItemIniLav.Visibility = Windows.Visibility.Collapsed Then FirstTime = True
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
        If gr Is TabItemIniLav And FirstTime Then
            ' Verifica committente resume
            Try
                If LavorazioneShared.Machine.GestioneResume Then
                    ' Queries the controller with "%81 Q243", and a reply above 0 (once "$" is
                    ' removed) shows the resume button. A non-numeric reply makes CInt throw, and
                    ' the catch hides the button.
                    LavorazioneShared.PlcRetVal = LavorazioneShared.CallTxCnc("%81 Q243" & vbCrLf, LavorazioneShared.PlcResponse)
                    If CInt(LavorazioneShared.PlcResponse.ToString.Replace("$", "")) > 0 Then
                        cmdResume.Visibility = Windows.Visibility.Visible
                    Else
                        cmdResume.Visibility = Windows.Visibility.Collapsed
                    End If
                Else
                    cmdResume.Visibility = Windows.Visibility.Collapsed
                End If
            Catch ex As Exception
                cmdResume.Visibility = Windows.Visibility.Collapsed
            End Try
        End If
        ' Each time the start panel is shown, recalculation becomes possible only if auto-loading
        ' is active and at least one sheet has been cut.
        If gr Is TabItemIniLav Then
            RicalcoloFogliPossibile = False
            If Lav IsNot Nothing AndAlso (Lav.CaricamentoAutomatico And Lav.ContatoreFogliTagliati > 0) Then RicalcoloFogliPossibile = True
            AggiornaIconaRicalcoloFogli()
        End If
    End Sub

    Private Function IsActiveMessageGrid(gr As Grid) As Boolean
        Return gr.Visibility = Windows.Visibility.Visible
    End Function

    Private Sub cmdConfigFeeder_Click(sender As Object, e As RoutedEventArgs) Handles cmdConfigFeeder.Click
        Dim frm As New frmConfigCaricatore
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' The button's Tag holds the pause state, which is "ON" while the feeder is paused. Each click
    ''' flips the Tag and the icon and passes the new state to Lav.PausaFF.
    ''' </summary>
    Private Sub cmdStopFF_Click(sender As Object, e As RoutedEventArgs) Handles cmdStopFF.Click
        If cmdStopFF.Tag = "" Then
            cmdStopFF.Tag = "ON"
            imgStopFF.Source = New BitmapImage(New Uri("immagini\PauseFF_ON.ico", UriKind.Relative))
            Lav.PausaFF(True)
        Else
            cmdStopFF.Tag = ""
            imgStopFF.Source = New BitmapImage(New Uri("immagini\PauseFF.ico", UriKind.Relative))
            Lav.PausaFF(False)
        End If

    End Sub
End Class
