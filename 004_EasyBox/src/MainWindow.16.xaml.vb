' Part of MainWindow that imports a CF2 cutting drawing into the pass editor, mirrors the pass
' horizontally, records command-line arguments and the last loaded path, compares two line-only
' geometries, and lets a clicked contour node become a figure's new start point. LoadCF2 groups
' the drawing's segments and arcs by cut-type colour, including those placed through sub calls,
' and merges each group with UnioneTracciati. It then turns every resulting polyline into a
' PassElement that is drawn on CanvasPP and selected. SpecchiaPass and NodeClick edit aperture
' figures in place and need every segment to be a LineSegment. MyPassP, CanvasPP and the selection
' are shared by all of these steps.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Color
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports _0_WPFLibrary
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Printing
Imports MyTextBox
Imports VStudioClass

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "VARIABILI"

#End Region

    ''' <summary>
    ''' Rebuilds the whole pass from a CF2 file, so any elements, selection and unknown-colour codes
    ''' already present are discarded before the new ones are drawn.
    ''' </summary>
    Private Sub LoadCF2(ByVal nomefile As String)

        Mouse.OverrideCursor = Cursors.Wait
        ' Lets the dispatcher show the wait cursor before the blocking parse and build work
        ' starts.
        DoEvents(Me.Dispatcher)
        Dim N As New CF2(nomefile)
        ' SEGLIST and SEGTYPE are parallel: SEGTYPE(i) is a distinct CutType in first-seen order,
        ' and SEGLIST(i) holds that type's polylines, each a list of points.
        Dim SEGLIST As New List(Of List(Of List(Of Point)))
        Dim SEGTYPE As New List(Of String)
        Dim id As Integer

        For k = 0 To N.Main.lstSegment.Count - 1 Step 1

            ' IndexOf returns -1 for a cut type not seen yet, which opens a new group; otherwise
            ' the polyline is appended to the existing group at the same index.
            id = SEGTYPE.IndexOf(N.Main.lstSegment(k).CutType)

            If id = -1 Then
                'nuova tipologia di taglio
                SEGTYPE.Add(N.Main.lstSegment(k).CutType)
                ' A straight segment is stored as a two-point polyline made of its start and end.
                Dim TMPLST1 As New List(Of Point)
                TMPLST1.Add(N.Main.lstSegment(k).StartPoint)
                TMPLST1.Add(N.Main.lstSegment(k).EndPoint)
                Dim tmplist2 As New List(Of List(Of Point))
                tmplist2.Add(TMPLST1)
                SEGLIST.Add(tmplist2)

            Else
                'esiste già la tipologia di taglio
                Dim TMPLST1 As New List(Of Point)
                TMPLST1.Add(N.Main.lstSegment(k).StartPoint)
                TMPLST1.Add(N.Main.lstSegment(k).EndPoint)

                SEGLIST(id).Add(TMPLST1)

            End If

        Next


        For k = 0 To N.Main.lstArc.Count - 1 Step 1

            id = SEGTYPE.IndexOf(N.Main.lstArc(k).CutType)

            If id = -1 Then
                'nuova tipologia di taglio
                SEGTYPE.Add(N.Main.lstArc(k).CutType)
                Dim tmplist2 As New List(Of List(Of Point))
                ' An arc is stored as its own Points list, already approximated by points.
                tmplist2.Add(N.Main.lstArc(k).Points)
                SEGLIST.Add(tmplist2)

            Else
                'esiste già la tipologia di taglio
                SEGLIST(id).Add(N.Main.lstArc(k).Points)

            End If

        Next

        ' Each call places a named sub at an offset, optionally rotated and scaled, so its
        ' geometry is expanded into the same cut-type groups as the main geometry.
        For k = 0 To N.Main.lstCall.Count - 1 Step 1

            Dim TargetName = N.Main.lstCall(k).Name
            Dim tmpsub = N.Subs.Find(Function(sb) sb.Name = TargetName)

            ' Every sub point is first translated by this offset, and any rotation or scale then
            ' uses (oX, oY) as its centre.
            Dim oX = N.Main.lstCall(k).Offset.X
            Dim oY = N.Main.lstCall(k).Offset.Y

            For j = 0 To tmpsub.lstSegment.Count - 1 Step 1

                id = SEGTYPE.IndexOf(tmpsub.lstSegment(j).CutType)

                If id = -1 Then
                    'nuova tipologia di taglio
                    SEGTYPE.Add(tmpsub.lstSegment(j).CutType)
                    Dim TMPLST1 As New List(Of Point)

                    ' When any transform is present, the translated points go through a temporary
                    ' PathGeometry so the TrasformGeo helpers can be applied, and the points are
                    ' read back afterwards; without a transform the plain offset is enough.
                    If N.Main.lstCall(k).RotationAngle <> 0 Or N.Main.lstCall(k).ScaleX <> 1 Or N.Main.lstCall(k).ScaleY <> 1 Then
                        'rotazione

                        Dim NPG As New PathGeometry
                        Dim NPF As New PathFigure
                        NPF.IsClosed = False
                        NPF.StartPoint = New Point(tmpsub.lstSegment(j).StartPoint.X + oX, tmpsub.lstSegment(j).StartPoint.Y + oY)
                        NPF.Segments.Add(New LineSegment(New Point(tmpsub.lstSegment(j).EndPoint.X + oX, tmpsub.lstSegment(j).EndPoint.Y + oY), False))
                        NPG.Figures.Add(NPF)

                        ' Rotation is applied before scaling; when ScaleX and ScaleY differ,
                        ' swapping the two would give different points.
                        If N.Main.lstCall(k).RotationAngle <> 0 Then
                            NPG = TrasformGeo.RotateGeometry(NPG, New RotateTransform(N.Main.lstCall(k).RotationAngle, oX, oY))
                        End If
                        If N.Main.lstCall(k).ScaleX <> 1 Or N.Main.lstCall(k).ScaleY <> 1 Then
                            NPG = TrasformGeo.TrasformPathGeometry(NPG, New ScaleTransform(N.Main.lstCall(k).ScaleX, N.Main.lstCall(k).ScaleY, oX, oY))
                        End If

                        ' Reading back assumes the transformed geometry still has one figure whose
                        ' segments are LineSegments, matching how it was built.
                        TMPLST1.Add(New Point(NPG.Figures(0).StartPoint.X, NPG.Figures(0).StartPoint.Y))
                        TMPLST1.Add(New Point(
                                    DirectCast(NPG.Figures(0).Segments(0), LineSegment).Point.X, DirectCast(NPG.Figures(0).Segments(0), LineSegment).Point.Y))

                    Else
                        TMPLST1.Add(New Point(tmpsub.lstSegment(j).StartPoint.X + oX, tmpsub.lstSegment(j).StartPoint.Y + oY))
                        TMPLST1.Add(New Point(tmpsub.lstSegment(j).EndPoint.X + oX, tmpsub.lstSegment(j).EndPoint.Y + oY))
                    End If

                    Dim tmplist2 As New List(Of List(Of Point))
                    tmplist2.Add(TMPLST1)
                    SEGLIST.Add(tmplist2)

                Else
                    'esiste già la tipologia di taglio
                    Dim TMPLST1 As New List(Of Point)

                    If N.Main.lstCall(k).RotationAngle <> 0 Or N.Main.lstCall(k).ScaleX <> 1 Or N.Main.lstCall(k).ScaleY <> 1 Then
                        'rotazione

                        Dim NPG As New PathGeometry
                        Dim NPF As New PathFigure
                        NPF.IsClosed = False
                        NPF.StartPoint = New Point(tmpsub.lstSegment(j).StartPoint.X + oX, tmpsub.lstSegment(j).StartPoint.Y + oY)
                        NPF.Segments.Add(New LineSegment(New Point(tmpsub.lstSegment(j).EndPoint.X + oX, tmpsub.lstSegment(j).EndPoint.Y + oY), True))
                        NPG.Figures.Add(NPF)

                        If N.Main.lstCall(k).RotationAngle <> 0 Then
                            NPG = TrasformGeo.RotateGeometry(NPG, New RotateTransform(N.Main.lstCall(k).RotationAngle, oX, oY))
                        End If
                        If N.Main.lstCall(k).ScaleX <> 1 Or N.Main.lstCall(k).ScaleY <> 1 Then
                            NPG = TrasformGeo.TrasformPathGeometry(NPG, New ScaleTransform(N.Main.lstCall(k).ScaleX, N.Main.lstCall(k).ScaleY, oX, oY))
                        End If

                        TMPLST1.Add(New Point(NPG.Figures(0).StartPoint.X, NPG.Figures(0).StartPoint.Y))
                        TMPLST1.Add(New Point(
                                    DirectCast(NPG.Figures(0).Segments(0), LineSegment).Point.X, DirectCast(NPG.Figures(0).Segments(0), LineSegment).Point.Y))

                    Else
                        TMPLST1.Add(New Point(tmpsub.lstSegment(j).StartPoint.X + oX, tmpsub.lstSegment(j).StartPoint.Y + oY))
                        TMPLST1.Add(New Point(tmpsub.lstSegment(j).EndPoint.X + oX, tmpsub.lstSegment(j).EndPoint.Y + oY))
                    End If
                    SEGLIST(id).Add(TMPLST1)

                End If
            Next


            For j = 0 To tmpsub.lstArc.Count - 1 Step 1

                id = SEGTYPE.IndexOf(tmpsub.lstArc(j).CutType)

                If id = -1 Then
                    'nuova tipologia di taglio
                    SEGTYPE.Add(tmpsub.lstArc(j).CutType)
                    Dim TMPLST1 As New List(Of Point)

                    ' Arcs follow the same steps as segments, except that every arc point after
                    ' the first becomes its own LineSegment and all of them are read back in
                    ' order.
                    If N.Main.lstCall(k).RotationAngle <> 0 Or N.Main.lstCall(k).ScaleX <> 1 Or N.Main.lstCall(k).ScaleY <> 1 Then
                        'rotazione
                        Dim NPG As New PathGeometry
                        Dim NPF As New PathFigure
                        NPF.IsClosed = False
                        NPF.StartPoint = New Point(tmpsub.lstArc(j).Points(0).X + oX, tmpsub.lstArc(j).Points(0).Y + oY)
                        For o = 1 To tmpsub.lstArc(j).Points.Count - 1
                            NPF.Segments.Add(New LineSegment(New Point(tmpsub.lstArc(j).Points(o).X + oX, tmpsub.lstArc(j).Points(o).Y + oY), True))
                        Next
                        NPG.Figures.Add(NPF)

                        If N.Main.lstCall(k).RotationAngle <> 0 Then
                            NPG = TrasformGeo.RotateGeometry(NPG, New RotateTransform(N.Main.lstCall(k).RotationAngle, oX, oY))
                        End If
                        If N.Main.lstCall(k).ScaleX <> 1 Or N.Main.lstCall(k).ScaleY <> 1 Then
                            NPG = TrasformGeo.TrasformPathGeometry(NPG, New ScaleTransform(N.Main.lstCall(k).ScaleX, N.Main.lstCall(k).ScaleY, oX, oY))
                        End If

                        TMPLST1.Add(New Point(NPG.Figures(0).StartPoint.X, NPG.Figures(0).StartPoint.Y))
                        For y = 0 To NPG.Figures(0).Segments.Count - 1 Step 1
                            TMPLST1.Add(New Point(
                                        DirectCast(NPG.Figures(0).Segments(y), LineSegment).Point.X, DirectCast(NPG.Figures(0).Segments(y), LineSegment).Point.Y))
                        Next

                    Else
                        For z = 0 To tmpsub.lstArc(j).Points.Count - 1
                            TMPLST1.Add(New Point(tmpsub.lstArc(j).Points(z).X + oX, tmpsub.lstArc(j).Points(z).Y + oY))
                        Next

                    End If

                    Dim tmplist2 As New List(Of List(Of Point))
                    tmplist2.Add(TMPLST1)
                    SEGLIST.Add(tmplist2)

                Else
                    'esiste già la tipologia di taglio
                    Dim TMPLST1 As New List(Of Point)

                    If N.Main.lstCall(k).RotationAngle <> 0 Or N.Main.lstCall(k).ScaleX <> 1 Or N.Main.lstCall(k).ScaleY <> 1 Then
                        'rotazione
                        Dim NPG As New PathGeometry
                        Dim NPF As New PathFigure
                        NPF.IsClosed = False
                        NPF.StartPoint = New Point(tmpsub.lstArc(j).Points(0).X + oX, tmpsub.lstArc(j).Points(0).Y + oY)
                        For o = 1 To tmpsub.lstArc(j).Points.Count - 1
                            NPF.Segments.Add(New LineSegment(New Point(tmpsub.lstArc(j).Points(o).X + oX, tmpsub.lstArc(j).Points(o).Y + oY), True))
                        Next
                        NPG.Figures.Add(NPF)

                        If N.Main.lstCall(k).RotationAngle <> 0 Then
                            NPG = TrasformGeo.RotateGeometry(NPG, New RotateTransform(N.Main.lstCall(k).RotationAngle, oX, oY))
                        End If
                        If N.Main.lstCall(k).ScaleX <> 1 Or N.Main.lstCall(k).ScaleY <> 1 Then
                            NPG = TrasformGeo.TrasformPathGeometry(NPG, New ScaleTransform(N.Main.lstCall(k).ScaleX, N.Main.lstCall(k).ScaleY, oX, oY))
                        End If

                        TMPLST1.Add(New Point(NPG.Figures(0).StartPoint.X, NPG.Figures(0).StartPoint.Y))
                        For y = 0 To NPG.Figures(0).Segments.Count - 1 Step 1
                            TMPLST1.Add(New Point(
                                        DirectCast(NPG.Figures(0).Segments(y), LineSegment).Point.X, DirectCast(NPG.Figures(0).Segments(y), LineSegment).Point.Y))
                        Next

                    Else
                        For z = 0 To tmpsub.lstArc(j).Points.Count - 1
                            TMPLST1.Add(New Point(tmpsub.lstArc(j).Points(z).X + oX, tmpsub.lstArc(j).Points(z).Y + oY))
                        Next

                    End If

                    SEGLIST(id).Add(TMPLST1)

                End If
            Next


        Next


        ' MP(j) holds the merged polylines of SEGLIST(j), so its index still matches SEGTYPE(j),
        ' which the colour lookup below depends on.
        Dim MP As New List(Of List(Of List(Of Point)))

        For j = 0 To SEGLIST.Count - 1 Step 1

            MP.Add(UnioneTracciati(SEGLIST(j)))

        Next

        ' The old selection, elements, canvas children and unknown-colour list are cleared so
        ' nothing from a previous load survives.
        DeselectAll()
        MyPassP.PassElements.Clear()
        CanvasPP.Children.Clear()
        ListaColoriSconosciuti.Clear()

        ' The material is sized to the drawing's upper-right corner plus a margin of 30 mm in the
        ' current unit; Y is taken as an absolute value, so UR = (400, -250) gives 400 and 250
        ' before the margin is added.
        MyPassP.Width = N.Main.UR.X + ConvertUM("mm", 30)
        MyPassP.Height = Math.Abs(N.Main.UR.Y) + ConvertUM("mm", 30)
        lblMatHValue.Content = Format(MyPassP.Height, VSettings.FormatString)
        lblMatWValue.Content = Format(MyPassP.Width, VSettings.FormatString)
        CalcolaCanvasSize()

        DoEvents(Me.Dispatcher)

        Dim NPGS As New List(Of PathGeometry)
        Dim Ilayers As New List(Of Short)
        Dim eCutType As New List(Of TypeOfCut)
        Dim cTool As New List(Of String)

        ' One layer list, holding the current maximum layer, is shared by every element created
        ' below.
        Dim mindex As Integer = GetMaxLayer()
        Ilayers.Add(mindex)

        For j = 0 To MP.Count - 1 Step 1

            ' SEGTYPE holds the colour code as hex text, which is converted to a colour and then
            ' mapped to a cut type.
            Dim ctP = ConvertColorCodeInTypeOfCut(Hex2RGB(SEGTYPE(j)))
            ' With unknown cut types enabled, each colour that has no mapping gets the code 1001
            ' plus its position in ListaColoriSconosciuti: the first such colour gets 1001, a
            ' second distinct one 1002, and a repeat of the first gets 1001 again. Because the
            ' list was cleared above, the numbering restarts on every load.
            If EBSetting.EnableUnknownCutType AndAlso ctP = TypeOfCut.UnknowCut Then
                'non c'è la coddifica colore

                If ListaColoriSconosciuti.Contains(Hex2RGB(SEGTYPE(j)).ToString) Then
                    'esiste già nella lista quindi lo setto
                    ctP = 1001 + ListaColoriSconosciuti.IndexOf(Hex2RGB(SEGTYPE(j)).ToString)
                Else
                    ctP = 1001 + ListaColoriSconosciuti.Count
                    ListaColoriSconosciuti.Add(Hex2RGB(SEGTYPE(j)).ToString)

                End If
            End If

            ' New cut-type and tool lists are made for each colour group; all elements of that
            ' group share them.
            eCutType = New List(Of TypeOfCut)
            eCutType.Add(ctP)

            cTool = New List(Of String)
            cTool.Add(GetToolDefaultPerTipoTaglio(ctP))

            Dim cancounter As Integer = 0

            ' Each polyline becomes a single open figure with its first point as the start, so
            ' every polyline must hold at least one point.
            For k = 0 To MP(j).Count - 1 Step 1
                cancounter += 1

                Dim PF As New PathFigure
                PF.IsClosed = False
                PF.StartPoint = New Point(MP(j)(k)(0).X, MP(j)(k)(0).Y)
                Dim Ls As LineSegment
                For z = 1 To MP(j)(k).Count - 1
                    Ls = New LineSegment(New Point(MP(j)(k)(z).X, MP(j)(k)(z).Y), True)
                    PF.Segments.Add(Ls)
                Next
                Dim PG As New PathGeometry
                PG.Figures.Add(PF)
                NPGS = New List(Of PathGeometry)
                NPGS.Add(PG)
                Dim DS As New V000(NPGS)
                ' The element is drawn and added to the pass, and then the last child of CanvasPP,
                ' taken to be the one just drawn, is selected.
                Dim NPA As New PassElement(DS, Ilayers, eCutType, cTool)
                NPA.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True) : MyPassP.PassElements.Add(NPA)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False, True)
                ' Since cancounter restarts for each colour group, the UI is pumped after every
                ' 50th element within a group, which keeps the window responsive on large
                ' drawings.
                If cancounter Mod 50 = 0 Then
                    DoEvents(Me.Dispatcher)

                End If

            Next

        Next

        ' The cut-type combo and the interface are refreshed only after all elements exist, and
        ' then the cursor is restored.
        AggiornacboSelectCutType()

        AggiornaInterfaccia()
        Mouse.OverrideCursor = Nothing
        DoEvents(Me.Dispatcher)

    End Sub


    ''' <summary>
    ''' Runs once the window handle exists and saves the command-line arguments to a file in the
    ''' application folder.
    ''' </summary>
    Private Sub MainWindow_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        Dim args() As String = System.Environment.GetCommandLineArgs()

        ' GetCommandLineArgs puts the program path at index 0, so more than one entry means real
        ' arguments were passed.
        If args.Count > 1 Then
            'ho argomenti e sco
            File.Delete(My.Application.Info.DirectoryPath + "\commandlineargsIMG.dat")
            ' The file is deleted first because the writes below append, so only this run's
            ' arguments are kept, one per line and with the program path first.
            Dim l As New List(Of String)
            For j = 0 To args.Length - 1 Step 1
                l.Add(args(j))
            Next
            For Each s As String In l
                File.AppendAllText(My.Application.Info.DirectoryPath + "\commandlineargsIMG.dat", s + vbNewLine)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Stores the path of the last loaded file, replacing any earlier value; CreateDirectory does
    ''' nothing when the folder already exists.
    ''' </summary>
    Private Sub RegistraLastLoaded(ByVal p As String)

        Directory.CreateDirectory(VSettings.DataRecordingPath)
        File.WriteAllText(VSettings.DataRecordingPath & "\LastLoaded.Dat", p)

    End Sub

    ''' <summary>
    ''' Mirrors the pass, clears the selection and canvas, then redraws every element so the canvas
    ''' shows the changed geometry.
    ''' </summary>
    Private Sub cmdHMirror_Click(sender As Object, e As RoutedEventArgs) Handles cmdHMirror.Click
        SpecchiaPass()
        DeselectAll()
        AggiornaInterfaccia()
        CanvasPP.Children.Clear()
        For Each NPE In MyPassP.PassElements
            NPE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
        Next
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' Mirrors every aperture figure across the material width, x becoming Width - x, and reverses
    ''' its point order, so (0,0)-&gt;(10,0)-&gt;(10,5) with Width 100 becomes
    ''' (90,5)-&gt;(90,0)-&gt;(100,0). The reversal undoes the flip in turning direction that a
    ''' mirror causes.
    ''' </summary>
    Private Sub SpecchiaPass()

        For Each PEL In MyPassP.PassElements
            'gestico geometrie aperture

            For Each ape In PEL.Apertures

                ' Only the GeoDraw geometry is edited here; each figure needs at least one
                ' segment, and all of its segments must be LineSegments.
                For Each FG In DirectCast(ape.GeoDraw.Geometry, PathGeometry).Figures

                    ' The old start point is kept so it can become the end of the reversed figure.
                    Dim spt = FG.StartPoint
                    FG.StartPoint = New Point(DirectCast(FG.Segments(FG.Segments.Count - 1), LineSegment).Point.X,
                                              DirectCast(FG.Segments(FG.Segments.Count - 1), LineSegment).Point.Y)
                    ' Swaps segments from both ends toward the middle; with an odd count the
                    ' middle segment stays where it is.
                    For k4 = 0 To Int(FG.Segments.Count / 2) - 1

                        Dim tmppt As LineSegment = DirectCast(FG.Segments(k4), LineSegment)
                        FG.Segments(k4) = FG.Segments(FG.Segments.Count - 1 - k4)
                        FG.Segments(FG.Segments.Count - 1 - k4) = tmppt

                    Next

                    ' After the swap the first segment ends on the point that is now the start, so
                    ' it is removed, and the old start is appended as the new last point.
                    FG.Segments.RemoveAt(0)
                    FG.Segments.Add(New LineSegment(New Point(spt.X, spt.Y), True))
                    ' Mirroring comes after the reordering, so it acts on the final point order.
                    FG.StartPoint = New Point(MyPassP.Width - FG.StartPoint.X, FG.StartPoint.Y)
                    For k3 = 0 To FG.Segments.Count - 1
                        Dim tpt = DirectCast(FG.Segments(k3), LineSegment).Point
                        FG.Segments(k3) = New LineSegment(New Point(MyPassP.Width - tpt.X, tpt.Y), True)
                    Next

                Next
            Next

            ' Each element's position, bounds and template geometry are refreshed from the edited
            ' apertures.
            PEL.UpdatePositionAndBounds()
            PEL.UpdateTemplateGeometry()

        Next

    End Sub


    ''' <summary>
    ''' Returns True only when both geometries have the same figures, segment counts, start points
    ''' and segment end points, compared with exact floating-point equality; segments must be
    ''' LineSegments.
    ''' </summary>
    Private Function UgualePrecedenteGeometria(ByVal NPG As PathGeometry, ByVal NPGPREV As PathGeometry) As Boolean


        ' Counts are checked first, so the indexed comparisons below cannot read past the shorter
        ' geometry.
        If NPG.Figures.Count <> NPGPREV.Figures.Count Then
            Return False
        End If

        For k = 0 To NPG.Figures.Count - 1 Step 1
            If NPG.Figures(k).Segments.Count <> NPGPREV.Figures(k).Segments.Count Then
                Return False
            End If
        Next


        For k = 0 To NPG.Figures.Count - 1 Step 1
            If NPG.Figures(k).StartPoint.X <> NPGPREV.Figures(k).StartPoint.X Or
               NPG.Figures(k).StartPoint.Y <> NPGPREV.Figures(k).StartPoint.Y Then
                Return False
            End If
        Next

        For k = 0 To NPG.Figures.Count - 1 Step 1
            For j = 0 To NPG.Figures(k).Segments.Count - 1 Step 1
                If DirectCast(NPG.Figures(k).Segments(j), LineSegment).Point.X <> DirectCast(NPGPREV.Figures(k).Segments(j), LineSegment).Point.X Or
                    DirectCast(NPG.Figures(k).Segments(j), LineSegment).Point.Y <> DirectCast(NPGPREV.Figures(k).Segments(j), LineSegment).Point.Y Then
                    Return False
                End If
            Next
        Next

        Return True

    End Function

    ''' <summary>
    ''' Handles a click on a contour node: the node's info text is split on ':' into a flag, a
    ''' figure index and a segment index, and that segment's end point becomes the figure's new
    ''' start.
    ''' </summary>
    Private Sub NodeClick(sender As Object, e As RoutedEventArgs)

        ' A segment index of -1 means the node cannot become a start point, so nothing changes.
        If sender.info.ToString.Contains(":-1") = True Then
            Return
        End If


        Dim inverso As Boolean
        ' A "FALSE:" marker picks the reversing mode instead of the rotating one.
        If sender.info.ToString.ToUpper.Contains("FALSE:") Then inverso = True

        Dim tmparray() = sender.info.ToString.Split(":")

        Dim id1 As Integer = CInt(tmparray(2))
        Dim fid As Integer = CInt(tmparray(1))


        ' Works on the first aperture of the first selected element, and updates the display
        ' figure (GeoDrawVideo) and the drawing figure (GeoDraw) together with the same indices,
        ' so both must have the same segment count.
        Dim TAP = SelectedPassElements(0).Apertures(0)
        Dim PF = DirectCast(TAP.GeoDrawVideo.Geometry, PathGeometry).Figures(fid)
        Dim PD = DirectCast(TAP.GeoDraw.Geometry, PathGeometry).Figures(fid)

        Dim pointsF As New List(Of Point)
        Dim pointsD As New List(Of Point)


        If inverso = True Then
            ' Reversing is only allowed from the last node: with start A and segments B, C, D and
            ' id1 = 2, the figure becomes D -> C -> B -> A.
            If id1 <> PF.Segments.Count - 1 Then
                Return
            End If

            For k = PF.Segments.Count - 2 To 0 Step -1
                pointsF.Add(New Point(DirectCast(PF.Segments(k), LineSegment).Point.X, DirectCast(PF.Segments(k), LineSegment).Point.Y))
                pointsD.Add(New Point(DirectCast(PD.Segments(k), LineSegment).Point.X, DirectCast(PD.Segments(k), LineSegment).Point.Y))
            Next

            pointsF.Add(New Point(PF.StartPoint.X, PF.StartPoint.Y))
            pointsD.Add(New Point(PD.StartPoint.X, PD.StartPoint.Y))

            PF.StartPoint = New Point(DirectCast(PF.Segments(id1), LineSegment).Point.X, DirectCast(PF.Segments(id1), LineSegment).Point.Y)
            PD.StartPoint = New Point(DirectCast(PD.Segments(id1), LineSegment).Point.X, DirectCast(PD.Segments(id1), LineSegment).Point.Y)
        Else

            ' Rotating mode: with start A, segments B, C, D, A and id1 = 1, the points become D,
            ' A, B and then C again, giving C -> D -> A -> B -> C; the old start point is not
            ' added back.
            For k = id1 + 1 To PF.Segments.Count - 1
                pointsF.Add(New Point(DirectCast(PF.Segments(k), LineSegment).Point.X, DirectCast(PF.Segments(k), LineSegment).Point.Y))
                pointsD.Add(New Point(DirectCast(PD.Segments(k), LineSegment).Point.X, DirectCast(PD.Segments(k), LineSegment).Point.Y))
            Next

            For k = 0 To id1 - 1
                pointsF.Add(New Point(DirectCast(PF.Segments(k), LineSegment).Point.X, DirectCast(PF.Segments(k), LineSegment).Point.Y))
                pointsD.Add(New Point(DirectCast(PD.Segments(k), LineSegment).Point.X, DirectCast(PD.Segments(k), LineSegment).Point.Y))
            Next

            PF.StartPoint = New Point(DirectCast(PF.Segments(id1), LineSegment).Point.X, DirectCast(PF.Segments(id1), LineSegment).Point.Y)
            PD.StartPoint = New Point(DirectCast(PD.Segments(id1), LineSegment).Point.X, DirectCast(PD.Segments(id1), LineSegment).Point.Y)
            pointsF.Add(New Point(PF.StartPoint.X, PF.StartPoint.Y))
            pointsD.Add(New Point(PD.StartPoint.X, PD.StartPoint.Y))

        End If

        ' The figures are rebuilt from the new point lists, and then the node adorners are removed
        ' and built again so the icons match the new start.
        PF.Segments.Clear()
        PD.Segments.Clear()

        For k = 0 To pointsF.Count - 1 Step 1
            PF.Segments.Add(New LineSegment(pointsF(k), True))
        Next

        For k = 0 To pointsD.Count - 1 Step 1
            PD.Segments.Add(New LineSegment(pointsD(k), True))
        Next


        'ora rimuovo gli adorner e le icone
        RimuoviNodeAdorner(selectedElement)

        'ora metodo processo che esegue tutto
        AdornSelectePel()

    End Sub

End Class
