' A WPF dialog for browsing folders and choosing a .vxml file to import. A tree of drives and
' folders loads its children lazily, and picking a folder fills a list with the .vxml files in it.
' Selecting a file starts a worker thread that hands the loading back to the dispatcher. The load
' reads the file into a DataSet, checks every cut table, fills the header fields and draws each
' geometry into canvasPrev, while also building appPass. Several members share state:
' _SelectedFile tells the load whether it is out of date, Errore blocks closing and printing, and
' FileToLoad holds the result when the window closes.
Imports System.IO
Imports System.Data
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports VStudioWDLL

Partial Public Class frmImportXml
    Inherits Window

    ''' <summary>
    ''' Placeholder child added to every folder node that has not been expanded yet, so WPF shows an
    ''' expander; folder_Expanded finds it by reference, not by value.
    ''' </summary>
    Dim dummynode As Object = New Object()
    ''' <summary>
    ''' The path built by TreeView1_SelectedItemChanged before its double backslashes are collapsed;
    ''' nothing else in this class reads it.
    ''' </summary>
    Dim ActualPath As String
#Region "Property"
    Dim _FileToLoad As String
    ''' <summary>
    ''' Holds the full path of the chosen file when the window closes; cmdCancel sets it to empty.
    ''' Window_Closing also reads it to decide whether closing is allowed.
    ''' </summary>
    Public Property FileToLoad
        Get
            Return _FileToLoad
        End Get
        Set(value)
            _FileToLoad = value
        End Set
    End Property

    Private _SelectedPath As String
    ''' <summary>
    ''' Rebuilt from the tree each time the selection changes; it ends with a backslash, for example
    ''' "C:\Data\\Xml\".
    ''' </summary>
    Public Property SelectedPath() As String
        Get
            Return _SelectedPath
        End Get
        Set(ByVal value As String)
            _SelectedPath = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Closing is refused while the previewed file failed to load and a file name is still set.
    ''' Otherwise pending loads are stopped, so no background load touches the window after it
    ''' closes.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Errore = True And FileToLoad <> "" Then
            e.Cancel = True
            Return
        End If
        ' Clearing the current file makes any load still running see its file as out of date and
        ' return.
        _SelectedFile = ""
        ' Abort is wrapped one thread at a time so that a thread that has already finished cannot
        ' stop the loop.
        For Each Th In threadList
            Try
                Th.Abort()
            Catch ex As Exception

            End Try
        Next
        threadList.Clear()
    End Sub
    ''' <summary>
    ''' Sets the language and the theme colour, adds one root node per logical drive, opens the tree
    ''' at the default folder and lists its .vxml files; any failure leaves the dialog partly
    ''' filled.
    ''' </summary>
    Private Sub frmImportXml_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            Lingua.GeneraFileLingua(Me, Title)
            Lingua.ImpostaLingua(Me, Title)
            ' Only these five theme names change the preview background; any other value keeps the
            ' colour set in the XAML.
            Select Case VSettings.ColorTheme.ToUpper
                Case "RED"
                    Me.canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
                Case "GREEN"
                    Me.canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
                Case "BLUE"
                    Me.canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
                Case "YELLOW"
                    Me.canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFE0B509"))
                Case "WHITE"
                    Me.canvasPrev.Background = New SolidColorBrush(Colors.White)
            End Select

            ' Each drive root keeps its path in Tag, which folder_Expanded later uses to list
            ' subfolders.
            Dim drivers() As String = Directory.GetLogicalDrives(), driver As String
            For Each driver In drivers
                Dim ddItem As New TreeViewItem()
                ddItem.Header = driver
                ddItem.Tag = driver
                ddItem.FontWeight = FontWeights.Normal
                ' The dummy child makes the drive expandable without reading the disk until the
                ' user opens it.
                ddItem.Items.Add(dummynode)
                AddHandler ddItem.Expanded, AddressOf folder_Expanded
                TreeView1.Items.Add(ddItem)
            Next
            ' The XML default folder wins over the passepartout folder when it is not empty.
            If VSettings.VXMLDefaultPAth <> "" Then
                txtFilesPath.Text = VSettings.VXMLDefaultPAth
            Else
                txtFilesPath.Text = VSettings.DefaultPasspartoutPath
            End If

            ' A default folder that does not match any tree node must not stop the file list below
            ' from loading.
            Try
                ExpandTree()
            Catch ex As Exception
            End Try

            Dim ddir As New DirectoryInfo(txtFilesPath.Text)
            Dim Files() As FileInfo = ddir.GetFiles
            lbxFiles.Items.Clear()
            For Each f In Files
                If f.Extension.ToUpper = ".VXML" Then
                    lbxFiles.Items.Add(f.Name)
                End If
            Next

            ' Changing the width raises SizeChanged, so Window_SizeChanged scrolls the tree to the
            ' node that ExpandTree selected.
            Me.Width += 1
            DisegnaCornice()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds the folder path by walking from the selected node up to the root, then lists the
    ''' .vxml files in that folder.
    ''' </summary>
    Private Sub TreeView1_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles TreeView1.SelectedItemChanged
        Dim tvi As TreeViewItem = CType(CType(sender, TreeView).SelectedItem, TreeViewItem)
        If Not tvi Is Nothing Then
            SelectedPath = ""
            Dim App As String = ""
            Dim backs As String = ""
            ' Each pass puts the current header in front of the path built so far. For root "C:\",
            ' child "Data" and grandchild "Xml" the result is "Data\" + "\" + "Xml\", then
            ' "C:\Data\\Xml\".
            Do
                App = tvi.Header.ToString()
                ' A header that already holds a backslash (a drive or a full folder path used as
                ' root) adds no extra separator.
                If App.Contains("\") Then
                    backs = ""
                End If
                If Not App.EndsWith("\") Then
                    App &= "\"
                End If
                ' The doubled separator this can produce is collapsed only in the text box;
                ' SelectedPath keeps it.
                SelectedPath = App & backs & SelectedPath
                ' A node whose parent is the TreeView itself is a root, so the walk stops there.
                If tvi.Parent.GetType.Equals(GetType(TreeView)) Then
                    Exit Do
                Else
                    tvi = tvi.Parent
                    backs = "\"
                End If
            Loop
            ActualPath = SelectedPath
            ' Collapsing "\\" would also cut a UNC prefix down to one backslash, so a leading
            ' backslash is added back when the path started with two.
            txtFilesPath.Text = If(SelectedPath.StartsWith("\\"), "\", "") & SelectedPath.Replace("\\", "\")
            Dim ddir As New DirectoryInfo(SelectedPath)
            Try
                Dim Files() As FileInfo = ddir.GetFiles
                lbxFiles.Items.Clear()
                For Each f In Files
                    If f.Extension.ToUpper = ".VXML" Then
                        lbxFiles.Items.Add(f.Name)
                    End If
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Fills a folder node with its subfolders the first time it is expanded; each subfolder gets
    ''' the same dummy child and handler, so the tree grows one level at a time.
    ''' </summary>
    Private Sub folder_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim item As TreeViewItem = CType(sender, TreeViewItem)
        ' The node is filled only while its single child is the dummy, so expanding it again does
        ' not read the disk again.
        If item.Items.Count = 1 AndAlso item.Items(0) Is dummynode Then
            item.Items.Clear()
            Try
                ' A folder that cannot be read (no access, missing drive) ends up with no children
                ' because the error is swallowed after the dummy was removed.
                Dim directories() As String = Directory.GetDirectories(item.Tag.ToString())
                For Each str As String In directories
                    Dim subitem As New TreeViewItem()
                    ' The header is the last path segment; Tag keeps the full path for the next
                    ' level.
                    subitem.Header = str.Substring(str.LastIndexOf("\") + 1)
                    subitem.Tag = str
                    subitem.FontWeight = FontWeights.Normal
                    subitem.Items.Add(dummynode)
                    AddHandler subitem.Expanded, AddressOf folder_Expanded
                    item.Items.Add(subitem)
                Next
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Segments of txtFilesPath split on backslash, for example "C:\Data\Xml" gives "C:", "Data"
    ''' and "Xml"; they are shared with Ricorsiva.
    ''' </summary>
    Dim ParsePath As String()
    ''' <summary>
    ''' The number of path segments matched so far; ExpandTree resets it and Ricorsiva moves it
    ''' forward as the walk descends.
    ''' </summary>
    Dim i As Int32 = 0
    ''' <summary>
    ''' Opens the tree along the path in txtFilesPath, one matching node per segment.
    ''' </summary>
    Private Sub ExpandTree()
        ' A path ending in a backslash leaves an empty last segment, which no header matches, so
        ' the last folder is expanded but not selected.
        ParsePath = txtFilesPath.Text.Split("\")
        i = 0
        For Each item As TreeViewItem In TreeView1.Items
            ' Drive headers end with a backslash, so the first segment gets one added before the
            ' case-insensitive compare ("C:" becomes "C:\").
            If item.Header.ToString.ToUpper = ParsePath(0).ToUpper & "\" Then
                i += 1
                item.IsExpanded = True
                Ricorsiva(item)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Depth-first search of the children of a node for the next segment of ParsePath.
    ''' </summary>
    Private Sub Ricorsiva(ByVal nodo As TreeViewItem)
        For Each item As TreeViewItem In nodo.Items
            ' Setting IsExpanded raises Expanded, so folder_Expanded has already replaced the
            ' dummy with real subfolders by the time this loop walks them.
            If i < ParsePath.Count Then
                If item.Header.ToString.ToUpper = ParsePath(i).ToUpper Then
                    i += 1
                    item.IsExpanded = True
                    ' Selecting the node for the last segment raises SelectedItemChanged, which
                    ' rebuilds the path and reloads the file list.
                    If i = ParsePath.Count Then
                        item.IsSelected = True
                    End If
                    Ricorsiva(item)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Threads started for previews; each new selection aborts and forgets the old ones.
    ''' </summary>
    Dim threadList As New List(Of System.Threading.Thread)
    ''' <summary>
    ''' Clears the preview, stops any earlier load and starts a new one for the selected file.
    ''' </summary>
    Private Sub lbxFiles_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lbxFiles.SelectionChanged
        Me.canvasPrev.Children.Clear()
        For Each th In threadList
            Try
                th.Abort()
            Catch ex As Exception

            End Try
        Next
        threadList.Clear()
        ' With no item selected the path ends in a backslash, so carica finds no such file and
        ' returns.
        _SelectedFile = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        ' The thread only sends carica back to the UI thread, since carica works with the controls
        ' directly.
        Dim TH1 As New System.Threading.Thread(AddressOf DoCarica)
        threadList.Add(TH1)
        TH1.Start()
        ' Lets queued UI work run before the handler returns.
        DoEvents(Dispatcher)
    End Sub
    ''' <summary>
    ''' Runs on the worker thread and blocks until carica has finished on the dispatcher; an abort
    ''' while waiting is caught here.
    ''' </summary>
    Private Sub DoCarica()
        Try
            Dispatcher.Invoke(New Action(AddressOf carica), System.Windows.Threading.DispatcherPriority.Background)
        Catch ex As System.Threading.ThreadAbortException

        End Try
    End Sub
    ''' <summary>
    ''' The passepartout built from the loaded file; MultiSelectBoundReal and cmdPrint_Click read
    ''' it.
    ''' </summary>
    Dim appPass As Passepartout
    ''' <summary>
    ''' Set when the last preview failed validation or loading; it blocks printing and, together
    ''' with FileToLoad, closing.
    ''' </summary>
    Dim Errore As Boolean = False
    ''' <summary>
    ''' Loads the file in _SelectedFile. Table 0 holds the header (size, units, customer and order
    ''' fields), and each later table holds one cut in its first row (Geometry, Layer, TypeOfCut,
    ''' ToolCode). The cuts are checked, the header is shown, then each cut is drawn.
    ''' </summary>
    Private Sub carica()
        Try
            Dim SF As String
            Dim p As New DataSet

            Errore = False
            ' Keeps the file this load started with; comparing it later with _SelectedFile shows
            ' that the user has since picked another file.
            SF = _SelectedFile

            If Not System.IO.File.Exists(SF) Then Return
            If SF <> _SelectedFile Then
                lbxFiles.InvalidateArrange()
                Return
            End If
            ' The schema is read before the data so that the file itself decides the tables and
            ' columns.
            p.ReadXmlSchema(SF)
            p.ReadXml(SF)

            Me.txtW.Text = "-"
            Me.txtH.Text = "-"
            Me.txtUM.Text = "-"
            Me.txtCustomerID.Text = "-"
            Me.txtCustomerName.Text = "-"
            Me.txtCustomerAddress.Text = "-"
            Me.txtNorder.Text = "-"
            Me.txtDate.Text = "-"
            Me.txtDueDate.Text = "-"
            Me.txtNote.Text = "-"

            ' The first cut that fails a check shows its message and ends the load with Errore
            ' set, before anything is drawn.
            For i As Integer = 1 To p.Tables.Count - 1
                If Not VStudioClass.Utility.LayerValido(p.Tables(i).Rows(0).Item("Layer")) Then
                    Me.lblAlert.Content = VStudioClass.SharedLingua.MLingua(36, "Layer non valido")
                    Me.lblAlert.Visibility = Windows.Visibility.Visible
                    Me.imgDanger1.Visibility = Windows.Visibility.Visible
                    Me.imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    Return
                End If
                If Not VStudioClass.Utility.LavorazioneValida(p.Tables(i).Rows(0).Item("TypeOfCut")) Then
                    Me.lblAlert.Content = VStudioClass.SharedLingua.MLingua(37, "Tipo lavorazione non valido")
                    Me.lblAlert.Visibility = Windows.Visibility.Visible
                    Me.imgDanger1.Visibility = Windows.Visibility.Visible
                    Me.imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    Me.DisegnaCornice()
                    Return
                End If
                If Not VStudioClass.Utility.ToolValido(p.Tables(i).Rows(0).Item("ToolCode"), ListaTool) Then
                    Me.lblAlert.Content = VStudioClass.SharedLingua.MLingua(37, "Untesile non valido")
                    Me.lblAlert.Visibility = Windows.Visibility.Visible
                    Me.imgDanger1.Visibility = Windows.Visibility.Visible
                    Me.imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    Me.DisegnaCornice()
                    Return
                End If
                If Not VStudioClass.Utility.ToolELavCongrui(p.Tables(i).Rows(0).Item("ToolCode"), p.Tables(i).Rows(0).Item("TypeOfCut"), ListaTool) Then
                    Me.lblAlert.Content = VStudioClass.SharedLingua.MLingua(39, "Tool e lavorazione non congrui")
                    Me.lblAlert.Visibility = Windows.Visibility.Visible
                    Me.imgDanger1.Visibility = Windows.Visibility.Visible
                    Me.imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    Me.DisegnaCornice()
                    Return
                End If

            Next
            ' All cuts passed, so any alert from an earlier file is hidden.
            Me.lblAlert.Visibility = Windows.Visibility.Collapsed
            Me.imgDanger1.Visibility = Windows.Visibility.Collapsed
            Me.imgDanger2.Visibility = Windows.Visibility.Collapsed

            ' Scale from the file's unit to the unit in the settings, for example 254 mm shown in
            ' INCH gives 254 * (1 / 25.4) = 10. A unit that matches none of the three cases keeps
            ' 1.
            Dim MS As Double = 1
            If p.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("MM") Then
                If VSettings.UM.ToUpper = "MM" Then
                    MS = 1
                End If
                If VSettings.UM.ToUpper = "INCH" Then
                    MS = 1 / 25.4
                End If
                If VSettings.UM.ToUpper = "CM" Then
                    MS = 1 / 10
                End If
            End If
            If p.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("INCH") Then
                If VSettings.UM.ToUpper = "MM" Then
                    MS = 25.4
                End If
                If VSettings.UM.ToUpper = "INCH" Then
                    MS = 1
                End If
                If VSettings.UM.ToUpper = "CM" Then
                    MS = 25.4 / 10
                End If
            End If
            If p.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("CM") Then
                If VSettings.UM.ToUpper = "MM" Then
                    MS = 10
                End If
                If VSettings.UM.ToUpper = "INCH" Then
                    MS = 10 / 25.4
                End If
                If VSettings.UM.ToUpper = "CM" Then
                    MS = 1
                End If
            End If
            ' Val reads the leading number of the text and gives 0 for text that does not start
            ' with one.
            Dim W As Double = Val(p.Tables(0).Rows(0).Item("Width")) * MS
            Dim H As Double = Val(p.Tables(0).Rows(0).Item("Height")) * MS

            ' A new passepartout replaces the previous one, and its element list starts empty for
            ' the cuts added below.
            appPass = New Passepartout(W, H)
            appPass.isBox = True
            appPass.PassElements.Clear()

            Me.txtW.Text = W
            Me.txtH.Text = H
            txtNote.Text = p.Tables(0).Rows(0).Item("Notes")
            Me.txtUM.Text = p.Tables(0).Rows(0).Item("UM")
            Me.txtCustomerID.Text = p.Tables(0).Rows(0).Item("CustomerID")
            Me.txtCustomerName.Text = p.Tables(0).Rows(0).Item("CustomerName")
            Me.txtCustomerAddress.Text = p.Tables(0).Rows(0).Item("Address")
            Me.txtNorder.Text = p.Tables(0).Rows(0).Item("OrderID")
            Me.txtDate.Text = p.Tables(0).Rows(0).Item("OrderDate")
            Me.txtDueDate.Text = p.Tables(0).Rows(0).Item("DueDate")
            txtNote.Text = p.Tables(0).Rows(0).Item("Notes")
            ' Resizes the canvas to fit the sheet's aspect ratio before the border and the cuts
            ' are drawn at that size.
            CalcolaCanvasSize(W, H)

            Me.DisegnaCornice()

            DoEvents(Dispatcher)
            ' Each cut's geometry is scaled by MS so that it uses the same units as W and H.
            For k = 1 To p.Tables.Count - 1

                UNDO = False
                Dim l As New List(Of Windows.Media.PathGeometry)
                ' The geometry text is turned into one PathGeometry, using the same scale factor
                ' as the sheet size.
                l.Add(_0_WPFLibrary.TrasformGeo.FromStringToGeo(p.Tables(k).Rows(0).Item("Geometry"), MS))
                Dim V000 As New _0_WPFLibrary.V000(l)

                Dim layer As Integer = p.Tables(k).Rows(0).Item("Layer")
                Dim ls As New List(Of Short)
                ls.Add(layer)

                Dim tp As New List(Of VStudioClass.EnumClass.TypeOfCut)
                tp.Add(p.Tables(k).Rows(0).Item("TypeOfCut"))
                Dim ts As New List(Of String)
                ts.Add(VStudioClass.Utility.ConvertiToolCode(p.Tables(k).Rows(0).Item("ToolCode")))

                ' Each element gets single-entry lists for its geometry, layer, type of cut and
                ' tool.
                Dim p1 As New PassElement(V000, ls, tp, ts, True, Nothing)

                Me.canvasPrev.InvalidateArrange()
                Me.canvasPrev.InvalidateMeasure()
                canvasPrev.InvalidateVisual()

                ' Fixes the canvas size at its current laid-out size.
                Me.canvasPrev.Height = canvasPrev.ActualHeight
                Me.canvasPrev.Width = canvasPrev.ActualWidth
                ' Each DoEvents lets a new selection change _SelectedFile, so the load checks
                ' again after every step and gives up on an out-of-date file.
                If SF <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Return
                End If
                CalcolaCanvasSize(W, H)
                If SF <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Return
                End If
                ' Draws the cut into the canvas scaled from the sheet size W by H.
                p1.Draw(Me.canvasPrev, W, H, False)
                If SF <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Return
                End If
                appPass.PassElements.Add(p1)
                ' Lets the cut just drawn appear before the next one is processed.
                DoEvents(Dispatcher)
                If SF <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Return
                End If
            Next
            ' Runs only after every cut has been drawn; a load that gave up early never reaches
            ' it.
            SetZindex()

        Catch ex As Exception
            ' Any error while reading, such as a missing column, a table with no rows or text that
            ' cannot be converted, marks the file invalid.
            Errore = True
            Me.lblAlert.Content = VStudioClass.SharedLingua.MLingua(42, "File non valido")
            Me.lblAlert.Visibility = Windows.Visibility.Visible
            Me.imgDanger1.Visibility = Windows.Visibility.Visible
            Me.imgDanger2.Visibility = Windows.Visibility.Visible
            Me.DisegnaCornice()
            DoEvents(Dispatcher)
        End Try
    End Sub
    ''' <summary>
    ''' Full path of the file shown in the preview; carica compares it with its own copy to detect a
    ''' newer selection.
    ''' </summary>
    Private _SelectedFile As String
    ''' <summary>
    ''' Adds a light grey rectangle at the canvas origin, as large as the canvas Width and Height
    ''' set at that moment, so the sheet outline shows behind the cuts.
    ''' </summary>
    Private Sub DisegnaCornice()

        Dim B As New Rectangle()
            B.Width = canvasPrev.Width
            B.Height = canvasPrev.Height
            B.Stroke = New SolidColorBrush(Colors.Gainsboro)
            B.StrokeThickness = 4
            canvasPrev.Children.Add(B)
            Canvas.SetLeft(B, 0)
        Canvas.SetTop(B, 0)
    End Sub
    ''' <summary>
    ''' Walks up the visual tree from the clicked element; only a double click inside a ListBoxItem,
    ''' not on empty list space, chooses the file.
    ''' </summary>
    Private Sub lbxFiles_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick
        Dim p As UIElement = lbxFiles.InputHitTest(e.GetPosition(lbxFiles))
        ' The walk stops on reaching the ListBox itself.
        Do While p IsNot lbxFiles
            If TypeOf p Is ListBoxItem Then
                FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                Me.Close()
            End If
            p = VisualTreeHelper.GetParent(p)
        Loop
    End Sub
    ''' <summary>
    ''' Queues an empty action at Background priority and waits for it, so pending layout, render
    ''' and input work runs first.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background)
    End Sub
    Private Shared Sub DoEventsHandler()

    End Sub
    ''' <summary>
    ''' Fits the canvas in a 440 by 440 box while keeping the sheet's aspect ratio. For example 800
    ''' by 400 gives 440 by 220, and 300 by 600 gives 220 by 440.
    ''' </summary>
    Private Sub CalcolaCanvasSize(ByVal w As Double, ByVal h As Double)
        Try
            Dim sngw, sngh As Single
            sngw = CSng(w)
            sngh = CSng(h)

            Dim aMax As Integer = 440
            Dim lMax As Integer = 440

            ' The wider side gets the full 440, and the other side is scaled by the
            ' height-to-width ratio.
            If sngw > sngh Then
                Me.canvasPrev.Width = lMax
                Me.canvasPrev.Height = lMax * sngh / sngw
                If Me.canvasPrev.Height >= aMax Then
                    Me.canvasPrev.Height = aMax
                    Me.canvasPrev.Width = aMax * lMax / aMax
                End If
            End If
            If sngw < sngh Then
                Me.canvasPrev.Height = aMax
                Me.canvasPrev.Width = aMax * sngw / sngh
                If Me.canvasPrev.Width >= lMax Then
                    Me.canvasPrev.Width = lMax
                    Me.canvasPrev.Height = lMax * aMax / lMax
                End If
            End If
            ' A square sheet fills the whole box.
            If sngw = sngh Then

                Me.canvasPrev.Height = Math.Min(lMax, aMax)
                Me.canvasPrev.Width = Me.canvasPrev.Height

            End If

            ' Asks WPF to lay out and redraw the canvas again at its new size.
            Me.canvasPrev.InvalidateMeasure()
            Me.canvasPrev.InvalidateArrange()
            canvasPrev.InvalidateVisual()
            Me.canvasPrev.InvalidateArrange()
            Me.canvasPrev.InvalidateMeasure()
            canvasPrev.InvalidateVisual()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Without a selected file the dialog stays open with a message; otherwise the full path is
    ''' stored and the window closes.
    ''' </summary>
    Private Sub cmdOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click
        If lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        Else
            MsgBox(VStudioClass.SharedLingua.MLingua(81, "No Selected Item"))
            Return
        End If
        Me.Close()
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ' An empty FileToLoad marks the dialog as cancelled and also lets Window_Closing allow the
        ' close after a failed preview.
        FileToLoad = ""
        Me.Close()
    End Sub
    Private Sub lbxFiles_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lbxFiles.KeyDown
        If e.Key = Windows.Input.Key.Enter AndAlso lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' A double click on the preview chooses the selected file, just like the Open button.
    ''' </summary>
    Private Sub canvasPrev_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canvasPrev.MouseLeftButtonDown
        If e.ClickCount >= 2 AndAlso e.LeftButton = Windows.Input.MouseButtonState.Pressed Then
            If lbxFiles.SelectedItem IsNot Nothing Then
                FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            Else
                MsgBox(VStudioClass.SharedLingua.MLingua(81, "No Selected Item"))
                Return
            End If
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' After a resize the selected folder is scrolled into view; any failure, such as no selected
    ''' node, is ignored.
    ''' </summary>
    Private Sub Window_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            ' The call is late-bound because SelectedItem is typed as Object.
            TreeView1.SelectedItem.bringintoview()
            Dim svTree As ScrollViewer = GetScrollViewer(TreeView1)

            ' Paging down and back one line moves the selected node away from the top edge of the
            ' view.
            svTree.PageDown()
            svTree.LineUp()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Depth-first search of the visual tree; it returns the first ScrollViewer found, which may be
    ''' the element itself, or Nothing when there is none.
    ''' </summary>
    Public Shared Function GetScrollViewer(ByVal o As DependencyObject) As DependencyObject
        If (TypeOf o Is ScrollViewer) Then Return o
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(o) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(o, i)
            Dim result As DependencyObject = GetScrollViewer(child)
            If Not result Is Nothing Then
                Return result
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Stacks the images on the canvas by size so that larger ones sit behind smaller ones and
    ''' small shapes stay visible.
    ''' </summary>
    Private Sub SetZindex()
        Dim lI As New List(Of Image)
        lI.Clear()
        For Each objCurrentObject As Object In Me.canvasPrev.Children
            If TypeOf (objCurrentObject) Is Image Then Dim O As Image = objCurrentObject : lI.Add(O)
        Next
        ' Sorts ascending by the width times height of the Bounds that DrGr returns for each
        ' image.
        lI.Sort(Function(ui1 As UIElement, ui2 As UIElement)
                    Return (DrGr(ui1).Bounds.Width * DrGr(ui1).Bounds.Height).CompareTo(DrGr(ui2).Bounds.Width * DrGr(ui2).Bounds.Height)
                End Function)
        ' After the reverse the largest comes first and gets ZIndex 0. For example areas 100 and
        ' 25 get ZIndex 0 and 1.
        lI.Reverse()
        Dim zi As Integer = 0
        For Each im As UIElement In lI
            Canvas.SetZIndex(im, zi)
            zi += 1
        Next
    End Sub
    ''' <summary>
    ''' Replaces the drive tree with one root for a folder the user picks, for example on a network
    ''' share, and lists its .vxml files.
    ''' </summary>
    Private Sub cmdLan_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdLan.Click
        Dim strPath As New List(Of String)
        Dim SlezionaDir As New System.Windows.Forms.FolderBrowserDialog

        SlezionaDir.ShowDialog()
        strPath.Add(SlezionaDir.SelectedPath)
        ' A cancelled dialog leaves SelectedPath empty, so the tree and the list are left as they
        ' were.
        If strPath(0) = "" Then Return
        ' The drive roots are removed; only the chosen folder stays as a root, with its full path
        ' as header and Tag.
        TreeView1.Items.Clear()

        Dim drivers As New List(Of String)
        For Each s In strPath
            drivers.Add(s)
        Next
        For Each driver In drivers
            Dim ddItem As New TreeViewItem()
            ddItem.Header = driver
            ddItem.Tag = driver
            ddItem.FontWeight = FontWeights.Normal
            ddItem.Items.Add(dummynode)
            AddHandler ddItem.Expanded, AddressOf folder_Expanded
            TreeView1.Items.Add(ddItem)
        Next
        ' ExpandTree matches this root only when its header equals the first path segment plus a
        ' backslash; otherwise the root stays closed.
        txtFilesPath.Text = strPath(0)

        Try
            ExpandTree()
        Catch ex As Exception
        End Try

        Try
            Dim ddir As New DirectoryInfo(txtFilesPath.Text)
            Dim Files() As FileInfo = ddir.GetFiles
            lbxFiles.Items.Clear()
            For Each f In Files
                If f.Extension.ToUpper = ".VXML" Then
                    lbxFiles.Items.Add(f.Name)
                End If
            Next
        Catch ex As Exception
            lbxFiles.Items.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Enter in the search box works like the Open button on the current selection.
    ''' </summary>
    Private Sub txtFind_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtFind.KeyDown
        If e.Key = Windows.Input.Key.Enter Then
            cmdOpen_Click(Me, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Up and Down keys are passed to the file list so the user can move through the filtered files
    ''' without leaving the search box.
    ''' </summary>
    Private Sub txtFind_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtFind.PreviewKeyDown
        If e.Key = Windows.Input.Key.Down Or e.Key = Windows.Input.Key.Up Then
            Me.lbxFiles.Focus()

            ' Builds a KeyDown event for the same key aimed at the list and raises it there, since
            ' focus moves to the list only once this handler has run.
            Dim eventArg As New KeyEventArgs(Windows.Input.Keyboard.PrimaryDevice, PresentationSource.FromVisual(Me.lbxFiles), 0, e.Key) With {
            .RoutedEvent = Windows.Input.Keyboard.KeyDownEvent
        }
            Me.lbxFiles.RaiseEvent(eventArg)

        End If
    End Sub
    ''' <summary>
    ''' Shows only the file names that contain the search text, ignoring case, then selects the
    ''' first file left in the list.
    ''' </summary>
    Private Sub txtFind_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtFind.TextChanged
        Me.lbxFiles.Items.Filter = Function(obj As Object)
                                       ' An empty search text is contained in every name, so all
                                       ' files show again.
                                       If (DirectCast(obj, String)).ToUpper.Contains(Me.txtFind.Text.ToUpper) Then
                                           Return True
                                       Else
                                           Return False
                                       End If
                                   End Function
        Try
            ' Selecting index 0 starts a preview of the first file that matches; when no file
            ' matches, the error this can raise is ignored.
            Me.lbxFiles.SelectedIndex = 0
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' The file is moved, not deleted, into the deleted folder of the settings (the one cmdDeleted
    ''' lists); with none set, or when that folder is the one shown, into a fixed folder. A file of
    ''' the same name already in that folder is replaced.
    ''' </summary>
    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuDelete.Click
        ' Without a selected file there is nothing to move.
        If lbxFiles.SelectedItem Is Nothing Then Return
        If MsgBox(VStudioClass.SharedLingua.MLingua(124, "Sicuri di voleri eliminare il file selezioanto dal PC?"), vbQuestion + vbYesNo) = vbYes Then

            Dim removedPath As String = VSettings.VXMLDeletedDefaultPath
            ' An empty setting, or a deleted folder equal to the folder shown (ignoring case and a
            ' trailing backslash), sends the file to the fixed folder.
            If removedPath = "" OrElse String.Equals(removedPath.TrimEnd("\"c), txtFilesPath.Text.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then removedPath = "C:\Temp\aa\removed"
            If Not Directory.Exists(removedPath) Then
                Directory.CreateDirectory(removedPath)
            End If
            ' File.Move fails when the target already exists, so any old copy is deleted first.
            File.Delete(removedPath & "\" & lbxFiles.SelectedItem)
            File.Move(txtFilesPath.Text & "\" & lbxFiles.SelectedItem, removedPath & "\" & lbxFiles.SelectedItem)
            ' The moved file is removed from the list and the selection is cleared, so no preview
            ' of a file that is gone stays selected.
            lbxFiles.Items.RemoveAt(lbxFiles.SelectedIndex)
            lbxFiles.SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' Shows the deleted folder from the settings in the tree and lists its .vxml files; a folder
    ''' that is missing or empty leaves the list empty.
    ''' </summary>
    Private Sub cmdDeleted_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDeleted.Click
        txtFilesPath.Text = VSettings.VXMLDeletedDefaultPath

        Try
            ExpandTree()
        Catch ex As Exception
        End Try

        Try
            Dim ddir As New DirectoryInfo(txtFilesPath.Text)
            Dim Files() As FileInfo = ddir.GetFiles
            lbxFiles.Items.Clear()
            For Each f In Files
                If f.Extension.ToUpper = ".VXML" Then
                    lbxFiles.Items.Add(f.Name)
                End If
            Next
        Catch ex As Exception
            lbxFiles.Items.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Smallest rectangle that holds the geometry of every aperture of every element in appPass.
    ''' </summary>
    Private Function MultiSelectBoundReal() As Rect
        ' Starting values far beyond any real coordinate, so the first aperture sets all four
        ' edges.
        Dim lX As Double = 100000000
        Dim lY As Double = 100000000
        Dim rX As Double = -100000000
        Dim rY As Double = -100000000
        For Each pe In appPass.PassElements
            For Each a As Apertura In pe.Apertures
                If a.GeoDraw.Geometry.Bounds.Left < lX Then lX = a.GeoDraw.Geometry.Bounds.Left
                If a.GeoDraw.Geometry.Bounds.Right > rX Then rX = a.GeoDraw.Geometry.Bounds.Right
                If a.GeoDraw.Geometry.Bounds.Top < lY Then lY = a.GeoDraw.Geometry.Bounds.Top
                If a.GeoDraw.Geometry.Bounds.Bottom > rY Then rY = a.GeoDraw.Geometry.Bounds.Bottom
            Next
        Next
        Dim pLeftTop = New Point(lX, lY)
        Dim pRightBottom = New Point(rX, rY)
        Return New Rect(pLeftTop, pRightBottom)
    End Function

    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPrint.Click
        If Errore = False Then
            If Me.lbxFiles.SelectedIndex <> -1 Then

                Dim PWind As New frmPrintXml
                ' The distances from the cut area to the sheet edges become the print window's
                ' margins. For a 500 by 400 sheet with bounds from (50, 40) to (450, 360), l = 50,
                ' b = 40, r = 50 and t = 40.
                Dim r As Rect = MultiSelectBoundReal()
                ' The top of the bounds is passed as b and the distance below the bottom as t, so
                ' the print window gets y flipped.
                PWind.l = r.Left
                PWind.b = r.Top
                PWind.r = appPass.Width - r.Right
                PWind.t = appPass.Height - r.Bottom
                PWind.title = lbxFiles.SelectedItem

                ' The print window is given a copy of the selected file under the fixed name
                ' PrintPass.vxml in the settings folder.
                File.Copy(txtFilesPath.Text & "\" & lbxFiles.SelectedItem, VStudioWDLL.LavorazioneShared.PathSettings & "\PrintPass.vxml")

                PWind.ShowDialog()
            End If

        End If
    End Sub
End Class
