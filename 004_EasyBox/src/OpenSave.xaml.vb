Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Shapes
Imports System.IO
Imports System.Windows.Threading
Imports VStudioClass
Imports VStudioClass.GCodeGenClass
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports _0_WPFLibrary
Imports System.Data
Imports System.Windows.Controls.TreeView

Public Class OpenSave


    ''' <summary>
    ''' Shared placeholder child added to every unexpanded folder node so the tree shows an expander
    ''' arrow. folder_Expanded uses it as the sign that the node's real subfolders have not been
    ''' loaded yet.
    ''' </summary>
    Dim dummynode As Object = New Object

#Region "Initialize"
    ''' <summary>
    ''' Holds the folder last built from the tree selection. It is kept alongside SelectedPath and
    ''' txtFilesPath.
    ''' </summary>
    Private ActualPath As String

    ''' <summary>
    ''' Path of the file the user chose, readable after the window closes. Every open action sets it
    ''' to the folder text plus the file name, or to a favourites entry. Cancel sets it to an empty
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
#End Region
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        Try

            GeneraFileLingua(Me, Me.Title)
            ImpostaLingua(Me, Me.Title)

            ' Builds one root node per logical drive. Each root's Header and Tag are the drive
            ' string with its trailing backslash (for example "C:\"). ExpandTree relies on that
            ' backslash when it matches the first path segment.
            Dim drives As String() = Directory.GetLogicalDrives
            For Each drive As String In drives


                Dim item As TreeViewItem = New TreeViewItem()
                item.Header = drive
                item.Tag = drive
                item.FontWeight = FontWeights.Normal
                item.Items.Add(dummynode)

                AddHandler item.Expanded, AddressOf folder_Expanded
                TreeView1.Items.Add(item)

            Next


            ' Starts in the configured default folder. ExpandTree then opens the tree down to it,
            ' and the file list below is filled from the same text.
            txtFilesPath.Text = VariabiliGlobali.VSettings.DefaultPasspartoutPath
            ' Failures while expanding toward the default folder are swallowed, so an unreachable
            ' default folder still lets the window open with just the drive roots.
            Try
                ExpandTree()

            Catch ex As Exception

            End Try

            Try
                Dim dir As New DirectoryInfo(txtFilesPath.Text)
                Dim files As FileInfo() = dir.GetFiles()
                lbxFiles.Items.Clear()
                For Each FileI In files
                    ' The extension is compared upper-cased, so ".vds", ".Vds" and ".VDS" files
                    ' are all listed; every other file is ignored.
                    If FileI.Extension.ToUpper() = ".VDS" Then
                        lbxFiles.Items.Add(FileI.Name)
                    End If
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            ' Under a debugger the settings folder is three levels above the executable's folder
            ' plus "VirtualApplicationPath"; otherwise it is the executable's folder.
            ' Window_Closing computes the same path so favourites are read and written in one
            ' place.
            If Debugger.IsAttached Then
                VariabiliGlobali.PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
                VariabiliGlobali.PathSettings += "\VirtualApplicationPath"
            Else
                VariabiliGlobali.PathSettings = My.Application.Info.DirectoryPath
            End If

            Try

                Dim iDS_In As New DataSet
                ' Favourites come from the file that Window_Closing writes: one table with a
                ' "path" column, one row per entry. A missing or unreadable file is ignored and
                ' the favourites list simply stays empty.
                iDS_In.ReadXmlSchema(VariabiliGlobali.PathSettings & "\preferites.xml")
                iDS_In.ReadXml(VariabiliGlobali.PathSettings & "\preferites.xml")
                For Each itemRow As DataRow In iDS_In.Tables(0).Rows

                    lbxPreferites.Items.Add(itemRow.Item("path"))

                Next


            Catch ex As Exception

            End Try

            ' Changing the width by one raises SizeChanged. Window_SizeChanged then scrolls the
            ' node selected by ExpandTree into view once layout exists.
            Me.Width += 1


        Catch ex As Exception ' ControlloErrore
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub TreeView1_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles TreeView1.SelectedItemChanged

        Dim selection As TreeViewItem
        ' Rebuilds the full folder path by walking from the selected node up through its parents,
        ' prepending each header with a trailing backslash, until the parent is the TreeView
        ' itself.
        selection = CType(DirectCast(sender, TreeView).SelectedItem, TreeViewItem)
        If selection IsNot Nothing Then
            SelectedPath = ""

            Dim iTmp As String = ""
            Dim iUt As String = ""
            Do

                iTmp = selection.Header.ToString

                ' A header that already contains a backslash, such as a drive root "C:\" or a full
                ' folder path added by cmdLan, resets the separator so no extra backslash is
                ' inserted after it.
                If iTmp.Contains("\") Then
                    iUt = ""
                End If

                If iTmp.EndsWith("\") = False Then
                    iTmp &= "\"
                End If

                SelectedPath = iTmp & iUt & SelectedPath

                If selection.Parent.GetType.Equals(GetType(TreeView)) Then
                    Exit Do
                End If
                selection = CType(selection.Parent, TreeViewItem)
                ' After the first step every level prepends a separator before the part already
                ' collected.
                iUt = "\"
            Loop

            ActualPath = SelectedPath
            txtFilesPath.Text = SelectedPath

            ' The file list is refreshed from the rebuilt path; mnuEdit also calls this handler to
            ' refresh after a rename. Access errors are shown to the user, and the list keeps
            ' whatever was cleared or added before the error.
            Dim dir As New DirectoryInfo(SelectedPath)


            Try
                Dim files As FileInfo() = dir.GetFiles()
                lbxFiles.Items.Clear()
                For Each FileI In files
                    If FileI.Extension.ToUpper() = ".VDS" Then
                        lbxFiles.Items.Add(FileI.Name)
                    End If
                Next
            Catch ex As Exception
                MsgBox(ex.Message)


            End Try

        End If



    End Sub

    ''' <summary>
    ''' Loads a node's subfolders lazily, only the first time it is expanded. The check for exactly
    ''' one child that is the placeholder makes later expansions reuse the nodes already built.
    ''' </summary>
    Private Sub folder_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim item As TreeViewItem = CType(sender, TreeViewItem)

        If item.Items.Count() = 1 AndAlso item.Items(0) Is dummynode Then
            item.Items.Clear()

            Try

                ' The Tag holds the full path, while the Header shows only the last segment after
                ' the final backslash. Each child gets its own placeholder and handler, so the
                ' tree can be opened one level at a time.
                For Each subDirectory As String In IO.Directory.GetDirectories(item.Tag.ToString())

                    Dim subitem As TreeViewItem = New TreeViewItem()


                    subitem.Header = subDirectory.Substring(subDirectory.LastIndexOf("\") + 1)
                    subitem.Tag = subDirectory
                    subitem.FontWeight = FontWeights.Normal
                    subitem.Items.Add(dummynode)
                    AddHandler subitem.Expanded, AddressOf folder_Expanded
                    item.Items.Add(subitem)

                Next
            Catch ex As Exception

            End Try

        End If
    End Sub
    Public Property SelectedPath() As String
        Get
            Return _SelectedPath
        End Get
        Set(ByVal value As String)
            _SelectedPath = value
        End Set
    End Property
    Private _SelectedPath As String

#Region "Selection Functions"
    Private Sub lbxFiles_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lbxFiles.SelectionChanged
        ' The preview is cleared before loading, so a non-existent path (carica checks
        ' File.Exists) leaves an empty canvas.
        canvasPrev.Children.Clear()
        carica(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)
    End Sub

    Private Sub lbxFiles_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick
        ' Hit-tests the click point and walks up the visual tree toward the list box. Only a
        ' double-click that lands inside a ListBoxItem opens the file; clicks on empty space or
        ' the scrollbar do nothing.
        Dim ps As Windows.IInputElement = lbxFiles.InputHitTest(e.GetPosition(lbxFiles))
        Dim variabile As UIElement = ps
        While variabile IsNot lbxFiles
            If TypeOf variabile Is ListBoxItem Then
                FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                Me.Close()
            End If
            variabile = VisualTreeHelper.GetParent(variabile)
        End While

    End Sub

    Private Sub lbxPreferites_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lbxPreferites.SelectionChanged

        canvasPrev.Children.Clear()

        ' Favourites hold full paths, so the entry is passed to carica unchanged, unlike lbxFiles,
        ' which holds only names relative to txtFilesPath.
        carica(lbxPreferites.SelectedItem)

    End Sub

    Private Sub lbxPreferites_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lbxPreferites.MouseDoubleClick
        Dim ps As Windows.IInputElement = lbxPreferites.InputHitTest(e.GetPosition(lbxPreferites))
        Dim variabile As UIElement = ps
        ' Same hit-test walk as lbxFiles_MouseDoubleClick, but the chosen value is the favourite's
        ' full path.
        While variabile IsNot lbxPreferites
            If TypeOf variabile Is ListBoxItem Then
                FileToLoad = lbxPreferites.SelectedItem
                Me.Close()
            End If
            variabile = VisualTreeHelper.GetParent(variabile)
        End While

    End Sub


#End Region

    'la carica
    Private Sub carica(path As String)



        ' Reads a .VDS file as an XML DataSet (schema first, then data) and draws each
        ' passepartout element it contains on canvasPrev. Any error while parsing or drawing is
        ' shown in a message box.
        If System.IO.File.Exists(path) Then
          Try

            Dim iDS_In As New DataSet
            iDS_In.ReadXmlSchema(path)
            iDS_In.ReadXml(path)
            Try

                ' Notes come from the first row of the "Passepartout" table; a missing table or
                ' column just leaves the notes box empty.
                txtNotes.Text = iDS_In.Tables("Passepartout").Rows(0).Item("notes")

            Catch ex As Exception
                txtNotes.Text = ""
            End Try

            ' nTab tracks the index of the current table in iDS_In.Tables, because aperture tables
            ' are addressed by position relative to their element's table.
            Dim nTab As Integer = 0
            For Each iDT_Pass As DataTable In iDS_In.Tables

                If iDT_Pass.TableName.Contains("PassElement") Then

                    Dim iNewElem As New PassElement
                    With iNewElem
                        .OriginalTopSize = CaricaESalva.ParseXaml(iDT_Pass.Rows(0).Item("OriginalTopSize"))
                        .OriginalBottomSize = CaricaESalva.ParseXaml(iDT_Pass.Rows(0).Item("OriginalBottomSize"))
                        .OriginalPosition = CaricaESalva.ParseXaml(iDT_Pass.Rows(0).Item("OriginalPosition"))

                        ' The first row of each PassElement table carries the element's
                        ' properties. The geometric ones are XAML strings turned back into objects
                        ' by CaricaESalva.ParseXaml.
                        .TemplateCode = iDT_Pass.Rows(0).Item("TemplateCode")
                        .Position = CaricaESalva.ParseXaml(iDT_Pass.Rows(0).Item("Position"))
                        .Acceleration = iDT_Pass.Rows(0).Item("Acceleration")
                        .Speed = iDT_Pass.Rows(0).Item("Speed")
                        .LiftBlade = iDT_Pass.Rows(0).Item("LiftBlade")
                        .MyType = iDT_Pass.Rows(0).Item("MyType")

                        .TopBoundsreal = CaricaESalva.ParseXaml(iDT_Pass.Rows(0).Item("TopBoundsReal"))
                        .bottomBoundsreal = CaricaESalva.ParseXaml(iDT_Pass.Rows(0).Item("BottomBoundsReal"))

                        Try
                            ' Groups are stored as a semicolon-separated list, e.g. "1;4;7"
                            ' becomes {1, 4, 7}. An empty or non-numeric value makes CInt throw,
                            ' and the catch falls back to an empty list.
                            .Groups = Split(iDT_Pass.Rows(0).Item("Groups"), ";").ToList.ConvertAll(Of Integer)(Function(i As String) CInt(i))

                        Catch ex As Exception
                            .Groups = New List(Of Integer)
                        End Try


                        .VMirrored = iDT_Pass.Rows(0).Item("VMirrored")
                        .OMirrored = iDT_Pass.Rows(0).Item("OMirrored")

                        Dim NApert As Integer = iDT_Pass.Rows(0).Item("NumeroAperture")

                        ' Apertures start two tables after the element's own table and there are
                        ' NumeroAperture of them. For example, an element in table 1 with
                        ' NumeroAperture = 3 reads tables 3, 4 and 5.
                        Dim iNumTableIngresso As Integer = nTab + 2
                        Dim ApList As New List(Of PathGeometry)


                        For cn As Integer = iNumTableIngresso To iNumTableIngresso + NApert - 1


                            Dim newAp As New Apertura
                            Dim iDT_TmpAp As DataTable = iDS_In.Tables(cn)
                            newAp.GeoDraw = CaricaESalva.ParseXaml(iDT_TmpAp.Rows(0).Item("GeoDraw"))
                            newAp.GeoDrawVideo = CaricaESalva.ParseXaml(iDT_TmpAp.Rows(0).Item("GeoDrawVideo"))

                            ' Both the drawing and the on-screen geometries are passed through
                            ' TrasformGeo.ToLineSegment right after parsing.
                            newAp.GeoDraw.Geometry = TrasformGeo.ToLineSegment(newAp.GeoDraw.Geometry)
                            newAp.GeoDrawVideo.Geometry = TrasformGeo.ToLineSegment(newAp.GeoDrawVideo.Geometry)

                            newAp.Layer = iDT_TmpAp.Rows(0).Item("Layer")
                            newAp.CutType = iDT_TmpAp.Rows(0).Item("CutType")
                            newAp.UtensileCode = Utility.ConvertiToolCode(iDT_TmpAp.Rows(0).Item("UtensileCode"))
                            newAp.Number = iDT_TmpAp.Rows(0).Item("Number")

                            .Apertures.Add(newAp)
                            ' ApList collects the parsed geometries in table order and is handed
                            ' to CaricaCase together with the element's table.
                            ApList.Add(newAp.GeoDraw.Geometry)
                        Next

                        CaricaCase(iNewElem, iDS_In, ApList, iDT_Pass)

                        ' A distances list holding a single zero is emptied, so that case is
                        ' treated the same as having no distances at all.
                        If iNewElem.ObjTemplate.distances.count = 1 Then


                            If iNewElem.ObjTemplate.distances(0) = 0 Then
                                iNewElem.ObjTemplate.distances.clear
                            End If

                        End If

                        Dim LayerArr As New List(Of Short)
                        Dim TypeArr As New List(Of EnumClass.TypeOfCut)
                        Dim ColorArr As New List(Of String)

                        LayerArr.Clear()
                        TypeArr.Clear()
                        ColorArr.Clear()

                        For ciclo As Integer = 0 To iNewElem.ObjTemplate.pathgeo.count - 1


                            LayerArr.Add(iNewElem.Apertures(ciclo).Layer)
                            TypeArr.Add(iNewElem.Apertures(ciclo).CutType)

                            ColorArr.Add("")

                        Next


                        Me.canvasPrev.InvalidateArrange()
                        Me.canvasPrev.InvalidateMeasure()
                        Me.canvasPrev.InvalidateVisual()
                        Me.canvasPrev.Height = Me.canvasPrev.ActualHeight
                        Me.canvasPrev.Width = Me.canvasPrev.ActualWidth
                        ' Width and Height may be stored with a comma decimal separator. Val
                        ' always expects a period, so "300,5" is rewritten to "300.5" before
                        ' conversion; otherwise Val would stop at the comma and return 300.
                        CalcolaCanvasSize(Val(iDS_In.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", ".")), Val(iDS_In.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", ".")))

                        ' The element is drawn with the same page width and height used to size
                        ' the canvas, so its drawing scales to the preview area computed just
                        ' above.
                        iNewElem.redrawWithColor(canvasPrev, Val(iDS_In.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", ".")), Val(iDS_In.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", ".")))
                        iNewElem.Draw(canvasPrev, Val(iDS_In.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", ".")), Val(iDS_In.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", ".")), False)


                    End With

                End If

                nTab += 1
            Next

            ' Runs once after all elements are drawn, so stacking order is decided across every
            ' image on the canvas.
            SetZindex()

          Catch ex As Exception
            MsgBox(ex.Message)
          End Try
        End If
    End Sub

#Region "Splash Screen"
    ''' <summary>
    ''' Invokes an empty handler synchronously at Background priority. This blocks until the
    ''' dispatcher has processed pending work of higher priority, such as rendering and input,
    ''' letting the UI refresh during long work. Dispatcher failures are ignored.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As System.Windows.Threading.Dispatcher)
        Try
            dispatch.Invoke(New System.Action(AddressOf OpenSave.DoEventsHandler), DispatcherPriority.Background)

        Catch ex As Exception

        End Try
    End Sub

    Private Shared Sub DoEventsHandler()
    End Sub

