' Lets the user pick a .FU2 file from a folder tree of every logical drive, filled only as nodes
' expand, next to a list of the .FU2 files in the selected folder that the find box can narrow. On
' load, ExpandTree and Ricorsiva open the tree down to the starting folder. Selecting that folder
' fires SelectedItemChanged, which rebuilds the path and refills the list, and the Width nudge
' fires SizeChanged to scroll it into view. Open, Enter or a double-click store folder plus file
' name in FileToLoad and close; Cancel stores an empty string.
Imports System.Windows.Controls.TreeViewItem
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Openfu2
    Inherits System.Windows.Window

    Private startingPath As String
    ''' <summary>
    ''' Placeholder child given to every unexpanded node so the tree draws an expander;
    ''' folder_Expanded recognises it by reference and replaces it with real subfolders.
    ''' </summary>
    Private dummynode As New Object()
    Private ActualPath As String

    Private _FileToLoad As String
    ''' <summary>
    ''' Result of the dialog: folder plus file name when a file is chosen, empty string after
    ''' Cancel; closing the window another way leaves it unchanged.
    ''' </summary>
    Public Property FileToLoad()
        Get
            Return _FileToLoad
        End Get
        Set(ByVal value)
            _FileToLoad = value
        End Set
    End Property

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        GeneraFileLingua(Me, Me.Title)
        ImpostaLingua(Me, Me.Title)
        ' The starting folder is used only if it exists, otherwise the root of C: is shown.
        If IO.Directory.Exists("C:\fmd library") Then
            startingPath = "C:\fmd library"
        Else
            startingPath = "C:\"
        End If
        txtFilesPath.Text = startingPath
        Dim allDrives() As String = Directory.GetLogicalDrives
        For Each d As String In allDrives
            Dim rootItem As New TreeViewItem()
            rootItem.Header = d
            rootItem.Tag = d
            rootItem.FontWeight = FontWeights.Normal
            rootItem.Items.Add(dummynode)
            AddHandler rootItem.Expanded, AddressOf folder_Expanded
            TreeView1.Items.Add(rootItem)
        Next
        ' A failure while opening the tree is ignored, so the window still shows the drives and
        ' the starting folder's files.
        Try
            ExpandTree()
        Catch ex As Exception
        End Try
        Dim di As New IO.DirectoryInfo(txtFilesPath.Text)
        Dim aryFi As IO.FileInfo() = di.GetFiles()
        Dim fi As IO.FileInfo
        lbxFiles.Items.clear()
        ' The extension is uppercased before comparing, so .fu2 and .Fu2 match too.
        For Each fi In aryFi
            If fi.Extension.ToUpper = ".FU2" Then
                lbxFiles.Items.Add(fi.Name)
            End If
        Next
        ' Changing the width raises SizeChanged, whose handler scrolls the node selected by
        ' ExpandTree into view.
        Me.Width = Me.Width + 1
    End Sub

    Private Sub TreeView1_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles TreeView1.SelectedItemChanged
        Dim currentItem As TreeViewItem = DirectCast(DirectCast(sender, TreeView).SelectedItem, TreeViewItem)
        If currentItem Is Nothing Then
            Exit Sub
        End If
        ' The path is built leaf first by walking up the parents, e.g. C:\ > fmd library > sub
        ' gives "sub", then "fmd library\sub", then "C:\fmd library\sub".
        SelectedPath = ""
        Dim path As String = ""
        Dim slash As String = ""
        While True
            path = currentItem.Header.ToString()
            ' Drive headers already end in a backslash, so no extra separator is inserted after
            ' them.
            If path.Contains("\") Then
                slash = ""
            End If
            SelectedPath = path & slash & SelectedPath
            ' Only a top-level node has the TreeView itself as Parent, which ends the walk.
            If currentItem.Parent.[GetType]().Equals((GetType(TreeView))) Then
                Exit While
            Else
                currentItem = DirectCast(currentItem.Parent, TreeViewItem)
                slash = "\"
            End If
        End While

        ActualPath = SelectedPath
        Try
            txtFilesPath.Text = SelectedPath
            Dim di As New IO.DirectoryInfo(SelectedPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles()
            Dim fi As IO.FileInfo
            lbxFiles.Items.Clear()
            For Each fi In aryFi
                If fi.Extension.ToUpper = ".FU2" Then
                    lbxFiles.Items.Add(fi.Name)
                End If
            Next
        Catch ex As Exception
            ' Unreadable folders, such as ones with access denied, report the error instead of
            ' listing files.
            MsgBox(ex.Message)
        End Try
        Try
            ' Preselects the first file; any error from this, as on an empty list, is ignored.
            lbxFiles.SelectedIndex = 0
        Catch
        End Try
    End Sub

    Private Sub folder_Expanded(sender As Object, e As RoutedEventArgs)
        Dim item As TreeViewItem = DirectCast(sender, TreeViewItem)
        ' Only a node still holding just the placeholder is filled, so expanding it again keeps
        ' the loaded children.
        If item.Items.Count <> 1 OrElse item.Items(0) IsNot dummynode Then
            Return
        End If
        item.Items.Clear()
        'Loop through all subdirectories of the clicked node and add them to it
        Try
            ' If listing fails, the node stays empty because the placeholder was already cleared.
            For Each s As String In Directory.GetDirectories(item.Tag.ToString())
                Dim newItem As New TreeViewItem()
                ' The header shows only the last path segment, while Tag keeps the full path for
                ' the next expansion.
                newItem.Header = s.Substring(s.LastIndexOf("\") + 1)
                newItem.Tag = s
                newItem.FontWeight = FontWeights.Normal
                newItem.Items.Add(dummynode)
                AddHandler newItem.Expanded, AddressOf folder_Expanded
                item.Items.Add(newItem)
            Next

        Catch ex As Exception
        End Try
    End Sub

    Private _SelectedPath As String
    Public Property SelectedPath() As String
        Get
            Return _SelectedPath
        End Get
        Set(ByVal value As String)
            _SelectedPath = value
        End Set
    End Property

    Private Sub lbxFiles_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick
        ' Walks up the visual tree from the element under the mouse, so a double-click counts only
        ' when it lands inside a ListBoxItem and not on empty space or the scrollbar.
        Dim originalSource As UIElement = Me.lbxFiles.InputHitTest(e.GetPosition(Me.lbxFiles))
        While Not (originalSource Is Me.lbxFiles)
            If TypeOf originalSource Is ListBoxItem Then
                FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                Me.Close()
            End If
            originalSource = VisualTreeHelper.GetParent(originalSource)
        End While

    End Sub

    Private Sub cmdOpen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click
        If lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        Else
            MsgBox(MLingua(81, "No Selected Item"))
            Exit Sub
        End If
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        FileToLoad = ""
        Me.Close()
    End Sub

    Private Sub lbxFiles_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lbxFiles.KeyDown
        If e.Key = Key.Enter AndAlso lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            Me.Close()
        End If
    End Sub


    ''' <summary>
    ''' Shared by ExpandTree and Ricorsiva: ParsePath holds the starting path's segments and i the
    ''' index of the next segment to match; i is never reset.
    ''' </summary>
    Dim ParsePath() As String
    Dim i As Integer = 0

    Private Sub ExpandTree()
        ' E.g. "C:\fmd library" splits into "C:" and "fmd library", and the first part is matched
        ' against drive headers such as "C:\".
        ParsePath = txtFilesPath.Text.Split("\"c)
        For Each tvi As TreeViewItem In TreeView1.Items
            If tvi.Header.ToString.ToUpper = ParsePath(0).ToUpper & "\" Then
                i += 1
                ' Setting IsExpanded raises Expanded, so folder_Expanded fills the children before
                ' Ricorsiva walks them.
                tvi.IsExpanded = True
                Ricorsiva(tvi)
            End If
        Next
    End Sub

    Private Sub Ricorsiva(ByVal nodo As TreeViewItem)
        For Each tvi As TreeViewItem In nodo.Items
            If i < ParsePath.Count() Then
                ' Folder names are compared without regard to case.
                If tvi.Header.ToString.ToUpper = ParsePath(i).ToUpper Then
                    i += 1
                    tvi.IsExpanded = True
                    ' The node matching the last segment is selected, which triggers
                    ' SelectedItemChanged and fills the file list.
                    If i = ParsePath.Count Then
                        tvi.IsSelected = True
                    End If
                    Ricorsiva(tvi)
                End If
            End If
        Next
    End Sub

    Private Sub Window_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles MyBase.SizeChanged
        Try
            ' With no selected node this throws, and the error is swallowed; otherwise the view is
            ' shifted one page down and one line up after bringing the node into view.
            TreeView1.SelectedItem.bringintoview()
            Dim viewer As ScrollViewer = GetScrollViewer(TreeView1)
            viewer.PageDown()
            viewer.LineUp()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree that returns o itself or its first ScrollViewer
    ''' descendant, or Nothing if there is none.
    ''' </summary>
    Public Shared Function GetScrollViewer(ByVal o As DependencyObject) As DependencyObject
        If TypeOf o Is ScrollViewer Then
            Return o
        End If
        For childIndex As Integer = 0 To VisualTreeHelper.GetChildrenCount(o) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(o, childIndex)
            Dim result As DependencyObject = GetScrollViewer(child)
            If result IsNot Nothing Then
                Return result
            End If
        Next
        Return Nothing
    End Function


    Private Sub txtFind_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtFind.KeyDown
        If e.Key = Key.Enter Then
            ' Enter in the find box behaves like the Open button.
            cmdOpen_Click(Me, Nothing)
        End If
    End Sub

    Private Sub txtFind_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtFind.PreviewKeyDown
        ' Handled in the preview stage, so Up and Down move the list selection while typing.
        If e.Key = Key.Down Or e.Key = Key.Up Then
            lbxFiles.Focus()
            ' Focus moves to the list and a synthetic KeyDown with the same key is raised on it so
            ' the list moves its selection.
            lbxFiles.RaiseEvent(New KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(lbxFiles), 0, e.Key) With {.RoutedEvent = Keyboard.KeyDownEvent})
        End If
    End Sub

    Private Sub txtFind_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtFind.TextChanged
        ' The filter is replaced on each change: a file stays visible if its name contains the
        ' typed text, ignoring case, and empty text keeps every file.
        lbxFiles.Items.filter = Function(obj As Object) As Boolean
                                    If DirectCast(obj, String).toupper.Contains(txtFind.Text.ToUpper) Then Return True Else Return False
                                End Function
        Try
            ' Selects the first visible file so Enter can open it at once; errors are ignored.
            lbxFiles.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub

End Class
