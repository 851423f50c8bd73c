' Part of the main window that turns plotter-style text files into cut elements, simplifies their
' outlines, computes bounding boxes, deletes the current selection, jogs a connected CNC machine
' and starts an external program. CaricaClipArt and calcolaBoundsPlt read the same PU/PD/SP
' command lines into PathFigures, and both pass each figure through
' EliminaPuntiIntermediLineeOrtogonali. CaricaClipArt then wraps each figure in its own
' PassElement, adds it to the Passepartout held in MyPassP and draws it on CanvasPP.
' calcolaBoundsPlt only returns the combined bounds. The jog buttons work in pairs: pressing a
' button sends a rapid G0 move toward an axis limit, and releasing it sends a single control
' character through CallTxCnc.
Imports System.IO
Imports VStudioClass
Imports VStudioWDLL
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Documents
Imports System.Windows.Media.Effects
Imports System.Windows.Input
Imports System.Windows.Ink
Imports Microsoft.Win32
Imports System.Printing
Imports System.Windows.Xps
Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Returns the smallest Rect that encloses the geometry bounds of every Apertura, either in all
    ''' PassElements of the Passepartout or only in SelectedPassElements. The two branches differ
    ''' only in which list they walk.
    ''' </summary>
    Private Function MultiSelectBoundReal(Optional ByVal AllChildren As Boolean = False) As Rect
        ' The mins start at 100000000 and the maxes at -100000000, so the first aperture seen
        ' replaces all four values.
        Dim minL As Double = 100000000
        Dim minT As Double = 100000000

        Dim maxR As Double = -100000000
        Dim maxB As Double = -100000000

        If AllChildren Then
            For Each p As PassElement In DirectCast(MyPassP, Passepartout).PassElements
                For Each ape As Apertura In p.Apertures
                    If ape.GeoDraw.Geometry.Bounds.Left < minL Then minL = ape.GeoDraw.Geometry.Bounds.Left
                    If ape.GeoDraw.Geometry.Bounds.Right > maxR Then maxR = ape.GeoDraw.Geometry.Bounds.Right
                    If ape.GeoDraw.Geometry.Bounds.Top < minT Then minT = ape.GeoDraw.Geometry.Bounds.Top
                    If ape.GeoDraw.Geometry.Bounds.Bottom > maxB Then maxB = ape.GeoDraw.Geometry.Bounds.Bottom
                Next

            Next
            ' If no aperture was visited, the sentinels are left as they are, and Rect(Point,
            ' Point) orders the corners, giving a rect from -100000000 to 100000000 on both axes.
            Dim pstart As Point = New Point(minL, minT)
            Dim pEnd As Point = New Point(maxR, maxB)
            Return New Rect(pstart, pEnd)
        Else
            For Each p As PassElement In SelectedPassElements
                For Each ape As Apertura In p.Apertures
                    If ape.GeoDraw.Geometry.Bounds.Left < minL Then minL = ape.GeoDraw.Geometry.Bounds.Left
                    If ape.GeoDraw.Geometry.Bounds.Right > maxR Then maxR = ape.GeoDraw.Geometry.Bounds.Right
                    If ape.GeoDraw.Geometry.Bounds.Top < minT Then minT = ape.GeoDraw.Geometry.Bounds.Top
                    If ape.GeoDraw.Geometry.Bounds.Bottom > maxB Then maxB = ape.GeoDraw.Geometry.Bounds.Bottom
                Next

            Next

            Dim pstart As Point = New Point(minL, minT)
            Dim pEnd As Point = New Point(maxR, maxB)
            Return New Rect(pstart, pEnd)
        End If
    End Function

#Region "ImportFromIco"


    Private Sub mnuItemabout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemabout.Click
        ' GetVersionInfo raises FileNotFoundException when ImageCut.exe is missing from the
        ' application folder.
        MsgBox("Image Cut V." + FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\ImageCut.exe").FileVersion)
    End Sub


#End Region

    Private Sub mnuItemIndex_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemIndex.Click
        OpenHelp(1)
    End Sub

    Private Sub mnuItemMaximizeR_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemMaximizeR.Click
        MaximizeRight()
    End Sub

    Private Sub mnuItemMaximizeL_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemMaximizeL.Click
        MaximizeLeft()
    End Sub

#Region "trace"

    ''' <summary>
    ''' Reads the file line by line. PU starts a new figure at the given point, PD adds line
    ''' segments, and SP sets the code used for the figures that follow. Each finished figure is
    ''' simplified, and zero-length strokes are dropped. Every figure that survives becomes one
    ''' PassElement on its own layer, is drawn on CanvasPP and is briefly selected.
    ''' </summary>
    Private Sub CaricaClipArt(Path As String, Optional ByVal ox As Double = 0, Optional oy As Double = 0)
        'inizializzazioni
        Dim linea As String
        Dim première As Boolean
        Dim x, y, X1, y1, oldx, oldy, minX, minY As Single
        Dim pos As Int32
        ' The channel from FreeFile is released in the Finally block, so a parse error does not
        ' leave the file open.
        Dim Channel As Integer = FreeFile()
        Dim GeoPLT As New PathSegmentCollection
        Dim GeoFigureG As New PathFigure
        Dim GeoG As New PathFigureCollection

        Dim SPCode As Integer
        Dim spcodelist As New List(Of Integer)

        DeselectAll()

        FileOpen(Channel, Path, OpenMode.Input)

        'leggo tutto il file riga per riga fino ad incontrare il primo SP altrimenti salgo lo stack faccio una nuova PathFigure e riparto da li fino ad arrivare a fine file
        '"SP00" "SP0" "SP29" etc sono i codici per gli fseti

        Try
        While Not EOF(Channel)
            linea = LineInput(Channel).Trim

            ' A figure is stored when a line other than PD follows pen-down movement; the last
            ' figure of the file is stored after the loop.
            If Not linea.StartsWith("PD") And première = True Then
                GeoFigureG.Segments = GeoPLT
                GeoFigureG = EliminaPuntiIntermediLineeOrtogonali(GeoFigureG)
                ' A figure with one segment that ends where it starts, compared to three decimals,
                ' is a dot with no length and is discarded together with its SP code.
                If Not (GeoFigureG.Segments.Count = 1 AndAlso Format(GeoFigureG.StartPoint.X, "0.000") = Format(DirectCast(GeoFigureG.Segments(0), LineSegment).Point.X, "0.000") AndAlso Format(GeoFigureG.StartPoint.Y, "0.000") = Format(DirectCast(GeoFigureG.Segments(0), LineSegment).Point.Y, "0.000")) Then
                    GeoG.Add(GeoFigureG)
                    spcodelist.Add(SPCode)
                End If

                première = False
            End If

            ' "SP0" leaves the previous code in force, while "SP00" parses to 0 and selects the
            ' default tool below. The code is read after the flush above, so a figure closed by
            ' an SP line keeps the code it was drawn with.
            If linea.StartsWith("SP") Then
                If Val(Mid(linea, 3).Replace(";", "")) = 0 Then

                Else
                    ' This relies on implicit string-to-integer conversion, so "SP29;" stores 29.
                    SPCode = Mid(linea, 3).Replace(";", "")
                End If
            End If


            If linea.StartsWith("PU") Then
                pos = InStr(linea, " ")
                ' For "PU100 200;" pos is 6, so x reads "100 " and y reads the three characters
                ' "200", dropping the trailing ';'. A bare PU with no space keeps the last
                ' coordinates, so the pen stays put.
                If pos > 0 Then
                    x = Val(Mid(linea, 3, pos - 2))
                    y = Val(Mid(linea, pos + 1, linea.Length - pos - 1))
                End If
                ' Plotter units are scaled by 25.4 / (1000 + RatioPLTUI) and offset before being
                ' passed to ConvertUM. With RatioPLTUI 0, x = 1000 and ox = 0, the value passed is
                ' 25.4.
                X1 = ConvertUM("mm", (x * 25.4) / (1000 + VStudioWDLL.LavorazioneShared.VSettings.RatioPLTUI) + ox)
                y1 = ConvertUM("mm", (y * 25.4) / (1000 + VStudioWDLL.LavorazioneShared.VSettings.RatioPLTUI) + oy)
                oldx = X1
                oldy = y1
                ' Every PU throws away the pending segment collection and starts an open figure at
                ' the pen position. Any figure with drawn segments was already stored by the flush
                ' above.
                GeoFigureG = New PathFigure
                GeoFigureG.IsClosed = False
                GeoPLT = New PathSegmentCollection
                GeoPLT.Clear()

                GeoFigureG.StartPoint = New Point(oldx, oldy)
                minX = X1
                minY = y1

            End If

            If linea.StartsWith("PD") Then
                pos = InStr(linea, " ")
                ' PD lines are parsed exactly like PU lines, expecting the command, the x value, a
                ' space, then the y value with one trailing character.
                x = Val(Mid(linea, 3, pos - 2))
                y = Val(Mid(linea, pos + 1, linea.Length - pos - 1))
                X1 = ConvertUM("mm", (x * 25.4) / (1000 + VStudioWDLL.LavorazioneShared.VSettings.RatioPLTUI) + ox)
                y1 = ConvertUM("mm", (y * 25.4) / (1000 + VStudioWDLL.LavorazioneShared.VSettings.RatioPLTUI) + oy)
                ' A PD to the point the pen is already on adds nothing and does not mark the
                ' figure as drawn.
                If (X1 <> oldx) Or (y1 <> oldy) Then
                    première = True
                    Dim mylineSegment As New LineSegment
                    mylineSegment.Point = New Point(X1, y1)
                    minX = Math.Min(minX, X1)
                    minY = Math.Min(minY, y1)
                    GeoPLT.Add(mylineSegment)

                    oldx = X1
                    oldy = y1
                End If


            End If
        End While
        Finally
            FileClose(Channel)
        End Try

        ' This stores the last figure, because no further non-PD line follows it to trigger the
        ' flush inside the loop.
        If première = True Then
            GeoFigureG.Segments = GeoPLT
            GeoFigureG = EliminaPuntiIntermediLineeOrtogonali(GeoFigureG)
            If Not (GeoFigureG.Segments.Count = 1 AndAlso Format(GeoFigureG.StartPoint.X, "0.000") = Format(DirectCast(GeoFigureG.Segments(0), LineSegment).Point.X, "0.000") AndAlso Format(GeoFigureG.StartPoint.Y, "0.000") = Format(DirectCast(GeoFigureG.Segments(0), LineSegment).Point.Y, "0.000")) Then
                GeoG.Add(GeoFigureG)
                spcodelist.Add(SPCode)
            End If
        End If

        ''adesso cerco di impilare i tutte le geometrie che ho in un grosso multisegment path

        For i As Integer = 0 To GeoG.Count - 1
            ' Each figure gets its own PathGeometry and V000 drawing, so one imported file yields
            ' as many PassElements as it has surviving figures.
            Dim MyGeometry As New PathGeometry
            MyGeometry.Figures.Add(GeoG(i))

            Dim MyPathList As New List(Of System.Windows.Media.PathGeometry)
            MyPathList.Add(MyGeometry)


            Dim MyDrawing As New _0_WPFLibrary.V000(MyPathList)

            ' The single layer of the new element is whatever GetMaxLayer returns when that
            ' element is created.
            Dim maxLayer As Integer = GetMaxLayer()
            Dim layerlist As New List(Of Int16)
            layerlist.Add(maxLayer)
            Dim LayerData As New List(Of VStudioClass.EnumClass.TypeOfCut)
            Dim ToolCode As New List(Of String)

            ' spcodelist is filled at the same moments as GeoG, so index i gives the SP code in
            ' force when figure i was stored.
            SPCode = spcodelist(i)
            ' A code of 0, meaning no nonzero SP line had been read yet, falls back to the INCIDI
            ' cut type and GetDefautlToolCode. Any other code picks both the cut type and its
            ' default tool through ConvertSPCodeInTypeOfCut.
            If SPCode <> 0 Then

                LayerData.Add(ConvertSPCodeInTypeOfCut(SPCode))
                ToolCode.Add(GetToolDefaultPerTipoTaglio(ConvertSPCodeInTypeOfCut(SPCode)))
            Else

                ToolCode.Add(GetDefautlToolCode)
                LayerData.Add(EnumClass.TypeOfCut.INCIDI)
            End If

            Dim MyPp As New PassElement(MyDrawing, layerlist, LayerData, ToolCode, True, Nothing)
            ' The element is drawn using the material width and height currently shown in
            ' lblMatWValue and lblMatHValue.
            MyPp.Draw(CanvasPP, lblMatWValue.Content, lblMatHValue.Content, True)

            DirectCast(MyPassP, Passepartout).PassElements.Add(MyPp)

            ' The newest child of CanvasPP is selected. The selection made before the loop and the
            ' DeselectAll after it bracket this step.
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False, False)

        Next

        ' After all figures are added, the file path is stored in the Passepartout Info, and the
        ' status bar, interface, cut-type combo and z-order are refreshed.
        DirectCast(MyPassP, Passepartout).Info = Path
        Dima = False
        AggiornaStatusBar()
        AggiornaInterfaccia()
        AggiornacboSelectCutType()
        DeselectAll()
        SetZindex()
    End Sub

#End Region

    ''' <summary>
    ''' Parses the file the same way as CaricaClipArt but builds no elements and returns the bounds
    ''' of all its figures together. It still calls DeselectAll as a side effect.
    ''' </summary>
    Private Function calcolaBoundsPlt(Path As String, Optional ByVal ox As Double = 0, Optional oy As Double = 0) As Rect
        'inizializzazioni
        Dim linea As String
        Dim première As Boolean
        Dim x, y, X1, y1, oldx, oldy, minX, minY As Single
        Dim pos As Int32
        Dim Channel As Integer = FreeFile()
        Dim GeoPLT As New PathSegmentCollection
        Dim GeoFigureG As New PathFigure
        Dim GeoG As New PathFigureCollection

        Dim SPCode As Integer
        Dim spcodelist As New List(Of Integer)

        DeselectAll()
        ' A missing file skips the parsing and falls through to Return Nothing.
        If File.Exists(Path) Then
            FileOpen(Channel, Path, OpenMode.Input)

            'leggo tutto il file riga per riga fino ad incontrare il primo SP altrimenti salgo lo stack faccio una nuova PathFigure e riparto da li fino ad arrivare a fine file
            '"SP00" "SP0" "SP29" etc sono i codici per gli fseti
            Try
            While Not EOF(Channel)
                linea = LineInput(Channel).Trim

                ' Unlike CaricaClipArt, the SP code is read before the flush, so a figure closed
                ' by an SP line is listed with the new code. Here spcodelist is not used for the
                ' result.
                If linea.StartsWith("SP") Then
                    If Val(Mid(linea, 3).Replace(";", "")) = 0 Then

                    Else
                        SPCode = Mid(linea, 3).Replace(";", "")
                    End If
                End If


                If Not linea.StartsWith("PD") And première = True Then
                    GeoFigureG.Segments = GeoPLT
                    GeoFigureG = EliminaPuntiIntermediLineeOrtogonali(GeoFigureG)
                    ' Dot-sized figures are not filtered here, so they still count toward the
                    ' bounds.
                    GeoG.Add(GeoFigureG)
                    spcodelist.Add(SPCode)
                    première = False
                End If


                If linea.StartsWith("PU") Then
                    pos = InStr(linea, " ")
                    If pos > 0 Then
                        x = Val(Mid(linea, 3, pos - 2))
                        y = Val(Mid(linea, pos + 1, linea.Length - pos - 1))
                    End If
                    X1 = ConvertUM("mm", (x * 25.4) / (1000 + VStudioWDLL.LavorazioneShared.VSettings.RatioPLTUI) + ox)
                    y1 = ConvertUM("mm", (y * 25.4) / (1000 + VStudioWDLL.LavorazioneShared.VSettings.RatioPLTUI) + oy)
                    oldx = X1
                    oldy = y1
                    GeoFigureG = New PathFigure
                    GeoFigureG.IsClosed = False
                    GeoPLT = New PathSegmentCollection
                    GeoPLT.Clear()

                    GeoFigureG.StartPoint = New Point(oldx, oldy)
                    minX = X1
                    minY = y1

                End If

                If linea.StartsWith("PD") Then
                    pos = InStr(linea, " ")
                    x = Val(Mid(linea, 3, pos - 2))
                    y = Val(Mid(linea, pos + 1, linea.Length - pos - 1))
                    X1 = ConvertUM("mm", (x * 25.4) / (1000 + VStudioWDLL.LavorazioneShared.VSettings.RatioPLTUI) + ox)
                    y1 = ConvertUM("mm", (y * 25.4) / (1000 + VStudioWDLL.LavorazioneShared.VSettings.RatioPLTUI) + oy)
                    If (X1 <> oldx) Or (y1 <> oldy) Then
                        première = True
                        Dim mylineSegment As New LineSegment
                        mylineSegment.Point = New Point(X1, y1)
                        minX = Math.Min(minX, X1)
                        minY = Math.Min(minY, y1)
                        GeoPLT.Add(mylineSegment)

                        oldx = X1
                        oldy = y1
                    End If


                End If
            End While
            Finally
                FileClose(Channel)
            End Try

            If première = True Then
                GeoFigureG.Segments = GeoPLT
                GeoFigureG = EliminaPuntiIntermediLineeOrtogonali(GeoFigureG)
                GeoG.Add(GeoFigureG)
                spcodelist.Add(SPCode)
            End If

            ''  ''''''adesso cerco di impilare i tutte le geometrie che ho in un grosso multisegment path
            Dim MyGeometry1 As New PathGeometry
            ' All figures go into one PathGeometry, so Bounds is their combined enclosing
            ' rectangle.
            For i As Integer = 0 To GeoG.Count - 1

                MyGeometry1.Figures.Add(GeoG(i))

            Next
            '' Return lista bounds
            Return MyGeometry1.Bounds

        End If
        ' Nothing for the Rect structure gives the default value: position 0,0 with zero width and
        ' height.
        Return Nothing
    End Function


#Region "Modifica/Sposta/Elimina Cut Block"
#Region "Editing degli Apertura Block"

    ''' <summary>
    ''' Deletes the selected items from both the canvas and the Passepartout model, then resizes and
    ''' refreshes the interface.
    ''' </summary>
    Private Sub cmdElimina_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdElimina.Click
        ' The undo step is recorded before anything is removed, so the deleted elements can be
        ' restored. UNDO is cleared here and set back only after every refresh has run.
        addStepToUndoRedoList(True)
        UNDO = False
        ' The view objects in selectedElements and the model objects in SelectedPassElements are
        ' removed separately, so each list must hold the items that belong to the other.
        For Each S As UIElement In selectedElements
            CanvasPP.Children.Remove(S)
        Next
        For Each p As PassElement In SelectedPassElements
            DirectCast(MyPassP, Passepartout).PassElements.Remove(p)
        Next
        ' Both selection lists are emptied so they hold no references to removed items.
        SelectedPassElements.Clear()
        selectedElements.Clear()
        AutoSize(False)
        AggiornacboSelectCutType()
        AggiornaInterfaccia()
        AggiornaStatusBar()
        UNDO = True
    End Sub

    Private Sub mnuItemDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemDelete.Click
        ' The menu item reuses the button handler. The Nothing arguments are not read there.
        cmdElimina_Click(Me, Nothing)
    End Sub
#End Region

    ''' <summary>
    ''' Drops the middle point of straight runs that are vertical or horizontal, comparing each
    ''' point with the last point kept and the point after it. Every segment is cast to LineSegment.
    ''' The start point and the final segment are always kept.
    ''' </summary>
    Private Function EliminaPuntiIntermediLineeOrtogonali(myPathFigure As PathFigure) As PathFigure

        ' A figure with a single segment has no middle points, so it is returned as the same
        ' object.
        If myPathFigure.Segments.Count = 1 Then

            Return myPathFigure
        End If

        Dim pf As New PathFigure
        pf.StartPoint = myPathFigure.StartPoint


        ' lastLineAdded begins as a segment ending at the start point, so the first comparison
        ' uses the start point as the previous point.
        Dim lastLineAdded As New LineSegment(pf.StartPoint, True)

        Dim isnecessaryToDraw As Boolean = False

        For iA As Integer = 0 To myPathFigure.Segments.Count - 2


            Dim currentLine As LineSegment = DirectCast(myPathFigure.Segments(iA), LineSegment)
            Dim nextLine As LineSegment = DirectCast(myPathFigure.Segments(iA + 1), LineSegment)


            ' A change in the Direzione value between the incoming step and the outgoing step
            ' marks a corner, and the point is kept.
            If VStudioClass.Utility.Direzione(lastLineAdded.Point, currentLine.Point) <> VStudioClass.Utility.Direzione(currentLine.Point, nextLine.Point) Then
                isnecessaryToDraw = True
            Else
                ' With an unchanged direction, the point is a candidate for dropping only when all
                ' three X values match to four decimals, for example 0, 0 and 0 on a vertical run.
                If Format(lastLineAdded.Point.X, "0.0000") <> Format(currentLine.Point.X, "0.0000") Or Format(currentLine.Point.X, "0.0000") <> Format(nextLine.Point.X, "0.0000") Then
                    isnecessaryToDraw = True
                Else
                    isnecessaryToDraw = False
                End If

                If isnecessaryToDraw Then
                    ' A point that passed the X test is still dropped when all three Y values
                    ' match, as on a horizontal run. A diagonal run, where both X and Y vary,
                    ' keeps every point.
                    If Format(lastLineAdded.Point.Y, "0.0000") <> Format(currentLine.Point.Y, "0.0000") Or Format(currentLine.Point.Y, "0.0000") <> Format(nextLine.Point.Y, "0.0000") Then
                        isnecessaryToDraw = True
                    Else
                        isnecessaryToDraw = False
                    End If
                End If

            End If

            If isnecessaryToDraw Then
                pf.Segments.Add(currentLine)
                ' lastLineAdded moves only when a point is kept. A run such as (0,0), (0,5),
                ' (0,10), (0,15) therefore keeps comparing against (0,0) and collapses to its
                ' endpoints.
                lastLineAdded = currentLine
            End If
            isnecessaryToDraw = False
        Next

        ' The final segment is never tested and is always appended, so the figure still reaches
        ' its original end point.
        pf.Segments.Add(myPathFigure.Segments(myPathFigure.Segments.Count - 1))

        Return pf
    End Function
