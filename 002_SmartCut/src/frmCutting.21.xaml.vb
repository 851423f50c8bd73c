' Handles the operator commands of the cutting window. Pen colours are mapped to cut types by
' looking them up in ini files beside the executable, and toolbar handlers open modal setup
' dialogs. VXML jobs arrive from a web download, a hot folder or a file, and all of them go
' through LoadVXML. LoadVXML converts the file to a VDS, clears earlier station drawings and
' nesting files, loads the VDS through carica, then shifts pieces and canvas shapes by the station
' offsets. A background worker runs a named pipe server: each finished exchange is dispatched as a
' command and a fresh worker is started, so the pipe keeps listening.
Imports VStudioWDLL
Imports VStudioWDLL.DimNestingThickness
Imports System.IO
Imports System.IO.File
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.Integration
Imports System.Windows.Threading
Imports SharpVectors.Converters
Imports SharpVectors.Renderers
Imports SharpVectors.Renderers.Wpf
Imports VStudioWDLL.LavorazioneShared
Imports VStudioClass
Imports VStudioClassFW4
Imports System.ComponentModel
Imports System.IO.Pipes
Imports System.Drawing.Imaging
Imports System.ServiceModel
Imports System.Net
Imports System.Security

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' DoWorkCompleted disposes the current instance and creates a new one, so this field must
    ''' already hold a running worker when the first pipe exchange completes.
    ''' </summary>
    Dim _backgroundWorker As BackgroundWorker

#Region "PROPRIETA"

#Region "IN CORSO DI LAVORAZIONE"
    ''' <summary>
    ''' Returns True when the colour text appears anywhere in PenYellow.ini, and False when the file
    ''' is missing. Contains is a case-sensitive substring test, so colour "12" also matches a file
    ''' holding "112". The file is read again on every call.
    ''' </summary>
    Private Function IsHalfCut(Colore As String) As Boolean
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenYellow.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same substring lookup as IsHalfCut, against PenBrown.ini.
    ''' </summary>
    Private Function IsReverseCut(Colore As String) As Boolean
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBrown.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same substring lookup, against PenCyan.ini; a missing file means False.
    ''' </summary>
    Private Function IsVCut(Colore As String) As Boolean
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenCyan.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same substring lookup, against PenMagenta.ini.
    ''' </summary>
    Private Function IsDebossing(Colore As String) As Boolean
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenMagenta.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same substring lookup, against PenOrange.ini.
    ''' </summary>
    Private Function IsVGroove(Colore As String) As Boolean
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenOrange.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same substring lookup, against PenPink.ini.
    ''' </summary>
    Private Function IsOscillatingCut(Colore As String) As Boolean
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenPink.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenPink.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same substring lookup, against PenIndigo.ini.
    ''' </summary>
    Private Function IsPerforatingCut(Colore As String) As Boolean
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenIndigo.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same substring lookup, against PenViolet.ini.
    ''' </summary>
    Private Function IsBevelCut(Colore As String) As Boolean
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenViolet.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenViolet.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same substring lookup, against PenGray.ini.
    ''' </summary>
    Private Function IsKissCut(Colore As String) As Boolean
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenGray.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenGray.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same substring lookup, against PenRed2.ini.
    ''' </summary>
    Private Function IsDrop(Colore As String) As Boolean
        If Not System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenRed2.ini") Then Return False
        If IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenRed2.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#End Region

#Region "FUNCTIONS"

#Region "PLUGIN"

#Region "ORDINE DI TAGLIO"
    Private Sub cmdOrd_Click(sender As Object, e As RoutedEventArgs) Handles cmdOrd.Click
        ' ResetResume runs before the dialog opens, as in the other toolbar handlers that start a
        ' new setup.
        ResetResume()
        Dim fordine As New frmOrdineTaglio

        ' Setting Owner keeps the modal dialog above this window.
        fordine.Owner = Me
        fordine.ShowDialog()

    End Sub
#End Region
#Region "TAGLIO SQUADRA"
    Private Sub cmdTagli_Click(sender As Object, e As RoutedEventArgs) Handles cmdTagli.Click
        ResetResume()
        Dim SQUARE As New frmSquadra

        SQUARE.Owner = Me
        SQUARE.ShowDialog()
    End Sub
