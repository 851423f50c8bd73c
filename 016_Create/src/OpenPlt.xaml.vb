' Lets the user browse drives and folders, pick a PLT or SVG file and see a scaled outline preview
' of it, and keeps a favourites list between sessions. The folder tree is filled lazily as nodes
' expand. Selecting a folder lists its .PLT and .SVG files, and selecting a file sends it to
' carica for PLT pen-up/pen-down text or to OpenCliPartSVG for SVG. OpenCliPartSVG converts the
' file to XAML with SharpVectors and walks the drawing tree through DisegnaCliPartSVG into the
' shared NPGCA geometry. Accepting a choice sets FileToLoad to the full path and closes the
' window, and Cancel sets it to an empty string. On closing, United copies cbxUnite and the
' favourites are written to preferitesPlt.xml under PathSettings, the same file read at load.
Imports System.Xml
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports VStudioClass
Imports Create.My.Computer.FileSystem
Imports System.Printing
Imports System.Math
Imports System.Windows.Markup
Imports System.Windows.Shapes
Imports SharpVectors
Imports SharpVectors.Converters
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Windows.Media.Effects
Imports _0_WPFLibrary


''' <summary>
''' Finestra di apertura file PLT
''' </summary>
Partial Public Class OpenPlt
    ''' <summary>
    ''' Shared placeholder child put under every unexpanded folder node so the expand arrow shows;
    ''' folder_Expanded recognises it by reference and swaps it for the real subfolders.
    ''' </summary>
    Dim dummynode As Object = New Object
    ''' <summary>
    ''' Last folder chosen in the tree; it is also stored in VSettings.DefaultPLTPath, which
    ''' Window_Loaded uses as the start folder.
    ''' </summary>
    Dim ActualPath As String
    Private _United As Boolean = False
    Dim _FileToLoad As String
    Dim _SelectedPath As String
    ''' <summary>
    ''' Position in ParsePath reached by ExpandTree and Ricorsiva; it is a field that starts at 0
    ''' and is not reset, so the walk matches the path from its first part only on the first call.
    ''' </summary>
    Dim i As Integer = 0
    ''' <summary>
    ''' txtFilesPath split at backslashes, e.g. "C:\Plt\Jobs" gives "C:", "Plt" and "Jobs".
    ''' </summary>
    Dim ParsePath() As String
    ''' <summary>
    ''' Collects the figures of every shape found by DisegnaCliPartSVG; OpenCliPartSVG creates a new
    ''' one before each walk, and the walk needs it to exist.
    ''' </summary>
    Dim NPGCA As PathGeometry

    ''' <summary>
    ''' Full path of the chosen file when the window closes, or an empty string after Cancel; it is
    ''' declared without a type, so it is an Object.
    ''' </summary>
    Public Property FileToLoad
        Get
            Return _FileToLoad
        End Get
        Set(ByVal value)
            _FileToLoad = value
        End Set
    End Property

    ''' <summary>
    ''' Copy of the cbxUnite check state, taken in Window_Closing.
    ''' </summary>
    Property United As Boolean
        Get
            Return _United
        End Get
        Set(ByVal value As Boolean)
            _United = value
        End Set
    End Property

    ''' <summary>
    ''' The whole load runs inside one Try, so a failure shows its message and skips every later
    ''' step.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ' Sincronizzo me se dichiarato
            GeneraFileLingua(Me, Me.Title)
            Dim di As IO.FileInfo
            ImpostaLingua(Me, Me.Title)
            ' Imposto il colore di background
            Select Case VSettings.ColorTheme.ToUpper
                Case "RED"
                    canvasPrev.Background = New  _
                       SolidColorBrush(Hex2RGB("#FFFF5E00"))
                Case "GREEN"
                    canvasPrev.Background = New  _
                        SolidColorBrush(Hex2RGB("#FFB0C81D"))
                Case "BLUE"
                    canvasPrev.Background = New  _
                        SolidColorBrush(Hex2RGB("#FF00ADFF"))
                Case "YELLOW"
                    canvasPrev.Background = New  _
                        SolidColorBrush(Hex2RGB("#FFE0B509"))
                Case "WHITE"
                    canvasPrev.Background = New  _
                        SolidColorBrush(Colors.White)
            End Select

            txtFilesPath.Text = VSettings.DefaultPLTPath
            ' Each drive becomes a root node holding only dummynode, so subfolders are read from
            ' disk only when a node is first expanded.
            Dim drives() As String = IO.Directory.GetLogicalDrives()
            For Each drive In drives
                Dim item As New TreeViewItem

                item.Header = drive
                item.Tag = drive
                item.FontWeight = FontWeights.Normal
                item.Items.Add(dummynode)
                AddHandler item.Expanded, AddressOf folder_Expanded
                TreeView1.Items.Add(item)
            Next
            Try
                ' Opens the tree along the start folder; any exception is ignored, so a bad start
                ' path only leaves the tree collapsed.
                ExpandTree()
            Catch ex As Exception

            End Try

            Try
            Dim dir As New DirectoryInfo(txtFilesPath.Text)
            Dim dummy() As System.IO.FileInfo = dir.GetFiles()
            ' ExpandTree may already have filled the list by selecting the start folder, so
            ' clearing before refilling avoids listing the files twice.
            lbxFiles.Items.Clear()


            For Each di In dummy
                ' The extension test ignores case, so "a.plt" and "B.SVG" are both listed.
                If di.Extension.ToUpper = ".PLT" Or di.Extension.ToUpper = ".SVG" Then
                    lbxFiles.Items.Add(di.Name)
                End If
            Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            Try
                ' Selecting the first file raises lbxFiles_SelectionChanged and so draws its
                ' preview; any error from an empty list is ignored.
                lbxFiles.SelectedIndex = 0
            Catch ex As Exception

            End Try

            If System.Diagnostics.Debugger.IsAttached Then
                ' Under the debugger the settings live in a VirtualApplicationPath folder three
                ' levels above the executable folder. Window_Closing repeats this choice so
                ' reading and writing use the same file.
                PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent( _
                                               My.Application.Info.DirectoryPath).FullName).FullName).FullName
                PathSettings = PathSettings + "\VirtualApplicationPath"
            Else
                ' Percorso di base
                PathSettings = My.Application.Info.DirectoryPath
            End If

            Try
                Dim dplt As New DataSet
                ' The favourites file holds one row per full path in a "path" column; a missing or
                ' unreadable file only leaves the list empty.
                dplt.ReadXmlSchema(PathSettings & "\preferitesPlt.xml")
                dplt.ReadXml(PathSettings & "\preferitesPlt.xml")

                For Each riga As DataRow In dplt.Tables(0).Rows
                    lbxPreferites.Items.Add(riga.Item("path"))
                Next

            Catch ex As Exception

            End Try
            ' PER VEDERE LA MANIGLIA DI ALLARGAMENTO
            Me.Width = Me.Width + 1

            ' Controllo se disabilitare la casella unite
            If MyPassP.isBox Then
                ' When MyPassP.isBox is set the unite option cannot be changed and keeps its XAML
                ' state.
                cbxUnite.IsEnabled = False
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the full folder path by walking from the selected node up to the root and putting
    ''' each header in front.
    ''' </summary>
    Private Sub TreeView1_SelectedItemChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Object)) Handles TreeView1.SelectedItemChanged
        Dim Item As TreeViewItem = DirectCast(DirectCast(sender, TreeView).SelectedItem, TreeViewItem)
        If Item Is Nothing Then Exit Sub
        SelectedPath = ""
        Dim h As String
        Dim sl As String = ""
        While True
            h = Item.Header.ToString
            ' Example: "Docs" under "Users" under "C:\" gives "Docs", then "Users\Docs", then
            ' "C:\Users\Docs". The drive header already ends in a backslash, so no extra separator
            ' is added in front of the part that follows it.
            If h.Contains("\") Then sl = ""
            SelectedPath = h & sl & SelectedPath
            ' Nested nodes have a TreeViewItem parent, while a drive node's parent is the TreeView
            ' itself, which ends the walk.
            If Not Item.Parent.GetType.Equals(GetType(TreeView)) Then
                Item = DirectCast(Item.Parent, TreeViewItem)
                sl = "\"
            Else
                Exit While
            End If
        End While

        ActualPath = SelectedPath
        VSettings.DefaultPLTPath = ActualPath
        Try
            txtFilesPath.Text = SelectedPath
            Dim dir As New DirectoryInfo(SelectedPath)
            ' GetFiles runs before the list is cleared, so an unreadable folder shows its error
            ' and leaves the previous folder's files listed.
            Dim dummy() As System.IO.FileInfo = dir.GetFiles()
            lbxFiles.Items.Clear()

            For Each di In dummy
                If di.Extension.ToUpper = ".PLT" Or di.Extension.ToUpper = ".SVG" Then
                    lbxFiles.Items.Add(di.Name)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Try
            lbxFiles.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only a node whose single child is dummynode is filled, so expanding it again does not read
    ''' the disk again. Folders that cannot be listed leave the node empty and show no message.
    ''' </summary>
    Private Sub folder_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim item As TreeViewItem = DirectCast(sender, TreeViewItem)
        If (item.Items.Count = 1 AndAlso item.Items(0) Is dummynode) Then
            item.Items.Clear()
            Try
                For Each dr In Directory.GetDirectories(item.Tag.ToString)
                    Dim subitem As New TreeViewItem
                    ' The header shows only the last part of the path, while Tag keeps the full
                    ' path that the next level is read from.
                    subitem.Header = dr.Substring(dr.LastIndexOf("\") + 1)
                    subitem.Tag = dr
                    subitem.FontWeight = FontWeights.Normal
                    subitem.Items.Add(dummynode)
                    AddHandler subitem.Expanded, AddressOf folder_Expanded
                    item.Items.Add(subitem)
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
    ''' Decides whether a PLT file is too heavy to preview. Splitting on "PD" and "PU" gives one
    ''' more piece than there are commands. With 60 PU and 3100 PD, the lengths are 61 and 3101, and
    ''' AvgPD = CLng(50.8) = 51, so the result is True. With 100 PU and 5000 PD, 5001 / 101 rounds
    ''' to 50, which is not above 50, so the file is previewed. A missing file gives False.
    ''' </summary>
    Private Function TroppoComplesso(ByVal path As String) As Boolean
        If path Is Nothing Then Return False
        If Not File.Exists(path) Then Return False
        Dim strPlt As String = File.ReadAllText(path)

        Dim PDs() As String = Split(strPlt, "PD")
        Dim PUs() As String = Split(strPlt, "PU")
        Dim AvgPD As Long
        AvgPD = CLng(PDs.Length / PUs.Length)
        Dim Puntips As Long
        Puntips = PUs.Length * PDs.Length

        If PUs.Length > 50 And AvgPD > 50 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub lbxFiles_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lbxFiles.SelectionChanged
        ' The old preview is cleared first, so a file that cannot be previewed leaves an empty
        ' canvas.
        canvasPrev.Children.Clear()
        If lbxFiles.SelectedItem Is Nothing Then Exit Sub
        If lbxFiles.SelectedItem.ToString.ToUpper.EndsWith(".PLT") Then
            If TroppoComplesso(txtFilesPath.Text & "\" & lbxFiles.SelectedItem) Then
                ' Too complex: the notice replaces the preview and carica is not called.
                lblPreNotAllowed.Visibility = System.Windows.Visibility.Visible
            Else
                lblPreNotAllowed.Visibility = System.Windows.Visibility.Hidden
                carica(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)
            End If
        ElseIf lbxFiles.SelectedItem.ToString.ToUpper.EndsWith(".SVG") Then
            OpenCliPartSVG(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)
        End If
    End Sub

    Private Sub lbxFiles_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) _
        Handles lbxFiles.MouseDoubleClick
        ' Starts at the element under the mouse and climbs the visual tree up to the list. Only a
        ' ListBoxItem on the way accepts, so double-clicking empty space or the scrollbar does
        ' nothing.
        Dim element As UIElement = CType(lbxFiles.InputHitTest(e.GetPosition( _
       CType(lbxFiles, IInputElement))), UIElement)
        While (element IsNot lbxFiles)
            If TypeOf element Is ListBoxItem Then
                FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                Me.Close()
                Exit Sub
            End If
            element = CType(System.Windows.Media.VisualTreeHelper.GetParent( _
               CType(element, DependencyObject)), UIElement)
        End While
    End Sub

    Private Sub lbxPreferites_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lbxPreferites.SelectionChanged
        canvasPrev.Children.Clear()

        If lbxPreferites.SelectedItem IsNot Nothing Then
            If IO.File.Exists(lbxPreferites.SelectedItem.ToString) Then
                ' Favourites store full paths, and the path is split at the last backslash.
                ' "D:\Plt\logo.plt" gives folder "D:\Plt" and search text "logo.plt", which
                ' filters lbxFiles through txtFind_TextChanged.
                Dim percorso As String = lbxPreferites.SelectedItem.ToString.Substring(0, lbxPreferites.SelectedItem.ToString.LastIndexOf("\"))
                Dim file As String = lbxPreferites.SelectedItem.ToString.Substring(lbxPreferites.SelectedItem.ToString.LastIndexOf("\") + 1)
                txtFilesPath.Text = percorso
                txtFind.Text = file
            End If
        End If


    End Sub

    Private Sub lbxPreferites_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) _
       Handles lbxPreferites.MouseDoubleClick
        ' Same hit test as the files list, but FileToLoad takes the stored full path.
        Dim element As UIElement = CType(lbxPreferites.InputHitTest(e.GetPosition( _
       CType(lbxPreferites, IInputElement))), UIElement)
        While (element IsNot lbxPreferites)
            If TypeOf element Is ListBoxItem Then
                FileToLoad = lbxPreferites.SelectedItem
                Me.Close()
            End If
            element = CType(System.Windows.Media.VisualTreeHelper.GetParent( _
               CType(element, DependencyObject)), UIElement)
        End While
    End Sub

    ''' <summary>
    ''' Reads the PLT file line by line. A PU line starts a new figure at its scaled point.
    ''' Following PD lines append LineSegments to it. The figure is stored when a line that is not
    ''' PD follows the PDs, or at the end of the file. The result is then fitted into canvasPrev.
    ''' </summary>
    Private Sub carica(ByVal path As String)
        If Not File.Exists(path) Then Exit Sub
        Cursor = Cursors.Wait
        ' Lets the wait cursor appear before the blocking read begins.
        DoEvents(Me.Dispatcher)

        Dim ln As String
        Dim fileNo As Integer
        Dim isPD As Boolean
        Dim i As Integer
        Dim X As Single
        Dim Y As Single
        Dim LastX As Single
        Dim LastY As Single
        Dim FirstX As Single
        Dim FirstY As Single
        Dim DimX As Single
        Dim DimY As Single



        ' FreeFile gives an unused number for the FileOpen/LineInput calls; the Finally below
        ' closes it even when reading fails.
        fileNo = FreeFile()
        'Lista delle figure
        Dim FigureCollections As New PathSegmentCollection
        'Lista dei segmenti
        Dim PathSegCol As New PathFigure
        'Lista delle pathfigure
        Dim PathFigColl As New PathFigureCollection

        Dim PGCA As PathGeometry


        FileOpen(fileNo, path, OpenMode.Input)



        Try
        While Not EOF(fileNo)

            ln = LineInput(fileNo)
            ln = ln.Trim
            'suppiamo che lo scheletro sia pU PD xx, yy per le due coroddinate
            'Quindi la nostra linea da disegnare inteso come geometry si presenta
            'cosi PathGeomerty.StartPoint(PungodellaPU)
            'Dopo si potrà accodare con
            'path.Figures.Add(myLineSegment)'
            ' oltre ad avere accodato un CE se si tratta del primo PU
            If (Not ln.StartsWith("PD")) And isPD Then
                PathSegCol.Segments = FigureCollections
                PathFigColl.Add(PathSegCol)
                isPD = False
            End If

            If ln.StartsWith("PU") Then
                i = InStr(ln, " ")
                ' Column 3 up to the space is X. The Y length leaves out the last character, so
                ' "PU100 200;" gives X = 100 and Y = 200. Val stops at the first character that is
                ' not part of a number. A bare PU with no space keeps the last coordinates.
                If i > 0 Then
                    X = Val(Mid$(ln, 3, i - 2))
                    Y = Val(Mid$(ln, i + 1, ln.Length - i - 1))
                End If
                ' With RatioPLTUI = 0, a raw value of 400 becomes 400 * 25.4 / 1000 = 10.16.
                LastX = X * 25.4 / (1000 + VSettings.RatioPLTUI)
                LastY = Y * 25.4 / (1000 + VSettings.RatioPLTUI)
                ' FirstX and FirstY hold the current pen position, which each PD compares against.
                FirstX = LastX
                FirstY = LastY

                'prepariamoci ad una nuova PathFig. con il punto iniziale
                'Accodiamolo come primo punto
                PathSegCol = New PathFigure
                PathSegCol.IsClosed = False
                FigureCollections = New PathSegmentCollection
                FigureCollections.Clear()
                'Accodiamo un CE (movetonext nella spline)
                PathSegCol.StartPoint = New Point(FirstX, FirstY)
                DimX = LastX
                DimY = LastY
            End If
            If ln.StartsWith("PD") Then
                i = InStr(ln, " ")
                ' Parsed like PU: for "PD400 800;" i = 6, Mid from column 3 for 4 characters gives
                ' "400 " and from column 7 for 3 gives "800", which scale to 10.16 and 20.32 when
                ' RatioPLTUI is 0.
                X = Val(Mid$(ln, 3, i - 2))
                Y = Val(Mid$(ln, i + 1, ln.Length - i - 1))
                LastX = X * 25.4 / (1000 + VSettings.RatioPLTUI)
                LastY = Y * 25.4 / (1000 + VSettings.RatioPLTUI)

                ' A PD to the current point adds no segment and does not start a run, so
                ' zero-length moves are dropped. A PD before any PU draws from (0,0) in the first,
                ' empty figure.
                If LastX <> FirstX Or LastY <> FirstY Then
                    isPD = True
                    Dim newLineSeg As New LineSegment
                    newLineSeg.Point = New Point(LastX, LastY)
                    ' DimX and DimY keep the smallest coordinates reached since the last PU.
                    DimX = Min(DimX, LastX)
                    DimY = Min(DimY, LastY)
                    FigureCollections.Add(newLineSeg)
                    FirstX = LastX
                    FirstY = LastY

                End If

            End If
        End While

            ' Stores the last run, since no later line closed it.
            If isPD Then
                PathSegCol.Segments = FigureCollections
                PathFigColl.Add(PathSegCol)
            End If
        Catch ex As Exception
            ' A read error drops the preview and shows the message; the Finally still closes the
            ' file.
            Cursor = Cursors.Arrow
            MsgBox(ex.Message)
            Exit Sub
        Finally
            FileClose(fileNo)
        End Try
        Dim pip As New Point
        pip = PathSegCol.StartPoint
        Dim mch As String = pip.X.ToString & " - " & pip.Y.ToString & vbCrLf

        PGCA = New PathGeometry
        PGCA.Figures = PathFigColl
        Dim ScaleF As Double
        ' ScaleF is the larger side of the bounds plus 30%; bounds of 200 by 100 give 260, and the
        ' same value is passed for both axes.
        If PGCA.Bounds.Width >= PGCA.Bounds.Height Then
            ScaleF = PGCA.Bounds.Width + (PGCA.Bounds.Width * 30) / 100
        Else
            ScaleF = PGCA.Bounds.Height + (PGCA.Bounds.Height * 30) / 100
        End If
        PGCA = PathGeometryToVideoCoord(PGCA, canvasPrev, ScaleF, ScaleF)
        ' Centring: a canvas 300 wide and a converted geometry 200 wide give nx = 50.
        Dim nx As Double = (canvasPrev.Width - PGCA.Bounds.Width) / 2
        Dim ny As Double = (canvasPrev.Height - PGCA.Bounds.Height) / 2
        PGCA = TrasformGeo.MoveToXY(PGCA, nx, ny)

        Dim myDrawing As New GeometryDrawing
        myDrawing.Geometry = PGCA
        ' White outline with a transparent fill, wrapped in a DrawingImage so it can sit in the
        ' canvas as an Image with a bevel effect.
        myDrawing.Pen = New Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White), PEN_SIZE)
        myDrawing.Brush = New SolidColorBrush(Colors.Transparent)
        Dim dg As DrawingGroup = New DrawingGroup
        Dim drgAprev As DrawingImage = New DrawingImage
        dg.Children.Add(myDrawing)
        drgAprev.Drawing = dg
        Dim vAprev As Image = New Image
        vAprev.Source = drgAprev
        vAprev.BitmapEffect = Bevel(1.2, 250, 0.12, 0.5)
        canvasPrev.Children.Add(vAprev)
        ' The new image is the last child and is placed at the same centring offsets.
        Canvas.SetLeft(canvasPrev.Children(canvasPrev.Children.Count - 1), nx)
        Canvas.SetTop(canvasPrev.Children(canvasPrev.Children.Count - 1), ny)


        Cursor = Cursors.Arrow
    End Sub

    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click
        ' The files list wins over the favourites. With nothing selected a localised message is
        ' shown and the window stays open.
        If lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        ElseIf lbxPreferites.SelectedItem IsNot Nothing Then
            FileToLoad = lbxPreferites.SelectedItem
        Else
            MsgBox(MLingua(81, "No Selected Item"))
            Exit Sub
        End If
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        FileToLoad = ""
        Me.Close()
    End Sub

    Private Sub mnuContextMenu1item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
        Handles mnuContextMenu1item1.Click
        ' Adds the current folder plus the selected file without checking for duplicates; with no
        ' file selected only the folder and a trailing backslash are added.
        lbxPreferites.Items.Add(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)
    End Sub

    Private Sub mnuContextMenu1item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
        Handles mnuContextMenu1item2.Click
        lbxPreferites.Items.Remove(lbxPreferites.SelectedItem)
    End Sub

    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' IsChecked is a nullable Boolean and is converted to Boolean here.
        United = cbxUnite.IsChecked
        If Debugger.IsAttached Then
            PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent( _
                                            My.Application.Info.DirectoryPath).FullName).FullName).FullName
            PathSettings = PathSettings + "\VirtualApplicationPath"
        Else
            ' Percorso di base
            PathSettings = My.Application.Info.DirectoryPath
        End If

        ' The favourites are rewritten in full on every close, in a table named preferitesPlt with
        ' one "path" column, which Window_Loaded reads back row by row.
        Dim dplt As New DataTable
        dplt.TableName = "preferitesPlt"
        dplt.Columns.Add("path")
        Dim i As Integer = 0
        ' i is the index of the row just added, so each path goes into its own row.
        For Each pp As String In lbxPreferites.Items
            dplt.Rows.Add()
            dplt.Rows(i).Item("path") = pp
            i += 1
        Next
        Try
            ' A write error is shown, but the window still closes.
            dplt.WriteXml(PathSettings & "\preferitesPlt.xml")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub lbxFiles_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) _
        Handles lbxFiles.KeyDown
        If e.Key = Key.Enter AndAlso lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            Me.Close()
        End If
    End Sub

    Private Sub lbxPreferites_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) _
        Handles lbxPreferites.KeyDown
        If e.Key = Key.Enter Then
            ' With nothing selected, FileToLoad becomes Nothing.
            FileToLoad = lbxPreferites.SelectedItem
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Opens the tree along txtFilesPath: finds the drive node that matches the first part, expands
    ''' it and follows the rest of the path in Ricorsiva.
    ''' </summary>
    Private Sub ExpandTree()
        ParsePath = txtFilesPath.Text.Split("\")

        For Each node As TreeViewItem In TreeView1.Items
            ' Drive headers look like "C:\", so the first part "C:" is given a backslash before
            ' the comparison, which ignores case.
            If node.Header.ToString.ToUpper = ParsePath(0).ToUpper & "\" Then

                i += 1
                ' Setting IsExpanded raises Expanded, so folder_Expanded fills the children before
                ' Ricorsiva walks them.
                node.IsExpanded = True
                Ricorsiva(node)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Depth-first walk. Each child whose header matches the next path part, ignoring case, is
    ''' expanded and walked in turn. The node that matches the last part is selected, which raises
    ''' TreeView1_SelectedItemChanged and lists that folder's files.
    ''' </summary>
    Private Sub Ricorsiva(ByVal nodo As TreeViewItem)

        For Each node As TreeViewItem In nodo.Items
            ' Once all parts are used, no further node matches.
            If i < ParsePath.Count Then
                If node.Header.ToString.ToUpper = ParsePath(i).ToUpper Then

                    i += 1
                    node.IsExpanded = True
                    If i = ParsePath.Count Then
                        node.IsSelected = True
                    End If

                    Ricorsiva(node)
                End If
            End If

        Next

    End Sub

    Private Sub Window_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        'VADO SULL'ULTIMO E TORNO SUL PRIMO PER PRENDERE IL PRIMO
        Try

            ' Late-bound call; when nothing is selected it throws, and the Catch ignores it.
            TreeView1.SelectedItem.bringintoview()
            Dim listScroll As ScrollViewer = GetScrollViewer(TreeView1)
            listScroll.PageDown()
            listScroll.LineUp()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns o itself if it is a ScrollViewer, or else the first one found in a depth-first
    ''' search of its visual children, or Nothing if there is none.
    ''' </summary>
    Public Shared Function GetScrollViewer(ByVal o As DependencyObject) As DependencyObject

        If TypeOf (o) Is Controls.ScrollViewer Then Return o

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(o) - 1

            Dim child As DependencyObject = GetScrollViewer(VisualTreeHelper.GetChild(o, i))
            If child IsNot Nothing Then
                Return child
            End If
        Next
        Return Nothing

    End Function

    Private Sub canvasPrev_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canvasPrev.MouseLeftButtonDown
        ' Second click of a double click on the preview; the choice order is the same as
        ' cmdOpen_Click.
        If e.ClickCount >= 2 Then
            If e.LeftButton = MouseButtonState.Pressed Then
                If lbxFiles.SelectedItem IsNot Nothing Then
                    FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                ElseIf lbxPreferites.SelectedItem IsNot Nothing Then
                    FileToLoad = lbxPreferites.SelectedItem
                Else
                    MsgBox(MLingua(81, "No Selected Item"))
                    Exit Sub
                End If
                Me.Close()
            End If
        End If
    End Sub

    Private Sub frmOpenPlt_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then
            ' F1 opens help topic 8.
            OpenHelp(8)
        End If
    End Sub

    ''' <summary>
    ''' Turns one node of the XAML drawing tree into figures made only of line segments, scaled by
    ''' CF, and appends them to NPGCA. Drawing groups are walked recursively.
    ''' </summary>
    Private Function DisegnaCliPartSVG(ByVal ODGChild As Object, _
                                       ByVal mode As Integer, ByVal CF As Double) As Boolean
        Dim PathGeom As PathGeometry = New PathGeometry

        If TypeOf (ODGChild) Is GeometryDrawing Then
            Dim myGeometry As Geometry
            ' The geometry is chosen by its runtime type name; any other geometry type matches no
            ' case and adds nothing.
            Select Case ODGChild.Geometry.GetType.Name
                Case "RectangleGeometry"
                    Dim myRectGeomet As RectangleGeometry = DirectCast(ODGChild.Geometry, RectangleGeometry)
                    Dim myHoleRect As New PathFigure
                    ' Corners are rounded only when both radii are non-zero; otherwise the
                    ' rectangle is four straight sides closed back to the bottom-left.
                    If myRectGeomet.RadiusX <> 0 And myRectGeomet.RadiusY <> 0 Then
                        Dim x As Double = myRectGeomet.Rect.Left * CF
                        Dim y As Double = myRectGeomet.Rect.Bottom * CF
                        Dim rightX As Double = myRectGeomet.Rect.Right * CF
                        Dim TopY As Double = myRectGeomet.Rect.Top * CF
                        Dim rx As Double = myRectGeomet.RadiusX * CF
                        Dim ry As Double = myRectGeomet.RadiusY * CF
                        ' Each corner arc is 99 segments over 90 degrees, a step of 90/99 ≈ 0.909
                        ' degrees, around a corner centre set in by rx and ry. The arcs run
                        ' bottom-right 90→0, top-right 360→270, top-left 270→180 and bottom-left
                        ' 180→90. The straight sides come from the jump between one arc and the
                        ' next.
                        myHoleRect.StartPoint = New Point(x + rx, y)
                        Dim punto As Point = New Point(rightX - rx, y - ry)
                        Dim fromAngle = 90.0
                        Dim toAngle = 0.0
                        Dim [step] As Double = Math.Abs(fromAngle - toAngle) / 99
                        For iii = 1 To 99
                            myHoleRect.Segments.Add(New LineSegment( _
                                Point.Add(EllipsPointAt(rx * 2, ry * 2, fromAngle - [step] * (iii)), punto), True))
                        Next
                        punto = New Point(rightX - rx, TopY + ry)
                        Dim fromAngle1 = 360.0
                        Dim toAngle1 = 270.0
                        Dim step1 As Double = Math.Abs(fromAngle1 - toAngle1) / 99
                        For iii = 1 To 99
                            myHoleRect.Segments.Add(New LineSegment( _
                                Point.Add(EllipsPointAt(rx * 2, ry * 2, fromAngle1 - step1 * iii), punto), True))
                        Next
                        punto = New Point(x + rx, TopY + ry)
                        Dim fromAngle2 = 270.0
                        Dim toAngle2 = 180.0
                        Dim step2 As Double = Math.Abs(fromAngle2 - toAngle2) / 99
                        For iii = 1 To 99
                            myHoleRect.Segments.Add(New LineSegment( _
                                Point.Add(EllipsPointAt(rx * 2, ry * 2, fromAngle2 - step2 * iii), punto), True))
                        Next
                        punto = New Point(x + rx, y - ry)
                        Dim fromAngle3 = 180.0
                        Dim toAngle3 = 90.0
                        Dim step3 As Double = Math.Abs(fromAngle3 - toAngle3) / 99
                        For iii = 1 To 99
                            myHoleRect.Segments.Add(New LineSegment( _
                                Point.Add(EllipsPointAt(rx * 2, ry * 2, fromAngle3 - step3 * iii), punto), True))
                        Next
                    Else
                        myHoleRect.StartPoint = New Point(myRectGeomet.Rect.BottomLeft.X * CF, myRectGeomet.Rect.BottomLeft.Y * CF)
                        myHoleRect.Segments.Add(New LineSegment(New Point(myRectGeomet.Rect.TopLeft.X * CF, myRectGeomet.Rect.TopLeft.Y * CF), True))
                        myHoleRect.Segments.Add(New LineSegment(New Point(myRectGeomet.Rect.TopRight.X * CF, myRectGeomet.Rect.TopRight.Y * CF), True))
                        myHoleRect.Segments.Add(New LineSegment(New Point(myRectGeomet.Rect.BottomRight.X * CF, myRectGeomet.Rect.BottomRight.Y * CF), True))
                        myHoleRect.Segments.Add(New LineSegment(New Point(myRectGeomet.Rect.BottomLeft.X * CF, myRectGeomet.Rect.BottomLeft.Y * CF), True))
                    End If
                    PathGeom.Figures.Add(myHoleRect)
                    ' The transform is compared by reference with Transform.Identity. The linear
                    ' part is copied as it is, but the offsets are multiplied by CF because the
                    ' points were already scaled; an offset of 10 with CF 0.5 becomes 5.
                    If myRectGeomet.Transform IsNot Transform.Identity Then
                        Dim rotMatireRct As New MatrixTransform
                        rotMatireRct.Matrix = New Matrix(DirectCast(myRectGeomet.Transform, MatrixTransform).Matrix.M11, _
                                                        DirectCast(myRectGeomet.Transform, MatrixTransform).Matrix.M12, _
                                                        DirectCast(myRectGeomet.Transform, MatrixTransform).Matrix.M21, _
                                                        DirectCast(myRectGeomet.Transform, MatrixTransform).Matrix.M22, _
                                                        DirectCast(myRectGeomet.Transform, MatrixTransform).Matrix.OffsetX * CF, _
                                                        DirectCast(myRectGeomet.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        PathGeom = RotateGeometryMatrix(PathGeom, rotMatireRct)

                    End If

                Case "EllipseGeometry"
                    Dim myElipGeom As EllipseGeometry
                    myElipGeom = DirectCast(ODGChild.Geometry, EllipseGeometry)
                    ' Builds the ellipse with GetEllipse from the diameters and a position, all
                    ' multiplied by CF.
                    PathGeom = GetEllipse(myElipGeom.RadiusX * 2 * CF, myElipGeom.RadiusY * 2 * CF, (myElipGeom.Center.X - myElipGeom.RadiusX / 2) * CF, (myElipGeom.Center.Y - myElipGeom.RadiusY / 2) * CF)
                    If myElipGeom.Transform IsNot Transform.Identity Then
                        Dim rotMatireSld As New MatrixTransform
                        rotMatireSld.Matrix = New Matrix(DirectCast(myElipGeom.Transform, MatrixTransform).Matrix.M11, _
                                                         DirectCast(myElipGeom.Transform, MatrixTransform).Matrix.M12, _
                                                         DirectCast(myElipGeom.Transform, MatrixTransform).Matrix.M21, _
                                                         DirectCast(myElipGeom.Transform, MatrixTransform).Matrix.M22, _
                                                         DirectCast(myElipGeom.Transform, MatrixTransform).Matrix.OffsetX * CF, _
                                                         DirectCast(myElipGeom.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        PathGeom = RotateGeometryMatrix(PathGeom, rotMatireSld)

                    End If
                Case "PathGeometry"

                    PathGeom = DirectCast(ODGChild.Geometry, PathGeometry).GetFlattenedPathGeometry.Clone
                    ' The path is rebuilt as line segments by ToLineSegmentSVG with CF and passed
                    ' through ScalaPuntiIllustrator, and the source fill rule is kept.
                    PathGeom = ToLineSegmentSVG(DirectCast(ODGChild.Geometry, PathGeometry).Clone, CF)
                    ScalaPuntiIllustrator(PathGeom, CF)
                    PathGeom.FillRule = DirectCast(ODGChild.Geometry, PathGeometry).FillRule

                    ' A source figure whose text form ends in "z" is closed, so a line back to its
                    ' start point makes the closing edge explicit. This relies on figure z0 of the
                    ' source matching figure z0 of the converted geometry.
                    For z0 = 0 To DirectCast(ODGChild.Geometry, PathGeometry).Figures.Count - 1
                        If DirectCast(ODGChild.Geometry, PathGeometry).Figures(z0).ToString.EndsWith("z") Then
                            PathGeom.Figures(z0).Segments.Add(New LineSegment(PathGeom.Figures(z0).StartPoint, True))
                        End If
                    Next
                    If ODGChild.Geometry.Transform IsNot Transform.Identity Then

                        Dim rotMatire As New MatrixTransform
                        rotMatire.Matrix = New Matrix(DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M11, _
                                                      DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M12, _
                                                      DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M21, _
                                                      DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.M22, _
                                                      DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.OffsetX * CF, _
                                                      DirectCast(ODGChild.Geometry.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        PathGeom = RotateGeometryMatrix(PathGeom, rotMatire)

                    End If
                Case "LineGeometry"
                    Dim myLineGeomet As LineGeometry = DirectCast(ODGChild.Geometry, LineGeometry)
                    Dim myHoleLine As New PathFigure
                    myHoleLine.StartPoint = New Point(myLineGeomet.StartPoint.X * CF, myLineGeomet.StartPoint.Y * CF)
                    myHoleLine.Segments.Add(New LineSegment(New Point(myLineGeomet.EndPoint.X * CF, myLineGeomet.EndPoint.Y * CF), True))

                    PathGeom.Figures.Add(myHoleLine)
                    If myLineGeomet.Transform IsNot Transform.Identity Then

                        Dim rotMatire As New MatrixTransform

                        rotMatire.Matrix = New Matrix(DirectCast(myLineGeomet.Transform, MatrixTransform).Matrix.M11, _
                                                      DirectCast(myLineGeomet.Transform, MatrixTransform).Matrix.M12, _
                                                      DirectCast(myLineGeomet.Transform, MatrixTransform).Matrix.M21, _
                                                      DirectCast(myLineGeomet.Transform, MatrixTransform).Matrix.M22, _
                                                      DirectCast(myLineGeomet.Transform, MatrixTransform).Matrix.OffsetX * CF, _
                                                      DirectCast(myLineGeomet.Transform, MatrixTransform).Matrix.OffsetY * CF)
                        PathGeom = RotateGeometryMatrix(PathGeom, rotMatire)

                    End If
            End Select
            ' Each shape passes through invertiY before its figures are added to NPGCA. Cloning
            ' keeps NPGCA from sharing figure objects with PathGeom.
            invertiY(PathGeom)

            For Each ODGeO As PathFigure In PathGeom.Figures
                NPGCA.Figures.Add(ODGeO.Clone)
            Next


        ElseIf TypeOf (ODGChild) Is Drawing AndAlso Not TypeOf (ODGChild) Is DrawingGroup Then
            ' Image, glyph and video drawings carry no cut geometry and are skipped.
        Else
            ' Any other node is handled as a group through its late-bound children.
            For Each ODGChild1 In ODGChild.children
                ' A False from any child stops its remaining siblings and is passed up the
                ' recursion.
                If Not DisegnaCliPartSVG(ODGChild1, mode, CF) Then
                    'Fine
                    Return False
                End If
            Next
        End If

        Return True
    End Function


    ''' <summary>
    ''' Builds the SVG preview: optional conversion of DXF or CF2 input, SVG to XAML, a scale factor
    ''' from the file's units, the drawing walk, and the same fit and draw as carica.
    ''' </summary>
    Private Sub OpenCliPartSVG(ByVal FileToOpen As String)
        Cursor = Cursors.Wait

        DoEvents(Me.Dispatcher)


        ' TextAsGeometry turns text into outlines, so it reaches DisegnaCliPartSVG as geometry
        ' like any other shape.
        Dim wds As New SharpVectors.Renderers.Wpf.WpfDrawingSettings
        wds.IncludeRuntime = False
        wds.TextAsGeometry = True
        wds.OptimizePath = False
        Dim temp As String = FileToOpen
        If temp.ToUpper.EndsWith("DXF") Or temp.ToUpper.EndsWith("CF2") Then
            ' The old marker and output are deleted first, so the wait below cannot be met by a
            ' previous run. The loop pumps the dispatcher until semaforo.done appears, and then
            ' Import.SVG is used as the source.
            System.IO.File.Delete(My.Application.Info.DirectoryPath + "\semaforo.done")
            System.IO.File.Delete(My.Application.Info.DirectoryPath + "\Import.SVG")
            If temp.ToUpper.EndsWith("DXF") Then
                Dxf2Svg(temp, My.Application.Info.DirectoryPath)
            Else
                Cf22Svg(temp, My.Application.Info.DirectoryPath)
            End If

            Dim tmr1 As Long = Timer

            Do While Not System.IO.File.Exists(My.Application.Info.DirectoryPath + "\semaforo.done") And tmr1 - Timer < 15
                DoEvents(Me.Dispatcher)
            Loop
            temp = My.Application.Info.DirectoryPath + "\Import.SVG"

        End If
        Dim s As New SharpVectors.Converters.FileSvgConverter(wds)
        Try
            ' If conversion throws, SanitizeSvg runs on the source and FixedSVG.svg in the
            ' application folder is converted instead; a second failure is not caught here.
            s.Convert(temp, PathSettings & "\app.xaml")
        Catch ex As Exception
            VStudioClass.SanitizeSVGClass.SanitizeSvg(temp)
            s.Convert(My.Application.Info.DirectoryPath & "\FixedSVG.svg", PathSettings & "\app.xaml")
        End Try

        Dim appSvg As String = System.IO.File.ReadAllText(PathSettings & "\app.xaml")

        Dim StringReader As New StringReader(appSvg)
        ' The XAML is loaded back into objects, and the walk below reaches Children(0).children by
        ' late binding, so the root must have that shape.
        Dim appoCoun As Object = XamlReader.Load(XmlTextReader.Create(StringReader))

        Dim CoefAdobeTag As Integer = 100

        Dim Coeff As Double = 1
        Dim StringaSorg As String = File.ReadAllText(temp)
        ' "adobe" anywhere in the text, in any case, selects the fixed-factor branch; otherwise
        ' the factor comes from the height attribute and the viewBox.
        If Not StringaSorg.ToLower.Contains("adobe") Then
            CoefAdobeTag = 0
            ' For height="210mm" the text starts after the opening quote, is cut just after the
            ' closing quote to 210mm", and losing the last three characters leaves "210". The unit
            ' is assumed to be two letters.
            Dim ss1 As String = StringaSorg.Substring(InStr(StringaSorg, "height=") + 7)
            ss1 = ss1.Substring(0, InStr(ss1, """"))
            ss1 = ss1.Substring(0, ss1.Length - 3)
            Dim Height As Double = Val(ss1.Replace("""", ""))
            ' For viewBox="0 0 1122.5 793.7" the text up to the closing quote is "0 0 1122.5
            ' 793.7", and the part after the last space, 793.7, becomes Width.
            Dim sv As String = StringaSorg.Substring(InStr(StringaSorg, "viewBox=") + 8)
            sv = sv.Substring(0, InStr(sv, """") - 1)
            sv = sv.Substring(InStrRev(sv, " "))
            Dim Width As Double = Val(sv.Replace("""", ""))

            ' With those values Coeff = 793.7 / 210 ≈ 3.78.
            Coeff = Width / Height

        Else
            CoefAdobeTag = 1
        End If
        Dim DimXmm As Double = 1

        ' The three unit checks are separate Ifs, so a later match overrides an earlier one. A
        ' file with none of the quoted suffixes keeps DimXmm = 1. In the example, with UM "MM",
        ' DimXmm = 1 / 3.78 ≈ 0.2646.
        If CoefAdobeTag = 0 Then
            Dim contenuto As String = File.ReadAllText(temp)
            If contenuto.Contains("mm""") Then
                If VSettings.UM.ToUpper = "MM" Then
                    DimXmm = 1 / Coeff
                End If
                If VSettings.UM.ToUpper = "INCH" Then
                    ' 0.03937007874015748 equals 1 / 25.4.
                    DimXmm = 0.03937007874015748 / Coeff
                End If
                If VSettings.UM.ToUpper = "CM" Then
                    DimXmm = 1 / 10 / Coeff
                End If
            End If
            If contenuto.Contains("in""") Then
                If VSettings.UM.ToUpper = "MM" Then
                    DimXmm = 1 * 25.4 / Coeff
                End If
                If VSettings.UM.ToUpper = "INCH" Then
                    DimXmm = 1 / Coeff
                End If
                If VSettings.UM.ToUpper = "CM" Then
                    DimXmm = 1 * 2.54 / Coeff
                End If
            End If
            If contenuto.Contains("cm""") Then
                If VSettings.UM.ToUpper = "MM" Then
                    DimXmm = 1 * 10 / Coeff
                End If
                If VSettings.UM.ToUpper = "INCH" Then
                    DimXmm = 1 / 2.54 / Coeff
                End If
                If VSettings.UM.ToUpper = "CM" Then
                    DimXmm = 1 / Coeff
                End If
            End If

        Else
            ' 0.35277777777777775 equals 25.4 / 72, divided here by VSettings.ConvertFactor.
            DimXmm = 0.35277777777777775 / VSettings.ConvertFactor
        End If

        DoEvents(Me.Dispatcher)

        ' A fresh accumulator for each file, so figures from the previous preview are not kept.
        NPGCA = New PathGeometry
        For Each obj As Object In appoCoun.Children(0).children
            ' Pumping between top-level children keeps the window responsive on large files.
            DoEvents(Me.Dispatcher)
            If Not DisegnaCliPartSVG(obj, CoefAdobeTag, DimXmm) Then
                Exit For
            End If
        Next

        ' Same fit as carica: the larger side plus 30% for both axes, then centring on the canvas.
        Dim ScaleF As Double
        If NPGCA.Bounds.Width >= NPGCA.Bounds.Height Then
            ScaleF = NPGCA.Bounds.Width + (NPGCA.Bounds.Width * 30) / 100
        Else
            ScaleF = NPGCA.Bounds.Height + (NPGCA.Bounds.Height * 30) / 100
        End If
        NPGCA = PathGeometryToVideoCoord(NPGCA, canvasPrev, ScaleF, ScaleF)
        Dim nx As Double = (canvasPrev.Width - NPGCA.Bounds.Width) / 2
        Dim ny As Double = (canvasPrev.Height - NPGCA.Bounds.Height) / 2
        NPGCA = TrasformGeo.MoveToXY(NPGCA, nx, ny)

        Dim myDrawing As New GeometryDrawing
        myDrawing.Geometry = NPGCA
        myDrawing.Pen = New Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White), PEN_SIZE)
        myDrawing.Brush = New SolidColorBrush(Colors.Transparent)
        Dim dg As DrawingGroup = New DrawingGroup
        Dim drgAprev As DrawingImage = New DrawingImage
        dg.Children.Add(myDrawing)
        drgAprev.Drawing = dg
        Dim vAprev As Image = New Image
        vAprev.Source = drgAprev
        vAprev.BitmapEffect = Bevel(1.2, 250, 0.12, 0.5)
        canvasPrev.Children.Add(vAprev)
        Canvas.SetLeft(canvasPrev.Children(canvasPrev.Children.Count - 1), nx)
        Canvas.SetTop(canvasPrev.Children(canvasPrev.Children.Count - 1), ny)


        Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Invokes an empty handler at Background priority and waits for it. Invoke returns only after
    ''' the dispatcher has run the queued work of higher priority, such as rendering and input.
    ''' Cursor changes therefore appear during long work, and input handlers can run inside this
    ''' call.
    ''' </summary>
    Public Sub DoEvents(ByVal dispatch As Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), _
                             DispatcherPriority.Background)
    End Sub

    Private Sub DoEventsHandler()

    End Sub

    Private Sub txtFind_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) _
        Handles txtFind.KeyDown
        If e.Key = Key.Enter Then
            ' Enter in the search box acts like the Open button, called with Nothing as its event
            ' arguments.
            cmdOpen_Click(Me, Nothing)
        End If
    End Sub

    Private Sub txtFind_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) _
        Handles txtFind.PreviewKeyDown
        ' Up and Down in the search box move focus to lbxFiles and replay the key there as a
        ' KeyDown event, so the file selection moves. The key is not marked handled.
        If e.Key = Key.Down Or e.Key = Key.Up Then
            lbxFiles.Focus()
            Dim KeyB As System.Windows.Input.Key = e.Key
            lbxFiles.RaiseEvent(New KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(lbxFiles), 0, KeyB) With {.RoutedEvent = Keyboard.KeyDownEvent})
        End If
    End Sub

    Private Sub txtFind_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) _
        Handles txtFind.TextChanged
        ' The filter works on the list's view with a case-insensitive substring match on the file
        ' name; empty text matches every file. Setting SelectedIndex to 0 then selects and
        ' previews the first visible match.
        lbxFiles.Items.Filter = New Predicate(Of Object)(Function(obj As Object)
                                                             If CType(obj, String).ToUpper.Contains(txtFind.Text.ToUpper) Then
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
End Class