#End Region

#Region "Funzioni Grafiche"
    ''' <summary>
    ''' Fits the preview into a 440 by 440 box while keeping the page's aspect ratio. For example,
    ''' 600 by 300 gives width 440 and height 440 * 300 / 600 = 220; 300 by 600 gives height 440 and
    ''' width 220; a square gives 440 by 440.
    ''' </summary>
    Private Sub CalcolaCanvasSize(w As Double, h As Double)
        Try

            Dim iOrigWidth As Single = w
            Dim iOrigHeight As Single = h

            Const iMaxHeightCanvas As Integer = 440
            Const iMaxWidthCanvas As Integer = 440

            If iOrigWidth > iOrigHeight Then
                Me.canvasPrev.Width = iMaxWidthCanvas
                Me.canvasPrev.Height = iMaxWidthCanvas * iOrigHeight / iOrigWidth
                If Me.canvasPrev.Height >= iMaxHeightCanvas Then
                    Me.canvasPrev.Height = iMaxHeightCanvas
                    Me.canvasPrev.Width = (iMaxHeightCanvas * iMaxWidthCanvas) / iMaxHeightCanvas
                End If

            End If

            If iOrigWidth < iOrigHeight Then
                Me.canvasPrev.Height = iMaxHeightCanvas
                Me.canvasPrev.Width = (iMaxHeightCanvas * iOrigWidth) / iOrigHeight
                If Me.canvasPrev.Width >= iMaxWidthCanvas Then
                    Me.canvasPrev.Width = iMaxWidthCanvas
                    Me.canvasPrev.Height = (iMaxWidthCanvas * iMaxHeightCanvas) / iMaxWidthCanvas

                End If
            End If

            If iOrigWidth = iOrigHeight Then
                Me.canvasPrev.Height = Math.Min(iMaxWidthCanvas, iMaxHeightCanvas)
                Me.canvasPrev.Width = Me.canvasPrev.Height
            End If


            Me.canvasPrev.InvalidateMeasure()

            Me.canvasPrev.InvalidateArrange()
            Me.canvasPrev.InvalidateVisual()
            Me.canvasPrev.InvalidateArrange()
            Me.canvasPrev.InvalidateMeasure()
            Me.canvasPrev.InvalidateVisual()

        Catch ex As Exception
        End Try
    End Sub

#End Region
    'tasto open
    Private Sub cmdOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmdOpen.Click

        ' A selection in the file list takes precedence over a selected favourite. With neither
        ' selected, a message is shown and the window stays open.
        If lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        Else
            If lbxPreferites.SelectedItem IsNot Nothing Then

                FileToLoad = lbxPreferites.SelectedItem
            Else

                MsgBox(MLingua(81, "No Selected Item"))
                Exit Sub
            End If

        End If
        Me.Close()
    End Sub
    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        ' An empty FileToLoad marks a cancelled dialog, in contrast to the full paths set by the
        ' open actions.
        FileToLoad = ""
        Me.Close()
    End Sub

    Private Sub mnuContextMenu1item1_Click(sender As Object, e As RoutedEventArgs) Handles mnuContextMenu1item1.Click
        ' Adds the selected file's full path to the favourites; the entry is not checked for
        ' duplicates. With no file selected, the entry is the folder path followed by a backslash.
        ' It is saved only when the window closes.
        lbxPreferites.Items.Add(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)

    End Sub

    Private Sub mnuContextMenu1item2_Click(sender As Object, e As RoutedEventArgs) Handles mnuContextMenu1item2.Click
        lbxPreferites.Items.Remove(lbxPreferites.SelectedItem)
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Debugger.IsAttached Then
            VariabiliGlobali.PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            VariabiliGlobali.PathSettings += "\VirtualApplicationPath"
        Else
            VariabiliGlobali.PathSettings = My.Application.Info.DirectoryPath
        End If
        ' Rewrites the favourites file from scratch on every close. The table name "preferites"
        ' and column "path" match what Window_Loaded reads back. The save runs on cancel as well
        ' as on open.
        Dim dt As New DataTable
        dt.TableName = "preferites"
        dt.Columns.Add("path")
        Dim i As Integer = 0
        For Each Ip As String In lbxPreferites.Items
            dt.Rows.Add()
            dt.Rows(i)("path") = Ip

            i += 1
        Next


        Try
            dt.WriteXml(VariabiliGlobali.PathSettings & "\preferites.xml")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub lbxFiles_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lbxFiles.KeyDown


        ' Return opens the selected file only when something is selected; other keys fall through
        ' to the list box's normal handling.
        If e.Key = System.Windows.Input.Key.Return AndAlso lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            Me.Close()

        End If

    End Sub

    Private Sub lbxPreferites_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lbxPreferites.KeyDown
        If e.Key = System.Windows.Input.Key.Return Then
            FileToLoad = lbxPreferites.SelectedItem
            Me.Close()

        End If

    End Sub

    Private Sub canvasPrev_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles canvasPrev.MouseLeftButtonDown
        ' Double-clicking the preview opens the same file as cmdOpen, using the same order of
        ' preference: file list first, then favourites.
        If e.ClickCount >= 2 AndAlso e.LeftButton = Input.MouseButtonState.Pressed Then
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

    End Sub

    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles MyBase.SizeChanged

        Try
            ' Brings the selected tree node into view, then pages the tree's ScrollViewer down and
            ' steps back one line. Any failure, such as no selected node or no ScrollViewer found,
            ' is ignored.
            Me.TreeView1.SelectedItem.bringintoview()
            Dim sv As ScrollViewer = GetScrollViewer(TreeView1)
            sv.PageDown()

            sv.LineUp()

        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' Depth-first search of the visual tree that returns the first ScrollViewer found, or Nothing
    ''' if there is none. It only works once the control's template has been applied.
    ''' </summary>
    Public Shared Function GetScrollViewer(ByVal o As DependencyObject) As DependencyObject
        ' Return the DependencyObject if it is a ScrollViewer
        If TypeOf o Is ScrollViewer Then

            Return o
        End If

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
    ''' Shared state for ExpandTree and Ricorsiva: the path split on backslashes, and i, the index
    ''' of the next segment still to match.
    ''' </summary>
    Dim ParsePath As String()
    Dim i As Integer = 0
    Private Sub ExpandTree()

        i = 0
        ' For example, "C:\Data\Jobs" splits into "C:", "Data" and "Jobs". The first segment plus
        ' a backslash must equal a root header, compared case-insensitively.
        ParsePath = txtFilesPath.Text.Split(New Char() {"\"c})

        For Each it As TreeViewItem In Me.TreeView1.Items

            If it.Header.ToString().ToUpper = ParsePath(0).ToUpper & "\" Then
                i += 1
                ' Setting IsExpanded raises Expanded, so folder_Expanded replaces the placeholder
                ' with the real subfolders before Ricorsiva walks this node's children.
                it.IsExpanded = True
                Ricorsiva(it)

            End If
        Next

    End Sub


    Private Sub Ricorsiva(nodo As TreeViewItem)
        For Each it As TreeViewItem In nodo.Items
            ' Matches children against the next segment, expanding each match. Only the node that
            ' consumes the last segment is selected. A path ending in a backslash leaves an empty
            ' last segment that never matches, so nothing gets selected.
            If i < ParsePath.Count AndAlso it.Header.ToString().ToUpper = ParsePath(i).ToUpper Then
                i += 1
                it.IsExpanded = True
                If i = ParsePath.Count Then
                    it.IsSelected = True
                End If
                Ricorsiva(it)
            End If
        Next
    End Sub

    Private Sub SetZindex()
#Region "Setto la Z-Index dell'immagine"
        Dim iUIList As New List(Of Image)
        iUIList.Clear()

        For Each iUiel In canvasPrev.Children


            If TypeOf iUiel Is Image Then

                iUIList.Add(iUiel)

            End If
        Next

        ' Sorts images by the area of the bounds from FunzioniGrafiche.DrGr, smallest first. After
        ' the reverse, the largest image gets Z-index 0 and smaller ones are stacked above it, so
        ' they are not hidden behind larger ones.
        iUIList.Sort(Function(ui1 As UIElement, ui2 As UIElement) (FunzioniGrafiche.DrGr(ui1).Bounds.Width * FunzioniGrafiche.DrGr(ui1).Bounds.Height).CompareTo(FunzioniGrafiche.DrGr(ui2).Bounds.Width * FunzioniGrafiche.DrGr(ui2).Bounds.Height))
        iUIList.Reverse()

        Dim i As Integer = 0
        For Each iUI As UIElement In iUIList

            Panel.SetZIndex(iUI, i)

            i = i + 1
        Next


#End Region
    End Sub

    Private Sub cmdLan_Click(sender As Object, e As RoutedEventArgs) Handles cmdLan.Click
        Dim listafolder As New List(Of String)
        Dim fbd As New System.Windows.Forms.FolderBrowserDialog
        ' The dialog result is not checked. Cancelling leaves SelectedPath empty, and the
        ' empty-string test below then leaves the tree unchanged.
        fbd.ShowDialog()
        listafolder.Add(fbd.SelectedPath)
        If listafolder(0) <> "" Then

            ' Replaces the drive roots with a single root whose header is the chosen full folder
            ' path. The header contains backslashes, so the path rebuilt in
            ' TreeView1_SelectedItemChanged starts from it.
            Me.TreeView1.Items.Clear()

            For Each stringapath As String In listafolder

                Dim itemp As TreeViewItem = New TreeViewItem()
                itemp.Header = stringapath
                itemp.Tag = stringapath
                itemp.FontWeight = FontWeights.Normal
                itemp.Items.Add(dummynode)

                AddHandler itemp.Expanded, AddressOf folder_Expanded
                Me.TreeView1.Items.Add(itemp)

            Next
            txtFilesPath.Text = listafolder(0)
            Try
                ExpandTree()

            Catch ex As Exception

            End Try

            ' Unlike Window_Loaded, this listing has no Try, so an error reading the folder
            ' propagates out of the click handler.
            Dim dir As New DirectoryInfo(txtFilesPath.Text)
            Dim files As FileInfo() = dir.GetFiles()
            lbxFiles.Items.Clear()
            For Each FileI In files
                If FileI.Extension.ToUpper() = ".VDS" Then
                    lbxFiles.Items.Add(FileI.Name)
                End If
            Next
        End If
    End Sub

    Private Sub mnuDelete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuDelete.Click
        If lbxFiles.SelectedItem Is Nothing Then Exit Sub
        If MsgBox(MLingua(14, "Sicuri di voleri eliminare il file selezioanto dal PC?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            Try
                ' The entry is removed from the list only after the file delete succeeds; if the
                ' delete throws, the list is left unchanged.
                IO.File.Delete(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)
                lbxFiles.Items.RemoveAt(lbxFiles.SelectedIndex)
                lbxFiles.SelectedIndex = -1
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If

    End Sub

    Private Sub mnuEdit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuEdit.Click
        If lbxFiles.SelectedItem Is Nothing Then Exit Sub
        Dim iNewCopy As New frmRenameFile
        ' Strips the last four characters (the ".VDS" extension) so the rename dialog shows only
        ' the base name.
        iNewCopy.FileName = lbxFiles.SelectedItem.ToString.Substring(0, lbxFiles.SelectedItem.ToString.Length - 4)
        iNewCopy.ShowDialog()
        If iNewCopy.FileName <> "" Then

            Dim Temp As String = iNewCopy.FileName
            If Not (Temp.ToUpper.EndsWith(".VDS")) Then
                Temp &= ".VDS"
            End If
            Try
                ' Renames by copying then deleting. File.Copy throws if the target name already
                ' exists, which stops the delete, so the original is kept. The list is then
                ' rebuilt by calling the tree handler, which only reads its sender.
                IO.File.Copy(txtFilesPath.Text & "\" & lbxFiles.SelectedItem, txtFilesPath.Text & "\" & Temp)

                IO.File.Delete(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)
                TreeView1_SelectedItemChanged(Me.TreeView1, Nothing)

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End If

    End Sub
End Class
