' Runs the cutting-mode page of the main window: selection-tool toggles, selecting pass elements
' by cut type, editing the list of automatic work cycles, starting the automatic cycle and asking
' the feeder to load a sheet. Selection works on the loaded passepartout in
' VariabiliGlobali.MyPassP and links its elements to the images on CanvasPP through
' SelectedPassElements and VariabiliGlobali.selectedElements. The cycle list lives in
' VariabiliGlobali.lstCicloAutomatico, and the grid is refreshed by hand after every change.
' Starting a cycle goes in order: apply per-material feeder corrections, make sure the external
' smartcut helper is running and reports a connection, connect to the CNC, then lock the
' interface, drop finished cycles and load the SVG. CaricamentoFoglio reconnects, homes the axes,
' sends the feeder settings and polls PlcResponse until the feeder answers with a result code.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports dorvoNix.beldenoISOClass
Imports LibPdf
Imports System.Threading
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports Microsoft.Win32
Imports VStudioClassFW4.ProcessClassFW4
Imports VStudioClassFW4.WelratiaStuffFW4
Imports System.Xml.Serialization
Imports System.Xml

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Variabili"

#End Region

#Region "Gestione Lista Lavorazione"
    '##################################################
    '###  Gestione Pagina Lista Lavorzione
    '##################################################

    Private Sub cmdSingleClick_Click(sender As Object, e As RoutedEventArgs) Handles cmdSingleClick.Click
        ' Each click moves the precision selection one step through off, small, medium, large and
        ' back to off, and the icon changes with each step. The contains/intersect button is
        ' disabled while precision is on and is enabled again only when the cycle returns to off.
        Dim ImageSource As System.Uri
        If chkPrecisionSelection.IsChecked Then
            If rdbSmall.IsChecked Then
                rdbMedium.IsChecked = True
                rdbSmall.IsChecked = False
                rdbLarge.IsChecked = False
                ImageSource = New System.Uri("immagini\click2.ico", UriKind.Relative)
                imgSingleClick.Source = New BitmapImage(ImageSource)
            ElseIf rdbMedium.IsChecked Then
                rdbLarge.IsChecked = True
                rdbSmall.IsChecked = False
                rdbMedium.IsChecked = False
                ImageSource = New System.Uri("immagini\click1.ico", UriKind.Relative)
                imgSingleClick.Source = New BitmapImage(ImageSource)
            ElseIf rdbLarge.IsChecked Then
                ' Large is the last step, so all three size buttons and the checkbox are cleared
                ' to return to plain selection.
                rdbSmall.IsChecked = False
                rdbMedium.IsChecked = False
                rdbLarge.IsChecked = False
                chkPrecisionSelection.IsChecked = False
                cmdContainsInt.IsEnabled = True
                ImageSource = New System.Uri("immagini\click0.ico", UriKind.Relative)
                imgSingleClick.Source = New BitmapImage(ImageSource)

            End If
        Else
            ' Turning precision on always starts from the small size.
            chkPrecisionSelection.IsChecked = True
            cmdContainsInt.IsEnabled = False
            ImageSource = New System.Uri("immagini\click3.ico", UriKind.Relative)
            imgSingleClick.Source = New BitmapImage(ImageSource)
            rdbSmall.IsChecked = True

        End If

    End Sub
    Private Sub cmdContainsInt_Click(sender As Object, e As RoutedEventArgs) Handles cmdContainsInt.Click
        Dim ImageSource As System.Uri
        ' Flips between the two modes; if contains is not checked (also when neither is), the
        ' result is contains.
        If rdbContains.IsChecked Then
            rdbIntersect.IsChecked = True
            ImageSource = New System.Uri("immagini\intersect.ico", UriKind.Relative)
            imgContainsInt.Source = New BitmapImage(ImageSource)
        Else
            rdbContains.IsChecked = True
            ImageSource = New System.Uri("immagini\contains.ico", UriKind.Relative)
            imgContainsInt.Source = New BitmapImage(ImageSource)
        End If
    End Sub
    Private Sub lstCutType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstCutType.SelectionChanged
        Dim currElem As UIElement
        Dim myTCut As VStudioClass.EnumClass.TypeOfCut
        'Creo Selezione

        If sender.selectedindex <> -1 AndAlso Not VariabiliGlobali.MyPassP Is Nothing Then
            DeselectAll()

            ' The last 21 list items map to cut types counted from 1000, and the earlier items map
            ' directly by index. Example: with 30 items the limit is 30-1-21 = 8, so index 10
            ' gives 1000 + (10-8) = 1002, while index 5 (or 8) gives type 5 (or 8).
            If (lstCutType.SelectedIndex > lstCutType.Items.Count - 1 - 21) Then
                ' myTCut stays unset for lstNone, and that branch never reads it.
                If Not (lstCutType.SelectedItem Is lstNone) Then
                    myTCut = CType(1000 + (lstCutType.SelectedIndex - (lstCutType.Items.Count - 1 - 21)), VStudioClass.EnumClass.TypeOfCut)
                End If
            Else
                myTCut = CType(lstCutType.SelectedIndex, VStudioClass.EnumClass.TypeOfCut)
            End If

            ' Choosing none only restores normal colouring and selects nothing.
            If lstCutType.SelectedItem Is lstNone Then
                For Each myPs As VStudioWDLL.PassElement In CType(VariabiliGlobali.MyPassP, VStudioWDLL.Passepartout).PassElements
                    myPs.Recolor(False)
                Next
            Else
                For Each myPs As VStudioWDLL.PassElement In CType(VariabiliGlobali.MyPassP, VStudioWDLL.Passepartout).PassElements
                    ' The crop-mark entry selects exactly the elements with CutIndex -100. Every
                    ' other entry leaves those out and matches on the cut type of the first
                    ' aperture.
                    If lstCutType.SelectedItem Is lstCropMark Then
                        If myPs.CutIndex = -100 Then
                            myPs.isSelected = True
                            SelectedPassElements.Add(myPs)
                        Else
                            myPs.isSelected = False
                        End If
                    Else
                        If (myPs.Apertures(0).CutType = myTCut) And (Not (myPs.CutIndex = -100)) Then
                            myPs.isSelected = True
                            SelectedPassElements.Add(myPs)

                        Else
                            myPs.isSelected = False
                        End If
                    End If
                Next
                ' When nothing matched, colours are reset and the interface and status bar
                ' refreshed before leaving early.
                If SelectedPassElements.Count = 0 Then
                    For Each myPs As VStudioWDLL.PassElement In CType(VariabiliGlobali.MyPassP, VStudioWDLL.Passepartout).PassElements
                        myPs.Recolor(False)
                    Next
                    AggiornaInterfaccia()
                    AggiornaStatusBar()
                    Return
                End If
                ' Each canvas image is tied to the first pass element that
                ' UiElementContainsPassElement matches, and Exit For stops there so an image is
                ' linked to at most one element. The matched element is recoloured whether or not
                ' it is selected, but only images of selected elements go into selectedElements.
                For Each currElem In CanvasPP.Children
                    If TypeOf currElem Is Image Then
                        For Each myPs As VStudioWDLL.PassElement In CType(VariabiliGlobali.MyPassP, VStudioWDLL.Passepartout).PassElements
                            Dim elemContaine As DrawingGroup = DrGr(currElem)
                            If UiElementContainsPassElement(myPs, elemContaine) Then
                                If myPs.isSelected Then
                                    VariabiliGlobali.selectedElements.Add(currElem)
                                    myPs.Recolor(True)
                                    Exit For
                                Else
                                    myPs.Recolor(True)
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                Next


            End If
            AggiornaInterfaccia()
            AggiornaStatusBar()
            sender.selectedindex = -1
        End If
    End Sub
    ''' <summary>
    ''' The new cycle gets N one higher than the largest existing N, so numbers stay unique after
    ''' deletions. With an empty list it starts at 1.
    ''' </summary>
    Private Sub cmdPlusList_Click(sender As Object, e As RoutedEventArgs) Handles cmdPlusList.Click
        Dim frmEdit As New frmEditCiclo
        frmEdit.ShowDialog()
        If Not frmEdit.CancelPressed Then
            Dim newCiclo As New CicloAutomatico
            Dim max As Integer = 0
            For Each cic As CicloAutomatico In VariabiliGlobali.lstCicloAutomatico
                max = Math.Max(cic.N, max)
            Next
            newCiclo.N = max + 1
            newCiclo.Done = frmEdit.Done
            newCiclo.Qty = frmEdit.Qty
            newCiclo.Path = frmEdit.FileName
            VariabiliGlobali.lstCicloAutomatico.Add(newCiclo)
            ' The grid is refreshed explicitly after the list changes, and DoEvents lets it
            ' repaint before the handler returns.
            dgrdLstLav.Items.Refresh()
            DoEvents(Me.Dispatcher)
        End If

    End Sub
    Private Sub cmdEditList_Click(sender As Object, e As RoutedEventArgs) Handles cmdEditList.Click
        Dim frmEdit As frmEditCiclo
        ' The grid's SelectedIndex is used directly as the list index, so grid rows and list items
        ' must be in the same order. The values are copied back only if the dialog was not
        ' cancelled.
        If dgrdLstLav.SelectedIndex >= 0 Then
            frmEdit = New frmEditCiclo
            frmEdit.FileName = VariabiliGlobali.lstCicloAutomatico.Item(dgrdLstLav.SelectedIndex).Path
            frmEdit.Qty = VariabiliGlobali.lstCicloAutomatico.Item(dgrdLstLav.SelectedIndex).Qty
            frmEdit.Done = VariabiliGlobali.lstCicloAutomatico.Item(dgrdLstLav.SelectedIndex).Done
            frmEdit.ShowDialog()
            If Not frmEdit.CancelPressed Then
                VariabiliGlobali.lstCicloAutomatico.Item(dgrdLstLav.SelectedIndex).Path = frmEdit.FileName
                VariabiliGlobali.lstCicloAutomatico.Item(dgrdLstLav.SelectedIndex).Qty = frmEdit.Qty
                VariabiliGlobali.lstCicloAutomatico.Item(dgrdLstLav.SelectedIndex).Done = frmEdit.Done
                dgrdLstLav.Items.Refresh()
                DoEvents(Me.Dispatcher)
            End If
        End If
    End Sub
    Private Sub cmdMinusList_Click(sender As Object, e As RoutedEventArgs) Handles cmdMinusList.Click
        ' Deletion needs a confirmation. The prompt is looked up by text id 50, with the English
        ' text as its default.
        If dgrdLstLav.SelectedIndex >= 0 Then
            If MsgBox(VStudioClass.SharedLingua.MLingua(50, "Sure to delete selected item?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                VariabiliGlobali.lstCicloAutomatico.RemoveAt(dgrdLstLav.SelectedIndex)
                dgrdLstLav.Items.Refresh()
                DoEvents(Me.Dispatcher)
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Stops the pump timer, raises CicloAutoOn and NuovoCicloAvviato, and resets the piece count
    ''' used for breaks before any connection is tried. Each later failure before the cycle runs
    ''' clears both flags, restores the cursor and opens an emergency message.
    ''' </summary>
    Private Sub cmdAuto_Click(sender As Object, e As RoutedEventArgs) Handles cmdAuto.Click
        StopTempoPompaOFF()
        CicloAutoOn = True
        NuovoCicloAvviato = True
        mnuItemFirstCropmarkPosition.IsEnabled = False
        ContaPezziPerBreak = 0
        Try
            inOpenCnc(0, 1000, 0, 1, VStudioWDLL.LavorazioneShared.PathSettings + "\", True)
            ' With a feeder material code set, that material's feeder values from mats.xml become
            ' corrections. Each timing correction is clamped so the base value plus the correction
            ' never drops below zero. Example: base TempoDiscesa 200 with material value -250
            ' gives corr = -200, for a total of 0.
            If MatCodeCaricatore <> "" Then
                Dim mt As VStudioClass.Mat = VStudioClass.Mat.LoadFromFile(VStudioWDLL.LavorazioneShared.PathSettings + "\settings\mats.xml", MatCodeCaricatore)
                Dim corr As Integer

                corr = mt.FeederTempoDiscesa
                If configurazioneBeldeno.Carico.TempoDiscesa + mt.FeederTempoDiscesa < 0 Then
                    corr = -configurazioneBeldeno.Carico.TempoDiscesa
                End If
                correzioniMDB.Carico.TempoDiscesa = corr

                corr = mt.FeederInerzia
                If configurazioneBeldeno.Carico.InerziaSensore + mt.FeederInerzia < 0 Then
                    corr = -configurazioneBeldeno.Carico.InerziaSensore
                End If
                correzioniMDB.Carico.InerziaSensore = corr


                corr = mt.FeederTempoInversione
                If configurazioneBeldeno.Carico.ExtraTempoInversione + mt.FeederTempoInversione < 0 Then
                    corr = -configurazioneBeldeno.Carico.ExtraTempoInversione
                End If
                correzioniMDB.Carico.ExtraTempoInversione = corr


                ' Load height and sheet offset are copied as they are, without clamping.
                correzioniMDB.Carico.QuotaCarico = mt.FeederQuotaCarico
                correzioniMDB.Carico.DeltaQuotaCarico = mt.FeederOffsetSfoglia

                ' The corrections are written to file and the material's tilt and separator flags
                ' are stored in FeederConfig. Without a material code the corrections file is
                ' deleted instead.
                correzioniMDB.WriteXML()

                FeederConfig.FeederBasculaMDB = mt.FeederTilt
                FeederConfig.FoglioSeparatoreMDB = mt.FeederSeparator

            Else
                correzioniMDB.DeleteFile()
            End If
        Catch ex As Exception

        End Try
        Me.Cursor = Cursors.Wait
        DoEvents(Me.Dispatcher)

        ' When local cutting is off, the smartcut helper must be running and must report its
        ' connection state over the PipeServerSC pipe before the CNC is contacted.
        If Not ICSetting.EnableLocalCutting Then
            Dim PathSmartCut As String
            If System.Diagnostics.Debugger.IsAttached Then
                PathSmartCut = "C:\Progetti\Selnovel Deisgner Suite\CutInterface\bin\Debug\smartcut.exe"
            Else
                PathSmartCut = My.Application.Info.DirectoryPath & "\smartcut.exe"
            End If

            Dim smartProc As Process
            Dim Started As Boolean
            Try
                ' Any process whose name contains SMARTCUT counts as started, so no second
                ' instance is launched. Otherwise it is started minimized from the application
                ' folder.
                For Each smartProc In Process.GetProcesses
                    If smartProc.ProcessName.ToString.ToUpper.Contains("SMARTCUT") Then
                        Started = True
                    End If
                Next

                If Not Started Then
                    Dim psi As System.Diagnostics.ProcessStartInfo
                    psi = New System.Diagnostics.ProcessStartInfo(PathSmartCut)
                    ' set the WindowStyle to minimized
                    psi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Minimized
                    ' start the process
                    System.Diagnostics.Process.Start(psi)
                End If

            Catch ex As Exception
                CicloAutoOn = False
                NuovoCicloAvviato = False
                Me.Cursor = Cursors.Arrow
                DoEvents(Me.Dispatcher)
                Dim myFrmMsg As New frmMessaggiCaricatore
                myFrmMsg.Mess = "Unable to connect 1"
                myFrmMsg.ApriPerEmergenza()
                Return
            End Try

            ' The result is cleared, then the state request is sent again every half second until
            ' a reply fills it. DoEvents keeps the window handling messages while it waits.
            RisultatoCollegamentoSmartCut = ""
            While RisultatoCollegamentoSmartCut = ""
                PipeMessageToServer("PipeServerSC", "STATOCONNESSIONE")
                Delay(0.5)
                DoEvents(Me.Dispatcher)
            End While
            ' A reply that converts to 0 stops the start with the second connection message.
            If CType(RisultatoCollegamentoSmartCut, Double) = 0 Then
                CicloAutoOn = False
                NuovoCicloAvviato = False
                Me.Cursor = Cursors.Arrow
                DoEvents(Me.Dispatcher)
                Dim myFrmMsg As New frmMessaggiCaricatore
                myFrmMsg.Mess = "Unable to connect 2"
                myFrmMsg.ApriPerEmergenza()
                Return
            End If
        End If

        'Connessione CNC'
        Connessione()
        ' Connessione must leave RisultatoConnessione at 1 for the CNC link to count as open.
        If RisultatoConnessione <> 1 Then
            CicloAutoOn = False
            NuovoCicloAvviato = False
            Me.Cursor = Cursors.Arrow
            DoEvents(Me.Dispatcher)
            Dim myFrmMsg As New frmMessaggiCaricatore
            myFrmMsg.Mess = "Unable to connect 3"
            myFrmMsg.ApriPerEmergenza()
            Return
        End If

        ' Removes the CicloAuto.FLG file from the settings folder. File.Delete does not throw when
        ' the file is absent.
        IO.File.Delete(VStudioWDLL.LavorazioneShared.PathSettings + "\CicloAuto.FLG")

        Try
            CurrentDatiCiclo = New DatiCiclo
            With CurrentDatiCiclo
                ' The cycle ID is the current time as yyyyMMdd-HHmmss. Example: month 3, day 7 at
                ' 9:05:02 gives the year followed by 0307-090502.
                .WorkCycleID = Now.Year & Format(Now.Month, "00") & Format(Now.Day, "00") & "-" & Format(Now.Hour, "00") & Format(Now.Minute, "00") & Format(Now.Second, "00")
                .StartDate = Now.ToShortDateString
                .StartTime = Now.ToShortTimeString
            End With

            Dim pname As String = "WEBCAM"
            Dim proc As Process
            ' Every running process whose name contains WEBCAM is killed, with failures ignored,
            ' and then the webcam program is started with the MINIMIZED argument.
            For Each proc In Process.GetProcesses()
                If proc.ProcessName.ToString.ToUpper.Contains(pname) Then
                    Try
                        proc.Kill()
                    Catch exKill As Exception
                    End Try
                End If
            Next
            Process.Start(My.Application.Info.DirectoryPath + "\cam\webcam.exe", "MINIMIZED")

            ' CICLOON followed by a carriage return is sent, with PlcResponse passed for the
            ' reply.
            CallTxCncNoEme("CICLOON" & Chr(13), PlcResponse)

            Me.Cursor = Cursors.Arrow
            DoEvents(Me.Dispatcher)

            ' While the cycle runs, the list-editing, reload, repeat, QR, feeder-config and start
            ' controls are disabled. Of these buttons, only terminate and pause are enabled.
            StackPanelFUFS.IsEnabled = False
            StackPanelModo.IsEnabled = False
            DockPanelToggle.IsEnabled = False

            cmdStartWebCam.IsEnabled = False
            cmdReload.IsEnabled = False
            cmdRepeat.IsEnabled = False
            cmdQR.IsEnabled = False
            cmdAuto.IsEnabled = False
            cmdTerminaCiclo.IsEnabled = True
            cmdPausaCiclo.IsEnabled = True
            cmddnList.IsEnabled = False
            cmdupList.IsEnabled = False
            cmdEditList.IsEnabled = False
            cmdPlusList.IsEnabled = False
            cmdMinusList.IsEnabled = False
            cmdConfigFeeder.IsEnabled = False

            ' Cycles with Qty <= Done are collected first and removed in a second loop. Removing
            ' them inside the index loop would shift later items and skip some.
            Dim lstCicliDone As New List(Of CicloAutomatico)
            Dim index As Integer
            For index = 0 To VariabiliGlobali.lstCicloAutomatico.Count - 1
                If VariabiliGlobali.lstCicloAutomatico(index).Qty <= VariabiliGlobali.lstCicloAutomatico(index).Done Then
                    lstCicliDone.Add(VariabiliGlobali.lstCicloAutomatico.Item(index))
                End If
            Next
            For Each cic As CicloAutomatico In lstCicliDone
                VariabiliGlobali.lstCicloAutomatico.Remove(cic)
            Next
            dgrdLstLav.Items.Refresh()
            DoEvents(Me.Dispatcher)

            ' With no cycles left, the mode falls back to DoYou, which is item 0 of the combo.
            If VariabiliGlobali.lstCicloAutomatico.Count = 0 Then
                cboAutoMode.SelectedIndex = 0 'Su Do You
                VariabiliGlobali.ModoCicloAuto = VStudioClass.EnumClass.ModoCicloAutomatico.DoYou
            End If

            CaricaSVGCicloAuto(True)

        Catch ex As VStudioWDLL.CNCException
            Dim frmEmer As New frmEmergenza()
            frmEmer.Mess = ex.Description
            frmEmer.ShowDialog()
            IO.File.AppendAllText(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath + "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbNewLine)

        Catch ex As Exception
            Me.Cursor = Cursors.Arrow
            TerminaCicloAuto("N")
            Dim myFrmMsg As New frmMessaggiCaricatore
            myFrmMsg.Mess = ex.Message
            myFrmMsg.ApriPerEmergenza()
        End Try
    End Sub
    ''' <summary>
    ''' Returns -1 if the CNC connection fails or the cycle is stopped while waiting, 1 when the
    ''' feeder reports success, -2 when the no-paper warning returns -1, and otherwise the
    ''' ReturnValue of the message form shown for the code.
    ''' </summary>
    Private Function CaricamentoFoglio() As Integer
        'Connessione CNC'
        Connessione()
        If RisultatoConnessione <> 1 Then
            '### CONNESSIONE FALLITA
            Return -1
        Else
            ' A new machine model replaces the shared one before the axes are homed.
            VStudioWDLL.LavorazioneShared.Machine = New VStudioClass.MachineModel
            OutCommand(Chr(16))

            AzzeramentoAssi()

            'OUT-PUT
            Dim Stringa As String
            ' The M46 tilt flag comes from the material settings when a material code is set, and
            ' from the general feeder config otherwise. A second 0/1 for extra unload travel
            ' follows, so tilt on with no extra travel gives "M46 1 0".
            If MatCodeCaricatore <> "" Then
                If FeederConfig.FeederBasculaMDB Then
                    Stringa = "M46 1"
                Else
                    Stringa = "M46 0"
                End If
            Else
                If FeederConfig.FeederBascula Then
                    Stringa = "M46 1"
                Else
                    Stringa = "M46 0"
                End If

            End If

            If FeederConfig.ExtraCorsaScarico Then
                Stringa &= " 1"
            Else
                Stringa &= " 0"
            End If

            OutCommand(Stringa)
            ' The | command is sent once here and then again once a second while polling.
            OutCommand("|")

            'INPUT
            Dim CodiceRead As Double
            ' Polls until PlcResponse, with $ removed, gives a non-zero value. Val returns 0 for
            ' non-numeric text, so such replies keep the loop running. Clearing CicloAutoOn ends
            ' the wait with -1.
            While Val(PlcResponse.ToString.ToUpper.Replace("$", "")) = 0
                Delay(1)
                If CicloAutoOn Then
                    DoEvents(Me.Dispatcher)
                    OutCommand("|")
                Else
                    Return -1
                End If
            End While
            CodiceRead = Val(PlcResponse.ToString.ToUpper.Replace("$", ""))

            ' Code 1 is success. Each negative code opens its own message, as a warning or an
            ' emergency, and code 2 (no paper) maps an operator answer of -1 to -2.
            If CodiceRead = 1 Then
                Return 1
            ElseIf CodiceRead = 2 Then
                Dim myFrmMsg As New frmMessaggiCaricatore()
                myFrmMsg.Mess = VStudioClass.SharedLingua.MLingua(51, "Mancanza Carta")
                myFrmMsg.ApriPerWarning(False)
                If myFrmMsg.ReturnValue = -1 Then
                    Return -2
                Else
                    Return myFrmMsg.ReturnValue
                End If
            ElseIf CodiceRead = -1 Then
                Dim myFrmMsg As New frmMessaggiCaricatore
                myFrmMsg.Mess = VStudioClass.SharedLingua.MLingua(52, "Emergenza FC superiore")
                myFrmMsg.ApriPerEmergenza()
                Return myFrmMsg.ReturnValue
            ElseIf CodiceRead = -2 Then
                Dim myFrmMsg As New frmMessaggiCaricatore
                myFrmMsg.Mess = VStudioClass.SharedLingua.MLingua(53, "Troppa Carta")
                myFrmMsg.ApriPerWarning(False)
                Return myFrmMsg.ReturnValue
            ElseIf CodiceRead = -3 Then
                Dim myFrmMsg As New frmMessaggiCaricatore
                myFrmMsg.Mess = VStudioClass.SharedLingua.MLingua(54, "Caricatore in manuale")
                myFrmMsg.ApriPerWarning(False)
                Return myFrmMsg.ReturnValue
            ElseIf CodiceRead = -4 Then
                Dim myFrmMsg As New frmMessaggiCaricatore
                myFrmMsg.Mess = VStudioClass.SharedLingua.MLingua(78, "Timeout")
                myFrmMsg.ApriPerEmergenza()
                Return myFrmMsg.ReturnValue
            ElseIf CodiceRead = -5 Then
                Dim myFrmMsg As New frmMessaggiCaricatore
                myFrmMsg.Mess = VStudioClass.SharedLingua.MLingua(79, "Perdita Foglio")
                myFrmMsg.ApriPerEmergenza()
                Return myFrmMsg.ReturnValue
            ElseIf CodiceRead = -6 Then
                Dim myFrmMsg As New frmMessaggiCaricatore
                myFrmMsg.Mess = VStudioClass.SharedLingua.MLingua(81, "Emergenza Esterna Ciclo Carico")
                myFrmMsg.ApriPerEmergenza()
                Return myFrmMsg.ReturnValue
            ElseIf CodiceRead = -9 Then
                Dim myFrmMsg As New frmMessaggiCaricatore
                myFrmMsg.Mess = VStudioClass.SharedLingua.MLingua(85, "*Pompa spenta")
                myFrmMsg.ApriPerWarning(False)
                Return myFrmMsg.ReturnValue
            End If

        End If
    End Function

End Class
