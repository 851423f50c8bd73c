Imports System.Math
Imports VStudioWDLL.LavorazioneShared
Imports VStudioClass.SharedLingua
Imports System.IO
Imports System.Threading.Thread
Imports System.ComponentModel
Imports System.IO.Pipes
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns True when the colour string appears anywhere in PenYellow.ini beside the executable,
    ''' and False when that file is absent. The file is read again on every call. The match is a
    ''' plain substring test, so a colour "12" also matches a file that contains "112". The other
    ''' colour checks below follow the same pattern, each with its own pen file.
    ''' </summary>
    Private Function IsHalfCut(ByVal Colore As String) As Boolean
        If Not IO.File.Exists(My.Application.Info.DirectoryPath + "\PenYellow.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath + "\PenYellow.ini").Contains(Colore) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Same substring test as IsHalfCut, but against PenBrown.ini; a missing file means no colour
    ''' is a reverse cut.
    ''' </summary>
    Private Function IsReverseCut(ByVal Colore As String) As Boolean
        If Not IO.File.Exists(My.Application.Info.DirectoryPath + "\PenBrown.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath + "\PenBrown.ini").Contains(Colore) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks the colour against PenCyan.ini; False when the file is missing.
    ''' </summary>
    Private Function IsVCut(ByVal Colore As String) As Boolean
        If Not IO.File.Exists(My.Application.Info.DirectoryPath + "\PenCyan.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath + "\PenCyan.ini").Contains(Colore) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks the colour against PenMagenta.ini; False when the file is missing.
    ''' </summary>
    Private Function IsDebossing(ByVal Colore As String) As Boolean
        If Not IO.File.Exists(My.Application.Info.DirectoryPath + "\PenMagenta.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath + "\PenMagenta.ini").Contains(Colore) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks the colour against PenOrange.ini; False when the file is missing.
    ''' </summary>
    Private Function IsVGroove(ByVal Colore As String) As Boolean
        If Not IO.File.Exists(My.Application.Info.DirectoryPath + "\PenOrange.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath + "\PenOrange.ini").Contains(Colore) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks the colour against PenPink.ini; False when the file is missing.
    ''' </summary>
    Private Function IsOscillatingCut(ByVal Colore As String) As Boolean
        If Not IO.File.Exists(My.Application.Info.DirectoryPath + "\PenPink.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath + "\PenPink.ini").Contains(Colore) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks the colour against PenIndigo.ini; False when the file is missing.
    ''' </summary>
    Private Function IsPerforatingCut(ByVal Colore As String) As Boolean
        If Not IO.File.Exists(My.Application.Info.DirectoryPath + "\PenIndigo.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath + "\PenIndigo.ini").Contains(Colore) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks the colour against PenViolet.ini; False when the file is missing.
    ''' </summary>
    Private Function IsBevelCut(ByVal Colore As String) As Boolean
        If Not IO.File.Exists(My.Application.Info.DirectoryPath + "\PenViolet.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath + "\PenViolet.ini").Contains(Colore) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks the colour against PenGray.ini; False when the file is missing.
    ''' </summary>
    Private Function IsKissCut(ByVal Colore As String) As Boolean
        If Not IO.File.Exists(My.Application.Info.DirectoryPath + "\PenGray.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath + "\PenGray.ini").Contains(Colore) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks the colour against PenRed2.ini; False when the file is missing.
    ''' </summary>
    Private Function IsDrop(ByVal Colore As String) As Boolean
        If Not IO.File.Exists(My.Application.Info.DirectoryPath + "\PenRed2.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath + "\PenRed2.ini").Contains(Colore) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Clears any pending resume state, then opens the cut-order dialog modally with this window as
    ''' owner.
    ''' </summary>
    Private Sub cmdOrd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOrd.Click
        ResetResume()
        Dim fordine As New frmOrdineTaglio
        fordine.Owner = Me
        fordine.ShowDialog()
    End Sub

    ''' <summary>
    ''' Clears resume state, then shows the frmSquadra dialog modally over this window.
    ''' </summary>
    Private Sub cmdTagli_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdTagli.Click
        ResetResume()
        Dim SQUARE As New frmSquadra
        SQUARE.Owner = Me
        SQUARE.ShowDialog()
    End Sub

    Private Sub cmdExtDir_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdExtDir.Click
        ResetResume()
        Dim FExt As New CutDirectionWindow
        ' Both outside tools are looked up by the code held in their image tooltips. Or is not
        ' short-circuiting, so both lookups always run. The dialog is told it has a Bilama tool if
        ' either one has Bilama set.
        FExt.BilamaTool = GetToolByCode(imgOutsideTool.ToolTip).Bilama Or GetToolByCode(imgOutsideTool1.ToolTip).Bilama
        FExt.Owner = Me
        FExt.ShowDialog()
    End Sub

    Private Sub cmdStopFP_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdStopFP.Click
        ' The flag is always set. The single character with code 6 is sent only when the PLC is
        ' driven by program.
        PausaFinePezzo = True
        If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.BYPROGRAM Then
            OutCommand(Chr(6), False)
        End If
    End Sub

    Private Sub cmdOrigin_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOrigin.Click
        ResetResume()
        Dim FRif As New OriginSetupWindow
        FRif.ShowDialog()
        ' The value -100 in both coordinates means no origin was chosen; one changed coordinate is
        ' enough to apply it. Station 0 fills the left-station fields and any other station fills
        ' the right ones. The values arrive in mm and are converted for display before the
        ' matching button handler is invoked to apply them.
        If FRif.XPos <> -100 Or FRif.YPos <> -100 Then
            If FRif.Stazione = 0 Then
                updDistX.Text = Utility.ConvertUM("mm", FRif.XPos)
                updDistY.Text = Utility.ConvertUM("mm", FRif.YPos)
                updDistX_ButtonClick(Me, Nothing)
            Else
                updDistX1.Text = Utility.ConvertUM("mm", FRif.XPos)
                updDistY1.Text = Utility.ConvertUM("mm", FRif.YPos)
                updDistX1_ButtonClick(Me, Nothing)
            End If
        End If
    End Sub

    Private Sub cmdLifeSaver_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdLifeSaver.Click
        Dim frm As New frmLifeSaver
        frm.ShowDialog()

        ' An empty order code means the dialog was closed without choosing an order, so nothing is
        ' downloaded or loaded.
        If frm.OrderCode <> "" Then
            Try
                Me.Cursor = Cursors.Wait
                ' Pumps the dispatcher so the wait cursor is drawn before the download blocks the
                ' UI thread.
                Call DoEvents(Me.Dispatcher)
                ProcessRepositories(frm.OrderCode)
            Catch ex As Exception
                Me.Cursor = Cursors.Arrow
                MsgBox(MLingua(135, "File not found"), MsgBoxStyle.Exclamation)
                Exit Sub
            End Try

            Me.Cursor = Cursors.Arrow
            ' CInt gives the same name that ProcessRepositories built from its Integer argument.
            ' For example, order code "007" downloads and then looks for 7.vxml.
            Dim strFileName As String = VSettings.VXMLDefaultPAth & "\LifeSaver\" & CInt(frm.OrderCode) & ".vxml"
            If Not IO.File.Exists(strFileName) Then
                MsgBox(MLingua(135, "File not found"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            LoadVXML(strFileName, frm.Stations)
        End If
    End Sub

    ''' <summary>
    ''' Makes sure the LifeSaver folder exists, then downloads the order's VXML into it, overwriting
    ''' any earlier copy. Errors are not caught here; they propagate to cmdLifeSaver_Click.
    ''' </summary>
    Private Sub ProcessRepositories(ByVal framingOrderId As Integer)
        If Not IO.Directory.Exists(VSettings.VXMLDefaultPAth + "\LifeSaver") Then
            IO.Directory.CreateDirectory(VSettings.VXMLDefaultPAth + "\LifeSaver")
        End If

        Dim path As String = VSettings.VXMLDefaultPAth + "\LifeSaver\" & framingOrderId & ".vxml"
        Dim username As String = "<username>"
        Dim password As String = "<password>"

        ' HTTP Basic authentication: "user:password" is ASCII-encoded, then Base64-encoded into
        ' the Authorization header.
        Dim encoded As String = System.Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes(username + ":" + password))
        Using WC As New System.Net.WebClient()
            WC.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
            WC.Headers(Net.HttpRequestHeader.Authorization) = String.Format("Basic {0}", encoded)

            Dim sURL As String

            'URL del web 
            sURL = "https://orders.example/MatCutterAPI/api/SelnovelCutMat/" & framingOrderId

            WC.DownloadFile(sURL, path)
        End Using
    End Sub

    ''' <summary>
    ''' Converts a VXML file into the internal VDS format and loads it onto the requested stations
    ''' ("L", "R" or "LR"). It then offsets the loaded pieces by each station's origin fields and
    ''' redraws both stations.
    ''' </summary>
    Private Sub LoadVXML(ByVal FileName As String, ByVal Stations As String)
        If Not IO.File.Exists(FileName) Then
            MsgBox(MLingua(135, "File not found"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' Stale piece data is discarded first. File.Delete does not throw when the file is already
        ' absent.
        IO.File.Delete(PathSettings & "\DimaPieces.dat")

        FromDimaPieces = 1

        Dim FileName_DWG As String = FileName
        ' XMLImport writes the converted data to AppPassVXML.VDS. From here on FileName points at
        ' that converted file, while FileName_DWG keeps the source path for Pass.Info.
        Call XMLImport(FileName.ToUpper, PathSettings & "\AppPassVXML.VDS")
        FileName = PathSettings & "\AppPassVXML.VDS"

        ' Only an exact "L" request removes the left station's existing drawings. Removal targets
        ' are collected first because removing from Children while enumerating it would invalidate
        ' the enumerator.
        If Stations = "L" Then
            Dim ListDel1 As New List(Of UIElement)
            For Each child As UIElement In canvasPP.Children
                If TypeOf child Is Canvas AndAlso CType(child, Canvas).Tag = "L" Then ListDel1.Add(child)
                If TypeOf child Is Rectangle AndAlso CType(child, Rectangle).Tag = "L" Then ListDel1.Add(child)
            Next

            For Each child As UIElement In ListDel1
                canvasPP.Children.Remove(child)
            Next
        End If

        If Stations = "R" Then
            Dim ListDel2 As New List(Of UIElement)
            For Each child As UIElement In canvasPP.Children
                If TypeOf child Is Canvas AndAlso CType(child, Canvas).Tag = "R" Then ListDel2.Add(child)
                If TypeOf child Is Rectangle AndAlso CType(child, Rectangle).Tag = "R" Then ListDel2.Add(child)
            Next

            For Each child As UIElement In ListDel2
                canvasPP.Children.Remove(child)
            Next
        End If

        ' Contains is used here, so an "LR" request clears the nesting files of both stations.
        If Stations.Contains("L") Then
            If IO.File.Exists(PathSettings & "\DimNesting\LFaceDown.txt") Then IO.File.Delete(PathSettings & "\DimNesting\LFaceDown.txt")
            If IO.File.Exists(PathSettings & "\DimNesting\LNest.txt") Then IO.File.Delete(PathSettings & "\DimNesting\LNest.txt")
        End If

        If Stations.Contains("R") Then
            If IO.File.Exists(PathSettings & "\DimNesting\RFaceDown.txt") Then IO.File.Delete(PathSettings & "\DimNesting\RFaceDown.txt")
            If IO.File.Exists(PathSettings & "\DimNesting\RNest.txt") Then IO.File.Delete(PathSettings & "\DimNesting\RNest.txt")
        End If

        ' Outside cut is unchecked before resizing and loading, and re-checked below only when
        ' CutExternal is set.
        cbxOutsidecut.IsChecked = False
        cbxOutsideCut1.IsChecked = False
        DoEvents(Me.Dispatcher)

        CalcolaCanvasSize()

        DoEvents(Me.Dispatcher)
        carica(FileName, Stations)

        If Stations.Contains("L") Then
            For Each Pass As WPassepartout In ListaPassLeft
                ' Left-station pieces are shifted by the X/Y origin fields; the field text is
                ' converted to a number implicitly.
                Pass.Origin = New System.Windows.Point(Pass.Origin.X + updDistX.Text, Pass.Origin.Y + updDistY.Text)
                Pass.Info = FileName_DWG
            Next

            For Each child As Object In canvasPP.Children
                If TypeOf child Is Canvas Or TypeOf child Is Rectangle Then
                    If child.tag = "L" Then
                        ' The screen shapes receive the same offset converted to canvas units, so
                        ' drawings stay aligned with the piece origins. Their top position is
                        ' reduced by the Y offset.
                        Canvas.SetLeft(child, Canvas.GetLeft(child) + XVideo(ConvertUM(VSettings.UM, updDistX.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Width)))
                        Canvas.SetTop(child, Canvas.GetTop(child) - YVideoTop(ConvertUM(VSettings.UM, updDistY.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Height)))
                    End If
                End If
            Next
            RedrawAllPass(1)
        End If

        If Stations.Contains("R") Then
            For Each Pass As WPassepartout In ListaPassRight
                ' On the right station the X offset is subtracted rather than added, while Y is
                ' still added.
                Pass.Origin = New System.Windows.Point(Pass.Origin.X - updDistX1.Text, Pass.Origin.Y + updDistY1.Text)
                Pass.Info = FileName_DWG
            Next
            For Each child As Object In canvasPP.Children
                If TypeOf child Is Canvas Or TypeOf child Is Rectangle Then
                    If child.tag = "R" Then
                        Canvas.SetLeft(child, Canvas.GetLeft(child) - XVideo(ConvertUM(VSettings.UM, updDistX1.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Width)))
                        Canvas.SetTop(child, Canvas.GetTop(child) - YVideoTop(ConvertUM(VSettings.UM, updDistY1.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Height)))
                    End If
                End If
            Next
            RedrawAllPass(1)
        End If

        If VSettings.CutExternal Then
            cbxOutsidecut.IsChecked = True
            cbxOutsideCut1.IsChecked = True
        End If

        ' Both stations are redrawn even if only one was loaded, and the mat size is recalculated
        ' last.
        RedrawAllPass(0)
        RedrawAllPass(1)
        MatDimension()
    End Sub

    Private Sub CheckHotFolder(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Done.flg signals that the hot folder is ready. Only the first VXML returned by GetFiles
        ' is loaded per call.
        If IO.File.Exists(VSettings.HotFolder & "\Done.flg") Then
            Dim VXMLToLoad() As String = IO.Directory.GetFiles(VSettings.HotFolder, "*.VXML")
            If VXMLToLoad.Length < 1 OrElse Not IO.File.Exists(VXMLToLoad(0)) Then
                ' The flag is removed even when no VXML is found, so the warning is not repeated
                ' on every later check.
                IO.File.Delete(VSettings.HotFolder & "\Done.flg")
                MsgBox(MLingua(56, "File not found"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            Dim FileName As String = VXMLToLoad(0)
            ' A single physical station without the virtual two-station option loads only to the
            ' left; otherwise both stations are loaded.
            If Machine.Stations = 1 And Not VSettings.Virtual2Stations Then
                LoadVXML(FileName, "L")
            Else
                LoadVXML(FileName, "LR")
            End If
            If Not IO.Directory.Exists(VSettings.HotFolder & "\Backup") Then IO.Directory.CreateDirectory(VSettings.HotFolder & "\Backup")
            ' The file is backed up (overwriting a same-named backup) and then deleted together
            ' with the flag, so the next check will not load it again.
            IO.File.Copy(FileName, VSettings.HotFolder & "\Backup\" & FileName.Substring(FileName.LastIndexOf("\") + 1), True)
            IO.File.Delete(FileName)
            IO.File.Delete(VSettings.HotFolder & "\Done.flg")
        End If
    End Sub

    Private Sub cmdProtezione_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdProtezione.Click
        ResetResume()
        Dim frm As New frmProtection
        frm.ShowDialog()
    End Sub

    Private Sub cmdBlocOFF_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles cmdBlocOFF.PreviewMouseLeftButtonUp
        ' Toggles clamping. When clamps are currently off, this only clears the flag and restores
        ' the icon. Otherwise Bloccaggio is called for station 0, and also for station 1 on
        ' two-station machines, before the flag and icon change. The state is mirrored into Lav
        ' when one exists.
        If BloccaggiOFF Then
            BloccaggiOFF = False
            Dim uri As System.Uri = New Uri("immagini\blocon.ico", UriKind.Relative)
            imgBlocOnOff.Source = New Imaging.BitmapImage(uri)
            If Lav IsNot Nothing Then Lav._BloccaggiOFF = False
        Else
            If Machine.Stations = 1 Then
                Call Bloccaggio(1, 0, True)
            Else
                Call Bloccaggio(1, 0, True)
                Call Bloccaggio(1, 1, True)
            End If

            BloccaggiOFF = True
            Dim uri As System.Uri = New Uri("immagini\blocoff.ico", UriKind.Relative)
            imgBlocOnOff.Source = New Imaging.BitmapImage(uri)
            If Lav IsNot Nothing Then Lav._BloccaggiOFF = True
        End If
    End Sub

    Private Sub CreateNamedPipeServer()
        ' The value -1 allows the maximum number of server instances. WaitForConnection blocks
        ' until a client connects, so this runs inside the BackgroundWorker rather than on the UI
        ' thread.
        pipeserver = New NamedPipeServerStream("PipeServerSC", PipeDirection.InOut, -1)
        pipeserver.WaitForConnection()
        ProcessMessage(pipeserver)
    End Sub

    ''' <summary>
    ''' Performs one exchange per connection: it writes an identifying string, reads one reply into
    ''' MessaggioRicevuto, and closes the pipe. Any error leaves the message empty, which matches no
    ''' case in RecevedFromPipeServer.
    ''' </summary>
    Private Sub ProcessMessage(pipeserverloc As NamedPipeServerStream)
        ' Set up objects to read and write to the pipe (and read the contents)
        MessaggioRicevuto = ""
        Try
            Dim ios As New VStudioClass.StreamReadWriteToString(pipeserverloc)
            ios.WriteString("SelnoVel")
            MessaggioRicevuto = ios.ReadString()
        Catch ex As Exception
        End Try
        pipeserverloc.Close()
    End Sub

    ''' <summary>
    ''' Acts on the message just received, then replaces the worker with a fresh one wired to the
    ''' same two handlers and starts it again. This keeps the pipe server listening for one client
    ''' after another indefinitely.
    ''' </summary>
    Private Sub DoWorkCompleted()
        RecevedFromPipeServer()
        bw.Dispose()
        bw = New BackgroundWorker
        AddHandler bw.DoWork, Sub(a, b)
                                  CreateNamedPipeServer()
                              End Sub

        AddHandler bw.RunWorkerCompleted, Sub(a, b)
                                              DoWorkCompleted()
                                          End Sub
        bw.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Dispatches the pipe message to the matching UI action; unknown or empty messages are
    ''' ignored.
    ''' </summary>
    Private Sub RecevedFromPipeServer()
        Select Case MessaggioRicevuto
            Case "STATOCONNESSIONE"
                ' While a connection attempt is in progress an empty status is reported; otherwise
                ' the machine's connected state is reported.
                If ConnessioneInCorso Then
                    MessaggioAImageCut("")
                Else
                    If Machine.Connected Then
                        MessaggioAImageCut("SMARTCUTCONNESSO")
                    Else
                        MessaggioAImageCut("SMARTCUTNONCONNESSO")
                    End If
                End If
            Case "ATTIVASMARTCUT"
                If IsActive Then
                    Call frmCutting_Activated(Me, Nothing)
                Else
                    Dim myprocess As Process
                    ' Every running process is scanned, so the last one whose upper-cased name
                    ' contains "SMARTCUT" is the one brought to the foreground.
                    For Each ips As Process In Process.GetProcesses()
                        If ips.ProcessName.ToString().ToUpper.Contains("SMARTCUT") Then
                            myprocess = ips
                        End If
                    Next
                    AppActivate(myprocess.Id)
                End If

            Case "POSIZIONAPERCAMBIOTESTA"
                PosizionaPerCambioTesta()
            Case "SPENGIPOMPA"
                SpengiPompa()
            Case "ONOFFVUOTO"
                cmdVuoto_Click(Me, Nothing)
            Case "TORIGHT"
                cmdToRight_PreviewMouseLeftButtonUp(Me, Nothing)
            Case "TOLEFT"
                cmdToLeft_PreviewMouseLeftButtonUp(Me, Nothing)
            ' CAMISSTARTED and GO only set flags; acting on those flags is left to the code that
            ' reads CamAttiva and FotoPronta.
            Case "CAMISSTARTED"
                CamAttiva = True
            Case "GO"
                FotoPronta = True
        End Select
    End Sub

    ''' <summary>
    ''' Creates a statistics backup in admin-user mode for this machine's serial number; any failure
    ''' is ignored so it never interrupts the caller.
    ''' </summary>
    Private Sub BackupStat()
        Try
            VStudioClassFW4.SincroBackup.CreateBackupStatistiche(VStudioClass.EnumClass.BackupMode.AdminUser, Machine.Matricola, PathSettings)
        Catch ex As Exception
        End Try
    End Sub

End Class
