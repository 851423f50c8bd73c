' Implements a WPF dialog for choosing a plotter (.PLT) file, either by browsing a lazily loaded
' folder tree or from a favourites list kept in an XML settings file. On load it fills the tree
' with drives and expands it to the starting folder. Selecting a tree node lists that folder's
' .PLT files. Selecting a file draws a scaled, centred outline of its pen-down moves, unless the
' file counts as too complex. Opening a file, by double-click, Enter, the Open button or a
' double-click on the preview, stores the full path in FileToLoad and closes the window, whose
' Closing handler writes the favourites back.
Imports Microsoft.VisualBasic.FileSystem
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL
Imports VStudioClass

Imports SmartCut.Utility

Public Class frmOpenPlt

    ''' <summary>
    ''' Placeholder child put in every unexpanded tree node so that WPF shows an expander arrow;
    ''' folder_Expanded recognises it by reference and replaces it with the real subfolders.
    ''' </summary>
    Dim dummynode As Object = New Object()
    Dim ActualPath As String

    ''' <summary>
    ''' Full path of the chosen file, read after the window closes; cancelling sets it to an empty
    ''' string.
    ''' </summary>
    Public Property FileToLoad
        Get
            Return _FileToLoad
        End Get
        Set(value)
            _FileToLoad = value
        End Set
    End Property
    Private _FileToLoad As String

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Lingua
        GeneraFileLingua(Me, Title)
        ImpostaLingua(Me, Title)

        ' Each known theme name gets its own preview background; any other name leaves the canvas
        ' background as declared in the markup.
        Select Case VSettings.ColorTheme.ToUpper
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

        ' The configured PLT folder is used only if it exists; otherwise the dialog starts in the
        ' application's folder.
        If Directory.Exists(VSettings.DefaultPLTPath) Then
            txtFilesPath.Text = VSettings.DefaultPLTPath
        Else
            txtFilesPath.Text = My.Application.Info.DirectoryPath
        End If

        '---------------------------------------------------------------------
        'Load Logical Drives
        '---------------------------------------------------------------------
        Dim logicalDrives As String() = Directory.GetLogicalDrives()

        For Each drive As String In logicalDrives

            Dim item As New TreeViewItem()
            item.Header = drive
            item.Tag = drive
            item.FontWeight = FontWeights.Normal

            ' Each drive starts with only the placeholder, so its folders are read on first
            ' expansion rather than up front.
            item.Items.Add(dummynode)
            AddHandler item.Expanded, AddressOf folder_Expanded
            TreeView1.Items.Add(item)
        Next

        ' Opening the tree to the start folder is best-effort, and failures leave the tree
        ' collapsed.
        Try
            ExpandTree()
        Catch ex As Exception

        End Try


        ' Lists the start folder directly, because the tree selection made by ExpandTree may not
        ' happen when the path does not match the tree.
        Dim directoryInfo As New DirectoryInfo(txtFilesPath.Text)
        Dim fileInfos As FileInfo() = directoryInfo.GetFiles()
        Dim fileInfo As FileInfo

        lbxFiles.Items.Clear()

        For Each fileInfo In fileInfos
            ' Extensions are compared in upper case, so ".plt" and ".Plt" files are listed too.
            If fileInfo.Extension.ToUpper = ".PLT" Then
                lbxFiles.Items.Add(fileInfo.Name)
            End If
        Next


        Try
            'loading preferites
            Dim content As New DataSet
            ' A missing or unreadable favourites file, as on a first run, is ignored and the list
            ' stays empty.
            content.ReadXmlSchema(PathSettings & "\preferitesPlt.xml")
            content.ReadXml(PathSettings & "\preferitesPlt.xml")

            Dim row As DataRow
            For Each row In content.Tables(0).Rows
                lbxPreferites.Items.Add(row.Item("path"))
            Next

        Catch ex As Exception

        End Try

        ' Changing the width raises SizeChanged, whose handler scrolls the tree to the node that
        ' ExpandTree selected.
        Me.Width += 1

    End Sub

    '---------------------------------------------------------------
    'Load Sub Directories from selected Item of treeview
    '---------------------------------------------------------------
    Private Sub TreeView1_SelectedItemChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles TreeView1.SelectedItemChanged

        Dim item As TreeViewItem = DirectCast(DirectCast(sender, TreeView).SelectedItem, TreeViewItem)
        If item IsNot Nothing Then
            SelectedPath = ""
            Dim strSourcePath As String = ""
            Dim separator As String = ""

            ' Rebuilds the full path by walking from the selected node up to the root, prepending
            ' each header. The separator is cleared when a header already ends in a backslash, so
            ' "Data" under "Projects" under "C:\" gives "C:\Projects\Data" with no doubled
            ' backslash.
            Do
                strSourcePath = item.Header.ToString()

                If strSourcePath.Contains("\") Then
                    separator = ""
                End If

                SelectedPath = strSourcePath + separator + SelectedPath

                ' The walk stops at a top-level node, whose parent is the TreeView itself rather
                ' than another TreeViewItem.
                If item.Parent.[GetType]().Equals(GetType(TreeView)) Then
                    Exit Do
                End If

                item = DirectCast(item.Parent, TreeViewItem)
                separator = "\"

            Loop

            ActualPath = SelectedPath

            'Populate FileInfo
            Try

                txtFilesPath.Text = SelectedPath

                Dim directoryInfo As New DirectoryInfo(SelectedPath)
                Dim fileInfos As FileInfo() = directoryInfo.GetFiles()
                Dim fileInfo As FileInfo

                lbxFiles.Items.Clear()

                For Each fileInfo In fileInfos
                    If fileInfo.Extension.ToUpper = ".PLT" Then
                        lbxFiles.Items.Add(fileInfo.Name)
                    End If
                Next
            Catch ex As Exception
                ' An unreadable folder, such as one without access rights, is reported, and the
                ' file list keeps whatever was cleared or added before the error.
                MsgBox(ex.Message)
            End Try

            Try
                ' Selecting the first file raises lbxFiles_SelectionChanged, so the preview shows
                ' it at once.
                lbxFiles.SelectedIndex = 0
            Catch ex As Exception

            End Try

        End If
    End Sub

    Private Sub folder_Expanded(sender As Object, e As RoutedEventArgs)
        Dim item As TreeViewItem = DirectCast(sender, TreeViewItem)
        ' Subfolders are loaded only on the first expansion, while the sole child is still the
        ' placeholder; later expansions reuse the existing nodes.
        If item.Items.Count = 1 AndAlso item.Items(0) Is dummynode Then
            item.Items.Clear()
            Try
                For Each subDir As String In Directory.GetDirectories(item.Tag.ToString())
                    Dim subitem As New TreeViewItem()
                    ' The header shows only the last path segment, while Tag keeps the full path
                    ' that the next expansion reads.
                    subitem.Header = subDir.Substring(subDir.LastIndexOf("\") + 1)

                    subitem.Tag = subDir
                    subitem.FontWeight = FontWeights.Normal
                    subitem.Items.Add(dummynode)
                    AddHandler subitem.Expanded, AddressOf folder_Expanded

                    item.Items.Add(subitem)
                Next
            Catch
            End Try
        End If

    End Sub

    '----------------------------------------------------------------
    'Public properties
    '----------------------------------------------------------------
    Public Property SelectedPath As String

    '----------------------------------------------------------------
    'Check if path contains a too complex shape
    '----------------------------------------------------------------

    Private Function TroppoComplesso(path As String) As Boolean

        ' Judges complexity from raw text counts. Splitting on "PD" and on "PU" gives one more
        ' piece than there are occurrences, and the file is too complex when it has at least 80
        ' "PU" and their ratio rounds above 100. For example, 100 PU and 15000 PD give 15001 / 101
        ' ≈ 148.5, rounded to 149, so the result is True. Missing files and Nothing give False, so
        ' carica then decides.
        If path Is Nothing Then Return False

        If Not IO.File.Exists(path) Then Return False

        Dim s As String = IO.File.ReadAllText(path)
        Dim arp() As String = Split(s, "PD")
        Dim arr() As String = Split(s, "PU")

        Dim media As Long = arp.Length / arr.Length
        Dim NumeroPunti As Long = arr.Length * arp.Length

        If arr.Length > 80 And media > 100 Then
            Return True
        Else
            Return False
        End If

    End Function

    '----------------------------------------------------------------
    ' Preview
    '----------------------------------------------------------------
    Private Sub lbxFiles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbxFiles.SelectionChanged
        canvasPrev.Children.Clear()

        ' Too complex files show the notice and get no preview. Otherwise the notice is hidden and
        ' the outline is drawn.
        If TroppoComplesso(txtFilesPath.Text & "\" & lbxFiles.SelectedItem) Then
            lblPreNotAllowed.Visibility = Visibility.Visible
            Exit Sub
        Else
            lblPreNotAllowed.Visibility = Visibility.Hidden
        End If

        carica(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)
    End Sub

    Private Sub lbxFiles_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick
        ' Walks up the visual tree from the element under the mouse, so only a double-click on an
        ' actual list item opens a file, not one on the scrollbar or on empty space.
        Dim depObj As UIElement = lbxFiles.InputHitTest(e.GetPosition(lbxFiles))

        While Not depObj Is lbxFiles
            If TypeOf depObj Is ListBoxItem Then
                FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                Me.Close()
            End If
            depObj = VisualTreeHelper.GetParent(depObj)
        End While
    End Sub

    '----------------------------------------------------------------
    'Preview Preferites
    '----------------------------------------------------------------
    Private Sub lbxPreferites_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbxPreferites.SelectionChanged
        canvasPrev.Children.Clear()

        ' Favourites hold full paths, so the selected item is used without joining it to the
        ' current folder.
        If TroppoComplesso(lbxPreferites.SelectedItem) Then
            lblPreNotAllowed.Visibility = Visibility.Visible
            Exit Sub
        Else
            lblPreNotAllowed.Visibility = Visibility.Hidden
        End If

        carica(lbxPreferites.SelectedItem)
    End Sub

    Private Sub lbxPreferites_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lbxPreferites.MouseDoubleClick
        Dim depObj As UIElement = lbxPreferites.InputHitTest(e.GetPosition(lbxPreferites))

        While Not depObj Is lbxPreferites
            If TypeOf depObj Is ListBoxItem Then
                FileToLoad = lbxPreferites.SelectedItem
                Me.Close()
            End If
            depObj = VisualTreeHelper.GetParent(depObj)
        End While
    End Sub

    '----------------------------------------------------------------
    ' Carica
    '----------------------------------------------------------------

    Private Sub carica(path As String)
        ' Reads the file line by line as HPGL-style commands. PU starts a new open figure at its
        ' point, and each PD that moves adds a line segment. The geometry is then scaled to the
        ' canvas, centred, and added as a white outline. Nothing happens for a missing file.
        If IO.File.Exists(path) Then
            ' The wait cursor is set and pending dispatcher work is processed, so the cursor shows
            ' before the file is parsed.
            Me.Cursor = Cursors.Wait
            DoEvents(Me.Dispatcher)
            Dim x As Single, y As Single, lx As Single, ly As Single

            Dim Line1 As String
            Dim LeggiPDCisStart As Boolean
            Dim xx As Single, yy As Single, lxx As Single, lyy As Single

            Dim r As Integer
            Dim ii As Integer

            ' Uses the legacy numbered-file API; the Finally block ensures the handle is closed
            ' even if a line fails to parse.
            r = FreeFile()
            Dim pts As New PathSegmentCollection
            Dim pf As New PathFigure
            Dim pfc As New PathFigureCollection
            FileOpen(r, path, OpenMode.Input)
            Try
            While Not EOF(r)
                Line1 = LineInput(r).Trim
                ' A figure is added once a line that isn't PD follows its segments, or at the end; the flag
                ' is set only by a PD that moved, so no empty figure is added.
                If Not Line1.StartsWith("PD") And LeggiPDCisStart = True Then
                    pf.Segments = pts
                    pfc.Add(pf)
                    LeggiPDCisStart = False
                End If
                If Line1.StartsWith("PU") Then
                    ii = InStr(Line1, " ")
                    ' Expects "PUx y;" with the last character dropped, e.g. "PU1000 2000;" gives
                    ' 1000 and 2000. A bare PU with no space keeps the last coordinates.
                    If ii > 0 Then
                        lxx = Val(Mid(Line1, 3, ii - 2))
                        lyy = Val(Mid(Line1, ii + 1, Line1.Length - ii - 1))
                    End If
                    ' Coordinates are divided by 1000 plus VSettings.RatioPLTUI after multiplying
                    ' by 25.4. With a ratio of 16, a value of 1016 becomes 25.4.
                    xx = lxx * 25.4 / (1000 + VSettings.RatioPLTUI)
                    yy = lyy * 25.4 / (1000 + VSettings.RatioPLTUI)
                    x = xx
                    y = yy
                    pf = New PathFigure
                    pf.IsClosed = False
                    pts = New PathSegmentCollection
                    ' A new figure and segment list are started at each PU, so pen-up moves never
                    ' appear as drawn lines.
                    pts.Clear()

                    pf.StartPoint = New Point(x, y)
                    lx = xx
                    ly = yy
                End If

                '-----------------------------------
                'Line
                '-----------------------------------
                If Line1.StartsWith("PD") Then
                    ii = InStr(Line1, " ")
                    ' Same "PDx y;" layout as PU, for example "PD500 750;" gives 500 and 750.
                    lxx = Val(Mid(Line1, 3, ii - 2))
                    lyy = Val(Mid(Line1, ii + 1, Line1.Length - ii - 1))
                    xx = lxx * 25.4 / (1000 + VSettings.RatioPLTUI)
                    yy = lyy * 25.4 / (1000 + VSettings.RatioPLTUI)
                    ' A PD to the current point adds no segment, so zero-length moves neither draw
                    ' nor mark the figure as started.
                    If xx <> x Or yy <> y Then
                        LeggiPDCisStart = True
                        Dim ll As New LineSegment
                        ll.Point = New Point(xx, yy)

                        lx = Math.Min(lx, xx)
                        ly = Math.Min(ly, yy)
                        pts.Add(ll)
                        x = xx
                        y = yy
                    End If
                End If
            End While
            Finally
                FileClose(r)
            End Try
            ' Adds the last figure when the file ends while the pen is still down.
            If LeggiPDCisStart Then
                pf.Segments = pts
                pfc.Add(pf)
            End If
            Dim pfStartPoint As String
            pfStartPoint = pf.StartPoint.X & " - " & pf.StartPoint.Y & vbCrLf
            Dim mygeo As New PathGeometry
            mygeo.Figures = pfc

            Dim factor As Double
            Dim newh As Double
            Dim neww As Double

            ' The larger side, plus 30 %, is the scale reference for both axes. This keeps the
            ' aspect ratio and leaves a margin: a 200 × 100 outline uses 260.
            If Not mygeo.Bounds.Width < mygeo.Bounds.Height Then
                factor = mygeo.Bounds.Width + mygeo.Bounds.Width * 30 / 100
            Else
                factor = mygeo.Bounds.Height + mygeo.Bounds.Height * 30 / 100
            End If

            mygeo = Utility.PathGeometryToVideoCoord(mygeo, canvasPrev, factor, factor)

            ' Half the free space on each axis centres the scaled outline on the canvas.
            neww = (canvasPrev.Width - mygeo.Bounds.Width) / 2
            newh = (canvasPrev.Height - mygeo.Bounds.Height) / 2

            mygeo = TrasformGeo.MoveToXY(mygeo, neww, newh)


            Dim myDrawing As New GeometryDrawing
            myDrawing.Geometry = mygeo
            ' The outline is drawn with a transparent fill, so only the paths show on the themed
            ' background.
            myDrawing.Pen = New Pen(New SolidColorBrush(Colors.White), VStudioWDLL.LavorazioneShared.PEN_SIZE)
            myDrawing.Brush = New SolidColorBrush(Colors.Transparent)

            Dim dg As New DrawingGroup
            dg.Children.Add(myDrawing)


            Dim myDrawingImage As New DrawingImage
            myDrawingImage.Drawing = dg

            Dim myImage As New Image
            myImage.Source = myDrawingImage


            canvasPrev.Children.Add(myImage)

            ' The image just added is the last child, because the canvas was cleared before carica
            ' was called.
            Canvas.SetLeft(canvasPrev.Children.Item(canvasPrev.Children.Count - 1), neww)
            Canvas.SetTop(canvasPrev.Children.Item(canvasPrev.Children.Count - 1), newh)


            Me.Cursor = Cursors.Arrow

        End If
    End Sub


    '----------------------------------------------------------------
    ' Buttons
    '----------------------------------------------------------------

    Private Sub cmdOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmdOpen.Click

        ' The file list takes priority over the favourites when both have a selection.
        If lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        ElseIf lbxPreferites.SelectedItem IsNot Nothing Then
            FileToLoad = lbxPreferites.SelectedItem
        Else
            MsgBox(SharedLingua.MLingua(20, "No Selected Item"))
            Exit Sub
        End If

        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        FileToLoad = ""
        Me.Close()
    End Sub

    '----------------------------------------------------------------
    ' Add o remove preferites
    '----------------------------------------------------------------

    Private Sub mnuContextMenu1item1_Click(sender As Object, e As RoutedEventArgs) Handles mnuContextMenu1item1.Click
        ' Stores the full path of the selected file; the same file can be added more than once.
        lbxPreferites.Items.Add(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)
    End Sub

    Private Sub mnuContextMenu1item2_Click(sender As Object, e As RoutedEventArgs) Handles mnuContextMenu1item2.Click
        lbxPreferites.Items.Remove(lbxPreferites.SelectedItem)
    End Sub


    '----------------------------------------------------------------
    ' Save List Preferites
    '----------------------------------------------------------------

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        'Save preferites
        Dim tb As New DataTable
        ' Table and column names must match what Window_Loaded reads back, which takes the "path"
        ' column of the first table.
        tb.TableName = "preferitesPlt"
        tb.Columns.Add("path")

        Dim pos As Integer = 0
        ' Favourites are saved in list order on every close, including Cancel, so additions and
        ' removals persist.
        For Each path As String In lbxPreferites.Items
            tb.Rows.Add()
            tb.Rows(pos).Item("path") = path
            pos += 1
        Next

        tb.WriteXml(PathSettings & "\preferitesPlt.xml")

    End Sub

    Private Sub lbxFiles_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles lbxFiles.KeyDown
        ' Enter opens the file selected in the list without going through the Open button.
        If e.Key = System.Windows.Input.Key.Enter Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            Me.Close()
        End If
    End Sub

    Private Sub lbxPreferites_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles lbxPreferites.KeyDown
        If e.Key = System.Windows.Input.Key.Enter Then
            FileToLoad = lbxPreferites.SelectedItem
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Shared state for ExpandTree and Ricorsiva: the start path split into segments, and how many
    ''' segments have been matched so far.
    ''' </summary>
    Dim ParsePath() As String
    Dim i As Integer = 0

    ''' <summary>
    ''' Opens the tree along txtFilesPath. It matches the first segment plus a backslash against the
    ''' drive headers, and then lets Ricorsiva match the remaining segments level by level, ignoring
    ''' case.
    ''' </summary>
    Private Sub ExpandTree()
        Dim v As String = txtFilesPath.Text
        ParsePath = v.Split("\")

        For Each item As TreeViewItem In TreeView1.Items
            If item.Header.ToString.ToUpper = ParsePath(0).ToUpper & "\" Then
                i += 1
                ' Expanding the node raises folder_Expanded, which fills in its subfolders before
                ' Ricorsiva goes through them.
                item.IsExpanded = True
                Ricorsiva(item)
            End If
        Next
    End Sub

    Private Sub Ricorsiva(nodo As TreeViewItem)

        For Each subnodo As TreeViewItem In nodo.Items
            ' The bound on i stops the descent once every segment has matched, so deeper folders
            ' with repeated names are not expanded.
            If i < ParsePath.Count AndAlso subnodo.Header.ToString.ToUpper = ParsePath(i).ToUpper Then
                i += 1

                subnodo.IsExpanded = True
                If i = ParsePath.Count Then
                    ' Selecting the node for the last segment raises
                    ' TreeView1_SelectedItemChanged, which lists that folder's files.
                    subnodo.IsSelected = True
                End If
                Ricorsiva(subnodo)
            End If
        Next
    End Sub

    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            ' Errors here, such as no node being selected yet, are ignored, so resizing never
            ' fails.
            TreeView1.SelectedItem.bringintoview() ' posiziona sceme si è sull'elemento clickato
            Dim scrollviewercontrol As ScrollViewer
            scrollviewercontrol = GetScrollViewer(TreeView1)
            scrollviewercontrol.PageDown()
            scrollviewercontrol.LineUp()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Depth-first search of the visual tree that returns the first ScrollViewer found, the control
    ''' itself included, or Nothing if there is none.
    ''' </summary>
    Public Shared Function GetScrollViewer(ByVal o As DependencyObject) As DependencyObject
        If TypeOf o Is ScrollViewer Then
            Return o

        Else
            For value As Integer = 0 To VisualTreeHelper.GetChildrenCount(o) - 1
                Dim value1 As DependencyObject = GetScrollViewer(VisualTreeHelper.GetChild(o, value))
                If value1 IsNot Nothing Then
                    Return value1
                End If
            Next
            Return Nothing
        End If

    End Function

    Private Sub canvasPrev_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles canvasPrev.MouseLeftButtonDown
        ' A double-click on the preview opens the same file that the Open button would choose.
        If e.ClickCount >= 2 AndAlso e.LeftButton = MouseButtonState.Pressed Then
            If lbxFiles.SelectedItem IsNot Nothing Then
                FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            ElseIf lbxPreferites.SelectedItem IsNot Nothing Then
                FileToLoad = lbxPreferites.SelectedItem
            Else
                MsgBox(SharedLingua.MLingua(20, "No Selected Item"))
                Exit Sub
            End If

            Me.Close()
        End If
    End Sub

End Class
