' Loads a saved mat from an XML DataSet onto the CanvasPP board and handles left-button work on
' that board: placing a line or test square, clicking to select, and dragging a box to select
' several elements. carica fills MyPassP from the file and draws each PassElement, then merges the
' images of elements that share a group into one drawn group. The mouse handlers share
' ClickatoNelVuoto, startpoint, DisegnatoRettangolo and selrec. MouseLeftButtonDown on bare canvas
' records the start, MouseMove draws the box, and MouseLeftButtonUp (or MouseLeave) turns it into
' a selection. DoEvents lets the dispatcher render between these steps.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Controls.Primitives
Imports VStudioWDLL.LavorazioneShared
Imports System.Windows.Threading
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.IO
Imports System.IO.Ports
Imports VStudioWDLL
Imports VStudioWDLL.PassElement
Imports dorvoNix
Imports System.Windows.Controls.Image
Imports System.Windows.Controls
Imports _0_WPFLibrary.CaricaESalva
Imports VStudioClass
Imports VStudioClass.Utility


Partial Public Class MainWindow
   Inherits System.Windows.Window

   ''' <summary>
   ''' Rebuilds the whole mat from the file at path. The mat fields come from row 0 of table
   ''' "Passepartout". Each table whose name contains "PassElement" becomes one element, and its
   ''' apertures come from the tables that follow it.
   ''' </summary>
   Private Sub carica(ByVal path As String)
      Dim ds As New DataSet
      ' The schema is read before the data, so the tables and column types come from it rather
      ' than being inferred from the XML.
      ds.ReadXmlSchema(path)
      ds.ReadXml(path)
      ' Floats are emptied first so that floats from the previous mat never mix with the loaded
      ' ones.
      CType(MyPassP, Passepartout).Floats.Clear()
      ' Val only accepts a period as decimal separator, so commas are turned into periods first:
      ' "297,5" becomes "297.5" and gives 297.5.
      CType(MyPassP, Passepartout).Width = Val(ds.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", "."))
      CType(MyPassP, Passepartout).Height = Val(ds.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", "."))
      CType(MyPassP, Passepartout).Notes = ds.Tables("Passepartout").Rows(0)("Notes")
      CType(MyPassP, Passepartout).Path = ds.Tables("Passepartout").Rows(0)("path")
      CType(MyPassP, Passepartout).UM = ds.Tables("Passepartout").Rows(0)("UM")
      ' Reading a column the row lacks throws, so each optional field is wrapped and its Catch
      ' sets the default.
      Try
         CType(MyPassP, Passepartout).isBox = ds.Tables("Passepartout").Rows(0)("IsBox")
      Catch ex As Exception
         CType(MyPassP, Passepartout).isBox = False
      End Try
      Try
         CType(MyPassP, Passepartout).isFloat = ds.Tables("Passepartout").Rows(0)("IsFloat")
      Catch ex As Exception
         CType(MyPassP, Passepartout).isFloat = False
      End Try
      Try
         ' Floats are stored as one string with a "#" after each entry. The loop stops at Count-2
         ' to skip the empty piece after the last "#": "a#b#" splits to {"a","b",""} and yields
         ' two FloatMat. If any piece fails, the list is emptied so no partial set remains.
         Dim sf = ds.Tables("Passepartout").Rows(0)("Floats").ToString.Split("#")
         For t = 0 To sf.Count - 2
            Dim FLm As New FloatMat(sf(t))
            CType(MyPassP, Passepartout).Floats.Add(FLm)
         Next
      Catch ex As Exception
         CType(MyPassP, Passepartout).Floats.Clear()
      End Try
      Try
         CType(MyPassP, Passepartout).FaceDownCut = ds.Tables("Passepartout").Rows(0)("FaceDownCut")
      Catch ex As Exception
         CType(MyPassP, Passepartout).FaceDownCut = False
      End Try

      ' Info keeps the path the mat was loaded from.
      CType(MyPassP, Passepartout).Info = path
      lblMatHValue.Content = Format(CType(MyPassP, Passepartout).Height, VSettings.FormatString)
      lblMatWValue.Content = Format(CType(MyPassP, Passepartout).Width, VSettings.FormatString)
      txtNotes.Text = CType(MyPassP, Passepartout).Notes
      ' Canvas size is set from the new Width and Height before any element is drawn on it.
      CalcolaCanvasSize()
      ' j is the index of the current table in ds.Tables. It advances for every table, not just
      ' PassElement ones, so aperture tables can be found by position.
      Dim j As Integer = 0

      For Each dT As DataTable In ds.Tables
         If dT.TableName.Contains("PassElement") = True Then
            Dim newPassElement As New PassElement
            ' Only row 0 of each element table is read. Geometry and size values are stored as
            ' XAML text and parsed back to objects.
            newPassElement.OriginalTopSize = CaricaESalva.ParseXaml(dT.Rows(0)("OriginalTopSize"))
            newPassElement.OriginalBottomSize = CaricaESalva.ParseXaml(dT.Rows(0)("OriginalBottomSize"))
            newPassElement.OriginalPosition = CaricaESalva.ParseXaml(dT.Rows(0)("OriginalPosition"))
            newPassElement.TemplateCode = dT.Rows(0)("TemplateCode")
            newPassElement.Position = CaricaESalva.ParseXaml(dT.Rows(0)("Position"))
            newPassElement.Acceleration = dT.Rows(0)("Acceleration")
            newPassElement.Speed = dT.Rows(0)("Speed")

            newPassElement.LiftBlade = dT.Rows(0)("LiftBlade")
            newPassElement.MyType = dT.Rows(0)("MyType")
            newPassElement.TopBoundsreal = CaricaESalva.ParseXaml(dT.Rows(0)("TopBoundsReal"))
            newPassElement.BottomBoundsreal = CaricaESalva.ParseXaml(dT.Rows(0)("BottomBoundsReal"))
            newPassElement.RotationAngle = Val(dT.Rows(0)("RotationAngle").ToString.Replace(",", "."))
            Try
               newPassElement.CutIndex = dT.Rows(0)("CutIndex")
            Catch ex As Exception
               newPassElement.CutIndex = 0
            End Try

            Try
               newPassElement.VCutAlignment = dT.Rows(0)("VCutAlignment")
            Catch ex As Exception
               newPassElement.VCutAlignment = False
            End Try
            Try
               ' Groups is a ";" list such as "1;3", which gives {1, 3}. A missing column or any
               ' non-integer piece leaves the element with no groups.
               newPassElement.Groups = Split(dT.Rows(0)("Groups"), ";").ToList().ConvertAll(Function(i) CInt(i))
            Catch ex As Exception
               newPassElement.Groups = New List(Of Integer)
            End Try
            Try
               newPassElement.OvalOvercut = dT.Rows(0)("OvalOvercut")
            Catch ex As Exception
               ' Without a stored value the overcut defaults to 50 mm, converted to the current
               ' unit.
               newPassElement.OvalOvercut = ConvertUM("mm", 50)
            End Try
            Try
               newPassElement.Name = dT.Rows(0)("Name")
            Catch ex As Exception
               newPassElement.Name = ""
            End Try
            newPassElement.VMirrored = dT.Rows(0)("VMirrored")
            newPassElement.OMirrored = dT.Rows(0)("OMirrored")

            Dim NumeroAperture As Integer = dT.Rows(0)("NumeroAperture")
            Dim aprlist As New List(Of Media.PathGeometry)
            ' Aperture tables are taken by position, starting two tables after the element's
            ' table. For an element table at index 3 with NumeroAperture 2, tables 5 and 6 are
            ' read.
            For ap = j + 2 To j + 2 + NumeroAperture - 1
               Dim newApr As New Apertura
               Dim aprTable As DataTable = ds.Tables(ap)

               newApr.GeoDraw = CaricaESalva.ParseXaml(aprTable.Rows(0)("GeoDraw"))
               newApr.GeoDrawVideo = CaricaESalva.ParseXaml(aprTable.Rows(0)("GeoDrawVideo"))
               ' Both the cutting geometry and the screen geometry pass through ToLineSegment
               ' after parsing.
               newApr.GeoDraw.Geometry = ToLineSegment(newApr.GeoDraw.Geometry)
               newApr.GeoDrawVideo.Geometry = ToLineSegment(newApr.GeoDrawVideo.Geometry)
               newApr.Layer = aprTable.Rows(0)("Layer")
               newApr.CutType = aprTable.Rows(0)("CutType")
               ' The stored tool code goes through ConvertiToolCode before it is kept on the
               ' aperture.
               newApr.UtensileCode = ConvertiToolCode(aprTable.Rows(0)("UtensileCode"))

               newApr.Number = aprTable.Rows(0)("Number")
               Try
                  newApr.CuttingGroup = aprTable.Rows(0)("CuttingGroup")
               Catch ex As Exception
                  newApr.CuttingGroup = ""
               End Try
               newPassElement.Apertures.Add(newApr)

               ' aprlist collects each aperture's cutting geometry, in table order, for
               ' CaricaCase.
               aprlist.Add(DirectCast(newApr.GeoDraw.Geometry, PathGeometry))
            Next

            ' CaricaCase runs only after every aperture is attached, and it receives the full
            ' DataSet plus this element's table.
            CaricaCase(newPassElement, ds, aprlist, dT)

            CType(MyPassP, Passepartout).PassElements.Add(newPassElement)
            Dim tlayerlist As New List(Of Short)
            Dim tCutTypelist As New List(Of EnumClass.TypeOfCut)
            Dim tUtensileCodelist As New List(Of String)
            tlayerlist.Clear()
            tCutTypelist.Clear()
            tUtensileCodelist.Clear()
            For t As Integer = 0 To newPassElement.ObjTemplate.pathgeo.count - 1
               tlayerlist.Add(newPassElement.Apertures(t).Layer)
               tCutTypelist.Add(newPassElement.Apertures(t).CutType)
               tUtensileCodelist.Add(newPassElement.Apertures(t).UtensileCode)
            Next
            ' Each element is drawn as soon as it is built. DoEvents then lets the board repaint
            ' before the next table is read.
            newPassElement.Draw(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height, False)
            DoEvents(Dispatcher)
         End If
         j += 1

      Next
      ' GroupsToPaste is filled from the loaded elements; the loop below runs over its group
      ' numbers from lowest to highest.
      FillGroupsToPaste(CType(MyPassP, Passepartout).PassElements)
      Dim ListIMG As New List(Of Controls.Image)
      ' Any exception in the grouping pass ends it silently. The elements drawn above stay on the
      ' board either way.
      Try


         For t = GroupsToPaste.Min To GroupsToPaste.Max
            Dim DrawgroupL As New List(Of DrawingGroup)
            For Each fp As PassElement In CType(MyPassP, Passepartout).PassElements
               If fp.Groups.Contains(t) Then

                  For Each ui As UIElement In CanvasPP.Children
                     If TypeOf ui Is Controls.Image Then
                        ' The element is matched to its image through the DrawingGroup inside the
                        ' image's DrawingImage.
                        Dim DrGr1 As DrawingGroup = CType(CType(CType(ui, Controls.Image).Source, DrawingImage).Drawing, DrawingGroup)
                        If UiElementContainsPassElement(fp, DrGr1) Then
                           ' ListIMG keeps an image from being added twice when several of the
                           ' group's elements share it.
                           If Not ListIMG.Contains(CType(ui, Controls.Image)) Then
                              DrawgroupL.Add(CType(CType(CType(ui, Controls.Image).Source, DrawingImage).Drawing, DrawingGroup))
                              ListIMG.Add(DirectCast(ui, Controls.Image))
                           End If
                        End If

                     End If
                  Next
               End If
            Next
            ' CreateGroup receives the drawing groups of all images in group t. The separate
            ' images are then taken off the board and ListIMG is emptied for the next group
            ' number.
            CreateGroup(DrawgroupL)
            DrawgroupL.Clear()
            For Each ui As UIElement In ListIMG
               If CanvasPP.Children.Contains(ui) Then
                  CanvasPP.Children.Remove(ui)
               End If
            Next
            ListIMG.Clear()

         Next
      Catch ex As Exception

      End Try

   End Sub
   ''' <summary>
   ''' Invoke is synchronous and queues an empty handler at Background priority. It returns only
   ''' after the dispatcher has run the pending work of higher priority, such as layout and
   ''' rendering.
   ''' </summary>
   Public Shared Sub DoEvents(ByVal dispatch As Dispatcher)
      dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)
   End Sub
   Private Shared Sub DoEventsHandler()
   End Sub


   ''' <summary>
   ''' Left press on the board. With the line or square tool armed (cmdLine / cmdSquare) the click
   ''' places that element. On bare canvas it starts the selection box that CanvasPP_MouseMove
   ''' draws and CanvasPP_MouseLeftButtonUp applies; a plain click there clears the selection
   ''' (Control keeps it). On an element it selects it as the right-click does.
   ''' </summary>
   Private Sub CanvasPP_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles CanvasPP.MouseLeftButtonDown
      If PosizionaLinea Or PosizionaQuadratino Then
         PosizionaElementoAlClick(e.GetPosition(CanvasPP))
         e.Handled = True
         Exit Sub
      End If
      If TypeOf e.Source Is Canvas Then
         ClickatoNelVuoto = True
         startpoint = e.GetPosition(CanvasPP)
         DisegnatoRettangolo = False
         ' The test is for Control alone: with Control+Shift held the selection is still cleared.
         If Not Keyboard.Modifiers = ModifierKeys.Control Then
            DeselectAll()
            ' Every shape goes back to its coloured drawing, as the right-click does with no selection.
            For Each ui As UIElement In CanvasPP.Children
               If TypeOf ui Is Controls.Image Then
                  For Each FP As PassElement In CType(MyPassP, Passepartout).PassElements
                     If UiElementContainsPassElement(FP, FunzioniGrafiche.DrGr(ui)) Then
                        FP.redrawWithColor(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height)
                        ' The last child of the image's DrawingGroup is itself a DrawingGroup. Its
                        ' first child is set back to the first aperture's screen geometry.
                        CType(FunzioniGrafiche.DrGr(ui).Children(FunzioniGrafiche.DrGr(ui).Children.Count - 1), DrawingGroup).Children(0) = FP.Apertures(0).GeoDrawVideo
                        Exit For
                     End If
                  Next
               End If
            Next
            AggiornaInterfaccia()
         End If
      Else
         ' The click landed on an element. The right-click handler does the selecting, so the two
         ' buttons select the same way.
         If Not Keyboard.Modifiers = ModifierKeys.Control Then DeselectAll()
         CanvasPP_MouseRightButtondown(sender, e)
         ' The start-point adorner is shown only when exactly one element is selected and the menu
         ' option is checked.
         If SelectedPassElements.Count = 1 And mnuItemStartingPoint.IsChecked Then AdornSelectePel()
      End If
   End Sub

   ''' <summary>
   ''' Leaving the board with the button still down ends the selection box there, as releasing it
   ''' would.
   ''' </summary>
   Private Sub CanvasPP_MouseLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles CanvasPP.MouseLeave
      ' This runs only while the mouse is not captured and the left button is still down. Nothing
      ' is passed as the event arguments, which the release handler does not read.
      If Not CanvasPP.IsMouseCaptured And e.LeftButton = MouseButtonState.Pressed Then
         CanvasPP_MouseLeftButtonUp(Me, Nothing)
      End If
   End Sub

   ''' <summary>
   ''' Places the element the armed tool asks for at the clicked point: cmdLine a cut line across
   ''' the whole board at that height (one line per press of the button), cmdSquare a closed 10 mm
   ''' test square centred on it (the square tool stays armed until the button turns it off).
   ''' Both are Normal Cut with its default tool, on a new layer, with an undo step.
   ''' </summary>
   Private Sub PosizionaElementoAlClick(ByVal pVideo As Point)
      ' The undo step is recorded before the element is built. UNDO stays False until the element
      ' has been added to the mat.
      addStepToUndoRedoList(True)
      UNDO = False
      ' The click is converted from screen coordinates to real board coordinates, so both shapes
      ' are built in the mat's own unit.
      Dim cx As Double = FunzioniGrafiche.XReal(pVideo.X, CanvasPP, MyPassP.Width)
      Dim cy As Double = FunzioniGrafiche.YReal(pVideo.Y, CanvasPP, MyPassP.Height)
      Dim fig As New PathFigure
      If PosizionaLinea Then
         ' The line tool disarms itself after one placement and the cursor returns to the arrow.
         PosizionaLinea = False
         CanvasPP.Cursor = Cursors.Arrow
         ' The line runs from x 0 to the mat width at the clicked height.
         fig.StartPoint = New Point(0, cy)
         fig.Segments.Add(New LineSegment(New Point(MyPassP.Width, cy), True))
      Else
         ' lato is 10 mm in the current unit. For a click at (100, 50) in mm the square spans 95
         ' to 105 and 45 to 55.
         Dim lato As Double = FunzioniGeneriche.ConvertUM("mm", 10)
         fig.IsClosed = True
         fig.StartPoint = New Point(cx - lato / 2, cy - lato / 2)
         fig.Segments.Add(New LineSegment(New Point(cx + lato / 2, cy - lato / 2), True))
         fig.Segments.Add(New LineSegment(New Point(cx + lato / 2, cy + lato / 2), True))
         fig.Segments.Add(New LineSegment(New Point(cx - lato / 2, cy + lato / 2), True))
         ' The fourth segment returns to the start point, so the outline is closed explicitly as
         ' well as by IsClosed.
         fig.Segments.Add(New LineSegment(New Point(cx - lato / 2, cy - lato / 2), True))
      End If
      Dim pg As New PathGeometry
      pg.Figures.Add(fig)
      ' The element gets one layer, one above the highest layer in use, so it never shares a layer
      ' with existing cuts.
      Dim pelem As New PassElement(New V000(New List(Of PathGeometry) From {pg}), New List(Of Short) From {CShort(FunzioniGeneriche.GetMaxLayer() + 1)}, New List(Of EnumClass.TypeOfCut) From {EnumClass.TypeOfCut.NormalCut}, New List(Of String) From {FunzioniGeneriche.GetToolDefaultPerTipoTaglio(EnumClass.TypeOfCut.NormalCut)}, True, Nothing)
      pelem.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
      MyPassP.PassElements.Add(pelem)
      UNDO = True
      AggiornacboSelectCutType()
      AggiornaInterfaccia()
      AggiornaStatusBar()
   End Sub

   Private Sub CanvasPP_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles CanvasPP.MouseMove

      ' The box is drawn only for a drag that began on bare canvas, as set in MouseLeftButtonDown,
      ' and only while nothing holds mouse capture.
      If e.LeftButton = Input.MouseButtonState.Pressed And CanvasPP.IsMouseCaptured = False And ClickatoNelVuoto Then
         DisegnatoRettangolo = True
         ' Size uses absolute distances and position uses the smaller coordinates, so the box
         ' works in any drag direction. A start at (200,150) and mouse at (120,180) gives left
         ' 120, top 150, width 80, height 30.
         selrec.Height = Math.Abs(e.GetPosition(CanvasPP).Y - startpoint.Y)
         selrec.Width = Math.Abs(e.GetPosition(CanvasPP).X - startpoint.X)
         selrec.Stroke = New SolidColorBrush(Colors.White)
         selrec.StrokeThickness = 2
         selrec.Fill = New SolidColorBrush(Colors.LightCoral)
         selrec.Opacity = 0.3
         ' Removing and re-adding selrec keeps it as the last child of the board.
         ' MouseLeftButtonUp checks exactly that before applying the box.
         CanvasPP.Children.Remove(selrec)
         CanvasPP.Children.Add(selrec)
         Canvas.SetLeft(selrec, Math.Min(startpoint.X, e.GetPosition(CanvasPP).X))
         Canvas.SetTop(selrec, Math.Min(startpoint.Y, e.GetPosition(CanvasPP).Y))
      End If
   End Sub

   Private Sub CanvasPP_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles CanvasPP.MouseLeftButtonUp


      ' Every release ends the bare-canvas drag, even when no box was drawn.
      ClickatoNelVuoto = False
      If DisegnatoRettangolo = True Then
         DisegnatoRettangolo = False
         If CanvasPP.Children.Count > 0 Then
            ' The box is applied only if a Rectangle is the last child, which MouseMove guarantees
            ' after a drag.
            If TypeOf CanvasPP.Children.Item(CanvasPP.Children.Count - 1) Is Shapes.Rectangle Then
               Dim rctsize As New Rect(Canvas.GetLeft(selrec), Canvas.GetTop(selrec), selrec.Width, selrec.Height)
               For Each ui As UIElement In CanvasPP.Children
                  ' Images already selected are skipped, so a Control-drag adds to the current
                  ' selection instead of toggling it.
                  If TypeOf ui Is Controls.Image And Not selectedElements.Contains(ui) Then
                     ' With rdbIntersect checked, any overlap with an image's drawing bounds
                     ' selects it. Otherwise the bounds must lie wholly inside the box.
                     If rdbIntersect.IsChecked Then
                        If rctsize.IntersectsWith(DirectCast(DirectCast(DirectCast(ui, Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds) Then
                           SelectUIElement(ui, False, True)
                        End If
                     Else
                        If rctsize.Contains(DirectCast(DirectCast(DirectCast(ui, Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds) Then
                           SelectUIElement(ui, False, True)
                        End If
                     End If
                  End If
               Next
               CanvasPP.Children.Remove(selrec)
               ' Each element's isSelected flag is set to whether it is in SelectedPassElements,
               ' so the flags match the new selection before redrawing.
               For Each FP As PassElement In CType(MyPassP, Passepartout).PassElements
                  If SelectedPassElements.Contains(FP) Then
                     FP.isSelected = True
                  Else
                     FP.isSelected = False
                  End If
               Next
               ' Every element image is redrawn from its flag, and its screen geometry is put back
               ' as in MouseLeftButtonDown.
               For Each ui As UIElement In CanvasPP.Children
                  If TypeOf ui Is Controls.Image Then
                     For Each FP As PassElement In CType(MyPassP, Passepartout).PassElements
                        If UiElementContainsPassElement(FP, FunzioniGrafiche.DrGr(ui)) Then
                           FP.redraw(CanvasPP, CType(MyPassP, Passepartout).Width, CType(MyPassP, Passepartout).Height, False)
                           CType(FunzioniGrafiche.DrGr(ui).Children(FunzioniGrafiche.DrGr(ui).Children.Count - 1), DrawingGroup).Children(0) = FP.Apertures(0).GeoDrawVideo
                           Exit For
                        End If
                     Next
                  End If
               Next

               AggiornaInterfaccia()
               ' The board gets logical and keyboard focus between dispatcher passes, so keys
               ' after a box selection reach CanvasPP.
               DoEvents(Dispatcher)
               CanvasPP.Focus()
               Keyboard.Focus(CanvasPP)
               DoEvents(Dispatcher)
            End If
         End If
      End If
   End Sub

End Class