#End Region
#Region "TAGLI ESTERNI"
    Private Sub cmdExtDir_Click(sender As Object, e As RoutedEventArgs) Handles cmdExtDir.Click
        ResetResume()
        Dim FExt As New CutDirectionWindow
        ' The tooltips of the two outside-tool images hold tool codes. The dialog gets True if
        ' either tool is a Bilama tool; Or evaluates both lookups.
        FExt.BilamaTool = GetToolByCode(imgOutsideTool.ToolTip).Bilama Or GetToolByCode(imgOutsideTool1.ToolTip).Bilama
        FExt.Owner = Me
        FExt.ShowDialog()
    End Sub
#End Region
#Region "STOP FINE PEZZO"
    Private Sub cmdStopFP_Click(sender As Object, e As RoutedEventArgs) Handles cmdStopFP.Click
        ' The end-of-piece pause flag is set for every PLC type. Only the SITMECOSPAInterBase PLC
        ' is also sent a control character at once.
        PausaFinePezzo = True
        If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.SITMECOSPAInterBase Then

            OutCommand(Chr(6), False)
        End If
    End Sub
#End Region
#Region "RIFERIMENTI PEZZO"
    Private Sub cmdOrigin_Click(sender As Object, e As RoutedEventArgs) Handles cmdOrigin.Click
        ResetResume()
        Dim FRif As New OriginSetupWindow

        FRif.ShowDialog()
        ' The dialog signals "no change" by returning -100 for both X and Y. Because And needs
        ' both, a single -100 is still applied as an offset.
        If FRif.XPos = -100 And FRif.YPos = -100 Then
            'non cambiare niente
        Else
            If FRif.Stazione = VStudioClass.EnumClass.Stazioni.Left Then
                ' The offsets are converted from mm to the current units, then applied through the
                ' station's distance-button handler, as if the operator had clicked it.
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
#End Region
#Region "LIFE SAVER"
    Private Sub cmdLifeSaver_Click(sender As Object, e As RoutedEventArgs) Handles cmdLifeSaver.Click
        Dim Lifesaverwin As New frmLifeSaver
        Lifesaverwin.ShowDialog()
        ' An empty order code means the dialog was closed without choosing an order.
        If Lifesaverwin.OrderCode = "" Then
            Return
        End If

        Dim VxmlFile As String
        Try
            Cursor = Input.Cursors.Wait
            Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.DoEvents(Me.Dispatcher)
            ' ProcessRepositories takes an Integer, so a non-numeric code throws inside this Try.
            ' It then shows the same "File not found" message as a failed download.
            ProcessRepositories(Lifesaverwin.OrderCode)

        Catch ex As Exception
            ' The cursor is reset here because Exit Sub skips the reset below.
            Cursor = Input.Cursors.Arrow
            MsgBox(SharedLingua.MLingua(135, "File not found"), MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

        Cursor = Input.Cursors.Arrow
        ' CInt rebuilds the same name that ProcessRepositories wrote, so "007" becomes "7.vxml".
        VxmlFile = LavorazioneShared.VSettings.VXMLDefaultPAth & "\LifeSaver\" & CInt(Lifesaverwin.OrderCode) & ".vxml"
        If Not File.Exists(VxmlFile) Then
            MsgBox(SharedLingua.MLingua(135, "File not found"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        LoadVXML(VxmlFile, Lifesaverwin.Stations)
    End Sub
    ''' <summary>
    ''' Downloads the order's VXML into the LifeSaver subfolder as &lt;id&gt;.vxml, creating the
    ''' folder first. DownloadFile overwrites an existing file of that name and throws on an HTTP or
    ''' network failure, which the caller catches.
    ''' </summary>
    Private Sub ProcessRepositories(framingOrderId As Integer)
        If (Not Directory.Exists(LavorazioneShared.VSettings.VXMLDefaultPAth & "\LifeSaver")) Then
            Directory.CreateDirectory(LavorazioneShared.VSettings.VXMLDefaultPAth & "\LifeSaver")
        End If

        Dim vxmlDirectory As String = LavorazioneShared.VSettings.VXMLDefaultPAth & "\LifeSaver\" & framingOrderId & ".vxml"

        Dim LCid As String = "<CLIENT_ID>"
        Dim LCpwd As String = "<CLIENT_PASSWORD>"
        ' The Basic authorization value is the ASCII bytes of "id:password" in Base64.
        Dim myAuthInfo As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(LCid & ":" & LCpwd))

        Using client = New WebClient
            client.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
            client.Headers(HttpRequestHeader.Authorization) =
                String.Format("Basic {0}", myAuthInfo)

            Dim vxmlUrl As String = "https://orders.example/MatCutterAPI/api/SelnovelCutMat/" & framingOrderId

            client.DownloadFile(vxmlUrl, vxmlDirectory)
        End Using
    End Sub
#End Region

#Region "CARICA VXML"
    ''' <summary>
    ''' Stations is "L", "R" or "LR". Single letters clear that station's existing shapes; Contains
    ''' checks below let "LR" act on both stations for nesting files, offsets and redraws.
    ''' </summary>
    Private Sub LoadVXML(FileName As String, Stations As String)
        Dim BypassFine As String

        If Not File.Exists(FileName) Then
            MsgBox(SharedLingua.MLingua(135, "File not found"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' Deleting the pieces file and setting FromDimaPieces happen before the import.
        ' File.Delete does nothing when the file is absent.
        File.Delete(LavorazioneShared.PathSettings & "\DimaPieces.dat")
        LavorazioneShared.FromDimaPieces = 1
        ' The original path is kept because FileName is replaced by the converted VDS path below.
        ' It is later stored in each loaded piece's Info.
        BypassFine = FileName
        XMLImport(FileName.ToUpper, LavorazioneShared.PathSettings & "\AppPassVXML.VDS")
        FileName = LavorazioneShared.PathSettings & "\AppPassVXML.VDS"
        ' Only an exact "L" or "R" removes shapes tagged for that station; "LR" removes none here.
        ' Matches are collected first because removing from Children inside For Each would throw.
        If Stations = "L" Then
            Dim lToRemove As New List(Of UIElement)
            For Each child As UIElement In canvasPP.Children
                If TypeOf (child) Is Canvas AndAlso CType(child, Canvas).Tag = "L" Then
                    lToRemove.Add(child)
                ElseIf TypeOf (child) Is System.Windows.Shapes.Rectangle AndAlso CType(child, System.Windows.Shapes.Rectangle).Tag = "L" Then
                    lToRemove.Add(child)
                End If
            Next
            For Each elementToRemove In lToRemove
                canvasPP.Children.Remove(elementToRemove)
            Next
        End If
        If Stations = "R" Then
            Dim lToRemove As New List(Of UIElement)
            For Each child As UIElement In canvasPP.Children
                If TypeOf (child) Is Canvas AndAlso CType(child, Canvas).Tag = "R" Then
                    lToRemove.Add(child)
                ElseIf TypeOf (child) Is System.Windows.Shapes.Rectangle AndAlso CType(child, System.Windows.Shapes.Rectangle).Tag = "R" Then
                    lToRemove.Add(child)
                End If
            Next
            For Each elementToRemove In lToRemove
                canvasPP.Children.Remove(elementToRemove)
            Next
        End If
        ' Nesting and face-down files are deleted for each station named, so a new load does not
        ' reuse the previous layout.
        If Stations.Contains("L") Then
            If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt") Then
                File.Delete(LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt")
            End If
            If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\LNest.txt") Then
                File.Delete(LavorazioneShared.PathSettings & "\DimNesting\LNest.txt")
            End If
        End If
        If Stations.Contains("R") Then
            If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt") Then
                File.Delete(LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt")
            End If
            If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\RNest.txt") Then
                File.Delete(LavorazioneShared.PathSettings & "\DimNesting\RNest.txt")
            End If
        End If
        ' Outside-cut boxes are cleared before loading and rechecked afterwards only when the
        ' CutExternal setting is on.
        cbxOutsidecut.IsChecked = False
        cbxOutsideCut1.IsChecked = False

        ' Pumping the dispatcher lets pending layout finish before the canvas size is computed and
        ' the file is drawn.
        Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.DoEvents(Me.Dispatcher)
        CalcolaCanvasSize()
        Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.DoEvents(Me.Dispatcher)
        carica(FileName, Stations)

        If Stations.Contains("L") Then

            ' Left pieces move by +X and +Y; the offset text is converted implicitly, so
            ' non-numeric text throws.
            For Each p In LavorazioneShared.ListaPassLeft
                p.Origin = New Point(p.Origin.X + updDistX.Text, p.Origin.Y + updDistY.Text)
                CType(p, Passepartout).Info = BypassFine
            Next
            For Each child In canvasPP.Children
                If TypeOf child Is Canvas Or TypeOf child Is System.Windows.Shapes.Rectangle Then
                    If child.tag = "L" Then
                        ' Canvas Y grows downward, so the vertical offset is subtracted from Top
                        ' while X is added to Left.
                        Canvas.SetLeft(child, Canvas.GetLeft(child) + Utility.XVideo(Utility.ConvertUM(VStudioWDLL.LavorazioneShared.VSettings.UM, updDistX.Text), canvasPP, Utility.ConvertUM("mm", VStudioWDLL.LavorazioneShared.Machine.Dimensione.Width)))
                        Canvas.SetTop(child, Canvas.GetTop(child) - Utility.YVideoTop(Utility.ConvertUM(VStudioWDLL.LavorazioneShared.VSettings.UM, updDistY.Text), canvasPP, Utility.ConvertUM("mm", VStudioWDLL.LavorazioneShared.Machine.Dimensione.Height)))
                    End If
                End If
            Next
            RedrawAllPass(VStudioClass.EnumClass.Stazioni.Right)
        End If

        If Stations.Contains("R") Then

            For Each p In LavorazioneShared.ListaPassRight
                ' On the right station X is subtracted. Example: origin (100,50) with offsets 20
                ' and 10 becomes (80,60).
                p.Origin = New Point(p.Origin.X - updDistX1.Text, p.Origin.Y + updDistY1.Text)
                CType(p, Passepartout).Info = BypassFine
            Next
            For Each child In canvasPP.Children
                If TypeOf child Is Canvas Or TypeOf child Is System.Windows.Shapes.Rectangle Then
                    If child.tag = "R" Then
                        Canvas.SetLeft(child, Canvas.GetLeft(child) - Utility.XVideo(Utility.ConvertUM(LavorazioneShared.VSettings.UM, updDistX1.Text), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                        Canvas.SetTop(child, Canvas.GetTop(child) - Utility.YVideoTop(Utility.ConvertUM(LavorazioneShared.VSettings.UM, updDistY1.Text), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                    End If
                End If
            Next
            RedrawAllPass(VStudioClass.EnumClass.Stazioni.Right)
        End If
        If LavorazioneShared.VSettings.CutExternal Then
            cbxOutsidecut.IsChecked = True
            cbxOutsideCut1.IsChecked = True
        End If
        ' Both stations are redrawn at the end whatever Stations held, and MatDimension runs last
        ' on the final layout.
        RedrawAllPass(VStudioClass.EnumClass.Stazioni.Left)
        RedrawAllPass(VStudioClass.EnumClass.Stazioni.Right)
        MatDimension()
    End Sub

#End Region

#Region "HOT FOLDER"
    ''' <summary>
    ''' The (sender, EventArgs) signature suits a timer tick. Done.flg is the signal that a writer
    ''' has finished, and nothing is read until it exists.
    ''' </summary>
    Private Sub CheckHotFolder(sender As Object, e As EventArgs)
        If File.Exists(LavorazioneShared.VSettings.HotFolder & "\Done.flg") Then
            Dim VxmlToLoad As String()
            VxmlToLoad = IO.Directory.GetFiles(LavorazioneShared.VSettings.HotFolder, "*.VXML")
            ' The flag is deleted even when no VXML is present, so the message is not raised again
            ' on every tick.
            If VxmlToLoad.Length < 1 Then
                File.Delete(LavorazioneShared.VSettings.HotFolder & "\Done.flg")
                MsgBox(SharedLingua.MLingua(56, "File not found"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            ' Only the first file GetFiles returns is loaded per flag; any others wait for a later
            ' flag.
            Dim Filetoload As String = VxmlToLoad(0)
            If Not File.Exists(Filetoload) Then
                File.Delete(LavorazioneShared.VSettings.HotFolder & "\Done.flg")
                MsgBox(SharedLingua.MLingua(56, "File not found"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' A one-station machine without Virtual2Stations loads on the left only; otherwise
            ' both stations are loaded.
            If VStudioWDLL.LavorazioneShared.Machine.Stations = 1 And Not VStudioWDLL.LavorazioneShared.VSettings.Virtual2Stations Then
                LoadVXML(Filetoload, "L")
            Else
                LoadVXML(Filetoload, "LR")
            End If
            If Not Directory.Exists(LavorazioneShared.VSettings.HotFolder & "\Backup") Then Directory.CreateDirectory(LavorazioneShared.VSettings.HotFolder & "\Backup")
            ' The backup copy overwrites a same-named earlier backup. Deleting the source and the
            ' flag afterwards stops the next tick from reloading the job.
            File.Copy(Filetoload, LavorazioneShared.VSettings.HotFolder & "\Backup\" & Filetoload.Substring(Filetoload.LastIndexOf("\") + 1), True)
            File.Delete(Filetoload)
            File.Delete(LavorazioneShared.VSettings.HotFolder & "\Done.flg")
        End If
    End Sub


#End Region
#Region "PROTEZIONE"
    Private Sub cmdProtezione_Click(sender As Object, e As RoutedEventArgs) Handles cmdProtezione.Click
        ResetResume()
        Dim fProtezione As New frmProtection

        fProtezione.ShowDialog()
    End Sub
#End Region
#Region "TAGLIO OFF"
    ''' <summary>
    ''' When clamping is turned off, Bloccaggio is called for every installed station before the
    ''' flag is set. The Lav copy of the flag is kept in step only while a job object exists.
    ''' </summary>
    Private Sub cmdBlocOFF_PreviewMouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles cmdBlocOFF.PreviewMouseLeftButtonUp
        If VStudioWDLL.LavorazioneShared.BloccaggiOFF Then
            VStudioWDLL.LavorazioneShared.BloccaggiOFF = False
            Dim bloccaggiON As New Uri("immagini\blocon.ico", UriKind.Relative)
            imgBlocOnOff.Source = New Imaging.BitmapImage(bloccaggiON)
            If Lav IsNot Nothing Then Lav._BloccaggiOFF = False
        Else

            If VStudioWDLL.LavorazioneShared.Machine.Stations = 1 Then
                VStudioWDLL.LavorazioneShared.Bloccaggio(VStudioClass.EnumClass.Bloccaggi.Both, VStudioClass.EnumClass.Stazioni.Left, True)
            Else
                VStudioWDLL.LavorazioneShared.Bloccaggio(VStudioClass.EnumClass.Bloccaggi.Both, VStudioClass.EnumClass.Stazioni.Left, True)
                VStudioWDLL.LavorazioneShared.Bloccaggio(VStudioClass.EnumClass.Bloccaggi.Both, VStudioClass.EnumClass.Stazioni.Right, True)
            End If
            VStudioWDLL.LavorazioneShared.BloccaggiOFF = True
            Dim bloccaggiOFF As New Uri("immagini\blocoff.ico", UriKind.Relative)
            imgBlocOnOff.Source = New Imaging.BitmapImage(bloccaggiOFF)
            If Lav IsNot Nothing Then Lav._BloccaggiOFF = True
        End If

    End Sub
#End Region
#Region "INTER PROCESS COMMUNICATION"
    Private Sub CreateNamedPipeServer()
        ' A max-instances value of -1 means MaxAllowedServerInstances. WaitForConnection blocks
        ' the worker thread until a client connects.
        pipeserver = New NamedPipeServerStream("PipeServerSC", PipeDirection.InOut, -1)
        pipeserver.WaitForConnection()
        ProcessMessage(pipeserver)
    End Sub

    ''' <summary>
    ''' The exchange is fixed: the server writes its identifier first, then reads one reply.
    ''' Clearing MessaggioRicevuto first means a failed exchange leaves an empty string, which
    ''' matches no command. Exceptions are swallowed, and the pipe is always closed.
    ''' </summary>
    Private Sub ProcessMessage(pipeserverloc As NamedPipeServerStream)
        Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.MessaggioRicevuto = ""
        Try
            Dim ss As New StreamReadWriteToString(pipeserverloc)
            ss.WriteString("SelnoVel")
            Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.MessaggioRicevuto = ss.ReadString
        Catch ex As Exception

        End Try
        pipeserverloc.Close()
    End Sub

    ''' <summary>
    ''' This runs from RunWorkerCompleted, then rebuilds the worker with the same two handlers. The
    ''' chain serves one connection at a time and restarts after every exchange, failed or not.
    ''' </summary>
    Private Sub DoWorkCompleted()

        RecevedFromImageCut()
        _backgroundWorker.Dispose()
        _backgroundWorker = New BackgroundWorker()
        AddHandler _backgroundWorker.DoWork, Sub() CreateNamedPipeServer()
        AddHandler _backgroundWorker.RunWorkerCompleted, Sub() DoWorkCompleted()
        _backgroundWorker.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Dispatches the last pipe message as a command; unknown text is ignored.
    ''' </summary>
    Private Sub RecevedFromImageCut()
        Dim strTest As String = Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.MessaggioRicevuto
        Select Case strTest
            Case "STATOCONNESSIONE"
                ' While a connection attempt is in progress the reply is empty; otherwise the
                ' reply reports whether the machine is connected.
                If Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.ConnessioneInCorso Then
                    Utility.PipeMessageToServer("")
                Else
                    If LavorazioneShared.Machine.Connected Then
                        Utility.PipeMessageToServer("SMARTCUTCONNESSO")
                    Else
                        Utility.PipeMessageToServer("SMARTCUTNONCONNESSO")
                    End If

                End If

            Case "ATTIVASMARTCUT"
                ' If this window is already active, only the Activated handler runs. Otherwise the
                ' last process whose upper-cased name contains the search text is brought to the
                ' front.
                If Me.IsActive Then

                    frmCutting_Activated(Me, Nothing)
                Else
                    Dim ProcessCollection As Process() = System.Diagnostics.Process.GetProcesses()
                    Dim smartCutProcess As Process

                    For Each proc As Process In ProcessCollection
                        If proc.ProcessName.ToString.ToUpper.Contains("SMARTCUT") Then smartCutProcess = proc

                    Next

                    AppActivate(smartCutProcess.Id)
                End If
            Case "POSIZIONAPERCAMBIOTESTA"
                LavorazioneShared.PosizionaPerCambioTesta()
            Case "SPENGIPOMPA"
                LavorazioneShared.SpengiPompa()
            Case "ONOFFVUOTO"
                cmdVuoto_Click(Me, Nothing)
            Case "TORIGHT"
                cmdToRight_PreviewMouseLeftButtonUp(Me, Nothing)
            Case "TOLEFT"
                cmdToLeft_PreviewMouseLeftButtonUp(Me, Nothing)
            Case "CAMISSTARTED"
                ' CamAttiva and FotoPronta are only set here; other code reads them.
                CamAttiva = True
            Case "GO"
                FotoPronta = True
        End Select
    End Sub
#End Region
#End Region
#End Region

#Region "BACKUP STAT"
    ''' <summary>
    ''' Any failure of the statistics backup is swallowed, so callers never see an error.
    ''' </summary>
    Private Sub BackupStat()
        Try
            VStudioClassFW4.SincroBackup.CreateBackupStatistiche(VStudioClass.EnumClass.BackupMode.AutoBkp, LavorazioneShared.Machine.Matricola, LavorazioneShared.PathSettings)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub BackupStatFinished()
        Try
            ' Writes the current date as day/month/year with no zero padding, and ignores any
            ' write error.
            File.WriteAllText(My.Application.Info.DirectoryPath & "\_statbkpdate.dat", Now.Day.ToString & "/" & Now.Month.ToString & "/" & Now.Year.ToString)
        Catch ex As Exception

        End Try
    End Sub

#End Region
End Class
