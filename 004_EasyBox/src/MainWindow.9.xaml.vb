' Imported plotter clip art becomes pass elements, and the window's menu and toolbar commands act
' on the passepartout model `MyPassP` and its canvas `CanvasPP`: they measure aperture bounds,
' delete, rotate, open, and save a copy for nesting. Selection lives in two lists that must stay
' in step: `SelectedPassElements` for model elements and `selectedElements` for their UI elements.
' Editing commands first call `addStepToUndoRedoList(True)`, then hold `UNDO` at False while they
' change the model and set it back to True at the end. Each editing command then refreshes the
' screen through `AggiornaInterfaccia` and `AggiornaStatusBar`.
Imports VStudio.Geometries

Imports System.Math
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Input
Imports System.IO
Imports System.Windows.Resources
Imports System.Windows.Media
Imports Microsoft.Win32
Imports System.Windows.Controls.Primitives
Imports VStudio.BoolOperationClipper
Imports System.Threading.Thread
Imports VStudio.GDI_Plus_Manager
Imports VStudio.Cam.Lavorazione.Lavorazione
Imports VStudio.PassElementStructureCreation
Imports System.Windows.Automation

Partial Public Class MainWindow
	Inherits System.Windows.Window


    ''' <summary>
    ''' Returns the union of the geometry bounds of every aperture, taken over all pass elements
    ''' when `AllChildren` is True and over the selected ones otherwise; the two branches differ
    ''' only in the collection they walk.
    ''' </summary>
    Private Function MultiSelectBoundReal(Optional ByVal AllChildren As Boolean = False) As Rect

        ' The bounds start at ±1e8 so that the first aperture always replaces them; with no
        ' apertures they stay there, and `Rect(Point, Point)` then gives a square from -1e8 to 1e8
        ' on each axis.
        Dim eleftBound As Double = 100000000
        Dim etopBound As Double = 100000000
        Dim erightBound As Double = -100000000
        Dim ebottomBound As Double = -100000000
        Dim pMinEl As Point
        Dim pMaxEl As Point

        If AllChildren Then
            For Each myPassEl As PassElement In MyPassP.PassElements
                For Each myAp As Apertura In myPassEl.Apertures
                    If myAp.GeoDraw.Geometry.Bounds.Left < eleftBound Then
                        eleftBound = myAp.GeoDraw.Geometry.Bounds.Left
                    End If
                    If myAp.GeoDraw.Geometry.Bounds.Right > erightBound Then
                        erightBound = myAp.GeoDraw.Geometry.Bounds.Right
                    End If
                    If myAp.GeoDraw.Geometry.Bounds.Top < etopBound Then
                        etopBound = myAp.GeoDraw.Geometry.Bounds.Top
                    End If
                    If myAp.GeoDraw.Geometry.Bounds.Bottom > ebottomBound Then
                        ebottomBound = myAp.GeoDraw.Geometry.Bounds.Bottom
                    End If
                Next
            Next

            pMinEl = New Point(eleftBound, etopBound)
            pMaxEl = New Point(erightBound, ebottomBound)

            Dim RectRes As Rect = New Rect(pMinEl, pMaxEl)

            Return RectRes
        Else
            For Each myPassEl As PassElement In SelectedPassElements
                For Each myAp As Apertura In myPassEl.Apertures
                    If myAp.GeoDraw.Geometry.Bounds.Left < eleftBound Then
                        eleftBound = myAp.GeoDraw.Geometry.Bounds.Left
                    End If
                    If myAp.GeoDraw.Geometry.Bounds.Right > erightBound Then
                        erightBound = myAp.GeoDraw.Geometry.Bounds.Right
                    End If
                    If myAp.GeoDraw.Geometry.Bounds.Top < etopBound Then
                        etopBound = myAp.GeoDraw.Geometry.Bounds.Top
                    End If
                    If myAp.GeoDraw.Geometry.Bounds.Bottom > ebottomBound Then
                        ebottomBound = myAp.GeoDraw.Geometry.Bounds.Bottom
                    End If
                Next
            Next

            pMinEl = New Point(eleftBound, etopBound)
            pMaxEl = New Point(erightBound, ebottomBound)

            Dim RectRes As Rect = New Rect(pMinEl, pMaxEl)

            Return RectRes
        End If

    End Function

    Private Sub mnuItemabout_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuItemabout.Click
        MsgBox("Easy Box V." & System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\EasyBox.exe").FileVersion)
    End Sub

    Private Sub mnuItemIndex_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuItemIndex.Click
        OpenHelp(1)
    End Sub

    Private Sub cmdSendToNesting_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSendToNesting.Click

        DeselectAll()

        ' Underscores in the pass name become hyphens, so after the `BOX_` prefix the only
        ' underscore can be the numeric suffix added below.
        Dim myPath As String = PathSettings & "\Nesting\" & "BOX_" & dopNamePass.Content.ToString.Replace("_", "-")

        ' Finds a free file name: for `BOX_A-B`, an existing `BOX_A-B.VDS` leads to `BOX_A-B_1`,
        ' and if that exists too the number after the last underscore is raised, giving
        ' `BOX_A-B_2`.
        Do While IO.File.Exists(myPath & ".VDS")
            If Not IO.Path.GetFileName(myPath).Replace("BOX_", "").Contains("_") Then
                myPath += "_1"
            Else
                ' `InStrRev` is 1-based, so `Substring(0, n)` keeps the text up to and including
                ' the last underscore and `Substring(n)` is the number after it; `+` binds tighter
                ' than `&`, so the sum is added before it is joined.
                myPath = myPath.Substring(0, InStrRev(myPath, "_")) & CInt(myPath.Substring(InStrRev(myPath, "_"))) + 1
            End If
        Loop

        myPath = myPath & ".VDS"

        If IO.File.Exists(myPath) Then
            IO.File.Delete(myPath)
        End If

        ' Selection is cleared at the start of this method, so the file is saved with nothing
        ' selected.
        Salva(myPath)

        MsgBox(myPath & " >>", MsgBoxStyle.Information)

    End Sub


    Private Sub mnuItemMaximizeR_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuItemMaximizeR.Click
        MaximizeRight()
    End Sub

    Private Sub mnuItemMaximizeL_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuItemMaximizeL.Click
        MaximizeLeft()
    End Sub

    ''' <summary>
    ''' Reads a text file of plotter pen commands, where `SP` picks the cut code, `PU` starts a new
    ''' figure and `PD` adds a line. It builds one open figure per pen-up run, shifts all figures so
    ''' their lower-left extent sits on the material borders, and adds each figure as its own pass
    ''' element.
    ''' </summary>
    Private Sub CaricaClipArt(ByVal Path As String)

        'Carico un ClipArt e lo traduco in passpartout
        Dim stringaClipArt As String
        Dim Xmm As Single
        Dim Ymm As Single

        Dim x As Integer

        Dim Yt As Single
        Dim Xt As Single

        Dim nextYt As Single
        Dim nextXt As Single

        ' Extents are taken from `PD` points only, so the start point of a figure does not widen
        ' them.
        Dim minX As Single = 100000
        Dim minY As Single = 100000
        Dim maxX As Single = -100000
        Dim maxY As Single = -100000

        Dim freeF As Integer
        Dim newLine As Boolean
        freeF = FreeFile()

        Dim newPSC As New PathSegmentCollection
        Dim newAppPF As New PathFigure
        Dim PFC As New PathFigureCollection

        ' `CutColl` is filled in step with `PFC`, so index i holds the pen code in effect when
        ' figure i was closed.
        Dim newCut As Integer
        Dim CutColl As New List(Of Integer)

        'Metto il Cursore In Attesa
        Mouse.OverrideCursor = Cursors.Wait
        DoEvents(Me.Dispatcher)

        'Salvo l'ultimo file aperto
        RegistraLastLoaded(Path)

        DeselectAll()

        FileOpen(freeF, Path, OpenMode.Input)

        Try
        ' The `Or newLine` gives one more pass after end of file with an empty line, and that pass
        ' closes the last pending figure.
        Do While Not EOF(freeF) Or newLine
            stringaClipArt = If(EOF(freeF), "", LineInput(freeF).Trim)

            ' A figure is closed on the first line that is not `PD`, and this happens before that
            ' line is handled. A `PU` therefore ends the old figure before it starts the new one.
            If Not stringaClipArt.StartsWith("PD") And newLine Then

                newAppPF.Segments = newPSC
                newAppPF = EliminaPuntiIntermediLineeOrtogonali(newAppPF)

                ' A figure with a single segment that ends where it starts, compared to three
                ' decimals, is dropped along with its cut code.
                If newAppPF.Segments.Count = 1 Then
                    If Format(newAppPF.StartPoint.X, "0.000") = Format(CType(newAppPF.Segments(0), System.Windows.Media.LineSegment).Point.X, "0.000") And Format(newAppPF.StartPoint.Y, "0.000") = Format(CType(newAppPF.Segments(0), System.Windows.Media.LineSegment).Point.Y, "0.000") Then
                        'Non Aggiegno il Tracciato Perchè quasiasi è nullo
                    Else
                        PFC.Add(newAppPF)
                        CutColl.Add(newCut)
                    End If
                Else
                    PFC.Add(newAppPF)
                    CutColl.Add(newCut)
                End If

                newLine = False
            End If

            If stringaClipArt.StartsWith("SP") Then
                If Val(Mid(stringaClipArt, 3).Replace(";", "")) = 0 Then
                Else
                    ' SP0 or SP; leaves newCut unchanged, so figures keep the last non-zero pen.
                    newCut = Mid(stringaClipArt, 3).Replace(";", "")
                End If
            End If

            If stringaClipArt.StartsWith("PU") Then
                x = InStr(stringaClipArt, " ")
                ' Expects "PU<x> <y>;". For "PU100 200;" the space is at 6, X reads "100 " and Y
                ' reads "200", dropping the last character. Val stops at the first non-numeric
                ' character. A bare PU with no space keeps the last coordinates, so the pen stays put.
                If x > 0 Then
                    Xt = CSng(Val(Mid(stringaClipArt, 3, x - 2)))
                    Yt = CSng(Val(Mid(stringaClipArt, x + 1, stringaClipArt.Length - x - 1)))
                End If

                ' Plotter units are read as 1000 per inch, plus `RatioPLTUI`, and changed to
                ' millimetres before `ConvertUM`: with a ratio of 0, `PU1000 2000;` gives 25.4 and
                ' 50.8.
                Xmm = ConvertUM("mm", (Xt * 25.4 / (1000 + VSettings.RatioPLTUI)))
                Ymm = ConvertUM("mm", (Yt * 25.4 / (1000 + VSettings.RatioPLTUI)))

                nextXt = Xmm
                nextYt = Ymm

                newAppPF = New PathFigure
                newAppPF.IsClosed = False
                newPSC = New PathSegmentCollection
                newPSC.Clear()

                newAppPF.StartPoint = New Point(nextXt, nextYt)
            End If

            If stringaClipArt.StartsWith("PD") Then
                x = InStr(stringaClipArt, " ")
                Xt = CSng(Val(Mid(stringaClipArt, 3, x - 2)))
                Yt = CSng(Val(Mid(stringaClipArt, x + 1, stringaClipArt.Length - x - 1)))

                Xmm = ConvertUM("mm", (Xt * 25.4 / (1000 + VSettings.RatioPLTUI)))
                Ymm = ConvertUM("mm", (Yt * 25.4 / (1000 + VSettings.RatioPLTUI)))

                ' A `PD` to the current point adds no segment and does not mark the figure as
                ' started.
                If Xmm = nextXt And Ymm = nextYt Then
                    'Mantengo Lo Stesso Punto
                Else
                    newLine = True

                    Dim Aggiungi As New LineSegment

                    Aggiungi.Point = New Point(Xmm, Ymm)
                    minX = Min(minX, Xmm)
                    minY = Min(minY, Ymm)
                    maxX = Max(maxX, Xmm)
                    maxY = Max(maxY, Ymm)

                    newPSC.Add(Aggiungi)

                    nextXt = Xmm
                    nextYt = Ymm
                End If
            End If
        Loop

        Catch
            ' On a read error the wait cursor is reset before the exception is rethrown; the
            ' `Finally` block still closes the file.
            Mouse.OverrideCursor = Nothing
            Throw
        Finally
            FileClose(freeF)
        End Try

        ' Moves the drawing so that `minX` lands on `LeftBorder` and `minY` on `BottomBorder`.
        Dim DeltaX As Double = EBSetting.LeftBorder - minX
        Dim DeltaY As Double = EBSetting.BottomBorder - minY

        ' The width equals the drawing width plus both borders: with `minX` 10, `maxX` 110 and
        ' borders of 20, it gives 110 + 20 + 10 = 140.
        lblMatWValue.Content = Format(maxX + EBSetting.RightBorder + DeltaX, VSettings.FormatString)
        lblMatHValue.Content = Format(maxY + EBSetting.TopBorder + DeltaY, VSettings.FormatString)


        CalcolaCanvasSize()

        ' Each figure gets its own `PathGeometry`, moved by the same offsets, so the figures keep
        ' their positions relative to each other.
        For i As Integer = 0 To PFC.Count - 1

            Dim newPathGeo As New PathGeometry

            newPathGeo.Figures.Add(PFC(i))

            TrasformGeo.AddValToPoint(newPathGeo, EBSetting.LeftBorder - minX, EBSetting.BottomBorder - minY)

            Dim appPathGC As New List(Of PathGeometry)
            appPathGC.Add(newPathGeo)

            Dim myGeometryHolder As New _0_WPFLibrary.V000(appPathGC)

            'Gestione Layers
            Dim newLayerC As New List(Of Short)

            ' Every imported element takes the layer value that `GetMaxLayer` returns at the time
            ' it is created.
            Dim ActualMaxLayer As Integer = GetMaxLayer()

            newLayerC.Add(ActualMaxLayer)

            Dim TOCC As New List(Of VStudioClass.EnumClass.TypeOfCut)
            Dim ToolC As New List(Of String)
            ' A pen code of 0 means no `SP` came before the figure, so the default tool and
            ' `normalCut` are used.
            newCut = CutColl(i)
            If newCut <> 0 Then
                TOCC.Add(ConvertSPCodeInTypeOfCut(newCut))
                ToolC.Add(GetToolDefaultPerTipoTaglio(ConvertSPCodeInTypeOfCut(newCut)))
            Else
                ToolC.Add(GetDefautlToolCode)
                TOCC.Add(TypeOfCut.normalCut)
            End If

            Dim newPassEl As New PassElement(myGeometryHolder, newLayerC, TOCC, ToolC)

            MyPassP.PassElements.Add(newPassEl)
        Next

        ' `UnioneTracciatiAutomatica` runs only after all figures have been added, so it sees the
        ' whole import at once.
        UnioneTracciatiAutomatica()

        AggiornaStatusBar()

        MyPassP.Info = Path
        AggiornaInterfaccia()
        AggiornacboSelectCutType()

        DeselectAll()
        SetZindex()

        'Rimetto Il Cursore Freccia
        Mouse.OverrideCursor = Nothing
        DoEvents(Me.Dispatcher)

    End Sub

    ''' <summary>
    ''' Works like `MultiSelectBoundReal` over every aperture of the given passepartout, and gives
    ''' the same ±1e8 square when there are no apertures.
    ''' </summary>
    Function PassBoundReal(ByVal PassP As Passepartout) As Rect


        Dim eleftBound As Double = 100000000
        Dim etopBound As Double = 100000000
        Dim erightBound As Double = -100000000
        Dim ebottomBound As Double = -100000000

        Dim pMinEl As Point
        Dim pMaxEl As Point

        For Each myPassEl As PassElement In PassP.PassElements
            For Each myAp As Apertura In myPassEl.Apertures

                If myAp.GeoDraw.Geometry.Bounds.Left < eleftBound Then
                    eleftBound = myAp.GeoDraw.Geometry.Bounds.Left
                End If
                If myAp.GeoDraw.Geometry.Bounds.Right > erightBound Then
                    erightBound = myAp.GeoDraw.Geometry.Bounds.Right
                End If
                If myAp.GeoDraw.Geometry.Bounds.Top < etopBound Then
                    etopBound = myAp.GeoDraw.Geometry.Bounds.Top
                End If
                If myAp.GeoDraw.Geometry.Bounds.Bottom > ebottomBound Then
                    ebottomBound = myAp.GeoDraw.Geometry.Bounds.Bottom
                End If

            Next
        Next

        pMinEl = New Point(eleftBound, etopBound)
        pMaxEl = New Point(erightBound, ebottomBound)

        Dim RectRes As Rect = New Rect(pMinEl, pMaxEl)

        Return RectRes

    End Function

    Private Sub cmdElimina_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdElimina.Click


        ' The undo step is recorded before anything is removed, so it holds the elements that are
        ' being deleted.
        addStepToUndoRedoList(True)
        UNDO = False

        ' Each selected item is removed from both the canvas and the model, and both selection
        ' lists are then cleared so that neither keeps a removed item.
        For Each MyUi As UIElement In selectedElements
            CanvasPP.Children.Remove(MyUi)
        Next
        For Each myPassEl As PassElement In SelectedPassElements
            MyPassP.PassElements.Remove(myPassEl)
        Next

        SelectedPassElements.Clear()

        selectedElements.Clear()

        AutoSize(False)


        AggiornaInterfaccia()
        AggiornaStatusBar()

        UNDO = True


    End Sub

    Private Sub mnuItemDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemDelete.Click
        cmdElimina_Click(Me, Nothing)
    End Sub

    Private Sub mnuItemOpen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemOpen.Click


        Dim myPath As New OpenSave

        myPath.ShowDialog()

        ' An empty `FileToLoad` means the dialog was left without a file, and then nothing is
        ' changed.
        If myPath.FileToLoad <> "" Then

            ' Undo history belongs to the document that was open, so it is cleared, and the canvas
            ' and model are emptied before `carica` loads the new file.
            ListForUndoRedo.Clear()
            ActualUndoStep = -1000

            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()

            carica(myPath.FileToLoad)

            SetZindex()
            AggiornaInterfaccia()

            addTo10Recent(myPath.FileToLoad)

            ' `InStrRev` returns the 1-based position of the last backslash, which as a 0-based
            ' index starts just after it: for `C:\a\b.vds` it is 5, and the result is `b.vds`.
            dopNamePass.Content = myPath.FileToLoad.ToString.Substring(InStrRev(myPath.FileToLoad.ToString, "\"))

            ' After loading, every `Image` on the canvas is selected.
            For Each QQ As UIElement In CanvasPP.Children

                If TypeOf QQ Is Image Then
                    SelectUIElement(QQ, True, False)
                End If

            Next
            AggiornaStatusBar()
            AggiornaInterfaccia()


        End If

    End Sub

    ''' <summary>
    ''' Drops the middle points of straight horizontal or vertical runs. A point is kept when
    ''' `Direzione` differs on its two sides, or when it shares neither X nor Y with both the last
    ''' kept point and the next point, compared to four decimals. The final segment is always kept.
    ''' </summary>
    Private Function EliminaPuntiIntermediLineeOrtogonali(ByVal myPathFigure As PathFigure) As PathFigure

        ' Every segment is cast to LineSegment, so the figure must hold only line segments. An
        ' empty figure is returned as it is.
        If myPathFigure.Segments.Count <= 1 Then
            Return myPathFigure
        End If

        Dim newPF As New PathFigure

        newPF.StartPoint = myPathFigure.StartPoint

        ' `firstPoint` follows the last kept point rather than the previous original one, so a
        ' long run collapses to its two ends.
        Dim firstPoint As New LineSegment(newPF.StartPoint, True)

        Dim FP As LineSegment
        Dim SP As LineSegment


        Dim DeleteLine As Boolean = False

        For i As Integer = 0 To myPathFigure.Segments.Count - 2

            FP = CType(myPathFigure.Segments(i), LineSegment)
            SP = CType(myPathFigure.Segments(i + 1), LineSegment)

            ' Example: from (0,0) through (0,5) to (0,10), if `Direzione` gives the same value for
            ' both steps, then all X values are 0 and (0,5) is dropped.
            If Direzione(firstPoint.Point, FP.Point) <> Direzione(FP.Point, SP.Point) Then
                DeleteLine = True
            Else
                'Sono Paralleli
                If Format(firstPoint.Point.X, "0.0000") <> Format(FP.Point.X, "0.0000") Or Format(FP.Point.X, "0.0000") <> Format(SP.Point.X, "0.0000") Then
                    DeleteLine = True
                Else
                    DeleteLine = False
                End If
                ' The Y test runs only when the X values differ, so a point is dropped when the
                ' three points share X or share Y.
                If DeleteLine Then

                    If Format(firstPoint.Point.Y, "0.0000") <> Format(FP.Point.Y, "0.0000") Or Format(FP.Point.Y, "0.0000") <> Format(SP.Point.Y, "0.0000") Then
                        DeleteLine = True
                    Else
                        DeleteLine = False
                    End If

                End If
            End If

            If DeleteLine Then
                newPF.Segments.Add(FP)
                firstPoint = FP
            End If

            DeleteLine = False

        Next

        ' The loop stops one segment early because it looks ahead to `i + 1`, so the last endpoint
        ' is added here.
        newPF.Segments.Add(myPathFigure.Segments(myPathFigure.Segments.Count - 1))

        Return newPF

    End Function

    Private Sub cmdImportM3_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdImportM3.Click
        MenuItem1_Click(Me, Nothing)
    End Sub

    Private Sub cmdRuota_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdRuota.Click
        RuotaPass()
    End Sub

    ''' <summary>
    ''' Rotates every element by -90 degrees about the passepartout and then swaps its width and
    ''' height. The canvas and selections are cleared first, and the undo step is recorded before
    ''' any change.
    ''' </summary>
    Private Sub RuotaPass()

        addStepToUndoRedoList(True)
        UNDO = False

        DeselectAll()

        SelectedPassElements.Clear()
        selectedElements.Clear()

        CanvasPP.Children.Clear()

        Dim Temp As Double

        For Each MyPassEl As PassElement In MyPassP.PassElements
            ' `CutIndex` is saved before `RotatePassepartout` and written back after it, so it is
            ' the same after rotation.
            Dim OldIndexCut As Integer = MyPassEl.CutIndex
            If OldIndexCut = -100 Then
                Dim debugMarker As String = CStr(100)
            End If
            MyPassEl.RotatePassepartout(-90, MyPassP)
            MyPassEl.CutIndex = OldIndexCut
        Next

        ' A quarter turn swaps the material width and height, and the labels and canvas size are
        ' then updated to the new values.
        Temp = MyPassP.Width
        MyPassP.Width = MyPassP.Height
        MyPassP.Height = Temp

        lblMatWValue.Content = MyPassP.Width
        lblMatHValue.Content = MyPassP.Height

        CalcolaCanvasSize()

        AggiornaInterfaccia()

        AggiornaStatusBar()

        UNDO = True


    End Sub

    Private Sub cmdOpenFile_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOpenFile.Click
        mnuItemOpen_Click(Me, Nothing)
    End Sub

    Private Sub cmdLaunchM3_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdLaunchM3.Click
        ' Nothing is launched when no path is set; a failed start is reported in a message box
        ' instead of being thrown.
        If EBSetting.M3Path <> "" Then
            Try
                System.Diagnostics.Process.Start(EBSetting.M3Path & "\EVPDD.exe")
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    Private Sub chkPrecisionSelection_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkPrecisionSelection.Click

        ' `IsChecked` is a nullable Boolean; VB treats `Nothing` as False here, so the
        ' indeterminate state enables the multiple-selection group.
        If chkPrecisionSelection.IsChecked Then
            grpMultipeSelection.IsEnabled = False
        Else
            grpMultipeSelection.IsEnabled = True
        End If

    End Sub

End Class
