Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Printing
Imports VStudioClass
Imports VariabiliGlobali
Imports System.Windows.Xps
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes
Imports System.Windows.Ink
Imports _0_WPFLibrary
Partial Public Class MainWindow
    Inherits System.Windows.Window


#Region "Salva Selected"
    ''' <summary>
    ''' Writes the mat header and only the currently selected pass elements to an XML file through a
    ''' DataSet, with one single-row table per object. For element k the tables are added in a fixed
    ''' order: PassElement-k-, then Template-k-, then Apertura-k-0 onward. carica relies on that
    ''' order, because it finds each element's apertures by their table position and not by name.
    ''' </summary>
    Private Sub SalvaSelected(ByVal path As String)
        MyPassP.isBox = True
        MyPassP.Notes = txtNotes.Text
        ' The mat's own Path is left unchanged when saving to a file whose name ends in
        ' apppass.vds, but the Path column below still records the target path in every case.
        If Not path.ToLower.EndsWith("apppass.vds") Then
            MyPassP.Path = path
        End If

        Dim myDataSet As New DataSet()
        Dim passTable As New DataTable()
        passTable.TableName = "Passepartout"
        myDataSet.Tables.Add(passTable)
        passTable.Columns.Add("width")
        passTable.Columns.Add("Height")
        passTable.Columns.Add("Notes")
        passTable.Columns.Add("Path")
        passTable.Columns.Add("UM")
        passTable.Columns.Add("IsBox")
        passTable.Columns.Add("IsFloat")
        passTable.Columns.Add("Floats")
        passTable.Columns.Add("FaceDownCut")
        passTable.Columns.Add("Info")
        passTable.Rows.Add()
        ' Str writes the number with a period as decimal separator whatever the culture, so 50.5
        ' becomes " 50.5" with a leading space for the sign. carica reads it back with Val, which
        ' skips the space.
        passTable.Rows(0).Item("width") = Str(MyPassP.Width)
        passTable.Rows(0).Item("height") = Str(MyPassP.Height)
        passTable.Rows(0).Item("Notes") = MyPassP.Notes
        passTable.Rows(0).Item("Path") = path
        passTable.Rows(0).Item("UM") = VSettings.UM
        passTable.Rows(0).Item("IsBox") = MyPassP.isBox
        passTable.Rows(0).Item("IsFloat") = MyPassP.isFloat

        ' Each float string is followed by a "#", so two floats A and B give "A#B#". carica splits
        ' on "#" and drops the last, empty, piece.
        Dim floats As String = ""
        For i As Integer = 0 To MyPassP.Floats.Count - 1
            floats = floats & MyPassP.Floats(i).ToStringFormat() & "#"
        Next
        passTable.Rows(0).Item("Floats") = floats
        passTable.Rows(0).Item("FaceDownCut") = MyPassP.FaceDownCut
        passTable.Rows(0).Item("Info") = MyPassP.Info

        ' pelId numbers the saved elements 0, 1, 2 and so on in selection order. It is part of
        ' every table name of that element, which keeps the names unique in the DataSet.
        Dim pelId As Integer = 0
        For Each pel As PassElement In SelectedPassElements
            Dim pelTable As New DataTable()
            ' The loader recognises this table only by the substring "PassElement" in its name.
            pelTable.TableName = "PassElement-" & pelId & "-"
            myDataSet.Tables.Add(pelTable)
            pelTable.Columns.Add("PelId")
            pelTable.Columns.Add("Name")
            pelTable.Columns.Add("OriginalTopSize")
            pelTable.Columns.Add("OriginalBottomSize")
            pelTable.Columns.Add("OriginalPosition")
            pelTable.Columns.Add("TemplateCode")
            pelTable.Columns.Add("Position")
            pelTable.Columns.Add("Acceleration")
            pelTable.Columns.Add("Speed")
            pelTable.Columns.Add("LiftBlade")
            pelTable.Columns.Add("MyType")
            pelTable.Columns.Add("TopBoundsReal")
            pelTable.Columns.Add("BottomBoundsReal")
            pelTable.Columns.Add("Groups")
            pelTable.Columns.Add("VMirrored")
            pelTable.Columns.Add("OMirrored")
            pelTable.Columns.Add("NumeroAperture")
            pelTable.Columns.Add("RotationAngle")
            pelTable.Columns.Add("CutIndex")
            pelTable.Columns.Add("VCutAlignment")
            pelTable.Columns.Add("OvalOvercut")
            pelTable.Rows.Add()
            pelTable.Rows(0).Item("PelID") = pelId
            pelTable.Rows(0).Item("Name") = pel.Name
            ' Sizes, positions and bounds are stored as XAML text so that carica can rebuild the
            ' objects with CaricaESalva.ParseXaml.
            pelTable.Rows(0).Item("OriginalTopSize") = XamlWriter.Save(pel.OriginalTopSize)
            pelTable.Rows(0).Item("OriginalBottomSize") = XamlWriter.Save(pel.OriginalBottomSize)
            pelTable.Rows(0).Item("OriginalPosition") = XamlWriter.Save(pel.OriginalPosition)
            pelTable.Rows(0).Item("TemplateCode") = pel.TemplateCode
            pelTable.Rows(0).Item("Position") = XamlWriter.Save(pel.Position)
            pelTable.Rows(0).Item("Acceleration") = pel.Acceleration
            pelTable.Rows(0).Item("Speed") = pel.Speed
            pelTable.Rows(0).Item("LiftBlade") = pel.LiftBlade
            pelTable.Rows(0).Item("MyType") = pel.MyType
            pelTable.Rows(0).Item("TopBoundsReal") = XamlWriter.Save(pel.TopBoundsreal)
            pelTable.Rows(0).Item("BottomBoundsReal") = XamlWriter.Save(pel.bottomBoundsreal)
            ' Group numbers are joined with ";", so groups 3 and 7 become "3;7". An empty list
            ' gives "", which carica turns back into an empty list through its catch.
            pelTable.Rows(0).Item("Groups") = String.Join(";", pel.Groups.ConvertAll(Function(i As Integer) i.ToString()).ToArray())
            pelTable.Rows(0).Item("VMirrored") = pel.VMirrored
            pelTable.Rows(0).Item("OMirrored") = pel.OMirrored
            ' Only the aperture count is stored here; it tells carica how many Apertura tables
            ' follow the Template table of this element.
            pelTable.Rows(0).Item("NumeroAperture") = pel.Apertures.Count
            pelTable.Rows(0).Item("RotationAngle") = Str(pel.RotationAngle)
            pelTable.Rows(0).Item("CutIndex") = pel.CutIndex
            pelTable.Rows(0).Item("VCutAlignment") = pel.VCutAlignment
            pelTable.Rows(0).Item("OvalOvercut") = pel.OvalOvercut

            ' The template table sits between the element table and its aperture tables, and
            ' salvaCase fills it. carica skips exactly this one table, using an offset of +2 from
            ' the element table.
            Dim templateTable As New DataTable()
            templateTable.TableName = "Template-" & pelId & "-"
            myDataSet.Tables.Add(templateTable)
            CaricaESalva.salvaCase(templateTable, pel, pelId)

            Dim apId As Integer = 0
            For Each ap As Apertura In pel.Apertures
                Dim apTable As New DataTable()
                apTable.TableName = "Apertura-" & pelId & "-" & apId
                myDataSet.Tables.Add(apTable)
                apTable.Columns.Add("PelID")
                apTable.Columns.Add("GeoDraw")
                apTable.Columns.Add("GeoDrawVideo")
                apTable.Columns.Add("Layer")
                apTable.Columns.Add("CutType")
                apTable.Columns.Add("UtensileCode")
                apTable.Columns.Add("Number")
                apTable.Columns.Add("CuttingGroup")
                apTable.Rows.Add()
                apTable.Rows(0).Item("PelID") = pelId
                apTable.Rows(0).Item("GeoDraw") = XamlWriter.Save(ap.GeoDraw)
                apTable.Rows(0).Item("GeoDrawVideo") = XamlWriter.Save(ap.GeoDrawVideo)
                apTable.Rows(0).Item("Layer") = ap.Layer
                ' The cut type is stored as its integer value and assigned back from that integer
                ' on load.
                apTable.Rows(0).Item("CutType") = CInt(ap.CutType)
                apTable.Rows(0).Item("UtensileCode") = ap.UtensileCode
                apTable.Rows(0).Item("Number") = ap.Number
                apTable.Rows(0).Item("CuttingGroup") = ap.CuttingGroup
                apId += 1
            Next
            pelId += 1
        Next

        ' WriteXml writes every table built above to the file at path.
        myDataSet.WriteXml(path)
    End Sub
