' Draws and clears temporary marker rectangles on the CanvasPP canvas, repeats a crop-mark reading
' cycle, and builds offset outlines of selected elements. Marker frames and highlight areas are
' told apart only by their Tag, so each draw routine has a matching remove routine that searches
' the canvas children for that tag. The repeat command chains other handlers in a fixed order:
' reload, start the webcam, wait for the webcam process, optionally move the machine to the last
' saved crop-mark position, then run the found-mark handler. The outline command records an undo
' step and then calls Concentrica, which converts each chosen element's polygons to ClipperLib
' integer paths, offsets them and replaces the original elements with new ones.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.File
Imports System.IO.Ports
Imports System.Windows.Forms
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL.LavorazioneLetturaSpeciali
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Printing
Imports System.Windows.Documents
Imports VStudioWDLL
Imports System.Windows

Imports System.Windows.Media
Imports System.Windows.Shapes

Imports System.Windows.Controls
Imports ClipperLib
Imports VStudioWDLL.Connection
Imports Microsoft.Win32
Imports ImageCut.Driver
Imports VStudioClass
Imports VStudioWDLL.LavorazioneLettura
Imports VStudioWDLL.LavorazioneRibbonControl
Imports ImageCut.VariabiliGlobali

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Draws a red square frame around a crop mark. The real side length is converted with XVideo
    ''' and YVideoTop for the size, and the corner with XVideo and YVideo for the position.
    ''' </summary>
    Private Sub DisegnaRettanglo(OX As Double, OY As Double)
        Dim RC As New Rectangle

        ' OX, OY are the crop mark's corner less its 1 mm margin, so the frame is the mark plus
        ' 1 mm on each side.
        Dim Lato As Double = dimCrocino + ConvertUM("mm", 2)
        RC.Width = XVideo(Lato, CanvasPP, MyPassP.Width)
        RC.Height = YVideoTop(Lato, CanvasPP, MyPassP.Height)
        ' RimuoviRettangoli finds the frames by this tag.
        RC.Tag = "REMOVE-1"
        RC.Stroke = New SolidColorBrush(Colors.Red)
        RC.StrokeThickness = 2
        CanvasPP.Children.Add(RC)
        Canvas.SetLeft(RC, XVideo(OX, CanvasPP, MyPassP.Width))
        ' YVideo gives the screen position of OY. Subtracting the height makes that point the
        ' rectangle's bottom edge, so on screen the frame extends upward from OY.
        Canvas.SetTop(RC, YVideo(OY, CanvasPP, MyPassP.Height) - RC.Height)
    End Sub
    ''' <summary>
    ''' Matches are gathered first and removed in a second loop, because removing children while
    ''' enumerating CanvasPP.Children would change the collection under the For Each.
    ''' </summary>
    Private Sub RimuoviRettangoli()
        Dim LI As New List(Of Rectangle)
        For Each Rec In CanvasPP.Children
            If TypeOf (Rec) Is Rectangle Then
                If Rec.tag = "REMOVE-1" Then
                    LI.Add(Rec)
                End If
            End If
        Next
        For Each Li1 In LI
            CanvasPP.Children.Remove(Li1)
        Next
    End Sub
    ''' <summary>
    ''' Overlays a translucent green rectangle on the combined bounds of the reading's elements. It
    ''' is tagged REMOVE-2 so RimuoviArea can find it.
    ''' </summary>
    Private Sub EvidenziaArea(Lett As Lettura)
        Dim RC As New Rectangle

        ' The rectangle bounds every contributing element. With none, nothing is highlighted.
        Dim Rect As Rect = MultiSelectBottomBoundRealFromList(Lett.PassList)
        If Rect.IsEmpty Then Exit Sub
        RC.Width = XVideo(Rect.Width, CanvasPP, MyPassP.Width)
        RC.Height = YVideoTop(Rect.Height, CanvasPP, MyPassP.Height)
        RC.Tag = "REMOVE-2"
        RC.Fill = New SolidColorBrush(Colors.LightGreen)
        RC.Stroke = New SolidColorBrush(Colors.LightGreen)
        RC.StrokeThickness = 2
        RC.Opacity = 0.3
        CanvasPP.Children.Add(RC)
        Canvas.SetLeft(RC, XVideo(Rect.Left, CanvasPP, MyPassP.Width))
        Canvas.SetTop(RC, YVideo(Rect.Top, CanvasPP, MyPassP.Height) - RC.Height)

    End Sub
    ''' <summary>
    ''' Uses the same two-pass removal as RimuoviRettangoli, but for the REMOVE-2 highlight.
    ''' </summary>
    Private Sub RimuoviArea()
        Dim LI As New List(Of Rectangle)
        For Each Rec In CanvasPP.Children
            If TypeOf (Rec) Is Rectangle Then
                If Rec.tag = "REMOVE-2" Then
                    LI.Add(Rec)
                End If
            End If
        Next
        For Each Li1 In LI
            CanvasPP.Children.Remove(Li1)
        Next
    End Sub
    ''' <summary>
    ''' Returns the union of the geometry bounds of the listed elements, skipping those whose
    ''' template has LargeVG set. Each element contributes its first aperture, except a TESTO
    ''' template with more than one aperture, which contributes its second.
    ''' </summary>
    Private Function MultiSelectBottomBoundRealFromList(ByVal lista As List(Of PassElement)) As Rect
        ' The ±100000000 sentinels make the first contributing bound win every comparison.
        ' Example: bounds (0,0)-(10,5) and (8,2)-(20,9) give l=0, t=0, r=20, b=9.
        Dim l As Double = 100000000
        Dim t As Double = 100000000
        Dim r As Double = -100000000
        Dim b As Double = -100000000

        For Each PE As PassElement In lista
            If PE.ObjTemplate.LargeVG = False Then
                Dim ap As Apertura = PE.Apertures(0)
                If PE.TemplateCode.ToUpper = "TESTO" Then
                    If PE.Apertures.Count > 1 Then ap = PE.Apertures(1)
                End If
                If ap.GeoDraw.Geometry.Bounds.Left < l Then l = ap.GeoDraw.Geometry.Bounds.Left
                If ap.GeoDraw.Geometry.Bounds.Right > r Then r = ap.GeoDraw.Geometry.Bounds.Right
                If ap.GeoDraw.Geometry.Bounds.Top < t Then t = ap.GeoDraw.Geometry.Bounds.Top
                If ap.GeoDraw.Geometry.Bounds.Bottom > b Then b = ap.GeoDraw.Geometry.Bounds.Bottom
            End If
        Next

        ' If nothing contributed, l is still 100000000 and r is -100000000, so l > r signals an
        ' empty result. An empty list takes the same path.
        If l > r Then Return Rect.Empty
        Dim p1 As New Point(l, t)
        Dim p2 As New Point(r, b)
        Return New Rect(p1, p2)
    End Function

    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button2.Click
        If SelectedPassElements.Count = 0 Then Exit Sub
        ' Acts only on the first aperture of the first selected element, then RedrawPass refreshes
        ' the canvas.
        SelectedPassElements(0).Apertures(0).BrakePerforating(3, 2)
        RedrawPass()

    End Sub
    Private Sub mnuItemSVGDIMA_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSVGDIMA.Click
        OpenSVG_DIMA(False)
    End Sub
    ''' <summary>
    ''' The cycle runs only when neither a reading nor a QR reading is in progress.
    ''' </summary>
    Private Sub cmdRepeat_Click(sender As Object, e As RoutedEventArgs) Handles cmdRepeat.Click
        If letturaInCorso = False And LetturaQRinCorso = False Then
            StopTempoPompaOFF()
            If ImageCut.VariabiliGlobali.letturaInCorso = False Then
                ' cmdReload_Click can set CancelImport. The flag is reset here so the next run
                ' starts clean, and this cycle stops.
                cmdReload_Click(Me, Nothing)
                If CancelImport = True Then
                    CancelImport = False
                    Exit Sub
                End If
                DoEvents(Me.Dispatcher)
                cmdStartWebCam_Click(cmdRepeat, Nothing)
                DoEvents(Me.Dispatcher)
                ' With optBorderOnly checked, the cycle ends right after the webcam start through
                ' the Else branch.
                If optBorderOnly.IsChecked.GetValueOrDefault() = False Then
                    ' A RisultatoConnessione of zero aborts the reading before any wait for the
                    ' webcam process.
                    If RisultatoConnessione = 0 Then
                        AbortLettura(True)
                        Exit Sub
                    End If

                    Dim Process = "WEBCAM"
                    ' This waits up to 8 seconds, polling every 0.4 s as cmdStartWebCam_Click
                    ' waits for the camera, until a process whose name contains WEBCAM exists.
                    ' Without one the reading is aborted.
                    Dim WaitTimerStart As Double = DateAndTime.Timer
                    Do While DateAndTime.Timer - WaitTimerStart < 8
                        Dim ProcessList() = System.Diagnostics.Process.GetProcesses()
                        For Each p In ProcessList
                            If p.ProcessName.ToString.ToUpper.Contains(Process) Then
                                GoTo TROVATO
                            End If
                        Next
                        Delay(0.4)
                    Loop
                    AbortLettura(True)
                    Exit Sub
TROVATO:
                    ' After the process appears, a further 2.8 s pass before the machine is used.
                    Delay(2.8)
                    ' The machine is moved only when RisultatoConnessione is 1. Other nonzero
                    ' values go straight to the delay and cmdFound_Click.
                    If RisultatoConnessione = 1 Then
                        Try
                            ' The file holds X;Y as text, and both values pass through Millimetri
                            ' before positioning. Val turns unreadable text into 0, while a
                            ' missing semicolon makes index 1 throw, which the generic Catch
                            ' reports in a message box.
                            Dim X As Double = Val(Split(File.ReadAllText(PathSettings & "\lastCropMarkPosition.dat"), ";")(0))
                            Dim Y As Double = Val(Split(File.ReadAllText(PathSettings & "\lastCropMarkPosition.dat"), ";")(1))
                            GoToPosition(New Point(Millimetri(X), Millimetri(Y)), -10000)
                            WaitEndOfPositioning()
                        Catch ex As VStudioWDLL.CNCException
                            Dim ff As New frmEmergenza
                            ff.Mess = ex.Description
                            ff.ShowDialog()
                            AppendAllText(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString + " " + Now.ToLongTimeString + " - " + ex.Description.ToString + " | " + ex.Message.ToString + vbCrLf)
                            Exit Sub
                        Catch ex As Exception
                            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                            Exit Sub
                        End Try
                    End If
                    ' The configured SecondiRitardo delay runs before cmdFound_Click processes the
                    ' mark.
                    Delay(VariabiliGlobali.SecondiRitardo)
                    DoEvents(Me.Dispatcher)
                    cmdFound_Click(Me, Nothing)
                    DoEvents(Me.Dispatcher)

                Else

                    Exit Sub


                End If

            End If
        End If
    End Sub


    Private Sub mnuItemCropmarkSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemCropmarkSettings.Click
        Dim frm As New frmCropMarkSettings
        frm.ShowDialog()


    End Sub


    ''' <summary>
    ''' Check if a closed PathFigure is closed or not by comparing first and last elements
    ''' </summary>
    ''' <param name="f">as PathFigure</param>
    ''' <returns>True if the figure is open</returns>
    Public Function FiguraNonChiusa(f As PathFigure) As Boolean
        ' A clone is added so that f itself is not placed into g's figure collection.
        Dim g As New PathGeometry
        g.Figures.Add(f.Clone)
        ' A figure with zero width or height, such as a horizontal or vertical line, counts as
        ' open whatever its endpoints.
        If g.Bounds.Width = 0 Or g.Bounds.Height = 0 Then Return True
        ' Closure is an exact point comparison against the last segment's end point. The cast
        ' throws if that segment is not a LineSegment.
        If f.StartPoint = CType(f.Segments(f.Segments.Count - 1), LineSegment).Point Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Replaces each qualifying selected element with a new element whose outline is offset by
    ''' Reveal. Positive values grow the shape and negative values shrink it.
    ''' </summary>
    Private Sub Concentrica(Reveal As Double)
        Dim Expand As Double = Reveal


        Dim NonClosedPath As New List(Of PassElement)

        For Each PE In SelectedPassElements
            ' VB evaluates And before Or, without short-circuit. An element qualifies if it is
            ' closed and Reveal is not negative, or if both its width and height exceed
            ' 2·|Reveal|. Example: with Reveal -3, a 10 × 4 element passes on width (10 > 6) but
            ' fails on height, and Reveal is negative, so it is left unchanged.
            If FiguraNonChiusa(CType(PE.Apertures(0).GeoDraw.Geometry, PathGeometry).Figures(0)) = False And Reveal >= 0 Or PE.TopBoundsreal.Width > (2 * Math.Abs(Reveal)) And PE.TopBoundsreal.Height > (2 * Math.Abs(Reveal)) Then
                NonClosedPath.Add(PE)
                ' Only the first canvas Image that shows this element is removed.
                For Each Elemento As UIElement In CanvasPP.Children
                    If TypeOf (Elemento) Is Image Then
                        If UiElementContainsPassElement(PE, DrGr(Elemento)) Then
                            CanvasPP.Children.Remove(Elemento)
                            Exit For
                        End If
                    End If
                Next
            End If

        Next
        DeselectAll()
        For Each PE As PassElement In NonClosedPath
            Dim Expanded As New List(Of List(Of IntPoint))
            PE.UpdateTemplateGeometry()
            PE.UpdatePositionAndBounds()
            Dim closed As EndType
            'Copy PassElement in a Clipper Style List
            Dim PGeo As PathGeometry = CType(PE.Apertures(PE.Apertures.Count - 1).GeoDraw.Geometry, PathGeometry)
            Dim ClipperFigure As New List(Of IntPoint)
            closed = EndType.etOpenRound
            For i = 0 To PGeo.Figures.Count - 1
                ClipperFigure.Add(New IntPoint(PGeo.Figures(i).StartPoint.X * 10000, PGeo.Figures(i).StartPoint.Y * 10000))
                For Each P As LineSegment In PGeo.Figures(i).Segments
                    ClipperFigure.Add(New IntPoint(P.Point.X * 10000, P.Point.Y * 10000))
                Next
                Expanded.Add(ClipperFigure)
                ' A fresh list is needed because Expanded holds a reference to the list just
                ' added. The Clear that follows acts on the new, empty list.
                ClipperFigure = New List(Of IntPoint)
                ClipperFigure.Clear()
                ' If any figure's end lies within 0.1 mm of its start, the whole set is offset as
                ' closed polygons. Otherwise the paths are offset as open with round ends.
                If Distanza(PGeo.Figures(i).StartPoint, CType(PGeo.Figures(i).Segments(PGeo.Figures(i).Segments.Count - 1), LineSegment).Point) < ConvertUM("mm", 0.1) Then closed = EndType.etClosedPolygon
            Next
            If closed = EndType.etOpenRound Then
                Dim cpr As New Clipper(0)
                cpr.Execute(ClipType.ctUnion, ClipperLib.Clipper.SimplifyPolygons(Expanded, PolyFillType.pftEvenOdd), PolyFillType.pftNonZero, PolyFillType.pftNonZero)
            Else
                ' For closed shapes the figures are merged by a non-zero union, and the result
                ' replaces Expanded.
                Dim cpr As New Clipper(0)
                cpr.AddPaths(Expanded, PolyType.ptSubject, True)
                Expanded.Clear()
                cpr.Execute(ClipType.ctUnion, Expanded, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
            End If

            'Ora ho la lista con i punti della forma in clipper, devo riunirli dentro un path
            Dim Solu As New List(Of List(Of IntPoint))
            ' The delta uses the same 10000 scale, so a Reveal of 2 moves edges by 20000 integer
            ' units, which is 2 drawing units. Offsetting open paths yields a closed band around
            ' each path.
            Dim co As New ClipperOffset(100.0, 300.0 / VSettings.ConvertFactor)
            co.AddPaths(Expanded, JoinType.jtMiter, closed)
            co.Execute(Solu, Expand * 10000)

            Dim cropmark As New List(Of Point)
            Dim matchedPathGeometryCrop As New List(Of PathGeometry)
            Dim passo As New List(Of Short)
            passo.Add(1)

            Dim stampaCrop As New List(Of VStudioClass.EnumClass.TypeOfCut)
            stampaCrop.Add(PE.Apertures(0).CutType)

            Dim reutensile As New List(Of String)
            reutensile.Add(PE.Apertures(0).UtensileCode)

            Dim cpg As PathGeometry
            cpg = New PathGeometry
            ' Each offset path is scaled back and closed with a final segment to its first point.
            ' All paths go into one PathGeometry, so a shape that splits still yields one element
            ' with several figures.
            For f = 0 To Solu.Count - 1
                cropmark.Clear()
                For Each p In Solu(f)
                    cropmark.Add(New Point(p.X / 10000, p.Y / 10000))
                Next
                Dim cpf As New PathFigure
                cpf.StartPoint = cropmark(0)
                For i = 1 To cropmark.Count - 1
                    cpf.Segments.Add(New LineSegment(cropmark(i), True))
                Next
                cpf.Segments.Add(New LineSegment(cropmark(0), True))

                cpg.Figures.Add(cpf)
            Next
            matchedPathGeometryCrop.Clear()
            matchedPathGeometryCrop.Add(cpg)

            ' The new element takes step 1 and the cut type and tool code of the original's first
            ' aperture.
            Dim T0 As New _0_WPFLibrary.V000(matchedPathGeometryCrop)
            Dim PE0 As New PassElement(T0, passo, stampaCrop, reutensile, True, Nothing)

            PE0.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            MyPassP.PassElements.Add(PE0)
        Next
        ' The originals are removed only after every replacement has been added and drawn.
        For Each pe1 In NonClosedPath
            MyPassP.PassElements.Remove(pe1)
        Next
        AggiornaInterfaccia()
    End Sub


    ''' <summary>
    ''' frmUIResize returns the offset in scale, and -1 skips the change. The undo step is recorded
    ''' before Concentrica runs, so it exists even when the offset throws and only a message is
    ''' shown.
    ''' </summary>
    Private Sub cmdOutline_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdOutline.Click
        Dim frmR As New frmUIResize
        frmR.ShowDialog()
        If frmR.scale <> -1 Then
            addStepToUndoRedoList(True)
            Try
                Concentrica(frmR.scale)
            Catch ex As Exception
                System.Windows.MessageBox.Show(ex.Message)
            End Try

        End If
    End Sub


End Class
