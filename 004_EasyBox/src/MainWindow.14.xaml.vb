' Handles three editing tools of the main window that act on the pass data in
' VariabiliGlobali.MyPassP: showing and flipping the side of bevel cuts, setting V-cut alignment
' on the selection, and merging paths. mnuBevelCut_Click enters bevel mode by locking the rest of
' the UI and calling DisegnaLatoBevel, which draws red ticks tagged "Bevel" on CanvasPP.
' cmdSwap_Click reverses the selected figures and redraws those ticks, and cmdOKBevelCut_Click
' removes them and unlocks the UI. Both merge routines flatten each PathFigure into a point list,
' pass the lists to UnioneTracciati, and replace the source PassElements with one new element for
' each list returned. They then clear and redraw the whole canvas. Every figure is read as a chain
' of LineSegments, and any other segment type makes the DirectCast calls throw.
Imports System.Windows.Forms.MessageBox
Imports System.Windows.Threading

Imports EasyBox.FunzioniGrafiche
Imports EasyBox.FunzioniGeneriche
Imports EasyBox.FunzioniLavorazione
Imports EasyBox.VariabiliGlobali

Imports System.Xml.Serialization

Imports _Converters
Imports _0_WPFLibrary



Imports VB = Microsoft.VisualBasic

Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Imports VBdataStructure


Partial Public Class MainWindow
    Inherits Window

#Region "Declarations"

#End Region 'Declarations

