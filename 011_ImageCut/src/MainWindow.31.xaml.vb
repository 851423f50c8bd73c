' Handles part of the main window's work: it imports a DXF drawing onto the canvas as pass
' elements, and it lets the user move a figure's start point by clicking node adorners. It also
' records the last loaded path, applies the automatic-cycle mode, starts the first-cropmark
' positioning on the machine, and compares two line-only geometries point by point. LoadDXF fills
' MyPassP.PassElements and CanvasPP. AdornSelectePel and NodeClick both read
' SelectedPassElements(0) and selectedElement, so a node click edits the same geometry that drew
' its adorners.
Imports System.IO
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports VStudioClass
Imports VStudioClass.Utility
Imports VStudioClassFW4
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports dorvoNix
Imports _0_WPFLibrary
Imports _0_WPFLibrary.Convertitori
Imports System.Windows.Media
Imports System.Windows.Controls.Control
Imports System.Windows.TextElement
Imports System.Windows.Markup
Imports System.Windows.Ink
Imports SharpVectors.Renderers.Wpf
Imports System.Windows.Media.Animation

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Caricamenti DXF"
    ''' <summary>
    ''' If the drawing has more than one layer, a dialog lets the user choose which layers to
    ''' import. Cancelling returns before anything is cleared, so the current drawing stays on
    ''' screen.
    ''' </summary>
    Private Sub LoadDXF(ByVal nomefile As String)
        Dim dxf As New DXFDocument(nomefile)
        If dxf.Layers.Count > 1 Then
            Dim myform As New frmDXFLayer
            myform.DXF = dxf
            myform.ShowDialog()
            If Not myform.OKPressed Then Exit Sub
        End If
        ' The import replaces all current content. Clearing ListaColoriSconosciuti here means
        ' unknown-colour numbering restarts for each file.
        VariabiliGlobali.listaPosTeoricheCrocini.Clear()
        DeselectAll()
        MyPassP.PassElements.Clear()
        CanvasPP.Children.Clear()
        VariabiliGlobali.ListaColoriSconosciuti.Clear()

        Dim PathFig As PathFigure
        Dim PathSeg As PathSegment
        Dim NPG As PathGeometry
        Dim listanpg As New List(Of PathGeometry)
        Dim newGeo As _0_WPFLibrary.V000
        Dim listLayers As New List(Of Short)
        Dim listTypeOfCut As New List(Of EnumClass.TypeOfCut)
        Dim listTools As New List(Of String)
        Dim newElem As PassElement
        ' Every element imported from this file gets this same single layer value.
        Dim maxIndice = GetMaxLayer()
        ' The sheet size is the drawing's bounds, converted by ConvertUM from the drawing's unit,
        ' plus the borders. For example, a converted width of 100 with left and right borders of
        ' 10 gives a width of 120.
        MyPassP.Width = ConvertUM(dxf.Um, dxf.Bounds.Width) + VSettings.LeftBorder + VSettings.RightBorder
        MyPassP.Height = ConvertUM(dxf.Um, dxf.Bounds.Height) + VSettings.TopBorder + VSettings.BottomBorder
        ' These shifts move the bounds' Left onto LeftBorder and the bounds' Top onto
        ' BottomBorder. For example, a converted Left of -20 with LeftBorder 10 gives shiftx 30,
        ' so a point at x = -20 is drawn at x = 10.
        Dim shiftx As Double = (VSettings.LeftBorder - ConvertUM(dxf.Um, dxf.Bounds.Left))
        Dim shifty As Double = (VSettings.BottomBorder - ConvertUM(dxf.Um, dxf.Bounds.Top))
        lblMatHValue.Content = Format(MyPassP.Height, VSettings.FormatString)
        lblMatWValue.Content = Format(MyPassP.Width, VSettings.FormatString)
        CalcolaCanvasSize()
        ' Lets the UI apply the new canvas size before the entities are drawn one by one.
        DoEvents(Dispatcher)
        For i = 0 To dxf.Entities.Count - 1
            Dim ent = dxf.Entities(i)
            ' The layer is matched by reference. An entity whose layer is not in the list is
            ' imported anyway.
            Dim l = dxf.Layers.Find(Function(x) x Is ent.Layer)
            Dim tobeImport As Boolean = True
            If l IsNot Nothing Then tobeImport = l.ToImport
            If tobeImport Then
                ' Each entity type is turned into a figure made only of straight LineSegments.
                ' Arcs stay open, while circles and ellipses are marked closed. The casts to
                ' LineSegment further down depend on this.
                Select Case ent.EntitieType
                    Case "ARC"
                        PathFig = New PathFigure
                        PathFig.IsClosed = False
                        PathFig.StartPoint = New Point(ConvertUM(dxf.Um, ent.Arc.Points(0).X) + shiftx, ConvertUM(dxf.Um, ent.Arc.Points(0).Y) + shifty)
                        For j = 1 To ent.Arc.Points.Count - 1
                            PathSeg = New LineSegment(New Point(ConvertUM(dxf.Um, ent.Arc.Points(j).X) + shiftx, ConvertUM(dxf.Um, ent.Arc.Points(j).Y) + shifty), True)
                            PathFig.Segments.Add(PathSeg)
                        Next
                    Case "LINE"
                        PathFig = New PathFigure
                        PathFig.IsClosed = False
                        PathFig.StartPoint = New Point(ConvertUM(dxf.Um, ent.Line.StartPoint.X) + shiftx, ConvertUM(dxf.Um, ent.Line.StartPoint.Y) + shifty)
                        PathSeg = New LineSegment(New Point(ConvertUM(dxf.Um, ent.Line.EndPoint.X) + shiftx, ConvertUM(dxf.Um, ent.Line.EndPoint.Y) + shifty), True)
                        PathFig.Segments.Add(PathSeg)
                    Case "POLYLINE"
                        PathFig = New PathFigure
                        PathFig.IsClosed = False
                        PathFig.StartPoint = New Point(ConvertUM(dxf.Um, ent.PolyLine.Vertex(0).X) + shiftx, ConvertUM(dxf.Um, ent.PolyLine.Vertex(0).Y) + shifty)
                        ' Polyline vertices are thinned. A vertex is kept if its step from the
                        ' previous raw vertex is over 0.1 mm, if the skipped length accumulated
                        ' before it is over 0.5 mm, or if the polyline has just two vertices. For
                        ' example, with steps of 0.05 mm, vertices are skipped until the running
                        ' total exceeds 0.5 mm, which takes about eleven steps, and then one
                        ' vertex is kept. A vertex that falls inside a skipped run is not added,
                        ' and that includes the final one.
                        Dim dist As Double
                        Dim DistMem As Double = 0
                        For j = 1 To ent.PolyLine.Vertex.Count - 1
                            dist = Distanza(ent.PolyLine.Vertex(j), ent.PolyLine.Vertex(j - 1))
                            If dist > ConvertUM("mm", 0.1) Or DistMem > ConvertUM("mm", 0.5) Or ent.PolyLine.Vertex.Count = 2 Then
                                DistMem = 0
                                PathSeg = New LineSegment(New Point(ConvertUM(dxf.Um, ent.PolyLine.Vertex(j).X) + shiftx, ConvertUM(dxf.Um, ent.PolyLine.Vertex(j).Y) + shifty), True)
                                PathFig.Segments.Add(PathSeg)
                            Else
                                DistMem += dist
                            End If
                        Next
                        ' The figure returned by EliminaPuntiIntermediLineeOrtogonali replaces the
                        ' thinned figure.
                        PathFig = EliminaPuntiIntermediLineeOrtogonali(PathFig)
                    Case "LWPOLYLINE"
                        PathFig = New PathFigure
                        PathFig.IsClosed = False
                        PathFig.StartPoint = New Point(ConvertUM(dxf.Um, ent.LwPolyLine.Vertex(0).X) + shiftx, ConvertUM(dxf.Um, ent.LwPolyLine.Vertex(0).Y) + shifty)
                        Dim dist As Double
                        Dim DistMem As Double = 0
                        For j = 1 To ent.LwPolyLine.Vertex.Count - 1
                            dist = Distanza(ent.LwPolyLine.Vertex(j), ent.LwPolyLine.Vertex(j - 1))
                            ' Uses the same thinning as POLYLINE, but the accumulated skip limit
                            ' here is 1 mm instead of 0.5 mm.
                            If dist > ConvertUM("mm", 0.1) Or DistMem > ConvertUM("mm", 1) Or ent.LwPolyLine.Vertex.Count = 2 Then
                                DistMem = 0
                                PathSeg = New LineSegment(New Point(ConvertUM(dxf.Um, ent.LwPolyLine.Vertex(j).X) + shiftx, ConvertUM(dxf.Um, ent.LwPolyLine.Vertex(j).Y) + shifty), True)
                                PathFig.Segments.Add(PathSeg)
                            Else
                                DistMem += dist
                            End If
                        Next
                        PathFig = EliminaPuntiIntermediLineeOrtogonali(PathFig)
                    Case "CIRCLE"
                        PathFig = New PathFigure
                        PathFig.IsClosed = True
                        PathFig.StartPoint = New Point(ConvertUM(dxf.Um, ent.Circle.Points(0).X) + shiftx, ConvertUM(dxf.Um, ent.Circle.Points(0).Y) + shifty)
                        For j = 1 To ent.Circle.Points.Count - 1
                            PathSeg = New LineSegment(New Point(ConvertUM(dxf.Um, ent.Circle.Points(j).X) + shiftx, ConvertUM(dxf.Um, ent.Circle.Points(j).Y) + shifty), True)
                            PathFig.Segments.Add(PathSeg)
                        Next
                    Case "ELLIPSE"
                        PathFig = New PathFigure
                        PathFig.IsClosed = True
                        PathFig.StartPoint = New Point(ConvertUM(dxf.Um, ent.Ellipse.Points(0).X) + shiftx, ConvertUM(dxf.Um, ent.Ellipse.Points(0).Y) + shifty)
                        For j = 1 To ent.Ellipse.Points.Count - 1
                            PathSeg = New LineSegment(New Point(ConvertUM(dxf.Um, ent.Ellipse.Points(j).X) + shiftx, ConvertUM(dxf.Um, ent.Ellipse.Points(j).Y) + shifty), True)
                            PathFig.Segments.Add(PathSeg)
                        Next
                End Select
                ' Only figures with more than one segment are kept, or with one segment longer
                ' than 0.01 mm. This drops zero-length lines and point-like entities.
                If PathFig.Segments.Count > 1 OrElse (PathFig.Segments.Count = 1 AndAlso Distanza(PathFig.StartPoint, CType(PathFig.Segments(0), LineSegment).Point) > ConvertUM("mm", 0.01)) Then
                    NPG = New PathGeometry
                    NPG.Figures.Add(PathFig)
                    ' The lists are created fresh for each entity, so every PassElement owns its
                    ' own geometry, layer, cut-type and tool lists.
                    listanpg = New List(Of PathGeometry)
                    listanpg.Add(NPG)
                    newGeo = New _0_WPFLibrary.V000(listanpg)
                    listLayers = New List(Of Short)
                    listLayers.Add(maxIndice)
                    ' An empty colour defaults to black. ent.Color is then replaced by the string
                    ' form of Hex2RGB's result, and that string is the key used in
                    ' ListaColoriSconosciuti.
                    If ent.Color = "" Then ent.Color = "#000000"
                    ent.Color = FunzioniESub.Hex2RGB(ent.Color).ToString
                    Dim Typeofcuti As EnumClass.TypeOfCut = ConvertColorCodeInTypeOfCut(FunzioniESub.Hex2RGB(ent.Color))
                    ' When unknown cut types are enabled, each colour that maps to Unknown gets a
                    ' code of 1001 plus its first-appearance index in this file. For example, the
                    ' first new colour gets 1001 and the second gets 1002, and a repeat of the
                    ' first finds index 0 and gets 1001 again.
                    If ICSetting.EnableUnknownCutType AndAlso Typeofcuti = EnumClass.TypeOfCut.Unknown Then
                        If VariabiliGlobali.ListaColoriSconosciuti.Contains(ent.Color) Then
                            Typeofcuti = CType(1001 + VariabiliGlobali.ListaColoriSconosciuti.IndexOf(ent.Color), EnumClass.TypeOfCut)
                        Else
                            Typeofcuti = CType(1001 + VariabiliGlobali.ListaColoriSconosciuti.Count, EnumClass.TypeOfCut)
                            VariabiliGlobali.ListaColoriSconosciuti.Add(ent.Color)
                        End If
                    End If
                    listTypeOfCut = New List(Of EnumClass.TypeOfCut)
                    listTypeOfCut.Add(Typeofcuti)
                    listTools = New List(Of String)
                    listTools.Add(GetToolDefaultPerTipoTaglio(Typeofcuti))
                    newElem = New PassElement(newGeo, listLayers, listTypeOfCut, listTools, True, Nothing)
                    newElem.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                    ' Any exception while setting the cutting group is swallowed, so the element
                    ' is still added without it.
                    Try
                        newElem.Apertures(0).CuttingGroup = ent.Layer
                    Catch ex As Exception
                    End Try
                    MyPassP.PassElements.Add(newElem)
                    ' Selects the canvas child that was added last, which relies on Draw having
                    ' appended this element's visual to the end of CanvasPP.Children.
                    SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False, True)
                    DoEvents(Dispatcher)
                End If
            End If
        Next
        ' The cut-type selector is refreshed only after every entity is imported, so it can list
        ' all the new unknown-colour codes.
        AggiornacboSelectCutType()
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' The late-bound sender.info has the form "flag:figure:point", as built in AdornSelectePel. A
    ''' point index of -1 marks the red start-point node, and clicking it does nothing.
    ''' </summary>
    Private Sub NodeClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not sender.info.ToString.Contains(":-1") Then
            Dim isClosedFigure As Boolean
            ' The first branch below runs when the tag's flag is "False".
            If sender.info.ToString.ToUpper.Contains("FALSE:") Then isClosedFigure = True
            Dim spl() As String = sender.info.ToString.Split(":")
            Dim pointidx As Long = spl(2)
            Dim FigureIDX As Long = spl(1)
            Dim ap As Apertura = SelectedPassElements(0).Apertures(0)
            Dim pfr As PathFigure = CType(ap.GeoDrawVideo.Geometry, PathGeometry).Figures(FigureIDX)
            Dim pf As PathFigure = CType(ap.GeoDraw.Geometry, PathGeometry).Figures(FigureIDX)
            Dim plst As New List(Of Point)
            Dim pstP As New List(Of Point)
            If isClosedFigure Then
                ' In this branch only the node on the last segment is accepted, and the figure's
                ' direction is reversed. For example, start S with points P0, P1, P2 becomes start
                ' P2 with P1, P0, S.
                If pointidx <> pfr.Segments.Count - 1 Then Exit Sub
                For i = pfr.Segments.Count - 2 To 0 Step -1
                    plst.Add(New Point(CType(pfr.Segments(i), LineSegment).Point.X, CType(pfr.Segments(i), LineSegment).Point.Y))
                    pstP.Add(New Point(CType(pf.Segments(i), LineSegment).Point.X, CType(pf.Segments(i), LineSegment).Point.Y))
                Next
                plst.Add(New Point(pfr.StartPoint.X, pfr.StartPoint.Y))
                pstP.Add(New Point(pf.StartPoint.X, pf.StartPoint.Y))
                pfr.StartPoint = CType(pfr.Segments(pointidx), LineSegment).Point
                pf.StartPoint = CType(pf.Segments(pointidx), LineSegment).Point
            Else
                ' Rotates the points so the clicked one becomes the start and the figure also ends
                ' there. For example, start S with P0, P1, P2 and index 1 becomes start P1 with
                ' P2, P0, P1. The old StartPoint is not carried over, so the outline is only
                ' preserved when the last point equals the start.
                For i = pointidx + 1 To pfr.Segments.Count - 1
                    plst.Add(New Point(CType(pfr.Segments(i), LineSegment).Point.X, CType(pfr.Segments(i), LineSegment).Point.Y))
                    pstP.Add(New Point(CType(pf.Segments(i), LineSegment).Point.X, CType(pf.Segments(i), LineSegment).Point.Y))
                Next
                For i = 0 To pointidx - 1
                    plst.Add(New Point(CType(pfr.Segments(i), LineSegment).Point.X, CType(pfr.Segments(i), LineSegment).Point.Y))
                    pstP.Add(New Point(CType(pf.Segments(i), LineSegment).Point.X, CType(pf.Segments(i), LineSegment).Point.Y))
                Next
                pfr.StartPoint = CType(pfr.Segments(pointidx), LineSegment).Point
                pf.StartPoint = CType(pf.Segments(pointidx), LineSegment).Point
                plst.Add(New Point(pfr.StartPoint.X, pfr.StartPoint.Y))
                pstP.Add(New Point(pf.StartPoint.X, pf.StartPoint.Y))
            End If

            ' Both the display geometry (GeoDrawVideo) and the working geometry (GeoDraw) are
            ' rebuilt with the same indices, which assumes their figures have matching segment
            ' counts.
            pfr.Segments.Clear()
            pf.Segments.Clear()

            For i = 0 To plst.Count - 1
                pfr.Segments.Add(New LineSegment(plst(i), True))
            Next
            For i = 0 To pstP.Count - 1
                pf.Segments.Add(New LineSegment(pstP(i), True))
            Next
            ' The node adorners are rebuilt because their tags hold segment indices, and those
            ' indices changed with the new order.
            RimuoviNodeAdorner(selectedElement)
            AdornSelectePel()
        End If
    End Sub

    ''' <summary>
    ''' Removes only ICNodesAdorner instances from the element, leaving any other adorners in place.
    ''' Any exception is ignored, including when the element has no adorner layer.
    ''' </summary>
    Private Sub RimuoviNodeAdorner(ByVal el As System.Windows.UIElement)
        Try
            Dim AdornerLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(CType(el, Visual))
            Dim adornerArray() As Adorner = AdornerLayer.GetAdorners(el)
            If adornerArray IsNot Nothing Then
                For Each adr As Adorner In adornerArray
                    If TypeOf adr Is ImageCut.adorners.ICNodesAdorner Then
                        AdornerLayer.Remove(adr)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Places a red node at each figure's start and black nodes on segment endpoints, positioned
    ''' relative to the element's Canvas Left and Top. Each node's Click is wired to NodeClick.
    ''' </summary>
    Private Sub AdornSelectePel()
        Dim ap As Apertura = SelectedPassElements(0).Apertures(0)
        Dim AdornerLayer As Documents.AdornerLayer = System.Windows.Documents.AdornerLayer.GetAdornerLayer(selectedElement)
        Dim p3 As Point = New Point(Canvas.GetLeft(selectedElement), Canvas.GetTop(selectedElement))
        For i = 0 To (CType(ap.GeoDrawVideo.Geometry, PathGeometry)).Figures.Count - 1
            Dim pf As PathFigure = (CType(ap.GeoDrawVideo.Geometry, PathGeometry)).Figures(i)
            Dim isClosed As Boolean = Not (FiguraNonChiusa(pf))
            Dim ada2 = New adorners.ICNodesAdorner(selectedElement, isClosed & ":" & i & ":-1", _
                     New Point(pf.StartPoint.X - p3.X, pf.StartPoint.Y - p3.Y), _
                    New System.Windows.Media.SolidColorBrush(Colors.Red))
            AdornerLayer.Add(ada2)
            AddHandler ada2.Click, AddressOf NodeClick
            Dim valido As Boolean
            For ii = 0 To pf.Segments.Count - 1
                valido = False
                Select Case ii
                    ' The first and last segment points are compared with the StartPoint, and
                    ' middle points are compared with their neighbours. A node is shown only if a
                    ' gap is over 12, so dense curves do not fill up with nodes. A single-segment
                    ' figure matches the first case.
                    Case 0, pf.Segments.Count - 1
                        If Distanza(pf.StartPoint, CType(pf.Segments(ii), LineSegment).Point) > 12 Then valido = True
                    Case Else
                        If Distanza(CType(pf.Segments(ii - 1), LineSegment).Point, CType(pf.Segments(ii), LineSegment).Point) > 12 Or _
                            Distanza(CType(pf.Segments(ii), LineSegment).Point, CType(pf.Segments(ii + 1), LineSegment).Point) > 12 Then valido = True
                End Select
                If valido Then
                    Dim p As Point = New Point(CType(pf.Segments(ii), LineSegment).Point.X - p3.X, CType(pf.Segments(ii), LineSegment).Point.Y - p3.Y)
                    ada2 = New adorners.ICNodesAdorner(selectedElement, isClosed & ":" & i & ":" & ii, _
                         p, New System.Windows.Media.SolidColorBrush(Colors.Black))
                    AdornerLayer.Add(ada2)
                    AddHandler ada2.Click, AddressOf NodeClick
                End If
            Next
        Next
    End Sub
    Private Sub mnuItemStartingPoint_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles mnuItemStartingPoint.Click
    End Sub
#End Region
    ''' <summary>
    ''' Creates the folder if needed and overwrites LastLoaded.Dat with the given path.
    ''' </summary>
    Private Sub RegistraLastLoaded(ByVal p As String)
        IO.Directory.CreateDirectory(VSettings.DataRecordingPath)
        IO.File.WriteAllText(VSettings.DataRecordingPath & "\LastLoaded.Dat", p)
    End Sub

    Private Sub cboAutoMode_SelectionChanged(ByVal sender As Object, ByVal e As Controls.SelectionChangedEventArgs) Handles cboAutoMode.SelectionChanged
        ' The combo's SelectedIndex is stored directly as the mode, so the item order must match
        ' the ModoCicloAutomatico values.
        VariabiliGlobali.ModoCicloAuto = cboAutoMode.SelectedIndex
        If VariabiliGlobali.ModoCicloAuto = EnumClass.ModoCicloAutomatico.MacchinaPadPassepartout Then
            AttivaLetturaBordi(False, False)
        End If
    End Sub

    ''' <summary>
    ''' The click is ignored while a reading or the automatic cycle is running.
    ''' SettingFirstCropmarkPosition becomes True only after every step succeeds, and every failure
    ''' path sets it back to False.
    ''' </summary>
    Private Sub mnuItemFirstCropmarkPosition_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles mnuItemFirstCropmarkPosition.Click
        If VariabiliGlobali.letturaInCorso Then Exit Sub
        If VariabiliGlobali.CicloAutoOn Then Exit Sub
        Connection.Connessione()
        If Connection.RisultatoConnessione = 1 Then
            Try
                Machine = New MachineModel
                OutCommand(Chr(16))
                AzzeramentoAssi()
                SetVelocità(EnumClass.Velocità.Veloce, EnumClass.TipoTratto.Veloce, 0)
                ' Because CicloAutoOn was found false at the top of this method, this condition
                ' holds here and the move runs.
                If Not (VariabiliGlobali.CicloAutoOn And VariabiliGlobali.ICSetting.AutoStartReading) Then FunzioniMacchina.GoToPosition(New Point(0, 0), -10000)
                PadON()
                Dim uri As New Uri("immagini\CamOFF.ico", UriKind.Relative)
                ImageCam.Source = New Imaging.BitmapImage(uri)
                cmdStartWebCam.Tag = "ON"
                DoEvents(Dispatcher)
                Process.Start(My.Application.Info.DirectoryPath & "\cam\webcam.exe")
                FunzioniMacchina.MessageToWebCamApp(SharedLingua.MLingua(17, "Posizionarsi sul primo crocino"))
                lblMess.Visibility = Visibility.Hidden
                tmrFrecce.Start()
                VariabiliGlobali.SettingFirstCropmarkPosition = True
            Catch ex As CNCException
                ' Machine errors are shown in the emergency dialog and appended to Emergency.log.
                ' Any other exception only clears the flag.
                Dim myEmergenza As New frmEmergenza
                myEmergenza.Mess = ex.Description
                myEmergenza.ShowDialog()
                File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
                VariabiliGlobali.SettingFirstCropmarkPosition = False
            Catch ex As Exception
                VariabiliGlobali.SettingFirstCropmarkPosition = False
            End Try
        Else
            ' When the connection result is not 1, the CNC is re-initialised and positioning does
            ' not start.
            beldenoISOClass.InitCnc()
            VariabiliGlobali.SettingFirstCropmarkPosition = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when both geometries match exactly, using plain Double equality. The
    ''' checks run in order: figure count, segment counts, start points, then every segment point.
    ''' The count checks come first so the later loops cannot index past the end of the other
    ''' geometry. Segments are cast to LineSegment, so both geometries must be line-only. For
    ''' example, a start point differing by 0.001 gives False.
    ''' </summary>
    Private Function UgualePrecedenteGeometria(NPG As System.Windows.Media.PathGeometry, NPGPREV As System.Windows.Media.PathGeometry) As Boolean
        If NPG.Figures.Count <> NPGPREV.Figures.Count Then
            Return False
        Else
            For i = 0 To NPG.Figures.Count - 1
                If NPG.Figures(i).Segments.Count <> NPGPREV.Figures(i).Segments.Count Then Return False
            Next
            For i = 0 To NPG.Figures.Count - 1
                If NPG.Figures(i).StartPoint.X <> NPGPREV.Figures(i).StartPoint.X Or NPG.Figures(i).StartPoint.Y <> NPGPREV.Figures(i).StartPoint.Y Then Return False
            Next
            For i = 0 To NPG.Figures.Count - 1
                For j = 0 To NPG.Figures(i).Segments.Count - 1
                    If CType(NPG.Figures(i).Segments(j), LineSegment).Point.X <> CType(NPGPREV.Figures(i).Segments(j), LineSegment).Point.X Or CType(NPG.Figures(i).Segments(j), LineSegment).Point.Y <> CType(NPGPREV.Figures(i).Segments(j), LineSegment).Point.Y Then Return False
                Next
            Next
            Return True
        End If
    End Function
End Class
