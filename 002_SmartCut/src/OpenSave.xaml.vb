Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Xml
Imports _0_WPFLibrary
Imports _0_WPFLibrary.CaricaESalva
Imports System.Threading
Imports System.IO.File
Imports VStudioWDLL

''' <summary>
''' A dialog for picking a .VDS file to open, either from a folder tree or from a favourites list.
''' It shows a preview of the selected file and collects the station and rotation choices. Results
''' are left in FileToLoad, Stations and Rotation when the window closes.
''' </summary>
Class OpenSave
    Inherits System.Windows.Window
    ''' <summary>
    ''' One shared placeholder object is added as the only child of every folder node that has not
    ''' been expanded yet, so the TreeView shows an expander arrow. folder_Expanded checks for this
    ''' exact instance, by reference, to know that the node's real subfolders have not been loaded.
    ''' </summary>
    Dim dummynode As New Object

    Dim ActualPath As String
    ''' <summary>
    ''' The chosen file's full path: the current folder plus the list item, or a favourite's stored
    ''' full path. cmdCancel_Click sets it to an empty string before closing. It is declared without
    ''' a type, so it holds an Object.
    ''' </summary>
    Public Property FileToLoad
        Get
            Return (_FileToLoad)
        End Get
        Set(ByVal value)
            _FileToLoad = value
        End Set
    End Property
    ''' <summary>
    ''' Each confirm action appends "L" and/or "R" from the station checkboxes, so a single confirm
    ''' yields "L", "R" or "LR".
    ''' </summary>
    Public Property Stations As String
        Get
            Return _Stations
        End Get
        Set(ByVal value As String)
            _Stations = value
        End Set
    End Property
    ''' <summary>
    ''' Copied from chkRotate when a file is confirmed; cancelling leaves it untouched.
    ''' </summary>
    Public Property Rotation As Boolean
        Get
            Return _Rotation
        End Get
        Set(ByVal value As Boolean)
            _Rotation = value
        End Set
    End Property
    Dim _Stations As String
    Dim _Rotation As Boolean
    Dim _FileToLoad As String
    Dim _SelectedPath As String
    Dim _SelectedFile As String

    ''' <summary>
    ''' Every XML read in this window goes through here. DTD processing is prohibited and there is
    ''' no resolver, so a DOCTYPE raises an exception instead of being processed, and no external
    ''' resource is fetched. Callers open a fresh reader for the schema pass and another for the
    ''' data pass, because each pass consumes its reader.
    ''' </summary>
    Private Shared Function OpenXml(ByVal path As String) As XmlReader
        Dim settings As New XmlReaderSettings()
        settings.DtdProcessing = DtdProcessing.Prohibit
        settings.XmlResolver = Nothing
        Return XmlReader.Create(path, settings)
    End Function

    ''' <summary>
    ''' The setup order matters: first the language, then the station checkboxes, the theme, the
    ''' drive roots and the default path. ExpandTree needs both the roots and the path text, and the
    ''' file list and favourites are loaded last.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        Lingua.GeneraFileLingua(Me, Me.Title)
        Lingua.ImpostaLingua(Me, Me.Title)

        ' With one physical station and no virtual second station, only the left checkbox stays
        ' usable. The right one is unchecked and disabled, so confirm actions can only append "L".
        If (LavorazioneShared.Machine.Stations = 1 And LavorazioneShared.VSettings.Virtual2Stations = False) Then

            cbxRight.IsChecked = False
            cbxRight.IsEnabled = False
        Else
            ' When the settings restrict use to a single station (any value other than Senza),
            ' both checkboxes are forced and then hidden. station1 checks left, and any other
            ' value checks right, so the user cannot change the choice.
            If Not LavorazioneShared.VSettings.UsaSoloStazione = VStudioClass.EnumClass.Stazioni.Senza Then

                If LavorazioneShared.VSettings.UsaSoloStazione = VStudioClass.EnumClass.Stazioni.station1 Then
                    cbxRight.IsChecked = False
                    cbxLeft.IsChecked = True

                Else
                    cbxRight.IsChecked = True
                    cbxLeft.IsChecked = False
                End If
                cbxRight.Visibility = System.Windows.Visibility.Hidden
                cbxLeft.Visibility = System.Windows.Visibility.Hidden
            End If


        End If
        ' The theme name is matched case-insensitively. An unrecognised name leaves the preview
        ' background as declared in the markup.
        Select Case LavorazioneShared.VSettings.ColorTheme.ToUpper
            Case "RED"
                canvasPrev.Background = New SolidColorBrush(Utility.Hex2RGB("#FFFF5E00"))
            Case "GREEN"
                canvasPrev.Background = New SolidColorBrush(Utility.Hex2RGB("#FFB0C81D"))
            Case "BLUE"
                canvasPrev.Background = New SolidColorBrush(Utility.Hex2RGB("#FF00ADFF"))
            Case "YELLOW"
                canvasPrev.Background = New SolidColorBrush(Utility.Hex2RGB("#FFE0B509"))
            Case "WHITE"
                canvasPrev.Background = New SolidColorBrush(Colors.White)
        End Select

        ' Each logical drive becomes a root node whose Header and Tag are both the drive string,
        ' e.g. "C:\". The placeholder child and the Expanded handler make its subfolders load only
        ' on first expansion.
        Dim drives As String() = System.IO.Directory.GetLogicalDrives()
        Dim i As Integer
        For i = 0 To drives.Length - 1
            Dim str As String
            str = drives(i)
            Dim mItem As New TreeViewItem()
            mItem.Header = str
            mItem.Tag = str
            mItem.FontWeight = FontWeights.Normal
            mItem.Items.Add(dummynode)
            AddHandler mItem.Expanded, AddressOf folder_Expanded
            ' Add to the TreeView
            TreeView1.Items.Add(mItem)
        Next

        ' This text is the folder that open, delete and rename actions combine with the file name,
        ' and ExpandTree splits it to find the matching tree node.
        txtFilesPath.Text = LavorazioneShared.VSettings.DefaultPasspartoutPath


        ' Any exception while expanding is swallowed, so a path that cannot be walked still lets
        ' the window open.
        Try
            ExpandTree()
        Catch ex As Exception

        End Try

        ' Only files whose upper-cased extension equals ".VDS" are listed, by name only, without
        ' the folder. An unreadable or missing folder throws before the list is cleared, and that
        ' exception is ignored.
        Dim f As FileInfo
        Try
            Dim di As DirectoryInfo = New DirectoryInfo(txtFilesPath.Text)

            Dim afi() As FileInfo = di.GetFiles()

            lbxFiles.Items.Clear()


            For Each f In afi
                If f.Extension.ToUpper = ".VDS" Then lbxFiles.Items.Add(f.Name)
            Next
        Catch ex As Exception

        End Try

        ' Favourites are read in a schema pass and then a data pass from the file Window_Closing
        ' writes. Each row's "path" value becomes a list item. A missing or empty file throws, and
        ' the list simply stays empty.
        Try
            Dim ds As New DataSet
            Using reader As XmlReader = OpenXml(LavorazioneShared.PathSettings & "\preferites.xml")
                ds.ReadXmlSchema(reader)
            End Using
            Using reader As XmlReader = OpenXml(LavorazioneShared.PathSettings & "\preferites.xml")
                ds.ReadXml(reader)
            End Using
            For Each dataRow As DataRow In ds.Tables(0).Rows
                lbxPreferites.Items.Add(dataRow("path"))
            Next
        Catch ex As Exception

        End Try
        ' Growing the window by one unit changes its size and so runs Window_SizeChanged, which
        ' scrolls the tree to the node ExpandTree selected.
        Me.Width += 1

    End Sub

    Private Sub TreeView1_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles TreeView1.SelectedItemChanged
        ' e.newValue cannot be cast to type TreeViewItem for some reason?
        'neither can e.OriginalSource
        Dim tvi As TreeViewItem = CType(CType(sender, TreeView).SelectedItem, TreeViewItem)
        ' Only sender and its SelectedItem are used, not the event args. That is why mnuEdit_Click
        ' can call this handler with Nothing to refresh the file list.
        If Not tvi Is Nothing Then
            SelectedPath = ""

            Dim FullPath As String = ""
            Dim tmpPath As String = ""
            ' The loop walks from the selected node up to the node whose parent is the TreeView
            ' itself, prepending each header with a trailing backslash. The root header, a drive
            ' or a folder chosen in cmdLan_Click, ends the walk and becomes the start of the path.
            Do
                FullPath = tvi.Header.ToString
                If FullPath.Contains("\") Then tmpPath = ""

                If Not FullPath.EndsWith("\") Then FullPath = FullPath + "\"
                SelectedPath = FullPath + tmpPath + SelectedPath
                If tvi.Parent.GetType.Equals(GetType(TreeView)) Then Exit Do
                tvi = CType(tvi.Parent, TreeViewItem)
                tmpPath = "\"
            Loop
            ' Writing the path into txtFilesPath retargets every action that builds a file path
            ' from it.
            ActualPath = SelectedPath
            txtFilesPath.Text = SelectedPath
            Dim f As FileInfo
            Dim di As DirectoryInfo = New DirectoryInfo(SelectedPath)
            ' Unlike at load time, an unreadable folder here shows the exception message. The list
            ' is cleared only after GetFiles succeeds, so on failure the old listing stays.
            Try
                Dim afi() As FileInfo = di.GetFiles()

                lbxFiles.Items.Clear()


                For Each f In afi
                    If f.Extension.ToUpper = ".VDS" Then lbxFiles.Items.Add(f.Name)
                Next

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End If

    End Sub

    Private Sub folder_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim folderItem As TreeViewItem = CType(sender, TreeViewItem)

        ' Subfolders are loaded only the first time, when the node still holds just the
        ' placeholder. After that its real children stay and are reused on later expansions.
        If folderItem.Items.Count = 1 AndAlso folderItem.Items(0) Is dummynode Then
            folderItem.Items.Clear()

            Try
                ' Tag carries the full path for GetDirectories. Nodes built here get the same
                ' placeholder and handler, so loading continues one level per expansion. An access
                ' error after the Clear leaves the node with no children.
                For Each s As String In Directory.GetDirectories(folderItem.Tag.ToString())
                    Dim item As New TreeViewItem()
                    ' The header is the text after the last backslash, e.g. "C:\Data\Jobs" shows
                    ' "Jobs", while Tag keeps the full path.
                    item.Header = s.Substring(s.LastIndexOf("\") + 1)
                    item.Tag = s
                    item.FontWeight = FontWeights.Normal
                    item.Items.Add(dummynode)
                    AddHandler item.Expanded, AddressOf folder_Expanded
                    folderItem.Items.Add(item)
                Next

            Catch ex As Exception
            End Try
        End If
    End Sub
    Public Property SelectedPath As String
        Get
            Return _SelectedPath
        End Get
        Set(ByVal value As String)
            _SelectedPath = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the preview-loading threads started by the two SelectionChanged handlers. Each new
    ''' selection, and Window_Closing, aborts them and empties the list.
    ''' </summary>
    Dim threadList As New List(Of Thread)   ' Create an internal array to keep track
    Private Sub lbxFiles_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lbxFiles.SelectionChanged
        ' The preview is cleared before the new file is recorded in _SelectedFile. carica compares
        ' its starting path against that field to notice a newer selection and stop early.
        canvasPrev.Children.Clear()
        For Each th As Thread In threadList
            Try
                th.Abort()
            Catch ex As Exception

            End Try
        Next
        threadList.Clear()
        ' When the selection is cleared (e.g. after a delete), SelectedItem is Nothing and the
        ' path ends with "\". File.Exists is false for that, so carica draws nothing.
        _SelectedFile = txtFilesPath.Text + "\" & lbxFiles.SelectedItem
        Dim newThread As New Thread(AddressOf DoCarica)
        threadList.Add(newThread)
        newThread.Start()
        ' Pumping the dispatcher lets the Background-priority call that DoCarica queues start
        ' while this handler is still on the stack.
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub DoCarica()
        Try
            ' The worker thread does no loading itself. It blocks on a synchronous Invoke that
            ' runs carica on the UI thread at Background priority, so every control access in
            ' carica stays on the UI thread. An abort while it waits is caught here.
            Me.Dispatcher.Invoke(New Action(AddressOf carica), System.Windows.Threading.DispatcherPriority.Background)
        Catch ex As ThreadAbortException

        End Try
    End Sub

    Private Sub lbxFiles_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick
        Dim element As UIElement = TryCast(lbxFiles.InputHitTest(e.GetPosition(lbxFiles)), UIElement)
        ' The loop walks visual parents from the hit element up to the list box. Only a
        ' ListBoxItem found on that path counts as an item double-click, so double-clicks on empty
        ' space or the scrollbar do nothing.
        While element IsNot lbxFiles
            If TypeOf element Is ListBoxItem Then

                FileToLoad = txtFilesPath.Text + "\" & lbxFiles.SelectedItem
                ' If neither station is checked, a warning is shown and the window stays open.
                ' FileToLoad has already been set by then.
                If (Not cbxLeft.IsChecked) And (Not cbxRight.IsChecked) Then
                    MsgBox(VStudioClass.SharedLingua.MLingua(21, "Check Left or Right Station"), MsgBoxStyle.Exclamation)
                    Return
                End If
                If (cbxLeft.IsChecked) Then Stations &= "L"
                If (cbxRight.IsChecked) Then Stations &= "R"
                Rotation = chkRotate.IsChecked
                Me.Close()
            End If
            element = TryCast(VisualTreeHelper.GetParent(element), UIElement)
        End While

    End Sub

    ''' <summary>
    ''' Same flow as lbxFiles_SelectionChanged, except that favourites already store a full path, so
    ''' no folder is prepended.
    ''' </summary>
    Private Sub lbxPreferites_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lbxPreferites.SelectionChanged
        canvasPrev.Children.Clear()
        For Each th As Thread In threadList
            Try
                th.Abort()
            Catch ex As Exception

            End Try
        Next
        threadList.Clear()
        _SelectedFile = lbxPreferites.SelectedItem
        Dim newThread As New Thread(AddressOf DoCarica)
        threadList.Add(newThread)
        newThread.Start()
        DoEvents(Me.Dispatcher)

    End Sub

    Private Sub lbxPreferites_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lbxPreferites.MouseDoubleClick
        Dim element As UIElement = TryCast(lbxPreferites.InputHitTest(e.GetPosition(lbxPreferites)), UIElement)
        While element IsNot lbxPreferites
            If TypeOf element Is ListBoxItem Then

                ' Favourite items are full paths, so the item is used as is.
                FileToLoad = lbxPreferites.SelectedItem
                If (Not cbxLeft.IsChecked) And (Not cbxRight.IsChecked) Then
                    MsgBox(VStudioClass.SharedLingua.MLingua(21, "Check Left or Right Station"), MsgBoxStyle.Exclamation)
                    Return
                End If
                If (cbxLeft.IsChecked) Then Stations &= "L"
                If (cbxRight.IsChecked) Then Stations &= "R"

                Rotation = chkRotate.IsChecked

                Me.Close()
            End If
            element = TryCast(VisualTreeHelper.GetParent(element), UIElement)
        End While

    End Sub

    ''' <summary>
    ''' Reads the .VDS file as an XML DataSet, sets the notes, and builds a PassElement from each
    ''' table whose name contains "PassElement", then draws it into canvasPrev. DoEvents and the
    ''' Background dispatcher priority let a newer selection run in the middle of a load. So myPath
    ''' is repeatedly compared with _SelectedFile, and the method returns as soon as they differ, so
    ''' an older file is never drawn over the newer one.
    ''' </summary>
    Private Sub carica()
        Dim myPath As String = _SelectedFile
        If File.Exists(myPath) Then
            Dim ds As New DataSet
            Using reader As XmlReader = OpenXml(myPath)
                ds.ReadXmlSchema(reader)
            End Using
            Using reader As XmlReader = OpenXml(myPath)
                ds.ReadXml(reader)
            End Using
            Try
                ' A missing Passepartout table, row or notes column leaves the notes box empty
                ' instead of failing the load.
                txtNotes.Text = ds.Tables("Passepartout").Rows(0)("notes")
            Catch ex As Exception
                txtNotes.Text = ""
            End Try
            If Not myPath = _SelectedFile Then lbxFiles.InvalidateArrange() : Exit Sub

            ' Counts the tables visited so far, so it equals the index of dt within ds.Tables and
            ' locates the aperture tables relative to it.
            Dim tableIndex = 0
            For Each dt As DataTable In ds.Tables

                If dt.TableName.Contains("PassElement") Then

                    Dim TmpPasselement As New VStudioWDLL.PassElement(Nothing)
                    TmpPasselement.OriginalTopSize = CaricaESalva.ParseXaml(dt.Rows(0)("OriginalTopSize"))
                    TmpPasselement.OriginalBottomSize = CaricaESalva.ParseXaml(dt.Rows(0)("OriginalBottomSize"))
                    TmpPasselement.OriginalPosition = CaricaESalva.ParseXaml(dt.Rows(0)("OriginalPosition"))
                    TmpPasselement.TemplateCode = dt.Rows(0)("TemplateCode")
                    TmpPasselement.Position = CaricaESalva.ParseXaml(dt.Rows(0)("Position"))
                    TmpPasselement.Acceleration = dt.Rows(0)("Acceleration")
                    TmpPasselement.Speed = dt.Rows(0)("Speed")
                    TmpPasselement.LiftBlade = dt.Rows(0)("LiftBlade")
                    TmpPasselement.MyType = dt.Rows(0)("MyType")
                    TmpPasselement.TopBoundsreal = CaricaESalva.ParseXaml(dt.Rows(0)("TopBoundsReal"))
                    TmpPasselement.bottomBoundsreal = CaricaESalva.ParseXaml(dt.Rows(0)("BottomBoundsReal"))
                    Try

                        ' Groups is stored as integers separated by ";", e.g. "1;3;4" gives {1, 3,
                        ' 4}. An empty or non-numeric entry makes the conversion throw, and the
                        ' element then gets an empty list.
                        TmpPasselement.Groups = Split(dt.Rows(0)("Groups"), ";").ToList.ConvertAll(Of Integer)(Function(i) CInt(i))
                    Catch ex As Exception
                        TmpPasselement.Groups = New List(Of Integer)

                    End Try
                    If Not myPath = _SelectedFile Then lbxFiles.InvalidateArrange() : Exit Sub
                    TmpPasselement.VMirrored = dt.Rows(0)("VMirrored")
                    TmpPasselement.OMirrored = dt.Rows(0)("OMirrored")
                    Dim NumeroAperture As Integer = dt.Rows(0)("NumeroAperture")

                    Dim pathGeos As List(Of PathGeometry) = New List(Of PathGeometry)

                    ' Aperture tables are read starting two positions after the PassElement table.
                    ' For a PassElement at index 1 with NumeroAperture = 3, tables 3, 4 and 5 are
                    ' read. When NumeroAperture is 0 the range is empty and no aperture is added.
                    For x = tableIndex + 2 To tableIndex + 2 + NumeroAperture - 1

                        Dim tmpAp As VStudioWDLL.Apertura = New VStudioWDLL.Apertura(Nothing)


                        Dim dtAp As DataTable = ds.Tables(x)
                        tmpAp.GeoDraw = CaricaESalva.ParseXaml(dtAp.Rows(0)("GeoDraw"))
                        tmpAp.GeoDrawVideo = CaricaESalva.ParseXaml(dtAp.Rows(0)("GeoDrawVideo"))
                        ' Both parsed geometries are converted with TrasformGeo.ToLineSegment
                        ' before use. The converted GeoDraw geometry is the one collected in
                        ' pathGeos.
                        tmpAp.GeoDraw.Geometry = TrasformGeo.ToLineSegment(tmpAp.GeoDraw.Geometry)
                        tmpAp.GeoDrawVideo.Geometry = TrasformGeo.ToLineSegment(tmpAp.GeoDrawVideo.Geometry)

                        tmpAp.Layer = dtAp.Rows(0)("Layer")
                        tmpAp.CutType = dtAp.Rows(0)("CutType")
                        tmpAp.UtensileCode = VStudioClass.Utility.ConvertiToolCode(dtAp.Rows(0)("UtensileCode"))
                        tmpAp.Number = dtAp.Rows(0)("Number")
                        TmpPasselement.Apertures.Add(tmpAp)
                        pathGeos.Add(tmpAp.GeoDraw.Geometry)
                    Next

                    ' pathGeos holds the aperture geometries in table order and is passed along
                    ' with the DataSet and this element's table.
                    CaricaCase(TmpPasselement, ds, pathGeos, dt)


                    ' A distances list holding exactly one zero is emptied; any other content is
                    ' kept as loaded.
                    If TmpPasselement.ObjTemplate.distances.count = 1 AndAlso TmpPasselement.ObjTemplate.distances(0) = 0 Then

                        TmpPasselement.ObjTemplate.distances.clear()
                    End If
                    Dim apselected As New List(Of Short)
                    Dim SelectedType As New List(Of VStudioClass.EnumClass.TypeOfCut)
                    Dim SelectedUts As New List(Of String)
                    apselected.Clear()
                    SelectedType.Clear()
                    SelectedUts.Clear()
                    ' The loop reads Apertures by the same index it uses for the template's
                    ' pathgeo, so the template's path count must not exceed the number of loaded
                    ' apertures.
                    For k As Integer = 0 To TmpPasselement.ObjTemplate.pathgeo.count - 1
                        apselected.Add(TmpPasselement.Apertures(k).Layer)
                        SelectedType.Add(TmpPasselement.Apertures(k).CutType)
                        SelectedUts.Add("")
                    Next
                    canvasPrev.InvalidateArrange()
                    canvasPrev.InvalidateMeasure()
                    canvasPrev.InvalidateVisual()
                    ' The canvas size is pinned to its current rendered size before
                    ' CalcolaCanvasSize sets the final size from the file's dimensions.
                    canvasPrev.Height = canvasPrev.ActualHeight
                    canvasPrev.Width = canvasPrev.ActualWidth

                    If Not myPath = _SelectedFile Then lbxFiles.InvalidateArrange() : Exit Sub
                    ' Commas are replaced with dots before Val because Val only accepts a period
                    ' as the decimal separator: "600,5" becomes "600.5", which gives 600.5. The
                    ' same width and height pair feeds the sizing, redraw and Draw calls.
                    CalcolaCanvasSize(Val(ds.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", ".")), Val(ds.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", ".")))
                    TmpPasselement.redraw(canvasPrev, Val(ds.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", ".")), Val(ds.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", ".")), False)
                    If Not myPath = _SelectedFile Then lbxFiles.InvalidateArrange() : Exit Sub
                    TmpPasselement.Draw(Me.canvasPrev, Val(ds.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", ".")), Val(ds.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", ".")), False)
                    ' Pumping here lets input and rendering run between elements. Any selection
                    ' change made meanwhile is caught by the following check.
                    DoEvents(Me.Dispatcher)
                    If Not myPath = _SelectedFile Then lbxFiles.InvalidateArrange() : Exit Sub


                End If

                tableIndex += 1
            Next

            ' Stacking is set once, after every element has added its images.
            SetZindex()
        End If
    End Sub
    ''' <summary>
    ''' Invokes an empty handler synchronously at Background priority. The call returns only after
    ''' the dispatcher has run the queued work of higher priority, such as input, layout and
    ''' rendering, so the UI stays live during long loads. Exceptions, for example on an aborted
    ''' thread, are swallowed.
    ''' </summary>
    Public Shared Sub DoEvents(dispatch As System.Windows.Threading.Dispatcher)
        Try
            dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background)
        Catch ex As Exception
            'Cmd abortito
        End Try
    End Sub

    Private Shared Sub DoEventsHandler()

    End Sub
    ''' <summary>
    ''' Fits the preview into a 440 by 440 box while keeping the aspect ratio. For w = 600 and h =
    ''' 400, Width is 440 and Height is 440 × 400 / 600 ≈ 293.3. For w = 400 and h = 600 the two
    ''' values swap. Equal sides, including 0 × 0, give 440 by 440.
    ''' </summary>
    Private Sub CalcolaCanvasSize(ByVal w As Double, ByVal h As Double)
        Try
            Dim width As Single = CSng(w)
            Dim height As Single = CSng(h)
            Dim canvM = 440
            Dim canvG = 440
            If width > height Then
                canvasPrev.Width = canvG
                canvasPrev.Height = canvG * height / width
                If canvasPrev.Height >= canvM Then
                    canvasPrev.Height = canvM
                    canvasPrev.Width = (canvM * canvG) / canvM
                End If
            End If
            If width < height Then
                canvasPrev.Height = canvM
                canvasPrev.Width = canvM * width / height
                If canvasPrev.Width >= canvG Then
                    canvasPrev.Width = canvG
                    canvasPrev.Height = (canvG * canvM) / canvG
                End If
            End If
            If width = height Then
                canvasPrev.Height = Math.Min(canvG, canvM)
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
    Private Sub cmdOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click
        ' A selection in the file list takes precedence over a favourite. With neither selected, a
        ' message is shown and nothing is set.
        If (lbxFiles.SelectedItem) IsNot Nothing Then
            FileToLoad = txtFilesPath.Text + "\" & lbxFiles.SelectedItem
        ElseIf lbxPreferites.SelectedItem IsNot Nothing Then
            FileToLoad = lbxPreferites.SelectedItem
        Else
            MsgBox(VStudioClass.SharedLingua.MLingua(20, "No Selected Item"))
            Return
        End If
        If (Not cbxLeft.IsChecked) And (Not cbxRight.IsChecked) Then
            MsgBox(VStudioClass.SharedLingua.MLingua(21, "Check Left or Right Station"), MsgBoxStyle.Exclamation)
            Return
        End If
        If (cbxLeft.IsChecked) Then Stations &= "L"
        If (cbxRight.IsChecked) Then Stations &= "R"

        Rotation = chkRotate.IsChecked

        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ' An empty FileToLoad marks the dialog as cancelled. Stations and Rotation are left as
        ' they were.
        FileToLoad = ""
        Me.Close()
    End Sub

    Private Sub mnuContextMenu1item1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuContextMenu1item1.Click
        ' Adds the full path of the selected file to favourites. The list is written to disk only
        ' in Window_Closing.
        lbxPreferites.Items.Add(txtFilesPath.Text + "\" & lbxFiles.SelectedItem)
    End Sub

    Private Sub mnuContextMenu1item2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuContextMenu1item2.Click
        lbxPreferites.Items.Remove(lbxPreferites.SelectedItem)
    End Sub

    ''' <summary>
    ''' Runs on every close, including Cancel. It writes the favourites as a "preferites" table with
    ''' a single "path" column, the shape Window_Loaded reads back. Clearing _SelectedFile makes any
    ''' carica still running see a mismatch at its next check and stop.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim ds As New DataTable
        ds.TableName = "preferites"
        ds.Columns.Add("path")
        Dim ind = 0
        For Each o As String In lbxPreferites.Items
            ds.Rows.Add()
            ds.Rows(ind)("path") = o
            ind += 1
        Next
        ds.WriteXml(LavorazioneShared.PathSettings & "\preferites.xml")
        _SelectedFile = ""
        For Each th As Thread In threadList
            Try
                th.Abort()
            Catch ex As Exception

            End Try
        Next
        threadList.Clear()
    End Sub

    Private Sub lbxFiles_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lbxFiles.KeyDown
        ' Pressing Enter in the file list confirms just like a double-click, with the same station
        ' check.
        If e.Key = Key.Return Then
            FileToLoad = txtFilesPath.Text + "\" & lbxFiles.SelectedItem
            If (Not cbxLeft.IsChecked) And (Not cbxRight.IsChecked) Then
                MsgBox(VStudioClass.SharedLingua.MLingua(21, "Check Left or Right Station"), MsgBoxStyle.Exclamation)
                Return
            End If
            If (cbxLeft.IsChecked) Then Stations &= "L"
            If (cbxRight.IsChecked) Then Stations &= "R"
            Rotation = chkRotate.IsChecked
            Me.Close()
        End If
    End Sub

    Private Sub lbxPreferites_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lbxPreferites.KeyDown
        ' Pressing Enter on a favourite confirms it, using its stored full path.
        If e.Key = Key.Return Then
            FileToLoad = lbxPreferites.SelectedItem
            If (Not cbxLeft.IsChecked) And (Not cbxRight.IsChecked) Then
                MsgBox(VStudioClass.SharedLingua.MLingua(21, "Check Left or Right Station"), MsgBoxStyle.Exclamation)
                Return
            End If
            If (cbxLeft.IsChecked) Then Stations &= "L"
            If (cbxRight.IsChecked) Then Stations &= "R"
            Rotation = chkRotate.IsChecked
            Me.Close()
        End If
    End Sub

    Private Sub canvasPrev_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canvasPrev.MouseLeftButtonDown
        ' Double-clicking the preview confirms the current selection with the same precedence and
        ' checks as cmdOpen_Click.
        If e.ClickCount >= 2 AndAlso e.LeftButton = MouseButtonState.Pressed Then
            If (lbxFiles.SelectedItem) IsNot Nothing Then
                FileToLoad = txtFilesPath.Text + "\" & lbxFiles.SelectedItem
            ElseIf lbxPreferites.SelectedItem IsNot Nothing Then
                FileToLoad = lbxPreferites.SelectedItem
            Else
                MsgBox(VStudioClass.SharedLingua.MLingua(20, "No Selected Item"))
                Return
            End If
            If (Not cbxLeft.IsChecked) And (Not cbxRight.IsChecked) Then
                MsgBox(VStudioClass.SharedLingua.MLingua(21, "Check Left or Right Station"), MsgBoxStyle.Exclamation)
                Return
            End If
            If (cbxLeft.IsChecked) Then Stations &= "L"
            If (cbxRight.IsChecked) Then Stations &= "R"
            Rotation = chkRotate.IsChecked
            Me.Close()

        End If
    End Sub

    ''' <summary>
    ''' Scrolls the tree to its selected node, then pages down and steps one line up in its
    ''' ScrollViewer. With no selection the late-bound call throws, and that exception is swallowed,
    ''' as is a missing ScrollViewer.
    ''' </summary>
    Private Sub Window_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles MyBase.SizeChanged
        Try
            TreeView1.SelectedItem.bringintoview
            Dim myscroll As ScrollViewer = GetScrollViewer(TreeView1)
            myscroll.PageDown()
            myscroll.LineUp()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Searches the visual tree depth-first, checking o itself first, and returns the first
    ''' ScrollViewer found, or Nothing. A control whose template has not been applied yet has no
    ''' visual children to search.
    ''' </summary>
    Public Shared Function GetScrollViewer(ByVal o As DependencyObject) As DependencyObject
        ' Return the DependencyObject if it is a ScrollViewer
        If TypeOf o Is ScrollViewer Then
            Return o
        End If

        Dim i As Integer = 0
        While i < VisualTreeHelper.GetChildrenCount(o)
            Dim child As DependencyObject = VisualTreeHelper.GetChild(o, i)

            Dim result As DependencyObject = GetScrollViewer(child)
            ' Return the ScrollViewer if one is found.
            If result IsNot Nothing Then
                Return result
            End If
            i += 1
        End While
        ' Return nothing if no ScrollViewer is found
        Return Nothing
    End Function
    ''' <summary>
    ''' Shared by ExpandTree and Ricorsiva. i is the index of the next path segment to match, and it
    ''' keeps advancing across recursion levels.
    ''' </summary>
    Dim ParsePath() As String
    Dim i As Integer = 0
    ''' <summary>
    ''' For "D:\Data\Jobs" the split gives {"D:", "Data", "Jobs"}. Root "D:\" matches "D:" + "\"
    ''' case-insensitively, so i becomes 1 and the root expands. Expanding loads its children
    ''' through folder_Expanded, so Ricorsiva can then match "Data" and "Jobs".
    ''' </summary>
    Private Sub ExpandTree()
        i = 0
        ParsePath = txtFilesPath.Text.Split("\")
        For Each nodo As TreeViewItem In TreeView1.Items
            If nodo.Header.ToString.ToUpper = ParsePath(0).ToUpper + "\" Then
                i += 1
                nodo.IsExpanded = True
                Ricorsiva(nodo)

            End If
        Next

    End Sub
    Private Sub Ricorsiva(ByVal nodo As TreeViewItem)
        For Each nd As TreeViewItem In nodo.Items
            ' The bounds check stops matching once every segment is used. A path ending in "\"
            ' leaves an empty last segment that no node matches, so no node is selected.
            If i < ParsePath.Count AndAlso nd.Header.ToString.ToUpper = ParsePath(i).ToUpper Then

                i += 1
                nd.IsExpanded = True
                ' Selecting the node for the last segment raises SelectedItemChanged, which
                ' rebuilds the path and lists that folder's files.
                If i = ParsePath.Count Then nd.IsSelected = True
                Ricorsiva(nd)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects the preview's Image children and sorts them by the area of
    ''' Utility.DrGr(...).Bounds, ascending, then reverses the order. Z indices are given in that
    ''' order, so the largest image gets 0 and smaller ones sit above it. For areas 100, 40 and 10,
    ''' the Z indices are 0, 1 and 2.
    ''' </summary>
    Private Sub SetZindex()
        Dim ListImage As New List(Of Image)
        ListImage.Clear()
        Dim ele As Object
        For Each ele In canvasPrev.Children
            If TypeOf ele Is Image Then
                ListImage.Add(ele)
            End If
        Next

        ListImage.Sort(Function(ui1 As UIElement, ui2 As UIElement) (Utility.DrGr(ui1).Bounds.Width * Utility.DrGr(ui1).Bounds.Height).CompareTo(Utility.DrGr(ui2).Bounds.Width * Utility.DrGr(ui2).Bounds.Height))
        ListImage.Reverse()
        Dim count As Integer = 0
        For Each itm In ListImage
            Panel.SetZIndex(itm, count)
            count += 1
        Next
    End Sub

    Private Sub cmdLan_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdLan.Click
        Dim DirPath As New List(Of String)
        Dim fbd As New Forms.FolderBrowserDialog
        fbd.ShowDialog()
        DirPath.Add(fbd.SelectedPath)
        ' Cancelling the folder dialog leaves SelectedPath empty, and then nothing changes.
        ' Otherwise the whole tree is replaced by a single root whose Header and Tag are the
        ' chosen full path.
        If Not DirPath(0) = "" Then


            TreeView1.Items.Clear()
            For Each dir_s As String In DirPath
                Dim item As New TreeViewItem()
                item.Header = dir_s
                item.Tag = dir_s
                item.FontWeight = FontWeights.Normal
                item.Items.Add(dummynode)
                AddHandler item.Expanded, AddressOf folder_Expanded
                TreeView1.Items.Add(item)
            Next


            txtFilesPath.Text = DirPath(0)
            Try
                ExpandTree()
            Catch ex As Exception
            End Try

            Dim f As FileInfo

            ' Unlike in Window_Loaded, this folder listing is not wrapped in Try.
            Dim di As DirectoryInfo = New DirectoryInfo(txtFilesPath.Text)

            Dim afi() As FileInfo = di.GetFiles()

            lbxFiles.Items.Clear()


            For Each f In afi
                If f.Extension.ToUpper = ".VDS" Then lbxFiles.Items.Add(f.Name)
            Next


        End If

    End Sub

    Private Sub mnuDelete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuDelete.Click
        ' The file is deleted from disk only after a Yes answer. Removing the item and clearing
        ' the selection raise SelectionChanged with no item, which leaves the preview empty.
        If MsgBox(VStudioClass.SharedLingua.MLingua(47, "Sicuri di voleri eliminare il file selezioanto dal PC?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = vbYes Then
            System.IO.File.Delete(txtFilesPath.Text + "\" & lbxFiles.SelectedItem)
            lbxFiles.Items.RemoveAt(lbxFiles.SelectedIndex)
            lbxFiles.SelectedIndex = -1

        End If

    End Sub

    Private Sub mnuEdit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuEdit.Click
        If lbxFiles.SelectedItem Is Nothing Then Return
        Dim frm As New frmRenameFile
        ' The last four characters, the ".VDS" extension, are dropped for editing, e.g.
        ' "Frame01.vds" becomes "Frame01".
        frm.FileName = lbxFiles.SelectedItem.ToString.Substring(0, lbxFiles.SelectedItem.ToString.Length - 4)
        frm.ShowDialog()
        If Not frm.FileName = "" Then
            Dim file As String = frm.FileName
            If Not file.ToUpper.EndsWith(".VDS") Then file += ".VDS"
            Try
                ' The rename is done as a copy followed by a delete. File.Copy throws if the
                ' target already exists, so an existing file is never overwritten and the original
                ' is kept. On success the tree handler is called to relist the folder.
                System.IO.File.Copy(txtFilesPath.Text + "\" & lbxFiles.SelectedItem, txtFilesPath.Text + "\" + file)
                System.IO.File.Delete(txtFilesPath.Text + "\" & lbxFiles.SelectedItem)
                TreeView1_SelectedItemChanged(TreeView1, Nothing)
            Catch ex As Exception
                MsgBox(ex.Message)

            End Try
        End If

    End Sub

    Private Sub txtFind_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtFind.KeyDown
        If e.Key = Key.Enter Then
            ' Pressing Enter in the search box acts like the Open button, using the current list
            ' selection.
            cmdOpen_Click(Me, Nothing)
        End If
    End Sub

    Private Sub txtFind_PreviewKeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtFind.PreviewKeyDown
        ' Up and Down move focus to the file list and raise a KeyDown with the same key on it, so
        ' the arrows move through the list while the user is typing.
        If e.Key = Key.Down Or e.Key = Key.Up Then
            lbxFiles.Focus()
            lbxFiles.RaiseEvent(New KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(lbxFiles), 0, e.Key) With {.RoutedEvent = Keyboard.KeyDownEvent})
        End If
    End Sub


    Private Sub txtFind_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtFind.TextChanged
        ' Filters the file names shown by case-insensitive substring match. Empty text matches
        ' every name because Contains("") is true.
        lbxFiles.Items.Filter = Function(obj)
                                    If DirectCast(obj, String).ToUpper.Contains(txtFind.Text.ToUpper) Then

                                        ' compare with your filter data
                                        Return True
                                    Else
                                        Return False
                                    End If
                                End Function
        Try
            ' Selecting the first visible item starts its preview and gives Enter a target. An
            ' exception while setting the selection is ignored.
            lbxFiles.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub
End Class
