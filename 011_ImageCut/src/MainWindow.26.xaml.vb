' Saves selected passepartout elements to an XML DataSet, moves the canvas into and out of a
' bevel-cut editing mode, and handles several toolbar and menu commands of the main window.
' SalvaSelected turns MyPassP and SelectedPassElements into one table for the passepartout, plus
' tables for each element, its template and each of its apertures, and writes them all with
' DataSet.WriteXml. mnuBevelCut_Click enters the bevel mode: it locks most of the interface and
' calls DisegnaLatoBevel to draw red ticks beside each bevel segment. cmdSwap_Click reverses the
' selected paths and redraws the ticks, and cmdOKBevelCut_Click removes the ticks and restores the
' interface. The bar code command opens the file chosen in frmBarCode and sends it to the PLT, SVG
' or VXML loader according to its extension.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Markup
Imports _0_WPFLibrary
Imports VStudioWDLL
Imports VStudioClass
Imports System.Printing
Imports System.IO
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Writes MyPassP and only the currently selected elements to path as a DataSet XML file. The
    ''' in-memory MyPassP is changed first (isBox forced True, Notes copied from txtNotes), so those
    ''' changes remain even if WriteXml later fails.
    ''' </summary>
    Private Sub SalvaSelected(ByVal path As String)
        CType(MyPassP, Passepartout).isBox = True
        CType(MyPassP, Passepartout).Notes = Me.txtNotes.Text
        ' The comparison ignores case, so a path ending in "AppPass.VDS" also leaves MyPassP.Path
        ' untouched. The Path column below still receives the given path in every case.
        If Not path.ToLower.EndsWith("apppass.vds") Then
            CType(MyPassP, Passepartout).Path = path
        End If
        ' Table layout: "Passepartout" holds one row, and each selected element i adds
        ' "PassElement-i-", "Template-i-" and one "Apertura-i-ii" table per aperture ii. All the
        ' tables sit flat in one DataSet, linked only by these names and by the PelID value.
        Dim ds As New DataSet()
        ' Crea la tabella principale
        Dim TblPassepartout As New DataTable
        TblPassepartout.TableName = "Passepartout"
        ds.Tables.Add(TblPassepartout)
        TblPassepartout.Columns.Add("width")
        TblPassepartout.Columns.Add("Height")
        TblPassepartout.Columns.Add("Notes")
        TblPassepartout.Columns.Add("Path")
        TblPassepartout.Columns.Add("UM")
        TblPassepartout.Columns.Add("IsBox")
        TblPassepartout.Columns.Add("IsFloat")
        TblPassepartout.Columns.Add("Floats")
        TblPassepartout.Columns.Add("FaceDownCut")
        TblPassepartout.Columns.Add("Info")
        TblPassepartout.Rows.Add()
        ' Str$ always uses a period as decimal separator and puts a leading space before
        ' non-negative numbers, so a width of 12.5 is stored as " 12.5" whatever the culture.
        TblPassepartout.Rows(0).Item("width") = Str$(CType(MyPassP, Passepartout).Width)
        ' Writing to "height" reaches the "Height" column, because DataColumnCollection falls back
        ' to a case-insensitive match when no exact name exists. The same holds for "PelID"
        ' against "PelId" below.
        TblPassepartout.Rows(0).Item("height") = Str$(CType(MyPassP, Passepartout).Height)
        TblPassepartout.Rows(0).Item("Notes") = CType(MyPassP, Passepartout).Notes
        TblPassepartout.Rows(0).Item("Path") = path
        TblPassepartout.Rows(0).Item("UM") = LavorazioneShared.VSettings.UM
        TblPassepartout.Rows(0).Item("IsBox") = CType(MyPassP, Passepartout).isBox
        TblPassepartout.Rows(0).Item("IsFloat") = CType(MyPassP, Passepartout).isFloat
        ' Each float is followed by "#", including the last one, so two floats give "a#b#" and an
        ' empty list gives "".
        Dim sFloats As String = ""
        For j As Integer = 0 To CType(MyPassP, Passepartout).Floats.Count - 1
            sFloats = sFloats & CType(MyPassP, Passepartout).Floats(j).ToStringFormat & "#"
        Next
        TblPassepartout.Rows(0).Item("Floats") = sFloats
        TblPassepartout.Rows(0).Item("FaceDownCut") = CType(MyPassP, Passepartout).FaceDownCut
        TblPassepartout.Rows(0).Item("Info") = CType(MyPassP, Passepartout).Info
        ' i numbers the selected elements from 0 in enumeration order. The same i goes into the
        ' table names, the PelID column and salvaCase.
        Dim i As Int32 = 0
        For Each PE In Me.SelectedPassElements
            ' aggiunge informazioni su passelement
            Dim dtPas As New DataTable
            dtPas.TableName = "PassElement" & "-" & i & "-"
            ds.Tables.Add(dtPas)
            dtPas.Columns.Add("PelId")
            dtPas.Columns.Add("Name")
            dtPas.Columns.Add("OriginalTopSize")
            dtPas.Columns.Add("OriginalBottomSize")
            dtPas.Columns.Add("OriginalPosition")
            dtPas.Columns.Add("TemplateCode")
            dtPas.Columns.Add("Position")
            dtPas.Columns.Add("Acceleration")
            dtPas.Columns.Add("Speed")
            dtPas.Columns.Add("LiftBlade")
            dtPas.Columns.Add("MyType")
            dtPas.Columns.Add("TopBoundsReal")
            dtPas.Columns.Add("BottomBoundsReal")
            dtPas.Columns.Add("Groups")
            dtPas.Columns.Add("VMirrored")
            dtPas.Columns.Add("OMirrored")
            dtPas.Columns.Add("NumeroAperture")
            dtPas.Columns.Add("RotationAngle")
            dtPas.Columns.Add("CutIndex")
            dtPas.Columns.Add("VCutAlignment")
            dtPas.Columns.Add("OvalOvercut")
            dtPas.Rows.Add()
            dtPas.Rows(0).Item("PelID") = i
            dtPas.Rows(0).Item("Name") = PE.Name
            ' XamlWriter.Save turns the size, point and geometry values into XAML strings so they
            ' fit into untyped string columns.
            dtPas.Rows(0).Item("OriginalTopSize") = XamlWriter.Save(PE.OriginalTopSize)
            dtPas.Rows(0).Item("OriginalBottomSize") = XamlWriter.Save(PE.OriginalBottomSize)
            dtPas.Rows(0).Item("OriginalPosition") = XamlWriter.Save(PE.OriginalPosition)
            dtPas.Rows(0).Item("TemplateCode") = PE.TemplateCode
            dtPas.Rows(0).Item("Position") = XamlWriter.Save(PE.Position)
            dtPas.Rows(0).Item("Acceleration") = PE.Acceleration
            dtPas.Rows(0).Item("Speed") = PE.Speed
            dtPas.Rows(0).Item("LiftBlade") = PE.LiftBlade
            dtPas.Rows(0).Item("MyType") = PE.MyType
            dtPas.Rows(0).Item("TopBoundsReal") = XamlWriter.Save(PE.TopBoundsreal)
            dtPas.Rows(0).Item("BottomBoundsReal") = XamlWriter.Save(PE.bottomBoundsreal)
            ' Group values are converted with ToString and joined with ";" and no trailing
            ' separator, for example groups 1 and 3 give "1;3".
            dtPas.Rows(0).Item("Groups") = String.Join(";", PE.Groups.ConvertAll(Of String)(Function(y) y.ToString()).ToArray)
            dtPas.Rows(0).Item("VMirrored") = PE.VMirrored
            dtPas.Rows(0).Item("OMirrored") = PE.OMirrored
            ' The aperture count is stored beside the per-aperture tables, so the number of
            ' "Apertura-i-n" tables for element i can be known from this row.
            dtPas.Rows(0).Item("NumeroAperture") = PE.Apertures.Count
            dtPas.Rows(0).Item("RotationAngle") = Str$(PE.RotationAngle)
            dtPas.Rows(0).Item("CutIndex") = PE.CutIndex
            dtPas.Rows(0).Item("VCutAlignment") = PE.VCutAlignment
            dtPas.Rows(0).Item("OvalOvercut") = PE.OvalOvercut
            Dim dtProp As New DataTable
            dtProp.TableName = "Template-" & i & "-"
            ds.Tables.Add(dtProp)
            ' The template table is added to the DataSet before salvaCase fills it, so any rows
            ' salvaCase writes are saved together with the rest.
            Call CaricaESalva.salvaCase(dtProp, PE, i)
            ' ii restarts at 0 for each element, so aperture names are unique only together with
            ' i: "Apertura-0-0" and "Apertura-1-0" are separate tables.
            Dim ii As Int32 = 0
            ' salva informazioni su apertura
            For Each AP In PE.Apertures
                Dim dtApe As New DataTable
                dtApe.TableName = "Apertura" & "-" & i & "-" & ii
                ds.Tables.Add(dtApe)
                dtApe.Columns.Add("PelID")
                dtApe.Columns.Add("GeoDraw")
                dtApe.Columns.Add("GeoDrawVideo")
                dtApe.Columns.Add("Layer")
                dtApe.Columns.Add("CutType")
                dtApe.Columns.Add("UtensileCode")
                dtApe.Columns.Add("Number")
                dtApe.Columns.Add("CuttingGroup")
                dtApe.Rows.Add()
                dtApe.Rows(0).Item("PelID") = i
                dtApe.Rows(0).Item("GeoDraw") = XamlWriter.Save(AP.GeoDraw)
                dtApe.Rows(0).Item("GeoDrawVideo") = XamlWriter.Save(AP.GeoDrawVideo)
                dtApe.Rows(0).Item("Layer") = AP.Layer
                ' CutType is stored as its integer value, not as the enum name.
                dtApe.Rows(0).Item("CutType") = CInt(AP.CutType)
                dtApe.Rows(0).Item("UtensileCode") = AP.UtensileCode
                dtApe.Rows(0).Item("Number") = AP.Number
                dtApe.Rows(0).Item("CuttingGroup") = AP.CuttingGroup
                ii = ii + 1
            Next
            i = i + 1
        Next
        ds.WriteXml(path)
    End Sub

    ''' <summary>
    ''' Cycles the button's Tag through "0" to 1 to 2 and back to 0, changing the icon each time.
    ''' PosizionaQuadratino is True in states 1 and 2 and False in state 0. The integer written into
    ''' Tag turns back into "1" or "2" through ToString on the next click. A Tag outside "0" to "2"
    ''' matches no case, and the click does nothing.
    ''' </summary>
    Private Sub cmdSquare_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdSquare.Click
        Select Case CType(sender, Button).Tag.ToString
            Case "0"
                CType(sender, Button).Tag = 1
                Me.CanvasPP.Cursor = Input.Cursors.Cross
                Dim mybitmap As New Uri("immagini\test1.ico", UriKind.Relative)
                Me.imgSquare.Source = New Imaging.BitmapImage(mybitmap)
                PosizionaQuadratino = True
            Case "1"
                CType(sender, Button).Tag = 2
                Me.CanvasPP.Cursor = Input.Cursors.Cross
                Dim mybitmap As New Uri("immagini\test2.ico", UriKind.Relative)
                Me.imgSquare.Source = New Imaging.BitmapImage(mybitmap)
                PosizionaQuadratino = True
            Case "2"
                CType(sender, Button).Tag = 0
                Me.CanvasPP.Cursor = Input.Cursors.Arrow
                Dim mybitmap As New Uri("immagini\test0.ico", UriKind.Relative)
                Me.imgSquare.Source = New Imaging.BitmapImage(mybitmap)
                PosizionaQuadratino = False
        End Select
    End Sub
    ''' <summary>
    ''' An empty fileName after the dialog closes means no file was chosen, and nothing happens.
    ''' Otherwise the extension, checked without regard to case, picks the loader.
    ''' </summary>
    Private Sub mnuBarCode_Click(sender As Object, e As Windows.RoutedEventArgs) Handles mnuBarCode.Click
        Dim BC As New frmBarCode()
        BC.ShowDialog()
        If Not BC.fileName = "" Then
            If Not File.Exists(BC.fileName) Then
                MsgBox(SharedLingua.MLingua(76, "File not found"), MsgBoxStyle.Exclamation)
                Return
            End If
            If BC.fileName.ToUpper.EndsWith("PLT") Then
                ' A PLT file replaces the whole design: the canvas and element list are emptied
                ' and the canvas is resized before the clip art is loaded at origin 0,0.
                Me.CanvasPP.Children.Clear()
                MyPassP.PassElements.Clear()
                CalcolaCanvasSize()
                Me.CaricaClipArt(BC.fileName, 0, 0)
                Me.SetZindex()
                Me.AggiornaInterfaccia()
                ' InStrRev gives the 1-based position of the last "\", which as a 0-based
                ' Substring index starts just after it. For "C:\a\b.plt" it returns 5, and
                ' Substring(5) gives "b.plt".
                Me.dopNamePass.Content = BC.fileName.ToString.Substring(InStrRev(BC.fileName.ToString, "\"))
            End If
            If BC.fileName.ToUpper.EndsWith("SVG") Then
                Me.OpenSVG(False, BC.fileName)
            End If
            If BC.fileName.ToUpper.EndsWith("VXML") Then
                ' Any current design is cleared before the import so the imported elements don't
                ' mix with it. If New was cancelled, the design keeps its elements and nothing is
                ' imported.
                If MyPassP.PassElements.Count > 0 Then
                    mnuItemNew_Click(Me, Nothing)
                    If MyPassP.PassElements.Count > 0 Then Exit Sub
                End If
                XMLImport(BC.fileName)
                ' The imported file is moved away only when the import succeeded, auto-delete is
                ' on and a target folder is set.
                If UltimoImportOk And LavorazioneShared.VSettings.VXMLAutoDeleteFile And Not LavorazioneShared.VSettings.VXMLDeletedDefaultPath = "" Then
                    ' File.Move would fail if a file with the same name were already in the target
                    ' folder, so that case only shows a message and the source file stays where it
                    ' is.
                    If Not File.Exists(LavorazioneShared.VSettings.VXMLDeletedDefaultPath & "\" & IO.Path.GetFileName(BC.fileName)) Then
                        File.Move(BC.fileName, LavorazioneShared.VSettings.VXMLDeletedDefaultPath & "\" & IO.Path.GetFileName(BC.fileName))
                    Else
                        MsgBox(SharedLingua.MLingua(41, "file già esistente impossibile eliminarlo in automatico"))
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' SpecchiaPass(-1) mirrors the design. Selection is then cleared and every element is redrawn
    ''' on an emptied canvas, so no shapes from before the mirror remain.
    ''' </summary>
    Private Sub cmdHMirror_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdHMirror.Click
        SpecchiaPass(-1)
        Me.DeselectAll()
        AggiornaInterfaccia()
        CanvasPP.Children.Clear()
        For Each PE As PassElement In MyPassP.PassElements
            PE.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
        Next
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' Sets CutOutCropMarks before calling the webcam start handler, so that handler runs with the
    ''' flag already raised.
    ''' </summary>
    Private Sub mnuItemCutOutCropmarks_Click(sender As Object, e As Windows.RoutedEventArgs) Handles mnuItemCutOutCropmarks.Click
        CutOutCropMarks = True
        cmdStartWebCam_Click(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Cut-out by crop marks is enabled only when exactly four theoretical positions are in
    ''' listaPosTeoricheCrocini, checked again each time the Tools menu opens.
    ''' </summary>
    Private Sub mnuItemTools_SubmenuOpened(sender As Object, e As Windows.RoutedEventArgs) Handles mnuItemTools.SubmenuOpened
        If listaPosTeoricheCrocini.Count <> 4 Then
            Me.mnuItemCutOutCropmarks.IsEnabled = False
        Else
            Me.mnuItemCutOutCropmarks.IsEnabled = True
        End If
    End Sub


    ''' <summary>
    ''' Draws a short red tick at the middle of every segment of every l_Bevel aperture, on the side
    ''' chosen by the segment direction and the tool's EntrataLama. Clear = True only removes the
    ''' old ticks. The method relies on every bevel geometry being a PathGeometry made only of
    ''' LineSegments.
    ''' </summary>
    Private Sub DisegnaLatoBevel(Clear As Boolean)
        ' Tick length: 5 converted from mm by ConvertUM. Since sin² + cos² = 1, each tick is
        ' exactly dist long.
        Dim dist As Double = ConvertUM("mm", 5)
        ' Ticks are gathered first and removed afterwards, because removing from CanvasPP.Children
        ' while looping over it would break the enumeration.
        Dim listaDaRimuovere As New List(Of UIElement)
        For Each u As UIElement In CanvasPP.Children
            If u.GetType.Name = "Line" Then
                If CType(u, Line).Tag = "Bevel" Then
                    listaDaRimuovere.Add(u)
                End If
            End If
        Next
        For Each u As UIElement In listaDaRimuovere
            CanvasPP.Children.Remove(u)
        Next
        If Clear = False Then
            For Each P As PassElement In MyPassP.PassElements
                For Each A As Apertura In P.Apertures
                    If A.CutType = EnumClass.TypeOfCut.l_Bevel Then
                        For Each fig As PathFigure In CType(A.GeoDraw.Geometry, PathGeometry).Figures
                            Dim V0, V1, V2 As Point
                            V0 = fig.StartPoint
                            For j As Integer = 0 To fig.Segments.Count - 1
                                V1 = CType(fig.Segments(j), LineSegment).Point
                                ' V2 is the midpoint of the segment from V0 to V1, where each tick
                                ' starts.
                                V2 = New Point((V0.X + V1.X) / 2, (V0.Y + V1.Y) / 2)
                                Dim d1 As Double = Utility.Direzione(V0, V1)
                                Dim xx, yy As Integer
                                ' The exact angles 0, 90, 180 and 270 are tested before the
                                ' ranges, and each shares its signs with the range that starts at
                                ' it (0 with 0 to 90, 90 with 90 to 180, and so on). An "I"
                                ' EntrataLama flips both signs, moving the tick to the other side
                                ' of the segment.
                                Select Case d1
                                    Case 0
                                        If GetToolByCode(ToolCodeBase(A.UtensileCode)).EntrataLama = "I" Then
                                            xx = -1
                                            yy = -1
                                        Else
                                            xx = 1
                                            yy = 1
                                        End If
                                    Case 270
                                        If GetToolByCode(ToolCodeBase(A.UtensileCode)).EntrataLama = "I" Then
                                            xx = 1
                                            yy = -1
                                        Else
                                            xx = -1
                                            yy = 1
                                        End If
                                    Case 180
                                        If GetToolByCode(ToolCodeBase(A.UtensileCode)).EntrataLama = "I" Then
                                            xx = 1
                                            yy = 1
                                        Else
                                            xx = -1
                                            yy = -1
                                        End If
                                    Case 90
                                        If GetToolByCode(ToolCodeBase(A.UtensileCode)).EntrataLama = "I" Then
                                            xx = -1
                                            yy = 1
                                        Else
                                            xx = 1
                                            yy = -1
                                        End If
                                    Case 270.00001 To 360
                                        If GetToolByCode(ToolCodeBase(A.UtensileCode)).EntrataLama = "I" Then
                                            xx = 1
                                            yy = -1
                                        Else
                                            xx = -1
                                            yy = 1
                                        End If
                                    Case 180.00001 To 269.9999
                                        If GetToolByCode(ToolCodeBase(A.UtensileCode)).EntrataLama = "I" Then
                                            xx = 1
                                            yy = 1
                                        Else
                                            xx = -1
                                            yy = -1
                                        End If
                                    Case 90.00001 To 179.9999
                                        If GetToolByCode(ToolCodeBase(A.UtensileCode)).EntrataLama = "I" Then
                                            xx = -1
                                            yy = 1
                                        Else
                                            xx = 1
                                            yy = -1
                                        End If
                                    Case 0.00001 To 89.9999
                                        If GetToolByCode(ToolCodeBase(A.UtensileCode)).EntrataLama = "I" Then
                                            xx = -1
                                            yy = -1
                                        Else
                                            xx = 1
                                            yy = 1
                                        End If
                                End Select

                                ' Example: d1 = 0 with a non-"I" tool gives xx = 1 and yy = 1, so
                                ' v3 = V2 + (0, dist). At d1 = 90 it gives xx = 1 and yy = -1, so
                                ' v3 = V2 + (dist, about 0). The Abs calls leave the sign to xx
                                ' and yy alone.
                                Dim v3 As New Point(V2.X + 0 + xx * dist * Math.Abs(Math.Sin(d1 * Math.PI / 180)), V2.Y + 0 + yy * dist * Math.Abs(Math.Cos(d1 * Math.PI / 180)))
                                Dim L1 As New Line
                                ' The end points are in design units and are converted to canvas
                                ' coordinates through XVideo/YVideo using the passepartout size.
                                L1.X1 = XVideo(V2.X, CanvasPP, MyPassP.Width)
                                L1.X2 = XVideo(v3.X, CanvasPP, MyPassP.Width)
                                L1.Y1 = YVideo(V2.Y, CanvasPP, MyPassP.Height)
                                L1.Y2 = YVideo(v3.Y, CanvasPP, MyPassP.Height)
                                L1.Opacity = 0.5
                                L1.StrokeThickness = 1
                                L1.Stroke = New SolidColorBrush(Colors.Red)
                                ' The "Bevel" tag is how the removal loop at the top finds these
                                ' ticks on the next call.
                                L1.Tag = "Bevel"
                                CanvasPP.Children.Add(L1)
                                ' The end of this segment becomes the start of the next one, so
                                ' the ticks follow the figure in its drawing order.
                                V0 = V1
                            Next
                        Next
                    End If
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Enters bevel editing mode. Each element drawn as an Image is redrawn in color, and the first
    ''' child of the last DrawingGroup in its drawing is replaced with the first aperture's
    ''' GeoDrawVideo, which requires the element to have at least one aperture. Then every control
    ''' except the bevel tab is locked.
    ''' </summary>
    Private Sub mnuBevelCut_Click(sender As Object, e As Windows.RoutedEventArgs) Handles mnuBevelCut.Click
        DeselectAll()
        For Each U As UIElement In CanvasPP.Children
            If TypeOf U Is Image Then
                For Each PE As PassElement In MyPassP.PassElements
                    If UiElementContainsPassElement(PE, DrGr(U)) Then
                        PE.redrawWithColor(CanvasPP, MyPassP.Width, MyPassP.Height)
                        ' Only the first matching element is used for each image, because of Exit
                        ' For.
                        CType(DrGr(U).Children(DrGr(U).Children.Count - 1), DrawingGroup).Children(0) = PE.Apertures(0).GeoDrawVideo
                        Exit For
                    End If
                Next
            End If
        Next
        AggiornaInterfaccia()

        Me.DockPanelTool.IsEnabled = False
        Me.tabControlCutScript.IsEnabled = False
        Me.mnuFile.IsEnabled = False
        Me.mnuEdit.IsEnabled = False

        Me.TabItemSelection.Visibility = Windows.Visibility.Collapsed
        Me.TabItemStruct.Visibility = Windows.Visibility.Collapsed
        Me.TabItemCutIndex.Visibility = Windows.Visibility.Collapsed
        Me.TabItemBevelCut.Visibility = Windows.Visibility.Visible

        Me.TabSelection.SelectedItem = Me.TabItemBevelCut

        Me.Button1.IsEnabled = False
        Me.cmdScale.IsEnabled = False
        Me.cmdL1.IsEnabled = False
        Me.cboL1.IsEnabled = False

        ' DoEvents lets the dispatcher process the visibility and selection changes before
        ' ImpostaLingua runs on TabSelection, and again before the ticks are drawn.
        DoEvents(Me.Dispatcher)

        ImpostaLingua(Me.TabSelection, Me.Title)

        DoEvents(Me.Dispatcher)
        ' BloccaEventoSelChange is True only while the ticks are being drawn.
        Me.BloccaEventoSelChange = True
        DisegnaLatoBevel(False)
        Me.BloccaEventoSelChange = False
    End Sub

    ''' <summary>
    ''' Leaves bevel mode by removing the ticks and undoing each lock set in mnuBevelCut_Click.
    ''' TabItemCutIndex stays collapsed both in this mode and after leaving it.
    ''' </summary>
    Private Sub cmdOKBevelCut_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdOKBevelCut.Click
        DisegnaLatoBevel(True)

        Me.DockPanelTool.IsEnabled = True
        Me.tabControlCutScript.IsEnabled = True
        Me.mnuFile.IsEnabled = True
        Me.mnuEdit.IsEnabled = True

        Me.TabItemSelection.Visibility = Windows.Visibility.Visible
        Me.TabItemStruct.Visibility = Windows.Visibility.Visible
        Me.TabItemCutIndex.Visibility = Windows.Visibility.Collapsed
        Me.TabItemBevelCut.Visibility = Windows.Visibility.Collapsed

        Me.TabSelection.SelectedItem = Me.TabItemSelection


        Me.Button1.IsEnabled = True
        Me.cmdScale.IsEnabled = True
        Me.cmdL1.IsEnabled = True
        Me.cboL1.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Reverses the direction of every figure in the selected elements, then refreshes the elements
    ''' and redraws the ticks. Reversing turns d1 by 180 degrees, which moves each tick to the other
    ''' side: with a non-"I" tool, 0 gives +dist in Y and 180 gives -dist.
    ''' </summary>
    Private Sub cmdSwap_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdSwap.Click
        For Each P As PassElement In SelectedPassElements
            For Each A As Apertura In P.Apertures
                For Each Fig As PathFigure In CType(A.GeoDraw.Geometry, PathGeometry).Figures
                    Dim p0 As Point = Fig.StartPoint
                    ' The new start is the old last point. Every segment must be a LineSegment for
                    ' this cast to work.
                    Fig.StartPoint = New Point(CType(Fig.Segments(Fig.Segments.Count - 1), LineSegment).Point.X, CType(Fig.Segments(Fig.Segments.Count - 1), LineSegment).Point.Y)

                    ' Swaps pairs from the two ends inward. With 3 segments [P1,P2,P3], Int(1.5)-1
                    ' = 0, so only indexes 0 and 2 swap, giving [P3,P2,P1]. The middle one stays
                    ' in place.
                    For j As Integer = 0 To (Int(Fig.Segments.Count / 2) - 1)
                        Dim temp As LineSegment = Fig.Segments(j)

                        Fig.Segments(j) = Fig.Segments(Fig.Segments.Count - 1 - j)
                        Fig.Segments(Fig.Segments.Count - 1 - j) = temp
                    Next
                    ' The first reversed segment goes to the new start point, so it is dropped,
                    ' and the old start p0 is added as the last point. [P3,P2,P1] becomes
                    ' [P2,P1,p0], starting from P3. With a single segment the loop does not run,
                    ' and the figure becomes start P1 with one segment to p0.
                    Fig.Segments.RemoveAt(0)
                    Fig.Segments.Add(New LineSegment(New Point(p0.X, p0.Y), True))
                Next
            Next
            ' Bounds and template geometry are recomputed from the changed figures, since the
            ' point order changed.
            P.UpdatePositionAndBounds()

            P.UpdateTemplateGeometry()
        Next
        DisegnaLatoBevel(False)

    End Sub

End Class