#Region "Lati Bevel AI"


    ''' <summary>
    ''' Removes any existing bevel ticks and, unless Clear is True, draws one tick for each segment
    ''' of every Bevel aperture. Each tick starts at the segment's midpoint and points to a side
    ''' chosen from the segment angle and the tool's EntrataLama. cmdOKBevelCut_Click passes True so
    ''' that it only removes the ticks.
    ''' </summary>
    Private Sub DisegnaLatoBevel(ByVal Clear As Boolean)
        ' The tick length is a fixed 5 mm converted with ConvertUM, so it keeps the same physical
        ' length whatever unit is in use.
        Dim lineLen = ConvertUM("mm", 5)
        ' Matching lines are collected first and removed in a second loop, because removing
        ' children while enumerating CanvasPP.Children would invalidate the enumerator. Only Line
        ' elements tagged "Bevel" are removed, so other lines on the canvas stay.
        Dim linesToRemove As New List(Of UIElement)

        For Each singleUIElement As UIElement In CanvasPP.Children
            If singleUIElement.GetType.Name = "Line" AndAlso DirectCast(singleUIElement, Line).Tag = "Bevel" Then
                linesToRemove.Add(singleUIElement)
            End If
        Next
        For Each singLineToRemove As UIElement In linesToRemove
            CanvasPP.Children.Remove(singLineToRemove)
        Next

        If Clear = False Then
            For Each singlePassElement As PassElement In VariabiliGlobali.MyPassP.PassElements
                For Each singleApertura As Apertura In singlePassElement.Apertures
                    If singleApertura.CutType = ZenviTroClass.EnumClass.TypeOfCut.Bevel Then
                        ' FirstPoint carries the previous vertex, so each pass of the inner loop
                        ' handles the segment FirstPoint→SecPoint. The DirectCast to LineSegment
                        ' means a Bevel figure may hold only straight segments.
                        For Each singleFigure As PathFigure In DirectCast(singleApertura.GeoDraw.Geometry, PathGeometry).Figures
                            Dim FirstPoint As Point = singleFigure.StartPoint
                            Dim SecPoint As Point
                            Dim tmpX As Double
                            Dim tmpY As Double
                            Dim lineStartPoint As Point
                            Dim lineOnSegment As Point
                            Dim xMultiplier As Integer
                            Dim yMultiplier As Integer
                            Dim offsetX As Double
                            Dim offsetY As Double
                            For indexSeg As Integer = 0 To singleFigure.Segments.Count - 1
                                SecPoint = DirectCast(singleFigure.Segments(indexSeg), LineSegment).Point
                                ' The tick starts at the segment midpoint; for example, segment
                                ' (0,0)→(10,0) gives (5,0).
                                lineStartPoint = New Point((FirstPoint.X + SecPoint.X) / 2, (FirstPoint.Y + SecPoint.Y) / 2)
                                ' The value from Direzione is used as an angle in degrees from 0
                                ' to 360, since it is multiplied by PI/180 below. The signs are
                                ' (+,+) from 0 to 90, (+,-) from 90 to 180, (-,-) from 180 to 270
                                ' and (-,+) from 270 to 360. An exact multiple of 90 takes the
                                ' signs of the quadrant it opens. A tool whose EntrataLama is "I"
                                ' gets both signs negated, which puts its tick on the opposite
                                ' side.
                                tmpX = Direzione(FirstPoint, SecPoint)
                                Select Case tmpX
                                    Case 0
                                        If GetToolByCode(ToolCodeBase(singleApertura.UtensileCode)).EntrataLama = "I" Then
                                            xMultiplier = -1
                                            yMultiplier = -1
                                        Else
                                            xMultiplier = 1
                                            yMultiplier = 1
                                        End If
                                    Case 270
                                        If GetToolByCode(ToolCodeBase(singleApertura.UtensileCode)).EntrataLama = "I" Then
                                            xMultiplier = 1
                                            yMultiplier = -1
                                        Else
                                            xMultiplier = -1
                                            yMultiplier = 1
                                        End If
                                    Case 180
                                        If GetToolByCode(ToolCodeBase(singleApertura.UtensileCode)).EntrataLama = "I" Then
                                            xMultiplier = 1
                                            yMultiplier = 1
                                        Else
                                            xMultiplier = -1
                                            yMultiplier = -1
                                        End If
                                    Case 90
                                        If GetToolByCode(ToolCodeBase(singleApertura.UtensileCode)).EntrataLama = "I" Then
                                            xMultiplier = -1
                                            yMultiplier = 1
                                        Else
                                            xMultiplier = 1
                                            yMultiplier = -1
                                        End If
                                    Case 270.00001 To 360
                                        If GetToolByCode(ToolCodeBase(singleApertura.UtensileCode)).EntrataLama = "I" Then
                                            xMultiplier = 1
                                            yMultiplier = -1
                                        Else
                                            xMultiplier = -1
                                            yMultiplier = 1
                                        End If
                                    Case 180.00001 To 269.9999
                                        If GetToolByCode(ToolCodeBase(singleApertura.UtensileCode)).EntrataLama = "I" Then
                                            xMultiplier = 1
                                            yMultiplier = 1
                                        Else
                                            xMultiplier = -1
                                            yMultiplier = -1
                                        End If
                                    Case 90.00001 To 179.9999
                                        If GetToolByCode(ToolCodeBase(singleApertura.UtensileCode)).EntrataLama = "I" Then
                                            xMultiplier = -1
                                            yMultiplier = 1
                                        Else
                                            xMultiplier = 1
                                            yMultiplier = -1
                                        End If
                                    Case 0.00001 To 89.9999
                                        If GetToolByCode(ToolCodeBase(singleApertura.UtensileCode)).EntrataLama = "I" Then
                                            xMultiplier = -1
                                            yMultiplier = -1
                                        Else
                                            xMultiplier = 1
                                            yMultiplier = 1
                                        End If
                                End Select
                                ' Because sin²+cos²=1, the tick is always lineLen long whatever
                                ' the angle. For example, at angle 0 with a tool that is not "I",
                                ' |sin|=0, |cos|=1 and the multipliers are (1,1), so the tick runs
                                ' from (5,0) to (5, lineLen). Reversing a segment adds 180°, which
                                ' falls in the opposite quadrant with both signs negated, so the
                                ' tick flips side. offsetX and offsetY stay 0 throughout.
                                lineOnSegment = New Point(lineStartPoint.X + offsetX + xMultiplier * lineLen * System.Math.Abs(System.Math.Sin(tmpX * System.Math.PI / 180)), lineStartPoint.Y + offsetY + yMultiplier * lineLen * System.Math.Abs(System.Math.Cos(tmpX * System.Math.PI / 180)))

                                ' XVideo and YVideo map part coordinates to canvas coordinates
                                ' using the pass width and height. The tick is half-transparent
                                ' red and tagged "Bevel" so that the next call finds and removes
                                ' it.
                                Dim myLine As New Line() ' in video
                                myLine.X1 = XVideo(lineStartPoint.X, CanvasPP, VariabiliGlobali.MyPassP.Width)
                                myLine.X2 = XVideo(lineOnSegment.X, CanvasPP, VariabiliGlobali.MyPassP.Width)
                                myLine.Y1 = YVideo(lineStartPoint.Y, CanvasPP, VariabiliGlobali.MyPassP.Height)
                                myLine.Y2 = YVideo(lineOnSegment.Y, CanvasPP, VariabiliGlobali.MyPassP.Height)

                                myLine.Opacity = 0.5
                                myLine.StrokeThickness = 1
                                myLine.Stroke = New SolidColorBrush(Colors.Red)

                                myLine.Tag = "Bevel"
                                CanvasPP.Children.Add(myLine)

                                ' The end of this segment becomes the start of the next, which
                                ' chains consecutive segments.
                                FirstPoint = SecPoint
                                offsetX = 0
                                offsetY = 0
                            Next
                        Next
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Enters bevel-cut mode: it recolours the drawn parts, locks the other editing controls, shows
    ''' only the bevel tab and draws the bevel ticks. cmdOKBevelCut_Click reverses each of these UI
    ''' changes.
    ''' </summary>
    Private Sub mnuBevelCut_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuBevelCut.Click
        DeselectAll()
        ' For each Image on the canvas, the first PassElement found inside its drawing group is
        ' redrawn with colour. The first child of the image's last DrawingGroup is then replaced
        ' with that element's first-aperture video geometry, and Exit For stops after that first
        ' match.
        For Each singleuie As UIElement In CanvasPP.Children
            If TypeOf singleuie Is Image Then
                For Each singlePass As PassElement In VariabiliGlobali.MyPassP.PassElements
                    If UiElementContainsPassElement(singlePass, FunzioniGrafiche.DrGr(singleuie)) Then
                        singlePass.redrawWithColor(CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height)
                        DirectCast(FunzioniGrafiche.DrGr(singleuie).Children(FunzioniGrafiche.DrGr(singleuie).Children.Count - 1), DrawingGroup).Children(0) = singlePass.Apertures(0).GeoDrawVideo
                        Exit For
                    End If
                Next
            End If
        Next
        AggiornaInterfaccia()
        DockPanelTool.IsEnabled = False
        tabControlBoxManagement.IsEnabled = False
        mnuFile.IsEnabled = False
        mnuEdit.IsEnabled = False
        TabItemSelection.Visibility = Windows.Visibility.Collapsed
        TabItemCutIndex.Visibility = Windows.Visibility.Collapsed
        TabItemBevelCut.Visibility = Windows.Visibility.Visible
        TabSelection.SelectedItem = TabItemBevelCut


        Button1.IsEnabled = False
        cmdL1.IsEnabled = False
        LayerComboBox.IsEnabled = False

        ' Queued dispatcher work is processed before and after Lingua.ImpostaLingua. The tab
        ' switch above is therefore handled before the texts are set, and the text change is
        ' handled before the ticks are drawn.
        DoEvents(Me.Dispatcher)
        Lingua.ImpostaLingua(TabSelection, Me.Title)
        DoEvents(Me.Dispatcher)

        ' BloccaEventoSelChange is True only while the ticks are being drawn and is set back to
        ' False straight afterwards.
        BloccaEventoSelChange = True
        DisegnaLatoBevel(False)
        BloccaEventoSelChange = False


    End Sub

    ''' <summary>
    ''' Leaves bevel mode. DisegnaLatoBevel(True) only removes the ticks, after which the controls
    ''' locked by mnuBevelCut_Click are enabled again and the selection tab is shown. The cut-index
    ''' tab stays collapsed.
    ''' </summary>
    Private Sub cmdOKBevelCut_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOKBevelCut.Click

        DisegnaLatoBevel(True)
        tabControlBoxManagement.IsEnabled = True
        DockPanelTool.IsEnabled = True
        mnuFile.IsEnabled = True
        mnuEdit.IsEnabled = True
        TabItemSelection.Visibility = Windows.Visibility.Visible
        TabItemCutIndex.Visibility = Windows.Visibility.Collapsed
        TabItemBevelCut.Visibility = Windows.Visibility.Collapsed
        TabSelection.SelectedItem = TabItemSelection

        Button1.IsEnabled = True
        cmdL1.IsEnabled = True
        LayerComboBox.IsEnabled = True

    End Sub

