' Handlers and helpers of the main window that prepare a loaded pass (MyPassP.PassElements) for
' cutting and run the cut. The cut command validates cut types, connects to the machine and can
' first merge and close paths. In the automatic cycle it also writes a flag file, shows the cut
' panel and updates the project counts. Other commands group, deduplicate, duplicate, smooth and
' close the shapes. They share SelectedPassElements, the canvas CanvasPP and the auto-cycle flags,
' and most of them finish by redrawing and refreshing the interface and status bar.
Imports System.Windows.Markup
Imports Rect = System.Windows.Rect
Imports Point = System.Windows.Point
Imports Line = System.Windows.Shapes.Line
Imports ImageCut.SVG
Imports System.Windows
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Documents
Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.IO
Imports System.Net.Sockets
Imports VStudioWDLL
Imports VStudioClass
Imports VStudioCL5.LayerClass
Imports OC_Library
Imports SharpVectors.Renderers.Wpf
Imports MyTextBox
Imports QRCodeEncoderDecoderLibrary
Imports _0_WPFLibrary
Imports WPFLibrary


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Rebuilds listaPosTeoricheCrocini from the elements whose CutIndex is -100. With more than
    ''' three such points, the list is replaced by the four corners of their bounding box in the
    ''' order (minx,miny), (maxx,miny), (maxx,maxy), (minx,maxy). For example,
    ''' (10,20),(50,20),(50,80),(10,80),(30,50) becomes (10,20),(50,20),(50,80),(10,80). With three
    ''' or fewer points, the list keeps them sorted by distance from the origin.
    ''' </summary>
    Private Sub RicalcolaPosizioniTeoricheCrocini()
        listaPosTeoricheCrocini.Clear()
        For Each pel As PassElement In MyPassP.PassElements
            If pel.CutIndex = -100 Then
                listaPosTeoricheCrocini.Add(New Point(pel.Position.X, pel.Position.Y))
            End If
        Next
        listaPosTeoricheCrocini.Sort(Function(p1, p2) (Math.Sqrt(Math.Pow(p1.X, 2) + Math.Pow(p1.Y, 2))).CompareTo((Math.Sqrt(Math.Pow(p2.X, 2) + Math.Pow(p2.Y, 2)))))
        If listaPosTeoricheCrocini.Count > 3 Then
            ' The ±100000 starting values bound the coordinate range this search can report;
            ' points beyond them would not move the limits.
            Dim minx As Double = 100000, maxx As Double = -100000, miny As Double = 100000, maxy As Double = -100000
            For Each p As Point In listaPosTeoricheCrocini
                If p.X < minx Then
                    minx = p.X
                End If
                If p.Y < miny Then
                    miny = p.Y
                End If
                If p.X > maxx Then
                    maxx = p.X
                End If
                If p.Y > maxy Then
                    maxy = p.Y
                End If
            Next
            Dim p1 As New Point(minx, maxy)
            Dim p2 As New Point(minx, miny)
            Dim p3 As New Point(maxx, maxy)
            Dim p4 As New Point(maxx, miny)
            listaPosTeoricheCrocini.Clear()
            listaPosTeoricheCrocini.Add(p2)
            listaPosTeoricheCrocini.Add(p4)
            listaPosTeoricheCrocini.Add(p3)
            listaPosTeoricheCrocini.Add(p1)
        End If
    End Sub

    ''' <summary>
    ''' Starts cutting the pass: validates the cut types, connects to the machine and opens the cut
    ''' panel modally. In the automatic cycle it then unloads the sheet, updates the project
    ''' counters, may pause for a break check, and loads the next SVG.
    ''' </summary>
    Private Sub cmdCutDir_Click(sender As Object, e As RoutedEventArgs) Handles cmdCutDir.Click
        Try
            For Each pel As PassElement In MyPassP.PassElements
                For Each a As Apertura In pel.Apertures
                    ' Cut types above 1000 block the cut. DuplicaPel gives its copies 1020, so
                    ' duplicates must get a real cut type first. Exceptions raised during this
                    ' scan are ignored, and cutting continues.
                    If a.CutType > 1000 Then
                        MsgBox(SharedLingua.MLingua(47, "Ci sono lavorazioni Unknown..."), MsgBoxStyle.Critical)
                        If CicloAutoOn Then
                            TerminaCicloAuto("N")
                        End If
                        Exit Sub
                    End If
                Next
            Next
        Catch ex As exception
        End Try

        If LavorazioneShared.Machine Is Nothing Then
            LavorazioneShared.Machine = New MachineModel(True)
        End If
        ' Only RisultatoConnessione = 1 counts as connected. On any other result the Auto button
        ' is re-enabled and the method stops before anything is changed.
        Connection.Connessione()
        If Connection.RisultatoConnessione = 1 Then
            cmdAuto.IsEnabled = False
            LavorazioneShared.Machine.Connected = True
            DoEvents(Me.Dispatcher)
        Else
            cmdAuto.IsEnabled = True
            LavorazioneShared.Machine.Connected = False
            DoEvents(Me.Dispatcher)
            Exit Sub
        End If

        If LavorazioneShared.VSettings.UnioneTracciatiAuto Then
            UnioneTracciatiAutomatica()
        End If

        If LavorazioneShared.VSettings.ChiusuraOggettiAuto Then
            ' Passing True closes near-closed figures of every element, without the message or
            ' redraw that the manual command does.
            JoinPath(True)
        End If
        ' Both cut buttons stay disabled until the modal cut panel closes, so a second cut cannot
        ' start meanwhile.
        cmdCut.IsEnabled = False
        cmdCutDir.IsEnabled = False
        If CicloAutoOn Then
            If NuovoCicloAvviato Then
                ' The flag content tells a newly started cycle ("100") from a continuing one
                ' ("1"). The loop below pumps UI events until the file is visible on disk.
                System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\CicloAuto.FLG", "100")
            Else
                System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\CicloAuto.FLG", "1")
            End If
            Do Until File.Exists(LavorazioneShared.PathSettings & "\CicloAuto.FLG")
                DoEvents(Me.Dispatcher)
            Loop
            DoEvents(Me.Dispatcher)
        End If

        Dim fc As New frmCutPanel()
        fc.selectedpel = SelectedPassElements
        fc.ShowDialog()

        ' Reset after the first panel run, so later sheets of the same cycle write "1".
        NuovoCicloAvviato = False

        cmdCut.IsEnabled = True
        cmdCutDir.IsEnabled = True

        If CicloAutoOn Then
            Try
                File.Delete(LavorazioneShared.PathSettings & "\CicloAuto.FLG")
                dgrdLstLav.Items.Refresh()
                DoEvents(Me.Dispatcher)
                ScaricamentoFoglio(False)
                ' Counts a finished sheet for LastProject. A project not yet in the list is added
                ' with Done = 1, and an existing one gains 2 on dual sheets, otherwise 1.
                Dim p As ProgettoDelCiclo = CurrentDatiCiclo.ListaProgetti.Find(Function(p2 As ProgettoDelCiclo) p2.ProjectName = LastProject)
                If p Is Nothing Then
                    Dim p2 As New ProgettoDelCiclo
                    p2.WorkCycleID = CurrentDatiCiclo.WorkCycleID
                    p2.Done = 1
                    p2.ProjectName = LastProject
                    CurrentDatiCiclo.ListaProgetti.Add(p2)
                Else
                    If DualSheet Then
                        p.Done += 2
                    Else
                        p.Done += 1
                    End If
                End If
                ContaPezziPerBreak += 1
                ' A break check happens every VerifyBreak sheets, or at every sheet end when
                ' PausaFineFoglio is set. For example, VerifyBreak = 5 pauses at counts 5, 10, 15.
                ' AndAlso keeps the Mod from running when VerifyBreak is 0.
                If (FeederConfig.VerifyBreak > 0 AndAlso ContaPezziPerBreak Mod FeederConfig.VerifyBreak = 0) Or PausaFineFoglio Then

                    ' Torretta(11, ...) is switched on for the duration of the loader message and
                    ' off afterwards. A ReturnValue of -1 from the message ends the automatic
                    ' cycle.
                    Torretta(11, True)

                    Dim fm As New frmMessaggiCaricatore
                    fm.Mess = SharedLingua.MLingua(80, "*Verify Break")
                    fm.PosizionaCambioTesta = True
                    fm.ApriPerWarning(True)
                    Torretta(11, False)
                    If fm.ReturnValue = -1 Then
                        TerminaCicloAuto("N")
                        Exit Sub
                    End If

                End If
                ' Loads the next sheet, so the cycle continues only when no exception occurred
                ' above.
                CaricaSVGCicloAuto(True)
            Catch ce As VStudioWDLL.CNCException
                ' A CNC exception shows the emergency form and appends one line with the date,
                ' time, description and message to Emergency.log in the data recording path. Any
                ' other exception is silently dropped.
                Dim fem As New frmEmergenza()
                fem.Mess = ce.Description
                fem.ShowDialog()
                File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ce.Description.ToString & " | " & ce.Message.ToString & vbNewLine)

            Catch ex As Exception

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Clears the cutting group of every aperture, so all elements fall back into the "Main" group,
    ''' and refreshes the group list.
    ''' </summary>
    Private Sub cmdResetStruct_Click(sender As Object, e As RoutedEventArgs) Handles cmdResetStruct.Click
        For Each pel As PassElement In MyPassP.PassElements
            For Each a As Apertura In pel.Apertures
                a.CuttingGroup = ""
            Next
        Next
        AggiornacboSelectGroup()
    End Sub

    ''' <summary>
    ''' Uses the group list as a command list: picking an item selects the matching elements, and
    ''' resetting the index to -1 lets the same item be picked again. That reset raises the event
    ''' again, which the -1 check then ignores.
    ''' </summary>
    Private Sub lstGroup_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstGroup.SelectionChanged
        If sender.selectedindex <> -1 Then
            If Not MyPassP Is Nothing Then
                DeselectAll()
                ' With only one entry in the list, every element is selected.
                If lstGroup.Items.Count = 1 Then
                    selectAll()
                Else
                    ' Converts the label to a stored group name: "Cutting Group # 3" becomes "3",
                    ' and "Main" becomes the empty string.
                    Dim cg As String = lstGroup.SelectedItem.Content
                    If cg.StartsWith("Cutting Group # ") Then
                        cg = cg.Replace("Cutting Group # ", "")
                    ElseIf cg = "Main" Then
                        cg = ""
                    End If
                    For Each pel As PassElement In MyPassP.PassElements
                        ' Membership is decided by the first aperture only, so an element whose
                        ' apertures are in different groups follows its first one.
                        If pel.Apertures(0).CuttingGroup = cg Then
                            pel.isSelected = True
                            SelectedPassElements.Add(pel)
                        Else
                            pel.isSelected = False
                        End If
                    Next

                    ' No element in this group: colours are reset, the list selection is cleared
                    ' and the method returns.
                    If SelectedPassElements.Count = 0 Then
                        For Each pel As PassElement In MyPassP.PassElements
                            pel.Recolor(False)
                        Next
                        AggiornaInterfaccia()
                        AggiornaStatusBar()
                        sender.selectedindex = -1
                        Exit Sub
                    End If

                    ' Each canvas image is matched to the first element it contains. That element
                    ' is highlighted and its image recorded when selected, or drawn in normal
                    ' colour otherwise.
                    For Each item As UIElement In CanvasPP.Children
                        If TypeOf item Is System.Windows.Controls.Image Then
                            For Each pel As PassElement In MyPassP.PassElements
                                If UiElementContainsPassElement(pel, DrGr(item)) Then
                                    If pel.isSelected Then
                                        selectedElements.Add(item)
                                        pel.Recolor(True)
                                        Exit For
                                    End If
                                    pel.Recolor(False)
                                    Exit For
                                End If
                            Next
                        End If
                    Next

                End If
                AggiornaInterfaccia()
                AggiornaStatusBar()
                sender.selectedindex = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes elements equal to an earlier one, keeping the first occurrence. For A, A2, B, A3
    ''' with A2 and A3 equal to A, index 0 marks A2 and A3, and index 1 is skipped because A2 is
    ''' already marked. Removal happens after the scan so the indices stay valid while comparing.
    ''' </summary>
    Private Sub EliminaDoppioni()
        Dim list As New List(Of VStudioWDLL.PassElement)
        For i As Integer = 0 To MyPassP.PassElements.Count - 1
            If Not list.Contains(MyPassP.PassElements.Item(i)) Then
                For j As Integer = i + 1 To MyPassP.PassElements.Count - 1
                    If MyPassP.PassElements.Item(i).IsEqual(MyPassP.PassElements.Item(j)) Then
                        list.Add(MyPassP.PassElements.Item(j))
                    End If
                Next
            End If
        Next
        For Each o As PassElement In list
            MyPassP.PassElements.Remove(o)
        Next
        RedrawPass()
        AggiornaInterfaccia()
        AggiornaStatusBar()
    End Sub

    Private Sub cmdDelTwins_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelTwins.Click
        EliminaDoppioni()
    End Sub

    Private Sub cmdCMSet_Click(sender As Object, e As RoutedEventArgs) Handles cmdCMSet.Click
        mnuItemCropmarkSettings_Click(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Toggles starting-point mode. The menu item's check state holds the mode, and a white glow on
    ''' the button shows that it is active.
    ''' </summary>
    Private Sub cmdStartP_Click(sender As Object, e As RoutedEventArgs) Handles cmdStartP.Click
        If mnuItemStartingPoint.IsChecked Then
            mnuItemStartingPoint.IsChecked = False
            cmdStartP.Effect = Nothing
        Else
            Dim myDropShadowEffect As New System.Windows.Media.Effects.DropShadowEffect
            Dim myBrush As New System.Windows.Media.ColorConverter
            myDropShadowEffect.ShadowDepth = 0
            myDropShadowEffect.Color = Colors.White
            myDropShadowEffect.Opacity = 0.8
            myDropShadowEffect.BlurRadius = "8"
            cmdStartP.Effect = myDropShadowEffect
            mnuItemStartingPoint.IsChecked = True
        End If

    End Sub

    Private Sub cmdBevel_Click(sender As Object, e As RoutedEventArgs) Handles cmdBevel.Click
        mnuBevelCut_Click(Me, Nothing)
    End Sub

    Private Sub cmdCutIdx_Click(sender As Object, e As RoutedEventArgs) Handles cmdCutIdx.Click
        mnuSetCutIndex_Click(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Clones every selected element and adds the copy to the pass and canvas. Each copy's
    ''' apertures get cut type 1020, which cmdCutDir_Click rejects until a real cut type is set.
    ''' </summary>
    Private Sub DuplicaPel()
        Dim count As Integer = SelectedPassElements.Count
        For Each op As PassElement In SelectedPassElements
            Dim np As PassElement = op.Clone
            np.isSelected = False
            For Each a As apertura In np.apertures
                a.cutType = 1020
            Next
            MyPassP.PassElements.Add(np)
            np.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
        Next
        MsgBox(count & " " & SharedLingua.MLingua(87, "*duplicate objects"), MsgBoxStyle.Information)
        DeselectAll()
        ' Redraws every element that is found on the canvas, not only the copies. The first child
        ' of the image's last drawing group is replaced with the aperture's video geometry so the
        ' canvas shows the new colours.
        For Each item As UIElement In CanvasPP.Children
            If TypeOf item Is System.Windows.Controls.Image Then
                For Each pel As PassElement In MyPassP.PassElements
                    If UiElementContainsPassElement(pel, DrGr(item)) Then
                        pel.redrawWithColor(CanvasPP, MyPassP.Width, MyPassP.Height)
                        DirectCast(DrGr(item).Children(DrGr(item).Children.Count - 1), System.Windows.Media.DrawingGroup).Children(0) = pel.Apertures(0).GeoDrawVideo
                        Exit For
                    End If
                Next
            End If
        Next
        AggiornaInterfaccia()
        AggiornaStatusBar()
        AggiornacboSelectCutType()
    End Sub

    Private Sub cmdDuplica_Click(sender As Object, e As RoutedEventArgs) Handles cmdDuplica.Click
        DuplicaPel()
    End Sub

    ''' <summary>
    ''' Replaces each selected element with a smoothed copy. Each figure is rebuilt by
    ''' PolyLineToPolyBezier, while each aperture keeps its layer, tool code and cut type. The four
    ''' lists are filled in aperture order so the new PassElement pairs them by index.
    ''' </summary>
    Private Sub SmoothPolyLine()
        Dim l As New List(Of PassElement)
        ' The originals are copied out first and removed only after the loop, because the new
        ' elements are added to the pass during it.
        l.InsertRange(0, SelectedPassElements)

        For Each pel As PassElement In SelectedPassElements
            Dim pgl As New List(Of PathGeometry)
            Dim ll As New List(Of Short)
            Dim tpl As New List(Of EnumClass.TypeOfCut)
            Dim un As New List(Of String)
            For Each apt As Apertura In pel.Apertures
                Dim npg As New PathGeometry
                ' Every geometry must be a PathGeometry, and every segment a LineSegment, since
                ' the conversion casts them directly.
                For Each pf As PathFigure In DirectCast(apt.GeoDraw.Geometry, PathGeometry).Figures
                    npg.Figures.Add(PolyLineToPolyBezier(pf))
                Next

                pgl.Add(npg)
                ll.Add(apt.Layer)
                un.Add(apt.UtensileCode)
                tpl.Add(apt.CutType)
            Next
            Dim b As New _0_WPFLibrary.V000(pgl)
            Dim np As New VStudioWDLL.PassElement(b, ll, tpl, un, True, Nothing)
            np.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, LavorazioneShared.VSettings.ShowPelLabel)
            MyPassP.PassElements.Add(np)

        Next
        For Each pel As PassElement In l
            MyPassP.PassElements.Remove(pel)
        Next
        AggiornaInterfaccia()
        RedrawPass()
    End Sub

    ''' <summary>
    ''' Smooths a figure made only of line segments and returns it as a denser polyline. Runs of
    ''' short segments (2 units or less) are sampled about every 10 units and fitted with a Bezier
    ''' spline. Each span is sampled at t = 0, 0.1 … 1, so neighbouring spans repeat their shared
    ''' point. A segment longer than 2 ends the run, so it stays a straight line between the fitted
    ''' parts. A figure needs at least one segment, otherwise q stays empty.
    ''' </summary>
    Private Function PolyLineToPolyBezier(pfOrg As PathFigure) As PathFigure
        Dim totallength As Double
        Dim lim As Double = 10
        Dim x As New List(Of Point)
        Dim ov As New PathGeometry(New PathFigure() {pfOrg})
        Dim q As New List(Of Point)
        x.Add(ov.Figures(0).StartPoint)
        For i As Integer = 0 To ov.Figures(0).Segments.Count - 1

            Dim rd As Double
            If i = 0 Then
                rd = Utility.Distanza(DirectCast(ov.Figures(0).Segments(i), LineSegment).Point, x(0))
            Else
                rd = Utility.Distanza(DirectCast(ov.Figures(0).Segments(i), LineSegment).Point, DirectCast(ov.Figures(0).Segments(i - 1), LineSegment).Point)
            End If


            totallength += rd
            ' Closes the current run. With more than two collected points, the run's end point is
            ' added and the spline is fitted. With fewer points, the collected points are copied
            ' as they are.
            If rd > 2 Or i = ov.Figures(0).Segments.Count - 1 Then
                If x.Count > 2 Then
                    If i = ov.Figures(0).Segments.Count - 1 Then
                        x.Add(DirectCast(ov.Figures(0).Segments(i), LineSegment).Point)
                    Else
                        x.Add(DirectCast(ov.Figures(0).Segments(i - 1), LineSegment).Point)
                    End If

                    Dim fp1 As Point()
                    Dim sp1 As Point()
                    tallalin.BezierSpline.GetCurveControlPoints(x.ToArray, fp1, sp1)
                    For j As Integer = 1 To x.Count - 1
                        Dim y As New List(Of Point)
                        y.Add(x(j - 1))
                        y.Add(fp1(j - 1))
                        y.Add(sp1(j - 1))
                        y.Add(x(j))

                        ' Eleven samples per span: q1/10 goes from 0 to 1 in steps of 0.1.
                        For q1 As Integer = 0 To 10

                            q.Add(SVG.PointOnCubicBezier(y, q1 / 10))
                        Next


                    Next
                Else
                    If i > 0 AndAlso rd > 2 AndAlso Not Point.Equals(x(x.Count - 1), DirectCast(ov.Figures(0).Segments(i - 1), LineSegment).Point) Then
                        x.Add(DirectCast(ov.Figures(0).Segments(i - 1), LineSegment).Point)
                    End If
                    q.AddRange(x)
                    If i = ov.Figures(0).Segments.Count - 1 Then
                        q.Add(DirectCast(ov.Figures(0).Segments(i), LineSegment).Point)
                    End If
                End If
                ' The next run starts at the end of the segment that closed this one.
                totallength = 0
                x.Clear()
                x.Add(DirectCast(ov.Figures(0).Segments(i), LineSegment).Point)
            Else
                ' Inside a run, a point is kept once the length since the last kept point exceeds
                ' lim. With unit-length segments, that is every 11th segment end.
                If totallength > lim Then
                    x.Add(DirectCast(ov.Figures(0).Segments(i), LineSegment).Point)
                    totallength = 0
                End If
            End If


        Next
        Dim pf As New PathFigure
        pf.startpoint = q.Item(0)
        For intasd As Integer = 1 To q.Count - 1
            pf.Segments.Add(New LineSegment(q(intasd), True))
        Next
        Return pf
    End Function

    Private Sub cmdJoinPath_Click(sender As Object, e As RoutedEventArgs) Handles cmdJoinPath.Click
        JoinPath(False)
    End Sub

    ''' <summary>
    ''' Closes figures whose last point lies within 0.5 mm of their start, but not on it. Automatic
    ''' mode covers every element and shows no message or redraw. Manual mode covers the selection,
    ''' reports the count and redraws if anything changed.
    ''' </summary>
    Private Sub JoinPath(ByVal automatic As Boolean)
        Dim _distance As Double
        Dim count As Integer
        Dim l As New List(Of PassElement)
        If Not automatic Then
            l.InsertRange(0, SelectedPassElements)
        Else
            l.InsertRange(0, MyPassP.PassElements)
        End If
        For Each pel As PassElement In l

            For Each a As Apertura In pel.Apertures
                For Each pf As PathFigure In DirectCast(a.GeoDraw.Geometry, PathGeometry).Figures
                    _distance = 0
                    ' Only figures with more than one segment that end in a line segment are
                    ' checked. A distance of 0 means the figure is already closed and is left
                    ' alone.
                    If pf.Segments.Count > 1 AndAlso TypeOf pf.Segments(pf.Segments.Count - 1) Is LineSegment Then
                        _distance = Utility.Distanza(pf.StartPoint, DirectCast(pf.Segments(pf.Segments.Count - 1), LineSegment).Point)
                    End If
                    If pf.Segments.Count > 1 AndAlso (_distance > 0 And _distance < ConvertUM("mm", 0.5)) Then
                        If count = 0 Then
                            ' Recorded once before the first change, so a single undo reverts all
                            ' joins of this call.
                            addStepToUndoRedoList(True)
                        End If
                        count += 1
                        ' Moves the end exactly onto the start. For example, a start of (0,0) and
                        ' an end of (0.2,0.1) mm are about 0.22 mm apart, so the end becomes
                        ' (0,0).
                        pf.Segments(pf.Segments.Count - 1) = New LineSegment(New Point(pf.StartPoint.X, pf.StartPoint.Y), True)
                    End If
                Next

            Next
        Next


        If Not automatic Then
            MsgBox(count & " " & SharedLingua.MLingua(88, "*joined objects"), MsgBoxStyle.Information)
        End If
        If count > 0 And Not automatic Then
            RedrawPass()
        End If


    End Sub

End Class
