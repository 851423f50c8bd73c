' Reads the edges of a sheet with the camera on the machine, then uses them to recalculate the
' marker positions and correct the geometry. CalcolaPosizioneRelativaCrocini works out point
' offsets from lines drawn through pairs of border points, using DistanzaPuntoRetta.
' LeggiBordiECorreggiGeometrie moves the machine to four edge positions in order and waits for
' lstBorderPointFD to grow after each one. It saves the machine positions for a repeat run, then
' calls the recalculation and correction routines. The mode option handlers enable and select
' optBorderOnly, optStandard, optPrepare, optFU and optFD together, and AttivaLetturaBordi is the
' shared switch they use.
Imports VStudioClass.Language
Imports VStudioClass
Imports System.Xml.Serialization
Imports QRCodeEncoderDecoderLibrary
Imports System.Drawing.Imaging
Imports System.Windows.Threading
Imports System.Printing
Imports System.Windows.Xps.Packaging
Imports System.Data.OleDb
Imports System.Xml.Linq
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports MyTextBox
Imports VStudioDWGEng
Imports VStudioWDLL
Imports dorvoNix
Imports System.IO
Imports System.Windows.Media.Imaging
Imports _0_WPFLibrary

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Needs at least six points in lstBorderPointFU and four in lstPosiozioneCrociniLetta,
    ''' otherwise indexing throws. Elements 0 to 2 of each RettaPerDuePunti result are used as a, b
    ''' and c of ax+by+c=0, matching DistanzaPuntoRetta. Elements 3 and 4 are passed on to
    ''' IntersezioneTraDueRette.
    ''' </summary>
    Private Function CalcolaPosizioneRelativaCrocini() As List(Of System.Windows.Point)


        Dim r1 = Varie.RettaPerDuePunti(lstBorderPointFU(0), lstBorderPointFU(1))
        Dim r2 = Varie.RettaPerDuePunti(lstBorderPointFU(2), lstBorderPointFU(3))
        ' Intersection of the line through border points 0 and 1 with the line through points 2
        ' and 3.
        Dim pdf = Varie.IntersezioneTraDueRette(r1(3), r1(4), r2(3), r2(4))

        ' r3 is built from the same two points as r2, so it is the same line. pdf1 is where that
        ' line meets the line through points 4 and 5.
        Dim r3 = Varie.RettaPerDuePunti(lstBorderPointFU(2), lstBorderPointFU(3))
        Dim r5 = Varie.RettaPerDuePunti(lstBorderPointFU(4), lstBorderPointFU(5))
        Dim pdf1 = Varie.IntersezioneTraDueRette(r3(3), r3(4), r5(3), r5(4))

        Dim c1 As System.Windows.Point
        Dim c2 As System.Windows.Point
        Dim c3 As System.Windows.Point
        Dim c4 As System.Windows.Point

        Dim c5 As System.Windows.Point
        Dim c6 As System.Windows.Point
        Dim c7 As System.Windows.Point
        Dim c8 As System.Windows.Point

        ' Each Size is converted to a Point, so Width becomes X and Height becomes Y. For example,
        ' with r5 equal to x=0 (1, 0, 0) and r3 equal to y=0 (0, 1, 0), a point at (10, 5) gives
        ' c1 = (10, 5). The distances are absolute, so the side of the line a point lies on is not
        ' kept.
        c1 = New System.Windows.Size(DistanzaPuntoRetta(lstPosiozioneCrociniLetta(0), r5(0), r5(1), r5(2)), DistanzaPuntoRetta(lstPosiozioneCrociniLetta(0), r3(0), r3(1), r3(2)))
        c2 = New System.Windows.Size(DistanzaPuntoRetta(lstPosiozioneCrociniLetta(1), r5(0), r5(1), r5(2)), DistanzaPuntoRetta(lstPosiozioneCrociniLetta(1), r3(0), r3(1), r3(2)))
        c3 = New System.Windows.Size(DistanzaPuntoRetta(lstPosiozioneCrociniLetta(2), r5(0), r5(1), r5(2)), DistanzaPuntoRetta(lstPosiozioneCrociniLetta(2), r3(0), r3(1), r3(2)))
        c4 = New System.Windows.Size(DistanzaPuntoRetta(lstPosiozioneCrociniLetta(3), r5(0), r5(1), r5(2)), DistanzaPuntoRetta(lstPosiozioneCrociniLetta(3), r3(0), r3(1), r3(2)))

        ' Same as c1 to c4, but the X distance is taken from r1 instead of r5.
        c5 = New System.Windows.Size(DistanzaPuntoRetta(lstPosiozioneCrociniLetta(0), r1(0), r1(1), r1(2)), DistanzaPuntoRetta(lstPosiozioneCrociniLetta(0), r3(0), r3(1), r3(2)))
        c6 = New System.Windows.Size(DistanzaPuntoRetta(lstPosiozioneCrociniLetta(1), r1(0), r1(1), r1(2)), DistanzaPuntoRetta(lstPosiozioneCrociniLetta(1), r3(0), r3(1), r3(2)))
        c7 = New System.Windows.Size(DistanzaPuntoRetta(lstPosiozioneCrociniLetta(2), r1(0), r1(1), r1(2)), DistanzaPuntoRetta(lstPosiozioneCrociniLetta(2), r3(0), r3(1), r3(2)))
        c8 = New System.Windows.Size(DistanzaPuntoRetta(lstPosiozioneCrociniLetta(3), r1(0), r1(1), r1(2)), DistanzaPuntoRetta(lstPosiozioneCrociniLetta(3), r3(0), r3(1), r3(2)))

        ' Layout of the result: indices 0 to 3 and 4 to 7 hold the distance pairs, 8 and 9 the two
        ' intersections, and 10 to 13 the first four border points. LeggiBordiECorreggiGeometrie
        ' reads index 8 and indices 10 to 13 of CrociniPosizioneRelativaAdAngoli.
        Dim crRel As New List(Of System.Windows.Point) From {c1, c2, c3, c4, c5, c6, c7, c8, New System.Windows.Point(pdf.X, pdf.Y), New System.Windows.Point(pdf1.X, pdf1.Y)}
        crRel.Add(New System.Windows.Point(lstBorderPointFU(0).X, lstBorderPointFU(0).Y))
        crRel.Add(New System.Windows.Point(lstBorderPointFU(1).X, lstBorderPointFU(1).Y))
        crRel.Add(New System.Windows.Point(lstBorderPointFU(2).X, lstBorderPointFU(2).Y))
        crRel.Add(New System.Windows.Point(lstBorderPointFU(3).X, lstBorderPointFU(3).Y))


        Return crRel
    End Function

    ''' <summary>
    ''' Bottom-side mode does not allow optStandard. The selection moves to optBorderOnly when it is
    ''' available, otherwise to optPrepare. Any exception is swallowed.
    ''' </summary>
    Private Sub optFD_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optFD.Checked
        Try
            optStandard.IsEnabled = False
            If optBorderOnly.IsEnabled Then
                optBorderOnly.IsChecked = True
            Else
                optPrepare.IsChecked = True
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Border reading is offered only when listaLetture is empty and at least one of the three
    ''' other conditions holds. VB And/Or do not short-circuit, so every operand is evaluated. A
    ''' null list would throw and be swallowed by the Catch.
    ''' </summary>
    Private Sub optFU_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optFU.Checked
        Try
            optStandard.IsEnabled = True
            If listaLetture.Count = 0 And (CrociniPosizioneRelativaAdAngoli.Count <> 0 Or
                                           VariabiliGlobali.MyPassP.PassElements.Count = 0 Or
                                           VariabiliGlobali.listaPosTeoricheCrocini.Count = 0) Then
                ' CheckIt is False, so border reading is made available but the current selection
                ' is not changed.
                AttivaLetturaBordi(True, False)
            Else
                AttivaLetturaBordi(False, False)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Distance from p to the line ax+by+c=0, computed as |ax+by+c| divided by sqrt(a²+b²). For
    ''' example, the line (1, 1, -2) and the point (2, 2) give 2/√2 ≈ 1.414. If a and b are both 0,
    ''' the Double division returns NaN or Infinity instead of throwing.
    ''' </summary>
    Function DistanzaPuntoRetta(ByVal p As System.Windows.Point, ByVal a As Double, ByVal b As Double, ByVal c As Double) As Double
        Return Math.Abs((a * p.X + b * p.Y + c) / Math.Sqrt(a ^ 2 + b ^ 2))
    End Function

    ''' <summary>
    ''' Without Repeat, the operator first frames the corner, which sets posM. The four edge targets
    ''' are then placed relative to posM. With Repeat, the positions saved by the previous run are
    ''' reused, and the file must hold at least four lines.
    ''' </summary>
    Private Sub LeggiBordiECorreggiGeometrie(Repeat As Boolean)

        If Repeat = False Then
            MessageToWebCamApp("^" & MLingua(92, "*Frame bottom left corner of the sheet"))
            DoEvents(Me.Dispatcher)

            ' (-100,-100) marks "not yet set". The wait ends as soon as either coordinate becomes
            ' non-negative, or when LetturaCornerON is cleared elsewhere, which abandons the whole
            ' reading.
            posM = New System.Windows.Point(-100, -100)
            LetturaCornerON = True
            While posM.X < 0 And posM.Y < 0
                If LetturaCornerON = False Then Exit Sub
                DoEvents(Me.Dispatcher)
            End While
            LetturaCornerON = False
        End If

        Dim LastWaitPos As Integer = -1
        LetturaBordiON = True
        ' Each target is posM plus (point k − Centro), with k from 10 to 13, converted with
        ' Millimetri. For example, posM (50,40), Centro (0,0) and point 10 at (0,300) give
        ' Millimetri(50), Millimetri(340).
        Dim Centro As System.Windows.Point = CrociniPosizioneRelativaAdAngoli(8)
        Dim CrociniData As New List(Of System.Windows.Point)
        Dim scartiData As New List(Of System.Windows.Point)

        ' Each line is "X;Y" as written by Str below, and Val reads it back using a period decimal
        ' separator.
        If File.Exists(LavorazioneShared.PathSettings & "\" & "lastborderPosition.dat") Then
            Dim sarray = File.ReadAllLines(LavorazioneShared.PathSettings & "\" & "lastborderPosition.dat")
            For I = 0 To sarray.Count - 1
                Dim X = Val(Split(sarray(I), ";")(0))
                Dim Y = Val(Split(sarray(I), ";")(1))
                scartiData.Add(New System.Windows.Point(X, Y))
            Next
        End If

        ' The loop body does not add to lstBorderPointFD. Each pass branches on the current count.
        ' LastWaitPos makes the move and cmdFound_Click run once per point. Later passes spin with
        ' Delay(1) until the count grows or LetturaBordiON is cleared.
        While lstBorderPointFD.Count < 4 And LetturaBordiON
            Select Case lstBorderPointFD.Count
                Case 0
                    If LastWaitPos <> 0 Then
                        If Repeat Then
                            ' If no saved positions exist, nothing moves, and the next pass just
                            ' waits for the point to be added.
                            If scartiData.Count > 0 Then
                                MessageToWebCamApp(MLingua(93, "Posizionamento su prossimo bordo"))
                                GoToPosition(New System.Windows.Point(Millimetri(scartiData(0).X), Millimetri(scartiData(0).Y)), -10000)
                                WaitEndOfPositioning()
                                cmdFound_Click(Me, Nothing)
                            End If
                        Else
                            MessageToWebCamApp(MLingua(93, "Posizionamento su prossimo bordo"))
                            GoToPosition(New System.Windows.Point(Millimetri(posM.X + (CrociniPosizioneRelativaAdAngoli(10).X - Centro.X)), Millimetri(posM.Y + (CrociniPosizioneRelativaAdAngoli(10).Y - Centro.Y))), -10000)
                            WaitEndOfPositioning()
                            cmdFound_Click(Me, Nothing)
                        End If
                    Else
                        While LetturaBordiON And lstBorderPointFD.Count = 0
                            Delay(1)
                        End While
                    End If

                    LastWaitPos = 0
                    If LetturaBordiON = False Then Exit Sub
                    ' A machine position is recorded only when the count has risen to exactly the
                    ' next value. The save loop below needs all four entries in CrociniData.
                    If lstBorderPointFD.Count = 1 Then
                        CrociniData.Add(MachinePosition(True))
                    End If
                Case 1
                    If LastWaitPos <> 1 Then
                        If Repeat Then
                            If scartiData.Count > 0 Then
                                MessageToWebCamApp(MLingua(93, "Posizionamento su prossimo bordo"))
                                GoToPosition(New System.Windows.Point(Millimetri(scartiData(1).X), Millimetri(scartiData(1).Y)), -10000)
                                WaitEndOfPositioning()
                                cmdFound_Click(Me, Nothing)
                            End If
                        Else
                            MessageToWebCamApp(MLingua(93, "Posizionamento su prossimo bordo"))
                            GoToPosition(New System.Windows.Point(Millimetri(posM.X + (CrociniPosizioneRelativaAdAngoli(11).X - Centro.X)), Millimetri(posM.Y + (CrociniPosizioneRelativaAdAngoli(11).Y - Centro.Y))), -10000)
                            WaitEndOfPositioning()
                            cmdFound_Click(Me, Nothing)
                        End If
                    Else
                        While LetturaBordiON And lstBorderPointFD.Count = 1
                            Delay(1)
                        End While
                    End If
                    LastWaitPos = 1
                    If LetturaBordiON = False Then Exit Sub
                    If lstBorderPointFD.Count = 2 Then
                        CrociniData.Add(MachinePosition(True))
                    End If
                Case 2
                    If LastWaitPos <> 2 Then
                        If Repeat Then
                            If scartiData.Count > 0 Then
                                MessageToWebCamApp(MLingua(93, "Posizionamento su prossimo bordo"))
                                GoToPosition(New System.Windows.Point(Millimetri(scartiData(2).X), Millimetri(scartiData(2).Y)), -10000)
                                WaitEndOfPositioning()
                                cmdFound_Click(Me, Nothing)
                            End If
                        Else
                            MessageToWebCamApp(MLingua(93, "Posizionamento su prossimo bordo"))
                            GoToPosition(New System.Windows.Point(Millimetri(posM.X + (CrociniPosizioneRelativaAdAngoli(12).X - Centro.X)), Millimetri(posM.Y + (CrociniPosizioneRelativaAdAngoli(12).Y - Centro.Y))), -10000)
                            WaitEndOfPositioning()
                            cmdFound_Click(Me, Nothing)
                        End If
                    Else
                        While LetturaBordiON And lstBorderPointFD.Count = 2
                            Delay(1)
                        End While
                    End If

                    LastWaitPos = 2
                    If LetturaBordiON = False Then Exit Sub
                    If lstBorderPointFD.Count = 3 Then
                        CrociniData.Add(MachinePosition(True))
                    End If
                Case 3
                    If LastWaitPos <> 3 Then
                        If Repeat Then
                            If scartiData.Count > 0 Then
                                MessageToWebCamApp(MLingua(93, "Posizionamento su prossimo bordo"))
                                GoToPosition(New System.Windows.Point(Millimetri(scartiData(3).X), Millimetri(scartiData(3).Y)), -10000)
                                WaitEndOfPositioning()
                                cmdFound_Click(Me, Nothing)
                            End If
                        Else
                            MessageToWebCamApp(MLingua(93, "Posizionamento su prossimo bordo"))
                            GoToPosition(New System.Windows.Point(Millimetri(posM.X + (CrociniPosizioneRelativaAdAngoli(13).X - Centro.X)), Millimetri(posM.Y + (CrociniPosizioneRelativaAdAngoli(13).Y - Centro.Y))), -10000)
                            WaitEndOfPositioning()
                            cmdFound_Click(Me, Nothing)
                        End If
                    Else
                        While LetturaBordiON = True And lstBorderPointFD.Count = 3
                            Delay(1)
                        End While
                    End If

                    LastWaitPos = 3
                    If LetturaBordiON = False Then Exit Sub
                    If lstBorderPointFD.Count = 4 Then
                        CrociniData.Add(MachinePosition(True))
                    End If
            End Select
        End While

        MessageToWebCamApp("")
        ' The file is truncated and then rewritten with the four machine positions, in the same
        ' order as the point indices. A later Repeat run moves to them in that order.
        File.WriteAllText(LavorazioneShared.PathSettings & "\" & "lastBorderPosition.dat", "")
        For I = 0 To 3
            File.AppendAllText(LavorazioneShared.PathSettings & "\" & "lastBorderPosition.dat", Str(CrociniData(I).X) & ";" & Str(CrociniData(I).Y) & vbCrLf)
        Next
        LetturaBordiON = False
        ' Recalculation runs first, with the bottom-side flag, because CorreggiGeometrieConCrocini
        ' then takes lstPosiozioneCrociniRicalcolata as its input.
        RicalcolaPosizioneCrociniFoglioDaBordi(optFD.IsChecked)
        CorreggiGeometrieConCrocini(Me.lstPosiozioneCrociniRicalcolata)
        LuceTelecamera(False)
        ' AbortLettura receives False while the automatic cycle is running, and True otherwise.
        If VariabiliGlobali.CicloAutoOn Then
            AbortLettura(False)
        Else
            AbortLettura(True)
        End If
        DoEvents(Me.Dispatcher)
        ' Cutting starts only if the setting asks for it right after reading. EnableLocalCutting
        ' chooses cmdCutDir_Click over cmdCut_Click.
        If VariabiliGlobali.ICSetting.CutAfterReading = True Then
            If VariabiliGlobali.ICSetting.EnableLocalCutting = True Then
                cmdCutDir_Click(Me, Nothing)
            Else
                cmdCut_Click(Me, Nothing)
            End If

        End If
    End Sub

    ''' <summary>
    ''' When enabling, the current selection is kept unless CheckIt is True. Checking optFD raises
    ''' optFD_Checked, which disables optStandard. When disabling, a selected optBorderOnly falls
    ''' back to optStandard and optFU.
    ''' </summary>
    Private Sub AttivaLetturaBordi(ByVal attivazione As Boolean, ByVal CheckIt As Boolean)
        If attivazione = True Then
            optBorderOnly.IsEnabled = True
            If CheckIt = True Then
                optBorderOnly.IsChecked = True
                optFD.IsChecked = True
            End If
        Else
            optBorderOnly.IsEnabled = False
            If optBorderOnly.IsChecked = True Then
                optStandard.IsChecked = True
                optFU.IsChecked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for an existing .vxml file whose first row in its first table has a
    ''' CMRelPos column. A missing table, row or column throws inside the Try and yields False.
    ''' Errors from the XML reads above the Try reach the caller. The split result is unused, so
    ''' only the column's presence matters.
    ''' </summary>
    Private Function CheckFilePerLetturaBordi(path As String) As Boolean
        If Not (path.ToUpper.EndsWith(".VXML")) Then Return False
        If Not (System.IO.File.Exists(path)) Then Return False

        Dim dsPassepartoutFromXML = New DataSet()
        dsPassepartoutFromXML.ReadXmlSchema(path)
        dsPassepartoutFromXML.ReadXml(path)
        Try
            Dim CMRelPos() = dsPassepartoutFromXML.Tables(0).Rows(0)("CMRelPos").ToString.Split(";")
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Ignored while StackPanelModo is disabled. When optStandard becomes unavailable, the
    ''' selection is moved the same way optFD_Checked does it.
    ''' </summary>
    Private Sub optStandard_IsEnabledChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles optStandard.IsEnabledChanged
        Try
            If StackPanelModo.IsEnabled = False Then Exit Sub
            If optStandard.IsEnabled = False Then

                If optBorderOnly.IsEnabled Then
                    optBorderOnly.IsChecked = True
                Else
                    optPrepare.IsChecked = True
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub grdStruct_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles grdStruct.Loaded
        ' Applies the language texts to the tab selection and the window title once the grid has
        ' loaded.
        ImpostaLingua(TabSelection, Me.Title)
    End Sub

    Private Sub cmdFlash_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdFlash.Click
        ' The current state is read from the icon's source URI: "-off" in it means the light is
        ' re-enabled. The sender must be a Button whose content is an Image, otherwise the casts
        ' throw. LuceCameraDisabilitata is always the opposite of the icon shown.
        If CType(CType(sender, System.Windows.Controls.Button).Content, System.Windows.Controls.Image).Source.ToString().Contains("-off") Then
            imgFlash.Source = New BitmapImage(New Uri("immagini\flash-on.ico", UriKind.Relative))
            VariabiliGlobali.LuceCameraDisabilitata = False
        Else
            imgFlash.Source = New BitmapImage(New Uri("immagini\flash-off.ico", UriKind.Relative))
            VariabiliGlobali.LuceCameraDisabilitata = True
        End If
    End Sub

End Class
