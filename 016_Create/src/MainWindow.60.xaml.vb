' Handles cut-index editing and moves layouts between this window and external files. The VXML
' format is a DataSet: table 0 holds one row of sheet and order data, and each later table holds
' one figure of one element. XMLExport writes that shape from MyPassP. XMLImport checks every
' element table before any element is drawn, rescales to the configured unit, and rebuilds the
' PassElements on CanvasPP. The barcode and menu handlers pick a loader by file extension, and
' they read UltimoImportOk after XMLImport to decide whether to move the source file away. Send to
' pool saves layer by layer into a POOL folder unless a flag file is present.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Windows.Markup
Imports _0_WPFLibrary.TrasformGeo
Imports System.Windows.Forms


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' XMLImport sets this to False on entry and to True only as its last step. A validation exit
    ''' or an exception therefore leaves it False, so callers move the source VXML only after a
    ''' complete import.
    ''' </summary>
    Private UltimoImportOk As Boolean

    ''' <summary>
    ''' Turns the cut-index tab off again: it re-enables the toolbars, menus and property tabs,
    ''' shows the other tool tabs, collapses the cut-index tab and selects the openings tab.
    ''' </summary>
    Private Sub cmdCancelCutIdx_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancelCutIdx.Click
        DockPanelTool.IsEnabled = True
        TabPreferiti.IsEnabled = True
        mnuFile.IsEnabled = True
        mnuEdit.IsEnabled = True
        mnuObject.IsEnabled = True
        tabitemPosit.Visibility = Windows.Visibility.Visible
        tabitemAdvance.Visibility = Windows.Visibility.Visible
        tabitemText.Visibility = Windows.Visibility.Visible
        tabitemOpenings.Visibility = Windows.Visibility.Visible
        tabitemP1.Visibility = Windows.Visibility.Visible
        TabItemCutIndex.Visibility = Windows.Visibility.Collapsed
        TabStrumenti.SelectedItem = tabitemOpenings
        TabControlProprieta.IsEnabled = True
        TabControl1.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Returns the 1-based position of the element among CanvasPP children, defaulting to
    ''' selectedElement; for example, the third child gives 3. If the element is not a child, the
    ''' function keeps its default value of 0.
    ''' </summary>
    Private Function NumeroApertura(Optional ByVal uiel As System.Windows.UIElement = Nothing) As Integer
        If uiel Is Nothing Then uiel = selectedElement

        For t As Integer = 0 To CanvasPP.Children.Count - 1
            If CanvasPP.Children(t) Is uiel Then
                NumeroApertura = t + 1
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Keeps one entry per element in the cut-index list, keyed by the "# n : " prefix built from
    ''' NumeroApertura. If an entry exists it is selected, otherwise a new one is appended.
    ''' BloccaEventoSelChange is set around the programmatic selection.
    ''' </summary>
    Private Sub AggiornaListaCutIndex()
        Dim elementoGiaPresente As Boolean
        ' With nothing selected, the list is left untouched.
        If VariabiliGlobali.selectedElements.Count = 0 Then Exit Sub
        BloccaEventoSelChange = True
        If TabItemCutIndex.Visibility = Windows.Visibility.Visible Then
            For l = 0 To lstCutIndex.Items.Count - 1
                ' The trailing " : " in the prefix keeps element 1 from matching the entry "# 12 :
                ' ".
                If lstCutIndex.Items(l).ToString.StartsWith("# " & NumeroApertura() & " : ") Then
                    lstCutIndex.SelectedIndex = l
                    elementoGiaPresente = True
                    Exit For
                End If
            Next
            If elementoGiaPresente = False Then
                Dim infoLavelAperture As String
                ' An opacity of exactly 0.99 on the drawing of the last selected element chooses a
                ' single-element label; any other value gives a group label.
                If FunzioniGrafiche.DrGr(VariabiliGlobali.selectedElements(VariabiliGlobali.selectedElements.Count - 1)).Opacity = 0.99 Then
                    Dim ppel As PassElement = SelectedPassElements(SelectedPassElements.Count - 1)
                    ' For template code "rect" with width 50 and height 70, the label reads "RECT
                    ' - 50x70", each size formatted with FormatString.
                    infoLavelAperture = ppel.TemplateCode.ToUpper & " - " & Format(ppel.ObjTemplate.width, VariabiliGlobali.VSettings.FormatString) & "x" & Format(ppel.ObjTemplate.height, VariabiliGlobali.VSettings.FormatString)
                Else
                    ' Group entries use the width and height of MultiSelectBoundReal(False) in
                    ' place of template data.
                    infoLavelAperture = "Group" & " - " & Format(Format(MultiSelectBoundReal(False).Width, VariabiliGlobali.VSettings.FormatString) & "x" & Format(MultiSelectBoundReal(False).Height, VariabiliGlobali.VSettings.FormatString), "")
                End If
                ' The appended entry starts with the same prefix searched above, so a later call
                ' for this element selects it instead of adding a duplicate.
                lstCutIndex.Items.Add("# " & NumeroApertura() & " : " & infoLavelAperture)
            End If
            BloccaEventoSelChange = False
        End If
    End Sub

    ''' <summary>
    ''' LayoutUpdated fires on every layout pass, so strumentitoDo5 acts as a latch. ImpostaLingua
    ''' runs while tab 5 is shown until linguaOk comes back True. Exceptions are swallowed, so a
    ''' failed attempt is simply retried on the next pass.
    ''' </summary>
    Private Sub TabItemCutIndex_LayoutUpdated(sender As Object, e As EventArgs) Handles TabItemCutIndex.LayoutUpdated
        If strumentitoDo5 = True And TabStrumenti.SelectedIndex = 5 Then
            Try
                linguaOk = False
                ImpostaLingua(TabStrumenti, Me.Title)
                If linguaOk = True Then strumentitoDo5 = False
            Catch ex As System.Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The barcode dialog supplies a file name; an empty name does nothing. Otherwise the file must
    ''' exist, and the upper-cased name's suffix chooses the loader.
    ''' </summary>
    Private Sub mnuBarCode_Click(sender As Object, e As RoutedEventArgs) Handles mnuBarCode.Click
        Dim barcode As New frmBarCode
        barcode.ShowDialog()

        If barcode.fileName <> "" Then
            If File.Exists(barcode.fileName) = False Then
                MsgBox(MLingua(135, "File not found"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' Before LeggiFU2 runs, the undo history, canvas children and PassElements are
            ' cleared, and ActualUndoStep is set to -1000.
            If barcode.fileName.ToUpper.EndsWith("FU2") Then
                ListForUndoRedo.Clear()
                ActualUndoStep = -1000
                CanvasPP.Children.Clear()
                VariabiliGlobali.MyPassP.PassElements.Clear()
                LeggiFU2(barcode.fileName)
            End If

            ' The VDS branch loads the file into cleared state. It then fixes z-order, refreshes,
            ' adds the file to recent files and resets ActualCutindex to 1.
            If barcode.fileName.ToUpper.EndsWith("VDS") Then
                ListForUndoRedo.Clear()
                ActualUndoStep = -1000
                CanvasPP.Children.Clear()
                VariabiliGlobali.MyPassP.PassElements.Clear()
                Carica(barcode.fileName)
                SetZindex()
                AggiornaInterfaccia()
                addTo10Recent(barcode.fileName)
                ' InStrRev gives the 1-based position of the last backslash, which as a 0-based
                ' Substring start skips it. For "C:\a\b.vds" the position is 5 and the result is
                ' "b.vds". With no backslash it is 0, giving the whole name.
                dopNamePass.Content = barcode.fileName.ToString.Substring(InStrRev(barcode.fileName.ToString, "\", , CompareMethod.Binary))
                VariabiliGlobali.ActualCutindex = 1

                ' Settings are reloaded from settings.xml and the toggle buttons are synced with
                ' them.
                VariabiliGlobali.VSettings = New VStudioClass.Setting(VariabiliGlobali.PathSettings & "\settings\settings.xml")
                cmdSnapToBorder.IsChecked = VariabiliGlobali.VSettings.SnapToBorder
                cmdAutoSize.IsChecked = VariabiliGlobali.VSettings.DynamicOutside
                cmdLabel.IsChecked = VariabiliGlobali.VSettings.ShowPelLabel
                cmdAutoZI.IsChecked = VariabiliGlobali.VSettings.AutoZIndex
                ' Only "TOP" and "C", in any case, check their buttons; any other value unchecks
                ' them.
                If VariabiliGlobali.VSettings.ReferencedLayer.ToUpper = "TOP" Then
                    cmdReferencedLayer.IsChecked = True
                Else
                    cmdReferencedLayer.IsChecked = False
                End If
                If VariabiliGlobali.VSettings.SelectionMode.ToUpper = "C" Then
                    cmdCont.IsChecked = True
                Else
                    cmdCont.IsChecked = False
                End If
                DeselectAll()
                AggiornaInterfaccia()
            End If

            If barcode.fileName.ToUpper.EndsWith("SVG") Then
                OpenSVG(False, barcode.fileName, True)
            End If

            ' If the layout already has elements, the menuItem4 handler runs first, and the import
            ' is abandoned when NewPassCancelled is set afterwards.
            If barcode.fileName.ToUpper.EndsWith("VXML") Then
                If VariabiliGlobali.MyPassP.PassElements.Count > 0 Then
                    Me.menuItem4_Click(Me, Nothing)
                    If NewPassCancelled Then Exit Sub
                End If
                XMLImport(barcode.fileName)

                ' The source file is moved, not deleted, and only when the import completed,
                ' auto-delete is on and a target folder is set. If a file with that name already
                ' exists there, a message is shown and the source stays in place.
                If UltimoImportOk And VariabiliGlobali.VSettings.VXMLAutoDeleteFile = True And VariabiliGlobali.VSettings.VXMLDeletedDefaultPath <> "" Then
                    If File.Exists(VariabiliGlobali.VSettings.VXMLDeletedDefaultPath & "\" & Path.GetFileName(barcode.fileName)) = False Then
                        File.Move(barcode.fileName, VariabiliGlobali.VSettings.VXMLDeletedDefaultPath & "\" & Path.GetFileName(barcode.fileName))
                    Else
                        MsgBox(MLingua(141, "file già esistente impossibile eliminarlo in automatico"))
                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Table order matters: GLOBAL is added first, so XMLImport finds it at index 0 and treats
    ''' every later table as an element.
    ''' </summary>
    Private Sub XMLExport(ByVal path As String, Optional ByVal dtInfo As DataTable = Nothing)

        Dim dst As New DataSet
        dst.DataSetName = "SELNOVEL-EXPORT-FILE"

        Dim dtg As New DataTable
        dtg.TableName = "GLOBAL"
        dst.Tables.Add(dtg)
        dtg.Columns.Add("IsBox")
        dtg.Columns.Add("Width")
        dtg.Columns.Add("Height")
        dtg.Columns.Add("UM")
        dtg.Columns.Add("MaterialCode")
        dtg.Columns.Add("CustomerID")
        dtg.Columns.Add("CustomerName")
        dtg.Columns.Add("Address")
        dtg.Columns.Add("OrderID")
        dtg.Columns.Add("OrderDate")
        dtg.Columns.Add("DueDate")
        dtg.Columns.Add("Notes")

        dtg.Rows.Add()
        dtg.Rows.Item(0).Item("IsBox") = False
        ' Str always writes '.' as the decimal separator, with a leading space for positive
        ' values, for example " 12.5". Val on import reads that format back.
        dtg.Rows.Item(0).Item("Width") = Str(VariabiliGlobali.MyPassP.Width)
        dtg.Rows.Item(0).Item("Height") = Str(VariabiliGlobali.MyPassP.Height)
        dtg.Rows.Item(0).Item("UM") = VariabiliGlobali.VSettings.UM
        dtg.Rows.Item(0).Item("MaterialCode") = "-"
        dtg.Rows.Item(0).Item("CustomerID") = "-"
        dtg.Rows.Item(0).Item("CustomerName") = "-"
        dtg.Rows.Item(0).Item("Address") = "-"
        dtg.Rows.Item(0).Item("OrderID") = "-"
        ' Both dates are set to today, and the text fields default to "-" until dtInfo overrides
        ' them.
        dtg.Rows.Item(0).Item("OrderDate") = Now.Date
        dtg.Rows.Item(0).Item("DueDate") = Now.Date
        dtg.Rows.Item(0).Item("Notes") = Me.txtNotes.Text


        ' Values come from the first row of dtInfo, which must therefore have at least one row.
        ' Notes become the notes box text, then CRLF, then the dtInfo notes.
        If dtInfo IsNot Nothing Then
            dtg.Rows.Item(0).Item("CustomerID") = dtInfo.Rows.Item(0).Item("CustomerID")
            dtg.Rows.Item(0).Item("CustomerName") = dtInfo.Rows.Item(0).Item("CustomerName")
            dtg.Rows.Item(0).Item("Address") = dtInfo.Rows.Item(0).Item("Address")
            dtg.Rows.Item(0).Item("OrderID") = dtInfo.Rows.Item(0).Item("OrderID")
            dtg.Rows.Item(0).Item("OrderDate") = dtInfo.Rows.Item(0).Item("OrderDate")
            dtg.Rows.Item(0).Item("DueDate") = dtInfo.Rows.Item(0).Item("DueDate")
            dtg.Rows.Item(0).Item("Notes") = Me.txtNotes.Text & vbCrLf & dtInfo.Rows.Item(0).Item("Notes")
        End If


        ' A single counter runs across all elements, apertures and figures, and is zero-padded to
        ' four digits: 7 becomes "ELEMENT-0007".
        Dim elementID As Integer = 1

        For Each ppEl As PassElement In VariabiliGlobali.MyPassP.PassElements
            For Each apr As Apertura In ppEl.Apertures
                ' Each figure of an aperture's PathGeometry gets its own table, so one element's
                ' InfoLabel, CutIndex and OvalOvercut repeat in each of its tables.
                ' GeoDraw.Geometry must be a PathGeometry for the DirectCast.
                For Each Fig As System.Windows.Media.PathFigure In DirectCast(apr.GeoDraw.Geometry, System.Windows.Media.PathGeometry).Figures
                    Dim dtt As New DataTable
                    dtt.TableName = "ELEMENT-" & Microsoft.VisualBasic.Right(("0000" & elementID), 4)
                    dst.Tables.Add(dtt)
                    dtt.Columns.Add("Geometry")
                    dtt.Columns.Add("ToolCode")
                    dtt.Columns.Add("TypeOfCut")
                    dtt.Columns.Add("Layer")
                    dtt.Columns.Add("Text")
                    dtt.Columns.Add("CutIndex")
                    dtt.Columns.Add("OvalOvercut")

                    dtt.Rows.Add()
                    dtt.Rows.Item(0).Item("Geometry") = BuildGeometryString(Fig, VariabiliGlobali.VSettings.FormatString)
                    dtt.Rows.Item(0).Item("ToolCode") = apr.UtensileCode
                    ' The cut type is stored as an integer, which XMLImport converts back to
                    ' TypeOfCut.
                    dtt.Rows.Item(0).Item("TypeOfCut") = CInt(apr.CutType)
                    dtt.Rows.Item(0).Item("Layer") = apr.Layer
                    dtt.Rows.Item(0).Item("Text") = ppEl.InfoLabel
                    dtt.Rows.Item(0).Item("CutIndex") = ppEl.CutIndex
                    dtt.Rows.Item(0).Item("OvalOvercut") = ppEl.OvalOvercut
                    elementID += 1
                Next
            Next
        Next
        ' The DataSet is written as XML, with each table's single row as one entry.
        dst.WriteXml(path)
    End Sub

    Private Sub XMLImport(ByVal FileToLoad As String)

        ' The file is recorded as last loaded and an undo step is added before any checks run.
        ' UNDO stays False during the import and is set True again on every validation exit and at
        ' the end.
        UltimoImportOk = False
        RegistraLastLoaded(FileToLoad)
        UNDO = False
        addStepToUndoRedoList(True)

        Dim dst As New DataSet
        dst.ReadXmlSchema(FileToLoad)
        dst.ReadXml(FileToLoad)

        ' Every element table is checked before any geometry is built: layer, type of cut, the
        ' tool against ListaTool, and that tool and cut fit together. Only row 0 of each table is
        ' read. The first failure shows a message and returns with nothing drawn.
        For iD As Integer = 1 To dst.Tables.Count - 1
            If VStudioClass.Utility.LayerValido(dst.Tables.Item(iD).Rows.Item(0).Item("Layer")) = False Then
                MsgBox(MLingua(136, "Layer non valido"))
                UNDO = True
                Exit Sub
            End If
            If VStudioClass.Utility.LavorazioneValida(dst.Tables.Item(iD).Rows.Item(0).Item("TypeOfCut")) = False Then
                MsgBox(MLingua(137, "Tipo lavorazione non valido"))
                UNDO = True
                Exit Sub
            End If
            If VStudioClass.Utility.ToolValido(dst.Tables.Item(iD).Rows.Item(0).Item("ToolCode"), VariabiliGlobali.ListaTool) = False Then
                MsgBox(MLingua(138, "Untesile non valido"))
                UNDO = True
                Exit Sub
            End If
            If VStudioClass.Utility.ToolELavCongrui(dst.Tables.Item(iD).Rows.Item(0).Item("ToolCode"), dst.Tables.Item(iD).Rows.Item(0).Item("TypeOfCut"), VariabiliGlobali.ListaTool) = False Then
                MsgBox(MLingua(139, "Tool e lavorazione non congrui"))
                UNDO = True
                Exit Sub
            End If
        Next

        ' UMPercentual converts from the file's unit to the configured unit. It stays 1 when
        ' either unit is unrecognised.
        Dim UMPercentual As Double = 1

        ' The file's unit is matched with Contains and the configured unit exactly. A file in INCH
        ' with settings in MM gives 25.4, so a width of 10 becomes 254.
        If dst.Tables.Item(0).Rows.Item(0).Item("UM").ToString.ToUpper.Contains("MM") Then
            If VariabiliGlobali.VSettings.UM.ToUpper = "MM" Then UMPercentual = 1
            If VariabiliGlobali.VSettings.UM.ToUpper = "INCH" Then UMPercentual = 0.03937007874015748
            If VariabiliGlobali.VSettings.UM.ToUpper = "CM" Then UMPercentual = 0.1
        End If

        If dst.Tables.Item(0).Rows.Item(0).Item("UM").ToString.ToUpper.Contains("INCH") Then
            If VariabiliGlobali.VSettings.UM.ToUpper = "MM" Then UMPercentual = 25.4
            If VariabiliGlobali.VSettings.UM.ToUpper = "INCH" Then UMPercentual = 1
            If VariabiliGlobali.VSettings.UM.ToUpper = "CM" Then UMPercentual = 2.54
        End If

        If dst.Tables.Item(0).Rows.Item(0).Item("UM").ToString.ToUpper.Contains("CM") Then
            If VariabiliGlobali.VSettings.UM.ToUpper = "MM" Then UMPercentual = 10
            If VariabiliGlobali.VSettings.UM.ToUpper = "INCH" Then UMPercentual = 0.39370078740157477
            If VariabiliGlobali.VSettings.UM.ToUpper = "CM" Then UMPercentual = 1
        End If

        ' Val reads '.'-separated numbers and yields 0 for text it cannot parse.
        VariabiliGlobali.MyPassP.Width = Val((dst.Tables.Item(0).Rows.Item(0).Item("Width"))) * UMPercentual
        VariabiliGlobali.MyPassP.Height = Val((dst.Tables.Item(0).Rows.Item(0).Item("Height"))) * UMPercentual
        updMatW.Text = VariabiliGlobali.MyPassP.Width
        updMatH.Text = VariabiliGlobali.MyPassP.Height

        VariabiliGlobali.MyPassP.isBox = dst.Tables.Item(0).Rows.Item(0).Item("IsBox")
        ' The notes are rebuilt from the order fields, each on its own line, followed by the free
        ' notes; previous content is replaced.
        VariabiliGlobali.MyPassP.Notes =
            "ORDER: " & dst.Tables.Item(0).Rows.Item(0).Item("OrderID") & vbCrLf &
            "ORDERDATE: " & dst.Tables.Item(0).Rows.Item(0).Item("OrderDate") & vbCrLf &
            "CUSTOMERID: " & dst.Tables.Item(0).Rows.Item(0).Item("CustomerID") & vbCrLf &
            "CUSTOMER: " & dst.Tables.Item(0).Rows.Item(0).Item("CustomerName") & vbCrLf &
            "ADDRESS: " & dst.Tables.Item(0).Rows.Item(0).Item("Address") & vbCrLf &
            "DUEDATE: " & dst.Tables.Item(0).Rows.Item(0).Item("DueDate") & vbCrLf &
            dst.Tables.Item(0).Rows.Item(0).Item("Notes")

        txtNotes.Text = VariabiliGlobali.MyPassP.Notes

        Dim filetoActionPath As New IO.FileInfo(FileToLoad)
        ' The future save path is the default passepartout folder plus the upper-cased name with
        ' .VXML swapped for .VDS, so "order1.vxml" becomes "ORDER1.VDS".
        VariabiliGlobali.MyPassP.Path = VariabiliGlobali.VSettings.DefaultPasspartoutPath & "\" & filetoActionPath.Name.ToUpper.Replace(".VXML", ".VDS")
        CalcolaCanvasSize()
        DoEvents(Me.Dispatcher)  'importantissimo, senza questo verrebbero gestiti insieme tutti gli eventi relativi alla costruzione dell'interfaccia dipendenti dalla dimensione

        ' Each element table becomes one PassElement. Its geometry is parsed with the same unit
        ' factor and given a single layer, cut type and tool.
        For ii = 1 To dst.Tables.Count - 1

            VariabiliGlobali.UNDO = False
            Dim tmpPpEl As PassElement
            Dim lst As New List(Of PathGeometry)
            lst.Add(FromStringToGeo(dst.Tables.Item(ii).Rows.Item(0).Item("Geometry"), UMPercentual))
            Dim GeometryHolder As New _0_WPFLibrary.V000(lst)
            tmpPpEl = New PassElement(GeometryHolder,
                                    New List(Of Short) From {CInt(dst.Tables.Item(ii).Rows.Item(0).Item("Layer"))},
                                    New List(Of VStudioClass.EnumClass.TypeOfCut) From {dst.Tables.Item(ii).Rows.Item(0).Item("TypeOfCut")},
                                    New List(Of String) From {dst.Tables.Item(ii).Rows.Item(0).Item("ToolCode")})
            ' A missing Text column gives an empty label.
            Try
                tmpPpEl.InfoLabel = dst.Tables.Item(ii).Rows.Item(0).Item("Text")
            Catch ex As Exception
                tmpPpEl.InfoLabel = ""
            End Try

            ' A missing or non-numeric CutIndex becomes 0.
            Dim idxCut As String = ""
            Try
                idxCut = dst.Tables.Item(ii).Rows.Item(0).Item("CutIndex").ToString
            Catch ex As Exception

            End Try
            If IsNumeric(idxCut) Then
                tmpPpEl.CutIndex = idxCut
            Else
                tmpPpEl.CutIndex = 0
            End If
            ' If OvalOvercut cannot be read, the configured overcut length passed through
            ' ConvertUM("mm", …) is used instead.
            Try
                tmpPpEl.OvalOvercut = dst.Tables.Item(ii).Rows.Item(0).Item("OvalOvercut")
            Catch ex As Exception
                tmpPpEl.OvalOvercut = FunzioniGeneriche.ConvertUM("mm", VariabiliGlobali.VSettings.OvalOvercutLenght)
            End Try

            VariabiliGlobali.UNDO = True

            ' The last CanvasPP child is then selected as this element's visual, so the drawing
            ' must be added last.
            tmpPpEl.Draw(CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height, VariabiliGlobali.VSettings.ShowPelLabel, True)
            VariabiliGlobali.MyPassP.PassElements.Add(tmpPpEl)

            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        Next

        ' After all elements are added, selection is cleared, the interface refreshed, the display
        ' name set and z-order applied.
        DeselectAll()
        AggiornaInterfaccia()
        dopNamePass.Content = filetoActionPath.Name.ToUpper.Replace(".VXML", ".VDS")
        VariabiliGlobali.UNDO = True
        SetZindex()

        'cancella AutoSaved.vds
        IO.File.Delete(My.Application.Info.DirectoryPath & "\AutoSaved.vds")
        ' Reached only after every element was drawn and AutoSaved.vds was deleted.
        UltimoImportOk = True


    End Sub

    ''' <summary>
    ''' Same flow as the VXML branch of the barcode handler, with the file chosen in frmImportXml
    ''' instead.
    ''' </summary>
    Private Sub mnuItemVXMLImport_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemVXMLImport.Click
        Dim openDlg As New frmImportXml
        openDlg.ShowDialog()
        If openDlg.FileToLoad <> "" Then
            If VariabiliGlobali.MyPassP.PassElements.Count > 0 Then
                Me.menuItem4_Click(Me, Nothing)
                If NewPassCancelled Then Exit Sub
            End If
            XMLImport(openDlg.FileToLoad)

            If UltimoImportOk And VariabiliGlobali.VSettings.VXMLAutoDeleteFile = True And VariabiliGlobali.VSettings.VXMLDeletedDefaultPath <> "" Then
                If File.Exists(VariabiliGlobali.VSettings.VXMLDeletedDefaultPath & "\" & Path.GetFileName(openDlg.FileToLoad)) = False Then
                    File.Move(openDlg.FileToLoad, VariabiliGlobali.VSettings.VXMLDeletedDefaultPath & "\" & Path.GetFileName(openDlg.FileToLoad))
                Else
                    MsgBox(MLingua(141, "file già esistente impossibile eliminarlo in automatico"))
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Forces the .VXML extension, then collects order data through frmXMLInfo before writing.
    ''' </summary>
    Private Sub mnuItemVXMLExport_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemVXMLExport.Click
        Dim saveFile As New Microsoft.Win32.SaveFileDialog
        saveFile.InitialDirectory = VariabiliGlobali.VSettings.VXMLDefaultPAth
        saveFile.Filter = "Selnovel Export File (.VXML)|*.VXML"

        Dim savDialog As Boolean = saveFile.ShowDialog
        If savDialog = True Then
            If saveFile.FileName.ToUpper.EndsWith(".VXML") = False Then saveFile.FileName = saveFile.FileName & ".VXML"
            Dim infoWindows As New frmXMLInfo
            infoWindows.Note = txtNotes.Text.ToString
            infoWindows.ShowDialog()
            ' The notes box is reset to MyPassP.Notes before export, so the exported Notes start
            ' from MyPassP.Notes and not from text edited in the box.
            txtNotes.Text = VariabiliGlobali.MyPassP.Notes
            XMLExport(saveFile.FileName, infoWindows.dt)
        End If

    End Sub

    ''' <summary>
    ''' Blocked while PoolOpend.flg exists in PathSettings. Otherwise the POOL folder is created if
    ''' needed, and the job name passes through FileNameValido before SalvaLayerPerLayer writes
    ''' there. An empty job name saves nothing, and any exception is shown as a message.
    ''' </summary>
    Private Sub cmdSendToPool_Click(sender As Object, e As RoutedEventArgs) Handles cmdSendToPool.Click
        Try
            If IO.File.Exists(PathSettings & "\PoolOpend.flg") Then
                MsgBox(MLingua(158, "Cant send to pool becaus it is alreay opened"), vbOKOnly + vbCritical)
                Exit Sub
            End If

            If IO.Directory.Exists(PathSettings & "\POOL") = False Then IO.Directory.CreateDirectory(PathSettings & "\POOL")

            Dim fd As New frmSendToPool
            fd.ShowDialog()

            If fd.JobName <> "" Then
                SalvaLayerPerLayer(VariabiliGlobali.PathSettings & "\POOL\" & VStudioClass.Utility.FileNameValido(fd.JobName))
                MsgBox(MLingua(144, "Done"), MsgBoxStyle.Information)
            End If
            CanvasPP.Focus()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
