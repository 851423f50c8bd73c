' Lets the user browse folders, preview a .vxml box file and pick one, returning the choice
' through FileToLoad. A lazily filled folder tree and the path text box feed a list of .vxml
' files. Picking a file starts a thread that hands carica back to the dispatcher. carica reads the
' file into a DataSet, checks each element table, scales sizes to the unit in the settings and
' draws the elements on canvasPrev. Errore and appPass carry the outcome of the last preview to
' closing and printing, while Open, Enter, double-click and Cancel set FileToLoad and close the
' window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Threading
Imports System.Printing
Imports System.ComponentModel
Imports System.IO
Imports _0_WPFLibrary

Partial Public Class ImportXmlWindow
    Private ActualPath As String
    Private _FileToLoad As String
    Private _SelectedPath As String
    Private _SelectedFile As String
    ''' <summary>
    ''' Set when the last preview failed a check or could not be read; while set, closing with a
    ''' file chosen is cancelled and printing does nothing.
    ''' </summary>
    Private Errore As Boolean = False
    ''' <summary>
    ''' Box rebuilt from the last previewed file; its size and elements feed the print margins, so
    ''' it stays Nothing until a file has loaded that far.
    ''' </summary>
    Private appPass As Passepartout
    ''' <summary>
    ''' Path segment index shared by ExpandTree and Ricorsiva; it counts how many segments of
    ''' ParsePath have been matched so far.
    ''' </summary>
    Private i As Integer = 0
    Private ParsePath As String()
    Public Property FileToLoad()
        Get
            Return _FileToLoad
        End Get
        Set(ByVal value)
            _FileToLoad = value
        End Set
    End Property
    Public Property SelectedPath() As String
        Get
            Return _SelectedPath
        End Get
        Set(ByVal value As String)
            _SelectedPath = value
        End Set
    End Property

    ''' <summary>
    ''' Loader threads started by selecting a file; they are aborted before a new one starts and
    ''' when the window closes.
    ''' </summary>
    Private threadList As New System.Collections.Generic.List(Of System.Threading.Thread)
    ''' <summary>
    ''' A close with a file chosen is refused while Errore is set, so a file whose preview failed
    ''' cannot be returned; Cancel clears FileToLoad first, so it still closes. Otherwise the loader
    ''' threads are aborted, ignoring any error from Abort.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Errore = True And FileToLoad <> "" Then
            e.Cancel = True
        Else
            _SelectedFile = ""
            For Each th In threadList
                Try
                    th.Abort()

                Catch ex As Exception
                End Try
            Next
            threadList.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Sets up language, theme colour, drive roots and the start folder, then lists its .vxml
    ''' files. Any exception silently stops the remaining steps, so an unreadable start folder
    ''' leaves the list empty and skips the frame.
    ''' </summary>
    Private Sub frmImportXml_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Lingua.GeneraFileLingua(Me, Title)
            Lingua.ImpostaLingua(Me, Title)
            ' Only these five theme names change the preview background; any other value leaves it
            ' unchanged.
            Select Case VSettings.ColorTheme.ToUpper
                Case "RED"
                    canvasPrev.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFFF5E00"))
                Case "GREEN"
                    canvasPrev.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFB0C81D"))
                Case "BLUE"
                    canvasPrev.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FF00ADFF"))
                Case "YELLOW"
                    canvasPrev.Background = New SolidColorBrush(FunzioniGrafiche.Hex2RGB("#FFE0B509"))    'E0B509
                Case "WHITE"
                    canvasPrev.Background = New SolidColorBrush(Colors.White)
            End Select


            ' Each drive becomes a root whose Tag holds its path and whose single child is
            ' dummynode, so folder_Expanded can fill it on first expansion.
            For Each s As String In Directory.GetLogicalDrives()
                    Dim item As New TreeViewItem()
                    item.Header = s
                    item.Tag = s
                    item.FontWeight = FontWeights.Normal
                    item.Items.Add(dummynode)
                    AddHandler item.Expanded, AddressOf folder_Expanded
                    TreeView1.Items.Add(item)
                Next

                ' The start folder is the .vxml default path when set, else the general default
                ' path.
                If VSettings.VXMLDefaultPAth <> "" Then
                    txtFilesPath.Text = VSettings.VXMLDefaultPAth
                Else
                    txtFilesPath.Text = VSettings.DefaultPasspartoutPath
                End If
                ' Expansion errors are ignored so the file list below is still filled.
                Try
                    ExpandTree()
                Catch ex As Exception

                End Try



            Dim dirInfo As New DirectoryInfo(txtFilesPath.Text)

                Dim files As FileInfo() = dirInfo.GetFiles

                lbxFiles.Items.Clear()
                For Each dr As FileInfo In files
                    ' Matching is case-insensitive because the extension is upper-cased before the
                    ' compare.
                    If dr.Extension.ToUpper = ".VXML" Then
                        lbxFiles.Items.Add(dr.Name)
                    End If
                Next
            Me.Width = Me.Width + 1 'For Redraw Form
            DisegnaCornice()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the full path by walking from the selected node up to its root and prepending each
    ''' header. Example: selecting Box under Data under C:\ builds C:\Data\\Box\, because a \ suffix
    ''' joins the names. The Replace below then turns this into C:\Data\Box\ for the text box. The
    ''' folder's .vxml files are then listed, and any read error is shown in a message box.
    ''' </summary>
    Private Sub TreeView1_SelectedItemChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Object)) Handles TreeView1.SelectedItemChanged
        ' Da TreeView Selezionato To Directd Selezionata in Txt
        Dim tvi As TreeViewItem = DirectCast(DirectCast(sender, TreeView).SelectedItem, TreeViewItem)
        If tvi IsNot Nothing Then
            SelectedPath = ""
            Dim Temp As String = ""
            Dim TempSufix As String = ""
            Do
                Temp = tvi.Header.ToString
                ' A header holding a backslash is a root (a drive such as C:\ or a chosen folder),
                ' which already ends with the separator, so no extra one goes before the child
                ' part.
                If Temp.Contains("\") Then
                    TempSufix = ""
                End If
                If Not Temp.EndsWith("\") Then Temp += "\"
                SelectedPath = Temp & TempSufix & SelectedPath ' For Multpath Selection
                ' The loop ends at a node whose parent is the TreeView itself, that is a root.
                If tvi.Parent.GetType.Equals(GetType(TreeView)) Then
                    Exit Do
                End If
                tvi = DirectCast(tvi.Parent, TreeViewItem)
                TempSufix = "\"
            Loop
            ActualPath = SelectedPath
            ' Collapsing \\ also shortens the leading \\ of a network path to one \, so one is put
            ' back in front: \\server\share\ stays \\server\share\.
            txtFilesPath.Text = If(SelectedPath.StartsWith("\\"), "\", "") & SelectedPath.Replace("\\", "\")
            Dim dirInfo As New DirectoryInfo(SelectedPath)
            Try
                Dim files As FileInfo() = dirInfo.GetFiles
                lbxFiles.Items.Clear()
                For Each dr As FileInfo In files
                    If dr.Extension.ToUpper = ".VXML" Then
                        lbxFiles.Items.Add(dr.Name)
                    End If
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try


        End If
    End Sub

    ''' <summary>
    ''' Placeholder child that marks a folder node as not yet filled; folder_Expanded compares it by
    ''' reference.
    ''' </summary>
    Private dummynode As Object = New Object()

    Private Sub folder_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim item As TreeViewItem = DirectCast(sender, TreeViewItem)

        ' Fills a node only once: after the first fill it no longer holds just dummynode, so later
        ' expansions return here.
        If (item.Items.Count <> 1) OrElse (item.Items(0) IsNot dummynode) Then Return

        ' The placeholder is removed before listing, so a folder that cannot be read ends up with
        ' no children and the error is ignored.
        item.Items.Clear()
        Try
            For Each s As String In Directory.GetDirectories(item.Tag.ToString())
                Dim subitem As New TreeViewItem()
                ' The header is only the last path segment, while Tag keeps the full path used for
                ' the next listing.
                subitem.Header = s.Substring(s.LastIndexOf("\") + 1)
                subitem.Tag = s
                subitem.FontWeight = FontWeights.Normal
                subitem.Items.Add(dummynode)
                AddHandler subitem.Expanded, AddressOf folder_Expanded
                item.Items.Add(subitem)
            Next
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Expands and selects the tree nodes that match txtFilesPath. Example: C:\Data\Box splits into
    ''' C:, Data and Box, and the root C:\ matches the first segment plus \. Ricorsiva then matches
    ''' Data and Box by header, ignoring case, and selects Box when i reaches 3. A trailing \ adds
    ''' an empty last segment, so the last folder is expanded but not selected.
    ''' </summary>
    Private Sub ExpandTree()
        ParsePath = txtFilesPath.Text.Split("\")
        i = 0
        For Each nodo As TreeViewItem In TreeView1.Items
            If nodo.Header.ToString.ToUpper = ParsePath(0).ToUpper & "\" Then
                i += 1
                ' Setting IsExpanded raises Expanded, which replaces dummynode with the real
                ' subfolders before Ricorsiva walks them.
                nodo.IsExpanded = True
                Ricorsiva(nodo)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Depth-first walk that follows only children whose header equals the next path segment.
    ''' Selecting the last one raises SelectedItemChanged, which rewrites the path text and the file
    ''' list.
    ''' </summary>
    Private Sub Ricorsiva(ByVal nodo As TreeViewItem)
        For Each nd As TreeViewItem In nodo.Items
            If i < ParsePath.Count Then
                If nd.Header.ToString.ToUpper = ParsePath(i).ToUpper Then
                    i += 1
                    nd.IsExpanded = True
                    If i = ParsePath.Count Then
                        nd.IsSelected = True
                    End If
                    Ricorsiva(nd)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears the preview and stops any earlier loader before starting one for the new file.
    ''' </summary>
    Private Sub lbxFiles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbxFiles.SelectionChanged
        canvasPrev.Children.Clear()
        For Each th In threadList
            Try
                th.Abort()
            Catch ex As Exception
            End Try
        Next
        threadList.Clear()

        ' _SelectedFile names the file being previewed; carica compares against it to notice a
        ' newer selection.
        _SelectedFile = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        Dim th2 As New System.Threading.Thread(AddressOf DoCarica)
        threadList.Add(th2)
        th2.Start()
        DoEvents(Me.Dispatcher) '  Will process outstanding messages in the queue
    End Sub

    ''' <summary>
    ''' Runs on the worker thread only to queue carica on the UI thread at Background priority and
    ''' wait for it; the abort raised when a newer selection arrives is swallowed here.
    ''' </summary>
    Private Sub DoCarica()
        Try
            Me.Dispatcher.Invoke(New System.Action(AddressOf carica), System.Windows.Threading.DispatcherPriority.Background)
        Catch ex As ThreadAbortException

        End Try
    End Sub

    ''' <summary>
    ''' Loads the selected file on the UI thread. Table 0 of the DataSet holds the header row (unit,
    ''' size, customer and order fields), and each further table holds one element in its row 0
    ''' (Layer, TypeOfCut, ToolCode, Geometry). All element tables are checked before anything is
    ''' drawn, and the first failing check shows its alert, sets Errore and stops. Any exception,
    ''' such as a missing column, shows the invalid file alert instead.
    ''' </summary>
    Private Sub carica()
        Try
            Errore = False
            Dim Filetoopen As String = _SelectedFile

            If Not File.Exists(Filetoopen) Then 'File deleted
                Return
            End If
            If Filetoopen <> _SelectedFile Then
                lbxFiles.InvalidateArrange()
                Exit Sub
            End If

            Dim ds As New DataSet
            ' The schema is read first so the tables and columns exist with their declared types
            ' before the rows are loaded.
            ds.ReadXmlSchema(Filetoopen)
            ds.ReadXml(Filetoopen)

            ' Fields are reset to - so a file that fails validation shows no values left over from
            ' the previous one.
            txtW.Text = "-"
            txtH.Text = "-"
            txtUM.Text = "-"
            txtCustomerID.Text = "-"
            txtCustomerName.Text = "-"
            txtCustomerAddress.Text = "-"
            txtNorder.Text = "-"
            txtDate.Text = "-"
            txtDueDate.Text = "-"
            txtNote.Text = "-"

            ' Validation looks only at row 0 of each element table; it starts at 1 because table 0
            ' is the header.
            For i As Integer = 1 To ds.Tables.Count - 1
                If Not VStudioClass.Utility.LayerValido(CInt(ds.Tables(i).Rows(0)("Layer"))) Then
                    lblAlert.Content = Lingua.MLingua(17, "Layer non valido")
                    lblAlert.Visibility = Windows.Visibility.Visible
                    imgDanger1.Visibility = Windows.Visibility.Visible
                    imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    Exit Sub
                End If
                If Not VStudioClass.Utility.LavorazioneValida(CInt(ds.Tables(i).Rows(0)("TypeOfCut"))) Then
                    lblAlert.Content = Lingua.MLingua(18, "Tipo lavorazione non valido")
                    lblAlert.Visibility = Windows.Visibility.Visible
                    imgDanger1.Visibility = Windows.Visibility.Visible
                    imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    DisegnaCornice()
                    Exit Sub
                End If
                If Not VStudioClass.Utility.ToolValido(CStr(ds.Tables(i).Rows(0)("ToolCode")), ListaTool) Then
                    lblAlert.Content = Lingua.MLingua(19, "Untesile non valido")
                    lblAlert.Visibility = Windows.Visibility.Visible
                    imgDanger1.Visibility = Windows.Visibility.Visible
                    imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    DisegnaCornice()
                    Exit Sub
                End If
                If Not VStudioClass.Utility.ToolELavCongrui(CStr(ds.Tables(i).Rows(0)("ToolCode")), CInt(ds.Tables(i).Rows(0)("TypeOfCut")), ListaTool) Then
                    lblAlert.Content = Lingua.MLingua(20, "Tool e lavorazione non congrui")
                    lblAlert.Visibility = Windows.Visibility.Visible
                    imgDanger1.Visibility = Windows.Visibility.Visible
                    imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    DisegnaCornice()
                    Exit Sub
                End If
            Next

            lblAlert.Visibility = Windows.Visibility.Hidden
            imgDanger1.Visibility = Windows.Visibility.Hidden
            imgDanger2.Visibility = Windows.Visibility.Hidden

            ' Factor from the file's unit to the unit in the settings. Example: with the file in
            ' MM and the settings in INCH, a width of 254 times 0.03937... gives 10. An unknown
            ' unit on either side leaves the factor at 1.
            Dim scaleCorrector As Double = 1
            If ds.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("MM") Then
                If VSettings.UM.ToUpper = "MM" Then scaleCorrector = 1
                If VSettings.UM.ToUpper = "INCH" Then scaleCorrector = 0.03937007874015748
                If VSettings.UM.ToUpper = "CM" Then scaleCorrector = 0.1
            End If
            If ds.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("INCH") Then
                If VSettings.UM.ToUpper = "MM" Then scaleCorrector = 25.4
                If VSettings.UM.ToUpper = "INCH" Then scaleCorrector = 1
                If VSettings.UM.ToUpper = "CM" Then scaleCorrector = 2.54
            End If
            If ds.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("CM") Then
                If VSettings.UM.ToUpper = "MM" Then scaleCorrector = 10
                If VSettings.UM.ToUpper = "INCH" Then scaleCorrector = 0.39370078740157477
                If VSettings.UM.ToUpper = "CM" Then scaleCorrector = 1
            End If

            ' Val reads the leading number of the text and gives 0 when the text does not start
            ' with one.
            Dim W As Double = Val(ds.Tables(0).Rows(0).Item("Width")) * scaleCorrector
            Dim H As Double = Val(ds.Tables(0).Rows(0).Item("Height")) * scaleCorrector

            ' A fresh box replaces the previous one, so appPass describes the file now being
            ' previewed.
            appPass = New Passepartout(W, H)
            appPass.isBox = True
            appPass.PassElements.Clear()

            txtW.Text = W
            txtH.Text = H
            txtNote.Text = (CStr(ds.Tables(0).Rows(0)("Notes")))
            txtUM.Text = (CStr(ds.Tables(0).Rows(0)("UM")))
            txtCustomerID.Text = (CStr(ds.Tables(0).Rows(0)("CustomerID")))
            txtCustomerName.Text = (CStr(ds.Tables(0).Rows(0)("CustomerName")))
            txtCustomerAddress.Text = (CStr(ds.Tables(0).Rows(0)("Address")))
            txtNorder.Text = (CStr(ds.Tables(0).Rows(0)("OrderID")))
            txtDate.Text = (CStr(ds.Tables(0).Rows(0)("OrderDate")))
            txtDueDate.Text = (CStr(ds.Tables(0).Rows(0)("DueDate")))
            txtNote.Text = (CStr(ds.Tables(0).Rows(0)("Notes")))

            ' The canvas is sized and framed before the elements are drawn, so Draw works on the
            ' preview size for this box.
            CalcolaCanvasSize(W, H)
            DisegnaCornice()
            DoEvents(Me.Dispatcher) '  Will process outstanding messages in the queue

            For i As Integer = 1 To ds.Tables.Count - 1
                UNDO = False

                Dim listaPG As New List(Of PathGeometry)
                ' Each element's geometry string is scaled by the same factor as the box size,
                ' keeping parts and box in one unit.
                listaPG.Add(TrasformGeo.FromStringToGeo(CStr(ds.Tables(i).Rows(0)("Geometry")), scaleCorrector))
                Dim grd As New V000(listaPG)
                Dim Layer As Integer = (CInt(ds.Tables(i).Rows(0)("Layer")))
                Dim ListLayer As New List(Of Short)
                ListLayer.Add(Layer)
                Dim ListTyp As New List(Of VStudioClass.EnumClass.TypeOfCut)
                ListTyp.Add(CInt(ds.Tables(i).Rows(0)("TypeOfCut")))
                Dim ListoTool As New List(Of String)
                ListoTool.Add(VStudioClass.Utility.ConvertiToolCode(CStr(ds.Tables(i).Rows(0)("ToolCode"))))

                ' Each element is built from single-entry lists: one geometry, one layer, one cut
                ' type and one converted tool code.
                Dim mPassElement As New PassElement(grd, ListLayer, ListTyp, ListoTool)

                canvasPrev.InvalidateArrange()
                canvasPrev.InvalidateMeasure()
                canvasPrev.InvalidateVisual()
                ' Copies the rendered size back into Width and Height, which CalcolaCanvasSize
                ' then sets again from W and H.
                canvasPrev.Height = canvasPrev.ActualHeight
                canvasPrev.Width = canvasPrev.ActualWidth

                ' DoEvents below lets queued input run, so the user may pick another file while
                ' drawing is under way; each of these checks stops drawing once _SelectedFile
                ' names a different file.
                If Filetoopen <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Exit Sub
                End If

                CalcolaCanvasSize(W, H)

                If Filetoopen <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Exit Sub
                End If

                mPassElement.Draw(canvasPrev, W, H, False)

                If Filetoopen <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Exit Sub
                End If

                appPass.PassElements.Add(mPassElement)
                DoEvents(Me.Dispatcher)

                If Filetoopen <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Exit Sub
                End If
            Next

            ' Stacks the drawn images by size once every element is on the canvas.
            SetZindex()
        Catch ex As Exception
            ' After an error the fields keep their last values and any elements already drawn
            ' stay; Errore then blocks returning the file and printing.
            Errore = True
            lblAlert.Content = Lingua.MLingua(23, "File non valido")
            lblAlert.Visibility = Windows.Visibility.Visible
            imgDanger1.Visibility = Windows.Visibility.Visible
            imgDanger2.Visibility = Windows.Visibility.Visible
            DisegnaCornice()
            DoEvents(Me.Dispatcher)
        End Try

    End Sub

    ''' <summary>
    ''' Draws a Gainsboro border of thickness 4 the size of the canvas at its top-left corner;
    ''' callers add it after sizing the canvas so it matches.
    ''' </summary>
    Private Sub DisegnaCornice()
        Dim r As New Rectangle()
        r.Width = canvasPrev.Width
        r.Height = canvasPrev.Height
        r.Stroke = New SolidColorBrush(Colors.Gainsboro)
        r.StrokeThickness = 4
        canvasPrev.Children.Add(r)
        Canvas.SetLeft(r, 0)
        Canvas.SetTop(r, 0)
    End Sub
    ''' <summary>
    ''' Walks up the visual tree from the clicked element; only a hit inside a ListBoxItem chooses
    ''' the file, so double-clicks on the scrollbar or on empty space do nothing.
    ''' </summary>
    Private Sub lbxFiles_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick
        Dim Hit As UIElement = lbxFiles.InputHitTest(e.GetPosition(lbxFiles))
        While Hit IsNot lbxFiles
            If TypeOf Hit Is ListBoxItem Then
                FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                Me.Close()
            End If

            Hit = VisualTreeHelper.GetParent(Hit)
        End While
    End Sub

    ''' <summary>
    ''' Pumps the dispatcher: the empty handler is queued at Background priority and Invoke waits
    ''' for it, so queued work of higher priority, such as layout and rendering, runs first.
    ''' </summary>
    Public Shared Sub DoEvents(dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New System.Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    Private Shared Sub DoEventsHandler()
        End Sub

    ''' <summary>
    ''' Fits the box's aspect ratio into a 440 by 440 preview. Example: W 600 and H 300 give 440 by
    ''' 220, W 300 and H 600 give 220 by 440, and a square gives 440 by 440. Errors are ignored and
    ''' the size stays as it was.
    ''' </summary>
    Private Sub CalcolaCanvasSize(ByVal w As Double, ByVal h As Double)
        Try


            Dim w2 As Single = CSng(w)
            Dim h2 As Single = CSng(h)
            Dim FinalH As Integer = 440
            Dim FinalW As Integer = 440   'Larghezza disponibile
            If w2 > h2 Then
                canvasPrev.Width = FinalW 'Settiamo la larghezza della preview
                canvasPrev.Height = FinalW * h2 / w2
                If canvasPrev.Height >= FinalH Then
                    canvasPrev.Height = FinalH
                    canvasPrev.Width = FinalH * FinalW / FinalH
                End If
            End If
            If w2 < h2 Then
                canvasPrev.Height = FinalH
                canvasPrev.Width = FinalH * w2 / h2
                If canvasPrev.Width >= FinalW Then
                    canvasPrev.Width = FinalW
                    canvasPrev.Height = FinalW * FinalH / FinalW
                End If
            End If
            If w2 = h2 Then
                canvasPrev.Height = System.Math.Min(FinalW, FinalH)
                canvasPrev.Width = canvasPrev.Height
            End If

            canvasPrev.InvalidateMeasure()
            canvasPrev.InvalidateArrange()
            canvasPrev.InvalidateVisual()
            canvasPrev.InvalidateArrange()
            canvasPrev.InvalidateMeasure()
            canvasPrev.InvalidateVisual()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the selected file path and closes; with nothing selected it warns and stays open.
    ''' </summary>
    Private Sub cmdOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmdOpen.Click
        If lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        Else
            MsgBox(Lingua.MLingua(81, "No Selected Item"))
            Return
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' An empty FileToLoad means no file was chosen; it also lets Window_Closing allow the close
    ''' after a failed preview.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        FileToLoad = ""
        Me.Close()
    End Sub

    Private Sub lbxFiles_KeyDown(sender As Object, e As KeyEventArgs) Handles lbxFiles.KeyDown
        ' Enter on a selected item opens it the same way as cmdOpen.
        If e.Key = Key.Return AndAlso lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' A double left click on the preview opens the selected file the same way as cmdOpen.
    ''' </summary>
    Private Sub canvasPrev_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles canvasPrev.MouseLeftButtonDown
        If e.ClickCount >= 2 Then
            If e.LeftButton = MouseButtonState.Pressed Then
                If lbxFiles.SelectedItem IsNot Nothing Then
                    FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                Else
                    If lbxFiles.SelectedItem Is Nothing Then
                        MsgBox(Lingua.MLingua(81, "No Selected Item"))
                        Return
                    End If
                End If
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the selected folder visible after a resize: it is brought into view, then the tree is
    ''' paged down and moved up one line. With no selection or no ScrollViewer the calls throw and
    ''' the error is ignored.
    ''' </summary>
    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            TreeView1.SelectedItem.bringintoview()
            Dim Scv As ScrollViewer = GetScrollViewer(TreeView1)
            Scv.PageDown()
            Scv.LineUp()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree that returns o itself or its first ScrollViewer
    ''' descendant, or Nothing when there is none.
    ''' </summary>
    Public Shared Function GetScrollViewer(o As DependencyObject) As DependencyObject
        If TypeOf o Is ScrollViewer Then Return o
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(o) - 1
            Dim child = VisualTreeHelper.GetChild(o, i)
            Dim result = GetScrollViewer(child)
            If result Is Nothing Then
                Continue For
            Else
                Return result
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Riordino Canvas.children Per Z-index
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetZindex()

        ' Only Image children are reordered; other children, such as the border rectangle, keep
        ' their Z-index.
        Dim ImageList As New List(Of System.Windows.Controls.Image)
        ImageList.Clear()
        For Each shape In canvasPrev.Children
            If TypeOf shape Is System.Windows.Controls.Image Then
                ImageList.Add(DirectCast(shape, System.Windows.Controls.Image))
            End If
        Next
        ' Media sort
        ImageList.Sort(Function(ui1 As System.Windows.UIElement, ui2 As System.Windows.UIElement)
                           Return (FunzioniGrafiche.DrGr(ui1).Bounds.Width * FunzioniGrafiche.DrGr(ui1).Bounds.Height).CompareTo(FunzioniGrafiche.DrGr(ui2).Bounds.Width * FunzioniGrafiche.DrGr(ui2).Bounds.Height)
                       End Function)
        ' After the ascending sort by bounding-box area the list is reversed, so the largest image
        ' gets Z-index 0 and smaller ones are stacked above it and stay visible.
        ImageList.Reverse()

        Dim i2 As Integer = 0
        For Each itm4 As System.Windows.Controls.Image In ImageList
            Panel.SetZIndex(itm4, i2)
            i2 += 1
        Next
    End Sub

    ''' <summary>
    ''' Lets the user pick any folder and replaces the drive roots with that single folder as the
    ''' root.
    ''' </summary>
    Private Sub cmdLan_Click(sender As Object, e As RoutedEventArgs) Handles cmdLan.Click
        Dim ListaPath As New List(Of String)


        Dim BrowseFolder As New System.Windows.Forms.FolderBrowserDialog


        BrowseFolder.ShowDialog()
        ListaPath.Add(BrowseFolder.SelectedPath)

        ' An empty SelectedPath means no folder was picked, and tree and list stay as they were.
        If ListaPath(0) <> "" Then
            TreeView1.Items.Clear()
            For Each selItm As String In ListaPath
                Dim item As New TreeViewItem()
                item.Header = selItm
                item.Tag = selItm
                item.FontWeight = FontWeights.Normal
                item.Items.Add(dummynode)
                AddHandler item.Expanded, AddressOf folder_Expanded
                TreeView1.Items.Add(item)
            Next

            txtFilesPath.Text = ListaPath(0)
            Try
                ExpandTree()
            Catch ex As Exception
            End Try

            Try
                Dim dirInfo As New DirectoryInfo(txtFilesPath.Text)
                Dim files As FileInfo() = dirInfo.GetFiles()
                lbxFiles.Items.Clear()
                For Each dr As FileInfo In files
                    If dr.Extension.ToUpper = ".VXML" Then
                        lbxFiles.Items.Add(dr.Name)
                    End If
                Next
            Catch ex As Exception
                ' An unreadable folder leaves an empty file list.
                lbxFiles.Items.Clear()
            End Try
        End If


    End Sub

    Private Sub txtFind_KeyDown(sender As Object, e As KeyEventArgs) Handles txtFind.KeyDown
        If e.Key = Key.Enter Then
            ' Enter in the search box opens the selected file the same way as cmdOpen.
            cmdOpen_Click(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Up and Down typed in the search box move focus to the list and resend the key there, so the
    ''' arrows step through the filtered files.
    ''' </summary>
    Private Sub txtFind_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtFind.PreviewKeyDown
        If e.Key = Key.Down Or e.Key = Key.Up Then
            lbxFiles.Focus()
            lbxFiles.RaiseEvent(New KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(lbxFiles), 0, e.Key) With {.RoutedEvent = Keyboard.KeyDownEvent})
        End If
    End Sub

    ''' <summary>
    ''' Shows only the file names that contain the search text, ignoring case, then selects the
    ''' first visible one, which starts its preview; the Try ignores any error from that selection.
    ''' </summary>
    Private Sub txtFind_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFind.TextChanged
        lbxFiles.Items.Filter = New Predicate(Of [Object])(Function(obj)
                                                               If DirectCast(obj, [String]).ToUpper.Contains(txtFind.Text.ToUpper) Then
                                                                   Return True
                                                               Else
                                                                   Return False
                                                               End If
                                                           End Function)
        Try
            lbxFiles.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mnuDelete_Click(sender As Object, e As RoutedEventArgs) Handles mnuDelete.Click
        ' The file is moved into the deleted folder of the settings (the one cmdDeleted lists), not
        ' deleted; with none set, or when that folder is the one shown, into a fixed folder.
        If lbxFiles.SelectedItem Is Nothing Then Return
        If MsgBox(Lingua.MLingua(124, "Sicuri di voleri eliminare il file selezioanto dal PC?"), vbQuestion + vbYesNo) = vbYes Then

            Dim removedPath As String = VSettings.VXMLDeletedDefaultPath
            If removedPath = "" OrElse String.Equals(removedPath.TrimEnd("\"c), txtFilesPath.Text.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then removedPath = "C:\Temp\aa\removed"
            If Not Directory.Exists(removedPath) Then
                Directory.CreateDirectory(removedPath)
            End If

            ' File.Delete first removes any file of the same name in the target, since File.Move
            ' will not overwrite one; it does nothing when there is none.
            File.Delete(removedPath & "\" & lbxFiles.SelectedItem)
            File.Move(txtFilesPath.Text & "\" & lbxFiles.SelectedItem, removedPath & "\" & lbxFiles.SelectedItem)

            ' The list entry is removed by index, then the selection is cleared.
            lbxFiles.Items.RemoveAt(lbxFiles.SelectedIndex)
            lbxFiles.SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' Shows the deleted folder from the settings and lists its .vxml files; an unreadable folder
    ''' empties the list.
    ''' </summary>
    Private Sub cmdDeleted_Click(sender As Object, e As RoutedEventArgs) Handles cmdDeleted.Click
        txtFilesPath.Text = VSettings.VXMLDeletedDefaultPath


        Try
            ExpandTree()
        Catch ex As Exception

        End Try



        Try
            Dim dirInfo As New DirectoryInfo(txtFilesPath.Text)

            Dim files As FileInfo() = dirInfo.GetFiles

            lbxFiles.Items.Clear()
            For Each dr As FileInfo In files
                If dr.Extension.ToUpper = ".VXML" Then
                    lbxFiles.Items.Add(dr.Name)
                End If
            Next
        Catch ex As Exception
            lbxFiles.Items.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Bounding box of every aperture geometry of every element in appPass; the ±1E+08 seeds are
    ''' replaced by the first bounds met, so a file must have loaded before this is called.
    ''' </summary>
    Private Function MultiSelectBoundReal() As Rect
        Dim minX As Double = 1E+08
        Dim minY As Double = 1E+08
        Dim maxX As Double = -1E+08
        Dim maxY As Double = -1E+08

        For Each PasElm As PassElement In appPass.PassElements
            For Each Apert As Apertura In PasElm.Apertures
                If Apert.GeoDraw.Geometry.Bounds.Left < minX Then
                    minX = Apert.GeoDraw.Geometry.Bounds.Left
                End If
                If Apert.GeoDraw.Geometry.Bounds.Right > maxX Then
                    maxX = Apert.GeoDraw.Geometry.Bounds.Right
                End If
                If Apert.GeoDraw.Geometry.Bounds.Top < minY Then
                    minY = Apert.GeoDraw.Geometry.Bounds.Top
                End If
                If Apert.GeoDraw.Geometry.Bounds.Bottom > maxY Then
                    maxY = Apert.GeoDraw.Geometry.Bounds.Bottom
                End If
            Next
        Next
        Dim PointInizio As New Windows.Point(minX, minY)
        Dim PointFine As New Windows.Point(maxX, maxY)

        Return New Windows.Rect(PointInizio, PointFine)
    End Function
    ''' <summary>
    ''' Prints only a preview that loaded without errors. The margins are the gaps between the drawn
    ''' bounds and the box. Example: a box of 500 by 400 with bounds 50..450 by 30..370 gives left
    ''' 50, right 50, bottom 30 and top 30. The bounds' Top feeds PrintBottom and their Bottom feeds
    ''' PrintTop.
    ''' </summary>
    Private Sub cmdPrint_Click(sender As Object, e As RoutedEventArgs) Handles cmdPrint.Click
        If Errore = True Then Return
        If lbxFiles.SelectedIndex = -1 Then Return

        Dim Frm As New frmPrintXml

        Dim ApparentBound = MultiSelectBoundReal()
        Frm.PrintLeft = ApparentBound.Left
        Frm.PrintBottom = ApparentBound.Top
        Frm.PrintRight = appPass.Width - ApparentBound.Right
        Frm.PrintTop = appPass.Height - ApparentBound.Bottom

        Frm.title = CStr(lbxFiles.SelectedItem)

        ' The file is copied as PrintPass.vxml into the settings folder before the print window
        ' opens.
        File.Copy(txtFilesPath.Text & "\" & lbxFiles.SelectedItem, PathSettings & "\PrintPass.vxml")

        Frm.ShowDialog()
    End Sub
End Class
