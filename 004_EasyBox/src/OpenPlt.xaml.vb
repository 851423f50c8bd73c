' Shows a dialog for picking a PLT plot file. It has a lazily filled folder tree, a list of the
' .PLT files in the chosen folder, a favourites list that persists between runs, and a canvas
' preview of the selected file. Choosing a tree node rebuilds the folder path from the node
' headers, refills the file list and selects its first entry; that selection change parses the
' file in Carica and draws each pen figure. At load the tree is opened on VSettings.BoxPath by
' ExpandTree and Ricorsiva, which share the fields i and ParsePath. The caller reads FileToLoad
' after the window closes, and Cancel sets it to an empty string.
Imports System.Data.OleDb
Imports System.Windows.Media
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports System.ComponentModel
Imports System.Windows.Markup
Imports System.Windows
Imports System.Data
Imports VStudioClass

Public Class OpenPlt
    ''' <summary>
    ''' Shared placeholder child that gives an unexpanded node its expand arrow; folder_Expanded
    ''' recognises it by reference to know a node has not been filled yet.
    ''' </summary>
    Private dummynode As Object = New Object
    Private ActualPath As String
    ''' <summary>
    ''' Result of the dialog, set just before Close by every accepting path; it stays Nothing if the
    ''' window is closed without Open, Cancel, Enter or a double-click.
    ''' </summary>
    Private _FileToLoad As String
    Public Property FileToLoad()
        Get
            Return _FileToLoad
        End Get
        Set(value)
            _FileToLoad = value
        End Set
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try
            Lingua.GeneraFileLingua(Me, Me.Title)
            Lingua.ImpostaLingua(Me, Me.Title)

            txtFilesPath.Text = VSettings.BoxPath

            ' Only drive roots are created here, each with the placeholder child; subfolders are
            ' read on first expansion so startup does not walk whole disks.
            For Each dirName In Directory.GetLogicalDrives()

                Dim item As New TreeViewItem()
                item.Header = dirName
                item.Tag = dirName
                item.FontWeight = FontWeights.Normal
                item.Items.Add(dummynode)
                AddHandler item.Expanded, AddressOf folder_Expanded
                TreeView1.Items.Add(item)


            Next

            ' Opens the tree down to the configured folder; expanding and selecting the last node
            ' also fills the file list, and any failure just leaves the tree collapsed.
            Try
                ExpandTree()
            Catch ex As Exception

            End Try


            Try
            ' Fills the file list directly from the text box path so files show even if the tree
            ' walk did not reach the folder; the extension test is case-insensitive through
            ' ToUpper.
            Dim di As New IO.DirectoryInfo(txtFilesPath.Text)
            Dim aryFi As IO.FileInfo() = di.GetFiles()
            Dim fi As IO.FileInfo


            lbxFiles.Items.Clear()

            For Each fi In aryFi
                If (fi.Extension.ToUpper = ".PLT") Then
                    lbxFiles.Items.Add(fi.Name)
                End If
            Next fi
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try


            ' Under the debugger the settings folder is three levels above the executable folder
            ' plus VirtualApplicationPath; otherwise it is the executable folder. Window_Closing
            ' repeats the same rule so favourites are read and written in one place.
            If Debugger.IsAttached Then
                PathSettings = Directory.GetParent((Directory.GetParent((Directory.GetParent(My.Application.Info.DirectoryPath)).FullName)).FullName).FullName
                PathSettings = PathSettings + "\VirtualApplicationPath"
            Else
                PathSettings = My.Application.Info.DirectoryPath
            End If


            Try


                Dim dsPosizionate As New DataSet
                ' Each row's "path" column becomes one favourite; a missing or unreadable file is
                ' ignored and leaves the list empty.
                dsPosizionate.ReadXmlSchema(PathSettings & "\preferitesPlt.xml")
                dsPosizionate.ReadXml(PathSettings & "\preferitesPlt.xml")
                For Each drPosizionate As DataRow In dsPosizionate.Tables(0).Rows

                    lbxPreferites.Items.Add(drPosizionate("path"))

                Next


            Catch ex As Exception

            End Try

            'Riposiziona waiting cursor
            Me.Width = Me.Width + 1


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the full folder path from the selected node's headers up to the root, then lists
    ''' that folder's PLT files.
    ''' </summary>
    Private Sub TreeView1_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles TreeView1.SelectedItemChanged

        Dim selectedItem As TreeViewItem = CType(CType(sender, TreeView).SelectedItem, TreeViewItem)

        ' Nothing is selected when the selection is cleared, and then the file list is left as it
        ' is.
        If selectedItem Is Nothing Then

        Else


            SelectedPath = ""
            Dim DummyText As String = ""
            Dim Separator As String = ""

            ' Walks from the node to the root, prepending each header. Example: Plt, then Work,
            ' then "C:\" gives "Plt", "Work\Plt", "C:\Work\Plt". The drive header already ends in
            ' "\", so the separator is blanked for it to avoid a double backslash.
            Do

                DummyText = selectedItem.Header.ToString

                If DummyText.Contains("\") Then
                    Separator = ""
                End If

                SelectedPath = DummyText + Separator + SelectedPath

                ' A root drive node's Parent is the TreeView itself, which ends the walk.
                If selectedItem.Parent.GetType.Equals(GetType(TreeView)) Then Exit Do
                selectedItem = CType(selectedItem.Parent, TreeViewItem)
                Separator = "\"
            Loop


            ActualPath = SelectedPath

            Try
                txtFilesPath.Text = SelectedPath
                Dim di As New IO.DirectoryInfo(SelectedPath)
                Dim aryFi As IO.FileInfo() = di.GetFiles()
                Dim fi As IO.FileInfo


                lbxFiles.Items.Clear()
                For Each fi In aryFi
                    If (fi.Extension.ToUpper = ".PLT") Then
                        lbxFiles.Items.Add(fi.Name)
                    End If
                Next fi

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            Try
                ' Selecting the first file raises lbxFiles_SelectionChanged, which draws its
                ' preview; the error from an empty list is ignored.
                lbxFiles.SelectedIndex = 0
            Catch
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Fills a node the first time it is expanded by replacing the placeholder with one child per
    ''' subfolder. Tag keeps the full path for the next level, while Header shows only the last
    ''' segment.
    ''' </summary>
    Private Sub folder_Expanded(sender As Object, e As RoutedEventArgs)

        Dim item As TreeViewItem = CType(sender, TreeViewItem)

        ' The check makes later expansions of the same node do nothing, so children are never
        ' duplicated.
        If (item.Items.Count = 1) AndAlso (item.Items(0) Is dummynode) Then
            item.Items.Clear()

            ' If the folder cannot be read, for example because access is denied, the node is left
            ' with no children.
            Try

                For Each subDir In Directory.GetDirectories(item.Tag.ToString)

                    Dim subitem As New TreeViewItem()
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

    ''' <summary>
    ''' Folder built from the tree selection; ActualPath receives the same value.
    ''' </summary>
    Private _SelectedPath As String
    Public Property SelectedPath() As String
        Get
            Return _SelectedPath
        End Get
        Set(value As String)
            _SelectedPath = value
        End Set
    End Property
    Private Sub lbxFiles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbxFiles.SelectionChanged

        ' Clears the old preview before drawing. When the list is emptied, SelectedItem is
        ' Nothing, the path ends in "\" and File.Exists fails, so the canvas stays blank.
        canvasPrev.Children.Clear()

        Carica(txtFilesPath.Text + "\" + CStr(lbxFiles.SelectedItem))


    End Sub

    Private Sub lbxFiles_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick

        ' Walks up the visual tree from the clicked element, so only a double-click on an item
        ' accepts; clicks on empty space or the scrollbar reach the ListBox and stop the loop.
        Dim ogggetto As UIElement = lbxFiles.InputHitTest(e.GetPosition(lbxFiles))

        Do While ogggetto IsNot lbxFiles
            If TypeOf (ogggetto) Is ListBoxItem Then

                FileToLoad = txtFilesPath.Text + "\" + CStr(lbxFiles.SelectedItem)
                Close()
                Exit Sub
            End If
            ogggetto = VisualTreeHelper.GetParent(ogggetto)

        Loop

    End Sub

    Private Sub lbxPreferites_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbxPreferites.SelectionChanged

        canvasPrev.Children.Clear()

        ' Favourites already hold full paths. After a removal SelectedItem can be Nothing, and
        ' File.Exists then returns False, so nothing is drawn.
        Carica(lbxPreferites.SelectedItem)

    End Sub

    Private Sub lbxPreferites_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lbxPreferites.MouseDoubleClick

        Dim ogggetto As UIElement = lbxPreferites.InputHitTest(e.GetPosition(lbxPreferites))

        Do While ogggetto IsNot lbxPreferites
            If TypeOf (ogggetto) Is ListBoxItem Then

                FileToLoad = lbxPreferites.SelectedItem
                Close()
            End If
            ogggetto = VisualTreeHelper.GetParent(ogggetto)

        Loop

    End Sub

    ''' <summary>
    ''' Reads a PLT file line by line into PathFigures, one per run of PD pen-down moves,
    ''' remembering the SP pen number in force for each. It then centres all figures in a square
    ''' preview area and draws each one as a PassElement on canvasPrev.
    ''' </summary>
    Private Sub Carica(Path As String)
        Dim FileNumber As Integer 'The next free file number
        If File.Exists(Path) Then

            FileNumber = FreeFile()

            Dim psc As PathSegmentCollection
            Dim pf As PathFigure
            Dim pfc As PathFigureCollection
            Dim DxfFigure As Boolean
            Dim DxfLine As String
            Dim delimitatore As Integer
            Dim xpos As Single
            Dim ypos As Single
            Dim xpos_mm As Single
            Dim ypos_mm As Single
            Dim startpointX As Single
            Dim startpointY As Single
            Dim endpointX As Single
            Dim endpointY As Single
            Dim SPCode As Integer

            psc = New PathSegmentCollection
            pf = New PathFigure
            pfc = New PathFigureCollection

            Dim SPCodeList As New List(Of Integer)

            FileOpen(FileNumber, Path, OpenMode.Input)
            Try

            Do While Not EOF(FileNumber)

                DxfLine = LineInput(FileNumber).Trim

                ' Any non-PD line ends the current figure. This check runs before the SP parse
                ' below, so a figure is tagged with the pen that was active while it was drawn,
                ' not with a pen selected on the line that ends it.
                If Not DxfLine.StartsWith("PD") And DxfFigure Then
                    pf.Segments = psc
                    pfc.Add(pf)
                    SPCodeList.Add(SPCode)

                    DxfFigure = False
                End If

                If DxfLine.StartsWith("SP") Then
                    ' Example: "SP2;" gives 2. Before any SP line the pen number is 0, which later
                    ' selects the default tool.
                    SPCode = CInt(Val(Mid(DxfLine, 3).Replace(";", "")))
                End If

                'Punto di inizio disegno
                If DxfLine.StartsWith("PU") Then
                    ' Coordinates are split at the first space. Example: "PU100 200;" has the
                    ' space at 6, Mid(3,4) gives "100 " and Mid(7,3) gives "200", with the
                    ' trailing ";" dropped.
                    delimitatore = InStr(DxfLine, " ", CompareMethod.Binary)
                    If delimitatore > 0 Then
                    xpos = Val(Mid(DxfLine, 3, delimitatore - 2))
                    ypos = Val(Mid(DxfLine, delimitatore + 1, DxfLine.Length - delimitatore - 1))

                    ' Plotter units are scaled by 25.4/(1000+RatioPLTUI) and then passed through
                    ' ConvertUM. With a ratio of 0, 1000 units give 25.4 before ConvertUM.
                    xpos_mm = ConvertUM("mm", xpos * 25.4 / (1000 + VSettings.RatioPLTUI))
                    ypos_mm = ConvertUM("mm", ypos * 25.4 / (1000 + VSettings.RatioPLTUI))
                    End If

                    startpointX = xpos_mm
                    startpointY = ypos_mm

                    ' Pen-up always starts a fresh figure and segment list at the new point; the
                    ' previous one was already committed when this non-PD line arrived.
                    pf = New PathFigure
                    pf.IsClosed = False

                    psc = New PathSegmentCollection
                    psc.Clear()

                    pf.StartPoint = New Windows.Point(startpointX, startpointY)

                    endpointX = xpos_mm
                    endpointY = ypos_mm
                End If
                'Punto di fine disegno e ricerca dei minimi/massimi
                If DxfLine.StartsWith("PD") Then
                    delimitatore = InStr(DxfLine, " ", CompareMethod.Binary)
                    xpos = Val(Mid(DxfLine, 3, delimitatore - 2))
                    ypos = Val(Mid(DxfLine, delimitatore + 1, DxfLine.Length - delimitatore - 1))

                    xpos_mm = ConvertUM("mm", xpos * 25.4 / (1000 + VSettings.RatioPLTUI))
                    ypos_mm = ConvertUM("mm", ypos * 25.4 / (1000 + VSettings.RatioPLTUI))

                    ' A PD to the current point adds no segment, so a figure made only of such
                    ' moves is never committed.
                    If xpos_mm <> startpointX Or ypos_mm <> startpointY Then
                        DxfFigure = True
                        Dim lsReturn As New LineSegment
                        lsReturn.Point = New Windows.Point(xpos_mm, ypos_mm)

                        endpointX = Math.Min(endpointX, xpos_mm)
                        endpointY = Math.Min(endpointY, ypos_mm)
                        psc.Add(lsReturn)

                        startpointX = xpos_mm
                        startpointY = ypos_mm

                    End If
                End If

            Loop
                ' Commits a figure still open at end of file, because no later non-PD line
                ' triggered the commit.
                If DxfFigure Then
                    pf.Segments = psc
                    pfc.Add(pf)
                    SPCodeList.Add(SPCode)
                End If
            Finally
                ' The file number is released even if parsing throws; the exception still
                ' propagates to the caller.
                FileClose(FileNumber)
            End Try


            Dim GeoTot As New PathGeometry

            Dim maxLayer As Integer

            For ico As Integer = 0 To pfc.Count - 1
                GeoTot.Figures.Add(pfc(ico))

            Next

            Dim ValoreDefault As Double

            ' The preview square side is the larger bounding dimension plus 30%. Example: 200 by
            ' 100 gives 260.
            If GeoTot.Bounds.Width >= GeoTot.Bounds.Height Then
                ValoreDefault = GeoTot.Bounds.Width + GeoTot.Bounds.Width * 30 / 100
            Else
                ValoreDefault = GeoTot.Bounds.Height + GeoTot.Bounds.Height * 30 / 100
            End If

            Dim r As Rect
            Dim xp As Double
            Dim yp As Double

            r = GeoTot.Bounds
            xp = XVideo((ValoreDefault - r.Width) / 2, canvasPrev, ValoreDefault)
            yp = YVideoTop((ValoreDefault - r.Height) / 2, canvasPrev, ValoreDefault)


            For ico As Integer = 0 To pfc.Count - 1

                Dim GeoSingle As New PathGeometry

                GeoSingle.Figures.Add(pfc(ico))

                ' The per-figure Left and Bottom terms cancel, so every figure gets the same
                ' offset, ValoreDefault/2 minus the drawing centre. Example: Left 10, Right 210,
                ' side 260 gives an x shift of 20, placing the drawing from 30 to 230.
                xp = ValoreDefault / 2 - ((r.Right + r.Left) / 2 - GeoSingle.Bounds.Left) - GeoSingle.Bounds.Left
                yp = ValoreDefault / 2 - ((r.Top + r.Bottom) / 2 - GeoSingle.Bounds.Bottom) - GeoSingle.Bounds.Bottom

                AddValToPoint(GeoSingle, xp, yp)

                Dim GeoList As New List(Of PathGeometry)
                GeoList.Add(GeoSingle)

                ' Each figure gets its own V000 and PassElement so it can carry its own tool and
                ' cut type from its pen number.
                Dim v0 As New V000(GeoList)

                maxLayer = FunzioniGeneriche.GetMaxLayer

                Dim SubLayerList As New List(Of Short)
                SubLayerList.Add(maxLayer)

                Dim ToolTypeOfCutList As New List(Of EnumClass.TypeOfCut)

                Dim ToolCodeList As New List(Of String)

                SPCode = SPCodeList(ico)

                ' Pen 0, including files with no SP line, uses the default tool and cut; other
                ' pens are mapped to a cut type and that type's default tool.
                If SPCode = 0 Then
                    ToolCodeList.Add(GetDefautlToolCode)
                    ToolTypeOfCutList.Add(EnumClass.TypeOfCut.DefaultCut)

                Else
                    ToolTypeOfCutList.Add(FunzioniGeneriche.ConvertSPCodeInTypeOfCut(SPCode))
                    ToolCodeList.Add(GetToolDefaultPerTipoTaglio(ToolTypeOfCutList(ToolTypeOfCutList.Count - 1)))

                End If

                Dim pass1 As New PassElement(v0, SubLayerList, ToolTypeOfCutList, ToolCodeList)

                pass1.Draw(canvasPrev, ValoreDefault, ValoreDefault, True)

            Next

        End If


    End Sub

    ''' <summary>
    ''' The file list takes priority over favourites when both have a selection; with neither, a
    ''' localised message is shown and the dialog stays open.
    ''' </summary>
    Private Sub cmdOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmdOpen.Click
        If lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text + "\" + CStr(lbxFiles.SelectedItem)
        ElseIf lbxPreferites.SelectedItem IsNot Nothing Then
            FileToLoad = lbxPreferites.SelectedItem
        Else
            MsgBox(Lingua.MLingua(10, "No Selected Item"))
            Exit Sub
        End If
        Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        FileToLoad = ""
        Close()
    End Sub

    Private Sub mnuContextMenu1item1_Click(sender As Object, e As RoutedEventArgs) Handles mnuContextMenu1item1.Click
        ' Stores the folder plus the selected file name as a full path, matching how favourites
        ' are loaded later.
        lbxPreferites.Items.Add(txtFilesPath.Text + "\" & lbxFiles.SelectedItem)
    End Sub

    Private Sub mnuContextMenu1item2_Click(sender As Object, e As RoutedEventArgs) Handles mnuContextMenu1item2.Click

        lbxPreferites.Items.Remove(lbxPreferites.SelectedItem)

    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        If Debugger.IsAttached Then
            PathSettings = Directory.GetParent((Directory.GetParent((Directory.GetParent(My.Application.Info.DirectoryPath)).FullName)).FullName).FullName
            PathSettings = PathSettings + "\VirtualApplicationPath"
        Else
            PathSettings = My.Application.Info.DirectoryPath
        End If

        ' Writes a table named preferitesPlt with one "path" column, the same column Window_Loaded
        ' reads back.
        Dim driverTable As New DataTable
        driverTable.TableName = "preferitesPlt"
        driverTable.Columns.Add("path")
        Dim i As Integer = 0
        For Each element As String In lbxPreferites.Items

            driverTable.Rows.Add()
            driverTable.Rows(i)("path") = element
            i = i + 1
        Next
        Try
            driverTable.WriteXml(PathSettings & "\preferitesPlt.xml")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub lbxFiles_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles lbxFiles.KeyDown
        ' Enter only accepts when a file is selected.
        If e.Key = Input.Key.Enter AndAlso lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text + "\" & lbxFiles.SelectedItem
            Close()
        End If

    End Sub

    Private Sub lbxPreferites_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles lbxPreferites.KeyDown
        If e.Key = Input.Key.Enter Then
            ' Unlike the file list, no selection check is made here, so Enter with no favourite
            ' selected closes with FileToLoad set to Nothing.
            FileToLoad = lbxPreferites.SelectedItem
            Close()
        End If
    End Sub
    ''' <summary>
    ''' Parts of the configured start folder, split at "\" and shared with Ricorsiva.
    ''' </summary>
    Private ParsePath() As String

    Private Sub ExpandTree()


        ' Example: "D:\Jobs\Plt" gives "D:", "Jobs", "Plt"; drive headers end in "\", so the first
        ' part is compared with "\" appended.
        ParsePath = txtFilesPath.Text.Split("\")

        For Each nodo As TreeViewItem In TreeView1.Items


            If nodo.Header.ToString.ToUpper = ParsePath(0).ToUpper + "\" Then
                i += 1
                ' Setting IsExpanded raises Expanded, which runs folder_Expanded and fills the
                ' children before Ricorsiva walks them.
                nodo.IsExpanded = True
                Ricorsiva(nodo)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Index of the next path part to match; it is shared across the recursion and advances once
    ''' per matched level.
    ''' </summary>
    Dim i As Integer = 0
    Private Sub Ricorsiva(nodo As TreeViewItem)
        For Each figlio As TreeViewItem In nodo.Items

            ' Header comparison is case-insensitive, and the bounds check stops matching once all
            ' parts are used.
            If i < ParsePath.Count AndAlso figlio.Header.ToString.ToUpper = ParsePath(i).ToUpper Then
                i += 1
                figlio.IsExpanded = True

                If i = ParsePath.Count Then
                    ' Selecting the last matched folder raises TreeView1_SelectedItemChanged,
                    ' which refills the file list for it.
                    figlio.IsSelected = True

                End If

                Ricorsiva(figlio)

            End If

        Next

    End Sub
    ''' <summary>
    ''' Keeps the selected folder visible after a resize by bringing it into view and nudging the
    ''' tree's scroll position. Errors, such as no selection yet, are ignored.
    ''' </summary>
    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

        Try
            TreeView1.SelectedItem.bringintoview()
            Dim scroll As ScrollViewer = GetScrollViewer(TreeView1)
            scroll.PageDown()
            scroll.LineUp()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree that returns the first ScrollViewer found, including o
    ''' itself, or Nothing if there is none.
    ''' </summary>
    Public Shared Function GetScrollViewer(o As DependencyObject) As DependencyObject
        If TypeOf (o) Is ScrollViewer Then Return o

        For i As Int32 = 0 To VisualTreeHelper.GetChildrenCount(o) - 1

            Dim child As DependencyObject = VisualTreeHelper.GetChild(o, i)
            Dim result As DependencyObject = GetScrollViewer(child)
            If result IsNot Nothing Then Return result

        Next i

        Return Nothing
    End Function

    Private Sub canvasPrev_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles canvasPrev.MouseLeftButtonDown
        ' A double-click on the preview accepts with the same priority as the Open button.
        If e.ClickCount >= 2 AndAlso e.LeftButton = Input.MouseButtonState.Pressed Then
            If lbxFiles.SelectedItem IsNot Nothing Then
                FileToLoad = txtFilesPath.Text + "\" + CStr(lbxFiles.SelectedItem)
            ElseIf lbxPreferites.SelectedItem IsNot Nothing Then
                FileToLoad = lbxPreferites.SelectedItem
            Else
                MsgBox(Lingua.MLingua(10, "No Selected Item"))
                Exit Sub
            End If
            Close()
        End If

    End Sub

End Class
