' Puts the window into a cut-index mode and out of it again, exports and imports designs as an XML
' DataSet file, and opens files picked in a barcode dialog. Cut-index mode disables most of the
' window and fills lstCutIndex with one entry per canvas image, in CutIndex order. Export writes a
' GLOBAL table with the sheet size, unit and order fields, then one ELEMENT table per path figure.
' Import checks every element table first, converts sizes to the current unit, then rebuilds and
' draws each PassElement. UltimoImportOk passes the import result to the two callers, which move
' the source file only after a successful import.
Imports _0_WPFLibrary.PlotOp
Imports _0_WPFLibrary
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data
Imports System.IO
Imports System.Xml.Serialization
Imports System.Windows.Threading
Imports System.Xml
Imports VStudioClass.EnumClass
Imports VStudioClass
Imports System.Security.Cryptography
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Markup

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Set False when XMLImport starts and True only as its last step, so any early exit or
    ''' exception leaves it False for the caller's file-move check.
    ''' </summary>
    Private UltimoImportOk As Boolean

    ''' <summary>
    ''' Images already on the canvas are refreshed first, then the controls are locked, and then the
    ''' list is rebuilt from a sorted copy of the elements.
    ''' </summary>
    Private Sub mnuSetCutIndex_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSetCutIndex.Click
        DeselectAll()
        For Each uiel As UIElement In CanvasPP.Children
            If TypeOf (uiel) Is Image Then
                ' For each image, the first PassElement that the image contains is redrawn in
                ' colour. The first child of the image's last DrawingGroup is then replaced with
                ' that element's first aperture drawing. Exit For handles only one element per
                ' image.
                For Each pelem As PassElement In MyPassP.PassElements
                    If UiElementContainsPassElement(pelem, FunzioniGrafiche.DrGr(uiel)) Then
                        pelem.redrawWithColor(CanvasPP, MyPassP.Width, MyPassP.Height)
                        CType(FunzioniGrafiche.DrGr(uiel).Children(FunzioniGrafiche.DrGr(uiel).Children.Count - 1), DrawingGroup).Children(0) = pelem.Apertures(0).GeoDrawVideo
                        Exit For
                    End If
                Next
            End If
        Next
        AggiornaInterfaccia()
        ' The tool panel, box tabs and File and Edit menus stay disabled until
        ' cmdCancelCutIdx_Click enables them again.
        DockPanelTool.IsEnabled = False
        tabControlBoxManagement.IsEnabled = False
        mnuFile.IsEnabled = False
        mnuEdit.IsEnabled = False


        TabItemSelection.Visibility = Windows.Visibility.Collapsed
        TabItemCutIndex.Visibility = Windows.Visibility.Visible
        TabItemBevelCut.Visibility = Windows.Visibility.Collapsed
        TabSelection.SelectedItem = TabItemCutIndex

        ' Lets pending dispatcher work run before and after the language texts are applied to the
        ' tab control.
        DoEvents(Me.Dispatcher)
        Lingua.ImpostaLingua(TabSelection, Me.Title)

        DoEvents(Me.Dispatcher)



        ' Sorting a copy leaves the order of MyPassP.PassElements, which XMLExport writes in,
        ' unchanged.
        Dim ListSort As New List(Of PassElement)
        For Each pElem As PassElement In MyPassP.PassElements
            ListSort.Add(pElem)
        Next
        ' Sorts ascending by CutIndex. List.Sort is not stable, so elements with equal indexes can
        ' come out in any order.
        ListSort.Sort(Function(p1 As PassElement, p2 As PassElement) p1.CutIndex.CompareTo(p2.CutIndex))
        Dim pelem1 As PassElement

        ' Stays True while the list is cleared and refilled, and is reset only after the whole
        ' loop.
        BloccaEventoSelChange = True
        lstCutIndex.Items.Clear()


        For i As Integer = 0 To ListSort.Count - 1
            pelem1 = ListSort(i)
            ' Elements with CutIndex 0 are left out. XMLImport gives 0 to elements whose file
            ' value is missing or not numeric.
            If pelem1.CutIndex = 0 Then Continue For


            For Each uiel As UIElement In CanvasPP.Children
                If TypeOf (uiel) Is Image Then


                    If UiElementContainsPassElement(pelem1, FunzioniGrafiche.DrGr(uiel)) Then

                        ' An image containing several elements gets only one entry, found by its
                        ' "# n : " prefix. The entry sits where the image's lowest-indexed element
                        ' is reached. For example, an image holding indexes 2 and 5 is listed
                        ' once, at index 2.
                        Dim con1 As Boolean = False
                        For ll As Integer = 0 To lstCutIndex.Items.Count - 1
                            If lstCutIndex.Items.Item(ll).ToString.StartsWith("# " & NumeroApertura(uiel) & " : ") Then
                                con1 = True
                                Exit For
                            End If
                        Next
                        If Not con1 Then
                            Dim descString As String
                            ' The code treats opacity exactly 0.99 as a single element and
                            ' describes it by upper-cased template code and template width x
                            ' height. Any other image is labelled Group, and its drawing bounds
                            ' are converted to real sizes with XReal and YRealTop.
                            If FunzioniGrafiche.DrGr(uiel).Opacity = 0.99 Then
                                With pelem1
                                    descString = .TemplateCode.ToUpper & " - " & Format(.ObjTemplate.width, VSettings.FormatString) & "x" & Format(.ObjTemplate.height, VSettings.FormatString)
                                End With
                            Else
                                Dim lstDaGest As New List(Of UIElement)
                                lstDaGest.Add(uiel)
                                descString = "Group - " & Format(Format(FunzioniGrafiche.XReal(FunzioniGrafiche.DrGr(uiel).Bounds.Width, CanvasPP, MyPassP.Width), VSettings.FormatString) & "x" & Format(FunzioniGrafiche.YRealTop(FunzioniGrafiche.DrGr(uiel).Bounds.Height, CanvasPP, MyPassP.Height), VSettings.FormatString), "")
                            End If
                            ' The entry text is "# n : description", where n is the 1-based canvas
                            ' position. AggiornaListaCutIndex searches by the same prefix, so both
                            ' places must keep this format.
                            lstCutIndex.Items.Add("# " & NumeroApertura(uiel) & " : " & descString)
                        End If
                    End If
                End If
            Next

        Next

        BloccaEventoSelChange = False

    End Sub

    ''' <summary>
    ''' Enables the controls that mnuSetCutIndex_Click disabled and shows the selection tab again.
    ''' The colour redraw done on entry is not undone, and TabItemBevelCut stays collapsed.
    ''' </summary>
    Private Sub cmdCancelCutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancelCutIdx.Click
        DockPanelTool.IsEnabled = True
        tabControlBoxManagement.IsEnabled = True
        mnuFile.IsEnabled = True
        mnuEdit.IsEnabled = True


        TabItemSelection.Visibility = Windows.Visibility.Visible
        TabItemCutIndex.Visibility = Windows.Visibility.Collapsed
        TabSelection.SelectedItem = TabItemSelection
    End Sub


    ''' <summary>
    ''' Returns the 1-based index of uiel in CanvasPP.Children, or of selectedElement when no
    ''' argument is given. For example, the third child gives 3. If the element is not found, the
    ''' result is never assigned, so it is 0.
    ''' </summary>
    Private Function NumeroApertura(Optional ByVal uiel As UIElement = Nothing) As Integer
        If uiel Is Nothing Then uiel = selectedElement


        Dim cont As Integer
        For cont = 0 To CanvasPP.Children.Count - 1
            If CanvasPP.Children(cont) Is uiel Then
                NumeroApertura = cont + 1
                Exit For
            End If
        Next


    End Function

    ''' <summary>
    ''' Keeps lstCutIndex in step with the selection. It selects the entry whose prefix matches the
    ''' selected element's canvas number, or appends a new entry when none matches. It returns at
    ''' once when nothing is selected.
    ''' </summary>
    Private Sub AggiornaListaCutIndex()
        If selectedElements.Count = 0 Then Exit Sub
        Dim con1 As Boolean

        BloccaEventoSelChange = True

        If TabItemCutIndex.Visibility = Windows.Visibility.Visible Then

            For ll As Integer = 0 To lstCutIndex.Items.Count - 1
                ' The prefix comes from selectedElement. The description below uses the last item
                ' of selectedElements and SelectedPassElements.
                If lstCutIndex.Items.Item(ll).ToString.StartsWith("# " & NumeroApertura() & " : ") Then
                    lstCutIndex.SelectedIndex = ll
                    con1 = True
                    Exit For

                End If
            Next
            If Not con1 Then
                Dim descString As String
                If FunzioniGrafiche.DrGr(selectedElements(selectedElements.Count - 1)).Opacity = 0.99 Then
                    With SelectedPassElements(SelectedPassElements.Count - 1)
                        descString = .TemplateCode.ToUpper & " - " & Format(.ObjTemplate.width, VSettings.FormatString) & "x" & Format(.ObjTemplate.height, VSettings.FormatString)
                    End With
                Else
                    ' For groups, the size comes from MultiSelectBoundReal(False) instead of the
                    ' bound conversion that mnuSetCutIndex_Click uses.
                    descString = "Group - " & Format(Format(MultiSelectBoundReal(False).Width, VSettings.FormatString) & "x" & Format(MultiSelectBoundReal(False).Height, VSettings.FormatString), "")
                End If
                lstCutIndex.Items.Add("# " & NumeroApertura() & " : " & descString)
            End If
            BloccaEventoSelChange = False
        End If



    End Sub

    ''' <summary>
    ''' Table 0 is always GLOBAL, and tables from index 1 are elements. XMLImport depends on this
    ''' order, because it reads the sheet data from table 0 and loops over elements from index 1.
    ''' </summary>
    Private Sub XMLExport(ByVal path As String, Optional dtInfo As DataTable = Nothing)
        Dim ds As New DataSet
        ds.DataSetName = "SELNOVEL-EXPORT-FILE"

        Dim dtglobal As New DataTable
        dtglobal.TableName = "GLOBAL"
        ds.Tables.Add(dtglobal)
        dtglobal.Columns.Add("IsBox")
        dtglobal.Columns.Add("Width")
        dtglobal.Columns.Add("Height")
        dtglobal.Columns.Add("UM")

        dtglobal.Columns.Add("MaterialCode")

        dtglobal.Columns.Add("CustomerID")
        dtglobal.Columns.Add("CustomerName")
        dtglobal.Columns.Add("Address")

        dtglobal.Columns.Add("OrderID")

        dtglobal.Columns.Add("OrderDate")
        dtglobal.Columns.Add("DueDate")
        dtglobal.Columns.Add("Notes")

        ' Exactly one row is added. Order fields default to "-" and today's date, and are
        ' overwritten from row 0 of dtInfo when dtInfo is given.
        dtglobal.Rows.Add()

        dtglobal.Rows(0)("IsBox") = True
        ' Str always uses a period as the decimal point and puts a leading space before positive
        ' numbers. XMLImport reads these values back with Val, which skips the space and also
        ' expects a period.
        dtglobal.Rows(0)("Width") = Str(MyPassP.Width)
        dtglobal.Rows(0)("Height") = Str(MyPassP.Height)
        dtglobal.Rows(0)("UM") = VSettings.UM


        dtglobal.Rows(0)("MaterialCode") = "-"

        dtglobal.Rows(0)("CustomerID") = "-"
        dtglobal.Rows(0)("CustomerName") = "-"
        dtglobal.Rows(0)("Address") = "-"

        dtglobal.Rows(0)("OrderID") = "-"

        dtglobal.Rows(0)("OrderDate") = Now.Date
        dtglobal.Rows(0)("DueDate") = Now.Date
        dtglobal.Rows(0)("Notes") = txtNotes.Text

        If dtInfo IsNot Nothing Then
            dtglobal.Rows(0)("CustomerID") = dtInfo.Rows(0)("CustomerID")
            dtglobal.Rows(0)("CustomerName") = dtInfo.Rows(0)("CustomerName")
            dtglobal.Rows(0)("Address") = dtInfo.Rows(0)("Address")

            dtglobal.Rows(0)("OrderID") = dtInfo.Rows(0)("OrderID")

            dtglobal.Rows(0)("OrderDate") = dtInfo.Rows(0)("OrderDate")
            dtglobal.Rows(0)("DueDate") = dtInfo.Rows(0)("DueDate")
            ' Notes join the window's notes and the order notes on separate lines. On import, this
            ' combined text becomes MyPassP.Notes.
            dtglobal.Rows(0)("Notes") = txtNotes.Text & vbCrLf & dtInfo.Rows(0)("Notes")

        End If
        ' Tables are numbered from 1 and padded to four digits, so ind 7 gives ELEMENT-0007. Right
        ' keeps only the last four digits of larger numbers. One table is written per PathFigure,
        ' so an aperture with two figures gives two tables that share the same CutIndex.
        Dim ind As Integer = 1
        For Each pel As PassElement In MyPassP.PassElements
            For Each ape As Apertura In pel.Apertures
                ' The cast requires GeoDraw.Geometry to be a PathGeometry. Any other geometry type
                ' raises InvalidCastException here.
                For Each pfig As PathFigure In (CType(ape.GeoDraw.Geometry, PathGeometry)).Figures
                    Dim dtElem As New DataTable
                    dtElem.TableName = "ELEMENT-" & Right("0000" & ind, 4)
                    ds.Tables.Add(dtElem)
                    dtElem.Columns.Add("Geometry")
                    dtElem.Columns.Add("ToolCode")
                    dtElem.Columns.Add("TypeOfCut")
                    dtElem.Columns.Add("Layer")
                    dtElem.Columns.Add("Text")
                    dtElem.Columns.Add("CutIndex")
                    dtElem.Columns.Add("CuttingGroup")
                    dtElem.Rows.Add()
                    ' Coordinates are written with up to seven decimals, and XMLImport parses them
                    ' back with FromStringToGeo. The cut type is stored as its integer value,
                    ' which the import passes to Utility.LavorazioneValida.
                    dtElem.Rows(0)("Geometry") = TrasformGeo.BuildGeometryString(pfig, "0.0000000")
                    dtElem.Rows(0)("ToolCode") = ape.UtensileCode
                    dtElem.Rows(0)("TypeOfCut") = CType(ape.CutType, Integer)
                    dtElem.Rows(0)("Layer") = ape.Layer
                    dtElem.Rows(0)("CutIndex") = pel.CutIndex
                    dtElem.Rows(0)("CuttingGroup") = ape.CuttingGroup
                    ind = ind + 1
                Next
            Next
        Next

        ' WriteXml overwrites any existing file at path before the path is added to the
        ' recent-files list.
        ds.WriteXml(path)
        addTo10Recent(path)
    End Sub
    ''' <summary>
    ''' The schema and the data are read in two separate passes. Each pass uses a reader with DTD
    ''' processing prohibited and no XmlResolver, so the file cannot pull in DTDs or external
    ''' resources.
    ''' </summary>
    Private Sub XMLImport(ByVal FileToLoad As String)
        UltimoImportOk = False
        RegistraLastLoaded(FileToLoad)
        UNDO = False
        ' The undo step is recorded before the file is read, so it exists even when a validation
        ' check below rejects the file.
        addStepToUndoRedoList(True)
        Dim ds As New DataSet
        Dim readerSettings As New XmlReaderSettings
        readerSettings.DtdProcessing = DtdProcessing.Prohibit
        readerSettings.XmlResolver = Nothing
        Using reader As XmlReader = XmlReader.Create(FileToLoad, readerSettings)
            ds.ReadXmlSchema(reader)
        End Using
        Using reader As XmlReader = XmlReader.Create(FileToLoad, readerSettings)
            ds.ReadXml(reader)
        End Using
        Dim conversion As Double
        ' Every element table is checked before the design is changed. The checks are layer, cut
        ' type, tool code against ListaTool, and whether that tool fits that cut. The first
        ' failure shows a message, sets UNDO back to True and exits. The sheet is then left as it
        ' was, and UltimoImportOk stays False.
        For i As Integer = 1 To ds.Tables.Count - 1

            If Not Utility.LayerValido(ds.Tables(i).Rows(0)("Layer")) Then
                MsgBox(Lingua.MLingua(17, "Layer non valido"))
                UNDO = True
                Exit Sub
            End If
            If Not Utility.LavorazioneValida(ds.Tables(i).Rows(0)("TypeOfCut")) Then
                MsgBox(Lingua.MLingua(18, "Tipo lavorazione non valido"))
                UNDO = True
                Exit Sub
            End If
            If Not Utility.ToolValido(ds.Tables(i).Rows(0)("ToolCode"), ListaTool) Then
                MsgBox(Lingua.MLingua(19, "Untesile non valido"))
                UNDO = True
                Exit Sub
            End If
            If Not Utility.ToolELavCongrui(ds.Tables(i).Rows(0)("ToolCode"), ds.Tables(i).Rows(0)("TypeOfCut"), ListaTool) Then
                MsgBox(Lingua.MLingua(20, "Tool e lavorazione non congrui"))
                UNDO = True
                Exit Sub
            End If
        Next
        ' The conversion factor turns file units into VSettings.UM. For example, a file in INCH
        ' loaded with a setting of MM gives 25.4, so a width of 10 becomes 254. Unit pairs not
        ' listed keep the factor 1.
        conversion = 1
        If ds.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("MM") Then
            If VSettings.UM.ToUpper = "MM" Then
                conversion = 1
            End If
            If VSettings.UM.ToUpper = "INCH" Then
                conversion = 1 / 25.4
            End If
            If VSettings.UM.ToUpper = "CM" Then
                conversion = 1 / 10
            End If
        End If

        If ds.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("INCH") Then
            If VSettings.UM.ToUpper = "MM" Then
                conversion = 25.4
            End If
            If VSettings.UM.ToUpper = "INCH" Then
                conversion = 1
            End If
            If VSettings.UM.ToUpper = "CM" Then
                conversion = 2.54
            End If
        End If
        If ds.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("CM") Then
            If VSettings.UM.ToUpper = "MM" Then
                conversion = 10
            End If
            If VSettings.UM.ToUpper = "INCH" Then
                conversion = 10 / 25.4
            End If
            If VSettings.UM.ToUpper = "CM" Then
                conversion = 1
            End If
        End If
        MyPassP.Width = Val(ds.Tables(0).Rows(0)("Width")) * conversion
        MyPassP.Height = Val(ds.Tables(0).Rows(0)("Height")) * conversion
        MyPassP.isBox = ds.Tables(0).Rows(0)("IsBox")
        MyPassP.Notes = ds.Tables(0).Rows(0)("Notes")

        lblMatHValue.Content = MyPassP.Height
        lblMatWValue.Content = MyPassP.Width
        ' The canvas is resized to the new sheet before any element is drawn, because Draw is
        ' given MyPassP.Width and Height.
        CalcolaCanvasSize()
        DoEvents(Me.Dispatcher)
        Dim coll As New List(Of PathGeometry), v As V000
        Dim layer As Integer
        Dim lstLayers As List(Of Short)
        Dim lsttypeOfCut As List(Of TypeOfCut)
        Dim lstToolcode As List(Of String)
        Dim cutGroup As String

        ' Each element table becomes one PassElement with one aperture. Its geometry is scaled by
        ' conversion and wrapped in V000, and it gets one layer, one cut type and one tool code.
        For i As Integer = 1 To ds.Tables.Count - 1
            UNDO = False
            coll = New List(Of PathGeometry)
            coll.Add(TrasformGeo.FromStringToGeo(ds.Tables(i).Rows(0)("Geometry"), conversion))
            v = New V000(coll)

            layer = ds.Tables(i).Rows(0)("Layer")
            lstLayers = New List(Of Short)
            lstLayers.Add((layer))


            lsttypeOfCut = New List(Of TypeOfCut)
            lsttypeOfCut.Add(CInt(ds.Tables(i).Rows(0)("TypeOfCut")))
            lstToolcode = New List(Of String)
            lstToolcode.Add(CStr(ds.Tables(i).Rows(0)("ToolCode")))

            ' CuttingGroup and CutIndex are read inside Try, so files without these columns still
            ' load, with an empty group and CutIndex 0.
            cutGroup = ""
            Try
                cutGroup = ds.Tables(i).Rows(0)("CuttingGroup")
            Catch ex As Exception

            End Try
            Dim pelem As New PassElement(v, lstLayers, lsttypeOfCut, lstToolcode)
            Dim lel As String
            lel = ""
            Try
                lel = ds.Tables(i).Rows(0)("CutIndex").ToString
            Catch ex As Exception

            End Try
            If IsNumeric(lel) Then
                pelem.CutIndex = CInt(lel)
            Else
                pelem.CutIndex = 0
            End If

            pelem.Apertures(0).CuttingGroup = cutGroup

            pelem.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            MyPassP.PassElements.Add(pelem)

            ' The last canvas child is treated as the image of the element just drawn, and it is
            ' selected without the two optional behaviours.
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False, False)
        Next
        ' After all elements are loaded, Info holds the file path and the selection is cleared.
        ' The cut-type list is refreshed, UNDO is restored and the z-order is set. Success is
        ' flagged only at the very end.
        MyPassP.Info = FileToLoad
        AggiornaStatusBar()
        DeselectAll()
        AggiornaInterfaccia()
        AggiornacboSelectCutType()
        UNDO = True
        SetZindex()
        addTo10Recent(FileToLoad)
        UltimoImportOk = True
    End Sub
    ''' <summary>
    ''' The dialog result is not checked. Only the file name and the .VXML extension decide whether
    ''' the import runs.
    ''' </summary>
    Private Sub mnuItemVXMLImport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemVXMLImport.Click
        Dim ofd As New Forms.OpenFileDialog
        ofd.Filter = "VXML files|*.VXML"
        ofd.InitialDirectory = VSettings.VXMLDefaultPAth
        ofd.ShowDialog()
        If ofd.FileName <> "" And ofd.FileName.ToUpper.EndsWith(".VXML") Then
            ' A non-empty design is cleared through New before the import adds its elements. New
            ' cancelled keeps the design, and then nothing is imported.
            If MyPassP.PassElements.Count > 0 Then mnuItemNew_Click(Me, Nothing)
            If MyPassP.PassElements.Count > 0 Then Exit Sub

            XMLImport(ofd.FileName)

            ' The file is moved only after a successful import, with auto-delete on and a target
            ' folder set. If a file with the same name already exists there, the source stays in
            ' place and a message is shown.
            If UltimoImportOk And VSettings.VXMLAutoDeleteFile And VSettings.VXMLDeletedDefaultPath <> "" Then
                If Not File.Exists(VSettings.VXMLDeletedDefaultPath & "\" & IO.Path.GetFileName(ofd.FileName)) Then
                    File.Move(ofd.FileName, VSettings.VXMLDeletedDefaultPath & "\" & IO.Path.GetFileName(ofd.FileName))
                Else
                    MsgBox(Lingua.MLingua(22, "file già esistente impossibile eliminarlo in automatico"))
                End If
            End If

        End If

    End Sub
    ''' <summary>
    ''' Adds the extension when it is missing. The table from a new OrderInfo supplies the customer
    ''' and order fields through dtInfo.
    ''' </summary>
    Private Sub mnuItemVXMLExport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemVXMLExport.Click
        Dim sfd As New SaveFileDialog
        sfd.InitialDirectory = VSettings.VXMLDefaultPAth
        sfd.Filter = "Selnovel Export File (.VXML)|*.VXML"


        ' ShowDialog returns a Nullable Boolean, and If treats both False and Nothing as false, so
        ' cancelling writes nothing.
        If sfd.ShowDialog Then
            If Not sfd.FileName.ToUpper.EndsWith(".VXML") Then
                sfd.FileName = sfd.FileName & ".VXML"
            End If
            Dim df As New OrderInfo
            XMLExport(sfd.FileName, df.dt)

        End If
    End Sub
    Private Sub Exit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles [Exit].Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Every cut-type entry except the last is hidden, then the entry for each aperture's CutType
    ''' is shown. Values below 1000 are used as the item index. Values from 1001 map into the last
    ''' 21 items: with 30 items, 1005 gives 30 - 21 + 4 = 13.
    ''' </summary>
    Private Sub AggiornacboSelectCutType()
        Dim i As Integer



        For i = 0 To lstCutType.Items.Count - 2
            CType(lstCutType.Items(i), System.Windows.Controls.ListBoxItem).Visibility = Windows.Visibility.Collapsed
        Next


        For Each pelem As PassElement In MyPassP.PassElements
            For Each ape As Apertura In pelem.Apertures
                If ape.CutType < 1000 Then
                    CType(lstCutType.Items(ape.CutType), System.Windows.Controls.ListBoxItem).Visibility = Windows.Visibility.Visible
                Else
                    CType(lstCutType.Items(lstCutType.Items.Count - 21 + (ape.CutType - 1001)), System.Windows.Controls.ListBoxItem).Visibility = Windows.Visibility.Visible
                End If
            Next
        Next


    End Sub

    ''' <summary>
    ''' Only changes the canvas cursor to a cross and raises the PosizionaQuadratino flag.
    ''' </summary>
    Private Sub cmdSquare_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSquare.Click
        CanvasPP.Cursor = Cursors.Cross
        PosizionaQuadratino = True
    End Sub

    ''' <summary>
    ''' Opens the file chosen in frmBarCode, choosing the action by the end of the file name: PLT
    ''' clip art, VDS design, SVG or VXML import. A missing file stops everything with a message.
    ''' </summary>
    Private Sub mnuBarCode_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuBarCode.Click
        Dim df As New frmBarCode
        df.ShowDialog()
        If df.fileName <> "" Then
            If Not IO.File.Exists(df.fileName) Then
                MsgBox(Lingua.MLingua(26, "File not found"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            ' The PLT branch clears the canvas and elements but leaves the undo list alone. The
            ' VDS branch clears the undo list and sets ActualUndoStep to -1000.
            If df.fileName.ToUpper.EndsWith("PLT") Then
                CanvasPP.Children.Clear()
                MyPassP.PassElements.Clear()

                CalcolaCanvasSize()
                CaricaClipArt(df.fileName)
                SetZindex()
                AggiornaInterfaccia()
                ' InStrRev gives the 1-based position of the last backslash, which is the 0-based
                ' start of the name. For "C:\a\b.plt" it returns 5, and Substring(5) gives
                ' "b.plt".
                dopNamePass.Content = df.fileName.ToString.Substring(InStrRev(df.fileName.ToString, "\"))
            End If
            If df.fileName.ToUpper.EndsWith("VDS") Then
                ListForUndoRedo.Clear()
                ActualUndoStep = -1000
                CanvasPP.Children.Clear()

                MyPassP.PassElements.Clear()
                carica(df.fileName)
                SetZindex()
                AggiornaInterfaccia()


                addTo10Recent(df.fileName)
                dopNamePass.Content = df.fileName.ToString.Substring(InStrRev(df.fileName.ToString, "\"))
                DeselectAll()


                AggiornaInterfaccia()
            End If
            If df.fileName.ToUpper.EndsWith("SVG") Then
                OpenSVG(False, df.fileName)
                addTo10Recent(df.fileName)
            End If
            ' Repeats the steps of mnuItemVXMLImport_Click, including clearing the design through
            ' New and the conditional file move, so any change must be made in both places.
            If df.fileName.ToUpper.EndsWith("VXML") Then

                If MyPassP.PassElements.Count > 0 Then mnuItemNew_Click(Me, Nothing)
                If MyPassP.PassElements.Count > 0 Then Exit Sub

                XMLImport(df.fileName)

                If UltimoImportOk And VSettings.VXMLAutoDeleteFile And VSettings.VXMLDeletedDefaultPath <> "" Then
                    If Not File.Exists(VSettings.VXMLDeletedDefaultPath & "\" & IO.Path.GetFileName(df.fileName)) Then
                        File.Move(df.fileName, VSettings.VXMLDeletedDefaultPath & "\" & IO.Path.GetFileName(df.fileName))
                    Else
                        MsgBox(Lingua.MLingua(22, "file già esistente impossibile eliminarlo in automatico"))
                    End If
                End If

            End If
        End If
    End Sub


End Class
