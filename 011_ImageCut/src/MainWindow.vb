' Main window of a cutting application that imports a vector drawing, lays it out as pass elements
' on a canvas, works out the corner positions of the registration marks, and can move the machine
' camera to them to start reading. OpenPDF reads the first page of a PDF, scales it to the sheet,
' and draws each top-level drawing through DisegnaMulti. It then reduces the collected marks to
' four bounding-box corners, either in listaPosTeoricheCrocini or in each Lettura of listaLetture.
' On activation the window polls flag files to reload settings, to repeat the last job, or to
' import a file named in a command-line data file and optionally position the camera and search
' for marks. On closing it saves unfinished automatic jobs, closes the pipe and camera, and ends
' the processes of the application.
Imports System.Windows
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Collections.Generic
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Microsoft.Win32
Imports VStudioWDLL
Imports VStudioClass
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.OleDb
Imports System.Windows.Threading
Imports VStudioWDLL.LavorazioneShared
Imports QRCodeEncoderDecoderLibrary
Imports System.IO.Pipes
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits Window

    Private PelForArray As New PassElement(Nothing)
    Private ListOfGuideLines As New List(Of String)
    Private CreateGroupForMultipleSelect As Boolean = False
    Private ScatenaSelectionChangedComboBox As Boolean = True
    Private selectedElement As New UIElement
    Private SelectedPassElements As New List(Of PassElement)
    Private selected As Boolean = False
    Private GestitoMouseDownd As Boolean = False
    Private CopiedPassElements As New List(Of PassElement)
    Private GroupsToPaste As New List(Of Integer)
    Private tmrResize As New DispatcherTimer
    ''' <summary>
    ''' Undo and redo history stored as full Passepartout snapshots, with MaxUndoRedo as the
    ''' intended limit and ActualUndoStep as the current position in it.
    ''' </summary>
    Private ListForUndoRedo As New List(Of Passepartout)
    Private MaxUndoRedo As Integer = 50
    Private ActualUndoStep As Integer = -1000
    Private AfterUndo As Boolean = False
    Private AfterRedo As Boolean = False
    Public tmrFrecce As New DispatcherTimer
    Private ListaDetTool As New List(Of ToolsDetail)
    Private menuAttivo As Boolean = True
    Private RiposizionamentoPerQRCode As Boolean = False

    Private strumentitoDo1 As Boolean = True
    Private strumentitoDo2 As Boolean = True
    Private strumentitoDo3 As Boolean = True
    Private strumentitoDo4 As Boolean = True

    Private proprietàtoDo1 As Boolean = True
    Private proprietàtoDo2 As Boolean = True
    Private proprietàtoDo3 As Boolean = True
    Private proprietàtoDo4 As Boolean = True

    Private ClickatoNelVuoto As Boolean = False

    Private selrec As New System.Windows.Shapes.Rectangle
    Private startpoint As New System.Windows.Point
    Private DisegnatoRettangolo As Boolean = False
    Private pos As Boolean = False
    Private pt As New System.Windows.Point

    Private tmrCorcini As New DispatcherTimer
    Private lstMk3Point As New List(Of System.Windows.Point)

    Private ripartireDaSecondoCrocino As Boolean = False
    Private ripartireDaTerzoCrocino As Boolean = False
    Private ripartireDaQuartoCrocino As Boolean = False
    Private spostamentoSuPrimoCrocino As Boolean = True

    Private RipartireDaLettura As Integer = 0

    Private PosCrocinoReale As New System.Windows.Point

    Private listaLetture As New List(Of Lettura) 'la lista di persort dei crocini, le misure e le altezze (se possibile)

    ''' <summary>
    ''' Kept from a previous import; OpenPDF resets NPGPREV to Nothing and PrevNoStroke to False
    ''' before drawing a new page.
    ''' </summary>
    Private NPGPREV As System.Windows.Media.PathGeometry
    Private NPGPREVPassCount As Integer
    Private PrevNoStroke As Boolean

    ''' <summary>
    ''' Holds the root of the last PDF drawing result, kept as Object.
    ''' </summary>
    Private ODG As Object

    ''' <summary>
    ''' Closed in MainWindow_Closing.
    ''' </summary>
    Private pipeserver As NamedPipeServerStream

    Public lstBorderPointFU As New List(Of System.Windows.Point)
    Public lstBorderPointFD As New List(Of System.Windows.Point)

    Private lstPosiozioneCrociniRicalcolata As New List(Of System.Windows.Point)
    Private lstPosiozioneCrociniLetta As New List(Of System.Windows.Point)
    Public CrociniPosizioneRelativaAdAngoli As New List(Of Windows.Point)


    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Loads page 0 of pdfFile into MyPassP, setting the sheet size from the page. Rotated turns
    ''' the layout after drawing, and orgFileName supplies the shown name and MyPassP.Info. Marks
    ''' end up either as one set of four theoretical corners or, for a multi-read, as four corners
    ''' per Lettura.
    ''' </summary>
    Private Sub OpenPDF(ByVal Rotated As Boolean, ByVal pdfFile As String, ByVal orgFileName As String)
        Dim pg As VStudioPDF.PdfPageGeometry
        Dim dres As VStudioPDF.PdfDrawingResult

        ' Every failure returns before any state is touched, so the canvas and marks of the
        ' previous file stay as they were. A protected PDF and other PDF errors each get their own
        ' localized message, and any other exception shows its own message.
        Try
            pg = New VStudioPDF.PdfDocumentReader(pdfFile).ReadPage(0, True)
            dres = VStudioPDF.PdfToDrawing.Build(pg, True)
        Catch x As VStudioPDF.PdfException
            If (x.Kind() = VStudioPDF.PdfErrorKind.ProtectedFile) Then
                MsgBox(VStudioClass.SharedLingua.MLingua(108, "Il file PDF è protetto da password e non può essere aperto"), MsgBoxStyle.Exclamation)
            Else
                MsgBox(VStudioClass.SharedLingua.MLingua(109, "File PDF non leggibile"), MsgBoxStyle.Exclamation)
            End If
            Exit Sub
        Catch x As Exception
            MsgBox(x.Message)
            Exit Sub
        End Try

        AttivaLetturaBordi(False, False)
        ' Writes "S" as the last file type, but only after the page has been read successfully.
        IO.File.WriteAllText(LavorazioneShared.PathSettings & "\LastFileType.dat", "S")
        PrevNoStroke = False

        NPGPREV = Nothing
        ODG = dres.Root
        Dim xmllist As New List(Of String)

        ' Page units become sheet units through this factor. For example, with ConvertFactor 1, a
        ' page width of 595 gives 595 × 0.352777… ≈ 209.9.
        Dim sizeFactor As Double = 0.35277777777777775 / LavorazioneShared.VSettings.ConvertFactor

        ' Format with the configured FormatString, then CDbl, rounds the size to the precision set
        ' in the settings before it is stored and shown.
        MyPassP.Width = CDbl(Format(pg.Width * sizeFactor, LavorazioneShared.VSettings.FormatString))
        MyPassP.Height = CDbl(Format(pg.Height * sizeFactor, LavorazioneShared.VSettings.FormatString))
        lblMatWValue.Content = MyPassP.Width
        lblMatHValue.Content = MyPassP.Height
        ' The canvas is sized from the new sheet dimensions before any element is drawn, and
        ' DoEvents lets pending UI work run first.
        CalcolaCanvasSize()

        DoEvents(Me.Dispatcher)

        ListaColoriSconosciuti.Clear()

        Dim nogrp As Boolean = True
        Dim groupIndex As Integer = 0

        For Each item As System.Windows.Media.Drawing In dres.Page.Children
            Dim gn As String = ""
            If TypeOf item Is System.Windows.Media.DrawingGroup Then
                ' groupIndex counts only DrawingGroups. The third group with layer name "Cut"
                ' becomes "(3) Cut", and an unnamed one becomes "3". Non-group items, and all
                ' items when IgnoraCuttingGroup is set, get an empty group name.
                groupIndex += 1
                ' Appending "" turns a Nothing layer name into an empty string, so Trim cannot
                ' fail.
                Dim dg As String = (dres.LayerOf(CType(item, System.Windows.Media.DrawingGroup)).Name & "").Trim()
                If dg <> "" Then
                    gn = "(" & groupIndex.ToString & ") " & dg
                Else
                    gn = groupIndex.ToString
                End If

                If LavorazioneShared.VSettings.IgnoraCuttingGroup Then gn = ""
            End If

            ' Counts taken before drawing, so the check below can tell what DisegnaMulti added for
            ' this item alone.
            Dim elCount0 As Integer = MyPassP.PassElements.Count
            Dim lcount0 As Integer = listaLetture.Count

            Dim drawn As Boolean = DisegnaMulti(item, 1, sizeFactor, True, gn, 0, xmllist)

            If MyPassP.PassElements.Count > elCount0 Or listaLetture.Count > lcount0 Then
                If TypeOf item Is System.Windows.Media.DrawingGroup AndAlso MyPassP.PassElements.Count > elCount0 AndAlso listaLetture.Count = lcount0 + 1 AndAlso listaLetture(listaLetture.Count - 1).CMList.Count = 4 Then

                Else
                    nogrp = False
                End If
            End If

            ' When DisegnaMulti returns False the loop stops, and the remaining top-level items
            ' are not drawn.
            If Not drawn Then Exit For

        Next

        If Not nogrp Then listaLetture.Clear()

        AggiornacboSelectCutType()

        Dim isMultiRead As Boolean = False

        ' A multi-read needs more than one reading and more than four theoretical marks. It then
        ' drops the theoretical list and works per reading. Otherwise the readings are dropped and
        ' only the theoretical marks are used. A rotated multi-read is refused after the elements
        ' are already drawn.
        If listaLetture.Count > 1 And listaPosTeoricheCrocini.Count > 4 Then
            isMultiRead = True
            listaPosTeoricheCrocini.Clear()
            If Rotated Then
                MsgBox("Lettura multipla ruotata non disponibile", MsgBoxStyle.Critical)
                Exit Sub
            End If
        Else
            listaLetture.Clear()
        End If

        ' After rotation, the theoretical marks are rebuilt from the elements whose CutIndex is
        ' -100, so the marks follow the rotated positions.
        If Rotated Then
            RuotaPass()

            listaPosTeoricheCrocini.Clear()

            For Each PE As PassElement In MyPassP.PassElements
                If PE.CutIndex = -100 Then
                    listaPosTeoricheCrocini.Add(New System.Windows.Point(PE.Position.X, PE.Position.Y))
                End If
            Next
        End If

        If isMultiRead Then
            'ordinamento della lista punti
            For Each l As Lettura In listaLetture
                ' lstPoint refers to the same list as l.CMList, so the sort acts on CMList itself,
                ' and the list is then replaced by the bounding-box corners below.
                Dim lstPoint As List(Of System.Windows.Point) = l.CMList
                lstPoint.Sort(Function(p1 As System.Windows.Point, p2 As System.Windows.Point) (Math.Sqrt(p1.X ^ 2 + p1.Y ^ 2).CompareTo(Math.Sqrt(p2.X ^ 2 + p2.Y ^ 2))))
                ' Starting bounds of ±100000 assume every mark coordinate lies inside that range.
                Dim XMin As Double = 100000
                Dim XMax As Double = -100000
                Dim YMin As Double = 100000
                Dim YMax As Double = -100000
                For Each p As System.Windows.Point In l.CMList
                    If p.X < XMin Then
                        XMin = p.X
                    End If
                    If p.Y < YMin Then
                        YMin = p.Y
                    End If
                    If p.X > XMax Then
                        XMax = p.X
                    End If
                    If p.Y > YMax Then
                        YMax = p.Y
                    End If
                Next

                ' The corners are stored in the order (XMin,YMin), (XMax,YMin), (XMax,YMax),
                ' (XMin,YMax). For example, marks (10,20), (200,22), (198,150) and (12,148) become
                ' (10,20), (200,20), (200,150) and (10,150). These are corners of the box, not
                ' necessarily the marks themselves.
                Dim pSuin As New System.Windows.Point(XMin, YMax)

                Dim pSudx As New System.Windows.Point(XMin, YMin)
                Dim pInDx As New System.Windows.Point(XMax, YMax)
                Dim pInSx As New System.Windows.Point(XMax, YMin)

                l.CMList.Clear()
                l.CMList.Add(pSudx)
                l.CMList.Add(pInSx)
                l.CMList.Add(pInDx)
                l.CMList.Add(pSuin)

                ' The first mark of each reading is its (XMin,YMin) corner. Readings are then
                ' ordered by that corner's distance from the origin, so the reading nearest (0,0)
                ' comes first.
                l.PosizionePrimoCrocinoPersort = pSudx
            Next
            listaLetture.Sort(Function(p1 As Lettura, p2 As Lettura) (Math.Sqrt(p1.PosizionePrimoCrocinoPersort.X ^ 2 + p1.PosizionePrimoCrocinoPersort.Y ^ 2).CompareTo(Math.Sqrt(p2.PosizionePrimoCrocinoPersort.X ^ 2 + p2.PosizionePrimoCrocinoPersort.Y ^ 2))))
        Else
            ' The list is sorted by distance from the origin. It is replaced by four box corners
            ' only when it holds four or more marks, so one to three marks stay as sorted points.
            listaPosTeoricheCrocini.Sort(Function(p1 As System.Windows.Point, p2 As System.Windows.Point) (Math.Sqrt(p1.X ^ 2 + p1.Y ^ 2).CompareTo(Math.Sqrt(p2.X ^ 2 + p2.Y ^ 2))))

            ' Same corner order as in the multi-read branch, so the first theoretical mark is
            ' always the (XMin,YMin) corner.
            If listaPosTeoricheCrocini.Count > 3 Then

                Dim XMin As Double = 100000
                Dim XMax As Double = -100000
                Dim YMin As Double = 100000
                Dim YMax As Double = -100000

                For Each p As System.Windows.Point In listaPosTeoricheCrocini
                    If p.X < XMin Then
                        XMin = p.X
                    End If
                    If p.Y < YMin Then
                        YMin = p.Y
                    End If
                    If p.X > XMax Then
                        XMax = p.X
                    End If
                    If p.Y > YMax Then
                        YMax = p.Y
                    End If
                Next

                Dim pSuin As New System.Windows.Point(XMin, YMax)
                Dim pSudx As New System.Windows.Point(XMin, YMin)
                Dim pInDx As New System.Windows.Point(XMax, YMax)
                Dim pInSx As New System.Windows.Point(XMax, YMin)
                listaPosTeoricheCrocini.Clear()
                listaPosTeoricheCrocini.Add(pSudx)
                listaPosTeoricheCrocini.Add(pInSx)
                listaPosTeoricheCrocini.Add(pInDx)
                listaPosTeoricheCrocini.Add(pSuin)
            End If
        End If

        DeselectAll()

        AggiornaInterfaccia()

        AggiornacboSelectGroup()

        Try
            ' Shows only the part after the last backslash. A name with no backslash gives a
            ' LastIndexOf of -1 and is shown whole. Any exception here, such as a Nothing name,
            ' leaves Info and Dima unchanged.
            dopNamePass.Content = orgFileName.Substring(orgFileName.LastIndexOf("\") + 1)
            MyPassP.Info = orgFileName
            Dima = False
        Catch

        End Try

        ' UNDO is set only at the end of a load that was not stopped earlier.
        UNDO = True
    End Sub

    Private Property listaDistanze() As List(Of Double)

    Private Sub Metodo(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Commands bound to this handler are enabled only while menuAttivo is True.
    ''' </summary>
    Private Sub CanExecuteMetodo(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = menuAttivo

    End Sub

    ''' <summary>
    ''' Runs on each activation and checks three independent flag files. Each one is deleted as it
    ''' is handled, so each request is served once.
    ''' </summary>
    Private Overloads Sub MainWindow_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        Try
            DoEvents(Me.Dispatcher)

            ' Before ICsettings.xml is reloaded, the tool assignments held in memory are copied
            ' aside and then put back. A settings change therefore keeps the current tool choices
            ' rather than those in the file.
            If File.Exists(PathSettings & "\SettingChanged.ok") Then

                File.Delete(PathSettings & "\SettingChanged.ok")

                VSettings = New Setting(PathSettings & "\settings\settings.xml")
                Dim icst As New ICSettings
                icst.BevelCutTool = ICSetting.BevelCutTool
                icst.CreasingTool = ICSetting.CreasingTool
                icst.CutTool = ICSetting.CutTool
                icst.DebossingTool = ICSetting.DebossingTool
                icst.DecorTool = ICSetting.DecorTool
                icst.DropTool = ICSetting.DropTool
                icst.HalfCutTool = ICSetting.HalfCutTool
                icst.InnerCutTool = ICSetting.InnerCutTool
                icst.KissCutTool = ICSetting.KissCutTool
                icst.OscillatingCutTool = ICSetting.OscillatingCutTool
                icst.PerforatingCutTool = ICSetting.PerforatingCutTool
                icst.ReverseCutTool = ICSetting.ReverseCutTool
                icst.VCutTool = ICSetting.VCutTool

                ' carica il file ICsettings.xml
                ICSetting = New ICSettings(PathSettings & "\settings\ICsettings.xml")
                ICSetting.BevelCutTool = icst.BevelCutTool
                ICSetting.CreasingTool = icst.CreasingTool
                ICSetting.CutTool = icst.CutTool
                ICSetting.DebossingTool = icst.DebossingTool
                ICSetting.DecorTool = icst.DecorTool
                ICSetting.DropTool = icst.DropTool
                ICSetting.HalfCutTool = icst.HalfCutTool
                ICSetting.InnerCutTool = icst.InnerCutTool
                ICSetting.KissCutTool = icst.KissCutTool
                ICSetting.OscillatingCutTool = icst.OscillatingCutTool
                ICSetting.PerforatingCutTool = icst.PerforatingCutTool
                ICSetting.ReverseCutTool = icst.ReverseCutTool
                ICSetting.VCutTool = icst.VCutTool

                ' Carica la lista dei utensili dal file XML
                ListaTool = Tools.LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)
            End If
            ' Waits with no pause for as long as any running process name contains the given text,
            ' blocking the UI thread. It then deletes the flag and repeats the last job.
            If File.Exists(PathSettings & "\Repeat.flg") Then
                Dim keep As Boolean
                Do
                    keep = False
                    For Each p As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses()

                        If p.ProcessName.ToString.ToUpper.Contains("SMARTCUT") Then
                            keep = True
                        End If
                    Next
                Loop While keep = True

                File.Delete(PathSettings & "\Repeat.flg")
                cmdRepeat_Click(Me, Nothing)
            End If
            If File.Exists(My.Application.Info.DirectoryPath & "\commandlineargsIMG.dat") Then
                ' Only the second line, the file path, is used. The file is deleted before the
                ' import so it is not picked up again. A file with fewer than two lines throws,
                ' and the outer handler reports it.
                Dim dati() As String = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\commandlineargsIMG.dat")
                File.Delete(My.Application.Info.DirectoryPath & "\commandlineargsIMG.dat")
                ' The extension check ignores case. VXML goes to XMLImport, and every other
                ' accepted type, PDF included, goes to OpenSVG.
                If (dati(1).ToUpper.EndsWith(".VXML") Or dati(1).ToUpper.EndsWith(".SVG") Or dati(1).ToUpper.EndsWith(".DXF") Or dati(1).ToUpper.EndsWith(".CF2") Or dati(1).ToUpper.EndsWith(".XML") Or dati(1).ToUpper.EndsWith(".PDF")) And File.Exists(dati(1)) Then

                    CanvasPP.Children.Clear()
                    MyPassP.PassElements.Clear()
                    MyPassP.Path = ""

                    CalcolaCanvasSize()

                    dopNamePass.Content = ""
                    If dati(1).ToUpper.EndsWith(".VXML") Then
                        XMLImport(dati(1))
                    Else
                        OpenSVG(False, dati(1))
                    End If

                    ' Automatic start: abort any running job, start the camera, wait 2.8 s unless
                    ' the automatic cycle is on, then move the camera over the first mark and
                    ' search for it.
                    If ICSetting.AutoStartReading Then

                        cmdAbort_Click(Me, Nothing)
                        DoEvents(Me.Dispatcher)

                        cmdStartWebCam_Click(Me, Nothing)
                        DoEvents(Me.Dispatcher)

                        If Not CicloAutoOn Then
                            Delay(2.8)
                        End If

                        Try
                            Dim tmpMM As New MachineModel(True)
                            Dim yy As Double
                            Dim xx As Double
                            If listaPosTeoricheCrocini.Count > 0 Then
                                ' Target = sheet position + mark − camera offset. For example, a
                                ' sheet at X 100, a mark at X 15 and a camera offset of 40 give X
                                ' 75.
                                xx = ICSetting.PosizioneFoglioX + listaPosTeoricheCrocini(0).X - tmpMM.OffsetCamera.X
                                yy = ICSetting.PosizioneFoglioY + listaPosTeoricheCrocini(0).Y - tmpMM.OffsetCamera.Y
                            Else
                                ' This runs when there are no theoretical marks. If listaLetture
                                ' is also empty, the exception is reported by the Catch below and
                                ' neither the move nor the mark search happens.
                                xx = ICSetting.PosizioneFoglioX + listaLetture(0).CMList(0).X - tmpMM.OffsetCamera.X
                                yy = ICSetting.PosizioneFoglioY + listaLetture(0).CMList(0).Y - tmpMM.OffsetCamera.Y
                            End If

                            GoToPosition(New System.Windows.Point(xx, yy), -10000)
                            WaitEndOfPositioning()
                        Catch pex As CNCException
                            Dim newMess As New frmEmergenza
                            newMess.Mess = pex.Description
                            newMess.ShowDialog()

                            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & pex.Description.ToString & " | " & pex.Message.ToString & vbCrLf)
                            Exit Sub
                        Catch posEx As Exception
                            MsgBox(posEx.Message, MsgBoxStyle.Exclamation)
                            Exit Sub
                        End Try

                        ' Waits SecondiRitardo seconds after positioning before the mark search
                        ' runs.
                        Delay(VariabiliGlobali.SecondiRitardo)

                        DoEvents(Me.Dispatcher)

                        cmdFound_Click(Me, Nothing)

                        DoEvents(Me.Dispatcher)
                    End If
                End If

            End If
            DoEvents(Me.Dispatcher)
            ' Each activation ends by maximizing and re-activating the window, whether or not a
            ' flag was found.
            Me.WindowState = WindowState.Maximized
            Me.Activate()
            DoEvents(Me.Dispatcher)
        Catch ex As Exception
            MsgBox(ex.Message & ControlChars.NewLine & ex.Source & ControlChars.NewLine & ex.StackTrace)
        End Try
    End Sub

    Private Overloads Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Jobs whose Done count has reached Qty are collected first and removed in a second pass,
        ' so the list is not changed while it is being indexed. Only unfinished jobs are written
        ' to cicloauto.dat.
        Dim LstLavFinite As New List(Of CicloAutomatico)
        For i As Integer = 0 To lstCicloAutomatico.Count - 1
            If lstCicloAutomatico(i).Qty <= lstCicloAutomatico(i).Done Then LstLavFinite.Add(lstCicloAutomatico(i))
        Next

        For Each l As CicloAutomatico In LstLavFinite
            lstCicloAutomatico.Remove(l)
        Next

        dgrdLstLav.Items.Refresh()

        DoEvents(Me.Dispatcher)

        CicloAutomatico.WriteToFile(LavorazioneShared.PathSettings & "\cicloauto.dat", lstCicloAutomatico)

        File.Delete(LavorazioneShared.PathSettings & "\CicloAuto.flg")

        pipeserver.Close()

        ' When the structure check fails, End stops the process at once, so the camera is not
        ' closed and the process loop below does not run.
        If VStudioClass.BackupFiles.CheckFilesStructure(LavorazioneShared.PathSettings) = False Then

            End

        End If

        ' The camera is closed before any process is ended.
        ChiudiCamera(True)

        Try

            ' This kills every process whose name contains IMAGECUT, which can include this one,
            ' so it runs last. A process that cannot be killed is skipped; this one is killed last.
            Dim cur As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
            For Each p As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses()
                If p.Id <> cur.Id AndAlso p.ProcessName.ToString.ToUpper.Contains("IMAGECUT") Then
                    Try
                        p.Kill()
                    Catch exKill As Exception
                    End Try
                End If
            Next
            If cur.ProcessName.ToString.ToUpper.Contains("IMAGECUT") Then cur.Kill()
        Catch

        End Try
    End Sub

    Private Overloads Sub MainWindow_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.LostFocus

        ' Runs each time the window loses focus.
        StopTempoPompaOFF()

    End Sub

End Class