#End Region


    Private Sub chkPrecisionSelection_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkPrecisionSelection.Click

        ' IsChecked is nullable. An unchecked or indeterminate box evaluates as not True and
        ' enables grpMultipeSelection.
        If chkPrecisionSelection.IsChecked Then
            grpMultipeSelection.IsEnabled = False
        Else
            grpMultipeSelection.IsEnabled = True
        End If

    End Sub

#Region "MCC: Controlli e Regolazione Taglio"


    ''' <summary>
    ''' Jog handlers act only while RisultatoConnessione is 1 and the pad tab is visible. Each press
    ''' sends a G0 toward one travel limit, and the shared release handler ends the jog.
    ''' </summary>
    Private Sub cmdLeft_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdLeft.PreviewMouseLeftButtonDown
        If RisultatoConnessione <> 1 Or TabItemPad.Visibility = Visibility.Collapsed Then
            Exit Sub
        End If
        Dim risposta As New System.Text.StringBuilder(200)
        Dim SpeedRal As Integer = ICSetting.SearchSpeed
        If Keyboard.Modifiers = ModifierKeys.Control Then
            ' Holding Ctrl doubles the speed, so a SearchSpeed of 500 is sent as F1000.
            SpeedRal += SpeedRal
        End If
        Dim MyMachineModel As New MachineModel(True)

        Try
            ' With a positive camera offset the target is one unit past the negated work zero. For
            ' ZeroPezzo.X = 10, Str(-9) gives "-9", and the command reads "G0 X-9F500".
            If MyMachineModel.OffsetCamera.X > 0 Then
                CallTxCnc("G0 X" & Str(-MyMachineModel.ZeroPezzo.X + 1) & "F" & SpeedRal & vbCr, risposta)
            Else
                CallTxCnc("G0 X" & "0" & " F" & SpeedRal & vbCr, risposta)

            End If
        Catch ex As CNCException
            ' A CNCException is shown in frmEmergenza and appended to Emergency.log with the date,
            ' time, description and message. Any other exception ends the handler without a
            ' message.
            Dim z As New frmEmergenza
            z.Mess = ex.Description
            z.ShowDialog()
            IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString + vbCrLf)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdRight_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdRight.PreviewMouseLeftButtonDown
        If RisultatoConnessione <> 1 Or TabItemPad.Visibility = Visibility.Collapsed Then
            Exit Sub
        End If
        Dim risposta As New System.Text.StringBuilder(200)
        Dim SpeedRal As Integer = ICSetting.SearchSpeed
        If Keyboard.Modifiers = ModifierKeys.Control Then
            SpeedRal += SpeedRal
        End If
        Dim MyMachineModel As New MachineModel(True)

        Try
            ' Numeric + binds tighter than &, so the target is summed first: a Width of 1000 and
            ' an ExtraCorsaDestra of 20 send "G0 X1020 F500".
            CallTxCnc("G0 X" & MyMachineModel.Dimensione.Width + MyMachineModel.ExtraCorsaDestra & " F" & SpeedRal & vbCr, risposta)

        Catch ex As CNCException
            Dim z As New frmEmergenza
            z.Mess = ex.Description
            z.ShowDialog()
            IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString + vbCrLf)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdDown_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdDown.PreviewMouseLeftButtonDown
        If RisultatoConnessione <> 1 Or TabItemPad.Visibility = Visibility.Collapsed Then
            Exit Sub
        End If

        Dim risposta As New System.Text.StringBuilder(200)
        Dim SpeedRal As Integer = ICSetting.SearchSpeed
        If Keyboard.Modifiers = ModifierKeys.Control Then
            SpeedRal += SpeedRal
        End If
        Dim MyMachineModel As New MachineModel(True)

        Try
            ' This mirrors the left button on the Y axis but without the camera-offset test,
            ' targeting one unit past the negated Y work zero.
            CallTxCnc("G0 Y" & Str(-MyMachineModel.ZeroPezzo.Y + 1) & "F" & SpeedRal & vbCr, risposta)
        Catch ex As CNCException
            Dim z As New frmEmergenza
            z.Mess = ex.Description
            z.ShowDialog()
            IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString + vbCrLf)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdUp_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdUp.PreviewMouseLeftButtonDown
        If RisultatoConnessione <> 1 Or TabItemPad.Visibility = Visibility.Collapsed Then
            Exit Sub
        End If

        Dim risposta As New System.Text.StringBuilder(200)
        Dim SpeedRal As Integer = ICSetting.SearchSpeed
        If Keyboard.Modifiers = ModifierKeys.Control Then
            SpeedRal += SpeedRal
        End If

        Dim MyMachineModel As New MachineModel(True)

        Try
            ' The target is the machine height plus ExtraCorsaSuperiore, summed numerically before
            ' concatenation, just as for the right button.
            CallTxCnc("G0 Y" & MyMachineModel.Dimensione.Height + MyMachineModel.ExtraCorsaSuperiore & " F" & SpeedRal & vbCr, risposta)


        Catch ex As CNCException
            Dim z As New frmEmergenza
            z.Mess = ex.Description
            z.ShowDialog()
            IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString + vbCrLf)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' One handler serves the button-up event of all four jog buttons and uses the same connection
    ''' and tab guard as the press handlers.
    ''' </summary>
    Private Sub cmdZPiu_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdLeft.PreviewMouseLeftButtonUp, cmdRight.PreviewMouseLeftButtonUp, cmdUp.PreviewMouseLeftButtonUp, cmdDown.PreviewMouseLeftButtonUp
        If RisultatoConnessione <> 1 Or TabItemPad.Visibility = Visibility.Collapsed Then
            Exit Sub
        End If

        Try
            ' The release sends only the character ChrW(16), with no G-code text.
            Dim RxTx As String = ChrW(16)
            Dim Risposta As New System.Text.StringBuilder(200)
            CallTxCnc(RxTx, Risposta)
        Catch ex As CNCException
            Dim z As New frmEmergenza
            z.Mess = ex.Description
            z.ShowDialog()
            IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString + vbCrLf)
        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' Starts the external ATS95 program unless a process with that name is already running.
    ''' </summary>
    Private Sub cmdStartCutScript_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdStartCutScript.Click
        Dim pn As String = "ATS95"
        ' The check is a substring match on the upper-cased process name, so any running process
        ' whose name contains ATS95 blocks the launch.
        For Each p As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses
            If (p.ProcessName.ToString.ToUpper).Contains(pn) Then
                Exit Sub
            End If

        Next
        ' The executable is looked for only in ICSetting.ExternalSoftwarePath, and a critical
        ' message is shown if it is not there.
        If IO.File.Exists(ICSetting.ExternalSoftwarePath & "\ATS95.exe") Then

            System.Diagnostics.Process.Start(ICSetting.ExternalSoftwarePath & "\ATS95.exe")
        Else
            MsgBox("CutScript not found!", MsgBoxStyle.Critical)
        End If

    End Sub

#End Region

End Class