#End Region

#Region "carica"
    ''' <summary>
    ''' Loads a file written by SalvaSelected. The Passepartout row restores the mat, then every
    ''' PassElement table becomes a new element that is added to MyPassP.PassElements and drawn at
    ''' once on CanvasPP. Optional columns are read inside Try blocks, so a missing column or an
    ''' unconvertible value falls back to a default instead of stopping the load.
    ''' </summary>
    Private Sub carica(ByVal path As String)
        RegistraLastLoaded(path)
        ' Deserialization from path.

        Dim myDataSet As DataSet = New DataSet()
        ' The schema is read or inferred from the same file first, so the tables and columns exist
        ' before ReadXml fills them.
        myDataSet.ReadXmlSchema(path)
        myDataSet.ReadXml(path)

        MyPassP.Floats.Clear()
        ' The comma is turned into a period before Val, because Val only accepts a period. "50,5"
        ' becomes 50.5, while Val("50,5") alone would give 50.
        MyPassP.Width = Val(myDataSet.Tables.Item("Passepartout").Rows(0).Item("width").ToString.Replace(",", "."))
        MyPassP.Height = Val(myDataSet.Tables.Item("Passepartout").Rows(0).Item("Height").ToString.Replace(",", "."))

        MyPassP.Notes = myDataSet.Tables.Item("Passepartout").Rows(0).Item("Notes")
        MyPassP.Path = path
        MyPassP.UnitOfMeasure = myDataSet.Tables.Item("Passepartout").Rows(0).Item("UM")

        Try
            MyPassP.isBox = CBool(myDataSet.Tables.Item("Passepartout").Rows(0).Item("IsBox"))
        Catch ex As Exception
            MyPassP.isBox = False
        End Try
        Try
            MyPassP.isFloat = CBool(myDataSet.Tables.Item("Passepartout").Rows(0).Item("IsFloat"))
        Catch ex As Exception
            MyPassP.isFloat = False
        End Try

        Try
            ' The saved string ends with "#", so "A#B#" splits into three parts and the loop up to
            ' Count - 2 takes only A and B. An empty string gives one part and no float. If any
            ' part fails in the FloatMat constructor, the catch empties the list so no partial
            ' float set is kept.
            Dim floats() As String = myDataSet.Tables.Item("Passepartout").Rows(0).Item("Floats").ToString.Split("#")
            For i = 0 To floats.Count - 2
                Dim f As New VStudioClass.FloatMat(floats(i))
                MyPassP.Floats.Add(f)
            Next


        Catch ex As Exception
            MyPassP.Floats.Clear()
        End Try

        Try
            MyPassP.FaceDownCut = CBool(myDataSet.Tables.Item("Passepartout").Rows(0).Item("FaceDownCut"))
        Catch ex As Exception
            MyPassP.FaceDownCut = False
        End Try

        MyPassP.Info = path

        lblMatHValue.Content = MyPassP.Height
        lblMatWValue.Content = MyPassP.Width

        txtNotes.Text = MyPassP.Notes
        ' The canvas is sized from the newly read Width and Height before any element is drawn on
        ' it.
        CalcolaCanvasSize()

        ' countpass equals the index of the current table in myDataSet.Tables, because it is
        ' increased for every table and not only for element tables.
        Dim countpass As Integer = 0
        For Each table As DataTable In myDataSet.Tables


            ' Only element tables are handled directly; Template and Apertura tables are reached
            ' through their position relative to the element table.
            If table.TableName.Contains("PassElement") Then

                Dim pel As New PassElement

                pel.OriginalTopSize = CaricaESalva.ParseXaml(table.Rows(0).Item("OriginalTopSize"))
                pel.OriginalBottomSize = CaricaESalva.ParseXaml(table.Rows(0).Item("OriginalBottomSize"))
                pel.OriginalPosition = CaricaESalva.ParseXaml(table.Rows(0).Item("OriginalPosition"))

                pel.TemplateCode = table.Rows(0).Item("TemplateCode")
                pel.Position = CaricaESalva.ParseXaml(table.Rows(0).Item("Position"))

                pel.Acceleration = table.Rows(0).Item("Acceleration")
                pel.Speed = table.Rows(0).Item("Speed")
                pel.LiftBlade = table.Rows(0).Item("LiftBlade")
                pel.MyType = table.Rows(0).Item("MyType")
                pel.TopBoundsreal = CaricaESalva.ParseXaml(table.Rows(0).Item("TopBoundsReal"))
                pel.bottomBoundsreal = CaricaESalva.ParseXaml(table.Rows(0).Item("BottomBoundsReal"))

                ' Same comma-to-period conversion as Width, applied to the angle that was saved
                ' with Str.
                pel.RotationAngle = Val(table.Rows(0).Item("RotationAngle").ToString.Replace(",", "."))
                Try
                    pel.CutIndex = CInt(table.Rows(0).Item("CutIndex"))
                Catch ex As Exception
                    pel.CutIndex = 0
                End Try

                Try
                    pel.VCutAlignment = table.Rows(0).Item("VCutAlignment")
                Catch ex As Exception
                    pel.VCutAlignment = False
                End Try

                Try
                    ' "3;7" becomes the list {3, 7}. An empty string fails in CInt, and the catch
                    ' sets an empty list.
                    pel.Groups = Split(table.Rows(0).Item("Groups"), ";").ToList.ConvertAll(Function(i As String) CInt(i))
                Catch ex As Exception
                    pel.Groups = New List(Of Integer)
                End Try

                Try
                    pel.OvalOvercut = table.Rows(0).Item("OvalOvercut")
                Catch ex As Exception
                    ' The fallback is whatever ConvertUM returns for 50 in mm.
                    pel.OvalOvercut = FunzioniGeneriche.ConvertUM("mm", 50)
                End Try

                Try
                    pel.Name = table.Rows(0).Item("Name")
                Catch ex As Exception
                    pel.Name = ""
                End Try

                pel.VMirrored = table.Rows(0).Item("VMirrored")
                pel.OMirrored = table.Rows(0).Item("OMirrored")

                Dim nApert As Integer = table.Rows(0).Item("NumeroAperture")
                Dim pathGeometries As New List(Of System.Windows.Media.PathGeometry)
                ' Apertures follow the element table after exactly one Template table, so they
                ' occupy indices countpass + 2 to countpass + 1 + nApert. For example, if element
                ' 0 is at index 1 with two apertures, its apertures are tables 3 and 4, element 1
                ' is table 5, and its apertures start at 7.
                For a As Integer = countpass + 2 To countpass + 2 + nApert - 1
                    Dim ap As New Apertura


                    Dim linqtable As DataTable = myDataSet.Tables.Item(a)

                    ap.GeoDraw = CaricaESalva.ParseXaml(linqtable.Rows(0).Item("GeoDraw"))
                    ap.GeoDrawVideo = CaricaESalva.ParseXaml(linqtable.Rows(0).Item("GeoDrawVideo"))
                    ' Both geometries read from XAML are passed through ToLineSegment before use.
                    ap.GeoDraw.Geometry = TrasformGeo.ToLineSegment(ap.GeoDraw.Geometry)
                    ap.GeoDrawVideo.Geometry = TrasformGeo.ToLineSegment(ap.GeoDrawVideo.Geometry)

                    ap.Layer = linqtable.Rows(0).Item("Layer")
                    ap.CutType = linqtable.Rows(0).Item("CutType")
                    ap.UtensileCode = Utility.ConvertiToolCode(linqtable.Rows(0).Item("UtensileCode"))
                    ap.Number = linqtable.Rows(0).Item("Number")
                    Try
                        ap.CuttingGroup = linqtable.Rows(0).Item("CuttingGroup")
                    Catch ex As Exception
                        ap.CuttingGroup = ""
                    End Try

                    ' Each aperture geometry is also gathered in pathGeometries, which CaricaCase
                    ' receives to rebuild the V000 template.
                    pel.Apertures.Add(ap)

                    Dim pg As System.Windows.Media.PathGeometry
                    pg = ap.GeoDraw.Geometry
                    pathGeometries.Add(pg)
                Next

                ' Only template code V000 has its template rebuilt from the saved data and these
                ' geometries.
                If pel.TemplateCode = "V000" Then
                    CaricaESalva.CaricaCase(pel, myDataSet, pathGeometries, table)
                End If

                'TEST ADATTAMENTO
                If pel.ObjTemplate.distances.count = 1 AndAlso pel.ObjTemplate.distances(0) = 0 Then
                    ' A list holding just one distance equal to 0 is treated as having no
                    ' distances and is emptied.
                    pel.ObjTemplate.distances.clear()
                End If

                MyPassP.PassElements.Add(pel)
                Dim idlayers As New List(Of Short)
                Dim utensilelist As New List(Of VStudioClass.EnumClass.TypeOfCut)
                Dim toollist As New List(Of String)
                idlayers.Clear()
                utensilelist.Clear()
                toollist.Clear()
                ' The loop reads Apertures by the index range of ObjTemplate.pathgeo, so it
                ' expects at least as many apertures as template geometries.
                For i22 As Integer = 0 To pel.ObjTemplate.pathgeo.count - 1
                    idlayers.Add(CShort(pel.Apertures(i22).layer))
                    utensilelist.Add(pel.Apertures(i22).CutType)
                    toollist.Add(pel.Apertures(i22).UtensileCode)
                Next


                ' The element is coloured and then drawn with the mat size. DoEvents then lets the
                ' dispatcher render before the next element, so elements appear one by one while a
                ' long file loads.
                pel.redrawWithColor(CanvasPP, MyPassP.Width, MyPassP.Height)

                pel.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, False)
                DoEvents(Me.Dispatcher)

            End If

            countpass += 1

        Next
        ' The cut-type combo is refreshed once, after all elements are loaded.
        AggiornacboSelectCutType()

    End Sub