#End Region 'Lati Bevel AI

#Region "Scambio Punti"
    ''' <summary>
    ''' Reverses the direction of every figure in the selected elements, which flips the side on
    ''' which bevel ticks are drawn. As a worked trace, start A with segment points [B,C,D] becomes
    ''' start D. The swap loop gives [D,C,B], dropping index 0 leaves [C,B], and appending A gives
    ''' D→C→B→A.
    ''' </summary>
    Private Sub cmdSwap_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSwap.Click
        For Each singlePassElement As PassElement In SelectedPassElements
            For Each singleApertura As Apertura In singlePassElement.Apertures
                For Each singleFigure As PathFigure In DirectCast(singleApertura.GeoDraw.Geometry, PathGeometry).Figures
                    ' The old start point is kept because it becomes the end of the reversed
                    ' figure. Each figure needs at least one segment, since its last segment is
                    ' read.
                    Dim tmpPoint As Point = singleFigure.StartPoint
                    singleFigure.StartPoint = New Point(DirectCast(singleFigure.Segments(singleFigure.Segments.Count - 1), LineSegment).Point.X, DirectCast(singleFigure.Segments(singleFigure.Segments.Count - 1), LineSegment).Point.Y)
                    ' Only the first half of the segments is walked, swapping index i with
                    ' Count-1-i. With an odd count the middle segment stays in place; for example,
                    ' 3 segments give Int(1.5)=1 swap, of indexes 0 and 2.
                    For indexSeg As Integer = 0 To Int(singleFigure.Segments.Count / 2) - 1
                        Dim lsTmp As LineSegment = DirectCast(singleFigure.Segments(indexSeg), LineSegment)
                        singleFigure.Segments(indexSeg) = singleFigure.Segments(singleFigure.Segments.Count - 1 - indexSeg)
                        singleFigure.Segments(singleFigure.Segments.Count - 1 - indexSeg) = lsTmp
                    Next

                    ' After the reversal, the first segment ends at the new start point, so it
                    ' would be a zero-length step and is dropped.
                    singleFigure.Segments.RemoveAt(0)
                    singleFigure.Segments.Add(New LineSegment(New Point(tmpPoint.X, tmpPoint.Y), True))
                Next
            Next
            ' Position, bounds and template geometry depend on the figure points, so they are
            ' recomputed after the points change.
            singlePassElement.UpdatePositionAndBounds()
            singlePassElement.UpdateTemplateGeometry()
        Next
        ' The ticks are redrawn so the flipped sides show at once; the call removes the old ticks
        ' first.
        DisegnaLatoBevel(False)
    End Sub

