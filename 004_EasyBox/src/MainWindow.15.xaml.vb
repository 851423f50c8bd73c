' Handles part of the main window's cutting-layout editing: it selects pass elements by cut type,
' cycles the click-selection mode buttons, checks whether the selected paths can be joined, and
' imports a DXF drawing as new pass elements on CanvasPP. LoadDXF and lstCutType_SelectionChanged
' share one numbering scheme for unknown colours: imported colours with no defined cut type get
' codes from 1001 upward, and the last 21 entries of lstCutType map back to those codes. All
' methods work on the shared MyPassP, SelectedPassElements, selectedElements and CanvasPP state,
' then refresh the UI through AggiornaInterfaccia and AggiornaStatusBar.
Imports System.CodeDom
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shell
Imports Microsoft.Win32
Imports VStudioClass

Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Restituisce True se tutti gli elementi selezionati hanno le medesime proprietà di taglio
    ''' </summary>
    Private Function OKperUnioneTracciati() As Boolean
        ' Joining needs at least two paths, so with zero or one selected element the answer is
        ' False before any property is compared.
        If SelectedPassElements.Count < 2 Then Return False

        ' The first aperture of the first selected element is the reference; every aperture of
        ' every selected element, including that first one, must match it.
        Dim mycuttype As EnumClass.TypeOfCut = SelectedPassElements(0).Apertures(0).CutType
        Dim mylayer As Integer = SelectedPassElements(0).Apertures(0).Layer
        Dim myutensile As String = SelectedPassElements(0).Apertures(0).UtensileCode
        Dim mycuttinggroup As String = SelectedPassElements(0).Apertures(0).CuttingGroup
        ' CutIndex is compared per element, not per aperture, but the check sits in the inner loop
        ' so it is repeated for each aperture.
        Dim myCutIndex As String = SelectedPassElements(0).CutIndex
        Dim Soluzione As Boolean = True

        For Each pe As PassElement In SelectedPassElements
            For Each ap As Apertura In pe.Apertures
                ' One differing property is enough: the inner loop exits here and the outer loop
                ' exits on the next check, so the first mismatch decides the result.
                If ap.UtensileCode <> myutensile Or ap.Layer <> mylayer Or ap.CutType <> mycuttype Or ap.CuttingGroup <> mycuttinggroup Or pe.CutIndex <> myCutIndex Then
                    Soluzione = False
                    Exit For
                End If
            Next
            If Soluzione = False Then Exit For
        Next
        Return Soluzione

    End Function


    ''' <summary>
    ''' Selects every pass element whose first aperture has the chosen cut type, then resets the
    ''' list so the same entry can be picked again.
    ''' </summary>
    Private Sub lstCutType_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstCutType.SelectionChanged

        ' sender is late-bound; the -1 guard also stops the handler's own reset to -1 at the end
        ' from running the selection again.
        If sender.selectedindex <> -1 Then
            If MyPassP IsNot Nothing Then
                DeselectAll()

                Dim ct As EnumClass.TypeOfCut
                ' The last 21 list items stand for cut codes from 1001 upward, as LoadDXF assigns
                ' them to unknown colours. Example: with 30 items the threshold is 30-1-21 = 8, so
                ' index 9 gives 1000+9-8 = 1001 and index 10 gives 1002.
                If lstCutType.SelectedIndex > lstCutType.Items.Count - 1 - 21 Then
                    If lstCutType.SelectedItem IsNot lstNone Then
                        ct = 1000 + lstCutType.SelectedIndex - (lstCutType.Items.Count - 1 - 21)
                    End If
                Else
                    ' Below the tail, the list index is used directly as the TypeOfCut value, so
                    ' the list order must follow the enum values.
                    ct = lstCutType.SelectedIndex
                End If

                ' Choosing lstNone selects nothing and only recolours every element with False; ct
                ' stays unassigned and unused in this case.
                If lstCutType.SelectedItem Is lstNone Then
                    For Each p As PassElement In MyPassP.PassElements
                        p.Recolor(False)
                    Next

                Else
                    For Each p As PassElement In MyPassP.PassElements
                        ' Elements with CutIndex -100 are never selected by cut type, even when
                        ' the type matches.
                        If p.Apertures(0).CutType = ct And p.CutIndex <> -100 Then
                            p.isSelected = True
                            SelectedPassElements.Add(p)
                        Else
                            p.isSelected = False
                        End If
                    Next

                    ' When nothing matches, the interface is refreshed and the method returns
                    ' early, skipping the canvas scan and the final reset of the selected index.
                    If SelectedPassElements.Count = 0 Then
                        For Each p As PassElement In MyPassP.PassElements
                            p.Recolor(False)
                        Next
                        AggiornaInterfaccia()
                        AggiornaStatusBar()
                        Exit Sub
                    End If

                    ' Only Image children of the canvas are matched to pass elements. Each image
                    ' is paired with the first element it contains, and only images of selected
                    ' elements go into selectedElements.
                    For Each elem As UIElement In CanvasPP.Children
                        If TypeOf elem Is Image Then
                            For Each pe As PassElement In MyPassP.PassElements
                                If UiElementContainsPassElement(pe, DrGr(elem)) Then
                                    If pe.isSelected Then
                                        selectedElements.Add(elem)
                                        pe.Recolor(True)
                                    Else
                                        pe.Recolor(True)
                                    End If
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
    ''' Advances one step in a four-state cycle each click: off, then precision small (click3 icon),
    ''' then medium (click2), then large (click1), then back to off (click0). Precision mode
    ''' disables cmdContainsInt, and leaving it enables the button again.
    ''' </summary>
    Private Sub cmdSingleClick_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSingleClick.Click
        ' IsChecked is a nullable Boolean; an unset value takes the Else branch, like False.
        If chkPrecisionSelection.IsChecked Then
            If rdbSmall.IsChecked Then
                rdbMedium.IsChecked = True
                rdbSmall.IsChecked = False
                rdbLarge.IsChecked = False
                imgSingleClick.Source = New BitmapImage(New Uri("immagini\click2.ico", UriKind.Relative))

            ElseIf rdbMedium.IsChecked Then
                rdbLarge.IsChecked = True
                rdbSmall.IsChecked = False
                rdbMedium.IsChecked = False
                imgSingleClick.Source = New BitmapImage(New Uri("immagini\click1.ico", UriKind.Relative))

            ElseIf rdbLarge.IsChecked Then
                rdbSmall.IsChecked = False
                rdbMedium.IsChecked = False
                rdbLarge.IsChecked = False
                chkPrecisionSelection.IsChecked = False
                cmdContainsInt.IsEnabled = True
                imgSingleClick.Source = New BitmapImage(New Uri("immagini\click0.ico", UriKind.Relative))

            End If
        Else
            chkPrecisionSelection.IsChecked = True
            cmdContainsInt.IsEnabled = False
            imgSingleClick.Source = New BitmapImage(New Uri("immagini\click3.ico", UriKind.Relative))
            rdbSmall.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Toggles between the contains and intersect modes and shows the matching icon.
    ''' </summary>
    Private Sub cmdContainsInt_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdContainsInt.Click
        If rdbContains.IsChecked Then
            rdbIntersect.IsChecked = True
            imgContainsInt.Source = New BitmapImage(New Uri("immagini\intersect.ico", UriKind.Relative))
        Else
            rdbContains.IsChecked = True
            imgContainsInt.Source = New BitmapImage(New Uri("immagini\contains.ico", UriKind.Relative))
        End If
    End Sub

    ''' <summary>
    ''' Builds a new pass layout from a DXF file: every imported entity becomes one PassElement with
    ''' one polyline figure, drawn on CanvasPP and selected as it is added.
    ''' </summary>
    Private Sub LoadDXF(ByVal nomefile As String)
        Dim myPathlg As PathFigure
        Dim myfile As New DXFDocument(nomefile)

        ' The layer dialog comes before any clearing, so cancelling it leaves the current layout
        ' and canvas as they were.
        If myfile.Layers.Count > 1 Then
            Dim LayerSelection As New frmDXFLayer
            LayerSelection.DXF = myfile
            LayerSelection.ShowDialog()
            If Not LayerSelection.OKPressed Then Exit Sub

        End If

        DeselectAll()
        MyPassP.PassElements.Clear()
        CanvasPP.Children.Clear()
        ListaColoriSconosciuti.Clear()

        Dim TmpPE As List(Of PathGeometry) = New List(Of PathGeometry)
        Dim tmpPG As PathGeometry
        Dim GrGr As _0_WPFLibrary.V000
        Dim cpStyles As List(Of Short) = New List(Of Short)
        Dim fsKind As List(Of EnumClass.TypeOfCut) = New List(Of EnumClass.TypeOfCut)
        Dim myToolsCodes As List(Of String) = New List(Of String)
        Dim myPP As PassElement
        ' GetMaxLayer is called after the pass elements are cleared, and this single value becomes
        ' the style of every element imported below.
        Dim myLayer As Integer = GetMaxLayer()


        ' The panel size is the drawing's bounds converted with ConvertUM, plus the borders on
        ' both sides.
        MyPassP.Width = ConvertUM(myfile.Um, myfile.Bounds.Width) + VSettings.LeftBorder + VSettings.RightBorder
        MyPassP.Height = ConvertUM(myfile.Um, myfile.Bounds.Height) + VSettings.TopBorder + VSettings.BottomBorder
        ' DeltaX and DeltaY move the drawing so its bounds start at the left and bottom borders.
        ' Example: Bounds.Left converting to 10 with LeftBorder 5 gives DeltaX = -5, so a point at
        ' 10 is placed at 5.
        Dim DeltaX As Double = VSettings.LeftBorder - ConvertUM(myfile.Um, myfile.Bounds.Left)
        Dim DeltaY As Double = VSettings.BottomBorder - ConvertUM(myfile.Um, myfile.Bounds.Top)


        lblMatHValue.Content = Format(MyPassP.Height, VSettings.FormatString)
        lblMatWValue.Content = Format(MyPassP.Width, VSettings.FormatString)
        CalcolaCanvasSize()
        ' DoEvents lets the dispatcher redraw the resized canvas before the entity loop runs.
        DoEvents(Me.Dispatcher)


        For A = 0 To myfile.Entities.Count - 1
            Dim entita As DXFEntitie = myfile.Entities(A)

            ' Troviamo il layer e vediamo se il layer è selezionato
            Dim layerEntita As DXFLayer = myfile.Layers.Find(Function(p) p.LayerName = entita.Layer)
            Dim intoImport As Boolean = True
            ' An entity whose layer is not in the layer list is still imported; only a found layer
            ' with ToImport False skips it.
            If layerEntita IsNot Nothing Then intoImport = layerEntita.ToImport
            If intoImport Then
                Select Case entita.EntitieType
                    ' Arcs, circles and ellipses arrive already as point lists and become chains
                    ' of straight segments. Circles and ellipses are closed figures; arcs and
                    ' lines are open.
                    Case "ARC"
                        myPathlg = New PathFigure
                        myPathlg.IsClosed = False
                        myPathlg.StartPoint = New Point(ConvertUM(myfile.Um, entita.Arc.Points(0).X) + DeltaX, ConvertUM(myfile.Um, entita.Arc.Points(0).Y) + DeltaY)
                        For i = 1 To entita.Arc.Points.Count - 1

                            Dim myLinSeg As System.Windows.Media.LineSegment = New System.Windows.Media.LineSegment(New Point(ConvertUM(myfile.Um, entita.Arc.Points(i).X) + DeltaX, ConvertUM(myfile.Um, entita.Arc.Points(i).Y) + DeltaY), True)
                            myPathlg.Segments.Add(myLinSeg)
                        Next


                    Case "LINE"
                        myPathlg = New PathFigure
                        myPathlg.IsClosed = False
                        myPathlg.StartPoint = New Point(ConvertUM(myfile.Um, entita.Line.StartPoint.X) + DeltaX, ConvertUM(myfile.Um, entita.Line.StartPoint.Y) + DeltaY)
                        Dim myLinSeg As System.Windows.Media.LineSegment = New System.Windows.Media.LineSegment(New Point(ConvertUM(myfile.Um, entita.Line.EndPoint.X) + DeltaX, ConvertUM(myfile.Um, entita.Line.EndPoint.Y) + DeltaY), True) 'disegna il segmento
                        myPathlg.Segments.Add(myLinSeg)                    'aggiunge il segmento alla figura

                    Case "POLYLINE"
                        myPathlg = New PathFigure
                        myPathlg.IsClosed = False
                        myPathlg.StartPoint = New Point(ConvertUM(myfile.Um, entita.PolyLine.Vertex(0).X) + DeltaX, ConvertUM(myfile.Um, entita.PolyLine.Vertex(0).Y) + DeltaY)
                        Dim distSeg As Double
                        Dim totdistanza As Double
                        For i = 1 To entita.PolyLine.Vertex.Count - 1
                            distSeg = Distanza(entita.PolyLine.Vertex(i), entita.PolyLine.Vertex(i - 1))
                            ' Short polyline steps are merged. A vertex is kept if its step is
                            ' longer than 0.1 mm, if the skipped length before it is over 0.5 mm,
                            ' or if the polyline has only two vertices. Example: steps of 0.2 mm
                            ' are each kept; steps of 0.05 mm are skipped until more than 0.5 mm
                            ' has built up, then the next vertex is kept and the total resets.
                            If distSeg > ConvertUM("mm", 0.1) Or totdistanza > ConvertUM("mm", 0.5) Or entita.PolyLine.Vertex.Count = 2 Then
                                totdistanza = 0
                                Dim myLinSeg As System.Windows.Media.LineSegment = New System.Windows.Media.LineSegment(New Point(ConvertUM(myfile.Um, entita.PolyLine.Vertex(i).X) + DeltaX, ConvertUM(myfile.Um, entita.PolyLine.Vertex(i).Y) + DeltaY), True)
                                myPathlg.Segments.Add(myLinSeg)
                            Else
                                totdistanza += distSeg
                            End If
                        Next
                        ' The merged figure is then replaced by what
                        ' EliminaPuntiIntermediLineeOrtogonali returns.
                        myPathlg = EliminaPuntiIntermediLineeOrtogonali(myPathlg)

                    Case "LWPOLYLINE"
                        myPathlg = New PathFigure
                        myPathlg.IsClosed = False
                        myPathlg.StartPoint = New Point(ConvertUM(myfile.Um, entita.LwPolyLine.Vertex(0).X) + DeltaX, ConvertUM(myfile.Um, entita.LwPolyLine.Vertex(0).Y) + DeltaY)
                        Dim distSeg As Double
                        Dim totdistanza As Double
                        For i = 1 To entita.LwPolyLine.Vertex.Count - 1
                            distSeg = Distanza(entita.LwPolyLine.Vertex(i), entita.LwPolyLine.Vertex(i - 1))
                            ' Same merging rule as for POLYLINE, applied to lightweight polyline
                            ' vertices.
                            If distSeg > ConvertUM("mm", 0.1) Or totdistanza > ConvertUM("mm", 0.5) Or entita.LwPolyLine.Vertex.Count = 2 Then
                                totdistanza = 0
                                Dim myLinSeg As System.Windows.Media.LineSegment = New System.Windows.Media.LineSegment(New Point(ConvertUM(myfile.Um, entita.LwPolyLine.Vertex(i).X) + DeltaX, ConvertUM(myfile.Um, entita.LwPolyLine.Vertex(i).Y) + DeltaY), True)
                                myPathlg.Segments.Add(myLinSeg)
                            Else
                                totdistanza += distSeg

                            End If
                        Next
                        myPathlg = EliminaPuntiIntermediLineeOrtogonali(myPathlg)

                    Case "CIRCLE"
                        myPathlg = New PathFigure
                        myPathlg.IsClosed = True
                        myPathlg.StartPoint = New Point(ConvertUM(myfile.Um, entita.Circle.Points(0).X) + DeltaX, ConvertUM(myfile.Um, entita.Circle.Points(0).Y) + DeltaY)
                        For i = 1 To entita.Circle.Points.Count - 1
                            Dim myLinSeg As System.Windows.Media.LineSegment = New System.Windows.Media.LineSegment(New Point(ConvertUM(myfile.Um, entita.Circle.Points(i).X) + DeltaX, ConvertUM(myfile.Um, entita.Circle.Points(i).Y) + DeltaY), True)
                            myPathlg.Segments.Add(myLinSeg)
                        Next


                    Case "ELLIPSE"
                        myPathlg = New PathFigure
                        myPathlg.IsClosed = True
                        myPathlg.StartPoint = New Point(ConvertUM(myfile.Um, entita.Ellipse.Points(0).X) + DeltaX, ConvertUM(myfile.Um, entita.Ellipse.Points(0).Y) + DeltaY)
                        For i = 1 To entita.Ellipse.Points.Count - 1
                            Dim myLinSeg As System.Windows.Media.LineSegment = New System.Windows.Media.LineSegment(New Point(ConvertUM(myfile.Um, entita.Ellipse.Points(i).X) + DeltaX, ConvertUM(myfile.Um, entita.Ellipse.Points(i).Y) + DeltaY), True)
                            myPathlg.Segments.Add(myLinSeg)
                        Next

                End Select

                ' dopo aver pre-processato il disegno controlliamo che non sia una geometria a 0 pts o cosa
                ' esempio tipico geometria di inizio - fine ciclo (senza enti; utile ai riscontri prog.)
                '-------------------------------------------------------------
                If myPathlg.Segments.Count > 1 OrElse (myPathlg.Segments.Count > 0 AndAlso Distanza(myPathlg.StartPoint, CType(myPathlg.Segments(0), System.Windows.Media.LineSegment).Point) > ConvertUM("mm", 0.01)) Then
                    tmpPG = New System.Windows.Media.PathGeometry
                    tmpPG.Figures.Add(myPathlg)
                    TmpPE = New List(Of System.Windows.Media.PathGeometry)
                    TmpPE.Add(tmpPG)
                    ' Each kept figure is wrapped in its own single-item geometry list, so one DXF
                    ' entity gives exactly one PassElement.
                    GrGr = New _0_WPFLibrary.V000(TmpPE)
                    cpStyles = New List(Of Short)
                    cpStyles.Add(myLayer)
                    ' A missing colour counts as black.
                    If entita.Color = "" Then
                        entita.Color = "#000000"
                    End If
                    ' The colour is rewritten to the string form of Hex2RGB's result, and that
                    ' form is what ListaColoriSconosciuti stores and compares.
                    entita.Color = Hex2RGB(entita.Color).ToString

                    Dim CT As EnumClass.TypeOfCut = ConvertColorCodeInTypeOfCut(Hex2RGB(entita.Color))
                    ' When unknown cut types are enabled, each distinct unmatched colour gets its
                    ' own code: the first is 1001, the second 1002, and a repeated colour reuses
                    ' its code. The list is cleared at the start of each import, so numbering
                    ' restarts from 1001.
                    If EBSetting.EnableUnknownCutType Then
                        If CT = EnumClass.TypeOfCut.NoDefinedYet Then
                            If ListaColoriSconosciuti.Contains(entita.Color) Then
                                CT = 1001 + ListaColoriSconosciuti.IndexOf(entita.Color)
                            Else
                                CT = 1001 + ListaColoriSconosciuti.Count
                                ListaColoriSconosciuti.Add(entita.Color)
                            End If
                        End If

                    End If
                    fsKind = New List(Of EnumClass.TypeOfCut)
                    fsKind.Add(CT)
                    myToolsCodes = New List(Of String)
                    ' The element gets the default tool for its cut type, so unknown-colour codes
                    ' are passed to GetToolDefaultPerTipoTaglio as well.
                    myToolsCodes.Add(GetToolDefaultPerTipoTaglio(CT))

                    myPP = New PassElement(GrGr, cpStyles, fsKind, myToolsCodes)
                    myPP.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                    Try
                        ' The DXF layer name becomes the aperture's cutting group; any exception
                        ' from this assignment is ignored and the element is still added.
                        myPP.Apertures(0).CuttingGroup = entita.Layer
                    Catch ex As Exception

                    End Try

                    ' and add this passelements to current passP
                    MyPassP.PassElements.Add(myPP)
                    ' This selects the last canvas child, so it relies on Draw having just added
                    ' this element's visual as the last child.
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False, True)
                    ' Yielding after each entity lets the canvas show elements as they are
                    ' imported.
                    DoEvents(Me.Dispatcher)
                End If
            End If

        Next
        ' The cut-type list is rebuilt after the import, so codes given to unknown colours can be
        ' offered for selection.
        AggiornacboSelectCutType()
        AggiornaInterfaccia()

    End Sub


End Class