#End Region


#Region "DOEVENTS"
    ''' <summary>
    ''' Invoke waits until the empty handler has run at Background priority, which is below Render
    ''' and Input. All pending layout, render and input work queued ahead of it is therefore
    ''' processed first.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As Dispatcher)
        dispatch.Invoke(DispatcherPriority.Background, New Action(AddressOf DoEventsHandler))
    End Sub

    ''' <summary>
    ''' Its body does no work; only the queuing of the call and the wait for it matter.
    ''' </summary>
    Private Shared Sub DoEventsHandler()
        ' nothing required
    End Sub
#End Region

#Region "----- Canvas Event-----"

    ''' <summary>
    ''' While the left button is held after a press on bare canvas (ClickatoNelVuoto), the rubber
    ''' band is resized from startpoint to the cursor. Abs gives the size and Min gives the top-left
    ''' corner, so dragging in any direction works: start (100, 80) and cursor (40, 120) give left
    ''' 40, top 80, width 60, height 40.
    ''' </summary>
    Private Sub CanvasPP_MouseMove(sender As Object, e As MouseEventArgs) Handles CanvasPP.MouseMove
        If e.LeftButton = MouseButtonState.Pressed And Not (CanvasPP.IsMouseCaptured) And ClickatoNelVuoto = True Then

            ' This flag tells CanvasPP_MouseLeftButtonUp that a box was drawn, so a click without
            ' movement does no box selection.
            DisegnatoRettangolo = True
            selrec.Height = Math.Abs(e.GetPosition(CanvasPP).Y - startpoint.Y)
            selrec.Width = Math.Abs(e.GetPosition(CanvasPP).X - startpoint.X)
            selrec.Stroke = New SolidColorBrush(Colors.White)
            selrec.StrokeThickness = 2D
            selrec.Fill = New SolidColorBrush(Colors.LightCoral)
            selrec.Opacity = 0.3
            ' Removing before adding keeps a single copy of selrec and places it last in Children,
            ' so it is drawn on top of the images.
            CanvasPP.Children.Remove(selrec)
            CanvasPP.Children.Add(selrec)
            Canvas.SetLeft(selrec, Math.Min(startpoint.X, e.GetPosition(CanvasPP).X))
            Canvas.SetTop(selrec, Math.Min(startpoint.Y, e.GetPosition(CanvasPP).Y))
        End If
    End Sub

    ''' <summary>
    ''' Left press on the board. After cmdSquare it places the test square. Otherwise it selects through
    ''' the same body as the right click (Control adds to the selection, a plain click starts a new one),
    ''' and a press on bare canvas starts the rubber band that CanvasPP_MouseMove draws.
    ''' </summary>
    Private Sub CanvasPP_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles CanvasPP.MouseLeftButtonDown
        ' PosizionaQuadratino is a one-shot flag, cleared at once so only this click places a
        ' square. Setting Handled stops the press from also selecting.
        If PosizionaQuadratino Then
            PosizionaQuadratino = False
            CanvasPP.Cursor = Nothing
            PosizionaQuadrato(e.GetPosition(CanvasPP))
            e.Handled = True
            Exit Sub
        End If
        ' The source is the Canvas itself only when the press hit no child image, that is, bare
        ' canvas.
        If TypeOf e.Source Is Canvas Then
            ClickatoNelVuoto = True
            startpoint = e.GetPosition(CanvasPP)
            DisegnatoRettangolo = False
            ' Control on bare canvas keeps the selection: the rubber band adds to it.
            If Keyboard.Modifiers = ModifierKeys.Control Then Exit Sub
        End If
        If Not Keyboard.Modifiers = ModifierKeys.Control Then DeselectAll()
        ' The selection body is the right-click handler, called with the same arguments.
        CanvasPP_MouseRightButtondown(sender, e)
        ' The adorner is shown only when exactly one element is selected and the starting-point
        ' menu item is checked.
        If SelectedPassElements.Count = 1 And mnuItemStartingPoint.IsChecked Then AdornSelectePel()
    End Sub

    ''' <summary>
    ''' End of the rubber band: images whose drawing lies inside the box (or touches it, with
    ''' rdbIntersect) join the selection.
    ''' </summary>
    Private Sub CanvasPP_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles CanvasPP.MouseLeftButtonUp
        ' The press ends here in every case, so later mouse moves no longer draw the box.
        ClickatoNelVuoto = False
        If DisegnatoRettangolo = True Then
            DisegnatoRettangolo = False
            ' The box is read back from the Left, Top and size that CanvasPP_MouseMove set on
            ' selrec, and selrec is removed before the children are scanned.
            Dim rctsize As New Rect(Canvas.GetLeft(selrec), Canvas.GetTop(selrec), selrec.Width, selrec.Height)
            CanvasPP.Children.Remove(selrec)
            For Each ui As UIElement In CanvasPP.Children
                ' Only images not already selected are tested, so none is selected twice.
                If TypeOf ui Is Image And Not selectedElements.Contains(ui) Then
                    If rdbIntersect.IsChecked Then
                        If rctsize.IntersectsWith(FunzioniGrafiche.DrGr(ui).Bounds) Then SelectUIElement(ui, False, True)
                    Else
                        If rctsize.Contains(FunzioniGrafiche.DrGr(ui).Bounds) Then SelectUIElement(ui, False, True)
                    End If
                End If
            Next
            ' Each element's isSelected flag is set to match SelectedPassElements after the box
            ' has added to it.
            For Each FP As PassElement In MyPassP.PassElements
                FP.isSelected = SelectedPassElements.Contains(FP)
            Next
            For Each ui As UIElement In CanvasPP.Children
                If TypeOf ui Is Image Then
                    For Each FP As PassElement In MyPassP.PassElements
                        If UiElementContainsPassElement(FP, FunzioniGrafiche.DrGr(ui)) Then
                            FP.redraw(CanvasPP, MyPassP.Width, MyPassP.Height)
                            ' For each image, the first element linked to it is redrawn. The first
                            ' child of the image drawing's last DrawingGroup is then replaced by
                            ' that element's first aperture video geometry, which requires the
                            ' element to have at least one aperture.
                            CType(FunzioniGrafiche.DrGr(ui).Children(FunzioniGrafiche.DrGr(ui).Children.Count - 1), DrawingGroup).Children(0) = FP.Apertures(0).GeoDrawVideo
                            Exit For
                        End If
                    Next
                End If
            Next
            AggiornaInterfaccia()
            AggiornaStatusBar()
        End If
    End Sub

    ''' <summary>
    ''' Test square (cmdSquare): a closed 10 mm square centred on the clicked point, cut as Normal Cut
    ''' with its default tool.
    ''' </summary>
    Private Sub PosizionaQuadrato(ByVal pVideo As Point)
        ' The undo step is recorded before the square is added. UNDO is set to False while the
        ' element is built and back to True afterwards.
        addStepToUndoRedoList(True)
        UNDO = False
        ' The side of 10 mm is converted to the current unit, and the clicked screen point is
        ' turned into mat coordinates by XReal and YReal.
        Dim lato As Double = FunzioniGeneriche.ConvertUM("mm", 10)
        Dim cx As Double = FunzioniGrafiche.XReal(pVideo.X, CanvasPP, MyPassP.Width)
        Dim cy As Double = FunzioniGrafiche.YReal(pVideo.Y, CanvasPP, MyPassP.Height)
        ' With side 10 and centre (100, 50), the points are (95, 45), (105, 45), (105, 55), (95,
        ' 55) and back to (95, 45), closing the figure.
        Dim fig As New PathFigure With {.StartPoint = New Point(cx - lato / 2, cy - lato / 2), .IsClosed = True}
        fig.Segments.Add(New LineSegment(New Point(cx + lato / 2, cy - lato / 2), True))
        fig.Segments.Add(New LineSegment(New Point(cx + lato / 2, cy + lato / 2), True))
        fig.Segments.Add(New LineSegment(New Point(cx - lato / 2, cy + lato / 2), True))
        fig.Segments.Add(New LineSegment(New Point(cx - lato / 2, cy - lato / 2), True))
        Dim pg As New PathGeometry
        pg.Figures.Add(fig)
        ' A single-geometry V000 template on the layer returned by GetMaxLayer, with Normal Cut
        ' and the default tool for that cut type.
        Dim pelem As New PassElement(New V000(New List(Of PathGeometry) From {pg}), New List(Of Short) From {CShort(GetMaxLayer())}, New List(Of EnumClass.TypeOfCut) From {EnumClass.TypeOfCut.NormalCut}, New List(Of String) From {GetToolDefaultPerTipoTaglio(EnumClass.TypeOfCut.NormalCut)})
        pelem.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
        MyPassP.PassElements.Add(pelem)
        UNDO = True
        ' After the element is added, the z-order, interface, cut-type combo and status bar are
        ' refreshed.
        SetZindex()
        AggiornaInterfaccia()
        AggiornacboSelectCutType()
        AggiornaStatusBar()
    End Sub

#End Region

End Class