#End Region 'Scambio Punti

#Region "Cmd Completa"

    ''' <summary>
    ''' The Checked and Unchecked handlers both copy the current IsChecked value to every selected
    ''' element, so their bodies are identical and the selection always ends with the checkbox
    ''' state.
    ''' </summary>
    Private Sub chkVCutAlignment_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkVCutAlignment.Checked

        For Each singlePassElement As PassElement In SelectedPassElements
            singlePassElement.VCutAlignment = chkVCutAlignment.IsChecked.Value
        Next

    End Sub

    Private Sub chkVCutAlignment_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkVCutAlignment.Unchecked

        For Each singlePassElement As PassElement In SelectedPassElements
            singlePassElement.VCutAlignment = chkVCutAlignment.IsChecked.Value
        Next

    End Sub


#End Region ' Cmd Completa

#Region "Unione Tracciati"
    ''' <summary>
    ''' Merges the selected paths when OKperUnioneTracciati allows it. Layer, cut type, tool and
    ''' cutting group of every new element come from the first aperture of the first selected
    ''' element, and its CutIndex from that element.
    ''' </summary>
    Private Sub cmdUnione_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdUnione.Click
        ' Nothing changes when OKperUnioneTracciati returns False. The code relies on at least one
        ' selected element with at least one aperture, because tempList(0).Apertures(0) is read.
        If OKperUnioneTracciati() = True Then
            'unione
            Dim tempList As New List(Of PassElement)
            For indexSelP As Integer = 0 To SelectedPassElements.Count - 1
                tempList.Add(SelectedPassElements(indexSelP))
            Next

            Dim listOfNewListOfNewFiguras As New List(Of List(Of Point))
            Dim listOfFigureToUnite As New List(Of List(Of Point))
            Dim futureNewFigure As New List(Of Point)

            ' Each figure becomes a point list made of its start point followed by every
            ' LineSegment end point. For example, start (0,0) with segments to (10,0) and (10,5)
            ' gives [(0,0),(10,0),(10,5)]. The figures of all selected elements go into a single
            ' list.
            For Each singlePassElement As PassElement In tempList
                For Each singleApertura As Apertura In singlePassElement.Apertures
                    For Each singleFigure As PathFigure In DirectCast(singleApertura.GeoDraw.Geometry, PathGeometry).Figures
                        futureNewFigure = New List(Of Point)
                        futureNewFigure.Add(singleFigure.StartPoint)
                        For indexSeg As Integer = 0 To singleFigure.Segments.Count - 1
                            futureNewFigure.Add(DirectCast(singleFigure.Segments(indexSeg), LineSegment).Point)
                        Next
                        listOfFigureToUnite.Add(futureNewFigure)
                    Next
                Next
            Next

            ' Each point chain returned by UnioneTracciati becomes its own new PassElement below.
            listOfNewListOfNewFiguras = UnioneTracciati(listOfFigureToUnite)

            Dim cuttingGroup As String
            ' tempList still holds the removed elements, so the values of its first element remain
            ' readable after the removal below.
            cuttingGroup = tempList(0).Apertures(0).CuttingGroup

            ' The originals are removed from the pass before their replacements are added.
            For Each item As PassElement In tempList
                VariabiliGlobali.MyPassP.PassElements.Remove(item)
            Next

            Dim mySerie As New PathGeometry

            ' The PassElement constructor receives one-entry lists for layer, cut type and tool,
            ' all taken from the first aperture of the first selected element.
            Dim listIntForLayer As New List(Of Short)
            Dim listCutTypeForLayer As New List(Of ZenviTroClass.EnumClass.TypeOfCut)
            Dim listUtensileForLayer As New List(Of String)
            listIntForLayer.Add(tempList(0).Apertures(0).Layer)
            listCutTypeForLayer.Add(tempList(0).Apertures(0).CutType)
            listUtensileForLayer.Add(tempList(0).Apertures(0).UtensileCode)


            ' Each returned chain becomes a single-figure PathGeometry. Its first point is the
            ' start and every later point becomes a stroked LineSegment, so a chain must have at
            ' least one point.
            For g As Integer = 0 To listOfNewListOfNewFiguras.Count - 1
                mySerie = New PathGeometry
                Dim tmpFig As New PathFigure
                tmpFig.StartPoint = New Point(listOfNewListOfNewFiguras(g)(0).X, listOfNewListOfNewFiguras(g)(0).Y)
                For i As Integer = 1 To listOfNewListOfNewFiguras(g).Count - 1
                    tmpFig.Segments.Add(New LineSegment(New Point(listOfNewListOfNewFiguras(g)(i).X, listOfNewListOfNewFiguras(g)(i).Y), True))
                Next
                mySerie.Figures.Add(tmpFig)

                Dim myVect As New _0_WPFLibrary.V000(New List(Of PathGeometry)(New PathGeometry() {mySerie}))
                Dim newElement As New PassElement(myVect, listIntForLayer, listCutTypeForLayer, listUtensileForLayer)
                ' The cut index is copied to each new aperture along with the cutting group, so
                ' the merged apertures keep the source settings.
                newElement.CutIndex = tempList(0).CutIndex
                For Each singleApertura As Apertura In newElement.Apertures
                    singleApertura.CuttingGroup = cuttingGroup
                    singleApertura.CutIndex = tempList(0).CutIndex
                Next

                VariabiliGlobali.MyPassP.PassElements.Add(newElement)

            Next

            DeselectAll()
            AggiornaInterfaccia()
            ' The canvas is cleared and every pass element is drawn again, so removed elements
            ' disappear and the new ones appear.
            CanvasPP.Children.Clear()
            For Each singlePassElement As PassElement In VariabiliGlobali.MyPassP.PassElements
                singlePassElement.Draw(CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height, True)
            Next
            AggiornaInterfaccia()
            AggiornaStatusBar()
        End If

    End Sub

    ''' <summary>
    ''' Merges paths automatically by grouping compatible elements on cut type, tool, cutting group
    ''' and cut index, then merging each group separately. With a selection, only selected elements
    ''' are considered, and at the end both the merged results and the selected elements that could
    ''' not be merged are selected. Without a selection, every pass element is considered and
    ''' nothing is reselected.
    ''' </summary>
    Private Sub UnioneTracciatiAutomatica()
        Dim mySelected As Boolean
        Dim tempList As New List(Of PassElement)
        ' Only elements whose first aperture has one of these five cut types can be merged.
        Dim listCutTypeOK As New List(Of ZenviTroClass.EnumClass.TypeOfCut) From {ZenviTroClass.EnumClass.TypeOfCut.Internal, ZenviTroClass.EnumClass.TypeOfCut.None, ZenviTroClass.EnumClass.TypeOfCut.prg, ZenviTroClass.EnumClass.TypeOfCut.ExternalAunite_Compensated, ZenviTroClass.EnumClass.TypeOfCut.ExternalAunite}
        Dim tempListOKUnione As New List(Of PassElement)
        Dim tempMultiList As List(Of List(Of PassElement))
        ' mySelected records which mode is active, because the selection is cleared before merging
        ' and is needed again at the end.
        If SelectedPassElements.Count > 0 Then
            mySelected = True
            For Each singleP As PassElement In SelectedPassElements
                If listCutTypeOK.Contains(singleP.Apertures(0).CutType) = True Then
                    'Verifica compatibilita
                    Dim okConfrontoTypeCode As Boolean
                    okConfrontoTypeCode = True
                    ' Every aperture after the first must match the first one's tool code and cut
                    ' type and must lie on layer 1; the first aperture's own layer is not tested.
                    ' An element with a single aperture always passes. Rejected elements go to
                    ' tempList so they can be reselected later.
                    For indexA As Integer = 1 To singleP.Apertures.Count - 1
                        If singleP.Apertures(indexA).UtensileCode <> singleP.Apertures(0).UtensileCode _
                           Or singleP.Apertures(indexA).CutType <> singleP.Apertures(0).CutType _
                           Or singleP.Apertures(indexA).Layer <> 1 Then
                            okConfrontoTypeCode = False
                        End If
                        If okConfrontoTypeCode = False Then
                            Exit For
                        End If
                    Next
                    If okConfrontoTypeCode = True Then
                        tempListOKUnione.Add(singleP)
                    Else
                        tempList.Add(singleP)
                    End If
                Else
                    tempList.Add(singleP)
                End If
            Next
        Else
            ' Without a selection, apertures must also share the first aperture's cutting group.
            ' Elements that fail are left as they are and are not tracked.
            For Each singleP As PassElement In VariabiliGlobali.MyPassP.PassElements
                If listCutTypeOK.Contains(singleP.Apertures(0).CutType) = True Then
                    'Verifica compatibilita
                    Dim okConfrontoTypeCode As Boolean
                    okConfrontoTypeCode = True
                    For indexA As Integer = 1 To singleP.Apertures.Count - 1
                        If singleP.Apertures(indexA).UtensileCode <> singleP.Apertures(0).UtensileCode _
                           Or singleP.Apertures(indexA).CutType <> singleP.Apertures(0).CutType _
                           Or singleP.Apertures(indexA).Layer <> 1 _
                           Or singleP.Apertures(indexA).CuttingGroup <> singleP.Apertures(0).CuttingGroup Then
                            okConfrontoTypeCode = False
                        End If
                        If okConfrontoTypeCode = False Then
                            Exit For
                        End If
                    Next
                    If okConfrontoTypeCode = True Then
                        tempListOKUnione.Add(singleP)
                    End If
                End If
            Next
        End If

        'tempList = nn ok
        'tempListOKUnione = ok

        tempMultiList = New List(Of List(Of PassElement))
        ' Each element is compared with the first member of each group on the first aperture's cut
        ' type, tool code and cutting group and on the element's CutIndex. A new group opens only
        ' when none matches, so each key has one group and each element lands in exactly one. For
        ' example, A and B with (Internal, T1, G1, 1) and C with (Internal, T2, G1, 1) give groups
        ' [A,B] and [C].
        For Each singleOKUnione As PassElement In tempListOKUnione
            Dim found As Boolean = False
            For indexO As Integer = 0 To tempMultiList.Count - 1
                If tempMultiList(indexO)(0).Apertures(0).CutType = singleOKUnione.Apertures(0).CutType And _
                  tempMultiList(indexO)(0).Apertures(0).UtensileCode = singleOKUnione.Apertures(0).UtensileCode And _
                  tempMultiList(indexO)(0).Apertures(0).CuttingGroup = singleOKUnione.Apertures(0).CuttingGroup And _
                  tempMultiList(indexO)(0).CutIndex = singleOKUnione.CutIndex Then
                    tempMultiList(indexO).Add(singleOKUnione)
                    found = True
                End If
            Next

            If found = False Then
                Dim tmpArray As New List(Of PassElement)
                tmpArray.Add(singleOKUnione)
                tempMultiList.Add(tmpArray)
            End If
        Next

        ' The selection is cleared before elements are replaced; when mySelected is True it is
        ' rebuilt below.
        DeselectAll()

        'unione
        For Each singleObjTempMultiList As List(Of PassElement) In tempMultiList

            ' Every group, including a one-element group, is flattened, passed to UnioneTracciati
            ' and rebuilt as new elements.
            Dim tempListPassElement As New List(Of PassElement)

            Dim cuttingGroup As String
            Dim cutIndex As String
            ' The cutting group and cut index come from the group's first member, and the grouping
            ' key makes every member share them.
            cuttingGroup = singleObjTempMultiList(0).Apertures(0).CuttingGroup
            cutIndex = singleObjTempMultiList(0).CutIndex
            For indexSelP As Integer = 0 To singleObjTempMultiList.Count - 1
                tempListPassElement.Add(singleObjTempMultiList(indexSelP))
            Next

            Dim listOfNewListOfNewFiguras As New List(Of List(Of Point))
            Dim listOfFigureToUnite As New List(Of List(Of Point))
            Dim futureNewFigure As New List(Of Point)

            For Each singlePassElement As PassElement In tempListPassElement
                For Each singleApertura As Apertura In singlePassElement.Apertures
                    For Each singleFigure As PathFigure In DirectCast(singleApertura.GeoDraw.Geometry, PathGeometry).Figures
                        futureNewFigure = New List(Of Point)
                        futureNewFigure.Add(singleFigure.StartPoint)
                        For indexSeg As Integer = 0 To singleFigure.Segments.Count - 1
                            futureNewFigure.Add(DirectCast(singleFigure.Segments(indexSeg), LineSegment).Point)
                        Next
                        listOfFigureToUnite.Add(futureNewFigure)
                    Next
                Next
            Next

            listOfNewListOfNewFiguras = UnioneTracciati(listOfFigureToUnite)


            ' Group members are removed from the pass before their merged replacements are added.
            For Each item As PassElement In tempListPassElement
                VariabiliGlobali.MyPassP.PassElements.Remove(item)
            Next

            Dim mySerie As New PathGeometry

            Dim listIntForLayer As New List(Of Short)
            Dim listCutTypeForLayer As New List(Of ZenviTroClass.EnumClass.TypeOfCut)
            Dim listUtensileForLayer As New List(Of String)
            listIntForLayer.Add(tempListPassElement(0).Apertures(0).Layer)
            listCutTypeForLayer.Add(tempListPassElement(0).Apertures(0).CutType)
            listUtensileForLayer.Add(tempListPassElement(0).Apertures(0).UtensileCode)


            ' Each returned chain becomes a one-figure element with the group's layer, cut type
            ' and tool. In selection mode, the new element is also selected.
            For g As Integer = 0 To listOfNewListOfNewFiguras.Count - 1
                mySerie = New PathGeometry
                Dim tmpFig As New PathFigure
                tmpFig.StartPoint = New Point(listOfNewListOfNewFiguras(g)(0).X, listOfNewListOfNewFiguras(g)(0).Y)
                For i As Integer = 1 To listOfNewListOfNewFiguras(g).Count - 1
                    tmpFig.Segments.Add(New LineSegment(New Point(listOfNewListOfNewFiguras(g)(i).X, listOfNewListOfNewFiguras(g)(i).Y), True))
                Next
                mySerie.Figures.Add(tmpFig)

                Dim myVect As New _0_WPFLibrary.V000(New List(Of PathGeometry)(New PathGeometry() {mySerie}))
                Dim newElement As New PassElement(myVect, listIntForLayer, listCutTypeForLayer, listUtensileForLayer)
                newElement.CutIndex = cutIndex
                VariabiliGlobali.MyPassP.PassElements.Add(newElement)
                For Each singleApertura As Apertura In newElement.Apertures
                    singleApertura.CuttingGroup = cuttingGroup
                    singleApertura.CutIndex = cutIndex
                Next

                If mySelected = True Then
                    newElement.isSelected = True
                    SelectedPassElements.Add(newElement)
                End If
            Next
        Next

        ' Selected elements that failed the compatibility checks were left unchanged. They are
        ' selected again so the selection covers them as well as the merged results.
        If mySelected = True Then
            For Each finoAAA As PassElement In tempList
                finoAAA.isSelected = True
                SelectedPassElements.Add(finoAAA)
            Next
        End If

        AggiornaInterfaccia()
        ' The whole canvas is redrawn from MyPassP so that removed and newly added elements show
        ' correctly.
        CanvasPP.Children.Clear()
        For Each singlePassElement As PassElement In VariabiliGlobali.MyPassP.PassElements
            singlePassElement.Draw(CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height, True)
        Next
        AggiornaInterfaccia()
        AggiornaStatusBar()
    End Sub


#End Region 'Unione Tracciati

End Class 'MainWindow
